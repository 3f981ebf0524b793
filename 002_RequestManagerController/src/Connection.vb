' Checks whether a data source can be reached and reports the outcome in a ConnectionTestResult
' instead of throwing: any exception becomes IsSuccess False with its message. The one-argument
' overload uses the sqlserver provider.
Imports System.Security
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO

Public Class Connection


    ''' <summary>
    ''' Test a SqlConnection.
    ''' </summary>
    ''' <param name="connectionString">The connection string.</param>
    ''' <returns>The result of the connection test.</returns>
    Public Shared Function TestConnection(ByVal connectionString As String) As ConnectionTestResult
        Return TestConnection(connectionString, "sqlserver")
    End Function

    Public Shared Function TestConnection(ByVal connectionString As String, ByVal provider As String) As ConnectionTestResult
        Logger.Log.Warn(": TestConnection " & provider)
        Dim result As New ConnectionTestResult
        Try
            ' Null means sqlserver. "file" only checks that the connection string is an existing
            ' path. Any other name opens a real connection with a 3-second connect timeout and
            ' then disposes it, and an unsupported name fails through DbProviderHelper's
            ' NotSupportedException.
            Select Case If(provider, "sqlserver").ToLower()
                Case "file"
                    If Not (File.Exists(connectionString)) Then
                        Throw New FileNotFoundException("File not found.")
                    End If
                Case Else
                    Using conn As DbConnection = DbProviderHelper.CreateConnection(provider, connectionString)
                        DbProviderHelper.SetConnectionTimeout(conn, provider, 3)
                        conn.Open()
                    End Using
            End Select
            result.IsSuccess = True
            result.ErrorMessage = "success"
        Catch ex As Exception
            result.IsSuccess = False
            result.ErrorMessage = ex.Message
        End Try
        Logger.Log.Warn(": TestConnection result.IsSuccess " & result.IsSuccess)
        Return result
    End Function


End Class
