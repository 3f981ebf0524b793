' Runs the configured data requests on a polling timer and serves status, results and request
' edits to IRequestWorker callers. Timer ticks and RunOnce both enter ExecuteWork, which checks
' the expiry and enable settings, claims _isBusy under _lock, runs the cached DataRequests with
' the current cancellation token, records batch counters and switches the timer between the normal
' and error intervals. Edits write through the same cached instance under _lock and then replace
' it, deferring the replacement to the end of a running cycle. A second timer, guarded by
' _maintenanceLock, prunes execution history and is rebuilt when retention settings change.
Imports RequestManager.Logging
Imports RequestManager.Core
Imports System.IO
Imports System.Xml
Imports RequestManager.Contracts
Imports System.Threading
Imports Newtonsoft.Json

''' <summary>
''' Status and counter fields are guarded by _lock, while the cleanup timer and _disposed use the
''' separate _maintenanceLock, so reconfiguring or disposing the cleanup timer does not wait on
''' _lock.
''' </summary>
Public Class RequestWorker
    Implements IRequestWorker, IDisposable

#Region "Fields"
    ''' <summary>
    ''' Polling timer created by Start, its period switched between _interval and _errorInterval by
    ''' ExecuteWork, and disposed and set to Nothing by Stop.
    ''' </summary>
    Private _timer As Timer
    Private ReadOnly _lock As New Object()
    Private ReadOnly _maintenanceLock As New Object()
    Private _executionHistoryCleanupTimer As Timer
    ''' <summary>
    ''' Used as a 0/1 flag through Interlocked.Exchange so that a cleanup tick arriving while
    ''' another cleanup runs returns at once instead of pruning twice.
    ''' </summary>
    Private _executionHistoryCleanupRunning As Integer
    Private _disposed As Boolean
    Private _isRunning As Boolean = False
    ''' <summary>
    ''' True from the moment ExecuteWork claims a cycle until its Finally block; it makes
    ''' overlapping ticks skip and makes edits defer the rebuild of _cachedDataRequests.
    ''' </summary>
    Private _isBusy As Boolean = False
    ''' <summary>
    ''' Set by a failed Start or a failed cycle and cleared by Start and at the beginning of each
    ''' cycle; it outranks every other state in GetStatus and GetHealthStatus.
    ''' </summary>
    Private _isFaulted As Boolean = False
    Private _lastFaultException As Exception = Nothing
    ''' <summary>
    ''' Milliseconds, read once in the constructor, so a changed configuration value only takes
    ''' effect in a new instance.
    ''' </summary>
    Private ReadOnly _interval As Integer
    Private ReadOnly _errorInterval As Integer
    ''' <summary>
    ''' Local time from DateTime.Now, unlike the UTC timestamps below.
    ''' </summary>
    Private _lastExecutionTime As DateTime?
    ''' <summary>
    ''' Replaced after each cycle, after deletions and after cleanup; GetLastExecutionResultsInfo
    ''' serialises whatever it holds.
    ''' </summary>
    Private _lastExecutionResults As New List(Of DataRequestExecutionResult)
    ''' <summary>
    ''' Set once at construction, not by Start, so it does not move when the worker is stopped and
    ''' started again.
    ''' </summary>
    Private ReadOnly _startedAtUtc As DateTime = DateTime.UtcNow
    Private _currentExecutionStartedAtUtc As DateTime?
    Private _lastExecutionStartedAtUtc As DateTime?
    Private _lastExecutionCompletedAtUtc As DateTime?
    Private _lastExecutionDurationMilliseconds As Long?
    Private _lastBatchRequestCount As Integer
    Private _lastBatchSucceededCount As Integer
    Private _lastBatchFailedCount As Integer
    Private _totalExecutionCycles As Long
    Private _totalSucceededRequests As Long
    Private _totalFailedRequests As Long
    ''' <summary>
    ''' Counts cycles in a row that had at least one failed request or threw; a cycle with zero
    ''' failures resets it to 0, and any value above 0 makes GetHealthStatus report Degraded.
    ''' </summary>
    Private _consecutiveFailedCycles As Integer
    ''' <summary>
    ''' Incremented each time a tick arrives while the previous cycle is still busy.
    ''' </summary>
    Private _skippedOverlappingCycles As Long

    ' Cancellation token source for graceful shutdown
    Private _cancellationTokenSource As New CancellationTokenSource()

    ''' <summary>
    ''' Reads the intervals, loads the initial DataRequests instance and its saved results, and
    ''' starts the cleanup timer; the polling timer waits for Start. A failure building DataRequests
    ''' is logged, not thrown, leaving _cachedDataRequests Nothing, so ExecuteWork builds one on its
    ''' first cycle while the edit methods throw InvalidOperationException until then.
    ''' </summary>
    Public Sub New()
        ' Subscribed first so that changes to the retention settings reach
        ' ConfigureExecutionHistoryCleanupTimer; Dispose removes this handler.
        AddHandler AdministrationManager.SettingUpdated, AddressOf OnSettingUpdated
        ' Defaults are a poll every 60000 ms and, after a failed cycle, every 30000 ms.
        _interval = GetConfigValue("RequestWorker-Interval", 60000)
        _errorInterval = GetConfigValue("RequestWorker-ErrorInterval", 30000)

        Try
            _cachedDataRequests = New DataRequests()
            Dim initialResults As List(Of DataRequestExecutionResult) = Nothing
            ' A failure reading past results leaves an empty list so construction still succeeds.
            Try
                initialResults = _cachedDataRequests.GetLastExecutionResults()
            Catch ex As Exception
                initialResults = New List(Of DataRequestExecutionResult)()
                Try
                    Logger.Log.[Error](Me.[GetType]().Name & ": Error fetching last execution results after Execute()", ex)
                Catch
                End Try
            End Try

            If initialResults IsNot Nothing Then
                _lastExecutionResults = initialResults
            End If
        Catch ex As Exception
            Logger.Log.[Error](Me.[GetType]().Name & ": Failed to initialize DataRequests", ex)
        End Try

        ' Runs after _cachedDataRequests is set because with a retention of 0 the cleanup timer
        ' fires at once, and CleanupExecutionHistory returns early when no instance exists.
        ConfigureExecutionHistoryCleanupTimer()
    End Sub

    ' IRequestWorker implementation
    Public Sub Start() Implements IRequestWorker.Start
        ' A second call while running returns without touching the timer. Each real start clears
        ' the fault state from an earlier session.
        SyncLock _lock

            If _isRunning Then
                Return
            End If

            Try
                ' Reset fault state for new execution session
                _isFaulted = False
                _lastFaultException = Nothing
                ' Create a new CancellationTokenSource to avoid reuse of cancelled token
                _cancellationTokenSource = New CancellationTokenSource()
                ' A fresh CancellationTokenSource is needed because Stop cancels the previous one
                ' for good. The first tick comes after 1000 ms, then every _interval ms until
                ' ExecuteWork changes the period.
                _timer = New Timer(AddressOf TimerTick, Nothing, 1000, _interval)
                _isRunning = True
            Catch ex As Exception
                ' The worker stays stopped but is marked Faulted, an alert is sent and the
                ' exception is rethrown to the caller.
                _isFaulted = True
                _lastFaultException = ex
                Logger.Log.[Error](Me.[GetType]().Name & ": Failed to start RequestWorker", ex)
                GlobalUtility.SendServiceAlert("RequestWorker Start Failed", "Failed to initialize timer: " & ex.Message, ex.StackTrace, Nothing)
                Throw
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Cancels the token first so a running DataRequests.Execute can end early, then halts and
    ''' disposes the timer. Stop does not wait for an in-flight cycle; that cycle still runs its
    ''' Finally block, and its null-conditional timer change then finds Nothing or a disposed timer.
    ''' </summary>
    Public Sub [Stop]() Implements IRequestWorker.Stop
        SyncLock _lock

            If Not _isRunning Then
                Return
            End If

            Try
                ' Cancel any ongoing execution
                _cancellationTokenSource?.Cancel()
            Catch
                ' ignore cancellation errors
            End Try

            Try
                ' Timeout.Infinite for both due time and period stops further callbacks before the
                ' timer is disposed.
                _timer?.Change(Timeout.Infinite, Timeout.Infinite)
            Catch ex As Exception
                Try
                    Logger.Log.Error(Me.[GetType]().Name & ": Error when changing timer in Stop()", ex)
                Catch
                    ' swallow logging errors
                End Try
            End Try
            Try
                _timer?.Dispose()
            Catch
                ' ignore dispose errors
            End Try

            _timer = Nothing
            _isRunning = False
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs a cycle on the caller's thread. Because ExecuteWork returns when _isRunning is False,
    ''' this does nothing on a stopped worker, and it is skipped and counted when a cycle is already
    ''' busy.
    ''' </summary>
    Public Sub RunOnce() Implements IRequestWorker.RunOnce
        ExecuteWork()
    End Sub

    ''' <summary>
    ''' The order of checks sets precedence: a worker that is still running but whose last cycle
    ''' threw reports Faulted, not Running or Busy.
    ''' </summary>
    Public Function GetStatus() As WorkerStatus Implements IRequestWorker.GetStatus
        SyncLock _lock
            If _isFaulted Then Return WorkerStatus.Faulted
            If Not _isRunning Then Return WorkerStatus.Stopped
            If _isBusy Then Return WorkerStatus.Busy
            Return WorkerStatus.Running
        End SyncLock
    End Function

    ''' <summary>
    ''' All fields are copied inside one _lock block, so counters that a cycle updates together are
    ''' also read together.
    ''' </summary>
    Public Function GetStatusDetails() As WorkerStatusDto Implements IRequestWorker.GetStatusDetails
        SyncLock _lock
            Return New WorkerStatusDto() With {
                .IsRunning = _isRunning,
                .IsBusy = _isBusy,
                .IsFaulted = _isFaulted,
                .LastFaultException = _lastFaultException,
                .LastExecutionTime = _lastExecutionTime,
                .HealthStatus = GetHealthStatus(),
                .StartedAtUtc = _startedAtUtc,
                .CurrentExecutionStartedAtUtc = _currentExecutionStartedAtUtc,
                .LastExecutionStartedAtUtc = _lastExecutionStartedAtUtc,
                .LastExecutionCompletedAtUtc = _lastExecutionCompletedAtUtc,
                .LastExecutionDurationMilliseconds = _lastExecutionDurationMilliseconds,
                .LastBatchRequestCount = _lastBatchRequestCount,
                .LastBatchSucceededCount = _lastBatchSucceededCount,
                .LastBatchFailedCount = _lastBatchFailedCount,
                .TotalExecutionCycles = _totalExecutionCycles,
                .TotalSucceededRequests = _totalSucceededRequests,
                .TotalFailedRequests = _totalFailedRequests,
                .ConsecutiveFailedCycles = _consecutiveFailedCycles,
                .SkippedOverlappingCycles = _skippedOverlappingCycles,
                .PollingIntervalMilliseconds = _interval,
                .ErrorPollingIntervalMilliseconds = _errorInterval
            }
        End SyncLock
    End Function

    ''' <summary>
    ''' Called only from GetStatusDetails while _lock is held. Same precedence as GetStatus plus a
    ''' Degraded level: a running, idle worker with one or more consecutive failed cycles gives
    ''' Degraded, with none gives Healthy.
    ''' </summary>
    Private Function GetHealthStatus() As String
        If _isFaulted Then Return "Faulted"
        If Not _isRunning Then Return "Stopped"
        If _isBusy Then Return "Busy"
        If _consecutiveFailedCycles > 0 Then Return "Degraded"
        Return "Healthy"
    End Function

    ''' <summary>
    ''' Timer callback on a thread-pool thread; the state argument is unused.
    ''' </summary>
    Private Sub TimerTick(state As Object)
        ExecuteWork()
    End Sub

    ''' <summary>
    ''' Runs one polling cycle in stages: gate checks on expiry and the enable setting without the
    ''' lock, claiming the busy flag under _lock, running the requests and recording results with
    ''' the lock taken only for short updates, and a Finally block that releases the flag, stamps
    ''' timings and applies any deferred rebuild. Exceptions from the run itself are logged, alerted
    ''' and counted rather than thrown to the timer.
    ''' </summary>
    Private Sub ExecuteWork()
        ' When AdministrationManager reports the version as expired the cycle is skipped entirely,
        ' leaving counters and the timer period unchanged.
        If AdministrationManager.IsVersionExpired() Then
            Try
                Logger.Log.Warn(Me.[GetType]().Name & ": License is expired. Request execution is suspended.")
            Catch
            End Try
            Return
        End If

        Try
            Dim configValue As String = Nothing
            Try
                ' The ExecuteRequest setting comes from AdministrationManager first and falls back
                ' to the RequestWorker-ExecuteRequest configuration node when blank or unreadable.
                configValue = AdministrationManager.GetSettingValue("RequestWorker", "ExecuteRequest", Nothing)
            Catch
                configValue = Nothing
            End Try
            If String.IsNullOrWhiteSpace(configValue) Then
                Try
                    Dim configNode = Settings.GetConfigXML("RequestWorker-ExecuteRequest")
                    If configNode IsNot Nothing Then
                        configValue = configNode.Value
                    End If
                Catch
                    configValue = Nothing
                End Try
            End If

            ' A missing or blank value leaves execution enabled; only a present value other than
            ' true, 1, yes or y disables it, compared trimmed and lower-cased. For example " Yes "
            ' enables and "on" disables.
            If Not String.IsNullOrWhiteSpace(configValue) Then
                Dim normalizedValue = configValue.Trim().ToLower()
                Dim isEnabled As Boolean = (normalizedValue = "true" OrElse normalizedValue = "1" OrElse normalizedValue = "yes" OrElse normalizedValue = "y")
                If Not isEnabled Then
                    Try
                        Logger.Log.Info(Me.[GetType]().Name & ": ExecuteRequest is disabled by configuration. Skipping execution.")
                    Catch
                    End Try
                    Return
                End If
            End If
        Catch
        End Try

        SyncLock _lock
            ' Overlap guard: a tick that arrives while the previous cycle is busy is counted and
            ' dropped, not queued.
            If _isBusy Then
                _skippedOverlappingCycles += 1
                Logger.Log.Warn(Me.[GetType]().Name & ": Poll skipped because the previous execution cycle is still running.")
                Return
            End If

            ' Checked after the busy test, so a tick or RunOnce on a stopped worker returns
            ' without starting a cycle.
            If Not _isRunning Then
                Return
            End If

            _isBusy = True
            ' Clearing the fault flag here means Faulted describes only the most recent cycle.
            _isFaulted = False
            _currentExecutionStartedAtUtc = DateTime.UtcNow
            ' This start time is the cutoff used below to separate this cycle's results from older
            ' ones.
            _lastExecutionStartedAtUtc = _currentExecutionStartedAtUtc
        End SyncLock

        Try
            Dim currentRequests As DataRequests = Nothing
            SyncLock _lock
                currentRequests = _cachedDataRequests
            End SyncLock

            ' Lazy creation for when the constructor could not build the instance. The new object
            ' is built outside _lock and, if another thread installed one meanwhile, disposed so
            ' that only one instance is cached.
            If currentRequests Is Nothing Then
                Dim newDataRequests = New DataRequests()
                SyncLock _lock
                    If _cachedDataRequests Is Nothing Then
                        _cachedDataRequests = newDataRequests
                        currentRequests = newDataRequests
                    Else
                        newDataRequests.Dispose()
                        currentRequests = _cachedDataRequests
                    End If
                End SyncLock
            End If

            ' If Execute throws OperationCanceledException after Stop cancels the token, the
            ' matching handler below logs it without counting a failure.
            currentRequests.Execute(_cancellationTokenSource.Token)

            Dim executionResults As List(Of DataRequestExecutionResult) = Nothing
            Try
                ' A failure reading results after a successful Execute gives an empty list, so the
                ' cycle counts zero requests instead of faulting.
                executionResults = currentRequests.GetLastExecutionResults()
            Catch ex As Exception
                executionResults = New List(Of DataRequestExecutionResult)()
                Try
                    Logger.Log.[Error](Me.[GetType]().Name & ": Error fetching last execution results after Execute()", ex)
                Catch
                End Try
            End Try

            If executionResults IsNot Nothing Then
                _lastExecutionResults = executionResults
            End If

            ' Only results whose LastChecked, in UTC, is at or after this cycle's start count;
            ' with a start of 10:00:00 UTC, a result checked at 09:59:30 by an earlier cycle is
            ' excluded and one checked at 10:00:03 is included. Null entries are skipped.
            Dim currentBatchResults = (If(executionResults, New List(Of DataRequestExecutionResult)())).
                Where(Function(result) result IsNot Nothing AndAlso result.LastChecked.ToUniversalTime() >= _lastExecutionStartedAtUtc.Value).
                ToList()
            Dim successCount = currentBatchResults.Where(Function(result) result.Success).Count()
            ' Everything not marked Success counts as a failure; 5 results with 3 successes give 2
            ' failures.
            Dim failureCount = currentBatchResults.Count - successCount
            SyncLock _lock
                _lastBatchRequestCount = currentBatchResults.Count
                _lastBatchSucceededCount = successCount
                _lastBatchFailedCount = failureCount
                _totalExecutionCycles += 1
                _totalSucceededRequests += successCount
                _totalFailedRequests += failureCount
                ' One failed request makes the whole cycle count as failed; 10 requests with 1
                ' failure still increments _consecutiveFailedCycles.
                If failureCount > 0 Then
                    _consecutiveFailedCycles += 1
                Else
                    _consecutiveFailedCycles = 0
                End If
            End SyncLock

            Logger.Log.Info(Me.[GetType]().Name & ": Execution cycle completed. Requests=" & currentBatchResults.Count & " Succeeded=" & successCount & " Failed=" & failureCount)

            ' Reset back to normal interval after successful execution
            Try
                ' Restores the normal period after an earlier failure switched to _errorInterval;
                ' the next tick comes _interval ms from now. During shutdown _timer may already be
                ' Nothing or disposed.
                _timer?.Change(_interval, _interval)
            Catch ex As ObjectDisposedException
                ' Timer was disposed, ignore - this can happen during shutdown
                Try
                    Logger.Log.Info(Me.[GetType]().Name & ": Timer was disposed when changing to normal interval.")
                Catch
                End Try
            Catch ex As Exception
                Try
                    Logger.Log.Error(Me.[GetType]().Name & ": Error when changing timer to normal interval.", ex)
                Catch
                End Try
            End Try

        Catch ex As OperationCanceledException
            ' Graceful cancellation - don't increase error count
            Try
                ' Cancellation leaves the counters, the fault flag and the timer period unchanged.
                Logger.Log.Info(Me.[GetType]().Name & ": Execution was cancelled (likely due to Stop() call).")
            Catch
            End Try
        Catch ex As Exception
            ' An exception counts as one failed cycle even when no per-request results were
            ' recorded, and marks the worker Faulted until the next cycle starts.
            SyncLock _lock
                _isFaulted = True
                _lastFaultException = ex
                _totalExecutionCycles += 1
                _consecutiveFailedCycles += 1
            End SyncLock
            Try
                Logger.Log.Error(Me.[GetType]().Name & ": ExecuteWork failed.", ex)
            Catch
            End Try

            Try
                Dim dataRequestsLocal As DataRequests = Nothing
                SyncLock _lock
                    dataRequestsLocal = _cachedDataRequests
                End SyncLock
                If dataRequestsLocal IsNot Nothing Then
                    ' Refreshes the result list from the cached instance so results recorded
                    ' before the failure stay visible to GetLastExecutionResultsInfo.
                    Dim failureResults As List(Of DataRequestExecutionResult) = dataRequestsLocal.GetLastExecutionResults()
                    If failureResults IsNot Nothing Then
                        _lastExecutionResults = failureResults
                    End If
                End If
            Catch
            End Try

            Try
                GlobalUtility.SendServiceAlert("RequestWorker ExecuteWork Error", ex.Message, ex.StackTrace, Nothing)
            Catch
            End Try
            ' Use increased interval on error
            Try
                ' Switches the period to _errorInterval, by default 30000 ms instead of 60000 ms;
                ' a later successful cycle restores _interval.
                _timer?.Change(_errorInterval, _errorInterval)
            Catch ex2 As Exception
                Try
                    Logger.Log.Error(Me.[GetType]().Name & ": Error when changing timer to error interval.", ex2)
                Catch
                End Try
            End Try
        Finally
            ' Runs after success, cancellation and failure alike, so a cycle that threw does not
            ' leave _isBusy set and block later ticks.
            SyncLock _lock
                _isBusy = False
                _lastExecutionTime = DateTime.Now
                _lastExecutionCompletedAtUtc = DateTime.UtcNow
                If _currentExecutionStartedAtUtc.HasValue Then
                    ' Uses the UTC stamps; a cycle started at 10:00:00.000 and completed at
                    ' 10:00:02.500 records 2500.
                    _lastExecutionDurationMilliseconds = CLng((_lastExecutionCompletedAtUtc.Value - _currentExecutionStartedAtUtc.Value).TotalMilliseconds)
                End If
                _currentExecutionStartedAtUtc = Nothing
                ' An edit made during the cycle rebuilds the instance only now that the cycle
                ' is done with it. If the rebuild throws, the current instance stays in place.
                If _rebuildAfterCycle Then
                    ' The flag is cleared before the attempt, so a rebuild that throws is not
                    ' retried by the next cycle; only a later edit sets it again.
                    _rebuildAfterCycle = False
                    Try
                        Dim previousRequests = _cachedDataRequests
                        _cachedDataRequests = New DataRequests()
                        previousRequests?.Dispose()
                    Catch ex As Exception
                        Logger.Log.[Error](Me.[GetType]().Name & ": Failed to rebuild DataRequests after the execution cycle", ex)
                    End Try
                End If
            End SyncLock
        End Try
    End Sub
    ''' <summary>
    ''' Serialises _lastExecutionResults to a JSON array of flat dictionaries, one per result, with
    ''' timestamps as yyyy-MM-dd HH:mm:ss strings and an empty string for a missing start or end
    ''' time. DurationMilliseconds is null when no duration is recorded; a 1.75 second duration
    ''' becomes 1750. Result repeats Success as the text Success or Failed.
    ''' </summary>
    Public Function GetLastExecutionResultsInfo() As String Implements IRequestWorker.GetLastExecutionResultsInfo
        SyncLock _lock
            Dim simplifiedResults As New List(Of Dictionary(Of String, Object))()

            For Each result As DataRequestExecutionResult In _lastExecutionResults
                Dim startTimeStr As String = String.Empty
                Dim endTimeStr As String = String.Empty

                ' Use nullable checks to avoid runtime InvalidOperationException when values are null
                Try
                    If result.StartTime.HasValue Then
                        startTimeStr = result.StartTime.Value.ToString("yyyy-MM-dd HH:mm:ss")
                    End If
                Catch
                End Try

                Try
                    If result.EndTime.HasValue Then
                        endTimeStr = result.EndTime.Value.ToString("yyyy-MM-dd HH:mm:ss")
                    End If
                Catch
                End Try
                Dim resultData As New Dictionary(Of String, Object) From {
                    {"ExecutionId", result.ExecutionId},
                    {"RequestKey", result.RequestKey},
                    {"StartTime", startTimeStr},
                    {"EndTime", endTimeStr},
                    {"LastChecked", result.LastChecked.ToString("yyyy-MM-dd HH:mm:ss")},
                    {"Success", result.Success},
                    {"AttemptCount", result.AttemptCount},
                    {"DurationMilliseconds", If(result.Duration.HasValue, CObj(CLng(result.Duration.Value.TotalMilliseconds)), Nothing)},
                    {"ErrorMessage", result.ErrorMessage},
                    {"Result", If(result.Success, "Success", "Failed")}
                }
                If Not result.Success AndAlso Not String.IsNullOrEmpty(result.ErrorMessage) Then
                    resultData("ErrorMessage") = result.ErrorMessage
                End If
                simplifiedResults.Add(resultData)
            Next

            Return JsonConvert.SerializeObject(simplifiedResults)
        End SyncLock
    End Function

    ''' <summary>
    ''' Deletes the given executions through the cached instance and then reloads
    ''' _lastExecutionResults from that same instance; with no instance it returns 0 and changes
    ''' nothing.
    ''' </summary>
    Public Function DeleteExecutionResults(executionIds As IEnumerable(Of String)) As Integer Implements IRequestWorker.DeleteExecutionResults
        SyncLock _lock
            If _cachedDataRequests Is Nothing Then
                Return 0
            End If

            Dim deletedCount = _cachedDataRequests.DeleteExecutionResults(executionIds)
            _lastExecutionResults = _cachedDataRequests.GetLastExecutionResults()
            Return deletedCount
        End SyncLock
    End Function
    ''' <summary>
    ''' Failures are logged and, like a missing instance, give an empty list rather than an
    ''' exception.
    ''' </summary>
    Public Function GetRequestList() As List(Of RequestListItem) Implements IRequestWorker.GetRequestList
        Try
            ' Use the cached DataRequests instance for consistency
            Dim currentRequests As DataRequests
            SyncLock _lock
                currentRequests = _cachedDataRequests
            End SyncLock
            If currentRequests Is Nothing Then
                Return New List(Of RequestListItem)()
            End If

            Return currentRequests.GetRequestListInfo()
        Catch ex As Exception
            Logger.Log.[Error](Me.[GetType]().Name & ": GetRequestList failed", ex)
            Return New List(Of RequestListItem)()
        End Try
    End Function

    ''' <summary>
    ''' Asks the current data provider directly instead of the cached DataRequests; a blank key
    ''' returns an empty list without a provider call.
    ''' </summary>
    Public Function GetRequestHistory(requestKey As String) As List(Of RequestHistoryEntry) Implements IRequestWorker.GetRequestHistory
        If String.IsNullOrWhiteSpace(requestKey) Then
            Return New List(Of RequestHistoryEntry)()
        End If

        Return DataProviderFactory.GetProvider().GetRequestHistory(requestKey)
    End Function

    ''' <summary>
    ''' Unlike GetRequestList, a missing instance or a failed lookup is logged and rethrown to the
    ''' caller.
    ''' </summary>
    Public Function GetRequestDetails(requestKey As String) As RequestDetails Implements IRequestWorker.GetRequestDetails
        Try
            ' Use the cached DataRequests instance for consistency
            Dim currentRequests As DataRequests
            SyncLock _lock
                currentRequests = _cachedDataRequests
            End SyncLock
            If currentRequests Is Nothing Then
                Throw New InvalidOperationException("DataRequests not initialized")
            End If

            Return currentRequests.GetRequestDetailsInfo(requestKey)
        Catch ex As Exception
            Logger.Log.[Error](Me.[GetType]().Name & ": GetRequestDetails failed for key [" & requestKey & "]", ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored XML of one request. With ProviderType sql, trimmed and case-insensitive,
    ''' the document comes from the data provider; any other value, including the default xml, reads
    ''' DataRequests.xml from the configuration directory. Empty storage or no matching request
    ''' throws InvalidOperationException, which is logged and rethrown.
    ''' </summary>
    Public Function GetRequestXml(requestKey As String) As String Implements IRequestWorker.GetRequestXml
        Try
            Dim providerType = AdministrationManager.GetSettingValue("DataProvider", "ProviderType", "xml")
            Dim xmlContent As String = Nothing

            If providerType Is Nothing Then providerType = ""
            If String.Equals(providerType.Trim(), "sql", StringComparison.OrdinalIgnoreCase) Then
                xmlContent = DataProviderFactory.GetProvider().GetDataRequestsXml()
            Else
                Dim xmlFilePath As String = GetXmlFilePath()
                If IO.File.Exists(xmlFilePath) Then
                    xmlContent = IO.File.ReadAllText(xmlFilePath)
                End If
            End If

            If String.IsNullOrWhiteSpace(xmlContent) Then
                Throw New InvalidOperationException("Request storage is empty")
            End If

            Dim xmlDoc = New XmlDocument()
            xmlDoc.LoadXml(xmlContent)
            Dim requestNode As XmlNode = Nothing
            ' Takes the first Request under any Requests element that has a Key child whose text
            ' equals requestKey exactly and case-sensitively; key "abc" does not match "ABC" or "
            ' abc".
            For Each candidate As XmlNode In xmlDoc.SelectNodes("//Requests/Request")
                If candidate.SelectNodes("Key").Cast(Of XmlNode)().Any(Function(keyNode) keyNode.InnerText = requestKey) Then
                    requestNode = candidate
                    Exit For
                End If
            Next
            If requestNode Is Nothing Then
                Throw New InvalidOperationException("Request not found")
            End If

            Return requestNode.OuterXml
        Catch ex As Exception
            Logger.Log.[Error](Me.[GetType]().Name & ": GetRequestXml failed", ex)
            Throw
        End Try
    End Function

    Private Function GetXmlFilePath() As String
        ' Plain concatenation, so XmlConfigDirectory has to end with a path separator for this to
        ' name a file inside it.
        Return GlobalUtility.XmlConfigDirectory & "DataRequests.xml"
    End Function


    ''' <summary>
    ''' Repeated calls return early through _disposed, which is set under _maintenanceLock so any
    ''' later ConfigureExecutionHistoryCleanupTimer call returns without creating a new timer. The
    ''' settings handler is removed before Stop halts polling, and the token source and cached
    ''' instance are disposed last.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock _maintenanceLock
            If _disposed Then
                Return
            End If

            _disposed = True
            Try
                _executionHistoryCleanupTimer?.Dispose()
            Catch
            End Try
            _executionHistoryCleanupTimer = Nothing
        End SyncLock

        RemoveHandler AdministrationManager.SettingUpdated, AddressOf OnSettingUpdated
        [Stop]()

        ' Dispose the CancellationTokenSource properly
        Try
            _cancellationTokenSource?.Dispose()
            _cachedDataRequests?.Dispose()
        Catch
            ' Ignore disposal errors
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' The single DataRequests instance shared by cycles, reads and edits; it is read and swapped
    ''' under _lock and replaced with a freshly built instance after each successful write.
    ''' </summary>
    Private _cachedDataRequests As DataRequests
    ''' <summary>
    ''' Set under _lock by an edit made while a cycle runs; the cycle then rebuilds the instance
    ''' when it ends.
    ''' </summary>
    Private _rebuildAfterCycle As Boolean

    ''' <summary>
    ''' Only the two retention keys of the DataRequests section, compared case-insensitively,
    ''' rebuild the cleanup timer; every other setting is ignored here.
    ''' </summary>
    Private Sub OnSettingUpdated(sectionName As String, key As String)
        If Not String.Equals(sectionName, "DataRequests", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        If String.Equals(key, "ExecutionHistoryRetentionDays", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(key, "ExecutionHistoryCleanupIntervalHours", StringComparison.OrdinalIgnoreCase) Then
            ConfigureExecutionHistoryCleanupTimer()
        End If
    End Sub

    ''' <summary>
    ''' Retention days are clamped to 0 through 366, so -5 becomes 0 and 400 becomes 366; the
    ''' interval hours are read with a default of 24 and bounds 1 and 168, and 168 hours gives
    ''' 604,800,000 ms, which fits in an Integer. Settings are read before taking _maintenanceLock,
    ''' and the old timer is disposed and replaced under it.
    ''' </summary>
    Private Sub ConfigureExecutionHistoryCleanupTimer()
        Dim retentionDays = Math.Min(366, Math.Max(0, GetConfigValue("DataRequests-ExecutionHistoryRetentionDays", 30)))
        Dim cleanupIntervalHours = OperationalSettings.GetInteger(
            "DataRequests",
            "ExecutionHistoryCleanupIntervalHours",
            24,
            1,
            168)
        Dim cleanupIntervalMilliseconds = CInt(TimeSpan.FromHours(cleanupIntervalHours).TotalMilliseconds)

        SyncLock _maintenanceLock
            If _disposed Then
                Return
            End If

            Try
                _executionHistoryCleanupTimer?.Dispose()
            Catch
            End Try
            _executionHistoryCleanupTimer = Nothing

            ' A retention of 0 fires the first cleanup immediately so saved history goes at once;
            ' otherwise the first run waits one full interval, 24 hours by default.
            Dim initialDelay = If(retentionDays = 0, 0, cleanupIntervalMilliseconds)
            _executionHistoryCleanupTimer = New Timer(AddressOf CleanupExecutionHistory, Nothing, initialDelay, cleanupIntervalMilliseconds)
            If retentionDays = 0 Then
                Logger.Log.Info(Me.[GetType]().Name & ": Execution history is disabled; saved history will be deleted.")
            Else
                Logger.Log.Info(Me.[GetType]().Name & ": Execution history cleanup timer started with an interval of " & cleanupIntervalHours.ToString() & " hour(s).")
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The Interlocked flag drops a tick that arrives while a previous cleanup is still running,
    ''' and the Finally block resets it on every path, including the early return when no instance
    ''' exists.
    ''' </summary>
    Private Sub CleanupExecutionHistory(state As Object)
        If Interlocked.Exchange(_executionHistoryCleanupRunning, 1) <> 0 Then
            Return
        End If

        Try
            Dim currentRequests As DataRequests
            SyncLock _lock
                currentRequests = _cachedDataRequests
            End SyncLock

            If currentRequests Is Nothing Then
                Return
            End If

            ' Pruning and reloading run outside _lock so a long deletion does not block status
            ' calls or edits; only the swap of _lastExecutionResults is locked.
            Dim deletedCount = currentRequests.PruneExecutionResults()
            Dim freshResults = currentRequests.GetLastExecutionResults()
            SyncLock _lock
                _lastExecutionResults = freshResults
            End SyncLock
            Logger.Log.Info(Me.[GetType]().Name & ": Daily execution history cleanup completed. Deleted=" & deletedCount.ToString())
        Catch ex As Exception
            Logger.Log.[Error](Me.[GetType]().Name & ": Daily execution history cleanup failed.", ex)
        Finally
            Interlocked.Exchange(_executionHistoryCleanupRunning, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Reads an integer configuration node; a missing, blank or non-numeric value silently gives
    ''' the default, while an exception during reading is logged as a warning before falling back.
    ''' "45000 " yields 45000 and "45s" yields the default.
    ''' </summary>
    Private Function GetConfigValue(configPath As String, defaultValue As Integer) As Integer
        Try
            ' Try to get the configuration value from settings
            Dim configValue = Settings.GetConfigXML(configPath)
            If configValue IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(configValue.Value) Then
                Dim result = 0
                If Integer.TryParse(configValue.Value.TrimEnd(), result) Then
                    Return result
                End If
            End If
        Catch ex As Exception
            Try
                Logger.Log.Warn(Me.[GetType]().Name & ": Failed to load config value from [" & configPath & "], using default value [" & defaultValue & "]", ex)
            Catch
            End Try
        End Try

        ' Return default value if configuration is not available or invalid
        Return defaultValue
    End Function
    ''' <summary>
    ''' Called under _lock after a successful write. While a cycle runs, the cycle rebuilds the
    ''' instance when it ends; otherwise the new instance is built before the old one is disposed.
    ''' </summary>
    Private Sub RebuildAfterWrite()
        ' Reads _isBusy without locking, relying on the caller's _lock; the cycle's Finally block
        ' checks _rebuildAfterCycle under the same lock, so a deferral set here is picked up when
        ' that cycle ends.
        If _isBusy Then
            _rebuildAfterCycle = True
        Else
            Dim previousRequests = _cachedDataRequests
            _cachedDataRequests = New DataRequests()
            previousRequests.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' After a successful write, the cached instance is rebuilt so that later cycles and reads
    ''' load the stored changes, and the old one is then disposed; while a cycle runs, the cycle
    ''' does this when it ends. If the write or the rebuild throws, the old instance stays in
    ''' place.
    ''' </summary>
    Public Sub UpdateRequest(request As RequestDetails) Implements IRequestWorker.UpdateRequest
        If request Is Nothing Then
            Throw New ArgumentNullException(NameOf(request))
        End If

        ' The write and the rebuild hold _lock, so edits run one at a time and never overlap a
        ' cycle's swap of the instance, a test or a status read.
        SyncLock _lock
            Try
                If _cachedDataRequests Is Nothing Then
                    Throw New InvalidOperationException("DataRequests not initialized")
                End If
                _cachedDataRequests.UpdateRequest(request)
                RebuildAfterWrite()
            Catch ex As Exception
                Logger.Log.[Error](Me.[GetType]().Name & ": UpdateRequest failed for key [" & request.Key & "] - " & ex.Message, ex)
                Throw ex
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same validate, lock, write and rebuild sequence as UpdateRequest; a blank key throws before
    ''' locking, while reviewStatus, approver and comment are passed through unchecked.
    ''' </summary>
    Public Sub UpdateRequestReviewStatus(requestKey As String,
                                  reviewStatus As String,
                                  approver As String,
                                  comment As String) Implements IRequestWorker.UpdateRequestReviewStatus
        If String.IsNullOrWhiteSpace(requestKey) Then
            Throw New ArgumentNullException(NameOf(requestKey))
        End If

        SyncLock _lock
            Try
                If _cachedDataRequests Is Nothing Then
                    Throw New InvalidOperationException("DataRequests not initialized")
                End If

                _cachedDataRequests.UpdateRequestReviewStatus(requestKey, reviewStatus, approver, comment)
                RebuildAfterWrite()
            Catch ex As Exception
                Logger.Log.[Error](Me.[GetType]().Name & ": UpdateRequestReviewStatus failed for key [" &
                              requestKey & "] - " & ex.Message, ex)
                Throw
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Passing Nothing for sharing writes a default SharingInfo rather than failing.
    ''' </summary>
    Public Sub UpdateSharing(requestKey As String, sharing As SharingInfo) Implements IRequestWorker.UpdateSharing
        If String.IsNullOrWhiteSpace(requestKey) Then
            Throw New ArgumentNullException(NameOf(requestKey))
        End If

        If sharing Is Nothing Then
            sharing = New SharingInfo()
        End If

        SyncLock _lock
            Try
                If _cachedDataRequests Is Nothing Then
                    Throw New InvalidOperationException("DataRequests not initialized")
                End If

                _cachedDataRequests.UpdateSharing(requestKey, sharing)
                RebuildAfterWrite()
            Catch ex As Exception
                Logger.Log.[Error](Me.[GetType]().Name & ": UpdateSharing failed for key [" & requestKey & "] - " & ex.Message, ex)
                Throw
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Follows the same validate, lock, write and rebuild sequence as UpdateRequest; any error from
    ''' the write or rebuild is logged with request.Key and thrown again.
    ''' </summary>
    Public Sub AddRequest(request As RequestDetails) Implements IRequestWorker.AddRequest
        If request Is Nothing Then
            Throw New ArgumentNullException(NameOf(request))
        End If

        SyncLock _lock
            Try
                If _cachedDataRequests Is Nothing Then
                    Throw New InvalidOperationException("DataRequests not initialized")
                End If

                _cachedDataRequests.AddRequest(request)
                RebuildAfterWrite()
            Catch ex As Exception
                Logger.Log.[Error](Me.[GetType]().Name & ": AddRequest failed for key [" & request.Key & "] - " & ex.Message, ex)
                Throw ex
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' deletedBy defaults to an empty string and is handed to DataRequests.DeleteRequest unchecked.
    ''' </summary>
    Public Sub DeleteRequest(requestKey As String, Optional deletedBy As String = "") Implements IRequestWorker.DeleteRequest
        If String.IsNullOrWhiteSpace(requestKey) Then
            Throw New ArgumentNullException(NameOf(requestKey))
        End If

        SyncLock _lock
            Try
                If _cachedDataRequests Is Nothing Then
                    Throw New InvalidOperationException("DataRequests not initialized")
                End If

                _cachedDataRequests.DeleteRequest(requestKey, deletedBy)
                RebuildAfterWrite()
            Catch ex As Exception
                Logger.Log.[Error](Me.[GetType]().Name & ": DeleteRequest failed for key [" & requestKey & "] - " & ex.Message, ex)
                Throw ex
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Runs the test while holding _lock, so it waits for an edit in progress and holds up edits
    ''' and status calls until it returns; it does not rebuild the cached instance.
    ''' </summary>
    Public Function TestRequest(request As RequestDetails) As String Implements IRequestWorker.TestRequest
        If request Is Nothing Then
            Throw New ArgumentNullException(NameOf(request))
        End If

        SyncLock (_lock)
            If _cachedDataRequests Is Nothing Then
                Throw New InvalidOperationException("DataRequests not initialized")
            End If

            Return _cachedDataRequests.TestRequest(request)
        End SyncLock
    End Function

    ''' <summary>
    ''' Uses Connection.TestConnection and leaves the cached instance alone; an exception becomes a
    ''' failed ConnectionTestResult carrying the exception message instead of propagating.
    ''' </summary>
    Public Function TestConnection(connectionInfo As ConnectionTestRequest) As ConnectionTestResult Implements IRequestWorker.TestConnection
        If connectionInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(connectionInfo))
        End If

        Try
            Dim result As ConnectionTestResult = Connection.TestConnection(
            connectionInfo.ConnectionString,
            connectionInfo.Provider)
            Logger.Log.Error(Me.[GetType]().Name & ": result.IsSuccess " & result.IsSuccess.ToString)
            Logger.Log.Error(Me.[GetType]().Name & ": result.ErrorMessage " & result.ErrorMessage.ToString)
            Return result
        Catch ex As Exception
            Logger.Log.[Error](Me.[GetType]().Name & ": TestConnection failed", ex)
            Return New ConnectionTestResult With {
                .IsSuccess = False,
                .ErrorMessage = ex.Message
            }
        End Try
    End Function

    ''' <summary>
    ''' Both overloads forward to Logger; the other one passes lineCount through unchanged.
    ''' </summary>
    Public Function getLogContent() As String Implements IRequestWorker.getLogContent
        Return Logger.getLogContent()
    End Function

    Public Function getLogContent(lineCount As Integer) As List(Of String) Implements IRequestWorker.getLogContent
        Return Logger.getLogContent(lineCount)
    End Function

End Class
