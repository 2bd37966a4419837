' Handles the detail-entry fields and buttons of a cheque-issuing form. It loads a cheque that is
' not yet posted by its folio, and it looks up accounts, payable invoices and search keys through
' F4 help dialogs. It then adds or edits detail lines in the grid. ChequesNoContabilizados_Help
' fills dt_00PT18 and calls FolioChequePrevioTextBox_Leave, which rebinds the grid and copies
' header values from that table into the fields. Picking an account or invoice refreshes
' dtMovtos_NoSaldados and the invoice totals. btnAceptt_Click validates through ValidaPartida,
' writes the line, clears the entry fields through btnClear_Click and then sets the cheque amount
' from the grid's sum.
Imports DevExpress.Data
Imports DevExpress.XtraGrid.Views.Grid

Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects

Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf

Partial Public Class frmChequesEmision02
    Inherits WinForms.eBookGeneralRibbonForm

    ''' <summary>
    ''' Business object whose GetFacturasPorPagar returns the unsettled invoices of a supplier
    ''' account.
    ''' </summary>
    Private PolizasCHEQUESbal As New CLS_PolizasCHEQUESbal
    ''' <summary>
    ''' Unsettled invoices of the current supplier account. CuentaContableProveedor reloads it when
    ''' the account passes validation, and FacturasCxP_Help reloads it before showing its help.
    ''' </summary>
    Private dtMovtos_NoSaldados As DataTable

    ''' <summary>
    ''' Chooses between appending a new grid row and overwriting the focused one in btnAceptt_Click.
    ''' It also turns on the duplicate check in ValidaPartida. It starts True and btnClear_Click
    ''' sets it back to True.
    ''' </summary>
    Private bNewRow As Boolean = True

    ''' <summary>
    ''' Total and IVA of the invoice picked in FacturasCxP_Help. Both are set there just before
    ''' CalcularIVAAcreditable runs.
    ''' </summary>
    Private totalFactura As Double
    Private ivatotal As Double

#Region "FolioChequePrevioTextBox"

    ''' <summary>
    ''' Loads a cheque by folio. The grid gets its detail rows, and the header fields come from the
    ''' dt_00PT18 row whose num_doc matches. ChequesNoContabilizados_Help also calls this directly
    ''' after a pick.
    ''' </summary>
    Private Sub FolioChequePrevioTextBox_Leave(sender As Object, e As EventArgs) Handles FolioChequePrevioTextBox.Leave

        Try
            SetProgramMessage("")

            ' The text is converted implicitly to Integer, so empty or non-numeric text throws
            ' here. The Catch then reports it before the grid is touched.
            Dim numDocFolio As Integer = FolioChequePrevioTextBox.Text

            ' Example: folio 57 gives the filter "Folio18=57 AND num_doc > 0". Rebinding replaces
            ' whatever detail lines the grid showed before.
            ChequeDet_DataSet = New CLS_BookDataset("cxpDB00pt18_det", "Folio18=" & numDocFolio & " AND num_doc > 0")
            GridControl.DataSource = ChequeDet_DataSet.HeaderTable

            ''Para que al cambio ya aparezca la sumatoria
            GridView.Columns("CantPagarProv").SummaryItem.SummaryType = SummaryItemType.Sum
            ' Under a culture with comma grouping, a total of 1234.5 displays as "$1,234.50".
            GridView.Columns("CantPagarProv").SummaryItem.DisplayFormat = "${0:n}"

            ''trae los datos para los campos relacionados
            If CDbl(FolioChequePrevioTextBox.Text) > 0 Then

                ' A folio of 0, which ChequesNoContabilizados_Help writes when nothing is pending,
                ' skips this block. The header fields then keep their current values.
                Dim datosCheques As DataRow()

                ' dt_00PT18 comes from ChequesNoContabilizados_Help. If it is Nothing or has no
                ' matching row, the lines below throw after the grid has already been rebound, and
                ' the Catch shows the message.
                datosCheques = dt_00PT18.Select("num_doc=" & FolioChequePrevioTextBox.Text)

                PolizaChequeTextBox.Text = datosCheques(0)("NumPol18").ToString.Trim
                CveBusqueda1TextBox.Text = datosCheques(0)("CveBu118").ToString.Trim
                LeyendaTextBox.Text = datosCheques(0)("Leyend18").ToString.Trim
                MontoChequeTextBox.Text = datosCheques(0)("Import18").ToString.Trim
                ReferenciaTextBox.Text = datosCheques(0)("Refere18").ToString.Trim

                'PROPIEDADES DE TRANSFERENCIAS
                m_Transferencia = New CLS_TransferenciaInfo
                ' A fresh transfer object is built for every loaded cheque, so no transfer data
                ' from an earlier cheque carries over.
                m_CveCtaTransferencia = ""
                With m_Transferencia
                    .EsTransferencia = datosCheques(0)("EsTransferencia").ToString.Trim
                    .BancoDestinoExtanjero = datosCheques(0)("BancoDestExt").ToString.Trim
                    .BancoDestinoNacional = datosCheques(0)("BancoDestNal").ToString.Trim
                    .CuentaDestino = datosCheques(0)("CtaDest").ToString.Trim
                    ' A null transaction date falls back to the current date and time.
                    .FechaTransaccion = CDate(IIf(Not IsDBNull(datosCheques(0)("FechaTransaccion")), datosCheques(0)("FechaTransaccion"), Now))
                    ' A blank transfer type becomes "DEFA".
                    .TipoTransferencia = If(datosCheques(0)("TipoTransferencia").ToString.Trim = "", "DEFA", datosCheques(0)("TipoTransferencia").ToString.Trim)
                End With

                ' A non-empty legend ticks the print box. An empty one leaves the box as it was
                ' and does not untick it.
                If LeyendaTextBox.Text <> "" Then
                    chkImprimirLeyenda.Checked = True
                End If

            End If

        Catch ex As Exception
            MessageBox.Show("FolioChequePrevioTextBox_Leave: " & ex.Message)
        End Try

    End Sub

#End Region

#Region "ChequesNoContabilizados_Help"

    ''' <summary>
    ''' Does nothing while lBloqF4 is set. It passes the chequebook key and its Tag, converted to
    ''' Integer, to get the cheques not yet posted. The result is stored in dt_00PT18, which
    ''' FolioChequePrevioTextBox_Leave reads later.
    ''' </summary>
    Private Sub ChequesNoContabilizados_Help(sender As Object)

        Try

            If lBloqF4 Then Exit Sub

            SetProgramMessage("Obteniendo la ayuda de Documentos del Tipo de Documentos.")

            Dim CHEQUES_AFECT_BALs As CLS_ImprimeContabilizChequeBAL
            CHEQUES_AFECT_BALs = New CLS_ImprimeContabilizChequeBAL

            ' The chequebook Tag must hold integer text. A Nothing or non-numeric Tag throws, and
            ' the Catch reports it.
            dt_00PT18 = CHEQUES_AFECT_BALs.GetChequesSinContabilizarDeChequera(ChequeraTextBox.Text, CInt(ChequeraTextBox.Tag.ToString.Trim))

            If Not dt_00PT18 Is Nothing AndAlso dt_00PT18.Rows.Count > 0 Then

                Dim reg_x As DataRow

                ' After the table, filter, title and flag, the arguments come in pairs: a column
                ' name followed by its caption.
                reg_x = Funciones.ayudaF4x__CxC(dt_00PT18, "", "Ayuda de Documentos sin Contabilizar", False, "num_Doc", "Folio", "CveBen18", "Cuenta Benef.", "DesBen18", "Beneficiario", "NumFactura", "#Factura", "refere18", "Referencia", "Import18", "$Importe")
                If Not IsNothing(reg_x) Then
                    sender.Text = reg_x("num_Doc").ToString.Trim
                    sender.Tag = reg_x("num_Doc")
                    ' Calls the Leave handler directly so the picked cheque loads at once. That
                    ' handler reads FolioChequePrevioTextBox, so the pick only takes effect when
                    ' sender is that box.
                    FolioChequePrevioTextBox_Leave(FolioChequePrevioTextBox, New EventArgs)
                End If
            Else
                MessageBox.Show("Tipo de Documentos seleccionado, no tiene Documentos sin Contabilizar, para poder Editarlos.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' "0" is the folio that FolioChequePrevioTextBox_Leave treats as no cheque.
                FolioChequePrevioTextBox.Text = "0"
            End If

        Catch ex As Exception
            MessageBox.Show("ChequesNoContabilizados_Help: " & ex.Message)
        End Try

    End Sub

#End Region

#Region "Facturas"

    Private Sub FacturaTextBox_DoubleClick(sender As Object, e As EventArgs) Handles FacturaTextBox.DoubleClick
        FacturasCxP_Help(sender)
    End Sub

    Private Sub FacturaTextBox_GotFocus(sender As Object, e As EventArgs) Handles FacturaTextBox.GotFocus
        SetProgramMessage("<F4> Ayuda de Facturas X Pagar")
    End Sub

    Private Sub FacturaTextBox_KeyDown(sender As Object, e As KeyEventArgs) Handles FacturaTextBox.KeyDown
        If e.KeyCode = Keys.F4 Then FacturasCxP_Help(sender)
    End Sub

    Private Sub FacturaTextBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles FacturaTextBox.KeyPress
        ' Only digits and control keys such as Backspace get through.
        If Char.IsControl(e.KeyChar) = False AndAlso Char.IsNumber(e.KeyChar) = False Then
            e.Handled = True
        End If
    End Sub

    Private Sub FacturaTextBox_Leave(sender As Object, e As EventArgs) Handles FacturaTextBox.Leave

        SetProgramMessage("")

        Try

            ' MuestraInfoFactura runs first, so the description fields are current before the
            ' concept is built from them.
            MuestraInfoFactura()

            'cargar los conceptos
            If String.IsNullOrWhiteSpace(ConceptoDetTextBox.Text) Then
                ' Example: policy "12", description "PROV X" and invoice "345" give "12/PROV X
                ' 345". A concept the user already typed is kept.
                ConceptoDetTextBox.Text = $"{PolizaChequeTextBox.Text}/{DescripCuentaTextBox.Text} {FacturaTextBox.Text}"
            End If

        Catch ex As Exception
            MessageBox.Show("FacturaTextBox_Leave: " & ex.Message)
        End Try

    End Sub

    Private Sub FacturaTextBox_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles FacturaTextBox.Validating
        ' Cancelling keeps the focus in the invoice box until FacturaTextBox_Valida passes.
        If FacturaTextBox_Valida() = False Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' Needs a supplier account first. After a pick, it puts the invoice number into sender and the
    ''' pending balance into the payment amount. It then sets the invoice totals, computes the
    ''' creditable IVA and refreshes the invoice display.
    ''' </summary>
    Private Sub FacturasCxP_Help(sender As Object)

        Try
            'verificar si esta vacia la cve.cuenta
            If CveCuentaTextBox.Text.ToString.Trim <> "" Then

                SetProgramMessage("Obteniendo la ayuda de Facturas.")

                'todos los documentos  que no esten saldados de la cuenta contable de proveedor establecida
                dtMovtos_NoSaldados = PolizasCHEQUESbal.GetFacturasPorPagar(CveCuentaTextBox.Text)

                Dim facPend As DataRow

                ' Each Columns("...").ColumnName gives back the same name. It fails at once if the
                ' returned table lacks one of those columns, because Columns returns Nothing for
                ' an unknown name.
                facPend = Funciones.ayudaF4x__CxC(dtMovtos_NoSaldados, "", "Ayuda de Facturas X Pagar", False, dtMovtos_NoSaldados.Columns("numReferencia").ColumnName, "#Fact", dtMovtos_NoSaldados.Columns("FechaDcto").ColumnName, "Fecha Fact.", "SALDO_PENDIENTE", "$ Saldo Pendiente", _
                                        dtMovtos_NoSaldados.Columns("ReferenciaMovto").ColumnName, "Referencia", dtMovtos_NoSaldados.Columns("Cargo").ColumnName, "$ Cargos", dtMovtos_NoSaldados.Columns("Credito").ColumnName, "$ Créditos")
                If Not IsNothing(facPend) Then
                    sender.Text = facPend("numReferencia").ToString.Trim
                    sender.Tag = facPend("numReferencia")

                    CantidadPagoTextBox.Text = facPend("SALDO_PENDIENTE")
                    totalFactura = Convert.ToDouble(facPend("Total_Factura"))
                    ivatotal = Convert.ToDouble(facPend("IVA_Factura"))

                    CalcularIVAAcreditable()

                    MuestraInfoFactura()

                End If

            Else
                MessageBox.Show("Debe capturar la Cuenta del Proveedor, para traer sus Facturas Pendientes.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            End If

        Catch ex As Exception
            MessageBox.Show("FacturasCxP_Help: " & ex.Message)
        End Try

    End Sub

#End Region

#Region "Cuentas Contables"

    Private Sub CveCuentaTextBox_DoubleClick(sender As Object, e As EventArgs) Handles CveCuentaTextBox.DoubleClick
        Cuentas_Help(sender)
    End Sub

    Private Sub CveCuentaTextBox_GotFocus(sender As Object, e As EventArgs) Handles CveCuentaTextBox.GotFocus
        SetProgramMessage("<F4> Ayuda de Catálogo de Cuentas")
    End Sub

    Private Sub CveCuentaTextBox_KeyDown(sender As Object, e As KeyEventArgs) Handles CveCuentaTextBox.KeyDown
        ' After the help, the invoices are reloaded for whatever account now sits in the box.
        If e.KeyCode = Keys.F4 Then
            Cuentas_Help(sender)
            CuentaContableProveedor()
        End If
    End Sub

    Private Sub CveCuentaTextBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles CveCuentaTextBox.KeyPress
        If Char.IsControl(e.KeyChar) = False AndAlso Char.IsNumber(e.KeyChar) = False Then
            e.Handled = True
        End If
    End Sub

    Private Sub CveCuentaTextBox_Leave(sender As Object, e As EventArgs) Handles CveCuentaTextBox.Leave
        SetProgramMessage("")
        ' CuentaContableProveedor fetches invoices only when CveCuentaTextEdit_Valida passes.
        CuentaContableProveedor()
    End Sub

    Private Sub CuentaContableProveedor()

        If CveCuentaTextEdit_Valida() Then
            'todos los documentos  que no esten saldados de la cuenta contable de proveedor establecida
            dtMovtos_NoSaldados = PolizasCHEQUESbal.GetFacturasPorPagar(CveCuentaTextBox.Text)
        End If

    End Sub

    Private Sub Cuentas_Help(sender As Object)

        Try
            ' PerformClick raises btnClear_Click, which blanks every entry field, zeroes the
            ' retention values and sets bNewRow back to True. Any half-typed line is lost, and an
            ' edit in progress turns into a new line.
            btnClear.PerformClick()

            SetProgramMessage("Obteniendo la ayuda de Cuentas.")

            Dim reg_x As DataRow

            reg_x = Funciones.ayudaF4x_(dtCuentas_Help, sender.Text, "Ayuda de Catálogo de Cuentas",
                    "CveCtaContable", "Cuenta Contable", "Descripcion", "Descripcion", "TipoCuenta", "Tipo", "NivelSum", "Nivel")
            If Not IsNothing(reg_x) Then
                sender.Text = reg_x("CveCtaContable").ToString.Trim
                sender.Tag = reg_x("CveCtaContable")
            End If

        Catch ex As Exception
            MessageBox.Show("Cuentas_Help: " & ex.Message)
        End Try

    End Sub

    Private Sub CveCuentaTextBox_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles CveCuentaTextBox.Validating
        If CveCuentaTextEdit_Valida() = False Then e.Cancel = True
    End Sub

#End Region

#Region "CveBusquedaTextBox"

    Private Sub CveBusqueda1TextBox_DoubleClick1(sender As Object, e As EventArgs) Handles CveBusqueda1TextBox.DoubleClick
        CveBusqueda_Help(sender)
    End Sub

    Private Sub CveBusqueda1TextBox_GotFocus1(sender As Object, e As EventArgs) Handles CveBusqueda1TextBox.GotFocus
        SetProgramMessage("<F4> Ayuda de Claves de Búsqueda")
    End Sub

    Private Sub CveBusqueda1TextBox_KeyDown1(sender As Object, e As KeyEventArgs) Handles CveBusqueda1TextBox.KeyDown
        If e.KeyCode = Keys.F4 Then CveBusqueda_Help(sender)
    End Sub

    Private Sub CveBusqueda1TextBox_KeyPress1(sender As Object, e As KeyPressEventArgs) Handles CveBusqueda1TextBox.KeyPress
        ' Every printable key is rejected, so the key can only be filled through the help by
        ' double-click or F4.
        If Char.IsControl(e.KeyChar) = False Then e.Handled = True
    End Sub

    Private Sub CveBusqueda1TextBox_Leave1(sender As Object, e As EventArgs) Handles CveBusqueda1TextBox.Leave
        SetProgramMessage("")
    End Sub

    Private Sub CveBusqueda_Help(sender As Object)

        Try
            SetProgramMessage("Obteniendo la ayuda de Claves de Búsqueda.")

            Dim reg_x As DataRow

            reg_x = Funciones.ayudaF4x_(New CLS_ClaveBusquedaBAL().GetSimpleHelpTable, "", "Ayuda de Tipos De Cuenta", "CveBusqueda", "Clave", "Descripcion", "Descripcion", "", "", "", "")
            If Not IsNothing(reg_x) Then
                sender.Text = reg_x("CveBusqueda").ToString.Trim
                ' Unlike the other helps, this one stores the description in the Tag, not the key.
                sender.Tag = reg_x("Descripcion")
            End If

        Catch ex As Exception
            MessageBox.Show("CveBusqueda_Help: " & ex.Message)
        End Try

    End Sub

#End Region

#Region "cantidades"

    Private Sub MontoChequeTextBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles MontoChequeTextBox.KeyPress
        'no hay nada que validar
    End Sub

    Private Sub MontoChequeTextBox_Leave(sender As Object, e As EventArgs) Handles MontoChequeTextBox.Leave
        ' Leaving the amount always sends focus to the account box, whatever direction the user
        ' tabbed.
        CveCuentaTextBox.Focus()
    End Sub

    Private Sub MontoChequeTextBox_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MontoChequeTextBox.Validating
        If CantidadChequeTextBox_Valida() = False Then e.Cancel = True
    End Sub

#End Region

#Region "CantidadPagoTextBox"

    Private Sub CantidadPagoTextBox_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles CantidadPagoTextBox.Validating
        If CantidadPagoTextBox_Valida() = False Then e.Cancel = True
    End Sub

    Private Sub CantidadPagoTextBox_KeyDown(sender As Object, e As KeyEventArgs) Handles CantidadPagoTextBox.KeyDown
    End Sub

#End Region

#Region "IVA"

    Private Sub IdProveedTextBox_GotFocus(sender As Object, e As EventArgs) Handles IdProveedTextBox.GotFocus
        ' When the configuration flag is anything other than "S", focus skips from here to the
        ' accept button.
        If ConfigGralInfo.AfectaIVAenChequesCxP <> "S" Then btnAceptt.Focus()
    End Sub

    Private Sub IVAacreeditableTextBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles IVAacreeditableTextBox.KeyPress
        'no hay nada que validar
    End Sub

    Private Sub IVAacreeditableTextBox_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles IVAacreeditableTextBox.Validating
        If IVAacreeditableTextBox_Valida() = False Then e.Cancel = True
    End Sub

    Private Sub IVAacreeditableTextBox_Leave(sender As Object, e As EventArgs) Handles IVAacreeditableTextBox.Leave
        ' After the IVA field, focus goes straight to the accept button so the line can be saved.
        btnAceptt.Focus()
    End Sub

#End Region

#Region "PolizaChequeTextBox"

    Private Sub PolizaChequeTextBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles PolizaChequeTextBox.KeyPress
        If Char.IsControl(e.KeyChar) = False AndAlso Char.IsNumber(e.KeyChar) = False Then
            e.Handled = True
        End If
    End Sub

#End Region

#Region "Validaciones Grales"

    ''' <summary>
    ''' Returns True only when the current entry can be written to the grid. Blank invoice and IVA
    ''' fields become "0", so the emptiness check can fail only on the account or the payment
    ''' amount. The field validators then run in order and the first failure stops. New lines also
    ''' may not repeat an account and invoice pair already in the grid. Any exception returns False.
    ''' </summary>
    Private Function ValidaPartida() As Boolean

        Try

            ''si algo está vacio le pongo 0
            If FacturaTextBox.Text = "" Then
                ' A blank invoice is stored as "0", and that value then goes through
                ' FacturaTextBox_Valida like any other.
                FacturaTextBox.Text = "0"
            End If
            If IVAacreeditableTextBox.Text = "" Then
                IVAacreeditableTextBox.Text = "0"
            End If

            ''Se verifica que los campos no esten vacios
            If (CveCuentaTextBox.Text = "" Or
               CantidadPagoTextBox.Text = "" Or
               IVAacreeditableTextBox.Text = "" Or
               FacturaTextBox.Text = "") Then
                MessageBox.Show("Todos los campos del Detalle deben estar llenos;", "", MessageBoxButtons.OK)
                Return False
            End If

            If CveCuentaTextEdit_Valida() = False Then
                Return False
            End If

            If FacturaTextBox_Valida() = False Then
                Return False
            End If

            If CantidadPagoTextBox_Valida() = False Then
                Return False
            End If

            If IVAacreeditableTextBox_Valida() = False Then
                Return False
            End If

            'verificar que no existe para no volver a repetirlo en rows existentes o rows nuevas
            If bNewRow Then

                Dim lClave As String = CveCuentaTextBox.Text.ToString.Trim
                Dim NumFact As String = FacturaTextBox.Text.ToString.Trim

                ' Example: account "2101" with invoice "345", when a grid row already holds both,
                ' is rejected below. Edits skip this check, so a row can keep its own pair.
                If lClave <> "" And NumFact <> "" Then

                    ' The grid source is the HeaderTable bound in FolioChequePrevioTextBox_Leave.
                    ' DirectCast throws if the source is not a DataTable, and the Catch then
                    ' returns False.
                    Dim dtDetalle As DataTable = DirectCast(GridControl.DataSource, DataTable)

                    For Each dtRow As DataRow In dtDetalle.Rows
                        ' Both sides are trimmed, so stray spaces do not hide a duplicate.
                        If dtRow("CveBen18").ToString.Trim = lClave And _
                           dtRow("NumFactura").ToString.Trim = NumFact Then
                            MessageBox.Show("La Cuenta Contable del Proveedor [" & lClave & "] con la Factura [#" & NumFact & "], ya está ingresada en el Detalle; favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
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

#Region "Botones"

    ''' <summary>
    ''' Validates the entry and then writes it as a new grid row or over the focused row, depending
    ''' on bNewRow. It then clears the fields, recomputes the cheque amount and puts the account
    ''' back for the next line.
    ''' </summary>
    Private Sub btnAceptt_Click(sender As Object, e As EventArgs) Handles btnAceptt.Click

        Try
            If ValidaPartida() = False Then
                MessageBox.Show("No se grabó la información.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' The cursor is reset here because this early exit skips the rest of the handler.
                Me.Cursor = Cursors.Default
                Exit Sub
            End If

            ' The account is saved because btnClear_Click blanks it. It is restored below so the
            ' next line for the same supplier starts with the account filled in.
            Dim cveCuentaActual As String = CveCuentaTextBox.Text
            Dim montoTotal As Double

            If bNewRow Then
                Dim dtDetalle As DataTable = DirectCast(GridControl.DataSource, DataTable)
                Dim nuevaFila As DataRow = dtDetalle.NewRow

                nuevaFila("CveBen18") = CveCuentaTextBox.Text
                nuevaFila("DesBen18") = DescripCuentaTextBox.Text
                nuevaFila("IdSupplier") = IdProveedTextBox.Text
                nuevaFila("RFCSupplier") = RFCProveedorTextBox.Text
                nuevaFila("NumFactura") = FacturaTextBox.Text
                nuevaFila("CantPagarProv") = CantidadPagoTextBox.Text
                nuevaFila("IVAacreditable") = IVAacreeditableTextBox.Text
                nuevaFila("ConceptoDet") = ConceptoDetTextBox.Text
                ' The retention values are form members that btnClear_Click sets to zero. They are
                ' copied with each line as they stand at this moment.
                nuevaFila("RetIVA") = RetIVA
                nuevaFila("RetISR") = RetISR
                nuevaFila("Ret4Fletes") = Ret4Fletes
                nuevaFila("RetIVAxArren") = RetIVAxArren
                nuevaFila("RetISRxArren") = RetISRxArren

                ' Adding the row to the bound table shows it in the grid and feeds the
                ' CantPagarProv sum read below.
                dtDetalle.Rows.Add(nuevaFila)
            Else
                ' Overwrites the focused row. With no row focused, GetDataRow returns Nothing and
                ' the first assignment throws, which the Catch reports.
                Dim filaActual As DataRow = GridView.GetDataRow(GridView.FocusedRowHandle)

                filaActual("CveBen18") = CveCuentaTextBox.Text
                filaActual("DesBen18") = DescripCuentaTextBox.Text
                filaActual("IdSupplier") = IdProveedTextBox.Text
                filaActual("RFCSupplier") = RFCProveedorTextBox.Text
                filaActual("NumFactura") = FacturaTextBox.Text
                filaActual("CantPagarProv") = CantidadPagoTextBox.Text
                filaActual("IVAacreditable") = IVAacreeditableTextBox.Text
                filaActual("ConceptoDet") = ConceptoDetTextBox.Text
                filaActual("RetIVA") = RetIVA
                filaActual("RetISR") = RetISR
                filaActual("Ret4Fletes") = Ret4Fletes
                filaActual("RetIVAxArren") = RetIVAxArren
                filaActual("RetISRxArren") = RetISRxArren
            End If

            ' Clearing sets bNewRow back to True, so the next accept appends a row again.
            btnClear_Click(btnClear, New EventArgs)

            ' The grid's Sum of CantPagarProv becomes the cheque amount. A zero total leaves the
            ' previous amount in place. Example: 1234.5 shows as "1,234.50" where comma grouping
            ' is used, and 5 shows as "5.00".
            montoTotal = CDbl(GridView.Columns("CantPagarProv").SummaryItem.SummaryValue)
            If montoTotal > 0 Then
                MontoChequeTextBox.Text = montoTotal.ToString("#,0.00")
                MontoChequeTextBox.Tag = montoTotal
            End If

            CveCuentaTextBox.Text = cveCuentaActual
            CveCuentaTextBox.Focus()

        Catch ex As Exception
            MessageBox.Show($"btnAceptt_Click: {ex.Message}")
        End Try

    End Sub

    ''' <summary>
    ''' Resets the entry area to a blank new line. It clears the text fields and the balance labels,
    ''' zeroes the five retention values and sets bNewRow to True. Cuentas_Help and btnAceptt_Click
    ''' both run it so that they start from this state.
    ''' </summary>
    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click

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

            RetIVA = 0
            RetISR = 0
            Ret4Fletes = 0
            RetIVAxArren = 0
            RetISRxArren = 0

            SaldoPendienteLabel.Text = ""
            SaldoIVALabel.Text = ""

            CveCuentaTextBox.Focus()

        Catch ex As Exception
            MessageBox.Show($"btnClear_Click: {ex.Message}")
        End Try

    End Sub

#End Region

End Class
