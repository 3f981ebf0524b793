' Callbacks RequestBatchCoordinator raises when a batch starts or times out, and when each request
' is skipped, started or completed.
Namespace Scheduling
Public Interface IBatchEventSink

    Sub OnBatchStarting(lnRequestCount As Integer, lnParallelism As Integer, lnTimeoutMilliseconds As Integer)
    Sub OnBatchTimedOut(lnTimeoutMilliseconds As Integer)
    Sub OnRequestSkipped(lsRequestKey As String)
    Sub OnRequestStarted(lsRequestKey As String)
    Sub OnRequestCompleted(lsRequestKey As String, lbSuccess As Boolean)

End Interface
End Namespace
