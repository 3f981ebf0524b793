' Exposes a SQL-backed data provider by forwarding every call to one of six repositories. The
' constructor builds a single SqlRepositoryStore from the connection string and hands that same
' instance to every repository, so they all work through one shared store. Each public member
' passes its arguments straight to one repository and returns that repository's result unchanged,
' with no caching, validation or translation here. Members implementing one interface are not
' always served by one repository. The IRequestRepository members are split across the request,
' history and sharing repositories.
Imports RequestManager.Controller.DataProviders.Sql

''' <summary>
''' Sealed, so the forwarding set below is all the behaviour the type has. Because its members
''' implement IIdentityRepository, IConnectionRepository, IManagedFileRepository and
''' IRequestRepository members while only IDataProvider is listed, IDataProvider must inherit those
''' interfaces.
''' </summary>
Public NotInheritable Class SqlDataProvider
    Implements IDataProvider

    ''' <summary>
    ''' Each field is assigned once in the constructor and never replaced, so each member always
    ''' reaches the same repository instance for the provider's lifetime.
    ''' </summary>
    Private ReadOnly _identity As IIdentityRepository
    Private ReadOnly _connections As IConnectionRepository
    Private ReadOnly _files As IManagedFileRepository
    Private ReadOnly _requests As IRequestDefinitionRepository
    Private ReadOnly _sharing As IRequestSharingRepository
    Private ReadOnly _history As IRequestHistoryRepository

    Public Sub New(connectionString As String)
        ' One store shared by all six repositories below. Creating a separate store per repository
        ' would give them separate store objects for the same connection string.
        Dim store As New SqlRepositoryStore(connectionString)
        _identity = New SqlIdentityRepository(store)
        _connections = New SqlConnectionRepository(store)
        _files = New SqlManagedFileRepository(store)
        _requests = New SqlRequestRepository(store)
        _sharing = New SqlRequestSharingRepository(store)
        _history = New SqlRequestHistoryRepository(store)
    End Sub

    ''' <summary>
    ''' Returns a fixed identifier. It does not depend on the connection string or any repository
    ''' state.
    ''' </summary>
    Public ReadOnly Property ProviderType As String Implements IDataProvider.ProviderType
        Get
            Return "sql"
        End Get
    End Property

    ''' <summary>
    ''' Identity members (menus, roles, users, permissions, groups) all forward to _identity, keyed
    ''' by id for roles and groups and by username for users.
    ''' </summary>
    Public Function GetAvailableMenus() As List(Of String) Implements IIdentityRepository.GetAvailableMenus
        Return _identity.GetAvailableMenus()
    End Function

    Public Function GetRoles() As List(Of RoleData) Implements IIdentityRepository.GetRoles
        Return _identity.GetRoles()
    End Function

    Public Sub AddRole(value As RoleData) Implements IIdentityRepository.AddRole
        _identity.AddRole(value)
    End Sub

    Public Sub UpdateRole(id As String, value As RoleData) Implements IIdentityRepository.UpdateRole
        _identity.UpdateRole(id, value)
    End Sub

    Public Sub DeleteRole(id As String) Implements IIdentityRepository.DeleteRole
        _identity.DeleteRole(id)
    End Sub

    Public Function GetUsers() As List(Of UserData) Implements IIdentityRepository.GetUsers
        Return _identity.GetUsers()
    End Function

    Public Sub AddUser(value As UserData) Implements IIdentityRepository.AddUser
        _identity.AddUser(value)
    End Sub

    Public Sub UpdateUser(username As String, value As UserData) Implements IIdentityRepository.UpdateUser
        _identity.UpdateUser(username, value)
    End Sub

    Public Sub DeleteUser(username As String) Implements IIdentityRepository.DeleteUser
        _identity.DeleteUser(username)
    End Sub

    Public Function GetUserPermissions(username As String) As Dictionary(Of String, String) Implements IIdentityRepository.GetUserPermissions
        Return _identity.GetUserPermissions(username)
    End Function

    Public Function GetGroups() As List(Of GroupData) Implements IIdentityRepository.GetGroups
        Return _identity.GetGroups()
    End Function

    Public Function GetGroupsForUser(username As String) As List(Of GroupData) Implements IIdentityRepository.GetGroupsForUser
        Return _identity.GetGroupsForUser(username)
    End Function

    Public Sub AddGroup(value As GroupData) Implements IIdentityRepository.AddGroup
        _identity.AddGroup(value)
    End Sub

    Public Sub UpdateGroup(id As String, value As GroupData) Implements IIdentityRepository.UpdateGroup
        _identity.UpdateGroup(id, value)
    End Sub

    Public Sub DeleteGroup(id As String) Implements IIdentityRepository.DeleteGroup
        _identity.DeleteGroup(id)
    End Sub

    ''' <summary>
    ''' Connection members forward to _connections. Update takes only the value, so any key it needs
    ''' must come from inside the ConnectionData.
    ''' </summary>
    Public Function GetConnections() As List(Of ConnectionData) Implements IConnectionRepository.GetConnections
        Return _connections.GetConnections()
    End Function

    Public Function GetConnection(id As String) As ConnectionData Implements IConnectionRepository.GetConnection
        Return _connections.GetConnection(id)
    End Function

    Public Sub AddConnection(value As ConnectionData) Implements IConnectionRepository.AddConnection
        _connections.AddConnection(value)
    End Sub

    Public Sub UpdateConnection(value As ConnectionData) Implements IConnectionRepository.UpdateConnection
        _connections.UpdateConnection(value)
    End Sub

    Public Sub DeleteConnection(id As String) Implements IConnectionRepository.DeleteConnection
        _connections.DeleteConnection(id)
    End Sub

    ''' <summary>
    ''' File metadata is added or replaced through a single upsert call. Deletion identifies an
    ''' entry by the pair of file type and file name rather than a single key.
    ''' </summary>
    Public Function GetFileMetadata() As List(Of FileData) Implements IManagedFileRepository.GetFileMetadata
        Return _files.GetFileMetadata()
    End Function

    Public Sub UpsertFileMetadata(value As FileData) Implements IManagedFileRepository.UpsertFileMetadata
        _files.UpsertFileMetadata(value)
    End Sub

    Public Sub DeleteFileMetadata(fileType As String, fileName As String) Implements IManagedFileRepository.DeleteFileMetadata
        _files.DeleteFileMetadata(fileType, fileName)
    End Sub

    ''' <summary>
    ''' Whole-set XML load and save, and single-request upsert, go to the request-definition
    ''' repository as raw XML strings with no parsing here.
    ''' </summary>
    Public Function GetDataRequestsXml() As String Implements IRequestRepository.GetDataRequestsXml
        Return _requests.GetDataRequestsXml()
    End Function

    Public Sub SaveDataRequestsXml(rawXml As String) Implements IRequestRepository.SaveDataRequestsXml
        _requests.SaveDataRequestsXml(rawXml)
    End Sub

    Public Sub UpsertDataRequest(rawXml As String) Implements IRequestRepository.UpsertDataRequest
        _requests.UpsertDataRequest(rawXml)
    End Sub

    ''' <summary>
    ''' deletedBy is passed through exactly as received, including the default when the caller omits
    ''' it.
    ''' </summary>
    Public Sub DeleteDataRequest(key As String, Optional deletedBy As String = "") Implements IRequestRepository.DeleteDataRequest
        _requests.DeleteDataRequest(key, deletedBy)
    End Sub

    ''' <summary>
    ''' Although declared on IRequestRepository, history is served by the separate history
    ''' repository, not by _requests.
    ''' </summary>
    Public Function GetRequestHistory(key As String) As List(Of RequestHistoryEntry) Implements IRequestRepository.GetRequestHistory
        Return _history.GetRequestHistory(key)
    End Function

    ''' <summary>
    ''' Sharing reads and writes also bypass _requests and go to the sharing repository, keyed by
    ''' the same request key string.
    ''' </summary>
    Public Function GetRequestSharing() As Dictionary(Of String, SharingInfo) Implements IRequestRepository.GetRequestSharing
        Return _sharing.GetRequestSharing()
    End Function

    Public Sub UpsertRequestSharing(key As String, value As SharingInfo) Implements IRequestRepository.UpsertRequestSharing
        _sharing.UpsertRequestSharing(key, value)
    End Sub

    Public Sub DeleteRequestSharing(key As String) Implements IRequestRepository.DeleteRequestSharing
        _sharing.DeleteRequestSharing(key)
    End Sub
End Class
