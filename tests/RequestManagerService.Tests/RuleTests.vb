Imports System.Security.Cryptography
Imports Microsoft.Owin
Imports RequestManager.Controller
Imports RequestManager.Service

' Rules across the routes: unknown routes, the caller's identity, payload checks, who may see a
' request, and the portal signature.
Public Class RuleTests
    <Fact>
    Public Async Function UnknownRoutesAre404AndAdministrationNeedsAUser() As Task
        ' Client(Nothing) sends no X-Current-User header.
        Using host = StartHost(), http = host.Client(), anonymous = host.Client(Nothing)
            Assert.Equal((404, "Not found"), Await Send(http, "GET", "no/such/route"))
            ' The route exists for other methods only, so PUT is treated as unknown.
            Assert.Equal(404, (Await Send(http, "PUT", "requests/test", "{}")).Status)
            For Each path In {"administration/users", "administration/groups", "administration/connections/catalog", "administration/menus"}
                ' Each administration route refuses a call with no user with the same JSON error.
                Assert.Equal((401, "{""error"":""Current user is required""}"), Await Send(anonymous, "GET", path))
            Next
            Assert.Equal(401, (Await Send(anonymous, "GET", "results")).Status)
        End Using
    End Function

    <Fact>
    Public Async Function KeyMismatchAndDuplicateSharesAreRefused() As Task
        Using host = StartHost(), http = host.Client()
            Await Send(http, "POST", "requests/create", RequestJson("KEY1"))
            Dim mismatch = Await Send(http, "POST", "requests/update/KEY1", RequestJson("KEY2"))
            Assert.Equal(400, mismatch.Status)
            Assert.Equal("Key mismatch between URL and payload", CStr(JObject.Parse(mismatch.Body)("error")))
            ' The share route checks the key in the same way as update.
            Assert.Equal(400, (Await Send(http, "PUT", "requests/share/KEY1", "{""Key"":""KEY2"",""Sharing"":{""Groups"":[],""Users"":[]}}")).Status)

            Dim duplicated = JObject.Parse(RequestJson("KEY3"))
            duplicated("Sharing") = JObject.Parse("{""Groups"":[],""Users"":[{""Username"":""admin"",""Access"":""R""},{""Username"":""ADMIN"",""Access"":""F""}]}")
            ' Usernames are compared ignoring case; the error names the later entry as it was
            ' written.
            Assert.Equal((400, "{""error"":""Duplicate user in sharing: ADMIN""}"), Await Send(http, "POST", "requests/create", duplicated.ToString()))
            Assert.Equal(400, (Await Send(http, "PUT", "requests/share/KEY1", "{""Key"":""KEY1"",""Sharing"":{""Groups"":[],""Users"":[{""Username"":""admin"",""Access"":""R""},{""Username"":""admin"",""Access"":""R""}]}}")).Status)
            ' Only KEY1 exists, so the refused create saved nothing.
            Assert.Equal(1, JArray.Parse((Await Send(http, "GET", "requests")).Body).Count)
        End Using
    End Function

    <Fact>
    Public Sub RequestIsSeenByItsOwnerAndThoseItIsSharedWith()
        Dim evaluator As New RequestAccessEvaluator()
        Dim details As New RequestDetails With {.Owner = "CORP\alice", .UpdatedBy = "bob"}
        details.Sharing.Users = New List(Of SharedUser) From {New SharedUser With {.Username = "carol@example.org", .Access = "R"}}
        details.Sharing.Groups = New List(Of SharedGroup) From {New SharedGroup With {.Id = "G1"}}
        Dim groups = New List(Of GroupData) From {New GroupData With {.Id = "g1", .Members = New List(Of GroupMember) From {New GroupMember("dave", "R")}}}

        ' alice matches the owner by short name, but OTHER\alice does not because its domain
        ' differs. carol matches the local part of the shared address, and dave comes in through
        ' group G1, matched to g1 ignoring case. bob, the last editor, is not seen while an owner
        ' is set.
        Dim seen = {"alice", "OTHER\alice", "bob", "carol", "dave", "erin"}.Where(Function(user) evaluator.CanSeeRequest(details, user, evaluator.GetUserGroupIds(user, groups)))
        Assert.Equal({"alice", "carol", "dave"}, seen)
        ' The last editor stands in for a missing owner only.
        details.Owner = ""
        ' With no owner, UpdatedBy bob matches "BOB" ignoring case, even with no groups.
        Assert.True(evaluator.CanSeeRequest(details, "BOB", Nothing))
    End Sub

    <Fact>
    Public Sub PortalSignatureIsCheckedAgainstTheKeyFile()
        Dim keyPath = Path.Combine(ServiceTestHost.BaseDirectory, "portal-auth.key")
        Dim key = Encoding.UTF8.GetBytes("0123456789abcdef0123456789abcdef")
        ' The key file holds the key in Base64, and the setting points to its absolute path.
        File.WriteAllText(keyPath, Convert.ToBase64String(key))
        Using host As New ServiceTestHost(Port)
            host.SetSetting("Service", "PortalAuthKeyFile", keyPath)
            Dim now = DateTimeOffset.UtcNow.ToUnixTimeSeconds().ToString()
            Dim sign = Function(payload As String) Convert.ToBase64String(New HMACSHA256(key).ComputeHash(Encoding.UTF8.GetBytes(payload)))
            Dim context = Function(path As String, timestamp As String, signature As String)
                              Dim ctx As New OwinContext()
                              ctx.Request.Method = "GET"
                              ctx.Request.Scheme = "http"
                              ctx.Request.Host = New HostString("127.0.0.1:" & Port)
                              ctx.Request.Path = New PathString(path)
                              ctx.Request.Headers("X-Current-User") = "bob"
                              ctx.Request.Headers("X-Actual-User") = "alice"
                              ctx.Request.Headers("X-RM-Proxy-Timestamp") = timestamp
                              ctx.Request.Headers("X-RM-Proxy-Signature") = signature
                              Return ctx
                          End Function
            ' The signed text is the Unix timestamp, the current user, the actual user, the method
            ' and the path, joined by line feeds.
            Dim good = sign(now & vbLf & "bob" & vbLf & "alice" & vbLf & "GET" & vbLf & "/requests/r1")
            ' The signature covers the lower-case path, yet /Requests/R1 passes, so the path is
            ' compared without regard to case.
            Assert.True(PortalRequestAuthenticator.IsValid(context("/Requests/R1", now, good)))
            Assert.False(PortalRequestAuthenticator.IsValid(context("/requests/r2", now, good)))
            Dim old = (DateTimeOffset.UtcNow.ToUnixTimeSeconds() - 120).ToString()
            ' A correct signature on a timestamp 120 seconds old is refused, so the accepted age
            ' window is shorter than that.
            Assert.False(PortalRequestAuthenticator.IsValid(context("/requests/r1", old, sign(old & vbLf & "bob" & vbLf & "alice" & vbLf & "GET" & vbLf & "/requests/r1"))))
        End Using
    End Sub
End Class
