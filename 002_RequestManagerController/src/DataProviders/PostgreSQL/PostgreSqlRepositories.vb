' Exposes PostgreSQL-backed data through six repository classes, one for each domain interface:
' identity, connections, managed file metadata, request definitions, request sharing and request
' history. Every class derives from PostgreSqlRepositoryBase, which holds one
' PostgreSqlRepositoryStore. Each interface method passes its arguments unchanged to the store
' method of the same name and returns the store's result as is. Apart from the constructor's null
' test, the repositories add no checks of their own. A public constructor builds a private store
' from a connection string. The Friend constructor lets assembly-internal code, such as
' PostgreSqlDataProvider, give one store to several repositories so they all work through the same
' instance.
Imports System.Collections.Generic

Namespace DataProviders.PostgreSQL
    Public MustInherit Class PostgreSqlRepositoryBase
        ''' <summary>
        ''' Assigned once in the constructor and never replaced. Private Protected limits access to
        ''' subclasses in this assembly, so the store type stays off the public surface.
        ''' </summary>
        Private Protected ReadOnly Store As PostgreSqlRepositoryStore

        ''' <summary>
        ''' Each repository built through this constructor gets its own new store. Two repositories
        ''' created from the same connection string therefore do not share a store instance.
        ''' </summary>
        Protected Sub New(connectionString As String)
            Me.New(New PostgreSqlRepositoryStore(connectionString))
        End Sub

        ''' <summary>
        ''' Entry point for a shared store, reached through each subclass's Friend constructor. A
        ''' Nothing store fails here, when the repository is built, rather than on its first data
        ''' call.
        ''' </summary>
        Friend Sub New(repositoryStore As PostgreSqlRepositoryStore)
            If repositoryStore Is Nothing Then
                Throw New ArgumentNullException("store")
            End If

            Store = repositoryStore
        End Sub
    End Class

    ''' <summary>
    ''' Menus, roles, users, permissions and groups pass straight through to the store. Roles and
    ''' groups are addressed by id, and users by username.
    ''' </summary>
    Public NotInheritable Class PostgreSqlIdentityRepository
        Inherits PostgreSqlRepositoryBase
        Implements IIdentityRepository

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' Lets code inside the assembly inject a store that is shared with the other repositories.
        ''' </summary>
        Friend Sub New(repositoryStore As PostgreSqlRepositoryStore)
            MyBase.New(repositoryStore)
        End Sub

        Public Function GetAvailableMenus() As List(Of String) Implements IIdentityRepository.GetAvailableMenus
            Return Store.GetAvailableMenus()
        End Function

        Public Function GetRoles() As List(Of RoleData) Implements IIdentityRepository.GetRoles
            Return Store.GetRoles()
        End Function

        Public Sub AddRole(value As RoleData) Implements IIdentityRepository.AddRole
            Store.AddRole(value)
        End Sub

        Public Sub UpdateRole(id As String, value As RoleData) Implements IIdentityRepository.UpdateRole
            Store.UpdateRole(id, value)
        End Sub

        Public Sub DeleteRole(id As String) Implements IIdentityRepository.DeleteRole
            Store.DeleteRole(id)
        End Sub

        Public Function GetUsers() As List(Of UserData) Implements IIdentityRepository.GetUsers
            Return Store.GetUsers()
        End Function

        Public Sub AddUser(value As UserData) Implements IIdentityRepository.AddUser
            Store.AddUser(value)
        End Sub

        Public Sub UpdateUser(username As String, value As UserData) Implements IIdentityRepository.UpdateUser
            Store.UpdateUser(username, value)
        End Sub

        Public Sub DeleteUser(username As String) Implements IIdentityRepository.DeleteUser
            Store.DeleteUser(username)
        End Sub

        ''' <summary>
        ''' Returns the dictionary exactly as the store builds it; this method adds no merging or
        ''' filtering.
        ''' </summary>
        Public Function GetUserPermissions(username As String) As Dictionary(Of String, String) Implements IIdentityRepository.GetUserPermissions
            Return Store.GetUserPermissions(username)
        End Function

        Public Function GetGroups() As List(Of GroupData) Implements IIdentityRepository.GetGroups
            Return Store.GetGroups()
        End Function

        Public Function GetGroupsForUser(username As String) As List(Of GroupData) Implements IIdentityRepository.GetGroupsForUser
            Return Store.GetGroupsForUser(username)
        End Function

        Public Sub AddGroup(value As GroupData) Implements IIdentityRepository.AddGroup
            Store.AddGroup(value)
        End Sub

        Public Sub UpdateGroup(id As String, value As GroupData) Implements IIdentityRepository.UpdateGroup
            Store.UpdateGroup(id, value)
        End Sub

        Public Sub DeleteGroup(id As String) Implements IIdentityRepository.DeleteGroup
            Store.DeleteGroup(id)
        End Sub
    End Class

    ''' <summary>
    ''' UpdateConnection takes only the record, so the store has to find the existing row from the
    ''' value itself. UpdateRole and UpdateGroup, by contrast, receive a separate id.
    ''' </summary>
    Public NotInheritable Class PostgreSqlConnectionRepository
        Inherits PostgreSqlRepositoryBase
        Implements IConnectionRepository

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Friend Sub New(repositoryStore As PostgreSqlRepositoryStore)
            MyBase.New(repositoryStore)
        End Sub

        Public Function GetConnections() As List(Of ConnectionData) Implements IConnectionRepository.GetConnections
            Return Store.GetConnections()
        End Function

        Public Function GetConnection(id As String) As ConnectionData Implements IConnectionRepository.GetConnection
            Return Store.GetConnection(id)
        End Function

        Public Sub AddConnection(value As ConnectionData) Implements IConnectionRepository.AddConnection
            Store.AddConnection(value)
        End Sub

        Public Sub UpdateConnection(value As ConnectionData) Implements IConnectionRepository.UpdateConnection
            Store.UpdateConnection(value)
        End Sub

        Public Sub DeleteConnection(id As String) Implements IConnectionRepository.DeleteConnection
            Store.DeleteConnection(id)
        End Sub
    End Class

    ''' <summary>
    ''' A file's metadata is addressed by the pair of file type and file name, as
    ''' DeleteFileMetadata's two arguments show. UpsertFileMetadata takes only the record, which
    ''' carries both parts of that key.
    ''' </summary>
    Public NotInheritable Class PostgreSqlManagedFileRepository
        Inherits PostgreSqlRepositoryBase
        Implements IManagedFileRepository

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Friend Sub New(repositoryStore As PostgreSqlRepositoryStore)
            MyBase.New(repositoryStore)
        End Sub

        Public Function GetFileMetadata() As List(Of FileData) Implements IManagedFileRepository.GetFileMetadata
            Return Store.GetFileMetadata()
        End Function

        Public Sub UpsertFileMetadata(value As FileData) Implements IManagedFileRepository.UpsertFileMetadata
            Store.UpsertFileMetadata(value)
        End Sub

        Public Sub DeleteFileMetadata(fileType As String, fileName As String) Implements IManagedFileRepository.DeleteFileMetadata
            Store.DeleteFileMetadata(fileType, fileName)
        End Sub
    End Class

    ''' <summary>
    ''' Request definitions travel as raw XML strings, both for the whole set (GetDataRequestsXml
    ''' and SaveDataRequestsXml) and for a single request (UpsertDataRequest). No parsing happens at
    ''' this layer.
    ''' </summary>
    Public NotInheritable Class PostgreSqlRequestRepository
        Inherits PostgreSqlRepositoryBase
        Implements IRequestDefinitionRepository

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Friend Sub New(repositoryStore As PostgreSqlRepositoryStore)
            MyBase.New(repositoryStore)
        End Sub

        Public Function GetDataRequestsXml() As String Implements IRequestDefinitionRepository.GetDataRequestsXml
            Return Store.GetDataRequestsXml()
        End Function

        Public Sub SaveDataRequestsXml(rawXml As String) Implements IRequestDefinitionRepository.SaveDataRequestsXml
            Store.SaveDataRequestsXml(rawXml)
        End Sub

        Public Sub UpsertDataRequest(rawRequestXml As String) Implements IRequestDefinitionRepository.UpsertDataRequest
            Store.UpsertDataRequest(rawRequestXml)
        End Sub

        ''' <summary>
        ''' deletedBy is optional for callers and is forwarded exactly as received, whether the
        ''' caller supplied it or the default was used.
        ''' </summary>
        Public Sub DeleteDataRequest(key As String, Optional deletedBy As String = "") Implements IRequestDefinitionRepository.DeleteDataRequest
            Store.DeleteDataRequest(key, deletedBy)
        End Sub
    End Class

    ''' <summary>
    ''' Maps request keys to SharingInfo. The whole map is read in one call, while writes and
    ''' deletes address a single key.
    ''' </summary>
    Public NotInheritable Class PostgreSqlRequestSharingRepository
        Inherits PostgreSqlRepositoryBase
        Implements IRequestSharingRepository

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Friend Sub New(repositoryStore As PostgreSqlRepositoryStore)
            MyBase.New(repositoryStore)
        End Sub

        Public Function GetRequestSharing() As Dictionary(Of String, SharingInfo) Implements IRequestSharingRepository.GetRequestSharing
            Return Store.GetRequestSharing()
        End Function

        Public Sub UpsertRequestSharing(key As String, value As SharingInfo) Implements IRequestSharingRepository.UpsertRequestSharing
            Store.UpsertRequestSharing(key, value)
        End Sub

        Public Sub DeleteRequestSharing(key As String) Implements IRequestSharingRepository.DeleteRequestSharing
            Store.DeleteRequestSharing(key)
        End Sub
    End Class

    ''' <summary>
    ''' Exposes history only as a lookup by request key; this interface has no method that writes
    ''' history.
    ''' </summary>
    Public NotInheritable Class PostgreSqlRequestHistoryRepository
        Inherits PostgreSqlRepositoryBase
        Implements IRequestHistoryRepository

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Friend Sub New(repositoryStore As PostgreSqlRepositoryStore)
            MyBase.New(repositoryStore)
        End Sub

        ''' <summary>
        ''' The key is passed through unchanged, and the list comes back exactly as the store
        ''' returns it.
        ''' </summary>
        Public Function GetRequestHistory(key As String) As List(Of RequestHistoryEntry) Implements IRequestHistoryRepository.GetRequestHistory
            Return Store.GetRequestHistory(key)
        End Function
    End Class
End Namespace
