Namespace Transformations

''' <summary>
''' Columns starts as Nothing, since no constructor creates the dictionary.
''' </summary>
Public Class LookupRule
    Public Property File As String
    Public Property Key As String
    Public Property LookupKey As String
    Public Property Columns As Dictionary(Of String, String)
End Class

End Namespace
