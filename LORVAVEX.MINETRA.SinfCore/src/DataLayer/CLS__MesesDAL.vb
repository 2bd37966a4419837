' Returns the NumeroMes and NombreMes columns from the table mapped to the Meses book, reading
' only rows with num_doc above zero.
Imports System.Data.SqlClient

Namespace DataLayer

Public Class CLS__MesesDAL
    Public Const BookName As String = "Meses"

#Region "Shared Methods"
    Public Shared Function GetSimpleHelpTable() As DataTable
        Try
            Dim strSqlCmd As String
            Dim tableName As String

            ' The table name is resolved on every call through the shared eBOOK lookup, using the
            ' system connection string.
            tableName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            strSqlCmd = String.Format("Select {0}, {1} FROM {2} WHERE num_doc > 0;", _
                                      "NumeroMes", _
                                      "NombreMes", _
                                      tableName)

            Return PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSqlCmd, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
        Catch ex As Exception
            ' The rethrown exception keeps only this prefixed message.
            Dim mensajeError As String = $"CLS__MesesDAL.GetSimpleHelpTable: {ex.Message}"
            Console.WriteLine(mensajeError)
            Throw New Exception(mensajeError)
        End Try
    End Function
#End Region

End Class

End Namespace
