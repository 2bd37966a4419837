' Builds the monthly electronic-accounting XML files (account catalog, trial balance and journal
' entries) from the accounting database, and packs each one into a ZIP in a folder for the
' configured RFC. Load reads the general configuration, fills the year and month combos and builds
' the output file names; changing either combo rebuilds those names through GetFileName. The
' generate button checks the selected sections, rebuilds the names and loads rows through the
' business layer and the private query helpers at the end of the class. It maps those rows into
' entity objects and passes them to the 1.1 or 1.3 handler, which returns the XML bytes. The
' configuration entity, the version string and the period strings set by Load and GetFileName are
' shared state that the button handler relies on.
Imports System.IO
Imports DevExpress.Utils
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.SinfCore
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer
Imports LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer

Public Class frmContabilidadElectronicaXML2
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm
    Dim RFCcliente As String = ""
    ''' <summary>
    ''' Starts as "1.1" and keeps that value unless Load finds Version13 in the configuration. The
    ''' generators pick their handler by comparing against these exact strings.
    ''' </summary>
    Dim VersionXML As String = "1.1"
    Dim CatalogoCuentasFileName As String = ""
    Dim BalanzaFileName As String = ""
    Dim PolizasFileName As String = ""
    Dim dtAnios As DataTable = Nothing
    Dim dtMeses As DataTable = Nothing
    ''' <summary>
    ''' Stays True until Load has bound both combos. While it is True, the combo
    ''' SelectedIndexChanged handlers do not rebuild file names, because binding and positioning the
    ''' combos raises those events before setup is done.
    ''' </summary>
    Dim inicio As Boolean = True
    ''' <summary>
    ''' Holds the month as a two-digit string (for example "03"), so the file names and XML headers
    ''' get a fixed-width period.
    ''' </summary>
    Dim MesArchivos As String = ""
    Dim AnioArchivos As String = ""
    ''' <summary>
    ''' Folder for the output files: PathArchivosXML joined with the RFC. GetFileName rebuilds it,
    ''' and the button handler creates it on disk if it does not exist.
    ''' </summary>
    Dim PathTempXML As String = ""
    Dim ConfigGralContaNETinfo As CLS_GeneralConfigEntity
    ''' <summary>
    ''' Holds "N" or "C" once the button handler has read the balance send-type combo. It is part of
    ''' the balance file name, so GetFileName has to run after it is set.
    ''' </summary>
    Dim BalanzaTipoEnvio As String = ""
    ''' <summary>
    ''' Integer Nothing is 0. It is fetched from the business layer the first time the journal
    ''' section is generated and then cached for later clicks, together with stringConexionGuardata.
    ''' </summary>
    Dim idGuardataProject As Integer = Nothing
    Dim stringConexionGuardata As String = ""
    Private m_ContaNet_SINFminetra As Boolean
    ''' <summary>
    ''' Load reads this flag, so the caller must set it before the form is shown. When it is True,
    ''' only the generate button wired to btnGenerarXML_ItemClick is shown and enabled.
    ''' </summary>
    Public Property ContaNet_SINFminetra() As Boolean
        Get
            Return m_ContaNet_SINFminetra
        End Get
        Set(ByVal value As Boolean)
            m_ContaNet_SINFminetra = value
        End Set
    End Property

    Private Sub frmContabilidadElectronica_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            FormNameBarStaticItem.Caption = Me.Text
            CatalogoSATCheckBox.Checked = True
            BalanzaSATCheckBox.Checked = True
            If ContaNet_SINFminetra Then
                btnGenerarXMLsinfminetra.Enabled = True
                btnGenerarXMLsinfminetra.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                btnGeneraXMLcontaNET.Enabled = False
                btnGeneraXMLcontaNET.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            End If

            'Cargando Parámetros de ContaNET:
            Dim busines As New CLS_GeneralConfigBAL
            ' Every later step reads this entity, including GetFileName through the combo events.
            ' If it is missing, has Id 0, or lacks RFCcliente or PathArchivosXML, the form closes
            ' and Load returns before the combos are bound and before inicio is cleared.
            ConfigGralContaNETinfo = busines.GetEntityObject
            If ConfigGralContaNETinfo IsNot Nothing AndAlso ConfigGralContaNETinfo.Id > 0 Then
                If String.IsNullOrEmpty(ConfigGralContaNETinfo.RFCcliente) Then
                    MessageBox.Show("No se ha configurado campo RFCcliente, book [ContaNET_ConfigGral].", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Me.Close()
                    Me.Dispose()
                    Exit Sub
                End If
                If String.IsNullOrEmpty(ConfigGralContaNETinfo.PathArchivosXML) Then
                    MessageBox.Show("No se ha configurado campo PathArchivosXML, book [ContaNET_ConfigGral].", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Me.Close()
                    Me.Dispose()
                    Exit Sub
                End If
                RFCcliente = ConfigGralContaNETinfo.RFCcliente
                RFCTextBox.Text = ConfigGralContaNETinfo.RFCcliente
                ' Only Version11 and Version13 are handled. Any other value keeps VersionXML at
                ' "1.1" and leaves the procedure-number box at its designer MaxLength.
                Select Case ConfigGralContaNETinfo.Version
                    Case ENUM_Version.Version11
                        VersionXML = "1.1"
                        PolizasNumTramiteTextBox.MaxLength = 10
                    Case ENUM_Version.Version13
                        VersionXML = "1.3"
                        PolizasNumTramiteTextBox.MaxLength = 14
                End Select
                Me.Text = Me.Text + String.Format(" Versión {0}", VersionXML)
            Else
                MessageBox.Show("No se ha configurado ContaNET, book [ContaNET_ConfigGral].", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.Close()
                Me.Dispose()
                Exit Sub
            End If


            'Años:
            Dim CLS_AniosBAL As New CLS__AniosBAL
            dtAnios = CLS_AniosBAL.GetSimpleHelpTable()
            AnioCmb.DataSource = dtAnios
            AnioCmb.DisplayMember = "NumeroAnio"
            AnioCmb.ValueMember = "NumeroAnio"
            ' Sets the text to the current year so that the matching bound item is selected.
            ' Display and value both use NumeroAnio.
            AnioCmb.Text = Now.Year
            'Meses:
            Dim CLS__MesesBAL As New CLS__MesesBAL
            dtMeses = CLS__MesesBAL.GetSimpleHelpTable()
            MesCmb.DataSource = dtMeses
            MesCmb.DisplayMember = "NombreMes"
            MesCmb.ValueMember = "NumeroMes"
            ' Relies on the month table listing months in order from the first, so index Month - 1
            ' selects the current month.
            MesCmb.SelectedIndex = Now.Month - 1

            ' Builds the file names once for the initial period. Clearing inicio afterwards lets
            ' later combo changes rebuild them.
            GetFileName()
            inicio = False

        Catch ex As Exception
            MessageBox.Show("frmContabilidadElectronica_Load: " + ex.Message)
        End Try
    End Sub

    Private Sub AnioCmb_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AnioCmb.SelectedIndexChanged
        If inicio = False Then
            GetFileName()
        End If
    End Sub
    Private Sub MesCmb_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MesCmb.SelectedIndexChanged
        If inicio = False Then
            GetFileName()
        End If
    End Sub

    Private Sub GetFileName()
        Try

            PathTempXML = IO.Path.Combine(ConfigGralContaNETinfo.PathArchivosXML, ConfigGralContaNETinfo.RFCcliente)

            ' SelectedValue comes from the NumeroMes and NumeroAnio columns. A one-digit month
            ' such as 3 is padded to "03".
            MesArchivos = MesCmb.SelectedValue
            AnioArchivos = AnioCmb.SelectedValue
            If Len(MesArchivos) = 1 Then
                MesArchivos = "0" & MesArchivos
            End If

            ' Each name is folder + "\" + RFC + year + month + suffix, with no extension. The
            ' generators append ".XML" and ".ZIP". For month 3 the catalog name ends in the RFC,
            ' the four-digit year, "03" and "CT". The balance name also carries BalanzaTipoEnvio
            ' after "B", so it is empty until a send type has been chosen.
            CatalogoCuentasFileName = PathTempXML + "\" + ConfigGralContaNETinfo.RFCcliente + AnioArchivos + MesArchivos + "CT"
            BalanzaFileName = PathTempXML + "\" + ConfigGralContaNETinfo.RFCcliente + AnioArchivos + MesArchivos + "B" + BalanzaTipoEnvio
            PolizasFileName = PathTempXML + "\" + ConfigGralContaNETinfo.RFCcliente + AnioArchivos + MesArchivos + "PL"

        Catch ex As Exception
            MessageBox.Show("GetFileName: " + ex.Message)
        End Try
    End Sub

    Private Sub btnGenerarXML_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnGenerarXMLsinfminetra.ItemClick
        ' Any Exit Sub inside the Try still runs the Finally block, so the wait cursor is always
        ' reset, including on the validation returns.
        Cursor = Cursors.WaitCursor
        Try

            If BalanzaSATCheckBox.Checked Then
                ' Index 0 maps to "N" and index 1 to "C". A higher index leaves BalanzaTipoEnvio
                ' at whatever value it had before. A complementary ("C") balance also needs a
                ' modification date, which is written to FechaModBal further down.
                If BalanzaTipoEnviocomboBoxEdit.SelectedIndex < 0 Then
                    MessageBox.Show("Debe seleccionar Tipo de Envío de Balanza de Comprobación.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                ElseIf BalanzaTipoEnviocomboBoxEdit.SelectedIndex = 0 Then
                    BalanzaTipoEnvio = "N"
                ElseIf BalanzaTipoEnviocomboBoxEdit.SelectedIndex = 1 Then
                    BalanzaTipoEnvio = "C"
                End If
                If BalanzaTipoEnvio = "C" Then
                    If BalanzaFechaModdateEdit.EditValue Is Nothing Then
                        MessageBox.Show("Al elegir Balanza Complementaria, debe indicar Fecha Modificación.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub
                    End If
                End If
            End If

            If PolizasSATCheckBox.Checked Then
                ' The three request fields are checked only when the journal section is selected.
                ' Each blank field stops generation before any file is written.
                If PolizasTipoSolicitudTextBox.Text.Trim = "" Then
                    MessageBox.Show("Campo TipoDeSolicitud es obligatorio para generar archivo de Pólizas.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
                If PolizasNumOrdenTextBox.Text.Trim = "" Then
                    MessageBox.Show("Campo Núm.DeOrden es obligatorio para generar archivo de Pólizas.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
                If PolizasNumTramiteTextBox.Text.Trim = "" Then
                    MessageBox.Show("Campo Núm.DeTrámite es obligatorio para generar archivo de Pólizas.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                Dim cls_busines As New CLS_ContabilidadElectronicaSINFbal
                ' The project id and connection string are looked up once and cached in fields, so
                ' later clicks reuse them. If either is missing, the user is warned but generation
                ' continues.
                If idGuardataProject = 0 Then
                    idGuardataProject = cls_busines.GetIdGuardataProject()
                End If
                If stringConexionGuardata = "" Then
                    stringConexionGuardata = cls_busines.GetStringConexionGuardata(idGuardataProject, "EBOOK")
                End If

                If idGuardataProject = 0 Then
                    MessageBox.Show("No está configurado Guardata, campo [IdGuardataProject] en el book [eConfigGral] de SINF.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    MessageBox.Show("Se continuará con la generación de archivos, pero no se obtendrán los UUIDs.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                If stringConexionGuardata.ToString().Trim() = "" Then
                    MessageBox.Show("No se encontró [stringConexionGuardata] con el IdGuardataProject configurado.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    MessageBox.Show("Se continuará con la generación de archivos, pero no se obtendrán los UUIDs.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            End If

            ' Rebuilds the names here because BalanzaTipoEnvio may have just changed, and the
            ' period combos may differ from the last rebuild.
            GetFileName()
            If Not Directory.Exists(PathTempXML) Then
                Directory.CreateDirectory(PathTempXML)
            End If

            ' All three entity graphs are created whether or not their section is checked. Only
            ' the checked sections fill them and write files.
            Dim CLS_Catalogo As New CLS_CatalogoEntity
            Dim CLS_Ctas As New CLS_CtasEntity

            CLS_Catalogo.Ctas = New List(Of CLS_CtasEntity)

            Dim CLS_Balanza As New CLS_BalanzaEntity
            Dim CLS_BCECuentas As New CLS_BCECuentasEntity

            CLS_Balanza.BCECtas = New List(Of CLS_BCECuentasEntity)

            Dim CLS_PLZ_Polizas As New CLS_PLZ_PolizasEntity
            Dim CLS_PLZ_Poliza As New CLS_PLZ_PolizaEntity
            CLS_PLZ_Polizas.Poliza = New List(Of CLS_PLZ_PolizaEntity)

            Dim CLS_PLZ_Transaccion As New CLS_PLZ_Transaccion

            CLS_PLZ_Poliza.Transaccion = New List(Of CLS_PLZ_Transaccion)

            Dim CLS_PLZ_CompNal As New CLS_PLZ_CompNal
            Dim CLS_PLZ_Cheque As New CLS_PLZ_Cheque
            Dim CLS_PLZ_Transferencia As New CLS_PLZ_Transferencia

            'CATÁLOGO:
            If CatalogoSATCheckBox.Checked Then
                Dim dtCatalogo As DataTable = Nothing
                ' OmitirColectivasCheckEdit becomes "S" or "N". The same flag is passed to the
                ' balance query, so both files include or exclude the same accounts.
                dtCatalogo = GetSimpleHelpTable_CuentasParaSAT(IIf(OmitirColectivasCheckEdit.Checked, "S", "N"))
                If dtCatalogo.Rows.Count = 0 Then
                    MessageBox.Show("AVISO: Catálogo de Cuentas en el periodo seleccionado, no tiene registros. Se continuará con los siguientes Archivos.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                CLS_Catalogo.Version = VersionXML
                CLS_Catalogo.RFC = RFCcliente
                CLS_Catalogo.Mes = MesArchivos
                CLS_Catalogo.Ano = AnioArchivos

                ' Each catalog row that passes the TipoCuenta filter becomes one account entry.
                ' Its Natur value comes from the NaturalezaSAT column that the query derives.
                For Each dataRow As DataRow In dtCatalogo.Rows
                    'Si no son cuentas de ESTADOS = ACTIVO:
                    If dataRow("TipoCuenta").ToString.Trim <> "8" Then
                        CLS_Ctas = New CLS_CtasEntity()
                        CLS_Ctas.CodAgrup = dataRow("CodAgrupacionSAT").ToString().Trim()
                        CLS_Ctas.NumCta = dataRow("CveCtaContable").ToString().Trim()
                        CLS_Ctas.Desc = dataRow("Descripcion").ToString().Trim()
                        CLS_Ctas.Nivel = dataRow("NivelSum").ToString().Trim()
                        CLS_Ctas.Natur = dataRow("NaturalezaSAT").ToString().Trim()

                        CLS_Catalogo.Ctas.Add(CLS_Ctas)
                    End If
                Next
            End If

            'BALANZA:
            If BalanzaSATCheckBox.Checked Then
                Dim dtBalanza As DataTable = Nothing
                dtBalanza = New CLS_SaldoDAL().BalanzaDeComprobacionAgrupSAT(MesArchivos, AnioArchivos, IIf(OmitirColectivasCheckEdit.Checked, "S", "N"))
                If dtBalanza.Rows.Count = 0 Then
                    MessageBox.Show("AVISO: Balanza de Comprobación en el periodo seleccionado, no tiene registros. Se continuará con los siguientes Archivos.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                CLS_Balanza.Version = VersionXML
                CLS_Balanza.RFC = RFCcliente
                CLS_Balanza.Mes = MesArchivos
                CLS_Balanza.Ano = AnioArchivos
                CLS_Balanza.TipoEnvio = BalanzaTipoEnvio
                If BalanzaTipoEnvio = "C" Then
                    ' A complementary balance needs EditValue to hold something Convert.ToDateTime
                    ' accepts. The earlier check only rules out Nothing.
                    CLS_Balanza.FechaModBal = Convert.ToDateTime(BalanzaFechaModdateEdit.EditValue)
                End If

                For Each dataRow In dtBalanza.Rows
                    'Si no son cuentas de ESTADOS = ACTIVO:
                    If dataRow("TipoCuenta").ToString.Trim <> "8" Then
                        CLS_BCECuentas = New CLS_BCECuentasEntity()
                        CLS_BCECuentas.NumCta = dataRow("Cuenta").ToString().Trim()
                        ' Amounts are rounded to two decimals. For example, 1234.567 becomes
                        ' 1234.57. This assumes each column holds a numeric value that Math.Round
                        ' accepts.
                        CLS_BCECuentas.SaldoIni = Math.Round(dataRow("SaldoInicial"), 2)
                        CLS_BCECuentas.Debe = Math.Round(dataRow("Cargos"), 2)
                        CLS_BCECuentas.Haber = Math.Round(dataRow("Abonos"), 2)
                        CLS_BCECuentas.SaldoFin = Math.Round(dataRow("SaldoFinal"), 2)

                        CLS_Balanza.BCECtas.Add(CLS_BCECuentas)
                    End If
                Next
            End If

            'PÓLIZAS:
            If PolizasSATCheckBox.Checked Then
                Dim dtCheckTranfers As DataTable = Nothing
                ' Loads every accounted check and transfer row at once. Each journal entry's rows
                ' are picked out in memory with the same folio filter as the detail rows.
                dtCheckTranfers = GetChequesTransferencias()

                Dim dtPolizasFolios As DataTable = Nothing
                Dim dtPolizas As DataTable = Nothing
                Dim Polizas As New CLS_ContabilidadElectronicaBAL()
                ' Folios give one entry per journal voucher, and the detail table gives its
                ' transaction lines. The two must cover the same period so that every folio has
                ' detail rows.
                dtPolizasFolios = Polizas.ObtenerFoliosPolizas(MesArchivos, AnioArchivos)
                dtPolizas = Polizas.ObtenerPolizas(MesArchivos, AnioArchivos)

                If dtPolizas.Rows.Count = 0 Then
                    MessageBox.Show("AVISO: Pólizas contables en el periodo seleccionado, no tiene registros. Se continuará con los siguientes Archivos.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                CLS_PLZ_Polizas.Version = VersionXML
                CLS_PLZ_Polizas.RFC = RFCcliente
                CLS_PLZ_Polizas.Mes = MesArchivos
                CLS_PLZ_Polizas.Anio = AnioArchivos
                CLS_PLZ_Polizas.TipoSolicitud = PolizasTipoSolicitudTextBox.Text()
                CLS_PLZ_Polizas.NumOrden = PolizasNumOrdenTextBox.Text()
                CLS_PLZ_Polizas.NumTramite = PolizasNumTramiteTextBox.Text()

                Dim filtroDtPoliza As String = ""
                Dim filtroDtTransf As String = ""
                Dim foliopoliza As String = ""
                Dim dataRowsPoliza As DataRow()
                Dim dataRowsTransfer As DataRow()

                For Each dtRowFolios As DataRow In dtPolizasFolios.Rows
                    foliopoliza = dtRowFolios("FolioPoliza")
                    ' The folio is placed in the filter without quotes, so Select compares it as a
                    ' number. For example, folio 15 gives "FolioPoliza=15".
                    filtroDtPoliza = "FolioPoliza=" + foliopoliza
                    dataRowsPoliza = dtPolizas.Select(filtroDtPoliza)

                    dataRowsTransfer = Nothing
                    dataRowsTransfer = dtCheckTranfers.Select(filtroDtPoliza)

                    CLS_PLZ_Poliza = New CLS_PLZ_PolizaEntity()
                    CLS_PLZ_Poliza.Transaccion = New List(Of CLS_PLZ_Transaccion)

                    CLS_PLZ_Poliza.NumUnidenPol = foliopoliza
                    ' Indexing (0) expects at least one detail row for every folio. With none, it
                    ' throws, and the outer Catch reports the error before any file has been
                    ' written.
                    CLS_PLZ_Poliza.Fecha = dataRowsPoliza(0)("FechaPoliza").ToString.Trim()
                    ' The concept is the voucher number and the reference joined with no
                    ' separator. For example, "12" and "ABC" give "12ABC".
                    CLS_PLZ_Poliza.Concepto = dataRowsPoliza(0)("NumPoliza").ToString.Trim() + dataRowsPoliza(0)("ReferPoliza").ToString.Trim()

                    CLS_PLZ_Polizas.Poliza.Add(CLS_PLZ_Poliza)

                    'Buscando las transacciones por póliza:
                    For Each dataRow2 As DataRow In dataRowsPoliza

                        CLS_PLZ_Transaccion = New CLS_PLZ_Transaccion()

                        CLS_PLZ_Transaccion.NumCta = dataRow2("CveCtaContable").ToString.Trim()
                        CLS_PLZ_Transaccion.DesCta = dataRow2("DescripCuenta").ToString.Trim()
                        ' An empty movement reference becomes ".", so the concept is never blank.
                        CLS_PLZ_Transaccion.Concepto = IIf(dataRow2("ReferenciaMovto").ToString.Trim() = "", ".", dataRow2("ReferenciaMovto").ToString.Trim())
                        ' CDec parses the trimmed text. A blank or non-numeric Cargo or Credito
                        ' throws and stops generation.
                        CLS_PLZ_Transaccion.Debe = CDec(dataRow2("Cargo").ToString.Trim())
                        CLS_PLZ_Transaccion.Haber = CDec(dataRow2("Credito").ToString.Trim())

                        CLS_PLZ_Poliza.Transaccion.Add(CLS_PLZ_Transaccion)

                        Dim IdGuardata As String = IIf(IsDBNull(dataRow2("IdGuardata").ToString.Trim()), 0, dataRow2("IdGuardata").ToString.Trim())
                        Dim IdGrupoXMLs As String = IIf(IsDBNull(dataRow2("IdGrupoXMLs").ToString.Trim()), 0, dataRow2("IdGrupoXMLs").ToString.Trim())

                        If IdGuardata <> "" Or IdGrupoXMLs <> "" Then
                            ' A single-invoice id adds one national receipt taken from the row's
                            ' own XML columns. A group id loads the grouped receipts and assigns a
                            ' new CompNal list. When both ids are set, that new list replaces the
                            ' single receipt.
                            If IdGuardata > "0" Then
                                CLS_PLZ_Transaccion.CompNal = New List(Of CLS_PLZ_CompNal)
                                CLS_PLZ_CompNal = New CLS_PLZ_CompNal()
                                CLS_PLZ_CompNal.RFC = dataRow2("RFCxml").ToString.Trim()
                                CLS_PLZ_CompNal.MontoTotal = dataRow2("MontoXML").ToString.Trim()
                                CLS_PLZ_CompNal.UUID_CFDI = dataRow2("UUIDxml").ToString.Trim()
                                CLS_PLZ_CompNal.Moneda = "MXN"
                                CLS_PLZ_CompNal.TipCambio = "1"

                                CLS_PLZ_Transaccion.CompNal.Add(CLS_PLZ_CompNal)
                            End If

                            If IdGrupoXMLs > "0" Then

                                Dim dtGrupoXMLs As DataTable = Nothing
                                Dim cls_BAL As New CLS_ContabilidadElectronicaSINFbal
                                ' The grouped receipts are read through the cached connection
                                ' string. This query runs once for every transaction line that
                                ' carries a group id.
                                dtGrupoXMLs = cls_BAL.GetIdsXMLsAgrupados(IdGrupoXMLs, stringConexionGuardata)

                                If dtGrupoXMLs IsNot Nothing AndAlso dtGrupoXMLs.Rows.Count > 0 Then
                                    CLS_PLZ_Transaccion.CompNal = New List(Of CLS_PLZ_CompNal)
                                    For Each dataRow3 As DataRow In dtGrupoXMLs.Rows
                                        CLS_PLZ_CompNal = New CLS_PLZ_CompNal()
                                        CLS_PLZ_CompNal.RFC = dataRow3("RFC").ToString.Trim()
                                        CLS_PLZ_CompNal.MontoTotal = dataRow3("Monto").ToString.Trim()
                                        CLS_PLZ_CompNal.UUID_CFDI = dataRow3("UUID").ToString.Trim()
                                        CLS_PLZ_CompNal.Moneda = "MXN"
                                        CLS_PLZ_CompNal.TipCambio = "1"

                                        CLS_PLZ_Transaccion.CompNal.Add(CLS_PLZ_CompNal)
                                    Next
                                End If
                            End If
                        End If

                        'Cheques:
                        If dataRowsTransfer IsNot Nothing AndAlso dataRowsTransfer.Count > 0 Then
                            ' Only the first check or transfer row of the voucher is used. It is
                            ' attached to every transaction line whose account equals that row's
                            ' bank account (CveBan18). An EsTransferencia value other than "S" is
                            ' treated as a check.
                            If (dataRowsTransfer(0)("CveBan18") = dataRow2("CveCtaContable").ToString.Trim()) Then
                                If dataRowsTransfer(0)("EsTransferencia").ToString.Trim() <> "S" Then

                                    CLS_PLZ_Transaccion.Cheque = New List(Of CLS_PLZ_Cheque)

                                    CLS_PLZ_Cheque = New CLS_PLZ_Cheque()
                                    CLS_PLZ_Cheque.Num = dataRowsTransfer(0)("NumPol18").ToString.Trim()
                                    ' The bank code comes from the account catalog, and the source
                                    ' account number comes from the checkbook configuration. Both
                                    ' helpers return "" when they find no match.
                                    CLS_PLZ_Cheque.BanEmisNal = ObtenBancoSAT(dataRowsTransfer(0)("CveBan18").ToString.Trim())
                                    CLS_PLZ_Cheque.BanEmisExt = ""
                                    CLS_PLZ_Cheque.CtaOri = ObtenConfigChequera(dataRowsTransfer(0)("CveBan18").ToString.Trim())
                                    CLS_PLZ_Cheque.Fecha = dataRow2("FechaPoliza").ToString.Trim()
                                    CLS_PLZ_Cheque.Benef = dataRowsTransfer(0)("DesBen18").ToString.Trim()
                                    CLS_PLZ_Cheque.RFC = dataRowsTransfer(0)("RFCSupplier").ToString.Trim()
                                    CLS_PLZ_Cheque.Monto = dataRowsTransfer(0)("Import18").ToString.Trim()
                                    CLS_PLZ_Cheque.Moneda = "MXN"
                                    CLS_PLZ_Cheque.TipCamb = "1"

                                    CLS_PLZ_Transaccion.Cheque.Add(CLS_PLZ_Cheque)

                                End If
                            End If
                        End If

                        'Transferencias:
                        If dataRowsTransfer IsNot Nothing AndAlso dataRowsTransfer.Count > 0 Then
                            If (dataRowsTransfer(0)("CveBan18") = dataRow2("CveCtaContable").ToString.Trim()) Then
                                If dataRowsTransfer(0)("EsTransferencia").ToString.Trim() = "S" Then
                                    CLS_PLZ_Transaccion.Transferencia = New List(Of CLS_PLZ_Transferencia)

                                    CLS_PLZ_Transferencia = New CLS_PLZ_Transferencia()

                                    ' A transfer takes its source bank data from the same two
                                    ' lookups as a check. Its destination account, banks and date
                                    ' come from the transfer row.
                                    CLS_PLZ_Transferencia.CtaOri = ObtenConfigChequera(dataRowsTransfer(0)("CveBan18").ToString.Trim())
                                    CLS_PLZ_Transferencia.BancoOriNal = ObtenBancoSAT(dataRowsTransfer(0)("CveBan18").ToString.Trim())
                                    CLS_PLZ_Transferencia.BancoOriExt = ""

                                    CLS_PLZ_Transferencia.CtaDest = dataRowsTransfer(0)("CtaDest").ToString.Trim()
                                    CLS_PLZ_Transferencia.BancoDestNal = dataRowsTransfer(0)("BancoDestNal").ToString.Trim()
                                    CLS_PLZ_Transferencia.BancoDestExt = dataRowsTransfer(0)("BancoDestExt").ToString.Trim()
                                    CLS_PLZ_Transferencia.Fecha = dataRowsTransfer(0)("FechaTransaccion").ToString.Trim()
                                    CLS_PLZ_Transferencia.Benef = dataRowsTransfer(0)("DesBen18").ToString.Trim()
                                    CLS_PLZ_Transferencia.RFC = dataRowsTransfer(0)("RFCSupplier").ToString.Trim()
                                    CLS_PLZ_Transferencia.Monto = dataRowsTransfer(0)("Import18").ToString.Trim()
                                    CLS_PLZ_Transferencia.Moneda = "MXN"
                                    CLS_PLZ_Transferencia.TipoCamb = "1"

                                    CLS_PLZ_Transaccion.Transferencia.Add(CLS_PLZ_Transferencia)
                                End If
                            End If
                        End If

                    Next

                Next

            End If


            Dim ContabilidadHandler As New CLS_ContabilidadHandlerBAL()
            Dim ContabilidadHandler13 As New CLS_ContabilidadHandler13BAL()

            'Generando primer archivo del ZIP (RFC CATÁLOGO XML):
            If CatalogoSATCheckBox.Checked Then
                Dim StringFileXML As Byte()
                StringFileXML = ContabilidadHandler.GeneraXMLCatalogo(CLS_Catalogo)
                ' The result is the 1.3 handler's output when VersionXML is "1.3", and otherwise
                ' the output of the handler created first.
                If VersionXML = "1.1" Then
                    StringFileXML = ContabilidadHandler.GeneraXMLCatalogo(CLS_Catalogo)
                End If

                If VersionXML = "1.3" Then
                    StringFileXML = ContabilidadHandler13.GeneraXMLCatalogo(CLS_Catalogo)
                End If

                ' Writes the full-path XML into PathTempXML, where it stays next to the ZIP.
                CLS_FileAccess.WriteFile(CatalogoCuentasFileName + ".XML", StringFileXML)

                ' A second copy is written under the bare file name, relative to the process's
                ' current directory. It is passed to the zip call and then deleted, so only the
                ' XML and ZIP in PathTempXML remain.
                Dim CompressFileName As String = Path.GetFileName(CatalogoCuentasFileName)
                CLS_FileAccess.WriteFile(CompressFileName + ".XML", StringFileXML)
                CLS_Zip.CompressFileByPath(CompressFileName & ".XML", CompressFileName & ".XML", CatalogoCuentasFileName + ".ZIP")
                File.Delete(CompressFileName & ".XML")
            End If

            'Generando 2do archivo del ZIP (RFC BALANZA XML):
            If BalanzaSATCheckBox.Checked Then
                Dim StringFileXML As Byte()
                StringFileXML = ContabilidadHandler.GeneraXMLBalanza(CLS_Balanza)
                If VersionXML = "1.1" Then
                    StringFileXML = ContabilidadHandler.GeneraXMLBalanza(CLS_Balanza)
                End If

                If VersionXML = "1.3" Then
                    StringFileXML = ContabilidadHandler13.GeneraXMLBalanza(CLS_Balanza)
                End If

                ' Same write, zip and delete sequence as the catalog. The name includes the send
                ' type, so "N" and "C" balances for the same period produce separate files.
                CLS_FileAccess.WriteFile(BalanzaFileName + ".XML", StringFileXML)

                Dim CompressFileName As String = Path.GetFileName(BalanzaFileName)
                CLS_FileAccess.WriteFile(CompressFileName + ".XML", StringFileXML)
                CLS_Zip.CompressFileByPath(CompressFileName & ".XML", CompressFileName & ".XML", BalanzaFileName + ".ZIP")
                File.Delete(CompressFileName + ".XML")
            End If

            'Generando 3er archivo del ZIP (RFC PÓLIZAS XML):
            If PolizasSATCheckBox.Checked Then
                Dim StringFileXML As Byte()
                StringFileXML = ContabilidadHandler.GeneraXMLPolizas(CLS_PLZ_Polizas)
                If VersionXML = "1.1" Then
                    StringFileXML = ContabilidadHandler.GeneraXMLPolizas(CLS_PLZ_Polizas)
                End If

                If VersionXML = "1.3" Then
                    StringFileXML = ContabilidadHandler13.GeneraXMLPolizas(CLS_PLZ_Polizas)
                End If

                ' Same write, zip and delete sequence as the catalog, using the journal file name.
                CLS_FileAccess.WriteFile(PolizasFileName + ".XML", StringFileXML)

                Dim CompressFileName As String = Path.GetFileName(PolizasFileName)
                CLS_FileAccess.WriteFile(CompressFileName + ".XML", StringFileXML)
                CLS_Zip.CompressFileByPath(CompressFileName & ".XML", CompressFileName & ".XML", PolizasFileName + ".ZIP")
                File.Delete(CompressFileName + ".XML")
            End If

            MessageBox.Show("Archivos generados correctamente.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            MessageBox.Show("Archivos guardados en la Ruta: [" + PathTempXML + "]", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Cursor = Cursors.Default

        Catch ex As Exception
            ' Any exception in validation, queries, mapping or file writing ends here. Files
            ' written before the failure stay on disk.
            MessageBox.Show("btnGenerarXML_ItemClick: " + ex.Message + " No se generó ninguna información.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Cursor = Cursors.Default
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnGeneraXMLcontaNET_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnGeneraXMLcontaNET.ItemClick
    End Sub

    Private Function GetSimpleHelpTable_CuentasParaSAT(ByVal OmitirColectivas As String) As DataTable
        Try

            ' Selects every column and adds NaturalezaSAT, derived from TipoCuenta. Types '1', '5'
            ' and '6' give 'D', and every other value, including '8', gives 'A'. For example,
            ' TipoCuenta '3' gives 'A'.
            Dim strTable As String = "eCuentaContable"
            Dim strSelect As String = "SELECT *,"

            strSelect += " CASE TipoCuenta"
            strSelect += " WHEN '1' THEN 'D'"
            strSelect += " WHEN '2' THEN 'A'"
            strSelect += " WHEN '3' THEN 'A'"
            strSelect += " WHEN '4' THEN 'A'"
            strSelect += " WHEN '5' THEN 'D'"
            strSelect += " WHEN '6' THEN 'D'"
            strSelect += " ELSE 'A'"
            strSelect += " END AS NaturalezaSAT"


            strSelect += " FROM " & strTable

            ' Only rows with num_doc above zero are used. With "S", accounts whose CATEGORIACUENTA
            ' is 'C' are also excluded.
            strSelect += " WHERE num_doc > 0"
            If OmitirColectivas = "S" Then
                strSelect += " AND CATEGORIACUENTA<>'C'"
            End If

            ' Sorting by account key fixes the order of the accounts in the catalog XML.
            strSelect += " ORDER BY CveCtaContable"


            Dim result As DataTable = SqlHelper.ExecuteDatatable(strSelect, CONFIG.SystemConnectionString)
            Return result
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Private Function GetChequesTransferencias() As DataTable
        Try

            Dim strTable As String = "cxpDB00pt18"
            Dim strSelect As String = "SELECT * FROM " & strTable
            ' Returns only rows in state 'CONTA' that have a folio. The button handler then
            ' filters these rows per voucher by FolioPoliza.
            strSelect += " WHERE States18='CONTA' AND FolioPoliza>0"
            strSelect += " AND num_doc > 0"
            Dim result As DataTable = SqlHelper.ExecuteDatatable(strSelect, CONFIG.SystemConnectionString)
            Return result
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Private Function ObtenBancoSAT(ByVal CveCtaContable_Chequera) As String
        Dim CodigoBancoSAT As String = ""
        Try
            Dim strTable As String = "eCuentaContable"
            Dim strSelect As String = "SELECT * FROM " & strTable
            strSelect &= " WHERE CveCtaContable=" & CveCtaContable_Chequera & " AND num_doc>0"
            Dim dtCtaContable As DataTable = SqlHelper.ExecuteDatatable(strSelect, CONFIG.SystemConnectionString)
            If dtCtaContable IsNot Nothing AndAlso dtCtaContable.Rows.Count > 0 Then
                ' Uses the first matching account. The result is "" when no active account
                ' matches.
                CodigoBancoSAT = dtCtaContable.Rows(0)("CodigoBancoSAT").ToString.Trim()
            End If

            Return CodigoBancoSAT

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Private Function ObtenConfigChequera(ByVal CveCtaContable_Chequera) As String
        Dim ConfigChequera As String = ""
        Try

            ' The table name comes from GetHeaderTableName instead of being used as a literal.
            ' Single quotes in the key are doubled inside the quoted literal.
            Dim strTable As String = GetHeaderTableName("cxpTab20")
            Dim strSelect As String = "SELECT * FROM " & strTable
            strSelect &= " WHERE CveCon20='" & Replace(CStr(CveCtaContable_Chequera), "'", "''") & "' AND num_doc>0"
            Dim dtChequeras As DataTable = SqlHelper.ExecuteDatatable(strSelect, CONFIG.SystemConnectionString)
            If dtChequeras IsNot Nothing AndAlso dtChequeras.Rows.Count > 0 Then
                ' Returns NumCta20 from the first matching checkbook, or "" when there is none.
                ConfigChequera = dtChequeras.Rows(0)("NumCta20").ToString.Trim()
            End If

            Return ConfigChequera

        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Class
