' Stand-in for Mono's missing System.DirectoryServices.AccountManagement: a local account.
Public MustInherit Class Principal
    Implements IDisposable

    Public Property SamAccountName As String
    Public Property DisplayName As String
    ' Local accounts carry no principal name.
    Public Property UserPrincipalName As String

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public MustInherit Class AuthenticablePrincipal
    Inherits Principal

    Public Property Enabled As Boolean?
End Class

Public Class UserPrincipal
    Inherits AuthenticablePrincipal

    Friend ReadOnly Context As PrincipalContext

    Public Sub New(context As PrincipalContext)
        Me.Context = context
    End Sub

    ' Local accounts carry no e-mail address.
    Public Property EmailAddress As String

    ''' <summary>
    ''' Ignores identityType and matches the account name case-sensitively; the real library honours
    ''' the identity type it is given.
    ''' </summary>
    Public Shared Function FindByIdentity(context As PrincipalContext, identityType As IdentityType, identityValue As String) As UserPrincipal
        Return context.ReadUsers().FirstOrDefault(Function(u) String.Equals(u.SamAccountName, identityValue, StringComparison.Ordinal))
    End Function
End Class
