''' <summary>
''' Holds where a request's data comes from and how it is fetched: a connection or inline connection
''' string with query, sort and parameters, plus web service, Microsoft Graph, OData, file-source,
''' incremental and paging settings. The constructor seeds defaults of a sqlserver database source,
''' REST GET web service settings and prefix archive timestamps.
''' RequestDetails.GetXmlFromRequestDetails reads every field when it writes the Data element.
''' </summary>
Public Class DataInfo
    Public Property SourceType As String
    Public Property Provider As String
    Public Property ConnectionId As String
    Public Property ConnectionString As String
    Public Property FileName As String

    Public Property DataRequest As String
    Public Property SortBy As String
    Public Property Parameters As List(Of RequestParameter)

    ' Web Service properties
    Public Property WebServiceType As String
    Public Property WebServiceUrl As String
    Public Property WebServiceMethod As String
    Public Property WebServiceSoapAction As String
    Public Property WebServiceHeaders As String
    Public Property WebServiceBody As String

    ' Microsoft Graph and OData properties
    Public Property GraphResource As String
    Public Property ODataUrl As String
    Public Property ODataHeaders As String

    ' File source properties
    Public Property SourceFolder As String
    Public Property FilePattern As String
    Public Property FileFormat As String
    Public Property ArchiveFolder As String
    Public Property ArchiveTimestampPosition As String
    Public Property MoveOnly As Boolean
    Public Property IncrementalEnabled As Boolean
    Public Property IncrementalField As String
    Public Property IncrementalInitialValue As String
    Public Property MaxPages As Integer
    Public Property SourceTimeoutSeconds As Integer
    Public Property TransformationDefinition As String

    ' Constructor for default initialization
    Public Sub New()
        ArchiveTimestampPosition = "prefix"
        SourceType = "database"
        Provider = "sqlserver"
        ConnectionId = ""
        ' Parameters starts as an empty list because GetXmlFromRequestDetails enumerates it with
        ' no null check, so assigning Nothing later would make serialization throw.
        Parameters = New List(Of RequestParameter)()
        WebServiceType = "rest"
        WebServiceMethod = "GET"
        ' Both limits are read from the DataRequests operational settings each time an instance is
        ' constructed, so a settings change only shapes the defaults of instances created
        ' afterwards.
        MaxPages = OperationalSettings.GetInteger("DataRequests", "DefaultMaxPages", 25, 1, 25)
        SourceTimeoutSeconds = OperationalSettings.GetInteger("DataRequests", "DefaultSourceTimeoutSeconds", 300, 1, 300)
    End Sub
End Class
