' Turns Dalvatix invoices and their cancellations into accounting pólizas in the ePoliza book. A
' public entry point first loads per-run state into class fields: the pre-invoice book, the
' process month and year, and the PolizaCxC capture id. It then loads the ledger account codes
' from the eConfigGral book, and the invoice row is fetched and posted only when that step returns
' no error message. Posting validates the row and reserves the next póliza folio for the invoice's
' month. It then inserts the customer charge, IVA, concept lines and optional tax, discount and
' tip movements, balances the entry with an adjustment, saves it and writes the folio back to the
' invoice document. Account codes and running totals are instance fields, so each posting relies
' on the load calls made earlier on the same instance.
Namespace BusinessLayer
Partial Public Class CLS_ContabilizaDalvatixBAL
    ''' <summary>
    ''' Holds the póliza rows being built for the current invoice; a fresh dataset replaces it each
    ''' time ContabilizaFacturaAntiguo passes validation, and its single Update call writes it out.
    ''' </summary>
    Private ePoliza_Dataset As CoreFoundation.eBook.BusinessLayer.CLS_BookDataset
    Private Book_PreFacturas As CoreFoundation.eBook.EntityObjects.CLS_BookInfo
    ''' <summary>
    ''' These default to the current month and year until cargaVariableGlobales overwrites them with
    ''' the Polizas project variables MesProceso and AnioProceso.
    ''' </summary>
    Private MesProceso As Integer = Now.Month
    Private AnioProceso As Integer = Now.Year
    Public Const ProgramName As String = "Polizas"
    Public Const SectionName As String = "Polizas"
    Public Const versPoliza As String = "26agosto2015"

    ''' <summary>
    ''' Ledger account codes filled by carga_dtcxcConfigGral from the first eConfigGral row; an
    ''' empty string means not configured, and that method checks only cuenta_IVA16 for it.
    ''' </summary>
    Private cuenta_IVA16 As String = ""
    Private cuenta_IVA11 As String = ""
    Private cuenta_Desctos As String = ""
    Private cuenta_ISH As String = ""
    Private cuenta_ISR As String = ""
    Private cuenta_IVARetenido As String = ""
    Private cuenta_Propina As String = ""
    Private cuenta_Ajuste As String = ""
    Private cuenta_ImpDerecho As String = ""
    Private cuenta_ImpRetlocal As String = ""
    Private FacturasAPolizasDolaresAsientoComplementaria As String = ""
    ''' <summary>
    ''' Stays 0 unless the ePoliza book returns a PolizaCxC capture configuration.
    ''' </summary>
    Private idCaptura_PolizaCxC As Integer = 0
    Private PreFacturaBookId_ As Integer = 0
    ''' <summary>
    ''' Running sums compared at the end of posting; as fields they keep their values between
    ''' invoices, which is why posting resets them before building each póliza.
    ''' </summary>
    Private TotalCargos As Double = 0
    Private TotalCreditos As Double = 0
    Private PolizaBAL As CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL
    Private CxCContabilizaOrdenPoliza As String = "S"
    ''' <summary>
    ''' PolizaBAL is created only when an ePoliza book exists; otherwise it remains Nothing.
    ''' </summary>
    Public Sub New()
        Dim boBook As New CoreFoundation.eBOOK.BusinessLayer.CLS_Book
        If boBook.ChkifBookExists("ePoliza") Then
            PolizaBAL = New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza")
        End If
    End Sub

    ''' <summary>
    ''' Loads per-run state in a fixed order: the pre-invoice book by id, the process month and year
    ''' from the Polizas project variables, then the PolizaCxC capture id. The id parameter is
    ''' stored last, so if any lookup throws, PreFacturaBookId_ keeps its previous value.
    ''' </summary>
    Public Sub cargaVariableGlobales(ByVal PreFacturaBookId As Integer)
        Try
            Book_PreFacturas = New CoreFoundation.eBOOK.BusinessLayer.CLS_Book().GetBook(PreFacturaBookId)
            Dim gpBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ProjectVariableBAL
            Dim gpInfo As New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ProjectVariableInfo
            gpInfo = gpBAL.GetProjectVariable("Polizas", "Polizas", "MesProceso")
            MesProceso = gpInfo.NumeroValue
            gpInfo = gpBAL.GetProjectVariable("Polizas", "Polizas", "AnioProceso")
            AnioProceso = gpInfo.NumeroValue

            obtenIdCapturaDePoliza()
            PreFacturaBookId_ = PreFacturaBookId
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Uses its own CLS_PolizaBAL instance for ePoliza rather than the PolizaBAL field; when no
    ''' PolizaCxC configuration comes back, idCaptura_PolizaCxC keeps its previous value.
    ''' </summary>
    Private Sub obtenIdCapturaDePoliza()
        Try
            Dim CapturaPolizaConfig As New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_PolicyConfigInfo
            CapturaPolizaConfig = New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza").GetCapturaPolizaCxC_CxP("PolizaCxC")
            If CapturaPolizaConfig IsNot Nothing Then
                idCaptura_PolizaCxC = CapturaPolizaConfig.Id
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Returns an empty string when the configuration is usable and a message otherwise, and the
    ''' public entry points stop on any non-empty result. Only the first row with num_doc &gt; 0 is
    ''' read, so extra rows are ignored, and every account value is stored as trimmed text.
    ''' </summary>
    Public Function carga_dtcxcConfigGral() As String
        Dim msg_ As String = ""
        Try
            Dim NewBook As CoreFoundation.eBook.EntityObjects.CLS_BookInfo

            NewBook = New CoreFoundation.eBOOK.BusinessLayer.CLS_Book().GetBook("eConfigGral")
            Dim dtconfCXC As DataTable
            Dim Tabla_cxcconfigG As String = ""

            Tabla_cxcconfigG = NewBook.HeaderTableName
            dtconfCXC = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("SELECT * FROM " & Tabla_cxcconfigG & " WHERE num_doc > 0 ", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            If dtconfCXC IsNot Nothing AndAlso dtconfCXC.Rows.Count > 0 Then
                cuenta_IVA16 = dtconfCXC.Rows(0).Item("CveCtaIva16").ToString.Trim
                cuenta_IVA11 = dtconfCXC.Rows(0).Item("CveCtaIva11").ToString.Trim
                cuenta_Desctos = dtconfCXC.Rows(0).Item("CveCtaDescuento").ToString.Trim
                cuenta_ISH = dtconfCXC.Rows(0).Item("CveCtaISH").ToString.Trim
                cuenta_ISR = dtconfCXC.Rows(0).Item("CveCtaISR").ToString.Trim
                cuenta_IVARetenido = dtconfCXC.Rows(0).Item("CveCtaIvaRetenido").ToString.Trim
                cuenta_Propina = dtconfCXC.Rows(0).Item("CveCtaPropinaFront").ToString.Trim
                cuenta_Ajuste = dtconfCXC.Rows(0).Item("CveCtaAjuste").ToString.Trim
                FacturasAPolizasDolaresAsientoComplementaria = dtconfCXC.Rows(0).Item("FacturasAPolizasDolares").ToString.Trim
                cuenta_ImpDerecho = dtconfCXC.Rows(0).Item("CveCtaImpDerecho").ToString.Trim
                cuenta_ImpRetlocal = dtconfCXC.Rows(0).Item("CveCtaRetencionlocal").ToString.Trim
                ' Only the 16% IVA account is mandatory here; other blank accounts pass this check
                ' and stay empty.
                If cuenta_IVA16 = "" Then
                    msg_ = "Falta configurar en el book 'eConfigGral', cual será la Cuenta Contable para Iva 16%."
                    Return msg_
                End If
            Else
                ' With no rows the account fields keep whatever an earlier call left in them, but
                ' this message still stops posting.
                msg_ = "No está configurado en el book 'eConfigGral', cual será la Cuenta Contable para Iva 16%."
            End If

        Catch ex As Exception
            Throw ex
        End Try
        Return msg_
    End Function

    ''' <summary>
    ''' Public path for a new invoice: configuration errors come back as text before the invoice is
    ''' even looked up, and only then is the row passed to the three-argument ContabilizaFactura
    ''' with status F.
    ''' </summary>
    Public Function ContabilizaFactura(ByVal NumFactura As String, ByVal PreFacturaBookId As Integer) As String

        Dim msg_ As String = ""
        Try
            'checamos configuración es correcta
            cargaVariableGlobales(PreFacturaBookId)

            msg_ = carga_dtcxcConfigGral()
            If msg_ <> "" Then
                Return msg_
            End If

            Dim RwDocto As DataRow = Nothing

            'obtenemos factura; el folio fiscal se toma del campo "num_doc", que es la llave en el book de eFacturar y en DalvaTix está en el campo "InvoiceNo".
            RwDocto = obtenFacturaDalvatix(NumFactura)
            'contabilizas factura
            msg_ = ContabilizaFactura("F", RwDocto, Nothing)

            Return msg_

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Same sequence as ContabilizaFactura, except that it fetches the cancelled invoice and posts
    ''' it with status C.
    ''' </summary>
    Public Function ContabilizaFacturaCancelacion(ByVal NumFactura As Integer, ByVal PreFacturaBookId As Integer) As String

        Dim msg_ As String = ""
        Try
            'checamos configuración es correcta
            cargaVariableGlobales(PreFacturaBookId)


            msg_ = carga_dtcxcConfigGral()
            If msg_ <> "" Then
                Return msg_
            End If

            Dim RwDocto As DataRow = Nothing

            'obtnes factura canceladaDalvatix
            RwDocto = obtenFacturaCanceladaDalvatix(NumFactura)
            'contabilizas factura cancelada
            msg_ = ContabilizaFactura("C", RwDocto, Nothing)

            Return msg_

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Validations run in a fixed order and the first non-empty message is returned, so nothing
    ''' reaches ePoliza unless all of them pass. The duplicate checks depend on status: F checks the
    ''' invoice, C checks its cancellation, and any other status skips both.
    ''' </summary>
    Public Function ContabilizaFacturaAntiguo(ByVal StatusFactura As String, ByVal RowFactura As DataRow) As String
        Try
            Dim msg_valida As String

            If StatusFactura = "F" Then
                msg_valida = ValidaExiste_FacturaEnPolizas(RowFactura)
                If msg_valida <> "" Then
                    Return msg_valida
                End If
            End If

            If StatusFactura = "C" Then
                msg_valida = ValidaExiste_CancelacionDeFacturaEnPolizas(RowFactura)
                If msg_valida <> "" Then
                    Return msg_valida
                End If
            End If

            msg_valida = Valida_Descuentos(RowFactura)
            If msg_valida <> "" Then
                Return msg_valida
            End If

            msg_valida = Valida_ISH(RowFactura)
            If msg_valida <> "" Then
                Return msg_valida
            End If

            msg_valida = Valida_ISR(RowFactura)
            If msg_valida <> "" Then
                Return msg_valida
            End If

            msg_valida = Valida_PropinaFront(RowFactura)
            If msg_valida <> "" Then
                Return msg_valida
            End If

            msg_valida = Valida_CuentaAjuste()
            If msg_valida <> "" Then
                Return msg_valida
            End If

            msg_valida = Valida_ImpDerecho(RowFactura)
            If msg_valida <> "" Then
                Return msg_valida
            End If

            msg_valida = Valida_CuentaCliente(RowFactura)
            If msg_valida <> "" Then
                Return msg_valida
            End If

            ' num_Doc identifies the invoice here and is used again below to fetch its concept
            ' lines.
            msg_valida = valida_ConceptosFactura(RowFactura.Item("num_Doc"))
            If msg_valida <> "" Then
                Return msg_valida
            End If

            '=========================================================
            'Iniciamos la Generación de la Polizas===================
            'con esto instanciamos el book ePoliza y las dos tablas

            ePoliza_Dataset = New CoreFoundation.eBook.BusinessLayer.CLS_BookDataset("ePoliza", "1 > 2")

            Dim ibPoliza As New CLS_ImportaPolizaBAL

            ' The folio period comes from the invoice date, not from MesProceso/AnioProceso; an
            ' InvoiceDate in March gives MesProceso_ = 3 whatever the configured process month is.
            Dim MesProceso_ As Integer = Month(RowFactura("InvoiceDate"))
            Dim AnioProceso_ As Integer = Year(RowFactura("InvoiceDate"))
            Dim FolioPoliza As Integer = ibPoliza.obtenSiguienteFolioPoliza(AnioProceso_, MesProceso_, 0)

            'siguiente folio poliza a utilizar
            If FolioPoliza = 0 Then
                Return "No se pudo obtener siguiente Folio de Póliza a utilizar"
            End If

            ' This must come after the folio check and before the first movement, otherwise the
            ' balance comparison below could include amounts left over from a previous invoice.
            TotalCargos = 0 : TotalCreditos = 0 ' se pone cero para el calculo de cargos y creditos

            'recuperamos cuenta Contable a poner en la Poliza
            Dim CuentaContable As String = obtenCveCtaContable(RowFactura)

            ' El CuentaContable es la cuenta del Cliente
            insertaMovto_Cargo("F", StatusFactura, RowFactura, CuentaContable, FolioPoliza)

            'insertamos el IVA en la poliza, con la cuenta de IVA 16 ó 11
            insertaMovto_IVA(StatusFactura, RowFactura, IIf(Not IsDBNull(RowFactura("numIVA")) AndAlso RowFactura("numIVA") = 16, cuenta_IVA16, cuenta_IVA11), FolioPoliza)


            'obtenemos detalle de la factura (conceptos), solo ejecuta la Instruccion SQL en el Book de eFacturar
            Dim Conceptos As DataRow() = obtenConceptosFactura(CInt(RowFactura.Item("num_Doc")))

            'si encontro movimientos en la Factura, los insertamos en la Poliza.

            If Conceptos IsNot Nothing AndAlso Conceptos.Length > 0 Then
                ' Excluded concepts do not use up an order number: with three concepts where the
                ' middle one is excluded, the other two get orders 3 and 4.
                Dim norden As Integer = 3 'por que ya viene con el cargo y el iva
                For Each drMovto As DataRow In Conceptos
                    Dim ExcluirDelCFD As Boolean = False
                    If Not IsDBNull(drMovto("ExcluirDelCFD")) Then
                        ' The flag is converted from its trimmed text, so values such as "True" or
                        ' "1" exclude the concept, while text that cannot convert to Boolean
                        ' throws.
                        ExcluirDelCFD = drMovto("ExcluirDelCFD").ToString.Trim
                    End If
                    If Not ExcluirDelCFD Then
                        insertaMovto_Concepto(StatusFactura, RowFactura, drMovto, FolioPoliza, norden)
                        norden = norden + 1
                    End If
                Next
            End If

            '--------------------------------

            'recuperó todos los movimientos de la factura y ahora
            'Insertamos finalmente el Descuento e ISH y/o ISR

            If CDbl(IIf(IsDBNull(RowFactura("Descuento")), 0, RowFactura("Descuento"))) <> 0 Then 'Se extrae el monto del Subtotal hacia la Cuenta Dscto Venta.
                ' The discount goes through insertaMovto_Cargo with kind D and the discount
                ' account instead of the customer account.
                insertaMovto_Cargo("D", StatusFactura, RowFactura, cuenta_Desctos, FolioPoliza)
            End If

            If CDbl(IIf(IsDBNull(RowFactura("ISHimporte")), 0, RowFactura("ISHimporte"))) <> 0 Then ' se carga el otro impuesto ISH
                ' ISH, local tax, ISR and tip movements are dated by InvoiceDate for F and by
                ' CancelledOn for C; any other status produces none of them, even when the amount
                ' is non-zero.
                If StatusFactura = "F" Then
                    insertaMovto_ISH(StatusFactura, RowFactura, cuenta_ISH, FolioPoliza, CDate(RowFactura("InvoiceDate").ToString.Trim))
                End If
                If StatusFactura = "C" Then
                    insertaMovto_ISH(StatusFactura, RowFactura, cuenta_ISH, FolioPoliza, CDate(RowFactura("CancelledOn").ToString.Trim))
                End If
            End If

            If CDbl(IIf(IsDBNull(RowFactura("ImpLocTrasladoImporte")), 0, RowFactura("ImpLocTrasladoImporte"))) <> 0 Then
                If StatusFactura = "F" Then
                    insertaMovto_ImpDerecho(StatusFactura, RowFactura, cuenta_ImpDerecho, FolioPoliza, CDate(RowFactura("InvoiceDate").ToString.Trim))
                End If
                If StatusFactura = "C" Then
                    insertaMovto_ImpDerecho(StatusFactura, RowFactura, cuenta_ImpDerecho, FolioPoliza, CDate(RowFactura("CancelledOn").ToString.Trim))
                End If
            End If

            If CDbl(IIf(IsDBNull(RowFactura("RetencionISR")), 0, RowFactura("RetencionISR"))) <> 0 Then ' se separa la retencion de ISR
                If StatusFactura = "F" Then
                    insertaMovto_ISR(StatusFactura, RowFactura, cuenta_ISR, FolioPoliza, CDate(RowFactura("InvoiceDate").ToString.Trim))
                End If
                If StatusFactura = "C" Then
                    insertaMovto_ISR(StatusFactura, RowFactura, cuenta_ISR, FolioPoliza, CDate(RowFactura("CancelledOn").ToString.Trim))
                End If
            End If

            'Se cargará la cta. Propinas
            If CDbl(IIf(IsDBNull(RowFactura("Propina")), 0, RowFactura("Propina"))) <> 0 Then 'Descontar Propina.
                If StatusFactura = "F" Then
                    insertaMovto_PropinaFront(StatusFactura, RowFactura, cuenta_Propina, FolioPoliza, CDate(RowFactura("InvoiceDate").ToString.Trim))
                End If

                If StatusFactura = "C" Then
                    insertaMovto_PropinaFront(StatusFactura, RowFactura, cuenta_Propina, FolioPoliza, CDate(RowFactura("CancelledOn").ToString.Trim))
                End If
            End If
            'Variables globales para sumar importe en Ajuste (comparar lo que se esta debiendo y descargando)
            'Error por centavo de la factura, realizar el cargo por la diferencia. TotalCreditos-TotalCargos

            If TotalCargos <> TotalCreditos Then
                ' The adjustment is the last movement inserted, so the comparison covers every
                ' movement added above.
                If StatusFactura = "F" Then
                    insertaMovto_Ajuste(StatusFactura, RowFactura, cuenta_Ajuste, FolioPoliza, CDate(RowFactura("InvoiceDate").ToString.Trim))
                End If

                If StatusFactura = "C" Then
                    insertaMovto_Ajuste(StatusFactura, RowFactura, cuenta_Ajuste, FolioPoliza, CDate(RowFactura("CancelledOn").ToString.Trim))
                End If
            End If

            ' This is the single save point for the póliza, and it runs before the folio is
            ' written back, so a failure while saving the pre-invoice document leaves the póliza
            ' stored without its folio on the invoice.
            ePoliza_Dataset.Update()

            If StatusFactura = "F" Then
                'guardar folio de la poliza que se utilizo para la contabilizacion de esta factura
                Dim BookFact As New CoreFoundation.eBook.BusinessLayer.CLS_Book_Document(Book_PreFacturas)
                ' The folio is written both to the stored document and to the caller's row, so the
                ' caller sees cxcFolioPoliza without reloading; if the document is not found, only
                ' the row is updated.
                BookFact.SetNumDocto(RowFactura("Num_Doc"))
                If BookFact.dtEnc.Rows.Count > 0 Then
                    BookFact.dtEnc.Rows(0).Item("cxcFolioPoliza") = FolioPoliza
                    BookFact.Save()
                End If
                RowFactura("cxcFolioPoliza") = FolioPoliza
            End If
            If StatusFactura = "C" Then
                'guardar folio de la poliza que se utilizo para la contabilizacion de esta cancelacion
                Dim BookFact As New CoreFoundation.eBook.BusinessLayer.CLS_Book_Document(Book_PreFacturas)
                BookFact.SetNumDocto(RowFactura("Num_Doc"))
                If BookFact.dtEnc.Rows.Count > 0 Then
                    ' Cancellations record their folio in cxcFolioPolizaCanc, leaving the posting
                    ' folio in cxcFolioPoliza untouched.
                    BookFact.dtEnc.Rows(0).Item("cxcFolioPolizaCanc") = FolioPoliza
                    BookFact.Save()
                End If
                RowFactura("cxcFolioPolizaCanc") = FolioPoliza
            End If

            'hasta aqui el aviso de la importacion
            msg_valida = "<SI> Importada Folio: " & FolioPoliza
            Return msg_valida

        Catch ex As Exception
            ' Every failure, including those from the validations and the saves, is rethrown with
            ' its message prefixed by "ContabilizaFactura:".
            Throw New Exception(String.Format("ContabilizaFactura: {0}", ex.Message))
        End Try
    End Function

End Class
End Namespace
