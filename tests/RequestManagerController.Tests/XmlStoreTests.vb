Imports Newtonsoft.Json.Linq

' D1: the XML store, over a fresh temporary config folder per test.
Public Class XmlStoreTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own uniquely named empty
    ''' folder.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "rm-store-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly store As XmlDataProvider

    Public Sub New()
        Directory.CreateDirectory(folder)
        ' The folder must exist before the store is built over it.
        store = New XmlDataProvider(folder)
    End Sub

    ''' <summary>
    ''' Deletes the folder recursively after each test, together with every XML file the store
    ''' wrote.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub D1_UsersRolesAndGroupsAreSavedAndReadBack()
        ' The LogInfo permission has an empty access, which is read back as "N" below.
        store.AddRole(New RoleData With {.Id = "r1", .Name = "Readers", .CanShareRequest = True,
                                         .Permissions = New List(Of PermissionData) From {New PermissionData("Requests", "R"), New PermissionData("LogInfo", "")}})
        store.AddUser(New UserData("alice", New List(Of String) From {"r1"}) With {.Email = "alice@example.org"})
        ' A user added with Nothing for its roles is accepted.
        store.AddUser(New UserData("bob", Nothing))
        store.AddGroup(New GroupData With {.Id = "g1", .Name = "Team", .Owner = "bob", .Visibility = "private",
                                           .Members = New List(Of GroupMember) From {New GroupMember("alice", "W")}})

        Dim role = Assert.Single(store.GetRoles())
        Assert.Equal({"Readers", "True", "Requests:R", "LogInfo:N"},
                     {role.Name, role.CanShareRequest.ToString()}.Concat(role.Permissions.Select(Function(p) p.Menu & ":" & p.Access)))
        Dim alice = store.GetUsers().Single(Function(u) u.Username = "alice")
        Assert.Equal(("alice@example.org", "r1"), (alice.Email, alice.Roles.Single()))
        ' The permission map is looked up with "requests", so menu keys match whatever their case.
        Assert.Equal("R", store.GetUserPermissions("alice")("requests"))
        ' A private group shows to its owner and members only.
        Assert.Empty(store.GetGroups())
        ' Membership is matched whatever the case of the username ("ALICE").
        Assert.Equal("alice:W", store.GetGroupsForUser("ALICE").Single().Members.Select(Function(m) m.Username & ":" & m.Access).Single())
        ' Bob sees the private group as its owner, even though he is not in its member list.
        Assert.Single(store.GetGroupsForUser("bob"))
        Assert.Empty(store.GetGroupsForUser("carol"))

        ' The update replaces the name and the whole permission list, so only Requests:W remains.
        store.UpdateRole("r1", New RoleData With {.Name = "Writers", .Permissions = New List(Of PermissionData) From {New PermissionData("Requests", "W")}})
        store.UpdateUser("alice", New UserData With {.Disabled = True, .Roles = New List(Of String) From {"r1"}})
        ' Turning the group public makes GetGroups list it with no user given.
        store.UpdateGroup("g1", New GroupData With {.Name = "Team", .Visibility = "public", .Members = New List(Of GroupMember) From {New GroupMember("alice", "R"), New GroupMember("bob", "W")}})
        Assert.Equal("Writers:W", store.GetRoles().Select(Function(r) r.Name & ":" & r.Permissions.Single().Access).Single())
        Dim disabled = store.GetUsers().Single(Function(u) u.Username = "alice")
        Assert.Equal((True, "r1"), (disabled.Disabled, disabled.Roles.Single()))
        Assert.Empty(store.GetUserPermissions("alice"))
        Assert.Equal(2, store.GetGroups().Single().Members.Count)

        ' Deleting a user also takes it out of every group.
        store.DeleteUser("alice")
        Assert.Equal("bob", store.GetGroups().Single().Members.Single().Username)
        store.DeleteGroup("g1")
        store.DeleteRole("r1")
        Assert.Empty(store.GetGroups())
        Assert.Empty(store.GetRoles())
        ' Deleting role r1 leaves the remaining user bob in place.
        Assert.Equal("bob", store.GetUsers().Single().Username)
    End Sub

    <Fact>
    Public Sub D1_ConnectionsAndFileMetadataAreSavedAndReadBack()
        store.AddConnection(New ConnectionData With {.Id = "c1", .Name = "Sales", .Provider = "mysql", .ConnectionString = "Server=127.0.0.1", .Description = "d"})
        ' Connection ids match whatever their case ("C1" finds c1).
        Assert.Equal("mysql|Server=127.0.0.1", store.GetConnection("C1").Provider & "|" & store.GetConnection("c1").ConnectionString)
        store.UpdateConnection(New ConnectionData With {.Id = "c1", .Name = "Sales2", .Provider = "postgresql"})
        Dim connection = store.GetConnections().Single()
        Assert.Equal(("Sales2", "postgresql", ""), (connection.Name, connection.Provider, connection.ConnectionString))
        store.DeleteConnection("c1")
        Assert.Empty(store.GetConnections())
        ' An unknown id gives Nothing and not an exception.
        Assert.Null(store.GetConnection("c1"))

        ' Type and name together identify a file: the same pair is updated, another type is a new record.
        store.UpsertFileMetadata(New FileData With {.Type = "lookup", .Name = "codes.csv", .Owner = "alice", .UpdatedBy = "alice"})
        store.UpsertFileMetadata(New FileData With {.Type = "lookup", .Name = "codes.csv", .Owner = "alice", .UpdatedBy = "bob", .UpdatedOn = "2026-01-01"})
        store.UpsertFileMetadata(New FileData With {.Type = "xslt", .Name = "codes.csv", .Owner = "carol"})
        Dim files = store.GetFileMetadata()
        ' The second upsert replaced UpdatedBy and UpdatedOn for the lookup pair. Records keep
        ' their insertion order.
        Assert.Equal({"lookup:codes.csv:bob:2026-01-01", "xslt:codes.csv::"}, files.Select(Function(f) $"{f.Type}:{f.Name}:{f.UpdatedBy}:{f.UpdatedOn}"))
        store.DeleteFileMetadata("lookup", "codes.csv")
        ' Deleting a pair that does not exist raises no error.
        store.DeleteFileMetadata("lookup", "unknown.csv")
        Assert.Equal("carol", store.GetFileMetadata().Single().Owner)

        ' A name with an apostrophe is found again like any other.
        store.UpsertFileMetadata(New FileData With {.Type = "lookup", .Name = "o'neil.csv", .Owner = "alice"})
        ' The second upsert must find the apostrophe name again and update it, not add a copy.
        store.UpsertFileMetadata(New FileData With {.Type = "lookup", .Name = "o'neil.csv", .Owner = "alice", .UpdatedBy = "bob"})
        Assert.Equal("bob", store.GetFileMetadata().Single(Function(f) f.Type = "lookup").UpdatedBy)
        store.DeleteFileMetadata("lookup", "o'neil.csv")
        Assert.Equal("carol", store.GetFileMetadata().Single().Owner)
    End Sub

    <Fact>
    Public Sub D1_RequestsHistoryAndSharingAreSavedAndReadBack()
        ' A bare Request element and one wrapped in Requests are both accepted.
        store.UpsertDataRequest("<Request><Key>Q1</Key><Title>First</Title><UpdatedBy>alice</UpdatedBy></Request>")
        store.UpsertDataRequest("<Requests><Request><Key>Q2</Key><Title>Second</Title></Request></Requests>")
        store.UpsertDataRequest("<Request><Key>Q1</Key><Title>Renamed</Title><UpdatedBy>bob</UpdatedBy></Request>")
        Dim titles = XDocument.Parse(store.GetDataRequestsXml()).Root.Elements("Request").Select(Function(r) r.Element("Title").Value)
        ' The second Q1 upsert replaces the first in place, so Renamed stays ahead of Second.
        Assert.Equal({"Renamed", "Second"}, titles)
        ' Only a changed existing request leaves an entry, with the before and after snapshots as JSON.
        Dim update = Assert.Single(store.GetRequestHistory("q1"))
        Assert.Equal(("UPDATE", "bob", "First", "Renamed"),
                     (update.Action, update.ChangedBy, CType(update.Before, JObject)("Title").ToString(), CType(update.After, JObject)("Title").ToString()))
        Assert.Empty(store.GetRequestHistory("Q2"))

        Dim sharing As New SharingInfo()
        sharing.Groups.Add(New SharedGroup With {.Id = "g1", .Name = "Team"})
        sharing.Users.Add(New SharedUser With {.Username = "carol"})
        store.UpsertRequestSharing("Q1", sharing)
        store.UpsertRequestSharing("Q2", New SharingInfo())
        ' Sharing keys match whatever their case. A user added with no access reads back as "R".
        Dim shared1 = store.GetRequestSharing()("q1")
        Assert.Equal(("g1", "Team", "carol", "R"), (shared1.Groups.Single().Id, shared1.Groups.Single().Name, shared1.Users.Single().Username, shared1.Users.Single().Access))
        store.DeleteRequestSharing("Q2")
        ' The stored key keeps the case it was saved with, "Q1".
        Assert.Equal({"Q1"}, store.GetRequestSharing().Keys)

        ' Deleting a request drops its sharing and records who deleted it.
        store.DeleteDataRequest("Q1", "dave")
        Assert.DoesNotContain("Q1", store.GetDataRequestsXml())
        Assert.Empty(store.GetRequestSharing())
        ' The DELETE entry names the deleting user, and its Before snapshot holds the last title.
        Dim deletion = store.GetRequestHistory("Q1").First(Function(entry) entry.Action = "DELETE")
        Assert.Equal("dave", deletion.ChangedBy)
        Assert.Equal("Renamed", CType(deletion.Before, JObject)("Title").ToString())
        ' Saving Nothing leaves a document with an empty root and not a missing file.
        store.SaveDataRequestsXml(Nothing)
        Assert.Empty(XDocument.Parse(store.GetDataRequestsXml()).Root.Elements())
    End Sub

    <Fact>
    Public Sub D1_ParallelEditsOfOneFileAreAllKept()
        Dim target = Path.Combine(folder, "Items.xml")
        File.WriteAllText(target, "<Items />")
        ' The 300 ms pause inside the edit keeps both edits open at once. Both elements survive
        ' only if ModifyXmlDocument runs edits of one file one after another.
        Dim addItem = Sub(name As String) XmlFileHelper.ModifyXmlDocument(target, Sub(doc)
                                                                                      Thread.Sleep(300)
                                                                                      doc.DocumentElement.AppendChild(doc.CreateElement(name))
                                                                                  End Sub)
        Task.WaitAll(Task.Run(Sub() addItem("a")), Task.Run(Sub() addItem("b")))
        ' Sorted because the two tasks may finish in either order.
        Assert.Equal({"a", "b"}, XDocument.Load(target).Root.Elements().Select(Function(e) e.Name.LocalName).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub D1_StoreRefusesDuplicatesAndUnknownIds()
        ' Reads of users and roles need their files; groups, connections and files read as empty.
        Assert.Throws(Of FileNotFoundException)(Function() store.GetUsers())
        ' At this point no user or role has been added, so the files these reads need do not exist
        ' yet.
        Assert.Throws(Of FileNotFoundException)(Function() store.GetRoles())
        store.AddRole(New RoleData With {.Id = "r1", .Name = "Readers"})
        store.AddUser(New UserData("alice", Nothing))
        store.AddGroup(New GroupData With {.Id = "g1", .Name = "Team", .Visibility = "public"})
        store.AddGroup(New GroupData With {.Id = "g2", .Name = "Board", .Owner = "alice", .Visibility = "private"})
        store.AddRole(New RoleData With {.Id = "r2", .Name = "R&D"})
        store.AddUser(New UserData("o'brien", Nothing))
        store.AddConnection(New ConnectionData With {.Id = "c1", .Name = "Sales"})

        ' The role has no Id, so the duplicate is caught by name.
        Assert.Equal("Role already exists", Assert.ThrowsAny(Of Exception)(Sub() store.AddRole(New RoleData With {.Name = "Readers"})).Message)
        Assert.Equal("User already exists", Assert.ThrowsAny(Of Exception)(Sub() store.AddUser(New UserData("alice", Nothing))).Message)
        ' Group names clash whatever their case ("team" against Team).
        Assert.Throws(Of ArgumentException)(Sub() store.AddGroup(New GroupData With {.Name = "team"}))
        ' Private groups count too, and names with XML special characters are found.
        Assert.Throws(Of ArgumentException)(Sub() store.AddGroup(New GroupData With {.Name = "board"}))
        ' Renaming g1 to the name of private g2 is refused.
        Assert.Throws(Of ArgumentException)(Sub() store.UpdateGroup("g1", New GroupData With {.Name = "Board"}))
        Assert.Equal("Role already exists", Assert.ThrowsAny(Of Exception)(Sub() store.AddRole(New RoleData With {.Name = "R&D"})).Message)
        Assert.Equal("User already exists", Assert.ThrowsAny(Of Exception)(Sub() store.AddUser(New UserData("o'brien", Nothing))).Message)
        ' bob and BOB count as the same member.
        Assert.Throws(Of ArgumentException)(Sub() store.AddGroup(New GroupData With {.Name = "Other", .Members = New List(Of GroupMember) From {New GroupMember("bob", "R"), New GroupMember("BOB", "W")}}))
        ' An empty role, an upsert with no Type and a request with no Key are all refused as
        ' arguments.
        Assert.Throws(Of ArgumentException)(Sub() store.AddRole(New RoleData()))
        Assert.Throws(Of ArgumentException)(Sub() store.UpsertFileMetadata(New FileData With {.Name = "a.csv"}))
        Assert.Throws(Of ArgumentException)(Sub() store.UpsertDataRequest("<Request><Title>No key</Title></Request>"))

        Assert.Equal("Role not found", Assert.ThrowsAny(Of Exception)(Sub() store.UpdateRole("r9", New RoleData With {.Name = "x"})).Message)
        Assert.Equal("Role not found", Assert.ThrowsAny(Of Exception)(Sub() store.DeleteRole("r9")).Message)
        ' An unknown user on update raises InvalidOperationException, while delete gives the "User
        ' not found" message.
        Assert.Throws(Of InvalidOperationException)(Sub() store.UpdateUser("zed", New UserData()))
        Assert.Equal("User not found", Assert.ThrowsAny(Of Exception)(Sub() store.DeleteUser("zed")).Message)
        Assert.Contains("not found", Assert.ThrowsAny(Of Exception)(Sub() store.UpdateGroup("g9", New GroupData With {.Name = "x"})).Message)
        Assert.Contains("not found", Assert.ThrowsAny(Of Exception)(Sub() store.DeleteGroup("g9")).Message)
        Assert.Equal("Connection not found", Assert.ThrowsAny(Of Exception)(Sub() store.UpdateConnection(New ConnectionData With {.Id = "c9"})).Message)
        Assert.Equal("Connection not found", Assert.ThrowsAny(Of Exception)(Sub() store.DeleteConnection("c9")).Message)
    End Sub
End Class
