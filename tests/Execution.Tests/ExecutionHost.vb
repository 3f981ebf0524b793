Imports MySql.Data.MySqlClient

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Every class marked &lt;Collection("execution")&gt; shares one ExecutionHost, built before the
''' first test and disposed after the last one.
''' </summary>
<CollectionDefinition("execution")>
Public Class ExecutionCollection
    Implements ICollectionFixture(Of ExecutionHost)
End Class

''' <summary>
''' The hosts the execution tests run against: the real service in-process on port 9201 (worker
''' polling every second), MariaDB of .ci/hosts/mariadb.sh (table orders, made here), and
''' stubs/web_stub.py over HTTP and HTTPS (certificate of .ci/hosts/webstub.sh) serving WebRoot.
''' Requests are made through /requests/create; the demo allows two at a time, so each test
''' deletes its own.
''' </summary>
Public NotInheritable Class ExecutionHost
    Implements IDisposable

    Public Const Port As Integer = 9201
    ''' <summary>
    ''' The name of the environment variable that Teams destinations reference. The constructor sets
    ''' its value to the HTTPS server's /teams path.
    ''' </summary>
    Public Const TeamsVariable As String = "RM_EXEC_TEAMS_URL"

    Public ReadOnly Service As ServiceTestHost
    ''' <summary>
    ''' Work is deleted and recreated on every construction. SourceRoot, OutRoot, WebRoot and
    ''' RecordDir are folders under it.
    ''' </summary>
    Public ReadOnly Work As String = Path.Combine(ServiceTestHost.BaseDirectory, "exec")
    Public ReadOnly SourceRoot As String = Path.Combine(Work, "sources")
    Public ReadOnly OutRoot As String = Path.Combine(Work, "out")
    Public ReadOnly WebRoot As String = Path.Combine(Work, "web")
    Public ReadOnly RecordDir As String = Path.Combine(Work, "record")
    Public ReadOnly HttpUrl As String
    Public ReadOnly HttpsUrl As String
    ''' <summary>
    ''' Index 0 is the HTTP server, which records to RecordDir-http. Index 1 is the HTTPS server,
    ''' which records to RecordDir. HttpUrl and HttpsUrl depend on this order.
    ''' </summary>
    Private ReadOnly _stubs As New List(Of WebStub)

    Public Sub New()
        If Directory.Exists(Work) Then Directory.Delete(Work, True)
        Dim results = Path.Combine(ServiceTestHost.BaseDirectory, "Results")
        ' Removes the Results folder under BaseDirectory, so stored results from an earlier run
        ' are gone.
        If Directory.Exists(results) Then Directory.Delete(results, True)
        For Each folder In {SourceRoot, OutRoot, WebRoot, RecordDir}
            Directory.CreateDirectory(folder)
        Next
        _stubs.Add(New WebStub(WebRoot, RecordDir & "-http", https:=False))
        _stubs.Add(New WebStub(WebRoot, RecordDir))
        HttpUrl = _stubs(0).BaseUrl
        HttpsUrl = _stubs(1).BaseUrl
        ' Set before the service starts, so the first run of a Teams destination can read it.
        Environment.SetEnvironmentVariable(TeamsVariable, HttpsUrl & "/teams")
        ' The orders table is rebuilt before the service starts.
        SeedDatabase()
        Service = New ServiceTestHost(Port)
        ' A worker interval of 1000 makes the worker poll about once per second, which keeps
        ' WaitForRun's polling short.
        Service.SetSetting("RequestWorker", "Interval", "1000")
        Service.SetSetting("FileSources", "AllowedRoot", SourceRoot)
        ' A minimum age of 0 lets files written by a test be read at once. The source-refusal test
        ' raises it to 3600 for a while and then resets it.
        Service.SetSetting("FileSources", "MinimumFileAgeSeconds", "0")
        Service.SetSetting("Delivery", "AllowedFolderRoot", OutRoot)
        ' These settings limit file sources, folder delivery and HTTP destinations to the folders
        ' and host made here.
        Service.SetSetting("Delivery", "AllowedHttpHosts", "localhost")
        Service.Start()
    End Sub

    ''' <summary>
    ''' Drops and recreates orders, then inserts four rows through parameters. Two of the rows share
    ''' a customer and an address, so grouping sums 10.50 + 5.25 = 15.75 for that customer, and the
    ''' individual list gives that address two rows.
    ''' </summary>
    Private Shared Sub SeedDatabase()
        Using connection As New MySqlConnection(Hosts.MySqlConnectionString)
            connection.Open()
            For Each statement In {"DROP TABLE IF EXISTS orders",
                                   "CREATE TABLE orders (id INT PRIMARY KEY, customer VARCHAR(50), email VARCHAR(100), amount DECIMAL(10,2))"}
                Using command As New MySqlCommand(statement, connection)
                    command.ExecuteNonQuery()
                End Using
            Next
            ' Each tuple holds id, customer, email and amount, in the order of the INSERT
            ' parameters.
            For Each row In {({1, "Ann", "ann@localhost", 10.5D}), ({2, "Bob", "bob@localhost", 20D}), ({3, "Ann", "ann@localhost", 5.25D}), ({4, "Cy", "cy@localhost", 1D})}
                Using command As New MySqlCommand("INSERT INTO orders (id, customer, email, amount) VALUES (@id, @customer, @email, @amount)", connection)
                    command.Parameters.AddWithValue("@id", row(0))
                    command.Parameters.AddWithValue("@customer", row(1))
                    command.Parameters.AddWithValue("@email", row(2))
                    command.Parameters.AddWithValue("@amount", row(3))
                    command.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>A request as the portal posts it: every field present, Force on, result center on.</summary>
    Public Shared Function NewRequest(key As String, data As String, Optional output As String = "{}", Optional execution As String = "{}") As JObject
        ' The template uses single-quoted JSON, which Json.NET accepts. The key is pasted into the
        ' text, so a key containing a quote would break the parse.
        Dim request = JObject.Parse("{ Key: '" & key & "', Title: 'Run " & key & "', ExecutionStatus: 'Active', Data: { Parameters: [] },
            Execution: { Force: true, DaysOfWeek: '', SpecificDays: '', StartTime: '', EndTime: '', Interval: '', LastRunTime: '' },
            Output: { Type: 'Simple Mail', HTML_Top: '', HTML_Bottom: '', AddRecordCount: false, AddRowNumber: false, MailFrom: 'rm@localhost',
                      MailBCC: '', MailCC: '', MailNoDATA: '', MailTO: 'ops@localhost', XsltFileName: '', XsltContent: '', ConvertJsonToXml: false,
                      AttachmentFormat: 'csv', HtmlTemplateFile: '', EmailTemplateFile: '', DestinationDefinition: '', StoreResult: true } }")
        ' Merge overwrites properties that share a name and adds new ones. For example, output "{
        ' Type: 'Distribution List', StoreResult: false }" replaces those two fields and keeps
        ' MailTO and the rest.
        CType(request("Data"), JObject).Merge(JObject.Parse(data))
        CType(request("Output"), JObject).Merge(JObject.Parse(output))
        CType(request("Execution"), JObject).Merge(JObject.Parse(execution))
        Return request
    End Function

    Public Shared Function DatabaseSource(sql As String) As String
        ' Returns the Data part as JSON text: a mysql source on the seeded database with the given
        ' SQL.
        Return New JObject From {{"SourceType", "database"}, {"Provider", "mysql"}, {"ConnectionString", Hosts.MySqlConnectionString}, {"DataRequest", sql}}.ToString()
    End Function

    ''' <summary>Sends a call to the service as the administrator; returns the status code and the body.</summary>
    Public Function Send(method As String, path As String, Optional body As JToken = Nothing) As (Status As Integer, Body As String)
        Using http = Service.Client()
            ' The content is attached only when a body is given, so POST calls such as delete go
            ' without one.
            Using message As New HttpRequestMessage(New HttpMethod(method), path)
                If body IsNot Nothing Then message.Content = New StringContent(body.ToString(), Encoding.UTF8, "application/json")
                Using response = http.SendAsync(message).Result
                    ' The status is returned, not checked, so callers can assert on 404 or 500
                    ' answers. Both awaits block on .Result.
                    Return (CInt(response.StatusCode), response.Content.ReadAsStringAsync().Result)
                End Using
            End Using
        End Using
    End Function

    Public Function Json(method As String, path As String, Optional body As JToken = Nothing) As JToken
        Dim answer = Send(method, path, body)
        ' Only 200 counts as success here; any other code fails the test, with the method, the
        ' path and the body in the message.
        Assert.True(answer.Status = 200, $"{method} {path}: {answer.Status} {answer.Body}")
        Return JToken.Parse(answer.Body)
    End Function

    Public Function Create(request As JObject) As String
        Dim answer = Json("POST", "requests/create", request)
        ' The create answer must have success true. The returned reviewStatus is what the tests
        ' compare, for example with SELF_APPROVED.
        Assert.True(CBool(answer("success")), answer.ToString())
        Return CStr(answer("reviewStatus"))
    End Function

    Public Sub Remove(ParamArray keys As String())
        For Each key In keys
            ' Statuses are ignored, so Finally blocks can list keys that were never created or are
            ' already removed.
            Send("POST", "requests/delete/" & key)
        Next
    End Sub

    Public Function Runs(key As String) As List(Of JObject)
        ' Keeps the runs whose RequestKey equals the key, sorted by the text of LastChecked.
        ' WaitForRun takes the last run of this order.
        Return Json("GET", "requests/status").OfType(Of JObject)().Where(Function(run) CStr(run("RequestKey")) = key).
            OrderBy(Function(run) CStr(run("LastChecked"))).ToList()
    End Function

    ''' <summary>Waits until the worker has recorded more than previousRuns executions of the request; returns the last.</summary>
    Public Function WaitForRun(key As String, Optional previousRuns As Integer = 0, Optional seconds As Integer = 45) As JObject
        ' Polls every 250 ms until more than previousRuns runs are listed. For example, a caller
        ' that already saw one run passes 1, and the call returns only when a second run appears.
        Dim deadline = DateTime.UtcNow.AddSeconds(seconds)
        Do
            Dim found = Runs(key)
            If found.Count > previousRuns Then Return found.Last()
            Assert.True(DateTime.UtcNow < deadline, "the worker recorded no run of " & key)
            Thread.Sleep(250)
        Loop
    End Function

    Public Function Results(key As String) As List(Of JObject)
        ' Filters the stored result items by RequestKey. An empty list means nothing was stored
        ' for that key.
        Return Json("GET", "results").OfType(Of JObject)().Where(Function(item) CStr(item("RequestKey")) = key).ToList()
    End Function

    Public Function Download(item As JObject) As String
        ' Returns the download body without checking the status.
        Return Send("GET", "results/" & CStr(item("Id")) & "/download").Body
    End Function

    ''' <summary>Uploads a managed file (html-template, email-template, ...) and returns its key.</summary>
    Public Function Upload(name As String, type As String, content As String) As String
        ' The content is sent as UTF-8 Base64. The returned key is what a request puts in
        ' HtmlTemplateFile or EmailTemplateFile.
        Dim answer = Json("POST", "administration/files", New JObject From {{"Name", name}, {"Type", type}, {"ContentBase64", Convert.ToBase64String(Encoding.UTF8.GetBytes(content))}})
        Return CStr(answer("Key"))
    End Function

    ''' <summary>Bodies the HTTPS stub recorded for a path.</summary>
    Public Function Recorded(pathName As String) As List(Of JObject)
        ' Reads only the HTTPS server's record files, in file-name order, and keeps those whose
        ' path matches. The HTTP server's records live in RecordDir-http and are not included.
        Return Directory.GetFiles(RecordDir, "*.json").OrderBy(Function(f) f).Select(Function(f) JObject.Parse(File.ReadAllText(f))).
            Where(Function(entry) CStr(entry("path")) = pathName).ToList()
    End Function

    ''' <summary>The text of the last Teams post (recorded by the HTTPS stub) whose subject is "Run key".</summary>
    Public Function TeamsText(key As String) As String
        ' Each recorded body is parsed as JSON and its text taken. The last text that starts with
        ' "Run key" and a line feed is returned, which matches the title NewRequest gives. If
        ' there is none, Last throws.
        Return Recorded("/teams").Select(Function(entry) CStr(JObject.Parse(CStr(entry("body")))("text"))).Last(Function(text) text.StartsWith("Run " & key & vbLf))
    End Function

    ''' <summary>Mail on or off; on, through the SMTP host of .ci/hosts/smtp.sh (STARTTLS, AUTH).</summary>
    Public Sub UseMail(enabled As Boolean)
        If enabled Then
            Service.SetSetting("Email", "SmtpServer", "localhost")
            ' RM_SMTP_PORT, when set, replaces the default port 2525.
            Service.SetSetting("Email", "PortNo", If(Environment.GetEnvironmentVariable("RM_SMTP_PORT"), "2525"))
            Service.SetSetting("Email", "UserName", "rm-mail")
            Service.SetSetting("Email", "UserPassword", "rm-mail-pass")
        End If
        ' Enabled is written last, after the server settings. Turning mail off leaves those server
        ' settings as they were.
        Service.SetSetting("Email", "Enabled", enabled.ToString().ToLowerInvariant())
    End Sub

    Public Sub WriteWeb(relativePath As String, content As String)
        Dim target = Path.Combine(WebRoot, relativePath)
        ' Creates any missing parent folders, so nested paths such as "api/x.json" can be written
        ' in one call.
        Directory.CreateDirectory(Path.GetDirectoryName(target))
        File.WriteAllText(target, content)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The service is stopped before the servers it calls.
        Service.Dispose()
        For Each stub In _stubs
            stub.Dispose()
        Next
    End Sub
End Class
