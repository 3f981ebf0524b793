' Implements IDataProvider as a single facade over the PostgreSQL repositories. Each call is
' routed by subject to one of six repository fields: identity, connections, managed files, request
' definitions, request sharing and request history. The constructor builds one
' PostgreSqlRepositoryStore and passes it to every repository through the Friend constructors, so
' all calls made through this provider reach the same store instance. No method here adds logic;
' each forwards its arguments and returns the repository's result unchanged.
Imports System.Collections.Generic
Imports RequestManager.Controller.DataProviders.PostgreSQL

''' <summary>
''' Composition root for the PostgreSQL provider. It creates the shared PostgreSQL store once and wires it into the
''' bounded repositories.
''' </summary>
Public NotInheritable Class PostgreSqlDataProvider
    Implements IDataProvider

    ''' <summary>
    ''' Typed by interface, so the routing methods below depend only on repository contracts, not on
    ''' the PostgreSQL classes.
    ''' </summary>
    Private ReadOnly _identity As IIdentityRepository
    Private ReadOnly _connections As IConnectionRepository
    Private ReadOnly _files As IManagedFileRepository
    Private ReadOnly _requests As IRequestDefinitionRepository
    Private ReadOnly _sharing As IRequestSharingRepository
    Private ReadOnly _history As IRequestHistoryRepository

    ''' <summary>
    ''' Building the store once and passing it to every repository keeps them on a shared instance.
    ''' Using the repositories' connection-string constructors instead would give each repository
    ''' its own separate store.
    ''' </summary>
    Public Sub New(connectionString As String)
        Dim store As PostgreSqlRepositoryStore = New PostgreSqlRepositoryStore(connectionString)

        _identity = New PostgreSqlIdentityRepository(store)
        _connections = New PostgreSqlConnectionRepository(store)
        _files = New PostgreSqlManagedFileRepository(store)
        _requests = New PostgreSqlRequestRepository(store)

        _sharing = New PostgreSqlRequestSharingRepository(store)
        _history = New PostgreSqlRequestHistoryRepository(store)
    End Sub

    ''' <summary>
    ''' A fixed identifier for this provider, returned regardless of the connection string.
    ''' </summary>
    Public ReadOnly Property ProviderType As String Implements IDataProvider.ProviderType
        Get
            Return "postgresql"
        End Get
    End Property

    ''' <summary>
    ''' Menus, roles, users, permissions and groups all route to the identity repository.
    ''' </summary>
    Public Function GetAvailableMenus() As System.Collections.Generic.List(Of String) Implements IDataProvider.GetAvailableMenus
        Return _identity.GetAvailableMenus()
    End Function

    Public Function GetRoles() As System.Collections.Generic.List(Of RoleData) Implements IDataProvider.GetRoles
        Return _identity.GetRoles()
    End Function

    Public Sub AddRole(value As RoleData) Implements IDataProvider.AddRole
        _identity.AddRole(value)
    End Sub

    Public Sub UpdateRole(id As String, value As RoleData) Implements IDataProvider.UpdateRole
        _identity.UpdateRole(id, value)
    End Sub

    Public Sub DeleteRole(id As String) Implements IDataProvider.DeleteRole
        _identity.DeleteRole(id)
    End Sub

    Public Function GetUsers() As List(Of UserData) Implements IDataProvider.GetUsers
        Return _identity.GetUsers()
    End Function

    Public Sub AddUser(value As UserData) Implements IDataProvider.AddUser
        _identity.AddUser(value)
    End Sub

    Public Sub UpdateUser(username As String, value As UserData) Implements IDataProvider.UpdateUser
        _identity.UpdateUser(username, value)
    End Sub

    Public Sub DeleteUser(username As String) Implements IDataProvider.DeleteUser
        _identity.DeleteUser(username)
    End Sub

    ''' <summary>
    ''' The permission dictionary comes back exactly as the identity repository returns it.
    ''' </summary>
    Public Function GetUserPermissions(username As String) As Dictionary(Of String, String) Implements IDataProvider.GetUserPermissions
        Return _identity.GetUserPermissions(username)
    End Function

    Public Function GetGroups() As System.Collections.Generic.List(Of GroupData) Implements IDataProvider.GetGroups
        Return _identity.GetGroups()
    End Function

    Public Function GetGroupsForUser(username As String) As List(Of GroupData) Implements IDataProvider.GetGroupsForUser
        Return _identity.GetGroupsForUser(username)
    End Function

    Public Sub AddGroup(value As GroupData) Implements IDataProvider.AddGroup
        _identity.AddGroup(value)
    End Sub

    Public Sub UpdateGroup(id As String, value As GroupData) Implements IDataProvider.UpdateGroup
        _identity.UpdateGroup(id, value)
    End Sub

    Public Sub DeleteGroup(id As String) Implements IDataProvider.DeleteGroup
        _identity.DeleteGroup(id)
    End Sub

    ''' <summary>
    ''' Connection calls route to the connection repository; an update carries its id inside the
    ''' value.
    ''' </summary>
    Public Function GetConnections() As System.Collections.Generic.List(Of ConnectionData) Implements IDataProvider.GetConnections
        Return _connections.GetConnections()
    End Function

    Public Function GetConnection(id As String) As ConnectionData Implements IDataProvider.GetConnection
        Return _connections.GetConnection(id)
    End Function

    Public Sub AddConnection(value As ConnectionData) Implements IDataProvider.AddConnection
        _connections.AddConnection(value)
    End Sub

    Public Sub UpdateConnection(value As ConnectionData) Implements IDataProvider.UpdateConnection
        _connections.UpdateConnection(value)
    End Sub

    Public Sub DeleteConnection(id As String) Implements IDataProvider.DeleteConnection
        _connections.DeleteConnection(id)
    End Sub

    ''' <summary>
    ''' File metadata calls route to the managed-file repository, which addresses records by file
    ''' type and file name.
    ''' </summary>
    Public Function GetFileMetadata() As System.Collections.Generic.List(Of FileData) Implements IDataProvider.GetFileMetadata
        Return _files.GetFileMetadata()
    End Function

    Public Sub UpsertFileMetadata(value As FileData) Implements IDataProvider.UpsertFileMetadata
        _files.UpsertFileMetadata(value)
    End Sub

    Public Sub DeleteFileMetadata(fileType As String, fileName As String) Implements IDataProvider.DeleteFileMetadata
        _files.DeleteFileMetadata(fileType, fileName)
    End Sub

    ''' <summary>
    ''' Request definitions are passed as raw XML strings in both directions, with no parsing at
    ''' this layer.
    ''' </summary>
    Public Function GetDataRequestsXml() As String Implements IDataProvider.GetDataRequestsXml
        Return _requests.GetDataRequestsXml()
    End Function

    Public Sub SaveDataRequestsXml(rawXml As String) Implements IDataProvider.SaveDataRequestsXml
        _requests.SaveDataRequestsXml(rawXml)
    End Sub

    Public Sub UpsertDataRequest(rawXml As String) Implements IDataProvider.UpsertDataRequest
        _requests.UpsertDataRequest(rawXml)
    End Sub

    ''' <summary>
    ''' The optional deletedBy value reaches the request repository unchanged.
    ''' </summary>
    Public Sub DeleteDataRequest(key As String, Optional deletedBy As String = "") Implements IDataProvider.DeleteDataRequest
        _requests.DeleteDataRequest(key, deletedBy)
    End Sub

    ''' <summary>
    ''' History is read-only through this provider; nothing here writes history entries.
    ''' </summary>
    Public Function GetRequestHistory(key As String) As System.Collections.Generic.List(Of RequestHistoryEntry) Implements IDataProvider.GetRequestHistory
        Return _history.GetRequestHistory(key)
    End Function

    ''' <summary>
    ''' Sharing is read as one dictionary keyed by request key, while upserts and deletes below
    ''' address one key at a time.
    ''' </summary>
    Public Function GetRequestSharing() As System.Collections.Generic.Dictionary(Of String, SharingInfo) Implements IDataProvider.GetRequestSharing
        Return _sharing.GetRequestSharing()
    End Function

    Public Sub UpsertRequestSharing(key As String, value As SharingInfo) Implements IDataProvider.UpsertRequestSharing
        _sharing.UpsertRequestSharing(key, value)
    End Sub

    Public Sub DeleteRequestSharing(key As String) Implements IDataProvider.DeleteRequestSharing
        _sharing.DeleteRequestSharing(key)
    End Sub

End Class
