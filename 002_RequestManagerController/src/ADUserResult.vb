''' <summary>
''' A plain holder of six string properties describing one found account, with no logic of its own.
''' </summary>
Public Class ADUserResult
    Public Property Username As String
    Public Property SamAccountName As String
    Public Property DisplayName As String
    Public Property Email As String
    Public Property UserPrincipalName As String
    Public Property Source As String
End Class
