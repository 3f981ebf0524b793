' Default IBatchEventSink for RequestBatchCoordinator, used when no sink or Nothing is passed. It
' writes each callback to the application log: batch start at Info, batch timeout at Error, and
' each request's skip, start and completion at Debug.
Namespace Scheduling
Public Class LoggingBatchEventSink
    Implements IBatchEventSink

    Public Sub OnBatchStarting(lnRequestCount As Integer, lnParallelism As Integer, lnTimeoutMilliseconds As Integer) Implements IBatchEventSink.OnBatchStarting
        Logger.Log.Info($"{NameOf(LoggingBatchEventSink)}: Starting batch with {lnRequestCount} requests (parallelism: {lnParallelism}, timeout: {lnTimeoutMilliseconds}ms)")
    End Sub

    Public Sub OnBatchTimedOut(lnTimeoutMilliseconds As Integer) Implements IBatchEventSink.OnBatchTimedOut
        Logger.Log.Error($"{NameOf(LoggingBatchEventSink)}: Batch execution exceeded timeout of {lnTimeoutMilliseconds}ms")
    End Sub

    ''' <summary>
    ''' Called for a request reached after the batch token was cancelled; an empty key means the
    ''' request had none.
    ''' </summary>
    Public Sub OnRequestSkipped(lsRequestKey As String) Implements IBatchEventSink.OnRequestSkipped
        Logger.Log.Debug($"{NameOf(LoggingBatchEventSink)}: Skipped queued request [{lsRequestKey}] because cancellation/timeout was requested")
    End Sub

    Public Sub OnRequestStarted(lsRequestKey As String) Implements IBatchEventSink.OnRequestStarted
        Logger.Log.Debug($"{NameOf(LoggingBatchEventSink)}: Started request [{lsRequestKey}]")
    End Sub

    ''' <summary>
    ''' lbSuccess is the inverse of the failure flag that the request delegate returned.
    ''' </summary>
    Public Sub OnRequestCompleted(lsRequestKey As String, lbSuccess As Boolean) Implements IBatchEventSink.OnRequestCompleted
        Logger.Log.Debug($"{NameOf(LoggingBatchEventSink)}: Completed request [{lsRequestKey}] with success={lbSuccess}")
    End Sub

End Class

End Namespace
