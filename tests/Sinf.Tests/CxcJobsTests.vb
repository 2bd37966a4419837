Imports System.Reflection
Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>Receivable jobs started as the ribbon starts them: the automatic client accounts (PB, SOLBENO_PB), customer
''' payments (PE, PAGOS_CXC) and the invoice interfaces (INTERFASE, INTERFASE_VALIDANET).</summary>
Public Class CxcJobsTests

    Private Shared Function Tabla(sql As String) As String()
        ' Flattens each row into "a:b:c". Double values print with at most two decimals and other
        ' values are trimmed, so 150.0 becomes "150" and DBNull becomes "".
        Return SqlHelper.ExecuteDatatable(sql, Cs()).Rows.Cast(Of DataRow)().Select(Function(r) String.Join(":", r.ItemArray.Select(Function(v) If(TypeOf v Is Double, CDbl(v).ToString("0.##"), v.ToString().Trim())))).ToArray()
    End Function

    Private Shared Sub Pulsa(f As Form, texto As String)
        ' Clicks the first Button whose caption is exactly texto. When none matches, the
        ' null-conditional call does nothing, and the failure only shows up in later assertions.
        Controles(f).OfType(Of Button)().FirstOrDefault(Function(b) b.Text = texto)?.PerformClick()
    End Sub

    Private Shared Function Vista(f As Form) As DevExpress.XtraGrid.Views.Grid.GridView
        ' Takes the first grid control on the form and casts its main view to a GridView; this
        ' throws when the form has no grid.
        Return DirectCast(Controles(f).OfType(Of DevExpress.XtraGrid.GridControl)().First().MainView, DevExpress.XtraGrid.Views.Grid.GridView)
    End Function

    ''' <summary>A level-1 (major) account with a free numeric key, and two clients without an account.</summary>
    Private Shared Function Mayor(ByRef clientes As Integer()) As String
        Database.SignIn()
        ' Both installers run before any row is inserted below.
        Call New CLS_ChkSINFbal().ExecuteAssemblyBookStructure()
        Call New CLS_ChkCxCBAL().ExecuteAssemblyBookStructure()
        ' The key is "9", then eight random digits, then "0", ten digits in all, such as
        ' 9123456780. Ending in 0 leaves cve + 1, cve + 2 and so on as the sub-account keys the
        ' tests expect. Seeding from a new Guid's hash keeps keys apart between runs.
        Dim cve = "9" & New Random(Guid.NewGuid().GetHashCode()).Next(10000000, 99999999) & "0"
        Insert("eCuentaContable", "CveCtaContable", cve, "Descripcion", "CLIENTES " & cve, "NivelSum", 1, "TipoCuenta", "1")
        ' Each client gets a random eleven-character RFC. The values Insert returns are used below
        ' as the clients' num_doc.
        clientes = {1, 2}.Select(Function(i) Insert("eClient", "RFC", "C" & Guid.NewGuid().ToString("N").Substring(0, 11).ToUpper(), "RazonSocial", "CLIENTE " & i & " " & cve, "NombreComercial", "C" & i)).ToArray()
        Return cve
    End Function

    ''' <summary>Checks the clients in the automatic-account panel of the screen, picks the major account and saves.</summary>
    Private Shared Function AltaEnPantalla(f As Form, cve As String, clientes As Integer()) As String()
        Dim panel = Miembro(f, "CtrL_ClientesCtaAltaAutomatica1")
        ' The private field "Mayor" is read by reflection, so renaming it in the panel makes
        ' GetField return Nothing and the test fail here.
        Dim combo = DirectCast(panel.GetType().GetField("Mayor", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(panel), DevExpress.XtraEditors.ComboBoxEdit)
        ' The combo's items are captured before the key is typed, so the returned list shows what
        ' the picker offered.
        Dim lista = combo.Properties.Items.Cast(Of Object)().Select(Function(x) x.ToString()).ToArray()
        combo.Text = cve
        Dim datos = DirectCast(DirectCast(Controles(DirectCast(panel, Control)).OfType(Of DevExpress.XtraGrid.GridControl)().First().DataSource, DataTable), DataTable)
        ' Clients are checked in the panel grid's own DataTable, matched by num_doc against the
        ' ids from Mayor.
        For Each r In datos.Rows.Cast(Of DataRow)().Where(Function(x) clientes.Contains(CInt(x("num_doc"))))
            r("Alta") = True
        Next
        ' Saving goes through the form's bar button member "btnAceptar" rather than a visible
        ' Button.
        DirectCast(Miembro(f, "btnAceptar"), DevExpress.XtraBars.BarButtonItem).PerformClick()
        Return lista
    End Function

    <Fact>
    Public Sub PB_MajorAccountPicker_ListsTheLevelOneAccounts_AndTheCheckedClientsGetSubAccounts()
        Dim clientes As Integer() = Nothing
        Dim cve = Mayor(clientes)
        Dim lista As String() = Nothing
        ' lista is assigned inside the callback, and the assertions read it after Ejecuta returns.
        Dim mensajes = Dialogos.Ejecuta("PB", Sub(f) lista = AltaEnPantalla(f, cve, clientes))
        Assert.Contains(cve, lista)
        Assert.Equal("Cuentas dadas de alta: 2", mensajes.Last())
        ' The PA picker (frmCtaMayorAltaAutomatica) lists them as well.
        Using d As New Dialogos With {.AlAbrir = Sub(f) lista = DirectCast(Miembro(f, "Tabla"), DataTable).Rows.Cast(Of DataRow)().Select(Function(r) r("CveCtaContable").ToString().Trim()).ToArray()}
            Call New LORVAVEX.MINETRA.Sinf.frmCtaMayorAltaAutomatica().ShowDialog()
        End Using
        Assert.Contains(cve, lista)
        ' Ordered by num_doc, the first client gets cve + 1 and the second cve + 2, both with
        ' parent cve. For example, cve 9123456780 expects "9123456781:9123456780" and
        ' "9123456782:9123456780". CDec keeps the ten-digit arithmetic exact.
        Assert.Equal({(CDec(cve) + 1).ToString() & ":" & cve, (CDec(cve) + 2).ToString() & ":" & cve},
                     Tabla("SELECT c.CveCtaContable, a.CveCuentaPadre FROM eClient c JOIN eCuentaContable a ON a.CveCtaContable = c.CveCtaContable AND a.num_doc > 0 WHERE c.num_doc IN (" & String.Join(",", clientes) & ") ORDER BY c.num_doc"))
    End Sub

    <Fact>
    Public Sub PB_CountsTheAccountsCreated_AndShowsTheRefusal()
        Dim clientes As Integer() = Nothing
        Dim cve = Mayor(clientes)
        Dim tomada = (CDec(cve) + 2).ToString()
        ' cve + 2 is already taken by an unrelated account with an empty parent, so the second
        ' client's next key is occupied.
        Insert("eCuentaContable", "CveCtaContable", tomada, "Descripcion", "OTRA", "NivelSum", 8, "TipoCuenta", "1", "CveCuentaPadre", "")
        Dim mensajes = Dialogos.Ejecuta("PB", Sub(f) AltaEnPantalla(f, cve, clientes))
        ' The first client still gets cve + 1. The message counts 1 account and names the refused
        ' client by its NombreComercial "C2".
        Assert.Equal("Cuentas dadas de alta: 1" & vbCrLf & "C2: la cuenta no pudo ser dada de alta.", mensajes.Last())
    End Sub

    ''' <summary>Picks the major account in the PA picker (frmCtaMayorAltaAutomatica) and accepts it.</summary>
    Private Shared Sub EligeMayor(f As Form, cve As String)
        Dim tabla = DirectCast(Miembro(f, "Tabla"), DataTable), v = Vista(f)
        ' The row index found by Select is turned into a grid handle and focused. Select returns
        ' an empty array when the key is absent, and (0) then throws.
        v.FocusedRowHandle = v.GetRowHandle(tabla.Rows.IndexOf(tabla.Select("CveCtaContable = '" & cve & "'")(0)))
        Pulsa(f, "Aceptar")
    End Sub

    ''' <summary>PA's or SOLBENO_PA's step for one client, called as PerformOption calls it (both options then end the
    ''' program), with the major account cve picked; the last message it showed.</summary>
    Private Shared Function AltaDeCliente(paso As String, cve As String, cliente As Integer) As String
        Using d As New Dialogos With {.AlAbrir = Sub(f) EligeMayor(f, cve)}
            ' The private step is invoked by reflection with ("C", client), so the method name
            ' must match exactly, including the accented "á".
            GetType(LORVAVEX.MINETRA.Sinf.Classes.CLS_MenuOption).GetMethod(paso, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(New LORVAVEX.MINETRA.Sinf.Classes.CLS_MenuOption("PA"), {"C", cliente})
            ' The last collected message is read before d is disposed.
            Return d.Mensajes.Last()
        End Using
    End Function

    <Fact>
    Public Sub PA_And_SOLBENO_PA_CreateTheNextAccount_AndRefuseAKeyTakenElsewhere()
        Const Refusal = "La Cuenta no pudo ser dada de alta; favor de dar de alta manual en el Catálogo de Cuentas."
        Dim clientes As Integer() = Nothing
        Dim cve = Mayor(clientes)
        Assert.Equal("Proceso de Alta efectuada correctamente.", AltaDeCliente("Execute_CuentaContableAutomático", cve, clientes(0)))
        ' With cve + 2 taken elsewhere, the second client's PA run must be refused.
        Insert("eCuentaContable", "CveCtaContable", (CDec(cve) + 2).ToString(), "Descripcion", "OTRA", "NivelSum", 8, "TipoCuenta", "1", "CveCuentaPadre", "")
        Assert.Equal(Refusal, AltaDeCliente("Execute_CuentaContableAutomático", cve, clientes(1)))
        ' SOLBENO_PA with a "Moneda Extranjera" major:
        ' the USD account and its complementary account (key + 1000000), then the next USD key taken elsewhere.
        SinfCoreVariantsTests.Campos("eClient", "ValidaCtaContable", "CtaMonedaExtran", "CtaComplementar")
        ' With cve 9123456780, usd is 9123456790 and comp is 9123456790 + 1000000 = 9124456790.
        Dim usd = (CDec(cve) + 10).ToString(), comp = (CDec(usd) + 1000000).ToString()
        Insert("eCuentaContable", "CveCtaContable", usd, "Descripcion", "Moneda Extranjera", "NivelSum", 1, "TipoCuenta", "1")
        Insert("eCuentaContable", "CveCtaContable", comp, "Descripcion", "COMPLEMENTARIA", "NivelSum", 1, "TipoCuenta", "1")
        Dim tercero = Insert("eClient", "RFC", "C" & Guid.NewGuid().ToString("N").Substring(0, 11).ToUpper(), "RazonSocial", "CLIENTE 3 " & cve, "NombreComercial", "C3")
        clientes = {clientes(0), clientes(1), tercero}
        ' All three clients get ValidaCtaContable 'True' before the SOLBENO_PA runs.
        SqlHelper.ExecuteNonQuery("UPDATE eClient SET ValidaCtaContable = 'True' WHERE num_doc IN (" & String.Join(",", clientes) & ")", Cs())
        Assert.Equal("Proceso de Alta efectuada correctamente.", AltaDeCliente("Execute_SOLBENO_CuentaContableAutomático", usd, clientes(1)))
        Insert("eCuentaContable", "CveCtaContable", (CDec(usd) + 2).ToString(), "Descripcion", "OTRA", "NivelSum", 8, "TipoCuenta", "1", "CveCuentaPadre", "")
        Assert.Equal(Refusal, AltaDeCliente("Execute_SOLBENO_CuentaContableAutomático", usd, tercero))
        ' Ordered by num_doc: client 1 keeps only its PA key cve + 1. Client 2, refused earlier
        ' under PA, has no peso key but USD usd + 1 and complementary comp + 1. Client 3 was
        ' refused and has no keys at all.
        Assert.Equal({(CDec(cve) + 1).ToString() & "::", ":" & (CDec(usd) + 1).ToString() & ":" & (CDec(comp) + 1).ToString(), "::"},
                     Tabla("SELECT ISNULL(CveCtaContable, ''), ISNULL(CtaMonedaExtran, ''), ISNULL(CtaComplementar, '') FROM eClient WHERE num_doc IN (" & String.Join(",", clientes) & ") ORDER BY num_doc"))
        ' Only client 2's two sub-accounts hang under the USD and complementary majors; the
        ' refused third client created none.
        Assert.Equal("2", Scalar("SELECT COUNT(*) FROM eCuentaContable WHERE CveCuentaPadre IN ('" & usd & "', '" & comp & "') AND num_doc > 0").ToString())
    End Sub

    <Fact>
    Public Sub SOLBENO_PB_GivesEachClientItsOwnAccount_AndNoKeyWhenTheAccountIsRefused()
        Dim clientes As Integer() = Nothing
        Dim cve = Mayor(clientes)
        Dim primera = (CDec(cve) + 1).ToString()
        ' cve + 1 already belongs to a child of cve, so numbering continues past it instead of
        ' refusing, unlike a key with an empty parent.
        Insert("eCuentaContable", "CveCtaContable", primera, "Descripcion", "CLIENTE ANTERIOR", "NivelSum", 8, "TipoCuenta", "1", "CveCuentaPadre", cve)
        Dialogos.Ejecuta("SOLBENO_PB", Sub(f) AltaEnPantalla(f, cve, clientes))
        ' With cve + 1 taken by the earlier child, the two clients receive cve + 2 and cve + 3.
        Assert.Equal({(CDec(cve) + 2).ToString() & ":" & cve, (CDec(cve) + 3).ToString() & ":" & cve},
                     Tabla("SELECT c.CveCtaContable, a.CveCuentaPadre FROM eClient c JOIN eCuentaContable a ON a.CveCtaContable = c.CveCtaContable AND a.num_doc > 0 WHERE c.num_doc IN (" & String.Join(",", clientes) & ") ORDER BY c.num_doc"))
        ' The next key already taken elsewhere in the catalogue: the account is refused and the client keeps no key.
        Insert("eCuentaContable", "CveCtaContable", (CDec(cve) + 4).ToString(), "Descripcion", "OTRA", "NivelSum", 8, "TipoCuenta", "1", "CveCuentaPadre", "")
        Dim tercero = Insert("eClient", "RFC", "C" & Guid.NewGuid().ToString("N").Substring(0, 11).ToUpper(), "RazonSocial", "CLIENTE 3 " & cve, "NombreComercial", "C3")
        Dialogos.Ejecuta("SOLBENO_PB", Sub(f) AltaEnPantalla(f, cve, {tercero}))
        ' cve + 4 is taken with an empty parent, so the third client is refused and its
        ' CveCtaContable stays empty.
        Assert.Equal("", Convert.ToString(Scalar("SELECT ISNULL(CveCtaContable, '') FROM eClient WHERE num_doc = " & tercero)).Trim())
    End Sub

    ''' <summary>Installers, the journal configuration and a client account with two open invoices (manual entries).</summary>
    Private Shared Function DosFacturas(ByRef banco As String) As String
        Database.SignIn()
        Call New CLS_ChkSINFbal().ExecuteAssemblyBookStructure()
        Call New CLS_ChkCxCBAL().ExecuteAssemblyBookStructure()
        Call New CLS_ConfigGralBAL().InsertaRegistrosDefault()
        ' banco is returned through ByRef and used later as the payment's bank account.
        Dim cliente = Cuenta("105") : banco = Cuenta("102")
        For Each f In {(501, 100), (502, 200)}
            ' Two pending invoice charges are written to the client account: reference 501 for 100
            ' (FolioPoliza 1301) and reference 502 for 200 (FolioPoliza 1302).
            Insert("ePoliza", "CveCtaContable", cliente, "Cargo", f.Item2, "Credito", 0, "FolioPoliza", 800 + f.Item1, "NumMovimiento", 1, "FechaPoliza", Today, "FechaDocumento", Today,
                   "MesProceso", Today.Month, "AnioProceso", Today.Year, "NumReferencia", f.Item1, "ReferenciaMovto", "FACTURA " & f.Item1, "Estatus", "P")
        Next
        Return cliente
    End Function

    <Fact>
    Public Sub PE_PaysTheInvoiceChosenInTheGrid_TheCommandLineOneIsOnlyPreselected()
        Dim banco = ""
        Dim cliente = DosFacturas(banco)
        Dim preseleccion = ""
        Dim mensajes = Dialogos.Ejecuta("PE", Sub(f)
                                                  Dim v = Vista(f)
                                                  ' The row focused when the screen opens shows which
                                                  ' invoice was preselected.
                                                  preseleccion = v.GetFocusedDataRow()("numReferencia").ToString()
                                                  ' Focus moves to invoice 502, so the payment must
                                                  ' follow the grid rather than the command-line
                                                  ' invoice.
                                                  v.FocusedRowHandle = Enumerable.Range(0, v.RowCount).First(Function(h) CInt(v.GetDataRow(h)("numReferencia")) = 502)
                                                  ' The bank goes into the first empty TextEdit, so
                                                  ' the test depends on the order of the screen's
                                                  ' controls.
                                                  Controles(f).OfType(Of DevExpress.XtraEditors.TextEdit)().Where(Function(t) t.Text = "").First().Text = banco
                                                  Pulsa(f, "Contabilizar pago")
                                              End Sub, cliente, "501", "150")
        Assert.Equal("501", preseleccion)
        Assert.StartsWith("Pago contabilizado.", mensajes.Last())
        ' The only credit is 150 against 502, and invoice 501 receives nothing.
        Assert.Equal({"502:0:150"}, Tabla("SELECT NumReferencia, Cargo, Credito FROM ePoliza WHERE CveCtaContable = '" & cliente & "' AND Credito > 0 AND num_doc > 0"))
        ' Pending balances: 501 stays at 100, and 502 drops to 200 - 150 = 50. Distinct collapses
        ' repeated rows.
        Assert.Equal({"501:100", "502:50"}, New CLS_ContabilizaPagoCxCbal().GetFacturasPorCobrar_NoSaldadas(cliente).Rows.Cast(Of DataRow)().Select(Function(r) r("numReferencia").ToString() & ":" & CDbl(r("SALDO_PENDIENTE"))).Distinct().ToArray())
    End Sub
    <Fact>
    Public Sub PAGOS_CXC_PaysTheChosenInvoice_WithItsShareOfTheInvoiceVat()
        Dim cliente = "", ingresos = "", iva = ""
        Dim f = SinfCorePostingTests.Factura("CXG", cliente, ingresos, iva)
        ' The stamped invoice has to post first, answering with "<SI>", before it can be paid.
        Assert.StartsWith("<SI>", New CLS_ContabilizaDalvatixBAL().ContabilizaFactura(f.Folio.ToString(), f.BookId))
        Insert("ePoliza", "CveCtaContable", cliente, "Cargo", 300, "Credito", 0, "FolioPoliza", 7001, "NumMovimiento", 1, "FechaPoliza", Today, "FechaDocumento", Today,
               "MesProceso", Today.Month, "AnioProceso", Today.Year, "NumReferencia", 7001, "ReferenciaMovto", "FACTURA MANUAL", "Estatus", "P")
        Dim banco = Cuenta("102"), cobrado = Cuenta("209")
        Dim cfg As New CLS_BookDataset("eConfigGral", "num_doc > 0")
        ' The original values are kept so the Finally block can restore them for other tests.
        Dim antes = {cfg.HeaderTable.Rows(0)("AfectaIVAenChequesCxP"), cfg.HeaderTable.Rows(0)("CveCtaIvaTrasladado16")}
        ' AfectaIVAenChequesCxP becomes "S" and CveCtaIvaTrasladado16 points at cobrado, the
        ' account the expected VAT credit uses.
        cfg.HeaderTable.Rows(0)("AfectaIVAenChequesCxP") = "S" : cfg.HeaderTable.Rows(0)("CveCtaIvaTrasladado16") = cobrado : cfg.Update()
        Try
            ' Half of the stamped invoice (58 of 116) is paid: its VAT share is 8 of 16.
            Dim mensajes = Dialogos.Ejecuta("PAGOS_CXC", Sub(w)
                                                         ' The exact-type check keeps subclasses such as
                                                         ' SpinEdit out, so textos(0) is the client field and
                                                         ' textos(1) the bank field, by control order.
                                                         Dim textos = Controles(w).OfType(Of DevExpress.XtraEditors.TextEdit)().Where(Function(t) t.GetType() Is GetType(DevExpress.XtraEditors.TextEdit)).ToList()
                                                         textos(0).Text = cliente
                                                         Pulsa(w, "Cargar")
                                                         Dim v = Vista(w)
                                                         v.FocusedRowHandle = Enumerable.Range(0, v.RowCount).First(Function(h) CInt(v.GetDataRow(h)("numReferencia")) = f.Folio)
                                                         textos(1).Text = banco
                                                         Controles(w).OfType(Of DevExpress.XtraEditors.SpinEdit)().First().Value = 58
                                                         Pulsa(w, "Contabilizar pago")
                                                     End Sub)
            Assert.StartsWith("Pago contabilizado. ", mensajes.Last())
            ' The folio follows the 20-character prefix "Pago contabilizado. ".
            Dim folio = CInt(mensajes.Last().Substring(20))
            ' Rows are ordered by account as account:reference:debit:credit. The bank is debited
            ' 58, the client credited 58, iva debited 8 and cobrado credited 8, since 16 × 58 /
            ' 116 = 8.
            Assert.Equal({banco & ":0:58:0", cliente & ":" & f.Folio & ":0:58", iva & ":" & f.Folio & ":8:0", cobrado & ":" & f.Folio & ":0:8"},
                         Tabla("SELECT CveCtaContable, NumReferencia, Cargo, Credito FROM ePoliza WHERE FolioPoliza = " & folio & " AND CveBusqueda1 = 'PAGO' AND CveCtaContable IN ('" & String.Join("','", banco, cliente, cobrado, iva) & "') AND num_doc > 0 ORDER BY CveCtaContable"))
            ' The stamped invoice still owes 116 - 58 = 58, and manual invoice 7001 keeps its 300.
            Assert.Equal({f.Folio & ":58", "7001:300"}, New CLS_ContabilizaPagoCxCbal().GetFacturasPorCobrar_NoSaldadas(cliente).Rows.Cast(Of DataRow)().Select(Function(r) r("numReferencia").ToString() & ":" & CDbl(r("SALDO_PENDIENTE"))).Distinct().ToArray())
        Finally
            ' A fresh dataset reloads the row, so the restore does not depend on the state cfg was
            ' left in by the Try.
            cfg = New CLS_BookDataset("eConfigGral", "num_doc > 0")
            cfg.HeaderTable.Rows(0)("AfectaIVAenChequesCxP") = antes(0) : cfg.HeaderTable.Rows(0)("CveCtaIvaTrasladado16") = antes(1) : cfg.Update()
        End Try
    End Sub

    <Fact>
    Public Sub INTERFASE_CountsWhatWasPosted_AndShowsTheOtherAnswers()
        Dim cliente = "", ingresos = "", iva = ""
        Dim f1 = SinfCorePostingTests.Factura("CXI", cliente, ingresos, iva)
        Dim f2 = SinfCorePostingTests.Factura("CXI", cliente, ingresos, iva)
        Dim mensajes = Dialogos.Ejecuta("INTERFASE", Sub(w)
                                                     ' The source name goes into the first TextEdit of
                                                     ' exact type TextEdit.
                                                     Controles(w).OfType(Of DevExpress.XtraEditors.TextEdit)().First(Function(t) t.GetType() Is GetType(DevExpress.XtraEditors.TextEdit)).Text = "eFact_SCXI09"
                                                     Pulsa(w, "Cargar")
                                                     Pulsa(w, "Contabilizar")
                                                     ' A second Contabilizar runs on the same loaded
                                                     ' list, after both invoices are already posted.
                                                     Pulsa(w, "Contabilizar")
                                                 End Sub)
        ' Only the first line of each message is compared, by splitting at the carriage return;
        ' the first run posts both invoices.
        Assert.Equal("Facturas contabilizadas: 2", mensajes(0).Split(ChrW(13))(0))
        Assert.Equal("Facturas contabilizadas: 0", mensajes(1).Split(ChrW(13))(0))
        ' The second run posts nothing and lists each folio followed by its answer.
        Assert.Contains(f1.Folio & ": ", mensajes(1)) : Assert.Contains(f2.Folio & ": ", mensajes(1))
        Dim header = New CLS_Book().GetBook(f1.BookId).HeaderTableName
        ' Both invoice headers end up with a non-empty cxcFolioPoliza.
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM [" & header & "] WHERE NUM_DOC IN (" & f1.NumDoc & "," & f2.NumDoc & ") AND cxcFolioPoliza IS NOT NULL AND cxcFolioPoliza <> ''")))
    End Sub

    <Fact>
    Public Sub INTERFASE_VALIDANET_PostsThePendingCfdisAsINTERFASE_WithEachAnswer()
        Dim cliente = "", ingresos = "", iva = ""
        Dim f = SinfCorePostingTests.Factura("CXV", cliente, ingresos, iva)
        Dim uuid = Guid.NewGuid().ToString().ToUpper()
        Insert("eFact_ReceivedCFD", "EmisorRFC", "AAA010101AAA", "EmisorName", "EMPRESA DE PRUEBA", "FolioSeries", "CXV", "FolioNumber", f.Folio, "UUID", uuid, "InvoiceDate", Today, "Total", 116)
        ' Series "NOEXISTE" with folio 4321 has no invoice behind it, so it must come back as an
        ' answer rather than a posting.
        Insert("eFact_ReceivedCFD", "EmisorRFC", "AAA010101AAA", "EmisorName", "EMPRESA DE PRUEBA", "FolioSeries", "NOEXISTE", "FolioNumber", 4321, "UUID", Guid.NewGuid().ToString().ToUpper(), "InvoiceDate", Today, "Total", 50)
        Dim mensajes = Dialogos.Ejecuta("INTERFASE_VALIDANET", Sub(w)
                                                               Pulsa(w, "Cargar")
                                                               Pulsa(w, "Contabilizar")
                                                           End Sub)
        Assert.StartsWith("Facturas contabilizadas: ", mensajes.Last())
        ' The unmatched folio appears on a line of its own after a CR LF.
        Assert.Contains(vbCrLf & "4321: ", mensajes.Last())
        Dim header = New CLS_Book().GetBook(f.BookId).HeaderTableName
        Dim folio = Scalar("SELECT cxcFolioPoliza FROM [" & header & "] WHERE NUM_DOC = " & f.NumDoc).ToString()
        ' The client is charged the full 116, on the posting whose folio was written to the
        ' invoice header.
        Assert.Equal({cliente & ":116:0"}, Tabla("SELECT CveCtaContable, Cargo, Credito FROM ePoliza WHERE NumPoliza = " & f.Folio & " AND FolioPoliza = " & CInt(folio) & " AND CveCtaContable = '" & cliente & "' AND num_doc > 0"))
    End Sub
End Class
