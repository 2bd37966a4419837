' Handlers frmChequesEmision02 names but lacks (no file of 02 holds them); written after the bodies of the same
' names in frmChequesEmision03.Validaciones/.Botones/.ClaveFlujo, with 02's posting-date panel in place of 03's date input box.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks

Partial Public Class frmChequesEmision02

    ' Last cheque folio (FolChe20) of the chequebook with this key; 0 when there is none or the lookup fails.
    Private Function GetFolSigCheq(ClaveChequera As String) As Integer
        Try
            Dim info As CLS_ChequeraInfo = New CLS_ChequerasBAL().GetChequeraInfo(ClaveChequera)
            Return If(info Is Nothing, 0, info.FolChe20)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ' IVA of the payment as the picked invoice's share: payment * invoice IVA / invoice total.
    Private Sub CalcularIVAAcreditable()
        ' Only a loaded configuration whose flag is not "S" stops the calculation; with no
        ' configuration loaded, the IVA is still computed.
        If ConfigGralInfo IsNot Nothing AndAlso ConfigGralInfo.AfectaIVAenChequesCxP <> "S" Then Exit Sub
        ' totalFactura and ivatotal are set only when an invoice is picked from the help, so a
        ' zero total leaves the IVA field untouched instead of dividing by zero. Example: payment
        ' 500, invoice IVA 160, invoice total 1160 gives 500 * 160 / 1160 = 68.97.
        If totalFactura <> 0 AndAlso IsNumeric(CantidadPagoTextBox.Text) Then
            IVAacreeditableTextBox.Text = Math.Round(CDbl(CantidadPagoTextBox.Text) * ivatotal / totalFactura, 2)
        End If
    End Sub

    Private Sub CantidadPagoTextBox_Leave(sender As Object, e As EventArgs) Handles CantidadPagoTextBox.Leave
        ' As 03: fills the 16% IVA contained in the amount only while the IVA field reads zero.
        If IsNumeric(CantidadPagoTextBox.Text) AndAlso Val(IVAacreeditableTextBox.Text) = 0 AndAlso (ConfigGralInfo Is Nothing OrElse ConfigGralInfo.AfectaIVAenChequesCxP = "S") Then
            ' Example: amount 116 gives 116 - 100 = 16.00, and amount 500 gives 500 - 431.03 =
            ' 68.97. An IVA already set from the picked invoice or typed by hand is kept, because
            ' the field no longer reads zero.
            IVAacreeditableTextBox.Text = Math.Round(CDbl(CantidadPagoTextBox.Text) - CDbl(CantidadPagoTextBox.Text) / 1.16, 2)
        End If
    End Sub

    Private Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        Try
            ' An unbound or empty grid has no focused row to load into the detail fields.
            If GridView.DataSource Is Nothing OrElse GridView.DataRowCount = 0 Then
                MessageBox.Show("No está seleccionado ningún registro para Editar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            ' Aceptar now overwrites the focused row until a clear resets the mode.
            bNewRow = False
            ' S turns DBNull cells into "" and N turns them into 0, so null columns in a saved row
            ' do not throw while the fields are filled.
            Dim r As DataRow = GridView.GetDataRow(GridView.FocusedRowHandle)
            Dim S = Function(c As String) If(IsDBNull(r(c)), "", r(c).ToString)
            Dim N = Function(c As String) If(IsDBNull(r(c)), 0, CDbl(r(c)))
            CveCuentaTextBox.Text = S("CveBen18") : DescripCuentaTextBox.Text = S("DesBen18")
            IdProveedTextBox.Text = S("IdSupplier") : RFCProveedorTextBox.Text = S("RFCSupplier")
            FacturaTextBox.Text = S("NumFactura") : CantidadPagoTextBox.Text = S("CantPagarProv")
            IVAacreeditableTextBox.Text = S("IVAacreditable") : ConceptoDetTextBox.Text = S("ConceptoDet")
            ' The withholdings go into form fields rather than boxes, so they are copied back into
            ' the row on Aceptar unchanged unless Retenciones is used first.
            RetIVA = N("RetIVA") : RetISR = N("RetISR") : Ret4Fletes = N("Ret4Fletes")
            RetIVAxArren = N("RetIVAxArren") : RetISRxArren = N("RetISRxArren")
            MuestraSumaCheque()
        Catch ex As Exception
            MessageBox.Show("Edit_Click:" & ex.Message)
        End Try
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Try
            If GridView.DataSource Is Nothing OrElse GridView.DataRowCount = 0 Then
                MessageBox.Show("No está seleccionado ningún registro para Borrar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            If MessageBox.Show("¿Confirma que desea quitar la partida seleccionada?", "Pregunta", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                ' The clear that follows sets bNewRow back to True, so a pending edit cannot later
                ' overwrite whatever row takes the focus after the deletion.
                GridView.DeleteRow(GridView.FocusedRowHandle)
                btnClear_Click(btnClear, New EventArgs())
                MuestraSumaCheque()
                ' Both assignments belong to the single-line If, so an emptied grid shows 0
                ' instead of the last positive total that MuestraSumaCheque would leave.
                If GridView.RowCount = 0 Then MontoChequeTextBox.Text = "0" : MontoChequeTextBox.Tag = 0
            End If
        Catch ex As Exception
            MessageBox.Show("Delete_Click: " & ex.Message)
        End Try
    End Sub

    ' The cheque amount follows the grid's CantPagarProv sum while it is positive.
    Private Sub MuestraSumaCheque()
        ' SummaryValue is only meaningful while the column keeps the Sum summary set when a
        ' folio's rows are bound.
        Dim sumCheq As Double = GridView.Columns("CantPagarProv").SummaryItem.SummaryValue
        ' Both assignments are under the If, so a zero or negative total keeps the previous amount
        ' and Tag.
        If sumCheq > 0 Then MontoChequeTextBox.Text = sumCheq.ToString("#,0.00") : MontoChequeTextBox.Tag = sumCheq
    End Sub

    Private Sub GridView_DoubleClick(sender As Object, e As EventArgs) Handles GridView.DoubleClick
        btnEdit.PerformClick()
    End Sub

    Private Sub btnRetenciones__Click(sender As Object, e As EventArgs) Handles btnRetenciones_.Click
        ' The line's withholdings come back only on OK; they reach the grid on the next Aceptar.
        Using dlg As New frmChequesRetenciones With {.RetIVA = RetIVA, .RetISR = RetISR, .Ret4Fletes = Ret4Fletes, .RetIVAxArren = RetIVAxArren, .RetISRxArren = RetISRxArren}
            ' Cancelling the dialog leaves all five values as they were.
            If dlg.ShowDialog() = DialogResult.OK Then
                RetIVA = dlg.RetIVA : RetISR = dlg.RetISR : Ret4Fletes = dlg.Ret4Fletes
                RetIVAxArren = dlg.RetIVAxArren : RetISRxArren = dlg.RetISRxArren
            End If
        End Using
    End Sub

    Private Sub TransferenciaBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles TransferenciaBarButtonItem.ItemClick
        Using dlg As New frmChequesTransferencia
            ' The current transfer data goes in, and whatever the dialog holds is taken back
            ' however it was closed, unlike the withholdings dialog.
            dlg.TransferenciaInfo = m_Transferencia
            dlg.ShowDialog()
            m_Transferencia = dlg.TransferenciaInfo
        End Using
    End Sub

    ' Saves the cheque as btnAceptar_ItemClick does (header fields, first grid row, invoice UUID); r is that row.
    Private Function EmiteCheque(ByRef r As DataRow) As Boolean
        ' The chequebook id comes from the box's Tag; when the Tag is missing, blank or "0", it is
        ' looked up by the chequebook key instead.
        Dim cve As String = ChequeraTextBox.Text.Trim
        Dim id As String = If(ChequeraTextBox.Tag Is Nothing, "", ChequeraTextBox.Tag.ToString.Trim)
        If id = "" OrElse id = "0" Then id = New CLS_ChequerasBAL().GetChequeraInfo(cve).Id
        ' Only the first grid row supplies the beneficiary, invoice, IVA and supplier values for
        ' the header; the full detail goes in ChequeDet_DataSet, and ByRef hands this row back to
        ' the caller.
        r = GridView.GetDataRow(0)
        ' The UUID comes from the first unpaid movement whose NumReferencia equals the first row's
        ' invoice number and whose UUIDxml is not empty; with no invoices loaded or no match, an
        ' empty UUID is passed.
        Dim uuid() As DataRow = If(dtMovtos_NoSaldados Is Nothing, Nothing, dtMovtos_NoSaldados.Select(String.Format("NumReferencia = {0} and UUIDxml <> ''", CLng(r("NumFactura")))))
        ' The amount is the displayed cheque amount with its grouping commas removed, so
        ' "1,234.50" is passed as 1234.5.
        Return New CLS_GeneracChequesBAL().EmisionCheque(cve, id, FolioChequePrevioTextBox.Text.Trim, PolizaChequeTextBox.Text.Trim, r("CveBen18"),
            CveBusqueda1TextBox.Text.Trim, LeyendaTextBox.Text.Trim, CLng(r("NumFactura")), Val(MontoChequeTextBox.Text.Replace(",", "")), CDbl(r("IVAacreditable")),
            ReferenciaTextBox.Text.Trim, CInt(r("IdSupplier")), r("RFCSupplier").ToString.Trim, r("DesBen18"), DescripTipoDoctoTextBox.Text.Trim,
            ChequeDet_DataSet, If(chkImprimirLeyenda.Checked, "S", ""), m_Transferencia, m_FolioPolizaParametro,
            If(uuid Is Nothing OrElse uuid.Length = 0, "", uuid(0)("UUIDxml").ToString))
    End Function

    Private Sub PolizaBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles PolizaBarButtonItem.ItemClick
        Cursor = Cursors.WaitCursor
        Try
            If Not FormIsValid() Then Exit Sub
            Dim r As DataRow = Nothing
            If Not EmiteCheque(r) Then MessageBox.Show("Error al grabar.") : Exit Sub
            ' Without a previous folio, the cheque just saved is the last one of "cxpDB00pt18".
            Dim idFolPrev As String = FolioChequePrevioTextBox.Text.Trim
            If idFolPrev = "" OrElse idFolPrev = "0" Then idFolPrev = New CLS_Book().GetLastAssignedDocumentNumber("cxpDB00pt18")
            Using dlg As New frmChequesPrePoliza
                dlg.IdChequeFolioRelacion = idFolPrev
                dlg.CveBusqueda = CveBusqueda1TextBox.Text.Trim
                dlg.NumPoliza = PolizaChequeTextBox.Text.Trim
                dlg.Referencia = ReferenciaTextBox.Text
                ' A null concept in the first row falls back to the text in the concept box.
                dlg.CoceptoDet = If(IsDBNull(r("ConceptoDet")), ConceptoDetTextBox.Text, r("ConceptoDet"))
                dlg.NumReferencia = CLng(r("NumFactura"))
                dlg.ShowDialog()
            End Using
            ' Writing the folio back means a later save from this form passes it to EmisionCheque
            ' as the previous folio.
            FolioChequePrevioTextBox.Text = idFolPrev
        Catch ex As Exception
            MessageBox.Show("PolizaBarButtonItem_ItemClick: " & ex.Message)
        Finally
            ' Finally restores the cursor also on the Exit Sub paths inside the Try.
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub CancelaFechaPolizaSimpleButton_Click(sender As Object, e As EventArgs) Handles CancelaFechaPolizaSimpleButton.Click
        FechaPolizaPanelControl.Visible = False
    End Sub

    ' Saves the cheque and posts it on the date chosen in the panel, then prints the cheque/journal entry.
    Private Sub AceptaFechaPolizaSimpleButton_Click(sender As Object, e As EventArgs) Handles AceptaFechaPolizaSimpleButton.Click
        ' The panel is hidden first, so it closes even when the checks below stop the process.
        FechaPolizaPanelControl.Visible = False
        Cursor = Cursors.WaitCursor
        Try
            If FechaPolizaDateEdit.EditValue Is Nothing OrElse Not FormIsValid() Then
                MessageBox.Show("No se grabó la información.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            Dim fecha As Date = FechaPolizaDateEdit.DateTime
            Dim pv As New CLS_ProjectVariableBAL
            ' The process month and year are project variables; a posting date outside them needs
            ' an extra confirmation.
            Dim mes As Integer = pv.GetProjectVariable("Polizas", "Polizas", "MesProceso").NumeroValue
            Dim anio As Integer = pv.GetProjectVariable("Polizas", "Polizas", "AnioProceso").NumeroValue
            ' AndAlso binds tighter than OrElse, so the process stops when an off-period date is
            ' declined, or when the final confirmation is declined; a date in the period goes
            ' straight to the second question.
            If (fecha.Month <> mes OrElse fecha.Year <> anio) AndAlso MessageBox.Show("Fecha de Póliza es de otro Periodo a Mes y Anio Proceso del Sistema." & vbCrLf & "( Mes: " & mes & " y Anio: " & anio & " ) ¿Desea continuar?",
                                   "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes OrElse
               MessageBox.Show("Se grabará la información y se contabilizará los Documentos de Pago. ¿Desea continuar?", "Información", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                MessageBox.Show("No se llevó a cabo el Proceso.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            ' Chequebook, amount and policy are captured before the save and limpiaValores, and
            ' all later steps use these copies.
            Dim chequera As String = ChequeraTextBox.Text.Trim
            Dim importe As Double = Val(MontoChequeTextBox.Text.Replace(",", ""))
            Dim poliza As String = PolizaChequeTextBox.Text.Trim
            If Not EmiteCheque(Nothing) Then MessageBox.Show("Error al grabar.") : Exit Sub
            limpiaValores()
            Dim chBAL As New CLS_ChequerasBAL
            ' A positive Tag selects the chequebook by key and id; otherwise it is selected by key
            ' alone.
            Dim info As CLS_ChequeraInfo = If(Val(ChequeraTextBox.Tag) > 0, chBAL.GetChequeraInfo(chequera, CInt(ChequeraTextBox.Tag)), chBAL.GetChequeraInfo(chequera))
            ' The next folio is the chequebook's last folio plus one, so 120 gives 121. It is
            ' stored with GrabaFolioCheque only after posting, so an exception in posting jumps to
            ' the Catch and leaves the counter as it was.
            Dim folio As Integer = info.FolChe20 + 1
            Dim conta As New CLS_ImprimeContabilizChequeBAL
            ' The unposted cheques are fetched with the chequebook key, id, amount and policy
            ' number, where Val gives 0 for a blank policy. They are then posted under the new
            ' folio and the chosen date, and the returned number is shown at the end as the
            ' policy.
            Dim numero = conta.ContabilizaCheque(conta.GetChequesSinContabilizarDeChequeraByVal(chequera, info.Id, importe, Val(poliza)), folio, fecha, info.esTransferencia, "", Nothing)
            chBAL.GrabaFolioCheque(folio, chequera, info.Id)
            MessageBox.Show("Documento Contabilizado con éxito." & vbCrLf & "Se procederá la Impresión Documento/Póliza.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' A chequebook with its own report id prints with that report; otherwise the report
            ' keyed "cxpCheque1" is used.
            Dim rep = If(info.idReportCheque > 0, New CLS_ReportBAL().GetReport(info.idReportCheque), New CLS_ReportBAL().GetReport("cxpCheque1"))
            ' The folio is passed twice, then the chequebook id, as the report's parameters.
            Call New WinForms.eBook.CLS_Report().PerformReport(rep.Id, New ArrayList From {folio, folio, info.Id}, 0)
            MessageBox.Show($"Proceso terminado con éxito, Poliza [{numero}].", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' A form opened with a policy folio parameter closes itself after a successful run.
            If FolioPolizaParametro > 0 Then Close()
        Catch ex As Exception
            MessageBox.Show("AceptaFechaPolizaSimpleButton_Click: " & ex.Message)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub
End Class
