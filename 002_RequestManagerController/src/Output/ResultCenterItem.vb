' Holds the metadata for one stored result file as plain settable properties, with the creation
' time kept as a string rather than a date.
Namespace Output
    Public Class ResultCenterItem
        Public Property Id As String
        Public Property RequestKey As String
        Public Property RequestTitle As String
        Public Property CreatedUtc As String
        Public Property RowCount As Integer
        Public Property Format As String
        Public Property FileName As String
        Public Property ContentType As String
        Public Property SizeBytes As Long
        Public Property Sha256 As String
    End Class
End Namespace
