' Sets up a window that turns invoice or credit-note records from a chosen series into accounting
' policies. Load checks the required configuration books and closes the form if any is missing. It
' then fills the operation-type and series combos and reads the general and policy settings and
' the process month and year. The view buttons each load a set of documents into the shared
' dtFacturas and bind it to GridControl1. btnProcess then works only on that table. It loads the
' client, product, detail, account, department and warehouse-group catalogs, checks the general
' settings, runs the main loops and saves ePoliza_Dataset, so one of the view buttons must run
' before it.
#Region "Imports"

Imports DevExpress.XtraBars
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.Facturek
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.Sinf
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.[GLOBAL]

#End Region

Partial Public Class frmIntrfsDalvatixPolizasECUA
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm


    ''' <summary>
    ''' Runs a chain of checks in order. After each check that fails, it shows a message, disposes
    ''' and closes the form, and returns, so later steps never see missing configuration. Any
    ''' exception also lands in the Catch below, which closes the form.
    ''' </summary>
    Private Sub frmIntrfsDalvatixPolizas_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try
            '@FormName
            FormNameBarStaticItem.Caption = "frmIntrfsDalvatixPolizas v#1Ecuador"
            FhaInicial.DateTime = Now()
            FhaFinal.DateTime = Now()


            Dim Books_Detail As New CLS_Book
            Dim BooksInfo As CLS_BookInfo
            ' The eFact_Folios book must exist, because its header table name is the table the
            ' active invoice series are read from.
            BooksInfo = Books_Detail.GetBook("eFact_Folios")
            If BooksInfo Is Nothing Then
                MessageBox.Show("No está configurado el Módulo @Dalvatix.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.Dispose()
                Me.Close()
                Return
            End If

            ' CargaTiposOperacion has no declared return type, so it returns Object, and the cast
            ' is needed before the DataTable is stored.
            dtTiposOperacion = DirectCast(CargaTiposOperacion(), DataTable)
            ' When CargaSeries fails it returns Nothing, and dtSeries.Rows below then throws into
            ' the Catch, which closes the form.
            dtSeries = CargaSeries(BooksInfo.HeaderTableName)

            If dtSeries.Rows.Count = 0 Then
                MessageBox.Show("No está configurada ninguna Serie de Facturas, en Módulo @Dalvatix.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.Dispose()
                Me.Close()
                Return
            End If

            'Cargamos el ComboBox de Tipos de Operación:
            loadCombos()
            ' ConfigInfo must be loaded before any query runs, because its FiltraFacturasAPolizas
            ' and CveFiltroFacturasAPolizas values decide the MetodoDePago filter in the invoice
            ' queries.
            ConfigInfo = CType(ConfigBAL, CLS_GeneralConfigBAL).GetEntityObject()

            'Configuración de la Póliza
            PolicyConfigInfo = New CLS_PolicyConfigInfo

            cxc_PolicyConfigBAL = New CLS_PolizaBAL
            ' The policy screen configuration is looked up by the key PolizaCxC, and its Id is
            ' kept for later use by the processing code.
            PolicyConfigInfo = cxc_PolicyConfigBAL.GetCapturaPolizaCxC_CxP("PolizaCxC")
            If PolicyConfigInfo Is Nothing Then
                MessageBox.Show("No está configurada la Pantalla de Pólizas clave: 'PolizaCxC'")
                ' Like the checks above, this closes the form before the rest of Load runs.
                Me.Dispose()
                Me.Close()
                Return
            End If

            idCaptura_PolizaCxC = PolicyConfigInfo.Id

            'Obtenemos el Mes y Año de proceso para fijarlo a la fecha, con esto despues, va a lograr permitir que la fecha
            'tenga como ultimo día disponible para calendario, el día Primero, para que si el usuario va a capturar Polizas
            'lo haga el Primer día, y no el último día.
            obtieneMesAnioProceso()

            ' MesProceso must be 1 to 12 and AnioProceso a valid year, otherwise this Date
            ' constructor throws and the Catch closes the form. Noon on day 1 of the process month
            ' becomes the policy date.
            fechaPoliza_ = New Date(AnioProceso, MesProceso, 1, 12, 0, 0)

            ' The payment-method filter labels are hidden first and shown only when the setting is
            ' "S". This matches the same condition that adds the MetodoDePago filter to the
            ' invoice queries.
            FiltroMetodoDePagoLabel.Visible = False
            FiltroMetodoDePagoLabel1.Visible = False
            CveFiltroMetodoDePagoLabel.Visible = False
            If ConfigInfo.FiltraFacturasAPolizas = "S" Then
                FiltroMetodoDePagoLabel.Visible = True
                FiltroMetodoDePagoLabel1.Visible = True
                CveFiltroMetodoDePagoLabel.Visible = True
                CveFiltroMetodoDePagoLabel.Text = ConfigInfo.CveFiltroFacturasAPolizas
            End If

            ' In pending-to-post mode the date pickers and the date-based view buttons are hidden.
            ' Only btnViewInvoicesPendt remains, and its query uses no date range.
            If lPend_Conta_Mostrar Then
                PanelControlPrincipal.Size = New Size(769, 72)
                PanelControlPrincipal.Visible = True
                btnViewInvoicesPendt.Visibility = BarItemVisibility.Always

                FhaInicialLayoutControlItem.Visibility = DevExpress.XtraLayout.Utils.LayoutVisibility.Never
                FhaFinalLayoutControlItem.Visibility = DevExpress.XtraLayout.Utils.LayoutVisibility.Never

                btnViewInvoices.Visibility = BarItemVisibility.Never
                btnViewCancelInvoices.Visibility = BarItemVisibility.Never
                btnPendientesBarButtonItem.Visibility = BarItemVisibility.Never
            End If
        Catch ex As Exception
            ' Close is called before Dispose here, while the checks above dispose first. Both
            ' orders end Load with the form gone.
            MessageBox.Show("frmIntrfsDalvatixPolizas_Load:" & ex.Message)

            Me.Close()
            Me.Dispose()
            Return
        End Try
    End Sub

#Region "Button Events"

    ''' <summary>
    ''' Loads generated invoices of the selected series within the date range and binds them to the
    ''' grid, replacing whatever set was shown before.
    ''' </summary>
    Private Sub btnViewInvoices_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnViewInvoices.ItemClick
        ' A Date compared with Nothing is compared with its default, DateTime.MinValue, so this
        ' rejects only an unset picker value.
        If FhaInicial.DateTime = Nothing Then
            MessageBox.Show("Favor de seleccionar Fecha Inicial.")
            Return
        End If

        If FhaFinal.DateTime = Nothing Then
            MessageBox.Show("Favor de seleccionar Fecha Final.")
            Return
        End If

        Try
            dtFacturas = carga_dtFacturas()

            ' carga_dtFacturas returns Nothing after a failure, so no earlier set is bound again.
            If dtFacturas IsNot Nothing Then
                ' The status and message columns are added only when the query result lacks them,
                ' so the grid always has the columns the processing results are written to. A
                ' table that already has them does not get duplicates.
                If Not dtFacturas.Columns.Contains("EstatusImportacion") Then dtFacturas.Columns.Add("EstatusImportacion", GetType(Boolean))
                If Not dtFacturas.Columns.Contains("Mensaje") Then dtFacturas.Columns.Add("Mensaje", Type.GetType("System.String"))

                GridControl1.DataSource = dtFacturas

                If dtFacturas.Rows.Count = 0 Then
                    MessageBox.Show("No hay Facturas en ese rango de fechas.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            End If

        Catch ex As Exception
            MessageBox.Show("btnViewInvoices_Click:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Works like btnViewInvoices_ItemClick, but fills dtFacturas from carga_dtFacturasCanceladas,
    ''' so btnProcess later works on the cancelled set.
    ''' </summary>
    Private Sub btnViewCancelInvoices_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnViewCancelInvoices.ItemClick
        If FhaInicial.DateTime = Nothing Then
            MessageBox.Show("Favor de seleccionar Fecha Inicial.")
            Return
        End If

        If FhaFinal.DateTime = Nothing Then
            MessageBox.Show("Favor de seleccionar Fecha Final.")
            Return
        End If

        Try
            dtFacturas = carga_dtFacturasCanceladas()

            If dtFacturas IsNot Nothing Then
                If Not dtFacturas.Columns.Contains("EstatusImportacion") Then dtFacturas.Columns.Add("EstatusImportacion", GetType(Boolean))
                If Not dtFacturas.Columns.Contains("Mensaje") Then dtFacturas.Columns.Add("Mensaje", Type.GetType("System.String"))

                GridControl1.DataSource = dtFacturas

                If dtFacturas.Rows.Count = 0 Then
                    MessageBox.Show("No hay Facturas Canceladas en ese rango de fechas.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If

        Catch ex As Exception
            MessageBox.Show("btnViewCancelInvoices_ItemClick:" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Loads every document of the selected series that is still waiting for its policy. It needs
    ''' no date check because the query has no date range.
    ''' </summary>
    Private Sub btnViewInvoicesPendt_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnViewInvoicesPendt.ItemClick
        Try
            dtFacturasPdtesContabilizar = CType(carga_dtFacturasPdtesContabilizar(), DataTable)
            If dtFacturasPdtesContabilizar IsNot Nothing Then
                If Not dtFacturasPdtesContabilizar.Columns.Contains("EstatusImportacion") Then dtFacturasPdtesContabilizar.Columns.Add("EstatusImportacion", GetType(Boolean))
                If Not dtFacturasPdtesContabilizar.Columns.Contains("Mensaje") Then dtFacturasPdtesContabilizar.Columns.Add("Mensaje", Type.GetType("System.String"))

                GridControl1.DataSource = dtFacturasPdtesContabilizar

                If dtFacturasPdtesContabilizar.Rows.Count = 0 Then
                    MessageBox.Show("No hay Facturas Pendientes de Contabilizar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                ' The pending table is also placed in dtFacturas, because btnProcess reads only
                ' dtFacturas.
                dtFacturas = dtFacturasPdtesContabilizar
            End If

        Catch ex As Exception
            MessageBox.Show("btnViewInvoices_Click:" & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Runs the whole posting process on the rows currently in dtFacturas. Every catalog check must
    ''' pass before the loops start.
    ''' </summary>
    Private Sub btnProcess_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnProcess.ItemClick
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        ' These stay disabled after a completed run. The paths that stop without processing and
        ' the exception path enable them again, while Finally restores just the cursor.
        btnViewInvoices.Enabled = False
        btnViewCancelInvoices.Enabled = False
        btnProcess.Enabled = False

        ' HasAnError counts failures during this run. Any value above 0 switches the final message
        ' to the one that asks the user to check the Mensaje column.
        HasAnError = 0

        ' These flags are cleared before each run. The warnings after the loops then appear only
        ' if something during this run sets them to True again.
        lMsjeCveCtaClienteVacia = False
        lMsjeCveCtaProductosVacia = False
        lMsjeCveDeptoProductosVacio = False

        Try
            ' An empty or never-loaded dtFacturas goes straight to the Else branch, which restores
            ' the buttons and cursor.
            If dtFacturas IsNot Nothing AndAlso dtFacturas.Rows.Count > 0 Then
                ' carga_dtClientes and carga_dtProductos return False when their book is empty or
                ' lacks CveCtaContable, or on an exception. Either case stops the run before
                ' anything is written.
                If Not carga_dtClientes() Then
                    MessageBox.Show("No se ejecutó ningún Proceso.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    btnViewInvoices.Enabled = True
                    btnViewCancelInvoices.Enabled = True
                    btnProcess.Enabled = True
                    Exit Sub
                End If

                If Not carga_dtProductos() Then
                    MessageBox.Show("No se ejecutó ningún Proceso.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    btnViewInvoices.Enabled = True
                    btnViewCancelInvoices.Enabled = True
                    btnProcess.Enabled = True
                    Exit Sub
                End If

                ' The detail, account and department catalogs are loaded with no success check,
                ' unlike the clients and products above.
                carga_dtFacturasDetalles()

                '23-Enero-2023:
                carga_dtCatalogoCuentas()
                carga_dtCatalogoDeptos()

                '2023-Febrero-09
                'Si usamos Grupos de Almacén, cargamos la cuenta de ingreso ya configurada en Inventarios.
                'El objetivo de esto, es que para que se considere la cuenta de Ingreso en el Grupo de Inventarios
                Dim Books_Grupos As New CLS_Book
                Dim Grupos_BookInfo As New CLS_BookInfo

                ' When INV_Grupos is not configured, dt_GruposAlmacen is not reassigned here and
                ' keeps whatever it held before.
                Grupos_BookInfo = Books_Grupos.GetBook("INV_Grupos")

                If Grupos_BookInfo IsNot Nothing Then
                    Dim strSQL_Grupos As String = ""

                    strSQL_Grupos = "SELECT * FROM " & Grupos_BookInfo.HeaderTableName
                    strSQL_Grupos = strSQL_Grupos & " WHERE num_doc > 0 "

                    dt_GruposAlmacen = SqlHelper.ExecuteDatatable(strSQL_Grupos, CONFIG.SystemConnectionString)
                End If

                ' ValidaConfigGral runs after all catalogs are loaded. This is its last chance to
                ' stop the run before ePoliza_Dataset is created.
                If Not ValidaConfigGral() Then
                    MessageBox.Show("No se ejecutó ningún Proceso.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    btnViewInvoices.Enabled = True
                    btnViewCancelInvoices.Enabled = True
                    btnProcess.Enabled = True
                    Exit Sub
                End If


                ' A new policy dataset over the ePoliza book is created for each run. Rows added
                ' by the loops are saved together by its single Update after both passes.
                ePoliza_Dataset = New CLS_BookDataset("ePoliza", "num_doc > 0")


                '05-Feb-2022: Hagamos un pequeño ciclo para que procese todas las Facturas, y despues, con otro ciclo todas 
                '            las Notas de Crédito.

                If TiposOperacion.SelectedValue = 1 Then
                    ' Operation type 1 runs the invoice loop. The first pass, "F", covers every
                    ' loaded row. The second pass, "C", covers only rows with IsCancelled = 1, so
                    ' a cancelled invoice goes through both passes. Any other type matches neither
                    ' branch, and no loop or save runs.
                    Dim SelectFacturas() As DataRow
                    SelectFacturas = dtFacturas.Select

                    CicloPrincipal_Facturas("F", SelectFacturas)

                    Dim SelectFacturasCanceladas() As DataRow
                    SelectFacturasCanceladas = dtFacturas.Select("IsCancelled = 1")

                    CicloPrincipal_Facturas("C", SelectFacturasCanceladas)

                    ' Update is called once, after both passes, so the policies from the "F" and
                    ' "C" passes are saved in one call.
                    ePoliza_Dataset.Update()

                    Dim Msje_Ok As String = "Proceso terminado con éxito. En la columna Mensaje," & vbCrLf &
                                            "usted puede ver el status de cada Nota de Crédito procesada."

                    Dim Msje_NotOk As String = "El proceso ha terminado. " & vbCrLf &
                                                "Verificar la informacion de la columna mensaje. "

                    ' IIf evaluates both strings and returns Object; the choice depends only on
                    ' HasAnError being greater than 0.
                    MessageBox.Show(IIf(HasAnError > 0, Msje_NotOk, Msje_Ok), "", MessageBoxButtons.OK, MessageBoxIcon.Information)

                ElseIf TiposOperacion.SelectedValue = 2 Then
                    ' Operation type 2 runs the credit-note loop in the same two passes: all rows
                    ' as "F", then the IsCancelled = 1 rows as "C".
                    Dim SelectNotas() As DataRow
                    SelectNotas = dtFacturas.Select

                    CicloPrincipal_Notas("F", SelectNotas)


                    Dim SelectNotasCanceladas() As DataRow
                    SelectNotasCanceladas = dtFacturas.Select("IsCancelled = 1")

                    CicloPrincipal_Notas("C", SelectNotasCanceladas)

                    ePoliza_Dataset.Update()

                    MessageBox.Show(IIf(HasAnError > 0, "El proceso ha terminado. " & vbCrLf & "Verificar la informacion de la columna mensaje. ",
                                    "Proceso terminado con éxito. En la columna Mensaje," & vbCrLf &
                                    "usted puede ver el status de cada Nota de Crédito procesada."), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                ' Each warning appears once per run, however many documents raised it, because
                ' only a Boolean flag is kept.
                If lMsjeCveCtaClienteVacia Then
                    MessageBox.Show("Se detectó que en algunas de estas Facturas, el Cliente no tiene Cuenta Contable asignada, si desea puede usted dar click en el botón 'Asigna Cuenta a Clientes' para asignarles una cuenta.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                If lMsjeCveCtaProductosVacia Then
                    MessageBox.Show("Se detectó que en algunas de estas Facturas, Productos no tienen Cuenta Contable asignada, si desea puede usted dar click en el botón 'Asigna Cuenta a Productos' para asignarles una cuenta.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                If lMsjeCveDeptoProductosVacio Then
                    MessageBox.Show("Se detectó que en algunas de estas Facturas, Productos no tienen Depto. Contable asignado, si desea puede usted dar click en el botón 'Asigna Depto. a Productos' para asignarles una cuenta.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If


            Else
                ' Reached when dtFacturas is Nothing or has no rows. The buttons are enabled again
                ' because no processing happened.
                MessageBox.Show("No existen facturas seleccionadas a ser Procesadas.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

                btnViewInvoices.Enabled = True
                btnViewCancelInvoices.Enabled = True
                btnProcess.Enabled = True

                Me.Cursor = System.Windows.Forms.Cursors.Default
                Return
            End If

            ' Finally still runs after this Return, so the cursor goes back to default on every
            ' exit, including the Exit Sub paths above.
            Return

        Catch ex As Exception
            MessageBox.Show(ex.Message)

            btnViewInvoices.Enabled = True
            btnViewCancelInvoices.Enabled = True
            btnProcess.Enabled = True

            Me.Cursor = System.Windows.Forms.Cursors.Default
            Return
        Finally
            Me.Cursor = System.Windows.Forms.Cursors.Default
        End Try
    End Sub

#End Region

#Region "Procedimientos"

    ''' <summary>
    ''' Binds both combos, then calls the type handler directly so the series list is filtered for
    ''' the first operation type from the start.
    ''' </summary>
    Private Sub loadCombos()
        Try

            TiposOperacion.DataSource = dtTiposOperacion
            TiposOperacion.DisplayMember = "TypeDescription" 'Campo "Descripcion" de Book de Tipos de Operacion
            TiposOperacion.ValueMember = "CFDType"           'Campo "TipoCFD" de Book de Tipos de Operacion

            SerieFacturas.DataSource = dtSeries
            SerieFacturas.DisplayMember = "Series"
            SerieFacturas.ValueMember = "BookId"

            ' Calling the handler here does not rely on SelectedValueChanged having fired during
            ' binding.
            TiposOperacion_SelectedValueChanged(TiposOperacion, New EventArgs)

        Catch ex As Exception
            MessageBox.Show("CargaTiposOperacion: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Limits the series combo to series whose OperationType equals the selected CFDType. For
    ''' example, selecting type 2 sets the row filter "OperationType = 2" on dtSeries' default view.
    ''' </summary>
    Private Sub TiposOperacion_SelectedValueChanged(sender As Object, e As EventArgs) Handles TiposOperacion.SelectedValueChanged
        Try
            If TiposOperacion.DataSource IsNot Nothing Then
                Dim tipoOperacion As Integer
                With TiposOperacion
                    ' While DataSource is set but ValueMember is not yet, SelectedValue can be a
                    ' DataRowView rather than a number. The IsNumeric and positive checks skip
                    ' that case.
                    If .SelectedValue IsNot Nothing AndAlso _
                            IsNumeric(.SelectedValue) AndAlso _
                                CInt(.SelectedValue) > 0 Then
                        tipoOperacion = CInt(.SelectedValue)

                        If SerieFacturas.DataSource IsNot Nothing AndAlso _
                                GetType(DataTable).Equals(SerieFacturas.DataSource.GetType) Then
                            Dim filter As String = "OperationType = " & tipoOperacion

                            DirectCast(SerieFacturas.DataSource, DataTable).DefaultView.RowFilter() = filter
                        End If
                        ' Mono's ComboBox leaves no series selected after the filter while it still shows one: the series
                        ' shown is the one selected (the first of the type, none when the type has none).
                        If SerieFacturas.Items.Count > 0 Then SerieFacturas.SelectedIndex = 0 Else SerieFacturas.Text = ""
                    End If
                End With
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("cboOperationType_SelectedValueChanged: {0}", ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reads MesProceso and AnioProceso from the iProjectVariables book rows with ProgramName and
    ''' SectionName 'Polizas'. Only the first matching row's NumeroValue is used.
    ''' </summary>
    Private Sub obtieneMesAnioProceso()
        Try
            Dim Books_ProjectVariables As New CLS_Book
            Dim iProjectVariables_HeaderTableName As String

            ' If the iProjectVariables book is missing, GetBook's result has no HeaderTableName to
            ' read, the exception goes to the Catch, and both values keep their earlier contents.
            iProjectVariables_HeaderTableName = Books_ProjectVariables.GetBook("iProjectVariables").HeaderTableName

            Dim strSQL_ProjectVariables = "Select * FROM " & iProjectVariables_HeaderTableName & " WHERE num_doc >0"

            Dim dt_ProjectVariables = SqlHelper.ExecuteDatatable(strSQL_ProjectVariables, CONFIG.SystemConnectionString)
            If IsNothing(dt_ProjectVariables) = False AndAlso dt_ProjectVariables.Rows.Count > 0 Then

                Dim drSeleccionados As DataRow() = dt_ProjectVariables.Select("ProgramName='Polizas' AND Sectionname='Polizas' AND Variablename='MesProceso'")
                If IsNothing(drSeleccionados) = False AndAlso drSeleccionados.Length > 0 Then
                    ' A DBNull NumeroValue, or a missing row, leaves the current value unchanged
                    ' instead of setting it to zero.
                    MesProceso = IIf(IsDBNull(drSeleccionados(0).Item("NumeroValue")), MesProceso, drSeleccionados(0).Item("NumeroValue"))
                End If

                drSeleccionados = dt_ProjectVariables.Select("ProgramName='Polizas' AND Sectionname='Polizas' AND Variablename='AnioProceso'")
                If IsNothing(drSeleccionados) = False AndAlso drSeleccionados.Length > 0 Then
                    AnioProceso = IIf(IsDBNull(drSeleccionados(0).Item("NumeroValue")), AnioProceso, drSeleccionados(0).Item("NumeroValue"))
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("obtieneMesAnioProceso:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when eClient has at least one row with num_doc &gt; 0 and a CveCtaContable
    ''' column. An exception shows a message, adds 1 to HasAnError and falls out of the function,
    ''' which then returns the Boolean default, False.
    ''' </summary>
    Private Function carga_dtClientes() As Boolean
        Try
            Dim Books_eClient As New CLS_Book
            Dim BooksInfo As CLS_BookInfo
            BooksInfo = Books_eClient.GetBook("eClient")

            Dim eClientHeaderTableName As String = ""
            eClientHeaderTableName = BooksInfo.HeaderTableName

            Dim strSQL As String = ""
            strSQL = "SELECT * FROM " & eClientHeaderTableName
            strSQL = strSQL & " WHERE num_doc > 0 "

            dt_eClient = SqlHelper.ExecuteDatatable(strSQL, CONFIG.SystemConnectionString)
            If dt_eClient IsNot Nothing AndAlso dt_eClient.Rows.Count > 0 Then
                If Not dt_eClient.Columns.Contains("CveCtaContable") Then
                    MessageBox.Show("No existe el campo CveCtaContable, en el book de Clientes (eClient), favor de correr verificar tablas de CxC", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If
            Else
                MessageBox.Show("No está configurado el book eClient o no existe.")
                Return False
            End If

            Return True
        Catch ex As Exception
            MessageBox.Show("carga_dtClientes: " & ex.Message)
            HasAnError = HasAnError + 1
        End Try

    End Function

    ''' <summary>
    ''' Follows the same rules as carga_dtClientes for the eProduct book. On an exception it also
    ''' returns False, but does not add to HasAnError.
    ''' </summary>
    Private Function carga_dtProductos() As Boolean
        Try
            Dim Books_Products As New CLS_Book
            Dim BooksInfo As CLS_BookInfo
            BooksInfo = Books_Products.GetBook("eProduct")

            Dim eProductHeaderTableName As String = ""
            eProductHeaderTableName = BooksInfo.HeaderTableName

            Dim strSQL As String = ""
            strSQL = "SELECT * FROM  " & eProductHeaderTableName
            strSQL = strSQL & " WHERE num_doc > 0"

            dt_Productos = SqlHelper.ExecuteDatatable(strSQL, CONFIG.SystemConnectionString)
            If dt_Productos IsNot Nothing AndAlso dt_Productos.Rows.Count > 0 Then
                If Not dt_Productos.Columns.Contains("CveCtaContable") Then
                    MessageBox.Show("No existe el campo CveCtaContable, en el book de Productos (eFactProducts), favor de correr verificar tablas de CxC", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If

            Else
                MessageBox.Show("No está configurado el book eFact_Productos o no existe.")
                Return False
            End If

            Return True

        Catch ex As Exception
            MessageBox.Show("carga_dtProductos: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Loads the operation types with CFDdirection = 0 and returns them as Object, or Nothing when
    ''' the query or book lookup fails.
    ''' </summary>
    Private Function CargaTiposOperacion()
        Dim dtTipos As Object = Nothing

        Try
            Dim Books_OperType As New CLS_Book
            Dim BooksInfo As CLS_BookInfo
            BooksInfo = Books_OperType.GetBook("eFact_OperType")

            Dim strSQL As String = ""
            strSQL = "SELECT * FROM " & BooksInfo.HeaderTableName
            strSQL = strSQL & " WHERE CFDdirection = 0 AND num_doc > 0"

            dtTiposOperacion = SqlHelper.ExecuteDatatable(strSQL, CONFIG.SystemConnectionString)
            dtTipos = dtTiposOperacion

        Catch ex As Exception
            MessageBox.Show("CargaTiposOperacion: " & ex.Message)
        End Try

        Return dtTipos
    End Function

    ''' <summary>
    ''' Loads only the active series (Active = 1) of the given header table and sets dtSeries as
    ''' well. It returns Nothing on failure.
    ''' </summary>
    Private Function CargaSeries(tableName As String) As DataTable
        Dim dtResultado As DataTable = Nothing

        Try
            Dim strSQL As String = ""
            strSQL = "SELECT * FROM " & tableName
            strSQL = strSQL & " WHERE Active=1 AND num_doc > 0"

            dtSeries = SqlHelper.ExecuteDatatable(strSQL, CONFIG.SystemConnectionString)
            dtResultado = dtSeries

        Catch ex As Exception
            MessageBox.Show("CargaSeries: " & ex.Message)
        End Try

        Return dtResultado
    End Function


    ''' <summary>
    ''' Builds the invoice query for the selected series book. When the series' book is not found,
    ''' it returns Nothing without a message.
    ''' </summary>
    Private Function carga_dtFacturas() As DataTable

        Dim dtFact As DataTable = Nothing
        Try

            ' SerieFacturas.SelectedValue is the BookId of the selected series, so the book looked
            ' up next is that series' own book.
            Dim idSerie As Integer = CInt(SerieFacturas.SelectedValue)

            '2023-FEBRERO-09: Se moviò este bloque, porque hay que leer el Presets del Tipo de Documento
            'de Facturas para saber si habrà que revisar que haya Grupos de Almacén o no.
            Book_PreFacturas = New CLS_Book().GetBook(idSerie)

            '2023-Marzo-09: se corrige la condición, con IF anidado.
            If Book_PreFacturas IsNot Nothing Then
                Dim _headerData As String = Book_PreFacturas.HeaderTableName
                Dim strSQL As String = ""

                strSQL = "SELECT * FROM " & _headerData
                strSQL = strSQL & " WHERE isGenerated = 1 AND num_doc > 0 "
                ' dateadd/datediff sets InvoiceDate to midnight before comparing, so the range
                ' includes both end days. An invoice at 18:30 on the final date has 00:00 of that
                ' date and passes the <= test.
                strSQL = strSQL & " AND (dateadd(dd, datediff(dd, 0, InvoiceDate ), 0) >=  '" & Format(FhaInicial.DateTime.Date, "MM/dd/yyyy") & "'"
                strSQL = strSQL & " AND dateadd(dd, datediff(dd, 0, InvoiceDate ), 0) <=  '" & Format(FhaFinal.DateTime.Date, "MM/dd/yyyy") & "')"

                If ConfigInfo.FiltraFacturasAPolizas = "S" Then
                    If ConfigInfo.CveFiltroFacturasAPolizas <> "" Then
                        ' Single quotes in the filter key are doubled so the value stays inside
                        ' the SQL string literal.
                        strSQL = strSQL & " AND MetodoDePago = '" & Replace(ConfigInfo.CveFiltroFacturasAPolizas, "'", "''") & "'"
                    End If
                End If

                strSQL = strSQL & " ORDER BY FolioNumber"

                ' The field dtFacturas is set here and again by the caller from the return value.
                ' Both point to the same table.
                dtFacturas = SqlHelper.ExecuteDatatable(strSQL, CONFIG.SystemConnectionString)
                dtFact = dtFacturas
            End If

        Catch ex As Exception
            MessageBox.Show("carga_dtFacturas: " & ex.Message)
        End Try

        Return dtFact
    End Function

    ''' <summary>
    ''' Selects documents of the selected series that still need a policy. These are generated ones
    ''' with no cxcFolioPoliza, or cancelled ones with no cxcFolioPolizaCanc. An empty string, 0 and
    ''' NULL all count as missing.
    ''' </summary>
    Private Function carga_dtFacturasPdtesContabilizar()
        Dim dtFactDtPdtesContabilizar As DataTable = Nothing

        Try

            Dim idSerie As Integer = CInt(SerieFacturas.SelectedValue)
            Book_PreFacturas = New CLS_Book().GetBook(idSerie)
            If Book_PreFacturas IsNot Nothing Then
                Dim _headerData As String = Book_PreFacturas.HeaderTableName

                Dim Agregado_FiltroMetodoDePago As String = ""

                If ConfigInfo.FiltraFacturasAPolizas = "S" Then
                    If ConfigInfo.CveFiltroFacturasAPolizas <> "" Then
                        Agregado_FiltroMetodoDePago = " AND MetodoDePago = '" & Replace(ConfigInfo.CveFiltroFacturasAPolizas, "'", "''") & "'"
                    End If
                End If

                Dim strSQL As String = ""
                strSQL = "SELECT * FROM " & _headerData
                strSQL = strSQL & " WHERE  (isGenerated = 1 "
                ' Each of the two OR groups carries its own num_doc and MetodoDePago conditions. A
                ' top-level OR would otherwise let the cancelled branch skip them.
                strSQL = strSQL & "AND (cxcFolioPoliza='' OR cxcFolioPoliza=0 OR cxcFolioPoliza IS NULL) "
                strSQL = strSQL & "AND num_doc > 0 " & Agregado_FiltroMetodoDePago & ")  "

                strSQL = strSQL & "  OR (isCancelled = 1 "
                strSQL = strSQL & "AND (cxcFolioPolizaCanc='' OR cxcFolioPolizaCanc= 0 OR cxcFolioPolizaCanc is NULL) "
                strSQL = strSQL & "AND num_doc > 0 " & Agregado_FiltroMetodoDePago & ")"

                strSQL = strSQL & " "

                strSQL = strSQL & " ORDER BY FolioNumber"

                ' The result is also stored in dtFacturasPdtesContabilizar, which the caller
                ' reassigns from the return value.
                dtFacturasPdtesContabilizar = SqlHelper.ExecuteDatatable(strSQL, CONFIG.SystemConnectionString)
                dtFactDtPdtesContabilizar = dtFacturasPdtesContabilizar
            End If

        Catch ex As Exception
            MessageBox.Show("carga_dtFacturas: " & ex.Message)
        End Try

        Return dtFactDtPdtesContabilizar
    End Function

#End Region

End Class
