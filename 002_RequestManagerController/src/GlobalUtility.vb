''' <summary>
''' Holds the controller's shared helpers. It finds the XML configuration folder, reads SMTP options
''' through Settings, sends application mail, and sends error alert emails that suppress duplicates,
''' with a few validation and formatting helpers besides. The config folder is resolved on the first
''' read of XmlConfigDirectory and cached in a shared field. An alert passes through
''' ShouldSendAlertEmail, NormalizeAlertContext, BuildServiceAlertKey and
''' TryBeginServiceAlertWindow, and a background task then builds the HTML body and calls
''' SendApplicationEmail. The lock-guarded dictionary of last-sent times links the window methods. A
''' skipped or failed send releases its key, so the next identical alert is not held back.
''' </summary>
Public Class GlobalUtility
    ''' <summary>
    ''' Cached config folder, always ending in a backslash once set; an empty value means it has not
    ''' been resolved yet.
    ''' </summary>
    Private Shared psXmlConfigDir As String = String.Empty
    Private Shared ReadOnly serviceAlertLock As New Object()
    ''' <summary>
    ''' Maps each alert key to the UTC time it was last accepted for sending; the case-insensitive
    ''' comparer makes keys that differ only in letter case count as duplicates.
    ''' </summary>
    Private Shared ReadOnly serviceAlertLastSent As New Dictionary(Of String, DateTime)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Resolve the XML config directory from App.config or run-time fallbacks.
    ''' </summary>
    Public Shared ReadOnly Property XmlConfigDirectory() As String
        Get
            ' Resolution runs only while the cache is empty, so later reads return the stored
            ' folder without touching the file system.
            If psXmlConfigDir = String.Empty Then
                Dim lsConfiguredPath As String = String.Empty
                ' The folder is completed in a local and published last, so another thread
                ' never sees it without its trailing backslash.
                Dim lsConfigDir As String

                Try
                    ' A failure reading App.config, such as a malformed configuration section, is
                    ' treated the same as having no SettingsDirectory entry.
                    lsConfiguredPath = System.Configuration.ConfigurationManager.AppSettings("SettingsDirectory")
                    If Not String.IsNullOrWhiteSpace(lsConfiguredPath) Then
                        lsConfiguredPath = lsConfiguredPath.Trim()
                    End If
                Catch
                    lsConfiguredPath = String.Empty
                End Try

                ' With no configured path, BaseDirectory\XmlConfig wins as long as it already
                ' holds Settings.xml; otherwise the wider candidate search runs.
                If String.IsNullOrWhiteSpace(lsConfiguredPath) Then
                    Dim lsDefaultConfigDir As String = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "XmlConfig")
                    If IO.File.Exists(IO.Path.Combine(lsDefaultConfigDir, "Settings.xml")) Then
                        lsConfigDir = lsDefaultConfigDir
                    Else
                        lsConfigDir = ResolveConfigDirectory(String.Empty)
                    End If
                Else
                    ' A configured path is still checked for Settings.xml; another folder can
                    ' replace it when it lacks that file.
                    lsConfigDir = ResolveConfigDirectory(lsConfiguredPath)
                End If

                ' The trailing backslash lets callers append file names directly, for example
                ' "C:\App\Config" becomes "C:\App\Config\".
                If Not lsConfigDir.EndsWith("\") Then
                    lsConfigDir = lsConfigDir & "\"
                End If

                ' Creating the folder means the returned path exists even when the search found no
                ' Settings.xml and fell back to a default location.
                If Not IO.Directory.Exists(lsConfigDir) Then
                    IO.Directory.CreateDirectory(lsConfigDir)
                End If
                psXmlConfigDir = lsConfigDir

            End If

            Return psXmlConfigDir

        End Get
    End Property

    ''' <summary>
    ''' Builds an ordered list of candidate folders and returns the first that contains
    ''' Settings.xml. The order is: the configured path, BaseDirectory\Config, the current
    ''' directory's Config, the assembly folder's Config, then folders found by walking up from
    ''' BaseDirectory.
    ''' </summary>
    Private Shared Function ResolveConfigDirectory(ByVal configuredPath As String) As String
        Dim loCandidates As New List(Of String)

        If Not String.IsNullOrWhiteSpace(configuredPath) Then
            loCandidates.Add(configuredPath)
        End If

        loCandidates.Add(IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "Config"))
        ' The process working directory can differ from BaseDirectory, for example when the
        ' program is launched from another folder, so both are tried.
        loCandidates.Add(IO.Path.Combine(My.Computer.FileSystem.CurrentDirectory, "Config"))

        Dim lsAssemblyLocation As String = String.Empty
        Try
            ' Assembly.Location can be empty or fail to resolve; in that case the catch and the
            ' blank check below drop this candidate.
            lsAssemblyLocation = IO.Path.GetDirectoryName(GetType(GlobalUtility).Assembly.Location)
        Catch
        End Try
        If Not String.IsNullOrWhiteSpace(lsAssemblyLocation) Then
            loCandidates.Add(IO.Path.Combine(lsAssemblyLocation, "Config"))
        End If

        Dim lsCursor As String = System.AppDomain.CurrentDomain.BaseDirectory
        ' Walks up to seven levels starting at BaseDirectory itself and tries Config and
        ' RequestManager.Controller\Config at each level. For example, starting from bin\Debug\,
        ' the project folder and its parent are reached. The level-0 Config entry repeats an
        ' earlier candidate and is removed by Distinct.
        For lnLevel As Integer = 0 To 6
            If String.IsNullOrWhiteSpace(lsCursor) Then
                Exit For
            End If

            loCandidates.Add(IO.Path.Combine(lsCursor, "Config"))
            loCandidates.Add(IO.Path.Combine(lsCursor, "RequestManager.Controller", "Config"))

            Try
                ' GetParent returns Nothing at a drive root; the null-conditional then yields
                ' Nothing and the next pass exits the loop.
                lsCursor = IO.Directory.GetParent(lsCursor)?.FullName
            Catch
                Exit For
            End Try
        Next

        ' Blank entries are dropped and case-insensitive duplicates removed while the first
        ' occurrence keeps its place, so the priority order above is preserved.
        For Each lsPath As String In loCandidates _
            .Where(Function(pdPath As String) Not String.IsNullOrWhiteSpace(pdPath)) _
            .Distinct(StringComparer.OrdinalIgnoreCase)
            ' A candidate that throws, for example because of invalid path characters or denied
            ' access, is skipped rather than ending the search.
            Try
                If IO.Directory.Exists(lsPath) AndAlso IO.File.Exists(IO.Path.Combine(lsPath, "Settings.xml")) Then
                    ' The warning is written only when a configured path existed and a different
                    ' folder won. Trailing backslashes and case are ignored, so "C:\Cfg\" and
                    ' "c:\cfg" count as the same folder.
                    If Not String.IsNullOrWhiteSpace(configuredPath) _
                        AndAlso Not String.Equals(lsPath.TrimEnd("\"c), configuredPath.TrimEnd("\"c), StringComparison.OrdinalIgnoreCase) Then
                        Logger.Log.Warn(String.Format("AdministrationManager: Config path [{0}] unavailable. Using [{1}] instead.", configuredPath, lsPath))
                    End If
                    Return lsPath
                End If
            Catch
            End Try
        Next

        ' When no candidate holds Settings.xml, the configured path is returned as given even if
        ' it does not exist; XmlConfigDirectory then creates it.
        If Not String.IsNullOrWhiteSpace(configuredPath) Then
            Return configuredPath
        End If

        ' Last resort when nothing is configured and nothing was found.
        Return IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "Config")

    End Function

    ''' <summary>
    ''' Get smtp mailserver from settings
    ''' </summary>
    ''' <returns>String</returns>
    ''' <remarks>Settings /Email/SmtpServer</remarks>
    Public Shared ReadOnly Property SmtpMailServer() As String
        Get
            ' Read from Settings on every access, with no caching here; only trailing whitespace
            ' is removed.
            Return Settings.GetConfigXML("Email/SmtpServer").Value.TrimEnd
        End Get
    End Property

    ''' <summary>
    ''' Get smtp port for mailserver from settings
    ''' </summary>
    ''' <returns>String, Settings /Email/PortNo</returns>
    ''' <remarks>Settings /Email/PortNo</remarks>
    Public Shared ReadOnly Property SmtpMailPort() As String
        Get
            ' Kept as text; SendApplicationEmail converts it with CInt, so a non-numeric value
            ' fails at send time.
            Return Settings.GetConfigXML("Email/PortNo").Value.TrimEnd
        End Get
    End Property

    ''' <summary>
    ''' This properties indicates if the smtp server needs to authenticate of if default credentials can be used.
    ''' </summary>
    ''' <returns>Boolean from Settings Email/UseDefaultCredentials </returns>
    Public Shared ReadOnly Property UseDefaultCredentials() As Boolean
        Get
            Dim lbReturn As Boolean = False
            ' Any value other than "true" or "false" (case-insensitive) gives False, which makes
            ' the client authenticate with SmtpUser and SmtpPassword.
            If Boolean.TryParse(Settings.GetConfigXML("Email/UseDefaultCredentials").Value.TrimEnd, lbReturn) Then
                Return lbReturn
            Else
                Return False
            End If

        End Get
    End Property
    ''' <summary>
    ''' Get smtp user credential
    ''' </summary>
    ''' <returns>String with username configured for smtp mail sending</returns>
    ''' <remarks>Settings /Email/UserName</remarks>
    Public Shared ReadOnly Property SmtpUser() As String
        Get
            Return Settings.GetConfigXML("Email/UserName").Value.TrimEnd
        End Get
    End Property

    ''' <summary>
    ''' Get smtp password credential
    ''' </summary>
    ''' <returns>Decrypted password from settings, or the raw value if not encrypted</returns>
    ''' <remarks>Settings /Email/UserPassword</remarks>
    Public Shared ReadOnly Property SmtpPassword() As String
        Get
            ' A blank setting yields an empty password rather than going through decryption.
            Dim lsEncryptedPassword As String = Settings.GetConfigXML("Email/UserPassword").Value.TrimEnd
            If String.IsNullOrWhiteSpace(lsEncryptedPassword) Then
                Return String.Empty
            End If

            Try
                ' Values that IsEncrypted rejects are returned unchanged. If decryption throws, a
                ' warning is logged and the raw value is returned, so this block never raises to
                ' the caller.
                If EncryptionHelper.IsEncrypted(lsEncryptedPassword) Then
                    Return EncryptionHelper.Decrypt(lsEncryptedPassword)
                End If
            Catch ex As Exception
                Try
                    Logger.Log.Warn("GlobalUtility.SmtpPassword: Failed to decrypt configured SMTP password. Falling back to raw value.")
                Catch
                End Try
            End Try

            Return lsEncryptedPassword
        End Get
    End Property
    ''' <summary>
    ''' Routine will remove all the accent in a string and it will replace them by the the character without an accent.
    ''' </summary>
    ''' <param name="tsString">String</param>
    ''' <returns>String</returns>
    ''' <remarks>Function cannot handle the character Æ because the ascii is defined a 198 on the iso-8859-8 table</remarks>
    Public Shared Function RemoveAccent(ByRef tsString As String) As String
        ' The text is encoded through the ISO-8859-8 code page and the resulting bytes are decoded
        ' as UTF-8; tsString itself is not modified despite ByRef, and a Nothing argument throws
        ' at the Length access.
        Dim laBytes(tsString.Length) As Byte
        laBytes = System.Text.Encoding.GetEncoding("ISO-8859-8").GetBytes(tsString)
        Return (System.Text.Encoding.UTF8.GetString(laBytes))

    End Function

    ''' <summary>
    ''' This function provider a compact way of returning to the user an exception from a Box. Box will keep
    ''' most of the error internally. If there is an need to send the message the caller will have to send 
    ''' the exception in also.
    ''' </summary>
    ''' <param name="toException">System.Exception</param>
    ''' <returns>String</returns>
    Public Shared Function ReturnDbException(ByRef toException As System.Exception) As String
        Dim lsMessage As String
        Try
            ' Formatting is delegated to DbProviderHelper; any failure there yields an empty
            ' string, so callers always get a string back.
            lsMessage = RequestManager.Controller.DbProviderHelper.FormatDbException(toException)
        Catch
            lsMessage = String.Empty
        End Try
        Return lsMessage
    End Function
    ''' <summary>
    ''' Get the directory from the settings and return the right string format
    ''' </summary>
    ''' <remarks>Return a full path and add the \ if required.</remarks>
    Public Shared Function GetDirectory(ByVal tsDirectory) As String

        ' Trailing whitespace is removed before the backslash test, so "D:\Out " becomes
        ' "D:\Out\", and an empty setting comes back as "\".
        Dim lsReturn As String = Settings.ReadConfigXML(tsDirectory).TrimEnd

        If Right(lsReturn, 1) <> "\" Then
            lsReturn = lsReturn & "\"
        End If

        Return lsReturn

    End Function

    ''' <summary>
    ''' Use smtp configuration and smtp access for sending an email on behalf of the application
    ''' </summary>
    ''' <param name="tsFrom">from email address</param>
    ''' <param name="tsTo">to email address, can contain comma separated email addresses</param>
    ''' <param name="tsCc">cc email address, can contain comma separated email addresses</param>
    ''' <param name="tsBcc">bcc email address, can contain comma separated email addresses</param>
    ''' <param name="tsSubject">subject of the email</param>
    ''' <param name="tsHtmlBody">body of the email Html is supported</param>
    ''' <param name="attachmentBytes">Optional attachment content as byte array</param>
    ''' <param name="attachmentFileName">Optional file name for the attachment</param>
    ''' <param name="attachmentMimeType">Optional MIME type for the attachment</param>
    ''' <remarks>The smtp server needs to be configured in config for the class. Supports optional attachment.</remarks>
    Public Shared Sub SendApplicationEmail(ByVal tsFrom As String,
                                           ByVal tsTo As String,
                                           ByVal tsCc As String,
                                           ByVal tsBcc As String,
                                           ByVal tsSubject As String,
                                           ByVal tsHtmlBody As String,
                                           Optional ByVal attachmentBytes As Byte() = Nothing,
                                           Optional ByVal attachmentFileName As String = "",
                                           Optional ByVal attachmentMimeType As String = "application/octet-stream")

        ' Email-Enabled defaults to True when missing or unparsable; when it is disabled the call
        ' returns quietly instead of throwing, so alert senders see no error.
        If Not IsEmailOptionEnabled("Email-Enabled", True) Then
            Try
                Logger.Log.Info("GlobalUtility.SendApplicationEmail: Email is disabled in settings. Skipping send.")
            Catch
            End Try
            Return
        End If

        Try
            Using lo_Mail As New System.Net.Mail.MailMessage()
                With lo_Mail

                    'Set from
                    .From = New System.Net.Mail.MailAddress(tsFrom)

                    'Set to
                    If Not String.IsNullOrWhiteSpace(tsTo) Then .To.Add(String.Join(",", tsTo.Split(","c, ";"c, "|"c)).Trim(","c))

                    'Set cc
                    If Not String.IsNullOrWhiteSpace(tsCc) Then .CC.Add(String.Join(",", tsCc.Split(","c, ";"c, "|"c)).Trim(","c))

                    'Set bcc
                    If Not String.IsNullOrWhiteSpace(tsBcc) Then .Bcc.Add(String.Join(",", tsBcc.Split(","c, ";"c, "|"c)).Trim(","c))

                    'Attachment may need to be disposed
                    If attachmentBytes IsNot Nothing AndAlso attachmentBytes.Length > 0 AndAlso Not String.IsNullOrWhiteSpace(attachmentFileName) Then
                        ' The attachment is added only when there are bytes and a file name;
                        ' otherwise it is skipped without error.
                        Dim loAttachmentStream As New System.IO.MemoryStream(attachmentBytes)
                        .Attachments.Add(New System.Net.Mail.Attachment(loAttachmentStream, attachmentFileName, attachmentMimeType))
                    End If

                    'Set subject
                    .Subject = tsSubject

                    Try
                        ' If the demo-mode check fails, the mail is still sent, just without the
                        ' subject marker.
                        If AdministrationManager.IsDemoMode() Then
                            .Subject = .Subject & " [ Debug ]"
                        End If
                    Catch ex As Exception
                    End Try

                    'Set body
                    .Body = tsHtmlBody

                    'Set IsBodyHtml = True; to send email in html formatted
                    .IsBodyHtml = True

                End With

                ' Server and port are read from Settings on each send; CInt throws on a
                ' non-numeric port, and the outer catch reports that failure.
                Using lo_SmtpClient As New System.Net.Mail.SmtpClient(SmtpMailServer, CInt(SmtpMailPort))

                    'Smtp might need authentication. Or Default credential can be used
                    If UseDefaultCredentials Then
                        lo_SmtpClient.UseDefaultCredentials = True
                    Else
                        lo_SmtpClient.UseDefaultCredentials = False
                        lo_SmtpClient.Credentials = New System.Net.NetworkCredential(SmtpUser, SmtpPassword)
                    End If

                    lo_SmtpClient.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
                    ' Encryption is switched on regardless of settings, so the configured server
                    ' must accept an encrypted SMTP connection.
                    lo_SmtpClient.EnableSsl = True

                    lo_SmtpClient.Send(lo_Mail)

                End Using
                lo_Mail.Dispose()
            End Using

        Catch Excep As Exception
            ' Callers receive a plain Exception whose message is prefixed with the method name;
            ' the original exception is not attached as InnerException.
            Throw New Exception("SendApplicationEmail : " & Excep.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Send mandatory alert email to configured recipients when service/controller encounters an error
    ''' </summary>
    ''' <param name="errorType">Type of error (e.g., "Service Error", "Database Error", "Email Error")</param>
    ''' <param name="errorMessage">Detailed error message</param>
    ''' <param name="stackTrace">Optional stack trace for debugging</param>
    ''' <param name="contextInfo">Optional additional context information</param>
    Public Shared Sub SendServiceAlert(ByVal errorType As String,
                                       ByVal errorMessage As String,
                                       Optional ByVal stackTrace As String = "",
                                       Optional ByVal contextInfo As IDictionary(Of String, String) = Nothing)

        ' Alerts can be switched off globally or by error category before any work is done.
        If Not ShouldSendAlertEmail(errorType) Then
            Try
                Logger.Log.Info("GlobalUtility.SendServiceAlert: Alert email disabled by settings for [" & errorType & "].")
            Catch
            End Try
            Return
        End If

        Dim lsAlertKey As String = String.Empty
        ' The context is normalized once, so the duplicate key and the email body use the same
        ' trimmed entries; a Nothing context becomes an empty dictionary.
        Dim loNormalizedContext As Dictionary(Of String, String) = NormalizeAlertContext(contextInfo)

        Try
            lsAlertKey = BuildServiceAlertKey(errorType, errorMessage, loNormalizedContext)
            ' The time slot is claimed before queueing, so a second identical alert arriving while
            ' the first is still sending is suppressed.
            If Not TryBeginServiceAlertWindow(lsAlertKey) Then
                Return
            End If

            ' Sending runs on the thread pool so the caller is not held up by SMTP; errors inside
            ' are handled by SendServiceAlertAsync's own catch.
            Task.Run(Sub()
                         SendServiceAlertAsync(lsAlertKey, errorType, errorMessage, stackTrace, loNormalizedContext)
                     End Sub)
        Catch ex As Exception
            ' If queueing itself fails, the claimed slot is freed so the next identical alert can
            ' try again.
            If Not String.IsNullOrWhiteSpace(lsAlertKey) Then
                ReleaseServiceAlertWindow(lsAlertKey)
            End If
            Try
                Logger.Log.Error("GlobalUtility.SendServiceAlert: Failed to queue alert email", ex)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a background thread. On success the key stays recorded, so duplicates are suppressed
    ''' for the interval; an incomplete configuration or a send failure releases the key instead.
    ''' </summary>
    Private Shared Sub SendServiceAlertAsync(ByVal alertKey As String,
                                             ByVal errorType As String,
                                             ByVal errorMessage As String,
                                             ByVal stackTrace As String,
                                             ByVal contextInfo As IDictionary(Of String, String))
        Try
            ' Read alert configuration from settings
            Dim lsToAddresses As String = GetConfigValue("Email-ToAddresses", "")
            Dim lsCcAddresses As String = GetConfigValue("Email-CcAddresses", "")
            Dim lsBccAddresses As String = GetConfigValue("Email-BccAddresses", "")
            Dim lsFromAddress As String = GetConfigValue("Email-FromAddress", "")
            ' Each address setting falls back to empty when missing, and the subject prefix has a
            ' built-in default.
            Dim lsSubjectPrefix As String = GetConfigValue("Email-SubjectPrefix", "[Request Manager Alert]")

            ' CC and BCC are optional, while To and From are both required to send.
            If String.IsNullOrWhiteSpace(lsToAddresses) OrElse String.IsNullOrWhiteSpace(lsFromAddress) Then
                ReleaseServiceAlertWindow(alertKey)
                Logger.Log.Warn("GlobalUtility.SendServiceAlert: Email configuration incomplete. Alert not sent.")
                Return
            End If

            ' Build email body with error details
            Dim lsHtmlBody As String = BuildServiceAlertHtmlBody(errorType, errorMessage, stackTrace, contextInfo)

            ' Build email subject
            Dim lsSubject As String = lsSubjectPrefix & " " & errorType & " at " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")

            ' Send using SendApplicationEmail which handles the actual SMTP
            SendApplicationEmail(lsFromAddress, lsToAddresses, lsCcAddresses, lsBccAddresses, lsSubject, lsHtmlBody)

            ' Reached only when SendApplicationEmail returns normally, which includes its silent
            ' return when email is disabled.
            Logger.Log.Info("GlobalUtility.SendServiceAlert: Alert email sent successfully for [" & errorType & "]")

        Catch ex As Exception
            ' Don't throw - just log the error to avoid recursion
            ReleaseServiceAlertWindow(alertKey)
            Try
                Logger.Log.Error("GlobalUtility.SendServiceAlertAsync: Failed to send alert email", ex)
            Catch
                ' Silently fail to prevent infinite loops
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Builds a self-contained HTML page with inline styles. Caller-supplied text is HTML-encoded;
    ''' the timestamp and machine name are inserted as they are.
    ''' </summary>
    Private Shared Function BuildServiceAlertHtmlBody(ByVal errorType As String,
                                                      ByVal errorMessage As String,
                                                      ByVal stackTrace As String,
                                                      ByVal contextInfo As IDictionary(Of String, String)) As String
        Dim lShtml As New System.Text.StringBuilder()

        lShtml.AppendLine("<html><body style='font-family: Arial, sans-serif;'>")
        lShtml.AppendLine("<h2 style='color: #d32f2f;'>Request Manager Service Alert</h2>")
        lShtml.AppendLine("<hr style='border: 1px solid #ccc;'>")

        lShtml.AppendLine("<table style='width: 100%; border-collapse: collapse;'>")

        ' Error Type
        lShtml.AppendLine("<tr style='background-color: #f5f5f5;'>")
        lShtml.AppendLine("<td style='padding: 8px; font-weight: bold; width: 20%;'>Alert Type:</td>")
        lShtml.AppendLine("<td style='padding: 8px;'>" & System.Web.HttpUtility.HtmlEncode(errorType) & "</td>")
        lShtml.AppendLine("</tr>")

        ' Timestamp
        lShtml.AppendLine("<tr>")
        lShtml.AppendLine("<td style='padding: 8px; font-weight: bold; width: 20%;'>Time:</td>")
        ' Local time in the same format as the subject, but read separately, so the two can differ
        ' by a second.
        lShtml.AppendLine("<td style='padding: 8px;'>" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "</td>")
        lShtml.AppendLine("</tr>")

        ' Error Message
        lShtml.AppendLine("<tr style='background-color: #f5f5f5;'>")
        lShtml.AppendLine("<td style='padding: 8px; font-weight: bold; vertical-align: top;'>Error Message:</td>")
        lShtml.AppendLine("<td style='padding: 8px;'>" & System.Web.HttpUtility.HtmlEncode(errorMessage) & "</td>")
        lShtml.AppendLine("</tr>")

        ' Context Info (if provided)
        If contextInfo IsNot Nothing AndAlso contextInfo.Count > 0 Then
            Dim lShtmlContext As New System.Text.StringBuilder()
            lShtmlContext.AppendLine("<table style='width: 100%; border-collapse: collapse;'>")

            For Each kvp As KeyValuePair(Of String, String) In contextInfo
                If Not String.IsNullOrWhiteSpace(kvp.Key) AndAlso Not String.IsNullOrWhiteSpace(kvp.Value) Then
                    lShtmlContext.AppendLine("<tr>")
                    lShtmlContext.AppendLine("<td style='padding: 4px; width: 35%; font-weight: bold; border: 1px solid #ddd; background-color: #fafafa;'>" & System.Web.HttpUtility.HtmlEncode(kvp.Key) & "</td>")
                    lShtmlContext.AppendLine("<td style='padding: 4px; border: 1px solid #ddd;'>" & System.Web.HttpUtility.HtmlEncode(kvp.Value) & "</td>")
                    lShtmlContext.AppendLine("</tr>")
                End If
            Next

            lShtmlContext.AppendLine("</table>")

            lShtml.AppendLine("<tr>")
            lShtml.AppendLine("<td style='padding: 8px; font-weight: bold; vertical-align: top;'>Context:</td>")
            ' The nested table is inserted without encoding because each key and value inside it
            ' was already encoded.
            lShtml.AppendLine("<td style='padding: 8px;'>" & lShtmlContext.ToString() & "</td>")
            lShtml.AppendLine("</tr>")
        End If

        ' Stack Trace (if provided)
        If Not String.IsNullOrWhiteSpace(stackTrace) Then
            lShtml.AppendLine("<tr>")
            lShtml.AppendLine("<td style='padding: 8px; font-weight: bold; vertical-align: top;'>Stack Trace:</td>")
            ' The pre element keeps the stack trace's line breaks and indentation.
            lShtml.AppendLine("<td style='padding: 8px;'><pre style='background-color: #f0f0f0; padding: 10px; border-radius: 4px; overflow-x: auto; font-size: 11px;'>" & System.Web.HttpUtility.HtmlEncode(stackTrace) & "</pre></td>")
            lShtml.AppendLine("</tr>")
        End If

        ' Server info
        lShtml.AppendLine("<tr style='background-color: #f5f5f5;'>")
        lShtml.AppendLine("<td style='padding: 8px; font-weight: bold;'>Server:</td>")
        lShtml.AppendLine("<td style='padding: 8px;'>" & Environment.MachineName & "</td>")
        lShtml.AppendLine("</tr>")

        lShtml.AppendLine("</table>")

        lShtml.AppendLine("<hr style='border: 1px solid #ccc;'>")
        lShtml.AppendLine("<p style='color: #666; font-size: 12px;'><em>This is an automated alert. Please do not reply to this email.</em></p>")
        lShtml.AppendLine("</body></html>")

        Return lShtml.ToString()
    End Function

    ''' <summary>
    ''' Returns the node's value with trailing whitespace removed. A missing node, a blank value or
    ''' a read error gives the default, and read errors are also logged.
    ''' </summary>
    Private Shared Function GetConfigValue(ByVal configPath As String, ByVal defaultValue As String) As String
        Try
            Dim loConfigNode = Settings.GetConfigXML(configPath)
            If loConfigNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(loConfigNode.Value) Then
                Return loConfigNode.Value.TrimEnd
            End If
        Catch ex As Exception
            Try
                Logger.Log.Warn("GlobalUtility.GetConfigValue: Failed to load [" & configPath & "]", ex)
            Catch
            End Try
        End Try

        Return defaultValue
    End Function

    ''' <summary>
    ''' For example, "10" gives 10, while "abc" logs a warning and gives the default; a missing
    ''' setting gives the default without a warning, because GetConfigValue substitutes its text
    ''' first.
    ''' </summary>
    Private Shared Function GetConfigIntValue(ByVal configPath As String, ByVal defaultValue As Integer) As Integer
        Dim lsValue As String = GetConfigValue(configPath, defaultValue.ToString())
        Dim lnValue As Integer

        If Integer.TryParse(lsValue, lnValue) Then
            Return lnValue
        End If

        Try
            Logger.Log.Warn("GlobalUtility.GetConfigIntValue: Invalid integer for [" & configPath & "] = [" & lsValue & "]. Using default [" & defaultValue & "].")
        Catch
        End Try

        Return defaultValue
    End Function

    ''' <summary>
    ''' Unlike GetConfigIntValue, an unparsable value falls back to the default without logging.
    ''' </summary>
    Private Shared Function IsEmailOptionEnabled(ByVal configPath As String, ByVal defaultValue As Boolean) As Boolean
        Dim lsValue As String = GetConfigValue(configPath, defaultValue.ToString())
        Dim lbValue As Boolean

        If Boolean.TryParse(lsValue, lbValue) Then
            Return lbValue
        End If

        Return defaultValue
    End Function

    Private Shared Function ShouldSendAlertEmail(ByVal errorType As String) As Boolean
        If Not IsEmailOptionEnabled("Email-Enabled", True) Then
            Return False
        End If

        ' Any error type containing "controller" in any case, such as "Controller Error", uses the
        ' controller switch; Nothing counts as empty and goes to the service switch.
        If If(errorType, String.Empty).Trim.IndexOf("controller", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return IsEmailOptionEnabled("Email-EnableControllerErrors", True)
        End If

        Return IsEmailOptionEnabled("Email-EnableServiceErrors", True)
    End Function

    Private Shared Function BuildServiceAlertKey(ByVal errorType As String,
                                                 ByVal errorMessage As String,
                                                 Optional ByVal contextInfo As IDictionary(Of String, String) = Nothing) As String
        ' The key has the form type|message|k=v;k=v with context pairs sorted case-insensitively,
        ' so entry order does not matter. For example, ("Database Error", "Timeout", {Server=db1,
        ' Job=7}) gives "Database Error|Timeout|Job=7;Server=db1".
        Dim lsBaseKey As String = If(errorType, String.Empty).Trim & "|" & If(errorMessage, String.Empty).Trim
        Dim loContextParts As List(Of String)

        If contextInfo Is Nothing OrElse contextInfo.Count = 0 Then
            Return lsBaseKey
        End If

        loContextParts = New List(Of String)
        For Each loItem As KeyValuePair(Of String, String) In contextInfo
            If Not String.IsNullOrWhiteSpace(loItem.Key) AndAlso Not String.IsNullOrWhiteSpace(loItem.Value) Then
                loContextParts.Add(loItem.Key.Trim & "=" & loItem.Value.Trim)
            End If
        Next

        If loContextParts.Count = 0 Then
            Return lsBaseKey
        End If

        loContextParts.Sort(StringComparer.OrdinalIgnoreCase)
        Return lsBaseKey & "|" & String.Join(";", loContextParts)
    End Function

    Private Shared Function NormalizeAlertContext(ByVal contextInfo As IDictionary(Of String, String)) As Dictionary(Of String, String)
        Dim loNormalized As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        If contextInfo Is Nothing Then
            Return loNormalized
        End If

        For Each loItem As KeyValuePair(Of String, String) In contextInfo
            Dim lsKey As String = If(loItem.Key, String.Empty).Trim
            Dim lsValue As String = If(loItem.Value, String.Empty).Trim
            If Not String.IsNullOrWhiteSpace(lsKey) AndAlso Not String.IsNullOrWhiteSpace(lsValue) Then
                ' Keys that differ only in case collapse into one entry, and the later value wins.
                loNormalized(lsKey) = lsValue
            End If
        Next

        Return loNormalized
    End Function

    Private Shared Function TryBeginServiceAlertWindow(ByVal alertKey As String) As Boolean
        ' The interval defaults to 5 minutes; zero or a negative value turns suppression off and
        ' records nothing.
        Dim lnIntervalMinutes As Integer = GetConfigIntValue("Email-DuplicateAlertIntervalMinutes", 5)
        If lnIntervalMinutes <= 0 Then
            Return True
        End If

        Dim loNowUtc As DateTime = DateTime.UtcNow
        Dim loWindowStart As DateTime = loNowUtc.AddMinutes(-lnIntervalMinutes)

        SyncLock serviceAlertLock
            Dim loExpiredKeys As New List(Of String)

            ' Entries at or before the window start are pruned on each call, so the dictionary
            ' holds only recent keys.
            For Each loItem As KeyValuePair(Of String, DateTime) In serviceAlertLastSent
                If loItem.Value <= loWindowStart Then
                    loExpiredKeys.Add(loItem.Key)
                End If
            Next

            For Each lsExpiredKey As String In loExpiredKeys
                serviceAlertLastSent.Remove(lsExpiredKey)
            Next

            Dim loLastSentUtc As DateTime
            If serviceAlertLastSent.TryGetValue(alertKey, loLastSentUtc) Then
                ' Example with a 5-minute interval and a last send at 10:00:00 UTC: at 10:03 the
                ' gap is 3, which is below 5, so the alert is suppressed. At 10:05 the entry was
                ' already pruned above (10:00 is at or before 10:00), so the alert goes through.
                If (loNowUtc - loLastSentUtc).TotalMinutes < lnIntervalMinutes Then
                    Try
                        Logger.Log.Info("GlobalUtility.SendServiceAlert: Duplicate alert suppressed for [" & alertKey & "] during the configured interval of " & lnIntervalMinutes & " minute(s).")
                    Catch
                    End Try
                    Return False
                End If
            End If

            ' The time is recorded before sending, inside the lock, so concurrent identical alerts
            ' see it at once.
            serviceAlertLastSent(alertKey) = loNowUtc
        End SyncLock

        Return True
    End Function

    ''' <summary>
    ''' Frees a key so the next identical alert is not suppressed; blank keys and keys no longer
    ''' present are ignored.
    ''' </summary>
    Private Shared Sub ReleaseServiceAlertWindow(ByVal alertKey As String)
        If String.IsNullOrWhiteSpace(alertKey) Then
            Return
        End If

        SyncLock serviceAlertLock
            If serviceAlertLastSent.ContainsKey(alertKey) Then
                serviceAlertLastSent.Remove(alertKey)
            End If
        End SyncLock
    End Sub

#Region "ValidationUtilities"

    Public Shared Function IsValidEmail(ByVal email As String) As Boolean
        Try
            Dim addr = New System.Net.Mail.MailAddress(email)
            Return addr.Address = email
        Catch
            Return False
        End Try
    End Function

    Public Shared Function IsValidEmailList(ByVal lsEmails As String) As Boolean
        If String.IsNullOrWhiteSpace(lsEmails) Then
            Return False
        End If

        ' Split on comma or semicolon, validate each trimmed email
        Dim emails = lsEmails.Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
        Try
            For Each email In emails
                Dim addr = New System.Net.Mail.MailAddress(email.Trim())
            Next
            Return True
        Catch
            ' At least one invalid email
            Return False
        End Try
    End Function


    ''' <summary>
    ''' A Nothing or empty value passes without error. Otherwise the exact invariant format with a
    ''' 24-hour clock is required, so "2023-12-25 2:30:00" fails because HH needs two digits.
    ''' </summary>
    Public Shared Sub ValidateFullDateTime(ByVal tsDateTime As String, ByVal tsName As String)

        Dim lsDateTime As String = tsDateTime?.Trim()
        If Not String.IsNullOrEmpty(lsDateTime) Then
            Dim ldValue As DateTime
            If Not DateTime.TryParseExact(lsDateTime, "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, ldValue) Then
                Throw New ArgumentException("The " & tsName & " need to have the following format YYYY-MM-DD HH:MM:SS (ex: 2023-12-25 14:30:00).")
            End If
        End If
    End Sub

#End Region

End Class
