Option Strict On
Option Explicit On
Option Infer On

Imports System.Collections.Generic

''' <summary>
''' Checks Origin header values; it has only shared members and a private constructor.
''' </summary>
Public NotInheritable Class CorsOriginValidator

  Private Sub New()
  End Sub

  Public Shared Function IsAllowed(originValue As String, requestUri As Uri, configuredOrigins As IEnumerable(Of String)) As Boolean
    Dim normalizedOrigin As Uri = Nothing
    If Not TryParseOrigin(originValue, normalizedOrigin) Then
      Return False
    End If

    If configuredOrigins IsNot Nothing Then
      ' Configured entries that fail to parse are skipped.
      For Each configuredOrigin In configuredOrigins
        Dim normalizedConfiguredOrigin As Uri = Nothing
        If TryParseOrigin(configuredOrigin, normalizedConfiguredOrigin) AndAlso SameOrigin(normalizedOrigin, normalizedConfiguredOrigin) Then
          Return True
        End If
      Next
    End If

    If requestUri Is Nothing Then
      Return False
    End If

    Return String.Equals(normalizedOrigin.Host, requestUri.Host, StringComparison.OrdinalIgnoreCase) OrElse
      (normalizedOrigin.IsLoopback AndAlso requestUri.IsLoopback)
  End Function

  Private Shared Function TryParseOrigin(value As String, ByRef origin As Uri) As Boolean
    origin = Nothing
    If String.IsNullOrWhiteSpace(value) Then
      Return False
    End If

    If Not Uri.TryCreate(value.Trim(), UriKind.Absolute, origin) Then
      Return False
    End If

    If origin.Scheme <> Uri.UriSchemeHttp AndAlso origin.Scheme <> Uri.UriSchemeHttps Then
      Return False
    End If

    If Not String.IsNullOrEmpty(origin.UserInfo) Then
      Return False
    End If

    Return origin.AbsolutePath = "/" AndAlso
      String.IsNullOrEmpty(origin.Query) AndAlso
      String.IsNullOrEmpty(origin.Fragment)
  End Function

  Private Shared Function SameOrigin(left As Uri, right As Uri) As Boolean
    Return String.Equals(left.Scheme, right.Scheme, StringComparison.OrdinalIgnoreCase) AndAlso
      String.Equals(left.Host, right.Host, StringComparison.OrdinalIgnoreCase) AndAlso
      left.Port = right.Port
  End Function

End Class
