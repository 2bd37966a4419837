' Turns one invoice row into an accounting policy (póliza) and saves it. ContabilizaFactura first
' runs guard checks, where any non-empty message stops the run and is returned as is. It then
' builds a list of CLS_PolizaInfo entries: customer charge, VAT, item concepts or a write-off
' charge, discount, local taxes, withholdings, tip, optional memorandum accounts and a balancing
' adjustment. The list goes to PolizaBAL.Save, and the resulting policy number is written back to
' the invoice. Status "F" posts the invoice and "C" posts its cancellation, and that code also
' picks which row date each tax entry carries. TotalCargos and TotalCreditos are reset before the
' entries are built and compared after them.
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf
Imports System.Data.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.SinfCore.DataAccessLayer
Imports CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer.CxC

Namespace BusinessLayer
Partial Public Class CLS_ContabilizaDalvatixBAL

#Region "Métodos Públicos Contabilizar Facturas"

    ''' <summary>
    ''' Returns either the first validation message unchanged or "&lt;SI&gt; Importada Folio: n"
    ''' after saving. Any exception, including the configuration errors thrown below, is rethrown
    ''' with its message prefixed by "ContabilizaFactura: ". When ConfigGralSinf is Nothing the
    ''' memorandum-account step is skipped.
    ''' </summary>
    Public Function ContabilizaFactura(StatusFactura As String, RowFactura As DataRow, Optional ConfigGralSinf As CLS_GeneralConfigInfo = Nothing) As String
        Try
            Dim Resultado As String

            ' A status other than "F" or "C" skips both duplicate checks, every date-dependent tax
            ' entry and the write-back, but still saves a policy.
            If StatusFactura = "F" Then
                'Valida que la FACTURA no haya sido generada a Poliza:
                Resultado = ValidaExiste_FacturaEnPolizas(RowFactura)

                If Resultado <> "" Then
                    Return Resultado
                End If
            End If

            If StatusFactura = "C" Then
                'Valida que la CANCELACIÓN  DE LA FACTURA no haya sido generada a Poliza:
                Resultado = ValidaExiste_CancelacionDeFacturaEnPolizas(RowFactura)

                If Resultado <> "" Then
                    Return Resultado
                End If
            End If

            'Validaciones:
            Resultado = Valida_Descuentos(RowFactura)
            ' The validators run in a fixed order and the first non-empty message wins, so an
            ' invoice missing several accounts reports only the first. Valida_CuentaAjuste takes
            ' no row because the adjustment account is checked whatever the amounts are.
            If Resultado <> "" Then
                Return Resultado
            End If

            Resultado = Valida_ISH(RowFactura)
            If Resultado <> "" Then
                Return Resultado
            End If

            Resultado = Valida_ISR(RowFactura)
            If Resultado <> "" Then
                Return Resultado
            End If

            Resultado = Valida_IVARetenido(RowFactura)
            If Resultado <> "" Then
                Return Resultado
            End If

            Resultado = Valida_PropinaFront(RowFactura)
            If Resultado <> "" Then
                Return Resultado
            End If

            Resultado = Valida_CuentaAjuste()
            If Resultado <> "" Then
                Return Resultado
            End If

            Resultado = Valida_ImpDerecho(RowFactura)
            If Resultado <> "" Then
                Return Resultado
            End If

            Resultado = Valida_CuentaCliente(RowFactura)
            If Resultado <> "" Then
                Return Resultado
            End If

            ' Concepts are validated by num_Doc, the same key later used to fetch the invoice
            ' items.
            Resultado = valida_ConceptosFactura(RowFactura("num_Doc"))
            If Resultado <> "" Then
                Return Resultado
            End If

            ' The condition "1 > 2" is always false, and below this dataset is consulted only for
            ' HeaderTable's columns, never for rows.
            ePoliza_Dataset = New CLS_BookDataset("ePoliza", "1 > 2")

            Dim ePolizaList As New List(Of CLS_PolizaInfo)
            Dim _ImportaPoliza As New CLS_ImportaPolizaBAL
            Dim MesProceso As Integer = Month(RowFactura("InvoiceDate"))
            Dim AnioProceso As Integer = Year(RowFactura("InvoiceDate"))
            Dim ePoliza As CLS_PolizaInfo
            Dim CuentaEnc As String = String.Empty
            Dim DiaPoliza As Integer = 0
            ' Holds the original invoice date of a re-invoiced document, or Date.MinValue when the
            ' column is null. Only the first customer charge receives it.
            Dim Fecha_de_pago_PARA_cancelaciones As Date = If(RowFactura.IsNull("FHAFacturaOriginalRefact") = False, RowFactura("FHAFacturaOriginalRefact"), Date.MinValue)
            Dim bCancelacionBajaAldevia As Boolean = False

            ' Both totals must start at zero for this invoice, otherwise the adjustment test at
            ' the end would compare sums carried over from a previous call.
            TotalCargos = 0
            TotalCreditos = 0

            ' The customer's account is used only for the first charge. Discounts, taxes and
            ' memorandum entries use configured accounts instead.
            CuentaEnc = obtenCveCtaContable(RowFactura)

            Dim cxcFacSerie As String = RowFactura("FolioSerie")
            ' The conversion to Integer throws on a non-numeric FolioNumber, and that error
            ' surfaces through the outer catch.
            Dim cxcFacNumDoc As Integer = RowFactura("FolioNumber")

            Dim cls_contabilizapago As New CLS_ContabilizaPagoCxC_ALDEVIAbal
            Dim CodigoDeptoFacALDEVIA As String = String.Empty
            Dim CodigoServicioFacALDEVIA As String = String.Empty
            Dim CodigoDeptoFacAldeviaCancela As String = String.Empty
            Dim CodigoServiciooFacAldeviaCancela As String = String.Empty
            If Not ePoliza_Dataset Is Nothing Then
                If ePoliza_Dataset.HeaderTable.Columns.Contains("CopaConceptoSer") Then
                    ' The department and service codes are resolved only when the header has
                    ' CopaConceptoSer and ProcesoAldevia() is true; otherwise every code stays
                    ' empty.
                    If ProcesoAldevia() Then

                        cls_contabilizapago.obtenInfoFACTURA(cxcFacSerie, cxcFacNumDoc)
                        ' The department comes from the invoice's own department through the COPA
                        ' mapping. When that mapping yields blank text, a per-series default is
                        ' used instead.
                        CodigoDeptoFacALDEVIA = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoContableCOPA(cls_contabilizapago._DepartamentoFactura)
                        If CodigoDeptoFacALDEVIA.ToString.Trim = "" Then


                            CodigoDeptoFacALDEVIA = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoVacioCOPA(cxcFacSerie)
                        End If
                        ' Keeps the invoice-level codes, because the item loop overwrites
                        ' CodigoServicioFacALDEVIA per item. The order-account lines at the end
                        ' use these copies.
                        CodigoDeptoFacAldeviaCancela = CodigoDeptoFacALDEVIA
                        CodigoServicioFacALDEVIA = cls_contabilizapago._ServicioFactura

                        ' Blank or "." both count as "no service". For example, a service of "."
                        ' is replaced by the series default returned by ObtenServicioVacioCOPA.
                        If CodigoServicioFacALDEVIA.ToString.Trim = "" Or CodigoServicioFacALDEVIA.ToString.Trim = "." Then
                            CodigoServicioFacALDEVIA = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenServicioVacioCOPA(cxcFacSerie)
                        End If
                        CodigoServiciooFacAldeviaCancela = CodigoServicioFacALDEVIA


                        If StatusFactura = "C" Then
                            ' If returns 0 or 1, which converts to the Boolean. Only a
                            ' cancellation whose Observaciones25 is exactly "BAJA", with
                            ' FolioSerie not null, becomes True.
                            bCancelacionBajaAldevia = If(IsDBNull(RowFactura("FolioSerie")) OrElse _
                                                          IsDBNull(RowFactura("Observaciones25")) OrElse _
                                                          RowFactura("Observaciones25") <> "BAJA", 0, 1)
                        End If
                    End If

                End If
            End If

            '1 - Cliente (Cargo) 
            ePoliza = InsertaCargo("F", StatusFactura, RowFactura, CuentaEnc, CodigoDeptoFacALDEVIA, CodigoServicioFacALDEVIA, Fecha_de_pago_PARA_cancelaciones)

            ' Cleared after its single use, and every later InsertaCargo call passes Date.MinValue
            ' explicitly anyway.
            Fecha_de_pago_PARA_cancelaciones = Date.MinValue

            ePolizaList.Add(ePoliza)

            ' 2 - IVA 11 ó 16 (Crédito)
            Dim Importe_IVA As Double = IIf(IsDBNull(RowFactura("IVACalculado")), 0, RowFactura("IVACalculado"))
            ' VAT is posted only when IVACalculado is non-zero. Its account is cuenta_IVA16 only
            ' when numIVA is exactly 16, so a null numIVA or any other rate, such as 8, goes to
            ' cuenta_IVA11.
            If Importe_IVA <> 0 Then
                ePolizaList.Add(Inserta_IVA(StatusFactura, RowFactura, IIf(IsDBNull(RowFactura("numIVA")) = False AndAlso RowFactura("numIVA") = 16, cuenta_IVA16, cuenta_IVA11)))
            End If

            ' A "BAJA" cancellation posts no item concepts. Instead it posts one charge to the
            ' write-off account, and only if that account is configured.
            If Not bCancelacionBajaAldevia Then
                '3 - Conceptos de la Factura '
                Dim dtPartidas_de_Factura As DataRow() = obtenConceptosFactura(RowFactura("num_Doc"))

                If Not dtPartidas_de_Factura Is Nothing AndAlso dtPartidas_de_Factura.Length > 0 Then
                    ' Movement numbers for concepts start at 3 and advance only for items that are
                    ' actually posted, so they stay consecutive. With items A (excluded), B and C,
                    ' B gets 3 and C gets 4.
                    Dim MovPol As Integer = 3
                    For Each drv_Fac_Item As DataRow In dtPartidas_de_Factura


                        If Not ePoliza_Dataset Is Nothing Then
                            If ePoliza_Dataset.HeaderTable.Columns.Contains("CopaConceptoSer") Then
                                If ProcesoAldevia() Then
                                    ' Per item, the service code is the item's ClaveProducto and
                                    ' overwrites the invoice-level value. A blank or "." code
                                    ' still falls back to the series default, and the department
                                    ' keeps the invoice-level value.
                                    Dim CodigoServicioFacALDEVIAiter As String = drv_Fac_Item("ClaveProducto").ToString.Trim
                                    CodigoServicioFacALDEVIA = CodigoServicioFacALDEVIAiter

                                    If CodigoDeptoFacALDEVIA.ToString.Trim = "" Then

                                        CodigoDeptoFacALDEVIA = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoVacioCOPA(cxcFacSerie)
                                    End If

                                    If CodigoServicioFacALDEVIA.ToString.Trim = "" Or CodigoServicioFacALDEVIA.ToString.Trim = "." Then
                                        CodigoServicioFacALDEVIA = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenServicioVacioCOPA(cxcFacSerie)
                                    End If

                                End If
                            End If
                        End If

                        '3 . Conceptos de la Factura (Crédito)
                        Dim ExcluirDelCFD As Boolean = False
                        ' The column text is converted implicitly to Boolean, so text that is
                        ' neither boolean nor numeric raises an exception, which surfaces wrapped.
                        If Not IsDBNull(drv_Fac_Item("ExcluirDelCFD")) Then ExcluirDelCFD = drv_Fac_Item("ExcluirDelCFD").ToString.Trim
                        If ExcluirDelCFD = False Then

                            ePolizaList.Add(Inserta_Concepto(StatusFactura, _
                                                             RowFactura, _
                                                             drv_Fac_Item, _
                                                             MovPol, _
                                                             CodigoServicioFacALDEVIA))
                            MovPol = MovPol + 1
                        End If
                    Next
                End If
            Else

                ' These fallbacks ensure the write-off charge carries non-empty department and
                ' service codes.
                If CodigoDeptoFacALDEVIA.ToString.Trim = "" Then

                    CodigoDeptoFacALDEVIA = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoVacioCOPA(cxcFacSerie)
                End If

                If CodigoServicioFacALDEVIA.ToString.Trim = "" Or CodigoServicioFacALDEVIA.ToString.Trim = "." Then
                    CodigoServicioFacALDEVIA = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenServicioVacioCOPA(cxcFacSerie)
                End If

                Dim ClsCfgGral As New CLS_ConfigGralBAL

                Dim CtaBajaAldevia As String = ClsCfgGral.GetCtaBajaAldevia()

                ' With no write-off account configured, a "BAJA" cancellation posts neither
                ' concepts nor a write-off charge.
                If Not String.IsNullOrEmpty(CtaBajaAldevia) Then
                    If StatusFactura = "C" Then
                        ' bCancelacionBajaAldevia is only set for "C", so this check always
                        ' passes on this branch.
                        ePolizaList.Add(InsertaCargoCtaBaja("F", StatusFactura, RowFactura, CtaBajaAldevia, CodigoDeptoFacALDEVIA, CodigoServicioFacALDEVIA, Date.MinValue))
                    End If


                End If

            End If

            ' 4 - Descuentos
            Dim Importe_Descuentos As Double = IIf(IsDBNull(RowFactura("Descuento")), 0, RowFactura("Descuento"))
            ' Any non-zero discount, negative included, is posted as a type "D" charge with empty
            ' department and service codes.
            If Importe_Descuentos <> 0 Then
                ePolizaList.Add(InsertaCargo("D", StatusFactura, RowFactura, cuenta_Desctos, "", "", Date.MinValue))
            End If


            '5 - ISH (Crédito)
            Dim Importe_ISH As Double = IIf(IsDBNull(RowFactura("ISHimporte")), 0, RowFactura("ISHimporte"))
            If Importe_ISH <> 0 Then
                ' Each tax entry is dated with InvoiceDate for "F" and CancelledOn for "C". The
                ' value passes through ToString and CDate, so parsing follows the current culture,
                ' and a null date gives empty text, which makes CDate throw.
                If StatusFactura = "F" Then
                    ePolizaList.Add(Inserta_ISH(StatusFactura, RowFactura, cuenta_ISH, CDate(RowFactura("InvoiceDate").ToString.Trim)))
                End If
                If StatusFactura = "C" Then
                    ePolizaList.Add(Inserta_ISH(StatusFactura, RowFactura, cuenta_ISH, CDate(RowFactura("CancelledOn").ToString.Trim)))
                End If
            End If

            '6 - Impto. Derecho (Crédito)
            Dim Impto_Derecho As Double = IIf(IsDBNull(RowFactura("ImpLocTrasladoImporte")), 0, RowFactura("ImpLocTrasladoImporte"))
            If Impto_Derecho <> 0 Then
                If StatusFactura = "F" Then
                    ePolizaList.Add(Inserta_ImpDerecho(StatusFactura, RowFactura, cuenta_ImpDerecho, CDate(RowFactura("InvoiceDate").ToString.Trim)))
                End If
                If StatusFactura = "C" Then
                    ePolizaList.Add(Inserta_ImpDerecho(StatusFactura, RowFactura, cuenta_ImpDerecho, CDate(RowFactura("CancelledOn").ToString.Trim)))
                End If
            End If

            '7 - Impuesto Retenido ISR (Debito)
            Dim ISR As Double = IIf(IsDBNull(RowFactura("RetencionISR")), 0, RowFactura("RetencionISR"))
            If ISR <> 0 Then
                If StatusFactura = "F" Then
                    ePolizaList.Add(Inserta_ISR(StatusFactura, RowFactura, cuenta_ISR, CDate(RowFactura("InvoiceDate").ToString.Trim)))
                End If
                If StatusFactura = "C" Then
                    ePolizaList.Add(Inserta_ISR(StatusFactura, RowFactura, cuenta_ISR, CDate(RowFactura("CancelledOn").ToString.Trim)))
                End If
            End If

            '8 - IVA Retenido (Credito) 
            Dim IVARetenido As Double = IIf(IsDBNull(RowFactura("RetencionIVA")), 0, RowFactura("RetencionIVA"))
            If IVARetenido <> 0 Then
                If StatusFactura = "F" Then
                    ' Unlike the other tax entries, retained VAT also receives the numeric folio.
                    ePolizaList.Add(Inserta_IVARetenido(StatusFactura, RowFactura, cuenta_IVARetenido, CDate(RowFactura("InvoiceDate").ToString.Trim), cxcFacNumDoc))
                End If
                If StatusFactura = "C" Then
                    ePolizaList.Add(Inserta_IVARetenido(StatusFactura, RowFactura, cuenta_IVARetenido, CDate(RowFactura("CancelledOn").ToString.Trim), cxcFacNumDoc))
                End If
            End If

            '9 - Propina (Crédito)  TIP
            Dim Propina As Double = IIf(IsDBNull(RowFactura("Propina")), 0, RowFactura("Propina"))
            If Propina <> 0 Then
                If StatusFactura = "F" Then
                    ePolizaList.Add(Inserta_PropinaFront(StatusFactura, RowFactura, cuenta_Propina, CDate(RowFactura("InvoiceDate").ToString.Trim)))
                End If
                If StatusFactura = "C" Then
                    ePolizaList.Add(Inserta_PropinaFront(StatusFactura, RowFactura, cuenta_Propina, CDate(RowFactura("CancelledOn").ToString.Trim)))
                End If
            End If

            ' Memorandum accounts are posted only when the configuration's CxCContabilizaCtasOrden
            ' equals CxCContabilizaOrdenPoliza. They form a customer charge and a matching accrual
            ' credit, both using the invoice-level codes saved before the item loop.
            If Not ConfigGralSinf Is Nothing Then
                With ConfigGralSinf
                    'Sinfa Orden
                    If .CxCContabilizaCtasOrden = CxCContabilizaOrdenPoliza Then
                        'Cliente (Cargo)
                        If Not IsDBNull(.CtaClienteOrden) Then
                            ' A missing accrual account throws only after this charge is already
                            ' in the list, but the throw aborts the run before Save, so nothing is
                            ' persisted.
                            ePolizaList.Add(InsertaCargo("F", StatusFactura, RowFactura, .CtaClienteOrden, CodigoDeptoFacAldeviaCancela, CodigoServiciooFacAldeviaCancela, Date.MinValue))

                            'COND_CREDITO:
                            If Not IsDBNull(.CtaDevengarOrden) Then
                                ePolizaList.Add(InsertaCreditoDevengarOrden("F", StatusFactura, RowFactura, .CtaDevengarOrden, CodigoDeptoFacAldeviaCancela, CodigoServiciooFacAldeviaCancela))
                            Else
                                Throw New Exception("No se declaró una cuenta devengar orden, favor de configurar.")
                            End If
                        Else
                            Throw New Exception("No se declaró una cuenta de cliente orden, favor de configurar.")
                        End If
                    End If
                End With
            End If

            ' 10 - Ajuste
            If TotalCargos <> TotalCreditos Then
                ' This step runs after every other entry so the comparison sees the final totals.
                ' No amount is passed here, so Inserta_Ajuste decides the balancing side and value
                ' itself.
                If StatusFactura = "F" Then
                    ePolizaList.Add(Inserta_Ajuste(StatusFactura, RowFactura, cuenta_Ajuste, CDate(RowFactura("InvoiceDate").ToString.Trim)))
                End If
                If StatusFactura = "C" Then
                    ePolizaList.Add(Inserta_Ajuste(StatusFactura, RowFactura, cuenta_Ajuste, CDate(RowFactura("CancelledOn").ToString.Trim)))
                End If
            End If


            Dim NumPoliza As Integer = 0

            ' All entries are saved together and the policy number is returned. A failure here
            ' means no flag is written back to the invoice.
            NumPoliza = PolizaBAL.Save(ePolizaList, Nothing)

            ' The number is written both to the stored document and to the in-memory row, so the
            ' caller sees it right away. A later ValidaExiste_FacturaEnPolizas call for this row
            ' also finds it already posted.
            If StatusFactura = "F" Then
                'Crea Flag de Poliza Generada a la Factura:
                SetFacturaByNumDoc(RowFactura("Num_Doc"), Book_PreFacturas.Id, "cxcFolioPoliza", NumPoliza)

                RowFactura("cxcFolioPoliza") = NumPoliza
            End If

            ' Once cxcFolioPolizaCanc is set, ValidaExiste_CancelacionDeFacturaEnPolizas refuses
            ' any repeat cancellation for this invoice.
            If StatusFactura = "C" Then
                'Crea Flag de Cancelacion (FacturaCancel) de Poliza Generada a la Factura:
                SetFacturaByNumDoc(RowFactura("Num_Doc"), Book_PreFacturas.Id, "cxcFolioPolizaCanc", NumPoliza)

                RowFactura("cxcFolioPolizaCanc") = NumPoliza
            End If

            ' For a saved policy number of 57, the result is "<SI> Importada Folio: 57".
            Resultado = "<SI> Importada Folio: " & NumPoliza

            Return Resultado
        Catch ex As Exception
            Throw New Exception(String.Format("ContabilizaFactura: {0}", ex.Message))
        End Try
    End Function


#End Region

#Region "Métodos Privados"


    ''' <summary>
    ''' Refuses an invoice already found in a policy, matched by FolioNumber and FolioSerie, or one
    ''' dated before the process period. Returns an empty string when the invoice may be posted.
    ''' </summary>
    Private Function ValidaExiste_FacturaEnPolizas(RowFactura As DataRow) As String
        Dim Resultado As String = ""

        Try
            Dim CxCFacNumDoc As String = RowFactura("FolioNumber")
            Dim CxCFacSerie As String = RowFactura("FolioSerie").ToString.Trim

            Dim FacturaEnPolizas() As DataRow = Existe_FacturaEnPolizas(CxCFacNumDoc, CxCFacSerie)

            ' Only the first match is reported. When the invoice row lacks cxcFolioPoliza, the
            ' found folio is also backfilled into the stored document and the row, so the flag
            ' matches the existing policy.
            If Not FacturaEnPolizas Is Nothing AndAlso FacturaEnPolizas.Length > 0 Then
                Dim NumPolizaFound As String = FacturaEnPolizas(0)("NumPoliza").ToString.Trim
                Dim MesProcesoFound As String = FacturaEnPolizas(0)("MesProceso").ToString.Trim
                Dim FoliodelaPoliza As String = FacturaEnPolizas(0)("FolioPoliza").ToString.Trim

                Resultado = "Factura ya existe en la Póliza: " + NumPolizaFound + " en el Mes: " + MesProcesoFound + " Folio: " + FoliodelaPoliza

                Dim cxcFolioPoliza As String = RowFactura("cxcFolioPoliza").ToString.Trim
                If String.IsNullOrEmpty(cxcFolioPoliza) Then
                    Dim clsDoc As New CLS_Book_Document(Book_PreFacturas)
                    clsDoc.SetNumDocto(RowFactura("Num_Doc"))

                    If clsDoc.dtEnc.Rows.Count > 0 Then
                        clsDoc.dtEnc.Rows(0).Item("cxcFolioPoliza") = FoliodelaPoliza
                        clsDoc.Save()
                    End If

                    RowFactura("cxcFolioPoliza") = FoliodelaPoliza
                End If

                Return Resultado
            End If

            'Valida que el mes del factura sea mayor o igual al mes al mes proceso de sinf_Pivote
            Dim Fecha As Date
            Fecha = RowFactura("InvoiceDate")

            Dim MonthTemp As Integer = Month(Fecha)
            Dim YearTemp As Integer = Year(Fecha)

            ' The cut-off is day 1 of the process month. With process month 3, an invoice from the
            ' last day of month 2 is refused and one from day 1 of month 3 passes; later months
            ' also pass.
            If Fecha < New Date(AnioProceso, MesProceso, 1) Then
                Resultado = "Fecha de la Factura es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" & MesProceso & " y Anio: " & AnioProceso & " )"
                Return Resultado
            End If

            Return Resultado
        Catch ex As Exception
            Throw New Exception(String.Format("ValidaExiste_FacturaEnPolizas: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Refuses a cancellation already posted, first by the row's cxcFolioPolizaCanc flag and then
    ''' by a policy lookup on folio and series. Otherwise it applies the same period cut-off to
    ''' CancelledOn.
    ''' </summary>
    Private Function ValidaExiste_CancelacionDeFacturaEnPolizas(RowFactura As DataRow) As String
        Dim Resultado As String = ""

        Try
            Dim CxCFacNumPoliza_canc As String = RowFactura("cxcFolioPolizaCanc").ToString.Trim
            Dim CxCFacNumPoliza As String = RowFactura("cxcFolioPoliza").ToString.Trim

            ' An invoice never posted (blank cxcFolioPoliza) returns "" at once, so its
            ' cancellation skips both the duplicate lookup and the period check.
            If String.IsNullOrWhiteSpace(CxCFacNumPoliza) Then

                Return ""
            End If

            If CxCFacNumPoliza_canc > "0" Then
                Resultado = "Cancelación ya existe en la Póliza: " + CxCFacNumPoliza_canc

                Return Resultado
            End If

            Dim CxCFacNumDoc As String = RowFactura("FolioNumber")
            Dim CxCFacSerie As String = RowFactura("FolioSerie")

            Dim CancFacturaEnPolizas() As DataRow = Existe_CancelacionDeFacturaEnPolizas(CxCFacNumDoc, CxCFacSerie)

            If Not CancFacturaEnPolizas Is Nothing AndAlso CancFacturaEnPolizas.Length > 0 Then
                Dim NumPolizaFound As String = CancFacturaEnPolizas(0)("NumPoliza").ToString.Trim
                Dim MesProcesoFound As String = CancFacturaEnPolizas(0)("MesProceso").ToString.Trim
                Dim FoliodelaPoliza As String = CancFacturaEnPolizas(0)("FolioPoliza").ToString.Trim

                Resultado = "Cancelación ya existe en la Póliza: " + NumPolizaFound + " en el Mes: " + MesProcesoFound + " Folio: " + FoliodelaPoliza

                ' As with invoices, a found cancellation with no flag on the row is backfilled
                ' into the stored document and the row.
                If String.IsNullOrEmpty(CxCFacNumPoliza_canc) Then
                    Dim clsDoc As New CLS_Book_Document(Book_PreFacturas)
                    clsDoc.SetNumDocto(RowFactura("Num_Doc"))

                    If clsDoc.dtEnc.Rows.Count > 0 Then
                        clsDoc.dtEnc.Rows(0).Item("cxcFolioPolizaCanc") = FoliodelaPoliza
                        clsDoc.Save()
                    End If

                    RowFactura("cxcFolioPolizaCanc") = FoliodelaPoliza
                End If

                Return Resultado
            End If

            'Valida que el mes del factura sea mayor o igual al mes al mes proceso de sinf_Pivote
            Dim Fecha As Date
            ' A null CancelledOn cannot be cast to Date, so the exception surfaces with this
            ' method's prefix.
            Fecha = RowFactura("CancelledOn")

            Dim MonthTemp As Integer = Month(Fecha)
            Dim YearTemp As Integer = Year(Fecha)

            If Fecha < New Date(AnioProceso, MesProceso, 1) Then
                Resultado = "Fecha de la Cancelación es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" & MesProceso & " y Anio: " & AnioProceso & " )"
                Return Resultado
            End If

            Return Resultado
        Catch ex As Exception
            Throw New Exception(String.Format("ValidaExiste_CancelacionDeFacturasEnPolizas: {0}", ex.Message))
        End Try
    End Function


    ''' <summary>
    ''' Only a non-zero discount, negative included, requires cuenta_Desctos. A zero or null
    ''' discount passes without any account.
    ''' </summary>
    Private Function Valida_Descuentos(RowFactura As DataRow) As String
        Try

            Dim Importe_Descuentos As Double = 0
            Importe_Descuentos = IIf(IsDBNull(RowFactura("Descuento")), 0, RowFactura("Descuento"))

            If Importe_Descuentos <> 0 Then
                If cuenta_Desctos = "" Then
                    Return "La Factura tiene Descuento, no está configurada la cuenta de Descuentos en el book 'eConfigGral'."
                End If
            End If

            Return ""
        Catch ex As Exception
            Throw New Exception(String.Format("Valida_Descuentos: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Same rule for the lodging tax: any non-zero ISHimporte requires cuenta_ISH to be set and
    ''' non-empty.
    ''' </summary>
    Private Function Valida_ISH(RowFactura As DataRow) As String
        Try

            Dim Importe_ISH As Double = 0
            Importe_ISH = IIf(IsDBNull(RowFactura("ISHimporte")), 0, RowFactura("ISHimporte"))

            If Importe_ISH <> 0 Then
                If cuenta_ISH Is Nothing OrElse cuenta_ISH = "" Then
                    Return "La Factura tiene Impuesto Sobre Hospedaje, no está configurada la cuenta de ISH en el book 'eConfigGral'."
                End If
            End If


            Return ""
        Catch ex As Exception
            Throw New Exception(String.Format("Valida_ISH: {0}", ex.Message))
        End Try
    End Function


    ''' <summary>
    ''' Same rule for the local transferred tax: a non-zero ImpLocTrasladoImporte requires
    ''' cuenta_ImpDerecho, matching the entry ContabilizaFactura posts for it.
    ''' </summary>
    Private Function Valida_ImpDerecho(RowFactura As DataRow) As String
        Try

            Dim Importe_ImpDerecho As Double = 0
            Importe_ImpDerecho = IIf(IsDBNull(RowFactura("ImpLocTrasladoImporte")), 0, RowFactura("ImpLocTrasladoImporte"))

            If Importe_ImpDerecho <> 0 Then
                If cuenta_ImpDerecho Is Nothing OrElse cuenta_ImpDerecho = "" Then
                    Return "La Factura tiene Impuesto Local Derecho, no está configurada la cuenta en el book 'eConfigGral'."
                End If
            End If


            Return ""
        Catch ex As Exception
            Throw New Exception(String.Format("Valida_ImpDerecho: {0}", ex.Message))
        End Try
    End Function

#End Region
End Class
End Namespace
