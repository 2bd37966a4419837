Namespace Forms.CxP
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmImportaPolizasOC
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmImportaPolizasOC))
        Dim EditorButtonImageOptions13 As DevExpress.XtraEditors.Controls.EditorButtonImageOptions = New DevExpress.XtraEditors.Controls.EditorButtonImageOptions()
        Dim SerializableAppearanceObject25 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject26 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject27 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject28 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim EditorButtonImageOptions14 As DevExpress.XtraEditors.Controls.EditorButtonImageOptions = New DevExpress.XtraEditors.Controls.EditorButtonImageOptions()
        Dim SerializableAppearanceObject29 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject30 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject31 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject32 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim EditorButtonImageOptions15 As DevExpress.XtraEditors.Controls.EditorButtonImageOptions = New DevExpress.XtraEditors.Controls.EditorButtonImageOptions()
        Dim SerializableAppearanceObject33 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject34 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject35 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject36 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim GridFormatRule3 As DevExpress.XtraGrid.GridFormatRule = New DevExpress.XtraGrid.GridFormatRule()
        Dim FormatConditionRuleValue3 As DevExpress.XtraEditors.FormatConditionRuleValue = New DevExpress.XtraEditors.FormatConditionRuleValue()
        Me.GridColumnCuenta = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.DataLayoutControl1 = New DevExpress.XtraDataLayout.DataLayoutControl()
        Me.SpinEditDiferencia = New DevExpress.XtraEditors.SpinEdit()
        Me.SpinEditCredito = New DevExpress.XtraEditors.SpinEdit()
        Me.SpinEditCargo = New DevExpress.XtraEditors.SpinEdit()
        Me.LabelControlMensaje = New DevExpress.XtraEditors.LabelControl()
        Me.TextEditcxpFolioPoliza = New DevExpress.XtraEditors.TextEdit()
        Me.TextEditUUID = New DevExpress.XtraEditors.TextEdit()
        Me.SimpleButtonBuscar = New DevExpress.XtraEditors.SimpleButton()
        Me.MesComboBoxEdit = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.GridControlPolizas = New DevExpress.XtraGrid.GridControl()
        Me.GridViewPolizas = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.GridColumnEmpresa = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.GridColumnOrden = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.GridColumnPartida = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.GridColumnFecha = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.GridColumnCENTROCOSTO = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.GridColumnNombreCuenta = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.GridColumnDepto = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.GridColumncargos = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.GridColumnCreditos = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.GridColumnSerieRefer = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.GridColumnRefer = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.GridColumnReferencia = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.GridColumnMensaje = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.GridColumn1 = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.GridColumn2 = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.AnioSpinEdit = New DevExpress.XtraEditors.SpinEdit()
        Me.LayoutControlGroup1 = New DevExpress.XtraLayout.LayoutControlGroup()
        Me.LayoutControlItem1 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem3 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem4 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem5 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.EmptySpaceItem1 = New DevExpress.XtraLayout.EmptySpaceItem()
        Me.LayoutControlItem2 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem6 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.EmptySpaceItem2 = New DevExpress.XtraLayout.EmptySpaceItem()
        Me.LayoutControlItemMensaje = New DevExpress.XtraLayout.LayoutControlItem()
        Me.EmptySpaceItem3 = New DevExpress.XtraLayout.EmptySpaceItem()
        Me.LayoutControlItem7 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem8 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LayoutControlItem9 = New DevExpress.XtraLayout.LayoutControlItem()
        Me.RibbonPageOpciones = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RibbonPageGroupOpciones = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.BarButtonItemContabilizar = New DevExpress.XtraBars.BarButtonItem()
        Me.LargeImageCollection = New DevExpress.Utils.ImageCollection(Me.components)
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ClientPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ClientPanel.SuspendLayout()
        CType(Me.GeneralSmallImageCollection, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemProgressBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataLayoutControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.DataLayoutControl1.SuspendLayout()
        CType(Me.SpinEditDiferencia.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SpinEditCredito.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SpinEditCargo.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TextEditcxpFolioPoliza.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TextEditUUID.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.MesComboBoxEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GridControlPolizas, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GridViewPolizas, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AnioSpinEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlGroup1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.EmptySpaceItem1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem6, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.EmptySpaceItem2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItemMensaje, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.EmptySpaceItem3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem7, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem8, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControlItem9, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LargeImageCollection, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RibbonControl
        '
        Me.RibbonControl.ApplicationButtonImageOptions.Image = CType(resources.GetObject("RibbonControl.ApplicationButtonImageOptions.Image"), System.Drawing.Image)
        Me.RibbonControl.ExpandCollapseItem.Id = 0
        Me.RibbonControl.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.BarButtonItemContabilizar})
        Me.RibbonControl.LargeImages = Me.LargeImageCollection
        Me.RibbonControl.MaxItemId = 10
        Me.RibbonControl.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.RibbonPageOpciones})
        Me.RibbonControl.SearchEditItem.Alignment = DevExpress.XtraBars.BarItemLinkAlignment.Right
        Me.RibbonControl.SearchEditItem.EditWidth = 150
        Me.RibbonControl.SearchEditItem.Id = -5000
        Me.RibbonControl.SearchEditItem.ImageOptions.AllowGlyphSkinning = DevExpress.Utils.DefaultBoolean.[True]
        Me.RibbonControl.Size = New System.Drawing.Size(798, 141)
        Me.RibbonControl.Toolbar.ShowCustomizeItem = False
        '
        'ClientPanel
        '
        Me.ClientPanel.Controls.Add(Me.DataLayoutControl1)
        Me.ClientPanel.Location = New System.Drawing.Point(0, 141)
        Me.ClientPanel.Size = New System.Drawing.Size(798, 434)
        '
        'GeneralSmallImageCollection
        '
        Me.GeneralSmallImageCollection.ImageStream = CType(resources.GetObject("GeneralSmallImageCollection.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        Me.GeneralSmallImageCollection.Images.SetKeyName(0, "exit_24_hot.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(1, "user_32.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(2, "win_32_hot.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(3, "Help.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(4, "1412975925_Revert.png")
        '
        'GridColumnCuenta
        '
        Me.GridColumnCuenta.Caption = "Cuenta"
        Me.GridColumnCuenta.FieldName = "CUENTA"
        Me.GridColumnCuenta.Name = "GridColumnCuenta"
        Me.GridColumnCuenta.OptionsColumn.AllowEdit = False
        Me.GridColumnCuenta.Visible = True
        Me.GridColumnCuenta.VisibleIndex = 4
        Me.GridColumnCuenta.Width = 100
        '
        'DataLayoutControl1
        '
        Me.DataLayoutControl1.Controls.Add(Me.SpinEditDiferencia)
        Me.DataLayoutControl1.Controls.Add(Me.SpinEditCredito)
        Me.DataLayoutControl1.Controls.Add(Me.SpinEditCargo)
        Me.DataLayoutControl1.Controls.Add(Me.LabelControlMensaje)
        Me.DataLayoutControl1.Controls.Add(Me.TextEditcxpFolioPoliza)
        Me.DataLayoutControl1.Controls.Add(Me.TextEditUUID)
        Me.DataLayoutControl1.Controls.Add(Me.SimpleButtonBuscar)
        Me.DataLayoutControl1.Controls.Add(Me.MesComboBoxEdit)
        Me.DataLayoutControl1.Controls.Add(Me.GridControlPolizas)
        Me.DataLayoutControl1.Controls.Add(Me.AnioSpinEdit)
        Me.DataLayoutControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataLayoutControl1.Location = New System.Drawing.Point(0, 0)
        Me.DataLayoutControl1.Name = "DataLayoutControl1"
        Me.DataLayoutControl1.OptionsCustomizationForm.DesignTimeCustomizationFormPositionAndSize = New System.Drawing.Rectangle(1062, 296, 650, 400)
        Me.DataLayoutControl1.Root = Me.LayoutControlGroup1
        Me.DataLayoutControl1.Size = New System.Drawing.Size(798, 434)
        Me.DataLayoutControl1.TabIndex = 1
        Me.DataLayoutControl1.Text = "DataLayoutControl1"
        '
        'SpinEditDiferencia
        '
        Me.SpinEditDiferencia.EditValue = New Decimal(New Integer() {0, 0, 0, 0})
        Me.SpinEditDiferencia.Location = New System.Drawing.Point(664, 402)
        Me.SpinEditDiferencia.MenuManager = Me.RibbonControl
        Me.SpinEditDiferencia.Name = "SpinEditDiferencia"
        Me.SpinEditDiferencia.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, "", -1, True, False, False, EditorButtonImageOptions13, New DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None), SerializableAppearanceObject25, SerializableAppearanceObject26, SerializableAppearanceObject27, SerializableAppearanceObject28, "", Nothing, Nothing, DevExpress.Utils.ToolTipAnchor.[Default])})
        Me.SpinEditDiferencia.Properties.DisplayFormat.FormatString = "c2"
        Me.SpinEditDiferencia.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
        Me.SpinEditDiferencia.Properties.ReadOnly = True
        Me.SpinEditDiferencia.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.SpinEditDiferencia.Size = New System.Drawing.Size(122, 20)
        Me.SpinEditDiferencia.StyleController = Me.DataLayoutControl1
        Me.SpinEditDiferencia.TabIndex = 12
        '
        'SpinEditCredito
        '
        Me.SpinEditCredito.EditValue = New Decimal(New Integer() {0, 0, 0, 0})
        Me.SpinEditCredito.Location = New System.Drawing.Point(446, 402)
        Me.SpinEditCredito.MenuManager = Me.RibbonControl
        Me.SpinEditCredito.Name = "SpinEditCredito"
        Me.SpinEditCredito.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, "", -1, True, False, False, EditorButtonImageOptions14, New DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None), SerializableAppearanceObject29, SerializableAppearanceObject30, SerializableAppearanceObject31, SerializableAppearanceObject32, "", Nothing, Nothing, DevExpress.Utils.ToolTipAnchor.[Default])})
        Me.SpinEditCredito.Properties.DisplayFormat.FormatString = "c2"
        Me.SpinEditCredito.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
        Me.SpinEditCredito.Properties.ReadOnly = True
        Me.SpinEditCredito.Size = New System.Drawing.Size(139, 20)
        Me.SpinEditCredito.StyleController = Me.DataLayoutControl1
        Me.SpinEditCredito.TabIndex = 11
        '
        'SpinEditCargo
        '
        Me.SpinEditCargo.EditValue = New Decimal(New Integer() {0, 0, 0, 0})
        Me.SpinEditCargo.Location = New System.Drawing.Point(235, 402)
        Me.SpinEditCargo.MenuManager = Me.RibbonControl
        Me.SpinEditCargo.Name = "SpinEditCargo"
        Me.SpinEditCargo.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, "", -1, True, False, False, EditorButtonImageOptions15, New DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None), SerializableAppearanceObject33, SerializableAppearanceObject34, SerializableAppearanceObject35, SerializableAppearanceObject36, "", Nothing, Nothing, DevExpress.Utils.ToolTipAnchor.[Default])})
        Me.SpinEditCargo.Properties.DisplayFormat.FormatString = "c2"
        Me.SpinEditCargo.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
        Me.SpinEditCargo.Properties.ReadOnly = True
        Me.SpinEditCargo.Size = New System.Drawing.Size(150, 20)
        Me.SpinEditCargo.StyleController = Me.DataLayoutControl1
        Me.SpinEditCargo.TabIndex = 10
        '
        'LabelControlMensaje
        '
        Me.LabelControlMensaje.Appearance.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelControlMensaje.Appearance.ForeColor = System.Drawing.Color.Red
        Me.LabelControlMensaje.Appearance.Options.UseFont = True
        Me.LabelControlMensaje.Appearance.Options.UseForeColor = True
        Me.LabelControlMensaje.Location = New System.Drawing.Point(12, 64)
        Me.LabelControlMensaje.Name = "LabelControlMensaje"
        Me.LabelControlMensaje.Size = New System.Drawing.Size(774, 16)
        Me.LabelControlMensaje.StyleController = Me.DataLayoutControl1
        Me.LabelControlMensaje.TabIndex = 9
        '
        'TextEditcxpFolioPoliza
        '
        Me.TextEditcxpFolioPoliza.Location = New System.Drawing.Point(381, 12)
        Me.TextEditcxpFolioPoliza.MenuManager = Me.RibbonControl
        Me.TextEditcxpFolioPoliza.Name = "TextEditcxpFolioPoliza"
        Me.TextEditcxpFolioPoliza.Properties.Appearance.BackColor = System.Drawing.Color.White
        Me.TextEditcxpFolioPoliza.Properties.Appearance.Options.UseBackColor = True
        Me.TextEditcxpFolioPoliza.Properties.ReadOnly = True
        Me.TextEditcxpFolioPoliza.Size = New System.Drawing.Size(133, 20)
        Me.TextEditcxpFolioPoliza.StyleController = Me.DataLayoutControl1
        Me.TextEditcxpFolioPoliza.TabIndex = 8
        '
        'TextEditUUID
        '
        Me.TextEditUUID.Location = New System.Drawing.Point(80, 12)
        Me.TextEditUUID.MenuManager = Me.RibbonControl
        Me.TextEditUUID.Name = "TextEditUUID"
        Me.TextEditUUID.Properties.Appearance.BackColor = System.Drawing.Color.White
        Me.TextEditUUID.Properties.Appearance.Options.UseBackColor = True
        Me.TextEditUUID.Properties.ReadOnly = True
        Me.TextEditUUID.Size = New System.Drawing.Size(229, 20)
        Me.TextEditUUID.StyleController = Me.DataLayoutControl1
        Me.TextEditUUID.TabIndex = 7
        '
        'SimpleButtonBuscar
        '
        Me.SimpleButtonBuscar.Location = New System.Drawing.Point(313, 36)
        Me.SimpleButtonBuscar.Name = "SimpleButtonBuscar"
        Me.SimpleButtonBuscar.Size = New System.Drawing.Size(109, 24)
        Me.SimpleButtonBuscar.StyleController = Me.DataLayoutControl1
        Me.SimpleButtonBuscar.TabIndex = 6
        Me.SimpleButtonBuscar.Text = "Buscar"
        '
        'MesComboBoxEdit
        '
        Me.MesComboBoxEdit.EditValue = "Enero"
        Me.MesComboBoxEdit.Location = New System.Drawing.Point(207, 38)
        Me.MesComboBoxEdit.MenuManager = Me.RibbonControl
        Me.MesComboBoxEdit.Name = "MesComboBoxEdit"
        Me.MesComboBoxEdit.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.MesComboBoxEdit.Properties.Items.AddRange(New Object() {"Enero", "Febrero", "Marzo", "Abril", "Mayo", "Junio", "Julio", "Agosto", "Septiembre", "Octubre", "Noviembre", "Diciembre"})
        Me.MesComboBoxEdit.Size = New System.Drawing.Size(102, 20)
        Me.MesComboBoxEdit.StyleController = Me.DataLayoutControl1
        Me.MesComboBoxEdit.TabIndex = 5
        '
        'GridControlPolizas
        '
        Me.GridControlPolizas.Location = New System.Drawing.Point(12, 84)
        Me.GridControlPolizas.MainView = Me.GridViewPolizas
        Me.GridControlPolizas.MenuManager = Me.RibbonControl
        Me.GridControlPolizas.Name = "GridControlPolizas"
        Me.GridControlPolizas.Size = New System.Drawing.Size(774, 314)
        Me.GridControlPolizas.TabIndex = 4
        Me.GridControlPolizas.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.GridViewPolizas})
        '
        'GridViewPolizas
        '
        Me.GridViewPolizas.Appearance.GroupPanel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GridViewPolizas.Appearance.GroupPanel.Options.UseFont = True
        Me.GridViewPolizas.Appearance.HeaderPanel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GridViewPolizas.Appearance.HeaderPanel.Options.UseFont = True
        Me.GridViewPolizas.Appearance.ViewCaption.Font = New System.Drawing.Font("Tahoma", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GridViewPolizas.Appearance.ViewCaption.ForeColor = System.Drawing.Color.Red
        Me.GridViewPolizas.Appearance.ViewCaption.Options.UseFont = True
        Me.GridViewPolizas.Appearance.ViewCaption.Options.UseForeColor = True
        Me.GridViewPolizas.Columns.AddRange(New DevExpress.XtraGrid.Columns.GridColumn() {Me.GridColumnEmpresa, Me.GridColumnOrden, Me.GridColumnPartida, Me.GridColumnFecha, Me.GridColumnCENTROCOSTO, Me.GridColumnCuenta, Me.GridColumnNombreCuenta, Me.GridColumnDepto, Me.GridColumncargos, Me.GridColumnCreditos, Me.GridColumnSerieRefer, Me.GridColumnRefer, Me.GridColumnReferencia, Me.GridColumnMensaje, Me.GridColumn1, Me.GridColumn2})
        GridFormatRule3.ApplyToRow = True
        GridFormatRule3.Column = Me.GridColumnCuenta
        GridFormatRule3.Name = "Format0"
        FormatConditionRuleValue3.Condition = DevExpress.XtraEditors.FormatCondition.Equal
        FormatConditionRuleValue3.PredefinedName = "Red Fill"
        FormatConditionRuleValue3.Value1 = "0"
        GridFormatRule3.Rule = FormatConditionRuleValue3
        Me.GridViewPolizas.FormatRules.Add(GridFormatRule3)
        Me.GridViewPolizas.GridControl = Me.GridControlPolizas
        Me.GridViewPolizas.GroupCount = 1
        Me.GridViewPolizas.Name = "GridViewPolizas"
        Me.GridViewPolizas.OptionsBehavior.AutoExpandAllGroups = True
        Me.GridViewPolizas.OptionsPrint.ExpandAllDetails = True
        Me.GridViewPolizas.OptionsView.ColumnAutoWidth = False
        Me.GridViewPolizas.OptionsView.ShowFooter = True
        Me.GridViewPolizas.SortInfo.AddRange(New DevExpress.XtraGrid.Columns.GridColumnSortInfo() {New DevExpress.XtraGrid.Columns.GridColumnSortInfo(Me.GridColumnEmpresa, DevExpress.Data.ColumnSortOrder.Ascending)})
        '
        'GridColumnEmpresa
        '
        Me.GridColumnEmpresa.Caption = "Empresa"
        Me.GridColumnEmpresa.FieldName = "EMPRESA"
        Me.GridColumnEmpresa.Name = "GridColumnEmpresa"
        Me.GridColumnEmpresa.OptionsColumn.AllowEdit = False
        Me.GridColumnEmpresa.Visible = True
        Me.GridColumnEmpresa.VisibleIndex = 0
        '
        'GridColumnOrden
        '
        Me.GridColumnOrden.Caption = "Orden Compra"
        Me.GridColumnOrden.FieldName = "ORDENCOMPRA"
        Me.GridColumnOrden.Name = "GridColumnOrden"
        Me.GridColumnOrden.OptionsColumn.AllowEdit = False
        Me.GridColumnOrden.Visible = True
        Me.GridColumnOrden.VisibleIndex = 0
        '
        'GridColumnPartida
        '
        Me.GridColumnPartida.Caption = "Partida"
        Me.GridColumnPartida.FieldName = "PARTIDA"
        Me.GridColumnPartida.Name = "GridColumnPartida"
        Me.GridColumnPartida.OptionsColumn.AllowEdit = False
        Me.GridColumnPartida.Visible = True
        Me.GridColumnPartida.VisibleIndex = 1
        '
        'GridColumnFecha
        '
        Me.GridColumnFecha.Caption = "Fecha"
        Me.GridColumnFecha.FieldName = "FECHA"
        Me.GridColumnFecha.Name = "GridColumnFecha"
        Me.GridColumnFecha.OptionsColumn.AllowEdit = False
        Me.GridColumnFecha.Visible = True
        Me.GridColumnFecha.VisibleIndex = 2
        Me.GridColumnFecha.Width = 65
        '
        'GridColumnCENTROCOSTO
        '
        Me.GridColumnCENTROCOSTO.Caption = "Centro Costo"
        Me.GridColumnCENTROCOSTO.FieldName = "CENTROCOSTO"
        Me.GridColumnCENTROCOSTO.Name = "GridColumnCENTROCOSTO"
        Me.GridColumnCENTROCOSTO.OptionsColumn.AllowEdit = False
        Me.GridColumnCENTROCOSTO.Visible = True
        Me.GridColumnCENTROCOSTO.VisibleIndex = 3
        '
        'GridColumnNombreCuenta
        '
        Me.GridColumnNombreCuenta.Caption = "Nombre Cuenta"
        Me.GridColumnNombreCuenta.FieldName = "NOMBRECUENTA"
        Me.GridColumnNombreCuenta.Name = "GridColumnNombreCuenta"
        Me.GridColumnNombreCuenta.OptionsColumn.AllowEdit = False
        Me.GridColumnNombreCuenta.Visible = True
        Me.GridColumnNombreCuenta.VisibleIndex = 5
        '
        'GridColumnDepto
        '
        Me.GridColumnDepto.Caption = "Depto"
        Me.GridColumnDepto.FieldName = "DEPTO"
        Me.GridColumnDepto.Name = "GridColumnDepto"
        Me.GridColumnDepto.OptionsColumn.AllowEdit = False
        Me.GridColumnDepto.Visible = True
        Me.GridColumnDepto.VisibleIndex = 6
        Me.GridColumnDepto.Width = 58
        '
        'GridColumncargos
        '
        Me.GridColumncargos.Caption = "$Cargos "
        Me.GridColumncargos.FieldName = "CARGOS"
        Me.GridColumncargos.Name = "GridColumncargos"
        Me.GridColumncargos.OptionsColumn.AllowEdit = False
        Me.GridColumncargos.Summary.AddRange(New DevExpress.XtraGrid.GridSummaryItem() {New DevExpress.XtraGrid.GridColumnSummaryItem(DevExpress.Data.SummaryItemType.Sum, "CARGOS", "{0:c2}")})
        Me.GridColumncargos.Visible = True
        Me.GridColumncargos.VisibleIndex = 7
        '
        'GridColumnCreditos
        '
        Me.GridColumnCreditos.Caption = "$Créditos"
        Me.GridColumnCreditos.FieldName = "CREDITOS"
        Me.GridColumnCreditos.Name = "GridColumnCreditos"
        Me.GridColumnCreditos.OptionsColumn.AllowEdit = False
        Me.GridColumnCreditos.Summary.AddRange(New DevExpress.XtraGrid.GridSummaryItem() {New DevExpress.XtraGrid.GridColumnSummaryItem(DevExpress.Data.SummaryItemType.Sum, "CREDITOS", "{0:c2}")})
        Me.GridColumnCreditos.Visible = True
        Me.GridColumnCreditos.VisibleIndex = 8
        '
        'GridColumnSerieRefer
        '
        Me.GridColumnSerieRefer.Caption = "SerieRefer"
        Me.GridColumnSerieRefer.FieldName = "SERIEREFERENCIA"
        Me.GridColumnSerieRefer.Name = "GridColumnSerieRefer"
        Me.GridColumnSerieRefer.OptionsColumn.AllowEdit = False
        Me.GridColumnSerieRefer.Visible = True
        Me.GridColumnSerieRefer.VisibleIndex = 9
        '
        'GridColumnRefer
        '
        Me.GridColumnRefer.Caption = "#Refer"
        Me.GridColumnRefer.FieldName = "REFERN"
        Me.GridColumnRefer.Name = "GridColumnRefer"
        Me.GridColumnRefer.OptionsColumn.AllowEdit = False
        Me.GridColumnRefer.Visible = True
        Me.GridColumnRefer.VisibleIndex = 10
        '
        'GridColumnReferencia
        '
        Me.GridColumnReferencia.Caption = "Referencia"
        Me.GridColumnReferencia.FieldName = "REFERC"
        Me.GridColumnReferencia.Name = "GridColumnReferencia"
        Me.GridColumnReferencia.OptionsColumn.AllowEdit = False
        Me.GridColumnReferencia.Visible = True
        Me.GridColumnReferencia.VisibleIndex = 11
        '
        'GridColumnMensaje
        '
        Me.GridColumnMensaje.Caption = "Mensaje"
        Me.GridColumnMensaje.FieldName = "Mensaje"
        Me.GridColumnMensaje.Name = "GridColumnMensaje"
        Me.GridColumnMensaje.OptionsColumn.AllowEdit = False
        '
        'GridColumn1
        '
        Me.GridColumn1.Caption = "ProjectId"
        Me.GridColumn1.FieldName = "PROJECTID"
        Me.GridColumn1.Name = "GridColumn1"
        '
        'GridColumn2
        '
        Me.GridColumn2.Caption = "ProjectKey"
        Me.GridColumn2.FieldName = "PROJECTKEY"
        Me.GridColumn2.Name = "GridColumn2"
        '
        'AnioSpinEdit
        '
        Me.AnioSpinEdit.EditValue = New Decimal(New Integer() {2011, 0, 0, 0})
        Me.AnioSpinEdit.Location = New System.Drawing.Point(80, 38)
        Me.AnioSpinEdit.MenuManager = Me.RibbonControl
        Me.AnioSpinEdit.Name = "AnioSpinEdit"
        Me.AnioSpinEdit.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.AnioSpinEdit.Properties.IsFloatValue = False
        Me.AnioSpinEdit.Properties.Mask.EditMask = "N00"
        Me.AnioSpinEdit.Properties.MaxValue = New Decimal(New Integer() {2050, 0, 0, 0})
        Me.AnioSpinEdit.Properties.MinValue = New Decimal(New Integer() {2011, 0, 0, 0})
        Me.AnioSpinEdit.Size = New System.Drawing.Size(55, 20)
        Me.AnioSpinEdit.StyleController = Me.DataLayoutControl1
        Me.AnioSpinEdit.TabIndex = 4
        '
        'LayoutControlGroup1
        '
        Me.LayoutControlGroup1.EnableIndentsWithoutBorders = DevExpress.Utils.DefaultBoolean.[True]
        Me.LayoutControlGroup1.GroupBordersVisible = False
        Me.LayoutControlGroup1.Items.AddRange(New DevExpress.XtraLayout.BaseLayoutItem() {Me.LayoutControlItem1, Me.LayoutControlItem3, Me.LayoutControlItem4, Me.LayoutControlItem5, Me.EmptySpaceItem1, Me.LayoutControlItem2, Me.LayoutControlItem6, Me.EmptySpaceItem2, Me.LayoutControlItemMensaje, Me.EmptySpaceItem3, Me.LayoutControlItem7, Me.LayoutControlItem8, Me.LayoutControlItem9})
        Me.LayoutControlGroup1.Name = "Root"
        Me.LayoutControlGroup1.Size = New System.Drawing.Size(798, 434)
        Me.LayoutControlGroup1.TextVisible = False
        '
        'LayoutControlItem1
        '
        Me.LayoutControlItem1.Control = Me.GridControlPolizas
        Me.LayoutControlItem1.Location = New System.Drawing.Point(0, 72)
        Me.LayoutControlItem1.MinSize = New System.Drawing.Size(104, 24)
        Me.LayoutControlItem1.Name = "LayoutControlItem1"
        Me.LayoutControlItem1.Size = New System.Drawing.Size(778, 318)
        Me.LayoutControlItem1.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom
        Me.LayoutControlItem1.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem1.TextVisible = False
        '
        'LayoutControlItem3
        '
        Me.LayoutControlItem3.AppearanceItemCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LayoutControlItem3.AppearanceItemCaption.Options.UseFont = True
        Me.LayoutControlItem3.Control = Me.AnioSpinEdit
        Me.LayoutControlItem3.Location = New System.Drawing.Point(0, 26)
        Me.LayoutControlItem3.MaxSize = New System.Drawing.Size(127, 26)
        Me.LayoutControlItem3.MinSize = New System.Drawing.Size(127, 26)
        Me.LayoutControlItem3.Name = "LayoutControlItem3"
        Me.LayoutControlItem3.Size = New System.Drawing.Size(127, 26)
        Me.LayoutControlItem3.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom
        Me.LayoutControlItem3.Text = "Año:"
        Me.LayoutControlItem3.TextSize = New System.Drawing.Size(65, 13)
        Me.LayoutControlItem3.Visibility = DevExpress.XtraLayout.Utils.LayoutVisibility.Never
        '
        'LayoutControlItem4
        '
        Me.LayoutControlItem4.AppearanceItemCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LayoutControlItem4.AppearanceItemCaption.Options.UseFont = True
        Me.LayoutControlItem4.Control = Me.MesComboBoxEdit
        Me.LayoutControlItem4.Location = New System.Drawing.Point(127, 26)
        Me.LayoutControlItem4.MinSize = New System.Drawing.Size(113, 24)
        Me.LayoutControlItem4.Name = "LayoutControlItem4"
        Me.LayoutControlItem4.Size = New System.Drawing.Size(174, 26)
        Me.LayoutControlItem4.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom
        Me.LayoutControlItem4.Text = "Mes:"
        Me.LayoutControlItem4.TextSize = New System.Drawing.Size(65, 13)
        Me.LayoutControlItem4.Visibility = DevExpress.XtraLayout.Utils.LayoutVisibility.Never
        '
        'LayoutControlItem5
        '
        Me.LayoutControlItem5.Control = Me.SimpleButtonBuscar
        Me.LayoutControlItem5.Location = New System.Drawing.Point(301, 24)
        Me.LayoutControlItem5.MaxSize = New System.Drawing.Size(113, 28)
        Me.LayoutControlItem5.MinSize = New System.Drawing.Size(113, 28)
        Me.LayoutControlItem5.Name = "LayoutControlItem5"
        Me.LayoutControlItem5.Size = New System.Drawing.Size(113, 28)
        Me.LayoutControlItem5.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom
        Me.LayoutControlItem5.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItem5.TextVisible = False
        Me.LayoutControlItem5.Visibility = DevExpress.XtraLayout.Utils.LayoutVisibility.Never
        '
        'EmptySpaceItem1
        '
        Me.EmptySpaceItem1.AllowHotTrack = False
        Me.EmptySpaceItem1.Location = New System.Drawing.Point(414, 24)
        Me.EmptySpaceItem1.MinSize = New System.Drawing.Size(104, 24)
        Me.EmptySpaceItem1.Name = "EmptySpaceItem1"
        Me.EmptySpaceItem1.Size = New System.Drawing.Size(364, 28)
        Me.EmptySpaceItem1.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom
        Me.EmptySpaceItem1.TextSize = New System.Drawing.Size(0, 0)
        Me.EmptySpaceItem1.Visibility = DevExpress.XtraLayout.Utils.LayoutVisibility.Never
        '
        'LayoutControlItem2
        '
        Me.LayoutControlItem2.AppearanceItemCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LayoutControlItem2.AppearanceItemCaption.Options.UseFont = True
        Me.LayoutControlItem2.Control = Me.TextEditUUID
        Me.LayoutControlItem2.Location = New System.Drawing.Point(0, 0)
        Me.LayoutControlItem2.MaxSize = New System.Drawing.Size(301, 26)
        Me.LayoutControlItem2.MinSize = New System.Drawing.Size(301, 26)
        Me.LayoutControlItem2.Name = "LayoutControlItem2"
        Me.LayoutControlItem2.Size = New System.Drawing.Size(301, 26)
        Me.LayoutControlItem2.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom
        Me.LayoutControlItem2.Text = "UUID"
        Me.LayoutControlItem2.TextSize = New System.Drawing.Size(65, 13)
        '
        'LayoutControlItem6
        '
        Me.LayoutControlItem6.AppearanceItemCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LayoutControlItem6.AppearanceItemCaption.Options.UseFont = True
        Me.LayoutControlItem6.Control = Me.TextEditcxpFolioPoliza
        Me.LayoutControlItem6.Location = New System.Drawing.Point(301, 0)
        Me.LayoutControlItem6.MaxSize = New System.Drawing.Size(205, 24)
        Me.LayoutControlItem6.MinSize = New System.Drawing.Size(205, 24)
        Me.LayoutControlItem6.Name = "LayoutControlItem6"
        Me.LayoutControlItem6.Size = New System.Drawing.Size(205, 24)
        Me.LayoutControlItem6.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom
        Me.LayoutControlItem6.Text = "Folio Poliza:"
        Me.LayoutControlItem6.TextSize = New System.Drawing.Size(65, 13)
        '
        'EmptySpaceItem2
        '
        Me.EmptySpaceItem2.AllowHotTrack = False
        Me.EmptySpaceItem2.Location = New System.Drawing.Point(506, 0)
        Me.EmptySpaceItem2.Name = "EmptySpaceItem2"
        Me.EmptySpaceItem2.Size = New System.Drawing.Size(272, 24)
        Me.EmptySpaceItem2.TextSize = New System.Drawing.Size(0, 0)
        '
        'LayoutControlItemMensaje
        '
        Me.LayoutControlItemMensaje.Control = Me.LabelControlMensaje
        Me.LayoutControlItemMensaje.Location = New System.Drawing.Point(0, 52)
        Me.LayoutControlItemMensaje.Name = "LayoutControlItemMensaje"
        Me.LayoutControlItemMensaje.Size = New System.Drawing.Size(778, 20)
        Me.LayoutControlItemMensaje.TextSize = New System.Drawing.Size(0, 0)
        Me.LayoutControlItemMensaje.TextVisible = False
        Me.LayoutControlItemMensaje.Visibility = DevExpress.XtraLayout.Utils.LayoutVisibility.Never
        '
        'EmptySpaceItem3
        '
        Me.EmptySpaceItem3.AllowHotTrack = False
        Me.EmptySpaceItem3.Location = New System.Drawing.Point(0, 390)
        Me.EmptySpaceItem3.Name = "EmptySpaceItem3"
        Me.EmptySpaceItem3.Size = New System.Drawing.Size(175, 24)
        Me.EmptySpaceItem3.TextSize = New System.Drawing.Size(0, 0)
        '
        'LayoutControlItem7
        '
        Me.LayoutControlItem7.AppearanceItemCaption.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LayoutControlItem7.AppearanceItemCaption.Options.UseFont = True
        Me.LayoutControlItem7.Control = Me.SpinEditCargo
        Me.LayoutControlItem7.Location = New System.Drawing.Point(175, 390)
        Me.LayoutControlItem7.MaxSize = New System.Drawing.Size(202, 24)
        Me.LayoutControlItem7.MinSize = New System.Drawing.Size(202, 24)
        Me.LayoutControlItem7.Name = "LayoutControlItem7"
        Me.LayoutControlItem7.Size = New System.Drawing.Size(202, 24)
        Me.LayoutControlItem7.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom
        Me.LayoutControlItem7.Text = "Cargo:"
        Me.LayoutControlItem7.TextAlignMode = DevExpress.XtraLayout.TextAlignModeItem.CustomSize
        Me.LayoutControlItem7.TextSize = New System.Drawing.Size(43, 16)
        Me.LayoutControlItem7.TextToControlDistance = 5
        '
        'LayoutControlItem8
        '
        Me.LayoutControlItem8.AppearanceItemCaption.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LayoutControlItem8.AppearanceItemCaption.Options.UseFont = True
        Me.LayoutControlItem8.Control = Me.SpinEditCredito
        Me.LayoutControlItem8.Location = New System.Drawing.Point(377, 390)
        Me.LayoutControlItem8.MaxSize = New System.Drawing.Size(200, 24)
        Me.LayoutControlItem8.MinSize = New System.Drawing.Size(200, 24)
        Me.LayoutControlItem8.Name = "LayoutControlItem8"
        Me.LayoutControlItem8.Size = New System.Drawing.Size(200, 24)
        Me.LayoutControlItem8.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom
        Me.LayoutControlItem8.Text = "Credito:"
        Me.LayoutControlItem8.TextAlignMode = DevExpress.XtraLayout.TextAlignModeItem.CustomSize
        Me.LayoutControlItem8.TextSize = New System.Drawing.Size(52, 16)
        Me.LayoutControlItem8.TextToControlDistance = 5
        '
        'LayoutControlItem9
        '
        Me.LayoutControlItem9.AppearanceItemCaption.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LayoutControlItem9.AppearanceItemCaption.Options.UseFont = True
        Me.LayoutControlItem9.Control = Me.SpinEditDiferencia
        Me.LayoutControlItem9.Location = New System.Drawing.Point(577, 390)
        Me.LayoutControlItem9.MaxSize = New System.Drawing.Size(201, 24)
        Me.LayoutControlItem9.MinSize = New System.Drawing.Size(201, 24)
        Me.LayoutControlItem9.Name = "LayoutControlItem9"
        Me.LayoutControlItem9.Size = New System.Drawing.Size(201, 24)
        Me.LayoutControlItem9.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom
        Me.LayoutControlItem9.Text = "Diferencia:"
        Me.LayoutControlItem9.TextAlignMode = DevExpress.XtraLayout.TextAlignModeItem.AutoSize
        Me.LayoutControlItem9.TextSize = New System.Drawing.Size(70, 20)
        Me.LayoutControlItem9.TextToControlDistance = 5
        '
        'RibbonPageOpciones
        '
        Me.RibbonPageOpciones.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.RibbonPageGroupOpciones})
        Me.RibbonPageOpciones.Name = "RibbonPageOpciones"
        Me.RibbonPageOpciones.Text = "Opciones"
        '
        'RibbonPageGroupOpciones
        '
        Me.RibbonPageGroupOpciones.ItemLinks.Add(Me.BarButtonItemContabilizar)
        Me.RibbonPageGroupOpciones.Name = "RibbonPageGroupOpciones"
        Me.RibbonPageGroupOpciones.Text = "Opciones"
        '
        'BarButtonItemContabilizar
        '
        Me.BarButtonItemContabilizar.Caption = "Contabilizar"
        Me.BarButtonItemContabilizar.Id = 9
        Me.BarButtonItemContabilizar.ImageOptions.LargeImageIndex = 9
        Me.BarButtonItemContabilizar.Name = "BarButtonItemContabilizar"
        Me.BarButtonItemContabilizar.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large
        '
        'LargeImageCollection
        '
        Me.LargeImageCollection.ImageSize = New System.Drawing.Size(32, 32)
        Me.LargeImageCollection.ImageStream = CType(resources.GetObject("LargeImageCollection.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        Me.LargeImageCollection.Images.SetKeyName(0, "Document 2 Information 2.png")
        Me.LargeImageCollection.Images.SetKeyName(1, "Document 2 Search.png")
        Me.LargeImageCollection.Images.SetKeyName(2, "Documents Configuration.png")
        Me.LargeImageCollection.Images.SetKeyName(3, "Document 2 Information.png")
        Me.LargeImageCollection.Images.SetKeyName(4, "File Documents Restricted.png")
        Me.LargeImageCollection.Images.SetKeyName(5, "File Documents Search.png")
        Me.LargeImageCollection.Images.SetKeyName(6, "SpreadSheet Check.png")
        Me.LargeImageCollection.Images.SetKeyName(7, "SpreadSheet Edit 2.png")
        Me.LargeImageCollection.Images.SetKeyName(8, "SpreadSheet Search.png")
        Me.LargeImageCollection.Images.SetKeyName(9, "accounting_32x32.png")
        '
        'frmImportaPolizasOC
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(798, 599)
        Me.IconOptions.Icon = CType(resources.GetObject("frmImportaPolizasOC.IconOptions.Icon"), System.Drawing.Icon)
        Me.Name = "frmImportaPolizasOC"
        Me.Text = "Importar Partidas a polizas"
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ClientPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ClientPanel.ResumeLayout(False)
        CType(Me.GeneralSmallImageCollection, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemProgressBar1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataLayoutControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.DataLayoutControl1.ResumeLayout(False)
        CType(Me.SpinEditDiferencia.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SpinEditCredito.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SpinEditCargo.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TextEditcxpFolioPoliza.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TextEditUUID.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.MesComboBoxEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GridControlPolizas, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GridViewPolizas, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AnioSpinEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlGroup1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.EmptySpaceItem1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem6, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.EmptySpaceItem2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItemMensaje, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.EmptySpaceItem3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem7, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem8, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControlItem9, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LargeImageCollection, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents DataLayoutControl1 As DevExpress.XtraDataLayout.DataLayoutControl
    Friend WithEvents LayoutControlGroup1 As DevExpress.XtraLayout.LayoutControlGroup
    Friend WithEvents GridControlPolizas As DevExpress.XtraGrid.GridControl
    Friend WithEvents GridViewPolizas As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents LayoutControlItem1 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents GridColumnFecha As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumnCuenta As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumnDepto As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumncargos As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumnCreditos As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumnSerieRefer As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumnRefer As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumnReferencia As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumnMensaje As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents BarButtonItemContabilizar As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPageOpciones As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroupOpciones As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents LargeImageCollection As DevExpress.Utils.ImageCollection
    Friend WithEvents GridColumnEmpresa As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents SimpleButtonBuscar As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents MesComboBoxEdit As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents AnioSpinEdit As DevExpress.XtraEditors.SpinEdit
    Friend WithEvents GridColumnOrden As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumnPartida As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents LayoutControlItem3 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LayoutControlItem4 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LayoutControlItem5 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents EmptySpaceItem1 As DevExpress.XtraLayout.EmptySpaceItem
    Friend WithEvents TextEditUUID As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LayoutControlItem2 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents GridColumn1 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GridColumn2 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents TextEditcxpFolioPoliza As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LayoutControlItem6 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents EmptySpaceItem2 As DevExpress.XtraLayout.EmptySpaceItem
    Friend WithEvents GridColumnNombreCuenta As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents LabelControlMensaje As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LayoutControlItemMensaje As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents GridColumnCENTROCOSTO As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents SpinEditDiferencia As DevExpress.XtraEditors.SpinEdit
    Friend WithEvents SpinEditCredito As DevExpress.XtraEditors.SpinEdit
    Friend WithEvents SpinEditCargo As DevExpress.XtraEditors.SpinEdit
    Friend WithEvents EmptySpaceItem3 As DevExpress.XtraLayout.EmptySpaceItem
    Friend WithEvents LayoutControlItem7 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LayoutControlItem8 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LayoutControlItem9 As DevExpress.XtraLayout.LayoutControlItem

End Class
End Namespace
