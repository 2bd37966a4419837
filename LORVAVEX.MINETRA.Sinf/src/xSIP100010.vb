' Runs a three-step wizard that registers clients with the bank set in the general configuration,
' either as beneficiaries or as depositors. Loading reads that configuration and fills the page
' captions. The first page checks that the bank, the bank reference and the transfer folder are
' set, then loads clients into a grid with check marks. The second page copies the checked rows
' into a table with an IsValid flag. The third page writes a pipe-delimited file of the valid
' rows, keeps a tracking record, sends the file through a request dialog (with a retry after a
' timeout), and shows the result as a master-detail grid. ConfigGralInfo, CheckMarkSelection and
' ResponseInfo carry state from one page to the next, so the pages must run in this order.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataAccess.Sinf
Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.WinForms.Common
Imports DevExpress.Xpo.DB.Exceptions
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Columns
Imports System.IO
Imports System.Data.SqlClient
Imports System.Security.Permissions
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.Data
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Sinf
Imports DevExpress.XtraEditors.Repository
Imports LORVAVEX.MINETRA.SinfCore.Repository
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports System.Text.RegularExpressions
Imports LORVAVEX.MINETRA.SinfCore
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.Funciones

Public Class xSIP100010
#Region "Propiedades"

    ''' <summary>
    ''' Both are created in Load; every later step reads the bank, the bank reference and the folder
    ''' from ConfigGralInfo.
    ''' </summary>
    Private ConfigGralBAL As CLS_ConfigGralBAL
    Private ConfigGralInfo As CLS_GeneralConfigInfo
    ''' <summary>
    ''' Created again each time the welcome page commits; the next page reads it to find the checked
    ''' rows, and an exception is raised there if it is still Nothing.
    ''' </summary>
    Private CheckMarkSelection As Common.GridCheckMarksSelection
    ''' <summary>
    ''' Shared editor for the IsValid column, so the verification grid shows Si, No or Sin definir
    ''' instead of a plain check box.
    ''' </summary>
    Private IsValidRepository As New RepositoryItemCheckEdit

    ''' <summary>
    ''' Filled by PrivemexAltaDepositantes and read later by the request dialog and the response
    ''' grid.
    ''' </summary>
    Private ResponseInfo As CLS_PrivemexRespuestasInfo
    ''' <summary>
    ''' True while the welcome page commit fills the client grid, so the next page cannot be
    ''' validated forward in the meantime.
    ''' </summary>
    Private LoadingData As Boolean = False
    ''' <summary>
    ''' Noun ("Beneficiarios" or "Depositantes") put into captions and messages; it is derived from
    ''' TipoDeAlta in Load.
    ''' </summary>
    Private TipoAlta As String



    ''' <summary>
    ''' Must be set to 'B' or 'D' (either case) before the form loads. With any other value TipoAlta
    ''' stays Nothing, SetupWizard throws, and Load reports the error and skips loading the
    ''' configuration.
    ''' </summary>
    Private _TipoDeAlta As Char
    Public Property TipoDeAlta As Char
        Get
            Return Me._TipoDeAlta
        End Get
        Set(value As Char)
            Me._TipoDeAlta = value
        End Set
    End Property
#End Region

#Region "Eventos de la forma"
    Private Sub xSIP100010_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        Try
            FormNameBarStaticItem.Caption = Name

            ' ToUpper lets a lower-case 'b' or 'd' select the same branch.
            Select Case TipoDeAlta.ToString.ToUpper
                Case "B"
                    TipoAlta = "Beneficiarios"
                Case "D"
                    TipoAlta = "Depositantes"
            End Select

            ' Must run after TipoAlta is set, because SetupWizard calls TipoAlta.ToUpper and
            ' TipoAlta.ToLower.
            SetupWizard()
            ConfigGralBAL = New CLS_ConfigGralBAL
            ConfigGralInfo = New CLS_GeneralConfigInfo
            ' The instance created on the line above is discarded; the welcome page treats a
            ' Nothing result as a failed load.
            ConfigGralInfo = ConfigGralBAL.GetEntityObject()

            IsValidRepository.DisplayValueChecked = "Si"
            ' The grayed text is shown when IsValid is null.
            IsValidRepository.DisplayValueGrayed = "Sin definir"
            IsValidRepository.DisplayValueUnchecked = "No"

        Catch ex As Exception
            MessageBox.Show(String.Format("xSIP100010_Load: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Sub


    Private Sub WelcomeWizardPage1_PageValidating(sender As Object, e As DevExpress.XtraWizard.WizardPageValidatingEventArgs) Handles WelcomeWizardPage1.PageValidating
        Try
            If ConfigGralInfo Is Nothing Then
                MessageBox.Show("No fue posible cargar la configuración.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                e.Valid = False
                Return
            End If

            ' "N/A" counts as an unset bank, the same as Nothing or blank.
            If ConfigGralInfo.CMBanco Is Nothing OrElse _
                String.IsNullOrEmpty(ConfigGralInfo.CMBanco.Trim) OrElse _
                ConfigGralInfo.CMBanco.Trim = "N/A" Then

                MessageBox.Show("No se ha definido el banco en la configuración general.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                e.Valid = False
                Return

            End If

            If ConfigGralInfo.CMRefBancaria Is Nothing OrElse _
                String.IsNullOrEmpty(ConfigGralInfo.CMRefBancaria.Trim) Then

                MessageBox.Show("No se ha definido la referencia bancaria en la configuración general.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                e.Valid = False
                Return

            End If

            If ConfigGralInfo.CMDirectorio Is Nothing OrElse _
                String.IsNullOrEmpty(ConfigGralInfo.CMDirectorio.Trim) Then

                MessageBox.Show("No se ha definido el directorio de transferencia de archivos en la configuración general.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                e.Valid = False
                Return

            End If

            ' Clears the previous grid and columns so that going back and forward again rebuilds
            ' the client list from scratch.
            DataGridControl.DataSource = Nothing
            DataGridView.Columns.Clear()

        Catch ex As Exception
            MessageBox.Show(String.Format("WelcomeWizardPage1_PageValidating: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            e.Valid = False
        End Try
    End Sub

    Private Sub WelcomeWizardPage1_PageCommit(sender As Object, e As System.EventArgs) Handles WelcomeWizardPage1.PageCommit
        ' The wait form is created for each call and closed in Finally, so it is closed on success
        ' and on error alike.
        Dim SplashScreenManager1 As New DevExpress.XtraSplashScreen.SplashScreenManager(Me, GetType(WaitForm1), False, False)
        Try
            SplashScreenManager1.ShowWaitForm()
            SplashScreenManager1.SetWaitFormCaption("Cargando clientes")
            SplashScreenManager1.SetWaitFormDescription("Espere un momento...")
            LoadingData = True

            DataGridView.Columns.Clear()
            SetProgramMessage("Cargando clientes...")

            Dim DepositantesBAL As New CLS_PrivemexDepositantesBAL
            ' The radio group's selected index is passed as the argument to GetTableClients; the
            ' returned table becomes the grid source, and later steps read it back as a DataTable.
            DataGridControl.DataSource = DepositantesBAL.GetTableClients(Me.RadioGroup1.SelectedIndex)
            DataGridView.ShowFindPanel()
            DataGridView.BestFitColumns()

            ' Renames the four known columns. The client table has no IsValid column, so the
            ' grouping part of SetupGridView is skipped here.
            SetupGridView(DataGridView)

            ' CheckMarksSelection
            CheckMarkSelection = New Common.GridCheckMarksSelection(DataGridView)

            ' Finally still runs after this Return, which closes the wait form and resets
            ' LoadingData.
            Return

        Catch ex As Exception
            MessageBox.Show(String.Format("WelcomeWizardPage1_PageCommit: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally

            If SplashScreenManager1.IsSplashFormVisible Then
                SplashScreenManager1.CloseWaitForm()
            End If
            SetProgramMessage(String.Empty)
            LoadingData = False


        End Try
    End Sub

    Private Sub WizardPage1_PageValidating(sender As Object, e As DevExpress.XtraWizard.WizardPageValidatingEventArgs) Handles WizardPage1.PageValidating
        Try
            If e.Direction = DevExpress.XtraWizard.Direction.Forward Then
                ' Only forward moves are checked, so going back is always allowed.
                e.Valid = Not LoadingData

                ' Counts only checked rows that are visible under the current find filter. For
                ' example, with 3 rows checked and a filter that hides all of them, the count is 0
                ' and the page blocks.
                If CheckMark_VisibleSelectedCount(CheckMarkSelection) <= 0 Then
                    MessageBox.Show(String.Format("No hay {0} seleccionados.", TipoAlta.ToLower), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    e.Valid = False
                    Return
                End If

                If e.Valid Then
                    ' Clears the verification grid so the commit that follows rebuilds it from the
                    ' current selection.
                    VerifyGridControl.DataSource = Nothing
                    VerifyGridView.Columns.Clear()
                End If

            End If

        Catch ex As Exception
            MessageBox.Show(String.Format("WizardPage1_PageValidating: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            e.Valid = False
        End Try
    End Sub


    Private Sub WizardPage1_PageCommit(sender As Object, e As System.EventArgs) Handles WizardPage1.PageCommit
        Try
            Dim table As DataTable = DataGridControl.DataSource

            If Not table Is Nothing Then

                Dim cloned As DataTable
                ' Clone copies only the schema; rows are added one by one below, and the extra
                ' IsValid column exists only in the copy.
                cloned = table.Clone
                cloned.Columns.Add("IsValid", GetType(Boolean))


                For x As Integer = 0 To CheckMarkSelection.SelectedCount - 1
                    Dim drv As DataRowView

                    drv = CheckMarkSelection.GetSelectedRow(x)

                    If Not drv Is Nothing Then
                        ' Maps the selected DataRowView back to its position in the source table,
                        ' then to a grid row handle; rows with a negative handle are not copied.
                        Dim index As Integer = table.Rows.IndexOf(drv.Row)
                        Dim rowHandle As Integer = DataGridView.GetRowHandle(index)

                        If rowHandle >= 0 Then
                            Dim newRow As DataRow
                            newRow = cloned.NewRow
                            For Each col As DataColumn In table.Columns
                                newRow(col.ColumnName) = drv.Row(col.ColumnName)
                            Next

                            Dim eList As List(Of String)
                            eList = GetEmailList(drv.Row("Email").ToString)
                            If eList.Count = 1 Then
                                newRow("Email") = eList(0)

                            End If

                            ' Only "Privemex" has validation rules. Any other bank marks every row
                            ' invalid.
                            Select Case ConfigGralInfo.CMBanco
                                Case "Privemex"
                                    ' Validation reads the original row, not the copy with the
                                    ' cleaned Email.
                                    newRow("IsValid") = IsValid_PrivemexAltaDepositante(drv.Row)
                                Case Else
                                    newRow("IsValid") = False
                            End Select

                            If Not cloned Is Nothing Then
                                cloned.Rows.Add(newRow)
                            End If
                        End If

                    End If
                Next

                ' The copy now has IsValid, so SetupGridView groups it by that column with valid
                ' rows first.
                VerifyGridControl.DataSource = cloned
                SetupGridView(VerifyGridView)
                VerifyGridView.BestFitColumns()

                ' The ignore option is reset on every pass. Its panel is shown only when at least
                ' one row has IsValid False or null, because isnull maps null to 0.
                IgnorarCheckEdit.Checked = False
                If cloned.Select("isnull(IsValid, 0) = 0").Length > 0 Then
                    OptionsPanelControl.Visible = True
                Else
                    OptionsPanelControl.Visible = False

                End If

            End If

        Catch ex As Exception
            MessageBox.Show(String.Format("WizardPage2_PageCommit: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub


    ''' <summary>
    ''' Going forward needs a non-empty verification table. With the ignore option off, every row
    ''' must be valid; with it on, at least one row must be valid. For example, with 5 rows of which
    ''' 2 are invalid, the page blocks unless the option is checked, and then the 2 invalid rows are
    ''' dropped when the file is built.
    ''' </summary>
    Private Sub WizardPage2_PageValidating(sender As Object, e As DevExpress.XtraWizard.WizardPageValidatingEventArgs) Handles WizardPage2.PageValidating
        Try
            If e.Direction = DevExpress.XtraWizard.Direction.Forward Then
                Dim table As DataTable = VerifyGridControl.DataSource

                If Not table Is Nothing AndAlso table.Rows.Count > 0 Then
                    If Not IgnorarCheckEdit.Checked Then
                        If table.Select("isnull(IsValid, 0) = 0").Length > 0 Then
                            e.Valid = False
                            MessageBox.Show(String.Format("No todos los datos de los {0} son válidos.", TipoAlta.ToLower), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Return
                        End If
                    Else
                        If table.Select("isnull(IsValid, 0) = 1").Length <= 0 Then
                            e.Valid = False
                            MessageBox.Show(String.Format("No hay {0} seleccionados que sean válidos.", TipoAlta.ToLower), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Return
                        End If
                    End If

                    Dim Result As DialogResult
                    Result = MessageBox.Show(String.Format("¿Dar de alta a los {0} seleccionados?", TipoAlta.ToLower), "Información", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    ' Any answer other than Yes keeps the wizard on this page.
                    If Result <> Windows.Forms.DialogResult.Yes Then
                        e.Valid = False
                        Return
                    End If
                Else
                    e.Valid = False
                    MessageBox.Show(String.Format("No hay {0} seleccionados.", TipoAlta.ToLower), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("WizardPage2_PageValidating: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub WizardPage2_PageCommit(sender As Object, e As System.EventArgs) Handles WizardPage2.PageCommit
        Dim FullFileName As String = String.Empty
        Dim TryAgain As Boolean

        Try
            ' Creando archivo

            Select Case ConfigGralInfo.CMBanco
                Case "Privemex"
                    ' Returns the full path of the file written, or Nothing when no valid rows
                    ' remain.
                    FullFileName = PrivemexAltaDepositantes()
                Case Else
                    MessageBox.Show("El proceso ha fallado no se ha definido un banco en la configuración general.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
            End Select

            If FullFileName Is Nothing OrElse String.IsNullOrEmpty(FullFileName) Then
                MessageBox.Show("No fue posible generar el archivo para la solicitud.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If

            TryAgain = False
            ' Repeats only when the dialog reports a timeout and the user picks Retry. Each pass
            ' sends the same file and ResponseInfo.
            Do
                ' A new dialog is created and disposed on each pass of the loop.
                Using requestForm As New xSIP110010
                ' ResponseInfo is set by PrivemexAltaDepositantes above. The response grid later
                ' reads it too, so it must not be replaced between the file step and the request.
                requestForm.ResponseInfo = Me.ResponseInfo
                requestForm.ConfigGralInfo = Me.ConfigGralInfo
                ' This is the same table that PrivemexAltaDepositantes pruned, so the dialog
                ' receives only the valid rows.
                requestForm.SelectedClients = VerifyGridControl.DataSource
                requestForm.FullFileName = FullFileName
                requestForm.ShowDialog()

                TryAgain = False

                ' The response grid is built when there is no error, and also when the dialog
                ' reports the request as processed despite an error message.
                If requestForm.ErrorMessage Is Nothing OrElse requestForm.WasProcessed Then
                    Select Case ConfigGralInfo.CMBanco
                        Case "Privemex"
                            SetupGridResponsePrivemexResponseAltaDepositantes()
                    End Select
                End If

                If requestForm.ErrorMessage Is Nothing Then
                    MessageBox.Show("Proceso finalizado correctamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else

                    If requestForm.TimeOut Then
                        Dim Result As DialogResult
                        Result = MessageBox.Show(String.Format("Proceso finalizado. {0}", requestForm.ErrorMessage), "Información", MessageBoxButtons.RetryCancel, MessageBoxIcon.Warning)
                        If Result = Windows.Forms.DialogResult.Retry Then
                            TryAgain = True
                        End If
                    Else

                        MessageBox.Show(String.Format("Proceso finalizado. {0}", requestForm.ErrorMessage), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                End If
                End Using
            Loop Until Not TryAgain

        Catch ex As Exception
            MessageBox.Show(String.Format("WizardPage2_PageCommit: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub VerifyGridView_RowStyle(sender As Object, e As DevExpress.XtraGrid.Views.Grid.RowStyleEventArgs) Handles VerifyGridView.RowStyle
        Try
            ' Only data rows, which have non-negative handles, are colored; group rows are left
            ' alone.
            If e.RowHandle >= 0 Then
                Dim IsValid As Boolean = False

                ' A null IsValid is treated as invalid, so those rows are also shown in salmon.
                If Not IsDBNull(VerifyGridView.GetRowCellValue(e.RowHandle, "IsValid")) Then
                    IsValid = VerifyGridView.GetRowCellValue(e.RowHandle, "IsValid")
                End If

                If Not IsValid Then
                    e.Appearance.BackColor = Color.Salmon
                End If


            End If

        Catch ex As Exception
            MessageBox.Show(String.Format("VerifyGridView_RowStyle: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub


#End Region

#Region "Metodos Privados"

    Private Sub SetupWizard()
        Try
            ' The designer captions are format strings whose {0} receives the type noun; the
            ' window title gets it in upper case and the pages in lower case. A caption without a
            ' placeholder is left unchanged.
            Text = String.Format(Text, TipoAlta.ToUpper)

            WelcomeWizardPage1.Text = String.Format(WelcomeWizardPage1.Text, TipoAlta.ToLower)
            WelcomeWizardPage1.IntroductionText = String.Format(WelcomeWizardPage1.IntroductionText, TipoAlta.ToLower)

            WizardPage1.Text = String.Format(WizardPage1.Text, TipoAlta.ToLower)
            WizardPage1.DescriptionText = String.Format(WizardPage1.DescriptionText, TipoAlta.ToLower)

            WizardPage2.Text = String.Format(WizardPage2.Text, TipoAlta.ToLower)
            WizardPage2.DescriptionText = String.Format(WizardPage2.DescriptionText, TipoAlta.ToLower)

            WizardPage3.Text = String.Format(WizardPage3.Text, TipoAlta.ToLower)
            WizardPage3.DescriptionText = String.Format(WizardPage3.DescriptionText, TipoAlta.ToLower)

            IgnorarCheckEdit.Text = String.Format(IgnorarCheckEdit.Text, TipoAlta.ToLower)

        Catch ex As Exception
            ' Puts the method name in front of the message so the message box in Load shows where
            ' the failure happened.
            Throw New Exception(String.Format("SetupWizard: {0}", ex.Message))
        End Try
    End Sub

    Private Sub SetupGridView(GridView As GridView)
        Try
            ' Expects the bound table to have the num_doc, NombreComercial, RazonSocial and Email
            ' fields; both the client table and its copy meet this.
            GridView.Columns("num_doc").Caption = "Folio"
            GridView.Columns("NombreComercial").Caption = "Nombre comercial"
            GridView.Columns("RazonSocial").Caption = "Razón social"
            GridView.Columns("Email").Caption = "Correo electrónico"

            Dim col As GridColumn
            ' ColumnByFieldName returns Nothing when the field is absent, which is how the client
            ' grid skips this block.
            col = GridView.Columns.ColumnByFieldName("IsValid")

            If Not col Is Nothing Then
                ' Groups by validity and sorts descending, so the True group comes before the
                ' False group; the shared editor shows the group values as Si or No.
                col.Group()
                col.SortOrder = ColumnSortOrder.Descending
                col.Caption = "Es válido"
                col.ColumnEdit = IsValidRepository
                GridView.ExpandAllGroups()
            End If

        Catch ex As Exception
            Throw New Exception(String.Format("SetupGridView: {0}", ex.Message))
        End Try
    End Sub

#Region "Funciones generales"
    Private Function GetEmailList(Email As String) As List(Of String)
        Try
            Dim eList As New List(Of String)

            For Each item In Email.Split(";"c)
                If Not String.IsNullOrEmpty(item) Then
                    eList.Add(item)
                End If
            Next

            Return eList

        Catch ex As Exception
            Throw New Exception(String.Format("GetEmailList: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Counts the selected rows whose grid row is visible. Each selected DataRowView is mapped back
    ''' through the source table index to a row handle.
    ''' </summary>
    Private Function CheckMark_VisibleSelectedCount(CheckMark As Common.GridCheckMarksSelection) As Integer
        Try
            Dim rowCount As Integer = 0
            Dim table As DataTable = CheckMark.View.GridControl.DataSource

            For x As Integer = 0 To CheckMark.SelectedCount - 1
                Dim drv As DataRowView

                drv = CheckMark.GetSelectedRow(x)

                If Not drv Is Nothing Then
                    Dim index As Integer = table.Rows.IndexOf(drv.Row)
                    Dim rowHandle As Integer = CheckMark.View.GetRowHandle(index)

                    If CheckMark.View.IsRowVisible(rowHandle) Then
                        rowCount += 1
                    End If
                End If
            Next

            Return rowCount
        Catch ex As Exception
            Throw New Exception(String.Format("CheckMark_VisibleSelectedCount: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Same visibility test as CheckMark_VisibleSelectedCount, but returns the matching rows
    ''' themselves.
    ''' </summary>
    Private Function CheckMark_VisibleSelectedRows(CheckMark As Common.GridCheckMarksSelection) As List(Of DataRowView)
        Try
            Dim _selected As New List(Of DataRowView)
            Dim table As DataTable = CheckMark.View.GridControl.DataSource

            For x As Integer = 0 To CheckMark.SelectedCount - 1
                Dim drv As DataRowView

                drv = CheckMark.GetSelectedRow(x)

                If Not drv Is Nothing Then
                    Dim index As Integer = table.Rows.IndexOf(drv.Row)
                    Dim rowHandle As Integer = CheckMark.View.GetRowHandle(index)

                    If CheckMark.View.IsRowVisible(rowHandle) Then
                        _selected.Add(drv)
                    End If
                End If
            Next

            Return _selected
        Catch ex As Exception
            Throw New Exception(String.Format("CheckMark_VisibleSelectedRows: {0}", ex.Message))
        End Try
    End Function


#End Region

#Region "Funciones con Banco Privemex"
    ''' <summary>
    ''' A row is valid when num_doc is present, above zero and at most 12 characters as text, and
    ''' its first email entry passes CLS_Email.IsValidEmailAddress and is at most 255 characters.
    ''' For example, a num_doc of 1234567890123 has 13 characters and fails.
    ''' </summary>
    Public Function IsValid_PrivemexAltaDepositante(Row As DataRow) As Boolean
        Try
            Dim fieldValue As Object
            fieldValue = Nothing

            ' Validación de NUM_DOC o FOLIO
            fieldValue = Row("num_doc")

            If IsDBNull(fieldValue) OrElse _
                fieldValue Is Nothing OrElse _
                fieldValue <= 0 OrElse _
                fieldValue.ToString.Length > 12 Then

                Return False
            End If

            Dim eList As List(Of String)
            eList = GetEmailList(Row("Email").ToString)

            ' Only the first address is checked; any further entries in the field are not
            ' validated.
            If eList.Count = 0 Then Return False

            If Not CLS_Email.IsValidEmailAddress(eList(0)) Then Return False

            fieldValue = eList(0)
            If IsDBNull(fieldValue) OrElse _
                fieldValue Is Nothing OrElse _
                String.IsNullOrEmpty(fieldValue.trim) OrElse _
                fieldValue.ToString.Length > 255 Then

                Return False
            End If

            Return True

        Catch ex As Exception
            Throw New Exception(String.Format("Verify_PrivemexAltaDepositante: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Writes the request file for the valid rows and creates or updates the tracking record. It
    ''' returns the file's full path, or Nothing when no valid rows remain.
    ''' </summary>
    Private Function PrivemexAltaDepositantes() As String
        Dim SplashScreenManager1 As New DevExpress.XtraSplashScreen.SplashScreenManager(Me, GetType(WaitForm1), False, False)
        Try
            SplashScreenManager1.ShowWaitForm()
            SplashScreenManager1.SetWaitFormCaption("Espere un momento...")
            SplashScreenManager1.SetWaitFormDescription(String.Empty)

            Dim output As New List(Of String)
            ' Files go under CMDirectorio\CMRefBancaria\altadepositantes\entrada, and the folder
            ' is created if it is missing.
            Dim folderName As String = IO.Path.Combine(ConfigGralInfo.CMDirectorio, ConfigGralInfo.CMRefBancaria, "altadepositantes", "entrada")
            If Not IO.Directory.Exists(folderName) Then
                IO.Directory.CreateDirectory(folderName)
            End If


            ':::: CREACION DE NOMBRE DE ARCHIVO
            Dim nameRegex As Regex = New Regex("[^A-Za-z0-9]")
            ' Removes non-alphanumeric characters from a random file name, passes the result to
            ' StringLimit with a length of 8, and converts it to upper case. The file name is then
            ' "ADEP", this text, a yyyyMMddHHmmss timestamp and ".txt".
            Dim StringAux As String = StringLimit(nameRegex.Replace(IO.Path.GetRandomFileName, String.Empty), 8, String.Empty).ToUpper
            Dim filename As String = String.Format("ADEP{0}{1}.txt", StringAux, DateTime.Now.ToString("yyyyMMddHHmmss"))
            Dim fullFileName As String = IO.Path.Combine(folderName, filename)

            ' Obteniendo informacion
            Dim dt As DataTable
            ' This is the verification grid's own table, not a copy, so the removal below also
            ' changes the grid and what the request dialog receives.
            dt = VerifyGridControl.DataSource

            ' Select returns a separate array, so rows can be removed from the table while looping
            ' over it.
            For Each r As DataRow In dt.Select("isnull(IsValid, 0) = 0")
                dt.Rows.Remove(r)
            Next


            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Dim LineCount As Integer = 0

                ' Información a enviar
                For Each itemRow As DataRow In dt.Rows
                    LineCount += 1
                    SplashScreenManager1.SetWaitFormCaption(String.Format("Procesando {0} de {1}", LineCount, dt.Rows.Count))

                    Dim RazonSocial As String
                    Dim NumDoc As Integer
                    Dim Email As String

                    ' Commas are removed first; after the cut to 255 characters, periods are
                    ' removed too. For example, "Ventas, S.A. de C.V." becomes "Ventas SA de CV".
                    RazonSocial = itemRow("RazonSocial").ToString.Replace(",", "")
                    ' num_doc text is converted to Integer here; validation has already required a
                    ' positive value of at most 12 characters.
                    NumDoc = itemRow("num_doc").ToString
                    Email = itemRow("Email").ToString

                    SplashScreenManager1.SetWaitFormDescription(StringLimit(RazonSocial, 25, "..."))

                    If RazonSocial.Length > 255 Then
                        RazonSocial = RazonSocial.Substring(0, 255)
                    End If

                    RazonSocial = RazonSocial.Replace(".", "")

                    Dim NewRow As String = String.Format("{0}|{1}|{2}", RazonSocial.Trim, NumDoc, Email.Trim)
                    Email = GetEmailList(Email)(0)


                    output.Add(NewRow)
                Next

                ' crear solicitud
                Dim ResponseBAL As CLS_PrivemexRespuestasBAL
                ResponseBAL = New CLS_PrivemexRespuestasBAL
                ResponseInfo = New CLS_PrivemexRespuestasInfo

                ' The tracking record is keyed by the file name without its extension and the
                ' extension without the dot.
                ResponseInfo.NombreArchivo = IO.Path.GetFileNameWithoutExtension(fullFileName)
                ResponseInfo.ExtensionArchivo = Path.GetExtension(fullFileName).Replace(".", String.Empty)

                Dim ResponseList As List(Of CLS_PrivemexRespuestasInfo)
                ' When a record with that name already exists, the first match is used in place of
                ' the new object before saving.
                ResponseList = ResponseBAL.FindResponse(ResponseInfo, False)
                If ResponseList.Count > 0 Then
                    ResponseInfo = ResponseList(0)
                End If

                ' Save must return a positive Id. Any other value is treated as a failure in the
                ' block below, and no file is written.
                ResponseInfo.Id = ResponseBAL.Save(ResponseInfo)
                ' If writing the file fails, the tracking record is deleted and ResponseInfo is
                ' cleared, so no record is left for a file that does not exist.
                Try
                    If ResponseInfo.Id <= 0 Then
                        Throw New Exception("No se pudo crear el registro en la base de datos para dar seguimiento a la respuesta.")
                    End If

                    ' An existing file with the same name is deleted and rewritten.
                    If IO.File.Exists(fullFileName) Then
                        IO.File.Delete(fullFileName)
                    End If
                    IO.File.WriteAllLines(fullFileName, output.ToArray)

                    ' Borrar el ultimo salto de línea.

                    Dim allText As String = IO.File.ReadAllText(fullFileName)
                    allText = System.Text.RegularExpressions.Regex.Replace(allText, "\r?\n$", "")
                    IO.File.WriteAllText(fullFileName, allText)

                    Return fullFileName

                Catch ex As Exception
                    If Not ResponseInfo Is Nothing AndAlso ResponseInfo.Id > 0 Then
                        ResponseBAL.Delete(ResponseInfo.Id)
                        ResponseInfo = Nothing
                    End If

                    Throw New Exception(String.Format("No fue posible crear el archivo para dar de alta a los {1}. Error: {0}", ex.Message, TipoAlta.ToLower))

                End Try

            End If

            ' Reached only when no valid rows remain; the caller then reports that no file was
            ' produced.
            Return Nothing

        Catch ex As Exception
            Throw New Exception(String.Format("PrivemexAltaDepositantes: {0}", ex.Message))
        Finally
            ' Closes the wait form on every path, including when the inner block throws.
            If SplashScreenManager1.IsSplashFormVisible Then
                SplashScreenManager1.CloseWaitForm()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds a two-table DataSet with the tracking record as master and the client results for its
    ''' ResponseId as detail, linked by a relation on ResponseId, and binds it to the response grid.
    ''' </summary>
    Private Sub SetupGridResponsePrivemexResponseAltaDepositantes()
        Try
            Dim ResponseBAL As New CLS_PrivemexRespuestasBAL
            Dim ResponseRow As DataRow
            ResponseRow = ResponseBAL.GetEntityRow(ResponseInfo)
            Dim ResponseTable As DataTable
            ResponseTable = ResponseRow.Table

            ' The row from GetEntityRow is added to its own table so that the master table has one
            ' row to show.
            ResponseTable.Rows.Add(ResponseRow)

            Dim DepositantesBAL As New CLS_PrivemexDepositantesBAL
            Dim DepositantesTable As DataTable
            DepositantesTable = DepositantesBAL.GetDepositantes(ResponseInfo.ResponseId)

            Dim ResponseDataSet As New DataSet("Alta depositantes")

            ResponseTable.TableName = "Respuesta"
            DepositantesTable.TableName = "Depositantes"

            ' A DataTable can belong to only one DataSet, so both tables must be new on each call;
            ' they are, because they are fetched again every time.
            ResponseDataSet.Tables.Add(ResponseTable)
            ResponseDataSet.Tables.Add(DepositantesTable)

            ' Propiedades de las columnas en ambas tablas deben tener el mismo valor
            Dim MasterCol As DataColumn
            Dim ChildCol As DataColumn
            MasterCol = ResponseTable.Columns("ResponseId")
            ChildCol = DepositantesTable.Columns("ResponseId")

            ' The two ResponseId columns must have the same data type, or adding the relation
            ' throws.
            Dim Relation As New DataRelation("Level1", MasterCol, ChildCol)
            ResponseDataSet.Relations.Add(Relation)

            ' The grid is bound to the master table, which now belongs to the DataSet, so the
            ' relation can supply detail rows.
            ResponseGridControl.DataSource = ResponseTable
            ResponseGridView.BestFitColumns()
            ResponseGridView.Columns.Item("ResponseId").Group()
            ResponseGridView.ExpandAllGroups()
            ResponseGridView.Columns.Item("Codigo").Visible = False

            ResponseGridView.Columns.Item("Validos").Caption = "Válidos"
            ResponseGridView.Columns.Item("Invalidos").Caption = "Inválidos"

            ' Detalle
            ResponseDetailGridView.ViewCaption = "Alta " & Me.TipoAlta.ToLower
            ' The detail view's columns are built from the relation's child table, so the column
            ' names used below must exist in the GetDepositantes result.
            ResponseDetailGridView.PopulateColumns(Relation.ChildTable)
            ResponseDetailGridView.BestFitColumns()
            ResponseDetailGridView.OptionsView.ShowGroupedColumns = False

            ' Groups the detail rows by result message, which is shown under the caption "Estado".
            ResponseDetailGridView.Columns.Item("Mensaje").Group()
            ResponseDetailGridView.ExpandAllGroups()

            ResponseDetailGridView.Columns.Item("NUM_DOC").Visible = False
            ResponseDetailGridView.Columns.Item("ResponseId").Visible = False
            ResponseDetailGridView.Columns.Item("Codigo").Visible = False
            ResponseDetailGridView.Columns.Item("ClientId").Caption = "Cliente ID"
            ResponseDetailGridView.Columns.Item("Mensaje").Caption = "Estado"

            ' Data row handles run from 0 to DataRowCount - 1, so every master row is expanded to
            ' show its details.
            For x As Integer = 0 To ResponseGridView.DataRowCount - 1
                ResponseGridView.ExpandMasterRow(x)
            Next

        Catch ex As Exception
            ' Puts the method name in front of the message; WizardPage2_PageCommit catches it and
            ' shows it.
            Throw New Exception(String.Format("SetupGridPrivemexResponseAltaDepositantes: {0}", ex.Message))
        End Try
    End Sub
#End Region

#End Region

End Class
