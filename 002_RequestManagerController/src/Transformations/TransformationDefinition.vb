Namespace Transformations

''' <summary>
''' Every list and Lookup start as Nothing because nothing initializes them, so readers must treat a
''' missing section as Nothing rather than as an empty list.
''' </summary>
Public Class TransformationDefinition
    Public Property JsonPath As String
    Public Property Columns As List(Of ColumnRule)
    Public Property Calculations As List(Of CalculationRule)
    Public Property Filters As List(Of FilterRule)
    Public Property Sort As List(Of SortRule)
    Public Property GroupBy As List(Of String)
    Public Property Aggregates As List(Of AggregateRule)
    Public Property Lookup As LookupRule
    Public Property Formats As List(Of FormatRule)
    Public Property Masks As List(Of MaskRule)
End Class

End Namespace
