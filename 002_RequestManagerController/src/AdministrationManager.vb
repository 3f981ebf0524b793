' Static entry point for administration: roles, users and groups pass straight to an identity
' service, connections and managed files go through repositories obtained from
' DataProviderFactory, and settings are read and written directly in an XML settings file. The
' data-requests XML payload is the shared reference point: connection and file counts, deletes and
' overwrites all parse it to find which requests still point at an item. License status from
' LicenseAdministrationService decides demo limits, the permission map and expiry downgrades. File
' visibility rests on three private checks used together: administrator full access, owner name
' match, and a group shared with an owner who has full access. Values inserted into XPath queries
' first pass ValidateXPathValue.
Imports System.ComponentModel
Imports System.Configuration
Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.HttpContext
Imports System.Xml

''' <summary>
''' Centralized manager for all Administration operations
''' </summary>
Public Class AdministrationManager

    ''' <summary>
    ''' UpdateSetting raises this only after the settings file has been changed and config reloaded,
    ''' passing the section and key that were written. Because the event is Shared, the type holds
    ''' every handler, so a subscriber stays referenced until it removes its handler.
    ''' </summary>
    Public Delegate Sub SettingUpdatedEventHandler(ByVal sectionName As String, ByVal key As String)
    Public Shared Event SettingUpdated As SettingUpdatedEventHandler

    ' Configuration file paths
    Private Shared ReadOnly rolesFilePath As String = GlobalUtility.XmlConfigDirectory & "Roles.xml"
    Private Shared ReadOnly usersFilePath As String = GlobalUtility.XmlConfigDirectory & "Users.xml"
    ''' <summary>
    ''' The settings file read by GetSettings and GetSettingValue and changed by UpdateSetting. Like
    ''' the paths around it, it is built by plain concatenation, so XmlConfigDirectory must already
    ''' end with a directory separator.
    ''' </summary>
    Private Shared ReadOnly settingsFilePath As String = GlobalUtility.XmlConfigDirectory & "Settings.xml"
    Private Shared ReadOnly groupsFilePath As String = GlobalUtility.XmlConfigDirectory & "Groups.xml"
    Private Shared ReadOnly connectionsFilePath As String = GlobalUtility.XmlConfigDirectory & "Connections.xml"
    Private Shared ReadOnly DataRequestsFilePath As String = GlobalUtility.XmlConfigDirectory & "DataRequests.xml"
    Private Shared ReadOnly filesFilePath As String = GlobalUtility.XmlConfigDirectory & "Files.xml"
    ''' <summary>
    ''' Created once for the app domain. The service is handed a function rather than a repository
    ''' instance, so the repository is only obtained when that function is invoked, not at type
    ''' initialization.
    ''' </summary>
    Private Shared ReadOnly identityService As New Administration.IdentityAdministrationService(Function() DataProviderFactory.GetIdentityRepository())
    ''' <summary>
    ''' The request cap returned by GetDemoMaxDataRequests in demo mode. It lives in code only:
    ''' GetSettings hides the RequestWorker setting of the same name and UpdateSetting refuses to
    ''' change it.
    ''' </summary>
    Private Const DemoMaxDataRequests As Integer = 2

    ''' <summary>
    ''' The repository accessors ask the factory on every call instead of caching an instance, so
    ''' after UpdateSetting resets the provider the next call uses the new configuration.
    ''' </summary>
    Private Shared Function GetConnectionRepository() As IConnectionRepository
        Return DataProviderFactory.GetConnectionRepository()
    End Function

    Private Shared Function GetManagedFileRepository() As IManagedFileRepository
        Return DataProviderFactory.GetManagedFileRepository()
    End Function

    Private Shared Function GetRequestRepository() As IRequestRepository
        Return DataProviderFactory.GetRequestRepository()
    End Function

#Region "Roles and Permissions"

    ''' <summary>
    ''' Builds an ordered, duplicate-free menu list: the built-in names first, then names reported
    ''' by the identity service, then any menu referenced by a role permission. Blank names are
    ''' skipped and duplicates are found case-insensitively, so the first spelling wins. Example: if
    ''' the service reports "requests" and "Reports", "requests" is dropped as a duplicate of
    ''' "Requests" and "Reports" is appended after "Impersonation".
    ''' </summary>
    Public Shared Function GetAvailableMenus() As List(Of String)
        Dim menus As New List(Of String) From {
            "Administration", "AdminRoles", "AdminUsers", "AdminGroups", "AdminFiles", "AdminConnections", "AdminSettings",
            "Requests", "RequestStatus", "Controller", "LogInfo", "Impersonation"
        }

        ' The set only records names already seen; the list keeps insertion order. HashSet.Add
        ' returns False for a name already present, which is what keeps a later duplicate out of
        ' the list.
        Dim explicitMenus = New HashSet(Of String)(menus, StringComparer.OrdinalIgnoreCase)
        ' A Nothing result from the service is treated as an empty list rather than failing the
        ' loop.
        For Each menu In If(identityService.GetAvailableMenus(), New List(Of String)())
            If String.IsNullOrWhiteSpace(menu) Then
                Continue For
            End If

            If explicitMenus.Add(menu) Then
                menus.Add(menu)
            End If
        Next

        ' Roles that are Nothing or have no permission list add nothing; only permissions with a
        ' non-blank Menu contribute.
        For Each role In If(identityService.GetRoles(), New List(Of RoleData)())
            If role Is Nothing OrElse role.Permissions Is Nothing Then
                Continue For
            End If

            For Each permission In role.Permissions
                If permission Is Nothing OrElse String.IsNullOrWhiteSpace(permission.Menu) Then
                    Continue For
                End If

                If explicitMenus.Add(permission.Menu) Then
                    menus.Add(permission.Menu)
                End If
            Next
        Next

        Return menus
    End Function

#End Region

#Region "Roles"

    Public Shared Function GetRoles() As List(Of RoleData)
        Return identityService.GetRoles()
    End Function

#End Region

#Region "Users"

    Public Shared Function GetUsers() As List(Of UserData)
        Return identityService.GetUsers()
    End Function

#End Region

#Region "Settings"

    ''' <summary>
    ''' Returns the settings of all sections
    ''' </summary>
    Public Shared Function GetSettings() As List(Of SettingData)
        ' Flattens every Settings/Section into one list, tagging each setting with its section
        ' name. Any failure, malformed XML included, is rethrown wrapped in a generic exception
        ' with the original as InnerException.
        Try
            Dim sections As XmlNodeList = XmlFileHelper.LoadXmlDocument(settingsFilePath).SelectNodes("//Settings/Section")
            If sections Is Nothing Then
                Return New List(Of SettingData)()
            End If

            Return sections.Cast(Of XmlNode)() _
                .Where(Function(sectionNode) sectionNode IsNot Nothing) _
                .SelectMany(Function(sectionNode) As IEnumerable(Of SettingData)
                                ' A section without a name attribute still has its settings
                                ' listed, with SectionName left as Nothing.
                                Dim sectionName = If(sectionNode.Attributes("name") IsNot Nothing, sectionNode.Attributes("name").Value, Nothing)
                                Dim settingNodes As XmlNodeList = sectionNode.SelectNodes("Setting")
                                If settingNodes Is Nothing Then
                                    Return New List(Of SettingData)()
                                End If

                                ' A setting is kept when it has attributes and either its section
                                ' is not RequestWorker, it has no key, or its key is neither
                                ' DemoMaxDataRequests nor Production (all case-insensitive).
                                ' Example: RequestWorker/Production is dropped, while
                                ' DataRequests/Production is kept.
                                Return settingNodes.Cast(Of XmlNode)() _
                                    .Where(Function(settingNode) settingNode IsNot Nothing AndAlso settingNode.Attributes IsNot Nothing AndAlso
                                               (Not String.Equals(sectionName, "RequestWorker", StringComparison.OrdinalIgnoreCase) OrElse
                                                settingNode.Attributes("key") Is Nothing OrElse
                                                (Not String.Equals(settingNode.Attributes("key").Value, "DemoMaxDataRequests", StringComparison.OrdinalIgnoreCase) AndAlso
                                                 Not String.Equals(settingNode.Attributes("key").Value, "Production", StringComparison.OrdinalIgnoreCase)))) _
                                    .Select(Function(settingNode)
                                                Dim settingKey As String = If(settingNode.Attributes("key") IsNot Nothing, settingNode.Attributes("key").Value, Nothing)
                                                Dim settingValue As String = If(settingNode.Attributes("value") IsNot Nothing, settingNode.Attributes("value").Value, Nothing)
                                                Dim settingType As String = If(settingNode.Attributes("type") IsNot Nothing, settingNode.Attributes("type").Value, Nothing)
                                                Dim requiredValue As String = If(settingNode.Attributes("required") IsNot Nothing, settingNode.Attributes("required").Value, Nothing)
                                                Dim description As String = If(settingNode.Attributes("description") IsNot Nothing, settingNode.Attributes("description").Value, Nothing)
                                                Dim minValue As String = If(settingNode.Attributes("min") IsNot Nothing, settingNode.Attributes("min").Value, Nothing)
                                                Dim maxValue As String = If(settingNode.Attributes("max") IsNot Nothing, settingNode.Attributes("max").Value, Nothing)
                                                Dim encryptedValue As String = If(settingNode.Attributes("encrypted") IsNot Nothing, settingNode.Attributes("encrypted").Value, Nothing)
                                                Dim choicesValue As String = If(settingNode.Attributes("choices") IsNot Nothing, settingNode.Attributes("choices").Value, Nothing)

                                                ' Required and Encrypted are True only for the exact
                                                ' lowercase text "true"; "True" gives False. Choices
                                                ' splits on commas, trims and drops blanks: "a,
                                                ' b,,c" becomes [a, b, c], and a missing attribute
                                                ' gives an empty list.
                                                Dim setting As New SettingData With {
                                                    .SectionName = sectionName,
                                                    .Key = settingKey,
                                                    .Value = settingValue,
                                                    .Type = settingType,
                                                    .Required = (requiredValue = "true"),
                                                    .Description = description,
                                                    .DescriptionKey = If(settingNode.Attributes("descriptionKey") IsNot Nothing, settingNode.Attributes("descriptionKey").Value, Nothing),
                                                    .Encrypted = (encryptedValue = "true"),
                                                    .Choices = If(choicesValue, String.Empty).Split(","c) _
                                                        .Select(Function(v) v.Trim()) _
                                                        .Where(Function(v) Not String.IsNullOrWhiteSpace(v)) _
                                                        .ToList()
                                                }

                                                ' Min and Max are set only when the attribute parses
                                                ' as an Integer; a value such as "10.5" or "abc"
                                                ' leaves the property at its default.
                                                Dim parsedMin As Integer
                                                If Not String.IsNullOrWhiteSpace(minValue) AndAlso Integer.TryParse(minValue, parsedMin) Then
                                                    setting.Min = parsedMin
                                                End If

                                                Dim parsedMax As Integer
                                                If Not String.IsNullOrWhiteSpace(maxValue) AndAlso Integer.TryParse(maxValue, parsedMax) Then
                                                    setting.Max = parsedMax
                                                End If

                                                ' The retention limit is forced to 366 whatever the
                                                ' file says, matching the range UpdateSetting
                                                ' enforces for the same key.
                                                If String.Equals(sectionName, "DataRequests", StringComparison.OrdinalIgnoreCase) AndAlso
                                                   String.Equals(settingKey, "ExecutionHistoryRetentionDays", StringComparison.OrdinalIgnoreCase) Then
                                                    setting.Max = 366
                                                End If

                                                ' A non-empty password is replaced by the mask, and
                                                ' UpdateSetting treats the mask coming back as
                                                ' "leave unchanged", so saving the masked list back
                                                ' does not overwrite the stored secret. An empty
                                                ' password stays empty so the UI can tell it is
                                                ' unset.
                                                If setting.Type = "password" AndAlso Not String.IsNullOrWhiteSpace(setting.Value) Then
                                                    setting.Value = "********"
                                                End If

                                                Return setting
                                            End Function) _
                                    .ToList()
                            End Function) _
                .ToList()
        Catch ex As Exception
            Throw New Exception("Failed to load settings", ex)
        End Try
    End Function

    ''' <summary>
    ''' The file is loaded from disk on each call. A missing file, section, key or value
    ''' attribute, or any exception, returns defaultValue. Exceptions are logged first,
    ''' including values rejected by ValidateXPathValue.
    ''' </summary>
    Public Shared Function GetSettingValue(ByVal sectionName As String, ByVal key As String, Optional ByVal defaultValue As String = "") As String
        Try
            ' Checking existence first lets a missing file return the default without a logged
            ' warning.
            If Not System.IO.File.Exists(settingsFilePath) Then
                Return defaultValue
            End If

            Dim xmlDoc As New XmlDocument()
            xmlDoc.Load(settingsFilePath)
            ' A section or key containing characters outside the ValidateXPathValue whitelist,
            ' such as an apostrophe, throws here and ends in the Catch, so the caller silently
            ' gets defaultValue.
            Dim xpath As String = "//Settings/Section[@name='" & ValidateXPathValue(sectionName) & "']/Setting[@key='" & ValidateXPathValue(key) & "']"
            Dim settingNode As XmlNode = xmlDoc.SelectSingleNode(xpath)
            If settingNode Is Nothing Then
                Return defaultValue
            End If

            ' A Setting without a value attribute yields defaultValue, but value="" returns the
            ' empty string, not the default.
            Return If(settingNode.Attributes("value")?.Value, defaultValue)

        Catch ex As Exception
            Logger.Log.Warn("AdministrationManager.GetSettingValue: Failed to read " & sectionName & "/" & key, ex)
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Parses a comma list into trimmed, upper-cased names with blanks removed, so callers must
    ''' compare in upper invariant form. Example: " GetX ,,delete" becomes ["GETX", "DELETE"]; a
    ''' missing setting gives an empty list.
    ''' </summary>
    Public Shared Function GetForbiddenWebServiceMethods() As List(Of String)
        Return GetSettingValue("Security", "ForbiddenWebServiceMethods", "").Split(","c) _
            .Select(Function(m) m.Trim().ToUpperInvariant()) _
            .Where(Function(m) m.Length > 0) _
            .ToList()
    End Function

    ''' <summary>
    ''' Same parsing as the method list: " drop, Truncate " becomes ["DROP", "TRUNCATE"].
    ''' </summary>
    Public Shared Function GetForbiddenSqlWords() As List(Of String)
        Return GetSettingValue("Security", "ForbiddenSqlWords", "").Split(","c) _
            .Select(Function(w) w.Trim().ToUpperInvariant()) _
            .Where(Function(w) w.Length > 0) _
            .ToList()
    End Function

    ''' <summary>
    ''' License status is fetched on every call, so GetVersionDisplayType, GetDemoMaxDataRequests
    ''' and GetUserPermissions each read it again.
    ''' </summary>
    Public Shared Function IsDemoMode() As Boolean
        Return Administration.LicenseAdministrationService.IsDemoMode(Administration.LicenseAdministrationService.GetStatus())
    End Function

    Public Shared Function GetVersionDisplayType() As String
        Return If(IsDemoMode(), "DEMO", "PROD")
    End Function

    ''' <summary>
    ''' Expects the status dictionary to hold an "isExpired" entry convertible by CBool; reading a
    ''' missing key from the dictionary throws rather than returning False.
    ''' </summary>
    Public Shared Function IsVersionExpired() As Boolean
        Return CBool(Administration.LicenseAdministrationService.GetStatus()("isExpired"))
    End Function

    ''' <summary>
    ''' Outside demo mode Integer.MaxValue acts as "no cap", so callers can compare counts against
    ''' the result without a special case.
    ''' </summary>
    Public Shared Function GetDemoMaxDataRequests() As Integer
        If Not IsDemoMode() Then
            Return Integer.MaxValue
        End If

        Return DemoMaxDataRequests
    End Function

    ''' <summary>
    ''' Adds to the license status the assembly version as major.minor.build (ToString(3)) and the
    ''' data-provider configuration state. configurationValid is True exactly when the configuration
    ''' error message is blank.
    ''' </summary>
    Public Shared Function GetVersionStatus() As Dictionary(Of String, Object)
        Dim status = Administration.LicenseAdministrationService.GetStatus()
        status("productVersion") = GetType(AdministrationManager).Assembly.GetName().Version.ToString(3)
        Dim providerConfigurationError = DataProviderFactory.GetConfigurationError()
        status("configuredProvider") = DataProviderFactory.GetConfiguredProviderType()
        status("configurationValid") = String.IsNullOrWhiteSpace(providerConfigurationError)
        status("configurationErrorCode") = DataProviderFactory.GetConfigurationErrorCode()
        status("configurationErrorMessage") = providerConfigurationError
        Return status
    End Function

    ''' <summary>
    ''' The message starts with the LICENSE_EXPIRED code and ends with the endpoint name, which is
    ''' empty when the caller gives none.
    ''' </summary>
    Public Shared Sub ThrowIfVersionExpired(Optional ByVal endpointName As String = "")
        If IsVersionExpired() Then
            Throw New InvalidOperationException("LICENSE_EXPIRED: Signed license has expired. Endpoint=" & endpointName)
        End If
    End Sub

    ''' <summary>
    ''' Role and user writes are passed to the identity service without checks here; any validation
    ''' happens inside the service.
    ''' </summary>
    Public Shared Sub AddRole(ByVal roleData As RoleData)
        identityService.AddRole(roleData)
    End Sub

    Public Shared Sub UpdateRole(ByVal roleId As String, ByVal roleData As RoleData)
        identityService.UpdateRole(roleId, roleData)
    End Sub

    Public Shared Sub DeleteRole(ByVal roleId As String)
        identityService.DeleteRole(roleId)
    End Sub

    Public Shared Sub AddUser(ByVal userData As UserData)
        identityService.AddUser(userData)
    End Sub

    Public Shared Sub UpdateUser(ByVal username As String, ByVal userData As UserData)
        identityService.UpdateUser(username, userData)
    End Sub

    Public Shared Sub DeleteUser(ByVal username As String)
        identityService.DeleteUser(username)
    End Sub

    ''' <summary>
    ''' Steps run in order: argument checks, the protected RequestWorker keys, the retention range,
    ''' the file edit, a provider reset for the DataProvider section, config reload, then the event.
    ''' Exceptions thrown before the Try reach the caller as is, while anything failing inside it,
    ''' validator errors included, arrives wrapped as "Failed to update setting".
    ''' </summary>
    Public Shared Sub UpdateSetting(ByVal sectionName As String, ByVal key As String, ByVal settingData As SettingData)
        If String.IsNullOrWhiteSpace(sectionName) OrElse String.IsNullOrWhiteSpace(key) OrElse settingData Is Nothing Then
            Throw New ArgumentException("Invalid parameters")
        End If

        ' Mirrors the GetSettings filter: these two keys can be neither listed nor changed through
        ' this class, whatever their casing.
        If String.Equals(sectionName, "RequestWorker", StringComparison.OrdinalIgnoreCase) Then
            If String.Equals(key, "DemoMaxDataRequests", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(key, "Production", StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException("DemoMaxDataRequests and Production are application-controlled values and cannot be changed here.")
            End If
        End If

        If String.Equals(sectionName, "DataRequests", StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(key, "ExecutionHistoryRetentionDays", StringComparison.OrdinalIgnoreCase) Then
            Dim retentionDays As Integer
            ' Checked before the file is touched: "0" and "366" pass, while "-1", "367" or "abc"
            ' throw ArgumentOutOfRangeException.
            If Not Integer.TryParse(settingData.Value, retentionDays) OrElse retentionDays < 0 OrElse retentionDays > 366 Then
                Throw New ArgumentOutOfRangeException("settingData", "Execution history retention must be between 0 and 366 days.")
            End If
        End If

        Try
            XmlFileHelper.ModifyXmlDocument(settingsFilePath,
                                      Sub(xmlDoc)
                                          ' The setting must already exist; a missing node throws,
                                          ' so this method only edits settings and never creates
                                          ' one.
                                          Dim xpath As String = "//Settings/Section[@name='" & ValidateXPathValue(sectionName) & "']/Setting[@key='" & ValidateXPathValue(key) & "']"
                                          Dim settingNode As XmlNode = xmlDoc.SelectSingleNode(xpath)

                                          If settingNode Is Nothing Then
                                              Throw New Exception("Setting not found")
                                          End If

                                          If settingNode.Attributes Is Nothing Then
                                              Throw New Exception("Setting node has no attributes")
                                          End If

                                          Dim settingType As String = settingNode.Attributes("type")?.Value
                                          Dim isRequired As Boolean = settingNode.Attributes("required")?.Value = "true"
                                          Dim minValue As String = settingNode.Attributes("min")?.Value
                                          Dim maxValue As String = settingNode.Attributes("max")?.Value
                                          Dim choicesValue As String = settingNode.Attributes("choices")?.Value
                                          Dim isEncrypted As Boolean = settingNode.Attributes("encrypted")?.Value = "true"

                                          Dim valueToSave As String = settingData.Value
                                          ' A password equal to the mask ends the callback without
                                          ' changing the node, yet the config reload and
                                          ' SettingUpdated still run afterwards.
                                          If settingType = "password" Then
                                              If valueToSave = "********" Then
                                                  Return
                                              ElseIf isEncrypted AndAlso Not String.IsNullOrWhiteSpace(valueToSave) Then
                                                  ' Encryption happens only when the node has
                                                  ' encrypted="true" and the new value is not blank,
                                                  ' so a blank password is stored as is and left to
                                                  ' the required check.
                                                  valueToSave = EncryptValue(valueToSave)
                                              End If
                                          End If

                                          ' For encrypted passwords validation sees the encrypted
                                          ' text, so any min, max or choices rule on such a
                                          ' setting applies to that text.
                                          Administration.SettingValueValidator.Validate(settingType, valueToSave, isRequired, minValue, maxValue, choicesValue)

                                          ' A Setting element written without a value attribute
                                          ' gets one created, so its first save works.
                                          If settingNode.Attributes("value") Is Nothing Then
                                              settingNode.Attributes.Append(xmlDoc.CreateAttribute("value"))
                                          End If

                                          settingNode.Attributes("value").Value = valueToSave
                                      End Sub)

            ' Changing any DataProvider setting drops the current provider, so the next repository
            ' request is built from the new settings.
            If String.Equals(sectionName, "DataProvider", StringComparison.OrdinalIgnoreCase) Then
                DataProviderFactory.ResetProvider()
            End If

            ' Reload config to reflect changes (for most settings)
            Settings.ReloadConfig()

            ' Raise SettingUpdated event to inform subscribers of the change
            RaiseEvent SettingUpdated(sectionName, key)

        Catch ex As Exception
            Throw New Exception("Failed to update setting", ex)
        End Try
    End Sub

#End Region

#Region "User Permissions"

    ''' <summary>
    ''' Returns the permissions as an object where each key is the menu name and the value is the access level
    ''' The access levels are as follows:
    ''' F = Full access
    ''' R = Read-only access
    ''' N = No access
    ''' </summary>
    ''' <param name="username">The username for which to retrieve permissions</param>
    ''' <returns>A dictionary of permissions with menu names as keys and access levels as values</returns>
    Public Shared Function GetUserPermissions(ByVal username As String) As Dictionary(Of String, String)
        ' In demo mode a fixed map is used and the identity service is not consulted: connections,
        ' settings and impersonation are closed, everything else is open. The username is then
        ' used only for the self-approval flag.
        Dim permissions As Dictionary(Of String, String)
        If IsDemoMode() Then
            permissions = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"Administration", "F"},
                {"AdminRoles", "F"},
                {"AdminUsers", "F"},
                {"AdminGroups", "F"},
                {"AdminFiles", "F"},
                {"Requests", "F"},
                {"RequestStatus", "F"},
                {"Controller", "F"},
                {"LogInfo", "F"},
                {"AdminConnections", "N"},
                {"AdminSettings", "N"},
                {"Impersonation", "N"}
            }
        Else
            permissions = identityService.GetUserPermissions(username)
        End If

        ' The self-approval flag shares the map with the menu entries, as the string "true" or
        ' "false", so code iterating the keys must expect this non-menu key.
        permissions("CanSelfApproveRequest") = If(DataRequest.HasSelfApproveAccess(username), "true", "false")

        ' An expired license downgrades every "F" to "R" and leaves "N" and the self-approval
        ' value alone. Example: {Requests: F, AdminSettings: N} becomes {Requests: R,
        ' AdminSettings: N}.
        If IsVersionExpired() Then
            ' The keys are copied to a list first so the dictionary can be modified inside the
            ' loop.
            For Each menu In permissions.Keys.ToList()
                If String.Equals(permissions(menu), "F", StringComparison.OrdinalIgnoreCase) Then
                    permissions(menu) = "R"
                End If
            Next
        End If

        Return permissions
    End Function

    ''' <summary>
    ''' Installation is refused with InvalidDataException unless HasActiveAdministrator accepts the
    ''' current users and roles; the message asks for an active user with full rights on users and
    ''' roles to be created first.
    ''' </summary>
    Public Shared Function InstallLicense(ByVal licenseContent As String) As Dictionary(Of String, Object)
        If Not Administration.LicenseAdministrationService.HasActiveAdministrator(identityService.GetUsers(), identityService.GetRoles()) Then
            Throw New InvalidDataException("Créez un utilisateur actif ayant les droits complets sur Utilisateurs et Rôles avant d'importer la licence.")
        End If

        Return Administration.LicenseAdministrationService.InstallLicense(licenseContent)
    End Function

#End Region

#Region "Groups"

    Public Shared Function GetGroups() As List(Of GroupData)
        Return identityService.GetGroups()
    End Function

    ''' <summary>
    ''' Group reads and writes are passed to the identity service without checks here.
    ''' </summary>
    Public Shared Function GetGroupsForUser(ByVal currentUsername As String) As List(Of GroupData)
        Return identityService.GetGroupsForUser(currentUsername)
    End Function

    Public Shared Sub AddGroup(ByVal groupData As GroupData)
        identityService.AddGroup(groupData)
    End Sub

    Public Shared Sub UpdateGroup(ByVal groupId As String, ByVal groupData As GroupData)
        identityService.UpdateGroup(groupId, groupData)
    End Sub

    Public Shared Sub DeleteGroup(ByVal groupId As String)
        identityService.DeleteGroup(groupId)
    End Sub

#End Region

#Region "Connections"

    ''' <summary>
    ''' RequestCount is set on the returned objects only, never saved. Each connection triggers a
    ''' fresh read and parse of the whole requests payload, so ten connections mean ten parses. Any
    ''' failure is logged with the exception and rethrown wrapped.
    ''' </summary>
    Public Shared Function GetConnections() As List(Of ConnectionData)
        Try
            Dim savedConnections = GetConnectionRepository().GetConnections()

            ' Calculate RequestCount for each connection (runtime only)
            For Each conn In savedConnections
                conn.RequestCount = CountRequestsUsingConnection(conn.Id)
            Next

            Return savedConnections
        Catch ex As Exception
            Logger.Log.Error("AdministrationManager.GetConnections: " & ex.Message, ex)
            Throw New Exception("Failed to load connections", ex)
        End Try
    End Function

    ''' <summary>
    ''' A Nothing result from the repository is passed through unchanged; only a found connection
    ''' gets its request count.
    ''' </summary>
    Public Shared Function GetConnection(ByVal id As String) As ConnectionData
        Try
            Dim savedConnection = GetConnectionRepository().GetConnection(id)

            If savedConnection IsNot Nothing Then
                savedConnection.RequestCount = CountRequestsUsingConnection(savedConnection.Id)
            End If

            Return savedConnection
        Catch ex As Exception
            Logger.Log.Error($"AdministrationManager.GetConnection({id}): " & ex.Message)
            Throw New Exception($"Failed to get connection with ID {id}", ex)
        End Try
    End Function

    ''' <summary>
    ''' Name, provider and connection string must be non-blank. Uniqueness is checked against
    ''' GetConnections, which also counts request usage for every connection, so an unreadable
    ''' requests payload makes the add fail as well.
    ''' </summary>
    Public Shared Sub AddConnection(ByVal connectionData As ConnectionData)
        If String.IsNullOrWhiteSpace(connectionData.Name) Then
            Throw New ArgumentException("Connection name is required")
        End If
        If String.IsNullOrWhiteSpace(connectionData.Provider) Then
            Throw New ArgumentException("Provider is required")
        End If
        If String.IsNullOrWhiteSpace(connectionData.ConnectionString) Then
            Throw New ArgumentException("Connection string is required")
        End If

        ' Names compare case-insensitively: with "Prod" saved, adding "prod" is rejected.
        If GetConnections().Any(Function(c) c.Name.Equals(connectionData.Name, StringComparison.OrdinalIgnoreCase)) Then
            Throw New ArgumentException($"A connection with the name '{connectionData.Name}' already exists")
        End If

        Try
            GetConnectionRepository().AddConnection(connectionData)
        Catch ex As Exception
            Logger.Log.Error("AdministrationManager.AddConnection: " & ex.Message, ex)
            Throw New Exception("Failed to add connection", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same checks as AddConnection plus a required Id. A connection may keep its own name, since a
    ''' match on the same Id is ignored.
    ''' </summary>
    Public Shared Sub UpdateConnection(ByVal connectionData As ConnectionData)
        If String.IsNullOrWhiteSpace(connectionData.Id) Then
            Throw New ArgumentException("Connection ID is required")
        End If
        If String.IsNullOrWhiteSpace(connectionData.Name) Then
            Throw New ArgumentException("Connection name is required")
        End If
        If String.IsNullOrWhiteSpace(connectionData.Provider) Then
            Throw New ArgumentException("Provider is required")
        End If
        If String.IsNullOrWhiteSpace(connectionData.ConnectionString) Then
            Throw New ArgumentException("Connection string is required")
        End If

        ' Ids compare with ordinal, case-sensitive Equals, so an existing connection whose Id
        ' differs only in case from the one being updated counts as a different connection holding
        ' the name.
        If GetConnections().Any(Function(c) c.Name.Equals(connectionData.Name, StringComparison.OrdinalIgnoreCase) AndAlso
                                           Not (c.Id.Equals(connectionData.Id))) Then
            Throw New ArgumentException($"A connection with the name '{connectionData.Name}' already exists")
        End If

        Try
            GetConnectionRepository().UpdateConnection(connectionData)
            Logger.Log.Info($"AdministrationManager.UpdateConnection: Connection {connectionData.Id} updated")
        Catch ex As Exception
            Logger.Log.Error("AdministrationManager.UpdateConnection: " & ex.Message, ex)
            Throw New Exception("Failed to update connection", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks the connection up, counts the requests using it, and either refuses, or with force
    ''' converts those requests to inline provider and connection-string values before deleting. The
    ''' not-found and in-use exceptions are thrown inside the Try, so callers receive them as the
    ''' InnerException of "Failed to delete connection".
    ''' </summary>
    Public Shared Sub DeleteConnection(ByVal id As String, ByVal force As Boolean)
        Try
            Dim conn As ConnectionData = GetConnection(id)

            If conn Is Nothing Then
                Throw New Exception($"Connection with ID {id} not found")
            End If

            ' Check if connection is in use
            Dim requestCount As Integer = CountRequestsUsingConnection(id)

            If requestCount > 0 AndAlso Not force Then
                Throw New InvalidOperationException($"Connection is used by {requestCount} request(s). Use force=true to delete and save connection details to requests.")
            End If

            ' With force and no referencing requests the connection is simply deleted; no request
            ' is rewritten.
            If requestCount > 0 Then
                If force Then
                    ' Save connection details to requests
                    SaveConnectionDetailsToRequests(id, conn)
                End If
            End If

            GetConnectionRepository().DeleteConnection(id)
            Logger.Log.Info($"AdministrationManager.DeleteConnection: Connection {id} deleted (force={force}, requests={requestCount})")

        Catch ex As Exception
            Logger.Log.Error("AdministrationManager.DeleteConnection: " & ex.Message)
            Throw New Exception("Failed to delete connection", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 for a blank id or a missing payload. Any error, an id rejected by
    ''' ValidateXPathValue included, is logged and rethrown.
    ''' </summary>
    Private Shared Function CountRequestsUsingConnection(ByVal connectionId As String) As Integer
        Try
            If String.IsNullOrWhiteSpace(connectionId) Then Return 0

            Dim requestsXml = GetRequestRepository().GetDataRequestsXml()
            If String.IsNullOrWhiteSpace(requestsXml) Then
                Logger.Log.Warn("DataRequests payload not found")
                Return 0
            End If

            Dim doc As New XmlDocument()
            doc.LoadXml(requestsXml)

            ' Matches any Request whose Data/ConnectionId text equals the id exactly; XPath string
            ' comparison is case-sensitive, so "conn-1" does not match "CONN-1".
            Dim xpathQuery As String = $"//Request[Data/ConnectionId='{ValidateXPathValue(connectionId)}']"
            Dim nodes = doc.SelectNodes(xpathQuery)
            If nodes Is Nothing Then Return 0

            Return nodes.Count
        Catch ex As Exception
            Logger.Log.Error($"AdministrationManager.CountRequestsUsingConnection: {ex.Message}")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' A failure to load or save the payload is logged and rethrown, so DeleteConnection keeps
    ''' the connection. A failure on one request is logged and skipped, and the whole document is
    ''' saved once after the loop.
    ''' </summary>
    Private Shared Sub SaveConnectionDetailsToRequests(ByVal connectionId As String, ByVal connection As ConnectionData)
        Try
            ' Load data requests
            Dim requestsXml = GetRequestRepository().GetDataRequestsXml()
            If String.IsNullOrWhiteSpace(requestsXml) Then
                Logger.Log.Warn("DataRequests payload not found")
                Return
            End If

            Dim doc As New XmlDocument()
            doc.LoadXml(requestsXml)

            ' Find all requests using this connection
            Dim xpathQuery As String = $"//Request[Data/ConnectionId='{ValidateXPathValue(connectionId)}']"
            Dim requestNodes = doc.SelectNodes(xpathQuery)

            If requestNodes IsNot Nothing Then
                For Each requestNode As XmlNode In requestNodes
                    Try
                        ' Add Provider and ConnectionString directly to Data/
                        Dim dataNode = requestNode.SelectSingleNode("Data")
                        If dataNode IsNot Nothing Then
                            ' Remove ConnectionId
                            Dim connectionIdNode = dataNode.SelectSingleNode("ConnectionId")
                            If connectionIdNode IsNot Nothing Then
                                dataNode.RemoveChild(connectionIdNode)
                            End If

                            ' Add or update Provider
                            Dim providerNode = dataNode.SelectSingleNode("Provider")
                            If providerNode Is Nothing Then
                                providerNode = doc.CreateElement("Provider")
                                dataNode.InsertBefore(providerNode, dataNode.FirstChild)
                            End If
                            providerNode.InnerText = connection.Provider

                            ' Add or update ConnectionString
                            Dim connectionStringNode = dataNode.SelectSingleNode("ConnectionString")
                            If connectionStringNode Is Nothing Then
                                connectionStringNode = doc.CreateElement("ConnectionString")
                                dataNode.AppendChild(connectionStringNode)
                            End If
                            connectionStringNode.InnerText = connection.ConnectionString

                            ' The Key element serves only the log line; "Unknown" is logged when
                            ' it is missing.
                            Dim keyNode = requestNode.SelectSingleNode("Key")
                            Dim requestKey As String = If(keyNode IsNot Nothing, keyNode.InnerText, "Unknown")
                            Logger.Log.Info($"Saved connection details to request: {requestKey}")
                        End If
                    Catch ex As Exception
                        Logger.Log.Warn($"AdministrationManager.SaveConnectionDetailsToRequests: Failed to update request: {ex.Message}")
                    End Try
                Next

                ' The document is saved once and only when the query ran, so requests converted
                ' before a per-request failure are persisted along with the rest. A blank payload
                ' returns without saving, and DeleteConnection then still deletes.
                GetRequestRepository().SaveDataRequestsXml(doc.OuterXml)
            End If
        Catch ex As Exception
            Logger.Log.Error($"AdministrationManager.SaveConnectionDetailsToRequests: {ex.Message}")
            Throw
        End Try
    End Sub

#End Region

#Region "Files"

    Public Shared Function GetFilesDirectory() As String
        ' Reads RequestWorker/FilesDirectory, falling back to "Files" when missing or blank. A
        ' relative value is resolved against the application base directory and normalized by
        ' GetFullPath, so "..\Shared" points to a sibling of that directory; an absolute value is
        ' used as is. The directory is created when absent, so any caller may create it.
        Dim filesDir As String = GetSettingValue("RequestWorker", "FilesDirectory", "Files")
        If String.IsNullOrWhiteSpace(filesDir) Then
            filesDir = "Files"
        End If

        Dim resolvedPath As String =
            If(System.IO.Path.IsPathRooted(filesDir),
               filesDir,
               System.IO.Path.GetFullPath(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, filesDir)))

        If Not System.IO.Directory.Exists(resolvedPath) Then
            System.IO.Directory.CreateDirectory(resolvedPath)
        End If
        Return resolvedPath
    End Function

    ''' <summary>
    ''' Key and relative path both come from ManagedFilePolicy; usage counts compare request
    ''' references against this key, so the pair (type, name) must keep producing the same key.
    ''' </summary>
    Public Shared Function BuildFileKey(ByVal fileType As String, ByVal fileName As String) As String
        Return Administration.ManagedFilePolicy.BuildKey(fileType, fileName)
    End Function

    Public Shared Function BuildFilePath(ByVal fileType As String, ByVal fileName As String) As String
        Return Administration.ManagedFilePolicy.BuildRelativePath(fileType, fileName)
    End Function

    ''' <summary>
    ''' Lists managed files the user may see: full-access administrators see all, owners see their
    ''' own, and anyone sharing a group with an owner who has "F" in that group sees that owner's
    ''' files. CanManage is True only for administrators and owners, so group-shared files are
    ''' read-only. Entries with a blank name or a type that normalizes to blank are skipped, an
    ''' optional type filter applies, and the result is sorted by type then name.
    ''' </summary>
    Public Shared Function GetFilesForUser(ByVal currentUsername As String, Optional ByVal fileType As String = "") As List(Of FileData)
        ' Computed once per call, since it reads all users and roles.
        Dim isAdministratorWithFullAccess As Boolean = UserHasAdministrationFullAccess(currentUsername)
        Dim normalizedFileType As String = NormalizeFileType(fileType)

        Dim files As New List(Of FileData)()
        Dim metadataList = GetManagedFileRepository().GetFileMetadata()

        For Each metadata In metadataList
            If metadata Is Nothing Then Continue For

            Dim fileName As String = metadata.Name
            Dim owner As String = metadata.Owner
            Dim entryType As String = NormalizeFileType(metadata.Type)
            Dim updatedOn As String = metadata.UpdatedOn
            Dim updatedBy As String = metadata.UpdatedBy

            If String.IsNullOrWhiteSpace(fileName) OrElse String.IsNullOrWhiteSpace(entryType) Then
                Continue For
            End If

            If Not String.IsNullOrWhiteSpace(normalizedFileType) AndAlso Not String.Equals(entryType, normalizedFileType, StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            Dim canUse As Boolean =
                isAdministratorWithFullAccess OrElse
                UsernamesMatch(owner, currentUsername) OrElse
                OwnerHasFullAccessInSharedGroup(owner, currentUsername)
            If canUse Then
                files.Add(New FileData With {
                    .Name = fileName,
                    .Type = entryType,
                    .Owner = If(owner, ""),
                    .UpdatedOn = If(updatedOn, ""),
                    .UpdatedBy = If(updatedBy, ""),
                    .Key = BuildFileKey(entryType, fileName),
                    .CanManage = (isAdministratorWithFullAccess OrElse UsernamesMatch(owner, currentUsername)),
                    .RequestCount = CountRequestsUsingManagedFile(BuildFileKey(entryType, fileName), entryType)
                })
            End If
        Next

        Return files.OrderBy(Function(f) f.Type).ThenBy(Function(f) f.Name).ToList()
    End Function

    Public Shared Function UploadManagedFile(ByVal currentUsername As String, ByVal upload As FileUploadRequest) As FileData
        If String.IsNullOrWhiteSpace(currentUsername) Then
            Throw New ArgumentException("Current user is required")
        End If
        If upload Is Nothing Then
            Throw New ArgumentException("Upload payload is required")
        End If

        ' GetFileName keeps only the last path segment, so "..\x\a.xslt" becomes "a.xslt" before
        ' sanitizing.
        Dim fileName As String = Path.GetFileName((If(upload.Name, "")).Trim())
        If String.IsNullOrWhiteSpace(fileName) Then
            Throw New ArgumentException("File name is required")
        End If
        fileName = Administration.ManagedFilePolicy.SanitizeFileName(fileName)

        ' The type must normalize to a non-blank value; the message names the accepted types.
        Dim fileType As String = NormalizeFileType(upload.Type)
        If String.IsNullOrWhiteSpace(fileType) Then
            Throw New ArgumentException("File type must be request, xslt, html-template, email-template or lookup")
        End If
        Administration.ManagedFilePolicy.ValidateExtension(fileName, fileType)

        If String.IsNullOrWhiteSpace(upload.ContentBase64) Then
            Throw New ArgumentException("File content is required")
        End If

        Dim contentBytes() As Byte
        ' Malformed base64 throws FormatException here, before any directory, metadata or file is
        ' touched.
        contentBytes = Convert.FromBase64String(upload.ContentBase64)
        Administration.ManagedFilePolicy.ValidateContent(contentBytes, fileType)

        ' The type-specific subdirectory is created before metadata is written; metadata is
        ' upserted before the bytes are written, so a failing write leaves the metadata already
        ' updated.
        Dim fileKey As String = BuildFileKey(fileType, fileName)
        Dim filesDirectory As String = GetFilesDirectory()
        Dim relativeFilePath As String = BuildFilePath(fileType, fileName)
        Dim fullFilePath As String = Path.Combine(filesDirectory, relativeFilePath)
        Dim fullFileDirectory As String = Path.GetDirectoryName(fullFilePath)
        If Not Directory.Exists(fullFileDirectory) Then
            Directory.CreateDirectory(fullFileDirectory)
        End If

        ' An existing entry matches on normalized type and case-insensitive name, the same rule
        ' DeleteManagedFile uses.
        Dim metadata = GetManagedFileRepository().GetFileMetadata().FirstOrDefault(Function(f)
                                                                                        Return f IsNot Nothing AndAlso
                                                                                               String.Equals(NormalizeFileType(f.Type), fileType, StringComparison.OrdinalIgnoreCase) AndAlso
                                                                                               String.Equals(f.Name, fileName, StringComparison.OrdinalIgnoreCase)
                                                                                    End Function)
        Dim nowValue As String = DateTime.UtcNow.ToString("o")
        ' Overwriting is refused while any request references the file, and this is checked before
        ' ownership, so even the owner gets ManagedFileAlreadyInUseException with the usage count.
        ' The original owner is kept; only UpdatedOn and UpdatedBy change.
        If metadata IsNot Nothing Then
            Dim requestUsageCount As Integer = CountRequestsUsingManagedFile(BuildFileKey(fileType, fileName), fileType)
            If requestUsageCount > 0 Then
                Throw New ManagedFileAlreadyInUseException(requestUsageCount)
            End If

            Dim existingOwner As String = metadata.Owner
            If Not UserHasAdministrationFullAccess(currentUsername) AndAlso Not UsernamesMatch(existingOwner, currentUsername) Then
                Throw New UnauthorizedAccessException("Only owner or administrator can update this file")
            End If

            metadata.UpdatedOn = nowValue
            metadata.UpdatedBy = currentUsername
            GetManagedFileRepository().UpsertFileMetadata(metadata)
        Else
            ' A new file is owned by the uploader.
            GetManagedFileRepository().UpsertFileMetadata(New FileData With {
                .Name = fileName,
                .Owner = currentUsername,
                .Type = fileType,
                .UpdatedOn = nowValue,
                .UpdatedBy = currentUsername
            })
        End If

        File.WriteAllBytes(fullFilePath, contentBytes)

        ' UpdatedOn here is a second UtcNow reading, so it can differ slightly from the stored
        ' value. CanManage is True because the caller passed the ownership checks or created the
        ' file.
        Return New FileData With {
            .Key = fileKey,
            .Name = fileName,
            .Type = fileType,
            .Owner = If(metadata IsNot Nothing, metadata.Owner, currentUsername),
            .UpdatedOn = DateTime.UtcNow.ToString("o"),
            .UpdatedBy = currentUsername,
            .CanManage = True,
            .RequestCount = CountRequestsUsingManagedFile(fileKey, fileType)
        }
    End Function

    Public Shared Function DeleteManagedFile(ByVal currentUsername As String, ByVal fileKey As String) As FileDeleteResult
        If String.IsNullOrWhiteSpace(currentUsername) Then
            Throw New ArgumentException("Current user is required")
        End If
        If String.IsNullOrWhiteSpace(fileKey) Then
            Throw New ArgumentException("File key is required")
        End If

        Dim fileType As String = ""
        Dim fileName As String = ""
        ' An unparsable key leaves type or name blank and ends in ArgumentException. After that
        ' the order is: metadata lookup (FileNotFoundException), ownership, usage, metadata
        ' removal, then the physical file, whose absence is tolerated.
        ParseFileKey(fileKey, fileType, fileName)
        If String.IsNullOrWhiteSpace(fileType) OrElse String.IsNullOrWhiteSpace(fileName) Then
            Throw New ArgumentException("Invalid file key")
        End If

        Dim metadata = GetManagedFileRepository().GetFileMetadata().FirstOrDefault(Function(f)
                                                                                        Return f IsNot Nothing AndAlso
                                                                                               String.Equals(NormalizeFileType(f.Type), fileType, StringComparison.OrdinalIgnoreCase) AndAlso
                                                                                               String.Equals(f.Name, fileName, StringComparison.OrdinalIgnoreCase)
                                                                                    End Function)
        If metadata Is Nothing Then
            Throw New FileNotFoundException("Managed file not found")
        End If

        Dim owner As String = metadata.Owner
        If Not UserHasAdministrationFullAccess(currentUsername) AndAlso Not UsernamesMatch(owner, currentUsername) Then
            Throw New UnauthorizedAccessException("Only owner or administrator can delete this file")
        End If

        ' The key is rebuilt from its parsed parts, so a key given in another case or form is
        ' still counted against the canonical form stored in requests.
        Dim requestUsageCount As Integer = CountRequestsUsingManagedFile(BuildFileKey(fileType, fileName), fileType)
        If requestUsageCount > 0 Then
            Throw New InvalidOperationException("File is used by at least one request and cannot be deleted")
        End If

        GetManagedFileRepository().DeleteFileMetadata(fileType, fileName)

        Dim filePath As String = Path.Combine(GetFilesDirectory(), BuildFilePath(fileType, fileName))
        If File.Exists(filePath) Then
            File.Delete(filePath)
        End If

        Return New FileDeleteResult With {
            .Success = True,
            .Message = "File deleted successfully"
        }
    End Function

    ''' <summary>
    ''' Access is decided exactly as in GetFilesForUser, group sharing included. A blank user fails
    ''' the administrator, owner and group checks alike and is refused. contentType is always set to
    ''' application/octet-stream.
    ''' </summary>
    Public Shared Function DownloadManagedFile(ByVal currentUsername As String, ByVal fileKey As String, ByRef contentType As String) As Byte()
        If String.IsNullOrWhiteSpace(fileKey) Then
            Throw New ArgumentException("File key is required")
        End If

        Dim fileType As String = ""
        Dim fileName As String = ""
        ParseFileKey(fileKey, fileType, fileName)
        Dim normalizedFileKey = BuildFileKey(fileType, fileName)

        Dim accessible = GetFilesForUser(currentUsername, fileType).Any(Function(f) String.Equals(f.Key, normalizedFileKey, StringComparison.OrdinalIgnoreCase))
        If Not accessible Then
            Throw New UnauthorizedAccessException("You do not have access to this file")
        End If

        Dim filePath As String = Path.Combine(GetFilesDirectory(), BuildFilePath(fileType, fileName))
        If Not File.Exists(filePath) Then
            Throw New FileNotFoundException("Physical file not found")
        End If

        contentType = "application/octet-stream"
        Return File.ReadAllBytes(filePath)
    End Function

    ''' <summary>
    ''' Resolution order: blank gives ""; an existing absolute path is accepted except for the
    ''' html-template, email-template and lookup types; a parsable key must match the expected type
    ''' and is used if its file exists; otherwise the reference is tried as a plain name in the
    ''' expected type's folder; failing all, the reference is returned unchanged. Example:
    ''' "report.xslt" with type "xslt" is looked up as the xslt file named report.xslt.
    ''' </summary>
    Public Shared Function ResolveManagedFilePath(ByVal fileReference As String, ByVal expectedType As String) As String
        Dim referenceValue As String = If(fileReference, "").Trim()
        If String.IsNullOrWhiteSpace(referenceValue) Then
            Return ""
        End If

        If Path.IsPathRooted(referenceValue) AndAlso File.Exists(referenceValue) Then
            ' Compares the normalized type against lowercase literals, so this relies on
            ' NormalizeType returning these exact spellings, as CountRequestsUsingManagedFile does
            ' too.
            If {"html-template", "email-template", "lookup"}.Contains(NormalizeFileType(expectedType)) Then
                Throw New System.Security.SecurityException("Modern managed files cannot use an arbitrary absolute path.")
            End If
            Return referenceValue
        End If

        Dim normalizedType As String = NormalizeFileType(expectedType)
        Dim fileType As String = ""
        Dim fileName As String = ""
        ParseFileKey(referenceValue, fileType, fileName)

        If Not String.IsNullOrWhiteSpace(fileType) AndAlso Not String.IsNullOrWhiteSpace(fileName) Then
            ' A key of another type is rejected outright instead of falling through to the name
            ' lookup.
            If Not String.Equals(fileType, normalizedType, StringComparison.OrdinalIgnoreCase) Then
                Throw New System.Security.SecurityException("Managed file type does not match the expected type '" & normalizedType & "'.")
            End If

            Dim fileKeyPath As String = Path.Combine(GetFilesDirectory(), BuildFilePath(fileType, fileName))
            If File.Exists(fileKeyPath) Then
                Return fileKeyPath
            End If
        End If

        Dim scopedPath As String = Path.Combine(GetFilesDirectory(), BuildFilePath(normalizedType, referenceValue))
        If File.Exists(scopedPath) Then
            Return scopedPath
        End If

        ' The returned reference may point to no existing file; callers must check before opening
        ' it.
        Return referenceValue
    End Function

    ''' <summary>
    ''' Counts requests whose type-specific elements hold the file key, trimmed and compared
    ''' case-insensitively. Lookup files have no element paths and are matched by text search in the
    ''' transformation definition instead; any other type counts 0. There is no Try here, so a
    ''' malformed payload throws XmlException to the caller.
    ''' </summary>
    Private Shared Function CountRequestsUsingManagedFile(ByVal fileKey As String, ByVal fileType As String) As Integer
        Dim requestsXml As String = GetRequestRepository().GetDataRequestsXml()
        If String.IsNullOrWhiteSpace(requestsXml) Then
            Return 0
        End If

        Dim doc As New XmlDocument()
        doc.LoadXml(requestsXml)

        Dim pathsToMatch() As String
        Select Case NormalizeFileType(fileType)
            Case "xslt"
                pathsToMatch = {"Output/XsltFileName", "Output/Xslt"}
            Case "html-template"
                pathsToMatch = {"Output/HtmlTemplateFile"}
            Case "email-template"
                pathsToMatch = {"Output/EmailTemplateFile"}
            Case "request"
                pathsToMatch = {"Data/FileName"}
            Case Else
                pathsToMatch = {}
        End Select

        Dim nodes = doc.SelectNodes("//Request")
        If nodes Is Nothing Then Return 0

        Dim count As Integer = 0
        For Each node As XmlNode In nodes
            If node Is Nothing Then Continue For

            Dim matched As Boolean = pathsToMatch.Any(Function(path)
                                                  Dim nodeValue As String = If(node.SelectSingleNode(path)?.InnerText, "").Trim()
                                                  Return String.Equals(nodeValue, If(fileKey, "").Trim(), StringComparison.OrdinalIgnoreCase)
                                              End Function)

            If Not matched AndAlso NormalizeFileType(fileType) = "lookup" Then
                Dim transformDefinition As String = If(node.SelectSingleNode("Data/Transformations/Definition")?.InnerText, String.Empty)
                ' The marker is the text after the first colon: a key such as lookup:codes.csv
                ' gives "codes.csv", so any definition that mentions codes.csv counts. With no
                ' colon IndexOf returns -1 and Substring(0) yields the whole key.
                Dim fileNameMarker As String = (If(fileKey, String.Empty)).Substring((If(fileKey, String.Empty)).IndexOf(":"c) + 1)
                matched = transformDefinition.IndexOf(If(fileKey, String.Empty), StringComparison.OrdinalIgnoreCase) >= 0 OrElse transformDefinition.IndexOf(fileNameMarker, StringComparison.OrdinalIgnoreCase) >= 0
            End If

            If matched Then
                count += 1
            End If
        Next

        Return count
    End Function

    Private Shared Sub ParseFileKey(ByVal fileKey As String, ByRef fileType As String, ByRef fileName As String)
        Administration.ManagedFilePolicy.ParseKey(fileKey, fileType, fileName)
    End Sub

    Private Shared Function NormalizeFileType(ByVal value As String) As String
        Return Administration.ManagedFilePolicy.NormalizeType(value)
    End Function

    Private Shared Sub EnsureFilesXmlExists()
        If Not File.Exists(filesFilePath) Then
            Dim doc As New XmlDocument()
            doc.LoadXml("<?xml version=""1.0"" encoding=""utf-8""?><Files></Files>")
            XmlFileHelper.SaveXmlDocumentAtomic(doc, filesFilePath)
        End If
    End Sub

    Private Shared Sub AppendChildWithText(ByVal xmlDoc As XmlDocument, ByVal parent As XmlNode, ByVal childName As String, ByVal value As String)
        Dim child As XmlElement = xmlDoc.CreateElement(childName)
        child.InnerText = If(value, "")
        parent.AppendChild(child)
    End Sub

    Private Shared Sub SetOrCreateChild(ByVal xmlDoc As XmlDocument, ByVal parent As XmlNode, ByVal childName As String, ByVal value As String)
        Dim child As XmlNode = parent.SelectSingleNode(childName)
        If child Is Nothing Then
            child = xmlDoc.CreateElement(childName)
            parent.AppendChild(child)
        End If
        child.InnerText = If(value, "")
    End Sub

    ''' <summary>
    ''' Reads all users and roles on each call. The first enabled user matching by UsernamesMatch
    ''' decides, so "jdoe" may resolve to "CORP\jdoe". Returns True if any of that user's role ids
    ''' (case-insensitive) grants "F" on Administration; unknown role ids are skipped. License
    ''' expiry and demo mode do not affect this check.
    ''' </summary>
    Private Shared Function UserHasAdministrationFullAccess(ByVal username As String) As Boolean
        If String.IsNullOrWhiteSpace(username) Then Return False

        Dim user = GetUsers().FirstOrDefault(Function(u) u IsNot Nothing AndAlso UsernamesMatch(u.Username, username) AndAlso Not u.Disabled)
        If user Is Nothing OrElse user.Roles Is Nothing Then Return False

        Dim roles = GetRoles()
        For Each roleId In user.Roles
            Dim role = roles.FirstOrDefault(Function(r) r IsNot Nothing AndAlso String.Equals(r.Id, roleId, StringComparison.OrdinalIgnoreCase))
            If role Is Nothing OrElse role.Permissions Is Nothing Then Continue For

            If role.Permissions.Any(Function(p) p IsNot Nothing AndAlso
                                                     String.Equals(p.Menu, "Administration", StringComparison.OrdinalIgnoreCase) AndAlso
                                                     String.Equals(p.Access, "F", StringComparison.OrdinalIgnoreCase)) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Both users must be members of the same group, and the owner's access there must be "F", a
    ''' missing access counting as "R"; the current user's own access level in that group does not
    ''' matter. Example: owner with F and viewer with R in one group gives True.
    ''' </summary>
    Private Shared Function OwnerHasFullAccessInSharedGroup(ByVal owner As String, ByVal currentUsername As String) As Boolean
        If String.IsNullOrWhiteSpace(owner) OrElse String.IsNullOrWhiteSpace(currentUsername) Then Return False

        Dim groups = GetGroups()
        For Each group In groups
            If group Is Nothing OrElse group.Members Is Nothing Then Continue For

            Dim ownerMember = group.Members.FirstOrDefault(Function(m) m IsNot Nothing AndAlso UsernamesMatch(m.Username, owner))
            Dim currentMember = group.Members.FirstOrDefault(Function(m) m IsNot Nothing AndAlso UsernamesMatch(m.Username, currentUsername))
            If ownerMember IsNot Nothing AndAlso currentMember IsNot Nothing Then
                Dim ownerAccess As String = If(ownerMember.Access, "R")
                If String.Equals(ownerAccess, "F", StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    Private Shared Function UsernamesMatch(ByVal firstUsername As String, ByVal secondUsername As String) As Boolean
        Dim left As String = NormalizeUsername(firstUsername)
        Dim right As String = NormalizeUsername(secondUsername)

        If String.IsNullOrWhiteSpace(left) OrElse String.IsNullOrWhiteSpace(right) Then
            Return False
        End If

        If String.Equals(left, right, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Dim leftWithoutDomain As String = left.Split("\"c).LastOrDefault()
        Dim rightWithoutDomain As String = right.Split("\"c).LastOrDefault()
        If leftWithoutDomain Is Nothing Then leftWithoutDomain = left
        If rightWithoutDomain Is Nothing Then rightWithoutDomain = right

        leftWithoutDomain = leftWithoutDomain.Split("@"c).FirstOrDefault()
        rightWithoutDomain = rightWithoutDomain.Split("@"c).FirstOrDefault()

        ' Short names match only when at most one side names a domain or mail suffix; two
        ' different qualified names are different accounts.
        If leftWithoutDomain <> left AndAlso rightWithoutDomain <> right Then Return False

        Return Not String.IsNullOrWhiteSpace(leftWithoutDomain) AndAlso String.Equals(leftWithoutDomain, rightWithoutDomain, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Nothing becomes the empty string, which UsernamesMatch treats as never matching.
    ''' </summary>
    Private Shared Function NormalizeUsername(ByVal value As String) As String
        Return If(value, "").Trim().ToLowerInvariant()
    End Function

#End Region

#Region "Security Helpers"

    ''' <summary>
    ''' Nothing or empty is returned unchanged, so the query compares against an empty literal.
    ''' Allowed characters are letters, digits, whitespace, hyphen, underscore, dot, @, parentheses
    ''' and backslash; quotes and apostrophes are rejected, so the value cannot close the quoted
    ''' literal it is inserted into. Example: "CORP\jdoe" passes and "O'Brien" throws
    ''' ArgumentException.
    ''' </summary>
    Private Shared Function ValidateXPathValue(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return value

        ' XPath injection protection: Only allow alphanumeric and common safe characters
        ' This prevents the entire class of XPath injection attacks
        If Not Regex.IsMatch(value, "^[a-zA-Z0-9\s\-_.@()\\]+$") Then
            Throw New ArgumentException("Value contains invalid characters")
        End If

        Return value  ' No escaping needed - validation ensures safety
    End Function


    ''' <summary>
    ''' Failures are logged and rethrown; inside UpdateSetting this aborts the callback before the
    ''' value attribute is assigned, and the caller receives "Failed to update setting".
    ''' </summary>
    Private Shared Function EncryptValue(ByVal value As String) As String
        ' Encrypt a value using EncryptionHelper
        Try
            Return EncryptionHelper.Encrypt(value)
        Catch ex As Exception
            Logger.Log.Error("Failed to encrypt value: " & ex.Message)
            Throw
        End Try
    End Function

    Private Shared Function DecryptValue(ByVal encryptedValue As String) As String
        ' Decrypt a value using EncryptionHelper
        Try
            Dim decryptedValue As String = EncryptionHelper.Decrypt(encryptedValue)
            If decryptedValue Is Nothing Then
                Logger.Log.Warn("DecryptValue: Decryption returned null.")
            End If
            Return decryptedValue
        Catch ex As Exception
            Logger.Log.Error("Failed to decrypt value: " & ex.Message)
            Return Nothing
        End Try
    End Function

#End Region

End Class
