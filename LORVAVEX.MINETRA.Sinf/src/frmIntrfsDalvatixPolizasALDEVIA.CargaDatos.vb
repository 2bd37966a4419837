' Loads invoice headers from the invoice series books into a grid and turns them into accounting
' polizas. The user picks an operation type, which filters the series combo, and a date range;
' carga_dtFacturas and carga_dtFacturasCanceladas then fill dtFacturas with issued or cancelled
' invoices of the chosen series. FacturaPendientesContabilizar can instead fill it with the rows
' of every active series that still lack a poliza folio. btnProcess checks the configuration,
' loads clients, products, details and the account catalog, then runs the loop for the chosen type
' twice over dtFacturas ("F" on every row, "C" on cancelled rows) before one Update of the ePoliza
' dataset. HasAnError and the two missing-account flags are state that these steps share and that
' btnProcess resets at its start.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.DataAccess
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraLayout
Imports DevExpress.XtraBars
Imports LORVAVEX.PROCNASA.UserInterface
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports LORVAVEX.PROCNASA.GeneralFunctions
Imports LORVAVEX.MINETRA.CoreFoundation.eFacturas.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eFacturas.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eFacturas.DataAccess
Imports LORVAVEX.MINETRA.Facturacion
Imports DevExpress.XtraReports.UI
Imports System.Drawing.Printing

Partial Public Class frmIntrfsDalvatixPolizasALDEVIA
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    ''' <summary>
    ''' Rows that a process run works on and that GridControl1 shows. Each loader that succeeds
    ''' replaces it, so the last loader run decides what btnProcess covers.
    ''' </summary>
    Dim dtFacturas As DataTable
    ''' <summary>
    ''' Holds every detail row of the series' detail book with num_doc &gt; 0. The query does not
    ''' narrow these rows to the invoices in dtFacturas.
    ''' </summary>
    Dim dtFacturasDetalles As DataTable
    Dim dtTiposOperacion As DataTable
    ''' <summary>
    ''' Active series rows with BookId, Series and OperationType. The type combo filters their
    ''' DefaultView, but load_FacturasPdtesContabilizar reads Rows, which that view filter does not
    ''' narrow, so the pending list covers every active series.
    ''' </summary>
    Dim dtSeries As DataTable
    Dim dt_eClient As DataTable
    Dim dt_Productos As DataTable
    ''' <summary>
    ''' Error count for one process run. btnProcess resets it to 0, and carga_dtClientes and
    ''' carga_dtFacturasDetalles add 1 when they catch an exception. The closing message shows
    ''' success only while it is still 0.
    ''' </summary>
    Dim HasAnError As Integer
    Dim ConfigBAL As New CLS_ConfigGralBAL
    ''' <summary>
    ''' Supplies FiltraFacturasAPolizas and CveFiltroFacturasAPolizas, the optional payment-method
    ''' filter used by all three invoice loaders. load_FacturasPdtesContabilizar loads it when it is
    ''' still Nothing.
    ''' </summary>
    Dim ConfigInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf.CLS_GeneralConfigInfo
    ''' <summary>
    ''' Created anew by each process run over the ePoliza book rows with num_doc &gt; 0. Update is
    ''' called once, after both passes.
    ''' </summary>
    Dim ePoliza_Dataset As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset

    ''' <summary>
    ''' Filled by obtieneMesAnioProceso. When the stored value is null or no row is found, each
    ''' keeps the value it already had.
    ''' </summary>
    Dim MesProceso As Integer
    Dim AnioProceso As Integer
    Const ProgramName As String = "Polizas"

    ''' <summary>
    ''' Set by both invoice loaders to the book of the selected series. It stays Nothing when that
    ''' book id is not found.
    ''' </summary>
    Dim Book_PreFacturas As CLS_BookInfo
    ''' <summary>
    ''' Reset to False at the start of each run and checked after both passes to show the hint for
    ''' assigning accounts to clients or products.
    ''' </summary>
    Dim lMsjeCveCtaClienteVacia As Boolean
    Dim lMsjeCveCtaProductosVacia As Boolean
    ''' <summary>
    ''' Pending list built by load_FacturasPdtesContabilizar. FacturaPendientesContabilizar also
    ''' puts it in dtFacturas, so the next process run works on it.
    ''' </summary>
    Dim dtFacturasPdtesContabilizar As DataTable

    Private Sub btnViewCancelInvoices_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnViewCancelInvoices.ItemClick
        ' Compared with Nothing, a DateTime equals DateTime.MinValue, so this check catches a date
        ' editor left without a value.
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
            ' carga_dtFacturasCanceladas returns Nothing when the series book is not found or the
            ' query fails, so the previous table is not bound again.
            If Not dtFacturas Is Nothing Then
                ' The columns are added only when missing, because DataColumnCollection.Add throws
                ' on a duplicate name. They hold the per-row result that the processing writes for
                ' the grid.
                If Not dtFacturas.Columns.Contains("EstatusImportacion") Then _
                    dtFacturas.Columns.Add("EstatusImportacion", GetType(Boolean))
                If Not dtFacturas.Columns.Contains("Mensaje") Then _
                    dtFacturas.Columns.Add("Mensaje", System.Type.GetType("System.String"))
                GridControl1.DataSource = dtFacturas
                ' An empty result is still bound, which clears the grid, before the user is told
                ' there is nothing in the range.
                If dtFacturas.Rows.Count = 0 Then
                    MessageBox.Show("No hay Facturas Canceladas en ese rango de fechas.", "",
                                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("btnViewCancelInvoices_ItemClick:" + ex.Message)
        End Try
    End Sub

    Private Sub btnProcess_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnProcess.ItemClick
        Me.Cursor = Cursors.WaitCursor
        ' After a completed run these buttons stay disabled. They are re-enabled when there
        ' is nothing to process, when a check stops the run early or when an exception is
        ' caught, while Finally always resets the cursor.
        btnViewInvoices.Enabled = False
        btnViewCancelInvoices.Enabled = False
        btnProcess.Enabled = False
        ' The counter and both flags are reset before any step runs, so messages from an earlier
        ' run do not carry over.
        HasAnError = 0
        lMsjeCveCtaClienteVacia = False
        lMsjeCveCtaProductosVacia = False
        Try
            ' A run needs a loaded, non-empty dtFacturas. When it is Nothing or has no rows, the
            ' user is told and the buttons come back.
            If Not dtFacturas Is Nothing AndAlso dtFacturas.Rows.Count > 0 Then
                ' The three checks run in order and each stops the whole run. Clients and products
                ' must load before the loops because both tables must have a CveCtaContable
                ' column.
                If ValidaConfigGral() = False Then
                    MessageBox.Show("No se ejecutó ningún Proceso.", "",
                                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                    btnViewInvoices.Enabled = True
                    btnViewCancelInvoices.Enabled = True
                    btnProcess.Enabled = True
                    Exit Sub
                End If
                If carga_dtClientes() = False Then
                    MessageBox.Show("No se ejecutó ningún Proceso.", "",
                                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                    btnViewInvoices.Enabled = True
                    btnViewCancelInvoices.Enabled = True
                    btnProcess.Enabled = True
                    Exit Sub
                End If
                If carga_dtProductos() = False Then
                    MessageBox.Show("No se ejecutó ningún Proceso.", "",
                                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                    btnViewInvoices.Enabled = True
                    btnViewCancelInvoices.Enabled = True
                    btnProcess.Enabled = True
                    Exit Sub
                End If
                ' The return values of these two loads are not checked, so a failure here does not
                ' stop the run.
                carga_dtFacturasDetalles()
                carga_dtCatalogoCuentas()
                ePoliza_Dataset = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset("ePoliza", "num_doc > 0")
                ' Only types 1 and 2 run a pass. For any other value, no loop runs, Update is not
                ' called and the buttons stay disabled.
                If TiposOperacion.SelectedValue = 1 Then '1.- Facturas
                    ' Select with no filter returns every row, cancelled ones included. For
                    ' example, with 10 rows of which 3 are cancelled, the "F" pass handles 10 rows
                    ' and the "C" pass then handles those 3 again.
                    Dim rowsF() As DataRow = dtFacturas.Select
                    CicloPrincipal_Facturas("F", rowsF)

                    Dim rowsC() As DataRow = dtFacturas.Select("IsCancelled = 1")
                    CicloPrincipal_Facturas("C", rowsC)
                    ' Update is called only after both passes, once per run.
                    ePoliza_Dataset.Update()
                    ' IIf picks the closing text from HasAnError. Any nonzero count sends the user
                    ' to the Mensaje column.
                    MessageBox.Show(IIf(HasAnError = 0, "Proceso terminado con éxito. En la columna Mensaje," &
                                        vbCrLf & "usted puede ver el status de cada Factura procesada.", "El proceso ha terminado " &
                                        vbCrLf & "Verificar la informacion de la columna mensaje. "), "",
                                        MessageBoxButtons.OK, MessageBoxIcon.Information)
                ElseIf TiposOperacion.SelectedValue = 2 Then '2.- Notas de Credito
                    ' Credit notes follow the same two-pass pattern: all rows as "F", then the
                    ' cancelled rows as "C".
                    Dim rowsNC() As DataRow = dtFacturas.Select
                    CicloPrincipal_Notas("F", rowsNC)

                    Dim rowsNCC() As DataRow = dtFacturas.Select("IsCancelled = 1")
                    CicloPrincipal_Notas("C", rowsNCC)
                    ePoliza_Dataset.Update()
                    MessageBox.Show(IIf(HasAnError = 0,
                        "Proceso terminado con éxito. En la columna Mensaje," & vbCrLf & "usted puede ver el status de cada Nota de Crédito procesada.",
                        "El proceso ha terminado " & vbCrLf & "Verificar la informacion de la columna mensaje. "), "",
                        MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                ' The flags are read after the success or error message, so the hints about
                ' missing accounts come last.
                If lMsjeCveCtaClienteVacia Then
                    MessageBox.Show("Se detectó que en algunas de estas Facturas, el Cliente no tiene Cuenta Contable asignada, si desea puede usted dar click en el botón 'Asigna Cuenta a Clientes' para asignarles una cuenta.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                If lMsjeCveCtaProductosVacia Then
                    MessageBox.Show("Se detectó que en algunas de estas Facturas, Productos no tienen Cuenta Contable asignada, si desea puede usted dar click en el botón 'Asigna Cuenta a Productos' para asignarles una cuenta.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Else
                MessageBox.Show("No existen facturas seleccionadas a ser Procesadas.", "",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                btnViewInvoices.Enabled = True
                btnViewCancelInvoices.Enabled = True
                btnProcess.Enabled = True
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            btnViewInvoices.Enabled = True
            btnViewCancelInvoices.Enabled = True
            btnProcess.Enabled = True
            Me.Cursor = Cursors.Default
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub FacturaPendientesContabilizar()
        Try
            ' Hides the panel and view buttons, so the grid shows only the pending list and the
            ' user cannot load a date-range list in its place.
            PanelControlPrincipal.Visible = False
            btnViewInvoices.Visibility = BarItemVisibility.Never
            btnViewCancelInvoices.Visibility = BarItemVisibility.Never
            btnPendientesBarButtonItem.Visibility = BarItemVisibility.Never
            dtFacturasPdtesContabilizar = load_FacturasPdtesContabilizar()
            If Not dtFacturasPdtesContabilizar Is Nothing Then
                ' Only Mensaje is added here, because load_FacturasPdtesContabilizar already adds
                ' EstatusImportacion to the table it returns.
                If Not dtFacturasPdtesContabilizar.Columns.Contains("Mensaje") Then _
                    dtFacturasPdtesContabilizar.Columns.Add("Mensaje", Type.GetType("System.String"))
                GridControl1.DataSource = dtFacturasPdtesContabilizar
                If dtFacturasPdtesContabilizar.Rows.Count = 0 Then
                    MessageBox.Show("No hay Facturas Pendientes de Contabilizar.", "",
                                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                ' Points dtFacturas at the pending table, so btnProcess processes this list, which
                ' spans every active series rather than one.
                dtFacturas = dtFacturasPdtesContabilizar
            End If
        Catch ex As Exception
            MessageBox.Show("FacturaPendientesContabilizar: " + ex.Message)
        End Try
    End Sub
    Private Sub loadCombos()
        Try
            ' DisplayMember and ValueMember are set after DataSource. SelectedValue is therefore
            ' the CFDType only once ValueMember is set, which is why the handler checks that the
            ' value is numeric.
            TiposOperacion.DataSource = dtTiposOperacion
            TiposOperacion.DisplayMember = "TypeDescription"
            TiposOperacion.ValueMember = "CFDType"

            SerieFacturas.DataSource = dtSeries
            SerieFacturas.DisplayMember = "Series"
            SerieFacturas.ValueMember = "BookId"

            ' The handler is called directly after both combos are bound, so the series filter for
            ' the first operation type is applied even if binding raised no change event.
            Call TiposOperacion_SelectedValueChanged(TiposOperacion, New EventArgs)
        Catch ex As Exception
            MessageBox.Show("CargaTiposOperacion: " + ex.Message)
        End Try
    End Sub
    Private Sub TiposOperacion_SelectedValueChanged(sender As Object, e As EventArgs) Handles TiposOperacion.SelectedValueChanged
        Try
            If TiposOperacion.DataSource IsNot Nothing Then
                Dim lCFDType As Integer
                With TiposOperacion
                    ' Non-numeric or non-positive values are skipped and leave the series filter
                    ' as it was.
                    If .SelectedValue IsNot Nothing AndAlso IsNumeric(.SelectedValue) AndAlso CInt(.SelectedValue) > 0 Then
                        lCFDType = .SelectedValue
                        ' The filter applies only when the source is exactly a DataTable, because
                        ' GetType equality excludes subclasses. It filters the DefaultView the
                        ' combo is bound to; for CFDType 2 the filter is "OperationType = 2".
                        If SerieFacturas.DataSource IsNot Nothing AndAlso GetType(DataTable).Equals(SerieFacturas.DataSource.GetType) Then _
                            DirectCast(SerieFacturas.DataSource, DataTable).DefaultView.RowFilter = "OperationType = " & lCFDType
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

    Private Sub obtieneMesAnioProceso()
        Try
            Dim sBookName As String
            Dim ObjBook As New CLS_Book
            ' The variable table name comes from the iProjectVariables book, so the query follows
            ' wherever that book stores its header rows.
            sBookName = ObjBook.GetBook("iProjectVariables").HeaderTableName
            Dim dtIProjectVar As DataTable
            Dim DrArray() As DataRow
            Dim sQuery = "Select * FROM " & sBookName & " WHERE num_doc >0"

            dtIProjectVar = SqlHelper.ExecuteDatatable(sQuery, CONFIG.SystemConnectionString)
            If Not dtIProjectVar Is Nothing AndAlso dtIProjectVar.Rows.Count > 0 Then
                ' If several rows match, only the first is used. IIf keeps the current field value
                ' when NumeroValue is DBNull.
                DrArray = dtIProjectVar.Select("ProgramName='Polizas' AND Sectionname='Polizas' AND Variablename='MesProceso'")
                If Not DrArray Is Nothing AndAlso DrArray.Length > 0 Then _
                   MesProceso = IIf(IsDBNull(DrArray(0)("NumeroValue")), MesProceso, DrArray(0)("NumeroValue"))

                ' The year is read the same way as the month, and a missing row leaves AnioProceso
                ' unchanged.
                DrArray = dtIProjectVar.Select("ProgramName='Polizas' AND Sectionname='Polizas' AND Variablename='AnioProceso'")
                If Not DrArray Is Nothing AndAlso DrArray.Length > 0 Then _
                   AnioProceso = IIf(IsDBNull(DrArray(0)("NumeroValue")), AnioProceso, DrArray(0)("NumeroValue"))

            End If
        Catch ex As Exception
            MessageBox.Show("obtieneMesAnioProceso:" & ex.Message)
        End Try
    End Sub
    Private Function carga_dtClientes() As Boolean
        Try
            Dim BookCliInfo As CLS_BookInfo
            Dim ObjBook As New CLS_Book
            ' Books are resolved by name here and by numeric id in the invoice loaders.
            BookCliInfo = ObjBook.GetBook("eClient")

            Dim sHeaderTableName As String = ""
            sHeaderTableName = BookCliInfo.HeaderTableName
            Dim sQuery As String = ""

            sQuery = "SELECT * FROM " & sHeaderTableName
            sQuery = sQuery & " WHERE num_doc > 0 "


            dt_eClient = SqlHelper.ExecuteDatatable(sQuery, CONFIG.SystemConnectionString)
            ' An empty table fails the same way as a missing book: the run stops, since accounts
            ' are taken from these rows.
            If Not dt_eClient Is Nothing AndAlso dt_eClient.Rows.Count > 0 Then
                If dt_eClient.Columns.Contains("CveCtaContable") = False Then
                    MessageBox.Show("No existe el campo CveCtaContable, en el book de Clientes (eClient), favor de correr verificar tablas de CxC", "",
                                        MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If
            Else
                MessageBox.Show("No está configurado el book eClient o no existe.")
                Return False
            End If

            Return True
        Catch ex As Exception
            ' The function ends without a Return, so after an exception it gives False and
            ' btnProcess stops. The exception also adds 1 to HasAnError.
            MessageBox.Show("carga_dtClientes: " & ex.Message)
            HasAnError += 1
        End Try
    End Function

    Private Function carga_dtProductos() As Boolean
        Try
            Dim BookCliInfo As CLS_BookInfo
            Dim ObjBook As New CLS_Book
            ' Mirrors carga_dtClientes for the eProduct book, but an exception here does not add
            ' to HasAnError; the function still gives False.
            BookCliInfo = ObjBook.GetBook("eProduct")

            Dim sHeaderTableName As String = ""
            sHeaderTableName = BookCliInfo.HeaderTableName
            Dim sQuery As String = ""

            sQuery = "SELECT * FROM  " & sHeaderTableName
            sQuery = sQuery & " WHERE num_doc > 0"


            dt_Productos = SqlHelper.ExecuteDatatable(sQuery, CONFIG.SystemConnectionString)
            If Not dt_Productos Is Nothing AndAlso dt_Productos.Rows.Count > 0 Then
                If dt_Productos.Columns.Contains("CveCtaContable") = False Then
                    MessageBox.Show("No existe el campo CveCtaContable, en el book de Productos (eFactProducts), favor de correr verificar tablas de CxC", "",
                                    MessageBoxButtons.OK, MessageBoxIcon.Information)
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
    ''' Declared without As, so it returns Object. It gives Nothing on an exception, and
    ''' CFDdirection = 0 limits the types loaded.
    ''' </summary>
    Private Function CargaTiposOperacion()
        Try
            Dim BookCliInfo As CLS_BookInfo
            Dim ObjBook As New CLS_Book
            BookCliInfo = ObjBook.GetBook("eFact_OperType")

            Dim sQuery As String = "SELECT * FROM " & BookCliInfo.HeaderTableName
            sQuery = sQuery & " WHERE CFDdirection = 0 AND num_doc > 0"
            dtTiposOperacion = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sQuery, CONFIG.SystemConnectionString)

            Return dtTiposOperacion

        Catch ex As Exception
            MessageBox.Show("CargaTiposOperacion: " & ex.Message)
        End Try
    End Function
    Private Function CargaSeries(tableName As String) As DataTable
        Try

            Dim sQuery As String = "SELECT * FROM " & tableName
            ' Only active series are loaded. The result is also stored in dtSeries for the type
            ' filter and the pending list.
            sQuery = sQuery & " WHERE Active=1 AND num_doc > 0"

            dtSeries = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sQuery, CONFIG.SystemConnectionString)
            Return dtSeries

        Catch ex As Exception
            MessageBox.Show("CargaSeries: " & ex.Message)
        End Try
    End Function


    Private Function carga_dtFacturas() As DataTable
        Try
            ' SelectedValue is the BookId of the chosen series, as set in loadCombos.
            Dim BookId_Factura As Integer = SerieFacturas.SelectedValue

            Dim ObjBook As New CLS_Book
            Book_PreFacturas = ObjBook.GetBook(BookId_Factura)
            If Not (Book_PreFacturas Is Nothing) Then
                Dim sTableName As String = Book_PreFacturas.HeaderTableName
                Dim sQuery As String = "SELECT * FROM " & sTableName
                sQuery = sQuery & " WHERE isGenerated = 1 AND num_doc > 0 "
                ' dateadd(dd, datediff(dd, 0, x), 0) cuts InvoiceDate to midnight, so both ends of
                ' the range count whole days: an invoice at 18:30 on the final day is still
                ' included.
                sQuery = sQuery & " AND (dateadd(dd, datediff(dd, 0, InvoiceDate ), 0) >=  '" & Format(FhaInicial.DateTime.Date, "MM/dd/yyyy") & "'"
                sQuery = sQuery & " AND dateadd(dd, datediff(dd, 0, InvoiceDate ), 0) <=  '" & Format(FhaFinal.DateTime.Date, "MM/dd/yyyy") & "')"

                ' The payment-method filter applies only when the flag is "S" and a key is set.
                ' Quotes in the key are doubled so it stays one SQL literal.
                If ConfigInfo.FiltraFacturasAPolizas = "S" And ConfigInfo.CveFiltroFacturasAPolizas <> "" Then
                    sQuery = sQuery & " AND MetodoDePago = '" & ConfigInfo.CveFiltroFacturasAPolizas.Replace("'", "''") & "'"
                End If
                sQuery = sQuery & " ORDER BY FolioNumber"

                ' The field is set as well as returned. When the book is missing or the query
                ' fails, Nothing is returned and dtFacturas is left as it was.
                dtFacturas = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sQuery, CONFIG.SystemConnectionString)
                Return dtFacturas
            End If
        Catch ex As Exception
            MessageBox.Show("carga_dtFacturas: " + ex.Message)
        End Try
    End Function

    Private Function carga_dtFacturasCanceladas() As DataTable
        Try
            Dim BookId_Factura As Integer = SerieFacturas.SelectedValue

            Dim ObjBook As New CLS_Book
            Book_PreFacturas = ObjBook.GetBook(BookId_Factura)
            If Not (Book_PreFacturas Is Nothing) Then
                Dim sTableName As String = Book_PreFacturas.HeaderTableName
                Dim sQuery As String = "SELECT * FROM " & sTableName
                ' Same shape as carga_dtFacturas, but it keeps cancelled invoices and ranges and
                ' sorts on CancelledOn, the day of cancellation, not the invoice date.
                sQuery = sQuery & " WHERE isGenerated = 1 and isCancelled = 1 AND num_doc > 0 "
                sQuery = sQuery & " AND (dateadd(dd, datediff(dd, 0, CancelledOn ), 0) >=  '" & Format(FhaInicial.DateTime.Date, "MM/dd/yyyy") & "'"
                sQuery = sQuery & " AND dateadd(dd, datediff(dd, 0, CancelledOn ), 0) <=  '" & Format(FhaFinal.DateTime.Date, "MM/dd/yyyy") & "')"

                If ConfigInfo.FiltraFacturasAPolizas = "S" And ConfigInfo.CveFiltroFacturasAPolizas <> "" Then
                    sQuery = sQuery & " AND MetodoDePago = '" & ConfigInfo.CveFiltroFacturasAPolizas.Replace("'", "''") & "'"
                End If
                sQuery = sQuery & " ORDER BY CancelledOn"

                dtFacturas = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sQuery, CONFIG.SystemConnectionString)
                Return dtFacturas
            End If
        Catch ex As Exception
            MessageBox.Show("carga_dtFacturas: " + ex.Message)
        End Try
    End Function

    Private Function carga_dtFacturasDetalles(Optional ByVal BookId_Factura As Integer = 0) As DataTable
        Try
            ' Without a book, the series chosen in the combo.
            If BookId_Factura = 0 Then BookId_Factura = SerieFacturas.SelectedValue
            Dim ObjBook As New CLS_Book
            Dim FacturasDBook As CLS_BookInfo
            FacturasDBook = ObjBook.GetBook(BookId_Factura)
            If Not (FacturasDBook Is Nothing) Then
                ' Reads the book's detail table, not its header table, and keeps every row with
                ' num_doc > 0.
                Dim sTableName As String = FacturasDBook.DetailTableName
                Dim sQuery As String = ""

                sQuery = "SELECT * FROM " & sTableName
                sQuery = sQuery & " WHERE num_doc > 0 "

                dtFacturasDetalles = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sQuery, CONFIG.SystemConnectionString)
                Return dtFacturasDetalles
            End If
        Catch ex As Exception
            MessageBox.Show("carga_dtFacturasDetalles: " + ex.Message)
            HasAnError += 1
        End Try
    End Function

    Public Function load_FacturasPdtesContabilizar() As DataTable
        Dim sQuery As String = ""
        Try
            ' This loads series and configuration itself when they are missing, so it works even
            ' before the combos or the configuration are loaded.
            If dtSeries Is Nothing Then
                Dim Book As CLS_BookInfo = (New CLS_Book).GetBook("eFact_Folios")
                dtSeries = CargaSeries(Book.HeaderTableName)
            End If
            If ConfigInfo Is Nothing Then
                ConfigInfo = ConfigBAL.GetEntityObject()
            End If
            Dim sUnion As String = "UNION"
            Dim nSeries As Integer = dtSeries.Rows.Count
            Dim nSerie As Integer = 1
            ' Builds one SELECT per active series over the same column list and joins them with
            ' UNION. The separator goes after every part but the last: with 3 series it follows
            ' parts 1 and 2, because nSeries > nSerie is true for 1 and 2 but not for 3.
            For Each dr As DataRow In dtSeries.Rows
                Dim BookId As Integer
                BookId = dr("BookId")
                Dim sTablaFact As String = New CLS_Book().GetBook(BookId).HeaderTableName

                ' CVE_BLOQ is returned as BookId so each row keeps the book it came from once the
                ' series are merged.
                sQuery = sQuery & "Select CVE_BLOQ as BookId, NUM_DOC,RFC,RazonSocial,NombreComercial,InvoiceDate,FolioSerie,FolioNumber,TOT_Importe, IVACalculado,TotalaPagar, Descuento, numIVA, ISHimporte, IsGenerated, IsCancelled, CancelledOn,cxcFolioPoliza,cxcFolioPolizaCanc, MetodoDePago, Observaciones10, Propina, CveCtaContable"
                sQuery = sQuery & " FROM " & sTablaFact
                ' A row is pending when it is generated with no poliza folio, or cancelled with no
                ' cancellation folio; an empty string counts the same as NULL. A cancelled invoice
                ' that has never been booked matches both sides.
                sQuery = sQuery & " WHERE (isGenerated = 1 AND (cxcFolioPoliza=''  or cxcFolioPoliza is NULL)) or (isCancelled = 1 AND (cxcFolioPolizaCanc=''  or cxcFolioPolizaCanc is NULL))"

                ' UNION, unlike UNION ALL, also drops duplicate rows across the series.
                sQuery = sQuery & IIf(nSeries > nSerie, vbCrLf & sUnion & vbCrLf, "")
                nSerie += 1
            Next
            dtFacturasPdtesContabilizar = SqlHelper.ExecuteDatatable(sQuery, CONFIG.SystemConnectionString)
            ' The payment-method filter is applied in memory, on MetodoDePago of the
            ' fetched rows.
            If ConfigInfo.FiltraFacturasAPolizas = "S" AndAlso ConfigInfo.CveFiltroFacturasAPolizas <> "" Then
                sQuery = sQuery & " AND MetodoDePago = '" & ConfigInfo.CveFiltroFacturasAPolizas & "'"
                ' Clone copies only the schema. ImportRow then copies the matching rows into it,
                ' so the filtered list is a separate table from the full one.
                Dim dtTemp As DataTable = dtFacturasPdtesContabilizar.Clone()
                Dim rows() As DataRow = dtFacturasPdtesContabilizar.Select("MetodoDePago = '" & ConfigInfo.CveFiltroFacturasAPolizas.Replace("'", "''") & "'")
                If Not rows Is Nothing AndAlso rows.Count > 0 Then
                    For Each dr As DataRow In rows
                        dtTemp.ImportRow(dr)
                    Next
                End If
                ' EstatusImportacion is added in both branches, so the returned table always has
                ' it; FacturaPendientesContabilizar relies on this.
                If Not dtTemp Is Nothing Then dtTemp.Columns.Add("EstatusImportacion", GetType(Boolean))
                Return dtTemp
            Else
                If Not dtFacturasPdtesContabilizar Is Nothing Then dtFacturasPdtesContabilizar.Columns.Add("EstatusImportacion", GetType(Boolean))
                Return dtFacturasPdtesContabilizar
            End If
        Catch ex As Exception
            ' After an exception the function ends without a Return and gives Nothing, so
            ' FacturaPendientesContabilizar leaves the grid and dtFacturas as they were.
            MessageBox.Show("load_FacturasPdtesContabilizar: " & ex.Message)
        End Try
    End Function
End Class
