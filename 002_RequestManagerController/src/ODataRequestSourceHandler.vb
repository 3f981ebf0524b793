' Pulls JSON pages from an HTTPS OData endpoint, optionally keeps only rows past a stored
' checkpoint, and hands the table to the request's tabular delivery. Execute validates the start
' URL and builds an HttpClient with redirects off, a timeout and configured headers.
' TabularJsonReader.ReadPaged gets a function that fetches and parses each page after ValidateUrl
' pins it to the start URL's host. The checkpoint is read before filtering and written only after
' delivery succeeds, so a failed delivery leaves the checkpoint unchanged.
Imports System.Net.Http
Imports System.Security
Imports Newtonsoft.Json.Linq

''' <summary>
''' OData source provider.
''' </summary>
Public Class ODataRequestSourceHandler
    Implements IRequestSourceHandler

    Public ReadOnly Property SourceType As String Implements IRequestSourceHandler.SourceType
        Get
            Return "odata"
        End Get
    End Property

    Public ReadOnly Property RequiresDatabaseConnection As Boolean Implements IRequestSourceHandler.RequiresDatabaseConnection
        Get
            Return False
        End Get
    End Property

    Public Function Execute(request As DataRequest, context As RequestExecutionContext) As Boolean Implements IRequestSourceHandler.Execute
        If request Is Nothing Then
            Throw New ArgumentNullException(NameOf(request))
        End If

        ' Passing Nothing as the host checks only for an absolute HTTPS URL. The host found here
        ' becomes the pin for every URL fetched later.
        Dim initialUri As Uri = ValidateUrl(request.ODataUrl, Nothing)
        ' Redirects are off, so a response cannot move a request to a host the check never saw.
        Using clientHandler As New HttpClientHandler With {.AllowAutoRedirect = False}
            Using client As New HttpClient(clientHandler)
                ' Any timeout below one second, zero or negative included, is raised to one
                ' second.
                client.Timeout = TimeSpan.FromSeconds(Math.Max(1, request.SourceTimeoutSeconds))
                AddHeaders(client, request.ODataHeaders)
                Dim pagedResult As Sources.PagedJsonResult = Sources.TabularJsonReader.ReadPaged(
                    request.ODataUrl,
                    Function(url)
                        ' Every URL fetched, the first included, must be HTTPS on the starting
                        ' host.
                        ValidateUrl(url, initialUri.Host)
                        Using response = client.GetAsync(url, context.CancellationToken).GetAwaiter().GetResult()
                            Dim body As String = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                            ' Any non-success status stops the whole read, with the status number
                            ' in the message, and the body is not parsed.
                            If Not response.IsSuccessStatusCode Then Throw New HttpRequestException("OData source returned HTTP " & CInt(response.StatusCode) & ".")
                            Return JObject.Parse(body)
                        End Using
                    End Function,
                    context.CancellationToken, request.MaxPages, Transformations.DataTransformationEngine.GetJsonPath(request.TransformationDefinition))

                ' The checkpoint is stored per request key and per incremental field name.
                Dim checkpointType As String = "odata-" & (request.IncrementalField & "")
                Dim initialValue As String = If(request.IncrementalEnabled, Sources.SourceCheckpointStore.Read(request.RequestKey, checkpointType), "")
                ' A blank stored checkpoint falls back to the configured initial value.
                If String.IsNullOrWhiteSpace(initialValue) Then initialValue = request.IncrementalInitialValue
                Dim stateValue As String = initialValue
                Dim filtered As DataSet = If(request.IncrementalEnabled, Sources.TabularJsonReader.FilterIncremental(pagedResult.Data, request.IncrementalField, initialValue, stateValue), pagedResult.Data)
                Dim executed As Boolean = request.ExecuteTabularSourceHandler(filtered)
                ' A blank value is never written, so an existing checkpoint is not cleared.
                If executed AndAlso request.IncrementalEnabled AndAlso Not String.IsNullOrWhiteSpace(stateValue) Then
                    Sources.SourceCheckpointStore.Write(request.RequestKey, checkpointType, stateValue)
                End If
                Return executed
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Headers come from a JSON object such as {"Accept":"application/json"}, with environment
    ''' variables expanded in the values. TryAddWithoutValidation returns False instead of throwing
    ''' for a header it cannot add.
    ''' </summary>
    Private Shared Sub AddHeaders(client As HttpClient, rawHeaders As String)
        If String.IsNullOrWhiteSpace(rawHeaders) Then Exit Sub
        For Each header In JObject.Parse(rawHeaders).Properties()
            client.DefaultRequestHeaders.TryAddWithoutValidation(header.Name, Environment.ExpandEnvironmentVariables(header.Value.ToString()))
        Next
    End Sub

    Private Shared Function ValidateUrl(value As String, expectedHost As String) As Uri
        Dim parsedUri As Uri = Nothing
        If Not Uri.TryCreate(value, UriKind.Absolute, parsedUri) OrElse Not parsedUri.Scheme.Equals(Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) OrElse
            (Not String.IsNullOrWhiteSpace(expectedHost) AndAlso Not parsedUri.Host.Equals(expectedHost, StringComparison.OrdinalIgnoreCase)) Then
            Throw New Security.SecurityException("OData URLs and pagination links must use HTTPS and remain on the configured host.")
        End If
        Return parsedUri
    End Function
End Class
