' Manages the detail panel of a cheque-issuing form. One payment line (beneficiary account,
' invoice, amount, VAT, retentions) is validated, then either added to the grid's DataTable or
' written back into the focused row. The shared bNewRow flag picks between adding and updating:
' btnClear_Click sets it True and btnEdit_Click sets it False. Adding, editing and deleting lines
' can also refresh the cheque amount from the grid's CantPagarProv summary. Issuing takes header
' fields plus the first grid row, passes the whole detail set to
' CLS_GeneracChequesBAL.EmisionCheque, and then opens the pre-poliza dialog. Retention values live
' in form fields and go to and from a retentions dialog.
#Region "Imports"

Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.WinForms.eBook
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer

Imports LORVAVEX.MINETRA.Sinf.Functions
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid
Imports DevExpress.XtraEditors
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks

#End Region

Partial Public Class frmChequesEmision03
    Inherits WinForms.eBookGeneralRibbonForm


#Region "CveCuentaTextBox"

    Private Sub IVAacreeditableTextBox_KeyPress(sender As Object, e As KeyPressEventArgs)

    End Sub

    ''' <summary>
    ''' Setting Cancel keeps focus in the VAT box, so the user cannot leave it until
    ''' IVAacreeditableTextBox_Valida returns True.
    ''' </summary>
    Private Sub IVAacreeditableTextBox_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If Not IVAacreeditableTextBox_Valida() Then
            e.Cancel = True
        End If

    End Sub


    ''' <summary>
    ''' After the VAT box, focus jumps straight to the accept button, the last step of entering a
    ''' line.
    ''' </summary>
    Private Sub IVAacreeditableTextBox_Leave(sender As Object, e As EventArgs)
        btnAceptt.Focus()
    End Sub

#End Region


    ''' <summary>
    ''' Only digits and control keys such as Backspace get through; every other key is swallowed by
    ''' marking it handled. Char.IsNumber also admits other Unicode numeric characters.
    ''' </summary>
    Private Sub PolizaChequeTextBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles PolizaChequeTextBox.KeyPress
        If Not (Char.IsControl(e.KeyChar) Or Char.IsNumber(e.KeyChar)) Then
            e.Handled = True
        End If
    End Sub


#Region "Private Function ValidaPartida() As Boolean"

    ''' <summary>
    ''' Blank invoice and VAT are first set to "0", so the all-fields check can only fail on an
    ''' empty account or amount. The four field validators then run in order and stop at the first
    ''' failure. A new line is also rejected when its account and invoice pair is already in the
    ''' grid. Any exception is shown and returns False.
    ''' </summary>
    Private Function ValidaPartida() As Boolean
        Dim ds As DataTable
        Try

            ' Because these defaults are filled in first, an empty invoice or VAT never produces
            ' the "all fields" message.
            If Me.FacturaTextBox.Text = "" Then Me.FacturaTextBox.Text = "0"
            If Me.IVAacreeditableTextBox.Text = "" Then Me.IVAacreeditableTextBox.Text = "0"

            If CveCuentaTextBox.Text = "" Or CantidadPagoTextBox.Text = "" Or IVAacreeditableTextBox.Text = "" Or FacturaTextBox.Text = "" Then
                MessageBox.Show("Todos los campos del Detalle deben estar llenos;", "", MessageBoxButtons.OK)
                Return False
            End If

            If Not CveCuentaTextEdit_Valida() Then Return False
            If Not FacturaTextBox_Valida() Then Return False
            If Not CantidadPagoTextBox_Valida() Then Return False
            If Not IVAacreeditableTextBox_Valida() Then Return False

            ' The duplicate check runs only when adding; during an edit the focused row would
            ' otherwise match itself.
            If bNewRow Then
                Dim cveBen As String = CveCuentaTextBox.Text.ToString.Trim
                Dim factura As String = FacturaTextBox.Text.ToString.Trim

                If cveBen <> "" And factura <> "" Then
                    ' The assignment needs the grid source to be a DataTable; any other source
                    ' type fails here and the Catch returns False.
                    ds = GridControl.DataSource
                    For Each r As DataRow In ds.Rows
                        ' Matching uses trimmed text with exact case. For example, account "1001"
                        ' with invoice "55" matches a row that holds " 1001 " and "55".
                        If r("CveBen18").ToString.Trim = cveBen And r("NumFactura").ToString.Trim = factura Then
                            MessageBox.Show("La Cuenta Contable del Proveedor [" & cveBen & "] con la Factura [#" & factura & "], ya está ingresada en el Detalle; favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Return False
                        End If
                    Next
                End If

            End If

            Return True

        Catch ex As Exception
            MessageBox.Show("ValidaPartida: " & ex.Message)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Commits the line in the entry fields, then clears them for the next one. The cheque amount
    ''' is refreshed when a default chequera account is configured. The account key is put back so
    ''' consecutive lines for the same beneficiary start prefilled.
    ''' </summary>
    Private Sub btnAceptt_Click(sender As Object, e As EventArgs) Handles btnAceptt.Click
        Try
            ' A blank concept is built from poliza, account description and invoice. For example,
            ' 12, "Proveedor" and 55 give "12/Proveedor 55".
            If String.IsNullOrWhiteSpace(ConceptoDetTextBox.Text) Then
                ConceptoDetTextBox.Text = String.Format("{0}/{1} {2}", PolizaChequeTextBox.Text, DescripCuentaTextBox.Text, FacturaTextBox.Text)
            End If
            If Not ValidaPartida() Then
                MessageBox.Show("No se grabó la información.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
            ' The account is saved because btnClear_Click empties it; it is restored after the
            ' clear.
            Dim CveBusq As String = CveCuentaTextBox.Text
            If bNewRow Then
                Dim dsDetalle As DataTable = GridControl.DataSource
                ' The amount and VAT are stored as text. The DataTable converts them to each
                ' column's type, and a failed conversion raises an error that the Catch reports.
                Dim row As DataRow = dsDetalle.NewRow()
                row("CveBen18") = CveCuentaTextBox.Text
                row("DesBen18") = DescripCuentaTextBox.Text
                row("IdSupplier") = IdProveedTextBox.Text
                row("RFCSupplier") = RFCProveedorTextBox.Text
                row("NumFactura") = FacturaTextBox.Text
                row("CantPagarProv") = CantidadPagoTextBox.Text
                row("IVAacreditable") = IVAacreeditableTextBox.Text
                row("ConceptoDet") = ConceptoDetTextBox.Text
                row("RetIVA") = RetIVA
                row("RetISR") = RetISR
                row("Ret4Fletes") = Ret4Fletes
                row("RetIVAxArren") = RetIVAxArren
                row("RetISRxArren") = RetISRxArren
                ' CveFlujo is optional in the table schema, so it is written only when that column
                ' exists.
                If row.Table.Columns.Contains("CveFlujo") Then
                    row("CveFlujo") = ClaveFlujoButtonEdit.Text
                End If
                dsDetalle.Rows.Add(row)
            Else
                ' The update goes to the row focused at this moment, so focus must still be on the
                ' row that btnEdit_Click loaded.
                Dim r As DataRow
                r = GridView.GetDataRow(GridView.FocusedRowHandle)
                r("CveBen18") = CveCuentaTextBox.Text
                r("DesBen18") = DescripCuentaTextBox.Text
                r("IdSupplier") = IdProveedTextBox.Text
                r("RFCSupplier") = RFCProveedorTextBox.Text
                r("NumFactura") = FacturaTextBox.Text
                r("CantPagarProv") = CantidadPagoTextBox.Text
                r("IVAacreditable") = IVAacreeditableTextBox.Text
                r("ConceptoDet") = ConceptoDetTextBox.Text
                r("RetIVA") = RetIVA
                r("RetISR") = RetISR
                r("Ret4Fletes") = Ret4Fletes
                r("RetIVAxArren") = RetIVAxArren
                r("RetISRxArren") = RetISRxArren
                If r.Table.Columns.Contains("CveFlujo") Then
                    r("CveFlujo") = ClaveFlujoButtonEdit.Text
                End If
            End If

            'limpia

            btnClear_Click(btnClear, New EventArgs())

            ' The cheque amount is recalculated only when configuration exists and its default
            ' chequera account is above zero.
            If Not ConfigGralInfo Is Nothing AndAlso ConfigGralInfo.CtaChequeraDefault > 0 Then

                ' SummaryValue is the grid's footer total for CantPagarProv. Rows of 100 and
                ' 1134.5 give 1234.5, shown as "1,234.50" while Tag keeps the raw Double. A total
                ' of zero or less leaves the box unchanged.
                Dim sumCheq As Double = GridView.Columns("CantPagarProv").SummaryItem.SummaryValue

                If sumCheq > 0 Then
                    MontoChequeTextBox.Text = sumCheq.ToString("0,0.00")
                    MontoChequeTextBox.Tag = sumCheq
                End If
            End If

            CveCuentaTextBox.Text = CveBusq

            CveCuentaTextBox.Focus()

        Catch ex As Exception
            MessageBox.Show(String.Format("btnAceptt_Click: {0}", ex.Message))
        End Try
    End Sub

#Region " Private Sub btnClear_Click(ByVal sender As Object, ByVal e As System.EventArgs)"

    ''' <summary>
    ''' Besides emptying the inputs, this zeroes the five retention fields and sets bNewRow to True.
    ''' The next accept therefore adds a row unless Edit is pressed again.
    ''' </summary>
    Private Sub btnClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClear.Click
        Try
            bNewRow = True
            CveCuentaTextBox.Text = ""
            DescripCuentaTextBox.Text = ""
            IdProveedTextBox.Text = ""
            RFCProveedorTextBox.Text = ""
            FacturaTextBox.Text = ""
            CantidadPagoTextBox.Text = ""
            IVAacreeditableTextBox.Text = ""
            ConceptoDetTextBox.Text = ""
            ClaveFlujoButtonEdit.Text = ""
            RetIVA = 0
            RetISR = 0
            Ret4Fletes = 0
            RetIVAxArren = 0
            RetISRxArren = 0

            SaldoPendienteLabel.Text = ""
            SaldoIVALabel.Text = ""
            CveCuentaTextBox.Focus()
        Catch ex As Exception
            MessageBox.Show(String.Format("btnClear_Click: {0}", ex.Message))
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Copies the focused grid row into the entry fields and sets bNewRow to False, so the next
    ''' accept overwrites that row. DBNull becomes "" for text fields and 0 for retentions.
    ''' </summary>
    Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

            ' With no data source or no rows there is nothing to load, and the user is told so
            ' instead.
            If Not GridView.DataSource Is Nothing AndAlso GridView.DataRowCount > 0 Then

                bNewRow = False

                Dim r As DataRow
                r = GridView.GetDataRow(GridView.FocusedRowHandle)

                CveCuentaTextBox.Text = IIf(IsDBNull(r("CveBen18")), "", r("CveBen18"))
                DescripCuentaTextBox.Text = IIf(IsDBNull(r("DesBen18")), "", r("DesBen18"))
                IdProveedTextBox.Text = IIf(IsDBNull(r("IdSupplier")), "", r("IdSupplier"))
                RFCProveedorTextBox.Text = IIf(IsDBNull(r("RFCSupplier")), "", r("RFCSupplier"))
                FacturaTextBox.Text = IIf(IsDBNull(r("NumFactura")), "", r("NumFactura"))
                CantidadPagoTextBox.Text = IIf(IsDBNull(r("CantPagarProv")), "", r("CantPagarProv"))
                IVAacreeditableTextBox.Text = IIf(IsDBNull(r("IVAacreditable")), "", r("IVAacreditable"))
                ConceptoDetTextBox.Text = IIf(IsDBNull(r("ConceptoDet")), "", r("ConceptoDet"))
                ClaveFlujoButtonEdit.Text = IIf(IsDBNull(r("CveFlujo")), "", r("CveFlujo"))
                RetIVA = IIf(IsDBNull(r("RetIVA")), 0, r("RetIVA"))
                RetISR = IIf(IsDBNull(r("RetISR")), 0, r("RetISR"))
                Ret4Fletes = IIf(IsDBNull(r("Ret4Fletes")), 0, r("Ret4Fletes"))
                RetIVAxArren = IIf(IsDBNull(r("RetIVAxArren")), 0, r("RetIVAxArren"))
                RetISRxArren = IIf(IsDBNull(r("RetISRxArren")), 0, r("RetISRxArren"))

                ' Unlike the accept path, this refresh does not depend on the chequera
                ' configuration; a zero or negative total leaves the box as it was.
                Dim sumCheq As Double = GridView.Columns("CantPagarProv").SummaryItem.SummaryValue

                If sumCheq > 0 Then
                    MontoChequeTextBox.Text = sumCheq.ToString("0,0.00")
                    MontoChequeTextBox.Tag = sumCheq
                End If

            Else

                MessageBox.Show("No está seleccionado ningún registro para Editar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

            End If

        Catch ex As Exception
            MessageBox.Show("Edit_Click:" & ex.Message)
        End Try
    End Sub

#Region " btnDelete_Click"


    ''' <summary>
    ''' After confirmation, deletes the focused row, clears the entry fields and refreshes the
    ''' cheque amount from the remaining rows.
    ''' </summary>
    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If Not GridView.DataSource Is Nothing AndAlso GridView.DataRowCount > 0 Then
                If MessageBox.Show("¿Confirma que desea quitar la partida seleccionada?", "Pregunta", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    GridView.DeleteRow(GridView.FocusedRowHandle)
                    btnClear_Click(btnClear, New EventArgs())

                    Dim sumCheq As Double = GridView.Columns("CantPagarProv").SummaryItem.SummaryValue

                    If sumCheq > 0 Then
                        MontoChequeTextBox.Text = sumCheq.ToString("0,0.00")
                        MontoChequeTextBox.Tag = sumCheq
                    End If
                    ' Once the last row is gone the total is 0 and the refresh above is skipped,
                    ' so the amount must be reset to "0" here.
                    If GridView.RowCount = 0 Then
                        MontoChequeTextBox.Text = "0"
                        MontoChequeTextBox.Tag = 0
                    End If
                End If
            Else
                MessageBox.Show("No está seleccionado ningún registro para Borrar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("Delete_Click: {0}", ex.Message))
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' PerformClick raises btnEdit's Click event, so a double-click follows exactly the same
    ''' load-for-edit path.
    ''' </summary>
    Private Sub GridView_DoubleClick(sender As Object, e As EventArgs)
        btnEdit.PerformClick()
    End Sub

    ''' <summary>
    ''' Loads the current retentions into the dialog and copies them back only when it closes with
    ''' OK. Cancelling keeps the previous values.
    ''' </summary>
    Private Sub btnRetenciones__Click(sender As Object, e As EventArgs)
        Dim dlgRetencs As New frmChequesRetenciones

        dlgRetencs.RetIVA = RetIVA
        dlgRetencs.RetISR = RetISR
        dlgRetencs.Ret4Fletes = Ret4Fletes
        dlgRetencs.RetIVAxArren = RetIVAxArren
        dlgRetencs.RetISRxArren = RetISRxArren

        dlgRetencs.ShowDialog()

        If dlgRetencs.DialogResult = DialogResult.OK Then
            RetIVA = dlgRetencs.RetIVA
            RetISR = dlgRetencs.RetISR
            Ret4Fletes = dlgRetencs.Ret4Fletes
            RetIVAxArren = dlgRetencs.RetIVAxArren
            RetISRxArren = dlgRetencs.RetISRxArren
        End If
    End Sub

    ''' <summary>
    ''' Returns the FolChe20 folio stored for a chequera key and document number. The result is 0
    ''' when either input is not positive, when no row matches, or on any error. A non-numeric key
    ''' makes CInt throw and also ends in 0.
    ''' </summary>
    Public Function GetFolSigCheq(ClaveChequera As String, Id As Int32) As Int32
        Try

            Dim sigfol As Int32 = 0

            If CInt(ClaveChequera) > 0 AndAlso Id > 0 Then

                Dim cls_Maestro As New CLS_MAESTRA

                Dim dt As DataTable
                ' The physical table name is resolved at run time from the logical name
                ' "cxpTab20".
                Dim strTable As String = cls_Maestro.GetHeaderTableName("cxpTab20")
                ' Single quotes in the key are doubled so the text stays one SQL literal. Id is an
                ' Int32, so only digits enter the query. ISNULL turns a stored NULL into 0.
                Dim myQuery As String = String.Format("SELECT ISNULL(FolChe20, 0) AS FolChe20 FROM {0} WHERE CveCon20 = '{1}' AND NUM_DOC = {2} AND NUM_DOC > 0;",
                                                      strTable,
                                                      ClaveChequera.Replace("'", "''"),
                                                      Id)
                dt = SqlHelper.ExecuteDatatable(myQuery, [GLOBAL].CONFIG.SystemConnectionString)

                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    ' When several rows match, only the first is used.
                    sigfol = dt.Rows(0)("FolChe20")
                End If

            End If
            Return sigfol
        Catch ex As Exception
            Return 0
        End Try
    End Function

#Region " Private Sub cargaVariableGlobales()"

    ''' <summary>
    ''' Reads the process month and year from the Polizas project variables into form fields. Any
    ''' failure is passed on to the caller.
    ''' </summary>
    Private Sub cargaVariableGlobales()
        Try

            Dim cls_ProjectVariableBAL As New CLS_ProjectVariableBAL
            Dim pvi As CLS_ProjectVariableInfo
            pvi = cls_ProjectVariableBAL.GetProjectVariable("Polizas", "Polizas", "MesProceso")
            MesProceso = pvi.NumeroValue
            pvi = cls_ProjectVariableBAL.GetProjectVariable("Polizas", "Polizas", "AnioProceso")
            AnioProceso = pvi.NumeroValue

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Prints cheques from ChequeInicial to ChequeFinal. IdRep wins when it is above zero.
    ''' Otherwise the chequera's own report id is used if above zero, and failing that the report
    ''' named "cxpCheque1". For example, IdRep 0 with idReportCheque 7 prints report 7. CveChequera
    ''' is not among the parameters passed.
    ''' </summary>
    Public Sub ImprimeChequePoliza(ChequeInicial As Integer, ChequeFinal As Integer, idChequera As String, CveChequera As String, IdRep As Integer)
        Dim cReport As New CLS_ReportBAL
        Dim rpi As New CLS_ReportInfo
        Try

            Dim rptrp As CLS_Report
            Dim prmtr As ArrayList
            Dim reportId As Int32

            Dim idRepChequera As Integer = ChequeraInfo.idReportCheque

            If idRepChequera > 0 Then
                rpi = cReport.GetReport(idRepChequera)
            Else
                rpi = cReport.GetReport("cxpCheque1")
            End If

            ' The report receives its parameters by position: first cheque, last cheque, then
            ' chequera id.
            prmtr = New ArrayList
            prmtr.Add(ChequeInicial)
            prmtr.Add(ChequeFinal)
            prmtr.Add(idChequera)
            rptrp = New CLS_Report

            reportId = If(IdRep > 0, IdRep, rpi.Id)

            rptrp.PerformReport(reportId, prmtr, 0)

        Catch ex As Exception
            MessageBox.Show("ImprimeChequePoliza: " & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' The current transfer data is handed to the dialog and whatever it holds afterwards is kept,
    ''' whether or not the user confirmed.
    ''' </summary>
    Private Sub TransferenciaBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        Using dialogCC As New frmChequesTransferencia
            dialogCC.TransferenciaInfo = m_Transferencia
            dialogCC.ShowDialog()
            m_Transferencia = dialogCC.TransferenciaInfo
        End Using
    End Sub

    ''' <summary>
    ''' Issues the cheque and its poliza from the form header and the detail grid, then opens the
    ''' pre-poliza dialog for the resulting folio.
    ''' </summary>
    Private Sub PolizaBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        Me.Cursor = Cursors.WaitCursor

        Try
            If Not FormIsValid() Then
                Me.Cursor = Cursors.Default
                Exit Sub
            End If

            Dim IdChequera As String = ChequeraTextBox.Text.ToString.Trim

            Dim ClaveChequera As String = ""

            ' The chequera key is normally carried in the text box's Tag. When the Tag is empty,
            ' the key is looked up from the chequera id.
            If ChequeraTextBox.Tag IsNot Nothing Then
                ClaveChequera = ChequeraTextBox.Tag.ToString.Trim
            End If

            If ClaveChequera = "" Then
                Dim chequeraProcess As New CLS_ChequerasBAL
                Dim chequeraInfo As New CLS_ChequeraInfo

                chequeraInfo = chequeraProcess.GetChequeraInfo(IdChequera)

                ClaveChequera = chequeraInfo.Id
            End If

            Dim descripTDoc As String = DescripTipoDoctoTextBox.Text.ToString.Trim
            Dim idFolPrev As String = FolioChequePrevioTextBox.Text.ToString.Trim
            Dim NumPoliza As String = PolizaChequeTextBox.Text.ToString.Trim
            Dim CveBusqueda As String = CveBusqueda1TextBox.Text.ToString.Trim
            Dim Referencia As String = ReferenciaTextBox.Text.ToString.Trim
            Dim Leyenda As String = LeyendaTextBox.Text.ToString.Trim
            Dim ImprimirLeyenda As String = ""

            If chkImprimirLeyenda.Checked Then
                ImprimirLeyenda = "S"
            End If

            ' An empty amount becomes 0; otherwise the trimmed text is converted to Double on
            ' assignment.
            Dim monto As Double = IIf(MontoChequeTextBox.Text.ToString.Trim = "", 0, MontoChequeTextBox.Text.ToString.Trim)

            ' Beneficiary, invoice, supplier, RFC and VAT come only from the first grid row, while
            ' the full detail goes in ChequeDet_DataSet. An empty grid or a DBNull in these
            ' columns raises an error that the Catch reports.
            Dim r As DataRow = GridView.GetDataRow(0)

            Dim NumFactura As Long = CLng(r("NumFactura"))
            Dim CveBen18 As String = CStr(r("CveBen18"))

            Dim descrip As String = CStr(r("DesBen18"))
            Dim IdProveedor As Integer = CInt(r("IdSupplier"))
            Dim RFC As String = r("RFCSupplier").ToString.Trim
            Dim IVAacreditable As Double = CDbl(r("IVAacreditable"))
            ' CveFlujo is optional in the schema, so an empty key is used when the column is
            ' absent.
            Dim cveFlujo As String = CStr(If(r.Table.Columns.Contains("CveFlujo"), r("CveFlujo"), ""))

            Dim es As Boolean = New CLS_GeneracChequesBAL().EmisionCheque(IdChequera,
                                                                          ClaveChequera,
                                                                          idFolPrev,
                                                                          NumPoliza,
                                                                          CveBen18,
                                                                          CveBusqueda,
                                                                          Leyenda,
                                                                          NumFactura,
                                                                          monto,
                                                                          IVAacreditable,
                                                                          Referencia,
                                                                          IdProveedor,
                                                                          RFC,
                                                                          descrip,
                                                                          descripTDoc,
                                                                          ChequeDet_DataSet,
                                                                          ImprimirLeyenda,
                                                                          m_Transferencia,
                                                                          m_FolioPolizaParametro,
                                                                          "")

            If es Then

                ' With no previous folio, the last document number assigned to "cxpDB00pt18" is
                ' taken as the folio for the pre-poliza.
                If idFolPrev = "" Or idFolPrev = "0" Then
                    idFolPrev = New CLS_Book().GetLastAssignedDocumentNumber("cxpDB00pt18")
                End If


                Using dlgprev As New frmChequesPrePoliza
                    dlgprev.IdChequeFolioRelacion = idFolPrev
                    dlgprev.CveBusqueda = CveBusqueda
                    dlgprev.NumPoliza = NumPoliza
                    dlgprev.Referencia = ReferenciaTextBox.Text
                    ' The concept comes from the first row if present, otherwise from the entry
                    ' box, otherwise it is "".
                    dlgprev.CoceptoDet = If(IsDBNull(r("ConceptoDet")), If(String.IsNullOrWhiteSpace(ConceptoDetTextBox.Text), "", ConceptoDetTextBox.Text), r("ConceptoDet"))
                    dlgprev.UsaConceptoDet = PartidasCheckEdit.Checked
                    dlgprev.NumReferencia = NumFactura
                    dlgprev.ClaveFlujo = cveFlujo

                    dlgprev.ShowDialog()
                End Using
                ' Showing the folio means the next run passes it as idFolPrev instead of "" or
                ' "0".
                FolioChequePrevioTextBox.Text = idFolPrev.ToString

            Else
                MessageBox.Show("Error al grabar.")
            End If

        Catch ex As Exception
            MessageBox.Show("PolizaBarButtonItem_ItemClick: " & ex.Message)
            Me.Cursor = Cursors.Default
        Finally

            ' Finally restores the cursor on every exit, including the early Exit Sub after a
            ' failed form check.
            Me.Cursor = Cursors.Default
        End Try

    End Sub

End Class
