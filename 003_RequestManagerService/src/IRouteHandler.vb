' Matches a path and method, then handles the OWIN context asynchronously.
Imports System.Threading.Tasks
Imports Microsoft.Owin

Public Interface IRouteHandler
    Function CanHandle(path As String, method As String) As Boolean
    Function Handle(ctx As IOwinContext) As Task
End Interface
