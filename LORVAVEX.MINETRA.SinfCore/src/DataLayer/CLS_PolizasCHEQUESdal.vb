' Reads accounts-payable movements from the ePoliza journal table and returns them as DataTables.
' Both GetFacturasPorPagar overloads call the database functions fnt_CXP_SaldoXFactura and
' fnt_CXP_SaldoIva_DeFactura. The first also calls fnt_CXP_Iva_DeFactura and the second
' fnt_CXP_TOTAL_DEFACTURA, so these must exist before the queries run; the script methods in
' CLS__ScriptsCxPDAL create them. Each overload drops rows whose pending balance lies within one
' unit of zero and copies the rest into a new table with the same columns. All methods are Shared
' and keep no state between calls.
Imports LORVAVEX.PROCNASA.DataAccess

Imports LORVAVEX.PROCNASA.GLOBAL
Imports System.Text

Namespace DataLayer
Public Class CLS_PolizasCHEQUESdal

    ''' <summary>
    ''' Returns credit movements for the accounts from CveCtaContable up to an upper bound, keeping
    ''' only those whose due date falls on or before FhaCorte. The due date is the document date
    ''' plus the supplier's credit days.
    ''' </summary>
    Public Shared Function GetFacturasPorPagar(ByVal CveCtaContable As String, ByVal MesProceso As String, ByVal AnioProceso As String, ByVal FhaCorte As Date) As DataTable
        Dim DT As DataTable

        Dim objCuentasBAL As New Global.LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
        Dim ctaCon As New Global.LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CuentaContableInfo
        ' The account's NivelSum sets the range. At level 8 the range is just the account itself;
        ' otherwise its upper end is whatever obtieneSiguienteCtaDeMayor returns.
        Dim lvl As Short = objCuentasBAL.GetCuentaInfo(CveCtaContable).NivelSum
        Dim CtaMayor As String = ""

        If lvl = 8 Then
            CtaMayor = CveCtaContable
        Else
            CtaMayor = objCuentasBAL.obtieneSiguienteCtaDeMayor(CveCtaContable)
        End If

        Try
            ' The supplier table's physical name is resolved at run time and aliased as eSupplier
            ' in the join below, so the column references work whatever the table is called.
            Dim cat_pres As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName("eSupplier")
            Dim sql As String = ""

            sql = "SELECT DISTINCT ePoliza.*, eCuentaContable.descripcion, ePoliza.FechaDocumento + CAST(ISNULL(DiasCredito,0) AS int) as FechaDocumentoDiasCredito, "
            sql += " DBO.fnt_CXP_SaldoXFactura(ePoliza.CVECTACONTABLE, NumReferencia) AS SALDO_PENDIENTE,"
            sql += " DBO.fnt_CXP_Iva_DeFactura(INV_IdSupplier,NumReferencia) as IVA_Factura,"
            sql += " DBO.fnt_CXP_SaldoIva_DeFactura(INV_IdSupplier,NumReferencia) as SaldoIVA_Factura,"

            sql += " ISNULL(eSupplier.DiasCredito,0) AS DiasCredito, eSupplier.RFC AS RFCSupplier,"
            ' DIASVENCIDOS is the number of days from the document date to the cut-off, minus the
            ' credit days. A document 40 days before FhaCorte with 30 credit days gives 10; with
            ' 60 credit days it gives -20, meaning not yet due.
            sql &= " ISNULL((DATEDIFF(DAY,ePoliza.FECHADOCUMENTO,'" & Format(FhaCorte, "MM/dd/yyyy") & "') - (ISNULL(eSupplier.DiasCredito,0))),0) AS DIASVENCIDOS"

            sql += " FROM ePoliza"
            sql += " LEFT OUTER JOIN eCuentaContable "
            sql += "    ON (ePoliza.CveCtaContable = eCuentaContable.CveCtaContable and eCuentaContable.num_doc > 0)"
            sql &= " LEFT OUTER JOIN " & cat_pres & " eSupplier ON (ePoliza.CveCtaContable = eSupplier.CveCtaContable AND eSupplier.num_doc > 0)"
            ' Account keys are compared as strings, so the range is lexical. Single quotes are
            ' doubled so a key containing one stays inside the SQL literal.
            sql &= " WHERE ePoliza.CveCtaContable >='" & Replace(CveCtaContable, "'", "''") & "' AND ePoliza.CveCtaContable<= '" & Replace(CtaMayor, "'", "''") & "'"
            ' The dateadd/datediff pair strips the time from the due date, so an invoice due at
            ' any hour of the cut-off day is still included. A missing DiasCredito counts as zero.
            sql &= " AND dateadd(dd, datediff(dd, 0, FechaDocumento + CAST(ISNULL(DiasCredito,0) AS int) ), 0) <=  '" & Format(FhaCorte, "MM/dd/yyyy") & "'"
            sql += " AND (CREDITO > 0)"
            sql += " And ePoliza.num_Doc > 0"

            Dim dtList As DataTable = SqlHelper.ExecuteDatatable(sql, SystemConnectionString)

            ' Clone copies only the schema. If nothing passes the filter, the caller gets this
            ' empty table rather than Nothing.
            Dim ndt As DataTable = dtList.Clone()
            ' Balances within one unit of zero count as settled: 0.75 and -1 are dropped, while
            ' 1.01 and -3 are kept.
            Dim rows() As DataRow = dtList.Select("SALDO_PENDIENTE > 1 Or SALDO_PENDIENTE < -1")

            If rows IsNot Nothing AndAlso rows.Count > 0 Then
                For Each row As DataRow In rows
                    ndt.ImportRow(row)
                Next
            End If
            DT = ndt
        Catch ex As Exception
            ' The exception is rethrown as a plain Exception carrying only the message, so callers
            ' lose the original type.
            Dim msg As String = String.Format("CLS_GenDoctosPagoDAL.GetDoctosGenerar: {0}", ex.Message)

            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
        Return DT
    End Function
    ''' <summary>
    ''' Returns movements with a nonzero reference for one account of category C, with balance, VAT
    ''' and invoice total. Only rows whose pending balance is outside -1..1 are kept.
    ''' </summary>
    Public Shared Function GetFacturasPorPagar(ByVal CveCtaContable As String) As DataTable
        Dim DT As DataTable
        Dim sql As String = ""
        Try

            Dim SQL_PROV As New StringBuilder
            ' The VAT-creditable account key is read into a variable used by the IVA_Factura
            ' subquery. With no configuration row the variable stays NULL, the subquery matches
            ' nothing, and IVA_Factura becomes 0.
            SQL_PROV.AppendLine("DECLARE @CveCtaIvaXacreeditar nvarchar(10) ")
            SQL_PROV.AppendLine("SELECT @CveCtaIvaXacreeditar = CveCtaIvaXacreeditar ")
            SQL_PROV.AppendLine("FROM eConfigGral ")
            SQL_PROV.AppendLine("WHERE num_doc > 0 ")

            SQL_PROV.AppendLine("SELECT ")
            SQL_PROV.AppendLine("MOVTOS.numReferencia, ")
            SQL_PROV.AppendLine("MOVTOS.Cargo, ")
            SQL_PROV.AppendLine("MOVTOS.Credito, ")
            ' Charges show their document date and other movements their policy date, as text in
            ' style 106.
            SQL_PROV.AppendLine("CASE WHEN Cargo > 0 THEN convert(varchar,MOVTOS.FechaDocumento,106) ELSE convert(varchar,MOVTOS.FechaPoliza,106) END AS FechaDcto,")
            SQL_PROV.AppendLine("MOVTOS.ReferenciaMovto, ")
            SQL_PROV.AppendLine("MOVTOS.CveCtaContable, ")
            SQL_PROV.AppendLine("MOVTOS.NumPoliza, ")
            SQL_PROV.AppendLine("MOVTOS.FechaDocumento, ")
            SQL_PROV.AppendLine("MOVTOS.INV_IdSupplier, ")
            SQL_PROV.AppendLine("DBO.fnt_CXP_SaldoXFactura(MOVTOS.CVECTACONTABLE, MOVTOS.NumReferencia) AS SALDO_PENDIENTE, ")
            ' IVA_Factura takes the charge posted to the VAT account for the same supplier and
            ' reference, in the lowest FolioPoliza carrying that reference.
            SQL_PROV.AppendLine("ISNULL((Select Cargo ")
            SQL_PROV.AppendLine("        From epoliza ")
            SQL_PROV.AppendLine("        Where CveCtaContable =@CveCtaIvaXacreeditar And INV_IdSupplier=MOVTOS.INV_IdSupplier ")
            SQL_PROV.AppendLine("        And FolioPoliza=(select top 1 FolioPoliza from epoliza where NumReferencia = MOVTOS.NumReferencia order by FolioPoliza) ")
            SQL_PROV.AppendLine("        And NumReferencia = MOVTOS.NumReferencia ")
            SQL_PROV.AppendLine("        And CARGO >0 ")
            SQL_PROV.AppendLine("        And num_doc > 0 ")
            SQL_PROV.AppendLine("),0) as IVA_Factura, ")
            SQL_PROV.AppendLine("DBO.fnt_CXP_SaldoIva_DeFactura(MOVTOS.INV_IdSupplier,MOVTOS.NumReferencia) as SaldoIVA_Factura, ")
            SQL_PROV.AppendLine("DBO.fnt_CXP_TOTAL_DEFACTURA(MOVTOS.CVECTACONTABLE,MOVTOS.NumReferencia) as Total_Factura,  ")
            SQL_PROV.AppendLine("UUIDxml ")
            SQL_PROV.AppendLine("FROM EPOLIZA MOVTOS")
            SQL_PROV.AppendLine("LEFT OUTER JOIN ECUENTACONTABLE CATCUENTAS ON (MOVTOS.CVECTACONTABLE = CATCUENTAS.CVECTACONTABLE And CATCUENTAS.NUM_DOC > 0)")
            ' Although the join is outer, testing CATCUENTAS.CATEGORIACUENTA here drops movements
            ' whose account has no active catalogue row.
            SQL_PROV.AppendLine(String.Format("WHERE MOVTOS.CVECTACONTABLE = '{0}' AND CATCUENTAS.CATEGORIACUENTA = 'C' AND NUMREFERENCIA <> 0 AND MOVTOS.NUM_DOC >0", Replace(CveCtaContable, "'", "''")))
            SQL_PROV.AppendLine("ORDER BY NUMREFERENCIA ")

            'Los saldos pueden estar al centavo pero para fines de calculos o cruce pueden salir desviaciones, para limpiar el resultado se filtra saldo_factura > 1 Or saldo_factura < -1, si esta antes del rango se considera saldo listo
            Dim dtList As DataTable = SqlHelper.ExecuteDatatable(SQL_PROV.ToString, SystemConnectionString)

            Dim ndt As DataTable = dtList.Clone()
            ' The second argument sorts the kept rows by numReferencia before they are imported.
            Dim rows() As DataRow = dtList.Select("SALDO_PENDIENTE > 1 OR SALDO_PENDIENTE < -1", "numReferencia")

            If rows IsNot Nothing AndAlso rows.Count > 0 Then
                For Each row As DataRow In rows
                    ndt.ImportRow(row)
                Next
            End If
            DT = ndt

        Catch ex As Exception
            Throw ex
        End Try
        Return DT
    End Function
    ''' <summary>
    ''' Obtiene la lista de cuentas de flujo de nivel 8 para clasificar compensaciones en el auxiliar de cxp
    ''' </summary>
    Public Shared Function GetCvesFlujo() As DataTable
        Dim DT As DataTable
        Try
            Dim sql As String

            sql = "SELECT CveCtaContable, Descripcion, TipoCuenta, NivelSum FROM eCuentaFlujo WHERE TipoCuenta = 1 AND NivelSum = 8 AND NUM_DOC > 0;"
            Dim dt1 As DataTable = SqlHelper.ExecuteDatatable(sql, SystemConnectionString)
            ' An empty result becomes Nothing rather than an empty table, so callers must test for
            ' Nothing before reading rows.
            If dt1 IsNot Nothing AndAlso dt1.Rows.Count > 0 Then
                DT = dt1
            Else
                DT = Nothing
            End If
        Catch ex As Exception
            ' A failed query is passed on to the caller, so it is not mistaken for having no
            ' level 8 flow accounts.
            Throw
        End Try
        Return DT
    End Function

End Class
End Namespace
