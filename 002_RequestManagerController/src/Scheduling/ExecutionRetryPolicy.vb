' Runs an operation until it succeeds or its attempt budget is used up, waiting between attempts
' with a doubling delay that ends early if the token is cancelled. Execute returns the 1-based
' number of the attempt that succeeded and rethrows the last failure unchanged. A cancelled token
' turns any failure into OperationCanceledException instead of a retry.
Imports System.Threading

Namespace Scheduling
Public Class ExecutionRetryPolicy

    Private ReadOnly pnRetryCount As Integer
    Private ReadOnly pnRetryDelayMilliseconds As Integer
    Private ReadOnly pnRetryMaxDelayMilliseconds As Integer

    Public Sub New(lnRetryCount As Integer, lnRetryDelayMilliseconds As Integer, lnRetryMaxDelayMilliseconds As Integer)
        pnRetryCount = lnRetryCount
        pnRetryDelayMilliseconds = lnRetryDelayMilliseconds
        pnRetryMaxDelayMilliseconds = lnRetryMaxDelayMilliseconds
    End Sub

    Public Function Execute(lpOperation As System.Action(Of Integer),
                            lctExecutionToken As CancellationToken,
                            Optional lpOnFailure As Action(Of Integer, TimeSpan, Exception) = Nothing) As Integer

        Dim lnAttempt As Integer = 1
        ' A retry count of 2 gives 3 attempts; zero or negative counts still give one attempt.
        Dim lnTotalAttempts As Integer = Math.Max(1, pnRetryCount + 1)

        While True
            Try
                lpOperation(lnAttempt)
                Return lnAttempt
            Catch ex As Exception
                lctExecutionToken.ThrowIfCancellationRequested()

                If lnAttempt >= lnTotalAttempts Then
                    Throw
                End If

                Dim loDelay As TimeSpan = ComputeDelay(lnAttempt)
                lpOnFailure?.Invoke(lnAttempt, loDelay, ex)

                ' The wait ends early, and the run stops, when the token is cancelled.
                If loDelay > TimeSpan.Zero AndAlso lctExecutionToken.WaitHandle.WaitOne(loDelay) Then
                    lctExecutionToken.ThrowIfCancellationRequested()
                End If

                lnAttempt += 1
            End Try
        End While
    End Function

    ''' <summary>
    ''' The delay is the base doubled for each earlier attempt, capped by the maximum, or by the
    ''' base itself when the maximum is 0 or less. A base of 0 or less means no wait. For example,
    ''' base 1000 and cap 30000 give 1000, 2000, 4000, 8000, 16000, then 30000.
    ''' </summary>
    Private Function ComputeDelay(lnAttempt As Integer) As TimeSpan
        If pnRetryDelayMilliseconds <= 0 Then
            Return TimeSpan.Zero
        End If

        Dim lnExponent As Integer = Math.Max(0, lnAttempt - 1)
        Dim lnDelay As Long = CLng(pnRetryDelayMilliseconds) * (2 ^ lnExponent)
        Dim lnCap As Integer = If(pnRetryMaxDelayMilliseconds <= 0, pnRetryDelayMilliseconds, pnRetryMaxDelayMilliseconds)

        Return TimeSpan.FromMilliseconds(Math.Min(lnDelay, lnCap))
    End Function

End Class

End Namespace
