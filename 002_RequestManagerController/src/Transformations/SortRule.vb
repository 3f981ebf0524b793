Namespace Transformations

''' <summary>
''' Direction is free text, and this class does not restrict its values.
''' </summary>
Public Class SortRule
    Public Property Column As String
    Public Property Direction As String
End Class

End Namespace
