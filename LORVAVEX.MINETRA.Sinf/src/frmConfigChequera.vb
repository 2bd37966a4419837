' Keeps three text boxes on a configuration form tied to catalog data: a search key, a ledger
' account and a report id. For each box, double-click or F4 opens a lookup through ayudaF4x_, and
' the chosen row's key goes into Text and a related value into Tag. The help methods post a status
' message, and each box's Leave handler clears it again. KeyPress handlers filter typing. The
' Validating handlers for the account and report boxes look the typed value up through the
' business layer; if it is not found, they empty the box and cancel the focus change.
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.DBPersistenceFactory
Imports System.ComponentModel
Imports LORVAVEX.PROCNASA

Public Class frmConfigChequera

#Region "Métodos"

    ''' <summary>
    ''' Fills the box with the trimmed search key and stores its description in Tag. The box is left
    ''' untouched when ayudaF4x_ returns Nothing. sender is typed Object, so Text and Tag are
    ''' resolved by late binding at run time. Any exception is shown in a message box prefixed with
    ''' the method name.
    ''' </summary>
    Private Sub CveBusqueda_Help(ByVal sender As Object)

        Try
            SetProgramMessage("Obteniendo la ayuda de Claves de Búsqueda.")

            Dim row As DataRow
            row = ayudaF4x_(New CLS_ClaveBusquedaBAL().GetSimpleHelpTable, "", "Ayuda de Claves de Búsqueda", "CveBusqueda", _
                            "Clave", "Descripcion", "Descripcion", "", "", "", "")

            If row IsNot Nothing Then
                sender.Text = row("CveBusqueda").ToString.Trim
                sender.Tag = row("Descripcion")
            End If
        Catch ex As Exception
            MessageBox.Show("CveBusqueda_Help: " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The account list depends on the book id looked up for "eCuentaContable", so that lookup must
    ''' come first. Text gets the trimmed account key, and Tag gets the same key untrimmed.
    ''' </summary>
    Private Sub Cuentas_Help(ByVal sender As Object)

        Try
            SetProgramMessage("Obteniendo la ayuda de Cuentas.")
            Dim catalogo As New CLS_CuentaContableBAL
            Dim lBook As New CLS_Book
            Dim IdBook As Integer = 0
            IdBook = lBook.GetBookId("eCuentaContable")

            Dim row As DataRow
            row = ayudaF4x_(catalogo.GetCuentasNivel8(IdBook), "", "Ayuda de Catálogo de Cuentas", "CveCtaContable", _
                            "Cuenta Contable", "Descripcion", "Descripcion", "", "", "", "")
            If row IsNot Nothing Then
                sender.Text = row("CveCtaContable").ToString.Trim
                sender.Tag = row("CveCtaContable")
            End If

        Catch ex As Exception
            MessageBox.Show("Cuentas_Help: " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Text receives the report Id as text and Tag receives the report name. The table offers Id,
    ''' name, description and type columns for the user to pick from.
    ''' </summary>
    Private Sub Reportes_Help(ByVal sender As Object)

        Try
            SetProgramMessage("Obteniendo la ayuda de los Reportes.")

            Dim lReports As New CLS_ReportBAL
            Dim dt As New DataTable

            Dim row As DataRow
            row = ayudaF4x_(lReports.GetSimpleHelpTable, "", "Ayuda de Claves de Búsqueda", "Id", "Id", _
                            "Nombre", "Nombre", "Descripcion", "Descripción", "TipoReporte", "Tipo")

            If row IsNot Nothing Then
                sender.Text = row("Id").ToString.Trim
                sender.Tag = row("Nombre")
            End If

        Catch ex As Exception
            MessageBox.Show("Reportes_Help: " + ex.Message)
        End Try

    End Sub

#End Region

#Region "CveBusquedaTextBox"
    Private Sub CveBusquedaTextBox_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles CveBusquedaTextBox.DoubleClick
        CveBusqueda_Help(sender)
    End Sub

    Private Sub CveBusquedaTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles CveBusquedaTextBox.KeyDown
        If e.KeyCode = Keys.F4 Then
            CveBusqueda_Help(sender)
        End If
    End Sub

    ''' <summary>
    ''' Every printable character is rejected, so the key cannot be typed and only arrives through
    ''' the help lookup. Control keys such as Backspace still pass.
    ''' </summary>
    Private Sub CveBusquedaTextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles CveBusquedaTextBox.KeyPress
        If Not Char.IsControl(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Clears the status text left by the help lookup when focus leaves the box.
    ''' </summary>
    Private Sub CveBusquedaTextBox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles CveBusquedaTextBox.Leave
        SetProgramMessage("")
    End Sub

#End Region

#Region "CtaContableTextBox"
    Private Sub CtaContableTextBox_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles CtaContableTextBox.DoubleClick
        Cuentas_Help(sender)
    End Sub

    Private Sub CtaContableTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles CtaContableTextBox.KeyDown
        If e.KeyCode = Keys.F4 Then
            Cuentas_Help(sender)
        End If
    End Sub

    Private Sub CtaContableTextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles CtaContableTextBox.KeyPress
        ' Allows only numeric characters and control keys, so a typed account key holds digits
        ' only.
        If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsNumber(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub

    Private Sub CtaContableTextBox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles CtaContableTextBox.Leave
        SetProgramMessage("")
    End Sub

    ''' <summary>
    ''' An empty box skips the lookup, so leaving the account blank is accepted.
    ''' </summary>
    Private Sub CtaContableTextBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles CtaContableTextBox.Validating

        Dim ctaC As String = ""

        If Not String.IsNullOrEmpty(CtaContableTextBox.Text) Then

            ctaC = CtaContableTextBox.Text.ToString().Trim

            Dim lCtaContableBAL As New CLS_CuentaContableBAL
            Dim info As New CLS_CuentaContableInfo
            info = lCtaContableBAL.GetCuentaInfo(ctaC)

            ' An unknown account empties the box and cancels validation, keeping focus here.
            ' Because the text is now empty, the next attempt to leave passes the check.
            If info Is Nothing Then
                MessageBox.Show("Cuenta contable no existe en el Catálogo, favor de verificar.", "", _
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                CtaContableTextBox.Text = ""
                e.Cancel = True
            End If
        End If

    End Sub

#End Region

#Region "IdFormatoChequeTextBox"
    Private Sub IdFormatoChequeTextBox_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles IdFormatoChequeTextBox.DoubleClick
        Reportes_Help(sender)
    End Sub

    Private Sub IdFormatoChequeTextBox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles IdFormatoChequeTextBox.Leave
        SetProgramMessage("")
    End Sub

    Private Sub IdFormatoChequeTextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles IdFormatoChequeTextBox.KeyPress
        If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsNumber(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub

    Private Sub IdFormatoChequeTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles IdFormatoChequeTextBox.KeyDown
        If e.KeyCode = Keys.F4 Then
            Reportes_Help(sender)
        End If
    End Sub

    ''' <summary>
    ''' Same existence check as the account box, but the text must first become an Integer report
    ''' id.
    ''' </summary>
    Private Sub IdFormatoChequeTextBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles IdFormatoChequeTextBox.Validating

        Dim idForm As Integer = 0

        If Not String.IsNullOrEmpty(IdFormatoChequeTextBox.Text) Then

            ' KeyPress lets only digits and control keys through, but pasted text can be anything,
            ' so text that is not a number within Integer range is taken as no report;
            ' CInt rounds any fraction to the nearest even integer, so 2.5 becomes 2.
            Dim valor As Double = 0
            Dim valido As Boolean = Double.TryParse(IdFormatoChequeTextBox.Text.ToString().Trim, valor) _
                AndAlso Math.Round(valor) >= Integer.MinValue AndAlso Math.Round(valor) <= Integer.MaxValue
            ' The bounds test on the rounded value keeps CInt from overflowing. For example, "12"
            ' parses to 12.0, passes, and gives idForm 12.
            If valido Then idForm = CInt(valor)

            Dim lReportsBAL As New CLS_ReportBAL
            Dim rpt As New CLS_ReportInfo
            ' Text that fails the parse skips the database call and is treated like a missing
            ' report, so both cases reach the same message.
            If valido Then
                rpt = lReportsBAL.GetReport(idForm)
            Else
                rpt = Nothing
            End If

            ' For example, "abc" pasted in gives valido False and rpt Nothing, so the box is
            ' emptied and focus stays. A valid id with no matching report ends the same way.
            If rpt Is Nothing Then
                MessageBox.Show("El Reporte no existe en el Sistema, favor de verificar.", "", _
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                IdFormatoChequeTextBox.Text = ""
                e.Cancel = True
            End If
        End If

    End Sub
#End Region

End Class
