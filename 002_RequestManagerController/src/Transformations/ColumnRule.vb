Namespace Transformations

''' <summary>
''' Holds only two strings, and no validation happens in this class.
''' </summary>
Public Class ColumnRule
    Public Property Source As String
    Public Property Name As String
End Class

End Namespace
