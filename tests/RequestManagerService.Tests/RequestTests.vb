' S9-S15: data requests, sharing, review, the worker, the result center and the log (S12 test runs: Execution.Tests).
Public Class RequestTests
    <Fact>
    Public Async Function S9_CreateReadUpdateListHistoryAndDelete() As Task
        Using host = StartHost(), http = host.Client()
            ' The admin client's request is approved straight away (SELF_APPROVED).
            Dim created = JObject.Parse((Await Send(http, "POST", "requests/create", RequestJson("REQ_A", "First"))).Body)
            Assert.Equal({"True", "REQ_A", "SELF_APPROVED"}, {CStr(created("success")), CStr(created("key")), CStr(created("reviewStatus"))})
            Dim details = JObject.Parse((Await Send(http, "GET", "requests/REQ_A")).Body)
            ' SourceType is sent as "WebService" and read back as "webservice". Owner comes from
            ' the X-Current-User header that the client sends.
            Assert.Equal({"First", "admin", "True", "webservice"}, {CStr(details("Title")), CStr(details("Owner")), CStr(details("CanEdit")), CStr(details("Data")("SourceType"))})

            Assert.Equal(200, (Await Send(http, "POST", "requests/update/REQ_A", RequestJson("REQ_A", "Renamed"))).Status)
            ' The list holds one entry with the new title, so the update replaced the request
            ' instead of adding one.
            Assert.Equal({"Renamed"}, JArray.Parse((Await Send(http, "GET", "requests")).Body).Select(Function(r) CStr(r("Title"))))
            Dim history = Await Send(http, "GET", "requests/history/REQ_A")
            Assert.Equal(200, history.Status)
            Assert.NotEmpty(JArray.Parse(history.Body))

            ' A GET deletes nothing.
            Assert.Equal(404, (Await Send(http, "GET", "requests/delete/REQ_A")).Status)
            Assert.Equal(200, (Await Send(http, "DELETE", "requests/delete/REQ_A")).Status)
            Assert.Equal("[]", (Await Send(http, "GET", "requests")).Body)
            Assert.Equal(404, (Await Send(http, "GET", "requests/REQ_A")).Status)
            ' The history disappears together with the request.
            Assert.Equal(404, (Await Send(http, "GET", "requests/history/REQ_A")).Status)
        End Using
    End Function

    <Fact>
    Public Async Function S9_DemoModeAllowsAtMostTwoRequests() As Task
        Using host = StartHost(), http = host.Client()
            For Each key In {"D1", "D2"}
                Assert.Equal(200, (Await Send(http, "POST", "requests/create", RequestJson(key))).Status)
            Next
            Dim third = Await Send(http, "POST", "requests/create", RequestJson("D3"))
            ' The third create fails with 500 and the demo limit message, and the list still holds
            ' two requests, so nothing of D3 was saved.
            Assert.Equal(500, third.Status)
            Assert.Contains("maximum of 2 data requests", third.Body)
            Assert.Equal(2, JArray.Parse((Await Send(http, "GET", "requests")).Body).Count)
        End Using
    End Function

    <Fact>
    Public Async Function S10_ShareWithGroupsAndActiveUsers() As Task
        ' Users.xml is written before Start: admin is an administrator, bob is active with no
        ' roles, and eve is disabled.
        Using host = StartHost(Sub(h) h.WriteConfigFile("Users.xml", "<Users><User username=""admin""><Roles><Role id=""administrator"" /></Roles></User><User username=""bob""><Roles /></User><User username=""eve"" disabled=""true""><Roles /></User></Users>")),
              http = host.Client()
            ' Group g1 is owned by admin and has admin as a member, so it counts as one of the
            ' caller's groups.
            Await Send(http, "POST", "administration/group", "{""Id"":""g1"",""Name"":""Team"",""Owner"":""admin"",""Members"":[{""Username"":""admin"",""Access"":""F""}]}")
            Await Send(http, "POST", "requests/create", RequestJson("SHARED"))

            Dim share = "{""Key"":""SHARED"",""Sharing"":{""Groups"":[{""Id"":""g1"",""Name"":""Team""}],""Users"":[{""Username"":""bob"",""Access"":""R""}]}}"
            Assert.Equal(200, (Await Send(http, "PUT", "requests/share/SHARED", share)).Status)
            Dim sharing = JObject.Parse((Await Send(http, "GET", "requests/SHARED")).Body)("Sharing")
            Assert.Equal({"g1", "bob:R"}, {CStr(sharing("Groups")(0)("Id")), CStr(sharing("Users")(0)("Username")) & ":" & CStr(sharing("Users")(0)("Access"))})
            Assert.True(CBool(JArray.Parse((Await Send(http, "GET", "requests")).Body)(0)("IsShared")))

            ' Only the caller's groups, active users and known access levels.
            Assert.Equal(400, (Await Send(http, "PUT", "requests/share/SHARED", share.Replace("g1", "g2"))).Status)
            Assert.Equal(400, (Await Send(http, "PUT", "requests/share/SHARED", share.Replace("bob", "eve"))).Status)
            Assert.Equal(400, (Await Send(http, "PUT", "requests/share/SHARED", share.Replace("""R""", """X"""))).Status)
        End Using
    End Function

    <Fact>
    Public Async Function S11_ApproveAndRejectNeedACommentAndAKnownAction() As Task
        ' CORP\ann is an administrator, while OTHER\ann has the same short name but no role.
        Using host = StartHost(Sub(h) h.WriteConfigFile("Users.xml", "<Users><User username=""admin""><Roles><Role id=""administrator"" /></Roles></User><User username=""bob""><Roles /></User>" &
                                   "<User username=""CORP\ann""><Roles><Role id=""administrator"" /></Roles></User><User username=""OTHER\ann""><Roles /></User></Users>")),
              http = host.Client(), bob = host.Client("bob"), otherAnn = host.Client("OTHER\ann")
            ' bob's role may not self-approve: his request waits for the administrator. So does
            ' OTHER\ann's, whose short name is that of an administrator of another domain.
            Dim created = JObject.Parse((Await Send(bob, "POST", "requests/create", RequestJson("REVIEWED", force:=True))).Body)
            Assert.Equal("WAITING FOR APPROVAL", CStr(created("reviewStatus")))
            Assert.Equal("WAITING FOR APPROVAL", CStr(JObject.Parse((Await Send(otherAnn, "POST", "requests/create", RequestJson("ANN"))).Body)("reviewStatus")))
            ' Deleting ANN leaves room under the two-request demo limit for NEVERRUN: REVIEWED
            ' plus NEVERRUN makes 2.
            Await Send(http, "POST", "requests/delete/ANN")
            ' A missing Comment is checked before the action is applied, and an unknown action is
            ' refused even when a comment is given.
            Assert.Equal((400, "{""error"":""Comment is required""}"), Await Send(http, "POST", "requests/review/REVIEWED", "{""Action"":""approve""}"))
            Assert.Equal((400, "{""error"":""Unsupported action""}"), Await Send(http, "POST", "requests/review/REVIEWED", "{""Action"":""maybe"",""Comment"":""?""}"))

            Dim approved = JObject.Parse((Await Send(http, "POST", "requests/review/REVIEWED", "{""Action"":""approve"",""Comment"":""fine"",""Language"":""en""}")).Body)
            Assert.Equal("APPROVED", CStr(approved("reviewStatus")))
            ' The update and review responses use reviewStatus, while the details use
            ' ReviewStatus.
            Assert.Equal("APPROVED", CStr(JObject.Parse((Await Send(http, "GET", "requests/REVIEWED")).Body)("ReviewStatus")))

            ' "Run now" (only Force set on what GET gives) needs no new approval, after a run
            ' and on an Inactive request that has never run.
            Await WaitForExecution(http, "REVIEWED")
            ' Created Inactive by admin, so it never runs before the loop below.
            Dim neverRun = JObject.Parse(RequestJson("NEVERRUN"))
            neverRun("ExecutionStatus") = "Inactive"
            Await Send(http, "POST", "requests/create", neverRun.ToString())
            For Each key In {"REVIEWED", "NEVERRUN"}
                Dim details = JObject.Parse((Await Send(bob, "GET", "requests/" & key)).Body)
                details("Execution")("Force") = True
                ' Changing only Force on the details that GET returned counts as "run now" and
                ' gives AUTO_APPROVED instead of a new wait for approval.
                Assert.Equal("AUTO_APPROVED", CStr(JObject.Parse((Await Send(bob, "POST", "requests/update/" & key, details.ToString())).Body)("reviewStatus")))
            Next

            ' "Reject" is written with a capital letter and is still accepted.
            Await Send(http, "POST", "requests/review/REVIEWED", "{""Action"":""Reject"",""Comment"":""no""}")
            Assert.Equal("REJECTED", CStr(JObject.Parse((Await Send(http, "GET", "requests/REVIEWED")).Body)("ReviewStatus")))
            ' Saved again unchanged, it stays rejected.
            Dim rejected = JObject.Parse((Await Send(bob, "GET", "requests/REVIEWED")).Body)
            rejected("Execution")("Force") = True
            ' The same Force-only save that gave AUTO_APPROVED above leaves a rejected request
            ' REJECTED.
            Assert.Equal("REJECTED", CStr(JObject.Parse((Await Send(bob, "POST", "requests/update/REVIEWED", rejected.ToString())).Body)("reviewStatus")))
        End Using
    End Function

    <Fact>
    Public Async Function S13_WorkerStopsStartsRunsAndItsResultsCanBeDeleted() As Task
        Using host = StartHost(), http = host.Client()
            Assert.Equal(200, (Await Send(http, "POST", "controller/action?mode=stop")).Status)
            Assert.False(CBool(JObject.Parse((Await Send(http, "GET", "controller/status")).Body)("IsRunning")))
            ' Pause is refused with 400 while the worker is stopped.
            Assert.Equal(400, (Await Send(http, "POST", "controller/action?mode=pause")).Status)
            Await Send(http, "POST", "requests/create", RequestJson("RUN13", force:=True))
            ' Creating a forced request starts the stopped worker again.
            Assert.True(CBool(JObject.Parse((Await Send(http, "GET", "controller/status")).Body)("IsRunning")))

            Dim execution = Await WaitForExecution(http, "RUN13")
            ' The batch runs with the shipped DataRequests/MaxParallelRequests.
            Assert.Contains(JArray.Parse((Await Send(http, "GET", "logfile/get/500")).Body).Values(Of String)(), Function(line) line.Contains("parallelism: 2"))
            Assert.Equal({"True", "Version"}, {CStr(execution("Success")), CStr(execution("RequestTitle"))})
            ' An empty ExecutionIds list is refused rather than deleting nothing.
            Assert.Equal(400, (Await Send(http, "DELETE", "requests/status", "{""ExecutionIds"":[]}")).Status)
            Dim deleted = Await Send(http, "DELETE", "requests/status", "{""ExecutionIds"":[""" & CStr(execution("ExecutionId")) & """]}")
            Assert.Equal("{""success"":true,""deleted"":1}", deleted.Body)
        End Using
    End Function

    <Fact>
    Public Async Function S14_ResultCenterListsDownloadsAndDeletesStoredResults() As Task
        Using host = StartHost(), http = host.Client()
            ' RequestJson sets StoreResult to true, so the run leaves a result in the result
            ' center.
            Await Send(http, "POST", "requests/create", RequestJson("RUN14", "Stored", force:=True))
            Await WaitForExecution(http, "RUN14")
            ' Single() asserts that the run stored exactly one result for this key.
            Dim item = JArray.Parse((Await Send(http, "GET", "results?requestKey=RUN14")).Body).Single()
            Assert.Equal({"Stored", "json", "True"}, {CStr(item("RequestTitle")), CStr(item("Format")), CStr(item("CanDelete"))})

            Dim download = Await Send(http, "GET", "results/" & CStr(item("Id")) & "/download")
            Assert.Equal(200, download.Status)
            ' The source is the service's own version status, so the stored result contains
            ' licenseState.
            Assert.Contains("licenseState", download.Body)
            Assert.Equal((200, "{""success"":true}"), Await Send(http, "DELETE", "results/" & CStr(item("Id"))))
            Assert.Equal(404, (Await Send(http, "GET", "results/" & CStr(item("Id")) & "/download")).Status)
            ' After the delete, both the download and a second delete give 404.
            Assert.Equal(404, (Await Send(http, "DELETE", "results/" & CStr(item("Id")))).Status)
        End Using
    End Function

    <Fact>
    Public Async Function S15_LogViewReturnsTheRecentLines() As Task
        Using host = StartHost(), http = host.Client()
            Await Send(http, "GET", "requests")
            ' At most 100 lines are returned, and the requests call above makes sure at least one
            ' RequestRouter line exists.
            Dim lines = JArray.Parse((Await Send(http, "GET", "logfile/get/100")).Body).Values(Of String)().ToList()
            Assert.InRange(lines.Count, 1, 100)
            Assert.Contains(lines, Function(line) line.Contains("RequestRouter"))
        End Using
    End Function
End Class
