Imports RequestManager.Core.Format.Xml
Imports System.Xml

Public Class DataRequest
    ''' <summary>
    ''' Each ps/pl/pn field holds one setting of a stored request. The XML constructor and Update
    ''' fill them, BuildRequestDetailsSnapshot writes them back out, and ComputeCurrentHash reads a
    ''' subset of them. A new setting therefore needs an entry in all of these places, or it is lost
    ''' on save or left outside the integrity hash.
    ''' </summary>
    Private plAddRecordCount As Boolean = False
    Private plAddRowNum As Boolean = False
    Private plConvertJsonToXml As Boolean = False
    Private psDay As String = String.Empty
    Private psEmailBCC As String = String.Empty
    Private psEmailCC As String = String.Empty
    Private psEmailFROM As String = String.Empty
    Private psEmailTO As String = String.Empty
    Private psEmail_NODATA As String = String.Empty
    Private psEndHour As String = String.Empty
    ''' <summary>
    ''' Kept as text and parsed only on demand. The XML constructor stores LastRunTime as read,
    ''' execute writes a UTC round-trip ("o") value, and LastExecution turns the string into a
    ''' DateTime, falling back to 2000-01-01 when it is empty.
    ''' </summary>
    Private psLastExecution As String = String.Empty
    ''' <summary>
    ''' The request key. Only the constructors assign it, and PersistCurrentStateToXml uses it to
    ''' find the stored Request node, so changing it after construction would make later saves
    ''' append a second node instead of replacing the first.
    ''' </summary>
    Private psKey As String = String.Empty
    Private psRunEveryMin As String = String.Empty
    Private psSpecificDays As String = String.Empty
    Private psStartHour As String = String.Empty
    Private psStatus As String = String.Empty
    ''' <summary>
    ''' Starts as APPROVED, so an object built without a review value counts as approved. The XML
    ''' constructor applies the same fallback to a blank ReviewStatus element, while Update and
    ''' SetReviewDecision overwrite it.
    ''' </summary>
    Private psReviewStatus As String = "APPROVED"
    ''' <summary>
    ''' Lowercase SHA-256 hex string from ComputeCurrentHash. ValidateRequestHashIntegrity
    ''' recomputes the hash and compares it with this value each time CanBeExecuted is read.
    ''' </summary>
    Private psHashKey As String = String.Empty
    Private psTitle As String = String.Empty
    Private psType As String = String.Empty
    Private psXsltFileName As String = String.Empty
    Private psXsltContent As String = String.Empty
    ''' <summary>
    ''' One-shot flag read from Execution/Force. The Finally block in execute resets it, so it lasts
    ''' for exactly one run whether that run succeeds or throws.
    ''' </summary>
    Private plForce As Boolean = False
    Private psLastUpdate As String = String.Empty
    Private psUpdatedBy As String = String.Empty
    Private psOwner As String = String.Empty
    ''' <summary>
    ''' Used only until a constructor runs. Both constructors overwrite it with the trimmed,
    ''' lowercased source type and fall back to "database" when that is blank.
    ''' </summary>
    Private psDataSourceType As String = "database"
    Private psProvider As String = "sqlserver"
    Private psConnectionId As String = String.Empty
    Private psConnectionString As String = String.Empty
    Private psDataFilename As String = String.Empty
    ''' <summary>
    ''' The query text that is actually executed. It is either inline SQL or the content of the
    ''' managed request file, with parameter values already substituted when parameters are defined,
    ''' so it can differ from the SQL the user typed.
    ''' </summary>
    Private psDataRequest As String = String.Empty
    Private psDataSortBy As String = String.Empty
    ''' <summary>
    ''' Set only by the ChargeDataParameters overloads and left Nothing when no parameters exist.
    ''' SerializeDataParametersForHash and BuildRequestDetailsSnapshot both treat Nothing as an
    ''' empty parameter list.
    ''' </summary>
    Private poDataParameters As DataParameters = Nothing
    Private psWebServiceType As String = "rest"
    Private psWebServiceUrl As String = String.Empty
    Private psWebServiceMethod As String = "GET"
    Private psWebServiceSoapAction As String = String.Empty
    Private psWebServiceHeaders As String = String.Empty
    Private psWebServiceBody As String = String.Empty
    Private psGraphResource As String = String.Empty
    Private psODataUrl As String = String.Empty
    Private psODataHeaders As String = String.Empty
    Private psSourceFolder As String = String.Empty
    Private psFilePattern As String = String.Empty
    Private psFileFormat As String = String.Empty
    Private psArchiveFolder As String = String.Empty
    ''' <summary>
    ''' Default used when the stored value is blank. ValidateFormat accepts only the exact lowercase
    ''' values "prefix" and "suffix" for file sources.
    ''' </summary>
    Private psArchiveTimestampPosition As String = "prefix"
    ''' <summary>
    ''' Has no initializer, so it starts False. It becomes True only from a parsable "true" value in
    ''' Data/FileSource/MoveOnly or from RequestDetails.Data.MoveOnly.
    ''' </summary>
    Private plMoveOnly As Boolean
    Private plIncrementalEnabled As Boolean = False
    Private psIncrementalField As String = String.Empty
    Private psIncrementalInitialValue As String = String.Empty
    ''' <summary>
    ''' Initial page limit from the DataRequests settings, read with 25 as the fallback and 1 and 25
    ''' as bounds. The XML constructor replaces it when the stored value parses to a positive
    ''' number, then caps it at the configured maximum.
    ''' </summary>
    Private pnMaxPages As Integer = OperationalSettings.GetInteger("DataRequests", "DefaultMaxPages", 25, 1, 25)
    ''' <summary>
    ''' Same scheme as the page limit, with 300 seconds as the fallback and upper bound. The XML
    ''' constructor caps the stored value with MaximumSourceTimeoutSeconds.
    ''' </summary>
    Private pnSourceTimeoutSeconds As Integer = OperationalSettings.GetInteger("DataRequests", "DefaultSourceTimeoutSeconds", 300, 1, 300)
    Private psTransformationDefinition As String = String.Empty
    Private psHTML_Top As String = String.Empty
    Private psHTML_Bottom As String = String.Empty
    Private psAttachmentFormat As String = String.Empty
    Private psHtmlTemplateFile As String = String.Empty
    Private psEmailTemplateFile As String = String.Empty
    Private psDestinationDefinition As String = String.Empty
    ''' <summary>
    ''' When True, ArchiveResult hands each delivered or unsent result set to ResultCenterService.
    ''' ValidateFormat allows it only together with the 'Simple Mail' output type.
    ''' </summary>
    Private plStoreResult As Boolean = False
    ''' <summary>
    ''' Derived from poSharing. It is True only when at least one group or user is listed, and
    ''' Update and SetSharing recompute it every time they rebuild poSharing.
    ''' </summary>
    Private plIsShared As Boolean = False
    Private poSharing As SharingInfo = Nothing

    ''' <summary>
    ''' Plain copy of the HTTP outcome returned by ExecuteWebServiceCall. Copying status, reason and
    ''' body lets the HttpClient and response be disposed before the callers inspect them.
    ''' </summary>
    Private Class WebServiceExecutionResponse
        Public Property StatusCode As Integer
        Public Property IsSuccessStatusCode As Boolean
        Public Property ReasonPhrase As String
        Public Property Body As String
    End Class

    ''' <summary>
    ''' Re-read from settings on every access (default 300, bounded 1 to 86400 seconds), so a
    ''' changed setting applies to the next command without rebuilding the object. It is used both
    ''' for database commands and for the web service call timeout.
    ''' </summary>
    Private ReadOnly Property CommandTimeout As Integer
        Get
            Return OperationalSettings.GetInteger("DataRequests", "CommandTimeout", 300, 1, 86400)
        End Get
    End Property

    Public ReadOnly Property RequestKey As String
        Get
            Return psKey
        End Get
    End Property
    Public ReadOnly Property Day As String
        Get
            Return psDay
        End Get
    End Property
    Public ReadOnly Property EmailBCC As String
        Get
            Return psEmailBCC
        End Get
    End Property
    Public ReadOnly Property EmailCC As String
        Get
            Return psEmailCC
        End Get
    End Property
    Public ReadOnly Property EmailFROM As String
        Get
            Return psEmailFROM
        End Get
    End Property
    Public ReadOnly Property EmailTO As String
        Get
            Return psEmailTO
        End Get
    End Property
    Public ReadOnly Property Email_NODATA As String
        Get
            Return psEmail_NODATA
        End Get
    End Property
    Public ReadOnly Property DataSortBy As String
        Get
            Return psDataSortBy
        End Get
    End Property
    Public ReadOnly Property Provider As String
        Get
            Return psProvider
        End Get
    End Property
    Public ReadOnly Property ConnectionId As String
        Get
            Return psConnectionId
        End Get
    End Property
    Public ReadOnly Property ConnectionString As String
        Get
            Return psConnectionString
        End Get
    End Property
    Public ReadOnly Property DataFilename As String
        Get
            Return psDataFilename
        End Get
    End Property
    ''' <summary>
    ''' DataRequest
    ''' </summary>
    Public ReadOnly Property DataRequest As String
        Get
            Return psDataRequest
        End Get
    End Property
    ''' <summary>
    ''' Same value as DataRequest: the SQL after file loading and parameter substitution, not the
    ''' raw stored text.
    ''' </summary>
    Public ReadOnly Property getSQL As String
        Get
            Return psDataRequest
        End Get
    End Property
    ''' <summary>
    ''' The source object the request reads: the folder, OData URL or Graph resource for those
    ''' source types, the SQL text otherwise.
    ''' </summary>
    Public ReadOnly Property SqlObj As String
        Get
            ' A "webservice" or "database" source falls through to Case Else and returns the SQL
            ' text, which is empty for web service requests.
            Select Case DataSourceType
                Case "file"
                    Return psSourceFolder
                Case "odata"
                    Return psODataUrl
                Case "cloudconnector"
                    Return psGraphResource
                Case Else
                    Return psDataRequest
            End Select
        End Get
    End Property
    Public ReadOnly Property DataParameters As DataParameters
        Get
            Return poDataParameters
        End Get
    End Property
    Public ReadOnly Property DataSourceType As String
        Get
            ' The If only replaces Nothing. Both constructors already store a trimmed lowercase
            ' value, so the comparisons elsewhere see e.g. "odata", never "OData".
            Return If(psDataSourceType, "database")
        End Get
    End Property

    Public ReadOnly Property IsWebServiceRequest As Boolean
        Get
            ' Case-insensitive even though the constructors lowercase the type, so the check still
            ' holds if psDataSourceType is ever set without normalization.
            Return String.Equals(DataSourceType, "webservice", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property WebServiceType As String
        Get
            Return psWebServiceType
        End Get
    End Property

    Public ReadOnly Property WebServiceUrl As String
        Get
            Return psWebServiceUrl
        End Get
    End Property

    Public ReadOnly Property WebServiceMethod As String
        Get
            Return psWebServiceMethod
        End Get
    End Property

    Public ReadOnly Property WebServiceSoapAction As String
        Get
            Return psWebServiceSoapAction
        End Get
    End Property

    Public ReadOnly Property WebServiceHeaders As String
        Get
            Return psWebServiceHeaders
        End Get
    End Property

    Public ReadOnly Property WebServiceBody As String
        Get
            Return psWebServiceBody
        End Get
    End Property
    Public ReadOnly Property SpecificDays As String
        Get
            Return psSpecificDays
        End Get
    End Property
    Public ReadOnly Property EndHour As String
        Get
            Return psEndHour
        End Get
    End Property
    Public ReadOnly Property StartHour As String
        Get
            Return psStartHour
        End Get
    End Property
    Public ReadOnly Property RunEveryMin As String
        Get
            Return psRunEveryMin
        End Get
    End Property
    Public ReadOnly Property Status As String
        Get
            Return psStatus
        End Get
    End Property
    ''' <summary>
    ''' Alias of Status. Both read psStatus, which the constructors fill from ExecutionStatus and
    ''' fall back to the legacy Status element or field.
    ''' </summary>
    Public ReadOnly Property ExecutionStatus As String
        Get
            Return psStatus
        End Get
    End Property
    Public ReadOnly Property ReviewStatus As String
        Get
            Return psReviewStatus
        End Get
    End Property
    Public ReadOnly Property HashKey As String
        Get
            Return psHashKey
        End Get
    End Property
    Public ReadOnly Property Title As String
        Get
            Return psTitle
        End Get
    End Property
    Public ReadOnly Property Type As String
        Get
            Return psType
        End Get
    End Property
    Public ReadOnly Property AddRecordCount As Boolean
        Get
            Return plAddRecordCount
        End Get
    End Property
    Public ReadOnly Property AddRowNum As Boolean
        Get
            Return plAddRowNum
        End Get
    End Property
    Public ReadOnly Property XsltFileName As String
        Get
            Return psXsltFileName
        End Get
    End Property
    Public ReadOnly Property XsltContent As String
        Get
            Return psXsltContent
        End Get
    End Property
    Public ReadOnly Property ConvertJsonToXml As Boolean
        Get
            Return plConvertJsonToXml
        End Get
    End Property
    Public ReadOnly Property Force() As Boolean
        Get
            Return plForce
        End Get
    End Property
    Public ReadOnly Property LastUpdate As String
        Get
            Return psLastUpdate
        End Get
    End Property
    Public ReadOnly Property UpdatedBy As String
        Get
            Return psUpdatedBy
        End Get
    End Property
    Public ReadOnly Property Owner As String
        Get
            ' A blank Owner falls back to the last editor, so a record without an Owner element
            ' still reports a user. BuildRequestDetailsSnapshot saves through this property, which
            ' writes that fallback out as the owner on the next save.
            If Not String.IsNullOrWhiteSpace(psOwner) Then
                Return psOwner
            End If
            Return psUpdatedBy
        End Get
    End Property
    Public ReadOnly Property HTML_Top As String
        Get
            Return psHTML_Top
        End Get
    End Property
    Public ReadOnly Property HTML_Bottom As String
        Get
            Return psHTML_Bottom
        End Get
    End Property
    Public ReadOnly Property AttachmentFormat As String
        Get
            ' Guards against Nothing only. An empty string means no format was chosen, and
            ' DeliverResult passes it unchanged as DeliveryContext.DefaultFormat.
            Return If(psAttachmentFormat, "")
        End Get
    End Property
    Public ReadOnly Property IsShared As Boolean
        Get
            Return plIsShared
        End Get
    End Property
    Public ReadOnly Property Sharing As SharingInfo
        Get
            ' Lazily created, so callers never receive Nothing, even for an object whose sharing
            ' was never set.
            If poSharing Is Nothing Then poSharing = New SharingInfo()
            Return poSharing
        End Get
    End Property
    Public ReadOnly Property LastExecution As DateTime
        Get
			' A blank value means the request has never run, so a fixed date far in the past is
			' returned. A non-empty value that DateTime.Parse cannot read throws FormatException,
			' and parsing follows the current culture except for the round-trip form that execute
			' writes.
			If psLastExecution = String.Empty Then
				Return DateTime.Parse("2000-01-01 00:00:00")
			Else
				Return DateTime.Parse(psLastExecution)
			End If
		End Get
	End Property

    Public ReadOnly Property CanBeExecuted As Boolean
        Get
            ' The integrity check comes first and has side effects. A missing hash is created and
            ' persisted; a mismatched hash is repaired, can switch the review status to MODIFIED,
            ' and is persisted. A mismatch makes this read return False even when the schedule is
            ' due.
            If Not ValidateRequestHashIntegrity() Then
                Return False
            End If

            ' Scheduling itself is delegated to RequestScheduleEvaluator, which receives this
            ' object and the local DateTime.Now. The day, hour, interval and last-run properties
            ' are what it has to read.
            Dim evaluator As New RequestManager.Controller.Scheduling.RequestScheduleEvaluator()
            Return evaluator.IsDue(Me, DateTime.Now)
        End Get
    End Property
    Public ReadOnly Property TransformationDefinition As String
        Get
            Return psTransformationDefinition
        End Get
    End Property

    Public ReadOnly Property HtmlTemplateFile As String
        Get
            Return psHtmlTemplateFile
        End Get
    End Property

    Public ReadOnly Property EmailTemplateFile As String
        Get
            Return psEmailTemplateFile
        End Get
    End Property

    Public ReadOnly Property DestinationDefinition As String
        Get
            Return psDestinationDefinition
        End Get
    End Property

    Public ReadOnly Property StoreResult As Boolean
        Get
            Return plStoreResult
        End Get
    End Property

    Public ReadOnly Property GraphResource As String
        Get
            Return psGraphResource
        End Get
    End Property

    Public ReadOnly Property ODataUrl As String
        Get
            Return psODataUrl
        End Get
    End Property

    Public ReadOnly Property ODataHeaders As String
        Get
            Return psODataHeaders
        End Get
    End Property

    Public ReadOnly Property SourceFolder As String
        Get
            Return psSourceFolder
        End Get
    End Property

    Public ReadOnly Property FilePattern As String
        Get
            Return psFilePattern
        End Get
    End Property

    Public ReadOnly Property FileFormat As String
        Get
            Return psFileFormat
        End Get
    End Property

    Public ReadOnly Property ArchiveTimestampPosition As String
        Get
            Return psArchiveTimestampPosition
        End Get
    End Property

    Public ReadOnly Property MoveOnly As Boolean
        Get
            Return plMoveOnly
        End Get
    End Property

    Public ReadOnly Property ArchiveFolder As String
        Get
            Return psArchiveFolder
        End Get
    End Property

    Public ReadOnly Property IncrementalEnabled As Boolean
        Get
            Return plIncrementalEnabled
        End Get
    End Property

    Public ReadOnly Property IncrementalField As String
        Get
            Return psIncrementalField
        End Get
    End Property

    Public ReadOnly Property IncrementalInitialValue As String
        Get
            Return psIncrementalInitialValue
        End Get
    End Property

    Public ReadOnly Property MaxPages As Integer
        Get
            Return pnMaxPages
        End Get
    End Property

    Public ReadOnly Property SourceTimeoutSeconds As Integer
        Get
            Return pnSourceTimeoutSeconds
        End Get
    End Property
    ''' <summary>
    ''' Accepts a bare hour or an "HH:mm" style value. "7" returns 7 directly, "08:30" fails the
    ''' first parse and returns 8 from the part before the colon, and blank or unreadable text such
    ''' as "abc" returns 0.
    ''' </summary>
    Private Function ParseHour(ts As String) As Integer
        If String.IsNullOrWhiteSpace(ts) Then Return 0
        Dim trimmed = ts.Trim()
        Dim hour As Integer
        If Integer.TryParse(trimmed, hour) Then Return hour
        Dim parts = trimmed.Split(":"c)
        If parts.Length > 0 AndAlso Integer.TryParse(parts(0), hour) Then Return hour
        Return 0
    End Function

    ''' <summary>
    ''' Prefers the newer ExecutionStatus field and falls back to the legacy Status field only when
    ''' ExecutionStatus is blank. The result is trimmed, and a Nothing request yields an empty
    ''' string, which ValidateFormat then rejects.
    ''' </summary>
    Private Shared Function ResolveRequestedExecutionStatus(request As RequestDetails) As String
        If request Is Nothing Then Return String.Empty

        Dim executionStatus = If(request.ExecutionStatus, String.Empty)
        If Not String.IsNullOrWhiteSpace(executionStatus) Then
            Return executionStatus.Trim()
        End If

        Return If(request.Status, String.Empty).Trim()
    End Function

    ''' <summary>
    ''' Throws on the first rule a request breaks, before anything is stored. It is not purely a
    ''' check: a file request gets its parameter list cleared, a SOAP request without a method gets
    ''' "POST" written into the request, and a database request opens a test connection. Both
    ''' constructors and Update call it, so these effects happen on every save.
    ''' </summary>
    Public Shared Sub ValidateFormat(mode As String, request As RequestDetails)
        If String.IsNullOrWhiteSpace(request.Key.TrimEnd()) Then
            Throw New ArgumentNullException(request.Key, "request.Key cannot be empty.")
        End If

        If String.IsNullOrWhiteSpace(request.Title.TrimEnd()) Then
            Throw New ArgumentNullException(request.Title, "request.Title cannot be empty.")
        End If

        Dim executionStatus = ResolveRequestedExecutionStatus(request)
        If String.IsNullOrWhiteSpace(executionStatus) Then
            Throw New ArgumentNullException(request.ExecutionStatus, "request.ExecutionStatus cannot be empty.")
        End If

        ' The comparison is ordinal after Trim. " Active " is accepted, while "ACTIVE" and
        ' "active" are rejected, even though the execute methods later compare the status
        ' case-insensitively.
        If Not {"Active", "Inactive"}.Contains(executionStatus, StringComparer.Ordinal) Then
            Throw New ArgumentException("request.ExecutionStatus must be 'Active' or 'Inactive'.")
        End If

        ' An empty review status is allowed, because the server derives the status in Update. Any
        ' other value is uppercased first, so "approved" passes as "APPROVED".
        Dim reviewStatus = If(request.ReviewStatus, String.Empty).Trim().ToUpperInvariant()
        If reviewStatus.Length > 0 AndAlso
                Not {"WAITING FOR APPROVAL", "APPROVED", "REJECTED", "AUTO_APPROVED", "SELF_APPROVED", "MODIFIED"}.Contains(reviewStatus) Then
            Throw New ArgumentException("request.ReviewStatus contains an invalid value.")
        End If

        ' A missing Data section or SourceType defaults to "database". The lowercased value
        ' decides which of the three branches below validates the rest of the request.
        Dim sourceType = If(request.Data?.SourceType, "database").Trim().ToLowerInvariant()
        If Not {"database", "webservice", "cloudconnector", "odata", "file"}.Contains(sourceType) Then
            Throw New ArgumentException("request.Data.SourceType is not supported.")
        End If
        Try
            ' Validation is delegated to the transformation engine. Whatever it throws is
            ' rewrapped as an ArgumentException that keeps the original message and inner
            ' exception, so callers see one exception type for every format error.
            RequestManager.Controller.Transformations.DataTransformationEngine.ValidateDefinition(request.Data?.TransformationDefinition)
        Catch ex As Exception
            Throw New ArgumentException("request.Data.TransformationDefinition is invalid: " & ex.Message, ex)
        End Try
        Try
            ' Checks the destination definition and, separately, the sender and recipient defaults
            ' it would fall back on. A failure in either call reports as an invalid
            ' DestinationDefinition.
            RequestManager.Controller.Output.ModularDeliveryService.ValidateDefinition(request.Output?.DestinationDefinition)
            RequestManager.Controller.Output.ModularDeliveryService.ValidateEmailDefaults(
                request.Output?.DestinationDefinition,
                request.Output?.MailFrom,
                request.Output?.MailTO,
                request.Output?.MailCC,
                request.Output?.MailBCC)
        Catch ex As Exception
            Throw New ArgumentException("request.Output.DestinationDefinition is invalid: " & ex.Message, ex)
        End Try
        ' Modular destinations are allowed only with 'Simple Mail', because that is the output
        ' type whose executor reaches DeliverResult. The comparison ignores case.
        If Not String.IsNullOrWhiteSpace(request.Output?.DestinationDefinition) AndAlso
                Not String.Equals(request.Output?.Type, "Simple Mail", StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Modular destinations currently require the 'Simple Mail' output type.")
        End If
        ' Result-center retention has the same 'Simple Mail' requirement as modular destinations.
        If request.Output IsNot Nothing AndAlso
                request.Output.StoreResult AndAlso
                Not String.Equals(request.Output.Type, "Simple Mail", StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Result center retention currently requires the 'Simple Mail' output type.")
        End If

        ' Template references are optional. When one is given, it must resolve through
        ' AdministrationManager to an existing managed file of the matching kind.
        ValidateManagedOutputFile(request.Output?.HtmlTemplateFile, "html-template")
        ValidateManagedOutputFile(request.Output?.EmailTemplateFile, "email-template")

        ' Graph, OData and file sources all require 'Simple Mail', a page limit and a source
        ' timeout within the configured maxima, and the source-specific settings checked below.
        If {"cloudconnector", "odata", "file"}.Contains(sourceType) Then
            If Not String.Equals(request.Output?.Type, "Simple Mail", StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Graph, OData and file sources currently support the 'Simple Mail' output type.")
            End If

            ' The bounds come from settings capped at 25 pages and 300 seconds. With the default
            ' maximum of 25, MaxPages 30 or 0 is rejected, while the XML constructor would clamp
            ' 30 down to 25 instead.
            Dim maxPages = OperationalSettings.GetInteger("DataRequests", "MaximumPaginationPages", 25, 1, 25)
            Dim maxTimeout = OperationalSettings.GetInteger("DataRequests", "MaximumSourceTimeoutSeconds", 300, 1, 300)
            If request.Data.MaxPages < 1 OrElse request.Data.MaxPages > maxPages Then
                Throw New ArgumentException("request.Data.MaxPages must be between 1 and " & maxPages.ToString() & ".")
            End If
            If request.Data.SourceTimeoutSeconds < 1 OrElse request.Data.SourceTimeoutSeconds > maxTimeout Then
                Throw New ArgumentException("request.Data.SourceTimeoutSeconds must be between 1 and " & maxTimeout.ToString() & ".")
            End If
            If sourceType = "cloudconnector" AndAlso String.IsNullOrWhiteSpace(request.Data.GraphResource) Then
                Throw New ArgumentException("request.Data.GraphResource is required.")
            End If
            If sourceType = "odata" Then
                Dim odataUri As Uri = Nothing
                If Not Uri.TryCreate(request.Data.ODataUrl, UriKind.Absolute, odataUri) OrElse Not odataUri.Scheme.Equals(Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) Then
                    Throw New ArgumentException("request.Data.ODataUrl must be an absolute HTTPS URL.")
                End If
                If Not String.IsNullOrWhiteSpace(request.Data.ODataHeaders) Then
                    ' JObject.Parse throws on text that is not a JSON object; that exception is
                    ' not rewrapped here. Each header whose lowercased name is a credential name
                    ' must contain a %NAME% token somewhere in its value, so "Bearer
                    ' %ODATA_TOKEN%" passes and a literal key does not.
                    Dim headers = Newtonsoft.Json.Linq.JObject.Parse(request.Data.ODataHeaders)
                    For Each header In headers.Properties()
                        If {"authorization", "x-api-key", "api-key", "subscription-key", "ocp-apim-subscription-key"}.Contains(header.Name.ToLowerInvariant()) AndAlso
                            Not System.Text.RegularExpressions.Regex.IsMatch(header.Value.ToString(), "%[^%]+%") Then
                            Throw New ArgumentException("Sensitive OData header '" & header.Name & "' must reference a service-account environment variable such as %ODATA_API_KEY%.")
                        End If
                    Next
                End If
                ' Incremental extraction needs a field to track. Only OData requests are checked
                ' for this rule here.
                If request.Data.IncrementalEnabled AndAlso String.IsNullOrWhiteSpace(request.Data.IncrementalField) Then
                    Throw New ArgumentException("request.Data.IncrementalField is required for incremental OData extraction.")
                End If
            End If

            If sourceType = "file" Then
                ' Empties the caller's own parameter list, so a saved file request never carries
                ' SQL parameters into Update or the hash.
                request.Data.Parameters?.Clear()
                ' A move-only run still needs someone to notify, so the TO address is mandatory in
                ' that mode.
                If request.Data.MoveOnly AndAlso String.IsNullOrWhiteSpace(request.Output.MailTO) Then
                    Throw New ArgumentException("A notification email recipient is required for move-only file requests.")
                End If
                If String.IsNullOrWhiteSpace(request.Data.ArchiveFolder) Then
                    Throw New ArgumentException("request.Data.ArchiveFolder is required.")
                End If
                ' Exact, case-sensitive match on the untrimmed value: "Prefix", " prefix" and
                ' Nothing are all rejected.
                If Not {"prefix", "suffix"}.Contains(request.Data.ArchiveTimestampPosition) Then
                    Throw New ArgumentException("ArchiveTimestampPosition must be prefix or suffix.")
                End If
                If String.IsNullOrWhiteSpace(request.Data.SourceFolder) Then
                    Throw New ArgumentException("request.Data.SourceFolder is required.")
                End If
                ' The empty string is in the list, so a missing format is accepted. Any other
                ' value is trimmed and lowercased before the lookup, so " CSV " passes as "csv".
                Dim fileExtensions = {"", "csv", "txt", "json", "xml", "xlsx", "xls"}
                Dim fileFormat = If(request.Data.FileFormat, String.Empty).Trim().ToLowerInvariant()
                If Not fileExtensions.Contains(fileFormat) Then
                    Throw New ArgumentException("request.Data.FileFormat is not supported.")
                End If
            End If
        ElseIf sourceType = "webservice" Then
            If String.IsNullOrWhiteSpace(request.Data.WebServiceUrl) Then
                Throw New ArgumentException("request.Data.WebServiceUrl cannot be empty for webservice source.")
            End If

            Dim parsedUri As Uri = Nothing
            ' Only absoluteness is required here, so both http and https URLs pass, unlike the
            ' HTTPS-only rule for OData.
            If Not Uri.TryCreate(request.Data.WebServiceUrl, UriKind.Absolute, parsedUri) Then
                Throw New ArgumentException("request.Data.WebServiceUrl must be a valid absolute URL.")
            End If

            Dim serviceType = If(request.Data.WebServiceType, "rest").Trim().ToLowerInvariant()
            If Not {"rest", "soap"}.Contains(serviceType) Then
                Throw New ArgumentException("request.Data.WebServiceType must be 'rest' or 'soap'.")
            End If

            ' SOAP requests get POST when no method is given, written back into the request so
            ' that Update stores it. The method is not checked against the REST list or the
            ' forbidden-method policy.
            If serviceType = "soap" Then
                If String.IsNullOrWhiteSpace(request.Data.WebServiceMethod) Then
                    request.Data.WebServiceMethod = "POST"
                End If

                If Not String.Equals(request.Output.Type, "Simple Mail", StringComparison.OrdinalIgnoreCase) Then
                    Throw New ArgumentException("WebService source currently supports only 'Simple Mail' output type.")
                End If
            Else
                Dim allowedMethods = {"GET", "POST", "PUT", "PATCH", "DELETE"}
                ' A missing method is checked as "GET", which matches the default the constructors
                ' store.
                Dim method = If(request.Data.WebServiceMethod, "GET").Trim().ToUpperInvariant()
                If Not allowedMethods.Contains(method) Then
                    Throw New ArgumentException("request.Data.WebServiceMethod must be one of GET, POST, PUT, PATCH, DELETE.")
                End If

                ' The administrator's forbidden list is checked after the syntax list. For
                ' example, a policy forbidding DELETE rejects a REST request whose method is
                ' "delete", because the method was uppercased above.
                Dim forbiddenMethods = AdministrationManager.GetForbiddenWebServiceMethods()
                If forbiddenMethods.Count > 0 AndAlso forbiddenMethods.Contains(method) Then
                    Throw New ArgumentException(String.Format("HTTP method '{0}' is not allowed by the security policy. Forbidden methods: {1}.", method, String.Join(", ", forbiddenMethods)))
                End If
            End If

            If Not String.IsNullOrWhiteSpace(request.Data.WebServiceHeaders) Then
                Try
                    ' A header block must be a JSON object such as {"Accept":"application/json"}.
                    ' An array or malformed text makes Parse throw, and that failure is reported
                    ' as an ArgumentException with the parse error as the inner exception.
                    If Newtonsoft.Json.Linq.JObject.Parse(request.Data.WebServiceHeaders) Is Nothing Then
                        Throw New Exception("Invalid JSON")
                    End If
                Catch ex As Exception
                    Throw New ArgumentException("request.Data.WebServiceHeaders must be a valid JSON object.", ex)
                End Try
            End If
        Else
            ' Database branch: resolve the connection, test it, check that exactly one SQL source
            ' exists, scan the resolved SQL for forbidden keywords, then check the parameters.
            Dim LOC_Provider As String = If(request.Data.Provider, "sqlserver")
            Dim LOC_ConnectionString As String = If(request.Data.ConnectionString, "")

            ' === Gestion de ConnectionId (connexions sauvegardées) ===
            If Not String.IsNullOrWhiteSpace(request.Data.ConnectionId) Then
                ' A saved connection replaces any inline provider and connection string. An
                ' unknown id is an error here, while the XML constructor only logs a warning for
                ' the same case.
                Dim foundConnection As ConnectionData = AdministrationManager.GetConnection(request.Data.ConnectionId)
                If foundConnection IsNot Nothing Then
                    LOC_Provider = If(foundConnection.Provider, "sqlserver")
                    LOC_ConnectionString = If(foundConnection.ConnectionString, "")
                Else
                    Throw New ArgumentException("ConnectionId '" & request.Data.ConnectionId & "' not found in saved connections.")
                End If
            End If

            Dim LOC_RESULT_ConnectionTestResult As ConnectionTestResult

            ' === VALIDATION DB ===
            Try
                ' Opens a real connection with the resolved values, so validation needs the
                ' database to be reachable. A thrown exception and a failed test result are both
                ' turned into a plain Exception with a connection-error message.
                LOC_RESULT_ConnectionTestResult = Connection.TestConnection(LOC_ConnectionString.TrimEnd(), LOC_Provider)
            Catch ex As Exception
                Throw New Exception("error when validating connection : ", ex)
            End Try
            If Not LOC_RESULT_ConnectionTestResult.IsSuccess Then
                Throw New Exception("error when validating connection : " & LOC_RESULT_ConnectionTestResult.ErrorMessage)
            End If
            LOC_RESULT_ConnectionTestResult = Nothing

            ' Comparing the two IsNullOrWhiteSpace results rejects both "both set" and "neither
            ' set". Inline SQL with no file gives False = True and passes; SQL plus a file gives
            ' False = False and is rejected.
            If String.IsNullOrWhiteSpace(request.Data.DataRequest) = String.IsNullOrWhiteSpace(request.Data.FileName) Then
                Throw New ArgumentException("Request.Data.DataRequest or Request.Data.FileName needs to be set, but not both")
            End If
            ' The file name is resolved as a managed "request" file, the same way the constructors
            ' and ExecuteDatabaseTest resolve it.
            If Not String.IsNullOrWhiteSpace(request.Data.FileName) AndAlso Not IO.File.Exists(AdministrationManager.ResolveManagedFilePath(request.Data.FileName, "request")) Then
                Throw New IO.FileNotFoundException("File '" & request.Data.FileName & "' does not exist.")
            End If

            ' === DETECTION DES MOTS-CLE INTERDITS (SQL uniquement) ===
            Dim sqlQuery = If(request.Data.DataRequest, "")

            ' Si c'est un fichier, lis le SQL depuis le fichier
            If String.IsNullOrWhiteSpace(sqlQuery) AndAlso Not String.IsNullOrWhiteSpace(request.Data.FileName) Then
                ' Reached only for file-based SQL, because the XOR check above guarantees that
                ' inline SQL and a file name are never both present.
                Dim filePath = AdministrationManager.ResolveManagedFilePath(request.Data.FileName, "request")
                If IO.File.Exists(filePath) Then
                    sqlQuery = IO.File.ReadAllText(filePath, System.Text.Encoding.UTF8)
                End If
            End If

            ' The parameters are substituted before the query runs, so their values are checked too.
            If request.Data.Parameters IsNot Nothing AndAlso request.Data.Parameters.TrueForAll(Function(p) Not String.IsNullOrWhiteSpace(p.Name) AndAlso p.Value IsNot Nothing) Then
                ' Substitution happens only when every parameter has a name and a non-null value.
                ' Otherwise the raw SQL is scanned, and the loop at the end rejects the incomplete
                ' parameter.
                sqlQuery = New DataParameters(request.Data.Parameters).ChargeDataParameters(sqlQuery)
            End If

            If Not String.IsNullOrWhiteSpace(sqlQuery) Then
                ' Every configured word or phrase is checked case-insensitively, and the first hit
                ' throws. With "DROP" configured, "drop table t" is rejected and "dropdown" is
                ' not.
                Dim forbiddenWords = AdministrationManager.GetForbiddenSqlWords()
                For Each word In forbiddenWords
                    ' Word boundary matching: ensures we match whole words only
                    ' This prevents false positives like "SELECT deleted_at" matching "DELETE"
                    ' Also handles multi-word phrases like "DROP DATABASE" correctly
                    Dim pattern As String = "(?<![a-zA-Z0-9_])" & System.Text.RegularExpressions.Regex.Escape(word) & "(?![a-zA-Z0-9_])"

                    If System.Text.RegularExpressions.Regex.IsMatch(
                        sqlQuery,
                        pattern,
                        System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                        Throw New ArgumentException($"The SQL request contains a forbidden keyword: '{word}'. This keyword is blocked by the security policy.")
                    End If
                Next
            End If

            ' Blank values are rejected here even though substitution above only required non-null
            ' values. A request with no parameter list would fail on the For Each, since this loop
            ' has no Nothing guard.
            For Each param As RequestParameter In request.Data.Parameters
                If String.IsNullOrWhiteSpace(param.Name) Then
                    Throw New ArgumentNullException(param.Name, "Request.Data.Parameters.Name cannot be empty.")
                End If
                If String.IsNullOrWhiteSpace(param.Value) Then
                    Throw New ArgumentNullException(param.Value, "Request.Data.Parameters.Value cannot be empty.")
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' An empty reference means no template is used and passes. A non-empty one must resolve to an
    ''' existing managed file of the expected kind, and the error carries the unresolved reference
    ''' as its file name.
    ''' </summary>
    Private Shared Sub ValidateManagedOutputFile(reference As String, expectedType As String)
        If Not String.IsNullOrWhiteSpace(reference) AndAlso
           Not IO.File.Exists(AdministrationManager.ResolveManagedFilePath(reference, expectedType)) Then
            Throw New IO.FileNotFoundException("Managed " & expectedType & " file does not exist.", reference)
        End If
    End Sub

    ''' <summary>
    ''' Class Contructor
    ''' </summary>
    Public Sub New(ByRef toXmlData As XmlNode)
        ' Builds the request from one stored Request element. Order matters: the source type is
        ' normalized before provider and web-service defaults depend on it, a saved connection
        ' overrides the inline values, and the SQL is loaded before parameters are substituted
        ' into it.
        Dim LOC_xmlnode As Xml.XmlNode

        LOC_xmlnode = toXmlData

        psKey = getNodeValue(LOC_xmlnode, "Key", "")
        ' Newer records store ExecutionStatus; the legacy Status element is read only when that is
        ' blank.
        psStatus = getNodeValue(LOC_xmlnode, "ExecutionStatus", "")
        If String.IsNullOrWhiteSpace(psStatus) Then
            psStatus = getNodeValue(LOC_xmlnode, "Status", "")
        End If
        ' A blank or missing ReviewStatus becomes APPROVED, so records without a review status
        ' stay executable.
        psReviewStatus = getNodeValue(LOC_xmlnode, "ReviewStatus", "")
        If String.IsNullOrWhiteSpace(psReviewStatus) Then
            psReviewStatus = "APPROVED"
        End If
        psHashKey = getNodeValue(LOC_xmlnode, "HashKey", "")
        psTitle = getNodeValue(LOC_xmlnode, "Title", "")
        psLastUpdate = getNodeValue(LOC_xmlnode, "LastUpdate", "")
        psUpdatedBy = getNodeValue(LOC_xmlnode, "UpdatedBy", "")
        psOwner = getNodeValue(LOC_xmlnode, "Owner", "")
        ' A missing SourceType becomes "database", and the value is trimmed and lowercased so that
        ' the string comparisons below match.
        psDataSourceType = getNodeValue(LOC_xmlnode, "Data/SourceType", "")
        If String.IsNullOrWhiteSpace(psDataSourceType) Then psDataSourceType = "database"
        psDataSourceType = psDataSourceType.Trim().ToLowerInvariant()
        psProvider = getNodeValue(LOC_xmlnode, "Data/Provider", "")
        ' File sources never use a database provider, so any stored provider is blanked. Other
        ' sources default to "sqlserver" when it is blank.
        If String.Equals(psDataSourceType, "file", StringComparison.OrdinalIgnoreCase) Then
            psProvider = ""
        End If
        If String.IsNullOrWhiteSpace(psProvider) AndAlso Not String.Equals(psDataSourceType, "file", StringComparison.OrdinalIgnoreCase) Then
            psProvider = "sqlserver"
        End If
        psConnectionId = getNodeValue(LOC_xmlnode, "Data/ConnectionId", "")
        psDataFilename = getNodeValue(LOC_xmlnode, "Data/FileName", "")
        psDataSortBy = getNodeValue(LOC_xmlnode, "Data/SortBy", "")

        psConnectionString = getNodeValue(LOC_xmlnode, "Data/ConnectionString", "")
        ' Same rule as the provider: file sources keep the web-service type and method empty, and
        ' other sources get "rest" and "GET" when the stored values are blank, whether or not they
        ' are web-service requests.
        psWebServiceType = getNodeValue(LOC_xmlnode, "Data/WebService/ServiceType", "")
        If String.Equals(psDataSourceType, "file", StringComparison.OrdinalIgnoreCase) Then
            psWebServiceType = ""
        End If
        If String.IsNullOrWhiteSpace(psWebServiceType) AndAlso Not String.Equals(psDataSourceType, "file", StringComparison.OrdinalIgnoreCase) Then
            psWebServiceType = "rest"
        End If
        psWebServiceUrl = getNodeValue(LOC_xmlnode, "Data/WebService/Url", "")
        psWebServiceMethod = getNodeValue(LOC_xmlnode, "Data/WebService/Method", "")
        If String.Equals(psDataSourceType, "file", StringComparison.OrdinalIgnoreCase) Then
            psWebServiceMethod = ""
        End If
        If String.IsNullOrWhiteSpace(psWebServiceMethod) AndAlso Not String.Equals(psDataSourceType, "file", StringComparison.OrdinalIgnoreCase) Then
            psWebServiceMethod = "GET"
        End If
        psWebServiceSoapAction = getNodeValue(LOC_xmlnode, "Data/WebService/SoapAction", "")
        psWebServiceHeaders = getNodeValue(LOC_xmlnode, "Data/WebService/Headers", "")
        psWebServiceBody = getNodeValue(LOC_xmlnode, "Data/WebService/Body", "")
        psGraphResource = getNodeValue(LOC_xmlnode, "Data/MicrosoftGraph/Resource", "")
        psODataUrl = getNodeValue(LOC_xmlnode, "Data/OData/Url", "")
        psODataHeaders = getNodeValue(LOC_xmlnode, "Data/OData/Headers", "")
        psSourceFolder = getNodeValue(LOC_xmlnode, "Data/FileSource/Folder", "")
        psFilePattern = getNodeValue(LOC_xmlnode, "Data/FileSource/Pattern", "")
        psFileFormat = getNodeValue(LOC_xmlnode, "Data/FileSource/Format", "")
        psArchiveFolder = getNodeValue(LOC_xmlnode, "Data/FileSource/ArchiveFolder", "")
        ' A blank position becomes "prefix", matching the field default.
        psArchiveTimestampPosition = getNodeValue(LOC_xmlnode, "Data/FileSource/ArchiveTimestampPosition", "")
        If String.IsNullOrWhiteSpace(psArchiveTimestampPosition) Then
            psArchiveTimestampPosition = "prefix"
        End If
        ' Boolean.TryParse sets the flag to False when the text is missing or is not "true" or
        ' "false" (case-insensitive), so a malformed value disables the option.
        Boolean.TryParse(getNodeValue(LOC_xmlnode, "Data/FileSource/MoveOnly", ""), plMoveOnly)
        Boolean.TryParse(getNodeValue(LOC_xmlnode, "Data/Incremental/Enabled", ""), plIncrementalEnabled)
        psIncrementalField = getNodeValue(LOC_xmlnode, "Data/Incremental/Field", "")
        psIncrementalInitialValue = getNodeValue(LOC_xmlnode, "Data/Incremental/InitialValue", "")
        ' A failed TryParse writes 0 into the field, so both an unreadable value and a value below
        ' 1 are replaced with the configured default. For example, "abc" and "0" both become the
        ' default page limit.
        If Not Integer.TryParse(getNodeValue(LOC_xmlnode, "Data/Pagination/MaxPages", ""), pnMaxPages) OrElse pnMaxPages < 1 Then
            pnMaxPages = OperationalSettings.GetInteger("DataRequests", "DefaultMaxPages", 25, 1, 25)
        End If
        If Not Integer.TryParse(getNodeValue(LOC_xmlnode, "Data/Pagination/TimeoutSeconds", ""), pnSourceTimeoutSeconds) OrElse pnSourceTimeoutSeconds < 1 Then
            pnSourceTimeoutSeconds = OperationalSettings.GetInteger("DataRequests", "DefaultSourceTimeoutSeconds", 300, 1, 300)
        End If
        ' Stored values are capped at the configured maximum. A stored 40 with a maximum of 25
        ' becomes 25, and the same applies to the timeout.
        pnMaxPages = Math.Min(pnMaxPages, OperationalSettings.GetInteger("DataRequests", "MaximumPaginationPages", 25, 1, 25))
        pnSourceTimeoutSeconds = Math.Min(pnSourceTimeoutSeconds, OperationalSettings.GetInteger("DataRequests", "MaximumSourceTimeoutSeconds", 300, 1, 300))
        psTransformationDefinition = getNodeValue(LOC_xmlnode, "Data/Transformations/Definition", "")

        ' Si ConnectionId est défini, récupérer provider et connectionString depuis Connections.xml
        If Not String.IsNullOrWhiteSpace(psConnectionId) Then
            ' A saved connection overrides the inline provider and connection string. When the id
            ' is unknown, only a warning is logged and the inline values stay in use, so loading
            ' does not fail.
            Dim foundConnection As ConnectionData = AdministrationManager.GetConnection(psConnectionId)
            If foundConnection IsNot Nothing Then
                psProvider = If(foundConnection.Provider, "sqlserver")
                psConnectionString = If(foundConnection.ConnectionString, "")
            Else
                Logger.Log.Warn(Me.GetType().Name & ": ConnectionId '" & psConnectionId & "' not found in Connections.xml for request [" & psKey & "]")
            End If
        End If

        ' DataRequest: Option to read SQL content from an external file
        If String.IsNullOrWhiteSpace(psDataFilename) Then
            ' Inline SQL is read only when no file name is given, so a request with both uses the
            ' file.
            psDataRequest = getNodeValue(LOC_xmlnode, "Data/DataRequest", "")
        Else

            ' The SQL file is read through AdministrationManager's managed path, and its content
            ' replaces any inline text.
            Dim LOC_ResolvedPath As String = AdministrationManager.ResolveManagedFilePath(psDataFilename, "request")

            ' Virify file existence
            If Not IO.File.Exists(LOC_ResolvedPath) Then
                ' A missing SQL file makes the whole constructor throw, so that request cannot be
                ' loaded at all.
                Throw New Exception("Fichier '" & psDataFilename & "' inexistant.")
            Else
                ' Read the file content and put it in psDataRequest
                psDataRequest = IO.File.ReadAllText(LOC_ResolvedPath, System.Text.Encoding.GetEncoding("UTF-8"))
            End If

        End If

        ' Charge definition of Parameters
        If Not IsNothing(LOC_xmlnode.SelectSingleNode("Data/Parameters")) Then
            ' Must follow the SQL load, because ChargeDataParameters substitutes into the current
            ' DataRequest value. It also sets poDataParameters, which later feeds the hash and the
            ' saved parameter list.
            psDataRequest = ChargeDataParameters(LOC_xmlnode.SelectSingleNode("Data"))
        End If


        ' Charge other output definitions
        psType = getNodeValue(LOC_xmlnode, "Output/Type", "").TrimEnd()
        ' Falls back to the legacy Output/Xslt element when XsltFileName is blank.
        psXsltFileName = getNodeValue(LOC_xmlnode, "Output/XsltFileName", "").TrimEnd()
        If String.IsNullOrWhiteSpace(psXsltFileName) Then
            psXsltFileName = getNodeValue(LOC_xmlnode, "Output/Xslt", "").TrimEnd()
        End If
        psXsltContent = getNodeValue(LOC_xmlnode, "Output/XsltContent", "")
        Boolean.TryParse(getNodeValue(LOC_xmlnode, "Output/ConvertJsonToXml", ""), plConvertJsonToXml)
        psHTML_Top = getNodeValue(LOC_xmlnode, "Output/HTML_Top", "")
        psHTML_Bottom = getNodeValue(LOC_xmlnode, "Output/HTML_Bottom", "")
        Boolean.TryParse(getNodeValue(LOC_xmlnode, "Output/AddRecordCount", ""), plAddRecordCount)
        Boolean.TryParse(getNodeValue(LOC_xmlnode, "Output/AddRowNumber", ""), plAddRowNum)
        psAttachmentFormat = getNodeValue(LOC_xmlnode, "Output/AttachmentFormat", "")
        psHtmlTemplateFile = getNodeValue(LOC_xmlnode, "Output/HtmlTemplateFile", "")
        psEmailTemplateFile = getNodeValue(LOC_xmlnode, "Output/EmailTemplateFile", "")
        psDestinationDefinition = getNodeValue(LOC_xmlnode, "Output/Destinations/Definition", "")
        ' Result-center retention is read from ResultCenter/Enabled first and from the legacy
        ' StoreResult element only when that is blank.
        Dim LOC_StoreResult As String = getNodeValue(LOC_xmlnode, "Output/ResultCenter/Enabled", "")
        If String.IsNullOrWhiteSpace(LOC_StoreResult) Then
            LOC_StoreResult = getNodeValue(LOC_xmlnode, "Output/StoreResult", "")
        End If
        Boolean.TryParse(LOC_StoreResult, plStoreResult)

        psEmailBCC = getNodeValue(LOC_xmlnode, "Output/Mail/BCC", "")
        psEmailCC = getNodeValue(LOC_xmlnode, "Output/Mail/CC", "")
        psEmailFROM = getNodeValue(LOC_xmlnode, "Output/Mail/FROM", "")
        psEmailTO = getNodeValue(LOC_xmlnode, "Output/Mail/TO", "")
        psEmail_NODATA = getNodeValue(LOC_xmlnode, "Output/Mail/EmptyResult", "")

        ' Force execution (one-shot)
        If Not Boolean.TryParse(getNodeValue(LOC_xmlnode, "Execution/Force", "").TrimEnd(), plForce) Then
            ' Assigned explicitly, even though TryParse already leaves False on failure.
            plForce = False
        End If

        ' Charge definition of task periodicity
        psDay = getNodeValue(LOC_xmlnode, "Execution/DaysOfWeek", "")
        ' Kept as stored text; LastExecution parses it only when it is asked for.
        psLastExecution = getNodeValue(LOC_xmlnode, "Execution/LastRunTime", "")
        psSpecificDays = getNodeValue(LOC_xmlnode, "Execution/SpecificDays", "")
        psStartHour = getNodeValue(LOC_xmlnode, "Execution/StartTime", "")
        psEndHour = getNodeValue(LOC_xmlnode, "Execution/EndTime", "")
        psRunEveryMin = getNodeValue(LOC_xmlnode, "Execution/Interval", "")

        ' Charge sharing info
        poSharing = New SharingInfo()
        ' The XML constructor starts with empty sharing; only SetSharing or Update fills it.
        ' PersistCurrentStateToXml never writes a Sharing element into the request store.
        plIsShared = False

        ' Libère les objets
        LOC_xmlnode = Nothing

    End Sub
    ''' <summary>
    ''' Validates with the same rules as Update and wraps any error in a creation message. Update
    ''' then validates again, so a database request has its connection tested twice.
    ''' </summary>
    Public Sub New(request As RequestDetails)
        Try
            ValidateFormat("create", request)
        Catch ex As Exception
            Throw New Exception("New request failed due to invalid format of the request : " & ex.Message, ex)
        End Try

        ' The key is assigned before Update so that the hash computed at the end of Update
        ' includes it.
        psKey = request.Key
        Update(request)

    End Sub

    ''' <summary>
    ''' Replaces every stored setting with the incoming one. Order matters: validation, the
    ''' waiting-for-approval block and the approval-exemption comparison must all see the old state,
    ''' and the hash is computed last so that it covers the final values.
    ''' </summary>
    Public Sub Update(request As RequestDetails)
        Dim ApprovalExemptUpdate As Boolean
        Dim resolvedExecutionStatus As String

        Try
            ValidateFormat("update", request)
        Catch ex As Exception
            Throw New Exception("Update request failed due to invalid format of the request : " & ex.Message, ex)
        End Try

        ' A request waiting for approval is frozen. Only SetReviewDecision can move it out of that
        ' state.
        If Not String.IsNullOrWhiteSpace(psReviewStatus) AndAlso
           String.Equals(psReviewStatus.Trim(), "WAITING FOR APPROVAL", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Request cannot be updated while reviewStatus is WAITING FOR APPROVAL.")
        End If

        ' Must run before any field is overwritten. It compares the stored state with the incoming
        ' request, and doing it after the assignments would compare the request with itself and
        ' always report no change.
        ApprovalExemptUpdate = IsApprovalExemptUpdate(request)
        resolvedExecutionStatus = ResolveRequestedExecutionStatus(request)

        psStatus = resolvedExecutionStatus.TrimEnd()
        psTitle = request.Title.TrimEnd()
        ' LastUpdate is always the UTC round-trip time of this save. It is part of the hash, so
        ' every save yields a new hash.
        psLastUpdate = System.DateTime.UtcNow.ToString("o")
        psUpdatedBy = If(request.UpdatedBy, "")
        ' Owner is set only once. Later editors change UpdatedBy, while the first owner, or the
        ' first editor when no owner is supplied, is kept.
        If String.IsNullOrWhiteSpace(psOwner) Then
            psOwner = If(request.Owner, psUpdatedBy)
        End If
        If ApprovalExemptUpdate Then
            ' An unchanged definition keeps a rejection or a MODIFIED flag.
            If Not {"REJECTED", "MODIFIED"}.Contains(If(psReviewStatus, "").Trim().ToUpperInvariant()) Then psReviewStatus = "AUTO_APPROVED"
        Else
            ' Any substantive edit goes back through review: SELF_APPROVED when the editor holds a
            ' self-approve role, otherwise WAITING FOR APPROVAL, which blocks further updates.
            psReviewStatus = ResolveReviewStatusForSave(psUpdatedBy)
        End If
        ' Same normalization as the XML constructor, with the same file-source blanking and
        ' defaults for the provider and the web-service fields.
        psDataSourceType = If(request.Data.SourceType, "database").Trim().ToLowerInvariant()
        psProvider = If(request.Data.Provider, "")
        If String.Equals(psDataSourceType, "file", StringComparison.OrdinalIgnoreCase) Then
            psProvider = ""
        End If
        If String.IsNullOrWhiteSpace(psProvider) AndAlso Not String.Equals(psDataSourceType, "file", StringComparison.OrdinalIgnoreCase) Then
            psProvider = "sqlserver"
        End If
        psConnectionId = If(request.Data.ConnectionId, "")
        ' Stored as given, with no Nothing guard, unlike the other data fields. A saved connection
        ' below can still replace it.
        psConnectionString = request.Data.ConnectionString
        psWebServiceType = If(request.Data.WebServiceType, "")
        If String.Equals(psDataSourceType, "file", StringComparison.OrdinalIgnoreCase) Then
            psWebServiceType = ""
        End If
        If String.IsNullOrWhiteSpace(psWebServiceType) AndAlso Not String.Equals(psDataSourceType, "file", StringComparison.OrdinalIgnoreCase) Then
            psWebServiceType = "rest"
        End If
        psWebServiceUrl = If(request.Data.WebServiceUrl, "")
        psWebServiceMethod = If(request.Data.WebServiceMethod, "")
        If String.Equals(psDataSourceType, "file", StringComparison.OrdinalIgnoreCase) Then
            psWebServiceMethod = ""
        End If
        If String.IsNullOrWhiteSpace(psWebServiceMethod) AndAlso Not String.Equals(psDataSourceType, "file", StringComparison.OrdinalIgnoreCase) Then
            psWebServiceMethod = "GET"
        End If
        psWebServiceSoapAction = If(request.Data.WebServiceSoapAction, "")
        psWebServiceHeaders = If(request.Data.WebServiceHeaders, "")
        psWebServiceBody = If(request.Data.WebServiceBody, "")
        psGraphResource = If(request.Data.GraphResource, "")
        psODataUrl = If(request.Data.ODataUrl, "")
        psODataHeaders = If(request.Data.ODataHeaders, "")
        psSourceFolder = If(request.Data.SourceFolder, "")
        psFilePattern = If(request.Data.FilePattern, "")
        psFileFormat = If(request.Data.FileFormat, "")
        psArchiveFolder = If(request.Data.ArchiveFolder, "")
        psArchiveTimestampPosition = If(request.Data.ArchiveTimestampPosition, "prefix")
        plMoveOnly = request.Data.MoveOnly
        plIncrementalEnabled = request.Data.IncrementalEnabled
        psIncrementalField = If(request.Data.IncrementalField, "")
        psIncrementalInitialValue = If(request.Data.IncrementalInitialValue, "")
        ' Copied without clamping. ValidateFormat has already range-checked these values for
        ' Graph, OData and file sources, while other source types keep whatever the request
        ' carries.
        pnMaxPages = request.Data.MaxPages
        pnSourceTimeoutSeconds = request.Data.SourceTimeoutSeconds
        psTransformationDefinition = If(request.Data.TransformationDefinition, "")

        ' Si ConnectionId est défini, récupérer provider et connectionString depuis Connections.xml
        If Not String.IsNullOrWhiteSpace(psConnectionId) Then
            ' A saved connection overrides the inline values. An unknown id needs no handling
            ' here, because ValidateFormat rejects it for database sources.
            Dim foundConnection As ConnectionData = AdministrationManager.GetConnection(psConnectionId)
            If foundConnection IsNot Nothing Then
                psProvider = If(foundConnection.Provider, "sqlserver")
                psConnectionString = If(foundConnection.ConnectionString, "")
            End If
        End If

        psDataFilename = request.Data.FileName
        psDataSortBy = request.Data.SortBy
        psDataRequest = request.Data.DataRequest
        If (Not String.IsNullOrWhiteSpace(psDataFilename)) Then
            ' A file name wins over inline SQL, as in the XML constructor. ReadAllText throws if
            ' the file is gone; ValidateFormat only checks that the file exists for database
            ' sources.
            Dim LOC_ResolvedPath As String = AdministrationManager.ResolveManagedFilePath(psDataFilename, "request")
            ' Lire le contenu du fichier et mettre dans psDataRequest
            psDataRequest = IO.File.ReadAllText(LOC_ResolvedPath, System.Text.Encoding.GetEncoding("UTF-8"))
        End If

        ' Charge definition of Parameters
        If Not IsNothing(request.Data.Parameters) Then
            ' Substitutes into the SQL just loaded and replaces poDataParameters. An empty list
            ' still creates a DataParameters object.
            psDataRequest = ChargeDataParameters(request.Data.Parameters)
        End If
        ' The Execution and Output string fields are trimmed with no Nothing guard, so the request
        ' must supply them.
        psDay = request.Execution.DaysOfWeek.TrimEnd()
        psSpecificDays = request.Execution.SpecificDays.TrimEnd()
        psStartHour = request.Execution.StartTime
        psEndHour = request.Execution.EndTime
        psRunEveryMin = request.Execution.Interval
        plForce = request.Execution.Force
        psLastExecution = request.Execution.LastRunTime
        psType = request.Output.Type.TrimEnd()
        psXsltFileName = request.Output.XsltFileName.TrimEnd()
        psXsltContent = If(request.Output.XsltContent, "")
        plConvertJsonToXml = request.Output.ConvertJsonToXml
        psHTML_Top = request.Output.HTML_Top
        psHTML_Bottom = request.Output.HTML_Bottom
        plAddRecordCount = request.Output.AddRecordCount
        plAddRowNum = request.Output.AddRowNumber
        psAttachmentFormat = If(request.Output.AttachmentFormat, "")
        psHtmlTemplateFile = If(request.Output.HtmlTemplateFile, "")
        psEmailTemplateFile = If(request.Output.EmailTemplateFile, "")
        psDestinationDefinition = If(request.Output.DestinationDefinition, "")
        plStoreResult = request.Output.StoreResult

        psEmailBCC = request.Output.MailBCC.TrimEnd()
        psEmailCC = request.Output.MailCC.TrimEnd()
        psEmailFROM = request.Output.MailFrom.TrimEnd()
        psEmailTO = request.Output.MailTO.TrimEnd()
        psEmail_NODATA = request.Output.MailNoDATA.TrimEnd()

        ' Update sharing info
        poSharing = New SharingInfo()
        ' Rebuilds sharing from scratch. Null entries, groups with a blank Id and users with a
        ' blank Username are dropped, and a user with no access level gets "R".
        If request.Sharing IsNot Nothing Then
            If request.Sharing.Groups IsNot Nothing Then
                For Each g In request.Sharing.Groups
                    If g IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(g.Id) Then
                        poSharing.Groups.Add(New SharedGroup() With {.Id = g.Id, .Name = If(g.Name, "")})
                    End If
                Next
            End If
            If request.Sharing.Users IsNot Nothing Then
                For Each u In request.Sharing.Users
                    If u IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(u.Username) Then
                        poSharing.Users.Add(New SharedUser() With {.Username = u.Username, .Access = If(String.IsNullOrWhiteSpace(u.Access), "R", u.Access)})
                    End If
                Next
            End If
        End If
        ' True when at least one group or user survived the filtering above.
        plIsShared = (poSharing.Groups.Count > 0) OrElse (poSharing.Users.Count > 0)

        ' Computed last, so the stored hash matches the final field values. CanBeExecuted will
        ' then find no mismatch.
        psHashKey = ComputeCurrentHash()
    End Sub


    Private Shared Function ResolveRequestsFileName() As String
        ' The directory and file name are joined by plain concatenation, so XmlConfigDirectory
        ' must already end with a path separator.
        Return GlobalUtility.XmlConfigDirectory & "DataRequests.xml"
    End Function

    ''' <summary>
    ''' Returns an empty string for a missing node, a missing attribute or any exception, so callers
    ''' never see Nothing. Values are TrimEnd-ed and keep leading spaces. Every call in this class
    ''' passes an empty attribute name and reads the element's inner text.
    ''' </summary>
    Private Function getNodeValue(ByVal toXmlRecord As XmlNode, ByVal tsName As String, ByVal tsAttribute As String) As String
        Dim LOC_XmlNode_Data As Xml.XmlNode

        Try
            ' Récupère le noeud 
            LOC_XmlNode_Data = toXmlRecord.SelectSingleNode(tsName)
            If LOC_XmlNode_Data Is Nothing Then Return String.Empty

            If tsAttribute <> String.Empty Then
                Dim LOC_XmlAttribute As Xml.XmlAttribute = LOC_XmlNode_Data.Attributes(tsAttribute)
                If LOC_XmlAttribute Is Nothing Then Return String.Empty
                Return (If(LOC_XmlAttribute.InnerText, String.Empty)).TrimEnd()
            Else
                Return (If(LOC_XmlNode_Data.InnerText, String.Empty)).TrimEnd()
            End If

        Catch ex As Exception
            Return String.Empty
        End Try

    End Function
    ''' <summary>
    ''' Substitutes the Parameters under the given Data node into the current DataRequest and
    ''' remembers them in poDataParameters. When there is no Parameters element, it returns the SQL
    ''' unchanged and leaves poDataParameters as it was.
    ''' </summary>
    Private Function ChargeDataParameters(ByRef toXmlData As Xml.XmlNode) As String
        Dim LOC_DataRequest As String = DataRequest
        If Not IsNothing(toXmlData.SelectSingleNode("Parameters")) Then
            poDataParameters = New DataParameters(toXmlData)
            LOC_DataRequest = poDataParameters.ChargeDataParameters(LOC_DataRequest)
        End If
        Return LOC_DataRequest
    End Function

    ''' <summary>
    ''' List-based twin of the XML overload, used by Update. A Nothing list returns the current SQL
    ''' unchanged.
    ''' </summary>
    Private Function ChargeDataParameters(ByVal toParameters As List(Of RequestParameter)) As String
        Dim LOC_DataRequest As String = DataRequest
        If Not IsNothing(toParameters) Then
            poDataParameters = New DataParameters(toParameters)
            LOC_DataRequest = poDataParameters.ChargeDataParameters(LOC_DataRequest)
        End If
        Return LOC_DataRequest
    End Function

    ''' <summary>
    ''' Simple Mail flow for a database source: run the SQL, transform, and render HTML, or deliver
    ''' a no-data notice. Returns False without touching the database when the request is not
    ''' active; any failure is logged and rethrown with the flattened message chain.
    ''' </summary>
    Private Function executeNormalRequest(ByRef toCommand As Common.DbCommand) As Boolean
        Try
            ' Case-insensitive, so the "Active" value that ValidateFormat enforces passes here.
            If Not String.Equals(Status, "ACTIVE", StringComparison.OrdinalIgnoreCase) Then Return False
            Logger.Log.Info(Me.GetType().Name & ":executeNormalRequest: Request # " & RequestKey & " " & psTitle & " - Start")

            Dim LOC_ExecutionStartTime As DateTime = Date.Now
            Dim LOC_Title As String = Me.Title
            ' Naming the DataSet "RESULT" makes GetXml produce a RESULT root element, which is the
            ' document the XSLT stylesheets receive.
            Dim LOC_Data As New DataSet("RESULT")
            Dim LOC_RecordCount As Integer
            Dim LOC_Intro As String

            ' init
            toCommand.Parameters.Clear()
            ' The command is created fresh for each run in ExecuteDatabaseSourceHandler; clearing
            ' its parameters keeps the SQL text, which already carries substituted values, as the
            ' only input.
            toCommand.CommandText = DataRequest   ' Charge request
            Using DataAdapter = DbProviderHelper.CreateDataAdapter(Provider, toCommand)
                DataAdapter.Fill(LOC_Data)
            End Using

            ' Transformations, row numbering and sorting are applied before counting, so the count
            ' reflects the transformed rows.
            LOC_Data = ApplyTransformations(LOC_Data)

            ' Counts only the first table. A batch whose first result set is empty is treated as
            ' "no data" even if later tables have rows.
            LOC_RecordCount = If(LOC_Data.Tables.Count = 0, 0, LOC_Data.Tables(0).Rows.Count)

            LOC_Intro = If(HTML_Top, String.Empty)

            If LOC_RecordCount > 0 Then
                If Not String.IsNullOrWhiteSpace(Me.XsltFileName) OrElse Not String.IsNullOrWhiteSpace(Me.XsltContent) Then
                    ' Parse Xml Source with Xslt : result insert in intro
                    LOC_Intro = parseXmlResultByXslt(LOC_Data.GetXml, LOC_Intro, "Empty")
                Else
                    LOC_Intro &= RequestManager.Controller.Output.SafeTemplateRenderer.RenderData(LOC_Data, HtmlTemplateFile)
                End If

                'Add a recordCount
                If Me.AddRecordCount Then
                    ' The localized count label is inserted after the data and before HTML_Bottom.
                    LOC_Intro &= NotificationLocalization.RecordCountLabel(LOC_RecordCount)
                End If

                LOC_Intro &= (If(HTML_Bottom, String.Empty))

                ' The assembled fragment is wrapped in the optional email template together with
                ' the title, the count and the run start time.
                LOC_Intro = RequestManager.Controller.Output.SafeTemplateRenderer.RenderEmail(
                    EmailTemplateFile,
                    LOC_Intro,
                    LOC_Title,
                    LOC_RecordCount,
                    LOC_ExecutionStartTime)
                ' Delivery goes through the modular destinations to the normal recipients, and the
                ' result is archived only if delivery reports success.
                DeliverResult(LOC_Data, LOC_Title, LOC_Intro, EmailTO, EmailCC, EmailBCC)
            ElseIf Not String.IsNullOrWhiteSpace(DestinationDefinition) Then
                ' With modular destinations, the no-data notice also goes through DeliverResult,
                ' addressed to the no-data recipient with no CC or BCC.
                Dim NoDataBody = RequestManager.Controller.Output.SafeTemplateRenderer.RenderEmail(
                    EmailTemplateFile,
                    NotificationLocalization.NoDataMessage(),
                    LOC_Title,
                    0,
                    LOC_ExecutionStartTime)
                DeliverResult(LOC_Data, LOC_Title, NoDataBody, Email_NODATA, String.Empty, String.Empty)
            ElseIf Not String.IsNullOrWhiteSpace(Email_NODATA) Then
                Dim NoDataBody = RequestManager.Controller.Output.SafeTemplateRenderer.RenderEmail(
                    EmailTemplateFile,
                    NotificationLocalization.NoDataMessage(),
                    LOC_Title,
                    0,
                    LOC_ExecutionStartTime)
                ' Without destinations, the notice is sent directly as application mail. The empty
                ' result set is still archived when retention is enabled.
                GlobalUtility.SendApplicationEmail(EmailFROM, Email_NODATA, String.Empty, String.Empty, LOC_Title, NoDataBody)
                ArchiveResult(LOC_Data, LOC_Title)
            Else
                ' No rows and nobody to notify: nothing is sent, but archiving still happens when
                ' StoreResult is on.
                ArchiveResult(LOC_Data, LOC_Title)
            End If

            Logger.Log.Info(Me.GetType().Name & ":executeNormalRequest: Request # " & RequestKey & " - Record Count := " & LOC_RecordCount)
            LOC_Data.Dispose()

            executeNormalRequest = True

        Catch ex As Exception
            ' The log line includes the full SQL text. The rethrown message chains every distinct
            ' inner message through BuildExecutionErrorMessage.
            Logger.Log.Error("Error during execution of the request # " & RequestKey & " " & psTitle & " := " & psDataRequest)
            Logger.Log.Error("-- " & ex.Message)
            Throw New Exception(BuildExecutionErrorMessage("Error during execution of the request #" & RequestKey & " " & psTitle, ex), ex)
        End Try
    End Function

    Private Function ApplyTransformations(data As DataSet) As DataSet
        ' Single entry point for post-query shaping. The transformation definition, the row-number
        ' flag and the sort column list all come from the stored request.
        Return RequestManager.Controller.Transformations.DataTransformationEngine.Apply(
            data,
            TransformationDefinition,
            AddRowNum,
            DataSortBy)
    End Function

    ''' <summary>
    ''' Applies the request's stylesheet, inline XsltContent first and the managed file otherwise,
    ''' with tsMsgTop passed as the MSG_REQUETE parameter. The two optional arguments use the
    ''' literal "Empty" as a sentinel meaning "not supplied".
    ''' </summary>
    Private Function parseXmlResultByXslt(ByVal tsXmlSource As String, _
                                          ByVal tsMsgTop As String, _
                                          Optional ByRef tsSetDistributionList As String = "Empty", _
                                          Optional tsGetDistributionList As String = "Empty") As String
        ' Any caller value other than "Empty", even ";", switches on collection of EMAIL_DIST
        ' values into the ByRef argument.
        Dim setDistributionList = tsSetDistributionList <> "Empty"
        Dim LOC_RecordDistributionList As String = ";"
        Dim LOC_result As String = tsXmlSource

        If String.IsNullOrWhiteSpace(tsXmlSource) Then
            Throw New ArgumentNullException("tsXmlResult", "Parameter 'XmlSource' cannot be empty.")
        End If

        ' Charge the Xslt file
        Dim LOC_ResolvedXsltFile As String = AdministrationManager.ResolveManagedFilePath(XsltFileName, "xslt")
        ' Inline content takes precedence. The file must exist only when no inline stylesheet is
        ' present.
        Dim LOC_HasXsltContent As Boolean = Not String.IsNullOrWhiteSpace(XsltContent)
        If Not LOC_HasXsltContent Then
            LOC_ResolvedXsltFile = AdministrationManager.ResolveManagedFilePath(XsltFileName, "xslt")
            If Not IO.File.Exists(LOC_ResolvedXsltFile) Then
                Throw New IO.FileNotFoundException("XSLT file doesn't exist.", XsltFileName)
            End If
        End If
        If Logger.Log.IsDebugEnabled Then
            If LOC_HasXsltContent Then
                Logger.Log.Debug(Me.GetType().Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": Request # " & RequestKey & " - Using inline XsltContent")
            Else
                Logger.Log.Debug(Me.GetType().Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": Request # " & RequestKey & " - Using XSLT file [" & XsltFileName & "]")
            End If
        End If
        Try
            ' Removes header of XML file
            If LOC_result.LastIndexOf("?>") > 0 Then
                ' Everything up to the last "?>" is cut off, so "<?xml version='1.0'?><RESULT>…"
                ' becomes "<RESULT>…". A declaration at position 0 followed by nothing else would
                ' not match, because the test requires an index above 0.
                LOC_result = LOC_result.Remove(0, LOC_result.LastIndexOf("?>") + 2)
            End If

            ' Load the XML source
            Dim LOC_SourceDocument As XmlDocument
            Dim LOC_xnList As XmlNodeList
            Dim LOC_xn As XmlNode

            ' The same reader settings are used for the data and the stylesheet: DTDs are
            ' prohibited, external resolution is off, and the document size is capped by a setting
            ' whose default and upper bound are both 10485760 characters.
            Dim LOC_XmlReaderSettings As New Xml.XmlReaderSettings()
            LOC_XmlReaderSettings.DtdProcessing = Xml.DtdProcessing.Prohibit
            LOC_XmlReaderSettings.XmlResolver = Nothing
            LOC_XmlReaderSettings.MaxCharactersInDocument = OperationalSettings.GetLong("DataRequests", "MaximumXmlDocumentCharacters", 10485760L, 1024L, 10485760L)

            LOC_SourceDocument = New XmlDocument()
            LOC_SourceDocument.XmlResolver = Nothing
            Using dataReader = Xml.XmlReader.Create(New IO.StringReader(LOC_result), LOC_XmlReaderSettings)
                LOC_SourceDocument.Load(dataReader)
            End Using

            ' Collects distinct, non-blank EMAIL_DIST values into the form ";a;b;", so the
            ' Contains check on ";value;" matches whole entries only. Rows with a@x, b@y and a@x
            ' again give ";a@x;b@y;".
            If setDistributionList = True Then

                ' Get List of distribution from Data
                LOC_xnList = LOC_SourceDocument.SelectNodes("RESULT/row/EMAIL_DIST")
                For Each LOC_xn In LOC_xnList
                    If Not String.IsNullOrWhiteSpace(LOC_xn.InnerText.Trim) _
                            AndAlso Not LOC_RecordDistributionList.Contains(";" & LOC_xn.InnerText.Trim & ";") Then
                        LOC_RecordDistributionList &= LOC_xn.InnerText.Trim & ";"
                    End If
                Next

                ' Written back before the local copy is trimmed, so the caller receives the
                ' semicolon-wrapped form and strips the outer semicolons itself.
                tsSetDistributionList = LOC_RecordDistributionList

                'Remove the ugly double semi-colon in the returned string
                If LOC_RecordDistributionList = ";" Then
                    LOC_RecordDistributionList = String.Empty
                Else
                    LOC_RecordDistributionList = LOC_RecordDistributionList.Substring(1, Len(LOC_RecordDistributionList) - 2)
                End If

            ElseIf Not tsGetDistributionList = "Empty" Then

                LOC_RecordDistributionList = tsGetDistributionList

            Else
                LOC_RecordDistributionList = String.Empty
            End If

            ' Tranform Xml Source with Xslt stylesheet
            Dim LOC_Transform As System.Xml.Xsl.XslCompiledTransform
            LOC_Transform = New Xml.Xsl.XslCompiledTransform()
            Dim LOC_QueryArgs As System.Xml.Xsl.XsltArgumentList
            Dim LOC_XslRS As System.IO.StringWriter
            ' XsltSettings(False, False) disables the document() function and embedded script in
            ' stylesheets.
            Dim LOC_XslSet As New Xml.Xsl.XsltSettings(False, False)
            If LOC_HasXsltContent Then
                Using xslReader = Xml.XmlReader.Create(New IO.StringReader(XsltContent), LOC_XmlReaderSettings)
                    LOC_Transform.Load(xslReader, LOC_XslSet, Nothing)
                End Using
            Else
                Using xslReader = Xml.XmlReader.Create(LOC_ResolvedXsltFile, LOC_XmlReaderSettings)
                    LOC_Transform.Load(xslReader, LOC_XslSet, Nothing)
                End Using
            End If
            LOC_XslRS = New System.IO.StringWriter()
            LOC_QueryArgs = New Xml.Xsl.XsltArgumentList()
            ' Add global parameters
            LOC_QueryArgs.AddParam("MSG_REQUETE", String.Empty, tsMsgTop)

            ' The transform writes into a StringWriter. Its text becomes the method's result and
            ' replaces the input XML.
            LOC_Transform.Transform(LOC_SourceDocument, LOC_QueryArgs, LOC_XslRS)
            LOC_XslRS.Flush()
            LOC_result = LOC_XslRS.ToString()
            LOC_XslRS.Dispose()
            LOC_Transform = Nothing
        Catch ex As Exception
            ' Every failure from parsing, loading or transforming surfaces as one
            ' ApplicationException prefixed with a parsing message.
            Throw New ApplicationException("Error during the parsing of the XML file : " & ex.Message, ex)
        End Try

        Return LOC_result

    End Function

    ''' <summary>
    ''' Sends one mail for the whole result, with every distinct EMAIL_DIST address collected from
    ''' the rows. The rows need an EMAIL_DIST column in both branches. Returns False silently when
    ''' the request is not active.
    ''' </summary>
    Private Function executeDistributionListRequest(ByRef toCommand As Common.DbCommand) As Boolean
        Dim LOC_result As Boolean = False

        Try
            Dim sourceStatus As String = If(Status, "").ToUpperInvariant()

            Dim LOC_DistributionList As String = ";"
            Dim LOC_RecordCount As Integer = 0
            Dim LOC_Data As New DataSet
            Dim LOC_Intro As String = String.Empty
            Dim LOC_HTML As String = String.Empty
            Dim LOC_Title = Me.Title

            If sourceStatus = "ACTIVE" Then
                Logger.Log.Info(Me.GetType().Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": Request # " & RequestKey & " " & psTitle & " - Start")

                ' Add an intro if any
                LOC_Intro = If(HTML_Top, String.Empty)

                ' On cree une data table pour stocker les donnees
                If String.IsNullOrWhiteSpace(Me.XsltFileName) AndAlso String.IsNullOrWhiteSpace(Me.XsltContent) Then
                    ' Without XSLT, rows are rendered through the HTML template and the recipient
                    ' list is built row by row.
                    With toCommand
                        .CommandType = CommandType.Text
                        .Parameters.Clear()
                        .UpdatedRowSource = UpdateRowSource.None
                        .CommandText = DataRequest
                        Using DataAdapter = DbProviderHelper.CreateDataAdapter(Provider, toCommand)
                            DataAdapter.Fill(LOC_Data)
                        End Using
                    End With

                    LOC_Data = ApplyTransformations(LOC_Data)

                    ' Boucle Parcours des enregistrements retournés
                    For Each LOC_DataRow As DataRow In LOC_Data.Tables(0).Rows
                        LOC_RecordCount = LOC_RecordCount + 1

                        ' Make a list of distribution from Data 
                        Dim emailDist As String = LOC_DataRow("EMAIL_DIST").ToString.TrimEnd
                        If Not String.IsNullOrWhiteSpace(emailDist) _
                                    AndAlso Not LOC_DistributionList.Contains(";" & emailDist & ";") Then
                            LOC_DistributionList &= emailDist & ";"
                        End If
                    Next

                    ' The table is rendered with "EMAIL_DIST" passed as an extra argument to the
                    ' template renderer.
                    LOC_HTML = RequestManager.Controller.Output.SafeTemplateRenderer.RenderData(LOC_Data.Tables(0), HtmlTemplateFile, "EMAIL_DIST")

                    LOC_Data.Dispose()
                Else
                    With toCommand
                        .Parameters.Clear()
                        .CommandText = DataRequest
                        ' Fill the data set with the XML looped result
                        Dim RESULT As New DataSet("RESULT")
                        Using DataAdapter = DbProviderHelper.CreateDataAdapter(Provider, toCommand)
                            DataAdapter.Fill(RESULT)
                        End Using
                        RESULT = ApplyTransformations(RESULT)

                        If RESULT.Tables.Count > 0 Then
                            ' Renaming the table to "row" makes GetXml produce RESULT/row
                            ' elements. That is the path parseXmlResultByXslt uses to collect
                            ' EMAIL_DIST into LOC_DistributionList.
                            RESULT.Tables(0).TableName = "row"
                        End If

                        If RESULT.Tables.Count > 0 AndAlso RESULT.Tables(0).Rows.Count > 0 Then
                            ' RECUPERATION DU XML COMPLET
                            Dim XmlData = RESULT.GetXml

                            ' Counts the rows here, because the XSLT branch builds no per-row
                            ' loop. The call below receives LOC_DistributionList ByRef and fills
                            ' it from the XML.
                            LOC_RecordCount = RESULT.Tables(0).Rows.Count
                            ' Parse Xml Source with Xslt : result insert in LOC_HTML
                            LOC_HTML = parseXmlResultByXslt(XmlData, LOC_Intro, LOC_DistributionList)
                        End If
                    End With
                End If


                ' Send mail if there is any record
                If LOC_RecordCount > 0 Then

                    'Remove the ugly double semi-colon in the returned string
                    If LOC_DistributionList = ";" Then
                        ' Strips the outer semicolons. ";a@x;b@y;" becomes "a@x;b@y" through
                        ' Substring(1, length - 2), and a bare ";" becomes empty.
                        LOC_DistributionList = String.Empty
                    Else
                        LOC_DistributionList = LOC_DistributionList.Substring(1, Len(LOC_DistributionList) - 2)
                    End If
                    Dim LOC_Content_HTML As String

                    ' The intro is prepended again even when the XSLT already received it as
                    ' MSG_REQUETE. The body is then wrapped in the email template with the current
                    ' time.
                    LOC_Content_HTML = LOC_Intro & LOC_HTML & HTML_Bottom
                    ' The collected list goes in the argument position where other calls pass
                    ' EmailBCC, while TO is left empty, so recipients do not see each other. This
                    ' flow skips modular delivery and result archiving.
                    LOC_Content_HTML = RequestManager.Controller.Output.SafeTemplateRenderer.RenderEmail(EmailTemplateFile, LOC_Content_HTML, LOC_Title, LOC_RecordCount, Date.Now)
                    'Send mail to the distribution list
                    GlobalUtility.SendApplicationEmail(psEmailFROM, String.Empty, EmailCC, LOC_DistributionList, LOC_Title, LOC_Content_HTML)
                ElseIf Not String.IsNullOrWhiteSpace(Email_NODATA) Then
                    ' The no-data notice here is the plain localized message, not wrapped in the
                    ' email template.
                    GlobalUtility.SendApplicationEmail(psEmailFROM, Email_NODATA, String.Empty, String.Empty, LOC_Title, NotificationLocalization.NoDataMessage())
                End If

                Logger.Log.Info(Me.GetType().Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": Request # " & RequestKey & " " & psTitle & " - Record Count := " & LOC_RecordCount)

                LOC_result = True
            End If

        Catch ex As Exception
            LOC_result = False
            Logger.Log.Error("Error during execution of the request # " & RequestKey & " " & psTitle & " := " & psDataRequest)
            Logger.Log.Error("-- " & ex.Message.ToString)
            Throw New Exception(BuildExecutionErrorMessage("Error during execution of the request #" & RequestKey & " " & psTitle, ex), ex)
        End Try

        Return LOC_result

    End Function

    ''' <summary>
    ''' Gere l envoi individuel des resultats d une requete
    ''' </summary>
    Private Function executeIndividualListRequest(ByRef toCommand As Common.DbCommand) As Boolean
        ' Sends each EMAIL_DIST recipient a mail with only their own rows. The path without XSLT
        ' groups rows in memory. The XSLT path streams rows and sends whenever the recipient
        ' changes, so it expects the query to return rows ordered by EMAIL_DIST; otherwise one
        ' recipient can receive several mails.
        Dim LOC_result As Boolean = False

        Try
            Dim sourceStatus As String = If(Status, "").ToUpperInvariant()

            Dim LOC_IsRecipientChanged As Boolean = True
            Dim LOC_CurrentRecipient As String = String.Empty
            Dim LOC_RecordCount As Integer = 0
            Dim LOC_Data As New DataSet
            Dim LOC_HTML As String = String.Empty
            Dim LOC_Intro = String.Empty
            Dim LOC_Title = Me.Title
            Dim LOC_ListXmlData As String = String.Empty
            Dim LOC_RowXmlData As String = String.Empty

            If sourceStatus = "ACTIVE" Then
                Logger.Log.Info(Me.GetType().Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": Requête # " & RequestKey & " " & psTitle & " - Start")

                ' Add an intro if any
                LOC_Intro = If(HTML_Top, String.Empty)

                With toCommand
                    .CommandType = CommandType.Text
                    .Parameters.Clear()
                    .UpdatedRowSource = UpdateRowSource.None
                    .CommandText = DataRequest
                    Using DataAdapter = DbProviderHelper.CreateDataAdapter(Provider, toCommand)
                        DataAdapter.Fill(LOC_Data)
                    End Using
                End With

                LOC_Data = ApplyTransformations(LOC_Data)

                ' Grouping is case-insensitive on the trimmed address, and the group key is the
                ' first spelling seen. Rows a@x, A@X, b@y and a blank value produce two mails: a@x
                ' with two rows and b@y with one.
                If String.IsNullOrWhiteSpace(Me.XsltFileName) AndAlso String.IsNullOrWhiteSpace(Me.XsltContent) Then
                    Dim resultTable As DataTable = LOC_Data.Tables(0)
                    Dim groupedRows = resultTable.AsEnumerable().GroupBy(
                    Function(row) If(row.IsNull("EMAIL_DIST"), String.Empty, row("EMAIL_DIST").ToString().Trim()),
                    StringComparer.OrdinalIgnoreCase)

                    For Each rowGroup In groupedRows
                        Dim recipient = rowGroup.Key
                        ' Rows without a recipient are dropped from every mail, but they are still
                        ' included in the logged record count.
                        If String.IsNullOrWhiteSpace(recipient) Then
                            Continue For
                        End If

                        ' Clone copies only the schema. EMAIL_DIST is removed so that the address
                        ' column does not appear in the recipient's table, and the copy loop reads
                        ' only the remaining columns.
                        Dim recipientData As DataTable = resultTable.Clone()
                        If recipientData.Columns.Contains("EMAIL_DIST") Then
                            recipientData.Columns.Remove("EMAIL_DIST")
                        End If

                        For Each originalRow As DataRow In rowGroup
                            Dim newRow As DataRow = recipientData.NewRow()
                            For Each column As DataColumn In recipientData.Columns
                                newRow(column.ColumnName) = originalRow(column.ColumnName)
                            Next
                            recipientData.Rows.Add(newRow)
                        Next

                        ' Each recipient gets the intro, their table, an optional count of their
                        ' own rows, HTML_Bottom, and the email template wrapper.
                        Dim htmlBody As String = String.Concat(LOC_Intro, RequestManager.Controller.Output.SafeTemplateRenderer.RenderData(recipientData, HtmlTemplateFile))

                        'Add a recordCount
                        If Me.AddRecordCount Then
                            htmlBody &= NotificationLocalization.RecordCountLabel(recipientData.Rows.Count)
                        End If

                        htmlBody = String.Concat(htmlBody, If(HTML_Bottom, String.Empty))
                        htmlBody = RequestManager.Controller.Output.SafeTemplateRenderer.RenderEmail(
                            EmailTemplateFile,
                            htmlBody,
                            LOC_Title,
                            recipientData.Rows.Count,
                            DateTime.Now)
                        GlobalUtility.SendApplicationEmail(EmailFROM, recipient, EmailCC, EmailBCC, LOC_Title, htmlBody)
                    Next

                    ' The total row count of the result, including rows with no recipient.
                    LOC_RecordCount = resultTable.Rows.Count
                    LOC_Data.Dispose()

                    Logger.Log.Info(Me.GetType().Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": Requête # " & RequestKey & " " & psTitle & " - Record Count := " & LOC_RecordCount)
                    LOC_result = True
                    ' Returns early so that the streaming loop below runs only when a stylesheet
                    ' is configured.
                    Return LOC_result
                End If

                ' Streaming loop for the XSLT path. LOC_IsRecipientChanged starts True, so the
                ' first row opens a list. Each later row with a different trimmed EMAIL_DIST first
                ' flushes the previous recipient's XML through the stylesheet and mails it.
                For Each LOC_DataRow As DataRow In LOC_Data.Tables(0).Rows
                    LOC_RecordCount += 1

                    ' Send mail to the current recipient when the recipient changes
                    If Not LOC_IsRecipientChanged _
                            AndAlso LOC_CurrentRecipient <> LOC_DataRow("EMAIL_DIST").ToString.Trim Then

                        ' PROCESS XSLT
                        If Not String.IsNullOrWhiteSpace(LOC_CurrentRecipient) Then

                            ' Closes the XML document and table of the recipient being flushed. A
                            ' blank previous recipient is skipped silently, and its rows are never
                            ' mailed.
                            LOC_ListXmlData &= "</RESULT>"
                            LOC_HTML &= "</TABLE><BR/>"

                            If Not String.IsNullOrWhiteSpace(Me.XsltFileName) OrElse Not String.IsNullOrWhiteSpace(Me.XsltContent) Then
                                ' Parse Xml Source with Xslt : result insert in LOC_HTML
                                LOC_HTML = parseXmlResultByXslt(LOC_ListXmlData, LOC_Intro, "Empty", LOC_CurrentRecipient)
                            End If

                            'Send mail to the distribution list
                            GlobalUtility.SendApplicationEmail(psEmailFROM, LOC_CurrentRecipient, EmailCC, EmailBCC, LOC_Title, LOC_Intro & LOC_HTML & HTML_Bottom)
                        End If

                        'Start of a new list
                        LOC_IsRecipientChanged = True
                    End If

                    ' Starts a new per-recipient buffer: a fresh RESULT document and an HTML
                    ' header row without the EMAIL_DIST column.
                    If LOC_IsRecipientChanged Then
                        LOC_ListXmlData = "<RESULT>"
                        LOC_CurrentRecipient = LOC_DataRow("EMAIL_DIST").ToString.TrimEnd

                        LOC_IsRecipientChanged = False

                        ' This hand-built table is replaced by the stylesheet output before
                        ' sending, so only the XML buffer affects the mail.
                        LOC_HTML = "<TABLE style=""width:95%; font-size: smaller"" border=""1""><TR>"
                        ' Make header data of HTML
                        For LOC_Incr As Int32 = 0 To LOC_Data.Tables(0).Columns.Count - 1
                            If LOC_Data.Tables(0).Columns(LOC_Incr).ColumnName.TrimEnd.ToUpper <> "EMAIL_DIST" Then
                                LOC_HTML &= "<TH>" & LOC_Data.Tables(0).Columns(LOC_Incr).ColumnName.TrimEnd & "</TH>"
                            End If
                        Next
                        LOC_HTML &= "</TR>"
                    End If

                    ' Make data of HTML
                    LOC_RowXmlData = "<TR>"
                    LOC_ListXmlData &= "<row>"
                    For LOC_Incr As Int32 = 0 To LOC_Data.Tables(0).Columns.Count - 1
                        If LOC_Data.Tables(0).Columns(LOC_Incr).ColumnName.TrimEnd.ToUpper <> "EMAIL_DIST" Then
                            LOC_RowXmlData &= "<TD>" & LOC_DataRow(LOC_Incr).ToString & "</TD>"

                            ' Values are XML-escaped so that characters such as "<" and "&" in
                            ' data cannot break the per-recipient document. Column names are used
                            ' as element names as they are.
                            LOC_ListXmlData &= "<" & LOC_Data.Tables(0).Columns(LOC_Incr).ColumnName.TrimEnd & ">" _
                                                    & Security.SecurityElement.Escape(LOC_DataRow(LOC_Incr).ToString) _
                                                    & "</" & LOC_Data.Tables(0).Columns(LOC_Incr).ColumnName.TrimEnd & ">"
                        End If
                    Next
                    LOC_ListXmlData &= "</row>"

                    LOC_HTML &= "<TR>" & LOC_RowXmlData & "</TR>"
                Next

                ' The last recipient never meets a "recipient changed" row, so their buffer is
                ' closed and sent after the loop.
                LOC_ListXmlData &= "</RESULT>"
                LOC_HTML &= "</TABLE><BR/>"

                ' The body is Intro & stylesheet output & HTML_Bottom, without the email template
                ' wrapper used by the path without XSLT.
                If LOC_RecordCount > 0 AndAlso Not String.IsNullOrWhiteSpace(LOC_CurrentRecipient) Then

                    If Not String.IsNullOrWhiteSpace(Me.XsltFileName) OrElse Not String.IsNullOrWhiteSpace(Me.XsltContent) Then
                        ' Parse Xml Source with Xslt : result insert in LOC_HTML
                        LOC_HTML = parseXmlResultByXslt(LOC_ListXmlData, LOC_Intro, "Empty", LOC_CurrentRecipient)
                    End If

                    'Send mail to the distribution list
                    GlobalUtility.SendApplicationEmail(psEmailFROM, LOC_CurrentRecipient, EmailCC, EmailBCC, LOC_Title, LOC_Intro & LOC_HTML & HTML_Bottom)
                End If

                LOC_Data.Dispose()

                Logger.Log.Info(Me.GetType().Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": Request # " & RequestKey & " " & psTitle & " - Record Count := " & LOC_RecordCount)

                LOC_result = True
            End If

        Catch ex As Exception
            LOC_result = False
            Logger.Log.Error("Error during execution of the request # " & RequestKey & " " & psTitle & " := " & psDataRequest)
            Logger.Log.Error("-- " & ex.Message.ToString)
            Throw New Exception(BuildExecutionErrorMessage("Error during execution of the request #" & RequestKey & " " & psTitle, ex), ex)
        End Try

        Return LOC_result
    End Function

    ''' <summary>
    ''' Simple Mail flow for a web service source. It calls the endpoint once, throws on a
    ''' non-success status, then either hands a JSON body to the tabular flow when transformations
    ''' are defined, or builds an HTML report with the status, XSLT output or escaped body and
    ''' delivers it.
    ''' </summary>
    Private Function executeWebServiceNormalRequest() As Boolean
        Dim LOC_Result As Boolean = False

        Try
            If Not (If(Status, "")).ToUpperInvariant = "ACTIVE" Then
                Return LOC_Result
            End If

            Dim LOC_Title As String = Me.Title
            Dim LOC_Content As String = String.Empty

            Logger.Log.Info(Me.GetType().Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": Request # " & RequestKey & " " & psTitle & " - Start")

            If Not String.IsNullOrEmpty(HTML_Top) Then LOC_Content &= HTML_Top

            ' The web service call uses the database CommandTimeout setting as its HTTP timeout.
            Dim webServiceResponse = ExecuteWebServiceCall(WebServiceType, WebServiceUrl, WebServiceMethod, WebServiceSoapAction, WebServiceHeaders, WebServiceBody, CommandTimeout)
            If Not webServiceResponse.IsSuccessStatusCode Then
                Throw New Exception("Web service request failed with status " & webServiceResponse.StatusCode & " " & webServiceResponse.ReasonPhrase & ".")
            End If

            ' With a transformation definition, the JSON body is turned into a DataSet and
            ' processed like database rows, including record counts and the no-data notice. The
            ' HTML report below is skipped.
            If Not String.IsNullOrWhiteSpace(TransformationDefinition) AndAlso Not String.IsNullOrWhiteSpace(webServiceResponse.Body) Then
                Dim transformedData = RequestManager.Controller.Transformations.DataTransformationEngine.JsonToDataSet(webServiceResponse.Body, TransformationDefinition)
                Return ExecuteTabularSourceHandler(transformedData)
            End If

            ' The reason phrase is escaped, because it comes from the remote server and is placed
            ' into HTML.
            LOC_Content &= "<P><B>HTTP Status:</B> " & webServiceResponse.StatusCode & " " & Security.SecurityElement.Escape(webServiceResponse.ReasonPhrase) & "</P>"

            Dim LOC_RawBody As String = webServiceResponse.Body
            Dim LOC_SourceXml As String = String.Empty
            Dim xsltWasApplied As Boolean = False
            Dim xsltConfigured As Boolean = (Not String.IsNullOrWhiteSpace(XsltFileName) OrElse Not String.IsNullOrWhiteSpace(XsltContent))

            If Logger.Log.IsDebugEnabled Then
                Logger.Log.Debug(Me.GetType().Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": Request # " & RequestKey & " - Applying XSLT configured=" & xsltConfigured.ToString() & " XsltFileName=[" & XsltFileName & "] InlineXsltLength=" & (If(XsltContent, String.Empty)).Length.ToString())
            End If

            ' Convert JSON response to XML if requested
            If ConvertJsonToXml AndAlso Not String.IsNullOrWhiteSpace(webServiceResponse.Body) Then
                Try
                    ' A conversion failure is only logged. The report then falls back to the raw
                    ' body, and XSLT runs against the raw body.
                    LOC_SourceXml = ConvertJsonBodyToXml(webServiceResponse.Body)

                    If Logger.Log.IsDebugEnabled AndAlso Not String.IsNullOrWhiteSpace(LOC_SourceXml) Then
                        Logger.Log.Debug(Me.GetType().Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": Request # " & RequestKey & " - JSON response converted to XML before XSLT")
                    End If

                    ' When no stylesheet is configured, the converted XML is what the report shows
                    ' in place of the raw JSON.
                    If Not String.IsNullOrWhiteSpace(LOC_SourceXml) AndAlso Not xsltConfigured Then
                        LOC_RawBody = LOC_SourceXml
                    End If
                Catch ex As Exception
                    Logger.Log.Warn(Me.GetType().Name & ": JSON to XML conversion failed for request #" & RequestKey, ex)
                End Try
            End If

            ' The stylesheet input is the converted XML when it exists, otherwise the raw response
            ' body. A non-XML body then fails inside parseXmlResultByXslt and aborts the run.
            If xsltConfigured Then
                Dim LOC_XmlSource As String = String.Empty
                If Not String.IsNullOrWhiteSpace(LOC_SourceXml) Then
                    LOC_XmlSource = LOC_SourceXml
                Else
                    LOC_XmlSource = If(webServiceResponse.Body, String.Empty)
                End If

                If Not String.IsNullOrWhiteSpace(LOC_XmlSource) Then
                    If Logger.Log.IsDebugEnabled Then
                        Logger.Log.Debug(Me.GetType().Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": Request # " & RequestKey & " - Applying XSLT to web service response")
                    End If

                    ' The status paragraph and HTML_Top built so far become MSG_REQUETE, and the
                    ' XSLT output replaces them.
                    LOC_Content = parseXmlResultByXslt(LOC_XmlSource, LOC_Content)
                    xsltWasApplied = True
                    If Logger.Log.IsDebugEnabled Then
                        Logger.Log.Debug(Me.GetType().Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": Request # " & RequestKey & " - XSLT applied successfully")
                    End If
                ElseIf Logger.Log.IsDebugEnabled Then
                    Logger.Log.Debug(Me.GetType().Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": Request # " & RequestKey & " - Applying XSLT skipped because XML source is empty")
                End If
            ElseIf Logger.Log.IsDebugEnabled Then
                Logger.Log.Debug(Me.GetType().Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": Request # " & RequestKey & " - Applying XSLT skipped because no XSLT is configured")
            End If

            ' The raw body is shown only when no stylesheet ran. It is escaped and placed in a
            ' wrapping PRE block.
            If Not xsltWasApplied AndAlso Not String.IsNullOrWhiteSpace(LOC_RawBody) Then
                LOC_Content &= "<P><B>Response Body:</B></P>" & "<PRE style=""white-space: pre-wrap; word-break: break-word;"">" & Security.SecurityElement.Escape(LOC_RawBody) & "</PRE><BR/>"
            End If

            If Not String.IsNullOrEmpty(HTML_Bottom) Then LOC_Content &= HTML_Bottom

            ' A one-row "Response" table holds the status, reason and body, so that modular
            ' destinations and the result center receive data as well as HTML.
            Dim LOC_Dataset As New DataSet("RESULT")
            Dim LOC_Table = LOC_Dataset.Tables.Add("Response")
            LOC_Table.Columns.Add("StatusCode", GetType(Integer))
            LOC_Table.Columns.Add("ReasonPhrase", GetType(String))
            LOC_Table.Columns.Add("Body", GetType(String))
            LOC_Table.Rows.Add(webServiceResponse.StatusCode, webServiceResponse.ReasonPhrase, If(webServiceResponse.Body, String.Empty))
            DeliverResult(LOC_Dataset, LOC_Title, LOC_Content, EmailTO, EmailCC, EmailBCC)

            Logger.Log.Info(Me.GetType().Name & ":" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": Request # " & RequestKey & " " & psTitle & " - Web service call succeeded")
            LOC_Result = True

        Catch ex As Exception
            LOC_Result = False
            Logger.Log.Error("Error during web service execution of the request # " & RequestKey & " " & psTitle & " := " & psWebServiceUrl)
            Logger.Log.Error("-- " & ex.Message.ToString())
            ' The message carries only the request prefix; the underlying detail is kept in the
            ' inner exception.
            Throw New Exception("Error during web service execution of the request #" & RequestKey & " " & psTitle, ex)
        End Try

        Return LOC_Result
    End Function

    ''' <summary>
    ''' Converts a JSON body into XML rooted at "Result" using Newtonsoft's DeserializeXmlNode.
    ''' Blank input returns an empty string; invalid JSON throws to the caller.
    ''' </summary>
    Private Shared Function ConvertJsonBodyToXml(jsonBody As String) As String
        Dim LOC_JsonContent As String = (If(jsonBody, String.Empty)).Trim()

        If String.IsNullOrWhiteSpace(LOC_JsonContent) Then
            Return String.Empty
        End If

        ' DeserializeXmlNode needs an object at the root, so a top-level array is wrapped.
        ' [{"a":1},{"a":2}] becomes {"Items":[…]}, giving
        ' <Result><Items><a>1</a></Items><Items><a>2</a></Items></Result>.
        If LOC_JsonContent.StartsWith("[") Then
            LOC_JsonContent = "{""Items"":" & LOC_JsonContent & "}"
        End If

        Dim LOC_XmlDocument As XmlDocument = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(LOC_JsonContent, "Result")
        If LOC_XmlDocument Is Nothing OrElse LOC_XmlDocument.DocumentElement Is Nothing Then
            Return String.Empty
        End If

        ' Returns the root element's OuterXml, which has no XML declaration.
        Return LOC_XmlDocument.DocumentElement.OuterXml
    End Function

    ''' <summary>
    ''' Preview for web service requests with a fixed 30-second timeout. A successful JSON body with
    ''' a transformation definition returns the same preview JSON as database tests. Anything else,
    ''' including error statuses, returns a JSON object with the status fields, the body and,
    ''' optionally, its XML form.
    ''' </summary>
    Private Shared Function ExecuteWebServiceTest(request As RequestDetails) As String
        Dim httpResponse = ExecuteWebServiceCall(request.Data.WebServiceType, request.Data.WebServiceUrl, request.Data.WebServiceMethod, request.Data.WebServiceSoapAction, request.Data.WebServiceHeaders, request.Data.WebServiceBody, 30)

        If httpResponse.IsSuccessStatusCode AndAlso
           Not String.IsNullOrWhiteSpace(request.Data.TransformationDefinition) AndAlso
           Not String.IsNullOrWhiteSpace(httpResponse.Body) Then
            Dim transformed = RequestManager.Controller.Transformations.DataTransformationEngine.JsonToDataSet(
                httpResponse.Body,
                request.Data.TransformationDefinition)
            Return SerializePreviewData(
                RequestManager.Controller.Transformations.DataTransformationEngine.Apply(
                    transformed,
                    request.Data.TransformationDefinition,
                    request.Output?.AddRowNumber,
                    request.Data.SortBy))
        End If

        ' A non-success status is reported in the result rather than thrown, so the preview can
        ' show what the endpoint answered.
        Dim responseJson As New Newtonsoft.Json.Linq.JObject()
        responseJson("StatusCode") = Newtonsoft.Json.Linq.JToken.FromObject(httpResponse.StatusCode)
        responseJson("IsSuccessStatusCode") = Newtonsoft.Json.Linq.JToken.FromObject(httpResponse.IsSuccessStatusCode)
        responseJson("ReasonPhrase") = If(httpResponse.ReasonPhrase, "")
        responseJson("Body") = If(httpResponse.Body, "")

        If request.Output IsNot Nothing AndAlso request.Output.ConvertJsonToXml AndAlso Not String.IsNullOrWhiteSpace(httpResponse.Body) Then
            Try
                responseJson("Xml") = ConvertJsonBodyToXml(httpResponse.Body)
            Catch ex As Exception
                Logger.Log.Warn("ExecuteWebServiceTest: JSON to XML conversion failed", ex)
            End Try
        End If

        Return responseJson.ToString()
    End Function

    ''' <summary>
    ''' Sends one synchronous HTTP request and returns status, reason and body without throwing on
    ''' error statuses. Network failures, timeouts and invalid header JSON propagate as exceptions.
    ''' </summary>
    Private Shared Function ExecuteWebServiceCall(
        webServiceType As String,
        webServiceUrl As String,
        webServiceMethod As String,
        webServiceSoapAction As String,
        webServiceHeaders As String,
        webServiceBody As String,
        timeoutSeconds As Integer) As WebServiceExecutionResponse
        Dim normalizedType As String = (If(webServiceType, "rest")).Trim().ToLowerInvariant()
        ' A missing method defaults to POST for SOAP and GET otherwise. The If only replaces
        ' Nothing, so a blank method is not defaulted here.
        Dim method As String = (If(webServiceMethod, If(normalizedType = "soap", "POST", "GET"))).Trim().ToUpperInvariant()

        ' A new HttpClient is created and disposed for each call. The timeout is at least one
        ' second, so 0 or negative values become 1 second.
        Using httpClient As New System.Net.Http.HttpClient()
            httpClient.Timeout = TimeSpan.FromSeconds(Math.Max(1, timeoutSeconds))

            Dim httpRequest As New System.Net.Http.HttpRequestMessage(New System.Net.Http.HttpMethod(method), webServiceUrl)

            Dim body As String = If(webServiceBody, "")
            ' SOAP always sends a text/xml body, even when it is empty. REST sends
            ' application/json only when a body is present.
            If Not String.IsNullOrWhiteSpace(body) OrElse normalizedType = "soap" Then
                Dim contentType As String = If(normalizedType = "soap", "text/xml", "application/json")
                httpRequest.Content = New System.Net.Http.StringContent(body, System.Text.Encoding.UTF8, contentType)
            End If

            If Not String.IsNullOrWhiteSpace(webServiceSoapAction) Then
                httpRequest.Headers.TryAddWithoutValidation("SOAPAction", webServiceSoapAction)
            End If

            ' Each JSON property is tried as a request header first. Names the request headers
            ' reject, such as Content-Type, go to the content headers; an empty content is created
            ' when there is none yet.
            If Not String.IsNullOrWhiteSpace(webServiceHeaders) Then
                Dim headersJson = Newtonsoft.Json.Linq.JObject.Parse(webServiceHeaders)
                For Each prop In headersJson.Properties()
                    Dim val As String = If(prop.Value?.ToString(), "")
                    If Not httpRequest.Headers.TryAddWithoutValidation(prop.Name, val) Then
                        If httpRequest.Content Is Nothing Then
                            httpRequest.Content = New System.Net.Http.StringContent(String.Empty)
                        End If
                        httpRequest.Content.Headers.TryAddWithoutValidation(prop.Name, val)
                    End If
                Next
            End If

            ' Blocks on the async calls, so the calling thread waits up to the timeout. The body
            ' is read for every status code.
            Dim httpResponse = httpClient.SendAsync(httpRequest).GetAwaiter().GetResult()
            Dim responseBody = httpResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            Return New WebServiceExecutionResponse() With {
                .StatusCode = CInt(httpResponse.StatusCode),
                .IsSuccessStatusCode = httpResponse.IsSuccessStatusCode,
                .ReasonPhrase = If(httpResponse.ReasonPhrase, ""),
                .Body = If(responseBody, "")
            }
        End Using
    End Function

    ''' <summary>
    ''' Preview entry point. It validates the request as for creation, including the connection
    ''' test, then runs the query or call without delivering, archiving or storing anything.
    ''' </summary>
    Public Shared Function TestRequest(request As RequestDetails) As String
        If request Is Nothing Then
            Throw New ArgumentNullException(NameOf(request))
        End If

        ' Validation can change the request: file parameters are cleared and a SOAP method is
        ' defaulted to POST.
        ValidateFormat("create", request)

        Dim sourceType As String = (If(request.Data?.SourceType, "database")).Trim().ToLowerInvariant()
        If sourceType = "webservice" Then
            Return ExecuteWebServiceTest(request)
        ElseIf sourceType = "cloudconnector" OrElse sourceType = "odata" OrElse sourceType = "file" Then
            ' Modern sources are refused outright, because running them would move checkpoints or
            ' files.
            Throw New NotSupportedException("Preview does not execute modern sources because it must not advance checkpoints, archive files, or deliver results. Save the request as inactive and use a controlled execution.")
        Else
            Return ExecuteDatabaseTest(request)
        End If
    End Function

    ''' <summary>
    ''' Runs the SQL on its own connection and returns the preview JSON. A saved connection
    ''' overrides the inline values, and an unknown id throws.
    ''' </summary>
    Private Shared Function ExecuteDatabaseTest(request As RequestDetails) As String
        Dim LOC_Provider As String = If(request.Data.Provider, "sqlserver")
        Dim LOC_ConnectionString As String = If(request.Data.ConnectionString, "")

        If Not String.IsNullOrWhiteSpace(request.Data.ConnectionId) Then
            Dim foundConnection As ConnectionData = AdministrationManager.GetConnection(request.Data.ConnectionId)
            If foundConnection Is Nothing Then
                Throw New ArgumentException("ConnectionId '" & request.Data.ConnectionId & "' not found in saved connections.")
            End If
            LOC_Provider = If(foundConnection.Provider, "sqlserver")
            LOC_ConnectionString = If(foundConnection.ConnectionString, "")
        End If

        ' A file name wins over inline SQL. Parameters are substituted only when at least one
        ' exists.
        Dim SqlQuery As String = If(request.Data.DataRequest, "")
        If Not String.IsNullOrWhiteSpace(request.Data.FileName) Then
            SqlQuery = IO.File.ReadAllText(AdministrationManager.ResolveManagedFilePath(request.Data.FileName, "request"), System.Text.Encoding.GetEncoding("UTF-8"))
        End If

        If Not request.Data.Parameters Is Nothing AndAlso request.Data.Parameters.Count > 0 Then
            Dim LOC_DataParameters As New DataParameters(request.Data.Parameters)
            SqlQuery = LOC_DataParameters.ChargeDataParameters(SqlQuery)
        End If

        ' The connection, command and reader are all disposed when the preview is built. The
        ' command timeout uses the same setting as the CommandTimeout property.
        Using Conn As Common.DbConnection = DbProviderHelper.CreateConnection(LOC_Provider, LOC_ConnectionString)
            Conn.Open()
            Using Command As Common.DbCommand = Conn.CreateCommand()
                Command.CommandText = SqlQuery
                Command.CommandTimeout = OperationalSettings.GetInteger("DataRequests", "CommandTimeout", 300, 1, 86400)
                Using reader As Common.DbDataReader = Command.ExecuteReader(CommandBehavior.Default)
                    ' Loading into a table named "row" inside a DataSet named "RESULT" gives the
                    ' same RESULT/row XML shape that the executors produce for stylesheets.
                    Dim table As New DataTable("row")
                    table.Load(reader)
                    Dim data As New DataSet("RESULT")
                    data.Tables.Add(table)
                    Dim transformed = RequestManager.Controller.Transformations.DataTransformationEngine.Apply(
                        data,
                        request.Data.TransformationDefinition,
                        request.Output?.AddRowNumber,
                        request.Data.SortBy)
                    Return SerializePreviewData(transformed)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Thin wrapper over ExecuteDatabaseSourceHandler; the caller's connection is passed through.
    ''' </summary>
    Private Function ExecuteDatabaseSource(ByRef toDataConn As Common.DbConnection) As Boolean
        Return ExecuteDatabaseSourceHandler(toDataConn)
    End Function

    ''' <summary>
    ''' Thin wrapper over ExecuteWebServiceSourceHandler.
    ''' </summary>
    Private Function ExecuteWebServiceSource() As Boolean
        Return ExecuteWebServiceSourceHandler()
    End Function

    ''' <summary>
    ''' Runs the request once through the handler registered for its source type, then records the
    ''' run. Force is cleared and the state persisted even when the handler throws, while
    ''' LastRunTime advances only after a run that completes without throwing.
    ''' </summary>
    Public Function execute(ByRef toDataConn As Common.DbConnection, _
                            Optional ByVal cancellationToken As System.Threading.CancellationToken = Nothing) As Boolean
        ' Resolve is called before the Try. If no handler exists, Force is left set and nothing is
        ' persisted.
        Dim handler As IRequestSourceHandler = RequestSourceHandlerRegistry.Resolve(DataSourceType)
        Dim context As New RequestExecutionContext() With {
            .DataConnection = toDataConn,
            .CancellationToken = cancellationToken
        }

        Try
            execute = handler.Execute(Me, context)
            ' Stored as a UTC round-trip string, which LastExecution can parse independently of
            ' the current culture.
            psLastExecution = System.DateTime.UtcNow.ToString("o")
        Finally
            ' Force is one-shot: once a forced run is attempted, it is cleared in memory and in
            ' storage, whatever the outcome.
            plForce = False
            PersistCurrentStateToXml()
        End Try
    End Function

    ''' <summary>
    ''' Sets the run time and Force in memory only. Neither value is part of the hash, so this
    ''' cannot cause a hash mismatch, and nothing is persisted until a later save.
    ''' </summary>
    Public Sub UpdateExecutionInfo(lastRunIso As String, Optional force As Boolean = False)
        psLastExecution = lastRunIso
        plForce = force
    End Sub

    ''' <summary>
    ''' Records a review decision after checking it against the known statuses. The approver becomes
    ''' UpdatedBy. Status, LastUpdate and UpdatedBy all feed the hash, so it is recomputed here; the
    ''' caller must persist the object.
    ''' </summary>
    Public Sub SetReviewDecision(reviewStatus As String, approver As String, comment As String)
        Dim normalized = (If(reviewStatus, String.Empty)).Trim().ToUpperInvariant()
        If Not {"APPROVED", "REJECTED", "AUTO_APPROVED", "SELF_APPROVED", "MODIFIED", "WAITING FOR APPROVAL"}.Contains(normalized) Then
            Throw New ArgumentException("Invalid review status.")
        End If
        psReviewStatus = normalized
        psLastUpdate = System.DateTime.UtcNow.ToString("o")
        psUpdatedBy = If(approver, "")
        psHashKey = ComputeCurrentHash()
    End Sub

    ''' <summary>
    ''' Same filtering as in Update: null entries and blank ids or usernames are dropped, and access
    ''' defaults to "R". Sharing is outside the hash, so the integrity check is not affected.
    ''' </summary>
    Public Sub SetSharing(sharing As SharingInfo)
        poSharing = New SharingInfo()
        If sharing IsNot Nothing Then
            If sharing.Groups IsNot Nothing Then
                For Each g In sharing.Groups
                    If g IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(g.Id) Then
                        poSharing.Groups.Add(New SharedGroup() With {.Id = g.Id, .Name = If(g.Name, "")})
                    End If
                Next
            End If
            If sharing.Users IsNot Nothing Then
                For Each u In sharing.Users
                    If u IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(u.Username) Then
                        poSharing.Users.Add(New SharedUser() With {.Username = u.Username, .Access = If(String.IsNullOrWhiteSpace(u.Access), "R", u.Access)})
                    End If
                Next
            End If
        End If
        plIsShared = (poSharing.Groups.Count > 0) OrElse (poSharing.Users.Count > 0)
    End Sub

    ''' <summary>
    ''' Dispatches a database request by output type on a command created for this run. The command
    ''' is disposed on return, while the caller keeps owning the connection.
    ''' </summary>
    Friend Function ExecuteDatabaseSourceHandler(ByRef toDataConn As Common.DbConnection) As Boolean
        If toDataConn Is Nothing Then
            Throw New ArgumentNullException("toDataConn", "A database connection is required for database requests.")
        End If

        Using cmd As Common.DbCommand = toDataConn.CreateCommand()
            cmd.Connection = toDataConn
            cmd.CommandTimeout = CommandTimeout

            ' The output type is compared in uppercase, so "Simple Mail", "SIMPLE MAIL" and
            ' "simple mail" all reach executeNormalRequest. Any unknown type throws.
            Dim LOC_RequestType As String = (If(Type, String.Empty)).ToUpperInvariant()
            Select Case LOC_RequestType
                Case "DISTRIBUTION LIST"
                    Return executeDistributionListRequest(cmd)
                Case "INDIVIDUAL LIST"
                    Return executeIndividualListRequest(cmd)
                Case "SIMPLE MAIL"
                    Return executeNormalRequest(cmd)
                Case Else
                    Throw New Exception("Invalid request type used. Fix xml file (<Request><Output><Type>) for this request : " & LOC_RequestType)
            End Select
        End Using
    End Function

    ''' <summary>
    ''' Web service sources support only the Simple Mail flow. Other output types throw
    ''' NotSupportedException.
    ''' </summary>
    Friend Function ExecuteWebServiceSourceHandler() As Boolean
        Select Case (If(Type, String.Empty)).ToUpperInvariant()
            Case "SIMPLE MAIL"
                Return executeWebServiceNormalRequest()
            Case Else
                Throw New System.NotSupportedException("Output type '" & Type & "' is not supported for source type '" & DataSourceType & "'.")
        End Select
    End Function

    ''' <summary>
    ''' Serializes only the first table as column names plus row objects, with DBNull mapped to JSON
    ''' null. The XML of the whole DataSet is added. A DataSet with no tables throws on the
    ''' Tables(0) access.
    ''' </summary>
    Private Shared Function SerializePreviewData(data As DataSet) As String
        Dim columns As New Newtonsoft.Json.Linq.JArray()
        Dim rows As New Newtonsoft.Json.Linq.JArray()
        Dim table = data.Tables(0)

        For Each col As DataColumn In table.Columns
            columns.Add(col.ColumnName)
        Next

        For Each row As DataRow In table.Rows
            Dim item As New Newtonsoft.Json.Linq.JObject()
            For Each col As DataColumn In table.Columns
                item(col.ColumnName) = If(row.IsNull(col),
                    Newtonsoft.Json.Linq.JValue.CreateNull(),
                    Newtonsoft.Json.Linq.JToken.FromObject(row(col)))
            Next
            rows.Add(item)
        Next

        Dim result As New Newtonsoft.Json.Linq.JObject()
        result.Add("Format", "json+xml")
        result.Add("Columns", columns)
        result.Add("Rows", rows)
        result.Add("Xml", data.GetXml())
        Return result.ToString()
    End Function

    ''' <summary>
    ''' Shared Simple Mail flow for sources that produce a DataSet, such as a transformed web
    ''' service JSON body. It mirrors executeNormalRequest except that rows are counted across all
    ''' tables.
    ''' </summary>
    Friend Function ExecuteTabularSourceHandler(data As DataSet) As Boolean
        If data Is Nothing Then
            Throw New ArgumentNullException(NameOf(data))
        End If

        If Not String.Equals(Me.Type, "Simple Mail", StringComparison.OrdinalIgnoreCase) Then
            Throw New System.NotSupportedException("Output type '" & Type & "' is not supported for source type '" & DataSourceType & "'.")
        End If

        ' Transformations are applied here even when the caller already built the DataSet with the
        ' same definition.
        data = ApplyTransformations(data)

        Dim executionStart = Date.Now
        Dim title = Me.Title
        ' Rows are summed across every table. Tables with 3 and 2 rows give 5, where
        ' executeNormalRequest would count 3.
        Dim recordCount = If(data.Tables.Count = 0, 0, data.Tables.Cast(Of DataTable)().Sum(Function(table) table.Rows.Count))
        Dim body = If(HTML_Top, String.Empty)

        If recordCount > 0 AndAlso data.Tables.Count > 0 Then
            If Not String.IsNullOrWhiteSpace(XsltFileName) OrElse Not String.IsNullOrWhiteSpace(XsltContent) Then
                Dim xmlData As String = data.GetXml()
                body = parseXmlResultByXslt(xmlData, body)
            Else
                body &= RequestManager.Controller.Output.SafeTemplateRenderer.RenderData(data, HtmlTemplateFile)
            End If

            If Me.AddRecordCount Then
                body &= NotificationLocalization.RecordCountLabel(recordCount)
            End If
            body &= (If(HTML_Bottom, String.Empty))
            body = RequestManager.Controller.Output.SafeTemplateRenderer.RenderEmail(
                EmailTemplateFile,
                body,
                title,
                recordCount,
                executionStart)
            ' With rows, the body follows the same layout as executeNormalRequest. The no-data
            ' branches below also match it: destinations first, then the direct no-data mail, then
            ' archiving alone.
            DeliverResult(data, title, body, EmailTO, EmailCC, EmailBCC)
        ElseIf Not String.IsNullOrWhiteSpace(DestinationDefinition) Then
            Dim NoDataBody = RequestManager.Controller.Output.SafeTemplateRenderer.RenderEmail(
                EmailTemplateFile,
                NotificationLocalization.NoDataMessage(),
                title,
                0,
                executionStart)
            DeliverResult(data, title, NoDataBody, Email_NODATA, String.Empty, String.Empty)
        ElseIf Not String.IsNullOrWhiteSpace(Email_NODATA) Then
            Dim NoDataBody = RequestManager.Controller.Output.SafeTemplateRenderer.RenderEmail(
                EmailTemplateFile,
                NotificationLocalization.NoDataMessage(),
                title,
                0,
                executionStart)
            GlobalUtility.SendApplicationEmail(EmailFROM, Email_NODATA, String.Empty, String.Empty, title, NoDataBody)
            ArchiveResult(data, title)
        Else
            ArchiveResult(data, title)
        End If

        Logger.Log.Info(Me.GetType().Name & ":ExecuteTabularSourceHandler: Request # " & RequestKey & " - Record Count := " & recordCount)
        Return True
    End Function

    ''' <summary>
    ''' Sends through the modular destination definition, always from EmailFROM, with the request's
    ''' attachment format as default. The result set is archived only when delivery reports success.
    ''' </summary>
    Private Function DeliverResult(
        data As DataSet,
        subject As String,
        htmlBody As String,
        mailTo As String,
        mailCc As String,
        mailBcc As String) As Boolean
        Dim result = RequestManager.Controller.Output.ModularDeliveryService.Deliver(
            DestinationDefinition,
            New RequestManager.Controller.Output.DeliveryContext() With {
                .RequestKey = RequestKey,
                .Data = data,
                .Subject = subject,
                .HtmlBody = htmlBody,
                .DefaultFormat = AttachmentFormat,
                .MailFrom = EmailFROM,
                .MailTo = mailTo,
                .MailCc = mailCc,
                .MailBcc = mailBcc
            })
        ' A failed delivery skips archiving and returns False without throwing.
        If result Then
            ArchiveResult(data, subject)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Retention is opt-in per request, and only StoreResult decides whether ResultCenterService
    ''' receives the data.
    ''' </summary>
    Private Sub ArchiveResult(data As DataSet, title As String)
        If StoreResult Then
            RequestManager.Controller.Output.ResultCenterService.Archive(RequestKey, title, data)
        End If
    End Sub

    Private Shared Function NormalizeUsername(value As String) As String
        Dim normalized As String = (If(value, "")).Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return String.Empty
        End If

        Dim slashIndex As Integer = normalized.LastIndexOf("\"c)
        If slashIndex >= 0 AndAlso slashIndex < normalized.Length - 1 Then
            normalized = normalized.Substring(slashIndex + 1)
        End If

        Dim atIndex As Integer = normalized.IndexOf("@"c)
        If atIndex > 0 Then
            normalized = normalized.Substring(0, atIndex)
        End If

        Return normalized.Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' True when the username maps to an enabled user with at least one role flagged for
    ''' self-approval. Blank names, unknown users and users without roles get False.
    ''' </summary>
    Public Shared Function HasSelfApproveAccess(username As String) As Boolean
        If String.IsNullOrWhiteSpace(username) Then
            Return False
        End If

        Dim normalizedUsername As String = NormalizeUsername(username)
        If String.IsNullOrWhiteSpace(normalizedUsername) Then
            Return False
        End If

        Dim users As List(Of UserData) = AdministrationManager.GetUsers()
        Dim roles As List(Of RoleData) = AdministrationManager.GetRoles()
        ' The short names match only when at most one of the two names is qualified: two
        ' different qualified names are different accounts.
        Dim user As UserData = users.FirstOrDefault(
            Function(u) NormalizeUsername(u.Username) = normalizedUsername AndAlso Not u.Disabled AndAlso
                (String.Equals(If(u.Username, "").Trim(), username.Trim(), StringComparison.OrdinalIgnoreCase) OrElse
                 If(u.Username, "").Trim() = normalizedUsername OrElse username.Trim() = normalizedUsername))

        If user Is Nothing OrElse user.Roles Is Nothing OrElse user.Roles.Count = 0 Then
            Return False
        End If

        ' Role ids are compared case-insensitively. The first role granting self-approval ends the
        ' search, and role ids that are not found are skipped.
        For Each roleId In user.Roles
            Dim role As RoleData = roles.FirstOrDefault(
                Function(r) String.Equals(r.Id, roleId, StringComparison.OrdinalIgnoreCase))
            If role IsNot Nothing AndAlso role.CanSelfAppprove Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Chooses the review status for an edited definition. Self-approvers skip the queue; everyone
    ''' else waits for approval.
    ''' </summary>
    Private Function ResolveReviewStatusForSave(updatedBy As String) As String
        If HasSelfApproveAccess(updatedBy) Then
            Return "SELF_APPROVED"
        End If
        Return "WAITING FOR APPROVAL"
    End Function

    ''' <summary>
    ''' True when the incoming request equals the stored one apart from server-managed fields, key,
    ''' title, Force and the formatting of LastRunTime. Update then keeps the approval instead of
    ''' resubmitting. Missing sections or any parse failure return False, which sends the update
    ''' through review.
    ''' </summary>
    Private Function IsApprovalExemptUpdate(request As RequestDetails) As Boolean
        If request Is Nothing OrElse request.Data Is Nothing OrElse request.Execution Is Nothing OrElse request.Output Is Nothing Then
            Return False
        End If

        Try
            ' Both sides go through the same GetXmlFromRequestDetails serializer, so differences
            ' come from values rather than layout.
            Dim oldSnapshot As Xml.Linq.XElement = Xml.Linq.XElement.Parse(BuildRequestDetailsSnapshot().GetXmlFromRequestDetails())
            Dim newSnapshot As Xml.Linq.XElement = Xml.Linq.XElement.Parse(request.GetXmlFromRequestDetails())

            ' Set status fields are managed by the server; in update payloads
            ' they are recalculated, so they must not dictate the review path.
            For Each fieldName In {"ReviewStatus", "HashKey", "LastUpdate", "UpdatedBy"}
                oldSnapshot.Element(fieldName)?.Remove()
                newSnapshot.Element(fieldName)?.Remove()
            Next

            ' The snapshot was read from persistence; the incoming payload may
            ' not carry the key/title metadata that are managed outside the edit flow.
            oldSnapshot.Element("Key")?.Remove()
            newSnapshot.Element("Key")?.Remove()
            oldSnapshot.Element("Title")?.Remove()
            newSnapshot.Element("Title")?.Remove()

            ' Force is an explicit transient execution action, not an edit that changes
            ' the approval-sensitive request definition.
            oldSnapshot.Element("Execution")?.Element("Force")?.Remove()
            newSnapshot.Element("Execution")?.Element("Force")?.Remove()

            ' GET gives LastRunTime as LastExecution reads it (2000-01-01 before the first run) in the
            ' form yyyy-MM-dd HH:mm:ss, while the store keeps the round-trip form or nothing, so both
            ' are compared in the form GET gives.
            For Each lastRun In {oldSnapshot, newSnapshot}.Select(Function(snapshot) snapshot.Element("Execution")?.Element("LastRunTime"))
                ' Example: stored LastRunTime "" and incoming "2000-01-01 00:00:00". The old value
                ' equals psLastExecution and keeps LastExecution's 2000-01-01, the new value
                ' parses to the same moment, and both become "2000-01-01 00:00:00". A value that
                ' is neither stored nor parsable is left unchanged and makes the comparison fail.
                Dim lastRunTime As DateTime = LastExecution
                If lastRun IsNot Nothing AndAlso (lastRun.Value = psLastExecution OrElse DateTime.TryParse(lastRun.Value, lastRunTime)) Then lastRun.Value = lastRunTime.ToString("yyyy-MM-dd HH:mm:ss")
            Next

            ' DeepEquals compares names, attributes and text in order, so any other changed field,
            ' or a reordered element, counts as an edit.
            Return Xml.Linq.XNode.DeepEquals(oldSnapshot, newSnapshot)
        Catch ex As Exception
            Logger.Log.Warn(Me.GetType().Name & ": Unable to determine whether the update only changes Force for request #" & RequestKey, ex)
            ' On any failure the update is treated as substantive, the stricter of the two
            ' outcomes.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Génère un hash SHA256 pour valider l'intégrité d'une request
    ''' </summary>
    ''' <param name="executionStatus">Statut de la request (ACTIVE/INACTIVE)</param>
    ''' <param name="provider">Provider de connexion</param>
    ''' <param name="connectionId">ID de la connexion sauvegardée</param>
    ''' <param name="connectionString">Chaine de connexion</param>
    ''' <param name="dataFilename">Nom du fichier SQL</param>
    ''' <param name="dataRequest">Requête SQL (depuis fichier ou inline)</param>
    ''' <param name="dataSortBy">Tri des colonnes</param>
    ''' <param name="parametersSerialized">Paramètres sérialisés</param>
    ''' <param name="additionalSourceConfig">Modern source semantic configuration appended to the hash payload.</param>
    ''' <returns>Hash SHA256 lowercase hex</returns>
    Private Shared Function BuildRequestHash(executionStatus As String,
                                              reviewStatus As String,
                                              requestKey As String,
                                              lastUpdate As String,
                                              updatedBy As String,
                                              dataSourceType As String,
                                              provider As String,
                                              connectionId As String,
                                              connectionString As String,
                                              dataFilename As String,
                                              dataRequest As String,
                                              dataSortBy As String,
                                              parametersSerialized As String,
                                              webServiceType As String,
                                              webServiceUrl As String,
                                              webServiceMethod As String,
                                              webServiceSoapAction As String,
                                              webServiceHeaders As String,
                                              webServiceBody As String,
                                              additionalSourceConfig As String) As String
        ' Concaténation dans l'ordre défini
        Dim dataToHash As String = String.Join("|", {
            If(executionStatus, ""),
            If(reviewStatus, ""),
            If(requestKey, ""),
            If(lastUpdate, ""),
            If(updatedBy, ""),
            If(dataSourceType, ""),
            If(provider, ""),
            If(connectionId, ""),
            If(connectionString, ""),
            If(dataFilename, ""),
            If(dataRequest, ""),
            If(dataSortBy, ""),
            If(parametersSerialized, ""),
            If(webServiceType, ""),
            If(webServiceUrl, ""),
            If(webServiceMethod, ""),
            If(webServiceSoapAction, ""),
            If(webServiceHeaders, ""),
            If(webServiceBody, ""),
            "RequestManager"
            })

        ' Fields are joined with "|" in a fixed order with a constant trailer, and the optional
        ' block is appended only when non-blank. Changing the order, the members or the trailer
        ' changes every stored hash, and the next integrity check then flags approved requests as
        ' MODIFIED.
        If Not String.IsNullOrWhiteSpace(additionalSourceConfig) Then
            dataToHash &= "|" & additionalSourceConfig
        End If

        ' Génération du hash
        Using sha256 As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            Dim inputBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(dataToHash)
            Dim hashBytes As Byte() = sha256.ComputeHash(inputBytes)
            ' BitConverter output such as "AB-01-…" loses its dashes and is lowercased, giving a
            ' 64-character hex string.
            Return BitConverter.ToString(hashBytes).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Sérialise les paramètres de la requête en string pour le hash
    ''' </summary>
    Private Function SerializeDataParametersForHash() As String
        ' No parameters serialize as an empty string, which BuildRequestHash maps to an empty
        ' field.
        If poDataParameters Is Nothing OrElse poDataParameters.Items Is Nothing Then
            Return String.Empty
        End If

        Dim parts As New List(Of String)()
        For Each parameter As DataParameter In poDataParameters.Items.Values
            If parameter IsNot Nothing Then
                parts.Add((parameter.ParameterName & "=" & parameter.ReplaceBy).Trim())
            End If
        Next

        ' Sorting case-insensitively makes the result independent of dictionary order: entries
        ' "b=2" and "A=1" always give "A=1;b=2".
        parts.Sort(StringComparer.OrdinalIgnoreCase)
        Return String.Join(";", parts)
    End Function

    ''' <summary>
    ''' Calcule le hash courant de la request
    ''' </summary>
    Private Function ComputeCurrentHash() As String
        ' Gathers every setting that drives execution into the hash input. Title, schedule, mail
        ' addresses, output type, XSLT and sharing are not included, so editing them never causes
        ' a hash mismatch.
        Dim additionalSourceConfig As String = String.Empty
        Dim dataSourceTypeKey As String = (If(psDataSourceType, String.Empty)).Trim().ToLowerInvariant()
        ' Graph, OData and file sources add their source settings, including page limit and
        ' timeout, as one "|"-joined block.
        If dataSourceTypeKey = "cloudconnector" OrElse dataSourceTypeKey = "odata" OrElse dataSourceTypeKey = "file" Then
            additionalSourceConfig = String.Join("|",
                psGraphResource,
                psODataUrl,
                psODataHeaders,
                psSourceFolder,
                psFilePattern,
                psFileFormat,
                psArchiveFolder,
                plIncrementalEnabled.ToString(),
                psIncrementalField,
                psIncrementalInitialValue,
                pnMaxPages.ToString(),
                pnSourceTimeoutSeconds.ToString())
        End If

        ' The tagged segments ("transform=", "destinations=", "resultCenter=true") are added only
        ' when set, so requests without these settings keep the same hash.
        If Not String.IsNullOrWhiteSpace(psTransformationDefinition) OrElse
           Not String.IsNullOrWhiteSpace(psHtmlTemplateFile) OrElse
           Not String.IsNullOrWhiteSpace(psEmailTemplateFile) Then
            additionalSourceConfig &= (If(additionalSourceConfig.Length > 0, "|", String.Empty)) &
                "transform=" & psTransformationDefinition &
                "|html=" & psHtmlTemplateFile &
                "|email=" & psEmailTemplateFile
        End If

        If Not String.IsNullOrWhiteSpace(psDestinationDefinition) Then
            additionalSourceConfig &= (If(additionalSourceConfig.Length > 0, "|", String.Empty)) &
                "destinations=" & psDestinationDefinition
        End If

        If plStoreResult Then
            additionalSourceConfig &= (If(additionalSourceConfig.Length > 0, "|", String.Empty)) & "resultCenter=true"
        End If
        ' For file sources the archive position is always appended, e.g.
        ' "|archiveTimestampPosition=prefix", with a leading "|" even when nothing came before it.
        If psDataSourceType = "file" Then
            additionalSourceConfig &= "|archiveTimestampPosition=" & psArchiveTimestampPosition
        End If
        ' The move-only tag is appended whenever the flag is set, for any source type.
        If plMoveOnly Then
            additionalSourceConfig &= "|moveOnly=true"
        End If

        ' Reads the live fields, so the result matches psHashKey only when nothing relevant
        ' changed since the hash was stored.
        Return BuildRequestHash(
            psStatus,
            psReviewStatus,
            psKey,
            psLastUpdate,
            psUpdatedBy,
            psDataSourceType,
            psProvider,
            psConnectionId,
            psConnectionString,
            psDataFilename,
            psDataRequest,
            psDataSortBy,
            SerializeDataParametersForHash(),
            psWebServiceType,
            psWebServiceUrl,
            psWebServiceMethod,
            psWebServiceSoapAction,
            psWebServiceHeaders,
            psWebServiceBody,
            additionalSourceConfig)
    End Function

    ''' <summary>
    ''' Valide l'intégrité du hash
    ''' Si hash manquant: le crée et retourne True
    ''' Si hash invalide: met à jour, log warning, retourne False
    ''' Si hash valide: retourne True
    ''' </summary>
    Private Function ValidateRequestHashIntegrity() As Boolean
        ' A missing hash is adopted as the baseline and persisted at once, so the next check
        ' compares against it instead of regenerating it.
        If String.IsNullOrWhiteSpace(psHashKey) Then
            ' Hash manquant: créer le hash initial
            psHashKey = ComputeCurrentHash()
            ' Important: persister immédiatement pour éviter de recalculer à l'infini.
            PersistCurrentStateToXml()
            Return True
        End If

        ' Recalcule le hash actuel et compare
        Dim currentHash As String = ComputeCurrentHash()
        ' Compared ignoring case, so a stored uppercase hex string still matches the lowercase
        ' output.
        If String.Equals(psHashKey, currentHash, StringComparison.OrdinalIgnoreCase) Then
            Return True
        Else
            ' Hash invalide: log et met à jour
            Try
                Logger.Log.Warn(Me.GetType().Name & ": Hash mismatch detected for request #" & RequestKey & ".")
            Catch
            End Try

            ' Only approved states are downgraded to MODIFIED. WAITING FOR APPROVAL, REJECTED and
            ' MODIFIED are kept as they are.
            Dim currentReview As String = (If(psReviewStatus, String.Empty)).Trim().ToUpperInvariant()
            If {"APPROVED", "AUTO_APPROVED", "SELF_APPROVED"}.Contains(currentReview) Then
                psReviewStatus = "MODIFIED"
                Try
                    Logger.Log.Warn(Me.GetType().Name & ": Review status switched to MODIFIED due to hash mismatch for request #" & RequestKey)
                Catch
                End Try
            Else
                Try
                    Logger.Log.Warn(Me.GetType().Name & ": Keeping review status '" & currentReview & "' despite hash mismatch for request #" & RequestKey)
                Catch
                End Try
            End If

            ' LastUpdate and ReviewStatus are hash inputs, so the hash is recomputed after
            ' changing them and then persisted. The next check passes, and this one returns False.
            psLastUpdate = System.DateTime.UtcNow.ToString("o")
            psHashKey = ComputeCurrentHash()
            PersistCurrentStateToXml()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Construit un snapshot RequestDetails depuis l'état interne de DataRequest
    ''' </summary>
    Private Function BuildRequestDetailsSnapshot() As RequestDetails
        ' Copies the live fields into a RequestDetails object for serialization and change
        ' comparison. DataRequest carries the SQL as loaded, so it is the file content when a file
        ' is used and has parameter values already substituted when parameters exist.
        Dim lRequestDetails = New RequestDetails()
        lRequestDetails.ExecutionStatus = psStatus
        lRequestDetails.ReviewStatus = psReviewStatus
        lRequestDetails.HashKey = psHashKey
        lRequestDetails.Key = psKey
        lRequestDetails.Title = psTitle
        lRequestDetails.LastUpdate = psLastUpdate
        lRequestDetails.UpdatedBy = psUpdatedBy
        ' Uses the Owner property, so a blank owner is written as the last editor.
        lRequestDetails.Owner = Owner
        lRequestDetails.Sharing = If(poSharing, New SharingInfo())

        lRequestDetails.Data = New DataInfo()
        lRequestDetails.Data.SourceType = psDataSourceType
        lRequestDetails.Data.Provider = psProvider
        lRequestDetails.Data.ConnectionId = psConnectionId
        lRequestDetails.Data.ConnectionString = psConnectionString
        lRequestDetails.Data.FileName = psDataFilename
        lRequestDetails.Data.DataRequest = psDataRequest
        lRequestDetails.Data.SortBy = psDataSortBy
        lRequestDetails.Data.WebServiceType = psWebServiceType
        lRequestDetails.Data.WebServiceUrl = psWebServiceUrl
        lRequestDetails.Data.WebServiceMethod = psWebServiceMethod
        lRequestDetails.Data.WebServiceSoapAction = psWebServiceSoapAction
        lRequestDetails.Data.WebServiceHeaders = psWebServiceHeaders
        lRequestDetails.Data.WebServiceBody = psWebServiceBody
        lRequestDetails.Data.GraphResource = psGraphResource
        lRequestDetails.Data.ODataUrl = psODataUrl
        lRequestDetails.Data.ODataHeaders = psODataHeaders
        lRequestDetails.Data.SourceFolder = psSourceFolder
        lRequestDetails.Data.FilePattern = psFilePattern
        lRequestDetails.Data.FileFormat = psFileFormat
        lRequestDetails.Data.ArchiveFolder = psArchiveFolder
        lRequestDetails.Data.ArchiveTimestampPosition = psArchiveTimestampPosition
        lRequestDetails.Data.MoveOnly = plMoveOnly
        lRequestDetails.Data.IncrementalEnabled = plIncrementalEnabled
        lRequestDetails.Data.IncrementalField = psIncrementalField
        lRequestDetails.Data.IncrementalInitialValue = psIncrementalInitialValue
        lRequestDetails.Data.MaxPages = pnMaxPages
        lRequestDetails.Data.SourceTimeoutSeconds = pnSourceTimeoutSeconds
        lRequestDetails.Data.TransformationDefinition = psTransformationDefinition
        ' Always an empty list rather than Nothing when no parameters exist, so the serializer
        ' sees the same shape either way.
        lRequestDetails.Data.Parameters = New List(Of RequestParameter)()
        If poDataParameters IsNot Nothing AndAlso poDataParameters.Items IsNot Nothing Then
            For Each parameter In poDataParameters.Items.Values
                If parameter IsNot Nothing Then
                    lRequestDetails.Data.Parameters.Add(New RequestParameter() With {
                        .Name = parameter.ParameterName,
                        .Value = parameter.ReplaceBy
                    })
                End If
            Next
        End If

        lRequestDetails.Execution = New ExecutionInfo()
        ' Force and LastRunTime are included, which is why IsApprovalExemptUpdate strips Force and
        ' normalizes LastRunTime before comparing.
        lRequestDetails.Execution.Force = plForce
        lRequestDetails.Execution.DaysOfWeek = psDay
        lRequestDetails.Execution.SpecificDays = psSpecificDays
        lRequestDetails.Execution.StartTime = psStartHour
        lRequestDetails.Execution.EndTime = psEndHour
        lRequestDetails.Execution.Interval = psRunEveryMin
        lRequestDetails.Execution.LastRunTime = psLastExecution

        lRequestDetails.Output = New OutputInfo()
        lRequestDetails.Output.Type = psType
        lRequestDetails.Output.XsltFileName = psXsltFileName
        lRequestDetails.Output.XsltContent = psXsltContent
        lRequestDetails.Output.ConvertJsonToXml = plConvertJsonToXml
        lRequestDetails.Output.HTML_Top = psHTML_Top
        lRequestDetails.Output.HTML_Bottom = psHTML_Bottom
        lRequestDetails.Output.AddRecordCount = plAddRecordCount
        lRequestDetails.Output.AddRowNumber = plAddRowNum
        lRequestDetails.Output.AttachmentFormat = psAttachmentFormat
        lRequestDetails.Output.HtmlTemplateFile = psHtmlTemplateFile
        lRequestDetails.Output.EmailTemplateFile = psEmailTemplateFile
        lRequestDetails.Output.DestinationDefinition = psDestinationDefinition
        lRequestDetails.Output.StoreResult = plStoreResult
        lRequestDetails.Output.MailNoDATA = psEmail_NODATA
        lRequestDetails.Output.MailFrom = psEmailFROM
        lRequestDetails.Output.MailTO = psEmailTO
        lRequestDetails.Output.MailCC = psEmailCC
        lRequestDetails.Output.MailBCC = psEmailBCC

        Return lRequestDetails
    End Function

    ''' <summary>
    ''' Walks the exception and its inner exceptions, keeps each distinct non-blank message once,
    ''' and joins them. Messages "A", "B", "A" give "prefix: A | B"; a chain with no messages
    ''' returns the prefix alone.
    ''' </summary>
    Private Shared Function BuildExecutionErrorMessage(prefix As String, exception As Exception) As String
        Dim segments As New List(Of String)()
        Dim current As Exception = exception

        While current IsNot Nothing
            Dim message = (If(current.Message, String.Empty)).Trim()
            If message.Length > 0 Then
                Dim alreadyPresent As Boolean = False
                For Each existing In segments
                    If String.Equals(existing, message, StringComparison.Ordinal) Then
                        alreadyPresent = True
                        Exit For
                    End If
                Next

                If Not alreadyPresent Then
                    segments.Add(message)
                End If
            End If

            current = current.InnerException
        End While

        If segments.Count = 0 Then
            Return prefix
        End If

        Return prefix & ": " & String.Join(" | ", segments)
    End Function

    ''' <summary>
    ''' Rewrites this request inside the whole stored request document: load it, replace the node
    ''' with the same key or append a new one, and save it back. Errors are logged, not thrown, so
    ''' callers such as execute finish even when saving fails.
    ''' </summary>
    Private Sub PersistCurrentStateToXml()
        Try
            Dim LOC_DataProvider As IDataProvider = DataProviderFactory.GetProvider()
            Dim LOC_CurrentXml As String = LOC_DataProvider.GetDataRequestsXml()

            ' An empty store is left alone rather than recreated with a single request.
            If String.IsNullOrWhiteSpace(LOC_CurrentXml) Then
                Logger.Log.Warn(Me.GetType().Name & ": PersistCurrentStateToXml skipped: request storage is empty")
                Return
            End If

            Dim LOC_RequestsDoc As New XmlDocument()
            LOC_RequestsDoc.LoadXml(LOC_CurrentXml)

            Dim LOC_ExistingNode As XmlNode = Nothing
            Dim LOC_RequestNodes As XmlNodeList = LOC_RequestsDoc.SelectNodes("//Requests/Request")

            If LOC_RequestNodes IsNot Nothing Then
                For Each node As XmlNode In LOC_RequestNodes
                    Dim LOC_KeyNode As XmlNode = node.SelectSingleNode("Key")
                    Dim LOC_NodeKey As String = If(LOC_KeyNode IsNot Nothing, LOC_KeyNode.InnerText, Nothing)
                    If LOC_NodeKey Is Nothing Then
                        LOC_NodeKey = String.Empty
                    End If

                    ' Keys are matched case-insensitively, and only the first matching node is
                    ' replaced.
                    If String.Equals(LOC_NodeKey, RequestKey, StringComparison.OrdinalIgnoreCase) Then
                        LOC_ExistingNode = node
                        Exit For
                    End If
                Next
            End If

            Dim LOC_RequestDetails As RequestDetails = BuildRequestDetailsSnapshot()
            Dim LOC_NewRequestXml As String = LOC_RequestDetails.GetXmlFromRequestDetails()

            Dim LOC_NewRequestDoc As New XmlDocument()
            LOC_NewRequestDoc.LoadXml(LOC_NewRequestXml)
            ' The Sharing element is removed before import, so this path never writes sharing into
            ' the request store.
            Dim sharingNode As XmlNode = LOC_NewRequestDoc.SelectSingleNode("/Request/Sharing")
            If sharingNode IsNot Nothing AndAlso sharingNode.ParentNode IsNot Nothing Then
                sharingNode.ParentNode.RemoveChild(sharingNode)
            End If
            Dim importedNode As XmlNode = LOC_RequestsDoc.ImportNode(LOC_NewRequestDoc.DocumentElement, True)

            ' An existing node is swapped in place, keeping its position among the requests. A new
            ' request is appended under Requests, which is created when missing.
            If LOC_ExistingNode IsNot Nothing AndAlso LOC_ExistingNode.ParentNode IsNot Nothing Then
                LOC_ExistingNode.ParentNode.ReplaceChild(importedNode, LOC_ExistingNode)
            Else
                Dim LOC_Root As XmlNode = LOC_RequestsDoc.SelectSingleNode("//Requests")
                If LOC_Root Is Nothing Then
                    LOC_Root = LOC_RequestsDoc.CreateElement("Requests")
                    LOC_RequestsDoc.AppendChild(LOC_Root)
                End If
                LOC_Root.AppendChild(importedNode)
            End If

            ' The whole document is saved at once through the configured data provider.
            LOC_DataProvider.SaveDataRequestsXml(LOC_RequestsDoc.OuterXml)
        Catch ex As Exception
            Logger.Log.Warn(Me.GetType().Name & ": PersistCurrentStateToXml failed for request #" & RequestKey, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Produces the same serialized Request node as PersistCurrentStateToXml, without Sharing,
    ''' imported into the caller's document. It is returned unattached; the caller inserts it.
    ''' </summary>
    Public Function ToXmlNode(doc As XmlDocument) As XmlNode
        If doc Is Nothing Then Throw New ArgumentNullException(NameOf(doc))

        Dim LOC_RequestDetails As RequestDetails = BuildRequestDetailsSnapshot()
        Dim LOC_NewRequestXml As String = LOC_RequestDetails.GetXmlFromRequestDetails()

        Dim LOC_NewRequestDoc As New XmlDocument()
        LOC_NewRequestDoc.LoadXml(LOC_NewRequestXml)
        Dim sharingNode As XmlNode = LOC_NewRequestDoc.SelectSingleNode("/Request/Sharing")
        If sharingNode IsNot Nothing AndAlso sharingNode.ParentNode IsNot Nothing Then
            sharingNode.ParentNode.RemoveChild(sharingNode)
        End If
        Dim importedNode As XmlNode = doc.ImportNode(LOC_NewRequestDoc.DocumentElement, True)
        Return importedNode
    End Function

End Class
