''' <summary>
''' Holds one request's state and turns it into an XML string. That state is its statuses, identity,
''' ownership, sharing rules and the DataInfo, ExecutionInfo and OutputInfo parts.
''' GetXmlFromRequestDetails first collects sharing elements, then builds a single Request tree. In
''' that tree it fills null strings with defaults and blanks fields that do not apply to file
''' sources or to named connections. Data, Execution and Output must be assigned before that call,
''' since it dereferences them without checks. CanEdit is never written to the XML.
''' </summary>
Public Class RequestDetails

    ' RequestManager Settings
    Public Property ExecutionStatus As String ' Previously Status
    Public Property ReviewStatus As String
    Public Property HashKey As String

    ' Backward compatibility alias used by existing XML parsing/rendering code.
    Public Property Status As String
        Get
            ' Status reads and writes ExecutionStatus, so both names share one stored value and
            ' only the ExecutionStatus element appears in the XML.
            Return ExecutionStatus
        End Get
        Set(value As String)
            ExecutionStatus = value
        End Set
    End Property

    ' TaskMaster
    Public Property Key As String
    Public Property Title As String
    Public Property LastUpdate As String
    Public Property UpdatedBy As String
    Public Property Owner As String

    ''' <summary>
    ''' These three have no default value and GetXmlFromRequestDetails reads their members directly,
    ''' so each must be set before serializing or the call throws.
    ''' </summary>
    Public Property Data As DataInfo
    Public Property Execution As ExecutionInfo
    Public Property Output As OutputInfo
    ''' <summary>
    ''' Sharing starts as an empty SharingInfo so a fresh instance serializes with an empty Sharing
    ''' element, while the serializer still checks for Nothing in case it is replaced.
    ''' </summary>
    Public Property Sharing As New SharingInfo()

    ' Security layer — populated by security-aware bindings, not by XML parsing
    Public Property CanEdit As Boolean

    ''' <summary>
    ''' Produces an XML string describing this request, its sharing rules, data source, schedule and output.
    ''' </summary>
    Public Function GetXmlFromRequestDetails() As String

        ' ---- Serialize Sharing rules ----
        Dim sharingElements As New List(Of XElement)()
        ' Each level (Sharing, Groups, Users) is skipped when Nothing, leaving an empty Sharing
        ' element. All Group elements come before all User elements, and a missing id or name
        ' becomes an empty attribute.
        If Me.Sharing IsNot Nothing Then
            If Me.Sharing.Groups IsNot Nothing Then
                For Each g As SharedGroup In Me.Sharing.Groups
                    sharingElements.Add(New XElement("Group",
                        New XAttribute("id", If(g.Id, "")),
                        New XAttribute("name", If(g.Name, ""))))
                Next
            End If
            ' A user with no Access value is written with access "R".
            If Me.Sharing.Users IsNot Nothing Then
                For Each u As SharedUser In Me.Sharing.Users
                    sharingElements.Add(New XElement("User",
                        New XAttribute("username", If(u.Username, "")),
                        New XAttribute("access", If(u.Access, "R"))))
                Next
            End If
        End If

        ' The logged count is groups plus users together, so 2 groups and 3 users log 5.
        Logger.Log.Info(Me.GetType().Name & ".GetXmlFromRequestDetails: Building XML with " & sharingElements.Count & " sharing elements")

        ' Most null strings become empty text, but Key, Title and the Execution and Output values
        ' pass as is and give empty elements when Nothing. LastUpdate falls back to the current
        ' UTC time in round-trip format, and Owner falls back to UpdatedBy when blank. Provider is
        ' kept only when SourceType is not "file" in any case and ConnectionId is blank, so
        ' SourceType "File" or ConnectionId "c1" each give an empty Provider. ServiceType and
        ' Method are blanked for file sources. ConnectionString is blanked whenever ConnectionId
        ' is set, so a named connection replaces the inline one.
        Dim xmlDoc = New XDocument(New XElement("Request",
            New XElement("ExecutionStatus", If(Me.ExecutionStatus, "")),
            New XElement("ReviewStatus", If(Me.ReviewStatus, "")),
            New XElement("HashKey", If(Me.HashKey, "")),
            New XElement("Key", Me.Key),
            New XElement("Title", Me.Title),
            New XElement("LastUpdate", If(Me.LastUpdate, DateTime.UtcNow.ToString("o"))),
            New XElement("UpdatedBy", If(Me.UpdatedBy, "")),
            New XElement("Owner", If(Not String.IsNullOrWhiteSpace(Me.Owner), Me.Owner, If(Me.UpdatedBy, ""))),
            New XElement("Sharing", sharingElements),
            New XElement("Data", {
                New XElement("SourceType", If(Me.Data.SourceType, "database")),
                New XElement("Provider", If(Not String.Equals(Me.Data.SourceType, "file", StringComparison.OrdinalIgnoreCase) AndAlso String.IsNullOrWhiteSpace(Me.Data.ConnectionId), If(Me.Data.Provider, "sqlserver"), "")),
                New XElement("ConnectionId", If(Me.Data.ConnectionId, "")),
                New XElement("ConnectionString", If(Not String.IsNullOrWhiteSpace(Me.Data.ConnectionId), "", Me.Data.ConnectionString)),
                New XElement("FileName", Me.Data.FileName),
                New XElement("DataRequest", Me.Data.DataRequest),
                New XElement("SortBy", Me.Data.SortBy),
                New XElement("Parameters", From param In Me.Data.Parameters Select New XElement("Parameter", New XElement("Name", param.Name), New XElement("Value", param.Value))),
                New XElement("WebService", {
                    New XElement("ServiceType", If(Not String.Equals(Me.Data.SourceType, "file", StringComparison.OrdinalIgnoreCase), If(Me.Data.WebServiceType, "rest"), "")),
                    New XElement("Url", If(Me.Data.WebServiceUrl, "")),
                    New XElement("Method", If(Not String.Equals(Me.Data.SourceType, "file", StringComparison.OrdinalIgnoreCase), If(Me.Data.WebServiceMethod, "GET"), "")),
                    New XElement("SoapAction", If(Me.Data.WebServiceSoapAction, "")),
                    New XElement("Headers", If(Me.Data.WebServiceHeaders, "")),
                    New XElement("Body", If(Me.Data.WebServiceBody, ""))
                }),
                New XElement("MicrosoftGraph", New XElement("Resource", If(Me.Data.GraphResource, ""))),
                New XElement("OData", {
                    New XElement("Url", If(Me.Data.ODataUrl, "")),
                    New XElement("Headers", If(Me.Data.ODataHeaders, ""))
                }),
                New XElement("FileSource", {
                    New XElement("Folder", If(Me.Data.SourceFolder, "")),
                    New XElement("Pattern", If(Me.Data.FilePattern, "")),
                    New XElement("Format", If(Me.Data.FileFormat, "")),
                    New XElement("ArchiveFolder", If(Me.Data.ArchiveFolder, "")),
                    New XElement("ArchiveTimestampPosition", If(Me.Data.ArchiveTimestampPosition, "prefix")),
                    New XElement("MoveOnly", Me.Data.MoveOnly)
                }),
                New XElement("Incremental", {
                    New XElement("Enabled", Me.Data.IncrementalEnabled),
                    New XElement("Field", If(Me.Data.IncrementalField, "")),
                    New XElement("InitialValue", If(Me.Data.IncrementalInitialValue, ""))
                }),
                New XElement("Pagination", {
                    New XElement("MaxPages", Me.Data.MaxPages),
                    New XElement("TimeoutSeconds", Me.Data.SourceTimeoutSeconds)
                }),
                New XElement("Transformations", New XElement("Definition", If(Me.Data.TransformationDefinition, "")))
            }),
            New XElement("Execution", {
                New XElement("Force", Me.Execution.Force),
                New XElement("DaysOfWeek", Me.Execution.DaysOfWeek),
                New XElement("SpecificDays", Me.Execution.SpecificDays),
                New XElement("StartTime", Me.Execution.StartTime),
                New XElement("EndTime", Me.Execution.EndTime),
                New XElement("Interval", Me.Execution.Interval),
                New XElement("LastRunTime", Me.Execution.LastRunTime)
            }),
            New XElement("Output", {
                New XElement("Type", Me.Output.Type),
                New XElement("XsltFileName", Me.Output.XsltFileName),
                New XElement("XsltContent", Me.Output.XsltContent),
                New XElement("ConvertJsonToXml", Me.Output.ConvertJsonToXml),
                New XElement("HTML_Top", Me.Output.HTML_Top),
                New XElement("HTML_Bottom", Me.Output.HTML_Bottom),
                New XElement("AddRecordCount", Me.Output.AddRecordCount),
                New XElement("AddRowNumber", Me.Output.AddRowNumber),
                New XElement("AttachmentFormat", If(Me.Output.AttachmentFormat, "")),
                New XElement("HtmlTemplateFile", If(Me.Output.HtmlTemplateFile, "")),
                New XElement("EmailTemplateFile", If(Me.Output.EmailTemplateFile, "")),
                New XElement("Destinations", New XElement("Definition", If(Me.Output.DestinationDefinition, ""))),
                New XElement("ResultCenter", New XElement("Enabled", Me.Output.StoreResult)),
                New XElement("Mail", {
                    New XElement("EmptyResult", Me.Output.MailNoDATA),
                    New XElement("FROM", Me.Output.MailFrom),
                    New XElement("TO", Me.Output.MailTO),
                    New XElement("BCC", Me.Output.MailBCC),
                    New XElement("CC", Me.Output.MailCC)
                })
            })
        ))
        ' Only the root element is returned, so the string carries no XML declaration and is
        ' indented by default. Boolean and Integer fields such as MoveOnly and MaxPages appear as
        ' lowercase true/false and plain digits.
        Dim result As String = xmlDoc.Root.ToString()
        Logger.Log.Info(Me.GetType().Name & ".GetXmlFromRequestDetails: Returning XML fragment with " & result.Length & " chars")
        Return result
    End Function
End Class
