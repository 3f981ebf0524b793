' Sends a database-kind request to the request's own database execution, passing the connection
' from the execution context. The handler reports that it requires a database connection, and the
' caller gets DataRequest's result unchanged.
Imports System.Data.Common

Public Class DatabaseRequestSourceHandler
    Implements IRequestSourceHandler

    Public ReadOnly Property SourceType As String Implements IRequestSourceHandler.SourceType
        Get
            Return "database"
        End Get
    End Property

    Public ReadOnly Property RequiresDatabaseConnection As Boolean Implements IRequestSourceHandler.RequiresDatabaseConnection
        Get
            Return True
        End Get
    End Property

    Public Function Execute(request As DataRequest, context As RequestExecutionContext) As Boolean Implements IRequestSourceHandler.Execute
        If request Is Nothing Then
            Throw New ArgumentNullException(NameOf(request))
        End If

        Return request.ExecuteDatabaseSourceHandler(context.DataConnection)
    End Function
End Class
