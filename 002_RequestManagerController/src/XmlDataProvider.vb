' Serves every IDataProvider member from XML-backed repositories. The constructor builds one
' XmlRepositoryStore and six repositories. Each later member passes its arguments and return value
' straight to exactly one repository, with no validation, caching or locking of its own. The
' identity, request definition, sharing and history repositories share that single store object.
' The connection and file repositories receive only the store's BaseDirectory string. All six
' fields are ReadOnly, so the set of repositories is fixed once New returns.
Imports RequestManager.Controller.DataProviders.Xml

Public NotInheritable Class XmlDataProvider
    Implements IDataProvider

    ''' <summary>
    ''' One identity repository answers menus, roles, users, permissions and groups, so all of those
    ''' members work through the same object.
    ''' </summary>
    Private ReadOnly _identity As IIdentityRepository
    Private ReadOnly _connections As IConnectionRepository
    Private ReadOnly _files As IManagedFileRepository
    Private ReadOnly _requests As IRequestDefinitionRepository
    Private ReadOnly _sharing As IRequestSharingRepository
    Private ReadOnly _history As IRequestHistoryRepository

    ''' <summary>
    ''' baseDirectory goes only to the store. The connection and file repositories are given
    ''' store.BaseDirectory afterwards, so they see whatever value the store exposes, not
    ''' necessarily the raw argument.
    ''' </summary>
    Public Sub New(Optional baseDirectory As String = "")
        Dim store As New XmlRepositoryStore(baseDirectory)
        _identity = New XmlIdentityRepository(store)
        _connections = New XmlConnectionRepository(store.BaseDirectory)
        _files = New XmlManagedFileRepository(store.BaseDirectory)
        _requests = New XmlRequestDefinitionRepository(store)
        _sharing = New XmlRequestSharingRepository(store)
        _history = New XmlRequestHistoryRepository(store)
    End Sub

    ''' <summary>
    ''' Returns the same constant on every call, independent of the constructor's argument.
    ''' </summary>
    Public ReadOnly Property ProviderType As String Implements IDataProvider.ProviderType
        Get
            Return "xml"
        End Get
    End Property

    ' Roles / Menus
    Public Function GetAvailableMenus() As List(Of String) Implements IDataProvider.GetAvailableMenus
        Return _identity.GetAvailableMenus()
    End Function

    Public Function GetRoles() As List(Of RoleData) Implements IDataProvider.GetRoles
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

    ' Users / Permissions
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
    ''' The permission dictionary is returned exactly as the identity repository builds it. How an
    ''' unknown username is answered is decided there, not here.
    ''' </summary>
    Public Function GetUserPermissions(username As String) As Dictionary(Of String, String) Implements IDataProvider.GetUserPermissions
        Return _identity.GetUserPermissions(username)
    End Function

    ' Groups
    Public Function GetGroups() As List(Of GroupData) Implements IDataProvider.GetGroups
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

    ' Connections
    Public Function GetConnections() As List(Of ConnectionData) Implements IDataProvider.GetConnections
        Return _connections.GetConnections()
    End Function

    Public Function GetConnection(id As String) As ConnectionData Implements IDataProvider.GetConnection
        Return _connections.GetConnection(id)
    End Function

    Public Sub AddConnection(value As ConnectionData) Implements IDataProvider.AddConnection
        _connections.AddConnection(value)
    End Sub

    ''' <summary>
    ''' Unlike UpdateRole and UpdateGroup, no separate id is passed. The connection repository must
    ''' identify the record to replace from the value itself.
    ''' </summary>
    Public Sub UpdateConnection(value As ConnectionData) Implements IDataProvider.UpdateConnection
        _connections.UpdateConnection(value)
    End Sub

    Public Sub DeleteConnection(id As String) Implements IDataProvider.DeleteConnection
        _connections.DeleteConnection(id)
    End Sub

    ' Files
    Public Function GetFileMetadata() As List(Of FileData) Implements IDataProvider.GetFileMetadata
        Return _files.GetFileMetadata()
    End Function

    ''' <summary>
    ''' One call covers both insert and update. DeleteFileMetadata addresses the same entries by the
    ''' fileType and fileName pair rather than by a FileData value.
    ''' </summary>
    Public Sub UpsertFileMetadata(value As FileData) Implements IDataProvider.UpsertFileMetadata
        _files.UpsertFileMetadata(value)
    End Sub

    Public Sub DeleteFileMetadata(fileType As String, fileName As String) Implements IDataProvider.DeleteFileMetadata
        _files.DeleteFileMetadata(fileType, fileName)
    End Sub

    ' Requests / History / Sharing
    Public Function GetDataRequestsXml() As String Implements IDataProvider.GetDataRequestsXml
        Return _requests.GetDataRequestsXml()
    End Function

    Public Sub SaveDataRequestsXml(rawXml As String) Implements IDataProvider.SaveDataRequestsXml
        _requests.SaveDataRequestsXml(rawXml)
    End Sub

    Public Sub UpsertDataRequest(rawRequestXml As String) Implements IDataProvider.UpsertDataRequest
        _requests.UpsertDataRequest(rawRequestXml)
    End Sub

    ''' <summary>
    ''' deletedBy is optional and forwarded as given alongside the key. Any use of it is up to the
    ''' request definition repository.
    ''' </summary>
    Public Sub DeleteDataRequest(key As String, Optional deletedBy As String = "") Implements IDataProvider.DeleteDataRequest
        _requests.DeleteDataRequest(key, deletedBy)
    End Sub

    ''' <summary>
    ''' History is read through its own repository, but it is built on the same store object as the
    ''' request definitions.
    ''' </summary>
    Public Function GetRequestHistory(key As String) As List(Of RequestHistoryEntry) Implements IDataProvider.GetRequestHistory
        Return _history.GetRequestHistory(key)
    End Function

    ''' <summary>
    ''' Sharing entries are keyed by request key, the same key that UpsertRequestSharing and
    ''' DeleteRequestSharing take. The dictionary comes back as the sharing repository produces it.
    ''' </summary>
    Public Function GetRequestSharing() As Dictionary(Of String, SharingInfo) Implements IDataProvider.GetRequestSharing
        Return _sharing.GetRequestSharing()
    End Function

    Public Sub UpsertRequestSharing(key As String, value As SharingInfo) Implements IDataProvider.UpsertRequestSharing
        _sharing.UpsertRequestSharing(key, value)
    End Sub

    Public Sub DeleteRequestSharing(key As String) Implements IDataProvider.DeleteRequestSharing
        _sharing.DeleteRequestSharing(key)
    End Sub
End Class
