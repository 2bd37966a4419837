Imports System.Reflection
Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.Sinf.Classes
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>The CxP jobs as the ribbon starts them: the cheque form (CXP#4), documents to pay (1251, 1252), cheque generation
''' (1254), the DIOT file (GENDIOT), another project's purchases (CXP#9) and the CONTPAQ entries file (POLIZACONTPAQ).</summary>
Public Class CxpJobsTests

    ''' <summary>
    ''' Runs a query on the test connection string Cs() and returns its table.
    ''' </summary>
    Private Shared Function Table(sql As String) As DataTable
        Return SqlHelper.ExecuteDatatable(sql, Cs())
    End Function

    ''' <summary>Answers a save-file dialog with the given path.</summary>
    Private Shared Sub Guarda(f As Form, ruta As String)
        ' The editable, visible drop-down combo is taken as the file-name box. The button is
        ' matched in English or Spanish.
        Controles(f).OfType(Of ComboBox)().First(Function(c) c.Visible AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = ruta
        Controles(f).OfType(Of Button)().First(Function(b) b.Text = "Save" OrElse b.Text = "Guardar").PerformClick()
    End Sub

    ''' <summary>
    ''' Like the CxC tests' set-up, plus the CxP structure call.
    ''' </summary>
    Private Shared Sub Install()
        Database.SignIn()
        Call New CLS_ChkSINFbal().ExecuteAssemblyBookStructure()
        Call New CLS_ChkCxCBAL().ExecuteAssemblyBookStructure()
        Call New CLS_ChkCxP_BAL().ExecuteAssemblyBookStructure()
    End Sub

    ''' <summary>A supplier with its RFC, paid from a new checkbook (last cheque 100), with two invoices (1: 1,160, 2: 2,320) whose
    ''' VAT (160 per 1,000) is charged to the VAT-to-credit account: {supplier account, bank account, RFC, first invoice}.</summary>
    Private Shared Function Proveedor(ivaPorAcreditar As String) As String()
        ' With n = 123456 the accounts are 201123456 and 102123456, the RFC is PRO123456A1, and
        ' the invoices are 1234561 and 1234562.
        Dim n = New Random().Next(100000, 999999)
        Dim cuenta = "201" & n, banco = "102" & n, rfc = "PRO" & n & "A1"
        Insert("eCuentaContable", "CveCtaContable", cuenta, "Descripcion", "PROVEEDOR " & n, "NivelSum", 8, "TipoCuenta", "2", "CategoriaCuenta", "C")
        Insert("eCuentaContable", "CveCtaContable", banco, "Descripcion", "BANCO " & n, "NivelSum", 8, "TipoCuenta", "1", "CategoriaCuenta", "B")
        ' The checkbook is registered on the new bank account with FolChe20 set to 100.
        Insert("cxpTab20", "CveCon20", banco, "NomBan20", "BANCO " & n, "NumCta20", "0001" & n, "FolChe20", 100, "CveBusqDefault", "CHE", "esTransferencia", "0")
        Dim id = Insert("eSupplier", "CveCtaContable", cuenta, "RazonSocial", "PROVEEDOR " & n, "RFC", rfc, "cxpFormaPago", banco)
        For f = 1 To 2
            ' For invoice f the supplier is credited 1160·f and the VAT-to-credit account charged
            ' 160·f, so invoice 2 gives 2320 and 320.
            For Each l In {New Object() {cuenta, 0, 1160 * f}, New Object() {ivaPorAcreditar, 160 * f, 0}}
                Insert("ePoliza", "CveCtaContable", l(0), "NumReferencia", n * 10 + f, "Cargo", l(1), "Credito", l(2), "INV_IdSupplier", id, "FechaPoliza", #3/10/2024#,
                       "FechaDocumento", #3/1/2024#, "NumPoliza", 1, "FolioPoliza", 9001, "ReferenciaMovto", "FACTURA " & f)
            Next
        Next
        ' The first invoice number is n·10 + 1; the tests get the second by adding 1.
        Return {cuenta, banco, rfc, (n * 10 + 1).ToString}
    End Function

    ''' <summary>Runs the body with VAT on payable cheques on the given accounts, then puts the general configuration back.</summary>
    Private Shared Sub ConIva(porAcreditar As String, acreditable As String, cuerpo As Action)
        ' The three settings are kept as text so they can be written back by the same UPDATE.
        Dim antes = Table("SELECT AfectaIVAenChequesCxP, CveCtaIvaXacreeditar, CveCtaIvaXacreeditable FROM eConfigGral WHERE num_doc > 0").Rows(0).ItemArray.Select(Function(v) v.ToString()).ToArray()
        Dim pon = Sub(v() As String) Scalar(String.Format("UPDATE eConfigGral SET AfectaIVAenChequesCxP = '{0}', CveCtaIvaXacreeditar = '{1}', CveCtaIvaXacreeditable = '{2}' WHERE num_doc > 0", v(0), v(1), v(2)))
        ' The body runs with the switch on; the Finally block restores the saved values even if
        ' the body throws.
        pon({"S", porAcreditar, acreditable})
        Try
            cuerpo()
        Finally
            pon(antes)
        End Try
    End Sub

    ''' <summary>Lines of a cheque's voucher (cxpDB00PO14) as account:charge:credit, sorted.</summary>
    Private Shared Function Lineas(folio As Object) As String()
        ' The table name comes from GetHeaderTableName. Lines are sorted so the comparison does
        ' not depend on row order, and CDbl turns the amounts into numbers, so 1160 appears
        ' without decimals.
        Return Table("SELECT CveCon14, SalCar14, SalCre14 FROM " & LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName("cxpDB00PO14") &
                     " WHERE Folio14 = " & folio.ToString & " AND num_doc > 0").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(":", r(0), CDbl(r(1)), CDbl(r(2)))).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub ChequeForm_CXP4_IsForm02_ItsFirstLineIsAdded_AndItIsPostedWithItsVat()
        Install()
        ' x receives the VAT-to-credit charges; a is the creditable VAT account.
        Dim x = Cuenta("118"), a = Cuenta("119")
        Dim p = Proveedor(x)
        Dim id = New CLS_ChequerasBAL().GetChequeraInfo(p(1)).Id
        ' Starts at −1 so the assertion fails if the cheque form never opened.
        Dim lineas As Integer = -1
        ConIva(x, a, Sub() Dialogos.Ejecuta("CXP#4", Sub(f)
                                                          ' Forms other than frmChequesEmision02 are left
                                                          ' alone.
                                                          If Not TypeOf f Is LORVAVEX.MINETRA.Sinf.frmChequesEmision02 Then Return
                                                          Dim T = Function(n As String) DirectCast(Miembro(f, n), TextBox)
                                                          ' The checkbook id travels in the text box's Tag
                                                          ' next to the bank account.
                                                          T("ChequeraTextBox").Text = p(1) : T("ChequeraTextBox").Tag = id
                                                          T("CveCuentaTextBox").Text = p(0) : T("FacturaTextBox").Text = p(3)
                                                          T("CantidadPagoTextBox").Text = "1160" : T("IVAacreeditableTextBox").Text = "160"
                                                          DirectCast(Miembro(f, "btnAceptt"), Button).PerformClick()
                                                          ' Counts the grid lines after the first Aceptar and
                                                          ' before saving.
                                                          lineas = DirectCast(Miembro(f, "GridView"), DevExpress.XtraGrid.Views.Grid.GridView).RowCount
                                                          DirectCast(Miembro(f, "GuardaryContabilizarBarButtonItem"), DevExpress.XtraBars.BarButtonItem).PerformClick()
                                                          DirectCast(Miembro(f, "AceptaFechaPolizaSimpleButton"), Button).PerformClick()
                                                      End Sub, id.ToString, p(1), "0"))
        Assert.Equal(1, lineas)
        ' The cheque is found by its beneficiary, the supplier account, and its FolioPoliza leads
        ' to the journal rows.
        Dim poliza = Table("SELECT FolioPoliza FROM cxpDB00PT18 WHERE CveBen18 = '" & p(0) & "' AND num_doc > 0").Rows(0)(0)
        Dim asiento = Table("SELECT CveCtaContable, Cargo, Credito FROM ePoliza WHERE FolioPoliza = " & poliza.ToString & " AND CveCtaContable IN ('" & String.Join("','", p(0), p(1), x, a) & "') AND num_doc > 0")
        ' Expected journal lines: the supplier charged 1160, the bank credited 1160, and 160 moved
        ' from x to a.
        Assert.Equal({a & ":160:0", p(1) & ":0:1160", p(0) & ":1160:0", x & ":0:160"}.OrderBy(Function(s) s),
                     asiento.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(":", r(0), CDbl(r(1)), CDbl(r(2)))).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub ChequeForm_CXP4_SortedGrid_EditsAndDeletesTheFocusedLine()
        Install()
        Dim p = Proveedor(Cuenta("118"))
        Dim id = New CLS_ChequerasBAL().GetChequeraInfo(p(1)).Id
        ' segunda is the supplier's second invoice (first + 1).
        Dim segunda = CStr(CLng(p(3)) + 1), cargada As String = Nothing, lineas As String() = Nothing, quedan As String() = Nothing
        Dialogos.Ejecuta("CXP#4", Sub(f)
                                      If Not TypeOf f Is LORVAVEX.MINETRA.Sinf.frmChequesEmision02 Then Return
                                      Dim T = Function(n As String) DirectCast(Miembro(f, n), TextBox)
                                      Dim v = DirectCast(Miembro(f, "GridView"), DevExpress.XtraGrid.Views.Grid.GridView)
                                      T("ChequeraTextBox").Text = p(1) : T("ChequeraTextBox").Tag = id
                                      ' The second invoice is added before the first, so in the
                                      ' table the first invoice is the second row.
                                      For Each l In {({segunda, "2320", "320"}), ({p(3), "1160", "160"})}
                                          T("CveCuentaTextBox").Text = p(0) : T("FacturaTextBox").Text = l(0)
                                          T("CantidadPagoTextBox").Text = l(1) : T("IVAacreeditableTextBox").Text = l(2)
                                          DirectCast(Miembro(f, "btnAceptt"), Button).PerformClick()
                                      Next
                                      ' Grouped by amount, the first invoice (the table's second line) comes first.
                                      v.Columns("CantPagarProv").Group()
                                      v.FocusedRowHandle = 0
                                      ' Edit must load the focused visible row, so cargada is
                                      ' expected to be the first invoice, not table row 0.
                                      DirectCast(Miembro(f, "btnEdit"), Button).PerformClick()
                                      cargada = T("FacturaTextBox").Text
                                      T("CantidadPagoTextBox").Text = "1000"
                                      DirectCast(Miembro(f, "btnAceptt"), Button).PerformClick()
                                      ' Read in table order, the edit changed the first invoice in
                                      ' place to 1000 and left 2320 on the second.
                                      lineas = DirectCast(v.DataSource, DataTable).Rows.Cast(Of DataRow)().Select(Function(r) r("NumFactura").ToString & ":" & CDbl(r("CantPagarProv"))).ToArray()
                                      ' Still in amount order (1000, 2320): the second invoice is deleted.
                                      v.FocusedRowHandle = 1
                                      ' Visible row 1 is the 2320 line, so the second invoice is
                                      ' removed and only the first remains.
                                      DirectCast(Miembro(f, "btnDelete"), Button).PerformClick()
                                      quedan = Enumerable.Range(0, v.RowCount).Select(Function(i) v.GetDataRow(i)("NumFactura").ToString).ToArray()
                                  End Sub, id.ToString, p(1), "0")
        Assert.Equal(p(3), cargada)
        Assert.Equal({segunda & ":2320", p(3) & ":1000"}, lineas)
        Assert.Equal({p(3)}, quedan)
    End Sub

    <Fact>
    Public Sub DocumentsToPay_1251_CarryTheRfc_1252_UnselectsOne_1254_GivesEachChequeItsOwnDocumentAndVat()
        Install()
        Dim x = Cuenta("118"), a = Cuenta("119")
        ConIva(x, a, Sub()
                         Dim bal As New CLS_GenDoctosPagoBAL()
                         ' Clears the documents table first, so the counts below see only this
                         ' test's documents.
                         bal.BorraDocumentosTab17()
                         ' Two suppliers with two invoices each give four documents.
                         Dim ps = {Proveedor(x), Proveedor(x)}
                         For Each p In ps
                             Dialogos.Ejecuta("1251", Sub(f)
                                                          DirectCast(Campo(f, "Cuenta"), TextBox).Text = p(0)
                                                          ' The cut-off of 31 March 2024 comes after the
                                                          ' invoices' 1 March document date.
                                                          DirectCast(Campo(f, "Corte"), DevExpress.XtraEditors.DateEdit).DateTime = #3/31/2024#
                                                          Pulsa(f, "Cargar facturas")
                                                          Pulsa(f, "Generar documentos")
                                                      End Sub)
                         Next
                         Dim rfcs = bal.GetDocumentosTab17().Rows.Cast(Of DataRow)().Select(Function(r) r("CveCon17").ToString & ":" & r("RFCSupplier").ToString).OrderBy(Function(s) s)
                         ' Each supplier account must appear twice, both times with its own RFC.
                         Assert.Equal(ps.SelectMany(Function(p) {p(0) & ":" & p(2), p(0) & ":" & p(2)}).OrderBy(Function(s) s), rfcs)

                         ' 1252: all four selected, then the second invoice of the second supplier taken out again.
                         Dim quitada = CStr(CLng(ps(1)(3)) + 1)
                         Dialogos.Ejecuta("1252", Sub(f)
                                                      Dim v = DirectCast(Controles(f).OfType(Of DevExpress.XtraGrid.GridControl)().First().MainView, DevExpress.XtraGrid.Views.Grid.GridView)
                                                      ' Toggles row 0 until the view is empty, so the loop
                                                      ' ends only if a toggled row leaves this view.
                                                      Do While v.RowCount > 0
                                                          v.FocusedRowHandle = 0
                                                          Pulsa(f, "Seleccionar / quitar")
                                                      Loop
                                                      Pulsa(f, "Seleccionados")
                                                      Dim t = DirectCast(v.DataSource, DataTable)
                                                      ' In the selected list, focuses the second
                                                      ' supplier's second invoice by NumRes17 and toggles
                                                      ' it out.
                                                      v.FocusedRowHandle = t.Rows.IndexOf(t.Rows.Cast(Of DataRow)().First(Function(r) r("NumRes17").ToString = quitada))
                                                      Pulsa(f, "Seleccionar / quitar")
                                                  End Sub)
                         Assert.Equal({quitada}, bal.GetDocumentosTab17_NoSeleccionados().Rows.Cast(Of DataRow)().Select(Function(r) r("NumRes17").ToString))

                         ' 1254: three cheques, each with its own invoice, amount, VAT and RFC.
                         Dialogos.Ejecuta("1254", Nothing)
                         Dim cheques = Table("SELECT num_doc, CveBen18, CveBan18, NumFactura, Import18, RFCSupplier FROM cxpDB00PT18 WHERE CveBen18 IN ('" & ps(0)(0) & "','" & ps(1)(0) & "') AND num_doc > 0").Rows.Cast(Of DataRow)().ToList()
                         ' Four documents less the one taken out leave three cheques.
                         Assert.Equal(3, cheques.Count)
                         For Each c In cheques
                             Dim p = ps.First(Function(s) s(0) = c("CveBen18").ToString)
                             ' VAT is 160 per 1160, so 1160 gives 160 and 2320 gives 320.
                             Dim importe = CDbl(c("Import18")), iva = importe / 1160 * 160
                             ' A cheque for the first invoice must be 1160; for the second, 2320.
                             Assert.Equal(If(CLng(c("NumFactura")) = CLng(p(3)), 1160.0, 2320.0), importe)
                             Assert.Equal(p(2), c("RFCSupplier").ToString)
                             Assert.Equal({a & ":" & iva & ":0", p(1) & ":0:" & importe, p(0) & ":" & importe & ":0", x & ":0:" & iva}.OrderBy(Function(s) s), Lineas(c("num_doc")))
                         Next
                     End Sub)
    End Sub

    <Fact>
    Public Sub DiotFile_GENDIOT_HasTheSupplierRfcAndAmountOfTheCashedCheques_NotTheOnesInTransit()
        Install()
        Dim p = Proveedor(Cuenta("118"))
        ' The DIOT month and year are read from the process variables, and the cheques are posted
        ' in that month.
        Dim mes = CInt(Scalar("SELECT NumeroValue FROM dbProjectVariable WHERE Name = 'MesProceso'"))
        Dim anio = CInt(Scalar("SELECT NumeroValue FROM dbProjectVariable WHERE Name = 'AnioProceso'"))
        Dim info = New CLS_ChequerasBAL().GetChequeraInfo(p(1))
        Dim conta As New CLS_ImprimeContabilizChequeBAL()
        ' Two posted cheques to the supplier: 500 cashed (CXP#6), 700 still in transit.
        Dim folios = {500, 700}.Select(Function(m)
                                            Assert.True(New CLS_GeneracChequesBAL().EmisionCheque(p(1), info.Id.ToString, "0", "8", p(0), "CHE", "", CLng(p(3)), m, 0, "REF", 0, p(2), "PROVEEDOR", "BANCO", Nothing, ""))
                                            ' The new cheque is found by checkbook and amount. The
                                            ' distinct amounts, 500 and 700, keep the two lookups
                                            ' apart.
                                            Dim folio = CInt(conta.GetChequesSinContabilizarDeChequeraByVal(p(1), info.Id, m, 8))
                                            ' 100 + m \ 100 gives 105 and 107. Both cheques are
                                            ' posted on the 7th of the process month.
                                            conta.ContabilizaCheque(folio, 100 + m \ 100, New Date(anio, mes, 7), False)
                                            Return folio
                                        End Function).ToArray()
        ' Only the 500 cheque is marked as cashed; the 700 one stays in transit.
        conta.CambiaStatusCheque_EfectivamenteCobradoTransito(folios(0), "S")
        ' A unique temporary path keeps runs from reading each other's files.
        Dim archivo = IO.Path.Combine(IO.Path.GetTempPath(), "DIOT" & Guid.NewGuid().ToString("N") & ".txt")
        Dialogos.Ejecuta("GENDIOT", Sub(f)
                                        If TypeOf f Is LORVAVEX.MINETRA.Sinf.frmGeneraArchivoDIOT Then
                                            DirectCast(Campo(f, "MesEdit"), NumericUpDown).Value = mes
                                            DirectCast(Campo(f, "AnioEdit"), NumericUpDown).Value = anio
                                            Pulsa(f, "Generar archivo")
                                        ElseIf f.Text = "Save As" Then
                                            Guarda(f, archivo)
                                        End If
                                    End Sub)
        ' The only line with the supplier's RFC or ending in "|700" must be the 500 line, so the
        ' cheque in transit is left out.
        Assert.Equal({"04|85|" & p(2) & "|||||500"}, IO.File.ReadAllLines(archivo).Where(Function(l) l.Contains(p(2)) OrElse l.EndsWith("|700")))
        ' Only the cashed cheque is marked as reported.
        Assert.Equal({"S", ""}, folios.Select(Function(n) Scalar("SELECT ReportadoDIOT FROM cxpDB00PT18 WHERE num_doc = " & n).ToString))
    End Sub

    <Fact>
    Public Sub PurchasesOfAnotherProject_CXP9_LoadingAnEntryStopsAtTheLicenceRefusal()
        Install()
        Using d As New Dialogos
            ' Waits up to 30 seconds, pumping messages with DoEvents, until a message starting
            ' "LoadDataSource" has been captured.
            d.AlAbrir = Sub(f)
                            ' The entry's lines load as the form opens, for the month shown ("Enero").
                            Dim reloj = Stopwatch.StartNew()
                            Do While Not d.Mensajes.Any(Function(m) m.StartsWith("LoadDataSource")) AndAlso reloj.ElapsedMilliseconds < 30000
                                Application.DoEvents()
                                Threading.Thread.Sleep(20)
                            Loop
                        End Sub
            ' Starts CXP#9 directly with parameter "5" instead of going through Ejecuta.
            Dim o As New CLS_MenuOption("CXP#9")
            o.ParameterList.Add("5")
            o.PerformOption()
            ' Exactly one LoadDataSource message is expected, and it must carry the licensing
            ' refusal text.
            Assert.Contains("servicio de licencias", d.Mensajes.Single(Function(m) m.StartsWith("LoadDataSource")))
        End Using
    End Sub

    <Fact>
    Public Sub ContpaqFile_POLIZACONTPAQ_WritesTheMonthsEntriesFromTheJournal()
        Install()
        Dim c1 = Cuenta("601"), c2 = Cuenta("102")
        ' The folio lies in 700000..799998, and the two balanced lines of 250 share it.
        Dim folio = New Random().Next(700000, 799999)
        For Each l In {New Object() {c1, 250, 0}, New Object() {c2, 0, 250}}
            Insert("ePoliza", "FolioPoliza", folio, "NumPoliza", 5, "FechaPoliza", #2/5/2003#, "AnioProceso", 2003, "MesProceso", 2, "CveCtaContable", l(0),
                   "Cargo", l(1), "Credito", l(2), "ReferenciaMovto", "GASTO")
        Next
        Dim archivo = IO.Path.Combine(IO.Path.GetTempPath(), "Polizas" & Guid.NewGuid().ToString("N") & ".txt")
        Dialogos.Ejecuta("POLIZACONTPAQ", Sub(f)
                                              If TypeOf f Is LORVAVEX.MINETRA.Sinf.frmGeneraPolizaContpaq Then
                                                  DirectCast(Campo(f, "AnioEdit"), NumericUpDown).Value = 2003
                                                  ' Another month loaded first: the file holds the month on the screen when Generar is pressed.
                                                  DirectCast(Campo(f, "MesEdit"), NumericUpDown).Value = 3
                                                  Pulsa(f, "Cargar")
                                                  DirectCast(Campo(f, "MesEdit"), NumericUpDown).Value = 2
                                                  Pulsa(f, "Generar archivo")
                                              ElseIf f.Text = "Save As" Then
                                                  Guarda(f, archivo)
                                              End If
                                          End Sub)
        Dim texto = IO.File.ReadAllLines(archivo)
        ' The entry header carries the date as yyyyMMdd followed by the folio.
        Dim i = Array.IndexOf(texto, "P 20030205 3 " & folio)
        Assert.True(i >= 0)
        ' The two movement lines follow the header: c1, the charge, marked 0, and c2, the credit,
        ' marked 1, each with 250.00.
        Assert.Equal({"M " & c1 & " GASTO 0 250.00 GASTO", "M " & c2 & " GASTO 1 250.00 GASTO"}, texto.Skip(i + 1).Take(2))
    End Sub

End Class
