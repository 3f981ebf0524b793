Imports System.Collections.Generic

Namespace DataProviders.Xml
    ''' <summary>
    ''' Read-only access to request history, since this interface has no write member.
    ''' </summary>
    Public NotInheritable Class XmlRequestHistoryRepository
        Implements IRequestHistoryRepository

        ''' <summary>
        ''' Every read goes through this store, which a constructor sets once and nothing replaces.
        ''' </summary>
        Private ReadOnly _store As XmlRepositoryStore

        ''' <summary>
        ''' Builds a new store over the given base directory and passes it to the Friend
        ''' constructor.
        ''' </summary>
        Public Sub New(Optional baseDirectory As String = "")
            Me.New(New XmlRepositoryStore(baseDirectory))
        End Sub

        ''' <summary>
        ''' Lets code in the same assembly supply an existing store instead of building one from a
        ''' directory.
        ''' </summary>
        Friend Sub New(store As XmlRepositoryStore)
            _store = store
        End Sub

        ''' <summary>
        ''' Passes the key straight to the store, so the returned list and its handling of unknown
        ''' keys come from there.
        ''' </summary>
        Public Function GetRequestHistory(requestKey As String) As System.Collections.Generic.List(Of RequestHistoryEntry) Implements IRequestHistoryRepository.GetRequestHistory
            Return _store.GetRequestHistory(requestKey)
        End Function
    End Class
End Namespace
