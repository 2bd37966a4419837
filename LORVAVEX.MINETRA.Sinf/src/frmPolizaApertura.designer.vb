<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPolizaApertura
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPolizaApertura))
        Me.RibbonPage1 = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RibbonPageGroup1 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.btnImportarExcel = New DevExpress.XtraBars.BarButtonItem()
        Me.btnFormatoExcel = New DevExpress.XtraBars.BarButtonItem()
        Me.LargeImageCollection = New DevExpress.Utils.ImageCollection()
        Me.CtrL_PolizaApertura1 = New LORVAVEX.MINETRA.Sinf.CTRL_PolizaApertura()
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ClientPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ClientPanel.SuspendLayout()
        CType(Me.GeneralSmallImageCollection, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemProgressBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LargeImageCollection, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RibbonControl
        '
        Me.RibbonControl.ExpandCollapseItem.Id = 0
        Me.RibbonControl.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.btnImportarExcel, Me.btnFormatoExcel})
        Me.RibbonControl.LargeImages = Me.LargeImageCollection
        Me.RibbonControl.MaxItemId = 13
        Me.RibbonControl.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.RibbonPage1})
        Me.RibbonControl.Size = New System.Drawing.Size(661, 131)
        Me.RibbonControl.Toolbar.ShowCustomizeItem = False
        '
        'ClientPanel
        '
        Me.ClientPanel.Controls.Add(Me.CtrL_PolizaApertura1)
        Me.ClientPanel.Location = New System.Drawing.Point(0, 131)
        Me.ClientPanel.Size = New System.Drawing.Size(661, 66)
        '
        'GeneralSmallImageCollection
        '
        Me.GeneralSmallImageCollection.ImageStream = CType(resources.GetObject("GeneralSmallImageCollection.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        Me.GeneralSmallImageCollection.Images.SetKeyName(0, "exit_24_hot.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(1, "user_32.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(2, "win_32_hot.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(3, "Help.png")
        '
        'RibbonPage1
        '
        Me.RibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.RibbonPageGroup1})
        Me.RibbonPage1.Name = "RibbonPage1"
        Me.RibbonPage1.Text = "Opciones"
        '
        'RibbonPageGroup1
        '
        Me.RibbonPageGroup1.ItemLinks.Add(Me.btnImportarExcel)
        Me.RibbonPageGroup1.ItemLinks.Add(Me.btnFormatoExcel)
        Me.RibbonPageGroup1.Name = "RibbonPageGroup1"
        Me.RibbonPageGroup1.Text = "Herramientas"
        '
        'btnImportarExcel
        '
        Me.btnImportarExcel.Caption = "Excel [Previo de Información a Procesar]"
        Me.btnImportarExcel.Id = 11
        Me.btnImportarExcel.LargeImageIndex = 4
        Me.btnImportarExcel.Name = "btnImportarExcel"
        '
        'btnFormatoExcel
        '
        Me.btnFormatoExcel.Caption = "Otener Formato de Excel de Ejemplo"
        Me.btnFormatoExcel.Id = 12
        Me.btnFormatoExcel.LargeImageIndex = 5
        Me.btnFormatoExcel.Name = "btnFormatoExcel"
        '
        'LargeImageCollection
        '
        Me.LargeImageCollection.ImageSize = New System.Drawing.Size(32, 32)
        Me.LargeImageCollection.ImageStream = CType(resources.GetObject("LargeImageCollection.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        Me.LargeImageCollection.Images.SetKeyName(0, "Document 2 Information 2.png")
        Me.LargeImageCollection.Images.SetKeyName(1, "Document 2 Search.png")
        Me.LargeImageCollection.Images.SetKeyName(2, "Documents Configuration.png")
        Me.LargeImageCollection.Images.SetKeyName(3, "Document 2 Information.png")
        Me.LargeImageCollection.Images.SetKeyName(4, "SpreadSheet.png")
        Me.LargeImageCollection.Images.SetKeyName(5, "SpreadSheet Total Check.png")
        '
        'CtrL_PolizaApertura1
        '
        Me.CtrL_PolizaApertura1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CtrL_PolizaApertura1.Location = New System.Drawing.Point(0, 0)
        Me.CtrL_PolizaApertura1.Name = "CtrL_PolizaApertura1"
        Me.CtrL_PolizaApertura1.Size = New System.Drawing.Size(661, 66)
        Me.CtrL_PolizaApertura1.TabIndex = 0
        '
        'frmPolizaApertura
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ClientSize = New System.Drawing.Size(661, 228)
        Me.Name = "frmPolizaApertura"
        Me.Text = "Importación Póliza de Apertura"
        Me.UrlDocumentation = "http://www.docs-vendor.example/Extranet/FindDocumentation.aspx?MN=Vendor&FN=eBookGene" &
    "ralRibbonForm"
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ClientPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ClientPanel.ResumeLayout(False)
        CType(Me.GeneralSmallImageCollection, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemProgressBar1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LargeImageCollection, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RibbonPage1 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroup1 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents btnImportarExcel As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents LargeImageCollection As DevExpress.Utils.ImageCollection
    Friend WithEvents btnFormatoExcel As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents CtrL_PolizaApertura1 As LORVAVEX.MINETRA.Sinf.CTRL_PolizaApertura
End Class
