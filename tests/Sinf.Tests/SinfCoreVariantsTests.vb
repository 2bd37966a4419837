Imports System.Reflection
Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Sinf.Classes
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>The site variants of SinfCore's invoice and receipt postings (ALDEVIA, DorlaTix): ALDEVIA's invoices and credit notes as
''' Sinf posts them (COPA_INTFACT), the others through their library entries (no caller in the program); the overdue-invoice
''' semaphore of receivables.</summary>
Public Class SinfCoreVariantsTests

    ''' <summary>A book of the site's own (no installer makes it) with text fields; its table is <paramref name="tabla"/>.</summary>
    Private Shared Sub LibroPropio(nombre As String, tabla As String, ParamArray campos() As String)
        Dim c As New CLS_Template_Field_Collection
        c.AddRange(campos.Select(Function(x, i) New CLS_Template_Fields With {.FieldName = x, .FieldType = "TEXTO", .Length = 50, .Description = x, .SectionType = "E", .TabIndex = i + 1}))
        Call New CLS_Book().VerifyBookStruct(New CLS_BookStructure("Sinf.Tests", New CLS_BookInfo With {.Name = nombre, .HeaderTableName = tabla, .Description = nombre}, "",
                                                                   New CLS_Template With {.Description = nombre, .Fields = c}))
    End Sub

    ''' <summary>The site's own text fields added to an installed book, when missing.</summary>
    Friend Shared Sub Campos(libro As String, ParamArray nombres() As String)
        Dim b = New CLS_Book().GetBook(libro)
        Dim t As New CLS_Template(b.TemplateId)
        Dim nuevos = nombres.Where(Function(n) Not t.Fields.Any(Function(x) x.FieldName = n)).ToList()
        If nuevos.Count = 0 Then Return
        Dim i = t.Fields.Count
        For Each n In nuevos
            i += 1
            t.Fields.Add(New CLS_Template_Fields With {.FieldName = n, .FieldType = "TEXTO", .Length = 50, .Description = n, .SectionType = "E", .TabIndex = i})
        Next
        Call New CLS_Book().VerifyBookStruct(b, t)
    End Sub

    Friend Class Caso
        Public S As LORVAVEX.MINETRA.Satelites.Dalvatix.CLS_SerieInfo, Book As CLS_BookInfo, NumDoc, Folio As Integer, Fecha As Date, Rfc As String
        Public Cliente, Iva, IvaCobrado, Ingresos, Cobrado, Pendientes, Banco As String
    End Class

    ''' <summary>Installers, accounts, the general configuration, a client and a product with their accounts, and a stamped
    ''' invoice of series <paramref name="serie"/> for 100 + 16% VAT in the process month. The series and document types as
    ''' Sinf reads them (books eFact_Folios, eFact_OperType), and the sites' own books and fields: ALDEVIA's
    ''' configCOPAcontabiliz, dbENC217 and the service of each journal line, DorlaTix's client and product accounts.</summary>
    Friend Shared Function Factura(serie As String, Optional tipo As Integer = 1) As Caso
        Dim c As New Caso With {.S = DalvatixStampingTests.Setup(serie)}
        Assert.Equal(0, New CLS_ChkSINFbal().ExecuteAssemblyBookStructure())
        Call New CLS_ChkCxCBAL().ExecuteAssemblyBookStructure()
        c.Cliente = Cuenta("105") : c.Iva = Cuenta("208") : c.Pendientes = Cuenta("107") : c.Ingresos = Cuenta("401") : c.Cobrado = Cuenta("402") : c.Banco = Cuenta("102") : c.IvaCobrado = Cuenta("209")
        Call New CLS_ConfigGralBAL().InsertaRegistrosDefault()
        Dim cfg As New CLS_BookDataset("eConfigGral", "num_doc > 0"), r = cfg.HeaderTable.Rows(0)
        r("CveCtaIva16") = c.Iva : r("CveCtaIva11") = c.Iva : r("SOLBENOCtaBancosCom") = c.Banco : r("CveCtaAjuste") = c.Ingresos : r("AfectaIVAenPagosCxC") = "S" : r("CveCtaIvaTrasladado16") = c.IvaCobrado
        cfg.Update()
        Campos("ePoliza", "CopaConceptoSer")
        Campos("eClient", "CtaMonedaExtran", "CtaComplementar")
        Campos("eProduct", "CveCtaEfectivam")
        c.Rfc = "A" & Guid.NewGuid().ToString("N").Substring(0, 11).ToUpper()
        Insert("eClient", "RFC", c.Rfc, "RazonSocial", "CLIENTE " & c.Rfc, "NombreComercial", "CLIENTE", "CveCtaContable", c.Cliente)
        Dim prod = "P" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Insert("eProduct", "Code", prod, "Clave", prod, "Descripcion", "Cuota", "CveCtaContable", c.Ingresos, "CveDepto", "07", "Departamento", "07", "CveDeptoContable", "50", "CveCtaEfectivam", c.Cobrado)
        If CInt(SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM [" & New CLS_Book().GetBook("eFact_OperType").HeaderTableName & "] WHERE NUM_DOC > 0", Cs())) = 0 Then
            Insert("eFact_OperType", "CFDType", "1", "CFDdirection", "0", "TypeDescription", "Factura")
            Insert("eFact_OperType", "CFDType", "2", "CFDdirection", "0", "TypeDescription", "Nota de crédito")
        End If
        c.S.OperationType = tipo : Call New LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.CLS_SerieBAL With {.ConnectionString = Cs()}.Save(c.S, False)
        LibroPropio("configCOPAcontabiliz", "configCOPAcontabiliz", "CuentaFctPendCb")
        SqlHelper.ExecuteNonQuery("DELETE FROM configCOPAcontabiliz", Cs())
        Insert("configCOPAcontabiliz", "CuentaFctPendCb", c.Pendientes)
        LibroPropio("DeptosCOPA", "dbENC217", "CveDepto", "CveDepartamento")

        Dim vars As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ProjectVariableBAL With {.ConnectionString = Cs()}
        c.Fecha = New Date(CInt(vars.GetProjectVariable("Polizas", "Polizas", "AnioProceso").NumeroValue), CInt(vars.GetProjectVariable("Polizas", "Polizas", "MesProceso").NumeroValue), 15)
        c.NumDoc = DalvatixStampingTests.NewOperacion(c.S).Id
        c.Book = New CLS_Book().GetBook(c.S.BookId)
        c.Folio = CInt(SqlHelper.ExecuteScalar("SELECT COALESCE(MAX(FolioNumber), 0) + 1 FROM [" & c.Book.HeaderTableName & "]", Cs()))
        SqlHelper.ExecuteNonQuery(String.Format("UPDATE [{0}] SET IsGenerated = 1, IsCancelled = 0, TotalAPagar = 116, IvaCalculado = 16, numIVA = 16, Descuento = 0, ISHImporte = 0, Propina = 0, FolioNumber = {1}, FolioSerie = '{2}', RFC = '{3}', NombreComercial = 'CLIENTE', Moneda = 'MXN', InvoiceDate = '{4:yyyy-MM-dd}' WHERE NUM_DOC = {5}",
            c.Book.HeaderTableName, c.Folio, serie, c.Rfc, c.Fecha, c.NumDoc), Cs())
        SqlHelper.ExecuteNonQuery(String.Format("UPDATE [{0}] SET ClaveProducto = '{1}' WHERE NUM_DOC = {2}", c.Book.DetailTableName, prod, c.NumDoc), Cs())
        Return c
    End Function

    ''' <summary>The invoice's journal lines on the case's accounts under the search keys <paramref name="claves"/>, as
    ''' key:account:debit:credit:P (in entry <paramref name="poliza"/>) or A (another entry); a CAN key goes with a CANCELA text.</summary>
    Private Shared Function Lineas(c As Caso, poliza As Integer, claves As String) As String()
        Dim t = SqlHelper.ExecuteDatatable(String.Format("SELECT CveCtaContable, Cargo, Credito, CveBusqueda1, FolioPoliza, ReferenciaMovto FROM ePoliza WHERE NumPoliza = {0} AND CveCtaContable IN ('{1}', '{2}', '{3}', '{4}', '{5}', '{6}', '{7}') AND CveBusqueda1 IN ({8}) AND num_doc > 0",
                                                         c.Folio, c.Cliente, c.Iva, c.Pendientes, c.Ingresos, c.Cobrado, c.Banco, c.IvaCobrado, claves), Cs())
        Assert.All(t.Rows.Cast(Of DataRow)(), Sub(r) Assert.Equal(r(3).ToString().StartsWith("CAN"), r(5).ToString().StartsWith("CANCELA")))
        Return t.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(":", r(3), r(0), CDbl(r(1)), CDbl(r(2)), If(CInt(r(4)) = poliza, "P", "A"))).OrderBy(Function(x) x).ToArray()
    End Function

    Private Shared Function Orden(ParamArray l() As String) As String()
        Return l.OrderBy(Function(x) x).ToArray()
    End Function

    ''' <summary>Runs a Sinf option as the main window does: message boxes are answered (and their text kept); each other
    ''' window is handed to <paramref name="alAbrir"/> once it shows, and closed when that says it is done (else offered again).</summary>
    Private Shared Function Ejecuta(clave As String, alAbrir As Func(Of Form, Boolean)) As List(Of String)
        Dim mensajes As New List(Of String), vistos As New HashSet(Of Form)
        Using reloj As New Timer With {.Interval = 100}
            AddHandler reloj.Tick, Sub()
                                       For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible AndAlso x.Modal AndAlso vistos.Add(x)).ToList()
                                           Dim texto = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                           If texto IsNot Nothing Then
                                               mensajes.Add(CStr(texto.GetValue(f)))
                                               f.DialogResult = DialogResult.OK
                                           Else
                                               f.BeginInvoke(Sub()
                                                                 If alAbrir(f) Then f.Close() Else vistos.Remove(f)
                                                             End Sub)
                                           End If
                                       Next
                                   End Sub
            reloj.Start()
            Call New CLS_MenuOption(clave).PerformOption()
        End Using
        Return mensajes
    End Function

    ''' <summary>COPA_INTFACT as a user runs it: the documents of type <paramref name="tipo"/> (1 invoices, 2 credit notes) of the
    ''' case's series and date shown by <paramref name="boton"/> (invoices or cancellations), then processed; the document's grid row.</summary>
    Private Shared Function Interfase(c As Caso, boton As String, tipo As Integer) As DataRow
        Dim filas As DataTable = Nothing
        Dim mensajes = Ejecuta("COPA_INTFACT", Function(f)
                                                   DirectCast(Miembro(f, "FhaInicial"), DevExpress.XtraEditors.DateEdit).DateTime = c.Fecha
                                                   DirectCast(Miembro(f, "FhaFinal"), DevExpress.XtraEditors.DateEdit).DateTime = c.Fecha
                                                   Dim tipos = DirectCast(Miembro(f, "TiposOperacion"), ComboBox)
                                                   tipos.SelectedIndex = tipos.Items.Cast(Of DataRowView)().ToList().FindIndex(Function(r) CInt(r("CFDType")) = tipo)
                                                   Dim series = DirectCast(Miembro(f, "SerieFacturas"), ComboBox)
                                                   series.SelectedIndex = series.Items.Cast(Of DataRowView)().ToList().FindIndex(Function(r) r("Series").ToString() = c.S.Serie)
                                                   DirectCast(Miembro(f, boton), DevExpress.XtraBars.BarItem).PerformClick()
                                                   DirectCast(Miembro(f, "btnProcess"), DevExpress.XtraBars.BarItem).PerformClick()
                                                   filas = DirectCast(DirectCast(Miembro(f, "GridControl1"), DevExpress.XtraGrid.GridControl).DataSource, DataTable)
                                                   Return True
                                               End Function)
        Dim fila = filas.Rows.Cast(Of DataRow)().Single(Function(r) CInt(r("FolioNumber")) = c.Folio)
        Assert.True(fila("Mensaje").ToString().StartsWith("<SI> Importada Folio: "), String.Join(" | ", mensajes) & " / " & fila("Mensaje").ToString())
        Return fila
    End Function

    <Fact>
    Public Sub AldeviaInvoice_FromCOPA_INTFACT_ChargesTheClient_AndPassesTheIncomeThroughPendingCollection()
        Dim c = Factura("ALD")
        Dim emitida = CInt(Interfase(c, "btnViewInvoices", 1)("cxcFolioPoliza"))
        Assert.Equal(emitida.ToString(), SqlHelper.ExecuteScalar("SELECT cxcFolioPoliza FROM [" & c.Book.HeaderTableName & "] WHERE NUM_DOC = " & c.NumDoc, Cs()).ToString())
        ' The invoice's entry: client charged 116, VAT credited 16, 100 credited to pending collection; its auxiliary entry
        ' (a folio of its own) moves the 100 from pending collection to the product's income account.
        Assert.Equal(Orden("FAC:" & c.Cliente & ":116:0:P", "FAC:" & c.Iva & ":0:16:P", "FAC:" & c.Pendientes & ":0:100:P",
                           "FAC_AUX:" & c.Ingresos & ":0:100:A", "FAC_AUX:" & c.Pendientes & ":100:0:A"), Lineas(c, emitida, "'FAC', 'FAC_AUX'"))

        ' Cancelled the same day: the cancellation reverses both entries; the invoice is not posted again.
        SqlHelper.ExecuteNonQuery(String.Format("UPDATE [{0}] SET IsCancelled = 1, CancelledOn = '{1:yyyy-MM-dd}' WHERE NUM_DOC = {2}", c.Book.HeaderTableName, c.Fecha, c.NumDoc), Cs())
        Dim cancelada = CInt(Interfase(c, "btnViewCancelInvoices", 1)("cxcFolioPolizaCanc"))
        Assert.Equal(Orden("CAN:" & c.Cliente & ":0:116:P", "CAN:" & c.Iva & ":16:0:P", "CAN:" & c.Pendientes & ":100:0:P",
                           "CAN_AUX:" & c.Ingresos & ":100:0:A", "CAN_AUX:" & c.Pendientes & ":0:100:A"), Lineas(c, cancelada, "'CAN', 'CAN_AUX'"))
        Assert.Equal(5, Lineas(c, emitida, "'FAC', 'FAC_AUX'").Length)
    End Sub

    <Fact>
    Public Sub DorlaTixInvoice_ThroughItsEntry_ChargesTheClient_AndPostsOnce()
        Dim c = Factura("DTX")
        Dim msg = New CLS_ContabilizaDalvatix_DorlaTixBAL().ContabilizaFactura(c.Folio, c.S.BookId)
        Assert.StartsWith("<SI> Importada Folio: ", msg)
        Dim poliza = CInt(msg.Substring(22))
        Assert.Equal(Orden("FAC:" & c.Cliente & ":116:0:P", "FAC:" & c.Iva & ":0:16:P", "FAC:" & c.Ingresos & ":0:100:P"), Lineas(c, poliza, "'FAC'"))
        Assert.DoesNotContain("<SI>", New CLS_ContabilizaDalvatix_DorlaTixBAL().ContabilizaFactura(c.Folio, c.S.BookId))
    End Sub

    <Fact>
    Public Sub DorlaTixDollarInvoice_WithoutExchangeRate_ChargesItsTotalToTheClientsDollarAccount()
        Dim c = Factura("DTU")
        Dim dolares = Cuenta("106"), complementaria = Cuenta("106")
        SqlHelper.ExecuteNonQuery(String.Format("UPDATE [{0}] SET CtaMonedaExtran = '{1}', CtaComplementar = '{2}' WHERE RFC = '{3}'", New CLS_Book().GetBook("eClient").HeaderTableName, dolares, complementaria, c.Rfc), Cs())
        SqlHelper.ExecuteNonQuery(String.Format("UPDATE [{0}] SET Moneda = 'USD', Paridad = NULL WHERE NUM_DOC = {1}", c.Book.HeaderTableName, c.NumDoc), Cs())
        Dim msg = New CLS_ContabilizaDalvatix_DorlaTixBAL().ContabilizaFactura(c.Folio, c.S.BookId)
        Assert.StartsWith("<SI> Importada Folio: ", msg)
        Assert.Equal({dolares & ":116:0:1", complementaria & ":0:0:1"}, Database.Tabla(String.Format("SELECT CveCtaContable, Cargo, Credito, Paridad FROM ePoliza WHERE NumPoliza = {0} AND CveCtaContable IN ('{1}', '{2}') AND num_doc > 0 ORDER BY NUM_DOC", c.Folio, dolares, complementaria)))
    End Sub

    <Fact>
    Public Sub AldeviaCreditNote_FromCOPA_INTFACT_CreditsTheClient_AndChargesVatAndIncome()
        Dim c = Factura("ALN", 2)
        Dim nota = CInt(Interfase(c, "btnViewInvoices", 2)("cxcFolioPoliza"))
        Assert.Equal(Orden("FAC:" & c.Cliente & ":0:116:P", "FAC:" & c.Iva & ":16:0:P", "FAC:" & c.Ingresos & ":100:0:P"), Lineas(c, nota, "'FAC'"))
    End Sub

    ''' <summary>The invoice paid in full on the 15th of the process month, as a receipt screen hands it to the posting: one
    ''' journal-shaped row per invoice paid (its series, folio, client account and the amount paid as Credito).</summary>
    Private Shared Function Pago(c As Caso) As CLS_BookDataset
        Dim d As New CLS_BookDataset("ePoliza", "1 > 2")
        Dim r = d.HeaderTable.NewRow()
        r("NumReferencia") = c.Folio : r("SerieReferencia") = c.S.Serie : r("CveCtaContable") = c.Cliente : r("Credito") = 116 : r("Moneda") = "MXN" : r("Paridad") = 1 : r("UUIDxml") = ""
        d.HeaderTable.Rows.Add(r)
        Return d
    End Function

    <Fact>
    Public Sub AldeviaReceipt_ThroughItsEntry_ChargesTheBankCreditsTheClient_WithItsAuxiliaryEntry()
        Dim c = Factura("ALP")
        Dim folio = New CLS_ContabilizaPagoCxC_ALDEVIAbal().ContabilizaPagoCxC_ALDEVIA(c.Cliente, 116, c.Banco, c.Fecha, Pago(c))
        ' The receipt's entry (bank, client, and the product's share between pending collection and income) and its
        ' auxiliary entry, whose folio (the last drawn) the posting returns.
        Assert.Equal(Orden("PAGO:" & c.Banco & ":116:0:A", "PAGO:" & c.Cliente & ":0:116:A", "PAGO:" & c.Pendientes & ":100:0:A", "PAGO:" & c.Ingresos & ":0:100:A",
                           "PAGO_AUX:" & c.Pendientes & ":0:100:P", "PAGO_AUX:" & c.Ingresos & ":100:0:P"), Lineas(c, folio, "'PAGO', 'PAGO_AUX'"))
    End Sub

    <Fact>
    Public Sub AldeviaReceipt_OfTwoInvoices_CreditsBothClientsInTheReceiptsEntry()
        Dim c = Factura("ALQ"), c2 = Factura("ALR")
        ' The second invoice's product has no department.
        SqlHelper.ExecuteNonQuery(String.Format("UPDATE [{0}] SET CveDepto = NULL WHERE Clave = '{1}'", New CLS_Book().GetBook("eProduct").HeaderTableName, Scalar("SELECT ClaveProducto FROM [" & c2.Book.DetailTableName & "] WHERE NUM_DOC = " & c2.NumDoc)), Cs())
        Dim d = Pago(c), r = d.HeaderTable.NewRow()
        r("NumReferencia") = c2.Folio : r("SerieReferencia") = c2.S.Serie : r("CveCtaContable") = c2.Cliente : r("Credito") = 116 : r("Moneda") = "MXN" : r("Paridad") = 1 : r("UUIDxml") = ""
        d.HeaderTable.Rows.Add(r)
        Call New CLS_ContabilizaPagoCxC_ALDEVIAbal().ContabilizaPagoCxC_ALDEVIA(c.Cliente, 232, c.Banco, c.Fecha, d)
        ' Each client's credit goes in the entry of the bank charge, dated as the receipt (not in an auxiliary entry).
        Dim linea = Function(cuenta As String) SqlHelper.ExecuteDatatable("SELECT FolioPoliza, FechaPoliza FROM ePoliza WHERE CveCtaContable = '" & cuenta & "' AND CveBusqueda1 = 'PAGO' AND num_doc > 0", Cs()).Rows.Cast(Of DataRow)().Select(Function(x) CInt(x(0)) & ":" & CDate(x(1)).ToString("yyyy-MM-dd")).Single()
        Assert.Equal(linea(c.Banco), linea(c.Cliente))
        Assert.Equal(linea(c.Banco), linea(c2.Cliente))
    End Sub

    <Fact>
    Public Sub ForeignReceipt_OfTwoInvoices_WithTheComplementaryEntry_IsBalanced()
        Dim c = Factura("FXR")
        Campos("eConfigGral", "FacturasAPolizasDolaresAsientoComplementaria", "CveCtaDolaresComplementariaClientes", "CveCtaUtilidadPerdidaDolares")
        Dim cfg As New CLS_BookDataset("eConfigGral", "num_doc > 0"), r = cfg.HeaderTable.Rows(0)
        r("FacturasAPolizasDolaresAsientoComplementaria") = "S" : r("CveCtaDolaresComplementariaClientes") = Cuenta("106") : r("CveCtaUtilidadPerdidaDolares") = Cuenta("701")
        cfg.Update()
        Try
            ' 1,000 USD at 17.50 pay 400 USD of an invoice at 17.00 and 600 USD of one at 17.20.
            Dim d As New CLS_BookDataset("ePoliza", "1 > 2")
            For Each l In {(400, 17.0), (600, 17.2)}
                Dim x = d.HeaderTable.NewRow()
                x("NumReferencia") = c.Folio : x("SerieReferencia") = c.S.Serie : x("CveCtaContable") = c.Cliente : x("Credito") = l.Item1 : x("Moneda") = "USD" : x("Paridad") = 17.5 : x("MontoXML") = l.Item2 : x("UUIDxml") = ""
                d.HeaderTable.Rows.Add(x)
            Next
            Dim folio = New CLS_ContabilizaPagoCxCbal().ContabilizaPagoCxC(c.Cliente, 1000, "USD", c.Banco, c.Fecha, d)
            Dim t = SqlHelper.ExecuteDatatable(String.Format("SELECT SUM(Cargo), SUM(Credito) FROM ePoliza WHERE NumPoliza = {0} AND FolioPoliza = {1} AND num_doc > 0", c.Folio, folio), Cs()).Rows(0)
            Assert.Equal(Math.Round(CDbl(t(0)), 2), Math.Round(CDbl(t(1)), 2))
        Finally
            r("FacturasAPolizasDolaresAsientoComplementaria") = "" : cfg.Update()
        End Try
    End Sub

    <Fact>
    Public Sub DorlaTixReceipt_ThroughItsEntry_ChargesTheBankCreditsTheClient_TheVatAndTheCollectedIncome()
        Dim c = Factura("DTP")
        Dim folio = New CLS_ContabilizaPagoCxC_DorlaTixBAL().ContabilizaPagoCxC(c.Rfc, c.Cliente, 116, c.Banco, c.Fecha, Pago(c))
        ' VAT passes from "to be transferred" to "transferred"; the product's income from accrued to collected.
        Assert.Equal(Orden("PAGO:" & c.Banco & ":116:0:P", "PAGO:" & c.Cliente & ":0:116:P", "PAGO:" & c.Iva & ":16:0:P", "PAGO:" & c.IvaCobrado & ":0:16:P",
                           "PAGO:" & c.Ingresos & ":100:0:P", "PAGO:" & c.Cobrado & ":0:100:P"), Lineas(c, folio, "'PAGO'"))
    End Sub

    <Fact>
    Public Sub OverdueInvoicesSemaphore_ListsThePostedInvoiceWithItsBalanceAndDays()
        Dim c = Factura("SMF")
        Assert.StartsWith("<SI>", New CLS_ContabilizaDalvatixBAL().ContabilizaFactura(c.Folio.ToString(), c.S.BookId))
        Dim corte = c.Fecha.AddDays(40)
        Dim filas As DataTable = Nothing
        ' PG (as the CxC ribbon's "Semáforo de Facturas VENCIDAS"): the CxC semaphore's screen asks its report's cut-off date.
        Dim mensajes = Ejecuta("PG", Function(f)
                                         Dim caja = Controles(f).OfType(Of TextBox)().FirstOrDefault()
                                         If caja IsNot Nothing Then
                                             caja.Text = corte.ToString("yyyy-MM-dd")
                                             Controles(f).OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
                                             Return False
                                         End If
                                         filas = TryCast(Controles(f).OfType(Of DevExpress.XtraGrid.GridControl)().First().DataSource, DataTable)
                                         Return filas IsNot Nothing
                                     End Function)
        Assert.Empty(mensajes)
        Dim fila = filas.Rows.Cast(Of DataRow)().Single(Function(r) r("CveCtaContable").ToString() = c.Cliente)
        Assert.Equal({CStr(c.Folio), "116", "40"}, {CStr(CInt(fila("#FACTURA"))), CStr(CDbl(fila("SALDO_PENDIENTE"))), CStr(CInt(fila("DIAS")))})
    End Sub

End Class
