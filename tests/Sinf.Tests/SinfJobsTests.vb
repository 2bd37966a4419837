Imports System.Reflection
Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>SINF journal imports, SINF#0, SINF#7 and the journal capture run as a user runs them.</summary>
Public Class SinfJobsTests

    ''' <summary>
    ''' Prepares the shared database for every test in this class. It signs in and runs the SINF and
    ''' CxC structure installers. It then makes sure department '50' exists, because Proceso writes
    ''' each import row under that department. Only rows with a positive num_doc are counted, so the
    ''' insert happens just once across runs.
    ''' </summary>
    Private Shared Sub Install()
        Database.SignIn()
        ' The SINF installer runs before the CxC one, so the SINF books exist before anything that
        ' may rely on them.
        Call New CLS_ChkSINFbal().ExecuteAssemblyBookStructure()
        Call New CLS_ChkCxCBAL().ExecuteAssemblyBookStructure()
        If CInt(Scalar("SELECT COUNT(*) FROM eDepartamentoContable WHERE CveCtaContable = '50' AND num_doc > 0")) = 0 Then
            ' NivelSum 8 matches the level the SINF#0 department step gives the departments it
            ' writes, as SINF0_DepartmentStep_WritesTheDepartmentsOfTab05 expects.
            Insert("eDepartamentoContable", "CveCtaContable", "50", "Descripcion", "GENERAL", "NivelSum", 8)
        End If
    End Sub

    ''' <summary>An import process (SINF#3) reading the import book eImportaPoliza, whose rows of today are the lines given (account, debit, credit) until the test deletes them.</summary>
    Private Shared Function Proceso(ParamArray lineas As Object()()) As Integer
        ' Every process made here posts through the same "PolizaCxC" capture of ePoliza. It is
        ' fetched, or created on the first run.
        Dim captura = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza").GetOrCreateCapturaPoliza("PolizaCxC")
        ' The import book has to match its structure before rows are inserted into it.
        Call New CLS_Book().VerifyBookStruct(New CLS_ImportaPolizaBAL().GetBookStructure("Sinf.Tests"))
        ' The Random is seeded from a fresh Guid hash so that repeated runs against the shared
        ' database rarely pick the same process number. The number falls in the range 10000 to
        ' 99999, so it always has five digits.
        Dim num = New Random(Guid.NewGuid().GetHashCode()).Next(10000, 99999)
        ' The process reads its rows from eImportaPoliza. Its name "P" & num is also the ReferC
        ' written on every row below, and that is what the callers use to delete the rows
        ' afterwards.
        Call New LORVAVEX.MINETRA.SinfCore.DataLayer.CLS_ConfigImportaPolizaDAL With {.ConnectionString = Cs()}.Insert(New LORVAVEX.MINETRA.SinfCore.EntityObjects.CLS_ConfigImportaPolizaInfo With {
            .NumProceso = num, .NombreProceso = "P" & num, .BookTemporal = "eImportaPoliza", .IdCapturaPoliza = captura.Id})
        For Each l In lineas
            ' Each line is (account, debit, credit). The row is dated today, filed under
            ' department 50, and carries ReferN 1. For example, {caja, 80, 0} becomes a row with
            ' Cargos 80 and Creditos 0.
            Insert("eImportaPoliza", "Fecha", Today, "Cuenta", l(0), "Depto", "50", "Cargos", l(1), "Creditos", l(2), "ReferC", "P" & num, "ReferN", 1)
        Next
        Return num
    End Function

    <Fact>
    Public Sub RefusedImports_ShowThePostingsReason()
        ' Two refusals are checked in turn: an unbalanced import run through SINF#4, then a
        ' file-based import that names an unknown department.
        Install()
        Dim caja = Cuenta("101"), banco = Cuenta("102")
        ' SINF#4 with its process: the import book's rows of today, unbalanced.
        Dim num = Proceso({caja, 80, 0}, {banco, 0, 70})
        ' The process number is passed as the option's parameter, so the form opens on that
        ' process. The callback then only has to load the process and post it.
        Dim mensajes = Dialogos.Ejecuta("SINF#4", Sub(f)
                                                      Pulsa(f, "Cargar")
                                                      Pulsa(f, "Contabilizar")
                                                  End Sub, num.ToString)
        ' The rows are deleted before the assertion, so they are gone even when the assertion
        ' fails.
        SqlHelper.ExecuteNonQuery("DELETE FROM eImportaPoliza WHERE ReferC = 'P" & num & "'", Cs())
        ' The debits total 80 and the credits 70, so the posting is refused and the message quotes
        ' both totals.
        Assert.Equal({"Contabilizar: Póliza está descuadrada, Cargos = 80 y Créditos = 70"}, mensajes)
        ' QR_EXCEL: a file whose department is unknown.
        Dim archivo = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".csv")
        ' The first data row uses department ZZ, which is absent from eDepartamentoContable. The
        ' second row balances the first (5 against 5), so only the department check can refuse
        ' this file.
        IO.File.WriteAllLines(archivo, {"Fecha,Cuenta,Depto,Cargos,Creditos,ReferC,ReferN,SerieReferencia", Today.ToString("yyyy-MM-dd") & "," & caja & ",ZZ,5,0,QR,5,A", Today.ToString("yyyy-MM-dd") & "," & banco & ",50,0,5,QR,5,A"})
        ' The process configuration persists in the shared database, so QR_EXCEL is created only
        ' on the first run. It takes num + 1 as its number and borrows the capture of the process
        ' made above.
        If LORVAVEX.MINETRA.SinfCore.DataLayer.CLS_ConfigImportaPolizaDAL.GetSimpleHelpTable().Select("NombreProceso = 'QR_EXCEL'").Length = 0 Then
            Call New LORVAVEX.MINETRA.SinfCore.DataLayer.CLS_ConfigImportaPolizaDAL With {.ConnectionString = Cs()}.Insert(New LORVAVEX.MINETRA.SinfCore.EntityObjects.CLS_ConfigImportaPolizaInfo With {
                .NumProceso = num + 1, .NombreProceso = "QR_EXCEL", .BookTemporal = "eImportaPoliza", .IdCapturaPoliza = LORVAVEX.MINETRA.SinfCore.DataLayer.CLS_ConfigImportaPolizaDAL.GetEntityObject(num).IdCapturaPoliza, .ImportaLayoutXLS = True})
        End If
        mensajes = Dialogos.Ejecuta("QR_EXCEL", Sub(f)
                                                    ' LeeArchivo is private and static. It is called by
                                                    ' reflection on the CSV path, and its result is
                                                    ' passed to the form's private Muestra. This loads
                                                    ' the file into the form without going through a
                                                    ' file-open dialog.
                                                    Dim lee = GetType(LORVAVEX.MINETRA.Sinf.frmSinfProceso).GetMethod("LeeArchivo", BindingFlags.NonPublic Or BindingFlags.Static)
                                                    GetType(LORVAVEX.MINETRA.Sinf.frmSinfProceso).GetMethod("Muestra", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {lee.Invoke(Nothing, {archivo})})
                                                    Pulsa(f, "Contabilizar")
                                                End Sub)
        ' The temporary file is deleted before the assertions, so a failure does not leave it
        ' behind.
        IO.File.Delete(archivo)
        ' The message names R#1, the first data row, which holds the bad department. It ends with
        ' vbCrLf.
        Assert.Equal({"Contabilizar: R#1: CveDeptoContable: ZZ, no existe en el Catálogo de Departamentos." & vbCrLf}, mensajes)
        ' Neither refusal may have posted any line to the two accounts.
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM ePoliza WHERE CveCtaContable IN ('" & caja & "', '" & banco & "')")))
    End Sub

    <Fact>
    Public Sub SINF4_FromTheRibbon_PostsTheChosenProcess()
        Install()
        Dim caja = Cuenta("101"), banco = Cuenta("102")
        ' Debits and credits both total 120.5, so this process balances.
        Dim num = Proceso({caja, 120.5, 0}, {banco, 0, 120.5})
        ' No parameter is passed this time, so the process has to be chosen the way a user would,
        ' from the grid of processes.
        Dim mensajes = Dialogos.Ejecuta("SINF#4", Sub(f)
                                                      ' View is a private field of frmSinfProceso and is
                                                      ' read by reflection. Its GridControl's DataSource
                                                      ' is the DataTable of configured processes.
                                                      Dim vista = DirectCast(GetType(LORVAVEX.MINETRA.Sinf.frmSinfProceso).GetField("View", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), DevExpress.XtraGrid.Views.Grid.GridView)
                                                      Dim procesos = DirectCast(vista.GridControl.DataSource, DataTable)
                                                      ' This focuses the grid row whose NumProceso equals
                                                      ' this test's process. "Cargar" then acts on that
                                                      ' row.
                                                      vista.FocusedRowHandle = procesos.Rows.IndexOf(procesos.Select("NumProceso = " & num)(0))
                                                      Pulsa(f, "Cargar")
                                                      Pulsa(f, "Contabilizar")
                                                  End Sub)
        SqlHelper.ExecuteNonQuery("DELETE FROM eImportaPoliza WHERE ReferC = 'P" & num & "'", Cs())
        ' Success yields exactly one message. Single() throws when there are zero messages or
        ' several. The folio is the number that follows the prefix.
        Dim folio = CInt(mensajes.Single().Replace("Póliza generada. Folio: ", ""))
        ' The lines keep their import order, numbered 1 and 2.
        Assert.Equal({caja & ":120.5:0:1", banco & ":0:120.5:2"}, Tabla("SELECT CveCtaContable, Cargo, Credito, NumMovimiento FROM ePoliza WHERE FolioPoliza = " & folio & " AND CveCtaContable IN ('" & caja & "', '" & banco & "') ORDER BY NumMovimiento"))
    End Sub

    ''' <summary>A dBase III table of SINF for DOS with text fields of the given names and widths.</summary>
    Private Shared Sub Dbf(archivo As String, campos As (Nombre As String, Ancho As Integer)(), ParamArray filas As String()())
        ' A record is one deletion-flag byte followed by every field's width. The header is 32
        ' bytes, plus 32 per field descriptor, plus the one-byte terminator. For the fields (2,
        ' 30) used below, largo = 33 and inicio = 32 + 64 + 1 = 97.
        Dim largo = 1 + campos.Sum(Function(c) c.Ancho), inicio = 32 + 32 * campos.Length + 1
        Dim b As New List(Of Byte)({3, 126, 1, 1})
        ' This completes the 32-byte header: a 4-byte record count, the 2-byte header length and
        ' the 2-byte record length, all little-endian from BitConverter on the usual platforms,
        ' followed by 20 zero bytes.
        b.AddRange(BitConverter.GetBytes(filas.Length)) : b.AddRange(BitConverter.GetBytes(CShort(inicio))) : b.AddRange(BitConverter.GetBytes(CShort(largo))) : b.AddRange(New Byte(19) {})
        For Each c In campos
            ' Each descriptor is 32 bytes: the name padded with zero bytes to 11, type C, 4 zero
            ' bytes, the width byte, and 15 zero bytes. A name longer than 11 characters would
            ' overrun the descriptor.
            b.AddRange(Text.Encoding.ASCII.GetBytes(c.Nombre.PadRight(11, ChrW(0)))) : b.Add(AscW("C"c)) : b.AddRange(New Byte(3) {}) : b.Add(CByte(c.Ancho)) : b.AddRange(New Byte(14) {})
        Next
        ' The 0x0D byte ends the field descriptors. It is the final byte counted in inicio.
        b.Add(&HD)
        For Each f In filas
            ' A blank deletion flag marks the record as live.
            b.Add(AscW(" "c))
            ' Each value is space-padded to its field's width. For example, "7" becomes "7 " in
            ' NUMDEP05. A value longer than its width is not truncated, so it would shift every
            ' byte after it.
            b.AddRange(Text.Encoding.ASCII.GetBytes(String.Concat(f.Select(Function(v, i) v.PadRight(campos(i).Ancho)))))
        Next
        IO.File.WriteAllBytes(archivo, b.ToArray())
    End Sub

    <Fact>
    Public Sub SINF0_DepartmentStep_WritesTheDepartmentsOfTab05()
        Install()
        ' The step replaces the departments, so the ones other tests rely on are saved first and
        ' written back in the Finally block.
        Dim antes = SqlHelper.ExecuteDatatable("SELECT CveCtaContable, Descripcion, NivelSum FROM eDepartamentoContable WHERE num_doc > 1", Cs())
        Dim carpeta = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(carpeta)
        ' This writes tab05.dbf with departments 7 and 31 into a fresh folder. The folder becomes
        ' the source the form reads from.
        Dbf(IO.Path.Combine(carpeta, "tab05.dbf"), {("NUMDEP05", 2), ("DESDEP05", 30)}, {"7", "VENTAS"}, {"31", "ADMINISTRACION"})
        Dim mensajes = Dialogos.Ejecuta("SINF#0", Sub(f)
                                                      ' The controls are reached by name through Miembro.
                                                      ' Only the departments step is ticked before the
                                                      ' import runs.
                                                      DirectCast(Miembro(f, "ButtonEdit1"), DevExpress.XtraEditors.ButtonEdit).Text = carpeta
                                                      DirectCast(Miembro(f, "CheckBoxDeptos"), CheckBox).Checked = True
                                                      DirectCast(Miembro(f, "btnImportarSINF"), DevExpress.XtraBars.BarButtonItem).PerformClick()
                                                  End Sub)
        Try
            Assert.Equal("Proceso DEPARTAMENTOS finalizado con éxito.", mensajes.Last())
            ' The assertion expects department 7 to be stored as "07". Both departments must be at
            ' level 8 under parent 1.
            Assert.Equal({"07:VENTAS:8:1", "31:ADMINISTRACION:8:1"}, Tabla("SELECT CveCtaContable, Descripcion, NivelSum, IdCuentaPadre FROM eDepartamentoContable WHERE CveCtaContable IN ('07', '31') ORDER BY CveCtaContable"))
        Finally
            ' The step replaces the departments: the other tests' ones are written back.
            For Each r As DataRow In antes.Rows
                ' Only departments that are now missing are reinserted. Existing rows, including
                ' the ones this test just wrote, are left as they are.
                If CInt(Scalar("SELECT COUNT(*) FROM eDepartamentoContable WHERE CveCtaContable = '" & r(0).ToString & "'")) = 0 Then Insert("eDepartamentoContable", "CveCtaContable", r(0), "Descripcion", r(1), "NivelSum", r(2))
            Next
            IO.Directory.Delete(carpeta, True)
        End Try
    End Sub

    <Fact>
    Public Sub ClosingScreens_ChecksNoFieldTheUserNeverLeft()
        Install()
        ' SINF#0 (its final month starts blank) and the DIOT marking (month and year blank) close without a word.
        Dim abiertas As New List(Of Form)
        ' Both screens open with fields the user never filled in. Closing them must not set off
        ' validation messages.
        For Each clave In {"SINF#0", "DIOT"}
            Assert.Empty(Dialogos.Ejecuta(clave, Sub(f)
                                                     f.Close()
                                                     ' A form that is still visible after Close refused
                                                     ' to close. It is recorded as a failure and
                                                     ' cancelled so the run can continue.
                                                     If f.Visible Then abiertas.Add(f) : f.DialogResult = DialogResult.Cancel
                                                 End Sub))
        Next
        Assert.Empty(abiertas)
    End Sub

    <Fact>
    Public Sub SINF7_WithoutTheStatisticsBook_SaysSo_WithItCapturesANewStatistic()
        Install()
        ' Before the eEstadisticas book exists, SINF#7 reports that the book cannot be loaded, and
        ' shows nothing else.
        Assert.Equal({"No se pudo cargar el book [eEstadisticas]."}, Dialogos.Ejecuta("SINF#7", Nothing))
        ' The user defines the book (the shared database keeps it, hence one test), adds a statistic and saves it.
        Dim t As New CLS_Template With {.Description = "eEstadisticas"}
        t.Fields.Add(New CLS_Template_Fields With {.FieldName = "Concepto", .Description = "Concepto"})
        ' Valor is typed NUMERO, so its column rejects text. Concepto keeps its default type.
        t.Fields.Add(New CLS_Template_Fields With {.FieldName = "Valor", .Description = "Valor", .FieldType = "NUMERO"})
        Call New CLS_Book().VerifyBookStruct(New CLS_BookStructure("Sinf.Tests", New CLS_BookInfo With {.Name = "eEstadisticas", .HeaderTableName = "eEstadisticas", .Description = "eEstadisticas"}, "eEstadisticas", t))
        ' The Guid is a Concepto value unique to this run, so the final query finds only this
        ' test's row.
        Dim clave = Guid.NewGuid().ToString("N")
        Assert.Empty(Dialogos.Ejecuta("SINF#7", Sub(f)
                                                    ' If the screen has no "Nuevo" control, the callback
                                                    ' stops here and the final query finds no row.
                                                    If Not Controles(f).Any(Function(c) c.Text = "Nuevo") Then Return ' nothing to capture with
                                                    Pulsa(f, "Nuevo")
                                                    ' The record is filled through the GridView. The
                                                    ' DataGridView g is used only to type the invalid
                                                    ' value the way a user would.
                                                    Dim v = DirectCast(Campo(f, "View"), DevExpress.XtraGrid.Views.Grid.GridView)
                                                    Dim fila = v.FocusedRowHandle, g = Controles(f).OfType(Of DataGridView)().First()
                                                    v.SetRowCellValue(fila, "Concepto", clave)
                                                    ' A value the number column refuses, typed and saved: not taken, and the program goes on.
                                                    g.CurrentCell = g(g.Columns("colValor").Index, fila)
                                                    ' Typing "abc" and ending the edit makes the numeric
                                                    ' column refuse the value. The empty message list
                                                    ' checked after the screen closes shows that no
                                                    ' dialog was raised.
                                                    g.BeginEdit(True) : g.EditingControl.Text = "abc" : g.EndEdit()
                                                    Pulsa(f, "Guardar")
                                                    ' The current cell moves off the Valor column before
                                                    ' the value is set through the view, so the grid is
                                                    ' not left editing that cell.
                                                    g.CurrentCell = g(0, 0)
                                                    v.SetRowCellValue(fila, "Valor", 12.5)
                                                    Pulsa(f, "Guardar")
                                                End Sub))
        ' Saved twice: the second save (an update of the row the first one added) keeps its creation columns.
        Assert.Equal({"12.5"}, Tabla("SELECT Valor FROM eEstadisticas WHERE Concepto = '" & clave & "' AND num_doc > 0 AND CVE_BLOQ IS NOT NULL AND FHA_ALTA IS NOT NULL AND USUARIO IS NOT NULL"))
    End Sub

    <Fact>
    Public Sub JournalCapture_PANTALLAPOLIZAS_CapturesTheLinesOfItsEntry()
        Install()
        ' A capture of its own, so that its folios are this test's alone in the shared database.
        Dim captura = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza").GetOrCreateCapturaPoliza("T" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Dim caja = Cuenta("101"), banco = Cuenta("102"), gasto = Cuenta("601")
        ' The folio is the next one for March 2031 in this capture, so the two lines inserted
        ' below form a new entry.
        Dim folio = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_PolicyBAL().GetNextFolio_Serie_AnioMesProceso(2031, 3, captura.Id)
        For Each l In {New Object() {caja, 100, 0, 1}, New Object() {banco, 0, 100, 2}}
            ' The entry starts balanced: 100 debit on cash and 100 credit on the bank, as
            ' movements 1 and 2.
            Insert("ePoliza", "FolioPoliza", folio, "IdCapturaContable", captura.Id, "AnioProceso", 2031, "MesProceso", 3, "FechaPoliza", New Date(2031, 3, 5), "CveCtaContable", l(0), "Cargo", l(1), "Credito", l(2), "NumMovimiento", l(3))
        Next
        ' The user adds a debit to the expense account and saves (refused: unbalanced), then the credit that balances it.
        Dim partidas As New Queue(Of String())({New String() {gasto, "40", "0"}, New String() {caja, "0", "40"}})
        Dim lineas = 0
        Dim mensajes = Dialogos.Ejecuta("PANTALLAPOLIZAS", Sub(f)
                                                               ' The callback runs for every form that opens. Row
                                                               ' editors are told apart from the capture screen by
                                                               ' their type name.
                                                               If f.GetType().Name = "RowEditor" Then
                                                                   Dim cajas = Controles(f).ToList()
                                                                   ' A field's editor is found as the control that
                                                                   ' follows the label with that field's name in
                                                                   ' Controles' order. This relies on each label being
                                                                   ' listed just before its editor.
                                                                   Dim caja_ = Function(c As String) cajas(cajas.FindIndex(Function(x) TypeOf x Is Label AndAlso x.Text = c) + 1)
                                                                   ' The callback stops when the queue is empty or when
                                                                   ' the form has no CveCtaContable field. In both
                                                                   ' cases the editor is left unfilled.
                                                                   If partidas.Count = 0 OrElse Not cajas.Any(Function(x) x.Text = "CveCtaContable") Then Return
                                                                   Dim p = partidas.Dequeue()
                                                                   caja_("CveCtaContable").Text = p(0) : caja_("Cargo").Text = p(1) : caja_("Credito").Text = p(2)
                                                                   Pulsa(f, "Aceptar")
                                                                   Return
                                                               End If
                                                               Dim pantalla = DirectCast(f, LORVAVEX.MINETRA.WinForms.eBook.xEBC790010)
                                                               ' The entry's line count is taken when the screen
                                                               ' opens. If the grid's source is not a DataTable,
                                                               ' the count is 0. A count of 2 shows that the
                                                               ' capture id and folio parameters loaded this entry.
                                                               lineas = If(TryCast(Controles(pantalla).OfType(Of DevExpress.XtraGrid.GridControl)().First().DataSource, DataTable)?.Rows.Count, 0)
                                                               Dim boton = Function(t As String) pantalla.RibbonControl.Items.OfType(Of DevExpress.XtraBars.BarButtonItem)().First(Function(b) b.Caption = t)
                                                               ' The order matters. The first save sees debits of
                                                               ' 100 + 40 = 140 against credits of 100, so it is
                                                               ' refused. The second line brings credits to 140, so
                                                               ' the second save goes through.
                                                               boton("Nueva partida").PerformClick()
                                                               boton("Guardar").PerformClick()
                                                               boton("Nueva partida").PerformClick()
                                                               boton("Guardar").PerformClick()
                                                           End Sub, captura.Id.ToString, folio.ToString)
        Assert.Equal(2, lineas)
        ' Only the refused save produces a message. Its totals, 140 and 100, come from the first
        ' added line.
        Assert.Equal({"Guardar: Póliza está descuadrada, Cargos = 140 y Créditos = 100"}, mensajes)
        ' The added lines follow the existing ones as movements 3 and 4. Only rows with a positive
        ' NUM_DOC are compared.
        Assert.Equal({caja & ":100:0:1", banco & ":0:100:2", gasto & ":40:0:3", caja & ":0:40:4"},
                     Tabla(String.Format("SELECT CveCtaContable, Cargo, Credito, NumMovimiento FROM ePoliza WHERE FolioPoliza = {0} AND IdCapturaContable = {1} AND AnioProceso = 2031 AND MesProceso = 3 AND NUM_DOC > 0 ORDER BY NumMovimiento", folio, captura.Id)))
    End Sub

End Class
