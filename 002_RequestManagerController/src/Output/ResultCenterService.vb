' Gives callers one shared, switchable entry point to the result archive: each call first checks
' the ResultCenter/Enabled setting and then forwards to a single lazily built ResultCenterStore.
' When the archive is disabled, the store is never touched: Archive, GetItem and Download return
' Nothing, List returns an empty list and Delete returns False. Settings come through ReadSetting,
' which falls back to a default on blank values or read errors. The store's root and limits are
' read only once, when it is first built.
Imports System.Globalization
Imports System.IO

Namespace Output
    Public NotInheritable Class ResultCenterService
        ''' <summary>
        ''' Built on first use by GetStore and reused for the rest of the process; StoreLock guards
        ''' that one-time creation.
        ''' </summary>
        Private Shared _store As ResultCenterStore
        Private Shared ReadOnly StoreLock As New Object()

        Private Sub New()
        End Sub

        Public Shared Function Archive(requestKey As String, requestTitle As String, data As DataSet) As ResultCenterItem
            If Not IsEnabled() Then Return Nothing
            Return GetStore().Save(requestKey, requestTitle, data, ReadSetting("ResultCenter/Format", "json"))
        End Function

        Public Shared Function List() As List(Of ResultCenterItem)
            If Not IsEnabled() Then Return New List(Of ResultCenterItem)()
            Return GetStore().List()
        End Function

        Public Shared Function GetItem(id As String) As ResultCenterItem
            If Not IsEnabled() Then Return Nothing
            Return GetStore().GetItem(id)
        End Function

        Public Shared Function Download(id As String) As ResultCenterDownload
            If Not IsEnabled() Then Return Nothing
            Return GetStore().Download(id)
        End Function

        Public Shared Function Delete(id As String) As Boolean
            If Not IsEnabled() Then Return False
            Return GetStore().Delete(id)
        End Function

        Public Shared Function IsEnabled() As Boolean
            Dim enabled As Boolean
            ' Evaluated on every call; any value that is not a Boolean, such as "yes", disables
            ' the archive.
            Return Boolean.TryParse(ReadSetting("ResultCenter/Enabled", "true"), enabled) AndAlso enabled
        End Function

        Private Shared Function GetStore() As ResultCenterStore
            SyncLock StoreLock
                If _store Is Nothing Then
                    Dim root = ReadSetting("ResultCenter/Root", Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RequestManager", "Results"))
                    ' Multiplying by 1024L makes the product Long, so the default 25 gives
                    ' 26,214,400 bytes without Integer overflow.
                    _store = New ResultCenterStore(root, ReadInt("ResultCenter/RetentionDays", 30), ReadInt("ResultCenter/MaxResultsPerRequest", 50), ReadInt("ResultCenter/MaxArtifactMegabytes", 25) * 1024L * 1024L)
                End If
                Return _store
            End SyncLock
        End Function

        Private Shared Function ReadSetting(path As String, fallback As String) As String
            Try
                Dim value = Settings.GetConfigXML(path)?.Value
                If Not String.IsNullOrWhiteSpace(value) Then Return value.Trim()
            Catch
            End Try
            Return fallback
        End Function

        Private Shared Function ReadInt(path As String, fallback As Integer) As Integer
            Dim value As Integer
            ' A missing setting and an unparsable one both end up as fallback.
            If Not Integer.TryParse(ReadSetting(path, fallback.ToString(CultureInfo.InvariantCulture)), value) Then Return fallback
            Return value
        End Function
    End Class
End Namespace
