' Checks JSON delivery definitions and sends a request's generated data to each destination they
' list: email, a local folder, an HTTPS webhook, a Teams webhook, SFTP, SharePoint or OneDrive.
' ValidateDefinition runs when a definition is activated. Deliver runs it again, then sends
' control to one Deliver* routine per destination. Each routine builds its file through
' RequestAttachmentBuilder, names it with ResolveFileName and writes it under host, folder or
' environment-variable rules. Settings and environment variables are read on every call, and the
' class keeps no state besides two read-only lookup sets, so calls can come in any order.
Imports System.Data
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Output

    ''' <summary>
    ''' Shared-only helper whose public entry points are validation and delivery; everything else
    ''' serves a single destination kind.
    ''' </summary>
    Public NotInheritable Class ModularDeliveryService

        ''' <summary>
        ''' Case-insensitive set of destination types that pass validation; Deliver's Select Case
        ''' has a branch for each of these names.
        ''' </summary>
        Private Shared ReadOnly SupportedTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "email", "folder", "webhook", "sftp", "sharepoint", "onedrive", "teams"
        }

        ''' <summary>
        ''' Case-insensitive set of artifact formats accepted when a destination names one; a blank
        ''' format skips this check.
        ''' </summary>
        Private Shared ReadOnly SupportedFormats As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "csv", "xml", "json", "txt", "html", "xlsx", "pdf"
        }

        ''' <summary>
        ''' Private constructor so the class is used only through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Validates the persisted Delivery definition strictly. Unknown fields fail activation instead of being ignored.
        ''' </summary>
        Public Shared Sub ValidateDefinition(raw As String)
            ' A blank definition is valid, and Deliver treats it as a request for the legacy email
            ' path.
            If String.IsNullOrWhiteSpace(raw) Then Return
            ' The size limit comes from the Delivery operational settings, so oversized text is
            ' rejected before any JSON parsing.
            Dim maximumLength = OperationalSettings.GetInteger("Delivery", "MaximumDefinitionLengthBytes", 65536, 1024, 10485760)
            If raw.Length > maximumLength Then
                Throw New ArgumentException($"Destination definition exceeds the configured maximum of {maximumLength} bytes.")
            End If

            ' JObject.Parse throws on malformed JSON or on a root that is not an object, which
            ' also blocks activation.
            Dim root = JObject.Parse(raw)
            ' Only the top-level property "destinations" is allowed, matched in any letter case;
            ' any other name throws.
            For Each prop In root.Properties()
                If Not String.Equals(prop.Name, "destinations", StringComparison.OrdinalIgnoreCase) Then
                    Throw New ArgumentException($"Unsupported destination property '{prop.Name}'.")
                End If
            Next

            ' An object without a destinations array, or with an empty one, fails the check that
            ' follows.
            Dim definition = root.ToObject(Of DeliveryDefinition)()
            If definition?.Destinations Is Nothing OrElse definition.Destinations.Count = 0 Then
                Throw New ArgumentException("At least one destination is required.")
            End If
            ' The destination count limit is read from settings in the same way as the length
            ' limit.
            Dim maximumDestinations = OperationalSettings.GetInteger("Delivery", "MaximumDestinationsPerRequest", 20, 1, 1000)
            If definition.Destinations.Count > maximumDestinations Then
                Throw New ArgumentException($"A request cannot contain more than {maximumDestinations} destinations.")
            End If
            ' Each destination must pass its own type-specific checks, and the first failure
            ' throws.
            For Each destination In definition.Destinations
                ValidateDestination(destination)
            Next
        End Sub

        ''' <summary>
        ''' Reports whether the already-persisted definition contains one supported destination type.
        ''' Used by legacy delivery paths before they suppress an untouched, empty request.
        ''' </summary>
        Public Shared Function ContainsDestinationType(raw As String, destinationType As String) As Boolean
            ' Blank input returns False without validating, so a missing definition is never
            ' reported as containing a type.
            If String.IsNullOrWhiteSpace(raw) OrElse String.IsNullOrWhiteSpace(destinationType) Then
                Return False
            End If

            ' Validation runs first so that an invalid definition throws rather than silently
            ' returning False.
            ValidateDefinition(raw)
            ' The text is parsed again into the typed model, and the type is matched in any letter
            ' case without trimming.
            Return JsonConvert.DeserializeObject(Of DeliveryDefinition)(raw).
                Destinations.
                Any(Function(destination) String.Equals(destination.Type, destinationType, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Validates each email destination separately so default sender or recipient fields cannot let an incomplete rule pass activation and fail during a later change.
        ''' </summary>
        Public Shared Sub ValidateEmailDefaults(raw As String, mailFrom As String, mailTo As String, mailCc As String, mailBcc As String)
            ' Blank definitions skip these checks, because the legacy path sends mail with the
            ' standard fields as they are.
            If String.IsNullOrWhiteSpace(raw) Then Return
            ValidateDefinition(raw)
            Dim definition = JsonConvert.DeserializeObject(Of DeliveryDefinition)(raw)

            ' Only email destinations are checked; other types need no mail fields.
            For Each destination In definition.Destinations.
                Where(Function(item) String.Equals(item.Type, "email", StringComparison.OrdinalIgnoreCase))

                ' The destination's own sender wins, and the standard sender is used only when it
                ' is blank.
                If String.IsNullOrWhiteSpace(First(destination.MailFrom, mailFrom)) Then
                    Throw New ArgumentException("Each email destination requires a sender, either in the destination or in the standard mail fields.")
                End If

                ' A destination passes if any one of its three recipient fields or the three
                ' standard ones is non-blank. For example, a destination with only MailCc set
                ' passes even when every standard field is empty.
                If String.IsNullOrWhiteSpace(First(destination.MailTo, destination.MailCc, destination.MailBcc, mailTo, mailCc, mailBcc)) Then
                    Throw New ArgumentException("Each email destination requires at least one recipient, either in the destination or in the standard mail fields.")
                End If
            Next
        End Sub

        ''' <summary>
        ''' Delivers the generated request data to every configured destination.
        ''' </summary>
        Public Shared Function Deliver(raw As String, context As DeliveryContext) As Boolean
            ' A blank definition sends one email built only from the context fields and reports
            ' success.
            If context Is Nothing Then Throw New ArgumentNullException(NameOf(context))

            If String.IsNullOrWhiteSpace(raw) Then
                SendLegacyEmail(context)
                Return True
            End If

            ' Runs validation again at delivery time, so a definition that changed since
            ' activation still has to pass.
            ValidateDefinition(raw)
            Dim definition = JsonConvert.DeserializeObject(Of DeliveryDefinition)(raw)
            ' Counts rows across all tables. When Data is Nothing the condition is Nothing, which
            ' If treats as False, so the count is 0.
            Dim rowCount = If(context.Data?.Tables.Count > 0, context.Data.Tables.Cast(Of DataTable)().Sum(Function(table) table.Rows.Count), 0)

            For Each destination In definition.Destinations
                ' Cancellation is checked between destinations. A destination already running
                ' stops only where its own call receives the token.
                context.CancellationToken.ThrowIfCancellationRequested()
                ' When the result has no rows, a destination is skipped unless it sets
                ' DeliverWhenEmpty.
                If rowCount = 0 AndAlso Not destination.DeliverWhenEmpty Then Continue For

                ' Types were checked against SupportedTypes, so every value reaching here matches
                ' one branch. An exception from any destination stops the rest, and True is
                ' returned only after all of them finish.
                Select Case destination.Type.Trim().ToLowerInvariant()
                    Case "email"
                        DeliverEmail(destination, context)
                    Case "folder"
                        DeliverFolder(destination, context)
                    Case "webhook"
                        DeliverWebhook(destination, context, isTeams:=False)
                    Case "teams"
                        DeliverTeams(destination, context)
                    Case "sftp"
                        DeliverSftp(destination, context)
                    Case "sharepoint", "onedrive"
                        DeliverGraphFile(destination, context)
                End Select
            Next

            Return True
        End Function

        Private Shared Sub ValidateDestination(destination As DeliveryDestinationDefinition)
            ' The type must match a supported name exactly, ignoring letter case; a null type is
            ' treated as empty and rejected.
            If destination Is Nothing OrElse Not SupportedTypes.Contains(If(destination.Type, String.Empty)) Then
                Throw New ArgumentException("Destination type is missing or unsupported.")
            End If

            Select Case destination.Type.Trim().ToLowerInvariant()
                ' Teams skips the format check because DeliverTeams posts a text payload and
                ' builds no artifact.
                Case "teams"
                Case Else
                    ' A null format is treated as blank, so destinations may omit it and rely on
                    ' defaults later.
                    Dim requestedFormat = (If(destination.Format, String.Empty)).Trim()
                    If Not String.IsNullOrWhiteSpace(requestedFormat) AndAlso
                       Not SupportedFormats.Contains(requestedFormat) Then
                        Throw New ArgumentException($"Unsupported destination format '{requestedFormat}'.")
                    End If
            End Select

            ' Each block below adds the required fields for one type; types not named here need
            ' only a supported type and format.
            If destination.Type.Equals("folder", StringComparison.OrdinalIgnoreCase) AndAlso
                String.IsNullOrWhiteSpace(destination.Path) Then
                Throw New ArgumentException("Folder destination path is required.")
            End If

            If destination.Type.Equals("webhook", StringComparison.OrdinalIgnoreCase) AndAlso
                String.IsNullOrWhiteSpace(destination.Url) AndAlso
                String.IsNullOrWhiteSpace(destination.UrlEnvironmentVariable) Then
                Throw New ArgumentException("Webhook URL or URL environment variable is required.")
            End If

            ' Teams accepts only an environment-variable URL, never a literal Url, so its address
            ' is always resolved through RequireEnvironment.
            If destination.Type.Equals("teams", StringComparison.OrdinalIgnoreCase) AndAlso
                String.IsNullOrWhiteSpace(destination.UrlEnvironmentVariable) Then
                Throw New ArgumentException("Teams webhook URL must be supplied by an environment variable.")
            End If

            If destination.Type.Equals("sftp", StringComparison.OrdinalIgnoreCase) Then
                If String.IsNullOrWhiteSpace(destination.Host) OrElse
                   String.IsNullOrWhiteSpace(destination.Username) OrElse
                   String.IsNullOrWhiteSpace(destination.HostKeyFingerprint) OrElse
                   String.IsNullOrWhiteSpace(destination.Path) Then
                    Throw New ArgumentException("SFTP host, username, host-key fingerprint and remote path are required.")
                End If
                ' At least one SFTP credential source is required; DeliverSftp adds both when both
                ' are present.
                If String.IsNullOrWhiteSpace(destination.PasswordEnvironmentVariable) AndAlso
                   String.IsNullOrWhiteSpace(destination.PrivateKeyFile) Then
                    Throw New ArgumentException("SFTP authentication must use a password environment variable or a managed private-key file.")
                End If
            End If

            If destination.Type.Equals("sharepoint", StringComparison.OrdinalIgnoreCase) Then
                If String.IsNullOrWhiteSpace(destination.SiteId) OrElse
                   String.IsNullOrWhiteSpace(destination.DriveId) OrElse
                   String.IsNullOrWhiteSpace(destination.Path) Then
                    Throw New ArgumentException("SharePoint siteId, driveId and path are required.")
                End If
            End If

            If destination.Type.Equals("onedrive", StringComparison.OrdinalIgnoreCase) Then
                If String.IsNullOrWhiteSpace(destination.UserId) OrElse String.IsNullOrWhiteSpace(destination.Path) Then
                    Throw New ArgumentException("OneDrive userId and path are required.")
                End If
            End If

            ' Sensitive header values must be exactly one %NAME% reference. For example
            ' "%HOOK_KEY%" passes, while "Bearer %TOKEN%" or a literal key throws.
            If destination.Headers IsNot Nothing Then
                For Each header In destination.Headers
                    If IsSensitiveHeader(header.Key) AndAlso
                        Not System.Text.RegularExpressions.Regex.IsMatch(If(header.Value, String.Empty), "^%[^%]+%$") Then
                        Throw New ArgumentException($"Sensitive webhook header '{header.Key}' must use one environment variable.")
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Uses the context's default format. When it is blank, BuildArtifact returns Nothing and
        ''' the mail goes out with no attachment, a null body and empty name and type.
        ''' </summary>
        Private Shared Sub SendLegacyEmail(context As DeliveryContext)
            Dim attachment = BuildArtifact(context, context.DefaultFormat, Nothing)
            GlobalUtility.SendApplicationEmail(context.MailFrom, context.MailTo, context.MailCc, context.MailBcc,
                                               context.Subject, context.HtmlBody,
                                               attachment?.Item1, If(attachment Is Nothing, "", attachment.Item2), If(attachment Is Nothing, "", attachment.Item3))
        End Sub

        Private Shared Sub DeliverEmail(destination As DeliveryDestinationDefinition, context As DeliveryContext)
            ' If falls back only when Format is Nothing, so an empty-string format reaches
            ' BuildArtifact and the mail is sent without an attachment.
            Dim attachment = BuildArtifact(context, If(destination.Format, context.DefaultFormat), destination)
            ' Each mail field falls back to the context value on its own, so a destination can
            ' override just its recipients and keep the default sender.
            GlobalUtility.SendApplicationEmail(
                First(destination.MailFrom, context.MailFrom),
                First(destination.MailTo, context.MailTo),
                First(destination.MailCc, context.MailCc),
                First(destination.MailBcc, context.MailBcc),
                context.Subject, context.HtmlBody,
                attachment?.Item1, If(attachment Is Nothing, "", attachment.Item2), If(attachment Is Nothing, "", attachment.Item3))
        End Sub

        Private Shared Sub DeliverFolder(destination As DeliveryDestinationDefinition, context As DeliveryContext)
            ' The root is made absolute with exactly one trailing separator. Without that
            ' separator, a root of C:\Out would also prefix-match C:\Out2 in the check below.
            Dim root = System.IO.Path.GetFullPath(Environment.ExpandEnvironmentVariables(RequireSetting("Delivery/AllowedFolderRoot"))).
                TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
            ' Rooted paths and any ".." are rejected before combining, because Path.Combine would
            ' otherwise let a rooted path replace the root.
            If System.IO.Path.IsPathRooted(destination.Path) OrElse destination.Path.Contains("..") Then
                Throw New SecurityException("Folder destination must be relative to Delivery/AllowedFolderRoot.")
            End If

            ' After normalizing, the directory must still start with the root; this catches
            ' anything the text check above missed.
            Dim directory = System.IO.Path.GetFullPath(System.IO.Path.Combine(root, destination.Path)).
                TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
            If Not directory.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
                Throw New SecurityException("Folder destination escapes the allowed root.")
            End If
            System.IO.Directory.CreateDirectory(directory)

            Dim artifact = RequireArtifact(context, destination)
            Dim fileName = ResolveFileName(destination, context, artifact.Item2)
            Dim fullFileName = System.IO.Path.Combine(directory, fileName)
            ' Writing to a unique temporary name first means readers never see a partly written
            ' target file.
            Dim temporaryFile = fullFileName & "." & Guid.NewGuid().ToString("N") & ".tmp"

            ' This check runs before any bytes are written, so a refused overwrite leaves nothing
            ' behind.
            If System.IO.File.Exists(fullFileName) AndAlso Not destination.Overwrite Then
                Throw New System.IO.IOException("Destination file already exists: " & fileName)
            End If

            Try
                System.IO.File.WriteAllBytes(temporaryFile, artifact.Item1)
                ' File.Replace swaps an existing target in one step with no backup, and Move
                ' handles a new name.
                If System.IO.File.Exists(fullFileName) Then
                    System.IO.File.Replace(temporaryFile, fullFileName, Nothing)
                Else
                    System.IO.File.Move(temporaryFile, fullFileName)
                End If
            Finally
                ' Removes the temporary file if the write, replace or move failed partway; after a
                ' success it no longer exists.
                If System.IO.File.Exists(temporaryFile) Then System.IO.File.Delete(temporaryFile)
            End Try
        End Sub

        Private Shared Sub DeliverWebhook(destination As DeliveryDestinationDefinition, context As DeliveryContext, isTeams As Boolean)
            Dim rawUrl = ResolveUrl(destination)
            ' Query strings are allowed only when the URL comes from an environment variable; a
            ' literal Url with a query is refused.
            ValidateAllowedHttpUrl(rawUrl, allowQuery:=Not String.IsNullOrWhiteSpace(destination.UrlEnvironmentVariable))
            Dim artifact = RequireArtifact(context, destination)

            ' Redirects are disabled, so a 3xx response comes back as it is and, not being a
            ' success code, raises the exception below. The timeout setting is clamped to 1
            ' through 3600 seconds, with 100 when unset or unreadable.
            Using handler As New HttpClientHandler With {.AllowAutoRedirect = False},
                  client As New HttpClient(handler) With {.Timeout = TimeSpan.FromSeconds(ReadIntSetting("Delivery/HttpTimeoutSeconds", 100, 1, 3600))}
                Using request As New HttpRequestMessage(HttpMethod.Post, rawUrl)
                    request.Content = New ByteArrayContent(artifact.Item1)
                    request.Content.Headers.ContentType = New MediaTypeHeaderValue(artifact.Item3)
                    ' The request key and resolved filename are sent as fixed headers before the
                    ' configured headers are added.
                    request.Headers.TryAddWithoutValidation("X-RequestManager-RequestKey", context.RequestKey)
                    request.Headers.TryAddWithoutValidation("X-RequestManager-Filename", ResolveFileName(destination, context, artifact.Item2))
                    AddHeaders(request, destination.Headers)

                    ' Blocks the calling thread until the asynchronous send finishes; the token
                    ' also cancels the send itself.
                    Using response = client.SendAsync(request, context.CancellationToken).GetAwaiter().GetResult()
                        If Not response.IsSuccessStatusCode Then
                            Throw New HttpRequestException($"Webhook returned HTTP {CInt(response.StatusCode)}.")
                        End If
                    End Using
                End Using
            End Using
        End Sub

        Private Shared Sub DeliverTeams(destination As DeliveryDestinationDefinition, context As DeliveryContext)
            Dim rawUrl = ResolveUrl(destination)
            ' Teams always allows a query, because validation guarantees its URL came from an
            ' environment variable.
            ValidateAllowedHttpUrl(rawUrl, allowQuery:=True)

            ' Tags are stripped before entities are decoded, so escaped text such as "&lt;b&gt;"
            ' survives as "<b>". Text is capped at 20000 chars plus "…", so at most 20001.
            Dim bodyText = System.Text.RegularExpressions.Regex.Replace(If(context.HtmlBody, String.Empty), "<[^>]+>", " ")
            bodyText = System.Text.RegularExpressions.Regex.Replace(System.Net.WebUtility.HtmlDecode(bodyText), "\s+", " ").Trim()
            If bodyText.Length > 20000 Then bodyText = bodyText.Substring(0, 20000) & "…"

            ' The message is the subject, a line feed and the flattened body text, sent as a
            ' single "text" property.
            Dim payload = New JObject From {
                {"text", context.Subject & ChrW(10) & bodyText}
            }
            Dim bytes = System.Text.Encoding.UTF8.GetBytes(payload.ToString(Formatting.None))

            Using handler As New HttpClientHandler With {.AllowAutoRedirect = False},
                  client As New HttpClient(handler) With {.Timeout = TimeSpan.FromSeconds(ReadIntSetting("Delivery/HttpTimeoutSeconds", 100, 1, 3600))},
                  content As New ByteArrayContent(bytes)
                content.Headers.ContentType = New MediaTypeHeaderValue("application/json")
                Using response = client.PostAsync(rawUrl, content, context.CancellationToken).GetAwaiter().GetResult()
                    If Not response.IsSuccessStatusCode Then
                        Throw New HttpRequestException("Teams webhook returned HTTP " & CInt(response.StatusCode) & ".")
                    End If
                End Using
            End Using
        End Sub

        Private Shared Sub DeliverSftp(destination As DeliveryDestinationDefinition, context As DeliveryContext)
            ' The SFTP host must match the comma-separated Delivery/AllowedSftpHosts list; an
            ' empty list rejects every host.
            ValidateAllowedHost(destination.Host, ReadSetting("Delivery/AllowedSftpHosts"), "SFTP")
            Dim methods As New List(Of Renci.SshNet.AuthenticationMethod)
            ' A password comes only from a named environment variable and is never stored in the
            ' definition.
            If Not String.IsNullOrWhiteSpace(destination.PasswordEnvironmentVariable) Then
                methods.Add(New Renci.SshNet.PasswordAuthenticationMethod(destination.Username, RequireEnvironment(destination.PasswordEnvironmentVariable)))
            End If
            If Not String.IsNullOrWhiteSpace(destination.PrivateKeyFile) Then
                ' The key directory is built and checked the same way as the folder root: relative
                ' name, no "..", and the result must stay under the root.
                Dim keyRoot = System.IO.Path.GetFullPath(Environment.ExpandEnvironmentVariables(RequireSetting("Delivery/SftpPrivateKeyRoot"))).
                    TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
                If System.IO.Path.IsPathRooted(destination.PrivateKeyFile) OrElse destination.PrivateKeyFile.Contains("..") Then
                    Throw New SecurityException("SFTP private-key filename must be relative to the configured root.")
                End If
                Dim keyFile = System.IO.Path.GetFullPath(System.IO.Path.Combine(keyRoot, destination.PrivateKeyFile))
                If Not keyFile.StartsWith(keyRoot, StringComparison.OrdinalIgnoreCase) OrElse Not System.IO.File.Exists(keyFile) Then
                    Throw New System.IO.FileNotFoundException("SFTP private key was not found under the configured root.")
                End If
                ' A passphrase environment variable is optional; without one the key file is
                ' opened without a passphrase.
                Dim keySource = If(String.IsNullOrWhiteSpace(destination.PrivateKeyPassphraseEnvironmentVariable),
                    New Renci.SshNet.PrivateKeyFile(keyFile),
                    New Renci.SshNet.PrivateKeyFile(keyFile, RequireEnvironment(destination.PrivateKeyPassphraseEnvironmentVariable)))
                methods.Add(New Renci.SshNet.PrivateKeyAuthenticationMethod(destination.Username, keySource))
            End If
            ' A port of zero or below falls back to the standard SSH port 22.
            Dim connectionInfo As New Renci.SshNet.ConnectionInfo(destination.Host, If(destination.Port > 0, destination.Port, 22), destination.Username, methods.ToArray())

            Using client As New Renci.SshNet.SftpClient(connectionInfo)
                ' The server's host key is trusted only when its fingerprint matches the
                ' configured one, so Connect fails for any other server.
                AddHandler client.HostKeyReceived, Sub(sender, args)
                                                       args.CanTrust = FingerprintMatches(destination.HostKeyFingerprint, args.FingerPrint)
                                                   End Sub
                client.Connect()

                Dim artifact = RequireArtifact(context, destination)
                Dim remoteDirectory = NormalizeRemotePath(destination.Path)
                ' Creates each missing directory level first, because the upload and rename below
                ' need the full remote path to exist.
                EnsureRemoteDirectory(client, remoteDirectory)
                Dim fileName = ResolveFileName(destination, context, artifact.Item2)
                Dim remoteFile = remoteDirectory.TrimEnd("/"c) & "/" & fileName
                Dim temporaryFile = remoteFile & "." & Guid.NewGuid().ToString("N") & ".tmp"

                ' Refuses to overwrite before uploading, so a refused run leaves no temporary file
                ' on the server.
                If client.Exists(remoteFile) AndAlso Not destination.Overwrite Then
                    Throw New System.IO.IOException("SFTP destination file already exists.")
                End If

                Using stream As New System.IO.MemoryStream(artifact.Item1)
                    ' Uploads to a temporary name with overwrite allowed, then deletes any
                    ' existing target and renames. This is because the server's rename may fail
                    ' when the target already exists.
                    client.UploadFile(stream, temporaryFile, True)
                End Using
                If client.Exists(remoteFile) Then client.DeleteFile(remoteFile)
                client.RenameFile(temporaryFile, remoteFile)
                client.Disconnect()
            End Using
        End Sub

        Private Shared Sub DeliverGraphFile(destination As DeliveryDestinationDefinition, context As DeliveryContext)
            Dim artifact = RequireArtifact(context, destination)
            ' 4194304 bytes is 4 × 1024 × 1024, which caps this single PUT upload at 4 MiB.
            If artifact.Item1.Length > 4194304 Then
                Throw New InvalidOperationException("Direct Graph delivery is limited to 4 MB. Use a smaller result or another destination.")
            End If
            ' App-only credential built from tenant, client ID and a client secret that may be
            ' stored encrypted.
            Dim credential As New Azure.Identity.ClientSecretCredential(RequireSetting("MicrosoftGraph/TenantId"),
                                                                        RequireSetting("MicrosoftGraph/ClientId"),
                                                                        ReadGraphSecret())
            ' Requests a token for the Microsoft Graph default scope, which grants whatever
            ' application permissions the app registration holds.
            Dim token = credential.GetToken(New Azure.Core.TokenRequestContext({"https://graph.microsoft.com/.default"}), context.CancellationToken)
            Dim filePath = CombineGraphPath(destination.Path, ResolveFileName(destination, context, artifact.Item2))
            ' SharePoint addresses a drive by site and drive ID, while OneDrive addresses a user's
            ' drive. Both then use the same root-relative path and content endpoint.
            Dim requestUrl = If(destination.Type.Equals("sharepoint", StringComparison.OrdinalIgnoreCase),
                "https://graph.microsoft.com/v1.0/sites/" & Uri.EscapeDataString(destination.SiteId) & "/drives/" & Uri.EscapeDataString(destination.DriveId) & "/root:/" & filePath & ":/content",
                "https://graph.microsoft.com/v1.0/users/" & Uri.EscapeDataString(destination.UserId) & "/drive/root:/" & filePath & ":/content")

            Using handler As New HttpClientHandler With {.AllowAutoRedirect = False},
                client As New HttpClient(handler) With {.Timeout = TimeSpan.FromSeconds(ReadIntSetting("Delivery/HttpTimeoutSeconds", 100, 1, 3600))}
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", token.Token)
                Using content As New ByteArrayContent(artifact.Item1)
                    ' PUT to the content endpoint creates or replaces the file at that path;
                    ' Overwrite is not consulted on this path.
                    Using response = client.PutAsync(requestUrl, content, context.CancellationToken).GetAwaiter().GetResult()
                        If Not response.IsSuccessStatusCode Then
                            Throw New HttpRequestException("Microsoft Graph delivery returned HTTP " & CInt(response.StatusCode) & ".")
                        End If
                    End Using
                End Using
            End Using
        End Sub

        Private Shared Function RequireArtifact(context As DeliveryContext, destination As DeliveryDestinationDefinition) As Tuple(Of Byte(), String, String)
            ' The format falls back from the destination to the context default and then to
            ' "json", so an artifact is normally built even when none is configured.
            Dim result = BuildArtifact(context, First(destination.Format, context.DefaultFormat, "json"), destination)
            ' Throws when the builder returns Nothing, so callers can use the tuple without null
            ' checks.
            If result Is Nothing Then Throw New ArgumentException("A supported artifact format is required for destination '" & destination.Type & "'.")
            Return result
        End Function

        Private Shared Function BuildArtifact(context As DeliveryContext, format As String,
                                              destination As DeliveryDestinationDefinition) As Tuple(Of Byte(), String, String)
            ' A blank format means no artifact; only email paths accept that and send without an
            ' attachment.
            If String.IsNullOrWhiteSpace(format) Then Return Nothing
            ' The tuple holds the bytes, a generated filename and a content type, which callers
            ' use as Item1, Item2 and Item3.
            Return RequestAttachmentBuilder.Build(context.Data, format, context.Subject)
        End Function

        Private Shared Function ResolveFileName(destination As DeliveryDestinationDefinition, context As DeliveryContext, generated As String) As String
            Dim configured = If(destination?.FileName, String.Empty)
            ' With no configured name, only the final segment of the generated name is used.
            If String.IsNullOrWhiteSpace(configured) Then Return System.IO.Path.GetFileName(generated)

            ' Placeholders use local time and the request key and subject. For example
            ' "{requestKey}_{yyyyMMdd}.csv" with key R7 becomes R7_ followed by the 8-digit date
            ' and ".csv".
            configured = configured.Replace("{requestKey}", If(context.RequestKey, String.Empty)).
                                    Replace("{title}", If(context.Subject, String.Empty)).
                                    Replace("{yyyyMMdd}", DateTime.Now.ToString("yyyyMMdd")).
                                    Replace("{yyyy-MM-dd}", DateTime.Now.ToString("yyyy-MM-dd")).
                                    Replace("{HHmmss}", DateTime.Now.ToString("HHmmss"))
            ' Keeps only the final segment, so a configured "sub/{requestKey}.csv" with key R7
            ' ends up as "R7.csv".
            configured = System.IO.Path.GetFileName(configured)
            ' Each character invalid in a file name becomes "_", so the result can be joined to a
            ' directory without changing its meaning.
            For Each invalid In System.IO.Path.GetInvalidFileNameChars()
                configured = configured.Replace(invalid, "_"c)
            Next
            ' A name that is blank after all substitutions is rejected instead of writing a
            ' nameless file.
            If String.IsNullOrWhiteSpace(configured) Then
                Throw New ArgumentException("Destination filename is invalid.")
            End If
            Return configured
        End Function

        Private Shared Function ResolveUrl(destination As DeliveryDestinationDefinition) As String
            ' An environment-variable URL takes precedence over a literal Url when both are set.
            If Not String.IsNullOrWhiteSpace(destination.UrlEnvironmentVariable) Then
                Return RequireEnvironment(destination.UrlEnvironmentVariable)
            End If
            ' A literal Url may contain %NAME% references, which are expanded; names that are not
            ' set stay in the text unchanged.
            Return Environment.ExpandEnvironmentVariables(If(destination.Url, String.Empty))
        End Function

        Private Shared Sub ValidateAllowedHttpUrl(value As String, allowQuery As Boolean)
            Dim target As Uri = Nothing
            ' Requires an absolute https URL with no user:password part.
            If Not Uri.TryCreate(value, UriKind.Absolute, target) OrElse
               target.Scheme <> Uri.UriSchemeHttps OrElse
               Not String.IsNullOrWhiteSpace(target.UserInfo) Then
                Throw New SecurityException("Delivery URL must be absolute HTTPS without embedded credentials.")
            End If
            ' Query text is checked only for literal URLs; environment-variable URLs skip this
            ' check.
            If Not allowQuery AndAlso Not String.IsNullOrWhiteSpace(target.Query) Then
                Throw New SecurityException("Literal delivery URLs cannot contain query parameters. Store the complete URL in an environment variable when it contains a secret.")
            End If
            ' The host is checked only after the URL parses, using the HTTP allowlist setting.
            ValidateAllowedHost(target.Host, ReadSetting("Delivery/AllowedHttpHosts"), "HTTP")
        End Sub

        Private Shared Sub ValidateAllowedHost(host As String, rawAllowList As String, label As String)
            ' Splits a comma list and trims blanks. For example " a.example.com, ,*.example.net"
            ' gives two patterns.
            Dim allowed = (If(rawAllowList, String.Empty)).Split(","c).
                Select(Function(item) item.Trim()).
                Where(Function(item) item.Length > 0).
                ToList()
            If allowed.Count = 0 OrElse Not allowed.Any(Function(pattern) HostMatches(host, pattern)) Then
                Throw New SecurityException(label & " destination host is not in the IT allowlist.")
            End If
        End Sub

        Private Shared Function HostMatches(host As String, pattern As String) As Boolean
            ' A "*." pattern matches any subdomain but not the bare domain. For "*.example.com",
            ' "a.example.com" (13 chars) ends with ".example.com" and is longer than 12, so it
            ' matches; "example.com" does not.
            If pattern.StartsWith("*.") Then
                Return host.EndsWith(pattern.Substring(1), StringComparison.OrdinalIgnoreCase) AndAlso
                       host.Length > pattern.Length - 1
            End If
            ' Any other pattern must equal the host, ignoring letter case.
            Return host.Equals(pattern, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Sub AddHeaders(request As HttpRequestMessage, headers As Dictionary(Of String, String))
            If headers Is Nothing Then Return
            For Each header In headers
                ' Values are expanded like "%HOOK_KEY%", so sensitive headers read the real secret
                ' from the environment at send time.
                Dim value = Environment.ExpandEnvironmentVariables(If(header.Value, String.Empty))
                ' Names that request headers reject, such as content headers, are retried on the
                ' content; if both refuse, the header is dropped.
                If Not request.Headers.TryAddWithoutValidation(header.Key, value) Then
                    request.Content.Headers.TryAddWithoutValidation(header.Key, value)
                End If
            Next
        End Sub

        Private Shared Function IsSensitiveHeader(name As String) As Boolean
            ' The name is trimmed and lowercased before lookup, so " Authorization " counts as
            ' sensitive.
            Return {"authorization", "x-api-key", "api-key", "subscription-key", "ocp-apim-subscription-key"}.
                Contains((If(name, String.Empty)).Trim().ToLowerInvariant())
        End Function

        Private Shared Function FingerprintMatches(expected As String, actual As Byte()) As Boolean
            ' Strips every non-hex character and lowercases, so "AB:cd:12" becomes "abcd12".
            Dim normalized = System.Text.RegularExpressions.Regex.Replace(If(expected, String.Empty), "[^0-9A-Fa-f]", String.Empty).ToLowerInvariant()
            ' The received bytes become lowercase hex without dashes: {0xAB, 0xCD, 0x12} gives
            ' "abcd12", which matches the example above.
            Dim actualText = BitConverter.ToString(actual).Replace("-", String.Empty).ToLowerInvariant()
            If normalized.Length <> actualText.Length Then Return False

            ' Every character pair is XORed and ORed into one value, so the loop checks all
            ' positions however early a mismatch occurs.
            Dim difference = 0
            For index = 0 To normalized.Length - 1
                difference = difference Or (AscW(normalized(index)) Xor AscW(actualText(index)))
            Next
            Return difference = 0
        End Function

        Private Shared Function NormalizeRemotePath(value As String) As String
            ' Backslashes become forward slashes, so "\out\daily" is read as "/out/daily" and
            ' passes the absolute-path check.
            Dim path = (If(value, String.Empty)).Replace("\", "/")
            ' Only a whole ".." segment is rejected, so a name such as "a..b" is allowed.
            If Not path.StartsWith("/") OrElse path.Split("/"c).Any(Function(part) part = "..") Then
                Throw New SecurityException("SFTP remote path must be absolute and cannot contain '..'.")
            End If
            Return path
        End Function

        Private Shared Sub EnsureRemoteDirectory(client As Renci.SshNet.SftpClient, path As String)
            Dim current = String.Empty
            ' Walks the path from the top, so "/out/daily" checks "/out" and then "/out/daily",
            ' creating each one if missing.
            For Each part In path.Split("/"c).Where(Function(item) item.Length > 0)
                current &= "/" & part
                If Not client.Exists(current) Then client.CreateDirectory(current)
            Next
        End Sub

        Private Shared Function CombineGraphPath(folder As String, fileName As String) As String
            ' Joins folder and filename and drops empty segments, so "/Reports/Daily/" plus "a
            ' b.csv" becomes Reports, Daily and "a b.csv".
            Dim parts = ((If(folder, String.Empty)).Trim("/"c) & "/" & fileName).Split("/"c).
                Where(Function(part) part.Length > 0).
                ToArray()
            If parts.Any(Function(part) part = "..") Then Throw New SecurityException("Graph path cannot contain '..'.")
            ' Each segment is escaped separately so the slashes stay as separators; the example
            ' gives "Reports/Daily/a%20b.csv".
            Return String.Join("/", parts.Select(Function(part) Uri.EscapeDataString(part)))
        End Function

        Private Shared Function ReadGraphSecret() As String
            Dim value = RequireSetting("MicrosoftGraph/ClientSecret")
            ' The setting may hold either plain text or an encrypted value; only encrypted ones
            ' are decrypted.
            Return If(EncryptionHelper.IsEncrypted(value), EncryptionHelper.Decrypt(value), value)
        End Function

        Private Shared Function RequireEnvironment(name As String) As String
            ' The name must look like an identifier of 1 to 128 characters, so it cannot carry %
            ' signs or path text.
            If Not System.Text.RegularExpressions.Regex.IsMatch(If(name, String.Empty), "^[A-Za-z_][A-Za-z0-9_]{0,127}$") Then
                Throw New ArgumentException("Environment-variable name is invalid.")
            End If
            Dim value = Environment.GetEnvironmentVariable(name)
            ' An unset or whitespace-only value throws, naming the variable but not its value.
            If String.IsNullOrWhiteSpace(value) Then
                Throw New InvalidOperationException("Required service-account environment variable is not configured: " & name)
            End If
            Return value
        End Function

        Private Shared Function ReadSetting(path As String) As String
            Dim xml = Settings.GetConfigXML(path)
            ' A missing setting reads as an empty string rather than Nothing.
            Return If(xml?.Value, String.Empty)
        End Function

        Private Shared Function RequireSetting(path As String) As String
            Dim value = ReadSetting(path)
            ' Used for settings with no workable default, so a missing one stops delivery with the
            ' setting's path in the message.
            If String.IsNullOrWhiteSpace(value) Then Throw New InvalidOperationException(path & " must be configured by IT.")
            Return value
        End Function

        Private Shared Function ReadIntSetting(path As String, fallback As Integer, minimum As Integer, maximum As Integer) As Integer
            Dim value As Integer
            ' An unparsable value uses the fallback, and others are clamped. With 1 to 3600, "0"
            ' gives 1, "5000" gives 3600 and "abc" gives the fallback.
            If Not Integer.TryParse(ReadSetting(path), value) Then Return fallback
            Return Math.Max(minimum, Math.Min(maximum, value))
        End Function

        Private Shared Function First(ParamArray values As String()) As String
            ' Returns the first non-blank argument, or Nothing when all are blank.
            Return values.FirstOrDefault(Function(value) Not String.IsNullOrWhiteSpace(value))
        End Function

    End Class

End Namespace
