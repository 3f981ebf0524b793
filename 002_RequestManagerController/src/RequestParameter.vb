''' <summary>
''' One name and value pair, both kept as strings.
''' </summary>
Public Class RequestParameter
    Public Property Name As String
    Public Property [Value] As String
End Class
