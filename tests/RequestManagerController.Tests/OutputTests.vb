Imports ClosedXML.Excel
Imports Newtonsoft.Json.Linq
Imports PdfSharp.Pdf.IO
Imports RequestManager.Controller.Output

' E7: the mail body and the attachments.
Public Class OutputTests

    ''' <summary>
    ''' Two rows, holding a comma with a quote, markup characters and a DBNull, exercise each
    ''' format's escaping. Passing withRows False keeps the columns but adds no rows.
    ''' </summary>
    Private Shared Function Data(Optional withRows As Boolean = True) As DataSet
        Dim table As New DataTable("row")
        table.Columns.Add("Name", GetType(String))
        table.Columns.Add("Amount", GetType(Decimal))
        table.Columns.Add("Note", GetType(String))
        If withRows Then
            table.Rows.Add("A,""B", 1.5D, DBNull.Value)
            table.Rows.Add("<x>", 2D, "n")
        End If
        Dim result As New DataSet()
        result.Tables.Add(table)
        Return result
    End Function

    ''' <summary>
    ''' Writes a template file under the files directory, in a subfolder named by the type such as
    ''' "html-template". The file stays on disk for later tests.
    ''' </summary>
    Private Shared Sub WriteTemplate(type As String, name As String, content As String)
        Dim folder = Path.Combine(AdministrationManager.GetFilesDirectory(), type)
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, name), content)
    End Sub

    <Fact>
    Public Sub E7_BuiltInTableEncodesEveryValue()
        ' An empty template name gives the built-in HTML table.
        Dim html = SafeTemplateRenderer.RenderData(Data(), "")
        Assert.Matches("^<table.*<th [^>]*>Name</th><th [^>]*>Amount</th><th [^>]*>Note</th></tr></thead><tbody><tr>.*</tbody></table><br/>$", html)
        Assert.Contains(">A,&quot;B</td>", html)
        Assert.Contains(">&lt;x&gt;</td>", html)
        Assert.Equal(3, html.Split({"background-color:#ffffff"}, StringSplitOptions.None).Length - 1)
        ' Passing "note" drops the Note column although the case differs.
        Assert.DoesNotContain(">Note<", SafeTemplateRenderer.RenderData(Data().Tables(0), Nothing, "note"))
        ' A DataSet with no tables renders as an empty string.
        Assert.Equal("", SafeTemplateRenderer.RenderData(New DataSet(), ""))
    End Sub

    <Fact>
    Public Sub E7_TemplatesFillSectionsRowsAndPlaceholders()
        ' HasData and NoData choose a branch, and Rows repeats once per row. An unknown
        ' placeholder such as {{Missing}} is left as written.
        WriteTemplate("html-template", "rows.html", "{{#HasData}}<ul>{{#Rows}}<li>{{Name}}={{Amount}} {{Missing}}</li>{{/Rows}}</ul>{{/HasData}}{{#NoData}}none{{/NoData}} [{{RecordCount}}]")
        ' A template reference has the form "type:name". Values are HTML-encoded, and 1.5D and 2D
        ' print as "1.5" and "2".
        Assert.Equal("<ul><li>A,&quot;B=1.5 {{Missing}}</li><li>&lt;x&gt;=2 {{Missing}}</li></ul> [2]", SafeTemplateRenderer.RenderData(Data(), "html-template:rows.html"))
        ' A bare name is found in the html-template folder. With no rows, only the NoData section
        ' is kept and RecordCount is 0.
        Assert.Equal("none [0]", SafeTemplateRenderer.RenderData(Data(False), "rows.html"))

        WriteTemplate("email-template", "mail.html", "<h1>{{Title}}</h1>{{#HasData}}{{Body}} ({{RecordCount}}){{/HasData}}{{#NoData}}empty{{/NoData}} {{ExecutionDate}}")
        Dim at As New DateTime(2026, 3, 10, 8, 5, 0)
        ' The title is encoded, but the body is inserted as given. The count comes from the
        ' argument, and the date prints as yyyy-MM-dd HH:mm:ss.
        Assert.Equal("<h1>Q&amp;A</h1><b>body</b> (3) 2026-03-10 08:05:00", SafeTemplateRenderer.RenderEmail("email-template:mail.html", "<b>body</b>", "Q&A", 3, at))
        ' A Nothing title leaves the heading empty, a count of 0 selects NoData, and the bare name
        ' resolves in email-template.
        Assert.Equal("<h1></h1>empty 2026-03-10 08:05:00", SafeTemplateRenderer.RenderEmail("mail.html", "<b>body</b>", Nothing, 0, at))
        ' With no template, the body comes back unchanged.
        Assert.Equal("plain", SafeTemplateRenderer.RenderEmail("", "plain", "t", 1, at))

        ' Active content is refused; an unknown template is not found.
        WriteTemplate("html-template", "active.html", "<p onload=""x()"">{{#Rows}}{{Name}}{{/Rows}}</p>")
        ' A template containing an event-handler attribute is refused with ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() SafeTemplateRenderer.RenderData(Data(), "active.html"))
        Assert.Throws(Of FileNotFoundException)(Function() SafeTemplateRenderer.RenderData(Data(), "html-template:absent.html"))
    End Sub

    <Theory>
    <InlineData("csv", "text/csv", "Name,Amount,Note|""A,""""B"",1.5,|<x>,2,n|")>
    <InlineData("TXT ", "text/plain", "Name	Amount	Note|A,""B	1.5	|<x>	2	n|")>
    <InlineData("xml", "application/xml", "<?xml version=""1.0"" encoding=""utf-8""?>|<Result>|  <Row><Name>A,&quot;B</Name><Amount>1.5</Amount><Note></Note></Row>|  <Row><Name>&lt;x&gt;</Name><Amount>2</Amount><Note>n</Note></Row>|</Result>|")>
    Public Sub E7_TextAttachmentsHoldEveryRow(format As String, contentType As String, expected As String)
        ' Build returns the bytes, the file name and the content type. '/' and ':' in the title
        ' become '_', so "Q1/Q2: Sales" gives "Q1_Q2_ Sales - " plus a date-time and the trimmed,
        ' lower-cased extension.
        Dim file = RequestAttachmentBuilder.Build(Data(), format, "Q1/Q2: Sales")
        ' CSV doubles the quote and wraps the field that has a comma. TXT separates with tabs and
        ' doesn't quote. DBNull is an empty field in both.
        Assert.Equal(expected.Replace("|", vbLf), Encoding.UTF8.GetString(file.Item1).Replace(vbCrLf, vbLf))
        Assert.Matches("^Q1_Q2_ Sales - \d{4}-\d\d-\d\d \d\d-\d\d-\d\d\." & format.Trim().ToLowerInvariant() & "$", file.Item2)
        Assert.Equal(contentType, file.Item3)
    End Sub

    <Fact>
    Public Sub E7_JsonAndHtmlAttachments()
        Dim json = JArray.Parse(Encoding.UTF8.GetString(RequestAttachmentBuilder.Build(Data(), "json", "").Item1))
        ' DBNull becomes null and Amount stays a number.
        Assert.Equal("[{""Name"":""A,\""B"",""Amount"":1.5,""Note"":null},{""Name"":""<x>"",""Amount"":2.0,""Note"":""n""}]", json.ToString(Newtonsoft.Json.Formatting.None))

        Dim html = RequestAttachmentBuilder.Build(Data(), "html", "R&D")
        Dim text = Encoding.UTF8.GetString(html.Item1)
        Assert.Equal("text/html", html.Item3)
        Assert.StartsWith("R&D - ", html.Item2)
        ' The title is encoded inside the document but kept raw in the file name.
        Assert.Contains("<title>R&amp;D</title>", text)
        Assert.Contains("<th>Name</th><th>Amount</th><th>Note</th>", text)
        Assert.Contains("<tr><td>A,&quot;B</td><td>1.5</td><td></td></tr>", text)
        Assert.Contains("<tr><td>&lt;x&gt;</td><td>2</td><td>n</td></tr>", text)
        ' An unknown format, or a DataSet with no tables, gives Nothing.
        Assert.Null(RequestAttachmentBuilder.Build(Data(), "docx", "t"))
        Assert.Null(RequestAttachmentBuilder.Build(New DataSet(), "csv", "t"))
    End Sub

    <Fact>
    Public Sub E7_XlsxAttachmentOpensWithTypedCells()
        ' The "xls" format still yields an .xlsx file.
        Dim file = RequestAttachmentBuilder.Build(Data(), "xls", "A title longer than thirty-one characters")
        Assert.EndsWith(".xlsx", file.Item2)
        Using stream As New MemoryStream(file.Item1), workbook As New XLWorkbook(stream)
            Dim sheet = workbook.Worksheets.Single()
            ' Sheet names are cut to 31 characters, so the name ends with "thirty-one " including
            ' its trailing space.
            Assert.Equal("A title longer than thirty-one ", sheet.Name)
            Assert.Equal({"Name", "Amount", "Note"}, Enumerable.Range(1, 3).Select(Function(column) sheet.Cell(1, column).GetString()))
            Assert.True(sheet.Cell(1, 1).Style.Font.Bold)
            Assert.Equal("A,""B", sheet.Cell(2, 1).GetString())
            ' Amount is stored as a number, and the DBNull note as an empty cell.
            Assert.Equal(1.5, sheet.Cell(2, 2).GetDouble())
            Assert.True(sheet.Cell(2, 3).IsEmpty())
            Assert.Equal("n", sheet.Cell(3, 3).GetString())
        End Using
    End Sub

    <Fact>
    Public Sub E7_PdfAttachmentIsARealDocument()
        Dim file = RequestAttachmentBuilder.Build(Data(), "pdf", "Sales report")
        Assert.Equal("application/pdf", file.Item3)
        Assert.StartsWith("%PDF-", Encoding.ASCII.GetString(file.Item1, 0, 5))
        Using stream As New MemoryStream(file.Item1), document = PdfReader.Open(stream, PdfDocumentOpenMode.Import)
            Assert.Equal(1, document.PageCount)
            Assert.Equal("Sales report", document.Info.Title)
            ' The PDF has one landscape page, and its document title is the report title.
            Assert.True(document.Pages(0).Width.Point > document.Pages(0).Height.Point)
        End Using
    End Sub
End Class
