Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Core
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.DataAccess
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Columns

Partial Public Class frmIntrfsDalvatixPolizasECUA
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    ''' <summary>
    ''' Business object used only by saldoPacientesEcuador to get the next policy folio for the
    ''' invoice's year and month.
    ''' </summary>
    Dim PolicyConfigBAL As New CLS_PolicyBAL


    ''' <summary>
    ''' Looks up the id of the eProduct book and opens that book's editor on it.
    ''' </summary>
    Private Sub btnAltaDeptoProductos_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAltaDeptoProductos.ItemClick
        Try
            Dim idBook As Integer
            idBook = (New CLS_Book).GetId("eProduct")
            ' An id of 0 or less means the book was not found, so a message is shown and no editor
            ' opens.
            If idBook > 0 Then
                With New WinForms.eBook.xEBC110014
                    .BookId = idBook
                    .WindowState = FormWindowState.Normal
                    ' Show rather than ShowDialog, so this handler returns at once and the editor
                    ' stays open beside this form.
                    .Show()
                End With
            Else
                MessageBox.Show("No fue posible encontrar el book: eProduct")
            End If

        Catch ex As Exception
            MessageBox.Show("btnAltaDeptoProductos_ItemClick: " & ex.Message)
        End Try
    End Sub

    '******************************************************************************
    'Se va al programa de factura de Ecuador y busca las facturas pendientes de agregar a la poliza
    '20171219
    '*******************************************************************************
    Private Sub btnIrFactura_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnIrFactura.ItemClick
        ' There is no Finally here, so both the end of the Try and the Catch put the default
        ' cursor back.
        Me.Cursor = Cursors.WaitCursor

        Try
            Dim FolioFactura As String = ""
            ' With no focused row, GetFocusedDataRow gives Nothing and only the information
            ' message is shown.
            Dim rec As DataRow = GridView1.GetFocusedDataRow()
            If rec IsNot Nothing Then
                FolioFactura = rec("FolioNumber").ToString.Trim

                Dim Ejecutable As String = "eFacturas.exe"
                ' Arguments are sent space-separated in this order: login, password, the literal
                ' CCB4, then the folio.
                Dim Parametros As String = gUsuario.Login & " " & gUsuario.Password & " CCB4 " & FolioFactura

                Dim pStartInfo As New System.Diagnostics.ProcessStartInfo(Ejecutable, Parametros)
                Using ProcessEXE As New Process
                    ProcessEXE.StartInfo = pStartInfo
                    ProcessEXE.Start()
                    ' WaitForExit blocks this form until eFacturas closes, so the wait cursor
                    ' stays on for that whole time.
                    ProcessEXE.WaitForExit()
                End Using
            Else
                MessageBox.Show("No hay ningún registro seleccionado.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            Me.Cursor = Cursors.Default
        Catch ex As Exception
            MessageBox.Show("btnIrFactura_ItemClick: " & ex.Message)
            Me.Cursor = Cursors.Default
        End Try

    End Sub

    Private Sub btnIrPoliza_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnIrPoliza.ItemClick
    End Sub

    Private Sub btnRptePolizas_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnRptePolizas.ItemClick
        Me.Cursor = Cursors.WaitCursor
        Try
            ' If GetReport yields Nothing, reading information.Id throws and the Catch shows the
            ' message.
            Dim information As CLS_ReportInfo = New CLS_ReportBAL().GetReport("cxcPolizasxFecha")
            Dim reporte As New WinForms.eBook.CLS_Report()
            reporte.PerformReport(information.Id, 0)
            Me.Cursor = Cursors.Default
        Catch ex As Exception
            MessageBox.Show("btnRptePolizas_ItemClick: " & ex.Message)
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub PendientesBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnPendientesBarButtonItem.ItemClick
        Try
            ' The pending-accounting screen is opened through the shared menu option, not from
            ' this form's own data.
            Classes.CLS_MenuOption.Execute_IntefaseDalvatixPolizas_Pend_Cont()

        Catch ex As Exception
            MessageBox.Show("PendientesBarButtonItem_ItemClick: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads one invoice by folio and writes a two-line policy: a credit to the patient's account
    ''' and a charge of the same amount to a fixed account. Both rows are saved together by one
    ''' Update.
    ''' </summary>
    Public Sub saldoPacientesEcuador(FolioFactura As Integer)
        Try
            Dim ldt_DataTable As DataTable
            ' FolioFactura is an Integer, so it is concatenated as a bare number with no quotes.
            Dim Consulta As String = "SELECT * FROM ecFactura WHERE Folio=" & FolioFactura

            ldt_DataTable = SqlHelper.ExecuteDatatable(Consulta, CONFIG.SystemConnectionString)

            ' When no invoice matches, nothing is posted and no message is shown.
            If ldt_DataTable IsNot Nothing AndAlso ldt_DataTable.Rows.Count > 0 Then
                Dim cuentaNumPaciente As String = ldt_DataTable.Rows(0)("IdPaciente").ToString.Trim
                ' IdPaciente is left-padded with zeros to 7 characters. For example, "123" becomes
                ' "0000123", and a longer id is kept as it is.
                Dim cuentaContablePaciente As String = cuentaNumPaciente.PadLeft(7, "0"c)
                Dim cuentaSaldoDePacientes As String = "9999999"
                ' A NULL TOT_Importe or FechaEmision makes CDbl or CDate throw, so the Catch
                ' reports it and nothing is saved.
                Dim totalImporte As Double = CDbl(ldt_DataTable.Rows(0)("TOT_Importe"))
                Dim FechaEmision As Date = CDate(ldt_DataTable.Rows(0)("FechaEmision"))
                Dim numFactura As Integer = FolioFactura
                Dim descripcionCliente As String = ""

                ' The unpadded id is tested, so an empty IdPaciente skips posting rather than
                ' using "0000000".
                If Not String.IsNullOrEmpty(cuentaNumPaciente) Then

                    Dim ePolizaPacientes_Dataset As CLS_BookDataset = Nothing
                    Dim nextFolio As Integer = 0

                    ' The 5 passed here is the same value both rows store in IdCapturaContable.
                    ' Year and month come from the emission date, not from the form's process
                    ' month.
                    nextFolio = PolicyConfigBAL.GetNextFolio_Serie_AnioMesProceso(DateAndTime.Year(FechaEmision), DateAndTime.Month(FechaEmision), 5)
                    ' The filter 1 > 2 matches no row, so the dataset starts empty and holds only
                    ' the two rows added below.
                    ePolizaPacientes_Dataset = New CLS_BookDataset("ePoliza-CLINICA", "1 > 2")
                    ' Movement 1 is the credit and movement 2 is the charge. For example, an
                    ' invoice of 150.00 gives a credit of 150 to 0000123 and a charge of 150 to
                    ' 9999999.
                    insertaCredito_Paciente(cuentaContablePaciente, totalImporte, numFactura, descripcionCliente, FechaEmision, ePolizaPacientes_Dataset, nextFolio)
                    insertaCargo_SaldoPacientes(cuentaSaldoDePacientes, cuentaContablePaciente, totalImporte, numFactura, FechaEmision, ePolizaPacientes_Dataset, nextFolio)
                    ' Update runs only after both rows are added, so if either insert throws,
                    ' neither row is written.
                    ePolizaPacientes_Dataset.Update()

                End If

            End If
        Catch ex As Exception
            MessageBox.Show("saldoPacientesEcuador: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds movement 1, which carries the invoice amount in Credito and 0 in Cargo. The caller
    ''' always passes an empty descripcionCliente.
    ''' </summary>
    Private Sub insertaCredito_Paciente(CuentaContablePaciente As String, valorFactura As Double, numFactura As Integer, descripcionCliente As String, FechaFactura As Date, ePolizaPacientes_Dataset As CLS_BookDataset, nextFolio As Integer)
        Try
            Dim FacturasDetailRow As DataRow = ePolizaPacientes_Dataset.HeaderTable.NewRow

            FacturasDetailRow("CveBusqueda1") = ""
            FacturasDetailRow("CveBusqueda2") = ""
            FacturasDetailRow("CveCtaContable") = CuentaContablePaciente
            FacturasDetailRow("DescripCuenta") = descripcionCliente
            FacturasDetailRow("CveDepartamento") = "50"
            FacturasDetailRow("EstatusDet") = 0
            ' With folio 1234 and an empty description, this gives "FACTURA/1234 " with a trailing
            ' space.
            FacturasDetailRow("ReferenciaMovto") = "FACTURA/" & numFactura & " " & descripcionCliente
            FacturasDetailRow("FechaPoliza") = FechaFactura
            ' FechaMovto is the time of capture, while FechaPoliza and FechaDocumento hold the
            ' invoice date.
            FacturasDetailRow("FechaMovto") = Now
            FacturasDetailRow("FechaDocumento") = FechaFactura
            FacturasDetailRow("FolioPoliza") = nextFolio
            FacturasDetailRow("NumPoliza") = numFactura
            FacturasDetailRow("IdCapturaContable") = 5
            FacturasDetailRow("NumMovimiento") = 1
            FacturasDetailRow("Cargo") = 0
            FacturasDetailRow("Credito") = valorFactura
            FacturasDetailRow("NumReferencia") = numFactura
            FacturasDetailRow("ReferPoliza") = ""
            FacturasDetailRow("MesProceso") = DateAndTime.Month(FechaFactura)
            FacturasDetailRow("AnioProceso") = DateAndTime.Year(FechaFactura)
            ePolizaPacientes_Dataset.HeaderTable.Rows.Add(FacturasDetailRow)

        Catch ex As Exception

            ' The exception is rethrown so that saldoPacientesEcuador's Catch reports it and skips
            ' Update.
            Throw ex
        End Try


    End Sub

    ''' <summary>
    ''' Adds movement 2, the balancing charge. Unlike the credit row, it sets Estatus to "P" and
    ''' leaves FechaDocumento unset.
    ''' </summary>
    Private Sub insertaCargo_SaldoPacientes(CuentaSaldoDePacientes As String, CuentaContablePaciente As String, valorFactura As Double, numFactura As Integer, FechaFactura As Date, ePolizaPacientes_Dataset As CLS_BookDataset, nextFolio As Integer)
        Try
            Dim AjusteCambialudDetailRow As DataRow = ePolizaPacientes_Dataset.HeaderTable.NewRow

            AjusteCambialudDetailRow("CveBusqueda1") = ""
            AjusteCambialudDetailRow("CveBusqueda2") = ""
            AjusteCambialudDetailRow("Estatus") = "P"
            AjusteCambialudDetailRow("CveCtaContable") = CuentaSaldoDePacientes
            AjusteCambialudDetailRow("DescripCuenta") = "SALDO DE PACIENTES"
            AjusteCambialudDetailRow("CveDepartamento") = "50"
            AjusteCambialudDetailRow("EstatusDet") = 0
            ' For example, folio 1234 and account 0000123 give "FAC/1234  ClienteCta: 0000123",
            ' with two spaces before ClienteCta.
            AjusteCambialudDetailRow("ReferenciaMovto") = "FAC/" & numFactura & "  ClienteCta: " & CuentaContablePaciente
            AjusteCambialudDetailRow("FechaPoliza") = FechaFactura
            AjusteCambialudDetailRow("FechaMovto") = Now
            AjusteCambialudDetailRow("FolioPoliza") = nextFolio
            AjusteCambialudDetailRow("NumPoliza") = numFactura
            AjusteCambialudDetailRow("IdCapturaContable") = 5
            AjusteCambialudDetailRow("NumMovimiento") = 2
            AjusteCambialudDetailRow("Cargo") = valorFactura
            AjusteCambialudDetailRow("Credito") = 0
            AjusteCambialudDetailRow("NumReferencia") = numFactura
            AjusteCambialudDetailRow("ReferPoliza") = ""
            AjusteCambialudDetailRow("MesProceso") = DateAndTime.Month(FechaFactura)
            AjusteCambialudDetailRow("AnioProceso") = DateAndTime.Year(FechaFactura)
            ePolizaPacientes_Dataset.HeaderTable.Rows.Add(AjusteCambialudDetailRow)

        Catch ex As Exception

            ' The exception is rethrown, so the already-added credit row is never saved, because
            ' Update is skipped.
            Throw ex
        End Try


    End Sub


End Class
