' Windows form that lists electronic invoices (CFDI) for one company, picks some with grid check
' marks, and lets the user view, export or re-import their XML. Rows come from the service proxy
' for a date range, or from a stored procedure that returns duplicated folios. All data-changing
' handlers share the same pattern: the bEnableEvents flag blocks re-entry, the cursor shows
' waiting, and a Finally block restores state. TempGridCheckMarksSelection is created in Load and
' is read by every handler that acts on selected rows. Import and file export both write files
' through ExportSelectedCFDIs.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.PROCNASA.Classes
Imports LORVAVEX.MINETRA.WinForms.Common.Classes
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Dalvatix
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Dalvatix
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer
Imports CLS_ComprobanteBAL = LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.CLS_ComprobanteBAL
Imports LORVAVEX.PROCNASA.Interfaces
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Interfaces
Imports CFDLib.Bussines
Imports System.IO
Imports System.Xml

Public Class xFEC580010
    Implements iDocumentable

    Protected bStart As Boolean = True
    ''' <summary>
    ''' Re-entry guard for the handlers: each one runs only while this is True, sets it False for
    ''' its work, and resets it in Finally. This matters because SetProgramMessage calls
    ''' Application.DoEvents, which can dispatch another click in the middle of a handler.
    ''' </summary>
    Protected bEnableEvents As Boolean = True
    ''' <summary>
    ''' Tracks which rows of GridView1 are checked; it stays Nothing until Load runs, so every
    ''' handler that uses it depends on Load having run first.
    ''' </summary>
    Private TempGridCheckMarksSelection As MINETRA.WinForms.Common.GridCheckMarksSelection
    Private DalvatixPermissions As PROCNASA.Classes.CLS_PERMISOS
    Private InvoiceFunctions As CLS_Invoices
    ''' <summary>
    ''' Starts empty, so the help button is hidden unless a URL is assigned before the form's Load
    ''' event fires.
    ''' </summary>
    Private m_UrlDocumentation As String = ""

    Public Property UrlDocumentation As String Implements iDocumentable.UrlDocumentation
        Get
            Return m_UrlDocumentation
        End Get
        Set(value As String)
            m_UrlDocumentation = value
        End Set
    End Property
    Public Property ProgramadorAutor As String Implements iDocumentable.ProgramadorAutor
    Public Property FechaCreacionFormulario As Date Implements iDocumentable.FechaCreacionFormulario
    Public Property DescripcionFormulario As String Implements iDocumentable.DescripcionFormulario
    Public Property FechaModificacionFormulario As Date Implements iDocumentable.FechaModificacionFormulario
    Public Property ProgramadorUltimaModificacion As String Implements iDocumentable.ProgramadorUltimaModificacion

    Private Sub eBookGeneralRibbonForm_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Escape closes the form the same way the exit button does.
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub ExitBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ExitBarButtonItem.ItemClick
        Me.Close()
    End Sub

    Private Sub eBookGeneralRibbonForm_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        ''la version
        Me.VersionBarStaticItem.Caption = Application.ProductVersion
        ''nombre del que inicio sesion
        If PROCNASA.[GLOBAL].gUsuario IsNot Nothing Then Me.UserNameBarStaticItem.Caption = PROCNASA.[GLOBAL].gUsuario.Nombre
        ''el mensaje del sistema
        Me.ProgramMessageBarStaticItem.Caption = ""
        ''determina si el help esta disponible
        If String.IsNullOrEmpty(Me.UrlDocumentation) Then Me.HelpBarButtonItem.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        ''el nombre de la forma
        Me.FormNameBarStaticItem.Caption = MyBase.Name
        ' Creates the check-mark selection over GridView1; later data-source changes keep using
        ' this same instance.
        TempGridCheckMarksSelection = New MINETRA.WinForms.Common.GridCheckMarksSelection(GridView1)
    End Sub
    Private Sub HelpBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles HelpBarButtonItem.ItemClick
        If bEnableEvents Then
            bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            ' Process.Start with a URL hands it to the shell, so the default browser opens the
            ' documentation.
            Try
                ''verificamos si la documentacion es valida
                If Not String.IsNullOrEmpty(Me.UrlDocumentation) Then
                    ''abrimos la pagina web para ver la documentacion
                    Dim helpProcess As Process = Process.Start(Me.UrlDocumentation)
                End If
            Catch ex As Exception
                MessageBox.Show(String.Format("HelpBarButtonItem_ItemClick: {0}", ex.Message))
            Finally
                Me.SetProgramMessage("")
                bEnableEvents = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub
    Private Sub SearchSimpleButtonRFC_Click(sender As Object, e As EventArgs) Handles SearchSimpleButtonRFC.Click
        Dim InvoiceDAL As CLS_ComprobanteBAL
        Dim InvoiceDTTable As DataTable
        Dim InvoiceDataView As DataView
        If bEnableEvents Then
            bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            ' An Exit Sub inside this Try still runs the Finally block, so an early return on a
            ' validation failure still restores the flag and the cursor and clears the check
            ' marks.
            Try
                ''Creamos la instancia de DAL
                InvoiceDAL = New CLS_ComprobanteBAL
                ''Validamos las fechas
                If Me.InitialDateDateEdit.EditValue Is Nothing Then
                    MessageBox.Show("Debe seleccionar la fecha inicial.")
                    Me.InitialDateDateEdit.Focus()
                    Exit Sub
                End If
                If Me.FinalDateDateEdit.EditValue Is Nothing Then
                    MessageBox.Show("Debe seleccionar la fecha final.")
                    Me.FinalDateDateEdit.Focus()
                    Exit Sub
                End If
                ' The comparison is strict, so equal dates pass; for example, 5 to 5 returns one
                ' day's range, while 6 to 5 is rejected.
                If Me.FinalDateDateEdit.DateTime < Me.InitialDateDateEdit.DateTime Then
                    MessageBox.Show("La fecha inicial debe ser menor a la fecha final.")
                    Me.InitialDateDateEdit.Focus()
                    Exit Sub
                End If
                ''Obtenemos la compania fija, mas adelante con el RFC todos mostrara todos los RFC
                Dim CompaniaBAL = New CLS_CompaniaBAL
                Dim CompaniaInfo As CLS_CompaniaInfo
                ' The RFC used as the issuer filter always comes from the single company record,
                ' not from anything chosen on the form.
                CompaniaInfo = CompaniaBAL.GetCompaniaInfo
                Dim fa As CLS_DalvatixServiceProxy
                fa = New CLS_DalvatixServiceProxy
                ' The proxy returns a DataTable for the issuer's RFC between the two picked dates;
                ' that table becomes the grid's data through a DataView.
                InvoiceDTTable = fa.GetCFDIsXFechas(CompaniaInfo.Rfc, Me.InitialDateDateEdit.DateTime, Me.FinalDateDateEdit.DateTime)
                InvoiceDataView = New DataView(InvoiceDTTable)
                ' Sorting the view, not the table, orders the grid by Serie and then Folio, so
                ' rows with the same series appear grouped in folio order.
                InvoiceDataView.Sort = "Serie,Folio"
                Me.GridControlInvoices.DataSource = InvoiceDataView
            Catch ex As Exception
                MessageBox.Show(String.Format("SearchSimpleButton_Click: {0}", ex.Message))
            Finally
                ' Selection is cleared after every search, even a failed one, so check marks never
                ' refer to rows of an earlier data source.
                TempGridCheckMarksSelection.ClearSelection()
                SetProgramMessage("")
                bEnableEvents = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub
    Private Sub DuplicatedFoliosSimpleButton_Click(sender As Object, e As EventArgs) Handles DuplicatedFoliosSimpleButton.Click
        Dim InvoiceDAL As CLS_ComprobanteBAL
        Dim InvoiceDTTable As DataTable
        Dim InvoiceDataView As DataView
        Dim htParameters As Hashtable
        If bEnableEvents Then
            bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Try
                ''Creamos la instancia de DAL
                InvoiceDAL = New CLS_ComprobanteBAL
                ''Validamos las fechas
                If Me.InitialDateDateEdit.EditValue Is Nothing Then
                    MessageBox.Show("Debe seleccionar la fecha inicial.")
                    Me.InitialDateDateEdit.Focus()
                    Exit Sub
                End If
                If Me.FinalDateDateEdit.EditValue Is Nothing Then
                    MessageBox.Show("Debe seleccionar la fecha final.")
                    Me.FinalDateDateEdit.Focus()
                    Exit Sub
                End If
                If Me.FinalDateDateEdit.DateTime < Me.InitialDateDateEdit.DateTime Then
                    MessageBox.Show("La fecha inicial debe ser menor a la fecha final.")
                    Me.InitialDateDateEdit.Focus()
                    Exit Sub
                End If
                ''Obtenemos la compania fija, mas adelante con el RFC todos mostrara todos los RFC
                Dim CompaniaBAL = New CLS_CompaniaBAL
                Dim CompaniaInfo As CLS_CompaniaInfo
                CompaniaInfo = CompaniaBAL.GetCompaniaInfo
                ' The hashtable keys must match the stored procedure's parameter names exactly,
                ' including the @ prefix.
                htParameters = New Hashtable
                htParameters.Add("@EmisorRFC", CompaniaInfo.Rfc)
                htParameters.Add("@InitialDate", Me.InitialDateDateEdit.DateTime)
                htParameters.Add("@FinalDate", Me.FinalDateDateEdit.DateTime)
                ''Buscaos siempre en la base de datos de facturas emitidas
                InvoiceDTTable = PROCNASA.DataAccess.SqlHelper.GetTableFromStoredProcedure("usp_FoliosDuplicadosxRFC", htParameters, PROCNASA.[GLOBAL].CONFIG.CONN_STRING_CFD)
                ' When the helper returns Nothing, the grid keeps its previous data; only the
                ' selection is cleared in Finally.
                If InvoiceDTTable IsNot Nothing Then
                    InvoiceDataView = New DataView(InvoiceDTTable)
                    InvoiceDataView.Sort = "Serie,Folio"
                    Me.GridControlInvoices.DataSource = InvoiceDataView
                End If
            Catch ex As Exception
                MessageBox.Show(String.Format("SearchSimpleButton_Click: {0}", ex.Message))
            Finally
                TempGridCheckMarksSelection.ClearSelection()
                SetProgramMessage("")
                bEnableEvents = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub

    Private Sub ImportCFDIsBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ImportCFDIsBarButtonItem.ItemClick
        Dim ImportDirectoryPath As String
        Dim ImportCFDBAL As CLS_ImportCFDBAL
        Dim ImportedIndex As Integer
        Dim GeneralConfigBAL As BusinessLayer.CLS_GeneralConfigBAL
        If bEnableEvents Then
            bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Try
                ' Path.Combine keeps the trailing backslash, which ExportSelectedCFDIs needs
                ' because it appends file names by plain concatenation.
                ImportDirectoryPath = Path.Combine(Application.StartupPath, "TempImportPath\")
                ' The folder is deleted recursively and then recreated, so LoadFilesFromDirectory
                ' sees only the files exported for the current selection.
                If Directory.Exists(ImportDirectoryPath) Then Call Directory.Delete(ImportDirectoryPath, True)
                If Not Directory.Exists(ImportDirectoryPath) Then Call Directory.CreateDirectory(ImportDirectoryPath)
                ' Writes each checked row's XML into the temporary folder; with no rows checked,
                ' nothing is written and the count shown below is 0.
                Call ExportSelectedCFDIs(ImportDirectoryPath)
                GeneralConfigBAL = New BusinessLayer.CLS_GeneralConfigBAL
                ' The global configuration is loaded only once and then reused by later imports in
                ' the session.
                If gGeneralConfig Is Nothing Then gGeneralConfig = GeneralConfigBAL.LoadGeneralConfiguracion()
                ' Imports are made in the received direction; the imported directory comes from
                ' the configuration and the temp path points at the folder just filled.
                ImportCFDBAL = New CLS_ImportCFDBAL(CLS_ComprobanteInfo.eCFDDirection.Recibidos, gGeneralConfig.ImportedDirectory) With {.TempPath = ImportDirectoryPath}
                Call ImportCFDBAL.LoadFilesFromDirectory(ImportDirectoryPath)
                ImportedIndex = 0
                If ImportCFDBAL.ImportCFDXMLTable IsNot Nothing AndAlso ImportCFDBAL.ImportCFDXMLTable.Rows.Count > 0 Then
                    For Each Row As DataRow In ImportCFDBAL.ImportCFDXMLTable.Rows
                        Dim CFDIHandler As FacturaHandler
                        Dim xmlDoc As XmlDocument
                        CFDIHandler = New FacturaHandler
                        xmlDoc = New XmlDocument
                        ' Each row holds the full XML text under CFDXMLString; parsing it is
                        ' needed to read the document's version attribute.
                        xmlDoc.LoadXml(Row.Item("CFDXMLString").ToString)
                        ' Stores the version in the row before ImportCFD runs, because the trimmed
                        ' value is passed to that call.
                        Row.Item("Version") = CFDIHandler.GetDocumentAttribute(xmlDoc, "version")
                        ' Only imports that return True are counted; for example, three loaded
                        ' files with one failure report 2.
                        If ImportCFDBAL.ImportCFD(Row.Item("CFDFileName").ToString.Trim, Row.Item("Version").ToString.Trim, Row, "1", False, Nothing) Then
                            ImportedIndex += 1
                        End If
                    Next
                End If
                ' The message reports the number of successful imports, not the number of files
                ' loaded.
                MessageBox.Show(String.Format("Se importaron satisfatoriamente {0}.", ImportedIndex), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(String.Format("ImportCFDIsBarButtonItem_ItemClick: {0}", ex.Message))
            Finally
                Call SetProgramMessage("")
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

    Private Sub BarButtonItemVerXML_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItemVerXML.ItemClick
        Dim ComprobanteInfo As CLS_ComprobanteInfo
        Dim Viewer As xFEC750010
        If bEnableEvents Then
            bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Try
                ' Requires at least one checked row; when several are checked, only the first one
                ' (index 0) is displayed.
                If TempGridCheckMarksSelection.SelectedCount = 0 Then
                    MessageBox.Show("No se ha seleccionado ninguna Factura para Visualizar.")
                    Exit Sub
                End If
                Me.SetProgramMessage("Intentado mostrar el XML de la factura...")
                ComprobanteInfo = New CLS_ComprobanteInfo
                ' The viewer receives a new ComprobanteInfo that carries only the XML text from
                ' the row's CFDXML column.
                ComprobanteInfo.CFDXML = CStr(TryCast(TempGridCheckMarksSelection.GetSelectedRow(0), DataRowView)("CFDXML"))
                Viewer = New xFEC750010(ComprobanteInfo)
                ' The dialog is owned by the parent form when one exists; the form is disposed
                ' afterward because a form shown with ShowDialog is not disposed when it closes.
                Viewer.ShowDialog(Me.ParentForm)
                Viewer.Dispose()
            Catch ex As Exception
                MessageBox.Show(String.Format("BarButtonItemVerXML_ItemClick: {0}", ex.Message))
            Finally
                Me.SetProgramMessage("")
                bEnableEvents = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub

    Private Sub BarButtonItemXML_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItemXML.ItemClick
        Dim XMLFileName As String
        If bEnableEvents Then
            bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Try
                If TempGridCheckMarksSelection.SelectedCount = 0 Then
                    MessageBox.Show("No se ha seleccionado ninguna Factura para Visualizar.")
                    Exit Sub
                End If
                Me.SetProgramMessage("Intentado exportar el xml de las facturas seleccionadas...")
                If TempGridCheckMarksSelection.SelectedCount = 0 Then
                    MessageBox.Show("No se ha seleccionado ninguna Factura para Exportar.")
                    Exit Sub
                End If
                If TempGridCheckMarksSelection.SelectedCount > 0 Then
                    ' Answering No ends the handler silently, with no files written.
                    If MessageBox.Show("¿Desea exportar los XML seleccionados?.", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        Dim fbdFolder As New FolderBrowserDialog
                        ' The dialog's result is ignored; a cancel is detected by the empty
                        ' SelectedPath checked next.
                        fbdFolder.ShowDialog()
                        XMLFileName = fbdFolder.SelectedPath
                        If XMLFileName = "" Then
                            MessageBox.Show("No selecciono ningun directorio para guardar la información, favor de verificar")
                            Exit Sub
                        End If
                        ' The separator is appended because ExportSelectedCFDIs joins the folder
                        ' and file name without one.
                        XMLFileName = String.Format("{0}\", XMLFileName)
                        ExportSelectedCFDIs(XMLFileName)
                        MessageBox.Show(String.Format("Archivo(s) XML guardado(s) correctamente en: {0}.", XMLFileName), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If
            Catch ex As Exception
                MessageBox.Show(String.Format("BarButtonItemXML_ItemClick: {0}", ex.Message))
            Finally
                Me.SetProgramMessage("")
                bEnableEvents = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub

    Private Sub PreviewBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles PreviewBarButtonItem.ItemClick
        ' Preview, Excel export and the find panel all act on the grid's current view, not only on
        ' the checked rows.
        Call GridView1.ShowPrintPreview()
    End Sub

    Private Sub Export2ExcelBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles Export2ExcelBarButtonItem.ItemClick
        Call CLS_Excel.ExportAndOpenExcelFile(Me.GridControlInvoices)
    End Sub

    Private Sub SearchBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles SearchBarButtonItem.ItemClick
        Call GridView1.ShowFindPanel()
    End Sub

#Region "Funciones"
    Protected Sub SetProgramMessage(ByVal Message As String)
        ''mensaje
        Me.ProgramMessageBarStaticItem.Caption = Message
        ' DoEvents lets the status bar repaint at once during long synchronous work, and it can
        ' also dispatch queued input events; bEnableEvents keeps those from re-entering a handler.
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Writes one XML file per checked row into directorio, which must already end with a path
    ''' separator. Files are named Serie plus Folio, and a counter suffix is added to avoid
    ''' overwriting.
    ''' </summary>
    Private Sub ExportSelectedCFDIs(ByVal directorio As String)
        Dim XMLContent As String
        Dim SerieContent As String
        Dim FolioContent As String
        Dim CFDXmlDocument As XmlDocument
        Dim FinalPath As String
        For i = 0 To TempGridCheckMarksSelection.SelectedCount - 1
            XMLContent = TryCast(TempGridCheckMarksSelection.GetSelectedRow(i), DataRowView)("CFDXML").ToString.Trim
            SerieContent = TryCast(TempGridCheckMarksSelection.GetSelectedRow(i), DataRowView)("Serie").ToString.Trim
            FolioContent = TryCast(TempGridCheckMarksSelection.GetSelectedRow(i), DataRowView)("Folio").ToString.Trim
            CFDXmlDocument = New XmlDocument
            ' Parsing before saving means a row with invalid XML raises an exception to the
            ' caller; files for earlier rows stay on disk and later rows are not written.
            CFDXmlDocument.LoadXml(XMLContent)
            FinalPath = ""
            Dim Counter As Integer = 0
            Dim ConcatCounter As String = ""
            ' The first candidate has no suffix, and later ones add -1, -2 and so on. For example,
            ' Serie A and Folio 15 try A15.xml, then A15-1.xml, then A15-2.xml, until a name is
            ' free. When both values are empty, the first name tried is just .xml.
            Do
                If Counter > 0 Then ConcatCounter = String.Format("-{0}", Counter)
                Dim FinalFilename As String = String.Format("{0}{1}{2}.xml", SerieContent, FolioContent, ConcatCounter)
                FinalPath = String.Format("{0}{1}", directorio, FinalFilename)
                Counter += 1
            Loop While File.Exists(FinalPath)
            ' XmlDocument.Save rewrites the parsed document, so the file is not a byte-for-byte
            ' copy of the stored text.
            CFDXmlDocument.Save(FinalPath)
        Next
    End Sub
#End Region

End Class
