Imports System.Globalization
Imports System.Xml
Imports RequestManager.Controller.Scheduling

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test parallelisation is off for the assembly, so the culture change and the timing checks here
''' run without other tests alongside them.
''' </summary>
Public Class SchedulingTests

    ''' <summary>
    ''' Builds request XML. Source "file" gives a file source with a folder, "file-none" gives the
    ''' file type with no folder, and anything else gives a SQL query. Empty arguments leave the
    ''' schedule elements present but empty.
    ''' </summary>
    Private Shared Function Request(status As String, review As String, force As String, source As String, startHour As String, endHour As String,
                                    days As String, specificDays As String, interval As String, lastRun As String, Optional key As String = "K1") As DataRequest
        Dim sourceXml = If(source = "file", "<SourceType>file</SourceType><FileSource><Folder>/tmp/in</Folder></FileSource>",
                        If(source = "file-none", "<SourceType>file</SourceType>", "<DataRequest>SELECT 1</DataRequest>"))
        Dim doc As New XmlDocument()
        doc.LoadXml($"<Request><Key>{key}</Key><Title>T</Title><ExecutionStatus>{status}</ExecutionStatus><ReviewStatus>{review}</ReviewStatus>" &
                    $"<Data>{sourceXml}</Data><Output><Mail><TO>a@example.org</TO></Mail></Output>" &
                    $"<Execution><Force>{force}</Force><StartTime>{startHour}</StartTime><EndTime>{endHour}</EndTime><DaysOfWeek>{days}</DaysOfWeek>" &
                    $"<SpecificDays>{specificDays}</SpecificDays><Interval>{interval}</Interval><LastRunTime>{lastRun}</LastRunTime></Execution></Request>")
        Return New DataRequest(doc.DocumentElement)
    End Function

    ' Now is Tuesday 2026-03-10 10:30.
    <Theory>
    <InlineData("active", "APPROVED", "", "db", "", "", "", "", "", "", True)>
    <InlineData("inactive", "APPROVED", "", "db", "", "", "", "", "", "", False)>
    <InlineData("active", "PENDING", "true", "db", "", "", "", "", "", "", False)>
    <InlineData("active", "SELF_APPROVED", "true", "db", "11", "", "Monday", "", "", "2026-03-10 10:29", True)>
    <InlineData("active", "APPROVED", "", "file", "", "", "", "", "", "", True)>
    <InlineData("active", "APPROVED", "", "file-none", "", "", "", "", "", "", False)>
    <InlineData("active", "APPROVED", "", "db", "11:00", "", "", "", "", "", False)>
    <InlineData("active", "APPROVED", "", "db", "", "09", "", "", "", "", False)>
    <InlineData("active", "APPROVED", "", "db", "08:00", "10", "", "", "", "", True)>
    <InlineData("active", "APPROVED", "", "db", "08:00", "24", "", "", "", "", True)>
    <InlineData("active", "APPROVED", "", "db", "", "", "Monday, Friday", "", "", "", False)>
    <InlineData("active", "APPROVED", "", "db", "", "", "monday, tuesday", "", "", "", True)>
    <InlineData("active", "APPROVED", "", "db", "", "", "Tuesday", "05", "", "", False)>
    <InlineData("active", "APPROVED", "", "db", "", "", "", "01,10", "", "", True)>
    <InlineData("active", "APPROVED", "", "db", "", "", "", "", "15", "2026-03-10 10:15", True)>
    <InlineData("active", "APPROVED", "", "db", "", "", "", "", "45", "2026-03-10 10:00", False)>
    <InlineData("active", "APPROVED", "", "db", "", "", "", "", "", "2026-03-10 08:00", False)>
    Public Sub IsDue_FollowsStatusApprovalForceWindowDaysAndInterval(status As String, review As String, force As String, source As String,
                                                                     startHour As String, endHour As String, days As String,
                                                                     specificDays As String, interval As String, lastRun As String, expected As Boolean)
        ' The invariant culture keeps day names and the parsing of LastRunTime independent of the
        ' machine's culture. The setting applies to the running thread.
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
        Dim candidate = Request(status, review, force, source, startHour, endHour, days, specificDays, interval, lastRun)
        ' Cases at Tuesday 10:30. A start of 11:00 is not yet due. An end of "10" still admits
        ' 10:30, so the end hour covers its whole hour. "05" in SpecificDays blocks even a listed
        ' Tuesday, while "01,10" matches the 10th. An interval of 15 after 10:15 is due, but 45
        ' after 10:00 is not. With no interval, an 08:00 run the same day isn't repeated. Force
        ' lets a SELF_APPROVED request run outside its window and days, but not a PENDING one.
        Assert.Equal(expected, New RequestScheduleEvaluator().IsDue(candidate, New DateTime(2026, 3, 10, 10, 30, 0)))
    End Sub

    ''' <summary>
    ''' Waits double from the base and stop at the cap: 10, 20, 40 with a cap of 1000, and 10, 20,
    ''' 25, 25 with a cap of 25. A cap of 0 leaves every wait at 10. Negative retries mean one
    ''' attempt and no wait; otherwise attempts are retries plus one.
    ''' </summary>
    <Theory>
    <InlineData(3, 10, 1000, 4, "10,20,40")>
    <InlineData(4, 10, 25, 5, "10,20,25,25")>
    <InlineData(3, 10, 0, 4, "10,10,10")>
    <InlineData(-1, 10, 25, 1, "")>
    Public Sub RetryPolicy_RetriesWithDoublingCappedDelayThenRethrows(retries As Integer, delay As Integer, cap As Integer, attempts As Integer, delays As String)
        Dim ran As Integer = 0
        Dim waits As New List(Of String)
        ' Attempts are numbered from 1. Each failure before the last reports its wait to the
        ' callback, and the last failure is rethrown unchanged.
        Dim failure = Assert.Throws(Of InvalidOperationException)(
            Function() New ExecutionRetryPolicy(retries, delay, cap).Execute(Sub(attempt)
                                                                                 ran = attempt
                                                                                 Throw New InvalidOperationException("fail " & attempt)
                                                                             End Sub, CancellationToken.None,
                                                                             Sub(attempt, wait, ex) waits.Add(CInt(wait.TotalMilliseconds).ToString())))
        Assert.Equal("fail " & attempts, failure.Message)
        Assert.Equal(attempts, ran)
        Assert.Equal(delays, String.Join(",", waits))
        ' Execute returns the number of the attempt that succeeded, and an IOException is retried
        ' too.
        Assert.Equal(2, New ExecutionRetryPolicy(2, 1, 1).Execute(Sub(attempt) If attempt < 2 Then Throw New IOException(), CancellationToken.None))
    End Sub

    <Fact>
    Public Sub RetryPolicy_StopsOnCancellation()
        Using cts As New CancellationTokenSource()
            Dim attempts As Integer = 0
            Dim watch = Stopwatch.StartNew()
            ' Cancelled during the 30 s wait: no second attempt, the cancellation surfaces at once.
            Assert.ThrowsAny(Of OperationCanceledException)(
                Function() New ExecutionRetryPolicy(3, 30000, 30000).Execute(Sub(attempt)
                                                                                 attempts += 1
                                                                                 Throw New IOException()
                                                                             End Sub, cts.Token, Sub(attempt, wait, ex) cts.CancelAfter(50)))
            Assert.True(watch.ElapsedMilliseconds < 10000)
            ' Already cancelled: the failure of the first attempt is replaced by the cancellation.
            Assert.ThrowsAny(Of OperationCanceledException)(Function() New ExecutionRetryPolicy(3, 0, 0).Execute(Sub(attempt)
                                                                                                               attempts += 1
                                                                                                               Throw New IOException()
                                                                                                           End Sub, cts.Token))
            Assert.Equal(2, attempts)
        End Using
    End Sub

    ''' <summary>
    ''' Builds requests that are always due and differ only by key.
    ''' </summary>
    Private Shared Function Batch(ParamArray keys As String()) As List(Of DataRequest)
        Return keys.Select(Function(key) Request("active", "APPROVED", "", "db", "", "", "", "", "", "", key)).ToList()
    End Function

    <Fact>
    Public Sub BatchCoordinator_ReturnsFailedKeyAndReportsTimeout()
        Dim requests = Batch("A", "B", "C")
        Dim runs As Integer = 0
        Dim coordinator As New RequestBatchCoordinator()
        ' Two workers run the requests, so the counter is incremented atomically. A runner result
        ' of True marks the request as failed, and Execute returns "B" after all three have run.
        Assert.Equal("B", coordinator.Execute(requests, 2, 60000, CancellationToken.None,
                                              Function(request, token) Interlocked.Increment(runs) > 0 AndAlso request.RequestKey = "B", onTimeout:=Nothing))
        Assert.Equal(3, runs)
        ' With no failures, the result is an empty string.
        Assert.Equal("", coordinator.Execute(requests, 2, 60000, CancellationToken.None, Function(request, token) False, onTimeout:=Nothing))

        ' The deadline fires while the single worker waits: the batch ends as timed out, the rest is skipped.
        Dim timedOut As Boolean = False
        ' One worker and a 200 ms deadline: A blocks until its token is cancelled, so A counts as
        ' failed and onCancellation is called.
        Dim state = coordinator.Execute(requests, 1, 200, CancellationToken.None,
                                        Function(request, token) token.WaitHandle.WaitOne(20000), onCancellation:=Sub(keys) timedOut = True)
        Assert.True(state.TimedOut)
        Assert.True(timedOut)
        Assert.Equal({"A"}, state.FailedRequestKeys)
        Dim alerted As Boolean = False
        ' The same timeout, through the onTimeout parameter, calls that callback.
        coordinator.Execute(requests, 1, 200, CancellationToken.None, Function(request, token) token.WaitHandle.WaitOne(20000), onTimeout:=Sub() alerted = True)
        Assert.True(alerted)

        ' The caller's own cancellation is not a timeout: it propagates.
        Using cts As New CancellationTokenSource()
            cts.Cancel()
            ' A token the caller has already cancelled ends in OperationCanceledException, not in
            ' a timed-out result.
            Assert.ThrowsAny(Of OperationCanceledException)(Function() coordinator.Execute(requests, 1, 60000, cts.Token, Function(request, token) False, onCancellation:=Nothing))
        End Using
    End Sub
End Class
