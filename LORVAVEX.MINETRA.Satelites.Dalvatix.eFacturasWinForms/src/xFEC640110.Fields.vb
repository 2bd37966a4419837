' Part of xFEC640110 that no copy holds: the controls its designer creates, the fields and helpers its code
' uses, the joining of its handlers
' (the Crear BD / Verificar CFDI 3.3 buttons are in xFEC640110.Database.vb).
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer

Partial Public Class xFEC640110
    ''' <summary>
    ''' The configuration EndCurrentEdit writes into: bound editors push their values through their
    ''' bindings, and the four combo boxes set its enum properties from their selected positions.
    ''' </summary>
    Private InterfazConfig As CLS_ConfiguracionInfo
    Private GenericSQLConn As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo
    ''' <summary>
    ''' Declared WithEvents so Handles clauses can attach to them: the directory editors feed
    ''' Directory_ButtonClick, the four send boxes feed SendOptions_CheckedChanged, and
    ''' CreateDatabaseSimpleButton feeds the Crear BD handler.
    ''' </summary>
    Friend WithEvents AutoSaveClientsCheckEdit As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents AutoStartCheckEdit As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents AutomaticSendToMailFacturaCheckEdit As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents AutomaticSendToPrinterFacturaCheckEdit As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents AutomaticSendToPrinterNotaCheckEdit As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents CreateDatabaseSimpleButton As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents DefaultLookAndFeel1 As DevExpress.LookAndFeel.DefaultLookAndFeel
    Friend WithEvents DefaultMailLayoutControlItem As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents DefaultMailTextEdit As DevExpress.XtraEditors.TextEdit
    Friend WithEvents FeedBackProcessComboBoxEdit As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents FeedBackProcessSimpleButton1 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents GeneralRibbonPage As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents GeneralXtraTabControl As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents GeneralXtraTabPage As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents GenericSQLXtraTabPage As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents ImportProcessComboBoxEdit As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents ImportProcessConfigSimpleButton As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents ImportProcessLayoutControlItem As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents InputDirectoryButtonEdit As DevExpress.XtraEditors.ButtonEdit
    Friend WithEvents InputDirectoryLayoutControlItem As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents InterfaseTypeComboBoxEdit As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents InterfaseTypeLayoutControlItem As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LargeImageCollection As DevExpress.Utils.ImageCollection
    Friend WithEvents LayoutControl1 As DevExpress.XtraLayout.LayoutControl
    Friend WithEvents LayoutControl2 As DevExpress.XtraLayout.LayoutControl
    Friend WithEvents LayoutControlGroup1 As DevExpress.XtraLayout.LayoutControlGroup
    Friend WithEvents LayoutControlGroup2 As DevExpress.XtraLayout.LayoutControlGroup
    Friend WithEvents LayoutControlItem10 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LayoutControlItem11 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LayoutControlItem17 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LayoutControlItem18 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LayoutControlItem24 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LayoutControlItem6 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LayoutControlItem7 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LayoutControlItem8 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents NumberOfCopiesFacturaLayoutControlItem As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents NumberOfCopiesFacturaSpinEdit As DevExpress.XtraEditors.SpinEdit
    Friend WithEvents NumberOfCopiesNotasLayoutControlItem As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents NumberOfCopiesNotasSpinEdit As DevExpress.XtraEditors.SpinEdit
    Friend WithEvents OutputDirectoryButtonEdit As DevExpress.XtraEditors.ButtonEdit
    Friend WithEvents OutputDirectoryLayoutControlItem As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents PrincipalRibbonPageGroup As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents PrinterNameFacturaLayoutControlItem As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents PrinterNameFacturaTextEdit As DevExpress.XtraEditors.TextEdit
    Friend WithEvents PrinterNameNotasLayoutControlItem As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents PrinterNameNotasTextEdit As DevExpress.XtraEditors.TextEdit
    Friend WithEvents SaveBarLargeButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents SimpleLabelItem2 As DevExpress.XtraLayout.SimpleLabelItem
    Friend WithEvents SmallImageCollection As DevExpress.Utils.ImageCollection
    Friend WithEvents SucursalPrefixLayoutControlItem As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents SucursalPrefixTextEdit As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TempDirectoryButtonEdit As DevExpress.XtraEditors.ButtonEdit
    Friend WithEvents TempDirectoryLayoutControlItem As DevExpress.XtraLayout.LayoutControlItem
    ''' <summary>
    ''' Its Click is attached with AddHandler in the constructor rather than with a Handles clause.
    ''' </summary>
    Friend WithEvents ValidateDatabaseSimpleButton As DevExpress.XtraEditors.SimpleButton

    ''' <summary>
    ''' InitializeComponent must run before the AddHandler calls, because they read the
    ''' designer-created SaveBarLargeButtonItem and ValidateDatabaseSimpleButton fields, and
    ''' attaching to an event of a field that is still Nothing throws NullReferenceException.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler Activated, AddressOf xFEC640110_Activated
        AddHandler SaveBarLargeButtonItem.ItemClick, AddressOf SaveBarLargeButtonItem_ItemClick
        AddHandler ValidateDatabaseSimpleButton.Click, AddressOf ValidateDatabaseSimpleButton_Click
    End Sub

    ''' <summary>Writes the editors' values into InterfazConfig, the lists included (they are not bound).</summary>
    Private Sub EndCurrentEdit()
        ' Validate first so the editor that has focus commits its pending text; otherwise the
        ' WriteValue loop below could push the value it held before the last keystrokes.
        Validate()
        ' Only the controls named here are pushed; an editor bound to InterfazConfig but left out
        ' of this array keeps its value in the control, and that value never reaches the
        ' configuration.
        For Each c As Control In {SucursalPrefixTextEdit, AutoStartCheckEdit, AutomaticSendToMailFacturaCheckEdit, AutomaticSendToMailNotaCheckEdit,
                DefaultMailTextEdit, AutomaticSendToPrinterFacturaCheckEdit, PrinterNameFacturaTextEdit, NumberOfCopiesFacturaSpinEdit, AttempsSpinEdit,
                AutomaticSendToPrinterNotaCheckEdit, PrinterNameNotasTextEdit, NumberOfCopiesNotasSpinEdit, InputDirectoryButtonEdit, OutputDirectoryButtonEdit,
                TempDirectoryButtonEdit, AutoSaveClientsCheckEdit, AutoSaveProductsCheckEdit, AutoPrintPreInvoiceCheckEdit, AutomaticSendToPrinterPagosCheckEdit,
                AutomaticSendToMailPagosCheckEdit, CheckEditPrepago}
            ' Every binding of the control is written, so a control bound to several properties
            ' pushes all of them.
            For Each b As Binding In c.DataBindings
                b.WriteValue()
            Next
        Next
        ' The combo lists carry no values, so the item's position is taken as the enum value:
        ' position 2 becomes the member whose value is 2, which holds only while the items stay in
        ' enum order. A SelectedIndex of -1 (nothing chosen) leaves the stored value as it was.
        If InterfaseTypeComboBoxEdit.SelectedIndex >= 0 Then InterfazConfig.InterfaseType = CType(InterfaseTypeComboBoxEdit.SelectedIndex, CLS_ConfiguracionInfo.eInterfaseType)
        If ImportProcessComboBoxEdit.SelectedIndex >= 0 Then InterfazConfig.ImportProcess = CType(ImportProcessComboBoxEdit.SelectedIndex, CLS_ConfiguracionInfo.eImportProcess)
        If FeedBackProcessComboBoxEdit.SelectedIndex >= 0 Then InterfazConfig.FeedBackProcess = CType(FeedBackProcessComboBoxEdit.SelectedIndex, CLS_ConfiguracionInfo.eFeedBackProcess)
        ' The same rule applies to the encoding: the position in ComboBoxEdit1 is the
        ' eEncodingType value.
        If ComboBoxEdit1.SelectedIndex >= 0 Then InterfazConfig.Encoding = CType(ComboBoxEdit1.SelectedIndex, CLS_ConfiguracionInfo.eEncodingType)
    End Sub

    ''' <summary>An interface type is chosen and the directories it names exist.</summary>
    Private Function FormIsValid() As Boolean
        ' The checks stop at the first failure: they show one message, move focus to the editor at
        ' fault and return False.
        If InterfaseTypeComboBoxEdit.SelectedIndex < 0 Then
            MessageBox.Show("Debe seleccionar el tipo de interfaz.") : InterfaseTypeComboBoxEdit.Focus() : Return False
        End If
        ' Directories are checked in the order input, output, temp; with output set to a missing
        ' path, the message names that path and focus moves to OutputDirectoryButtonEdit, even if
        ' temp is also wrong.
        For Each ed In {InputDirectoryButtonEdit, OutputDirectoryButtonEdit, TempDirectoryButtonEdit}
            ' An empty directory box passes; only a path that was typed must exist.
            If Not String.IsNullOrEmpty(ed.Text) AndAlso Not IO.Directory.Exists(ed.Text) Then
                MessageBox.Show(String.Format("No existe el directorio {0}.", ed.Text)) : ed.Focus() : Return False
            End If
        Next
        Return True
    End Function

    Private Sub Directory_ButtonClick(sender As Object, e As EventArgs) Handles InputDirectoryButtonEdit.ButtonClick, OutputDirectoryButtonEdit.ButtonClick, TempDirectoryButtonEdit.ButtonClick
        ' One handler serves the three directory editors. The sender's text seeds the dialog, and
        ' only OK writes the chosen path back, so Cancel leaves the box unchanged.
        Using dlg As New FolderBrowserDialog With {.SelectedPath = CType(sender, Control).Text}
            If dlg.ShowDialog() = DialogResult.OK Then CType(sender, Control).Text = dlg.SelectedPath
        End Using
    End Sub

    ''' <summary>
    ''' Runs when any of the four boxes changes and recomputes every dependent editor from all four,
    ''' so the order of clicks does not matter.
    ''' </summary>
    Private Sub SendOptions_CheckedChanged(sender As Object, e As EventArgs) Handles AutomaticSendToMailFacturaCheckEdit.CheckedChanged, AutomaticSendToMailNotaCheckEdit.CheckedChanged, AutomaticSendToPrinterFacturaCheckEdit.CheckedChanged, AutomaticSendToPrinterNotaCheckEdit.CheckedChanged
        ' The mail address is shared: checking only the Nota mail box still enables it, and it is
        ' disabled only when both mail boxes are clear.
        DefaultMailTextEdit.Enabled = AutomaticSendToMailFacturaCheckEdit.Checked OrElse AutomaticSendToMailNotaCheckEdit.Checked
        ' Each printer name and copy count follows the print box of its own document type.
        PrinterNameFacturaTextEdit.Enabled = AutomaticSendToPrinterFacturaCheckEdit.Checked
        NumberOfCopiesFacturaSpinEdit.Enabled = AutomaticSendToPrinterFacturaCheckEdit.Checked
        PrinterNameNotasTextEdit.Enabled = AutomaticSendToPrinterNotaCheckEdit.Checked
        NumberOfCopiesNotasSpinEdit.Enabled = AutomaticSendToPrinterNotaCheckEdit.Checked
    End Sub

End Class
