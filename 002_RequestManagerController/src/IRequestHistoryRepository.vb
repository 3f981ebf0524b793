' Declares a lookup of the history entries recorded for one request key.
Imports System.Collections.Generic

Public Interface IRequestHistoryRepository
    Function GetRequestHistory(requestKey As String) As List(Of RequestHistoryEntry)
End Interface
