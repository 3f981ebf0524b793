' Turns files dropped in a configured folder into one result table and hands it to the request's
' tabular delivery. For move-only requests it just archives the files and emails their names.
' Execute checks the source folder against a configured root and the archive folder against the
' source folder, then picks settled files oldest first. ReadFile sends each file by format to a
' delimited, JSON, XML, xlsx or xls reader, and MergeTable stacks later tables onto the first.
' ArchiveFiles moves the batch only after delivery reports success, so a failed run leaves the
' files to be picked up again.
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports ClosedXML.Excel

Public Class FileRequestSourceHandler
    Implements IRequestSourceHandler

    ''' <summary>
    ''' Key under which the registry resolves this handler, matched without regard to case.
    ''' </summary>
    Public ReadOnly Property SourceType As String Implements IRequestSourceHandler.SourceType
        Get
            Return "file"
        End Get
    End Property

    Public ReadOnly Property RequiresDatabaseConnection As Boolean Implements IRequestSourceHandler.RequiresDatabaseConnection
        Get
            Return False
        End Get
    End Property

    Public Function Execute(request As DataRequest, context As RequestExecutionContext) As Boolean Implements IRequestSourceHandler.Execute
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        ' The source folder comes back absolute with one trailing separator, which lets the
        ' archive prefix check below compare plain strings.
        Dim sourcePath As String = ResolveAllowedFolder(request.SourceFolder)
        Dim pattern As String = If(String.IsNullOrWhiteSpace(request.FilePattern), "*.*", request.FilePattern)
        ' A pattern such as ..\*.csv would let the search leave the source folder, so any
        ' directory separator in it is rejected.
        If pattern.IndexOfAny({Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar}) >= 0 Then Throw New System.Security.SecurityException("File pattern cannot contain a directory path.")
        If String.IsNullOrWhiteSpace(request.ArchiveFolder) Then Throw New InvalidOperationException("Archive folder is required for file sources.")
        ' This is an exact, case-sensitive match: only lower-case "prefix" or "suffix" pass, and
        ' ArchiveFiles relies on that value to place the timestamp.
        If Not {"prefix", "suffix"}.Contains(request.ArchiveTimestampPosition) Then Throw New InvalidOperationException("Invalid archive timestamp position.")
        ' A relative archive name resolves under the source folder, so source C:\in\ with
        ' ArchiveFolder "done" gives C:\in\done\. An absolute ArchiveFolder replaces the source in
        ' Path.Combine and fails the check below unless it lies beneath.
        Dim archivePath As String = Path.GetFullPath(Path.Combine(sourcePath, request.ArchiveFolder)).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        ' Equality is refused too, since an archive that is the source folder would put moved
        ' files back into the next run's search.
        If Not archivePath.StartsWith(sourcePath, StringComparison.OrdinalIgnoreCase) OrElse archivePath.Equals(sourcePath, StringComparison.OrdinalIgnoreCase) Then Throw New System.Security.SecurityException("Archive folder must be below the source folder.")
        ' Created before any file is read, so a bad archive location stops the run before anything
        ' is delivered.
        Directory.CreateDirectory(archivePath)
        ' Skip unsettled files still being written by another process.
        Dim ageSeconds As Integer = OperationalSettings.GetInteger("FileSources", "MinimumFileAgeSeconds", 60, 0, 86400)
        ' Example: with 60 seconds, a file last written 30 seconds before this run is left for a
        ' later run.
        Dim eligibleBefore = DateTime.UtcNow.AddSeconds(-ageSeconds)
        ' Only the top level is searched. Ordering by oldest write time, then by name, gives a
        ' stable order both for merging rows and for archiving.
        Dim orderedFiles = Directory.GetFiles(sourcePath, pattern, SearchOption.TopDirectoryOnly).Select(Function(path) New FileInfo(path)).Where(Function(info) info.LastWriteTimeUtc <= eligibleBefore).OrderBy(Function(info) info.LastWriteTimeUtc).ThenBy(Function(info) info.Name, StringComparer.OrdinalIgnoreCase).ToList
        If orderedFiles.Count = 0 Then
            Logger.Log.Info("File source: no new file for request [" & request.RequestKey & "] pattern [" & pattern & "]")
            ' An empty folder counts as a successful run, not a failure.
            Return True
        End If
        If request.MoveOnly Then
            If String.IsNullOrWhiteSpace(request.EmailTO) Then Throw New InvalidOperationException("Move-only file requests require an email recipient.")
            ' Boolean.Parse throws unless the setting's text is true or false.
            If Not Boolean.Parse(Settings.GetConfigXML("Email/Enabled").Value) Then Throw New InvalidOperationException("Email must be enabled for move-only file requests.")
            Dim oRunDate As DateTime = DateTime.Now
            For Each sourceFile In orderedFiles
                ' Opening each file with FileShare.None and closing it at once throws an
                ' IOException if another process still holds any of them open. This happens before
                ' anything is moved.
                Using oStream = New FileStream(sourceFile.FullName, FileMode.Open, FileAccess.Read, FileShare.None) : End Using
            Next
            ' In this path files are archived before the email is sent. The list below uses the
            ' FileInfo names, which still hold the original names after the move.
            ArchiveFiles(orderedFiles, archivePath, request.ArchiveTimestampPosition, request.RequestKey)
            Dim oFileItems As New StringBuilder
            oFileItems.Append("<p>" & oRunDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "</p><ul>")
            For Each sourceFile As FileInfo In orderedFiles
                ' Names are HTML-encoded because they go straight into the message body markup.
                oFileItems.Append("<li>" & WebUtility.HtmlEncode(sourceFile.Name) & "</li>")
            Next
            oFileItems.Append("</ul>")
            GlobalUtility.SendApplicationEmail(request.EmailFROM, request.EmailTO, request.EmailCC, request.EmailBCC, request.Title, oFileItems.ToString(), Nothing, "", "application/octet-stream")
            Return True
        End If
        Dim data As DataTable = Nothing
        For Each currentFile In orderedFiles
            ' Cancellation is checked only between files, so a file whose read has started is
            ' finished first.
            context.CancellationToken.ThrowIfCancellationRequested()
            Dim initialLength As Long = currentFile.Length, initialWriteTime As DateTime = currentFile.LastWriteTimeUtc
            ' Accept each anchor file only when its bytes remain stable.
            Using stream = New FileStream(currentFile.FullName, FileMode.Open, FileAccess.Read, FileShare.Read)
                ' ReadFile opens the file again by path. The stream held here shares read access
                ' only, which keeps writers out while the file is read.
                Dim fileData = ReadFile(currentFile.FullName, request.FileFormat, request.TransformationDefinition)
                ' The first file's table is copied and later ones are merged into that copy by
                ' column name, so files with differing headers still end up in one table.
                If data Is Nothing Then data = fileData.Tables(0).Copy() Else MergeTable(data, fileData.Tables(0))
            End Using
            currentFile.Refresh()
            ' Any change aborts the whole run with nothing delivered or archived, so every file is
            ' read again next time.
            If currentFile.Length <> initialLength OrElse currentFile.LastWriteTimeUtc <> initialWriteTime Then Throw New IOException("Source file changed during reading: " & currentFile.FullName)
        Next
        If data Is Nothing Then data = New DataTable("row")
        ' The delivery receives a table named "row" inside a DataSet named "RESULT", whatever name
        ' the reader gave it.
        data.TableName = "row"
        Dim result As New DataSet("RESULT")
        result.Tables.Add(data)
        ' A False result leaves every file in place for the next run.
        Dim executed As Boolean = request.ExecuteTabularSourceHandler(result)
        If executed Then
            ' Tabular providers perform archive only after their delivery succeeds.
            ArchiveFiles(orderedFiles, archivePath, request.ArchiveTimestampPosition, request.RequestKey)
        End If
        Return executed
    End Function

    ''' <summary>
    ''' The configured root and the requested folder both have environment variables expanded, are
    ''' made absolute and end with one separator. The prefix test therefore matches whole folder
    ''' names: root C:\data\ accepts C:\data\in\ but not C:\data2\.
    ''' </summary>
    Private Shared Function ResolveAllowedFolder(value As String) As String
        ' The null-conditional and the concatenation turn a missing setting node into a blank
        ' string, which the next line rejects.
        Dim root As String = Settings.GetConfigXML("FileSources/AllowedRoot")?.Value & ""
        If String.IsNullOrWhiteSpace(root) Then Throw New InvalidOperationException("FileSources/AllowedRoot must be configured by IT.")
        Dim allowedRoot As String = Path.GetFullPath(Environment.ExpandEnvironmentVariables(root)).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim resolved As String = Path.GetFullPath(Environment.ExpandEnvironmentVariables(If(value, String.Empty))).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        If Not resolved.StartsWith(allowedRoot, StringComparison.OrdinalIgnoreCase) Then Throw New System.Security.SecurityException("File source folder is outside FileSources/AllowedRoot.")
        ' The source folder must already exist; unlike the archive folder, it is never created.
        If Not Directory.Exists(resolved) Then Throw New DirectoryNotFoundException("File source folder does not exist.")
        Return resolved
    End Function

    Private Shared Function ReadFile(filePath As String, configuredFormat As String, transformationDefinition As String) As DataSet
        ' An explicit FileFormat wins over the extension, and both are lower-cased, so data.CSV
        ' with no format configured reads as csv.
        Dim format As String = If(String.IsNullOrWhiteSpace(configuredFormat), Path.GetExtension(filePath).TrimStart("."c), configuredFormat).ToLowerInvariant()
        Select Case format
            Case "csv", "txt"
                ' "txt" means tab-separated and "csv" means comma-separated.
                Return ReadDelimited(filePath, If(format = "txt", ControlChars.Tab, ","c))
            Case "json"
                Return Transformations.DataTransformationEngine.JsonToDataSet(File.ReadAllText(filePath), transformationDefinition)
            Case "xml"
                Dim xml As New DataSet("RESULT")
                xml.ReadXml(filePath)
                ' An XML file that yields no tables still gives an empty "row" table. When ReadXml
                ' infers several tables, only the first is renamed, and Execute uses only
                ' Tables(0).
                If xml.Tables.Count = 0 Then xml.Tables.Add(New DataTable("row")) Else xml.Tables(0).TableName = "row"
                Return xml
            Case "xlsx"
                Return ReadWorkbook(filePath)
            Case "xls"
                Return ReadLegacyWorkbook(filePath)
            Case Else
                Throw New NotSupportedException("File source format '" & format & "' is not supported.")
        End Select
    End Function

    ''' <summary>
    ''' The first line gives the column names and every later line is one row. Each physical line is
    ''' one record, so a quoted value containing a line break is split across rows.
    ''' </summary>
    Private Shared Function ReadDelimited(path As String, delimiter As Char) As DataSet
        Dim lines = File.ReadAllLines(path)
        Dim table As New DataTable("row")
        If lines.Length > 0 Then
            Dim headers = ParseDelimitedLine(lines(0), delimiter)
            For index As Integer = 0 To headers.Count - 1
                ' Blank headers become Column plus their 1-based position, and a repeated name
                ' gets "_" plus that position: headers ID,,ID give ID, Column2 and ID_3.
                Dim columnName As String = If(String.IsNullOrWhiteSpace(headers(index)), "Column" & (index + 1), headers(index))
                If table.Columns.Contains(columnName) Then columnName &= "_" & CStr(index + 1)
                table.Columns.Add(columnName)
            Next
            For lineIndex As Integer = 1 To lines.Length - 1
                Dim values = ParseDelimitedLine(lines(lineIndex), delimiter)
                Dim row = table.NewRow()
                ' Values beyond the header count are dropped, and a short line leaves its trailing
                ' columns null.
                For column As Integer = 0 To Math.Min(values.Count, table.Columns.Count) - 1
                    row(column) = values(column)
                Next
                table.Rows.Add(row)
            Next
        End If
        Dim result As New DataSet("RESULT")
        result.Tables.Add(table)
        Return result
    End Function

    ''' <summary>
    ''' Splits one line on the delimiter only outside double quotes. Quotes toggle quoted mode and
    ''' are not kept, while a doubled quote inside quotes gives one literal quote: a,"b,""c""",d
    ''' yields a, b,"c" and d. An empty line yields one empty value, and a trailing delimiter yields
    ''' a trailing empty value.
    ''' </summary>
    Private Shared Function ParseDelimitedLine(line As String, delimiter As Char) As List(Of String)
        Dim values As New List(Of String)
        Dim current As New StringBuilder
        Dim quoted As Boolean
        For index As Integer = 0 To line.Length - 1
            Dim character As Char = line(index)
            If character = ControlChars.Quote Then
                If quoted AndAlso index + 1 < line.Length AndAlso line(index + 1) = ControlChars.Quote Then
                    ' The index is also advanced past the second quote of the pair.
                    current.Append(character) : index += 1
                Else
                    quoted = Not quoted
                End If
            ElseIf character = delimiter AndAlso Not quoted Then
                values.Add(current.ToString()) : current.Clear()
            Else
                current.Append(character)
            End If
        Next
        ' The last field has no delimiter after it, so it is added here.
        values.Add(current.ToString())
        Return values
    End Function

    ''' <summary>
    ''' Reads only the first worksheet, taking the first used row as the header and every later used
    ''' row as data.
    ''' </summary>
    Private Shared Function ReadWorkbook(path As String) As DataSet
        Dim table As New DataTable("row")
        Using workbook As New XLWorkbook(path)
            ' RangeUsed is Nothing for an empty sheet, which yields a table with no columns.
            Dim usedRange = workbook.Worksheets.First().RangeUsed()
            If usedRange IsNot Nothing Then
                For Each cell In usedRange.FirstRow().Cells()
                    Dim columnName As String = cell.GetString()
                    ' The fallback name uses the worksheet column number, not the position within
                    ' the used range, so a blank header in column C becomes Column3.
                    If String.IsNullOrWhiteSpace(columnName) Then columnName = "Column" & cell.Address.ColumnNumber
                    ' A repeated header takes its column number, as in ReadDelimited: a second "ID" in
                    ' column E becomes "ID_5".
                    If table.Columns.Contains(columnName) Then columnName &= "_" & cell.Address.ColumnNumber
                    table.Columns.Add(columnName)
                Next
                ' Skip(1) drops the header row, and RowsUsed leaves out rows without content.
                For Each sourceRow In usedRange.RowsUsed().Skip(1)
                    Dim row = table.NewRow()
                    For index As Integer = 1 To table.Columns.Count
                        ' Cell(index) counts from the used range's first column, so values line up
                        ' with headers even when the range starts to the right of column A.
                        ' GetFormattedString gives the text as displayed rather than the raw
                        ' value.
                        row(index - 1) = sourceRow.Cell(index).GetFormattedString(Nothing)
                    Next
                    table.Rows.Add(row)
                Next
            End If
        End Using
        Dim result As New DataSet("RESULT")
        result.Tables.Add(table)
        Return result
    End Function

    ''' <summary>
    ''' ClosedXML opens only Open XML packages, so the binary .xls format is read with
    ''' ExcelDataReader, with the header and row rules of ReadWorkbook.
    ''' </summary>
    Private Shared Function ReadLegacyWorkbook(path As String) As DataSet
        Dim table As New DataTable("row")
        ' The first row the reader returns is taken as the header row.
        Using stream = File.OpenRead(path), reader = ExcelDataReader.ExcelReaderFactory.CreateBinaryReader(stream)
            If reader.Read() Then
                For index As Integer = 0 To reader.FieldCount - 1
                    Dim columnName As String = Convert.ToString(reader.GetValue(index))
                    ' Here, unlike in ReadWorkbook, the fallback number is the 1-based position
                    ' within the row the reader returns.
                    If String.IsNullOrWhiteSpace(columnName) Then columnName = "Column" & (index + 1)
                    If table.Columns.Contains(columnName) Then columnName &= "_" & (index + 1)
                    table.Columns.Add(columnName)
                Next
                While reader.Read()
                    Dim row = table.NewRow()
                    For index As Integer = 0 To table.Columns.Count - 1
                        ' Convert.ToString gives an empty string for null and DBNull, which the
                        ' emptiness test below relies on.
                        row(index) = Convert.ToString(reader.GetValue(index))
                    Next
                    ' Rows whose values are all empty are dropped, which matches RowsUsed leaving
                    ' blank rows out in ReadWorkbook.
                    If row.ItemArray.Any(Function(value) Not String.IsNullOrEmpty(CStr(value))) Then table.Rows.Add(row)
                End While
            End If
        End Using
        Dim result As New DataSet("RESULT")
        result.Tables.Add(table)
        Return result
    End Function

    ''' <summary>
    ''' Adds any column the target lacks as a string column, then copies each source row by column
    ''' name. Target columns the source lacks stay null in the new rows, and earlier rows stay null
    ''' in newly added columns.
    ''' </summary>
    Private Shared Sub MergeTable(target As DataTable, source As DataTable)
        For Each column As DataColumn In source.Columns
            If Not target.Columns.Contains(column.ColumnName) Then target.Columns.Add(column.ColumnName)
        Next
        For Each sourceRow As DataRow In source.Rows
            Dim targetRow = target.NewRow()
            For Each column As DataColumn In source.Columns
                targetRow(column.ColumnName) = sourceRow(column)
            Next
            target.Rows.Add(targetRow)
        Next
    End Sub

    ''' <summary>
    ''' One timestamp, taken once, is shared by every file in the batch and joined to the base name
    ''' with a hyphen. With suffix, orders.csv becomes orders-&lt;stamp&gt;.csv; if that exists, it
    ''' becomes orders-&lt;stamp&gt;-001.csv, then -002, and so on.
    ''' </summary>
    Private Shared Sub ArchiveFiles(files As IEnumerable(Of FileInfo), archive As String, position As String, requestKey As String)
        Dim oRunDate As DateTime = DateTime.Now
        Dim stamp As String = oRunDate.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture)
        For Each sourceFile In files
            Try
                Dim name As String = If(position = "suffix", Path.GetFileNameWithoutExtension(sourceFile.Name) & "-" & stamp, stamp & "-" & Path.GetFileNameWithoutExtension(sourceFile.Name))
                Dim destination As String = Path.Combine(archive, name & sourceFile.Extension)
                Dim duplicate As Integer
                While File.Exists(destination)
                    duplicate += 1 : destination = Path.Combine(archive, name & "-" & duplicate.ToString("D3", CultureInfo.InvariantCulture) & sourceFile.Extension)
                End While
                File.Move(sourceFile.FullName, destination)  ' Move source to archive.
            Catch ex As Exception
                ' The error is logged and rethrown, so the remaining files are not moved, while
                ' those already moved stay in the archive.
                Logger.Log.Error("File source archive failed after delivery. RequestKey=[" & requestKey & "] File=[" & sourceFile.FullName & "] Archive=[" & archive & "]. Delivery may be repeated.", ex)
                Throw
            End Try
        Next
    End Sub
End Class
