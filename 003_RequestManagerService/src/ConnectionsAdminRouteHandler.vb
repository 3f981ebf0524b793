' Serves the administrative API for connection records: the full list, a reduced catalog, and
' adding, updating and deleting records. Handle identifies the caller, refuses any write in demo
' mode and checks menu access against the permission tied to the path. It then answers GET
' requests itself and passes POST, PUT and DELETE to private helpers. Each helper returns a JSON
' string and sets the status code when a request fails. CanHandle matches path and method exactly
' as sent, while Handle compares a lowercased copy of the path.
Imports Microsoft.Owin
Imports Newtonsoft.Json
Imports RequestManager.Controller

Public NotInheritable Class ConnectionsAdminRouteHandler
    Inherits AdministrativeRouteHandlerBase

    ''' <summary>
    ''' One evaluator instance is shared by every request this class handles.
    ''' </summary>
    Private Shared ReadOnly AccessEvaluator As New RequestAccessEvaluator()

    Public Overrides Function CanHandle(path As String, method As String) As Boolean
        ' POST is accepted on both the singular and the plural path, and both go to
        ' HandleAddConnection. Any DELETE below the connections prefix matches, and the next path
        ' segment is read as the ID.
        Return (path = "/administration/connections" AndAlso method = "GET") OrElse
               (path = "/administration/connections/catalog" AndAlso method = "GET") OrElse
               (path = "/administration/connection" AndAlso method = "POST") OrElse
               (path = "/administration/connections" AndAlso method = "POST") OrElse
               (path = "/administration/connections" AndAlso method = "PUT") OrElse
               (path.StartsWith("/administration/connections/") AndAlso method = "DELETE")
    End Function

    Private Shared Function HandleDeleteConnection(ctx As IOwinContext, originalPath As String) As Task(Of String)
        ' Extract connection ID from the path (e.g., /administration/connections/{id})
        Dim segments = originalPath.Split("/"c)
        Dim connectionId As String = String.Empty
        If segments.Length >= 4 AndAlso Not String.IsNullOrWhiteSpace(segments(3)) Then
            connectionId = Uri.UnescapeDataString(segments(3))
        End If

        ' A trailing slash with no ID leaves segment 3 empty, so the response is 400.
        If String.IsNullOrWhiteSpace(connectionId) Then
            ctx.Response.StatusCode = 400
            Return Task.FromResult(JsonConvert.SerializeObject(New With {.[error] = "Connection ID is required"}))
        End If

        Dim forceQuery = ctx.Request.Query("force")
        ' A missing or empty force parameter means false. Any other value must parse as a Boolean,
        ' such as "true" or "False".
        Dim force = Not String.IsNullOrEmpty(forceQuery) AndAlso Boolean.Parse(forceQuery)

        Try
            AdministrationManager.DeleteConnection(connectionId, force)
            Return Task.FromResult(JsonConvert.SerializeObject(New With {.success = True, .message = "Connection deleted successfully"}))
        Catch ex As InvalidOperationException
            ctx.Response.StatusCode = 409 ' Conflict
            Return Task.FromResult(JsonConvert.SerializeObject(New With {.success = False, .[error] = ex.Message, .code = "CONNECTION_IN_USE"}))
        Catch ex As Exception
            Logger.Logger.Error($"HandleDeleteConnection({connectionId}): {ex.Message}", ex)
            ctx.Response.StatusCode = 500
            Return Task.FromResult(JsonConvert.SerializeObject(New With {.success = False, .[error] = ex.Message}))
        End Try
    End Function

    Public Overrides Async Function Handle(ctx As IOwinContext) As Task(Of String)
        ' The path keeps its original casing so DELETE passes the ID through unchanged. The
        ' lowercased copy is used only for route comparisons.
        Dim originalPath = ctx.Request.Path.Value
        Dim path = originalPath.ToLowerInvariant()

        Dim currentUser As String
        Try
            ' An ArgumentException here means no user could be determined, which becomes 401.
            currentUser = GetCurrentUserFromRequest(ctx)
        Catch ex As ArgumentException
            ctx.Response.StatusCode = 401
            Return JsonConvert.SerializeObject(New With {.[error] = "Current user is required"})
        End Try
        ' Every method other than GET counts as a write. That affects both the demo-mode block and
        ' the access check.
        Dim connectionsRequiresWrite = ctx.Request.Method <> "GET"
        If connectionsRequiresWrite AndAlso AdministrationManager.IsDemoMode() Then
            ctx.Response.StatusCode = 403
            Return JsonConvert.SerializeObject(New With {.[error] = "Demo mode does not allow connection changes."})
        End If

        ' The catalog needs access to Requests, and every other route needs AdminConnections.
        Dim connectionAccessPermission = If(String.Equals(path, "/administration/connections/catalog", StringComparison.Ordinal), "Requests", "AdminConnections")

        ' Users and roles are fetched on each request and handed to the evaluator.
        If Not AccessEvaluator.HasMenuAccess(currentUser, connectionAccessPermission, connectionsRequiresWrite, AdministrationManager.GetUsers(), AdministrationManager.GetRoles()) Then
            ctx.Response.StatusCode = 403
            Return JsonConvert.SerializeObject(New With {.[error] = "Access denied"})
        End If

        If ctx.Request.Method = "GET" Then
            If String.Equals(path, "/administration/connections/catalog", StringComparison.Ordinal) Then
                ' The catalog projects only Id, Name, Provider and Description, so all other
                ' fields of a connection stay out of this response.
                Return JsonConvert.SerializeObject(AdministrationManager.GetConnections().Select(Function(connection) New With {.Id = connection.Id, .Name = connection.Name, .Provider = connection.Provider, .Description = connection.Description}))
            End If

            Return JsonConvert.SerializeObject(AdministrationManager.GetConnections())
        End If

        Select Case ctx.Request.Method
            Case "POST"
                Return Await HandleAddConnection(ctx)
            Case "PUT"
                Return Await HandleUpdateConnection(ctx)
            Case "DELETE"
                Return Await HandleDeleteConnection(ctx, originalPath)
            Case Else
                ' This is reached only if Handle runs for a method other than GET, POST, PUT or
                ' DELETE.
                Throw New InvalidOperationException("Unsupported connections administration route")
        End Select
    End Function

    Private Shared Async Function HandleAddConnection(ctx As IOwinContext) As Task(Of String)
        Dim bodyJson = Await ReadBody(ctx)
        Dim connectionData As ConnectionData

        If String.IsNullOrWhiteSpace(bodyJson) Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.[error] = "Empty request body"})
        End If

        ' A body of literal null deserializes to Nothing, which the next check rejects.
        connectionData = JsonConvert.DeserializeObject(Of ConnectionData)(bodyJson)

        ' Adding a connection requires a Name, but an Id is not checked here.
        If connectionData Is Nothing OrElse String.IsNullOrWhiteSpace(connectionData.Name) Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.[error] = "Invalid connection data"})
        End If

        AdministrationManager.AddConnection(connectionData)

        Return JsonConvert.SerializeObject(New With {.success = True, .message = "Connection added successfully"})
    End Function

    Private Shared Async Function HandleUpdateConnection(ctx As IOwinContext) As Task(Of String)
        Dim bodyJson = Await ReadBody(ctx)
        Dim connectionData As ConnectionData

        If String.IsNullOrWhiteSpace(bodyJson) Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.[error] = "Empty request body"})
        End If

        connectionData = JsonConvert.DeserializeObject(Of ConnectionData)(bodyJson)

        ' Updating a connection requires an Id, but a Name is not checked here.
        If connectionData Is Nothing OrElse String.IsNullOrWhiteSpace(connectionData.Id) Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.[error] = "Invalid connection data"})
        End If

        AdministrationManager.UpdateConnection(connectionData)

        Return JsonConvert.SerializeObject(New With {.success = True, .message = "Connection updated successfully"})
    End Function

End Class
