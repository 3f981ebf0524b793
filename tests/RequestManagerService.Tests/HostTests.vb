Imports System.Net.Sockets

' S1: start and stop (under mono-service and in-process), degraded mode, the key file check, body
' size and CORS.
Public Class HostTests
    <Fact>
    Public Async Function S1_RunsUnderMonoServiceFromItsBuildOutput() As Task
        ' Each run copies the build into its own temporary folder, named by a GUID without dashes,
        ' so files from earlier runs never mix in; the Finally block deletes this folder at the
        ' end.
        Dim folder = Path.Combine(Path.GetTempPath(), "rm-service-" & Guid.NewGuid().ToString("N"))
        ' FindUp climbs from the test output to the folder holding the service project, then takes
        ' its Debug net48 build output, so that build must exist before this test runs.
        Dim output = Path.GetFullPath(Path.Combine(FindUp("003_RequestManagerService"), "src", "bin", "Debug", "net48"))
        ' WaitForExit lets the recursive copy finish before Config is overwritten below; starting
        ' "cp" needs a Unix-like host.
        Process.Start("cp", "-r """ & output & """ """ & folder & """").WaitForExit()
        ' The shipped Config, not what earlier runs left in the output.
        For Each template In Directory.GetFiles(Path.Combine(FindUp("003_RequestManagerService"), "src", "Config"))
            ' Overwriting with True replaces any Config file that came along with the build
            ' output.
            File.Copy(template, Path.Combine(folder, "Config", Path.GetFileName(template)), True)
        Next
        Dim settings = Path.Combine(folder, "Config", "Settings.xml")
        ' Replace only matches the exact text of the shipped Port setting; if Settings.xml held
        ' another value, the port would stay unchanged and the wait loop below would never
        ' connect. Port 9102 stays clear of the in-process hosts on 9101.
        File.WriteAllText(settings, File.ReadAllText(settings).Replace("key=""Port"" value=""9001""", "key=""Port"" value=""9102"""))
        ' A 40-character key file lets the start pass the key file check, which refuses a missing
        ' or too short file (see S1_MissingEncryptionKeyFileStopsTheStart).
        File.WriteAllText(Path.Combine(folder, "encryption.key"), New String("k"c, 40))
        ' --no-daemon keeps the service in this child process, so service.Id is the process that
        ' gets signalled later; -d sets its working folder and -l puts the lock file inside the
        ' temporary folder.
        Dim start As New ProcessStartInfo("mono-service", "--no-daemon -d:" & folder & " -l:" & folder & "/service.lock " & folder & "/RequestManagerService.exe") With {.UseShellExecute = False}
        ' MONO_IOMAP=all makes Mono tolerate differences of case and path separators in file
        ' names.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using service = Process.Start(start), http As New HttpClient(New HttpClientHandler With {.UseProxy = False}) With {.BaseAddress = New Uri("http://127.0.0.1:9102/")}
            Try
                Dim status As String = Nothing
                ' Polls up to 60 times, 500 ms apart, for about 30 seconds of start-up; a refused
                ' connection raises HttpRequestException, which is swallowed so the loop can
                ' retry.
                For attempt = 1 To 60
                    Try
                        status = Await http.GetStringAsync("administration/version/status")
                        Exit For
                    Catch ex As HttpRequestException
                    End Try
                    Await Task.Delay(500)
                Next
                ' If every attempt failed, status is still Nothing and this assertion fails.
                Assert.Contains("""licenseState"":""demo""", status)

                ' Mono's listener answers a POST without a length itself; the service lives on.
                Using client As New TcpClient("127.0.0.1", 9102), stream = client.GetStream()
                    ' A raw socket is used because HttpClient always adds a Content-Length; this
                    ' POST has none and no body, and the listener should answer with status 411.
                    Dim raw = Encoding.ASCII.GetBytes("POST /controller/action?mode=stop HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & "X-Current-User: admin" & vbCrLf & vbCrLf)
                    stream.Write(raw, 0, raw.Length)
                    ' 256 bytes are enough for the status line, which comes first even if one Read
                    ' returns only part of the response.
                    Dim buffer(255) As Byte
                    Assert.Contains("411", Encoding.ASCII.GetString(buffer, 0, stream.Read(buffer, 0, buffer.Length)))
                End Using
                ' After a pause, IsRunning must still be True, which shows that the stop action in
                ' the rejected request was never carried out.
                Await Task.Delay(1000)
                Assert.True(CBool(JObject.Parse(Await http.GetStringAsync("controller/status"))("IsRunning")))

                ' SIGTERM is how the service is stopped under mono-service; the process must then
                ' exit within 30 seconds.
                Process.Start("kill", "-TERM " & service.Id).WaitForExit()
                Assert.True(service.WaitForExit(30000))
            Finally
                ' Runs even when an assertion failed, so the process does not keep port 9102 and
                ' the folder can be deleted.
                If Not service.HasExited Then service.Kill()
                Directory.Delete(folder, True)
            End Try
        End Using
    End Function

    <Fact>
    Public Sub S1_OnlyLoopbackOrListedClientsAreTrusted()
        ' Loopback is all a test can reach over HTTP, so the rule is called on contexts of its own.
        Dim rule = GetType(RequestManager.Service.Startup).GetMethod("IsTrustedClient", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        ' Each call builds a bare OwinContext with only RemoteIpAddress set and invokes the
        ' private static rule through reflection, passing Nothing as its target.
        Dim isTrusted As Func(Of String, Boolean) = Function(address)
                                                        Dim ctx As New Microsoft.Owin.OwinContext()
                                                        ctx.Request.RemoteIpAddress = address
                                                        Return CBool(rule.Invoke(Nothing, {ctx}))
                                                    End Function
        ' The host is never started: its constructor resets Settings.xml, and SetSetting reloads
        ' the controller settings that the rule reads.
        Using host As New ServiceTestHost(Port)
            ' By default only loopback passes, and a string that is not an address is refused.
            Assert.Equal({True, False, False}, {"127.0.0.1", "192.0.2.10", "not an address"}.Select(isTrusted))
            host.SetSetting("RequestWorker", "AllowRemoteControllerClients", "true")
            ' With remote clients allowed and no list, any address passes.
            Assert.True(isTrusted("192.0.2.10"))
            host.SetSetting("RequestWorker", "AllowedControllerClientIPs", "192.0.2.11; 192.0.2.12")
            Assert.Equal({False, True}, {"192.0.2.10", "192.0.2.12"}.Select(isTrusted))
        End Using
    End Sub

    ''' <summary>
    ''' Walks up from the test output until a parent holds a folder called name, and returns that
    ''' folder's full path.
    ''' </summary>
    Private Shared Function FindUp(name As String) As String
        Dim folder = New DirectoryInfo(ServiceTestHost.BaseDirectory)
        While Not Directory.Exists(Path.Combine(folder.FullName, name))
            folder = folder.Parent
        End While
        Return Path.Combine(folder.FullName, name)
    End Function

    <Fact>
    Public Async Function S1_StartsListensAndStopsFreeingThePort() As Task
        ' The default configuration is the shipped one: demo license and the XML provider.
        Using host = StartHost(), http = host.Client()
            Dim version = JObject.Parse((Await Send(http, "GET", "administration/version/status")).Body)
            ' CStr turns the JSON boolean into "True", so all three values can be compared as
            ' strings in one assertion.
            Assert.Equal({"demo", "xml", "True"}, {CStr(version("licenseState")), CStr(version("configuredProvider")), CStr(version("configurationValid"))})
            host.Stop()
            ' Once stopped, the port must refuse connections, and starting again on the same port
            ' must succeed, which shows the listener was released.
            Await Assert.ThrowsAnyAsync(Of HttpRequestException)(Function() http.GetAsync("administration/version/status"))
            host.Start()
            Assert.Equal(200, (Await Send(http, "GET", "controller/status")).Status)
        End Using
    End Function

    <Fact>
    Public Async Function S1_ConfigurationErrorGivesDegradedModeWithVersionStatusOnly() As Task
        ' The provider is set before Start; in demo mode only XML is accepted, but the host still
        ' starts, in degraded mode.
        Using host = StartHost(Sub(h) h.SetSetting("DataProvider", "ProviderType", "sql")), http = host.Client()
            Dim version = JObject.Parse((Await Send(http, "GET", "administration/version/status")).Body)
            Assert.Equal("INCOMPATIBLE_DATA_PROVIDER", CStr(version("configurationErrorCode")))
            Assert.Equal("Demo mode only supports the XML data provider. Install a valid license before using SQL or PostgreSQL.", CStr(version("configurationErrorMessage")))
            Dim requests = Await Send(http, "GET", "requests")
            ' Version status still answers, while the other routes return 503 with the error code
            ' in the body.
            Assert.Equal(503, requests.Status)
            Assert.Equal("INCOMPATIBLE_DATA_PROVIDER", CStr(JObject.Parse(requests.Body)("error")))
        End Using
    End Function

    <Fact>
    Public Sub S1_MissingEncryptionKeyFileStopsTheStart()
        Using host As New ServiceTestHost(Port)
            host.SetSetting("Security", "EncryptionKeyFilePath", "no-such-dir/encryption.key")
            ' The configured key path is checked in Start; ServiceTestHost.Start only creates its
            ' own default KeyFilePath.
            Assert.Throws(Of FileNotFoundException)(Sub() host.Start())
        End Using
        Using host As New ServiceTestHost(Port)
            File.WriteAllText(Path.Combine(ServiceTestHost.BaseDirectory, "short.key"), "too short")
            host.SetSetting("Security", "EncryptionKeyFilePath", "short.key")
            ' A key file that exists but holds only 9 characters fails with InvalidDataException
            ' instead.
            Assert.Throws(Of InvalidDataException)(Sub() host.Start())
        End Using
    End Sub

    <Fact>
    Public Async Function S1_BodyOverTheLimitIs413AndCorsAllowsOnlyKnownOrigins() As Task
        Using host = StartHost(Sub(h)
                                   h.SetSetting("Service", "MaxRequestBodyBytes", "2048")
                                   h.SetSetting("RequestWorker", "AllowedOrigins", "https://portal.example.org")
                               End Sub), http = host.Client()
            ' 4096 bytes exceed the 2048-byte limit and get a plain-text 413.
            Dim tooLarge = Await Send(http, "POST", "requests/create", New String("x"c, 4096))
            Assert.Equal((413, "Request body too large"), tooLarge)
            ' 2000 spaces stay under the limit and reach the handler, which answers 400; this
            ' shows the 413 above came from the size limit.
            Assert.Equal(400, (Await Send(http, "POST", "requests/create", New String(" "c, 2000))).Status)

            For Each origin In {"https://portal.example.org", "http://localhost:5080", "https://other.example.org"}
                Using preflight As New HttpRequestMessage(HttpMethod.Options, "requests")
                    preflight.Headers.Add("Origin", origin)
                    preflight.Headers.Add("Access-Control-Request-Method", "GET")
                    Using response = Await http.SendAsync(preflight)
                        Dim allowed As IEnumerable(Of String) = Nothing
                        response.Headers.TryGetValues("Access-Control-Allow-Origin", allowed)
                        ' Single() also checks that an allowed origin is echoed exactly once.
                        Assert.Equal(If(origin.Contains("other"), Nothing, origin), allowed?.Single())
                    End Using
                End Using
            Next
        End Using
    End Function
End Class
