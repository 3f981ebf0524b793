Imports System.IO
Imports Microsoft.Owin

''' <summary>
''' Common base of the administration handlers: the acting user and the request body.
''' </summary>
Public MustInherit Class AdministrativeRouteHandlerBase
    Implements IAdministrativeRouteHandler

    Public MustOverride Function CanHandle(path As String, method As String) As Boolean Implements IAdministrativeRouteHandler.CanHandle
    Public MustOverride Function Handle(ctx As IOwinContext) As Task(Of String) Implements IAdministrativeRouteHandler.Handle

    ''' <summary>
    ''' The trimmed X-Current-User header. A missing or blank user throws ArgumentException.
    ''' </summary>
    Protected Shared Function GetCurrentUserFromRequest(ctx As IOwinContext) As String
        Dim currentUser As String = ctx.Request.Headers("X-Current-User")
        If String.IsNullOrWhiteSpace(currentUser) Then
            Throw New ArgumentException("Current user is required")
        End If
        Return currentUser.Trim()
    End Function

    Protected Shared Async Function ReadBody(ctx As IOwinContext) As Task(Of String)
        Using reader As New StreamReader(ctx.Request.Body)
            Return Await reader.ReadToEndAsync()
        End Using
    End Function
End Class
