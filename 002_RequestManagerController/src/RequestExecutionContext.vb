Imports System.Data.Common
Imports System.Threading

''' <summary>
''' Shared execution context passed into source provider handlers.
''' </summary>
Public Class RequestExecutionContext
    Public Property DataConnection As DbConnection
    ''' <summary>
    ''' Checked before each file and passed to the HTTP calls, so a cancelled run stops partway
    ''' through.
    ''' </summary>
    Public Property CancellationToken As CancellationToken
End Class
