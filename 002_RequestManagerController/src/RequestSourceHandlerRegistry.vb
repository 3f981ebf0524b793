' Maps source type names to the handler that runs them, ignoring case. The shared constructor
' registers the five built-in handlers before the class is first used. Register adds or replaces
' an entry under its trimmed SourceType, and Resolve looks one up, treating a blank type as
' "database".
Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' Holds the source type -&gt; provider mapping.
''' Registry keeps provider names centrally managed.
''' </summary>
Public NotInheritable Class RequestSourceHandlerRegistry
    ''' <summary>
    ''' Keys ignore case, so "OData" and "odata" resolve to the same handler.
    ''' </summary>
    Private Shared ReadOnly poHandlers As New Dictionary(Of String, IRequestSourceHandler)(StringComparer.OrdinalIgnoreCase)

    Shared Sub New()
        Register(New DatabaseRequestSourceHandler())
        Register(New WebServiceRequestSourceHandler())
        Register(New CloudConnectorRequestSourceHandler())
        Register(New ODataRequestSourceHandler())
        Register(New FileRequestSourceHandler())
    End Sub

    ''' <summary>
    ''' Private, so the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Sub Register(handler As IRequestSourceHandler)
        If handler Is Nothing Then
            Throw New ArgumentNullException(NameOf(handler))
        End If

        Dim sourceType As String = (handler.SourceType & "").Trim()
        If String.IsNullOrWhiteSpace(sourceType) Then
            Throw New ArgumentException("Handler source type cannot be empty.", NameOf(handler))
        End If

        ' Assigning through the indexer replaces an existing handler with the same key instead of
        ' throwing.
        poHandlers(sourceType) = handler
    End Sub

    Public Shared Function Resolve(sourceType As String) As IRequestSourceHandler
        Dim normalizedSourceType As String = (sourceType & "").Trim()
        If String.IsNullOrWhiteSpace(normalizedSourceType) Then
            ' Requests with no source type fall back to the database handler.
            normalizedSourceType = "database"
        End If

        Dim oHandler As IRequestSourceHandler = Nothing
        If poHandlers.TryGetValue(normalizedSourceType, oHandler) Then
            Return oHandler
        End If

        ' The message shows the type as given, before trimming.
        Throw New NotSupportedException("Source type '" & sourceType & "' is not supported.")
    End Function
End Class
