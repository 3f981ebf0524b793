' Turns the first table of a DataSet into a file in one of seven formats (CSV, XML, JSON,
' tab-separated text, HTML, XLSX or PDF) and returns the bytes, a timestamped file name and a MIME
' type. Build is the only public entry point. It normalises the format, makes a file-name-safe
' base from the title, and hands off to one private converter per format. Every converter reads
' only Tables(0). CSV, XML, text, HTML and PDF pass cells through CellText, which turns nulls into
' empty text. JSON keeps nulls as JSON null, and XLSX leaves those cells blank. The shared
' constructor sets up PDFsharp fonts once, with the nested resolver as the fallback.
Imports System.IO
Imports System.Net
Imports System.Security
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports ClosedXML.Excel
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.Rendering
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Output
    Public NotInheritable Class RequestAttachmentBuilder

        ''' <summary>
        ''' The private constructor blocks instances, because every member is shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' PDFsharp's core build brings no fonts: Windows fonts serve under Windows, DejaVu Sans
        ''' (Debian's fonts-dejavu-core) elsewhere. Set once, before the first PDF is rendered.
        ''' </summary>
        Shared Sub New()
            PdfSharp.Fonts.GlobalFontSettings.UseWindowsFontsUnderWindows = True
            ' The fallback is only assigned when none exists, so a resolver installed earlier in
            ' the process is kept.
            If PdfSharp.Fonts.GlobalFontSettings.FallbackFontResolver Is Nothing Then PdfSharp.Fonts.GlobalFontSettings.FallbackFontResolver = New DejaVuFontResolver()
        End Sub

        ''' <summary>
        ''' Returns Nothing for a null dataset, a dataset with no tables, a blank format or an
        ''' unknown format, so callers must check for it. Item1 holds the file bytes, Item2 the file
        ''' name and Item3 the content type.
        ''' </summary>
        Public Shared Function Build(data As DataSet, format As String, title As String) As Tuple(Of Byte(), String, String)
            ' A table with columns but no rows still passes this check and produces header-only
            ' output.
            If data Is Nothing OrElse data.Tables.Count = 0 OrElse String.IsNullOrWhiteSpace(format) Then Return Nothing

            Dim baseName As String = If(String.IsNullOrWhiteSpace(title), "Data", title)
            ' Replaces characters that are not allowed in Windows file names, so "Sales/Q1:
            ' Report" becomes "Sales_Q1_ Report".
            Dim safeBase As String = Regex.Replace(baseName, "[\\/:*?""<>|]", "_")
            ' Uses local time, and the time part uses hyphens instead of colons so the name stays
            ' valid.
            Dim timestampedBase As String = safeBase & " - " & DateTime.Now.ToString("yyyy-MM-dd HH-mm-ss")

            Select Case format.Trim().ToLowerInvariant()
                Case "csv"
                    Return Tuple.Create(ToCsv(data), timestampedBase & ".csv", "text/csv")
                Case "xml"
                    Return Tuple.Create(ToXml(data), timestampedBase & ".xml", "application/xml")
                Case "json"
                    Return Tuple.Create(ToJson(data), timestampedBase & ".json", "application/json")
                Case "txt"
                    Return Tuple.Create(ToText(data), timestampedBase & ".txt", "text/plain")
                Case "html"
                    ' HTML, XLSX and PDF receive the unsanitised title for display. Only the file
                    ' name uses the sanitised base.
                    Return Tuple.Create(ToHtml(data, baseName), timestampedBase & ".html", "text/html")
                ' "xls" also produces an OpenXML workbook, so the extension and MIME type are
                ' those of .xlsx.
                Case "xlsx", "xls"
                    Return Tuple.Create(ToXlsx(data, baseName), timestampedBase & ".xlsx", "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
                Case "pdf"
                    Return Tuple.Create(ToPdf(data, baseName), timestampedBase & ".pdf", "application/pdf")
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Non-null values are converted with ToString, so dates and numbers follow the current
        ''' culture's formatting.
        ''' </summary>
        Private Shared Function CellText(row As DataRow, index As Integer) As String
            If row(index) Is Nothing OrElse row(index) Is DBNull.Value Then Return ""
            Return row(index).ToString()
        End Function

        ''' <summary>
        ''' Wraps a field in quotes only when it holds a comma, quote, CR or LF, and doubles any
        ''' inner quotes, so He said "hi" is written as "He said ""hi""".
        ''' </summary>
        Private Shared Function QuoteCsv(value As String) As String
            value = If(value, "")
            If value.Contains(",") OrElse value.Contains("""") OrElse value.Contains(vbCr) OrElse value.Contains(vbLf) Then
                Return """" & value.Replace("""", """""") & """"
            End If
            Return value
        End Function

        Private Shared Function ToCsv(data As DataSet) As Byte()
            Dim table As DataTable = data.Tables(0)
            Dim csv As New StringBuilder()
            ' The header row goes through the same quoting as the data.
            csv.AppendLine(String.Join(",", table.Columns.Cast(Of DataColumn)().[Select](Function(column) QuoteCsv(column.ColumnName))))
            For Each row As DataRow In table.Rows
                csv.AppendLine(String.Join(",", Enumerable.Range(0, table.Columns.Count).Select(Function(index) QuoteCsv(CellText(row, index)))))
            Next
            ' Encoding.UTF8.GetBytes writes no byte-order mark.
            Return Encoding.UTF8.GetBytes(csv.ToString())
        End Function

        Private Shared Function ToXml(data As DataSet) As Byte()
            Dim table As DataTable = data.Tables(0)
            ' The XML is built as text. The declaration's utf-8 matches the encoding used for the
            ' bytes at the end.
            Dim xml As New StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & "<Result>" & vbCrLf)
            For Each row As DataRow In table.Rows
                xml.Append("  <Row>")
                For index As Integer = 0 To table.Columns.Count - 1
                    ' Makes column names legal as element names, so "Order Id" becomes
                    ' "Order_x0020_Id".
                    Dim columnName As String = XmlConvert.EncodeLocalName(table.Columns(index).ColumnName)
                    ' Escapes markup characters in values. Null cells become empty elements.
                    xml.Append("<" & columnName & ">" & SecurityElement.Escape(CellText(row, index)) & "</" & columnName & ">")
                Next
                xml.AppendLine("</Row>")
            Next
            xml.AppendLine("</Result>")
            Return Encoding.UTF8.GetBytes(xml.ToString())
        End Function

        Private Shared Function ToJson(data As DataSet) As Byte()
            Dim table As DataTable = data.Tables(0)
            Dim array As New JArray()
            For Each row As DataRow In table.Rows
                Dim record As New JObject()
                For index As Integer = 0 To table.Columns.Count - 1
                    ' FromObject keeps native value types, so numbers, booleans and dates stay
                    ' typed in the JSON rather than becoming strings.
                    record(table.Columns(index).ColumnName) = If(row.IsNull(index), JValue.CreateNull(), JToken.FromObject(row(index)))
                Next
                array.Add(record)
            Next
            Return Encoding.UTF8.GetBytes(array.ToString(Newtonsoft.Json.Formatting.Indented))
        End Function

        Private Shared Function ToText(data As DataSet) As Byte()
            Dim table As DataTable = data.Tables(0)
            Dim text As New StringBuilder()
            ' Columns are separated by tabs with no quoting, so any tab or line break inside a
            ' value is written out unchanged.
            text.AppendLine(String.Join(vbTab, table.Columns.Cast(Of DataColumn)().[Select](Function(column) column.ColumnName)))
            For Each row As DataRow In table.Rows
                text.AppendLine(String.Join(vbTab, Enumerable.Range(0, table.Columns.Count).Select(Function(index) CellText(row, index))))
            Next
            Return Encoding.UTF8.GetBytes(text.ToString())
        End Function

        Private Shared Function ToHtml(data As DataSet, title As String) As Byte()
            Dim table As DataTable = data.Tables(0)
            Dim html As New StringBuilder()
            ' The title is HTML-encoded here and in the heading, just as every header and cell is.
            html.AppendLine("<!DOCTYPE html><html><head><meta charset=""utf-8""/><title>" & WebUtility.HtmlEncode(title) & "</title>")
            html.AppendLine("<style>body{font-family:Arial,sans-serif;font-size:12px;}table{border-collapse:collapse;width:100%;}th,td{border:1px solid #ccc;padding:4px 8px;}th{background:#eee;}</style>")
            html.AppendLine("</head><body><h3>" & WebUtility.HtmlEncode(title) & "</h3><table><thead><tr>")
            For Each column As DataColumn In table.Columns
                html.Append("<th>" & WebUtility.HtmlEncode(column.ColumnName) & "</th>")
            Next
            html.AppendLine("</tr></thead><tbody>")
            For Each row As DataRow In table.Rows
                html.Append("<tr>")
                For index As Integer = 0 To table.Columns.Count - 1
                    html.Append("<td>" & WebUtility.HtmlEncode(CellText(row, index)) & "</td>")
                Next
                html.AppendLine("</tr>")
            Next
            html.AppendLine("</tbody></table></body></html>")
            Return Encoding.UTF8.GetBytes(html.ToString())
        End Function

        Private Shared Function ToXlsx(data As DataSet, title As String) As Byte()
            Dim table As DataTable = data.Tables(0)
            Using workbook As New XLWorkbook()
                ' Worksheet names are limited to 31 characters, so a longer title keeps only its
                ' first 31.
                Dim sheet As IXLWorksheet = workbook.Worksheets.Add(title.Substring(0, Math.Min(title.Length, 31)))
                For index As Integer = 0 To table.Columns.Count - 1
                    ' ClosedXML cells are 1-based. Row 1 holds the headers and data starts at row
                    ' 2.
                    sheet.Cell(1, index + 1).Value = table.Columns(index).ColumnName
                    sheet.Cell(1, index + 1).Style.Font.Bold = True
                    sheet.Cell(1, index + 1).Style.Fill.BackgroundColor = XLColor.LightGray
                Next
                For rowIndex As Integer = 0 To table.Rows.Count - 1
                    For columnIndex As Integer = 0 To table.Columns.Count - 1
                        Dim value As Object = table.Rows(rowIndex)(columnIndex)
                        Dim cell As IXLCell = sheet.Cell(rowIndex + 2, columnIndex + 1)
                        If value Is Nothing OrElse value Is DBNull.Value Then
                            ' DBNull becomes a truly blank cell rather than empty text.
                            cell.Value = Blank.Value
                        ElseIf TypeOf value Is Boolean Then
                            cell.Value = CBool(value)
                        ElseIf TypeOf value Is Date Then
                            cell.Value = CDate(value)
                            ' Gives date cells a fixed date-and-time display format.
                            cell.Style.NumberFormat.Format = "yyyy-mm-dd hh:mm:ss"
                        ElseIf TypeOf value Is Decimal OrElse TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Short Then
                            ' All listed numeric types are stored as Double, so a Decimal with
                            ' more significant digits than a Double holds loses precision. Types
                            ' not listed here, such as Byte or Guid, fall through to text.
                            cell.Value = Convert.ToDouble(value)
                        Else
                            cell.Value = value.ToString()
                        End If
                    Next
                Next
                ' Runs after every cell is filled so column widths fit the final contents.
                sheet.Columns().AdjustToContents()
                Using stream As New MemoryStream()
                    workbook.SaveAs(stream)
                    ' The bytes are copied before the workbook is disposed.
                    Return stream.ToArray()
                End Using
            End Using
        End Function

        Private Shared Function ToPdf(data As DataSet, title As String) As Byte()
            Dim table As DataTable = data.Tables(0)
            Dim document As New Document()
            document.Info.Title = title
            Dim section = document.AddSection()
            section.PageSetup.Orientation = Orientation.Landscape
            section.PageSetup.LeftMargin = Unit.FromCentimeter(1)
            section.PageSetup.RightMargin = Unit.FromCentimeter(1)
            section.PageSetup.TopMargin = Unit.FromCentimeter(1)
            section.PageSetup.BottomMargin = Unit.FromCentimeter(1)

            Dim titleParagraph = section.AddParagraph(title)
            titleParagraph.Format.Font.Bold = True
            titleParagraph.Format.Font.Size = 12
            titleParagraph.Format.SpaceAfter = Unit.FromCentimeter(0.3)

            Dim pdfTable = section.AddTable()
            pdfTable.Borders.Width = 0.5
            pdfTable.Format.Font.Size = 8

            Dim columnUnits As New List(Of Double)()
            Dim totalUnits As Double = 0

            ' Estimates each column's relative width from the character count of its header and of
            ' its values in the first 200 rows, clamped to 1–40. A longest value of 5 characters
            ' gives 5 units, and a 120-character value gives 40.
            For index As Integer = 0 To table.Columns.Count - 1
                Dim width As Integer = table.Columns(index).ColumnName.Length
                For rowIndex As Integer = 0 To Math.Min(table.Rows.Count, 200) - 1
                    width = Math.Max(width, CellText(table.Rows(rowIndex), index).Length)
                Next
                Dim units As Integer = Math.Max(1, Math.Min(40, width))
                columnUnits.Add(units)
                totalUnits += units
            Next

            Dim printableWidthPoints As Double = section.PageSetup.PageWidth.Point - section.PageSetup.LeftMargin.Point - section.PageSetup.RightMargin.Point
            ' Falls back to 600 points whenever page width minus margins comes out at zero or
            ' less.
            If printableWidthPoints <= 0 Then printableWidthPoints = 600
            ' Each column gets at least 45 points, or an equal share if that is smaller, and the
            ' remaining width is split by units. At 600 points with units 5, 10, 40 and 5 (total
            ' 60), the minimums use 180 and leave 420 extra. The widths become 80, 115, 325 and
            ' 80. With 20 columns the minimum is 30 and nothing is left over.
            Dim minimumWidthPoints As Double = Math.Min(45, printableWidthPoints / Math.Max(1, table.Columns.Count))
            Dim extraPoints As Double = Math.Max(0, printableWidthPoints - (table.Columns.Count * minimumWidthPoints))

            For index As Integer = 0 To table.Columns.Count - 1
                ' totalUnits is zero only when there are no columns, because every column adds at
                ' least 1 unit.
                pdfTable.AddColumn(Unit.FromPoint(minimumWidthPoints + If(totalUnits > 0, extraPoints * columnUnits(index) / totalUnits, 0)))
            Next

            Dim header = pdfTable.AddRow()
            ' The heading format repeats this row at the top of each page the table spans.
            header.HeadingFormat = True
            header.Shading.Color = Colors.LightGray
            header.Format.Font.Bold = True
            For index As Integer = 0 To table.Columns.Count - 1
                ' Cells can be addressed by index only because all columns were added above.
                header.Cells(index).AddParagraph(table.Columns(index).ColumnName)
            Next

            For Each row As DataRow In table.Rows
                Dim pdfRow = pdfTable.AddRow()
                For index As Integer = 0 To table.Columns.Count - 1
                    pdfRow.Cells(index).AddParagraph(CellText(row, index))
                Next
            Next

            Dim renderer As New PdfDocumentRenderer() With {.Document = document}
            renderer.RenderDocument()
            Using stream As New MemoryStream()
                ' False keeps the stream open so ToArray can still read it.
                renderer.PdfDocument.Save(stream, False)
                Return stream.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' Fallback resolver that serves the DejaVu Sans TrueType files from a fixed folder.
        ''' </summary>
        Private NotInheritable Class DejaVuFontResolver
            Implements PdfSharp.Fonts.IFontResolver
            Private Const FontFolder As String = "/usr/share/fonts/truetype/dejavu/"

            Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As PdfSharp.Fonts.FontResolverInfo Implements PdfSharp.Fonts.IFontResolver.ResolveTypeface
                ' Every family is drawn with DejaVu Sans in the requested weight and slant.
                Dim faceName As String = "DejaVuSans" & If(bold OrElse italic, "-", "") & If(bold, "Bold", "") & If(italic, "Oblique", "")
                ' Bold plus italic resolves to "DejaVuSans-BoldOblique". If that file is absent,
                ' Nothing is returned and no face is resolved.
                Return If(File.Exists(FontFolder & faceName & ".ttf"), New PdfSharp.Fonts.FontResolverInfo(faceName), Nothing)
            End Function

            Public Function GetFont(faceName As String) As Byte() Implements PdfSharp.Fonts.IFontResolver.GetFont
                ' Reads the file for the face name produced by ResolveTypeface, from the same
                ' folder.
                Return File.ReadAllBytes(FontFolder & faceName & ".ttf")
            End Function
        End Class

    End Class
End Namespace
