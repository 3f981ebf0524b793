Imports System.Xml
Imports System.Threading
Imports System.IO

''' <summary>
''' Provides access to shared operational configuration values.
''' </summary>
Public NotInheritable Class OperationalSettings
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Reads an integer config value with a default fallback and clamps it.
    ''' </summary>
    Public Shared Function GetInteger(ByVal sectionName As String, ByVal key As String, ByVal defaultValue As Integer, ByVal minimumValue As Integer, ByVal maximumValue As Integer) As Integer
        ' Lookup errors, such as a missing Settings.xml, are logged and the default is used
        ' instead of throwing. The nested Try keeps a logging failure from escaping.
        Try
            ' The lookup key is Section-Key, the same composite form InitConfig stores in the
            ' cache.
            Dim cNode As XmlNode = Settings.GetConfigXML(sectionName & "-" & key)
            Dim value As Integer
            ' A missing key or a value that does not parse falls through to the default.
            If Not cNode Is Nothing AndAlso Integer.TryParse(cNode.Value, value) Then
                ' Both read values and the default are clamped: with minimum 1 and maximum 10,
                ' 25 gives 10 and -3 gives 1. If minimum exceeds maximum, the minimum always
                ' wins.
                Return Math.Max(minimumValue, Math.Min(maximumValue, value))
            End If
        Catch ex As Exception
            Try
                Logger.Log.Warn($"Unable to read operational setting {sectionName}/{key}; using {defaultValue}.", ex)
            Catch
            End Try
        End Try

        Return Math.Max(minimumValue, Math.Min(maximumValue, defaultValue))
    End Function

    ''' <summary>
    ''' Reads a long config value with a default fallback and clamps it.
    ''' </summary>
    Public Shared Function GetLong(ByVal sectionName As String, ByVal key As String, ByVal defaultValue As Long, ByVal minimumValue As Long, ByVal maximumValue As Long) As Long
        Try
            Dim cNode As XmlNode = Settings.GetConfigXML(sectionName & "-" & key)
            Dim value As Long
            If Not cNode Is Nothing AndAlso Long.TryParse(cNode.Value, value) Then
                Return Math.Max(minimumValue, Math.Min(maximumValue, value))
            End If
        Catch ex As Exception
            Try
                Logger.Log.Warn($"Unable to read operational setting {sectionName}/{key}; using {defaultValue}.", ex)
            Catch
            End Try
        End Try

        Return Math.Max(minimumValue, Math.Min(maximumValue, defaultValue))
    End Function

    ''' <summary>
    ''' Reads a string config value with a default fallback.
    ''' </summary>
    Public Shared Function GetString(ByVal sectionName As String, ByVal key As String, ByVal defaultValue As String) As String
        Try
            Dim cNode As XmlNode = Settings.GetConfigXML(sectionName & "-" & key)
            ' A blank or whitespace-only value counts as missing, and a present value is
            ' returned trimmed.
            If Not cNode Is Nothing AndAlso Not String.IsNullOrWhiteSpace(cNode.Value) Then
                Return cNode.Value.Trim()
            End If
        Catch ex As Exception
            Try
                Logger.Log.Warn($"Unable to read operational setting {sectionName}/{key}; using the default value.", ex)
            Catch
            End Try
        End Try

        ' Never returns Nothing: a missing default becomes an empty string.
        Return If(defaultValue, String.Empty)
    End Function
End Class

Public Class Settings
    ''' <summary>
    ''' Read without the lock as a fast path in New and GetConfigXML; InitConfig checks it again
    ''' under the write lock.
    ''' </summary>
    Private Shared plLoaded As Boolean = False
    ''' <summary>
    ''' Maps "Section-Key" to the live value attribute of the loaded document. Keys are
    ''' case-sensitive.
    ''' </summary>
    Private Shared ReadOnly poConfig As New Dictionary(Of String, XmlNode)
    Private Shared psFileName As String = String.Empty

    ' Thread-safe lock for preventing concurrent file access and dictionary modifications
    Private Shared ReadOnly configLock As New ReaderWriterLockSlim(LockRecursionPolicy.SupportsRecursion)

    ' File modification tracking
    Private Shared lastModifiedTime As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Fixed when the type is initialised. SetConfigXML and InitConfig always use this path,
    ''' whatever FileName holds.
    ''' </summary>
    Private Shared ReadOnly configFilePath As String = GlobalUtility.XmlConfigDirectory & "Settings.xml"

    Public Shared Property FileName() As String
        Get
            ' Use read lock for thread-safe access
            configLock.EnterReadLock()
            Try
                FileName = psFileName
            Finally
                configLock.ExitReadLock()
            End Try
        End Get
        Set(ByVal value As String)
            ' Use write lock for thread-safe modification
            configLock.EnterWriteLock()
            Try
                ' A Nothing value throws here.
                psFileName = value.Trim
            Finally
                configLock.ExitWriteLock()
            End Try
        End Set
    End Property

    Public Sub New()
        If plLoaded = False Then
            InitConfig()
        End If
    End Sub

    ''' <summary>
    ''' Loads the file on every call and bypasses the cache. tsNode is appended directly to the
    ''' root path, so it must start with "/". Every failure is rethrown with the function name
    ''' prefixed.
    ''' </summary>
    Public Shared Function ReadConfigXML(ByVal tsNode As String) As String
        Dim oXML As New XmlDocument
        Dim sFctName As String = "ReadConfigXML"
        Try
            ' Sets the shared FileName when it is blank, which also changes the file later
            ' modification checks look at.
            If String.IsNullOrWhiteSpace(FileName) Then FileName = configFilePath
            If Not File.Exists(FileName) Then
                Throw New FileNotFoundException("Config file not found", FileName)
            End If

            oXML.Load(FileName)
            Dim oNode As XmlNode = oXML.SelectSingleNode("/csAPP_NAME" & tsNode)
            If oNode Is Nothing Then
                Throw New Exception("Node XML Inexsistant /csAPP_NAME" & tsNode)
            End If
            Return oNode.InnerText
        Catch ex As Exception
            Throw New Exception(sFctName & ": " & ex.Message, ex)
        End Try
    End Function

    Public Shared Function GetConfigXML(ByVal tsKey As String) As XmlNode
        ' Loading must come first: until InitConfig sets the file name, the modification check
        ' finds no file and only logs a warning.
        If plLoaded = False Then
            InitConfig()
        End If

        ' Check if file has been modified and reload if necessary
        CheckAndReloadIfModified()

        ' Use read lock for thread-safe access
        configLock.EnterReadLock()
        Try
            ' Slash-separated keys are accepted: "Section/Key" is looked up as "Section-Key".
            Dim sKey As String = tsKey.Replace("/", "-")
            If Not poConfig.ContainsKey(sKey) Then
                Logger.Log.Warn($"Config key not found: {sKey}")
                Return Nothing
            Else
                ' Returns the cached attribute itself. Changing its Value alters what every
                ' caller sees until the next reload, but does not write the file.
                Return poConfig(sKey)
            End If
        Finally
            configLock.ExitReadLock()
        End Try
    End Function

    ''' <summary>
    ''' Sets a configuration value in Settings.xml for the given key, path-style (Section/Key) or legacy (Section-Key).
    ''' Keys use XPath node selection: [name='SectionName'] and [key='KeyName'].
    ''' Writes to a temp file then replaces (atomic-style). Throws if key not found or file cannot be written.
    ''' </summary>
    Public Shared Sub SetConfigXML(ByVal tsKey As String, ByVal tsValue As String)
        If String.IsNullOrWhiteSpace(tsKey) Then
            Throw New ArgumentException("Key cannot be empty", "tsKey")
        End If

        Dim sectionName As String = Nothing
        Dim settingKey As String = Nothing
        ' A legacy key is split at its first dash.
        ParseSettingKey(tsKey, sectionName, settingKey)

        If String.IsNullOrWhiteSpace(sectionName) OrElse String.IsNullOrWhiteSpace(settingKey) Then
            Throw New ArgumentException("Invalid key format. Expected Section-Key or Section/Key")
        End If

        ' The write lock is held from load to reload, so a concurrent change is not lost.
        configLock.EnterWriteLock()
        Try
            Dim oXML As XmlDocument = XmlFileHelper.LoadXmlDocument(configFilePath)
            Dim sXPath As String = "//Settings/Section[@name=" & XPathLiteral(sectionName) & "]/Setting[@key=" & XPathLiteral(settingKey) & "]"
            Dim oNode As XmlNode = oXML.SelectSingleNode(sXPath)
            ' Only existing settings are updated; a missing section or setting is never created.
            If oNode Is Nothing Then
                Throw New Exception($"Setting not found: {sectionName}/{settingKey}")
            End If

            Dim oAttr As XmlAttribute = oNode.Attributes("value")
            If oAttr Is Nothing Then
                oAttr = oXML.CreateAttribute("value")
                oNode.Attributes.Append(oAttr)
            End If
            ' Nothing is stored as an empty value.
            oAttr.Value = If(tsValue Is Nothing, "", tsValue)

            XmlFileHelper.SaveXmlDocumentAtomic(oXML, configFilePath)
            ' Reloads explicitly rather than relying on the write-time check, so the new value is
            ' visible on the next lookup.
            ReloadConfig()
        Finally
            configLock.ExitWriteLock()
        End Try
    End Sub

    ''' <summary>
    ''' Reload configuration by clearing the cache and re-initializing.
    ''' Thread-safe operation that invalidates the configuration cache.
    ''' Can be called when Settings.xml is modified externally or to force a refresh.
    ''' </summary>
    Public Shared Sub ReloadConfig()
        ' Clear the cache with write lock for thread safety
        configLock.EnterWriteLock()
        Try
            ' If InitConfig then fails, the cache stays empty and plLoaded stays false, so the
            ' next GetConfigXML retries the load.
            plLoaded = False
            poConfig.Clear()
            Logger.Log.Info("Config: Clearing cache and reloading configuration")

            ' Reinitialize the config before the lock is released, so no lookup sees the empty
            ' cache
            InitConfig()
        Finally
            configLock.ExitWriteLock()
        End Try
    End Sub

    ''' <summary>
    ''' Check if the Settings.xml file has been modified since last load.
    ''' Automatically reloads configuration if file modification is detected.
    ''' </summary>
    Public Shared Sub CheckAndReloadIfModified()
        ' Runs on every lookup, costing a file existence check and a write-time read each
        ' time. Failures, including a failed reload, are logged and swallowed.
        Try
            If Not File.Exists(psFileName) Then
                Logger.Log.Warn("Config: Settings file not found, cannot check for modifications")
                Return
            End If

            ' Get current file modification time
            Dim currentModifiedTime As DateTime = File.GetLastWriteTime(psFileName)

            ' Use read lock for thread-safe access to lastModifiedTime
            configLock.EnterReadLock()
            Try
                ' If file has been modified, reload
                If currentModifiedTime > lastModifiedTime Then
                    ' Release read lock before reloading (to allow write lock)
                    configLock.ExitReadLock()
                    Logger.Log.Info("Config: Settings file modification detected, reloading configuration")
                    ' ReaderWriterLockSlim does not allow taking the write lock while a read
                    ' lock is held, even with recursion enabled. The read lock is therefore
                    ' released first, and the Finally skips a second release.
                    ReloadConfig()
                    Return
                End If
            Finally
                ' Only exit read lock if we still hold it
                If configLock.IsReadLockHeld Then
                    configLock.ExitReadLock()
                End If
            End Try
        Catch ex As Exception
            Logger.Log.Error("Config.CheckAndReloadIfModified: " & ex.Message, ex)
        End Try
    End Sub

    Private Shared Sub InitConfig()
        ' Use write lock for thread-safe initialization and dictionary population
        configLock.EnterWriteLock()
        Try
            ' Add checking Loaded
            If plLoaded Then Exit Sub


            Logger.Log.Debug("Config:" & System.Reflection.MethodBase.GetCurrentMethod().Name)

            ' The FileName setter takes the write lock again while this method already holds
            ' it. This works only because the lock allows recursion. The file name is reset to
            ' the default path on every load.
            FileName = configFilePath
            If String.IsNullOrWhiteSpace(FileName) OrElse Not File.Exists(FileName) Then
                ' Thrown before plLoaded is set, so the next lookup tries again. This
                ' exception is not wrapped.
                Throw New FileNotFoundException("Settings file not found", FileName)
            End If

            ' Set before parsing and cleared in the Catch, so a failed parse leaves the cache
            ' unloaded and it is retried on the next lookup.
            plLoaded = True
            poConfig.Clear()
            Try
                Dim oXmlDoc As New XmlDocument
                oXmlDoc.Load(FileName)

                ' Navigate through the new Settings/Section/Setting structure
                Dim sectionNodes As XmlNodeList = oXmlDoc.SelectNodes("//Settings/Section")
                If sectionNodes Is Nothing Then
                    Throw New Exception("Settings root node not found in XML")
                End If

                ' Iterate through each Section node
                For Each sectionNode As XmlNode In sectionNodes
                    If sectionNode Is Nothing OrElse sectionNode.NodeType = XmlNodeType.Comment Then Continue For

                    ' Get the section name from the @name attribute
                    Dim sectionName As String = If(sectionNode.Attributes("name")?.Value, Nothing)
                    If String.IsNullOrWhiteSpace(sectionName) Then Continue For

                    ' Get all Setting nodes within this Section
                    Dim settingNodes As XmlNodeList = sectionNode.SelectNodes("Setting")
                    If settingNodes Is Nothing Then Continue For

                    ' Iterate through each Setting node
                    For Each settingNode As XmlNode In settingNodes
                        If settingNode Is Nothing OrElse settingNode.NodeType = XmlNodeType.Comment Then Continue For

                        ' Get the @key and @value attributes
                        Dim keyName As String = If(settingNode.Attributes("key")?.Value, Nothing)
                        Dim valueAttr As XmlAttribute = settingNode.Attributes("value")

                        ' A setting without a key or without a value attribute is skipped; an
                        ' empty value attribute is kept.
                        If String.IsNullOrWhiteSpace(keyName) OrElse valueAttr Is Nothing Then Continue For

                        ' Create the composite key: Section-Key
                        Dim compositeKey As String = sectionName & "-" & keyName

                        ' Avoid duplicate keys
                        If Not poConfig.ContainsKey(compositeKey) Then
                            ' The first occurrence wins, and later ones are only logged.
                            ' Different splits can collide: section "A-B" with key "C" and
                            ' section "A" with key "B-C" both give "A-B-C".
                            poConfig.Add(compositeKey, valueAttr)
                        Else
                            Logger.Log.Warn($"Config: Duplicate key found: {compositeKey}")
                        End If
                    Next
                Next

                ' Track the modification time after successful load
                lastModifiedTime = File.GetLastWriteTime(FileName)

                Logger.Log.Debug("Config:" & System.Reflection.MethodBase.GetCurrentMethod().Name & ": Item count:=" & poConfig.Count)
            Catch ex As Exception
                plLoaded = False
                Throw New Exception("Error when reading Settings.xml file: " & ex.Message, ex)
            End Try
        Finally
            configLock.ExitWriteLock()
        End Try
    End Sub

    ''' <summary>
    ''' Parse a setting key which can be in either path-style format (Section/Key) or legacy format (Section-Key).
    ''' Path-style keys are preferred.
    ''' </summary>
    ''' <param name="rawKey">The key to parse (e.g., "ServerManager/DataSource" or "ServerManager-DataSource")</param>
    ''' <param name="sectionName">Output: The section name</param>
    ''' <param name="settingKey">Output: The setting key name</param>
    Private Shared Sub ParseSettingKey(ByVal rawKey As String, ByRef sectionName As String, ByRef settingKey As String)
        ' Both outputs stay empty when the key cannot be split, and SetConfigXML rejects that.
        sectionName = ""
        settingKey = ""

        Dim normalizedKey As String = If(rawKey, "").Trim()

        If String.IsNullOrWhiteSpace(normalizedKey) Then
            Exit Sub
        End If

        ' Check if it's path-style (contains /)
        If normalizedKey.Contains("/") Then
            ' Only the first two parts are used: "A/B/C" gives section "A" and key "B", while
            ' "/B" gives an empty section.
            Dim parts As String() = normalizedKey.Split("/"c)
            If parts.Length >= 2 Then
                sectionName = parts(0).Trim()
                settingKey = parts(1).Trim()
                Exit Sub
            End If
        ElseIf normalizedKey.Contains("-") Then
            ' Legacy format (contains -)
            Dim firstDashIndex As Integer = normalizedKey.IndexOf("-"c)
            ' Splits at the first dash: "A-B-C" gives section "A" and key "B-C". A dash at the
            ' start or the end leaves both outputs empty.
            If firstDashIndex > 0 AndAlso firstDashIndex < normalizedKey.Length - 1 Then
                sectionName = normalizedKey.Substring(0, firstDashIndex).Trim()
                settingKey = normalizedKey.Substring(firstDashIndex + 1).Trim()
            End If
        End If
    End Sub

    ''' <summary>
    ''' XPath decodes no entities, so the value is quoted as is; one holding an apostrophe is
    ''' joined with concat.
    ''' </summary>
    Private Shared Function XPathLiteral(ByVal value As String) As String
        If Not value.Contains("'") Then Return "'" & value & "'"
        Return "concat('" & value.Replace("'", "',""'"",'") & "')"
    End Function

End Class
