' Declares create, read, update and delete operations for ConnectionData records, each addressed
' by a string id.
Imports System.Collections.Generic

Public Interface IConnectionRepository
    Function GetConnections() As List(Of ConnectionData)
    Function GetConnection(id As String) As ConnectionData
    Sub AddConnection(connectionData As ConnectionData)
    Sub UpdateConnection(connectionData As ConnectionData)
    Sub DeleteConnection(id As String)
End Interface
