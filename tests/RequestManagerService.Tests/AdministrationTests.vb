' S2-S8: the administration routes.
Public Class AdministrationTests
    <Fact>
    Public Async Function S2_AccessVersionPermissionsMenusPreferencesAndPolicies() As Task
        ' The forbidden words are set with spaces and an empty entry, to check how the setting is
        ' parsed.
        Using host = StartHost(Sub(h) h.SetSetting("Security", "ForbiddenSqlWords", " drop, ,truncate ")), http = host.Client()
            ' The default client is authorized. No licence is configured, so the host runs in
            ' demo.
            Assert.Equal("{""authorized"":true,""licenseConfigured"":false}", (Await Send(http, "GET", "administration/access/status")).Body)
            Using anonymous = host.Client(Nothing)
                Assert.Equal("{""authorized"":false,""licenseConfigured"":false}", (Await Send(anonymous, "GET", "administration/access/status")).Body)
            End Using
            Assert.Equal("DEMO", CStr(JObject.Parse((Await Send(http, "GET", "administration/version/status")).Body)("versionType")))

            ' Demo mode: every menu but connections, settings and impersonation.
            Dim permissions = JObject.Parse((Await Send(http, "GET", "administration/user/permissions?user=admin")).Body)
            ' In demo mode, admin gets F on Requests and AdminUsers, N on connections and
            ' settings, and may self-approve.
            Assert.Equal({"F", "F", "N", "N", "true"}, {"Requests", "AdminUsers", "AdminConnections", "AdminSettings", "CanSelfApproveRequest"}.Select(Function(menu) CStr(permissions(menu))))
            ' The menus route lists Impersonation among its menu names.
            Assert.Contains("Impersonation", JArray.Parse((Await Send(http, "GET", "administration/menus")).Body).Values(Of String)())
            Assert.Equal("yyyy-MM-dd HH:mm:ss", CStr(JObject.Parse((Await Send(http, "GET", "administration/preferences")).Body)("dateTimeFormat")))
            ' The policy trims and uppercases each word and drops the blank entry.
            Assert.Equal({"DROP", "TRUNCATE"}, JObject.Parse((Await Send(http, "GET", "administration/security/policies")).Body)("forbiddenSqlWords").Values(Of String)())
        End Using
    End Function

    <Fact>
    Public Async Function S3_UsersAndRolesListUpdateAndDelete() As Task
        ' Users.xml is seeded with admin holding the administrator role and bob with no roles.
        Using host = StartHost(Sub(h) h.WriteConfigFile("Users.xml", "<Users><User username=""admin""><Roles><Role id=""administrator"" /></Roles></User><User username=""bob"" email=""bob@example.org""><Roles /></User></Users>")),
              http = host.Client()
            Assert.Equal(200, (Await Send(http, "POST", "administration/role", "{""Id"":""readers"",""Name"":""Readers"",""Permissions"":[{""Menu"":""Requests"",""Access"":""R""}]}")).Status)
            ' PUT finds the role by Id and replaces its name and flags.
            Assert.Equal(200, (Await Send(http, "PUT", "administration/role", "{""Id"":""readers"",""Name"":""Request readers"",""CanApproveRequest"":true,""Permissions"":[{""Menu"":""Requests"",""Access"":""R""}]}")).Status)
            Dim role = JArray.Parse((Await Send(http, "GET", "administration/roles")).Body).Single(Function(r) CStr(r("Id")) = "readers")
            Assert.Equal({"Request readers", "True"}, {CStr(role("Name")), CStr(role("CanApproveRequest"))})

            ' PUT sets bob's comments and gives him the new role.
            Assert.Equal(200, (Await Send(http, "PUT", "administration/user", "{""Username"":""bob"",""Email"":""bob@example.org"",""Comments"":""reader"",""Roles"":[""readers""]}")).Status)
            Dim bob = JArray.Parse((Await Send(http, "GET", "administration/users")).Body).Single(Function(u) CStr(u("Username")) = "bob")
            Assert.Equal({"reader", "readers"}, {CStr(bob("Comments")), CStr(bob("Roles")(0))})

            ' A new user must exist in the directory.
            Dim unknown = Await Send(http, "POST", "administration/user", "{""Username"":""no-such-user-4711""}")
            ' Adding a user the directory does not know fails with 400 and the "no longer exists"
            ' text.
            Assert.Equal(400, unknown.Status)
            Assert.Contains("no longer exists", unknown.Body)

            Assert.Equal(200, (Await Send(http, "DELETE", "administration/user/bob")).Status)
            Assert.Equal(200, (Await Send(http, "DELETE", "administration/role/readers")).Status)
            ' After the deletes, only the seeded admin and administrator remain.
            Assert.Equal({"admin"}, JArray.Parse((Await Send(http, "GET", "administration/users")).Body).Select(Function(u) CStr(u("Username"))))
            Assert.Equal({"administrator"}, JArray.Parse((Await Send(http, "GET", "administration/roles")).Body).Select(Function(r) CStr(r("Id"))))
        End Using
    End Function

    <Fact>
    Public Async Function S4_GroupsAddUpdateListAndDelete() As Task
        Using host = StartHost(), http = host.Client()
            Assert.Equal(200, (Await Send(http, "POST", "administration/group", "{""Id"":""g1"",""Name"":""Team"",""Owner"":""admin"",""Visibility"":""public"",""Members"":[{""Username"":""admin"",""Access"":""F""}]}")).Status)
            ' "team" clashes with the existing group Team whatever the case, so the add is
            ' refused.
            Assert.Equal(400, (Await Send(http, "POST", "administration/group", "{""Name"":""team""}")).Status)
            Assert.Equal(200, (Await Send(http, "PUT", "administration/group", "{""Id"":""g1"",""Name"":""Team A"",""Owner"":""admin"",""Members"":[{""Username"":""admin"",""Access"":""R""}]}")).Status)
            Dim group = JArray.Parse((Await Send(http, "GET", "administration/groups")).Body).Single()
            ' The PUT replaced the name and the member's access.
            Assert.Equal({"Team A", "R"}, {CStr(group("Name")), CStr(group("Members")(0)("Access"))})
            Assert.Equal(200, (Await Send(http, "DELETE", "administration/group/g1")).Status)
            Assert.Equal("[]", (Await Send(http, "GET", "administration/groups")).Body)
        End Using
    End Function

    <Fact>
    Public Async Function S5_CatalogListsAndDemoModeRefusesConnectionChanges() As Task
        Using host = StartHost(), http = host.Client()
            ' Send's result compares as a (status, body) pair, so status and body are checked
            ' together.
            Assert.Equal((200, "[]"), Await Send(http, "GET", "administration/connections/catalog"))
            Dim add = Await Send(http, "POST", "administration/connections", "{""Name"":""db"",""Provider"":""MySql"",""ConnectionString"":""Server=127.0.0.1""}")
            Assert.Equal((403, "{""error"":""Demo mode does not allow connection changes.""}"), add)
            ' In demo mode, even listing connections is refused with 403.
            Assert.Equal(403, (Await Send(http, "DELETE", "administration/connections/x")).Status)
            Assert.Equal(403, (Await Send(http, "GET", "administration/connections")).Status)
        End Using
    End Function

    <Fact>
    Public Async Function S5_ConnectionTestReportsTheFailure() As Task
        Using host = StartHost(), http = host.Client()
            ' Port 1 makes the connection fail, and Connect Timeout=5 bounds the wait. The failure
            ' is a 400 with success false and a non-empty error.
            Dim failed = Await Send(http, "POST", "connections/test", "{""Provider"":""MySql"",""ConnectionString"":""Server=127.0.0.1;Port=1;Database=none;Uid=none;Pwd=none;Connect Timeout=5""}")
            Assert.Equal(400, failed.Status)
            Dim result = JObject.Parse(failed.Body)
            Assert.False(CBool(result("success")))
            Assert.False(String.IsNullOrWhiteSpace(CStr(result("error"))))
            ' The log names the provider, not the connection string and its password.
            Assert.DoesNotContain("Pwd=none", (Await Send(http, "GET", "logfile/get/all")).Body)
            ' A request with no connection string is also refused with 400.
            Assert.Equal(400, (Await Send(http, "POST", "connections/test", "{""Provider"":""MySql""}")).Status)
        End Using
    End Function

    <Fact>
    Public Async Function S6_ManagedFilesUploadListDownloadDeleteAndConflicts() As Task
        Using host = StartHost(), http = host.Client()
            Dim content = Convert.ToBase64String(Encoding.UTF8.GetBytes("<p>{{content}}</p>"))
            Dim upload = "{""Name"":""t.html"",""Type"":""html-template"",""ContentBase64"":""" & content & """}"
            ' The stored file's key joins its type and name as "type:name".
            Assert.Equal("html-template:t.html", CStr(JObject.Parse((Await Send(http, "POST", "administration/files", upload)).Body)("Key")))
            Assert.Equal({"t.html"}, JArray.Parse((Await Send(http, "GET", "administration/files?type=html-template")).Body).Select(Function(f) CStr(f("Name"))))
            ' The download returns the same base64 content as a JSON string.
            Assert.Equal((200, """" & content & """"), Await Send(http, "GET", "administration/files/html-template:t.html"))

            ' Any event handler attribute is active content.
            Dim active = Convert.ToBase64String(Encoding.UTF8.GetBytes("<img src=""x.png"" onclick =""go()"">"))
            ' The space before "=" in onclick still counts as an event handler attribute.
            Assert.Equal(400, (Await Send(http, "POST", "administration/files", upload.Replace(content, active).Replace("t.html", "a.html"))).Status)

            ' A user of another domain with the same short name is not the owner.
            Using ann = host.Client("CORP\ann"), otherAnn = host.Client("OTHER\ann")
                Assert.Equal(200, (Await Send(ann, "POST", "administration/files", upload.Replace("t.html", "ann.html"))).Status)
                Assert.Equal("[]", (Await Send(otherAnn, "GET", "administration/files")).Body)
                Assert.Equal(403, (Await Send(otherAnn, "DELETE", "administration/files/html-template:ann.html")).Status)
                Assert.Equal(200, (Await Send(ann, "DELETE", "administration/files/html-template:ann.html")).Status)
            End Using

            ' A file used by a request can be neither replaced nor deleted.
            Dim definition = JObject.Parse(RequestJson("USES_FILE"))
            definition("Output")("HtmlTemplateFile") = "html-template:t.html"
            Assert.Equal(200, (Await Send(http, "POST", "requests/create", definition.ToString())).Status)
            ' While a request uses the file, a new upload of the same key gets 409 with this body.
            Assert.Equal((409, "{""error"":""files.already_exists"",""count"":1}"), Await Send(http, "POST", "administration/files", upload))
            Assert.Equal(409, (Await Send(http, "DELETE", "administration/files/html-template:t.html")).Status)

            ' Deleting the request frees the file. After its deletion, a second delete finds
            ' nothing and gets 404.
            Assert.Equal(200, (Await Send(http, "DELETE", "requests/delete/USES_FILE")).Status)
            Assert.Equal(200, (Await Send(http, "DELETE", "administration/files/html-template:t.html")).Status)
            Assert.Equal("[]", (Await Send(http, "GET", "administration/files")).Body)
            Assert.Equal(404, (Await Send(http, "DELETE", "administration/files/html-template:t.html")).Status)
        End Using
    End Function

    <Fact>
    Public Async Function S7_SettingsAreClosedInDemoModeAndNeedAUser() As Task
        Using host = StartHost(), http = host.Client(), anonymous = host.Client(Nothing)
            ' Reading or changing settings in demo mode is refused with 403.
            Assert.Equal(403, (Await Send(http, "GET", "administration/settings")).Status)
            Assert.Equal(403, (Await Send(http, "PUT", "administration/setting/Email/Enabled", "{""Value"":""true""}")).Status)
            ' An anonymous caller gets 401 before any demo check.
            Assert.Equal(401, (Await Send(anonymous, "GET", "administration/setting/Email/Enabled")).Status)
            ' The setting still reads "false" after the refused PUT.
            Assert.Equal("false", AdministrationManagerValue("Email", "Enabled"))
        End Using
    End Function

    <Fact>
    Public Async Function S8_InvalidLicenceIsRefusedWithItsReasonAndNothingIsInstalled() As Task
        Using host = StartHost(), http = host.Client()
            Dim forged = Convert.ToBase64String(Encoding.UTF8.GetBytes("{""licenseId"":""L-1"",""signature"":""AAAA""}"))
            ' The content is not a validly signed licence, so it is refused with LICENSE_INVALID
            ' and a message.
            Dim refused = Await Send(http, "POST", "administration/license", "{""FileName"":""RequestManager.license"",""ContentBase64"":""" & forged & """}")
            Assert.Equal(400, refused.Status)
            Dim body = JObject.Parse(refused.Body)
            Assert.Equal("LICENSE_INVALID", CStr(body("error")))
            Assert.False(String.IsNullOrWhiteSpace(CStr(body("message"))))
            ' The a.txt file name is refused with a different error code, LICENSE_FILE_INVALID.
            Assert.Equal("LICENSE_FILE_INVALID", CStr(JObject.Parse((Await Send(http, "POST", "administration/license", "{""FileName"":""a.txt"",""ContentBase64"":""" & forged & """}")).Body)("error")))
            ' Neither upload installed anything, so the licence state is still demo.
            Assert.Equal("demo", CStr(JObject.Parse((Await Send(http, "GET", "administration/version/status")).Body)("licenseState")))
        End Using
    End Function

    ''' <summary>
    ''' Reads the setting through the controller layer directly, since the HTTP settings routes are
    ''' closed in demo mode.
    ''' </summary>
    Private Shared Function AdministrationManagerValue(section As String, key As String) As String
        Return RequestManager.Controller.AdministrationManager.GetSettingValue(section, key)
    End Function
End Class
