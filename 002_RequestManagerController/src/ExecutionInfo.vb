''' <summary>
''' Plain schedule settings holder; days, times, interval and last run time are all kept as strings.
''' </summary>
Public Class ExecutionInfo
    Public Property Force As Boolean
    Public Property DaysOfWeek As String
    Public Property SpecificDays As String
    Public Property StartTime As String
    Public Property EndTime As String
    Public Property Interval As String
    Public Property LastRunTime As String
End Class
