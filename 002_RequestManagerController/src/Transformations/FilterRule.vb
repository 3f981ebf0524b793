Namespace Transformations

''' <summary>
''' Operator is bracketed because it is a reserved word in Visual Basic.
''' </summary>
Public Class FilterRule
    Public Property Column As String
    Public Property [Operator] As String
    Public Property Value As String
End Class

End Namespace
