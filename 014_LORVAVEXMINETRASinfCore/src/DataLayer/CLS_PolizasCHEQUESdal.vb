' Lists payable invoices that still carry a balance, through two GetFacturasPorPagar overloads.
' Each one runs a query over ePoliza joined to the account catalog, and database functions compute
' each invoice's pending balance and VAT. Each then filters in memory, copying only rows whose
' SALDO_PENDIENTE lies outside -1..1 into an empty clone of the result table. The first overload
' covers a range of accounts and uses supplier credit days against a cutoff date; the second
' covers one account of category 'C'.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation
Namespace DataLayer
Public Class CLS_PolizasCHEQUESdal

#Region "FACTURAS/CUENTAS POR PAGAR"
    ''' <summary>
    ''' Sets the account range: an account with NivelSum 8 is used as both bounds, and any other
    ''' level gets its upper bound from obtieneSiguienteCtaDeMayor. These lookups run outside the
    ''' Try, so their exceptions reach the caller unwrapped.
    ''' </summary>
    Public Shared Function GetFacturasPorPagar(ByVal CveCtaContable As String, ByVal MesProceso As String, ByVal AnioProceso As String, ByVal FhaCorte As Date) As DataTable
        Dim objBal As New MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
        Dim CvectanivelSUm As New MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CuentaContableInfo
        CvectanivelSUm = objBal.GetCuentaInfo(CveCtaContable)
        Dim Nivelsum As Integer = 0
        Nivelsum = CvectanivelSUm.NivelSum
        Dim CtaHasta As String = ""
        If Nivelsum = 8 Then
            CtaHasta = CveCtaContable
        Else
            CtaHasta = objBal.obtieneSiguienteCtaDeMayor(CveCtaContable)
        End If


        Try
            Dim eSupplier_TableName As String = DataLayer.Functions.GetHeaderTableName("eSupplier")
            Dim sql As String = ""
            Dim lista As DataTable = Nothing

            ' FechaDocumentoDiasCredito is the due date: the document date plus DiasCredito, with
            ' a missing value counted as 0 days.
            sql = "SELECT DISTINCT ePoliza.*, eCuentaContable.descripcion, ePoliza.FechaDocumento + CAST(ISNULL(DiasCredito,0) AS int) as FechaDocumentoDiasCredito, "
            sql += " DBO.fnt_CXP_SaldoXFactura(ePoliza.CVECTACONTABLE, NumReferencia) AS SALDO_PENDIENTE,"
            sql += " DBO.fnt_CXP_Iva_DeFactura(INV_IdSupplier,NumReferencia) as IVA_Factura,"
            sql += " DBO.fnt_CXP_SaldoIva_DeFactura(INV_IdSupplier,NumReferencia) as SaldoIVA_Factura,"
            sql += " ISNULL(eSupplier.DiasCredito,0) AS DiasCredito,"
            ' DIASVENCIDOS is the days from the document date to the cutoff, minus the credit
            ' days. For example, 45 elapsed days with 30 credit days gives 15.
            sql += " ISNULL((DATEDIFF(DAY,ePoliza.FECHADOCUMENTO,'" & Format(FhaCorte, "MM/dd/yyyy") & "') - (ISNULL(eSupplier.DiasCredito,0))),0) AS DIASVENCIDOS"
            sql += " FROM ePoliza"
            sql += " LEFT OUTER JOIN eCuentaContable "
            sql += "    ON (ePoliza.CveCtaContable = eCuentaContable.CveCtaContable and eCuentaContable.num_doc > 0)"
            sql += " LEFT OUTER JOIN " & eSupplier_TableName & " eSupplier ON (ePoliza.CveCtaContable = eSupplier.CveCtaContable AND eSupplier.num_doc > 0)"
            ' The bounds are compared as text, so every account that sorts between CveCtaContable
            ' and CtaHasta, both included, is read.
            sql += " WHERE ePoliza.CveCtaContable >='" & Replace(CveCtaContable, "'", "''") & "' AND ePoliza.CveCtaContable<= '" & Replace(CtaHasta, "'", "''") & "'"
            ' Only invoices due on or before the cutoff are kept, so DIASVENCIDOS is not negative
            ' for returned rows.
            sql += " AND dateadd(dd, datediff(dd, 0, FechaDocumento + CAST(ISNULL(DiasCredito,0) AS int) ), 0) <=  '" & Format(FhaCorte, "MM/dd/yyyy") & "'"
            sql += " AND (CREDITO > 0)"
            sql += " And ePoliza.num_Doc > 0"
            lista = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)


            ' Clone copies only the columns, and ImportRow then copies each selected row's values
            ' into it.
            Dim AllTable As DataTable = lista.Clone()
            ' Balances from -1 to 1 count as settled: 0.75 is dropped, while 1.01 and -3 are kept.
            Dim FacturasRows As DataRow() = lista.Select("SALDO_PENDIENTE > 1 Or SALDO_PENDIENTE < -1")
            If Not FacturasRows Is Nothing Then
                If FacturasRows.Count > 0 Then
                    For Each row As DataRow In FacturasRows
                        AllTable.ImportRow(row)
                    Next
                End If
            End If

            Return AllTable
        Catch ex As Exception
            Dim msgErr As String = String.Format("CLS_GenDoctosPagoDAL.GetDoctosGenerar: {0}", ex.Message)
            Console.WriteLine(msgErr)
            Throw New Exception(msgErr)
        End Try
    End Function

    ''' <summary>
    ''' Takes one account with no date filter. Because the WHERE tests CATCUENTAS.CATEGORIACUENTA,
    ''' rows with no catalog match are excluded, as if the join were inner.
    ''' </summary>
    Public Shared Function GetFacturasPorPagar(ByVal CveCtaContable As String) As DataTable
        Try
            Dim FacturasDisponiblesDT As DataTable


            Dim SqlQuery As New Text.StringBuilder
            SqlQuery.AppendLine("SELECT ")
            SqlQuery.AppendLine("MOVTOS.numReferencia, ")
            SqlQuery.AppendLine("MOVTOS.Cargo, ")
            SqlQuery.AppendLine("MOVTOS.Credito, ")
            ' FechaDcto is text in style 106 (day, abbreviated month, year). Charge rows use the
            ' document date and all other rows use the poliza date.
            SqlQuery.AppendLine("CASE WHEN Cargo > 0 THEN convert(varchar,MOVTOS.FechaDocumento,106) ELSE convert(varchar,MOVTOS.FechaPoliza,106) END AS FechaDcto,")
            SqlQuery.AppendLine("MOVTOS.ReferenciaMovto, ")
            SqlQuery.AppendLine("MOVTOS.CveCtaContable, ")
            SqlQuery.AppendLine("MOVTOS.NumPoliza, ")
            SqlQuery.AppendLine("MOVTOS.FechaDocumento, ")
            SqlQuery.AppendLine("MOVTOS.INV_IdSupplier, ")
            SqlQuery.AppendLine("DBO.fnt_CXP_SaldoXFactura(MOVTOS.CVECTACONTABLE, MOVTOS.NumReferencia) AS SALDO_PENDIENTE, ")
            SqlQuery.AppendLine("DBO.fnt_CXP_Iva_DeFactura(MOVTOS.INV_IdSupplier,MOVTOS.NumReferencia) as IVA_Factura, ")
            SqlQuery.AppendLine("DBO.fnt_CXP_SaldoIva_DeFactura(MOVTOS.INV_IdSupplier,MOVTOS.NumReferencia) as SaldoIVA_Factura, ")
            SqlQuery.AppendLine("UUIDxml ")

            SqlQuery.AppendLine("FROM EPOLIZA MOVTOS")
            SqlQuery.AppendLine("LEFT OUTER JOIN ECUENTACONTABLE CATCUENTAS ON (MOVTOS.CVECTACONTABLE = CATCUENTAS.CVECTACONTABLE AND CATCUENTAS.NUM_DOC >0)")
            SqlQuery.AppendLine(String.Format("WHERE MOVTOS.CVECTACONTABLE = '{0}' AND CATCUENTAS.CATEGORIACUENTA = 'C' AND NUMREFERENCIA <> 0 AND MOVTOS.NUM_DOC >0", Replace(CveCtaContable, "'", "''")))
            SqlQuery.AppendLine("ORDER BY NUMREFERENCIA")

            FacturasDisponiblesDT = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(SqlQuery.ToString, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)


            '**OPCIONES PARA CONSULTAR SÓLO LAS FACTURAS SIN SALDAR
            Dim FacturasNoPagadas As DataTable = FacturasDisponiblesDT.Clone()
            ' Uses the same tolerance as the other overload, and the sort argument returns the
            ' rows in numReferencia order.
            Dim FacturasNoPagadasRows As DataRow() = FacturasDisponiblesDT.Select("SALDO_PENDIENTE > 1 OR SALDO_PENDIENTE < -1", "numReferencia")
            If Not FacturasNoPagadasRows Is Nothing Then
                If FacturasNoPagadasRows.Count > 0 Then
                    For Each row As DataRow In FacturasNoPagadasRows
                        FacturasNoPagadas.ImportRow(row)
                    Next
                End If
            End If

            Return FacturasNoPagadas


        Catch ex As Exception
            ' Rethrows the same exception, without the console log or message prefix used
            ' elsewhere in the data layer.
            Throw ex
        End Try
    End Function

#End Region

End Class
End Namespace
