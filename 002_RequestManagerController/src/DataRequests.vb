' Keeps the configured data requests in memory, loaded from a SQL, PostgreSQL or XML repository,
' runs them as a batch, and records per-request execution history in an XML file. The constructor
' loads the requests and their sharing, watches the XML request file for edits, and reads the
' saved history. Execute opens one connection per provider and connection string, moves the
' request that failed last time to the end of the plan, and hands the plan to
' RequestBatchCoordinator. It then saves the pending results and closes the connections. The
' request dictionary is locked on itself, both history lists on poResultsLock, and the deferred
' key on poExecutionOrderLock.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Threading
Imports System.Xml.Serialization
Imports System.IO
Imports RequestManager.Controller.Scheduling

''' <summary>
''' Inheriting MarshalByRefObject lets callers in another application domain use this instance
''' through a proxy rather than a copy. Dispose stops the file watcher and its timer and closes any
''' connections still open.
''' </summary>
Public Class DataRequests : Inherits MarshalByRefObject : Implements IDisposable

#Region "Variables/Objects declarations"

    ''' <summary>
    ''' Built fresh by OpenConnections for each Execute and emptied by CloseConnections. It is keyed
    ''' by GetDatabaseConnectionKey, so requests with the same provider and connection string share
    ''' one open connection.
    ''' </summary>
    Private poConnections As Dictionary(Of String, DbConnection)
    ''' <summary>
    ''' One lock object per connection key, created alongside each opened connection.
    ''' ExecuteRequestSafe holds it while a request uses that connection, so parallel requests that
    ''' share a connection take turns.
    ''' </summary>
    Private poConnectionLocks As Dictionary(Of String, Object) ' Locks for connections
    ''' <summary>
    ''' Keys whose open failed in the current run. ExecuteRequestSafe fails any request mapped to
    ''' one of them instead of using a connection. The set is cleared at the start of every
    ''' OpenConnections.
    ''' </summary>
    Private ReadOnly poUnavailableConnectionKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Requests by key, using the default case-sensitive comparer. Every read and write locks on
    ''' this dictionary itself, and a reload replaces its contents rather than the instance, which
    ''' keeps the lock object the same.
    ''' </summary>
    Private ReadOnly poRequests As New Dictionary(Of String, DataRequest)
    Private dataProvider As IRequestRepository
    ''' <summary>
    ''' History returned to callers, trimmed per request key. It is not ReadOnly because
    ''' ExecuteRequestSafe and AddFailedExecutionResult recreate it when it is Nothing.
    ''' </summary>
    Private poExecutionResults As New List(Of DataRequestExecutionResult)
    ''' <summary>
    ''' Results produced since the last successful SaveExecutionResults. The same objects also sit
    ''' in poExecutionResults, and this list is emptied only after the file has been written.
    ''' </summary>
    Private ReadOnly poPendingExecutionResults As New List(Of DataRequestExecutionResult)
    Private ReadOnly poResultsLock As New Object() ' Lock for results
    Private ReadOnly poExecutionOrderLock As New Object()
    Private ReadOnly poBatchCoordinator As New RequestBatchCoordinator()
    ''' <summary>
    ''' Key of a request that failed in the previous batch; BuildExecutionPlan moves it to the end
    ''' of the next plan. It is empty when the last batch had no failure.
    ''' </summary>
    Private psDeferredRequestKey As String = String.Empty
#End Region

#Region "Config File/Paths"

    ''' <summary>
    ''' Set only when the provider type is exactly xml and stays empty otherwise, which makes
    ''' ReloadRequestsFromFile skip.
    ''' </summary>
    Private psFileName As String = String.Empty
    Private Property FileName As String
        Get
            Return psFileName
        End Get
        Set(value As String)
            psFileName = value
        End Set
    End Property

#End Region

#Region "Class Properties"

    ''' <summary>
    ''' Returns a copy taken under the lock, so callers can enumerate it while a reload or an edit
    ''' changes the live dictionary. The DataRequest objects in the copy are the same instances, not
    ''' clones.
    ''' </summary>
    Public ReadOnly Property Requests As Dictionary(Of String, DataRequest)
        Get

            SyncLock poRequests

                Return New Dictionary(Of String, DataRequest)(poRequests)

            End SyncLock

        End Get

    End Property

    ''' <summary>
    ''' Fixed path of the XML request file; the constructor watches this same path when the provider
    ''' type is xml.
    ''' </summary>
    Public Shared ReadOnly Property GetRequestsFileName As String
        Get

            Return GlobalUtility.XmlConfigDirectory & "DataRequests.xml"

        End Get

    End Property

    Private pnMaxParallelRequests As Integer = 1
    Private Property MaxParallelRequests As Integer
        Get

            ' Read from settings on every access, so a changed setting applies at the next
            ' Execute. A missing or non-numeric value makes Parse throw, and the stored field is
            ' returned instead. Parsed values below 1 become 1, so "0" and "-3" both give 1.
            Try
                Dim lnValue = Integer.Parse(Settings.GetConfigXML("DataRequests-MaxParallelRequests")?.Value?.TrimEnd())
                Return Math.Max(1, lnValue)
            Catch : End Try

            Return pnMaxParallelRequests
        End Get
        Set(value As Integer)
            ' Clamps the value to at least 1 before storing it and writing it back to settings.
            pnMaxParallelRequests = Math.Max(1, value)
            Call Settings.SetConfigXML("DataRequests/MaxParallelRequests", pnMaxParallelRequests.ToString())
        End Set
    End Property

#End Region

#Region "Events"

    ''' <summary>
    ''' The watcher and its one-shot debounce timer exist only when the XML request file was found
    ''' at construction. Dispose stops and releases both.
    ''' </summary>
    Private poFileWatcher As FileSystemWatcher = Nothing
    Private poWatcherTimer As Timer = Nothing
    ReadOnly WATCHER_DEBOUNCE_MS As Integer

    ' Timeout protection to prevent infinite hangs
    Private ReadOnly REQUEST_TIMEOUT_MS As Integer
    ''' <summary>
    ''' These limits are read once in the constructor through GetConfigValue and cannot change
    ''' without a new instance.
    ''' </summary>
    Private ReadOnly BATCH_TIMEOUT_MS As Integer
    Private ReadOnly MAX_RESULTS_PER_REQUEST As Integer
    Private ReadOnly RETRY_COUNT As Integer
    Private ReadOnly RETRY_DELAY_MS As Integer
    Private ReadOnly RETRY_MAX_DELAY_MS As Integer

#End Region

#Region "Constructors"

    Sub New()

        Try
            Dim lsProviderType As String = Nothing
            ' A failure while reading the setting selects xml. A missing setting leaves the type
            ' Nothing. It then takes the XML branch below, but it does not equal "xml", so no file
            ' watcher starts. In demo mode, VB's string comparison treats Nothing as an empty
            ' string, so the demo check throws.
            Try
                lsProviderType = Settings.GetConfigXML("DataProvider-ProviderType")?.Value?.Trim().ToLower()
            Catch
                lsProviderType = "xml"
            End Try
            If AdministrationManager.IsDemoMode() AndAlso lsProviderType <> "xml" Then
                Throw New InvalidOperationException("Demo mode only supports the XML data provider.")
            End If

            ' Only "sql", "postgresql" and "postgres" pick a database repository. Any other value,
            ' including a misspelling, uses the XML repository with its configured directory.
            If lsProviderType = "sql" Then
                Dim lsSqlConnectionString As String = Settings.GetConfigXML("DataProvider-SqlConnectionString")?.Value
                dataProvider = New SqlDataProvider(lsSqlConnectionString)
            ElseIf lsProviderType = "postgresql" OrElse lsProviderType = "postgres" Then
                Dim lsPostgreSqlConnectionString As String = Settings.GetConfigXML("DataProvider-PostgreSqlConnectionString")?.Value
                dataProvider = New PostgreSqlDataProvider(lsPostgreSqlConnectionString)
            Else
                Dim lsXmlDirectory As String = Settings.GetConfigXML("DataProvider-XmlConfigDirectory")?.Value
                dataProvider = New XmlDataProvider(lsXmlDirectory)
            End If

            ' Defaults are 300000 ms per request, 15 minutes per batch, 5 results kept per
            ' request, no retries (one attempt), and retry delays starting at 1 s and capped at 30
            ' s.
            REQUEST_TIMEOUT_MS = GetConfigValue("DataRequests-RequestTimeoutMs", 300000)
            BATCH_TIMEOUT_MS = GetConfigValue("DataRequests-BatchTimeoutMs", 15 * 60 * 1000)
            MAX_RESULTS_PER_REQUEST = GetConfigValue("DataRequests-MaxResultsPerRequest", 5)
            RETRY_COUNT = GetConfigValue("DataRequests-RetryCount", 0)
            RETRY_DELAY_MS = GetConfigValue("DataRequests-RetryDelayMs", 1000)
            RETRY_MAX_DELAY_MS = GetConfigValue("DataRequests-RetryMaxDelayMs", 30000)

            WATCHER_DEBOUNCE_MS = GetConfigValue("DataRequests-WatcherDebounceMs", 500)

            ' An empty or blank document is not an error; the instance starts with no requests and
            ' only logs a warning.
            Dim loRequestsXml As String = dataProvider.GetDataRequestsXml()
            If String.IsNullOrWhiteSpace(loRequestsXml) Then
                Logger.Log.Warn($"{Me.GetType().Name}: No requests found from provider type '{lsProviderType}'.")
            Else
                Dim loDoc As New Xml.XmlDocument()
                loDoc.LoadXml(loRequestsXml)

                Dim loNodes As Xml.XmlNodeList = loDoc.SelectNodes("//Requests/Request")
                For Each loNode As Xml.XmlNode In loNodes
                    Dim loRequest As New DataRequest(loNode)
                    ' For duplicate keys, the first node is kept. A node the DataRequest
                    ' constructor rejects throws out of the whole constructor, unlike a reload,
                    ' which skips bad nodes.
                    If Not poRequests.ContainsKey(loRequest.RequestKey) Then
                        poRequests.Add(loRequest.RequestKey, loRequest)
                    End If
                Next
                Logger.Log.Info($"{Me.GetType().Name}: Constructor - Loaded {poRequests.Count} requests from provider '{lsProviderType}'.")
            End If

            ' Runs after the requests are loaded because it only attaches sharing to keys already
            ' in the dictionary.
            LoadSharingFromProvider()

            If lsProviderType = "xml" Then
                FileName = GlobalUtility.XmlConfigDirectory & "DataRequests.xml"

                Try
                    ' The watcher is created only if the file exists now, so a file created later
                    ' is never watched by this instance. Changes, creations and renames all feed
                    ' the same debounce timer.
                    If Not String.IsNullOrWhiteSpace(FileName) AndAlso File.Exists(FileName) Then
                        Dim loInfo As New FileInfo(FileName)
                        poFileWatcher = New FileSystemWatcher(loInfo.DirectoryName, loInfo.Name)
                        poFileWatcher.NotifyFilter = NotifyFilters.FileName Or NotifyFilters.LastWrite
                        AddHandler poFileWatcher.Changed, AddressOf OnRequestsFileChanged
                        AddHandler poFileWatcher.Created, AddressOf OnRequestsFileChanged
                        AddHandler poFileWatcher.Renamed, AddressOf OnRequestsFileRenamed
                        poFileWatcher.EnableRaisingEvents = True
                        Logger.Log.Info($"{Me.GetType().Name} [RequestsWatcher]: File watcher enabled for '{FileName}'")
                    Else
                        Logger.Log.Warn($"{Me.GetType().Name}: File watcher not enabled - file not found: '{FileName}'")
                    End If
                Catch ex As Exception
                    Logger.Log.Error($"{Me.GetType().Name}: Failed to create FileSystemWatcher for '{FileName}'", ex)
                End Try
            End If

            ' A failure to load history is logged but does not stop construction. Any other
            ' failure in the constructor sends an alert and is rethrown, so no instance is
            ' returned.
            Try

                Call LoadExecutionResults()

            Catch ex As Exception
                Logger.Log.Error($"{Me.GetType().Name}: Failed to load last Execution result", ex)
            End Try

        Catch ex As Exception
            Logger.Log.Error($"{Me.GetType().Name}: Constructor failed", ex)
            GlobalUtility.SendServiceAlert("DataRequests Initialization Failed",
                                       $"Failed to initialize DataRequests: {ex.Message}",
                                       ex.StackTrace)
            Throw
        End Try

    End Sub

#End Region

#Region "Requests File Watcher"
    ''' <summary>
    ''' Each Changed or Created event restarts a one-shot timer, so a burst of events produces a
    ''' single reload. For example, three writes 100 ms apart with the 500 ms default give one
    ''' reload, 500 ms after the third write.
    ''' </summary>
    Private Sub OnRequestsFileChanged(sender As Object, e As FileSystemEventArgs)

        Try
            Logger.Log.Info($"{Me.GetType().Name} [RequestsWatcher]: File change detected ({e.ChangeType.ToString()}) for '{e.FullPath}' - scheduling reload")
        Catch : End Try

        Try
            If poWatcherTimer Is Nothing Then
                poWatcherTimer = New Timer(AddressOf OnWatcherTimerElapsed, Nothing, WATCHER_DEBOUNCE_MS, Timeout.Infinite)
            Else
                poWatcherTimer.Change(WATCHER_DEBOUNCE_MS, Timeout.Infinite)
            End If
        Catch exTimer As Exception
            Logger.Log.Warn($"{Me.GetType().Name}: Failed to schedule reload timer", exTimer)
        End Try

    End Sub

    ''' <summary>
    ''' Handled like a change by restarting the same timer, so a save done by writing a temporary
    ''' file and renaming it onto the watched name also ends in one reload.
    ''' </summary>
    Private Sub OnRequestsFileRenamed(sender As Object, e As RenamedEventArgs)

        Try
            Logger.Log.Info($"{Me.GetType().Name} [RequestsWatcher]: File rename detected from '{e.OldFullPath}' to '{e.FullPath}' - scheduling reload")
        Catch : End Try

        Try
            If poWatcherTimer Is Nothing Then
                poWatcherTimer = New Timer(AddressOf OnWatcherTimerElapsed, Nothing, WATCHER_DEBOUNCE_MS, Timeout.Infinite)
            Else
                poWatcherTimer.Change(WATCHER_DEBOUNCE_MS, Timeout.Infinite)
            End If
        Catch exTimer As Exception
            Logger.Log.Warn($"{Me.GetType().Name}: Failed to schedule reload timer for rename event", exTimer)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread with no caller to catch errors. The catch logs reload failures
    ''' so the exception does not leave the timer callback.
    ''' </summary>
    Private Sub OnWatcherTimerElapsed(state As Object)

        Try
            ReloadRequestsFromFile()
        Catch exReload As Exception
            Logger.Log.Error($"{Me.GetType().Name}: Error reloading requests after file change", exReload)
        End Try

    End Sub

#End Region

#Region "Reload Configured Requests"

    ''' <summary>
    ''' Parses the file into a new dictionary and swaps the contents in under the lock only after
    ''' parsing ends, so readers never see a half-built set. A node that fails to build is skipped
    ''' with a warning. A file that cannot be read or parsed leaves the current requests untouched,
    ''' and the exception is rethrown to the timer handler. Unlike the constructor, this does not
    ''' reapply sharing from the provider.
    ''' </summary>
    Private Sub ReloadRequestsFromFile()

        Try
            If String.IsNullOrWhiteSpace(FileName) OrElse Not File.Exists(FileName) Then
                Logger.Log.Warn($"{Me.GetType().Name}: Reload skipped - file not found: '{FileName}'")
                Return
            End If

            Dim loDoc As New Xml.XmlDocument()
            loDoc.Load(FileName)

            Dim loNodes As Xml.XmlNodeList = loDoc.SelectNodes("//Requests/Request")

            Dim loNewRequests As New Dictionary(Of String, DataRequest)
            For Each loNode As Xml.XmlNode In loNodes
                Try
                    Dim loRequest As New DataRequest(loNode)
                    If Not loNewRequests.ContainsKey(loRequest.RequestKey) Then loNewRequests.Add(loRequest.RequestKey, loRequest)
                Catch exInner As Exception
                    Logger.Log.Warn($"{Me.GetType().Name}: Skipping request node during reload due to error", exInner)
                End Try
            Next

            ' Replace in-memory collection under lock
            SyncLock poRequests
                poRequests.Clear()
                For Each kv In loNewRequests
                    poRequests.Add(kv.Key, kv.Value)
                Next
            End SyncLock

            Logger.Log.Info($"{Me.GetType().Name}: Reloaded requests from '{FileName}' - total={poRequests.Count}")

        Catch ex As Exception
            Logger.Log.Error($"{Me.GetType().Name}: Failed to reload requests file '{FileName}'", ex)
            Throw
        End Try

    End Sub

#End Region

#Region "Class Methods"

    ''' <summary>
    ''' Connections are opened before the plan runs because the requests reuse them. The Finally
    ''' saves history and closes connections even when the batch throws. Cancellation is logged and
    ''' rethrown without an alert; any other failure sends an alert and is rethrown.
    ''' </summary>
    Public Sub Execute(cancellationToken As CancellationToken)

        Try
            AdministrationManager.ThrowIfVersionExpired("DataRequests.Execute")
            Call OpenConnections()

            Try
                Dim loExecutionPlan As List(Of DataRequest) = BuildExecutionPlan()
                ' Each request runs through ExecuteRequestSafe, which returns True for a failed
                ' request. The lambda after it runs only when the batch time limit stopped the
                ' run, not the caller's token.
                Dim lsFailedRequestKey As String = poBatchCoordinator.Execute(
                    loExecutionPlan,
                    MaxParallelRequests,
                    BATCH_TIMEOUT_MS,
                    cancellationToken,
                    Function(request As DataRequest, executionToken As CancellationToken) ExecuteRequestSafe(request, executionToken),
                    Sub()
                        Logger.Log.Error($"{Me.GetType().Name}: Batch execution exceeded timeout of {BATCH_TIMEOUT_MS}ms")
                        GlobalUtility.SendServiceAlert(
                            "DataRequests Batch Timeout",
                            $"Batch execution exceeded timeout of {BATCH_TIMEOUT_MS}ms",
                            "",
                            New Dictionary(Of String, String) From {
                                {"BatchTimeoutMs", BATCH_TIMEOUT_MS.ToString()},
                                {"MaxParallelRequests", MaxParallelRequests.ToString()},
                                {"RequestCount", poRequests.Count.ToString()}
                            })
                    End Sub)

                ' The key returned by the coordinator, or an empty string, becomes the deferred
                ' key for the next run. This line is not reached when the coordinator throws, so
                ' the previous deferred key then stays in place.
                UpdateDeferredRequest(lsFailedRequestKey)
            Finally
                Try

                    ' A save failure is only logged, so CloseConnections still runs; unsaved
                    ' results stay pending for the next save.
                    SaveExecutionResults()

                Catch ex As Exception

                    Try
                        Logger.Log.Error($"{Me.GetType().Name}: Failed to save execution results file.", ex)
                    Catch
                    End Try

                End Try

                CloseConnections()
            End Try

        Catch ex As OperationCanceledException
            Logger.Log.Info($"{Me.GetType().Name}: Execute was cancelled.")
            Throw
        Catch ex As Exception
            Logger.Log.Error($"{Me.GetType().Name}: Execute failed.", ex)
            GlobalUtility.SendServiceAlert("DataRequests Execute Error", ex.Message, ex.StackTrace)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Appends only the pending results to whatever is on disk, then assigns Ids and trims the
    ''' whole document before saving. A file that cannot be parsed, or whose root is not Requests,
    ''' is replaced by a new empty Requests document, dropping its old content. Writes always go to
    ''' the primary path, never the legacy one that LoadExecutionResults may read.
    ''' </summary>
    Private Sub SaveExecutionResults()

        Dim lsResultsFileName As String = ResolveExecutionResultsFilePath()

        SyncLock poResultsLock
            ' With nothing to add, the file is left as it is, even if it holds entries older than
            ' the retention period.
            If poPendingExecutionResults.Count = 0 Then Return

            Dim loDoc As Xml.Linq.XDocument = Nothing
            If IO.File.Exists(lsResultsFileName) Then
                Try
                    loDoc = Xml.Linq.XDocument.Load(lsResultsFileName)
                Catch
                    loDoc = Nothing
                End Try
            End If

            If loDoc Is Nothing OrElse loDoc.Root Is Nothing OrElse loDoc.Root.Name.LocalName <> "Requests" Then
                loDoc = New Xml.Linq.XDocument(New Xml.Linq.XElement("Requests"))
            End If

            For Each loResult In poPendingExecutionResults
                Dim lsXmlResult As String = loResult.getXmlResult()
                ' A result that yields no XML is skipped, and one whose XML cannot be parsed is
                ' logged and skipped. Both are still removed from the pending list after the save.
                If String.IsNullOrEmpty(lsXmlResult) Then Continue For
                Try
                    loDoc.Root.Add(Xml.Linq.XElement.Parse(lsXmlResult))
                Catch ex As Exception
                    Logger.Log.Warn($"{Me.GetType().Name}: Failed to append execution result for request [{loResult.RequestKey}]", ex)
                End Try
            Next

            EnsureExecutionResultIds(loDoc)
            TrimExecutionResultsInDocument(loDoc, True)
            Dim lsDirectoryPath As String = System.IO.Path.GetDirectoryName(lsResultsFileName)
            If Not String.IsNullOrWhiteSpace(lsDirectoryPath) AndAlso Not System.IO.Directory.Exists(lsDirectoryPath) Then
                System.IO.Directory.CreateDirectory(lsDirectoryPath)
            End If

            loDoc.Save(lsResultsFileName)
            ' Cleared only after Save succeeds. If any step above throws, the pending results are
            ' kept and appended again on the next save.
            poPendingExecutionResults.Clear()
        End SyncLock

    End Sub

    ''' <summary>
    ''' Reads history from the primary file or, if that is missing, from the legacy copy in the XML
    ''' config directory. Missing Ids are filled in and old or excess entries are trimmed; the file
    ''' is rewritten only when either step changed it. The in-memory list is then rebuilt from the
    ''' document's elements and pending results are discarded, since everything loaded is already on
    ''' disk. Parse failures are logged and rethrown.
    ''' </summary>
    Private Sub LoadExecutionResults()

        Dim lsResultsFileName As String = ResolveStoredExecutionResultsFilePath()

        If IO.File.Exists(lsResultsFileName) Then
            Try
                Dim loDoc = Xml.Linq.XDocument.Load(lsResultsFileName)

                SyncLock poResultsLock
                    Dim lbDocumentChanged As Boolean = EnsureExecutionResultIds(loDoc)
                    lbDocumentChanged = (TrimExecutionResultsInDocument(loDoc, True) > 0) OrElse lbDocumentChanged
                    If lbDocumentChanged Then
                        loDoc.Save(lsResultsFileName)
                    End If
                    poExecutionResults.Clear()
                    poPendingExecutionResults.Clear()
                    If loDoc.Root IsNot Nothing Then
                        For Each loResultElement As Xml.Linq.XElement In loDoc.Root.Elements()
                            poExecutionResults.Add(New DataRequestExecutionResult(loResultElement))
                        Next
                    End If
                    TrimExecutionResultsInMemory(True)
                End SyncLock
            Catch ex As Exception

                Logger.Log.Error($"{Me.GetType().Name}: Failed to load Execution result", ex)
                Throw
            End Try
        End If

    End Sub

    Public Sub Execute()

        Execute(CancellationToken.None)

    End Sub

    ''' <summary>
    ''' Builds the list under the request lock. A request whose fields fail to map is logged and
    ''' left out, so the result can hold fewer items than the dictionary. An empty dictionary
    ''' returns an empty list with a warning.
    ''' </summary>
    Public Function GetRequestListInfo() As List(Of RequestListItem)

        Dim loResult As New List(Of RequestListItem)

        Try
            SyncLock poRequests
                Logger.Log.Info($"{Me.GetType().Name}: GetRequestListInfo - Total requests loaded: {poRequests.Count}")
                If poRequests.Count = 0 Then
                    Logger.Log.Warn($"{Me.GetType().Name}: No requests found in poRequests dictionary")
                    Return loResult
                End If
                For Each request In poRequests
                    Try
                        Dim loRequest = request.Value
                        loResult.Add(New RequestListItem With {
                        .Status = loRequest.Status,
                        .ReviewStatus = loRequest.ReviewStatus,
                        .LastUpdate = loRequest.LastUpdate,
                        .UpdatedBy = loRequest.UpdatedBy,
                        .Key = loRequest.RequestKey,
                        .Title = loRequest.Title,
                        .IsShared = loRequest.IsShared
                    })
                    Catch ex As Exception
                        Logger.Log.Warn($"{Me.GetType().Name}: Error processing request [{request.Key}]", ex)
                    End Try
                Next
                Logger.Log.Info($"{Me.GetType().Name}: GetRequestListInfo - Returning {loResult.Count} requests")
            End SyncLock
        Catch ex As Exception
            Logger.Log.Error($"{Me.GetType().Name}: Failed to get request list", ex)
            Throw
        End Try

        Return loResult
    End Function

    ''' <summary>
    ''' An unknown key throws InvalidOperationException, which is logged and rethrown. Mapping
    ''' happens under the lock, so the details reflect one consistent state of the request.
    ''' </summary>
    Public Function GetRequestDetailsInfo(requestKey As String) As RequestDetails

        Dim lpDetails As RequestDetails

        Try

            SyncLock poRequests
                If Not poRequests.ContainsKey(requestKey) Then
                    Throw New InvalidOperationException($"Request with key '{requestKey}' not found")
                End If
                Dim loRequest As DataRequest = poRequests(requestKey)
                lpDetails = MapRequestDetails(loRequest)
            End SyncLock

            Return lpDetails

        Catch ex As Exception
            Logger.Log.Error($"{Me.GetType().Name}: Failed to get request details for key [{requestKey}]", ex)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Updates the in-memory request first, then serializes it into a scratch document with a
    ''' Requests root, because ToXmlNode needs an owning document. Both the request XML and its
    ''' sharing are upserted. Everything runs under the request lock, so concurrent edits reach the
    ''' repository in the same order they change memory.
    ''' </summary>
    Public Sub UpdateRequest(request As RequestDetails)
        SyncLock poRequests
            If Not poRequests.ContainsKey(request.Key) Then
                Throw New InvalidOperationException($"Request with key '{request.Key}' not found")
            End If

            poRequests(request.Key).Update(request)
            Dim loDoc As New Xml.XmlDocument()
            loDoc.AppendChild(loDoc.CreateElement("Requests"))
            Dim loRequestNode As Xml.XmlNode = poRequests(request.Key).ToXmlNode(loDoc)
            dataProvider.UpsertDataRequest(loRequestNode.OuterXml)
            dataProvider.UpsertRequestSharing(request.Key, poRequests(request.Key).Sharing)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Records the review decision and persists only the request XML; sharing is not written here.
    ''' </summary>
    Public Sub UpdateRequestReviewStatus(requestKey As String, reviewStatus As String, approver As String, comment As String)
        SyncLock poRequests
            If Not poRequests.ContainsKey(requestKey) Then
                Throw New InvalidOperationException($"Request with key '{requestKey}' not found")
            End If

            poRequests(requestKey).SetReviewDecision(reviewStatus, approver, comment)
            Dim loDoc As New Xml.XmlDocument()
            loDoc.AppendChild(loDoc.CreateElement("Requests"))
            Dim loRequestNode As Xml.XmlNode = poRequests(requestKey).ToXmlNode(loDoc)
            dataProvider.UpsertDataRequest(loRequestNode.OuterXml)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Persists the sharing as read back from the request after SetSharing, not the argument as
    ''' passed.
    ''' </summary>
    Public Sub UpdateSharing(requestKey As String, sharing As SharingInfo)
        SyncLock poRequests
            If Not poRequests.ContainsKey(requestKey) Then
                Throw New InvalidOperationException($"Request with key '{requestKey}' not found")
            End If

            poRequests(requestKey).SetSharing(sharing)
            dataProvider.UpsertRequestSharing(requestKey, poRequests(requestKey).Sharing)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes the request from memory, then asks the repository to delete it, passing who deleted
    ''' it (empty by default).
    ''' </summary>
    Public Sub DeleteRequest(requestKey As String, Optional deletedBy As String = "")
        SyncLock poRequests
            If Not poRequests.ContainsKey(requestKey) Then
                Throw New InvalidOperationException($"Request with key '{requestKey}' not found")
            End If

            poRequests.Remove(requestKey)
            dataProvider.DeleteDataRequest(requestKey, deletedBy)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs a trial through the shared DataRequest.TestRequest without adding the request or using
    ''' the connections opened by Execute.
    ''' </summary>
    Public Function TestRequest(request As RequestDetails) As String
        If request Is Nothing Then
            Throw New ArgumentNullException(NameOf(request))
        End If
        Return DataRequest.TestRequest(request)
    End Function

    ''' <summary>
    ''' Rejects a duplicate key. In demo mode it also rejects any add once the count reaches the
    ''' limit: with a limit of 5 and 5 requests loaded, the sixth add throws. The new request is
    ''' persisted as XML and sharing, the same way as in UpdateRequest.
    ''' </summary>
    Public Sub AddRequest(request As RequestDetails)
        SyncLock poRequests
            If poRequests.ContainsKey(request.Key) Then
                Throw New InvalidOperationException($"Request with key '{request.Key}' already exist")
            End If
            If AdministrationManager.IsDemoMode() Then
                Dim lnMaxRequests As Integer = AdministrationManager.GetDemoMaxDataRequests()
                If poRequests.Count >= lnMaxRequests Then
                    Throw New InvalidOperationException($"Demo mode allows a maximum of {lnMaxRequests.ToString()} data requests.")
                End If
            End If
            ' Add new request
            Dim loRequest As New DataRequest(request)
            poRequests.Add(loRequest.RequestKey, loRequest)

            ' Save to configuration
            Dim loDoc As New Xml.XmlDocument()
            loDoc.AppendChild(loDoc.CreateElement("Requests"))
            Dim loRequestNode As Xml.XmlNode = loRequest.ToXmlNode(loDoc)
            dataProvider.UpsertDataRequest(loRequestNode.OuterXml)
            dataProvider.UpsertRequestSharing(loRequest.RequestKey, loRequest.Sharing)
            loRequest = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Applies sharing from the repository to requests already loaded; requests without an entry
    ''' keep whatever sharing they had. A Nothing result is treated as empty. Any failure is only a
    ''' warning, so construction goes on without sharing.
    ''' </summary>
    Private Sub LoadSharingFromProvider()
        Try
            Dim loSharing As Dictionary(Of String, SharingInfo) = dataProvider.GetRequestSharing()
            If loSharing Is Nothing Then
                loSharing = New Dictionary(Of String, SharingInfo)(StringComparer.OrdinalIgnoreCase)
            End If

            SyncLock poRequests
                For Each loRequest As KeyValuePair(Of String, DataRequest) In poRequests
                    Dim lsRequestKey As String = loRequest.Key
                    Dim loDataRequest As DataRequest = loRequest.Value
                    If loDataRequest Is Nothing Then Continue For
                    Dim loSharingInfo As SharingInfo = Nothing
                    If loSharing.TryGetValue(lsRequestKey, loSharingInfo) Then
                        loDataRequest.SetSharing(loSharingInfo)
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            Logger.Log.Warn($"{Me.GetType().Name}: Failed to load sharing from provider", ex)
        End Try
    End Sub
#End Region

#Region "Methods implementation"

    ''' <summary>
    ''' Opens one connection per key for every request whose trimmed Status equals Active in any
    ''' case and whose source handler needs a database. A missing provider counts as sqlserver. It
    ''' iterates the Requests copy, so the request lock is not held while connections open. On
    ''' failure the connection is disposed, the key is marked unavailable, a failed result is
    ''' recorded and an alert is sent. A failed key is not stored in poConnections, so the next
    ''' active request with the same key tries again and records its own failure.
    ''' </summary>
    Private Sub OpenConnections()
        poConnections = New Dictionary(Of String, DbConnection)()
        poConnectionLocks = New Dictionary(Of String, Object)()
        poUnavailableConnectionKeys.Clear()

        Try

            For Each request In Requests.Values
                If String.Equals(If(request.Status, String.Empty).Trim(), "Active", StringComparison.OrdinalIgnoreCase) AndAlso
                   RequestRequiresDatabaseConnection(request) Then
                    Dim lsKey As String = GetDatabaseConnectionKey(request)
                    If Not poConnections.ContainsKey(lsKey) Then
                        Dim loConn As DbConnection = Nothing
                        Try
                            Try
                                Logger.Log.Debug($"{Me.GetType().Name}: Opening database connection. RequestKey=[{request.RequestKey}] ConnectionId=[{request.ConnectionId}] Provider=[{If(request.Provider, "sqlserver")}]")
                            Catch
                            End Try
                            loConn = DbProviderHelper.CreateConnection(If(request.Provider, "sqlserver"), request.ConnectionString)
                            ' Set a short connection timeout (3 seconds)
                            DbProviderHelper.SetConnectionTimeout(loConn, If(request.Provider, "sqlserver"), 3)
                            loConn.Open()
                            poConnections(lsKey) = loConn
                            poConnectionLocks(lsKey) = New Object()
                        Catch ex As Exception
                            loConn?.Dispose()
                            Logger.Log.Error($"{Me.GetType().Name}: Failed to open connection for key [{lsKey}]", ex)
                            poUnavailableConnectionKeys.Add(lsKey)
                            AddFailedExecutionResult(request, $"Connection open failed: {ex.Message}")
                            GlobalUtility.SendServiceAlert("DataRequests Connection Failed",
                                                           $"Failed to open connection for key [{lsKey}]: {ex.Message}",
                                                           ex.StackTrace,
                                                           BuildRequestAlertContext(request))
                        End Try
                    End If
                End If
            Next

        Catch ex As Exception
            Logger.Log.Error($"{Me.GetType().Name}: OpenConnections failed.", ex)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Close and Dispose are tried separately so a failed Close still disposes, and errors are only
    ''' logged. Unavailable keys are cleared by the next OpenConnections, not here. Does nothing
    ''' when OpenConnections has never run, since poConnections is then Nothing.
    ''' </summary>
    Private Sub CloseConnections()
        If poConnections IsNot Nothing Then
            For Each conn In poConnections
                Try
                    conn.Value?.Close()
                Catch ex As Exception
                    Try
                        Logger.Log.Error($"{Me.GetType().Name}: Error closing connection for key [{conn.Key}]", ex)
                    Catch
                    End Try
                End Try
                Try
                    conn.Value?.Dispose()
                Catch ex As Exception
                    Try
                        Logger.Log.Error($"{Me.GetType().Name}: Error disposing connection for key [{conn.Key}]", ex)
                    Catch
                    End Try
                End Try
            Next
            poConnections.Clear()
            poConnectionLocks.Clear()
        End If
    End Sub

#Region "Request Execution"

    ''' <summary>
    ''' One result object is shared across retry attempts, so its fields show the last attempt. A
    ''' skip returns before any result is recorded. Every other outcome, including cancellation, is
    ''' added to both history lists in the Finally and then trimmed. A final failure, after all
    ''' retries, is logged and alerted once.
    ''' </summary>
    Private Function ExecuteRequestSafe(loRequest As DataRequest, cancellationToken As CancellationToken) As Boolean
        ' Execute with timeout protection and error handling
        ' Returns True on failure, False on success or when the request is skipped
        Dim loResult As New DataRequestExecutionResult With {
            .RequestKey = loRequest.RequestKey
        }
        loResult.LastChecked = DateTime.Now

        Dim lbFailed As Boolean = False
        Dim lbCanBeExecuted As Boolean = True
        Try
            cancellationToken.ThrowIfCancellationRequested()

            ' A skip returns False, so it neither counts as a failure for the coordinator nor
            ' becomes the deferred request.
            If Not loRequest.CanBeExecuted Then
                lbCanBeExecuted = False
                Try
                    Logger.Log.Warn($"{Me.GetType().Name}: Request skipped by schedule/interval. RequestKey=[{loRequest.RequestKey}]")
                Catch
                End Try
                Return False
            End If

            ' With the default RETRY_COUNT of 0, the operation runs once. Each attempt that leaves
            ' Success False throws so the policy can retry it, and the last failure's exception
            ' reaches the catch below.
            Dim loRetryPolicy As New ExecutionRetryPolicy(RETRY_COUNT, RETRY_DELAY_MS, RETRY_MAX_DELAY_MS)
            loResult.AttemptCount = loRetryPolicy.Execute(
                Sub(attempt As Integer)
                    loResult.AttemptCount = attempt

                    If RequestRequiresDatabaseConnection(loRequest) Then
                        Dim lsKey As String = GetDatabaseConnectionKey(loRequest)
                        ' Without an open connection the attempt throws. With retries enabled,
                        ' each retry fails the same way, because connections are not reopened
                        ' during a run.
                        If poUnavailableConnectionKeys.Contains(lsKey) OrElse Not poConnections.ContainsKey(lsKey) Then
                            Throw New InvalidOperationException("Connection unavailable for execution")
                        End If

                        Dim loConn As DbConnection = poConnections(lsKey)
                        ' Holding the per-key lock serializes requests that share this connection,
                        ' even when MaxParallelRequests is above 1.
                        SyncLock poConnectionLocks(lsKey)
                            ExecuteRequestCore(loRequest, loResult, loConn, cancellationToken)
                        End SyncLock
                    Else
                        ' Non-database source types manage their own connections.
                        ExecuteRequestCore(loRequest, loResult, Nothing, cancellationToken)
                    End If

                    If Not loResult.Success Then
                        Throw New InvalidOperationException(If(loResult.ErrorMessage, "Request returned False"))
                    End If
                End Sub,
                cancellationToken,
                Sub(failedAttempt As Integer, delay As TimeSpan, failure As Exception)
                    Logger.Log.Warn($"{Me.GetType().Name}: Request execution attempt {failedAttempt} failed for [{loRequest.RequestKey}]. Retrying in {CInt(delay.TotalMilliseconds)}ms.", failure)
                End Sub)

            If Not loResult.Success Then
                lbFailed = True
            End If
        Catch ex As OperationCanceledException
            ' The cancelled result is still recorded by the Finally, because lbCanBeExecuted is
            ' still True.
            loResult.Success = False
            loResult.ErrorMessage = "Execution was cancelled"
            Throw
        Catch ex As Exception
            loResult.Success = False
            loResult.ErrorMessage = ex.Message
            lbFailed = True
            Logger.Log.Error($"{Me.GetType().Name}: Data request failed [{loRequest.RequestKey}]", ex)
            Try
                GlobalUtility.SendServiceAlert("DataRequests Request Execution Failed",
                                               $"Request execution failed: {ex.Message}",
                                               ex.StackTrace,
                                               BuildRequestAlertContext(loRequest))
            Catch
            End Try
        Finally
            ' Mark end time if the result was marked as started
            Try
                If loResult.StartTime.HasValue Then loResult.MarkEnd()
            Catch
            End Try
            ' Record the result unless the request was skipped
            If lbCanBeExecuted Then
                SyncLock poResultsLock
                    If poExecutionResults Is Nothing Then poExecutionResults = New List(Of DataRequestExecutionResult)()
                    ' Add to in-memory list
                    poExecutionResults.Add(loResult)
                    poPendingExecutionResults.Add(loResult)
                    TrimExecutionResultsInMemory(True)
                End SyncLock
            End If

        End Try

        Return lbFailed

    End Function

    ''' <summary>
    ''' Called once per attempt, so MarkStart runs on every attempt that reaches it. When the
    ''' request's execute returns True, the time is stored on the request as an ISO 8601 round-trip
    ''' string; failures in that bookkeeping are logged and do not change the outcome. A False
    ''' return leaves Success False with a fixed message, which the retry operation turns into an
    ''' exception.
    ''' </summary>
    Private Sub ExecuteRequestCore(loRequest As DataRequest, loResult As DataRequestExecutionResult, Optional loConn As DbConnection = Nothing, Optional cancellationToken As CancellationToken = Nothing)

        loResult.MarkStart()
        Try
            Logger.Log.Debug($"{Me.GetType().Name}: Executing request. RequestKey=[{loRequest.RequestKey}] SourceType=[{loRequest.DataSourceType}] ConnectionId=[{loRequest.ConnectionId}] User=[{loRequest.UpdatedBy}]")
        Catch
        End Try

        If loRequest.execute(loConn, cancellationToken) Then

            Try

                Logger.Log.Info($"{Me.GetType().Name}: key = '{loRequest.RequestKey}'")
                Logger.Log.Info($"{Me.GetType().Name}: lastruntime = {DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")}")

                Try
                    loRequest.UpdateExecutionInfo(DateTime.Now.ToString("o"), False)
                Catch ex As Exception
                    Logger.Log.Warn($"{Me.GetType().Name}: Failed to update in-memory execution info for request [{loRequest.RequestKey}]", ex)
                End Try

            Catch ex As Exception
                Logger.Log.Error($"{Me.GetType().Name}: Error updating execution info for request [{loRequest.RequestKey}]", ex)
            End Try

            loResult.Success = True

            Return

        End If

        loResult.Success = False
        loResult.ErrorMessage = "Request returned False"

    End Sub

    ''' <summary>
    ''' Prefers StartTime and falls back to LastChecked. Nothing gives DateTime.MinValue, which the
    ''' trims exempt from the age cutoff and sort as oldest.
    ''' </summary>
    Private Function GetResultTimestamp(result As DataRequestExecutionResult) As DateTime
        If result Is Nothing Then Return DateTime.MinValue
        Return If(result.StartTime.HasValue, result.StartTime.Value, result.LastChecked)
    End Function

    ''' <summary>
    ''' Looks up the handler in RequestSourceHandlerRegistry by DataSourceType; a Nothing request
    ''' throws ArgumentNullException.
    ''' </summary>
    Private Shared Function ResolveSourceHandler(loRequest As DataRequest) As IRequestSourceHandler
        If loRequest Is Nothing Then
            Throw New ArgumentNullException(NameOf(loRequest))
        End If

        Return RequestSourceHandlerRegistry.Resolve(loRequest.DataSourceType)
    End Function

    Private Shared Function RequestRequiresDatabaseConnection(loRequest As DataRequest) As Boolean
        Return ResolveSourceHandler(loRequest).RequiresDatabaseConnection
    End Function

    ''' <summary>
    ''' A missing provider counts as sqlserver, matching OpenConnections. For example, provider
    ''' Nothing with "Server=a;Database=b" gives "sqlserver|Server=a;Database=b", the same key as
    ''' provider "sqlserver" with that string.
    ''' </summary>
    Private Shared Function GetDatabaseConnectionKey(loRequest As DataRequest) As String
        Dim lsProvider As String = If(loRequest.Provider, "sqlserver")
        Dim lsConnectionString As String = If(loRequest.ConnectionString, String.Empty)
        Return lsProvider & "|" & lsConnectionString
    End Function

    ''' <summary>
    ''' Retention days are read from settings on each call, clamped to 0–366, default 30; a value of
    ''' 0 clears the whole list. Entries older than the cutoff are removed, except those with no
    ''' timestamp. Then, grouping by key without regard to case, only the newest
    ''' MAX_RESULTS_PER_REQUEST (at least 1) per key are kept, and the survivors are re-sorted
    ''' oldest first. For example, with the default 5 and 7 results for one key, its 2 oldest are
    ''' dropped. Every caller holds poResultsLock.
    ''' </summary>
    Private Sub TrimExecutionResultsInMemory(Optional applyRetention As Boolean = False)
        Dim lnRetentionDays As Integer = If(
            applyRetention,
            Math.Min(366, Math.Max(0, GetConfigValue("DataRequests-ExecutionHistoryRetentionDays", 30))),
            0)
        If applyRetention AndAlso lnRetentionDays = 0 Then
            poExecutionResults.Clear()
            Exit Sub
        End If

        If applyRetention Then
            Dim ldCutoff As DateTime = DateTime.Now.AddDays(-lnRetentionDays)
            poExecutionResults.RemoveAll(Function(item)
                                             Dim ldTimestamp As DateTime = GetResultTimestamp(item)
                                             Return ldTimestamp <> DateTime.MinValue AndAlso ldTimestamp < ldCutoff
                                         End Function)
        End If

        Dim loGroups As New Dictionary(Of String, List(Of DataRequestExecutionResult))(StringComparer.OrdinalIgnoreCase)
        Dim lnMaxPerRequest As Integer = Math.Max(1, MAX_RESULTS_PER_REQUEST)

        For Each loResult In poExecutionResults
            If loResult Is Nothing Then Continue For

            Dim lsRequestKey As String = If(loResult.RequestKey, String.Empty)
            If Not loGroups.ContainsKey(lsRequestKey) Then
                loGroups.Add(lsRequestKey, New List(Of DataRequestExecutionResult)())
            End If
            loGroups(lsRequestKey).Add(loResult)
        Next

        Dim loTrimmedResults As New List(Of DataRequestExecutionResult)()

        For Each loGroup In loGroups
            loGroup.Value.Sort(Function(a, b) GetResultTimestamp(b).CompareTo(GetResultTimestamp(a)))

            Dim lnKeepCount As Integer = Math.Min(lnMaxPerRequest, loGroup.Value.Count)
            For lnIndex As Integer = 0 To lnKeepCount - 1
                loTrimmedResults.Add(loGroup.Value(lnIndex))
            Next
        Next

        loTrimmedResults.Sort(Function(a, b) GetResultTimestamp(a).CompareTo(GetResultTimestamp(b)))

        poExecutionResults.Clear()
        poExecutionResults.AddRange(loTrimmedResults)
    End Sub

    ''' <summary>
    ''' Applies the same retention and per-key limit as TrimExecutionResultsInMemory to the XML
    ''' elements, removing them in place. The key comes from each element's Key child and the time
    ''' from GetElementTimestamp. Returns how many elements were removed, which callers use to
    ''' decide whether to save. The retention pass iterates a ToList copy so removals do not disturb
    ''' the enumeration.
    ''' </summary>
    Private Function TrimExecutionResultsInDocument(doc As Xml.Linq.XDocument, Optional applyRetention As Boolean = False) As Integer
        Dim lnRemovedCount As Integer
        If doc Is Nothing OrElse doc.Root Is Nothing Then Return 0
        lnRemovedCount = 0
        Dim lnRetentionDays As Integer = If(
            applyRetention,
            Math.Min(366, Math.Max(0, GetConfigValue("DataRequests-ExecutionHistoryRetentionDays", 30))),
            0)
        If applyRetention AndAlso lnRetentionDays = 0 Then
            lnRemovedCount = doc.Root.Elements().Count()
            doc.Root.RemoveNodes()
            Return lnRemovedCount
        End If

        If applyRetention Then

            Dim ldCutoff As DateTime = DateTime.Now.AddDays(-lnRetentionDays)

            For Each loElement In doc.Root.Elements().ToList()
                Dim ldTimestamp As DateTime = GetElementTimestamp(loElement)
                If ldTimestamp <> DateTime.MinValue AndAlso ldTimestamp < ldCutoff Then
                    loElement.Remove()
                    lnRemovedCount += 1
                End If
            Next

        End If

        Dim loElements As New List(Of Xml.Linq.XElement)()
        For Each loElement In doc.Root.Elements()
            loElements.Add(loElement)
        Next

        Dim loGroups As New Dictionary(Of String, List(Of Xml.Linq.XElement))(StringComparer.OrdinalIgnoreCase)
        For Each loElement In loElements
            Dim lsRequestKey As String = loElement.Element("Key")?.Value
            lsRequestKey = If(lsRequestKey, String.Empty)
            If Not loGroups.ContainsKey(lsRequestKey) Then
                loGroups.Add(lsRequestKey, New List(Of Xml.Linq.XElement)())
            End If
            loGroups(lsRequestKey).Add(loElement)
        Next

        Dim lnMaxPerRequest As Integer = Math.Max(1, MAX_RESULTS_PER_REQUEST)

        For Each loGroup In loGroups
            loGroup.Value.Sort(Function(a, b) GetElementTimestamp(b).CompareTo(GetElementTimestamp(a)))

            ' After sorting newest first, indexes from the limit onward are the excess: with a
            ' limit of 5 and 8 elements, indexes 5 to 7 are removed.
            For lnIndex As Integer = lnMaxPerRequest To loGroup.Value.Count - 1
                loGroup.Value(lnIndex).Remove()
                lnRemovedCount += 1
            Next
        Next
        Return lnRemovedCount
    End Function

    ''' <summary>
    ''' Gives each element that lacks a non-blank Id child a new one as its first child: a GUID in
    ''' 32-digit hex form, so DeleteExecutionResults can target it. Returns whether anything was
    ''' added.
    ''' </summary>
    Private Function EnsureExecutionResultIds(doc As Xml.Linq.XDocument) As Boolean
        If doc Is Nothing OrElse doc.Root Is Nothing Then
            Return False
        End If

        Dim lbDocumentChanged As Boolean = False
        For Each loElement In doc.Root.Elements()
            Dim loIdElement As Xml.Linq.XElement = loElement.Element("Id")
            If loIdElement IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(loIdElement.Value) Then
                Continue For
            End If

            loElement.AddFirst(New Xml.Linq.XElement("Id", Guid.NewGuid().ToString("N")))
            lbDocumentChanged = True
        Next
        Return lbDocumentChanged
    End Function

    ''' <summary>
    ''' StartTime wins when present and parseable, then LastChecked; otherwise MinValue is returned.
    ''' Parsing uses DateTime.TryParse with the current culture.
    ''' </summary>
    Private Function GetElementTimestamp(element As Xml.Linq.XElement) As DateTime
        If element Is Nothing Then Return DateTime.MinValue

        Dim ldTimestamp As DateTime
        Dim lsStartTime As String = element.Element("StartTime")?.Value
        If Not String.IsNullOrWhiteSpace(lsStartTime) AndAlso DateTime.TryParse(lsStartTime, ldTimestamp) Then
            Return ldTimestamp
        End If

        Dim lsLastChecked As String = element.Element("LastChecked")?.Value
        If Not String.IsNullOrWhiteSpace(lsLastChecked) AndAlso DateTime.TryParse(lsLastChecked, ldTimestamp) Then
            Return ldTimestamp
        End If

        Return DateTime.MinValue
    End Function

    ''' <summary>
    ''' A configured relative name is combined with the application base directory. A missing, blank
    ''' or unreadable setting gives RequestsExecutionResults.xml in that directory.
    ''' </summary>
    Private Function ResolveExecutionResultsFilePath() As String
        Try
            Dim lsConfiguredPath = Settings.GetConfigXML("DataRequests-ExecutionResultsFileName")?.Value?.Trim()
            If Not String.IsNullOrWhiteSpace(lsConfiguredPath) Then
                If IO.Path.IsPathRooted(lsConfiguredPath) Then
                    Return lsConfiguredPath
                End If
                Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, lsConfiguredPath)
            End If
        Catch
        End Try
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RequestsExecutionResults.xml")
    End Function

    ''' <summary>
    ''' Reads prefer the primary path, then a copy in the XML config directory; when neither exists,
    ''' the primary path is returned. Because saves always write the primary path, the legacy copy
    ''' stops being read after the first save.
    ''' </summary>
    Private Function ResolveStoredExecutionResultsFilePath() As String
        Dim lsPrimaryPath As String = ResolveExecutionResultsFilePath()
        If IO.File.Exists(lsPrimaryPath) Then
            Return lsPrimaryPath
        End If

        Dim lsLegacyPath As String = IO.Path.Combine(GlobalUtility.XmlConfigDirectory, "RequestsExecutionResults.xml")
        If IO.File.Exists(lsLegacyPath) Then
            Return lsLegacyPath
        End If

        Return lsPrimaryPath
    End Function

    ''' <summary>
    ''' Returns the configured integer, ignoring trailing spaces. A missing, blank or non-numeric
    ''' value returns the default silently; only an exception from reading settings is logged. There
    ''' is no range check here, so callers clamp where needed.
    ''' </summary>
    Private Function GetConfigValue(configPath As String, defaultValue As Integer) As Integer
        Try
            Dim configNode As Xml.XmlNode = Settings.GetConfigXML(configPath)
            If configNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(configNode.Value) Then
                Dim value As Integer = 0
                If Integer.TryParse(configNode.Value.TrimEnd(), value) Then Return value
            End If
        Catch ex As Exception
            Try
                Logger.Log.Warn($"{Me.GetType().Name}: Failed to load config value from [{configPath}], using default value [{defaultValue}]", ex)
            Catch
            End Try
        End Try
        Return defaultValue
    End Function

    ''' <summary>
    ''' Records a failure that happened outside ExecuteRequestSafe, such as a connection that would
    ''' not open. The key is the override if it is non-blank, otherwise the request's key, otherwise
    ''' GENERIC_CONNECTION. Any exception is swallowed so recording cannot break the caller.
    ''' </summary>
    Private Sub AddFailedExecutionResult(loRequest As DataRequest, errorMessage As String, Optional overrideRequestKey As String = Nothing)
        Try
            Dim lsRequestKey = If(overrideRequestKey, String.Empty).Trim()
            If String.IsNullOrWhiteSpace(lsRequestKey) Then
                lsRequestKey = If(loRequest?.RequestKey, String.Empty)
            End If
            If String.IsNullOrWhiteSpace(lsRequestKey) Then
                lsRequestKey = "GENERIC_CONNECTION"
            End If

            Dim loResult As New DataRequestExecutionResult With {
                .RequestKey = lsRequestKey,
                .LastChecked = DateTime.Now,
                .Success = False,
                .ErrorMessage = errorMessage
            }
            loResult.MarkStart()
            SyncLock poResultsLock
                If poExecutionResults Is Nothing Then poExecutionResults = New List(Of DataRequestExecutionResult)()
                poExecutionResults.Add(loResult)
                poPendingExecutionResults.Add(loResult)
                TrimExecutionResultsInMemory(True)
            End SyncLock
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Builds the context sent with alerts. Nothing fields become empty strings, and a Nothing
    ''' request gives an empty dictionary.
    ''' </summary>
    Private Function BuildRequestAlertContext(loRequest As DataRequest) As Dictionary(Of String, String)
        Dim loContext As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If loRequest Is Nothing Then Return loContext

        loContext("RequestKey") = If(loRequest.RequestKey, "")
        loContext("RequestTitle") = If(loRequest.Title, "")
        loContext("SourceType") = If(loRequest.DataSourceType, "")
        loContext("ConnectionId") = If(loRequest.ConnectionId, "")
        loContext("Provider") = If(loRequest.Provider, "")
        loContext("RequestFile") = If(loRequest.DataFilename, "")
        loContext("UpdatedBy") = If(loRequest.UpdatedBy, "")

        Return loContext
    End Function

    ''' <summary>
    ''' Takes the requests in the order the dictionary enumerates them. If a deferred key is set and
    ''' found (case-insensitively), the plan is rotated: the requests after it come first, then
    ''' those before it, and the deferred one last. For example, A, B, C, D with C deferred becomes
    ''' D, A, B, C. With zero or one request, or no match, the order is unchanged.
    ''' </summary>
    Private Function BuildExecutionPlan() As List(Of DataRequest)
        Dim loPlan As New List(Of DataRequest)()
        SyncLock poRequests
            For Each loRequest As DataRequest In poRequests.Values
                loPlan.Add(loRequest)
            Next
        End SyncLock

        If loPlan.Count <= 1 Then
            Return loPlan
        End If

        Dim lsDeferredRequestKey As String = String.Empty
        SyncLock poExecutionOrderLock
            lsDeferredRequestKey = psDeferredRequestKey
        End SyncLock

        If String.IsNullOrWhiteSpace(lsDeferredRequestKey) Then
            Return loPlan
        End If

        Dim lnDeferredIndex As Integer = -1
        For i As Integer = 0 To loPlan.Count - 1
            If String.Equals(If(loPlan(i).RequestKey, String.Empty), lsDeferredRequestKey, StringComparison.OrdinalIgnoreCase) Then
                lnDeferredIndex = i
                Exit For
            End If
        Next

        If lnDeferredIndex < 0 Then
            Return loPlan
        End If

        Dim loReordered As New List(Of DataRequest)(loPlan.Count)
        For i As Integer = lnDeferredIndex + 1 To loPlan.Count - 1
            loReordered.Add(loPlan(i))
        Next

        For i As Integer = 0 To lnDeferredIndex - 1
            loReordered.Add(loPlan(i))
        Next

        loReordered.Add(loPlan(lnDeferredIndex))
        Return loReordered
    End Function

    ''' <summary>
    ''' Stores the failed key returned by the coordinator, trimmed. An empty key clears the
    ''' deferral, so the next plan keeps dictionary order.
    ''' </summary>
    Private Sub UpdateDeferredRequest(failedRequestKey As String)
        SyncLock poExecutionOrderLock
            psDeferredRequestKey = If(failedRequestKey, String.Empty).Trim()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns a copy made under the lock, so callers can read it while runs add results.
    ''' </summary>
    Public Function GetLastExecutionResults() As List(Of DataRequestExecutionResult)

        SyncLock poResultsLock
            If poExecutionResults Is Nothing Then
                Return New List(Of DataRequestExecutionResult)()
            End If

            Return New List(Of DataRequestExecutionResult)(poExecutionResults)
        End SyncLock

    End Function

    ''' <summary>
    ''' Ids are trimmed, blanks are dropped, and matching ignores case; an empty set returns 0
    ''' without touching the file. Matches are removed from both history lists and from the stored
    ''' file by their Id child, and the file is saved whenever it exists. The count is of distinct
    ''' ids actually removed anywhere. For example, " a1 " and "A1" for a result present both in
    ''' memory and on disk count as 1.
    ''' </summary>
    Public Function DeleteExecutionResults(executionIds As IEnumerable(Of String)) As Integer

        Dim loExecutionIds As HashSet(Of String) = New HashSet(Of String)(
            (If(executionIds, Enumerable.Empty(Of String)())) _
                .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
                .Select(Function(value) value.Trim()),
            StringComparer.OrdinalIgnoreCase)

        If loExecutionIds.Count = 0 Then
            Return 0
        End If

        SyncLock poResultsLock
            Dim loDeletedIds As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            poExecutionResults.RemoveAll(Function(item)
                                             Dim llDeleted = item IsNot Nothing AndAlso loExecutionIds.Contains(If(item.ExecutionId, String.Empty))
                                             If llDeleted Then loDeletedIds.Add(item.ExecutionId)
                                             Return llDeleted
                                         End Function)

            poPendingExecutionResults.RemoveAll(Function(item)
                                                     Dim llDeleted = item IsNot Nothing AndAlso loExecutionIds.Contains(If(item.ExecutionId, String.Empty))
                                                     If llDeleted Then loDeletedIds.Add(item.ExecutionId)
                                                     Return llDeleted
                                                 End Function)

            Dim lsResultsFileName As String = ResolveStoredExecutionResultsFilePath()
            If IO.File.Exists(lsResultsFileName) Then
                Dim loDoc = Xml.Linq.XDocument.Load(lsResultsFileName)
                If loDoc.Root IsNot Nothing Then
                    For Each loElement As Xml.Linq.XElement In loDoc.Root.Elements().ToList()
                        Dim lsExecutionId As String = loElement.Element("Id")?.Value
                        If Not String.IsNullOrWhiteSpace(lsExecutionId) AndAlso loExecutionIds.Contains(lsExecutionId.Trim()) Then
                            loDeletedIds.Add(lsExecutionId.Trim())
                            loElement.Remove()
                        End If
                    Next
                    loDoc.Save(lsResultsFileName)
                End If
            End If

            Return loDeletedIds.Count
        End SyncLock

    End Function

    ''' <summary>
    ''' Applies retention and the per-key limit to memory and to the stored file. The return value
    ''' counts only in-memory removals: 12 results before and 9 after gives 3. File removals are
    ''' saved but not counted.
    ''' </summary>
    Public Function PruneExecutionResults() As Integer

        SyncLock poResultsLock
            Dim lnRemovedCount As Integer = poExecutionResults.Count
            TrimExecutionResultsInMemory(True)

            Dim lsResultsFileName As String = ResolveStoredExecutionResultsFilePath()
            If IO.File.Exists(lsResultsFileName) Then
                Dim loDoc = Xml.Linq.XDocument.Load(lsResultsFileName)
                Dim lbDocumentChanged As Boolean = EnsureExecutionResultIds(loDoc)
                Dim lnPersistedRemovedCount As Integer = TrimExecutionResultsInDocument(loDoc, True)
                If lbDocumentChanged OrElse lnPersistedRemovedCount > 0 Then
                    loDoc.Save(lsResultsFileName)
                End If
            End If

            Return Math.Max(0, lnRemovedCount - poExecutionResults.Count)
        End SyncLock

    End Function

#End Region

#End Region

#Region "Dispose"

    ''' <summary>
    ''' Turns off the watcher's events before detaching and disposing it, then stops and disposes
    ''' the timer, and finally closes connections. Each step has its own catch, so one failure does
    ''' not skip the rest.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        Try

            ' Stop and dispose file watcher
            If poFileWatcher IsNot Nothing Then
                Try
                    poFileWatcher.EnableRaisingEvents = False
                Catch : End Try
                Try
                    RemoveHandler poFileWatcher.Changed, AddressOf OnRequestsFileChanged
                Catch : End Try
                Try
                    RemoveHandler poFileWatcher.Created, AddressOf OnRequestsFileChanged
                Catch : End Try
                Try
                    RemoveHandler poFileWatcher.Renamed, AddressOf OnRequestsFileRenamed
                Catch : End Try
                Try
                    poFileWatcher.Dispose()
                Catch : End Try
                poFileWatcher = Nothing
            End If

            If poWatcherTimer IsNot Nothing Then
                Try
                    poWatcherTimer.Change(Timeout.Infinite, Timeout.Infinite)
                Catch : End Try
                Try
                    poWatcherTimer.Dispose()
                Catch : End Try
                poWatcherTimer = Nothing
            End If

        Catch : End Try

        ' Close all database connections
        CloseConnections()

        ' Suppress finalization to indicate that dispose has been called.
        GC.SuppressFinalize(Me)

    End Sub

#End Region

#Region "Types conversion"

    ''' <summary>
    ''' Several fields are renamed on the way: Day becomes DaysOfWeek, StartHour becomes StartTime,
    ''' RunEveryMin becomes Interval, AddRowNum becomes AddRowNumber and Email_NODATA becomes
    ''' MailNoDATA. LastExecution is formatted as yyyy-MM-dd HH:mm:ss.
    ''' </summary>
    Private Function MapRequestDetails(toDataRequest As DataRequest) As RequestDetails
        Dim lsProvider As String = toDataRequest.Provider
        Dim lsConnectionString As String = toDataRequest.ConnectionString

        ' If ConnectionId is set, clear Provider and ConnectionString
        If Not String.IsNullOrWhiteSpace(toDataRequest.ConnectionId) Then
            lsProvider = ""
            lsConnectionString = ""
        End If

        Return New RequestDetails With {
            .Status = toDataRequest.Status,
            .ReviewStatus = toDataRequest.ReviewStatus,
            .Key = toDataRequest.RequestKey,
            .Title = toDataRequest.Title,
            .LastUpdate = toDataRequest.LastUpdate,
            .UpdatedBy = toDataRequest.UpdatedBy,
            .Owner = toDataRequest.Owner,
            .Data = New DataInfo With {
                .SourceType = toDataRequest.DataSourceType,
                .Provider = lsProvider,
                .ConnectionId = toDataRequest.ConnectionId,
                .ConnectionString = lsConnectionString,
                .FileName = toDataRequest.DataFilename,
                .DataRequest = toDataRequest.getSQL,
                .SortBy = toDataRequest.DataSortBy,
                .Parameters = MapDataParameters(toDataRequest),
                .WebServiceType = toDataRequest.WebServiceType,
                .WebServiceUrl = toDataRequest.WebServiceUrl,
                .WebServiceMethod = toDataRequest.WebServiceMethod,
                .WebServiceSoapAction = toDataRequest.WebServiceSoapAction,
                .WebServiceHeaders = toDataRequest.WebServiceHeaders,
                .WebServiceBody = toDataRequest.WebServiceBody,
                .GraphResource = toDataRequest.GraphResource,
                .ODataUrl = toDataRequest.ODataUrl,
                .ODataHeaders = toDataRequest.ODataHeaders,
                .SourceFolder = toDataRequest.SourceFolder,
                .FilePattern = toDataRequest.FilePattern,
                .FileFormat = toDataRequest.FileFormat,
                .ArchiveFolder = toDataRequest.ArchiveFolder,
                .ArchiveTimestampPosition = toDataRequest.ArchiveTimestampPosition,
                .MoveOnly = toDataRequest.MoveOnly,
                .IncrementalEnabled = toDataRequest.IncrementalEnabled,
                .IncrementalField = toDataRequest.IncrementalField,
                .IncrementalInitialValue = toDataRequest.IncrementalInitialValue,
                .MaxPages = toDataRequest.MaxPages,
                .SourceTimeoutSeconds = toDataRequest.SourceTimeoutSeconds,
                .TransformationDefinition = toDataRequest.TransformationDefinition
            },
            .Execution = New ExecutionInfo With {
                .Force = toDataRequest.Force,
                .DaysOfWeek = toDataRequest.Day,
                .SpecificDays = toDataRequest.SpecificDays,
                .StartTime = toDataRequest.StartHour,
                .EndTime = toDataRequest.EndHour,
                .Interval = toDataRequest.RunEveryMin,
                .LastRunTime = toDataRequest.LastExecution.ToString("yyyy-MM-dd HH:mm:ss")
            },
            .Output = New OutputInfo With {
                .Type = toDataRequest.Type,
                .XsltFileName = toDataRequest.XsltFileName,
                .XsltContent = toDataRequest.XsltContent,
                .ConvertJsonToXml = toDataRequest.ConvertJsonToXml,
                .HTML_Top = toDataRequest.HTML_Top,
                .HTML_Bottom = toDataRequest.HTML_Bottom,
                .AddRecordCount = toDataRequest.AddRecordCount,
                .AddRowNumber = toDataRequest.AddRowNum,
                .AttachmentFormat = toDataRequest.AttachmentFormat,
                .HtmlTemplateFile = toDataRequest.HtmlTemplateFile,
                .EmailTemplateFile = toDataRequest.EmailTemplateFile,
                .DestinationDefinition = toDataRequest.DestinationDefinition,
                .StoreResult = toDataRequest.StoreResult,
                .MailNoDATA = toDataRequest.Email_NODATA,
                .MailFrom = toDataRequest.EmailFROM,
                .MailTO = toDataRequest.EmailTO,
                .MailCC = toDataRequest.EmailCC,
                .MailBCC = toDataRequest.EmailBCC
            },
            .Sharing = toDataRequest.Sharing
        }
    End Function
    ''' <summary>
    ''' A request with no parameter set gives an empty list. Otherwise each item's ParameterName and
    ''' ReplaceBy become Name and Value, in the order the Items dictionary enumerates.
    ''' </summary>
    Private Shared Function MapDataParameters(toDataRequest As DataRequest) As List(Of RequestParameter)
        Dim loParameters As New List(Of RequestParameter)
        If toDataRequest.DataParameters Is Nothing Then Return loParameters
        For Each parameter In toDataRequest.DataParameters.Items.Values
            loParameters.Add(New RequestParameter With {
                .Name = parameter.ParameterName,
                .Value = parameter.ReplaceBy
            })
        Next
        Return loParameters
    End Function

#End Region


End Class
