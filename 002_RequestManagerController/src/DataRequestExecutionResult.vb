''' <summary>
''' Result object for execution of a data request. Used for system logging (system level).
''' </summary>
Public Class DataRequestExecutionResult
    ''' <summary>
    ''' Format "N" gives 32 hex digits with no hyphens.
    ''' </summary>
    Public Property ExecutionId As String = System.Guid.NewGuid().ToString("N")
    Public Property RequestKey As String
    Private m_StartTime As DateTime?
    Private m_EndTime As DateTime?


    Public Sub New()
        ' default constructor
    End Sub

    Public Sub New(item As XElement)
        ' default constructor
        Me.New()
        ' set values from xml where applicable
        Dim id As String = item.Element("Id")?.Value
        ' A blank or whitespace-only Id keeps the generated GUID, so every parsed record still has
        ' an id.
        If Not String.IsNullOrWhiteSpace(id) Then
            ExecutionId = id.Trim()
        End If

        ' set values from xml where applicable
        RequestKey = item.Element("Key")?.Value

        ' load start time if specified in xml and parse to datetime
        Dim startValue As String = item.Element("StartTime")?.Value
        ' An empty element, as getXmlResult writes for an unset time, leaves the value Nothing.
        ' Non-date text makes CDate throw.
        If Not String.IsNullOrEmpty(startValue) Then m_StartTime = CDate(startValue)

        ' load end time if specified in xml and parse to datetime
        Dim endValue As String = item.Element("EndTime")?.Value
        If Not String.IsNullOrEmpty(endValue) Then m_EndTime = CDate(endValue)

        ' load last checked if specified in xml and parse to datetime
        Dim lastCheckedValue As String = item.Element("LastChecked")?.Value
        If Not String.IsNullOrEmpty(lastCheckedValue) Then Me.LastChecked = CDate(lastCheckedValue)

        ' load success if specified in xml and parse to boolean
        Dim successValue As String = item.Element("Success")?.Value
        If Not String.IsNullOrEmpty(successValue) Then Me.Success = CBool(successValue)

        ' load error message if specified in xml
        Me.ErrorMessage = item.Element("ErrorMessage")?.Value

        ' load attempt count if specified in xml and parse to integer
        Dim attemptCountValue As Integer
        If Integer.TryParse(item.Element("AttemptCount")?.Value, attemptCountValue) Then
            ' Values below 1 are clamped to 1 (for example 0 or -3 becomes 1). A missing or
            ' non-numeric count keeps the default of 1.
            Me.AttemptCount = Math.Max(1, attemptCountValue)
        End If
    End Sub
    Public ReadOnly Property StartTime() As DateTime?
        Get
            Return m_StartTime
        End Get
    End Property
    Public ReadOnly Property EndTime() As DateTime?
        Get
            Return m_EndTime
        End Get
    End Property
    Public ReadOnly Property Duration As TimeSpan?
        Get
            ' Both marks are needed. For example, a start at 10:00:00 and an end at 10:00:05 give
            ' 00:00:05.
            If Me.StartTime.HasValue AndAlso Me.EndTime.HasValue Then
                Return Me.EndTime.Value - Me.StartTime.Value
            End If

            Return Nothing
        End Get
    End Property
    Public Property LastChecked As Date
    Public Property Success As Boolean
    Public Property ErrorMessage As String
    Public Property AttemptCount As Integer = 1

    Public Sub MarkStart()
        m_StartTime = DateTime.Now
    End Sub
    Public Sub MarkEnd()
        m_EndTime = DateTime.Now
    End Sub

    ''' <summary>
    ''' Element names match those read by New(item). Duration is written but never read back, since
    ''' it is derived from the two times.
    ''' </summary>
    Function getXmlResult() As String

        ' Add DataRequestBase info
        Dim doc As New XElement("Request",
                                New XElement("Id", If(ExecutionId, String.Empty)),
                                               New XElement("Key", If(Me.RequestKey, String.Empty)),
                                               New XElement("StartTime", If(m_StartTime.HasValue, m_StartTime.Value.ToString("o"), String.Empty)),
                                               New XElement("EndTime", If(m_EndTime.HasValue, m_EndTime.Value.ToString("o"), String.Empty)),
                                               New XElement("Duration", If(Duration.HasValue, Duration.Value.ToString(), String.Empty)),
                                               New XElement("LastChecked", Me.LastChecked.ToString("o")),
                                               New XElement("Success", Me.Success),
                                               New XElement("AttemptCount", Me.AttemptCount),
                                               New XElement("ErrorMessage", If(Me.ErrorMessage, String.Empty)))

        ' Written on one line with no indentation, for compact log entries.
        Return doc.ToString(SaveOptions.DisableFormatting)
    End Function
End Class
