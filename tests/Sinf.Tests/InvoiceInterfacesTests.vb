Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>The Dalvatix invoice interfaces as a user runs them from their screens: ECUA_INTFACT posts the issued invoices of a
''' series; COPA_INTFACT lists the series it shows and ends with the message that fits the run.</summary>
Public Class InvoiceInterfacesTests

    ''' <summary>The site's own text fields added to a book's section (E header, D lines), when missing.</summary>
    Private Shared Sub Campos(b As CLS_BookInfo, seccion As String, ParamArray nombres() As String)
        ' The template holds the book's field list; only names not already among its fields are
        ' added.
        Dim t As New CLS_Template(b.TemplateId)
        Dim nuevos = nombres.Where(Function(n) Not t.Fields.Any(Function(x) x.FieldName = n)).ToList()
        ' Returns early when every name is present, so VerifyBookStruct runs only when the
        ' structure actually changes.
        If nuevos.Count = 0 Then Return
        For Each n In nuevos
            ' Each field is a 50-long text field in the given section. TabIndex follows the
            ' growing count, so a template of 30 fields gets 31 and 32 for two new names.
            t.Fields.Add(New CLS_Template_Fields With {.FieldName = n, .FieldType = "TEXTO", .Length = 50, .Description = n, .SectionType = seccion, .TabIndex = t.Fields.Count + 1})
        Next
        ' Applies the extended template to the book's tables.
        Call New CLS_Book().VerifyBookStruct(b, t)
    End Sub

    <Fact>
    Public Sub EcuadorInvoices_FromECUA_INTFACT_ArePostedBalancedOnTheirAccounts_AndMarkedPosted()
        ' Setup returns the series info, whose BookId and Serie are used throughout.
        Dim s = DalvatixStampingTests.Setup("ECU")
        ' The SINF book assembly must return 0 for the test to go on.
        Assert.Equal(0, New CLS_ChkSINFbal().ExecuteAssemblyBookStructure())
        Call New CLS_ChkCxCBAL().ExecuteAssemblyBookStructure()
        ' depto is a new department key for each run, so the expected journal lines cannot match
        ' an earlier run's data.
        Dim cliente = Cuenta("105"), iva = Cuenta("208"), ingresos = Cuenta("401"), depto = "D" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Insert("eDepartamentoContable", "CveCtaContable", depto, "Descripcion", "Consultas", "NivelSum", 8)
        ' Default rows are inserted first, because Rows(0) below assumes the configuration has at
        ' least one row.
        Call New CLS_ConfigGralBAL().InsertaRegistrosDefault()
        Dim cfg As New CLS_BookDataset("eConfigGral", "num_doc > 0")
        ' Both VAT account keys point to the same iva account, so the expected entry has a single
        ' VAT line whichever rate applies.
        cfg.HeaderTable.Rows(0)("CveCtaIva16") = iva : cfg.HeaderTable.Rows(0)("CveCtaIva11") = iva
        cfg.HeaderTable.Rows(0)("CveCtaDescuento") = Cuenta("403") : cfg.HeaderTable.Rows(0)("CveCtaPropinaFront") = Cuenta("213")
        cfg.Update()
        ' The site's own fields: the product's family (eProduct.Agrupacion1); each line's account and department (ObservacionesDet9/10).
        Campos(New CLS_Book().GetBook("eProduct"), "E", "Agrupacion1")
        Dim book = New CLS_Book().GetBook(s.BookId)
        Campos(book, "D", "ObservacionesDet9", "ObservacionesDet10")
        ' A unique RFC and product code for each run keep this test's client and product apart
        ' from earlier data.
        Dim rfc = "E" & Guid.NewGuid().ToString("N").Substring(0, 11).ToUpper(), prod = "P" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Insert("eClient", "RFC", rfc, "RazonSocial", "PACIENTE " & rfc, "NombreComercial", "PACIENTE", "CveCtaContable", cliente)
        Insert("eProduct", "Code", prod, "Clave", prod, "Descripcion", "Consulta", "CveCtaContable", ingresos, "CveDeptoContable", depto)
        ' Invoice types 1 and 2 are created only when the type book is empty.
        If CInt(Scalar("SELECT COUNT(*) FROM [" & New CLS_Book().GetBook("eFact_OperType").HeaderTableName & "] WHERE NUM_DOC > 0")) = 0 Then
            Insert("eFact_OperType", "CFDType", "1", "CFDdirection", "0", "TypeDescription", "Factura")
            Insert("eFact_OperType", "CFDType", "2", "CFDdirection", "0", "TypeDescription", "Nota de crédito")
        End If
        ' OperationType 1 matches the CFDType 1 the screen's type combo is set to below.
        s.OperationType = 1 : Call New LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.CLS_SerieBAL With {.ConnectionString = Cs()}.Save(s, False)
        Dim vars As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ProjectVariableBAL With {.ConnectionString = Cs()}
        ' Day 15 of the process year and month from the project variables, so the invoices fall in
        ' the period being posted.
        Dim fecha = New Date(CInt(vars.GetProjectVariable("Polizas", "Polizas", "AnioProceso").NumeroValue), CInt(vars.GetProjectVariable("Polizas", "Polizas", "MesProceso").NumeroValue), 15)
        ' The clinic's own: its invoices (table ecFactura, the patient of an invoice folio), its journal (book ePoliza-CLINICA) and capture 5.
        SqlHelper.ExecuteNonQuery("IF OBJECT_ID('ecFactura') IS NULL CREATE TABLE ecFactura (Folio INT, IdPaciente VARCHAR(20), TOT_Importe DECIMAL(18, 2), FechaEmision DATETIME, DeptoContable VARCHAR(20))", Cs())
        ' Creates or updates the clinic's journal book.
        Call New CLS_Book().VerifyBookStruct(New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza-CLINICA").GetBookStructure("Sinf.Tests"))
        Dim clinica = New CLS_Book().GetBook("ePoliza-CLINICA")
        ' Capture 5 is added only when missing, tied to that journal book.
        If CInt(Scalar("SELECT COUNT(*) FROM dbPolicyConfig WHERE Id = 5")) = 0 Then SqlHelper.ExecuteNonQuery("INSERT INTO dbPolicyConfig (Id, BookId, Code, Name) VALUES (5, " & clinica.Id & ", 'PolizaClinica', 'Pólizas de la clínica')", Cs())
        ' An issued invoice of the series for the client: its date, total and VAT, and one line of the product.
        Dim factura = Function(dia As Date, total As Double, ivaFactura As Double, importe As Double)
                          ' NewOperacion creates the header document; its NUM_DOC identifies the
                          ' invoice in the grid.
                          Dim numDoc = DalvatixStampingTests.NewOperacion(s).Id
                          ' The next folio after the book's highest: 1 on an empty table thanks to
                          ' COALESCE, or 8 when the highest is 7.
                          Dim folio = CInt(Scalar("SELECT COALESCE(MAX(FolioNumber), 0) + 1 FROM [" & book.HeaderTableName & "]"))
                          ' Marks the document issued and not cancelled. The total goes to both
                          ' TotalAPagar and GranTotal, and discount, lodging tax and tip are zero,
                          ' so the expected entry holds only the client, income and VAT lines.
                          SqlHelper.ExecuteNonQuery(String.Format("UPDATE [{0}] SET IsGenerated = 1, IsCancelled = 0, TotalAPagar = {6}, GranTotal = {6}, IvaCalculado = {7}, numIVA = 16, Descuento = 0, ISHImporte = 0, Propina = 0, FolioNumber = {1}, FolioSerie = '{2}', RFC = '{3}', NombreComercial = 'PACIENTE', InvoiceDate = '{4:yyyy-MM-dd}' WHERE NUM_DOC = {5}",
                              book.HeaderTableName, folio, s.Serie, rfc, dia, numDoc, total, ivaFactura), Cs())
                          ' Sets the product and amount on the document's detail rows, which drive
                          ' the income line.
                          SqlHelper.ExecuteNonQuery(String.Format("UPDATE [{0}] SET ClaveProducto = '{1}', Importe = {2} WHERE NUM_DOC = {3}", book.DetailTableName, prod, importe, numDoc), Cs())
                          Return (numDoc:=numDoc, folio:=folio)
                      End Function
        ' Two issued invoices of 100 + 16% VAT (the second 200 + 32) for the client, of the product; the first is a patient's.
        Dim docs As New Dictionary(Of Integer, Integer)
        ' importe 100 gives total 116 and VAT 16; importe 200 gives 232 and 32.
        For Each importe In {100, 200}
            Dim nueva = factura(fecha, importe * 1.16, importe * 0.16, importe)
            ' docs is still empty only on the first pass, so only the first invoice gets an
            ' ecFactura row, for patient 123 with total 116.
            If docs.Count = 0 Then SqlHelper.ExecuteNonQuery(String.Format("INSERT INTO ecFactura (Folio, IdPaciente, TOT_Importe, FechaEmision) VALUES ({0}, '123', 116, '{1:yyyy-MM-dd}')", nueva.folio, fecha), Cs())
            docs(nueva.numDoc) = importe
        Next

        ' ECUA_INTFACT shows the series' invoices from the entry's date up to hasta and posts them; filas is its grid.
        Dim filas As DataTable = Nothing
        ' procesa opens ECUA_INTFACT and fills the screen from its open callback. It sets the
        ' range from fecha to hasta, invoice type 1 and the series, then clicks view and process
        ' and keeps the grid's DataTable. It returns the message boxes that were answered.
        Dim procesa = Function(hasta As Date) Dialogos.Ejecuta("ECUA_INTFACT", Sub(f)
                                                                                  DirectCast(Miembro(f, "FhaInicial"), DevExpress.XtraEditors.DateEdit).DateTime = fecha
                                                                                  DirectCast(Miembro(f, "FhaFinal"), DevExpress.XtraEditors.DateEdit).DateTime = hasta
                                                                                  Dim tipos = DirectCast(Miembro(f, "TiposOperacion"), ComboBox)
                                                                                  tipos.SelectedIndex = tipos.Items.Cast(Of DataRowView)().ToList().FindIndex(Function(r) CInt(r("CFDType")) = 1)
                                                                                  Dim series = DirectCast(Miembro(f, "SerieFacturas"), ComboBox)
                                                                                  series.SelectedIndex = series.Items.Cast(Of DataRowView)().ToList().FindIndex(Function(r) r("Series").ToString() = s.Serie)
                                                                                  DirectCast(Miembro(f, "btnViewInvoices"), DevExpress.XtraBars.BarItem).PerformClick()
                                                                                  DirectCast(Miembro(f, "btnProcess"), DevExpress.XtraBars.BarItem).PerformClick()
                                                                                  filas = DirectCast(DirectCast(Miembro(f, "GridControl1"), DevExpress.XtraGrid.GridControl).DataSource, DataTable)
                                                                              End Sub)
        Dim mensajes = procesa(fecha)
        ' filas stays Nothing when the screen never opened or failed before binding; the messages
        ' explain why.
        Assert.True(filas IsNot Nothing, String.Join(" | ", mensajes))
        For Each d In docs
            Dim fila = filas.Rows.Cast(Of DataRow)().Single(Function(r) CInt(r("NUM_DOC")) = d.Key)
            Assert.True(fila("Mensaje").ToString().StartsWith("<SI> Importada Folio: "), String.Join(" | ", mensajes) & " / " & fila("Mensaje").ToString())
            ' The invoice is marked posted with its entry's folio; the entry charges the client the total and credits the VAT
            ' and the product's income account (with its department).
            Dim poliza = CInt(Scalar("SELECT cxcFolioPoliza FROM [" & book.HeaderTableName & "] WHERE NUM_DOC = " & d.Key))
            ' The prefix "<SI> Importada Folio: " is 22 characters long, so the rest of the
            ' message must be the entry folio stored on the invoice.
            Assert.Equal(poliza.ToString(), fila("Mensaje").ToString().Substring(22))
            ' The entry's lines are found by the stored folio together with the invoice's folio
            ' number.
            Dim lineas = SqlHelper.ExecuteDatatable(String.Format("SELECT CveCtaContable, CveDepartamento, Cargo, Credito FROM ePoliza WHERE FolioPoliza = {0} AND NumPoliza = {1} AND num_doc > 0", poliza, fila("FolioNumber")), Cs())
            ' For importe 100 the expected lines are client:50:116:0, income:depto:0:100 and
            ' iva:50:0:16. CDbl makes the database amounts print as 116 rather than with decimals,
            ' and both sides are sorted because line order is not fixed.
            Assert.Equal({cliente & ":50:" & d.Value * 1.16 & ":0", ingresos & ":" & depto & ":0:" & d.Value, iva & ":50:0:" & d.Value * 0.16}.OrderBy(Function(x) x),
                         lineas.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(":", r(0), r(1), CDbl(r(2)), CDbl(r(3)))).OrderBy(Function(x) x))
        Next
        ' The patient's invoice also moves its total from the patient's account to the patients' balance, in the clinic's journal.
        Dim paciente = SqlHelper.ExecuteDatatable(String.Format("SELECT CveCtaContable, Cargo, Credito FROM [{0}] WHERE NumPoliza = {1} AND num_doc > 0", clinica.HeaderTableName, filas.Rows.Cast(Of DataRow)().Single(Function(r) CInt(r("NUM_DOC")) = docs.Keys.First())("FolioNumber")), Cs())
        ' The first invoice, the patient's, also produces two lines in the clinic's journal:
        ' 0000123 credited 116 and 9999999 charged 116.
        Assert.Equal({"0000123:0:116", "9999999:116:0"}, paciente.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(":", r(0), CDbl(r(1)), CDbl(r(2)))).OrderBy(Function(x) x))

        ' An invoice of the next month and an unbalanced one of this month (charged 150 for 100 + 16) that draw the same folio
        ' number from their months' folio series: only the unbalanced entry is refused; the next month's keeps its lines.
        Dim siguiente = fecha.AddMonths(1), n = Function(sql As String) If(IsDBNull(Scalar(sql)), 0, CInt(Scalar(sql)))
        ' The highest of both months' next folio and their highest used FolioPoliza + 1. For
        ' example, next 12 and highest 14 in one month and nothing in the other gives 15. n turns
        ' the NULL of an empty MAX into 0.
        Dim igual = {fecha, siguiente}.Max(Function(m) Math.Max(n("SELECT MAX(NextFol) FROM dbMatricula WHERE Serie = '" & m.ToString("yyMM") & "'"),
                                                               n(String.Format("SELECT MAX(FolioPoliza) FROM ePoliza WHERE AnioProceso = {0} AND MesProceso = {1}", m.Year, m.Month)) + 1))
        For Each m In {fecha, siguiente}
            ' The folio series row of each month (yyMM, e.g. 1903 for March 2019) is created when
            ' missing, then both are set to the same number.
            If n("SELECT COUNT(*) FROM dbMatricula WHERE Serie = '" & m.ToString("yyMM") & "'") = 0 Then SqlHelper.ExecuteNonQuery("INSERT INTO dbMatricula (Descripcion, NextFol, Serie) VALUES ('Polizas', 0, '" & m.ToString("yyMM") & "')", Cs())
            SqlHelper.ExecuteNonQuery(String.Format("UPDATE dbMatricula SET NextFol = {0} WHERE Serie = '{1}'", igual, m.ToString("yyMM")), Cs())
        Next
        Dim nuevos As New List(Of Integer)
        ' The next month's invoice is balanced (116 = 100 + 16); this month's is charged 150 for
        ' the same lines.
        For Each caso In {(siguiente, 116), (fecha, 150)}
            nuevos.Add(factura(caso.Item1, caso.Item2, 16, 100).numDoc)
        Next
        ' Processing up to the next month's date covers both new invoices, and the earlier two
        ' fall in the range again.
        mensajes = procesa(siguiente)
        Dim mensaje = Function(numDoc As Integer) filas.Rows.Cast(Of DataRow)().Single(Function(r) CInt(r("NUM_DOC")) = numDoc)("Mensaje").ToString()
        ' The next month's entry takes exactly the shared folio number.
        Assert.Equal("<SI> Importada Folio: " & igual, mensaje(nuevos(0)))
        Assert.Contains("pólizaDescuadrada", mensaje(nuevos(1)))
        ' Its three lines remain under that folio in the next month even though the refused entry
        ' drew the same number.
        Assert.Equal(3, CInt(Scalar(String.Format("SELECT COUNT(*) FROM ePoliza WHERE FolioPoliza = {0} AND AnioProceso = {1} AND MesProceso = {2} AND num_doc > 0", igual, siguiente.Year, siguiente.Month))))
    End Sub

    <Fact>
    Public Sub AldeviaInvoices_FromCOPA_INTFACT_TheSeriesShownIsListedOnTheFirstView_AndACleanRunSaysSo()
        ' Invoice series of one type besides the one shown, so that the type's filter leaves more than one.
        SinfCoreVariantsTests.Factura("ALV")
        ' Setup returns the ALW series, whose type is set to 1 below like the other invoice
        ' series.
        Dim s = DalvatixStampingTests.Setup("ALW")
        s.OperationType = 1 : Call New LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.CLS_SerieBAL With {.ConnectionString = Cs()}.Save(s, False)
        Dim c As SinfCoreVariantsTests.Caso = Nothing, filas As DataTable = Nothing, mostrada = ""
        Dim mensajes = Dialogos.Ejecuta("COPA_INTFACT", Sub(f)
                                                           Dim tipos = DirectCast(Miembro(f, "TiposOperacion"), ComboBox)
                                                           ' Only the invoice type is chosen; the series combo
                                                           ' keeps whatever the screen shows first.
                                                           tipos.SelectedIndex = tipos.Items.Cast(Of DataRowView)().ToList().FindIndex(Function(r) CInt(r("CFDType")) = 1)
                                                           ' An issued invoice of the series the screen shows; the series is not picked.
                                                           mostrada = DirectCast(Miembro(f, "SerieFacturas"), ComboBox).Text
                                                           ' The invoice is created after the screen has
                                                           ' opened, in the series it displays, and dated so
                                                           ' that a one-day range holds it.
                                                           c = SinfCoreVariantsTests.Factura(mostrada)
                                                           DirectCast(Miembro(f, "FhaInicial"), DevExpress.XtraEditors.DateEdit).DateTime = c.Fecha
                                                           DirectCast(Miembro(f, "FhaFinal"), DevExpress.XtraEditors.DateEdit).DateTime = c.Fecha
                                                           DirectCast(Miembro(f, "btnViewInvoices"), DevExpress.XtraBars.BarItem).PerformClick()
                                                           filas = DirectCast(DirectCast(Miembro(f, "GridControl1"), DevExpress.XtraGrid.GridControl).DataSource, DataTable)
                                                           ' Process is clicked only when viewing bound a
                                                           ' table; otherwise the assert below reports the
                                                           ' messages.
                                                           If filas IsNot Nothing Then DirectCast(Miembro(f, "btnProcess"), DevExpress.XtraBars.BarItem).PerformClick()
                                                       End Sub)
        Assert.True(filas IsNot Nothing, mostrada & ": " & String.Join(" | ", mensajes))
        ' Every listed row belongs to the series shown, even though other type-1 series exist.
        Assert.All(filas.Rows.Cast(Of DataRow)(), Sub(r) Assert.Equal(mostrada, r("FolioSerie").ToString()))
        Dim fila = filas.Rows.Cast(Of DataRow)().Single(Function(r) CInt(r("FolioNumber")) = c.Folio)
        Assert.StartsWith("<SI> Importada Folio: ", fila("Mensaje").ToString())
        ' The entry folio shown in the grid must be the one stored on the invoice.
        Assert.Equal(fila("cxcFolioPoliza").ToString(), Scalar("SELECT cxcFolioPoliza FROM [" & c.Book.HeaderTableName & "] WHERE NUM_DOC = " & c.NumDoc).ToString())
        ' The last answered message box must be the success message of the run.
        Assert.StartsWith("Proceso terminado con éxito.", mensajes.Last())
    End Sub

    <Fact>
    Public Sub AldeviaInvoices_PendingToPost_WithThePaymentMethodFilter_ListsTheInvoicesOfThatMethod()
        Dim c = SinfCoreVariantsTests.Factura("ALW")
        ' A payment method unique to this run, so the filter lists only this invoice.
        Dim metodo = "M" & Guid.NewGuid().ToString("N").Substring(0, 5)
        SqlHelper.ExecuteNonQuery(String.Format("UPDATE [{0}] SET MetodoDePago = '{1}', Observaciones10 = '' WHERE NUM_DOC = {2}", c.Book.HeaderTableName, metodo, c.NumDoc), Cs())
        ' The filter settings are kept as strings so that pon can write them back in the Finally.
        Dim antes = SqlHelper.ExecuteDatatable("SELECT FiltraFacturasAPolizas, CveFiltroFacturasAPolizas FROM eConfigGral WHERE num_doc > 0", Cs()).Rows(0).ItemArray.Select(Function(v) v.ToString()).ToArray()
        Dim pon = Sub(v() As String) SqlHelper.ExecuteNonQuery(String.Format("UPDATE eConfigGral SET FiltraFacturasAPolizas = '{0}', CveFiltroFacturasAPolizas = '{1}' WHERE num_doc > 0", v(0), v(1)), Cs())
        ' Turns on the filter for this method for the duration of the screen.
        pon({"S", metodo})
        Dim filas As DataTable = Nothing
        Try
            ' Dialogos is created first, so its timer is already running when ShowDialog starts
            ' pumping messages; AlAbrir takes the grid's table before the screen is closed.
            Using d As New Dialogos With {.AlAbrir = Sub(f) filas = DirectCast(DirectCast(Miembro(f, "GridControl1"), DevExpress.XtraGrid.GridControl).DataSource, DataTable)},
                  pantalla As New LORVAVEX.MINETRA.Sinf.frmIntrfsDalvatixPolizasALDEVIA With {.lPend_Conta_Mostrar = True}
                ' lPend_Conta_Mostrar makes the screen open with its pending-to-post list.
                pantalla.ShowDialog()
            End Using
        Finally
            ' Restores the filter even when the screen fails, so later tests see the original
            ' settings.
            pon(antes)
        End Try
        ' Exactly this invoice's folio must be listed.
        Assert.Equal({c.Folio}, filas.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("FolioNumber"))))
    End Sub

    <Fact>
    Public Sub AldeviaInvoices_PendingToPost_OfTwoSeries_ArePostedEachWithItsOwnLines()
        Dim metodo = "M" & Guid.NewGuid().ToString("N").Substring(0, 5)
        ' Two invoices in two different series books, both given the same unique payment method
        ' below.
        Dim casos = {SinfCoreVariantsTests.Factura("ALX"), SinfCoreVariantsTests.Factura("ALY")}
        For Each c In casos
            SqlHelper.ExecuteNonQuery(String.Format("UPDATE [{0}] SET MetodoDePago = '{1}', Observaciones10 = '' WHERE NUM_DOC = {2}", c.Book.HeaderTableName, metodo, c.NumDoc), Cs())
        Next
        Dim antes = SqlHelper.ExecuteDatatable("SELECT FiltraFacturasAPolizas, CveFiltroFacturasAPolizas FROM eConfigGral WHERE num_doc > 0", Cs()).Rows(0).ItemArray.Select(Function(v) v.ToString()).ToArray()
        Dim pon = Sub(v() As String) SqlHelper.ExecuteNonQuery(String.Format("UPDATE eConfigGral SET FiltraFacturasAPolizas = '{0}', CveFiltroFacturasAPolizas = '{1}' WHERE num_doc > 0", v(0), v(1)), Cs())
        pon({"S", metodo})
        Dim filas As DataTable = Nothing, mensajes As List(Of String)
        Try
            Using d As New Dialogos With {.AlAbrir = Sub(f)
                                                         Dim tipos = DirectCast(Miembro(f, "TiposOperacion"), ComboBox)
                                                         tipos.SelectedIndex = tipos.Items.Cast(Of DataRowView)().ToList().FindIndex(Function(r) CInt(r("CFDType")) = 1)
                                                         filas = DirectCast(DirectCast(Miembro(f, "GridControl1"), DevExpress.XtraGrid.GridControl).DataSource, DataTable)
                                                         ' Process runs inside AlAbrir, before Dialogos
                                                         ' closes the screen.
                                                         DirectCast(Miembro(f, "btnProcess"), DevExpress.XtraBars.BarItem).PerformClick()
                                                     End Sub},
                  pantalla As New LORVAVEX.MINETRA.Sinf.frmIntrfsDalvatixPolizasALDEVIA With {.lPend_Conta_Mostrar = True}
                pantalla.ShowDialog()
                ' The messages are copied before the Using disposes Dialogos.
                mensajes = d.Mensajes
            End Using
        Finally
            pon(antes)
        End Try
        ' Each invoice is marked in its own series' book, after its own product lines were read.
        For Each c In casos
            ' Each grid row is matched by BookId, so each invoice is checked against its own
            ' series book.
            Dim fila = filas.Rows.Cast(Of DataRow)().Single(Function(r) CInt(r("BookId")) = c.Book.Id)
            Assert.True(fila("Mensaje").ToString().StartsWith("<SI> Importada Folio: "), fila("Mensaje").ToString() & " | " & String.Join(" | ", mensajes))
            ' The folio stored in each book must equal its grid row's entry folio, showing the
            ' mark went to the right book.
            Assert.Equal(fila("cxcFolioPoliza").ToString(), Scalar("SELECT cxcFolioPoliza FROM [" & c.Book.HeaderTableName & "] WHERE NUM_DOC = " & c.NumDoc).ToString())
        Next
    End Sub

    <Fact>
    Public Sub AldeviaInvoices_FromCOPA_INTFACT_AnInvoiceWithoutProductLinesIsSkipped_AndTheNextOneIsStillPosted()
        SinfCoreVariantsTests.Factura("ALV")
        Dim s = DalvatixStampingTests.Setup("ALW")
        s.OperationType = 1 : Call New LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.CLS_SerieBAL With {.ConnectionString = Cs()}.Save(s, False)
        Dim sinLineas As SinfCoreVariantsTests.Caso = Nothing, c As SinfCoreVariantsTests.Caso = Nothing, filas As DataTable = Nothing, mostrada = ""
        Dim mensajes = Dialogos.Ejecuta("COPA_INTFACT", Sub(f)
                                                           Dim tipos = DirectCast(Miembro(f, "TiposOperacion"), ComboBox)
                                                           tipos.SelectedIndex = tipos.Items.Cast(Of DataRowView)().ToList().FindIndex(Function(r) CInt(r("CFDType")) = 1)
                                                           ' Two issued invoices of the series shown; the first has lost its product lines.
                                                           mostrada = DirectCast(Miembro(f, "SerieFacturas"), ComboBox).Text
                                                           sinLineas = SinfCoreVariantsTests.Factura(mostrada)
                                                           ' Deletes every detail row of the first invoice,
                                                           ' leaving a header with no product lines.
                                                           SqlHelper.ExecuteNonQuery("DELETE FROM [" & sinLineas.Book.DetailTableName & "] WHERE NUM_DOC = " & sinLineas.NumDoc, Cs())
                                                           ' The second invoice is created afterwards in the
                                                           ' same series, so both fall within the one-day
                                                           ' range.
                                                           c = SinfCoreVariantsTests.Factura(mostrada)
                                                           DirectCast(Miembro(f, "FhaInicial"), DevExpress.XtraEditors.DateEdit).DateTime = c.Fecha
                                                           DirectCast(Miembro(f, "FhaFinal"), DevExpress.XtraEditors.DateEdit).DateTime = c.Fecha
                                                           DirectCast(Miembro(f, "btnViewInvoices"), DevExpress.XtraBars.BarItem).PerformClick()
                                                           filas = DirectCast(DirectCast(Miembro(f, "GridControl1"), DevExpress.XtraGrid.GridControl).DataSource, DataTable)
                                                           If filas IsNot Nothing Then DirectCast(Miembro(f, "btnProcess"), DevExpress.XtraBars.BarItem).PerformClick()
                                                       End Sub)
        Assert.True(filas IsNot Nothing, mostrada & ": " & String.Join(" | ", mensajes))
        ' The invoice without lines is refused on its row and nothing of it is saved; the run goes on to the next invoice.
        Dim fila = filas.Rows.Cast(Of DataRow)().Single(Function(r) CInt(r("FolioNumber")) = sinLineas.Folio)
        Assert.Equal("Factura no tiene productos", fila("Mensaje").ToString())
        ' The row's import status is false for the refused invoice.
        Assert.False(CBool(fila("EstatusImportacion")))
        ' No journal line may reference that invoice. The pattern is the series joined to the
        ' folio followed by a space, so series S with folio 12 gives '%/S12 %', and the space
        ' keeps folio 120 from matching.
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM ePoliza WHERE ReferenciaMovto LIKE '%/" & mostrada & sinLineas.Folio & " %' AND num_doc > 0")))
        fila = filas.Rows.Cast(Of DataRow)().Single(Function(r) CInt(r("FolioNumber")) = c.Folio)
        ' The invoice after the refused one is still posted in the same run.
        Assert.StartsWith("<SI> Importada Folio: ", fila("Mensaje").ToString())
    End Sub

End Class
