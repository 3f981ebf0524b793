' Stand-in for Mono's missing System.DirectoryServices.AccountManagement: the machine context reads
' this machine's local accounts from /etc/passwd (name:password:uid:gid:comment:home:shell).
Public Class PrincipalContext
    Implements IDisposable

    Public Sub New(contextType As ContextType)
    End Sub

    Friend Function ReadUsers() As List(Of UserPrincipal)
        Dim users As New List(Of UserPrincipal)()
        For Each line In File.ReadAllLines("/etc/passwd")
            Dim fields = line.Split(":"c)
            If fields.Length < 7 OrElse fields(0).Length = 0 Then Continue For
            ' The comment field's first part is the full name; an account whose shell refuses logins is disabled.
            Dim shell = fields(6).Trim()
            users.Add(New UserPrincipal(Me) With {
                .SamAccountName = fields(0),
                .DisplayName = fields(4).Split(","c)(0).Trim(),
                .Enabled = Not (shell.EndsWith("/nologin") OrElse shell.EndsWith("/false"))
            })
        Next
        Return users
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
