' Runs a list of data requests in parallel up to a set degree, under one time limit for the whole
' batch and the caller's cancellation token. Progress is reported through an IBatchEventSink that
' defaults to logging. The String overload wraps the BatchExecutionState overload, adds the start
' and timeout events and the onTimeout callback, and reduces the failed keys to one. A request
' counts as failed only when the supplied delegate returns True.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Threading.Tasks

Namespace Scheduling
Public Class RequestBatchCoordinator

    Private ReadOnly poEventSink As IBatchEventSink

    Public Sub New()
        Me.New(New LoggingBatchEventSink())
    End Sub

    Public Sub New(loEventSink As IBatchEventSink)
        poEventSink = If(loEventSink, New LoggingBatchEventSink())
    End Sub

    Public Function Execute(laRequests As IList(Of DataRequest),
                            lnParallelism As Integer,
                            lnBatchTimeoutMilliseconds As Integer,
                            cancellationToken As CancellationToken,
                            executeRequest As Func(Of DataRequest, CancellationToken, Boolean),
                            Optional onTimeout As Action = Nothing) As String

        ' An empty or Nothing list returns an empty string without raising any event.
        If laRequests Is Nothing OrElse laRequests.Count = 0 Then
            Return String.Empty
        End If

        poEventSink.OnBatchStarting(laRequests.Count, Math.Max(1, lnParallelism), lnBatchTimeoutMilliseconds)

        ' The named onCancellation argument selects the other overload, since both share the same
        ' first five parameters.
        Dim loState As BatchExecutionState = Execute(laRequests,
                                                    lnParallelism,
                                                    lnBatchTimeoutMilliseconds,
                                                    cancellationToken,
                                                    executeRequest,
                                                    onCancellation:=Nothing)

        If loState.TimedOut Then
            poEventSink.OnBatchTimedOut(lnBatchTimeoutMilliseconds)
            onTimeout?.Invoke()
        End If

        If loState.FailedRequestKeys.Count > 0 Then
            ' Returns the last key added to the failure list, which under parallelism follows
            ' completion order; with parallelism 1 it is the last failing request in plan order.
            Return loState.FailedRequestKeys(loState.FailedRequestKeys.Count - 1)
        End If

        Return String.Empty

    End Function

    Public Function Execute(laRequests As IList(Of DataRequest),
                            lnParallelism As Integer,
                            lnBatchTimeoutMilliseconds As Integer,
                            cancellationToken As CancellationToken,
                            executeRequest As Func(Of DataRequest, CancellationToken, Boolean),
                            Optional onCancellation As Action(Of List(Of String)) = Nothing) As BatchExecutionState

        If laRequests Is Nothing OrElse laRequests.Count = 0 Then
            Return New BatchExecutionState(New List(Of String)(), False)
        End If

        Dim lsFailedRequestKeys As New List(Of String)
        Dim lbTimedOut As Boolean = False

        Using loBatchCts As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
            ' The linked source is cancelled by either the caller's token or this timer.
            ' CancelAfter with -1 never fires, and 0 fires before any request runs.
            loBatchCts.CancelAfter(lnBatchTimeoutMilliseconds)

            Try
                Parallel.ForEach(laRequests,
                                 New ParallelOptions With {
                                     .MaxDegreeOfParallelism = Math.Max(1, lnParallelism),
                                     .CancellationToken = loBatchCts.Token
                                 },
                                 Sub(request As DataRequest, loState As ParallelLoopState)
                                     ' Requests reached after cancellation are reported as
                                     ' skipped, and Stop keeps further iterations from starting;
                                     ' requests already running get the same token and end through
                                     ' their own checks.
                                     If loBatchCts.IsCancellationRequested Then
                                         poEventSink.OnRequestSkipped(If(request.RequestKey, String.Empty))
                                         loState.Stop()
                                         Exit Sub
                                     End If

                                     poEventSink.OnRequestStarted(If(request.RequestKey, String.Empty))
                                     Dim lbFailed As Boolean = executeRequest(request, loBatchCts.Token)
                                     If lbFailed Then
                                         ' Bodies run on several threads, so additions to the
                                         ' shared list are serialized.
                                         SyncLock lsFailedRequestKeys
                                             lsFailedRequestKeys.Add(If(request.RequestKey, String.Empty))
                                         End SyncLock
                                     End If
                                     poEventSink.OnRequestCompleted(If(request.RequestKey, String.Empty), Not lbFailed)
                                 End Sub)
            Catch ex As OperationCanceledException When loBatchCts.IsCancellationRequested AndAlso Not cancellationToken.IsCancellationRequested
            End Try

            ' The batch timed out only if the batch source was cancelled while the caller's token
            ' was not. The catch filter above swallows exactly that case, so a caller's
            ' cancellation still propagates as an exception.
            lbTimedOut = loBatchCts.IsCancellationRequested AndAlso Not cancellationToken.IsCancellationRequested
        End Using

        If lbTimedOut Then
            onCancellation?.Invoke(lsFailedRequestKeys)
        End If

        Return New BatchExecutionState(lsFailedRequestKeys, lbTimedOut)

    End Function

End Class

End Namespace
