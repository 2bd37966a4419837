' Stand-in for the missing LORVAVEX.PROCNASA framework: runs the SQL it is given on System.Data.SqlClient.
' While CHKConnections holds an open connection set, commands for one of its connection strings run on
' that connection inside its transaction.
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA.Clases

Namespace LORVAVEX.PROCNASA.DataAccess
    ''' <summary>
    ''' Every member is shared; the protected constructor blocks direct instances but still allows
    ''' subclasses.
    ''' </summary>
    Public Class SqlHelper
        Protected Sub New()
        End Sub

        ''' <summary>Connection set (with transactions) that commands share while an installer runs.</summary>
        Public Shared Property CHKConnections As CLS_CHKConnections

        ''' <summary>Runs a command on a fresh connection, or on the shared one of CHKConnections.</summary>
        Private Shared Function Run(Of T)(ByVal commandText As String, ByVal connectionString As String, ByVal commandType As CommandType,
                                          ByVal parameters As Hashtable, ByVal timeout As Integer, ByVal body As Func(Of SqlCommand, T)) As T
            Dim shared_ As SqlTransaction = Nothing
            ' A shared transaction is used only when CHKConnections is set and returns one for
            ' this exact connection string; otherwise each call gets its own connection.
            If CHKConnections IsNot Nothing Then shared_ = CHKConnections.GetTransaction(connectionString)
            Dim cn As SqlConnection = If(shared_ IsNot Nothing, shared_.Connection, New SqlConnection(connectionString))
            Try
                Using cmd As New SqlCommand(commandText, cn)
                    cmd.CommandType = commandType
                    ' A command on a connection with a pending transaction must carry that
                    ' transaction, or SqlClient refuses to run it. For a fresh connection the
                    ' value stays Nothing.
                    cmd.Transaction = shared_
                    ' A negative timeout, such as the public default of -1, keeps SqlClient's
                    ' default command timeout. A value of 0 is passed through and means no limit.
                    If timeout >= 0 Then cmd.CommandTimeout = timeout
                    If parameters IsNot Nothing Then
                        For Each entry As DictionaryEntry In parameters
                            Dim name = CStr(entry.Key)
                            ' Keys work with or without "@", so "CLIENTE" and "@CLIENTE" both
                            ' become the parameter "@CLIENTE". CStr fails on keys that cannot
                            ' convert to text.
                            If Not name.StartsWith("@") Then name = "@" & name
                            ' A Nothing value is sent as DBNull, giving SQL NULL instead of a
                            ' missing parameter. AddWithValue infers the SQL type from the value's
                            ' .NET type.
                            cmd.Parameters.AddWithValue(name, If(entry.Value, DBNull.Value))
                        Next
                    End If
                    ' A shared connection is normally already open, while a fresh one is always
                    ' opened here, after the parameters are attached.
                    If cn.State <> ConnectionState.Open Then cn.Open()
                    ' body runs while the command and connection are still alive, so it must read
                    ' all results before returning; FillTable and FillSet do.
                    Return body(cmd)
                End Using
            Finally
                ' Only connections created in this call are disposed, so the shared one stays open
                ' for the next command in its transaction. Exceptions from body still reach the
                ' caller.
                If shared_ Is Nothing Then cn.Dispose()
            End Try
        End Function

        Private Shared Function FillTable(ByVal cmd As SqlCommand) As DataTable
            Dim dt As New DataTable()
            Using da As New SqlDataAdapter(cmd)
                ' The adapter reads the first result set into the table. Later result sets of a
                ' procedure need GetDataSetFromStoredProcedure.
                da.Fill(dt)
            End Using
            Return dt
        End Function

        Private Shared Function FillSet(ByVal cmd As SqlCommand) As DataSet
            Dim ds As New DataSet()
            Using da As New SqlDataAdapter(cmd)
                ' Each result set becomes its own table, named Table, Table1 and so on, in the
                ' order the command returns them.
                da.Fill(ds)
            End Using
            Return ds
        End Function

        Public Shared Function ExecuteDatatable(ByVal SQL As String, ByVal ConnectionString As String, Optional ByVal CommandTimeout As Integer = -1) As DataTable
            ' The SQL text runs as given, so any values concatenated into it must already be
            ' quoted by the caller, for example with sqlEscape.
            Return Run(SQL, ConnectionString, CommandType.Text, Nothing, CommandTimeout, AddressOf FillTable)
        End Function

        Public Shared Function ExecuteNonQuery(ByVal SQL As String, ByVal ConnectionString As String, Optional ByVal CommandTimeout As Integer = -1) As Integer
            ' Returns SqlClient's rows-affected count, which is -1 for statements that report
            ' none.
            Return Run(SQL, ConnectionString, CommandType.Text, Nothing, CommandTimeout, Function(c) c.ExecuteNonQuery())
        End Function

        Public Shared Function ExecuteScalar(ByVal SQL As String, ByVal ConnectionString As String, Optional ByVal CommandTimeout As Integer = -1) As Object
            ' Returns the first column of the first row: Nothing when there are no rows, and
            ' DBNull when that value is NULL.
            Return Run(SQL, ConnectionString, CommandType.Text, Nothing, CommandTimeout, Function(c) c.ExecuteScalar())
        End Function

        ''' <summary>Runs a stored procedure whose parameters are the Hashtable's name/value pairs ("@NAME" → value).</summary>
        Public Shared Function GetTableFromStoredProcedure(ByVal StoredProcedure As String, ByVal Parameters As Hashtable, ByVal ConnectionString As String, Optional ByVal CommandTimeout As Integer = -1) As DataTable
            Return Run(StoredProcedure, ConnectionString, CommandType.StoredProcedure, Parameters, CommandTimeout, AddressOf FillTable)
        End Function

        Public Shared Function GetTableFromStoredProcedure(ByVal StoredProcedure As String, ByVal ConnectionString As String, Optional ByVal CommandTimeout As Integer = -1) As DataTable
            ' No parameters are sent, so the procedure's own defaults apply to whatever parameters
            ' it declares.
            Return GetTableFromStoredProcedure(StoredProcedure, Nothing, ConnectionString, CommandTimeout)
        End Function

        Public Shared Function GetDataSetFromStoredProcedure(ByVal StoredProcedure As String, ByVal Parameters As Hashtable, ByVal ConnectionString As String, Optional ByVal CommandTimeout As Integer = -1) As DataSet
            Return Run(StoredProcedure, ConnectionString, CommandType.StoredProcedure, Parameters, CommandTimeout, AddressOf FillSet)
        End Function

        Private Shared Function ObjectExists(ByVal name As String, ByVal xtypes As String, ByVal connectionString As String) As Boolean
            Dim p As New Hashtable From {{"@name", name.Trim()}}
            ' The name travels as a parameter and is trimmed, but xtypes is pasted into the SQL,
            ' so it must be a fixed quoted list such as "'P'"; this class only passes literals.
            Dim sql = "SELECT COUNT(*) FROM sysobjects WHERE name = @name AND xtype IN (" & xtypes & ")"
            ' COUNT(*) always returns one row, so CInt never sees Nothing. Several matches, for
            ' example the same name in two schemas, still count as existing.
            Return CInt(Run(sql, connectionString, CommandType.Text, p, -1, Function(c) c.ExecuteScalar())) > 0
        End Function

        Public Shared Function StoreProcedureExists(ByVal ProcedureName As String) As Boolean
            ' [GLOBAL].CONFIG must be assigned before this overload runs, otherwise reading
            ' SystemConnectionString throws NullReferenceException.
            Return StoreProcedureExists(ProcedureName, [GLOBAL].CONFIG.SystemConnectionString)
        End Function

        Public Shared Function StoreProcedureExists(ByVal ProcedureName As String, ByVal ConnectionString As String) As Boolean
            Return ObjectExists(ProcedureName, "'P'", ConnectionString)
        End Function

        Public Shared Function TableExists(ByVal TableName As String, ByVal ConnectionString As String) As Boolean
            Return ObjectExists(TableName, "'U'", ConnectionString)
        End Function

        ''' <summary>Drops the procedure of the system database when it exists.</summary>
        Public Shared Sub DropProcedure(ByVal ProcedureName As String)
            If StoreProcedureExists(ProcedureName) Then
                ' The name is trimmed and every "]" is doubled so it stays one bracketed
                ' identifier, for example "a]b" becomes [a]]b]. The existence check runs as a
                ' separate command before the drop.
                ExecuteNonQuery("DROP PROCEDURE [" & ProcedureName.Trim().Replace("]", "]]") & "]", [GLOBAL].CONFIG.SystemConnectionString)
            End If
        End Sub

        ''' <summary>Drops the function (scalar or table-valued) of the system database when it exists.</summary>
        Public Shared Sub DropFunction(ByVal FunctionName As String)
            ' FN, IF and TF are the SQL Server types for scalar, inline table-valued and
            ' multi-statement table-valued functions.
            If ObjectExists(FunctionName, "'FN','IF','TF'", [GLOBAL].CONFIG.SystemConnectionString) Then
                ExecuteNonQuery("DROP FUNCTION [" & FunctionName.Trim().Replace("]", "]]") & "]", [GLOBAL].CONFIG.SystemConnectionString)
            End If
        End Sub

        ''' <summary>True when a connection can be opened with the connection string.</summary>
        Public Shared Function VerifyDatabaseConnection(ByVal ConnectionString As String) As Boolean
            Try
                Using cn As New SqlConnection(ConnectionString)
                    ' Any failure, from a malformed string to a bad server or login, lands in the
                    ' Catch and is reported only as False.
                    cn.Open()
                    Return True
                End Using
            Catch
                Return False
            End Try
        End Function

        ''' <summary>SQL Server login when a user is given, integrated security otherwise.</summary>
        Public Shared Function BuildSQLConnectionString(ByVal Server As String, ByVal User As String, ByVal Password As String, ByVal Database As String) As String
            ' A Nothing server or database becomes an empty DataSource or InitialCatalog.
            Dim b As New SqlConnectionStringBuilder() With {.DataSource = If(Server, "").Trim(), .InitialCatalog = If(Database, "").Trim()}
            If String.IsNullOrWhiteSpace(User) Then
                ' A blank or whitespace-only user selects Windows authentication, and the password
                ' is then ignored.
                b.IntegratedSecurity = True
            Else
                b.UserID = User.Trim()
                ' The password is trimmed, so any leading or trailing spaces in it are lost.
                b.Password = If(Password, "").Trim()
            End If
            ' The builder quotes values containing ";" or "=", so such a password stays inside its
            ' own key.
            Return b.ConnectionString
        End Function
    End Class
End Namespace
