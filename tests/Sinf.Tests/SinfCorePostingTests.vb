Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>Posting of Dalvatix invoices, credit notes and receipts into the journal (ePoliza), as Sinf calls it, on
''' the database the installers leave.</summary>
Public Class SinfCorePostingTests

    ''' <summary>Installers, the accounts of the general configuration, a client and a product with their accounts, and a
    ''' stamped invoice of series <paramref name="serie"/> (the Dalvatix operation book) for 100 + 16% VAT.</summary>
    Friend Shared Function Factura(serie As String, ByRef cliente As String, ByRef ingresos As String, ByRef iva As String) As (Folio As Integer, BookId As Integer, NumDoc As Integer)
        ' The shared stamping setup supplies the operation book for the series. The SINF installer
        ' must then return 0.
        Dim s = DalvatixStampingTests.Setup(serie)
        Assert.Equal(0, New CLS_ChkSINFbal().ExecuteAssemblyBookStructure())
        Call New CLS_ChkCxCBAL().ExecuteAssemblyBookStructure()
        ' Cuenta creates the three accounts with prefixes 105, 401 and 208, which serve as client,
        ' income and VAT.
        cliente = Cuenta("105") : ingresos = Cuenta("401") : iva = Cuenta("208")
        ' The general configuration's default row is ensured before row 0 is edited.
        Call New CLS_ConfigGralBAL().InsertaRegistrosDefault()
        Dim cfg As New CLS_BookDataset("eConfigGral", "num_doc > 0")
        ' Both VAT rates point at the same VAT account, and the adjustment account is the income
        ' account.
        cfg.HeaderTable.Rows(0)("CveCtaIva16") = iva : cfg.HeaderTable.Rows(0)("CveCtaIva11") = iva : cfg.HeaderTable.Rows(0)("CveCtaAjuste") = ingresos
        cfg.Update()
        ' The receiver RFC is "T" plus 11 uppercase hex characters, 12 characters in all, new on
        ' each run.
        Dim rfc = "T" & Guid.NewGuid().ToString("N").Substring(0, 11).ToUpper()
        Insert("eClient", "RFC", rfc, "RazonSocial", "CLIENTE " & rfc, "CveCtaContable", cliente)
        Dim prod = "P" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Insert("eProduct", "Code", prod, "Clave", prod, "Descripcion", "Servicio", "CveCtaContable", ingresos)

        Dim o = DalvatixStampingTests.NewOperacion(s)
        Dim book = New CLS_Book().GetBook(s.BookId)
        ' The next folio is the book's highest folio plus 1, or 1 when the table is empty.
        Dim folio = CInt(Scalar("SELECT COALESCE(MAX(FolioNumber), 0) + 1 FROM [" & book.HeaderTableName & "]"))
        ' What stamping leaves on the operation: generated, with its folio, the receiver and the line's product.
        SqlHelper.ExecuteNonQuery(String.Format("UPDATE [{0}] SET IsGenerated = 1, TotalAPagar = 116, FolioNumber = {1}, FolioSerie = '{2}', RFC = '{3}', InvoiceDate = '{4:yyyy-MM-dd}' WHERE NUM_DOC = {5}",
            book.HeaderTableName, folio, serie, rfc, Today, o.Id), Cs())
        ' The detail line's product is the one whose account is the income account.
        SqlHelper.ExecuteNonQuery(String.Format("UPDATE [{0}] SET ClaveProducto = '{1}' WHERE NUM_DOC = {2}", book.DetailTableName, prod, o.Id), Cs())
        Return (folio, s.BookId, o.Id)
    End Function

    <Fact>
    Public Sub Invoice_IsPostedAsABalancedEntry_AndItsCancellationReversesIt_EachOnce()
        Dim cliente = "", ingresos = "", iva = ""
        Dim f = Factura("PST", cliente, ingresos, iva)

        Dim msg = New CLS_ContabilizaDalvatixBAL().ContabilizaFactura(f.Folio.ToString(), f.BookId)

        Assert.StartsWith("<SI> Importada Folio: ", msg)
        ' "<SI> Importada Folio: " is 22 characters long, so the rest of the message is the
        ' journal folio.
        Dim folio = CInt(msg.Substring(22))
        Assert.True(folio > 0)
        Dim header = New CLS_Book().GetBook(f.BookId).HeaderTableName
        ' Posting writes the journal folio back to the invoice header's cxcFolioPoliza.
        Assert.Equal(msg.Substring(22), Scalar("SELECT cxcFolioPoliza FROM [" & header & "] WHERE NUM_DOC = " & f.NumDoc).ToString())
        ' Lines are matched by NumPoliza = invoice folio and FolioPoliza = journal folio. Both
        ' sides are sorted, so line order does not matter.
        Dim t = SqlHelper.ExecuteDatatable(String.Format("SELECT CveCtaContable, Cargo, Credito FROM ePoliza WHERE NumPoliza = {0} AND FolioPoliza = {1} AND num_doc > 0", f.Folio, folio), Cs())
        Assert.Equal({cliente & ":116:0", ingresos & ":0:100", iva & ":0:16"}.OrderBy(Function(x) x).ToArray(),
            t.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(":", r(0), CDbl(r(1)), CDbl(r(2)))).OrderBy(Function(x) x).ToArray())
        ' Posting the same invoice again is refused with "Factura ya existe".
        Assert.Contains("Factura ya existe", New CLS_ContabilizaDalvatixBAL().ContabilizaFactura(f.Folio.ToString(), f.BookId))

        ' Cancelled on SAT: the cancellation reverses every line under the CAN keys, once.
        SqlHelper.ExecuteNonQuery(String.Format("UPDATE [{0}] SET IsCancelled = 1, CancelledOn = '{1:yyyy-MM-dd}' WHERE NUM_DOC = {2}", header, Today, f.NumDoc), Cs())
        Dim can = New CLS_ContabilizaDalvatixBAL().ContabilizaFacturaCancelacion(f.Folio, f.BookId)
        Assert.StartsWith("<SI> Importada Folio: ", can)
        ' Only the CAN lines are read. They must be the exact mirror of the invoice lines.
        t = SqlHelper.ExecuteDatatable(String.Format("SELECT CveCtaContable, Cargo, Credito FROM ePoliza WHERE NumPoliza = {0} AND FolioPoliza = {1} AND CveBusqueda1 = 'CAN' AND num_doc > 0", f.Folio, can.Substring(22)), Cs())
        Assert.Equal({cliente & ":0:116", ingresos & ":100:0", iva & ":16:0"}.OrderBy(Function(x) x).ToArray(),
            t.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(":", r(0), CDbl(r(1)), CDbl(r(2)))).OrderBy(Function(x) x).ToArray())
        ' A second cancellation run is refused with "Cancelación ya existe".
        Assert.StartsWith("Cancelación ya existe", New CLS_ContabilizaDalvatixBAL().ContabilizaFacturaCancelacion(f.Folio, f.BookId))
    End Sub

    <Fact>
    Public Sub Cancellation_OfAnInvoiceNeverPosted_IsPostedOnce()
        Dim cliente = "", ingresos = "", iva = ""
        Dim f = Factura("PSU", cliente, ingresos, iva)
        Dim header = New CLS_Book().GetBook(f.BookId).HeaderTableName

        ' Cancelled on SAT before its invoice was posted: the cancellation is posted, and a second run finds it.
        SqlHelper.ExecuteNonQuery(String.Format("UPDATE [{0}] SET IsCancelled = 1, CancelledOn = '{1:yyyy-MM-dd}' WHERE NUM_DOC = {2}", header, Today, f.NumDoc), Cs())
        ' With no invoice entry to reverse, the cancellation is still posted the first time and
        ' refused the second.
        Assert.StartsWith("<SI> Importada Folio: ", New CLS_ContabilizaDalvatixBAL().ContabilizaFacturaCancelacion(f.Folio, f.BookId))
        Assert.StartsWith("Cancelación ya existe", New CLS_ContabilizaDalvatixBAL().ContabilizaFacturaCancelacion(f.Folio, f.BookId))
    End Sub

    <Fact>
    Public Sub CreditNote_ReversesTheInvoiceLines()
        Dim cliente = "", ingresos = "", iva = ""
        Dim f = Factura("PSN", cliente, ingresos, iva)

        ' SEMANOTAFACTURA: the note of series PSN by its folio.
        Dim msg = New CLS_ContabilizaDalvatixBAL().ContabilizaNotaDeCredito(f.Folio, f.BookId)

        Assert.StartsWith("<SI> Importada Folio: ", msg)
        Dim t = SqlHelper.ExecuteDatatable(String.Format("SELECT CveCtaContable, Cargo, Credito FROM ePoliza WHERE NumPoliza = {0} AND FolioPoliza = {1} AND num_doc > 0", f.Folio, msg.Substring(22)), Cs())
        Assert.Equal({cliente & ":0:116", ingresos & ":100:0", iva & ":16:0"}.OrderBy(Function(x) x).ToArray(),
            t.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(":", r(0), CDbl(r(1)), CDbl(r(2)))).OrderBy(Function(x) x).ToArray())
        ' Only the first posting may start with "<SI>". The repeat call returns some other
        ' message.
        Assert.NotEqual("<SI>", New CLS_ContabilizaDalvatixBAL().ContabilizaNotaDeCredito(f.Folio, f.BookId).Substring(0, 4))
    End Sub

    <Fact>
    Public Sub Receipt_OfAPostedInvoice_ChargesTheBankAndSettlesTheClient()
        Dim cliente = "", ingresos = "", iva = ""
        Dim f = Factura("PSP", cliente, ingresos, iva)
        Assert.StartsWith("<SI>", New CLS_ContabilizaDalvatixBAL().ContabilizaFactura(f.Folio.ToString(), f.BookId))
        Dim banco = Cuenta("102")

        ' frmPagosPolizasCxC (PAGOS_CXC_SEMAFORO): the invoice picked from the client's open invoices, paid in full today.
        Dim abierta = New CLS_ContabilizaPagoCxCbal().GetFacturasPorCobrar_NoSaldadas(cliente).Rows.Cast(Of DataRow)().First()
        ' Pays the client's invoice into the bank for 116, of which 16 is VAT, dated today. A
        ' positive result is the journal folio.
        Dim folio = New CLS_ContabilizaPagoCxCbal().ContabilizaPagoCxC("", cliente, CInt(abierta("numReferencia")), banco, 116, 16, Today)

        Assert.True(folio > 0)
        ' Only PAGO lines are read. Lines on the VAT account are dropped, so the comparison covers
        ' just the bank charge and the client credit.
        Dim t = SqlHelper.ExecuteDatatable(String.Format("SELECT CveCtaContable, Cargo, Credito FROM ePoliza WHERE FolioPoliza = {0} AND CveBusqueda1 = 'PAGO' AND num_doc > 0", folio), Cs())
        Assert.Equal({banco & ":116:0", cliente & ":0:116"}.OrderBy(Function(x) x).ToArray(),
            t.Rows.Cast(Of DataRow)().Where(Function(r) CStr(r(0)) <> iva).Select(Function(r) String.Join(":", r(0), CDbl(r(1)), CDbl(r(2)))).OrderBy(Function(x) x).ToArray())
        ' Paid in full, the invoice no longer appears among the client's open invoices.
        Assert.Equal(0, New CLS_ContabilizaPagoCxCbal().GetFacturasPorCobrar_NoSaldadas(cliente).Rows.Count)
    End Sub

    <Fact>
    Public Sub JournalImport_FromTheExcelLayout_PostsOneBalancedEntry_AndRefusesAnUnbalancedOne()
        Database.SignIn()
        Assert.Equal(0, New CLS_ChkSINFbal().ExecuteAssemblyBookStructure())
        ' This test installs SINF and CxP, not CxC.
        Call New CLS_ChkCxP_BAL().ExecuteAssemblyBookStructure()
        Dim caja = Cuenta("101"), proveedor = Cuenta("201")
        ' Department 50 is created only when it is missing, so repeated runs do not duplicate it.
        If CInt(Scalar("SELECT COUNT(*) FROM eDepartamentoContable WHERE CveCtaContable = '50' AND num_doc > 0")) = 0 Then
            Insert("eDepartamentoContable", "CveCtaContable", "50", "Descripcion", "GENERAL", "NivelSum", 8)
        End If
        ' SINF#3: the import process, on the journal capture of ePoliza.
        Dim captura = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza").GetOrCreateCapturaPoliza("PolizaCxC")
        ' A random process number keeps this run's import configuration apart from others.
        Dim proceso = New Random().Next(1000, 9999)
        Call New LORVAVEX.MINETRA.SinfCore.DataLayer.CLS_ConfigImportaPolizaDAL With {.ConnectionString = Cs()}.Insert(New LORVAVEX.MINETRA.SinfCore.EntityObjects.CLS_ConfigImportaPolizaInfo With {
            .NumProceso = proceso, .NombreProceso = "Layout", .BookTemporal = "ePoliza", .IdCapturaPoliza = captura.Id, .ImportaLayoutXLS = True})
        Dim xlsx = IO.Path.Combine(IO.Path.GetTempPath(), "poliza_" & Guid.NewGuid().ToString("N") & ".xlsx")
        Using wb As New ClosedXML.Excel.XLWorkbook()
            Dim ws = wb.AddWorksheet("Poliza")
            ' The first row names the columns the importer reads. The two data rows balance at
            ' 250.50 each way under department 50 and reference 77.
            Dim rows = {New Object() {"Fecha", "Cuenta", "Depto", "Cargos", "Creditos", "ReferC", "ReferN", "SerieReferencia", "UUID", "TipoDoc", "NoDoc", "IdSupplier", "Idgrupo"},
                        New Object() {Today, caja, "50", 250.5, 0, "COMPRA", 77, "A", "", "", "", "", ""},
                        New Object() {Today, proveedor, "50", 0, 250.5, "COMPRA", 77, "A", "", "", "", "", ""}}
            ' Worksheet cells are 1-based, hence the + 1 on row and column.
            For r = 0 To rows.Length - 1
                For c = 0 To rows(r).Length - 1
                    ws.Cell(r + 1, c + 1).Value = rows(r)(c)
                Next
            Next
            wb.SaveAs(xlsx)
        End Using
        Try
            ' SINF#4V2 (frmImportaPolizas from a file): the sheet as the program reads it, accounts mapped, then posted.
            Dim cfg = LORVAVEX.MINETRA.SinfCore.DataLayer.CLS_ConfigImportaPolizaDAL.GetEntityObject(proceso)
            Assert.NotNull(cfg)
            Dim tabla = LORVAVEX.PROCNASA.BusinessLayer.CLS_Excel.GetExcelData(xlsx).Tables(0)
            Dim bal As New CLS_ImportaPolizaBAL()
            ' When the general configuration is Nothing, the condition is Nothing and the account
            ' mapping is skipped.
            If New CLS_ConfigGralBAL().GetEntityObject()?.IsCuentaEquivalencia Then bal.SetCuentaEquivalenciaToPoliza(tabla)
            Dim folio = bal.ContabilizaPoliza(cfg, tabla)

            Assert.True(folio > 0)
            ' The lines are tied to this import by IdProcesoImportacion and numbered in sheet
            ' order, 1 and 2.
            Dim t = SqlHelper.ExecuteDatatable(String.Format("SELECT CveCtaContable, Cargo, Credito, NumMovimiento FROM ePoliza WHERE FolioPoliza = {0} AND IdProcesoImportacion = {1} AND num_doc > 0 ORDER BY NumMovimiento", folio, cfg.Id), Cs())
            Assert.Equal({caja & ":250.5:0:1", proveedor & ":0:250.5:2"}, t.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(":", r(0), CDbl(r(1)), CDbl(r(2)), CInt(r(3)))).ToArray())

            ' Credits now total 250 against 250.50 of charges, and an unbalanced entry is refused
            ' with −1.
            tabla.Rows(1)("Creditos") = 250
            Assert.Equal(-1, bal.ContabilizaPoliza(cfg, tabla))
        Finally
            ' The temporary workbook is deleted even when an assertion fails.
            IO.File.Delete(xlsx)
        End Try
    End Sub

End Class
