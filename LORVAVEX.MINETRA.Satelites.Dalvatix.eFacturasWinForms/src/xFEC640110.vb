' Provides the settings form for the invoice interface. On its first activation it loads a
' configuration object, binds the editors to its properties, fills the choice lists from enum
' names and loads the database connection record. The save and validate buttons later act on that
' same state. The configuration and connection objects are kept for the form's lifetime, so the
' save handler writes whatever the bound editors changed. Each handler runs only while the shared
' bEnableEvents flag is True, clears it during its work and restores it in Finally, so an event
' raised while one is running is ignored rather than run twice. Saving stores the connection
' control first for some interface types, then the configuration, and closes the form with an OK
' result.
Partial Public Class xFEC640110
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    Friend WithEvents FeedBackProcessLayoutControlItem As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LayoutControlItem26 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents InstructionsLabelControl As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LayoutControlItem16 As DevExpress.XtraLayout.LayoutControlItem
    ''' <summary>
    ''' Receives the connection record loaded during activation; the save and validate buttons call
    ''' its Save and ValidateDatabaseConnection methods.
    ''' </summary>
    Friend WithEvents InterfaseCtrL_SQLDatabaseConnectionXtraUserControl As LORVAVEX.MINETRA.WinForms.CTRL_SQLDatabaseConnectionXtraUserControl
    Friend WithEvents LayoutControlItem27 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents SimpleSeparator1 As DevExpress.XtraLayout.SimpleSeparator
    Friend WithEvents SimpleSeparator2 As DevExpress.XtraLayout.SimpleSeparator
    Friend WithEvents SimpleSeparator5 As DevExpress.XtraLayout.SimpleSeparator
    Friend WithEvents SimpleSeparator6 As DevExpress.XtraLayout.SimpleSeparator
    Friend WithEvents SimpleSeparator7 As DevExpress.XtraLayout.SimpleSeparator
    Friend WithEvents SimpleSeparator3 As DevExpress.XtraLayout.SimpleSeparator
    Friend WithEvents SimpleSeparator4 As DevExpress.XtraLayout.SimpleSeparator
    Friend WithEvents AutoSaveProductsCheckEdit As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LayoutControlItem1 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents ConfiguracionesXtraTabPage As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents DataGridView1 As Global.System.Windows.Forms.DataGridView
    Friend WithEvents AutoPrintPreInvoiceCheckEdit As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LayoutControlItem2 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents CachedRpt_Fctrk_CFDsListado1 As CachedRpt_Fctrk_CFDsListado
    ''' <summary>
    ''' Holds the names of the eEncodingType enum, and its selected index is set from the loaded
    ''' Encoding value.
    ''' </summary>
    Friend WithEvents ComboBoxEdit1 As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents LayoutControlItem3 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents VerifyCFDI33SimpleButton1 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LayoutControlItem4 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents AutomaticSendToMailNotaCheckEdit As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LayoutControlItem5 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents GenericSQLPagoXtraTabPage As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents LayoutControl3 As DevExpress.XtraLayout.LayoutControl
    Friend WithEvents LayoutControlGroup3 As DevExpress.XtraLayout.LayoutControlGroup
    ''' <summary>
    ''' Bound through EditValue to the Attemps property of the configuration.
    ''' </summary>
    Friend WithEvents AttempsSpinEdit As DevExpress.XtraEditors.SpinEdit
    Friend WithEvents LayoutControlItem9 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LayoutControlItem12 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents AutomaticSendToMailPagosCheckEdit As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents AutomaticSendToPrinterPagosCheckEdit As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LayoutControlItem13 As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LayoutControlItem14 As DevExpress.XtraLayout.LayoutControlItem
    ''' <summary>
    ''' Bound to the configuration's SavePrePago property.
    ''' </summary>
    Friend WithEvents CheckEditPrepago As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LayoutControlItem15 As DevExpress.XtraLayout.LayoutControlItem

    ''' <summary>
    ''' Runs its setup only on the first activation. bStart is cleared before anything else, so
    ''' later activations never repeat setup, even if setup throws. Repeating it would add a second
    ''' binding to the same editor property, which WinForms rejects with an exception, and would
    ''' append duplicate enum names to the lists.
    ''' </summary>
    Private Sub xFEC640110_Activated(sender As Object, e As System.EventArgs)


        If bStart = True Then
            bStart = False
            If bEnableEvents = True Then
                bEnableEvents = False

                Me.Cursor = Cursors.WaitCursor
                FormNameBarStaticItem.Caption = Me.Name

                Try
                    GeneralXtraTabControl.SelectedTabPage = ConfiguracionesXtraTabPage

                    'Configuracion
                    Dim ConfigBAL As New CLS_ConfiguracionBAL
                    InterfazConfig = ConfigBAL.LoadConfiguracionInterfase
                    ' When no stored configuration is found, a new default object takes its place,
                    ' so the bindings below always have a source and the save handler writes that
                    ' object.
                    If InterfazConfig Is Nothing Then
                        InterfazConfig = New CLS_ConfiguracionInfo
                    End If

                    ' Each binding ties an editor property to a configuration property by name.
                    ' Edits therefore land in InterfazConfig, the same object that the save
                    ' handler passes to ConfigBAL.Save.
                    SucursalPrefixTextEdit.DataBindings.Add("Text", InterfazConfig, "SucursalPrefix")
                    AutoStartCheckEdit.DataBindings.Add("Checked", InterfazConfig, "AutoStart")
                    AutomaticSendToMailFacturaCheckEdit.DataBindings.Add("Checked", InterfazConfig, "AutomaticSendToMailFactura")
                    AutomaticSendToMailNotaCheckEdit.DataBindings.Add("Checked", InterfazConfig, "AutomaticSendToMailNota")
                    DefaultMailTextEdit.DataBindings.Add("Text", InterfazConfig, "DefaultMail")
                    AutomaticSendToPrinterFacturaCheckEdit.DataBindings.Add("Checked", InterfazConfig, "AutomaticSendToPrinterFactura")
                    PrinterNameFacturaTextEdit.DataBindings.Add("Text", InterfazConfig, "PrinterNameFacturas")
                    NumberOfCopiesFacturaSpinEdit.DataBindings.Add("EditValue", InterfazConfig, "NumberOfCopiesFactura")
                    AttempsSpinEdit.DataBindings.Add("EditValue", InterfazConfig, "Attemps")
                    AutomaticSendToPrinterNotaCheckEdit.DataBindings.Add("Checked", InterfazConfig, "AutomaticSendToPrinterNota")
                    PrinterNameNotasTextEdit.DataBindings.Add("Text", InterfazConfig, "PrinterNameNotas")
                    NumberOfCopiesNotasSpinEdit.DataBindings.Add("EditValue", InterfazConfig, "NumberOfCopiesNotas")
                    InputDirectoryButtonEdit.DataBindings.Add("Text", InterfazConfig, "InputDirectory")
                    OutputDirectoryButtonEdit.DataBindings.Add("Text", InterfazConfig, "OutputDirectory")
                    TempDirectoryButtonEdit.DataBindings.Add("Text", InterfazConfig, "TempDirectory")
                    AutoSaveClientsCheckEdit.DataBindings.Add("Checked", InterfazConfig, "AutoSaveClients")
                    AutoSaveProductsCheckEdit.DataBindings.Add("Checked", InterfazConfig, "AutoSaveProducts")
                    AutoPrintPreInvoiceCheckEdit.DataBindings.Add("Checked", InterfazConfig, "AutoPrintPreInvoice")
                    AutomaticSendToPrinterPagosCheckEdit.DataBindings.Add("Checked", InterfazConfig, "AutomaticSendToPrinterPagos")
                    AutomaticSendToMailPagosCheckEdit.DataBindings.Add("Checked", InterfazConfig, "AutomaticSendToMailPagos")
                    CheckEditPrepago.DataBindings.Add("Checked", InterfazConfig, "SavePrePago")

                    ' These editors start disabled whatever the bound check boxes hold after
                    ' loading.
                    DefaultMailTextEdit.Enabled = False

                    PrinterNameFacturaTextEdit.Enabled = False
                    NumberOfCopiesFacturaSpinEdit.Enabled = False

                    PrinterNameNotasTextEdit.Enabled = False
                    NumberOfCopiesNotasSpinEdit.Enabled = False

                    ' Enum.GetNames returns names ordered by underlying value. An item's index
                    ' equals its enum value only when the values run 0, 1, 2 and so on without
                    ' gaps, and the index assignments below rely on that.
                    For Each EnumText As String In [Enum].GetNames(GetType(CLS_ConfiguracionInfo.eInterfaseType))
                        InterfaseTypeComboBoxEdit.Properties.Items.Add(EnumText)
                    Next

                    For Each EnumText As String In [Enum].GetNames(GetType(CLS_ConfiguracionInfo.eImportProcess))
                        ImportProcessComboBoxEdit.Properties.Items.Add(EnumText)
                    Next

                    For Each EnumText As String In [Enum].GetNames(GetType(CLS_ConfiguracionInfo.eFeedBackProcess))
                        FeedBackProcessComboBoxEdit.Properties.Items.Add(EnumText)
                    Next

                    For Each EnumText As String In [Enum].GetNames(GetType(CLS_ConfiguracionInfo.eEncodingType))
                        ComboBoxEdit1.Properties.Items.Add(EnumText)
                    Next

                    'Asignar el indice de acuerdo a la configuracion leida
                    InterfaseTypeComboBoxEdit.SelectedIndex = CInt(InterfazConfig.InterfaseType)
                    ' Example: with values 0, 1 and 2, a loaded ImportProcess whose value is 2
                    ' selects the third name in the list.
                    ImportProcessComboBoxEdit.SelectedIndex = CInt(InterfazConfig.ImportProcess)
                    FeedBackProcessComboBoxEdit.SelectedIndex = CInt(InterfazConfig.FeedBackProcess)
                    ComboBoxEdit1.SelectedIndex = CInt(InterfazConfig.Encoding)

                    Dim GenericSQLConnBAL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_DatabaseConnection
                    ' Looks up the connection stored under program name InterfaseAlpha and section
                    ' ProcessFacturas. When none exists, a new record carrying those same two keys
                    ' is created, so the control can later save it under them.
                    GenericSQLConn = GenericSQLConnBAL.GetEntityObject("InterfaseAlpha", "ProcessFacturas")
                    If GenericSQLConn Is Nothing Then
                        GenericSQLConn = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo
                        GenericSQLConn.ProgramName = "InterfaseAlpha"
                        GenericSQLConn.ProgramSectionName = "ProcessFacturas"
                    End If
                    ' Hands the record to the user control; the save and validate buttons later
                    ' call the control's Save and ValidateDatabaseConnection.
                    InterfaseCtrL_SQLDatabaseConnectionXtraUserControl.ConnectionInfo = GenericSQLConn

                Catch ex As Exception
                    MessageBox.Show(String.Format("xFEC640010_Activated: {0}", ex.Message))
                Finally
                    ' Clears the program message whether setup succeeded or failed.
                    SetProgramMessage("")

                    ' Restored in Finally, so a failed setup does not lock every other handler
                    ' out.
                    bEnableEvents = True
                    Me.Cursor = Cursors.Default
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves only when FormIsValid returns True; otherwise nothing is written and the form stays
    ''' open. EndCurrentEdit runs first, so validation and saving both come after it.
    ''' </summary>
    Private Sub SaveBarLargeButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        If bEnableEvents = True Then
            bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor

            Try
                EndCurrentEdit()

                If FormIsValid() Then
                    'Proceso alterno de guardado de datos por cada interfase
                    If InterfazConfig.InterfaseType = CLS_ConfiguracionInfo.eInterfaseType.Alpha OrElse
                        InterfazConfig.InterfaseType = CLS_ConfiguracionInfo.eInterfaseType.Zensis OrElse
                        InterfazConfig.InterfaseType = CLS_ConfiguracionInfo.eInterfaseType.GenericMegaMax Then

                        ' The connection control is saved only for the Alpha, Zensis and
                        ' GenericMegaMax interface types; for any other type the stored connection
                        ' is left as it was. It is saved before the configuration, so if it
                        ' throws, the configuration is not saved and the form stays open with the
                        ' error shown.
                        InterfaseCtrL_SQLDatabaseConnectionXtraUserControl.Save()

                    End If

                    'Configuracion
                    Dim ConfigBAL As New CLS_ConfiguracionBAL
                    ConfigBAL.Save(InterfazConfig)

                    MessageBox.Show("Configuración guardada correctamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' Sets OK as the dialog result before closing, so a caller that opened the
                    ' form with ShowDialog can tell that saving succeeded.
                    Me.DialogResult = DialogResult.OK
                    Me.Close()
                End If

            Catch ex As Exception
                ' Any failure in validation or in either save lands here. The form stays open, and
                ' bEnableEvents is restored in Finally so the user can try again.
                MessageBox.Show(String.Format("SaveBarLargeButtonItem_ItemClick: {0}", ex.Message))
            Finally
                SetProgramMessage("")

                bEnableEvents = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Tests the connection held by the user control, which starts as the record assigned during
    ''' activation. A False result and an exception are reported with different messages, and
    ''' neither changes any stored data.
    ''' </summary>
    Private Sub ValidateDatabaseSimpleButton_Click(sender As Object, e As EventArgs)
        If bEnableEvents = True Then
            bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor

            Try
                If InterfaseCtrL_SQLDatabaseConnectionXtraUserControl.ValidateDatabaseConnection Then
                    MessageBox.Show("Conexion validada correctamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("No fue posible realizar la conexión con la base de datos especificada.")
                End If
            Catch ex As Exception
                MessageBox.Show(String.Format("ValidateDatabaseSimpleButton_Click: {0}", ex.Message))
            Finally
                SetProgramMessage("")

                bEnableEvents = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub
End Class
