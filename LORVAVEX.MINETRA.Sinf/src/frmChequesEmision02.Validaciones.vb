' Validates and saves the header and payment lines of a cheque or transfer emission form. Field
' validators run from control events (Validating, Leave, F4 and double-click help) and fill
' dependent fields such as the description, search key, supplier data and next printed folio. The
' save button re-runs the header checks through FormIsValid and validaTotales, then passes
' everything to CLS_GeneracChequesBAL.EmisionCheque. Several methods share state:
' ChequeDet_DataSet holds the detail rows bound to the grid, dtMovtos_NoSaldados holds pending
' invoices and is loaded only while still Nothing, m_Transferencia holds the destination bank
' data, and the chequera box's Tag holds the selected record id. After a successful save,
' limpiaValores resets the fields and reloads the grid for folio 0.
#Region " Imports "

Imports System.Windows.Forms
Imports System.Drawing
Imports System.Data
Imports System.Data.OleDb
Imports System.Math
Imports System.Drawing.Printing

Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.GLOBAL.CONFIG
Imports LORVAVEX.PROCNASA.GLOBAL.SISTEMA
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.General


Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.SectionsConfig.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.SectionsConfig.EntityObjects

#End Region

Partial Public Class frmChequesEmision02
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

#Region "BarButtonItems Handlers"
    ''' <summary>
    ''' Save handler for btnGuardar. It validates the whole form, asks for confirmation, collects
    ''' the header fields plus supplier and invoice data taken from the first grid row, and hands
    ''' them, together with the detail dataset and transfer data, to EmisionCheque in a single call.
    ''' The Finally block restores the cursor on every path, including the Exit Sub branches inside
    ''' the Try.
    ''' </summary>
    Private Sub btnAceptar_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnGuardar.ItemClick
        Me.Cursor = Cursors.WaitCursor

        Try
            ' FormIsValid shows its own specific message first; this second message only tells the
            ' user that nothing was saved.
            If Not FormIsValid() Then
                MessageBox.Show("No se grabó la información.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.Cursor = Cursors.Default
                Exit Sub
            End If

            Dim sMensaje As String = ""
            sMensaje = "La información se grabará como un Previo de Pago de Documento. ¿Desea continuar?"
            ' lBloqF4 selects the plain save prompt instead of the "previo" wording. The same flag
            ' also blocks the chequera F4 help in Chequeras_Help.
            If lBloqF4 Then
                sMensaje = "Se grabará la información. ¿Desea continuar?"
            End If

            If System.Windows.Forms.MessageBox.Show(sMensaje, "", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) = DialogResult.Yes Then
                '********TIPO DE DOCUMENTo
                Dim sCveChequera As String = ChequeraTextBox.Text.ToString.Trim

                '*********CHEQUERA
                Dim sId_Chequera As String = ""

                ' A nonzero Tag is the num_doc that the F4 help stored when a chequera was picked.
                ' Without it, the id is fetched by key, and GetChequeraInfo must find the record
                ' or reading .Id fails into the Catch.
                If ChequeraTextBox.Tag IsNot Nothing AndAlso ChequeraTextBox.Tag <> 0 Then
                    sId_Chequera = ChequeraTextBox.Tag.ToString.Trim
                End If
                If sId_Chequera = "" Then
                    Dim oCtl As New CLS_ChequerasBAL
                    Dim oCabeChequera As New CLS_ChequeraInfo()

                    oCabeChequera = DirectCast(oCtl.GetChequeraInfo(sCveChequera), CLS_ChequeraInfo)
                    sId_Chequera = oCabeChequera.Id
                End If


                '********DESCRIPCION TIPO DE DOCUEMNTo
                Dim sNombreChequera As String = DescripTipoDoctoTextBox.Text.ToString.Trim

                '********NUMERO DOCUMENTO(BANCO)
                Dim sFolioCheque As String = FolioChequePrevioTextBox.Text.ToString.Trim

                '***POLIZA**Se usa el numero impreso del cheque
                Dim sFolioPoliza As String = PolizaChequeTextBox.Text.ToString.Trim

                '***CLAVE BUSQUEDA
                Dim sCveBusqueda1 As String = CveBusqueda1TextBox.Text.ToString.Trim

                '***REFERECNCIA
                Dim sReferencia As String = ReferenciaTextBox.Text.ToString.Trim
                '***LEYENDA
                Dim sLeyenda As String = LeyendaTextBox.Text.ToString.Trim

                Dim sImprimeLeyenda As String = ""
                ' The print-legend flag travels as "S" when checked and as an empty string
                ' otherwise.
                If chkImprimirLeyenda.Checked Then
                    sImprimeLeyenda = "S"
                End If

                '***IMPORTE
                Dim dImporte As Double = IIf(MontoChequeTextBox.Text.ToString.Trim = "", 0, MontoChequeTextBox.Text.ToString.Trim)
                ' Invoice, supplier account, name, id and RFC are all read from the first detail
                ' row only. FormIsValid has already ensured at least one current row exists.
                Dim oDataRowP As DataRow = GridView.GetDataRow(0)


                Dim dNumFactura As Long = CLng(oDataRowP.Item("NumFactura"))
                Dim sCtaProv As String = oDataRowP.Item("CveBen18")
                Dim sNomProv As String = oDataRowP.Item("DesBen18")
                Dim dIdProveed As Integer = CInt(oDataRowP.Item("IdSupplier"))
                Dim sRFCProveedor As String = oDataRowP.Item("RFCSupplier").ToString.Trim()


                '*************Se agrega el uuid
                Dim dIVA_acred As Double = CDbl(oDataRowP.Item("IVAacreditable"))
                Dim dRowFactura() As DataRow
                ' Picks the UUID of the first pending movement for this invoice that has a
                ' non-empty UUIDxml. If no such row exists, an empty UUID is sent.
                dRowFactura = dtMovtos_NoSaldados.Select(String.Format("NumReferencia = {0} and UUIDxml <> ''", dNumFactura))

                Dim sUUID As String = ""
                If dRowFactura IsNot Nothing AndAlso dRowFactura.Count > 0 Then
                    sUUID = dRowFactura(0).Item("UUIDxml")
                End If

                '****REFERENCIA**NOTA** Código agregado para la configuración de Referencia Numérica en Transferencias Bancarías
                Dim oBALGral As New SinfCore.BusinessLayer.CLS_GeneracChequesBAL
                ' The whole emission, including the detail rows in ChequeDet_DataSet and the
                ' destination data in m_Transferencia, is delegated here. Only its Boolean result
                ' decides the success or error message.
                If oBALGral.EmisionCheque(sCveChequera, sId_Chequera, sFolioCheque, sFolioPoliza, sCtaProv, _
                                           sCveBusqueda1, sLeyenda, dNumFactura, dImporte, dIVA_acred, sReferencia, dIdProveed, sRFCProveedor, _
                        sNomProv, sNombreChequera, ChequeDet_DataSet, sImprimeLeyenda, m_Transferencia, m_FolioPolizaParametro, sUUID) = True Then


                    MessageBox.Show("Proceso terminado con éxito.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    limpiaValores()


                    ' When a folio parameter greater than zero is set, the form closes after one
                    ' successful save instead of staying open for the next entry.
                    If FolioPolizaParametro > 0 Then
                        Me.Close()
                        Me.Dispose()
                    End If
                Else
                    MessageBox.Show("Error al grabar.")
                End If
            Else
                ' The user answered No. Exit Sub still passes through Finally, so the cursor is
                ' reset.
                MessageBox.Show("No se llevó a cabo el Proceso.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

        Catch Ex As Exception
            MessageBox.Show("btnAceptar_ItemClick: " & Ex.Message)
            Me.Cursor = Cursors.Default
            Exit Sub
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Only reveals the posting-date panel; nothing is saved by this handler itself.
    ''' </summary>
    Private Sub GuardaryContabilizarBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles GuardaryContabilizarBarButtonItem.ItemClick
        Try
            FechaPolizaPanelControl.Visible = True
        Catch ex As Exception
            MessageBox.Show("GuardaryContabilizarBarButtonItem_ItemClick: " & ex.Message)
            Exit Sub
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Reloads the detail dataset for the folio typed in FolioChequePrevioTextBox and rebinds the
    ''' grid to its HeaderTable. Rows with num_doc 0 are excluded by the filter. CInt fails on blank
    ''' or non-numeric text, which is shown by the Catch; limpiaValores sets the folio to "0"
    ''' beforehand so the reload after a save succeeds.
    ''' </summary>
    Private Sub refreshGrid()
        Try
            Dim dPoliza As Integer = CInt(FolioChequePrevioTextBox.Text)
            ChequeDet_DataSet = New CLS_BookDataset("cxpDB00pt18_det", "Folio18=" & dPoliza & " AND num_doc > 0")

            GridControl.DataSource = ChequeDet_DataSet.HeaderTable


            ' Adds a footer total of the amounts to pay. With the "n" format and two default
            ' decimals, 1234.5 appears as "$1,234.50" in a culture using commas for thousands.
            GridView.Columns("CantPagarProv").SummaryItem.SummaryType = DevExpress.Data.SummaryItemType.Sum
            GridView.Columns("CantPagarProv").SummaryItem.DisplayFormat = "${0:n}"
        Catch ex As Exception
            MessageBox.Show("refreshGrid: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the save-time checks in order: required header fields, chequera exists, amount numeric
    ''' and positive, at least one current detail row, and detail total equal to the cheque amount.
    ''' The first failure shows its message and returns False. An exception shows its message and
    ''' the function yields its default False.
    ''' </summary>
    Private Function FormIsValid() As Boolean
        ' A blank printed folio is turned into "0" before the required-field check, so that field
        ' is never the one that blocks the save.
        If PolizaChequeTextBox.Text = "" Then PolizaChequeTextBox.Text = "0"

        Try
            If ChequeraTextBox.Text = "" Or FolioChequePrevioTextBox.Text = "" Or CveBusqueda1TextBox.Text = "" Or MontoChequeTextBox.Text = "" Then
                MessageBox.Show("Todos los campos del Encabezado deben estar llenos;", "", MessageBoxButtons.OK)
                Return False
            End If

            If Not ChequeraTextBox_Valida() Then
                Return False
            End If

            If Not CantidadChequeTextBox_Valida() Then
                Return False
            End If

            If ChequeDet_DataSet Is Nothing Then
                MessageBox.Show("No ha capturado ninguna partida de Pagos, favor de verificar;")
                Return False
            End If

            ' Select with CurrentRows skips rows deleted in the dataset, so a detail table where
            ' every row was removed counts as empty.
            If ChequeDet_DataSet.HeaderTable.Select("", "", DataViewRowState.CurrentRows).Length = 0 Then
                MessageBox.Show("No ha capturado ninguna partida de Pagos, favor de verificar;")
                Return False
            End If

            If Not validaTotales() Then
                Return False
            End If

            Return True
        Catch ex As Exception
            MessageBox.Show("FormIsValid: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sums CantPagarProv over the current detail rows, counting DBNull as 0, and compares the sum
    ''' with the cheque amount after rounding both to 2 decimals. Example: an amount of 1500 and
    ''' rows of 999.999 and 500 give a total of 1499.999, which rounds to 1500.00, so they match.
    ''' Any exception returns False.
    ''' </summary>
    Private Function validaTotales() As Boolean
        Try
            Dim dMonto As Double = 0
            Dim dTotal As Double = 0

            If MontoChequeTextBox.Text = "" Then MontoChequeTextBox.Text = "0"
            dMonto = CDbl(MontoChequeTextBox.Text)

            For Each oDtRow As System.Data.DataRow In ChequeDet_DataSet.HeaderTable.Select("", "", DataViewRowState.CurrentRows)
                With oDtRow
                    dTotal += IIf(IsDBNull(.Item("CantPagarProv")), 0, .Item("CantPagarProv"))
                End With
            Next


            ' Math.Round without a MidpointRounding argument uses banker's rounding, so a value
            ' such as 0.125 rounds to 0.12.
            If Math.Round(dMonto, 2) <> Math.Round(dTotal, 2) Then
                MessageBox.Show("La suma del total de Pagos [$" & dTotal.ToString.Trim & "] no cuadra con el Monto del Cheque, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If

            Return True
        Catch ex As Exception
            MessageBox.Show("validaTotales: " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Resets the entry fields after a save, runs the clear button logic and reloads the grid for
    ''' folio "0". The chequera key is kept, and focus returns to it for the next document.
    ''' </summary>
    Private Sub limpiaValores()
        LeyendaTextBox.Text = LeyendaDefault
        DescripTipoDoctoTextBox.Text = ""
        FolioChequePrevioTextBox.Text = "0"
        PolizaChequeTextBox.Text = ""
        ReferenciaTextBox.Text = ""
        MontoChequeTextBox.Text = ""

        btnClear_Click(btnClear, New System.EventArgs)
        refreshGrid()
        SaldoPendienteLabel.Text = ""
        SaldoIVALabel.Text = ""
        ChequeraTextBox.Focus()
    End Sub

    ''' <summary>
    ''' Looks up the typed chequera, by key and Tag id when a nonzero Tag is present and by key
    ''' alone otherwise. A blank box passes, since FormIsValid checks for required fields
    ''' separately.
    ''' </summary>
    Private Function ChequeraTextBox_Valida() As Boolean
        Try
            Dim sCveChequera As String = ""
            Dim sId_Chequera As String = ""

            If Not String.IsNullOrEmpty(ChequeraTextBox.Text) Then
                sCveChequera = ChequeraTextBox.Text.ToString.Trim
                If ChequeraTextBox.Tag IsNot Nothing AndAlso ChequeraTextBox.Tag <> 0 Then
                    sId_Chequera = ChequeraTextBox.Tag.ToString.Trim
                End If

                Dim oCtl As New CLS_ChequerasBAL
                Dim oCabeChequera As New CLS_ChequeraInfo()
                If sId_Chequera = "" Then
                    oCabeChequera = DirectCast(oCtl.GetChequeraInfo(sCveChequera), CLS_ChequeraInfo)
                Else
                    oCabeChequera = DirectCast(oCtl.GetChequeraInfo(sCveChequera, CInt(sId_Chequera)), CLS_ChequeraInfo)
                End If

                ' An unknown chequera clears the key and description and restores the search key
                ' "CHE". Returning False cancels ChequeraTextBox_Validating, so focus stays in the
                ' box.
                If oCabeChequera Is Nothing Then
                    MessageBox.Show("Tipo de Documento no existe en el Catálogo, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    ChequeraTextBox.Text = ""
                    DescripTipoDoctoTextBox.Text = ""
                    CveBusqueda1TextBox.Text = "CHE"
                    Return False
                End If

                '********DESCRIPCION TIPO DE DOCUEMNTo
                DescripTipoDoctoTextBox.Text = oCabeChequera.NomBan20

                '***CLAVE BUSQUEDA
                CveBusqueda1TextBox.Text = oCabeChequera.CveBusqDefault
            End If

            Return True
        Catch ex As Exception
            MessageBox.Show("ChequeraTextBox_Valida: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Runs only when an account is entered and an invoice number is typed. A positive number is
    ''' checked against the pending invoices of that account, which are loaded only while
    ''' dtMovtos_NoSaldados is still Nothing. A missing invoice only produces an informational
    ''' message, and the method still returns True. A number of zero or less goes to
    ''' MuestraInfoFactura.
    ''' </summary>
    Private Function FacturaTextBox_Valida() As Boolean
        Try
            If CveCuentaTextBox.Text.ToString.Trim <> "" Then
                Dim sNumFactura As String = ""
                If Not String.IsNullOrEmpty(FacturaTextBox.Text) Then
                    sNumFactura = FacturaTextBox.Text.ToString.Trim

                    If CDbl(sNumFactura) > 0 Then
                        If dtMovtos_NoSaldados Is Nothing Then
                            '****Datos del documento origen
                            dtMovtos_NoSaldados = PolizasCHEQUESbal.GetFacturasPorPagar(CveCuentaTextBox.Text)
                        End If

                        Dim oDtRow() As DataRow = dtMovtos_NoSaldados.Select(String.Format("NumReferencia='{0}'", sNumFactura))
                        If oDtRow Is Nothing OrElse oDtRow.Count <= 0 Then
                            MessageBox.Show("Número de Factura no está en la Ayuda presentada de Facturas Pendientes del Proveedor, o bien ya fué Saldada.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    Else
                        MuestraInfoFactura()
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            MessageBox.Show("FacturaTextBox_Valida: " & ex.Message)
        End Try
    End Function

    ' Account whose supplier data last filled the transfer destination fields.
    Private m_CveCtaTransferencia As String = ""

    ''' <summary>
    ''' Validates the accounting account typed for the payment line and fills supplier fields from
    ''' the SAT supplier data. It also seeds the transfer destination data in m_Transferencia. The
    ''' account must exist and have NivelSum equal to 8; otherwise the account, supplier id, RFC and
    ''' description are cleared and False is returned. Any exception also returns False.
    ''' </summary>
    Private Function CveCuentaTextEdit_Valida() As Boolean
        Try
            Dim ClaveCuenta As String = ""
            If Not String.IsNullOrEmpty(CveCuentaTextBox.Text) Then
                ConceptoDetTextBox.Text = String.Empty
                ClaveCuenta = CveCuentaTextBox.Text.ToString.Trim

                Dim cCtaCon As New CLS_CuentaContableBAL
                Dim oCuenta As New CLS_CuentaContableInfo()

                oCuenta = DirectCast(cCtaCon.GetCuentaInfo(ClaveCuenta), CLS_CuentaContableInfo)
                If oCuenta Is Nothing Then
                    MessageBox.Show("Cuenta contable no existe en el Catálogo, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    CveCuentaTextBox.Text = ""
                    IdProveedTextBox.Text = ""
                    RFCProveedorTextBox.Text = ""
                    DescripCuentaTextBox.Text = ""
                    Return False
                End If

                '*****Valida si la cuenta es de Nivel 8
                If oCuenta IsNot Nothing AndAlso oCuenta.NivelSum <> 8 Then
                    MessageBox.Show("Cuenta seleccionada no es de Nivel 8, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    CveCuentaTextBox.Text = ""
                    IdProveedTextBox.Text = ""
                    RFCProveedorTextBox.Text = ""
                    DescripCuentaTextBox.Text = ""
                    Return False
                End If

                Dim oDtSupplier As DataTable = New CLS_eSuppierBAL().GetInfoSATProveedor(ClaveCuenta)

                ' The supplier id defaults to "0" and is replaced by Num_doc from the first
                ' supplier row when one exists.
                IdProveedTextBox.Text = "0"
                DescripCuentaTextBox.Text = oCuenta.Descripcion

                If oDtSupplier IsNot Nothing AndAlso oDtSupplier.Rows.Count > 0 Then
                    IdProveedTextBox.Text = oDtSupplier.Rows(0).Item("Num_doc").ToString.Trim
                End If


                '**********Caso especial era por un cliente con cuenta diferente a la central**********
                If RFCProveedorTextBox.Text.Trim = "" OrElse CONFIG.LicenseSerial = "XXXX-XXXX-X000-0000" Then
                    If oDtSupplier IsNot Nothing AndAlso oDtSupplier.Rows.Count > 0 Then
                        RFCProveedorTextBox.Text = oDtSupplier.Rows(0).Item("RFC").ToString.Trim
                    End If
                End If

                ' Created lazily with blank destination fields and the current time as the
                ' transaction date, so the blank checks below always have strings to trim.
                If m_Transferencia Is Nothing Then
                    m_Transferencia = New CLS_TransferenciaInfo
                    m_Transferencia.EsTransferencia = ""
                    m_Transferencia.CuentaDestino = ""
                    m_Transferencia.BancoDestinoNacional = ""
                    m_Transferencia.BancoDestinoExtanjero = ""

                    m_Transferencia.FechaTransaccion = Now
                End If

                ' Destination fields are filled from the supplier only while blank, so values
                ' already set are kept when the same account is validated again. Another
                ' account clears them first, so they are not the previous supplier's.
                If m_CveCtaTransferencia <> "" AndAlso m_CveCtaTransferencia <> ClaveCuenta Then
                    m_Transferencia.CuentaDestino = ""
                    m_Transferencia.BancoDestinoNacional = ""
                    m_Transferencia.BancoDestinoExtanjero = ""
                End If
                m_CveCtaTransferencia = ClaveCuenta
                If m_Transferencia.CuentaDestino.ToString.Trim = "" Then
                    If oDtSupplier IsNot Nothing AndAlso oDtSupplier.Rows.Count > 0 Then
                        m_Transferencia.CuentaDestino = oDtSupplier.Rows(0).Item("CtaDestSAT").ToString.Trim
                    End If
                End If

                If m_Transferencia.BancoDestinoNacional.ToString.Trim = "" Then
                    If oDtSupplier IsNot Nothing AndAlso oDtSupplier.Rows.Count > 0 Then
                        m_Transferencia.BancoDestinoNacional = oDtSupplier.Rows(0).Item("BancoDestNalSAT").ToString.Trim
                    End If
                End If

                If m_Transferencia.BancoDestinoExtanjero.ToString.Trim = "" Then
                    If oDtSupplier IsNot Nothing AndAlso oDtSupplier.Rows.Count > 0 Then
                        m_Transferencia.BancoDestinoExtanjero = oDtSupplier.Rows(0).Item("BancoDestExtranjeroSAT").ToString.Trim
                    End If
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("CveCuentaTextEdit_Valida: " & ex.Message)
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Rejects non-numeric text by clearing it. A zero or negative amount is rejected only once the
    ''' grid has rows, so an empty amount or an empty grid passes here.
    ''' </summary>
    Private Function CantidadChequeTextBox_Valida() As Boolean
        Try
            If MontoChequeTextBox.Text <> "" AndAlso Not IsNumeric(MontoChequeTextBox.Text) Then
                MessageBox.Show("Campo CantidadCheque no es númerico, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                MontoChequeTextBox.Text = ""
                Return False
            End If
            If GridView.RowCount > 0 AndAlso Not String.IsNullOrEmpty(MontoChequeTextBox.Text) AndAlso CDbl(MontoChequeTextBox.Text.ToString.Trim) <= 0 Then
                MessageBox.Show("Cantidad del Cheque no puede ser Cero, o negativo.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If

        Catch ex As Exception
            MessageBox.Show("CantidadChequeTextBox_Valida: " & ex.Message)
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Same numeric and positive checks as for the cheque amount, applied to the line payment
    ''' amount without depending on the grid. Blank text passes.
    ''' </summary>
    Private Function CantidadPagoTextBox_Valida() As Boolean
        Try
            If CantidadPagoTextBox.Text <> "" AndAlso Not IsNumeric(CantidadPagoTextBox.Text) Then
                MessageBox.Show("Campo a Pagar no es númerico, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                CantidadPagoTextBox.Text = ""
                Return False
            End If
            If Not String.IsNullOrEmpty(CantidadPagoTextBox.Text) AndAlso CDbl(CantidadPagoTextBox.Text.ToString.Trim) <= 0 Then
                MessageBox.Show("Cantidad a Pagar no puede ser Cero, o negativo.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
        Catch ex As Exception
            MessageBox.Show("CantidadPagoTextBox_Valida: " & ex.Message)
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Only checks that the creditable VAT is numeric when it is filled in. Blank text passes.
    ''' </summary>
    Private Function IVAacreeditableTextBox_Valida() As Boolean
        Try
            If IVAacreeditableTextBox.Text <> "" AndAlso Not IsNumeric(IVAacreeditableTextBox.Text) Then
                MessageBox.Show("Campo IVAacreeditable no es númerico, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                IVAacreeditableTextBox.Text = ""
                Return False
            End If
            Return True
        Catch ex As Exception
            MessageBox.Show("IVAacreeditableTextBox_Valida: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Fills the payment amount and the pending-balance label from the first pending movement
    ''' matching the invoice number. The filter concatenates the text unquoted, so NumReferencia is
    ''' compared as a number. An invoice of "0" or blank clears both balance labels.
    ''' </summary>
    Private Sub MuestraInfoFactura()
        Try
            If dtMovtos_NoSaldados Is Nothing Then
                dtMovtos_NoSaldados = PolizasCHEQUESbal.GetFacturasPorPagar(CveCuentaTextBox.Text)
            End If
            Dim oDtRow() As DataRow = dtMovtos_NoSaldados.Select("NumReferencia=" & FacturaTextBox.Text)

            If oDtRow IsNot Nothing AndAlso oDtRow.Count > 0 Then
                Dim SaldoPendienteFactura As Double = oDtRow(0).Item("SALDO_PENDIENTE")
                CantidadPagoTextBox.Text = SaldoPendienteFactura

                SaldoPendienteLabel.Text = "Saldo Pendiente: $" & SaldoPendienteFactura

                Dim dSaldoIVA As Double = oDtRow(0).Item("SaldoIVA_factura")
                Dim dIVA_Factura As Double = oDtRow(0).Item("IVA_Factura")
            End If
            If FacturaTextBox.Text = "0" Or FacturaTextBox.Text = "" Then
                SaldoPendienteLabel.Text = ""
                SaldoIVALabel.Text = ""
            End If
        Catch ex As Exception
            MessageBox.Show("MuestraInfoFactura: " & ex.Message)
        End Try
    End Sub

#Region " ChequeraTextBox "
    ''' <summary>
    ''' Cancelling Validating keeps focus in the chequera box until a catalogue chequera is entered
    ''' or the box is left blank.
    ''' </summary>
    Private Sub ChequeraTextBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ChequeraTextBox.Validating
        If Not ChequeraTextBox_Valida() Then
            e.Cancel = True
        End If
    End Sub

    Private Sub ChequeraTextBox_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChequeraTextBox.DoubleClick
        Chequeras_Help(sender)
    End Sub
    Private Sub ChequeraTextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChequeraTextBox.GotFocus
        SetProgramMessage("<F4> Ayuda de Tipo de Documentos de Pago")
    End Sub
    ''' <summary>
    ''' F4 and double-click both open the same chequera help.
    ''' </summary>
    Private Sub ChequeraTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ChequeraTextBox.KeyDown
        If e.KeyCode = Keys.F4 Then
            Chequeras_Help(sender)
        End If
    End Sub
    Private Sub ChequeraTextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ChequeraTextBox.KeyPress
    End Sub
    ''' <summary>
    ''' Clears the status hint. When a chequera is entered and either a default chequera account or
    ''' m_CargaFolioSigAut is configured, the next printed folio is proposed: if GetFolSigCheq
    ''' returns 120, the box shows 121, and a result of 0 or less leaves it blank. Clearing the
    ''' chequera also clears the printed folio.
    ''' </summary>
    Private Sub ChequeraTextBox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChequeraTextBox.Leave
        SetProgramMessage("")

        If Not String.IsNullOrWhiteSpace(ChequeraTextBox.Text) AndAlso ConfigGralInfo IsNot Nothing AndAlso _
            (ConfigGralInfo.CtaChequeraDefault > 0 OrElse m_CargaFolioSigAut > 0) Then
            Dim sFolSig As Integer = GetFolSigCheq(If(Not String.IsNullOrWhiteSpace(ChequeraTextBox.Text), ChequeraTextBox.Text, 0))
            If sFolSig > 0 Then
                PolizaChequeTextBox.Text = sFolSig + 1
            Else
                PolizaChequeTextBox.Text = ""
            End If
        ElseIf String.IsNullOrWhiteSpace(ChequeraTextBox.Text) Then
            PolizaChequeTextBox.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Shows a lookup over the chequera catalogue, with columns passed as field name and caption
    ''' pairs. The chosen row puts CveCon20 in the box's text and num_doc in its Tag, and
    ''' ChequeraTextBox_Valida and the save handler later read that Tag as the chequera id. Nothing
    ''' happens while lBloqF4 is set.
    ''' </summary>
    Private Sub Chequeras_Help(ByVal sender As Object)
        Try
            If lBloqF4 Then Exit Sub

            SetProgramMessage("Obteniendo la ayuda de Tipos de Documentos de Pago.")

            Dim drwAyuda As System.Data.DataRow = ayudaF4x_( _
                    New CLS_ChequerasBAL().GetSimpleHelpTable, "", "Ayuda de Tipos de Documentos de Pago", "num_doc", "Id", "CveCon20", "Cta.Contable", "NomBan20", "Descripción", "CveBusqDefault", "CveBusq.")

            If drwAyuda IsNot Nothing Then
                sender.Text = drwAyuda.Item("CveCon20").ToString.Trim
                sender.Tag = drwAyuda.Item("num_doc")
            End If
        Catch ex As Exception
            MessageBox.Show("Chequeras_Help: " & ex.Message)

        End Try
    End Sub
#End Region

#Region "FolioChequePrevioTextBox "
    ''' <summary>
    ''' Double-click and F4 open the help of pending folios through ChequesNoContabilizados_Help.
    ''' </summary>
    Private Sub FolioChequePrevioTextBox_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles FolioChequePrevioTextBox.DoubleClick
        ChequesNoContabilizados_Help(sender)
    End Sub
    Private Sub FolioChequePrevioTextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles FolioChequePrevioTextBox.GotFocus
        SetProgramMessage("<F4> Ayuda de Folios Pendientes")
    End Sub
    Private Sub FolioChequePrevioTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles FolioChequePrevioTextBox.KeyDown
        If e.KeyCode = Keys.F4 Then
            ChequesNoContabilizados_Help(sender)
        End If
    End Sub
    Private Sub FolioChequePrevioTextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles FolioChequePrevioTextBox.KeyPress
    End Sub

#End Region

End Class
