' Implements the request-sharing interface for XML storage. Every read, upsert and delete of a
' request key's SharingInfo goes unchanged to an XmlRepositoryStore. The store is either built
' privately from a base directory or shared through the Friend constructor.
Imports System.Collections.Generic

Namespace DataProviders.Xml
    Public NotInheritable Class XmlRequestSharingRepository
        Implements IRequestSharingRepository

        Private ReadOnly _store As XmlRepositoryStore

        Public Sub New(Optional baseDirectory As String = "")
            Me.New(New XmlRepositoryStore(baseDirectory))
        End Sub

        ''' <summary>
        ''' Keeps the supplied store without a null test.
        ''' </summary>
        Friend Sub New(store As XmlRepositoryStore)
            _store = store
        End Sub

        Public Function GetRequestSharing() As Dictionary(Of String, SharingInfo) Implements IRequestSharingRepository.GetRequestSharing
            Return _store.GetRequestSharing()
        End Function

        Public Sub UpsertRequestSharing(requestKey As String, sharing As SharingInfo) Implements IRequestSharingRepository.UpsertRequestSharing
            _store.UpsertRequestSharing(requestKey, sharing)
        End Sub

        Public Sub DeleteRequestSharing(requestKey As String) Implements IRequestSharingRepository.DeleteRequestSharing
            _store.DeleteRequestSharing(requestKey)
        End Sub
    End Class
End Namespace
