' Provides the SQL data provider's repositories, matching the PostgreSQL set in shape: one class
' for each domain interface, all built on SqlRepositoryBase and its single SqlRepositoryStore.
' Every interface method forwards its arguments unchanged to the store method of the same name and
' hands back the store's result. Any validation, querying and error reporting therefore lie in the
' store. Public constructors give each repository a private store built from a connection string,
' while the Friend constructors let internal wiring pass one store to all six so they share it.
Imports System.Collections.Generic

Namespace DataProviders.Sql
    Public MustInherit Class SqlRepositoryBase
        ''' <summary>
        ''' The only state the SQL repositories hold. It is read-only after construction and, being
        ''' Private Protected, visible only to subclasses in this assembly.
        ''' </summary>
        Private Protected ReadOnly Store As SqlRepositoryStore

        ''' <summary>
        ''' Creates a fresh SqlRepositoryStore for this one repository, so repositories built this
        ''' way never see one another's store instance.
        ''' </summary>
        Protected Sub New(connectionString As String)
            Me.New(New SqlRepositoryStore(connectionString))
        End Sub

        ''' <summary>
        ''' Rejects a Nothing store at construction, so a missing store is reported immediately
        ''' instead of as a failure inside the first data call.
        ''' </summary>
        Friend Sub New(repositoryStore As SqlRepositoryStore)
            If repositoryStore Is Nothing Then
                Throw New ArgumentNullException("store")
            End If

            Store = repositoryStore
        End Sub
    End Class

    ''' <summary>
    ''' Implements the identity interface by pure delegation. Role and group changes use an id key,
    ''' and user changes use a username key.
    ''' </summary>
    Public NotInheritable Class SqlIdentityRepository
        Inherits SqlRepositoryBase
        Implements IIdentityRepository

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' Used when one store is shared across repositories inside the assembly.
        ''' </summary>
        Friend Sub New(repositoryStore As SqlRepositoryStore)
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

        Public Function GetUserPermissions(username As String) As Dictionary(Of String, String) Implements IIdentityRepository.GetUserPermissions
            Return Store.GetUserPermissions(username)
        End Function

        Public Function GetGroups() As List(Of GroupData) Implements IIdentityRepository.GetGroups
            Return Store.GetGroups()
        End Function

        ''' <summary>
        ''' Groups are selected for the given username by the store; this wrapper neither filters
        ''' nor sorts the result.
        ''' </summary>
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
    ''' Connection records are read, added, updated and deleted through the store. An update carries
    ''' its identity inside the ConnectionData value rather than in a separate argument.
    ''' </summary>
    Public NotInheritable Class SqlConnectionRepository
        Inherits SqlRepositoryBase
        Implements IConnectionRepository

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Friend Sub New(repositoryStore As SqlRepositoryStore)
            MyBase.New(repositoryStore)
        End Sub

        Public Function GetConnections() As List(Of ConnectionData) Implements IConnectionRepository.GetConnections
            Return Store.GetConnections()
        End Function

        ''' <summary>
        ''' Returns whatever the store yields for the id, including its behaviour when no connection
        ''' matches.
        ''' </summary>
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
    ''' File metadata is upserted as a whole record and deleted by file type plus file name.
    ''' </summary>
    Public NotInheritable Class SqlManagedFileRepository
        Inherits SqlRepositoryBase
        Implements IManagedFileRepository

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Friend Sub New(repositoryStore As SqlRepositoryStore)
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
    ''' Request definitions cross this layer as raw XML text, for the full set and for single
    ''' requests alike, with no parsing here.
    ''' </summary>
    Public NotInheritable Class SqlRequestRepository
        Inherits SqlRepositoryBase
        Implements IRequestDefinitionRepository

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Friend Sub New(repositoryStore As SqlRepositoryStore)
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
        ''' The optional deletedBy value reaches the store unchanged, including when the default is
        ''' used.
        ''' </summary>
        Public Sub DeleteDataRequest(key As String, Optional deletedBy As String = "") Implements IRequestDefinitionRepository.DeleteDataRequest
            Store.DeleteDataRequest(key, deletedBy)
        End Sub
    End Class

    ''' <summary>
    ''' Sharing data is read as a dictionary keyed by request key and changed one key at a time.
    ''' </summary>
    Public NotInheritable Class SqlRequestSharingRepository
        Inherits SqlRepositoryBase
        Implements IRequestSharingRepository

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Friend Sub New(repositoryStore As SqlRepositoryStore)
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
    ''' Read-only history access: entries for a single request key, as the store returns them.
    ''' </summary>
    Public NotInheritable Class SqlRequestHistoryRepository
        Inherits SqlRepositoryBase
        Implements IRequestHistoryRepository

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Friend Sub New(repositoryStore As SqlRepositoryStore)
            MyBase.New(repositoryStore)
        End Sub

        Public Function GetRequestHistory(key As String) As List(Of RequestHistoryEntry) Implements IRequestHistoryRepository.GetRequestHistory
            Return Store.GetRequestHistory(key)
        End Function
    End Class
End Namespace
