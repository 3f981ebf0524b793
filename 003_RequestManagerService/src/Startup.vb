' Builds an OWIN pipeline with two stages. First, a CORS layer builds a policy for each request
' from origins read once from configuration. Then a final handler sets response headers and
' rejects, in order, untrusted clients (403), oversized declared bodies (413) and a missing worker
' (503). Any other request goes to the router with the shared worker. The worker lives in a shared
' field, so SetWorker must run before requests arrive or they all get 503.
Imports System.Net
Imports System.Threading.Tasks
Imports System.Web.Cors
Imports Microsoft.Owin
Imports Microsoft.Owin.Cors
Imports Owin

Imports RequestManager.Controller

Public Class Startup

    ''' <summary>
    ''' Shared by every Startup instance; stays Nothing until SetWorker runs.
    ''' </summary>
    Shared sharedWorker As IRequestWorker

    Public Sub New()
        Logger.InitLogger()
    End Sub

    Public Shared Sub SetWorker(worker As IRequestWorker)
        sharedWorker = worker
    End Sub


    Public Sub Configuration(app As IAppBuilder)
        ' The resolver closure captures this list, so origins are read only at configuration time.
        Dim allowedOrigins As List(Of String) = New List(Of String)

        ' Try to add additional origins from the configuration
        Try
        ' The value is split on semicolons, trimmed and stripped of blanks, so " a.com ; ;b.com"
        ' gives "a.com" and "b.com"; any failure while reading it is swallowed and leaves the list
        ' as built so far.
        Dim originValue = RequestManager.Controller.Settings.GetConfigXML("RequestWorker/AllowedOrigins")?.Value
        If Not String.IsNullOrWhiteSpace(originValue) Then
            For Each origin In originValue.Split(";"c)
                Dim trimmedOrigin As String = origin.Trim()
                If Not String.IsNullOrWhiteSpace(trimmedOrigin) Then
                    allowedOrigins.Add(trimmedOrigin)
                End If
            Next
        End If
        Catch ex As Exception

        End Try

        Dim corsProvider As New CorsPolicyProvider()
        corsProvider.PolicyResolver =
            Function(req As IOwinRequest) As Task(Of CorsPolicy)
                ' Build a policy for every request (dynamic per-origin decision)
                Dim policy As New CorsPolicy()
                policy.AllowAnyHeader = True
                policy.AllowAnyMethod = True
                ' Credentials are advertised only when at least one origin is configured.
                policy.SupportsCredentials = allowedOrigins.Count > 0

                ' The empty default stays if reading the header throws.
                Dim requestOrigin As String = ""

                Try
                    requestOrigin = req.Headers.Get("Origin")
                Catch ex As Exception

                End Try

                If CorsOriginValidator.IsAllowed(requestOrigin, req.Uri, allowedOrigins) Then
                    ' If the validator rejects the origin, Origins stays empty and that request
                    ' gets no cross-origin grant.
                    policy.Origins.Add(requestOrigin.Trim())
                End If

                ' The policy is built synchronously, so it is wrapped in a completed task.
                Return Task.FromResult(policy)
            End Function

        ' Register the provider with the CORS options
        app.UseCors(New CorsOptions() With {.PolicyProvider = corsProvider})

        ' One router instance serves every request.
        Dim router As New RequestRouter()
        app.Run(
            Function(ctx As IOwinContext) As Task
                ' Defense-in-depth response headers
                ctx.Response.Headers.Set("X-Content-Type-Options", "nosniff")
                ctx.Response.Headers.Set("X-Frame-Options", "DENY")
                ctx.Response.Headers.Set("X-XSS-Protection", "1; mode=block")
                ctx.Response.Headers.Set("Cache-Control", "no-store")
                ctx.Response.Headers.Set("Referrer-Policy", "strict-origin-when-cross-origin")

                ' The headers above are already set, so rejected responses carry them too.
                If Not IsTrustedClient(ctx) Then
                    ctx.Response.StatusCode = 403
                    Return ctx.Response.WriteAsync("Forbidden")
                End If

                ' Enforce a maximum request body size based on the Content-Length header
                Dim contentLength As String = ctx.Request.Headers.Get("Content-Length")
                If Not String.IsNullOrEmpty(contentLength) Then
                    Dim bodyBytes As Long
                    ' The limit is read on every request: 1048576 bytes by default, with 1024 and
                    ' 1073741824 passed as bounds.
                    Dim maxBodyBytes As Long = OperationalSettings.GetLong("Service", "MaxRequestBodyBytes", 1048576L, 1024L, 1073741824L)
                    ' Only the declared length is checked; a missing or non-numeric header passes,
                    ' while 2000000 against the default gets 413.
                    If Long.TryParse(contentLength, bodyBytes) AndAlso bodyBytes > maxBodyBytes Then
                        ctx.Response.StatusCode = 413
                        Return ctx.Response.WriteAsync("Request body too large")
                    End If
                End If

                If sharedWorker Is Nothing Then
                    ctx.Response.StatusCode = 503
                    Return ctx.Response.WriteAsync("Worker not available")
                End If

                ' The router's task completes the response.
                Return router.Route(ctx, sharedWorker)
            End Function
        )
    End Sub

    ''' <summary>
    ''' Rules in order: an unparseable address is refused and loopback is accepted. Remote clients
    ''' are refused unless enabled, which they are not by default. Once enabled, an empty allow-list
    ''' accepts any address; otherwise an exact match is needed.
    ''' </summary>
    Private Shared Function IsTrustedClient(ctx As IOwinContext) As Boolean
        Dim remoteIp As String = ""
        If ctx IsNot Nothing AndAlso ctx.Request IsNot Nothing Then
            remoteIp = ctx.Request.RemoteIpAddress
        Else
            remoteIp = Nothing
        End If

        ' Nothing becomes empty, so TryParse fails and the client is refused.
        If remoteIp Is Nothing Then
            remoteIp = ""
        End If

        Dim remoteAddress As IPAddress = Nothing
        If Not IPAddress.TryParse(remoteIp, remoteAddress) Then
            Return False
        End If

        If IPAddress.IsLoopback(remoteAddress) Then
            Return True
        End If

        If Not GetBooleanConfig("RequestWorker-AllowRemoteControllerClients", False) Then
            Return False
        End If

        Dim allowedClients As String = GetStringConfig("RequestWorker-AllowedControllerClientIPs", "")
        If String.IsNullOrWhiteSpace(allowedClients) Then
            Return True
        End If

        For Each allowedValue In allowedClients.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim allowedAddress As IPAddress = Nothing
            If IPAddress.TryParse(allowedValue.Trim(), allowedAddress) AndAlso allowedAddress.Equals(remoteAddress) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns the default when the value is missing, not "true"/"false" (any case), or the lookup
    ''' throws.
    ''' </summary>
    Private Shared Function GetBooleanConfig(path As String, defaultValue As Boolean) As Boolean
        Try
            Dim value As Boolean
            If Boolean.TryParse(RequestManager.Controller.Settings.GetConfigXML(path)?.Value, value) Then
                Return value
            End If
        Catch ex As Exception
        End Try

        Return defaultValue
    End Function

    ''' <summary>
    ''' Returns the trimmed value, or the default when it is blank, missing or the lookup throws.
    ''' </summary>
    Private Shared Function GetStringConfig(path As String, defaultValue As String) As String
        Try
            Dim value As String = RequestManager.Controller.Settings.GetConfigXML(path)?.Value
            If Not String.IsNullOrWhiteSpace(value) Then
                Return value.Trim()
            End If
        Catch ex As Exception
        End Try

        Return defaultValue
    End Function

End Class
