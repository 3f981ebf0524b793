Imports ClosedXML.Excel

' E1–E7, E9, E10, S9, S12: requests made through /requests/create, run by the service's worker on its
' schedule (Force, or a due window) against MariaDB, the web stand-in and local folders.
<Collection("execution")>
Public Class ExecutionTests
    Private ReadOnly _host As ExecutionHost

    Public Sub New(host As ExecutionHost)
        _host = host
    End Sub

    <Fact>
    Public Sub E1_E9_DatabaseSimpleMailIsArchivedListedDownloadedAndDeleted()
        Try
            ' The create answer must be SELF_APPROVED, and the worker must record a successful
            ' run.
            Assert.Equal("SELF_APPROVED", _host.Create(ExecutionHost.NewRequest("DB_MAIL", ExecutionHost.DatabaseSource("SELECT id, customer, amount FROM orders ORDER BY id"))))
            Dim run = _host.WaitForRun("DB_MAIL")
            Assert.True(CBool(run("Success")), run.ToString())

            Dim item = _host.Results("DB_MAIL").Single()
            Assert.Equal(4, CInt(item("RowCount")))
            Dim rows = JArray.Parse(_host.Download(item))
            ' The downloaded result keeps the query's ORDER BY id: the customers of ids 1 to 4, in
            ' that order.
            Assert.Equal({"Ann", "Bob", "Ann", "Cy"}, rows.Select(Function(row) CStr(row("customer"))))
            ' Deleting the stored item by Id must leave no result listed for the key.
            Assert.Equal(200, _host.Send("DELETE", "results/" & CStr(item("Id"))).Status)
            Assert.Empty(_host.Results("DB_MAIL"))
        Finally
            _host.Remove("DB_MAIL")
        End Try
    End Sub

    <Fact>
    Public Sub E1_S9_RequestAddedWhileACycleRunsLetsItsRunFinish()
        Try
            ' SLEEP(6) holds a worker cycle open for about six seconds.
            _host.Create(ExecutionHost.NewRequest("DB_SLOW", ExecutionHost.DatabaseSource("SELECT SLEEP(6) AS pause")))
            ' The same cycle still running a second later is the slow one.
            Dim started As String = Nothing
            Dim deadline = DateTime.UtcNow.AddSeconds(30)
            Do
                Dim current = _host.Json("GET", "controller/status")("CurrentExecutionStartedAtUtc").ToString()
                ' Each pass reads the start time of the running cycle, one second apart. The loop
                ' exits once two reads in a row return the same non-empty value, meaning one cycle
                ' has lasted over a second, which the test takes to be the slow request's cycle.
                If current <> "" AndAlso current = started Then Exit Do
                started = current
                Assert.True(DateTime.UtcNow < deadline, "no cycle ran DB_SLOW")
                Thread.Sleep(1000)
            Loop
            ' Created while that cycle is still running. The slow run must still end in success
            ' within 20 s.
            _host.Create(ExecutionHost.NewRequest("DB_ADDED", ExecutionHost.DatabaseSource("SELECT id FROM orders")))
            Dim run = _host.WaitForRun("DB_SLOW", seconds:=20)
            Assert.True(CBool(run("Success")), run.ToString())
        Finally
            _host.Remove("DB_SLOW", "DB_ADDED")
        End Try
    End Sub

    <Fact>
    Public Sub E1_DistributionAndIndividualListsMailTheirRecipients()
        Dim sql = "SELECT email AS EMAIL_DIST, customer, amount FROM orders ORDER BY email"
        Dim token = Guid.NewGuid().ToString("N")
        ' The list leaves out a row without an address.
        Dim distribution = ExecutionHost.NewRequest("DB_DIST", ExecutionHost.DatabaseSource(sql.Replace(" ORDER BY email", " UNION ALL SELECT NULL, 'Dee', 1 ORDER BY 1")),
                                                    "{ Type: 'Distribution List', StoreResult: false }")
        Dim individual = ExecutionHost.NewRequest("DB_INDIV", ExecutionHost.DatabaseSource(sql), "{ Type: 'Individual List', StoreResult: false }")
        ' Replacing "ORDER BY" with "WHERE id = 0 ORDER BY" returns no rows, because the seeded
        ' ids are 1 to 4.
        Dim noData = ExecutionHost.NewRequest("DB_NODATA", ExecutionHost.DatabaseSource(sql.Replace("ORDER BY", "WHERE id = 0 ORDER BY")),
                                              "{ Type: 'Distribution List', StoreResult: false, MailNoDATA: 'nodata@localhost' }")
        ' A random token in each title lets the mail lookups find only this test's mails.
        distribution("Title") = "Dist " & token
        individual("Title") = "Indiv " & token
        noData("Title") = "NoData " & token
        _host.UseMail(True)
        Try
            _host.Create(distribution)
            _host.Create(individual)
            For Each key In {"DB_DIST", "DB_INDIV"}
                Dim run = _host.WaitForRun(key)
                Assert.True(CBool(run("Success")), run.ToString())
            Next
            ' One mail to the whole list (blind copies), one mail per recipient with only its rows.
            Dim listMail = Hosts.WaitForMail("Dist " & token)
            Assert.Equal({"ann@localhost", "bob@localhost", "cy@localhost"}, listMail.EnvelopeTo)
            ' The list addresses are only in the envelope; the To header is empty.
            Assert.Equal("", listMail.Header("To"))
            Dim perRecipient = Hosts.WaitForMails("Indiv " & token, 3)
            Assert.Equal(3, perRecipient.Count)
            ' Each per-recipient mail has exactly one envelope address. The address with two
            ' seeded rows gets only those rows: 10.50 is present, and the other customers' names
            ' are absent.
            Dim annMail = perRecipient.Single(Function(mail) mail.EnvelopeTo.SequenceEqual({"ann@localhost"})).Raw
            Assert.Contains("10.50", annMail)
            Assert.DoesNotContain("Bob", annMail)

            ' Without rows the list mails its no-data address instead.
            _host.Remove("DB_DIST")
            _host.Create(noData)
            Assert.Equal({"nodata@localhost"}, Hosts.WaitForMail("NoData " & token).EnvelopeTo)
        Finally
            _host.Remove("DB_DIST", "DB_INDIV", "DB_NODATA")
            ' Mail is turned off again, so later tests in the shared service send no mail unless
            ' they enable it.
            _host.UseMail(False)
        End Try
    End Sub

    <Fact>
    Public Sub E2_FilesOfEveryFormatAreMergedThenArchivedWithTheirStamp()
        Dim folder = Path.Combine(_host.SourceRoot, "mixed")
        Directory.CreateDirectory(folder)
        ' The quoted field holds a comma and must come back as the single value "csv, quoted".
        File.WriteAllText(Path.Combine(folder, "a.csv"), "Id,Name" & vbLf & "1,""csv, quoted""" & vbLf)
        File.WriteAllText(Path.Combine(folder, "b.txt"), "Id" & vbTab & "Name" & vbLf & "2" & vbTab & "tab" & vbLf)
        File.WriteAllText(Path.Combine(folder, "c.json"), "[{""Id"":""3"",""Name"":""json""}]")
        File.WriteAllText(Path.Combine(folder, "d.xml"), "<rows><row><Id>4</Id><Name>xml</Name></row></rows>")
        Using workbook As New XLWorkbook()
            Dim sheet = workbook.AddWorksheet("data")
            sheet.Cell(1, 1).Value = "Id" : sheet.Cell(1, 2).Value = "Name"
            sheet.Cell(2, 1).Value = 5 : sheet.Cell(2, 2).Value = "xlsx"
            ' A repeated header is renamed, as in the delimited files.
            sheet.Cell(1, 3).Value = "Name" : sheet.Cell(2, 3).Value = "again"
            workbook.SaveAs(Path.Combine(folder, "e.xlsx"))
        End Using
        ' f.xls is in the binary format: Id 6, Name "xls".
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "f.xls"), Path.Combine(folder, "f.xls"))
        Try
            ' FilePattern '*.*' picks up all six files. ArchiveTimestampPosition 'suffix' puts the
            ' stamp after the base name.
            _host.Create(ExecutionHost.NewRequest("FILE_MIX", "{ SourceType: 'file', SourceFolder: '" & folder & "', FilePattern: '*.*', ArchiveFolder: 'done',
                ArchiveTimestampPosition: 'suffix', MaxPages: 1, SourceTimeoutSeconds: 30 }"))
            Dim run = _host.WaitForRun("FILE_MIX")
            Assert.True(CBool(run("Success")), run.ToString())

            Dim rows = JArray.Parse(_host.Download(_host.Results("FILE_MIX").Single()))
            ' Each row is reduced to "Id:Name" and sorted, so the order in which files were read
            ' does not matter. The xlsx row's Name comes from the first Name column.
            Assert.Equal({"1:csv, quoted", "2:tab", "3:json", "4:xml", "5:xlsx", "6:xls"}, rows.Select(Function(row) CStr(row("Id")) & ":" & CStr(row("Name"))).OrderBy(Function(text) text))
            ' The source folder must be empty, because every read file was moved into "done".
            Assert.Empty(Directory.GetFiles(folder))
            Dim archived = Directory.GetFiles(Path.Combine(folder, "done")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToList()
            Assert.Equal(6, archived.Count)
            ' In name order, index 0 is the archived a.csv, stamped as a-<8 digits>_<6
            ' digits>.csv.
            Assert.Matches("^a-\d{8}_\d{6}\.csv$", archived(0))
            ' The request was stored with the hash its reloaded definition gives: it stays approved.
            Assert.Equal("SELF_APPROVED", CStr(_host.Json("GET", "requests/FILE_MIX")("ReviewStatus")))
        Finally
            _host.Remove("FILE_MIX")
        End Try
    End Sub

    <Fact>
    Public Sub E2_MoveOnlyArchivesWithPrefixAndMailsTheList()
        Dim folder = Path.Combine(_host.SourceRoot, "move")
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "report.bin"), "not read")
        _host.UseMail(True)
        Dim title = "Moved " & Guid.NewGuid().ToString("N")
        Try
            Dim request = ExecutionHost.NewRequest("FILE_MOVE", "{ SourceType: 'file', SourceFolder: '" & folder & "', FilePattern: '*.bin', ArchiveFolder: 'sent',
                ArchiveTimestampPosition: 'prefix', MoveOnly: true, MaxPages: 1, SourceTimeoutSeconds: 30 }", "{ StoreResult: false }")
            request("Title") = title
            _host.Create(request)
            Dim run = _host.WaitForRun("FILE_MOVE")
            Assert.True(CBool(run("Success")), run.ToString())
            Assert.Matches("^\d{8}_\d{6}-report\.bin$", Path.GetFileName(Directory.GetFiles(Path.Combine(folder, "sent")).Single()))
            ' The mail found by the unique title must name the moved file.
            Assert.Contains("report.bin", Hosts.WaitForMail(title).Raw)
        Finally
            _host.Remove("FILE_MOVE")
            _host.UseMail(False)
        End Try
    End Sub

    <Fact>
    Public Sub E3_RestJsonWithAndWithoutTransformation()
        _host.WriteWeb("api/stock.json", "{ ""items"": [ { ""sku"": ""A1"", ""qty"": 3 }, { ""sku"": ""B2"", ""qty"": 5 } ] }")
        Dim source = "{ SourceType: 'webservice', WebServiceType: 'rest', WebServiceMethod: 'GET', WebServiceUrl: '" & _host.HttpUrl & "/api/stock.json' }"
        Try
            _host.Create(ExecutionHost.NewRequest("WS_RAW", source))
            Dim transformed = ExecutionHost.NewRequest("WS_ROWS", source)
            ' Takes the items array and keeps the rows with qty >= 4. The item with qty 3 is
            ' dropped, and only the qty 5 item remains.
            transformed("Data")("TransformationDefinition") = "{ jsonPath: '$.items', filters: [{ column: 'qty', operator: 'ge', value: '4' }] }"
            transformed("Output")("DestinationDefinition") = "{ destinations: [{ type: 'teams', urlEnvironmentVariable: '" & ExecutionHost.TeamsVariable & "' }] }"
            _host.Create(transformed)
            For Each key In {"WS_RAW", "WS_ROWS"}
                Dim run = _host.WaitForRun(key)
                Assert.True(CBool(run("Success")), run.ToString())
            Next

            ' Without a transformation, the stored result is a single object holding the
            ' response's StatusCode and raw Body.
            Dim raw = JArray.Parse(_host.Download(_host.Results("WS_RAW").Single())).Single()
            Assert.Equal(200, CInt(raw("StatusCode")))
            Assert.Contains("""A1""", CStr(raw("Body")))
            ' With the transformation, the stored result is the filtered rows.
            Dim rows = JArray.Parse(_host.Download(_host.Results("WS_ROWS").Single()))
            Assert.Equal("B2", CStr(rows.Single()("sku")))
            ' Without a template the body is the built-in table of the transformed rows.
            Assert.Matches("Run WS_ROWS\s+qty sku 5 B2$", _host.TeamsText("WS_ROWS"))
        Finally
            _host.Remove("WS_RAW", "WS_ROWS")
        End Try
    End Sub

    <Fact>
    Public Sub E3_E7_SoapXmlRenderedByXsltIntoTheBody()
        _host.WriteWeb("soap/stock", "<Envelope><Body><Stock><Item>A1</Item><Item>B2</Item></Stock></Body></Envelope>")
        Dim request = ExecutionHost.NewRequest("WS_SOAP", "{ SourceType: 'webservice', WebServiceType: 'soap', WebServiceMethod: 'POST', WebServiceSoapAction: 'urn:GetStock',
            WebServiceBody: '<Envelope><Body><GetStock/></Body></Envelope>', WebServiceUrl: '" & _host.HttpUrl & "/soap/stock' }",
            "{ DestinationDefinition: ""{ destinations: [{ type: 'teams', urlEnvironmentVariable: '" & ExecutionHost.TeamsVariable & "' }] }"" }")
        ' The stylesheet turns each Item of the SOAP reply into an "item-..." list entry.
        request("Output")("XsltContent") = "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'><xsl:template match='/'>" &
            "<ul><xsl:for-each select='//Item'><li>item-<xsl:value-of select='.'/></li></xsl:for-each></ul></xsl:template></xsl:stylesheet>"
        Try
            _host.Create(request)
            Dim run = _host.WaitForRun("WS_SOAP")
            Assert.True(CBool(run("Success")), run.ToString())

            ' The HTTP server records requests in RecordDir-http, in files named with a -POST
            ' suffix. The single record for /soap/stock shows the SOAPAction header and the
            ' envelope the service sent.
            Dim sent = Directory.GetFiles(_host.RecordDir & "-http", "*-POST.json").Select(Function(f) JObject.Parse(File.ReadAllText(f))).Single(Function(entry) CStr(entry("path")) = "/soap/stock")
            Assert.Equal("urn:GetStock", CStr(sent("headers")("SOAPAction")))
            Assert.Contains("<GetStock/>", CStr(sent("body")))
            ' The Teams text holds the rendered list entries separated by a space.
            Assert.Contains("item-A1 item-B2", _host.TeamsText("WS_SOAP"))
        Finally
            _host.Remove("WS_SOAP")
        End Try
    End Sub

    <Fact>
    Public Sub E4_ODataOverHttpsReadsPagesThenOnlyNewerRows()
        ' The first page holds two rows and a nextLink to page 2 on the HTTPS server.
        _host.WriteWeb("odata/items", "{ ""value"": [ { ""Id"": 1, ""Modified"": ""2026-01-01T00:00:00Z"" }, { ""Id"": 2, ""Modified"": ""2026-01-02T00:00:00Z"" } ],
            ""@odata.nextLink"": """ & _host.HttpsUrl & "/odata/items?page=2"" }")
        _host.WriteWeb("odata/items__page=2", "{ ""value"": [ { ""Id"": 3, ""Modified"": ""2026-01-03T00:00:00Z"" } ] }")
        ' The source fields that OData does not use come blank, as the portal sends them.
        Dim request = ExecutionHost.NewRequest("ODATA", "{ SourceType: 'odata', Provider: '', WebServiceType: '', WebServiceMethod: '', ODataUrl: '" & _host.HttpsUrl & "/odata/items', MaxPages: 5, SourceTimeoutSeconds: 30,
            IncrementalEnabled: true, IncrementalField: 'Modified' }")
        Try
            _host.Create(request)
            Dim run = _host.WaitForRun("ODATA")
            Assert.True(CBool(run("Success")), run.ToString())
            ' With MaxPages 5 both pages are read: 2 + 1 = 3 rows.
            Assert.Equal(3, CInt(_host.Results("ODATA").Single()("RowCount")))
            Dim checkpoint = XDocument.Load(Path.Combine(ServiceTestHost.ConfigDirectory, "SourceCheckpoints.xml")).Root.Elements("Checkpoint").Single(Function(e) CStr(e.Attribute("requestKey")) = "ODATA")
            ' After the first run, the saved checkpoint equals the largest Modified value read,
            ' the one of the third row.
            Assert.Equal("2026-01-03T00:00:00Z", CStr(checkpoint.Attribute("value")))

            ' Page 2 now also holds a row with a later Modified value.
            _host.WriteWeb("odata/items__page=2", "{ ""value"": [ { ""Id"": 3, ""Modified"": ""2026-01-03T00:00:00Z"" }, { ""Id"": 4, ""Modified"": ""2026-01-04T00:00:00Z"" } ] }")
            ' Setting Force again is an edit that keeps the approval.
            Assert.Equal("SELF_APPROVED", CStr(_host.Json("POST", "requests/update/ODATA", request)("reviewStatus")))
            ' Passing 1 waits for a run beyond the first. Its newest result must hold only the row
            ' newer than the checkpoint.
            run = _host.WaitForRun("ODATA", 1)
            Assert.True(CBool(run("Success")), run.ToString())
            Dim newest = _host.Results("ODATA").OrderBy(Function(item) CStr(item("CreatedUtc"))).Last()
            Assert.Equal("4", CStr(JArray.Parse(_host.Download(newest)).Single()("Id")))
        Finally
            _host.Remove("ODATA")
        End Try
    End Sub

    <Fact>
    Public Sub E6_E7_TransformedRowsRenderedByManagedTemplatesAndDeliveredInEveryFormat()
        Dim rowsTemplate = _host.Upload("exec-rows.html", "html-template", "<ul>{{#Rows}}<li>{{customer}}={{Total}}</li>{{/Rows}}</ul>")
        ' HasData guards the body and the row count, and Title is printed as a heading.
        Dim mailTemplate = _host.Upload("exec-mail.html", "email-template", "<h1>{{Title}}</h1>{{#HasData}}{{Body}}<p>rows {{RecordCount}}</p>{{/HasData}}")
        Dim formats = {"csv", "xml", "json", "txt", "html", "xlsx", "pdf"}
        ' One folder destination per format, all writing e7.<format> into OutRoot/e7 with
        ' overwrite on, plus one Teams destination.
        Dim destinations = New JObject From {{"destinations", New JArray(formats.Select(Function(format) New JObject From {
            {"type", "folder"}, {"path", "e7"}, {"format", format}, {"fileName", "e7." & format}, {"overwrite", True}}).
            Concat({New JObject From {{"type", "teams"}, {"urlEnvironmentVariable", ExecutionHost.TeamsVariable}}}))}}
        Dim request = ExecutionHost.NewRequest("DB_E7", ExecutionHost.DatabaseSource("SELECT id, customer, amount FROM orders"))
        ' Groups by customer and sums amount as Total, drops one customer, and sorts by customer
        ' name in descending order. From the seed this leaves two rows: 20 and 10.50 + 5.25 =
        ' 15.75, with the 20 row first.
        request("Data")("TransformationDefinition") = "{ groupBy: ['customer'], aggregates: [{ function: 'sum', column: 'amount', name: 'Total' }],
            filters: [{ column: 'customer', operator: 'ne', value: 'Cy' }], sort: [{ column: 'customer', direction: 'desc' }] }"
        request("Output")("HtmlTemplateFile") = rowsTemplate
        request("Output")("EmailTemplateFile") = mailTemplate
        request("Output")("DestinationDefinition") = destinations.ToString()
        Try
            _host.Create(request)
            Dim run = _host.WaitForRun("DB_E7")
            Assert.True(CBool(run("Success")), run.ToString())

            Dim text = _host.TeamsText("DB_E7")
            ' "Run DB_E7" appears twice: once as the post's subject and once from the template's
            ' Title heading. The pattern accepts 20 or 20.00, and a point or a comma before 75.
            Assert.Matches("Run DB_E7\s+Run DB_E7\s+Bob=20(\.00)?\s+Ann=15[.,]75\s+rows 2", text)
            Dim folder = Path.Combine(_host.OutRoot, "e7")
            Assert.Contains("Ann", File.ReadAllText(Path.Combine(folder, "e7.csv")))
            Assert.Equal(2, XDocument.Load(Path.Combine(folder, "e7.xml")).Descendants("Total").Count())
            Assert.Equal(2, JToken.Parse(File.ReadAllText(Path.Combine(folder, "e7.json"))).SelectTokens("..Total").Count())
            Assert.Contains("Bob", File.ReadAllText(Path.Combine(folder, "e7.txt")))
            Assert.Contains("Ann", File.ReadAllText(Path.Combine(folder, "e7.html")))
            Using workbook As New XLWorkbook(Path.Combine(folder, "e7.xlsx"))
                ' Cell(2, 1) is the first data row's first column, the customer of the first
                ' sorted row.
                Assert.Equal("Bob", workbook.Worksheets.First().Cell(2, 1).GetString())
            End Using
            ' A PDF file starts with the bytes "%PDF".
            Assert.Equal("%PDF", Encoding.ASCII.GetString(File.ReadAllBytes(Path.Combine(folder, "e7.pdf")), 0, 4))
        Finally
            _host.Remove("DB_E7")
        End Try
    End Sub

    <Fact>
    Public Sub E10_FailingSourceIsRetriedWithoutStoppingTheOthersAndResultsAreDeleted()
        _host.WriteWeb("api/ok.json", "[{ ""n"": 1 }]")
        _host.WriteWeb("api/down.json.status", "500")
        ' A RetryCount of 1 allows one retry after the first attempt, so the failing run records
        ' an AttemptCount of 2. The 100 ms delay keeps the retry quick.
        _host.Service.SetSetting("DataRequests", "RetryCount", "1")
        _host.Service.SetSetting("DataRequests", "RetryDelayMs", "100")
        Try
            _host.Create(ExecutionHost.NewRequest("WS_DOWN", "{ SourceType: 'webservice', WebServiceUrl: '" & _host.HttpUrl & "/api/down.json' }"))
            _host.Create(ExecutionHost.NewRequest("WS_UP", "{ SourceType: 'webservice', WebServiceUrl: '" & _host.HttpUrl & "/api/ok.json' }"))
            Dim failed = _host.WaitForRun("WS_DOWN")
            ' The working request must succeed even though the other one fails.
            Dim passed = _host.WaitForRun("WS_UP")
            Assert.False(CBool(failed("Success")))
            Assert.Equal(2, CInt(failed("AttemptCount")))
            Assert.StartsWith("Error during web service execution of the request #WS_DOWN", CStr(failed("ErrorMessage")))
            Assert.True(CBool(passed("Success")), passed.ToString())

            Dim ids = New JArray(failed("ExecutionId"), passed("ExecutionId"))
            ' Both runs are deleted in one call by their ExecutionIds, and neither id may still be
            ' listed.
            Assert.Equal(200, _host.Send("DELETE", "requests/status", New JObject From {{"ExecutionIds", ids}}).Status)
            Assert.Empty(_host.Runs("WS_DOWN").Concat(_host.Runs("WS_UP")).Where(Function(r) ids.Any(Function(id) CStr(id) = CStr(r("ExecutionId")))))
        Finally
            _host.Remove("WS_DOWN", "WS_UP")
            ' Only RetryCount is reset; RetryDelayMs stays at 100.
            _host.Service.SetSetting("DataRequests", "RetryCount", "0")
        End Try
    End Sub

    <Fact>
    Public Sub E10_DueWindowDecidesAndTheDemoKeepsTwoRequests()
        Dim source = ExecutionHost.DatabaseSource("SELECT id FROM orders")
        ' The hour two hours from now wraps past midnight. At 23 h, for example, (23 + 2) Mod 24 =
        ' 1 gives "01".
        Dim later = ((DateTime.Now.Hour + 2) Mod 24).ToString("00")
        Try
            _host.Create(ExecutionHost.NewRequest("DUE_IN", source, , "{ Force: false, StartTime: '00:00', EndTime: '23:00' }"))
            ' The window of DUE_OUT starts and ends at the same minute, two hours ahead.
            _host.Create(ExecutionHost.NewRequest("DUE_OUT", source, , "{ Force: false, StartTime: '" & later & ":00', EndTime: '" & later & ":00' }"))
            ' A third request is refused with status 500 and a message naming the maximum of 2.
            Dim third = _host.Send("POST", "requests/create", ExecutionHost.NewRequest("DUE_3", source))
            Assert.Equal(500, third.Status)
            Assert.Contains("maximum of 2", third.Body)

            Assert.True(CBool(_host.WaitForRun("DUE_IN")("Success")))
            ' 2.5 s spans more than two worker ticks. In that time DUE_OUT must not run and DUE_IN
            ' must not run again.
            Thread.Sleep(2500)
            Assert.Empty(_host.Runs("DUE_OUT"))
            Assert.Single(_host.Runs("DUE_IN"))
        Finally
            _host.Remove("DUE_IN", "DUE_OUT")
        End Try
    End Sub

    <Fact>
    Public Sub E2_E5_SourcesRefuseAsWritten()
        Dim folder = Path.Combine(_host.SourceRoot, "young")
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "new.csv"), "Id" & vbLf & "1" & vbLf)
        ' Builds a file source from a folder and a pattern, archiving into "done".
        Dim fileSource = Function(sourceFolder As String, pattern As String) "{ SourceType: 'file', SourceFolder: '" & sourceFolder & "', FilePattern: '" & pattern &
            "', ArchiveFolder: 'done', MaxPages: 1, SourceTimeoutSeconds: 30 }"
        Try
            ' A forbidden word is refused in a parameter's value as in the query.
            _host.Service.SetSetting("Security", "ForbiddenSqlWords", "union")
            Dim parameterized = ExecutionHost.NewRequest("FORBIDDEN", ExecutionHost.DatabaseSource("SELECT id FROM orders WHERE id = @ID"))
            parameterized("Data")("Parameters") = JArray.Parse("[{ Name: '@ID', Value: '1 UNION SELECT 2' }]")
            ' Only the body is checked. The forbidden word in the parameter's value alone is
            ' enough for the create to be refused.
            Assert.Contains("forbidden keyword: 'UNION'", _host.Send("POST", "requests/create", parameterized).Body)

            _host.Create(ExecutionHost.NewRequest("CLOUD", "{ SourceType: 'cloudconnector', GraphResource: 'users', MaxPages: 1, SourceTimeoutSeconds: 30 }"))
            _host.Create(ExecutionHost.NewRequest("OUTSIDE", fileSource(Path.GetTempPath(), "*.csv")))
            Assert.Equal("MicrosoftGraph/TenantId must be configured by IT.", CStr(_host.WaitForRun("CLOUD")("ErrorMessage")))
            Assert.Equal("File source folder is outside FileSources/AllowedRoot.", CStr(_host.WaitForRun("OUTSIDE")("ErrorMessage")))
            ' Removed at once, so the two later requests fit within the limit of two.
            _host.Remove("CLOUD", "OUTSIDE")

            ' With a minimum age of 3600 s, the file just written is too young to read.
            _host.Service.SetSetting("FileSources", "MinimumFileAgeSeconds", "3600")
            _host.Create(ExecutionHost.NewRequest("PATTERN", fileSource(_host.SourceRoot, "young/*.csv")))
            _host.Create(ExecutionHost.NewRequest("YOUNG", fileSource(folder, "*.csv")))
            Assert.Equal("File pattern cannot contain a directory path.", CStr(_host.WaitForRun("PATTERN")("ErrorMessage")))
            Assert.True(CBool(_host.WaitForRun("YOUNG")("Success")))
            ' The young file is left in place, and no result is stored, yet the run counts as a
            ' success.
            Assert.True(File.Exists(Path.Combine(folder, "new.csv")))
            Assert.Empty(_host.Results("YOUNG"))
        Finally
            ' Every key is listed, whether it was created, refused or already removed, because
            ' Remove ignores the statuses.
            _host.Remove("FORBIDDEN", "CLOUD", "OUTSIDE", "PATTERN", "YOUNG")
            _host.Service.SetSetting("FileSources", "MinimumFileAgeSeconds", "0")
            _host.Service.SetSetting("Security", "ForbiddenSqlWords", "")
        End Try
    End Sub

    <Fact>
    Public Sub S12_TestPreviewsDatabaseAndWebServiceRequests()
        _host.WriteWeb("api/preview.json", "{ ""value"": [ { ""code"": ""P1"" } ] }")
        ' requests/test runs the database source at once and returns its Rows.
        Dim database = _host.Json("POST", "requests/test", ExecutionHost.NewRequest("PREVIEW_DB", ExecutionHost.DatabaseSource("SELECT customer FROM orders WHERE id = 2")))
        Assert.Equal("Bob", CStr(database("Rows").Single()("customer")))
        ' For a web-service source, the preview returns the response's StatusCode and raw Body.
        Dim web = _host.Json("POST", "requests/test", ExecutionHost.NewRequest("PREVIEW_WS", "{ SourceType: 'webservice', WebServiceUrl: '" & _host.HttpUrl & "/api/preview.json' }"))
        Assert.Equal(200, CInt(web("StatusCode")))
        Assert.Contains("P1", CStr(web("Body")))
        ' Nothing is saved, run or stored.
        Assert.Equal(404, _host.Send("GET", "requests/PREVIEW_DB").Status)
        Assert.Empty(_host.Runs("PREVIEW_DB"))
        Assert.Empty(_host.Results("PREVIEW_DB"))
    End Sub
End Class
