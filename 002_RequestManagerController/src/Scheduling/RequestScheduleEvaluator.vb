' Decides whether a data request should run at a given moment. IsDue applies its gates in a fixed
' order: execution status, review status, the Force override, required fields, the hour window,
' and then the day or interval rules. It uses three private helpers, shares no mutable state, and
' keeps only a read-only set of accepted review statuses.
Namespace Scheduling
    Public NotInheritable Class RequestScheduleEvaluator
        ''' <summary>
        ''' Review statuses are trimmed before lookup, and this set ignores case, so " approved" is
        ''' accepted.
        ''' </summary>
        Private Shared ReadOnly ApprovedStatuses As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "APPROVED",
            "AUTO_APPROVED",
            "SELF_APPROVED"
        }

        Public Function IsDue(ByVal request As DataRequest, ByVal currentTime As DateTime) As Boolean
            ' A missing request is a caller error; every other failed check returns False rather
            ' than throwing.
            If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
            If Not String.Equals(request.ExecutionStatus, "active", StringComparison.OrdinalIgnoreCase) Then Return False
            If Not ApprovedStatuses.Contains((If(request.ReviewStatus, String.Empty)).Trim()) Then Return False
            ' Force skips the source, field, hour-window, day and interval checks, but only for an
            ' active, approved request.
            If request.Force Then Return True
            Dim hasRequestSource = If(request.IsWebServiceRequest, Not String.IsNullOrWhiteSpace(request.WebServiceUrl), Not String.IsNullOrWhiteSpace(request.SqlObj))
            If Not hasRequestSource OrElse String.IsNullOrWhiteSpace(request.Title) OrElse String.IsNullOrWhiteSpace(request.RequestKey) OrElse String.IsNullOrWhiteSpace(request.EmailTO) Then Return False
            ' Both bounds are inclusive hours: with start "08" and end "17", a time of 17:45 is
            ' still inside.
            If Not IsInsideExecutionWindow(request.StartHour, request.EndHour, currentTime.Hour) Then Return False

            ' The first run of a calendar day is gated by day lists, and SpecificDays takes
            ' precedence over Day. On the 5th the compared value is "05", so entries must use two
            ' digits. Day entries are compared with the full weekday name in the current culture.
            ' If both lists are empty, the request is due.
            If request.LastExecution.Date <> currentTime.Date Then
                If Not String.IsNullOrWhiteSpace(request.SpecificDays) Then
                    Return ContainsListValue(request.SpecificDays, currentTime.ToString("dd"))
                End If
                If Not String.IsNullOrWhiteSpace(request.Day) Then
                    Return ContainsListValue(request.Day, currentTime.ToString("dddd"))
                End If
                Return True
            End If

            Dim intervalMinutes As Integer
            ' After a run today, it repeats only by interval. With the last run at 09:00 and
            ' RunEveryMin "30", 09:29 gives False and 09:30 gives True. A non-numeric or zero
            ' interval blocks further runs that day.
            Return Integer.TryParse(request.RunEveryMin, intervalMinutes) AndAlso intervalMinutes > 0 AndAlso (currentTime - request.LastExecution).TotalMinutes >= intervalMinutes
        End Function

        Private Shared Function IsInsideExecutionWindow(ByVal startHour As String, ByVal endHour As String, ByVal hour As Integer) As Boolean
            Return (String.IsNullOrWhiteSpace(startHour) OrElse hour >= ParseHour(startHour)) AndAlso (String.IsNullOrWhiteSpace(endHour) OrElse hour <= ParseHour(endHour, 23))
        End Function

        Private Shared Function ContainsListValue(ByVal values As String, ByVal expected As String) As Boolean
            Return values.Split(","c).Select(Function(value) value.Trim()).Any(Function(value) String.Equals(value, expected, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Shared Function ParseHour(ByVal value As String, Optional ByVal fallback As Integer = 0) As Integer
            If String.IsNullOrWhiteSpace(value) Then Return 0
            Dim hour As Integer
            ' "08:30" parses as 8. Unparseable or out-of-range values become the fallback, which
            ' opens the window: from midnight for a start, to 23:59 for an end.
            Return If(Integer.TryParse(value.Split(":"c)(0), hour) AndAlso hour >= 0 AndAlso hour <= 23, hour, fallback)
        End Function
    End Class
End Namespace
