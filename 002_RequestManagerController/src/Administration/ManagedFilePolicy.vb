' Sets the rules for administrator-managed files: which types exist, how a type and file name form
' a storage key or relative path, and which names, extensions and contents are accepted. Every
' member runs the type through NormalizeType, so unknown types collapse to "" and the extension
' check rejects them. File names are reduced to their last path segment everywhere, so a key or
' path cannot point into another directory. Content checks combine a size limit with an
' active-content scan that is applied only to HTML and email templates.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Linq
Imports System.Text

Namespace Administration
    Public NotInheritable Class ManagedFilePolicy
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property MaximumFileSizeBytes As Integer
            Get
                ' Read from OperationalSettings on every access, so a changed setting takes effect
                ' at the next validation without a restart.
                Return OperationalSettings.GetInteger("ManagedFiles", "MaximumFileSizeBytes", 512000, 1024, 1024 * 1024 * 1024)
            End Get
        End Property

        Public Shared Function NormalizeType(value As String) As String
            Dim normalized = If(value, "").Trim().ToLowerInvariant()
            ' Case- and whitespace-insensitive. "  XSLT " gives "xslt", and any type outside the
            ' five listed gives "".
            Return If({"xslt", "request", "html-template", "email-template", "lookup"}.Contains(normalized), normalized, "")
        End Function

        Public Shared Function BuildKey(fileType As String, fileName As String) As String
            ' For example, ("XSLT", " sub\report.xslt ") gives "xslt:report.xslt". An unknown type
            ' gives ":report.xslt".
            Return NormalizeType(fileType) & ":" & Path.GetFileName(If(fileName, "").Trim())
        End Function

        Public Shared Function BuildRelativePath(fileType As String, fileName As String) As String
            ' With an unknown type the empty first segment is dropped, so the result is just the
            ' file name.
            Return Path.Combine(NormalizeType(fileType), Path.GetFileName(If(fileName, "").Trim()))
        End Function

        Public Shared Sub ParseKey(fileKey As String, ByRef fileType As String, ByRef fileName As String)
            fileType = ""
            fileName = ""
            Dim value = If(fileKey, "").Trim()
            Dim separator = value.IndexOf(":"c)
            ' Only a colon after the first character counts. A key with no colon or starting with
            ' ":" leaves both outputs empty. The split is at the first colon, and directory parts
            ' of the name are removed.
            If separator > 0 Then
                fileType = NormalizeType(value.Substring(0, separator))
                fileName = Path.GetFileName(value.Substring(separator + 1))
            End If
        End Sub

        Public Shared Function SanitizeFileName(fileName As String) As String
            If String.IsNullOrWhiteSpace(fileName) Then
                Throw New ArgumentException("Filename cannot be empty")
            End If

            ' Any directory part is stripped first, and then characters invalid in file names are
            ' removed. For example, "x\a<b>.xslt" gives "ab.xslt".
            Dim safeName = Path.GetFileName(fileName)
            Dim invalidChars = Path.GetInvalidFileNameChars()
            Dim sb As New StringBuilder()
            For Each c As Char In safeName
                If Not invalidChars.Contains(c) AndAlso c <> "\"c AndAlso c <> "/"c Then
                    sb.Append(c)
                End If
            Next

            safeName = sb.ToString()

            If String.IsNullOrWhiteSpace(safeName) Then
                Throw New ArgumentException("Filename contains only invalid characters")
            End If

            If safeName.Length > 255 Then
                ' Truncation keeps the first 255 characters, so a very long name can lose its
                ' extension and later fail ValidateExtension.
                safeName = safeName.Substring(0, 255)
            End If

            Dim windowsReserved As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
                "con", "prn", "aux", "nul",
                "com1", "com2", "com3", "com4", "com5", "com6", "com7", "com8", "com9",
                "lpt1", "lpt2", "lpt3", "lpt4", "lpt5", "lpt6", "lpt7", "lpt8", "lpt9"
            }

            Dim nameWithoutExt = Path.GetFileNameWithoutExtension(safeName)
            ' The check compares the name without its extension, case-insensitively. "CON.txt" is
            ' rejected, but "con1.txt" is accepted.
            If windowsReserved.Contains(nameWithoutExt) Then
                Throw New ArgumentException("Filename uses reserved system name")
            End If

            Return safeName
        End Function

        Public Shared Sub ValidateExtension(fileName As String, fileType As String)
            Dim normalizedType = NormalizeType(fileType)
            Dim extension = Path.GetExtension(If(fileName, "")).Trim().ToLowerInvariant()
            ' Maps each type to its allowed extensions. An unknown type yields Nothing and is
            ' rejected as unsupported. For example, "Query.SQL" with type "request" passes because
            ' the extension is lowercased to ".sql".
            Dim allowed = If(normalizedType = "xslt", {".xslt"},
                      If(normalizedType = "request", {".txt", ".sql", ".ado"},
                      If(normalizedType = "html-template" OrElse normalizedType = "email-template", {".html", ".htm"},
                      If(normalizedType = "lookup", {".csv", ".json", ".xml"},
                      Nothing))))
            If allowed Is Nothing Then Throw New ArgumentException("Unsupported file type")
            If Not allowed.Contains(extension, StringComparer.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Invalid file extension for type '" & normalizedType & "'. Allowed extensions: " & String.Join(", ", allowed))
            End If
        End Sub

        Public Shared Sub ValidateContent(content As Byte())
            If content Is Nothing OrElse content.Length = 0 Then Throw New ArgumentException("File is empty")
            ' Integer division shapes the message: a 512000-byte limit is reported as 500KB.
            If content.Length > MaximumFileSizeBytes Then Throw New ArgumentException($"File size exceeds maximum of {MaximumFileSizeBytes \ 1024}KB")
        End Sub

        Public Shared Sub ValidateContent(content As Byte(), fileType As String)
            ValidateContent(content)
            Dim normalizedType = NormalizeType(fileType)
            ' Only HTML and email templates are scanned for active content. Other types pass once
            ' their size is acceptable.
            If normalizedType <> "html-template" AndAlso normalizedType <> "email-template" Then Return

            ' Decoded as UTF-8, and the markers match case-insensitively anywhere in the text,
            ' including text outside tags.
            Dim text = Encoding.UTF8.GetString(content)
            Dim blocked = {"<script", "javascript:", "<iframe", "<object", "<embed", "<form", "onerror=", "onload="}
            For Each marker In blocked
                If text.IndexOf(marker, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Throw New ArgumentException("Managed templates cannot contain active content ('" & marker & "').")
                End If
            Next
            ' Any event handler attribute (on...=) inside a tag, with or without spaces before "=".
            Dim handler = System.Text.RegularExpressions.Regex.Match(text, "<[^>]*[\s/""'](on[a-z]+)\s*=", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If handler.Success Then
                ' The regex also catches spaced forms missed by the literal list, such as `<img
                ' onclick = "...">`, and reports the attribute name it found.
                Throw New ArgumentException("Managed templates cannot contain active content ('" & handler.Groups(1).Value & "=').")
            End If
        End Sub
    End Class
End Namespace
