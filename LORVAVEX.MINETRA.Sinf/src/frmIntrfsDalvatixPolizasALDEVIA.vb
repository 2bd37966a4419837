' Loads configuration when the form opens, lists invoices for a chosen date range in a grid, and
' carries the settings later entry-generation steps need. The load handler checks three setups in
' turn: the "eFact_Folios" book, at least one invoice series, and the "PolizaCxC" capture screen.
' Any that is missing stops the form. It then fills the shared fields: operation types, series,
' general config, capture id and entry date. The view button reads the dates, fetches the invoice
' table, adds two working columns and binds it to the grid.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.Common
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf

Partial Public Class frmIntrfsDalvatixPolizasALDEVIA
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    Friend WithEvents PanelControlPrincipal As DevExpress.XtraEditors.PanelControl
    Friend WithEvents LayoutControl1 As DevExpress.XtraLayout.LayoutControl
    Friend WithEvents FhaFinal As DevExpress.XtraEditors.DateEdit
    Friend WithEvents FhaInicial As DevExpress.XtraEditors.DateEdit
    Friend WithEvents LayoutControlGroup1 As DevExpress.XtraLayout.LayoutControlGroup
    Friend WithEvents FhaInicialLayoutControlItem As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents FhaFinalLayoutControlItem As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents GridControl1 As DevExpress.XtraGrid.GridControl
    Friend WithEvents GridView1 As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents GridColumn6 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumn4 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumn5 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumn7 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumn1 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumn2 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumn3 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumn8 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumn9 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumn10 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumn11 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents btnViewInvoices As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPage1 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroup1 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents btnProcess As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents LargeImageCollection As DevExpress.Utils.ImageCollection
    Friend WithEvents SerieFacturas As System.Windows.Forms.ComboBox
    Friend WithEvents SerieLayoutControlItem As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents GridColumn12 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumn13 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents btnAltaCuentaClientes As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAltaCuentaProductos As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPageGroup2 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents btnIrFactura As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnIrPoliza As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPageGroup3 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents btnRptePolizas As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnIrPolizaCancelacion As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnViewCancelInvoices As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents TiposOperacion As System.Windows.Forms.ComboBox
    Friend WithEvents TiposOperacionLayoutControlItem1 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents CveFiltroMetodoDePagoLabel As System.Windows.Forms.Label
    Friend WithEvents FiltroMetodoDePagoLabel As System.Windows.Forms.Label
    Friend WithEvents FiltroMetodoDePagoLabel1 As System.Windows.Forms.Label
    Friend WithEvents btnPendientesBarButtonItem As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' Its name matches the Boolean column that btnViewInvoices adds to the invoice table before
    ''' binding.
    ''' </summary>
    Friend WithEvents EstatusImportacionGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents EstatusImportacionRepositoryItemCheckEdit As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit

    ''' <summary>
    ''' Read only at the end of the load handler, so it must be set before the form's Load event
    ''' runs; when True, loading finishes by calling FacturaPendientesContabilizar.
    ''' </summary>
    Public Property lPend_Conta_Mostrar() As Boolean
        Get
            Return m_lPend_Conta_Mostrar
        End Get
        Set(value As Boolean)
            m_lPend_Conta_Mostrar = value
        End Set
    End Property

    Private Sub frmIntrfsDalvatixPolizas_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            FormNameBarStaticItem.Caption = "frmIntrfsDalvatixPolizasCOPA"
            ' Both pickers start at the current date and time, so the empty-date checks in
            ' btnViewInvoices pass unless a user clears a picker.
            FhaInicial.DateTime = Now
            FhaFinal.DateTime = Now
            ' The book's HeaderTableName is the source table handed to CargaSeries below.
            Dim oBook As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo = (New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book).GetBook("eFact_Folios")

            If oBook Is Nothing Then
                MessageBox.Show("No está configurado el Módulo @Dalvatix.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.Dispose()
                Me.Close()
                Exit Sub
            End If

            ' Operation types and series are both filled before loadCombos runs.
            dtTiposOperacion = CargaTiposOperacion()
            dtSeries = CargaSeries(oBook.HeaderTableName)

            ' A series table with zero rows ends loading here, before any config is read.
            If dtSeries.Rows.Count = 0 Then
                MessageBox.Show("No está configurada ninguna Serie de Facturas, en Módulo @Dalvatix.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.Dispose()
                Me.Close()
                Exit Sub
            End If

            loadCombos()
            ' Supplies the FiltraFacturasAPolizas flag and filter key used for the labels below.
            ConfigInfo = DirectCast(ConfigBAL, LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Sinf.CLS_GeneralConfigBAL).GetEntityObject
            PolicyConfigInfo = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_PolicyConfigInfo
            cxc_PolicyConfigBAL = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL
            ' The object created on the line above is replaced by this lookup's result, so the
            ' Nothing check tests only what the lookup returns.
            PolicyConfigInfo = cxc_PolicyConfigBAL.GetCapturaPolizaCxC_CxP("PolizaCxC")
            ' Like the checks above, this closes the form before the capture id, entry date and
            ' filter labels below are set.
            If PolicyConfigInfo Is Nothing Then
                MessageBox.Show("No está configurada la Pantalla de Pólizas clave: 'PolizaCxC'")
                Me.Dispose()
                Me.Close()
                Exit Sub
            End If

            idCaptura_PolizaCxC = PolicyConfigInfo.Id
            obtieneMesAnioProceso()
            ' Called right after obtieneMesAnioProceso, so it reads AnioProceso and MesProceso as
            ' that call leaves them; with month 3 the entry date is day 1 of month 3 at 12:00:00.
            fechaPoliza_ = New DateTime(AnioProceso, MesProceso, 1, 12, 0, 0)

            ' All three labels are hidden first and shown only when the flag equals "S"; any other
            ' value, empty included, leaves them hidden.
            FiltroMetodoDePagoLabel.Visible = False
            FiltroMetodoDePagoLabel1.Visible = False
            CveFiltroMetodoDePagoLabel.Visible = False
            If ConfigInfo.FiltraFacturasAPolizas = "S" Then
                FiltroMetodoDePagoLabel.Visible = True
                FiltroMetodoDePagoLabel1.Visible = True
                CveFiltroMetodoDePagoLabel.Visible = True
                CveFiltroMetodoDePagoLabel.Text = ConfigInfo.CveFiltroFacturasAPolizas
            End If
            If lPend_Conta_Mostrar Then FacturaPendientesContabilizar()
        Catch ex As Exception
            ' Any exception during setup is shown with the handler name as prefix, and the form is
            ' closed.
            MessageBox.Show("frmIntrfsDalvatixPolizas_Load:" & ex.Message)
            Me.Close()
            Me.Dispose()
        End Try


    End Sub

    Private Sub btnViewInvoices_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnViewInvoices.ItemClick
        ' For a DateTime, Nothing is DateTime.MinValue, so this catches a cleared picker.
        If FhaInicial.DateTime = Nothing Then
            MessageBox.Show("Favor de seleccionar Fecha Inicial.")
            Exit Sub
        End If

        If FhaFinal.DateTime = Nothing Then
            MessageBox.Show("Favor de seleccionar Fecha Final.")
            Exit Sub
        End If

        Try
            ' A Nothing result skips binding, and the grid keeps whatever it showed before with no
            ' message.
            dtFacturas = carga_dtFacturas()
            If dtFacturas IsNot Nothing Then
                ' Each column is added only when absent, because DataTable.Columns.Add with an
                ' existing name throws; this keeps repeated clicks and source tables that already
                ' carry the column working.
                If dtFacturas.Columns.Contains("EstatusImportacion") = False Then
                    dtFacturas.Columns.Add("EstatusImportacion", GetType(Boolean))
                End If

                If dtFacturas.Columns.Contains("Mensaje") = False Then
                    dtFacturas.Columns.Add("Mensaje", Type.GetType("System.String"))
                End If
                ' Each click rebinds the grid to the newly fetched table and replaces earlier
                ' results.
                GridControl1.DataSource = dtFacturas
                ' An empty result is still bound, which clears the grid, and then the user is told
                ' no invoices matched.
                If dtFacturas.Rows.Count = 0 Then MessageBox.Show("No hay Facturas en ese rango de fechas.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            ' Unlike a failure during load, an error here only shows a message, and the form stays
            ' open for another try.
            MessageBox.Show("btnViewInvoices_Click:" & ex.Message)
        End Try
    End Sub


End Class
