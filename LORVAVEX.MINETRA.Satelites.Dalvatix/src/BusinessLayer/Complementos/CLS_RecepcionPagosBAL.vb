Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Complementos
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer

Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Dalvatix
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.PROCNASA

Imports CFDLib.Entities.Cfd33
Imports CFDLib.Entities.Complementos.RecepcionPagos

Namespace BusinessLayer.Complementos

    Partial Public Class CLS_RecepcionPagosBAL

        ''' <summary>
        ''' Holds the operation id returned by Save or ActualizarUUID, so the comprobante can be
        ''' linked to it in a second save. Being an instance field, it keeps the last value after
        ''' the call returns.
        ''' </summary>
        Private IdOperacionNueva As Integer

        ''' <summary>
        ''' Returns either the existing non-cancelled comprobante for OperacionInfo.Id or the newly
        ''' generated and saved one. Pagos becomes the Pagos list of the complement. Passing
        ''' p_ComprobanteInfo switches to update mode, which reuses that record's folio, id, series,
        ''' book, operation id and invoice date instead of reserving new ones. OperacionInfo is
        ''' mutated throughout: dates, folio, ids, UUID and generated/cancelled flags are written
        ''' back into it.
        ''' </summary>
        Public Function CreateCfdWithLorvavexLibrary2(ByVal OperacionInfo As CLS_OperacionInfo,
                                                  ByVal Pagos As List(Of CLS_Pago),
                                                  Optional ByVal AddendaInfo As CLS_AddendaInfo = Nothing,
                                                  Optional ByVal p_ComprobanteInfo As CLS_ComprobanteInfo = Nothing) As CLS_ComprobanteInfo

            Dim vResponseObj As CLS_ComprobanteInfo = Nothing
            ' Stays Nothing until the series lookup step, so both catch blocks test it before
            ' attempting a rollback; errors raised earlier skip the rollback entirely.
            Dim vSqlTransaction As PROCNASA.DataAccess.CLS_SqlCommandWithTransaction = Nothing
            ' Receives the message of any addenda failure, so a broken addenda does not stop the
            ' comprobante from being stamped and saved.
            Dim currAddendaMsg As String = String.Empty
            ' Used both to attach the addenda and to save or update the operation after the
            ' comprobante is stored.
            Dim vOperationBAL As New CLS_OperacionBAL()

            Try

                Dim isUpdate As Boolean = False
                Dim currentDate As Date
                ' Update mode is chosen purely by the presence of p_ComprobanteInfo; its contents
                ' are read later for folio, id and date.
                If Not p_ComprobanteInfo Is Nothing Then
                    isUpdate = True
                End If

                Dim vComprobanteBAL As New CLS_ComprobanteBAL() With {
                    .ConnectionString = Me.ConnectionString
                }

                Dim vComprobante As CLS_ComprobanteInfo = Nothing
                ' The application start-up folder serves as the certificate temp path and as the
                ' folder where factura.xml is written.
                Dim vWorkingPath As String = Application.StartupPath
                Dim vSaveFile As Boolean = True
                ' vSaveToDb is set True here and not reassigned, so the guarded folio insert,
                ' comprobante save and SetAsProcessed blocks always run.
                Dim vSaveToDb As Boolean = True

                Dim vOperacionBAL As New CLS_OperacionBAL()
                ' InvoiceDate starts as FechaFactura and is only replaced if an existing
                ' comprobante is found below.
                OperacionInfo.InvoiceDate = OperacionInfo.FechaFactura

                ' Only operations that already have an id are checked for a prior comprobante,
                ' looked up by series, id and the fixed argument 12.
                If (OperacionInfo.Id > 0) Then
                    vComprobante = vComprobanteBAL.GetComprobante(OperacionInfo.FolioSerie, OperacionInfo.Id, 12)

                    If Not vComprobante Is Nothing Then
                        ' A non-cancelled comprobante short-circuits generation. Its NumeroControl
                        ' is wrapped in asterisks (for example "A100" becomes "***A100***"), and
                        ' its series, folio and date are copied back into OperacionInfo before
                        ' returning. A cancelled one falls through, so a new comprobante is
                        ' generated with IsCancelled copied onto the operation.
                        If vComprobante.IsCancelled = False Then
                            vComprobante.NumeroControl = String.Format("***{0}***", vComprobante.NumeroControl)

                            If Not vComprobante Is Nothing Then
                                OperacionInfo.FolioSerie = vComprobante.FolioSeries
                                OperacionInfo.FolioNumber = vComprobante.FolioNumber
                                OperacionInfo.InvoiceDate = vComprobante.InvoiceDate
                                Return vComprobante
                            End If
                        End If

                        OperacionInfo.IsCancelled = vComprobante.IsCancelled
                    End If
                End If

                Dim vLorvavexConfigBAL As New CLS_ClientConfiguration()
                ' Supplies the proxy settings for the certification call and the target of the
                ' certificate-expiration and folio-quota notifications.
                Dim vLorvavexConfig As CLS_EstuderConfigurationInfo = vLorvavexConfigBAL.GetConfig()

                '----- Datos en duro ----------
                If gGeneralConfig Is Nothing Then
                    ' gGeneralConfig is loaded lazily and reused while it stays non-Nothing; every
                    ' later branch on CFD version and provider reads it.
                    Dim vConfigBAL As New CLS_GeneralConfigBAL() With {.ConnectionString = ConnectionString}
                    gGeneralConfig = vConfigBAL.LoadGeneralConfiguracion()
                End If

                '-------Emisor -----------
                Dim vCompaniaBAL As New CLS_CompaniaBAL() With {.ConnectionString = ConnectionString}
                Dim vEmisorInfo As CLS_CompaniaInfo = vCompaniaBAL.GetCompaniaInfo()

                ' Raised before any transaction exists, so the outer handler only logs and
                ' rethrows.
                If vEmisorInfo Is Nothing Then Throw New Exception("No existen datos de la compañia. Favor de revisar su configuración.")
                '---- Cert Info ----
                Dim vCertificadoBal As New CLS_CertificadoBAL() With {.ConnectionString = ConnectionString, .TempPath = vWorkingPath}
                ' The certificate is chosen by the invoice date, so a back-dated operation can
                ' select a different certificate than today's.
                Dim vCertInfo As CLS_CertificadoInfo = vCertificadoBal.GetCertificadoActivo(OperacionInfo.FechaFactura)
                If vCertInfo Is Nothing Then Throw New Exception("No existen CERTIFICADOS disponibles para generar CFD. Favor de revisar sus certificados.")

                '*** Formar el archivo llave ***
                vCertInfo.ResultKeyFile = vCertificadoBal.RestoreCertificadoFileFromDb(vCertInfo)
                ' Expiration is only notified here; an expiring certificate does not stop
                ' generation.
                vCertificadoBal.NotifyCertificateExpiration(vCertInfo, vLorvavexConfig)
                '-------------------------------

                vSqlTransaction = New PROCNASA.DataAccess.CLS_SqlCommandWithTransaction(ConnectionString)

                ' From here on, folio work runs inside vSqlTransaction, which is committed only
                ' after the comprobante and operation are saved.
                Dim vSerieBal As New CLS_SerieBAL() With {.ConnectionString = ConnectionString}

                ' The series lookup runs inside the transaction and is told whether this is an
                ' update. The result is stored on OperacionInfo before the Nothing check.
                Dim vSerieInfo As CLS_SerieInfo = vSerieBal.GetSerieFolio(OperacionInfo.FolioSerie, OperacionInfo.FolioNumber, vSqlTransaction, isUpdate)
                OperacionInfo.Serie = vSerieInfo

                If (vSerieInfo Is Nothing) Then Throw New Exception(String.Format("La serie especificada en Operacion.FolioSerie no se encontró {0}.", OperacionInfo.FolioSerie))


                '--- CFD Folio -----
                Dim vFoliosControlBal As New CLS_FoliosControlBAL()
                Dim vFoliosControl As New CLS_FoliosControlInfo()

                ' For 3.3 the purchased-folio quota is the limit, and it fails only when consumed
                ' exceeds purchased. For example, 100 consumed of 100 passes, while 101 of 100
                ' throws.
                If gGeneralConfig.CFDVersion = CLS_GeneralConfigInfo.eCFDVersion.v33 Then
                    vFoliosControl = vFoliosControlBal.GetFoliosControl(vSqlTransaction)
                    If vFoliosControl.FolioConsumidos > vFoliosControl.FoliosComprados Then Throw New Exception(String.Format("No hay folios disponibles. Favor de verificar", OperacionInfo.FolioSerie))
                End If

                Dim vFolioNumber As Integer

                ' Folio selection: an explicit OperacionInfo.FolioNumber above zero wins,
                ' otherwise the series' NextFolio is used, and update mode overrides both. For
                ' example, FolioNumber "0" with NextFolio 57 gives 57, but with
                ' p_ComprobanteInfo.FolioNumber 40 it gives 40.
                If CDbl(OperacionInfo.FolioNumber) > 0 Then
                    vFolioNumber = CInt(OperacionInfo.FolioNumber)
                Else
                    vFolioNumber = CInt(vSerieInfo.NextFolio)
                End If

                If isUpdate Then
                    vFolioNumber = CInt(p_ComprobanteInfo.FolioNumber)
                End If

                Dim vFolioControlBal As Interfaces.CLS_InvoiceControlBAL = New Interfaces.CLS_InvoiceControlBAL() With {.ConnectionString = Me.ConnectionString}

                If vSaveToDb Then
                    If Not isUpdate Then
                        ' A new folio is recorded in the invoice-control table inside the
                        ' transaction. Update mode skips this because its folio was recorded when
                        ' first issued. The row is marked processed just before commit.
                        vFolioControlBal.Insert(vSerieInfo.Serie, vFolioNumber, vSerieInfo.Rfc, vSqlTransaction)
                    End If
                End If

                Dim vCfdCurrencyBAL As New Business.CLS_CFDIMonedaBAL()
                Dim vConfigPAC As CFDLib.Entities.ConfiguracionEntity

                ' Amounts in the generated CFD use two decimal places.
                Dim vDecimales As Integer = 2
                ' Integrator and credential values are kept encoded in the general configuration
                ' and pass through Funciones.Decodifica_ before reaching the library.
                vConfigPAC = New CFDLib.Entities.ConfiguracionEntity With {
                    .CantidadDecimalesEnCFD = CShort(vDecimales),
                    .HideExchangeRate = gGeneralConfig.HideExchangeRateXML,
                    .SellarComprobante = True,
                    .IdIntegrator = IIf(gGeneralConfig.CFDIEnProduccion,
                                        Funciones.Decodifica_(gGeneralConfig.IdIntegrador),
                                        Funciones.Decodifica_(gGeneralConfig.IdIntegrador)),
                    .SendToMinetra = gGeneralConfig.SendCFDIToMinetra
                    }
                With vConfigPAC
                    ' Outside production, fixed test values replace the decoded credentials, so
                    ' production secrets are only read when CFDIEnProduccion is set.
                    .Konesh_token = IIf(gGeneralConfig.CFDIEnProduccion, Funciones.Decodifica_(gGeneralConfig.Konesh_token), "TKN_LORVAVEX_TEST")
                    .Konesh_cuenta = IIf(gGeneralConfig.CFDIEnProduccion, Funciones.Decodifica_(gGeneralConfig.Konesh_cuenta), "CTA_LORVAVEX_TEST")
                    .Konesh_usuario = IIf(gGeneralConfig.CFDIEnProduccion, Funciones.Decodifica_(gGeneralConfig.Konesh_usuario), "USR_LORVAVEX_TEST")
                    .Konesh_password = IIf(gGeneralConfig.CFDIEnProduccion, Funciones.Decodifica_(gGeneralConfig.Konesh_password), "PSW_LORVAVEX_TEST")
                    ' Proxy settings come from the client configuration, not the general
                    ' configuration.
                    .IsProxy = vLorvavexConfig.IsProxy
                    .ProxyServer = vLorvavexConfig.ProxyServer
                    .ProxyPort = vLorvavexConfig.ProxyPort
                    .ProxyUser = vLorvavexConfig.ProxyLogin
                    .ProxyPassword = vLorvavexConfig.ProxyPass
                End With
                ' This provider needs separate PAC credentials, and only in production. If none
                ' are configured, the method throws before any stamping is attempted.
                If gGeneralConfig.CFDIEnProduccion AndAlso gGeneralConfig.PSECFDI = CLS_GeneralConfigInfo.ePSECFDI.SolucionFactible Then
                    Dim vConfigPacBAL As New CLS_ConfiguracionPacBAL()
                    Dim vConfigPacInfo As CLS_ConfiguracionPacInfo = vConfigPacBAL.GetConfiguracionPAC()

                    If Not vConfigPacInfo Is Nothing Then
                        vConfigPAC.UsuarioPAC = vConfigPacInfo.Usuario
                        vConfigPAC.PasswordPAC = vConfigPacInfo.Password
                    Else
                        Throw New Exception("No se han configurado credenciales de conexión [PAC].")
                    End If
                End If
                ' Copies the active certificate's fields into the library's entity; the private
                ' key travels separately as the restored key file.
                Dim vCertificado As New CFDLib.Entities.CertificadoEntity

                With vCertificado
                    .Active = vCertInfo.Active
                    .Data = vCertInfo.Data
                    .SerialNumber = vCertInfo.SerialNumber
                    .ValidFrom = vCertInfo.ValidFrom
                    .ValidTo = vCertInfo.ValidTo
                    .PrivateKeyLength = vCertInfo.PrivateKeyLength
                End With

                ' NextFolio here is the folio chosen above, not the series' stored counter, so the
                ' range check tests the folio actually being issued.
                Dim vFolios As New CFDLib.Entities.FoliosEntity

                With vFolios
                    .ApprovalNumber = vSerieInfo.ApprovalNumber
                    .ApprovalYear = vSerieInfo.ApprovalYear
                    .FirstFolio = vSerieInfo.FirstFolio
                    .LastFolio = vSerieInfo.LastFolio
                    .NextFolio = vFolioNumber
                    .Rfc = vSerieInfo.Rfc
                    .SerialKey = vSerieInfo.SerialKey
                    .Serie = vSerieInfo.Serie

                    ' The series range limit applies only to versions other than 3.3, which relies
                    ' on the purchased-folio quota instead. For example, LastFolio 500 with folio
                    ' 501 throws on older versions.
                    If (.NextFolio > .LastFolio) And (gGeneralConfig.CFDVersion <> CLS_GeneralConfigInfo.eCFDVersion.v33) Then
                        Throw New Exception(String.Format("No hay folios disponibles para la serie [{0}]. Favor de verificar su serie.", vSerieInfo.Serie))
                    End If
                End With

                Dim vCFDComprobante As New CFDLib.Entities.Cfd33.Comprobante()

                ' The comprobante is rebuilt from the operation and issuer, replacing the instance
                ' created just above, and its Folio is then forced to the chosen folio.
                vCFDComprobante = Convert2Comprobante33(OperacionInfo, vEmisorInfo)
                vCFDComprobante.Folio = vFolioNumber


                ' The complement container is created only if conversion left it empty, then the
                ' payment-receipt complement is attached with the caller's payments.
                If vCFDComprobante.Complemento Is Nothing Then vCFDComprobante.Complemento = New Complemento()
                vCFDComprobante.Complemento.RecepcionPagos = New CLS_RecepcionPagos()
                vCFDComprobante.Complemento.RecepcionPagos.Version = "1.0"
                vCFDComprobante.Complemento.RecepcionPagos.Pagos = Pagos

                Try

                    Dim vLorvavexKeyFile As String = vCertInfo.ResultKeyFile
                    Dim vXmlPath As String = String.Format("{0}\factura.xml", vWorkingPath)

                    Dim sucursalBAL As New CLS_SucursalBAL()
                    ' Only branches flagged as default are considered, and the first one's time
                    ' zone is used.
                    Dim vSucursal = sucursalBAL.GetSucursales().Where(Function(x) x.IsDefault) _
                        .ToList()

                    ' When a default branch has a time-zone id, Fecha is converted into that
                    ' Windows time zone. An unknown id makes the conversion throw, which rolls the
                    ' transaction back through the handlers.
                    If vSucursal IsNot Nothing AndAlso vSucursal.Count > 0 AndAlso Not String.IsNullOrWhiteSpace(vSucursal(0).ZonaHoraria) Then
                        vCFDComprobante.Fecha = TimeZoneInfo.ConvertTimeBySystemTimeZoneId(vCFDComprobante.Fecha, vSucursal(0).ZonaHoraria)
                        vCFDComprobante.Fecha = vCFDComprobante.Fecha
                    Else
                        vCFDComprobante.Fecha = vCFDComprobante.Fecha
                    End If

                    ' Remains Nothing for any version other than 3.3, which leads to the "No se
                    ' pudo generar" exception instead of a saved comprobante.
                    Dim vCFDResponse As CFDLib.Entities.CfdEntity = Nothing

                    Select Case gGeneralConfig.CFDVersion
                        Case CLS_GeneralConfigInfo.eCFDVersion.v2

                        Case CLS_GeneralConfigInfo.eCFDVersion.v33
                            Dim vCFD33 As New CFDLib.CFD33()
                            ' Produces the sealed CFD from the certificate, folio data,
                            ' comprobante, key file, XML path and library configuration; this
                            ' result is the input to certification below.
                            vCFDResponse = vCFD33.GeneraFacturaEx(vCertificado,
                                    vFolios,
                                    vCFDComprobante,
                                    vLorvavexKeyFile,
                                    vXmlPath,
                                    vConfigPAC,
                                    gGeneralConfig.CFDIEnProduccion)

                    End Select

                    ' The converted date is copied onto the response because the saved InvoiceDate
                    ' is taken from the response, not from the comprobante.
                    If Not vCFDResponse Is Nothing Then vCFDResponse.Fecha = vCFDComprobante.Fecha

                    If gGeneralConfig.CFDVersion = CLS_GeneralConfigInfo.eCFDVersion.v33 Then

                        Dim vCfd33 As New CFDLib.CFD33()

                        ' Each provider call receives the sealed response and returns the
                        ' certified one, replacing vCFDResponse. Provider values not listed here,
                        ' including Certifika and ECLIPSE, reach Case Else and throw.
                        Select Case gGeneralConfig.PSECFDI
                            Case CLS_GeneralConfigInfo.ePSECFDI.Edicom
                                vCFDResponse = vCfd33.CertifyInvoiceWithEdicom(
                                    vCFDComprobante,
                                    vCFDResponse,
                                    vConfigPAC,
                                    gGeneralConfig.UserName,
                                    gGeneralConfig.Password,
                                    gGeneralConfig.CFDIEnProduccion,
                                    LORVAVEX.PROCNASA.[GLOBAL].CONFIG.LicenseCode,
                                    LORVAVEX.PROCNASA.[GLOBAL].CONFIG.ProjectCode)
                            Case CLS_GeneralConfigInfo.ePSECFDI.ECodex
                                vCFDResponse = vCfd33.CertifyInvoiceWithEcodexEx(vCFDComprobante,
                                    vCFDResponse,
                                    vConfigPAC,
                                    gGeneralConfig.UserName,
                                    gGeneralConfig.Password,
                                    gGeneralConfig.CFDIEnProduccion,
                                    LORVAVEX.PROCNASA.[GLOBAL].CONFIG.LicenseCode,
                                    LORVAVEX.PROCNASA.[GLOBAL].CONFIG.ProjectCode)

                            Case CLS_GeneralConfigInfo.ePSECFDI.Konesh
                                vCFDResponse = vCfd33.CertifyInvoiceWithKonesh(
                                    vCFDComprobante,
                                    vCFDResponse,
                                    vConfigPAC,
                                    gGeneralConfig.UserName,
                                    gGeneralConfig.Password,
                                    gGeneralConfig.CFDIEnProduccion,
                                    LORVAVEX.PROCNASA.[GLOBAL].CONFIG.LicenseCode,
                                    LORVAVEX.PROCNASA.[GLOBAL].CONFIG.ProjectCode)

                            Case CLS_GeneralConfigInfo.ePSECFDI.SolucionFactible
                                vCFDResponse = vCfd33.CertifyInvoiceWithSolucionFactible(
                                    vCFDComprobante,
                                    vCFDResponse,
                                    vConfigPAC,
                                    gGeneralConfig.UserName,
                                    gGeneralConfig.Password,
                                    gGeneralConfig.CFDIEnProduccion,
                                    LORVAVEX.PROCNASA.[GLOBAL].CONFIG.LicenseCode,
                                    LORVAVEX.PROCNASA.[GLOBAL].CONFIG.ProjectCode)

                            Case CLS_GeneralConfigInfo.ePSECFDI.ComercioDigital
                                vCFDResponse = vCfd33.CertifyInvoiceWithComercioDigitalHTML(
                                    vCFDComprobante,
                                    vCFDResponse,
                                    vConfigPAC,
                                    gGeneralConfig.UserName,
                                    gGeneralConfig.Password,
                                    gGeneralConfig.CFDIEnProduccion,
                                    LORVAVEX.PROCNASA.[GLOBAL].CONFIG.LicenseCode,
                                    LORVAVEX.PROCNASA.[GLOBAL].CONFIG.ProjectCode)

                            Case CLS_GeneralConfigInfo.ePSECFDI.InvoiceOne
                                vCFDResponse = vCfd33.CertifyInvoiceWithInvoiceOne(
                                    vCFDComprobante,
                                    vCFDResponse,
                                    vConfigPAC,
                                    gGeneralConfig.UserName,
                                    gGeneralConfig.Password,
                                    gGeneralConfig.CFDIEnProduccion,
                                    LORVAVEX.PROCNASA.[GLOBAL].CONFIG.LicenseCode,
                                    LORVAVEX.PROCNASA.[GLOBAL].CONFIG.ProjectCode)
                            Case Else
                                Throw New Exception("No se han configurado el PAC para " & CStr(gGeneralConfig.PSECFDI))
                        End Select
                    End If


                    Try
                        ' The addenda is applied only when AddendaComplemento is not 1 and its
                        ' TipoComprobante is 0 or equals the operation's type. A TipoComprobante
                        ' of 0 therefore applies to every operation type. The series' BookId is
                        ' set on the operation first so the addenda lookup has it.
                        If Not AddendaInfo Is Nothing Then
                            '-------------------------buscar la addenda
                            If (AddendaInfo.AddendaComplemento <> 1) AndAlso (AddendaInfo.TipoComprobante = 0 Or AddendaInfo.TipoComprobante = OperacionInfo.TipoComprobante.Id) Then
                                OperacionInfo.BookId = vSerieInfo.BookId
                                vOperationBAL.GetAddendaToCfd(vCFDResponse, OperacionInfo, AddendaInfo)
                            End If
                        End If
                    Catch ex As Exception
                        ' Addenda errors are caught here so they cannot roll back a comprobante
                        ' that has already been certified.
                        currAddendaMsg = ex.Message
                    End Try

                    If Not vCFDResponse Is Nothing Then

                        ''generar el comprobante
                        vComprobante = New CLS_ComprobanteInfo()

                        vComprobante.CertificateSerialNumber = vCFDResponse.NoCertificado
                        ' The stored XML is trimmed of surrounding whitespace.
                        vComprobante.CFDXML = vCFDResponse.CFDXML.Trim
                        vComprobante.DigitalSeal = vCFDResponse.Sello
                        vComprobante.FolioApprovalNumber = vCFDResponse.ApprovalNumber
                        vComprobante.FolioApprovalYear = vCFDResponse.ApprovalYear
                        vComprobante.FolioSeries = vCFDResponse.Serie
                        vComprobante.FolioNumber = vCFDResponse.Folio
                        vComprobante.OriginalString = vCFDResponse.CadenaOriginal
                        vComprobante.Version = vCFDResponse.Version

                        ' Stamp data (SAT certificate, UUID, stamp date) is read from
                        ' TimbreFiscalDigital, so a response without a stamp fails here and the
                        ' transaction rolls back.
                        vComprobante.CertificadoSAT = vCFDResponse.TimbreFiscalDigital.noCertificadoSAT
                        vComprobante.InvoiceDate = vCFDResponse.Fecha
                        vComprobante.ReceptorRfc = vCFDComprobante.Receptor.Rfc
                        vComprobante.ReceptorName = vCFDComprobante.Receptor.Nombre
                        vComprobante.EmisorRFC = vCFDComprobante.Emisor.Rfc
                        vComprobante.EmisorName = vCFDComprobante.Emisor.Nombre
                        vComprobante.Email = OperacionInfo.Receptor.Email
                        vComprobante.SubTotal = OperacionInfo.Subtotal
                        vComprobante.Iva = OperacionInfo.TotalIva
                        vComprobante.Total = OperacionInfo.TotalImporte
                        vComprobante.IsCancelled = False
                        vComprobante.IsSent = False
                        vComprobante.OperationType = OperacionInfo.TipoComprobante.Id
                        vComprobante.OperationBookId = vSerieInfo.BookId
                        vComprobante.OperationId = OperacionInfo.Id
                        vComprobante.SerieId = vSerieInfo.Id
                        vComprobante.Impresiones = OperacionInfo.Impresiones
                        vComprobante.IsEspecial = OperacionInfo.IsEspecial
                        ' Marked as paid only when CondicionesPago equals "CONTADO" ignoring case,
                        ' so "contado" counts but "CONTADO 30 DIAS" does not.
                        vComprobante.IsPaid = String.Compare(OperacionInfo.CondicionesPago, "CONTADO", True) = 0
                        vComprobante.NumeroControl = OperacionInfo.NumeroControl
                        vComprobante.NumeroOrden = OperacionInfo.NumeroOrden
                        vComprobante.NumeroRemision = OperacionInfo.NumeroRemision
                        vComprobante.Moneda = OperacionInfo.Moneda
                        vComprobante.Paridad = OperacionInfo.Paridad
                        vComprobante.UUID = vCFDResponse.TimbreFiscalDigital.UUID
                        vComprobante.FechaTimbrado = vCFDResponse.TimbreFiscalDigital.FechaTimbrado
                        ' OperationType is assigned twice, and the series' value set here is the
                        ' one saved.
                        vComprobante.OperationType = vSerieInfo.OperationType

                        ' The provider used is recorded on the comprobante for these versions.
                        ' Provider values not listed in the inner Select leave PSECFDI at whatever
                        ' the new object held.
                        If gGeneralConfig.CFDVersion = CLS_GeneralConfigInfo.eCFDVersion.v2 _
                            Or gGeneralConfig.CFDVersion = CLS_GeneralConfigInfo.eCFDVersion.v32 _
                            Or gGeneralConfig.CFDVersion = CLS_GeneralConfigInfo.eCFDVersion.v33 _
                            Then

                            Select Case gGeneralConfig.PSECFDI

                                Case CLS_GeneralConfigInfo.ePSECFDI.Edicom
                                    vComprobante.PSECFDI = CLS_GeneralConfigInfo.ePSECFDI.Edicom

                                Case CLS_GeneralConfigInfo.ePSECFDI.ECodex
                                    vComprobante.PSECFDI = CLS_GeneralConfigInfo.ePSECFDI.ECodex

                                Case CLS_GeneralConfigInfo.ePSECFDI.Konesh
                                    vComprobante.PSECFDI = CLS_GeneralConfigInfo.ePSECFDI.Konesh

                                Case CLS_GeneralConfigInfo.ePSECFDI.SolucionFactible
                                    vComprobante.PSECFDI = CLS_GeneralConfigInfo.ePSECFDI.SolucionFactible

                                Case CLS_GeneralConfigInfo.ePSECFDI.ComercioDigital
                                    vComprobante.PSECFDI = CLS_GeneralConfigInfo.ePSECFDI.ComercioDigital

                                Case CLS_GeneralConfigInfo.ePSECFDI.Certifika
                                    vComprobante.PSECFDI = CLS_GeneralConfigInfo.ePSECFDI.Certifika

                                Case CLS_GeneralConfigInfo.ePSECFDI.ECLIPSE
                                    vComprobante.PSECFDI = CLS_GeneralConfigInfo.ePSECFDI.ECLIPSE

                                Case CLS_GeneralConfigInfo.ePSECFDI.InvoiceOne
                                    vComprobante.PSECFDI = CLS_GeneralConfigInfo.ePSECFDI.InvoiceOne
                            End Select
                        End If

                        If vSaveToDb Then

                            ' In update mode the saved record keeps the original id, folio, series
                            ' and book rather than those returned by the library.
                            If isUpdate Then
                                vComprobante.Id = p_ComprobanteInfo.Id
                                vComprobante.FolioNumber = p_ComprobanteInfo.FolioNumber
                                vComprobante.FolioSeries = p_ComprobanteInfo.FolioSeries
                                vComprobante.OperationBookId = p_ComprobanteInfo.OperationBookId
                            End If

                            vComprobanteBAL = New CLS_ComprobanteBAL() With {
                            .ConnectionString = Me.ConnectionString
                        }
                            If isUpdate Then
                                ' Outside update mode, currentDate keeps the default Date value
                                ' when passed to Save.
                                currentDate = p_ComprobanteInfo.InvoiceDate
                            End If
                            If OperacionInfo.IDCliente > 0 Then vComprobante.IDCliente = OperacionInfo.IDCliente

                            ' A result of zero or less aborts before the operation is touched. The
                            ' message asks for the receipt to be imported, and the transaction is
                            ' rolled back.
                            Dim vResult As Integer = vComprobanteBAL.Save(vComprobante, currentDate)

                            If vResult <= 0 Then

                                Throw New Exception(String.Format("No se ha podido guardar en la tabla de comprobantes el folio: {0}{1}Favor de hacer la importación del recibo.", vFolioNumber, vbCrLf))

                            Else

                                ' Status fields are copied onto the operation after the first
                                ' save, so ComprobanteBookId and Id reflect whatever Save left on
                                ' the comprobante.
                                OperacionInfo.IsGenerated = True

                                If Not vComprobante Is Nothing Then
                                    OperacionInfo.Version = vComprobante.Version
                                    OperacionInfo.UUID = vComprobante.UUID
                                    OperacionInfo.FechaTimbrado = vComprobante.FechaTimbrado
                                    OperacionInfo.CfdBookId = vComprobante.ComprobanteBookId
                                    OperacionInfo.CfdId = vComprobante.Id
                                    OperacionInfo.FolioSerie = vComprobante.FolioSeries
                                    OperacionInfo.FolioNumber = vFolioNumber
                                    OperacionInfo.IsCancelled = False
                                End If

                                ' An operation without an id is inserted, and in update mode it
                                ' first takes the original operation id. An existing operation
                                ' only has its UUID data updated. Either call's return value
                                ' becomes the operation id.
                                If OperacionInfo.Id = 0 Then
                                    If isUpdate Then
                                        OperacionInfo.Id = p_ComprobanteInfo.OperationId
                                    End If
                                    IdOperacionNueva = vOperationBAL.Save(OperacionInfo)
                                Else
                                    IdOperacionNueva = vOperationBAL.ActualizarUUID(vSerieInfo, OperacionInfo)
                                End If

                                ' The comprobante is saved a second time so its OperationId points
                                ' at the operation id just obtained.
                                OperacionInfo.Id = IdOperacionNueva
                                vComprobante.OperationId = IdOperacionNueva
                                vComprobanteBAL.Save(vComprobante, currentDate)

                                If vSaveToDb Then
                                    ' The folio is marked processed inside the same transaction,
                                    ' so it is committed together with the reservation row
                                    ' inserted earlier.
                                    vFolioControlBal.SetAsProcessed(vSerieInfo.Serie, vFolioNumber, vSerieInfo.Rfc, vSqlTransaction)
                                End If

                                ' Commit happens only after both saves and the folio update, and
                                ' the notifications below run after the commit.
                                vSqlTransaction.CommitTransaction()
                                vSqlTransaction.Dispose()

                                ' A "3.3" version notifies the purchased-folio balance, while
                                ' other versions notify the remaining folios of the series.
                                If OperacionInfo.Version = "3.3" Then
                                    vFoliosControlBal.NotifyCantidadFolios(vFoliosControl, vLorvavexConfig)
                                Else
                                    vSerieBal.NotifyCantidadFolios(vFolioNumber, vSerieInfo, vLorvavexConfig)
                                End If

                            End If
                        End If

                        ''regersar comproantes generado
                        vResponseObj = vComprobante
                        Return vResponseObj

                    Else
                        ' Reached when no CFD version branch produced a response.
                        Throw New Exception("No se pudo generar [CFD] en este momento. Intente nuevamente.")
                    End If

                Catch ex As Exception

                    ' Rolls back and disposes when a transaction is open, and ignores errors
                    ' during rollback so the original exception is the one rethrown.
                    If Not vSqlTransaction Is Nothing Then
                        If Not vSqlTransaction.Transaction Is Nothing Then
                            Try
                                vSqlTransaction.RollBackTransaction()
                                vSqlTransaction.Dispose()
                            Catch ex2 As Exception
                            End Try
                        End If
                    End If

                    ' The exception continues to the outer handler, which repeats the rollback
                    ' check, logs the message and adds the method-name prefix.
                    Throw ex
                End Try

            Catch ex As Exception


                ' The outer handler also catches failures from before the inner Try, such as
                ' missing company data, certificate, series or folio quota.
                If Not vSqlTransaction Is Nothing Then
                    If Not vSqlTransaction.Transaction Is Nothing Then
                        Try
                            vSqlTransaction.RollBackTransaction()
                            vSqlTransaction.Dispose()
                        Catch ex2 As Exception
                        End Try
                    End If
                End If

                ' Logging failures are ignored, and the rethrown message is prefixed with the
                ' method name, e.g. "CreateCfdWithLORVAVEXLibrary2: No hay folios disponibles.
                ' Favor de verificar".
                Dim vBitacoraBAL As New CLS_Bitacora()

                Try
                    vBitacoraBAL.PushBitacora(1, CLS_BitacoraInfo.eType.Excepcion_General,
                                                           ex.Message)
                Catch ex2 As Exception
                End Try

                Throw New Exception(String.Format("CreateCfdWithLORVAVEXLibrary2: {0}", ex.Message))

            End Try

        End Function

    End Class

End Namespace
