''' <summary>
''' Defines a background request worker: its lifecycle, its status, and the data and edits a
''' management UI needs. Start, Stop and RunOnce drive execution, and GetStatus reports one of four
''' WorkerStatus values. The rest of the contract reads requests, their history and XML, changes
''' requests, their review status and sharing, runs test requests and connection tests, and returns
''' log text either whole or as a given number of lines.
''' </summary>
Public Enum WorkerStatus
    Stopped
    Running
    Busy
    Faulted
End Enum

Public Interface IRequestWorker
    Sub Start()
    Sub [Stop]()
    Sub RunOnce()

    ' Status and monitoring
    Function GetStatus() As WorkerStatus
    Function GetStatusDetails() As WorkerStatusDto
    Function GetLastExecutionResultsInfo() As String

    ' Management UI data provider
    Function GetRequestList() As List(Of RequestListItem)
    Function GetRequestHistory(requestKey As String) As List(Of RequestHistoryEntry)
    Function GetRequestDetails(requestKey As String) As RequestDetails
    Function GetRequestXml(requestKey As String) As String

    ' CRUD operations
    Sub AddRequest(request As RequestDetails)
    Sub UpdateRequest(request As RequestDetails)
    Sub UpdateRequestReviewStatus(requestKey As String, reviewStatus As String, approver As String, comment As String)
    Sub UpdateSharing(requestKey As String, sharing As SharingInfo)
    Sub DeleteRequest(requestKey As String, Optional deletedBy As String = "")
    Function DeleteExecutionResults(executionIds As IEnumerable(Of String)) As Integer
    Function TestRequest(request As RequestDetails) As String

    ' Connection testing
    Function TestConnection(connectionInfo As ConnectionTestRequest) As ConnectionTestResult

    ' Live log content
    Function getLogContent() As String
    Function getLogContent(lineCount As Integer) As List(Of String)

End Interface
