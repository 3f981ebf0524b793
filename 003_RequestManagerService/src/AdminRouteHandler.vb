Imports System.IO
Imports Microsoft.Owin
Imports Newtonsoft.Json
Imports RequestManager.Controller

''' <summary>
''' Routes /administration requests to the first administration handler that accepts them and
''' writes the JSON text it returns.
''' </summary>
Public Class AdminRouteHandler
    Implements IRouteHandler

    ''' <summary>
    ''' Order matters: Handle takes the first handler whose CanHandle accepts, so an earlier handler
    ''' wins any overlap.
    ''' </summary>
    Private ReadOnly handlers As New List(Of IAdministrativeRouteHandler) From {
        New SettingsAdminRouteHandler(),
        New VersionAdminRouteHandler(),
        New IdentityAdminRouteHandler(),
        New GroupsAdminRouteHandler(),
        New ConnectionsAdminRouteHandler(),
        New FilesAdminRouteHandler()
    }

    Public Function CanHandle(path As String, method As String) As Boolean Implements IRouteHandler.CanHandle
        Return handlers.Any(Function(handler) handler.CanHandle(path, method))
    End Function

    Public Async Function Handle(ctx As IOwinContext) As Task Implements IRouteHandler.Handle
        ' Handlers are matched against the lower-cased path, while CanHandle above passes on
        ' whatever path its caller gives.
        Dim path As String = ctx.Request.Path.Value.ToLowerInvariant()
        ' The lookup sits outside the Try, so when nothing matches, the exception from First is
        ' not turned into a JSON error here.
        Dim handler = handlers.First(Function(item) item.CanHandle(path, ctx.Request.Method))
        Dim json As String
        ' Handlers that return a file set their own content type.
        ctx.Response.ContentType = "application/json"
        Try
            json = Await handler.Handle(ctx)
        Catch ex As Exception
            Logger.Logger.Error("AdminRouteHandler: " & ctx.Request.Method & " " & path & " failed", ex)
            ' Reset because a handler may have switched the content type before failing.
            ctx.Response.ContentType = "application/json"
            ctx.Response.StatusCode = GetStatusCode(ex)
            json = JsonConvert.SerializeObject(New With {.[error] = ex.Message})
        End Try
        Await ctx.Response.WriteAsync(json)
    End Function

    ''' <summary>
    ''' Checks run in order, so ArgumentNullException counts as ArgumentException and gives 400,
    ''' ObjectDisposedException counts as InvalidOperationException and gives 409, and anything
    ''' unlisted gives 500.
    ''' </summary>
    Private Shared Function GetStatusCode(ex As Exception) As Integer
        If TypeOf ex Is ArgumentException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidDataException Then Return 400
        If TypeOf ex Is UnauthorizedAccessException Then Return 403
        If TypeOf ex Is FileNotFoundException Then Return 404
        If TypeOf ex Is InvalidOperationException Then Return 409
        Return 500
    End Function
End Class
