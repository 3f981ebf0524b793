Imports RequestManager.Controller.Transformations

' E6: each rule kind on a small data set.
Public Class TransformationTests

    ''' <summary>
    ''' Each call returns a new data set, so no test sees another's changes. Row 3 has the email "x"
    ''' with no at sign. Row 4 has a null Region and an empty Card. The mask, filter and grouping
    ''' tests below depend on these rows.
    ''' </summary>
    Private Shared Function Sales() As DataSet
        Dim table As New DataTable("source")
        table.Columns.Add("Id", GetType(Integer))
        table.Columns.Add("Region", GetType(String))
        table.Columns.Add("Amount", GetType(Decimal))
        table.Columns.Add("Card", GetType(String))
        table.Columns.Add("Email", GetType(String))
        table.Columns.Add("Day", GetType(DateTime))
        table.Rows.Add(1, "North", 10.5D, "4111222233334444", "ann@example.org", New DateTime(2026, 1, 5))
        table.Rows.Add(2, "South", 9D, "5500000000000004", "bo@example.org", New DateTime(2026, 2, 6))
        table.Rows.Add(3, "North", 100D, "340000000000009", "x", New DateTime(2026, 3, 7))
        table.Rows.Add(4, DBNull.Value, 20D, "", "cy@example.org", New DateTime(2026, 4, 8))
        Dim data As New DataSet()
        data.Tables.Add(table)
        Return data
    End Function

    ''' <summary>
    ''' Joins each row's values with "|" and converts them with the invariant culture, so decimals
    ''' print with a dot (10.5) whatever the machine culture. DBNull converts to an empty string,
    ''' which is why a null Region shows as an empty field.
    ''' </summary>
    Private Shared Function Rows(table As DataTable) As String()
        Return table.Rows.Cast(Of DataRow)().Select(Function(row) String.Join("|", row.ItemArray.Select(Function(value) Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)))).ToArray()
    End Function

    ''' <summary>
    ''' Trace of the rule order: Gross = Amount * 2 gives 21, 18, 200 and 40 for Ids 1 to 4. Gross
    ''' &gt;= 21 keeps Ids 1, 3 and 4. Region notnull then drops Id 4. The descending sort puts Id 3
    ''' (200) before Id 1 (21), so RowNumber 1 is Id 3.
    ''' </summary>
    <Fact>
    Public Sub E6_RulesRunInOrderOnACopy()
        Dim source = Sales()
        ' Id is absent from the columns list, so it is projected away. With True and "Id", the
        ' result gains a leading RowNumber column and the table is named "row", as the asserts
        ' below check.
        Dim result = DataTransformationEngine.Apply(source, "{
            calculations: [{ name: 'Gross', expression: 'Amount * 2', dataType: 'decimal' }],
            filters: [{ column: 'Gross', operator: 'ge', value: '21' }, { column: 'Region', operator: 'notnull' }],
            columns: [{ source: 'Region', name: 'Area' }, { source: 'Gross' }, { source: 'Day' }, { source: 'Card' }, { source: 'Email' }],
            sort: [{ column: 'Gross', direction: 'desc' }],
            formats: [{ column: 'Day', type: 'date', format: 'dd/MM/yyyy' }, { column: 'Gross', type: 'number', format: 'N1', culture: 'fr-FR' }],
            masks: [{ column: 'Card', type: 'partial', showLast: 4 }, { column: 'Email', type: 'email' }] }", True, "Id")
        Dim table = result.Tables(0)
        Assert.Equal("row", table.TableName)
        ' Columns come out in the order of the columns list, after RowNumber, and Region is
        ' renamed to Area.
        Assert.Equal({"RowNumber", "Area", "Gross", "Day", "Card", "Email"}, table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
        ' The fr-FR N1 format gives "200,0" with a decimal comma. The partial mask keeps the last
        ' 4 characters and stars the rest, so the length stays the same: 11 stars plus 0009 for Id
        ' 3's 15 characters. The email mask keeps the first letter and the domain, but "x" has no
        ' at sign and becomes "***".
        Assert.Equal({"1|North|200,0|07/03/2026|***********0009|***", "2|North|21,0|05/01/2026|************4444|a***@example.org"}, Rows(table))
        ' The source still has its six columns, so the Gross calculation was applied to a copy and
        ' not to the input.
        Assert.Equal(6, source.Tables(0).Columns.Count)
    End Sub

    <Fact>
    Public Sub E6_GroupingAggregatesAndOtherMasks()
        ' Id 4's null Region forms its own group with an empty key and sorts first. The unnamed
        ' avg gets the default name avg_Amount. An aggregate with only a name counts rows, like
        ' count, as the last field of each row shows.
        Dim table = DataTransformationEngine.Apply(Sales(), "{
            groupBy: ['Region'],
            aggregates: [{ function: 'count', name: 'N' }, { function: 'sum', column: 'Amount', name: 'Total' }, { function: 'avg', column: 'Amount' },
                         { function: 'min', column: 'Amount', name: 'Low' }, { function: 'max', column: 'Amount', name: 'High' }, { name: 'Rows' }],
            sort: [{ column: 'Region' }] }", False, "").Tables(0)
        Assert.Equal({"avg_Amount"}, table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).Where(Function(n) n.StartsWith("avg")))
        ' North holds Amounts 10.5 and 100: sum 110.5, avg 55.25, min 10.5, max 100, count 2.
        Assert.Equal({"|1|20|20|20|20|1", "North|2|110.5|55.25|10.5|100|2", "South|1|9|9|9|9|1"}, Rows(table))

        ' The Id filter leaves the single row for Id 1. A mask with no type falls back to the
        ' "[REDACTED]" replacement, and remove drops the column entirely.
        Dim masked = DataTransformationEngine.Apply(Sales(), "{ filters: [{ column: 'Id', operator: 'eq', value: '1' }],
            masks: [{ column: 'Region', type: 'hash' }, { column: 'Card' }, { column: 'Email', type: 'redact', replacement: '#' }, { column: 'Day', type: 'remove' }] }", False, Nothing).Tables(0)
        ' With Day removed, the fields are Id, Region, Amount, Card and Email, in that order.
        Dim values = Rows(masked).Single().Split("|"c)
        ' The hashed Region comes out as a 64-character string.
        Assert.Equal(64, values(1).Length)
        Assert.Equal({"1", "10.5", "[REDACTED]", "#"}, {values(0), values(2), values(3), values(4)})
        Assert.False(masked.Columns.Contains("Day"))
    End Sub

    ''' <summary>
    ''' The first seven cases filter Region and the rest filter Amount or Day. Text comparisons
    ''' ignore case ("north" and "OUT" still match). ne and endswith leave out the null Region of Id
    ''' 4. isnull finds only Id 4. gt 10 keeps 10.5, 100 and 20. The lt date case keeps January 5
    ''' and February 6.
    ''' </summary>
    <Theory>
    <InlineData("eq", "north", "1,3")>
    <InlineData("ne", "North", "2")>
    <InlineData("contains", "OUT", "2")>
    <InlineData("startswith", "no", "1,3")>
    <InlineData("endswith", "th", "1,2,3")>
    <InlineData("isnull", "", "4")>
    <InlineData("gt", "10", "1,3,4")>
    <InlineData("le", "9", "2")>
    <InlineData("lt", "2026-03-01", "1,2")>
    Public Sub E6_FilterOperators(op As String, value As String, ids As String)
        ' Picks the column that fits the operator's value type: Amount for the numeric cases, Day
        ' for the date case, Region for the rest.
        Dim column = If(op = "gt" OrElse op = "le", "Amount", If(op = "lt", "Day", "Region"))
        ' Doubled braces in the interpolated string produce the literal braces of the definition.
        Dim table = DataTransformationEngine.Apply(Sales(), $"{{ filters: [{{ column: '{column}', operator: '{op}', value: '{value}' }}] }}", False, "").Tables(0)
        ' The ids are compared in row order, so filtering must keep the source order.
        Assert.Equal(ids, String.Join(",", table.Rows.Cast(Of DataRow)().Select(Function(row) row("Id"))))
    End Sub

    <Fact>
    Public Sub E6_LookupAddsColumnsFromAManagedFile()
        ' The file is written under the managed files folder in a "lookup" subfolder, which the
        ' 'lookup:regions.csv' reference below resolves to.
        Dim folder = Path.Combine(AdministrationManager.GetFilesDirectory(), "lookup")
        Directory.CreateDirectory(folder)
        ' The quoted field "Smith, J" contains a comma and must be read as one value. The codes
        ' NORTH and south differ in case from the Region values.
        File.WriteAllText(Path.Combine(folder, "regions.csv"), "Code,Manager,Office" & vbLf & "NORTH,""Smith, J"",Oslo" & vbLf & "south,Doe,Rome" & vbLf)
        Dim table = DataTransformationEngine.Apply(Sales(), "{ lookup: { file: 'lookup:regions.csv', key: 'Region', lookupKey: 'Code', columns: { Manager: 'Boss' } },
            columns: [{ source: 'Id' }, { source: 'Boss' }] }", False, "").Tables(0)
        ' Keys match whatever their case. The null Region of Id 4 finds no match and leaves Boss
        ' empty. The columns map renames Manager to Boss.
        Assert.Equal({"1|Smith, J", "2|Doe", "3|Smith, J", "4|"}, Rows(table))
        ' A lookup file that cannot be found is reported as FileNotFoundException and not as an
        ' empty lookup.
        Assert.Throws(Of FileNotFoundException)(Function() DataTransformationEngine.Apply(Sales(), "{ lookup: { file: 'missing.csv', key: 'Region', lookupKey: 'Code', columns: { Manager: 'Boss' } } }", False, ""))
    End Sub

    <Theory>
    <InlineData("{ rows: [] }", "Unsupported transformation property 'rows'")>
    <InlineData("{ filters: [{ column: 'Id', operator: 'like', value: '1' }] }", "Unsupported filter operator 'like'")>
    <InlineData("{ masks: [{ column: 'Id', type: 'scramble' }] }", "Unsupported mask type")>
    <InlineData("{ sort: [{ column: 'Id', direction: 'up' }] }", "Sort direction")>
    <InlineData("{ aggregates: [{ function: 'median', column: 'Id' }] }", "Unsupported aggregate function")>
    <InlineData("{ calculations: [{ name: 'P', expression: 'Parent(x).Id' }] }", "Parent/child")>
    <InlineData("{ formats: [{ column: 'Id', type: 'money', format: 'N' }] }", "Format type")>
    <InlineData("{ lookup: { file: 'a.csv', key: 'Id', lookupKey: 'Code' } }", "Lookup columns")>
    <InlineData("[1]", "")>
    Public Sub E6_ValidateDefinitionRefuses(definition As String, message As String)
        ' The "[1]" case passes an empty message, so any exception at all satisfies Contains.
        Dim failure = Assert.ThrowsAny(Of Exception)(Sub() DataTransformationEngine.ValidateDefinition(definition))
        Assert.Contains(message, failure.Message)
        ' Apply must fail with the same exception type as ValidateDefinition for each bad
        ' definition.
        Assert.Throws(failure.GetType(), Function() DataTransformationEngine.Apply(Sales(), definition, False, ""))
    End Sub
End Class
