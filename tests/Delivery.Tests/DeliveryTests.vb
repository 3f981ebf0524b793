Imports System.Security
Imports Newtonsoft.Json.Linq

''' <summary>
''' E8: ModularDeliveryService.Deliver, the path a run's result takes (DataRequest.DeliverResult),
''' against the SMTP and SFTP hosts, the web stand-in and a folder under Delivery/AllowedFolderRoot.
''' </summary>
<Collection("service")>
Public Class DeliveryTests
    ''' <summary>
    ''' Builds the letter T plus the first 12 hex digits of a new GUID, so each test finds only its
    ''' own mails, files and posts on the shared hosts.
    ''' </summary>
    Private Shared Function Token() As String
        Return "T" & Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    ''' <summary>
    ''' One table RESULT with text NAME and integer AMOUNT; row n is Item n with amount n times 10,
    ''' so the default gives Item1/10 and Item2/20, and 0 gives an empty table that keeps both
    ''' columns.
    ''' </summary>
    Private Shared Function SampleData(Optional rows As Integer = 2) As DataSet
        Dim table As New DataTable("RESULT")
        table.Columns.Add("NAME")
        table.Columns.Add("AMOUNT", GetType(Integer))
        For index = 1 To rows
            table.Rows.Add("Item" & index, index * 10)
        Next
        Dim data As New DataSet("RESULT")
        data.Tables.Add(table)
        Return data
    End Function

    ''' <summary>
    ''' The request key is R plus the subject, and the HTML body holds an &amp;amp; entity that the
    ''' Teams test expects as a plain ampersand.
    ''' </summary>
    Private Shared Function Context(subject As String, Optional data As DataSet = Nothing, Optional format As String = "csv") As DeliveryContext
        Return New DeliveryContext With {
            .RequestKey = "R" & subject, .Data = If(data, SampleData()), .Subject = subject,
            .HtmlBody = "<p>Body of " & subject & " &amp; more</p>", .DefaultFormat = format,
            .MailFrom = "sender@example.test", .MailTo = "to@example.test", .MailCc = "", .MailBcc = ""}
    End Function

    <Fact>
    Public Sub LegacyEmail_WithoutDefinition_SendsOneMailWithAttachment()
        Dim subject = Token()
        ' With a Nothing definition, Deliver must still mail the context's own addresses and
        ' return True.
        Assert.True(ModularDeliveryService.Deliver(Nothing, Context(subject)))

        Dim mail = Hosts.WaitForMail(subject)
        Assert.Equal({"to@example.test"}, mail.EnvelopeTo)
        Assert.Contains("sender@example.test", mail.Header("From"))
        ' The attachment name must contain the escaped token and end in .csv, the context's
        ' default format.
        Dim csv = Encoding.UTF8.GetString(mail.Attachment(Regex(subject) & ".*\.csv"))
        Assert.Contains("Item2", csv)
    End Sub

    <Fact>
    Public Sub EmailDestination_UsesItsOwnAddressesAndFormat()
        Dim subject = Token()
        ' The destination's own addresses and json format replace those of the context.
        Dim definition = "{""destinations"":[{""type"":""email"",""format"":""json"",""mailFrom"":""own@example.test"",""mailTo"":""a@example.test"",""mailCc"":""c@example.test"",""mailBcc"":""b@example.test""}]}"
        ModularDeliveryService.Deliver(definition, Context(subject))

        Dim mail = Hosts.WaitForMail(subject)
        Assert.Contains("own@example.test", mail.Header("From"))
        ' All three addresses reach the envelope, sorted for a stable comparison, yet the Bcc
        ' address must not appear as a header.
        Assert.Equal({"a@example.test", "b@example.test", "c@example.test"}, mail.EnvelopeTo.OrderBy(Function(a) a).ToArray())
        Assert.Equal("", mail.Header("Bcc"))
        ' The JSON attachment is an array of rows whose last row, Item2, carries AMOUNT 20.
        Assert.Equal(20, CInt(JArray.Parse(Encoding.UTF8.GetString(mail.Attachment(Regex(subject) & ".*\.json"))).Last()("AMOUNT")))
    End Sub

    <Fact>
    Public Sub Folder_WritesUnderTheRoot_RefusesExistingUnlessOverwrite_AndEscapes()
        Dim subject = Token()
        ' The {title} placeholder becomes the subject here, so the file lands in
        ' FolderRoot/subject/daily.
        Dim target = Path.Combine(Hosts.FolderRoot, subject, "daily", subject & ".csv")
        Dim keep = "{""destinations"":[{""type"":""folder"",""path"":""" & subject & "/daily"",""fileName"":""{title}.csv""}]}"
        ModularDeliveryService.Deliver(keep, Context(subject))
        Assert.Contains("Item1,10", File.ReadAllText(target))

        ' A second run without overwrite must throw IOException and leave the two-row file
        ' unchanged.
        Assert.Throws(Of IOException)(Function() ModularDeliveryService.Deliver(keep, Context(subject, SampleData(3))))
        Assert.DoesNotContain("Item3", File.ReadAllText(target))
        ' Adding overwrite true before the type key allows replacement, so the three-row data
        ' ending in Item3,30 is written.
        ModularDeliveryService.Deliver(keep.Replace("""type""", """overwrite"":true,""type"""), Context(subject, SampleData(3)))
        Assert.Contains("Item3,30", File.ReadAllText(target))

        ' A relative path climbing out of the root and an absolute path elsewhere both raise
        ' SecurityException.
        For Each escaping In {"../elsewhere", "/tmp/elsewhere"}
            Assert.Throws(Of SecurityException)(Function() ModularDeliveryService.Deliver("{""destinations"":[{""type"":""folder"",""path"":""" & escaping & """}]}", Context(subject)))
        Next
        ' Only the one daily file exists afterwards, so none of the refused deliveries wrote
        ' anything.
        Assert.Equal(1, Directory.GetFiles(Path.Combine(Hosts.FolderRoot, subject), "*", SearchOption.AllDirectories).Length)
    End Sub

    <Fact>
    Public Sub Webhook_PostsTheArtifactWithHeaders_ToAnAllowedHttpsHostOnly()
        Using stub As New WebStub()
            Dim subject = Token()
            ' The URL, query included, comes from an environment variable, and the header value
            ' %RM_TEST_HOOK_KEY% is expanded from another.
            Environment.SetEnvironmentVariable("RM_TEST_HOOK_URL", stub.BaseUrl & "/hook?code=secret")
            Environment.SetEnvironmentVariable("RM_TEST_HOOK_KEY", "key-" & subject)
            ModularDeliveryService.Deliver("{""destinations"":[{""type"":""webhook"",""format"":""csv"",""urlEnvironmentVariable"":""RM_TEST_HOOK_URL"",""headers"":{""X-Api-Key"":""%RM_TEST_HOOK_KEY%"",""X-Team"":""ops""}}]}", Context(subject))

            Dim post = stub.Posts().Single()
            Assert.Equal("/hook", post("path").ToString())
            ' Header names are lower-cased so the checks don't depend on the case the stub
            ' records.
            Dim headers = CType(post("headers"), JObject).Properties().ToDictionary(Function(p) p.Name.ToLowerInvariant(), Function(p) p.Value.ToString())
            Assert.Equal("key-" & subject, headers("x-api-key"))
            Assert.Equal("ops", headers("x-team"))
            ' Deliver adds the request key, R plus the subject, as a header of its own.
            Assert.Equal("R" & subject, headers("x-requestmanager-requestkey"))
            Assert.StartsWith("text/csv", headers("content-type"))
            Assert.Contains("Item2,20", post("body").ToString())

            ' Only localhost is allowed; 127.0.0.1 is the same server under another name.
            For Each refused In {stub.BaseUrl.Replace("localhost", "127.0.0.1") & "/hook", stub.BaseUrl.Replace("https:", "http:") & "/hook", stub.BaseUrl & "/hook?code=1"}
                Assert.Throws(Of SecurityException)(Function() ModularDeliveryService.Deliver("{""destinations"":[{""type"":""webhook"",""url"":""" & refused & """}]}", Context(subject)))
            Next
            ' A literal Authorization header value is already refused by ValidateDefinition.
            Assert.Throws(Of ArgumentException)(Sub() ModularDeliveryService.ValidateDefinition("{""destinations"":[{""type"":""webhook"",""url"":""" & stub.BaseUrl & """,""headers"":{""Authorization"":""Bearer plain""}}]}"))
            Assert.Single(stub.Posts())
        End Using
    End Sub

    <Fact>
    Public Sub Teams_PostsSubjectAndPlainBodyText()
        Using stub As New WebStub()
            Dim subject = Token()
            Environment.SetEnvironmentVariable("RM_TEST_TEAMS_URL", stub.BaseUrl & "/teams/incoming?sig=abc")
            ModularDeliveryService.Deliver("{""destinations"":[{""type"":""teams"",""urlEnvironmentVariable"":""RM_TEST_TEAMS_URL""}]}", Context(subject))

            Dim post = stub.Posts().Single()
            Assert.Equal("/teams/incoming", post("path").ToString())
            ' Teams receives JSON whose text is the subject, a line feed, then the body with tags
            ' removed and the entity decoded.
            Assert.Equal(subject & vbLf & "Body of " & subject & " & more", JObject.Parse(post("body").ToString())("text").ToString())
        End Using
    End Sub

    Private Shared Function SftpDefinition(folder As String, auth As String, Optional fingerprint As String = Nothing) As String
        Return "{""destinations"":[{""type"":""sftp"",""format"":""csv"",""host"":""127.0.0.1"",""port"":2222,""username"":""rmsftp"",""path"":""/upload/" & folder & """,""fileName"":""{requestKey}.csv""," &
               """hostKeyFingerprint"":""" & If(fingerprint, File.ReadAllText(Path.Combine(Hosts.SftpDir, "hostkey.md5")).Trim()) & """," & auth & "}]}"
    End Function

    <Fact>
    Public Sub Sftp_UploadsWithPasswordOrKey_AndRefusesAWrongFingerprint()
        Dim subject = Token()
        Environment.SetEnvironmentVariable("RM_TEST_SFTP_PASSWORD", "rmsftp-pass")
        ModularDeliveryService.Deliver(SftpDefinition(subject & "/pw", """passwordEnvironmentVariable"":""RM_TEST_SFTP_PASSWORD"""), Context(subject))
        ' The server's /upload lies on disk under SftpUploadRoot/upload, and the file is named R
        ' plus the subject.
        Assert.Contains("Item2,20", File.ReadAllText(Path.Combine(Hosts.SftpUploadRoot, "upload", subject, "pw", "R" & subject & ".csv")))

        ModularDeliveryService.Deliver(SftpDefinition(subject & "/key", """privateKeyFile"":""id_rsa"""), Context(subject))
        Assert.Contains("Item1,10", File.ReadAllText(Path.Combine(Hosts.SftpUploadRoot, "upload", subject, "key", "R" & subject & ".csv")))

        ' A made-up fingerprint in the same colon-separated form; delivery with it must fail and
        ' create no folder.
        Dim wrong = String.Join(":", Enumerable.Repeat("ab", 16))
        Assert.ThrowsAny(Of Exception)(Function() ModularDeliveryService.Deliver(SftpDefinition(subject & "/wrong", """privateKeyFile"":""id_rsa""", wrong), Context(subject)))
        Assert.False(Directory.Exists(Path.Combine(Hosts.SftpUploadRoot, "upload", subject, "wrong")))
        Assert.Throws(Of SecurityException)(Function() ModularDeliveryService.Deliver(SftpDefinition(subject, """privateKeyFile"":""id_rsa""").Replace("127.0.0.1", "localhost"), Context(subject)))
    End Sub

    <Fact>
    Public Sub EmptyResult_GoesOnlyToDestinationsThatDeliverWhenEmpty()
        Dim subject = Token()
        Dim definition = "{""destinations"":[{""type"":""folder"",""path"":""" & subject & "/empty"",""deliverWhenEmpty"":true},{""type"":""folder"",""path"":""" & subject & "/skipped""}]}"
        ' With an empty table, only the destination marked deliverWhenEmpty writes a file, and the
        ' other's folder is never created.
        ModularDeliveryService.Deliver(definition, Context(subject, SampleData(0)))

        Assert.Single(Directory.GetFiles(Path.Combine(Hosts.FolderRoot, subject, "empty")))
        Assert.False(Directory.Exists(Path.Combine(Hosts.FolderRoot, subject, "skipped")))
    End Sub

    <Fact>
    Public Sub Definition_WithAnUnknownField_IsRefusedAtSave()
        Dim request As New RequestDetails With {
            .Key = Token(), .Title = "Unknown field", .ExecutionStatus = "Active",
            .Data = New DataInfo With {.SourceType = "database"},
            .Output = New OutputInfo With {.Type = "Simple Mail", .MailFrom = "a@example.test", .MailTO = "b@example.test",
                .DestinationDefinition = "{""destinations"":[{""type"":""folder"",""path"":""x"",""colour"":""red""}]}"}}
        ' Saving with add must refuse the unknown colour field and name it in the error; ThrowsAny
        ' also accepts subclasses.
        Dim refused = Assert.ThrowsAny(Of ArgumentException)(Sub() DataRequest.ValidateFormat("add", request))
        Assert.Contains("colour", refused.ToString())
    End Sub

    <Fact>
    Public Sub GraphDestinations_RefuseMissingSettingsAndFilesOver4MB()
        Dim subject = Token()
        Dim sharepoint = "{""destinations"":[{""type"":""sharepoint"",""siteId"":""s"",""driveId"":""d"",""path"":""/Reports""}]}"
        ' With no Graph tenant configured, sharepoint delivery fails with exactly this message.
        Dim missing = Assert.Throws(Of InvalidOperationException)(Function() ModularDeliveryService.Deliver(sharepoint, Context(subject)))
        Assert.Equal("MicrosoftGraph/TenantId must be configured by IT.", missing.Message)

        ' Each row is 40 x's plus its number, so 90000 rows make well over 4 MB of CSV, which
        ' onedrive delivery must refuse.
        Dim big = SampleData(0)
        For index = 1 To 90000
            big.Tables(0).Rows.Add(New String("x"c, 40) & index, index)
        Next
        Dim tooLarge = Assert.Throws(Of InvalidOperationException)(Function() ModularDeliveryService.Deliver("{""destinations"":[{""type"":""onedrive"",""userId"":""u"",""path"":""/Reports""}]}", Context(subject, big)))
        Assert.StartsWith("Direct Graph delivery is limited to 4 MB.", tooLarge.Message)
        ' An onedrive destination without userId is refused at validation.
        Assert.Throws(Of ArgumentException)(Sub() ModularDeliveryService.ValidateDefinition("{""destinations"":[{""type"":""onedrive"",""path"":""/Reports""}]}"))
    End Sub

    ''' <summary>
    ''' The full class name is needed because this method's own name hides the Regex class.
    ''' </summary>
    Private Shared Function Regex(value As String) As String
        Return System.Text.RegularExpressions.Regex.Escape(value)
    End Function
End Class
