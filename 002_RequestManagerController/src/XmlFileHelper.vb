Imports log4net
Imports System.IO
Imports System.Xml
Imports System.Threading

''' <summary>
''' Locks are per file path and only coordinate threads in this process. Entries are never removed
''' from the dictionary, so it grows by one lock per distinct path.
''' </summary>
Public Class XmlFileHelper
    ' File synchronization dictionary - one ReaderWriterLockSlim per file
    Private Shared ReadOnly fileLocks As New Dictionary(Of String, ReaderWriterLockSlim)()
    ''' <summary>
    ''' Dictionary is not thread-safe, so every lookup and insert into fileLocks goes through this
    ''' monitor.
    ''' </summary>
    Private Shared ReadOnly locksLock As New Object()
    
    ' Get or create a lock for a specific file
    Private Shared Function GetLockForFile(filePath As String) As ReaderWriterLockSlim
        ' Normalizing makes relative and absolute spellings of one file share a single lock.
        ' Relative paths resolve against the current directory.
        Dim normalizedPath As String = Path.GetFullPath(filePath)
        
        SyncLock locksLock
            ' The check and the insert must stay under the same SyncLock so two threads never
            ' create separate locks for one file.
            If Not fileLocks.ContainsKey(normalizedPath) Then
                fileLocks(normalizedPath) = New ReaderWriterLockSlim()
            End If
            Return fileLocks(normalizedPath)
        End SyncLock
    End Function
    
    ' Load XML document and return an XmlDocument object
    ' Uses DTD prohibition to prevent XXE attacks
    Public Shared Function LoadXmlDocument(filePath As String) As XmlDocument
        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentException("File path cannot be empty", "filePath")
        End If
        
        ' This check runs before the lock is taken. If the file disappears in between,
        ' XmlReader.Create throws instead.
        If Not File.Exists(filePath) Then
            Throw New FileNotFoundException("XML file not found", filePath)
        End If
        
        Dim fileLock As ReaderWriterLockSlim = GetLockForFile(filePath)
        fileLock.EnterReadLock()
        Try
            Dim doc As New XmlDocument()
            doc.XmlResolver = Nothing  ' Additional XXE protection
            
            Dim settings As New XmlReaderSettings()
            settings.DtdProcessing = DtdProcessing.Prohibit  ' Prevent XXE attacks
            settings.XmlResolver = Nothing  ' Disable external resource resolution
            ' A document longer than this character limit makes doc.Load throw an XmlException.
            settings.MaxCharactersInDocument = OperationalSettings.GetLong("Security", "MaximumConfigurationXmlCharacters", 1048576, 1024, 1073741824)  ' Limit document size based on settings
            
            Using reader As XmlReader = XmlReader.Create(filePath, settings)
                doc.Load(reader)
            End Using
            
            Return doc
        Finally
            fileLock.ExitReadLock()
        End Try
    End Function
    
    ' Read all text from file (for simple XML files)
    Public Shared Function ReadAllText(filePath As String) As String
        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentException("File path cannot be empty", "filePath")
        End If
        
        Dim fileLock As ReaderWriterLockSlim = GetLockForFile(filePath)
        fileLock.EnterReadLock()
        Try
            ' Unlike LoadXmlDocument, a missing file yields an empty string here rather than an
            ' exception.
            If Not File.Exists(filePath) Then
                Return String.Empty
            End If
            Return File.ReadAllText(filePath)
        Finally
            fileLock.ExitReadLock()
        End Try
    End Function
    
    ' Save XmlDocument atomically using write-to-temp-then-rename approach
    Public Shared Sub SaveXmlDocumentAtomic(xmlDoc As XmlDocument, filePath As String)
        If xmlDoc Is Nothing Then
            Throw New ArgumentNullException("xmlDoc")
        End If
        
        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentException("File path cannot be empty", "filePath")
        End If
        
        Dim fileLock As ReaderWriterLockSlim = GetLockForFile(filePath)
        ' The write lock waits for all readers and writers of the same path to finish, then blocks
        ' new ones until the save completes.
        fileLock.EnterWriteLock()
        Try
            ' Ensure the directory exists
            Dim directoryPath As String = Path.GetDirectoryName(filePath)
            If Not String.IsNullOrEmpty(directoryPath) AndAlso Not Directory.Exists(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If
            
            ' The temp and backup files sit beside the target, so they are on the same volume,
            ' which File.Replace requires.
            Dim tempFilePath As String = filePath & ".tmp"
            Dim backupFilePath As String = filePath & ".bak"
            
            ' Write to temporary file first
            Dim settings As New XmlWriterSettings()
            settings.Indent = True
            settings.IndentChars = "  "
            settings.Encoding = Text.Encoding.UTF8
            
            Using writer As XmlWriter = XmlWriter.Create(tempFilePath, settings)
                xmlDoc.Save(writer)
            End Using
            
            ' Atomic replace operation
            If File.Exists(filePath) Then
                ' Delete existing backup file if it exists since File.Replace can't overwrite files
                If File.Exists(backupFilePath) Then
                    File.Delete(backupFilePath)
                End If
                ' The final True ignores errors when merging attributes and ACLs onto the
                ' replacement.
                File.Replace(tempFilePath, filePath, backupFilePath, True)
            Else
                ' If original file doesn't exist, simply move temp file to target location
                File.Move(tempFilePath, filePath)
            End If
            
            ' Clean up backup file after successful save
            If File.Exists(backupFilePath) Then
                Try
                    File.Delete(backupFilePath)
                Catch
                    ' If we can't delete backup, don't fail the operation
                    ' The file has been successfully saved
                End Try
            End If
            
        Catch ex As Exception
            ' Try to restore from backup if something went wrong
            Dim backupFilePath As String = filePath & ".bak"
            ' Restore only when the target is gone. An existing target is left untouched, even if
            ' it is the old version.
            If File.Exists(backupFilePath) AndAlso Not File.Exists(filePath) Then
                Try
                    File.Copy(backupFilePath, filePath, True)
                    Logger.Log.Warn($"Restored {filePath} from backup after save failure")
                Catch restoreEx As Exception
                    Logger.Log.Error($"Failed to restore backup: {restoreEx.Message}")
                End Try
            End If
            
            ' Argument checks above run before the Try, so they are not wrapped. Everything after
            ' is wrapped, with the original as InnerException.
            Throw New Exception($"Failed to save XML file atomically: {filePath}", ex)
        Finally
            fileLock.ExitWriteLock()
        End Try
    End Sub
    
    ' Load-modify-save operation with locking
    Public Shared Sub ModifyXmlDocument(filePath As String, modifyAction As Action(Of XmlDocument))
        ' The upgradeable lock is held from the load to the save, so only one load-modify-save
        ' runs on a file at a time. If modifyAction throws, nothing is saved.
        If modifyAction Is Nothing Then
            Throw New ArgumentNullException("modifyAction")
        End If
        
        Dim fileLock As ReaderWriterLockSlim = GetLockForFile(filePath)
        fileLock.EnterUpgradeableReadLock()
        Try
            ' Load the document
            Dim xmlDoc As XmlDocument = LoadXmlDocument(filePath)
            
            ' Modify the document
            modifyAction(xmlDoc)
            
            ' Save atomically
            SaveXmlDocumentAtomic(xmlDoc, filePath)
        Finally
            fileLock.ExitUpgradeableReadLock()
        End Try
    End Sub
End Class
