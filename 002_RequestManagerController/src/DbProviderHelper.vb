' Maps provider names to ADO.NET provider factories and builds connections and data adapters from
' them, so callers work with DbConnection and DbDataAdapter whatever the backend. Names are
' matched case-insensitively with null treated as sqlserver, and the same names select how
' SetConnectionTimeout edits a connection string. FormatDbException turns a SqlException or
' another DbException into a multi-line text report.
Imports System.Data.Common
Imports System.Data.SqlClient

Public NotInheritable Class DbProviderHelper

    Private Sub New()
    End Sub

#Region "factory method"

    Public Shared Function GetFactory(ByVal providerName As String) As DbProviderFactory
        ' Several aliases select Microsoft.Data.SqlClient while "sqlserver" selects the
        ' System.Data.SqlClient factory, and "excel" shares the OleDb factory. Unknown names throw
        ' NotSupportedException.
        Select Case If(providerName, "sqlserver").ToLower()
            Case "sqlserver"
                GetFactory = SqlClientFactory.Instance
            Case "microsoftsqlclient", "microsoft.data.sqlclient", "mssqldriver", "msdata"
                GetFactory = Microsoft.Data.SqlClient.SqlClientFactory.Instance
            Case "mysql"
                GetFactory = MySql.Data.MySqlClient.MySqlClientFactory.Instance
            Case "oledb", "excel"
                GetFactory = System.Data.OleDb.OleDbFactory.Instance
            Case "odbc"
                GetFactory = System.Data.Odbc.OdbcFactory.Instance
            Case Else
                Throw New NotSupportedException("Unsupported data provider: " & providerName)
        End Select
    End Function

    Public Shared Function CreateConnection(ByVal providerName As String, ByVal connectionString As String) As DbConnection
        ' The connection is returned unopened; the caller opens and disposes it.
        Dim conn As DbConnection = GetFactory(providerName).CreateConnection()
        conn.ConnectionString = connectionString
        Return conn
    End Function

    ''' <summary>
    ''' Creates the data adapter.
    ''' </summary>
    ''' <param name="providerName">Name of the provider.</param>
    ''' <param name="command">The command.</param>
    Public Shared Function CreateDataAdapter(ByVal providerName As String, ByVal command As DbCommand) As DbDataAdapter
        Dim adapter As DbDataAdapter = GetFactory(providerName).CreateDataAdapter()
        ' Only the select command is set, so the adapter can fill but has no insert, update or
        ' delete commands.
        adapter.SelectCommand = command
        Return adapter
    End Function

#End Region

    Public Shared Sub SetConnectionTimeout(ByVal conn As DbConnection, ByVal providerName As String, ByVal timeoutSeconds As Integer)
        ' The timeout is written back into the connection string, so this must run before Open.
        ' Example: 3 seconds on sqlserver sets Connect Timeout=3; other providers get a generic
        ' "Connect Timeout" key added or replaced.
        Select Case If(providerName, "sqlserver").ToLower
            Case "sqlserver"
                Dim builder = New SqlConnectionStringBuilder(conn.ConnectionString)
                builder.ConnectTimeout = timeoutSeconds
                conn.ConnectionString = builder.ToString()
            ' OleDb, Excel and ODBC connection strings are left unchanged.
            Case "oledb", "excel", "odbc"

            Case Else
                Dim builder As New DbConnectionStringBuilder With {
                    .ConnectionString = conn.ConnectionString
                }
                builder("Connect Timeout") = timeoutSeconds
                conn.ConnectionString = builder.ToString()
        End Select
    End Sub

    Public Shared Function FormatDbException(toException As Exception) As String
        Dim details As String = String.Empty
        Try
            Dim SqlEx As Object = Nothing
            Try
                ' SqlEx is typed Object, so the error details below are read through reflection
                ' and late binding, and any failure there lands in the outer Catch and yields an
                ' empty string.
                SqlEx = TryCast(toException, SqlClient.SqlException)
            Catch
                SqlEx = Nothing
            End Try
            If (SqlEx IsNot Nothing) Then
                Dim listErrors = SqlEx.GetType().GetProperty("Errors").GetValue(SqlEx)
                Dim nMessage As Integer = CInt(listErrors.GetType().GetProperty("Count").GetValue(listErrors))

                ' Writes one block per error with index, message, line number, source and
                ' procedure. Example: two errors give blocks Index #0 and Index #1, and DATA is
                ' appended after Index #1 only.
                For i As Integer = 0 To nMessage - 1
                    Dim sqlError = listErrors.GetType().GetProperty("Item").GetValue(listErrors, {i})
                    Dim messageText = sqlError.GetType().GetProperty("Message").GetValue(sqlError)
                    Dim lineNumber = sqlError.GetType().GetProperty("LineNumber").GetValue(sqlError)
                    Dim source = sqlError.GetType().GetProperty("Source").GetValue(sqlError)
                    Dim procedure = sqlError.GetType().GetProperty("Procedure").GetValue(sqlError)

                    details &= $"Index #{i.ToString()}" & vbCrLf &
                        $"Message: {messageText}" & vbCrLf &
                        $"LineNumber: {lineNumber}" & vbCrLf &
                        $"Source: {source}" & vbCrLf &
                        $"Procedure: {procedure}" & vbCrLf

                    Dim nData As Integer = 0
                    Try
                       ' If reading Data throws, the DATA section is simply omitted.
                       nData = SqlEx.Data.Count
                    Catch
                        nData = 0
                    End Try
                    ' The Data entries belong to the exception, so they follow the last error only.
                    If (nData > 0 AndAlso i = nMessage - 1) Then
                        details &= "DATA: "
                        For Each de As DictionaryEntry In SqlEx.Data
                            ' Entries are written as 'key'value with no separator between them.
                            details &= "'" & de.Key.ToString & "'" & de.Value
                        Next
                    End If
                Next
                Return details
            End If

            Dim DbEx As System.Data.Common.DbException
            DbEx = TryCast(toException, Data.Common.DbException)
            ' A non-SQL DbException gives only message, source and data; any other exception type
            ' returns an empty string.
            If (DbEx IsNot Nothing) Then
                details = "Message: " & DbEx.Message & vbCrLf &
                    "Source: " & DbEx.Source & vbCrLf
                If (DbEx.Data.Count > 0) Then
                    details &= "DATA: "
                    Dim de As DictionaryEntry
                    For Each de In DbEx.Data
                        details &= "'" & de.Key.ToString & "'" & de.Value
                    Next
                End If
            End If
        Catch ex As Exception
            ' Formatting failures are swallowed, so the caller gets an empty string instead of an
            ' exception.
            details = String.Empty
        End Try
        Return details
    End Function

End Class
