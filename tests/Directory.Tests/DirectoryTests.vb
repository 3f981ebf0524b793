<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Job S3's directory part from the service on loopback: search the user directory and add a user found
''' there, for each ActiveDirectory/UserDirectorySource. LocalMachine answers from this machine's
''' /etc/passwd (stubs/AccountManagement), ActiveDirectory from slapd (.ci/hosts/slapd.sh).
''' </summary>
Public Class DirectoryTests
    Private Const LdapPath As String = "LDAP://127.0.0.1:389/ou=Users,dc=requestmanager,dc=test"
    Private Const Refused As String = "The selected Windows directory user no longer exists or is disabled"

    Private Shared Function StartHost(source As String) As ServiceTestHost
        Dim host As New ServiceTestHost(9401)
        host.SetSetting("ActiveDirectory", "UserDirectorySource", source)
        host.SetSetting("ActiveDirectory", "ActiveDirectoryLdapPath", LdapPath)
        host.Start()
        Return host
    End Function

    Private Shared Async Function AddUser(http As HttpClient, username As String) As Task(Of HttpResponseMessage)
        Return Await http.PostAsync("administration/user", New StringContent(New JObject From {{"Username", username}, {"Email", "ignored@example.test"}}.ToString()))
    End Function

    Private Shared Function OpenDirectoryConnections() As Integer
        ' Established connections to slapd's port 389 (0185 in hex), counted on the client side.
        Return File.ReadAllLines("/proc/net/tcp").Select(Function(line) line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)).Count(Function(f) f(2).EndsWith(":0185") AndAlso f(3) = "01")
    End Function

    <Fact>
    Public Async Function LocalMachine_SearchesLocalAccountsAndAddsOne() As Task
        Using host = StartHost("LocalMachine"), http = host.Client()
            Dim found = JArray.Parse(Await http.GetStringAsync("administration/adusers?q=roo"))
            Dim root = found.Single(Function(u) u("SamAccountName").ToString() = "root")
            Assert.Equal(Environment.MachineName & "\root", root("Username").ToString())
            Assert.Equal("LocalMachine", root("Source").ToString())
            ' Accounts whose shell refuses logins are disabled and left out.
            Assert.Empty(JArray.Parse(Await http.GetStringAsync("administration/directory/users?q=daemon")))

            Assert.True((Await AddUser(http, "root")).IsSuccessStatusCode)
            Dim stored = JArray.Parse(Await http.GetStringAsync("administration/users")).Single(Function(u) u("Username").ToString().EndsWith("\root"))
            Assert.Equal(Environment.MachineName & "\root", stored("Username").ToString())
            ' A local account has no address of its own: a mail reaches it through the address set on its user record.
            stored("Email") = "root@machine.test"
            Assert.True((Await http.PutAsync("administration/user", New StringContent(stored.ToString()))).IsSuccessStatusCode)
            Assert.Equal({"root@machine.test"}, EmailResolver.ResolveRecipientEmailAddresses({"root"}))
        End Using
    End Function

    <Fact>
    Public Async Function ActiveDirectory_SearchesSlapdAndAddsOne() As Task
        Using host = StartHost("ActiveDirectory"), http = host.Client()
            ' A mail's addresses from the directory: bob's mail, dave's principal name (he has no mail).
            ' Asked first, as in a service that has not searched yet (this test runs first in the class).
            Dim connections = OpenDirectoryConnections()
            Assert.Equal({"bob@requestmanager.test", "dave@requestmanager.test"}, EmailResolver.ResolveRecipientEmailAddresses({"bob", "dave"}).OrderBy(Function(m) m))
            ' The lookups leave no directory connection open.
            Assert.Equal(connections, OpenDirectoryConnections())

            ' sAMAccountName and userPrincipalName match by prefix, displayName anywhere; carol is disabled.
            Dim found = JArray.Parse(Await http.GetStringAsync("administration/directory/users?q=ar"))
            Assert.Equal({"RM\alice"}, found.Select(Function(u) u("Username").ToString()))
            Assert.Equal("alice@requestmanager.test", found(0)("Email").ToString())
            Assert.Equal({"bob"}, JArray.Parse(Await http.GetStringAsync("administration/adusers?q=Bo")).Select(Function(u) u("SamAccountName").ToString()))

            Assert.True((Await AddUser(http, "alice")).IsSuccessStatusCode)
            Dim stored = JArray.Parse(Await http.GetStringAsync("administration/users")).Single(Function(u) u("Username").ToString() = "RM\alice")
            Assert.Equal("alice@requestmanager.test", stored("Email").ToString())
        End Using
    End Function

    <Theory>
    <InlineData("LocalMachine", "nosuchuser")>
    <InlineData("ActiveDirectory", "nosuchuser")>
    <InlineData("ActiveDirectory", "carol")>
    Public Async Function AddUser_RefusesNameNotFoundOrDisabledInDirectory(source As String, username As String) As Task
        Using host = StartHost(source), http = host.Client()
            Dim response = Await AddUser(http, username)
            Assert.Equal(400, CInt(response.StatusCode))
            Assert.Equal(Refused, JObject.Parse(Await response.Content.ReadAsStringAsync())("error").ToString())
            Assert.DoesNotContain(JArray.Parse(Await http.GetStringAsync("administration/users")), Function(u) u("Username").ToString().EndsWith(username))
        End Using
    End Function

    <Fact>
    Public Async Function Search_RefusesEmptyTermAndGivesNothingForOneCharacterInActiveDirectory() As Task
        Using host = StartHost("ActiveDirectory"), http = host.Client()
            Dim response = Await http.GetAsync("administration/adusers?q=")
            Assert.Equal(400, CInt(response.StatusCode))
            Assert.Equal("A search term is required", JObject.Parse(Await response.Content.ReadAsStringAsync())("error").ToString())
            Assert.Empty(JArray.Parse(Await http.GetStringAsync("administration/adusers?q=a")))
        End Using
    End Function
End Class
