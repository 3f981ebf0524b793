' Serves the user, role, permission and directory-search endpoints under /administration,
' returning JSON strings and setting the response status on errors. CanHandle accepts a request by
' exact path or path prefix plus HTTP method. Handle then resolves the caller, loads the user and
' role lists once, checks menu access through the shared RequestAccessEvaluator, and dispatches to
' a per-route helper. Helpers that take a body read it with ReadBody, deserialize it into UserData
' or RoleData, validate the key field, then call AdministrationManager. Role and user deletes take
' their identifier from the fourth path segment via GetPathValue.
Imports System.Threading.Tasks
Imports Microsoft.Owin
Imports Newtonsoft.Json
Imports RequestManager.Controller

Public NotInheritable Class IdentityAdminRouteHandler
    Inherits AdministrativeRouteHandlerBase

    ''' <summary>
    ''' Shared by all requests; each call receives the caller plus the user and role lists that
    ''' Handle has just loaded.
    ''' </summary>
    Private Shared ReadOnly AccessEvaluator As New RequestAccessEvaluator()

    Public Overrides Function CanHandle(path As String, method As String) As Boolean
        ' AndAlso binds tighter than OrElse, so each line pairs a path test with its method.
        ' Prefix tests such as /administration/role/ let an identifier follow the route. Path and
        ' method are compared case-sensitively here, while Handle matches routes on a lower-cased
        ' path.
        Return path = "/administration/users" AndAlso method = "GET" _
            OrElse path = "/administration/roles" AndAlso method = "GET" _
            OrElse path = "/administration/user/permissions" AndAlso method = "GET" _
            OrElse (path = "/administration/adusers" OrElse path = "/administration/directory/users") AndAlso method = "GET" _
            OrElse (path = "/administration/role" OrElse path.StartsWith("/administration/role/")) AndAlso method = "POST" _
            OrElse path = "/administration/role" AndAlso method = "PUT" _
            OrElse path.StartsWith("/administration/role/") AndAlso method = "DELETE" _
            OrElse (path = "/administration/user" OrElse path.StartsWith("/administration/user/")) AndAlso method = "POST" _
            OrElse path = "/administration/user" AndAlso method = "PUT" _
            OrElse path = "/administration/user" AndAlso method = "DELETE" _
            OrElse path.StartsWith("/administration/user/") AndAlso method = "DELETE"
    End Function

    ''' <summary>
    ''' Takes the target from the user query parameter and wraps the result in a completed task. A
    ''' missing or blank value gives 400. Any exception from the lookup is logged with the username
    ''' and turned into 500.
    ''' </summary>
    Private Shared Function HandleLoadUserPermissions(ctx As IOwinContext) As Task(Of String)
        Dim targetUser As String = ctx.Request.Query("user")
        If String.IsNullOrWhiteSpace(targetUser) Then
            ctx.Response.StatusCode = 400
            Return Task.FromResult(JsonConvert.SerializeObject(New With {.[error] = "Missing user parameter"}))
        End If
        Try
            Return Task.FromResult(JsonConvert.SerializeObject(AdministrationManager.GetUserPermissions(targetUser)))
        Catch ex As Exception
            Logger.Logger.Error("HandleLoadUserPermissions failed for user: " & targetUser, ex)
            ctx.Response.StatusCode = 500
            Return Task.FromResult(JsonConvert.SerializeObject(New With {.[error] = "Failed to load user permissions"}))
        End Try
    End Function

    ' ── Role delete handler ───────────────────────────────────────────────────

    Private Shared Function HandleDeleteRole(ctx As IOwinContext, originalPath As String) As Task(Of String)
        ' The role identifier comes only from the path. With /administration/role and no trailing
        ' segment it is empty, so the request ends with 400 before anything is deleted.
        Dim roleId As String = GetPathValue(originalPath)
        If String.IsNullOrWhiteSpace(roleId) Then
            ctx.Response.StatusCode = 400
            Return Task.FromResult(JsonConvert.SerializeObject(New With {.[error] = "Invalid role ID"}))
        End If
        AdministrationManager.DeleteRole(roleId)
        Return Task.FromResult(JsonConvert.SerializeObject(New With {.success = True, .message = "Role deleted successfully"}))
    End Function

    Private Shared Function HandleDeleteUser(ctx As IOwinContext, originalPath As String) As Task(Of String)
        ' A username query parameter takes precedence over the path segment. It is trimmed, so a
        ' whitespace-only value falls through to the path: ?username=%20 on
        ' /administration/user/jdoe deletes jdoe.
        Dim username As String = If(ctx.Request.Query("username"), String.Empty).Trim()
        If String.IsNullOrWhiteSpace(username) Then
            username = GetPathValue(originalPath)
        End If

        ' Empty here when neither source supplies a name, such as DELETE /administration/user with
        ' no query.
        If String.IsNullOrWhiteSpace(username) Then
            ctx.Response.StatusCode = 400
            Return Task.FromResult(JsonConvert.SerializeObject(New With {.[error] = "Invalid username"}))
        End If

        AdministrationManager.DeleteUser(username)
        Return Task.FromResult(JsonConvert.SerializeObject(New With {.success = True, .message = "User deleted successfully"}))
    End Function

    Private Shared Function HandleSearchDirectoryUsers(ctx As IOwinContext) As String
        Dim searchTerm As String = If(ctx.Request.Query("q"), String.Empty).Trim()
        ' A missing q, or one that is blank after trimming, has length 0 and is rejected with 400.
        If searchTerm.Length = 0 Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.[error] = "A search term is required"})
        End If

        ' When the directory source is ActiveDirectory (compared ignoring case), a one-character
        ' term returns an empty JSON array with the default status and no query is made. Other
        ' sources search even on a single character.
        If String.Equals(EmailResolver.GetUserDirectorySource(), "ActiveDirectory", StringComparison.OrdinalIgnoreCase) AndAlso searchTerm.Length < 2 Then
            Return JsonConvert.SerializeObject(New List(Of Object)())
        End If

        Try
            ' At most 50 results are requested. Failures are logged and reported as 500 with a
            ' generic message.
            Return JsonConvert.SerializeObject(EmailResolver.SearchDirectoryUsers(searchTerm, 50))
        Catch ex As Exception
            Logger.Logger.Error("HandleSearchDirectoryUsers failed", ex)
            ctx.Response.StatusCode = 500
            Return JsonConvert.SerializeObject(New With {.[error] = "Failed to search the configured Windows user directory"})
        End Try
    End Function

    ' ── Shared helper ─────────────────────────────────────────────────────────

    Private Shared Function GetPathValue(originalPath As String) As String
        ' Splitting a path that starts with a slash puts an empty string first, so index 3 is the
        ' segment after the route. For example, /administration/role/Sales%20Team gives {"",
        ' "administration", "role", "Sales%20Team"} and returns "Sales Team". Any later segments
        ' are ignored, and a missing or blank segment yields an empty string.
        Dim parts() As String = originalPath.Split("/"c)
        If parts.Length >= 4 AndAlso Not String.IsNullOrWhiteSpace(parts(3)) Then
            Return Uri.UnescapeDataString(parts(3))
        End If
        Return String.Empty
    End Function

    Private Shared Function AccessDenied(ctx As IOwinContext) As String
        ' Callers return this result directly, so a denied request stops before dispatch.
        ctx.Response.StatusCode = 403
        Return JsonConvert.SerializeObject(New With {.[error] = "Access denied"})
    End Function

    Private Shared Async Function HandleUpdateUser(ctx As IOwinContext) As Task(Of String)
        Dim body As String = Await ReadBody(ctx)

        If String.IsNullOrWhiteSpace(body) Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.[error] = "Empty request body"})
        End If

        ' The Username in the body selects which stored user is updated; the request path is not
        ' consulted.
        Dim user As UserData = JsonConvert.DeserializeObject(Of UserData)(body)
        If user Is Nothing OrElse String.IsNullOrWhiteSpace(user.Username) Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.[error] = "Invalid user data"})
        End If

        AdministrationManager.UpdateUser(user.Username, user)
        Return JsonConvert.SerializeObject(New With {.success = True, .message = "User updated successfully"})
    End Function

    Public Overrides Async Function Handle(ctx As IOwinContext) As Task(Of String)
        ' The raw path is kept for identifier extraction so that role IDs and usernames keep their
        ' case. The lower-cased copy is used only for route matching.
        Dim path As String = ctx.Request.Path.Value
        Dim normalizedPath As String = path.ToLowerInvariant()
        Dim method As String = ctx.Request.Method

        ' ── Access control ────────────────────────────────────────────────────
        Dim currentUser As String
        Try
            ' An ArgumentException from identity resolution means there is no usable caller and
            ' maps to 401. Other exceptions propagate.
            currentUser = GetCurrentUserFromRequest(ctx)
        Catch invalidIdentityEx As ArgumentException
            ctx.Response.StatusCode = 401
            Return JsonConvert.SerializeObject(New With {.[error] = "Current user is required"})
        End Try

        ' Both lists are loaded once per request and reused for every access check below.
        Dim users As List(Of UserData) = AdministrationManager.GetUsers()
        Dim roles As List(Of RoleData) = AdministrationManager.GetRoles()

        ' Includes the GET list endpoint /administration/roles. The user-list, directory and
        ' permissions routes are handled by the checks after this block.
        Dim isRoleRoute As Boolean = normalizedPath = "/administration/roles" _
            OrElse normalizedPath = "/administration/role" _
            OrElse normalizedPath.StartsWith("/administration/role/")
        Dim isUserMutation As Boolean = (normalizedPath = "/administration/user" _
            OrElse normalizedPath.StartsWith("/administration/user/")) _
            AndAlso method <> "GET"

        If isRoleRoute Then
            ' Non-GET role requests need write access to AdminRoles. A GET passes with read access
            ' to either AdminRoles or AdminUsers.
            Dim hasRolesAccess As Boolean = AccessEvaluator.HasMenuAccess(currentUser, "AdminRoles", method <> "GET", users, roles)
            If method = "GET" AndAlso Not hasRolesAccess Then
                hasRolesAccess = AccessEvaluator.HasMenuAccess(currentUser, "AdminUsers", False, users, roles)
            End If
            If Not hasRolesAccess Then Return AccessDenied(ctx)
            ' Skips the user-route checks, which cannot match a role path, and goes straight to
            ' dispatch.
            GoTo processRoute
        End If

        ' Any non-GET on /administration/user or below needs write access to AdminUsers. GET
        ' /administration/user/permissions is excluded by the method test and is checked
        ' separately further down.
        If isUserMutation AndAlso Not AccessEvaluator.HasMenuAccess(currentUser, "AdminUsers", True, users, roles) Then Return AccessDenied(ctx)

        ' Listing users passes with read access to AdminUsers or, failing that, to AdminRoles.
        If normalizedPath = "/administration/users" Then
            Dim hasUsersAccess As Boolean = AccessEvaluator.HasMenuAccess(currentUser, "AdminUsers", False, users, roles)
            If Not hasUsersAccess Then
                hasUsersAccess = AccessEvaluator.HasMenuAccess(currentUser, "AdminRoles", False, users, roles)
            End If
            If Not hasUsersAccess Then Return AccessDenied(ctx)
        End If

        If normalizedPath = "/administration/adusers" OrElse normalizedPath = "/administration/directory/users" Then
            ' Directory search needs write access to AdminUsers; read access alone is denied.
            If Not AccessEvaluator.HasMenuAccess(currentUser, "AdminUsers", True, users, roles) Then Return AccessDenied(ctx)
        End If

        If normalizedPath = "/administration/user/permissions" Then
            Dim targetUsername As String = ctx.Request.Query("user")
            ' Callers may read their own permissions, with UsernamesMatch deciding what counts as
            ' the same user. Anyone else needs read access to AdminUsers. An allowed request
            ' without the user parameter still gets 400 from HandleLoadUserPermissions.
            If Not AccessEvaluator.UsernamesMatch(currentUser, targetUsername) _
                AndAlso Not AccessEvaluator.HasMenuAccess(currentUser, "AdminUsers", False, users, roles) Then
                Return AccessDenied(ctx)
            End If
        End If

' All access checks have passed by here. The order of the tests below matters: the permissions
' path must be matched before the final method-only fallthrough, which treats every remaining path
' as a user route.
processRoute:
        ' ── Dispatch ──────────────────────────────────────────────────────────
        If normalizedPath = "/administration/users" Then Return JsonConvert.SerializeObject(AdministrationManager.GetUsers())
        If normalizedPath = "/administration/roles" Then Return JsonConvert.SerializeObject(AdministrationManager.GetRoles())
        If normalizedPath = "/administration/user/permissions" Then Return Await HandleLoadUserPermissions(ctx)
        If normalizedPath = "/administration/adusers" OrElse normalizedPath = "/administration/directory/users" Then Return HandleSearchDirectoryUsers(ctx)
        If normalizedPath = "/administration/role" OrElse normalizedPath.StartsWith("/administration/role/") Then
            If method = "POST" Then Return Await HandleAddRole(ctx)
            If method = "PUT" Then Return Await HandleUpdateRole(ctx)
            ' The original-case path is passed so that the role ID is extracted unchanged.
            If method = "DELETE" Then Return Await HandleDeleteRole(ctx, path)
            ' Reached for a role path with a method other than POST, PUT or DELETE, such as GET
            ' /administration/role.
            Throw New InvalidOperationException("Unsupported identity administration route")
        End If
        ' Any path not matched above reaches the user handlers by method alone, which covers both
        ' /administration/user and /administration/user/{name}.
        If method = "POST" Then Return Await HandleAddUser(ctx)
        If method = "PUT" Then Return Await HandleUpdateUser(ctx)
        If method = "DELETE" Then Return Await HandleDeleteUser(ctx, path)

        ' Reached for a GET on a user path other than the permissions route.
        Throw New InvalidOperationException("Unsupported identity administration route")
    End Function

    Private Shared Async Function HandleAddRole(ctx As IOwinContext) As Task(Of String)
        Dim body As String = Await ReadBody(ctx)

        If String.IsNullOrWhiteSpace(body) Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.[error] = "Empty request body"})
        End If

        ' A new role needs only a non-blank Name. The whole deserialized object, including any Id
        ' it carries, is passed to AddRole.
        Dim role As RoleData = JsonConvert.DeserializeObject(Of RoleData)(body)
        If role Is Nothing OrElse String.IsNullOrWhiteSpace(role.Name) Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.[error] = "Invalid role data"})
        End If

        AdministrationManager.AddRole(role)
        Return JsonConvert.SerializeObject(New With {.success = True, .message = "Role added successfully"})
    End Function

    Private Shared Async Function HandleUpdateRole(ctx As IOwinContext) As Task(Of String)
        Dim body As String = Await ReadBody(ctx)

        If String.IsNullOrWhiteSpace(body) Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.[error] = "Empty request body"})
        End If

        Dim role As RoleData = JsonConvert.DeserializeObject(Of RoleData)(body)
        ' Updates are keyed by the Id in the body. The route gives no identifier here, because
        ' CanHandle accepts PUT only on /administration/role itself.
        If role Is Nothing OrElse String.IsNullOrWhiteSpace(role.Id) Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.[error] = "Invalid role data"})
        End If

        AdministrationManager.UpdateRole(role.Id, role)
        Return JsonConvert.SerializeObject(New With {.success = True, .message = "Role updated successfully"})
    End Function

    Private Shared Async Function HandleAddUser(ctx As IOwinContext) As Task(Of String)
        Dim body As String = Await ReadBody(ctx)

        If String.IsNullOrWhiteSpace(body) Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.[error] = "Empty request body"})
        End If

        Dim user As UserData = JsonConvert.DeserializeObject(Of UserData)(body)
        If user Is Nothing OrElse String.IsNullOrWhiteSpace(user.Username) Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.[error] = "Invalid user data"})
        End If

        ' The requested username must resolve to a directory user. A null result gives 400, and
        ' nothing is stored.
        Dim directoryUser As ADUserResult = EmailResolver.FindDirectoryUser(user.Username)
        If directoryUser Is Nothing Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.[error] = "The selected Windows directory user no longer exists or is disabled"})
        End If

        ' The stored username and email are replaced with the directory record's values, so the
        ' spelling and email sent by the client are discarded.
        user.Username = directoryUser.Username
        user.Email = directoryUser.Email

        AdministrationManager.AddUser(user)
        Return JsonConvert.SerializeObject(New With {.success = True, .message = "User added successfully"})
    End Function

End Class
