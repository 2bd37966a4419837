Partial Class xFEC640110
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(xFEC640110))
        Dim SuperToolTip1 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem1 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem1 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim ToolTipSeparatorItem1 As DevExpress.Utils.ToolTipSeparatorItem = New DevExpress.Utils.ToolTipSeparatorItem()
        Dim ToolTipTitleItem2 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim SuperToolTip2 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem3 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem2 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim ToolTipSeparatorItem2 As DevExpress.Utils.ToolTipSeparatorItem = New DevExpress.Utils.ToolTipSeparatorItem()
        Dim ToolTipTitleItem4 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim SuperToolTip3 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem5 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem3 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim ToolTipSeparatorItem3 As DevExpress.Utils.ToolTipSeparatorItem = New DevExpress.Utils.ToolTipSeparatorItem()
        Dim ToolTipTitleItem6 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim SuperToolTip4 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem7 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem4 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim ToolTipSeparatorItem4 As DevExpress.Utils.ToolTipSeparatorItem = New DevExpress.Utils.ToolTipSeparatorItem()
        Dim ToolTipTitleItem8 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim SuperToolTip5 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem9 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem5 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim ToolTipSeparatorItem5 As DevExpress.Utils.ToolTipSeparatorItem = New DevExpress.Utils.ToolTipSeparatorItem()
        Dim ToolTipTitleItem10 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim SuperToolTip6 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem11 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem6 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim ToolTipSeparatorItem6 As DevExpress.Utils.ToolTipSeparatorItem = New DevExpress.Utils.ToolTipSeparatorItem()
        Dim ToolTipTitleItem12 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim SuperToolTip7 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem13 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem7 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim ToolTipSeparatorItem7 As DevExpress.Utils.ToolTipSeparatorItem = New DevExpress.Utils.ToolTipSeparatorItem()
        Dim ToolTipTitleItem14 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim SuperToolTip8 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem15 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem8 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim ToolTipSeparatorItem8 As DevExpress.Utils.ToolTipSeparatorItem = New DevExpress.Utils.ToolTipSeparatorItem()
        Dim ToolTipTitleItem16 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim SuperToolTip9 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem17 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem9 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim ToolTipSeparatorItem9 As DevExpress.Utils.ToolTipSeparatorItem = New DevExpress.Utils.ToolTipSeparatorItem()
        Dim ToolTipTitleItem18 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim SuperToolTip10 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem19 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem10 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim ToolTipSeparatorItem10 As DevExpress.Utils.ToolTipSeparatorItem = New DevExpress.Utils.ToolTipSeparatorItem()
        Dim ToolTipTitleItem20 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim InterfaseCtrL_SQLDatabaseConnectionXtraUserControl_ConnectionInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo()
        Dim SuperToolTip11 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem21 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem11 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim ToolTipSeparatorItem11 As DevExpress.Utils.ToolTipSeparatorItem = New DevExpress.Utils.ToolTipSeparatorItem()
        Dim ToolTipTitleItem22 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim SuperToolTip12 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem23 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem12 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim ToolTipSeparatorItem12 As DevExpress.Utils.ToolTipSeparatorItem = New DevExpress.Utils.ToolTipSeparatorItem()
        Dim ToolTipTitleItem24 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim SuperToolTip13 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem25 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem13 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim ToolTipSeparatorItem13 As DevExpress.Utils.ToolTipSeparatorItem = New DevExpress.Utils.ToolTipSeparatorItem()
        Dim ToolTipTitleItem26 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Me.SmallImageCollection = New DevExpress.Utils.ImageCollection(Me.components)
        Me.LargeImageCollection = New DevExpress.Utils.ImageCollection(Me.components)
        Me.DefaultLookAndFeel1 = New DevExpress.LookAndFeel.DefaultLookAndFeel(Me.components)
        Me.GeneralRibbonPage = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.PrincipalRibbonPageGroup = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.SaveBarLargeButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.GeneralXtraTabControl = New DevExpress.XtraTab.XtraTabControl()
        Me.GeneralXtraTabPage = New DevExpress.XtraTab.XtraTabPage()
        Me.LayoutControl1 = New DevExpress.XtraLayout.LayoutControl()
        Me.CheckEditPrepago = New DevExpress.XtraEditors.CheckEdit()
        Me.AutomaticSendToMailPagosCheckEdit = New DevExpress.XtraEditors.CheckEdit()
        Me.AutomaticSendToPrinterPagosCheckEdit = New DevExpress.XtraEditors.CheckEdit()
        Me.AttempsSpinEdit = New DevExpress.XtraEditors.SpinEdit()
        Me.AutomaticSendToMailNotaCheckEdit = New DevExpress.XtraEditors.CheckEdit()
        Me.ComboBoxEdit1 = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.AutoPrintPreInvoiceCheckEdit = New DevExpress.XtraEditors.CheckEdit()
        Me.AutoSaveProductsCheckEdit = New DevExpress.XtraEditors.CheckEdit()
        Me.NumberOfCopiesNotasSpinEdit = New DevExpress.XtraEditors.SpinEdit()
        Me.NumberOfCopiesFacturaSpinEdit = New DevExpress.XtraEditors.SpinEdit()
        Me.PrinterNameNotasTextEdit = New DevExpress.XtraEditors.TextEdit()
        Me.PrinterNameFacturaTextEdit = New DevExpress.XtraEditors.TextEdit()
        Me.AutomaticSendToMailFacturaCheckEdit = New DevExpress.XtraEditors.CheckEdit()
        Me.AutoSaveClientsCheckEdit = New DevExpress.XtraEditors.CheckEdit()
        Me.AutoStartCheckEdit = New DevExpress.XtraEditors.CheckEdit()
        Me.TempDirectoryButtonEdit = New DevExpress.XtraEditors.ButtonEdit()
        Me.DefaultMailTextEdit = New DevExpress.XtraEditors.TextEdit()
        Me.OutputDirectoryButtonEdit = New DevExpress.XtraEditors.ButtonEdit()
        Me.InputDirectoryButtonEdit = New DevExpress.XtraEditors.ButtonEdit()
        Me.SucursalPrefixTextEdit = New DevExpress.XtraEditors.TextEdit()
        Me.AutomaticSendToPrinterNotaCheckEdit = New DevExpress.XtraEditors.CheckEdit()
        Me.InterfaseTypeComboBoxEdit = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.AutomaticSendToPrinterFacturaCheckEdit = New DevExpress.XtraEditors.CheckEdit()
        Me.LayoutControlGroup1 = New DevExpress.XtraLayout.LayoutControlGroup()
        Me.InterfaseTypeLayoutControlItem = New DevExpress.XtraLayout.LayoutControlItem()
        Me.SucursalPrefixLayoutControlItem = New DevExpress.XtraLayout.LayoutControlItem()
        Me.InputDirectoryLayoutControlItem = New DevExpress.XtraLayout.LayoutControlItem()
        Me.OutputDirectoryLayoutControlItem = New DevExpress.XtraLayout.LayoutControlItem()
        Me.TempDirectoryLayoutControlItem = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem6 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem7 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem8 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.DefaultMailLayoutControlItem = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem11 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem10 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.PrinterNameFacturaLayoutControlItem = New DevExpress.XtraLayout.LayoutControlItem()
        Me.PrinterNameNotasLayoutControlItem = New DevExpress.XtraLayout.LayoutControlItem()
        Me.NumberOfCopiesFacturaLayoutControlItem = New DevExpress.XtraLayout.LayoutControlItem()
        Me.NumberOfCopiesNotasLayoutControlItem = New DevExpress.XtraLayout.LayoutControlItem()
        Me.SimpleSeparator1 = New DevExpress.XtraLayout.SimpleSeparator()
        Me.SimpleSeparator2 = New DevExpress.XtraLayout.SimpleSeparator()
        Me.SimpleSeparator5 = New DevExpress.XtraLayout.SimpleSeparator()
        Me.SimpleSeparator6 = New DevExpress.XtraLayout.SimpleSeparator()
        Me.SimpleSeparator7 = New DevExpress.XtraLayout.SimpleSeparator()
        Me.LayoutControlItem1 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem2 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem3 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem5 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem9 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem12 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem13 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem14 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem15 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.ConfiguracionesXtraTabPage = New DevExpress.XtraTab.XtraTabPage()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.GenericSQLXtraTabPage = New DevExpress.XtraTab.XtraTabPage()
        Me.LayoutControl2 = New DevExpress.XtraLayout.LayoutControl()
        Me.VerifyCFDI33SimpleButton1 = New DevExpress.XtraEditors.SimpleButton()
        Me.InterfaseCtrL_SQLDatabaseConnectionXtraUserControl = New LORVAVEX.MINETRA.WinForms.CTRL_SQLDatabaseConnectionXtraUserControl()
        Me.InstructionsLabelControl = New DevExpress.XtraEditors.LabelControl()
        Me.FeedBackProcessComboBoxEdit = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.ImportProcessConfigSimpleButton = New DevExpress.XtraEditors.SimpleButton()
        Me.ImportProcessComboBoxEdit = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.CreateDatabaseSimpleButton = New DevExpress.XtraEditors.SimpleButton()
        Me.FeedBackProcessSimpleButton1 = New DevExpress.XtraEditors.SimpleButton()
        Me.ValidateDatabaseSimpleButton = New DevExpress.XtraEditors.SimpleButton()
        Me.LayoutControlGroup2 = New DevExpress.XtraLayout.LayoutControlGroup()
        Me.SimpleLabelItem2 = New DevExpress.XtraLayout.SimpleLabelItem()
        Me.ImportProcessLayoutControlItem = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem24 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.FeedBackProcessLayoutControlItem = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem26 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem27 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.SimpleSeparator3 = New DevExpress.XtraLayout.SimpleSeparator()
        Me.SimpleSeparator4 = New DevExpress.XtraLayout.SimpleSeparator()
        Me.LayoutControlItem18 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem16 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem17 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem4 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControl3 = New DevExpress.XtraLayout.LayoutControl()
        Me.LayoutControlGroup3 = New DevExpress.XtraLayout.LayoutControlGroup()
        Me.CachedRpt_Fctrk_CFDsListado1 = New CachedRpt_Fctrk_CFDsListado()
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ClientPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ClientPanel.SuspendLayout()
        CType(Me.GeneralSmallImageCollection, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemProgressBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SmallImageCollection, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LargeImageCollection, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GeneralXtraTabControl, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GeneralXtraTabControl.SuspendLayout()
        Me.GeneralXtraTabPage.SuspendLayout()
        CType(Me.LayoutControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.LayoutControl1.SuspendLayout()
        CType(Me.CheckEditPrepago.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AutomaticSendToMailPagosCheckEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AutomaticSendToPrinterPagosCheckEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AttempsSpinEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AutomaticSendToMailNotaCheckEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ComboBoxEdit1.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AutoPrintPreInvoiceCheckEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AutoSaveProductsCheckEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumberOfCopiesNotasSpinEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumberOfCopiesFacturaSpinEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PrinterNameNotasTextEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PrinterNameFacturaTextEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AutomaticSendToMailFacturaCheckEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AutoSaveClientsCheckEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AutoStartCheckEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TempDirectoryButtonEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DefaultMailTextEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.OutputDirectoryButtonEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.InputDirectoryButtonEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SucursalPrefixTextEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AutomaticSendToPrinterNotaCheckEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.InterfaseTypeComboBoxEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AutomaticSendToPrinterFacturaCheckEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlGroup1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.InterfaseTypeLayoutControlItem, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SucursalPrefixLayoutControlItem, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.InputDirectoryLayoutControlItem, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.OutputDirectoryLayoutControlItem, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TempDirectoryLayoutControlItem, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem6, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem7, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem8, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DefaultMailLayoutControlItem, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem11, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem10, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PrinterNameFacturaLayoutControlItem, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PrinterNameNotasLayoutControlItem, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumberOfCopiesFacturaLayoutControlItem, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumberOfCopiesNotasLayoutControlItem, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SimpleSeparator1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SimpleSeparator2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SimpleSeparator5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SimpleSeparator6, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SimpleSeparator7, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem9, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem12, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem13, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem14, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem15, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ConfiguracionesXtraTabPage.SuspendLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GenericSQLXtraTabPage.SuspendLayout()
        CType(Me.LayoutControl2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.LayoutControl2.SuspendLayout()
        CType(Me.FeedBackProcessComboBoxEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ImportProcessComboBoxEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlGroup2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SimpleLabelItem2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ImportProcessLayoutControlItem, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem24, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.FeedBackProcessLayoutControlItem, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem26, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem27, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SimpleSeparator3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SimpleSeparator4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem18, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem16, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem17, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControl3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlGroup3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RibbonControl
        '
        Me.RibbonControl.ApplicationButtonImageOptions.Image = CType(resources.GetObject("RibbonControl.ApplicationButtonImageOptions.Image"), System.Drawing.Image)
        Me.RibbonControl.ExpandCollapseItem.Id = 0
        Me.RibbonControl.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.SaveBarLargeButtonItem})
        Me.RibbonControl.LargeImages = Me.LargeImageCollection
        Me.RibbonControl.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.GeneralRibbonPage})
        Me.RibbonControl.SearchEditItem.Alignment = DevExpress.XtraBars.BarItemLinkAlignment.Right
        Me.RibbonControl.SearchEditItem.EditWidth = 150
        Me.RibbonControl.SearchEditItem.Id = -5000
        Me.RibbonControl.SearchEditItem.ImageOptions.AllowGlyphSkinning = DevExpress.Utils.DefaultBoolean.[True]
        Me.RibbonControl.Size = New System.Drawing.Size(774, 130)
        Me.RibbonControl.Toolbar.ShowCustomizeItem = False
        '
        'ClientPanel
        '
        Me.ClientPanel.Controls.Add(Me.GeneralXtraTabControl)
        Me.ClientPanel.Location = New System.Drawing.Point(0, 130)
        Me.ClientPanel.Size = New System.Drawing.Size(774, 373)
        '
        'GeneralSmallImageCollection
        '
        Me.GeneralSmallImageCollection.ImageStream = CType(resources.GetObject("GeneralSmallImageCollection.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        Me.GeneralSmallImageCollection.Images.SetKeyName(0, "exit_24_hot.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(1, "user_32.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(2, "win_32_hot.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(3, "Help.png")
        '
        'SmallImageCollection
        '
        Me.SmallImageCollection.ImageStream = CType(resources.GetObject("SmallImageCollection.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        Me.SmallImageCollection.Images.SetKeyName(0, "Search.png")
        '
        'LargeImageCollection
        '
        Me.LargeImageCollection.ImageSize = New System.Drawing.Size(32, 32)
        Me.LargeImageCollection.ImageStream = CType(resources.GetObject("LargeImageCollection.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        Me.LargeImageCollection.Images.SetKeyName(0, "Report Edit 2.png")
        Me.LargeImageCollection.Images.SetKeyName(1, "Save 2.png")
        Me.LargeImageCollection.Images.SetKeyName(2, "Books 3 Add.png")
        Me.LargeImageCollection.Images.SetKeyName(3, "exit_32_hot.png")
        Me.LargeImageCollection.Images.SetKeyName(4, "Data 0 Sitemap.png")
        Me.LargeImageCollection.Images.SetKeyName(5, "Search-Engines.png")
        Me.LargeImageCollection.Images.SetKeyName(6, "ExcelIcon64.png")
        Me.LargeImageCollection.Images.SetKeyName(7, "Printer.png")
        Me.LargeImageCollection.Images.SetKeyName(8, "Printer Search.png")
        Me.LargeImageCollection.Images.SetKeyName(9, "Document 2 Add.png")
        Me.LargeImageCollection.Images.SetKeyName(10, "Document 2 Edit 2.png")
        Me.LargeImageCollection.Images.SetKeyName(11, "Security Security.png")
        Me.LargeImageCollection.Images.SetKeyName(12, "Security Delete.png")
        Me.LargeImageCollection.Images.SetKeyName(13, "add_24.png")
        Me.LargeImageCollection.Images.SetKeyName(14, "Documents Forward.png")
        Me.LargeImageCollection.Images.SetKeyName(15, "Documents Down.png")
        Me.LargeImageCollection.Images.SetKeyName(16, "Save.png")
        '
        'DefaultLookAndFeel1
        '
        Me.DefaultLookAndFeel1.LookAndFeel.SkinName = "DevExpress Style"
        '
        'GeneralRibbonPage
        '
        Me.GeneralRibbonPage.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.PrincipalRibbonPageGroup})
        Me.GeneralRibbonPage.Name = "GeneralRibbonPage"
        Me.GeneralRibbonPage.Text = "General"
        '
        'PrincipalRibbonPageGroup
        '
        Me.PrincipalRibbonPageGroup.ItemLinks.Add(Me.SaveBarLargeButtonItem)
        Me.PrincipalRibbonPageGroup.Name = "PrincipalRibbonPageGroup"
        Me.PrincipalRibbonPageGroup.Text = "Principal"
        '
        'SaveBarLargeButtonItem
        '
        Me.SaveBarLargeButtonItem.Caption = "Guardar"
        Me.SaveBarLargeButtonItem.Id = 7
        Me.SaveBarLargeButtonItem.ImageOptions.LargeImageIndex = 16
        Me.SaveBarLargeButtonItem.Name = "SaveBarLargeButtonItem"
        '
        'GeneralXtraTabControl
        '
        Me.GeneralXtraTabControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GeneralXtraTabControl.Location = New System.Drawing.Point(0, 0)
        Me.GeneralXtraTabControl.Name = "GeneralXtraTabControl"
        Me.GeneralXtraTabControl.SelectedTabPage = Me.GeneralXtraTabPage
        Me.GeneralXtraTabControl.Size = New System.Drawing.Size(774, 373)
        Me.GeneralXtraTabControl.TabIndex = 0
        Me.GeneralXtraTabControl.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.ConfiguracionesXtraTabPage, Me.GeneralXtraTabPage, Me.GenericSQLXtraTabPage})
        '
        'GeneralXtraTabPage
        '
        Me.GeneralXtraTabPage.Controls.Add(Me.LayoutControl1)
        Me.GeneralXtraTabPage.Name = "GeneralXtraTabPage"
        Me.GeneralXtraTabPage.Size = New System.Drawing.Size(780, 346)
        Me.GeneralXtraTabPage.Text = "Datos Generales"
        '
        'LayoutControl1
        '
        Me.LayoutControl1.Controls.Add(Me.CheckEditPrepago)
        Me.LayoutControl1.Controls.Add(Me.AutomaticSendToMailPagosCheckEdit)
        Me.LayoutControl1.Controls.Add(Me.AutomaticSendToPrinterPagosCheckEdit)
        Me.LayoutControl1.Controls.Add(Me.AttempsSpinEdit)
        Me.LayoutControl1.Controls.Add(Me.AutomaticSendToMailNotaCheckEdit)
        Me.LayoutControl1.Controls.Add(Me.ComboBoxEdit1)
        Me.LayoutControl1.Controls.Add(Me.AutoPrintPreInvoiceCheckEdit)
        Me.LayoutControl1.Controls.Add(Me.AutoSaveProductsCheckEdit)
        Me.LayoutControl1.Controls.Add(Me.NumberOfCopiesNotasSpinEdit)
        Me.LayoutControl1.Controls.Add(Me.NumberOfCopiesFacturaSpinEdit)
        Me.LayoutControl1.Controls.Add(Me.PrinterNameNotasTextEdit)
        Me.LayoutControl1.Controls.Add(Me.PrinterNameFacturaTextEdit)
        Me.LayoutControl1.Controls.Add(Me.AutomaticSendToMailFacturaCheckEdit)
        Me.LayoutControl1.Controls.Add(Me.AutoSaveClientsCheckEdit)
        Me.LayoutControl1.Controls.Add(Me.AutoStartCheckEdit)
        Me.LayoutControl1.Controls.Add(Me.TempDirectoryButtonEdit)
        Me.LayoutControl1.Controls.Add(Me.DefaultMailTextEdit)
        Me.LayoutControl1.Controls.Add(Me.OutputDirectoryButtonEdit)
        Me.LayoutControl1.Controls.Add(Me.InputDirectoryButtonEdit)
        Me.LayoutControl1.Controls.Add(Me.SucursalPrefixTextEdit)
        Me.LayoutControl1.Controls.Add(Me.AutomaticSendToPrinterNotaCheckEdit)
        Me.LayoutControl1.Controls.Add(Me.InterfaseTypeComboBoxEdit)
        Me.LayoutControl1.Controls.Add(Me.AutomaticSendToPrinterFacturaCheckEdit)
        Me.LayoutControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LayoutControl1.Location = New System.Drawing.Point(0, 0)
        Me.LayoutControl1.Name = "LayoutControl1"
        Me.LayoutControl1.OptionsCustomizationForm.DesignTimeCustomizationFormPositionAndSize = New System.Nullable(Of System.Drawing.Rectangle)(New System.Drawing.Rectangle(901, 317, 250, 350))
        Me.LayoutControl1.OptionsView.UseDefaultDragAndDropRendering = False
        Me.LayoutControl1.Root = Me.LayoutControlGroup1
        Me.LayoutControl1.Size = New System.Drawing.Size(780, 346)
        Me.LayoutControl1.TabIndex = 0
        Me.LayoutControl1.Text = "LayoutControl1"
        '
        'CheckEditPrepago
        '
        Me.CheckEditPrepago.Location = New System.Drawing.Point(395, 319)
        Me.CheckEditPrepago.MenuManager = Me.RibbonControl
        Me.CheckEditPrepago.Name = "CheckEditPrepago"
        Me.CheckEditPrepago.Properties.Caption = "Guardar como PrePago Errores de Timbrado"
        Me.CheckEditPrepago.Size = New System.Drawing.Size(373, 19)
        Me.CheckEditPrepago.StyleController = Me.LayoutControl1
        Me.CheckEditPrepago.TabIndex = 24
        '
        'AutomaticSendToMailPagosCheckEdit
        '
        Me.AutomaticSendToMailPagosCheckEdit.Location = New System.Drawing.Point(396, 248)
        Me.AutomaticSendToMailPagosCheckEdit.MenuManager = Me.RibbonControl
        Me.AutomaticSendToMailPagosCheckEdit.Name = "AutomaticSendToMailPagosCheckEdit"
        Me.AutomaticSendToMailPagosCheckEdit.Properties.Caption = "Envío automático de pagos"
        Me.AutomaticSendToMailPagosCheckEdit.Size = New System.Drawing.Size(372, 19)
        Me.AutomaticSendToMailPagosCheckEdit.StyleController = Me.LayoutControl1
        Me.AutomaticSendToMailPagosCheckEdit.TabIndex = 23
        '
        'AutomaticSendToPrinterPagosCheckEdit
        '
        Me.AutomaticSendToPrinterPagosCheckEdit.Location = New System.Drawing.Point(12, 248)
        Me.AutomaticSendToPrinterPagosCheckEdit.MenuManager = Me.RibbonControl
        Me.AutomaticSendToPrinterPagosCheckEdit.Name = "AutomaticSendToPrinterPagosCheckEdit"
        Me.AutomaticSendToPrinterPagosCheckEdit.Properties.Caption = "Impresión automático de pagos"
        Me.AutomaticSendToPrinterPagosCheckEdit.Size = New System.Drawing.Size(380, 19)
        Me.AutomaticSendToPrinterPagosCheckEdit.StyleController = Me.LayoutControl1
        Me.AutomaticSendToPrinterPagosCheckEdit.TabIndex = 22
        '
        'AttempsSpinEdit
        '
        Me.AttempsSpinEdit.EditValue = New Decimal(New Integer() {0, 0, 0, 0})
        Me.AttempsSpinEdit.Location = New System.Drawing.Point(168, 319)
        Me.AttempsSpinEdit.MenuManager = Me.RibbonControl
        Me.AttempsSpinEdit.Name = "AttempsSpinEdit"
        Me.AttempsSpinEdit.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton()})
        Me.AttempsSpinEdit.Properties.IsFloatValue = False
        Me.AttempsSpinEdit.Properties.Mask.EditMask = "N00"
        Me.AttempsSpinEdit.Size = New System.Drawing.Size(73, 20)
        Me.AttempsSpinEdit.StyleController = Me.LayoutControl1
        ToolTipTitleItem1.Text = "Número de intentos al procesar"
        ToolTipItem1.LeftIndent = 6
        ToolTipItem1.Text = "Indique el número de intentos que hará la interfase alpha al procesar una factura" &
    " en caso de que ocurra algún error."
        ToolTipTitleItem2.LeftIndent = 6
        ToolTipTitleItem2.Text = "Soporte Ejemplo"
        SuperToolTip1.Items.Add(ToolTipTitleItem1)
        SuperToolTip1.Items.Add(ToolTipItem1)
        SuperToolTip1.Items.Add(ToolTipSeparatorItem1)
        SuperToolTip1.Items.Add(ToolTipTitleItem2)
        Me.AttempsSpinEdit.SuperTip = SuperToolTip1
        Me.AttempsSpinEdit.TabIndex = 18
        '
        'AutomaticSendToMailNotaCheckEdit
        '
        Me.AutomaticSendToMailNotaCheckEdit.Location = New System.Drawing.Point(396, 201)
        Me.AutomaticSendToMailNotaCheckEdit.MenuManager = Me.RibbonControl
        Me.AutomaticSendToMailNotaCheckEdit.Name = "AutomaticSendToMailNotaCheckEdit"
        Me.AutomaticSendToMailNotaCheckEdit.Properties.Caption = "Envío notas de crédito"
        Me.AutomaticSendToMailNotaCheckEdit.Size = New System.Drawing.Size(202, 19)
        Me.AutomaticSendToMailNotaCheckEdit.StyleController = Me.LayoutControl1
        Me.AutomaticSendToMailNotaCheckEdit.TabIndex = 21
        '
        'ComboBoxEdit1
        '
        Me.ComboBoxEdit1.Location = New System.Drawing.Point(399, 36)
        Me.ComboBoxEdit1.MenuManager = Me.RibbonControl
        Me.ComboBoxEdit1.Name = "ComboBoxEdit1"
        Me.ComboBoxEdit1.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.ComboBoxEdit1.Size = New System.Drawing.Size(104, 20)
        Me.ComboBoxEdit1.StyleController = Me.LayoutControl1
        Me.ComboBoxEdit1.TabIndex = 21
        '
        'AutoPrintPreInvoiceCheckEdit
        '
        Me.AutoPrintPreInvoiceCheckEdit.Location = New System.Drawing.Point(391, 178)
        Me.AutoPrintPreInvoiceCheckEdit.MenuManager = Me.RibbonControl
        Me.AutoPrintPreInvoiceCheckEdit.Name = "AutoPrintPreInvoiceCheckEdit"
        Me.AutoPrintPreInvoiceCheckEdit.Properties.Caption = "Impresión automatica de Pre-Factura"
        Me.AutoPrintPreInvoiceCheckEdit.Size = New System.Drawing.Size(377, 19)
        Me.AutoPrintPreInvoiceCheckEdit.StyleController = Me.LayoutControl1
        Me.AutoPrintPreInvoiceCheckEdit.TabIndex = 20
        '
        'AutoSaveProductsCheckEdit
        '
        Me.AutoSaveProductsCheckEdit.Location = New System.Drawing.Point(391, 155)
        Me.AutoSaveProductsCheckEdit.MenuManager = Me.RibbonControl
        Me.AutoSaveProductsCheckEdit.Name = "AutoSaveProductsCheckEdit"
        Me.AutoSaveProductsCheckEdit.Properties.Caption = "Guardar automáticamente Productos."
        Me.AutoSaveProductsCheckEdit.Size = New System.Drawing.Size(377, 19)
        Me.AutoSaveProductsCheckEdit.StyleController = Me.LayoutControl1
        Me.AutoSaveProductsCheckEdit.TabIndex = 19
        Me.AutoSaveProductsCheckEdit.ToolTip = "Permite guardar automaticamente la informacion de Productos de la interfase en Fa" &
    "cturak."
        '
        'NumberOfCopiesNotasSpinEdit
        '
        Me.NumberOfCopiesNotasSpinEdit.EditValue = New Decimal(New Integer() {0, 0, 0, 0})
        Me.NumberOfCopiesNotasSpinEdit.Location = New System.Drawing.Point(589, 295)
        Me.NumberOfCopiesNotasSpinEdit.MenuManager = Me.RibbonControl
        Me.NumberOfCopiesNotasSpinEdit.Name = "NumberOfCopiesNotasSpinEdit"
        Me.NumberOfCopiesNotasSpinEdit.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton()})
        Me.NumberOfCopiesNotasSpinEdit.Properties.IsFloatValue = False
        Me.NumberOfCopiesNotasSpinEdit.Properties.Mask.EditMask = "N00"
        Me.NumberOfCopiesNotasSpinEdit.Size = New System.Drawing.Size(62, 20)
        Me.NumberOfCopiesNotasSpinEdit.StyleController = Me.LayoutControl1
        ToolTipTitleItem3.Text = "Número de copias de notas de crédito"
        ToolTipItem2.LeftIndent = 6
        ToolTipItem2.Text = "Indica el numero de copias de las notas de credito que se enviaran a imprimir"
        ToolTipTitleItem4.LeftIndent = 6
        ToolTipTitleItem4.Text = "Soporte Ejemplo"
        SuperToolTip2.Items.Add(ToolTipTitleItem3)
        SuperToolTip2.Items.Add(ToolTipItem2)
        SuperToolTip2.Items.Add(ToolTipSeparatorItem2)
        SuperToolTip2.Items.Add(ToolTipTitleItem4)
        Me.NumberOfCopiesNotasSpinEdit.SuperTip = SuperToolTip2
        Me.NumberOfCopiesNotasSpinEdit.TabIndex = 18
        '
        'NumberOfCopiesFacturaSpinEdit
        '
        Me.NumberOfCopiesFacturaSpinEdit.EditValue = New Decimal(New Integer() {0, 0, 0, 0})
        Me.NumberOfCopiesFacturaSpinEdit.Location = New System.Drawing.Point(167, 295)
        Me.NumberOfCopiesFacturaSpinEdit.MenuManager = Me.RibbonControl
        Me.NumberOfCopiesFacturaSpinEdit.Name = "NumberOfCopiesFacturaSpinEdit"
        Me.NumberOfCopiesFacturaSpinEdit.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton()})
        Me.NumberOfCopiesFacturaSpinEdit.Properties.IsFloatValue = False
        Me.NumberOfCopiesFacturaSpinEdit.Properties.Mask.EditMask = "N00"
        Me.NumberOfCopiesFacturaSpinEdit.Size = New System.Drawing.Size(74, 20)
        Me.NumberOfCopiesFacturaSpinEdit.StyleController = Me.LayoutControl1
        ToolTipTitleItem5.Text = "Número de copias de facturas"
        ToolTipItem3.LeftIndent = 6
        ToolTipItem3.Text = "Indique el numero de copias de las facturas que se enviaran a imprimir."
        ToolTipTitleItem6.LeftIndent = 6
        ToolTipTitleItem6.Text = "Soporte Ejemplo"
        SuperToolTip3.Items.Add(ToolTipTitleItem5)
        SuperToolTip3.Items.Add(ToolTipItem3)
        SuperToolTip3.Items.Add(ToolTipSeparatorItem3)
        SuperToolTip3.Items.Add(ToolTipTitleItem6)
        Me.NumberOfCopiesFacturaSpinEdit.SuperTip = SuperToolTip3
        Me.NumberOfCopiesFacturaSpinEdit.TabIndex = 17
        '
        'PrinterNameNotasTextEdit
        '
        Me.PrinterNameNotasTextEdit.Location = New System.Drawing.Point(606, 271)
        Me.PrinterNameNotasTextEdit.MenuManager = Me.RibbonControl
        Me.PrinterNameNotasTextEdit.Name = "PrinterNameNotasTextEdit"
        Me.PrinterNameNotasTextEdit.Size = New System.Drawing.Size(162, 20)
        Me.PrinterNameNotasTextEdit.StyleController = Me.LayoutControl1
        ToolTipTitleItem7.Text = "Nombre impresora de notas de crédito"
        ToolTipItem4.LeftIndent = 6
        ToolTipItem4.Text = "Nombre de la impresora a la cual se enviaran las notas de credito. (si se deja en" &
    " blanco se tomará la impresora pre-determinada del equipo)"
        ToolTipTitleItem8.LeftIndent = 6
        ToolTipTitleItem8.Text = "Soporte Ejemplo"
        SuperToolTip4.Items.Add(ToolTipTitleItem7)
        SuperToolTip4.Items.Add(ToolTipItem4)
        SuperToolTip4.Items.Add(ToolTipSeparatorItem4)
        SuperToolTip4.Items.Add(ToolTipTitleItem8)
        Me.PrinterNameNotasTextEdit.SuperTip = SuperToolTip4
        Me.PrinterNameNotasTextEdit.TabIndex = 16
        '
        'PrinterNameFacturaTextEdit
        '
        Me.PrinterNameFacturaTextEdit.Location = New System.Drawing.Point(184, 271)
        Me.PrinterNameFacturaTextEdit.MenuManager = Me.RibbonControl
        Me.PrinterNameFacturaTextEdit.Name = "PrinterNameFacturaTextEdit"
        Me.PrinterNameFacturaTextEdit.Size = New System.Drawing.Size(208, 20)
        Me.PrinterNameFacturaTextEdit.StyleController = Me.LayoutControl1
        ToolTipTitleItem9.Text = "Nombre impresora de facturas"
        ToolTipItem5.LeftIndent = 6
        ToolTipItem5.Text = "Indica el nombre con el cual se identifica la impresora a la cual se enviaran las" &
    " facturas de forma automatica (si se deja en blanco se tomará la impresora pre-d" &
    "eterminada del equipo)"
        ToolTipTitleItem10.LeftIndent = 6
        ToolTipTitleItem10.Text = "Soporte Ejemplo"
        SuperToolTip5.Items.Add(ToolTipTitleItem9)
        SuperToolTip5.Items.Add(ToolTipItem5)
        SuperToolTip5.Items.Add(ToolTipSeparatorItem5)
        SuperToolTip5.Items.Add(ToolTipTitleItem10)
        Me.PrinterNameFacturaTextEdit.SuperTip = SuperToolTip5
        Me.PrinterNameFacturaTextEdit.TabIndex = 15
        '
        'AutomaticSendToMailFacturaCheckEdit
        '
        Me.AutomaticSendToMailFacturaCheckEdit.Location = New System.Drawing.Point(12, 178)
        Me.AutomaticSendToMailFacturaCheckEdit.MenuManager = Me.RibbonControl
        Me.AutomaticSendToMailFacturaCheckEdit.Name = "AutomaticSendToMailFacturaCheckEdit"
        Me.AutomaticSendToMailFacturaCheckEdit.Properties.Caption = "Envío automático de facturas."
        Me.AutomaticSendToMailFacturaCheckEdit.Size = New System.Drawing.Size(375, 19)
        Me.AutomaticSendToMailFacturaCheckEdit.StyleController = Me.LayoutControl1
        ToolTipTitleItem11.Text = "Envío automático de facturas"
        ToolTipItem6.LeftIndent = 6
        ToolTipItem6.Text = "Al momento en que se genera una factura electrónica por medio de la interfaz, ést" &
    "a se manda al correo del cliente. NOTA: El layout debe contener el correo del cl" &
    "iente."
        ToolTipTitleItem12.LeftIndent = 6
        ToolTipTitleItem12.Text = "Soporte Ejemplo"
        SuperToolTip6.Items.Add(ToolTipTitleItem11)
        SuperToolTip6.Items.Add(ToolTipItem6)
        SuperToolTip6.Items.Add(ToolTipSeparatorItem6)
        SuperToolTip6.Items.Add(ToolTipTitleItem12)
        Me.AutomaticSendToMailFacturaCheckEdit.SuperTip = SuperToolTip6
        Me.AutomaticSendToMailFacturaCheckEdit.TabIndex = 11
        '
        'AutoSaveClientsCheckEdit
        '
        Me.AutoSaveClientsCheckEdit.Location = New System.Drawing.Point(12, 155)
        Me.AutoSaveClientsCheckEdit.MenuManager = Me.RibbonControl
        Me.AutoSaveClientsCheckEdit.Name = "AutoSaveClientsCheckEdit"
        Me.AutoSaveClientsCheckEdit.Properties.Caption = "Guardar automáticamente Clientes."
        Me.AutoSaveClientsCheckEdit.Size = New System.Drawing.Size(375, 19)
        Me.AutoSaveClientsCheckEdit.StyleController = Me.LayoutControl1
        Me.AutoSaveClientsCheckEdit.TabIndex = 10
        Me.AutoSaveClientsCheckEdit.ToolTip = "Permite guardar automaticamente la informacion de Clientes de la interfase en Fac" &
    "turak."
        '
        'AutoStartCheckEdit
        '
        Me.AutoStartCheckEdit.Location = New System.Drawing.Point(12, 132)
        Me.AutoStartCheckEdit.MenuManager = Me.RibbonControl
        Me.AutoStartCheckEdit.Name = "AutoStartCheckEdit"
        Me.AutoStartCheckEdit.Properties.Caption = "Iniciar automáticamente."
        Me.AutoStartCheckEdit.Size = New System.Drawing.Size(756, 19)
        Me.AutoStartCheckEdit.StyleController = Me.LayoutControl1
        Me.AutoStartCheckEdit.TabIndex = 9
        '
        'TempDirectoryButtonEdit
        '
        Me.TempDirectoryButtonEdit.Location = New System.Drawing.Point(134, 108)
        Me.TempDirectoryButtonEdit.MenuManager = Me.RibbonControl
        Me.TempDirectoryButtonEdit.Name = "TempDirectoryButtonEdit"
        Me.TempDirectoryButtonEdit.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton()})
        Me.TempDirectoryButtonEdit.Size = New System.Drawing.Size(634, 20)
        Me.TempDirectoryButtonEdit.StyleController = Me.LayoutControl1
        Me.TempDirectoryButtonEdit.TabIndex = 8
        '
        'DefaultMailTextEdit
        '
        Me.DefaultMailTextEdit.Location = New System.Drawing.Point(89, 201)
        Me.DefaultMailTextEdit.MenuManager = Me.RibbonControl
        Me.DefaultMailTextEdit.Name = "DefaultMailTextEdit"
        Me.DefaultMailTextEdit.Size = New System.Drawing.Size(303, 20)
        Me.DefaultMailTextEdit.StyleController = Me.LayoutControl1
        ToolTipTitleItem13.Text = "E-mail Default"
        ToolTipItem7.LeftIndent = 6
        ToolTipItem7.Text = "Indique el correo electronico Default al cual se enviaran copia de todos los CFDs" &
    ". (puede especificar mas de un correo separados por "";"" )"
        ToolTipTitleItem14.LeftIndent = 6
        ToolTipTitleItem14.Text = "Soporte Ejemplo"
        SuperToolTip7.Items.Add(ToolTipTitleItem13)
        SuperToolTip7.Items.Add(ToolTipItem7)
        SuperToolTip7.Items.Add(ToolTipSeparatorItem7)
        SuperToolTip7.Items.Add(ToolTipTitleItem14)
        Me.DefaultMailTextEdit.SuperTip = SuperToolTip7
        Me.DefaultMailTextEdit.TabIndex = 12
        '
        'OutputDirectoryButtonEdit
        '
        Me.OutputDirectoryButtonEdit.Location = New System.Drawing.Point(115, 84)
        Me.OutputDirectoryButtonEdit.MenuManager = Me.RibbonControl
        Me.OutputDirectoryButtonEdit.Name = "OutputDirectoryButtonEdit"
        Me.OutputDirectoryButtonEdit.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton()})
        Me.OutputDirectoryButtonEdit.Size = New System.Drawing.Size(653, 20)
        Me.OutputDirectoryButtonEdit.StyleController = Me.LayoutControl1
        Me.OutputDirectoryButtonEdit.TabIndex = 7
        '
        'InputDirectoryButtonEdit
        '
        Me.InputDirectoryButtonEdit.Location = New System.Drawing.Point(126, 60)
        Me.InputDirectoryButtonEdit.MenuManager = Me.RibbonControl
        Me.InputDirectoryButtonEdit.Name = "InputDirectoryButtonEdit"
        Me.InputDirectoryButtonEdit.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton()})
        Me.InputDirectoryButtonEdit.Size = New System.Drawing.Size(642, 20)
        Me.InputDirectoryButtonEdit.StyleController = Me.LayoutControl1
        Me.InputDirectoryButtonEdit.TabIndex = 6
        '
        'SucursalPrefixTextEdit
        '
        Me.SucursalPrefixTextEdit.Location = New System.Drawing.Point(54, 36)
        Me.SucursalPrefixTextEdit.MenuManager = Me.RibbonControl
        Me.SucursalPrefixTextEdit.Name = "SucursalPrefixTextEdit"
        Me.SucursalPrefixTextEdit.Size = New System.Drawing.Size(185, 20)
        Me.SucursalPrefixTextEdit.StyleController = Me.LayoutControl1
        ToolTipTitleItem15.Text = "Clave"
        ToolTipItem8.LeftIndent = 6
        ToolTipItem8.Text = "Indique la clave o el prefijo que identifica a esta sucursal."
        ToolTipTitleItem16.LeftIndent = 6
        ToolTipTitleItem16.Text = "Soporte Ejemplo"
        SuperToolTip8.Items.Add(ToolTipTitleItem15)
        SuperToolTip8.Items.Add(ToolTipItem8)
        SuperToolTip8.Items.Add(ToolTipSeparatorItem8)
        SuperToolTip8.Items.Add(ToolTipTitleItem16)
        Me.SucursalPrefixTextEdit.SuperTip = SuperToolTip8
        Me.SucursalPrefixTextEdit.TabIndex = 5
        '
        'AutomaticSendToPrinterNotaCheckEdit
        '
        Me.AutomaticSendToPrinterNotaCheckEdit.Location = New System.Drawing.Point(396, 225)
        Me.AutomaticSendToPrinterNotaCheckEdit.MenuManager = Me.RibbonControl
        Me.AutomaticSendToPrinterNotaCheckEdit.Name = "AutomaticSendToPrinterNotaCheckEdit"
        Me.AutomaticSendToPrinterNotaCheckEdit.Properties.Caption = "Impresión automático de notas de crédito."
        Me.AutomaticSendToPrinterNotaCheckEdit.Size = New System.Drawing.Size(372, 19)
        Me.AutomaticSendToPrinterNotaCheckEdit.StyleController = Me.LayoutControl1
        Me.AutomaticSendToPrinterNotaCheckEdit.TabIndex = 14
        '
        'InterfaseTypeComboBoxEdit
        '
        Me.InterfaseTypeComboBoxEdit.Location = New System.Drawing.Point(111, 12)
        Me.InterfaseTypeComboBoxEdit.MenuManager = Me.RibbonControl
        Me.InterfaseTypeComboBoxEdit.Name = "InterfaseTypeComboBoxEdit"
        Me.InterfaseTypeComboBoxEdit.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.InterfaseTypeComboBoxEdit.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.InterfaseTypeComboBoxEdit.Size = New System.Drawing.Size(128, 20)
        Me.InterfaseTypeComboBoxEdit.StyleController = Me.LayoutControl1
        ToolTipTitleItem17.Text = "Tipo de Interfase"
        ToolTipItem9.LeftIndent = 6
        ToolTipItem9.Text = "Indique que tipo de interfaz utilizara para la facturacion electronica"
        ToolTipTitleItem18.LeftIndent = 6
        ToolTipTitleItem18.Text = "Soporte Ejemplo"
        SuperToolTip9.Items.Add(ToolTipTitleItem17)
        SuperToolTip9.Items.Add(ToolTipItem9)
        SuperToolTip9.Items.Add(ToolTipSeparatorItem9)
        SuperToolTip9.Items.Add(ToolTipTitleItem18)
        Me.InterfaseTypeComboBoxEdit.SuperTip = SuperToolTip9
        Me.InterfaseTypeComboBoxEdit.TabIndex = 4
        '
        'AutomaticSendToPrinterFacturaCheckEdit
        '
        Me.AutomaticSendToPrinterFacturaCheckEdit.Location = New System.Drawing.Point(12, 225)
        Me.AutomaticSendToPrinterFacturaCheckEdit.MenuManager = Me.RibbonControl
        Me.AutomaticSendToPrinterFacturaCheckEdit.Name = "AutomaticSendToPrinterFacturaCheckEdit"
        Me.AutomaticSendToPrinterFacturaCheckEdit.Properties.Caption = "Impresión automático de facturas."
        Me.AutomaticSendToPrinterFacturaCheckEdit.Size = New System.Drawing.Size(380, 19)
        Me.AutomaticSendToPrinterFacturaCheckEdit.StyleController = Me.LayoutControl1
        Me.AutomaticSendToPrinterFacturaCheckEdit.TabIndex = 13
        '
        'LayoutControlGroup1
        '
        Me.LayoutControlGroup1.CustomizationFormText = "LayoutControlGroup1"
        Me.LayoutControlGroup1.EnableIndentsWithoutBorders = DevExpress.Utils.DefaultBoolean.[True]
        Me.LayoutControlGroup1.GroupBordersVisible = False
        Me.LayoutControlGroup1.Items.AddRange(New DevExpress.XtraLayout.BaseLayoutItem() {Me.InterfaseTypeLayoutControlItem, Me.SucursalPrefixLayoutControlItem, Me.InputDirectoryLayoutControlItem, Me.OutputDirectoryLayoutControlItem, Me.TempDirectoryLayoutControlItem, Me.LayoutControlItem6, Me.LayoutControlItem7, Me.LayoutControlItem8, Me.DefaultMailLayoutControlItem, Me.LayoutControlItem11, Me.LayoutControlItem10, Me.PrinterNameFacturaLayoutControlItem, Me.PrinterNameNotasLayoutControlItem, Me.NumberOfCopiesFacturaLayoutControlItem, Me.NumberOfCopiesNotasLayoutControlItem, Me.SimpleSeparator1, Me.SimpleSeparator2, Me.SimpleSeparator5, Me.SimpleSeparator6, Me.SimpleSeparator7, Me.LayoutControlItem1, Me.LayoutControlItem2, Me.LayoutControlItem3, Me.LayoutControlItem5, Me.LayoutControlItem9, Me.LayoutControlItem12, Me.LayoutControlItem13, Me.LayoutControlItem14, Me.LayoutControlItem15})
        Me.LayoutControlGroup1.Name = "Root"
        Me.LayoutControlGroup1.OptionsItemText.TextToControlDistance = 2
        Me.LayoutControlGroup1.Size = New System.Drawing.Size(780, 351)
        Me.LayoutControlGroup1.TextVisible = False
        '
        'InterfaseTypeLayoutControlItem
        '
        Me.InterfaseTypeLayoutControlItem.AppearanceItemCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.InterfaseTypeLayoutControlItem.AppearanceItemCaption.ForeColor = System.Drawing.Color.Red
        Me.InterfaseTypeLayoutControlItem.AppearanceItemCaption.Options.UseFont = True
        Me.InterfaseTypeLayoutControlItem.AppearanceItemCaption.Options.UseForeColor = True
        Me.InterfaseTypeLayoutControlItem.Control = Me.InterfaseTypeComboBoxEdit
        Me.InterfaseTypeLayoutControlItem.CustomizationFormText = "Tipo de interfaz :"
        Me.InterfaseTypeLayoutControlItem.Location = New System.Drawing.Point(0, 0)
        Me.InterfaseTypeLayoutControlItem.Name = "InterfaseTypeLayoutControlItem"
        Me.InterfaseTypeLayoutControlItem.Size = New System.Drawing.Size(231, 24)
        Me.InterfaseTypeLayoutControlItem.Text = "Tipo de interfaz :"
        Me.InterfaseTypeLayoutControlItem.TextAlignMode = DevExpress.XtraLayout.TextAlignModeItem.AutoSize
        Me.InterfaseTypeLayoutControlItem.TextSize = New System.Drawing.Size(94, 13)
        Me.InterfaseTypeLayoutControlItem.TextToControlDistance = 5
        '
        'SucursalPrefixLayoutControlItem
        '
        Me.SucursalPrefixLayoutControlItem.AppearanceItemCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SucursalPrefixLayoutControlItem.AppearanceItemCaption.ForeColor = System.Drawing.Color.Red
        Me.SucursalPrefixLayoutControlItem.AppearanceItemCaption.Options.UseFont = True
        Me.SucursalPrefixLayoutControlItem.AppearanceItemCaption.Options.UseForeColor = True
        Me.SucursalPrefixLayoutControlItem.Control = Me.SucursalPrefixTextEdit
        Me.SucursalPrefixLayoutControlItem.CustomizationFormText = "Clave :"
        Me.SucursalPrefixLayoutControlItem.Location = New System.Drawing.Point(0, 24)
        Me.SucursalPrefixLayoutControlItem.Name = "SucursalPrefixLayoutControlItem"
        Me.SucursalPrefixLayoutControlItem.Size = New System.Drawing.Size(231, 24)
        Me.SucursalPrefixLayoutControlItem.Text = "Clave :"
        Me.SucursalPrefixLayoutControlItem.TextAlignMode = DevExpress.XtraLayout.TextAlignModeItem.AutoSize
        Me.SucursalPrefixLayoutControlItem.TextSize = New System.Drawing.Size(37, 13)
        Me.SucursalPrefixLayoutControlItem.TextToControlDistance = 5
        '
        'InputDirectoryLayoutControlItem
        '
        Me.InputDirectoryLayoutControlItem.Control = Me.InputDirectoryButtonEdit
        Me.InputDirectoryLayoutControlItem.CustomizationFormText = "Directorio de entrada :"
        Me.InputDirectoryLayoutControlItem.Location = New System.Drawing.Point(0, 48)
        Me.InputDirectoryLayoutControlItem.Name = "InputDirectoryLayoutControlItem"
        Me.InputDirectoryLayoutControlItem.Size = New System.Drawing.Size(760, 24)
        Me.InputDirectoryLayoutControlItem.Text = "Directorio de entrada :"
        Me.InputDirectoryLayoutControlItem.TextAlignMode = DevExpress.XtraLayout.TextAlignModeItem.AutoSize
        Me.InputDirectoryLayoutControlItem.TextSize = New System.Drawing.Size(109, 13)
        Me.InputDirectoryLayoutControlItem.TextToControlDistance = 5
        '
        'OutputDirectoryLayoutControlItem
        '
        Me.OutputDirectoryLayoutControlItem.Control = Me.OutputDirectoryButtonEdit
        Me.OutputDirectoryLayoutControlItem.CustomizationFormText = "Directorio de salida :"
        Me.OutputDirectoryLayoutControlItem.Location = New System.Drawing.Point(0, 72)
        Me.OutputDirectoryLayoutControlItem.Name = "OutputDirectoryLayoutControlItem"
        Me.OutputDirectoryLayoutControlItem.Size = New System.Drawing.Size(760, 24)
        Me.OutputDirectoryLayoutControlItem.Text = "Directorio de salida :"
        Me.OutputDirectoryLayoutControlItem.TextAlignMode = DevExpress.XtraLayout.TextAlignModeItem.AutoSize
        Me.OutputDirectoryLayoutControlItem.TextSize = New System.Drawing.Size(98, 13)
        Me.OutputDirectoryLayoutControlItem.TextToControlDistance = 5
        '
        'TempDirectoryLayoutControlItem
        '
        Me.TempDirectoryLayoutControlItem.AppearanceItemCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TempDirectoryLayoutControlItem.AppearanceItemCaption.ForeColor = System.Drawing.Color.Red
        Me.TempDirectoryLayoutControlItem.AppearanceItemCaption.Options.UseFont = True
        Me.TempDirectoryLayoutControlItem.AppearanceItemCaption.Options.UseForeColor = True
        Me.TempDirectoryLayoutControlItem.Control = Me.TempDirectoryButtonEdit
        Me.TempDirectoryLayoutControlItem.CustomizationFormText = "Directorio temporal :"
        Me.TempDirectoryLayoutControlItem.Location = New System.Drawing.Point(0, 96)
        Me.TempDirectoryLayoutControlItem.Name = "TempDirectoryLayoutControlItem"
        Me.TempDirectoryLayoutControlItem.Size = New System.Drawing.Size(760, 24)
        Me.TempDirectoryLayoutControlItem.Text = "Directorio temporal :"
        Me.TempDirectoryLayoutControlItem.TextAlignMode = DevExpress.XtraLayout.TextAlignModeItem.AutoSize
        Me.TempDirectoryLayoutControlItem.TextSize = New System.Drawing.Size(117, 13)
        Me.TempDirectoryLayoutControlItem.TextToControlDistance = 5
        '
        'LayoutControlItem6
        '
        Me.LayoutControlItem6.Control = Me.AutoStartCheckEdit
        Me.LayoutControlItem6.CustomizationFormText = "LayoutControlItem6"
        Me.LayoutControlItem6.Location = New System.Drawing.Point(0, 120)
        Me.LayoutControlItem6.Name = "LayoutControlItem6"
        Me.LayoutControlItem6.Size = New System.Drawing.Size(760, 23)
        Me.LayoutControlItem6.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem6.TextVisible = False
        '
        'LayoutControlItem7
        '
        Me.LayoutControlItem7.Control = Me.AutoSaveClientsCheckEdit
        Me.LayoutControlItem7.CustomizationFormText = "LayoutControlItem7"
        Me.LayoutControlItem7.Location = New System.Drawing.Point(0, 143)
        Me.LayoutControlItem7.Name = "LayoutControlItem7"
        Me.LayoutControlItem7.Size = New System.Drawing.Size(379, 23)
        Me.LayoutControlItem7.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem7.TextVisible = False
        '
        'LayoutControlItem8
        '
        Me.LayoutControlItem8.Control = Me.AutomaticSendToMailFacturaCheckEdit
        Me.LayoutControlItem8.CustomizationFormText = "LayoutControlItem8"
        Me.LayoutControlItem8.Location = New System.Drawing.Point(0, 166)
        Me.LayoutControlItem8.Name = "LayoutControlItem8"
        Me.LayoutControlItem8.Size = New System.Drawing.Size(379, 23)
        Me.LayoutControlItem8.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem8.TextVisible = False
        '
        'DefaultMailLayoutControlItem
        '
        Me.DefaultMailLayoutControlItem.Control = Me.DefaultMailTextEdit
        Me.DefaultMailLayoutControlItem.CustomizationFormText = "E-mail default :"
        Me.DefaultMailLayoutControlItem.Location = New System.Drawing.Point(0, 189)
        Me.DefaultMailLayoutControlItem.Name = "DefaultMailLayoutControlItem"
        Me.DefaultMailLayoutControlItem.Size = New System.Drawing.Size(384, 24)
        Me.DefaultMailLayoutControlItem.Text = "E-mail default :"
        Me.DefaultMailLayoutControlItem.TextAlignMode = DevExpress.XtraLayout.TextAlignModeItem.AutoSize
        Me.DefaultMailLayoutControlItem.TextSize = New System.Drawing.Size(72, 13)
        Me.DefaultMailLayoutControlItem.TextToControlDistance = 5
        '
        'LayoutControlItem11
        '
        Me.LayoutControlItem11.Control = Me.AutomaticSendToPrinterNotaCheckEdit
        Me.LayoutControlItem11.CustomizationFormText = "LayoutControlItem11"
        Me.LayoutControlItem11.Location = New System.Drawing.Point(384, 213)
        Me.LayoutControlItem11.Name = "LayoutControlItem11"
        Me.LayoutControlItem11.Size = New System.Drawing.Size(376, 23)
        Me.LayoutControlItem11.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem11.TextVisible = False
        '
        'LayoutControlItem10
        '
        Me.LayoutControlItem10.Control = Me.AutomaticSendToPrinterFacturaCheckEdit
        Me.LayoutControlItem10.CustomizationFormText = "LayoutControlItem10"
        Me.LayoutControlItem10.Location = New System.Drawing.Point(0, 213)
        Me.LayoutControlItem10.Name = "LayoutControlItem10"
        Me.LayoutControlItem10.Size = New System.Drawing.Size(384, 23)
        Me.LayoutControlItem10.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem10.TextVisible = False
        '
        'PrinterNameFacturaLayoutControlItem
        '
        Me.PrinterNameFacturaLayoutControlItem.Control = Me.PrinterNameFacturaTextEdit
        Me.PrinterNameFacturaLayoutControlItem.CustomizationFormText = "Nombre de impresora de facturas :"
        Me.PrinterNameFacturaLayoutControlItem.Location = New System.Drawing.Point(0, 259)
        Me.PrinterNameFacturaLayoutControlItem.Name = "PrinterNameFacturaLayoutControlItem"
        Me.PrinterNameFacturaLayoutControlItem.Size = New System.Drawing.Size(384, 24)
        Me.PrinterNameFacturaLayoutControlItem.Text = "Nombre de impresora de facturas :"
        Me.PrinterNameFacturaLayoutControlItem.TextAlignMode = DevExpress.XtraLayout.TextAlignModeItem.AutoSize
        Me.PrinterNameFacturaLayoutControlItem.TextSize = New System.Drawing.Size(167, 13)
        Me.PrinterNameFacturaLayoutControlItem.TextToControlDistance = 5
        '
        'PrinterNameNotasLayoutControlItem
        '
        Me.PrinterNameNotasLayoutControlItem.Control = Me.PrinterNameNotasTextEdit
        Me.PrinterNameNotasLayoutControlItem.CustomizationFormText = "Nombre de impresora de notas de crédito :"
        Me.PrinterNameNotasLayoutControlItem.Location = New System.Drawing.Point(384, 259)
        Me.PrinterNameNotasLayoutControlItem.Name = "PrinterNameNotasLayoutControlItem"
        Me.PrinterNameNotasLayoutControlItem.Size = New System.Drawing.Size(376, 24)
        Me.PrinterNameNotasLayoutControlItem.Text = "Nombre de impresora de notas de crédito :"
        Me.PrinterNameNotasLayoutControlItem.TextAlignMode = DevExpress.XtraLayout.TextAlignModeItem.AutoSize
        Me.PrinterNameNotasLayoutControlItem.TextSize = New System.Drawing.Size(205, 13)
        Me.PrinterNameNotasLayoutControlItem.TextToControlDistance = 5
        '
        'NumberOfCopiesFacturaLayoutControlItem
        '
        Me.NumberOfCopiesFacturaLayoutControlItem.Control = Me.NumberOfCopiesFacturaSpinEdit
        Me.NumberOfCopiesFacturaLayoutControlItem.CustomizationFormText = "Número de copias de facturas :"
        Me.NumberOfCopiesFacturaLayoutControlItem.Location = New System.Drawing.Point(0, 283)
        Me.NumberOfCopiesFacturaLayoutControlItem.Name = "NumberOfCopiesFacturaLayoutControlItem"
        Me.NumberOfCopiesFacturaLayoutControlItem.Size = New System.Drawing.Size(233, 24)
        Me.NumberOfCopiesFacturaLayoutControlItem.Text = "Número de copias de facturas :"
        Me.NumberOfCopiesFacturaLayoutControlItem.TextAlignMode = DevExpress.XtraLayout.TextAlignModeItem.AutoSize
        Me.NumberOfCopiesFacturaLayoutControlItem.TextSize = New System.Drawing.Size(150, 13)
        Me.NumberOfCopiesFacturaLayoutControlItem.TextToControlDistance = 5
        '
        'NumberOfCopiesNotasLayoutControlItem
        '
        Me.NumberOfCopiesNotasLayoutControlItem.Control = Me.NumberOfCopiesNotasSpinEdit
        Me.NumberOfCopiesNotasLayoutControlItem.CustomizationFormText = "Número de copias de notas de crédito :"
        Me.NumberOfCopiesNotasLayoutControlItem.Location = New System.Drawing.Point(384, 283)
        Me.NumberOfCopiesNotasLayoutControlItem.Name = "NumberOfCopiesNotasLayoutControlItem"
        Me.NumberOfCopiesNotasLayoutControlItem.Size = New System.Drawing.Size(259, 24)
        Me.NumberOfCopiesNotasLayoutControlItem.Text = "Número de copias de notas de crédito :"
        Me.NumberOfCopiesNotasLayoutControlItem.TextAlignMode = DevExpress.XtraLayout.TextAlignModeItem.AutoSize
        Me.NumberOfCopiesNotasLayoutControlItem.TextSize = New System.Drawing.Size(188, 13)
        Me.NumberOfCopiesNotasLayoutControlItem.TextToControlDistance = 5
        '
        'SimpleSeparator1
        '
        Me.SimpleSeparator1.AllowHotTrack = False
        Me.SimpleSeparator1.CustomizationFormText = "SimpleSeparator1"
        Me.SimpleSeparator1.Location = New System.Drawing.Point(231, 0)
        Me.SimpleSeparator1.Name = "SimpleSeparator1"
        Me.SimpleSeparator1.Size = New System.Drawing.Size(529, 24)
        '
        'SimpleSeparator2
        '
        Me.SimpleSeparator2.AllowHotTrack = False
        Me.SimpleSeparator2.CustomizationFormText = "SimpleSeparator2"
        Me.SimpleSeparator2.Location = New System.Drawing.Point(495, 24)
        Me.SimpleSeparator2.Name = "SimpleSeparator2"
        Me.SimpleSeparator2.Size = New System.Drawing.Size(265, 24)
        '
        'SimpleSeparator5
        '
        Me.SimpleSeparator5.AllowHotTrack = False
        Me.SimpleSeparator5.CustomizationFormText = "SimpleSeparator5"
        Me.SimpleSeparator5.Location = New System.Drawing.Point(590, 189)
        Me.SimpleSeparator5.Name = "SimpleSeparator5"
        Me.SimpleSeparator5.Size = New System.Drawing.Size(170, 24)
        '
        'SimpleSeparator6
        '
        Me.SimpleSeparator6.AllowHotTrack = False
        Me.SimpleSeparator6.CustomizationFormText = "SimpleSeparator6"
        Me.SimpleSeparator6.Location = New System.Drawing.Point(233, 283)
        Me.SimpleSeparator6.Name = "SimpleSeparator6"
        Me.SimpleSeparator6.Size = New System.Drawing.Size(151, 24)
        '
        'SimpleSeparator7
        '
        Me.SimpleSeparator7.AllowHotTrack = False
        Me.SimpleSeparator7.CustomizationFormText = "SimpleSeparator7"
        Me.SimpleSeparator7.Location = New System.Drawing.Point(643, 283)
        Me.SimpleSeparator7.Name = "SimpleSeparator7"
        Me.SimpleSeparator7.Size = New System.Drawing.Size(117, 24)
        '
        'LayoutControlItem1
        '
        Me.LayoutControlItem1.Control = Me.AutoSaveProductsCheckEdit
        Me.LayoutControlItem1.CustomizationFormText = "LayoutControlItem1"
        Me.LayoutControlItem1.Location = New System.Drawing.Point(379, 143)
        Me.LayoutControlItem1.Name = "LayoutControlItem1"
        Me.LayoutControlItem1.Size = New System.Drawing.Size(381, 23)
        Me.LayoutControlItem1.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem1.TextVisible = False
        '
        'LayoutControlItem2
        '
        Me.LayoutControlItem2.Control = Me.AutoPrintPreInvoiceCheckEdit
        Me.LayoutControlItem2.CustomizationFormText = "LayoutControlItem2"
        Me.LayoutControlItem2.Location = New System.Drawing.Point(379, 166)
        Me.LayoutControlItem2.Name = "LayoutControlItem2"
        Me.LayoutControlItem2.Size = New System.Drawing.Size(381, 23)
        Me.LayoutControlItem2.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem2.TextVisible = False
        '
        'LayoutControlItem3
        '
        Me.LayoutControlItem3.Control = Me.ComboBoxEdit1
        Me.LayoutControlItem3.CustomizationFormText = "Tipo de codificación"
        Me.LayoutControlItem3.Location = New System.Drawing.Point(231, 24)
        Me.LayoutControlItem3.Name = "LayoutControlItem3"
        Me.LayoutControlItem3.Size = New System.Drawing.Size(264, 24)
        Me.LayoutControlItem3.Text = "Tipo de codificación"
        Me.LayoutControlItem3.TextSize = New System.Drawing.Size(154, 13)
        '
        'LayoutControlItem5
        '
        Me.LayoutControlItem5.Control = Me.AutomaticSendToMailNotaCheckEdit
        Me.LayoutControlItem5.CustomizationFormText = "LayoutControlItem5"
        Me.LayoutControlItem5.Location = New System.Drawing.Point(384, 189)
        Me.LayoutControlItem5.Name = "LayoutControlItem5"
        Me.LayoutControlItem5.Size = New System.Drawing.Size(206, 24)
        Me.LayoutControlItem5.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem5.TextVisible = False
        '
        'LayoutControlItem9
        '
        Me.LayoutControlItem9.CustomizationFormText = "LayoutControlItem9"
        Me.LayoutControlItem9.Location = New System.Drawing.Point(233, 307)
        Me.LayoutControlItem9.Name = "LayoutControlItem9"
        Me.LayoutControlItem9.Size = New System.Drawing.Size(150, 24)
        Me.LayoutControlItem9.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem9.TextVisible = False
        '
        'LayoutControlItem12
        '
        Me.LayoutControlItem12.Control = Me.AttempsSpinEdit
        Me.LayoutControlItem12.CustomizationFormText = "Número de intentos al procesar:"
        Me.LayoutControlItem12.Location = New System.Drawing.Point(0, 307)
        Me.LayoutControlItem12.Name = "LayoutControlItem12"
        Me.LayoutControlItem12.Size = New System.Drawing.Size(233, 24)
        Me.LayoutControlItem12.Text = "Número de intentos al procesar:"
        Me.LayoutControlItem12.TextSize = New System.Drawing.Size(154, 13)
        '
        'LayoutControlItem13
        '
        Me.LayoutControlItem13.Control = Me.AutomaticSendToPrinterPagosCheckEdit
        Me.LayoutControlItem13.Location = New System.Drawing.Point(0, 236)
        Me.LayoutControlItem13.Name = "LayoutControlItem13"
        Me.LayoutControlItem13.Size = New System.Drawing.Size(384, 23)
        Me.LayoutControlItem13.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem13.TextVisible = False
        '
        'LayoutControlItem14
        '
        Me.LayoutControlItem14.Control = Me.AutomaticSendToMailPagosCheckEdit
        Me.LayoutControlItem14.Location = New System.Drawing.Point(384, 236)
        Me.LayoutControlItem14.Name = "LayoutControlItem14"
        Me.LayoutControlItem14.Size = New System.Drawing.Size(376, 23)
        Me.LayoutControlItem14.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem14.TextVisible = False
        '
        'LayoutControlItem15
        '
        Me.LayoutControlItem15.Control = Me.CheckEditPrepago
        Me.LayoutControlItem15.Location = New System.Drawing.Point(383, 307)
        Me.LayoutControlItem15.Name = "LayoutControlItem15"
        Me.LayoutControlItem15.Size = New System.Drawing.Size(377, 24)
        Me.LayoutControlItem15.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem15.TextVisible = False
        '
        'ConfiguracionesXtraTabPage
        '
        Me.ConfiguracionesXtraTabPage.Controls.Add(Me.DataGridView1)
        Me.ConfiguracionesXtraTabPage.Name = "ConfiguracionesXtraTabPage"
        Me.ConfiguracionesXtraTabPage.PageVisible = False
        Me.ConfiguracionesXtraTabPage.Size = New System.Drawing.Size(778, 389)
        Me.ConfiguracionesXtraTabPage.Text = "Configuraciones"
        '
        'DataGridView1
        '
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Tahoma", 8.25!)
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView1.DefaultCellStyle = DataGridViewCellStyle1
        Me.DataGridView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridView1.Location = New System.Drawing.Point(0, 0)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.Size = New System.Drawing.Size(778, 389)
        Me.DataGridView1.TabIndex = 0
        '
        'GenericSQLXtraTabPage
        '
        Me.GenericSQLXtraTabPage.Controls.Add(Me.LayoutControl2)
        Me.GenericSQLXtraTabPage.Name = "GenericSQLXtraTabPage"
        Me.GenericSQLXtraTabPage.Size = New System.Drawing.Size(768, 345)
        Me.GenericSQLXtraTabPage.Text = "SQL Genérica"
        '
        'LayoutControl2
        '
        Me.LayoutControl2.Controls.Add(Me.VerifyCFDI33SimpleButton1)
        Me.LayoutControl2.Controls.Add(Me.InterfaseCtrL_SQLDatabaseConnectionXtraUserControl)
        Me.LayoutControl2.Controls.Add(Me.InstructionsLabelControl)
        Me.LayoutControl2.Controls.Add(Me.FeedBackProcessComboBoxEdit)
        Me.LayoutControl2.Controls.Add(Me.ImportProcessConfigSimpleButton)
        Me.LayoutControl2.Controls.Add(Me.ImportProcessComboBoxEdit)
        Me.LayoutControl2.Controls.Add(Me.CreateDatabaseSimpleButton)
        Me.LayoutControl2.Controls.Add(Me.FeedBackProcessSimpleButton1)
        Me.LayoutControl2.Controls.Add(Me.ValidateDatabaseSimpleButton)
        Me.LayoutControl2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LayoutControl2.Location = New System.Drawing.Point(0, 0)
        Me.LayoutControl2.Name = "LayoutControl2"
        Me.LayoutControl2.OptionsCustomizationForm.DesignTimeCustomizationFormPositionAndSize = New System.Nullable(Of System.Drawing.Rectangle)(New System.Drawing.Rectangle(757, 259, 394, 350))
        Me.LayoutControl2.OptionsView.UseDefaultDragAndDropRendering = False
        Me.LayoutControl2.Root = Me.LayoutControlGroup2
        Me.LayoutControl2.Size = New System.Drawing.Size(768, 345)
        Me.LayoutControl2.TabIndex = 0
        Me.LayoutControl2.Text = "LayoutControl2"
        '
        'VerifyCFDI33SimpleButton1
        '
        Me.VerifyCFDI33SimpleButton1.Location = New System.Drawing.Point(655, 64)
        Me.VerifyCFDI33SimpleButton1.Name = "VerifyCFDI33SimpleButton1"
        Me.VerifyCFDI33SimpleButton1.Size = New System.Drawing.Size(101, 22)
        Me.VerifyCFDI33SimpleButton1.StyleController = Me.LayoutControl2
        ToolTipTitleItem19.Text = "Verificar CFDI 3.3"
        ToolTipItem10.LeftIndent = 6
        ToolTipItem10.Text = "Verifica que la base de datos existente cuente con los nuevos campos, si no exist" &
    "en los crea"
        ToolTipTitleItem20.LeftIndent = 6
        ToolTipTitleItem20.Text = "Soporte Ejemplo"
        SuperToolTip10.Items.Add(ToolTipTitleItem19)
        SuperToolTip10.Items.Add(ToolTipItem10)
        SuperToolTip10.Items.Add(ToolTipSeparatorItem10)
        SuperToolTip10.Items.Add(ToolTipTitleItem20)
        Me.VerifyCFDI33SimpleButton1.SuperTip = SuperToolTip10
        Me.VerifyCFDI33SimpleButton1.TabIndex = 25
        Me.VerifyCFDI33SimpleButton1.Text = "Verificar"
        '
        'InterfaseCtrL_SQLDatabaseConnectionXtraUserControl
        '
        Me.InterfaseCtrL_SQLDatabaseConnectionXtraUserControl.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        InterfaseCtrL_SQLDatabaseConnectionXtraUserControl_ConnectionInfo.Database = ""
        InterfaseCtrL_SQLDatabaseConnectionXtraUserControl_ConnectionInfo.DatabaseType = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo.eDatabaseType.SQLServer
        InterfaseCtrL_SQLDatabaseConnectionXtraUserControl_ConnectionInfo.Id = 0
        InterfaseCtrL_SQLDatabaseConnectionXtraUserControl_ConnectionInfo.Password = ""
        InterfaseCtrL_SQLDatabaseConnectionXtraUserControl_ConnectionInfo.ProgramName = ""
        InterfaseCtrL_SQLDatabaseConnectionXtraUserControl_ConnectionInfo.ProgramSectionName = ""
        InterfaseCtrL_SQLDatabaseConnectionXtraUserControl_ConnectionInfo.Server = ""
        InterfaseCtrL_SQLDatabaseConnectionXtraUserControl_ConnectionInfo.UserName = ""
        Me.InterfaseCtrL_SQLDatabaseConnectionXtraUserControl.ConnectionInfo = InterfaseCtrL_SQLDatabaseConnectionXtraUserControl_ConnectionInfo
        Me.InterfaseCtrL_SQLDatabaseConnectionXtraUserControl.Cursor = System.Windows.Forms.Cursors.Default
        Me.InterfaseCtrL_SQLDatabaseConnectionXtraUserControl.Location = New System.Drawing.Point(12, 90)
        Me.InterfaseCtrL_SQLDatabaseConnectionXtraUserControl.Name = "InterfaseCtrL_SQLDatabaseConnectionXtraUserControl"
        Me.InterfaseCtrL_SQLDatabaseConnectionXtraUserControl.ShowGeneralInfoGroup = False
        Me.InterfaseCtrL_SQLDatabaseConnectionXtraUserControl.Size = New System.Drawing.Size(744, 171)
        Me.InterfaseCtrL_SQLDatabaseConnectionXtraUserControl.StatusBar = Nothing
        Me.InterfaseCtrL_SQLDatabaseConnectionXtraUserControl.TabIndex = 24
        '
        'InstructionsLabelControl
        '
        Me.InstructionsLabelControl.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.InstructionsLabelControl.Location = New System.Drawing.Point(12, 12)
        Me.InstructionsLabelControl.Name = "InstructionsLabelControl"
        Me.InstructionsLabelControl.Size = New System.Drawing.Size(639, 65)
        Me.InstructionsLabelControl.StyleController = Me.LayoutControl2
        Me.InstructionsLabelControl.TabIndex = 15
        Me.InstructionsLabelControl.Text = resources.GetString("InstructionsLabelControl.Text")
        '
        'FeedBackProcessComboBoxEdit
        '
        Me.FeedBackProcessComboBoxEdit.Location = New System.Drawing.Point(163, 309)
        Me.FeedBackProcessComboBoxEdit.MenuManager = Me.RibbonControl
        Me.FeedBackProcessComboBoxEdit.Name = "FeedBackProcessComboBoxEdit"
        Me.FeedBackProcessComboBoxEdit.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.FeedBackProcessComboBoxEdit.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.FeedBackProcessComboBoxEdit.Size = New System.Drawing.Size(143, 20)
        Me.FeedBackProcessComboBoxEdit.StyleController = Me.LayoutControl2
        Me.FeedBackProcessComboBoxEdit.TabIndex = 13
        '
        'ImportProcessConfigSimpleButton
        '
        Me.ImportProcessConfigSimpleButton.Location = New System.Drawing.Point(310, 285)
        Me.ImportProcessConfigSimpleButton.Name = "ImportProcessConfigSimpleButton"
        Me.ImportProcessConfigSimpleButton.Size = New System.Drawing.Size(89, 22)
        Me.ImportProcessConfigSimpleButton.StyleController = Me.LayoutControl2
        Me.ImportProcessConfigSimpleButton.TabIndex = 12
        Me.ImportProcessConfigSimpleButton.Text = "Configuración"
        '
        'ImportProcessComboBoxEdit
        '
        Me.ImportProcessComboBoxEdit.Location = New System.Drawing.Point(135, 285)
        Me.ImportProcessComboBoxEdit.MenuManager = Me.RibbonControl
        Me.ImportProcessComboBoxEdit.Name = "ImportProcessComboBoxEdit"
        Me.ImportProcessComboBoxEdit.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.ImportProcessComboBoxEdit.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.ImportProcessComboBoxEdit.Size = New System.Drawing.Size(171, 20)
        Me.ImportProcessComboBoxEdit.StyleController = Me.LayoutControl2
        ToolTipTitleItem21.Text = "Proceso de importación"
        ToolTipItem11.LeftIndent = 6
        ToolTipItem11.Text = "Seleccione el proceso de importación que utilizará para inicializar las remisiones" &
    " que utiizará esta interfaz. Existen algunos procesos de importación ya preprogr" &
    "amados."
        ToolTipTitleItem22.LeftIndent = 6
        ToolTipTitleItem22.Text = "Soporte Ejemplo"
        SuperToolTip11.Items.Add(ToolTipTitleItem21)
        SuperToolTip11.Items.Add(ToolTipItem11)
        SuperToolTip11.Items.Add(ToolTipSeparatorItem11)
        SuperToolTip11.Items.Add(ToolTipTitleItem22)
        Me.ImportProcessComboBoxEdit.SuperTip = SuperToolTip11
        Me.ImportProcessComboBoxEdit.TabIndex = 11
        '
        'CreateDatabaseSimpleButton
        '
        Me.CreateDatabaseSimpleButton.Location = New System.Drawing.Point(655, 38)
        Me.CreateDatabaseSimpleButton.Name = "CreateDatabaseSimpleButton"
        Me.CreateDatabaseSimpleButton.Size = New System.Drawing.Size(101, 22)
        Me.CreateDatabaseSimpleButton.StyleController = Me.LayoutControl2
        ToolTipTitleItem23.Text = "Crear Base de Datos"
        ToolTipItem12.LeftIndent = 6
        ToolTipItem12.Text = "Crear la base de datos para comunicacion con la interfaz de Dalvatix. Es necesari" &
    "o que el usuario seleccionado tenga los permisos necesarios para crear la base d" &
    "e datos."
        ToolTipTitleItem24.LeftIndent = 6
        ToolTipTitleItem24.Text = "Soporte Ejemplo"
        SuperToolTip12.Items.Add(ToolTipTitleItem23)
        SuperToolTip12.Items.Add(ToolTipItem12)
        SuperToolTip12.Items.Add(ToolTipSeparatorItem12)
        SuperToolTip12.Items.Add(ToolTipTitleItem24)
        Me.CreateDatabaseSimpleButton.SuperTip = SuperToolTip12
        Me.CreateDatabaseSimpleButton.TabIndex = 5
        Me.CreateDatabaseSimpleButton.Text = "Crear BD"
        '
        'FeedBackProcessSimpleButton1
        '
        Me.FeedBackProcessSimpleButton1.Location = New System.Drawing.Point(310, 311)
        Me.FeedBackProcessSimpleButton1.Name = "FeedBackProcessSimpleButton1"
        Me.FeedBackProcessSimpleButton1.Size = New System.Drawing.Size(89, 22)
        Me.FeedBackProcessSimpleButton1.StyleController = Me.LayoutControl2
        Me.FeedBackProcessSimpleButton1.TabIndex = 14
        Me.FeedBackProcessSimpleButton1.Text = "Configuración"
        '
        'ValidateDatabaseSimpleButton
        '
        Me.ValidateDatabaseSimpleButton.Location = New System.Drawing.Point(655, 12)
        Me.ValidateDatabaseSimpleButton.Name = "ValidateDatabaseSimpleButton"
        Me.ValidateDatabaseSimpleButton.Size = New System.Drawing.Size(101, 22)
        Me.ValidateDatabaseSimpleButton.StyleController = Me.LayoutControl2
        ToolTipTitleItem25.Text = "Validar"
        ToolTipItem13.LeftIndent = 6
        ToolTipItem13.Text = "Valida si es posible realizar la conexion con la base de datos especificada."
        ToolTipTitleItem26.LeftIndent = 6
        ToolTipTitleItem26.Text = "Soporte Ejemplo"
        SuperToolTip13.Items.Add(ToolTipTitleItem25)
        SuperToolTip13.Items.Add(ToolTipItem13)
        SuperToolTip13.Items.Add(ToolTipSeparatorItem13)
        SuperToolTip13.Items.Add(ToolTipTitleItem26)
        Me.ValidateDatabaseSimpleButton.SuperTip = SuperToolTip13
        Me.ValidateDatabaseSimpleButton.TabIndex = 6
        Me.ValidateDatabaseSimpleButton.Text = "Validar"
        '
        'LayoutControlGroup2
        '
        Me.LayoutControlGroup2.CustomizationFormText = "Root"
        Me.LayoutControlGroup2.EnableIndentsWithoutBorders = DevExpress.Utils.DefaultBoolean.[True]
        Me.LayoutControlGroup2.GroupBordersVisible = False
        Me.LayoutControlGroup2.Items.AddRange(New DevExpress.XtraLayout.BaseLayoutItem() {Me.SimpleLabelItem2, Me.ImportProcessLayoutControlItem, Me.LayoutControlItem24, Me.FeedBackProcessLayoutControlItem, Me.LayoutControlItem26, Me.LayoutControlItem27, Me.SimpleSeparator3, Me.SimpleSeparator4, Me.LayoutControlItem18, Me.LayoutControlItem16, Me.LayoutControlItem17, Me.LayoutControlItem4})
        Me.LayoutControlGroup2.Name = "Root"
        Me.LayoutControlGroup2.OptionsItemText.TextToControlDistance = 2
        Me.LayoutControlGroup2.Size = New System.Drawing.Size(768, 345)
        Me.LayoutControlGroup2.TextVisible = False
        '
        'SimpleLabelItem2
        '
        Me.SimpleLabelItem2.AllowHotTrack = False
        Me.SimpleLabelItem2.AppearanceItemCaption.BackColor = System.Drawing.Color.LightGray
        Me.SimpleLabelItem2.AppearanceItemCaption.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SimpleLabelItem2.AppearanceItemCaption.Options.UseBackColor = True
        Me.SimpleLabelItem2.AppearanceItemCaption.Options.UseFont = True
        Me.SimpleLabelItem2.AppearanceItemCaption.Options.UseTextOptions = True
        Me.SimpleLabelItem2.AppearanceItemCaption.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.SimpleLabelItem2.CustomizationFormText = "Configuraciones adicionales"
        Me.SimpleLabelItem2.Location = New System.Drawing.Point(0, 253)
        Me.SimpleLabelItem2.Name = "SimpleLabelItem2"
        Me.SimpleLabelItem2.Size = New System.Drawing.Size(748, 20)
        Me.SimpleLabelItem2.Text = "Configuraciones adicionales"
        Me.SimpleLabelItem2.TextSize = New System.Drawing.Size(178, 16)
        '
        'ImportProcessLayoutControlItem
        '
        Me.ImportProcessLayoutControlItem.Control = Me.ImportProcessComboBoxEdit
        Me.ImportProcessLayoutControlItem.CustomizationFormText = "Proceso de importación :"
        Me.ImportProcessLayoutControlItem.Location = New System.Drawing.Point(0, 273)
        Me.ImportProcessLayoutControlItem.Name = "ImportProcessLayoutControlItem"
        Me.ImportProcessLayoutControlItem.Size = New System.Drawing.Size(298, 24)
        Me.ImportProcessLayoutControlItem.Text = "Proceso de importación :"
        Me.ImportProcessLayoutControlItem.TextAlignMode = DevExpress.XtraLayout.TextAlignModeItem.AutoSize
        Me.ImportProcessLayoutControlItem.TextSize = New System.Drawing.Size(118, 13)
        Me.ImportProcessLayoutControlItem.TextToControlDistance = 5
        '
        'LayoutControlItem24
        '
        Me.LayoutControlItem24.Control = Me.ImportProcessConfigSimpleButton
        Me.LayoutControlItem24.CustomizationFormText = "LayoutControlItem24"
        Me.LayoutControlItem24.Location = New System.Drawing.Point(298, 273)
        Me.LayoutControlItem24.Name = "LayoutControlItem24"
        Me.LayoutControlItem24.Size = New System.Drawing.Size(93, 26)
        Me.LayoutControlItem24.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem24.TextVisible = False
        '
        'FeedBackProcessLayoutControlItem
        '
        Me.FeedBackProcessLayoutControlItem.Control = Me.FeedBackProcessComboBoxEdit
        Me.FeedBackProcessLayoutControlItem.CustomizationFormText = "Proceso de retroalimentación :"
        Me.FeedBackProcessLayoutControlItem.Location = New System.Drawing.Point(0, 297)
        Me.FeedBackProcessLayoutControlItem.Name = "FeedBackProcessLayoutControlItem"
        Me.FeedBackProcessLayoutControlItem.Size = New System.Drawing.Size(298, 28)
        Me.FeedBackProcessLayoutControlItem.Text = "Proceso de retroalimentación :"
        Me.FeedBackProcessLayoutControlItem.TextAlignMode = DevExpress.XtraLayout.TextAlignModeItem.AutoSize
        Me.FeedBackProcessLayoutControlItem.TextSize = New System.Drawing.Size(146, 13)
        Me.FeedBackProcessLayoutControlItem.TextToControlDistance = 5
        '
        'LayoutControlItem26
        '
        Me.LayoutControlItem26.Control = Me.FeedBackProcessSimpleButton1
        Me.LayoutControlItem26.CustomizationFormText = "LayoutControlItem26"
        Me.LayoutControlItem26.Location = New System.Drawing.Point(298, 299)
        Me.LayoutControlItem26.Name = "LayoutControlItem26"
        Me.LayoutControlItem26.Size = New System.Drawing.Size(93, 26)
        Me.LayoutControlItem26.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem26.TextVisible = False
        '
        'LayoutControlItem27
        '
        Me.LayoutControlItem27.Control = Me.InterfaseCtrL_SQLDatabaseConnectionXtraUserControl
        Me.LayoutControlItem27.CustomizationFormText = "LayoutControlItem27"
        Me.LayoutControlItem27.Location = New System.Drawing.Point(0, 78)
        Me.LayoutControlItem27.Name = "LayoutControlItem27"
        Me.LayoutControlItem27.Size = New System.Drawing.Size(748, 175)
        Me.LayoutControlItem27.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem27.TextVisible = False
        '
        'SimpleSeparator3
        '
        Me.SimpleSeparator3.AllowHotTrack = False
        Me.SimpleSeparator3.CustomizationFormText = "SimpleSeparator3"
        Me.SimpleSeparator3.Location = New System.Drawing.Point(391, 299)
        Me.SimpleSeparator3.Name = "SimpleSeparator3"
        Me.SimpleSeparator3.Size = New System.Drawing.Size(357, 26)
        '
        'SimpleSeparator4
        '
        Me.SimpleSeparator4.AllowHotTrack = False
        Me.SimpleSeparator4.CustomizationFormText = "SimpleSeparator4"
        Me.SimpleSeparator4.Location = New System.Drawing.Point(391, 273)
        Me.SimpleSeparator4.Name = "SimpleSeparator4"
        Me.SimpleSeparator4.Size = New System.Drawing.Size(357, 26)
        '
        'LayoutControlItem18
        '
        Me.LayoutControlItem18.Control = Me.ValidateDatabaseSimpleButton
        Me.LayoutControlItem18.CustomizationFormText = "LayoutControlItem18"
        Me.LayoutControlItem18.Location = New System.Drawing.Point(643, 0)
        Me.LayoutControlItem18.Name = "LayoutControlItem18"
        Me.LayoutControlItem18.Size = New System.Drawing.Size(105, 26)
        Me.LayoutControlItem18.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem18.TextVisible = False
        '
        'LayoutControlItem16
        '
        Me.LayoutControlItem16.Control = Me.InstructionsLabelControl
        Me.LayoutControlItem16.CustomizationFormText = resources.GetString("LayoutControlItem16.CustomizationFormText")
        Me.LayoutControlItem16.Location = New System.Drawing.Point(0, 0)
        Me.LayoutControlItem16.MaxSize = New System.Drawing.Size(0, 69)
        Me.LayoutControlItem16.MinSize = New System.Drawing.Size(404, 69)
        Me.LayoutControlItem16.Name = "LayoutControlItem16"
        Me.LayoutControlItem16.Size = New System.Drawing.Size(643, 78)
        Me.LayoutControlItem16.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom
        Me.LayoutControlItem16.Text = resources.GetString("LayoutControlItem16.Text")
        Me.LayoutControlItem16.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem16.TextVisible = False
        '
        'LayoutControlItem17
        '
        Me.LayoutControlItem17.Control = Me.CreateDatabaseSimpleButton
        Me.LayoutControlItem17.CustomizationFormText = "LayoutControlItem17"
        Me.LayoutControlItem17.Location = New System.Drawing.Point(643, 26)
        Me.LayoutControlItem17.Name = "LayoutControlItem17"
        Me.LayoutControlItem17.Size = New System.Drawing.Size(105, 26)
        Me.LayoutControlItem17.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem17.TextVisible = False
        '
        'LayoutControlItem4
        '
        Me.LayoutControlItem4.Control = Me.VerifyCFDI33SimpleButton1
        Me.LayoutControlItem4.CustomizationFormText = "LayoutControlItem4"
        Me.LayoutControlItem4.Location = New System.Drawing.Point(643, 52)
        Me.LayoutControlItem4.Name = "LayoutControlItem4"
        Me.LayoutControlItem4.Size = New System.Drawing.Size(105, 26)
        Me.LayoutControlItem4.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem4.TextVisible = False
        '
        'LayoutControl3
        '
        Me.LayoutControl3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LayoutControl3.Location = New System.Drawing.Point(0, 0)
        Me.LayoutControl3.Name = "LayoutControl3"
        Me.LayoutControl3.OptionsCustomizationForm.DesignTimeCustomizationFormPositionAndSize = New System.Nullable(Of System.Drawing.Rectangle)(New System.Drawing.Rectangle(847, 402, 250, 350))
        Me.LayoutControl3.OptionsView.UseDefaultDragAndDropRendering = False
        Me.LayoutControl3.Root = Me.LayoutControlGroup3
        Me.LayoutControl3.Size = New System.Drawing.Size(776, 346)
        Me.LayoutControl3.TabIndex = 0
        Me.LayoutControl3.Text = "LayoutControl3"
        '
        'LayoutControlGroup3
        '
        Me.LayoutControlGroup3.CustomizationFormText = "LayoutControlGroup3"
        Me.LayoutControlGroup3.EnableIndentsWithoutBorders = DevExpress.Utils.DefaultBoolean.[True]
        Me.LayoutControlGroup3.GroupBordersVisible = False
        Me.LayoutControlGroup3.Name = "LayoutControlGroup3"
        Me.LayoutControlGroup3.Size = New System.Drawing.Size(776, 346)
        Me.LayoutControlGroup3.TextVisible = False
        '
        'xFEC640110
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ClientSize = New System.Drawing.Size(774, 536)
        Me.IconOptions.Icon = CType(resources.GetObject("xFEC640110.IconOptions.Icon"), System.Drawing.Icon)
        Me.Name = "xFEC640110"
        Me.Text = "Configuración de interfaz"
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ClientPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ClientPanel.ResumeLayout(False)
        CType(Me.GeneralSmallImageCollection, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemProgressBar1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SmallImageCollection, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LargeImageCollection, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GeneralXtraTabControl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GeneralXtraTabControl.ResumeLayout(False)
        Me.GeneralXtraTabPage.ResumeLayout(False)
        CType(Me.LayoutControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.LayoutControl1.ResumeLayout(False)
        CType(Me.CheckEditPrepago.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AutomaticSendToMailPagosCheckEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AutomaticSendToPrinterPagosCheckEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AttempsSpinEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AutomaticSendToMailNotaCheckEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ComboBoxEdit1.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AutoPrintPreInvoiceCheckEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AutoSaveProductsCheckEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumberOfCopiesNotasSpinEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumberOfCopiesFacturaSpinEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PrinterNameNotasTextEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PrinterNameFacturaTextEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AutomaticSendToMailFacturaCheckEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AutoSaveClientsCheckEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AutoStartCheckEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TempDirectoryButtonEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DefaultMailTextEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.OutputDirectoryButtonEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.InputDirectoryButtonEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SucursalPrefixTextEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AutomaticSendToPrinterNotaCheckEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.InterfaseTypeComboBoxEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AutomaticSendToPrinterFacturaCheckEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlGroup1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.InterfaseTypeLayoutControlItem, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SucursalPrefixLayoutControlItem, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.InputDirectoryLayoutControlItem, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.OutputDirectoryLayoutControlItem, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TempDirectoryLayoutControlItem, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem6, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem7, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem8, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DefaultMailLayoutControlItem, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem11, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem10, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PrinterNameFacturaLayoutControlItem, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PrinterNameNotasLayoutControlItem, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumberOfCopiesFacturaLayoutControlItem, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumberOfCopiesNotasLayoutControlItem, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SimpleSeparator1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SimpleSeparator2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SimpleSeparator5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SimpleSeparator6, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SimpleSeparator7, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem9, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem12, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem13, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem14, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem15, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ConfiguracionesXtraTabPage.ResumeLayout(False)
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GenericSQLXtraTabPage.ResumeLayout(False)
        CType(Me.LayoutControl2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.LayoutControl2.ResumeLayout(False)
        CType(Me.FeedBackProcessComboBoxEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ImportProcessComboBoxEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlGroup2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SimpleLabelItem2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ImportProcessLayoutControlItem, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem24, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.FeedBackProcessLayoutControlItem, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem26, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem27, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SimpleSeparator3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SimpleSeparator4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem18, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem16, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem17, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControl3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlGroup3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
