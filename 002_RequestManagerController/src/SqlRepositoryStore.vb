' Stores the request manager's roles, users, groups, connections, file metadata, data requests,
' request history and request sharing in SQL Server tables named Rqm_*, behind the IDataProvider
' interface. Most public methods first call EnsureSchema, which creates any missing table. Each
' method then opens its own connection through OpenConnection, so no connection or transaction
' carries over between calls. Writes with several steps run in one SqlTransaction that is rolled
' back, with the exception rethrown, on any failure. A data request is stored as its raw XML with
' the Sharing element removed. Its sharing lives in two relational tables, and request updates and
' deletes add JSON before/after snapshots to Rqm_RequestHistory.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Friend Class SqlRepositoryStore
    Implements IDataProvider

    ''' <summary>
    ''' Used by OpenConnection for every connection. After the constructor it is never Nothing,
    ''' though it can be empty.
    ''' </summary>
    Private ReadOnly _connectionString As String

    Public Sub New(connectionString As String)
        ' A Nothing argument becomes an empty string, so constructing never fails. The missing
        ' setting surfaces as an InvalidOperationException from OpenConnection on the first
        ' database call.
        _connectionString = If(connectionString, String.Empty)
    End Sub

    ''' <summary>
    ''' Identifies this provider as the SQL-backed one. The same "sql" text appears in the
    ''' OpenConnection error message as the ProviderType setting that selects it.
    ''' </summary>
    Public ReadOnly Property ProviderType As String Implements IDataProvider.ProviderType
        Get
            Return "sql"
        End Get
    End Property

    ''' <summary>
    ''' Builds the menu list only from permission rows, so a menu shows up only after at least one
    ''' role has a permission on it. Each name appears once, in ascending order.
    ''' </summary>
    Public Function GetAvailableMenus() As List(Of String) Implements IDataProvider.GetAvailableMenus
        Dim menus As New List(Of String)()
        EnsureSchema()

        Using conn As SqlConnection = OpenConnection()
            ' DISTINCT collapses the same menu granted to several roles. The LTRIM/RTRIM test also
            ' drops menus made only of spaces, not just empty ones.
            Using cmd As New SqlCommand("SELECT DISTINCT Menu FROM Rqm_RolePermissions WHERE Menu IS NOT NULL AND LTRIM(RTRIM(Menu)) <> '' ORDER BY Menu", conn)
                Using rdr As SqlDataReader = cmd.ExecuteReader()
                    While rdr.Read()
                        menus.Add((If(rdr("Menu"), "")).ToString())
                    End While
                End Using
            End Using
        End Using

        Return menus
    End Function

    ''' <summary>
    ''' Loads all roles and their permissions with two sequential queries on one connection. It
    ''' joins them in memory through a dictionary keyed by role Id, instead of a SQL join.
    ''' </summary>
    Public Function GetRoles() As List(Of RoleData) Implements IDataProvider.GetRoles
        EnsureSchema()
        ' The map compares Ids case-insensitively, so a permission row whose RoleId differs from
        ' the role's Id only in letter case still attaches to that role.
        Dim roleMap As New Dictionary(Of String, RoleData)(StringComparer.OrdinalIgnoreCase)

        Using conn As SqlConnection = OpenConnection()
            Using cmdRoles As New SqlCommand("SELECT Id, Name, CanShareRequest, CanApproveRequest, CanSelfApprove FROM Rqm_Roles", conn)
                Using rdr As SqlDataReader = cmdRoles.ExecuteReader()
                    While rdr.Read()
                        Dim role As New RoleData() With {
                            .Id = (If(rdr("Id"), "")).ToString(),
                            .Name = (If(rdr("Name"), "")).ToString(),
                            .CanShareRequest = Convert.ToBoolean(rdr("CanShareRequest")),
                            .CanApproveRequest = Convert.ToBoolean(rdr("CanApproveRequest")),
                            .CanSelfAppprove = Convert.ToBoolean(rdr("CanSelfApprove")),
                            .Permissions = New List(Of PermissionData)()
                        }
                        ' A role whose Id is blank is left out of the result, and any permission
                        ' rows pointing at it are then ignored too.
                        If Not String.IsNullOrWhiteSpace(role.Id) Then
                            roleMap(role.Id) = role
                        End If
                    End While
                End Using
            End Using

            ' This second reader opens only after the first reader's Using block has closed it. A
            ' SqlConnection allows one open data reader at a time unless multiple active result
            ' sets are enabled.
            Using cmdPerms As New SqlCommand("SELECT RoleId, Menu, Access FROM Rqm_RolePermissions", conn)
                Using rdr As SqlDataReader = cmdPerms.ExecuteReader()
                    While rdr.Read()
                        Dim roleId = (If(rdr("RoleId"), "")).ToString()
                        ' Permission rows whose RoleId matches no loaded role are skipped rather
                        ' than creating a placeholder role.
                        If roleMap.ContainsKey(roleId) Then
                            roleMap(roleId).Permissions.Add(New PermissionData() With {
                                .Menu = (If(rdr("Menu"), "")).ToString(),
                                .Access = (If(rdr("Access"), "N")).ToString()
                            })
                        End If
                    End While
                End Using
            End Using
        End Using

        Return roleMap.Values.ToList()
    End Function

    ''' <summary>
    ''' Inserts the role row and its permission rows in one transaction, so a failure partway
    ''' through leaves neither. A Nothing role or a blank Name is rejected before the database is
    ''' touched.
    ''' </summary>
    Public Sub AddRole(roleData As RoleData) Implements IDataProvider.AddRole
        If roleData Is Nothing OrElse String.IsNullOrWhiteSpace(roleData.Name) Then
            Throw New ArgumentException("Role data is invalid")
        End If

        EnsureSchema()
        ' A blank Id gets a new GUID string. A caller-supplied Id is kept as given and must fit
        ' the 64-character Id column.
        Dim roleId As String = If(String.IsNullOrWhiteSpace(roleData.Id), Guid.NewGuid().ToString(), roleData.Id)

        Using conn As SqlConnection = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    ' The duplicate check matches on Id or Name. Adding a role named "Admin" fails
                    ' if any existing role already has that name, even with a fresh Id. Case
                    ' sensitivity of the Name comparison follows the column's collation.
                    Using cmdCheck As New SqlCommand("SELECT COUNT(1) FROM Rqm_Roles WHERE Id=@Id OR Name=@Name", conn, tx)
                        cmdCheck.Parameters.AddWithValue("@Id", roleId)
                        cmdCheck.Parameters.AddWithValue("@Name", roleData.Name)
                        If Convert.ToInt32(cmdCheck.ExecuteScalar()) > 0 Then
                            ' Throwing inside the Try sends control to the Catch, which rolls back
                            ' before rethrowing, so nothing from this call is kept.
                            Throw New Exception("Role already exists")
                        End If
                    End Using

                    Using cmdInsert As New SqlCommand("INSERT INTO Rqm_Roles(Id, Name, CanShareRequest, CanApproveRequest, CanSelfApprove) VALUES(@Id, @Name, @CanShareRequest, @CanApproveRequest, @CanSelfApprove)", conn, tx)
                        cmdInsert.Parameters.AddWithValue("@Id", roleId)
                        cmdInsert.Parameters.AddWithValue("@Name", roleData.Name)
                        cmdInsert.Parameters.AddWithValue("@CanShareRequest", roleData.CanShareRequest)
                        cmdInsert.Parameters.AddWithValue("@CanApproveRequest", roleData.CanApproveRequest)
                        cmdInsert.Parameters.AddWithValue("@CanSelfApprove", roleData.CanSelfAppprove)
                        cmdInsert.ExecuteNonQuery()
                    End Using

                    ' Runs on the same connection and transaction, so permission rows commit or
                    ' roll back together with the role row.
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
    ''' Overwrites the role's name and three flags, then replaces its permission set wholesale. The
    ''' role is matched only by roleId; any Id inside roleData is ignored.
    ''' </summary>
    Public Sub UpdateRole(roleId As String, roleData As RoleData) Implements IDataProvider.UpdateRole
        If String.IsNullOrWhiteSpace(roleId) OrElse roleData Is Nothing Then
            Throw New ArgumentException("Invalid parameters")
        End If

        EnsureSchema()
        Using conn As SqlConnection = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    Using cmdUpdate As New SqlCommand("UPDATE Rqm_Roles SET Name=@Name, CanShareRequest=@CanShareRequest, CanApproveRequest=@CanApproveRequest, CanSelfApprove=@CanSelfApprove WHERE Id=@Id", conn, tx)
                        cmdUpdate.Parameters.AddWithValue("@Id", roleId)
                        cmdUpdate.Parameters.AddWithValue("@Name", roleData.Name)
                        cmdUpdate.Parameters.AddWithValue("@CanShareRequest", roleData.CanShareRequest)
                        cmdUpdate.Parameters.AddWithValue("@CanApproveRequest", roleData.CanApproveRequest)
                        cmdUpdate.Parameters.AddWithValue("@CanSelfApprove", roleData.CanSelfAppprove)
                        ' Zero affected rows means no role has this Id. The exception rolls back
                        ' the transaction before the permission delete runs.
                        If cmdUpdate.ExecuteNonQuery() = 0 Then Throw New Exception("Role not found")
                    End Using

                    ' Deleting all existing permissions before reinserting makes the passed list
                    ' the complete new set. A permission absent from roleData.Permissions is
                    ' removed, and a Nothing list leaves the role with none.
                    Using cmdDeletePerms As New SqlCommand("DELETE FROM Rqm_RolePermissions WHERE RoleId=@RoleId", conn, tx)
                        cmdDeletePerms.Parameters.AddWithValue("@RoleId", roleId)
                        cmdDeletePerms.ExecuteNonQuery()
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
    ''' Removes only the Rqm_Roles row. The schema's ON DELETE CASCADE foreign keys then remove the
    ''' role's Rqm_RolePermissions and Rqm_UserRoles rows in the same statement.
    ''' </summary>
    Public Sub DeleteRole(roleId As String) Implements IDataProvider.DeleteRole
        If String.IsNullOrWhiteSpace(roleId) Then
            Throw New ArgumentException("Role ID is required")
        End If

        EnsureSchema()
        Using conn As SqlConnection = OpenConnection()
            Using cmd As New SqlCommand("DELETE FROM Rqm_Roles WHERE Id=@Id", conn)
                cmd.Parameters.AddWithValue("@Id", roleId)
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New Exception("Role not found")
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Loads users, then their role assignments, and joins them in memory on a case-insensitive
    ''' username map, in the same shape as GetRoles.
    ''' </summary>
    Public Function GetUsers() As List(Of UserData) Implements IDataProvider.GetUsers
        EnsureSchema()
        Dim userMap As New Dictionary(Of String, UserData)(StringComparer.OrdinalIgnoreCase)

        Using conn As SqlConnection = OpenConnection()
            ' ISNULL turns NULL Email, ExpirationDate and Comments into empty strings and a NULL
            ' Disabled into 0 inside SQL. The Convert.ToBoolean and ToString calls below therefore
            ' see ordinary values.
            Using cmdUsers As New SqlCommand("SELECT Username, ISNULL(Email, '') AS Email, ISNULL(Disabled, 0) AS Disabled, ISNULL(ExpirationDate, '') AS ExpirationDate, ISNULL(Comments, '') AS Comments FROM dbo.Rqm_Users ORDER BY Username", conn)
                Using rdr As SqlDataReader = cmdUsers.ExecuteReader()
                    While rdr.Read()
                        Dim userData As New UserData() With {
                            .Username = (If(rdr("Username"), "")).ToString(),
                            .Email = (If(rdr("Email"), "")).ToString(),
                            .Disabled = Convert.ToBoolean(rdr("Disabled")),
                            .ExpirationDate = (If(rdr("ExpirationDate"), "")).ToString(),
                            .Comments = (If(rdr("Comments"), "")).ToString(),
                            .Roles = New List(Of String)()
                        }
                        ' Users with a blank Username are dropped. ORDER BY Username sets the
                        ' order in which users enter the map.
                        If Not String.IsNullOrWhiteSpace(userData.Username) Then
                            userMap(userData.Username) = userData
                        End If
                    End While
                End Using
            End Using

            Using cmdUserRoles As New SqlCommand("SELECT Username, RoleId FROM dbo.Rqm_UserRoles ORDER BY Username, RoleId", conn)
                Using rdr As SqlDataReader = cmdUserRoles.ExecuteReader()
                    While rdr.Read()
                        Dim username = (If(rdr("Username"), "")).ToString()
                        Dim roleId = (If(rdr("RoleId"), "")).ToString()
                        ' Assignments for users not in the map, or with a blank RoleId, are
                        ' ignored. Role Ids are not checked against Rqm_Roles here.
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
    ''' Creates the user row and its role assignments in one transaction after checking the username
    ''' is free. Nothing, a blank Username, or an existing name all cause an exception.
    ''' </summary>
    Public Sub AddUser(userData As UserData) Implements IDataProvider.AddUser
        If userData Is Nothing OrElse String.IsNullOrWhiteSpace(userData.Username) Then
            Throw New ArgumentException("User data is invalid")
        End If

        EnsureSchema()
        Using conn As SqlConnection = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    Using cmdCheck As New SqlCommand("SELECT COUNT(1) FROM Rqm_Users WHERE Username=@Username", conn, tx)
                        cmdCheck.Parameters.AddWithValue("@Username", userData.Username)
                        If Convert.ToInt32(cmdCheck.ExecuteScalar()) > 0 Then
                            Throw New Exception("User already exists")
                        End If
                    End Using

                    Using cmdInsert As New SqlCommand("INSERT INTO Rqm_Users(Username, Email, Disabled, ExpirationDate, Comments) VALUES(@Username, @Email, @Disabled, @ExpirationDate, @Comments)", conn, tx)
                        cmdInsert.Parameters.AddWithValue("@Username", userData.Username)
                        ' Email, ExpirationDate and Comments are stored as empty strings when
                        ' Nothing, because AddWithValue cannot send a Nothing value as a
                        ' parameter.
                        cmdInsert.Parameters.AddWithValue("@Email", If(userData.Email, ""))
                        cmdInsert.Parameters.AddWithValue("@Disabled", userData.Disabled)
                        cmdInsert.Parameters.AddWithValue("@ExpirationDate", If(userData.ExpirationDate, ""))
                        cmdInsert.Parameters.AddWithValue("@Comments", If(userData.Comments, ""))
                        cmdInsert.ExecuteNonQuery()
                    End Using

                    ' Each role Id becomes an Rqm_UserRoles row. A role Id that does not exist in
                    ' Rqm_Roles fails the foreign key and rolls back the whole add, user row
                    ' included.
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
    ''' The username parameter identifies the user and cannot itself be changed here. Only Email,
    ''' Disabled, ExpirationDate and Comments are overwritten, and the role list is replaced.
    ''' </summary>
    Public Sub UpdateUser(username As String, userData As UserData) Implements IDataProvider.UpdateUser
        If String.IsNullOrWhiteSpace(username) OrElse userData Is Nothing Then
            Throw New ArgumentException("Invalid parameters")
        End If

        EnsureSchema()
        Using conn As SqlConnection = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    Using cmdUpdate As New SqlCommand("UPDATE Rqm_Users SET Email=@Email, Disabled=@Disabled, ExpirationDate=@ExpirationDate, Comments=@Comments WHERE Username=@Username", conn, tx)
                        cmdUpdate.Parameters.AddWithValue("@Username", username)
                        cmdUpdate.Parameters.AddWithValue("@Email", If(userData.Email, ""))
                        cmdUpdate.Parameters.AddWithValue("@Disabled", userData.Disabled)
                        cmdUpdate.Parameters.AddWithValue("@ExpirationDate", If(userData.ExpirationDate, ""))
                        cmdUpdate.Parameters.AddWithValue("@Comments", If(userData.Comments, ""))
                        ' No matching user means zero affected rows. This throws before the role
                        ' delete, and the Catch rolls back.
                        If cmdUpdate.ExecuteNonQuery() = 0 Then Throw New Exception("User not found")
                    End Using

                    ' Clearing every role of the user before InsertUserRoles makes userData.Roles
                    ' the full new role set. A Nothing Roles list leaves the user with no roles.
                    Using cmdDeleteRoles As New SqlCommand("DELETE FROM Rqm_UserRoles WHERE Username=@Username", conn, tx)
                        cmdDeleteRoles.Parameters.AddWithValue("@Username", username)
                        cmdDeleteRoles.ExecuteNonQuery()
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
    ''' Removes a user and every row that refers to them by username, inside one transaction. Either
    ''' the user disappears everywhere or nothing changes.
    ''' </summary>
    Public Sub DeleteUser(username As String) Implements IDataProvider.DeleteUser
        If String.IsNullOrWhiteSpace(username) Then
            Throw New ArgumentException("Username is required")
        End If

        EnsureSchema()
        Using conn As SqlConnection = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    ' Checked up front so an unknown username fails with "User not found" before
                    ' any dependent rows are touched.
                    Using cmdCheck As New SqlCommand("SELECT COUNT(1) FROM Rqm_Users WHERE Username=@Username", conn, tx)
                        cmdCheck.Parameters.AddWithValue("@Username", username)
                        If Convert.ToInt32(cmdCheck.ExecuteScalar()) = 0 Then
                            Throw New Exception("User not found")
                        End If
                    End Using

                    ' Rqm_GroupMembers has no foreign key to Rqm_Users, so a cascade would not
                    ' reach these rows. They must be deleted explicitly.
                    Using cmdDeleteGroupMembers As New SqlCommand("DELETE FROM Rqm_GroupMembers WHERE Username=@Username", conn, tx)
                        cmdDeleteGroupMembers.Parameters.AddWithValue("@Username", username)
                        cmdDeleteGroupMembers.ExecuteNonQuery()
                    End Using

                    ' Rqm_UserRoles would also be cleared by its cascade from Rqm_Users. Deleting
                    ' it first keeps the order independent of that constraint.
                    Using cmdDeleteUserRoles As New SqlCommand("DELETE FROM Rqm_UserRoles WHERE Username=@Username", conn, tx)
                        cmdDeleteUserRoles.Parameters.AddWithValue("@Username", username)
                        cmdDeleteUserRoles.ExecuteNonQuery()
                    End Using

                    ' Removes this user from every request's relational sharing list.
                    ' Rqm_RequestSharingUsers has no foreign key to Rqm_Users, so only this
                    ' statement clears it.
                    Using cmdDeleteSharing As New SqlCommand("DELETE FROM Rqm_RequestSharingUsers WHERE Username=@Username", conn, tx)
                        cmdDeleteSharing.Parameters.AddWithValue("@Username", username)
                        cmdDeleteSharing.ExecuteNonQuery()
                    End Using

                    Using cmdDeleteUsers As New SqlCommand("DELETE FROM Rqm_Users WHERE Username=@Username", conn, tx)
                        cmdDeleteUsers.Parameters.AddWithValue("@Username", username)
                        ' A second not-found guard: if another session removed the user between
                        ' the check and here, zero rows are affected and the transaction is rolled
                        ' back.
                        If cmdDeleteUsers.ExecuteNonQuery() = 0 Then Throw New Exception("User not found")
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
    ''' Removes a username from the Sharing/User elements stored inside every request's raw XML, on
    ''' the caller's connection and transaction. All rows are read into memory first. The reader
    ''' must be closed before UPDATE commands can run on the same connection.
    ''' </summary>
    Private Sub RemoveUserFromSharedRequests(conn As SqlConnection, tx As SqlTransaction, username As String)
        Dim rows As New List(Of Tuple(Of String, String))()

        Using selectCmd As New SqlCommand("SELECT [Key], RawRequestXml FROM Rqm_DataRequests", conn, tx)
            Using rdr As SqlDataReader = selectCmd.ExecuteReader()
                While rdr.Read()
                    rows.Add(Tuple.Create((If(rdr("Key"), "")).ToString(), (If(rdr("RawRequestXml"), "")).ToString()))
                End While
            End Using
        End Using

        For Each row In rows
            Dim requestKey As String = row.Item1
            Dim rawXml As String = row.Item2

            ' Requests with no stored XML have nothing to edit and are skipped without a parse
            ' attempt.
            If String.IsNullOrWhiteSpace(rawXml) Then
                Continue For
            End If

            Dim updatedXml As String = rawXml
            ' The XML is passed ByRef, so updatedXml holds the rewritten document only when True
            ' comes back. A row is written only when a matching user element was really removed.
            If Me.TryRemoveSharedUserFromRequestXml(updatedXml, username) Then
                Using updateCmd As New SqlCommand("UPDATE Rqm_DataRequests SET RawRequestXml=@RawRequestXml WHERE [Key]=@Key", conn, tx)
                    updateCmd.Parameters.AddWithValue("@Key", requestKey)
                    updateCmd.Parameters.AddWithValue("@RawRequestXml", updatedXml)
                    updateCmd.ExecuteNonQuery()
                End Using
            End If
        Next
    End Sub

    ''' <summary>
    ''' Parses the request XML, removes every /Request/Sharing/User element whose username attribute
    ''' equals the given name ignoring case, and writes the result back through the ByRef argument.
    ''' It returns True only if at least one element was removed.
    ''' </summary>
    Private Function TryRemoveSharedUserFromRequestXml(ByRef rawRequestXml As String, username As String) As Boolean
        Try
            Dim doc As New Xml.XmlDocument()
            doc.LoadXml(rawRequestXml)

            ' The absolute path only matches when the document root is Request. For XML rooted
            ' anywhere else the list is empty, and the method returns False with the string
            ' unchanged.
            Dim sharingUsers As Xml.XmlNodeList = doc.SelectNodes("/Request/Sharing/User")
            If sharingUsers Is Nothing Then
                Return False
            End If

            Dim changed As Boolean = False
            ' Matches are collected first and removed in a second loop, so the node list being
            ' enumerated is not changed during enumeration.
            Dim nodesToRemove As New List(Of Xml.XmlNode)()

            For Each node As Xml.XmlNode In sharingUsers
                If node IsNot Nothing AndAlso node.Attributes IsNot Nothing Then
                    If String.Equals(node.Attributes("username")?.Value, username, StringComparison.OrdinalIgnoreCase) Then
                        nodesToRemove.Add(node)
                    End If
                End If
            Next

            For Each removeNode In nodesToRemove
                If removeNode.ParentNode IsNot Nothing Then
                    removeNode.ParentNode.RemoveChild(removeNode)
                    changed = True
                End If
            Next

            If changed Then
                ' OuterXml is taken from the whole document, so the caller receives the full
                ' request element with the matching users gone. A username listed twice is removed
                ' in both places.
                rawRequestXml = doc.OuterXml
            End If

            Return changed
        Catch
            ' Malformed XML, or any other failure, is reported as "no change". rawRequestXml is
            ' assigned only after a successful edit, so the caller keeps the original text.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns a case-insensitive map from menu to access value for an enabled user, combined
    ''' across all the user's roles.
    ''' </summary>
    Public Function GetUserPermissions(username As String) As Dictionary(Of String, String) Implements IDataProvider.GetUserPermissions
        Dim permissions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' A blank username returns the empty map straight away, without checking the schema or
        ' opening a connection.
        If String.IsNullOrWhiteSpace(username) Then
            Return permissions
        End If

        EnsureSchema()
        Using conn As SqlConnection = OpenConnection()
            ' The inner joins mean a user without roles, a role without permissions, a disabled
            ' user, or an unknown username all yield no rows and so an empty map.
            Using cmd As New SqlCommand("SELECT ur.RoleId, rp.Menu, rp.Access FROM Rqm_Users u INNER JOIN Rqm_UserRoles ur ON u.Username = ur.Username INNER JOIN Rqm_RolePermissions rp ON ur.RoleId = rp.RoleId WHERE u.Username=@Username AND u.Disabled=0", conn)
                cmd.Parameters.AddWithValue("@Username", username)
                Using rdr As SqlDataReader = cmd.ExecuteReader()
                    While rdr.Read()
                        Dim menu = (If(rdr("Menu"), "")).ToString()
                        Dim access = (If(rdr("Access"), "N")).ToString()
                        ' One row arrives per role and menu, so the same menu can come several
                        ' times from different roles. How those access values combine is left to
                        ' PermissionAccessEvaluator.Merge.
                        PermissionAccessEvaluator.Merge(permissions, menu, access)
                    End While
                End Using
            End Using
        End Using
        Return permissions
    End Function

    ''' <summary>
    ''' Passing an empty username makes every private group invisible. The result is therefore
    ''' exactly the groups whose Visibility is "public", ignoring case.
    ''' </summary>
    Public Function GetGroups() As List(Of GroupData) Implements IDataProvider.GetGroups
        Return GetGroupsForUser("")
    End Function

    ''' <summary>
    ''' Loads all groups with their members, then filters in memory by visibility for the given
    ''' user. The database query itself has no per-user filter.
    ''' </summary>
    Public Function GetGroupsForUser(currentUsername As String) As List(Of GroupData) Implements IDataProvider.GetGroupsForUser
        EnsureSchema()
        Dim result As New List(Of GroupData)()
        Dim groupMap As New Dictionary(Of String, GroupData)(StringComparer.OrdinalIgnoreCase)

        Using conn As SqlConnection = OpenConnection()
            Using cmd As New SqlCommand("SELECT Id, Name, Owner, Visibility FROM Rqm_Groups", conn)
                Using rdr As SqlDataReader = cmd.ExecuteReader()
                    While rdr.Read()
                        Dim groupData As New GroupData() With {
                            .Id = (If(rdr("Id"), "")).ToString(),
                            .Name = (If(rdr("Name"), "")).ToString(),
                            .Owner = (If(rdr("Owner"), "")).ToString(),
                            .Visibility = (If(rdr("Visibility"), "private")).ToString(),
                            .Members = New List(Of GroupMember)()
                        }
                        If Not String.IsNullOrWhiteSpace(groupData.Id) Then
                            groupMap(groupData.Id) = groupData
                        End If
                    End While
                End Using
            End Using

            Using cmdMembers As New SqlCommand("SELECT GroupId, Username, Access FROM Rqm_GroupMembers", conn)
                Using rdr As SqlDataReader = cmdMembers.ExecuteReader()
                    While rdr.Read()
                        Dim groupId = (If(rdr("GroupId"), "")).ToString()
                        ' Member rows are attached only to groups already loaded with a non-blank
                        ' Id. Rows for other group Ids are dropped.
                        If groupMap.ContainsKey(groupId) Then
                            groupMap(groupId).Members.Add(New GroupMember() With {
                                .Username = (If(rdr("Username"), "")).ToString(),
                                .Access = (If(rdr("Access"), "R")).ToString()
                            })
                        End If
                    End While
                End Using
            End Using
        End Using

        For Each groupData In groupMap.Values
            ' A blank current username is never a member, even of a group that has a member row
            ' with a blank username.
            Dim isMember = groupData.Members.Any(Function(m) Not String.IsNullOrWhiteSpace(currentUsername) AndAlso String.Equals(m.Username, currentUsername, StringComparison.OrdinalIgnoreCase))
            Dim canView = False

            ' Public groups are visible to everyone. Private groups are visible to their owner or
            ' a member, compared ignoring case. Any other Visibility value, such as "team",
            ' matches neither branch, so canView stays False for every caller.
            If String.Equals(groupData.Visibility, "public", StringComparison.OrdinalIgnoreCase) Then
                canView = True
            ElseIf String.Equals(groupData.Visibility, "private", StringComparison.OrdinalIgnoreCase) Then
                ' With no user, a private group stays hidden even if its Owner is also blank.
                If String.IsNullOrWhiteSpace(currentUsername) Then
                    canView = False
                ElseIf String.Equals(groupData.Owner, currentUsername, StringComparison.OrdinalIgnoreCase) OrElse isMember Then
                    canView = True
                End If
            End If

            If canView Then
                result.Add(groupData)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Inserts a group and its members in one transaction after rejecting duplicate members and a
    ''' name already in use.
    ''' </summary>
    Public Sub AddGroup(groupData As GroupData) Implements IDataProvider.AddGroup
        If groupData Is Nothing OrElse String.IsNullOrWhiteSpace(groupData.Name) Then
            Throw New ArgumentException("Group data is invalid")
        End If

        ' Duplicate usernames are rejected before any database work. Otherwise they would hit the
        ' (GroupId, Username) primary key and fail as a SQL error instead of an ArgumentException.
        ValidateUniqueGroupMembers(groupData)
        EnsureSchema()
        Using conn As SqlConnection = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    ' The name check runs inside the transaction, just before the insert. Name
                    ' matching follows the Name column's collation.
                    Using cmdCheck As New SqlCommand("SELECT COUNT(1) FROM Rqm_Groups WHERE Name=@Name", conn, tx)
                        cmdCheck.Parameters.AddWithValue("@Name", groupData.Name)
                        If Convert.ToInt32(cmdCheck.ExecuteScalar()) > 0 Then
                            Throw New ArgumentException($"A group with the name '{groupData.Name}' already exists")
                        End If
                    End Using

                    ' A new GUID string is used when no Id is supplied. A caller-supplied Id is
                    ' stored as given, so a reused Id fails on the primary key.
                    Dim groupId As String = If(String.IsNullOrWhiteSpace(groupData.Id), Guid.NewGuid().ToString(), groupData.Id)

                    Using cmdInsert As New SqlCommand("INSERT INTO Rqm_Groups(Id, Name, Owner, Visibility) VALUES(@Id, @Name, @Owner, @Visibility)", conn, tx)
                        cmdInsert.Parameters.AddWithValue("@Id", groupId)
                        cmdInsert.Parameters.AddWithValue("@Name", groupData.Name)
                        cmdInsert.Parameters.AddWithValue("@Owner", If(groupData.Owner, ""))
                        ' A Nothing Visibility is stored as "private", the same as the column
                        ' default. An empty string is stored as is and is then visible to nobody
                        ' in GetGroupsForUser.
                        cmdInsert.Parameters.AddWithValue("@Visibility", If(groupData.Visibility, "private"))
                        cmdInsert.ExecuteNonQuery()
                    End Using

                    InsertGroupMembers(conn, tx, groupId, groupData.Members)
                    tx.Commit()
                Catch ex As Exception
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Overwrites a group's name, owner and visibility by Id and replaces its member list. The name
    ''' must stay unique among the other groups.
    ''' </summary>
    Public Sub UpdateGroup(groupId As String, groupData As GroupData) Implements IDataProvider.UpdateGroup
        If String.IsNullOrWhiteSpace(groupId) Then
            Throw New ArgumentException("Group ID is required")
        End If
        If String.IsNullOrWhiteSpace(groupData.Name) Then
            Throw New ArgumentException("Group name is required")
        End If

        ValidateUniqueGroupMembers(groupData)
        EnsureSchema()
        Using conn As SqlConnection = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    ' "Id<>@Id" excludes the group being updated, so keeping the group's current
                    ' name passes. Taking another group's name is rejected.
                    Using cmdCheck As New SqlCommand("SELECT COUNT(1) FROM Rqm_Groups WHERE Name=@Name AND Id<>@Id", conn, tx)
                        cmdCheck.Parameters.AddWithValue("@Name", groupData.Name)
                        cmdCheck.Parameters.AddWithValue("@Id", groupId)
                        If Convert.ToInt32(cmdCheck.ExecuteScalar()) > 0 Then
                            Throw New ArgumentException($"A group with the name '{groupData.Name}' already exists")
                        End If
                    End Using

                    Using cmdUpdate As New SqlCommand("UPDATE Rqm_Groups SET Name=@Name, Owner=@Owner, Visibility=@Visibility WHERE Id=@Id", conn, tx)
                        cmdUpdate.Parameters.AddWithValue("@Id", groupId)
                        cmdUpdate.Parameters.AddWithValue("@Name", groupData.Name)
                        cmdUpdate.Parameters.AddWithValue("@Owner", If(groupData.Owner, ""))
                        cmdUpdate.Parameters.AddWithValue("@Visibility", If(groupData.Visibility, "private"))
                        ' An unknown Id affects no rows. The thrown exception rolls back the
                        ' transaction, so the member list is not cleared.
                        If cmdUpdate.ExecuteNonQuery() = 0 Then Throw New Exception($"Group with ID {groupId} not found")
                    End Using

                    ' Members are deleted and reinserted, so groupData.Members is the full new
                    ' membership. A Nothing list empties the group.
                    Using cmdDeleteMembers As New SqlCommand("DELETE FROM Rqm_GroupMembers WHERE GroupId=@GroupId", conn, tx)
                        cmdDeleteMembers.Parameters.AddWithValue("@GroupId", groupId)
                        cmdDeleteMembers.ExecuteNonQuery()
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
    ''' Deletes the group by Id. Its Rqm_GroupMembers rows go through the schema's ON DELETE
    ''' CASCADE, and an unknown Id raises "not found".
    ''' </summary>
    Public Sub DeleteGroup(groupId As String) Implements IDataProvider.DeleteGroup
        If String.IsNullOrWhiteSpace(groupId) Then
            Throw New ArgumentException("Group ID is required")
        End If

        EnsureSchema()
        Using conn As SqlConnection = OpenConnection()
            Using cmd As New SqlCommand("DELETE FROM Rqm_Groups WHERE Id=@Id", conn)
                cmd.Parameters.AddWithValue("@Id", groupId)
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New Exception($"Group with ID {groupId} not found")
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns every stored connection definition with no filter or ordering. ConnectionString is
    ''' returned exactly as stored.
    ''' </summary>
    Public Function GetConnections() As List(Of ConnectionData) Implements IDataProvider.GetConnections
        EnsureSchema()
        Dim result As New List(Of ConnectionData)()
        Using conn As SqlConnection = OpenConnection()
            Using cmd As New SqlCommand("SELECT Id, Name, Provider, ConnectionString, Description FROM Rqm_Connections", conn)
                Using rdr As SqlDataReader = cmd.ExecuteReader()
                    While rdr.Read()
                        result.Add(New ConnectionData() With {
                            .Id = (If(rdr("Id"), "")).ToString(),
                            .Name = (If(rdr("Name"), "")).ToString(),
                            .Provider = (If(rdr("Provider"), "")).ToString(),
                            .ConnectionString = (If(rdr("ConnectionString"), "")).ToString(),
                            .Description = (If(rdr("Description"), "")).ToString()
                        })
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns the connection with this Id, or Nothing when no row matches. Only the first row is
    ''' read, and Id is the primary key.
    ''' </summary>
    Public Function GetConnection(id As String) As ConnectionData Implements IDataProvider.GetConnection
        EnsureSchema()
        Using conn As SqlConnection = OpenConnection()
            Using cmd As New SqlCommand("SELECT Id, Name, Provider, ConnectionString, Description FROM Rqm_Connections WHERE Id=@Id", conn)
                cmd.Parameters.AddWithValue("@Id", id)
                Using rdr As SqlDataReader = cmd.ExecuteReader()
                    If rdr.Read() Then
                        Return New ConnectionData() With {
                            .Id = (If(rdr("Id"), "")).ToString(),
                            .Name = (If(rdr("Name"), "")).ToString(),
                            .Provider = (If(rdr("Provider"), "")).ToString(),
                            .ConnectionString = (If(rdr("ConnectionString"), "")).ToString(),
                            .Description = (If(rdr("Description"), "")).ToString()
                        }
                    End If
                End Using
            End Using
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Inserts one connection without a duplicate pre-check. An Id that already exists makes SQL
    ''' Server raise a primary-key violation, which reaches the caller unchanged.
    ''' </summary>
    Public Sub AddConnection(connectionData As ConnectionData) Implements IDataProvider.AddConnection
        EnsureSchema()
        If connectionData Is Nothing OrElse String.IsNullOrWhiteSpace(connectionData.Name) Then
            Throw New ArgumentException("Connection data is invalid")
        End If

        ' A blank Id gets a fresh GUID string, so repeated adds without an Id never collide.
        Dim id As String = If(String.IsNullOrWhiteSpace(connectionData.Id), Guid.NewGuid().ToString(), connectionData.Id)
        Using conn As SqlConnection = OpenConnection()
            Using cmd As New SqlCommand("INSERT INTO Rqm_Connections(Id, Name, Provider, ConnectionString, Description) VALUES(@Id, @Name, @Provider, @ConnectionString, @Description)", conn)
                cmd.Parameters.AddWithValue("@Id", id)
                cmd.Parameters.AddWithValue("@Name", connectionData.Name)
                cmd.Parameters.AddWithValue("@Provider", If(connectionData.Provider, ""))
                cmd.Parameters.AddWithValue("@ConnectionString", If(connectionData.ConnectionString, ""))
                cmd.Parameters.AddWithValue("@Description", If(connectionData.Description, ""))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Updates every column of the connection matched by Id. Nothing values become empty strings,
    ''' so omitted fields are cleared rather than left unchanged.
    ''' </summary>
    Public Sub UpdateConnection(connectionData As ConnectionData) Implements IDataProvider.UpdateConnection
        EnsureSchema()
        If connectionData Is Nothing OrElse String.IsNullOrWhiteSpace(connectionData.Id) Then
            Throw New ArgumentException("Connection data is invalid")
        End If

        Using conn As SqlConnection = OpenConnection()
            Using cmd As New SqlCommand("UPDATE Rqm_Connections SET Name=@Name, Provider=@Provider, ConnectionString=@ConnectionString, Description=@Description WHERE Id=@Id", conn)
                cmd.Parameters.AddWithValue("@Id", connectionData.Id)
                cmd.Parameters.AddWithValue("@Name", If(connectionData.Name, ""))
                cmd.Parameters.AddWithValue("@Provider", If(connectionData.Provider, ""))
                cmd.Parameters.AddWithValue("@ConnectionString", If(connectionData.ConnectionString, ""))
                cmd.Parameters.AddWithValue("@Description", If(connectionData.Description, ""))
                If cmd.ExecuteNonQuery() = 0 Then Throw New Exception("Connection not found")
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes one connection by Id and reports an unknown Id as "Connection not found".
    ''' </summary>
    Public Sub DeleteConnection(id As String) Implements IDataProvider.DeleteConnection
        EnsureSchema()
        If String.IsNullOrWhiteSpace(id) Then
            Throw New ArgumentException("Connection ID is required")
        End If
        Using conn As SqlConnection = OpenConnection()
            Using cmd As New SqlCommand("DELETE FROM Rqm_Connections WHERE Id=@Id", conn)
                cmd.Parameters.AddWithValue("@Id", id)
                If cmd.ExecuteNonQuery() = 0 Then Throw New Exception("Connection not found")
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns all file metadata rows. UpdatedOn is stored and returned as text, not converted to a
    ''' date.
    ''' </summary>
    Public Function GetFileMetadata() As List(Of FileData) Implements IDataProvider.GetFileMetadata
        EnsureSchema()
        Dim result As New List(Of FileData)()
        Using conn As SqlConnection = OpenConnection()
            Using cmd As New SqlCommand("SELECT [Type], [Name], [Owner], UpdatedOn, UpdatedBy FROM Rqm_Files", conn)
                Using rdr As SqlDataReader = cmd.ExecuteReader()
                    While rdr.Read()
                        result.Add(New FileData() With {
                            .Type = (If(rdr("Type"), "")).ToString(),
                            .Name = (If(rdr("Name"), "")).ToString(),
                            .Owner = (If(rdr("Owner"), "")).ToString(),
                            .UpdatedOn = (If(rdr("UpdatedOn"), "")).ToString(),
                            .UpdatedBy = (If(rdr("UpdatedBy"), "")).ToString()
                        })
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Inserts or updates one metadata row keyed by the pair (Type, Name) in a single MERGE
    ''' statement. Saving the same Type and Name twice updates Owner, UpdatedOn and UpdatedBy rather
    ''' than failing.
    ''' </summary>
    Public Sub UpsertFileMetadata(fileData As FileData) Implements IDataProvider.UpsertFileMetadata
        EnsureSchema()
        If fileData Is Nothing OrElse String.IsNullOrWhiteSpace(fileData.Name) OrElse String.IsNullOrWhiteSpace(fileData.Type) Then
            Throw New ArgumentException("File metadata is invalid")
        End If
        Using conn As SqlConnection = OpenConnection()
            ' The USING clause turns the parameters into a one-row source S. WHEN MATCHED updates
            ' the existing row and WHEN NOT MATCHED inserts it. The trailing semicolon is required
            ' to terminate a MERGE statement.
            Using cmd As New SqlCommand("MERGE Rqm_Files AS T USING (SELECT @Type AS [Type], @Name AS [Name], @Owner AS [Owner], @UpdatedOn AS UpdatedOn, @UpdatedBy AS UpdatedBy) AS S ON T.[Type]=S.[Type] AND T.[Name]=S.[Name] WHEN MATCHED THEN UPDATE SET [Owner]=S.[Owner], UpdatedOn=S.UpdatedOn, UpdatedBy=S.UpdatedBy WHEN NOT MATCHED THEN INSERT ([Type], [Name], [Owner], UpdatedOn, UpdatedBy) VALUES (S.[Type], S.[Name], S.[Owner], S.UpdatedOn, S.UpdatedBy);", conn)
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
    ''' Deletes by (Type, Name). Deleting metadata that does not exist is not an error; zero
    ''' affected rows is simply ignored.
    ''' </summary>
    Public Sub DeleteFileMetadata(fileType As String, fileName As String) Implements IDataProvider.DeleteFileMetadata
        EnsureSchema()
        If String.IsNullOrWhiteSpace(fileType) OrElse String.IsNullOrWhiteSpace(fileName) Then
            Throw New ArgumentException("File type and name are required")
        End If
        Using conn As SqlConnection = OpenConnection()
            Using cmd As New SqlCommand("DELETE FROM Rqm_Files WHERE [Type]=@Type AND [Name]=@Name", conn)
                cmd.Parameters.AddWithValue("@Type", fileType)
                cmd.Parameters.AddWithValue("@Name", fileName)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Rebuilds one XML document from the per-request rows, in the shape SaveDataRequestsXml reads.
    ''' Requests come out without their Sharing elements, because those were stripped on save.
    ''' </summary>
    Public Function GetDataRequestsXml() As String Implements IDataProvider.GetDataRequestsXml
        EnsureSchema()
        Using conn As SqlConnection = OpenConnection()
            ' STRING_AGG concatenates every stored request element with no separator, ordered by
            ' Key. With rows A and B this yields "<Request>…A…</Request><Request>…B…</Request>".
            Using cmd As New SqlCommand("SELECT STRING_AGG(RawRequestXml, '') WITHIN GROUP (ORDER BY [Key]) FROM Rqm_DataRequests", conn)
                Dim content As Object = cmd.ExecuteScalar()
                ' STRING_AGG over an empty table returns NULL, which arrives as DBNull, so no
                ' requests gives an empty string rather than an empty Requests element.
                If content Is Nothing OrElse content Is DBNull.Value Then
                    Return String.Empty
                End If

                Dim requestsXml As String = content.ToString()
                If String.IsNullOrWhiteSpace(requestsXml) Then
                    Return String.Empty
                End If

                ' Wrapping the concatenation supplies the single root element that the stored
                ' fragments lack, which makes the result loadable as one XmlDocument.
                Return "<Requests>" & requestsXml & "</Requests>"
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Takes a whole Requests document and makes the table match it, storing each Request element
    ''' as its own row with searchable columns pulled out of the XML.
    ''' </summary>
    Public Sub SaveDataRequestsXml(rawXml As String) Implements IDataProvider.SaveDataRequestsXml
        EnsureSchema()
        Using conn As SqlConnection = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    ' The whole table is replaced: every stored request is deleted and the
                    ' rows are rebuilt from rawXml in one transaction. Invalid XML, or two
                    ' requests with the same Key (a primary key violation), rolls back the
                    ' delete too. Blank rawXml leaves the table empty. The sharing rows go with
                    ' the delete (ON DELETE CASCADE), so they are kept aside first and put back
                    ' for every request saved again.
                    Using cmdKeep As New SqlCommand("SELECT RequestKey, GroupId, GroupName INTO #KeptSharingGroups FROM Rqm_RequestSharingGroups; SELECT RequestKey, Username, Access INTO #KeptSharingUsers FROM Rqm_RequestSharingUsers", conn, tx)
                        ' The # tables exist only for this connection's session. Copying sharing
                        ' into them before the delete is what lets sharing survive the cascade
                        ' triggered by deleting the requests.
                        cmdKeep.ExecuteNonQuery()
                    End Using

                    Using cmdDelete As New SqlCommand("DELETE FROM Rqm_DataRequests", conn, tx)
                        cmdDelete.ExecuteNonQuery()
                    End Using

                    If Not String.IsNullOrWhiteSpace(rawXml) Then
                        Dim doc As New Xml.XmlDocument()
                        doc.LoadXml(rawXml)
                        ' The descendant path matches Request elements under a Requests element at
                        ' any depth, not only under the document root.
                        Dim requestNodes = doc.SelectNodes("//Requests/Request")
                        If requestNodes IsNot Nothing Then
                            For Each node As Xml.XmlNode In requestNodes
                                ' Requests without a Key are skipped rather than failing the save,
                                ' so they are dropped from storage. Their kept sharing rows are
                                ' not restored either.
                                Dim key = node.SelectSingleNode("Key")?.InnerText
                                If String.IsNullOrWhiteSpace(key) Then Continue For

                                ' ExecutionStatus is preferred. A missing or blank ExecutionStatus
                                ' falls back to a Status element, so documents using either name
                                ' fill the same column.
                                Dim execStatus = node.SelectSingleNode("ExecutionStatus")?.InnerText
                                If String.IsNullOrWhiteSpace(execStatus) Then
                                    execStatus = node.SelectSingleNode("Status")?.InnerText
                                End If

                                ' The fallback to UpdatedBy happens only when there is no Owner
                                ' element at all. An empty Owner element gives an empty string and
                                ' keeps it.
                                Dim owner = node.SelectSingleNode("Owner")?.InnerText
                                If owner Is Nothing Then
                                    owner = node.SelectSingleNode("UpdatedBy")?.InnerText
                                End If

                                ' Request-level sharing is not kept in the request XML; it lives in the sharing tables.
                                Dim requestNodeWithoutSharing As Xml.XmlNode = node.CloneNode(True)
                                ' Only the first direct Sharing child is removed, and only from
                                ' the clone. The caller's document and the node being read from
                                ' are left untouched.
                                Dim sharingNode As Xml.XmlNode = requestNodeWithoutSharing.SelectSingleNode("Sharing")
                                If sharingNode IsNot Nothing AndAlso sharingNode.ParentNode IsNot Nothing Then
                                    sharingNode.ParentNode.RemoveChild(sharingNode)
                                End If

                                Using requestCmd As New SqlCommand("INSERT INTO Rqm_DataRequests([Key], [Title], ExecutionStatus, ReviewStatus, HashKey, LastUpdate, UpdatedBy, Owner, RawRequestXml) VALUES(@Key, @Title, @ExecutionStatus, @ReviewStatus, @HashKey, @LastUpdate, @UpdatedBy, @Owner, @RawRequestXml)", conn, tx)
                                    requestCmd.Parameters.AddWithValue("@Key", key)
                                    requestCmd.Parameters.AddWithValue("@Title", If(node.SelectSingleNode("Title")?.InnerText, ""))
                                    requestCmd.Parameters.AddWithValue("@ExecutionStatus", If(execStatus, ""))
                                    requestCmd.Parameters.AddWithValue("@ReviewStatus", If(node.SelectSingleNode("ReviewStatus")?.InnerText, ""))
                                    requestCmd.Parameters.AddWithValue("@HashKey", If(node.SelectSingleNode("HashKey")?.InnerText, ""))
                                    requestCmd.Parameters.AddWithValue("@LastUpdate", If(node.SelectSingleNode("LastUpdate")?.InnerText, ""))
                                    requestCmd.Parameters.AddWithValue("@UpdatedBy", If(node.SelectSingleNode("UpdatedBy")?.InnerText, ""))
                                    requestCmd.Parameters.AddWithValue("@Owner", If(owner, ""))
                                    ' The stored XML is the cloned Request element alone, without
                                    ' a Requests wrapper. GetDataRequestsXml relies on that shape
                                    ' when it concatenates rows.
                                    requestCmd.Parameters.AddWithValue("@RawRequestXml", requestNodeWithoutSharing.OuterXml)
                                    requestCmd.ExecuteNonQuery()
                                End Using

                                ' Puts back only the sharing rows kept for this exact key. Sharing
                                ' of requests that are missing from the new document is not
                                ' restored and is lost on commit.
                                Using restoreCmd As New SqlCommand("INSERT INTO Rqm_RequestSharingGroups(RequestKey, GroupId, GroupName) SELECT RequestKey, GroupId, GroupName FROM #KeptSharingGroups WHERE RequestKey=@RequestKey; INSERT INTO Rqm_RequestSharingUsers(RequestKey, Username, Access) SELECT RequestKey, Username, Access FROM #KeptSharingUsers WHERE RequestKey=@RequestKey", conn, tx)
                                    restoreCmd.Parameters.AddWithValue("@RequestKey", key)
                                    restoreCmd.ExecuteNonQuery()
                                End Using

                                ' Log how many sharing rows are stored for this request.
                                Dim sharingGroupsCount As Integer = 0
                                Dim sharingUsersCount As Integer = 0

                                ' Counts are read after the restore, so the debug line reports the
                                ' sharing this request holds once the save has put it back.
                                Using requestCmdCheckGroups As New SqlCommand("SELECT COUNT(1) FROM Rqm_RequestSharingGroups WHERE RequestKey=@RequestKey", conn, tx)
                                    requestCmdCheckGroups.Parameters.AddWithValue("@RequestKey", key)
                                    sharingGroupsCount = Convert.ToInt32(requestCmdCheckGroups.ExecuteScalar())
                                End Using

                                Using requestCmdCheckUsers As New SqlCommand("SELECT COUNT(1) FROM Rqm_RequestSharingUsers WHERE RequestKey=@RequestKey", conn, tx)
                                    requestCmdCheckUsers.Parameters.AddWithValue("@RequestKey", key)
                                    sharingUsersCount = Convert.ToInt32(requestCmdCheckUsers.ExecuteScalar())
                                End Using

                                Logger.Log.Debug(Me.GetType().Name & ".SaveDataRequestsXml: Sharing rows already managed separately for request [" & key & "] groups=" & sharingGroupsCount & ", users=" & sharingUsersCount)
                            Next
                        End If
                    End If

                    ' The temporary tables are dropped inside the transaction once every request
                    ' has been processed. Running this method again on the same session then does
                    ' not collide with existing #Kept tables.
                    Using cmdDrop As New SqlCommand("DROP TABLE #KeptSharingGroups; DROP TABLE #KeptSharingUsers", conn, tx)
                        cmdDrop.ExecuteNonQuery()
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
    ''' Inserts or updates a single request by its Key, storing the request element without its
    ''' Sharing child. When an existing row's stored XML actually changes, it adds an UPDATE entry
    ''' to the request history.
    ''' </summary>
    Public Sub UpsertDataRequest(rawRequestXml As String) Implements IDataProvider.UpsertDataRequest
        EnsureSchema()
        If String.IsNullOrWhiteSpace(rawRequestXml) Then
            Throw New ArgumentException("rawRequestXml is required")
        End If

        Dim doc As New Xml.XmlDocument()
        doc.LoadXml(rawRequestXml)
        ' Accepts either a bare Request root or a Requests wrapper. With a wrapper, only the first
        ' Request element is used.
        Dim requestNode As Xml.XmlNode = doc.SelectSingleNode("/Request")
        If requestNode Is Nothing Then
            requestNode = doc.SelectSingleNode("/Requests/Request")
        End If
        If requestNode Is Nothing Then
            Throw New ArgumentException("rawRequestXml must contain a Request node")
        End If

        ' The Key element's text is the row identity. Without it there is nothing to match or
        ' insert, so the call is rejected before connecting.
        Dim key As String = requestNode.SelectSingleNode("Key")?.InnerText
        If String.IsNullOrWhiteSpace(key) Then
            Throw New ArgumentException("Request Key is required")
        End If

        ' ExecutionStatus is used first, then Status if it is missing or blank, the same as
        ' SaveDataRequestsXml.
        Dim execStatus As String = requestNode.SelectSingleNode("ExecutionStatus")?.InnerText
        If String.IsNullOrWhiteSpace(execStatus) Then
            execStatus = requestNode.SelectSingleNode("Status")?.InnerText
        End If

        Dim title As String = requestNode.SelectSingleNode("Title")?.InnerText
        Dim reviewStatus As String = requestNode.SelectSingleNode("ReviewStatus")?.InnerText
        Dim hashKey As String = requestNode.SelectSingleNode("HashKey")?.InnerText
        Dim lastUpdate As String = requestNode.SelectSingleNode("LastUpdate")?.InnerText
        Dim updatedBy As String = requestNode.SelectSingleNode("UpdatedBy")?.InnerText
        ' Owner falls back to UpdatedBy only when the Owner element is absent. An empty Owner
        ' element stays empty.
        Dim owner As String = requestNode.SelectSingleNode("Owner")?.InnerText
        If owner Is Nothing Then
            owner = updatedBy
        End If

        ' Remove request-level sharing data from request XML before storing in DB.
        ' Sharing data is persisted separately in relational sharing tables.
        Dim requestNodeWithoutSharing As Xml.XmlNode = requestNode.CloneNode(True)
        Dim sharingNode As Xml.XmlNode = requestNodeWithoutSharing.SelectSingleNode("Sharing")
        If sharingNode IsNot Nothing AndAlso sharingNode.ParentNode IsNot Nothing Then
            sharingNode.ParentNode.RemoveChild(sharingNode)
        End If

        ' This sanitized text is both what gets stored and what is compared with the stored
        ' version. A change only in the Sharing element therefore counts as no change.
        Dim sanitizedRawXml As String = requestNodeWithoutSharing.OuterXml

        Using conn As SqlConnection = OpenConnection()
            Dim previousRaw As String = String.Empty
            ' The previous XML is read before the update so the history entry can record the
            ' before state. It stays empty when the request does not exist yet.
            Using readCmd As New SqlCommand("SELECT RawRequestXml FROM Rqm_DataRequests WHERE [Key]=@Key", conn)
                readCmd.Parameters.AddWithValue("@Key", key)
                Dim existing As Object = readCmd.ExecuteScalar()
                If existing IsNot Nothing AndAlso existing IsNot DBNull.Value Then
                    previousRaw = existing.ToString()
                End If
            End Using

            Dim updatedRows As Integer
            ' Update-first then insert: zero affected rows means the Key is new. These statements
            ' are not wrapped in a transaction.
            Using updateCmd As New SqlCommand("UPDATE Rqm_DataRequests SET [Title]=@Title, ExecutionStatus=@ExecutionStatus, ReviewStatus=@ReviewStatus, HashKey=@HashKey, LastUpdate=@LastUpdate, UpdatedBy=@UpdatedBy, Owner=@Owner, RawRequestXml=@RawRequestXml WHERE [Key]=@Key", conn)
                updateCmd.Parameters.AddWithValue("@Key", key)
                updateCmd.Parameters.AddWithValue("@Title", If(title, ""))
                updateCmd.Parameters.AddWithValue("@ExecutionStatus", If(execStatus, ""))
                updateCmd.Parameters.AddWithValue("@ReviewStatus", If(reviewStatus, ""))
                updateCmd.Parameters.AddWithValue("@HashKey", If(hashKey, ""))
                updateCmd.Parameters.AddWithValue("@LastUpdate", If(lastUpdate, ""))
                updateCmd.Parameters.AddWithValue("@UpdatedBy", If(updatedBy, ""))
                updateCmd.Parameters.AddWithValue("@Owner", If(owner, ""))
                updateCmd.Parameters.AddWithValue("@RawRequestXml", sanitizedRawXml)
                updatedRows = updateCmd.ExecuteNonQuery()
            End Using

            ' A brand-new request is inserted without a history entry. History rows come only from
            ' later changes and from deletes.
            If updatedRows = 0 Then
                Using insertCmd As New SqlCommand("INSERT INTO Rqm_DataRequests([Key], [Title], ExecutionStatus, ReviewStatus, HashKey, LastUpdate, UpdatedBy, Owner, RawRequestXml) VALUES(@Key, @Title, @ExecutionStatus, @ReviewStatus, @HashKey, @LastUpdate, @UpdatedBy, @Owner, @RawRequestXml)", conn)
                    insertCmd.Parameters.AddWithValue("@Key", key)
                    insertCmd.Parameters.AddWithValue("@Title", If(title, ""))
                    insertCmd.Parameters.AddWithValue("@ExecutionStatus", If(execStatus, ""))
                    insertCmd.Parameters.AddWithValue("@ReviewStatus", If(reviewStatus, ""))
                    insertCmd.Parameters.AddWithValue("@HashKey", If(hashKey, ""))
                    insertCmd.Parameters.AddWithValue("@LastUpdate", If(lastUpdate, ""))
                    insertCmd.Parameters.AddWithValue("@UpdatedBy", If(updatedBy, ""))
                    insertCmd.Parameters.AddWithValue("@Owner", If(owner, ""))
                    insertCmd.Parameters.AddWithValue("@RawRequestXml", sanitizedRawXml)
                    insertCmd.ExecuteNonQuery()
                End Using
            Else
                ' History is written only when the stored XML text really differs, compared
                ' ordinal and case-sensitive. Resaving identical XML leaves the history untouched.
                If Not String.Equals(previousRaw, sanitizedRawXml, StringComparison.Ordinal) Then
                    Using insertHistCmd As New SqlCommand("INSERT INTO Rqm_RequestHistory([Timestamp], RequestKey, [Action], ChangedBy, [Comment], BeforeJson, AfterJson) VALUES(@Timestamp, @RequestKey, @Action, @ChangedBy, @Comment, @BeforeJson, @AfterJson)", conn)
                        ' The "o" round-trip format gives a sortable UTC text timestamp.
                        ' GetRequestHistory relies on this when ordering the text column.
                        insertHistCmd.Parameters.AddWithValue("@Timestamp", DateTime.UtcNow.ToString("o"))
                        insertHistCmd.Parameters.AddWithValue("@RequestKey", key)
                        insertHistCmd.Parameters.AddWithValue("@Action", "UPDATE")
                        insertHistCmd.Parameters.AddWithValue("@ChangedBy", If(updatedBy, ""))
                        insertHistCmd.Parameters.AddWithValue("@Comment", "")
                        ' Both snapshots are the XML converted to JSON. Text that fails to parse
                        ' is stored as an empty string rather than stopping the history insert.
                        insertHistCmd.Parameters.AddWithValue("@BeforeJson", ConvertRequestXmlToJson(previousRaw))
                        insertHistCmd.Parameters.AddWithValue("@AfterJson", ConvertRequestXmlToJson(sanitizedRawXml))
                        insertHistCmd.ExecuteNonQuery()
                    End Using
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Deletes a request and its sharing, and records a DELETE history entry with the removed
    ''' request as JSON, all in one transaction. deletedBy names who deleted it.
    ''' </summary>
    Public Sub DeleteDataRequest(requestKey As String, Optional deletedBy As String = "") Implements IDataProvider.DeleteDataRequest
        EnsureSchema()
        If String.IsNullOrWhiteSpace(requestKey) Then
            Throw New ArgumentException("requestKey is required")
        End If

        Using conn As SqlConnection = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    Dim removedRaw As String = String.Empty
                    Dim removedJson As String = String.Empty
                    ' The caller's deletedBy is used when given. Otherwise the request's stored
                    ' UpdatedBy becomes the ChangedBy value in the history entry.
                    Dim deletedUser As String = If(deletedBy, String.Empty)

                    Using readCmd As New SqlCommand("SELECT RawRequestXml, UpdatedBy FROM Rqm_DataRequests WHERE [Key]=@Key", conn, tx)
                        readCmd.Parameters.AddWithValue("@Key", requestKey)
                        Using rdr As SqlDataReader = readCmd.ExecuteReader()
                            If rdr.Read() Then
                                removedRaw = (If(rdr("RawRequestXml"), "")).ToString()
                                removedJson = ConvertRequestXmlToJson(removedRaw)
                                If String.IsNullOrWhiteSpace(deletedUser) Then
                                    deletedUser = (If(rdr("UpdatedBy"), "")).ToString()
                                End If
                            Else
                                ' An unknown key returns quietly. The transaction is disposed
                                ' uncommitted, so no history row is written and no error reaches
                                ' the caller.
                                Return
                            End If
                        End Using
                    End Using

                    ' The sharing deletes would also happen through the foreign keys' ON DELETE
                    ' CASCADE. They are run explicitly before the request row is removed.
                    Using deleteSharingGroupsCmd As New SqlCommand("DELETE FROM Rqm_RequestSharingGroups WHERE RequestKey=@RequestKey", conn, tx)
                        deleteSharingGroupsCmd.Parameters.AddWithValue("@RequestKey", requestKey)
                        deleteSharingGroupsCmd.ExecuteNonQuery()
                    End Using

                    Using deleteSharingUsersCmd As New SqlCommand("DELETE FROM Rqm_RequestSharingUsers WHERE RequestKey=@RequestKey", conn, tx)
                        deleteSharingUsersCmd.Parameters.AddWithValue("@RequestKey", requestKey)
                        deleteSharingUsersCmd.ExecuteNonQuery()
                    End Using

                    Using deleteRequestCmd As New SqlCommand("DELETE FROM Rqm_DataRequests WHERE [Key]=@Key", conn, tx)
                        deleteRequestCmd.Parameters.AddWithValue("@Key", requestKey)
                        deleteRequestCmd.ExecuteNonQuery()
                    End Using

                    Using insertHistCmd As New SqlCommand("INSERT INTO Rqm_RequestHistory([Timestamp], RequestKey, [Action], ChangedBy, [Comment], BeforeJson, AfterJson) VALUES(@Timestamp, @RequestKey, @Action, @ChangedBy, @Comment, @BeforeJson, @AfterJson)", conn, tx)
                        insertHistCmd.Parameters.AddWithValue("@Timestamp", DateTime.UtcNow.ToString("o"))
                        insertHistCmd.Parameters.AddWithValue("@RequestKey", requestKey)
                        insertHistCmd.Parameters.AddWithValue("@Action", "DELETE")
                        insertHistCmd.Parameters.AddWithValue("@ChangedBy", If(deletedUser, ""))
                        insertHistCmd.Parameters.AddWithValue("@Comment", "")
                        ' The before snapshot is the deleted request as JSON and the after
                        ' snapshot is empty. GetRequestHistory turns the empty after value into
                        ' Nothing.
                        insertHistCmd.Parameters.AddWithValue("@BeforeJson", If(removedJson, ""))
                        insertHistCmd.Parameters.AddWithValue("@AfterJson", "")
                        insertHistCmd.ExecuteNonQuery()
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
    ''' Returns a request's history entries, newest first, with each JSON snapshot parsed back into
    ''' an object. A blank key gives an empty list without a query.
    ''' </summary>
    Public Function GetRequestHistory(requestKey As String) As List(Of RequestHistoryEntry) Implements IDataProvider.GetRequestHistory
        EnsureSchema()
        Dim result As New List(Of RequestHistoryEntry)()
        If String.IsNullOrWhiteSpace(requestKey) Then
            Return result
        End If

        Using conn As SqlConnection = OpenConnection()
            ' Timestamps are ISO 8601 UTC text, so descending text order is newest first. Id DESC
            ' breaks ties between entries written in the same instant, putting the later insert
            ' first.
            Using cmd As New SqlCommand("SELECT [Timestamp], RequestKey, [Action], ChangedBy, [Comment], BeforeJson, AfterJson FROM Rqm_RequestHistory WHERE RequestKey=@RequestKey ORDER BY [Timestamp] DESC, Id DESC", conn)
                cmd.Parameters.AddWithValue("@RequestKey", requestKey)
                Using rdr As SqlDataReader = cmd.ExecuteReader()
                    While rdr.Read()
                        result.Add(New RequestHistoryEntry() With {
                            .Timestamp = (If(rdr("Timestamp"), "")).ToString(),
                            .RequestKey = (If(rdr("RequestKey"), "")).ToString(),
                            .Action = (If(rdr("Action"), "")).ToString(),
                            .ChangedBy = (If(rdr("ChangedBy"), "")).ToString(),
                            .Comment = (If(rdr("Comment"), "")).ToString(),
                            .Before = ParseHistorySnapshot((If(rdr("BeforeJson"), "")).ToString()),
                            .After = ParseHistorySnapshot((If(rdr("AfterJson"), "")).ToString())
                        })
                    End While
                End Using
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Builds a case-insensitive map from request key to its shared groups and users from the two
    ''' sharing tables. A key gets an entry if it appears in either table.
    ''' </summary>
    Public Function GetRequestSharing() As Dictionary(Of String, SharingInfo) Implements IDataProvider.GetRequestSharing
        EnsureSchema()
        Dim result As New Dictionary(Of String, SharingInfo)(StringComparer.OrdinalIgnoreCase)
        Using conn As SqlConnection = OpenConnection()
            Using cmdGroups As New SqlCommand("SELECT RequestKey, GroupId, GroupName FROM Rqm_RequestSharingGroups", conn)
                Using rdr As SqlDataReader = cmdGroups.ExecuteReader()
                    While rdr.Read()
                        Dim requestKey As String = (If(rdr("RequestKey"), "")).ToString()
                        If String.IsNullOrWhiteSpace(requestKey) Then Continue While
                        ' The entry is created on first sight of a key. A request that only has
                        ' sharing users still gets a SharingInfo whose group list stays empty.
                        If Not result.ContainsKey(requestKey) Then result(requestKey) = New SharingInfo()
                        Dim groupId As String = (If(rdr("GroupId"), "")).ToString()
                        If Not String.IsNullOrWhiteSpace(groupId) Then
                            result(requestKey).Groups.Add(New SharedGroup() With {
                                .Id = groupId,
                                .Name = (If(rdr("GroupName"), "")).ToString()
                            })
                        End If
                    End While
                End Using
            End Using

            Using cmdUsers As New SqlCommand("SELECT RequestKey, Username, Access FROM Rqm_RequestSharingUsers", conn)
                Using rdr As SqlDataReader = cmdUsers.ExecuteReader()
                    While rdr.Read()
                        Dim requestKey As String = (If(rdr("RequestKey"), "")).ToString()
                        If String.IsNullOrWhiteSpace(requestKey) Then Continue While
                        If Not result.ContainsKey(requestKey) Then result(requestKey) = New SharingInfo()
                        Dim username As String = (If(rdr("Username"), "")).ToString()
                        If Not String.IsNullOrWhiteSpace(username) Then
                            result(requestKey).Users.Add(New SharedUser() With {
                                .Username = username,
                                .Access = (If(rdr("Access"), "R")).ToString()
                            })
                        End If
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Replaces all sharing of one request: both tables are cleared for the key, then the given
    ''' groups and users are inserted, in one transaction. Passing Nothing just clears the sharing.
    ''' </summary>
    Public Sub UpsertRequestSharing(requestKey As String, sharing As SharingInfo) Implements IDataProvider.UpsertRequestSharing
        EnsureSchema()
        If String.IsNullOrWhiteSpace(requestKey) Then
            Throw New ArgumentException("requestKey is required")
        End If

        Using conn As SqlConnection = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    Using cmdDeleteGroups As New SqlCommand("DELETE FROM Rqm_RequestSharingGroups WHERE RequestKey=@RequestKey", conn, tx)
                        cmdDeleteGroups.Parameters.AddWithValue("@RequestKey", requestKey)
                        cmdDeleteGroups.ExecuteNonQuery()
                    End Using

                    Using cmdDeleteUsers As New SqlCommand("DELETE FROM Rqm_RequestSharingUsers WHERE RequestKey=@RequestKey", conn, tx)
                        cmdDeleteUsers.Parameters.AddWithValue("@RequestKey", requestKey)
                        cmdDeleteUsers.ExecuteNonQuery()
                    End Using

                    ' Groups without an Id are skipped. The same group Id listed twice violates
                    ' the (RequestKey, GroupId) primary key and rolls back the whole replacement.
                    If sharing IsNot Nothing AndAlso sharing.Groups IsNot Nothing Then
                        For Each g As SharedGroup In sharing.Groups
                            If g Is Nothing OrElse String.IsNullOrWhiteSpace(g.Id) Then Continue For
                            ' The foreign key to Rqm_DataRequests means sharing can only be saved
                            ' for a request key that already exists. An unknown key fails and
                            ' rolls back.
                            Using insertGroupCmd As New SqlCommand("INSERT INTO Rqm_RequestSharingGroups(RequestKey, GroupId, GroupName) VALUES(@RequestKey, @GroupId, @GroupName)", conn, tx)
                                insertGroupCmd.Parameters.AddWithValue("@RequestKey", requestKey)
                                insertGroupCmd.Parameters.AddWithValue("@GroupId", g.Id)
                                insertGroupCmd.Parameters.AddWithValue("@GroupName", If(g.Name, ""))
                                insertGroupCmd.ExecuteNonQuery()
                            End Using
                        Next
                    End If

                    If sharing IsNot Nothing AndAlso sharing.Users IsNot Nothing Then
                        For Each u As SharedUser In sharing.Users
                            If u Is Nothing OrElse String.IsNullOrWhiteSpace(u.Username) Then Continue For
                            Using insertUserCmd As New SqlCommand("INSERT INTO Rqm_RequestSharingUsers(RequestKey, Username, Access) VALUES(@RequestKey, @Username, @Access)", conn, tx)
                                insertUserCmd.Parameters.AddWithValue("@RequestKey", requestKey)
                                insertUserCmd.Parameters.AddWithValue("@Username", u.Username)
                                ' A blank or missing access value is stored as "R", since the
                                ' Access column does not accept NULL.
                                insertUserCmd.Parameters.AddWithValue("@Access", If(String.IsNullOrWhiteSpace(u.Access), "R", u.Access))
                                insertUserCmd.ExecuteNonQuery()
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
    ''' Clears a request's group and user sharing in one transaction. A key with no sharing just
    ''' affects zero rows and is not an error.
    ''' </summary>
    Public Sub DeleteRequestSharing(requestKey As String) Implements IDataProvider.DeleteRequestSharing
        EnsureSchema()
        If String.IsNullOrWhiteSpace(requestKey) Then
            Throw New ArgumentException("requestKey is required")
        End If

        Using conn As SqlConnection = OpenConnection()
            Using tx = conn.BeginTransaction()
                Try
                    Using cmdDeleteGroups As New SqlCommand("DELETE FROM Rqm_RequestSharingGroups WHERE RequestKey=@RequestKey", conn, tx)
                        cmdDeleteGroups.Parameters.AddWithValue("@RequestKey", requestKey)
                        cmdDeleteGroups.ExecuteNonQuery()
                    End Using

                    Using cmdDeleteUsers As New SqlCommand("DELETE FROM Rqm_RequestSharingUsers WHERE RequestKey=@RequestKey", conn, tx)
                        cmdDeleteUsers.Parameters.AddWithValue("@RequestKey", requestKey)
                        cmdDeleteUsers.ExecuteNonQuery()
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
    ''' Inserts one Rqm_RolePermissions row per permission on the caller's connection and
    ''' transaction, so an error rolls back with the caller's work. Entries that are Nothing or have
    ''' a blank Menu are skipped.
    ''' </summary>
    Private Sub InsertRolePermissions(conn As SqlConnection, tx As SqlTransaction, roleId As String, permissions As List(Of PermissionData))
        If permissions Is Nothing Then Return
        For Each p As PermissionData In permissions
            If p Is Nothing OrElse String.IsNullOrWhiteSpace(p.Menu) Then Continue For
            Using cmd As New SqlCommand("INSERT INTO Rqm_RolePermissions(RoleId, Menu, Access) VALUES(@RoleId, @Menu, @Access)", conn, tx)
                cmd.Parameters.AddWithValue("@RoleId", roleId)
                cmd.Parameters.AddWithValue("@Menu", p.Menu)
                ' A blank Access is stored as "N". The same Menu listed twice for one role
                ' violates the (RoleId, Menu) primary key and fails the whole transaction.
                cmd.Parameters.AddWithValue("@Access", If(String.IsNullOrWhiteSpace(p.Access), "N", p.Access))
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Inserts one Rqm_UserRoles row per non-blank role Id within the caller's transaction. A
    ''' repeated role Id fails on the (Username, RoleId) primary key.
    ''' </summary>
    Private Sub InsertUserRoles(conn As SqlConnection, tx As SqlTransaction, username As String, roles As List(Of String))
        If roles Is Nothing Then Return
        For Each roleId As String In roles
            If String.IsNullOrWhiteSpace(roleId) Then Continue For
            Using cmd As New SqlCommand("INSERT INTO Rqm_UserRoles(Username, RoleId) VALUES(@Username, @RoleId)", conn, tx)
                cmd.Parameters.AddWithValue("@Username", username)
                cmd.Parameters.AddWithValue("@RoleId", roleId)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Inserts one Rqm_GroupMembers row per member with a non-blank username, on the caller's
    ''' transaction. ValidateUniqueGroupMembers has already ensured no username repeats.
    ''' </summary>
    Private Sub InsertGroupMembers(conn As SqlConnection, tx As SqlTransaction, groupId As String, members As List(Of GroupMember))
        If members Is Nothing Then Return
        For Each m As GroupMember In members
            If m Is Nothing OrElse String.IsNullOrWhiteSpace(m.Username) Then Continue For
            Using cmd As New SqlCommand("INSERT INTO Rqm_GroupMembers(GroupId, Username, Access) VALUES(@GroupId, @Username, @Access)", conn, tx)
                cmd.Parameters.AddWithValue("@GroupId", groupId)
                cmd.Parameters.AddWithValue("@Username", m.Username)
                ' Only a Nothing Access becomes "R". An empty or whitespace Access string is
                ' stored as given.
                cmd.Parameters.AddWithValue("@Access", If(m.Access, "R"))
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Throws on the first username that appears twice in the member list, ignoring case. Members
    ''' with a blank username are not counted, matching what InsertGroupMembers skips.
    ''' </summary>
    Private Sub ValidateUniqueGroupMembers(groupData As GroupData)
        If groupData.Members Is Nothing OrElse groupData.Members.Count = 0 Then
            Return
        End If

        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' HashSet.Add returns False for a name already seen, and the second Where keeps exactly
        ' those members. For members "ann", "Bob", "ANN", FirstOrDefault stops at "ANN". The lazy
        ' query adds names only up to that point.
        Dim duplicate = groupData.Members.Where(Function(m) Not String.IsNullOrWhiteSpace(m.Username)).Where(Function(m) Not seen.Add(m.Username)).FirstOrDefault()
        If duplicate IsNot Nothing Then
            Throw New ArgumentException($"Duplicate member: {duplicate.Username}")
        End If
    End Sub

    ''' <summary>
    ''' Turns stored request XML into compact JSON for history snapshots. Blank input, or XML that
    ''' fails to parse or convert, yields an empty string.
    ''' </summary>
    Private Function ConvertRequestXmlToJson(rawRequestXml As String) As String
        Try
            If String.IsNullOrWhiteSpace(rawRequestXml) Then
                Return ""
            End If

            Dim doc As New Xml.XmlDocument()
            doc.LoadXml(rawRequestXml)
            ' The omitRootObject argument True drops the outer element name. A Request root
            ' therefore serializes as its children's object, not as {"Request":{…}}.
            Return JsonConvert.SerializeXmlNode(doc, Formatting.None, True)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Parses a stored history snapshot for the API. It returns Nothing for blank text, a JToken
    ''' for valid JSON, and the raw string when the text is not valid JSON.
    ''' </summary>
    Private Shared Function ParseHistorySnapshot(raw As String) As Object
        If String.IsNullOrWhiteSpace(raw) Then
            Return Nothing
        End If

        Try
            Return JToken.Parse(raw)
        Catch
            Return raw
        End Try
    End Function

    ''' <summary>
    ''' Returns an already open connection that the caller owns and must dispose, which every caller
    ''' does with a Using block. An empty connection string raises InvalidOperationException before
    ''' any network work.
    ''' </summary>
    Private Function OpenConnection() As SqlConnection
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Throw New InvalidOperationException("DataProvider SqlConnectionString is required when ProviderType=sql")
        End If
        Dim conn As New SqlConnection(_connectionString)
        conn.Open()
        Return conn
    End Function

    ''' <summary>
    ''' Runs the full create-if-missing script on its own connection. It is called at the start of
    ''' most public methods, so the first call against an empty database creates all twelve tables.
    ''' </summary>
    Private Sub EnsureSchema()
        Using conn As SqlConnection = OpenConnection()
            ' Each table is created only if OBJECT_ID finds no user table of that name, so
            ' existing tables are never altered. Parent tables come before the tables whose
            ' foreign keys reference them.
            Dim ddl = "IF OBJECT_ID('dbo.Rqm_Roles', 'U') IS NULL " &
                      "BEGIN " &
                      "CREATE TABLE dbo.Rqm_Roles(Id NVARCHAR(64) NOT NULL PRIMARY KEY, Name NVARCHAR(255) NOT NULL, CanShareRequest BIT NOT NULL DEFAULT(0), CanApproveRequest BIT NOT NULL DEFAULT(0), CanSelfApprove BIT NOT NULL DEFAULT(0)); " &
                      "END; " &
                      "IF OBJECT_ID('dbo.Rqm_RolePermissions', 'U') IS NULL " &
                      "BEGIN " &
                      "CREATE TABLE dbo.Rqm_RolePermissions(RoleId NVARCHAR(64) NOT NULL, Menu NVARCHAR(255) NOT NULL, Access NVARCHAR(10) NOT NULL, CONSTRAINT PK_Rqm_RolePermissions PRIMARY KEY(RoleId, Menu), CONSTRAINT FK_Rqm_RolePermissions_Rqm_Roles FOREIGN KEY(RoleId) REFERENCES dbo.Rqm_Roles(Id) ON DELETE CASCADE); " &
                      "END; " &
                      "IF OBJECT_ID('dbo.Rqm_Users', 'U') IS NULL " &
                      "BEGIN " &
                      "CREATE TABLE dbo.Rqm_Users(Username NVARCHAR(255) NOT NULL PRIMARY KEY, Email NVARCHAR(255) NULL, Disabled BIT NOT NULL DEFAULT(0), ExpirationDate NVARCHAR(50) NULL, Comments NVARCHAR(1000) NULL); " &
                      "END; " &
                      "IF OBJECT_ID('dbo.Rqm_UserRoles', 'U') IS NULL " &
                      "BEGIN " &
                      "CREATE TABLE dbo.Rqm_UserRoles(Username NVARCHAR(255) NOT NULL, RoleId NVARCHAR(64) NOT NULL, CONSTRAINT PK_Rqm_UserRoles PRIMARY KEY(Username, RoleId), CONSTRAINT FK_Rqm_UserRoles_Rqm_Users FOREIGN KEY(Username) REFERENCES dbo.Rqm_Users(Username) ON DELETE CASCADE, CONSTRAINT FK_Rqm_UserRoles_Rqm_Roles FOREIGN KEY(RoleId) REFERENCES dbo.Rqm_Roles(Id) ON DELETE CASCADE); " &
                      "END; " &
                      "IF OBJECT_ID('dbo.Rqm_Groups', 'U') IS NULL " &
                      "BEGIN " &
                      "CREATE TABLE dbo.Rqm_Groups(Id NVARCHAR(64) NOT NULL PRIMARY KEY, Name NVARCHAR(255) NOT NULL, Owner NVARCHAR(255) NULL, Visibility NVARCHAR(20) NOT NULL DEFAULT('private')); " &
                      "END; " &
                      "IF OBJECT_ID('dbo.Rqm_GroupMembers', 'U') IS NULL " &
                      "BEGIN " &
                      "CREATE TABLE dbo.Rqm_GroupMembers(GroupId NVARCHAR(64) NOT NULL, Username NVARCHAR(255) NOT NULL, Access NVARCHAR(10) NOT NULL, CONSTRAINT PK_Rqm_GroupMembers PRIMARY KEY(GroupId, Username), CONSTRAINT FK_Rqm_GroupMembers_Rqm_Groups FOREIGN KEY(GroupId) REFERENCES dbo.Rqm_Groups(Id) ON DELETE CASCADE); " &
                      "END; " &
                      "IF OBJECT_ID('dbo.Rqm_Connections', 'U') IS NULL " &
                      "BEGIN " &
                      "CREATE TABLE dbo.Rqm_Connections(Id NVARCHAR(64) NOT NULL PRIMARY KEY, Name NVARCHAR(255) NOT NULL, Provider NVARCHAR(100) NULL, ConnectionString NVARCHAR(MAX) NULL, Description NVARCHAR(1000) NULL); " &
                      "END; " &
                      "IF OBJECT_ID('dbo.Rqm_Files', 'U') IS NULL " &
                      "BEGIN " &
                      "CREATE TABLE dbo.Rqm_Files([Type] NVARCHAR(50) NOT NULL, [Name] NVARCHAR(255) NOT NULL, [Owner] NVARCHAR(255) NULL, UpdatedOn NVARCHAR(100) NULL, UpdatedBy NVARCHAR(255) NULL, CONSTRAINT PK_Rqm_Files PRIMARY KEY([Type], [Name])); " &
                      "END; " &
                      "IF OBJECT_ID('dbo.Rqm_RequestHistory', 'U') IS NULL " &
                      "BEGIN " &
                      "CREATE TABLE dbo.Rqm_RequestHistory(Id BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, [Timestamp] NVARCHAR(100) NULL, RequestKey NVARCHAR(100) NULL, [Action] NVARCHAR(100) NULL, ChangedBy NVARCHAR(255) NULL, [Comment] NVARCHAR(MAX) NULL, BeforeJson NVARCHAR(MAX) NULL, AfterJson NVARCHAR(MAX) NULL); " &
                      "END; " &
                      "IF OBJECT_ID('dbo.Rqm_DataRequests', 'U') IS NULL " &
                      "BEGIN " &
                      "CREATE TABLE dbo.Rqm_DataRequests([Key] NVARCHAR(100) NOT NULL PRIMARY KEY, [Title] NVARCHAR(500) NULL, ExecutionStatus NVARCHAR(100) NULL, ReviewStatus NVARCHAR(100) NULL, HashKey NVARCHAR(256) NULL, LastUpdate NVARCHAR(100) NULL, UpdatedBy NVARCHAR(255) NULL, RawRequestXml NVARCHAR(MAX) NOT NULL); " &
                      "END; " &
                      "IF OBJECT_ID('dbo.Rqm_RequestSharingGroups', 'U') IS NULL " &
                      "BEGIN " &
                      "CREATE TABLE dbo.Rqm_RequestSharingGroups(RequestKey NVARCHAR(100) NOT NULL, GroupId NVARCHAR(64) NOT NULL, GroupName NVARCHAR(255) NULL, CONSTRAINT PK_Rqm_RequestSharingGroups PRIMARY KEY(RequestKey, GroupId), CONSTRAINT FK_Rqm_RequestSharingGroups_Rqm_DataRequests FOREIGN KEY(RequestKey) REFERENCES dbo.Rqm_DataRequests([Key]) ON DELETE CASCADE); " &
                      "END; " &
                      "IF OBJECT_ID('dbo.Rqm_RequestSharingUsers', 'U') IS NULL " &
                      "BEGIN " &
                      "CREATE TABLE dbo.Rqm_RequestSharingUsers(RequestKey NVARCHAR(100) NOT NULL, Username NVARCHAR(255) NOT NULL, Access NVARCHAR(10) NOT NULL, CONSTRAINT PK_Rqm_RequestSharingUsers PRIMARY KEY(RequestKey, Username), CONSTRAINT FK_Rqm_RequestSharingUsers_Rqm_DataRequests FOREIGN KEY(RequestKey) REFERENCES dbo.Rqm_DataRequests([Key]) ON DELETE CASCADE); " &
                      "END"
            ' Inserts the Owner column into the Rqm_DataRequests definition by text replacement.
            ' The search text must match that table's column list exactly; if it does not, Replace
            ' changes nothing. It only takes effect when that table is being created.
            ddl = ddl.Replace("UpdatedBy NVARCHAR(255) NULL, RawRequestXml", "UpdatedBy NVARCHAR(255) NULL, Owner NVARCHAR(255) NULL, RawRequestXml")

            ' The whole script runs as one batch in a single command.
            Using cmd As New SqlCommand(ddl, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class
