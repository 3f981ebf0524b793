' Exposes identity administration (menus, roles, users, per-user permissions and groups) as one
' facade over an IIdentityRepository. The repository comes from a factory that is called again for
' every operation, so each call uses whatever instance the factory returns at that moment. Every
' public member resolves the repository through Provider and forwards its arguments unchanged,
' with no validation of its own.
Option Strict On
Option Explicit On

Namespace Administration
    Public NotInheritable Class IdentityAdministrationService
        ''' <summary>
        ''' Invoked once per operation rather than once at construction, so the factory decides
        ''' whether instances are shared or created per call.
        ''' </summary>
        Private ReadOnly _providerFactory As Func(Of IIdentityRepository)

        Public Sub New(providerFactory As Func(Of IIdentityRepository))
            ' A missing factory is rejected here, so Provider only has to guard against the
            ' factory returning Nothing.
            If providerFactory Is Nothing Then
                Throw New ArgumentNullException(NameOf(providerFactory))
            End If
            _providerFactory = providerFactory
        End Sub

        ''' <summary>
        ''' Every operation goes through this method, so a factory that yields Nothing surfaces as
        ''' InvalidOperationException before any repository work starts.
        ''' </summary>
        Private Function Provider() As IIdentityRepository
            Dim repository = _providerFactory.Invoke()
            If repository Is Nothing Then
                Throw New InvalidOperationException("The administration data provider is unavailable.")
            End If
            Return repository
        End Function

        Public Function GetAvailableMenus() As List(Of String)
            Return Provider().GetAvailableMenus()
        End Function

        Public Function GetRoles() As List(Of RoleData)
            Return Provider().GetRoles()
        End Function

        Public Function GetUsers() As List(Of UserData)
            Return Provider().GetUsers()
        End Function

        Public Function GetUserPermissions(username As String) As Dictionary(Of String, String)
            Return Provider().GetUserPermissions(username)
        End Function

        Public Function GetGroups() As List(Of GroupData)
            Return Provider().GetGroups()
        End Function

        Public Function GetGroupsForUser(username As String) As List(Of GroupData)
            Return Provider().GetGroupsForUser(username)
        End Function

        Public Sub AddRole(role As RoleData)
            Provider().AddRole(role)
        End Sub

        Public Sub UpdateRole(roleId As String, role As RoleData)
            Provider().UpdateRole(roleId, role)
        End Sub

        Public Sub DeleteRole(roleId As String)
            Provider().DeleteRole(roleId)
        End Sub

        Public Sub AddUser(user As UserData)
            Provider().AddUser(user)
        End Sub

        Public Sub UpdateUser(username As String, user As UserData)
            Provider().UpdateUser(username, user)
        End Sub

        Public Sub DeleteUser(username As String)
            Provider().DeleteUser(username)
        End Sub

        Public Sub AddGroup(group As GroupData)
            Provider().AddGroup(group)
        End Sub

        Public Sub UpdateGroup(groupId As String, group As GroupData)
            Provider().UpdateGroup(groupId, group)
        End Sub

        Public Sub DeleteGroup(groupId As String)
            Provider().DeleteGroup(groupId)
        End Sub
    End Class
End Namespace
