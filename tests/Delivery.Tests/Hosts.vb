Imports System.Diagnostics
Imports System.Text.RegularExpressions

''' <summary>
''' Shared by the delivery and execution tests (linked into both): the hosts they run against, the
''' SMTP host's mail folder (.ci/hosts/smtp.sh), the SFTP host's files (.ci/hosts/sftp.sh), MariaDB
''' (.ci/hosts/mariadb.sh) and the web stand-in (stubs/web_stub.py), started on a free port.
''' </summary>
Public NotInheritable Class Hosts
    ''' <summary>
    ''' An environment variable can override each location, such as RM_SMTP_DIR for the mail folder;
    ''' otherwise the fixed default applies.
    ''' </summary>
    Public Shared ReadOnly MailDir As String = If(Environment.GetEnvironmentVariable("RM_SMTP_DIR"), "/var/lib/requestmanager-smtp/mail")
    Public Shared ReadOnly CertDir As String = If(Environment.GetEnvironmentVariable("RM_STUB_CERT_DIR"), "/etc/requestmanager-stub")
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
        ' Polls every 200 ms; once enough mails match or the deadline passes it asserts, so a
        ' timeout fails with the count found rather than returning too few.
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
        ' A missing mail folder counts as no mail yet, so the caller keeps polling.
        If Not Directory.Exists(MailDir) Then Return New List(Of MailMessageFile)
        ' Keeps mails whose decoded subject or raw text holds the token, so encoded subjects still
        ' match.
        Return Directory.GetFiles(MailDir, "*.eml").OrderBy(Function(f) f).
            Select(Function(f) New MailMessageFile(File.ReadAllText(f))).
            Where(Function(m) m.Subject.Contains(token) OrElse m.Raw.Contains(token)).ToList()
    End Function

    ''' <summary>
    ''' Climbs from the test binaries' folder until one contains stubs/web_stub.py.
    ''' </summary>
    Public Shared Function RepoRoot() As String
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Do While dir IsNot Nothing AndAlso Not File.Exists(Path.Combine(dir, "stubs", "web_stub.py"))
            ' Trailing separators are trimmed first, because GetDirectoryName of a path ending in
            ' a slash returns that same folder.
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c, "\"c))
        Loop
        Return dir
    End Function
End Class

''' <summary>One message stored by the SMTP host: envelope lines, headers and MIME parts.</summary>
Public Class MailMessageFile
    Public ReadOnly Raw As String

    Public Sub New(raw As String)
        Me.Raw = raw
    End Sub

    Public Function Header(name As String) As String
        ' Only the header block before the first blank line is searched, so body text never counts
        ' as a header.
        Dim head = Raw.Split({vbCrLf & vbCrLf}, 2, StringSplitOptions.None)(0)
        ' The pattern also takes folded lines starting with space or tab, whose CRLFs DecodeWords
        ' removes; a missing header gives an empty string.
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
            ' A missing header gives one empty entry, not an empty array.
            Return Header("X-Envelope-To").Split(","c).Select(Function(a) a.Trim()).ToArray()
        End Get
    End Property

    ''' <summary>Decoded content of the part whose name or filename is the given one, or Nothing.</summary>
    Public Function Attachment(fileNamePattern As String) As Byte()
        ' Splits at boundary lines, then each part at its first blank line; the first part whose
        ' headers match wins.
        For Each part In Regex.Split(Raw, "\r\n--[^\r\n]+\r\n")
            Dim pieces = part.Split({vbCrLf & vbCrLf}, 2, StringSplitOptions.None)
            ' The pattern is a regex placed after name= or name=", so callers escape literal text.
            If pieces.Length < 2 OrElse Not Regex.IsMatch(DecodeWords(pieces(0)), "name=""?" & fileNamePattern) Then Continue For
            ' Drops the closing boundary that ends the last part's body.
            Dim body = Regex.Replace(pieces(1), "\r\n--[^\r\n]*--\s*$", "")
            ' Headers mentioning base64 anywhere mean the body is decoded with all whitespace
            ' removed; otherwise the text is returned as UTF-8 bytes.
            If pieces(0).IndexOf("base64", StringComparison.OrdinalIgnoreCase) >= 0 Then Return Convert.FromBase64String(Regex.Replace(body, "\s", ""))
            Return Encoding.UTF8.GetBytes(body)
        Next
        Return Nothing
    End Function

    Private Shared Function DecodeWords(value As String) As String
        ' Whitespace between adjacent encoded words is dropped, so a folded value decodes as one
        ' text.
        value = Regex.Replace(value, "\?=\s+=\?", "?==?")
        ' Decodes each B or Q encoded word in its named charset; for example =?UTF-8?Q?caf=C3=A9?=
        ' gives café, and underscores read as spaces.
        Return Regex.Replace(value, "=\?([^?]+)\?([BbQq])\?([^?]*)\?=",
            Function(m)
                Dim enc = Encoding.GetEncoding(m.Groups(1).Value)
                If m.Groups(2).Value.ToUpperInvariant() = "B" Then Return enc.GetString(Convert.FromBase64String(m.Groups(3).Value))
                ' Each =XX becomes a char of that code, so the bytes are decoded together and
                ' multi-byte characters stay intact.
                Dim bytes = Regex.Replace(m.Groups(3).Value.Replace("_", " "), "=([0-9A-Fa-f]{2})", Function(h) ChrW(Convert.ToInt32(h.Groups(1).Value, 16)).ToString())
                Return enc.GetString(bytes.Select(Function(c) CByte(AscW(c))).ToArray())
            End Function).Replace(vbCrLf, "")
    End Function
End Class

''' <summary>
''' stubs/web_stub.py on a free port, over HTTPS (localhost) or HTTP (127.0.0.1), serving webRoot and
''' recording every POST/PUT in recordDir (new empty folders when not given).
''' </summary>
Public Class WebStub
    Implements IDisposable
    Private ReadOnly _process As Process
    Public ReadOnly RecordDir As String
    Public ReadOnly BaseUrl As String

    Public Sub New(Optional webRoot As String = Nothing, Optional recordDir As String = Nothing, Optional https As Boolean = True)
        ' Each stub gets its own temp work folder, so by default stubs don't share web roots or
        ' recordings.
        Dim work = Path.Combine(Path.GetTempPath(), "rm-webstub-" & Guid.NewGuid().ToString("N"))
        webRoot = If(webRoot, Path.Combine(work, "root"))
        Me.RecordDir = If(recordDir, Path.Combine(work, "rec"))
        Directory.CreateDirectory(webRoot)
        Directory.CreateDirectory(work)
        Dim portFile = Path.Combine(work, "port")
        ' Port 0 lets the stub take a free port, which it writes to the port file the loop below
        ' waits for.
        Dim arguments = $"""{Path.Combine(Hosts.RepoRoot(), "stubs", "web_stub.py")}"" --root ""{webRoot}"" --record ""{Me.RecordDir}"" --port 0 --port-file ""{portFile}"""
        If https Then arguments &= $" --https --cert ""{Hosts.CertDir}/localhost.crt"" --key ""{Hosts.CertDir}/localhost.key"""
        _process = Process.Start(New ProcessStartInfo("python3", arguments) With {.UseShellExecute = False})
        Dim deadline = DateTime.UtcNow.AddSeconds(15)
        ' Waits up to 15 s for a non-empty port file; an exited process or the deadline throws
        ' instead.
        Do Until File.Exists(portFile) AndAlso File.ReadAllText(portFile).Trim().Length > 0
            If DateTime.UtcNow > deadline OrElse _process.HasExited Then Throw New InvalidOperationException("web stub did not start")
            Thread.Sleep(100)
        Loop
        ' HTTPS is addressed as localhost, whose certificate files come from CertDir, and plain
        ' HTTP as 127.0.0.1.
        BaseUrl = If(https, "https://localhost:", "http://127.0.0.1:") & File.ReadAllText(portFile).Trim()
    End Sub

    Public Function Posts() As List(Of Newtonsoft.Json.Linq.JObject)
        If Not Directory.Exists(RecordDir) Then Return New List(Of Newtonsoft.Json.Linq.JObject)
        ' Only files matching *-POST.json are read, in name order, each parsed as one JSON object.
        Return Directory.GetFiles(RecordDir, "*-POST.json").OrderBy(Function(f) f).
            Select(Function(f) Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(f))).ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _process.HasExited Then _process.Kill()
        _process.Dispose()
    End Sub
End Class
