' Declares storage of sharing settings, returned as a dictionary keyed by request key.
Imports System.Collections.Generic

Public Interface IRequestSharingRepository
    Function GetRequestSharing() As Dictionary(Of String, SharingInfo)
    Sub UpsertRequestSharing(requestKey As String, sharing As SharingInfo)
    Sub DeleteRequestSharing(requestKey As String)
End Interface
