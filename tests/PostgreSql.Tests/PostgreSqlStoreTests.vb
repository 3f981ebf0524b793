' The PostgreSQL store is refused by the provider factory without a licence (demo mode), so these
' tests build PostgreSqlDataProvider directly. The connection string is the setting
' DataProvider/PostgreSqlConnectionString of Config/Settings.xml; the tables come from the shipped
' Database/PostgreSQL/CreateTables.sql, applied to a schema of this run's own.
Public Class PgSchema
    Implements IDisposable

    ''' <summary>
    ''' Read once for each fixture instance. The same string, without a search path, also serves the
    ''' schema commands in Execute and the missing-schema case in D2_StoreRefusals.
    ''' </summary>
    Public ReadOnly ConnectionString As String = AdministrationManager.GetSettingValue("DataProvider", "PostgreSqlConnectionString")
    ''' <summary>
    ''' The "N" format gives 32 lowercase hex digits with no hyphens. That keeps the name a valid
    ''' unquoted identifier, so it can be concatenated into CREATE and DROP SCHEMA as is.
    ''' </summary>
    Public ReadOnly Schema As String = "rmtest_" & Guid.NewGuid().ToString("N")
    Public ReadOnly Provider As PostgreSqlDataProvider

    ''' <summary>
    ''' Creates the schema and its tables in one command, so the script's unqualified CREATE TABLE
    ''' statements resolve through the SET search_path issued just before them. That setting lasts
    ''' only for this one connection, which is why the provider below needs its own Search Path.
    ''' </summary>
    Public Sub New()
        Execute("CREATE SCHEMA " & Schema & "; SET search_path TO " & Schema & "; " &
                File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database", "PostgreSQL", "CreateTables.sql")))
        ' Every connection the provider opens resolves table names in this run's schema and
        ' nowhere else.
        Provider = New PostgreSqlDataProvider(ConnectionString & ";Search Path=" & Schema)
    End Sub

    ''' <summary>
    ''' Opens a fresh connection on the base connection string for each call, so each statement runs
    ''' in its own session.
    ''' </summary>
    Private Sub Execute(sql As String)
        Using conn As New NpgsqlConnection(ConnectionString)
            conn.Open()
            Using cmd As New NpgsqlCommand(sql, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' CASCADE drops every table the script created along with the schema. Without it the drop
    ''' would fail on a schema that isn't empty.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Execute("DROP SCHEMA " & Schema & " CASCADE")
    End Sub
End Class

''' <summary>
''' xUnit builds one PgSchema for the whole class and disposes it after the last test. All tests
''' therefore share one schema, and asserts over whole tables, such as Single or Empty, rely on the
''' other tests leaving those tables as they found them.
''' </summary>
Public Class PostgreSqlStoreTests
    Implements IClassFixture(Of PgSchema)

    Private ReadOnly fixture As PgSchema
    Private ReadOnly db As PostgreSqlDataProvider

    ''' <summary>
    ''' The fixture is injected by xUnit. The provider is kept separately so most tests can call db
    ''' directly.
    ''' </summary>
    Public Sub New(schema As PgSchema)
        fixture = schema
        db = schema.Provider
    End Sub

    ''' <summary>
    ''' Values are concatenated without escaping, so callers pass XML-safe text only. The Sharing
    ''' element is always included, which lets D2_RequestDefinitionsAndHistory check that the store
    ''' drops it.
    ''' </summary>
    Private Shared Function RequestXml(key As String, title As String, Optional updatedBy As String = "alice") As String
        Return "<Request><Key>" & key & "</Key><Title>" & title & "</Title><ExecutionStatus>Active</ExecutionStatus><UpdatedBy>" & updatedBy &
               "</UpdatedBy><Sharing><User username=""bob"" access=""W"" /></Sharing></Request>"
    End Function

    ''' <summary>
    ''' xUnit's Assert.Throws matches the exact type T, not derived types. Fails(Of Exception)
    ''' therefore expects a plain Exception, and the returned message is compared word for word.
    ''' </summary>
    Private Shared Function Fails(Of T As Exception)(action As Action) As String
        Return Assert.Throws(Of T)(action).Message
    End Function

    ' D2 users and roles: an enabled user gets the merged permissions of its roles; deleting a role
    ' takes its permissions and user links with it (foreign keys of the shipped script).
    <Fact>
    Public Sub D2_UsersRolesAndPermissions()
        db.AddRole(New RoleData With {.Id = "r-edit", .Name = "Editors", .CanShareRequest = True,
                   .Permissions = New List(Of PermissionData) From {New PermissionData("Requests", "R"), New PermissionData("AdminFiles", " ")}})
        db.AddRole(New RoleData With {.Id = "r-full", .Name = "Full", .Permissions = New List(Of PermissionData) From {New PermissionData("Requests", "F")}})
        ' The duplicate carries no Id and only repeats the name, so the refusal is expected from
        ' the name alone.
        Assert.Equal("Role already exists", Fails(Of Exception)(Sub() db.AddRole(New RoleData With {.Name = "Editors"})))
        Dim role = db.GetRoles().Single(Function(r) r.Id = "r-edit")
        Assert.True(role.CanShareRequest)
        Assert.Equal({"AdminFiles:N", "Requests:R"}, role.Permissions.Select(Function(p) p.Menu & ":" & p.Access).OrderBy(Function(s) s))
        ' The menus are compared as an ordered sequence. Requests appears in both roles but is
        ' expected once, after AdminFiles.
        Assert.Equal({"AdminFiles", "Requests"}, db.GetAvailableMenus())

        db.AddUser(New UserData With {.Username = "alice", .Email = "alice@example.test", .Roles = New List(Of String) From {"r-edit", "r-full"}})
        Assert.Equal("User already exists", Fails(Of Exception)(Sub() db.AddUser(New UserData With {.Username = "alice"})))
        Dim permissions = db.GetUserPermissions("alice")
        ' The lookup key is lowercase while the stored menu is "Requests", so the returned
        ' dictionary must ignore case. Merging R from r-edit with F from r-full must yield F.
        Assert.Equal("F", permissions("requests"))
        Assert.Equal("N", permissions("AdminFiles"))

        db.UpdateUser("alice", New UserData With {.Email = "a2@example.test", .Disabled = True, .Roles = New List(Of String) From {"r-edit"}})
        Dim alice = db.GetUsers().Single(Function(u) u.Username = "alice")
        Assert.Equal("a2@example.test", alice.Email)
        Assert.True(alice.Disabled)
        Assert.Equal({"r-edit"}, alice.Roles)
        ' Alice still has r-edit, so an empty result shows that a disabled user gets no
        ' permissions at all.
        Assert.Empty(db.GetUserPermissions("alice"))

        db.UpdateRole("r-edit", New RoleData With {.Name = "Editors", .CanApproveRequest = True})
        Assert.True(db.GetRoles().Single(Function(r) r.Id = "r-edit").CanApproveRequest)
        Assert.Equal({"Requests"}, db.GetAvailableMenus())
        Assert.Equal("Role not found", Fails(Of Exception)(Sub() db.UpdateRole("nope", New RoleData With {.Name = "x"})))
        db.DeleteRole("r-edit")
        ' Deleting a role must remove its user links too, leaving alice with an empty role list.
        Assert.Empty(db.GetUsers().Single(Function(u) u.Username = "alice").Roles)
        Assert.Equal("Role not found", Fails(Of Exception)(Sub() db.DeleteRole("r-edit")))
        db.DeleteRole("r-full")
        Assert.Empty(db.GetAvailableMenus())
        db.DeleteUser("alice")
        Assert.Equal("User not found", Fails(Of Exception)(Sub() db.DeleteUser("alice")))
    End Sub

    ' D2 groups: private groups are seen by owner and members only; members are replaced on
    ' update, leave with a deleted user and go with a deleted group.
    <Fact>
    Public Sub D2_GroupsWithMembers()
        db.AddUser(New UserData With {.Username = "bob"})
        db.AddGroup(New GroupData With {.Id = "g-priv", .Name = "Private", .Owner = "owner1", .Visibility = "private",
                    .Members = New List(Of GroupMember) From {New GroupMember("bob", "W"), New GroupMember With {.Username = "carol"}}})
        db.AddGroup(New GroupData With {.Id = "g-pub", .Name = "Public", .Visibility = "public"})
        ' The private group is hidden from the plain group list even though it exists.
        Assert.Equal({"g-pub"}, db.GetGroups().Select(Function(g) g.Id))
        Assert.Equal({"g-pub"}, db.GetGroupsForUser("dave").Select(Function(g) g.Id))
        ' The owner is matched ignoring case: "OWNER1" sees both the public group and the private
        ' group owned by owner1.
        Assert.Equal(2, db.GetGroupsForUser("OWNER1").Count)
        Dim forBob = db.GetGroupsForUser("BOB").Single(Function(g) g.Id = "g-priv")
        Assert.Equal({"bob:W", "carol:R"}, forBob.Members.Select(Function(m) m.Username & ":" & m.Access).OrderBy(Function(s) s))
        Assert.Equal("A group with the name 'Public' already exists", Fails(Of ArgumentException)(Sub() db.AddGroup(New GroupData With {.Name = "Public"})))
        ' The duplicate check ignores case, and the message quotes the second spelling, "U1".
        Assert.Equal("Duplicate member: U1", Fails(Of ArgumentException)(
                     Sub() db.AddGroup(New GroupData With {.Name = "Dup", .Members = New List(Of GroupMember) From {New GroupMember("u1", "R"), New GroupMember("U1", "R")}})))

        ' Only bob has a user row, so only his membership is expected to vanish with the user.
        db.DeleteUser("bob")
        Assert.Empty(db.GetGroupsForUser("bob").Where(Function(g) g.Id = "g-priv"))
        ' Members are replaced wholesale: after this update dave sees two groups, and carol only
        ' sees the public one.
        db.UpdateGroup("g-priv", New GroupData With {.Name = "Private", .Owner = "owner1", .Visibility = "private", .Members = New List(Of GroupMember) From {New GroupMember("dave", "R")}})
        Assert.Equal(2, db.GetGroupsForUser("dave").Count)
        Assert.Single(db.GetGroupsForUser("carol"))
        Assert.Equal("A group with the name 'Public' already exists", Fails(Of ArgumentException)(Sub() db.UpdateGroup("g-priv", New GroupData With {.Name = "Public"})))

        db.DeleteGroup("g-priv")
        ' The group is re-added under the same id, and an empty member list proves the old members
        ' went with the deleted group.
        db.AddGroup(New GroupData With {.Id = "g-priv", .Name = "Again", .Visibility = "public"})
        Assert.Empty(db.GetGroups().Single(Function(g) g.Id = "g-priv").Members)
        Assert.Equal("Group with ID nope not found", Fails(Of Exception)(Sub() db.DeleteGroup("nope")))
    End Sub

    ' D2 connections: a new connection gets a GUID id; update and delete refuse unknown ids.
    <Fact>
    Public Sub D2_Connections()
        db.AddConnection(New ConnectionData With {.Name = "Source", .Provider = "mysql", .ConnectionString = "Server=127.0.0.1", .Description = "d"})
        Dim added = db.GetConnections().Single(Function(c) c.Name = "Source")
        ' 36 characters is the length of a GUID written with hyphens, for example 8-4-4-4-12 hex
        ' digits plus four hyphens.
        Assert.Equal(36, added.Id.Length)
        added.ConnectionString = "Server=localhost"
        db.UpdateConnection(added)
        Assert.Equal("Server=localhost", db.GetConnection(added.Id).ConnectionString)
        Assert.Equal("Connection not found", Fails(Of Exception)(Sub() db.UpdateConnection(New ConnectionData With {.Id = "nope"})))
        db.DeleteConnection(added.Id)
        ' An unknown id yields Nothing here, whereas update and delete throw for one.
        Assert.Null(db.GetConnection(added.Id))
        Assert.Equal("Connection not found", Fails(Of Exception)(Sub() db.DeleteConnection(added.Id)))
    End Sub

    ' D2 managed-file metadata: one record per type and name, overwritten by a second upsert.
    <Fact>
    Public Sub D2_FileMetadata()
        db.UpsertFileMetadata(New FileData With {.Type = "template", .Name = "a.html", .Owner = "alice", .UpdatedOn = "2024-01-01", .UpdatedBy = "alice"})
        db.UpsertFileMetadata(New FileData With {.Type = "template", .Name = "a.html", .Owner = "alice", .UpdatedOn = "2024-02-01", .UpdatedBy = "bob"})
        Dim stored = db.GetFileMetadata().Single()
        Assert.Equal("template a.html alice 2024-02-01 bob", String.Join(" ", stored.Type, stored.Name, stored.Owner, stored.UpdatedOn, stored.UpdatedBy))
        db.DeleteFileMetadata("template", "a.html")
        ' A second delete of a missing record is expected to pass silently.
        db.DeleteFileMetadata("template", "a.html")
        Assert.Empty(db.GetFileMetadata())
        ' Type is left unset, which is enough for the record to be refused.
        Assert.Equal("File metadata is invalid", Fails(Of ArgumentException)(Sub() db.UpsertFileMetadata(New FileData With {.Name = "x"})))
    End Sub

    ' D2 request definitions and change history: stored without their Sharing element; a changed
    ' update and a delete each write a history row (newest first), an insert or an unchanged save none.
    <Fact>
    Public Sub D2_RequestDefinitionsAndHistory()
        db.UpsertDataRequest(RequestXml("H1", "First"))
        Dim stored = XDocument.Parse(db.GetDataRequestsXml()).Root.Elements("Request").Single(Function(r) r.Element("Key").Value = "H1")
        Assert.Equal("First", stored.Element("Title").Value)
        Assert.Null(stored.Element("Sharing"))
        ' The insert itself must write no history row.
        Assert.Empty(db.GetRequestHistory("H1"))

        db.UpsertDataRequest(RequestXml("H1", "Second", "bob"))
        db.UpsertDataRequest(RequestXml("H1", "Second", "bob"))
        Dim update = db.GetRequestHistory("H1").Single()
        Assert.Equal("UPDATE bob", update.Action & " " & update.ChangedBy)
        Assert.Equal("First", CType(update.Before, JToken)("Title").ToString())
        Assert.Equal("Second", CType(update.After, JToken)("Title").ToString())

        db.DeleteDataRequest("H1", "admin")
        db.DeleteDataRequest("H1", "admin")
        Assert.DoesNotContain("<Key>H1</Key>", db.GetDataRequestsXml())
        Dim history = db.GetRequestHistory("H1")
        Assert.Equal({"DELETE admin", "UPDATE bob"}, history.Select(Function(h) h.Action & " " & h.ChangedBy))
        Assert.Equal("Second", CType(history(0).Before, JToken)("Title").ToString())
        Assert.Null(history(0).After)
    End Sub

    ' D2 sharing: replaced wholesale per request, kept through the worker's full save of all
    ' requests, removed with the request.
    <Fact>
    Public Sub D2_Sharing()
        db.UpsertDataRequest(RequestXml("S1", "Shared"))
        ' The group with a blank id is expected to be dropped, and bob, with no access given, to
        ' come back as "R".
        db.UpsertRequestSharing("S1", New SharingInfo With {
            .Groups = New List(Of SharedGroup) From {New SharedGroup With {.Id = "g1", .Name = "Team"}, New SharedGroup With {.Id = " "}},
            .Users = New List(Of SharedUser) From {New SharedUser With {.Username = "bob"}, New SharedUser With {.Username = "carol", .Access = "W"}}})
        ' A full save of every request must not clear the sharing rows stored separately.
        db.SaveDataRequestsXml(db.GetDataRequestsXml())
        ' "s1" is looked up in lowercase, so the sharing dictionary must ignore case.
        Dim sharing = db.GetRequestSharing()("s1")
        Assert.Equal({"g1:Team"}, sharing.Groups.Select(Function(g) g.Id & ":" & g.Name))
        Assert.Equal({"bob:R", "carol:W"}, sharing.Users.Select(Function(u) u.Username & ":" & u.Access).OrderBy(Function(s) s))

        db.UpsertRequestSharing("S1", New SharingInfo With {.Users = New List(Of SharedUser) From {New SharedUser With {.Username = "dave", .Access = "R"}}})
        sharing = db.GetRequestSharing()("S1")
        Assert.Empty(sharing.Groups)
        Assert.Equal("dave", sharing.Users.Single().Username)
        db.DeleteRequestSharing("S1")
        Assert.False(db.GetRequestSharing().ContainsKey("S1"))

        db.UpsertRequestSharing("S1", New SharingInfo With {.Users = New List(Of SharedUser) From {New SharedUser With {.Username = "dave"}}})
        ' No changedBy is passed; the DELETE row is expected to record alice, the UpdatedBy the
        ' request was saved with.
        db.DeleteDataRequest("S1")
        Assert.False(db.GetRequestSharing().ContainsKey("S1"))
        Assert.Equal("alice", db.GetRequestHistory("S1").Single().ChangedBy)
    End Sub

    ' D2 refusals raised by the store itself.
    <Fact>
    Public Sub D2_StoreRefusals()
        ' A schema name that doesn't exist makes the store report that its tables are missing.
        Dim noSchema As New PostgreSqlDataProvider(fixture.ConnectionString & ";Search Path=rm_no_such_schema")
        Assert.Equal("PostgreSQL schema is missing. Execute Database\PostgreSQL\CreateTables.sql before starting RequestManager.",
                     Fails(Of InvalidOperationException)(Sub() noSchema.GetUsers()))
        Assert.Equal("DataProvider PostgreSqlConnectionString is required when ProviderType=postgresql",
                     Fails(Of InvalidOperationException)(Sub() Call New PostgreSqlDataProvider(Nothing).GetRoles()))
        Assert.Equal("Request Key is required", Fails(Of ArgumentException)(Sub() db.UpsertDataRequest("<Request><Title>x</Title></Request>")))
        Assert.Equal("rawRequestXml must contain a Request node", Fails(Of ArgumentException)(Sub() db.UpsertDataRequest("<Other />")))
        ' A key of only whitespace counts as missing.
        Assert.Equal("requestKey is required", Fails(Of ArgumentException)(Sub() db.UpsertRequestSharing(" ", New SharingInfo())))
        Assert.Equal("Role data is invalid", Fails(Of ArgumentException)(Sub() db.AddRole(New RoleData())))
    End Sub
End Class
