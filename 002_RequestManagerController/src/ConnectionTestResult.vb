''' <summary>
''' Holds a success flag and an error message, and holds no logic.
''' </summary>
Public Class ConnectionTestResult
    Public Property IsSuccess As Boolean
    Public Property ErrorMessage As String
End Class
