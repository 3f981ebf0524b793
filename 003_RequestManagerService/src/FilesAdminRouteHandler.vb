Imports Microsoft.Owin
Imports Newtonsoft.Json
Imports RequestManager.Controller

Public NotInheritable Class FilesAdminRouteHandler
    Inherits AdministrativeRouteHandlerBase
    ''' <summary>
    ''' Shared by every request to this handler; it is used only for the menu check on non-GET
    ''' methods in Handle.
    ''' </summary>
    Private Shared ReadOnly AccessEvaluator As New RequestAccessEvaluator()

    ''' <summary>
    ''' GET is claimed on any path beginning with /administration/files. POST is claimed only on the
    ''' exact collection path, and DELETE only when something follows the trailing slash. These
    ''' comparisons are case-sensitive, unlike the lowercased check in HandleGetFiles.
    ''' </summary>
    Public Overrides Function CanHandle(ByVal path As String, ByVal method As String) As Boolean
        If path.StartsWith("/administration/files") AndAlso method = "GET" Then Return True
        If path = "/administration/files" AndAlso method = "POST" Then Return True
        Return path.StartsWith("/administration/files/") AndAlso method = "DELETE"
    End Function

    Private Shared Function HandleGetFiles(ByVal ctx As IOwinContext, ByVal originalPath As String) As Task(Of String)
        Dim currentUser As String = GetCurrentUserFromRequest(ctx)
        ' The bare collection path lists the user's files, filtered by the optional type query
        ' value; any longer path is treated as a download of one file.
        If originalPath.ToLowerInvariant() = "/administration/files" Then
            Dim type As String = ctx.Request.Query("type")
            Return Task.FromResult(JsonConvert.SerializeObject(AdministrationManager.GetFilesForUser(currentUser, type)))
        End If

        ' Splitting on slash puts the key in element 3: /administration/files/a%3Ab.txt yields an
        ' empty string, administration, files and a%3Ab.txt; any further segments are ignored.
        Dim parts As String() = originalPath.Split("/"c)
        Dim key As String = If(parts.Length >= 4, parts(3), String.Empty)
        If String.IsNullOrWhiteSpace(key) Then
            ctx.Response.StatusCode = 400
            Return Task.FromResult(JsonConvert.SerializeObject(New With {.[error] = "Invalid file key"}))
        End If

        ' The key arrives URL-encoded, so a%3Ab.txt becomes a:b.txt before it reaches the manager.
        Dim decodedKey As String = Uri.UnescapeDataString(key)
        ' Default type; whatever contentType holds after the download call is sent as the response
        ' type.
        Dim contentType As String = "application/octet-stream"
        Dim data As Byte() = AdministrationManager.DownloadManagedFile(currentUser, decodedKey, contentType)
        Dim fileName As String = decodedKey
        Dim separator As Integer = decodedKey.IndexOf(":"c)

        ' Only the text after the first colon names the download: a:b.txt gives b.txt, while a key
        ' with no colon or ending in a colon is used whole.
        If separator >= 0 AndAlso separator < decodedKey.Length - 1 Then
            fileName = decodedKey.Substring(separator + 1)
        End If

        ctx.Response.ContentType = contentType
        ' Double quotes are removed so the file name cannot close the quoted header value early.
        ctx.Response.Headers("Content-Disposition") = "attachment; filename=""" & fileName.Replace("""", "") & """"
        ' The bytes travel as a Base64 string wrapped in JSON, not as a raw body.
        Return Task.FromResult(JsonConvert.SerializeObject(Convert.ToBase64String(data)))
    End Function

    Private Shared Function HandleDeleteFile(ByVal ctx As IOwinContext, ByVal originalPath As String) As Task(Of String)
        Dim currentUser As String = GetCurrentUserFromRequest(ctx)
        Dim parts As String() = originalPath.Split("/"c)
        Dim key As String = If(parts.Length >= 4, parts(3), String.Empty)
        If String.IsNullOrWhiteSpace(key) Then
            ctx.Response.StatusCode = 400
            Return Task.FromResult(JsonConvert.SerializeObject(New With {.[error] = "Invalid file key"}))
        End If

        ' Same key extraction and decoding as downloads, so delete and download address a file by
        ' the same path form.
        Dim decodedKey As String = Uri.UnescapeDataString(key)
        Return Task.FromResult(JsonConvert.SerializeObject(AdministrationManager.DeleteManagedFile(currentUser, decodedKey)))
    End Function

    Public Overrides Async Function Handle(ByVal ctx As IOwinContext) As Task(Of String)
        Dim pathString As String = ctx.Request.Path.Value

        ' Only modifying methods are checked here: a missing user gives 401, and lacking
        ' AdminFiles menu access gives 403; both return before any dispatch.
        If ctx.Request.Method <> "GET" Then
            Dim currentUser As String
            Try
                currentUser = GetCurrentUserFromRequest(ctx)
            Catch ex As ArgumentException
                ctx.Response.StatusCode = 401
                Return JsonConvert.SerializeObject(New With {.[error] = "Current user is required"})
            End Try

            If Not AccessEvaluator.HasMenuAccess(currentUser, "AdminFiles", True, AdministrationManager.GetUsers(), AdministrationManager.GetRoles()) Then
                ctx.Response.StatusCode = 403
                Return JsonConvert.SerializeObject(New With {.[error] = "Access denied"})
            End If
        End If

        Select Case ctx.Request.Method
            Case "GET"
                Return Await HandleGetFiles(ctx, pathString)
            Case "POST"
                Return Await HandleUploadFile(ctx)
            Case "DELETE"
                Return Await HandleDeleteFile(ctx, pathString)
        End Select

        ' Reached only for methods that CanHandle does not accept for this route.
        Throw New InvalidOperationException("Unsupported files administration route")
    End Function

    Private Shared Async Function HandleUploadFile(ByVal ctx As IOwinContext) As Task(Of String)
        Dim currentUser As String = GetCurrentUserFromRequest(ctx)
        Dim body As String = Await ReadBody(ctx)
        If String.IsNullOrWhiteSpace(body) Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.[error] = "Empty request body"})
        End If

        Dim request As FileUploadRequest = JsonConvert.DeserializeObject(Of FileUploadRequest)(body)
        Try
            Return JsonConvert.SerializeObject(AdministrationManager.UploadManagedFile(currentUser, request))
        Catch ex As ManagedFileAlreadyInUseException
            ctx.Response.StatusCode = 409
            Return JsonConvert.SerializeObject(New With {.[error] = "files.already_exists", .count = ex.RequestCount})
        End Try
    End Function
End Class
