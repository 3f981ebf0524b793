Imports System.Diagnostics
Imports System.Text.RegularExpressions

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The service on port 9301 with its shipped Config, mail sent to the SMTP host and the delivery
''' settings pointing at the hosts; shared by every test of the assembly.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable
    Public ReadOnly Host As New ServiceTestHost(9301)

    Public Sub New()
        If Directory.Exists(Path.GetDirectoryName(Hosts.FolderRoot)) Then Directory.Delete(Path.GetDirectoryName(Hosts.FolderRoot), True)
        For Each setting In {
            ({"Email", "Enabled", "true"}), ({"Email", "SmtpServer", "localhost"}), ({"Email", "PortNo", "2525"}),
            ({"Email", "UserName", "rm-mail"}), ({"Email", "UserPassword", "rm-mail-pass"}), ({"Email", "ToAddresses", "it-alerts@example.test"}),
            ({"Delivery", "AllowedFolderRoot", Hosts.FolderRoot}), ({"Delivery", "AllowedHttpHosts", "localhost"}),
            ({"Delivery", "AllowedSftpHosts", "127.0.0.1"}), ({"Delivery", "SftpPrivateKeyRoot", Hosts.SftpDir}),
            ({"FileSources", "AllowedRoot", Hosts.SourceRoot}), ({"FileSources", "MinimumFileAgeSeconds", "0"}),
            ({"RequestWorker", "Interval", "1000"})}
            Host.SetSetting(setting(0), setting(1), setting(2))
        Next
        Host.WriteConfigFile("Users.xml", "<Users>" &
            "<User username=""admin"" email=""admin@example.test"" disabled=""false""><Roles><Role id=""administrator"" /></Roles></User>" &
            "<User username=""carol"" email=""carol@example.test"" disabled=""false""><Roles /></User>" &
            "<User username=""dave"" email=""dave@example.test"" disabled=""true""><Roles /></User></Users>")
        Host.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Dispose()
    End Sub
End Class

<CollectionDefinition("service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class

''' <summary>
''' Reads the hosts the delivery tests run against: the SMTP host's mail folder
''' (.ci/hosts/smtp.sh), the SFTP host's files (.ci/hosts/sftp.sh) and the HTTPS web stand-in
''' (stubs/web_stub.py), started here on a free port.
''' </summary>
Public NotInheritable Class Hosts
    Public Shared ReadOnly MailDir As String = If(Environment.GetEnvironmentVariable("RM_SMTP_DIR"), "/var/lib/requestmanager-smtp/mail")
    Public Const SftpDir As String = "/etc/requestmanager-sftp"
    Public Const SftpUploadRoot As String = "/srv/rm-sftp"
    Public Const FolderRoot As String = "/tmp/rm-delivery-tests/out"
    Public Const SourceRoot As String = "/tmp/rm-delivery-tests/src"
    ''' <summary>The database of .ci/hosts/mariadb.sh.</summary>
    Public Shared ReadOnly MySqlConnectionString As String = If(Environment.GetEnvironmentVariable("RM_TEST_MYSQL"),
        "Server=127.0.0.1;Port=3306;Database=rm_source;Uid=rm_test;Pwd=rm_test_pw;SslMode=None")

    Private Sub New()
    End Sub

    ''' <summary>Waits for the message whose decoded subject or raw text contains the token.</summary>
    Public Shared Function WaitForMail(token As String, Optional seconds As Integer = 20) As MailMessageFile
        Dim found = WaitForMails(token, 1, seconds)
        Return found(0)
    End Function

    Public Shared Function WaitForMails(token As String, count As Integer, Optional seconds As Integer = 20) As List(Of MailMessageFile)
        Dim deadline = DateTime.UtcNow.AddSeconds(seconds)
        Do
            Dim found = FindMails(token)
            If found.Count >= count OrElse DateTime.UtcNow > deadline Then
                Assert.True(found.Count >= count, $"expected {count} mail(s) with '{token}' in {MailDir}, found {found.Count}")
                Return found
            End If
            Thread.Sleep(200)
        Loop
    End Function

    Public Shared Function FindMails(token As String) As List(Of MailMessageFile)
        If Not Directory.Exists(MailDir) Then Return New List(Of MailMessageFile)
        Return Directory.GetFiles(MailDir, "*.eml").OrderBy(Function(f) f).
            Select(Function(f) New MailMessageFile(File.ReadAllText(f))).
            Where(Function(m) m.Subject.Contains(token) OrElse m.Raw.Contains(token)).ToList()
    End Function

    Public Shared Function RepoRoot() As String
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Do While dir IsNot Nothing AndAlso Not File.Exists(Path.Combine(dir, "stubs", "web_stub.py"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c, "\"c))
        Loop
        Return dir
    End Function

    Public Shared Function SampleData(Optional rows As Integer = 2) As DataSet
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

    Public Shared Function Context(subject As String, Optional data As DataSet = Nothing, Optional format As String = "csv") As DeliveryContext
        Return New DeliveryContext With {
            .RequestKey = "R" & subject, .Data = If(data, SampleData()), .Subject = subject,
            .HtmlBody = "<p>Body of " & subject & " &amp; more</p>", .DefaultFormat = format,
            .MailFrom = "sender@example.test", .MailTo = "to@example.test", .MailCc = "", .MailBcc = ""}
    End Function
End Class

''' <summary>One message stored by the SMTP host: envelope lines, headers and MIME parts.</summary>
Public Class MailMessageFile
    Public ReadOnly Raw As String

    Public Sub New(raw As String)
        Me.Raw = raw
    End Sub

    Public Function Header(name As String) As String
        Dim head = Raw.Split({vbCrLf & vbCrLf}, 2, StringSplitOptions.None)(0)
        Dim match = Regex.Match(head, "^" & Regex.Escape(name) & ":[ \t]*(.*(?:\r\n[ \t].*)*)", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
        Return If(match.Success, DecodeWords(match.Groups(1).Value).Trim(), String.Empty)
    End Function

    Public ReadOnly Property Subject As String
        Get
            Return Header("Subject")
        End Get
    End Property

    Public ReadOnly Property EnvelopeTo As String()
        Get
            Return Header("X-Envelope-To").Split(","c).Select(Function(a) a.Trim()).ToArray()
        End Get
    End Property

    ''' <summary>Decoded content of the part whose name or filename is the given one, or Nothing.</summary>
    Public Function Attachment(fileNamePattern As String) As Byte()
        For Each part In Regex.Split(Raw, "\r\n--[^\r\n]+\r\n")
            Dim pieces = part.Split({vbCrLf & vbCrLf}, 2, StringSplitOptions.None)
            If pieces.Length < 2 OrElse Not Regex.IsMatch(DecodeWords(pieces(0)), "name=""?" & fileNamePattern) Then Continue For
            Dim body = Regex.Replace(pieces(1), "\r\n--[^\r\n]*--\s*$", "")
            If pieces(0).IndexOf("base64", StringComparison.OrdinalIgnoreCase) >= 0 Then Return Convert.FromBase64String(Regex.Replace(body, "\s", ""))
            Return Encoding.UTF8.GetBytes(body)
        Next
        Return Nothing
    End Function

    Private Shared Function DecodeWords(value As String) As String
        value = Regex.Replace(value, "\?=\s+=\?", "?==?")
        Return Regex.Replace(value, "=\?([^?]+)\?([BbQq])\?([^?]*)\?=",
            Function(m)
                Dim enc = Encoding.GetEncoding(m.Groups(1).Value)
                If m.Groups(2).Value.ToUpperInvariant() = "B" Then Return enc.GetString(Convert.FromBase64String(m.Groups(3).Value))
                Dim bytes = Regex.Replace(m.Groups(3).Value.Replace("_", " "), "=([0-9A-Fa-f]{2})", Function(h) ChrW(Convert.ToInt32(h.Groups(1).Value, 16)).ToString())
                Return enc.GetString(bytes.Select(Function(c) CByte(AscW(c))).ToArray())
            End Function).Replace(vbCrLf, "")
    End Function
End Class

''' <summary>stubs/web_stub.py over HTTPS on a free loopback port, recording the POSTs.</summary>
Public Class WebStub
    Implements IDisposable
    Private ReadOnly _process As Process
    Public ReadOnly RecordDir As String
    Public ReadOnly BaseUrl As String

    Public Sub New()
        Dim work = Path.Combine(Path.GetTempPath(), "rm-webstub-" & Guid.NewGuid().ToString("N"))
        RecordDir = Path.Combine(work, "rec")
        Directory.CreateDirectory(Path.Combine(work, "root"))
        Dim portFile = Path.Combine(work, "port")
        _process = Process.Start(New ProcessStartInfo("python3",
            $"""{Path.Combine(Hosts.RepoRoot(), "stubs", "web_stub.py")}"" --root ""{work}/root"" --record ""{RecordDir}"" --port 0 --port-file ""{portFile}"" --https --cert /etc/requestmanager-stub/localhost.crt --key /etc/requestmanager-stub/localhost.key") With {.UseShellExecute = False})
        Dim deadline = DateTime.UtcNow.AddSeconds(15)
        Do Until File.Exists(portFile) AndAlso File.ReadAllText(portFile).Trim().Length > 0
            If DateTime.UtcNow > deadline OrElse _process.HasExited Then Throw New InvalidOperationException("web stub did not start")
            Thread.Sleep(100)
        Loop
        BaseUrl = "https://localhost:" & File.ReadAllText(portFile).Trim()
    End Sub

    Public Function Posts() As List(Of Newtonsoft.Json.Linq.JObject)
        If Not Directory.Exists(RecordDir) Then Return New List(Of Newtonsoft.Json.Linq.JObject)
        Return Directory.GetFiles(RecordDir, "*-POST.json").OrderBy(Function(f) f).
            Select(Function(f) Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(f))).ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _process.HasExited Then _process.Kill()
        _process.Dispose()
    End Sub
End Class
