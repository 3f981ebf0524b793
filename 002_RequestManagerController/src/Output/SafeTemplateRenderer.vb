' Turns query results and email bodies into HTML, using either a managed template file or, when no
' template reference is given, a built-in styled table. Templates are located through
' AdministrationManager, checked by ManagedFilePolicy and decoded as UTF-8. HasData and NoData
' sections are then kept or dropped by record count, each Rows block is repeated once per row with
' its column placeholders filled, and scalar placeholders are replaced. Cell values, column names,
' titles and dates are HTML-encoded, while the email Body is inserted unencoded, so it can hold
' the table HTML produced by RenderData.
Imports System.Data
Imports System.Globalization
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports RequestManager.Controller.Administration

Namespace Output
Public NotInheritable Class SafeTemplateRenderer
    ''' <summary>
    ''' The lazy match pairs each opening tag with the nearest closing tag, so several Rows blocks
    ''' in one template are each expanded separately. IgnoreCase lets {{#rows}} match as well.
    ''' </summary>
    Private Shared ReadOnly RowBlockPattern As New Regex("\{\{#Rows\}\}([\s\S]*?)\{\{/Rows\}\}", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' The private constructor prevents instances; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Only the first table is rendered. A null set, or a set with no tables, yields an empty
    ''' string.
    ''' </summary>
    Public Shared Function RenderData(ByVal data As DataSet, ByVal templateReference As String) As String
        If data Is Nothing OrElse data.Tables.Count = 0 Then Return String.Empty
        Return RenderData(data.Tables(0), templateReference, Nothing)
    End Function
    Public Shared Function RenderData(ByVal table As DataTable,
                                      ByVal templateReference As String,
                                      Optional ByVal excludedColumnName As String = Nothing) As String
        If table Is Nothing Then Return String.Empty
        ' The excluded column is removed from a copy, so the caller's table keeps all of its
        ' columns.
        If Not String.IsNullOrWhiteSpace(excludedColumnName) AndAlso table.Columns.Contains(excludedColumnName) Then table = CreateDisplayTable(table, excludedColumnName)
        ' A blank reference skips file access entirely and uses the built-in table layout.
        If String.IsNullOrWhiteSpace(templateReference) Then Return RenderDefaultTable(table)
        Return RenderRows(ReadManagedTemplate(templateReference, "html-template"), table)
    End Function
    Public Shared Function RenderEmail(ByVal templateReference As String,
                                       ByVal body As String,
                                       ByVal title As String,
                                       ByVal recordCount As Integer,
                                       ByVal executionDate As DateTime) As String
        ' Without a template, the body is returned unchanged, with null becoming empty.
        If String.IsNullOrWhiteSpace(templateReference) Then Return If(body, String.Empty)
        ' Conditionals are resolved before any substitution; for example, with recordCount 0 the
        ' HasData sections are removed and the NoData sections are kept. Body is inserted first,
        ' so any {{Title}}, {{RecordCount}} or {{ExecutionDate}} text inside the body is also
        ' replaced.
        Return RenderConditional(
            RenderConditional(ReadManagedTemplate(templateReference, "email-template"), "HasData", recordCount > 0),
            "NoData", recordCount = 0).Replace("{{Body}}", If(body, String.Empty)).
            Replace("{{Title}}", WebUtility.HtmlEncode(If(title, String.Empty))).
            Replace("{{RecordCount}}", recordCount.ToString(CultureInfo.InvariantCulture)).
            Replace("{{ExecutionDate}}", WebUtility.HtmlEncode(executionDate.ToString("yyyy-MM-dd HH:mm:ss")))
    End Function
    Private Shared Function ReadManagedTemplate(ByVal reference As String, ByVal expectedType As String) As String
        Dim path = AdministrationManager.ResolveManagedFilePath(reference, expectedType)
        ' The exception carries the reference rather than the resolved path.
        If Not System.IO.File.Exists(path) Then Throw New System.IO.FileNotFoundException("Managed template not found.", reference)
        ' The raw bytes go through ValidateContent for the expected type before they are decoded
        ' as UTF-8.
        Dim bytes = System.IO.File.ReadAllBytes(path) : ManagedFilePolicy.ValidateContent(bytes, expectedType) : Return Encoding.UTF8.GetString(bytes)
    End Function
    Private Shared Function RenderRows(ByVal template As String, ByVal table As DataTable) As String
        ' Sections are resolved before rows are expanded, so a Rows block inside a HasData section
        ' disappears with it when the table is empty.
        Dim rendered = RenderConditional(template, "HasData", table.Rows.Count > 0)
        rendered = RenderConditional(rendered, "NoData", table.Rows.Count = 0)
        rendered = RowBlockPattern.Replace(rendered, Function(match)
                                                         Dim builder As New StringBuilder()
                                                         For Each row As DataRow In table.Rows
                                                             ' Each row starts again from the unexpanded block
                                                             ' text. Placeholder replacement is case-sensitive
                                                             ' and must match column names exactly, and
                                                             ' placeholders with no matching column stay in the
                                                             ' output.
                                                             Dim item As String = match.Groups(1).Value
                                                             For Each column As DataColumn In table.Columns
                                                                 ' DBNull becomes an empty string, and every value is
                                                                 ' HTML-encoded before it is inserted.
                                                                 item = item.Replace("{{" & column.ColumnName & "}}", WebUtility.HtmlEncode(If(row.IsNull(column), String.Empty, row(column).ToString())))
                                                             Next
                                                             builder.Append(item)
                                                         Next
                                                         Return builder.ToString()
                                                     End Function)
        ' RecordCount is replaced last, so it is also filled inside expanded row blocks.
        Return rendered.Replace("{{RecordCount}}", table.Rows.Count.ToString(CultureInfo.InvariantCulture))
    End Function
    Private Shared Function RenderConditional(ByVal template As String, ByVal name As String, ByVal include As Boolean) As String
        ' The name is escaped so that it matches literally. This regex is built on each call,
        ' unlike the cached Rows pattern.
        Dim pattern As New Regex("\{\{#" & Regex.Escape(name) & "\}\}([\s\S]*?)\{\{/" & Regex.Escape(name) & "\}\}", RegexOptions.IgnoreCase)
        Return pattern.Replace(template, Function(match) If(include, match.Groups(1).Value, String.Empty))
    End Function
    Private Shared Function RenderDefaultTable(ByVal table As DataTable) As String
        Dim builder As New StringBuilder("<table role=""table"" style=""width:100%;border-collapse:collapse;border:1px solid #cbd5e1;font-family:Arial,Helvetica,sans-serif;font-size:14px;color:#243247;margin:12px 0;""><thead><tr>")
        For Each column As DataColumn In table.Columns
            builder.Append("<th scope=""col"" style=""padding:10px 12px;border:1px solid #cbd5e1;background-color:#174a72;color:#ffffff;text-align:left;font-weight:bold;"">" & WebUtility.HtmlEncode(column.ColumnName) & "</th>")
        Next
        builder.Append("</tr></thead><tbody>")
        For rowIndex As Integer = 0 To table.Rows.Count - 1
            Dim row = table.Rows(rowIndex)
            ' Rows alternate colours: row 0 is white, row 1 is #f1f5f9, row 2 is white again.
            Dim backgroundColor = If(rowIndex Mod 2 = 0, "#ffffff", "#f1f5f9")
            builder.Append("<tr>")
            For Each value In row.ItemArray
                ' Both Nothing and DBNull render as an empty cell.
                Dim text = If(value Is Nothing OrElse value Is DBNull.Value, String.Empty, value.ToString())
                builder.Append("<td style=""padding:9px 12px;border:1px solid #d7dee8;text-align:left;vertical-align:top;background-color:" & backgroundColor & ";"">" & WebUtility.HtmlEncode(text) & "</td>")
            Next
            builder.Append("</tr>")
        Next
        builder.Append("</tbody></table><br/>")
        Return builder.ToString()
    End Function
    Private Shared Function CreateDisplayTable(ByVal source As DataTable, ByVal excludedColumnName As String) As DataTable
        Dim result As New DataTable(source.TableName)
        For Each column As DataColumn In source.Columns
            ' The comparison ignores case, so excluding "id" also drops "ID". Only each column's
            ' name and data type are copied.
            If Not String.Equals(column.ColumnName, excludedColumnName, StringComparison.OrdinalIgnoreCase) Then result.Columns.Add(column.ColumnName, column.DataType)
        Next
        For Each row As DataRow In source.Rows
            Dim values As New List(Of Object)()
            For Each column As DataColumn In result.Columns
                ' Values are read by name, so they follow the order of the remaining columns.
                values.Add(row(column.ColumnName))
            Next
            result.Rows.Add(values.ToArray())
        Next
        Return result
    End Function
End Class
End Namespace
