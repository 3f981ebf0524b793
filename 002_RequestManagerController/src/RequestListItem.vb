''' <summary>
''' Flat row for a request list, carrying statuses, update info, key, title and sharing flags.
''' </summary>
Public Class RequestListItem
    Public Property ExecutionStatus As String
    Public Property ReviewStatus As String
    Public Property LastUpdate As String
    Public Property UpdatedBy As String

    ''' <summary>
    ''' Alias with no storage of its own: it gets and sets ExecutionStatus, so both names always
    ''' match.
    ''' </summary>
    Public Property Status As String
        Get
            Return ExecutionStatus
        End Get
        Set(value As String)
            ExecutionStatus = value
        End Set
    End Property

    Public Property Key As String
    Public Property Title As String
    Public Property IsShared As Boolean
    Public Property CanEdit As Boolean
End Class
