Option Strict On
Option Explicit On
Option Infer Off

Imports System.Threading

Namespace Scheduling
    ''' <summary>
    ''' Reruns a failing operation with doubling delays capped at a maximum.
    ''' </summary>
    Public NotInheritable Class ExecutionRetryPolicy
        Private ReadOnly _maxRetries As Integer
        Private ReadOnly _initialDelayMilliseconds As Integer
        Private ReadOnly _maximumDelayMilliseconds As Integer

        Public Sub New(maxRetries As Integer, initialDelayMilliseconds As Integer, maximumDelayMilliseconds As Integer)
            ' Negative settings clamp to zero, and the maximum never falls below the initial
            ' delay.
            _maxRetries = Math.Max(0, maxRetries)
            _initialDelayMilliseconds = Math.Max(0, initialDelayMilliseconds)
            _maximumDelayMilliseconds = Math.Max(_initialDelayMilliseconds, maximumDelayMilliseconds)
        End Sub

        ''' <summary>
        ''' Returns the attempt that succeeded. Up to maxRetries + 1 calls are made. Cancellation is
        ''' rethrown, never retried.
        ''' </summary>
        Public Function Execute(operation As Action(Of Integer), cancellationToken As CancellationToken, Optional onRetry As Action(Of Integer, TimeSpan, Exception) = Nothing) As Integer
            If operation Is Nothing Then Throw New ArgumentNullException(NameOf(operation))
            Dim attempt As Integer = 1
            While True
                cancellationToken.ThrowIfCancellationRequested()

                Try
                    operation(attempt)
                    Return attempt
                Catch ex As OperationCanceledException
                    Throw
                Catch ex As Exception
                    If attempt > _maxRetries Then Throw
                    Dim delay As TimeSpan = CalculateDelay(attempt)

                    If onRetry IsNot Nothing Then onRetry(attempt, delay, ex)
                    ' WaitOne returns True when cancellation fires during the wait, ending it
                    ' early.
                    If delay > TimeSpan.Zero AndAlso cancellationToken.WaitHandle.WaitOne(delay) Then
                        cancellationToken.ThrowIfCancellationRequested()
                    End If
                    attempt += 1
                End Try
            End While
        End Function

        Private Function CalculateDelay(failedAttempt As Integer) As TimeSpan
            If _initialDelayMilliseconds = 0 Then Return TimeSpan.Zero

            ' With initial 500 and maximum 4000, failures 1 to 5 wait 500, 1000, 2000, 4000 and
            ' 4000 ms.
            Dim multiplier As Double = Math.Pow(2, Math.Max(0, failedAttempt - 1))

            ' Capping at Integer.MaxValue before CInt keeps high attempt counts from overflowing.
            Dim delay As Integer = CInt(Math.Min(_maximumDelayMilliseconds, CInt(Math.Min(Integer.MaxValue, _initialDelayMilliseconds * multiplier))))
            Return TimeSpan.FromMilliseconds(delay)
        End Function
    End Class
End Namespace
