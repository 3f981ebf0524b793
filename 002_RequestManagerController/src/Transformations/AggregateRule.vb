Namespace Transformations

''' <summary>
''' Function is bracketed because it is a reserved word in Visual Basic.
''' </summary>
Public Class AggregateRule
    Public Property [Function] As String
    Public Property Column As String
    Public Property Name As String
End Class

End Namespace
