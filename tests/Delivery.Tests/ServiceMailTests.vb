Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The service on port 9301 with its shipped Config, mail sent to the SMTP host and the delivery
''' settings pointing at the hosts; shared by every test of the assembly.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable
    ''' <summary>
    ''' One service instance on port 9301, created when the fixture is built and shared by every
    ''' test in the "service" collection. The constructor writes all settings and Users.xml before
    ''' Start, so the worker's first tick already sees them.
    ''' </summary>
    Public ReadOnly Host As New ServiceTestHost(9301)

    Public Sub New()
        ' Removes the parent folder of Hosts.FolderRoot with everything in it, so files delivered
        ' in an earlier run cannot remain under the delivery root.
        If Directory.Exists(Path.GetDirectoryName(Hosts.FolderRoot)) Then Directory.Delete(Path.GetDirectoryName(Hosts.FolderRoot), True)
        ' Each array holds a section, a name and a value for SetSetting. Mail goes to
        ' localhost:2525 with a login, and service alerts go to ToAddresses. Delivery is limited
        ' to the listed folder root and hosts. A minimum file age of 0 lets a file written moments
        ' before the request is created be read. The worker interval of 1000 keeps the tests'
        ' polling waits short.
        For Each setting In {
            ({"Email", "Enabled", "true"}), ({"Email", "SmtpServer", "localhost"}), ({"Email", "PortNo", "2525"}),
            ({"Email", "UserName", "rm-mail"}), ({"Email", "UserPassword", "rm-mail-pass"}), ({"Email", "ToAddresses", "it-alerts@example.test"}),
            ({"Delivery", "AllowedFolderRoot", Hosts.FolderRoot}), ({"Delivery", "AllowedHttpHosts", "localhost"}),
            ({"Delivery", "AllowedSftpHosts", "127.0.0.1"}), ({"Delivery", "SftpPrivateKeyRoot", Hosts.SftpDir}),
            ({"FileSources", "AllowedRoot", Hosts.SourceRoot}), ({"FileSources", "MinimumFileAgeSeconds", "0"}),
            ({"RequestWorker", "Interval", "1000"})}
            ' Setting(0), (1) and (2) are the section, key and value of one tuple above.
            Host.SetSetting(setting(0), setting(1), setting(2))
        Next
        ' Three user records: an administrator, an enabled user with no roles, and a disabled user
        ' with no roles. The review test's expected recipient list is built from these records and
        ' the request's sharing.
        Host.WriteConfigFile("Users.xml", "<Users>" &
            "<User username=""admin"" email=""admin@example.test"" disabled=""false""><Roles><Role id=""administrator"" /></Roles></User>" &
            "<User username=""carol"" email=""carol@example.test"" disabled=""false""><Roles /></User>" &
            "<User username=""dave"" email=""dave@example.test"" disabled=""true""><Roles /></User></Users>")
        ' Started only after every setting and the users file are in place.
        Host.Start()
    End Sub

    ''' <summary>
    ''' xUnit calls this once, after the last test of the collection, which stops the shared
    ''' service.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Dispose()
    End Sub
End Class

''' <summary>
''' Binds the collection name "service" to ServiceFixture, so every class marked
''' &lt;Collection("service")&gt; receives the same fixture instance.
''' </summary>
<CollectionDefinition("service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class

''' <summary>
''' Requests created through the service's API and run by its worker: delivery to every destination
''' kind (E8), the review mail (S11) and the service alert of a failing run (E10).
''' </summary>
<Collection("service")>
Public Class ServiceMailTests
    Private ReadOnly _host As ServiceTestHost

    Public Sub New(fixture As ServiceFixture)
        ' Every test in this class talks to the one shared host; no test starts its own.
        _host = fixture.Host
    End Sub

    ''' <summary>
    ''' Builds a unique request key: "S" plus the first 12 hex digits of a new GUID. The key also
    ''' becomes the title, and the tests pass it to Hosts.WaitForMail and FindMails to pick out only
    ''' this test's mail.
    ''' </summary>
    Private Shared Function Token() As String
        Return "S" & Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    ''' <summary>A file-source request reading Hosts.SourceRoot/key, run at the worker's next tick when forced.</summary>
    Private Shared Function FileRequest(key As String, definition As String, force As Boolean, Optional sharing As Object = Nothing) As String
        ' Reads every *.csv under SourceRoot/key and archives each read file into "archive" with a
        ' prefix timestamp. Callers must create that folder first; otherwise the run fails, which
        ' the alert test relies on.
        Return NewRequest(key, New With {.SourceType = "file", .SourceFolder = Path.Combine(Hosts.SourceRoot, key), .FilePattern = "*.csv",
                                         .FileFormat = "csv", .ArchiveFolder = "archive", .ArchiveTimestampPosition = "prefix",
                                         .MaxPages = 1, .SourceTimeoutSeconds = 30, .Parameters = New Object() {}},
                          "Simple Mail", definition, force, sharing)
    End Function

    ''' <summary>
    ''' With force False the request is stored Inactive, and every schedule field is blank. The
    ''' review test relies on this, since it expects the key's first two mails to be the two review
    ''' mails. A Nothing sharing serializes as JSON null. DestinationDefinition carries the
    ''' destinations as a JSON string, not an object.
    ''' </summary>
    Private Shared Function NewRequest(key As String, data As Object, outputType As String, definition As String, force As Boolean, Optional sharing As Object = Nothing) As String
        Return JsonConvert.SerializeObject(New With {
            .Key = key, .Title = key, .ExecutionStatus = If(force, "Active", "Inactive"), .Sharing = sharing, .Data = data,
            .Execution = New With {.Force = force, .DaysOfWeek = "", .SpecificDays = "", .StartTime = "", .EndTime = "", .Interval = ""},
            .Output = New With {.Type = outputType, .MailFrom = "reports@example.test", .MailTO = "team@example.test", .MailCC = "", .MailBCC = "",
                                .MailNoDATA = "", .XsltFileName = "", .AttachmentFormat = "csv", .DestinationDefinition = definition}})
    End Function

    ''' <summary>
    ''' Posts the body as UTF-8 JSON and blocks on .Result. It fails the test on any non-success
    ''' status, with the path, the numeric code and the body in the message. It returns the response
    ''' parsed as a JSON object.
    ''' </summary>
    Private Function Send(path As String, body As String) As JObject
        Using http = _host.Client()
            Using response = http.PostAsync(path, New StringContent(body, Encoding.UTF8, "application/json")).Result
                Dim text = response.Content.ReadAsStringAsync().Result
                Assert.True(response.IsSuccessStatusCode, path & ": " & CInt(response.StatusCode) & " " & text)
                Return JObject.Parse(text)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The status is not checked, so a cleanup in a Finally block never replaces the test's own
    ''' failure with a new one.
    ''' </summary>
    Private Sub Delete(key As String)
        Using http = _host.Client()
            http.DeleteAsync("requests/delete/" & key).Result.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Polls the condition every 250 ms for up to 30 s. The condition is checked before the
    ''' deadline, so a condition that turns true at the last poll still passes.
    ''' </summary>
    Private Shared Sub WaitFor(condition As Func(Of Boolean), what As String)
        Dim deadline = DateTime.UtcNow.AddSeconds(30)
        Do Until condition()
            Assert.True(DateTime.UtcNow < deadline, "timed out waiting for " & what)
            Thread.Sleep(250)
        Loop
    End Sub

    <Fact>
    Public Sub RequestCreatedThroughTheApi_DeliversToEveryDestinationThatCanRunHere()
        Dim key = Token()
        Directory.CreateDirectory(Path.Combine(Hosts.SourceRoot, key))
        ' Two data rows under a header; the assertions below find both rows again across the
        ' different destinations.
        File.WriteAllText(Path.Combine(Hosts.SourceRoot, key, "in.csv"), "NAME,AMOUNT" & vbLf & "Alpha,1" & vbLf & "Beta,2" & vbLf)
        Using stub As New WebStub()
            ' The destination definition names only the environment variables. Their values are
            ' set here, in the test process, before the request is created.
            Environment.SetEnvironmentVariable("RM_E2E_HOOK_URL", stub.BaseUrl & "/hook")
            Environment.SetEnvironmentVariable("RM_E2E_TEAMS_URL", stub.BaseUrl & "/teams")
            Environment.SetEnvironmentVariable("RM_E2E_SFTP_PASSWORD", "rmsftp-pass")
            ' The SFTP destination is given the host key fingerprint read from the hostkey.md5
            ' file next to the server's files.
            Dim fingerprint = File.ReadAllText(Path.Combine(Hosts.SftpDir, "hostkey.md5")).Trim()
            Dim definition = New JObject From {{"destinations", New JArray(
                New JObject From {{"type", "email"}, {"mailTo", "owner@example.test"}},
                New JObject From {{"type", "folder"}, {"path", key}, {"fileName", "{requestKey}.csv"}},
                New JObject From {{"type", "webhook"}, {"urlEnvironmentVariable", "RM_E2E_HOOK_URL"}, {"format", "json"}},
                New JObject From {{"type", "teams"}, {"urlEnvironmentVariable", "RM_E2E_TEAMS_URL"}},
                New JObject From {{"type", "sftp"}, {"host", "127.0.0.1"}, {"port", 2222}, {"username", "rmsftp"}, {"path", "/upload/" & key},
                                  {"hostKeyFingerprint", fingerprint}, {"passwordEnvironmentVariable", "RM_E2E_SFTP_PASSWORD"}})}}
            Try
                ' The definition is sent as compact JSON text. With force:=True the worker runs
                ' the request on a coming tick.
                Send("requests/create", FileRequest(key, definition.ToString(Formatting.None), force:=True))

                Dim mail = Hosts.WaitForMail(key, 30)
                ' The envelope holds only the email destination's mailTo, not the request's own
                ' MailTO.
                Assert.Equal({"owner@example.test"}, mail.EnvelopeTo)
                Assert.Contains("Beta,2", Encoding.UTF8.GetString(mail.Attachment(key & ".*\.csv")))
                ' The folder destination's path is the key under FolderRoot, and
                ' "{requestKey}.csv" is written as key.csv.
                Assert.Contains("Alpha,1", File.ReadAllText(Path.Combine(Hosts.FolderRoot, key, key & ".csv")))
                ' Waits for exactly two posts. Post 0 is read as the webhook's JSON array of rows,
                ' where index 1 is the second data row. Post 1 is read as the Teams message, whose
                ' text begins with the title, which equals the key.
                WaitFor(Function() stub.Posts().Count = 2, "webhook and teams posts")
                Assert.Equal("Beta", JArray.Parse(stub.Posts()(0)("body").ToString())(1)("NAME").ToString())
                Assert.StartsWith(key, JObject.Parse(stub.Posts()(1)("body").ToString())("text").ToString())
                ' The upload lands in SftpUploadRoot/upload/key. The wait ends only when that
                ' folder holds exactly one csv file.
                WaitFor(Function() Directory.Exists(Path.Combine(Hosts.SftpUploadRoot, "upload", key)) AndAlso
                                   Directory.GetFiles(Path.Combine(Hosts.SftpUploadRoot, "upload", key), "*.csv").Length = 1, "the sftp upload")
            Finally
                Delete(key)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ReviewDecision_MailsTheUsersWhoMayEditTheRequest_InItsLanguage()
        Dim key = Token()
        ' Access "F" is given to one user without roles. The approval mail is expected to reach
        ' that user and the administrator only.
        Dim sharing = New With {.Users = {New With {.Username = "carol", .Access = "F"}}, .Groups = New Object() {}}
        Send("requests/create", FileRequest(key, Nothing, force:=False, sharing:=sharing))
        Try
            ' The approval comes with language "en", and the subject checked below is the English
            ' one.
            Send("requests/review/" & key, "{""action"":""approve"",""comment"":""fine"",""language"":""en""}")
            Dim approved = Hosts.WaitForMail(key)
            Assert.StartsWith("Request review updated: " & key, approved.Subject)
            ' The addresses are sorted before comparing, so the envelope's own order does not
            ' matter.
            Assert.Equal({"admin@example.test", "carol@example.test"}, approved.EnvelopeTo.OrderBy(Function(a) a).ToArray())

            Send("requests/review/" & key, "{""action"":""reject"",""comment"":""non"",""language"":""fr""}")
            ' Index 1 is the second mail carrying the key, which is the mail from the rejection
            ' sent with language "fr".
            Dim rejected = Hosts.WaitForMails(key, 2)(1)
            Assert.StartsWith("Mise à jour de la révision de la requête : " & key, rejected.Subject)
        Finally
            Delete(key)
        End Try
    End Sub

    <Fact>
    Public Sub FailingRun_SendsTheServiceAlertOnce_WithinTheThrottleInterval()
        Dim key = Token()
        ' The source folder is never created, so every run of this request fails.
        Send("requests/create", FileRequest(key, Nothing, force:=True))
        Try
            Dim alert = Hosts.WaitForMail(key, 30)
            Assert.Equal({"it-alerts@example.test"}, alert.EnvelopeTo)
            ' The alert goes to the Email/ToAddresses recipient, not to the request's MailTO.
            Assert.Contains("[Request Manager Alert] DataRequests Request Execution Failed", alert.Subject)

            ' Sending the same body again sets Force once more, so the worker runs the
            ' still-failing request a second time.
            Send("requests/update/" & key, FileRequest(key, Nothing, force:=True))
            WaitFor(Function() ExecutionCount(key) >= 2, "the second failing run")
            ' The extra 2 s give a possible second alert time to arrive. Assert.Single then shows
            ' that only the first failure was mailed.
            Thread.Sleep(2000)
            Assert.Single(Hosts.FindMails(key))
        Finally
            Delete(key)
        End Try
    End Sub

    Private Function ExecutionCount(key As String) As Integer
        Using http = _host.Client()
            ' Counts occurrences of the escaped key in the raw JSON text of requests/status,
            ' without parsing the runs.
            Return System.Text.RegularExpressions.Regex.Matches(http.GetStringAsync("requests/status").Result, System.Text.RegularExpressions.Regex.Escape(key)).Count
        End Using
    End Function
End Class
