' Converts stored payment records into the CFDI library's payment entities, builds the operation
' that describes a payment CFDI, and posts payments to the accounting system as accounting entries
' (pólizas). ConvertPagotoCFDPago copies each payment, with its related documents and taxes, field
' by field into new library objects. CreateOperacionPago finds or creates the payment series from
' the general configuration and fills a zero-total operation for the given receiver.
' GenerarPolizaPago and GenerarPolizaPagoMulti resolve the client's ledger account from the RFC,
' build one header row per related document in a book dataset and hand it to CLS_ContabilizaBAL,
' then log and return the folio it produces. Both posting methods need ConnectionString set
' beforehand and the SINF accounting system configured.
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer


Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer.Complementos
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer.Tools

Imports MinetraCore
Imports MinetraCore.v5.DatabaseTools



Namespace BusinessLayer.Complementos
    Partial Public Class CLS_RecepcionPagosBAL
        ''' <summary>
        ''' Data access object behind CuentaPago; this part of the class only reads it, so it must
        ''' be assigned before CuentaPago is called.
        ''' </summary>
        Private _RecepcionPagosDAO As CLS_RecepcionPagosDAO

        ''' <summary>
        ''' Builds a parallel list in the CFDI library's types, with one output payment per input
        ''' payment in the same order. An empty list gives an empty result. Every nested collection
        ''' (documents, taxes, retentions, transfers) is created fresh even when its source is
        ''' empty, so consumers never receive a Nothing list. The input lists are iterated directly,
        ''' so a Nothing PagoList or nested list throws.
        ''' </summary>
        Public Function ConvertPagotoCFDPago(ByVal PagoList As List(Of EntityObjects.Complementos.CLS_Pago)) As List(Of CFDLib.Entities.Complementos.RecepcionPagos.CLS_Pago)
            Dim PagoResultList As New List(Of CFDLib.Entities.Complementos.RecepcionPagos.CLS_Pago)

            For Each Pago As EntityObjects.Complementos.CLS_Pago In PagoList
                Dim PagoResult As New CFDLib.Entities.Complementos.RecepcionPagos.CLS_Pago

                'Pago
                With PagoResult
                    ' Payment-level fields, including the bank account data and the payment chain,
                    ' certificate and seal, are copied by plain assignment with no validation.
                    .FechaPago = Pago.FechaPago
                    .FormaDePagoP = Pago.FormaDePagoP
                    .MonedaP = Pago.MonedaP
                    .TipoCambioP = Pago.TipoCambioP
                    .Monto = Pago.Monto
                    .NumOperacion = Pago.NumOperacion
                    .RfcEmisorCtaOrd = Pago.RfcEmisorCtaOrd
                    .NomBancoOrdExt = Pago.NomBancoOrdExt
                    .CtaOrdenante = Pago.CtaOrdenante
                    .RfcEmisorCtaBen = Pago.RfcEmisorCtaBen
                    .CtaBeneficiario = Pago.CtaBeneficiario
                    .TipoCadPago = Pago.TipoCadPago
                    .CertPago = Pago.CertPago
                    .CadPago = Pago.CadPago
                    .SelloPago = Pago.SelloPago

                    .Documentos = New List(Of CFDLib.Entities.Complementos.RecepcionPagos.CLS_DoctoRelacionado)
                    'Documentos relacionados al pago
                    For Each Docto As EntityObjects.Complementos.CLS_DoctoRelacionado In Pago.Documentos
                        Dim DoctoResult As New CFDLib.Entities.Complementos.RecepcionPagos.CLS_DoctoRelacionado

                        DoctoResult.IdDocumento = Docto.IdDocumento
                        DoctoResult.Serie = Docto.Serie
                        DoctoResult.Folio = Docto.Folio
                        DoctoResult.MonedaDR = Docto.MonedaDR
                        ' The document's exchange rate is carried only when its currency differs
                        ' from the payment's. For example, a USD document paid in USD leaves
                        ' TipoCambioDR unset, while an MXN document paid in USD keeps its rate.
                        If PagoResult.MonedaP <> DoctoResult.MonedaDR Then
                            DoctoResult.TipoCambioDR = Docto.TipoCambioDR
                        End If
                        DoctoResult.MetodoDePagoDR = Docto.MetodoDePagoDR
                        DoctoResult.NumParcialidad = Docto.NumParcialidad

                        Dim ParidadDR As Double = 1.0
                        If Docto.MonedaDR <> "MXN" Then
                            If Not String.IsNullOrEmpty(Pago.TipoCambioP) Then
                                ParidadDR = Pago.TipoCambioP
                            Else
                                'No Hay forma que se pueda dejar pasar el tipo de cambio no capturado
                            End If
                        End If
                        ' Balances are rounded to two decimals with Math.Round's default to-even
                        ' rule for exact midpoints; the tax amounts below are copied without
                        ' rounding.
                        DoctoResult.ImpSaldoAnt = Math.Round(Docto.ImpSaldoAnt, 2)
                        DoctoResult.ImpPagado = Math.Round(Docto.ImpPagado, 2)
                        DoctoResult.ImpSaldoInsoluto = Math.Round(Docto.ImpSaldoInsoluto, 2)

                        .Documentos.Add(DoctoResult)
                    Next

                    'Impuestos del pago
                    .Impuestos = New List(Of CFDLib.Entities.Complementos.RecepcionPagos.CLS_Impuestos)
                    ' Each tax group is copied with its own retention and transfer lists; the
                    ' totals are copied, not recomputed from those lists.
                    For Each Impuesto As EntityObjects.Complementos.CLS_Impuestos In Pago.Impuestos
                        Dim ImpestoResult As New CFDLib.Entities.Complementos.RecepcionPagos.CLS_Impuestos

                        ImpestoResult.TotalImpuestosRetenidos = Impuesto.TotalImpuestosRetenidos
                        ImpestoResult.TotalImpuestosTrasladados = Impuesto.TotalImpuestosTrasladados
                        ImpestoResult.Retenciones = New List(Of CFDLib.Entities.Complementos.RecepcionPagos.CLS_Retencion)
                        For Each Retencion As EntityObjects.Complementos.CLS_Retencion In Impuesto.Retenciones
                            Dim Sretencion As New CFDLib.Entities.Complementos.RecepcionPagos.CLS_Retencion

                            Sretencion.Impuesto = Retencion.Impuesto
                            Sretencion.Importe = Retencion.Importe
                            ImpestoResult.Retenciones.Add(Sretencion)
                        Next
                        ImpestoResult.Traslados = New List(Of CFDLib.Entities.Complementos.RecepcionPagos.CLS_Traslado)
                        For Each Traslado As EntityObjects.Complementos.CLS_Traslado In Impuesto.Traslados
                            Dim STraslado As New CFDLib.Entities.Complementos.RecepcionPagos.CLS_Traslado

                            STraslado.Impuesto = Traslado.Impuesto
                            STraslado.TipoFactor = Traslado.TipoFactor
                            STraslado.TasaOCuota = Traslado.TasaOCuota
                            STraslado.Importe = Traslado.Importe
                            ImpestoResult.Traslados.Add(STraslado)
                        Next

                        .Impuestos.Add(ImpestoResult)
                    Next

                End With

                PagoResultList.Add(PagoResult)
            Next

            Return PagoResultList
        End Function

        ''' <summary>
        ''' Crea un objeto CLS_OperacionInfo que sirve para generar un CFDI de tipo Pago
        ''' </summary>
        ''' <param name="CodigoPostal">Top 1 de los pagos (dependiendo del origen de los documentos relacionados que se incluyan en el CFDI de pago)</param>
        ''' <param name="RFC">RFC del receptor del CFDI de pago y del CFDI de los documentos relacionados</param>
        ''' <param name="RazonSocial">RazonSocial IDEM</param>
        ''' <param name="ResidenciaFiscal">País de residencia fiscal del receptor</param>
        ''' <param name="NumRegIdTrib">Número de registro de identidad fiscal del receptor del comprobante, cuando el país de residencia sea distinto a MEX</param>
        ''' <param name="UUIDCFDIRelacionado">Se espera sólo 1 documento relacionado al CFDI Pago</param>
        Public Function CreateOperacionPago(ByVal CodigoPostal As String _
                                            , ByVal RFC As String _
                                            , ByVal RazonSocial As String _
                                            , ByVal ResidenciaFiscal As String _
                                            , ByVal NumRegIdTrib As String _
                                            , ByVal UUIDCFDIRelacionado As String _
                                            , Optional ByVal NoDeControl As String = "" _
                                            , Optional ByVal OperacionInfo As CLS_OperacionInfo = Nothing _
                                            , Optional ByVal SeriePago As String = "") As CLS_OperacionInfo
            ' Resolves the series in three steps (configured default, creation on demand, caller
            ' override), then fills a fresh operation whose totals are zero. Configuration and
            ' series are read from storage on each call, and a new series may be saved.
            Dim OperacionPagoInfo As New CLS_OperacionInfo

            'Serie Pago por default
            Dim SerieInfo As New CLS_SerieInfo
            Dim SerieBAL As New CLS_SerieBAL
            Dim GeneralConfigInfo As New eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo
            Dim GeneralConfigBAL As New CLS_GeneralConfigBAL
            GeneralConfigInfo = GeneralConfigBAL.LoadGeneralConfiguracion()
            ' An empty configured default falls back to the series name PAG; the change is made
            ' only on the loaded object and is not saved here.
            If String.IsNullOrEmpty(GeneralConfigInfo.SeriePAGDefault) Then GeneralConfigInfo.SeriePAGDefault = "PAG"
            For Each FindSerieInfo As CLS_SerieInfo In SerieBAL.GetSeries()
                ' Series names match ignoring case, and because of AndAlso the comprobante type is
                ' loaded only for a name match; the first series that matches both conditions
                ' wins.
                If String.Compare(FindSerieInfo.Serie, GeneralConfigInfo.SeriePAGDefault, True) = 0 AndAlso _
                    New CLS_TipoComprobanteBAL().GetTipoComprobante(FindSerieInfo.OperationType).TipoCfd = EntityObjects.TypeCFD.Pago Then
                    SerieInfo = FindSerieInfo
                    Exit For
                End If
            Next
            ' Reached when the scan matched no series. A new series is created only if some
            ' comprobante type with TipoCfd Pago exists for the payment operation type; otherwise
            ' SerieInfo stays as it was created above.
            If SerieInfo.Serie = "" Then
                'Se crea una serie por default para los pagos
                Dim TipoOperacionBAL As New CLS_TipoOperacionBAL
                Dim TipoOperacionInfo As CLS_TipoOperacionInfo = TipoOperacionBAL.GetTipoOperacionByTypeCFD(EntityObjects.TypeCFD.Pago)
                Dim TipoComprobanteBAL As New CLS_TipoComprobanteBAL
                Dim TipoComprobanteInfoTMP As New CLS_TipoComprobanteInfo
                TipoComprobanteInfoTMP.TipoOperacion = TipoOperacionInfo.Id
                TipoComprobanteInfoTMP.TipoCfd = EntityObjects.TypeCFD.Pago
                Dim TipoComprobanteList As List(Of CLS_TipoComprobanteInfo) = TipoComprobanteBAL.FindBy(TipoComprobanteInfoTMP)
                If TipoComprobanteList.Count > 0 Then
                    ' The created series starts at folio 1, is active and takes the first matching
                    ' comprobante type. It gets one folio range from 1 to 9999999 with fixed
                    ' approval data and is then saved, so later calls find it in the scan above.
                    SerieInfo.Serie = GeneralConfigInfo.SeriePAGDefault
                    SerieInfo.NextFolio = 1
                    SerieInfo.OperationType = TipoComprobanteList(0).Id
                    SerieInfo.Active = True
                    SerieInfo.IsRetencion = False
                    SerieInfo.TimbraFactura = "1"
                    SerieInfo.OmitirFactura = False
                    SerieInfo.Folios = New List(Of CLS_FoliosInfo)
                    SerieInfo.Folios.Add(New CLS_FoliosInfo With {.ApprovalNumber = 1234, .ApprovalYear = 2017, .FirstFolio = 1, .LastFolio = 9999999, .SerialKey = "ABCD"})
                    SerieBAL.Save(SerieInfo, False)
                End If
            End If
            ' SeriePago overrides the default series: when a series of that name exists, its
            ' NextFolio and OperationType are used; otherwise only the name is replaced.
            If Not String.IsNullOrEmpty(SeriePago) Then
                SerieInfo = If(SerieBAL.GetSeriesBySerie(SeriePago), SerieInfo)
                SerieInfo.Serie = SeriePago
            End If
            'Si se envio un No. de control
            If Not String.IsNullOrEmpty(NoDeControl) Then OperacionPagoInfo.NumeroControl = NoDeControl
            ' The issue date is the local time of this call. Totals are zero, and the currency is
            ' the ISO 4217 code XXX, which is used when no currency applies.
            OperacionPagoInfo.FechaFactura = Now
            ' NextFolio is only read here and not advanced, so two calls with no save in between
            ' get the same folio.
            OperacionPagoInfo.FolioNumber = SerieInfo.NextFolio
            OperacionPagoInfo.FolioSerie = SerieInfo.Serie
            OperacionPagoInfo.Subtotal = 0
            OperacionPagoInfo.Moneda = "XXX"
            OperacionPagoInfo.TotalImporte = 0

            ' The comprobante type follows the chosen series, so a SeriePago override that found a
            ' stored series also changes the type.
            OperacionPagoInfo.TipoComprobante = New CLS_TipoComprobanteBAL().GetTipoComprobante(SerieInfo.OperationType)
            OperacionPagoInfo.ExpedidoEn = New CLS_SurcursalInfo
            OperacionPagoInfo.ExpedidoEn.CodigoPostal = CodigoPostal
            OperacionPagoInfo.Serie = SerieInfo
            'En el nuevo modelo, si se entiende que se paga por documento realcionado, no hay porque auxiliarse del concepto del CFDI PAGO para ligar los CFDI relacionados; debería poderse tener "n" documetos relacionados
            If UUIDCFDIRelacionado <> "" Then
                OperacionPagoInfo.TipoRelacionCFDIRelacionado = "04"
                OperacionPagoInfo.UUIDCFDIRelacionado = UUIDCFDIRelacionado 'incialmente será 1; en la siguente version del CFDI PAGO (se espera para marzo del 2018), serar más de 1.
            End If
            OperacionPagoInfo.Receptor = New CLS_ClienteInfo
            OperacionPagoInfo.Receptor.Rfc = RFC
            OperacionPagoInfo.Receptor.RazonSocial = RazonSocial
            OperacionPagoInfo.ResidenciaFiscal = ResidenciaFiscal
            OperacionPagoInfo.NumRegIdTrib = NumRegIdTrib
            OperacionPagoInfo.UsoCFDI = "P01"
            'En la versión 3.3 del CFDI no es obligatorio el concepto, por lo que el acumulado en este pago también debería despreciarse
            OperacionPagoInfo.Detalle = New List(Of CLS_OperacionDetalleInfo)
            ' A single concept line with quantity 1 and value 0 keeps the detail consistent with
            ' the zero Subtotal and TotalImporte set above.
            OperacionPagoInfo.Detalle.Add(New CLS_OperacionDetalleInfo With {
                                          .ClaveProdServ = "84111506",
                                          .Cantidad = 1,
                                          .ClaveUnidad = "ACT",
                                          .Descripcion = "Pago",
                                          .ValorUnitario = 0,
                                          .Importe = 0})
            ' Only the ten observation texts, the ten extra numeric fields, Propina, GranTotal and
            ' IDCliente come from the source operation; its receiver, series and amounts are
            ' replaced by the parameters and defaults above.
            If OperacionInfo IsNot Nothing Then
                OperacionPagoInfo.Observaciones1 = OperacionInfo.Observaciones1
                OperacionPagoInfo.Observaciones2 = OperacionInfo.Observaciones2
                OperacionPagoInfo.Observaciones3 = OperacionInfo.Observaciones3
                OperacionPagoInfo.Observaciones4 = OperacionInfo.Observaciones4
                OperacionPagoInfo.Observaciones5 = OperacionInfo.Observaciones5
                OperacionPagoInfo.Observaciones6 = OperacionInfo.Observaciones6
                OperacionPagoInfo.Observaciones7 = OperacionInfo.Observaciones7
                OperacionPagoInfo.Observaciones8 = OperacionInfo.Observaciones8
                OperacionPagoInfo.Observaciones9 = OperacionInfo.Observaciones9
                OperacionPagoInfo.Observaciones10 = OperacionInfo.Observaciones10
                OperacionPagoInfo.ExtraNumerico1 = OperacionInfo.ExtraNumerico1
                OperacionPagoInfo.ExtraNumerico2 = OperacionInfo.ExtraNumerico2
                OperacionPagoInfo.ExtraNumerico3 = OperacionInfo.ExtraNumerico3
                OperacionPagoInfo.ExtraNumerico4 = OperacionInfo.ExtraNumerico4
                OperacionPagoInfo.ExtraNumerico5 = OperacionInfo.ExtraNumerico5
                OperacionPagoInfo.ExtraNumerico6 = OperacionInfo.ExtraNumerico6
                OperacionPagoInfo.ExtraNumerico7 = OperacionInfo.ExtraNumerico7
                OperacionPagoInfo.ExtraNumerico8 = OperacionInfo.ExtraNumerico8
                OperacionPagoInfo.ExtraNumerico9 = OperacionInfo.ExtraNumerico9
                OperacionPagoInfo.ExtraNumerico10 = OperacionInfo.ExtraNumerico10


                With OperacionInfo
                    OperacionPagoInfo.Propina = .Propina
                    OperacionPagoInfo.GranTotal = .GranTotal
                    OperacionPagoInfo.IDCliente = .IDCliente
                End With
            End If


            Return OperacionPagoInfo
        End Function

        ''' <summary>
        ''' Delegates the lookup by payment Id to the DAO field and returns its string unchanged.
        ''' </summary>
        Public Function CuentaPago(Id As Integer) As String
            Return _RecepcionPagosDAO.CuentaPago(Id)
        End Function

        ''' <summary>
        ''' Posts one payment. Each related document becomes one header row in a fresh ePoliza
        ''' dataset, and the whole payment is sent in a single ContabilizaPagoCxC call. Returns the
        ''' resulting folio as text, or "" when Pago is Nothing or the posting gives no positive
        ''' folio. Any other failure (no connection, unknown client, client without an account,
        ''' missing SINF configuration) throws.
        ''' </summary>
        Public Function GenerarPolizaPago(ByVal Pago As EntityObjects.Complementos.CLS_Pago,
                                          Optional EsCancelacion As Boolean = False,
                                          Optional ByVal IDCliente As Integer = 0,
                                          Optional ByVal dtTableAux As DataTable = Nothing) As String

            Dim ResultID As String = ""
            Dim Importe As String
            Dim FechaPoliza As Date
            Dim CodigoCuentaContable As String
            Dim RazonSocial As String

            If Pago IsNot Nothing Then
                If String.IsNullOrEmpty(Me.ConnectionString) Then
                    Throw New Exception("No estableció la conexión para el sistema contable.")
                End If

                ' Monto is held as text for the posting call. FechaPago is parsed with the current
                ' culture, so a date string in another format throws FormatException before any
                ' lookup.
                Importe = Pago.Monto
                FechaPoliza = Date.Parse(Pago.FechaPago)
                CodigoCuentaContable = ""
                'Consultamos la cuenta contable del cliente
                Dim ClientBAL As New eBook.BusinessLayer.DefaultBooks.Client With {
                    .ConnectionString = Me.ConnectionString
                }
                Dim ClientInfo As New eBook.EntityObjects.DefaultBooks.CLS_ClientInfo

                If IDCliente = 0 Then
                    ' Spaces are removed from the RFC before the lookup, so "ABC 010101 XYZ"
                    ' becomes "ABC010101XYZ"; a nonzero IDCliente is passed to the lookup as well.
                    ClientInfo = ClientBAL.GetClient(Pago.RFC.Replace(" ", ""))
                Else
                    ClientInfo = ClientBAL.GetClient(Pago.RFC.Replace(" ", ""), IDCliente)
                End If

                If ClientInfo Is Nothing Then
                    Throw New Exception(String.Format("No es posible contabilizar este pago debido a que el cliente [{0}] no se encuentra en el catalogo.",
                                                      Pago.RFC))
                End If

                CodigoCuentaContable = ClientInfo.CveCtaContable
                RazonSocial = ClientInfo.RazonSocial
                If String.IsNullOrEmpty(CodigoCuentaContable) Then
                    Throw New Exception(String.Format("Este cliente [{0}] no tiene configurado una cuenta contable.",
                                                      Pago.RFC))
                End If

                ' Pago.CuentaPago is passed to the posting together with the client's ledger
                ' account, which is written on every row.
                Dim CuentaPago As String = Pago.CuentaPago
                Dim PolizaFolio As Integer = 0
                Dim AccountingSystemBAL As New eBook.BusinessLayer.InternalBooks.CLS_AccountingSystemBAL With {
                    .ConnectionString = Me.ConnectionString
                }
                ' The accounting system is looked up by the key SINF; without it the method
                ' throws, after the client checks have already passed.
                Dim AccountingSystemInfo As eBook.EntityObjects.InternalBooks.CLS_AccountingSystemInfo = AccountingSystemBAL.GetEntityObjects("SINF")
                Dim BookDatasetList As New List(Of eBook.BusinessLayer.CLS_BookDataset)


                If AccountingSystemInfo IsNot Nothing Then
                    'Se crea el dataset para la contabilización
                    Dim CLS_BookDataset As New eBook.BusinessLayer.CLS_BookDataset("ePoliza",
                                                                                    "1 <0",
                                                                                    "",
                                                                                    Me.ConnectionString)
                    ' A payment with no related documents still reaches the posting call, with an
                    ' empty HeaderTable.
                    For Each DoctoPago As EntityObjects.Complementos.CLS_DoctoRelacionado In Pago.Documentos
                        'Creamos un renglon nuevo en la coleccion de detalles de la poliza (Encabezado)
                        Dim poliza As System.Data.DataRow = CLS_BookDataset.HeaderTable.NewRow()

                        poliza("CveCtaContable") = CodigoCuentaContable

                        poliza("ReferPoliza") = RazonSocial
                        poliza("NumReferencia") = DoctoPago.Folio

                        ' Each row's credit is the amount paid for that document, while the
                        ' posting call receives the payment total Monto.
                        poliza("Credito") = DoctoPago.ImpPagado

                        poliza("SerieReferencia") = DoctoPago.Serie

                        poliza("Paridad") = 1
                        ' Val reads the leading number of the text, so "19.85" gives 19.85, while
                        ' an empty or non-numeric rate gives 0 and leaves Paridad at 1.
                        If Val(Pago.TipoCambioP) > 0 Then
                            poliza("Paridad") = Val(Pago.TipoCambioP)
                        End If

                        poliza("Moneda") = DoctoPago.MonedaDR

                        ' The invoice's exchange rate uses the same fallback: zero, negative or
                        ' unreadable values become 1.
                        poliza("MontoXML") = IIf(Val(DoctoPago.TipoCambioFactura) <= 0, 1, Val(DoctoPago.TipoCambioFactura))

                        poliza("RFCxml") = Pago.RFC

                        poliza("UUIDxml") = DoctoPago.IdDocumento

                        If dtTableAux IsNot Nothing Then
                            If dtTableAux.Rows.Count > 0 Then
                                ' Single quotes are doubled so the values stay inside the quoted
                                ' literals of the DataTable.Select expression; for example, folio
                                ' O'B becomes 'O''B'. Only the first matching row supplies the two
                                ' search keys, and a document with no match leaves those columns
                                ' unset.
                                Dim Row() As System.Data.DataRow = dtTableAux.Select(String.Format("Folio = '{0}' And Serie = '{1}'", Replace(DoctoPago.Folio, "'", "''"), Replace(DoctoPago.Serie, "'", "''")))
                                If Row IsNot Nothing AndAlso Row.Length > 0 Then
                                    poliza("CveBusqueda1") = Row(0).Item("OperBookId") 'IDCampoNumerico
                                    poliza("CveBusqueda2") = Row(0).Item("OperId") 'IDCampoAuxiliar
                                End If
                            End If
                        End If
                        'Agregamos el renglon al dataset
                        CLS_BookDataset.HeaderTable.Rows.Add(poliza)
                    Next
                    BookDatasetList.Add(CLS_BookDataset)

                    Dim Contabiliza As New BusinessLayer.Procesos.CLS_ContabilizaBAL With {
                        .ConnectionString = Me.ConnectionString
                    }

                    ' Posting happens once per payment, dated with the payment date parsed above;
                    ' EsCancelacion is passed through unchanged.
                    PolizaFolio = Contabiliza.ContabilizaPagoCxC(CodigoCuentaContable,
                                                                 Importe,
                                                                 Pago.MonedaP,
                                                                 CuentaPago, FechaPoliza,
                                                                 CLS_BookDataset, EsCancelacion)
                Else
                    Throw New Exception("No fue posible encontrar la configuración del sistema contable SINF.")
                End If

                ' Only a positive folio is logged under the current global user and returned, with
                ' the Integer folio converted to the returned text.
                If PolizaFolio > 0 Then
                    Dim Bitacora As New CoreFoundation.Estuder.BusinessLayer.CLS_Bitacora
                    Bitacora.PushBitacora(PROCNASA.GLOBAL.gUsuario.ID,
                                          CoreFoundation.Estuder.EntityObjects.CLS_BitacoraInfo.eType.Proceso,
                                          "Póliza fué Grabada con éxito, con el Folio #" & PolizaFolio)
                    ResultID = PolizaFolio
                End If
            End If
            Return ResultID
        End Function
        ''' <summary>
        ''' Batch version. Each payment is posted separately with its own dataset and
        ''' ContabilizaPagoCxC call, but all of them share the client and ledger account found for
        ''' the first payment. An empty list throws when Pago(0) is read, and an exception on a
        ''' later payment is raised after the earlier postings have already been sent.
        ''' </summary>
        Public Function GenerarPolizaPagoMulti(ByVal Pago As List(Of EntityObjects.Complementos.CLS_Pago),
                                          Optional EsCancelacion As Boolean = False,
                                          Optional ByVal IDCliente As Integer = 0,
                                          Optional ByVal dtTableAux As DataTable = Nothing) As String

            Dim ResultID As String = ""
            Dim FechaPoliza As Date
            Dim CodigoCuentaContable As String
            Dim RazonSocial As String

            If Pago IsNot Nothing Then
                If String.IsNullOrEmpty(Me.ConnectionString) Then
                    Throw New Exception("No estableció la conexión para el sistema contable.")
                End If

                ' Date.Now is used for every posting in the batch, so no payment's FechaPago
                ' affects the entry date.
                FechaPoliza = Date.Now
                CodigoCuentaContable = ""
                'Consultamos la cuenta contable del cliente
                Dim ClientBAL As New eBook.BusinessLayer.DefaultBooks.Client With {
                    .ConnectionString = Me.ConnectionString
                }
                Dim ClientInfo As New eBook.EntityObjects.DefaultBooks.CLS_ClientInfo

                If IDCliente = 0 Then
                    ' As in the single-payment version, spaces are stripped from the RFC before the
                    ' lookup. Only the first payment's RFC selects the client and ledger account for
                    ' the whole batch.
                    ClientInfo = ClientBAL.GetClient(Pago(0).RFC.Replace(" ", ""))
                Else
                    ClientInfo = ClientBAL.GetClient(Pago(0).RFC.Replace(" ", ""), IDCliente)
                End If

                If ClientInfo Is Nothing Then
                    Throw New Exception(String.Format("No es posible contabilizar este pago debido a que el cliente [{0}] no se encuentra en el catalogo.",
                                                      Pago(0).RFC))
                End If

                CodigoCuentaContable = ClientInfo.CveCtaContable
                RazonSocial = ClientInfo.RazonSocial
                If String.IsNullOrEmpty(CodigoCuentaContable) Then
                    Throw New Exception(String.Format("Este cliente [{0}] no tiene configurado una cuenta contable.",
                                                      Pago(0).RFC))
                End If


                ' Holds the folio of the last posting that produced one. The log entry and the
                ' return value carry only that folio.
                Dim CuentaPago As Integer = 0
                Dim AccountingSystemBAL As New eBook.BusinessLayer.InternalBooks.CLS_AccountingSystemBAL With {
                    .ConnectionString = Me.ConnectionString
                }
                Dim AccountingSystemInfo As eBook.EntityObjects.InternalBooks.CLS_AccountingSystemInfo = AccountingSystemBAL.GetEntityObjects("SINF")
                Dim BookDatasetList As New List(Of eBook.BusinessLayer.CLS_BookDataset)


                If AccountingSystemInfo IsNot Nothing Then
                    ' One CLS_ContabilizaBAL instance serves every payment in the batch.
                    Dim Contabiliza As New BusinessLayer.Procesos.CLS_ContabilizaBAL With {
                        .ConnectionString = Me.ConnectionString
                    }

                    'Se crea el dataset para la contabilización
                    For Each Item In Pago
                        Dim CLS_BookDataset As New eBook.BusinessLayer.CLS_BookDataset("ePoliza",
                                                                                "1 <0",
                                                                                "",
                                                                                Me.ConnectionString)
                        For Each DoctoPago As EntityObjects.Complementos.CLS_DoctoRelacionado In Item.Documentos
                            'Creamos un renglon nuevo en la coleccion de detalles de la poliza (Encabezado)
                            Dim poliza As System.Data.DataRow = CLS_BookDataset.HeaderTable.NewRow()

                            poliza("CveCtaContable") = CodigoCuentaContable

                            poliza("ReferPoliza") = RazonSocial
                            poliza("NumReferencia") = DoctoPago.Folio

                            poliza("Credito") = DoctoPago.ImpPagado

                            poliza("SerieReferencia") = DoctoPago.Serie

                            poliza("Paridad") = 1
                            ' The exchange rate and RFC on each row come from that row's own
                            ' payment, although the account and business name come from the first
                            ' payment's client.
                            If Val(Item.TipoCambioP) > 0 Then
                                poliza("Paridad") = Val(Item.TipoCambioP)
                            End If

                            poliza("Moneda") = DoctoPago.MonedaDR

                            poliza("MontoXML") = IIf(Val(DoctoPago.TipoCambioFactura) <= 0, 1, Val(DoctoPago.TipoCambioFactura))

                            poliza("RFCxml") = Item.RFC

                            poliza("UUIDxml") = DoctoPago.IdDocumento

                            If dtTableAux IsNot Nothing Then
                                If dtTableAux.Rows.Count > 0 Then
                                    Dim Row() As System.Data.DataRow = dtTableAux.Select(String.Format("Folio = '{0}' And Serie = '{1}'", Replace(DoctoPago.Folio, "'", "''"), Replace(DoctoPago.Serie, "'", "''")))
                                    If Row IsNot Nothing AndAlso Row.Length > 0 Then
                                        poliza("CveBusqueda1") = Row(0).Item("OperBookId") 'IDCampoNumerico
                                        poliza("CveBusqueda2") = Row(0).Item("OperId") 'IDCampoAuxiliar
                                    End If
                                End If
                            End If
                            'Agregamos el renglon al dataset
                            CLS_BookDataset.HeaderTable.Rows.Add(poliza)
                        Next
                        ' Each payment is posted with its own Monto, MonedaP and CuentaPago.
                        Dim FolioPago As Integer = Contabiliza.ContabilizaPagoCxC(CodigoCuentaContable,
                                                                 Item.Monto,
                                                                 Item.MonedaP,
                                                                 Item.CuentaPago, FechaPoliza,
                                                                 CLS_BookDataset, EsCancelacion)
                        ' A zero or negative folio does not overwrite an earlier one: results 15,
                        ' 0, 17 leave 17, and results 15, 0 leave 15.
                        If FolioPago > 0 Then CuentaPago = FolioPago
                    Next
                Else
                    Throw New Exception("No fue posible encontrar la configuración del sistema contable SINF.")
                End If

                ' When no posting returns a positive folio, nothing is logged and "" is returned.
                If CuentaPago > 0 Then
                    Dim Bitacora As New CoreFoundation.Estuder.BusinessLayer.CLS_Bitacora
                    Bitacora.PushBitacora(PROCNASA.GLOBAL.gUsuario.ID,
                                          CoreFoundation.Estuder.EntityObjects.CLS_BitacoraInfo.eType.Proceso,
                                          "Póliza fué Grabada con éxito, con el Folio #" & CuentaPago)
                    ResultID = CuentaPago
                End If
            End If
            Return ResultID
        End Function


    End Class
End Namespace
