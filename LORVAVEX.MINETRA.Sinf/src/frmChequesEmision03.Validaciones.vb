' Validates a cheque-emission capture and saves it through CLS_GeneracChequesBAL, either as a
' plain save or as a save followed by accounting posting and printing. Both toolbar handlers take
' the same path: FormIsValid checks the header, the chequera lookup, the amount and that the
' payment rows add up to the cheque amount, and then the header text boxes and the first grid row
' feed EmisionCheque. The payment rows live in ChequeDet_DataSet, which refreshGrid loads from
' cxpDB00pt18_det for the folio in FolioChequePrevioTextBox, and EmisionCheque receives it whole.
' After a successful save limpiaValores resets the header and reloads the grid, and the form
' closes when FolioPolizaParametro is positive. The save-and-post handler also asks for a posting
' date, may assign the next poliza number, posts the new cheque, stores its folio and prints it.
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.PROCNASA

Partial Public Class frmChequesEmision03
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    Friend WithEvents GridControl As DevExpress.XtraGrid.GridControl
    Friend WithEvents GridView As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents CveFlujo As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents SaldoIVALabel As System.Windows.Forms.Label
    Friend WithEvents SaldoPendienteLabel As System.Windows.Forms.Label
    Friend WithEvents FacturaTextBox As TextBox
    Friend WithEvents CveCuentaTextBox As TextBox

    Dim PolizasCHEQUESbal As New CLS_PolizasCHEQUESbal
    ''' <summary>
    ''' Pending invoices for the account in CveCuentaTextBox. FacturaTextBox_Valida loads this table
    ''' the first time it finds it Nothing, and every later call reuses it.
    ''' </summary>
    Dim dtMovtos_NoSaldados As DataTable
    ''' <summary>
    ''' Holds the payment detail rows bound to the grid. refreshGrid replaces it, and both save
    ''' handlers pass it to EmisionCheque.
    ''' </summary>
    Dim ChequeDet_DataSet As CoreFoundation.eBook.BusinessLayer.CLS_BookDataset
    Dim ConfigGralInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf.CLS_GeneralConfigInfo
    Dim LeyendaDefault As String
    ''' <summary>
    ''' When True, the plain save asks for a simple confirmation instead of warning that the data is
    ''' stored as a Previo de Pago.
    ''' </summary>
    Dim lBloqF4 As Boolean
    ''' <summary>
    ''' cargaVariableGlobales fills these before the save-and-post handler compares them with the
    ''' chosen posting date.
    ''' </summary>
    Dim MesProceso, AnioProceso As Integer
    Dim ChequeraInfo As CLS_ChequeraInfo
    Dim dtPolizaCheque As DataTable

    ' Mando el folio de documento para mostrar documentos del cheque parametrizado
    Dim m_FolioPolizaParametro As String

    Dim m_Transferencia As CLS_TransferenciaInfo
    ''' <summary>
    ''' A positive value makes the save-and-post handler compute the poliza number even when the
    ''' configuration has no default chequera account.
    ''' </summary>
    Dim m_CargaFolioSigAut As Integer


    ''' <summary>
    ''' Saves the capture without posting it. Validation comes first, and the user must confirm
    ''' before anything is written. Any exception shows its message, and the Finally block always
    ''' restores the cursor.
    ''' </summary>
    Private Sub btnAceptar_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)

        Cursor = Cursors.WaitCursor

        Try
            ' FormIsValid shows its own message for the first rule that fails. This extra notice
            ' confirms that nothing was written.
            If Not FormIsValid() Then
                ' Aceptar cuando hay error en informacion que se esta capturando.
                MessageBox.Show("No se grabó la información.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Cursor = Cursors.Default
                Exit Sub
            End If

            Dim Texto As String = ""
            Texto = "La información se grabará como un Previo de Pago de Documento. ¿Desea continuar?"
            If lBloqF4 Then Texto = "Se grabará la información. ¿Desea continuar?"

            If MessageBox.Show(Texto, "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Dim Chequera, ChequeraId As String, FolioPoliza As Integer
                Dim TipoDocto18 As String, _
                Folio18, Poliza18, _
                CveBen18, _
                CveBusqueda1, Leyenda, _
                Referencia As String

                Dim ImprimirLeyenda As String
                Dim Importe As Double
                Dim NumFactura As Long
                Dim CveBeneficiario, NombreBeneficiario, RFCbeneficiario As String
                Dim IdProveedor As Integer
                Dim IVAacreditable As Double
                Dim ConceptoDet As String

                ' The chequera id comes from the text box Tag when it is set. Otherwise it is
                ' looked up by the chequera text, and that lookup also updates the form's
                ' ChequeraInfo field.
                Chequera = ChequeraTextBox.Text.ToString.Trim
                ChequeraId = ""
                If ChequeraTextBox.Tag IsNot Nothing Then ChequeraId = ChequeraTextBox.Tag.ToString.Trim

                If ChequeraId = "" Then
                    ' Obtiene Id de Chequera
                    Dim ChequeraBAL As New CLS_ChequerasBAL
                    ChequeraInfo = ChequeraBAL.GetChequeraInfo(Chequera)
                    ChequeraId = ChequeraInfo.Id
                End If

                TipoDocto18 = DescripTipoDoctoTextBox.Text.ToString.Trim
                Folio18 = FolioChequePrevioTextBox.Text.ToString.Trim
                Poliza18 = PolizaChequeTextBox.Text.ToString.Trim
                CveBusqueda1 = CveBusqueda1TextBox.Text.ToString.Trim
                Referencia = ReferenciaTextBox.Text.ToString.Trim
                Leyenda = LeyendaTextBox.Text.ToString.Trim

                ImprimirLeyenda = ""
                If chkImprimirLeyenda.Checked Then ImprimirLeyenda = "S"

                ' An empty amount gives 0. Otherwise the trimmed text is converted implicitly to
                ' Double, for example "1500.50" gives 1500.5.
                Importe = IIf(MontoChequeTextBox.Text.ToString.Trim = "", 0, MontoChequeTextBox.Text.ToString.Trim)

                ' Beneficiary, supplier, invoice and flow key are taken only from the first grid
                ' row. FormIsValid has already required at least one current detail row.
                With GridView.GetDataRow(0)
                    NumFactura = .Item("NumFactura")
                    CveBeneficiario = .Item("CveBen18")
                    NombreBeneficiario = .Item("DesBen18")
                    IdProveedor = .Item("IdSupplier")
                    RFCbeneficiario = .Item("RFCSupplier").ToString.Trim
                    IVAacreditable = .Item("IVAacreditable")
                    ConceptoDet = .Item("CveFlujo").ToString.Trim
                End With

                Dim BAL As New CLS_GeneracChequesBAL

                ' CveCtaFlujo is set only when the first row carries a flow key. An empty key
                ' leaves the business object's own value in place.
                If Not String.IsNullOrEmpty(ConceptoDet) Then BAL.CveCtaFlujo = ConceptoDet


                If BAL.EmisionCheque(Chequera, ChequeraId, _
                                     Folio18, Poliza18, _
                                    CveBeneficiario, _
                                    CveBusqueda1, Leyenda, _
                                    NumFactura, _
                                    Importe, IVAacreditable, Referencia, _
                                    IdProveedor, RFCbeneficiario, NombreBeneficiario, _
                                    TipoDocto18, ChequeDet_DataSet, _
                                    ImprimirLeyenda, m_Transferencia, m_FolioPolizaParametro, "") Then

                    MessageBox.Show("Proceso terminado con éxito.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    ' After a successful save the header is cleared and the grid is reloaded for
                    ' folio 0, ready for a new capture.
                    limpiaValores()

                    ' Para cuando esta el Formulario parametrizado, se cierre
                    If FolioPolizaParametro > 0 Then
                        Me.Close()
                        Me.Dispose()
                    End If

                Else
                    MessageBox.Show("Error al grabar.")
                End If

            Else
                MessageBox.Show("No se llevó a cabo el Proceso.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            MessageBox.Show("btnAceptar_ItemClick: " & ex.Message)
            Cursor = Cursors.Default
        Finally
            ' Runs after both the normal exits and the Catch, so the wait cursor never stays on.
            Cursor = Cursors.Default
        End Try

    End Sub

    ''' <summary>
    ''' Saves, posts and prints in one pass. A posting date is requested first, and cancelling that
    ''' input box ends the handler without validating or writing anything.
    ''' </summary>
    Private Sub GuardaryContabilizarBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)

        Try
            Dim Numero As Integer = 0

            ' The previous cheque's poliza data is read only for a positive numeric folio.
            ' Non-numeric text makes CInt throw, and the Catch below reports it.
            If Not String.IsNullOrWhiteSpace(FolioChequePrevioTextBox.Text) AndAlso
                CInt(FolioChequePrevioTextBox.Text) > 0 Then
                dtPolizaCheque = CLS_ImprimeContabilizChequeDAL.ObtenPolizaCheque(CInt(FolioChequePrevioTextBox.Text))
            End If

            Dim fecha As New DevExpress.XtraEditors.XtraInputBoxArgs

            fecha.Caption = "Parámetros"
            fecha.Prompt = "Seleccione una fecha valida"

            Dim dtFec As New DevExpress.XtraEditors.DateEdit
            fecha.Editor = dtFec
            Dim result As Object
            result = DevExpress.XtraEditors.XtraInputBox.Show(fecha)
            If result IsNot Nothing Then
                Cursor = Cursors.WaitCursor
                ' Validation runs only after a date is chosen, so a cancelled date skips both the
                ' checks and their messages.
                If Not FormIsValid() Then
                    ' Aceptar cuando hay error en informacion que se esta capturando.
                    MessageBox.Show("No se grabó la información.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Cursor = Cursors.Default
                    Exit Sub
                End If

                Dim Texto As String = ""
                Texto = "Se grabará la información y se contabilizará los Documentos de Pago. ¿Desea continuar?"

                ' Loads MesProceso and AnioProceso, which the date comparison on the next line
                ' needs.
                cargaVariableGlobales()

                ' A date outside the system's process period needs an extra confirmation. For
                ' example, a date in March with MesProceso 4 triggers this prompt even when the
                ' year matches.
                If (Month(CType(result, DateTime)) <> MesProceso) Or (Year(CType(result, DateTime)) <> AnioProceso) Then
                    If MessageBox.Show("Fecha de Póliza es de otro Periodo a Mes y Anio Proceso del Sistema." & vbCrLf & "( Mes: " & MesProceso & " y Anio: " & AnioProceso & " ) ¿Desea continuar?",
                                   "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                        MessageBox.Show("No se llevó a cabo el Proceso.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Cursor = Cursors.Default
                        Exit Sub
                    End If
                End If

                If MessageBox.Show(Texto, "Información", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    Dim Chequera, ChequeraId As String, FolioPoliza As Integer
                    Dim TipoDocto18 As String, _
                    Folio18, Poliza18, _
                    CveBen18, _
                    CveBusqueda1, Leyenda, _
                    Referencia As String

                    Dim ImprimirLeyenda As String
                    Dim Importe As Double
                    Dim NumFactura As Long
                    Dim CveBeneficiario, NombreBeneficiario, RFCbeneficiario As String
                    Dim IdProveedor As Integer
                    Dim IVAacreditable As Double
                    Dim strConcepDet As String
                    Dim ConceptoDet As String

                    Chequera = ChequeraTextBox.Text.ToString.Trim
                    ChequeraId = ""
                    If ChequeraTextBox.Tag IsNot Nothing Then ChequeraId = ChequeraTextBox.Tag.ToString.Trim

                    If ChequeraId = "" Then
                        ' Obtiene Id de Chequera
                        Dim ChequeraBAL As New CLS_ChequerasBAL
                        ' This local shadows the form field, so the lookup here only supplies
                        ' ChequeraId. The field is assigned after emission, before printing.
                        Dim ChequeraInfo As New CLS_ChequeraInfo
                        ChequeraInfo = ChequeraBAL.GetChequeraInfo(Chequera)
                        ChequeraId = ChequeraInfo.Id
                    End If

                    TipoDocto18 = DescripTipoDoctoTextBox.Text.ToString.Trim
                    Folio18 = FolioChequePrevioTextBox.Text.ToString.Trim

                    ' The poliza number is computed automatically only when a chequera is entered
                    ' and either the configured default chequera account or m_CargaFolioSigAut is
                    ' positive. If the chequera is entered but neither is set, the typed poliza
                    ' number is kept.
                    If Not String.IsNullOrWhiteSpace(ChequeraTextBox.Text) AndAlso
                          ConfigGralInfo IsNot Nothing AndAlso
                          (ConfigGralInfo.CtaChequeraDefault > 0 OrElse m_CargaFolioSigAut > 0) Then

                        ' Inside this branch the chequera text is never blank, so the text itself
                        ' is always the first argument. The returned last folio plus one becomes
                        ' the poliza, for example 57 gives "58".
                        Dim Folsig As Integer = GetFolSigCheq(If(Not String.IsNullOrWhiteSpace(ChequeraTextBox.Text), ChequeraTextBox.Text, 0), ConfigGralInfo.CtaChequeraDefault)
                        PolizaChequeTextBox.Text = Folsig + 1

                    ElseIf String.IsNullOrWhiteSpace(ChequeraTextBox.Text) Then

                        ' With no chequera entered the poliza is forced to "0".
                        PolizaChequeTextBox.Text = "0"
                    End If

                    Poliza18 = PolizaChequeTextBox.Text.ToString.Trim
                    CveBusqueda1 = CveBusqueda1TextBox.Text.ToString.Trim
                    Referencia = ReferenciaTextBox.Text.ToString.Trim
                    Leyenda = LeyendaTextBox.Text.ToString.Trim

                    ImprimirLeyenda = ""
                    If chkImprimirLeyenda.Checked Then ImprimirLeyenda = "S"

                    Importe = IIf(MontoChequeTextBox.Text.ToString.Trim = "", 0, MontoChequeTextBox.Text.ToString.Trim)

                    With GridView.GetDataRow(0)
                        NumFactura = .Item("NumFactura")
                        CveBeneficiario = .Item("CveBen18")
                        NombreBeneficiario = .Item("DesBen18")
                        IdProveedor = .Item("IdSupplier")
                        RFCbeneficiario = .Item("RFCSupplier").ToString.Trim
                        IVAacreditable = .Item("IVAacreditable")
                        ' Reading ConceptoDet directly, without ToString, means a DBNull in that
                        ' column throws and is reported by the Catch.
                        strConcepDet = .Item("ConceptoDet")
                        ConceptoDet = .Item("CveFlujo").ToString.Trim
                    End With

                    Dim BAL As New CLS_GeneracChequesBAL

                    If Not String.IsNullOrEmpty(ConceptoDet) Then BAL.CveCtaFlujo = ConceptoDet


                    If BAL.EmisionCheque(Chequera, ChequeraId, _
                                         Folio18, Poliza18, _
                                         CveBeneficiario, _
                                         CveBusqueda1, Leyenda, _
                                         NumFactura, _
                                         Importe, IVAacreditable, Referencia, _
                                         IdProveedor, RFCbeneficiario, NombreBeneficiario, _
                                         TipoDocto18, ChequeDet_DataSet, _
                                         ImprimirLeyenda, m_Transferencia, m_FolioPolizaParametro, "") Then

                        ' The form is cleared before posting. The values needed below are already
                        ' held in local variables.
                        limpiaValores()

                        'Seguimiento para buscar y contabilizar el cheque generado
                        Dim ChequeraBAL As New CLS_ChequerasBAL

                        ' The chequera is read again after EmisionCheque so the folio comes from
                        ' its current FolChe20. A value of 120 gives cheque folio 121.
                        ' It goes to the form's ChequeraInfo, which ImprimeChequePoliza reads.
                        ChequeraInfo = ChequeraBAL.GetChequeraInfo(Chequera, ChequeraId)

                        Dim FolioCheque As Integer = ChequeraInfo.FolChe20 + 1
                        Dim esTransfe As Boolean = ChequeraInfo.esTransferencia

                        Dim ContaBAL As New CLS_ImprimeContabilizChequeBAL
                        ' Builds the selection of not-yet-posted cheques of this chequera that
                        ' match the saved amount and poliza, so the posting targets the cheque
                        ' just emitted.
                        Dim Query As String = ContaBAL.GetChequesSinContabilizarDeChequeraByVal(Chequera, ChequeraId, Importe, Poliza18)

                        ' Posts the selected cheque under the new folio and the chosen date. The
                        ' number returned is the accounting poliza shown to the user at the end.
                        Numero = ContaBAL.ContabilizaCheque(Query, FolioCheque, _
                                                            CType(result, DateTime),
                                                            esTransfe, "", Nothing)

                        ' The folio is stored only after posting succeeds, so the next read of the
                        ' chequera yields the following folio.
                        ChequeraBAL.GrabaFolioCheque(FolioCheque, Chequera, ChequeraInfo.Id)
                        MessageBox.Show("Documento Contabilizado con éxito." & vbCrLf & "Se procederá la Impresión Documento/Póliza.", "Información",
                                            MessageBoxButtons.OK, MessageBoxIcon.Information)

                        ' Start and end folio are the same, so only the cheque just posted is
                        ' printed, using the report configured for the chequera.
                        ImprimeChequePoliza(FolioCheque, FolioCheque, ChequeraInfo.Id, Chequera, ChequeraInfo.idReportCheque)

                        MessageBox.Show($"Proceso terminado con éxito, Poliza [{Numero}].", "Información",
                                            MessageBoxButtons.OK, MessageBoxIcon.Information)

                        ' Para cuando esta el Formulario parametrizado, se cierre
                        If FolioPolizaParametro > 0 Then
                            Me.Close()
                            Me.Dispose()
                        End If

                    Else
                        MessageBox.Show("Error al grabar.")
                    End If

                Else
                    MessageBox.Show("No se llevó a cabo el Proceso.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                result = Nothing
            End If

        Catch ex As Exception
            Cursor = Cursors.Default
            MessageBox.Show("GuardaryContabilizarBarButtonItem_ItemClick: " & ex.Message)
        Finally
            Cursor = Cursors.Default
        End Try

    End Sub

    ''' <summary>
    ''' Reloads the payment rows of the cheque whose folio is in FolioChequePrevioTextBox. Any
    ''' failure, including non-numeric folio text, is shown as a message and leaves the previous
    ''' data source in place.
    ''' </summary>
    Private Sub refreshGrid()
        Try
            Dim numcheque As Integer
            numcheque = FolioChequePrevioTextBox.Text

            ' Only detail rows with num_doc above zero are loaded, for example "Folio18=0 AND
            ' num_doc > 0" after limpiaValores resets the folio.
            ChequeDet_DataSet = New CoreFoundation.eBook.BusinessLayer.CLS_BookDataset("cxpDB00pt18_det", "Folio18=" & numcheque & " AND num_doc > 0")
            'Se agrega la columna CveFlujo
            ChequeDet_DataSet.HeaderTable.Columns.Add("CveFlujo")

            GridControl.DataSource = ChequeDet_DataSet.HeaderTable

            ' The grid footer shows the sum of CantPagarProv in currency format, the same total
            ' that validaTotales compares with the cheque amount.
            GridView.Columns("CantPagarProv").SummaryItem.SummaryType = DevExpress.Data.SummaryItemType.Sum
            GridView.Columns("CantPagarProv").SummaryItem.DisplayFormat = "${0:n}"

        Catch ex As Exception
            MessageBox.Show("refreshGrid: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Offers a lookup of flow account keys and writes the chosen CveCtaContable into the sender.
    ''' The sender is late-bound, so it must expose a writable Text property.
    ''' </summary>
    Private Sub CveFlujo_Help(sender As Object)
        Try
            Dim dt As DataTable = Nothing
            dt = New CLS_PolizasCHEQUESbal().GetCvesFlujo

            ' An empty or missing list shows no lookup and changes nothing.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                Dim row As DataRow = LORVAVEX.PROCNASA.Funciones.ayudaF4x_(dt, "", "Ayuda de Cve Flujo",
                                                                       dt.Columns("CveCtaContable").ColumnName, _
                                                                       "CveCtaContable", _
                                                                       dt.Columns("Descripcion").ColumnName, _
                                                                       "Descripción", _
                                                                        dt.Columns("TipoCuenta").ColumnName, _
                                                                       "Tipo Cuenta", _
                                                                        dt.Columns("NivelSum").ColumnName, _
                                                                       "Nivel Sum")
                ' Closing the lookup without a choice returns Nothing, and the sender keeps its
                ' text.
                If row IsNot Nothing Then
                    ' me aseguro que sea objeto con el metodo Text = 
                    sender.Text = row.Item("CveCtaContable").ToString.Trim()
                End If

            End If

        Catch ex As Exception
            MessageBox.Show("CveFlujo_Help: " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure, each showing its own message. An
    ''' exception leaves the function's default value, so the result is False.
    ''' </summary>
    Private Function FormIsValid() As Boolean

        ' An empty poliza is filled with "0" before validation, so it never counts as a missing
        ' header field.
        If PolizaChequeTextBox.Text = "" Then PolizaChequeTextBox.Text = "0"   'Valor por default

        Try
            ' Uses Or rather than OrElse, so all four fields are compared even after one is found
            ' empty.
            If ChequeraTextBox.Text = "" Or _
               FolioChequePrevioTextBox.Text = "" Or _
              CveBusqueda1TextBox.Text = "" Or _
              MontoChequeTextBox.Text = "" Then
                MessageBox.Show("Todos los campos del Encabezado deben estar llenos;", "", MessageBoxButtons.OK)
                FormIsValid = False
                Exit Function
            End If

            ' Besides validating, this fills the document description and the search key from the
            ' chequera catalog.
            If Not ChequeraTextBox_Valida() Then
                FormIsValid = False
                Exit Function
            End If

            If Not CantidadChequeTextBox_Valida() Then
                FormIsValid = False
                Exit Function
            End If

            ' A missing dataset and one with no current rows are both rejected, which guarantees
            ' the first grid row exists for the save handlers.
            If ChequeDet_DataSet Is Nothing Then
                MessageBox.Show("No ha capturado ninguna partida de Pagos, favor de verificar;")
                FormIsValid = False
                Exit Function
            End If

            If ChequeDet_DataSet.HeaderTable.Select("", "", DataViewRowState.CurrentRows).Length = 0 Then
                MessageBox.Show("No ha capturado ninguna partida de Pagos, favor de verificar;")
                FormIsValid = False
                Exit Function
            End If

            ' Runs last because it reads ChequeDet_DataSet, which the two checks above guarantee
            ' is present and not empty.
            If Not validaTotales() Then
                FormIsValid = False
                Exit Function
            End If

            FormIsValid = True
        Catch ex As Exception
            MessageBox.Show("FormIsValid: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Compares the cheque amount with the sum of the current payment rows, rounded to cents. On a
    ''' mismatch the amount box is overwritten with the sum, so accepting again passes.
    ''' </summary>
    Private Function validaTotales() As Boolean
        Try
            Dim TotalCheque As Double = 0
            Dim TotalPagos As Double = 0

            If MontoChequeTextBox.Text = "" Then MontoChequeTextBox.Text = "0"
            TotalCheque = CDbl(MontoChequeTextBox.Text)

            ' Deleted rows are excluded by CurrentRows, and a DBNull amount counts as 0.
            For Each dtRow As DataRow In ChequeDet_DataSet.HeaderTable.Select("", "", DataViewRowState.CurrentRows)
                TotalPagos += IIf(IsDBNull(dtRow("CantPagarProv")), 0, dtRow("CantPagarProv"))
            Next

            ' Rounding to two decimals lets 1000.004 match 1000.00. A cheque of 1000 against rows
            ' of 600 and 350.50 fails, and the box becomes "950.5".
            If Math.Round(TotalCheque, 2) = Math.Round(TotalPagos, 2) Then
                Return True
            Else

                MessageBox.Show("La suma del total de Pagos [$" & TotalPagos.ToString.Trim & "] no cuadra con el Monto del Cheque, favor de verificar.",
                                "", MessageBoxButtons.OK, MessageBoxIcon.Information)

                MontoChequeTextBox.Text = TotalPagos.ToString.Trim

                Return False
            End If

        Catch ex As Exception
            MessageBox.Show("validaTotales: " & ex.Message)
        End Try

        ' Reached only after an exception, so an error counts as a failed validation.
        Return False
    End Function

    ''' <summary>
    ''' Restores the default legend and clears the header. btnClear and refreshGrid then reset the
    ''' entry area and reload the grid for folio 0.
    ''' </summary>
    Private Sub limpiaValores()
        LeyendaTextBox.Text = LeyendaDefault
        DescripTipoDoctoTextBox.Text = ""
        FolioChequePrevioTextBox.Text = "0"
        PolizaChequeTextBox.Text = ""
        ReferenciaTextBox.Text = ""
        MontoChequeTextBox.Text = ""
        btnClear_Click(btnClear, New EventArgs)
        refreshGrid()
        SaldoPendienteLabel.Text = ""
        SaldoIVALabel.Text = ""
        ChequeraTextBox.Focus()
    End Sub

    ''' <summary>
    ''' Looks up the chequera by text, or by text and id when the Tag holds a non-zero id. An empty
    ''' chequera text skips the lookup and returns True.
    ''' </summary>
    Private Function ChequeraTextBox_Valida() As Boolean
        Try
            Dim Chequera As String = ""
            Dim ChequeraId As String = ""

            If Not String.IsNullOrEmpty(ChequeraTextBox.Text) Then
                Chequera = ChequeraTextBox.Text.ToString.Trim

                ' The Tag is compared late-bound with 0, so both a missing Tag and a zero Tag fall
                ' back to the lookup by text alone.
                If ChequeraTextBox.Tag IsNot Nothing AndAlso ChequeraTextBox.Tag <> 0 Then
                    ChequeraId = ChequeraTextBox.Tag.ToString.Trim
                End If

                Dim dal As New CLS_ChequerasBAL
                Dim ChequeraInfo As New CLS_ChequeraInfo

                If ChequeraId = "" Then
                    ChequeraInfo = dal.GetChequeraInfo(Chequera)
                Else
                    ChequeraInfo = dal.GetChequeraInfo(Chequera, ChequeraId)
                End If

                ' An unknown chequera clears the chequera and description, resets the search key
                ' to "CHE" and fails validation.
                If ChequeraInfo Is Nothing Then
                    MessageBox.Show("Tipo de Documento no existe en el Catálogo, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ChequeraTextBox.Text = ""
                    DescripTipoDoctoTextBox.Text = ""
                    CveBusqueda1TextBox.Text = "CHE"
                    Return False
                Else
                    ' A found chequera supplies the bank name as the description and its default
                    ' search key, both of which are later sent to EmisionCheque.
                    DescripTipoDoctoTextBox.Text = ChequeraInfo.NomBan20
                    CveBusqueda1TextBox.Text = ChequeraInfo.CveBusqDefault
                End If
            End If
            Return True
        Catch ex As Exception
            MessageBox.Show("ChequeraTextBox_Valida: " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Checks an invoice number against the supplier's pending invoices and shows its details.
    ''' Blank account or invoice text is accepted without checks. An exception leaves the default
    ''' return value, False.
    ''' </summary>
    Private Function FacturaTextBox_Valida() As Boolean
        Try
            If CveCuentaTextBox.Text.ToString.Trim = "" Then
            Else
                Dim Factura As String = ""

                If String.IsNullOrEmpty(FacturaTextBox.Text) Then
                Else
                    Factura = FacturaTextBox.Text.ToString.Trim

                    ' Factura negativo indica que Saldará Facts UC
                    If Factura > 0 Then

                        ' The pending list is fetched once, for the account entered at that
                        ' moment.
                        If dtMovtos_NoSaldados Is Nothing Then
                            dtMovtos_NoSaldados = PolizasCHEQUESbal.GetFacturasPorPagar(CveCuentaTextBox.Text)
                        End If

                        Dim rows() As DataRow
                        ' Filters by the invoice number as typed, for example "NumReferencia=123".
                        rows = dtMovtos_NoSaldados.Select("NumReferencia=" & Factura)

                        ' An invoice missing from the pending list only shows a message. The
                        ' function still returns True.
                        If rows IsNot Nothing AndAlso rows.Count > 0 Then
                            MuestraInfoFactura()
                        Else
                            MessageBox.Show("Número de Factura no está en la Ayuda presentada de Facturas Pendientes del Proveedor, o bien ya fué Saldada.",
                                            "", MessageBoxButtons.OK, MessageBoxIcon.Information)

                        End If

                    Else
                        ' A zero or negative invoice skips the pending-list check and shows the
                        ' invoice details directly.
                        MuestraInfoFactura()
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            MessageBox.Show("FacturaTextBox_Valida: " & ex.Message)
        End Try
    End Function


End Class
