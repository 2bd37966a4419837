Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.COMPONENT
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

Partial Public Class frmIntrfsDalvatixPolizasSOLDENIA
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

#Region " Enumerations "
    'Indica si los movimientos son cargos/abonos
    Public Enum TipoMovimiento
        Cargo
        Abono
    End Enum
#End Region

    ''' <summary>
    ''' btnProcess leaves the view and process buttons disabled after a completed run, so once the
    ''' product account assignment opened with "P" returns, they are turned back on.
    ''' </summary>
    Private Sub btnAltaCuentaProductos_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAltaCuentaProductos.ItemClick
        Try
            Classes.CLS_MenuOption.Execute_CuentaContable_ClientesProductosProveed("P")
            btnViewInvoices.Enabled = True
            btnViewCancelInvoices.Enabled = True
            btnProcess.Enabled = True
        Catch ex As Exception
            MessageBox.Show("btnAltaCuentaProductos_ItemClick: " & ex.Message)
        End Try
    End Sub

    Private Sub btnAltaDeptoProductos_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAltaDeptoProductos.ItemClick
        Try
            Dim oBookBal As New CLS_Book
            ' Only a positive id opens the product book window. Zero or a negative id shows the
            ' not-found message instead.
            Dim nBookId As Integer = oBookBal.GetId("eProduct")
            If nBookId > 0 Then
                Dim xEBook = New LORVAVEX.MINETRA.WinForms.eBook.xEBC110014 With {.BookId = nBookId, .WindowState = FormWindowState.Normal}
                xEBook.Show()
            Else
                MessageBox.Show("No fue posible encontrar el book: eProduct")
            End If
        Catch ex As Exception
            MessageBox.Show("btnAltaDeptoProductos_ItemClick: " & ex.Message)
        End Try
    End Sub

    Private Sub btnIrFactura_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnIrFactura.ItemClick
        ' The cursor is reset both at the end of the Try and in the Catch, because starting the
        ' external program below can throw.
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim sNameFile As String = ""
            Dim oView As DevExpress.XtraGrid.Views.Grid.GridView = GridView1
            ' GetFocusedDataRow gives Nothing when no grid row has focus, which leads to the
            ' information message instead of launching anything.
            Dim oRow As DataRow = oView.GetFocusedDataRow
            If oRow IsNot Nothing Then
                sNameFile = oRow("FolioNumber").ToString.Trim

                Dim sFileName As String = "eFacturas.exe"

                ' The arguments are the current user's login and password, a fixed code and the
                ' trimmed folio, joined by single spaces in that order.
                Dim sFileParams As String = [GLOBAL].gUsuario.Login & " " & [GLOBAL].gUsuario.Password & " " & "CCB4" & " " & sNameFile

                Dim oProcessInfo = New ProcessStartInfo(sFileName, sFileParams)
                Using oProcess = New Process With {.StartInfo = oProcessInfo}
                    oProcess.Start()
                    ' WaitForExit blocks this form's thread until the external program closes, so
                    ' the wait cursor stays until then.
                    oProcess.WaitForExit()
                End Using
            Else
                MessageBox.Show("No hay ningún registro seleccionado.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Me.Cursor = Cursors.Default
        Catch ex As Exception
            MessageBox.Show("btnIrFactura_ItemClick: " & ex.Message)
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnIrPoliza_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnIrPoliza.ItemClick

    End Sub

    Private Sub btnRptePolizas_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnRptePolizas.ItemClick
        Me.Cursor = Cursors.WaitCursor
        Try
            ' The report is looked up by its key and run by its Id with a second argument of 0. A
            ' failure in either step ends in the Catch, which restores the cursor.
            Dim xoReport As CLS_ReportInfo = (New CLS_ReportBAL).GetReport("cxcPolizasxFecha")

            Dim xvReport = New LORVAVEX.MINETRA.WinForms.eBook.CLS_Report
            xvReport.PerformReport(xoReport.Id, 0)

            Me.Cursor = Cursors.Default

        Catch ex As Exception
            MessageBox.Show("btnRptePolizas_ItemClick: " & ex.Message)
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub PendientesBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnPendientesBarButtonItem.ItemClick
        Try
            ' Errors from opening the pending-entries option are shown prefixed with the handler
            ' name, as in the other handlers here.
            Classes.CLS_MenuOption.Execute_IntefaseDalvatixPolizas_Pend_Cont()
        Catch ex As Exception
            MessageBox.Show("PendientesBarButtonItem_ItemClick: " & ex.Message)
        End Try
    End Sub

End Class
