' Handles field-level validation and F4 lookup help for the fields of a form that issues payment
' documents such as cheques and transfers. Each lookup field follows the same pattern. GotFocus
' shows a status hint. F4 or a double-click opens a lookup grid through ayudaF4x_ or ayudaF4x__CxC
' and writes the chosen key into the sender's Text and Tag. Validating calls a *_Valida function
' that shows a message, may clear the bad input, and cancels the focus change. Shared state links
' the steps: the checkbook's Tag feeds the next-folio and unposted-document lookups,
' dtMovtos_NoSaldados caches the account's unpaid invoices, dt_00PT18 holds the unposted documents
' that FolioChequePrevioTextBox_Leave reads back, and m_Transferencia with m_CveCtaTransferencia
' carries transfer destination data between account validations.
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic

Imports LORVAVEX.INTELISIS.BLadeBus
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.ModuleVariables
Imports LORVAVEX.PROCNASA.CNNGlobal
Imports LORVAVEX.PROCNASA.GLOBAL.CONFIG
Imports LORVAVEX.PROCNASA.GLOBAL.TAX
Imports LORVAVEX.PROCNASA.Funciones
Imports LORVAVEX.PROCNASA.Controles

Imports DevExpress.XtraGrid 'MUY IMPORTANTE ESTA LIBRERIA
Imports DevExpress.Data
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraEditors
Imports DevExpress.XtraBars

Imports System.Data.SqlClient

Imports System.ComponentModel

Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks


Partial Public Class frmChequesEmision03
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    ' Account whose SAT data last filled the transfer destination fields.
    Private m_CveCtaTransferencia As String = ""


#Region "HelpfunctionsANDVALIDATIONS"

#Region "Cuenta Contable"

    ''' <summary>
    ''' Checks the account against the catalog and requires it to be level 8, clearing account,
    ''' supplier id, RFC and description on failure. On success it fills the supplier id,
    ''' description, RFC and transfer destination from the account's SAT supplier data. It returns
    ''' False on any failure so the Validating handler keeps focus in the box.
    ''' </summary>
    Private Function CveCuentaTextEdit_Valida() As Boolean
        Try
            Dim strCveCta As String = ""

            ' A blank account skips every check and returns True, so an empty account passes
            ' validation.
            If Not String.IsNullOrEmpty(CveCuentaTextBox.Text) Then
                strCveCta = CveCuentaTextBox.Text.ToString().Trim()
                Dim mntcuenta As New CLS_CuentaContableBAL
                Dim mntcuentainfo As New CLS_CuentaContableInfo
                mntcuentainfo = mntcuenta.GetCuentaInfo(strCveCta)

                'SI NO EXISTE
                If mntcuentainfo Is Nothing Then
                    MessageBox.Show("Cuenta contable no existe en el Catálogo, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    CveCuentaTextBox.Text = ""
                    IdProveedTextBox.Text = ""
                    RFCProveedorTextBox.Text = ""
                    DescripCuentaTextBox.Text = ""
                    Return False
                End If

                'SI NO ES NIVEL 8
                If mntcuentainfo IsNot Nothing Then
                    If mntcuentainfo.NivelSum <> 8 Then
                        MessageBox.Show("Cuenta seleccionada no es de Nivel 8, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        CveCuentaTextBox.Text = ""
                        IdProveedTextBox.Text = ""
                        RFCProveedorTextBox.Text = ""
                        DescripCuentaTextBox.Text = ""
                        Return False
                    End If
                End If

                '/******* 16/Nov/2020, Nuevo Código para obtener el Id (num_doc) de Proveedor *******/
                Dim dtInfoSAT As DataTable = New CLS_eSuppierBAL().GetInfoSATProveedor(strCveCta)
                ' Reset to "0" first so a supplier id from a previously validated account never
                ' remains when the SAT lookup returns no rows.
                IdProveedTextBox.Text = "0"
                DescripCuentaTextBox.Text = mntcuentainfo.Descripcion 'SE AGREGO ESTA LINEA PARA QUE NO SE PIERDA LA DESCRIPCION
                If Not dtInfoSAT Is Nothing AndAlso dtInfoSAT.Rows.Count > 0 Then
                    IdProveedTextBox.Text = dtInfoSAT.Rows(0)("Num_doc").ToString().Trim()
                End If
                'Si no tiene RFC se le pone el que está en el catálogo SAT. De la Cuenta, siempre y cuando esté lleno ( ya es obligatorio en CxP)
                If RFCProveedorTextBox.Text.Trim = "" OrElse PROCNASA.GLOBAL.CONFIG.LicenseSerial = "DEMO-LLAV-E000-0000" Then
                    ' A typed RFC is kept unless the box is blank or the license serial equals the
                    ' fixed value compared above. Only the first SAT row is read.
                    If Not dtInfoSAT Is Nothing AndAlso dtInfoSAT.Rows.Count > 0 Then
                        RFCProveedorTextBox.Text = dtInfoSAT.Rows(0)("RFC").ToString().Trim()
                    End If
                End If


                ' Created lazily with empty strings so the Trim comparisons below never run on
                ' Nothing; the transaction date starts as the current moment.
                If m_Transferencia Is Nothing Then
                    m_Transferencia = New CLS_TransferenciaInfo
                    m_Transferencia.EsTransferencia = ""
                    m_Transferencia.CuentaDestino = ""
                    m_Transferencia.BancoDestinoNacional = ""
                    m_Transferencia.BancoDestinoExtanjero = ""
                    m_Transferencia.FechaTransaccion = Now
                End If
                ' When the account differs from the one that last filled the destination, the
                ' destination fields are wiped so the new account's SAT data replaces them;
                ' EsTransferencia is kept. Example: account A set the destination to A's SAT
                ' account; switching to B clears it and fills B's. Revalidating A again keeps any
                ' manual edits.
                If m_CveCtaTransferencia <> "" AndAlso m_CveCtaTransferencia <> strCveCta Then
                    m_Transferencia.CuentaDestino = ""
                    m_Transferencia.BancoDestinoNacional = ""
                    m_Transferencia.BancoDestinoExtanjero = ""
                End If
                m_CveCtaTransferencia = strCveCta
                '16/Nov/2020, Se llena directo con la tabla de proveedores
                If m_Transferencia.CuentaDestino.ToString().Trim = "" AndAlso Not dtInfoSAT Is Nothing AndAlso dtInfoSAT.Rows.Count > 0 Then
                    ' Only blank fields are filled, so values loaded from a stored document or
                    ' typed earlier survive revalidation of the same account.
                    m_Transferencia.CuentaDestino = dtInfoSAT.Rows(0)("CtaDestSAT").ToString().Trim()
                End If
                If m_Transferencia.BancoDestinoNacional.ToString().Trim = "" AndAlso Not dtInfoSAT Is Nothing AndAlso dtInfoSAT.Rows.Count > 0 Then
                    m_Transferencia.BancoDestinoNacional = dtInfoSAT.Rows(0)("BancoDestNalSAT").ToString().Trim()
                End If
                If m_Transferencia.BancoDestinoExtanjero.ToString().Trim = "" AndAlso Not dtInfoSAT Is Nothing AndAlso dtInfoSAT.Rows.Count > 0 Then
                    m_Transferencia.BancoDestinoExtanjero = dtInfoSAT.Rows(0)("BancoDestExtranjeroSAT").ToString().Trim()
                End If
            End If

        Catch ex As Exception
            ' Any exception shows the method name with the message and returns False, which
            ' cancels the focus change.
            MessageBox.Show("CveCuentaTextEdit_Valida: " & ex.Message)
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "Cantidad Cheque"
    ''' <summary>
    ''' Rejects non-numeric text and clears it. An empty amount passes.
    ''' </summary>
    Private Function CantidadChequeTextBox_Valida() As Boolean
        Try
            If Not MontoChequeTextBox.Text = "" Then
                If Not IsNumeric(MontoChequeTextBox.Text) Then
                    MessageBox.Show("Campo CantidadCheque no es númerico, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    MontoChequeTextBox.Text = ""
                    Return False
                End If
            End If
            ' The zero-or-negative rule applies only once the detail grid has lines. For example,
            ' "0" passes with an empty grid but is rejected once a line exists.
            If GridView.RowCount > 0 Then
                If Not String.IsNullOrEmpty(MontoChequeTextBox.Text) AndAlso CDbl(MontoChequeTextBox.Text.ToString().Trim) <= 0 Then
                    MessageBox.Show("Cantidad del Cheque no puede ser Cero, o negativo.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("CantidadChequeTextBox_Valida: " & ex.Message)
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "Cantidad Pago"
    ''' <summary>
    ''' Rejects non-numeric text by clearing it, and rejects zero or negative amounts whatever the
    ''' grid holds. An empty amount passes.
    ''' </summary>
    Private Function CantidadPagoTextBox_Valida() As Boolean
        Try
            If Not CantidadPagoTextBox.Text = "" Then
                If Not IsNumeric(CantidadPagoTextBox.Text) Then
                    MessageBox.Show("Campo a Pagar no es númerico, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    CantidadPagoTextBox.Text = ""
                    Return False
                End If
            End If
            If Not String.IsNullOrEmpty(CantidadPagoTextBox.Text) AndAlso CDbl(CantidadPagoTextBox.Text.ToString().Trim) <= 0 Then
                MessageBox.Show("Cantidad a Pagar no puede ser Cero, o negativo.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If

        Catch ex As Exception
            MessageBox.Show("CantidadPagoTextBox_Valida: " & ex.Message)
        End Try
        Return True
    End Function
#End Region

#Region " IVA acreditable"
    ''' <summary>
    ''' Checks only that the IVA text is numeric; zero and negative values are accepted, and an
    ''' empty box passes.
    ''' </summary>
    Private Function IVAacreeditableTextBox_Valida() As Boolean
        Try
            If Not IVAacreeditableTextBox.Text = "" Then
                If Not IsNumeric(IVAacreeditableTextBox.Text) Then
                    MessageBox.Show("Campo IVAacreeditable no es númerico, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    IVAacreeditableTextBox.Text = ""
                    Return False
                End If
            End If
            Return True

        Catch ex As Exception
            MessageBox.Show("IVAacreeditableTextBox_Valida: " & ex.Message)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Shows the pending balance of the invoice in FacturaTextBox. It reuses the cached
    ''' unpaid-invoice table when one exists and loads it for the current account only when none is
    ''' cached. FacturasCxP_Help reloads that cache on every lookup.
    ''' </summary>
    Private Sub MuestraInfoFactura()
        Try
            If dtMovtos_NoSaldados Is Nothing Then
                dtMovtos_NoSaldados = PolizasCHEQUESbal.GetFacturasPorPagar(Me.CveCuentaTextBox.Text)
            End If

            Dim drsCxP As DataRow()
            ' The invoice number is concatenated unquoted, so NumReferencia is compared as a
            ' number. The digit-only KeyPress handler on FacturaTextBox keeps that text numeric.
            drsCxP = dtMovtos_NoSaldados.Select("NumReferencia=" & Me.FacturaTextBox.Text)
            If Not drsCxP Is Nothing AndAlso drsCxP.Count > 0 Then
                Dim saldoPend As Double
                saldoPend = CDbl(drsCxP(0)("SALDO_PENDIENTE"))
                ' The Double is concatenated without a format. For example, a balance of 1500.5
                ' displays as "Saldo Pendiente: $1500.5".
                SaldoPendienteLabel.Text = "Saldo Pendiente: $" & saldoPend
                Dim saldoIVA As Double
                saldoIVA = CDbl(drsCxP(0)("SaldoIVA_factura"))
                Dim IVAoriginal As Double
                IVAoriginal = CDbl(drsCxP(0)("IVA_Factura"))
            End If

            ' A blank invoice or "0" means no invoice is selected, so both balance labels are
            ' cleared.
            If Me.FacturaTextBox.Text = "0" Or Me.FacturaTextBox.Text = "" Then
                SaldoPendienteLabel.Text = ""
                SaldoIVALabel.Text = ""
            End If

        Catch ex As Exception
            MessageBox.Show("MuestraInfoFactura: " & ex.Message)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Keeps focus in the checkbook box while ChequeraTextBox_Valida returns False.
    ''' </summary>
    Private Sub ChequeraTextBox_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ChequeraTextBox.Validating
        If Not ChequeraTextBox_Valida() Then
            e.Cancel = True
        End If
    End Sub

    Private Sub ChequeraTextBox_DoubleClick(sender As Object, e As EventArgs) Handles ChequeraTextBox.DoubleClick
        Chequeras_Help(sender)
    End Sub

    Private Sub ChequeraTextBox_GotFocus(sender As Object, e As EventArgs) Handles ChequeraTextBox.GotFocus
        SetProgramMessage("<F4> Ayuda de Tipo de Documentos de Pago")
    End Sub

    Private Sub ChequeraTextBox_KeyDown(sender As Object, e As KeyEventArgs) Handles ChequeraTextBox.KeyDown
        If e.KeyCode = Keys.F4 Then
            Chequeras_Help(sender)
        End If
    End Sub

    Private Sub ChequeraTextBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles ChequeraTextBox.KeyPress
    End Sub

    ''' <summary>
    ''' Proposes the next folio only when both the text and the Tag, which the help sets to num_doc,
    ''' are present. For example, GetFolSigCheq returning 57 puts 58 in the policy box. A code typed
    ''' without the help has no Tag, so the policy box is left unchanged. Clearing the checkbook
    ''' clears it.
    ''' </summary>
    Private Sub ChequeraTextBox_Leave(sender As Object, e As EventArgs) Handles ChequeraTextBox.Leave
        SetProgramMessage("")
        If Not String.IsNullOrWhiteSpace(ChequeraTextBox.Text) AndAlso Not String.IsNullOrWhiteSpace(CStr(ChequeraTextBox.Tag)) Then

            Dim IntFolioSig As Integer = GetFolSigCheq(ChequeraTextBox.Text, CInt(ChequeraTextBox.Tag))
            PolizaChequeTextBox.Text = CStr(IntFolioSig + 1)
        ElseIf String.IsNullOrWhiteSpace(ChequeraTextBox.Text) Then
            PolizaChequeTextBox.Text = ""
        End If
    End Sub

#Region "Ayuda-Chequeras"
    ''' <summary>
    ''' Lists checkbooks unless lBloqF4 is set. The selected row puts the account code in Text and
    ''' num_doc in Tag, which the Leave handler and ChequesNoContabilizados_Help both read.
    ''' </summary>
    Private Sub Chequeras_Help(ByVal sender As Object)
        Try
            If lBloqF4 Then
                Return
            End If

            SetProgramMessage("Obteniendo la ayuda de Tipos de Documentos de Pago.")
            Dim bol As CLS_ChequerasBAL = New CLS_ChequerasBAL
            Dim drUse As DataRow = ayudaF4x_(bol.GetSimpleHelpTable, "", "Ayuda de Tipos de Documentos de Pago", "num_doc", "Id", "CveCon20", "Cta.Contable", "NomBan20", "Descripción", "CveBusqDefault", "CveBusq.")
            If Not drUse Is Nothing Then
                sender.Text = drUse("CveCon20").ToString().Trim()
                sender.Tag = drUse("num_doc")
            End If
        Catch ex As Exception
            MessageBox.Show("Chequeras_Help: " & ex.Message)
        End Try
    End Sub
#End Region

    Private Sub FolioChequePrevioTextBox_DoubleClick(sender As Object, e As System.EventArgs) Handles FolioChequePrevioTextBox.DoubleClick
        ChequesNoContabilizados_Help(sender)
    End Sub

    Private Sub FolioChequePrevioTextBox_GotFocus(sender As System.Object, e As System.EventArgs) Handles FolioChequePrevioTextBox.GotFocus
        Me.SetProgramMessage("<F4> Ayuda de Folios Pendientes")
    End Sub

    Private Sub FolioChequePrevioTextBox_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles FolioChequePrevioTextBox.KeyDown
        If e.KeyCode = Keys.F4 Then
            ChequesNoContabilizados_Help(sender)
        End If
    End Sub

    Private Sub FolioChequePrevioTextBox_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles FolioChequePrevioTextBox.KeyPress

    End Sub
    ''' <summary>
    ''' Loads a previously saved, unposted document. Detail rows with the folio and num_doc &gt; 0
    ''' are bound to the grid with a CveFlujo column added and a CantPagarProv total. For a folio
    ''' above 0, header fields and transfer data are copied from the dt_00PT18 row with the same
    ''' num_doc, so that table must already be filled by ChequesNoContabilizados_Help. Non-numeric
    ''' text makes CInt throw, and the error is shown.
    ''' </summary>
    Private Sub FolioChequePrevioTextBox_Leave(sender As Object, e As EventArgs) Handles FolioChequePrevioTextBox.Leave

        Try

            SetProgramMessage("")

            Dim FolioCheque As Integer = CInt(FolioChequePrevioTextBox.Text)

            ChequeDet_DataSet = New CoreFoundation.eBook.BusinessLayer.CLS_BookDataset("cxpDB00pt18_det", "Folio18=" & FolioCheque & " AND num_doc > 0")
            ChequeDet_DataSet.HeaderTable.Columns.Add("CveFlujo")
            GridControl.DataSource = ChequeDet_DataSet.HeaderTable

            ' The footer sum uses the "${0:n}" format, so 1234.5 shows as "$1,234.50" under a
            ' culture with those separators.
            GridView.Columns("CantPagarProv").SummaryItem.SummaryType = DevExpress.Data.SummaryItemType.Sum
            GridView.Columns("CantPagarProv").SummaryItem.DisplayFormat = "${0:n}"

            If CDbl(Me.FolioChequePrevioTextBox.Text) > 0 Then
                Dim drr() = dt_00PT18.Select("num_doc=" & Me.FolioChequePrevioTextBox.Text)

                PolizaChequeTextBox.Text = drr(0)("NumPol18").ToString.Trim
                CveBusqueda1TextBox.Text = drr(0)("CveBu118").ToString.Trim
                LeyendaTextBox.Text = drr(0)("Leyend18").ToString.Trim
                MontoChequeTextBox.Text = drr(0)("Import18").ToString.Trim
                ReferenciaTextBox.Text = drr(0)("Refere18").ToString.Trim
                m_Transferencia = New CLS_TransferenciaInfo
                ' Cleared so the next account validation does not treat the stored destination as
                ' another account's data and wipe it; only blank fields are then filled from SAT.
                m_CveCtaTransferencia = ""
                With m_Transferencia
                    .EsTransferencia = drr(0)("EsTransferencia").ToString.Trim
                    .BancoDestinoExtanjero = drr(0)("BancoDestExt").ToString.Trim
                    .BancoDestinoNacional = drr(0)("BancoDestNal").ToString.Trim
                    .CuentaDestino = drr(0)("CtaDest").ToString.Trim
                    ' A null transaction date falls back to the current moment, and a blank
                    ' transfer type becomes "DEFA".
                    .FechaTransaccion = CDate(IIf(Not IsDBNull(drr(0)("FechaTransaccion")), drr(0)("FechaTransaccion"), Now))
                    .TipoTransferencia = If(drr(0)("TipoTransferencia").ToString.Trim = "", "DEFA", drr(0)("TipoTransferencia").ToString.Trim)
                End With

                ' A stored legend ticks the print-legend box; an empty legend leaves the box as it
                ' was.
                If LeyendaTextBox.Text <> "" Then
                    Me.chkImprimirLeyenda.Checked = True
                End If

            End If

        Catch ex As Exception
            MessageBox.Show("FolioChequePrevioTextBox_Leave: " & ex.Message)
        End Try
    End Sub

#Region "Ayuda-ChequesNoContabilizados"
    ''' <summary>
    ''' Unless lBloqF4 is set, loads the unposted documents of the selected checkbook into
    ''' dt_00PT18. It reads the checkbook Tag with CInt, so the checkbook must be chosen first,
    ''' otherwise the exception is reported. With no documents it shows a notice and sets the folio
    ''' to "0".
    ''' </summary>
    Private Sub ChequesNoContabilizados_Help(ByVal sender As Object)
        Try
            If lBloqF4 Then
                Return
            End If

            SetProgramMessage("Obteniendo la ayuda de Documentos del Tipo de Documentos.")
            Dim DoctoChequeBal As New CLS_ImprimeContabilizChequeBAL
            dt_00PT18 = DoctoChequeBal.GetChequesSinContabilizarDeChequera(ChequeraTextBox.Text, CInt(ChequeraTextBox.Tag.ToString.Trim))
            If Not dt_00PT18 Is Nothing AndAlso dt_00PT18.Rows.Count > 0 Then
                Dim drCtbl As DataRow = ayudaF4x__CxC(dt_00PT18, "", "Ayuda de Documentos sin Contabilizar", False, "num_Doc", "Folio", "CveBen18", "Cuenta Benef.", "DesBen18", "Beneficiario", "NumFactura", "#Factura", "refere18", "Referencia", "Import18", "$Importe")

                If Not drCtbl Is Nothing Then
                    sender.Text = drCtbl("num_Doc").ToString().Trim()
                    sender.Tag = drCtbl("num_Doc")
                    ' Setting Text in code does not fire Leave, so the handler is called directly
                    ' to load the chosen document while dt_00PT18 is current.
                    FolioChequePrevioTextBox_Leave(Me.FolioChequePrevioTextBox, New System.EventArgs)
                End If
            Else
                MessageBox.Show("Tipo de Documentos seleccionado, no tiene Documentos sin Contabilizar, para poder Editarlos.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.FolioChequePrevioTextBox.Text = "0"
            End If
        Catch ex As Exception
            MessageBox.Show("ChequesNoContabilizados_Help: " & ex.Message)
        End Try
    End Sub
#End Region

    Private Sub FacturaTextBox_DoubleClick(sender As Object, e As EventArgs)
        FacturasCxP_Help(sender)
    End Sub

    Private Sub FacturaTextBox_GotFocus(sender As Object, e As EventArgs)
        SetProgramMessage("<F4> Ayuda de Facturas X Pagar")
    End Sub

    Private Sub FacturaTextBox_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.F4 Then
            FacturasCxP_Help(sender)
        End If
    End Sub

    ''' <summary>
    ''' Lets only digits and control keys such as Backspace through, which keeps the unquoted filter
    ''' in MuestraInfoFactura numeric.
    ''' </summary>
    Private Sub FacturaTextBox_KeyPress(sender As Object, e As KeyPressEventArgs)
        If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsNumber(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub
    Private Sub FacturaTextBox_Leave(sender As Object, e As EventArgs)
        SetProgramMessage("")

        Try
            ' Builds the detail concept as policy/description invoice. For example, policy "58",
            ' description "PROVEEDOR X" and invoice "1024" give "58/PROVEEDOR X 1024". Any
            ' exception is ignored.
            Me.ConceptoDetTextBox.Text = String.Format("{0}/{1} {2}", Me.PolizaChequeTextBox.Text, Me.DescripCuentaTextBox.Text, Me.FacturaTextBox.Text)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub FacturaTextBox_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If Not FacturaTextBox_Valida() Then
            e.Cancel = True
        End If
    End Sub

#Region "Ayuda-Facturas"
    ''' <summary>
    ''' Requires an account, then reloads the unpaid invoices for it, which also refreshes the cache
    ''' that MuestraInfoFactura uses. A selected invoice fills the invoice number, the payment
    ''' amount with its pending balance, and the IVA with its pending IVA, then updates the balance
    ''' label.
    ''' </summary>
    Private Sub FacturasCxP_Help(ByVal sender As Object)
        Try

            If CveCuentaTextBox.Text.ToString.Trim <> "" Then

                SetProgramMessage("Obteniendo la ayuda de Facturas.")

                dtMovtos_NoSaldados = PolizasCHEQUESbal.GetFacturasPorPagar(CveCuentaTextBox.Text)

                Dim drFactCxP As DataRow = ayudaF4x__CxC(dtMovtos_NoSaldados, "", "Ayuda de Facturas X Pagar", False, dtMovtos_NoSaldados.Columns("numReferencia").ColumnName, "#Fact", dtMovtos_NoSaldados.Columns("FechaDcto").ColumnName, "Fecha Fact.", "SALDO_PENDIENTE", "$ Saldo Pendiente", dtMovtos_NoSaldados.Columns("ReferenciaMovto").ColumnName, "Referencia", dtMovtos_NoSaldados.Columns("Cargo").ColumnName, "$ Cargos", dtMovtos_NoSaldados.Columns("Credito").ColumnName, "$ Créditos")
                If Not drFactCxP Is Nothing Then
                    sender.Text = drFactCxP("numReferencia").ToString().Trim()
                    sender.Tag = drFactCxP("numReferencia")
                    ' DataRow values are assigned straight to Text, which relies on implicit
                    ' conversion of the field values.
                    CantidadPagoTextBox.Text = drFactCxP("SALDO_PENDIENTE")
                    IVAacreeditableTextBox.Text = drFactCxP("SALDOIva_Factura")
                    MuestraInfoFactura()
                End If

            Else
                MessageBox.Show("Debe capturar la Cuenta del Proveedor, para traer sus Facturas Pendientes.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

            End If

        Catch ex As Exception
            MessageBox.Show("FacturasCxP_Help: " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Ayuda-Cuentas"

    Private Sub CveCuentaTextBox_DoubleClick(sender As Object, e As EventArgs)
        Cuentas_Help(sender)
    End Sub

    Private Sub CveCuentaTextBox_GotFocus(sender As Object, e As EventArgs)
        SetProgramMessage("<F4> Ayuda de Catálogo de Cuentas")
    End Sub

    Private Sub CveCuentaTextBox_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.F4 Then
            Cuentas_Help(sender)
        End If
    End Sub

    Private Sub CveCuentaTextBox_KeyPress(sender As Object, e As KeyPressEventArgs)

        ' Lets only digits and control keys through, so account codes are typed as digits only.
        If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsNumber(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub

    Private Sub CveCuentaTextBox_Leave(sender As Object, e As EventArgs)
        SetProgramMessage("")

    End Sub

    ''' <summary>
    ''' Opens the account catalog using the current text as the initial filter. Unlike the other
    ''' helps it does not check lBloqF4. The chosen code is still checked by
    ''' CveCuentaTextEdit_Valida when the box validates.
    ''' </summary>
    Private Sub Cuentas_Help(ByVal sender As Object)
        Try
            SetProgramMessage("Obteniendo la ayuda de Cuentas.")

            Dim bol As CLS_CuentaContableBAL = New CLS_CuentaContableBAL

            Dim drUse As DataRow = ayudaF4x_(bol.GetSimpleHelpTable, sender.Text, "Ayuda de Catálogo de Cuentas", "CveCtaContable", "Cuenta Contable", "Descripcion", "Descripcion", "TipoCuenta", "Tipo", "NivelSum", "Nivel")

            If Not drUse Is Nothing Then
                sender.Text = drUse("CveCtaContable").ToString().Trim()
                sender.Tag = drUse("CveCtaContable")
            End If
        Catch ex As Exception
            MessageBox.Show("Cuentas_Help: " & ex.Message)
        End Try
    End Sub
#End Region

    Private Sub CveCuentaTextBox_Validating(sender As Object, e As CancelEventArgs)

        If Not CveCuentaTextEdit_Valida() Then
            e.Cancel = True
        End If
    End Sub

#Region "Ayuda- Clave Búsqueda"

    Private Sub CveBusqueda1TextBox_DoubleClick(sender As Object, e As EventArgs) Handles CveBusqueda1TextBox.DoubleClick
        CveBusqueda_Help(sender)
    End Sub

    Private Sub CveBusqueda1TextBox_GotFocus1(sender As Object, e As EventArgs) Handles CveBusqueda1TextBox.GotFocus
        SetProgramMessage("<F4> Ayuda de Claves de Búsqueda")
    End Sub

    Private Sub CveBusqueda1TextBox_KeyDown(sender As Object, e As KeyEventArgs) Handles CveBusqueda1TextBox.KeyDown
        If e.KeyCode = Keys.F4 Then
            CveBusqueda_Help(sender)
        End If
    End Sub


    Private Sub CveBusqueda1TextBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles CveBusqueda1TextBox.KeyPress
        ' Rejects every printable key, so the search key can only be filled through the help or in
        ' code, as FolioChequePrevioTextBox_Leave does; Backspace and other control keys still
        ' pass.
        If Not Char.IsControl(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub

    Private Sub CveBusqueda1TextBox_Leave(sender As Object, e As EventArgs) Handles CveBusqueda1TextBox.Leave
        SetProgramMessage("")
    End Sub

    Private Sub CveBusqueda_Help(ByVal sender As Object)
        Try
            SetProgramMessage("Obteniendo la ayuda de Claves de Búsqueda.")

            Dim bol As CLS_ClaveBusquedaBAL = New CLS_ClaveBusquedaBAL
            ' The Tag receives the description rather than the key, and the two unused column
            ' pairs are passed as empty strings.
            Dim drUse As DataRow = ayudaF4x_(bol.GetSimpleHelpTable, "", "Ayuda de Tipos De Cuenta", "CveBusqueda", "Clave", "Descripcion", "Descripcion", "", "", "", "")
            If Not drUse Is Nothing Then
                sender.Text = drUse("CveBusqueda").ToString().Trim()
                sender.Tag = drUse("Descripcion")
            End If
        Catch ex As Exception
            MessageBox.Show("CveBusqueda_Help: " & ex.Message)
        End Try
    End Sub
#End Region


    Private Sub MontoChequeTextBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles MontoChequeTextBox.KeyPress

    End Sub

    Private Sub MontoChequeTextBox_Leave(sender As Object, e As EventArgs) Handles MontoChequeTextBox.Leave

        ' Leaving the cheque amount always moves focus to the account box, whatever control the
        ' user was heading to.
        CveCuentaTextBox.Focus()


    End Sub

    Private Sub MontoChequeTextBox_Validating(sender As Object, e As CancelEventArgs) Handles MontoChequeTextBox.Validating

        If Not CantidadChequeTextBox_Valida() Then
            e.Cancel = True
        End If
    End Sub

    Private Sub CantidadPagoTextBox_Validating(sender As Object, e As CancelEventArgs)

        If Not CantidadPagoTextBox_Valida() Then
            e.Cancel = True
        End If
    End Sub
    Private Sub CantidadPagoTextBox_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs)

    End Sub

    Private Sub IdProveedTextBox_GotFocus(sender As Object, e As EventArgs)
        ' When AfectaIVAenChequesCxP is not "S", focus jumps straight to the accept button, so the
        ' supplier id box is skipped.
        If Not ConfigGralInfo.AfectaIVAenChequesCxP = "S" Then
            btnAceptt.Focus()

        End If



    End Sub


End Class
