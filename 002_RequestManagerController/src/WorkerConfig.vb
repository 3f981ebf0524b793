''' <summary>
''' Properties left unset read as 0 milliseconds.
''' </summary>
Public Class WorkerConfig
    ''' <summary>
    ''' How often (in milliseconds) the worker runs in normal operation.
    ''' </summary>
    Public Property IntervalMs As Integer

    ''' <summary>
    ''' Wait time (in milliseconds) after an error before retrying.
    ''' </summary>
    Public Property ErrorIntervalMs As Integer
End Class
