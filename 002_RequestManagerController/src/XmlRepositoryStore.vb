' Stores roles, menus, users, groups, data requests, request history and per-request sharing as
' XML files in one base directory. Connection and managed-file calls are passed through to two
' sub-repositories built on that same directory. Each operation loads its file fresh, edits the
' XmlDocument in memory and writes the whole file back through SaveXml; no document is kept
' between calls. The role and user readers use LoadRequiredXml and throw when their file is
' absent, while writers use LoadOrCreateXml, which writes a skeleton file before the edit. Steps
' that touch several files run in a fixed order: DeleteUser clears group memberships before
' removing the user, and DeleteDataRequest saves the request file, then drops sharing, then
' appends history.
Imports System.IO
Imports System.Xml
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' One instance serves every IDataProvider member. The only state is the base directory and the two
''' delegate repositories, all set once in the constructor, so file contents are always read from
''' disk rather than from memory.
''' </summary>
Friend Class XmlRepositoryStore
    Implements IDataProvider
    ''' <summary>
    ''' Normalized in the constructor. A caller-supplied path always ends with a backslash; the
    ''' fallback directory is stored exactly as GlobalUtility returns it.
    ''' </summary>
    Private ReadOnly _baseDirectory As String
    ''' <summary>
    ''' Built with the same base directory so connection files live beside the identity and request
    ''' files.
    ''' </summary>
    Private ReadOnly _connectionRepository As IConnectionRepository
    Private ReadOnly _managedFileRepository As IManagedFileRepository

    ''' <summary>
    ''' Exposes the normalized directory, including the trailing backslash added for caller-supplied
    ''' paths.
    ''' </summary>
    Friend ReadOnly Property BaseDirectory As String
        Get
            Return _baseDirectory
        End Get
    End Property

    ''' <summary>
    ''' Passing Nothing, an empty string or whitespace selects the shared configuration directory.
    ''' Passing "C:\cfg" stores "C:\cfg\", while "C:\cfg\" is kept unchanged.
    ''' </summary>
    Public Sub New(Optional baseDirectory As String = "")
        If String.IsNullOrWhiteSpace(baseDirectory) Then
            _baseDirectory = GlobalUtility.XmlConfigDirectory
        Else
            _baseDirectory = baseDirectory
            ' GetPath uses Path.Combine, which works with or without the separator. The suffix
            ' matters only to code that reads BaseDirectory or to the sub-repositories given this
            ' string.
            If Not _baseDirectory.EndsWith("\") Then _baseDirectory &= "\"
        End If
        ' Both sub-repositories must be created after _baseDirectory is final so they see the
        ' normalized path.
        _connectionRepository = New DataProviders.Xml.XmlConnectionRepository(_baseDirectory)
        _managedFileRepository = New DataProviders.Xml.XmlManagedFileRepository(_baseDirectory)
    End Sub

    Public ReadOnly Property ProviderType As String Implements IDataProvider.ProviderType
        Get
            ' Fixed identifier that callers can use to tell this file-based provider apart from
            ' other IDataProvider implementations.
            Return "xml"
        End Get
    End Property

    ' Menu methods
    Public Function GetAvailableMenus() As List(Of String) Implements IIdentityRepository.GetAvailableMenus
        ' Throws FileNotFoundException when Roles.xml is absent; this method never creates it.
        ' Menu elements without a usable name are skipped, and repeated names are kept in document
        ' order.
        Dim menus As New List(Of String)
        Dim doc = LoadRequiredXml("Roles.xml")
        Dim menuNodes = doc.SelectNodes("//Admin/Menus/Menu")
        If menuNodes IsNot Nothing Then
            For Each menuNode As XmlNode In menuNodes
                If menuNode Is Nothing Then Continue For
                Dim menuName = menuNode.Attributes("name")?.Value
                If Not String.IsNullOrWhiteSpace(menuName) Then
                    menus.Add(menuName)
                End If
            Next
        End If
        Return menus
    End Function

    ' Role methods
    Public Function GetRoles() As List(Of RoleData) Implements IIdentityRepository.GetRoles
        Dim roles As New List(Of RoleData)
        Dim doc = LoadRequiredXml("Roles.xml")
        Dim roleNodes = doc.SelectNodes("//Admin/Roles/Role")
        ' SelectNodes on a loaded document returns a list rather than Nothing, so an empty Roles
        ' section reaches the loop and yields an empty list.
        If roleNodes Is Nothing Then Return roles

        ' Records whether the loop wrote any new ids into the document, so the file is saved at
        ' most once per call.
        Dim rolePropertiesCorrected As Boolean = False

        For Each roleNode As XmlNode In roleNodes
            If roleNode Is Nothing Then Continue For
            Dim roleId = roleNode.Attributes("id")?.Value
            Dim roleName = roleNode.Attributes("name")?.Value
            ' A role without a name is dropped from the result but left in the file untouched.
            If String.IsNullOrWhiteSpace(roleName) Then Continue For

            ' Repairs a missing id on read: a new GUID is written into the in-memory node, and the
            ' file is saved after the loop. Two calls on an unrepaired file therefore never hand
            ' out different ids for the same role. Reading roles can therefore write Roles.xml.
            If String.IsNullOrWhiteSpace(roleId) Then
                roleId = Guid.NewGuid().ToString()
                DirectCast(roleNode, XmlElement).SetAttribute("id", roleId)
                rolePropertiesCorrected = True
            End If

            ' Each flag is true only for the text "true" in any letter case. A missing attribute,
            ' "yes" or "1" all read as false.
            Dim role As New RoleData With {
                .Id = roleId,
                .Name = roleName,
                .CanShareRequest = String.Equals(roleNode.Attributes("canShareRequest")?.Value, "true", StringComparison.OrdinalIgnoreCase),
                .CanApproveRequest = String.Equals(roleNode.Attributes("canApproveRequest")?.Value, "true", StringComparison.OrdinalIgnoreCase),
                .CanSelfAppprove = String.Equals(roleNode.Attributes("canSelfAppprove")?.Value, "true", StringComparison.OrdinalIgnoreCase),
                .Permissions = New List(Of PermissionData)()
            }
            Dim permNodes = roleNode.SelectNodes("Permissions/Permission")
            If permNodes IsNot Nothing Then
                For Each permNode As XmlNode In permNodes
                    If permNode Is Nothing Then Continue For
                    Dim menu = permNode.Attributes("menu")?.Value
                    Dim access = permNode.Attributes("access")?.Value
                    ' Permissions without a menu are skipped. A missing or blank access value
                    ' reads as "N", the same default AddRole and UpdateRole write.
                    If Not String.IsNullOrWhiteSpace(menu) Then
                        role.Permissions.Add(New PermissionData With {
                            .Menu = menu,
                            .Access = If(String.IsNullOrWhiteSpace(access), "N", access)
                        })
                    End If
                Next
            End If
            roles.Add(role)
        Next

        ' Saves only when an id was generated, so a plain read of a well-formed file leaves its
        ' timestamp alone.
        If rolePropertiesCorrected Then
            SaveXml("Roles.xml", doc)
        End If

        Return roles
    End Function

    Public Sub AddRole(roleData As RoleData) Implements IIdentityRepository.AddRole
        ' Only the name is required. An empty Id gets a GUID below, and flags default to False.
        If roleData Is Nothing OrElse String.IsNullOrWhiteSpace(roleData.Name) Then
            Throw New ArgumentException("Role data is invalid")
        End If

        ' Create default XML if necessary
        Dim doc = LoadOrCreateXml("Roles.xml", "<?xml version=""1.0"" encoding=""utf-8""?><Admin><Menus></Menus><Roles></Roles></Admin>")

        ' Check Name uniqueness
        If doc.SelectSingleNode($"//Admin/Roles/Role[@name={EscapeXPathValue(roleData.Name)}]") IsNot Nothing Then
            Throw New Exception("Role already exists")
        End If
        ' Reachable when an existing Roles.xml has a different layout, because LoadOrCreateXml
        ' only writes the skeleton for a missing file.
        Dim rolesNode = doc.SelectSingleNode("//Admin/Roles")
        If rolesNode Is Nothing Then
            Throw New Exception("Roles element not found in XML")
        End If
        ' A caller-supplied id is kept as is, which lets a role be recreated under a known id.
        Dim roleId = If(String.IsNullOrWhiteSpace(roleData.Id), Guid.NewGuid().ToString(), roleData.Id)
        Dim roleElement = doc.CreateElement("Role")
        roleElement.SetAttribute("id", roleId)
        roleElement.SetAttribute("name", roleData.Name)
        roleElement.SetAttribute("canShareRequest", If(roleData.CanShareRequest, "true", "false"))
        roleElement.SetAttribute("canApproveRequest", If(roleData.CanApproveRequest, "true", "false"))
        roleElement.SetAttribute("canSelfAppprove", If(roleData.CanSelfAppprove, "true", "false"))

        ' A Permissions element is always written, even when empty, so UpdateRole later finds it
        ' in place.
        Dim permissionsElement = doc.CreateElement("Permissions")
        If roleData.Permissions IsNot Nothing Then
            For Each perm As PermissionData In roleData.Permissions
                ' Same rules as GetRoles: skip entries without a menu and store "N" for a blank
                ' access value, so reading back gives exactly what was written.
                If perm Is Nothing OrElse String.IsNullOrWhiteSpace(perm.Menu) Then Continue For
                Dim permElement = doc.CreateElement("Permission")
                permElement.SetAttribute("menu", perm.Menu)
                permElement.SetAttribute("access", If(String.IsNullOrWhiteSpace(perm.Access), "N", perm.Access))
                permissionsElement.AppendChild(permElement)
            Next
        End If
        roleElement.AppendChild(permissionsElement)
        rolesNode.AppendChild(roleElement)
        SaveXml("Roles.xml", doc)
    End Sub

    Public Sub UpdateRole(roleId As String, roleData As RoleData) Implements IIdentityRepository.UpdateRole
        ' roleData.Name is not checked here, unlike in AddRole, and uniqueness of the new name is
        ' not rechecked.
        If String.IsNullOrWhiteSpace(roleId) OrElse roleData Is Nothing Then
            Throw New ArgumentException("Invalid parameters")
        End If

        ' Create default XML if necessary
        Dim doc = LoadOrCreateXml("Roles.xml", "<?xml version=""1.0"" encoding=""utf-8""?><Admin><Menus></Menus><Roles></Roles></Admin>")

        Dim roleNode = doc.SelectSingleNode($"//Admin/Roles/Role[@id={EscapeXPathValue(roleId)}]")
        If roleNode Is Nothing Then Throw New Exception("Role not found")
        ' A role node must carry a name attribute to be updated. The id attribute is never
        ' changed, so the role keeps its identity while being renamed.
        If roleNode.Attributes("name") Is Nothing Then Throw New Exception("Role node missing name attribute") ' Required attribute
        roleNode.Attributes("name").Value = roleData.Name

        ' For optional attributes
        SetOrCreateAttribute(doc, roleNode, "canShareRequest", If(roleData.CanShareRequest, "true", "false"))
        SetOrCreateAttribute(doc, roleNode, "canApproveRequest", If(roleData.CanApproveRequest, "true", "false"))
        SetOrCreateAttribute(doc, roleNode, "canSelfAppprove", If(roleData.CanSelfAppprove, "true", "false"))

        ' The permission list is replaced, not merged. An absent Permissions element is created,
        ' then every child is removed before the new list is written. Example: stored {A:R, B:W}
        ' updated with {B:R} ends as {B:R}.
        Dim permissionsNode = roleNode.SelectSingleNode("Permissions")
        If permissionsNode Is Nothing Then
            permissionsNode = doc.CreateElement("Permissions")
            roleNode.AppendChild(permissionsNode)
        End If
        ' XmlNode.RemoveAll drops the element's children and attributes; the Permissions element
        ' itself stays attached to the role.
        permissionsNode.RemoveAll()

        If roleData.Permissions IsNot Nothing Then
            For Each perm As PermissionData In roleData.Permissions
                If perm Is Nothing OrElse String.IsNullOrWhiteSpace(perm.Menu) Then Continue For
                Dim permElement = doc.CreateElement("Permission")
                permElement.SetAttribute("menu", perm.Menu)
                permElement.SetAttribute("access", If(String.IsNullOrWhiteSpace(perm.Access), "N", perm.Access))
                permissionsNode.AppendChild(permElement)
            Next
        End If
        SaveXml("Roles.xml", doc)
    End Sub

    Public Sub DeleteRole(roleId As String) Implements IIdentityRepository.DeleteRole
        If String.IsNullOrWhiteSpace(roleId) Then
            Throw New ArgumentException("Role ID is required")
        End If

        ' Create default XML if necessary
        Dim doc = LoadOrCreateXml("Roles.xml", "<?xml version=""1.0"" encoding=""utf-8""?><Admin><Menus></Menus><Roles></Roles></Admin>")

        ' Only the role element goes. Users.xml still lists this id under users' Roles, and
        ' GetUserPermissions then finds no permissions for it.
        Dim roleNode = doc.SelectSingleNode($"//Admin/Roles/Role[@id={EscapeXPathValue(roleId)}]")
        If roleNode Is Nothing Then Throw New Exception("Role not found")
        If roleNode.ParentNode Is Nothing Then Throw New Exception("Role node has no parent")
        roleNode.ParentNode.RemoveChild(roleNode)
        SaveXml("Roles.xml", doc)
    End Sub

    ' User methods
    Public Function GetUsers() As List(Of UserData) Implements IIdentityRepository.GetUsers
        Dim users As New List(Of UserData)
        Dim doc = LoadRequiredXml("Users.xml")
        ' Users without a username are skipped on read but left in the file.
        Dim userNodes = doc.SelectNodes("//Users/User")
        If userNodes Is Nothing Then Return users

        For Each userNode As XmlNode In userNodes
            If userNode Is Nothing OrElse userNode.Attributes Is Nothing Then Continue For
            Dim username = userNode.Attributes("username")?.Value
            If String.IsNullOrWhiteSpace(username) Then Continue For
            ' Text attributes that are missing become empty strings. ExpirationDate is passed
            ' through as stored text, with no date parsing.
            Dim user As New UserData With {
                .Username = username,
                .Disabled = String.Equals(userNode.Attributes("disabled")?.Value, "true", StringComparison.OrdinalIgnoreCase),
                .ExpirationDate = If(userNode.Attributes("expirationDate")?.Value, ""),
                .Comments = If(userNode.Attributes("comments")?.Value, ""),
                .Email = If(userNode.Attributes("email")?.Value, ""),
                .Roles = New List(Of String)() ' Initialize Roles to empty list
            }
            ' Role entries hold role ids, not names. They are collected in document order with
            ' blanks removed.
            Dim roleNodes = userNode.SelectNodes("Roles/Role")
            If roleNodes IsNot Nothing Then
                For Each roleNode As XmlNode In roleNodes
                    If roleNode Is Nothing OrElse roleNode.Attributes Is Nothing Then Continue For
                    Dim roleId = roleNode.Attributes("id")?.Value
                    If Not String.IsNullOrWhiteSpace(roleId) Then
                        user.Roles.Add(roleId)
                    End If
                Next
            End If
            users.Add(user)
        Next
        Return users
    End Function

    Public Sub AddUser(userData As UserData) Implements IIdentityRepository.AddUser
        If userData Is Nothing OrElse String.IsNullOrWhiteSpace(userData.Username) Then
            Throw New ArgumentException("User data is invalid")
        End If

        ' Create default XML if necessary
        Dim doc = LoadOrCreateXml("Users.xml", "<?xml version=""1.0"" encoding=""utf-8""?><Users></Users>")

        ' The username match is an exact, case-sensitive XPath comparison. RemoveUserFromGroups
        ' compares without regard to case.
        If doc.SelectSingleNode($"//Users/User[@username={EscapeXPathValue(userData.Username)}]") IsNot Nothing Then
            Throw New Exception("User already exists")
        End If
        Dim usersNode = doc.SelectSingleNode("//Users")
        If usersNode Is Nothing Then Throw New Exception("Users element not found in XML")
        Dim userElement = doc.CreateElement("User")
        userElement.SetAttribute("username", userData.Username)
        ' Blank optional fields are written as empty attributes, so every user element carries the
        ' same attribute set.
        userElement.SetAttribute("email", If(String.IsNullOrWhiteSpace(userData.Email), "", userData.Email))
        userElement.SetAttribute("disabled", If(userData.Disabled, "true", "false"))
        userElement.SetAttribute("expirationDate", If(String.IsNullOrWhiteSpace(userData.ExpirationDate), "", userData.ExpirationDate))
        userElement.SetAttribute("comments", If(String.IsNullOrWhiteSpace(userData.Comments), "", userData.Comments))
        Dim rolesElement = doc.CreateElement("Roles")
        If userData.Roles IsNot Nothing Then
            ' The values are written as role ids. GetUserPermissions looks them up against
            ' Role/@id, so role names placed here would match nothing. Blank entries are skipped
            ' and repeats are kept.
            For Each roleName In userData.Roles
                If String.IsNullOrWhiteSpace(roleName) Then Continue For
                Dim roleElement = doc.CreateElement("Role")
                roleElement.SetAttribute("id", roleName)
                rolesElement.AppendChild(roleElement)
            Next
        End If
        userElement.AppendChild(rolesElement)
        usersNode.AppendChild(userElement)
        SaveXml("Users.xml", doc)
    End Sub

    Public Sub UpdateUser(username As String, userData As UserData) Implements IIdentityRepository.UpdateUser
        If String.IsNullOrWhiteSpace(username) OrElse userData Is Nothing Then
            Throw New ArgumentException("Invalid parameters")
        End If

        ' Create default XML if necessary
        Dim doc = LoadOrCreateXml("Users.xml", "<?xml version=""1.0"" encoding=""utf-8""?><Users></Users>")

        Dim userNode = doc.SelectSingleNode($"//Users/User[@username={EscapeXPathValue(username)}]")
        If userNode Is Nothing Then Throw New InvalidOperationException("User not found")
        ' The username attribute is the key and is never rewritten, so a user cannot be renamed
        ' through this method.
        If userNode.Attributes Is Nothing Then Throw New InvalidOperationException("User node has no attributes")

        ' For optional attributes
        SetOrCreateAttribute(doc, userNode, "email", If(String.IsNullOrWhiteSpace(userData.Email), "", userData.Email))
        SetOrCreateAttribute(doc, userNode, "disabled", If(userData.Disabled, "true", "false"))
        SetOrCreateAttribute(doc, userNode, "expirationDate", If(String.IsNullOrWhiteSpace(userData.ExpirationDate), "", userData.ExpirationDate))
        SetOrCreateAttribute(doc, userNode, "comments", If(String.IsNullOrWhiteSpace(userData.Comments), "", userData.Comments))

        ' Role membership is replaced wholesale, the same way UpdateRole replaces permissions.
        Dim rolesNode = userNode.SelectSingleNode("Roles")
        If rolesNode Is Nothing Then
            rolesNode = doc.CreateElement("Roles")
            userNode.AppendChild(rolesNode)
        End If
        rolesNode.RemoveAll()

        If userData.Roles IsNot Nothing Then
            For Each roleName In userData.Roles
                If String.IsNullOrWhiteSpace(roleName) Then Continue For
                Dim roleElement = doc.CreateElement("Role")
                roleElement.SetAttribute("id", roleName)
                rolesNode.AppendChild(roleElement)
            Next
        End If
        SaveXml("Users.xml", doc)
    End Sub

    Public Sub DeleteUser(username As String) Implements IIdentityRepository.DeleteUser
        If String.IsNullOrWhiteSpace(username) Then Throw New ArgumentException("Username is required")

        ' Create default XML if necessary
        Dim doc = LoadOrCreateXml("Users.xml", "<?xml version=""1.0"" encoding=""utf-8""?><Users></Users>")

        ' The user is located and checked before anything is changed, so a missing user leaves
        ' both Users.xml and Groups.xml untouched.
        Dim userNode = doc.SelectSingleNode($"//Users/User[@username={EscapeXPathValue(username)}]")
        If userNode Is Nothing Then Throw New Exception("User not found")
        If userNode.ParentNode Is Nothing Then Throw New Exception("User node has no parent")
        ' Runs before the user is removed. Groups.xml is saved first, so if that step throws,
        ' Users.xml still holds the user and the call can be retried. Group ownership is not
        ' changed.
        RemoveUserFromGroups(username)
        userNode.ParentNode.RemoveChild(userNode)
        SaveXml("Users.xml", doc)
    End Sub

    ''' <summary>
    ''' Removes every membership of the user across all groups, matching usernames without regard to
    ''' case. May create an empty Groups.xml, since it loads through LoadOrCreateXml.
    ''' </summary>
    Private Sub RemoveUserFromGroups(username As String)
        ' Create default XML if necessary
        Dim doc = LoadOrCreateXml("Groups.xml", "<?xml version=""1.0"" encoding=""utf-8""?><Groups></Groups>")

        Dim modified = False
        Dim memberNodes = doc.SelectNodes("//Groups/Group/Members/Member")
        If memberNodes IsNot Nothing Then
            ' Matches are gathered first and removed after the scan, so the node list is not
            ' changed while it is being enumerated.
            Dim membersToRemove As New List(Of XmlNode)()
            For Each memberNode As XmlNode In memberNodes
                If memberNode Is Nothing OrElse memberNode.Attributes Is Nothing Then Continue For
                Dim memberUsername = memberNode.Attributes("username")?.Value
                If String.Equals(memberUsername, username, StringComparison.OrdinalIgnoreCase) Then
                    membersToRemove.Add(memberNode)
                End If
            Next
            For Each memberNode In membersToRemove
                If memberNode.ParentNode IsNot Nothing Then
                    memberNode.ParentNode.RemoveChild(memberNode)
                    modified = True
                End If
            Next
        End If

        ' Writes only when at least one membership was removed.
        If modified Then SaveXml("Groups.xml", doc)
    End Sub

    Public Function GetUserPermissions(username As String) As Dictionary(Of String, String) Implements IIdentityRepository.GetUserPermissions
        ' Keys compare without regard to case, so permissions from different roles for "Reports"
        ' and "reports" are merged into one entry.
        Dim permissions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Returns before touching any file. Otherwise both Users.xml and Roles.xml must exist, or
        ' FileNotFoundException is thrown even for an unknown user.
        If String.IsNullOrWhiteSpace(username) Then Return permissions

        Dim usersDoc = LoadRequiredXml("Users.xml")
        Dim rolesDoc = LoadRequiredXml("Roles.xml")

        Dim userRoleIds As New List(Of String)()
        Dim userNode = usersDoc.SelectSingleNode($"//Users/User[@username={EscapeXPathValue(username)}]")
        ' Unknown and disabled users both get an empty map. The expirationDate attribute is not
        ' consulted here.
        If userNode Is Nothing Then Return permissions
        Dim disabled = String.Equals(userNode.Attributes("disabled")?.Value, "true", StringComparison.OrdinalIgnoreCase)
        If disabled Then Return permissions

        For Each roleNode As XmlNode In userNode.SelectNodes("Roles/Role")
            Dim roleId = roleNode.Attributes("id")?.Value
            If Not String.IsNullOrWhiteSpace(roleId) Then
                userRoleIds.Add(roleId)
            End If
        Next

        ' Roles are processed in the order listed on the user. Every Permission of every matching
        ' role is fed to PermissionAccessEvaluator.Merge, which decides how repeated menus
        ' combine. A role id with no Role element adds nothing.
        For Each roleId In userRoleIds
            For Each permNode As XmlNode In rolesDoc.SelectNodes($"//Admin/Roles/Role[@id={EscapeXPathValue(roleId)}]/Permissions/Permission")
                Dim menu = permNode.Attributes("menu")?.Value
                Dim access = permNode.Attributes("access")?.Value
                PermissionAccessEvaluator.Merge(permissions, menu, access)
            Next
        Next

        Return permissions
    End Function

    ' Group methods
    Public Function GetGroups() As List(Of GroupData) Implements IIdentityRepository.GetGroups
        ' An empty username makes GetGroupsForUser return only groups whose visibility is
        ' "public". Private groups are not included.
        Return GetGroupsForUser("")
    End Function

    Public Function GetGroupsForUser(currentUsername As String) As List(Of GroupData) Implements IIdentityRepository.GetGroupsForUser
        Dim groups As New List(Of GroupData)
        ' A missing Groups.xml yields an empty list instead of the exception LoadRequiredXml would
        ' throw.
        If Not File.Exists(GetPath("Groups.xml")) Then Return groups

        Dim doc = LoadRequiredXml("Groups.xml")
        Dim groupNodes = doc.SelectNodes("//Groups/Group")
        If groupNodes Is Nothing Then Return groups
        For Each groupNode As XmlNode In groupNodes
            If groupNode Is Nothing OrElse groupNode.Attributes Is Nothing Then Continue For
            ' A group without a visibility attribute is treated as private.
            Dim visibility = If(groupNode.Attributes("visibility")?.Value, "private")
            Dim ownerUsername = groupNode.Attributes("owner")?.Value
            Dim groupId = groupNode.Attributes("id")?.Value
            Dim groupName = groupNode.Attributes("name")?.Value
            ' Id, name and owner may be Nothing when their attributes are absent; the group is
            ' still considered.
            Dim group As New GroupData With {
                .Id = groupId,
                .Name = groupName,
                .Owner = ownerUsername,
                .Visibility = visibility,
                .Members = New List(Of GroupMember)()
            }
            ' For private groups, determine if the user is an owner/member
            Dim isMember As Boolean = False
            Dim memberNodes = groupNode.SelectNodes("Members/Member")
            If memberNodes IsNot Nothing Then
                For Each memberNode As XmlNode In memberNodes
                    If memberNode Is Nothing OrElse memberNode.Attributes Is Nothing Then Continue For
                    Dim memberUsername = memberNode.Attributes("username")?.Value
                    ' The full member list is returned with the group. Members without an access
                    ' attribute default to "R".
                    group.Members.Add(New GroupMember(memberUsername, If(memberNode.Attributes("access")?.Value, "R")))
                    If Not String.IsNullOrWhiteSpace(currentUsername) AndAlso String.Equals(currentUsername, memberUsername, StringComparison.OrdinalIgnoreCase) Then
                        isMember = True
                    End If
                Next
            End If

            ' Visibility filter: public groups to everyone, private groups to owners/members
            Dim displayGroup As Boolean = False
            ' Visibility values are compared case-sensitively. "Public", an empty string or any
            ' other text matches neither branch, so such a group is hidden from every caller.
            If visibility = "public" Then
                displayGroup = True
            ElseIf visibility = "private" AndAlso Not String.IsNullOrWhiteSpace(currentUsername) Then
                ' A private group is shown to its owner even when the owner is not listed as a
                ' member. It is never shown for an empty username.
                displayGroup = String.Equals(ownerUsername, currentUsername, StringComparison.OrdinalIgnoreCase) OrElse isMember
            End If

            If displayGroup Then
                groups.Add(group)
            End If
        Next
        Return groups
    End Function

    Public Sub AddGroup(groupData As GroupData) Implements IIdentityRepository.AddGroup
        If groupData Is Nothing OrElse String.IsNullOrWhiteSpace(groupData.Name) Then
            Throw New ArgumentException("Group data is invalid")
        End If

        ' Check if a group with the same name already exists
        If GroupNameExists(groupData.Name, Nothing) Then
            Throw New ArgumentException($"A group with the name '{groupData.Name}' already exists")
        End If

        ValidateUniqueGroupMembers(groupData)

        ' Create default XML if necessary
        Dim doc = LoadOrCreateXml("Groups.xml", "<?xml version=""1.0"" encoding=""utf-8""?><Groups></Groups>")

        Dim groupsNode = doc.SelectSingleNode("//Groups")
        If groupsNode Is Nothing Then Throw New Exception("Groups element not found in XML")
        Dim groupElement = doc.CreateElement("Group")
        ' Ids are not checked for clashes; a caller-supplied id is stored as given.
        Dim groupId = If(String.IsNullOrWhiteSpace(groupData.Id), Guid.NewGuid().ToString(), groupData.Id)
        groupElement.SetAttribute("id", groupId)
        groupElement.SetAttribute("name", groupData.Name)
        groupElement.SetAttribute("owner", If(groupData.Owner, ""))
        ' Nothing becomes "private", but an empty string is stored as is, and GetGroupsForUser
        ' then hides the group from everyone.
        groupElement.SetAttribute("visibility", If(groupData.Visibility, "private"))
        Dim membersElement = doc.CreateElement("Members")
        If groupData.Members IsNot Nothing Then
            For Each member In groupData.Members
                ' Blank usernames are skipped here, while ValidateUniqueGroupMembers already
                ' rejected repeated names. Missing access is stored as "R".
                If member Is Nothing OrElse String.IsNullOrWhiteSpace(member.Username) Then Continue For
                Dim memberElement = doc.CreateElement("Member")
                memberElement.SetAttribute("username", member.Username)
                memberElement.SetAttribute("access", If(member.Access, "R"))
                membersElement.AppendChild(memberElement)
            Next
        End If
        groupElement.AppendChild(membersElement)
        groupsNode.AppendChild(groupElement)
        SaveXml("Groups.xml", doc)
    End Sub

    Public Sub UpdateGroup(groupId As String, groupData As GroupData) Implements IIdentityRepository.UpdateGroup
        If String.IsNullOrWhiteSpace(groupId) Then
            Throw New ArgumentException("Group ID is required")
        End If
        If String.IsNullOrWhiteSpace(groupData.Name) Then
            Throw New ArgumentException("Group name is required")
        End If

        ' Check if group name already exists
        If GroupNameExists(groupData.Name, groupId) Then
            Throw New ArgumentException($"A group with the name '{groupData.Name}' already exists")
        End If

        ValidateUniqueGroupMembers(groupData)

        ' Create default XML if necessary
        Dim doc = LoadOrCreateXml("Groups.xml", "<?xml version=""1.0"" encoding=""utf-8""?><Groups></Groups>")

        Dim groupNode = doc.SelectSingleNode($"//Groups/Group[@id={EscapeXPathValue(groupId)}]")
        If groupNode Is Nothing Then Throw New Exception($"Group with ID {groupId} not found")
        If groupNode.Attributes Is Nothing Then Throw New Exception("Group node has no attributes")
        ' The id attribute is never changed, so sharing entries that point at this group id stay
        ' linked after a rename.
        groupNode.Attributes("name").Value = groupData.Name
        SetOrCreateAttribute(doc, groupNode, "owner", If(groupData.Owner, ""))
        SetOrCreateAttribute(doc, groupNode, "visibility", If(groupData.Visibility, "private"))

        Dim membersNode = groupNode.SelectSingleNode("Members")
        If membersNode Is Nothing Then
            membersNode = doc.CreateElement("Members")
            groupNode.AppendChild(membersNode)
        Else
            membersNode.RemoveAll() ' Clear existing Members node
        End If

        If groupData.Members IsNot Nothing Then
            ' Members without a username are filtered out, as in AddGroup.
            For Each member In groupData.Members.Where(Function(m) m IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(m.Username))
                Dim memberElement = doc.CreateElement("Member")
                memberElement.SetAttribute("username", member.Username)
                memberElement.SetAttribute("access", If(member.Access, "R"))
                membersNode.AppendChild(memberElement)
            Next
        End If
        SaveXml("Groups.xml", doc)
    End Sub

    ''' <summary>
    ''' Names are compared without regard to case, over every stored group whatever its
    ''' visibility. The group with the id exceptGroupId is skipped.
    ''' </summary>
    Private Function GroupNameExists(name As String, exceptGroupId As String) As Boolean
        If Not File.Exists(GetPath("Groups.xml")) Then Return False
        For Each groupNode As XmlNode In LoadRequiredXml("Groups.xml").SelectNodes("//Groups/Group")
            ' The id comparison is ordinal and case-sensitive, while the name comparison ignores
            ' case.
            If String.Equals(groupNode.Attributes("name")?.Value, name, StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(groupNode.Attributes("id")?.Value, exceptGroupId) Then Return True
        Next
        Return False
    End Function

    Public Sub DeleteGroup(groupId As String) Implements IIdentityRepository.DeleteGroup
        If String.IsNullOrWhiteSpace(groupId) Then
            Throw New ArgumentException("Group ID is required")
        End If

        ' Create default XML if necessary
        Dim doc = LoadOrCreateXml("Groups.xml", "<?xml version=""1.0"" encoding=""utf-8""?><Groups></Groups>")

        Dim groupNode = doc.SelectSingleNode($"//Groups/Group[@id={EscapeXPathValue(groupId)}]")
        If groupNode Is Nothing Then Throw New Exception($"Group with ID {groupId} not found")
        If groupNode.ParentNode Is Nothing Then Throw New Exception("Group node has no parent")
        ' RequestSharing.xml is not touched, so request sharing entries keep this group id and its
        ' stored name.
        groupNode.ParentNode.RemoveChild(groupNode)
        SaveXml("Groups.xml", doc)
    End Sub

    ' Connection methods (delegated to XmlConnectionRepository)
    Public Function GetConnections() As List(Of ConnectionData) Implements IConnectionRepository.GetConnections
        ' The calls below pass through unchanged to the repositories built in the constructor;
        ' validation and storage rules are theirs.
        Return _connectionRepository.GetConnections()
    End Function

    Public Function GetConnection(id As String) As ConnectionData Implements IConnectionRepository.GetConnection
        Return _connectionRepository.GetConnection(id)
    End Function

    Public Sub AddConnection(connectionData As ConnectionData) Implements IConnectionRepository.AddConnection
        _connectionRepository.AddConnection(connectionData)
    End Sub

    Public Sub UpdateConnection(connectionData As ConnectionData) Implements IConnectionRepository.UpdateConnection
        _connectionRepository.UpdateConnection(connectionData)
    End Sub

    Public Sub DeleteConnection(id As String) Implements IConnectionRepository.DeleteConnection
        _connectionRepository.DeleteConnection(id)
    End Sub

    Public Function GetFileMetadata() As List(Of FileData) Implements IManagedFileRepository.GetFileMetadata
        Return _managedFileRepository.GetFileMetadata()
    End Function

    Public Sub UpsertFileMetadata(fileData As FileData) Implements IManagedFileRepository.UpsertFileMetadata
        _managedFileRepository.UpsertFileMetadata(fileData)
    End Sub

    Public Sub DeleteFileMetadata(fileType As String, fileName As String) Implements IManagedFileRepository.DeleteFileMetadata
        _managedFileRepository.DeleteFileMetadata(fileType, fileName)
    End Sub

    Public Function GetDataRequestsXml() As String Implements IRequestRepository.GetDataRequestsXml
        ' Returns the stored text as is, without parsing it.
        Return XmlFileHelper.ReadAllText(GetPath("DataRequests.xml"))
    End Function

    Public Sub SaveDataRequestsXml(rawXml As String) Implements IRequestRepository.SaveDataRequestsXml
        Dim xmlDoc As New XmlDocument()
        ' Nothing is stored as an empty Requests root. Parsing first means malformed text throws
        ' XmlException before the file is overwritten. The whole file is replaced.
        xmlDoc.LoadXml(If(rawXml, "<Requests></Requests>"))
        SaveXml("DataRequests.xml", xmlDoc)
    End Sub

    Public Sub UpsertDataRequest(rawRequestXml As String) Implements IRequestRepository.UpsertDataRequest
        If String.IsNullOrWhiteSpace(rawRequestXml) Then Throw New ArgumentException("rawRequestXml is required")

        Dim incomingDoc As New XmlDocument()
        ' Accepts either a bare Request root or a Requests wrapper; in the wrapped case only the
        ' first Request is used.
        incomingDoc.LoadXml(rawRequestXml)

        Dim incomingRequestNode As XmlNode = incomingDoc.SelectSingleNode("/Request")
        If incomingRequestNode Is Nothing Then incomingRequestNode = incomingDoc.SelectSingleNode("/Requests/Request")
        If incomingRequestNode Is Nothing Then Throw New ArgumentException("rawRequestXml must contain a Request node")

        ' The key is the text of the Key child element, and every request must have one.
        Dim requestKey As String = If(incomingRequestNode.SelectSingleNode("Key")?.InnerText, "")
        If String.IsNullOrWhiteSpace(requestKey) Then Throw New ArgumentException("Request Key is required")

        Dim doc = LoadOrCreateXml("DataRequests.xml", "<?xml version=""1.0"" encoding=""utf-8""?><Requests></Requests>")

        Dim requestsNode = doc.SelectSingleNode("/Requests")
        ' Covers a loaded DataRequests.xml whose root is not Requests.
        If requestsNode Is Nothing Then
            requestsNode = doc.CreateElement("Requests")
            doc.AppendChild(requestsNode)
        End If

        ' Key matching is an exact, case-sensitive string comparison of the Key child's text.
        ' GetRequestHistory matches keys without regard to case.
        Dim existing = doc.SelectSingleNode($"/Requests/Request[Key={EscapeXPathValue(requestKey)}]")
        ' The incoming node belongs to another XmlDocument and must be deep-imported before it can
        ' be inserted into this one.
        Dim importedRequestNode = doc.ImportNode(incomingRequestNode, True)

        ' Captured before the replace because afterwards the old node is detached, and an empty
        ' value marks an insert.
        Dim previousRequestXml As String = String.Empty
        If existing IsNot Nothing Then
            previousRequestXml = existing.OuterXml
        End If

        ' An existing request is replaced in place, keeping its position in the file. A new one is
        ' appended at the end.
        If existing IsNot Nothing AndAlso existing.ParentNode IsNot Nothing Then
            existing.ParentNode.ReplaceChild(importedRequestNode, existing)
        Else
            requestsNode.AppendChild(importedRequestNode)
        End If

        ' The request is saved before any history work, so a later history failure cannot undo or
        ' block the update.
        SaveXml("DataRequests.xml", doc)

        ' Best-effort update history logging
        If Not String.IsNullOrWhiteSpace(previousRequestXml) AndAlso Not String.Equals(previousRequestXml, importedRequestNode.OuterXml, StringComparison.Ordinal) Then
            Try
                Dim historyDoc As XmlDocument = LoadOrCreateXml("RequestHistory.xml", "<?xml version=""1.0"" encoding=""utf-8""?><RequestHistory></RequestHistory>")
                Dim historyRoot = historyDoc.SelectSingleNode("/RequestHistory")
                If historyRoot Is Nothing Then
                    historyRoot = historyDoc.CreateElement("RequestHistory")
                    historyDoc.AppendChild(historyRoot)
                End If

                Dim entryElement = historyDoc.CreateElement("Entry")

                Dim timestampElement = historyDoc.CreateElement("Timestamp")
                ' The "o" round-trip format keeps full precision and the UTC marker, which lets
                ' ParseHistoryTimestamp order entries reliably.
                timestampElement.InnerText = DateTime.UtcNow.ToString("o")
                entryElement.AppendChild(timestampElement)

                Dim requestKeyElement = historyDoc.CreateElement("RequestKey")
                requestKeyElement.InnerText = requestKey
                entryElement.AppendChild(requestKeyElement)

                Dim actionElement = historyDoc.CreateElement("Action")
                actionElement.InnerText = "UPDATE"
                entryElement.AppendChild(actionElement)

                Dim changedByElement = historyDoc.CreateElement("ChangedBy")
                ' The author comes from the incoming request's UpdatedBy child, empty when that
                ' element is absent.
                Dim updatedByNode = incomingRequestNode.SelectSingleNode("UpdatedBy")
                changedByElement.InnerText = If(updatedByNode Is Nothing, String.Empty, updatedByNode.InnerText)
                entryElement.AppendChild(changedByElement)

                Dim commentElement = historyDoc.CreateElement("Comment")
                commentElement.InnerText = String.Empty
                entryElement.AppendChild(commentElement)

                Dim beforeElement = historyDoc.CreateElement("Before")
                ' Before and After hold JSON, not XML, inside CDATA so the text is not parsed as
                ' markup. An unparseable snapshot becomes an empty string.
                beforeElement.AppendChild(historyDoc.CreateCDataSection(ConvertRequestXmlToJson(previousRequestXml)))
                entryElement.AppendChild(beforeElement)

                Dim afterElement = historyDoc.CreateElement("After")
                afterElement.AppendChild(historyDoc.CreateCDataSection(ConvertRequestXmlToJson(importedRequestNode.OuterXml)))
                entryElement.AppendChild(afterElement)

                historyRoot.AppendChild(entryElement)
                SaveXml("RequestHistory.xml", historyDoc)
            Catch ex As Exception
                Logger.Log.Warn($"{Me.GetType().Name}: Failed to append update history entry for request [{requestKey}]", ex)
            End Try
        End If
    End Sub

    Public Sub DeleteDataRequest(requestKey As String, Optional deletedBy As String = "") Implements IRequestRepository.DeleteDataRequest
        If String.IsNullOrWhiteSpace(requestKey) Then Throw New ArgumentException("requestKey is required")

        ' A missing key is a no-op: the file may be created empty, but sharing and history are
        ' left alone.
        Dim doc = LoadOrCreateXml("DataRequests.xml", "<?xml version=""1.0"" encoding=""utf-8""?><Requests></Requests>")

        Dim requestNode = doc.SelectSingleNode($"/Requests/Request[Key={EscapeXPathValue(requestKey)}]")
        If requestNode IsNot Nothing Then
            Dim previousRequestXml As String = requestNode.OuterXml
            ' The JSON snapshot is taken before removal, because the node is detached afterwards.
            Dim previousRequestJson As String = ConvertRequestXmlToJson(previousRequestXml)
            Dim deletedUser As String = If(deletedBy, String.Empty)
            ' An explicit deletedBy wins. Otherwise the request's last UpdatedBy value is
            ' recorded, which may be Nothing when that element is absent.
            If String.IsNullOrWhiteSpace(deletedUser) Then
                deletedUser = requestNode.SelectSingleNode("UpdatedBy")?.InnerText
            End If

            requestNode.ParentNode?.RemoveChild(requestNode)
            SaveXml("DataRequests.xml", doc)

            ' Runs outside the Try, so a sharing failure propagates to the caller even though the
            ' request is already gone from DataRequests.xml.
            DeleteRequestSharing(requestKey)

            ' Best-effort delete history logging
            Try
                Dim historyDoc As XmlDocument = LoadOrCreateXml("RequestHistory.xml", "<?xml version=""1.0"" encoding=""utf-8""?><RequestHistory></RequestHistory>")
                Dim historyRoot = historyDoc.SelectSingleNode("/RequestHistory")
                If historyRoot Is Nothing Then
                    historyRoot = historyDoc.CreateElement("RequestHistory")
                    historyDoc.AppendChild(historyRoot)
                End If

                Dim entryElement = historyDoc.CreateElement("Entry")

                Dim timestampElement = historyDoc.CreateElement("Timestamp")
                timestampElement.InnerText = DateTime.UtcNow.ToString("o")
                entryElement.AppendChild(timestampElement)

                Dim requestKeyElement = historyDoc.CreateElement("RequestKey")
                requestKeyElement.InnerText = requestKey
                entryElement.AppendChild(requestKeyElement)

                Dim actionElement = historyDoc.CreateElement("Action")
                actionElement.InnerText = "DELETE"
                entryElement.AppendChild(actionElement)

                Dim changedByElement = historyDoc.CreateElement("ChangedBy")
                changedByElement.InnerText = If(deletedUser, "")
                entryElement.AppendChild(changedByElement)

                Dim commentElement = historyDoc.CreateElement("Comment")
                commentElement.InnerText = ""
                entryElement.AppendChild(commentElement)

                Dim beforeElement = historyDoc.CreateElement("Before")
                beforeElement.AppendChild(historyDoc.CreateCDataSection(If(previousRequestJson, "")))
                entryElement.AppendChild(beforeElement)

                Dim afterElement = historyDoc.CreateElement("After")
                afterElement.AppendChild(historyDoc.CreateCDataSection(""))
                entryElement.AppendChild(afterElement)

                historyRoot.AppendChild(entryElement)
                SaveXml("RequestHistory.xml", historyDoc)
            Catch ex As Exception
                Logger.Log.Warn($"{Me.GetType().Name}: Failed to append delete history entry for request [{requestKey}]", ex)
            End Try
        End If
    End Sub

    Public Function GetRequestHistory(requestKey As String) As List(Of RequestHistoryEntry) Implements IRequestRepository.GetRequestHistory
        Dim entries As New List(Of RequestHistoryEntry)
        ' Blank keys and a missing history file both yield an empty list.
        If String.IsNullOrWhiteSpace(requestKey) Then Return entries

        Dim filePath As String = GetPath("RequestHistory.xml")
        If Not File.Exists(filePath) Then Return entries

        Dim doc As XmlDocument = XmlFileHelper.LoadXmlDocument(filePath)
        Dim entryNodes As XmlNodeList = doc.SelectNodes("/RequestHistory/Entry")
        If entryNodes Is Nothing Then Return entries

        For Each entryNode As XmlNode In entryNodes
            If entryNode Is Nothing Then Continue For
            Dim entryRequestKey As String = If(entryNode.SelectSingleNode("RequestKey")?.InnerText, "")
            ' Keys compare without regard to case here, unlike the exact XPath match used when
            ' storing requests.
            If Not String.Equals(entryRequestKey, requestKey, StringComparison.OrdinalIgnoreCase) Then Continue For

            entries.Add(New RequestHistoryEntry With {
                .Timestamp = If(entryNode.SelectSingleNode("Timestamp")?.InnerText, ""),
                .RequestKey = entryRequestKey,
                .Action = If(entryNode.SelectSingleNode("Action")?.InnerText, ""),
                .ChangedBy = If(entryNode.SelectSingleNode("ChangedBy")?.InnerText, ""),
                .Comment = If(entryNode.SelectSingleNode("Comment")?.InnerText, ""),
                .Before = ParseHistorySnapshot(entryNode.SelectSingleNode("Before")?.InnerText),
                .After = ParseHistorySnapshot(entryNode.SelectSingleNode("After")?.InnerText)
            })
        Next

        ' Sorted newest first by comparing right to left. Unparseable timestamps become
        ' DateTime.MinValue and sink to the end. List.Sort is not stable, so entries with equal
        ' timestamps may appear in any order.
        entries.Sort(Function(left, right) ParseHistoryTimestamp(right.Timestamp).CompareTo(ParseHistoryTimestamp(left.Timestamp)))
        Return entries
    End Function

    Public Function GetRequestSharing() As Dictionary(Of String, SharingInfo) Implements IRequestRepository.GetRequestSharing
        ' Keys compare without regard to case. A key listed twice in the file keeps the later
        ' entry, because the indexer assignment overwrites.
        Dim sharing As New Dictionary(Of String, SharingInfo)(StringComparer.OrdinalIgnoreCase)
        Dim filePath As String = GetPath("RequestSharing.xml")
        If Not File.Exists(filePath) Then Return sharing

        Dim doc As XmlDocument = XmlFileHelper.LoadXmlDocument(filePath)
        Dim requestNodes As XmlNodeList = doc.SelectNodes("//RequestSharing/Request")
        If requestNodes Is Nothing Then Return sharing

        For Each requestNode As XmlNode In requestNodes
            If requestNode Is Nothing OrElse requestNode.Attributes Is Nothing Then Continue For
            Dim key As String = requestNode.Attributes("key")?.Value
            If String.IsNullOrWhiteSpace(key) Then Continue For

            Dim info As New SharingInfo()

            Dim groupNodes As XmlNodeList = requestNode.SelectNodes("Groups/Group")
            If groupNodes IsNot Nothing Then
                For Each groupNode As XmlNode In groupNodes
                    If groupNode Is Nothing OrElse groupNode.Attributes Is Nothing Then Continue For
                    Dim groupId As String = groupNode.Attributes("id")?.Value
                    If String.IsNullOrWhiteSpace(groupId) Then Continue For
                    ' Shared group entries keep the name stored at sharing time; renaming the
                    ' group does not update it.
                    info.Groups.Add(New SharedGroup With {
                        .Id = groupId,
                        .Name = If(groupNode.Attributes("name")?.Value, "")
                    })
                Next
            End If

            Dim userNodes As XmlNodeList = requestNode.SelectNodes("Users/User")
            If userNodes IsNot Nothing Then
                For Each userNode As XmlNode In userNodes
                    If userNode Is Nothing OrElse userNode.Attributes Is Nothing Then Continue For
                    Dim username As String = userNode.Attributes("username")?.Value
                    If String.IsNullOrWhiteSpace(username) Then Continue For
                    info.Users.Add(New SharedUser With {
                        .Username = username,
                        .Access = If(userNode.Attributes("access")?.Value, "R")
                    })
                Next
            End If

            sharing(key) = info
        Next

        Return sharing
    End Function

    Public Sub UpsertRequestSharing(requestKey As String, sharing As SharingInfo) Implements IRequestRepository.UpsertRequestSharing
        If String.IsNullOrWhiteSpace(requestKey) Then Throw New ArgumentException("requestKey is required")

        Dim doc As XmlDocument = LoadOrCreateXml("RequestSharing.xml", "<?xml version=""1.0"" encoding=""utf-8""?><RequestSharing></RequestSharing>")

        Dim root = doc.SelectSingleNode("/RequestSharing")
        If root Is Nothing Then
            root = doc.CreateElement("RequestSharing")
            doc.AppendChild(root)
        End If

        ' The old entry is removed and a new one is appended, so an updated request moves to the
        ' end of the file.
        Dim existing As XmlNode = doc.SelectSingleNode($"/RequestSharing/Request[@key={EscapeXPathValue(requestKey)}]")
        If existing IsNot Nothing Then
            existing.ParentNode?.RemoveChild(existing)
        End If

        Dim requestElement = doc.CreateElement("Request")
        requestElement.SetAttribute("key", requestKey)

        Dim groupsElement = doc.CreateElement("Groups")
        Dim usersElement = doc.CreateElement("Users")

        ' A Nothing sharing object still writes a Request element with empty Groups and Users.
        ' That clears the sharing but keeps the key present, unlike DeleteRequestSharing.
        If sharing IsNot Nothing AndAlso sharing.Groups IsNot Nothing Then
            For Each g In sharing.Groups
                If g Is Nothing OrElse String.IsNullOrWhiteSpace(g.Id) Then Continue For
                Dim groupElement = doc.CreateElement("Group")
                groupElement.SetAttribute("id", g.Id)
                groupElement.SetAttribute("name", If(g.Name, ""))
                groupsElement.AppendChild(groupElement)
            Next
        End If

        If sharing IsNot Nothing AndAlso sharing.Users IsNot Nothing Then
            For Each u In sharing.Users
                If u Is Nothing OrElse String.IsNullOrWhiteSpace(u.Username) Then Continue For
                Dim userElement = doc.CreateElement("User")
                userElement.SetAttribute("username", u.Username)
                ' A blank access value, not only a missing one, is stored as "R".
                userElement.SetAttribute("access", If(String.IsNullOrWhiteSpace(u.Access), "R", u.Access))
                usersElement.AppendChild(userElement)
            Next
        End If

        requestElement.AppendChild(groupsElement)
        requestElement.AppendChild(usersElement)
        root.AppendChild(requestElement)
        SaveXml("RequestSharing.xml", doc)
    End Sub

    Public Sub DeleteRequestSharing(requestKey As String) Implements IRequestRepository.DeleteRequestSharing
        If String.IsNullOrWhiteSpace(requestKey) Then Throw New ArgumentException("requestKey is required")

        ' May create an empty RequestSharing.xml, but saves again only when an entry was actually
        ' removed.
        Dim doc As XmlDocument = LoadOrCreateXml("RequestSharing.xml", "<?xml version=""1.0"" encoding=""utf-8""?><RequestSharing></RequestSharing>")
        Dim existing As XmlNode = doc.SelectSingleNode($"/RequestSharing/Request[@key={EscapeXPathValue(requestKey)}]")
        If existing IsNot Nothing Then
            existing.ParentNode?.RemoveChild(existing)
            SaveXml("RequestSharing.xml", doc)
        End If
    End Sub

    Private Sub ValidateUniqueGroupMembers(groupData As GroupData)
        ' Check for duplicate usernames
        If groupData.Members IsNot Nothing AndAlso groupData.Members.Count > 0 Then
            Dim usernames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' HashSet.Add returns False for a name already seen, ignoring case, and FirstOrDefault
            ' stops at the first such member. Example: ann, Bob, ANN fails on the third and throws
            ' "Duplicate member: ANN". Blank usernames are ignored.
            Dim duplicate As GroupMember = groupData.Members.Where(Function(m) Not String.IsNullOrWhiteSpace(m.Username)).
                                                             FirstOrDefault(Function(m) Not usernames.Add(m.Username))
            If duplicate IsNot Nothing Then
                Throw New ArgumentException($"Duplicate member: {duplicate.Username}")
            End If
        End If
    End Sub

    ' Helper to get file path
    Private Function GetPath(fileName As String) As String
        ' Path.Combine inserts a separator when needed. A fileName that is itself a rooted path
        ' would replace the base directory.
        Return Path.Combine(_baseDirectory, fileName)
    End Function

    ' Helper to load required XML file (throws if not found)
    Private Function LoadRequiredXml(fileName As String) As XmlDocument
        Dim path As String = GetPath(fileName)
        ' The FileNotFoundException carries the full path so callers can report which file is
        ' missing.
        If Not File.Exists(path) Then Throw New FileNotFoundException($"{fileName} file not found", path)
        Return XmlFileHelper.LoadXmlDocument(path)
    End Function

    ' Helper to load XML file or create it with default content if it doesn't exist
    Private Function LoadOrCreateXml(fileName As String, defaultXml As String) As XmlDocument
        Dim path As String = GetPath(fileName)
        ' An existing file is returned as loaded, even if its root differs from defaultXml.
        If File.Exists(path) Then
            Return XmlFileHelper.LoadXmlDocument(path)
        Else
            ' Create file with default XML
            Dim doc As New XmlDocument()
            doc.LoadXml(defaultXml)
            ' The skeleton is written to disk right away, so the file exists even when the caller
            ' later throws.
            SaveXml(fileName, doc)
            Return doc
        End If
    End Function

    ' Helper to save XML using XmlFileHelper
    Private Sub SaveXml(fileName As String, xmlDoc As XmlDocument)
        ' Every write in this class goes through this single call, which takes the document and
        ' the full target path.
        XmlFileHelper.SaveXmlDocumentAtomic(xmlDoc, GetPath(fileName))
    End Sub

    ' Helper to set or create a child node
    Private Sub SetOrCreateChild(xmlDoc As XmlDocument, parent As XmlNode, childName As String, value As String)
        Dim childNode As XmlNode = parent.SelectSingleNode(childName)
        If childNode Is Nothing Then
            childNode = xmlDoc.CreateElement(childName)
            parent.AppendChild(childNode)
        End If
        childNode.InnerText = If(value, "")
    End Sub

    ' Helper to set or create an attribute on a node
    Private Sub SetOrCreateAttribute(xmlDoc As XmlDocument, node As XmlNode, name As String, value As String)
        ' Appending a fresh attribute first lets one assignment path serve both existing and new
        ' attributes.
        If node.Attributes(name) Is Nothing Then
            node.Attributes.Append(xmlDoc.CreateAttribute(name))
        End If
        ' Nothing is stored as an empty string so the attribute is never left without a value.
        node.Attributes(name).Value = If(value, "")
    End Sub

    Private Function ConvertRequestXmlToJson(rawRequestXml As String) As String
        Try
            ' Blank input and any parse or conversion error give an empty string, so history
            ' writing never fails on a bad snapshot.
            If String.IsNullOrWhiteSpace(rawRequestXml) Then Return String.Empty
            Dim xml As New XmlDocument()
            xml.LoadXml(rawRequestXml)
            ' The third argument omits the root element name. "<Request><Key>A</Key></Request>"
            ' becomes {"Key":"A"} on one line, because Formatting.None is used.
            Return JsonConvert.SerializeXmlNode(xml, Newtonsoft.Json.Formatting.None, True)
        Catch
            Return String.Empty
        End Try
    End Function

    Private Shared Function ParseHistorySnapshot(raw As String) As Object
        ' Blank input maps to Nothing, which is what a DELETE entry's empty After section
        ' produces.
        If String.IsNullOrWhiteSpace(raw) Then Return Nothing
        Try
            Return JToken.Parse(raw)
        Catch
            ' Text that is not valid JSON is returned unchanged as a string.
            Return raw
        End Try
    End Function

    Private Shared Function ParseHistoryTimestamp(raw As String) As DateTime
        Dim parsed As DateTime
        ' Parses with the current culture settings. Anything unreadable becomes DateTime.MinValue,
        ' which the history sort places last.
        If DateTime.TryParse(raw, parsed) Then Return parsed
        Return DateTime.MinValue
    End Function


    ' Helper to quote a value as an XPath string literal
    Private Function EscapeXPathValue(value As String) As String
        ' XPath reads no entity references, so the value goes in as it is, quotes included.
        ' Nothing becomes an empty string; a value with both quote kinds is built with concat().
        Dim text As String = If(value, String.Empty)
        ' O'Brien contains no double quote, so it goes to the next line and becomes "O'Brien" in
        ' double quotes.
        If Not text.Contains("'") Then Return "'" & text & "'"
        If Not text.Contains("""") Then Return """" & text & """"
        ' a'b"c becomes concat('a', "'", 'b"c'): each single quote is closed off, emitted as a
        ' double-quoted piece, then reopened.
        Return "concat('" & text.Replace("'", "', ""'"", '") & "')"
    End Function
End Class
