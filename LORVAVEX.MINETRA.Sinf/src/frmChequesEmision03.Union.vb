' frmChequesEmision03 is another version of frmChequesEmision02, the cheque form that CXP#4 opens; 03 stays
' out of the build. Its designer builds these controls, which no file of 03 declares (02's files do), and
' its handler bodies carry no Handles clause: both are joined here.
Partial Class frmChequesEmision03
    Friend WithEvents RibbonPage1 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroup1 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents btnGuardar As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents GuardaryContabilizarBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PolizaBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents TransferenciaBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents AltaCuentaBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents ClaveFlujoButtonEdit As DevExpress.XtraEditors.ButtonEdit
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PartidasCheckEdit As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ConceptoDetLabel As System.Windows.Forms.Label
    Friend WithEvents ConceptoDetTextBox As System.Windows.Forms.TextBox
    Friend WithEvents RFCProveedorTextBox As System.Windows.Forms.TextBox
    Friend WithEvents LabelRFCproveedor As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents DescripCuentaTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents IdProveedTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents btnRetenciones_ As System.Windows.Forms.Button
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents GridColumn8 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumn1 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents ConceptoDetGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumn2 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumn3 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumn4 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumn5 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents IsCancelledRepositoryItemCheckEdit As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents Panel5 As System.Windows.Forms.Panel
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents btnEdit As System.Windows.Forms.Button

    Private dt_00PT18 As DataTable
    Private dtChequeras_Help_ As DataTable
    Private RetIVA, RetISR, Ret4Fletes, RetIVAxArren, RetISRxArren As Double
    Private bNewRow As Boolean
    Private m_CveChequera, m_FolioChequePrevio As String
    Private m_IdChequera As Integer

    ''' <summary>
    ''' The handler methods carry no Handles clause, so they are connected to their events here.
    ''' InitializeComponent must run first, because AddHandler needs the controls it creates.
    ''' Calling AddHandler on a control field that is still Nothing throws a NullReferenceException.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler Me.Load, AddressOf frmChequesEmisionLOAD
        ' Save is wired to btnAceptar_ItemClick. That method runs FormIsValid, asks for
        ' confirmation and calls EmisionCheque once. It takes invoice and supplier data from the
        ' first grid row.
        AddHandler btnGuardar.ItemClick, AddressOf btnAceptar_ItemClick
        ' Save-and-post asks for a date first. It then saves, reads the chequera again, posts the
        ' cheque with the next folio and prints it. The new folio is stored only if posting
        ' succeeds.
        AddHandler GuardaryContabilizarBarButtonItem.ItemClick, AddressOf GuardaryContabilizarBarButtonItem_ItemClick
        AddHandler PolizaBarButtonItem.ItemClick, AddressOf PolizaBarButtonItem_ItemClick
        AddHandler TransferenciaBarButtonItem.ItemClick, AddressOf TransferenciaBarButtonItem_ItemClick
        ' This opens the tree configuration dialog, which always loads company 1.
        AddHandler AltaCuentaBarButtonItem.ItemClick, AddressOf AltaCuentaBarButtonItem_ItemClick
        AddHandler btnEdit.Click, AddressOf btnEdit_Click
        AddHandler btnDelete.Click, AddressOf btnDelete_Click
        AddHandler GridView.DoubleClick, AddressOf GridView_DoubleClick
        AddHandler btnRetenciones_.Click, AddressOf btnRetenciones__Click
        ' Leaving the payment amount fills the VAT box only when that box reads zero or is empty.
        ' For example, 116 gives 16.00. The Leave event is used rather than Validating, so the
        ' calculation runs even when validation is cancelled elsewhere.
        AddHandler CantidadPagoTextBox.Leave, AddressOf CalculaIvaAcreeditbale_Leave
        ' FacturaTextBox and CveCuentaTextBox receive the same six events in parallel:
        ' DoubleClick, GotFocus, KeyDown, KeyPress, Leave and Validating. A new event should be
        ' added for both boxes.
        AddHandler FacturaTextBox.DoubleClick, AddressOf FacturaTextBox_DoubleClick
        AddHandler CveCuentaTextBox.DoubleClick, AddressOf CveCuentaTextBox_DoubleClick
        AddHandler FacturaTextBox.GotFocus, AddressOf FacturaTextBox_GotFocus
        AddHandler CveCuentaTextBox.GotFocus, AddressOf CveCuentaTextBox_GotFocus
        AddHandler FacturaTextBox.KeyDown, AddressOf FacturaTextBox_KeyDown
        AddHandler CveCuentaTextBox.KeyDown, AddressOf CveCuentaTextBox_KeyDown
        AddHandler FacturaTextBox.KeyPress, AddressOf FacturaTextBox_KeyPress
        AddHandler CveCuentaTextBox.KeyPress, AddressOf CveCuentaTextBox_KeyPress
        AddHandler FacturaTextBox.Leave, AddressOf FacturaTextBox_Leave
        AddHandler CveCuentaTextBox.Leave, AddressOf CveCuentaTextBox_Leave
        AddHandler FacturaTextBox.Validating, AddressOf FacturaTextBox_Validating
        AddHandler CveCuentaTextBox.Validating, AddressOf CveCuentaTextBox_Validating
        AddHandler IVAacreeditableTextBox.KeyPress, AddressOf IVAacreeditableTextBox_KeyPress
        ' Validating and Leave are both attached to the tax box. Leave fires before Validating in
        ' WinForms, so any Leave logic sees the value before validation runs.
        AddHandler IVAacreeditableTextBox.Validating, AddressOf IVAacreeditableTextBox_Validating
        AddHandler IVAacreeditableTextBox.Leave, AddressOf IVAacreeditableTextBox_Leave
        ' Double click, the edit button and F4 from KeyDown all open the same CveFlujo_Help list.
        ' The chosen CveCtaContable is written into the sender's Text, so the sender must be a
        ' control with a Text property.
        AddHandler ClaveFlujoButtonEdit.DoubleClick, AddressOf ClaveFlujoButtonEdit_DoubleClick
        AddHandler ClaveFlujoButtonEdit.ButtonClick, AddressOf ClaveFlujoButtonEdit_ButtonClick
        ' Enter shows the F4 hint in the status area and Leave clears it. Both handlers are
        ' needed, or the hint stays visible after focus moves.
        AddHandler ClaveFlujoButtonEdit.Enter, AddressOf ClaveFlujoButtonEdit_Enter
        AddHandler ClaveFlujoButtonEdit.Leave, AddressOf ClaveFlujoButtonEdit_Leave
        AddHandler ClaveFlujoButtonEdit.KeyDown, AddressOf ClaveFlujoButtonEdit_KeyDown
    End Sub
End Class
