' Plain screens of Sinf's journal imports, budgets, financial statements and
' consolidation options, written from the options that open them (CLS_MenuOption.Importaciones/.Interfases) and the SinfCore routines.
Imports DevExpress.XtraEditors
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.Sinf.Classes

''' <summary>A journal file of another system read into the grid and posted through the import process
''' (eConfigImportaPoliza) whose name is the system's.</summary>
Public Class frmImportaArchivoPoliza
    Inherits frmSinfProceso
    ''' <summary>
    ''' The import configuration is chosen by this name. By default it is the caption given to the
    ''' constructor, so each subclass's title doubles as the NombreProceso it posts through.
    ''' </summary>
    Protected Overridable ReadOnly Property Proceso As String
        Get
            Return Text
        End Get
    End Property
    ''' <summary>
    ''' Initial folder for the file dialog; an empty string leaves the dialog at its own default.
    ''' </summary>
    Protected Overridable ReadOnly Property Carpeta As String
        Get
            Return ""
        End Get
    End Property

    Public Sub New(ByVal titulo As String)
        MyBase.New(titulo)
        ' A cancelled dialog returns an empty path and leaves the grid as it was. Otherwise the
        ' read table becomes the grid's source, and Contabilizar later posts that table, including
        ' any edits made in the grid.
        AgregaBoton("Abrir archivo", Sub()
                                         Dim f = EligeArchivo("Archivos (*.txt;*.csv;*.xls;*.xlsx)|*.txt;*.csv;*.xls;*.xlsx|Todos|*.*", Carpeta)
                                         If f <> "" Then Muestra(LeeArchivo(f))
                                     End Sub)
        AgregaBoton("Contabilizar", AddressOf Contabiliza)
    End Sub

    ''' <summary>
    ''' Matches Proceso against the trimmed NombreProceso of the help table, ignoring case, so a row
    ''' holding "NATURA " is found for Proceso "natura". The first match wins, and its NumProceso
    ''' reloads the full configuration. No match throws, and the button wrapper shows that as a
    ''' warning.
    ''' </summary>
    Protected Overridable Function Configuracion() As SinfCore.EntityObjects.CLS_ConfigImportaPolizaInfo
        Dim r = SinfCore.DataLayer.CLS_ConfigImportaPolizaDAL.GetSimpleHelpTable().Rows.Cast(Of DataRow)().
            FirstOrDefault(Function(x) String.Equals(x("NombreProceso").ToString.Trim, Proceso, StringComparison.OrdinalIgnoreCase))
        If r Is Nothing Then Throw New Exception(String.Format("No existe el proceso de importación [{0}] en la configuración de importación de pólizas.", Proceso))
        Return SinfCore.DataLayer.CLS_ConfigImportaPolizaDAL.GetEntityObject(CInt(r("NumProceso")))
    End Function

    Private Sub Contabiliza()
        If Tabla Is Nothing OrElse Tabla.Rows.Count = 0 Then Throw New Exception("No hay movimientos cargados.")
        Dim bal As New CLS_ImportaPolizaBAL()
        ' When the general configuration enables account equivalence, the grid's table is
        ' converted in place before posting, so the converted accounts are the ones posted. A
        ' missing configuration makes the condition Nothing, which If treats as False.
        If New CLS_ConfigGralBAL().GetEntityObject()?.IsCuentaEquivalencia Then bal.SetCuentaEquivalenciaToPoliza(Tabla)
        Dim folio = bal.ContabilizaPoliza(Configuracion(), Tabla)
        ' A folio of zero or less signals failure, and the reason is read from msjErr on the same
        ' BAL instance.
        If folio <= 0 Then Throw New Exception(bal.msjErr)
        MessageBox.Show("Póliza generada. Folio: " & folio, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
End Class

''' <summary>Daily journal of the front, food and beverage, payroll or store systems, from the folders of sinfConfigPolizasWSHE.</summary>
Public Class frmImportaPolizaDiariaWSHE
    Inherits frmImportaArchivoPoliza
    ''' <summary>
    ''' Set by the opener before the form is shown. It is both the process name looked up in the
    ''' import configuration and the key for the source folder.
    ''' </summary>
    Public Property TipoDeSistema As String = "FRONT"
    Public Sub New()
        MyBase.New("Importa póliza diaria")
    End Sub
    Protected Overrides ReadOnly Property Proceso As String
        Get
            Return TipoDeSistema
        End Get
    End Property
    Protected Overrides ReadOnly Property Carpeta As String
        Get
            ' The folder configuration is reread on every open. The checks run in order and
            ' Contains is case-sensitive: "NOMINA" is tested first; an "ALM" value containing "2",
            ' such as "ALM2", picks DirectorioAlmacen2 and other "ALM" values pick
            ' DirectorioAlmacen; then "AYB"; anything else, including the default "FRONT", falls
            ' to DirectorioFront.
            Dim c = New SinfCore.DataLayer.CLS_sinfConfigPolizasWSHEdal().GetConfigInfo()
            If c Is Nothing Then Return ""
            If TipoDeSistema.Contains("NOMINA") Then Return c.DirectorioNomina
            If TipoDeSistema.Contains("ALM") Then Return If(TipoDeSistema.Contains("2"), c.DirectorioAlmacen2, c.DirectorioAlmacen)
            If TipoDeSistema.Contains("AYB") Then Return c.DirectorioAyB
            Return c.DirectorioFront
        End Get
    End Property
    ''' <summary>
    ''' Retitling here leaves the configuration lookup alone, because Proceso is overridden to read
    ''' TipoDeSistema rather than Text.
    ''' </summary>
    Private Sub frmImportaPolizaDiariaWSHE_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = "Importa póliza diaria " & TipoDeSistema
    End Sub
End Class

''' <summary>
''' The title passed to the base is the NombreProceso looked up, so it must equal the configuration
''' row's name apart from case and the row's surrounding spaces.
''' </summary>
Public Class frmImportaPolizaDiariaNATURA
    Inherits frmImportaArchivoPoliza
    Public Sub New()
        MyBase.New("NATURA")
    End Sub
End Class

Public Class frmImportaPolizaDiariaOPERA
    Inherits frmImportaArchivoPoliza
    Public Sub New()
        MyBase.New("OPERA")
    End Sub
End Class

Public Class frmImportaPolizasBravorio
    Inherits frmImportaArchivoPoliza
    Public Sub New()
        MyBase.New("BRAVORIO")
    End Sub
End Class

Public Class frmProcesoXLS
    Inherits frmImportaArchivoPoliza
    Public Sub New()
        MyBase.New("QR_EXCEL")
    End Sub
End Class

''' <summary>Budget plan layout (TXT) written into the accounting system's budget book.</summary>
Public Class frmSubeLayoutTXTPresupuesto
    Inherits frmImportaXLSpresupuesto
    ''' <summary>
    ''' The implicit call to frmImportaXLSpresupuesto's parameterless constructor builds the editors
    ''' and buttons first. Only the caption changes here, and the caption plays no part in the
    ''' budget import.
    ''' </summary>
    Public Sub New()
        Text = "Importar Presupuestos Plan/Real"
    End Sub
End Class

''' <summary>Trial-balance layout (TXT) posted through import process number prop_NumProcesoImportacion.</summary>
Public Class frmSubeLayoutTXTBalanza
    Inherits frmImportaArchivoPoliza
    ''' <summary>
    ''' A positive number selects the configuration directly by NumProceso; the default 0 falls back
    ''' to the name lookup on TXTLAYOUTREAL.
    ''' </summary>
    Public Property prop_NumProcesoImportacion As Integer
    Public Sub New()
        MyBase.New("TXTLAYOUTREAL")
    End Sub
    Protected Overrides Function Configuracion() As SinfCore.EntityObjects.CLS_ConfigImportaPolizaInfo
        If prop_NumProcesoImportacion > 0 Then Return SinfCore.DataLayer.CLS_ConfigImportaPolizaDAL.GetEntityObject(prop_NumProcesoImportacion)
        Return MyBase.Configuracion()
    End Function
End Class

''' <summary>The budget book (IdBookPresupuestos) of an accounting system, by year.</summary>
Public Class frmPresupuestoBase
    Inherits frmSinfProceso
    ''' <summary>
    ''' Copied into the Sistema editor on Load, so it must be set before the form is shown; the user
    ''' can still edit the key afterwards.
    ''' </summary>
    Public Property prop_claveSistemaContable As String = ""
    Protected ReadOnly Sistema As TextEdit = AgregaEditor(Of TextEdit)("Sistema contable")
    Protected ReadOnly AnioEdit As SpinEdit = AgregaEditor(Of SpinEdit)("Año", 80)

    Public Sub New(ByVal titulo As String)
        MyBase.New(titulo)
        ' Whole numbers without grouping keep the year as plain digits, and Datos and Importa both
        ' read it back through CInt(AnioEdit.Value).
        AnioEdit.DecimalPlaces = 0 : AnioEdit.ThousandsSeparator = False : AnioEdit.Value = Today.Year
        AddHandler Load, Sub() Sistema.Text = prop_claveSistemaContable
    End Sub

    Protected Function Libro() As CoreFoundation.eBook.EntityObjects.CLS_BookInfo
        ' The accounting system is found by the trimmed editor text. An unknown key, or one
        ' without a positive IdBookPresupuestos, throws before any book is opened.
        Dim s = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_AccountingSystemBAL().GetEntityObjects(Sistema.Text.Trim)
        If s Is Nothing OrElse s.IdBookPresupuestos <= 0 Then Throw New Exception("El sistema contable no tiene book de presupuestos.")
        Return New CLS_Book().GetBook(s.IdBookPresupuestos)
    End Function

    Protected Function Datos() As CLS_BookDataset
        ' Only the selected year's rows with num_doc above zero are loaded, so the export and the
        ' import's replacement both act on that slice of the book alone.
        Return New CLS_BookDataset(Libro().Name, String.Format("CveAnioEjer = {0} AND num_doc > 0", CInt(AnioEdit.Value)))
    End Function
End Class

Public Class frmExportaXLSpresupuesto
    Inherits frmPresupuestoBase
    Public Sub New()
        MyBase.New("Exportar presupuesto a Excel")
        AgregaBoton("Cargar", Sub() Muestra(Datos().HeaderTable))
        ' Exports whatever the grid currently holds, so Cargar must run first for the year in the
        ' editor.
        AgregaBoton("Exportar a Excel", Sub() LORVAVEX.PROCNASA.BusinessLayer.CLS_Excel.ExportAndOpenExcelFile(Grid))
    End Sub
End Class

''' <summary>Replaces the year's budget rows with those of an Excel sheet whose columns carry the book's field names.</summary>
Public Class frmImportaXLSpresupuesto
    Inherits frmPresupuestoBase
    Public Sub New()
        MyBase.New("Importar presupuesto de Excel")
        AgregaBoton("Abrir archivo", Sub()
                                         Dim f = EligeArchivo("Excel (*.xls;*.xlsx)|*.xls;*.xlsx|Texto (*.txt;*.csv)|*.txt;*.csv")
                                         If f <> "" Then Muestra(LeeArchivo(f))
                                     End Sub)
        AgregaBoton("Importar", AddressOf Importa)
    End Sub

    ''' <summary>
    ''' Deletes every loaded row of the year, adds one new row per file row, and writes both in a
    ''' single Update. A file with headers but no data rows still clears the year.
    ''' </summary>
    Private Sub Importa()
        If Tabla Is Nothing Then Throw New Exception("Abra el archivo del presupuesto.")
        Dim ds = Datos()
        ' Rows fetched from the book are only marked Deleted and stay in the collection, so
        ' deleting inside this loop does not break the enumeration.
        For Each r As DataRow In ds.HeaderTable.Rows : r.Delete() : Next
        For Each r As DataRow In Tabla.Rows
            Dim n = ds.HeaderTable.NewRow()
            For Each c As DataColumn In Tabla.Columns
                ' Only file columns that exist in the book are copied, and num_doc is never taken
                ' from the file. Empty or null cells are skipped, so those fields keep their
                ' column defaults. A file header "Cuenta" matches a book column "cuenta", because
                ' DataColumnCollection.Contains ignores case.
                If ds.HeaderTable.Columns.Contains(c.ColumnName) AndAlso c.ColumnName.ToLower <> "num_doc" AndAlso r(c).ToString <> "" Then n(c.ColumnName) = r(c)
            Next
            ' The year always comes from the editor, overriding any CveAnioEjer column in the
            ' file.
            n("CveAnioEjer") = CInt(AnioEdit.Value)
            ds.HeaderTable.Rows.Add(n)
        Next
        ds.Update()
        MessageBox.Show("Presupuesto importado: " & Tabla.Rows.Count & " renglones.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
End Class

''' <summary>Statistics capture: the rows of the eEstadisticas book, edited in the grid and saved.</summary>
Public Class frmEstadisticas
    Inherits frmSinfProceso
    Private Ds As CLS_BookDataset
    Public Sub New()
        MyBase.New("Captura de estadísticas")
        ' Ds is created only on Load, so both buttons depend on the form having loaded. Guardar
        ' writes every added and edited grid row back to eEstadisticas.
        AgregaBoton("Nuevo", AddressOf View.AddNewRow)
        AgregaBoton("Guardar", Sub()
                                   Ds.Update()
                                   Estado.Text = "Guardado."
                               End Sub)
        AddHandler Load, Sub()
                             Ds = New CLS_BookDataset("eEstadisticas", "num_doc > 0")
                             ' A book that cannot be loaded closes the form before the grid is
                             ' ever bound.
                             If Ds.HeaderTable Is Nothing Then MessageBox.Show("No se pudo cargar el book [eEstadisticas].", Text, MessageBoxButtons.OK) : Close() : Return
                             Muestra(Ds.HeaderTable)
                         End Sub
    End Sub
End Class

''' <summary>Financial statements: fills the level columns of the chart of accounts and builds the master catalog for the back office.</summary>
Public Class frmEFpreparaInfoBackMinetra
    Inherits frmSinfProceso
    Public Sub New()
        Me.New("Preparar información de estados financieros")
    End Sub
    Protected Sub New(ByVal titulo As String)
        MyBase.New(titulo)
        AgregaBoton("Preparar", AddressOf Prepara)
        Grid.Visible = False
        Size = New Size(520, 160)
    End Sub
    Protected Overridable Sub Prepara()
        Using f As New frmCatalogoMaestroBackMinetra With {.prop_silencioso = False}
            f.ShowDialog(Me)
        End Using
    End Sub
End Class

''' <summary>The same preparation for every accounting system of the consolidation (EmpresasConsolida).</summary>
Public Class frmEFpreparaInfoBackMinetraMultiple
    Inherits frmEFpreparaInfoBackMinetra
    Public Sub New()
        MyBase.New("Preparar información de estados financieros (multiempresa)")
    End Sub
    ''' <summary>
    ''' ShowDialog is modal, so the consolidation screen opens only after the catalog screen closes.
    ''' </summary>
    Protected Overrides Sub Prepara()
        MyBase.Prepara()
        Using f As New frmConsolidaEmpresa()
            f.ShowDialog(Me)
        End Using
    End Sub
End Class

''' <summary>Full close of the financial statements of an accounting system: preparation and consolidation.</summary>
Public Class frmEFcierreCompleto
    Inherits frmEFpreparaInfoBackMinetra
    Public Property prop_claveSistemaContable As String = ""
    Public Sub New()
        MyBase.New("Cierre completo de estados financieros")
    End Sub
    ''' <summary>
    ''' Unlike the base, this runs the catalog silently, then the company and budget consolidations
    ''' one after another, each waiting for the previous dialog to close. Only frmConsolidaEmpresa
    ''' receives the system key.
    ''' </summary>
    Protected Overrides Sub Prepara()
        Using f As New frmCatalogoMaestroBackMinetra With {.prop_silencioso = True}
            f.ShowDialog(Me)
        End Using
        Using f As New frmConsolidaEmpresa With {.prop_claveSistemaContable = prop_claveSistemaContable}
            f.ShowDialog(Me)
        End Using
        Using f As New frmConsolidaPresupuesto()
            f.ShowDialog(Me)
        End Using
    End Sub
End Class

''' <summary>Consolidation of the projects' accounts, departments and balances of a year (CLS_ConsolidaLorvavexBAL).</summary>
Public Class frmConsolidaLORVAVEX
    Inherits frmSinfProceso
    Private ReadOnly Proyectos As TextEdit = AgregaEditor(Of TextEdit)("Proyectos (separados por coma)", 200)
    Private ReadOnly Destino As TextEdit = AgregaEditor(Of TextEdit)("Proyecto consolidador")
    Private ReadOnly AnioEdit As SpinEdit = AgregaEditor(Of SpinEdit)("Año", 80)
    ''' <summary>
    ''' The log lives as long as the form and is never cleared, so each Consolidar run appends its
    ''' lines after the previous run's.
    ''' </summary>
    Private ReadOnly Bitacora As New DataTable

    Public Sub New()
        MyBase.New("Consolidación")
        AnioEdit.DecimalPlaces = 0 : AnioEdit.ThousandsSeparator = False : AnioEdit.Value = Today.Year
        Bitacora.Columns.Add("Paso")
        AgregaBoton("Consolidar", AddressOf Consolida)
    End Sub

    Private Sub Consolida()
        ' Entries are trimmed and empty ones dropped, so "A, B,,C " becomes A, B and C.
        Dim lista = Proyectos.Text.Split(","c).Select(Function(p) p.Trim).Where(Function(p) p <> "").ToList()
        Dim cb As New LORVAVEX.PROCNASA.BackgroundTask.CLS_BackgroundCallBack()
        Dim errores As New List(Of String)
        AddHandler cb.GralCallBack, Sub(s, e)
                                        ' Non-empty parts are joined with spaces. In Visual Basic
                                        ' a Nothing string equals "", so missing messages drop out
                                        ' too. Each distinct ERROR message is kept once, and
                                        ' DoEvents lets the grid repaint between steps.
                                        Bitacora.Rows.Add(String.Join(" ", {e.Response.StepCustom, e.Response.MssgGral, e.Response.MssgDet, e.Response.MssgError}.Where(Function(m) m <> "")))
                                        If e.Response.StepCustom = "ERROR" AndAlso Not errores.Contains(e.Response.MssgError) Then errores.Add(e.Response.MssgError)
                                        Application.DoEvents()
                                    End Sub
        Muestra(Bitacora)
        Dim bal As New CLS_ConsolidaLorvavexBAL()
        ' Accounts, departments and balances run in that order whatever each step reports. Errors
        ' surface only after all three finish, in one exception that the button wrapper shows.
        bal.GetAccount(cb, lista, Destino.Text.Trim)
        bal.GetAccountDep(cb, lista, Destino.Text.Trim)
        bal.GetBalance(cb, AnioEdit.Value.ToString("0"), lista, Destino.Text.Trim)
        If errores.Count > 0 Then Throw New Exception(String.Join(vbCrLf, errores))
        Estado.Text = "Consolidación terminada."
    End Sub
End Class

Namespace Forms
    ''' <summary>SAT electronic accounting XML of the company's certificates (the screen of GENERAXML).</summary>
    Public Class xSIC130011
        Inherits frmContabilidadElectronicaXML
    End Class
End Namespace
