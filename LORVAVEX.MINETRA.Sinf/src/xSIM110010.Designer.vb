<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class xSIM110010
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(xSIM110010))
        Me.CatalogoCuentasRibbonPage = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.CatalogoCuentas = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.SaveBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.VistaPreviaBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.RibbonPageGroup1 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.BuscarBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.ExportarExcelBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.ExportarPDFBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.LargeImageCollection = New DevExpress.Utils.ImageCollection(Me.components)
        Me.GridControl = New DevExpress.XtraGrid.GridControl()
        Me.GridView = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.ParametroGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.DescripcionGridColumn = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.IsCancelledRepositoryItemCheckEdit = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.LargeImage = New DevExpress.Utils.ImageCollection(Me.components)
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ClientPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GeneralSmallImageCollection, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemProgressBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LargeImageCollection, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GridControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GridView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.IsCancelledRepositoryItemCheckEdit, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LargeImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RibbonControl
        '
        Me.RibbonControl.ExpandCollapseItem.Id = 0
        Me.RibbonControl.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.SaveBarButtonItem, Me.VistaPreviaBarButtonItem, Me.BuscarBarButtonItem, Me.ExportarExcelBarButtonItem, Me.ExportarPDFBarButtonItem})
        Me.RibbonControl.LargeImages = Me.LargeImage
        Me.RibbonControl.MaxItemId = 14
        Me.RibbonControl.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.CatalogoCuentasRibbonPage})
        Me.RibbonControl.Size = New System.Drawing.Size(471, 132)
        Me.RibbonControl.Toolbar.ShowCustomizeItem = False
        '
        'ClientPanel
        '
        Me.ClientPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.ClientPanel.Location = New System.Drawing.Point(0, 132)
        Me.ClientPanel.Size = New System.Drawing.Size(471, 30)
        '
        'GeneralSmallImageCollection
        '
        Me.GeneralSmallImageCollection.ImageStream = CType(resources.GetObject("GeneralSmallImageCollection.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        Me.GeneralSmallImageCollection.Images.SetKeyName(0, "exit_24_hot.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(1, "user_32.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(2, "win_32_hot.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(3, "Help.png")
        '
        'CatalogoCuentasRibbonPage
        '
        Me.CatalogoCuentasRibbonPage.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.CatalogoCuentas, Me.RibbonPageGroup1})
        Me.CatalogoCuentasRibbonPage.Name = "CatalogoCuentasRibbonPage"
        Me.CatalogoCuentasRibbonPage.Text = "Parámetros"
        '
        'CatalogoCuentas
        '
        Me.CatalogoCuentas.ItemLinks.Add(Me.SaveBarButtonItem)
        Me.CatalogoCuentas.ItemLinks.Add(Me.VistaPreviaBarButtonItem)
        Me.CatalogoCuentas.Name = "CatalogoCuentas"
        Me.CatalogoCuentas.Text = "Opciones"
        '
        'SaveBarButtonItem
        '
        Me.SaveBarButtonItem.Caption = "Aceptar"
        Me.SaveBarButtonItem.Id = 9
        Me.SaveBarButtonItem.LargeImageIndex = 4
        Me.SaveBarButtonItem.Name = "SaveBarButtonItem"
        '
        'VistaPreviaBarButtonItem
        '
        Me.VistaPreviaBarButtonItem.Caption = "Vista Previa"
        Me.VistaPreviaBarButtonItem.Id = 10
        Me.VistaPreviaBarButtonItem.LargeImageIndex = 0
        Me.VistaPreviaBarButtonItem.Name = "VistaPreviaBarButtonItem"
        '
        'RibbonPageGroup1
        '
        Me.RibbonPageGroup1.ItemLinks.Add(Me.BuscarBarButtonItem)
        Me.RibbonPageGroup1.ItemLinks.Add(Me.ExportarExcelBarButtonItem)
        Me.RibbonPageGroup1.ItemLinks.Add(Me.ExportarPDFBarButtonItem)
        Me.RibbonPageGroup1.Name = "RibbonPageGroup1"
        Me.RibbonPageGroup1.Text = "Herramientas"
        '
        'BuscarBarButtonItem
        '
        Me.BuscarBarButtonItem.Caption = "Buscar"
        Me.BuscarBarButtonItem.Id = 11
        Me.BuscarBarButtonItem.LargeImageIndex = 23
        Me.BuscarBarButtonItem.Name = "BuscarBarButtonItem"
        '
        'ExportarExcelBarButtonItem
        '
        Me.ExportarExcelBarButtonItem.Caption = "Exportar a Excel"
        Me.ExportarExcelBarButtonItem.Id = 12
        Me.ExportarExcelBarButtonItem.LargeImageIndex = 17
        Me.ExportarExcelBarButtonItem.Name = "ExportarExcelBarButtonItem"
        '
        'ExportarPDFBarButtonItem
        '
        Me.ExportarPDFBarButtonItem.Caption = "Exportar PDF"
        Me.ExportarPDFBarButtonItem.Id = 13
        Me.ExportarPDFBarButtonItem.LargeImageIndex = 22
        Me.ExportarPDFBarButtonItem.Name = "ExportarPDFBarButtonItem"
        '
        'LargeImageCollection
        '
        Me.LargeImageCollection.ImageSize = New System.Drawing.Size(32, 32)
        Me.LargeImageCollection.ImageStream = CType(resources.GetObject("LargeImageCollection.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        Me.LargeImageCollection.Images.SetKeyName(0, "Save 2.png")
        Me.LargeImageCollection.Images.SetKeyName(1, "Save24.gif")
        '
        'GridControl
        '
        Me.GridControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GridControl.Location = New System.Drawing.Point(0, 162)
        Me.GridControl.MainView = Me.GridView
        Me.GridControl.Name = "GridControl"
        Me.GridControl.RepositoryItems.AddRange(New DevExpress.XtraEditors.Repository.RepositoryItem() {Me.IsCancelledRepositoryItemCheckEdit})
        Me.GridControl.Size = New System.Drawing.Size(471, 394)
        Me.GridControl.TabIndex = 12
        Me.GridControl.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.GridView})
        '
        'GridView
        '
        Me.GridView.Columns.AddRange(New DevExpress.XtraGrid.Columns.GridColumn() {Me.ParametroGridColumn, Me.DescripcionGridColumn})
        Me.GridView.GridControl = Me.GridControl
        Me.GridView.GroupPanelText = "Arrastre la columna por la que desea agrupar."
        Me.GridView.Name = "GridView"
        Me.GridView.OptionsView.ShowFooter = True
        Me.GridView.OptionsView.ShowGroupPanel = False
        '
        'ParametroGridColumn
        '
        Me.ParametroGridColumn.Caption = "Parámetro"
        Me.ParametroGridColumn.FieldName = "Parameter"
        Me.ParametroGridColumn.Name = "ParametroGridColumn"
        Me.ParametroGridColumn.OptionsColumn.AllowEdit = False
        Me.ParametroGridColumn.OptionsColumn.ReadOnly = True
        Me.ParametroGridColumn.Visible = True
        Me.ParametroGridColumn.VisibleIndex = 0
        Me.ParametroGridColumn.Width = 130
        '
        'DescripcionGridColumn
        '
        Me.DescripcionGridColumn.Caption = "Descripción"
        Me.DescripcionGridColumn.FieldName = "Description"
        Me.DescripcionGridColumn.Name = "DescripcionGridColumn"
        Me.DescripcionGridColumn.OptionsColumn.AllowEdit = False
        Me.DescripcionGridColumn.OptionsColumn.ReadOnly = True
        Me.DescripcionGridColumn.Visible = True
        Me.DescripcionGridColumn.VisibleIndex = 1
        Me.DescripcionGridColumn.Width = 150
        '
        'IsCancelledRepositoryItemCheckEdit
        '
        Me.IsCancelledRepositoryItemCheckEdit.AutoHeight = False
        Me.IsCancelledRepositoryItemCheckEdit.CheckStyle = DevExpress.XtraEditors.Controls.CheckStyles.Style16
        Me.IsCancelledRepositoryItemCheckEdit.Name = "IsCancelledRepositoryItemCheckEdit"
        '
        'LargeImage
        '
        Me.LargeImage.ImageSize = New System.Drawing.Size(32, 32)
        Me.LargeImage.ImageStream = CType(resources.GetObject("LargeImage.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        Me.LargeImage.Images.SetKeyName(0, "Documents Search_32x32.png")
        Me.LargeImage.Images.SetKeyName(1, "Documents Delete_32x32.png")
        Me.LargeImage.Images.SetKeyName(2, "Mail Send Recieve 2_32x32.png")
        Me.LargeImage.Images.SetKeyName(3, "SpreadSheet Progress_32x32.png")
        Me.LargeImage.Images.SetKeyName(4, "Symbol Check_32x32.png")
        Me.LargeImage.Images.SetKeyName(5, "Symbol Up 2.png")
        Me.LargeImage.Images.SetKeyName(6, "XML Data 1_32x32.png")
        Me.LargeImage.Images.SetKeyName(7, "Copy.png")
        Me.LargeImage.Images.SetKeyName(8, "Table Row Add Before.png")
        Me.LargeImage.Images.SetKeyName(9, "iconoxml.jpg")
        Me.LargeImage.Images.SetKeyName(10, "exit_32_hot.png")
        Me.LargeImage.Images.SetKeyName(11, "Help.png")
        Me.LargeImage.Images.SetKeyName(12, "Printing-and-Publishing.png")
        Me.LargeImage.Images.SetKeyName(13, "Filter.png")
        Me.LargeImage.Images.SetKeyName(14, "Printer 2.png")
        Me.LargeImage.Images.SetKeyName(15, "1373486328_Microsoft Office 2007 Word.png")
        Me.LargeImage.Images.SetKeyName(16, "Calender New.png")
        Me.LargeImage.Images.SetKeyName(17, "Excel.png")
        Me.LargeImage.Images.SetKeyName(18, "Printer.png")
        Me.LargeImage.Images.SetKeyName(19, "Search.png")
        Me.LargeImage.Images.SetKeyName(20, "1383960032_Word_alt_1.png")
        Me.LargeImage.Images.SetKeyName(21, "1383959910_application-xml.png")
        Me.LargeImage.Images.SetKeyName(22, "1383959951_ACP_PDF 2_file_document.png")
        Me.LargeImage.Images.SetKeyName(23, "1372127946_xmag.png")
        Me.LargeImage.Images.SetKeyName(24, "1372119855_interact.png")
        Me.LargeImage.Images.SetKeyName(25, "Excel.png")
        Me.LargeImage.Images.SetKeyName(26, "Printer.png")
        Me.LargeImage.Images.SetKeyName(27, "Search.png")
        Me.LargeImage.Images.SetKeyName(28, "guardata-01.png")
        Me.LargeImage.Images.SetKeyName(29, "ShowCancelled.png")
        '
        'xSIM110010
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ClientSize = New System.Drawing.Size(471, 579)
        Me.Controls.Add(Me.GridControl)
        Me.Name = "xSIM110010"
        Me.Text = "Parámetros Sinf"
        Me.UrlDocumentation = "http://docs.example/Extranet/FindDocumentation.aspx?MN=Minetra&FN=eBookGener" &
    "alRibbonForm"
        Me.Controls.SetChildIndex(Me.RibbonControl, 0)
        Me.Controls.SetChildIndex(Me.ClientPanel, 0)
        Me.Controls.SetChildIndex(Me.GridControl, 0)
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ClientPanel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GeneralSmallImageCollection, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemProgressBar1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LargeImageCollection, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GridControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GridView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.IsCancelledRepositoryItemCheckEdit, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LargeImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CatalogoCuentasRibbonPage As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents CatalogoCuentas As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents SaveBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents LargeImageCollection As DevExpress.Utils.ImageCollection
    Friend WithEvents GridControl As DevExpress.XtraGrid.GridControl
    Friend WithEvents GridView As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents ParametroGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents DescripcionGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents IsCancelledRepositoryItemCheckEdit As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents LargeImage As DevExpress.Utils.ImageCollection
    Friend WithEvents VistaPreviaBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BuscarBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ExportarExcelBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ExportarPDFBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPageGroup1 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
End Class
