''' <summary>
''' Reads and writes request definitions as raw XML, either whole or one request at a time.
''' </summary>
Public Interface IRequestDefinitionRepository
    Function GetDataRequestsXml() As String
    Sub SaveDataRequestsXml(rawXml As String)
    Sub UpsertDataRequest(rawRequestXml As String)
    Sub DeleteDataRequest(requestKey As String, Optional deletedBy As String = "")
End Interface
