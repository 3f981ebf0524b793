Imports System.Threading

Namespace Scheduling
    ''' <summary>
    ''' Runs a batch of requests and returns the key of the first request whose delegate returned
    ''' True, or an empty string if none did. Requests run one at a time or with bounded
    ''' parallelism.
    ''' </summary>
    Public NotInheritable Class RequestBatchCoordinator
        Public Function Execute(requests As IEnumerable(Of DataRequest), maxParallelRequests As Integer, batchTimeoutMilliseconds As Integer, cancellationToken As CancellationToken, executeRequest As Func(Of DataRequest, CancellationToken, Boolean), Optional onTimeout As Action = Nothing) As String
            If requests Is Nothing Then Throw New ArgumentNullException(NameOf(requests))
            If executeRequest Is Nothing Then Throw New ArgumentNullException(NameOf(executeRequest))
            Dim requestList = requests.ToList()
            ' A zero or negative limit is treated as 1, which selects the sequential path.
            Dim parallelLimit = Math.Max(1, maxParallelRequests)
            ' With one slot or at most one request, requests run inline in list order. The batch
            ' timeout does not apply on this path; only the caller's token can stop it.
            If parallelLimit = 1 OrElse requestList.Count <= 1 Then
                Dim firstExecutedKey = String.Empty
                For Each request In requestList
                    cancellationToken.ThrowIfCancellationRequested()
                    If executeRequest(request, cancellationToken) AndAlso String.IsNullOrWhiteSpace(firstExecutedKey) Then firstExecutedKey = request.RequestKey
                Next
                Return firstExecutedKey
            End If

            Dim resultLock = New Object()
            Dim firstKey = String.Empty
            Using cancellation = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
                cancellation.CancelAfter(batchTimeoutMilliseconds)
                Dim linkedCancellationToken = cancellation.Token
                Using throttler = New SemaphoreSlim(parallelLimit)
                    ' ToArray starts every task at once, and the semaphore keeps at most
                    ' parallelLimit of them running the delegate.
                    Dim requestTasks = requestList.Select(Function(request) Task.Run(Async Function()
                                                                                     Await throttler.WaitAsync(linkedCancellationToken)
                                                                                     Try
                                                                                         If executeRequest(request, linkedCancellationToken) Then
                                                                                             SyncLock resultLock
                                                                                                 ' In parallel mode "first" means the first request
                                                                                                 ' to finish successfully, not the first in list
                                                                                                 ' order.
                                                                                                 If String.IsNullOrWhiteSpace(firstKey) Then firstKey = request.RequestKey
                                                                                             End SyncLock
                                                                                         End If
                                                                                     Finally
                                                                                         ' Release sits in Finally so that a request that
                                                                                         ' throws still frees its slot.
                                                                                         throttler.Release()
                                                                                     End Try
                                                                                 End Function, linkedCancellationToken)).ToArray()
                    Try
                        Task.WaitAll(requestTasks, linkedCancellationToken)
                    Catch ex As OperationCanceledException
                        ' Cancellation by the caller is rethrown unchanged. Otherwise the linked
                        ' token was cancelled by CancelAfter, so the batch is reported as a
                        ' timeout.
                        If cancellationToken.IsCancellationRequested Then Throw
                        If onTimeout IsNot Nothing Then onTimeout()
                        Throw New OperationCanceledException("Batch execution timeout", ex, linkedCancellationToken)
                    End Try
                End Using
            End Using
            Return firstKey
        End Function
    End Class
End Namespace
