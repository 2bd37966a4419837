<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAsistente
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAsistente))
        Me.WizardControl1 = New DevExpress.XtraWizard.WizardControl()
        Me.WelcomeWizardPage1 = New DevExpress.XtraWizard.WelcomeWizardPage()
        Me.WizardPage1 = New DevExpress.XtraWizard.WizardPage()
        Me.GroupControl1 = New DevExpress.XtraEditors.GroupControl()
        Me.SearchSimpleButton = New DevExpress.XtraEditors.SimpleButton()
        Me.ImageCollection1 = New DevExpress.Utils.ImageCollection()
        Me.EditSimpleButton = New DevExpress.XtraEditors.SimpleButton()
        Me.AddSimpleButton = New DevExpress.XtraEditors.SimpleButton()
        Me.DeleteSimpleButton = New DevExpress.XtraEditors.SimpleButton()
        Me.CtrL_SeguimientoEmpresas1 = New LORVAVEX.MINETRA.WinForms.eBook.Controls.CTRL_SeguimientoEmpresas()
        Me.CompletionWizardPage1 = New DevExpress.XtraWizard.CompletionWizardPage()
        Me.VideoLinkLabel = New System.Windows.Forms.LinkLabel()
        Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        Me.WizardPage2 = New DevExpress.XtraWizard.WizardPage()
        Me.WizardPage3 = New DevExpress.XtraWizard.WizardPage()
        Me.SearchCSimpleButton = New DevExpress.XtraEditors.SimpleButton()
        Me.EditCSimpleButton = New DevExpress.XtraEditors.SimpleButton()
        Me.AddCSimpleButton = New DevExpress.XtraEditors.SimpleButton()
        Me.DeleteCSimpleButton = New DevExpress.XtraEditors.SimpleButton()
        Me.CtrL_Organigrama1 = New LORVAVEX.MINETRA.WinForms.CTRL_Organigrama()
        Me.WizardPage4 = New DevExpress.XtraWizard.WizardPage()
        Me.CtrL_PolizaApertura1 = New LORVAVEX.MINETRA.Sinf.CTRL_PolizaApertura()
        Me.WizardPage5 = New DevExpress.XtraWizard.WizardPage()
        Me.WizardPage6 = New DevExpress.XtraWizard.WizardPage()
        Me.LabelControl22 = New DevExpress.XtraEditors.LabelControl()
        Me.EstatusComboBoxEdit = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.SimpleButton2 = New DevExpress.XtraEditors.SimpleButton()
        Me.SimpleButton1 = New DevExpress.XtraEditors.SimpleButton()
        Me.LabelControl21 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl20 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl19 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl18 = New DevExpress.XtraEditors.LabelControl()
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ClientPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ClientPanel.SuspendLayout()
        CType(Me.GeneralSmallImageCollection, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemProgressBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.WizardControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardControl1.SuspendLayout()
        Me.WizardPage1.SuspendLayout()
        CType(Me.GroupControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupControl1.SuspendLayout()
        CType(Me.ImageCollection1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.CompletionWizardPage1.SuspendLayout()
        Me.WizardPage3.SuspendLayout()
        Me.WizardPage4.SuspendLayout()
        Me.WizardPage6.SuspendLayout()
        CType(Me.EstatusComboBoxEdit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RibbonControl
        '
        Me.RibbonControl.ExpandCollapseItem.Id = 0
        Me.RibbonControl.Size = New System.Drawing.Size(820, 49)
        Me.RibbonControl.Toolbar.ShowCustomizeItem = False
        '
        'ClientPanel
        '
        Me.ClientPanel.Controls.Add(Me.WizardControl1)
        Me.ClientPanel.Location = New System.Drawing.Point(0, 49)
        Me.ClientPanel.Size = New System.Drawing.Size(820, 499)
        '
        'GeneralSmallImageCollection
        '
        Me.GeneralSmallImageCollection.ImageStream = CType(resources.GetObject("GeneralSmallImageCollection.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        Me.GeneralSmallImageCollection.Images.SetKeyName(0, "exit_24_hot.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(1, "user_32.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(2, "win_32_hot.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(3, "Help.png")
        '
        'WizardControl1
        '
        Me.WizardControl1.CancelText = "Cancelar"
        Me.WizardControl1.Controls.Add(Me.WelcomeWizardPage1)
        Me.WizardControl1.Controls.Add(Me.WizardPage1)
        Me.WizardControl1.Controls.Add(Me.CompletionWizardPage1)
        Me.WizardControl1.Controls.Add(Me.WizardPage2)
        Me.WizardControl1.Controls.Add(Me.WizardPage3)
        Me.WizardControl1.Controls.Add(Me.WizardPage4)
        Me.WizardControl1.Controls.Add(Me.WizardPage5)
        Me.WizardControl1.Controls.Add(Me.WizardPage6)
        Me.WizardControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WizardControl1.FinishText = "&Terminar"
        Me.WizardControl1.HeaderImage = My.Resources.Resources.LogoMinetra21
        Me.WizardControl1.HelpText = "&Ayuda"
        Me.WizardControl1.Image = My.Resources.Resources.LogoMinetra
        Me.WizardControl1.ImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.WizardControl1.Location = New System.Drawing.Point(0, 0)
        Me.WizardControl1.Name = "WizardControl1"
        Me.WizardControl1.NextText = "&Siguiente >"
        Me.WizardControl1.Pages.AddRange(New DevExpress.XtraWizard.BaseWizardPage() {Me.WelcomeWizardPage1, Me.WizardPage1, Me.WizardPage2, Me.WizardPage5, Me.WizardPage3, Me.WizardPage6, Me.WizardPage4, Me.CompletionWizardPage1})
        Me.WizardControl1.PreviousText = "< &Regresar"
        Me.WizardControl1.ShowHeaderImage = True
        Me.WizardControl1.Size = New System.Drawing.Size(820, 499)
        Me.WizardControl1.Text = ""
        Me.WizardControl1.TitleImage = My.Resources.Resources.LogoMinetra21
        '
        'WelcomeWizardPage1
        '
        Me.WelcomeWizardPage1.IntroductionText = "Bienvenido a Cuentas X Cobrar" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "El siguiente asistente le guiara paso a pas" & _
    "o, para poder realizar adecuadamente la configuración del sistema de Cuentas X C" & _
    "obrar" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.WelcomeWizardPage1.Name = "WelcomeWizardPage1"
        Me.WelcomeWizardPage1.ProceedText = ""
        Me.WelcomeWizardPage1.Size = New System.Drawing.Size(603, 343)
        Me.WelcomeWizardPage1.Text = "Bienvenido al Asistente de configuración de Cuentas X Cobrar"
        '
        'WizardPage1
        '
        Me.WizardPage1.Controls.Add(Me.GroupControl1)
        Me.WizardPage1.DescriptionText = "En esta sección del asistente se llenará el Catálogo de Clientes."
        Me.WizardPage1.Name = "WizardPage1"
        Me.WizardPage1.Size = New System.Drawing.Size(788, 354)
        Me.WizardPage1.Text = "Asistente de Cuentas X Cobrar"
        '
        'GroupControl1
        '
        Me.GroupControl1.Controls.Add(Me.SearchSimpleButton)
        Me.GroupControl1.Controls.Add(Me.EditSimpleButton)
        Me.GroupControl1.Controls.Add(Me.AddSimpleButton)
        Me.GroupControl1.Controls.Add(Me.DeleteSimpleButton)
        Me.GroupControl1.Controls.Add(Me.CtrL_SeguimientoEmpresas1)
        Me.GroupControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupControl1.Location = New System.Drawing.Point(0, 0)
        Me.GroupControl1.Name = "GroupControl1"
        Me.GroupControl1.Size = New System.Drawing.Size(788, 354)
        Me.GroupControl1.TabIndex = 0
        Me.GroupControl1.Text = "Clientes"
        '
        'SearchSimpleButton
        '
        Me.SearchSimpleButton.Appearance.BackColor = System.Drawing.Color.Transparent
        Me.SearchSimpleButton.Appearance.BackColor2 = System.Drawing.Color.Transparent
        Me.SearchSimpleButton.Appearance.BorderColor = System.Drawing.Color.Transparent
        Me.SearchSimpleButton.Appearance.Options.UseBackColor = True
        Me.SearchSimpleButton.Appearance.Options.UseBorderColor = True
        Me.SearchSimpleButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.SearchSimpleButton.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.HotFlat
        Me.SearchSimpleButton.ImageIndex = 0
        Me.SearchSimpleButton.ImageList = Me.ImageCollection1
        Me.SearchSimpleButton.ImageLocation = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.SearchSimpleButton.Location = New System.Drawing.Point(194, 24)
        Me.SearchSimpleButton.Name = "SearchSimpleButton"
        Me.SearchSimpleButton.Size = New System.Drawing.Size(54, 42)
        Me.SearchSimpleButton.TabIndex = 11
        '
        'ImageCollection1
        '
        Me.ImageCollection1.ImageSize = New System.Drawing.Size(42, 42)
        Me.ImageCollection1.ImageStream = CType(resources.GetObject("ImageCollection1.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        Me.ImageCollection1.Images.SetKeyName(0, "1385075167_Search-Male-User.png")
        Me.ImageCollection1.Images.SetKeyName(1, "1385075062_Remove-Male-User.png")
        Me.ImageCollection1.Images.SetKeyName(2, "1385075143_Edit-Male-User.png")
        Me.ImageCollection1.Images.SetKeyName(3, "1385075114_Add-Male-User.png")
        Me.ImageCollection1.Images.SetKeyName(4, "Editt.png")
        Me.ImageCollection1.Images.SetKeyName(5, "Delete.png")
        Me.ImageCollection1.Images.SetKeyName(6, "Add.png")
        Me.ImageCollection1.Images.SetKeyName(7, "Add (2).png")
        Me.ImageCollection1.Images.SetKeyName(8, "Delete (2).png")
        Me.ImageCollection1.Images.SetKeyName(9, "1372127946_xmag.png")
        '
        'EditSimpleButton
        '
        Me.EditSimpleButton.Appearance.BackColor = System.Drawing.Color.Transparent
        Me.EditSimpleButton.Appearance.BackColor2 = System.Drawing.Color.Transparent
        Me.EditSimpleButton.Appearance.BorderColor = System.Drawing.Color.Transparent
        Me.EditSimpleButton.Appearance.Options.UseBackColor = True
        Me.EditSimpleButton.Appearance.Options.UseBorderColor = True
        Me.EditSimpleButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.EditSimpleButton.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.HotFlat
        Me.EditSimpleButton.ImageIndex = 2
        Me.EditSimpleButton.ImageList = Me.ImageCollection1
        Me.EditSimpleButton.ImageLocation = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.EditSimpleButton.Location = New System.Drawing.Point(74, 24)
        Me.EditSimpleButton.Name = "EditSimpleButton"
        Me.EditSimpleButton.Size = New System.Drawing.Size(54, 42)
        Me.EditSimpleButton.TabIndex = 10
        '
        'AddSimpleButton
        '
        Me.AddSimpleButton.Appearance.BackColor = System.Drawing.Color.Transparent
        Me.AddSimpleButton.Appearance.BackColor2 = System.Drawing.Color.Transparent
        Me.AddSimpleButton.Appearance.BorderColor = System.Drawing.Color.Transparent
        Me.AddSimpleButton.Appearance.Options.UseBackColor = True
        Me.AddSimpleButton.Appearance.Options.UseBorderColor = True
        Me.AddSimpleButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.AddSimpleButton.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.HotFlat
        Me.AddSimpleButton.ImageIndex = 3
        Me.AddSimpleButton.ImageList = Me.ImageCollection1
        Me.AddSimpleButton.ImageLocation = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.AddSimpleButton.Location = New System.Drawing.Point(14, 24)
        Me.AddSimpleButton.Name = "AddSimpleButton"
        Me.AddSimpleButton.Size = New System.Drawing.Size(54, 42)
        Me.AddSimpleButton.TabIndex = 9
        '
        'DeleteSimpleButton
        '
        Me.DeleteSimpleButton.Appearance.BackColor = System.Drawing.Color.Transparent
        Me.DeleteSimpleButton.Appearance.BackColor2 = System.Drawing.Color.Transparent
        Me.DeleteSimpleButton.Appearance.BorderColor = System.Drawing.Color.Transparent
        Me.DeleteSimpleButton.Appearance.Options.UseBackColor = True
        Me.DeleteSimpleButton.Appearance.Options.UseBorderColor = True
        Me.DeleteSimpleButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.DeleteSimpleButton.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.HotFlat
        Me.DeleteSimpleButton.ImageIndex = 1
        Me.DeleteSimpleButton.ImageList = Me.ImageCollection1
        Me.DeleteSimpleButton.ImageLocation = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.DeleteSimpleButton.Location = New System.Drawing.Point(134, 24)
        Me.DeleteSimpleButton.Name = "DeleteSimpleButton"
        Me.DeleteSimpleButton.Size = New System.Drawing.Size(54, 42)
        Me.DeleteSimpleButton.TabIndex = 8
        '
        'CtrL_SeguimientoEmpresas1
        '
        Me.CtrL_SeguimientoEmpresas1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.CtrL_SeguimientoEmpresas1.Filterbar = Nothing
        Me.CtrL_SeguimientoEmpresas1.FollowUpRibbonPageGroup = Nothing
        Me.CtrL_SeguimientoEmpresas1.idConfigIntegrador = 0
        Me.CtrL_SeguimientoEmpresas1.Location = New System.Drawing.Point(14, 72)
        Me.CtrL_SeguimientoEmpresas1.Name = "CtrL_SeguimientoEmpresas1"
        Me.CtrL_SeguimientoEmpresas1.ProcessesRibbonPageGroup = Nothing
        Me.CtrL_SeguimientoEmpresas1.ProgramMessageBarStaticItem = Nothing
        Me.CtrL_SeguimientoEmpresas1.Size = New System.Drawing.Size(760, 280)
        Me.CtrL_SeguimientoEmpresas1.TabIndex = 5
        Me.CtrL_SeguimientoEmpresas1.ViewBarEditItem = Nothing
        Me.CtrL_SeguimientoEmpresas1.ViewRepositoryItemLookUpEdit = Nothing
        '
        'CompletionWizardPage1
        '
        Me.CompletionWizardPage1.Controls.Add(Me.VideoLinkLabel)
        Me.CompletionWizardPage1.Controls.Add(Me.LabelControl1)
        Me.CompletionWizardPage1.FinishText = "Ha terminado satisfactoriamente el asistente de configuración de Cuentas X Cobra" & _
    "r." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "En cualquier momento pu" & _
    "ede cambiar la configuración del sistema entrando en la configuración general." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.CompletionWizardPage1.Name = "CompletionWizardPage1"
        Me.CompletionWizardPage1.ProceedText = ""
        Me.CompletionWizardPage1.Size = New System.Drawing.Size(603, 389)
        Me.CompletionWizardPage1.Text = ""
        '
        'VideoLinkLabel
        '
        Me.VideoLinkLabel.AutoSize = True
        Me.VideoLinkLabel.Location = New System.Drawing.Point(52, 117)
        Me.VideoLinkLabel.Name = "VideoLinkLabel"
        Me.VideoLinkLabel.Size = New System.Drawing.Size(161, 13)
        Me.VideoLinkLabel.TabIndex = 3
        Me.VideoLinkLabel.TabStop = True
        Me.VideoLinkLabel.Text = "Para ver el video haga click Aqui"
        '
        'LabelControl1
        '
        Me.LabelControl1.Location = New System.Drawing.Point(25, 97)
        Me.LabelControl1.Name = "LabelControl1"
        Me.LabelControl1.Size = New System.Drawing.Size(449, 13)
        Me.LabelControl1.TabIndex = 2
        Me.LabelControl1.Text = "Empiece a utilizar Cuentas X Cobrar. Para más información le invitamos vel el vide" & _
    "o ilustrativo."
        '
        'WizardPage2
        '
        Me.WizardPage2.DescriptionText = "En esta sección del asistente se asignarán las Cuentas a los Clientes que no ten" & _
    "gan una cuenta asignada."
        Me.WizardPage2.Name = "WizardPage2"
        Me.WizardPage2.Size = New System.Drawing.Size(788, 354)
        Me.WizardPage2.Text = "Asignación de Cuentas a Clientes"
        '
        'WizardPage3
        '
        Me.WizardPage3.Controls.Add(Me.SearchCSimpleButton)
        Me.WizardPage3.Controls.Add(Me.EditCSimpleButton)
        Me.WizardPage3.Controls.Add(Me.AddCSimpleButton)
        Me.WizardPage3.Controls.Add(Me.DeleteCSimpleButton)
        Me.WizardPage3.Controls.Add(Me.CtrL_Organigrama1)
        Me.WizardPage3.DescriptionText = "En esta sección del asistente se revisará el Catálogo de Cuentas."
        Me.WizardPage3.Name = "WizardPage3"
        Me.WizardPage3.Size = New System.Drawing.Size(788, 354)
        Me.WizardPage3.Text = "Catálogo de Cuentas"
        '
        'SearchCSimpleButton
        '
        Me.SearchCSimpleButton.Appearance.BackColor = System.Drawing.Color.Transparent
        Me.SearchCSimpleButton.Appearance.BackColor2 = System.Drawing.Color.Transparent
        Me.SearchCSimpleButton.Appearance.BorderColor = System.Drawing.Color.Transparent
        Me.SearchCSimpleButton.Appearance.Options.UseBackColor = True
        Me.SearchCSimpleButton.Appearance.Options.UseBorderColor = True
        Me.SearchCSimpleButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.SearchCSimpleButton.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.HotFlat
        Me.SearchCSimpleButton.ImageIndex = 9
        Me.SearchCSimpleButton.ImageList = Me.ImageCollection1
        Me.SearchCSimpleButton.ImageLocation = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.SearchCSimpleButton.Location = New System.Drawing.Point(183, 10)
        Me.SearchCSimpleButton.Name = "SearchCSimpleButton"
        Me.SearchCSimpleButton.Size = New System.Drawing.Size(54, 42)
        Me.SearchCSimpleButton.TabIndex = 15
        Me.SearchCSimpleButton.Visible = False
        '
        'EditCSimpleButton
        '
        Me.EditCSimpleButton.Appearance.BackColor = System.Drawing.Color.Transparent
        Me.EditCSimpleButton.Appearance.BackColor2 = System.Drawing.Color.Transparent
        Me.EditCSimpleButton.Appearance.BorderColor = System.Drawing.Color.Transparent
        Me.EditCSimpleButton.Appearance.Options.UseBackColor = True
        Me.EditCSimpleButton.Appearance.Options.UseBorderColor = True
        Me.EditCSimpleButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.EditCSimpleButton.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.HotFlat
        Me.EditCSimpleButton.ImageIndex = 4
        Me.EditCSimpleButton.ImageList = Me.ImageCollection1
        Me.EditCSimpleButton.ImageLocation = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.EditCSimpleButton.Location = New System.Drawing.Point(63, 10)
        Me.EditCSimpleButton.Name = "EditCSimpleButton"
        Me.EditCSimpleButton.Size = New System.Drawing.Size(54, 42)
        Me.EditCSimpleButton.TabIndex = 14
        '
        'AddCSimpleButton
        '
        Me.AddCSimpleButton.Appearance.BackColor = System.Drawing.Color.Transparent
        Me.AddCSimpleButton.Appearance.BackColor2 = System.Drawing.Color.Transparent
        Me.AddCSimpleButton.Appearance.BorderColor = System.Drawing.Color.Transparent
        Me.AddCSimpleButton.Appearance.Options.UseBackColor = True
        Me.AddCSimpleButton.Appearance.Options.UseBorderColor = True
        Me.AddCSimpleButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.AddCSimpleButton.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.HotFlat
        Me.AddCSimpleButton.ImageIndex = 6
        Me.AddCSimpleButton.ImageList = Me.ImageCollection1
        Me.AddCSimpleButton.ImageLocation = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.AddCSimpleButton.Location = New System.Drawing.Point(3, 10)
        Me.AddCSimpleButton.Name = "AddCSimpleButton"
        Me.AddCSimpleButton.Size = New System.Drawing.Size(54, 42)
        Me.AddCSimpleButton.TabIndex = 13
        '
        'DeleteCSimpleButton
        '
        Me.DeleteCSimpleButton.Appearance.BackColor = System.Drawing.Color.Transparent
        Me.DeleteCSimpleButton.Appearance.BackColor2 = System.Drawing.Color.Transparent
        Me.DeleteCSimpleButton.Appearance.BorderColor = System.Drawing.Color.Transparent
        Me.DeleteCSimpleButton.Appearance.Options.UseBackColor = True
        Me.DeleteCSimpleButton.Appearance.Options.UseBorderColor = True
        Me.DeleteCSimpleButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.DeleteCSimpleButton.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.HotFlat
        Me.DeleteCSimpleButton.ImageIndex = 8
        Me.DeleteCSimpleButton.ImageList = Me.ImageCollection1
        Me.DeleteCSimpleButton.ImageLocation = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.DeleteCSimpleButton.Location = New System.Drawing.Point(123, 10)
        Me.DeleteCSimpleButton.Name = "DeleteCSimpleButton"
        Me.DeleteCSimpleButton.Size = New System.Drawing.Size(54, 42)
        Me.DeleteCSimpleButton.TabIndex = 12
        Me.DeleteCSimpleButton.Visible = False
        '
        'CtrL_Organigrama1
        '
        Me.CtrL_Organigrama1.ABCRibbonPageGroup = Nothing
        Me.CtrL_Organigrama1.AddNewBarButtonItem = Nothing
        Me.CtrL_Organigrama1.DeleteBarButtonItem = Nothing
        Me.CtrL_Organigrama1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CtrL_Organigrama1.EditBarButtonItem = Nothing
        Me.CtrL_Organigrama1.ExportExcelBarButtonItem = Nothing
        Me.CtrL_Organigrama1.LargeImageCollection = Nothing
        Me.CtrL_Organigrama1.Location = New System.Drawing.Point(0, 58)
        Me.CtrL_Organigrama1.LockBarButtonItem = Nothing
        Me.CtrL_Organigrama1.Name = "CtrL_Organigrama1"
        Me.CtrL_Organigrama1.PrintPreviewBarButtonItem = Nothing
        Me.CtrL_Organigrama1.ProcessRibbonPageGroup = Nothing
        Me.CtrL_Organigrama1.ProgramMessageBarStaticItem = Nothing
        Me.CtrL_Organigrama1.SaveBarButtonItem = Nothing
        Me.CtrL_Organigrama1.Size = New System.Drawing.Size(788, 296)
        Me.CtrL_Organigrama1.TabIndex = 1
        Me.CtrL_Organigrama1.TreeStructCfg = Nothing
        Me.CtrL_Organigrama1.UnLockBarButtonItem = Nothing
        '
        'WizardPage4
        '
        Me.WizardPage4.Controls.Add(Me.CtrL_PolizaApertura1)
        Me.WizardPage4.DescriptionText = "En esta sección del asistente se realizará la Importación de la Póliza de Apertu" & _
    "ra, en caso de existir."
        Me.WizardPage4.Name = "WizardPage4"
        Me.WizardPage4.Size = New System.Drawing.Size(788, 354)
        Me.WizardPage4.Text = "Importación de Póliza de Apertura"
        '
        'CtrL_PolizaApertura1
        '
        Me.CtrL_PolizaApertura1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.CtrL_PolizaApertura1.Location = New System.Drawing.Point(18, 143)
        Me.CtrL_PolizaApertura1.Name = "CtrL_PolizaApertura1"
        Me.CtrL_PolizaApertura1.Size = New System.Drawing.Size(730, 56)
        Me.CtrL_PolizaApertura1.TabIndex = 0
        '
        'WizardPage5
        '
        Me.WizardPage5.DescriptionText = "En esta sección del asistente se asignarán las Cuentas a los Productos que no ten" & _
    "gan una cuenta asignada."
        Me.WizardPage5.Name = "WizardPage5"
        Me.WizardPage5.Size = New System.Drawing.Size(788, 354)
        Me.WizardPage5.Text = "Asignación de Cuentas a Productos"
        '
        'WizardPage6
        '
        Me.WizardPage6.Controls.Add(Me.LabelControl22)
        Me.WizardPage6.Controls.Add(Me.EstatusComboBoxEdit)
        Me.WizardPage6.Controls.Add(Me.SimpleButton2)
        Me.WizardPage6.Controls.Add(Me.SimpleButton1)
        Me.WizardPage6.Controls.Add(Me.LabelControl21)
        Me.WizardPage6.Controls.Add(Me.LabelControl20)
        Me.WizardPage6.Controls.Add(Me.LabelControl19)
        Me.WizardPage6.Controls.Add(Me.LabelControl18)
        Me.WizardPage6.DescriptionText = "Contabilización Automática de Facturas de @Dalvatix a Cuentas X Cobrar"
        Me.WizardPage6.Name = "WizardPage6"
        Me.WizardPage6.Size = New System.Drawing.Size(788, 354)
        Me.WizardPage6.Text = "Interfase con @Dalvatix"
        '
        'LabelControl22
        '
        Me.LabelControl22.Location = New System.Drawing.Point(23, 86)
        Me.LabelControl22.Name = "LabelControl22"
        Me.LabelControl22.Size = New System.Drawing.Size(40, 13)
        Me.LabelControl22.TabIndex = 32
        Me.LabelControl22.Text = "Estatus:"
        '
        'EstatusComboBoxEdit
        '
        Me.EstatusComboBoxEdit.Location = New System.Drawing.Point(69, 83)
        Me.EstatusComboBoxEdit.MenuManager = Me.RibbonControl
        Me.EstatusComboBoxEdit.Name = "EstatusComboBoxEdit"
        Me.EstatusComboBoxEdit.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.EstatusComboBoxEdit.Properties.Items.AddRange(New Object() {"Desactivado", "Activado"})
        Me.EstatusComboBoxEdit.Size = New System.Drawing.Size(122, 20)
        Me.EstatusComboBoxEdit.TabIndex = 31
        '
        'SimpleButton2
        '
        Me.SimpleButton2.Location = New System.Drawing.Point(262, 285)
        Me.SimpleButton2.Name = "SimpleButton2"
        Me.SimpleButton2.Size = New System.Drawing.Size(101, 23)
        Me.SimpleButton2.TabIndex = 30
        Me.SimpleButton2.Text = "Desactivar"
        Me.SimpleButton2.Visible = False
        '
        'SimpleButton1
        '
        Me.SimpleButton1.Location = New System.Drawing.Point(262, 230)
        Me.SimpleButton1.Name = "SimpleButton1"
        Me.SimpleButton1.Size = New System.Drawing.Size(101, 23)
        Me.SimpleButton1.TabIndex = 29
        Me.SimpleButton1.Text = "Activar"
        Me.SimpleButton1.Visible = False
        '
        'LabelControl21
        '
        Me.LabelControl21.Appearance.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.LabelControl21.Location = New System.Drawing.Point(18, 22)
        Me.LabelControl21.Name = "LabelControl21"
        Me.LabelControl21.Size = New System.Drawing.Size(140, 13)
        Me.LabelControl21.TabIndex = 26
        Me.LabelControl21.Text = "Interfase con @Dalvatix"
        '
        'LabelControl20
        '
        Me.LabelControl20.Location = New System.Drawing.Point(23, 266)
        Me.LabelControl20.Name = "LabelControl20"
        Me.LabelControl20.Size = New System.Drawing.Size(682, 13)
        Me.LabelControl20.TabIndex = 24
        Me.LabelControl20.Text = "Click en el botón ""Desactivar"", las facturas generadas en @Dalvatix se contabiliz" & _
    "arán hasta que se ejecute el proceso manual de Importación."
        Me.LabelControl20.Visible = False
        '
        'LabelControl19
        '
        Me.LabelControl19.Location = New System.Drawing.Point(23, 211)
        Me.LabelControl19.Name = "LabelControl19"
        Me.LabelControl19.Size = New System.Drawing.Size(574, 13)
        Me.LabelControl19.TabIndex = 22
        Me.LabelControl19.Text = "Click en el botón ""Activar"", si desee que cada Factura generada en @Dalvatix, aut" & _
    "omáticamente se contabilice en CxC."
        Me.LabelControl19.Visible = False
        '
        'LabelControl18
        '
        Me.LabelControl18.Appearance.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Underline)
        Me.LabelControl18.Location = New System.Drawing.Point(18, 56)
        Me.LabelControl18.Name = "LabelControl18"
        Me.LabelControl18.Size = New System.Drawing.Size(563, 13)
        Me.LabelControl18.TabIndex = 21
        Me.LabelControl18.Text = "También puede activar o desactivar la Contabilización Automática de Facturas de @" & _
    "Dalvatix, hacia Cuentas x Cobrar"
        '
        'frmAsistente
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ClientSize = New System.Drawing.Size(820, 579)
        Me.Name = "frmAsistente"
        Me.Text = "Asistente de configuracion general"
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ClientPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ClientPanel.ResumeLayout(False)
        CType(Me.GeneralSmallImageCollection, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemProgressBar1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.WizardControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardControl1.ResumeLayout(False)
        Me.WizardPage1.ResumeLayout(False)
        CType(Me.GroupControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupControl1.ResumeLayout(False)
        CType(Me.ImageCollection1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.CompletionWizardPage1.ResumeLayout(False)
        Me.CompletionWizardPage1.PerformLayout()
        Me.WizardPage3.ResumeLayout(False)
        Me.WizardPage4.ResumeLayout(False)
        Me.WizardPage6.ResumeLayout(False)
        Me.WizardPage6.PerformLayout()
        CType(Me.EstatusComboBoxEdit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents WizardControl1 As DevExpress.XtraWizard.WizardControl
    Friend WithEvents WelcomeWizardPage1 As DevExpress.XtraWizard.WelcomeWizardPage
    Friend WithEvents WizardPage1 As DevExpress.XtraWizard.WizardPage
    Friend WithEvents CompletionWizardPage1 As DevExpress.XtraWizard.CompletionWizardPage
    Friend WithEvents VideoLinkLabel As System.Windows.Forms.LinkLabel
    Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents WizardPage2 As DevExpress.XtraWizard.WizardPage
    Friend WithEvents WizardPage3 As DevExpress.XtraWizard.WizardPage
    Friend WithEvents WizardPage4 As DevExpress.XtraWizard.WizardPage
    Friend WithEvents WizardPage5 As DevExpress.XtraWizard.WizardPage
    Friend WithEvents WizardPage6 As DevExpress.XtraWizard.WizardPage
    Friend WithEvents LabelControl21 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl20 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl19 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl18 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents SimpleButton1 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents SimpleButton2 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LabelControl22 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents EstatusComboBoxEdit As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents GroupControl1 As DevExpress.XtraEditors.GroupControl
    Friend WithEvents CtrL_SeguimientoEmpresas1 As LORVAVEX.MINETRA.WinForms.eBook.Controls.CTRL_SeguimientoEmpresas
    Friend WithEvents DeleteSimpleButton As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents ImageCollection1 As DevExpress.Utils.ImageCollection
    Friend WithEvents SearchSimpleButton As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents EditSimpleButton As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents AddSimpleButton As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents CtrL_Organigrama1 As LORVAVEX.MINETRA.WinForms.CTRL_Organigrama
    Friend WithEvents SearchCSimpleButton As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents EditCSimpleButton As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents AddCSimpleButton As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents DeleteCSimpleButton As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents CtrL_PolizaApertura1 As LORVAVEX.MINETRA.Sinf.CTRL_PolizaApertura

End Class
