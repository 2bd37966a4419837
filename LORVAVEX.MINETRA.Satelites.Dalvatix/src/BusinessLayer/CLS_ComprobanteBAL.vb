' Records and applies invoice cancellations. It builds pending-cancellation records that get one
' detail entry per request, maps cancellation answers from the SAT or a PAC onto a voucher's
' status fields, and saves the cancelled state for a voucher and its linked operation. The cancel
' methods follow one sequence: load the general configuration, then mark and save the voucher,
' then find the operation through a series chosen by the operation's book name and mark it. Only
' after that do they try the SAT-side step, so a later failure still leaves the local cancellation
' saved. Each method builds its own DAO and BAL objects and passes Me.ConnectionString to several
' of them, and m_ComprobanteDAO is recreated in every method that uses it.
#Region "Imports"

Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Dalvatix
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataAccessLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects
Imports CFDLib.Bussines.FacturaHandler
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.Environment.Enums
Imports LORVAVEX.MINETRA.CoreFoundation.TypesMapping
Imports System.Security
Imports System.Security.Cryptography
Imports LORVAVEX.MINETRA.CFDI
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataAccessLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Interfaces

#End Region

Namespace BusinessLayer

    Partial Public Class CLS_ComprobanteBAL

#Region "Variables Globales"

        ''' <summary>
        ''' DAO
        ''' </summary> 
        Protected m_ComprobanteDAO As CLS_ComprobanteDAO

#End Region

#Region "Methods"

        ''' <summary>
        ''' Adds one cancellation request to the record kept for the voucher's UUID, so repeated
        ''' requests for the same UUID build up a list of details on a single record. OperacionInfo,
        ''' CfdiInfo and SerieInfo are read directly, so callers must pass non-null objects.
        ''' </summary>
        Public Sub RegistrarCancelacionPendiente(ByVal ComprobanteInfo As CLS_ComprobanteInfo, ByVal EmailEmisor As String, ByVal EmailReceptor As String, ByVal TipoComprobante As String, ByVal OperacionInfo As CLS_OperacionInfo, ByVal CfdiInfo As CfdiStatusInfo, ByVal SerieInfo As CLS_SerieInfo, ByVal Folio As Long)
            Try


                Dim CancelacionBAL As New CLS_FacturasCancelacion_BAL()

                ' Foreign-currency totals are divided by the exchange rate before they are stored.
                ' For example, Total 1000 with Moneda "USD" and Paridad 20 stores 50. MXN in any
                ' letter case, or a Paridad of 0, keeps Total unchanged.
                Dim Total As Double = Convert.ToDouble(ComprobanteInfo.Total)
                If [String].Compare(ComprobanteInfo.Moneda, "MXN", True) <> 0 AndAlso ComprobanteInfo.Paridad <> 0 Then
                    Total = Convert.ToDouble(ComprobanteInfo.Total / ComprobanteInfo.Paridad)
                End If

                ' Reuses the existing record for this UUID so its earlier details survive. A new
                ' empty record is used only when none is returned.
                Dim cancelacionInfo As CLS_FacturasCancelacion_Info = CancelacionBAL.GetCancelacionInfo(ComprobanteInfo.UUID)
                If (cancelacionInfo Is Nothing) Then
                    cancelacionInfo = New CLS_FacturasCancelacion_Info()
                End If

                With cancelacionInfo
                    ' A voucher whose status is EnProceso is recorded as waiting for the
                    ' receiver's answer. Every other status is recorded as a plain cancellation.
                    If ComprobanteInfo IsNot Nothing AndAlso ComprobanteInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.EnProceso Then
                        .Tipo = CLS_FacturasCancelacion_Info.eTipoCancelacion.RespuestaPendienteDeCliente
                    Else
                        .Tipo = CLS_FacturasCancelacion_Info.eTipoCancelacion.Cancelacion
                    End If

                    .RFCEmisor = ComprobanteInfo.EmisorRFC
                    .RFCReceptor = ComprobanteInfo.ReceptorRfc
                    .EmailEmisor = EmailEmisor
                    .EmailReceptor = EmailReceptor

                    .UUID = ComprobanteInfo.UUID

                    .FolioNumber = ComprobanteInfo.FolioNumber
                    .FolioSerie = ComprobanteInfo.FolioSeries
                    .Total = Total

                    .TipoComprobante = TipoComprobante
                    .FechaEmision = ComprobanteInfo.InvoiceDate

                    ' FechaSolicitud is set to the current time on every call, even for an
                    ' existing record, and the new detail copies it as its consultation time.
                    .FechaSolicitud = DateAndTime.Now
                    .EstatusCancelacion = ComprobanteInfo.EstatusCancelacion

                    .ComprobanteBookId = ComprobanteInfo.ComprobanteBookId
                    .ComprobanteId = ComprobanteInfo.Id

                    .OperacionBookId = OperacionInfo.BookId
                    .OperacionId = OperacionInfo.Id

                End With

                ' The detail's series and folio come from the SerieInfo and Folio arguments, not
                ' from the voucher, so they can differ from the FolioSerie and FolioNumber set on
                ' the record above.
                Dim Detail As New CLS_FacturasCancelacion_Info.DetailsInfo

                With Detail
                    .FechaConsulta_ = cancelacionInfo.FechaSolicitud
                    .Usuario_ = LORVAVEX.PROCNASA.[GLOBAL].gUsuario.Login
                    .UUID_ = cancelacionInfo.UUID
                    .FolioSerie_ = SerieInfo.Serie
                    .FolioNumber_ = Folio
                    ' The PAC text is converted by enum member name. If it matches no member,
                    ' TryParse leaves ePaca at the enum's zero value, and that zero is what gets
                    ' stored as PSECFDI_.
                    Dim paccc = CfdiInfo.PAC
                    Dim ePaca As CLS_GeneralConfigInfo.ePSECFDI
                    [Enum].TryParse(paccc, ePaca)

                    .PSECFDI_ = CInt(ePaca)
                End With

                ' A newly created record has no detail list yet, so the list is created before the
                ' first entry is added.
                If cancelacionInfo.Details Is Nothing Then
                    cancelacionInfo.Details = New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)
                End If

                cancelacionInfo.Details.Add(Detail)

                ' Save is given the whole record together with its details, including the one just
                ' added.
                CancelacionBAL.Save(cancelacionInfo)

            Catch ex As Exception
                ' Any failure is rethrown with only the original message, prefixed with a label.
                Throw New Exception(String.Format("RegistrarCancelacion: {0}", ex.Message))
            End Try

        End Sub

        ''' <summary>
        ''' Returns True only when the operation's book is named eFact_SRecibidas09. The cancel
        ''' methods use the same name to switch to the fixed "Recibidas" series.
        ''' </summary>
        Public Function IsInvoiceReceived(ByVal OperationBookId As Integer) As Boolean
            Try

                Dim bookname As Boolean

                Dim bookBAL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Book
                bookBAL.ConnectionString = Me.ConnectionString
                Dim nameBook = bookBAL.GetBookName(OperationBookId)

                bookname = If(nameBook = "eFact_SRecibidas09", True, False)

                Return bookname
            Catch ex As Exception
                Throw New Exception(String.Format("IsInvoiceReceived:  {0}", ex.Message))
            End Try

        End Function

        ''' <summary>
        ''' Looks up the receivables policy operation in the given series. It searches by folio when
        ''' the UUID is empty or whitespace, and by UUID otherwise. When nothing is found, execution
        ''' reaches End Function and returns Integer's default of 0, so 0 means not found.
        ''' </summary>
        Public Function GetOperationIdByPoliza(FolioNumber As String, UUID As String, m_serieInfo As CLS_SerieInfo, m_operacionDAO As CLS_OperacionDAO) As Integer
            Try
                Dim operacionInfo As CLS_OperacionInfo

                If String.IsNullOrWhiteSpace(UUID) Then
                    operacionInfo = m_operacionDAO.GetOperacionPolizaCXCByFolioNumber(m_serieInfo, FolioNumber)
                Else
                    operacionInfo = m_operacionDAO.GetOperacionPolizaCXCByUUID(m_serieInfo, UUID)
                End If

                If Not (operacionInfo Is Nothing) Then
                    Return operacionInfo.Id
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("GetOperationIdByPoliza: {0}", ex.Message))
            End Try

        End Function

        ''' <summary>
        ''' Writes the cancellation outcome into ComprobanteInfo and returns False only when the
        ''' answer says the process must stop. It returns True otherwise, including when no case
        ''' matched and nothing changed.
        ''' </summary>
        Public Function SetComprobanteEstatusCancelacion(ComprobanteInfo As CLS_ComprobanteInfo, CfdiInfo As CfdiStatusInfo, PSECFDI As CLS_GeneralConfigInfo.ePSECFDI) As Boolean
            Dim ValidaProceso As Boolean = True

            Select Case PSECFDI

                ' For PSATValida, the numeric code in ExtraValue decides. 0 means cancelled, with
                ' CfdiInfo.Fecha as the SAT date. 901 means in process, 902 means request
                ' rejected, and 903 returns False with the status untouched. Any other code
                ' changes nothing and returns True. CInt throws if ExtraValue cannot be converted
                ' to a number.
                Case CLS_GeneralConfigInfo.ePSECFDI.PSATValida
                    Select Case CInt(CfdiInfo.ExtraValue)

                        Case 0
                            ComprobanteInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.Cancelado
                            ComprobanteInfo.CancelledOnSAT = CfdiInfo.Fecha
                            ComprobanteInfo.isCancelledSAT = True

                        Case 901
                            ComprobanteInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.EnProceso
                            ComprobanteInfo.isCancelledSAT = False

                        Case 902
                            ComprobanteInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.SolicitudRechazada
                            ComprobanteInfo.isCancelledSAT = False

                        Case 903
                            ComprobanteInfo.isCancelledSAT = False
                            ValidaProceso = False
                    End Select

                ' For every other provider, cancelability is checked before the status. The text
                ' is trimmed, spaces become underscores and it is upper-cased, so "No cancelable"
                ' reaches RemoveSpecialCharacters as "NO_CANCELABLE". A match ends the method with
                ' False before any status is read.
                Case Else
                    If Not String.IsNullOrEmpty(CfdiInfo.EsCancelable) Then
                        If LORVAVEX.PROCNASA.Funciones.RemoveSpecialCharacters(CfdiInfo.EsCancelable.Trim().Replace(" ", "_").ToUpper) = "NO_CANCELABLE" Then
                            ComprobanteInfo.isCancelledSAT = False
                            ValidaProceso = False
                            Return ValidaProceso
                        End If
                    End If

                    ' The cancellation status gets the same normalization. All four cancelled
                    ' variants set the SAT date and flag. "EN_PROCESO" only clears the flag, and
                    ' several spellings of a rejection map to SolicitudRechazada. Any unrecognised
                    ' text leaves the voucher unchanged and still returns True.
                    If Not String.IsNullOrEmpty(CfdiInfo.EstatusCancelacion) Then
                        Select Case LORVAVEX.PROCNASA.Funciones.RemoveSpecialCharacters(CfdiInfo.EstatusCancelacion.Trim().Replace(" ", "_").ToUpper)

                            'Cancelado
                            'Cancelado_Sin_Aceptación
                            'Cancelado_Con_Aceptación
                            'Plazo_vencido
                            'En_Proceso
                            'Rechazo

                            Case "CANCELADO"
                                ComprobanteInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.Cancelado
                                ComprobanteInfo.CancelledOnSAT = CfdiInfo.Fecha
                                ComprobanteInfo.isCancelledSAT = True

                            Case "CANCELADO_SIN_ACEPTACION"
                                ComprobanteInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.CanceladoSinAceptacion
                                ComprobanteInfo.CancelledOnSAT = CfdiInfo.Fecha
                                ComprobanteInfo.isCancelledSAT = True

                            Case "CANCELADO_CON_ACEPTACION"
                                ComprobanteInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.CanceladoConAceptacion
                                ComprobanteInfo.CancelledOnSAT = CfdiInfo.Fecha
                                ComprobanteInfo.isCancelledSAT = True

                            Case "PLAZO_VENCIDO"
                                ComprobanteInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.PlazoVencido
                                ComprobanteInfo.CancelledOnSAT = CfdiInfo.Fecha
                                ComprobanteInfo.isCancelledSAT = True

                            Case "EN_PROCESO"
                                ComprobanteInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.EnProceso
                                ComprobanteInfo.isCancelledSAT = False

                            Case "RECHAZO", "RECHAZADO", "RECHAZO_CANCELACION", "RECHAZO_DE_CANCELACION", "SOLICITUD_RECHAZADA"
                                ComprobanteInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.SolicitudRechazada
                                ComprobanteInfo.isCancelledSAT = False
                        End Select

                    Else
                        ' When no cancellation status is given, the plain Estatus decides.
                        ' CANCELADO marks the voucher cancelled. VIGENTE resets it to Ninguno and
                        ' clears the SAT date, which undoes an earlier cancelled state. Any other
                        ' value changes nothing. Estatus must not be null on this path.
                        If CfdiInfo.Estatus.ToUpper.Trim = "CANCELADO" Then
                            ComprobanteInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.Cancelado
                            ComprobanteInfo.CancelledOnSAT = CfdiInfo.Fecha
                            ComprobanteInfo.isCancelledSAT = True

                        ElseIf CfdiInfo.Estatus.ToUpper.Trim = "VIGENTE" Then
                            ComprobanteInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.Ninguno
                            ComprobanteInfo.CancelledOnSAT = Nothing
                            ComprobanteInfo.isCancelledSAT = False
                        End If
                    End If
            End Select

            Return ValidaProceso
        End Function

#Region "Old"
        ''' <summary>
        ''' Actualiza el estado del comprobante y de la operación a cancelado
        ''' </summary>
        ''' <param name="ComprobanteInfo">Elemento CLS_ComprobanteInfo a cancelar</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CancelaComprobante_OLD(ByVal ComprobanteInfo As CLS_ComprobanteInfo, Optional ByVal EsPago As Boolean = False) As Integer

            ' Returns one of four results: the row count from the local update, 1 after a
            ' successful SAT step, -1 when that step returns nothing, or 0 for payment complements
            ' that stop early. It throws when ComprobanteInfo is Nothing, and in test mode for
            ' anything that is not a payment.
            Try

                If ComprobanteInfo IsNot Nothing Then
                    m_ComprobanteDAO = New CLS_ComprobanteDAO
                    m_ComprobanteDAO.ConnectionString = Me.ConnectionString

                    Dim response As Integer
                    Dim configBAL As New CLS_GeneralConfigBAL
                    configBAL.ConnectionString = Me.ConnectionString
                    Dim configuracion As CLS_GeneralConfigInfo = configBAL.LoadGeneralConfiguracion()

                    ' The voucher is marked cancelled and excluded from hub sending. When PDFs
                    ' live in the database, PDFFile is blanked because the stored file is deleted
                    ' just below. The update's returned count becomes the provisional result.
                    ComprobanteInfo.IsCancelled = True
                    ComprobanteInfo.CancelledOn = DateAndTime.Now()
                    ComprobanteInfo.SendToHub = False
                    ComprobanteInfo.PDFFile = IIf(configuracion.SavePDFInDB, "", ComprobanteInfo.PDFFile)
                    response = m_ComprobanteDAO.UpdateStatusCancelado(ComprobanteInfo)

                    Dim bookBAL = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Book

                    Dim fileFieldAttachmentBAL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_FileFieldAttachmentBAL

                    '' Elimina el archivo en la base de datos
                    If configuracion.SavePDFInDB Then
                        ' Removes the PDF attachment for this voucher's book entry only when PDFs
                        ' are kept in the database, which matches the blanked PDFFile above.
                        fileFieldAttachmentBAL.DeleteFile(ComprobanteInfo.ComprobanteBookId, "E", ComprobanteInfo.Id, "PDFFile")
                    End If

                    ' CanceloDocumento records whether the local update reported at least one
                    ' affected row.
                    If response > 0 Then
                        CanceloDocumento = True
                    Else
                        CanceloDocumento = False
                    End If

                    '' Actualiza la operación
                    Dim operacionInfo As New CLS_OperacionInfo
                    Dim operacionDAO As New CLS_OperacionDAO
                    Dim m_operacionDAO As New CLS_OperacionDAO
                    Dim serieInfo As New CLS_SerieInfo
                    Dim m_serieBAL As New CLS_SerieBAL

                    'Obtener la serie de la Operación Ibook
                    Dim bookBAL0 = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Book
                    bookBAL0.ConnectionString = Me.ConnectionString
                    ' Received invoices use the fixed "Recibidas" series, and all others use the
                    ' voucher's own folio series. The series scopes the operation lookups that
                    ' follow.
                    Dim nameBook = bookBAL0.GetBookName(ComprobanteInfo.OperationBookId)
                    If nameBook = "eFact_SRecibidas09" Then
                        serieInfo = m_serieBAL.GetSeriesBySerie("Recibidas")
                    Else
                        serieInfo = m_serieBAL.GetSeriesBySerie(ComprobanteInfo.FolioSeries)
                    End If

                    Dim m_operacionInfo As CLS_OperacionInfo

                    ' For a payment complement, the receivables policy operation is found by folio
                    ' when the UUID equals "" (a Nothing string also compares equal in VB) and by
                    ' UUID otherwise. When it is found, the voucher's OperationId and
                    ' OperationBookId are replaced, so the lookup below cancels that operation
                    ' instead.
                    If (EsPago) Then
                        If ComprobanteInfo.UUID = "" Then
                            m_operacionInfo = m_operacionDAO.GetOperacionPolizaCXCByFolioNumber(serieInfo, ComprobanteInfo.FolioNumber)
                        Else
                            m_operacionInfo = m_operacionDAO.GetOperacionPolizaCXCByUUID(serieInfo, ComprobanteInfo.UUID)
                        End If
                        If m_operacionInfo IsNot Nothing Then
                            ComprobanteInfo.OperationId = m_operacionInfo.Id
                            ComprobanteInfo.OperationBookId = m_operacionInfo.BookId
                        End If
                    End If

                    ' The operation found here is marked cancelled with the voucher's cancellation
                    ' time. It is reused later to record the SAT cancellation.
                    m_operacionInfo = m_operacionDAO.GetOperacionByComprobante(serieInfo, ComprobanteInfo.OperationBookId, ComprobanteInfo.OperationId)

                    If m_operacionInfo IsNot Nothing Then
                        m_operacionInfo.IsCancelled = True
                        m_operacionInfo.CancelledOn = ComprobanteInfo.CancelledOn
                        m_operacionDAO.UpdateStatusCancelado(m_operacionInfo)
                    End If

                    ' In production, a payment complement without a UUID only has its folio
                    ' reservation released and returns 0. No SAT call is made.
                    If configuracion IsNot Nothing AndAlso configuracion.CFDIEnProduccion Then
                        If EsPago AndAlso String.IsNullOrEmpty(ComprobanteInfo.UUID) Then
                            Dim INVCBAL As New CLS_InvoiceControlBAL
                            'Librar el número de folio para un complemento de pago comprometido
                            INVCBAL.Delete(ComprobanteInfo.FolioSeries, ComprobanteInfo.FolioNumber, ComprobanteInfo.EmisorRFC)
                            Return 0
                        End If
                    End If

                    ' Outside production, payments return 0 and everything else throws. By this
                    ' point the voucher and operation are already saved as cancelled, so the
                    ' exception only reports that the SAT step was skipped.
                    If configuracion IsNot Nothing AndAlso Not configuracion.CFDIEnProduccion AndAlso EsPago Then
                        Return 0
                    End If

                    If configuracion IsNot Nothing AndAlso Not configuracion.CFDIEnProduccion Then
                        Throw New Exception("El proyecto está configurado en modo Prueba la cancelación solo se realiza en el Sistema.")
                    End If

                    ' This condition is true for V2_0, V2_0_R2 and V3_3. For example, V3_3 makes
                    ' the Not part False, but the OrElse test is True, so the block runs. For any
                    ' other version the block is skipped and response keeps the local update
                    ' count.
                    If Not (configuracion.CFDVersion <> CLS_GeneralConfigInfo.eCFDVersion.V2_0 AndAlso
                       configuracion.CFDVersion <> CLS_GeneralConfigInfo.eCFDVersion.V2_0_R2) OrElse
                       configuracion.CFDVersion = CLS_GeneralConfigInfo.eCFDVersion.V3_3 Then

                        Try
                            Dim resultcfdi As String = ""
                            ' Received invoices are not sent for SAT cancellation. The text
                            ' "Recibidas" only makes the result non-empty so that they follow the
                            ' same success path below.
                            If nameBook = "eFact_SRecibidas09" Then
                                resultcfdi = "Recibidas"
                            Else
                                resultcfdi = CancelaCFDI_OLD(ComprobanteInfo, configuracion)
                            End If
                            ' A non-empty result counts as success. The operation and the voucher
                            ' get the SAT flag and the current time, and the result text is stored
                            ' as the voucher's acuse. The folio is released in invoice control,
                            ' and only if that release succeeds is the service proxy asked to
                            ' cancel the UUID for the issuer.
                            If Not String.IsNullOrEmpty(resultcfdi) Then
                                response = 1

                                If m_operacionInfo IsNot Nothing Then
                                    m_operacionInfo.IsCancelledonSAT = True
                                    m_operacionInfo.CancelledOnSAT = DateAndTime.Now()
                                    m_operacionDAO.UpdateStatusCanceladoOnSATCFDI(m_operacionInfo)
                                End If

                                ComprobanteInfo.isCancelledSAT = True
                                ComprobanteInfo.CancelledOnSAT = DateAndTime.Now()
                                ComprobanteInfo.AcuseCancelado = resultcfdi
                                m_ComprobanteDAO.UpdateStatusCanceladoOnSATCFDI(ComprobanteInfo)
                                Dim invoiceControlBal1 As New CLS_InvoiceControlBAL
                                Dim _resultLibre = invoiceControlBal1.Delete(ComprobanteInfo.FolioSeries, ComprobanteInfo.FolioNumber, ComprobanteInfo.EmisorRFC)
                                '' Liberar en PROCNASA
                                If _resultLibre Then
                                    Dim ctrl0 As New CLS_DalvatixServiceProxy
                                    Dim _res As Boolean = ctrl0.CancelaCFDI(ComprobanteInfo.EmisorRFC, ComprobanteInfo.UUID)
                                End If

                            Else
                                ' An empty result returns -1 without setting any SAT flag. The
                                ' local cancellation stays saved.
                                response = -1
                            End If

                        Catch ex As Exception
                            ' Any failure in the SAT step is rethrown with a message telling the
                            ' user the invoice stays cancelled locally and must also be cancelled
                            ' on the SAT site. The -1 assigned here is never returned.
                            response = -1
                            Throw New Exception(String.Format("No fue posible cancelar el CFDI directamente con el SAT. La factura se marcará como cancelada pero recuerde que tiene que cancelar manualmente esta factura en la página del SAT. {0}.", ex.Message))
                        End Try


                    End If

                    Return response

                Else
                    Throw New Exception("No se encontró la factura que intenta cancelar.")
                End If

            Catch ex As Exception
                Throw ex
            End Try

        End Function
#End Region


        ''' <summary>
        ''' Actualiza el estado del comprobante y de la operación a cancelado
        ''' </summary>
        ''' <param name="ComprobanteInfo">Elemento CLS_ComprobanteInfo a cancelar</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CancelaComprobanteImportado(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Integer

            ' Does the same local cancellation of voucher and operation as the method above. It
            ' has no payment-complement redirect, no production or test-mode checks, and no call
            ' that produces an acuse.
            Try

                If ComprobanteInfo IsNot Nothing Then
                    m_ComprobanteDAO = New CLS_ComprobanteDAO
                    m_ComprobanteDAO.ConnectionString = Me.ConnectionString

                    Dim response As Integer
                    Dim configBAL As New CLS_GeneralConfigBAL
                    configBAL.ConnectionString = Me.ConnectionString
                    Dim configuracion As CLS_GeneralConfigInfo = configBAL.LoadGeneralConfiguracion()

                    ComprobanteInfo.IsCancelled = True
                    ComprobanteInfo.CancelledOn = DateAndTime.Now()
                    ComprobanteInfo.SendToHub = False
                    ComprobanteInfo.PDFFile = IIf(configuracion.SavePDFInDB, "", ComprobanteInfo.PDFFile)
                    response = m_ComprobanteDAO.UpdateStatusCancelado(ComprobanteInfo)

                    Dim bookBAL = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Book
                    Dim fileFieldAttachmentBAL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_FileFieldAttachmentBAL

                    '' Elimina el archivo en la base de datos
                    If configuracion.SavePDFInDB Then
                        fileFieldAttachmentBAL.DeleteFile(ComprobanteInfo.ComprobanteBookId, "E", ComprobanteInfo.Id, "PDFFile")
                    End If

                    If response > 0 Then
                        CanceloDocumento = True
                    Else
                        CanceloDocumento = False
                    End If

                    '' Actualiza la operación
                    Dim operacionInfo As New CLS_OperacionInfo
                    Dim operacionDAO As New CLS_OperacionDAO
                    Dim m_operacionDAO As New CLS_OperacionDAO
                    Dim serieInfo As New CLS_SerieInfo
                    Dim m_serieBAL As New CLS_SerieBAL

                    'Obtener la serie de la Operación Ibook
                    Dim bookBAL0 = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Book
                    bookBAL0.ConnectionString = Me.ConnectionString
                    Dim nameBook = bookBAL0.GetBookName(ComprobanteInfo.OperationBookId)
                    If nameBook = "eFact_SRecibidas09" Then
                        serieInfo = m_serieBAL.GetSeriesBySerie("Recibidas")
                    Else
                        serieInfo = m_serieBAL.GetSeriesBySerie(ComprobanteInfo.FolioSeries)
                    End If


                    Dim m_operacionInfo As CLS_OperacionInfo
                    ' The operation may not exist; it is updated only when found.
                    m_operacionInfo = m_operacionDAO.GetOperacionByComprobante(serieInfo, ComprobanteInfo.OperationBookId, ComprobanteInfo.OperationId)
                    If m_operacionInfo IsNot Nothing Then
                        m_operacionInfo.IsCancelled = True
                        m_operacionInfo.CancelledOn = ComprobanteInfo.CancelledOn
                        m_operacionDAO.UpdateStatusCancelado(m_operacionInfo)
                    End If

                    ' Only V2_0 and V2_0_R2 are marked as cancelled on SAT here. They get response
                    ' 1 and the SAT flags with the current time, and their folio is released; the
                    ' proxy is notified only when that release succeeds. Other versions return the
                    ' local update count unchanged.
                    If configuracion.CFDVersion = CLS_GeneralConfigInfo.eCFDVersion.V2_0 OrElse
                       configuracion.CFDVersion = CLS_GeneralConfigInfo.eCFDVersion.V2_0_R2 Then

                        Try
                            response = 1

                            If m_operacionInfo IsNot Nothing Then
                                m_operacionInfo.IsCancelledonSAT = True
                                m_operacionInfo.CancelledOnSAT = DateAndTime.Now()
                                m_operacionDAO.UpdateStatusCanceladoOnSATCFDI(m_operacionInfo)
                            End If

                            ComprobanteInfo.isCancelledSAT = True
                            ComprobanteInfo.CancelledOnSAT = DateAndTime.Now()
                            m_ComprobanteDAO.UpdateStatusCanceladoOnSATCFDI(ComprobanteInfo)
                            Dim invoiceControlBal1 As New CLS_InvoiceControlBAL
                            Dim _resultLibre = invoiceControlBal1.Delete(ComprobanteInfo.FolioSeries, ComprobanteInfo.FolioNumber, ComprobanteInfo.EmisorRFC)
                            '' Liberar en PROCNASA
                            If _resultLibre Then
                                Dim ctrl0 As New CLS_DalvatixServiceProxy
                                Dim _res As Boolean = ctrl0.CancelaCFDI(ComprobanteInfo.EmisorRFC, ComprobanteInfo.UUID)
                            End If

                        Catch ex As Exception
                            ' A failure while recording the SAT state is rethrown with the same
                            ' manual-cancellation message. The voucher and operation keep the
                            ' local cancellation already saved.
                            response = -1
                            Throw New Exception(String.Format("No fue posible cancelar el CFDI directamente con el SAT. La factura se marcará como cancelada pero recuerde que tiene que cancelar manualmente esta factura en la página del SAT. {0}.", ex.Message))
                        End Try


                    End If

                    Return response

                Else
                    Throw New Exception("No se encontró la factura que intenta cancelar.")
                End If

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Actualiza el estado del comprobante
        ''' </summary>
        ''' <param name="ComprobanteInfo">Elemento CLS_ComprobanteInfo a actualizar</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SetEstatusDeComprobanteRespectoAGuardata(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Integer

            ' Saves the voucher's current status fields through UpdateStatusComprobante and
            ' returns that call's result. The configuration is loaded only to decide whether
            ' PDFFile is blanked before saving, as in the cancel methods. A Nothing voucher raises
            ' the same not-found exception the cancel methods use.
            Try

                If ComprobanteInfo IsNot Nothing Then
                    m_ComprobanteDAO = New CLS_ComprobanteDAO
                    m_ComprobanteDAO.ConnectionString = Me.ConnectionString

                    Dim response As Integer
                    Dim configBAL As New CLS_GeneralConfigBAL
                    configBAL.ConnectionString = Me.ConnectionString
                    Dim configuracion As CLS_GeneralConfigInfo = configBAL.LoadGeneralConfiguracion()

                    ComprobanteInfo.PDFFile = IIf(configuracion.SavePDFInDB, "", ComprobanteInfo.PDFFile)
                    response = m_ComprobanteDAO.UpdateStatusComprobante(ComprobanteInfo)

                    Return response

                Else
                    Throw New Exception("No se encontró la factura que intenta cancelar.")
                End If

            Catch ex As Exception
                Throw ex
            End Try

        End Function

#End Region

    End Class

End Namespace
