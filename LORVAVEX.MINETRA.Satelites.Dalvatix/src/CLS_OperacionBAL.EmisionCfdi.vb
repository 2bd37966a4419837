' Written from the callers: issuing the CFDI 3.3 of an operation (pre-invoice) — build, seal, stamp, store — as
' CLS_RecepcionPagosBAL.CreateCfdWithLorvavexLibrary2 does for payments; the folio series, folio quota and addenda it uses.
Imports System.IO
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Dalvatix
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.PROCNASA.DataAccess
Imports CFDLib.Entities.Cfd33

Partial Public Class CLS_OperacionBAL
    ''' <summary>Builds, seals and stamps the operation's CFDI; with SaveToDb the folio is reserved and the CFDI and operation
    ''' stored in one transaction; with SaveFile the XML is left in the output folder; Notify sends the folio notices.</summary>
    Public Function CreateCfdWithLorvavexLibrary2(ByVal OperacionInfo As CLS_OperacionInfo, Optional ByVal AddendaInfo As CLS_AddendaInfo = Nothing,
                                                  Optional ByVal SaveToDb As Boolean = True, Optional ByVal SaveFile As Boolean = True,
                                                  Optional ByVal Notify As Boolean = True) As CLS_ComprobanteInfo
        Dim tx As CLS_SqlCommandWithTransaction = Nothing
        Try
            ' The general configuration is loaded once and kept in MOD_General.gGeneralConfig, so
            ' later calls reuse it without reading the database again.
            If MOD_General.gGeneralConfig Is Nothing Then MOD_General.gGeneralConfig = New CLS_GeneralConfigBAL With {.ConnectionString = ConnectionString}.LoadGeneralConfiguracion()
            Dim cfg = MOD_General.gGeneralConfig
            ' Only version 3.3 is issued. Any other configured version fails before a certificate,
            ' folio or transaction is touched.
            If cfg.CFDVersion <> CLS_GeneralConfigInfo.eCFDVersion.v33 Then Throw New Exception("Sólo se generan comprobantes CFDI 3.3.")
            Dim estuder As CLS_EstuderConfigurationInfo = New CLS_ClientConfiguration().GetConfig()
            Dim emisor As CLS_CompaniaInfo = New CLS_CompaniaBAL With {.ConnectionString = ConnectionString}.GetCompaniaInfo()
            If emisor Is Nothing Then Throw New Exception("No existen datos de la compañia. Favor de revisar su configuración.")
            Dim certBal As New CLS_CertificadoBAL With {.ConnectionString = ConnectionString, .TempPath = TempPath}
            ' The active certificate is chosen by the operation's invoice date, not by today's
            ' date.
            Dim cert As CLS_CertificadoInfo = certBal.GetCertificadoActivo(OperacionInfo.FechaFactura)
            If cert Is Nothing Then Throw New Exception("No existen CERTIFICADOS disponibles para generar CFD. Favor de revisar sus certificados.")
            ' The key file is restored from the database here because GeneraFacturaEx needs it
            ' later to seal the comprobante.
            cert.ResultKeyFile = certBal.RestoreCertificadoFileFromDb(cert)
            certBal.NotifyCertificateExpiration(cert, estuder)

            ' The transaction is opened before the series lookup so that the folio reservation,
            ' the invoice-control row and both saves share it. It is committed only on the
            ' SaveToDb path and rolled back on every other exit.
            tx = New CLS_SqlCommandWithTransaction(ConnectionString)
            Dim serieBal As New CLS_SerieBAL With {.ConnectionString = ConnectionString}
            ' Serie.Serie is used only when a series object is set and FolioSerie is empty;
            ' otherwise FolioSerie wins. For example, Serie "A" with FolioSerie "" looks up "A",
            ' while Serie "A" with FolioSerie "B" looks up "B".
            Dim serieName As String = If(OperacionInfo.Serie IsNot Nothing AndAlso OperacionInfo.FolioSerie = "", OperacionInfo.Serie.Serie, OperacionInfo.FolioSerie)
            ' The last argument is True when nothing will be stored, and the lookup runs inside
            ' the same transaction.
            Dim serie As CLS_SerieInfo = serieBal.GetSerieFolio(serieName, OperacionInfo.FolioNumber, tx, Not SaveToDb)
            If serie Is Nothing Then Throw New Exception(String.Format("La serie especificada en Operacion.FolioSerie no se encontró {0}.", serieName))
            ' The found series replaces the caller's values, so every later step and the stored
            ' operation use its exact name.
            OperacionInfo.Serie = serie
            OperacionInfo.FolioSerie = serie.Serie
            ' The purchased folio quota is checked before stamping (the licence service never grants more here).
            Dim foliosBal As New CLS_FoliosControlBAL With {.ConnectionString = ConnectionString}
            Dim folios As CLS_FoliosControlInfo = foliosBal.GetFoliosControl(tx)
            ' The check fails only when consumed folios exceed purchased ones. With 100 purchased,
            ' 100 consumed still passes and 101 throws.
            If folios Is Nothing OrElse folios.FolioConsumidos > folios.FoliosComprados Then Throw New Exception("No hay folios disponibles. Favor de verificar")
            ' A positive FolioNumber from the caller is kept; otherwise the series' next folio is
            ' used. For example, FolioNumber 0 with NextFolio 57 gives folio 57.
            Dim folio As Integer = If(OperacionInfo.FolioNumber > 0, OperacionInfo.FolioNumber, serie.NextFolio)
            Dim control As New BusinessLayer.Interfaces.CLS_InvoiceControlBAL With {.ConnectionString = ConnectionString}
            ' The control row is keyed by series, folio and RFC. SetAsProcessed marks the same key
            ' after the saves, and both calls share the transaction.
            If SaveToDb Then control.Insert(serie.Serie, folio, serie.Rfc, tx)

            ' Provider settings and proxy data go to the library in one entity. The integrator id
            ' passes through Decodifica_ first, and the proxy port is converted to text.
            Dim pac As New CFDLib.Entities.ConfiguracionEntity With {.HideExchangeRate = cfg.HideExchangeRateXML, .SendToMinetra = cfg.SendCFDIToMinetra,
                .IdIntegrator = LORVAVEX.PROCNASA.Funciones.Decodifica_(cfg.IdIntegrador), .IsProxy = estuder.IsProxy, .ProxyServer = estuder.ProxyServer,
                .ProxyPort = CStr(estuder.ProxyPort), .ProxyUser = estuder.ProxyLogin, .ProxyPassword = estuder.ProxyPass}
            ' Separate provider credentials are read only in production with SolucionFactible. All
            ' providers below also receive cfg.UserName and cfg.Password.
            If cfg.CFDIEnProduccion AndAlso cfg.PSECFDI = CLS_GeneralConfigInfo.ePSECFDI.SolucionFactible Then
                Dim p As EntityObjects.CLS_ConfiguracionPacInfo = New CLS_ConfiguracionPacBAL().GetConfiguracionPAC()
                If p Is Nothing Then Throw New Exception("No se han configurado credenciales de conexión [PAC].")
                pac.UsuarioPAC = p.Usuario : pac.PasswordPAC = p.Password
            End If
            Dim certificado As New CFDLib.Entities.CertificadoEntity With {.Active = cert.Active, .Data = cert.Data, .SerialNumber = cert.SerialNumber,
                .ValidFrom = cert.ValidFrom, .ValidTo = cert.ValidTo, .PrivateKeyLength = cert.PrivateKeyLength}
            ' NextFolio carries the folio chosen above, which may differ from the series' own next
            ' folio when the caller supplied one.
            Dim foliosEnt As New CFDLib.Entities.FoliosEntity With {.ApprovalNumber = serie.ApprovalNumber, .ApprovalYear = serie.ApprovalYear, .FirstFolio = serie.FirstFolio,
                .LastFolio = serie.LastFolio, .NextFolio = folio, .Rfc = serie.Rfc, .SerialKey = serie.SerialKey, .Serie = serie.Serie}
            Dim c As Comprobante = Convert2Comprobante33(OperacionInfo, emisor)
            ' Convert2Comprobante33 leaves Folio unset, so it is assigned here before sealing.
            c.Folio = folio
            ' When TempPath is empty, the system temp folder is used, and the sealed XML is
            ' written there as factura.xml.
            Dim xmlPath As String = Path.Combine(If(TempPath = "", Path.GetTempPath(), TempPath), "factura.xml")
            ' The comprobante is sealed first; the resulting entity is then handed to the chosen
            ' provider for stamping.
            Dim cfd As CFDLib.Entities.CfdEntity = New CFDLib.CFD33().GeneraFacturaEx(certificado, foliosEnt, c, cert.ResultKeyFile, xmlPath, pac, cfg.CFDIEnProduccion)
            Dim cfd33 As New CFDLib.CFD33(), lic As String = LORVAVEX.PROCNASA.[GLOBAL].CONFIG.LicenseCode, prj As String = LORVAVEX.PROCNASA.[GLOBAL].CONFIG.ProjectCode
            ' Each branch returns the stamped entity, which replaces cfd. An unlisted provider
            ' throws, which rolls back the reservation.
            Select Case cfg.PSECFDI
                Case CLS_GeneralConfigInfo.ePSECFDI.Edicom : cfd = cfd33.CertifyInvoiceWithEdicom(c, cfd, pac, cfg.UserName, cfg.Password, cfg.CFDIEnProduccion, lic, prj)
                Case CLS_GeneralConfigInfo.ePSECFDI.ECodex : cfd = cfd33.CertifyInvoiceWithEcodexEx(c, cfd, pac, cfg.UserName, cfg.Password, cfg.CFDIEnProduccion, lic, prj)
                Case CLS_GeneralConfigInfo.ePSECFDI.Konesh : cfd = cfd33.CertifyInvoiceWithKonesh(c, cfd, pac, cfg.UserName, cfg.Password, cfg.CFDIEnProduccion, lic, prj)
                Case CLS_GeneralConfigInfo.ePSECFDI.SolucionFactible : cfd = cfd33.CertifyInvoiceWithSolucionFactible(c, cfd, pac, cfg.UserName, cfg.Password, cfg.CFDIEnProduccion, lic, prj)
                Case CLS_GeneralConfigInfo.ePSECFDI.ComercioDigital : cfd = cfd33.CertifyInvoiceWithComercioDigitalHTML(c, cfd, pac, cfg.UserName, cfg.Password, cfg.CFDIEnProduccion, lic, prj)
                Case CLS_GeneralConfigInfo.ePSECFDI.InvoiceOne : cfd = cfd33.CertifyInvoiceWithInvoiceOne(c, cfd, pac, cfg.UserName, cfg.Password, cfg.CFDIEnProduccion, lic, prj)
                Case Else : Throw New Exception("No se han configurado el PAC para " & CStr(cfg.PSECFDI))
            End Select
            ' An addenda is merged only when it is not a complement (AddendaComplemento 1) and its
            ' type matches. Type 0 on the addenda, or no type on the operation, accepts any
            ' operation.
            If AddendaInfo IsNot Nothing AndAlso AddendaInfo.AddendaComplemento <> 1 AndAlso (AddendaInfo.TipoComprobante = 0 OrElse OperacionInfo.TipoComprobante Is Nothing OrElse AddendaInfo.TipoComprobante = OperacionInfo.TipoComprobante.Id) Then
                ' BookId is set from the series before the addenda is filled, so GetAddendaToCfd
                ' works with the series' book.
                OperacionInfo.BookId = serie.BookId
                GetAddendaToCfd(cfd, OperacionInfo, AddendaInfo)
            End If

            ' Amounts come from the built comprobante, but Iva and the withholdings come from the
            ' operation's stored totals. IsPaid is True only when CondicionesPago equals
            ' "CONTADO", ignoring case.
            Dim r As New CLS_ComprobanteInfo With {.CertificateSerialNumber = cfd.NoCertificado, .CFDXML = cfd.CFDXML.Trim(), .DigitalSeal = cfd.Sello,
                .FolioApprovalNumber = cfd.ApprovalNumber, .FolioApprovalYear = cfd.ApprovalYear, .FolioSeries = serie.Serie, .FolioNumber = folio, .OriginalString = cfd.CadenaOriginal,
                .Version = cfd.Version, .CertificadoSAT = cfd.TimbreFiscalDigital.noCertificadoSAT, .InvoiceDate = c.Fecha, .ReceptorRfc = c.Receptor.Rfc, .ReceptorName = c.Receptor.Nombre,
                .EmisorRFC = c.Emisor.Rfc, .EmisorName = c.Emisor.Nombre, .Email = OperacionInfo.Receptor.Email, .SubTotal = c.SubTotal, .Iva = OperacionInfo.TotalIva,
                .IvaRetenido = OperacionInfo.IvaRetenido, .IsrRetenido = OperacionInfo.IsrRetenido, .Total = c.Total, .OperationType = serie.OperationType, .OperationBookId = serie.BookId,
                .OperationId = OperacionInfo.Id, .SerieId = serie.Id, .Impresiones = OperacionInfo.Impresiones, .IsEspecial = OperacionInfo.IsEspecial,
                .IsPaid = String.Compare(OperacionInfo.CondicionesPago, "CONTADO", True) = 0, .NumeroControl = OperacionInfo.NumeroControl, .NumeroOrden = OperacionInfo.NumeroOrden,
                .NumeroRemision = OperacionInfo.NumeroRemision, .Departamento = OperacionInfo.Departamento, .Moneda = c.Moneda, .Paridad = OperacionInfo.Paridad,
                .UUID = cfd.TimbreFiscalDigital.UUID, .FechaTimbrado = cfd.TimbreFiscalDigital.FechaTimbrado, .PSECFDI = cfg.PSECFDI, .LugarExpedicion = c.LugarExpedicion,
                .IDCliente = OperacionInfo.IDCliente}
            ' The file is named series plus folio, for example "A" and 57 give A57.xml. It is
            ' written before the database save, so it stays even if the save then fails.
            If SaveFile AndAlso Not String.IsNullOrEmpty(MOD_General.gSystemConfig.OutputDirectory) Then
                Directory.CreateDirectory(MOD_General.gSystemConfig.OutputDirectory)
                File.WriteAllText(Path.Combine(MOD_General.gSystemConfig.OutputDirectory, String.Format("{0}{1}.xml", serie.Serie, folio)), r.CFDXML)
            End If
            If SaveToDb Then
                Dim cbal As New CLS_ComprobanteBAL With {.ConnectionString = ConnectionString}
                ' A non-positive result from Save throws, and the catch rolls back the folio
                ' reservation and control row.
                If cbal.Save(r) <= 0 Then Throw New Exception(String.Format("No se ha podido guardar en la tabla de comprobantes el folio: {0}", folio))
                OperacionInfo.IsGenerated = True : OperacionInfo.IsCancelled = False
                OperacionInfo.Version = r.Version : OperacionInfo.UUID = r.UUID : OperacionInfo.FechaTimbrado = r.FechaTimbrado
                OperacionInfo.CfdBookId = r.ComprobanteBookId : OperacionInfo.CfdId = r.Id : OperacionInfo.FolioNumber = folio
                ' A new operation (Id 0) is inserted through Save; an existing one only gets its
                ' UUID data updated through ActualizarUUID. Either way the returned Id is kept.
                OperacionInfo.Id = If(OperacionInfo.Id = 0, Save(serie, OperacionInfo), ActualizarUUID(serie, OperacionInfo))
                ' The comprobante is saved a second time so that it carries the operation Id,
                ' which is known only after the operation is stored.
                r.OperationId = OperacionInfo.Id
                cbal.Save(r)
                control.SetAsProcessed(serie.Serie, folio, serie.Rfc, tx)
                ' After the commit, the transaction is disposed and cleared, so a later failure in
                ' the notice cannot reach the rollback in the catch.
                tx.CommitTransaction() : tx.Dispose() : tx = Nothing
                ' Notices run after the commit and use the folio counts read before this folio was
                ' used.
                If Notify Then foliosBal.NotifyCantidadFolios(folios, estuder)
            Else
                ' Without SaveToDb nothing is stored, but the stamped comprobante is still
                ' returned to the caller.
                tx.RollBackTransaction() : tx.Dispose() : tx = Nothing
            End If
            Return r
        Catch ex As Exception
            If tx IsNot Nothing Then
                ' Rollback errors are swallowed so that the original message is the one rethrown.
                Try : tx.RollBackTransaction() : tx.Dispose() : Catch : End Try
            End If
            ' Logging failures are ignored for the same reason.
            Try : Call New CLS_Bitacora().PushBitacora(1, CLS_BitacoraInfo.eType.Excepcion_General, ex.Message) : Catch : End Try
            ' Only the message is carried into the new exception, prefixed with the method name.
            Throw New Exception(String.Format("CreateCfdWithLORVAVEXLibrary2: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>Fills the addenda from its template (the BAL of its type) and merges it into the stamped CFDI's XML.</summary>
    Public Sub GetAddendaToCfd(ByVal Cfd As CFDLib.Entities.CfdEntity, ByVal OperacionInfo As CLS_OperacionInfo, ByVal AddendaInfo As CLS_AddendaInfo)
        ' The Enertek type code selects its own BAL; every other type uses the generic
        ' CLS_AddendaBAL.
        Dim bal As CLS_AddendaBAL = If(AddendaInfo.AddendaType = BusinessLayer.Addendas.CLS_AddendaEnertekBAL.AddendaTypeCode, New BusinessLayer.Addendas.CLS_AddendaEnertekBAL(), New CLS_AddendaBAL())
        ' Parsing fills the addenda from the operation and stamped CFDI, and it must run before
        ' the merge writes it into the XML.
        bal.ParseAddendaXml(Cfd, OperacionInfo, AddendaInfo)
        bal.MergeCfdAndAddenda(Cfd, AddendaInfo)
    End Sub

    ''' <summary>Prints the pre-invoice (no CFDI yet): its stored header as a PDF spooled into Temp/Impresion/Prefacturas.</summary>
    Public Sub PrintPrefactura(ByVal OperacionInfo As CLS_OperacionInfo)
        ' The series' book is used when a series with a positive BookId is set; otherwise the
        ' operation's own BookId is used.
        Dim bookId As Integer = If(OperacionInfo.Serie IsNot Nothing AndAlso OperacionInfo.Serie.BookId > 0, OperacionInfo.Serie.BookId, OperacionInfo.BookId)
        Dim dt As DataTable = New CLS_ComprobanteBAL With {.ConnectionString = ConnectionString}.GetOperationDataTable(bookId, OperacionInfo.Id)
        Dim ds As New DataSet
        ' When no table comes back, the report gets an empty DataSet.
        If dt IsNot Nothing Then ds.Tables.Add(dt)
        ' When TempDirectory is empty, the system temp folder is used; the Impresion\Prefacturas
        ' subfolders are created if missing.
        Dim dir As String = Path.Combine(If(String.IsNullOrEmpty(MOD_General.gSystemConfig.TempDirectory), Path.GetTempPath(), MOD_General.gSystemConfig.TempDirectory), "Impresion", "Prefacturas")
        Directory.CreateDirectory(dir)
        Dim rpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument()
        rpt.SetDataSource(ds)
        ' The parameter and the file name both join series and Id, for example "A" and 15 give
        ' "A15" and A15.pdf.
        rpt.SetParameterValue("Prefactura", OperacionInfo.FolioSerie & OperacionInfo.Id)
        rpt.ExportOptions.DestinationOptions = New CrystalDecisions.Shared.DiskFileDestinationOptions() With {.DiskFileName = Path.Combine(dir, String.Format("{0}{1}.pdf", OperacionInfo.FolioSerie, OperacionInfo.Id))}
        rpt.Export()
    End Sub

    ''' <summary>The operation number (NUM_DOC) of the series' operation with that folio; "0" when there is none.</summary>
    Public Function GetOperacionByFolioNumber(ByVal SerieInfo As CLS_SerieInfo, ByVal FolioNumber As String) As String
        ' A missing series gives "0", the same value as an operation that is not found.
        If SerieInfo Is Nothing Then Return "0"
        Dim o As CLS_OperacionInfo = New CLS_OperacionDAO With {.ConnectionString = ConnectionString}.GetOperacionPolizaCXCByFolioNumber(SerieInfo, FolioNumber)
        Return If(o Is Nothing, "0", CStr(o.Id))
    End Function
End Class

''' <summary>
''' Builds CFDI 3.3 comprobantes from operations, with the helpers for tax rates and optional text
''' attributes.
''' </summary>
Public Module MOD_Cfdi33
    ''' <summary>The CFDI 3.3 of the operation: issuer, receiver, lines with their taxes and the totals worked out from the lines.</summary>
    Public Function Convert2Comprobante33(ByVal OperacionInfo As CLS_OperacionInfo, ByVal EmisorInfo As CLS_CompaniaInfo) As Comprobante
        ' With no comprobante type, the operation is treated as an invoice.
        Dim tipo As Integer = If(OperacionInfo.TipoComprobante Is Nothing, CFDLib.TipoOperacion.Factura, OperacionInfo.TipoComprobante.TipoOperacion)
        ' Type values 1 to 4 map to I, E, T and P; any other value becomes I. An empty currency
        ' becomes MXN.
        Dim c As New Comprobante With {.Serie = OperacionInfo.FolioSerie, .Fecha = OperacionInfo.InvoiceDate, .CondicionesDePago = NullIfEmpty(OperacionInfo.CondicionesPago),
            .LugarExpedicion = OperacionInfo.ExpedidoEn.CodigoPostal, .TipoDeComprobante = If(tipo >= 1 AndAlso tipo <= 4, CStr(Choose(tipo, "I", "E", "T", "P")), "I"),
            .Moneda = If(OperacionInfo.Moneda = "", "MXN", OperacionInfo.Moneda)}
        c.Emisor = New Emisor With {.Rfc = EmisorInfo.Rfc, .Nombre = EmisorInfo.RazonSocial}
        ' For payments, UsoCFDI is fixed to P01 whatever the operation holds.
        c.Receptor = New Receptor With {.Rfc = OperacionInfo.Receptor.Rfc, .Nombre = NullIfEmpty(OperacionInfo.Receptor.RazonSocial), .UsoCFDI = If(tipo = CFDLib.TipoOperacion.Pago, "P01", OperacionInfo.UsoCFDI),
            .ResidenciaFiscal = NullIfEmpty(OperacionInfo.ResidenciaFiscal), .NumRegIdTrib = NullIfEmpty(OperacionInfo.NumRegIdTrib)}
        ' A payment has currency XXX and a single zero-amount concept, with no taxes, totals,
        ' FormaPago or MetodoPago.
        If tipo = CFDLib.TipoOperacion.Pago Then
            c.Moneda = "XXX"
            c.Conceptos.Add(New Concepto With {.ClaveProdServ = "84111506", .Cantidad = 1, .ClaveUnidad = "ACT", .Descripcion = "Pago", .ValorUnitario = 0, .Importe = 0})
            Return c
        End If
        c.FormaPago = NullIfEmpty(OperacionInfo.FormaPago) : c.MetodoPago = NullIfEmpty(OperacionInfo.MetodoPago)
        ' The exchange rate is set only for foreign currency with a positive parity; otherwise it
        ' is left out.
        If c.Moneda <> "MXN" AndAlso OperacionInfo.Paridad > 0 Then c.TipoCambio = OperacionInfo.Paridad
        Dim tras As New List(Of Traslado), rets As New List(Of Retencion), descuento As Decimal = 0
        ' Lines flagged ExcluirDelCFD add nothing to the concepts, taxes or totals.
        For Each d In OperacionInfo.Detalle.Where(Function(x) Not x.ExcluirDelCFD)
            ' A stored non-zero Importe wins; otherwise quantity times unit price is rounded to 2
            ' decimals with banker's rounding. For example, 3 × 10.555 = 31.665 gives 31.66.
            Dim importe As Decimal = If(d.Importe <> 0, d.Importe, Math.Round(d.Cantidad * d.ValorUnitario, 2))
            ' Every tax base is the amount after the line discount, for example 1000 − 50 = 950.
            Dim baseImp As Decimal = importe - d.DescuentoImporte
            Dim k As New Concepto With {.ClaveProdServ = d.ClaveProdServ, .NoIdentificacion = NullIfEmpty(d.Identificacion), .Cantidad = d.Cantidad, .ClaveUnidad = d.ClaveUnidad,
                .Unidad = NullIfEmpty(d.Unidades), .Descripcion = d.Descripcion, .ValorUnitario = d.ValorUnitario, .Importe = importe,
                .Descuento = If(d.DescuentoImporte > 0, d.DescuentoImporte, CType(Nothing, Decimal?))}
            Dim t As New List(Of Traslado), r As New List(Of Retencion)
            ' The IVA transfer is added when either its amount or its percent is non-zero, so a 0%
            ' line with zero amount is not emitted.
            If d.IvaImporte <> 0 OrElse d.IvaPorciento <> 0 Then t.Add(New Traslado With {.Base = baseImp, .Impuesto = "002", .TipoFactor = "Tasa", .TasaOCuota = Rate(d.IvaPorciento), .Importe = d.IvaImporte})
            ' IEPS is added only when its amount is non-zero.
            If d.IepsImporte <> 0 Then t.Add(New Traslado With {.Base = baseImp, .Impuesto = "003", .TipoFactor = "Tasa", .TasaOCuota = Rate(d.IepsPorcentaje), .Importe = d.IepsImporte})
            ' The withholding rate is derived from the amounts and rounded to 6 decimals: 106.67
            ' on a base of 1000 gives 0.10667. A zero base divides by 1 instead.
            If d.IVARetImporte <> 0 Then r.Add(New Retencion With {.Base = baseImp, .Impuesto = "002", .TipoFactor = "Tasa", .TasaOCuota = Math.Round(d.IVARetImporte / If(baseImp = 0, 1, baseImp), 6), .Importe = d.IVARetImporte})
            If d.ISRRetImporte <> 0 Then r.Add(New Retencion With {.Base = baseImp, .Impuesto = "001", .TipoFactor = "Tasa", .TasaOCuota = Math.Round(d.ISRRetImporte / If(baseImp = 0, 1, baseImp), 6), .Importe = d.ISRRetImporte})
            ' A line gets its Impuestos node only when it has at least one tax, and empty lists
            ' are left as Nothing.
            If t.Count + r.Count > 0 Then k.Impuestos = New Impuestos With {.Traslados = If(t.Count > 0, t, Nothing), .Retenciones = If(r.Count > 0, r, Nothing)}
            c.Conceptos.Add(k) : tras.AddRange(t) : rets.AddRange(r)
            ' SubTotal adds amounts before discount; the discounts are summed separately for the
            ' header.
            c.SubTotal += importe : descuento += d.DescuentoImporte
        Next
        ' Transfers are grouped by tax and rate. Two 16% IVA lines of 16 and 32 become one
        ' transfer of 48, with no Base set.
        Dim tt = tras.GroupBy(Function(x) x.Impuesto & "|" & x.TasaOCuota.ToString()).Select(Function(g) New Traslado With {.Impuesto = g.First().Impuesto, .TipoFactor = "Tasa", .TasaOCuota = g.First().TasaOCuota, .Importe = g.Sum(Function(x) x.Importe.Value)}).ToList()
        ' Withholdings are grouped by tax only, so different rates of the same tax add into one
        ' entry.
        Dim rr = rets.GroupBy(Function(x) x.Impuesto).Select(Function(g) New Retencion With {.Impuesto = g.Key, .Importe = g.Sum(Function(x) x.Importe.Value)}).ToList()
        If tt.Count + rr.Count > 0 Then c.Impuestos = New Impuestos With {.Traslados = If(tt.Count > 0, tt, Nothing), .Retenciones = If(rr.Count > 0, rr, Nothing),
            .TotalImpuestosTrasladados = If(tt.Count > 0, tt.Sum(Function(x) x.Importe.Value), CType(Nothing, Decimal?)), .TotalImpuestosRetenidos = If(rr.Count > 0, rr.Sum(Function(x) x.Importe.Value), CType(Nothing, Decimal?))}
        If descuento > 0 Then c.Descuento = descuento
        ' The total is subtotal minus discount plus transfers minus withholdings. For example,
        ' 1000 − 50 + 152 − 10 = 1092.
        c.Total = c.SubTotal - descuento + tt.Sum(Function(x) x.Importe.Value) - rr.Sum(Function(x) x.Importe.Value)
        Return c
    End Function

    Private Function Rate(p As Decimal) As Decimal
        ' Values above 1 are read as percents and values up to 1 as rates already. So 16 becomes
        ' 0.16, 0.16 stays 0.16, and 1 stays 1.
        Return Math.Round(If(p > 1, p / 100D, p), 6)
    End Function

    Private Function NullIfEmpty(s As String) As String
        ' Blank or whitespace text becomes Nothing, so the optional attribute is left out of the
        ' comprobante.
        Return If(String.IsNullOrWhiteSpace(s), Nothing, s)
    End Function
End Module
