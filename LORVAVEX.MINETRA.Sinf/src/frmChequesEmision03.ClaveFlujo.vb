' Gives the cheque-issuing form its flow-key editor behaviour, an account-tree menu action and an
' automatic tax fill-in. The editor's double-click, button click and F4 key all call the same help
' routine. Entering and leaving the editor sets and clears a status hint. The menu action loads
' the tree configuration for company 1 into a modal dialog, and leaving the amount field derives
' the tax from a tax-inclusive amount.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports LORVAVEX.MINETRA.WinForms.eBook

Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

Imports System.Data.SqlClient
Imports DevExpress.XtraEditors.DXErrorProvider
Imports LORVAVEX.MINETRA.Core

Partial Public Class frmChequesEmision03
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    Friend WithEvents CantidadPagoTextBox As System.Windows.Forms.TextBox
    Friend WithEvents IVAacreeditableTextBox As System.Windows.Forms.TextBox


#Region "Menu Barra"


    Private Sub AltaCuentaBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs)
        Try
            Dim NoEmpresa As Integer = 1
            Dim objCuentasEbook As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_BookTreeStructCfg()
            Dim objEntCuentasEbook As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_BookTreeStructCfgInfo()

            ' Loads the configuration for company 1 into the entity that is handed to the dialog.
            objEntCuentasEbook = objCuentasEbook.GetEntityObject(NoEmpresa)

            ' Using disposes the dialog once its modal ShowDialog call returns.
            Using dialog As New LORVAVEX.MINETRA.WinForms.eBook.xEBC670010
                dialog.TreeStructCfg = objEntCuentasEbook
                dialog.ShowDialog()
            End Using

        Catch ex As Exception
            ' Any failure while loading or showing the dialog appears in an informational box and
            ' does not leave the click handler.
            MessageBox.Show(ex.Message, "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub


#End Region

    Private Sub ClaveFlujoButtonEdit_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)
        CveFlujo_Help(sender)
    End Sub

    Private Sub ClaveFlujoButtonEdit_ButtonClick(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs)
        CveFlujo_Help(sender)
    End Sub
    Private Sub ClaveFlujoButtonEdit_Enter(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.SetProgramMessage("<F4> Ayuda de Cve Flujo")
    End Sub

    Private Sub ClaveFlujoButtonEdit_Leave(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Clears the F4 hint so it does not stay after focus moves on.
        Me.SetProgramMessage("")

    End Sub
    Private Sub ClaveFlujoButtonEdit_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.F4 Then
            CveFlujo_Help(sender)
        End If
    End Sub

    '
    ' Cantidad Pago
    '

    Private Sub CalculaIvaAcreeditbale_Leave(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Fills the tax only when the field reads zero or is empty (as the detail's clear leaves it), so a value the user typed is kept.
        ' IsNumeric on the amount guards the string-to-number conversion below.
        If Not CantidadPagoTextBox.Text = "" AndAlso (IsNumeric(CantidadPagoTextBox.Text) And Val(IVAacreeditableTextBox.Text) = 0) Then
            ' Treats the amount as including 16 percent tax. For example, 116 gives 116 - 116/1.16
            ' = 116 - 100 = 16.00, rounded to two decimals. The trimmed text is converted to a
            ' number implicitly.
            IVAacreeditableTextBox.Text = Math.Round(CantidadPagoTextBox.Text.ToString.Trim - (CantidadPagoTextBox.Text.ToString.Trim / 1.16), 2)
        End If
    End Sub

End Class
