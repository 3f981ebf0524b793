''' <summary>
''' A plain record of one connection entry: five strings plus an integer RequestCount, with no
''' logic.
''' </summary>
Public Class ConnectionData
    Public Property Id As String
    Public Property Name As String
    Public Property Provider As String
    Public Property ConnectionString As String
    Public Property Description As String
    Public Property RequestCount As Integer
End Class
