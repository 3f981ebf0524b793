' Implements the identity interface for XML storage by forwarding every call unchanged to an
' XmlRepositoryStore. It does not use XmlRepositoryBase; reading and writing roles, users, groups,
' menus and permissions all happen in the store. A store built by the public constructor belongs
' to this repository alone. The Friend constructor lets code in the assembly share one store with
' the XML request-definition and request-sharing repositories, which wrap the same store type.
Imports System.Collections.Generic

Namespace DataProviders.Xml
    Public NotInheritable Class XmlIdentityRepository
        Implements IIdentityRepository

        ''' <summary>
        ''' The only state this class holds. It is assigned once and never replaced.
        ''' </summary>
        Private ReadOnly _store As XmlRepositoryStore

        ''' <summary>
        ''' baseDirectory is passed to the store exactly as given, including the empty-string
        ''' default; how the store treats that value is decided there.
        ''' </summary>
        Public Sub New(Optional baseDirectory As String = "")
            Me.New(New XmlRepositoryStore(baseDirectory))
        End Sub

        ''' <summary>
        ''' Keeps the supplied store without a null test, so a Nothing store surfaces only when a
        ''' method is first called.
        ''' </summary>
        Friend Sub New(store As XmlRepositoryStore)
            _store = store
        End Sub

        Public Function GetAvailableMenus() As System.Collections.Generic.List(Of String) Implements IIdentityRepository.GetAvailableMenus
            Return _store.GetAvailableMenus()
        End Function

        Public Function GetRoles() As System.Collections.Generic.List(Of RoleData) Implements IIdentityRepository.GetRoles
            Return _store.GetRoles()
        End Function

        Public Sub AddRole(roleData As RoleData) Implements IIdentityRepository.AddRole
            _store.AddRole(roleData)
        End Sub

        Public Sub UpdateRole(roleId As String, roleData As RoleData) Implements IIdentityRepository.UpdateRole
            _store.UpdateRole(roleId, roleData)
        End Sub

        Public Sub DeleteRole(roleId As String) Implements IIdentityRepository.DeleteRole
            _store.DeleteRole(roleId)
        End Sub

        Public Function GetUsers() As List(Of UserData) Implements IIdentityRepository.GetUsers
            Return _store.GetUsers()
        End Function

        Public Sub AddUser(userData As UserData) Implements IIdentityRepository.AddUser
            _store.AddUser(userData)
        End Sub

        Public Sub UpdateUser(username As String, userData As UserData) Implements IIdentityRepository.UpdateUser
            _store.UpdateUser(username, userData)
        End Sub

        Public Sub DeleteUser(username As String) Implements IIdentityRepository.DeleteUser
            _store.DeleteUser(username)
        End Sub

        ''' <summary>
        ''' The permission dictionary is built by the store and returned unchanged.
        ''' </summary>
        Public Function GetUserPermissions(username As String) As Dictionary(Of String, String) Implements IIdentityRepository.GetUserPermissions
            Return _store.GetUserPermissions(username)
        End Function

        Public Function GetGroups() As System.Collections.Generic.List(Of GroupData) Implements IIdentityRepository.GetGroups
            Return _store.GetGroups()
        End Function

        ''' <summary>
        ''' The parameter name differs from the interface's, but the value is forwarded unchanged.
        ''' </summary>
        Public Function GetGroupsForUser(currentUsername As String) As List(Of GroupData) Implements IIdentityRepository.GetGroupsForUser
            Return _store.GetGroupsForUser(currentUsername)
        End Function

        Public Sub AddGroup(groupData As GroupData) Implements IIdentityRepository.AddGroup
            _store.AddGroup(groupData)
        End Sub

        Public Sub UpdateGroup(groupId As String, groupData As GroupData) Implements IIdentityRepository.UpdateGroup
            _store.UpdateGroup(groupId, groupData)
        End Sub

        Public Sub DeleteGroup(groupId As String) Implements IIdentityRepository.DeleteGroup
            _store.DeleteGroup(groupId)
        End Sub
    End Class
End Namespace
