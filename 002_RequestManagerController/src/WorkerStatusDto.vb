''' <summary>
''' Carries a snapshot of a background worker for health reporting. It holds the running, busy and
''' faulted flags, the last fault, and the start and completion times and duration of executions. It
''' also records per-batch and cumulative request counters, consecutive failed cycles, skipped
''' overlapping cycles, and the normal and error polling intervals. It only stores values and
''' computes nothing itself.
''' </summary>
Public Class WorkerStatusDto
    Public Property IsRunning As Boolean
    Public Property IsBusy As Boolean
    Public Property IsFaulted As Boolean
    Public Property LastExecutionTime As DateTime?
    Public Property LastFaultException As Exception
    Public Property HealthStatus As String
    Public Property StartedAtUtc As DateTime
    Public Property CurrentExecutionStartedAtUtc As DateTime?
    Public Property LastExecutionStartedAtUtc As DateTime?
    Public Property LastExecutionCompletedAtUtc As DateTime?
    Public Property LastExecutionDurationMilliseconds As Long?
    Public Property LastBatchRequestCount As Integer
    Public Property LastBatchSucceededCount As Integer
    Public Property LastBatchFailedCount As Integer
    Public Property TotalExecutionCycles As Long
    Public Property TotalSucceededRequests As Long
    Public Property TotalFailedRequests As Long
    Public Property ConsecutiveFailedCycles As Integer
    Public Property SkippedOverlappingCycles As Long
    Public Property PollingIntervalMilliseconds As Integer
    Public Property ErrorPollingIntervalMilliseconds As Integer
End Class
