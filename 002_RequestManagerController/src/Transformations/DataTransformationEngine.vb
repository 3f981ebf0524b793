' Validates JSON transformation definitions and runs them over tabular data held in DataSets.
' JsonToDataSet picks rows out of raw JSON, optionally through a JSONPath, and hands them to
' TabularJsonReader. Apply copies the first table and runs it through a fixed pipeline: lookup
' enrichment, calculated columns, filters, grouping, column mapping, sorting, formats, masks and
' an optional row number. Each stage either changes the working table in place or returns a
' replacement table named "row", so every rule must use the column names left by the earlier
' stages. Definitions are checked for shape and limits before any data is touched, while each
' stage checks that its columns exist only when it runs.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RequestManager.Controller.Sources

Namespace Transformations

''' <summary>
''' Applies a controlled set of structured transformation operations.
''' </summary>
Public NotInheritable Class DataTransformationEngine
    ''' <summary>
    ''' All members are Shared, so the type is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A null or whitespace definition counts as "no transformation" and passes without parsing.
    ''' </summary>
    Public Shared Sub ValidateDefinition(definitionJson As String)
        If String.IsNullOrWhiteSpace(definitionJson) Then
            Return
        End If

        Dim maximumLength = OperationalSettings.GetInteger("Transformations", "MaximumDefinitionLengthBytes", 65536, 1024, 10485760)
        ' The limit is compared with String.Length, which counts UTF-16 characters.
        If definitionJson.Length > maximumLength Then
            Throw New ArgumentException("Transformation definition exceeds the configured maximum of " & maximumLength.ToString() & " bytes.")
        End If

        ' JObject.Parse throws on malformed JSON and also when the root is not an object, such as
        ' an array.
        Dim root = JObject.Parse(definitionJson)
        Dim allowedProperties As New HashSet(Of String)(
            {"jsonPath", "columns", "calculations", "filters", "sort", "groupBy", "aggregates", "lookup", "formats", "masks"},
            StringComparer.OrdinalIgnoreCase)
        ' Top-level names are matched case-insensitively, so a misspelled key such as "filter" is
        ' rejected rather than silently ignored.
        For Each propertyValue In root.Properties()
            If Not allowedProperties.Contains(propertyValue.Name) Then
                Throw New ArgumentException("Unsupported transformation property '" & propertyValue.Name & "'.")
            End If
        Next

        ' The typed rules are checked only after every top-level property is known to be allowed.
        ValidateTypedDefinition(root.ToObject(Of TransformationDefinition)())
    End Sub

    ''' <summary>
    ''' Validates the whole definition before reading jsonPath, so an invalid definition fails here
    ''' even though only the path is used; an absent jsonPath gives an empty string.
    ''' </summary>
    Public Shared Function GetJsonPath(definitionJson As String) As String
        If String.IsNullOrWhiteSpace(definitionJson) Then
            Return String.Empty
        End If

        ValidateDefinition(definitionJson)
        Dim root = JObject.Parse(definitionJson)
        Return If(root.Value(Of String)("jsonPath"), String.Empty)
    End Function

    ''' <summary>
    ''' With no path, a top-level array gives its items as rows, an object with a "value" array
    ''' gives that array, and any other token becomes a single row. With a path, each match that is
    ''' an array is flattened one level, so "$.items" matching a three-element array yields three
    ''' rows, the same as "$.items[*]".
    ''' </summary>
    Public Shared Function JsonToDataSet(json As String, definitionJson As String) As DataSet
        Dim parsed = JToken.Parse(json)
        Dim rows As New JArray()
        Dim jsonPath = GetJsonPath(definitionJson)

        If String.IsNullOrWhiteSpace(jsonPath) Then
            If TypeOf parsed Is JArray Then
                rows = DirectCast(parsed, JArray)
            ElseIf TypeOf parsed Is JObject AndAlso TypeOf parsed("value") Is JArray Then
                rows = DirectCast(parsed("value"), JArray)
            Else
                rows.Add(parsed)
            End If
        Else
            ' errorWhenNoMatch:=False makes a path that matches nothing produce an empty row set
            ' instead of an exception.
            For Each token In parsed.SelectTokens(jsonPath, errorWhenNoMatch:=False)
                If TypeOf token Is JArray Then
                    For Each nested In DirectCast(token, JArray)
                        rows.Add(nested)
                    Next
                Else
                    rows.Add(token)
                End If
            Next
        End If

        Return TabularJsonReader.ToDataSet(rows)
    End Function

    ''' <summary>
    ''' Works on a copy of the first table, so the caller's DataSet is left unchanged; a source with
    ''' no tables yields an empty "row" table. legacySort is used only when the definition has no
    ''' sort rules.
    ''' </summary>
    Public Shared Function Apply(source As DataSet, definitionJson As String, addRowNumber As Boolean, legacySort As String) As DataSet
        If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
        Dim table = If(source.Tables.Count > 0, source.Tables(0).Copy(), New DataTable("row"))
        table.TableName = "row"

        Dim definition As New TransformationDefinition()
        If Not String.IsNullOrWhiteSpace(definitionJson) Then
            ValidateDefinition(definitionJson)
            definition = JsonConvert.DeserializeObject(Of TransformationDefinition)(definitionJson)
            ' Falls back to an empty definition, so every stage below sees empty rule lists and
            ' leaves the table as it is.
            If definition Is Nothing Then definition = New TransformationDefinition()
        End If

        ' The order is relied on: lookup columns can feed calculations and filters, calculated
        ' columns can be filtered and grouped, and grouping replaces the table with group and
        ' aggregate columns, so mapping must name those. Sorting comes before formats and masks,
        ' which turn columns into strings and would otherwise make numbers and dates sort as text.
        If definition.Lookup IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(definition.Lookup.File) Then ApplyLookup(table, definition.Lookup)
        ApplyCalculations(table, definition.Calculations)
        table = ApplyFilters(table, definition.Filters)
        If definition.GroupBy IsNot Nothing AndAlso definition.GroupBy.Count > 0 Then table = ApplyGrouping(table, definition.GroupBy, definition.Aggregates)
        table = ApplyColumnMapping(table, definition.Columns)
        table = ApplySort(table, definition.Sort, legacySort)
        ApplyFormats(table, definition.Formats)
        ApplyMasks(table, definition.Masks)
        ' Numbering comes last so it follows the final sorted order.
        If addRowNumber Then AddSequentialRowNumber(table)

        Dim result = New DataSet("RESULT")
        result.Tables.Add(table)
        Return result
    End Function

    ''' <summary>
    ''' Enforces size limits and allowed keywords without touching data. Operator, function and type
    ''' names are trimmed and lowercased here just as the runtime stages do, so what passes here
    ''' matches what the stages accept.
    ''' </summary>
    Private Shared Sub ValidateTypedDefinition(definition As TransformationDefinition)
        If definition Is Nothing Then Return
        If Not String.IsNullOrWhiteSpace(definition.JsonPath) AndAlso definition.JsonPath.Length > 2048 Then Throw New ArgumentException("JSONPath exceeds 2048 characters.")
        ' Each rule collection is capped at 256 entries.
        Dim counts = {
            Safe(definition.Columns).Count,
            Safe(definition.Calculations).Count,
            Safe(definition.Filters).Count,
            Safe(definition.Sort).Count,
            Safe(definition.Aggregates).Count,
            Safe(definition.Formats).Count,
            Safe(definition.Masks).Count
        }
        For Each count In counts
            If count > 256 Then Throw New ArgumentException("A transformation rule collection cannot exceed 256 items.")
        Next

        For Each rule In Safe(definition.Columns)
            RequireName(rule.Source, "mapped source column")
        Next
        For Each rule In Safe(definition.Calculations)
            RequireName(rule.Name, "calculation name")
            ' Expressions are later handed to DataColumn.Expression, so they are bounded to 2048
            ' characters.
            If String.IsNullOrWhiteSpace(rule.Expression) OrElse rule.Expression.Length > 2048 Then Throw New ArgumentException("Calculated-column expression is empty or too long.")
            ' Lowercasing makes the Parent/Child check case-insensitive.
            Dim expression = rule.Expression.ToLowerInvariant()
            If expression.Contains("parent(") OrElse expression.Contains("child(") Then Throw New ArgumentException("Parent/child expressions are not allowed.")
        Next
        For Each rule In Safe(definition.Filters)
            RequireName(rule.Column, "filter column")
            ' A missing operator means "eq", which is the same default Matches uses.
            Dim operatorName = If(rule.[Operator], "eq").Trim().ToLowerInvariant()
            If Not {"eq", "ne", "gt", "ge", "lt", "le", "contains", "startswith", "endswith", "isnull", "notnull"}.Contains(operatorName) Then
                Throw New ArgumentException("Unsupported filter operator '" & operatorName & "'.")
            End If
        Next
        For Each rule In Safe(definition.Masks)
            RequireName(rule.Column, "mask column")
            Dim typeName = If(rule.Type, "redact").Trim().ToLowerInvariant()
            If Not {"redact", "partial", "email", "hash", "remove"}.Contains(typeName) Then
                Throw New ArgumentException("Unsupported mask type '" & typeName & "'.")
            End If
        Next
        For Each rule In Safe(definition.Sort)
            RequireName(rule.Column, "sort column")
            ' An empty or missing direction means ascending.
            If Not {"", "asc", "desc"}.Contains(If(rule.Direction, String.Empty).Trim().ToLowerInvariant()) Then
                Throw New ArgumentException("Sort direction must be asc or desc.")
            End If
        Next
        For Each rule In Safe(definition.Aggregates)
            Dim functionName = If(rule.[Function], "count").Trim().ToLowerInvariant()
            If Not {"count", "sum", "avg", "average", "min", "max"}.Contains(functionName) Then Throw New ArgumentException("Unsupported aggregate function '" & functionName & "'.")
            ' Only "count" may omit a column, because it counts rows rather than reading values.
            If functionName <> "count" Then RequireName(rule.Column, "aggregate column")
        Next
        For Each rule In Safe(definition.Formats)
            RequireName(rule.Column, "format column")
            If String.IsNullOrWhiteSpace(rule.Format) OrElse rule.Format.Length > 100 Then Throw New ArgumentException("Format string is required and cannot exceed 100 characters.")
            If Not {"date", "number"}.Contains(If(rule.Type, String.Empty).Trim().ToLowerInvariant()) Then Throw New ArgumentException("Format type must be date or number.")
        Next
        ' The lookup is checked only when a file is named, which is the same condition Apply uses
        ' before running it.
        If definition.Lookup IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(definition.Lookup.File) Then
            RequireName(definition.Lookup.Key, "lookup source key")
            RequireName(definition.Lookup.LookupKey, "lookup key")
            If definition.Lookup.Columns Is Nothing OrElse definition.Lookup.Columns.Count = 0 Then Throw New ArgumentException("Lookup columns are required.")
        End If
    End Sub

    ''' <summary>
    ''' Lets every stage treat a missing rule list as empty instead of testing for Nothing.
    ''' </summary>
    Private Shared Function Safe(Of T)(items As IEnumerable(Of T)) As IEnumerable(Of T)
        Return If(items, Enumerable.Empty(Of T)())
    End Function

    ''' <summary>
    ''' Shared bound for all column and rule names: required, and at most 255 characters.
    ''' </summary>
    Private Shared Sub RequireName(value As String, label As String)
        If String.IsNullOrWhiteSpace(value) OrElse value.Length > 255 Then Throw New ArgumentException(label & " is required and must not exceed 255 characters.")
    End Sub

    ''' <summary>
    ''' Each calculated column is first evaluated through DataColumn.Expression and then turned into
    ''' an ordinary writable column holding the computed values. This lets later stages remove or
    ''' replace columns the expression referred to, which DataTable refuses while an expression
    ''' depends on them. Rules run in list order, so a later expression may use an earlier
    ''' calculated column. A missing DataType gives Decimal.
    ''' </summary>
    Private Shared Sub ApplyCalculations(table As DataTable, rules As List(Of CalculationRule))
        For Each rule In Safe(rules)
            If table.Columns.Contains(rule.Name) Then Throw New ArgumentException("Calculated column already exists: " & rule.Name)
            Dim column = New DataColumn(rule.Name, GetDataType(rule.DataType)) With {.Expression = rule.Expression}
            table.Columns.Add(column)
            ' Values are captured while the expression is still live, before it is cleared.
            Dim cachedValues = table.Rows.Cast(Of DataRow)().Select(Function(row) row(column)).ToArray()
            column.Expression = String.Empty
            column.ReadOnly = False
            For index = 0 To table.Rows.Count - 1
                ' Writing the snapshot back keeps the computed values once the column is no longer
                ' expression-driven.
                table.Rows(index)(column) = cachedValues(index)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Rules are combined with AND: a row is kept only if every rule matches. Columns are checked
    ''' up front, so a missing column fails even when the table has no rows.
    ''' </summary>
    Private Shared Function ApplyFilters(table As DataTable, rules As List(Of FilterRule)) As DataTable
        If rules Is Nothing OrElse rules.Count = 0 Then Return table
        For Each rule In rules
            If Not table.Columns.Contains(rule.Column) Then Throw New ArgumentException("Filter column not found: " & rule.Column)
        Next
        ' Clone copies only the schema; ImportRow then copies each kept row's values.
        Dim filtered = table.Clone()
        For Each row As DataRow In table.Rows
            If rules.All(Function(rule) Matches(row(rule.Column), rule)) Then filtered.ImportRow(row)
        Next
        filtered.TableName = "row"
        Return filtered
    End Function

    ''' <summary>
    ''' isnull and notnull test only for null or DBNull. Every other operator returns False on a
    ''' null value, so "ne" never keeps nulls. Text operators compare the invariant string form
    ''' case-insensitively; for example "Apple" contains "PP" is True.
    ''' </summary>
    Private Shared Function Matches(raw As Object, rule As FilterRule) As Boolean
        Dim op = If(rule.[Operator], "eq").Trim().ToLowerInvariant()
        Dim isNull = raw Is Nothing OrElse Object.ReferenceEquals(raw, DBNull.Value)
        If op = "isnull" Then Return isNull
        If op = "notnull" Then Return Not isNull
        If isNull Then Return False
        Dim actual = Convert.ToString(raw, CultureInfo.InvariantCulture)
        Dim expected = If(rule.Value, String.Empty)
        If op = "contains" Then Return actual.IndexOf(expected, StringComparison.OrdinalIgnoreCase) >= 0
        If op = "startswith" Then Return actual.StartsWith(expected, StringComparison.OrdinalIgnoreCase)
        If op = "endswith" Then Return actual.EndsWith(expected, StringComparison.OrdinalIgnoreCase)
        Dim comparison = CompareValues(raw, expected)
        Select Case op
            Case "eq" : Return comparison = 0
            Case "ne" : Return comparison <> 0
            Case "gt" : Return comparison > 0
            Case "ge" : Return comparison >= 0
            Case "lt" : Return comparison < 0
            Case "le" : Return comparison <= 0
            Case Else : Return False
        End Select
    End Function

    ''' <summary>
    ''' Tries a numeric comparison first, then a date comparison, then an ordinal case-insensitive
    ''' string comparison, using the first one where both sides parse. So "10" gt "9" is True
    ''' numerically, although as strings "10" sorts before "9". NumberStyles.Any also accepts
    ''' thousands separators, currency symbols and exponents.
    ''' </summary>
    Private Shared Function CompareValues(left As Object, right As String) As Integer
        Dim leftNumber As Decimal
        Dim rightNumber As Decimal
        If Decimal.TryParse(Convert.ToString(left, CultureInfo.InvariantCulture), NumberStyles.Any, CultureInfo.InvariantCulture, leftNumber) AndAlso
           Decimal.TryParse(right, NumberStyles.Any, CultureInfo.InvariantCulture, rightNumber) Then Return leftNumber.CompareTo(rightNumber)
        Dim leftDate As DateTimeOffset
        Dim rightDate As DateTimeOffset
        ' Timestamps without an offset are treated as UTC on both sides, so they compare on the
        ' same basis.
        If DateTimeOffset.TryParse(Convert.ToString(left, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, leftDate) AndAlso
           DateTimeOffset.TryParse(right, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, rightDate) Then Return leftDate.CompareTo(rightDate)
        Return StringComparer.OrdinalIgnoreCase.Compare(Convert.ToString(left, CultureInfo.InvariantCulture), right)
    End Function

    ''' <summary>
    ''' The output holds the group columns, with their original types, followed by one column per
    ''' aggregate in rule order. Groups appear in the order their first row appears, because LINQ
    ''' GroupBy keeps that order.
    ''' </summary>
    Private Shared Function ApplyGrouping(table As DataTable, names As List(Of String), rules As List(Of AggregateRule)) As DataTable
        For Each name In names
            If Not table.Columns.Contains(name) Then Throw New ArgumentException("Group column not found: " & name)
        Next
        Dim grouped = New DataTable("row")
        For Each name In names
            grouped.Columns.Add(name, table.Columns(name).DataType)
        Next
        For Each rule In Safe(rules)
            ' A missing function is a count, as in validation and Aggregate.
            Dim functionName = If(rule.[Function], "count").Trim()
            If Not String.Equals(functionName, "count", StringComparison.OrdinalIgnoreCase) AndAlso
               Not table.Columns.Contains(rule.Column) Then
                Throw New ArgumentException("Aggregate column not found: " & rule.Column)
            End If
            ' An unnamed aggregate is called function_column, for example "sum_Amount", keeping
            ' the function's original casing. A count with no column gives "count_". Two rules
            ' that produce the same name make Columns.Add throw.
            grouped.Columns.Add(If(String.IsNullOrWhiteSpace(rule.Name), functionName & "_" & rule.Column, rule.Name), GetAggregateType(functionName))
        Next
        ' Key values are joined with the control character 31, so ("a","bc") and ("ab","c") stay
        ' separate groups. Because Convert.ToString turns DBNull into an empty string, null and
        ' empty values fall into the same group.
        For Each group In table.Rows.Cast(Of DataRow)().GroupBy(Function(row) String.Join(ChrW(31), names.Select(Function(name) Convert.ToString(row(name), CultureInfo.InvariantCulture))))
            Dim groupedRow = grouped.NewRow()
            ' Group column values come from the first row of the group.
            Dim sample = group.First()
            For index = 0 To names.Count - 1
                groupedRow(index) = sample(names(index))
            Next
            ' Aggregate columns start right after the group columns, matching the order in which
            ' they were added above.
            Dim ordinal = names.Count
            For Each rule In Safe(rules)
                groupedRow(ordinal) = [Aggregate](group, rule)
                ordinal += 1
            Next
            grouped.Rows.Add(groupedRow)
        Next
        Return grouped
    End Function

    ''' <summary>
    ''' Count counts every row, nulls included. The other functions skip null and DBNull values and
    ''' return DBNull when none remain. Values are converted to Decimal, so a non-numeric string
    ''' throws. For example, avg over 1, 2 and 4 returns 7/3, about 2.3333.
    ''' </summary>
    Private Shared Function [Aggregate](rows As IEnumerable(Of DataRow), rule As AggregateRule) As Object
        Dim functionName = If(rule.[Function], "count").Trim().ToLowerInvariant()
        If functionName = "count" Then Return rows.Count()
        Dim numbers = rows.Select(Function(row) row(rule.Column)).Where(Function(value) value IsNot Nothing AndAlso Not Object.ReferenceEquals(value, DBNull.Value)).ToList()
        If numbers.Count = 0 Then Return DBNull.Value
        If functionName = "min" Then Return numbers.Min(Function(value) Convert.ToDecimal(value, CultureInfo.InvariantCulture))
        If functionName = "max" Then Return numbers.Max(Function(value) Convert.ToDecimal(value, CultureInfo.InvariantCulture))
        Dim values = numbers.Select(Function(value) Convert.ToDecimal(value, CultureInfo.InvariantCulture)).ToList()
        If functionName = "sum" Then Return values.Sum()
        If functionName = "avg" OrElse functionName = "average" Then Return values.Average()
        Throw New ArgumentException("Unsupported aggregate function '" & functionName & "'.")
    End Function

    ''' <summary>
    ''' Projects the table onto exactly the listed columns, in rule order, each renamed to Name or
    ''' kept as Source. One source column may appear several times under different names, but
    ''' duplicate output names are rejected.
    ''' </summary>
    Private Shared Function ApplyColumnMapping(table As DataTable, rules As List(Of ColumnRule)) As DataTable
        If rules Is Nothing OrElse rules.Count = 0 Then Return table
        Dim result = New DataTable("row")
        For Each rule In rules
            If Not table.Columns.Contains(rule.Source) Then Throw New ArgumentException("Mapped column not found: " & rule.Source)
            Dim name = If(String.IsNullOrWhiteSpace(rule.Name), rule.Source, rule.Name)
            If result.Columns.Contains(name) Then Throw New ArgumentException("Duplicate mapped column: " & name)
            result.Columns.Add(name, table.Columns(rule.Source).DataType)
        Next
        For Each row As DataRow In table.Rows
            Dim added = result.NewRow()
            For index = 0 To rules.Count - 1
                ' Copying by index works because the result columns were added in the same order
                ' as the rules.
                added(index) = row(rules(index).Source)
            Next
            result.Rows.Add(added)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Formatted strings cannot be stored in a typed column, so the values are formatted first, the
    ''' column is dropped, and a String column with the same name is put back at the same position.
    ''' </summary>
    Private Shared Sub ApplyFormats(table As DataTable, rules As List(Of FormatRule))
        For Each rule In Safe(rules)
            If Not table.Columns.Contains(rule.Column) Then Throw New ArgumentException("Format column not found: " & rule.Column)
            Dim values = table.Rows.Cast(Of DataRow)().Select(Function(row) FormatValue(row(rule.Column), rule)).ToArray()
            Dim position = table.Columns(rule.Column).Ordinal
            table.Columns.Remove(rule.Column)
            table.Columns.Add(rule.Column, GetType(String)).SetOrdinal(position)
            For index = 0 To table.Rows.Count - 1
                table.Rows(index)(rule.Column) = values(index)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Null and DBNull become an empty string. An unknown Culture name makes GetCultureInfo throw.
    ''' The same culture is used both to convert the value and to format it, so invariant "N2" turns
    ''' 1234.5 into "1,234.50".
    ''' </summary>
    Private Shared Function FormatValue(value As Object, rule As FormatRule) As String
        If value Is Nothing OrElse Object.ReferenceEquals(value, DBNull.Value) Then Return String.Empty
        Dim culture = If(String.IsNullOrWhiteSpace(rule.Culture), CultureInfo.InvariantCulture, CultureInfo.GetCultureInfo(rule.Culture))
        If String.Equals(rule.[Type], "date", StringComparison.OrdinalIgnoreCase) Then Return Convert.ToDateTime(value, culture).ToString(rule.Format, culture)
        If String.Equals(rule.[Type], "number", StringComparison.OrdinalIgnoreCase) Then Return Convert.ToDecimal(value, culture).ToString(rule.Format, culture)
        Return String.Format(culture, "{0:" & rule.Format & "}", value)
    End Function

    ''' <summary>
    ''' "remove" drops the column entirely. Every other mask type replaces the column with a String
    ''' column at the same position holding the masked text. Nulls reach MaskValue as empty strings,
    ''' so a redact mask replaces them too.
    ''' </summary>
    Private Shared Sub ApplyMasks(table As DataTable, rules As List(Of MaskRule))
        For Each rule In Safe(rules)
            If Not table.Columns.Contains(rule.Column) Then Throw New ArgumentException("Mask column not found: " & rule.Column)
            ' Continue For skips the rebuild below, since the column no longer exists.
            If String.Equals(rule.[Type], "remove", StringComparison.OrdinalIgnoreCase) Then table.Columns.Remove(rule.Column) : Continue For
            Dim values = table.Rows.Cast(Of DataRow)().Select(Function(row) MaskValue(Convert.ToString(row(rule.Column), CultureInfo.InvariantCulture), rule)).ToArray()
            Dim position = table.Columns(rule.Column).Ordinal
            table.Columns.Remove(rule.Column)
            table.Columns.Add(rule.Column, GetType(String)).SetOrdinal(position)
            For index = 0 To table.Rows.Count - 1
                table.Rows(index)(rule.Column) = values(index)
            Next
        Next
    End Sub

    ''' <summary>
    ''' A missing type means "redact", which is the same default validation uses.
    ''' </summary>
    Private Shared Function MaskValue(value As String, rule As MaskRule) As String
        Select Case If(rule.[Type], "redact").Trim().ToLowerInvariant()
            Case "partial"
                ' ShowLast is clamped to 0 to 32. "123456789" with ShowLast 4 gives "*****6789". A
                ' value no longer than ShowLast comes back with no stars.
                Dim visible = Math.Max(0, Math.Min(32, rule.ShowLast))
                Return New String("*"c, Math.Max(0, value.Length - visible)) & If(visible > 0 AndAlso value.Length > 0, value.Substring(Math.Max(0, value.Length - visible)), String.Empty)
            Case "email"
                Dim at = value.IndexOf("@"c)
                ' Keeps the first character and everything from the first '@' onward. A value with
                ' no '@', or one starting with '@', becomes "***".
                If at <= 0 Then Return "***"
                Return value.Substring(0, 1) & "***" & value.Substring(at)
            Case "hash"
                ' Produces 64 lowercase hex characters from the SHA-256 of the UTF-8 bytes. Equal
                ' inputs give equal outputs, so masked values can still be matched against each
                ' other.
                Using sha = SHA256.Create()
                    Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(value))).Replace("-", "").ToLowerInvariant()
                End Using
            Case Else
                Return If(String.IsNullOrWhiteSpace(rule.Replacement), "[REDACTED]", rule.Replacement)
        End Select
    End Function

    ''' <summary>
    ''' Sort rules become a DataView sort string. Names are bracketed and ']' is doubled, so rules
    ''' on Amount desc and Name give "[Amount] DESC, [Name] ASC". Without rules, legacySort is
    ''' passed through unchanged, and the DataView rejects it if it is malformed.
    ''' </summary>
    Private Shared Function ApplySort(table As DataTable, rules As List(Of SortRule), legacySort As String) As DataTable
        Dim orderBy As String = String.Empty
        If rules IsNot Nothing AndAlso rules.Count > 0 Then
            For Each rule In rules
                If Not table.Columns.Contains(rule.Column) Then Throw New ArgumentException("Sort column not found: " & rule.Column)
                orderBy &= If(orderBy.Length > 0, ", ", "") & "[" & rule.Column.Replace("]", "]]") & "] " & If(String.Equals(rule.Direction, "desc", StringComparison.OrdinalIgnoreCase), "DESC", "ASC")
            Next
        Else
            orderBy = If(legacySort, String.Empty)
        End If
        If String.IsNullOrWhiteSpace(orderBy) Then Return table
        ' ToTable produces a new table in view order, which is why the name is set again.
        Dim sorted = (New DataView(table) With {.Sort = orderBy}).ToTable()
        sorted.TableName = "row"
        Return sorted
    End Function

    ''' <summary>
    ''' Picks a free name, trying RowNumber, then RowNumber2, RowNumber3 and so on. The column goes
    ''' first and holds 1-based positions in the current row order.
    ''' </summary>
    Private Shared Sub AddSequentialRowNumber(table As DataTable)
        Dim name = "RowNumber"
        Dim suffix = 1
        While table.Columns.Contains(name)
            suffix += 1
            name = "RowNumber" & suffix
        End While
        table.Columns.Add(name, GetType(Integer)).SetOrdinal(0)
        For index = 0 To table.Rows.Count - 1
            table.Rows(index)(name) = index + 1
        Next
    End Sub

    ''' <summary>
    ''' Enriches rows from a managed lookup file. rule.Columns maps each lookup column (Key) to a
    ''' target column (Value); missing targets are added with the lookup column's type. Matched rows
    ''' have their targets overwritten, and unmatched rows keep their existing values, so newly
    ''' added targets stay null for them.
    ''' </summary>
    Private Shared Sub ApplyLookup(table As DataTable, rule As LookupRule)
        If Not table.Columns.Contains(rule.Key) Then Throw New ArgumentException("Lookup source key not found: " & rule.Key)
        Dim path = AdministrationManager.ResolveManagedFilePath(rule.File, "lookup")
        ' The original file name, not the resolved path, is reported in the exception.
        If Not File.Exists(path) Then Throw New FileNotFoundException("Managed lookup file not found.", rule.File)
        Dim lookupTable = ReadLookup(path)
        Dim maximumRows = OperationalSettings.GetInteger("Transformations", "MaximumLookupRows", 10000, 1, 1000000)
        If lookupTable.Rows.Count > maximumRows Then Throw New ArgumentException("Lookup source exceeds the configured maximum of " & maximumRows.ToString() & " rows.")
        If Not lookupTable.Columns.Contains(rule.LookupKey) Then Throw New ArgumentException("Lookup key not found: " & rule.LookupKey)
        For Each pair In rule.Columns
            If Not lookupTable.Columns.Contains(pair.Key) Then Throw New ArgumentException("Lookup column not found: " & pair.Key)
            If Not table.Columns.Contains(pair.Value) Then table.Columns.Add(pair.Value, lookupTable.Columns(pair.Key).DataType)
        Next
        ' Keys are matched through their invariant string form, case-insensitively. When the
        ' lookup has duplicate keys, the first row wins.
        Dim lookup = lookupTable.Rows.Cast(Of DataRow)().GroupBy(Function(row) Convert.ToString(row(rule.LookupKey), CultureInfo.InvariantCulture), StringComparer.OrdinalIgnoreCase).ToDictionary(Function(group) group.Key, Function(group) group.First(), StringComparer.OrdinalIgnoreCase)
        For Each row As DataRow In table.Rows
            Dim source As DataRow = Nothing
            If lookup.TryGetValue(Convert.ToString(row(rule.Key), CultureInfo.InvariantCulture), source) Then
                For Each pair In rule.Columns
                    row(pair.Value) = source(pair.Key)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' The file type is chosen by extension, case-insensitively. XML gives its first table, JSON
    ''' must be an array, and CSV is read line by line with the first line as headers.
    ''' </summary>
    Private Shared Function ReadLookup(path As String) As DataTable
        Select Case System.IO.Path.GetExtension(path).ToLowerInvariant()
            Case ".json"
                Return TabularJsonReader.ToDataSet(JArray.Parse(File.ReadAllText(path))).Tables(0)
            Case ".xml"
                Dim dataSet = New DataSet()
                dataSet.ReadXml(path)
                If dataSet.Tables.Count = 0 Then Throw New ArgumentException("Lookup XML contains no table.")
                Return dataSet.Tables(0)
            Case ".csv"
                Dim lines = File.ReadAllLines(path)
                Dim table = New DataTable("row")
                ' An empty CSV gives a table with no columns, so the lookup key check in
                ' ApplyLookup then fails.
                If lines.Length = 0 Then Return table
                For Each header In ParseCsv(lines(0))
                    ' CSV columns are added without a type, so they are all String.
                    table.Columns.Add(header)
                Next
                For index = 1 To lines.Length - 1
                    Dim fields = ParseCsv(lines(index))
                    Dim row = table.NewRow()
                    ' Short lines leave trailing columns null, and fields beyond the header count
                    ' are dropped.
                    For column = 0 To Math.Min(fields.Count, table.Columns.Count) - 1
                        row(column) = fields(column)
                    Next
                    table.Rows.Add(row)
                Next
                Return table
            Case Else
                Throw New ArgumentException("Lookup files must be CSV, JSON or XML.")
        End Select
    End Function

    ''' <summary>
    ''' Reads one CSV line with a quote-state scan. Commas inside quotes are kept, and a doubled
    ''' quote inside quotes gives one literal quote. For example a,"b,c","d""e" yields a, then b,c,
    ''' then d"e. An empty line yields one empty field.
    ''' </summary>
    Private Shared Function ParseCsv(line As String) As List(Of String)
        Dim values As New List(Of String)()
        Dim current As New StringBuilder()
        Dim quoted As Boolean
        Dim index As Integer
        While index < line.Length
            Dim character = line(index)
            If character = """"c Then
                If quoted AndAlso index + 1 < line.Length AndAlso line(index + 1) = """"c Then
                    current.Append(character)
                    index += 1
                Else
                    quoted = Not quoted
                End If
            ElseIf character = ","c AndAlso Not quoted Then
                values.Add(current.ToString()) : current.Clear()
            Else
                current.Append(character)
            End If
            index += 1
        End While
        ' The last field is added after the loop because it has no trailing comma.
        values.Add(current.ToString())
        Return values
    End Function

    ''' <summary>
    ''' A missing or unrecognised type name gives Decimal.
    ''' </summary>
    Private Shared Function GetDataType(value As String) As Type
        Select Case If(value, "decimal").Trim().ToLowerInvariant()
            Case "string" : Return GetType(String)
            Case "integer", "int" : Return GetType(Integer)
            Case "date", "datetime" : Return GetType(DateTime)
            Case "boolean", "bool" : Return GetType(Boolean)
            Case Else : Return GetType(Decimal)
        End Select
    End Function

    ''' <summary>
    ''' Count results are Integer; every other aggregate gives Decimal, which matches what Aggregate
    ''' returns.
    ''' </summary>
    Private Shared Function GetAggregateType(value As String) As Type
        If String.Equals(value, "count", StringComparison.OrdinalIgnoreCase) Then Return GetType(Integer)
        Return GetType(Decimal)
    End Function
End Class

End Namespace
