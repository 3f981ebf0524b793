''' <summary>
''' Carries only a provider and a connection string, and holds no logic.
''' </summary>
Public Class ConnectionTestRequest
    Public Property Provider As String
    Public Property ConnectionString As String
End Class
