' Turns one imported invoice, or its cancellation, into accounting policy rows saved through the
' ePoliza book. The public ContabilizaFactura entry points first load the process period, the
' capture id and the configured account keys into instance fields. They then fetch the invoice row
' and run a chain of validators, each returning "" or a message, and stop at the first message.
' Only when every check passes does the core overload reserve a policy folio, append client, IVA,
' concept and tax rows to one dataset while keeping running debit and credit totals, and save them
' in a single Update. It then writes the folio back onto the pre-invoice document, and the insert
' methods read the fields set by the loading steps directly.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Namespace BusinessLayer
''' <summary>
''' State lives in instance fields that each call overwrites: configuration accounts, the process
''' period, the capture id, the pre-invoice book id, the policy dataset and the running totals.
''' TotalCargos and TotalCreditos are zeroed only inside the core ContabilizaFactura, and the
''' dataset is replaced there, so calls on one instance must not overlap.
''' </summary>
Public Class CLS_ContabilizaDalvatix_DorlaTixBAL
    ''' <summary>
    ''' Dataset of the ePoliza book that collects every movement row of the current invoice.
    ''' ContabilizaFactura creates a new one per invoice and every insertaMovto method appends to
    ''' its HeaderTable, so calling one of the public insert methods before that point finds it
    ''' Nothing.
    ''' </summary>
    Dim ePoliza_Dataset As eBook.BusinessLayer.CLS_BookDataset
    ''' <summary>
    ''' Book metadata for the pre-invoice book whose id the caller supplies; CLS_Book_Document uses
    ''' it to reopen the invoice's own document and store the policy folio there.
    ''' </summary>
    Dim Book_PreFacturas As EntityObjects.CLS_BookInfo
    ''' <summary>
    ''' Start as the current month and year, but cargaVariableGlobales replaces both with the
    ''' project variables MesProceso and AnioProceso. The duplicate validators compare invoice and
    ''' cancellation dates against these to refuse earlier periods.
    ''' </summary>
    Private MesProceso As Integer = Now.Month()
    Private AnioProceso As Integer = Now.Year()
    Public Const ProgramName As String = "Polizas"
    Public Const SectionName As String = "Polizas"

    ''' <summary>
    ''' Stamped into the versPoliza column of every row the insert methods build, so rows produced
    ''' by this class carry the same tag.
    ''' </summary>
    Public Const versPoliza As String = "26agosto2015"

    ''' <summary>
    ''' Account keys read from the first eConfigGral row by carga_dtcxcConfigGral. An empty key
    ''' means not configured: cuenta_IVA16 is required for every invoice, while the discount, ISH,
    ''' ISR, tip and local-tax keys are demanded only when the invoice carries that amount, and an
    ''' empty cuenta_Ajuste is filled with a default.
    ''' </summary>
    Dim cuenta_IVA16 As String = "", cuenta_IVA11 As String = "", cuenta_Desctos As String = "", cuenta_ISH As String = "", cuenta_ISR As String = "", cuenta_Propina As String = "", cuenta_Ajuste As String = "", cuenta_ImpDerecho As String = "", FacturasAPolizasDolaresAsientoComplementaria As String = ""
    ''' <summary>
    ''' idCaptura_PolizaCxC is copied into IdCapturaContable of every row and stays 0 on a fresh
    ''' instance when no PolizaCxC capture configuration is found. PreFacturaBookId_ is the book id
    ''' that the invoice and concept lookups pass to the data layer.
    ''' </summary>
    Dim idCaptura_PolizaCxC As Integer = 0, PreFacturaBookId_ As Integer = 0
    ''' <summary>
    ''' Running sums of every Cargo and Credito added for the current invoice, updated by each
    ''' insert method. ContabilizaFactura zeroes them just before the first insert;
    ''' insertaMovto_Ajuste reads them to post the difference as a balancing row.
    ''' </summary>
    Dim TotalCargos As Double = 0, TotalCreditos As Double = 0
    ''' <summary>
    ''' Account key from the eConfigGral column SOLBENOCtaBancosCom. carga_dtcxcConfigGral refuses
    ''' the configuration when it is empty, and ContabilizaFactura checks on every invoice, whatever
    ''' its currency, that it exists in the catalog at level 8.
    ''' </summary>
    Dim CveCtaBancos_ComplementariaMExt As String = ""

    ''' <summary>
    ''' Loads the per-run context: pre-invoice book metadata, process month and year from project
    ''' variables, and the capture id. PreFacturaBookId_ is stored last, so if an earlier step
    ''' throws the field keeps the previous call's id. Both public entry points call this first
    ''' because obtenFacturaDalvatix and obtenConceptosFactura read PreFacturaBookId_.
    ''' </summary>
    Public Sub cargaVariableGlobales(PreFacturaBookId As Integer)
        Try
            Book_PreFacturas = New eBook.BusinessLayer.CLS_Book().GetBook(PreFacturaBookId)
            'SE TOMAN VARIABLES DE proyecto
            Dim projectVariableBAL1 As New InternalBooks.CLS_ProjectVariableBAL
            Dim projection_Var As EntityObjects.InternalBooks.CLS_ProjectVariableInfo
            projection_Var = projectVariableBAL1.GetProjectVariable("Polizas", "Polizas", "MesProceso")
            ' NumeroValue replaces the current-month default set at construction; the year below
            ' is handled the same way.
            MesProceso = projection_Var.NumeroValue
            projection_Var = projectVariableBAL1.GetProjectVariable("Polizas", "Polizas", "AnioProceso")
            AnioProceso = projection_Var.NumeroValue

            obtenIdCapturaDePoliza()
            PreFacturaBookId_ = PreFacturaBookId
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Looks up the PolizaCxC capture configuration through the ePoliza policy BAL. When the lookup
    ''' returns Nothing the field is left as it was, which on a fresh instance is 0.
    ''' </summary>
    Private Sub obtenIdCapturaDePoliza()
        Try
            Dim idCaptura_PolizaCxCInfo1 As New EntityObjects.InternalBooks.CLS_PolicyConfigInfo
            Dim idCaptura_PolizaCxCBAL1 As New DefaultBooks.CLS_PolizaBAL("ePoliza")
            idCaptura_PolizaCxCInfo1 = idCaptura_PolizaCxCBAL1.GetCapturaPolizaCxC_CxP("PolizaCxC")
            If Not idCaptura_PolizaCxCInfo1 Is Nothing Then idCaptura_PolizaCxC = idCaptura_PolizaCxCInfo1.Id
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Reads the first eConfigGral header row (num_doc &gt; 0) into the account fields and returns
    ''' a message only for the two accounts every invoice needs: cuenta_IVA16 and the SOLBENO bank
    ''' complementary account. An empty table yields a message; a Nothing result returns "" and
    ''' leaves the fields unchanged. The remaining accounts may be empty here and are checked per
    ''' invoice by the Valida_ methods.
    ''' </summary>
    Public Function carga_dtcxcConfigGral() As String
        Dim respuesta As String = ""
        Try
            Dim result As DataTable
            Dim sSQL As String, TableName As String
            Dim book1 As New eBook.BusinessLayer.CLS_Book
            Dim eConfigGralInfo As New EntityObjects.CLS_BookInfo
            'se Cargan datos del Tablero Configurable a utiliza
            eConfigGralInfo = book1.GetBook("eConfigGral")
            TableName = ""
            TableName = eConfigGralInfo.HeaderTableName
            sSQL = ""
            sSQL = "SELECT * FROM " & TableName
            sSQL = sSQL & " WHERE num_doc > 0 "

            result = SqlHelper.ExecuteDatatable(sSQL, [GLOBAL].CONFIG.SystemConnectionString)
            If Not result Is Nothing Then
                If result.Rows.Count > 0 Then
                    ' Only row 0 is read; if several configuration rows have num_doc > 0, the
                    ' others are ignored.
                    cuenta_IVA16 = result(0)("CveCtaIva16").ToString.Trim
                    cuenta_IVA11 = result(0)("CveCtaIva11").ToString.Trim
                    cuenta_Desctos = result(0)("CveCtaDescuento").ToString.Trim
                    cuenta_ISH = result(0)("CveCtaISH").ToString.Trim
                    cuenta_ISR = result(0)("CveCtaISR").ToString.Trim
                    cuenta_Propina = result(0)("CveCtaPropinaFront").ToString.Trim
                    cuenta_Ajuste = result(0)("CveCtaAjuste").ToString.Trim
                    FacturasAPolizasDolaresAsientoComplementaria = result(0)("FacturasAPolizasDolares").ToString.Trim
                    cuenta_ImpDerecho = result(0)("CveCtaImpDerecho").ToString.Trim

                    ' GoTo SALIR skips the remaining checks and returns the message; fields
                    ' already assigned above keep their new values, and
                    ' CveCtaBancos_ComplementariaMExt keeps its previous one.
                    If cuenta_IVA16 = "" Then
                        respuesta = "Falta configurar en el book 'eConfigGral', cual será la Cuenta Contable para Iva 16%."
                        GoTo SALIR
                    End If

                    'SOLBENO_CtaBancosComplementariaMEXT
                    CveCtaBancos_ComplementariaMExt = result(0)("SOLBENOCtaBancosCom").ToString.Trim
                    If CveCtaBancos_ComplementariaMExt = "" Then
                        respuesta = "Falta configurar en el book 'eConfigGral', cual será la cuenta SOLBENO_CtaBancosComplementariaMEXT."
                        GoTo SALIR
                    End If
                Else
                    respuesta = "No está configurado en el book 'eConfigGral', cual será la Cuenta Contable para Iva 16%."
                    GoTo SALIR
                End If
            End If

        Catch ex As Exception
            Throw ex
        End Try
SALIR:
        Return respuesta
    End Function
    ''' <summary>
    ''' Entry point for posting an invoice: loads context and configuration, fetches the invoice row
    ''' as imported and passes it to the core overload with status "F". A configuration message is
    ''' returned before the invoice is read.
    ''' </summary>
    Public Function ContabilizaFactura(NumFactura As Integer, PreFacturaBookId As Integer) As String
        Dim respuesta As String = ""
        Try
            cargaVariableGlobales(PreFacturaBookId)
            'VALIDA QUE EN EL eConfigGral, EL LA CUENTA contable PARA CADA IMPUESTO
            respuesta = carga_dtcxcConfigGral()
            If respuesta <> "" Then Return respuesta

            ' NumFactura is an Integer handed to a String parameter in obtenFacturaDalvatix, so it
            ' is converted to its text form for the lookup.
            Dim RowFactura As DataRow = Nothing
            'LA FACTURA ES TAL COMO FUÉ IMPORTADA
            RowFactura = obtenFacturaDalvatix(NumFactura)

            respuesta = ContabilizaFactura("F", RowFactura)
            Return respuesta
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same sequence as the invoice entry point, but fetches the cancelled invoice and uses status
    ''' "C". That status makes every insert method swap debit and credit and date rows by
    ''' CancelledOn, and the folio is stored in cxcFolioPolizaCanc instead of cxcFolioPoliza.
    ''' </summary>
    Public Function ContabilizaFacturaCancelacion(NumFactura As Integer, PreFacturaBookId As Integer) As String

        Dim respuesta As String = ""
        Try
            cargaVariableGlobales(PreFacturaBookId)
            'VALIDA QUE EN EL eConfigGral, EL LA CUENTA contable PARA CADA IMPUESTO
            respuesta = carga_dtcxcConfigGral()
            If respuesta <> "" Then Return respuesta

            Dim RowFactura As DataRow = Nothing
            'SI LA FACTURA A CANCELAR FUÉ IMPORTADA CON UN FOLIO, PARA HACER LAS CONSULTAS DE LA CANCELACION SE UTILIZA EL MISMO FOLIO DE LA FACTURA
            RowFactura = obtenFacturaCanceladaDalvatix(NumFactura)
            respuesta = ContabilizaFactura("C", RowFactura)
            Return respuesta
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Core posting routine shared by invoices ("F") and cancellations ("C"). It runs every
    ''' validator in a fixed order and returns the first non-empty message; only after all pass does
    ''' it reserve a folio, build all rows in memory and save them with one Update. A status other
    ''' than "F" or "C" skips the duplicate check and the write-back but still builds rows as an
    ''' invoice. On success it returns "&lt;SI&gt; Importada Folio: " plus the folio, a prefix that
    ''' no validator message uses.
    ''' </summary>
    Public Function ContabilizaFactura(StatusFactura As String, RowFactura As DataRow) As String

        Dim respuesta As String = ""
        Try
            ' Invoices are refused when already present in a policy or dated before the process
            ' period; cancellations get the matching checks on their own folio and CancelledOn.
            If StatusFactura = "F" Then
                'Aquí obtenemos siguiente folio de Poliza para asignarle a los movimientos de esta factura
                respuesta = ValidaExiste_FacturaEnPolizas(RowFactura)
                If respuesta <> "" Then Return respuesta
            End If
            If StatusFactura = "C" Then
                'Aquí obtenemos siguiente folio de Poliza para asignarle a los movimientos de esta factura
                respuesta = ValidaExiste_CancelacionDeFacturaEnPolizas(RowFactura)
                If respuesta <> "" Then Return respuesta
            End If

            respuesta = Valida_Descuentos(RowFactura)
            If respuesta <> "" Then Return respuesta

            respuesta = Valida_ISH(RowFactura)
            If respuesta <> "" Then Return respuesta

            ' Valida_ISR also writes the summed concept retentions into
            ' RowFactura("RetencionISR"), which the ISR block further down reads, so it must run
            ' before that block. It always returns "": a missing ISR account is flagged on the row
            ' instead of stopping the posting.
            respuesta = Valida_ISR(RowFactura)
            If respuesta <> "" Then Return respuesta

            respuesta = Valida_PropinaFront(RowFactura)
            If respuesta <> "" Then Return respuesta

            ' Fills cuenta_Ajuste with a default when it is empty and always returns "".
            respuesta = Valida_CuentaAjuste()
            If respuesta <> "" Then Return respuesta

            respuesta = Valida_ImpDerecho(RowFactura)
            If respuesta <> "" Then Return respuesta
            ' Moneda chooses the branches below: MXN posts to the client's main account, any other
            ' value to the foreign and complementary accounts. A DBNull becomes "", which takes
            ' the non-MXN path.
            Dim sMoneda As String = IIf(IsDBNull(RowFactura.Item("Moneda")), "", RowFactura.Item("Moneda")).ToString.ToUpper

            'Las cuenta del cliente por Factura se debe obtener a traves del RFC de la factura
            'solo si la factura es en MXN
            If sMoneda = "MXN" Then
                ' Valida_CuentaCliente returns an Object holding a String, compared here as text
                ' against "".
                respuesta = Valida_CuentaCliente(RowFactura)
                If respuesta <> "" Then Return respuesta
            End If

            '*********************************************************************
            'Valida que este configurada la cuenta de CtaBancosComplementaria_ para facturas MXN, que dependen de una factura USD 
            respuesta = valida_CuentasGeneralComplementaria(CveCtaBancos_ComplementariaMExt)
            If respuesta <> "" Then Return respuesta

            ' Both columns are assigned straight to String, so a DBNull in RFC or nombreComercial
            ' raises an exception here rather than returning a message.
            Dim cveCustomerRFC As String = RowFactura.Item("RFC"), cveCustomerNombreComercial As String = RowFactura.Item("nombreComercial")
            ' obtenCliente returns Nothing when no client matches, leaving the three keys below
            ' empty. For MXN that case was already refused by Valida_CuentaCliente and for USD it
            ' is refused just below; for any other currency no check here stops it.
            Dim rowCliente() As DataRow = obtenCliente(cveCustomerRFC, cveCustomerNombreComercial)

            Dim CveCtaContable_Cliente As String = "", CveCtaMonedaExtranjera As String = "", CveCtaComplementaria_MEXT As String = ""
            If Not rowCliente Is Nothing Then
                CveCtaContable_Cliente = rowCliente(0).Item("CveCtaContable").ToString.Trim()
                CveCtaMonedaExtranjera = rowCliente(0).Item("CtaMonedaExtran").ToString.Trim
                CveCtaComplementaria_MEXT = rowCliente(0).Item("CtaComplementar").ToString.Trim
            End If

            'SI LA FACTURA  EN DOLARES, TAMBIEN IMPORTA EL ASIENTO ORIGINAL DE DOLARES Y COMPLEMENTARIO
            If sMoneda = "USD" Then
                'Valida que todos los Clientes tengan su: CveCtaMonedaExtranjera y CveCtaComplementaria_MEXT
                If CveCtaMonedaExtranjera = "" Then
                    Return "El cliente no tiene configurada Cuenta de: CveCtaMonedaExtranjera"
                End If
                If CveCtaComplementaria_MEXT = "" Then
                    Return "El cliente no tiene configurada Cuenta de: CveCtaComplementaria_MEXT"
                End If
                '*********************************************************************
                '*********************************************************************
                'Valida que la cuenta contable del cliente en USD, sea de nivel 8 del catálogo de cuentas, lo mismo con
                'la cuenta de: CveCtaComplementaria_MEXT
                respuesta = valida_CuentasDolaresCliente(CveCtaMonedaExtranjera)
                If respuesta <> "" Then Return respuesta
                '*********************************************************************
                '*********************************************************************
                'Valida que todas las CtasCliente Complementarias, sea de nivel 8 del catálogo de cuentas
                respuesta = valida_CuentasDolaresCliente(CveCtaComplementaria_MEXT)
                If respuesta <> "" Then Return respuesta
                '*********************************************************************
            End If

            '*********************************************************************
            'Valida que todos los Productos de la Factura tengan su CveCtaContable,  cuenta contable de nivel 8 y que su Departamento tenga una cuenta
            respuesta = valida_ConceptosFactura(RowFactura.Item("num_Doc"))
            If respuesta <> "" Then Return respuesta
            ' The condition 1 > 2 is never true, used the way "num_doc > 0" is used for
            ' eConfigGral, so the header table starts with no rows and Update below saves only the
            ' rows appended for this invoice.
            ePoliza_Dataset = New eBook.BusinessLayer.CLS_BookDataset("ePoliza", "1 > 2")
            Dim import_PolizaBAL1 As New CLS_ImportaPolizaBAL

            'Inserta asientos, comenzando con los Cargos
            Dim nextPolizaFolio As Integer
            Dim mesFactura As Integer
            ' The folio is requested for the invoice's own month and year, also for a cancellation
            ' whose CancelledOn falls in a later period.
            mesFactura = Month(RowFactura.Item("InvoiceDate"))
            Dim anioFactura As Integer
            anioFactura = Year(RowFactura.Item("InvoiceDate"))
            nextPolizaFolio = import_PolizaBAL1.obtenSiguienteFolioPoliza(anioFactura, mesFactura, 0)

            ' A folio of 0 means none could be reserved; no row has been built or saved yet, so
            ' returning here leaves no partial policy.
            If nextPolizaFolio = 0 Then Return "No se pudo obtener siguiente Folio de Póliza a utilizar"

            ' The totals are instance fields, so they are zeroed here; without this, amounts from
            ' an earlier invoice on the same instance would carry into insertaMovto_Ajuste.
            TotalCargos = 0
            TotalCreditos = 0
            'la primera cuenta que trae la FCXml, viene en MXN insertamos en la parte en cuenta de cliente
            If sMoneda = "MXN" Then insertaMovto_Cargo("F", StatusFactura, RowFactura, CveCtaContable_Cliente, nextPolizaFolio)
            ' For a non-MXN invoice the client side is split into two rows: the total divided by
            ' Paridad on the foreign account and the remainder on the complementary account.
            ' Example: total 2000 and Paridad 20 give 100 and 1900, which add back to 2000.
            If sMoneda <> "MXN" Then insertaMovto_Cargo_ClienteMonedaExtranejera("F", StatusFactura, RowFactura, CveCtaMonedaExtranjera, nextPolizaFolio)
            If sMoneda <> "MXN" Then insertaMovto_Cargo_ClienteComplentaria("F", StatusFactura, RowFactura, CveCtaComplementaria_MEXT, nextPolizaFolio)

            'SEGUNDO CARGO IVA
            insertaMovto_IVA(StatusFactura, RowFactura, IIf(RowFactura.Item("numIVA") = 16, cuenta_IVA16, cuenta_IVA11), nextPolizaFolio)

            'Inserta asientos de Conceptos

            Dim rowsConceptosFactura() As DataRow = obtenConceptosFactura(RowFactura.Item("num_Doc"))
            ' Concept rows are read again here; valida_ConceptosFactura has already confirmed that
            ' each product has a level 8 account.
            If Not rowsConceptosFactura Is Nothing Then
                If rowsConceptosFactura.Length > 0 Then
                    ' Movement numbers 1 and 2 are used by the client and IVA rows, so concepts
                    ' count from 3. Excluded concepts do not take a number: with concepts A, B
                    ' (excluded) and C, A gets 3 and C gets 4.
                    Dim itemConcepto As Integer = 3
                    For Each rowConceptoFactura In rowsConceptosFactura
                        Dim ExcluirDelCFD As Boolean = False
                        If Not IsDBNull(rowConceptoFactura.Item("ExcluirDelCFD")) Then
                            ' The trimmed text is converted to Boolean on assignment; a DBNull
                            ' column leaves the default False, so that concept is posted.
                            ExcluirDelCFD = rowConceptoFactura.Item("ExcluirDelCFD").ToString.Trim
                        End If

                        If ExcluirDelCFD = False Then
                            insertaMovto_Concepto(StatusFactura, RowFactura, rowConceptoFactura, nextPolizaFolio, itemConcepto)
                            itemConcepto += 1
                        End If
                    Next
                End If
            End If

            Dim descuento As Double = IIf(IsDBNull(RowFactura.Item("Descuento")), 0, RowFactura.Item("Descuento"))
            ' A non-zero discount adds a row through insertaMovto_Cargo with TipoMovto "D" on
            ' cuenta_Desctos for the Descuento amount: a debit on invoices, a credit on
            ' cancellations.
            If descuento <> 0 Then insertaMovto_Cargo("D", StatusFactura, RowFactura, cuenta_Desctos, nextPolizaFolio)

            Dim ISHimporte As Double = IIf(IsDBNull(RowFactura.Item("ISHimporte")), 0, RowFactura.Item("ISHimporte"))
            If ISHimporte <> 0 Then
                ' Tax rows are dated by InvoiceDate for invoices and by CancelledOn for
                ' cancellations; the date is passed as trimmed text and converted back to Date by
                ' the parameter type.
                If StatusFactura = "F" Then insertaMovto_ISH(StatusFactura, RowFactura, cuenta_ISH, nextPolizaFolio, RowFactura.Item("InvoiceDate").ToString.Trim)
                If StatusFactura = "C" Then insertaMovto_ISH(StatusFactura, RowFactura, cuenta_ISH, nextPolizaFolio, RowFactura.Item("CancelledOn").ToString.Trim)
            End If

            Dim ImpLocTrasladoImporte As Double = IIf(IsDBNull(RowFactura.Item("ImpLocTrasladoImporte")), 0, RowFactura.Item("ImpLocTrasladoImporte"))
            If ImpLocTrasladoImporte <> 0 Then
                If StatusFactura = "F" Then insertaMovto_ImpDerecho(StatusFactura, RowFactura, cuenta_ImpDerecho, nextPolizaFolio, RowFactura.Item("InvoiceDate").ToString.Trim)
                If StatusFactura = "C" Then insertaMovto_ImpDerecho(StatusFactura, RowFactura, cuenta_ImpDerecho, nextPolizaFolio, RowFactura.Item("CancelledOn").ToString.Trim)
            End If

            ' RetencionISR here is the sum of concept retentions written into the row by
            ' Valida_ISR, not the header value as imported.
            Dim RetencionISR As Double = IIf(IsDBNull(RowFactura.Item("RetencionISR")), 0, RowFactura.Item("RetencionISR"))
            If RetencionISR <> 0 Then
                If StatusFactura = "F" Then insertaMovto_ISR(StatusFactura, RowFactura, cuenta_ISR, nextPolizaFolio, RowFactura.Item("InvoiceDate").ToString.Trim)
                If StatusFactura = "C" Then insertaMovto_ISR(StatusFactura, RowFactura, cuenta_ISR, nextPolizaFolio, RowFactura.Item("CancelledOn").ToString.Trim)
            End If

            Dim Propina As Double = IIf(IsDBNull(RowFactura.Item("Propina")), 0, RowFactura.Item("Propina"))
            If Propina <> 0 Then
                If StatusFactura = "F" Then insertaMovto_PropinaFront(StatusFactura, RowFactura, cuenta_Propina, nextPolizaFolio, RowFactura.Item("InvoiceDate").ToString.Trim)
                If StatusFactura = "C" Then insertaMovto_PropinaFront(StatusFactura, RowFactura, cuenta_Propina, nextPolizaFolio, RowFactura.Item("CancelledOn").ToString.Trim)
            End If
            ' Single save point: every row built above is written together, and the pre-invoice
            ' document is updated only after this call returns.
            ePoliza_Dataset.Update()
            'Refrescar las filas de estas polizas recien importadas
            If StatusFactura = "F" Then
                ' Stores the folio in the pre-invoice document so later runs find it in
                ' cxcFolioPoliza; RowFactura gets the same value so the caller's row matches. If
                ' the document has no header row, only the in-memory row changes.
                Dim book_Doc As New eBook.BusinessLayer.CLS_Book_Document(Me.Book_PreFacturas)
                book_Doc.SetNumDocto(RowFactura.Item("Num_Doc"))
                If book_Doc.dtEnc.Rows.Count > 0 Then
                    book_Doc.dtEnc.Rows(0).Item("cxcFolioPoliza") = nextPolizaFolio
                    book_Doc.Save()
                End If
                RowFactura.Item("cxcFolioPoliza") = nextPolizaFolio
            End If
            ' Same write-back for cancellations into cxcFolioPolizaCanc, which
            ' ValidaExiste_CancelacionDeFacturaEnPolizas reads first on any later attempt.
            If StatusFactura = "C" Then

                Dim book_Doc As New eBook.BusinessLayer.CLS_Book_Document(Me.Book_PreFacturas)
                book_Doc.SetNumDocto(RowFactura.Item("Num_Doc"))
                If book_Doc.dtEnc.Rows.Count > 0 Then
                    book_Doc.dtEnc.Rows(0).Item("cxcFolioPolizaCanc") = nextPolizaFolio
                    book_Doc.Save()
                End If
                RowFactura.Item("cxcFolioPolizaCanc") = nextPolizaFolio
            End If


            respuesta = "<SI> Importada Folio: " & nextPolizaFolio

            Return respuesta
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns a message when the invoice's folio and series already appear in a policy, or when
    ''' its date is before the process period; otherwise "". The existing-policy case also repairs
    ''' the pre-invoice document: when cxcFolioPoliza is empty, the found FolioPoliza is written
    ''' there and into RowFactura, so a re-run links the invoice to its existing policy.
    ''' </summary>
    Private Function ValidaExiste_FacturaEnPolizas(RowFactura As DataRow) As String

        Dim respuesta As String = ""
        Try
            Dim FolioFactura As String = RowFactura.Item("FolioNumber")
            Dim SerieFactura As String = RowFactura.Item("FolioSerie")
            'Valida si ya existe este folio de la factura entre polizas
            Dim rowsFolioFac_Poliza() As DataRow = Existe_FacturaEnPolizas(FolioFactura, SerieFactura)
            If Not rowsFolioFac_Poliza Is Nothing Then
                If rowsFolioFac_Poliza.Length > 0 Then
                    ' Only the first matching policy row is reported. The local MesProceso
                    ' declared in this block hides the field only inside the block; the period
                    ' check further down uses the field.
                    Dim NumPoliza As String = rowsFolioFac_Poliza(0).Item("NumPoliza").ToString.Trim
                    Dim MesProceso As String = rowsFolioFac_Poliza(0).Item("MesProceso").ToString.Trim
                    Dim FolioPoliza As String = rowsFolioFac_Poliza(0).Item("FolioPoliza").ToString.Trim
                    respuesta = "Factura ya existe en la Póliza: " & NumPoliza & " en el Mes: " & MesProceso & " Folio: " & FolioPoliza

                    'Aquí vemos si se actualiza en eDalvatix
                    Dim cxcFolioPoliza As String = RowFactura.Item("cxcFolioPoliza").ToString.Trim()
                    If String.IsNullOrEmpty(cxcFolioPoliza) Then
                        Dim book_Doc As New eBook.BusinessLayer.CLS_Book_Document(Me.Book_PreFacturas)
                        book_Doc.SetNumDocto(RowFactura.Item("Num_Doc"))
                        If book_Doc.dtEnc.Rows.Count > 0 Then
                            book_Doc.dtEnc.Rows(0).Item("cxcFolioPoliza") = FolioPoliza
                            book_Doc.Save()
                        End If
                        RowFactura.Item("cxcFolioPoliza") = FolioPoliza

                    End If

                    Return respuesta
                End If
            End If


            'Valida si la factura esta en el mes de proceso
            Dim uneFechaFactura As Date = RowFactura.Item("InvoiceDate")
            Dim mesFechaFactura As Integer = Month(uneFechaFactura)
            Dim anioFechaFactura As Integer = Year(uneFechaFactura)
            ' Dates before the process period are refused and later ones accepted. Example with
            ' process month 5 of year Y: month 4 of Y or month 12 of Y-1 is refused, month 5 or 6
            ' of Y passes.
            If anioFechaFactura < AnioProceso Or (anioFechaFactura = AnioProceso And mesFechaFactura < MesProceso) Then
                respuesta = "Fecha de la Factura es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" & MesProceso & " y Anio: " & AnioProceso & " )"
                Return respuesta
            End If

            Return respuesta

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Refuses a cancellation already posted, checking the stored cxcFolioPolizaCanc first and then
    ''' existing policies by folio number; otherwise refuses a CancelledOn before the process
    ''' period. Returns "" when none of these apply.
    ''' </summary>
    Private Function ValidaExiste_CancelacionDeFacturaEnPolizas(RowFactura As DataRow) As String

        Dim respuesta As String = ""
        Try

            'Aquí vemos si se actualiza en eDalvatix
            Dim cxcFolioPolizaCanc As String = RowFactura.Item("cxcFolioPolizaCanc").ToString.Trim()
            ' Compared as text: an empty value or "0" passes, while a stored folio such as "15"
            ' sorts after "0" and stops here.
            If cxcFolioPolizaCanc > "0" Then
                respuesta = "Cancelación ya existe en la Póliza: " & cxcFolioPolizaCanc
                Return respuesta
            End If

            Dim FolioFactura As String = RowFactura.Item("FolioNumber")
            'Valida si ya existe este folio de la factura entre polizas
            Dim rowsFolioFac_Poliza() As DataRow = Existe_CancelacionDeFacturaEnPolizas(FolioFactura)
            If Not rowsFolioFac_Poliza Is Nothing Then
                If rowsFolioFac_Poliza.Length > 0 Then
                    Dim NumPoliza As String = rowsFolioFac_Poliza(0).Item("NumPoliza").ToString.Trim
                    Dim MesProceso As String = rowsFolioFac_Poliza(0).Item("MesProceso").ToString.Trim
                    Dim FolioPoliza As String = rowsFolioFac_Poliza(0).Item("FolioPoliza").ToString.Trim
                    respuesta = "Cancelación ya existe en la Póliza: " & NumPoliza & " en el Mes: " & MesProceso & " Folio: " & FolioPoliza

                    'Aquí vemos si se actualiza en eDalvatix
                    If String.IsNullOrEmpty(cxcFolioPolizaCanc) Then
                        ' Reached only when no cancellation folio is stored on the row; the found
                        ' policy folio is then copied into the document and the row so a re-run
                        ' stops at the check above.
                        Dim book_Doc As New eBook.BusinessLayer.CLS_Book_Document(Me.Book_PreFacturas)
                        book_Doc.SetNumDocto(RowFactura.Item("Num_Doc"))
                        If book_Doc.dtEnc.Rows.Count > 0 Then
                            book_Doc.dtEnc.Rows(0).Item("cxcFolioPolizaCanc") = FolioPoliza
                            book_Doc.Save()
                        End If
                        RowFactura.Item("cxcFolioPolizaCanc") = FolioPoliza

                    End If


                    Return respuesta
                End If
            End If


            'Valida si la factura esta en el mes de proceso
            Dim uneFechaFactura As Date = RowFactura.Item("CancelledOn")
            Dim mesFechaFactura As Integer = Month(uneFechaFactura)
            Dim anioFechaFactura As Integer = Year(uneFechaFactura)
            If anioFechaFactura < AnioProceso Or (anioFechaFactura = AnioProceso And mesFechaFactura < MesProceso) Then
                respuesta = "Fecha de la Cancelación es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" & MesProceso & " y Anio: " & AnioProceso & " )"
                Return respuesta
            End If

            Return respuesta

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Requires cuenta_Desctos only when the invoice has a non-zero Descuento; a DBNull discount
    ''' counts as 0 and passes.
    ''' </summary>
    Private Function Valida_Descuentos(RowFactura As DataRow) As String

        Try
            'DESCUENTO
            'Inserta asiento del Descuento solo sí trae cantidad
            Dim descuento As Double = 0
            descuento = IIf(IsDBNull(RowFactura.Item("Descuento")), 0, RowFactura.Item("Descuento"))
            If descuento <> 0 Then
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
    ''' Same rule for ISHimporte and cuenta_ISH: the account is demanded only when the amount is
    ''' non-zero.
    ''' </summary>
    Private Function Valida_ISH(RowFactura As DataRow) As String

        Try
            'IMPUESTO SOBRE HOSPEDAJE
            'Valida la cuenta de ISH solo sí trae cantidad
            Dim ISHimporte As Double = 0
            ISHimporte = IIf(IsDBNull(RowFactura.Item("ISHimporte")), 0, RowFactura.Item("ISHimporte"))
            If ISHimporte <> 0 Then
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
    ''' Same rule for the local tax amount ImpLocTrasladoImporte and cuenta_ImpDerecho.
    ''' </summary>
    Private Function Valida_ImpDerecho(RowFactura As DataRow) As String

        Try
            'Inserta asiento del impuesto local solo sí trae cantidad
            Dim ImpLocTrasladoImporte As Double = 0
            ImpLocTrasladoImporte = IIf(IsDBNull(RowFactura.Item("ImpLocTrasladoImporte")), 0, RowFactura.Item("ImpLocTrasladoImporte"))
            If ImpLocTrasladoImporte <> 0 Then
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
    ''' Derives the ISR retention from the concepts: sums IsrRetImporteDET over every concept row,
    ''' ExcluirDelCFD ones included, with DBNull counted as 0, and stores the total in
    ''' RowFactura("RetencionISR"). Example: retentions 10, DBNull and 2.5 give 12.5. A missing ISR
    ''' account does not stop posting; EstatusImportacion is set False, the message is appended to
    ''' Mensaje, and "" is returned.
    ''' </summary>
    Private Function Valida_ISR(RowFactura As DataRow) As String

        Try
            'INSERTA ASIENTO DE ISR SOLO SI LA FACTURA TIENE DATO
            Dim RetencionISR As Double = 0
            Dim rowsConceptosFactura() As DataRow = obtenConceptosFactura(RowFactura.Item("NUM_DOC"))
            If Not rowsConceptosFactura Is Nothing Then
                If rowsConceptosFactura.Length > 0 Then
                    For Each rowConceptoFactura In rowsConceptosFactura
                        RetencionISR += IIf(IsDBNull(rowConceptoFactura.Item("IsrRetImporteDET")), 0, rowConceptoFactura.Item("IsrRetImporteDET"))
                    Next
                End If
            End If

            RowFactura.Item("RetencionISR") = RetencionISR
            If RetencionISR <> 0 Then
                If cuenta_ISR Is Nothing OrElse cuenta_ISR = "" Then
                    RowFactura.Item("EstatusImportacion") = False
                    RowFactura.Item("Mensaje") &= "La Factura tiene ISR, no está configurada la cuenta de ISR en el book 'eConfigGral'."
                End If
            End If
            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Checks Propina only when the invoice table has that column; rows from a table without it
    ''' pass.
    ''' </summary>
    Private Function Valida_PropinaFront(RowFactura As DataRow) As String

        Try
            'INSERTA ASIENTO DE PROPINA SOLO SI LA FACTURA TIENE DATO
            Dim Propina As Double = 0
            'Revisar si la Venta no trae columna Propina (eDalvatix)
            If RowFactura.Table.Columns.Contains("Propina") Then
                Propina = IIf(IsDBNull(RowFactura.Item("Propina")), 0, RowFactura.Item("Propina"))
                If Propina <> 0 Then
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
    ''' Never refuses. When no adjustment account is configured it runs VerifyCuentasContables,
    ''' writes a fixed key into CveCtaAjuste of the first eConfigGral row, saves it and reloads
    ''' cuenta_Ajuste from that row. The change persists, so later runs find the account set. It
    ''' needs an eConfigGral row with num_doc &gt; 0, which carga_dtcxcConfigGral already required
    ''' whenever its query returned a table.
    ''' </summary>
    Private Function Valida_CuentaAjuste() As String

        Try
            'SI NO ESTA CONFIGURADA LA CUENTA DE AJUSTE, SE ASIGNA UNA POR OMISION
            If cuenta_Ajuste Is Nothing OrElse cuenta_Ajuste = "" Then
                Dim CuentaContableBAL1 As New DefaultBooks.CLS_CuentaContableBAL
                CuentaContableBAL1.VerifyCuentasContables()

                Dim BookBAL As New eBook.BusinessLayer.CLS_BookDataset("eConfigGral", "num_doc > 0")

                BookBAL.HeaderTable.Rows(0).Item("CveCtaAjuste") = "6300000002"

                BookBAL.Update()


                '---------Vuelve a cargar cuenta de Ajuste

                cuenta_Ajuste = BookBAL.HeaderTable.Rows(0).Item("CveCtaAjuste")

            End If

            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds the client row for MXN invoices (TipoMovto "F") or the discount row ("D") and appends
    ''' it to ePoliza_Dataset. On an invoice the amount is a Cargo added to TotalCargos; on a
    ''' cancellation the same amount becomes a Credito added to TotalCreditos. NumReferencia and
    ''' TipoMovimiento are set only for "F", while MontoXML gets the computed invoice total on both
    ''' kinds.
    ''' </summary>
    Private Sub insertaMovto_Cargo(TipoMovto As String, StatusFactura As String, rowFactura As DataRow, CveCtaContable As String, nextPolizaFolio As Integer)
        Try
            Dim rowPoliza As DataRow
            rowPoliza = ePoliza_Dataset.HeaderTable.NewRow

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
            If TipoMovto = "F" Then rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & rowFactura.Item("NombreComercial"), 150, Nothing)
            If TipoMovto = "D" Then rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("DESCUENTO FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & rowFactura.Item("NombreComercial"), 150, Nothing)
            ' For cancellations this label replaces the "F" or "D" text set above, so a cancelled
            ' discount row is labelled like the client row.
            If StatusFactura = "C" Then rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("CANCELA FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & rowFactura.Item("NombreComercial"), 150, Nothing)

            rowPoliza.Item("FechaPoliza") = rowFactura.Item("InvoiceDate")
            If StatusFactura = "C" Then rowPoliza.Item("FechaPoliza") = rowFactura.Item("CancelledOn")

            rowPoliza.Item("FechaMovto") = Now
            rowPoliza.Item("FechaDocumento") = rowFactura.Item("InvoiceDate")
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura.Item("FolioNumber")
            rowPoliza.Item("SerieReferencia") = rowFactura.Item("FolioSerie")
            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza.Item("NumMovimiento") = 1

            'Desde Aquí formateamos el total de acuerdo a lo que dicela factura
            Dim TotalAPagar As Double = 0
            'Eliminada la columna Gran total, a partir de eDalvatix
            If rowFactura.Table.Columns.Contains("GranTotal") Then
                ' GranTotal is used when the column exists and is non-zero; a DBNull or zero
                ' GranTotal falls back to TotalAPagar.
                TotalAPagar = IIf(IsDBNull(rowFactura.Item("GranTotal")), 0, rowFactura.Item("GranTotal"))
                If TotalAPagar = 0 Then
                    TotalAPagar = rowFactura.Item("TotalAPagar")
                End If
            Else
                TotalAPagar = rowFactura.Item("TotalAPagar")
            End If

            Dim Propina_total As Double = 0
            Propina_total = IIf(IsDBNull(rowFactura.Item("Propina")), 0, rowFactura.Item("Propina"))
            If Propina_total <> 0 Then
                ' A non-zero tip replaces whatever was chosen above with TotalAPagar plus Propina,
                ' so GranTotal is then ignored. Example: GranTotal 1200, TotalAPagar 1160, Propina
                ' 50 gives 1210; with Propina 0 the result is 1200.
                TotalAPagar = rowFactura.Item("TotalAPagar") + Propina_total
            End If

            If StatusFactura <> "C" Then
                If TipoMovto = "F" Then rowPoliza.Item("Cargo") = TotalAPagar
                If TipoMovto = "D" Then rowPoliza.Item("Cargo") = rowFactura.Item("Descuento")
                rowPoliza.Item("Credito") = 0
                If TipoMovto = "F" Then TotalCargos += TotalAPagar
                If TipoMovto = "D" Then TotalCargos = TotalCargos + rowFactura.Item("Descuento")
            Else
                rowPoliza.Item("Cargo") = 0
                If TipoMovto = "F" Then rowPoliza.Item("Credito") = TotalAPagar
                If TipoMovto = "D" Then rowPoliza.Item("Credito") = rowFactura.Item("Descuento")
                If TipoMovto = "F" Then TotalCreditos += TotalAPagar
                If TipoMovto = "D" Then TotalCreditos = TotalCreditos + rowFactura.Item("Descuento")
            End If
            If TipoMovto = "F" Then rowPoliza.Item("NumReferencia") = rowFactura.Item("FolioNumber")
            If TipoMovto = "F" Then rowPoliza.Item("TipoMovimiento") = "F"
            rowPoliza.Item("ReferPoliza") = ""
            rowPoliza.Item("MesProceso") = Month(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("AnioProceso") = Year(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("RFCxml") = rowFactura.Item("RFC").ToString.Trim
            rowPoliza.Item("UUIDxml") = rowFactura.Item("UUID").ToString.Trim
            rowPoliza.Item("MontoXML") = TotalAPagar
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Same row as insertaMovto_Cargo but on the client's foreign-currency account: the computed
    ''' total is divided by Paridad and Moneda and Paridad are stored on the row. Example: total
    ''' 2000 at Paridad 20 posts 100 as a debit on invoices or a credit on cancellations.
    ''' </summary>
    Private Sub insertaMovto_Cargo_ClienteMonedaExtranejera(TipoMovto As String, StatusFactura As String, rowFactura As DataRow, CveCtaContable As String, nextPolizaFolio As Integer)
        Try
            Dim rowPoliza As DataRow
            rowPoliza = ePoliza_Dataset.HeaderTable.NewRow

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
            If TipoMovto = "F" Then rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & rowFactura.Item("NombreComercial"), 150, Nothing)
            If TipoMovto = "D" Then rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("DESCUENTO FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & rowFactura.Item("NombreComercial"), 150, Nothing)
            If StatusFactura = "C" Then rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("CANCELA FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & rowFactura.Item("NombreComercial"), 150, Nothing)

            rowPoliza.Item("FechaPoliza") = rowFactura.Item("InvoiceDate")
            If StatusFactura = "C" Then rowPoliza.Item("FechaPoliza") = rowFactura.Item("CancelledOn")

            rowPoliza.Item("FechaMovto") = Now
            rowPoliza.Item("FechaDocumento") = rowFactura.Item("InvoiceDate")
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura.Item("FolioNumber")
            rowPoliza.Item("SerieReferencia") = rowFactura.Item("FolioSerie")
            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza.Item("NumMovimiento") = 1

            'Desde Aquí formateamos el total de acuerdo a lo que dicela factura
            Dim TotalAPagar As Double = 0
            'Eliminada la columna Gran total, a partir de eDalvatix
            If rowFactura.Table.Columns.Contains("GranTotal") Then
                TotalAPagar = IIf(IsDBNull(rowFactura.Item("GranTotal")), 0, rowFactura.Item("GranTotal"))
                If TotalAPagar = 0 Then
                    TotalAPagar = rowFactura.Item("TotalAPagar")
                End If
            Else
                TotalAPagar = rowFactura.Item("TotalAPagar")
            End If

            Dim Propina_total As Double = 0
            Propina_total = IIf(IsDBNull(rowFactura.Item("Propina")), 0, rowFactura.Item("Propina"))
            If Propina_total <> 0 Then
                TotalAPagar = rowFactura.Item("TotalAPagar") + Propina_total
            End If

            'si es factura en dolares la convertimos a pesos antes de insertarla
            Dim sMoneda As String = IIf(IsDBNull(rowFactura.Item("Moneda")), "", rowFactura.Item("Moneda"))
            ' OrElse stops before the = 0 comparison when Paridad is DBNull; a missing or zero
            ' rate becomes 1, so the whole total lands on this account.
            Dim dblParidad As Double = IIf(IsDBNull(rowFactura.Item("Paridad")) OrElse rowFactura.Item("Paridad") = 0, 1, rowFactura.Item("Paridad"))

            ' MontoXML below receives this divided amount, not the original total.
            TotalAPagar = TotalAPagar / dblParidad

            rowPoliza.Item("Moneda") = sMoneda
            rowPoliza.Item("Paridad") = dblParidad

            If StatusFactura <> "C" Then
                If TipoMovto = "F" Then rowPoliza.Item("Cargo") = TotalAPagar
                If TipoMovto = "D" Then rowPoliza.Item("Cargo") = rowFactura.Item("Descuento")
                rowPoliza.Item("Credito") = 0
                If TipoMovto = "F" Then TotalCargos += TotalAPagar
                If TipoMovto = "D" Then TotalCargos = TotalCargos + rowFactura.Item("Descuento")
            Else
                rowPoliza.Item("Cargo") = 0
                If TipoMovto = "F" Then rowPoliza.Item("Credito") = TotalAPagar
                If TipoMovto = "D" Then rowPoliza.Item("Credito") = rowFactura.Item("Descuento")
                If TipoMovto = "F" Then TotalCreditos += TotalAPagar
                If TipoMovto = "D" Then TotalCreditos = TotalCreditos + rowFactura.Item("Descuento")
            End If
            If TipoMovto = "F" Then rowPoliza.Item("NumReferencia") = rowFactura.Item("FolioNumber")
            If TipoMovto = "F" Then rowPoliza.Item("TipoMovimiento") = "F"
            rowPoliza.Item("ReferPoliza") = ""
            rowPoliza.Item("MesProceso") = Month(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("AnioProceso") = Year(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("RFCxml") = rowFactura.Item("RFC").ToString.Trim
            rowPoliza.Item("UUIDxml") = rowFactura.Item("UUID").ToString.Trim
            rowPoliza.Item("MontoXML") = TotalAPagar
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Posts the part of the total not covered by the foreign-currency row: total minus total
    ''' divided by Paridad. Example: 2000 at Paridad 20 posts 2000 - 100 = 1900; with Paridad 1,
    ''' DBNull or 0 it posts 0. Added to the foreign row, the client side in the running totals
    ''' equals the full total.
    ''' </summary>
    Private Sub insertaMovto_Cargo_ClienteComplentaria(TipoMovto As String, StatusFactura As String, rowFactura As DataRow, CveCtaContable As String, nextPolizaFolio As Integer)
        Try
            Dim rowPoliza As DataRow
            rowPoliza = ePoliza_Dataset.HeaderTable.NewRow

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
            If TipoMovto = "F" Then rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & rowFactura.Item("NombreComercial"), 150, Nothing)
            If TipoMovto = "D" Then rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("DESCUENTO FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & rowFactura.Item("NombreComercial"), 150, Nothing)
            If StatusFactura = "C" Then rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("CANCELA FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & rowFactura.Item("NombreComercial"), 150, Nothing)

            rowPoliza.Item("FechaPoliza") = rowFactura.Item("InvoiceDate")
            If StatusFactura = "C" Then rowPoliza.Item("FechaPoliza") = rowFactura.Item("CancelledOn")

            rowPoliza.Item("FechaMovto") = Now
            rowPoliza.Item("FechaDocumento") = rowFactura.Item("InvoiceDate")
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura.Item("FolioNumber")
            rowPoliza.Item("SerieReferencia") = rowFactura.Item("FolioSerie")
            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza.Item("NumMovimiento") = 1

            'Desde Aquí formateamos el total de acuerdo a lo que dicela factura
            Dim TotalAPagar As Double = 0
            'Eliminada la columna Gran total, a partir de eDalvatix
            If rowFactura.Table.Columns.Contains("GranTotal") Then
                TotalAPagar = IIf(IsDBNull(rowFactura.Item("GranTotal")), 0, rowFactura.Item("GranTotal"))
                If TotalAPagar = 0 Then
                    TotalAPagar = rowFactura.Item("TotalAPagar")
                End If
            Else
                TotalAPagar = rowFactura.Item("TotalAPagar")
            End If

            Dim Propina_total As Double = 0
            Propina_total = IIf(IsDBNull(rowFactura.Item("Propina")), 0, rowFactura.Item("Propina"))
            If Propina_total <> 0 Then
                TotalAPagar = rowFactura.Item("TotalAPagar") + Propina_total
            End If

            'si es factura en dolares la convertimos a pesos antes de insertarla
            Dim sMoneda As String = IIf(IsDBNull(rowFactura.Item("Moneda")), "", rowFactura.Item("Moneda"))
            Dim dblParidad As Double = IIf(IsDBNull(rowFactura.Item("Paridad")) OrElse rowFactura.Item("Paridad") = 0, 1, rowFactura.Item("Paridad"))
            Dim TotalAPagarDolar As Double = 0
            TotalAPagarDolar = (TotalAPagar / dblParidad)
            ' MontoXML below also receives this remainder, not the full total.
            TotalAPagar = TotalAPagar - TotalAPagarDolar

            rowPoliza.Item("Moneda") = sMoneda
            rowPoliza.Item("Paridad") = dblParidad


            If StatusFactura <> "C" Then
                If TipoMovto = "F" Then rowPoliza.Item("Cargo") = TotalAPagar
                If TipoMovto = "D" Then rowPoliza.Item("Cargo") = rowFactura.Item("Descuento")
                rowPoliza.Item("Credito") = 0
                If TipoMovto = "F" Then TotalCargos += TotalAPagar
                If TipoMovto = "D" Then TotalCargos = TotalCargos + rowFactura.Item("Descuento")
            Else
                rowPoliza.Item("Cargo") = 0
                If TipoMovto = "F" Then rowPoliza.Item("Credito") = TotalAPagar
                If TipoMovto = "D" Then rowPoliza.Item("Credito") = rowFactura.Item("Descuento")
                If TipoMovto = "F" Then TotalCreditos += TotalAPagar
                If TipoMovto = "D" Then TotalCreditos = TotalCreditos + rowFactura.Item("Descuento")
            End If
            If TipoMovto = "F" Then rowPoliza.Item("NumReferencia") = rowFactura.Item("FolioNumber")
            If TipoMovto = "F" Then rowPoliza.Item("TipoMovimiento") = "F"
            rowPoliza.Item("ReferPoliza") = ""
            rowPoliza.Item("MesProceso") = Month(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("AnioProceso") = Year(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("RFCxml") = rowFactura.Item("RFC").ToString.Trim
            rowPoliza.Item("UUIDxml") = rowFactura.Item("UUID").ToString.Trim
            rowPoliza.Item("MontoXML") = TotalAPagar
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Posts IVACalculado as movement 2 on the IVA account the caller chooses: cuenta_IVA16 when
    ''' numIVA is 16 and cuenta_IVA11 for any other value. Unlike the client rows, it sets no
    ''' FechaDocumento, RFCxml, UUIDxml or MontoXML.
    ''' </summary>
    Private Sub insertaMovto_IVA(StatusFactura As String, rowFactura As DataRow, CveCtaIVA As String, nextPolizaFolio As Integer)
        Try

            Dim rowPoliza As DataRow
            rowPoliza = ePoliza_Dataset.HeaderTable.NewRow
            rowPoliza.Item("CveBusqueda1") = "FAC"
            rowPoliza.Item("CveBusqueda2") = "FAC"

            rowPoliza.Item("SerieReferencia") = rowFactura.Item("FolioSerie")
            If StatusFactura = "C" Then
                rowPoliza.Item("CveBusqueda1") = "CAN"
                rowPoliza.Item("CveBusqueda2") = "CAN"
            End If
            rowPoliza.Item("Estatus") = "P"
            rowPoliza.Item("CveCtaContable") = CveCtaIVA
            rowPoliza.Item("CveDepartamento") = "50"
            rowPoliza.Item("EstatusDet") = 0
            rowPoliza.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIVA)
            rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & "IVA", 150, Nothing)
            If StatusFactura = "C" Then rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("CANCELA FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & "IVA", 150, Nothing)

            rowPoliza.Item("FechaPoliza") = rowFactura.Item("InvoiceDate")
            If StatusFactura = "C" Then rowPoliza.Item("FechaPoliza") = rowFactura.Item("CancelledOn")

            rowPoliza.Item("FechaMovto") = Now
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura.Item("FolioNumber")
            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza.Item("NumMovimiento") = 2
            rowPoliza.Item("Cargo") = 0
            ' The credit is always added first; for "C" the block below moves the same amount from
            ' TotalCreditos to TotalCargos, so the net effect of a cancellation is a debit of
            ' IVACalculado.
            rowPoliza.Item("Credito") = rowFactura.Item("IVACalculado")
            TotalCreditos = TotalCreditos + rowFactura.Item("IVACalculado")
            If StatusFactura = "C" Then
                rowPoliza.Item("Cargo") = rowFactura.Item("IVACalculado")
                rowPoliza.Item("Credito") = 0
                TotalCargos = TotalCargos + rowFactura.Item("IVACalculado")
                TotalCreditos -= rowFactura.Item("IVACalculado")
            End If
            rowPoliza.Item("NumReferencia") = rowFactura.Item("FolioNumber")
            rowPoliza.Item("ReferPoliza") = ""
            rowPoliza.Item("MesProceso") = Month(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("AnioProceso") = Year(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Posts one concept's Importe on its product's account and department, with movement number
    ''' assigned by the caller. It reads rowsProductos(0) without a check, relying on
    ''' valida_ConceptosFactura having found or created every product of the invoice. Invoices
    ''' credit the amount; cancellations move it to the debit side.
    ''' </summary>
    Private Sub insertaMovto_Concepto(StatusFactura As String, rowFactura As DataRow, rowConcepto As DataRow, nextPolizaFolio As Integer, numMovto As Integer)
        Try
            Dim cveConcepto As String = rowConcepto.Item("ClaveProducto")
            Dim rowsProductos() As DataRow = obtenProducto(cveConcepto)
            Dim rowPoliza As DataRow
            rowPoliza = ePoliza_Dataset.HeaderTable.NewRow

            rowPoliza.Item("CveBusqueda1") = "FAC"
            rowPoliza.Item("CveBusqueda2") = "FAC"
            If StatusFactura = "C" Then
                rowPoliza.Item("CveBusqueda1") = "CAN"
                rowPoliza.Item("CveBusqueda2") = "CAN"
            End If
            rowPoliza.Item("Estatus") = "P"
            ' Account and department come from the product catalog, not the concept row, so
            ' changing a product's keys changes where later invoices post.
            rowPoliza.Item("CveCtaContable") = rowsProductos(0).Item("CveCtaContable").ToString.Trim
            rowPoliza.Item("CveDepartamento") = rowsProductos(0).Item("CveDeptoContable").ToString.Trim
            rowPoliza.Item("EstatusDet") = 0
            rowPoliza.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(rowsProductos(0).Item("CveCtaContable").ToString.Trim)
            rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & cveConcepto & "/" & rowsProductos(0).Item("Descripcion").ToString.Trim, 150, Nothing)
            If StatusFactura = "C" Then rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("CANCELA FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & cveConcepto & "/" & rowsProductos(0).Item("Descripcion").ToString.Trim, 150, Nothing)
            rowPoliza.Item("FechaPoliza") = rowFactura.Item("InvoiceDate")
            If StatusFactura = "C" Then rowPoliza.Item("FechaPoliza") = rowFactura.Item("CancelledOn")

            rowPoliza.Item("FechaMovto") = Now
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura.Item("FolioNumber")
            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza.Item("NumMovimiento") = numMovto

            rowPoliza.Item("Cargo") = 0
            rowPoliza.Item("Credito") = rowConcepto.Item("Importe")
            TotalCreditos = TotalCreditos + rowConcepto.Item("Importe")

            If StatusFactura = "C" Then
                rowPoliza.Item("Cargo") = rowConcepto.Item("Importe")
                rowPoliza.Item("Credito") = 0
                TotalCargos = TotalCargos + rowConcepto.Item("Importe")
                TotalCreditos -= rowConcepto.Item("Importe")
            End If

            ' NumReferencia is 0 here, unlike the client and IVA rows, which carry the invoice
            ' folio number.
            rowPoliza.Item("NumReferencia") = 0
            rowPoliza.Item("ReferPoliza") = ""
            rowPoliza.Item("MesProceso") = Month(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("AnioProceso") = Year(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Posts ISHimporte as a credit on invoices and a debit on cancellations, dated by FhaPoliza
    ''' from the caller. The cuenta_ISH parameter hides the field of the same name, so the account
    ''' used is whatever the caller passes.
    ''' </summary>
    Public Sub insertaMovto_ISH(StatusFactura As String, rowFactura As DataRow, cuenta_ISH As String, nextPolizaFolio As Integer, FhaPoliza As Date)
        Try
            Dim rowPoliza As DataRow
            rowPoliza = ePoliza_Dataset.HeaderTable.NewRow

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
            rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("IMPUESTO SOBRE HOSPEDAJE  FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & rowFactura.Item("NombreComercial"), 150, Nothing)

            rowPoliza.Item("FechaPoliza") = FhaPoliza

            rowPoliza.Item("FechaMovto") = Now
            rowPoliza.Item("FechaDocumento") = rowFactura.Item("InvoiceDate")
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura.Item("FolioNumber")
            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza.Item("NumMovimiento") = 1
            rowPoliza.Item("Cargo") = 0
            rowPoliza.Item("Credito") = rowFactura.Item("ISHimporte")
            TotalCreditos += rowFactura.Item("ISHimporte")
            If StatusFactura = "C" Then
                rowPoliza.Item("Cargo") = rowFactura.Item("ISHimporte")
                rowPoliza.Item("Credito") = 0
                TotalCargos += rowFactura.Item("ISHimporte")
                TotalCreditos -= rowFactura.Item("ISHimporte")
            End If
            rowPoliza.Item("NumReferencia") = 0
            rowPoliza.Item("ReferPoliza") = ""
            rowPoliza.Item("MesProceso") = Month(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("AnioProceso") = Year(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern as insertaMovto_ISH for ImpLocTrasladoImporte: credit on invoices, debit on
    ''' cancellations, account and date taken from the parameters.
    ''' </summary>
    Public Sub insertaMovto_ImpDerecho(StatusFactura As String, rowFactura As DataRow, cuenta_ImpDerecho As String, nextPolizaFolio As Integer, FhaPoliza As Date)
        Try
            Dim rowPoliza As DataRow
            rowPoliza = ePoliza_Dataset.HeaderTable.NewRow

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
            rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("IMPUESTO LOCAL DERECHO  FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & rowFactura.Item("NombreComercial"), 150, Nothing)

            rowPoliza.Item("FechaPoliza") = FhaPoliza

            rowPoliza.Item("FechaMovto") = Now
            rowPoliza.Item("FechaDocumento") = rowFactura.Item("InvoiceDate")
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura.Item("FolioNumber")
            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza.Item("NumMovimiento") = 1
            rowPoliza.Item("Cargo") = 0
            rowPoliza.Item("Credito") = rowFactura.Item("ImpLocTrasladoImporte")
            TotalCreditos += rowFactura.Item("ImpLocTrasladoImporte")
            If StatusFactura = "C" Then
                rowPoliza.Item("Cargo") = rowFactura.Item("ImpLocTrasladoImporte")
                rowPoliza.Item("Credito") = 0
                TotalCargos += rowFactura.Item("ImpLocTrasladoImporte")
                TotalCreditos -= rowFactura.Item("ImpLocTrasladoImporte")
            End If
            rowPoliza.Item("NumReferencia") = 0
            rowPoliza.Item("ReferPoliza") = ""
            rowPoliza.Item("MesProceso") = Month(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("AnioProceso") = Year(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Runs opposite to the other tax rows: RetencionISR is a Cargo on invoices and a Credito on
    ''' cancellations. The amount comes from the row field that Valida_ISR filled with the summed
    ''' concept retentions.
    ''' </summary>
    Public Sub insertaMovto_ISR(StatusFactura As String, rowFactura As DataRow, cuenta_ISR As String, nextPolizaFolio As Integer, FhaPoliza As Date)
        Try
            Dim rowPoliza As DataRow
            rowPoliza = ePoliza_Dataset.HeaderTable.NewRow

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
            rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("IMPUESTO SOBRE RENTA  FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & rowFactura.Item("NombreComercial"), 150, Nothing)

            rowPoliza.Item("FechaPoliza") = FhaPoliza

            rowPoliza.Item("FechaMovto") = Now
            rowPoliza.Item("FechaDocumento") = rowFactura.Item("InvoiceDate")
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura.Item("FolioNumber")
            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza.Item("NumMovimiento") = 1
            ' The debit is added first; for "C" the block below moves it from TotalCargos to
            ' TotalCreditos.
            rowPoliza.Item("Cargo") = rowFactura.Item("RetencionISR")
            rowPoliza.Item("Credito") = 0
            TotalCargos += rowFactura.Item("RetencionISR")
            If StatusFactura = "C" Then
                rowPoliza.Item("Cargo") = 0
                rowPoliza.Item("Credito") = rowFactura.Item("RetencionISR")
                TotalCreditos += rowFactura.Item("RetencionISR")
                TotalCargos -= rowFactura.Item("RetencionISR")
            End If
            rowPoliza.Item("NumReferencia") = 0
            rowPoliza.Item("ReferPoliza") = ""
            rowPoliza.Item("MesProceso") = Month(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("AnioProceso") = Year(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Posts Propina as a credit on invoices and a debit on cancellations. The client row's total
    ''' already includes the tip when it is non-zero, so this row offsets that added amount on the
    ''' other side.
    ''' </summary>
    Public Sub insertaMovto_PropinaFront(StatusFactura As String, rowFactura As DataRow, cuenta_Propina As String, nextPolizaFolio As Integer, FhaPoliza As Date)
        Try
            Dim rowPoliza As DataRow
            rowPoliza = ePoliza_Dataset.HeaderTable.NewRow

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
            rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("PROPINA FRONT FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & rowFactura.Item("NombreComercial"), 150, Nothing)

            rowPoliza.Item("FechaPoliza") = FhaPoliza

            rowPoliza.Item("FechaMovto") = Now
            rowPoliza.Item("FechaDocumento") = rowFactura.Item("InvoiceDate")
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura.Item("FolioNumber")
            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza.Item("NumMovimiento") = 1
            rowPoliza.Item("Cargo") = 0
            rowPoliza.Item("Credito") = rowFactura.Item("Propina")
            TotalCreditos += rowFactura.Item("Propina")
            If StatusFactura = "C" Then
                rowPoliza.Item("Cargo") = rowFactura.Item("Propina")
                rowPoliza.Item("Credito") = 0
                TotalCargos += rowFactura.Item("Propina")
                TotalCreditos -= rowFactura.Item("Propina")
            End If
            rowPoliza.Item("NumReferencia") = 0
            rowPoliza.Item("ReferPoliza") = ""
            rowPoliza.Item("MesProceso") = Month(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("AnioProceso") = Year(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Builds a balancing row from the running totals: when debits exceed credits the difference
    ''' goes to Credito, otherwise to Cargo, so equal totals give a zero Cargo row. It reads the
    ''' totals as they stand when called, so it belongs after every other row of the invoice, and it
    ''' does not update the totals itself.
    ''' </summary>
    Public Sub insertaMovto_Ajuste(StatusFactura As String, rowFactura As DataRow, cuenta_Ajuste As String, nextPolizaFolio As Integer, FhaPoliza As Date)
        Try
            Dim rowPoliza As DataRow
            rowPoliza = ePoliza_Dataset.HeaderTable.NewRow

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
            rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("AJUSTE FRONT FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & rowFactura.Item("NombreComercial"), 150, Nothing)

            rowPoliza.Item("FechaPoliza") = FhaPoliza

            rowPoliza.Item("FechaMovto") = Now
            rowPoliza.Item("FechaDocumento") = rowFactura.Item("InvoiceDate")
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura.Item("FolioNumber")
            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza.Item("NumMovimiento") = 1

            ' Example: TotalCargos 1160 and TotalCreditos 1100 give a Credito of 60; TotalCargos
            ' 1100 and TotalCreditos 1160 give a Cargo of 60.
            If TotalCargos > TotalCreditos Then
                rowPoliza.Item("Cargo") = 0
                rowPoliza.Item("Credito") = (TotalCargos - TotalCreditos)
            Else
                rowPoliza.Item("Cargo") = (TotalCreditos - TotalCargos)
                rowPoliza.Item("Credito") = 0
            End If

            rowPoliza.Item("NumReferencia") = 0
            rowPoliza.Item("ReferPoliza") = ""
            rowPoliza.Item("MesProceso") = Month(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("AnioProceso") = Year(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Posts the full invoice total as movement 6 on the given bridge account, using the same
    ''' GranTotal, TotalAPagar and Propina rule as the client rows. It is a credit on invoices; for
    ''' cancellations the amount is moved from the credit side to the debit side.
    ''' </summary>
    Private Sub insertaMovto_CuentaPuente(StatusFactura As String, rowFactura As DataRow, CveCtaPuente_Complementaria As String, nextPolizaFolio As Integer)
        Try
            'Aquí se inserta el asiento automático de cierre FAC / PUENTE
            Dim rowPoliza As DataRow
            rowPoliza = ePoliza_Dataset.HeaderTable.NewRow

            rowPoliza.Item("CveBusqueda1") = "FAC"
            rowPoliza.Item("CveBusqueda2") = "FAC"
            rowPoliza.Item("SerieReferencia") = rowFactura.Item("FolioSerie")
            If StatusFactura = "C" Then
                rowPoliza.Item("CveBusqueda1") = "CAN"
                rowPoliza.Item("CveBusqueda2") = "CAN"
            End If
            rowPoliza.Item("Estatus") = "P"
            rowPoliza.Item("CveCtaContable") = CveCtaPuente_Complementaria
            rowPoliza.Item("CveDepartamento") = "50"
            rowPoliza.Item("EstatusDet") = 0
            rowPoliza.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaPuente_Complementaria)
            rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & "PUENTE", 150, Nothing)
            If StatusFactura = "C" Then rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("CANCELA FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & "PUENTE", 150, Nothing)

            rowPoliza.Item("FechaPoliza") = rowFactura.Item("InvoiceDate")
            If StatusFactura = "C" Then rowPoliza.Item("FechaPoliza") = rowFactura.Item("CancelledOn")

            rowPoliza.Item("FechaMovto") = Now
            rowPoliza.Item("FolioPoliza") = nextPolizaFolio
            rowPoliza.Item("NumPoliza") = rowFactura.Item("FolioNumber")
            rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza.Item("NumMovimiento") = 6


            'Desde Aquí formateamos el total de acuerdo a lo que dicela factura
            Dim TotalAPagar As Double = 0
            'Eliminada la columna Gran total, a partir de eDalvatix
            If rowFactura.Table.Columns.Contains("GranTotal") Then
                TotalAPagar = IIf(IsDBNull(rowFactura.Item("GranTotal")), 0, rowFactura.Item("GranTotal"))
                If TotalAPagar = 0 Then
                    TotalAPagar = rowFactura.Item("TotalAPagar")
                End If
            Else
                TotalAPagar = rowFactura.Item("TotalAPagar")
            End If

            Dim Propina_total As Double = 0
            Propina_total = IIf(IsDBNull(rowFactura.Item("Propina")), 0, rowFactura.Item("Propina"))
            If Propina_total <> 0 Then
                TotalAPagar = rowFactura.Item("TotalAPagar") + Propina_total
            End If

            rowPoliza.Item("Cargo") = 0
            ' The credit is always added first; the cancellation branch below reverses it in the
            ' totals and records it as Cargo instead.
            rowPoliza.Item("Credito") = TotalAPagar
            TotalCreditos += TotalAPagar
            If StatusFactura = "C" Then
                rowPoliza.Item("Cargo") = TotalAPagar
                rowPoliza.Item("Credito") = 0
                TotalCargos += TotalAPagar
                TotalCreditos -= TotalAPagar

            End If

            rowPoliza.Item("NumReferencia") = 0
            rowPoliza.Item("ReferPoliza") = ""
            rowPoliza.Item("MesProceso") = Month(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("AnioProceso") = Year(rowFactura.Item("InvoiceDate"))
            rowPoliza.Item("versPoliza") = versPoliza
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Requires that the client found by RFC and commercial name has a CveCtaContable that exists
    ''' in the account catalog with NivelSum 8. Returns the first failing message or "". No matching
    ''' client and a blank key give the same message.
    ''' </summary>
    Private Function Valida_CuentaCliente(rowFactura As DataRow) As Object
        Try
            Dim CveCtaContable_Cliente As String = ""
            Dim cveCustomerRFC As String = rowFactura.Item("RFC"), cveCustomerNombreComercial As String = rowFactura.Item("nombreComercial")
            Dim rowCliente() As DataRow = obtenCliente(cveCustomerRFC, cveCustomerNombreComercial)
            If Not rowCliente Is Nothing AndAlso rowCliente.Length > 0 Then
                CveCtaContable_Cliente = rowCliente(0).Item("CveCtaContable").ToString.Trim
            End If

            If CveCtaContable_Cliente = "" Then
                Return "RFC no tiene configurado CveCtaContable en el Catálogo de Clientes"
            Else
                'SE OBTIENE TOTAL
                Dim rowCuenta() As DataRow = obtenCuenta(CveCtaContable_Cliente)
                If Not rowCuenta Is Nothing AndAlso rowCuenta.Length > 0 Then
                    ' NivelSum text is compared with the number 8, so it is converted to a number:
                    ' "8" passes, any other level fails, and non-numeric text raises an exception.
                    If rowCuenta(0).Item("NivelSum").ToString.Trim <> 8 Then
                        Return "CveCtaContable configurada en este cliente, no es de Nivel 8 en el Catalogo de Cuentas"
                    End If
                Else
                    Return "CveCtaContable configurada en este cliente, no existe en el Catalogo de Cuentas"
                End If

            End If
            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Checks every concept of the invoice before anything is posted. The first loop registers
    ''' products missing from the catalog; the second requires each concept's product to have a
    ''' CveCtaContable that exists at level 8, stopping at the first failure with its message. An
    ''' invoice without concepts is refused.
    ''' </summary>
    Private Function valida_ConceptosFactura(idEncabezadoFactura) As String
        Dim respuesta As String = ""
        Dim CveCtaContable As String = ""
        Try
            Dim rowsConceptos() As DataRow = obtenConceptosFactura(idEncabezadoFactura)
            If Not rowsConceptos Is Nothing AndAlso rowsConceptos.Length > 0 Then
                'Aquí como primer paso, damos de Alta los productos que no esten catalogados, toda vez que 
                'Lo primero que se hace es validar si los puede cargar a poliza
                For Each rowConcepto In rowsConceptos
                    ' Products created here get only Code, Description and Name from the concept,
                    ' so the check in the next loop depends on an account being present on the
                    ' product when it is read back.
                    Dim cveConcepto As String = rowConcepto.Item("ClaveProducto")
                    Dim rowsProductos() As DataRow = obtenProducto(cveConcepto)
                    If Not rowsProductos Is Nothing AndAlso rowsProductos.Length > 0 Then
                        CveCtaContable = rowsProductos(0).Item("CveCtaContable").ToString.Trim
                    Else
                        Dim ProductBAL1 As New DefaultBooks.CLS_ProductBAL
                        Dim ProductInfo1 As New EntityObjects.DefaultBooks.CLS_ProductInfo
                        ProductInfo1.Code = If(IsDBNull(rowConcepto.Item("ClaveProducto")), "", rowConcepto.Item("ClaveProducto"))
                        ProductInfo1.Description = If(IsDBNull(rowConcepto.Item("Descripcion")), "", rowConcepto.Item("Descripcion"))
                        ProductInfo1.Name = If(IsDBNull(rowConcepto.Item("Descripcion")), "", rowConcepto.Item("Descripcion"))
                        ProductBAL1.Save(ProductInfo1)
                    End If

                Next
                ' CveCtaContable is declared outside the loop: when a lookup returns no row, it
                ' keeps the previous concept's key, or the last key found in the first loop for
                ' the first concept.
                For Each rowConcepto In rowsConceptos
                    Dim cveConcepto As String = rowConcepto.Item("ClaveProducto")
                    Dim rowsProductos() As DataRow = obtenProducto(cveConcepto)
                    If Not rowsProductos Is Nothing AndAlso rowsProductos.Length > 0 Then
                        CveCtaContable = rowsProductos(0).Item("CveCtaContable").ToString.Trim
                    End If

                    If CveCtaContable = "" Then
                        respuesta = "Producto:" & cveConcepto & " no tiene configurado CveCtaContable en el Catálogo de Productos"
                        GoTo SALIR
                    Else
                        'SE OBTIENE el Nivel de la cuenta del producto,
                        'debe ser nivel 8 como hoja
                        Dim rowCuenta() As DataRow = obtenCuenta(CveCtaContable)
                        If Not rowCuenta Is Nothing AndAlso rowCuenta.Length > 0 Then
                            If rowCuenta(0).Item("NivelSum").ToString.Trim <> 8 Then
                                respuesta = "CveCtaContable configurada en Producto:" & cveConcepto & ", no es de Nivel 8 en el Catalogo de Cuentas"
                                GoTo SALIR
                            End If
                        Else
                            respuesta = "CveCtaContable configurada en Producto:" & cveConcepto & ", no existe en el Catalogo de Cuentas"
                            GoTo SALIR
                        End If

                    End If
                Next

            Else
                ' Refusing an invoice with no concepts means ContabilizaFactura never posts only
                ' client and tax rows.
                respuesta = "Factura no tiene Conceptos"
                GoTo SALIR
            End If
            respuesta = ""

        Catch ex As Exception
            Throw ex
        End Try
SALIR:
        Return respuesta
    End Function

    ''' <summary>
    ''' Confirms that a client foreign-currency account exists in the catalog at level 8, returning
    ''' a message naming the account or "". ContabilizaFactura calls it for both the foreign and the
    ''' complementary account.
    ''' </summary>
    Function valida_CuentasDolaresCliente(CveCtaContable As String) As Object
        Try

            Dim rowCuenta() As DataRow = obtenCuenta(CveCtaContable)
            If Not rowCuenta Is Nothing AndAlso rowCuenta.Length > 0 Then
                If rowCuenta(0).Item("NivelSum").ToString.Trim <> 8 Then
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
    ''' Same catalog and level 8 check for the SOLBENO bank complementary account from eConfigGral,
    ''' with messages naming that configuration.
    ''' </summary>
    Function valida_CuentasGeneralComplementaria(CveCtaContable As String) As Object
        Try
            Dim rowsCuenta() As DataRow = obtenCuenta(CveCtaContable)
            If Not rowsCuenta Is Nothing AndAlso rowsCuenta.Length > 0 Then
                If rowsCuenta(0).Item("NivelSum").ToString.Trim <> 8 Then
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
    ''' Returns a message when the client found by RFC and commercial name lacks a foreign-currency
    ''' or complementary account, checking in that order; no matching client leaves both empty and
    ''' gives the first message.
    ''' </summary>
    Function valida_CuentasConfiguradasDolares(rfcFactura As String, nombreComercial As String) As String
        Try
            Dim rowCliente() As DataRow = obtenCliente(rfcFactura, nombreComercial)
            Dim CveCtaContable As String = "", CveCtaMonedaExtranjera As String = "", CveCtaComplementaria_MEXT As String = ""

            If Not rowCliente Is Nothing Then
                CveCtaContable = rowCliente(0).Item("CveCtaContable").ToString.Trim
                CveCtaMonedaExtranjera = rowCliente(0).Item("CtaMonedaExtran").ToString.Trim
                CveCtaComplementaria_MEXT = rowCliente(0).Item("CtaComplementar").ToString.Trim
            End If

            'SI LA FACTURA  EN DOLARES, TAMBIEN IMPORTA EL ASIENTO ORIGINAL DE DOLARES Y COMPLEMENTARIO
            'Valida que todos los Clientes tengan su: CveCtaMonedaExtranjera y CveCtaComplementaria_MEXT
            If CveCtaMonedaExtranjera = "" Then
                Return "El cliente no tiene configurada Cuenta de: CveCtaMonedaExtranjera"
            End If
            If CveCtaComplementaria_MEXT = "" Then
                Return "El cliente no tiene configurada Cuenta de: CveCtaComplementaria_MEXT"
            End If
            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns only the client's foreign-currency account key, or "" when no client matches or the
    ''' key is blank; the other two keys are read but not returned.
    ''' </summary>
    Function obten_clienteCveCtaContableMonedaExtranjera(rfcFactura As String, nombreComercial As String) As String

        Dim CveCtaContable As String = "", CveCtaMonedaExtranjera As String = "", CveCtaComplementaria_MEXT As String = ""
        Try

            Dim rowCliente() As DataRow = obtenCliente(rfcFactura, nombreComercial)
            If Not rowCliente Is Nothing Then
                CveCtaContable = rowCliente(0).Item("CveCtaContable").ToString.Trim
                CveCtaMonedaExtranjera = rowCliente(0).Item("CtaMonedaExtran").ToString.Trim
                CveCtaComplementaria_MEXT = rowCliente(0).Item("CtaComplementar").ToString.Trim
            End If


            'SI LA FACTURA  EN DOLARES, TAMBIEN IMPORTA EL ASIENTO ORIGINAL DE DOLARES Y COMPLEMENTARIO
            Return CveCtaMonedaExtranjera
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns a message when the product lacks CveCtaContable or CveCtaEfectivam, checking in that
    ''' order; an unknown product gives the first message. The untyped parameter is passed on to
    ''' obtenProducto as a String.
    ''' </summary>
    Function validaProductosSin_2cuentas(claveProducto) As String
        Try
            Dim rowsProductos() As DataRow = obtenProducto(claveProducto)
            Dim CveCtaContable As String = "", CveCtaEfectivam As String = ""
            If Not rowsProductos Is Nothing AndAlso rowsProductos.Length > 0 Then
                CveCtaContable = rowsProductos(0).Item("CveCtaContable").ToString.Trim
                CveCtaEfectivam = rowsProductos(0).Item("CveCtaEfectivam").ToString.Trim
            End If
            If CveCtaContable = "" Then
                Return "El Producto no tiene configurada Cuenta: CveCtaContable"
            End If
            If CveCtaEfectivam = "" Then
                Return "El Producto no tiene configurada Cuenta: CveCtaEfectivamenteCobrado"
            End If

            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#Region "Acceso a Datos"
    ''' <summary>
    ''' Thin wrappers over CLS_ContabilizaDalvatixDAL. The invoice and concept lookups pass
    ''' PreFacturaBookId_, so they depend on cargaVariableGlobales having run for the same book.
    ''' </summary>
    Private Function obtenFacturaDalvatix(FolioFactura As String) As DataRow
        Try
            Return DataLayer.CLS_ContabilizaDalvatixDAL.obtenFacturaDalvatix(FolioFactura, PreFacturaBookId_)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Function obtenFacturaCanceladaDalvatix(FolioFactura As String) As DataRow
        Try
            Return DataLayer.CLS_ContabilizaDalvatixDAL.obtenFacturaCanceladaDalvatix(FolioFactura, PreFacturaBookId_)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Private Function Existe_FacturaEnPolizas(FolioFactura As String, SerieFactura As String) As DataRow()
        Try
            Return DataLayer.CLS_ContabilizaDalvatixDAL.ExisteFacturaEnPolizas(FolioFactura, SerieFactura)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Passes "" as the series, so cancellations are matched by folio number alone.
    ''' </summary>
    Private Function Existe_CancelacionDeFacturaEnPolizas(FolioFactura As String) As DataRow()
        Try
            Return DataLayer.CLS_ContabilizaDalvatixDAL.Existe_CancelacionDeFacturaEnPolizas(FolioFactura, "")
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Finds clients in the eClient book's header table by exact RFC and commercial name among rows
    ''' with num_doc &gt; 0. The table name comes from the book definition.
    ''' </summary>
    Private Function obtenCliente(rfcFactura As String, nombreComercial As String) As DataRow()
        Try
            'Función que pide los registros del cliente.
            Dim vSQL As String = ""
            Dim result As DataTable
            Dim book As New eBook.BusinessLayer.CLS_Book
            Dim bookinfo As EntityObjects.CLS_BookInfo

            'se Cargan datos del Book Cliente 
            bookinfo = book.GetBook("eClient")
            Dim HeaderTableName As String = ""
            HeaderTableName = bookinfo.HeaderTableName
            vSQL = "SELECT * FROM " & HeaderTableName
            ' Single quotes in both values are doubled so each text literal stays closed in the
            ' concatenated query.
            vSQL = vSQL & " WHERE RFC = '" & Replace(rfcFactura, "'", "''") & "' AND NombreComercial='" & Replace(nombreComercial, "'", "''") & "'"
            vSQL = vSQL & " AND num_doc>0"

            Dim retorno() As DataRow = Nothing
            result = SqlHelper.ExecuteDatatable(vSQL, [GLOBAL].CONFIG.SystemConnectionString)
            If Not result Is Nothing Then
                If result.Rows.Count > 0 Then
                    ' Returns Nothing rather than an empty array when nothing matches, so callers
                    ' test for Nothing; a non-Nothing result always has at least one row.
                    retorno = result.Select()
                End If
            End If
            Return retorno
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Loads one client as a CLS_ClientInfo from the first row matching RFC and commercial name. It
    ''' queries a table literally named eClient, unlike obtenCliente, which uses the book's
    ''' HeaderTableName. No match throws, and every failure is rethrown as a new exception whose
    ''' message starts with "Client.GetEntityObject:" after being written to the console.
    ''' </summary>
    Public Function GetClientSOLBENO(RFC As String, nombreComercial As String) As EntityObjects.DefaultBooks.CLS_ClientInfo
        Dim info As EntityObjects.DefaultBooks.CLS_ClientInfo = Nothing
        Try

            Dim bookName As String = "eClient"
            If Not String.IsNullOrEmpty(bookName) Then
                Dim sSQL As String = "SELECT * FROM " & bookName & " WHERE RFC='" & Replace(RFC, "'", "''") & "' AND nombreComercial='" & Replace(nombreComercial, "'", "''") & "' AND num_doc > 0"
                Dim result As DataTable = SqlHelper.ExecuteDatatable(sSQL, [GLOBAL].CONFIG.SystemConnectionString)
                If Not result Is Nothing AndAlso result.Rows.Count > 0 Then
                    Dim client_DAL As New eBOOK.DataLayer.DefaultBooks.CLS_ClientDAL
                    info = client_DAL.GetClient(result.Rows(0))
                Else
                    Throw New Exception("No encontré el registro deseado")
                End If
            End If
        Catch ex As Exception
            ' The wrapped message replaces the original exception, so callers see only the text,
            ' not the inner exception.
            Dim msg As String = String.Format("Client.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try

        Return info
    End Function


    Private Function obtenCuenta(CveCtaContable As String) As DataRow()
        Try
            Return DataLayer.CLS_ContabilizaDalvatixDAL.obtenCuenta(CveCtaContable)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Function obtenConceptosFactura(idEncabezadoFactura As Integer) As DataRow()
        Try
            Return DataLayer.CLS_ContabilizaDalvatixDAL.obtenConceptosFactura(idEncabezadoFactura, PreFacturaBookId_)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Function obtenProducto(cveProducto As String) As DataRow()
        Try
            Return DataLayer.CLS_ContabilizaDalvatixDAL.obtenProducto(cveProducto)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Function obtenCveCtaContable(rowFactura As DataRow) As String
        Try
            Return DataLayer.CLS_ContabilizaDalvatixDAL.obtenCveCtaContable(rowFactura)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

End Class
End Namespace
