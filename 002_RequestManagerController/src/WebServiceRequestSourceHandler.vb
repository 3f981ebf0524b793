''' <summary>
''' Web service source provider.
''' </summary>
Public Class WebServiceRequestSourceHandler
    Implements IRequestSourceHandler

    ''' <summary>
    ''' Key under which the registry resolves this handler, matched without regard to case.
    ''' </summary>
    Public ReadOnly Property SourceType As String Implements IRequestSourceHandler.SourceType
        Get
            Return "webservice"
        End Get
    End Property

    Public ReadOnly Property RequiresDatabaseConnection As Boolean Implements IRequestSourceHandler.RequiresDatabaseConnection
        Get
            Return False
        End Get
    End Property

    Public Function Execute(request As DataRequest, context As RequestExecutionContext) As Boolean Implements IRequestSourceHandler.Execute
        If request Is Nothing Then
            Throw New ArgumentNullException(NameOf(request))
        End If

        ' All the work, delivery included, is left to the request, and the context with its
        ' cancellation token is not passed on.
        Return request.ExecuteWebServiceSourceHandler()
    End Function
End Class
