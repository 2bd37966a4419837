' Turns one invoice row into an accounting poliza. ContabilizaFactura runs a chain of validators,
' each returning an empty string on success or a message that goes back to the caller unchanged,
' then builds a list of poliza lines and saves them in one call to PolizaBAL.Save. StatusFactura
' selects the flow: "F" posts the invoice and "C" posts its cancellation, and most dated lines
' take InvoiceDate or CancelledOn to match. The shared TotalCargos and TotalCreditos fields are
' zeroed before the lines are built and compared afterwards to decide whether an adjustment line
' is needed. The saved folio is written back to the stored document and to the passed row, which
' is what the two ValidaExiste checks later look for to reject a repeat posting.
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks

Namespace BusinessLayer
Partial Public Class CLS_ContabilizaDalvatixBAL

#Region " Campos "

    'Declaracion de cuentas de factura 

#End Region

#Region "Contabilizacion Global"

    ''' <summary>
    ''' Returns either the first validation message or "&lt;SI&gt; Importada Folio: n" on success.
    ''' Every check runs before any line is built, so a failed check saves nothing. Any exception,
    ''' including the configuration errors thrown further down, is rethrown as a plain Exception
    ''' whose message starts with this function's name.
    ''' </summary>
    Public Function ContabilizaFactura(ByVal StatusFactura As String, ByVal RowFactura As DataRow, Optional ByVal ConfigGralSinf As CLS_GeneralConfigInfo = Nothing) As String

        Try

            ' Valida que no exista la factura en la Poliza 
            Dim Msg As String = ""
            '--------------------
            If StatusFactura = "F" Then
                ' For an invoice, an existing poliza for this folio blocks posting, and so does an
                ' invoice dated before the current process period.
                Msg = ValidaExiste_FacturaEnPolizas(RowFactura)
                If Msg <> "" Then
                    Return Msg
                End If
            End If
            '--------------------
            If StatusFactura = "C" Then
                ' For a cancellation, a stored or found cancellation poliza blocks posting. A
                ' status other than "F" or "C" skips both duplicate checks.
                Msg = ValidaExiste_CancelacionDeFacturaEnPolizas(RowFactura)
                If Msg <> "" Then
                    Return Msg
                End If
            End If

            ' Valida Anexo de Descuentos para no contabilizar Facturas 
            Msg = Valida_Descuentos(RowFactura)
            ' Each account check below returns as soon as it gives a non-empty message, so the
            ' caller sees only the first problem found.
            If Msg <> "" Then
                Return Msg
            End If

            ' ISH 
            Msg = Valida_ISH(RowFactura)
            If Msg <> "" Then
                Return Msg
            End If

            ' ISR 
            Msg = Valida_ISR(RowFactura)
            If Msg <> "" Then
                Return Msg
            End If

            ' IVA Retenido 
            Msg = Valida_IVARetenido(RowFactura)
            If Msg <> "" Then
                Return Msg
            End If

            ' Propina 
            Msg = Valida_PropinaFront(RowFactura)
            If Msg <> "" Then
                Return Msg
            End If

            ' Cuenta de Ajuste
            Msg = Valida_CuentaAjuste()
            ' This check takes no row, so it runs whether or not an adjustment line turns out to
            ' be needed.
            If Msg <> "" Then
                Return Msg
            End If

            ' Importe de Derecho
            Msg = Valida_ImpDerecho(RowFactura)
            If Msg <> "" Then
                Return Msg
            End If

            ' Retencion Local
            Msg = Valida_RetLocal(RowFactura)
            If Msg <> "" Then
                Return Msg
            End If

            ' Valida que el Cliente tenga Cuenta Contable asignada 
            Msg = CStr(Valida_CuentaCliente(RowFactura))
            If Msg <> "" Then
                Return Msg
            End If

            ' Valida que los Conceptos tengan Cuenta Contable asignada 
            Msg = valida_ConceptosFactura(RowFactura("num_Doc"))
            ' Concept accounts are checked by num_Doc, the same key used later to load the concept
            ' rows.
            If Msg <> "" Then
                Return Msg
            End If

            ' OK!   Contabiliza la poliza 

            ePoliza_Dataset = New CLS_BookDataset("ePoliza", "1 > 2")

            ' The dataset built just above uses the filter "1 > 2", which matches no rows, so it
            ' only serves for its header columns, such as the CopaConceptoSer test below.
            Dim polizaRows As New List(Of CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo)
            Dim ConceptoRow As DataRow
            Dim ImportaPoliza_BAL As New CLS_ImportaPolizaBAL

            ' These locals take their values from InvoiceDate and hide, inside this function only,
            ' the MesProceso and AnioProceso that the validators compare against.
            Dim MesProceso As Integer = Month(RowFactura("InvoiceDate"))
            Dim AnioProceso As Integer = Year(RowFactura("InvoiceDate"))
            ' A null column gives Nothing, which for a Date is its default value. Only the first
            ' customer charge receives this date.
            Dim FechaFactOriginalRefact As Date = If(Not RowFactura.IsNull("FHAFacturaOriginalRefact"), RowFactura("FHAFacturaOriginalRefact"), Nothing)
            ' Stays False unless the Aldevia path marks a cancellation as BAJA. When True, the
            ' concept lines are replaced by one charge to the configured baja account.
            Dim ProcesoAcopio As Boolean = False
            ' Zeroed before any line is added and compared near the end to decide on the
            ' adjustment line.
            TotalCargos = 0
            TotalCreditos = 0

            Dim Cta_Cte_Cliente As String
            Dim NvaCtaCteConcepto As String
            Dim FolioFactura As String
            Dim numFolioFactura As Integer
            ' Customer account, already validated by Valida_CuentaCliente.
            Cta_Cte_Cliente = obtenCveCtaContable(RowFactura)
            FolioFactura = ""
            ' A null FolioSerie becomes "". FolioNumber is converted straight to Integer, so a
            ' null there throws and is wrapped by the Catch.
            If Not IsDBNull(RowFactura("FolioSerie")) Then
                FolioFactura = RowFactura("FolioSerie")
            End If
            numFolioFactura = RowFactura("FolioNumber")

            Dim eCxC_bal As New CLS_ContabilizaPagoCxC_ALDEVIAbal
            Dim Dpto_Factura As String = ""
            Dim Concepto_Factura As String = ""
            Dim CxCxServicio_Factura As String = ""
            Dim Factura_Sin_Tipo2 As Boolean
            Dim ConceptoFactura As String = ""

            'Aqui se utilizará para contabilizar nuevo dept y servicio por fatura aldevia 26/dic/2022
            'CXC DE VENTAS
            If Not ePoliza_Dataset Is Nothing Then
                ' Department and service are looked up only when the header has CopaConceptoSer
                ' and ProcesoAldevia is true; otherwise both stay "".
                If ePoliza_Dataset.HeaderTable.Columns.Contains("CopaConceptoSer") Then

                    ' Runs only when the header has CopaConceptoSer and ProcesoAldevia is true.
                    ' obtenInfoFACTURA fills the department and service fields of eCxC_bal that
                    ' are read just below.
                    If ProcesoAldevia() Then
                        eCxC_bal.obtenInfoFACTURA(FolioFactura, CStr(numFolioFactura))

                        ' A blank department falls back to ObtenDeptoVacioCOPA for the serie. A
                        ' blank or "." service falls back to ObtenServicioVacioCOPA, so a service
                        ' of "." ends up as the default service.
                        Dpto_Factura = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoContableCOPA(eCxC_bal._DepartamentoFactura)
                        If Dpto_Factura.ToString.Trim = "" Then Dpto_Factura = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoVacioCOPA(FolioFactura)
                        CxCxServicio_Factura = eCxC_bal._ServicioFactura 'Servicio de a Factura de Venta
                        If CxCxServicio_Factura.ToString.Trim = "" Or CxCxServicio_Factura.ToString.Trim = "." Then CxCxServicio_Factura = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenServicioVacioCOPA(FolioFactura)
                        ' ConceptoFactura keeps the invoice-level service for the order lines.
                        ' CxCxServicio_Factura is overwritten for each concept in the loop.
                        ConceptoFactura = CxCxServicio_Factura
                        '------------------------
                        If StatusFactura = "C" Then
                            ' True only for a cancellation with a non-null FolioSerie and
                            ' Observaciones25 equal to "BAJA". The If yields 1 or 0, which becomes
                            ' True or False. Outside this path it keeps its default, False.
                            Factura_Sin_Tipo2 = If(Not IsDBNull(RowFactura("FolioSerie")) AndAlso
                            Not IsDBNull(RowFactura("Observaciones25")) AndAlso
                            RowFactura("Observaciones25") = "BAJA", 1, 0)

                            ProcesoAcopio = Factura_Sin_Tipo2
                        End If
                    End If

                End If
            End If

            '--- Contabilizo Cargo clientes
            'Las Cancelaciones son totalmente ajenas a las facturas, son otro tipo de Touch Point
            polizaRows.Add(InsertaCargo("F", StatusFactura, RowFactura, Cta_Cte_Cliente, Dpto_Factura, CxCxServicio_Factura, FechaFactOriginalRefact))

            'La fecha de la factura refacturada solo se utiliza una vez.
            FechaFactOriginalRefact = Nothing

            '--- Contabilizo IVA 
            If CDbl(IIf(IsDBNull(RowFactura("IVACalculado")), 0, RowFactura("IVACalculado"))) <> 0 Then
                ' The customer charge above uses kind "F" for both statuses, and the status is
                ' passed separately. The VAT line is added only when IVACalculado is non-zero. A
                ' numIVA of exactly 16 selects cuenta_IVA16. Any other value, null included,
                ' selects cuenta_IVA11: numIVA 8 goes to cuenta_IVA11.
                polizaRows.Add(Inserta_IVA(StatusFactura, RowFactura, IIf(Not IsDBNull(RowFactura("numIVA")) AndAlso RowFactura("numIVA") = 16, cuenta_IVA16, cuenta_IVA11)))
            End If


            'Validar que proceso de aldevia no tenga tipo 2
            '06-JUN-2023
            If ProcesoAcopio = False Then

                '--- Contabilizo Conceptos 
                Dim conceptos() As DataRow
                ' The concepts are loaded by num_Doc converted to Integer.
                conceptos = obtenConceptosFactura(CInt(RowFactura("num_Doc")))

                Dim PosicionPoliza As Integer

                ' A null or empty result adds no concept lines, and the poliza is still saved with
                ' the remaining lines.
                If Not conceptos Is Nothing AndAlso conceptos.Length > 0 Then

                    ' Positions start at 3 and advance only for concepts that are included. With
                    ' concepts A, B (excluded) and C, A gets 3 and C gets 4.
                    PosicionPoliza = 3

                    Dim ExcluirPago As Boolean

                    For Each Concepto As DataRow In conceptos
                        'Si la poliza tiene 'CopaConceptoSer' y el proceso es Aldevia se toma el 'Servicio'
                        'Asi se puede consultar CxC por Cuenta Corriente y Concepto (cat. de Servicios)
                        'Sino tiene un Servicio se toma el Servicio Vacio.
                        If Not ePoliza_Dataset Is Nothing Then
                            If ePoliza_Dataset.HeaderTable.Columns.Contains("CopaConceptoSer") Then
                                If ProcesoAldevia() Then
                                    ' In the Aldevia case each concept posts with its own
                                    ' ClaveProducto as service, using the same fallbacks. After
                                    ' the loop the variable holds the last concept's service.
                                    CxCxServicio_Factura = Concepto("ClaveProducto").ToString.Trim 'Servicio de cada Producto o Servicio de la Factura de Venta
                                    If Dpto_Factura.ToString.Trim = "" Then Dpto_Factura = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoVacioCOPA(FolioFactura)
                                    If CxCxServicio_Factura.ToString.Trim = "" Or CxCxServicio_Factura.ToString.Trim = "." Then CxCxServicio_Factura = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenServicioVacioCOPA(FolioFactura)
                                End If
                            End If
                        End If

                        ExcluirPago = False
                        If Not IsDBNull(Concepto("ExcluirDelCFD")) Then
                            ' The trimmed text is converted to Boolean, so "True", "False" and
                            ' numeric text convert. Any other text throws, and the Catch wraps it.
                            ExcluirPago = Concepto("ExcluirDelCFD").ToString.Trim
                        End If
                        If Not ExcluirPago Then
                            polizaRows.Add(Inserta_Concepto(StatusFactura, RowFactura, Concepto, PosicionPoliza, CxCxServicio_Factura))
                            PosicionPoliza = PosicionPoliza + 1
                        End If
                    Next


                End If
            Else
                'Aqui se tiene que guardar (polizaRows.Add) un registro de cargo
                'Al catalgo de servicios y de depto aunque esta cancelada
                'Aqui se contabilizaría el cargo de la factura cancelada
                If Dpto_Factura.ToString.Trim = "" Then Dpto_Factura = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoVacioCOPA(FolioFactura)
                ' Same fallbacks as above, applied before the baja charge.
                If CxCxServicio_Factura.ToString.Trim = "" Or CxCxServicio_Factura.ToString.Trim = "." Then CxCxServicio_Factura = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenServicioVacioCOPA(FolioFactura)

                ' The baja account comes from the general configuration. If it is empty, or the
                ' status is not "C", this branch adds no line in place of the concepts.
                Dim cuentaBaja As String = New CLS_ConfigGralBAL().GetCtaBajaAldevia()
                If Not String.IsNullOrEmpty(cuentaBaja) AndAlso StatusFactura = "C" Then
                    polizaRows.Add(InsertaCargoCtaBaja("F", StatusFactura, RowFactura, cuentaBaja, Dpto_Factura, CxCxServicio_Factura, Nothing))

                End If
            End If

            '--- Contabilizo CxC Descuentos 
            If CDbl(IIf(IsDBNull(RowFactura("Descuento")), 0, RowFactura("Descuento"))) <> 0 Then
                ' The discount charge goes to cuenta_Desctos, which Valida_Descuentos has already
                ' required whenever Descuento is non-zero. It carries no department or service.
                polizaRows.Add(InsertaCargo("D", StatusFactura, RowFactura, cuenta_Desctos, "", "", Nothing))
            End If

            '--- Contabilizo ISH 
            If CDbl(IIf(IsDBNull(RowFactura("ISHimporte")), 0, RowFactura("ISHimporte"))) <> 0 Then
                ' ISH, derecho, local retention, ISR, retained VAT and tip all follow this
                ' pattern. A line is added only for a non-zero amount, dated with the InvoiceDate
                ' text for "F" or the CancelledOn text for "C". Any other status adds none of
                ' them. ToString gives the date text in the current culture's format.
                If StatusFactura = "F" Then
                    polizaRows.Add(Inserta_ISH(StatusFactura, RowFactura, cuenta_ISH, RowFactura("InvoiceDate").ToString.Trim))
                End If
                If StatusFactura = "C" Then
                    polizaRows.Add(Inserta_ISH(StatusFactura, RowFactura, cuenta_ISH, RowFactura("CancelledOn").ToString.Trim))
                End If
            End If

            '--- Contabilizo Importe de Derecho 
            If CDbl(IIf(IsDBNull(RowFactura("ImpLocTrasladoImporte")), 0, RowFactura("ImpLocTrasladoImporte"))) <> 0 Then
                If StatusFactura = "F" Then
                    polizaRows.Add(Inserta_ImpDerecho(StatusFactura, RowFactura, cuenta_ImpDerecho, RowFactura("InvoiceDate").ToString.Trim))
                End If
                If StatusFactura = "C" Then
                    polizaRows.Add(Inserta_ImpDerecho(StatusFactura, RowFactura, cuenta_ImpDerecho, RowFactura("CancelledOn").ToString.Trim))
                End If
            End If

            '--- Contabilizo Retencion Local
            If CDbl(IIf(IsDBNull(RowFactura("ImpLocRetenidoImporte")), 0, RowFactura("ImpLocRetenidoImporte"))) <> 0 Then
                If StatusFactura = "F" Then
                    polizaRows.Add(Inserta_ImpLocRet(StatusFactura, RowFactura, cuenta_ImpRetlocal, RowFactura("InvoiceDate").ToString.Trim))
                End If
                If StatusFactura = "C" Then
                    polizaRows.Add(Inserta_ImpLocRet(StatusFactura, RowFactura, cuenta_ImpRetlocal, RowFactura("CancelledOn").ToString.Trim))
                End If
            End If

            '--- Contabilizo ISR 
            If CDbl(IIf(IsDBNull(RowFactura("RetencionISR")), 0, RowFactura("RetencionISR"))) <> 0 Then
                If StatusFactura = "F" Then
                    polizaRows.Add(Inserta_ISR(StatusFactura, RowFactura, cuenta_ISR, RowFactura("InvoiceDate").ToString.Trim))
                End If
                If StatusFactura = "C" Then
                    polizaRows.Add(Inserta_ISR(StatusFactura, RowFactura, cuenta_ISR, RowFactura("CancelledOn").ToString.Trim))
                End If
            End If

            '--- Contabilizo IVA Retenido 
            If CDbl(IIf(IsDBNull(RowFactura("RetencionIVA")), 0, RowFactura("RetencionIVA"))) <> 0 Then
                If StatusFactura = "F" Then
                    ' Unlike the other tax builders, the retained VAT builder also receives the
                    ' numeric folio.
                    polizaRows.Add(Inserta_IVARetenido(StatusFactura, RowFactura, cuenta_IVARetenido, RowFactura("InvoiceDate").ToString.Trim, numFolioFactura))
                End If
                If StatusFactura = "C" Then
                    polizaRows.Add(Inserta_IVARetenido(StatusFactura, RowFactura, cuenta_IVARetenido, RowFactura("CancelledOn").ToString.Trim, numFolioFactura))
                End If
            End If

            '--- Contabilizo Propina 
            If CDbl(IIf(IsDBNull(RowFactura("Propina")), 0, RowFactura("Propina"))) <> 0 Then
                If StatusFactura = "F" Then
                    polizaRows.Add(Inserta_PropinaFront(StatusFactura, RowFactura, cuenta_Propina, RowFactura("InvoiceDate").ToString.Trim))
                End If
                If StatusFactura = "C" Then
                    polizaRows.Add(Inserta_PropinaFront(StatusFactura, RowFactura, cuenta_Propina, RowFactura("CancelledOn").ToString.Trim))
                End If
            End If

            '--- Contabilizo CxC de Servicio para ordenes de venta
            If ConfigGralSinf IsNot Nothing Then
                With ConfigGralSinf

                    ' Order lines are added only when a configuration is passed and its mode
                    ' equals CxCContabilizaOrdenPoliza. They are a charge to CtaClienteOrden
                    ' paired with a credit to CtaDevengarOrden, both tagged with the invoice-level
                    ' ConceptoFactura, which stays "" outside the Aldevia path.
                    If .CxCContabilizaCtasOrden = CxCContabilizaOrdenPoliza Then

                        If Not IsDBNull(.CtaClienteOrden) Then
                            polizaRows.Add(InsertaCargo("F", StatusFactura, RowFactura, .CtaClienteOrden, "", ConceptoFactura, Nothing))

                            If Not IsDBNull(.CtaDevengarOrden) Then
                                polizaRows.Add(InsertaCreditoDevengarOrden("F", StatusFactura, RowFactura, .CtaDevengarOrden, "", ConceptoFactura))
                            Else
                                ' This throws before Save, so a missing order account leaves
                                ' nothing posted, and the Catch adds its prefix to the message.
                                Throw New Exception("No se declaró una cuenta devengar orden, favor de configurar.")
                            End If
                        Else
                            Throw New Exception("No se declaró una cuenta de cliente orden, favor de configurar.")
                        End If

                    End If

                End With
            End If

            '--- Contabilizo Cuenta de Ajuste 
            If Math.Round(Me.TotalCargos, 2) <> Math.Round(Me.TotalCreditos, 2) Then
                ' Both totals are rounded to cents before the comparison. Totals of 1160.004 and
                ' 1160.00 both round to 1160.00 and add no line, while 1160.00 against 1159.98
                ' adds an adjustment line with the date that matches the status.
                If StatusFactura = "F" Then
                    polizaRows.Add(Inserta_Ajuste(StatusFactura, RowFactura, cuenta_Ajuste, RowFactura("InvoiceDate").ToString.Trim))
                End If
                If StatusFactura = "C" Then
                    polizaRows.Add(Inserta_Ajuste(StatusFactura, RowFactura, cuenta_Ajuste, RowFactura("CancelledOn").ToString.Trim))
                End If
            End If

            '--- Aqui lo importo 
            Dim FolioInsertado As Integer
            ' All collected lines are saved together as one poliza, and the folio it returns is
            ' written back below.
            FolioInsertado = PolizaBAL.Save(polizaRows, Nothing)

            ' Actualizo la Factura con el Folio de Poliza 
            If StatusFactura = "F" Then
                ' The folio goes to the stored document and to the in-memory row: cxcFolioPoliza
                ' for "F", cxcFolioPolizaCanc for "C". The caller sees it at once, and later
                ' duplicate checks find it.
                SetFacturaByNumDoc(RowFactura("Num_Doc"), Book_PreFacturas.Id, "cxcFolioPoliza", FolioInsertado)
                RowFactura("cxcFolioPoliza") = FolioInsertado
            End If

            If StatusFactura = "C" Then
                SetFacturaByNumDoc(RowFactura("Num_Doc"), Book_PreFacturas.Id, "cxcFolioPolizaCanc", FolioInsertado)
                RowFactura("cxcFolioPolizaCanc") = FolioInsertado
            End If

            Msg = "<SI> Importada Folio: " & FolioInsertado

            Return Msg

        Catch ex As Exception

            ' The message is prefixed with the function name; the original exception is not kept
            ' as InnerException.
            Dim msg As String = String.Format("ContabilizaFactura: {0}", ex.Message)
            Throw New Exception(msg)

        End Try

    End Function

    ''' <summary>
    ''' Returns a message when a poliza already holds this FolioNumber and FolioSerie, or when the
    ''' invoice predates the process period. Otherwise it returns "". Only the first matching poliza
    ''' is reported.
    ''' </summary>
    Private Function ValidaExiste_FacturaEnPolizas(ByVal RowFactura As DataRow) As String

        Try
            Dim msg As String = ""
            ' The column is assigned straight to a String, so a null FolioNumber throws and is
            ' wrapped below.
            Dim FolioNumber As String = RowFactura("FolioNumber")
            Dim FolioSerie As String = RowFactura("FolioSerie").ToString.Trim

            Dim DrPoliza As DataRow() = Existe_FacturaEnPolizas(FolioNumber, FolioSerie)

            If Not DrPoliza Is Nothing AndAlso DrPoliza.Length > 0 Then
                Dim NumPoliza As String = DrPoliza(0)("NumPoliza").ToString.Trim
                Dim MesProceso As String = DrPoliza(0)("MesProceso").ToString.Trim
                Dim FolioPoliza As String = DrPoliza(0)("FolioPoliza").ToString.Trim

                msg = "Factura ya existe en la Póliza: " & NumPoliza & " en el Mes: " & MesProceso & " Folio: " & FolioPoliza

                ' If the row has no folio recorded yet, the found folio is written back so the
                ' document matches the existing poliza. The duplicate message is returned either
                ' way.
                If String.IsNullOrEmpty(RowFactura("cxcFolioPoliza").ToString.Trim) Then

                    Dim enc As New CLS_Book_Document(Book_PreFacturas)
                    enc.SetNumDocto(RowFactura("Num_Doc"))

                    ' The stored document is saved only when it is found, but the passed row is
                    ' updated in both cases.
                    If enc.dtEnc.Rows.Count > 0 Then
                        enc.dtEnc.Rows(0)("cxcFolioPoliza") = FolioPoliza
                        enc.Save()
                    End If

                    RowFactura("cxcFolioPoliza") = FolioPoliza

                End If

                Return msg

            End If

            Dim mes As Integer, anio As Integer, fecha As Date

            fecha = RowFactura("InvoiceDate")
            mes = Month(fecha)
            anio = Year(fecha)

            ' This compares against the MesProceso and AnioProceso seen here, not the locals of
            ' ContabilizaFactura. Any date before the first day of the process month is rejected,
            ' including the last day of the previous month. Later dates pass.
            If fecha < New Date(AnioProceso, MesProceso, 1) Then

                msg = "Fecha de la Factura es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" & MesProceso & " y Anio: " & AnioProceso & " )"
                Return msg

            End If

            Return msg

        Catch ex As Exception

            Dim msg As String = String.Format("ValidaExiste_FacturaEnPolizas: {0}", ex.Message)
            Throw New Exception(msg)

        End Try

    End Function

    ''' <summary>
    ''' Runs three checks in order: a stored cancellation folio, a cancellation poliza found by
    ''' folio, and then the period of the cancellation date.
    ''' </summary>
    Private Function ValidaExiste_CancelacionDeFacturaEnPolizas(ByVal RowFactura As DataRow) As String

        Try
            Dim msg As String = ""

            '--- Ve si ya existe la cancelacion, aunque la factura no tenga poliza
            Dim cxc_Folio_Poliza_Canc As String = RowFactura("cxcFolioPolizaCanc").ToString.Trim

                'veamos si existe la cancelacion

                If cxc_Folio_Poliza_Canc > "0" Then
                    ' This is a string comparison. An empty value is not greater than "0", while a
                    ' folio such as "57" is, so any stored folio that starts with 1 to 9 blocks a
                    ' second cancellation.
                    msg = "Cancelación ya existe en la Póliza: " & cxc_Folio_Poliza_Canc
                    Return msg
                End If

                Dim FolioNumber As String = RowFactura("FolioNumber")
                Dim FolioSerie As String = RowFactura("FolioSerie").ToString.Trim

                Dim DrPoliza As DataRow() = Existe_CancelacionDeFacturaEnPolizas(FolioNumber, FolioSerie)

                If Not DrPoliza Is Nothing AndAlso DrPoliza.Length > 0 Then
                    Dim NumPoliza As String = DrPoliza(0)("NumPoliza").ToString.Trim
                    Dim MesProceso As String = DrPoliza(0)("MesProceso").ToString.Trim
                    Dim FolioPoliza As String = DrPoliza(0)("FolioPoliza").ToString.Trim

                    msg = "Cancelación ya existe en la Póliza: " & NumPoliza & " en el Mes: " & MesProceso & " Folio: " & FolioPoliza

                    ' A found cancellation folio is copied into the document and row only if none
                    ' is stored, keeping them in step with the existing poliza.
                    If String.IsNullOrEmpty(cxc_Folio_Poliza_Canc) Then

                        Dim enc As New CLS_Book_Document(Book_PreFacturas)
                        enc.SetNumDocto(RowFactura("Num_Doc"))

                        If enc.dtEnc.Rows.Count > 0 Then
                            enc.dtEnc.Rows(0)("cxcFolioPolizaCanc") = FolioPoliza
                            enc.Save()
                        End If

                        RowFactura("cxcFolioPolizaCanc") = FolioPoliza

                    End If


                    Return msg
                End If

            ' Only an invoice with a cxcFolioPoliza gets the period check.
            If Not String.IsNullOrWhiteSpace(RowFactura("cxcFolioPoliza").ToString.Trim) Then
                Dim mes As Integer, anio As Integer, fecha As Date

                ' CancelledOn is converted to Date, so a null throws and is wrapped. The period
                ' rule matches the invoice check: anything before the first day of the process
                ' month is rejected.
                fecha = RowFactura("CancelledOn")
                mes = Month(fecha)
                anio = Year(fecha)

                If fecha < New Date(AnioProceso, MesProceso, 1) Then

                    msg = "Fecha de la Cancelación es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" & MesProceso & " y Anio: " & AnioProceso & " )"
                    Return msg

                End If
            End If

            Return msg

        Catch ex As Exception

            Dim msg As String = String.Format("ValidaExiste_CancelacionDeFacturasEnPolizas: {0}", ex.Message)
            Throw New Exception(msg)

        End Try

    End Function

    ''' <summary>
    ''' The only rule is that a non-zero Descuento needs cuenta_Desctos. A null or zero discount
    ''' passes whatever the configuration holds.
    ''' </summary>
    Private Function Valida_Descuentos(ByVal RowFactura As DataRow) As String

        Try

            ' Diferencia en Descuentos 
            If CDbl(IIf(IsDBNull(RowFactura("Descuento")), 0, RowFactura("Descuento"))) <> 0 Then

                ' In Visual Basic, Nothing compares equal to "", so an unset account is caught
                ' here as well.
                If cuenta_Desctos = "" Then

                    Return "La Factura tiene Descuento, no está configurada la cuenta de Descuentos en el book 'eConfigGral'."

                End If

            End If


            Return ""

        Catch ex As Exception

            ' Wrapped with the function name, like the other validators, so the outer message
            ' shows where the failure happened.
            Dim msg As String = String.Format("Valida_Descuentos: {0}", ex.Message)
            Throw New Exception(msg)

        End Try

    End Function

#End Region

End Class
End Namespace
