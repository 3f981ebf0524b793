Imports Microsoft.Owin
Imports Newtonsoft.Json
Imports RequestManager.Controller

Public NotInheritable Class GroupsAdminRouteHandler
    Inherits AdministrativeRouteHandlerBase
    ''' <summary>
    ''' Shared instance used only to gate modifying requests with the AdminGroups menu check.
    ''' </summary>
    Private Shared ReadOnly AccessEvaluator As New RequestAccessEvaluator()

    Public Overrides Function CanHandle(ByVal path As String, ByVal method As String) As Boolean
        If path = "/administration/groups" AndAlso method = "GET" Then Return True
        ' The singular group path, with or without a trailing id, takes POST, PUT and DELETE; only
        ' the plural path takes GET.
        If (path = "/administration/group" OrElse path.StartsWith("/administration/group/")) AndAlso (method = "POST" OrElse method = "PUT" OrElse method = "DELETE") Then Return True
        Return False
    End Function

    Private Shared Function HandleDeleteGroup(ByVal ctx As IOwinContext, ByVal originalPath As String) As Task(Of String)
        Dim pathParts As String() = originalPath.Split("/"c)
        ' The id is element 3 of the split path, URL-decoded: /administration/group/g%201 gives g
        ' 1, while /administration/group alone gives an empty id and a 400.
        Dim groupId As String = If(pathParts.Length >= 4 AndAlso Not String.IsNullOrWhiteSpace(pathParts(3)), Uri.UnescapeDataString(pathParts(3)), String.Empty)
        If String.IsNullOrWhiteSpace(groupId) Then
            ctx.Response.StatusCode = 400
            Return Task.FromResult(JsonConvert.SerializeObject(New With {.[error] = "Invalid group ID"}))
        End If

        ' Success is reported as soon as DeleteGroup returns; any exception it raises propagates
        ' to the caller.
        AdministrationManager.DeleteGroup(groupId)
        Return Task.FromResult(JsonConvert.SerializeObject(New With {.success = True, .message = "Group deleted successfully"}))
    End Function

    Public Overrides Async Function Handle(ByVal ctx As IOwinContext) As Task(Of String)
        Dim pathString As String = ctx.Request.Path.Value
        Dim normalizedPath As String = pathString.ToLowerInvariant()
        Dim currentUser As String

        ' Unlike the files handler, every method here needs a current user, including the GET
        ' listing; an ArgumentException from the lookup becomes 401.
        Try
            currentUser = GetCurrentUserFromRequest(ctx)
        Catch ex As ArgumentException
            ctx.Response.StatusCode = 401
            Return JsonConvert.SerializeObject(New With {.[error] = "Current user is required"})
        End Try

        ' Reads are open to any identified user, while POST, PUT and DELETE also need AdminGroups
        ' menu access, checked against the current user and role lists.
        If ctx.Request.Method <> "GET" AndAlso Not AccessEvaluator.HasMenuAccess(currentUser, "AdminGroups", True, AdministrationManager.GetUsers(), AdministrationManager.GetRoles()) Then
            ctx.Response.StatusCode = 403
            Return JsonConvert.SerializeObject(New With {.[error] = "Access denied"})
        End If

        ' The listing is answered before method dispatch, and the lowercased comparison lets any
        ' casing of the plural path through once it is routed here.
        If normalizedPath = "/administration/groups" Then
            Return JsonConvert.SerializeObject(AdministrationManager.GetGroupsForUser(currentUser))
        End If

        Select Case ctx.Request.Method
            Case "POST"
                Return Await HandleAddGroup(ctx)
            Case "PUT"
                Return Await HandleUpdateGroup(ctx)
            Case "DELETE"
                Return Await HandleDeleteGroup(ctx, pathString)
        End Select

        ' Reached only for a method that CanHandle does not accept.
        Throw New InvalidOperationException("Unsupported groups administration route")
    End Function

    Private Shared Async Function HandleAddGroup(ByVal ctx As IOwinContext) As Task(Of String)
        Dim body As String = Await ReadBody(ctx)
        If String.IsNullOrWhiteSpace(body) Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.[error] = "Empty request body"})
        End If

        Dim groupData As GroupData = JsonConvert.DeserializeObject(Of GroupData)(body)
        ' A body of JSON null deserializes to Nothing, so both that and a blank Name are rejected
        ' with 400 before AddGroup runs.
        If groupData Is Nothing OrElse String.IsNullOrWhiteSpace(groupData.Name) Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.[error] = "Invalid group data"})
        End If

        AdministrationManager.AddGroup(groupData)
        Return JsonConvert.SerializeObject(New With {.success = True, .message = "Group added successfully"})
    End Function

    Private Shared Async Function HandleUpdateGroup(ByVal ctx As IOwinContext) As Task(Of String)
        Dim body As String = Await ReadBody(ctx)
        If String.IsNullOrWhiteSpace(body) Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.[error] = "Empty request body"})
        End If

        Dim groupData As GroupData = JsonConvert.DeserializeObject(Of GroupData)(body)
        ' Updates need the Id inside the body; any id in the request path is not read, so the body
        ' alone decides which group changes.
        If groupData Is Nothing OrElse String.IsNullOrWhiteSpace(groupData.Id) Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.[error] = "Invalid group data"})
        End If

        AdministrationManager.UpdateGroup(groupData.Id, groupData)
        Return JsonConvert.SerializeObject(New With {.success = True, .message = "Group updated successfully"})
    End Function
End Class
