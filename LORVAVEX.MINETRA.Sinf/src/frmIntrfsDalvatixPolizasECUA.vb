' Declares the controls of a DevExpress ribbon form built on eBookGeneralRibbonForm. The layout
' holds a panel, two date editors and two combo boxes; a grid with its view, columns and a
' check-box repository editor; and ribbon pages, groups and buttons with a large-image collection.
' Every control is a Friend WithEvents field, so event handlers can bind to it with Handles
' clauses. One Boolean flag is exposed through a property.
Imports LORVAVEX.Data
Imports eFacturasCore.v4_0_4_4.eBook
Imports eFacturasCore.v4_0_4_4.eBook.Comunicacion
Imports eFacturasWinForms.v4_0_4_4.eBook
Imports eFacturasCore.v4_0_4_4.eBook.Serialization
Imports eFacturasCore.v4_0_4_4.eBook.Facturas
Imports eFacturasCore.v4_0_4_4.eBook.DatosXSD.ComprobanteV4
Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.Security
Imports SpreadsheetGear

Partial Class frmIntrfsDalvatixPolizasECUA
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    ''' <summary>
    ''' WithEvents makes each field a property: assigning a new control to it detaches Handles-bound
    ''' handlers from the old instance and attaches them to the new one.
    ''' </summary>
    Friend WithEvents PanelControlPrincipal As DevExpress.XtraEditors.PanelControl
    Friend WithEvents LayoutControl1 As DevExpress.XtraLayout.LayoutControl
    ''' <summary>
    ''' Both DateEdit fields appear in the layout through their own LayoutControlItem fields,
    ''' declared just below.
    ''' </summary>
    Friend WithEvents FhaFinal As DevExpress.XtraEditors.DateEdit
    Friend WithEvents FhaInicial As DevExpress.XtraEditors.DateEdit
    Friend WithEvents LayoutControlGroup1 As DevExpress.XtraLayout.LayoutControlGroup
    Friend WithEvents FhaInicialLayoutControlItem As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents FhaFinalLayoutControlItem As DevExpress.XtraLayout.LayoutControlItem
    ''' <summary>
    ''' The numbered column fields are listed out of numeric order. Field declaration order does not
    ''' by itself decide the order in which columns appear in the grid.
    ''' </summary>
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
    ''' <summary>
    ''' SerieFacturas and TiposOperacion are standard WinForms ComboBoxes, not DevExpress editors.
    ''' Each sits in the DevExpress layout through its own LayoutControlItem.
    ''' </summary>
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
    ''' <summary>
    ''' These three labels use the short type name Label rather than a fully qualified type like the
    ''' fields above.
    ''' </summary>
    Friend WithEvents CveFiltroMetodoDePagoLabel As Label
    Friend WithEvents FiltroMetodoDePagoLabel As Label
    Friend WithEvents FiltroMetodoDePagoLabel1 As Label
    Friend WithEvents btnPendientesBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents EstatusImportacionGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    ''' <summary>
    ''' A repository item carries editor settings for grid cells. This one is a check-box editor,
    ''' declared next to the column it is named with.
    ''' </summary>
    Friend WithEvents EstatusImportacionRepositoryItemCheckEdit As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents btnAltaDeptoProductos As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnViewInvoicesPendt As DevExpress.XtraBars.BarButtonItem

    ''' <summary>
    ''' As a Boolean field, it starts as False until the property setter assigns it.
    ''' </summary>
    Private m_lPend_Conta_Mostrar As Boolean

    ''' <summary>
    ''' The getter and setter only read and write the backing field. There is no validation or
    ''' change notification, so assigning it does not refresh the form.
    ''' </summary>
    Public Property lPend_Conta_Mostrar() As Boolean
        Get
            Return m_lPend_Conta_Mostrar
        End Get
        Set(value As Boolean)
            m_lPend_Conta_Mostrar = value
        End Set
    End Property
End Class
