Option Strict On
Option Explicit On
Option Infer On

Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports RequestManager.Controller

''' <summary>
''' Verifies user headers that a proxy signed with an HMAC over a shared key file.
''' </summary>
Public NotInheritable Class PortalRequestAuthenticator

  ''' <summary>
  ''' The key path is resolved once, when the type is initialized.
  ''' </summary>
  Private Shared ReadOnly KeyPath As String = ResolveKeyPath()

  Private Sub New()
  End Sub

  ''' <summary>
  ''' A configured path overrides the default under common application data; any error while reading
  ''' the config falls back to the default.
  ''' </summary>
  Private Shared Function ResolveKeyPath() As String
    Dim defaultPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RequestManager", "PortalAuth", "portal-auth.key")
    Try
      Dim configuredPath = Settings.GetConfigXML("Service/PortalAuthKeyFile")?.Value
      Return If(String.IsNullOrWhiteSpace(configuredPath), defaultPath, configuredPath.Trim())
    Catch
      Return defaultPath
    End Try
  End Function

  ''' <summary>
  ''' The key file is read and decoded on every call. Any failure, such as a missing file, bad
  ''' base64 or absent headers, returns False.
  ''' </summary>
  Public Shared Function IsValid(ctx As Microsoft.Owin.IOwinContext) As Boolean
    Try
      Dim currentUser = (If(ctx.Request.Headers("X-Current-User"), "")).Trim()
      Dim actualUser = (If(ctx.Request.Headers("X-Actual-User"), "")).Trim()
      Dim timestamp = (If(ctx.Request.Headers("X-RM-Proxy-Timestamp"), "")).Trim()
      Dim signature = (If(ctx.Request.Headers("X-RM-Proxy-Signature"), "")).Trim()
      Dim key = Convert.FromBase64String(File.ReadAllText(KeyPath).Trim())
      ' Only AbsolutePath is signed, so the query string is not covered by the signature.
      Return ValidateSignature(currentUser, actualUser, ctx.Request.Method, ctx.Request.Uri.AbsolutePath, timestamp, signature, key, DateTimeOffset.UtcNow.ToUnixTimeSeconds())
    Catch
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Takes the current time as a parameter, so the result depends only on its arguments.
  ''' </summary>
  Public Shared Function ValidateSignature(currentUser As String, actualUser As String, method As String, path As String, timestamp As String, signature As String, key As Byte(), currentTimeSeconds As Long) As Boolean
    Try
      If String.IsNullOrWhiteSpace(currentUser) OrElse
         String.IsNullOrWhiteSpace(actualUser) OrElse
         String.IsNullOrWhiteSpace(method) OrElse
         String.IsNullOrWhiteSpace(path) OrElse
         key Is Nothing OrElse
         key.Length < 32 Then
        Return False
      End If

      Dim tokenTimestamp As Long
      ' NumberStyles.None rejects signs, spaces and separators, so "+100" and " 100" both fail.
      If Not Long.TryParse(timestamp, NumberStyles.None, CultureInfo.InvariantCulture, tokenTimestamp) Then Return False
      ' Allows 60 seconds either way: a timestamp of 1000 passes when the current time is anywhere
      ' from 940 to 1060.
      If Math.Abs(currentTimeSeconds - tokenTimestamp) > 60 Then Return False

      ' The timestamp text as sent is signed, so "0100" and "100" produce different signatures.
      ' The method is uppercased and the path lowercased, so their case does not matter.
      Dim canonical = Encoding.UTF8.GetBytes(
        timestamp & vbLf &
        currentUser & vbLf &
        actualUser & vbLf &
        method.ToUpperInvariant() & vbLf &
        path.ToLowerInvariant())
      Dim expected = Convert.FromBase64String(signature)

      Using hmac As New HMACSHA256(key)
        Dim calculated = hmac.ComputeHash(canonical)
        ' HMACSHA256 yields 32 bytes, so any signature of another length is rejected before the
        ' comparison.
        If expected.Length <> calculated.Length Then Return False
        ' Differences are OR-ed across every byte instead of returning at the first mismatch, so
        ' timing does not reveal where the signatures differ.
        Dim difference = 0
        For index = 0 To calculated.Length - 1
          difference = difference Or (calculated(index) Xor expected(index))
        Next
        Return difference = 0
      End Using
    Catch
      Return False
    End Try
  End Function

End Class
