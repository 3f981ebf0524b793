Namespace Transformations

''' <summary>
''' ShowLast is 0 when unset, as all Integer properties are.
''' </summary>
Public Class MaskRule
    Public Property Column As String
    Public Property Type As String
    Public Property ShowLast As Integer
    Public Property Replacement As String
End Class

End Namespace
