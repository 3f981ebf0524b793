' Chooses and caches the single data backend that every repository lookup shares, and merges menu
' access levels. GetProvider normalizes the configured provider type and returns the cached
' instance while its type still matches. Otherwise, under a lock and after license and demo-mode
' checks, it builds a SQL, PostgreSQL or XML provider. The repository getters return that same
' instance under different interfaces, and ResetProvider clears it so the next call rebuilds.
#Region "Imports"

Imports System.Data.SqlClient
Imports log4net
Imports System.Xml
Imports System.Net.Mail
Imports System.Web.HttpUtility
Imports System.Configuration
Imports System.Data.Common

#End Region

Public Class DataProviderFactory


#Region "   Properties   "

    Private Shared _provider As IDataProvider
    Private Shared ReadOnly _lockObj As New Object

#End Region

#Region "   Methods   "
    Public Shared Function GetConfiguredProviderType() As String
        Return NormalizeProviderType(AdministrationManager.GetSettingValue("DataProvider", "ProviderType", "xml"))
    End Function

    ''' <summary>
    ''' Gets the configuration error.
    ''' </summary>
    Public Shared Function GetConfigurationError() As String
        Dim errorCode As String = GetConfigurationErrorCode()
        If errorCode = "LICENSE_INVALID" Then
            Dim status = Administration.LicenseAdministrationService.GetStatus()
            Return "The RequestManager license file is invalid. " & CStr(status("licenseReason"))
        ElseIf errorCode = "LICENSE_EXPIRED" Then
            Return "The RequestManager license has expired. Install a renewed license."
        ElseIf errorCode = "INCOMPATIBLE_DATA_PROVIDER" Then
            Return "Demo mode only supports the XML data provider. Install a valid license before using SQL or PostgreSQL."
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the stable code for the current provider configuration error.
    ''' </summary>
    Public Shared Function GetConfigurationErrorCode() As String
        Dim status = Administration.LicenseAdministrationService.GetStatus()
        Dim licenseConfigured As Boolean = CBool(status("licenseConfigured"))
        Dim licenseValueid As Boolean = CBool(status("licenseValid"))

        ' A configured but invalid license gives LICENSE_INVALID. If the status marks it expired,
        ' no code is returned and the demo-mode check below is not reached either.
        If licenseConfigured AndAlso Not licenseValueid Then
            If CBool(status("isExpired")) Then
                Return String.Empty
            End If
            Return "LICENSE_INVALID"
        End If

        Dim selectedProviderType As String = GetConfiguredProviderType()
        ' Demo mode accepts only XML; for example ProviderType "Postgres" normalizes to
        ' "postgresql" and yields INCOMPATIBLE_DATA_PROVIDER.
        If AdministrationManager.IsDemoMode AndAlso selectedProviderType <> "xml" Then
            Return "INCOMPATIBLE_DATA_PROVIDER"
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Gets the provider.
    ''' </summary>
    ''' <returns>An IDataProvider reference to configured provider</returns>
    Public Shared Function GetProvider() As IDataProvider

        ' Because the type is compared on every call, changing the ProviderType setting makes the
        ' next call build a new provider without a reset.
        Dim selectedProviderType As String = GetConfiguredProviderType()

        'Avoid claiming a shared lock
        If (Not _provider Is Nothing) AndAlso
           String.Equals(_provider.ProviderType, selectedProviderType, StringComparison.OrdinalIgnoreCase) Then Return _provider

        SyncLock _lockObj

            ' Read and checked again inside the lock because another thread may have built the
            ' provider while this one waited, which keeps one instance per type.
            selectedProviderType = GetConfiguredProviderType()
            If (Not _provider Is Nothing) AndAlso
                String.Equals(_provider.ProviderType, selectedProviderType, StringComparison.OrdinalIgnoreCase) Then Return _provider
            ' Configuration errors are checked only when a provider is built; the fast path
            ' returns a cached provider of the matching type without this check.
            Dim configurationError = GetConfigurationError()
            If (Not String.IsNullOrWhiteSpace(configurationError)) Then
                Throw New InvalidOperationException(configurationError)
            End If

            ' Each backend gets its own connection setting, defaulting to empty; any type other
            ' than sql or postgresql gets the XML provider.
            Select Case selectedProviderType
                Case "sql"
                    _provider = New SqlDataProvider(
                        AdministrationManager.GetSettingValue("DataProvider", "SqlConnectionString", "")
                    )
                Case "postgresql"
                    _provider = New PostgreSqlDataProvider(
                        AdministrationManager.GetSettingValue("DataProvider", "PostgreSqlConnectionString", "")
                    )
                Case Else
                    _provider = New XmlDataProvider(
                        AdministrationManager.GetSettingValue("DataProvider", "XmlConfigDirectory", "")
                    )
            End Select

            Return _provider

        End SyncLock

    End Function

    Private Shared Function NormalizeProviderType(value As String) As String
        ' Null becomes empty before trimming and lowercasing; "postgres" is an alias, and any
        ' unrecognized or empty value maps to "xml".
        Select Case (If(value, String.Empty)).Trim.ToLowerInvariant()
            Case "sql"
                Return "sql"
            Case "postgresql", "postgres"
                Return "postgresql"
            Case Else
                Return "xml"
        End Select
    End Function

    ''' <summary>
    ''' Returns the shared provider itself, so the provider object must also implement this
    ''' interface.
    ''' </summary>
    Public Shared Function GetIdentityRepository() As IIdentityRepository
        Return GetProvider()
    End Function

    Public Shared Function GetConnectionRepository() As IConnectionRepository
        Return GetProvider()
    End Function

    Public Shared Function GetManagedFileRepository() As IManagedFileRepository
        Return GetProvider()
    End Function

    Public Shared Function GetRequestRepository() As IRequestRepository
        Return GetProvider()
    End Function

    Public Shared Function GetRequestDefinitionRepository() As IRequestDefinitionRepository
        Return GetProvider()
    End Function

    Public Shared Function GetRequestSharingRepository() As IRequestSharingRepository
        Return GetProvider()
    End Function

    Public Shared Function GetRequestHistoryRepository() As IRequestHistoryRepository
        Return GetProvider()
    End Function

    ''' <summary>
    ''' Resets the provider.
    ''' </summary>
    Public Shared Sub ResetProvider()
        SyncLock _lockObj
            _provider = Nothing
        End SyncLock
    End Sub

#End Region

End Class

Public NotInheritable Class PermissionAccessEvaluator
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Ranks access as F over R over any other code. A missing menu is added, F always replaces, R
    ''' replaces anything but F, and other codes never overwrite. Blank access is stored as "N".
    ''' Example: existing "R" merged with "N" stays "R"; existing "N" merged with "R" becomes "R".
    ''' </summary>
    Public Shared Sub Merge(ByVal target As IDictionary(Of String, String), ByVal menu As String, ByVal access As String)
        If target Is Nothing Then Throw New ArgumentNullException("target")
        If String.IsNullOrWhiteSpace(menu) Then Return

        Dim sAccess As String = If(String.IsNullOrWhiteSpace(access), "N", access)
        Dim sCurrentAccess As String = Nothing
        If Not target.TryGetValue(menu, sCurrentAccess) Then
            target(menu) = sAccess
        ElseIf sAccess = "F" OrElse (sAccess = "R" AndAlso sCurrentAccess <> "F") Then
            target(menu) = sAccess
        End If
    End Sub
End Class
