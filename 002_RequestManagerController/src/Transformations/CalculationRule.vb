Namespace Transformations

''' <summary>
''' Expression and DataType stay raw text; nothing here parses them.
''' </summary>
Public Class CalculationRule
    Public Property Name As String
    Public Property Expression As String
    Public Property DataType As String
End Class

End Namespace
