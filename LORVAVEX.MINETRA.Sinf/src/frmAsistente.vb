' Runs a setup wizard whose pages host an embedded client control, two instances of one control
' type told apart by TipoDeAlta C and P, an account tree control, an opening entry import and,
' when the eFact_GralConfig book exists, the CxCContabilizaAutomatica flag. Each PageValidating
' handler acts only on forward moves. It commits the work of the page being left and builds or
' loads the control for a later page. Any exception sets e.Valid to False so the wizard stays put.
' Load must run GetDalvatixInformation before any page handler, because IsDalvatixInstalled
' decides whether the tree control is loaded after page 2 or after page 5. Every flag write opens
' document 1 of the book and edits the first row of its header table.
Imports System.Windows.Forms
Imports DevExpress.XtraEditors
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.Data
Imports LORVAVEX.MINETRA.CoreFoundation.Message
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.Sinf.Classes
Imports LORVAVEX.MINETRA.WinForms.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks

''' <summary>
''' The inherited ProgramMessageBarStaticItem is shared with the client and tree controls below, so
''' they all use the same status bar item.
''' </summary>
Public Class frmAsistente
    Inherits eBookGeneralRibbonForm

#Region "PrivateMembers"
#End Region
#Region "Properties"
#End Region

    ''' <summary>
    ''' GetDalvatixInformation runs first so pages 5 and 6 are hidden before anything else loads.
    ''' Any exception in these steps shows a message and closes the form.
    ''' </summary>
    Private Sub frmAsistente_Load(ByVal sender As Object, _
                                   ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            FormNameBarStaticItem.Caption = "frmAsistente"
            GetDalvatixInformation()
            ' The return value of GetContabilizaAutomatico is ignored, because it does its work by
            ' setting EstatusComboBoxEdit. LoadClientControl rethrows its errors, so a failure
            ' there is caught below and closes the form.
            GetContabilizaAutomatico()
            LoadClientControl()
        Catch ex As Exception
            MessageBox.Show("frmAsistente_Load: " & ex.Message)
            Me.Dispose()
            Me.Close()
        End Try

    End Sub

    Private Sub CuentasSimpleButton_Click(sender As Object, e As EventArgs)
        Try
            Dim treeStructCfg As CLS_BookTreeStructCfgInfo
            ' Gets or creates the tree configuration. A result of Nothing only shows a message,
            ' and no editor opens.
            treeStructCfg = (New CLS_CuentaContableBAL).GetOrCreateCuentaContableTreeConfig()
            If Not treeStructCfg Is Nothing Then
                Dim frm As New LORVAVEX.MINETRA.WinForms.eBook.xEBC670010
                ' The configuration is assigned before ShowDialog so the modal editor opens on
                ' this tree.
                frm.TreeStructCfg = treeStructCfg
                frm.ShowDialog()
            Else
                MessageBox.Show("No encuentro Árbol de Catálogo de Cuentas.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show("CuentasSimpleButton_Click: " & ex.Message)
        End Try
    End Sub

    Private Sub ImportacionSimpleButton_Click(sender As Object, e As EventArgs)
        Try
            CLS_MenuOption.Execute_PolizaApertura()

        Catch ex As Exception
            MessageBox.Show("ImportacionSimpleButton_Click: " & ex.Message)
        End Try
    End Sub

    Private Sub ActivarSimpleButton_Click(sender As Object, e As EventArgs)
        Try

            Dim bookInfo As EntityObjects.CLS_BookInfo
            ' The book is looked up by name, and Nothing is checked before a document is built
            ' from it.
            bookInfo = New BusinessLayer.CLS_Book().GetBook("eFact_GralConfig")
            If bookInfo Is Nothing Then
                MessageBox.Show("No se encontró book de @Dalvatix, favor de verificar.")
                Exit Sub
            End If
            Dim BookDocument As New CLS_Book_Document(bookInfo)
            ' SetNumDocto(1) selects document number 1. The flag lives in the first row of dtEnc,
            ' so an empty table leaves nothing to write or save.
            BookDocument.SetNumDocto(1)
            If BookDocument.dtEnc.Rows.Count > 0 Then
                ' Writes an empty string, unlike the 1 and 0 written by the two buttons below, and
                ' shows no confirmation.
                BookDocument.dtEnc.Rows(0)("CxCContabilizaAutomatica") = ""
                BookDocument.Save()
            End If

        Catch ex As Exception
            MessageBox.Show("ActivarSimpleButton_Click: " & ex.Message)
        End Try
    End Sub

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        Try

            Dim bookInfo As EntityObjects.CLS_BookInfo
            bookInfo = New BusinessLayer.CLS_Book().GetBook("eFact_GralConfig")
            If bookInfo Is Nothing Then
                MessageBox.Show("No se encontró book de Sistema @Dalvatix, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            Dim BookDocument As New CLS_Book_Document(bookInfo)
            BookDocument.SetNumDocto(1)
            If BookDocument.dtEnc.Rows.Count > 0 Then
                ' Stores 1. Page 6 stores the combo index in the same column, so this matches
                ' combo index 1.
                BookDocument.dtEnc.Rows(0)("CxCContabilizaAutomatica") = 1
                BookDocument.Save()
                MessageBox.Show("Información grabada correctamente, en @Dalvatix.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            MessageBox.Show("ActivarSimpleButton_Click: " & ex.Message)
        End Try
    End Sub

    Private Sub SimpleButton2_Click(sender As Object, e As EventArgs) Handles SimpleButton2.Click
        Try

            Dim bookInfo As EntityObjects.CLS_BookInfo
            bookInfo = New BusinessLayer.CLS_Book().GetBook("eFact_GralConfig")
            If bookInfo Is Nothing Then
                MessageBox.Show("No se encontró book de Sistema @Dalvatix, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            Dim BookDocument As New CLS_Book_Document(bookInfo)
            BookDocument.SetNumDocto(1)
            If BookDocument.dtEnc.Rows.Count > 0 Then
                ' Stores 0, the same value GetContabilizaAutomatico falls back to when the column
                ' is DBNull or there is no row.
                BookDocument.dtEnc.Rows(0)("CxCContabilizaAutomatica") = 0
                BookDocument.Save()
                MessageBox.Show("Información grabada correctamente, en @Dalvatix.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            MessageBox.Show("DesctivarSimpleButton_Click: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Wizard order is Welcome, 1, 2, 5, 3, 6, 4, Completion. This page is shown only when the
    ''' eFact_GralConfig book exists (see GetDalvatixInformation).
    ''' </summary>
    Private Sub WizardPage6_PageValidating(sender As Object, e As DevExpress.XtraWizard.WizardPageValidatingEventArgs) Handles WizardPage6.PageValidating
        If e.Direction = DevExpress.XtraWizard.Direction.Forward Then
            Try

                ' The combo index is used directly as the stored value: index 0 writes 0 and index
                ' 1 writes 1.
                Dim selectedValue As Integer = EstatusComboBoxEdit.SelectedIndex

                ' Writes only for index 1, or for index 0 when the text is not empty. With index
                ' -1 (no selection) or index 0 and empty text, the write is skipped and the wizard
                ' moves on.
                If ((Not String.IsNullOrEmpty(EstatusComboBoxEdit.Text) AndAlso selectedValue = 0) Or (selectedValue = 1)) Then
                    Dim bookInfo As EntityObjects.CLS_BookInfo
                    bookInfo = New BusinessLayer.CLS_Book().GetBook("eFact_GralConfig")
                    Dim BookDocument As New CLS_Book_Document(bookInfo)
                    BookDocument.SetNumDocto(1)
                    If BookDocument.dtEnc.Rows.Count > 0 Then
                        BookDocument.dtEnc.Rows(0)("CxCContabilizaAutomatica") = selectedValue
                        BookDocument.Save()
                    End If
                End If
            Catch ex As Exception
                ' Setting e.Valid to False keeps the wizard on this page after a failed read or
                ' save.
                e.Valid = False
                MessageBox.Show(ex.Message)
            End Try
        End If
    End Sub

    Private Sub WizardPage4_PageValidating(sender As Object, e As DevExpress.XtraWizard.WizardPageValidatingEventArgs) Handles WizardPage4.PageValidating
        If e.Direction = DevExpress.XtraWizard.Direction.Forward Then
            Try
                ' The import runs only if a file path was entered, so an empty box lets the user
                ' pass this page without importing.
                If Not String.IsNullOrEmpty(CtrL_PolizaApertura1.ImportacionXLSButtonEdit.Text) Then

                    ' Any import error lands in the catch below and blocks the forward move.
                    CtrL_PolizaApertura1.btnExcelImportar()
                End If
            Catch ex As Exception
                e.Valid = False
                MessageBox.Show(ex.Message, "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' This is set once during Load. WizardPage2_PageValidating reads it to decide whether to load
    ''' the tree control early.
    ''' </summary>
    Private IsDalvatixInstalled As Boolean = False
    ''' <summary>
    ''' A failed check only shows a message. IsDalvatixInstalled stays False, but the pages stay
    ''' visible.
    ''' </summary>
    Private Sub GetDalvatixInformation()
        Try
            Dim verifyDalvatix As New BusinessLayer.CLS_Book
            ' This is True only if a book named eFact_GralConfig exists.
            IsDalvatixInstalled = verifyDalvatix.ChkifBookExists("eFact_GralConfig")
            If Not IsDalvatixInstalled Then
                WizardPage5.Visible = False
                WizardPage6.Visible = False
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub
    Private Function GetContabilizaAutomatico() As Integer
        Dim bookInfo As EntityObjects.CLS_BookInfo
        ' Defaults to 0, so a missing row or a DBNull value selects combo index 0. For example, a
        ' stored 1 selects index 1.
        Dim ContabilizaAuto As Integer
        bookInfo = New BusinessLayer.CLS_Book().GetBook("eFact_GralConfig")
        If Not bookInfo Is Nothing Then
            Dim DalvatixBook As New CLS_Book_Document(bookInfo)
            DalvatixBook.SetNumDocto(1)
            If DalvatixBook.dtEnc.Rows.Count > 0 AndAlso Not IsDBNull(DalvatixBook.dtEnc.Rows(0)("CxCContabilizaAutomatica")) Then
                ContabilizaAuto = CInt(DalvatixBook.dtEnc.Rows(0)("CxCContabilizaAutomatica"))
            End If
            ' Runs whenever the book exists, even with no row, so in that case the combo shows
            ' either 0 or the stored value. Without the book the combo is left untouched.
            EstatusComboBoxEdit.SelectedIndex = ContabilizaAuto
        End If
    End Function

    Private Sub LoadClientControl()
        Try
            Dim bookIntegradorInfo As EntityObjects.InternalBooks.CLS_IntegradorConfigInfo
            ' Gets or creates the default integrator configuration. Its Id ties the client control
            ' to that configuration.
            bookIntegradorInfo = (New DefaultBooks.Client).GetOrCreateDefaultIntegrador()
            If Not bookIntegradorInfo Is Nothing Then
                With CtrL_SeguimientoEmpresas1
                    .idConfigIntegrador = bookIntegradorInfo.Id

                    ' The config Id and the shared status bar item are both set before LoadControl
                    ' is called.
                    .ProgramMessageBarStaticItem = Me.ProgramMessageBarStaticItem
                    .LoadControl()
                End With
                ' Lets pending window messages, such as repaints, be processed before Load goes
                ' on.
                Application.DoEvents()
            Else
                ' A missing integrator only shows a message and returns. Unlike an exception, it
                ' leaves the form open.
                MessageBox.Show("No encuentro Integrador de Clientes.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

        Catch ex As Exception
            ' Rethrows with only the message, so the catch in Load reports it and closes the form.
            Throw New Exception(ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' The four client buttons just forward to the embedded control and have no Try block, unlike
    ''' the tree buttons further down.
    ''' </summary>
    Private Sub AddSimpleButton_Click(sender As Object, e As EventArgs) Handles AddSimpleButton.Click
        CtrL_SeguimientoEmpresas1.AddClient()
    End Sub

    Private Sub EditSimpleButton_Click(sender As Object, e As EventArgs) Handles EditSimpleButton.Click
        CtrL_SeguimientoEmpresas1.EditClient()
    End Sub

    Private Sub DeleteSimpleButton_Click(sender As Object, e As EventArgs) Handles DeleteSimpleButton.Click
        CtrL_SeguimientoEmpresas1.DeleteClient()
    End Sub

    Private Sub SearchSimpleButton_Click(sender As Object, e As EventArgs) Handles SearchSimpleButton.Click
        CtrL_SeguimientoEmpresas1.SearchClient()
    End Sub

    ''' <summary>
    ''' Both fields hold the same control type. TipoDeAlta C or P tells apart the instance shown on
    ''' page 2 from the one shown on page 5.
    ''' </summary>
    Private CtrL_ClientesCtaAltaAutomatica1 As CTRL_ClientesCtaAltaAutomatica

    Private CtrL_ProductosCtaAltaAutomatica1 As CTRL_ClientesCtaAltaAutomatica


    Private Sub WizardPage1_PageValidating(sender As Object, e As DevExpress.XtraWizard.WizardPageValidatingEventArgs) Handles WizardPage1.PageValidating
        If e.Direction = DevExpress.XtraWizard.Direction.Forward Then
            Try

                ' Each forward pass from page 1 disposes the previous instance and builds a new
                ' one. Controls.Clear only removes a control from the page and does not dispose
                ' it.
                If CtrL_ClientesCtaAltaAutomatica1 IsNot Nothing Then
                    CtrL_ClientesCtaAltaAutomatica1.Dispose()
                End If
                CtrL_ClientesCtaAltaAutomatica1 = New CTRL_ClientesCtaAltaAutomatica
                With CtrL_ClientesCtaAltaAutomatica1
                    .Dock = DockStyle.Fill
                    .TipoDeAlta = "C"
                End With
                Me.WizardPage2.Controls.Clear()
                Me.WizardPage2.Controls.Add(CtrL_ClientesCtaAltaAutomatica1)
                ' LoadControl runs only after TipoDeAlta is set and the control is on page 2.
                CtrL_ClientesCtaAltaAutomatica1.LoadControl()
            Catch ex As Exception
                ' No message is shown here, unlike on the other pages; the wizard simply stays on
                ' page 1.
                e.Valid = False
            End Try
        End If
    End Sub

    Private Sub WizardPage2_PageValidating(sender As Object, e As DevExpress.XtraWizard.WizardPageValidatingEventArgs) Handles WizardPage2.PageValidating
        If e.Direction = DevExpress.XtraWizard.Direction.Forward Then
            Try
                ' Saves the page 2 control first. If Save throws, the products control is not
                ' rebuilt and the wizard stays on page 2.
                CtrL_ClientesCtaAltaAutomatica1.Save()

                If CtrL_ProductosCtaAltaAutomatica1 IsNot Nothing Then
                    CtrL_ProductosCtaAltaAutomatica1.Dispose()
                End If
                ' Follows the same dispose-and-rebuild pattern as page 1, but with TipoDeAlta P,
                ' and hosts the new control on page 5.
                CtrL_ProductosCtaAltaAutomatica1 = New CTRL_ClientesCtaAltaAutomatica
                With CtrL_ProductosCtaAltaAutomatica1
                    .Dock = DockStyle.Fill
                    .TipoDeAlta = "P"
                End With
                Me.WizardPage5.Controls.Clear()
                Me.WizardPage5.Controls.Add(CtrL_ProductosCtaAltaAutomatica1)
                CtrL_ProductosCtaAltaAutomatica1.LoadControl()
                ' When IsDalvatixInstalled is False, page 5 is hidden, so the tree control is
                ' loaded here instead of in WizardPage5_PageValidating.
                If Not IsDalvatixInstalled Then
                    LoadOrganiGramaControl()
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                e.Valid = False
            End Try
        End If
    End Sub

    Private Sub WizardPage5_PageValidating(sender As Object, e As DevExpress.XtraWizard.WizardPageValidatingEventArgs) Handles WizardPage5.PageValidating
        If e.Direction = DevExpress.XtraWizard.Direction.Forward Then
            Try
                ' Saves the products control, then loads the tree control for the following page.
                CtrL_ProductosCtaAltaAutomatica1.Save()

                LoadOrganiGramaControl()

            Catch ex As Exception
                MessageBox.Show(ex.Message)
                e.Valid = False
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Gets or creates the account tree configuration. It hands that configuration, the status bar
    ''' item and the form's own Add/Edit/Delete buttons to the tree control before loading it. It
    ''' runs again on each forward pass that reaches it.
    ''' </summary>
    Private Sub LoadOrganiGramaControl()
        Dim treeStructCfg As CLS_BookTreeStructCfgInfo
        treeStructCfg = (New CLS_CuentaContableBAL).GetOrCreateCuentaContableTreeConfig()
        With Me.CtrL_Organigrama1
            .TreeStructCfg = treeStructCfg
            .ProgramMessageBarStaticItem = Me.ProgramMessageBarStaticItem
            .AddNewBarButtonItem = Me.AddCSimpleButton
            .EditBarButtonItem = Me.EditCSimpleButton
            .DeleteBarButtonItem = Me.DeleteCSimpleButton
            .LoadControl()
        End With
    End Sub


    ''' <summary>
    ''' Each tree button wraps its call in Try, so a failed operation shows a message instead of
    ''' leaving the handler.
    ''' </summary>
    Private Sub AddCSimpleButton_Click(sender As Object, e As EventArgs) Handles AddCSimpleButton.Click
        Try
            Me.CtrL_Organigrama1.Add()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub EditCSimpleButton_Click(sender As Object, e As EventArgs) Handles EditCSimpleButton.Click
        Try
            Me.CtrL_Organigrama1.Edit()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub DeleteCSimpleButton_Click(sender As Object, e As EventArgs) Handles DeleteCSimpleButton.Click
        Try
            Me.CtrL_Organigrama1.Delete()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub SearchCSimpleButton_Click(sender As Object, e As EventArgs) Handles SearchCSimpleButton.Click
        Try
            ' Search calls the control's item-click handler directly, because no search button is
            ' handed to the control in LoadOrganiGramaControl.
            Me.CtrL_Organigrama1.SearchBarButtonItem_ItemClick()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub WizardPage3_PageValidating(sender As Object, e As DevExpress.XtraWizard.WizardPageValidatingEventArgs) Handles WizardPage3.PageValidating
        If e.Direction = DevExpress.XtraWizard.Direction.Forward Then
            Try
                ' Saves the tree control. If the save fails, the wizard stays on page 3.
                CtrL_Organigrama1.Save()

            Catch ex As Exception
                MessageBox.Show(ex.Message, "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
                e.Valid = False
            End Try
        End If
    End Sub

End Class
