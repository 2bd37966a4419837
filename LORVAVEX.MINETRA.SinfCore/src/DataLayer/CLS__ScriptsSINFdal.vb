' Installs the database objects the program relies on, using SQL text taken from My.Resources or
' written inline and run against CONFIG.SystemConnectionString. The function and index methods
' first check whether the object exists and create it only when it is absent, so calling them
' again does nothing. The two stored-procedure methods instead drop any existing procedure and
' recreate it from the resource text each time. The first three methods log a failure and rethrow
' it with a prefix, while the stored-procedure methods let exceptions pass unchanged.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions
Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.Primitives
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects

Namespace DataLayer
Public Class CLS__ScriptsSINFdal

    Public Sub New()
    End Sub

    Public Sub ExecuteScript_fnt_SaldoInicial_CveCtaContable_ESALDO()
        Try
            Dim dt As DataTable = Nothing
            ' The sysobjects lookup matches the exact function name. The resource script runs only
            ' when the query returns a table with no rows, and a Nothing result runs nothing.
            dt = SqlHelper.ExecuteDatatable("Select name From sysobjects Where name = 'fnt_SaldoInicial_CveCtaContable_ESALDO'", CONFIG.SystemConnectionString)
            If dt IsNot Nothing AndAlso dt.Rows.Count = 0 Then
                SqlHelper.ExecuteNonQuery(My.Resources.fnt_SaldoInicial_CveCtaContable_ESALDO, CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("CLS__ScriptsSINFdal.ExecuteScript_fnt_SaldoInicial_CveCtaContable_ESALDO: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub

    Public Sub Execute_createIndex_Poliza_CveCtaContableNumReferencia()
        Try
            Dim dt As DataTable = Nothing
            dt = SqlHelper.ExecuteDatatable("EXECUTE sp_helpindex N'ePoliza'", CONFIG.SystemConnectionString)
            ' When sp_helpindex gives no rows, the table has no index yet and this one is created.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' The sp_helpindex rows are filtered by index name, and the index is created only
                ' when no row matches, so an existing index is left alone.
                Dim rows() As DataRow = dt.Select("index_Name = 'CveCtaContable_NumReferencia'")
                If rows IsNot Nothing AndAlso rows.Count = 0 Then
                    SqlHelper.ExecuteNonQuery("CREATE INDEX CveCtaContable_NumReferencia ON ePoliza (CveCtaContable,NumReferencia)", CONFIG.SystemConnectionString)
                End If
            Else
                SqlHelper.ExecuteNonQuery("CREATE INDEX CveCtaContable_NumReferencia ON ePoliza (CveCtaContable,NumReferencia)", CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("CLS__ScriptsSINFdal.Execute_createIndex_Poliza_CveCtaContableNumReferencia: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub

    Public Sub Execute_createIndex_Poliza_FolioPolizaINV_IdSupplier()
        Try
            Dim sql As New StringBuilder
            ' IndexProperty yields NULL when epoliza has no index of that name, so the check and
            ' the CREATE run together as one server-side batch.
            sql.AppendLine("If IndexProperty(Object_Id('epoliza'), 'FolioPoliza_INV_IdSupplier', 'IndexID') IS NULL")
            sql.AppendLine("  CREATE NONCLUSTERED INDEX FolioPoliza_INV_IdSupplier ON ePoliza ([CveCtaContable], [NumReferencia],[FolioPoliza],[INV_IdSupplier])")
            SqlHelper.ExecuteNonQuery(sql.ToString, CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim msg As String = String.Format("CLS__ScriptsSINFdal.Execute_createIndex_Poliza_FolioPolizaINV_IdSupplier: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub


    Public Sub CreateStoredProcedures()
        ' Each call replaces the procedure with the current resource text.
        If SqlHelper.StoreProcedureExists("usp_SINF_ActualizaNivelesCuenta") Then
            SqlHelper.DropProcedure("usp_SINF_ActualizaNivelesCuenta")
        End If
        SqlHelper.ExecuteNonQuery(My.Resources.usp_SINF_ActualizaNivelesCuenta, CONFIG.SystemConnectionString)
    End Sub

    Public Sub CreateStoredProcedureGeneraEdosCta()
        If SqlHelper.StoreProcedureExists("SP_CXC_GENERAEDOSCTA ") Then
            SqlHelper.DropProcedure("SP_CXC_GENERAEDOSCTA ")
        End If
        Dim spText As String = My.Resources.SP_CXC_GENERAEDOSCTA
        Dim clientTableName As String = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName("eClient", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
        Dim configTableName As String = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName("eConfigGral", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
        ' The resource text uses ECLIENT and ECONFIGGRAL as placeholders for the header table
        ' names resolved for eClient and eConfigGral. String.Replace is case-sensitive, so only
        ' the uppercase forms are substituted.
        spText = spText.Replace("ECLIENT", clientTableName).Replace("ECONFIGGRAL", configTableName)
        SqlHelper.ExecuteNonQuery(spText, CONFIG.SystemConnectionString)
    End Sub

End Class
End Namespace
