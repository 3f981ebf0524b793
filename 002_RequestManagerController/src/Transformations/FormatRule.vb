Namespace Transformations

''' <summary>
''' Culture stays a plain string; nothing here checks that it is valid.
''' </summary>
Public Class FormatRule
    Public Property Column As String
    Public Property Type As String
    Public Property Format As String
    Public Property Culture As String
End Class

End Namespace
