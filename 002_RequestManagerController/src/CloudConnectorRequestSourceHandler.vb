' Pulls tabular data from Microsoft Graph for one request. It reads tenant and client settings,
' decrypts the secret if it is stored encrypted, and gets a bearer token for the Graph default
' scope. It then pages through the resource, checking that every page URL is https on
' graph.microsoft.com. In incremental mode, a saved delta link replaces the resource as the start
' point. The new delta link is saved only after the tabular handler reports success.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security
Imports Azure.Core
Imports Azure.Identity
Imports Newtonsoft.Json.Linq

''' <summary>
''' Reads paginated Microsoft Graph data through Client Credentials flow.
''' </summary>
Public Class CloudConnectorRequestSourceHandler
    Implements IRequestSourceHandler

    Public ReadOnly Property SourceType As String Implements IRequestSourceHandler.SourceType
        Get
            Return "cloudconnector"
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

        ' A null resource becomes empty, so the whitespace check below rejects it instead of Trim
        ' failing.
        Dim resource As String = If(request.GraphResource, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(resource) Then
            Throw New InvalidOperationException("A Microsoft Graph resource is required.")
        End If

        Dim tenantId As String = ReadGraphSetting("TenantId")
        Dim clientId As String = ReadGraphSetting("ClientId")
        Dim clientSecret As String = ReadGraphSetting("ClientSecret")
        ' The configured secret may be plain or encrypted; only values recognised as encrypted go
        ' through Decrypt.
        If EncryptionHelper.IsEncrypted(clientSecret) Then
            clientSecret = EncryptionHelper.Decrypt(clientSecret)
        End If

        Dim graphCredential As New ClientSecretCredential(tenantId, clientId, clientSecret)
        ' The token is fetched once per Execute and sent with every page request.
        Dim graphAccessToken As AccessToken = graphCredential.GetToken(
            New TokenRequestContext({"https://graph.microsoft.com/.default"}),
            context.CancellationToken)

        Dim checkpointSource As String = "graph-delta"
        ' With incremental mode off, the checkpoint is empty and the run starts from the resource
        ' URL; with it on, a saved delta link is used as the start URL in place of the resource.
        Dim checkpoint As String = If(request.IncrementalEnabled,
            Sources.SourceCheckpointStore.Read(request.RequestKey, checkpointSource), String.Empty)
        Dim startUrl As String = If(String.IsNullOrWhiteSpace(checkpoint), NormalizeGraphUrl(resource), checkpoint)

        ' Redirects are disabled so a response cannot send the bearer token on to a URL that
        ' ValidateGraphUrl has not checked.
        Using handler As New HttpClientHandler() With {
            .AllowAutoRedirect = False
        }
            Dim httpClient As New HttpClient(handler)
            Try
                ' A SourceTimeoutSeconds of 0 or less becomes a one-second timeout; for example,
                ' -5 gives 1 second.
                httpClient.Timeout = TimeSpan.FromSeconds(Math.Max(1, request.SourceTimeoutSeconds))
                httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue(
                    "Bearer", graphAccessToken.Token)
                httpClient.DefaultRequestHeaders.Accept.Add(
                    New MediaTypeWithQualityHeaderValue("application/json"))
                Dim graphResult As Sources.PagedJsonResult = Sources.TabularJsonReader.ReadPaged(
                    startUrl,
                    Function(url As String)
                        ValidateGraphUrl(url)
                        Using response As HttpResponseMessage = httpClient.GetAsync(url, context.CancellationToken).GetAwaiter().GetResult()
                            Dim body As String = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                            If Not response.IsSuccessStatusCode Then
                                Throw New HttpRequestException($"Microsoft Graph returned HTTP {CInt(response.StatusCode)}.")
                            End If
                            Return JObject.Parse(body)
                        End Using
                    End Function, context.CancellationToken, request.MaxPages,
                    Transformations.DataTransformationEngine.GetJsonPath(request.TransformationDefinition))

                ' The checkpoint advances only when processing succeeds, so after a failed run the
                ' next incremental run starts again from the previous delta link.
                Dim processed As Boolean = request.ExecuteTabularSourceHandler(graphResult.Data)
                If processed AndAlso request.IncrementalEnabled AndAlso
                   Not String.IsNullOrWhiteSpace(graphResult.DeltaLink) Then
                    ValidateGraphUrl(graphResult.DeltaLink)
                    Sources.SourceCheckpointStore.Write(
                        request.RequestKey, checkpointSource, graphResult.DeltaLink)
                End If
                Return processed
            Finally
                httpClient?.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Reads MicrosoftGraph/&lt;key&gt; from configuration, and a missing node counts as empty.
    ''' When required, which is the default and the case for every caller here, an empty or
    ''' whitespace value throws.
    ''' </summary>
    Private Shared Function ReadGraphSetting(ByVal key As String, Optional ByVal required As Boolean = True) As String
        Dim value As String = Settings.GetConfigXML($"MicrosoftGraph/{key}")?.Value
        If value Is Nothing Then value = String.Empty
        If required AndAlso String.IsNullOrWhiteSpace(value) Then
            Throw New InvalidOperationException($"MicrosoftGraph/{key} must be configured by IT.")
        End If
        Return value
    End Function

    Private Shared Function NormalizeGraphUrl(ByVal resource As String) As String
        If Uri.IsWellFormedUriString(resource, UriKind.Absolute) Then
            ValidateGraphUrl(resource)
            Return resource
        End If
        Return $"https://graph.microsoft.com/v1.0/{resource.TrimStart("/"c)}"
    End Function

    ''' <summary>
    ''' The host must equal graph.microsoft.com exactly, ignoring case, so subdomains and other
    ''' hosts are rejected, as are relative or malformed URLs; any failure throws SecurityException.
    ''' </summary>
    Private Shared Sub ValidateGraphUrl(ByVal value As String)
        Dim graphUri As Uri = Nothing
        If Not Uri.TryCreate(value, UriKind.Absolute, graphUri) OrElse
           Not graphUri.Scheme.Equals(Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) OrElse
           Not graphUri.Host.Equals("graph.microsoft.com", StringComparison.OrdinalIgnoreCase) Then
            Throw New SecurityException("Microsoft Graph pagination URL must use https://graph.microsoft.com.")
        End If
    End Sub
End Class
