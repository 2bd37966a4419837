' Loads invoice headers from a document series into a grid and turns them into accounting
' policies. On load the form resolves the project's SQL Server connection string, reads operation
' types and active series from that database and binds them to two combos, where picking an
' operation type filters the series list. The view buttons fill dtFacturas with the invoices of
' the selected series, either by date range or as those still lacking a policy folio. btnProcess
' then loads the client, account and department catalogs, validates the policy configuration, runs
' the invoice or credit-note cycles into a shared ePoliza_Dataset and saves it with one Update
' call. The process month and year, read from project variables, fix the policy date.
Imports DevExpress.XtraGrid.Views.Base
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.PROCNASA.GLOBAL

Partial Public Class frmIntrfsDalvatixPolizasSOLDENIA
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    ''' <summary>
    ''' The Dalvatix connection string is resolved first because CargaTiposOperacion and
    ''' CargaSeries query that database. The form closes when the project or the series cannot
    ''' be obtained.
    ''' </summary>
    Private Sub frmIntrfsDalvatixPolizas_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim infoProjectkAkey As CoreFoundation.CHK_NET.EntityObjects.CLS_ProjectInfo = Nothing
        Try
            '--------------------------------------------------------------------------------------------------
            'Traer Configuración de módulo @Dalvatix
            '--------------------------------------------------------------------------------------------------

            FormNameBarStaticItem.Caption = "frmIntrfsDalvatixPolizas v#1"

            ' Both pickers start on the current day, so the first date-range query covers one day
            ' only.
            FhaInicial.DateTime = Now
            FhaFinal.DateTime = Now


            ' ConfigInfo is kept in a field because its FiltraFacturasAPolizas and
            ' CveFiltroFacturasAPolizas values are read again by both invoice queries, not only
            ' for the labels below.
            ConfigInfo = ConfigBAL.GetEntityObject
            ConfiguracionPolizaSoldeniaBAL = New SinfCore.BusinessLayer.CLS_ConfiguracionPolizaExpecialBAL()
            ConfiguracionPolizaSoldeniaBAL.ConnectionString = CONFIG.SystemConnectionString
            ConfiguracionPolizaSoldeniaInfo = ConfiguracionPolizaSoldeniaBAL.GetEntityObject

            ' Val returns 0 for blank or non-numeric text, so those count as not configured. Text
            ' such as "12x" passes Val as 12 but makes Integer.Parse throw, and the outer Catch
            ' then closes the form.
            If Not ConfigInfo Is Nothing AndAlso Val(ConfigInfo.idProyectoDalvatix) <> 0 Then
                Dim licenseProxy As New CoreFoundation.Chk_Net.BusinessLayer.CLS_LicenseServiceProxy
                licenseProxy.LicenseServiceActive()
                'Se obtiene el KeyProjectId con el IdProyecto de la base de datos
                infoProjectkAkey = licenseProxy.GetProject(Integer.Parse(ConfigInfo.idProyectoDalvatix))
                ' A project with Id 0 or less is handled like a missing one, and
                ' _DalvatixConnectionString stays unset.
                If Not infoProjectkAkey Is Nothing AndAlso infoProjectkAkey.Id > 0 Then
                    '    Se obtiene los datos de SQL Server.
                    _DalvatixConnectionString =
                    PROCNASA.DataAccess.SqlHelper.BuildSQLConnectionString(infoProjectkAkey.EbookServer, infoProjectkAkey.EbookUser, infoProjectkAkey.EbookPassword, infoProjectkAkey.EbookDatabase)
                Else
                    MessageBox.Show(String.Format("No fue posible obtener la información del proyecto de Dalvatix [{0}]. Verifique si tiene conexión a internet.", ConfigInfo.idProyectoDalvatix))
                    Me.Close()
                    Return
                End If
            Else



                ' Each failure branch in this method shows a message and leaves before the
                ' catalogs and combos are loaded, so the form never opens half configured.
                MessageBox.Show("No está configurado el Módulo @Dalvatix. Vaya a [Configuración General] e indique clave de proyecto Dalvatix.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.Dispose()
                Me.Close()
                Exit Sub
            End If
            '----------------------------------------------------

            dtTiposOperacion = CargaTiposOperacion()
            ' When CargaSeries fails it returns Nothing, and the Rows call below then throws; the
            ' Catch at the end of this method shows the message and closes the form.
            dtSeries = CargaSeries()
            If dtSeries.Rows.Count() = 0 Then
                MessageBox.Show("No está configurada ninguna Serie de Facturas, en Módulo @Dalvatix.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.Dispose()
                Me.Close()
                Exit Sub
            End If

            ' Runs only after both tables are loaded, because it binds them to the two combos.
            LoadCombos()

            PolicyConfigInfo = New CLS_PolicyConfigInfo
            cxc_PolicyConfigBAL = New CLS_PolizaBAL

            ' The "PolizaCxC" key picks the policy capture screen configuration; its Id is kept in
            ' idCaptura_PolizaCxC, and a missing entry closes the form.
            PolicyConfigInfo = cxc_PolicyConfigBAL.GetCapturaPolizaCxC_CxP("PolizaCxC")

            If PolicyConfigInfo Is Nothing Then

                MessageBox.Show("No está configurada la Pantalla de Pólizas clave: 'PolizaCxC'")
                Me.Dispose()
                Me.Close()
                Exit Sub
            End If
            idCaptura_PolizaCxC = PolicyConfigInfo.Id
            'Dalvatix                                                                      'Dalvatix
            'obtener el mes y anio de PROCESO                                              'Dalvatix
            obtieneMesAnioProceso()                                                        'Dalvatix
            ' The policy date is day 1 of the process month at noon; MesProceso 3 gives day 1 of
            ' month 3 at 12:00. A month or year outside the valid range makes New Date throw,
            ' which closes the form through the Catch.
            fechaPoliza_ = New Date(AnioProceso, MesProceso, 1, 12, 0, 0)                  'Dalvatix


            'si en la configuración general se indicaó que se Filtre Facturas por Metodo de Pago, se asigna clave a filtrar a la etiqueta 
            FiltroMetodoDePagoLabel.Visible = False
            FiltroMetodoDePagoLabel1.Visible = False
            CveFiltroMetodoDePagoLabel.Visible = False
            ' Only the exact value "S" turns on the method-of-payment filter; the key shown here
            ' is the same one added to the invoice queries.
            If ConfigInfo.FiltraFacturasAPolizas = "S" Then
                FiltroMetodoDePagoLabel.Visible = True
                FiltroMetodoDePagoLabel1.Visible = True
                CveFiltroMetodoDePagoLabel.Visible = True
                CveFiltroMetodoDePagoLabel.Text = ConfigInfo.CveFiltroFacturasAPolizas 'CveFiltroMetodoPago
            End If

            ' In pending mode only the pending-invoices button stays visible and the date fields
            ' are hidden, because the pending query ignores the date range.
            If lPend_Conta_Mostrar = True Then
                PanelControlPrincipal.Size = New System.Drawing.Size(769, 72)  'GrupoSup
                PanelControlPrincipal.Visible = True
                btnViewInvoicesPendt.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                Me.FhaInicialLayoutControlItem.Visibility = DevExpress.XtraLayout.Utils.LayoutVisibility.Never
                Me.FhaFinalLayoutControlItem.Visibility = DevExpress.XtraLayout.Utils.LayoutVisibility.Never
                btnViewInvoices.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                btnViewCancelInvoices.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                btnPendientesBarButtonItem.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            End If
        Catch ex As Exception
            MessageBox.Show("frmIntrfsDalvatixPolizas_Load:" & ex.Message)
            Me.Close()
            Me.Dispose()

        End Try

    End Sub

    Private Sub btnViewInvoices_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnViewInvoices.ItemClick

        ' A Date set to Nothing equals Date.MinValue, so this catches a picker that holds no real
        ' date.
        If FhaInicial.DateTime = Nothing Then
            MessageBox.Show("Favor de seleccionar Fecha Inicial.")
            Exit Sub
        End If
        If FhaFinal.DateTime = Nothing Then
            MessageBox.Show("Favor de seleccionar Fecha Final.")
            Exit Sub
        End If

        Try


            ' Returns Nothing when the selected series has no book or the query fails; the grid is
            ' then left as it was.
            dtFacturas = carga_dtFacturas()
            If dtFacturas Is Nothing = False Then

                ' The two status columns are added only when the query did not already return
                ' them, so a second load does not throw on a duplicate name.
                If Not dtFacturas.Columns.Contains("EstatusImportacion") Then
                    dtFacturas.Columns.Add("EstatusImportacion", GetType(Boolean))
                End If
                If Not dtFacturas.Columns.Contains("Mensaje") Then
                    dtFacturas.Columns.Add("Mensaje", Type.GetType("System.String"))
                End If

                ' Binding to dtFacturas keeps the grid and btnProcess on the same table, so
                ' Process works on exactly the rows shown.
                GridControl1.DataSource = dtFacturas

                If dtFacturas.Rows.Count() = 0 Then
                    MessageBox.Show("No hay Facturas en ese rango de fechas.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If

        Catch ex As Exception
            MessageBox.Show("btnViewInvoices_Click:" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors btnViewInvoices_ItemClick but fills dtFacturas from carga_dtFacturasCanceladas, so
    ''' Process then works on that list.
    ''' </summary>
    Private Sub btnViewCancelInvoices_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnViewCancelInvoices.ItemClick

        If FhaInicial.DateTime = Nothing Then
            MessageBox.Show("Favor de seleccionar Fecha Inicial.")
            Exit Sub
        End If
        If FhaFinal.DateTime = Nothing Then
            MessageBox.Show("Favor de seleccionar Fecha Final.")
            Exit Sub
        End If

        Try

            dtFacturas = carga_dtFacturasCanceladas()
            If dtFacturas Is Nothing = False Then

                If Not dtFacturas.Columns.Contains("EstatusImportacion") Then
                    dtFacturas.Columns.Add("EstatusImportacion", GetType(Boolean))
                End If
                If Not dtFacturas.Columns.Contains("Mensaje") Then
                    dtFacturas.Columns.Add("Mensaje", Type.GetType("System.String"))
                End If

                GridControl1.DataSource = dtFacturas

                If dtFacturas.Rows.Count() = 0 Then
                    MessageBox.Show("No hay Facturas Canceladas en ese rango de fechas.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If

        Catch ex As Exception
            MessageBox.Show("btnViewCancelInvoices_ItemClick:" & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' No date check is made here, since the pending query filters by missing policy folios and not
    ''' by date.
    ''' </summary>
    Private Sub btnViewInvoicesPendt_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnViewInvoicesPendt.ItemClick
        Try


            dtFacturasPdtesContabilizar = carga_dtFacturasPdtesContabilizar()
            If dtFacturasPdtesContabilizar Is Nothing = False Then

                If Not dtFacturasPdtesContabilizar.Columns.Contains("EstatusImportacion") Then
                    dtFacturasPdtesContabilizar.Columns.Add("EstatusImportacion", GetType(Boolean))
                End If
                If Not dtFacturasPdtesContabilizar.Columns.Contains("Mensaje") Then
                    dtFacturasPdtesContabilizar.Columns.Add("Mensaje", Type.GetType("System.String"))
                End If

                GridControl1.DataSource = dtFacturasPdtesContabilizar

                If dtFacturasPdtesContabilizar.Rows.Count() = 0 Then
                    MessageBox.Show("No hay Facturas Pendientes de Contabilizar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                ' Copying the reference into dtFacturas makes btnProcess work on the pending list
                ' just shown.
                dtFacturas = dtFacturasPdtesContabilizar

            End If

        Catch ex As Exception
            MessageBox.Show("btnViewInvoices_Click:" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Buttons are disabled and the error counter and the three missing-data flags are reset first,
    ''' so the messages at the end describe only this run.
    ''' </summary>
    Private Sub btnProcess_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnProcess.ItemClick
        Me.Cursor = Cursors.WaitCursor

        btnViewInvoices.Enabled = False
        btnViewCancelInvoices.Enabled = False
        btnProcess.Enabled = False
        HasAnError = 0
        lMsjeCveCtaClienteVacia = False
        lMsjeCveCtaProductosVacia = False
        lMsjeCveDeptoProductosVacio = False
        Try
            If Not SplashScreenManager1.IsSplashFormVisible Then
                SplashScreenManager1.ShowWaitForm()
            End If
            SplashScreenManager1.SetWaitFormCaption("Procesando documentos...")
            SplashScreenManager1.SetWaitFormDescription("Iniciando el proceso de contabilización...")

            ' An unset or empty dtFacturas skips all processing and only shows a message.
            If Not dtFacturas Is Nothing AndAlso dtFacturas.Rows.Count > 0 Then



                'Validando el cliente sea el mismo en todas las facturas seleccionadaos
                SplashScreenManager1.SetWaitFormDescription("Cargando catalogo de clientes...")
                ' Returns False when the client table is empty, lacks the CveCtaContable column or
                ' fails to load; nothing has been written yet, so stopping here leaves no partial
                ' policy.
                If carga_dtClientes() = False Then
                    MessageBox.Show("No se ejecutó ningún Proceso.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    btnViewInvoices.Enabled = True
                    btnViewCancelInvoices.Enabled = True
                    btnProcess.Enabled = True
                    Exit Sub
                End If

                'carga catálogo de cuentas
                SplashScreenManager1.SetWaitFormDescription("Cargando catálogo de cuentas...")
                ' The results of this call and the department load are not checked; processing
                ' goes on whatever they return.
                carga_dtCatalogoCuentas()

                'carga departamentos
                SplashScreenManager1.SetWaitFormDescription("Cargando departamentos...")
                carga_dtCatalogoDeptos()
                SplashScreenManager1.SetWaitFormDescription("Validando la configuración de póliza...")
                'Validar la configuración del movimiento
                If ValidaConfiguracionPolizaEspacial() = False Then
                    MessageBox.Show("No se ejecutó ningún Proceso.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    btnViewInvoices.Enabled = True
                    btnViewCancelInvoices.Enabled = True
                    btnProcess.Enabled = True
                    Exit Sub
                End If


                SplashScreenManager1.SetWaitFormDescription("Cargando los datos de la póliza...")
                ' The filter "1 > 2" matches no row, so the dataset starts empty and the single
                ' Update later saves only the policies added in this run.
                ePoliza_Dataset = New CoreFoundation.eBook.BusinessLayer.CLS_BookDataset("ePoliza", "1 > 2") 'Dalvatix

                ' SelectedValue holds the NUM_DOC of the chosen operation type. Values 1 and 5 run
                ' the invoice cycles, 2 and 4 the credit-note cycles, and any other value runs
                ' nothing, saves nothing and shows no completion message.
                If TiposOperacion.SelectedValue = 1 OrElse TiposOperacion.SelectedValue = 5 Then 'facturas (1) y remisiones (5)

                    'ciclo principal
                    SplashScreenManager1.SetWaitFormDescription("Ciclo principal de facturas...")
                    'Recorre las facturas a Procesar
                    Dim dr As DataRow() = dtFacturas.Select()
                    ' Every row goes through the "F" cycle, including cancelled ones.
                    CicloPrincipal_FacturasPolizaEspecial("F", dr)       '"F": POLIZA DE FACTURA

                    'ciclo principal para las facturas cancelada
                    SplashScreenManager1.SetWaitFormDescription("Ciclo principal de cancelaciones...")
                    ' Despite its name, this array holds only rows with IsCancelled = 1, so a
                    ' cancelled invoice is passed to both the "F" and the "C" cycle.
                    Dim drWithoutCancellations As DataRow() = dtFacturas.Select("[IsCancelled] = 1")
                    CicloPrincipal_FacturasPolizaEspecial("C", drWithoutCancellations)   '"C": POLIZA DE CANCELACION

                    SplashScreenManager1.SetWaitFormDescription("Guardando las polizas...")
                    ' Both cycles only add to ePoliza_Dataset, so the policies of one run are
                    ' saved in this single call after both cycles end.
                    ePoliza_Dataset.Update()
                    Dim sMensaje1 As String = "Proceso terminado con éxito. En la columna Mensaje," & vbCrLf & "usted puede ver el status de cada Nota de Crédito procesada."
                    Dim sMensaje2 As String = "El proceso ha terminado. " & vbCrLf & "Verificar la informacion de la columna mensaje. "

                    ' HasAnError decides the wording; any count above 0 sends the user to the
                    ' Mensaje column.
                    MessageBox.Show(IIf(HasAnError > 0, sMensaje2, sMensaje1), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ElseIf TiposOperacion.SelectedValue = 2 OrElse TiposOperacion.SelectedValue = 4 Then

                    'ciclo principal
                    SplashScreenManager1.SetWaitFormDescription("Ciclo Principal Notas de Crédito...")
                    'Recorre las facturas a Procesar
                    Dim dr2 As DataRow() = dtFacturas.Select()
                    ' Same order as the invoice branch: all rows in "F", then the cancelled rows
                    ' in "C", then one Update.
                    CicloPrincipal_NotasPolizaEspecial("F", dr2)

                    'ciclo principal para las notas de credito cancelada
                    SplashScreenManager1.SetWaitFormDescription("Ciclo principal de cancelaciones...")
                    Dim drWithoutCancellations As DataRow() = dtFacturas.Select("[IsCancelled] = 1")
                    CicloPrincipal_NotasPolizaEspecial("C", drWithoutCancellations)

                    '===================================================================================
                    SplashScreenManager1.SetWaitFormDescription("Guardando las pólizas...")
                    ePoliza_Dataset.Update()

                    MessageBox.Show(IIf(HasAnError > 0, "El proceso ha terminado. " & vbCrLf & "Verificar la informacion de la columna mensaje. ", "Proceso terminado con éxito. En la columna Mensaje," & vbCrLf & "usted puede ver el status de cada Nota de Crédito procesada."), "", MessageBoxButtons.OK, MessageBoxIcon.Information)

                End If


                ' These flags start False for each run and are raised only from inside the
                ' processing cycles, so each message shows at most once per run.
                If lMsjeCveCtaClienteVacia Then
                    MessageBox.Show("Se detectó que en algunas de estas Facturas, el Cliente no tiene Cuenta Contable asignada, si desea puede usted dar click en el botón 'Asigna Cuenta a Clientes' para asignarles una cuenta.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                If lMsjeCveCtaProductosVacia Then
                    MessageBox.Show("Se detectó que en algunas de estas Facturas, Productos no tienen Cuenta Contable asignada, si desea puede usted dar click en el botón 'Asigna Cuenta a Productos' para asignarles una cuenta.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                'validacion opcional
                If lMsjeCveDeptoProductosVacio Then
                    MessageBox.Show("Se detectó que en algunas de estas Facturas, Productos no tienen Depto. Contable asignado, si desea puede usted dar click en el botón 'Asigna Depto. a Productos' para asignarles una cuenta.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Else
                MessageBox.Show("No existen facturas seleccionadas a ser Procesadas.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

                btnViewInvoices.Enabled = True
                btnViewCancelInvoices.Enabled = True
                btnProcess.Enabled = True
                Me.Cursor = Cursors.Default

            End If
        Catch ex As Exception
            ' Only the exception text is shown; the buttons are re-enabled so the user can reload
            ' and retry.
            MessageBox.Show(ex.Message)

            btnViewInvoices.Enabled = True
            btnViewCancelInvoices.Enabled = True
            btnProcess.Enabled = True
            Me.Cursor = Cursors.Default
        Finally
            ' The Finally always restores the cursor and closes the wait form, including after
            ' the Exit Sub paths above. The view and process buttons are re-enabled only in
            ' the empty-list branch, the early Exit Sub paths and the Catch branch.
            Me.Cursor = Cursors.Default
            If SplashScreenManager1.IsSplashFormVisible Then
                SplashScreenManager1.CloseWaitForm()
            End If
            SetProgramMessage("")
        End Try


    End Sub

    ''' <summary>
    ''' ValueMember of the series combo is BookId, which carga_dtFacturas and
    ''' carga_dtFacturasPdtesContabilizar pass to GetBook to find the invoice table.
    ''' </summary>
    Private Sub LoadCombos()
        Try
            TiposOperacion.DataSource = dtTiposOperacion
            TiposOperacion.DisplayMember = "TypeDescription"
            TiposOperacion.ValueMember = "NUM_DOC"

            SerieFacturas.DataSource = dtSeries
            SerieFacturas.DisplayMember = "Series"
            SerieFacturas.ValueMember = "BookId"

            ' Binding TiposOperacion can raise SelectedValueChanged before SerieFacturas has a
            ' DataSource, when the handler does nothing; this explicit call applies the series
            ' filter once both combos are bound.
            TiposOperacion_SelectedValueChanged(TiposOperacion, New EventArgs())

        Catch ex As Exception
            MessageBox.Show("LoadCombos: " + ex.Message)
        End Try
    End Sub

    'esto se para que cuando se filtra el grid de facturas por tipo de operacion, automáticamente se filtren también las series con dicha operacion
    Private Sub TiposOperacion_SelectedValueChanged(sender As Object, e As EventArgs) Handles TiposOperacion.SelectedValueChanged
        Try
            If TiposOperacion.DataSource IsNot Nothing _
                 AndAlso
                 TiposOperacion.SelectedValue IsNot Nothing Then

                ' Zero, negative or non-numeric values leave the series filter as it is.
                If IsNumeric(TiposOperacion.SelectedValue) AndAlso CInt(TiposOperacion.SelectedValue) > 0 Then
                    Dim OperationType As Integer = CInt(TiposOperacion.SelectedValue)

                    If SerieFacturas.DataSource IsNot Nothing AndAlso GetType(DataTable).Equals(SerieFacturas.DataSource.GetType) Then
                        ' The combo shows the table's DefaultView, so setting RowFilter hides
                        ' series of other types; a value of 2 gives "OperationType = 2".
                        CType(SerieFacturas.DataSource, DataTable).DefaultView.RowFilter = "OperationType = " & OperationType
                    End If
                End If

            End If
        Catch ex As Exception
            MessageBox.Show($"TiposOperacion_SelectedValueChanged: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub
    ''' <summary>
    ''' Reads the project variables table on the system connection, not on
    ''' _DalvatixConnectionString, and then picks the two Polizas variables from the rows in memory.
    ''' </summary>
    Private Sub obtieneMesAnioProceso()
        Try
            'Obtener mes y año proceso

            Dim tabla = New CLS_Book().GetBook("iProjectVariables").HeaderTableName
            Dim SQLSelectHeader As String = "Select * FROM " & tabla & " WHERE num_doc >0"
            Dim dt = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(SQLSelectHeader, CONFIG.SystemConnectionString)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim dr = dt.Select("ProgramName='Polizas' AND Sectionname='Polizas' AND Variablename='MesProceso'")
                If dr IsNot Nothing AndAlso dr.Length > 0 Then
                    ' A missing row or a DBNull NumeroValue leaves MesProceso with the value it
                    ' already had; AnioProceso below follows the same rule.
                    MesProceso = IIf(IsDBNull(dr(0).Item("NumeroValue")), MesProceso, dr(0).Item("NumeroValue"))
                End If
                dr = dt.Select("ProgramName='Polizas' AND Sectionname='Polizas' AND Variablename='AnioProceso'")
                If dr IsNot Nothing AndAlso dr.Length > 0 Then
                    AnioProceso = IIf(IsDBNull(dr(0).Item("NumeroValue")), AnioProceso, dr(0).Item("NumeroValue"))
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("obtieneMesAnioProceso:" & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Returns True only when eClient has rows and a CveCtaContable column; the loaded table stays
    ''' in dt_eClient.
    ''' </summary>
    Private Function carga_dtClientes() As Boolean

        Dim NumDocsCliente As String = String.Empty
        Dim SQLCliente As String = String.Empty

        Try

            Dim eBookBAL As New CLS_Book()
            eBookBAL.ConnectionString = _DalvatixConnectionString

            Dim eClientInfo As CLS_BookInfo = eBookBAL.GetBook("eClient")
            NumDocsCliente = eClientInfo.HeaderTableName
            SQLCliente = "SELECT * FROM " & NumDocsCliente

            SQLCliente = SQLCliente & " WHERE num_doc > 0 "

            dt_eClient = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(SQLCliente, _DalvatixConnectionString)
            If dt_eClient IsNot Nothing AndAlso dt_eClient.Rows.Count > 0 Then
                If dt_eClient.Columns.Contains("CveCtaContable") = False Then
                    MessageBox.Show("No existe el campo CveCtaContable, en el book de Clientes (eClient), favor de correr verificar tablas de CxC", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    carga_dtClientes = False
                    Exit Function
                End If
            Else
                MessageBox.Show("No está configurado el book eClient o no existe.")

                carga_dtClientes = False
                Exit Function
            End If

        Catch ex As Exception
            MessageBox.Show("carga_dtClientes: " & ex.Message)
            ' Only an exception counts toward HasAnError; an empty table or a missing column
            ' returns False without counting.
            HasAnError += 1
            carga_dtClientes = False
            Exit Function
        End Try

        carga_dtClientes = True
    End Function

    ''' <summary>
    ''' Only rows with CFDdirection = 0 and num_doc above 0 are kept; on error the message is shown
    ''' and Nothing is returned.
    ''' </summary>
    Private Function CargaTiposOperacion() As DataTable

        Dim BookFact_OperType As CLS_BookInfo

        Dim SQLSelectOperations As String
        Dim dtOperacn As DataTable = Nothing

        Try

            Dim eBookBAL As New CLS_Book()
            eBookBAL.ConnectionString = _DalvatixConnectionString
            BookFact_OperType = eBookBAL.GetBook("eFact_OperType")

            SQLSelectOperations = "SELECT * FROM " & BookFact_OperType.HeaderTableName
            SQLSelectOperations = SQLSelectOperations & " WHERE CFDdirection = 0 AND num_doc > 0"

            dtOperacn = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(SQLSelectOperations, _DalvatixConnectionString)

        Catch ex As Exception
            MessageBox.Show("CargaTiposOperacion: " & ex.Message)
        End Try
        CargaTiposOperacion = dtOperacn
    End Function

    ''' <summary>
    ''' Only active series with num_doc above 0 are returned; Nothing on error, which the Load
    ''' handler then treats as a failure.
    ''' </summary>
    Private Function CargaSeries() As DataTable

        Dim BookFact_Folios As CLS_BookInfo

        Dim SQLSelectFolios As String
        Dim dtSeries As DataTable = Nothing

        Try

            Dim eBookBAL As New CLS_Book()
            eBookBAL.ConnectionString = _DalvatixConnectionString
            BookFact_Folios = eBookBAL.GetBook("eFact_Folios")


            SQLSelectFolios = "SELECT * FROM " & BookFact_Folios.HeaderTableName
            SQLSelectFolios = SQLSelectFolios & " WHERE Active=1" & " AND num_doc > 0"

            dtSeries = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(SQLSelectFolios, _DalvatixConnectionString)

        Catch ex As Exception
            MessageBox.Show("CargaSeries: " & ex.Message)
        End Try
        CargaSeries = dtSeries

    End Function


    ''' <summary>
    ''' Keeps invoices with isGenerated = 1 from the selected series within the date range, narrowed
    ''' by the method of payment when configured, in folio order.
    ''' </summary>
    Private Function carga_dtFacturas() As DataTable

        Dim NumDocsPrefactura As String
        Dim SQLSelectHeader As String

        Try
            ' SelectedValue is the BookId of the chosen series, used to find that series' invoice
            ' header table.
            Dim serieNumdoc As Integer = SerieFacturas.SelectedValue

            'Dalvatix
            Dim eBookBAL As New CLS_Book()
            eBookBAL.ConnectionString = _DalvatixConnectionString

            bookPrefacturas = eBookBAL.GetBook(serieNumdoc)
            If bookPrefacturas Is Nothing = False Then
                NumDocsPrefactura = bookPrefacturas.HeaderTableName 'Infact_Enc

                SQLSelectHeader = "SELECT * FROM " & NumDocsPrefactura
                SQLSelectHeader = SQLSelectHeader & " WHERE isGenerated = 1 AND num_doc > 0 "
                ' dateadd(dd, datediff(dd, 0, x), 0) drops the time part, so whole days are
                ' compared and both ends are inclusive. With FhaFinal on day 15, an invoice
                ' stamped 23:59 on day 15 is included. The literal is built as yyyyMMdd, which
                ' SQL Server reads the same way under any language or date format setting.
                SQLSelectHeader = SQLSelectHeader &
                              " AND (dateadd(dd, datediff(dd, 0, InvoiceDate ), 0) >=  " & "'" &
                              Format(FhaInicial.DateTime.Date, "yyyyMMdd") & "'"
                SQLSelectHeader = SQLSelectHeader &
                              " AND dateadd(dd, datediff(dd, 0, InvoiceDate ), 0) <=  " & "'" &
                              Format(FhaFinal.DateTime.Date, "yyyyMMdd") & "')"


                'si ConfigInfo.FiltraFacturasAPolizas = "S" se filtra por metodo de Pago, datos mockup: PUE
                If ConfigInfo.FiltraFacturasAPolizas = "S" AndAlso ConfigInfo.CveFiltroFacturasAPolizas <> "" Then
                    ' Doubling single quotes keeps a quote in the configured key inside the SQL
                    ' string literal.
                    SQLSelectHeader = SQLSelectHeader & " AND MetodoDePago = " & "'" &
                                  Replace(ConfigInfo.CveFiltroFacturasAPolizas, "'", "''") & "'"
                End If

                SQLSelectHeader = SQLSelectHeader & " ORDER BY FolioNumber"

                dtFacturas = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(SQLSelectHeader, _DalvatixConnectionString, 120)

                ' The return value is set only when the series book is found. Otherwise the
                ' function returns Nothing, which the caller stores in dtFacturas.
                carga_dtFacturas = dtFacturas
            End If
        Catch ex As Exception
            MessageBox.Show("carga_dtFacturas: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' A row is pending when it is generated and has no cxcFolioPoliza, or cancelled and has no
    ''' cxcFolioPolizaCanc; an empty string, 0 and NULL all count as no folio.
    ''' </summary>
    Private Function carga_dtFacturasPdtesContabilizar()

        Dim NumDocsPrefactura As String
        Dim SQLSelectHeader As String

        Try
            Dim serieNumdoc As Integer = SerieFacturas.SelectedValue

            Dim eBookBAL As New CLS_Book() 'dbo
            eBookBAL.ConnectionString = _DalvatixConnectionString

            bookPrefacturas = eBookBAL.GetBook(serieNumdoc)
            If bookPrefacturas Is Nothing = False Then
                NumDocsPrefactura = bookPrefacturas.HeaderTableName 'Infact_Enc
                ' The payment-method condition is placed inside each parenthesized group, so it
                ' limits both the generated and the cancelled branch of the OR.
                Dim sCondicionMetodoPagoGral As String = ""
                If ConfigInfo.FiltraFacturasAPolizas = "S" AndAlso ConfigInfo.CveFiltroFacturasAPolizas <> "" Then
                    'si ConfigInfo.FiltraFacturasAPolizas = "S" se filtra por metodo de Pago, datos mockup: PUE
                    sCondicionMetodoPagoGral = " AND MetodoDePago = " & "'" & Replace(ConfigInfo.CveFiltroFacturasAPolizas, "'", "''") & "'"
                End If
                SQLSelectHeader = "SELECT * FROM " & NumDocsPrefactura
                SQLSelectHeader = SQLSelectHeader & " WHERE  (isGenerated = 1 " &
                                  " AND (cxcFolioPoliza='' OR cxcFolioPoliza=0 OR cxcFolioPoliza IS NULL) AND num_doc > 0 " &
                                  sCondicionMetodoPagoGral & ") "

                SQLSelectHeader = SQLSelectHeader &
                                 "  OR (isCancelled = 1  AND (cxcFolioPolizaCanc='' OR cxcFolioPolizaCanc= 0 OR cxcFolioPolizaCanc is NULL) AND num_doc > 0 " &
                    sCondicionMetodoPagoGral & ")"


                SQLSelectHeader = SQLSelectHeader & " "

                SQLSelectHeader = SQLSelectHeader & " ORDER BY FolioNumber"

                ' No date condition is added; every pending row of the series is returned in folio
                ' order, and a row that meets both groups appears only once.
                dtFacturasPdtesContabilizar = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(SQLSelectHeader, _DalvatixConnectionString)
                carga_dtFacturasPdtesContabilizar = dtFacturasPdtesContabilizar
            End If
        Catch ex As Exception
            MessageBox.Show("carga_dtFacturas: " & ex.Message)
        End Try

    End Function

End Class
