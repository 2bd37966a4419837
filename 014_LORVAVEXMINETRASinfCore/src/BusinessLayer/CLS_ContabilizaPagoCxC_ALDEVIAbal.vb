' Records customer payments on receivable invoices as journal movement rows in the ePoliza book.
' It also offers queries for invoices that still carry a balance or already appear in vouchers.
' Both posting functions load the capture id and the process period, check the voucher date
' against that period, reserve a folio and then call the Inserta* helpers. All helpers append to
' the shared ePoliza_Dataset and stamp each row with the shared nextFolio, fechaPoliza_,
' MesProceso and AnioProceso. A row's department, service and income account come from invoice and
' product lookups that write into public fields, with fixed tables keyed by invoice series as
' fallback. Rows are saved only by the Update at the end of a posting function; the auxiliary
' method only appends, so its caller must save.
Imports LORVAVEX.MINETRA.Data.SqlClient
Imports LORVAVEX.PROCNASA
Imports System.Environment
Imports System.Math
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf

Namespace BusinessLayer

''' <summary>
''' All posting state lives in instance fields that each entry point overwrites. The Inserta*
''' helpers read these fields rather than taking them as parameters, so they only produce valid rows
''' after an entry point has set them.
''' </summary>
Public Class CLS_ContabilizaPagoCxC_ALDEVIAbal
    ''' <summary>
    ''' Passed to the BAL objects created here (project variables, general configuration, book
    ''' dataset, folio import). The SQL lookups use GLOBAL.CONFIG.SystemConnectionString instead, so
    ''' changing this property does not redirect those queries.
    ''' </summary>
    Public Property ConnectionString As String
    ''' <summary>
    ''' Capture id set by the caller. ContabilizaPagoCxC_ALDEVIA uses it only to reserve the payment
    ''' folio; the rows themselves carry idCaptura_PolizaCxC.
    ''' </summary>
    Public Property idCapturaContable As Integer
    ''' <summary>
    ''' Buffer of new ePoliza rows shared by every Inserta* helper. Each entry point replaces it
    ''' before adding rows; the auxiliary method adopts the caller's dataset instead.
    ''' </summary>
    Private ePoliza_Dataset As CLS_BookDataset
    ''' <summary>
    ''' Capture id for receivable vouchers, written into IdCapturaContable of each row. It keeps its
    ''' previous value, 0 on a fresh instance, when obtenIdCapturaDePoliza finds no configuration.
    ''' </summary>
    Private idCaptura_PolizaCxC As Integer = 0
    ''' <summary>
    ''' Folio stamped into FolioPoliza of every row added. It is set before the helpers run and is
    ''' returned by the posting functions.
    ''' </summary>
    Private nextFolio As Integer = 0
    ''' <summary>
    ''' Defaults to the current month and year. cargaVariableGlobales replaces it before validation;
    ''' validaMesAnioProceso compares against it, and every row stores it.
    ''' </summary>
    Private MesProceso As Integer = Now.Month
    Private AnioProceso As Integer = Now.Year
    Private Const ProgramName As String = "Polizas"
    Private Const SectionName As String = "Polizas"
    ''' <summary>
    ''' Voucher date written into FechaPoliza of every row, while FechaMovto always gets Now.
    ''' </summary>
    Private fechaPoliza_ As Date

    ''' <summary>
    ''' Filled by obtenInfoFACTURA from the invoice header (Departamento and Observaciones3) and
    ''' read right after each call. Every call clears them first, so an invoice that is not found
    ''' leaves empty strings.
    ''' </summary>
    Public _DepartamentoFactura As String = ""
    Public _ServicioFactura As String = ""

    ''' <summary>
    ''' Filled by ObtenInfo_eProductCOPA for the product key of the current invoice line and cleared
    ''' on each call.
    ''' </summary>
    Public _CveCtaContableIngresos As String = ""
    Public _CveDepartamentoIngresos As String = ""

    ''' <summary>
    ''' Invoice TotalAPagar from obtenInfoFACTURA, used as the divisor when a payment is split
    ''' across invoice lines. Reset to 0 on each call.
    ''' </summary>
    Public _TotalAPagar As Double = 0

    Public Sub New()
        ' The global connection string is copied only when configuration exists and is non-empty;
        ' otherwise ConnectionString stays Nothing until the caller sets it.
        If GLOBAL.CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(GLOBAL.CONFIG.SystemConnectionString) Then
            Me.ConnectionString = GLOBAL.CONFIG.SystemConnectionString.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Loads process month and year from the project variables under program and section "Polizas".
    ''' It must run before validaMesAnioProceso and before any row is built, because both read
    ''' MesProceso and AnioProceso.
    ''' </summary>
    Private Sub cargaVariableGlobales()
        Try
            Dim lnb_ConfigVariable As New CLS_ProjectVariableBAL() With {.ConnectionString = Me.ConnectionString}
            Dim entProjectVariables_ As CLS_ProjectVariableInfo
            entProjectVariables_ = lnb_ConfigVariable.GetProjectVariable(ProgramName, SectionName, "MesProceso")
            MesProceso = entProjectVariables_.NumeroValue
            entProjectVariables_ = lnb_ConfigVariable.GetProjectVariable(ProgramName, SectionName, "AnioProceso")
            AnioProceso = entProjectVariables_.NumeroValue
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns the ePoliza movements of one customer account whose invoice still has a pending
    ''' balance. The key column joins series and number as text, so series "A" with number 15 gives
    ''' "A15". FechaDcto shows the document date for charges and the voucher date otherwise, in SQL
    ''' Server style 106. The balance comes per row from the database function
    ''' FNT_SEMAFOROSALDOCXCFACTURA, given the account and reference number.
    ''' </summary>
    Public Function GetFacturasPorCobrar_NoSaldadas(ByVal cxcCuentaCliente As String) As DataTable
        Try
            Dim strSQL As String = ""
            strSQL = "SELECT isnull(ltrim(SerieReferencia),'') + ltrim(str(numReferencia)) as numReferencia, Cargo, Credito,"
            strSQL &= " CASE WHEN Cargo > 0 THEN convert(varchar,FechaDocumento,106) ELSE convert(varchar,FechaPoliza,106) END AS FechaDcto,"

            strSQL &= " ReferenciaMovto, CveCtaContable, NumPoliza, FechaDocumento,"
            strSQL &= " DBO.FNT_SEMAFOROSALDOCXCFACTURA(CVECTACONTABLE, NumReferencia) AS SALDO_PENDIENTE"
            strSQL &= " FROM ePoliza"
            ' Single quotes in the account are doubled so the value stays inside the SQL literal.
            strSQL &= " WHERE(CveCtaContable = '" & Replace(cxcCuentaCliente, "'", "''") & "')"
            strSQL &= " And num_Doc > 0"
            strSQL &= " Order by numReferencia"
            Dim dtRes As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSQL, GLOBAL.CONFIG.SystemConnectionString)

            ' Clone copies only the schema, so the result keeps the same columns even when no row
            ' qualifies.
            Dim dtCxCSaldosPendientes As DataTable = dtRes.Clone
            ' Keeps rows whose pending balance lies outside the range -1 to 1: 0.75 and -1 are
            ' dropped, while 1.01 and -40 are kept. The sort is on the text key, so "A10" comes
            ' before "A9".
            Dim rows As DataRow() = dtRes.Select("SALDO_PENDIENTE > 1 OR SALDO_PENDIENTE < -1", "numReferencia")

            If rows IsNot Nothing AndAlso rows.Count > 0 Then
                For Each row As DataRow In rows
                    dtCxCSaldosPendientes.ImportRow(row)
                Next
            End If

            Return dtCxCSaldosPendientes
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Posts one payment covering one or more invoices. The first row of eFacturasPagar_DataSet
    ''' supplies the payment's own number and series. Every row supplies an invoice to credit, with
    ''' its Credito, UUIDxml and CveCtaContable. Each invoice's credit is spread across its lines,
    ''' charging the pending-collection account and crediting each line's income account, and an
    ''' auxiliary entry is added for the same invoice. EsCancelacion moves positive amounts to the
    ''' opposite side in every helper.
    ''' </summary>
    Public Function ContabilizaPagoCxC_ALDEVIA(ByVal CveCtaCliente As String,
                                               ByVal MontoPagoTotal As Double,
                                               ByVal CveCtaBanco As String,
                                               ByVal FechaPoliza As Date,
                                               eFacturasPagar_DataSet As CLS_BookDataset,
                                               Optional EsCancelacion As Boolean = False) As Integer
        Try
            ' Capture id and period must be loaded before validation, because the check compares
            ' the date with the loaded period.
            Me.obtenIdCapturaDePoliza()
            cargaVariableGlobales()
            ' With a process month of 4 and a FechaPoliza in month 5, the message comes back and
            ' the posting stops before any row is built.
            Dim cadenaError As String = validaMesAnioProceso(FechaPoliza)
            If cadenaError <> "" Then
                Throw New Exception(cadenaError)
            End If
            Me.fechaPoliza_ = FechaPoliza
            Dim configGral_BAL As New CLS_ConfigGralBAL With {.ConnectionString = Me.ConnectionString}
            Dim GeneralConfig As CLS_GeneralConfigInfo
            GeneralConfig = configGral_BAL.GetEntityObject()

            ' The filter 1 > 2 holds for no row, so the dataset is used only to collect the rows
            ' added below.
            ePoliza_Dataset = New CLS_BookDataset("ePoliza", "1 > 2", "", ConnectionString)
            Dim impPoliza As New CLS_ImportaPolizaBAL With {.ConnectionString = Me.ConnectionString}
            ' The folio is reserved for the date's year and month under the caller's
            ' idCapturaContable. A result of 0 aborts before anything is added.
            nextFolio = impPoliza.obtenSiguienteFolioPoliza(Year(FechaPoliza), Month(FechaPoliza), Me.idCapturaContable)
            If nextFolio = 0 Then
                Throw New Exception("No se pudo obtener siguiente Folio de Póliza a utilizar")
            End If
            Dim Pago_NumFactura As Integer
            Dim Pago_SerieReferencia As String

            ' Rows(0) needs at least one invoice row; an empty table raises an index error here.
            ' This row's number and series label the bank row and become NumPoliza of the customer
            ' credits.
            Pago_NumFactura = eFacturasPagar_DataSet.HeaderTable.Rows(0).Item("NumReferencia")
            Pago_SerieReferencia = eFacturasPagar_DataSet.HeaderTable.Rows(0).Item("SerieReferencia").ToString().Trim()

            ' Fills _DepartamentoFactura and _ServicioFactura for the first invoice; the returned
            ' detail is not needed for the bank row.
            obtenInfoFACTURA(Pago_SerieReferencia, Pago_NumFactura)

            ' The invoice's operating department is mapped through dbENC217. If that gives
            ' nothing, a fixed department by series is used; a blank or "." service likewise falls
            ' back to a fixed code by series.
            Dim Depto As String = ObtenDeptoContableCOPA(_DepartamentoFactura)
            If Depto.ToString().Trim() = "" Then
                Depto = ObtenDeptoVacioCOPA(Pago_SerieReferencia)
            End If
            Dim Servicio As String = _ServicioFactura

            If Servicio.ToString().Trim() = "" Or Servicio.ToString().Trim() = "." Then
                Servicio = ObtenServicioVacioCOPA(Pago_SerieReferencia)
            End If

            'Pasaremos a insertar los cargos-creditos segun la factura(s) y tijeretas que tenga el pago

            '0.- Insertar el cargo a la CTA BANCO
            InsertaPagoFacturaCxC_CargoBANCO(CveCtaBanco, MontoPagoTotal, Pago_NumFactura,
                                             Pago_SerieReferencia, Depto, Servicio, EsCancelacion)

            ' Serie, NumFactura and Credito are rebound for each invoice row in the loop below.
            Dim Serie As String = ""
            Dim NumFactura As Integer = 0
            Dim Credito As Double

            'Buscaremos los datos necesarios para hacer la polizapuente  (Cargos)
            '2.- Hacer los Creditos a cada factura cxc
            Dim folioPago As Integer = nextFolio
            ' Copies of the folio and date reserved for the payment. They keep every customer,
            ' pending-collection and income row of all invoices on the payment's voucher.
            Dim fechaPago As Date = fechaPoliza_
            ' Rows are read late bound, so the header table of eFacturasPagar_DataSet must have
            ' NumReferencia, Credito, SerieReferencia, UUIDxml and CveCtaContable.
            For Each dtrCreditosFacturas As Object In eFacturasPagar_DataSet.HeaderTable.Rows
                nextFolio = folioPago
                fechaPoliza_ = fechaPago
                ' A DBNull NumReferencia or Credito fails conversion to Integer or Double here and
                ' aborts the payment.
                NumFactura = dtrCreditosFacturas("NumReferencia")
                Credito = dtrCreditosFacturas("Credito")

                Serie = dtrCreditosFacturas("SerieReferencia").ToString().Trim()

                ' Refreshes the shared invoice fields for this invoice, so its customer credit
                ' gets its own department and service rather than those of the first invoice.
                obtenInfoFACTURA(Serie, NumFactura)

                Depto = ObtenDeptoContableCOPA(_DepartamentoFactura)
                If Depto.ToString().Trim() = "" Then
                    Depto = ObtenDeptoVacioCOPA(Serie)
                End If
                Servicio = _ServicioFactura

                If Servicio.ToString().Trim() = "" Or Servicio.ToString().Trim() = "." Then
                    Servicio = ObtenServicioVacioCOPA(Serie)
                End If

                ' Credits the invoice's own ledger account, taken from its CveCtaContable, by the
                ' invoice's share of the payment. A negative Credito goes to the debit side
                ' instead.
                InsertaPagoFacturaCxC_CreditoCLIENTE(dtrCreditosFacturas("UUIDxml"), dtrCreditosFacturas("CveCtaContable").ToString().Trim(),
                                                     NumFactura, Credito, Pago_NumFactura, Serie, Depto, Servicio, EsCancelacion)

                ' The pending-collection account comes from the configuration book; if it is
                ' missing, the exception stops the whole payment.
                Dim cveCtaFctpendientescobro = ObtenCtaFctPendCobroCOPA()
                ' Called again to get the detail lines. It also resets and reloads _TotalAPagar,
                ' which the split below needs.
                Dim dtDetFact = obtenInfoFACTURA(Serie, NumFactura)

                'ITEM EN EL al DETALLE DE LA FACTURA, CONCEPTOS ASOCIADOS A UN COD PROD SAT
                If dtDetFact IsNot Nothing AndAlso dtDetFact.Rows.Count > 0 Then
                    ' This is the share of the invoice being paid. A Credito of 250 on a
                    ' TotalAPagar of 1000 gives 0.25, so a line with Importe 400 adds 100 to each
                    ' of the two rows below.
                    Dim porcDiv As Double = Credito / _TotalAPagar
                    ' Each detail line gets its own pair of rows, so an invoice with three lines
                    ' adds six rows to the voucher.
                    For Each row In dtDetFact.Rows

                        ' A null line amount becomes 0 and still produces a pair of zero rows for
                        ' that line.
                        Dim itemLineAmount As Decimal = If(IsDBNull(row("Importe")), 0, row("Importe") * porcDiv)
                        Dim CveConceptoServ As String = row("ClaveProducto").ToString().Trim()
                        ' Loads the product's income account into _CveCtaContableIngresos. The
                        ' department comes from the product's Departamento column through a
                        ' separate query.
                        ObtenInfo_eProductCOPA(CveConceptoServ)
                        ' The product key replaces the invoice service, so each line's rows carry
                        ' their own service code.
                        Servicio = CveConceptoServ
                        Depto = ObtenDepartamento_eProductCOPA(CveConceptoServ)
                        Dim CtaIngresosidx As String = _CveCtaContableIngresos
                        If Depto.ToString().Trim() = "" Then
                            Depto = ObtenDeptoVacioCOPA(Serie)
                        End If
                        If Servicio.ToString().Trim() = "" Or Servicio.ToString().Trim() = "." Then
                            Servicio = ObtenServicioVacioCOPA(Serie)
                        End If
                        If CtaIngresosidx.ToString().Trim() = "" Then
                            CtaIngresosidx = ObtenCtaIngresosVacioCOPA(Serie)
                        End If
                        ' The pending-collection account is charged and the income account
                        ' credited with the same amount, so each line adds a balanced pair. The
                        ' pair gets Estatus "P" and search keys "PAGO", or "CAN" when cancelling.
                        InsertaPagoFacturaCxC_CargoFACTURASPDTESCOBRO(cveCtaFctpendientescobro,
                                                                      NumFactura, itemLineAmount, Pago_NumFactura, Serie, Depto, Servicio, EsCancelacion)
                        If CtaIngresosidx.ToString().Trim() = "" Then
                            CtaIngresosidx = ObtenCtaIngresosVacioCOPA(Serie)
                        End If
                        InsertaPagoFacturaCxC_CreditoINGRESOCUOTAS(CtaIngresosidx, NumFactura, itemLineAmount, Pago_NumFactura, Serie, Depto, Servicio, EsCancelacion)

                    Next


                    '->GENERAR AQUI POLIZA DEL PAGO DE LA FCT POR PAGAR
                    Dim nextFolioPxP As Integer = 0
                    ' The auxiliary folio is reserved for the restored payment date under the
                    ' receivable capture id, not under idCapturaContable.
                    nextFolioPxP = impPoliza.obtenSiguienteFolioPoliza(Year(fechaPoliza_), Month(fechaPoliza_), idCaptura_PolizaCxC)
                    ' This call reassigns ePoliza_Dataset, nextFolio and fechaPoliza_ (to Now) and
                    ' reloads the process period. The payment's folio and date are put back at the
                    ' start of each pass, so only the folio returned at the end carries its value.
                    ' The date passed here is not checked against the process period.
                    ContabilizaPFCxC_ALDEVIAPOLIZA_AUX(ePoliza_Dataset, Now, nextFolioPxP, dtrCreditosFacturas, "P", EsCancelacion)

                Else
                    ' An invoice without detail lines aborts the whole payment. Rows already
                    ' buffered for earlier invoices are not saved, because Update is never
                    ' reached.
                    Throw New Exception("Factura no tiene productos")
                End If

            Next

            ' Writes all buffered rows in one call: the bank row, customer credits, line pairs and
            ' the auxiliary rows.
            ePoliza_Dataset.Update()
            Return nextFolio
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds the auxiliary rows for one invoice into the given dataset without saving them, so the
    ''' caller must call Update. It reads series, number, amount and customer name from whichever of
    ''' several alternative columns rowFactura has. This lets it accept rows shaped like an invoice
    ''' header, a payment row or a voucher row. Each invoice line yields a pending-collection row
    ''' and an income row whose sides depend on Estatus.
    ''' </summary>
    Public Sub ContabilizaPFCxC_ALDEVIAPOLIZA_AUX(ePoliza_DatasetPxP As CLS_BookDataset, FechaPoliza As Date, nextFolioPxP As Integer, rowFactura As DataRow, Estatus As String, EsCancelacion As Boolean, Optional frmGenPoliza As Boolean = False)
        Try
            ' The helpers write into ePoliza_Dataset and stamp nextFolio, so both must be set
            ' before any row is built; this way the caller's dataset receives the rows.
            ePoliza_Dataset = ePoliza_DatasetPxP
            nextFolio = nextFolioPxP
            Me.obtenIdCapturaDePoliza()
            cargaVariableGlobales()
            Me.fechaPoliza_ = FechaPoliza
            Dim configGral_BAL As New CLS_ConfigGralBAL With {.ConnectionString = Me.ConnectionString}
            Dim GeneralConfig As CLS_GeneralConfigInfo
            GeneralConfig = configGral_BAL.GetEntityObject()
            Dim Pago_SerieReferencia As String = String.Empty
            Dim Pago_NumFactura As Integer
            Dim Credito As Double = 0
            Dim ReceptorName As String = String.Empty
            If rowFactura IsNot Nothing Then
                ' Series is taken from FolioSeries, then FolioSerie, then SerieReferencia, else
                ' empty; a DBNull value moves on to the next column. The value is not trimmed, so
                ' the fixed fallback tables only match an exact series.
                Pago_SerieReferencia = If((rowFactura.Table.Columns.Contains("FolioSeries") AndAlso Not IsDBNull(rowFactura.Item("FolioSeries"))),
                                        rowFactura.Item("FolioSeries"), If((rowFactura.Table.Columns.Contains("FolioSerie") AndAlso Not IsDBNull(rowFactura.Item("FolioSerie"))),
                                        rowFactura.Item("FolioSerie"), If((rowFactura.Table.Columns.Contains("SerieReferencia") AndAlso Not IsDBNull(rowFactura.Item("SerieReferencia"))),
                                        rowFactura.Item("SerieReferencia"), "")))
                ' Number is taken from FolioNumber, then NumReferencia. If neither has a value,
                ' the empty-string fallback cannot convert to Integer and the assignment throws.
                Pago_NumFactura = If((rowFactura.Table.Columns.Contains("FolioNumber") AndAlso Not IsDBNull(rowFactura.Item("FolioNumber"))),
                                        rowFactura.Item("FolioNumber"), If((rowFactura.Table.Columns.Contains("NumReferencia") AndAlso Not IsDBNull(rowFactura.Item("NumReferencia"))),
                                        rowFactura.Item("NumReferencia"), ""))
                ' Amount order: Saldo, then TotalAPagar, then Cargo, else Credito, else Abono.
                Credito = If((rowFactura.Table.Columns.Contains("Saldo") AndAlso Not IsDBNull(rowFactura.Item("Saldo"))),
                                        rowFactura.Item("Saldo"), If((rowFactura.Table.Columns.Contains("TotalAPagar") AndAlso Not IsDBNull(rowFactura.Item("TotalAPagar"))),
                                        rowFactura.Item("TotalAPagar"), If((rowFactura.Table.Columns.Contains("Cargo") Or rowFactura.Table.Columns.Contains("Abono")),
                                        If((rowFactura.Table.Columns.Contains("Cargo") AndAlso Not IsDBNull(rowFactura.Item("Cargo"))), rowFactura.Item("Cargo"),
                                        If((rowFactura.Table.Columns.Contains("Credito") AndAlso Not IsDBNull(rowFactura.Item("Credito"))), rowFactura.Item("Credito"), If(rowFactura.Table.Columns.Contains("Abono"), rowFactura.Item("Abono"), ""))), "")))
                ' Customer name for the reference text is taken from ReceptorName, then
                ' ReferPoliza, then NombreComercial, else empty.
                ReceptorName = If((rowFactura.Table.Columns.Contains("ReceptorName") AndAlso Not IsDBNull(rowFactura.Item("ReceptorName"))),
                                        rowFactura.Item("ReceptorName"), If((rowFactura.Table.Columns.Contains("ReferPoliza") AndAlso Not IsDBNull(rowFactura.Item("ReferPoliza"))),
                                        rowFactura.Item("ReferPoliza"), If((rowFactura.Table.Columns.Contains("NombreComercial") AndAlso Not IsDBNull(rowFactura.Item("NombreComercial"))),
                                        If((rowFactura.Table.Columns.Contains("NombreComercial") AndAlso Not IsDBNull(rowFactura.Item("NombreComercial"))),
                                        rowFactura.Item("NombreComercial"), rowFactura.Item("RazonSocial")), "")))
            End If

            'Buscaremos los datos necesarios para hacer la polizapuente  (Cargos)
            '2.- Hacer los Creditos a cada factura cxc

            obtenInfoFACTURA(Pago_SerieReferencia, Pago_NumFactura)

            ' Department and service are resolved as in the payment posting, with fallbacks by
            ' series. Inside the line loop, product values replace them.
            Dim Depto As String = ObtenDeptoContableCOPA(_DepartamentoFactura)
            If Depto.ToString().Trim() = "" Then
                Depto = ObtenDeptoVacioCOPA(Pago_SerieReferencia)
            End If
            Dim Servicio As String = _ServicioFactura

            If Servicio.ToString().Trim() = "" Or Servicio.ToString().Trim() = "." Then
                Servicio = ObtenServicioVacioCOPA(Pago_SerieReferencia)
            End If

            Dim NumFactura As Integer
            Dim idcxccliente As Double

            ' The invoice number fills both NumReferencia and NumPoliza of the auxiliary rows, and
            ' idcxccliente holds the amount to spread.
            NumFactura = Pago_NumFactura
            idcxccliente = Credito

            obtenInfoFACTURA(Pago_SerieReferencia, Pago_NumFactura)

            Depto = ObtenDeptoContableCOPA(_DepartamentoFactura)
            If Depto.ToString().Trim() = "" Then
                Depto = ObtenDeptoVacioCOPA(Pago_SerieReferencia)
            End If
            Servicio = _ServicioFactura

            If Servicio.ToString().Trim() = "" Or Servicio.ToString().Trim() = "." Then
                Servicio = ObtenServicioVacioCOPA(Pago_SerieReferencia)
            End If

            Dim cveCtaFctpendientescobro = ObtenCtaFctPendCobroCOPA()
            ' Returns Nothing when the series has no folio configuration. When the invoice header
            ' is missing it returns an empty table, because NumDoc stays 0 and the detail query
            ' asks for num_Doc = 0 together with num_doc > 0. Both cases end in the no-products
            ' exception.
            Dim dtDetFact = obtenInfoFACTURA(Pago_SerieReferencia, NumFactura)

            'ITEM EN EL al DETALLE DE LA FACTURA, CONCEPTOS ASOCIADOS A UN COD PROD SAT
            If dtDetFact IsNot Nothing AndAlso dtDetFact.Rows.Count > 0 Then
                ' A Saldo of 600 on a TotalAPagar of 1200 gives 0.5, so each line contributes half
                ' its Importe.
                Dim porcDiv As Double = idcxccliente / _TotalAPagar
                For Each row In dtDetFact.Rows

                    Dim itemLineAmount As Decimal = If(IsDBNull(row("Importe")), 0, row("Importe") * porcDiv)
                    Dim CveConceptoServ As String = row("ClaveProducto").ToString().Trim()
                    ObtenInfo_eProductCOPA(CveConceptoServ)
                    Servicio = CveConceptoServ
                    Depto = ObtenDepartamento_eProductCOPA(CveConceptoServ)
                    Dim CtaIngresosidx As String = _CveCtaContableIngresos
                    If Depto.ToString().Trim() = "" Then
                        Depto = ObtenDeptoVacioCOPA(Pago_SerieReferencia)
                    End If
                    If Servicio.ToString().Trim() = "" Or Servicio.ToString().Trim() = "." Then
                        Servicio = ObtenServicioVacioCOPA(Pago_SerieReferencia)
                    End If
                    If CtaIngresosidx.ToString().Trim() = "" Then
                        CtaIngresosidx = ObtenCtaIngresosVacioCOPA(Pago_SerieReferencia)
                    End If

                    ' With Estatus "P", the pending-collection account is credited and the income
                    ' account charged, the mirror of the payment rows; "F" and other codes keep
                    ' the payment rows' sides. Estatus also sets the search keys, TipoMovimiento
                    ' and reference text, and frmGenPoliza puts 0 in NumPoliza.
                    InsertaPagoFacturaCxC_CargoFACTURASPDTESCOBRO(cveCtaFctpendientescobro,
                                                                  NumFactura, itemLineAmount, NumFactura, Pago_SerieReferencia, Depto, Servicio, EsCancelacion, Estatus, ReceptorName, frmGenPoliza)
                    If CtaIngresosidx.ToString().Trim() = "" Then
                        CtaIngresosidx = ObtenCtaIngresosVacioCOPA(Pago_SerieReferencia)
                    End If
                    InsertaPagoFacturaCxC_CreditoINGRESOCUOTAS(CtaIngresosidx, NumFactura, itemLineAmount, NumFactura, Pago_SerieReferencia, Depto, Servicio, EsCancelacion, Estatus, ReceptorName, frmGenPoliza)

                Next
            Else
                Throw New Exception("Factura no tiene productos")
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Posts a payment to a single invoice: a bank charge and a customer credit for CantidadAbonar.
    ''' When the general configuration enables it, a balanced pair also moves CantidadIvaTrasladado
    ''' from the account in CveCtaIva16 to the one in CveCtaIvaTrasladado16. Series, department and
    ''' service are passed empty, so the bank and customer rows get department "50" from the
    ''' helpers' default. Returns the folio used.
    ''' </summary>
    Public Function ContabilizaPagoCxC(ByVal UUID As String,
                                       ByVal CveCtaCliente As String,
                                               ByVal NumFactura As Integer,
                                               ByVal CveCtaBanco As String,
                                               ByVal CantidadAbonar As Double,
                                               ByVal CantidadIvaTrasladado As Double,
                                               ByVal FechaPoliza As Date) As Integer
        Try
            Me.obtenIdCapturaDePoliza()
            cargaVariableGlobales()
            Dim cadenaError As String = validaMesAnioProceso(FechaPoliza)
            If cadenaError <> "" Then
                Throw New Exception(cadenaError)
            End If
            Me.fechaPoliza_ = FechaPoliza
            Dim configGral_BAL As New CLS_ConfigGralBAL With {.ConnectionString = Me.ConnectionString}
            Dim GeneralConfig As CLS_GeneralConfigInfo
            GeneralConfig = configGral_BAL.GetEntityObject()

            ePoliza_Dataset = New CLS_BookDataset("ePoliza", "1 > 2", "", ConnectionString)
            Dim impPoliza As New CLS_ImportaPolizaBAL With {.ConnectionString = Me.ConnectionString}
            ' The folio is reserved for the loaded process period with capture id 0. Since
            ' validation has passed, that period equals the voucher date's month and year.
            nextFolio = impPoliza.obtenSiguienteFolioPoliza(AnioProceso, MesProceso, 0)


            ' 1.- Ingresar el Cargo a la Cuenta Banco
            InsertaPagoFacturaCxC_CargoBANCO(CveCtaBanco, CantidadAbonar, NumFactura, "", "", "")

            ' 2.- Ingresar el Abono al Cliente contra la Cuenta Fact. Pdtes.Cobrar
            InsertaPagoFacturaCxC_CreditoCLIENTE(UUID, CveCtaCliente, NumFactura, CantidadAbonar, NumFactura, "", "", "")

            ' 3.- Ingresar el Cargo a la Cuenta IVA x Trasladar
            If GeneralConfig.AfectaIVAenChequesCxP = "S" Then ' En sentido Inverso para CxC
                ' Both IVA rows use the same amount, so they balance each other. They carry fixed
                ' department "50", NumMovimiento 0 and NumReferencia 0, and the invoice appears
                ' only in the reference text.
                InsertaPagoFacturaCxC_CargoIVAxTrasladar(CveCtaCliente, NumFactura,
                                                         CantidadIvaTrasladado, GeneralConfig.CveCtaIva16, NumFactura)

                ' 4.- Ingresar el Abono a la Cuenta IVA Trasladado
                InsertaPagoFacturaCxC_CreditoIVAtrasladado(CveCtaCliente, NumFactura,
                                                           CantidadIvaTrasladado, GeneralConfig.CveCtaIvaTrasladado16, NumFactura)
            End If

            ' Saves the bank, customer and optional IVA rows together.
            ePoliza_Dataset.Update()

            ' Regresar numero del ultimo comprobante emitido
            Return nextFolio
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Adds the bank row. Outside cancellation, a positive amount is charged and a negative one is
    ''' credited as its absolute value, so -500 gives Credito 500. In a cancellation the amount goes
    ''' to Credito as given. NumFacturaEncPol fills NumPoliza and NumReferencia and follows the
    ''' series in the reference text.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CargoBANCO(ByVal CveCtaBanco As String, ByVal MontoPagoTotal As Double,
                                                      ByVal NumFacturaEncPol As String, ByVal Serie_EncPol As String,
                                                     ByVal CveDepartamentoContable As String,
                                                     ByVal CveConceptoServicio As String,
                                                      Optional EsCancelacion As Boolean = False) As Boolean
        Try
            Dim row As DataRow
            row = ePoliza_Dataset.HeaderTable.NewRow()
            row("CveBusqueda1") = "PAGO"
            row("CveBusqueda2") = "PAGO"
            ' Cancellation rows carry "CAN" in both search keys instead of "PAGO".
            If EsCancelacion Then
                row("CveBusqueda1") = "CAN"
                row("CveBusqueda2") = "CAN"
            End If
            row("Estatus") = "P"
            row("CveCtaContable") = CveCtaBanco
            row("EstatusDet") = 0
            row("ReferenciaMovto") = "BANCO PAGO DE CLIENTE CXC FACTURA/" & Serie_EncPol & NumFacturaEncPol
            row("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaBanco)
            row("SerieReferencia") = Serie_EncPol
            ' An empty department becomes "50". VB string equality treats Nothing as empty, so a
            ' Nothing department also becomes "50".
            row("CveDepartamento") = IIf(CveDepartamentoContable = "", "50", CveDepartamentoContable)
            row("CopaConceptoSer") = CveConceptoServicio

            row("FechaPoliza") = Me.fechaPoliza_
            row("FechaMovto") = Now
            ' FolioPoliza comes from the shared nextFolio, so all rows added between two folio
            ' assignments belong to the same voucher.
            row("FolioPoliza") = nextFolio
            row("NumPoliza") = NumFacturaEncPol
            ' IdCapturaContable uses the receivable capture id loaded by obtenIdCapturaDePoliza,
            ' not the public idCapturaContable.
            row("IdCapturaContable") = idCaptura_PolizaCxC
            row("NumMovimiento") = 1
            If EsCancelacion Then
                row("Cargo") = 0
                row("Credito") = MontoPagoTotal
            Else
                If MontoPagoTotal < 0 Then
                    row("Cargo") = 0
                    row("Credito") = MontoPagoTotal * (-1)
                Else
                    row("Cargo") = MontoPagoTotal
                    row("Credito") = 0
                End If

            End If


            row("NumReferencia") = NumFacturaEncPol
            row("ReferPoliza") = ""
            row("MesProceso") = MesProceso
            row("AnioProceso") = AnioProceso
            ePoliza_Dataset.HeaderTable.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Adds the customer row, the mirror of the bank row. Outside cancellation, a positive amount
    ''' is credited and a negative one is charged as its absolute value; in a cancellation it is
    ''' charged as given. The row keeps the invoice number in NumReferencia, the payment number in
    ''' NumPoliza, and the invoice UUID.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CreditoCLIENTE(ByVal UUIDxml As String,
                                                          ByVal CveCtaCliente As String,
                                                          ByVal NumFactura As Integer,
                                                          ByVal CantidadAbonar As Double,
                                                          ByVal NumFacturaEncPol As Integer,
                                                           ByVal SerieFactura As String,
                                                           ByVal CveDepartamentoContable As String,
                                                           ByVal CveConceptoServicio As String,
                                                      Optional EsCancelacion As Boolean = False) As Boolean
        Try
            Dim row As DataRow
            row = ePoliza_Dataset.HeaderTable.NewRow()
            row("CveBusqueda1") = "PAGO"
            row("CveBusqueda2") = "PAGO"
            If EsCancelacion Then
                row("CveBusqueda1") = "CAN"
                row("CveBusqueda2") = "CAN"
            End If
            row("Estatus") = "P"
            row("CveCtaContable") = CveCtaCliente
            row("EstatusDet") = 0
            row("ReferenciaMovto") = "PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura & " #Cuenta Cliente: " & CveCtaCliente
            row("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaCliente)
            row("SerieReferencia") = SerieFactura
            row("CveDepartamento") = IIf(CveDepartamentoContable = "", "50", CveDepartamentoContable)
            row("CopaConceptoSer") = CveConceptoServicio

            row("FechaPoliza") = Me.fechaPoliza_
            row("FechaMovto") = Now
            row("FolioPoliza") = nextFolio

            row("NumPoliza") = NumFacturaEncPol
            row("IdCapturaContable") = idCaptura_PolizaCxC
            row("NumMovimiento") = 1
            If EsCancelacion Then
                row("Cargo") = CantidadAbonar
                row("Credito") = 0
            Else
                If CantidadAbonar < 0 Then
                    row("Cargo") = CantidadAbonar * (-1)
                    row("Credito") = 0

                Else
                    row("Cargo") = 0
                    row("Credito") = CantidadAbonar
                End If
            End If

            row("NumReferencia") = NumFactura
            ' Unlike the bank row, the customer row sets TipoMovimiento to "P".
            row("TipoMovimiento") = "P"
            row("ReferPoliza") = ""
            row("MesProceso") = MesProceso
            row("AnioProceso") = AnioProceso

            ' UUIDxml.ToString fails when the argument is Nothing.
            row("UUIDxml") = UUIDxml.ToString

            ePoliza_Dataset.HeaderTable.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Adds a pending-collection row. Estatus selects the search keys: blank gives "PAGO", "F"
    ''' gives "FAC_AUX", "P" gives "PAGO_AUX", and any other code leaves them empty. A blank Estatus
    ''' is stored as "P" in Estatus and TipoMovimiento. A positive amount goes to Cargo, except for
    ''' "P", which puts it in Credito. A negative amount goes to the other column as its absolute
    ''' value, and a cancellation puts the amount as given in the other column.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CargoFACTURASPDTESCOBRO(ByVal CuentaFacturasPendientesDeCobro As String,
                                                      ByVal NumFactura As Integer,
                                                      ByVal CantidadAbonar As Double,
                                                      ByVal NumFacturaEncPol As Integer,
                                                           ByVal SerieFactura As String,
                                                           ByVal CveDepartamentoContable As String,
                                                           ByVal CveConceptoServicio As String,
                                                      Optional EsCancelacion As Boolean = False,
                                                      Optional ByVal Estatus As String = "",
                                                      Optional ByVal ReceptorName As String = "",
                                                      Optional ByVal frmGenPoliza As Boolean = False)
        Try
            Dim row As DataRow
            row = ePoliza_Dataset.HeaderTable.NewRow()
            Dim CBusq1 As String = String.Empty
            If String.IsNullOrWhiteSpace(Estatus) Then
                CBusq1 = "PAGO"
            Else
                Select Case Estatus
                    Case "F"
                        CBusq1 = "FAC_AUX"
                    Case "P"
                        CBusq1 = "PAGO_AUX"
                End Select
            End If
            row("CveBusqueda1") = CBusq1
            row("CveBusqueda2") = CBusq1
            ' Cancellation replaces the search keys with "CAN" for payment rows and "CAN_AUX" for
            ' auxiliary ones.
            If EsCancelacion Then
                row("CveBusqueda1") = If(String.IsNullOrWhiteSpace(Estatus), "CAN", "CAN_AUX")
                row("CveBusqueda2") = If(String.IsNullOrWhiteSpace(Estatus), "CAN", "CAN_AUX")
            End If
            row("Estatus") = If(String.IsNullOrWhiteSpace(Estatus), "P", Estatus)
            row("CveCtaContable") = CuentaFacturasPendientesDeCobro
            row("EstatusDet") = 0
            ' "F" rows show the invoice and customer name, and other rows the pending-collection
            ' label. The next block overrides this text for "C" rows or cancellations, using
            ' "CANCELA PAG" only when Estatus is "P".
            If Not String.IsNullOrWhiteSpace(Estatus) AndAlso Estatus = "F" Then
                row("ReferenciaMovto") = "FAC/" & SerieFactura & NumFactura & " " & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, "")
            Else
                row("ReferenciaMovto") = "FACTURAS PDTES. DE COBRO/" & SerieFactura & NumFactura & " #Cuenta Cliente: " & CuentaFacturasPendientesDeCobro
            End If


            If Not String.IsNullOrWhiteSpace(Estatus) AndAlso Estatus = "C" Then
                row("ReferenciaMovto") = "CANCELA FAC/" & SerieFactura & NumFactura & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, "")
            ElseIf EsCancelacion Then
                row("ReferenciaMovto") = If(Estatus = "P", "CANCELA PAG/" & SerieFactura & NumFactura & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, ""), "CANCELA FAC/" & SerieFactura & NumFactura & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, ""))
            End If

            row("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CuentaFacturasPendientesDeCobro)
            row("SerieReferencia") = SerieFactura
            row("CveDepartamento") = IIf(CveDepartamentoContable = "", "50", CveDepartamentoContable)
            row("CopaConceptoSer") = CveConceptoServicio

            row("FechaPoliza") = Me.fechaPoliza_
            row("FechaMovto") = Now
            row("FolioPoliza") = nextFolio

            row("NumPoliza") = If(frmGenPoliza, 0, NumFacturaEncPol)
            row("IdCapturaContable") = idCaptura_PolizaCxC
            row("NumMovimiento") = 1
            ' Each index resolves to a column name. Estatus "P" with amount 100 and no
            ' cancellation writes Credito = 100 and Cargo = 0, while a blank Estatus writes Cargo
            ' = 100.
            If EsCancelacion Then
                row(If(String.IsNullOrWhiteSpace(Estatus), "Cargo", If(Estatus = "P", "Credito", "Cargo"))) = 0
                row(If(String.IsNullOrWhiteSpace(Estatus), "Credito", If(Estatus = "P", "Cargo", "Credito"))) = CantidadAbonar

            Else
                If CantidadAbonar < 0 Then
                    row(If(String.IsNullOrWhiteSpace(Estatus), "Cargo", If(Estatus = "P", "Credito", "Cargo"))) = 0
                    row(If(String.IsNullOrWhiteSpace(Estatus), "Credito", If(Estatus = "P", "Cargo", "Credito"))) = CantidadAbonar * (-1)
                Else
                    row(If(String.IsNullOrWhiteSpace(Estatus), "Cargo", If(Estatus = "P", "Credito", "Cargo"))) = CantidadAbonar
                    row(If(String.IsNullOrWhiteSpace(Estatus), "Credito", If(Estatus = "P", "Cargo", "Credito"))) = 0
                End If
            End If
REVISAR_PERIODO:
            row("NumReferencia") = NumFactura
            row("TipoMovimiento") = If(String.IsNullOrWhiteSpace(Estatus), "P", Estatus)
            row("ReferPoliza") = ""

            row("MesProceso") = MesProceso
            row("AnioProceso") = AnioProceso

            ePoliza_Dataset.HeaderTable.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Adds an income row with the same Estatus rules as the pending-collection row but opposite
    ''' sides, so the two rows for one invoice line balance. A positive amount is credited for blank
    ''' or non-"P" codes and charged for "P". Negative amounts and cancellations move to the other
    ''' column, as in that helper.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CreditoINGRESOCUOTAS(ByVal CuentaIngresosAldevia As String,
                                                      ByVal NumFactura As Integer,
                                                      ByVal CantidadAbonar As Double,
                                                      ByVal NumFacturaEncPol As Integer,
                                                      ByVal SerieFactura As String,
                                                      ByVal CveDepartamentoContable As String,
                                                      ByVal CveConceptoServicio As String,
                                                      Optional EsCancelacion As Boolean = False,
                                                      Optional ByVal Estatus As String = "",
                                                      Optional ByVal ReceptorName As String = "",
                                                      Optional ByVal frmGenPoliza As Boolean = False)
        Try
            Dim row As DataRow
            row = ePoliza_Dataset.HeaderTable.NewRow()
            Dim CBusq1 As String = String.Empty
            If String.IsNullOrWhiteSpace(Estatus) Then
                CBusq1 = "PAGO"
            Else
                Select Case Estatus
                    Case "F"
                        CBusq1 = "FAC_AUX"
                    Case "P"
                        CBusq1 = "PAGO_AUX"
                End Select
            End If
            row("CveBusqueda1") = CBusq1
            row("CveBusqueda2") = CBusq1
            If EsCancelacion Then
                row("CveBusqueda1") = If(String.IsNullOrWhiteSpace(Estatus), "CAN", "CAN_AUX")
                row("CveBusqueda2") = If(String.IsNullOrWhiteSpace(Estatus), "CAN", "CAN_AUX")
            End If
            row("Estatus") = If(String.IsNullOrWhiteSpace(Estatus), "P", Estatus)
            row("CveCtaContable") = CuentaIngresosAldevia
            row("EstatusDet") = 0
            ' Unlike the pending-collection row, the non-"F" text names only the invoice, without
            ' an account.
            If Not String.IsNullOrWhiteSpace(Estatus) AndAlso Estatus = "F" Then
                row("ReferenciaMovto") = "FAC/" & SerieFactura & NumFactura & " " & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, "")
            Else
                row("ReferenciaMovto") = "INGRESO CUOTAS FACTURA/" & SerieFactura & NumFactura
            End If


            If Not String.IsNullOrWhiteSpace(Estatus) AndAlso Estatus = "C" Then
                row("ReferenciaMovto") = "CANCELA FAC/" & SerieFactura & NumFactura & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, "")
            ElseIf EsCancelacion Then
                row("ReferenciaMovto") = If(Estatus = "P", "CANCELA PAG/" & SerieFactura & NumFactura & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, ""), "CANCELA FAC/" & SerieFactura & NumFactura & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, ""))
            End If
            row("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CuentaIngresosAldevia)
            row("SerieReferencia") = SerieFactura
            row("CveDepartamento") = IIf(CveDepartamentoContable = "", "50", CveDepartamentoContable)
            row("CopaConceptoSer") = CveConceptoServicio

            row("FechaPoliza") = Me.fechaPoliza_
            row("FechaMovto") = Now
            row("FolioPoliza") = nextFolio

            row("NumPoliza") = If(frmGenPoliza, 0, NumFacturaEncPol)
            row("IdCapturaContable") = idCaptura_PolizaCxC
            row("NumMovimiento") = 1
            If EsCancelacion Then
                row(If(String.IsNullOrWhiteSpace(Estatus), "Cargo", If(Estatus = "P", "Credito", "Cargo"))) = CantidadAbonar
                row(If(String.IsNullOrWhiteSpace(Estatus), "Credito", If(Estatus = "P", "Cargo", "Credito"))) = 0

            Else
                If CantidadAbonar < 0 Then
                    row(If(String.IsNullOrWhiteSpace(Estatus), "Cargo", If(Estatus = "P", "Credito", "Cargo"))) = CantidadAbonar * (-1)
                    row(If(String.IsNullOrWhiteSpace(Estatus), "Credito", If(Estatus = "P", "Cargo", "Credito"))) = 0
                Else
                    row(If(String.IsNullOrWhiteSpace(Estatus), "Cargo", If(Estatus = "P", "Credito", "Cargo"))) = 0
                    row(If(String.IsNullOrWhiteSpace(Estatus), "Credito", If(Estatus = "P", "Cargo", "Credito"))) = CantidadAbonar
                End If
            End If
REVISAR_PERIODO:
            row("NumReferencia") = NumFactura
            row("TipoMovimiento") = If(String.IsNullOrWhiteSpace(Estatus), "P", Estatus)
            row("ReferPoliza") = ""

            row("MesProceso") = MesProceso
            row("AnioProceso") = AnioProceso

            ePoliza_Dataset.HeaderTable.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Adds the IVA charge row. The amount goes to Cargo with no sign handling, so a negative
    ''' amount is stored as a negative charge.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CargoIVAxTrasladar(ByVal CveCtaCliente As String, ByVal NumFactura As Integer, ByVal CantidadIvaTrasladado As Double,
                                                              ByVal CveCtaIVAxTrasladar As String, ByVal NumFacturaEncPol As Integer) As Boolean
        Try
            Dim row As DataRow

            row = ePoliza_Dataset.HeaderTable.NewRow()
            row("CveBusqueda1") = "PAGO"
            row("CveBusqueda2") = "PAGO"
            row("Estatus") = "P"
            row("CveCtaContable") = CveCtaIVAxTrasladar
            row("CveDepartamento") = "50"
            row("EstatusDet") = 0
            row("ReferenciaMovto") = "IVA X Trasladar [REF#" & NumFactura & " Cta. Cliente: " & CveCtaCliente & "]"
            row("FechaPoliza") = Me.fechaPoliza_
            row("FechaMovto") = Now
            row("FolioPoliza") = nextFolio
            row("NumPoliza") = NumFacturaEncPol
            row("IdCapturaContable") = idCaptura_PolizaCxC
            row("NumMovimiento") = 0
            row("Cargo") = CantidadIvaTrasladado
            row("Credito") = 0
            row("NumReferencia") = 0
            row("ReferPoliza") = ""
            row("MesProceso") = MesProceso
            row("AnioProceso") = AnioProceso
            ePoliza_Dataset.HeaderTable.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Credit counterpart of the IVA charge: the same amount goes to Credito, also without sign
    ''' handling.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CreditoIVAtrasladado(ByVal CveCtaCliente As String, ByVal NumFactura As Integer, ByVal CantidadIvaTrasladado As Double,
                                                                ByVal CveCtaIvaTrasladado As String, ByVal NumFacturaEncPol As Integer) As Boolean
        Try
            Dim row As DataRow
            row = ePoliza_Dataset.HeaderTable.NewRow()
            row("CveBusqueda1") = "PAGO"
            row("CveBusqueda2") = "PAGO"
            row("Estatus") = "P"
            row("CveCtaContable") = CveCtaIvaTrasladado
            row("CveDepartamento") = "50"
            row("EstatusDet") = 0
            row("ReferenciaMovto") = "IVA Trasladado [REF#" & NumFactura & " Cta. Cliente: " & CveCtaCliente & "]"
            row("FechaPoliza") = Me.fechaPoliza_
            row("FechaMovto") = Now
            row("FolioPoliza") = nextFolio
            row("NumPoliza") = NumFacturaEncPol
            row("IdCapturaContable") = idCaptura_PolizaCxC
            row("NumMovimiento") = 0
            row("Cargo") = 0
            row("Credito") = CantidadIvaTrasladado
            row("NumReferencia") = 0
            row("ReferPoliza") = ""
            row("MesProceso") = MesProceso
            row("AnioProceso") = AnioProceso
            ePoliza_Dataset.HeaderTable.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Looks up the capture configuration named "PolizaCxC". When none is returned, the id keeps
    ''' its previous value.
    ''' </summary>
    Private Sub obtenIdCapturaDePoliza()
        Try
            Dim entCap As New CLS_PolicyConfigInfo
            Dim lnb_Config As New CLS_PolizaBAL("ePoliza")
            entCap = lnb_Config.GetCapturaPolizaCxC_CxP("PolizaCxC")
            If entCap IsNot Nothing Then
                Me.idCaptura_PolizaCxC = entCap.Id
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns a message when FechaPoliza's month or year differs from the loaded process period,
    ''' or an empty string when both match. Callers treat any non-empty result as fatal.
    ''' </summary>
    Private Function validaMesAnioProceso(ByVal FechaPoliza As Date) As String
        Try
            Dim Mes, Anio As Integer
            Mes = Month(FechaPoliza)
            Anio = Year(FechaPoliza)

            If Mes <> MesProceso Or Anio <> AnioProceso Then
                Return "Fecha de Póliza es de otro Periodo a Mes y Anio Proceso del Sistema ( Mes: " & MesProceso & " y Anio: " & AnioProceso & " )"
            End If

            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Reads the configuration book "configCOPAcontabiliz", resolving its header table name at run
    ''' time, and returns CuentaFctPendCb from the first active row (num_doc &gt; 0). With no active
    ''' row it throws asking for that setting; with several rows it uses whichever the query returns
    ''' first.
    ''' </summary>
    Public Shared Function ObtenCtaFctPendCobroCOPA() As String
        Dim Resultado As String = ""
        Try
            Dim strSQL As String = ""
            Dim dtRes As DataTable = Nothing

            Dim cb As New CLS_Book
            Dim bi As CLS_BookInfo = cb.GetBook("configCOPAcontabiliz")
            Dim cabeceraConfigCOPAcontab As String = bi.HeaderTableName
            strSQL = "SELECT * FROM " & cabeceraConfigCOPAcontab
            strSQL &= " WHERE num_doc>0"
            ' Uses the global connection string, as every lookup in this class does, so this
            ' Shared method works without an instance.
            dtRes = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSQL, GLOBAL.CONFIG.SystemConnectionString)

            If dtRes IsNot Nothing AndAlso dtRes.Rows.Count > 0 Then
                Resultado = dtRes.Rows(0)("CuentaFctPendCb").ToString().Trim()
            Else
                Throw New Exception("Configurar <CuentaFctPendCb> en book: 'configCOPAcontabiliz'")
            End If

            Return Resultado
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Maps an operating department key to the accounting department stored in dbENC217, using the
    ''' first active match. Returns an empty string when nothing matches, which callers replace with
    ''' the series fallback.
    ''' </summary>
    Public Shared Function ObtenDeptoContableCOPA(ByVal ClaveDeptoOperacion As String) As String
        Dim Resultado As String = ""
        Try
            Dim strSQL As String = ""
            Dim dtRes As DataTable = Nothing

            strSQL = "SELECT * FROM dbENC217"
            strSQL &= " WHERE CveDepto = '" & Replace(ClaveDeptoOperacion, "'", "''") & "'"
            strSQL &= " AND num_doc>0"
            dtRes = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSQL, GLOBAL.CONFIG.SystemConnectionString)

            If dtRes IsNot Nothing AndAlso dtRes.Rows.Count > 0 Then
                Resultado = dtRes.Rows(0)("CveDepartamento").ToString().Trim()
            End If

            Return Resultado

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Resolves an invoice in two steps. First, the eFact_Folios book gives, for the series with
    ''' OperationType 1, the BookId of the book that holds those invoices. That book's header is
    ''' then searched by FolioNumber and FolioSerie to fill the shared department, service and total
    ''' fields, and its detail table is read by the header's num_doc. Returns Nothing when the
    ''' series has no folio configuration; otherwise returns the detail rows, which may be none.
    ''' </summary>
    Public Function obtenInfoFACTURA(ByVal SerieFactura As String, ByVal NumFactura As String) As DataTable
        'Servicio y Departamento que se marco en la factura de cxc al pagar su WIP Z345-512
        _DepartamentoFactura = ""
        ' The shared fields are cleared before any query, so a failed lookup cannot leave values
        ' from the previous invoice.
        _ServicioFactura = ""
        _TotalAPagar = 0
        Dim dtRes As DataTable = Nothing
        Dim NumDoc As Integer = 0
        Try
            Dim strSQL As String = ""
            Dim dtRes2 As DataTable = Nothing

            Dim cb As New CLS_Book
            Dim bi As CLS_BookInfo = cb.GetBook("eFact_Folios")
            Dim cabeceraPago As String = bi.HeaderTableName
            Dim idBook_Pago As Integer = 0

            strSQL = "SELECT * FROM " & cabeceraPago
            strSQL &= " WHERE Series = '" & Replace(SerieFactura, "'", "''") & "' AND OperationType = 1"
            strSQL &= " AND num_doc>0"
            dtRes2 = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSQL, GLOBAL.CONFIG.SystemConnectionString)

            If dtRes2 IsNot Nothing AndAlso dtRes2.Rows.Count > 0 Then
                ' Takes the first matching folio configuration; if several match the series, the
                ' query order decides.
                idBook_Pago = dtRes2.Rows(0)("BookId")
            End If

            If idBook_Pago > 0 Then
                bi = cb.GetBook(idBook_Pago)
                cabeceraPago = bi.HeaderTableName

                strSQL = "SELECT * FROM " & cabeceraPago
                ' Callers pass the number as Integer; it is converted to text and compared as a
                ' quoted value.
                strSQL &= " WHERE FolioNumber= '" & Replace(NumFactura, "'", "''") & "' AND FolioSerie='" & Replace(SerieFactura, "'", "''") & "'"
                strSQL &= " AND num_doc>0"
                dtRes2 = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSQL, GLOBAL.CONFIG.SystemConnectionString)

                If dtRes2 IsNot Nothing AndAlso dtRes2.Rows.Count > 0 Then
                    _DepartamentoFactura = dtRes2.Rows(0)("Departamento").ToString().Trim()
                    _ServicioFactura = dtRes2.Rows(0)("Observaciones3").ToString().Trim()
                    _TotalAPagar = CDbl(dtRes2.Rows(0)("TotalAPagar"))
                    NumDoc = CInt(dtRes2.Rows(0)("num_doc"))
                End If

                Dim cabeceraDetFact = bi.DetailTableName
                strSQL = "SELECT * FROM " & cabeceraDetFact
                ' When no header matched, NumDoc stays 0 and this query returns no rows.
                strSQL &= " WHERE num_Doc=" & NumDoc
                strSQL &= " AND num_doc>0"
                dtRes = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSQL, GLOBAL.CONFIG.SystemConnectionString)

                Return dtRes
            End If

        Catch ex As Exception
            Throw ex
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the product whose key is CveConceptoServicio from the eProduct book and stores its
    ''' CveCtaContable and CveDepto untrimmed; callers trim before testing for empty. No match
    ''' leaves both empty, so the income account falls back by series.
    ''' </summary>
    Public Sub ObtenInfo_eProductCOPA(ByVal CveConceptoServicio As String)
        _CveCtaContableIngresos = ""
        _CveDepartamentoIngresos = ""
        Try
            Dim strSQL As String = ""
            Dim dtRes As DataTable

            Dim cb As New CLS_Book
            Dim bi As CLS_BookInfo = cb.GetBook("eProduct")
            Dim cabeceraProducto As String = bi.HeaderTableName
            strSQL = "SELECT * FROM " & cabeceraProducto
            strSQL &= " WHERE Clave = '" & Replace(CveConceptoServicio, "'", "''") & "'"
            strSQL &= " AND num_doc>0"
            dtRes = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSQL, GLOBAL.CONFIG.SystemConnectionString)

            If dtRes IsNot Nothing AndAlso dtRes.Rows.Count > 0 Then
                _CveCtaContableIngresos = dtRes.Rows(0)("CveCtaContable").ToString()
                _CveDepartamentoIngresos = dtRes.Rows(0)("CveDepto").ToString()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Runs the same product lookup but returns the trimmed Departamento column, not the CveDepto
    ''' column stored by ObtenInfo_eProductCOPA. Empty when the product is missing.
    ''' </summary>
    Public Function ObtenDepartamento_eProductCOPA(ByVal CveConceptoServicio As String) As String
        Dim Resultado As String = ""
        Try
            Dim strSQL As String = ""
            Dim dtRes As DataTable

            Dim cb As New CLS_Book
            Dim bi As CLS_BookInfo = cb.GetBook("eProduct")
            Dim cabeceraProducto As String = bi.HeaderTableName
            strSQL = "SELECT * FROM " & cabeceraProducto
            strSQL &= " WHERE Clave = '" & Replace(CveConceptoServicio, "'", "''") & "'"
            strSQL &= " AND num_doc>0"
            dtRes = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSQL, GLOBAL.CONFIG.SystemConnectionString)

            If dtRes IsNot Nothing AndAlso dtRes.Rows.Count > 0 Then
                Resultado = dtRes.Rows(0)("Departamento").ToString().Trim()
            End If

            Return Resultado
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Fixed department by invoice series, used when the invoice or product gives none. The series
    ''' must match exactly; unknown or blank series give an empty string, which the insert helpers
    ''' then turn into "50".
    ''' </summary>
    Public Shared Function ObtenDeptoVacioCOPA(ByVal SerieReferencia As String) As String
        Dim Resultado As String = ""
        Try
            If SerieReferencia.ToString().Trim() <> "" Then
                Select Case SerieReferencia
                    Case "PS"
                        Resultado = "04"
                    Case "EXT", "CU"
                        Resultado = "05"
                    Case "LAB"
                        Resultado = "03"
                    Case "G", "ORD"
                        Resultado = "02"
                End Select

            End If
            Return Resultado
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Fixed service code by series for blank or "." services. Unknown series give an empty string,
    ''' which is stored as is in CopaConceptoSer.
    ''' </summary>
    Public Shared Function ObtenServicioVacioCOPA(ByVal SerieReferencia As String) As String
        Dim Resultado As String = ""
        Try
            If SerieReferencia.ToString().Trim() <> "" Then
                Select Case SerieReferencia
                    Case "PS"
                        Resultado = "INV004"
                    Case "EXT"
                        Resultado = "AD001"
                    Case "CU"
                        Resultado = "CAP008"
                    Case "LAB"
                        Resultado = "JU018"
                    Case "G"
                        Resultado = "AD009"
                    Case "ORD"
                        Resultado = "AD001"
                End Select
            End If
            Return Resultado
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Fixed income account by series when the product has none, with "CU" and "ORD" sharing one
    ''' account. An unknown series gives an empty key, which is written as the row's CveCtaContable.
    ''' </summary>
    Public Shared Function ObtenCtaIngresosVacioCOPA(ByVal SerieReferencia As String) As String
        Dim Resultado As String = ""
        Try
            If SerieReferencia.ToString().Trim() <> "" Then
                Select Case SerieReferencia
                    Case "PS"
                        Resultado = "417001"
                    Case "EXT"
                        Resultado = "412001"
                    Case "CU"
                        Resultado = "414001"
                    Case "LAB"
                        Resultado = "415001"
                    Case "G"
                        Resultado = "430001"
                    Case "ORD"
                        Resultado = "414001"
                End Select
            End If
            Return Resultado
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Lists the ePoliza movements for one invoice series, resolving the table through the book
    ''' definition. A NumeroFactura of 0 or less drops the number filter and returns every movement
    ''' of the series. With no declared return type, callers receive the DataTable as Object.
    ''' </summary>
    Public Function GetFacturasEnPolizas(ByVal SerieFactura As String, ByVal NumeroFactura As Integer)
        Dim strSQL As String = ""
        Dim dtRes As DataTable = Nothing

        Try
            Dim cb As New CLS_Book
            Dim bi As CLS_BookInfo = cb.GetBook("ePoliza")
            Dim cabecera As String = bi.HeaderTableName
            strSQL = "SELECT isnull(ltrim(SerieReferencia),'') + ltrim(str(numReferencia)) as numReferencia, "
            strSQL &= " convert(varchar,FechaDocumento,106) as FechaDocumento, Cargo, Credito, FolioPoliza, CveCtaContable"
            strSQL &= " FROM " & cabecera
            strSQL &= " WHERE SerieReferencia= '" & Replace(SerieFactura, "'", "''") & "' "
            If NumeroFactura > 0 Then
                strSQL &= " AND NumReferencia=" & NumeroFactura
            End If
            strSQL &= " AND num_doc>0"
            dtRes = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSQL, GLOBAL.CONFIG.SystemConnectionString)

            Return dtRes
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class


End Namespace
