' Sets up log4net for the process and gives access to what it has logged. InitLogger loads
' log4net.config from the first of four candidate locations. It then overrides the settings of any
' root file appender from application settings, adds a rolling file appender if none exists, sets
' the root level from settings, hooks process shutdown, and attaches a bounded in-memory appender.
' Shared fields hold this state, so InitLogger must run before getLogContent(maxRows), and
' ShutdownLogging undoes it so InitLogger can run again. The layout classes indent continuation
' lines or emit log4j XML or JSON Lines, with XML-invalid characters removed.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Xml
Imports log4net
Imports log4net.Appender
Imports log4net.Config
Imports log4net.Layout
Imports log4net.Repository.Hierarchy
Imports Newtonsoft.Json.Linq

''' <summary>
''' Every member except UpdateDebugLevel is shared, so all callers see one logging setup per
''' application domain.
''' </summary>
Public Class Logger
    ''' Logs
    Public Shared Appender As MemoryAppender
    ''' <summary>
    ''' Guards InitLogger so setup runs once; ShutdownLogging resets it to False, which lets a later
    ''' InitLogger repeat the whole setup.
    ''' </summary>
    Public Shared plInit As Boolean = False
    ''' <summary>
    ''' Only read and written under the type lock in EnsureShutdownHooks and never reset, so the
    ''' exit handlers are added at most once, even across re-initialisation.
    ''' </summary>
    Private Shared shutdownHooksRegistered As Boolean = False
    ''' Loggers
    Private Shared _Logger As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    ''' Default Logger
    Public Shared ReadOnly Property Log As log4net.ILog
        Get
            Return _Logger
        End Get
    End Property
    ''' <summary>
    ''' Returns the same logger as Log; both names read one shared field.
    ''' </summary>
    Public Shared ReadOnly Property Logger As log4net.ILog
        Get
            Return _Logger
        End Get
    End Property
    ''' <summary>
    ''' The order matters: file appenders must exist before settings are applied to them. The
    ''' fallback is only added when none exists. The level is applied last because
    ''' EnsureFallbackFileAppender sets the root to All, which ApplyConfiguredDebugLevel then
    ''' replaces.
    ''' </summary>
    Public Shared Sub InitLogger()
        If plInit = False Then
            Dim appLog As log4net.ILog = log4net.LogManager.GetLogger("APP Logger")
            ConfigureLog4NetFromFile(appLog)
            ' Configured stays False when no file was found or loading failed; setup only warns
            ' and carries on, and the fallback appender still gives file output.
            If Not LogManager.GetRepository().Configured Then
                appLog.Warn("Logger: log4net repository is not configured after initialization.")
            End If
            ApplyConfiguredFileAppenderSettings(appLog)
            EnsureFallbackFileAppender(appLog)
            ApplyConfiguredDebugLevel(appLog)
            EnsureShutdownHooks()
            appLog.Info("=== Logger class created ===")
            ' The memory appender is attached after this, so messages logged during setup,
            ' including the one above, are not in its buffer.
            plInit = True
            ''' Create Custom Appender to log memory content
            Appender = New BoundedMemoryAppender()
            ' The memory appender always uses the readable pattern layout, whatever
            ' Logging-FileLayoutType says, so getLogContent(maxRows) returns plain text lines.
            Appender.Layout = BuildReadablePatternLayout()
            Appender.ActivateOptions()
            ''' Add appender to Root Logger
            Dim repository As Hierarchy = DirectCast(LogManager.GetRepository(), Hierarchy)
            repository.Root.AddAppender(Appender)
            ' Marks the repository configured even when no config file was loaded, since the
            ' appenders added here make it usable.
            repository.Configured = True
        End If
    End Sub
    ''' <summary>
    ''' Public so the level can be re-read from settings later; without an argument it logs to "APP
    ''' Logger". Every exception, including one thrown while logging, is swallowed.
    ''' </summary>
    Public Shared Sub ApplyConfiguredDebugLevel(Optional logger As log4net.ILog = Nothing)
        Try
            Dim appLog As log4net.ILog = If(logger, log4net.LogManager.GetLogger("APP Logger"))
            Dim repository As Hierarchy = DirectCast(LogManager.GetRepository(), Hierarchy)
            Dim configuredLevel As log4net.Core.Level = GetConfiguredDebugLevel()
            repository.Root.Level = configuredLevel
            ' Notifies ConfigurationChanged subscribers that the root level was changed in code.
            repository.RaiseConfigurationChanged(EventArgs.Empty)
            Try
                appLog.Info("Logger: Root level set from settings to " & configuredLevel.DisplayName)
            Catch
            End Try
        Catch ex As Exception
            Try
                Dim fallbackLog As log4net.ILog = If(logger, log4net.LogManager.GetLogger("APP Logger"))
                fallbackLog.Warn("Logger: Failed to apply Logging-DebugLevel from settings", ex)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' The setting is trimmed and upper-cased first, so " warning " becomes WARNING and maps to
    ''' Warn. TRACE shares Debug, and any unknown value such as NOTICE yields Info. A missing or
    ''' blank setting arrives as the default INFO.
    ''' </summary>
    Private Shared Function GetConfiguredDebugLevel() As log4net.Core.Level
        Dim configuredValue As String = GetLoggingSetting("Logging-DebugLevel", "INFO").Trim().ToUpperInvariant()
        Select Case configuredValue
            Case "FATAL"
                Return log4net.Core.Level.Fatal
            Case "ERROR"
                Return log4net.Core.Level.Error
            Case "WARN", "WARNING"
                Return log4net.Core.Level.Warn
            Case "DEBUG"
                Return log4net.Core.Level.Debug
            Case "TRACE"
                Return log4net.Core.Level.Debug
            Case "ALL", "VERBOSE"
                Return log4net.Core.Level.All
            Case Else
                Return log4net.Core.Level.Info
        End Select
    End Function

    ''' <summary>
    ''' Candidates are tried in order: base directory\Logging, the base directory, then the same two
    ''' under the assembly's folder.
    ''' </summary>
    Private Shared Sub ConfigureLog4NetFromFile(appLog As log4net.ILog)
        Dim candidates As New List(Of String) From {
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logging", "log4net.config"),
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "log4net.config"),
            Path.Combine(Path.GetDirectoryName(GetType(Logger).Assembly.Location), "Logging", "log4net.config"),
            Path.Combine(Path.GetDirectoryName(GetType(Logger).Assembly.Location), "log4net.config")
        }

        For Each candidate In candidates
            Try
                If String.IsNullOrWhiteSpace(candidate) Then Continue For
                If File.Exists(candidate) Then
                    ' The first existing candidate wins, and it is read once: a reload would replace
                    ' the appenders set up below. An exception on one candidate moves on to the next.
                    XmlConfigurator.Configure(New FileInfo(candidate))
                    Try
                        appLog.Info("Logger: configured from " & candidate)
                    Catch
                    End Try
                    Return
                End If
            Catch
            End Try
        Next

        ' Reached only when no candidate file existed or every existing one threw while loading.
        Try
            appLog.Warn("Logger: no log4net.config file found in expected locations.")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Only root appenders are checked; a RollingFileAppender counts too, because it is a
    ''' FileAppender. Without a Logging-LogFilePath setting the file is RM.txt in the base
    ''' directory.
    ''' </summary>
    Private Shared Sub EnsureFallbackFileAppender(appLog As log4net.ILog)
        Try
            Dim repository As Hierarchy = DirectCast(LogManager.GetRepository(), Hierarchy)
            Dim hasFileAppender As Boolean = False
            For Each item As IAppender In repository.Root.Appenders
                If TypeOf item Is FileAppender Then
                    hasFileAppender = True
                    Exit For
                End If
            Next

            If hasFileAppender Then Return

            Dim logPath = GetConfiguredLogFilePath()
            If String.IsNullOrWhiteSpace(logPath) Then
                logPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RM.txt")
            End If
            Dim logDirectory = Path.GetDirectoryName(logPath)
            If Not String.IsNullOrWhiteSpace(logDirectory) AndAlso Not Directory.Exists(logDirectory) Then
                Directory.CreateDirectory(logDirectory)
            End If

            Dim fallbackAppender As New RollingFileAppender()
            fallbackAppender.Name = "FallbackRollingFileAppender"
            fallbackAppender.File = logPath
            fallbackAppender.AppendToFile = True
            ' MinimalLock holds the file only while writing each event, so other processes can
            ' open it between writes.
            fallbackAppender.LockingModel = New FileAppender.MinimalLock()
            ' File is set before this call, but ConfigureFileAppender still applies the rolling,
            ' layout and append settings and then activates the appender, which opens the file.
            ConfigureFileAppender(fallbackAppender, appLog)
            repository.Root.AddAppender(fallbackAppender)
            ' Temporary: InitLogger calls ApplyConfiguredDebugLevel next, which replaces All with
            ' the configured level.
            repository.Root.Level = log4net.Core.Level.All
            repository.Configured = True

            Try
                appLog.Warn("Logger: fallback FileAppender created at " & logPath)
            Catch
            End Try
        Catch ex As Exception
            Try
                appLog.Error("Logger: failed to create fallback FileAppender", ex)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Only appenders attached to the root logger are reconfigured; appenders on named loggers keep
    ''' what the config file gave them.
    ''' </summary>
    Private Shared Sub ApplyConfiguredFileAppenderSettings(appLog As log4net.ILog)
        Try
            Dim repository As Hierarchy = DirectCast(LogManager.GetRepository(), Hierarchy)
            For Each item As IAppender In repository.Root.Appenders
                If TypeOf item Is FileAppender Then
                    ConfigureFileAppender(DirectCast(item, FileAppender), appLog)
                End If
            Next
        Catch ex As Exception
            Try
                appLog.Warn("Logger: Failed to apply configured FileAppender settings", ex)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Settings override the config file. The path changes only when Logging-LogFilePath is set,
    ''' AppendToFile falls back to the appender's current value, and the layout is always replaced.
    ''' </summary>
    Private Shared Sub ConfigureFileAppender(target As FileAppender, appLog As log4net.ILog)
        If target Is Nothing Then Return

        Dim configuredPath = GetConfiguredLogFilePath()
        If Not String.IsNullOrWhiteSpace(configuredPath) Then
            target.File = configuredPath
        End If

        target.AppendToFile = GetLoggingBooleanSetting("Logging-AppendToFile", target.AppendToFile)
        target.Layout = BuildConfiguredFileAppenderLayout()

        Dim rolling = TryCast(target, RollingFileAppender)
        If rolling IsNot Nothing Then
            rolling.RollingStyle = RollingFileAppender.RollingMode.Size
            Dim maxFileSizeKb = GetLoggingIntegerSetting("Logging-MaxFileSize", 10240)
            ' The size is in kilobytes and floored at 1: a missing setting gives "10240KB", and
            ' "0" or "-5" gives "1KB".
            rolling.MaximumFileSize = Math.Max(1, maxFileSizeKb).ToString(System.Globalization.CultureInfo.InvariantCulture) & "KB"
            rolling.MaxSizeRollBackups = GetLoggingIntegerSetting("Logging-MaxSizeRollBackups", 5)
            ' The active file keeps its configured name. With a non-negative CountDirection,
            ' backups are numbered upward, and PreserveLogFileNameExtension puts the number before
            ' the extension.
            rolling.StaticLogFileName = True
            rolling.CountDirection = 1
            rolling.PreserveLogFileNameExtension = True
        End If

        ' log4net applies changed options only on ActivateOptions, which reopens the file with the
        ' new path and layout.
        target.ActivateOptions()

        Try
            appLog.Info("Logger: FileAppender configured programmatically. Path=" & target.File & "; AppendToFile=" & CStr(target.AppendToFile))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The trimmed, lower-cased type picks the layout: "xml" gives log4j-schema XML, "json" gives
    ''' one JSON object per line, and anything else, including a missing value, gives the pattern
    ''' layout.
    ''' </summary>
    Private Shared Function BuildConfiguredFileAppenderLayout() As ILayout
        Dim layoutType As String = GetLoggingSetting("Logging-FileLayoutType", "pattern").Trim().ToLowerInvariant()

        Select Case layoutType
            Case "xml"
                Dim xmlFileLayout As New SafeXmlLayoutSchemaLog4j()
                xmlFileLayout.LocationInfo = GetLoggingBooleanSetting("Logging-IncludeLocationInfo", True)
                ' The header and footer wrap the events written between an open and a close of the
                ' file in one log4j:eventSet element declaring the log4j namespace.
                xmlFileLayout.Header = GetLoggingSetting("Logging-XmlHeader", "<log4j:eventSet xmlns:log4j='http://logging.apache.org/log4j/'>" & vbCrLf)
                xmlFileLayout.Footer = GetLoggingSetting("Logging-XmlFooter", vbCrLf & "</log4j:eventSet>" & vbCrLf)
                xmlFileLayout.ActivateOptions()
                Return xmlFileLayout

            Case "json"
                Dim jsonLayout As New SafeJsonLayout()
                jsonLayout.IncludeLocationInfo = GetLoggingBooleanSetting("Logging-IncludeLocationInfo", True)
                jsonLayout.ActivateOptions()
                Return jsonLayout

            Case Else
                Return BuildReadablePatternLayout()
        End Select
    End Function

    ''' <summary>
    ''' Shared by the memory appender and the default file layout, so both produce the same text.
    ''' </summary>
    Private Shared Function BuildReadablePatternLayout() As ILayout
        Dim readableLayout As New IndentedPatternLayout()
        readableLayout.ConversionPattern = GetLogPattern()
        readableLayout.ContinuationIndent = GetLoggingSetting("Logging-ContinuationIndent", "    ")
        readableLayout.ActivateOptions()
        Return readableLayout
    End Function

    ''' <summary>
    ''' Returns the trimmed setting. A missing setting, a whitespace-only value or an exception from
    ''' Settings yields the default unchanged.
    ''' </summary>
    Private Shared Function GetLoggingSetting(configKey As String, defaultValue As String) As String
        Try
            Dim configNode = Settings.GetConfigXML(configKey)
            If configNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(configNode.Value) Then
                Return configNode.Value.Trim()
            End If
        Catch
        End Try
        Return defaultValue
    End Function

    ''' <summary>
    ''' Boolean.TryParse accepts only true or false in any case; "1" or "yes" falls back to the
    ''' default.
    ''' </summary>
    Private Shared Function GetLoggingBooleanSetting(configKey As String, defaultValue As Boolean) As Boolean
        Dim result As Boolean
        If Boolean.TryParse(GetLoggingSetting(configKey, defaultValue.ToString()), result) Then
            Return result
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' A value with units such as "10MB" fails to parse and yields the default.
    ''' </summary>
    Private Shared Function GetLoggingIntegerSetting(configKey As String, defaultValue As Integer) As Integer
        Dim result As Integer
        If Integer.TryParse(GetLoggingSetting(configKey, defaultValue.ToString()), result) Then
            Return result
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Only the path is changed, on every root file appender, and each is reactivated so it reopens
    ''' at the new location; a blank setting leaves all appenders untouched.
    ''' </summary>
    Private Shared Sub ApplyConfiguredLogFilePath(appLog As log4net.ILog)
        Try
            Dim logPath = GetConfiguredLogFilePath()
            If String.IsNullOrWhiteSpace(logPath) Then Return

            Dim repository As Hierarchy = DirectCast(LogManager.GetRepository(), Hierarchy)
            For Each item As IAppender In repository.Root.Appenders
                If TypeOf item Is FileAppender Then
                    Dim target = DirectCast(item, FileAppender)
                    target.File = logPath
                    target.ActivateOptions()
                End If
            Next
            Try
                appLog.Info("Logger: FileAppender path set from settings: " & logPath)
            Catch
            End Try
        Catch ex As Exception
            Try
                appLog.Warn("Logger: Failed to apply Logging/LogFilePath from settings", ex)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' A relative path is resolved against the base directory, so "Logs\rm.log" becomes base
    ''' directory\Logs\rm.log. Its folder is created as a side effect, and any failure returns an
    ''' empty string, which callers treat as no setting.
    ''' </summary>
    Private Shared Function GetConfiguredLogFilePath() As String
        Try
            Dim configNode = Settings.GetConfigXML("Logging-LogFilePath")
            If configNode Is Nothing OrElse String.IsNullOrWhiteSpace(configNode.Value) Then
                Return String.Empty
            End If

            Dim configuredPath = configNode.Value.Trim()
            If Not Path.IsPathRooted(configuredPath) Then
                configuredPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, configuredPath)
            End If

            Dim logDirectory = Path.GetDirectoryName(configuredPath)
            If Not String.IsNullOrWhiteSpace(logDirectory) AndAlso Not Directory.Exists(logDirectory) Then
                Directory.CreateDirectory(logDirectory)
            End If

            Return configuredPath
        Catch
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' The default pads the thread to 3 characters, the level to 5 and the logger name to 35, so
    ''' columns line up.
    ''' </summary>
    Private Shared Function GetLogPattern() As String
        Dim defaultPattern = "%date{yyyy-MM-dd HH:mm:ss.fff} [%-3thread] %-5level %-35logger - %message%newline"
        Try
            Dim configNode = Settings.GetConfigXML("Logging-LogPattern")
            If configNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(configNode.Value) Then
                Return configNode.Value.Trim()
            End If
        Catch
        End Try
        Return defaultPattern
    End Function
    ''' <summary>
    ''' The new level takes effect at once and is written into the Logging config file. At the next
    ''' start, InitLogger still replaces it with Logging-DebugLevel from settings.
    ''' </summary>
    Public Sub UpdateDebugLevel(toLevel As log4net.Core.Level)
        ''' Error, Info, Warn, Debug
        DirectCast(LogManager.GetRepository(), Hierarchy).Root.Level = toLevel
        DirectCast(LogManager.GetRepository(), Hierarchy).RaiseConfigurationChanged(EventArgs.Empty)

        XMLUtil.UpdateXMLAttribute("//configuration/log4net/root/level", "value", toLevel.ToString(), AppDomain.CurrentDomain.BaseDirectory & "Logging\log4net.config")
    End Sub
    ''' <summary>
    ''' Returns the path of the first file appender on the root, or an empty string when there is
    ''' none.
    ''' </summary>
    Public Shared ReadOnly Property LogFileName As String
        Get
            Dim repository = DirectCast(LogManager.GetRepository, Hierarchy)
            For Each item As IAppender In repository.Root.Appenders
                If TypeOf item Is FileAppender Then
                    Dim target As FileAppender = DirectCast(item, FileAppender)
                    ' Reading this property reactivates the first file appender found when it appends,
                    ' so its file is reopened on every read. Without appending, reopening would empty it.
                    If target.AppendToFile Then target.ActivateOptions()
                    Return target.File
                End If
            Next
            Return String.Empty
        End Get
    End Property
    ''' <summary>
    ''' The result is the file name, an empty line, then the file's text. LogFileName is read twice,
    ''' so the appender is reactivated twice per call. With no file appender the read fails and only
    ''' two line breaks are returned.
    ''' </summary>
    Public Shared Function getLogContent() As String
        Try
            Return LogFileName + vbCrLf + vbCrLf + getLogContent(LogFileName)
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function
    ''' <summary>
    ''' FileShare.ReadWrite lets this open succeed while an appender has the file open for writing.
    ''' The whole file is read into memory, and any error returns an empty string.
    ''' </summary>
    Private Shared Function getLogContent(filePath As String) As String

        'Creating an File Stream object.
        ' open with shared read access so that we can read even if other logger is using
        ' the same file.
        Try
            Using fileStream As FileStream = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                'Creating a Stream Reader object and passing the file stream in which the content is being provided by.
                Using reader As StreamReader = New StreamReader(fileStream)
                    Return reader.ReadToEnd()
                End Using
            End Using
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Appender is Nothing before InitLogger and after ShutdownLogging. Events come back oldest
    ''' first: with 1000 buffered and maxRows 50, Skip(950) keeps the last 50. maxRows 0 or negative
    ''' returns an empty list.
    ''' </summary>
    Public Shared Function getLogContent(maxRows As Integer) As List(Of String)
        Dim LogEvents = Appender.GetEvents
        Dim logs = LogEvents.Skip(Math.Max(0, LogEvents.Length - maxRows)).ToArray
        Dim result As New List(Of String)
        For Each log As log4net.Core.LoggingEvent In logs
            Using writer As New StringWriter
                Appender.Layout.Format(writer, log)
                result.Add(writer.ToString)
            End Using
        Next
        Return result
    End Function
    ''' <summary>
    ''' Locking the type object serialises this with ShutdownLogging, so both events are subscribed
    ''' once.
    ''' </summary>
    Private Shared Sub EnsureShutdownHooks()
        SyncLock GetType(Logger)
            If shutdownHooksRegistered Then Return

            AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf OnAppDomainShutdown
            AddHandler AppDomain.CurrentDomain.DomainUnload, AddressOf OnAppDomainShutdown
            shutdownHooksRegistered = True
        End SyncLock
    End Sub

    Private Shared Sub OnAppDomainShutdown(sender As Object, e As EventArgs)
        ShutdownLogging()
    End Sub

    ''' <summary>
    ''' May run more than once, for example from both ProcessExit and DomainUnload. Each step
    ''' swallows its own exceptions, and resetting plInit and Appender lets InitLogger start over.
    ''' </summary>
    Public Shared Sub ShutdownLogging()
        SyncLock GetType(Logger)
            Try
                ' Shutting down closes the appenders, flushing file output before the process
                ' ends.
                LogManager.Shutdown()
            Catch
            End Try

            Try
                Dim repository As Hierarchy = DirectCast(LogManager.GetRepository(), Hierarchy)
                repository.Root.RemoveAllAppenders()
            Catch
            End Try

            Appender = Nothing
            plInit = False
        End SyncLock
    End Sub
End Class

''' <summary>
''' Keeps only the newest MaxEvents events, so the memory log does not grow for the life of the
''' service.
''' </summary>
Public Class BoundedMemoryAppender
    Inherits MemoryAppender

    Private Const MaxEvents As Integer = 1000

    ''' <summary>
    ''' The base class appends first, then the oldest events are removed under the list's lock. With
    ''' 1001 events, RemoveRange(0, 1) drops the oldest one, so the list stays at 1000.
    ''' </summary>
    Protected Overrides Sub Append(loggingEvent As log4net.Core.LoggingEvent)
        MyBase.Append(loggingEvent)
        SyncLock m_eventsList.SyncRoot
            If m_eventsList.Count > MaxEvents Then m_eventsList.RemoveRange(0, m_eventsList.Count - MaxEvents)
        End SyncLock
    End Sub
End Class

''' <summary>
''' Lays out an event with the pattern, then indents every line after the first, so multi-line
''' messages and stack traces stay visually grouped under their header line.
''' </summary>
Public Class IndentedPatternLayout
    Inherits PatternLayout

    Private _ContinuationIndent As String = "    "
    Public Property ContinuationIndent As String
        Get
            Return _ContinuationIndent
        End Get
        Set(value As String)
            _ContinuationIndent = value
        End Set
    End Property

    ''' <summary>
    ''' Line endings are normalised and rewritten with the writer's NewLine. For "HEAD a\r\nb\r\n"
    ''' the split gives "HEAD a", "b" and "". The output is "HEAD a", a newline, the indent and "b",
    ''' then a final newline with no indent, because the last piece is empty.
    ''' </summary>
    Public Overrides Sub Format(writer As TextWriter, loggingEvent As log4net.Core.LoggingEvent)
        If writer Is Nothing Then Return

        Using formatted As New StringWriter()
            MyBase.Format(formatted, loggingEvent)
            Dim output As String = formatted.ToString()
            ' An empty result writes nothing, not even a newline.
            If String.IsNullOrEmpty(output) Then Return

            Dim lines() As String = output.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split({vbLf}, StringSplitOptions.None)
            For i As Integer = 0 To lines.Length - 1
                If i > 0 Then
                    writer.WriteLine()
                    If i < lines.Length - 1 OrElse lines(i).Length > 0 Then
                        writer.Write(ContinuationIndent)
                    End If
                End If
                writer.Write(lines(i))
            Next
        End Using
    End Sub
End Class

''' <summary>
''' Formats into a buffer first so that characters not allowed in XML 1.0 can be dropped before
''' anything reaches the file.
''' </summary>
Public Class SafeXmlLayoutSchemaLog4j
    Inherits XmlLayoutSchemaLog4J

    Public Overrides Sub Format(writer As TextWriter, loggingEvent As log4net.Core.LoggingEvent)
        If writer Is Nothing Then Return

        Using formatted As New StringWriter()
            MyBase.Format(formatted, loggingEvent)
            writer.Write(SanitizeXmlFragment(formatted.ToString()))
        End Using
    End Sub

    Private Shared Function SanitizeXmlFragment(value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return value
        End If

        Dim builder As New StringBuilder(value.Length)
        For Each ch In value
            Dim code = Convert.ToInt32(ch)
            ' Checks each UTF-16 unit, so surrogates (D800 to DFFF) fail the test and characters
            ' outside the basic plane are dropped with them. Control characters other than tab,
            ' line feed and carriage return are dropped too.
            If code = 9 OrElse code = 10 OrElse code = 13 OrElse
                (code >= 32 AndAlso code <= &HD7FF) OrElse
                (code >= &HE000 AndAlso code <= &HFFFD) Then
                builder.Append(ch)
            End If
        Next

        Return builder.ToString()
    End Function
End Class

''' <summary>
''' Writes each event as one JSON object on its own line, with a fixed set of keys.
''' </summary>
Public Class SafeJsonLayout
    Inherits LayoutSkeleton

    Public Property IncludeLocationInfo As Boolean = True

    ''' <summary>
    ''' Returning False tells log4net that this layout writes the exception itself, so appenders do
    ''' not append exception text after it. Assignments are ignored.
    ''' </summary>
    Public Overrides Property IgnoresException As Boolean
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Nothing needs preparing; options are read on each Format call.
    ''' </summary>
    Public Overrides Sub ActivateOptions()
    End Sub

    Public Overrides Sub Format(writer As TextWriter, loggingEvent As log4net.Core.LoggingEvent)
        If writer Is Nothing OrElse loggingEvent Is Nothing Then Return

        Dim payload As New JObject()
        ' The "o" format gives a round-trip ISO 8601 timestamp.
        payload("timestamp") = loggingEvent.TimeStamp.ToString("o")
        payload("thread") = If(loggingEvent.ThreadName, String.Empty)
        payload("level") = If(loggingEvent.Level?.DisplayName, String.Empty)
        payload("logger") = If(loggingEvent.LoggerName, String.Empty)
        ' Only the message and the exception text are filtered, to the same XML-allowed set; the
        ' JSON serializer escapes quotes and newlines.
        payload("message") = SanitizeValue(loggingEvent.RenderedMessage)
        payload("identity") = If(loggingEvent.Identity, String.Empty)
        payload("domain") = If(loggingEvent.Domain, String.Empty)

        Dim exceptionText = loggingEvent.GetExceptionString()
        If Not String.IsNullOrWhiteSpace(exceptionText) Then
            payload("exception") = SanitizeValue(exceptionText)
        End If

        If IncludeLocationInfo AndAlso loggingEvent.LocationInformation IsNot Nothing Then
            payload("location") = New JObject() From {
                {"class", If(loggingEvent.LocationInformation.ClassName, String.Empty)},
                {"method", If(loggingEvent.LocationInformation.MethodName, String.Empty)},
                {"file", If(loggingEvent.LocationInformation.FileName, String.Empty)},
                {"line", If(loggingEvent.LocationInformation.LineNumber, String.Empty)}
            }
        End If

        ' Formatting.None keeps the object on one line, and newlines inside values are escaped, so
        ' each event occupies exactly one line.
        writer.Write(payload.ToString(Newtonsoft.Json.Formatting.None))
        writer.WriteLine()
    End Sub

    ''' <summary>
    ''' Uses the same character ranges as the XML layout; null or empty values are returned as they
    ''' are.
    ''' </summary>
    Private Shared Function SanitizeValue(value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return value
        End If

        Dim builder As New StringBuilder(value.Length)
        For Each ch In value
            Dim code = Convert.ToInt32(ch)
            If code = 9 OrElse code = 10 OrElse code = 13 OrElse
                (code >= 32 AndAlso code <= &HD7FF) OrElse
                (code >= &HE000 AndAlso code <= &HFFFD) Then
                builder.Append(ch)
            End If
        Next

        Return builder.ToString()
    End Function
End Class
