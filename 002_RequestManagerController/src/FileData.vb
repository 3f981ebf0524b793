''' <summary>
''' A plain record of one file entry, with string fields (UpdatedOn included), a CanManage flag and
''' a RequestCount, and no logic.
''' </summary>
Public Class FileData
    Public Property Key As String
    Public Property Name As String
    Public Property Type As String
    Public Property Owner As String
    Public Property UpdatedOn As String
    Public Property UpdatedBy As String
    Public Property CanManage As Boolean
    Public Property RequestCount As Integer
End Class
