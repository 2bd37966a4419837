' Sets up a cheque-issuing form and fills it when it loads. The caller sets CveChequera,
' FolioChequePrevio, IdChequera, FolioPolizaParametro, Transferencia and CargaFolioSigAut before
' the form is shown. The load handler then reads these values in a fixed order. When a positive
' poliza folio is given, it builds the cheque detail grid from that poliza's lines, matched
' against supplier records. Next it preselects a chequera and previous folio if both were
' supplied. Otherwise it can fall back to the configured default chequera and propose the next
' poliza number.
Imports LORVAVEX.PROCNASA.GLOBAL.CONFIG
Imports LORVAVEX.MINETRA.SinfCore
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports eFacturasWinForms
Imports eFacturasCore
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Columns
Imports System.Math
Imports Microsoft.Win32
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer.Facturacion
Imports DevExpress.XtraEditors.Repository
Imports LORVAVEX.MINETRA.CoreFoundation
Imports DevExpress.XtraBars

Partial Public Class frmChequesEmision03
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    Friend WithEvents btnClear As System.Windows.Forms.Button
    Friend WithEvents btnAceptt As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents LabelPolizaNumCheque As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ChequeraLabel As System.Windows.Forms.Label
    Friend WithEvents chkImprimirLeyenda As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents DescripTipoDoctoTextBox As System.Windows.Forms.TextBox
    Friend WithEvents MontoChequeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents LeyendaTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ReferenciaTextBox As System.Windows.Forms.TextBox
    Friend WithEvents CveBusqueda1TextBox As System.Windows.Forms.TextBox
    Friend WithEvents PolizaChequeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents FolioChequePrevioTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ChequeraTextBox As System.Windows.Forms.TextBox
    Friend WithEvents BarButtonItem3 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem4 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem5 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents CachedsinfSaldosDiarios011 As LORVAVEX.MINETRA.SinfCore.CachedsinfSaldosDiarios01
    Friend WithEvents LargeImageCollection As DevExpress.Utils.ImageCollection

    ''' <summary>
    ''' Proporciona o establece la Clave de la Chequera
    ''' </summary>
    ''' <value>Devuelve o establece una Cadena de Caracteres</value>
    ''' <returns>Una Cadena de Caracteres</returns>
    ''' <remarks>En este Campo se Almacena la Clave de la Chequera</remarks>
    Public Property CveChequera() As String
        Get
            ' The load handler replaces this value when a cheque already exists for the given
            ' poliza. If this and FolioChequePrevio are both non-empty after the poliza step, the
            ' chequera and folio are preloaded.
            Return m_CveChequera
        End Get
        Set(ByVal value As String)
            m_CveChequera = value
        End Set
    End Property
    ''' <summary>
    ''' Proporciona o establece el folio del Cheque previo
    ''' </summary>
    ''' <value>Devuelve o establece una Cadena de Caracteres</value>
    ''' <returns>Una Cadena de Caracteres</returns>
    ''' <remarks>En este Campo se Almacena el folio del Cheque previo</remarks>
    Public Property FolioChequePrevio() As String
        Get
            ' Together with CveChequera, a non-empty value makes load copy it into the folio box
            ' and run the folio box's leave handler.
            Return m_FolioChequePrevio
        End Get
        Set(ByVal value As String)
            m_FolioChequePrevio = value
        End Set
    End Property
    ''' <summary>
    ''' Proporciona o establece el Id de la Chequera
    ''' </summary>
    ''' <value>Devuelve o establece un Entero</value>
    ''' <returns>Un Entero</returns>
    ''' <remarks>En este Campo se Almacena el Id de la Chequera</remarks>
    Public Property IdChequera() As Integer
        Get
            ' Load copies this into ChequeraTextBox.Tag, so Tag carries the chequera's numeric id
            ' while Text carries its key.
            Return m_IdChequera
        End Get
        Set(ByVal value As Integer)
            m_IdChequera = value
        End Set
    End Property

    Public Property FolioPolizaParametro() As String
        Get
            ' Load converts this with CDbl and CInt. A value above zero switches the form to
            ' building the document from an accounting poliza, and a non-numeric value ends the
            ' load in the catch block.
            Return m_FolioPolizaParametro
        End Get
        Set(ByVal value As String)
            m_FolioPolizaParametro = value
        End Set
    End Property

    ''' <summary>
    ''' Proporciona o establece el Transferencia
    ''' </summary>    
    ''' <returns>Regresa una Transferencia</returns>
    ''' <remarks>Guarda una Transferencia</remarks>
    Public Property Transferencia() As CLS_TransferenciaInfo
        Get
            ' In poliza mode with search key "CHE", this is created if missing and reset to a
            ' non-transfer with empty bank and account fields and the current time.
            Return m_Transferencia
        End Get
        Set(ByVal value As CLS_TransferenciaInfo)
            m_Transferencia = value
        End Set
    End Property

    ''' <summary>
    ''' Proporciona o establece el que nos indica si realizamos el calculo del folio del siguiente chq
    ''' </summary>    
    ''' <returns>Regresa un entero</returns>
    ''' <remarks>Guarda un entero</remarks>
    Public Property CargaFolioSigAut() As Integer
        Get
            ' A positive value lets load pick the default chequera and propose the next folio even
            ' when no default chequera account is configured.
            Return m_CargaFolioSigAut
        End Get
        Set(ByVal value As Integer)
            m_CargaFolioSigAut = value
        End Set
    End Property

    ''' <summary>
    ''' Each step writes form state that later steps read. The poliza block may reassign CveChequera
    ''' and dt_00PT18, which the preload block then uses, and the default-chequera block only runs
    ''' if ChequeraTextBox is still blank.
    ''' </summary>
    Private Sub frmChequesEmisionLOAD(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            FormNameBarStaticItem.Caption = Me.Text

            ' The folio starts at "0", so the detail dataset below is always opened on folio 0 and
            ' begins without prior cheque lines.
            FolioChequePrevioTextBox.Text = "0"
            CveBusqueda1TextBox.Text = "CHE"

            Dim clsCB As New CLS_ConfigGralBAL
            ConfigGralInfo = clsCB.GetEntityObject()

            ' Unless the configuration value is exactly "S", the IVA field is hidden and forced to
            ' "0", so rows never carry an IVA amount typed by the user.
            If ConfigGralInfo.AfectaIVAenChequesCxP <> "S" Then
                IVAacreeditableTextBox.Visible = False
                Label6.Visible = False
                IVAacreeditableTextBox.Text = "0"
            End If

            Dim CLS_ConfigChequeraProvB As New CLS_ConfigChequeraProvBAL
            LeyendaDefault = CLS_ConfigChequeraProvB.GetLeyendaDefault_Config
            LeyendaTextBox.Text = LeyendaDefault
            ' The legend-print box is ticked only when the configured default legend is non-empty.
            If LeyendaTextBox.Text <> "" Then chkImprimirLeyenda.Checked = True

            SaldoPendienteLabel.Text = ""
            SaldoIVALabel.Text = ""

            Dim folio As Integer = CInt(FolioChequePrevioTextBox.Text)

            ' The filter becomes "Folio18=0 AND num_doc > 0". CveFlujo is added to the in-memory
            ' table only, so the grid can hold a flow key that the source filter does not return.
            ChequeDet_DataSet = New CLS_BookDataset("cxpDB00pt18_det", "Folio18=" & folio & " AND num_doc > 0")
            ChequeDet_DataSet.HeaderTable.Columns.Add("CveFlujo")
            GridControl.DataSource = ChequeDet_DataSet.HeaderTable
            ' The grid footer sums CantPagarProv and shows it with "${0:n}", so 1234.5 displays as
            ' "$1,234.50".
            GridView.Columns("CantPagarProv").SummaryItem.SummaryType = DevExpress.Data.SummaryItemType.Sum
            GridView.Columns("CantPagarProv").SummaryItem.DisplayFormat = "${0:n}"

            'logica para generar el documento por la contabilizacion de documentos

            If CDbl(FolioPolizaParametro) > 0 Then
                ' At this point the text box shows the chequera key as the caller passed it.
                ChequeraTextBox.Text = m_CveChequera
                If CveBusqueda1TextBox.Text = "CHE" Then
                    If m_Transferencia Is Nothing Then
                        Me.m_Transferencia = New CLS_TransferenciaInfo
                        Me.m_Transferencia.EsTransferencia = "N"
                        Me.m_Transferencia.BancoDestinoExtanjero = ""
                        Me.m_Transferencia.BancoDestinoNacional = ""
                        Me.m_Transferencia.CuentaDestino = ""
                        Me.m_Transferencia.FechaTransaccion = Now
                    Else
                        Me.m_Transferencia.EsTransferencia = "N"
                        Me.m_Transferencia.BancoDestinoExtanjero = ""
                        Me.m_Transferencia.BancoDestinoNacional = ""
                        Me.m_Transferencia.CuentaDestino = ""
                        Me.m_Transferencia.FechaTransaccion = Now
                    End If
                End If


                Dim clsPolizaB As New CLS_PolizaBAL
                Dim clsPoliza As New CLS_PolizaInfo
                Dim dt_Poliza As New DataTable
                ' The query reads the poliza's lines but leaves out lines posted to the account
                ' equal to the chequera key. A Nothing key becomes an empty string, and any single
                ' quote is doubled so it fits inside the SQL literal.
                dt_Poliza = SqlHelper.ExecuteDatatable(String.Format("select * from {0} where num_doc > 0 and foliopoliza = {1} and CveCtaContable <> '{2}'", "ePoliza", FolioPolizaParametro, If(CveChequera, "").Replace("'", "''")), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                If dt_Poliza IsNot Nothing AndAlso dt_Poliza.Rows.Count > 0 Then
                    Dim dt_Chq As DataTable = CType(GridControl.DataSource, DataTable)
                    For Each c As DataColumn In dt_Chq.Columns
                    Next
                    ' The poliza number is taken from the first returned line.
                    PolizaChequeTextBox.Text = dt_Poliza.Rows(0)("NumPoliza").ToString()
                    For Each dr In dt_Poliza.Rows

                        Dim _row As DataRow = dt_Chq.NewRow
                        Dim dtProv As New DataTable
                        Dim tabProv As String = ""
                        ' This finds the header table of the active "eSupplier" block through
                        ' dbmaestra and dbconf_bloq, and that table is then searched for
                        ' suppliers.
                        dtProv = SqlHelper.ExecuteDatatable("select m.tab_enc from dbmaestra m inner join dbconf_bloq bloq on m.cve_bloq = bloq.cve_bloq where bloq.des_bloq = 'eSupplier' and bloq.estatus = 'A' and bloq.fol_init > 0;", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                        If dtProv IsNot Nothing AndAlso dtProv.Rows.Count > 0 Then
                            Dim dt_Prov As New DataTable
                            tabProv = dtProv.Rows(0)("TAB_ENC").ToString.Trim
                            ' Only poliza lines whose account matches a supplier record add a grid
                            ' row. Any other line is skipped silently.
                            dt_Prov = SqlHelper.ExecuteDatatable(String.Format("select * from {0} where num_doc > 0 and CveCtaContable = '{1}';", tabProv, dr("CveCtaContable").ToString().Replace("'", "''")), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                            If dt_Prov IsNot Nothing AndAlso dt_Prov.Rows.Count > 0 Then
                                ' The text boxes serve as staging for each matched line, so after
                                ' the loop they show the values of the last matched line.
                                CveCuentaTextBox.Text = dr("CveCtaContable").ToString()
                                DescripCuentaTextBox.Text = dr("DescripCuenta").ToString()
                                IdProveedTextBox.Text = dt_Prov.Rows(0)("num_doc").ToString
                                FacturaTextBox.Text = dr("NumReferencia").ToString
                                RFCProveedorTextBox.Text = CStr(dt_Prov.Rows(0)("RFC"))
                                Dim esAbono As Boolean = False
                                ' A line with zero Credito pays its Cargo amount as a positive
                                ' value. Otherwise the Credito amount is stored negated: Credito
                                ' 150 gives CantPagarProv -150, and Cargo 200 with Credito 0 gives
                                ' 200.
                                If CDbl(dr("Credito")) = 0 Then
                                    CantidadPagoTextBox.Text = CStr(dr("Cargo"))
                                Else
                                    CantidadPagoTextBox.Text = CStr(dr("Credito"))
                                    esAbono = True
                                End If
                                ' IVA and every retention are zeroed, so rows built from a poliza
                                ' carry no taxes or withholdings.
                                IVAacreeditableTextBox.Text = "0"
                                RetIVA = 0
                                RetISR = 0
                                Ret4Fletes = 0
                                RetIVAxArren = 0
                                RetISRxArren = 0
                                _row("CveBen18") = CveCuentaTextBox.Text
                                _row("DesBen18") = DescripCuentaTextBox.Text
                                _row("IdSupplier") = IdProveedTextBox.Text
                                _row("RFCSupplier") = RFCProveedorTextBox.Text
                                _row("NumFactura") = FacturaTextBox.Text
                                If esAbono Then
                                    _row("CantPagarProv") = CDbl(CantidadPagoTextBox.Text) * -1
                                Else
                                    ' The positive case stores the text and depends on the
                                    ' column's type to convert it, while the credit case stores a
                                    ' Double.
                                    _row("CantPagarProv") = CantidadPagoTextBox.Text
                                End If
                                _row("IVAacreditable") = IVAacreeditableTextBox.Text
                                _row("RetIVA") = RetIVA
                                _row("RetISR") = RetISR
                                _row("Ret4Fletes") = Ret4Fletes
                                _row("RetIVAxArren") = RetIVAxArren
                                _row("RetISRxArren") = RetISRxArren
                                dt_Chq.Rows.Add(_row)
                            End If
                        End If
                    Next
                    For Each col As DevExpress.XtraGrid.Columns.GridColumn In GridView.Columns

                    Next
                End If
                Dim clsImprimeContaB As New CLS_ImprimeContabilizChequeBAL()
                ' This looks for a cheque already registered against this poliza folio.
                Dim dt00PT18 As DataTable = clsImprimeContaB.GetChequePorFolioPoliza(CInt(FolioPolizaParametro))

                If dt00PT18 IsNot Nothing AndAlso dt00PT18.Rows.Count <> 0 Then
                    ' When one exists, its chequera and document number become the preselected
                    ' chequera and previous folio. All cheques of that chequera are then loaded
                    ' into dt_00PT18, which skips the unposted-cheque query further down.
                    CveChequera = dt00PT18.Rows(0)("CveBan18").ToString.Trim
                    FolioChequePrevio = dt00PT18.Rows(0)("Num_Doc").ToString.Trim
                    Me.dt_00PT18 = clsImprimeContaB.GetTodosChequesUnaChequera(CveChequera)


                    ChequeraTextBox.ReadOnly = True
                    ' The amount is locked only when a cheque for the poliza already exists. The
                    ' chequera box is locked in both branches.
                    MontoChequeTextBox.ReadOnly = True
                    lBloqF4 = True
                Else
                    ' When no cheque exists yet, the box shows the caller's chequera key again.
                    ChequeraTextBox.Text = CveChequera
                    ChequeraTextBox.ReadOnly = True
                    lBloqF4 = True
                End If

                ' The changed save caption and red labels mark the form as being in the
                ' from-poliza mode.
                btnGuardar.Caption = "Guardar Documento Emitido"
                LabelPolizaNumCheque.ForeColor = Color.Red
                LabelRFCproveedor.ForeColor = Color.Red
            End If

            ' Visual Basic string comparison treats Nothing as "", so unset properties skip this
            ' block. Here And evaluates both sides.
            If CveChequera <> "" And _
                FolioChequePrevio <> "" Then
                ChequeraTextBox.Text = CveChequera
                ChequeraTextBox.Tag = IdChequera
                FolioChequePrevioTextBox.Text = FolioChequePrevio
                ' Unless the poliza step already filled it, dt_00PT18 gets the chequera's cheques
                ' that have not yet been posted, looked up by key and numeric id.
                If dt_00PT18 Is Nothing Then
                    Dim clsLCB As New CLS_ImprimeContabilizChequeBAL()
                    dt_00PT18 = clsLCB.GetChequesSinContabilizarDeChequera(ChequeraTextBox.Text, CInt(ChequeraTextBox.Tag))
                End If

                ' The folio box's leave handler is invoked directly, so the form fills the same
                ' way as when a user leaves that box.
                FolioChequePrevioTextBox_Leave(FolioChequePrevioTextBox, New System.EventArgs)
            End If

            ' The default chequera is applied only when no chequera has been chosen yet and either
            ' a default account is configured or CargaFolioSigAut is positive.
            If String.IsNullOrWhiteSpace(ChequeraTextBox.Text) AndAlso Not ConfigGralInfo Is Nothing _
                    AndAlso (ConfigGralInfo.CtaChequeraDefault > 0 OrElse m_CargaFolioSigAut > 0) Then
                Dim clsBC As New CLS_ChequerasBAL
                dtChequeras_Help_ = clsBC.GetSimpleHelpTable

                If Not dtChequeras_Help_ Is Nothing AndAlso dtChequeras_Help_.Rows.Count > 0 Then
                    ' The configured default account is matched against num_doc, and CveCon20 of
                    ' the first match is read as the chequera key. With no match, the key is 0.
                    Dim drCHQFound = dtChequeras_Help_.Select(String.Format("num_doc = '{0}'", ConfigGralInfo.CtaChequeraDefault))
                    Dim cveCHQDefault As Integer = If(Not drCHQFound Is Nothing AndAlso drCHQFound.Length > 0, drCHQFound(0)("CveCon20"), 0)
                    ' With no default key, the folio lookup uses CveChequera, or 0 when that is
                    ' empty.
                    Dim nextFolio As Integer = GetFolSigCheq(If(cveCHQDefault > 0, cveCHQDefault, If(CveChequera <> "", CveChequera, 0)), ConfigGralInfo.CtaChequeraDefault)

                    ' Text receives the chequera key and Tag its num_doc account. Both stay blank
                    ' when no default key was found.
                    ChequeraTextBox.Text = If(cveCHQDefault > 0, cveCHQDefault, "")
                    ChequeraTextBox.Tag = If(cveCHQDefault > 0, ConfigGralInfo.CtaChequeraDefault, "")
                    Dim chequeraInfo As New CLS_ChequeraInfo
                    ' If chequera details come back, the bank name and default search key are
                    ' copied in, replacing the initial "CHE".
                    chequeraInfo = clsBC.GetChequeraInfo(CStr(cveCHQDefault), ConfigGralInfo.CtaChequeraDefault)

                    If Not chequeraInfo Is Nothing Then
                        DescripTipoDoctoTextBox.Text = chequeraInfo.NomBan20
                        CveBusqueda1TextBox.Text = chequeraInfo.CveBusqDefault
                    End If
                    ' The proposed poliza number is the next cheque folio plus one. For example,
                    ' 41 from GetFolSigCheq shows as 42.
                    PolizaChequeTextBox.Text = If(cveCHQDefault > 0, nextFolio + 1, "")
                End If
            End If

        Catch ex As Exception
            ' Any failure during load only shows a message with the handler's name prefixed. The
            ' form stays open with whatever was filled before the error.
            MessageBox.Show("frmChequesEmision_Load: " & ex.Message)
        End Try

    End Sub
End Class
