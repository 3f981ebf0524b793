' Decides, for a named user, which requests they may see or edit and which menus they may use,
' from user, role and group lists the caller passes on every call; the class keeps no per-user
' state. Apart from IsRegisteredUser, user identity is matched through UsernamesMatch, which
' ignores case and tolerates a domain prefix or mail suffix on one side only. Menu and
' administration checks find the active user, resolve each role Id against the roles list and
' inspect that role's permissions, with demo mode answering before any lookup.
' FilterVisibleRequests ties these together: it computes the caller's group Ids once, then loads
' details per request and applies CanSeeRequest and CanEditRequest.
Imports System.Collections.Generic
Imports System.Linq

''' <summary>
''' Centralised access-control logic for requests and administration menus.
''' </summary>
Public NotInheritable Class RequestAccessEvaluator

    ''' <summary>Administration menu names.</summary>
    Private Shared ReadOnly ADMIN_MENUS As New HashSet(Of String)(
        StringComparer.OrdinalIgnoreCase) From {
        "AdminSettings", "AdminRoles", "AdminUsers", "AdminGroups", "AdminConnections"
    }

    ''' <summary>
    ''' Holds no instance state; the only shared data is the read-only admin menu set, so instances
    ''' differ in nothing.
    ''' </summary>
    Public Sub New()
    End Sub

    ' -----------------------------------------------------------------------
    ' Public API
    ' -----------------------------------------------------------------------

    ''' <summary>
    ''' Returns True when <paramref name="currentUser"/> exists as an active
    ''' (not disabled) user in <paramref name="users"/>.
    ''' </summary>
    Public Function IsRegisteredUser(currentUser As String, users As IEnumerable(Of Controller.UserData)) As Boolean
        ' A blank or Nothing name is never registered; returning here also keeps Trim from being
        ' called on Nothing below.
        If String.IsNullOrWhiteSpace(currentUser) Then Return False
        ' Unlike FindActiveUser, this compares trimmed names exactly (ignoring case) without
        ' stripping a domain prefix or mail suffix, so "CORP\alice" is not registered when the
        ' list holds only "alice". Disabled users and Nothing entries are skipped, and a Nothing
        ' list yields False.
        Return (If(users, Enumerable.Empty(Of Controller.UserData)())).Any(Function(user) user IsNot Nothing AndAlso Not user.Disabled AndAlso String.Equals((If(user.Username, "")).Trim(), currentUser.Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Filters <paramref name="requestList"/>, keeping only items the
    ''' <paramref name="currentUser"/> is permitted to see.  Full-access
    ''' admins receive the list with CanEdit=True.  Non-admins must be
    ''' listed on the request (Owner, UpdatedBy, or Sharing.Users/Groups).
    ''' </summary>
    Public Function FilterVisibleRequests(requestList As List(Of Controller.RequestListItem),
                                           worker As Controller.IRequestWorker,
                                           currentUser As String,
                                           users As IEnumerable(Of Controller.UserData),
                                           roles As IEnumerable(Of Controller.RoleData),
                                           groups As IEnumerable(Of Controller.GroupData)) As List(Of Controller.RequestListItem)
        ' A Nothing list gives a new empty list rather than Nothing, so callers can always
        ' enumerate the result.
        If requestList Is Nothing Then
            Return New List(Of Controller.RequestListItem)()
        End If

        ' Admins bypass all per-request checks and no details are loaded: the same list instance
        ' is returned, changed in place, still holding any Nothing entries and items with blank
        ' keys.
        If HasAdministrationFullAccess(currentUser, users, roles) Then
            For Each item As Controller.RequestListItem In requestList
                If item IsNot Nothing Then item.CanEdit = True
            Next
            Return requestList
        End If

        ' Group membership is computed once here and reused for every item, instead of scanning
        ' the groups per request.
        Dim userGroupIds As HashSet(Of String) = GetUserGroupIds(currentUser, groups)
        Dim visible As New List(Of Controller.RequestListItem)

        ' Each remaining item costs one worker.GetRequestDetails call; items with no Key are
        ' dropped because there is nothing to load.
        For Each item As Controller.RequestListItem In requestList
            If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.Key) Then Continue For
            ' Any exception while loading or evaluating a single item drops that item from the
            ' result without stopping the loop.
            Try
                Dim detail As Controller.RequestDetails = worker.GetRequestDetails(item.Key)
                If Me.CanSeeRequest(detail, currentUser, userGroupIds) Then
                    ' CanEdit is only set on items that are returned; hidden items keep whatever
                    ' value they had.
                    item.CanEdit = CanEditRequest(detail, currentUser, groups, users, roles)
                    visible.Add(item)
                End If
            Catch
            End Try
        Next

        Return visible
    End Function

    ''' <summary>
    ''' Returns True when the user may edit the specific <paramref name="details"/>.
    ''' Grant order: administration full access --> requests:f --> full-access share --> shared-group member with F access.
    ''' </summary>
    Public Function CanEditRequest(details As Controller.RequestDetails,
                                   currentUser As String,
                                   groups As IEnumerable(Of Controller.GroupData),
                                   users As IEnumerable(Of Controller.UserData),
                                   roles As IEnumerable(Of Controller.RoleData)) As Boolean
        If details Is Nothing Then Return False
        ' Role-based grants are checked first and end the check before any sharing data is read.
        If HasAdministrationFullAccess(currentUser, users, roles) Then Return True
        ' Edit rights on the Requests menu allow editing every request, not just shared ones.
        If HasMenuAccess(currentUser, "Requests", requireFullAccess:=True, users:=users, roles:=roles) Then Return True

        Dim sharing As Controller.SharingInfo = details.Sharing
        ' A direct user share grants edit only when its Access passes HasFullShareAccess; a read
        ' share still lets the user see the request through CanSeeRequest but not edit it.
        If sharing IsNot Nothing AndAlso sharing.Users IsNot Nothing AndAlso
           sharing.Users.Any(Function(sharedUser) sharedUser IsNot Nothing AndAlso
                                       Me.UsernamesMatch(sharedUser.Username, currentUser) AndAlso
                                       HasFullShareAccess(sharedUser.Access)) Then
            Return True
        End If

        ' Case-insensitive, so group Ids in the share and in the groups list need not agree in
        ' case.
        Dim editableGroupIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If sharing IsNot Nothing AndAlso sharing.Groups IsNot Nothing Then
            For Each sharedGroup As Controller.SharedGroup In sharing.Groups
                If sharedGroup IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(sharedGroup.Id) Then
                    editableGroupIds.Add(sharedGroup.Id)
                End If
            Next
        End If

        ' With no usable group shares there is nothing left that could grant edit.
        If editableGroupIds.Count = 0 Then Return False

        ' For a group share the share entry's own access is not consulted; the user must be a
        ' member of a shared group whose membership record has Access "F". A member with Access
        ' Nothing is treated as "R", so e.g. alice in shared group G1 with Access "r" can see but
        ' not edit.
        Return (If(groups, Enumerable.Empty(Of Controller.GroupData)())).Any(Function(group) group IsNot Nothing AndAlso editableGroupIds.Contains(If(group.Id, "")) AndAlso
            (If(group.Members, Enumerable.Empty(Of Controller.GroupMember)())).Any(Function(member) member IsNot Nothing AndAlso
                    Me.UsernamesMatch(member.Username, currentUser) AndAlso
                    String.Equals(If(member.Access, "R"), "F", StringComparison.OrdinalIgnoreCase)))
    End Function

    ''' <summary>
    ''' Trimmed and upper-cased before comparison, so " rw " becomes "RW" and grants edit, while
    ''' "R", blank or Nothing do not. The accepted values are F, RW, W, U and UPDATE.
    ''' </summary>
    Private Shared Function HasFullShareAccess(access As String) As Boolean
        Dim normalized As String = (If(access, "")).Trim().ToUpperInvariant()
        Return normalized = "F" OrElse normalized = "RW" OrElse normalized = "W" OrElse normalized = "U" OrElse normalized = "UPDATE"
    End Function

    ''' <summary>
    ''' Returns True when the user can see the request (not necessarily edit it).
    ''' A user sees a request when they are the Owner (or UpdatedBy when no
    ''' owner is set), or listed explicitly in Sharing.Users or Sharing.Groups.
    ''' <paramref name="userGroupIds"/> should be pre-computed via
    ''' GetUserGroupIds() — pass Nothing when no group IDs are available.
    ''' </summary>
    Public Function CanSeeRequest(details As Controller.RequestDetails,
                                  currentUser As String,
                                  userGroupIds As ISet(Of String)) As Boolean
        If details Is Nothing Then Return False
        ' Owner wins; UpdatedBy is only consulted when Owner is blank. E.g. Owner "" with
        ' UpdatedBy "bob" lets bob see it, but Owner "carol" with UpdatedBy "bob" does not.
        If UsernamesMatch(If(String.IsNullOrWhiteSpace(details.Owner), details.UpdatedBy, details.Owner), currentUser) Then Return True

        Dim sharing As Controller.SharingInfo = details.Sharing
        If sharing Is Nothing Then Return False

        ' Any user share counts for visibility, whatever its Access value.
        If sharing.Users IsNot Nothing AndAlso
           sharing.Users.Any(Function(user) user IsNot Nothing AndAlso Me.UsernamesMatch(user.Username, currentUser)) Then
            Return True
        End If

        ' Group shares only count when the caller supplied group Ids; with userGroupIds Nothing, a
        ' user reachable only through a group share is refused. Contains uses the set's own
        ' comparer, which is case-insensitive when the set comes from GetUserGroupIds.
        Return sharing.Groups IsNot Nothing AndAlso
               userGroupIds IsNot Nothing AndAlso
               sharing.Groups.Any(Function(group) group IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(group.Id) AndAlso userGroupIds.Contains(group.Id))
    End Function

    ''' <summary>
    ''' Returns True in demo mode, or when the user is registered and has Edit
    ''' access in at least one of the administration menus (AdminSettings,
    ''' AdminRoles, AdminUsers, AdminGroups, AdminConnections).
    ''' </summary>
    Public Function HasAdministrationFullAccess(currentUser As String,
                                                users As IEnumerable(Of Controller.UserData),
                                                roles As IEnumerable(Of Controller.RoleData)) As Boolean
        ' Demo mode grants administration to every caller, even unknown or disabled names, before
        ' any list is read.
        If Controller.AdministrationManager.IsDemoMode() Then Return True

        Dim user As Controller.UserData = FindActiveUser(currentUser, users)
        ' A user who is missing, disabled or has no roles has no administration rights.
        If user Is Nothing OrElse user.Roles Is Nothing OrElse user.Roles.Count = 0 Then Return False

        Dim roleList As IEnumerable(Of Controller.RoleData) = If(roles, Enumerable.Empty(Of Controller.RoleData)())
        ' Role Ids are resolved case-insensitively, an Id with no matching role is skipped, and
        ' the first match wins if roles repeat. Only an exact "F" on one of the five ADMIN_MENUS
        ' entries grants: unlike HasMenuAccess the Access value is not trimmed, so "F " does not
        ' count, and "R" on an admin menu never does.
        For Each roleId As String In user.Roles
            Dim role As Controller.RoleData = roleList.FirstOrDefault(Function(candidate) candidate IsNot Nothing AndAlso String.Equals(candidate.Id, roleId, StringComparison.OrdinalIgnoreCase))
            If role IsNot Nothing AndAlso role.Permissions IsNot Nothing AndAlso
               role.Permissions.Any(Function(permission) permission IsNot Nothing AndAlso
                                                      ADMIN_MENUS.Contains(If(permission.Menu, "")) AndAlso
                                                      String.Equals(If(permission.Access, ""), "F", StringComparison.OrdinalIgnoreCase)) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Same user and role resolution as HasAdministrationFullAccess, but the grant is a role's
    ''' CanApproveRequest flag; any one approving role suffices, and demo mode approves for
    ''' everyone.
    ''' </summary>
    Public Function HasApproveRequestAccess(currentUser As String,
                                            users As IEnumerable(Of Controller.UserData),
                                            roles As IEnumerable(Of Controller.RoleData)) As Boolean
        If Controller.AdministrationManager.IsDemoMode() Then Return True

        Dim user As Controller.UserData = FindActiveUser(currentUser, users)
        If user Is Nothing OrElse user.Roles Is Nothing OrElse user.Roles.Count = 0 Then Return False

        Dim roleList As IEnumerable(Of Controller.RoleData) = If(roles, Enumerable.Empty(Of Controller.RoleData)())
        Return user.Roles.Any(Function(roleId)
                                  Dim role As Controller.RoleData = roleList.FirstOrDefault(Function(candidate) candidate IsNot Nothing AndAlso String.Equals(candidate.Id, roleId, StringComparison.OrdinalIgnoreCase))
                                  Return role IsNot Nothing AndAlso role.CanApproveRequest
                              End Function)
    End Function

    ''' <summary>
    ''' Generic permission check for one menu name.
    ''' Pass <paramref name="requireFullAccess"/>=True to demand Edit (requests:f);
    ''' pass False to accept Read or Edit (requests:r or requests:f).
    ''' </summary>
    Public Function HasMenuAccess(currentUser As String,
                                  menuName As String,
                                  requireFullAccess As Boolean,
                                  users As IEnumerable(Of Controller.UserData),
                                  roles As IEnumerable(Of Controller.RoleData)) As Boolean
        ' A blank menu name is refused even in demo mode.
        If String.IsNullOrWhiteSpace(menuName) Then Return False

        ' In demo mode every menu is open to any caller at any access level, except
        ' AdminConnections and AdminSettings, which are refused outright.
        If Controller.AdministrationManager.IsDemoMode() Then
            Return Not String.Equals(menuName, "AdminConnections", StringComparison.OrdinalIgnoreCase) AndAlso
                   Not String.Equals(menuName, "AdminSettings", StringComparison.OrdinalIgnoreCase)
        End If

        Dim user As Controller.UserData = FindActiveUser(currentUser, users)
        If user Is Nothing OrElse user.Roles Is Nothing OrElse user.Roles.Count = 0 Then Return False

        Dim roleList As IEnumerable(Of Controller.RoleData) = If(roles, Enumerable.Empty(Of Controller.RoleData)())
        ' Scans all roles and permissions until one grants, so "R" in one role and "F" in another
        ' still satisfies a full-access request.
        For Each roleId As String In user.Roles
            Dim role As Controller.RoleData = roleList.FirstOrDefault(Function(candidate) candidate IsNot Nothing AndAlso String.Equals(candidate.Id, roleId, StringComparison.OrdinalIgnoreCase))
            If role Is Nothing OrElse role.Permissions Is Nothing Then Continue For
            For Each permission As Controller.PermissionData In role.Permissions
                If permission IsNot Nothing AndAlso String.Equals(permission.Menu, menuName, StringComparison.OrdinalIgnoreCase) Then
                    ' Access is trimmed and compared ignoring case: "f" always grants, "R" grants
                    ' only when requireFullAccess is False, and any other value grants nothing.
                    Dim access As String = (If(permission.Access, String.Empty)).Trim()
                    If String.Equals(access, "F", StringComparison.OrdinalIgnoreCase) Then Return True
                    If Not requireFullAccess AndAlso String.Equals(access, "R", StringComparison.OrdinalIgnoreCase) Then Return True
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the set of group Ids in which <paramref name="currentUser"/>
    ''' is a member.  Used to resolve group-based share access for non-admin
    ''' users without loading per-request data.
    ''' </summary>
    Public Function GetUserGroupIds(currentUser As String, groups As IEnumerable(Of Controller.GroupData)) As HashSet(Of String)
        ' Case-insensitive set, so Ids differing only in case collapse into one entry and later
        ' Contains lookups ignore case.
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each group As Controller.GroupData In If(groups, Enumerable.Empty(Of Controller.GroupData)())
            ' Groups without an Id or member list are skipped; membership uses UsernamesMatch, so
            ' "CORP\alice" matches member "alice". A Nothing groups list gives an empty set.
            If group IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(group.Id) AndAlso
               group.Members IsNot Nothing AndAlso
               group.Members.Any(Function(member) member IsNot Nothing AndAlso UsernamesMatch(member.Username, currentUser)) Then
                result.Add(group.Id)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Case-insensitive username comparison that strips Windows domain
    ''' prefixes (DOMAIN\user) and email domain suffixes (user@example.com)
    ''' when at most one of the two names carries one.
    ''' </summary>
    Public Function UsernamesMatch(left As String, right As String) As Boolean
        ' Both sides are trimmed and lower-cased first; Nothing becomes empty and then never
        ' matches, even against another empty name.
        Dim normalizedLeft As String = NormalizeUsername(left)
        Dim normalizedRight As String = NormalizeUsername(right)

        If String.IsNullOrWhiteSpace(normalizedLeft) OrElse String.IsNullOrWhiteSpace(normalizedRight) Then Return False
        ' Identical names match here, including identical qualified names such as "corp\alice" on
        ' both sides.
        If String.Equals(normalizedLeft, normalizedRight, StringComparison.OrdinalIgnoreCase) Then Return True

        ' Takes the part after the last backslash, then below the part before the first '@',
        ' giving the short name.
        Dim leftName As String = normalizedLeft.Split("\"c).LastOrDefault()
        Dim rightName As String = normalizedRight.Split("\"c).LastOrDefault()
        If leftName Is Nothing Then leftName = normalizedLeft
        If rightName Is Nothing Then rightName = normalizedRight

        Dim leftPlain As String = leftName.Split("@"c).FirstOrDefault()
        Dim rightPlain As String = rightName.Split("@"c).FirstOrDefault()
        ' Two different qualified names are different accounts, whatever their short names.
        If leftPlain <> normalizedLeft AndAlso rightPlain <> normalizedRight Then Return False
        Return Not String.IsNullOrWhiteSpace(leftPlain) AndAlso String.Equals(leftPlain, rightPlain, StringComparison.OrdinalIgnoreCase)
    End Function

    ' -----------------------------------------------------------------------
    ' Private helpers
    ' -----------------------------------------------------------------------

    Private Function FindActiveUser(currentUser As String, users As IEnumerable(Of Controller.UserData)) As Controller.UserData
        ' Returns the first active user matched through UsernamesMatch, so a domain-qualified
        ' caller can resolve to a plain stored name; Nothing when none match or the list is
        ' Nothing.
        Return (If(users, Enumerable.Empty(Of Controller.UserData)())).FirstOrDefault(Function(user) user IsNot Nothing AndAlso Not user.Disabled AndAlso UsernamesMatch(user.Username, currentUser))
    End Function

    Private Shared Function NormalizeUsername(value As String) As String
        ' Turns Nothing into an empty string and trims surrounding spaces, so " Alice " compares
        ' as "alice".
        Return (If(value, "")).Trim().ToLowerInvariant()
    End Function

End Class
