''' <summary>
''' Contract for one kind of request source: its type, whether it needs a database, and how it runs.
''' </summary>
Public Interface IRequestSourceHandler
    ReadOnly Property SourceType As String
    ReadOnly Property RequiresDatabaseConnection As Boolean
    Function Execute(request As DataRequest, context As RequestExecutionContext) As Boolean
End Interface
