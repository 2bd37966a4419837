' Changes a comprobante's status (vigente, reset, cancelled before the SAT, paid) and passes table
' queries through to CLS_ComprobanteDAO. Each status change first writes the comprobante row
' through a CLS_ComprobanteDAO. It then finds the linked operation with
' CLS_OperacionDAO.GetOperacionByComprobante, using a series chosen from the operation's book
' name, and copies the same flags onto that operation. Cancellation runs through
' CancelaCFDIRetry_OLD, which calls CancelaCFDI_OLD to get an acknowledgement string from the
' provider that GeneralConfigInfo.PSECFDI selects. Only a non-empty acknowledgement starts the
' local updates. The m_ComprobanteDAO field is shared state: several methods replace it, and the
' thin pass-through methods use whatever instance it holds at that moment.
Imports System.Xml
Imports System.Web.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography.X509Certificates
Imports System.Drawing.Imaging
Imports System.Security.Cryptography

Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.ReporteadorFactura
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.Business
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.Entity
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.Business
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.Localization
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Dalvatix
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Interfaces
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects

Imports System.Security.Cryptography.Xml    ' Añadido Para CFDI 3.3

Namespace BusinessLayer


    Partial Public Class CLS_ComprobanteBAL
#Region "CLS_Comprobante"

        ''' <summary>
        ''' Writes the comprobante's status, then copies its SAT cancellation state onto the linked
        ''' operation. Returns whatever UpdateStatusComprobante returns. A Nothing argument raises
        ''' the "not found" exception instead of updating anything.
        ''' </summary>
        Public Function SetComprobanteEmitidoVigente(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Integer
            '
            ' Update the status to "Vigente" to sales
            ' 
            Dim OK As Integer

            Try
                If Not ComprobanteInfo Is Nothing Then

                    ' A new DAO replaces the shared field on each call and gets this instance's
                    ' connection string, so later pass-through calls on this object also use this
                    ' DAO.
                    Me.m_ComprobanteDAO = New CLS_ComprobanteDAO
                    Me.m_ComprobanteDAO.ConnectionString = Me.ConnectionString

                    Dim GeneralConfigBAL As CLS_GeneralConfigBAL = New CLS_GeneralConfigBAL
                    GeneralConfigBAL.ConnectionString = Me.ConnectionString
                    Dim GeneralConfigInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo = GeneralConfigBAL.LoadGeneralConfiguracion()
                    ' When the configuration keeps PDFs in the database, PDFFile is blanked before
                    ' the update, so the DAO gets an empty string instead of the current value;
                    ' otherwise the value is kept. IIf returns Object, which is converted back to
                    ' String here.
                    ComprobanteInfo.PDFFile = IIf(GeneralConfigInfo.SavePDFInDB, "", ComprobanteInfo.PDFFile)

                    OK = Me.m_ComprobanteDAO.UpdateStatusComprobante(ComprobanteInfo)

                    '***************Actualizacion de Operacion** aqui *********************
                    Dim operacionInfo As CLS_OperacionInfo = New CLS_OperacionInfo
                    Dim operacionDAO As CLS_OperacionDAO = New CLS_OperacionDAO
                    Dim operacionDAO2 As CLS_OperacionDAO = New CLS_OperacionDAO
                    Dim serieInfo As New CLS_SerieInfo

                    Dim serieBAL As New CLS_SerieBAL

                    Dim bookBAL As New CoreFoundation.eBook.BusinessLayer.CLS_Book
                    bookBAL.ConnectionString = Me.ConnectionString
                    ' The operation's book name picks the series. The book "eFact_SRecibidas09"
                    ' uses the series named "Recibidas"; any other book uses the comprobante's own
                    ' FolioSeries. SetComprobanteVigente and CancelaCFDIRetry_OLD apply the same
                    ' rule.
                    Dim Book_Name As String = bookBAL.GetBookName(ComprobanteInfo.OperationBookId)
                    If Book_Name = "eFact_SRecibidas09" Then
                        serieInfo = serieBAL.GetSeriesBySerie("Recibidas")
                    Else
                        serieInfo = serieBAL.GetSeriesBySerie(ComprobanteInfo.FolioSeries)
                    End If

                    ' The operation is found by series, operation book id and operation id. The
                    ' lines below use the result without a Nothing check, so if no operation is
                    ' found they throw, and the exception reaches the caller.
                    operacionInfo = operacionDAO2.GetOperacionByComprobante(serieInfo, _
                                                                             ComprobanteInfo.OperationBookId, _
                                                                             ComprobanteInfo.OperationId)

                    ' Here the decision uses isCancelledSAT; SetComprobanteVigente uses
                    ' IsCancelled instead. A SAT-cancelled comprobante marks the operation
                    ' cancelled, copies its CancelledOn and stamps CancelledOnSAT with the current
                    ' time. Otherwise only IsCancelledonSAT is cleared, and IsCancelled keeps its
                    ' loaded value.
                    If ComprobanteInfo.isCancelledSAT = True Then
                        operacionInfo.IsCancelled = True
                        operacionInfo.CancelledOn = ComprobanteInfo.CancelledOn
                        operacionInfo.IsCancelledonSAT = True
                        operacionInfo.CancelledOnSAT = Now
                    Else
                        operacionInfo.IsCancelledonSAT = False
                    End If
                    ' Only the SAT cancellation columns are written for the operation here.
                    ' UpdateStatusCancelado is not called in this method.
                    operacionDAO2.UpdateStatusCanceladoOnSATCFDI(operacionInfo)
                    '***************FIN de Operacion:Actualizacion de la informacion del devenido****************
                    Return OK

                Else
                    Throw New Exception("No se encontró la factura que intenta cancelar.")
                End If
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Follows the same flow as SetComprobanteEmitidoVigente, but the comprobante's own flags
        ''' are first derived from IsCancelled. Both cancellation updates are then applied to the
        ''' linked operation. A Nothing argument raises the same "not found" exception.
        ''' </summary>
        Public Function SetComprobanteVigente(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Integer
            '
            ' Update the status to "Vigente" to received
            '
            Dim OK As Integer

            Try
                If Not ComprobanteInfo Is Nothing Then

                    Me.m_ComprobanteDAO = New CLS_ComprobanteDAO
                    Me.m_ComprobanteDAO.ConnectionString = Me.ConnectionString

                    Dim GeneralConfigBAL As CLS_GeneralConfigBAL = New CLS_GeneralConfigBAL
                    GeneralConfigBAL.ConnectionString = Me.ConnectionString
                    Dim GeneralConfigInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo = GeneralConfigBAL.LoadGeneralConfiguracion()
                    ' These flags are set before UpdateStatusComprobante, so the single update
                    ' stores them together with the status. Example: IsCancelled True gives
                    ' SendToHub False, isCancelledSAT True and CancelledOnSAT = Now. IsCancelled
                    ' False gives SendToHub True and isCancelledSAT False.
                    If ComprobanteInfo.IsCancelled Then
                        ComprobanteInfo.SendToHub = False
                        ComprobanteInfo.isCancelledSAT = True
                        ComprobanteInfo.CancelledOnSAT = Now
                    Else
                        ComprobanteInfo.SendToHub = True
                        ComprobanteInfo.isCancelledSAT = False
                    End If

                    ComprobanteInfo.PDFFile = IIf(GeneralConfigInfo.SavePDFInDB, "", ComprobanteInfo.PDFFile)

                    OK = Me.m_ComprobanteDAO.UpdateStatusComprobante(ComprobanteInfo)

                    'Recibido con Operacion
                    '------------------------------------------------------------------------------

                    Dim comprobanteInfo2 As CLS_ComprobanteInfo = New CLS_ComprobanteInfo

                    comprobanteInfo2 = GetComprobante(ComprobanteInfo.UUID, "eFact_ReceivedCFD")

                    Dim BN As CoreFoundation.eBook.BusinessLayer.CLS_Book = New CoreFoundation.eBook.BusinessLayer.CLS_Book
                    Dim cfdiFileBAL As CoreFoundation.eBook.BusinessLayer.CLS_FileFieldAttachmentBAL = New CoreFoundation.eBook.BusinessLayer.CLS_FileFieldAttachmentBAL

                    Dim operacionInfo As CLS_OperacionInfo = New CLS_OperacionInfo
                    Dim operacionDAO As CLS_OperacionDAO = New CLS_OperacionDAO
                    Dim operacionDAO2 As CLS_OperacionDAO = New CLS_OperacionDAO
                    Dim serieInfo As New CLS_SerieInfo

                    Dim serieBAL As New CLS_SerieBAL

                    Dim bookBAL As New CoreFoundation.eBook.BusinessLayer.CLS_Book
                    bookBAL.ConnectionString = Me.ConnectionString
                    Dim Book_Name As String = bookBAL.GetBookName(ComprobanteInfo.OperationBookId)
                    If Book_Name = "eFact_SRecibidas09" Then
                        serieInfo = serieBAL.GetSeriesBySerie("Recibidas")
                    Else
                        serieInfo = serieBAL.GetSeriesBySerie(ComprobanteInfo.FolioSeries)
                    End If

                    ' As in SetComprobanteEmitidoVigente, the result is used without a Nothing
                    ' check. By this point the comprobante row has already been updated, so a
                    ' missing operation leaves that update in place and throws.
                    operacionInfo = operacionDAO2.GetOperacionByComprobante(serieInfo, _
                                                                             ComprobanteInfo.OperationBookId, _
                                                                             ComprobanteInfo.OperationId)

                    ' In the active branch IsCancelled is also cleared. Both UpdateStatusCancelado
                    ' and UpdateStatusCanceladoOnSATCFDI then run, in that order, so the
                    ' operation's general and SAT cancellation flags both follow the comprobante.
                    If ComprobanteInfo.IsCancelled = True Then
                        operacionInfo.IsCancelled = True
                        operacionInfo.CancelledOn = ComprobanteInfo.CancelledOn
                        operacionInfo.IsCancelledonSAT = True
                        operacionInfo.CancelledOnSAT = Now
                    Else
                        operacionInfo.IsCancelled = False
                        operacionInfo.IsCancelledonSAT = False
                    End If
                    operacionDAO2.UpdateStatusCancelado(operacionInfo)
                    operacionDAO2.UpdateStatusCanceladoOnSATCFDI(operacionInfo)
                    Return OK

                Else
                    Throw New Exception("No se encontró la factura que intenta cancelar.")
                End If
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Resets a received comprobante's status. Returns False when any exception occurs, so the
        ''' caller can detect a failure.
        ''' </summary>
        Public Function SetEstatusIni(ByVal comprobanteid As Integer) As Boolean
            Try

                Dim bookibal As CoreFoundation.eBook.BusinessLayer.CLS_Book = New CoreFoundation.eBook.BusinessLayer.CLS_Book
                Dim book As Integer = bookibal.GetId("eFact_ReceivedCFD")

                Dim comprobanteInfo As CLS_ComprobanteInfo = New CLS_ComprobanteInfo

                comprobanteInfo.Id = comprobanteid
                comprobanteInfo.ComprobanteBookId = book

                ' The record to reset is loaded through the shared m_ComprobanteDAO as it stands
                ' before the next line replaces it. UpdateStatusIni receives this loaded object,
                ' not the one whose Id and book id were set just above.
                comprobanteInfo = GetComprobanteRecibido(comprobanteid)

                Me.m_ComprobanteDAO = New CLS_ComprobanteDAO
                Me.m_ComprobanteDAO.ConnectionString = Me.ConnectionString
                Me.m_ComprobanteDAO.UpdateStatusIni(comprobanteInfo)
            Catch ex As Exception
                ' Any failure, whether from the book lookup, the load or the update, is reported
                ' only as False. The exception itself is discarded.
                Return False

            End Try

            ' Returns True only when the update completed without an exception.
            Return True
        End Function

        ''' <summary>
        ''' Asks the provider chosen by GeneralConfigInfo.PSECFDI to cancel the comprobante's UUID
        ''' and returns the provider's response text as the acknowledgement. A PSECFDI value with no
        ''' matching case returns an empty string. Company data, the certificate active now and the
        ''' PAC configuration are loaded before the Select, whichever branch runs.
        ''' </summary>
        Public Function CancelaCFDI_OLD(ByVal ComprobanteInfo As CLS_ComprobanteInfo, ByVal GeneralConfigInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo) As String
            Dim Acuse As String = ""
            Dim companiaBAL As CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL
            Dim companiaInfo As CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CompaniaInfo
            Dim certificadoBAL As CLS_CertificadoBAL
            Dim certificadoInfo As CLS_CertificadoInfo
            Dim configuracionPacBAL As CLS_ConfiguracionPacBAL
            Dim configuracionPacInfo As LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects.CLS_ConfiguracionPacInfo
            Dim serieBAL As CLS_SerieBAL
            Dim operacionDAO As CLS_OperacionDAO
            Dim operacionInfo As CLS_OperacionInfo

            ' The production check runs only when the caller passes no configuration. A loaded
            ' configuration with CFDIEnProduccion False stops the cancellation, while a
            ' configuration supplied by the caller skips this check. If loading returns Nothing,
            ' reading PSECFDI in the Select below throws.
            If GeneralConfigInfo Is Nothing Then
                Dim GeneralConfigBAL As New CLS_GeneralConfigBAL
                GeneralConfigInfo = GeneralConfigBAL.LoadGeneralConfiguracion()
                If GeneralConfigInfo IsNot Nothing AndAlso Not GeneralConfigInfo.CFDIEnProduccion Then
                    Throw New Exception("No es posible cancelar en modo de pruebas.")
                End If
            End If

            companiaBAL = New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL
            companiaInfo = companiaBAL.GetCompaniaInfo()
            certificadoBAL = New CLS_CertificadoBAL
            ' The certificate is the one active at the current time, not at the comprobante's
            ' issue date. Most branches sign with its PFX file and password; the CFDI 3.3 path
            ' below sends the key and certificate bytes as Base64 instead.
            certificadoInfo = certificadoBAL.GetCertificadoActivo(Now)
            configuracionPacBAL = New CLS_ConfiguracionPacBAL
            configuracionPacInfo = configuracionPacBAL.GetConfiguracionPAC()
            serieBAL = New CLS_SerieBAL
            operacionDAO = New CLS_OperacionDAO
            operacionInfo = New CLS_OperacionInfo

            Select Case GeneralConfigInfo.PSECFDI
                ' This branch and the one that assigns Acuse from the return value log in with the
                ' general configuration's user name and password and the company RFC. The branches
                ' that pass configuracionPacInfo use the PAC credentials and the emitter RFC
                ' stored on the comprobante instead.
                Case CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.ePSECFDI.Edicom
                    Dim facturaHandler As New CFDLib.Bussines.FacturaHandler
                    Dim UUIDs() As String = {ComprobanteInfo.UUID}
                    Dim resultado As String = ""
                    facturaHandler.EdicomCancelaCFDI(GeneralConfigInfo.UserName, GeneralConfigInfo.Password, companiaInfo.Rfc, UUIDs, certificadoInfo.PfxFile, certificadoInfo.PfxPassword, resultado)
                    Acuse = resultado

                Case CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.ePSECFDI.InvoiceOneIntegrador
                    Dim facturaHandler As New CFDLib.Bussines.FacturaHandler
                    Dim IdIntegrador As String = IIf(GeneralConfigInfo.CFDIEnProduccion, LORVAVEX.PROCNASA.Funciones.Decodifica_(GeneralConfigInfo.IdIntegrador), "00000000-0000-0000-0000-000000000000")
                    Dim UUIDs() As String = {ComprobanteInfo.UUID}
                    Dim resultado As String = ""
                    facturaHandler.InvoiceOneCancelaCFDI(configuracionPacInfo.Usuario, configuracionPacInfo.Password, CStr(ComprobanteInfo.EmisorRFC), UUIDs, certificadoInfo.PfxFile, certificadoInfo.PfxPassword, resultado)
                    Acuse = resultado

                Case CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.ePSECFDI.ComercioDigital
                    Dim facturaHandler As New CFDLib.Bussines.FacturaHandler
                    Dim UUID As String = ComprobanteInfo.UUID
                    Dim UUIDs() As String = {ComprobanteInfo.UUID}
                    Dim resultado As String = ""
                    ' Only a CFDI 3.3 configuration takes the single-UUID request with a format
                    ' string. Any other CFDVersion uses the same array-based call, with PAC
                    ' credentials, as the later branches.
                    If GeneralConfigInfo.CFDVersion = CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.eCFDVersion.CFDI33 Then
                        Dim formato As String = ""
                        Dim tipoCFD As Integer = 0
                        Dim emailContacto As String = ""
                        ' The operation type is mapped to a CFD type, and type 4 selects the
                        ' payroll format below. The contact email is the linked operation
                        ' receiver's Email when the operation is found; otherwise it is the client
                        ' configuration's SmtpLogin, if that configuration loads.
                        tipoCFD = GetCFDTypeByOperType(ComprobanteInfo.OperationType)
                        operacionInfo = operacionDAO.GetOperacionByComprobante(serieBAL.GetSerie(ComprobanteInfo.SerieId), ComprobanteInfo.OperationBookId, ComprobanteInfo.OperationId)
                        Dim estuderConfigInfo As CoreFoundation.Estuder.EntityObjects.CLS_EstuderConfigurationInfo
                        Dim clientConfiguration As CoreFoundation.Estuder.BusinessLayer.CLS_ClientConfiguration
                        If operacionInfo IsNot Nothing Then
                            emailContacto = operacionInfo.Receptor.Email
                        Else
                            estuderConfigInfo = New CoreFoundation.Estuder.EntityObjects.CLS_EstuderConfigurationInfo
                            clientConfiguration = New CoreFoundation.Estuder.BusinessLayer.CLS_ClientConfiguration
                            estuderConfigInfo = clientConfiguration.GetConfig()
                            If estuderConfigInfo IsNot Nothing Then
                                emailContacto = estuderConfigInfo.SmtpLogin
                            End If
                        End If

                        ' The format comes from the comprobante's own Version, not the configured
                        ' CFDVersion. Example: Version "3.3" with tipoCFD 2 gives "cfdi3.3", and
                        ' with tipoCFD 4 gives "nomina1.0". Any other Version leaves formato
                        ' empty.
                        Select Case ComprobanteInfo.Version
                            Case "3.2"
                                If tipoCFD = 4 Then
                                    formato = "nomina1.0"
                                Else
                                    formato = "cfdi3.2"
                                End If
                            Case "3.3"
                                If tipoCFD = 4 Then
                                    formato = "nomina1.0"
                                Else
                                    formato = "cfdi3.3"
                                End If
                        End Select

                        ' When neither the operation nor the client configuration gives a contact
                        ' email, a fixed fallback address is used.
                        If String.IsNullOrEmpty(emailContacto) Then
                            emailContacto = "notificaciones@facturacion.example"
                        End If
                        ' The production flag is passed on, so this request follows
                        ' CFDIEnProduccion. The certificate's Password is used here rather than
                        ' the PFX password, and the comprobante's Email is sent alongside the
                        ' contact email.
                        facturaHandler.ComercioDigitalCancelaCFDI33(GeneralConfigInfo.CFDIEnProduccion, formato, CStr(ComprobanteInfo.EmisorRFC), UUID, certificadoInfo.Password, Convert.ToBase64String(certificadoInfo.KeyFileBytes), Convert.ToBase64String(certificadoInfo.CetificateFileBytes), ComprobanteInfo.Email, emailContacto, resultado)
                    Else
                        facturaHandler.InvoiceOneCancelaCFDI(configuracionPacInfo.Usuario, configuracionPacInfo.Password, CStr(ComprobanteInfo.EmisorRFC), UUIDs, certificadoInfo.PfxFile, certificadoInfo.PfxPassword, resultado)
                    End If
                    Acuse = resultado

                Case CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.ePSECFDI.EdicomV2
                    Dim facturaHandler As New CFDLib.Bussines.FacturaHandler
                    Dim UUIDs() As String = {ComprobanteInfo.UUID}
                    Dim resultado As String = ""
                    ' Here the acknowledgement is the method's return value, while the first case,
                    ' which calls the same method, reads it from the resultado argument.
                    Acuse = facturaHandler.EdicomCancelaCFDI(GeneralConfigInfo.UserName, GeneralConfigInfo.Password, companiaInfo.Rfc, UUIDs, certificadoInfo.PfxFile, certificadoInfo.PfxPassword, resultado)

                Case CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.ePSECFDI.InvoiceOneV2
                    Dim facturaHandler As New CFDLib.Bussines.FacturaHandler
                    Dim UUIDs() As String = {ComprobanteInfo.UUID}
                    Dim resultado As String = ""
                    facturaHandler.InvoiceOneCancelaCFDI(configuracionPacInfo.Usuario, configuracionPacInfo.Password, CStr(ComprobanteInfo.EmisorRFC), UUIDs, certificadoInfo.PfxFile, certificadoInfo.PfxPassword, resultado)
                    Acuse = resultado

                Case CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.ePSECFDI.InvoiceOneV3
                    Dim facturaHandler As New CFDLib.Bussines.FacturaHandler
                    Dim UUIDs() As String = {ComprobanteInfo.UUID}
                    Dim resultado As String = ""
                    facturaHandler.InvoiceOneCancelaCFDI(configuracionPacInfo.Usuario, configuracionPacInfo.Password, CStr(ComprobanteInfo.EmisorRFC), UUIDs, certificadoInfo.PfxFile, certificadoInfo.PfxPassword, resultado)
                    Acuse = resultado

                Case CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.ePSECFDI.InvoiceOne
                    Dim facturaHandler As New CFDLib.Bussines.FacturaHandler
                    Dim UUIDs() As String = {ComprobanteInfo.UUID}
                    Dim resultado As String = ""
                    facturaHandler.InvoiceOneCancelaCFDI(configuracionPacInfo.Usuario, configuracionPacInfo.Password, CStr(ComprobanteInfo.EmisorRFC), UUIDs, certificadoInfo.PfxFile, certificadoInfo.PfxPassword, resultado)
                    Acuse = resultado
            End Select

            ' An empty result means no provider response was captured; CancelaCFDIRetry_OLD treats
            ' that as a failed cancellation.
            Return Acuse
        End Function

        ''' <summary>
        ''' Cancels a CFDI and records the result locally. Returns 1 when an acknowledgement was
        ''' obtained and -1 when it was empty. A payment without a UUID returns 0 before anything
        ''' else runs. Failures inside the Try are rethrown with a message telling the user to
        ''' cancel manually on the SAT page. A configuration whose CFDVersion is not one of the
        ''' three CFDI values is rejected.
        ''' </summary>
        Public Function CancelaCFDIRetry_OLD(ByVal ComprobanteInfo As CLS_ComprobanteInfo, Optional ByVal EsPago As Boolean = False) As Integer
            Dim Result As Integer
            Dim GeneralConfigBAL As New CLS_GeneralConfigBAL
            Dim GeneralConfigInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo = GeneralConfigBAL.LoadGeneralConfiguracion()

            If GeneralConfigInfo.CFDVersion = CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.eCFDVersion.CFDI OrElse _
               GeneralConfigInfo.CFDVersion = CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.eCFDVersion.CFDI32 OrElse _
               GeneralConfigInfo.CFDVersion = CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.eCFDVersion.CFDI33 Then
                Try
                    ' A payment comprobante with no UUID has nothing to send, so 0 is returned
                    ' before any lookup or update.
                    If EsPago AndAlso String.IsNullOrEmpty(ComprobanteInfo.UUID) Then
                        Return 0
                    End If

                    Dim operacionInfo As New CLS_OperacionInfo
                    Dim operacionDAO As New CLS_OperacionDAO
                    Dim serieInfo As New CLS_SerieInfo
                    Dim serieBAL As New CLS_SerieBAL
                    Dim bookBAL As New CoreFoundation.eBook.BusinessLayer.CLS_Book
                    Dim Book_Name As String = bookBAL.GetBookName(ComprobanteInfo.OperationBookId)
                    If Book_Name = "eFact_SRecibidas09" Then
                        serieInfo = serieBAL.GetSeriesBySerie("Recibidas")
                    Else
                        serieInfo = serieBAL.GetSeriesBySerie(ComprobanteInfo.FolioSeries)
                    End If

                    ' For the received-invoices book the provider is not contacted. The literal
                    ' "Recibidas" serves as the acknowledgement, so the local cancellation steps
                    ' below still run for it.
                    Dim Acuse As String = If(Book_Name = "eFact_SRecibidas09", "Recibidas", CancelaCFDI_OLD(ComprobanteInfo, GeneralConfigInfo))

                    If Not String.IsNullOrEmpty(Acuse) Then
                        Result = 1
                        ' Result is 1 at this point, so this block runs whenever the
                        ' acknowledgement is non-empty.
                        If Result > 0 Then
                            ' Records on this instance that the cancellation went through. This
                            ' happens before the follow-up updates, so the flag stays True even if
                            ' a later step throws.
                            Me.CanceloDocumento = True
                            Dim invoiceControlBAL As LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Interfaces.CLS_InvoiceControlBAL
                            Dim eliminado As Boolean

                            ' For payments, the operation ids are replaced by those of the CXC
                            ' policy operation, found by UUID or, when UUID is empty, by folio
                            ' number. If no policy operation is found, the comprobante's own ids
                            ' are kept.
                            If EsPago Then
                                Dim operacionPoliza As CLS_OperacionInfo
                                If ComprobanteInfo.UUID = "" Then
                                    operacionPoliza = operacionDAO.GetOperacionPolizaCXCByFolioNumber(serieInfo, ComprobanteInfo.FolioNumber)
                                Else
                                    operacionPoliza = operacionDAO.GetOperacionPolizaCXCByUUID(serieInfo, ComprobanteInfo.UUID)
                                End If
                                If operacionPoliza IsNot Nothing Then
                                    ComprobanteInfo.OperationId = operacionPoliza.Id
                                    ComprobanteInfo.OperationBookId = operacionPoliza.BookId
                                End If
                            End If

                            operacionInfo = operacionDAO.GetOperacionByComprobante(serieInfo, ComprobanteInfo.OperationBookId, ComprobanteInfo.OperationId)
                            ' A missing operation is tolerated here: only an operation that is
                            ' found gets its SAT flags and timestamp updated.
                            If operacionInfo IsNot Nothing Then
                                operacionInfo.IsCancelledonSAT = True
                                operacionInfo.CancelledOnSAT = Now
                                operacionDAO.UpdateStatusCanceladoOnSATCFDI(operacionInfo)
                            End If

                            invoiceControlBAL = New LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Interfaces.CLS_InvoiceControlBAL
                            ' The invoice-control entry is removed by series, number and emitter
                            ' RFC. The service proxy is asked to cancel the UUID only when that
                            ' delete reports success.
                            eliminado = invoiceControlBAL.Delete(ComprobanteInfo.FolioSeries, ComprobanteInfo.FolioNumber, CStr(ComprobanteInfo.EmisorRFC))
                            If eliminado Then
                                Dim serviceProxy As New CLS_DalvatixServiceProxy
                                Dim cancelado As Boolean = serviceProxy.CancelaCFDI(CStr(ComprobanteInfo.EmisorRFC), ComprobanteInfo.UUID)
                            End If

                            ' Optional step for the configured project database. It runs only when
                            ' a project id above 0 is set and automatic sending is on. Every
                            ' exception in this block is swallowed, so it cannot stop the local
                            ' cancellation update that follows.
                            Try
                                If GeneralConfigInfo.IdGuardataProject > 0 AndAlso GeneralConfigInfo.IsAutomaticSending2Guardata Then
                                    Dim licenseServiceProxy As New CoreFoundation.Chk_Net.BusinessLayer.CLS_LicenseServiceProxy
                                    licenseServiceProxy.LicenseServiceActive()
                                    Dim projectInfo As CoreFoundation.CHK_NET.EntityObjects.CLS_ProjectInfo
                                    Dim projectBAL As New CoreFoundation.Chk_Net.BusinessLayer.CLS_Project
                                    ' Project connection data is read from the local system first,
                                    ' and from the license service when it is not found there. The
                                    ' connection string is then built from the project's server,
                                    ' user, password and database.
                                    projectInfo = projectBAL.GetProjectFromSys(GeneralConfigInfo.IdGuardataProject)
                                    If projectInfo Is Nothing Then
                                        projectInfo = licenseServiceProxy.GetProject(GeneralConfigInfo.IdGuardataProject)
                                    End If
                                    Dim guardataConnectionString As String = LORVAVEX.PROCNASA.DataAccess.SqlHelper.BuildSQLConnectionString(projectInfo.EbookServer, projectInfo.EbookUser, projectInfo.EbookPassword, projectInfo.EbookDatabase)
                                    Dim gMaestraBAL As New LORVAVEX.MINETRA.Satelites.Dalvatix.Business.CLS_gMaestraBAL With {.ConnectionString = guardataConnectionString}
                                    Dim gMaestraInfo As LORVAVEX.MINETRA.Satelites.Dalvatix.Entity.CLS_gMaestraInfo = gMaestraBAL.GetEntityObjectsByUUID(ComprobanteInfo.UUID)
                                    ' Only an existing record (ID above 0) is marked cancelled
                                    ' with the acknowledgement text. IsCancelledInGuardata is set
                                    ' only when Save returns a positive value.
                                    If gMaestraInfo IsNot Nothing AndAlso gMaestraInfo.ID > 0 Then
                                        gMaestraInfo.Cancelado = True
                                        gMaestraInfo.Informacion = "Cancelado"
                                        gMaestraInfo.AcuseCancelado = Acuse
                                        Dim guardado As Integer = gMaestraBAL.Save(gMaestraInfo, Nothing, Nothing)
                                        If guardado > 0 Then
                                            ComprobanteInfo.IsCancelledInGuardata = True
                                        End If
                                    End If
                                End If
                            Catch ex As Exception

                            End Try

                            ' The comprobante is stamped last, after the operation and external
                            ' updates, and stores the acknowledgement text. This write uses the
                            ' shared m_ComprobanteDAO, so that field must already be assigned on
                            ' this instance.
                            ComprobanteInfo.isCancelledSAT = True
                            ComprobanteInfo.CancelledOnSAT = Now
                            ComprobanteInfo.AcuseCancelado = Acuse
                            Me.m_ComprobanteDAO.UpdateStatusCanceladoOnSATCFDI(ComprobanteInfo)
                        End If
                    Else
                        Result = -1
                    End If
                    Return Result
                Catch ex As Exception
                    Result = -1
                    ' Result is set before the rethrow, but on this path the caller receives the
                    ' exception, not -1. The original message is appended to the wrapping message.
                    Throw New Exception(String.Format("No fue posible cancelar el CFDI directamente con el SAT. La factura se marcará como cancelada pero recuerde que tiene que cancelar manualmente esta factura en la página del SAT. {0}.", ex.Message))
                End Try
            Else
                Throw New Exception("Configuración general de Dalvatix está marcada como CFDs.")
            End If
        End Function

        ''' <summary>
        ''' Marks a comprobante paid and copies IsProgramado, IsPaid, PaidOn and EstadoPagado onto
        ''' its operation. Returns the id from the second paid-status update, which is also written
        ''' back into ComprobanteInfo.Id.
        ''' </summary>
        Public Function PagaComprobante(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Integer
            Try
                Me.m_ComprobanteDAO = New CLS_ComprobanteDAO
                ' Date.MinValue means no payment date was given, so the current time is used. The
                ' same PaidOn value is then copied to the operation.
                If ComprobanteInfo.PaidOn = Date.MinValue Then
                    ComprobanteInfo.PaidOn = Now
                End If
                ' UpdateStatusPagado and UpdateStatusPagado2 both run, in that order, first on the
                ' comprobante and again on the operation. The id from the first call is
                ' overwritten by the second.
                Dim Id As Integer = Me.m_ComprobanteDAO.UpdateStatusPagado(ComprobanteInfo)
                Id = Me.m_ComprobanteDAO.UpdateStatusPagado2(ComprobanteInfo)
                ComprobanteInfo.Id = Id

                Dim operacionInfo As CLS_OperacionInfo = New CLS_OperacionInfo
                Dim operacionDAO As CLS_OperacionDAO = New CLS_OperacionDAO
                Dim operacionDAO2 As CLS_OperacionDAO = New CLS_OperacionDAO
                Dim serieInfo As New CLS_SerieInfo
                Dim serieBAL As New CLS_SerieBAL
                ' The series always comes from FolioSeries here; unlike the status methods above,
                ' there is no special case for the received-invoices book.
                serieInfo = serieBAL.GetSeriesBySerie(ComprobanteInfo.FolioSeries)

                ' The operation is used without a Nothing check. A comprobante with no linked
                ' operation therefore makes this method throw after the comprobante has already
                ' been marked paid.
                operacionInfo = operacionDAO2.GetOperacionByComprobante(serieInfo, ComprobanteInfo.OperationBookId, ComprobanteInfo.OperationId)
                operacionInfo.IsProgramado = ComprobanteInfo.IsProgramado
                operacionInfo.IsPaid = ComprobanteInfo.IsPaid
                operacionInfo.PaidOn = ComprobanteInfo.PaidOn
                operacionInfo.EstadoPagado = ComprobanteInfo.EstadoPagado
                operacionDAO2.UpdateStatusPagado(operacionInfo)
                operacionDAO2.UpdateStatusPagado2(operacionInfo)
                Return Id
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' These pass-through methods call the current m_ComprobanteDAO without creating one, so
        ''' they depend on that field having been assigned, for example by an earlier status or
        ''' listing call.
        ''' </summary>
        Public Function GetComprobantesTable(ByVal Book_Name As String, ByVal Anio As Integer, ByVal Mes As Integer) As DataTable
            Return Me.m_ComprobanteDAO.GetComprobantesTable(Book_Name, Anio, Mes)
        End Function

        Public Function GetComprobantesTable2(ByVal Book_Name As String, ByVal fini As String, ByVal ffin As String, ByVal usr As String) As DataTable
            Return Me.m_ComprobanteDAO.GetComprobantesTable2(Book_Name, fini, ffin, usr)
        End Function

        Public Function UpdateValInterna(ByVal Book_Name As String, ByVal Id As Integer) As Boolean
            Return Me.m_ComprobanteDAO.UpdateValInterna(Book_Name, Id)
        End Function

        Public Function UpdateSAP(ByVal Book_Name As String, ByVal UUID As String, ByVal DocSAP As String, ByVal MonSAP As String, ByVal ImporteSAP As String) As Boolean
            Return Me.m_ComprobanteDAO.UpdateSAP(Book_Name, UUID, DocSAP, MonSAP, ImporteSAP)
        End Function

        Public Function UpdateComentario(ByVal Book_Name As String, ByVal Id As Integer, ByVal Comment As String) As Boolean
            Return Me.m_ComprobanteDAO.UpdateComentario(Book_Name, Id, Comment)
        End Function

        Public Function UpdateReferencia(ByVal Book_Name As String, ByVal Id As Integer, ByVal Comment As String) As Boolean
            Return Me.m_ComprobanteDAO.UpdateReferencia(Book_Name, Id, Comment)
        End Function

        ''' <summary>
        ''' Overload that selects by a date range and the CFD direction instead of book, year and
        ''' month.
        ''' </summary>
        Public Function GetComprobantesTable(ByVal FechaInicial As Date, ByVal FechaFinal As Date, ByVal Direccion As CLS_ComprobanteInfo.eCFDDirection) As DataTable
            Return Me.m_ComprobanteDAO.GetComprobantesTable(FechaInicial, FechaFinal, Direccion)
        End Function

        ''' <summary>
        ''' Uses its own DAO instead of the shared field, so it does not depend on m_ComprobanteDAO
        ''' and leaves that field unchanged.
        ''' </summary>
        Public Function GetComprobantesTableEx(ByVal Book_Name As String, ByVal Anio As Integer, ByVal Mes As Integer) As DataTable
            Dim comprobanteDAO As New CLS_ComprobanteDAO
            Return comprobanteDAO.GetComprobantesTableEx(Book_Name, Anio, Mes)
        End Function

        ''' <summary>
        ''' Two overloads: this one looks up a received comprobante by folio number text, the next
        ''' one by integer id. Both use the shared DAO.
        ''' </summary>
        Public Function GetComprobanteRecibido(ByVal FolioNumber As String) As CLS_ComprobanteInfo
            Return Me.m_ComprobanteDAO.GetComprobanteRecibido(FolioNumber)
        End Function

        Public Function GetComprobanteRecibido(ByVal ComprobanteId As Integer) As CLS_ComprobanteInfo
            Return Me.m_ComprobanteDAO.GetComprobanteRecibido(ComprobanteId)
        End Function

        ''' <summary>
        ''' These listing methods create a fresh shared DAO before querying, so they do not depend
        ''' on earlier calls. The new instance stays in m_ComprobanteDAO for later pass-through
        ''' calls.
        ''' </summary>
        Public Function GetComprobantesPendientesEnvioTable() As DataTable
            Try
                Me.m_ComprobanteDAO = New CLS_ComprobanteDAO
                Return Me.m_ComprobanteDAO.GetComprobantesPendientesEnvioTable()
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function GetComprobantesPendientesEnvioTableSS() As DataTable
            Try
                Me.m_ComprobanteDAO = New CLS_ComprobanteDAO
                Return Me.m_ComprobanteDAO.GetComprobantesPendientesEnvioTableSS()
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Overridable, so a subclass can replace the query. Throw rethrows the exception with its
        ''' original stack trace.
        ''' </summary>
        Public Overridable Function GetComprobantesEmitidosTable(ByVal Anio As Integer, ByVal Mes As Integer) As DataTable
            Try
                Me.m_ComprobanteDAO = New CLS_ComprobanteDAO
                Return Me.m_ComprobanteDAO.GetComprobantesEmitidosTable(Anio, Mes)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' The 33 variants also take the name of the database to query. The operation variant also
        ''' takes the list of simple fields to include.
        ''' </summary>
        Public Overridable Function GetComprobantesEmitidosTable33(ByVal Anio As Integer, ByVal Mes As Integer, ByVal BaseDatos As String) As DataTable
            Try
                Me.m_ComprobanteDAO = New CLS_ComprobanteDAO
                Return Me.m_ComprobanteDAO.GetComprobantesEmitidosTable33(Anio, Mes, BaseDatos)
            Catch ex As Exception
                Throw
            End Try
        End Function

        Public Overridable Function GetComprobantesEmitidosWithOperationTable(ByVal Anio As Integer, ByVal Mes As Integer, ByVal FieldOperation As String) As DataTable
            Try
                Me.m_ComprobanteDAO = New CLS_ComprobanteDAO
                Return Me.m_ComprobanteDAO.GetComprobantesEmitidosWithOperationTable(Anio, Mes, FieldOperation)
            Catch ex As Exception
                Throw
            End Try
        End Function

        Public Overridable Function GetComprobantesEmitidosWithOperationTable33(ByVal Anio As Integer, ByVal Mes As Integer, ByVal FieldOperation As String, ByVal CamposSimples As String, ByVal BaseDatos As String) As DataTable
            Try
                Me.m_ComprobanteDAO = New CLS_ComprobanteDAO
                Return Me.m_ComprobanteDAO.GetComprobantesEmitidosWithOperationTable33(Anio, Mes, FieldOperation, CamposSimples, BaseDatos)
            Catch ex As Exception
                Throw
            End Try
        End Function

        Public Overridable Function GetComprobantesEmitidosTableSS(ByVal Anio As Integer, ByVal Mes As Integer) As DataTable
            Try
                Me.m_ComprobanteDAO = New CLS_ComprobanteDAO
                Return Me.m_ComprobanteDAO.GetComprobantesEmitidosTableSS(Anio, Mes)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Takes only the operation field, with no year or month filter.
        ''' </summary>
        Public Overridable Function GetComprobantesEmitidosWithOperationTablePE(ByVal FieldOperation As String) As DataTable
            Try
                Me.m_ComprobanteDAO = New CLS_ComprobanteDAO
                Return Me.m_ComprobanteDAO.GetComprobantesEmitidosWithOperationTablePE(FieldOperation)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Filters issued comprobantes by client RFC. Unlike the year/month overload, it uses the
        ''' existing shared DAO instead of creating one.
        ''' </summary>
        Public Function GetComprobantesEmitidosTable(ByVal ClientRFC As String) As DataTable
            Return Me.m_ComprobanteDAO.GetComprobantesEmitidosTable(ClientRFC)
        End Function

#End Region


    End Class

End Namespace
