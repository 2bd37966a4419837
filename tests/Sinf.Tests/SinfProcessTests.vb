Imports System.Reflection
Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.Sinf.Classes
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>Sinf's processing screens (journal imports, financial statements, consolidation) run as a user runs them.</summary>
Public Class SinfProcessTests

    ''' <summary>
    ''' Builds a fresh account key by putting the type digit before a random seven-digit number, so
    ''' tipo "1" with a draw of 4821937 gives "14821937". The Random is seeded from a new Guid so
    ''' that calls made close together do not share a seed and return the same key. The account is
    ''' stored at NivelSum 8 with TipoCuenta equal to the prefix, and each test uses its own
    ''' accounts so that rows left by other runs do not match its queries.
    ''' </summary>
    Private Shared Function Cuenta(tipo As String) As String
        Dim cta = tipo & New Random(Guid.NewGuid().GetHashCode()).Next(1000000, 9999999)
        Insert("eCuentaContable", "CveCtaContable", cta, "Descripcion", "Cuenta " & cta, "NivelSum", 8, "TipoCuenta", tipo)
        Return cta
    End Function

    ''' <summary>
    ''' Every test calls this first. Sign-in comes before the two book-structure checks, which
    ''' prepare the SINF and CxC books the screens below read and write.
    ''' </summary>
    Private Shared Sub Install()
        Database.SignIn()
        Call New CLS_ChkSINFbal().ExecuteAssemblyBookStructure()
        Call New CLS_ChkCxCBAL().ExecuteAssemblyBookStructure()
    End Sub

    <Fact>
    Public Sub OpeningEntry_FromTheFilledTemplate_PostsEachInvoiceAndItsPaidPart()
        Install()
        ' APERTURA: "Otener Formato de Excel de Ejemplo" writes the template, the user fills it in and imports it.
        Dim carpeta = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        ' The template is written under the ApplicationPath. A new Guid folder means the CXCtmp
        ' subfolder holds only this run's file, so Single below finds exactly one file; it throws
        ' if there are none or several.
        Call New CLS_ImportaPolizaAperturaBAL With {.ApplicationPath = carpeta}.AbreFormatoExcelPolizaApertura()
        Dim archivo = IO.Directory.GetFiles(IO.Path.Combine(carpeta, "CXCtmp")).Single()
        Dim cliente = Cuenta("1"), factura = New Random().Next(10000, 99999)
        Using fs = IO.File.Open(archivo, IO.FileMode.Open), wb As New ClosedXML.Excel.XLWorkbook(fs)
            Dim ws = wb.Worksheet(1)
            ' Maps each header text to its column number, so the row is filled by header name
            ' whatever the column order is. ToDictionary throws if two headers repeat the same
            ' text.
            Dim encabezado = ws.Row(1).CellsUsed().ToDictionary(Function(c) c.GetString(), Function(c) c.Address.ColumnNumber)
            ' Row 2 is the first data row: one invoice of 1000 with 250 still pending, so 750 of
            ' it is paid.
            ws.Cell(2, encabezado("#CuentaCliente")).Value = cliente
            ws.Cell(2, encabezado("#Factura")).Value = factura
            ws.Cell(2, encabezado("Fecha Factura")).Value = Today
            ws.Cell(2, encabezado("Monto Factura")).Value = 1000
            ws.Cell(2, encabezado("Saldo Pendiente")).Value = 250
            wb.Save()
        End Using
        Dim ctrl As New LORVAVEX.MINETRA.Sinf.CTRL_PolizaApertura
        ctrl.ImportacionXLSButtonEdit.Text = archivo
        ' When the process form opens, the callback presses its btnProcess button, looked up by
        ' member name. The import runs the way a user would run it, and the dialog messages it
        ' shows are collected in Mensajes.
        Using d As New Dialogos With {.AlAbrir = Sub(f) DirectCast(Miembro(f, "btnProcess"), DevExpress.XtraBars.BarButtonItem).PerformClick()}
            ctrl.btnExcelImportar()
            Assert.Contains("Proceso terminado, favor de ver la columna de Mensaje para ver las acciones realizadas.", d.Mensajes)
        End Using
        Dim ingreso = New CLS_ConfigGralBAL().GetEntityObject().CveCtaIngresoPolizaApertura
        ' The expected rows are the client debited 1000 as F, the configured income account
        ' credited 1000, and the client credited 750 (1000 - 250) as P for the paid part. The
        ' query picks this invoice's APE rows with a nonzero amount and leaves out the configured
        ' payment account. Ordering by NUM_DOC keeps the order in which the rows were posted.
        Assert.Equal({cliente & ":1000:0:F", ingreso & ":0:1000:", cliente & ":0:750:P"},
                     Tabla(String.Format("SELECT CveCtaContable, Cargo, Credito, TipoMovimiento FROM ePoliza WHERE ReferenciaMovto LIKE '%FACTURA/{0} %' AND CveBusqueda1 = 'APE' AND Credito + Cargo > 0 AND CveCtaContable <> (SELECT CveCtaPagoPolizaApertura FROM eConfigGral WHERE num_doc > 0) ORDER BY NUM_DOC", factura)))
    End Sub

    <Fact>
    Public Sub JournalFile_QR_EXCEL_PostsThroughItsImportProcess()
        Install()
        Dim captura = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza").GetOrCreateCapturaPoliza("PolizaCxC")
        ' Registers a QR_EXCEL import process only when none exists yet. It is tied to the
        ' PolizaCxC capture of ePoliza and reads an XLS layout, and its NumProceso is random in
        ' 1000..9998.
        If LORVAVEX.MINETRA.SinfCore.DataLayer.CLS_ConfigImportaPolizaDAL.GetSimpleHelpTable().Select("NombreProceso = 'QR_EXCEL'").Length = 0 Then
            Call New LORVAVEX.MINETRA.SinfCore.DataLayer.CLS_ConfigImportaPolizaDAL With {.ConnectionString = Cs()}.Insert(New LORVAVEX.MINETRA.SinfCore.EntityObjects.CLS_ConfigImportaPolizaInfo With {
                .NumProceso = New Random().Next(1000, 9999), .NombreProceso = "QR_EXCEL", .BookTemporal = "ePoliza", .IdCapturaPoliza = captura.Id, .ImportaLayoutXLS = True})
        End If
        ' Department 50 is created once and reused, because both CSV lines and the later budget
        ' and balance rows refer to it.
        If SqlHelper.ExecuteDatatable("SELECT 1 FROM eDepartamentoContable WHERE CveCtaContable = '50' AND num_doc > 0", Cs()).Rows.Count = 0 Then
            Insert("eDepartamentoContable", "CveCtaContable", "50", "Descripcion", "GENERAL", "NivelSum", 8)
        End If
        Dim caja = Cuenta("1"), banco = Cuenta("1")
        Dim archivo = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".csv")
        ' Two balanced lines share the reference QR/5/A: caja is debited 80 and banco is credited
        ' 80. The trailing columns are left empty.
        IO.File.WriteAllLines(archivo, {"Fecha,Cuenta,Depto,Cargos,Creditos,ReferC,ReferN,SerieReferencia,UUID,TipoDoc,NoDoc,IdSupplier,Idgrupo",
                                        Today.ToString("yyyy-MM-dd") & "," & caja & ",50,80,0,QR,5,A,,,,,", Today.ToString("yyyy-MM-dd") & "," & banco & ",50,0,80,QR,5,A,,,,,"})
        Dim mensajes = Dialogos.Ejecuta("QR_EXCEL", Sub(f)
                                               ' LeeArchivo is a private Shared method and Muestra
                                               ' a private instance method of the form. The parsed
                                               ' file goes straight into the grid, skipping the
                                               ' file dialog a user would see.
                                               Dim lee = GetType(LORVAVEX.MINETRA.Sinf.frmSinfProceso).GetMethod("LeeArchivo", BindingFlags.NonPublic Or BindingFlags.Static)
                                               GetType(LORVAVEX.MINETRA.Sinf.frmSinfProceso).GetMethod("Muestra", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {lee.Invoke(Nothing, {archivo})})
                                               ' Only the children of the form's direct controls
                                               ' are searched, one level down. First throws if no
                                               ' button there reads "Contabilizar".
                                               f.Controls.Cast(Of Control)().SelectMany(Function(c) c.Controls.Cast(Of Control)()).OfType(Of Button)().First(Function(b) b.Text = "Contabilizar").PerformClick()
                                           End Sub)
        IO.File.Delete(archivo)
        ' Exactly one message is expected. Stripping the prefix leaves the folio number, and CInt
        ' throws if anything else remains in it.
        Dim folio = mensajes.Single().Replace("Póliza generada. Folio: ", "")
        ' NumMovimiento follows the CSV line order: 1 for the caja debit and 2 for the banco
        ' credit.
        Assert.Equal({caja & ":80:0:1", banco & ":0:80:2"}, Tabla("SELECT CveCtaContable, Cargo, Credito, NumMovimiento FROM ePoliza WHERE FolioPoliza = " & CInt(folio) & " AND CveCtaContable IN ('" & caja & "', '" & banco & "') ORDER BY NumMovimiento"))
    End Sub

    <Fact>
    Public Sub MasterCatalog_EF_CATMAESTR_WritesBalanceAccountsUnderDepartment50()
        Install()
        Dim activo = Cuenta("1")
        ' Nothing as the callback means the process runs without touching its form.
        Dim mensajes = Dialogos.Ejecuta("EF_CATMAESTR", Nothing)
        Assert.Equal("Proceso terminado con éxito.", mensajes.Last())
        ' CuentaDepto is the account key with the department appended, so "14821937" under
        ' department 50 becomes "1482193750".
        Assert.Equal({activo & ":" & activo & "50:50"}, Tabla("SELECT Cuenta, CuentaDepto, Depto FROM CatalogoMaestro WHERE Cuenta = '" & activo & "'"))
    End Sub

    ''' <summary>A consolidating accounting system CONS with its own journal and budget books, and the member SINF
    ''' marked under the column CONS of EmpresasConsolida (a field the user adds to that book).</summary>
    Private Shared Function Consolidadora() As CLS_AccountingSystemInfo
        ' VerifyBookStruct is run on each structure, so the consolidator's journal and budget
        ' books and the extended EmpresasConsolida book exist before any rows are written to them.
        Dim libros As New CLS_Book
        Dim polizas = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePolizaCons")
        libros.VerifyBookStruct(polizas.GetBookStructure("Sinf.Tests"))
        libros.VerifyBookStruct(New CLS_PresupuestoBAL With {.BookName = "ePresupuestoCons"}.GetBookStructure("Sinf.Tests"))
        Dim empresas = New CLS_EmpresasConsolidaBAL().GetBookStructure("Sinf.Tests")
        ' The CONS field is five characters of text, enough to hold the "True" stored in it as the
        ' member mark.
        empresas.Template.Fields.Add(New CLS_Template_Fields With {.FieldName = "CONS", .FieldType = "TEXTO", .Length = 5, .Description = "CONS", .SectionType = "E"})
        libros.VerifyBookStruct(empresas)
        ' The SINF member row is inserted only once, and num_doc > 0 skips rows that were
        ' soft-deleted by negating num_doc.
        If SqlHelper.ExecuteDatatable("SELECT 1 FROM EmpresasConsolida WHERE ClaveSINF = 'SINF' AND num_doc > 0", Cs()).Rows.Count = 0 Then
            Insert("EmpresasConsolida", "ClaveSINF", "SINF", "Nombre", "Sistema de SINF", "CONS", "True")
        End If
        Dim sistemas As New CLS_AccountingSystemBAL
        Dim sinf = sistemas.GetEntityObjects("SINF")
        ' SINF's budget book is set to ePresupuesto, the book the budget consolidation reads
        ' member budgets from.
        sinf.IdBookPresupuestos = libros.GetBookId("ePresupuesto")
        sistemas.Save(sinf)
        ' If returns the stored CONS system when there is one, otherwise a new one. Either way it
        ' is saved with the current book ids and capture, which also undoes the change the failure
        ' test makes.
        Dim cons = If(sistemas.GetEntityObjects("CONS"), New CLS_AccountingSystemInfo With {.Clave = "CONS", .Nombre = "Consolidado"})
        cons.IdBookPolizas = libros.GetBookId("ePolizaCons")
        cons.IdBookPresupuestos = libros.GetBookId("ePresupuestoCons")
        cons.IdCapturaContable = polizas.GetOrCreateCapturaPoliza("PolizaCons").Id
        cons.EsEmpresaConsolidadora = "S"
        sistemas.Save(cons)
        ' Reading CONS back gives callers the stored values, including the IdCapturaContable the
        ' assertions compare with.
        Return sistemas.GetEntityObjects("CONS")
    End Function

    <Fact>
    Public Sub CompanyConsolidation_CopiesLastMonthsEntriesIntoTheConsolidatorsJournal()
        Install()
        Dim cons = Consolidadora()
        Dim mes = Today.AddMonths(-1)
        Dim cta = Cuenta("1")
        ' The entry is dated one month back, which is the month the consolidation copies; in
        ' January, mes.Year is the year before. Folio 900 is expected back in FolioPolizaOriginal.
        Insert("ePoliza", "CveCtaContable", cta, "Cargo", 400, "Credito", 0, "FolioPoliza", 900, "NumMovimiento", 1, "FechaPoliza", mes, "MesProceso", mes.Month, "AnioProceso", mes.Year, "NumReferencia", 1, "ReferenciaMovto", "C")
        ' CONSOLIDA_EMPRESA with the member's key runs at once and closes (as EF_CIERRE_COMPLETO starts it).
        Dim mensajes = Dialogos.Ejecuta("CONSOLIDA_EMPRESA", Nothing, "SINF")
        Assert.Equal("Proceso de Consolidación terminado con éxito.", mensajes.Last())
        ' The copy keeps the debit of 400, records the source folio 900 and carries the
        ' consolidator's own capture id.
        Assert.Equal({cta & ":400:900:" & cons.IdCapturaContable}, Tabla("SELECT CveCtaContable, Cargo, FolioPolizaOriginal, IdCapturaContable FROM ePolizaCons WHERE CveCtaContable = '" & cta & "' AND num_doc > 0"))
        ' EmpresasConsolida records the month and year that were consolidated for SINF.
        Assert.Equal({mes.Month & ":" & mes.Year}, Tabla("SELECT ConsolidaMesNum, ConsolidaAnioEn FROM EmpresasConsolida WHERE ClaveSINF = 'SINF' AND num_doc > 0"))
        ' A second run replaces the copies of the first one instead of adding to them.
        Assert.Equal("Proceso de Consolidación terminado con éxito.", Dialogos.Ejecuta("CONSOLIDA_EMPRESA", Nothing, "SINF").Last())
        ' Still one row with 400 after the second run, not two rows or 800.
        Assert.Equal({cta & ":400"}, Tabla("SELECT CveCtaContable, Cargo FROM ePolizaCons WHERE CveCtaContable = '" & cta & "' AND num_doc > 0"))
    End Sub

    <Fact>
    Public Sub BudgetConsolidation_SumsTheMembersBudgetsIntoTheConsolidatorOfTheList()
        Install()
        Consolidadora()
        Dim cta = Cuenta("4")
        ' A current-year budget for a fresh type-4 account, with 120 in Saldo01 and 30 in Saldo12.
        Insert("ePresupuesto", "CveAnioEjer", Today.Year, "TipoInfo", 1, "CveCtaContable", cta, "CveDepartamento", "50", "Saldo01", 120, "Saldo12", 30)
        Dim lista As String() = Nothing
        Dim mensajes = Dialogos.Ejecuta("CONSOLIDA_PRESUPUESTO", Sub(f)
                                                            Dim combo = DirectCast(Miembro(f, "EmpresaComboBox"), ComboBox)
                                                            ' Captures the keys the combo offers before choosing
                                                            ' one. The assertion below requires that CONS is the
                                                            ' only consolidator listed.
                                                            lista = DirectCast(combo.DataSource, DataTable).Rows.Cast(Of DataRow)().Select(Function(r) r("Clave").ToString()).ToArray()
                                                            combo.SelectedValue = "CONS"
                                                            DirectCast(Miembro(f, "btnConsolidaEmpresa"), DevExpress.XtraBars.BarButtonItem).PerformClick()
                                                        End Sub)
        Assert.Equal({"CONS"}, lista)
        Assert.Equal("Proceso de Consolidación terminado con éxito.", mensajes.Last())
        ' Only SINF has a budget for this fresh account, so the sum over the members equals its
        ' own 120 and 30.
        Assert.Equal({"120:30"}, Tabla("SELECT Saldo01, Saldo12 FROM ePresupuestoCons WHERE CveCtaContable = '" & cta & "' AND CveAnioEjer = " & Today.Year & " AND num_doc > 0"))
    End Sub

    <Fact>
    Public Sub CompanyConsolidation_ThatFailsHalfWay_KeepsTheCopiesOfTheRunBefore()
        Install()
        Dim cons = Consolidadora()
        Dim mes = Today.AddMonths(-1)
        Dim cta = Cuenta("1")
        Insert("ePoliza", "CveCtaContable", cta, "Cargo", 180, "Credito", 0, "FolioPoliza", 902, "NumMovimiento", 1, "FechaPoliza", mes, "MesProceso", mes.Month, "AnioProceso", mes.Year, "NumReferencia", 1, "ReferenciaMovto", "C")
        Assert.Equal("Proceso de Consolidación terminado con éxito.", Dialogos.Ejecuta("CONSOLIDA_EMPRESA", Nothing, "SINF").Last())
        ' The consolidator's journal capture is gone, so the next run fails when it asks for the new entries' folio.
        cons.IdCapturaContable = 987654
        Call New CLS_AccountingSystemBAL().Save(cons)
        Dim mensajes As List(Of String)
        Try
            mensajes = Dialogos.Ejecuta("CONSOLIDA_EMPRESA", Nothing, "SINF")
        Finally
            ' Runs even if the process throws, restoring the CONS capture so later tests
            ' consolidate normally.
            Consolidadora()
        End Try
        Assert.EndsWith("No se guardó ninguna información.", mensajes.Last())
        ' The 180 copied by the earlier successful run is still there once the failed run has
        ' ended.
        Assert.Equal({cta & ":180"}, Tabla("SELECT CveCtaContable, Cargo FROM ePolizaCons WHERE CveCtaContable = '" & cta & "' AND num_doc > 0"))
    End Sub

    <Fact>
    Public Sub BudgetConsolidation_WithAMemberThatIsNoAccountingSystem_StopsAndKeepsTheConsolidatorsBudget()
        Install()
        Consolidadora()
        ' The random key starting with X belongs to no accounting system, which makes the budget
        ' run stop at this member.
        Dim cta = Cuenta("4"), clave = "X" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper()
        ' This consolidator budget must survive the failed run unchanged.
        Insert("ePresupuestoCons", "CveAnioEjer", Today.Year, "TipoInfo", 1, "CveCtaContable", cta, "CveDepartamento", "50", "Saldo01", 75)
        Insert("EmpresasConsolida", "ClaveSINF", clave, "Nombre", clave, "CONS", "True")
        Dim mensajes As List(Of String)
        Try
            mensajes = Dialogos.Ejecuta("CONSOLIDA_PRESUPUESTO", Sub(f)
                                                                DirectCast(Miembro(f, "EmpresaComboBox"), ComboBox).SelectedValue = "CONS"
                                                                DirectCast(Miembro(f, "btnConsolidaEmpresa"), DevExpress.XtraBars.BarButtonItem).PerformClick()
                                                            End Sub)
        Finally
            ' The member leaves the list, so the other tests' consolidation of CONS stays theirs.
            SqlHelper.ExecuteNonQuery("UPDATE EmpresasConsolida SET num_doc = -num_doc WHERE ClaveSINF = '" & clave & "' AND num_doc > 0", Cs())
        End Try
        ' The warning names the missing system's key and states that nothing was saved.
        Assert.Equal("AVISO: No encontró Sistema Contable clave: " & clave & ". No se guardó ninguna información.", mensajes.Last())
        Assert.Equal({"75"}, Tabla("SELECT Saldo01 FROM ePresupuestoCons WHERE CveCtaContable = '" & cta & "' AND num_doc > 0"))
    End Sub

    <Fact>
    Public Sub FullClose_EF_CIERRE_COMPLETO_ConsolidatesTheCompanyAndThenItsBudget()
        Install()
        Consolidadora()
        Dim mes = Today.AddMonths(-1)
        Dim cta = Cuenta("1"), ingreso = Cuenta("4")
        Insert("ePoliza", "CveCtaContable", cta, "Cargo", 250, "Credito", 0, "FolioPoliza", 901, "NumMovimiento", 1, "FechaPoliza", mes, "MesProceso", mes.Month, "AnioProceso", mes.Year, "NumReferencia", 1, "ReferenciaMovto", "C")
        Insert("ePresupuesto", "CveAnioEjer", Today.Year, "TipoInfo", 1, "CveCtaContable", ingreso, "CveDepartamento", "50", "Saldo01", 60)
        ' The same callback serves both forms the close opens in turn: it presses "Preparar" on
        ' the close form, then chooses CONS and consolidates on the budget form.
        Dim mensajes = Dialogos.Ejecuta("EF_CIERRE_COMPLETO", Sub(f)
                                                         If TypeOf f Is LORVAVEX.MINETRA.Sinf.frmEFcierreCompleto Then
                                                             f.Controls.Cast(Of Control)().SelectMany(Function(c) c.Controls.Cast(Of Control)()).OfType(Of Button)().First(Function(b) b.Text = "Preparar").PerformClick()
                                                         ElseIf TypeOf f Is LORVAVEX.MINETRA.Sinf.frmConsolidaPresupuesto Then
                                                             DirectCast(Miembro(f, "EmpresaComboBox"), ComboBox).SelectedValue = "CONS"
                                                             DirectCast(Miembro(f, "btnConsolidaEmpresa"), DevExpress.XtraBars.BarButtonItem).PerformClick()
                                                         End If
                                                     End Sub, "SINF")
        ' Two success messages are expected, one from the company consolidation and one from the
        ' budget consolidation.
        Assert.Equal(2, mensajes.Where(Function(m) m = "Proceso de Consolidación terminado con éxito.").Count())
        Assert.Equal({cta & ":250"}, Tabla("SELECT CveCtaContable, Cargo FROM ePolizaCons WHERE CveCtaContable = '" & cta & "' AND num_doc > 0"))
        Assert.Equal({"60"}, Tabla("SELECT Saldo01 FROM ePresupuestoCons WHERE CveCtaContable = '" & ingreso & "' AND num_doc > 0"))
    End Sub

    Private Shared Function Corre(sql As String, ParamArray p() As Object) As DataTable
        Using cn As New SqlClient.SqlConnection(Cs()), cmd As New SqlClient.SqlCommand(sql, cn)
            For i = 0 To p.Length - 2 Step 2
                cmd.Parameters.AddWithValue(CStr(p(i)), p(i + 1))
            Next
            Dim t As New DataTable
            Call New SqlClient.SqlDataAdapter(cmd).Fill(t)
            Return t
        End Using
    End Function

    <Fact>
    Public Sub ReportProcedures_RunAsTheSummaryScriptsExecuteThem()
        Install()
        Dim dal As New LORVAVEX.MINETRA.SinfCore.DataLayer.CLS_BasicCxCReportDAL
        Dim ingreso = Cuenta("4")
        ' The March figures are consistent: 70 at the end of February, 5 moved in March and 75 at
        ' the end of March.
        Insert("eSaldo", "CveAnioEjer", Today.Year, "TipoInfo", 1, "CveCtaContable", ingreso, "CveDepartamento", "50", "Saldo02", 70, "MovMes03", 5, "Saldo03", 75)
        ' A credit of 33, dated inside the range given to the summary script below.
        Insert("ePoliza", "CveCtaContable", ingreso, "Cargo", 0, "Credito", 33, "FechaPoliza", #3/9/2001#, "NumReferencia", 1, "ReferenciaMovto", "R")
        ' With @MES 3, the asserts show SaldoInicial coming back as 70, Movimientos as 5 and
        ' SaldoFinal as 75. Single requires exactly one result row for the fresh account.
        Dim resultados = Corre(dal.GetEstadodeResultadosXdeptoScript(), "@MES", 3, "@YEAR", Today.Year, "@DEPTO", "50").Select("CveCtaContable = '" & ingreso & "'").Single()
        Assert.Equal({70.0, 5.0, 75.0}, {CDbl(resultados("SaldoInicial")), CDbl(resultados("Movimientos")), CDbl(resultados("SaldoFinal"))})
        ' The summary over the March range must report the 33 credit for the account.
        Dim polizas = Corre(dal.GetPolizasXFechaResumenScript(), "@INITIALDATE", #3/1/2001#, "@FINALDATE", #3/31/2001#)
        Assert.Equal(33.0, CDbl(polizas.Select("CveCtaContable = '" & ingreso & "'").Single()("Credito")))
    End Sub

End Class
