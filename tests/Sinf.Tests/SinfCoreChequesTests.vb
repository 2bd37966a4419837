Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>The cheque jobs of SinfCore as Sinf calls them, on the database the installers (CHK_SINF, CHK_CXC, CHK_CXP) leave.</summary>
Public Class SinfCoreChequesTests

    ''' <summary>
    ''' Runs a query and returns its rows as a DataTable. The tests read the state that the business
    ''' calls leave through this method, not through the business layer.
    ''' </summary>
    Private Shared Function Table(sql As String) As DataTable
        Return SqlHelper.ExecuteDatatable(sql, Cs())
    End Function

    ''' <summary>
    ''' Resolves a book's header table name through the eBOOK data layer. Queries on cxpDB00PT18,
    ''' cxpDB00PO14, cxpTab20 and eSupplier go through it. ePoliza and dbProjectVariable are queried
    ''' by name directly.
    ''' </summary>
    Private Shared Function Header(book As String) As String
        Return LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(book)
    End Function

    ''' <summary>
    ''' Signs in first, then runs the installers in the order SINF, CxC, CxP. Every test in this
    ''' class calls it first, so the installers run once per test.
    ''' </summary>
    Private Shared Sub Install()
        Database.SignIn()
        Call New CLS_ChkSINFbal().ExecuteAssemblyBookStructure()
        Call New CLS_ChkCxCBAL().ExecuteAssemblyBookStructure()
        Call New CLS_ChkCxP_BAL().ExecuteAssemblyBookStructure()
    End Sub

    ''' <summary>A supplier paid from a new checkbook (last cheque 100) with one unpaid invoice of 1,160: {supplier account, bank account}.</summary>
    Private Shared Function Proveedor(factura As Integer) As String()
        ' The random six-digit suffix keeps each call's accounts, checkbook and supplier apart
        ' from those of other calls. For example, n = 345678 gives supplier account 201345678 and
        ' bank account 102345678.
        Dim n = New Random().Next(100000, 999999)
        Dim cuenta = "201" & n, banco = "102" & n
        ' The supplier account (TipoCuenta 2, category C) and the bank account (TipoCuenta 1,
        ' category B) go into the chart first. The checkbook and supplier rows that follow refer
        ' to them by key.
        Insert("eCuentaContable", "CveCtaContable", cuenta, "Descripcion", "PROVEEDOR " & n, "NivelSum", 8, "TipoCuenta", "2", "CategoriaCuenta", "C")
        Insert("eCuentaContable", "CveCtaContable", banco, "Descripcion", "BANCO " & n, "NivelSum", 8, "TipoCuenta", "1", "CategoriaCuenta", "B")
        ' The checkbook is keyed by the bank account and records 100 as its last cheque folio,
        ' which is why the tests expect cheque number 101. Its default search key is CHE, and it
        ' is not a transfer account.
        Insert("cxpTab20", "CveCon20", banco, "NomBan20", "BANCO " & n, "NumCta20", "0001" & n, "FolChe20", 100, "CveBusqDefault", "CHE", "esTransferencia", "0")
        ' The supplier's payment method is the bank account key. Documents to pay take their bank
        ' and search key through this link.
        Insert("eSupplier", "CveCtaContable", cuenta, "RazonSocial", "PROVEEDOR " & n, "cxpFormaPago", banco)
        ' One unpaid invoice: a credit of 1,160 on the supplier account, referenced by the invoice
        ' number. It is dated inside March 2024, so a cut date of 31/3/2024 picks it up.
        Insert("ePoliza", "CveCtaContable", cuenta, "NumReferencia", factura, "Cargo", 0, "Credito", 1160, "FechaPoliza", #3/10/2024#,
               "FechaDocumento", #3/1/2024#, "NumPoliza", 1, "FolioPoliza", 9001, "ReferenciaMovto", "FACTURA " & factura)
        ' The caller relies on the order: index 0 is the supplier account and index 1 is the bank
        ' account.
        Return {cuenta, banco}
    End Function

    <Fact>
    Public Sub ChequeGeneration_1254_WithNothingSelected_SaysSo_AndTheProgramGoesOn()
        Install()
        ' Emptying the documents-to-pay table makes the "nothing to generate" path certain,
        ' whatever earlier tests left there.
        Call New CLS_GenDoctosPagoBAL().BorraDocumentosTab17()
        ' Runs option 1254 through the dialog runner with no argument and collects the messages it
        ' would show. Exactly one message must come back, and the job must return rather than
        ' throw.
        Dim mensajes = Dialogos.Ejecuta("1254", Nothing)
        Assert.StartsWith("Execute_GeneracCheques: No existen movimientos a Generar.", mensajes.Single())
    End Sub

    <Fact>
    Public Sub DocumentsToPay_SelectedOnes_BecomeACheque_ThatIsPosted()
        Install()
        Dim p = Proveedor(77)
        Dim cuenta = p(0), banco = p(1)
        Dim bal As New CLS_GenDoctosPagoBAL()
        ' Clearing the table first lets Assert.Single see only the document of this supplier.
        Call bal.BorraDocumentosTab17()
        ' 1251: the unpaid invoices up to the cut date become documents to pay.
        Dim facturas = New CLS_PolizasCHEQUESbal().GetFacturasPorPagar(cuenta, "3", "2024", #3/31/2024#)
        ' One document is expected for invoice 77. Its document type is the bank from the
        ' supplier's payment method, its search key is CHE from the checkbook default, and
        ' SelPag17 is N (not yet selected).
        Assert.True(bal.GrabaDoctosGenerar(facturas, #3/31/2024#))
        Dim doc = Assert.Single(bal.GetDocumentosTab17().Rows.Cast(Of DataRow)())
        Assert.Equal({banco, "CHE", "N"}, {doc("CveTipoDocto").ToString, doc("CveBus17").ToString, doc("SelPag17").ToString})
        ' 1252: selected for payment; 1254: the cheque is generated.
        bal.CambiaStatusDoctosPago(CInt(doc("num_doc")), "S")
        Assert.True(New CLS_GeneracChequesBAL().GeneracionCheques())
        Assert.Equal(0, bal.GetDocumentosTab17().Rows.Count)
        ' The cheque header is found by beneficiary, which is the supplier account. Every query
        ' here keeps only rows with num_doc > 0.
        Dim cheque = Assert.Single(Table("SELECT * FROM " & Header("cxpDB00PT18") & " WHERE CveBen18 = '" & cuenta & "' AND num_doc > 0").Rows.Cast(Of DataRow)())
        Assert.Equal({1160.0, 77.0}, {CDbl(cheque("Import18")), CDbl(cheque("NumFactura"))})
        Dim folio = CInt(cheque("num_doc"))
        ' Ordering by SalCar14 puts the bank line (charge 0) before the supplier line (charge
        ' 1,160). This fixes the expected order: bank credited 1,160, supplier charged 1,160, both
        ' with reference 77.
        Dim lineas = Table("SELECT CveCon14, SalCar14, SalCre14, NumRes14 FROM " & Header("cxpDB00PO14") & " WHERE Folio14 = " & folio & " AND num_doc > 0 ORDER BY SalCar14").Rows.Cast(Of DataRow)()
        Assert.Equal({banco & ":0:1160:77", cuenta & ":1160:0:77"}, lineas.Select(Function(r) String.Join(":", r(0), CDbl(r(1)), CDbl(r(2)), CDbl(r(3)))).ToArray())

        ' CXP#5: the cheque is posted as a journal entry in the process period.
        Dim mes = CInt(Table("SELECT NumeroValue FROM dbProjectVariable WHERE Name = 'MesProceso'").Rows(0)(0))
        Dim anio = CInt(Table("SELECT NumeroValue FROM dbProjectVariable WHERE Name = 'AnioProceso'").Rows(0)(0))
        ' Posts cheque folio with cheque number 101, one above the checkbook's last number of 100,
        ' dated the 5th. A positive result is the folio of the journal entry.
        Dim poliza = New CLS_ImprimeContabilizChequeBAL().ContabilizaCheque(folio, 101, New Date(anio, mes, 5), False)
        Assert.True(poliza > 0)
        Dim asiento = Table("SELECT CveCtaContable, Cargo, Credito FROM ePoliza WHERE FolioPoliza = " & poliza & " AND num_doc > 0 ORDER BY Cargo").Rows.Cast(Of DataRow)()
        Assert.Equal({banco & ":0:1160", cuenta & ":1160:0"}, asiento.Select(Function(r) String.Join(":", r(0), CDbl(r(1)), CDbl(r(2)))).ToArray())
        ' After posting, the cheque header carries the cheque number and the entry's folio. Its
        ' checkbook id feeds the report parameter below.
        Dim posted = Table("SELECT NumCheque, FolioPoliza, IdChequera18 FROM " & Header("cxpDB00PT18") & " WHERE num_doc = " & folio).Rows(0)
        Assert.Equal({101.0, CDbl(poliza)}, {CDbl(posted(0)), CDbl(posted(1))})

        ' CXP#5's print: the cheque report (cxpCheque1, as CHK_CXP installs it) finds the posted cheque by its number and checkbook.
        Dim reporte = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL().GetReport("cxpCheque1")
        Using cn As New System.Data.SqlClient.SqlConnection(Cs())
            Dim cmd As New System.Data.SqlClient.SqlCommand(reporte.SQLStatement, cn)
            cmd.Parameters.AddWithValue("@CHEQUEINICIAL", 101) : cmd.Parameters.AddWithValue("@CHEQUEFINAL", 101) : cmd.Parameters.AddWithValue("@CVECHEQUERA", CInt(posted(2)))
            Dim impreso As New DataTable()
            Call New System.Data.SqlClient.SqlDataAdapter(cmd).Fill(impreso)
            Assert.Equal(folio, CInt(Assert.Single(impreso.Rows.Cast(Of DataRow)())("num_doc")))
        End Using
    End Sub

    <Fact>
    Public Sub ChequeForm_IssuesAChequeForTheGridLines_RewritesIt_ThenPostsItAndAdvancesTheCheckbook()
        Install()
        Dim p = Proveedor(88)
        Dim cuenta = p(0), banco = p(1)
        Dim chequeras As New CLS_ChequerasBAL()
        ' The checkbook info supplies the Id, FolChe20 (the last cheque number, 100 here) and
        ' esTransferencia, all used later.
        Dim info = chequeras.GetChequeraInfo(banco)
        ' As frmChequesEmision03 does: the grid holds the cheque's detail lines (book cxpDB00pt18_det) of folio 0, plus its own column CveFlujo.
        Dim detalle As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset("cxpDB00pt18_det", "Folio18=0 AND num_doc > 0")
        detalle.HeaderTable.Columns.Add("CveFlujo")
        Dim r = detalle.HeaderTable.NewRow()
        ' One detail line of 1,000 for invoice 88, with no creditable VAT and every withholding at
        ' zero. The expected lines are therefore just 1,000 each way.
        r("CveBen18") = cuenta : r("DesBen18") = "PROVEEDOR" : r("IdSupplier") = 0 : r("RFCSupplier") = "" : r("NumFactura") = 88
        r("CantPagarProv") = 1000 : r("IVAacreditable") = 0 : r("ConceptoDet") = "PAGO FACTURA 88"
        r("RetIVA") = 0 : r("RetISR") = 0 : r("Ret4Fletes") = 0 : r("RetIVAxArren") = 0 : r("RetISRxArren") = 0 : r("CveFlujo") = ""
        detalle.HeaderTable.Rows.Add(r)
        ' Folio "0" issues a new cheque. The 7 passed here is the value later used to find the
        ' cheque and asserted as NumPoliza on the posted entry.
        Assert.True(New CLS_GeneracChequesBAL().EmisionCheque(banco, info.Id.ToString, "0", "7", cuenta, "CHE", "PAGO A PROVEEDOR", 88, 1000, 0, "REF 88", 0, "",
                                                              "PROVEEDOR", "BANCO", detalle, "S", Nothing, "", ""))
        ' The new cheque's folio is looked up as text by bank, checkbook, amount and that same 7.
        ' The lookup returns an empty string when nothing matches.
        Dim folio = CInt(New CLS_ImprimeContabilizChequeBAL().GetChequesSinContabilizarDeChequeraByVal(banco, info.Id, 1000, 7))
        ' The lambda re-reads the lines on every call, so the same query checks the state before
        ' and after the rewrite.
        Dim lineas = Function() Table("SELECT CveCon14, SalCar14, SalCre14 FROM " & Header("cxpDB00PO14") & " WHERE Folio14 = " & folio & " AND num_doc > 0 ORDER BY SalCar14").Rows.Cast(Of DataRow)().
            Select(Function(x) String.Join(":", x(0), CDbl(x(1)), CDbl(x(2)))).ToArray()
        Assert.Equal({banco & ":0:1000", cuenta & ":1000:0"}, lineas())

        ' Saved again under its folio (a corrected amount): the header and the lines are replaced, not added.
        detalle = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset("cxpDB00pt18_det", "Folio18=" & folio & " AND num_doc > 0")
        detalle.HeaderTable.Rows(0)("CantPagarProv") = 900
        ' Passing the existing folio rewrites the cheque. Only two lines of 900 remain, not four
        ' lines.
        Assert.True(New CLS_GeneracChequesBAL().EmisionCheque(banco, info.Id.ToString, folio.ToString, "7", cuenta, "CHE", "PAGO A PROVEEDOR", 88, 900, 0, "REF 88", 0, "",
                                                              "PROVEEDOR", "BANCO", detalle, "S", Nothing, "", ""))
        Assert.Equal({banco & ":0:900", cuenta & ":900:0"}, lineas())
        ' The header takes the amount 900, the legend from the seventh argument and Leyend_SN from
        ' the "S" argument.
        Dim cheque = Table("SELECT Import18, Leyend18, Leyend_SN, IdChequera18 FROM " & Header("cxpDB00PT18") & " WHERE num_doc = " & folio).Rows(0)
        Assert.Equal({"900", "PAGO A PROVEEDOR", "S", info.Id.ToString}, {CDbl(cheque(0)).ToString, cheque(1).ToString, cheque(2).ToString, CDbl(cheque(3)).ToString})

        ' AceptaFechaPoliza: posted with the checkbook's next cheque number, which the checkbook then keeps.
        Dim mes = CInt(Table("SELECT NumeroValue FROM dbProjectVariable WHERE Name = 'MesProceso'").Rows(0)(0))
        Dim anio = CInt(Table("SELECT NumeroValue FROM dbProjectVariable WHERE Name = 'AnioProceso'").Rows(0)(0))
        Dim conta As New CLS_ImprimeContabilizChequeBAL()
        ' The cheque number is FolChe20 + 1 = 101, and the checkbook's transfer flag is passed
        ' through. The date is the 6th of the process month.
        Dim poliza = conta.ContabilizaCheque(CInt(conta.GetChequesSinContabilizarDeChequeraByVal(banco, info.Id, 900, 7)), info.FolChe20 + 1, New Date(anio, mes, 6), info.esTransferencia, "", Nothing)
        ' Stores 101 as the checkbook's last number, as the form does after posting, so the
        ' checkbook reads 101 afterwards.
        chequeras.GrabaFolioCheque(info.FolChe20 + 1, banco, info.Id)
        Assert.Equal(101, chequeras.GetChequeraInfo(banco, info.Id).FolChe20)
        Dim asiento = Table("SELECT CveCtaContable, Cargo, Credito, NumPoliza FROM ePoliza WHERE FolioPoliza = " & poliza & " AND num_doc > 0 ORDER BY Cargo").Rows.Cast(Of DataRow)()
        Assert.Equal({banco & ":0:900:7", cuenta & ":900:0:7"}, asiento.Select(Function(x) String.Join(":", x(0), CDbl(x(1)), CDbl(x(2)), CDbl(x(3)))).ToArray())
        ' Once posted, the cheque no longer counts as unposted, so the lookup returns an empty
        ' string.
        Assert.Equal("", conta.GetChequesSinContabilizarDeChequeraByVal(banco, info.Id, 900, 7))
    End Sub

    <Fact>
    Public Sub DocumentsToPay_EachTakesTheSearchKeyOfItsOwnPaymentMethod()
        Install()
        Dim a = Proveedor(41), b = Proveedor(42)
        ' a's bank pays by transfer (search key TRF); b pays by a method that is no bank of cxpTab20, so its documents keep CHE.
        SqlHelper.ExecuteNonQuery("UPDATE " & Header("cxpTab20") & " SET CveBusqDefault = 'TRF' WHERE CveCon20 = '" & a(1) & "'", Cs())
        ' EFECTIVO matches no checkbook key in cxpTab20, so supplier b's document keeps CHE.
        SqlHelper.ExecuteNonQuery("UPDATE " & Header("eSupplier") & " SET cxpFormaPago = 'EFECTIVO' WHERE CveCtaContable = '" & b(0) & "'", Cs())
        Dim bal As New CLS_GenDoctosPagoBAL()
        Call bal.BorraDocumentosTab17()
        Dim facturas = New CLS_PolizasCHEQUESbal().GetFacturasPorPagar(a(0), "3", "2024", #3/31/2024#)
        ' Merging both suppliers' invoices into one table makes a single GrabaDoctosGenerar call
        ' handle both payment methods.
        facturas.Merge(New CLS_PolizasCHEQUESbal().GetFacturasPorPagar(b(0), "3", "2024", #3/31/2024#))
        Assert.True(bal.GrabaDoctosGenerar(facturas, #3/31/2024#))
        ' Ordering by NumRes17 (invoice 41, then 42) lines the keys up as supplier a, then
        ' supplier b.
        Dim claves = bal.GetDocumentosTab17().Rows.Cast(Of DataRow)().OrderBy(Function(d) CDbl(d("NumRes17"))).Select(Function(d) d("CveBus17").ToString).ToArray()
        Assert.Equal({"TRF", "CHE"}, claves)
    End Sub

    <Fact>
    Public Sub TemporaryCheque_SavedAgainWithItsVoucherFolio_IsLinkedToItAndNumbered()
        Install()
        Dim p = Proveedor(66)
        Dim cuenta = p(0), banco = p(1)
        Dim info = New CLS_ChequerasBAL().GetChequeraInfo(banco)
        ' A new cheque with folio "0", number 9, an empty legend and no detail dataset.
        Assert.True(New CLS_GeneracChequesBAL().EmisionCheque(banco, info.Id.ToString, "0", "9", cuenta, "CHE", "", 66, 700, 0, "REF 66", 0, "", "PROVEEDOR", "BANCO", Nothing, ""))
        Dim folio = CInt(New CLS_ImprimeContabilizChequeBAL().GetChequesSinContabilizarDeChequeraByVal(banco, info.Id, 700, 9))
        ' Saved again under its folio for voucher 240300007, as frmChequesEmision02 does with a voucher's cheque: linked and numbered.
        Dim guarda = Sub() Assert.True(New CLS_GeneracChequesBAL().EmisionCheque(banco, info.Id.ToString, folio.ToString, "9", cuenta, "CHE", "", 66, 700, 0, "REF 66", 0, "",
                                                                                 "PROVEEDOR", "BANCO", Nothing, "", Nothing, "240300007"))
        guarda()
        Dim cheque = "SELECT FolioPoliza, NumCheque, States18 FROM " & Header("cxpDB00PT18") & " WHERE num_doc = " & folio
        ' The cheque now carries voucher folio 240300007 and number 101, and its state is CONTA.
        Assert.Equal({"240300007:101:CONTA"}, Tabla(cheque))
        ' Once another cheque of the checkbook takes number 101, saving the linked cheque again keeps its number.
        Call New CLS_ChequerasBAL().GrabaFolioCheque(101, banco, info.Id)
        guarda()
        Assert.Equal({"240300007:101:CONTA"}, Tabla(cheque))
    End Sub

    <Fact>
    Public Sub PostedCheque_IsMarkedCashed_ReportedInTheDIOT_AndCancelledWithItsEntry()
        Install()
        Dim p = Proveedor(99)
        Dim cuenta = p(0), banco = p(1)
        Dim info = New CLS_ChequerasBAL().GetChequeraInfo(banco)
        Assert.True(New CLS_GeneracChequesBAL().EmisionCheque(banco, info.Id.ToString, "0", "8", cuenta, "CHE", "", 99, 500, 0, "REF 99", 0, "", "PROVEEDOR", "BANCO", Nothing, ""))
        Dim conta As New CLS_ImprimeContabilizChequeBAL()
        Dim folio = CInt(conta.GetChequesSinContabilizarDeChequeraByVal(banco, info.Id, 500, 8))
        Dim mes = CInt(Table("SELECT NumeroValue FROM dbProjectVariable WHERE Name = 'MesProceso'").Rows(0)(0))
        Dim anio = CInt(Table("SELECT NumeroValue FROM dbProjectVariable WHERE Name = 'AnioProceso'").Rows(0)(0))
        ' Posts the cheque as number 101, dated the 7th of the process month.
        Dim poliza = conta.ContabilizaCheque(folio, 101, New Date(anio, mes, 7), False)
        ' `estado` reads one column of this cheque's header as text, and `lista` tells whether
        ' this folio appears in a returned table.
        Dim estado = Function(c As String) Table("SELECT " & c & " FROM " & Header("cxpDB00PT18") & " WHERE num_doc = " & folio).Rows(0)(0).ToString
        Dim lista = Function(t As DataTable) t.Rows.Cast(Of DataRow)().Any(Function(x) CInt(x("num_doc")) = folio)

        ' CXP#6: cashed.
        Assert.True(lista(conta.GetChequesContabilizadosTodasLasChequeras()))
        ' Marking the cheque S sets EfecCobrado and stamps a non-empty FechaMarcaCobro.
        conta.CambiaStatusCheque_EfectivamenteCobradoTransito(folio, "S")
        Assert.Equal("S", estado("EfecCobrado"))
        Assert.NotEqual("", estado("FechaMarcaCobro"))
        ' GENDIOT: reported, it leaves the list of cheques still to report.
        Assert.True(lista(conta.GetChequesContabilizados_NoReportadosDIOT_TodasChequeras()))
        ' Records the month and year of reporting. Afterwards the cheque drops out of the
        ' not-yet-reported list.
        conta.Cheque_ReportadoDIOT(folio, mes, anio)
        Assert.Equal({"S", mes.ToString}, {estado("ReportadoDIOT"), CInt(estado("MesDIOT")).ToString})
        Assert.False(lista(conta.GetChequesContabilizados_NoReportadosDIOT_TodasChequeras()))
        ' CXP#8: cancelled, and its journal entry with it.
        conta.CancelaCheque(folio)
        conta.CancelaPolizaDeCheques(poliza)
        Assert.Equal("CANCE", estado("States18"))
        Assert.Equal(0, CInt(Table("SELECT COUNT(*) FROM ePoliza WHERE FolioPoliza = " & poliza & " AND num_doc > 0").Rows(0)(0)))
    End Sub

End Class
