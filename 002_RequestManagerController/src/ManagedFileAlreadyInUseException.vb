''' <summary>
''' Raised when an upload would replace a managed file that requests still use.
''' </summary>
Public Class ManagedFileAlreadyInUseException
    Inherits Exception

    Public ReadOnly Property RequestCount As Integer

    Public Sub New(ByVal requestCount As Integer)
        MyBase.New("The managed file is used by " & requestCount & " request(s).")
        Me.RequestCount = requestCount
    End Sub
End Class
