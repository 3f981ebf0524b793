' Turns paged JSON responses into a DataSet with one string-typed table for downstream processing.
' ReadPaged calls the supplied fetchPage for each URL and follows "@odata.nextLink" until it is
' absent. It gathers items from a JSONPath selection or the "value" array and keeps the last delta
' link seen. ToDataSet flattens those items into a "RESULT" DataSet with a "row" table.
' FilterIncremental then keeps only rows past a stored checkpoint and reports the new highest
' value, using date, number or text ordering.
Imports System.Data
Imports System.Globalization
Imports System.Threading
Imports Newtonsoft.Json.Linq

Namespace Sources
    Public Class PagedJsonResult
        Public Property Data As DataSet
        Public Property DeltaLink As String
        ''' <summary>
        ''' Counts the pages fetched, including the first page.
        ''' </summary>
        Public Property PagesRead As Integer
    End Class

    Public NotInheritable Class TabularJsonReader
        Private Sub New()
        End Sub

        ''' <summary>
        ''' fetchPage must return a JObject for each URL. Cancellation is checked before each fetch.
        ''' </summary>
        Public Shared Function ReadPaged(ByVal initialUrl As String, ByVal fetchPage As Func(Of String, JObject), ByVal cancellationToken As CancellationToken, Optional ByVal maxPages As Integer = 1000, Optional ByVal jsonPath As String = "") As PagedJsonResult
            If String.IsNullOrWhiteSpace(initialUrl) Then Throw New ArgumentException("Initial URL cannot be empty.", NameOf(initialUrl))
            Dim items = New JArray()
            Dim nextUrl = initialUrl
            Dim deltaLink = String.Empty
            Dim pagesRead As Integer

            Do While Not String.IsNullOrWhiteSpace(nextUrl)
                cancellationToken.ThrowIfCancellationRequested()
                pagesRead += 1
                ' maxPages below 1 still allows one page. With maxPages 3, the fourth iteration
                ' throws before fetching.
                If pagesRead > Math.Max(1, maxPages) Then Throw New InvalidOperationException("Source pagination exceeded the configured maximum of " & maxPages & " pages.")
                Dim page = fetchPage(nextUrl)
                Dim pageItems As JArray = Nothing
                If Not String.IsNullOrWhiteSpace(jsonPath) Then
                    pageItems = New JArray()
                    For Each selected In page.SelectTokens(jsonPath)
                        ' Array matches are flattened into single items, while any other match,
                        ' such as an object or scalar, becomes one item.
                        If TypeOf selected Is JArray Then
                            For Each item In CType(selected, JArray)
                                pageItems.Add(item)
                            Next
                        Else
                            pageItems.Add(selected)
                        End If
                    Next
                Else
                    pageItems = TryCast(page("value"), JArray)
                End If
                ' Only without a jsonPath can pageItems still be Nothing here. A page lacking a
                ' "value" array then becomes one item itself. When a path matches nothing, the
                ' page adds no rows.
                If pageItems Is Nothing AndAlso page.Type = JTokenType.Object Then pageItems = New JArray(page)
                If pageItems IsNot Nothing Then
                    For Each item In pageItems
                        items.Add(item)
                    Next
                End If
                nextUrl = TokenText(page("@odata.nextLink"))
                Dim pageDelta = TokenText(page("@odata.deltaLink"))
                ' A later page's delta link replaces an earlier one. Pages without one leave the
                ' earlier value in place.
                If Not String.IsNullOrWhiteSpace(pageDelta) Then deltaLink = pageDelta
            Loop

            Return New PagedJsonResult() With {
                .Data = ToDataSet(items),
                .DeltaLink = deltaLink,
                .PagesRead = pagesRead
            }
        End Function

        Public Shared Function ToDataSet(ByVal items As JArray) As DataSet
            Dim resultSet = New DataSet("RESULT")
            Dim table = New DataTable("row")
            resultSet.Tables.Add(table)
            If items Is Nothing Then Return resultSet

            ' Columns are the union of property names across all object items, sorted and
            ' deduplicated without regard to case. An empty array therefore yields a table with no
            ' columns.
            Dim columns = New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each item In items.OfType(Of JObject)()
                For Each prop In item.Properties()
                    columns.Add(prop.Name)
                Next
            Next
            For Each columnName In columns
                table.Columns.Add(columnName, GetType(String))
            Next
            ' Every item adds a row, even one that is not an object, which adds a blank row, so
            ' the row count matches the item count.
            For Each item In items
                Dim row = table.NewRow()
                Dim jsonObject = TryCast(item, JObject)
                If jsonObject IsNot Nothing Then
                    For Each column As DataColumn In table.Columns
                        Dim value = jsonObject(column.ColumnName)
                        row(column) = TokenValue(value)
                    Next
                End If
                table.Rows.Add(row)
            Next
            Return resultSet
        End Function

        ''' <summary>
        ''' nextCheckpoint starts as the incoming checkpoint, so on early return the caller can
        ''' store it back unchanged.
        ''' </summary>
        Public Shared Function FilterIncremental(ByVal data As DataSet, ByVal fieldName As String, ByVal checkpoint As String, ByRef nextCheckpoint As String) As DataSet
            nextCheckpoint = checkpoint
            If data Is Nothing OrElse data.Tables.Count = 0 OrElse String.IsNullOrWhiteSpace(fieldName) Then Return data
            Dim source = data.Tables(0)
            If Not source.Columns.Contains(fieldName) Then Throw New InvalidOperationException("Incremental field '" & fieldName & "' was not returned by the source.")
            ' Clone copies the schema only; rows are added below.
            Dim filteredTable = source.Clone()
            For Each row As DataRow In source.Rows
                Dim value = (If(row(fieldName), String.Empty)).ToString()
                ' Only values strictly greater than the checkpoint are kept, and an empty
                ' checkpoint keeps every row. With checkpoint "5" and values 3, 7, 6, the result
                ' keeps 7 and 6.
                Dim include = String.IsNullOrWhiteSpace(checkpoint) OrElse CompareCheckpoint(value, checkpoint) > 0
                If include Then filteredTable.ImportRow(row)
                ' This is tracked over every row, including excluded ones, so the example above
                ' yields "7".
                If String.IsNullOrWhiteSpace(nextCheckpoint) OrElse CompareCheckpoint(value, nextCheckpoint) > 0 Then nextCheckpoint = value
            Next
            Dim filtered = New DataSet("RESULT")
            filteredTable.TableName = "row"
            filtered.Tables.Add(filteredTable)
            Return filtered
        End Function

        ''' <summary>
        ''' Tries a date comparison first, then invariant-culture decimals, then ordinal text. Both
        ''' sides must parse for a typed comparison to apply.
        ''' </summary>
        Private Shared Function CompareCheckpoint(ByVal left As String, ByVal right As String) As Integer
            Dim leftDate As DateTimeOffset
            Dim rightDate As DateTimeOffset
            If DateTimeOffset.TryParse(left, leftDate) AndAlso DateTimeOffset.TryParse(right, rightDate) Then Return leftDate.CompareTo(rightDate)
            Dim leftNumber As Decimal
            Dim rightNumber As Decimal
            If Decimal.TryParse(left, NumberStyles.Any, CultureInfo.InvariantCulture, leftNumber) AndAlso Decimal.TryParse(right, NumberStyles.Any, CultureInfo.InvariantCulture, rightNumber) Then Return leftNumber.CompareTo(rightNumber)
            Return StringComparer.Ordinal.Compare(If(left, String.Empty), If(right, String.Empty))
        End Function

        Private Shared Function TokenText(ByVal token As JToken) As String
            ' An absent or JSON-null link gives an empty string, which ends the paging loop.
            Return If(token Is Nothing OrElse token.Type = JTokenType.Null, String.Empty, token.ToString())
        End Function

        Private Shared Function TokenValue(ByVal token As JToken) As String
            If token Is Nothing OrElse token.Type = JTokenType.Null Then Return String.Empty
            If token.Type = JTokenType.Object OrElse token.Type = JTokenType.Array Then Return token.ToString(Newtonsoft.Json.Formatting.None)
            If token.Type = JTokenType.Date Then
                Dim value = CType(token, JValue).Value
                ' A DateTime with Local or Unspecified kind takes the machine's local offset
                ' before conversion to UTC.
                Dim offset = If(TypeOf value Is DateTimeOffset, CType(value, DateTimeOffset), New DateTimeOffset(CType(value, DateTime)))
                ' Dates become UTC text without fractional seconds, so values from different
                ' offsets compare and sort consistently.
                Return offset.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss'Z'", CultureInfo.InvariantCulture)
            End If
            Return token.ToString()
        End Function
    End Class
End Namespace
