' Stand-in for the missing LORVAVEX.PROCNASA framework: commands that share one connection and transaction.
Imports System.Data.SqlClient

Namespace LORVAVEX.PROCNASA.DataAccess
    ''' <summary>
    ''' Every command runs on the one connection and transaction opened by the constructor. The
    ''' caller commits or rolls back before Dispose, and none of these methods does it on its own.
    ''' </summary>
    Public Class CLS_SqlCommandWithTransaction
        Implements IDisposable

        Public ReadOnly Property Connection As SqlConnection
        Public ReadOnly Property Transaction As SqlTransaction

        ''' <summary>Opens the connection and begins the transaction.</summary>
        Public Sub New(ByVal connectionString As String)
            Connection = New SqlConnection(connectionString)
            Connection.Open()
            Transaction = Connection.BeginTransaction()
        End Sub

        Private Function NewCommand(ByVal sql As String) As SqlCommand
            ' SqlClient requires a command on a connection with a pending transaction to carry
            ' that transaction, or execution throws.
            Return New SqlCommand(sql, Connection, Transaction)
        End Function

        Public Function ExecuteScalar(ByVal sql As String) As Object
            Using cmd = NewCommand(sql)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteNonQuery(ByVal sql As String) As Integer
            Using cmd = NewCommand(sql)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteDatatable(ByVal sql As String) As DataTable
            Using cmd = NewCommand(sql), da As New SqlDataAdapter(cmd)
                Dim dt As New DataTable()
                ' Fill finds the connection already open, leaves it open, and so keeps it for
                ' later commands.
                da.Fill(dt)
                Return dt
            End Using
        End Function

        Public Sub CommitTransaction()
            Transaction.Commit()
        End Sub

        Public Sub RollBackTransaction()
            Transaction.Rollback()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Disposing a transaction that was never committed rolls it back, so leaving a Using
            ' block without CommitTransaction discards the work.
            Transaction?.Dispose()
            Connection?.Dispose()
        End Sub
    End Class
End Namespace
