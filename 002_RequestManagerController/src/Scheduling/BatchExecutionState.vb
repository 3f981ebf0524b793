' Outcome of one batch run, fixed at construction: the keys of failed requests and whether the
' batch time limit ended the run.
Namespace Scheduling
Public NotInheritable Class BatchExecutionState

    Public ReadOnly Property FailedRequestKeys As List(Of String)
    Public ReadOnly Property TimedOut As Boolean

    Public Sub New(lsFailedRequestKeys As List(Of String), lbTimedOut As Boolean)
        _FailedRequestKeys = lsFailedRequestKeys
        _TimedOut = lbTimedOut
    End Sub

End Class

End Namespace
