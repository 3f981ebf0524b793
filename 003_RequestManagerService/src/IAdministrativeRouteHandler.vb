' Matches a path and method, then produces a string result asynchronously.
Imports System.Threading.Tasks
Imports Microsoft.Owin

Public Interface IAdministrativeRouteHandler
    Function CanHandle(path As String, method As String) As Boolean
    Function Handle(ctx As IOwinContext) As Task(Of String)
End Interface
