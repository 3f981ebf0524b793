''' <summary>
''' One history record: who did what to which key, when, with untyped Before and After snapshots.
''' </summary>
Public Class RequestHistoryEntry
    Public Property Timestamp As String
    Public Property RequestKey As String
    Public Property Action As String
    Public Property ChangedBy As String
    Public Property Comment As String
    Public Property Before As Object
    Public Property After As Object
End Class
