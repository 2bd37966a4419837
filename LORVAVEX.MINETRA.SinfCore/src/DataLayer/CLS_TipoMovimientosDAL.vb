' Builds a lookup list with Id and Descripcion columns from whatever table the eTipoMovimiento
' book maps to. The table is resolved on each call, and only rows with num_doc above zero are
' read.
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports PROCNASA = LORVAVEX.PROCNASA
Imports COMMON = LORVAVEX.MINETRA.CoreFoundation.Common

Namespace DataLayer

Public Class CLS_TipoMovimientosDAL
    Public Const BookName As String = "eTipoMovimiento"
    Public Const HeaderTableName As String = "eTipoMovimiento"


#Region " Methods "
    Public Function GetSimpleHelpTable() As DataTable
        Try
            Dim strBookName As String = "eTipoMovimiento"
            Dim strHeaderTableName As String
            Dim dalMae As New CLS_MAESTRA

            dalMae.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            ' The FROM table is the value GetHeaderTableName returns for the book name, not the
            ' HeaderTableName constant; the connection string is assigned first so the lookup has
            ' a database to query.
            strHeaderTableName = dalMae.GetHeaderTableName(strBookName)

            Dim strSqlCmd As String
            ' Num_Doc and Descripcion are aliased to Id and Descripcion, so the result always has
            ' those two column names.
            strSqlCmd = String.Format("select {0} as Id, {1} as Descripcion From {2} where num_doc > 0 ;" _
                                      , "Num_Doc", _
                                      "Descripcion", _
                                      strHeaderTableName)

            Return PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSqlCmd, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
        Catch ex As Exception
            ' Only the exception message, prefixed with the method name, reaches the new exception
            ' after it is written to the console.
            Dim MensajeError As String = String.Format("CLS_TipoMovimientosDAL.GetSimpleHelpTable: {0}", ex.Message)
            Console.WriteLine(MensajeError)
            Throw New System.Exception(MensajeError)
        End Try
    End Function

#End Region

End Class

End Namespace
