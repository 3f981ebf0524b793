' Keeps archived results as files under an artifacts folder, with their metadata in one XML index
' beside it. Every public operation takes _syncRoot and loads the index fresh from disk. When an
' operation changes the index, it writes it back atomically before deleting any artifact files.
' Save also prunes by age and per-request count in the same write, and Download re-checks size and
' SHA-256 against the index.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security
Imports System.Xml

Namespace Output
    Public NotInheritable Class ResultCenterStore
        Private ReadOnly _root As String
        Private ReadOnly _artifactsRoot As String
        Private ReadOnly _indexPath As String
        Private ReadOnly _retentionDays As Integer
        Private ReadOnly _maxPerRequest As Integer
        Private ReadOnly _maxArtifactBytes As Long
        ''' <summary>
        ''' Serialises work within this instance, because each operation is a read-modify-write of
        ''' the whole index file.
        ''' </summary>
        Private ReadOnly _syncRoot As New Object()

        ''' <summary>
        ''' Limits are clamped rather than rejected: retentionDays 0 becomes 1 and 5000 becomes
        ''' 3650, maxPerRequest stays within 1..10000, and byte limits below 1024 are raised to
        ''' 1024.
        ''' </summary>
        Public Sub New(root As String, retentionDays As Integer, maxPerRequest As Integer, maxArtifactBytes As Long)
            If String.IsNullOrWhiteSpace(root) Then Throw New ArgumentException("Result center root is required.", NameOf(root))
            _root = Path.GetFullPath(Environment.ExpandEnvironmentVariables(root))
            _artifactsRoot = Path.Combine(_root, "artifacts")
            _indexPath = Path.Combine(_root, "ResultCenter.xml")
            _retentionDays = Math.Max(1, Math.Min(3650, retentionDays))
            _maxPerRequest = Math.Max(1, Math.Min(10000, maxPerRequest))
            _maxArtifactBytes = Math.Max(1024L, maxArtifactBytes)
        End Sub

        Public Function Save(requestKey As String, requestTitle As String, data As DataSet, format As String) As ResultCenterItem
            If String.IsNullOrWhiteSpace(requestKey) Then Throw New ArgumentException("Request key is required.", NameOf(requestKey))
            If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))

            ' Null or blank means json; otherwise the value is trimmed and lower-cased, so " CSV "
            ' is stored as csv.
            Dim normalizedFormat = If(format, "json").Trim().ToLowerInvariant()
            If String.IsNullOrWhiteSpace(normalizedFormat) Then normalizedFormat = "json"

            ' The tuple is used as bytes, file name and content type; Nothing means Build did not
            ' accept the format.
            Dim attachment = RequestAttachmentBuilder.Build(data, normalizedFormat, If(requestTitle, requestKey))
            If attachment Is Nothing Then Throw New ArgumentException("Result center format is unsupported: " & normalizedFormat)
            ' The size check and hash happen before the lock, so an oversized result never reaches
            ' the disk.
            If attachment.Item1.Length > _maxArtifactBytes Then Throw New InvalidOperationException("Result artifact exceeds the configured ResultCenter/MaxArtifactMegabytes limit.")

            Dim item As New ResultCenterItem() With {
                .Id = Guid.NewGuid().ToString("N"),
                .RequestKey = requestKey.Trim(),
                .RequestTitle = If(requestTitle, String.Empty),
                .CreatedUtc = DateTime.UtcNow.ToString("o"),
                .RowCount = If(data.Tables.Count = 0, 0, data.Tables(0).Rows.Count),
                .Format = normalizedFormat,
                .FileName = Path.GetFileName(attachment.Item2),
                .ContentType = attachment.Item3,
                .SizeBytes = attachment.Item1.Length,
                .Sha256 = ComputeSha256(attachment.Item1)
            }

            SyncLock _syncRoot
                Directory.CreateDirectory(_artifactsRoot)
                ' This runs before the Try, so a format outside GetArtifactPath's seven extensions
                ' throws with nothing written.
                Dim artifactPath = GetArtifactPath(item.Id, item.Format)
                ' Writing to a uniquely named temp file and then moving it means the final
                ' artifact name appears only once its content is complete.
                Dim tempPath = artifactPath & "." & Guid.NewGuid().ToString("N") & ".tmp"
                Try
                    File.WriteAllBytes(tempPath, attachment.Item1)
                    File.Move(tempPath, artifactPath)

                    Dim document = LoadIndex()
                    document.DocumentElement.AppendChild(ToXml(document, item))
                    ' Pruning works on the in-memory index after the append, so the new entry
                    ' counts toward the per-request cap and its removals go out in the same save.
                    Dim expired = SelectExpired(document, DateTime.UtcNow)
                    XmlFileHelper.SaveXmlDocumentAtomic(document, _indexPath)
                    ' Files are removed only after the saved index no longer lists them;
                    ' DeleteArtifacts logs its own failures instead of throwing.
                    DeleteArtifacts(expired)
                Catch
                    If File.Exists(tempPath) Then File.Delete(tempPath)
                    If File.Exists(artifactPath) Then File.Delete(artifactPath)
                    Throw
                End Try
            End SyncLock

            Return item
        End Function

        Public Function List() As List(Of ResultCenterItem)
            SyncLock _syncRoot
                Return ReadItems(LoadIndex()).OrderByDescending(Function(item) ParseUtc(item.CreatedUtc)).ToList()
            End SyncLock
        End Function

        Public Function GetItem(id As String) As ResultCenterItem
            ValidateId(id)
            SyncLock _syncRoot
                ' Matching ignores case because ValidateId also accepts upper-case hex.
                Return ReadItems(LoadIndex()).FirstOrDefault(Function(item) String.Equals(item.Id, id, StringComparison.OrdinalIgnoreCase))
            End SyncLock
        End Function

        Public Function Download(id As String) As ResultCenterDownload
            ValidateId(id)
            SyncLock _syncRoot
                Dim item = ReadItems(LoadIndex()).FirstOrDefault(Function(candidate) String.Equals(candidate.Id, id, StringComparison.OrdinalIgnoreCase))
                ' An id absent from the index gives Nothing, while an indexed id whose file is
                ' gone or altered throws, so callers can tell the two apart.
                If item Is Nothing Then Return Nothing
                Dim artifactPath = GetArtifactPath(item.Id, item.Format)
                If Not File.Exists(artifactPath) Then Throw New FileNotFoundException("Result artifact is missing.")
                Dim content = File.ReadAllBytes(artifactPath)
                ' The whole file is read into memory, then checked against the length and hash
                ' that Save recorded.
                If content.Length <> item.SizeBytes OrElse Not String.Equals(ComputeSha256(content), item.Sha256, StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidDataException("Result artifact integrity validation failed.")
                End If
                Return New ResultCenterDownload() With {
                    .Item = item,
                    .Content = content
                }
            End SyncLock
        End Function

        Public Function Delete(id As String) As Boolean
            ValidateId(id)
            ' Stored ids are lower-case, as Guid "N" writes them.
            id = id.ToLowerInvariant()
            SyncLock _syncRoot
                Dim document = LoadIndex()
                Dim node = document.SelectSingleNode("/ResultCenter/Result[@id=" & XPathLiteral(id) & "]")
                If node Is Nothing Then Return False
                Dim format = If(node.Attributes("format")?.Value, "json")
                ' The path is resolved before the node is removed, so an invalid stored format
                ' throws with the index unchanged.
                Dim artifactPath = GetArtifactPath(id, format)
                node.ParentNode.RemoveChild(node)
                XmlFileHelper.SaveXmlDocumentAtomic(document, _indexPath)
                ' If the index save throws, both the entry and its file remain.
                If File.Exists(artifactPath) Then File.Delete(artifactPath)
                Return True
            End SyncLock
        End Function

        ''' <summary>
        ''' referenceUtc is converted to UTC first, and the index is rewritten even when nothing
        ''' expires.
        ''' </summary>
        Public Sub ApplyRetention(referenceUtc As DateTime)
            SyncLock _syncRoot
                Dim document = LoadIndex()
                Dim expired = SelectExpired(document, referenceUtc.ToUniversalTime())
                XmlFileHelper.SaveXmlDocumentAtomic(document, _indexPath)
                DeleteArtifacts(expired)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Removes expired Result nodes from doc in place and returns each removed id with its
        ''' format, so the caller can save before deleting files. The first pass drops entries older
        ''' than referenceUtc minus _retentionDays. The second pass lets each request key, ignoring
        ''' case, keep only its _maxPerRequest newest survivors; with a cap of 50 and 52 survivors,
        ''' the two oldest go.
        ''' </summary>
        Private Function SelectExpired(doc As XmlDocument, referenceUtc As DateTime) As List(Of Tuple(Of String, String))
            Dim items = ReadItems(doc)
            Dim retentionCutoff = referenceUtc.AddDays(-_retentionDays)
            ' Unparsable createdUtc values become DateTime.MinValue, so such entries always fall
            ' before the cutoff.
            Dim remove = New HashSet(Of String)(items.
                Where(Function(item) ParseUtc(item.CreatedUtc) < retentionCutoff).
                Select(Function(item) item.Id), StringComparer.OrdinalIgnoreCase)

            For Each group In items.Where(Function(item) Not remove.Contains(item.Id)).GroupBy(Function(item) item.RequestKey, StringComparer.OrdinalIgnoreCase)
                For Each item In group.OrderByDescending(Function(candidate) ParseUtc(candidate.CreatedUtc)).Skip(_maxPerRequest)
                    remove.Add(item.Id)
                Next
            Next

            Dim expired As New List(Of Tuple(Of String, String))()
            For Each id In remove
                Dim node = doc.SelectSingleNode("/ResultCenter/Result[@id=" & XPathLiteral(id) & "]")
                If node IsNot Nothing Then
                    Dim format = If(node.Attributes("format")?.Value, "json")
                    expired.Add(Tuple.Create(id, format))
                    node.ParentNode.RemoveChild(node)
                End If
            Next
            Return expired
        End Function

        ''' <summary>
        ''' A missing file is skipped, and any error, including an invalid stored id or format, is
        ''' logged and the loop continues.
        ''' </summary>
        Private Sub DeleteArtifacts(expired As IEnumerable(Of Tuple(Of String, String)))
            For Each item In expired
                Try
                    Dim path = GetArtifactPath(item.Item1, item.Item2)
                    If File.Exists(path) Then File.Delete(path)
                Catch ex As Exception
                    Logger.Log.Warn("ResultCenterStore: unable to remove an expired artifact.", ex)
                End Try
            Next
        End Sub

        Private Function LoadIndex() As XmlDocument
            Directory.CreateDirectory(_root)
            ' With no index file yet, an empty ResultCenter document is returned; nothing is
            ' written until an operation saves it.
            If Not File.Exists(_indexPath) Then
                Dim empty = New XmlDocument()
                empty.LoadXml("<?xml version=""1.0"" encoding=""utf-8""?><ResultCenter />")
                Return empty
            End If

            ' The character cap comes from OperationalSettings, called with 16 MiB, 1 KiB and 1
            ' GiB; an index file larger than the cap makes Load throw.
            Dim maximumCharacters = OperationalSettings.GetLong("ResultCenter", "MaximumIndexCharacters", 16L * 1024L * 1024L, 1024L, 1024L * 1024L * 1024L)
            ' DTDs are prohibited and no resolver is set, so loading the index pulls in no
            ' external entities or documents.
            Dim settings As New XmlReaderSettings() With {
                .DtdProcessing = DtdProcessing.Prohibit,
                .XmlResolver = Nothing,
                .MaxCharactersInDocument = maximumCharacters
            }
            Dim document As New XmlDocument() With {.XmlResolver = Nothing}
            Using reader = XmlReader.Create(_indexPath, settings)
                document.Load(reader)
            End Using
            If document.DocumentElement Is Nothing OrElse document.DocumentElement.Name <> "ResultCenter" Then
                Throw New InvalidDataException("Result center index is invalid.")
            End If
            Return document
        End Function

        Private Shared Function ReadItems(doc As XmlDocument) As List(Of ResultCenterItem)
            Dim results As New List(Of ResultCenterItem)()
            ' Missing attributes take defaults and unparsable numbers become 0, so a damaged entry
            ' still lists; its empty sha256, though, would fail Download's check.
            For Each node As XmlNode In doc.SelectNodes("/ResultCenter/Result")
                Dim rowCount As Integer
                Dim sizeBytes As Long
                Integer.TryParse(node.Attributes("rowCount")?.Value, rowCount)
                Long.TryParse(node.Attributes("sizeBytes")?.Value, sizeBytes)
                results.Add(New ResultCenterItem() With {
                    .Id = If(node.Attributes("id")?.Value, String.Empty),
                    .RequestKey = If(node.Attributes("requestKey")?.Value, String.Empty),
                    .RequestTitle = If(node.Attributes("requestTitle")?.Value, String.Empty),
                    .CreatedUtc = If(node.Attributes("createdUtc")?.Value, String.Empty),
                    .RowCount = rowCount,
                    .Format = If(node.Attributes("format")?.Value, "json"),
                    .FileName = If(node.Attributes("fileName")?.Value, String.Empty),
                    .ContentType = If(node.Attributes("contentType")?.Value, "application/octet-stream"),
                    .SizeBytes = sizeBytes,
                    .Sha256 = If(node.Attributes("sha256")?.Value, String.Empty)
                })
            Next
            Return results
        End Function

        Private Shared Function ToXml(doc As XmlDocument, item As ResultCenterItem) As XmlElement
            Dim node = doc.CreateElement("Result")
            SetAttribute(node, "id", item.Id)
            SetAttribute(node, "requestKey", item.RequestKey)
            SetAttribute(node, "requestTitle", item.RequestTitle)
            SetAttribute(node, "createdUtc", item.CreatedUtc)
            SetAttribute(node, "rowCount", item.RowCount.ToString(CultureInfo.InvariantCulture))
            SetAttribute(node, "format", item.Format)
            SetAttribute(node, "fileName", item.FileName)
            SetAttribute(node, "contentType", item.ContentType)
            SetAttribute(node, "sizeBytes", item.SizeBytes.ToString(CultureInfo.InvariantCulture))
            SetAttribute(node, "sha256", item.Sha256)
            Return node
        End Function

        Private Shared Sub SetAttribute(node As XmlElement, name As String, value As String)
            node.SetAttribute(name, If(value, String.Empty))
        End Sub

        ''' <summary>
        ''' The resolved path must start with the artifacts root plus a trailing separator, so a
        ''' sibling folder such as artifacts2 is not treated as inside it.
        ''' </summary>
        Private Function GetArtifactPath(id As String, format As String) As String
            ValidateId(id)
            Dim normalizedFormat = If(format, "json").Trim().ToLowerInvariant()
            If Not {"csv", "xml", "json", "txt", "html", "xlsx", "pdf"}.Contains(normalizedFormat) Then Throw New InvalidDataException("Stored result format is invalid.")
            Dim artifactPath = Path.GetFullPath(Path.Combine(_artifactsRoot, id & "." & normalizedFormat))
            Dim root = Path.GetFullPath(_artifactsRoot).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            If Not artifactPath.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then Throw New SecurityException("Result artifact path escapes its configured root.")
            Return artifactPath
        End Function

        Private Shared Sub ValidateId(id As String)
            Dim parsed As Guid
            ' Accepts exactly 32 hex digits in Guid "N" form, in either case; null and anything
            ' else throw.
            If String.IsNullOrWhiteSpace(id) OrElse id.Length <> 32 OrElse Not Guid.TryParseExact(id, "N", parsed) Then Throw New ArgumentException("Result identifier is invalid.", NameOf(id))
        End Sub

        Private Shared Function ComputeSha256(content As Byte()) As String
            Using sha As SHA256 = SHA256.Create()
                ' Produces 64 lower-case hex characters, the form stored in the sha256 attribute.
                Return BitConverter.ToString(sha.ComputeHash(content)).Replace("-", String.Empty).ToLowerInvariant()
            End Using
        End Function

        Private Shared Function ParseUtc(value As String) As DateTime
            Dim parsed As DateTime
            ' RoundtripKind reads the "o" strings written by Save as UTC; values that cannot be
            ' parsed yield DateTime.MinValue.
            If DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, parsed) Then Return parsed.ToUniversalTime()
            Return DateTime.MinValue
        End Function

        Private Shared Function XPathLiteral(value As String) As String
            ' Wraps the value in single quotes, or in double quotes with any double quotes dropped
            ' when it contains an apostrophe.
            If Not value.Contains("'") Then Return "'" & value & "'"
            Return """" & value.Replace("""", String.Empty) & """"
        End Function
    End Class
End Namespace
