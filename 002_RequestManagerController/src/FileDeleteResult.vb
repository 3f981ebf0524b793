''' <summary>
''' A success flag paired with a message text, and no logic.
''' </summary>
Public Class FileDeleteResult
    Public Property Success As Boolean
    Public Property Message As String
End Class
