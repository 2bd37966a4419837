' Stand-in for the missing LORVAVEX.PROCNASA framework: one open connection and transaction per database of
' the settings (system, Estuder, password), shared through SqlHelper.CHKConnections while an installer runs.
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.PROCNASA.Clases
    Public Class CLS_CHKConnections
        Public Property SystemTransaction As SqlTransaction
        Public Property EstuderTransaction As SqlTransaction
        Public Property PassTransaction As SqlTransaction

        Private ReadOnly mOpen As New Dictionary(Of String, SqlTransaction)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Opens a connection with a transaction for each connection string of [GLOBAL].CONFIG.</summary>
        Public Sub StartConnectionsAndTransactions()
            Dim cfg = [GLOBAL].CONFIG
            If cfg Is Nothing Then Return
            SystemTransaction = Open(cfg.SystemConnectionString)
            EstuderTransaction = Open(cfg.EstuderConnectionString)
            PassTransaction = Open(cfg.PassConnectionString)
        End Sub

        ' One connection per distinct connection string: the same database shares one transaction.
        Private Function Open(ByVal connectionString As String) As SqlTransaction
            If String.IsNullOrWhiteSpace(connectionString) Then Return Nothing
            If Not mOpen.ContainsKey(connectionString) Then
                Dim cn As New SqlConnection(connectionString)
                cn.Open()
                mOpen(connectionString) = cn.BeginTransaction()
            End If
            Return mOpen(connectionString)
        End Function

        ''' <summary>The open transaction whose connection was made with this connection string, or Nothing.</summary>
        Public Function GetTransaction(ByVal connectionString As String) As SqlTransaction
            If connectionString Is Nothing OrElse Not mOpen.ContainsKey(connectionString) Then Return Nothing
            Return mOpen(connectionString)
        End Function

        Public Sub CloseWithCommit()
            Close(True)
        End Sub

        Public Sub CloseWithRollBack()
            Close(False)
        End Sub

        Private Sub Close(ByVal commit As Boolean)
            If SqlHelper.CHKConnections Is Me Then SqlHelper.CHKConnections = Nothing
            For Each tr In mOpen.Values.ToList()
                Dim cn = tr.Connection
                If cn IsNot Nothing Then
                    If commit Then tr.Commit() Else tr.Rollback()
                    cn.Dispose()
                End If
            Next
            mOpen.Clear()
            SystemTransaction = Nothing : EstuderTransaction = Nothing : PassTransaction = Nothing
        End Sub
    End Class
End Namespace
