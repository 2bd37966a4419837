' Posts one invoice, or its cancellation, from a pre-invoice book as a balanced accounting policy
' made of movement rows in the ePoliza book. A public entry point loads the process period and the
' pre-invoice book, reads the general account configuration, fetches the invoice row and hands it
' to the shared posting routine with status "F" or "C". That routine runs a chain of checks that
' each return an error message or an empty string. It then takes the next policy folio and adds
' one row per client charge, tax and concept while summing TotalCargos and TotalCreditos, adds an
' adjustment row when the rounded sums differ, saves the dataset and writes the folio back to the
' pre-invoice. Instance fields carry configuration, folio context and running totals between these
' calls, and each posting overwrites them.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

Namespace BusinessLayer
Public Class CLS_ContabilizaDalvatix_DorlaTixBAL
    ''' <summary>
    ''' Recreated by each posting after all checks pass; the insertaMovto routines add their rows to
    ''' its HeaderTable, and the rows stay in memory until the single Update call at the end of the
    ''' posting.
    ''' </summary>
    Dim ePoliza_Dataset As CLS_BookDataset
    ''' <summary>
    ''' Pre-invoice book loaded by cargaVariableGlobales; the posting routine and both duplicate
    ''' checks open documents of this book to store the policy folio in cxcFolioPoliza or
    ''' cxcFolioPolizaCanc.
    ''' </summary>
    Dim Book_PreFacturas As CoreFoundation.eBook.EntityObjects.CLS_BookInfo

    ''' <summary>
    ''' Current month and year only until cargaVariableGlobales replaces them with the configured
    ''' process period; the duplicate checks refuse invoices and cancellations dated before this
    ''' period.
    ''' </summary>
    Dim MesProceso As Integer = Now.Month
    Dim AnioProceso As Integer = Now.Year
    'Global Variables
    Public Const ProgramName As String = "Polizas"
    ''' <summary>
    ''' Together with ProgramName, the key under which cargaVariableGlobales looks up the MesProceso
    ''' and AnioProceso project variables.
    ''' </summary>
    Public Const SectionName As String = "Polizas"

    ''' <summary>
    ''' Stamped into the versPoliza column of every movement row this class adds.
    ''' </summary>
    Public Const versPoliza As String = "26agosto2015"
    ''' <summary>
    ''' The cuenta_* keys start empty and are filled from the first eConfigGral row by
    ''' carga_dtcxcConfigGral. Only the IVA 16% key is required there; the Valida_* functions check
    ''' most of the others only when the invoice carries the matching amount.
    ''' </summary>
    Dim cuenta_IVA16 As String = "" '2150000001
    Dim cuenta_IVA11 As String = "" '2150000002
    Dim cuenta_Desctos As String = "" '4500000182
    Dim cuenta_ISH As String = "" '2160000209
    Dim cuenta_ISR As String = "" '2450000001
    Dim cuenta_Propina As String = "" '1190000080	PROPINAS        		
    Dim cuenta_Ajuste As String = "" '6300000002
    Dim cuenta_ImpDerecho As String = "" '2160000198 IMPUESTO LOCAL DERECHO
    Dim FacturasAPolizasDolaresAsientoComplementaria As String = "" 'SOLBENO_FacturasAPolizasDolaresAsientoComplementaria En libro eConfigGral
    ''' <summary>
    ''' Id of the PolizaCxC capture configuration, written to IdCapturaContable on every movement
    ''' row; it stays 0 on a new instance when no such configuration exists.
    ''' </summary>
    Dim idCaptura_PolizaCxC As Integer = 0
    ''' <summary>
    ''' Passed to the data layer when fetching the invoice, its cancellation and its concepts, so
    ''' those lookups return data from the book chosen by the latest cargaVariableGlobales call.
    ''' </summary>
    Dim PreFacturaBookId_ As Integer = 0

    ''' <summary>
    ''' Running sums of the debit and credit amounts added to the current policy. They are reset
    ''' just before the first movement, and after the last tax row they are compared, rounded to two
    ''' decimals, to decide whether insertaMovto_Ajuste must add a balancing row.
    ''' </summary>
    Dim TotalCargos As Double = 0
    Dim TotalCreditos As Double = 0
    ''' <summary>
    ''' Complementary bank account key from eConfigGral. carga_dtcxcConfigGral refuses to continue
    ''' without it, and each posting checks that it exists at level 8 in the account catalog,
    ''' whatever the invoice currency.
    ''' </summary>
    Dim CveCtaBancos_ComplementariaMExt As String = ""
    ''' <summary>
    ''' Loads the pre-invoice book by id, reads the process month and year from project variables,
    ''' resolves the capture id, and stores PreFacturaBookId_ last. NumeroValue goes through CInt,
    ''' so a fractional value is rounded to an integer rather than rejected.
    ''' </summary>
    Public Sub cargaVariableGlobales(ByVal PreFacturaBookId As Integer)
        Try
            Book_PreFacturas = New CoreFoundation.eBook.BusinessLayer.CLS_Book().GetBook(PreFacturaBookId)
            Dim Project_Var As CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ProjectVariableBAL = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ProjectVariableBAL
            Dim ProjectVariableInfo As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ProjectVariableInfo
            ProjectVariableInfo = Project_Var.GetProjectVariable(ProgramName, SectionName, "MesProceso")
            MesProceso = CInt(ProjectVariableInfo.NumeroValue)
            ProjectVariableInfo = Project_Var.GetProjectVariable(ProgramName, SectionName, "AnioProceso")
            AnioProceso = CInt(ProjectVariableInfo.NumeroValue)
            obtenIdCapturaDePoliza()
            ' Stored after the other loads, so if any of them throws, the field keeps the book id
            ' of the previous call.
            PreFacturaBookId_ = PreFacturaBookId
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Asks the ePoliza policy logic for the capture configuration named PolizaCxC. When none is
    ''' returned, idCaptura_PolizaCxC keeps its previous value, which is 0 on a new instance.
    ''' </summary>
    Private Sub obtenIdCapturaDePoliza()
        Try
            Dim PolicyConfigInfo As New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_PolicyConfigInfo
            PolicyConfigInfo = New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza").GetCapturaPolizaCxC_CxP("PolizaCxC")
            If Not PolicyConfigInfo Is Nothing Then
                idCaptura_PolizaCxC = PolicyConfigInfo.Id
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Reads the first eConfigGral header row with num_doc &gt; 0 into the account fields and
    ''' returns an error message, or an empty string when configuration is complete. Every key is
    ''' assigned before any check, so the fields are loaded even when a message is returned. A
    ''' missing table or an empty result gives the IVA 16% message.
    ''' </summary>
    Public Function carga_dtcxcConfigGral() As String
        carga_dtcxcConfigGral = ""
        Try
            Dim Book As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Book().GetBook("eConfigGral")
            Dim dt As DataTable
            Dim strTableName As String = ""

            strTableName = Book.HeaderTableName
            ' The physical table comes from the book's HeaderTableName, so the query follows
            ' whatever table backs eConfigGral.
            dt = EVRERA.DataAccess.SqlHelper.ExecuteDatatable("SELECT * FROM " & strTableName & " WHERE num_doc > 0 ", EVRERA.GLOBAL.CONFIG.SystemConnectionString)


            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                cuenta_IVA16 = dt(0).Item("CveCtaIva16").ToString.Trim
                cuenta_IVA11 = dt(0).Item("CveCtaIva11").ToString.Trim
                cuenta_Desctos = dt(0).Item("CveCtaDescuento").ToString.Trim
                cuenta_ISH = dt(0).Item("CveCtaISH").ToString.Trim
                cuenta_ISR = dt(0).Item("CveCtaISR").ToString.Trim

                cuenta_Propina = dt(0).Item("CveCtaPropinaFront").ToString.Trim
                cuenta_Ajuste = dt(0).Item("CveCtaAjuste").ToString.Trim
                FacturasAPolizasDolaresAsientoComplementaria = dt(0).Item("FacturasAPolizasDolares").ToString.Trim
                cuenta_ImpDerecho = dt(0).Item("CveCtaImpDerecho").ToString.Trim
                ' The complementary bank account is read only after the IVA 16% key is found, so
                ' when IVA 16% is missing CveCtaBancos_ComplementariaMExt keeps whatever value it
                ' had before.
                If cuenta_IVA16 = "" Then
                    carga_dtcxcConfigGral = "Falta configurar en el book 'eConfigGral', cual será la Cuenta Contable para Iva 16%."
                    Exit Function
                Else
                    CveCtaBancos_ComplementariaMExt = dt(0).Item("SOLBENOCtaBancosCom").ToString.Trim
                    If CveCtaBancos_ComplementariaMExt = "" Then
                        carga_dtcxcConfigGral = "Falta configurar en el book 'eConfigGral', cual será la cuenta SOLBENO_CtaBancosComplementariaMEXT."
                        Exit Function
                    End If
                End If
            Else
                carga_dtcxcConfigGral = "No está configurado en el book 'eConfigGral', cual será la Cuenta Contable para Iva 16%."
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Entry point for posting an invoice. It prepares class state, stops with the configuration
    ''' message if there is one, then fetches the invoice and delegates to the status-based overload
    ''' with "F". The result is either a message from a failed check or the "&lt;SI&gt; Importada
    ''' Folio: n" text of a successful posting.
    ''' </summary>
    Public Function ContabilizaFactura(ByVal NumFactura As Integer, ByVal PreFacturaBookId As Integer) As String
        ContabilizaFactura = ""
        Dim sMensajeValida As String = ""
        Try
            ' Must run before carga_dtcxcConfigGral and the invoice lookup. It sets the process
            ' period and PreFacturaBookId_, which obtenFacturaDalvatix reads.
            Call cargaVariableGlobales(PreFacturaBookId)
            ' Regresar mensaje si hay valores no configurados 
            sMensajeValida = carga_dtcxcConfigGral()
            If sMensajeValida <> "" Then
                Return sMensajeValida
            End If

            Dim RowFactura As DataRow = Nothing
            ' NumFactura is passed to a String parameter, so the integer reaches the data layer in
            ' its text form.
            RowFactura = obtenFacturaDalvatix(NumFactura)

            sMensajeValida = ContabilizaFactura("F", RowFactura)
            Return sMensajeValida
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same sequence as ContabilizaFactura but fetches the cancelled invoice and posts with status
    ''' "C", which swaps the debit and credit side of every movement and dates most rows on
    ''' CancelledOn. cargaVariableGlobales must run first here as well, because the
    ''' cancelled-invoice lookup reads PreFacturaBookId_.
    ''' </summary>
    Public Function ContabilizaFacturaCancelacion(ByVal NumFactura As Integer, ByVal PreFacturaBookId As Integer) As String
        ContabilizaFacturaCancelacion = ""
        Dim sMensajeValida As String = ""
        Try
            Call cargaVariableGlobales(PreFacturaBookId)
            ' Regresar mensaje si hay valores no configurados 
            sMensajeValida = carga_dtcxcConfigGral()
            If sMensajeValida <> "" Then
                Return sMensajeValida
            End If

            Dim RowFactura As DataRow = Nothing
            RowFactura = obtenFacturaCanceladaDalvatix(NumFactura)
            sMensajeValida = ContabilizaFactura("C", RowFactura)
            Return sMensajeValida
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Shared posting routine. StatusFactura "F" posts the invoice and "C" posts its cancellation;
    ''' any other value skips both duplicate checks and the folio write-back. Each check returns an
    ''' empty string on success, so the first non-empty message stops the posting before any policy
    ''' row is created and before a folio is requested.
    ''' </summary>
    Public Function ContabilizaFactura(ByVal StatusFactura As String, ByVal RowFactura As DataRow) As String
        ContabilizaFactura = ""
        Try
            'Checa existencia de Facturas en Polizas abiertas
            Dim sMensajeValida As String
            ' A duplicate invoice is refused here, but the check first back-fills the pre-invoice
            ' folio when the policy already exists and the pre-invoice lacks it.
            If StatusFactura = "F" Then
                sMensajeValida = ValidaExiste_FacturaEnPolizas(RowFactura)
                If sMensajeValida <> "" Then Return sMensajeValida
            End If
            'Checa existencia de Cancelaciones en Polizas abiertas
            If StatusFactura = "C" Then
                sMensajeValida = ValidaExiste_CancelacionDeFacturaEnPolizas(RowFactura)
                If sMensajeValida <> "" Then Return sMensajeValida
            End If

            ' Regresar mensaje si hay valores no configurados 
            'Valida Descuentos
            sMensajeValida = Valida_Descuentos(RowFactura)
            If sMensajeValida <> "" Then Return sMensajeValida
            'Valida ISH
            sMensajeValida = Valida_ISH(RowFactura)
            If sMensajeValida <> "" Then Return sMensajeValida
            'Valida ISR
            sMensajeValida = Valida_ISR(RowFactura)
            ' Valida_ISR returns only an empty string or throws. Its real effects are storing the
            ' summed detail retention in RetencionISR, which decides below whether an ISR row is
            ' added, and marking EstatusImportacion and Mensaje on the row when no ISR account is
            ' configured.
            If sMensajeValida <> "" Then Return sMensajeValida
            'Valida Propina
            sMensajeValida = Valida_PropinaFront(RowFactura)
            If sMensajeValida <> "" Then Return sMensajeValida
            'Valida Cuenta Ajuste
            sMensajeValida = Valida_CuentaAjuste()
            ' Valida_CuentaAjuste never fails on a missing adjustment account; it stores a fixed
            ' account in eConfigGral instead, so this call can change configuration even when a
            ' later check stops the posting.
            If sMensajeValida <> "" Then Return sMensajeValida
            'Valida ImpDerecho
            sMensajeValida = Valida_ImpDerecho(RowFactura)
            If sMensajeValida <> "" Then Return sMensajeValida

            ' The currency is upper-cased and a null becomes an empty string. Only "MXN" posts to
            ' the client's local account; every other value, empty included, takes the
            ' foreign-currency path below.
            Dim Moneda As String = IIf(IsDBNull(RowFactura("Moneda")), "", RowFactura("Moneda")).ToString.ToUpper

            ' Only MXN invoices require the client's main account to exist at level 8; other
            ' currencies rely on the foreign-currency accounts instead.
            If Moneda = "MXN" Then
                'Valida Cuenta Cliente
                sMensajeValida = Valida_CuentaCliente(RowFactura)
                If sMensajeValida <> "" Then Return sMensajeValida
            End If


            sMensajeValida = valida_CuentasGeneralComplementaria(CveCtaBancos_ComplementariaMExt)

            If sMensajeValida <> "" Then Return sMensajeValida

            'AQUI OBTIENE CUENTAS CONTABLES DEL CLIENTE
            Dim rfcFactura As String = RowFactura("RFC")
            Dim nombreComercial As String = RowFactura("nombreComercial")
            Dim cveCta_Cliente As String
            Dim cveCtaCliente_MonedaExtranjera As String = ""
            Dim cveCtaCliente_Complementaria As String = ""
            ' obtenCliente matches RFC plus commercial name and returns Nothing, never an empty
            ' array, when nothing matches, so the Nothing test is enough before reading element 0.
            ' With no match all three keys stay empty.
            Dim RowsCliente() As DataRow = obtenCliente(rfcFactura, nombreComercial)
            cveCta_Cliente = ""
            If Not RowsCliente Is Nothing Then
                cveCta_Cliente = RowsCliente(0)("CveCtaContable").ToString.Trim
                cveCtaCliente_MonedaExtranjera = RowsCliente(0)("CtaMonedaExtran").ToString.Trim
                cveCtaCliente_Complementaria = RowsCliente(0)("CtaComplementar").ToString.Trim
            End If


            ' Only exactly "USD" is checked here: both foreign-currency keys must be non-empty and
            ' exist at level 8. The foreign-currency rows below are written for every currency
            ' other than MXN.
            If Moneda = "USD" Then

                If cveCtaCliente_MonedaExtranjera = "" Then
                    Return "El cliente no tiene configurada Cuenta de: CveCtaMonedaExtranjera"
                End If

                If cveCtaCliente_Complementaria = "" Then
                    Return "El cliente no tiene configurada Cuenta de: CveCtaComplementaria_MEXT"
                End If

                'Valida Cuentas de Moneda Extranjera
                sMensajeValida = valida_CuentasDolaresCliente(cveCtaCliente_MonedaExtranjera)

                If sMensajeValida <> "" Then Return sMensajeValida

                sMensajeValida = valida_CuentasDolaresCliente(cveCtaCliente_Complementaria)

                If sMensajeValida <> "" Then Return sMensajeValida
            End If


            'AQUI VALIDA LOS CONCEPTOS DE LA FACTURA PRODUCTOS CON SUS CUENTAS CONTABLES Y CUENTAS EFECTIVAMENTE COBRADAS
            sMensajeValida = valida_ConceptosFactura(RowFactura("num_Doc"))
            ' valida_ConceptosFactura can add missing products to the product catalog before it
            ' checks their accounts, and it fails when the invoice has no concepts at all.
            If sMensajeValida <> "" Then Return sMensajeValida

            ' The filter "1 > 2" is never true, so no existing policy rows are loaded and the
            ' dataset starts as an empty container for this posting's movements.
            ePoliza_Dataset = New CLS_BookDataset("ePoliza", "1 > 2")

            Dim CLS_ImportaPoliza_ As New CLS_ImportaPolizaBAL
            ' The folio is requested for the month and year of InvoiceDate, also for a
            ' cancellation; a result of 0 means no folio could be obtained and stops the posting
            ' before any movement is added.
            Dim nextMes As Integer = Month(RowFactura("InvoiceDate"))
            Dim nextAnio As Integer = Year(RowFactura("InvoiceDate"))
            Dim nextPolizaFolio As Integer = CLS_ImportaPoliza_.obtenSiguienteFolioPoliza(nextAnio, nextMes, 0)
            If nextPolizaFolio = 0 Then
                Return "No se pudo obtener siguiente Folio de Póliza a utilizar"
            End If

            ' Blanquear variables de traspaso 
            TotalCargos = 0
            TotalCreditos = 0

            'INSERTAR MOVTOS
            If Moneda = "MXN" Then
                'Registra Cargo a Cliente
                insertaMovto_Cargo("F", StatusFactura, RowFactura, cveCta_Cliente, nextPolizaFolio)
            End If

            ' For non-MXN invoices the client total is split across two rows: the foreign-currency
            ' account gets the total divided by Paridad and the complementary account gets the
            ' rest, so together they still equal the local total. Example: a total of 2000 at
            ' Paridad 20 gives 100 and 1900.
            If Moneda <> "MXN" Then
                'Registra Cargo a Cuenta Cliente Dólares
                insertaMovto_Cargo_ClienteMonedaExtranejera("F", StatusFactura, RowFactura, cveCtaCliente_MonedaExtranjera, nextPolizaFolio)
            End If
            If Moneda <> "MXN" Then
                'Registra Cargo a Cuenta Cliente Complementaria
                insertaMovto_Cargo_ClienteComplentaria("F", StatusFactura, RowFactura, cveCtaCliente_Complementaria, nextPolizaFolio)
            End If

            'Registra Abono a Cuenta de IVA
            insertaMovto_IVA(StatusFactura, RowFactura, IIf(RowFactura("numIVA") = 16, cuenta_IVA16, cuenta_IVA11), nextPolizaFolio)

            ' The IVA row just added uses the 16% account only when numIVA equals 16 and the 11%
            ' account for any other rate, 0 included.
            Dim rowsProductos() As DataRow = obtenConceptosFactura(RowFactura("num_Doc"))
            Dim ExcluirDelCFD As Boolean = False
            If Not rowsProductos Is Nothing AndAlso rowsProductos.Length > 0 Then
                ' Movement numbers 1 and 2 belong to the client and IVA rows, so concepts start at
                ' 3, and an excluded concept takes no number. Example: three concepts with the
                ' second excluded are numbered 3 and 4.
                Dim numMovto As Integer = 3
                For Each row As DataRow In rowsProductos
                    ExcluirDelCFD = False

                    ' The text goes through CBool, so it must read as True, False or a number; a
                    ' null value counts as not excluded.
                    If Not IsDBNull(row("ExcluirDelCFD")) Then ExcluirDelCFD = CBool(row("ExcluirDelCFD").ToString.Trim)

                    If ExcluirDelCFD = False Then
                        insertaMovto_Concepto(StatusFactura,
                                              RowFactura,
                                              row,
                                              nextPolizaFolio,
                                              numMovto)
                        numMovto += 1
                    End If
                Next
            End If


            ' The discount is posted through insertaMovto_Cargo with type "D": a debit to the
            ' discount account on an invoice and a credit on a cancellation.
            If IIf(IsDBNull(RowFactura("Descuento")), 0, RowFactura("Descuento")) <> 0 Then
                'Registra Cargo a Cuenta de Descuentos
                insertaMovto_Cargo("D", StatusFactura, RowFactura, cuenta_Desctos, nextPolizaFolio)
            End If

            ' The ISH, local duty, ISR and tip rows are dated on InvoiceDate for an invoice and on
            ' CancelledOn for a cancellation. The date is passed as trimmed text and converted
            ' back to Date by the Date parameter, using the current culture.
            If IIf(IsDBNull(RowFactura("ISHimporte")), 0, RowFactura("ISHimporte")) <> 0 Then
                If StatusFactura = "F" Then
                    insertaMovto_ISH(StatusFactura, RowFactura, cuenta_ISH, nextPolizaFolio, RowFactura("InvoiceDate").ToString.Trim)
                End If
                If StatusFactura = "C" Then
                    insertaMovto_ISH(StatusFactura, RowFactura, cuenta_ISH, nextPolizaFolio, RowFactura("CancelledOn").ToString.Trim)
                End If
            End If
            If IIf(IsDBNull(RowFactura("ImpLocTrasladoImporte")), 0, RowFactura("ImpLocTrasladoImporte")) <> 0 Then
                If StatusFactura = "F" Then
                    insertaMovto_ImpDerecho(StatusFactura, RowFactura, cuenta_ImpDerecho, nextPolizaFolio, RowFactura("InvoiceDate").ToString.Trim)
                End If
                If StatusFactura = "C" Then
                    insertaMovto_ImpDerecho(StatusFactura, RowFactura, cuenta_ImpDerecho, nextPolizaFolio, RowFactura("CancelledOn").ToString.Trim)
                End If
            End If
            ' RetencionISR here is the sum that Valida_ISR wrote into the row from the concept
            ' details, not the value first read with the invoice.
            If IIf(IsDBNull(RowFactura("RetencionISR")), 0, RowFactura("RetencionISR")) <> 0 Then
                If StatusFactura = "F" Then
                    insertaMovto_ISR(StatusFactura, RowFactura, cuenta_ISR, nextPolizaFolio, RowFactura("InvoiceDate").ToString.Trim)
                End If
                If StatusFactura = "C" Then
                    insertaMovto_ISR(StatusFactura, RowFactura, cuenta_ISR, nextPolizaFolio, RowFactura("CancelledOn").ToString.Trim)
                End If
            End If
            ' The column is checked before it is read, so an invoice row without a Propina column
            ' adds no tip movement.
            If RowFactura.Table.Columns.Contains("Propina") AndAlso IIf(IsDBNull(RowFactura("Propina")), 0, RowFactura("Propina")) <> 0 Then
                If StatusFactura = "F" Then
                    insertaMovto_PropinaFront(StatusFactura, RowFactura, cuenta_Propina, nextPolizaFolio, RowFactura("InvoiceDate").ToString.Trim)
                End If
                If StatusFactura = "C" Then
                    insertaMovto_PropinaFront(StatusFactura, RowFactura, cuenta_Propina, nextPolizaFolio, RowFactura("CancelledOn").ToString.Trim)
                End If
            End If
            ' The comparison uses totals rounded to two decimals, while insertaMovto_Ajuste books
            ' the unrounded difference. Example: debits 1160.004 and credits 1160.001 both round
            ' to 1160.00, so no row is added; 1160.00 against 1159.99 adds an adjustment of 0.01.
            If Math.Round(TotalCargos, 2) <> Math.Round(TotalCreditos, 2) Then
                If StatusFactura = "F" Then
                    insertaMovto_Ajuste(StatusFactura, RowFactura, cuenta_Ajuste, nextPolizaFolio, RowFactura("InvoiceDate").ToString.Trim)
                End If
                If StatusFactura = "C" Then
                    insertaMovto_Ajuste(StatusFactura, RowFactura, cuenta_Ajuste, nextPolizaFolio, RowFactura("CancelledOn").ToString.Trim)
                End If
            End If

            ' All movement rows are saved by this single Update; before it they exist only in the
            ' dataset.
            Call ePoliza_Dataset.Update()

            ' After saving, the folio goes both to the stored pre-invoice header, when SetNumDocto
            ' finds a header row, and to the in-memory RowFactura, so the caller sees the same
            ' folio that was saved.
            If StatusFactura = "F" Then
                Dim CLS_BookDocument_PreFactura = New CoreFoundation.eBook.BusinessLayer.CLS_Book_Document(Book_PreFacturas)
                CLS_BookDocument_PreFactura.SetNumDocto(RowFactura("Num_Doc"))
                If CLS_BookDocument_PreFactura.dtEnc.Rows.Count > 0 Then
                    CLS_BookDocument_PreFactura.dtEnc.Rows(0).Item("cxcFolioPoliza") = nextPolizaFolio
                    CLS_BookDocument_PreFactura.Save()
                End If
                RowFactura("cxcFolioPoliza") = nextPolizaFolio
            End If
            ' Cancellations record their folio in cxcFolioPolizaCanc, which
            ' ValidaExiste_CancelacionDeFacturaEnPolizas reads first to refuse a second
            ' cancellation posting.
            If StatusFactura = "C" Then
                Dim CLS_BookDocument_PreFactura = New CoreFoundation.eBook.BusinessLayer.CLS_Book_Document(Book_PreFacturas)
                CLS_BookDocument_PreFactura.SetNumDocto(RowFactura("Num_Doc"))
                If CLS_BookDocument_PreFactura.dtEnc.Rows.Count > 0 Then
                    CLS_BookDocument_PreFactura.dtEnc.Rows(0).Item("cxcFolioPolizaCanc") = nextPolizaFolio
                    CLS_BookDocument_PreFactura.Save()
                End If
                RowFactura("cxcFolioPolizaCanc") = nextPolizaFolio
            End If

            ' Success is the only result that starts with "<SI>"; every other non-empty return of
            ' this routine is a message from a failed check.
            Return "<SI> Importada Folio: " & nextPolizaFolio

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Refuses an invoice that already appears in a policy, matched by folio number and series, or
    ''' whose date falls before the process period. When a match is found and the pre-invoice has no
    ''' cxcFolioPoliza yet, the found folio is stored in both the pre-invoice header and RowFactura
    ''' before the message is returned.
    ''' </summary>
    Private Function ValidaExiste_FacturaEnPolizas(ByVal RowFactura As DataRow) As String
        ValidaExiste_FacturaEnPolizas = ""
        Dim sMensajeValida As String = ""
        Try
            Dim FolioFactura As String = RowFactura("FolioNumber")
            Dim SerieFactura As String = RowFactura("FolioSerie")
            Dim DatosPoliza() As DataRow = Existe_FacturaEnPolizas(FolioFactura, SerieFactura)
            If Not DatosPoliza Is Nothing AndAlso DatosPoliza.Length > 0 Then
                Dim NumPoliza As String = DatosPoliza(0)("NumPoliza").ToString.Trim
                ' This MesProceso is a local string from the found policy and hides the class
                ' field only inside this block; the period check below uses the class field again.
                Dim MesProceso As String = DatosPoliza(0)("MesProceso").ToString.Trim
                Dim FolioPoliza As String = DatosPoliza(0)("FolioPoliza").ToString.Trim

                sMensajeValida = "Factura ya existe en la Póliza: " & NumPoliza & " en el Mes: " & MesProceso & " Folio: " & FolioPoliza
                ' The back-fill runs only when the row's folio is empty, so an existing folio on
                ' the pre-invoice is never overwritten here.
                If String.IsNullOrEmpty(RowFactura("cxcFolioPoliza").ToString.Trim) Then
                    Dim CLS_BookDocument_PreFactura = New CoreFoundation.eBook.BusinessLayer.CLS_Book_Document(Book_PreFacturas)
                    CLS_BookDocument_PreFactura.SetNumDocto(RowFactura("Num_Doc"))
                    If CLS_BookDocument_PreFactura.dtEnc.Rows.Count > 0 Then
                        CLS_BookDocument_PreFactura.dtEnc.Rows(0).Item("cxcFolioPoliza") = FolioPoliza
                        CLS_BookDocument_PreFactura.Save()
                    End If
                    RowFactura("cxcFolioPoliza") = FolioPoliza
                End If
                ValidaExiste_FacturaEnPolizas = sMensajeValida
                Exit Function
            End If
            Dim nextMes As Integer = Month(CDate(RowFactura("InvoiceDate")))
            Dim nextAnio As Integer = Year(CDate(RowFactura("InvoiceDate")))
            ' Earlier years are refused, and within the process year earlier months are refused;
            ' the process month and anything later pass. Example: with process month 5, an invoice
            ' from month 4 of that year fails and one from month 6 passes.
            If nextAnio < AnioProceso Or (nextAnio = AnioProceso And nextMes < MesProceso) Then
                sMensajeValida = "Fecha de la Factura es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" & MesProceso & " y Anio: " & AnioProceso & " )"
                ValidaExiste_FacturaEnPolizas = sMensajeValida
                Exit Function
            End If
            ValidaExiste_FacturaEnPolizas = sMensajeValida
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Refuses a cancellation that is already posted, first by the row's own cxcFolioPolizaCanc and
    ''' then by looking for the folio number in the policies, and refuses cancellation dates before
    ''' the process period. A policy match back-fills cxcFolioPolizaCanc when the row had it empty.
    ''' </summary>
    Private Function ValidaExiste_CancelacionDeFacturaEnPolizas(ByVal RowFactura As DataRow) As String
        ValidaExiste_CancelacionDeFacturaEnPolizas = ""
        Dim sMensajeValida As String = ""
        Try
            Dim FolioPolizaCancelacion As String = RowFactura("cxcFolioPolizaCanc").ToString.Trim
            ' This is a string comparison, not a numeric one: values such as "5" or "12" sort
            ' after "0" and count as posted, while an empty string and "0" itself do not.
            If FolioPolizaCancelacion > "0" Then
                sMensajeValida = "Cancelación ya existe en la Póliza: " & FolioPolizaCancelacion
                ValidaExiste_CancelacionDeFacturaEnPolizas = sMensajeValida
                Exit Function
            End If
            Dim FolioFactura As String = RowFactura("FolioNumber")
            Dim DatosPoliza() As DataRow
            DatosPoliza = Existe_CancelacionDeFacturaEnPolizas(FolioFactura)
            If Not DatosPoliza Is Nothing AndAlso DatosPoliza.Length > 0 Then
                Dim NumPoliza As String = DatosPoliza(0)("NumPoliza").ToString.Trim
                Dim MesProceso As String = DatosPoliza(0)("MesProceso").ToString.Trim
                Dim FolioPoliza As String = DatosPoliza(0)("FolioPoliza").ToString.Trim
                sMensajeValida = "Cancelación ya existe en la Póliza: " & NumPoliza & " en el Mes: " & MesProceso & " Folio: " & FolioPoliza
                ' Only an empty cancellation folio is back-filled; a value such as "0", which
                ' passed the test above, is left as it is.
                If String.IsNullOrEmpty(FolioPolizaCancelacion) Then
                    Dim CLS_BookDocument_PreFactura = New CoreFoundation.eBook.BusinessLayer.CLS_Book_Document(Book_PreFacturas)
                    CLS_BookDocument_PreFactura.SetNumDocto(RowFactura("Num_Doc"))
                    If CLS_BookDocument_PreFactura.dtEnc.Rows.Count > 0 Then
                        CLS_BookDocument_PreFactura.dtEnc.Rows(0).Item("cxcFolioPolizaCanc") = FolioPoliza
                        CLS_BookDocument_PreFactura.Save()
                    End If
                    RowFactura("cxcFolioPolizaCanc") = FolioPoliza
                End If

                ValidaExiste_CancelacionDeFacturaEnPolizas = sMensajeValida
                Exit Function
            End If

            ' Cancellations are judged by CancelledOn rather than InvoiceDate, so an invoice from
            ' an earlier period can still be cancelled in the current one.
            Dim nextMes As Integer = Month(CDate(RowFactura("CancelledOn")))
            Dim nextAnio As Integer = Year(CDate(RowFactura("CancelledOn")))
            If nextAnio < AnioProceso Or (nextAnio = AnioProceso And nextMes < MesProceso) Then
                sMensajeValida = "Fecha de la Cancelación es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" & MesProceso & " y Anio: " & AnioProceso & " )"
                ValidaExiste_CancelacionDeFacturaEnPolizas = sMensajeValida
                Exit Function
            End If

            ValidaExiste_CancelacionDeFacturaEnPolizas = sMensajeValida
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Requires the discount account only when the invoice has a non-zero Descuento; a null
    ''' Descuento counts as zero and needs no account.
    ''' </summary>
    Private Function Valida_Descuentos(ByVal RowFactura As DataRow) As String
        Try
            If IIf(IsDBNull(RowFactura("Descuento")), 0, RowFactura("Descuento")) <> 0 Then
                If cuenta_Desctos = "" Then
                    Return "La Factura tiene Descuento, no está configurada la cuenta de Descuentos en el book 'eConfigGral'."
                End If
            End If
            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Requires the ISH account only when ISHimporte is non-zero; a null amount counts as zero.
    ''' </summary>
    Private Function Valida_ISH(ByVal RowFactura As DataRow) As String
        Try
            If IIf(IsDBNull(RowFactura("ISHimporte")), 0, RowFactura("ISHimporte")) <> 0 Then
                If cuenta_ISH Is Nothing OrElse cuenta_ISH = "" Then
                    Return "La Factura tiene Impuesto Sobre Hospedaje, no está configurada la cuenta de ISH en el book 'eConfigGral'."
                End If
            End If
            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Requires the local duty account only when ImpLocTrasladoImporte is non-zero; a null amount
    ''' counts as zero.
    ''' </summary>
    Private Function Valida_ImpDerecho(ByVal RowFactura As DataRow) As String
        Try
            If IIf(IsDBNull(RowFactura("ImpLocTrasladoImporte")), 0, RowFactura("ImpLocTrasladoImporte")) <> 0 Then
                If cuenta_ImpDerecho Is Nothing OrElse cuenta_ImpDerecho = "" Then
                    Return "La Factura tiene Impuesto Local Derecho, no está configurada la cuenta en el book 'eConfigGral'."
                End If
            End If
            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Unlike the other checks, this one recalculates a value and never blocks. It sums
    ''' IsrRetImporteDET over all concepts, with nulls as 0, overwrites RetencionISR on the invoice
    ''' row, and when the sum is non-zero but no ISR account is configured it only marks the row.
    ''' Example: details of 50 and 25 give RetencionISR 75.
    ''' </summary>
    Private Function Valida_ISR(ByVal RowFactura As DataRow) As String
        Try
            Dim ISR_retencion_Ent As Double = 0

            Dim rowsProductos() As DataRow = obtenConceptosFactura(RowFactura("NUM_DOC"))
            If Not rowsProductos Is Nothing AndAlso rowsProductos.Length > 0 Then
                For Each row As DataRow In rowsProductos
                    ISR_retencion_Ent = ISR_retencion_Ent + IIf(IsDBNull(row("IsrRetImporteDET")), 0, row("IsrRetImporteDET"))
                Next

            End If
            RowFactura("RetencionISR") = ISR_retencion_Ent

            If ISR_retencion_Ent <> 0 Then
                If cuenta_ISR Is Nothing OrElse cuenta_ISR = "" Then
                    RowFactura("EstatusImportacion") = False
                    ' Assigning these columns requires the invoice row to carry EstatusImportacion
                    ' and Mensaje, otherwise the assignment throws.
                    RowFactura("Mensaje") = RowFactura("Mensaje") & "La Factura tiene ISR, no está configurada la cuenta de ISR en el book 'eConfigGral'."
                End If
            End If
            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' The check is skipped entirely when the invoice row has no Propina column; otherwise a
    ''' non-zero tip requires the tip account.
    ''' </summary>
    Private Function Valida_PropinaFront(ByVal RowFactura As DataRow) As String
        Try
            If RowFactura.Table.Columns.Contains("Propina") Then
                If IIf(IsDBNull(RowFactura("Propina")), 0, RowFactura("Propina")) <> 0 Then
                    If cuenta_Propina Is Nothing OrElse cuenta_Propina = "" Then
                        Return "La Factura tiene Propina, no está configurada la cuenta de Propina en el book 'eConfigGral'."
                    End If
                End If
            End If
            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns only an empty string. When cuenta_Ajuste is empty it runs the catalog verification,
    ''' writes a fixed key into CveCtaAjuste of the first eConfigGral row with num_doc &gt; 0, saves
    ''' it and caches it, so later carga_dtcxcConfigGral calls load that key from configuration.
    ''' Rows(0) depends on the configuration row that carga_dtcxcConfigGral already required.
    ''' </summary>
    Private Function Valida_CuentaAjuste() As String
        Try
            If cuenta_Ajuste Is Nothing OrElse cuenta_Ajuste = "" Then

                Dim Verifica = New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
                Verifica.VerifyCuentasContables()
                ' 6300000002	AJUSTES POR REDONDEO (SOLBENO)			EGRESOS Ajustar al peso
                '2017-04-18
                Dim bd_eConfigGral As New CLS_BookDataset("eConfigGral", "num_doc > 0")
                bd_eConfigGral.HeaderTable.Rows(0)("CveCtaAjuste") = "6300000002"
                bd_eConfigGral.Update()
                cuenta_Ajuste = bd_eConfigGral.HeaderTable.Rows(0)("CveCtaAjuste")
            End If
            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Adds the client movement (TipoMovto "F") or the discount movement ("D"), both as movement
    ''' number 1. On an invoice the amount goes to Cargo and into TotalCargos; on a cancellation it
    ''' goes to Credito and into TotalCreditos. "D" uses Descuento as the amount.
    ''' </summary>
    Private Sub insertaMovto_Cargo(ByVal TipoMovto As String, ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal CveCtaContable As String, ByVal nextPolizaFolio As Integer)
        Try
            Dim rowPoliza As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            rowPoliza.Item("CveBusqueda1") = "FAC"
            rowPoliza.Item("CveBusqueda2") = "FAC"

            ' The FAC or CAN search keys mark the row as an invoice or a cancellation movement;
            ' the same pattern is repeated in each insertaMovto routine.
            If StatusFactura = "C" Then
                rowPoliza.Item("CveBusqueda1") = "CAN"
                rowPoliza.Item("CveBusqueda2") = "CAN"
            End If

            rowPoliza.Item("Estatus") = "P"
            rowPoliza.Item("CveCtaContable") = CveCtaContable
            rowPoliza.Item("CveDepartamento") = "50"
            rowPoliza.Item("EstatusDet") = 0
            rowPoliza.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)

            If TipoMovto = "F" Then
                rowPoliza.Item("ReferenciaMovto") = EVRERA.Funciones.StringLimit("FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150)
            End If
            If TipoMovto = "D" Then
                rowPoliza.Item("ReferenciaMovto") = EVRERA.Funciones.StringLimit("DESCUENTO FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial"), 150)
            End If
            ' For a cancellation this reference replaces the "F" or "D" text, so a cancelled
            ' discount row carries the same reference as the cancelled client row.
            If StatusFactura = "C" Then
                rowPoliza.Item("ReferenciaMovto") = EVRERA.Funciones.StringLimit("CANCELA FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial"), 150)
            End If


            ' The policy date is CancelledOn for a cancellation, while FechaDocumento, MesProceso
            ' and AnioProceso still come from InvoiceDate.
            rowPoliza.Item("FechaPoliza") = rowFactura("InvoiceDate")
            If StatusFactura = "C" Then rowPoliza.Item("FechaPoliza") = rowFactura("CancelledOn")
            rowPoliza.Item("FechaMovto") = Now()
            rowPoliza.Item("FechaDocumento") = rowFactura("InvoiceDate")
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura("FolioNumber")
            rowPoliza.Item("SerieReferencia") = rowFactura("FolioSerie")
            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza.Item("NumMovimiento") = 1

            ' Example: GranTotal 1160 with no tip gives 1160; a null or 0 GranTotal falls back to
            ' TotalAPagar; TotalAPagar 1000 with Propina 100 gives 1100 whatever GranTotal holds.
            Dim DblGranTotal As Double = 0
            If rowFactura.Table.Columns.Contains("GranTotal") Then
                DblGranTotal = IIf(IsDBNull(rowFactura("GranTotal")), 0, rowFactura("GranTotal"))
                If DblGranTotal = 0 Then
                    DblGranTotal = rowFactura("TotalAPagar")
                End If
            Else
                DblGranTotal = rowFactura("TotalAPagar")
            End If
            Dim DblPropina As Double = 0
            If rowFactura.Table.Columns.Contains("Propina") AndAlso Not IsDBNull(rowFactura("Propina")) Then DblPropina = rowFactura("Propina")
            If DblPropina <> 0 Then DblGranTotal = rowFactura("TotalAPagar") + DblPropina


            If StatusFactura <> "C" Then
                If TipoMovto = "F" Then
                    rowPoliza.Item("Cargo") = DblGranTotal
                End If

                If TipoMovto = "D" Then
                    rowPoliza.Item("Cargo") = rowFactura("Descuento")
                End If

                rowPoliza.Item("Credito") = 0

                If TipoMovto = "F" Then TotalCargos = TotalCargos + DblGranTotal
                If TipoMovto = "D" Then TotalCargos = TotalCargos + rowFactura("Descuento")

            Else
                rowPoliza.Item("Cargo") = 0
                If TipoMovto = "F" Then
                    rowPoliza.Item("Credito") = DblGranTotal
                End If

                If TipoMovto = "D" Then
                    rowPoliza.Item("Credito") = rowFactura("Descuento")
                End If

                If TipoMovto = "F" Then TotalCreditos = TotalCreditos + DblGranTotal
                If TipoMovto = "D" Then TotalCreditos = TotalCreditos + rowFactura("Descuento")
            End If

            ' Only the "F" row gets NumReferencia and TipoMovimiento; a discount row leaves both
            ' unset.
            If TipoMovto = "F" Then rowPoliza.Item("NumReferencia") = rowFactura("FolioNumber")

            If TipoMovto = "F" Then rowPoliza.Item("TipoMovimiento") = "F"

            rowPoliza.Item("ReferPoliza") = ""

            rowPoliza.Item("MesProceso") = Month(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("AnioProceso") = Year(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("RFCxml") = rowFactura("RFC").ToString.Trim
            rowPoliza.Item("UUIDxml") = rowFactura("UUID").ToString.Trim
            ' MontoXML carries the client total also on a discount row, where Cargo or Credito
            ' holds Descuento instead.
            rowPoliza.Item("MontoXML") = DblGranTotal
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Same as insertaMovto_Cargo, but the computed total is divided by Paridad and the row also
    ''' records Moneda and Paridad. A null or zero Paridad is taken as 1, so the division cannot
    ''' fail and the row then carries the full local amount. Example: 2000 at Paridad 20 posts 100.
    ''' </summary>
    Private Sub insertaMovto_Cargo_ClienteMonedaExtranejera(ByVal TipoMovto As String, ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal CveCtaContable As String, ByVal nextPolizaFolio As Integer)
        Try
            Dim rowPoliza As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            rowPoliza.Item("CveBusqueda1") = "FAC"
            rowPoliza.Item("CveBusqueda2") = "FAC"

            If StatusFactura = "C" Then
                rowPoliza.Item("CveBusqueda1") = "CAN"
                rowPoliza.Item("CveBusqueda2") = "CAN"
            End If

            rowPoliza.Item("Estatus") = "P"
            rowPoliza.Item("CveCtaContable") = CveCtaContable
            rowPoliza.Item("CveDepartamento") = "50"
            rowPoliza.Item("EstatusDet") = 0
            rowPoliza.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)

            If TipoMovto = "F" Then
                rowPoliza.Item("ReferenciaMovto") = EVRERA.Funciones.StringLimit("FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150)
            End If
            If TipoMovto = "D" Then
                rowPoliza.Item("ReferenciaMovto") = EVRERA.Funciones.StringLimit("DESCUENTO FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial"), 150)
            End If
            If StatusFactura = "C" Then
                rowPoliza.Item("ReferenciaMovto") = EVRERA.Funciones.StringLimit("CANCELA FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial"), 150)
            End If


            rowPoliza.Item("FechaPoliza") = rowFactura("InvoiceDate")
            If StatusFactura = "C" Then rowPoliza.Item("FechaPoliza") = rowFactura("CancelledOn")
            rowPoliza.Item("FechaMovto") = Now()
            rowPoliza.Item("FechaDocumento") = rowFactura("InvoiceDate")
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura("FolioNumber")
            rowPoliza.Item("SerieReferencia") = rowFactura("FolioSerie")
            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza.Item("NumMovimiento") = 1

            Dim DblGranTotal As Double = 0
            If rowFactura.Table.Columns.Contains("GranTotal") Then
                DblGranTotal = IIf(IsDBNull(rowFactura("GranTotal")), 0, rowFactura("GranTotal"))
                If DblGranTotal = 0 Then
                    DblGranTotal = rowFactura("TotalAPagar")
                End If
            Else
                DblGranTotal = rowFactura("TotalAPagar")
            End If
            Dim DblPropina As Double = 0
            If rowFactura.Table.Columns.Contains("Propina") AndAlso Not IsDBNull(rowFactura("Propina")) Then DblPropina = rowFactura("Propina")
            If DblPropina <> 0 Then DblGranTotal = rowFactura("TotalAPagar") + DblPropina

            Dim Moneda As String = IIf(IsDBNull(rowFactura("Moneda")), "", rowFactura("Moneda"))
            Dim Paridad As Double = IIf(IsDBNull(rowFactura("Paridad")) OrElse rowFactura("Paridad") = 0, 1, rowFactura("Paridad"))
            ' TotalCargos or TotalCreditos receive the divided amount, and the complementary row
            ' adds the remainder, which keeps the totals in local currency for the balance test.
            DblGranTotal = DblGranTotal / Paridad
            rowPoliza.Item("Moneda") = Moneda
            rowPoliza.Item("Paridad") = Paridad

            If StatusFactura <> "C" Then
                If TipoMovto = "F" Then
                    rowPoliza.Item("Cargo") = DblGranTotal
                End If

                If TipoMovto = "D" Then
                    rowPoliza.Item("Cargo") = rowFactura("Descuento")
                End If

                rowPoliza.Item("Credito") = 0

                If TipoMovto = "F" Then TotalCargos = TotalCargos + DblGranTotal
                If TipoMovto = "D" Then TotalCargos = TotalCargos + rowFactura("Descuento")

            Else
                rowPoliza.Item("Cargo") = 0
                If TipoMovto = "F" Then
                    rowPoliza.Item("Credito") = DblGranTotal
                End If

                If TipoMovto = "D" Then
                    rowPoliza.Item("Credito") = rowFactura("Descuento")
                End If

                If TipoMovto = "F" Then TotalCreditos = TotalCreditos + DblGranTotal
                If TipoMovto = "D" Then TotalCreditos = TotalCreditos + rowFactura("Descuento")
            End If

            If TipoMovto = "F" Then rowPoliza.Item("NumReferencia") = rowFactura("FolioNumber")

            If TipoMovto = "F" Then rowPoliza.Item("TipoMovimiento") = "F"

            rowPoliza.Item("ReferPoliza") = ""

            rowPoliza.Item("MesProceso") = Month(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("AnioProceso") = Year(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("RFCxml") = rowFactura("RFC").ToString.Trim
            rowPoliza.Item("UUIDxml") = rowFactura("UUID").ToString.Trim
            rowPoliza.Item("MontoXML") = DblGranTotal
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Posts the part of the local total not covered by the foreign-currency row: the total minus
    ''' the total divided by Paridad. Example: 2000 at Paridad 20 posts 1900; with Paridad missing
    ''' or 0 the divisor becomes 1 and the row posts 0.
    ''' </summary>
    Private Sub insertaMovto_Cargo_ClienteComplentaria(ByVal TipoMovto As String, ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal CveCtaContable As String, ByVal nextPolizaFolio As Integer)
        Try
            Dim rowPoliza As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            rowPoliza.Item("CveBusqueda1") = "FAC"
            rowPoliza.Item("CveBusqueda2") = "FAC"

            If StatusFactura = "C" Then
                rowPoliza.Item("CveBusqueda1") = "CAN"
                rowPoliza.Item("CveBusqueda2") = "CAN"
            End If

            rowPoliza.Item("Estatus") = "P"
            rowPoliza.Item("CveCtaContable") = CveCtaContable
            rowPoliza.Item("CveDepartamento") = "50"
            rowPoliza.Item("EstatusDet") = 0
            rowPoliza.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)

            If TipoMovto = "F" Then
                rowPoliza.Item("ReferenciaMovto") = EVRERA.Funciones.StringLimit("FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150)
            End If
            If TipoMovto = "D" Then
                rowPoliza.Item("ReferenciaMovto") = EVRERA.Funciones.StringLimit("DESCUENTO FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial"), 150)
            End If
            If StatusFactura = "C" Then
                rowPoliza.Item("ReferenciaMovto") = EVRERA.Funciones.StringLimit("CANCELA FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial"), 150)
            End If


            rowPoliza.Item("FechaPoliza") = rowFactura("InvoiceDate")
            If StatusFactura = "C" Then rowPoliza.Item("FechaPoliza") = rowFactura("CancelledOn")
            rowPoliza.Item("FechaMovto") = Now()
            rowPoliza.Item("FechaDocumento") = rowFactura("InvoiceDate")
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura("FolioNumber")
            rowPoliza.Item("SerieReferencia") = rowFactura("FolioSerie")
            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza.Item("NumMovimiento") = 1

            Dim DblGranTotal As Double = 0
            If rowFactura.Table.Columns.Contains("GranTotal") Then
                DblGranTotal = IIf(IsDBNull(rowFactura("GranTotal")), 0, rowFactura("GranTotal"))
                If DblGranTotal = 0 Then
                    DblGranTotal = rowFactura("TotalAPagar")
                End If
            Else
                DblGranTotal = rowFactura("TotalAPagar")
            End If
            Dim DblPropina As Double = 0
            If rowFactura.Table.Columns.Contains("Propina") AndAlso Not IsDBNull(rowFactura("Propina")) Then DblPropina = rowFactura("Propina")
            If DblPropina <> 0 Then DblGranTotal = rowFactura("TotalAPagar") + DblPropina

            Dim Moneda As String = IIf(IsDBNull(rowFactura("Moneda")), "", rowFactura("Moneda"))
            Dim Paridad As Double = IIf(IsDBNull(rowFactura("Paridad")) OrElse rowFactura("Paridad") = 0, 1, rowFactura("Paridad"))
            Dim resta As Double = 0
            resta = DblGranTotal / Paridad
            DblGranTotal = DblGranTotal - resta
            rowPoliza.Item("Moneda") = Moneda
            rowPoliza.Item("Paridad") = Paridad

            If StatusFactura <> "C" Then
                If TipoMovto = "F" Then
                    rowPoliza.Item("Cargo") = DblGranTotal
                End If

                If TipoMovto = "D" Then
                    rowPoliza.Item("Cargo") = rowFactura("Descuento")
                End If

                rowPoliza.Item("Credito") = 0

                If TipoMovto = "F" Then TotalCargos = TotalCargos + DblGranTotal
                If TipoMovto = "D" Then TotalCargos = TotalCargos + rowFactura("Descuento")

            Else
                rowPoliza.Item("Cargo") = 0
                If TipoMovto = "F" Then
                    rowPoliza.Item("Credito") = DblGranTotal
                End If

                If TipoMovto = "D" Then
                    rowPoliza.Item("Credito") = rowFactura("Descuento")
                End If

                If TipoMovto = "F" Then TotalCreditos = TotalCreditos + DblGranTotal
                If TipoMovto = "D" Then TotalCreditos = TotalCreditos + rowFactura("Descuento")
            End If

            If TipoMovto = "F" Then rowPoliza.Item("NumReferencia") = rowFactura("FolioNumber")

            If TipoMovto = "F" Then rowPoliza.Item("TipoMovimiento") = "F"

            rowPoliza.Item("ReferPoliza") = ""

            rowPoliza.Item("MesProceso") = Month(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("AnioProceso") = Year(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("RFCxml") = rowFactura("RFC").ToString.Trim
            rowPoliza.Item("UUIDxml") = rowFactura("UUID").ToString.Trim
            rowPoliza.Item("MontoXML") = DblGranTotal
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Adds the IVA movement as number 2 with IVACalculado as a credit. For a cancellation the
    ''' amount moves to Cargo, and the totals are corrected by adding it to TotalCargos and taking
    ''' back the credit added just before, so the net effect is a single debit.
    ''' </summary>
    Private Sub insertaMovto_IVA(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal CveCtaIVA As String, ByVal nextPolizaFolio As Integer)
        Try
            Dim rowPoliza As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            rowPoliza.Item("CveBusqueda1") = "FAC"
            rowPoliza.Item("CveBusqueda2") = "FAC"
            ' This row sets SerieReferencia but no FechaDocumento, unlike the client movement.
            rowPoliza.Item("SerieReferencia") = rowFactura("FolioSerie")
            If StatusFactura = "C" Then
                rowPoliza.Item("CveBusqueda1") = "CAN"
                rowPoliza.Item("CveBusqueda2") = "CAN"
            End If

            rowPoliza.Item("Estatus") = "P"
            rowPoliza.Item("CveCtaContable") = CveCtaIVA
            rowPoliza.Item("CveDepartamento") = "50"
            rowPoliza.Item("EstatusDet") = 0
            rowPoliza.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIVA)


            rowPoliza.Item("ReferenciaMovto") = EVRERA.Funciones.StringLimit("FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & "IVA", 150)
            If StatusFactura = "C" Then
                rowPoliza.Item("ReferenciaMovto") = EVRERA.Funciones.StringLimit("CANCELA FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & "IVA", 150)
            End If

            rowPoliza.Item("FechaPoliza") = rowFactura("InvoiceDate")
            If StatusFactura = "C" Then rowPoliza.Item("FechaPoliza") = rowFactura("CancelledOn")
            rowPoliza.Item("FechaMovto") = Now()
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura("FolioNumber")

            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC

            rowPoliza.Item("NumMovimiento") = 2

            rowPoliza.Item("Cargo") = 0
            rowPoliza.Item("Credito") = rowFactura("IVACalculado")

            TotalCreditos = TotalCreditos + rowFactura("IVACalculado")

            If StatusFactura = "C" Then
                rowPoliza.Item("Cargo") = rowFactura("IVACalculado")
                rowPoliza.Item("Credito") = 0

                TotalCargos = TotalCargos + rowFactura("IVACalculado")
                TotalCreditos = TotalCreditos - rowFactura("IVACalculado")
            End If

            rowPoliza.Item("NumReferencia") = rowFactura("FolioNumber")

            rowPoliza.Item("ReferPoliza") = ""

            rowPoliza.Item("MesProceso") = Month(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("AnioProceso") = Year(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)
        Catch ex As Exception
            Throw ex
        End Try

    End Sub


    ''' <summary>
    ''' Adds one revenue movement per concept, with the account and department of the matching
    ''' catalog product and the concept Importe as a credit, or a debit on cancellation with the
    ''' same add-then-reverse handling of the totals as the IVA row. row_prod(0) expects the product
    ''' to exist; valida_ConceptosFactura runs before this and adds missing products to the catalog.
    ''' </summary>
    Private Sub insertaMovto_Concepto(ByVal StatusFactura As String,
                                      ByVal rowFactura As DataRow,
                                      ByVal rowConcepto As DataRow,
                                      ByVal nextPolizaFolio As Integer,
                                      ByVal numMovto As Integer)
        Try
            Dim ClaveProd As String = rowConcepto("ClaveProducto")
            Dim row_prod() As DataRow = obtenProducto(ClaveProd)

            Dim rowPoliza As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            rowPoliza.Item("CveBusqueda1") = "FAC"
            rowPoliza.Item("CveBusqueda2") = "FAC"

            If StatusFactura = "C" Then
                rowPoliza.Item("CveBusqueda1") = "CAN"
                rowPoliza.Item("CveBusqueda2") = "CAN"
            End If

            rowPoliza.Item("Estatus") = "P"
            rowPoliza.Item("CveCtaContable") = row_prod(0)("CveCtaContable").ToString.Trim
            ' The department comes from the product here, while the other movement routines always
            ' write department 50.
            rowPoliza.Item("CveDepartamento") = row_prod(0)("CveDeptoContable").ToString.Trim
            rowPoliza.Item("EstatusDet") = 0
            rowPoliza.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(row_prod(0)("CveCtaContable").ToString.Trim)


            ' The reference joins the invoice series and number with the product code and the
            ' catalog description.
            rowPoliza.Item("ReferenciaMovto") = EVRERA.Funciones.StringLimit("FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & ClaveProd & "/" & row_prod(0)("Descripcion").ToString.Trim, 150)
            If StatusFactura = "C" Then
                rowPoliza.Item("ReferenciaMovto") = EVRERA.Funciones.StringLimit("CANCELA FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & ClaveProd & "/" & row_prod(0)("Descripcion").ToString.Trim, 150)
            End If


            rowPoliza.Item("FechaPoliza") = rowFactura("InvoiceDate")
            If StatusFactura = "C" Then rowPoliza.Item("FechaPoliza") = rowFactura("CancelledOn")

            rowPoliza.Item("FechaMovto") = Now()
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura("FolioNumber")
            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza.Item("NumMovimiento") = numMovto


            rowPoliza.Item("Cargo") = 0
            rowPoliza.Item("Credito") = rowConcepto("Importe")
            TotalCreditos = TotalCreditos + rowConcepto("Importe")

            If StatusFactura = "C" Then
                rowPoliza.Item("Cargo") = rowConcepto("Importe")
                rowPoliza.Item("Credito") = 0

                TotalCargos = TotalCargos + rowConcepto("Importe")
                TotalCreditos = TotalCreditos - rowConcepto("Importe")
            End If

            rowPoliza.Item("NumReferencia") = 0

            rowPoliza.Item("ReferPoliza") = ""

            rowPoliza.Item("MesProceso") = Month(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("AnioProceso") = Year(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Credits ISHimporte to the ISH account on an invoice and debits it on a cancellation, with
    ''' the same add-then-reverse handling of the totals as the IVA row. The row takes FhaPoliza
    ''' from the caller and uses movement number 1, like the client row.
    ''' </summary>
    Public Sub insertaMovto_ISH(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal cuenta_ISH As String, ByVal nextPolizaFolio As Integer, ByVal FhaPoliza As Date)
        Try
            Dim rowPoliza As DataRow = ePoliza_Dataset.HeaderTable.NewRow
            rowPoliza.Item("CveBusqueda1") = "FAC"
            rowPoliza.Item("CveBusqueda2") = "FAC"
            If StatusFactura = "C" Then
                rowPoliza.Item("CveBusqueda1") = "CAN"
                rowPoliza.Item("CveBusqueda2") = "CAN"
            End If
            rowPoliza.Item("Estatus") = "P"
            rowPoliza.Item("CveCtaContable") = cuenta_ISH
            rowPoliza.Item("CveDepartamento") = "50"
            rowPoliza.Item("EstatusDet") = 0
            rowPoliza.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_ISH)

            rowPoliza.Item("ReferenciaMovto") = EVRERA.Funciones.StringLimit("IMPUESTO SOBRE HOSPEDAJE  FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150)

            rowPoliza.Item("FechaPoliza") = FhaPoliza
            rowPoliza.Item("FechaMovto") = Now()
            rowPoliza.Item("FechaDocumento") = rowFactura("InvoiceDate")
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura("FolioNumber")

            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC

            rowPoliza.Item("NumMovimiento") = 1

            rowPoliza.Item("Cargo") = 0
            rowPoliza.Item("Credito") = rowFactura("ISHimporte")

            TotalCreditos = TotalCreditos + rowFactura("ISHimporte")

            If StatusFactura = "C" Then
                rowPoliza.Item("Cargo") = rowFactura("ISHimporte")
                rowPoliza.Item("Credito") = 0

                TotalCargos = TotalCargos + rowFactura("ISHimporte")
                TotalCreditos = TotalCreditos - rowFactura("ISHimporte")
            End If

            rowPoliza.Item("NumReferencia") = 0

            rowPoliza.Item("ReferPoliza") = ""

            rowPoliza.Item("MesProceso") = Month(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("AnioProceso") = Year(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Same handling as the ISH row for ImpLocTrasladoImporte and the local duty account, including
    ''' the caller-supplied date and movement number 1.
    ''' </summary>
    Public Sub insertaMovto_ImpDerecho(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal cuenta_ImpDerecho As String, ByVal nextPolizaFolio As Integer, ByVal FhaPoliza As Date)
        Try
            Dim rowPoliza As DataRow = ePoliza_Dataset.HeaderTable.NewRow
            rowPoliza.Item("CveBusqueda1") = "FAC"
            rowPoliza.Item("CveBusqueda2") = "FAC"
            If StatusFactura = "C" Then
                rowPoliza.Item("CveBusqueda1") = "CAN"
                rowPoliza.Item("CveBusqueda2") = "CAN"
            End If
            rowPoliza.Item("Estatus") = "P"
            rowPoliza.Item("CveCtaContable") = cuenta_ImpDerecho
            rowPoliza.Item("CveDepartamento") = "50"
            rowPoliza.Item("EstatusDet") = 0
            rowPoliza.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_ImpDerecho)

            rowPoliza.Item("ReferenciaMovto") = EVRERA.Funciones.StringLimit("IMPUESTO LOCAL DERECHO  FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150)

            rowPoliza.Item("FechaPoliza") = FhaPoliza
            rowPoliza.Item("FechaMovto") = Now()
            rowPoliza.Item("FechaDocumento") = rowFactura("InvoiceDate")
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura("FolioNumber")

            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC

            rowPoliza.Item("NumMovimiento") = 1

            rowPoliza.Item("Cargo") = 0
            rowPoliza.Item("Credito") = rowFactura("ImpLocTrasladoImporte")

            TotalCreditos = TotalCreditos + rowFactura("ImpLocTrasladoImporte")

            If StatusFactura = "C" Then
                rowPoliza.Item("Cargo") = rowFactura("ImpLocTrasladoImporte")
                rowPoliza.Item("Credito") = 0

                TotalCargos = TotalCargos + rowFactura("ImpLocTrasladoImporte")
                TotalCreditos = TotalCreditos - rowFactura("ImpLocTrasladoImporte")
            End If

            rowPoliza.Item("NumReferencia") = 0

            rowPoliza.Item("ReferPoliza") = ""

            rowPoliza.Item("MesProceso") = Month(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("AnioProceso") = Year(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Sides are the opposite of the other taxes: the retention is a debit on an invoice and a
    ''' credit on a cancellation. Example: concepts of 1000, IVA 160 and a retention of 100 against
    ''' a client total of 1060 give debits 1060 + 100 and credits 1000 + 160, both 1160, so no
    ''' adjustment row is added.
    ''' </summary>
    Public Sub insertaMovto_ISR(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal cuenta_ISR As String, ByVal nextPolizaFolio As Integer, ByVal FhaPoliza As Date)
        Try
            Dim rowPoliza As DataRow = ePoliza_Dataset.HeaderTable.NewRow
            rowPoliza.Item("CveBusqueda1") = "FAC"
            rowPoliza.Item("CveBusqueda2") = "FAC"
            If StatusFactura = "C" Then
                rowPoliza.Item("CveBusqueda1") = "CAN"
                rowPoliza.Item("CveBusqueda2") = "CAN"
            End If
            rowPoliza.Item("Estatus") = "P"
            rowPoliza.Item("CveCtaContable") = cuenta_ISR
            rowPoliza.Item("CveDepartamento") = "50"
            rowPoliza.Item("EstatusDet") = 0
            rowPoliza.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_ISR)

            rowPoliza.Item("ReferenciaMovto") = EVRERA.Funciones.StringLimit("IMPUESTO SOBRE RENTA  FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150)

            rowPoliza.Item("FechaPoliza") = FhaPoliza
            rowPoliza.Item("FechaMovto") = Now()
            rowPoliza.Item("FechaDocumento") = rowFactura("InvoiceDate")
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura("FolioNumber")

            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC

            rowPoliza.Item("NumMovimiento") = 1

            ' 2013-10-04
            rowPoliza.Item("Cargo") = rowFactura("RetencionISR")
            rowPoliza.Item("Credito") = 0

            TotalCargos = TotalCargos + rowFactura("RetencionISR")

            If StatusFactura = "C" Then
                rowPoliza.Item("Cargo") = 0
                rowPoliza.Item("Credito") = rowFactura("RetencionISR")

                TotalCargos = TotalCargos - rowFactura("RetencionISR")
                TotalCreditos = TotalCreditos + rowFactura("RetencionISR")
            End If

            rowPoliza.Item("NumReferencia") = 0

            rowPoliza.Item("ReferPoliza") = ""

            rowPoliza.Item("MesProceso") = Month(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("AnioProceso") = Year(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Credits the tip on an invoice and debits it on a cancellation, matching the tip that
    ''' insertaMovto_Cargo already included in the client amount. Example: TotalAPagar 1000 with
    ''' Propina 100 gives a client debit of 1100 and this credit of 100.
    ''' </summary>
    Public Sub insertaMovto_PropinaFront(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal cuenta_Propina As String, ByVal nextPolizaFolio As Integer, ByVal FhaPoliza As Date)
        Try
            Dim rowPoliza As DataRow = ePoliza_Dataset.HeaderTable.NewRow
            rowPoliza.Item("CveBusqueda1") = "FAC"
            rowPoliza.Item("CveBusqueda2") = "FAC"
            If StatusFactura = "C" Then
                rowPoliza.Item("CveBusqueda1") = "CAN"
                rowPoliza.Item("CveBusqueda2") = "CAN"
            End If
            rowPoliza.Item("Estatus") = "P"
            rowPoliza.Item("CveCtaContable") = cuenta_Propina
            rowPoliza.Item("CveDepartamento") = "50"
            rowPoliza.Item("EstatusDet") = 0
            rowPoliza.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_Propina)

            rowPoliza.Item("ReferenciaMovto") = EVRERA.Funciones.StringLimit("PROPINA FRONT FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150)

            rowPoliza.Item("FechaPoliza") = FhaPoliza
            rowPoliza.Item("FechaMovto") = Now()
            rowPoliza.Item("FechaDocumento") = rowFactura("InvoiceDate")
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura("FolioNumber")

            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC

            rowPoliza.Item("NumMovimiento") = 1

            rowPoliza.Item("Cargo") = 0
            rowPoliza.Item("Credito") = rowFactura("Propina")

            TotalCreditos = TotalCreditos + rowFactura("Propina")

            If StatusFactura = "C" Then
                rowPoliza.Item("Cargo") = rowFactura("Propina")
                rowPoliza.Item("Credito") = 0

                TotalCargos = TotalCargos + rowFactura("Propina")
                TotalCreditos = TotalCreditos - rowFactura("Propina")
            End If

            rowPoliza.Item("NumReferencia") = 0

            rowPoliza.Item("ReferPoliza") = ""

            rowPoliza.Item("MesProceso") = Month(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("AnioProceso") = Year(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Books the unrounded difference between the totals on the side that evens them out: a credit
    ''' when debits are larger, otherwise a debit. It adds nothing to TotalCargos or TotalCreditos,
    ''' so it is added after every other movement. Example: debits 1160.00 and credits 1159.99 give
    ''' a credit of 0.01.
    ''' </summary>
    Public Sub insertaMovto_Ajuste(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal cuenta_Ajuste As String, ByVal nextPolizaFolio As Integer, ByVal FhaPoliza As Date)
        Try
            Dim rowPoliza As DataRow = ePoliza_Dataset.HeaderTable.NewRow
            rowPoliza.Item("CveBusqueda1") = "FAC"
            rowPoliza.Item("CveBusqueda2") = "FAC"
            If StatusFactura = "C" Then
                rowPoliza.Item("CveBusqueda1") = "CAN"
                rowPoliza.Item("CveBusqueda2") = "CAN"
            End If
            rowPoliza.Item("Estatus") = "P"
            rowPoliza.Item("CveCtaContable") = cuenta_Ajuste
            rowPoliza.Item("CveDepartamento") = "50"
            rowPoliza.Item("EstatusDet") = 0
            rowPoliza.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_Ajuste)

            rowPoliza.Item("ReferenciaMovto") = EVRERA.Funciones.StringLimit("AJUSTE FRONT FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150)

            rowPoliza.Item("FechaPoliza") = FhaPoliza
            rowPoliza.Item("FechaMovto") = Now()
            rowPoliza.Item("FechaDocumento") = rowFactura("InvoiceDate")
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura("FolioNumber")

            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC

            rowPoliza.Item("NumMovimiento") = 1
            If TotalCargos > TotalCreditos Then
                rowPoliza.Item("Cargo") = 0
                rowPoliza.Item("Credito") = TotalCargos - TotalCreditos
            Else
                rowPoliza.Item("Cargo") = TotalCreditos - TotalCargos
                rowPoliza.Item("Credito") = 0
            End If

            rowPoliza.Item("NumReferencia") = 0
            rowPoliza.Item("ReferPoliza") = ""
            rowPoliza.Item("MesProceso") = Month(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("AnioProceso") = Year(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Credits the full client total, computed with the same GranTotal, TotalAPagar and tip rule as
    ''' insertaMovto_Cargo, to the given bridge account as movement 6, or debits it on a
    ''' cancellation. Propina is read without checking that the column exists, so the invoice row
    ''' must carry one.
    ''' </summary>
    Private Sub insertaMovto_CuentaPuente(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal CveCtaPuente_Complementaria As String, ByVal nextPolizaFolio As Integer)
        Try
            Dim rowPoliza As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            rowPoliza.Item("CveBusqueda1") = "FAC"
            rowPoliza.Item("CveBusqueda2") = "FAC"

            rowPoliza.Item("SerieReferencia") = rowFactura("FolioSerie")

            If StatusFactura = "C" Then
                rowPoliza.Item("CveBusqueda1") = "CAN"
                rowPoliza.Item("CveBusqueda2") = "CAN"
            End If

            rowPoliza.Item("Estatus") = "P"
            rowPoliza.Item("CveCtaContable") = CveCtaPuente_Complementaria
            rowPoliza.Item("CveDepartamento") = "50"
            rowPoliza.Item("EstatusDet") = 0
            rowPoliza.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaPuente_Complementaria)

            rowPoliza.Item("ReferenciaMovto") = EVRERA.Funciones.StringLimit("FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & "PUENTE", 150)
            If StatusFactura = "C" Then
                rowPoliza.Item("ReferenciaMovto") = EVRERA.Funciones.StringLimit("CANCELA FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & "PUENTE", 150)
            End If


            rowPoliza.Item("FechaPoliza") = rowFactura("InvoiceDate")
            If StatusFactura = "C" Then rowPoliza.Item("FechaPoliza") = rowFactura("CancelledOn")
            rowPoliza.Item("FechaMovto") = Now()
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura("FolioNumber")

            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC

            rowPoliza.Item("NumMovimiento") = 6

            Dim DblGranTotal As Double = 0
            If rowFactura.Table.Columns.Contains("GranTotal") Then
                DblGranTotal = IIf(IsDBNull(rowFactura("GranTotal")), 0, rowFactura("GranTotal"))
                If DblGranTotal = 0 Then
                    DblGranTotal = rowFactura("TotalAPagar")
                End If
            Else
                DblGranTotal = rowFactura("TotalAPagar")
            End If
            Dim DblPropina As Double = IIf(IsDBNull(rowFactura("Propina")), 0, rowFactura("Propina"))
            If DblPropina <> 0 Then DblGranTotal = rowFactura("TotalAPagar") + DblPropina

            rowPoliza.Item("Cargo") = 0
            rowPoliza.Item("Credito") = DblGranTotal
            TotalCreditos = TotalCreditos + DblGranTotal

            If StatusFactura = "C" Then
                rowPoliza.Item("Cargo") = DblGranTotal
                rowPoliza.Item("Credito") = 0

                TotalCargos = TotalCargos + DblGranTotal
                TotalCreditos = TotalCreditos - DblGranTotal
            End If

            rowPoliza.Item("NumReferencia") = 0

            rowPoliza.Item("ReferPoliza") = ""

            rowPoliza.Item("MesProceso") = Month(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("AnioProceso") = Year(CDate(rowFactura("InvoiceDate")))
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)
        Catch ex As Exception
            Throw ex
        End Try


    End Sub
    ''' <summary>
    ''' Requires the client found by RFC and commercial name to have a CveCtaContable that exists in
    ''' the account catalog at level 8. NivelSum is converted from text to Double, so a non-numeric
    ''' value throws rather than returning a message.
    ''' </summary>
    Private Function Valida_CuentaCliente(ByVal rowFactura As DataRow)
        Try
            Dim cveCta_Cliente As String = ""

            Dim rfcFactura As String = rowFactura("RFC")
            Dim nombreComercial As String = rowFactura("nombreComercial")
            Dim RowsCliente() As DataRow = obtenCliente(rfcFactura, nombreComercial)
            If Not RowsCliente Is Nothing AndAlso RowsCliente.Length > 0 Then
                cveCta_Cliente = RowsCliente(0)("CveCtaContable").ToString.Trim
            End If

            If cveCta_Cliente = "" Then
                Return "RFC no tiene configurado CveCtaContable en el Catálogo de Clientes"
            End If

            'Valida que CveCtaContable sea Nivel 8
            Dim rowscuenta() As DataRow = obtenCuenta(cveCta_Cliente)

            If Not rowscuenta Is Nothing AndAlso rowscuenta.Length > 0 Then
                Dim nivelSum As Double = rowscuenta(0)("NivelSum").ToString.Trim

                If nivelSum <> 8 Then
                    Return "CveCtaContable configurada en este cliente, no es de Nivel 8 en el Catalogo de Cuentas"
                End If
            Else
                Return "CveCtaContable configurada en este cliente, no existe en el Catalogo de Cuentas"
            End If

            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Works in two passes over the invoice concepts. The first pass adds any product missing from
    ''' the catalog, taking code, description and name from the concept; the second looks each
    ''' product up again and requires a non-empty CveCtaContable of level 8, returning on the first
    ''' failure. This code sets no account on the products it adds.
    ''' </summary>
    Private Function valida_ConceptosFactura(ByVal idEncabezadoFactura) As String
        '2013-09-30
        valida_ConceptosFactura = ""
        Dim cveCtaContable As String = ""

        Try


            Dim rowsProductos() As DataRow = obtenConceptosFactura(idEncabezadoFactura)
            If Not rowsProductos Is Nothing AndAlso rowsProductos.Length > 0 Then
                For Each row As DataRow In rowsProductos
                    Dim ClaveProd As String = row("ClaveProducto")
                    Dim row_prod() As DataRow = obtenProducto(ClaveProd)
                    If Not row_prod Is Nothing AndAlso row_prod.Length > 0 Then
                        cveCtaContable = row_prod(0)("CveCtaContable").ToString.Trim
                    Else
                        Dim ProductBAL = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.DefaultBooks.CLS_ProductBAL
                        Dim ProductInfo = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.DefaultBooks.CLS_ProductInfo
                        ' Null code or description values are stored as empty strings on the new
                        ' product.
                        ProductInfo.Code = If(IsDBNull(row("ClaveProducto")), "", row("ClaveProducto"))
                        ProductInfo.Description = If(IsDBNull(row("Descripcion")), "", row("Descripcion"))
                        ProductInfo.Name = If(IsDBNull(row("Descripcion")), "", row("Descripcion"))
                        Call ProductBAL.Save(ProductInfo)
                    End If
                Next
                For Each row As DataRow In rowsProductos
                    Dim ClaveProd As String = row("ClaveProducto")
                    Dim row_prod() As DataRow = obtenProducto(ClaveProd)
                    If Not row_prod Is Nothing AndAlso row_prod.Length > 0 Then
                        cveCtaContable = row_prod(0)("CveCtaContable").ToString.Trim
                    End If
                    If cveCtaContable = "" Then
                        Return "Producto:" & ClaveProd & " no tiene configurado CveCtaContable en el Catálogo de Productos"
                    End If

                    Dim rowscuenta() As DataRow = obtenCuenta(cveCtaContable)

                    If Not rowscuenta Is Nothing AndAlso rowscuenta.Length > 0 Then
                        Dim nivelSum As Double = rowscuenta(0)("NivelSum").ToString.Trim

                        If nivelSum <> 8 Then
                            Return "CveCtaContable configurada en Producto:" & ClaveProd & ", no es de Nivel 8 en el Catalogo de Cuentas"
                        End If

                    Else
                        Return "CveCtaContable configurada en Producto:" & ClaveProd & ", no existe en el Catalogo de Cuentas"
                    End If

                Next
            Else
                ' An invoice without concepts is refused outright, since there would be nothing to
                ' post against the client amount.
                Return "Factura no tiene Conceptos"
            End If
            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty string when the key exists in the catalog at level 8; the posting routine
    ''' calls it for both foreign-currency client accounts, and the message names the key that
    ''' failed.
    ''' </summary>
    Public Function valida_CuentasDolaresCliente(ByVal CveCtaContable As String)
        Try
            Dim rowscuenta() As DataRow = obtenCuenta(CveCtaContable)
            If Not rowscuenta Is Nothing AndAlso rowscuenta.Length > 0 Then
                Dim nivelSum As Double = rowscuenta(0)("NivelSum").ToString.Trim
                If nivelSum <> 8 Then
                    Return "Una de las cuentas contables de Moneda Extranjera, configurada en este Cliente [" & CveCtaContable & "], no es de Nivel 8 en el Catalogo de Cuentas"
                End If
            Else
                Return "Una de las cuentas contables de Moneda Extranjera, configurada en este Cliente [" & CveCtaContable & "], no existe en el Catalogo de Cuentas"
            End If
            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Same level-8 catalog check, applied to the complementary bank account from eConfigGral.
    ''' </summary>
    Public Function valida_CuentasGeneralComplementaria(ByVal CveCtaContable As String)
        Try
            Dim rowscuenta() As DataRow = obtenCuenta(CveCtaContable)
            If Not rowscuenta Is Nothing AndAlso rowscuenta.Length > 0 Then
                Dim nivelSum As Double = rowscuenta(0)("NivelSum").ToString.Trim
                If nivelSum <> 8 Then
                    Return "Cuenta configurada SOLBENOCveCtaBancos_ComplementariaMExt [" & CveCtaContable & "], en book eConfigGral, no es de Nivel 8 en el Catalogo de Cuentas"
                End If
            Else
                Return "Cuenta configurada SOLBENOCveCtaBancos_ComplementariaMExt [" & CveCtaContable & "], en book eConfigGral, no existe en el Catalogo de Cuentas"
            End If
            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Repeats the presence checks the posting routine makes for USD invoices, for a client given
    ''' by RFC and commercial name, without the catalog level check. A client that is not found
    ''' gives the foreign-currency account message.
    ''' </summary>
    Public Function valida_CuentasConfiguradasDolares(ByVal rfcFactura As String, ByVal nombreComercial As String) As String
        Try
            'AQUI OBTIENE CUENTAS CONTABLES DEL CLIENTE 
            Dim cveCta_Cliente As String = ""
            Dim cveCtaCliente_MonedaExtranjera As String = ""
            Dim cveCtaCliente_Complementaria As String = ""
            Dim RowsCliente() As DataRow = obtenCliente(rfcFactura, nombreComercial)
            If Not RowsCliente Is Nothing Then
                cveCta_Cliente = RowsCliente(0)("CveCtaContable").ToString.Trim
                cveCtaCliente_MonedaExtranjera = RowsCliente(0)("CtaMonedaExtran").ToString.Trim
                cveCtaCliente_Complementaria = RowsCliente(0)("CtaComplementar").ToString.Trim
            End If
            If cveCtaCliente_MonedaExtranjera = "" Then
                Return "El cliente no tiene configurada Cuenta de: CveCtaMonedaExtranjera"
            End If

            If cveCtaCliente_Complementaria = "" Then
                Return "El cliente no tiene configurada Cuenta de: CveCtaComplementaria_MEXT"
            End If
            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns the client's foreign-currency account key, or an empty string when the client is not
    ''' found or has none.
    ''' </summary>
    Public Function obten_clienteCveCtaContableMonedaExtranjera(ByVal rfcFactura As String, ByVal nombreComercial As String) As String
        obten_clienteCveCtaContableMonedaExtranjera = ""
        Try
            Dim cveCtaCliente_MonedaExtranjera As String = ""

            Dim RowsCliente() As DataRow = obtenCliente(rfcFactura, nombreComercial)
            If Not RowsCliente Is Nothing Then
                Dim cveCta_Cliente As String = RowsCliente(0)("CveCtaContable").ToString.Trim
                cveCtaCliente_MonedaExtranjera = RowsCliente(0)("CtaMonedaExtran").ToString.Trim
                Dim cveCtaCliente_Complementaria As String = RowsCliente(0)("CtaComplementar").ToString.Trim
            End If
            Return cveCtaCliente_MonedaExtranjera
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Requires both the main account and the effectively-collected account on a product; an
    ''' unknown product fails on the first check. Unlike valida_ConceptosFactura, it does not look
    ''' at catalog levels.
    ''' </summary>
    Public Function validaProductosSin_2cuentas(ByVal claveProducto) As String
        Try
            Dim row_prod() As DataRow = obtenProducto(claveProducto)
            Dim cveCtaContable As String = ""
            Dim cveCtaEfectivamenteCobrado As String = ""
            If Not row_prod Is Nothing AndAlso row_prod.Length > 0 Then
                cveCtaContable = row_prod(0)("CveCtaContable").ToString.Trim
                cveCtaEfectivamenteCobrado = row_prod(0)("CveCtaEfectivam").ToString.Trim
            End If
            If cveCtaContable = "" Then
                Return "El Producto no tiene configurada Cuenta: CveCtaContable"
            End If

            If cveCtaEfectivamenteCobrado = "" Then
                Return "El Producto no tiene configurada Cuenta: CveCtaEfectivamenteCobrado"
            End If
            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Delegates to the data layer with PreFacturaBookId_, so it reads invoices of the book set by
    ''' the latest cargaVariableGlobales call.
    ''' </summary>
    Private Function obtenFacturaDalvatix(ByVal FolioFactura As String) As DataRow
        Try
            Return DataLayer.CLS_ContabilizaDalvatixDAL.obtenFacturaDalvatix(FolioFactura, PreFacturaBookId_)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Private Function obtenFacturaCanceladaDalvatix(ByVal FolioFactura As String) As DataRow
        Try
            Return DataLayer.CLS_ContabilizaDalvatixDAL.obtenFacturaCanceladaDalvatix(FolioFactura, PreFacturaBookId_)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Function Existe_FacturaEnPolizas(ByVal FolioFactura As String, ByVal SerieFactura As String) As DataRow()
        Try
            Return DataLayer.CLS_ContabilizaDalvatixDAL.ExisteFacturaEnPolizas(FolioFactura, SerieFactura)
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' The series is passed as an empty string, so cancellations are looked up by folio number
    ''' without a series.
    ''' </summary>
    Private Function Existe_CancelacionDeFacturaEnPolizas(ByVal FolioFactura As String) As DataRow()
        Try
            Return DataLayer.CLS_ContabilizaDalvatixDAL.Existe_CancelacionDeFacturaEnPolizas(FolioFactura, "")
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Queries the header table of the eClient book, doubling single quotes in RFC and commercial
    ''' name, and keeps only rows with num_doc &gt; 0. It returns Nothing when nothing matches,
    ''' never an empty array.
    ''' </summary>
    Private Function obtenCliente(ByVal rfcFactura As String, ByVal nombreComercial As String) As DataRow()
        'Nombre Comercial se agrego, ya que puede haber mismo RFC con Franquicias distintas
        Try
            Dim strSql As String = ""
            Dim dt As DataTable = Nothing
            Dim rowsCliente() As DataRow = Nothing
            Dim Book As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Book().GetBook("eClient")
            Dim strTableName As String = ""
            strTableName = Book.HeaderTableName
            strSql = "SELECT * FROM " & strTableName
            strSql = strSql & " WHERE RFC = '" & Replace(rfcFactura, "'", "''") & "' AND NombreComercial='" & Replace(nombreComercial, "'", "''") & "'"
            strSql = strSql & " AND num_doc>0"
            dt = EVRERA.DataAccess.SqlHelper.ExecuteDatatable(strSql, EVRERA.GLOBAL.CONFIG.SystemConnectionString)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                rowsCliente = dt.Select
            End If
            Return rowsCliente
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns the first matching client as an entity object or throws. A miss becomes an
    ''' exception, and every exception is written to the console and rethrown as a new one whose
    ''' message starts with Client.GetEntityObject. BookName is a non-empty literal, so the query
    ''' always runs, using "eClient" directly as the table name instead of the book's
    ''' HeaderTableName as obtenCliente does.
    ''' </summary>
    Public Function GetClientSOLBENO(ByVal RFC As String, nombreComercial As String) As CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_ClientInfo
        GetClientSOLBENO = Nothing
        Try
            Dim clientData As DataTable
            Dim BookName = "eClient"
            If Not String.IsNullOrEmpty(BookName) Then
                clientData = EVRERA.DataAccess.SqlHelper.ExecuteDatatable("SELECT * FROM " & BookName & " WHERE RFC='" & Replace(RFC, "'", "''") & "' AND nombreComercial='" & Replace(nombreComercial, "'", "''") & "' AND num_doc > 0", EVRERA.GLOBAL.CONFIG.SystemConnectionString)

                If Not clientData Is Nothing AndAlso clientData.Rows.Count > 0 Then
                    GetClientSOLBENO = (New CoreFoundation.eBook.DataLayer.DefaultBooks.CLS_ClientDAL).GetClient(clientData.Rows(0))
                Else
                    Throw New Exception("No encontré el registro deseado")
                End If
            End If
        Catch ex As Exception
            Dim message As String = String.Format("Client.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Function

    Private Function obtenCuenta(ByVal CveCtaContable As String) As DataRow()
        Try
            Return DataLayer.CLS_ContabilizaDalvatixDAL.obtenCuenta(CveCtaContable)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Concepts are read for the pre-invoice book in PreFacturaBookId_; callers pass num_Doc from a
    ''' DataRow, which is converted implicitly to the Integer parameter.
    ''' </summary>
    Private Function obtenConceptosFactura(ByVal idEncabezadoFactura As Integer) As DataRow()
        Try
            Return DataLayer.CLS_ContabilizaDalvatixDAL.obtenConceptosFactura(idEncabezadoFactura, PreFacturaBookId_)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Private Function obtenProducto(ByVal cveProducto As String) As DataRow()
        Try
            Return DataLayer.CLS_ContabilizaDalvatixDAL.obtenProducto(cveProducto)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Private Function obtenCveCtaContable(ByVal rowFactura As DataRow) As String
        Try
            Return DataLayer.CLS_ContabilizaDalvatixDAL.obtenCveCtaContable(rowFactura)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
End Namespace
