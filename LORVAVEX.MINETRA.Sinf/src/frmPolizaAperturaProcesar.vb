' Imports a table of opening-balance invoices into the accounting policy ledger as one opening
' policy. On load, the form binds the table to the grid and reads the processing month and year
' from project variables. The process button checks that every row's Mensaje cell is blank, asks
' for confirmation, and calls ImportarFacturas. That method loads the policy-capture configuration
' and the two general-configuration accounts, gets one folio for the process period, and has the
' four insert methods add ledger rows to a shared CLS_BookDataset, which is saved in one Update at
' the end. A second button runs a trial-balance report.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.WinForms.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Sinf

Public Class frmPolizaAperturaProcesar
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    ''' <summary>
    ''' Created anew by each ImportarFacturas run. The four insert methods add their rows to its
    ''' HeaderTable, so it must exist before they are called.
    ''' </summary>
    Private ePoliza_Dataset As CLS_BookDataset
    Private cxc_PolicyConfigBAL As CLS_PolizaBAL
    Private PolicyConfigInfo As CLS_PolicyConfigInfo
    ''' <summary>
    ''' Id of the "PolizaCxC" capture configuration. It is copied into IdCapturaContable on every
    ''' ledger row.
    ''' </summary>
    Private idCaptura_PolizaCxC As Int32 = 0
    Private PolicyConfigBAL As New CLS_PolicyBAL
    ''' <summary>
    ''' One folio per import run, shared by every row written in that run.
    ''' </summary>
    Private nextPolizaFolio As Integer = 0
    ''' <summary>
    ''' Supplies the income and payment accounts used by the invoice-credit and payment-debit rows.
    ''' </summary>
    Private ConfigGralInfo As CLS_GeneralConfigInfo
    ''' <summary>
    ''' MesProceso and AnioProceso are read at load and stay 0 if that read fails. They feed the
    ''' folio request and are stored on every row.
    ''' </summary>
    Private MesProceso As Integer = 0
    Private AnioProceso As Integer = 0

    ''' <summary>
    ''' ProgramName and SectionName are the lookup keys for the project variables read in the Load
    ''' handler.
    ''' </summary>
    Private Const ProgramName As String = "Polizas"
    Private Const SectionName As String = "Polizas"
    Private m_dtFacturasImportar As DataTable
    ''' <summary>
    ''' Must be set before the form loads, because Load binds it to the grid. Validation and import
    ''' read the columns Mensaje, #CuentaCliente, #Factura, Fecha Factura, Monto Factura and Saldo
    ''' Pendiente.
    ''' </summary>
    Public Property dtFacturasImportar() As DataTable
        Get
            Return m_dtFacturasImportar
        End Get
        Set(ByVal Value As DataTable)
            m_dtFacturasImportar = Value
        End Set
    End Property

    Private Sub frmPolizaAperturaProcesar_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            Me.Text = "Importación Póliza de Apertura"
            FormNameBarStaticItem.Caption = Me.Name

            ' The grid shows this same table, so the Mensaje values written during import appear
            ' in it directly.
            GridControl.DataSource = dtFacturasImportar

            Dim ProjectVariableBAL As New CLS_ProjectVariableBAL
            Dim variable As CLS_ProjectVariableInfo
            variable = ProjectVariableBAL.GetProjectVariable(ProgramName, SectionName, "MesProceso")
            MesProceso = CInt(variable.NumeroValue)
            variable = ProjectVariableBAL.GetProjectVariable(ProgramName, SectionName, "AnioProceso")
            AnioProceso = CInt(variable.NumeroValue)

        Catch ex As Exception
            MessageBox.Show("frmClientesCtaAltaAutomatica_Load: " & ex.Message)
        End Try
    End Sub

    Private Sub btnAceptar_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnProcess.ItemClick
        Try
            ' A missing or empty table stops here, before validation or any database work.
            If Not (dtFacturasImportar Is Nothing) AndAlso dtFacturasImportar.Rows.Count > 0 Then
                ' A single non-blank Mensaje cell blocks the whole import. No partial import is
                ' possible.
                If ValidaImportacion() Then

                    If MessageBox.Show("Se va a realizar la Importación de las siguientes Facturas; a una Póliza de Apertura del Sistema CxC. ¿Desea continuar?.", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        ' ImportarFacturas shows its own message on each failure path, so a False
                        ' result adds nothing here.
                        If ImportarFacturas() Then
                            MessageBox.Show("Proceso terminado, favor de ver la columna de Mensaje para ver las acciones realizadas.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If

                    Else
                        MessageBox.Show("Proceso fué Cancelado, no se grabó información.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                Else
                    MessageBox.Show("La columna de Mensajes debe estar vacía para poder Importar las Facturas, favor de corregir el Archivo De Excel origen.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Else
                MessageBox.Show("No existen Facturas a Importar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As System.Exception
            MessageBox.Show("btnAceptar_ItemClick:" & ex.Message)
        End Try
    End Sub

    Private Function ValidaImportacion() As Boolean
        Try
            Dim result As Boolean = True

            ' Stops at the first row whose Mensaje is not blank after trimming.
            For Each row As DataRow In dtFacturasImportar.Rows
                If row("Mensaje").ToString().Trim().Trim() <> "" Then
                    result = False
                    Exit For
                End If
            Next row

            Return result
        Catch ex As Exception
            MessageBox.Show("ValidaImportacion:" & ex.Message)
        End Try
        ' Reached only after an exception, so a failed check counts as invalid.
        Return False
    End Function


    Private Function ImportarFacturas() As Boolean
        Try
            PolicyConfigInfo = New CLS_PolicyConfigInfo
            cxc_PolicyConfigBAL = New CLS_PolizaBAL
            ' A missing configuration aborts before the folio is requested or any row is built.
            PolicyConfigInfo = cxc_PolicyConfigBAL.GetCapturaPolizaCxC_CxP("PolizaCxC")

            If PolicyConfigInfo Is Nothing Then
                MessageBox.Show("No está configurada la Pantalla de Pólizas clave: 'PolizaCxC'. No se grabó la información.")
                Return False
            End If
            idCaptura_PolizaCxC = PolicyConfigInfo.Id

            Dim cls_ConfigGralBAL As New CLS_ConfigGralBAL
            ConfigGralInfo = cls_ConfigGralBAL.GetEntityObject()

            ' Both accounts are checked before the folio is requested, so a missing account leaves
            ' the dataset untouched.
            If ConfigGralInfo.CveCtaPagoPolizaApertura = "" Then
                MessageBox.Show("No está configurada la Cuenta 'CveCtaPagoPolizaApertura' en ConfigGral. No se grabó la información.")
                Return False
            End If

            If ConfigGralInfo.CveCtaIngresoPolizaApertura = "" Then
                MessageBox.Show("No está configurada la Cuenta 'CveCtaIngresoPolizaApertura' en ConfigGral. No se grabó la información.")
                Return False
            End If


            Dim importaPolizaBAL As New CLS_ImportaPolizaBAL
            ' Requested once per run for the process period, not once per invoice.
            nextPolizaFolio = importaPolizaBAL.obtenSiguienteFolioPoliza(AnioProceso, MesProceso, 0)

            ePoliza_Dataset = New CLS_BookDataset("ePoliza", "num_doc > 0")
            ' Each invoice adds four rows under the same folio. For Monto Factura 1000 and Saldo
            ' Pendiente 400: customer debit 1000, income credit 1000, payment-account debit 600,
            ' customer credit 600. The customer account nets to 400, the pending balance.
            For Each rowFactura As DataRow In dtFacturasImportar.Rows

                insertaFactura_Cargo(rowFactura)
                insertaFactura_Abono(rowFactura)

                insertaPago_Cargo(rowFactura)
                insertaPago_Abono(rowFactura)

                ' Set before Update runs, while the rows exist only in the in-memory dataset.
                rowFactura("Mensaje") = "Ok <Importada Ok>"
            Next rowFactura
            ' All rows are written in this one Update. If insertaFactura_Cargo or
            ' insertaPago_Cargo rethrows, control jumps to the Catch and this line is not reached.
            ePoliza_Dataset.Update()
            ' Disabling the button stops a second run from the same form from posting the invoices
            ' again.
            btnProcess.Enabled = False

            Return True
        Catch ex As Exception
            MessageBox.Show("ImportarFacturas:" & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Movement 1 of the invoice pair: debits the customer account for the full invoice amount and
    ''' references the invoice with type "F". Errors are shown and rethrown, which ends the whole
    ''' import.
    ''' </summary>
    Private Sub insertaFactura_Cargo(ByVal rowFactura As DataRow)
        Try
            Dim rowPoliza As DataRow = Nothing

            rowPoliza = ePoliza_Dataset.HeaderTable.NewRow

            rowPoliza("CveBusqueda1") = "APE"
            rowPoliza("CveBusqueda2") = "APE"

            rowPoliza("Estatus") = "P"

            rowPoliza("CveCtaContable") = rowFactura("#CuentaCliente")

            rowPoliza("CveDepartamento") = "50"

            rowPoliza("EstatusDet") = 0

            ' For invoice 123 and account 1105, this gives "FACTURA/123 #Cuenta Cliente: 1105".
            rowPoliza("ReferenciaMovto") = "FACTURA/" & rowFactura("#Factura") & " #Cuenta Cliente: " & rowFactura("#CuentaCliente")

            rowPoliza("FechaPoliza") = Now
            rowPoliza("FechaMovto") = Now
            rowPoliza("FechaDocumento") = rowFactura("Fecha Factura")
            ' Every row of the run shares nextPolizaFolio. NumMovimiento 1 or 2 separates the
            ' halves of each pair.
            rowPoliza("FolioPoliza") = nextPolizaFolio

            rowPoliza("NumPoliza") = 0

            rowPoliza("IdCapturaContable") = idCaptura_PolizaCxC

            rowPoliza("NumMovimiento") = 1

            rowPoliza("Cargo") = rowFactura("Monto Factura")

            rowPoliza("Credito") = 0

            rowPoliza("NumReferencia") = rowFactura("#Factura")

            rowPoliza("TipoMovimiento") = "F"

            rowPoliza("ReferPoliza") = "PÓLIZA DE APERTURA"

            rowPoliza("MesProceso") = MesProceso
            rowPoliza("AnioProceso") = AnioProceso

            ' The stored period is the process period, the same one used to get the folio.
            rowPoliza("MesProceso") = MesProceso
            rowPoliza("AnioProceso") = AnioProceso

            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)


        Catch ex As Exception
            MessageBox.Show("insertaFactura_Cargo:" & ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Movement 2 of the invoice pair: credits the configured income account for the full amount.
    ''' It sets no NumReferencia, TipoMovimiento or FechaDocumento. Errors are shown but not
    ''' rethrown, so the loop moves on to the next step.
    ''' </summary>
    Private Sub insertaFactura_Abono(ByVal rowFactura As DataRow)
        Try
            Dim rowPoliza As DataRow = Nothing

            rowPoliza = ePoliza_Dataset.HeaderTable.NewRow

            rowPoliza("CveBusqueda1") = "APE"
            rowPoliza("CveBusqueda2") = "APE"

            rowPoliza("Estatus") = "P"

            rowPoliza("CveCtaContable") = ConfigGralInfo.CveCtaIngresoPolizaApertura

            rowPoliza("CveDepartamento") = "1"

            rowPoliza("EstatusDet") = 0

            rowPoliza("ReferenciaMovto") = "FACTURA/" & rowFactura("#Factura") & " #Cuenta Cliente: " & rowFactura("#CuentaCliente")

            rowPoliza("FechaPoliza") = Now
            rowPoliza("FechaMovto") = Now
            rowPoliza("FolioPoliza") = nextPolizaFolio

            rowPoliza("NumPoliza") = 0

            rowPoliza("IdCapturaContable") = idCaptura_PolizaCxC

            rowPoliza("NumMovimiento") = 2

            rowPoliza("Cargo") = 0

            rowPoliza("Credito") = rowFactura("Monto Factura")

            rowPoliza("NumReferencia") = 0

            rowPoliza("ReferPoliza") = "PÓLIZA DE APERTURA"

            rowPoliza("MesProceso") = MesProceso
            rowPoliza("AnioProceso") = AnioProceso

            rowPoliza("MesProceso") = MesProceso
            rowPoliza("AnioProceso") = AnioProceso

            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)


        Catch ex As Exception
            MessageBox.Show("insertaFactura_Abono:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Movement 1 of the payment pair: debits the configured payment account for the part of the
    ''' invoice already paid. Errors are rethrown, like in insertaFactura_Cargo.
    ''' </summary>
    Private Sub insertaPago_Cargo(ByVal rowFactura As DataRow)
        Try
            Dim rowPoliza As DataRow = Nothing

            rowPoliza = ePoliza_Dataset.HeaderTable.NewRow

            rowPoliza("CveBusqueda1") = "APE"
            rowPoliza("CveBusqueda2") = "APE"

            rowPoliza("Estatus") = "P"

            rowPoliza("CveCtaContable") = ConfigGralInfo.CveCtaPagoPolizaApertura

            rowPoliza("CveDepartamento") = "50"

            rowPoliza("EstatusDet") = 0

            rowPoliza("ReferenciaMovto") = "PAGO A FACTURA/" & rowFactura("#Factura") & " #Cuenta Cliente: " & rowFactura("#CuentaCliente")

            rowPoliza("FechaPoliza") = Now
            rowPoliza("FechaMovto") = Now
            rowPoliza("FechaDocumento") = rowFactura("Fecha Factura")
            rowPoliza("FolioPoliza") = nextPolizaFolio

            rowPoliza("NumPoliza") = 0

            rowPoliza("IdCapturaContable") = idCaptura_PolizaCxC

            rowPoliza("NumMovimiento") = 1

            ' Paid part is the invoice amount minus the pending balance. For example, 1000 − 400 =
            ' 600. A fully pending invoice gives 0.
            rowPoliza("Cargo") = rowFactura("Monto Factura") - rowFactura("Saldo Pendiente")

            rowPoliza("Credito") = 0

            rowPoliza("NumReferencia") = 0


            rowPoliza("ReferPoliza") = "PÓLIZA DE APERTURA"

            rowPoliza("MesProceso") = MesProceso
            rowPoliza("AnioProceso") = AnioProceso

            rowPoliza("MesProceso") = MesProceso
            rowPoliza("AnioProceso") = AnioProceso

            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)


        Catch ex As Exception
            MessageBox.Show("insertaPago_Cargo:" & ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Movement 2 of the payment pair: credits the customer account and references the invoice with
    ''' type "P". Errors are shown but not rethrown.
    ''' </summary>
    Private Sub insertaPago_Abono(ByVal rowFactura As DataRow)
        Try
            Dim rowPoliza As DataRow = Nothing

            rowPoliza = ePoliza_Dataset.HeaderTable.NewRow

            rowPoliza("CveBusqueda1") = "APE"
            rowPoliza("CveBusqueda2") = "APE"

            rowPoliza("Estatus") = "P"

            rowPoliza("CveCtaContable") = rowFactura("#CuentaCliente")

            rowPoliza("CveDepartamento") = "1"

            rowPoliza("EstatusDet") = 0

            rowPoliza("ReferenciaMovto") = "PAGO A FACTURA/" & rowFactura("#Factura") & " #Cuenta Cliente: " & rowFactura("#CuentaCliente")

            rowPoliza("FechaPoliza") = Now
            rowPoliza("FechaMovto") = Now
            rowPoliza("FolioPoliza") = nextPolizaFolio

            rowPoliza("NumPoliza") = 0

            rowPoliza("IdCapturaContable") = idCaptura_PolizaCxC

            rowPoliza("NumMovimiento") = 2

            rowPoliza("Cargo") = 0

            ' Uses the same difference as the debit in insertaPago_Cargo, so the payment pair
            ' balances.
            rowPoliza("Credito") = rowFactura("Monto Factura") - rowFactura("Saldo Pendiente")

            rowPoliza("NumReferencia") = rowFactura("#Factura")

            rowPoliza("TipoMovimiento") = "P"

            rowPoliza("ReferPoliza") = "PÓLIZA DE APERTURA"

            rowPoliza("MesProceso") = MesProceso
            rowPoliza("AnioProceso") = AnioProceso

            rowPoliza("MesProceso") = MesProceso
            rowPoliza("AnioProceso") = AnioProceso

            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)

        Catch ex As Exception
            MessageBox.Show("insertaPago_Abono:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the report by its key and runs it with a month and a year taken from the system
    ''' clock, not from MesProceso or AnioProceso.
    ''' </summary>
    Private Sub btnBalanzaComprobacion_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnBalanzaComprobacion.ItemClick
        Try
            Dim report As CLS_ReportInfo = Nothing
            Dim reportBAL As New CLS_ReportBAL
            report = reportBAL.GetReport("cxcBalanzaDeComprobacion")
            Dim paramsIn As New ArrayList
            ' The report takes the current month and year.
            paramsIn.Add(Month(Now))
            paramsIn.Add(Year(Now))
            Dim clsReport As New CLS_Report
            ' The parameter order is month first, then year, as added above.
            clsReport.PerformReport(report.Id, paramsIn, 0)
        Catch ex As Exception
            MessageBox.Show("btnBalanzaComprobacion_ItemClick: " & ex.Message)
        End Try
    End Sub
End Class
