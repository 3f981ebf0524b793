' Stores identity, connection, file-metadata and data-request records in PostgreSQL, using
' parameterized Npgsql commands for every operation. Each public operation first calls
' EnsureSchema, which opens its own short connection to check that the tables exist. It then opens
' a fresh connection through OpenConnection for the real work and disposes it when done. Writes
' that span several statements run in one transaction, which is rolled back and the error rethrown
' on any failure. Child collections such as role permissions, user roles, group members and
' request sharing are replaced as a whole: the old rows are deleted and the new list is inserted.
' Data requests are stored as one row per Request element with its Sharing element removed, and
' updates add JSON before/after snapshots to a history table.
Imports Npgsql
Imports System.Xml
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Its members also carry Implements clauses for IIdentityRepository, IConnectionRepository,
''' IManagedFileRepository and IRequestRepository, so one instance serves as the store for roles,
''' users, groups, connections, file metadata and requests alike.
''' </summary>
Friend Class PostgreSqlRepositoryStore
    Implements IDataProvider
    ''' <summary>
    ''' This is the only state the class keeps between calls. Every method builds its own connection
    ''' from it, so calls do not share a connection or a transaction.
    ''' </summary>
    Private ReadOnly _connectionString As String

    Public Sub New(connectionString As String)
        ' Nothing is turned into an empty string here, so construction never fails. A missing
        ' setting shows up later as the InvalidOperationException from OpenConnection, on the
        ' first call that touches the database.
        _connectionString = If(connectionString, String.Empty)
    End Sub

    Public ReadOnly Property ProviderType As String Implements IDataProvider.ProviderType
        Get
            ' Matches the value named in OpenConnection's error message,
            ' "ProviderType=postgresql".
            Return "postgresql"
        End Get
    End Property

    ''' <summary>
    ''' Returns each menu name that appears in any role permission, once, in the order the database
    ''' sorts them. The BTRIM test drops menus that are empty or made only of spaces, so the list
    ''' never holds a blank entry.
    ''' </summary>
    Public Function GetAvailableMenus() As List(Of String) Implements IIdentityRepository.GetAvailableMenus
        Dim menus As New List(Of String)
        EnsureSchema()
        Using conn = OpenConnection()
            Using cmd = New NpgsqlCommand("SELECT DISTINCT Menu FROM Rqm_RolePermissions WHERE Menu IS NOT NULL AND BTRIM(Menu) <> '' ORDER BY Menu", conn)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        menus.Add(If(reader("Menu"), "").ToString())
                    End While
                End Using
            End Using
        End Using
        Return menus
    End Function

    ''' <summary>
    ''' Reads in two passes over one connection. Roles go into a map keyed by Id, then each
    ''' permission row is attached to its role. The SQL has no ORDER BY, so callers should not
    ''' expect the list in any particular order.
    ''' </summary>
    Public Function GetRoles() As List(Of RoleData) Implements IIdentityRepository.GetRoles
        EnsureSchema()
        ' The map ignores case, so "ADMIN" and "admin" count as the same role Id in both passes
        ' below.
        Dim roleMap As New Dictionary(Of String, RoleData)(StringComparer.OrdinalIgnoreCase)

        Using conn = OpenConnection()
            Using cmd = New NpgsqlCommand("SELECT Id, Name, CanShareRequest, CanApproveRequest, CanSelfApprove FROM Rqm_Roles", conn)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim role = New RoleData With {
                            .Id = If(reader("Id"), "").ToString(),
                            .Name = If(reader("Name"), "").ToString(),
                            .CanShareRequest = Convert.ToBoolean(reader("CanShareRequest")),
                            .CanApproveRequest = Convert.ToBoolean(reader("CanApproveRequest")),
                            .CanSelfAppprove = Convert.ToBoolean(reader("CanSelfApprove")),
                            .Permissions = New List(Of PermissionData)()
                        }

                        ' Rows with a blank Id are left out. A later row whose Id differs only in
                        ' case replaces the earlier one in the map.
                        If Not String.IsNullOrWhiteSpace(role.Id) Then
                            roleMap(role.Id) = role
                        End If
                    End While
                End Using
            End Using

            ' The first reader is closed by its Using block before this command runs. Npgsql
            ' allows only one active reader per connection by default, so nesting the two blocks
            ' would fail.
            Using cmd = New NpgsqlCommand("SELECT RoleId, Menu, Access FROM Rqm_RolePermissions", conn)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim roleId = If(reader("RoleId"), "").ToString()
                        ' Permission rows whose RoleId matches no loaded role are skipped without
                        ' error. For example, a row for role "r9" is dropped when no "r9" was read
                        ' in the first pass.
                        If roleMap.ContainsKey(roleId) Then
                            roleMap(roleId).Permissions.Add(New PermissionData With {
                                .Menu = If(reader("Menu"), "").ToString(),
                                .Access = If(reader("Access"), "N").ToString()
                            })
                        End If
                    End While
                End Using
            End Using
        End Using

        Return roleMap.Values.ToList()
    End Function

    ''' <summary>
    ''' Creates a role and its permissions as one unit. It checks its arguments, picks an Id, and
    ''' then runs the duplicate check, the role insert and the permission inserts in a single
    ''' transaction.
    ''' </summary>
    Public Sub AddRole(roleData As RoleData) Implements IIdentityRepository.AddRole
        If roleData Is Nothing OrElse String.IsNullOrWhiteSpace(roleData.Name) Then
            Throw New ArgumentException("Role data is invalid")
        End If

        EnsureSchema()
        ' A blank Id gets a new GUID. The value is fixed here, before the transaction, so the
        ' duplicate check, the role row and every permission row use the same Id.
        Dim roleId = If(String.IsNullOrWhiteSpace(roleData.Id), Guid.NewGuid().ToString(), roleData.Id)

        Using conn = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    ' A role is rejected if either its Id or its Name is already taken. For
                    ' example, a new role named "Editors" with a fresh GUID still fails when a row
                    ' named "Editors" exists.
                    Using cmd = New NpgsqlCommand("SELECT COUNT(1) FROM Rqm_Roles WHERE Id=@Id OR Name=@Name", conn, tx)
                        cmd.Parameters.AddWithValue("@Id", roleId)
                        cmd.Parameters.AddWithValue("@Name", roleData.Name)
                        If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then
                            ' This exception is caught by the Catch block below, which rolls back
                            ' and rethrows it unchanged to the caller.
                            Throw New Exception("Role already exists")
                        End If
                    End Using

                    Using cmd = New NpgsqlCommand("INSERT INTO Rqm_Roles(Id, Name, CanShareRequest, CanApproveRequest, CanSelfApprove) VALUES(@Id, @Name, @CanShareRequest, @CanApproveRequest, @CanSelfApprove)", conn, tx)
                        cmd.Parameters.AddWithValue("@Id", roleId)
                        cmd.Parameters.AddWithValue("@Name", roleData.Name)
                        cmd.Parameters.AddWithValue("@CanShareRequest", roleData.CanShareRequest)
                        cmd.Parameters.AddWithValue("@CanApproveRequest", roleData.CanApproveRequest)
                        cmd.Parameters.AddWithValue("@CanSelfApprove", roleData.CanSelfAppprove)
                        cmd.ExecuteNonQuery()
                    End Using

                    ' The permissions share the role's transaction, so a failed permission insert
                    ' also undoes the role row.
                    InsertRolePermissions(conn, tx, roleId, roleData.Permissions)
                    tx.Commit()
                Catch
                    ' A bare Throw rethrows the original exception with its stack trace after the
                    ' rollback, so callers see the real cause.
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Overwrites the role's name and its three flags, then replaces its whole permission set. All
    ''' of this runs in one transaction, so a failure leaves the old role and permissions exactly as
    ''' they were.
    ''' </summary>
    Public Sub UpdateRole(roleId As String, roleData As RoleData) Implements IIdentityRepository.UpdateRole
        If String.IsNullOrWhiteSpace(roleId) OrElse roleData Is Nothing Then
            Throw New ArgumentException("Invalid parameters")
        End If

        EnsureSchema()
        Using conn = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    Using cmd = New NpgsqlCommand("UPDATE Rqm_Roles SET Name=@Name, CanShareRequest=@CanShareRequest, CanApproveRequest=@CanApproveRequest, CanSelfApprove=@CanSelfApprove WHERE Id=@Id", conn, tx)
                        cmd.Parameters.AddWithValue("@Id", roleId)
                        cmd.Parameters.AddWithValue("@Name", roleData.Name)
                        cmd.Parameters.AddWithValue("@CanShareRequest", roleData.CanShareRequest)
                        cmd.Parameters.AddWithValue("@CanApproveRequest", roleData.CanApproveRequest)
                        cmd.Parameters.AddWithValue("@CanSelfApprove", roleData.CanSelfAppprove)
                        ' Zero affected rows means no role has this Id. Throwing here, before the
                        ' permission delete, rolls back and leaves every table unchanged.
                        If cmd.ExecuteNonQuery() = 0 Then
                            Throw New Exception("Role not found")
                        End If
                    End Using

                    ' Every existing permission row for the role is removed before the new list is
                    ' inserted. Passing Nothing or an empty list therefore leaves the role with no
                    ' permissions at all.
                    Using cmd = New NpgsqlCommand("DELETE FROM Rqm_RolePermissions WHERE RoleId=@RoleId", conn, tx)
                        cmd.Parameters.AddWithValue("@RoleId", roleId)
                        cmd.ExecuteNonQuery()
                    End Using

                    InsertRolePermissions(conn, tx, roleId, roleData.Permissions)
                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs one DELETE with no transaction and touches only the Rqm_Roles row. It throws when no
    ''' row had this Id.
    ''' </summary>
    Public Sub DeleteRole(roleId As String) Implements IIdentityRepository.DeleteRole
        If String.IsNullOrWhiteSpace(roleId) Then
            Throw New ArgumentException("Role ID is required")
        End If
        EnsureSchema()

        Using conn = OpenConnection()
            Using cmd = New NpgsqlCommand("DELETE FROM Rqm_Roles WHERE Id=@Id", conn)
                cmd.Parameters.AddWithValue("@Id", roleId)
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New Exception("Role not found")
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Uses the same two-pass pattern as GetRoles. Users go into a map keyed by Username, ignoring
    ''' case, and role Ids from Rqm_UserRoles are then added to each user's Roles list.
    ''' </summary>
    Public Function GetUsers() As List(Of UserData) Implements IIdentityRepository.GetUsers
        EnsureSchema()
        Dim userMap As New Dictionary(Of String, UserData)(StringComparer.OrdinalIgnoreCase)

        Using conn = OpenConnection()
            Using cmd = New NpgsqlCommand("SELECT Username, Email, Disabled, ExpirationDate, Comments FROM Rqm_Users", conn)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim user = New UserData With {
                            .Username = If(reader("Username"), "").ToString(),
                            .Email = If(reader("Email"), "").ToString(),
                            .Disabled = Convert.ToBoolean(reader("Disabled")),
                            .ExpirationDate = If(reader("ExpirationDate"), "").ToString(),
                            .Comments = If(reader("Comments"), "").ToString(),
                            .Roles = New List(Of String)()
                        }

                        ' Rows with a blank username are skipped, and a later row differing only
                        ' in case replaces the earlier one.
                        If Not String.IsNullOrWhiteSpace(user.Username) Then
                            userMap(user.Username) = user
                        End If
                    End While
                End Using
            End Using

            Using cmd = New NpgsqlCommand("SELECT Username, RoleId FROM Rqm_UserRoles", conn)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim username = If(reader("Username"), "").ToString()
                        Dim roleId = If(reader("RoleId"), "").ToString()
                        ' Assignments to unknown usernames are dropped, and so are assignments
                        ' with a blank RoleId. No check is made that the RoleId exists in
                        ' Rqm_Roles.
                        If userMap.ContainsKey(username) AndAlso Not String.IsNullOrWhiteSpace(roleId) Then
                            userMap(username).Roles.Add(roleId)
                        End If
                    End While
                End Using
            End Using
        End Using

        Return userMap.Values.ToList()
    End Function

    ''' <summary>
    ''' Inserts the user row and its role assignments in one transaction, after first making sure
    ''' the username is not already taken.
    ''' </summary>
    Public Sub AddUser(userData As UserData) Implements IIdentityRepository.AddUser
        If userData Is Nothing OrElse String.IsNullOrWhiteSpace(userData.Username) Then
            Throw New ArgumentException("User data is invalid")
        End If
        EnsureSchema()

        Using conn = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    Using cmd = New NpgsqlCommand("SELECT COUNT(1) FROM Rqm_Users WHERE Username=@Username", conn, tx)
                        cmd.Parameters.AddWithValue("@Username", userData.Username)
                        If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then
                            Throw New Exception("User already exists")
                        End If
                    End Using

                    Using cmd = New NpgsqlCommand("INSERT INTO Rqm_Users(Username, Email, Disabled, ExpirationDate, Comments) VALUES(@Username, @Email, @Disabled, @ExpirationDate, @Comments)", conn, tx)
                        cmd.Parameters.AddWithValue("@Username", userData.Username)
                        ' Optional text fields that are Nothing are stored as empty strings
                        ' instead of being passed as Nothing. The same rule applies to
                        ' ExpirationDate and Comments below.
                        cmd.Parameters.AddWithValue("@Email", If(userData.Email, ""))
                        cmd.Parameters.AddWithValue("@Disabled", userData.Disabled)
                        cmd.Parameters.AddWithValue("@ExpirationDate", If(userData.ExpirationDate, ""))
                        cmd.Parameters.AddWithValue("@Comments", If(userData.Comments, ""))
                        cmd.ExecuteNonQuery()
                    End Using

                    ' Blank role Ids are skipped inside InsertUserRoles. Because the inserts run
                    ' in the same transaction, a failed assignment also removes the new user.
                    InsertUserRoles(conn, tx, userData.Username, userData.Roles)
                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The username is the lookup key and cannot be changed here. Only the email, the disabled
    ''' flag, the expiration date and the comments are overwritten, and the role list is then
    ''' replaced.
    ''' </summary>
    Public Sub UpdateUser(username As String, userData As UserData) Implements IIdentityRepository.UpdateUser
        If String.IsNullOrWhiteSpace(username) OrElse userData Is Nothing Then
            Throw New ArgumentException("Invalid parameters")
        End If

        EnsureSchema()
        Using conn = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    Using cmd = New NpgsqlCommand("UPDATE Rqm_Users SET Email=@Email, Disabled=@Disabled, ExpirationDate=@ExpirationDate, Comments=@Comments WHERE Username=@Username", conn, tx)
                        cmd.Parameters.AddWithValue("@Username", username)
                        cmd.Parameters.AddWithValue("@Email", If(userData.Email, ""))
                        cmd.Parameters.AddWithValue("@Disabled", userData.Disabled)
                        cmd.Parameters.AddWithValue("@ExpirationDate", If(userData.ExpirationDate, ""))
                        cmd.Parameters.AddWithValue("@Comments", If(userData.Comments, ""))
                        ' Throwing on zero rows happens before the role delete, so an unknown
                        ' username changes nothing.
                        If cmd.ExecuteNonQuery() = 0 Then
                            Throw New Exception("User not found")
                        End If
                    End Using

                    ' Existing role assignments are cleared before the new list is inserted.
                    ' Passing Nothing as Roles therefore leaves the user with no roles.
                    Using cmd = New NpgsqlCommand("DELETE FROM Rqm_UserRoles WHERE Username=@Username", conn, tx)
                        cmd.Parameters.AddWithValue("@Username", username)
                        cmd.ExecuteNonQuery()
                    End Using

                    InsertUserRoles(conn, tx, username, userData.Roles)
                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes a user and the rows that refer to that username in group membership, role assignment
    ''' and per-request user sharing. All of it happens in one transaction, so a failure leaves all
    ''' four tables untouched.
    ''' </summary>
    Public Sub DeleteUser(username As String) Implements IIdentityRepository.DeleteUser
        If String.IsNullOrWhiteSpace(username) Then
            Throw New ArgumentException("Username is required")
        End If
        EnsureSchema()

        Using conn = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    ' Checking that the user exists first means an unknown name throws before any
                    ' dependent rows are touched.
                    Using cmd = New NpgsqlCommand("SELECT COUNT(1) FROM Rqm_Users WHERE Username=@Username", conn, tx)
                        cmd.Parameters.AddWithValue("@Username", username)
                        If Convert.ToInt32(cmd.ExecuteScalar()) = 0 Then
                            Throw New Exception("User not found")
                        End If
                    End Using

                    ' The dependent rows are removed before the user row itself. The steps run in
                    ' this order: group memberships, then role assignments, then request-sharing
                    ' entries.
                    Using cmd = New NpgsqlCommand("DELETE FROM Rqm_GroupMembers WHERE Username=@Username", conn, tx)
                        cmd.Parameters.AddWithValue("@Username", username)
                        cmd.ExecuteNonQuery()
                    End Using

                    Using cmd = New NpgsqlCommand("DELETE FROM Rqm_UserRoles WHERE Username=@Username", conn, tx)
                        cmd.Parameters.AddWithValue("@Username", username)
                        cmd.ExecuteNonQuery()
                    End Using

                    Using cmd = New NpgsqlCommand("DELETE FROM Rqm_RequestSharingUsers WHERE Username=@Username", conn, tx)
                        cmd.Parameters.AddWithValue("@Username", username)
                        cmd.ExecuteNonQuery()
                    End Using

                    Using cmd = New NpgsqlCommand("DELETE FROM Rqm_Users WHERE Username=@Username", conn, tx)
                        cmd.Parameters.AddWithValue("@Username", username)
                        ' If the user row is already gone at this point, the throw also rolls back
                        ' the three dependent deletes above.
                        If cmd.ExecuteNonQuery() = 0 Then
                            Throw New Exception("User not found")
                        End If
                    End Using

                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    Private Sub RemoveUserFromSharedRequests(conn As NpgsqlConnection, tx As NpgsqlTransaction, username As String)
        ' Get all requests
        Dim requests As New List(Of Tuple(Of String, String))()
        Using cmd = New NpgsqlCommand("SELECT Key, RawRequestXml FROM Rqm_DataRequests", conn, tx)
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    requests.Add(Tuple.Create(If(reader("Key"), "").ToString(), If(reader("RawRequestXml"), "").ToString()))
                End While
            End Using
        End Using

        For Each requestEntry In requests
            Dim key = requestEntry.Item1
            Dim rawXml = requestEntry.Item2
            If String.IsNullOrWhiteSpace(rawXml) Then Continue For

            Dim xmlContent = rawXml
            If TryRemoveSharedUserFromRequestXml(xmlContent, username) Then
                ' Update the XML
                Using updCmd = New NpgsqlCommand("UPDATE Rqm_DataRequests SET RawRequestXml=@RawRequestXml WHERE Key=@Key", conn, tx)
                    updCmd.Parameters.AddWithValue("@Key", key)
                    updCmd.Parameters.AddWithValue("@RawRequestXml", xmlContent)
                    updCmd.ExecuteNonQuery()
                End Using
            End If
        Next
    End Sub

    Private Function TryRemoveSharedUserFromRequestXml(ByRef rawRequestXml As String, username As String) As Boolean
        Try
            Dim doc As New XmlDocument()
            doc.LoadXml(rawRequestXml)

            Dim sharingUsers = doc.SelectNodes("/Request/Sharing/User")
            If sharingUsers Is Nothing Then Return False

            Dim removed As Boolean = False
            Dim nodesToRemove As New List(Of XmlNode)()

            For Each userNode As XmlNode In sharingUsers
                If userNode IsNot Nothing AndAlso userNode.Attributes IsNot Nothing Then
                    Dim name = userNode.Attributes("username")?.Value
                    If String.Equals(name, username, StringComparison.OrdinalIgnoreCase) Then
                        nodesToRemove.Add(userNode)
                    End If
                End If
            Next

            For Each nodeToRemove In nodesToRemove
                If nodeToRemove.ParentNode IsNot Nothing Then
                    nodeToRemove.ParentNode.RemoveChild(nodeToRemove)
                    removed = True
                End If
            Next

            If removed Then rawRequestXml = doc.OuterXml
            Return removed
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the effective access for each menu for one user, with menu keys that ignore case. A
    ''' blank username returns an empty map right away, without even the schema check.
    ''' </summary>
    Public Function GetUserPermissions(username As String) As Dictionary(Of String, String) Implements IIdentityRepository.GetUserPermissions
        Dim permissions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        If String.IsNullOrWhiteSpace(username) Then Return permissions

        EnsureSchema()
        Using conn = OpenConnection()
            ' The inner joins and the Disabled=FALSE filter mean a disabled user, a user with no
            ' roles, or roles with no permissions all give an empty result, not an error.
            Using cmd = New NpgsqlCommand("SELECT ur.RoleId, rp.Menu, rp.Access FROM Rqm_Users u INNER JOIN Rqm_UserRoles ur ON u.Username = ur.Username INNER JOIN Rqm_RolePermissions rp ON ur.RoleId = rp.RoleId WHERE u.Username=@Username AND u.Disabled=FALSE", conn)
                cmd.Parameters.AddWithValue("@Username", username)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim menu = If(reader("Menu"), "").ToString()
                        Dim access = If(reader("Access"), "N").ToString()
                        ' Each joined row is folded into the map by
                        ' PermissionAccessEvaluator.Merge. A menu granted through several roles
                        ' therefore ends up as one entry, with the value Merge decides.
                        PermissionAccessEvaluator.Merge(permissions, menu, access)
                    End While
                End Using
            End Using
        End Using

        Return permissions
    End Function

    ''' <summary>
    ''' Passing an empty username means only groups whose Visibility is "public" (in any case) pass
    ''' the filter in GetGroupsForUser.
    ''' </summary>
    Public Function GetGroups() As List(Of GroupData) Implements IIdentityRepository.GetGroups
        Return GetGroupsForUser(String.Empty)
    End Function

    ''' <summary>
    ''' Loads every group and every member row, attaches members to their groups, and then filters
    ''' the groups in memory by visibility for the given user.
    ''' </summary>
    Public Function GetGroupsForUser(currentUsername As String) As List(Of GroupData) Implements IIdentityRepository.GetGroupsForUser
        EnsureSchema()
        Dim groups As New List(Of GroupData)()
        Dim groupMap As New Dictionary(Of String, GroupData)(StringComparer.OrdinalIgnoreCase)

        Using conn = OpenConnection()
            Using cmd = New NpgsqlCommand("SELECT Id, Name, Owner, Visibility FROM Rqm_Groups", conn)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim grp = New GroupData With {
                            .Id = If(reader("Id"), "").ToString(),
                            .Name = If(reader("Name"), "").ToString(),
                            .Owner = If(reader("Owner"), "").ToString(),
                            .Visibility = If(reader("Visibility"), "private").ToString(),
                            .Members = New List(Of GroupMember)()
                        }
                        If Not String.IsNullOrWhiteSpace(grp.Id) Then
                            groupMap(grp.Id) = grp
                        End If
                    End While
                End Using
            End Using

            Using cmd = New NpgsqlCommand("SELECT GroupId, Username, Access FROM Rqm_GroupMembers", conn)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim groupId = If(reader("GroupId"), "").ToString()
                        ' Member rows whose GroupId matches no loaded group are dropped. The
                        ' lookup ignores case, as the map was built that way.
                        If groupMap.ContainsKey(groupId) Then
                            groupMap(groupId).Members.Add(New GroupMember With {
                                .Username = If(reader("Username"), "").ToString(),
                                .Access = If(reader("Access"), "R").ToString()
                            })
                        End If
                    End While
                End Using
            End Using
        End Using

        For Each groupData In groupMap.Values
            ' When currentUsername is blank this is always False, so a member stored with a blank
            ' name can never match an anonymous caller.
            Dim isMember = groupData.Members.Any(Function(m) Not String.IsNullOrWhiteSpace(currentUsername) AndAlso String.Equals(m.Username, currentUsername, StringComparison.OrdinalIgnoreCase))
            Dim canView As Boolean = False
            ' Public groups are visible to everyone. Private groups are visible only to their
            ' owner or a member, matched without case. Any other Visibility value leaves canView
            ' False, so the group is hidden from all callers, its owner included. For example,
            ' with Visibility "private", Owner "alice" and members ["bob"]: "Alice" and "bob" see
            ' the group, while "carol" and "" do not.
            If String.Equals(groupData.Visibility, "public", StringComparison.OrdinalIgnoreCase) Then
                canView = True
            ElseIf String.Equals(groupData.Visibility, "private", StringComparison.OrdinalIgnoreCase) Then
                If String.IsNullOrWhiteSpace(currentUsername) Then
                    canView = False
                ElseIf String.Equals(groupData.Owner, currentUsername, StringComparison.OrdinalIgnoreCase) OrElse isMember Then
                    canView = True
                End If
            End If

            If canView Then groups.Add(groupData)
        Next

        Return groups
    End Function

    ''' <summary>
    ''' Checks for duplicate members in memory before touching the database. It then checks that the
    ''' name is unique, inserts the group and inserts its members, all in one transaction.
    ''' </summary>
    Public Sub AddGroup(groupData As GroupData) Implements IIdentityRepository.AddGroup
        If groupData Is Nothing OrElse String.IsNullOrWhiteSpace(groupData.Name) Then
            Throw New ArgumentException("Group data is invalid")
        End If

        ValidateUniqueGroupMembers(groupData)
        EnsureSchema()

        Using conn = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    ' A name clash raises ArgumentException rather than the plain Exception used
                    ' for roles and users, and it still goes through the rollback below.
                    Using cmd = New NpgsqlCommand("SELECT COUNT(1) FROM Rqm_Groups WHERE Name=@Name", conn, tx)
                        cmd.Parameters.AddWithValue("@Name", groupData.Name)
                        If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then
                            Throw New ArgumentException(String.Format("A group with the name '{0}' already exists", groupData.Name))
                        End If
                    End Using

                    ' A blank Id gets a new GUID, and the member rows below are written under that
                    ' same Id.
                    Dim groupId As String = If(String.IsNullOrWhiteSpace(groupData.Id), Guid.NewGuid().ToString(), groupData.Id)

                    Using cmd = New NpgsqlCommand("INSERT INTO Rqm_Groups(Id, Name, Owner, Visibility) VALUES(@Id, @Name, @Owner, @Visibility)", conn, tx)
                        cmd.Parameters.AddWithValue("@Id", groupId)
                        cmd.Parameters.AddWithValue("@Name", groupData.Name)
                        cmd.Parameters.AddWithValue("@Owner", If(groupData.Owner, ""))
                        ' "private" is used only when Visibility is Nothing. An empty string is
                        ' stored as is, and GetGroupsForUser then treats it as neither public nor
                        ' private.
                        cmd.Parameters.AddWithValue("@Visibility", If(groupData.Visibility, "private"))
                        cmd.ExecuteNonQuery()
                    End Using

                    InsertGroupMembers(conn, tx, groupId, groupData.Members)
                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Overwrites the group's name, owner and visibility, then replaces its member list, all in one
    ''' transaction.
    ''' </summary>
    Public Sub UpdateGroup(groupId As String, groupData As GroupData) Implements IIdentityRepository.UpdateGroup
        If String.IsNullOrWhiteSpace(groupId) Then
            Throw New ArgumentException("Group ID is required")
        End If
        If String.IsNullOrWhiteSpace(groupData.Name) Then
            Throw New ArgumentException("Group name is required")
        End If

        ValidateUniqueGroupMembers(groupData)
        EnsureSchema()

        Using conn = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    ' The group's own row is excluded, so saving with an unchanged name passes,
                    ' while renaming to another group's name fails.
                    Using cmd = New NpgsqlCommand("SELECT COUNT(1) FROM Rqm_Groups WHERE Name=@Name AND Id<>@Id", conn, tx)
                        cmd.Parameters.AddWithValue("@Name", groupData.Name)
                        cmd.Parameters.AddWithValue("@Id", groupId)
                        If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then
                            Throw New ArgumentException(String.Format("A group with the name '{0}' already exists", groupData.Name))
                        End If
                    End Using

                    Using cmd = New NpgsqlCommand("UPDATE Rqm_Groups SET Name=@Name, Owner=@Owner, Visibility=@Visibility WHERE Id=@Id", conn, tx)
                        cmd.Parameters.AddWithValue("@Id", groupId)
                        cmd.Parameters.AddWithValue("@Name", groupData.Name)
                        cmd.Parameters.AddWithValue("@Owner", If(groupData.Owner, ""))
                        cmd.Parameters.AddWithValue("@Visibility", If(groupData.Visibility, "private"))
                        ' Zero affected rows means the Id does not exist. The throw rolls back
                        ' before any member rows are deleted.
                        If cmd.ExecuteNonQuery() = 0 Then
                            Throw New Exception(String.Format("Group with ID {0} not found", groupId))
                        End If
                    End Using

                    ' All current members are removed and the new list is inserted. A Nothing
                    ' member list leaves the group empty.
                    Using cmd = New NpgsqlCommand("DELETE FROM Rqm_GroupMembers WHERE GroupId=@GroupId", conn, tx)
                        cmd.Parameters.AddWithValue("@GroupId", groupId)
                        cmd.ExecuteNonQuery()
                    End Using

                    InsertGroupMembers(conn, tx, groupId, groupData.Members)
                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs one DELETE with no transaction and throws when no group had this Id. Only the
    ''' Rqm_Groups row is deleted here.
    ''' </summary>
    Public Sub DeleteGroup(groupId As String) Implements IIdentityRepository.DeleteGroup
        If String.IsNullOrWhiteSpace(groupId) Then
            Throw New ArgumentException("Group ID is required")
        End If
        EnsureSchema()

        Using conn = OpenConnection()
            Using cmd = New NpgsqlCommand("DELETE FROM Rqm_Groups WHERE Id=@Id", conn)
                cmd.Parameters.AddWithValue("@Id", groupId)
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New Exception(String.Format("Group with ID {0} not found", groupId))
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns every stored connection definition with no ordering. Each column is turned into a
    ''' string with ToString.
    ''' </summary>
    Public Function GetConnections() As List(Of ConnectionData) Implements IConnectionRepository.GetConnections
        EnsureSchema()
        Dim list As New List(Of ConnectionData)
        Using conn = OpenConnection()
            Using cmd = New NpgsqlCommand("SELECT Id, Name, Provider, ConnectionString, Description FROM Rqm_Connections", conn)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        list.Add(New ConnectionData With {
                            .Id = If(reader("Id"), "").ToString(),
                            .Name = If(reader("Name"), "").ToString(),
                            .Provider = If(reader("Provider"), "").ToString(),
                            .ConnectionString = If(reader("ConnectionString"), "").ToString(),
                            .Description = If(reader("Description"), "").ToString()
                        })
                    End While
                End Using
            End Using
        End Using
        Return list
    End Function

    ''' <summary>
    ''' Returns the first row whose Id matches, or Nothing when there is none.
    ''' </summary>
    Public Function GetConnection(id As String) As ConnectionData Implements IConnectionRepository.GetConnection
        EnsureSchema()
        Using conn = OpenConnection()
            Using cmd = New NpgsqlCommand("SELECT Id, Name, Provider, ConnectionString, Description FROM Rqm_Connections WHERE Id=@Id", conn)
                cmd.Parameters.AddWithValue("@Id", id)
                Using reader = cmd.ExecuteReader()
                    ' Returning from inside the Using blocks still disposes the reader, the
                    ' command and the connection before the caller gets the object.
                    If reader.Read() Then
                        Return New ConnectionData With {
                            .Id = If(reader("Id"), "").ToString(),
                            .Name = If(reader("Name"), "").ToString(),
                            .Provider = If(reader("Provider"), "").ToString(),
                            .ConnectionString = If(reader("ConnectionString"), "").ToString(),
                            .Description = If(reader("Description"), "").ToString()
                        }
                    End If
                End Using
            End Using
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' EnsureSchema runs before the argument check here, so a missing schema is reported ahead of
    ''' invalid input. A blank Id gets a new GUID, and the row is written with one INSERT and no
    ''' duplicate check.
    ''' </summary>
    Public Sub AddConnection(connectionData As ConnectionData) Implements IConnectionRepository.AddConnection
        EnsureSchema()
        If connectionData Is Nothing OrElse String.IsNullOrWhiteSpace(connectionData.Name) Then
            Throw New ArgumentException("Connection data is invalid")
        End If

        Dim connId As String = If(String.IsNullOrWhiteSpace(connectionData.Id), Guid.NewGuid().ToString(), connectionData.Id)

        Using conn = OpenConnection()
            Using cmd = New NpgsqlCommand("INSERT INTO Rqm_Connections(Id, Name, Provider, ConnectionString, Description) VALUES(@Id, @Name, @Provider, @ConnectionString, @Description)", conn)
                cmd.Parameters.AddWithValue("@Id", connId)
                cmd.Parameters.AddWithValue("@Name", connectionData.Name)
                cmd.Parameters.AddWithValue("@Provider", If(connectionData.Provider, ""))
                cmd.Parameters.AddWithValue("@ConnectionString", If(connectionData.ConnectionString, ""))
                cmd.Parameters.AddWithValue("@Description", If(connectionData.Description, ""))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Only the Id is required. A Name of Nothing is stored as an empty string, and zero affected
    ''' rows means no connection has that Id.
    ''' </summary>
    Public Sub UpdateConnection(connectionData As ConnectionData) Implements IConnectionRepository.UpdateConnection
        EnsureSchema()
        If connectionData Is Nothing OrElse String.IsNullOrWhiteSpace(connectionData.Id) Then
            Throw New ArgumentException("Connection data is invalid")
        End If

        Using conn = OpenConnection()
            Using cmd = New NpgsqlCommand("UPDATE Rqm_Connections SET Name=@Name, Provider=@Provider, ConnectionString=@ConnectionString, Description=@Description WHERE Id=@Id", conn)
                cmd.Parameters.AddWithValue("@Id", connectionData.Id)
                cmd.Parameters.AddWithValue("@Name", If(connectionData.Name, ""))
                cmd.Parameters.AddWithValue("@Provider", If(connectionData.Provider, ""))
                cmd.Parameters.AddWithValue("@ConnectionString", If(connectionData.ConnectionString, ""))
                cmd.Parameters.AddWithValue("@Description", If(connectionData.Description, ""))
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New Exception("Connection not found")
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes one connection by Id and throws when nothing matched.
    ''' </summary>
    Public Sub DeleteConnection(id As String) Implements IConnectionRepository.DeleteConnection
        EnsureSchema()
        If String.IsNullOrWhiteSpace(id) Then
            Throw New ArgumentException("Connection ID is required")
        End If

        Using conn = OpenConnection()
            Using cmd = New NpgsqlCommand("DELETE FROM Rqm_Connections WHERE Id=@Id", conn)
                cmd.Parameters.AddWithValue("@Id", id)
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New Exception("Connection not found")
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns every file metadata row. UpdatedOn comes back as whatever text is stored, with no
    ''' date parsing.
    ''' </summary>
    Public Function GetFileMetadata() As List(Of FileData) Implements IManagedFileRepository.GetFileMetadata
        EnsureSchema()
        Dim files As New List(Of FileData)
        Using conn = OpenConnection()
            Using cmd = New NpgsqlCommand("SELECT Type, Name, Owner, UpdatedOn, UpdatedBy FROM Rqm_Files", conn)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        files.Add(New FileData With {
                            .Type = If(reader("Type"), "").ToString(),
                            .Name = If(reader("Name"), "").ToString(),
                            .Owner = If(reader("Owner"), "").ToString(),
                            .UpdatedOn = If(reader("UpdatedOn"), "").ToString(),
                            .UpdatedBy = If(reader("UpdatedBy"), "").ToString()
                        })
                    End While
                End Using
            End Using
        End Using
        Return files
    End Function

    ''' <summary>
    ''' Inserts the row, or on a (Type, Name) clash overwrites Owner, UpdatedOn and UpdatedBy. Type
    ''' and Name are both required, since together they identify the file.
    ''' </summary>
    Public Sub UpsertFileMetadata(fileData As FileData) Implements IManagedFileRepository.UpsertFileMetadata
        EnsureSchema()
        If fileData Is Nothing OrElse String.IsNullOrWhiteSpace(fileData.Name) OrElse String.IsNullOrWhiteSpace(fileData.Type) Then
            Throw New ArgumentException("File metadata is invalid")
        End If

        Using conn = OpenConnection()
            ' For ON CONFLICT (Type, Name) to work, PostgreSQL needs a unique index or constraint
            ' on exactly those two columns, or it rejects the statement. EXCLUDED refers to the
            ' values that failed to insert.
            Using cmd = New NpgsqlCommand("INSERT INTO Rqm_Files(Type, Name, Owner, UpdatedOn, UpdatedBy) VALUES(@Type, @Name, @Owner, @UpdatedOn, @UpdatedBy) ON CONFLICT (Type, Name) DO UPDATE SET Owner=EXCLUDED.Owner, UpdatedOn=EXCLUDED.UpdatedOn, UpdatedBy=EXCLUDED.UpdatedBy", conn)
                cmd.Parameters.AddWithValue("@Type", fileData.Type)
                cmd.Parameters.AddWithValue("@Name", fileData.Name)
                cmd.Parameters.AddWithValue("@Owner", If(fileData.Owner, ""))
                cmd.Parameters.AddWithValue("@UpdatedOn", If(fileData.UpdatedOn, ""))
                cmd.Parameters.AddWithValue("@UpdatedBy", If(fileData.UpdatedBy, ""))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Unlike the other deletes, this does not check the affected row count. Removing metadata that
    ''' does not exist completes without error.
    ''' </summary>
    Public Sub DeleteFileMetadata(fileType As String, fileName As String) Implements IManagedFileRepository.DeleteFileMetadata
        EnsureSchema()
        If String.IsNullOrWhiteSpace(fileType) OrElse String.IsNullOrWhiteSpace(fileName) Then
            Throw New ArgumentException("File type and name are required")
        End If

        Using conn = OpenConnection()
            Using cmd = New NpgsqlCommand("DELETE FROM Rqm_Files WHERE Type=@Type AND Name=@Name", conn)
                cmd.Parameters.AddWithValue("@Type", fileType)
                cmd.Parameters.AddWithValue("@Name", fileName)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Joins every stored request fragment, ordered by Key and with no separator, and wraps the
    ''' result in one Requests root. For example, rows for keys A and B give "&lt;Requests&gt;" +
    ''' A's XML + B's XML + "&lt;/Requests&gt;". Sharing elements are never part of the result,
    ''' because they are removed before storage.
    ''' </summary>
    Public Function GetDataRequestsXml() As String Implements IRequestRepository.GetDataRequestsXml
        EnsureSchema()
        Using conn = OpenConnection()
            Using cmd = New NpgsqlCommand("SELECT STRING_AGG(RawRequestXml, '' ORDER BY Key) FROM Rqm_DataRequests", conn)
                Dim result = cmd.ExecuteScalar()
                ' With an empty table STRING_AGG returns NULL, which arrives as DBNull.Value. The
                ' caller then gets an empty string instead of an empty Requests element.
                If result Is Nothing OrElse result Is DBNull.Value Then
                    Return String.Empty
                End If

                Dim xmlContent = result.ToString()
                If String.IsNullOrWhiteSpace(xmlContent) Then
                    Return String.Empty
                End If

                Return "<Requests>" & xmlContent & "</Requests>"
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Replaces the whole request table with the Request elements parsed from rawXml, inside one
    ''' transaction. The sharing tables are left alone.
    ''' </summary>
    Public Sub SaveDataRequestsXml(rawXml As String) Implements IRequestRepository.SaveDataRequestsXml
        EnsureSchema()
        Using conn = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    ' All rows are deleted first. If rawXml then fails to parse, LoadXml throws
                    ' and the rollback keeps the old rows. An empty or blank rawXml commits with
                    ' the table emptied.
                    Using deleteCmd = New NpgsqlCommand("DELETE FROM Rqm_DataRequests", conn, tx)
                        deleteCmd.ExecuteNonQuery()
                    End Using

                    If Not String.IsNullOrWhiteSpace(rawXml) Then
                        Dim doc = New XmlDocument()
                        doc.LoadXml(rawXml)

                        ' The path matches Request elements whose parent is a Requests element at
                        ' any depth. A document whose root is a single Request matches nothing,
                        ' and only the delete takes effect.
                        Dim requestNodes = doc.SelectNodes("//Requests/Request")
                        If requestNodes IsNot Nothing Then
                            For Each requestNode As XmlNode In requestNodes
                                Dim key = requestNode.SelectSingleNode("Key")?.InnerText
                                ' A Request without a Key, or with a blank one, is skipped without
                                ' error and is not stored.
                                If String.IsNullOrWhiteSpace(key) Then Continue For

                                Dim status = If(requestNode.SelectSingleNode("ExecutionStatus")?.InnerText, "")
                                ' ExecutionStatus wins, and Status is read only when
                                ' ExecutionStatus is missing or blank. For example,
                                ' <Status>Open</Status> alone stores "Open".
                                If String.IsNullOrWhiteSpace(status) Then status = If(requestNode.SelectSingleNode("Status")?.InnerText, "")
                                Dim owner = requestNode.SelectSingleNode("Owner")?.InnerText
                                ' UpdatedBy is used only when there is no Owner element at all. An
                                ' Owner element that is present but empty stores an empty owner.
                                If owner Is Nothing Then owner = If(requestNode.SelectSingleNode("UpdatedBy")?.InnerText, "")

                                ' A deep clone is edited so that removing Sharing does not change
                                ' the parsed document. Only the first Sharing child is removed.
                                Dim requestNodeWithoutSharing = requestNode.CloneNode(True)
                                Dim sharingNode = requestNodeWithoutSharing.SelectSingleNode("Sharing")
                                If sharingNode IsNot Nothing AndAlso sharingNode.ParentNode IsNot Nothing Then
                                    sharingNode.ParentNode.RemoveChild(sharingNode)
                                End If

                                Using insertCmd = New NpgsqlCommand("INSERT INTO Rqm_DataRequests(Key, Title, ExecutionStatus, ReviewStatus, HashKey, LastUpdate, UpdatedBy, Owner, RawRequestXml) VALUES(@Key, @Title, @ExecutionStatus, @ReviewStatus, @HashKey, @LastUpdate, @UpdatedBy, @Owner, @RawRequestXml)", conn, tx)
                                    insertCmd.Parameters.AddWithValue("@Key", key)
                                    insertCmd.Parameters.AddWithValue("@Title", If(requestNode.SelectSingleNode("Title")?.InnerText, ""))
                                    insertCmd.Parameters.AddWithValue("@ExecutionStatus", status)
                                    insertCmd.Parameters.AddWithValue("@ReviewStatus", If(requestNode.SelectSingleNode("ReviewStatus")?.InnerText, ""))
                                    insertCmd.Parameters.AddWithValue("@HashKey", If(requestNode.SelectSingleNode("HashKey")?.InnerText, ""))
                                    insertCmd.Parameters.AddWithValue("@LastUpdate", If(requestNode.SelectSingleNode("LastUpdate")?.InnerText, ""))
                                    insertCmd.Parameters.AddWithValue("@UpdatedBy", If(requestNode.SelectSingleNode("UpdatedBy")?.InnerText, ""))
                                    insertCmd.Parameters.AddWithValue("@Owner", owner)
                                    insertCmd.Parameters.AddWithValue("@RawRequestXml", requestNodeWithoutSharing.OuterXml)
                                    insertCmd.ExecuteNonQuery()
                                End Using

                                Dim sharingGroupCount As Integer = 0
                                Dim sharingUserCount As Integer = 0

                                ' These two counts feed only the debug log line below. Requests
                                ' that drop out of the saved XML keep their sharing rows, because
                                ' nothing here deletes them.
                                Using countGroupCmd = New NpgsqlCommand("SELECT COUNT(1) FROM Rqm_RequestSharingGroups WHERE RequestKey=@RequestKey", conn, tx)
                                    countGroupCmd.Parameters.AddWithValue("@RequestKey", key)
                                    sharingGroupCount = Convert.ToInt32(countGroupCmd.ExecuteScalar())
                                End Using

                                Using countUserCmd = New NpgsqlCommand("SELECT COUNT(1) FROM Rqm_RequestSharingUsers WHERE RequestKey=@RequestKey", conn, tx)
                                    countUserCmd.Parameters.AddWithValue("@RequestKey", key)
                                    sharingUserCount = Convert.ToInt32(countUserCmd.ExecuteScalar())
                                End Using

                                ' Sharing groups and users are kept in their own tables and are not erased here.
                                Logger.Log.Debug(Me.GetType.Name & ".SaveDataRequestsXml: Sharing rows already managed separately for request [" & key & "] groups=" & sharingGroupCount & ", users=" & sharingUserCount)

                            Next
                        End If
                    End If

                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Stores one request: it updates the row with this Key if there is one, otherwise it inserts a
    ''' new row. When an existing row's stored XML changes, it also writes an UPDATE entry to the
    ''' history table.
    ''' </summary>
    Public Sub UpsertDataRequest(rawRequestXml As String) Implements IRequestRepository.UpsertDataRequest
        EnsureSchema()
        If String.IsNullOrWhiteSpace(rawRequestXml) Then
            Throw New ArgumentException("rawRequestXml is required")
        End If

        Dim doc = New XmlDocument()
        doc.LoadXml(rawRequestXml)

        ' The request may be the root element or the first Request under a Requests root. Any
        ' other shape is rejected.
        Dim requestNode = doc.SelectSingleNode("/Request")
        If requestNode Is Nothing Then
            requestNode = doc.SelectSingleNode("/Requests/Request")
        End If
        If requestNode Is Nothing Then
            Throw New ArgumentException("rawRequestXml must contain a Request node")
        End If

        Dim key = If(requestNode.SelectSingleNode("Key")?.InnerText, "")
        If String.IsNullOrWhiteSpace(key) Then
            Throw New ArgumentException("Request Key is required")
        End If

        Dim status = If(requestNode.SelectSingleNode("ExecutionStatus")?.InnerText, "")
        If String.IsNullOrWhiteSpace(status) Then status = If(requestNode.SelectSingleNode("Status")?.InnerText, "")
        Dim title = If(requestNode.SelectSingleNode("Title")?.InnerText, "")
        Dim reviewStatus = If(requestNode.SelectSingleNode("ReviewStatus")?.InnerText, "")
        Dim hashKey = If(requestNode.SelectSingleNode("HashKey")?.InnerText, "")
        Dim lastUpdate = If(requestNode.SelectSingleNode("LastUpdate")?.InnerText, "")
        Dim updatedBy = If(requestNode.SelectSingleNode("UpdatedBy")?.InnerText, "")
        ' As in SaveDataRequestsXml, UpdatedBy fills in only for a missing Owner element, not an
        ' empty one.
        Dim owner = If(requestNode.SelectSingleNode("Owner")?.InnerText, updatedBy)

        ' Sharing is removed from a clone before storage, so sharing is kept only in the sharing
        ' tables, and the history snapshots never show it.
        Dim requestNodeWithoutSharing = requestNode.CloneNode(True)
        Dim sharingNode = requestNodeWithoutSharing.SelectSingleNode("Sharing")
        If sharingNode IsNot Nothing AndAlso sharingNode.ParentNode IsNot Nothing Then
            sharingNode.ParentNode.RemoveChild(sharingNode)
        End If
        Dim rawRequestXmlToPersist = requestNodeWithoutSharing.OuterXml

        Using conn = OpenConnection()
            Dim before = String.Empty
            ' The stored XML is read before the UPDATE so it can be compared afterwards and
            ' recorded as the before-snapshot.
            Using beforeCmd = New NpgsqlCommand("SELECT RawRequestXml FROM Rqm_DataRequests WHERE Key=@Key", conn)
                beforeCmd.Parameters.AddWithValue("@Key", key)
                Dim beforeResult = beforeCmd.ExecuteScalar()
                If beforeResult IsNot Nothing AndAlso beforeResult IsNot DBNull.Value Then before = beforeResult.ToString()
            End Using

            Dim affected As Integer
            Using cmd = New NpgsqlCommand("UPDATE Rqm_DataRequests SET Title=@Title, ExecutionStatus=@ExecutionStatus, ReviewStatus=@ReviewStatus, HashKey=@HashKey, LastUpdate=@LastUpdate, UpdatedBy=@UpdatedBy, Owner=@Owner, RawRequestXml=@RawRequestXml WHERE Key=@Key", conn)
                cmd.Parameters.AddWithValue("@Key", key)
                cmd.Parameters.AddWithValue("@Title", title)
                cmd.Parameters.AddWithValue("@ExecutionStatus", status)
                cmd.Parameters.AddWithValue("@ReviewStatus", reviewStatus)
                cmd.Parameters.AddWithValue("@HashKey", hashKey)
                cmd.Parameters.AddWithValue("@LastUpdate", lastUpdate)
                cmd.Parameters.AddWithValue("@UpdatedBy", updatedBy)
                cmd.Parameters.AddWithValue("@Owner", owner)
                cmd.Parameters.AddWithValue("@RawRequestXml", rawRequestXmlToPersist)
                affected = cmd.ExecuteNonQuery()
            End Using

            ' Zero updated rows means the key is new. The row is inserted and the method returns,
            ' so creating a request adds no history entry.
            If affected = 0 Then
                Using insertCmd = New NpgsqlCommand("INSERT INTO Rqm_DataRequests(Key, Title, ExecutionStatus, ReviewStatus, HashKey, LastUpdate, UpdatedBy, Owner, RawRequestXml) VALUES(@Key, @Title, @ExecutionStatus, @ReviewStatus, @HashKey, @LastUpdate, @UpdatedBy, @Owner, @RawRequestXml)", conn)
                    insertCmd.Parameters.AddWithValue("@Key", key)
                    insertCmd.Parameters.AddWithValue("@Title", title)
                    insertCmd.Parameters.AddWithValue("@ExecutionStatus", status)
                    insertCmd.Parameters.AddWithValue("@ReviewStatus", reviewStatus)
                    insertCmd.Parameters.AddWithValue("@HashKey", hashKey)
                    insertCmd.Parameters.AddWithValue("@LastUpdate", lastUpdate)
                    insertCmd.Parameters.AddWithValue("@UpdatedBy", updatedBy)
                    insertCmd.Parameters.AddWithValue("@Owner", owner)
                    insertCmd.Parameters.AddWithValue("@RawRequestXml", rawRequestXmlToPersist)
                    insertCmd.ExecuteNonQuery()
                    Return
                End Using
            End If

            ' History is written only when the stored XML really changes, compared exactly and
            ' with case. Saving identical content twice adds one entry at most, while a difference
            ' in whitespace alone still counts as a change.
            If Not String.Equals(before, rawRequestXmlToPersist, StringComparison.Ordinal) Then
                Using historyCmd = New NpgsqlCommand("INSERT INTO Rqm_RequestHistory(Timestamp, RequestKey, Action, ChangedBy, Comment, BeforeJson, AfterJson) VALUES(@Timestamp, @RequestKey, @Action, @ChangedBy, @Comment, @BeforeJson, @AfterJson)", conn)
                    ' The "o" format gives fixed-width UTC text ending in Z. Plain string ordering
                    ' of these values is therefore chronological, which is what the ORDER BY in
                    ' GetRequestHistory depends on.
                    historyCmd.Parameters.AddWithValue("@Timestamp", DateTime.UtcNow.ToString("o"))
                    historyCmd.Parameters.AddWithValue("@RequestKey", key)
                    historyCmd.Parameters.AddWithValue("@Action", "UPDATE")
                    historyCmd.Parameters.AddWithValue("@ChangedBy", updatedBy)
                    historyCmd.Parameters.AddWithValue("@Comment", "")
                    historyCmd.Parameters.AddWithValue("@BeforeJson", ConvertRequestXmlToJson(before))
                    historyCmd.Parameters.AddWithValue("@AfterJson", ConvertRequestXmlToJson(rawRequestXmlToPersist))
                    historyCmd.ExecuteNonQuery()
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Removes a request's sharing rows and its request row, then records a DELETE history entry,
    ''' all in one transaction. An unknown key does nothing and raises no error.
    ''' </summary>
    Public Sub DeleteDataRequest(requestKey As String, Optional deletedBy As String = "") Implements IRequestRepository.DeleteDataRequest
        EnsureSchema()
        If String.IsNullOrWhiteSpace(requestKey) Then
            Throw New ArgumentException("requestKey is required")
        End If

        Using conn = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    Dim beforeXml = String.Empty
                    Dim beforeJson = String.Empty
                    ' The deletedBy argument is preferred. When it is blank, the request's stored
                    ' UpdatedBy is recorded as the actor instead.
                    Dim actor = If(deletedBy, String.Empty)

                    Using selectCmd = New NpgsqlCommand("SELECT RawRequestXml, UpdatedBy FROM Rqm_DataRequests WHERE Key=@Key", conn, tx)
                        selectCmd.Parameters.AddWithValue("@Key", requestKey)
                        Using reader = selectCmd.ExecuteReader()
                            If reader.Read() Then
                                beforeXml = If(reader("RawRequestXml"), "").ToString()
                                beforeJson = ConvertRequestXmlToJson(beforeXml)
                                If String.IsNullOrWhiteSpace(actor) Then
                                    actor = If(reader("UpdatedBy"), "").ToString()
                                End If
                            Else
                                ' Returning here disposes the transaction without a commit, and
                                ' nothing has been changed yet.
                                Return
                            End If
                        End Using
                    End Using

                    ' The sharing rows go first, then the request row. The history insert comes
                    ' last, so it only commits together with the deletes.
                    Using cmd = New NpgsqlCommand("DELETE FROM Rqm_RequestSharingGroups WHERE RequestKey=@RequestKey", conn, tx)
                        cmd.Parameters.AddWithValue("@RequestKey", requestKey)
                        cmd.ExecuteNonQuery()
                    End Using

                    Using cmd = New NpgsqlCommand("DELETE FROM Rqm_RequestSharingUsers WHERE RequestKey=@RequestKey", conn, tx)
                        cmd.Parameters.AddWithValue("@RequestKey", requestKey)
                        cmd.ExecuteNonQuery()
                    End Using

                    Using cmd = New NpgsqlCommand("DELETE FROM Rqm_DataRequests WHERE Key=@Key", conn, tx)
                        cmd.Parameters.AddWithValue("@Key", requestKey)
                        cmd.ExecuteNonQuery()
                    End Using

                    Using historyCmd = New NpgsqlCommand("INSERT INTO Rqm_RequestHistory(Timestamp, RequestKey, Action, ChangedBy, Comment, BeforeJson, AfterJson) VALUES(@Timestamp, @RequestKey, @Action, @ChangedBy, @Comment, @BeforeJson, @AfterJson)", conn, tx)
                        historyCmd.Parameters.AddWithValue("@Timestamp", DateTime.UtcNow.ToString("o"))
                        historyCmd.Parameters.AddWithValue("@RequestKey", requestKey)
                        historyCmd.Parameters.AddWithValue("@Action", "DELETE")
                        historyCmd.Parameters.AddWithValue("@ChangedBy", If(actor, ""))
                        historyCmd.Parameters.AddWithValue("@Comment", "")
                        historyCmd.Parameters.AddWithValue("@BeforeJson", If(beforeJson, ""))
                        ' An empty AfterJson marks the entry as a deletion. ParseHistorySnapshot
                        ' later turns it into Nothing.
                        historyCmd.Parameters.AddWithValue("@AfterJson", "")
                        historyCmd.ExecuteNonQuery()
                    End Using
                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the history for one request, newest first. A blank key returns an empty list without
    ''' querying, though the schema check still runs.
    ''' </summary>
    Public Function GetRequestHistory(requestKey As String) As List(Of RequestHistoryEntry) Implements IRequestRepository.GetRequestHistory
        EnsureSchema()
        Dim list As New List(Of RequestHistoryEntry)()
        If String.IsNullOrWhiteSpace(requestKey) Then Return list

        Using conn = OpenConnection()
            ' Id DESC breaks ties between entries that share the same Timestamp text.
            Using cmd = New NpgsqlCommand("SELECT Timestamp, RequestKey, Action, ChangedBy, Comment, BeforeJson, AfterJson FROM Rqm_RequestHistory WHERE RequestKey=@RequestKey ORDER BY Timestamp DESC, Id DESC", conn)
                cmd.Parameters.AddWithValue("@RequestKey", requestKey)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        list.Add(New RequestHistoryEntry With {
                            .Timestamp = If(reader("Timestamp"), "").ToString(),
                            .RequestKey = If(reader("RequestKey"), "").ToString(),
                            .Action = If(reader("Action"), "").ToString(),
                            .ChangedBy = If(reader("ChangedBy"), "").ToString(),
                            .Comment = If(reader("Comment"), "").ToString(),
                            .Before = ParseHistorySnapshot(If(reader("BeforeJson"), "").ToString()),
                            .After = ParseHistorySnapshot(If(reader("AfterJson"), "").ToString())
                        })
                    End While
                End Using
            End Using
        End Using

        Return list
    End Function

    ''' <summary>
    ''' Builds a map from request key (ignoring case) to its shared groups and users by reading the
    ''' two sharing tables in turn. Rows with a blank RequestKey are ignored.
    ''' </summary>
    Public Function GetRequestSharing() As Dictionary(Of String, SharingInfo) Implements IRequestRepository.GetRequestSharing
        EnsureSchema()
        Dim map As New Dictionary(Of String, SharingInfo)(StringComparer.OrdinalIgnoreCase)

        Using conn = OpenConnection()
            Using cmd = New NpgsqlCommand("SELECT RequestKey, GroupId, GroupName FROM Rqm_RequestSharingGroups", conn)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim requestKey = If(reader("RequestKey"), "").ToString()
                        If String.IsNullOrWhiteSpace(requestKey) Then Continue While

                        ' The entry is created before the GroupId check, so a request whose only
                        ' rows have blank group Ids still appears in the map, with no groups.
                        If Not map.ContainsKey(requestKey) Then
                            map(requestKey) = New SharingInfo()
                        End If

                        Dim groupId = If(reader("GroupId"), "").ToString()
                        If String.IsNullOrWhiteSpace(groupId) Then Continue While

                        map(requestKey).Groups.Add(New SharedGroup With {
                            .Id = groupId,
                            .Name = If(reader("GroupName"), "").ToString()
                        })
                    End While
                End Using
            End Using

            Using cmd = New NpgsqlCommand("SELECT RequestKey, Username, Access FROM Rqm_RequestSharingUsers", conn)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim requestKey = If(reader("RequestKey"), "").ToString()
                        If String.IsNullOrWhiteSpace(requestKey) Then Continue While

                        If Not map.ContainsKey(requestKey) Then
                            map(requestKey) = New SharingInfo()
                        End If

                        ' As with groups, a blank username still leaves the request in the map,
                        ' but adds no user to it.
                        Dim username = If(reader("Username"), "").ToString()
                        If String.IsNullOrWhiteSpace(username) Then Continue While

                        map(requestKey).Users.Add(New SharedUser With {
                            .Username = username,
                            .Access = If(reader("Access"), "R").ToString()
                        })
                    End While
                End Using
            End Using
        End Using

        Return map
    End Function

    ''' <summary>
    ''' Replaces all sharing for one request in a single transaction. Both tables are cleared, and
    ''' then the given groups and users are inserted. Passing Nothing for sharing simply clears it.
    ''' </summary>
    Public Sub UpsertRequestSharing(requestKey As String, sharing As SharingInfo) Implements IRequestRepository.UpsertRequestSharing
        EnsureSchema()
        If String.IsNullOrWhiteSpace(requestKey) Then
            Throw New ArgumentException("requestKey is required")
        End If

        Using conn = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    Using cmd = New NpgsqlCommand("DELETE FROM Rqm_RequestSharingGroups WHERE RequestKey=@RequestKey", conn, tx)
                        cmd.Parameters.AddWithValue("@RequestKey", requestKey)
                        cmd.ExecuteNonQuery()
                    End Using

                    Using cmd = New NpgsqlCommand("DELETE FROM Rqm_RequestSharingUsers WHERE RequestKey=@RequestKey", conn, tx)
                        cmd.Parameters.AddWithValue("@RequestKey", requestKey)
                        cmd.ExecuteNonQuery()
                    End Using

                    If sharing IsNot Nothing AndAlso sharing.Groups IsNot Nothing Then
                        For Each grp In sharing.Groups
                            ' Entries that are Nothing or have a blank group Id are skipped. A
                            ' Nothing group name is stored as an empty string.
                            If grp Is Nothing OrElse String.IsNullOrWhiteSpace(grp.Id) Then Continue For

                            Using insertCmd = New NpgsqlCommand("INSERT INTO Rqm_RequestSharingGroups(RequestKey, GroupId, GroupName) VALUES(@RequestKey, @GroupId, @GroupName)", conn, tx)
                                insertCmd.Parameters.AddWithValue("@RequestKey", requestKey)
                                insertCmd.Parameters.AddWithValue("@GroupId", grp.Id)
                                insertCmd.Parameters.AddWithValue("@GroupName", If(grp.Name, ""))
                                insertCmd.ExecuteNonQuery()
                            End Using
                        Next
                    End If

                    If sharing IsNot Nothing AndAlso sharing.Users IsNot Nothing Then
                        For Each usr In sharing.Users
                            If usr Is Nothing OrElse String.IsNullOrWhiteSpace(usr.Username) Then Continue For

                            Using insertCmd = New NpgsqlCommand("INSERT INTO Rqm_RequestSharingUsers(RequestKey, Username, Access) VALUES(@RequestKey, @Username, @Access)", conn, tx)
                                insertCmd.Parameters.AddWithValue("@RequestKey", requestKey)
                                insertCmd.Parameters.AddWithValue("@Username", usr.Username)
                                ' A blank access value is stored as "R", so every stored user row
                                ' has a non-empty Access.
                                insertCmd.Parameters.AddWithValue("@Access", If(String.IsNullOrWhiteSpace(usr.Access), "R", usr.Access))
                                insertCmd.ExecuteNonQuery()
                            End Using
                        Next
                    End If

                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Clears both sharing tables for one request in one transaction. A request with no sharing is
    ''' not an error.
    ''' </summary>
    Public Sub DeleteRequestSharing(requestKey As String) Implements IRequestRepository.DeleteRequestSharing
        EnsureSchema()
        If String.IsNullOrWhiteSpace(requestKey) Then
            Throw New ArgumentException("requestKey is required")
        End If

        Using conn = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    Using cmd = New NpgsqlCommand("DELETE FROM Rqm_RequestSharingGroups WHERE RequestKey=@RequestKey", conn, tx)
                        cmd.Parameters.AddWithValue("@RequestKey", requestKey)
                        cmd.ExecuteNonQuery()
                    End Using

                    Using cmd = New NpgsqlCommand("DELETE FROM Rqm_RequestSharingUsers WHERE RequestKey=@RequestKey", conn, tx)
                        cmd.Parameters.AddWithValue("@RequestKey", requestKey)
                        cmd.ExecuteNonQuery()
                    End Using

                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs inside the caller's connection and transaction, so its inserts commit or roll back with
    ''' the role change. A Nothing list inserts nothing.
    ''' </summary>
    Private Sub InsertRolePermissions(conn As NpgsqlConnection, tx As NpgsqlTransaction, roleId As String, permissions As List(Of PermissionData))
        If permissions Is Nothing Then Return

        For Each perm In permissions
            ' Permissions that are Nothing or have a blank Menu are skipped. A blank Access value
            ' is stored as "N".
            If perm Is Nothing OrElse String.IsNullOrWhiteSpace(perm.Menu) Then Continue For
            Using cmd = New NpgsqlCommand("INSERT INTO Rqm_RolePermissions(RoleId, Menu, Access) VALUES(@RoleId, @Menu, @Access)", conn, tx)
                cmd.Parameters.AddWithValue("@RoleId", roleId)
                cmd.Parameters.AddWithValue("@Menu", perm.Menu)
                cmd.Parameters.AddWithValue("@Access", If(String.IsNullOrWhiteSpace(perm.Access), "N", perm.Access))
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Inserts one Rqm_UserRoles row per non-blank role Id, within the caller's transaction. A
    ''' Nothing list inserts nothing.
    ''' </summary>
    Private Sub InsertUserRoles(conn As NpgsqlConnection, tx As NpgsqlTransaction, username As String, roles As List(Of String))
        If roles Is Nothing Then Return

        For Each roleId In roles
            If String.IsNullOrWhiteSpace(roleId) Then Continue For
            Using cmd = New NpgsqlCommand("INSERT INTO Rqm_UserRoles(Username, RoleId) VALUES(@Username, @RoleId)", conn, tx)
                cmd.Parameters.AddWithValue("@Username", username)
                cmd.Parameters.AddWithValue("@RoleId", roleId)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Inserts one member row per entry with a non-blank username, within the caller's transaction.
    ''' </summary>
    Private Sub InsertGroupMembers(conn As NpgsqlConnection, tx As NpgsqlTransaction, groupId As String, members As List(Of GroupMember))
        If members Is Nothing Then Return

        For Each mem In members
            If mem Is Nothing OrElse String.IsNullOrWhiteSpace(mem.Username) Then Continue For
            Using cmd = New NpgsqlCommand("INSERT INTO Rqm_GroupMembers(GroupId, Username, Access) VALUES(@GroupId, @Username, @Access)", conn, tx)
                cmd.Parameters.AddWithValue("@GroupId", groupId)
                cmd.Parameters.AddWithValue("@Username", mem.Username)
                ' "R" replaces only a Nothing value. An empty Access string is stored as empty,
                ' unlike the blank-to-default rule in the other insert helpers.
                cmd.Parameters.AddWithValue("@Access", If(mem.Access, "R"))
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Throws ArgumentException naming the first repeated username, compared without case. It runs
    ''' before any database work, so a bad list never opens a connection.
    ''' </summary>
    Private Sub ValidateUniqueGroupMembers(groupData As GroupData)
        If groupData.Members Is Nothing OrElse groupData.Members.Count = 0 Then Return

        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' HashSet.Add returns False when the name was already seen. Because the query is lazy,
        ' FirstOrDefault stops at the first repeat: for ["Bob", "ann", "bob"] it reports "bob".
        ' Blank usernames are filtered out first, so several blank members never count as
        ' duplicates.
        Dim duplicate = groupData.Members.Where(Function(m) Not String.IsNullOrWhiteSpace(m.Username)).Where(Function(m) Not seen.Add(m.Username)).FirstOrDefault()
        If duplicate IsNot Nothing Then
            Throw New ArgumentException(String.Format("Duplicate member: {0}", duplicate.Username))
        End If
    End Sub

    ''' <summary>
    ''' Turns request XML into compact JSON for history snapshots. A blank input, or one that fails
    ''' to parse, returns an empty string instead of throwing.
    ''' </summary>
    Private Function ConvertRequestXmlToJson(rawRequestXml As String) As String
        Try
            If String.IsNullOrWhiteSpace(rawRequestXml) Then
                Return ""
            End If

            Dim doc = New XmlDocument()
            doc.LoadXml(rawRequestXml)
            ' Passing True for omitRootObject drops the root element's name. For example,
            ' "<Request><Key>K1</Key></Request>" becomes {"Key":"K1"}.
            Return JsonConvert.SerializeXmlNode(doc, Newtonsoft.Json.Formatting.None, True)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns a JToken when the stored text is valid JSON, the raw string when it is not, and
    ''' Nothing for blank text. This lets old or malformed snapshots still be shown.
    ''' </summary>
    Private Shared Function ParseHistorySnapshot(raw As String) As Object
        If String.IsNullOrWhiteSpace(raw) Then Return Nothing

        Try
            Return JToken.Parse(raw)
        Catch
            Return raw
        End Try
    End Function

    ''' <summary>
    ''' Returns a connection that is already open. The caller owns it and must dispose it, which
    ''' every method here does through Using.
    ''' </summary>
    Private Function OpenConnection() As NpgsqlConnection
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Throw New InvalidOperationException("DataProvider PostgreSqlConnectionString is required when ProviderType=postgresql")
        End If

        Dim conn = New NpgsqlConnection(_connectionString)
        conn.Open()
        Return conn
    End Function

    ''' <summary>
    ''' Checks that the rqm_roles table exists in the current schema, and throws with setup
    ''' instructions if it does not. Only that one table is checked, and each call costs an extra
    ''' connection open.
    ''' </summary>
    Private Sub EnsureSchema()
        Using conn = OpenConnection()
            ' The name is compared in lower case because PostgreSQL stores unquoted identifiers in
            ' lower case. The unquoted names in these queries, such as Rqm_Roles, are resolved the
            ' same way.
            Using cmd = New NpgsqlCommand("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = current_schema() AND table_name = 'rqm_roles'", conn)
                Dim exists = Convert.ToInt32(cmd.ExecuteScalar())
                If exists = 0 Then
                    Throw New InvalidOperationException("PostgreSQL schema is missing. Execute Database\PostgreSQL\CreateTables.sql before starting RequestManager.")
                End If
            End Using
        End Using
    End Sub
End Class
