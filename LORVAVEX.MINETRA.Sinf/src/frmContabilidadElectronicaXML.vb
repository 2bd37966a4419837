' Builds the monthly electronic accounting XML files (account catalogue, trial balance and journal
' entries) from the SINF ledger tables and writes each one as an XML file plus a ZIP under the
' configured XML path and the client's RFC. On load the form reads the ContaNET general
' configuration, which fixes the RFC, the XML version and the output folder, then binds the year
' and month pickers. GetFileName turns the chosen period into the three output paths. The generate
' button validates the options, fills one entity graph per checked document and hands it to the
' version 1.1 or 1.3 handler for serialisation. Journal entries also pull cheque and transfer rows
' and, through Guardata, the UUIDs of grouped CFDI documents.
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL.CONFIG
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.ContaNET
Imports LORVAVEX.MINETRA.Satelites.ContaNET.Core
Imports LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer
Imports LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer
Imports eForms = LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports System.Text.RegularExpressions
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports System.Xml



Public Class frmContabilidadElectronicaXML
    Inherits eForms.eBookGeneralRibbonForm

    ''' <summary>
    ''' Set from the configuration on load and copied into the RFC of every generated document.
    ''' </summary>
    Dim RFCcliente As String = ""
    ''' <summary>
    ''' Starts as "1.1" and is overwritten on load from the configured version. Later it picks which
    ''' handler (CLS_ContabilidadHandlerBAL for "1.1", CLS_ContabilidadHandler13BAL for "1.3")
    ''' serialises each document.
    ''' </summary>
    Dim VersionXML As String = "1.1"

    ''' <summary>
    ''' Full path without extension, rebuilt by GetFileName whenever the period changes. ".XML" and
    ''' ".ZIP" are appended when the files are written.
    ''' </summary>
    Dim CatalogoCuentasFileName As String = ""
    Dim BalanzaFileName As String = ""
    Dim PolizasFileName As String = ""


    Dim dtAnios As DataTable = Nothing
    Dim dtMeses As DataTable = Nothing
    ''' <summary>
    ''' Stays True while Load binds the year and month combos, so their SelectedIndexChanged events
    ''' do not call GetFileName before the configuration and both data sources are ready.
    ''' </summary>
    Dim inicio As Boolean = True
    ''' <summary>
    ''' Month always padded to two digits by GetFileName, so month 3 becomes "03". Used both in file
    ''' names and in the document headers.
    ''' </summary>
    Dim MesArchivos As String = ""
    Dim AnioArchivos As String = ""

    ''' <summary>
    ''' Output folder, PathArchivosXML combined with the RFC. It is created on demand before any
    ''' file is written.
    ''' </summary>
    Dim PathTempXML As String = ""
    Dim ConfigGralContaNETinfo As CLS_GeneralConfigEntity

    ''' <summary>
    ''' "N" or "C", set only by the generate handler from the balance combo index. It is empty until
    ''' the first generation, and GetFileName appends it after "B" in the balance file name.
    ''' </summary>
    Dim BalanzaTipoEnvio As String = ""

    ''' <summary>
    ''' Cached per form instance. Zero means not yet looked up, or not configured.
    ''' </summary>
    Dim idGuardataProject As Integer = 0
    ''' <summary>
    ''' Connection to the Guardata store used to expand grouped CFDI UUIDs. It is looked up once and
    ''' then reused on later generations.
    ''' </summary>
    Dim stringConexionGuardata As String = ""


    ''' <summary>
    ''' Early=ContaNET-|-Late=SINFminetra
    ''' </summary>
    Public Property ContaNet_SINFminetra As Boolean


    Private Sub frmContabilidadElectronica_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            FormNameBarStaticItem.Caption = Me.Name

            ' Setting Checked to a value it already has raises no CheckedChanged, so the policy
            ' fields are disabled directly below rather than through
            ' PolizasSATCheckBox_CheckedChanged.
            CatalogoSATCheckBox.Checked = True
            BalanzaSATCheckBox.Checked = True
            PolizasSATCheckBox.Checked = False

            If PolizasSATCheckBox.Checked.Equals(False) Then
                Me.PolizasTipoSolicitudComboBox.Enabled = False
                Me.PolizasNumOrdenTextBox.Enabled = False
                Me.PolizasNumTramiteTextBox.Enabled = False
            End If
            ' When the host sets ContaNet_SINFminetra to True before showing the form, only the
            ' SINF generation button is usable. Otherwise the buttons keep their designer state.
            If ContaNet_SINFminetra Then
                btnGenerarXMLsinfminetra.Enabled = True
                btnGenerarXMLsinfminetra.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                btnGeneraXMLcontaNET.Enabled = False
                btnGeneraXMLcontaNET.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            End If

            Dim GeneralConfigContaNETbal As New CLS_GeneralConfigBAL()
            ' The form cannot work without this configuration. A missing record (Id of zero or
            ' less), RFC or XML path closes the form and stops Load before any combo is bound.
            ConfigGralContaNETinfo = GeneralConfigContaNETbal.GetEntityObject()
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

                ' Version10 maps to XML "1.1" with a 10-character tramite limit. Version13 maps to
                ' "1.3" with 14 characters, which matches the two-letters-plus-twelve-digits
                ' pattern in NumTramiteIsValid. Any other value leaves VersionXML at "1.1".
                Select Case ConfigGralContaNETinfo.Version
                    Case ENUM_Version.Version10
                        Me.VersionXML = "1.1"
                        PolizasNumTramiteTextBox.MaxLength = 10
                    Case ENUM_Version.Version13
                        Me.VersionXML = "1.3"
                        PolizasNumTramiteTextBox.MaxLength = 14
                End Select
                Me.Text = Me.Text & String.Format(" Versión {0}", Me.VersionXML)
            Else
                MessageBox.Show("No se ha configurado ContaNET, book [ContaNET_ConfigGral].", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.Close()
                Me.Dispose()
                Exit Sub
            End If



            Dim AniosDalo As New LORVAVEX.MINETRA.SinfCore.BusinessLayer.CLS__AniosBAL()
            dtAnios = AniosDalo.GetSimpleHelpTable()
            Me.AnioCmb.DataSource = dtAnios
            Me.AnioCmb.DisplayMember = "NumeroAnio"
            Me.AnioCmb.ValueMember = "NumeroAnio"
            ' Selects the current year by its display text, so it only takes effect if the years
            ' table contains that year.
            Me.AnioCmb.Text = Now().Year

            Dim MesesDalo As New LORVAVEX.MINETRA.SinfCore.BusinessLayer.CLS__MesesBAL()
            dtMeses = MesesDalo.GetSimpleHelpTable()
            Me.MesCmb.DataSource = dtMeses
            Me.MesCmb.DisplayMember = "NombreMes"
            Me.MesCmb.ValueMember = "NumeroMes"
            ' Assumes the months table rows run in calendar order from January. For example, month
            ' 5 selects index 4.
            Me.MesCmb.SelectedIndex = Now().Month - 1

            ' Runs once here with inicio still True, so the first set of paths is built after both
            ' combos have their selections.
            GetFileName()

            inicio = False
        Catch ex As Exception
            MessageBox.Show("frmContabilidadElectronica_Load: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the output paths in step with the chosen year once loading has finished.
    ''' </summary>
    Private Sub AnioCmb_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles AnioCmb.SelectedIndexChanged
        If inicio = False Then
            GetFileName()
        End If
    End Sub
    Private Sub MesCmb_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles MesCmb.SelectedIndexChanged
        If inicio = False Then
            GetFileName()
        End If
    End Sub


    ''' <summary>
    ''' Builds all three output paths from the selected period. With month 3 and tipo envío "N", the
    ''' balance path is PathTempXML\ + RFC + year + "03" + "BN", while the catalogue and policy
    ''' names end in "03CT" and "03PL". The balance name depends on BalanzaTipoEnvio, so this must
    ''' run again after that field is set.
    ''' </summary>
    Private Sub GetFileName()
        Try
            PathTempXML = IO.Path.Combine(ConfigGralContaNETinfo.PathArchivosXML, ConfigGralContaNETinfo.RFCcliente)

            Me.MesArchivos = Me.MesCmb.SelectedValue
            Me.AnioArchivos = Me.AnioCmb.SelectedValue
            ' Pads single-digit month values, for example "7" becomes "07". Two-digit months pass
            ' unchanged.
            If Len(MesArchivos) = 1 Then
                MesArchivos = "0" & MesArchivos
            End If


            Me.CatalogoCuentasFileName = PathTempXML + "\" + ConfigGralContaNETinfo.RFCcliente + AnioArchivos + MesArchivos + "CT"
            Me.BalanzaFileName = PathTempXML + "\" + ConfigGralContaNETinfo.RFCcliente + AnioArchivos + MesArchivos + "B" + BalanzaTipoEnvio
            Me.PolizasFileName = PathTempXML + "\" + ConfigGralContaNETinfo.RFCcliente + AnioArchivos + MesArchivos + "PL"

        Catch ex As Exception
            MessageBox.Show("GetFileName: " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Validates the options for the checked documents, refreshes the file paths, builds the
    ''' catalogue, balance and policy entity graphs, then serialises and writes each one in that
    ''' order. The first failed validation shows a message and returns before anything is written.
    ''' Any exception ends the run with a single message.
    ''' </summary>
    Private Sub btnGenerarXML_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnGenerarXMLsinfminetra.ItemClick
        Me.Cursor = Cursors.WaitCursor

        Try

            'Validacion de Balanza Compbrobacion y campos requeridos
            If BalanzaSATCheckBox.Checked Then
                ' A balance needs a tipo envío. Index 0 becomes "N" and index 1 becomes "C", and
                ' "C" additionally requires a modification date, which is later written to
                ' FechaModBal.
                If BalanzaTipoEnviocomboBoxEdit.SelectedIndex < 0 Then
                    MessageBox.Show("Debe seleccionar Tipo de Envío de Balanza de Comprobación.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
                If BalanzaTipoEnviocomboBoxEdit.SelectedIndex = 0 Then
                    BalanzaTipoEnvio = "N"
                End If
                If BalanzaTipoEnviocomboBoxEdit.SelectedIndex = 1 Then
                    BalanzaTipoEnvio = "C"
                End If
                If BalanzaTipoEnvio = "C" AndAlso BalanzaFechaModdateEdit.EditValue Is Nothing Then
                    MessageBox.Show("Al elegir Balanza Complementaria, debe indicar Fecha Modificación.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
            End If

            'Validacion de Poliza y campos requeridos
            If PolizasSATCheckBox.Checked Then


                ' Tipo de solicitud is mandatory. The number of order is mandatory only for "AF"
                ' or "FC", and the tramite number only for "DE" or "CO". Either number is
                ' pattern-checked whenever it is non-empty.
                If PolizasTipoSolicitudComboBox.SelectedIndex = -1 Then
                    PolizasTipoSolicitudComboBox.Focus()
                    Me.ErrorProvider1.SetError(Me.PolizasTipoSolicitudComboBox, "El campo es obligatorio")
                    MessageBox.Show("Campo TipoDeSolicitud es obligatorio para generar archivo de Pólizas.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
                If Me.PolizasNumOrdenTextBox.Text.Trim() = "" Then
                    If PolizasTipoSolicitudComboBox.SelectedItem = "AF" OrElse PolizasTipoSolicitudComboBox.SelectedItem = "FC" Then
                        PolizasNumOrdenTextBox.Focus()
                        Me.ErrorProvider1.SetError(Me.PolizasNumOrdenTextBox, "El campo es obligatorio cuando el tipo de solicitud es <AF> ó <FC>")
                        MessageBox.Show("Campo Núm.DeOrden es obligatorio para generar archivo de Pólizas.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub
                    End If
                End If
                ' NumOrdenIsValid returns True for an empty box, so this only rejects a filled-in
                ' value that does not match the version's pattern.
                If Not NumOrdenIsValid(PolizasNumOrdenTextBox.Text) Then
                    MessageBox.Show("El [No. de Orden] indicado NO es válido.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                If Me.PolizasNumTramiteTextBox.Text.Trim() = "" AndAlso (PolizasTipoSolicitudComboBox.SelectedItem = "DE" OrElse PolizasTipoSolicitudComboBox.SelectedItem = "CO") Then
                    PolizasNumTramiteTextBox.Focus()
                    Me.ErrorProvider1.SetError(Me.PolizasNumTramiteTextBox, "El campo es obligatorio cuando el tipo de solicitud es <DE> ó <CO>")
                    MessageBox.Show("Campo Núm.DeTrámite es obligatorio para generar archivo de Pólizas.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
                If Not NumTramiteIsValid(PolizasNumTramiteTextBox.Text) Then
                    MessageBox.Show("El [No. de Trámite] indicado NO es válido.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                Dim BAL As New CLS_ContabilidadElectronicaSINFbal()

                ' The Guardata project id and connection are fetched only on the first generation
                ' with policies checked, then kept in the fields. If either is missing the user is
                ' warned, but generation continues without group UUID expansion.
                If Me.idGuardataProject = 0 Then idGuardataProject = BAL.GetIdGuardataProject()
                If Me.stringConexionGuardata = "" Then Me.stringConexionGuardata = BAL.GetStringConexionGuardata(idGuardataProject, "EBOOK")
                If idGuardataProject = 0 Then
                    MessageBox.Show("No está configurado Guardata, campo [IdGuardataProject] en el book [eConfigGral] de SINF.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    MessageBox.Show("Se continuará con la generación de archivos, pero no se obtendrán los UUIDs.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                If stringConexionGuardata.ToString.Trim = "" Then
                    MessageBox.Show("No se encontró [stringConexionGuardata] con el IdGuardataProject configurado.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    MessageBox.Show("Se continuará con la generación de archivos, pero no se obtendrán los UUIDs.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If


            ' Re-run after BalanzaTipoEnvio may have changed, so the balance file name carries the
            ' "N" or "C" suffix chosen for this run.
            GetFileName()


            If IO.Directory.Exists(PathTempXML) = False Then IO.Directory.CreateDirectory(PathTempXML)


            ' Each document entity starts with an empty list, so an unchecked or empty document
            ' still has a non-null collection for the handlers.
            Dim CatalogoBE As New CLS_CatalogoEntity()
            Dim CtasEntity As New CLS_CtasEntity()
            CatalogoBE.Ctas = New System.Collections.Generic.List(Of CLS_CtasEntity)

            Dim BalanzaBE As New CLS_BalanzaEntity()
            Dim BCECtasEntity As New CLS_BCECuentasEntity()
            BalanzaBE.BCECtas = New System.Collections.Generic.List(Of CLS_BCECuentasEntity)

            Dim PolizaBE As New CLS_PLZ_PolizasEntity()
            Dim PLZ_PolEntity As New CLS_PLZ_PolizaEntity()
            PolizaBE.Poliza = New System.Collections.Generic.List(Of CLS_PLZ_PolizaEntity)

            Dim PLZ_TransaccionEntity As New CLS_PLZ_Transaccion()
            PLZ_PolEntity.Transaccion = New System.Collections.Generic.List(Of CLS_PLZ_Transaccion)

            Dim PLZ_CompNal As New CLS_PLZ_CompNal()
            Dim PLZ_Cheque As New CLS_PLZ_Cheque()
            Dim PLZ_Transferencia As New CLS_PLZ_Transferencia()

            'Catálogo
            If CatalogoSATCheckBox.Checked Then

                Dim Dt As DataTable = Nothing
                ' Selects every live account ordered by account key. An empty result only warns;
                ' the catalogue is still written with no accounts.
                Dt = GetSimpleHelpTable_CuentasParaSAT()
                If Dt.Rows.Count = 0 Then
                    MessageBox.Show("AVISO: Catálogo de Cuentas en el periodo seleccionado, no tiene registros. Se continuará con los siguientes Archivos.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                CatalogoBE.Version = Me.VersionXML
                CatalogoBE.RFC = Me.RFCcliente
                CatalogoBE.Mes = MesArchivos
                CatalogoBE.Ano = Me.AnioArchivos


                ' Accounts with TipoCuenta "8" are left out of the catalogue. The balance loop
                ' below applies the same filter.
                For Each Fila As DataRow In Dt.Rows
                    If Fila("TipoCuenta").ToString().Trim() <> "8" Then
                        ' A fresh entity per row keeps each list entry independent, because the
                        ' same variable is reused on every pass.
                        CtasEntity = New CLS_CtasEntity()
                        CtasEntity.CodAgrup = Fila("CodAgrupacionSAT").ToString().Trim()
                        CtasEntity.NumCta = Fila("CveCtaContable").ToString().Trim()
                        CtasEntity.Desc = Fila("Descripcion").ToString().Trim()
                        CtasEntity.Nivel = Fila("NivelSum").ToString().Trim()
                        CtasEntity.Natur = Fila("NaturalezaSAT").ToString().Trim()
                        CatalogoBE.Ctas.Add(CtasEntity)
                    End If
                Next
            End If

            'Balanza
            If BalanzaSATCheckBox.Checked Then
                Dim Dtbalanza As DataTable = Nothing
                ' Trial balance for the selected month and year, grouped by SAT code. As with the
                ' catalogue, no rows only produces a warning.
                Dtbalanza = New CLS_SaldoDAL().BalanzaDeComprobacionAgrupSAT(MesArchivos, AnioArchivos)
                If Dtbalanza.Rows.Count = 0 Then
                    MessageBox.Show("AVISO: Balanza de Comprobación en el periodo seleccionado, no tiene registros. Se continuará con los siguientes Archivos.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If


                BalanzaBE.Version = Me.VersionXML
                BalanzaBE.RFC = Me.RFCcliente
                BalanzaBE.Mes = MesArchivos
                BalanzaBE.Ano = Me.AnioArchivos
                BalanzaBE.TipoEnvio = Me.BalanzaTipoEnvio
                ' The modification date is set only for complementary ("C") balances, matching the
                ' earlier check that demanded it.
                If Me.BalanzaTipoEnvio = "C" Then
                    BalanzaBE.FechaModBal = Convert.ToDateTime(BalanzaFechaModdateEdit.EditValue)
                End If


                For Each Fila In Dtbalanza.Rows
                    If Fila("TipoCuenta").ToString().Trim() <> "8" Then

                        BCECtasEntity = New CLS_BCECuentasEntity()
                        BCECtasEntity.NumCta = Fila("Cuenta").ToString().Trim()
                        ' Amounts are rounded to two decimals. A null final balance is written as
                        ' 0, while the other three amount columns are passed to Math.Round as they
                        ' come.
                        BCECtasEntity.SaldoIni = Math.Round(Fila("SaldoInicial"), 2)
                        BCECtasEntity.Debe = Math.Round(Fila("Cargos"), 2)
                        BCECtasEntity.Haber = Math.Round(Fila("Abonos"), 2)
                        BCECtasEntity.SaldoFin = Math.Round(IIf(IsDBNull(Fila("SaldoFinal")), 0, Fila("SaldoFinal")), 2)


                        BalanzaBE.BCECtas.Add(BCECtasEntity)
                    End If
                Next
            End If
            'Poliza
            If PolizasSATCheckBox.Checked Then
                Dim DtCheques As DataTable = Nothing
                ' All accounting-state cheque and transfer rows with a policy folio are loaded
                ' once, then filtered per folio inside the loop.
                DtCheques = GetChequesTransferencias()

                Dim dtfolios As DataTable = Nothing
                Dim DtPolizas As DataTable = Nothing
                Dim dalo As New CLS_ContabilidadElectronicaBAL
                ' dtfolios drives one policy element per folio. DtPolizas holds the movement
                ' lines, which are matched to each folio with a DataTable filter expression.
                dtfolios = dalo.ObtenerFoliosPolizas(Me.MesArchivos, Me.AnioArchivos)
                DtPolizas = dalo.ObtenerPolizas(Me.MesArchivos, Me.AnioArchivos)

                If DtPolizas.Rows.Count = 0 Then
                    MessageBox.Show("AVISO: Pólizas contables en el periodo seleccionado, no tiene registros. Se continuará con los siguientes Archivos.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                PolizaBE.Version = Me.VersionXML
                PolizaBE.RFC = Me.RFCcliente
                PolizaBE.Mes = MesArchivos
                PolizaBE.Anio = Me.AnioArchivos
                PolizaBE.TipoSolicitud = Me.PolizasTipoSolicitudComboBox.SelectedItem
                PolizaBE.NumOrden = Me.PolizasNumOrdenTextBox.Text
                PolizaBE.NumTramite = Me.PolizasNumTramiteTextBox.Text


                For Each Fila As DataRow In dtfolios.Rows
                    Dim Poliza As String = Fila("FolioPoliza")
                    ' The folio is concatenated as a bare value into the filter, so the filter
                    ' compares FolioPoliza as a number. Filas(0) below assumes at least one
                    ' movement line exists for every folio returned by ObtenerFoliosPolizas.
                    Dim Filas As DataRow() = DtPolizas.Select("FolioPoliza=" & Poliza)
                    Dim FilasChq As DataRow() = Nothing
                    FilasChq = DtCheques.Select("FolioPoliza=" & Poliza)

                    PLZ_PolEntity = New CLS_PLZ_PolizaEntity()
                    PLZ_PolEntity.Transaccion = New System.Collections.Generic.List(Of CLS_PLZ_Transaccion)

                    PLZ_PolEntity.NumUnidenPol = Poliza
                    PLZ_PolEntity.Fecha = CDate(Filas(0)("FechaPoliza").ToString().Trim())
                    ' The policy concept is the policy number followed directly by its reference,
                    ' with no separator.
                    PLZ_PolEntity.Concepto = Filas(0)("NumPoliza").ToString().Trim() & Filas(0)("ReferPoliza").ToString().Trim()
                    PolizaBE.Poliza.Add(PLZ_PolEntity)

                    For Each Fila2 As DataRow In Filas
                        PLZ_TransaccionEntity = New CLS_PLZ_Transaccion()
                        PLZ_TransaccionEntity.NumCta = Fila2("CveCtaContable").ToString().Trim()
                        PLZ_TransaccionEntity.DesCta = Fila2("DescripCuenta").ToString().Trim()
                        ' A blank movement reference is written as "." so that every transaction
                        ' carries a non-empty concept.
                        PLZ_TransaccionEntity.Concepto = IIf(Fila2("ReferenciaMovto").ToString().Trim() = "", ".", Fila2("ReferenciaMovto").ToString().Trim())
                        PLZ_TransaccionEntity.Debe = Fila2("Cargo").ToString().Trim()
                        PLZ_TransaccionEntity.Haber = Fila2("Credito").ToString().Trim()
                        PLZ_PolEntity.Transaccion.Add(PLZ_TransaccionEntity)

                        Dim UUIDxml As String = String.Empty
                        If IsDBNull(Fila2("UUIDxml")) = False Then UUIDxml = Fila2("UUIDxml").ToString.Trim()
                        ' A null group id becomes "0", meaning no group. A null UUID becomes an
                        ' empty string.
                        Dim IdGrupoXMLs As String = "0"
                        If IsDBNull(Fila2("IdGrupoXMLs")) = False Then IdGrupoXMLs = Fila2("IdGrupoXMLs").ToString.Trim()


                        ' Because IdGrupoXMLs defaults to "0", this test fails only when the group
                        ' column holds an empty string and no UUID is present.
                        If UUIDxml <> "" Or IdGrupoXMLs <> "" Then
                            ' A single direct UUID becomes one national receipt in MXN with
                            ' exchange rate 1. A blank amount is written as 0.
                            If String.IsNullOrEmpty(UUIDxml) = False Then
                                PLZ_TransaccionEntity.CompNal = New System.Collections.Generic.List(Of CLS_PLZ_CompNal)
                                PLZ_CompNal = New CLS_PLZ_CompNal()
                                PLZ_CompNal.RFC = Fila2("RFCxml").ToString.Trim()
                                PLZ_CompNal.MontoTotal = If(String.IsNullOrEmpty(Fila2("MontoXML").ToString.Trim()), 0, Fila2("MontoXML").ToString.Trim())
                                PLZ_CompNal.UUID_CFDI = Fila2("UUIDxml").ToString.Trim()
                                PLZ_CompNal.Moneda = "MXN"
                                PLZ_CompNal.TipCambio = "1"
                                PLZ_TransaccionEntity.CompNal.Add(PLZ_CompNal)
                            End If
                            'Document grouping by SINFminetra.
                            If IdGrupoXMLs > "0" Then
                                Dim DtUUIDs As DataTable = (New CLS_ContabilidadElectronicaSINFbal).GetIdsXMLsAgrupados(IdGrupoXMLs, stringConexionGuardata)
                                If DtUUIDs IsNot Nothing AndAlso DtUUIDs.Rows.Count > 0 Then
                                    PLZ_TransaccionEntity.CompNal = New System.Collections.Generic.List(Of CLS_PLZ_CompNal)
                                    For Each DrUUID As DataRow In DtUUIDs.Rows
                                        PLZ_CompNal = New CLS_PLZ_CompNal()
                                        PLZ_CompNal.RFC = DrUUID("RFC").ToString.Trim()
                                        PLZ_CompNal.MontoTotal = DrUUID("Monto").ToString.Trim()
                                        PLZ_CompNal.UUID_CFDI = DrUUID("UUID").ToString.Trim()
                                        PLZ_CompNal.Moneda = "MXN"
                                        PLZ_CompNal.TipCambio = "1"
                                        PLZ_TransaccionEntity.CompNal.Add(PLZ_CompNal)
                                    Next
                                End If
                            End If
                        End If

                        ' Only the first cheque/transfer row of the folio is used. It is attached
                        ' to the transaction whose account equals that row's bank account
                        ' (CveBan18), as a cheque when EsTransferencia is not "S" and as a
                        ' transfer when it is.
                        If Not FilasChq Is Nothing Then
                            If FilasChq.Count > 0 AndAlso FilasChq(0)("CveBan18") = Fila2("CveCtaContable").ToString().Trim() AndAlso FilasChq(0)("EsTransferencia").ToString().Trim() <> "S" Then
                                PLZ_TransaccionEntity.Cheque = New System.Collections.Generic.List(Of CLS_PLZ_Cheque)
                                PLZ_Cheque = New CLS_PLZ_Cheque()
                                PLZ_Cheque.Num = FilasChq(0)("NumPol18").ToString().Trim()
                                ' The issuing bank code and the origin account come from two
                                ' separate lookups keyed by the bank's ledger account. Each lookup
                                ' returns an empty string when nothing is found.
                                PLZ_Cheque.BanEmisNal = ObtenBancoSAT(FilasChq(0)("CveBan18").ToString().Trim())
                                PLZ_Cheque.BanEmisExt = ""
                                PLZ_Cheque.CtaOri = ObtenConfigChequera(FilasChq(0)("CveBan18").ToString().Trim())
                                PLZ_Cheque.Fecha = Fila2("FechaPoliza").ToString().Trim()
                                PLZ_Cheque.Benef = FilasChq(0)("DesBen18").ToString().Trim()
                                PLZ_Cheque.RFC = FilasChq(0)("RFCSupplier").ToString().Trim()
                                PLZ_Cheque.Monto = FilasChq(0)("Import18").ToString().Trim()
                                PLZ_Cheque.Moneda = "MXN"
                                PLZ_Cheque.TipCamb = "1"
                                PLZ_TransaccionEntity.Cheque.Add(PLZ_Cheque)
                            End If

                            If FilasChq.Count > 0 AndAlso FilasChq(0)("CveBan18") = Fila2("CveCtaContable").ToString().Trim() AndAlso FilasChq(0)("EsTransferencia").ToString().Trim() = "S" Then
                                PLZ_TransaccionEntity.Transferencia = New System.Collections.Generic.List(Of CLS_PLZ_Transferencia)
                                PLZ_Transferencia = New CLS_PLZ_Transferencia()
                                PLZ_Transferencia.CtaOri = ObtenConfigChequera(FilasChq(0)("CveBan18").ToString().Trim())
                                PLZ_Transferencia.BancoOriNal = ObtenBancoSAT(FilasChq(0)("CveBan18").ToString().Trim())
                                PLZ_Transferencia.BancoOriExt = ""
                                PLZ_Transferencia.CtaDest = FilasChq(0)("CtaDest").ToString().Trim()
                                PLZ_Transferencia.BancoDestNal = FilasChq(0)("BancoDestNal").ToString().Trim()
                                PLZ_Transferencia.BancoDestExt = FilasChq(0)("BancoDestExt").ToString().Trim()
                                PLZ_Transferencia.Fecha = FilasChq(0)("FechaTransaccion").ToString().Trim()
                                PLZ_Transferencia.Benef = FilasChq(0)("DesBen18").ToString().Trim()
                                PLZ_Transferencia.RFC = FilasChq(0)("RFCSupplier").ToString().Trim()
                                PLZ_Transferencia.Monto = FilasChq(0)("Import18").ToString().Trim()
                                PLZ_Transferencia.Moneda = "MXN"
                                PLZ_Transferencia.TipoCamb = "1"
                                PLZ_TransaccionEntity.Transferencia.Add(PLZ_Transferencia)
                            End If
                        End If
                    Next
                Next
            End If


            ' Both handlers are created, but only the one matching VersionXML serialises. Any
            ' other version string leaves the byte array unset.
            Dim ContHandler As New CLS_ContabilidadHandlerBAL()
            Dim ContHandler13 As New CLS_ContabilidadHandler13BAL()

            'Catálogo
            If CatalogoSATCheckBox.Checked Then
                Dim CatalogoXML() As Byte
                If Me.VersionXML = "1.1" Then CatalogoXML = ContHandler.GeneraXMLCatalogo(CatalogoBE)
                If Me.VersionXML = "1.3" Then CatalogoXML = ContHandler13.GeneraXMLCatalogo(CatalogoBE)
                ' The XML is written into PathTempXML. A second copy under the bare file name,
                ' relative to the process's current directory, is handed to CLS_Zip to produce the
                ' .ZIP beside the XML, and that copy is deleted afterwards. The same sequence
                ' repeats for the balance and the policies.
                CLS_FileAccess.WriteFile(Me.CatalogoCuentasFileName & ".XML", CatalogoXML)

                Dim FileName As String = IO.Path.GetFileName(Me.CatalogoCuentasFileName)
                CLS_FileAccess.WriteFile(FileName & ".XML", CatalogoXML)
                CLS_Zip.CompressFileByPath(FileName & ".XML", FileName & ".XML", Me.CatalogoCuentasFileName & ".ZIP")
                IO.File.Delete(FileName & ".XML")
            End If

            'Balanza
            If BalanzaSATCheckBox.Checked Then
                Dim BalanzaXML() As Byte
                If Me.VersionXML = "1.1" Then BalanzaXML = ContHandler.GeneraXMLBalanza(BalanzaBE)
                If Me.VersionXML = "1.3" Then BalanzaXML = ContHandler13.GeneraXMLBalanza(BalanzaBE)
                CLS_FileAccess.WriteFile(Me.BalanzaFileName & ".XML", BalanzaXML)

                Dim FileName As String = IO.Path.GetFileName(Me.BalanzaFileName)
                CLS_FileAccess.WriteFile(FileName & ".XML", BalanzaXML)
                CLS_Zip.CompressFileByPath(FileName & ".XML", FileName & ".XML", Me.BalanzaFileName & ".ZIP")
                IO.File.Delete(FileName & ".XML")
            End If

            'Poliza
            If PolizasSATCheckBox.Checked Then
                Dim PolizaXML() As Byte = Nothing
                If Me.VersionXML = "1.1" Then PolizaXML = ContHandler.GeneraXMLPolizas(PolizaBE)
                If Me.VersionXML = "1.3" Then PolizaXML = ContHandler13.GeneraXMLPolizas(PolizaBE)
                CLS_FileAccess.WriteFile(Me.PolizasFileName & ".XML", PolizaXML)

                Dim FileName As String = IO.Path.GetFileName(Me.PolizasFileName)
                CLS_FileAccess.WriteFile(FileName & ".XML", PolizaXML)
                CLS_Zip.CompressFileByPath(FileName & ".XML", FileName & ".XML", Me.PolizasFileName & ".ZIP")
                IO.File.Delete(FileName & ".XML")
            End If


            ' Reached only when every checked document was written and zipped without an
            ' exception.
            MessageBox.Show("Archivos generados correctamente.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            MessageBox.Show("Archivos guardados en la Ruta: [" & PathTempXML & "]", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Cursor = Cursors.Default


        Catch ex As Exception
            MessageBox.Show("btnGenerarXML_ItemClick: " & ex.Message & " No se generó ninguna información.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Cursor = Cursors.Default
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnGeneraXMLcontaNET_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnGeneraXMLcontaNET.ItemClick
    End Sub

    ''' <summary>
    ''' Reads the whole account table with an extra NaturalezaSAT column. TipoCuenta 1, 5 and 6 map
    ''' to "D", while 2, 3, 4 and every other value map to "A". The ordering by CveCtaContable fixes
    ''' the order of accounts in the catalogue XML.
    ''' </summary>
    Private Function GetSimpleHelpTable_CuentasParaSAT() As DataTable
        Try
            Dim StrTableName = "eCuentaContable"
            Return SqlHelper.ExecuteDatatable("SELECT *," &
                                                        " CASE TipoCuenta" &
                                                        " WHEN '1' THEN 'D'" &
                                                        " WHEN '2' THEN 'A'" &
                                                        " WHEN '3' THEN 'A'" &
                                                        " WHEN '4' THEN 'A'" &
                                                        " WHEN '5' THEN 'D'" &
                                                        " WHEN '6' THEN 'D'" &
                                                        " ELSE 'A'" &
                                                        " END AS NaturalezaSAT" &
                                                        " FROM " & StrTableName & " WHERE num_doc > 0" & " ORDER BY CveCtaContable", Global.LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns every cheque and transfer row in state CONTA with a positive FolioPoliza and
    ''' num_doc. The caller filters it per folio.
    ''' </summary>
    Private Function GetChequesTransferencias() As DataTable
        Try
            Dim StrTablename = "cxpDB00pt18"
            Return SqlHelper.ExecuteDatatable("SELECT * FROM " + StrTablename + " WHERE States18='CONTA' AND FolioPoliza>0" + " AND num_doc > 0", Global.LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Looks up the given ledger account and returns its CodigoBancoSAT, or an empty string when no
    ''' live row matches. Single quotes are doubled so the key can sit inside the SQL literal.
    ''' </summary>
    Private Function ObtenBancoSAT(ByVal CveCtaContable_Chequera) As String
        Dim BancoSat As String = ""
        Try
            Dim StrTableName = "eCuentaContable"
            Dim Dt As DataTable = SqlHelper.ExecuteDatatable("SELECT * FROM " + StrTableName + " WHERE CveCtaContable='" & Replace(CStr(CveCtaContable_Chequera), "'", "''") & "' AND num_doc>0", Global.LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            If Not Dt Is Nothing Then
                If Dt.Rows.Count > 0 Then
                    BancoSat = Dt.Rows(0)("CodigoBancoSAT").ToString.Trim()
                End If
            End If
            Return BancoSat
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Resolves the header table behind "cxpTab20" and returns NumCta20 for the chequebook whose
    ''' CveCon20 equals the ledger account, or an empty string when none matches. This value becomes
    ''' the origin account of cheques and transfers.
    ''' </summary>
    Private Function ObtenConfigChequera(ByVal CveCtaContable_Chequera) As String
        Dim Chequera As String = ""
        Try
            Dim StrTableName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName("cxpTab20")
            Dim Dt As DataTable = SqlHelper.ExecuteDatatable("SELECT * FROM " + StrTableName + " WHERE CveCon20='" & Replace(CStr(CveCtaContable_Chequera), "'", "''") & "' AND num_doc>0", Global.LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            If Not Dt Is Nothing Then
                If Dt.Rows.Count > 0 Then
                    Chequera = Dt.Rows(0)("NumCta20").ToString.Trim()
                End If
            End If
            Return Chequera
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Clears or sets the required-field error. For indexes 0 and 1 it highlights LabelControl3;
    ''' for every other index, including -1, it highlights LabelControl8.
    ''' </summary>
    Private Sub PolizasTipoSolicitudComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles PolizasTipoSolicitudComboBox.SelectedIndexChanged
        If Me.PolizasTipoSolicitudComboBox.SelectedIndex = -1 Then
            ErrorProvider1.SetError(Me.PolizasTipoSolicitudComboBox, "El campo es obligatorio")
        Else
            ErrorProvider1.SetError(Me.PolizasTipoSolicitudComboBox, Nothing)
        End If

        If Me.PolizasTipoSolicitudComboBox.SelectedIndex = 0 Then
            Me.LabelControl3.ForeColor = Color.Red
            Me.LabelControl8.ForeColor = Color.Black
        ElseIf Me.PolizasTipoSolicitudComboBox.SelectedIndex = 1 Then
            Me.LabelControl3.ForeColor = Color.Red
            Me.LabelControl8.ForeColor = Color.Black
        Else
            Me.LabelControl3.ForeColor = Color.Black
            Me.LabelControl8.ForeColor = Color.Red
        End If
    End Sub

    ''' <summary>
    ''' The result of NumOrdenIsValid is not used here and e.Cancel is never set, so focus can leave
    ''' the box. The function itself shows the error icon and refocuses the box on a mismatch.
    ''' </summary>
    Private Sub PolizasNumOrdenTextBox_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles PolizasNumOrdenTextBox.Validating
        Try
            ErrorProvider1.SetError(Me.PolizasNumOrdenTextBox, Nothing)
            NumOrdenIsValid(PolizasNumOrdenTextBox.Text)

        Catch ex As Exception
            MessageBox.Show(String.Format("PolizasNumOrdenTextBox_Validating: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub PolizasNumTramiteTextBox_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles PolizasNumTramiteTextBox.Validating
        Try
            ErrorProvider1.SetError(Me.PolizasNumTramiteTextBox, Nothing)
            NumTramiteIsValid(PolizasNumTramiteTextBox.Text)

        Catch ex As Exception
            MessageBox.Show(String.Format("PolizasNumTramiteTextBox_Validating: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' The emptiness check reads the text box while the match uses the argument; both callers pass
    ''' the box's text. IsMatch looks for the pattern anywhere in the value. For version 1.0,
    ''' "ABC1234567/12" matches three capitals, a digit 0–6, six more digits, a slash and two
    ''' digits. For version 1.3 the first digit may be 0–9. An unlisted version keeps the empty
    ''' pattern, which matches any text.
    ''' </summary>
    Private Function NumOrdenIsValid(ByVal NumOrden As String) As Boolean
        If Not String.IsNullOrEmpty(PolizasNumOrdenTextBox.Text) Then
            Dim r1 As New Regex("")

            Select Case ConfigGralContaNETinfo.Version
                Case ENUM_Version.Version10
                    r1 = New Regex("[A-Z]{3}[0-6][0-9][0-9]{5}(/)[0-9]{2}")
                Case ENUM_Version.Version13
                    r1 = New Regex("[A-Z]{3}[0-9]{7}(/)[0-9]{2}")
            End Select


            If r1.IsMatch(NumOrden) Then
                ErrorProvider1.SetError(PolizasNumOrdenTextBox, Nothing)
                Return True
            Else
                ErrorProvider1.SetError(PolizasNumOrdenTextBox, String.Format("Patrón No válido ({0})", r1))
                PolizasNumOrdenTextBox.Focus()
                Return False
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same flow as NumOrdenIsValid. Version 1.0 needs a run of ten digits, and version 1.3 two
    ''' capitals followed by twelve digits, for example "AB123456789012". An empty box counts as
    ''' valid.
    ''' </summary>
    Private Function NumTramiteIsValid(ByVal NumTramite As String) As Boolean
        If Not String.IsNullOrEmpty(PolizasNumTramiteTextBox.Text) Then
            Dim r1 As New Regex("")

            Select Case ConfigGralContaNETinfo.Version
                Case ENUM_Version.Version10
                    r1 = New Regex("[0-9]{10}")
                Case ENUM_Version.Version13
                    r1 = New Regex("[A-Z]{2}[0-9]{12}")
            End Select

            If r1.IsMatch(NumTramite) Then
                ErrorProvider1.SetError(PolizasNumTramiteTextBox, Nothing)
                Return True
            Else
                ErrorProvider1.SetError(PolizasNumTramiteTextBox, String.Format("Patrón No válido ({0})", r1))
                PolizasNumTramiteTextBox.Focus()
                Return False
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The tipo envío and modification date can only be edited while the balance is selected.
    ''' </summary>
    Private Sub BalanzaSATCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles BalanzaSATCheckBox.CheckedChanged
        If BalanzaSATCheckBox.Checked Then
            Me.BalanzaTipoEnviocomboBoxEdit.Enabled = True
            Me.BalanzaFechaModdateEdit.Enabled = True
        Else
            Me.BalanzaTipoEnviocomboBoxEdit.Enabled = False
            Me.BalanzaFechaModdateEdit.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Keeps the three policy fields editable only while policies are selected, matching the
    ''' initial state set in Load.
    ''' </summary>
    Private Sub PolizasSATCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles PolizasSATCheckBox.CheckedChanged
        If PolizasSATCheckBox.Checked Then
            Me.PolizasTipoSolicitudComboBox.Enabled = True
            Me.PolizasNumOrdenTextBox.Enabled = True
            Me.PolizasNumTramiteTextBox.Enabled = True
        Else
            Me.PolizasTipoSolicitudComboBox.Enabled = False
            Me.PolizasNumOrdenTextBox.Enabled = False
            Me.PolizasNumTramiteTextBox.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' labelControl2 turns red for any index other than 0. At index 1 the generate handler treats
    ''' the balance as complementary and requires BalanzaFechaModdateEdit.
    ''' </summary>
    Private Sub BalanzaTipoEnviocomboBoxEdit_SelectedIndexChanged(sender As Object, e As EventArgs) Handles BalanzaTipoEnviocomboBoxEdit.SelectedIndexChanged
        If Me.BalanzaTipoEnviocomboBoxEdit.SelectedIndex = 0 Then
            Me.labelControl2.ForeColor = Color.Black
        Else
            Me.labelControl2.ForeColor = Color.Red
        End If
    End Sub
End Class
