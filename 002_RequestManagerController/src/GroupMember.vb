''' <summary>
''' Pairs a username with an access string, set through the two-argument constructor or through the
''' properties.
''' </summary>
Public Class GroupMember
    Public Property Username As String
    Public Property Access As String


    Public Sub New()
    End Sub

    Public Sub New(ByVal username As String, ByVal access As String)
        Me.Username = username
        Me.Access = access
    End Sub
End Class
