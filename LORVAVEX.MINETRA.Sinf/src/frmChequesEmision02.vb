' Backs a cheque-issue form: its load handler prepares a detail grid of supplier payments and
' fills the header fields from general configuration, from the caller's properties and,
' optionally, from an existing accounting policy. When a policy folio is passed in, the policy's
' lines are turned into grid rows, one per line whose account matches a supplier record, and the
' cheque linked to that policy is looked up. Later steps depend on that order: the policy step can
' overwrite CveChequera and FolioChequePrevio and fill dt_00PT18, which decides whether the
' cheque-detail load runs and whether it re-queries cheques. Retention fields and text boxes serve
' as scratch state while each row is built.
Imports DevExpress.LookAndFeel
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Sinf
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.Data
Imports LORVAVEX.EVRERA.DataAccess
Imports LORVAVEX.EVRERA.GLOBAL

Partial Public Class frmChequesEmision02
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    Friend WithEvents GridColumn5 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents IsCancelledRepositoryItemCheckEdit As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents chkImprimirLeyenda As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents TransferenciaBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RFCProveedorTextBox As System.Windows.Forms.TextBox
    Friend WithEvents LabelRFCproveedor As System.Windows.Forms.Label
    Friend WithEvents btnRetenciones_ As System.Windows.Forms.Button
    Friend WithEvents PolizaBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents CachedsinfSaldosDiarios011 As LORVAVEX.MINETRA.SinfCore.CachedsinfSaldosDiarios01
    Friend WithEvents ConceptoDetLabel As System.Windows.Forms.Label
    Friend WithEvents ConceptoDetTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ConceptoDetGridColumn As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents GuardaryContabilizarBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents FechaPolizaPanelControl As DevExpress.XtraEditors.PanelControl
    Friend WithEvents FechaPolizaDateEdit As DevExpress.XtraEditors.DateEdit
    Friend WithEvents AceptaFechaPolizaSimpleButton As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents CancelaFechaPolizaSimpleButton As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents FechaPolizaLabelControl As DevExpress.XtraEditors.LabelControl

    ''' <summary>
    ''' Cheque list for the current chequera; in policy mode it holds every cheque of that chequera,
    ''' otherwise only its unposted cheques, and load fills it at most once, only while it is
    ''' Nothing.
    ''' </summary>
    Private dt_00PT18 As DataTable
    ''' <summary>
    ''' Retention amounts copied into each detail row; the policy path resets all five to zero
    ''' before each row, so rows built from a policy carry no retentions.
    ''' </summary>
    Private RetIVA As Double
    Private RetISR As Double
    Private Ret4Fletes As Double
    Private RetIVAxArren As Double
    Private RetISRxArren As Double
    ''' <summary>
    ''' Detail dataset whose HeaderTable is the grid's data source, so rows added to the grid's
    ''' DataTable land in this dataset.
    ''' </summary>
    Private ChequeDet_DataSet As CLS_BookDataset
    Private ConfigGralInfo As CLS_GeneralConfigInfo
    Private LeyendaDefault As String
    ''' <summary>
    ''' Set to True on both branches of the policy path, right after the chequera box is made
    ''' read-only.
    ''' </summary>
    Private lBloqF4 As Boolean
    Private CuentasBAL As CLS_CuentaContableBAL
    ''' <summary>
    ''' Account help table, loaded near the end of the load handler after the cheque data is in
    ''' place.
    ''' </summary>
    Private dtCuentas_Help As DataTable


#Region " propiedades extra "

    Private m_CveChequera As String
    ''' <summary>
    ''' Chequera key set by the caller before load; in policy mode it can be replaced by the
    ''' chequera of the cheque found for that policy.
    ''' </summary>
    Public Property CveChequera() As String
        Get
            Return m_CveChequera
        End Get
        Set(ByVal value As String)
            m_CveChequera = value
        End Set
    End Property

    Private m_FolioChequePrevio As String
    ''' <summary>
    ''' Previous cheque folio from the caller; when both it and CveChequera are non-empty, load
    ''' pulls that cheque's details through the folio box's Leave handler.
    ''' </summary>
    Public Property FolioChequePrevio() As String
        Get
            Return m_FolioChequePrevio
        End Get
        Set(ByVal value As String)
            m_FolioChequePrevio = value
        End Set
    End Property

    Private m_IdChequera As Integer
    Public Property IdChequera() As Integer
        Get
            Return m_IdChequera
        End Get
        Set(ByVal value As Integer)
            m_IdChequera = value
        End Set
    End Property

    Private m_FolioPolizaParametro As String
    ''' <summary>
    ''' A value greater than zero switches the load into editing the documents of that existing
    ''' policy.
    ''' </summary>
    Public Property FolioPolizaParametro() As String
        Get
            Return m_FolioPolizaParametro
        End Get
        Set(ByVal value As String)
            m_FolioPolizaParametro = value
        End Set
    End Property

    Private m_Transferencia As CLS_TransferenciaInfo
    Public Property Transferencia() As CLS_TransferenciaInfo
        Get
            Return m_Transferencia
        End Get
        Set(ByVal value As CLS_TransferenciaInfo)
            m_Transferencia = value
        End Set
    End Property

    Private m_CargaFolioSigAut As Integer
    ''' <summary>
    ''' Greater than zero lets the load propose the next folio even when the configuration has no
    ''' default chequera.
    ''' </summary>
    Public Property CargaFolioSigAut() As Integer
        Get
            Return m_CargaFolioSigAut
        End Get
        Set(ByVal value As Integer)
            m_CargaFolioSigAut = value
        End Set
    End Property
#End Region  'propiedades extra

#Region " formulario "

    ''' <summary>
    ''' Runs the whole setup inside one Try, so a failure at any step skips the rest while keeping
    ''' whatever earlier steps already filled in.
    ''' </summary>
    Private Sub frmChequesEmisionLOAD(ByVal sender As System.Object, _
                                      ByVal e As System.EventArgs)
        Try
            FormNameBarStaticItem.Caption = Me.Text

            'Se cargará el valor del folio de cheque previo para poder cargar los detalles
            FolioChequePrevioTextBox.Text = "0"
            'Por defaul se ponecomo elemento de búsqueda el cheque
            CveBusqueda1TextBox.Text = "CHE"

            'aceptacion condicional con o sin iva:
            Dim ConfigBAL As New CLS_ConfigGralBAL
            ' Kept at form level because the next-folio step at the end of load reads it again.
            ConfigGralInfo = ConfigBAL.GetEntityObject

            ' Any value other than "S" hides the IVA box and its label and forces it to "0", so no
            ' creditable IVA enters the rows.
            If ConfigGralInfo.AfectaIVAenChequesCxP <> "S" Then
                IVAacreeditableTextBox.Visible = False
                Label6.Visible = False
                IVAacreeditableTextBox.Text = "0"
            End If
            'armar un check para mostrar o no la leyenda "nombre del prov seguido de la leyenda del cheque"
            Dim ConfigChequeraProvBAL As New CLS_ConfigChequeraProvBAL
            LeyendaDefault = ConfigChequeraProvBAL.GetLeyendaDefault_Config()
            LeyendaTextBox.Text = LeyendaDefault 'asignando a la leyenda "precargada"
            ' The legend checkbox is ticked only when the configured default legend is non-empty.
            If LeyendaTextBox.Text <> "" Then chkImprimirLeyenda.Checked = True
            SaldoPendienteLabel.Text = ""
            SaldoIVALabel.Text = ""
            Dim FolioCheque As Integer = CInt(FolioChequePrevioTextBox.Text)
            'Se carga la tabla de conceptos que se encuentre en el cheque previo
            ChequeDet_DataSet = New CLS_BookDataset("cxpDB00pt18_det", "Folio18=" & FolioCheque & " AND num_doc > 0")
            GridControl.DataSource = ChequeDet_DataSet.HeaderTable

            'asigna propiedades al grid
            GridView.Columns.Item("CantPagarProv").SummaryItem.SummaryType = SummaryItemType.Sum
            ' The footer shows the column sum with a dollar sign and grouped digits, for example
            ' 1234.5 as $1,234.50 under a culture with those separators.
            GridView.Columns.Item("CantPagarProv").SummaryItem.DisplayFormat = "${0:n}"

            'Modificar numero de Póliza
            If FolioPolizaParametro > 0 Then
                ChequeraTextBox.Text = m_CveChequera

                ' CveBusqueda1TextBox was set to "CHE" earlier in this method, so in policy mode
                ' the transfer data is reset to a non-transfer with empty banks and account.
                If CveBusqueda1TextBox.Text = "CHE" Then
                    If m_Transferencia Is Nothing Then
                        m_Transferencia = New CLS_TransferenciaInfo
                        m_Transferencia.EsTransferencia = "N"
                        m_Transferencia.BancoDestinoExtanjero = ""
                        m_Transferencia.BancoDestinoNacional = ""
                        m_Transferencia.CuentaDestino = ""
                        m_Transferencia.FechaTransaccion = Now
                    Else
                        m_Transferencia.EsTransferencia = "N"
                        m_Transferencia.BancoDestinoExtanjero = ""
                        m_Transferencia.BancoDestinoNacional = ""
                        m_Transferencia.CuentaDestino = ""
                        m_Transferencia.FechaTransaccion = Now
                    End If
                End If

                Dim PolizaBAL As New CLS_PolizaBAL
                Dim PolizaInfo As New CLS_PolizaInfo
                Dim dTablePoliza As New DataTable
                ' Reads every policy line except the chequera's own account line, leaving only the
                ' counterpart lines; single quotes in the key are doubled so it stays inside the
                ' SQL literal.
                dTablePoliza = SqlHelper.ExecuteDatatable(String.Format("select * from {0} where num_doc > 0 and foliopoliza = {1} and CveCtaContable <> '{2}'", _
                                                                        "ePoliza", FolioPolizaParametro, Replace(CveChequera, "'", "''")), CONFIG.SystemConnectionString)
                If Not dTablePoliza Is Nothing AndAlso dTablePoliza.Rows.Count > 0 Then
                    'Se obtiene las columnas de la poliza
                    Dim cols = CType(GridControl.DataSource, DataTable)
                    ' The policy number shown is taken from the first returned line.
                    PolizaChequeTextBox.Text = dTablePoliza.Rows(0).Item("NumPoliza").ToString
                    For Each row In dTablePoliza.Rows
                        Dim dr As DataRow = cols.NewRow
                        'Ahora buscamos una Factura en lugar de un proveedor
                        Dim dtBLOQ As New DataTable
                        Dim tab_bloq As String = ""
                        ' Finds the header table of the active 'eSupplier' block (status A,
                        ' fol_init above zero) and uses the first match; this lookup runs again
                        ' for every policy line.
                        dtBLOQ = SqlHelper.ExecuteDatatable("select m.tab_enc from dbmaestra m inner join dbconf_bloq bloq on m.cve_bloq = bloq.cve_bloq where bloq.des_bloq = 'eSupplier' and bloq.estatus = 'A' and bloq.fol_init > 0;", CONFIG.SystemConnectionString)
                        If Not dtBLOQ Is Nothing AndAlso dtBLOQ.Rows.Count > 0 Then
                            Dim dtFac As New DataTable
                            tab_bloq = dtBLOQ.Rows(0)("TAB_ENC").ToString.Trim
                            ' A policy line becomes a grid row only if its account matches at
                            ' least one record in that supplier table; the first match supplies
                            ' the id and RFC.
                            dtFac = SqlHelper.ExecuteDatatable(String.Format("select * from {0} where num_doc > 0 and CveCtaContable = '{1}';", tab_bloq, Replace(row("CveCtaContable").ToString, "'", "''")), CONFIG.SystemConnectionString)
                            If Not dtFac Is Nothing AndAlso dtFac.Rows.Count > 0 Then
                                CveCuentaTextBox.Text = row("CveCtaContable").ToString
                                DescripCuentaTextBox.Text = row("DescripCuenta").ToString
                                IdProveedTextBox.Text = dtFac.Rows(0).Item("num_doc").ToString
                                FacturaTextBox.Text = row("NumReferencia").ToString
                                RFCProveedorTextBox.Text = CType(dtFac.Rows(0).Item("RFC"), String)
                                Dim esAbonoProveedor As Boolean = False
                                ' The amount comes from Cargo when Credito is zero, otherwise from
                                ' Credito and marked as a supplier credit; for example Credito 500
                                ' gives CantPagarProv -500, while Cargo 300 with Credito 0 gives
                                ' 300.
                                If CDbl(row("Credito")) = 0 Then
                                    CantidadPagoTextBox.Text = row("Cargo")
                                Else
                                    CantidadPagoTextBox.Text = row("Credito")
                                    esAbonoProveedor = True
                                End If
                                IVAacreeditableTextBox.Text = "0"
                                RetIVA = 0
                                RetISR = 0
                                Ret4Fletes = 0
                                RetIVAxArren = 0
                                RetISRxArren = 0
                                ' Row values are copied from the text boxes, so after the loop the
                                ' boxes show the last converted line.
                                dr.Item("CveBen18") = CveCuentaTextBox.Text
                                dr.Item("DesBen18") = DescripCuentaTextBox.Text
                                dr.Item("IdSupplier") = IdProveedTextBox.Text
                                dr.Item("RFCSupplier") = RFCProveedorTextBox.Text
                                dr.Item("NumFactura") = FacturaTextBox.Text
                                If esAbonoProveedor Then
                                    dr.Item("CantPagarProv") = CDbl(CantidadPagoTextBox.Text) * -1
                                Else
                                    dr.Item("CantPagarProv") = CantidadPagoTextBox.Text
                                End If
                                dr.Item("IVAacreditable") = IVAacreeditableTextBox.Text
                                dr.Item("RetIVA") = RetIVA
                                dr.Item("RetISR") = RetISR
                                dr.Item("Ret4Fletes") = Ret4Fletes
                                dr.Item("RetIVAxArren") = RetIVAxArren
                                dr.Item("RetISRxArren") = RetISRxArren
                                cols.Rows.Add(dr)
                            End If
                        End If
                    Next
                End If

                Dim gImprimeCheques As New CLS_ImprimeContabilizChequeBAL
                ' If a cheque is linked to this policy, its chequera and folio replace the
                ' properties, which makes the cheque-detail step below run for that cheque without
                ' re-querying dt_00PT18.
                Dim dtImprime As DataTable = gImprimeCheques.GetChequePorFolioPoliza(FolioPolizaParametro)
                If Not dtImprime Is Nothing AndAlso dtImprime.Rows.Count <> 0 Then
                    CveChequera = dtImprime.Rows(0)("CveBan18").ToString.Trim()
                    FolioChequePrevio = dtImprime.Rows(0)("Num_Doc").ToString.Trim()
                    dt_00PT18 = gImprimeCheques.GetTodosChequesUnaChequera(CveChequera)
                    ChequeraTextBox.ReadOnly = True
                    MontoChequeTextBox.ReadOnly = True
                    lBloqF4 = True
                Else
                    ' With no linked cheque, the chequera passed in by the caller is shown and
                    ' locked.
                    ChequeraTextBox.Text = CveChequera
                    ChequeraTextBox.ReadOnly = True
                    lBloqF4 = True
                End If
                ' The save caption and the red labels mark that the form is editing an already
                ' issued document.
                btnGuardar.Caption = "Guardar Documento Emitido"
                LabelPolizaNumCheque.ForeColor = System.Drawing.Color.Red
                LabelRFCproveedor.ForeColor = System.Drawing.Color.Red
            End If

            'Pasar Cheques previos y Chaqueras
            If CveChequera <> "" And FolioChequePrevio <> "" Then
                ChequeraTextBox.Text = CveChequera
                ' The chequera id travels in the Tag and is read back with CInt for the
                ' unposted-cheque query.
                ChequeraTextBox.Tag = IdChequera
                FolioChequePrevioTextBox.Text = FolioChequePrevio
                If dt_00PT18 Is Nothing Then
                    Dim gImprimeCheques As New CLS_ImprimeContabilizChequeBAL
                    ' Only reached when the policy path has not already loaded the chequera's
                    ' cheques.
                    dt_00PT18 = gImprimeCheques.GetChequesSinContabilizarDeChequera(ChequeraTextBox.Text, CInt(ChequeraTextBox.Tag))
                End If
                ' Calls the folio box's Leave handler directly so the cheque details load exactly
                ' as when the user leaves that field.
                FolioChequePrevioTextBox_Leave(FolioChequePrevioTextBox, New System.EventArgs)
            End If

            CuentasBAL = New CLS_CuentaContableBAL()
            dtCuentas_Help = CuentasBAL.GetSimpleHelpTable


            'MODIFICACION PARA ITERAR CON EL SIGUIENTE FOLIO
            If String.IsNullOrWhiteSpace(ChequeraTextBox.Text) AndAlso Not ConfigGralInfo Is Nothing Then
                If ConfigGralInfo.CtaChequeraDefault > 0 OrElse m_CargaFolioSigAut > 0 Then
                    ' Uses the configured default chequera when it is above zero, else CveChequera
                    ' when it compares above zero, else 0; for example default 0, CveChequera "12"
                    ' and CargaFolioSigAut 1 call GetFolSigCheq(12) and show chequera 12.
                    Dim FolioChequera As Integer = GetFolSigCheq(If(ConfigGralInfo.CtaChequeraDefault > 0, ConfigGralInfo.CtaChequeraDefault, If(CveChequera > 0, CveChequera, 0)))
                    ChequeraTextBox.Text = If(ConfigGralInfo.CtaChequeraDefault > 0, ConfigGralInfo.CtaChequeraDefault, If(CveChequera > 0, CveChequera, 0))
                    ' If GetFolSigCheq returns 45, the policy box shows 46; a result of zero or
                    ' less leaves the box unchanged.
                    If FolioChequera > 0 Then
                        PolizaChequeTextBox.Text = FolioChequera + 1
                    End If
                End If

            End If

        Catch ex As Exception
            ' The message carries the handler name as a prefix, and the form stays open with
            ' whatever was loaded before the failure.
            MessageBox.Show("frmChequesEmision_Load: " & ex.Message)
        End Try
    End Sub

#End Region 'formulario

End Class
