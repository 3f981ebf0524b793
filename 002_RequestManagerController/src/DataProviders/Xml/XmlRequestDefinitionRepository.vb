' Implements the request-definition interface for XML storage by forwarding each call unchanged to
' an XmlRepositoryStore, which reads and writes the raw request XML. The public constructor gives
' this repository its own store, while the Friend constructor lets code in the assembly share one
' store with other XML repositories.
Namespace DataProviders.Xml
    Public NotInheritable Class XmlRequestDefinitionRepository
        Implements IRequestDefinitionRepository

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

        Public Function GetDataRequestsXml() As String Implements IRequestDefinitionRepository.GetDataRequestsXml
            Return _store.GetDataRequestsXml()
        End Function

        Public Sub SaveDataRequestsXml(rawXml As String) Implements IRequestDefinitionRepository.SaveDataRequestsXml
            _store.SaveDataRequestsXml(rawXml)
        End Sub

        Public Sub UpsertDataRequest(rawRequestXml As String) Implements IRequestDefinitionRepository.UpsertDataRequest
            _store.UpsertDataRequest(rawRequestXml)
        End Sub

        ''' <summary>
        ''' Forwards deletedBy as received, including the empty-string default.
        ''' </summary>
        Public Sub DeleteDataRequest(requestKey As String, Optional deletedBy As String = "") Implements IRequestDefinitionRepository.DeleteDataRequest
            _store.DeleteDataRequest(requestKey, deletedBy)
        End Sub
    End Class
End Namespace
