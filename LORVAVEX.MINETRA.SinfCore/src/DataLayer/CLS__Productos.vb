' Lists the rows of the table mapped to the eProduct book that have no CveCtaContable, with all
' columns returned.
Imports System.Data.SqlClient

Namespace DataLayer

Public Class CLS__Productos

    Public Shared Function cxc_ObtenProductosSinCuenta() As DataTable
        Dim dtProductos As New DataTable
        Try
            Dim strHeaderTableName As String

            strHeaderTableName = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName("eProduct", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            ' Both an empty string and NULL count as having no account, and rows with num_doc of
            ' zero or less are skipped.
            dtProductos = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("select * from {0} where (CveCtaContable = '' or CveCtaContable is null) and num_doc >0;", strHeaderTableName), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Return dtProductos
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class

End Namespace
