Option Strict On
Option Explicit On
Option Infer On

Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Threading.Tasks
Imports Microsoft.Owin
Imports Newtonsoft.Json
Imports RequestManager.Controller

Public Class SharingUpdateRequest
  Public Property Key As String
  Public Property Sharing As SharingInfo
End Class

Public Class ReviewDecisionRequest
  Public Property Action As String
  Public Property Comment As String
  Public Property Language As String
End Class

Public Class ExecutionResultsDeleteRequest
  Public Property ExecutionIds As List(Of String)
End Class

''' <summary>
''' Handles the settings-related admin routes: the menu, settings, preference and security-policy
''' lists, plus reading and updating a single setting. CanHandle matches paths exactly, while Handle
''' lowercases the path to decide which branch to take.
''' </summary>
Public NotInheritable Class SettingsAdminRouteHandler
  Inherits AdministrativeRouteHandlerBase

  ''' <summary>
  ''' A single shared evaluator is used for every request, and each access check passes it the full
  ''' user and role lists.
  ''' </summary>
  Private Shared ReadOnly AccessEvaluator As New RequestAccessEvaluator()

  ''' <summary>
  ''' Path and method are compared case-sensitively. Only the "/administration/setting/" prefix
  ''' accepts PUT; every other route here is GET-only.
  ''' </summary>
  Public Overrides Function CanHandle(path As String, method As String) As Boolean
    Return (path = "/administration/menus" AndAlso method = "GET") OrElse
           (path = "/administration/settings" AndAlso method = "GET") OrElse
           (path = "/administration/preferences" AndAlso method = "GET") OrElse
           (path = "/administration/security/policies" AndAlso method = "GET") OrElse
           (path.StartsWith("/administration/setting/") AndAlso (method = "GET" OrElse method = "PUT"))
  End Function

  ''' <summary>
  ''' Expects /administration/setting/{section}/{key}. Splitting
  ''' "/administration/setting/Web%20Interface/DateTimeFormat" on "/" gives five parts, "",
  ''' "administration", "setting", "Web%20Interface" and "DateTimeFormat", so index 3 is the section
  ''' and index 4 the key. Any segments after that are ignored.
  ''' </summary>
  Private Shared Function HandleGetSetting(ctx As IOwinContext, originalPath As String) As String
    Dim segments = originalPath.Split("/"c)
    If segments.Length < 5 Then
      ctx.Response.StatusCode = 400
      Return JsonConvert.SerializeObject(New With {.[error] = "Invalid section or key"})
    End If

    ' Each segment is decoded only after the split, so an encoded "%2F" stays inside the section
    ' or key and does not start a new segment.
    Dim section = Uri.UnescapeDataString(segments(3))
    Dim key = Uri.UnescapeDataString(segments(4))
    If String.IsNullOrWhiteSpace(section) OrElse String.IsNullOrWhiteSpace(key) Then
      ctx.Response.StatusCode = 400
      Return JsonConvert.SerializeObject(New With {.[error] = "Invalid section or key"})
    End If

    ' The third argument is an empty string here; the preferences branch uses the same slot for a
    ' default format.
    Dim value = AdministrationManager.GetSettingValue(section, key, "")
    Return JsonConvert.SerializeObject(New With {.section = section, .[key] = key, .value = value})
  End Function

  ''' <summary>
  ''' Setting, settings and menus requests are authenticated and authorized first, then dispatched
  ''' through the fixed paths in order. Any request that matches none of them falls through to a
  ''' single-setting GET or update, which relies on CanHandle having admitted only the setting
  ''' prefix.
  ''' </summary>
  Public Overrides Async Function Handle(ctx As IOwinContext) As Task(Of String)
    Dim path = ctx.Request.Path.Value
    ' The lowercased copy is used only for routing. The original path is passed to the setting
    ' handlers so section and key keep their case.
    Dim lowerPath = path.ToLowerInvariant()
    Dim method = ctx.Request.Method

    ' Only the settings, single-setting and menus paths go through this user and menu check;
    ' preferences and security policies do not enter this block.
    If lowerPath = "/administration/settings" OrElse
       lowerPath.StartsWith("/administration/setting/") OrElse
       lowerPath = "/administration/menus" Then
      Dim currentUser As String
      Try
        currentUser = GetCurrentUserFromRequest(ctx)
      Catch ex As ArgumentException
        ' An ArgumentException from the user lookup becomes a 401 before any access evaluation
        ' takes place.
        ctx.Response.StatusCode = 401
        Return JsonConvert.SerializeObject(New With {.[error] = "Current user is required"})
      End Try
      ' Only PUT needs write access. Reading a setting or either list needs read access only.
      Dim writeAccess = method = "PUT"
      ' The menus list is checked against the "AdminRoles" menu; every settings path is checked
      ' against "AdminSettings".
      Dim menuName = If(lowerPath = "/administration/menus", "AdminRoles", "AdminSettings")
      If Not AccessEvaluator.HasMenuAccess(currentUser, menuName, writeAccess, AdministrationManager.GetUsers(), AdministrationManager.GetRoles()) Then
        ctx.Response.StatusCode = 403
        Return JsonConvert.SerializeObject(New With {.[error] = "Access denied"})
      End If
    End If

    If lowerPath = "/administration/menus" Then
      Return JsonConvert.SerializeObject(AdministrationManager.GetAvailableMenus())
    End If

    If lowerPath = "/administration/settings" Then
      Return JsonConvert.SerializeObject(AdministrationManager.GetSettings())
    End If

    If lowerPath = "/administration/preferences" Then
      ' The result is discarded; the call matters only if it throws. It is not caught here, so any
      ' exception leaves Handle.
      GetCurrentUserFromRequest(ctx)
      ' Each integer is read with a default and two bounds. For example, DefaultMaxPages has
      ' default 1000 and bounds 1 and 1000000.
      Return JsonConvert.SerializeObject(New With {
        .dateTimeFormat = AdministrationManager.GetSettingValue("WebInterface", "DateTimeFormat", "yyyy-MM-dd HH:mm:ss"),
        .defaultMaxPages = OperationalSettings.GetInteger("DataRequests", "DefaultMaxPages", 1000, 1, 1000000),
        .maximumPaginationPages = OperationalSettings.GetInteger("DataRequests", "MaximumPaginationPages", 10000, 1, 1000000),
        .defaultSourceTimeoutSeconds = OperationalSettings.GetInteger("DataRequests", "DefaultSourceTimeoutSeconds", 100, 1, 86400),
        .maximumSourceTimeoutSeconds = OperationalSettings.GetInteger("DataRequests", "MaximumSourceTimeoutSeconds", 3600, 1, 86400)})
    End If

    If lowerPath = "/administration/security/policies" Then
      Return JsonConvert.SerializeObject(New With {
        .forbiddenSqlWords = AdministrationManager.GetForbiddenSqlWords(),
        .forbiddenWebServiceMethods = AdministrationManager.GetForbiddenWebServiceMethods()})
    End If

    ' Reaching this point means the path is under the setting prefix. GET reads the setting;
    ' anything else, which CanHandle limits to PUT, updates it.
    If method = "GET" Then
      Return HandleGetSetting(ctx, path)
    End If

    Return Await HandleUpdateSetting(ctx, path)
  End Function

  ''' <summary>
  ''' Uses the same segment layout as HandleGetSetting. A short path leaves section and key empty,
  ''' so one check produces the 400.
  ''' </summary>
  Private Shared Async Function HandleUpdateSetting(ctx As IOwinContext, originalPath As String) As Task(Of String)
    Dim segments = originalPath.Split("/"c)
    Dim section = String.Empty
    Dim key = String.Empty
    If segments.Length >= 5 Then
      section = Uri.UnescapeDataString(segments(3))
      key = Uri.UnescapeDataString(segments(4))
    End If
    If String.IsNullOrWhiteSpace(section) OrElse String.IsNullOrWhiteSpace(key) Then
      ctx.Response.StatusCode = 400
      Return JsonConvert.SerializeObject(New With {.[error] = "Invalid section or key"})
    End If

    ' The body is read only after the path has been validated, so a bad section or key returns 400
    ' without reading it.
    Dim body = Await ReadBody(ctx)
    If String.IsNullOrWhiteSpace(body) Then
      ctx.Response.StatusCode = 400
      Return JsonConvert.SerializeObject(New With {.[error] = "Empty request body"})
    End If

    ' A JSON body of literal null deserializes to Nothing and is rejected with 400.
    Dim data = JsonConvert.DeserializeObject(Of SettingData)(body)
    If data Is Nothing Then
      ctx.Response.StatusCode = 400
      Return JsonConvert.SerializeObject(New With {.[error] = "Invalid setting data"})
    End If

    AdministrationManager.UpdateSetting(section, key, data)
    Return JsonConvert.SerializeObject(New With {.success = True, .message = "Setting updated successfully"})
  End Function

End Class

''' <summary>
''' GET returns the version status. POST installs a license file sent as base64 inside a JSON body.
''' </summary>
Public NotInheritable Class VersionAdminRouteHandler
  Inherits AdministrativeRouteHandlerBase

  Public Overrides Function CanHandle(path As String, method As String) As Boolean
    Return (path = "/administration/version/status" AndAlso method = "GET") OrElse
           (path = "/administration/license" AndAlso method = "POST")
  End Function

  Public Overrides Async Function Handle(ctx As IOwinContext) As Task(Of String)
    ' The method is compared case-insensitively here. CanHandle admits GET only for the status
    ' path, so a GET here means a status request.
    If String.Equals(ctx.Request.Method, "GET", StringComparison.OrdinalIgnoreCase) Then
      Return JsonConvert.SerializeObject(AdministrationManager.GetVersionStatus())
    End If

    Try
      ' Called only for its exceptions. Anything it throws ends in the generic 500 branch below,
      ' because it is neither a FormatException nor an InvalidDataException.
      GetCurrentUserFromRequest(ctx)
      Dim body = Await ReadBody(ctx)
      ' Two caps apply: 1500000 characters on the raw JSON, and 1048576 bytes on the decoded file.
      ' Base64 grows data by 4/3, so a 1048576-byte file needs 1398104 base64 characters and still
      ' fits under the first cap.
      If String.IsNullOrWhiteSpace(body) OrElse body.Length > 1500000 Then
        ctx.Response.StatusCode = 400
        Return JsonConvert.SerializeObject(New With {.[error] = "LICENSE_FILE_INVALID", .message = "License file is missing or too large."})
      End If

      Dim request = JsonConvert.DeserializeObject(Of LicenseUploadRequest)(body)
      If request Is Nothing OrElse String.IsNullOrWhiteSpace(request.ContentBase64) OrElse
         Not String.Equals(Path.GetExtension(If(request.FileName, "")), ".license", StringComparison.OrdinalIgnoreCase) Then
        ctx.Response.StatusCode = 400
        Return JsonConvert.SerializeObject(New With {.[error] = "LICENSE_FILE_INVALID", .message = "Select a valid RequestManager.license file."})
      End If

      ' Invalid base64 throws a FormatException, which is reported as an encoding error. An
      ' oversized decoded file throws an InvalidDataException, whose message is returned to the
      ' client.
      Dim bytes = Convert.FromBase64String(request.ContentBase64)
      If bytes.Length > 1048576 Then Throw New InvalidDataException("License file is too large.")
      Dim licenseJson = Encoding.UTF8.GetString(bytes)
      ' Strips a leading U+FEFF byte order mark, which GetString keeps when the file was saved
      ' with one.
      If licenseJson.Length > 0 AndAlso licenseJson(0) = ChrW(&HFEFF) Then licenseJson = licenseJson.Substring(1)

      ' An InvalidDataException raised while installing is returned as LICENSE_INVALID with its
      ' message. Any other failure is logged and answered with a generic 500.
      Dim status = AdministrationManager.InstallLicense(licenseJson)
      Return JsonConvert.SerializeObject(New With {.success = True, .version = status})
    Catch ex As FormatException
      ctx.Response.StatusCode = 400
      Return JsonConvert.SerializeObject(New With {.[error] = "LICENSE_FILE_INVALID", .message = "License file encoding is invalid."})
    Catch ex As InvalidDataException
      ctx.Response.StatusCode = 400
      Return JsonConvert.SerializeObject(New With {.[error] = "LICENSE_INVALID", .message = ex.Message})
    Catch ex As Exception
      Logger.Logger.Error("VersionAdminRouteHandler: license installation failed", ex)
      ctx.Response.StatusCode = 500
      Return JsonConvert.SerializeObject(New With {.[error] = "LICENSE_INSTALL_FAILED", .message = "The license could not be installed."})
    End Try
  End Function

End Class

Public NotInheritable Class LicenseUploadRequest
  Public Property FileName As String
  Public Property ContentBase64 As String
End Class
