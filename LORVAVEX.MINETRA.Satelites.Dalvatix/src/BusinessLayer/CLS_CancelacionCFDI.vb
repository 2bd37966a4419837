Imports System.Data.SqlClient
Imports System.Text
Imports System.Windows.Forms
Imports CFDLib.CLS_ComprobanteInfo
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Dalvatix
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.Business
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.Business.Enumerators
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.Entity
Imports CFDLib.CLS_CertificadoInfo
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Complementos
Namespace BusinessLayer

    Public Class CLS_CancelacionCFDI

#Region "Declarations"
        ''' <summary>
        ''' m_OperacionBAL is used only by ContabilizarCancelacion, to find the operation number for
        ''' a serie and folio. m_OperacionDAO writes the cancelled flags of an operation in the
        ''' customer path.
        ''' </summary>
        Private m_OperacionBAL As CLS_OperacionBAL
        Private m_OperacionDAO As CLS_OperacionDAO
        ''' <summary>
        ''' m_ComprobanteDAO writes a comprobante's cancellation status and maps an operation type
        ''' to its CFD type. m_ComprobanteBAL loads comprobantes, applies a provider's status answer
        ''' to them and cancels received comprobantes.
        ''' </summary>
        Private m_ComprobanteDAO As CLS_ComprobanteDAO
        Private m_ComprobanteBAL As CLS_ComprobanteBAL
        Private m_CancelacionBAL As CLS_FacturasCancelacion_BAL
        ''' <summary>
        ''' Filled by GetCertificadoActivo at the start of ConsultarRespuestasPendientesDeClientes,
        ''' AceptarCancelacion and RechazarCancelacion, and read by later steps of the same call. It
        ''' therefore holds the certificate that was active at the last such call, and it is Nothing
        ''' on a fresh instance until one of them runs.
        ''' </summary>
        Private m_CertificadoInfo As CLS_CertificadoInfo
        ''' <summary>
        ''' Unlike the collaborators below, this one is created by its field initializer, and this
        ''' class never sets a ConnectionString on it. The series reads in the received-side methods
        ''' instead build their own CLS_SerieBAL bound to ConnectionString.
        ''' </summary>
        Private m_SerieBAL As New CLS_SerieBAL
        Private m_CertificateBAL As CLS_CertificadoBAL
        Private m_GeneralConfigBAL As CLS_GeneralConfigBAL
        ''' <summary>
        ''' Used only by ConsultarRespuestasPendientesAProveedores. The accept, reject and
        ''' notification methods each create their own CLS_CompaniaBAL for the same GetCompaniaInfo
        ''' call.
        ''' </summary>
        Private m_CompaniaBAL As CLS_CompaniaBAL
        Private m_FacturasCancelacionBAL As CLS_FacturasCancelacion_BAL
        ''' <summary>
        ''' Declared As Object, so StartCancelacion is resolved by name at run time. A wrong member
        ''' name or signature on the assigned object only fails when an archive cancellation
        ''' actually runs, and the error then reaches the log of that run.
        ''' </summary>
        Public Property Interface2Guardata As Object
        ''' <summary>
        ''' Never assigned inside this class, so a caller that turns on automatic acknowledgements
        ''' must set it first. Left as Nothing, the late-bound call in EnviarAcuse throws, and the
        ''' customer path writes that error text to Mensajes instead of sending.
        ''' </summary>
        Public Property InvoiceFunctions As Object
        ''' <summary>
        ''' Handed to the transactions opened by the consultation, accept and reject methods and to
        ''' the serie and folio-control helpers they create. The BAL fields created in the
        ''' constructor do not receive it, and the archive connections come from
        ''' MOD_Funciones.GetProjectConnectionString instead.
        ''' </summary>
        Public Property ConnectionString As String
        ''' <summary>
        ''' Within this class only AutoCompletarInformacionComprobantes touches this property, and
        ''' it only clears it.
        ''' </summary>
        Public Property EnviarUUID As String

        ''' <summary>
        ''' In the customer path this becomes a new list of every request processed, including
        ''' requests whose status query failed. In the supplier path it is the very list object the
        ''' provider returned, after SolicitudesCanceladasVencidas removed the UUIDs already stored,
        ''' so it holds only new requests.
        ''' </summary>
        Private m_LastConsultedUUIDs As List(Of String)
        ''' <summary>
        ''' Returns the internal list itself. It is Nothing until a consultation lists requests and
        ''' is reset at the start of each consultation.
        ''' </summary>
        Public ReadOnly Property LastConsultedUUIDs As List(Of String)
            Get
                Return m_LastConsultedUUIDs
            End Get
        End Property
#End Region

#Region "Constructor"

        ''' <summary>
        ''' The Is Nothing guards always pass here because the fields start as Nothing, so every
        ''' collaborator field checked below is created on each construction. Because the general
        ''' configuration is loaded during New, a failure in LoadGeneralConfiguracion surfaces as an
        ''' exception from the constructor itself.
        ''' </summary>
        Public Sub New()

            ' ConnectionString is still empty here, so it always comes from the global
            ' configuration. A caller can set another value after construction.
            If String.IsNullOrWhiteSpace(ConnectionString) Then
                ConnectionString = PROCNASA.[GLOBAL].CONFIG.SystemConnectionString
            End If

            If m_GeneralConfigBAL Is Nothing Then
                m_GeneralConfigBAL = New CLS_GeneralConfigBAL
            End If

            ' Loads the general configuration into the shared MOD_General.gGeneralConfig, which
            ' every instance reads. The public methods reload it before use.
            MOD_General.gGeneralConfig = Me.m_GeneralConfigBAL.LoadGeneralConfiguracion

            If m_CompaniaBAL Is Nothing Then
                m_CompaniaBAL = New CLS_CompaniaBAL
            End If

            If m_FacturasCancelacionBAL Is Nothing Then
                m_FacturasCancelacionBAL = New CLS_FacturasCancelacion_BAL
            End If

            If m_CertificateBAL Is Nothing Then
                m_CertificateBAL = New CLS_CertificadoBAL
            End If

            If m_ComprobanteBAL Is Nothing Then
                m_ComprobanteBAL = New CLS_ComprobanteBAL
            End If

            If m_ComprobanteDAO Is Nothing Then
                m_ComprobanteDAO = New CLS_ComprobanteDAO
            End If

            ' m_CancelacionBAL and m_FacturasCancelacionBAL are separate instances of the same
            ' class, and both read and save requests.
            If Me.m_CancelacionBAL Is Nothing Then
                Me.m_CancelacionBAL = New CLS_FacturasCancelacion_BAL
            End If

            If Me.m_OperacionDAO Is Nothing Then
                Me.m_OperacionDAO = New CLS_OperacionDAO
            End If

            If Me.m_OperacionBAL Is Nothing Then
                Me.m_OperacionBAL = New CLS_OperacionBAL
            End If

        End Sub

#End Region

#Region "Enums"
        Public Enum ComercioDigitalEstatusCancelacion As Integer
            Cancelado = 0
            EnProceso = 901
            Rechazado = 902
            NoCancelable = 903
        End Enum
#End Region

#Region "Structures"
        ''' <summary>
        ''' These names are lookup keys in the email template table. VerifyMailTemplate creates each
        ''' one when missing, so renaming a value leaves the old template unused.
        ''' </summary>
        Public Structure EmailTemplateNames
            Public Const SolicitudCancelacionFacturas As String = "SolicitudCancelacionFacturas"
            Public Const ConsultaCancelacionFacturas As String = "ConsultaCancelacionFacturas"
            Public Const AceptarCancelacionDeProveedor As String = "AceptarCancelacionDeProveedor"
            Public Const RechazarCancelacionDeProveedor As String = "RechazarCancelacionDeProveedor"
            Public Const PlantillaDeCorreoConDiseñoConsulta As String = "PlantillaDeConsultaDeCancelaciones"
            Public Const PlantillaDeCorreoConDiseñoAceptacion As String = "PlantillaDeAceptacionDeCancelaciones"
            Public Const PlantillaDeCorreoConDiseñoRechazo As String = "PlantillaDeRechazoDeCancelaciones"
        End Structure

        ''' <summary>
        ''' The Estatus column is written in this class with the literals VIGENTE and CANCELADO,
        ''' which equal Vigente and Cancelado here. Editing one of these constants would not change
        ''' those writes.
        ''' </summary>
        Public Structure sEstatusCancelacion
            Public Const Vigente As String = "VIGENTE"
            Public Const Cancelado As String = "CANCELADO"
            Public Const CanceladoSinAceptacion As String = "CANCELADO_SIN_ACEPTACION"
            Public Const CanceladoConAceptacion As String = "CANCELADO_CON_ACEPTACION"
            Public Const PlazoVencido As String = "PLAZO_VENCIDO"
            Public Const EnProceso As String = "EN_PROCESO"
            Public Const Rechazado As String = "RECHAZO"
            Public Const NoCancelable As String = "NO_CANCELABLE"
        End Structure

        ''' <summary>
        ''' These codes must match the series that the Verify methods create. Those methods repeat
        ''' the literals instead of using these constants.
        ''' </summary>
        Public Structure SeriesDefault
            ''' <summary>
            ''' CANC numbers cancellation folios and CONS the status-query details of issued
            ''' comprobantes, both in ObtenerEstatusDeCancelacion. CANCREC serves the accept and
            ''' reject answers, and CONSREC the supplier-side consultation.
            ''' </summary>
            Public Const Cancelacion As String = "CANC"
            Public Const ConsultasCancelacion As String = "CONS"
            Public Const RecibidasCancelacion As String = "CANCREC"
            Public Const RecibidasConsultasCancelacion As String = "CONSREC"
        End Structure
#End Region

#Region "Methods"

        ''' <summary>
        ''' Acceptance and expired term count as cancelled, along with the three cancelled states.
        ''' EnProceso, the two rejections and Ninguno do not. Declared without a return type, so
        ''' callers get a Boolean boxed as Object.
        ''' </summary>
        Public Shared Function IsCancelled(EstatusCancelacion As CLS_ComprobanteInfo.eEstatusCancelacion)
            Try
                ' Example: a provider answer parsed as PlazoVencido makes the customer path book
                ' and acknowledge the cancellation. EnProceso returns False, so the request is
                ' saved with that status and is listed again by the next run.
                If EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.Cancelado Or
                    EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.CanceladoSinAceptacion Or
                    EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.CanceladoConAceptacion Or
                        EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.AceptacionCancelacion Or
                        EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.PlazoVencido Then

                    Return True

                End If
                Return False

            Catch ex As Exception
                Throw New Exception(String.Format("IsCancelled: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Display text for mails and logs. Ninguno shows as "Vigente", and an unknown value as an
        ''' empty string.
        ''' </summary>
        Public Shared Function GetEstatusCancelacion(EstatusCancelacion As CLS_ComprobanteInfo.eEstatusCancelacion) As String
            Select Case EstatusCancelacion
                Case CLS_ComprobanteInfo.eEstatusCancelacion.Ninguno
                    Return "Vigente"
                Case CLS_ComprobanteInfo.eEstatusCancelacion.Cancelado
                    Return "Cancelado"
                Case CLS_ComprobanteInfo.eEstatusCancelacion.CanceladoSinAceptacion
                    Return "Cancelado Sin Aceptación"
                Case CLS_ComprobanteInfo.eEstatusCancelacion.CanceladoConAceptacion
                    Return "Cancelado Con Aceptación"
                Case CLS_ComprobanteInfo.eEstatusCancelacion.AceptacionCancelacion
                    Return "Aceptación Cancelación"
                Case CLS_ComprobanteInfo.eEstatusCancelacion.PlazoVencido
                    Return "Plazo Vencido"
                Case CLS_ComprobanteInfo.eEstatusCancelacion.EnProceso
                    Return "En Proceso"
                Case CLS_ComprobanteInfo.eEstatusCancelacion.SolicitudRechazada
                    Return "Solicitud Rechazada"
                Case CLS_ComprobanteInfo.eEstatusCancelacion.RechazoCancelacion
                    Return "Rechazo Cancelación"
                Case Else
                    Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' Returns False at the first blocking document, so the order of the two checks only
        ''' affects how much is read. Any lookup failure is rethrown with an EsCancelable prefix
        ''' rather than read as not cancelable, so callers must tell an error apart from a False
        ''' result.
        ''' </summary>
        Public Function EsCancelable(ComprobanteInfo As CLS_ComprobanteInfo) As Boolean
            Try

                ' A comprobante is cancelable only when two checks pass. Every related document
                ' with a UUID must already be cancelled at the tax authority, and every payment
                ' receipt with a PUUID referencing it must be cancelled. Related documents without
                ' a UUID are ignored.
                Dim DocumentoRelacionDAO = New CLS_DocumentoRelacionDAO
                ' Single quotes in the UUID are doubled so it stays inside the quoted literal of
                ' the filter text. A Nothing UUID becomes an empty literal.
                Dim DocumentosRelacion = DocumentoRelacionDAO.GetDocumentosRelacionTableBySerieAndFolio(ComprobanteInfo.FolioSeries, ComprobanteInfo.FolioNumber, String.Format("and UUID = '{0}'", If(ComprobanteInfo.UUID, String.Empty).Replace("'", "''")))
                If DocumentosRelacion IsNot Nothing AndAlso DocumentosRelacion.Count > 0 Then
                    For Each DocsRel In DocumentosRelacion
                        Dim ComprobanteRel = New CLS_ComprobanteInfo With {
                            .Id = DocsRel.ComprobanteId,
                            .ComprobanteBookId = DocsRel.ComprobanteBookId
                        }
                        ' Only the two ids are filled before GetComprobante. A related comprobante
                        ' it cannot find is skipped rather than treated as blocking. Example: with
                        ' three related rows where the second has a UUID but isCancelledSAT is
                        ' False, the method returns False without loading the third.
                        ComprobanteRel = m_ComprobanteBAL.GetComprobante(ComprobanteRel)
                        If ComprobanteRel IsNot Nothing Then
                            If Not String.IsNullOrWhiteSpace(ComprobanteRel.UUID) Then
                                If Not ComprobanteRel.isCancelledSAT Then
                                    Return False
                                End If
                            End If
                        End If
                    Next
                End If
                Dim RecepcionPagosBAL = New CLS_RecepcionPagosBAL
                ' Payment receipts are found by this comprobante's own UUID, not by serie and
                ' folio. A comprobante without a UUID passes its Nothing or blank value straight
                ' to GetComprobantesByUUID.
                Dim DTCfdidos = RecepcionPagosBAL.GetComprobantesByUUID(ComprobanteInfo.UUID)

                If DTCfdidos IsNot Nothing Then
                    If DTCfdidos.Rows.Count > 0 Then
                        For Each Row As DataRow In DTCfdidos.Rows

                            ' Rows with a blank PUUID are not counted, so only receipts that carry
                            ' a PUUID can block the cancellation.
                            If Not String.IsNullOrWhiteSpace(Row("PUUID").ToString) Then
                                ' CBool on a DBNull IsCancelled throws, which surfaces as an
                                ' EsCancelable error.
                                If Not CBool(Row("IsCancelled")) Then
                                    Return False
                                End If
                            End If

                        Next
                    End If
                End If

                ' Reaching this point means neither check found a blocking document. That includes
                ' the case where both lookups returned nothing at all.
                Return True

            Catch ex As Exception
                Throw New Exception(String.Format("EsCancelable: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Returns True only when Total is above 5000 and none of the exclusions below match. The
        ''' exclusions are tested in order, and the first match returns False. Example: a Total of
        ''' exactly 5000 returns False without loading the comprobante type. Any failure, including
        ''' a Nothing from GetTipoComprobante, is rethrown with a RequiereAceptacion prefix.
        ''' </summary>
        Public Function RequiereAceptacion(ComprobanteInfo As CLS_ComprobanteInfo) As Boolean

            'Las facturas con folio de fiscal RFC del receptor fiscal XAXX010101000 y XEXX010101000, deben enviarse canceladas sin solicitar aceptación. 
            'Las facturas cuya fecha de timbrado sea mayora 72 horas, deben ser canceladas sin solicitar aceptación. 

            Try
                RequiereAceptacion = False
                If (ComprobanteInfo.Total > 5000) Then
                    Dim TipoComprobanteBAL As New CLS_TipoComprobanteBAL
                    Dim TipoComprobanteInfo As CLS_TipoComprobanteInfo = TipoComprobanteBAL.GetTipoComprobante(ComprobanteInfo.OperationType)

                    ' The type comes from OperationType through the type catalogue, not from a
                    ' field of the comprobante itself. Nomina, Egreso and Traslado types return
                    ' False whatever the receptor or date.
                    If TipoComprobanteInfo.TipoCfd = TypeCFD.Nomina Then
                        Return False
                    ElseIf TipoComprobanteInfo.TipoCfd = TypeCFD.Egreso Then
                        Return False
                    ElseIf TipoComprobanteInfo.TipoCfd = TypeCFD.Traslado Then
                        Return False
                    ElseIf TipoComprobanteInfo.IsRetencion OrElse TipoComprobanteInfo.TipoCfd = TypeCFD.Pago Then
                        Return False
                    ElseIf ComprobanteInfo.ReceptorRfc = "XAXX010101000" Then
                        Return False
                    ElseIf ComprobanteInfo.ReceptorRfc = "XEXX010101000" Then
                        Return False
                    ElseIf (ComprobanteInfo.FechaTimbrado.AddHours(72) > Now) Then
                        Return False
                    End If

                    Return True
                End If

                Return False

            Catch ex As Exception
                Throw New Exception(String.Format("RequiereAceptacion: {0}", ex.Message))
            End Try
        End Function

        Public Shared Function GetEnumEstatusCancelacion(EstatusCancelacion As String) As CLS_ComprobanteInfo.eEstatusCancelacion
            ' Trimming, upper-casing and turning spaces into underscores come before
            ' RemoveSpecialCharacters, so case and surrounding spaces in the provider text do not
            ' change the result. Unknown text gives Ninguno, which callers treat as no status. A
            ' Nothing argument throws on Trim.
            Dim estatus As String = LORVAVEX.PROCNASA.Funciones.RemoveSpecialCharacters(EstatusCancelacion.Trim().ToUpper().Replace(" ", "_"))

            ' Only these eight texts are recognised. The single-word RECHAZO and ACEPTACION
            ' answers handled by AceptarCancelacion and RechazarCancelacion are not among them,
            ' because those methods compare their own normalised text instead of calling this
            ' parser.
            Select Case estatus
                Case "CANCELADO"
                    Return CLS_ComprobanteInfo.eEstatusCancelacion.Cancelado
                Case "CANCELADO_SIN_ACEPTACION"
                    Return CLS_ComprobanteInfo.eEstatusCancelacion.CanceladoSinAceptacion
                Case "CANCELADO_CON_ACEPTACION"
                    Return CLS_ComprobanteInfo.eEstatusCancelacion.CanceladoConAceptacion
                Case "ACEPTACION_CANCELACION"
                    Return CLS_ComprobanteInfo.eEstatusCancelacion.AceptacionCancelacion
                Case "PLAZO_VENCIDO"
                    Return CLS_ComprobanteInfo.eEstatusCancelacion.PlazoVencido
                Case "EN_PROCESO"
                    Return CLS_ComprobanteInfo.eEstatusCancelacion.EnProceso
                Case "SOLICITUD_RECHAZADA"
                    Return CLS_ComprobanteInfo.eEstatusCancelacion.SolicitudRechazada
                Case "RECHAZO_CANCELACION"
                    Return CLS_ComprobanteInfo.eEstatusCancelacion.RechazoCancelacion
            End Select

            Return CLS_ComprobanteInfo.eEstatusCancelacion.Ninguno
        End Function

        Public Shared Function GetEnumEsCancelable(EsCancelable As String) As CLS_ComprobanteInfo.eEsCancelable
            ' Matched against the enum member names after the same normalisation. Unknown text
            ' gives NINGUNO.
            Dim estatus As String = LORVAVEX.PROCNASA.Funciones.RemoveSpecialCharacters(EsCancelable.Trim().ToUpper().Replace(" ", "_"))

            ' The case labels come from the member names through ToString, so renaming an
            ' eEsCancelable member changes the text it accepts. A provider text that matches no
            ' member name returns NINGUNO.
            Select Case estatus
                Case CLS_ComprobanteInfo.eEsCancelable.CANCELABLE_SIN_ACEPTACION.ToString
                    Return CLS_ComprobanteInfo.eEsCancelable.CANCELABLE_SIN_ACEPTACION
                Case CLS_ComprobanteInfo.eEsCancelable.CANCELABLE_CON_ACEPTACION.ToString
                    Return CLS_ComprobanteInfo.eEsCancelable.CANCELABLE_CON_ACEPTACION
                Case CLS_ComprobanteInfo.eEsCancelable.NO_CANCELABLE.ToString
                    Return CLS_ComprobanteInfo.eEsCancelable.NO_CANCELABLE
            End Select

            Return CLS_ComprobanteInfo.eEsCancelable.NINGUNO
        End Function

        Public Function GetPlantilla(dt As DataTable) As String
            'RFCEmisor
            'EmisorRazonSocial
            'UUID
            'Total
            'FechaEmision

            Try

                ' Builds the HTML summary table. dt must have RFCEmisor, EmisorRazonSocial, UUID,
                ' Total, FechaEmision and EstatusCancelacion. A DBNull Total makes CDbl throw, and
                ' the whole table fails.
                Dim TablaPrincipalSb = New StringBuilder
                ' oDateTime and VarDate are declared once outside the loop and overwritten on each
                ' row. Both branches set VarDate, so no row inherits the date of the previous one.
                Dim oDateTime As New DateTime
                Dim VarDate As String

                'Construimos tabla con informacion
                TablaPrincipalSb.AppendLine("<center><table width='1582' border='1' style='font-size:18px; font-family:arial ;color: black; text-align:center'>")
                TablaPrincipalSb.AppendLine("  <tr  bgcolor='#2D3E6E'>")
                TablaPrincipalSb.AppendLine("    <td width='145' style='color: #fff' ><b >RFC Emisor</b></td>")
                TablaPrincipalSb.AppendLine("    <td width='187' style='color: #fff' ><b >Razon Social</b></td>")
                TablaPrincipalSb.AppendLine("    <td width='153' style='color: #fff' ><b >UUID</b></td>")
                TablaPrincipalSb.AppendLine("    <td width='46' style='color: #fff' ><b >Monto</b></td>")
                TablaPrincipalSb.AppendLine("    <td width='192' style='color: #fff' ><b >Fecha Timbrado</b></td>")
                TablaPrincipalSb.AppendLine("    <td width='192' style='color: #fff'><b ><p>Estatus de Cancelacion</b></p></td>")
                TablaPrincipalSb.AppendLine("  </tr>")
                ' An empty dt still yields a complete table holding only the header row. A Nothing
                ' dt throws on Rows and is rethrown with a GetPlantilla prefix.
                For Each Row As DataRow In dt.Rows
                    If String.IsNullOrWhiteSpace(Row("FechaEmision").ToString) Then
                        VarDate = ""
                    Else
                        ' CDate parses with the current culture. A blank date gives an empty cell.
                        oDateTime = CDate(Row("FechaEmision").ToString)
                        VarDate = oDateTime.ToShortDateString.ToString
                    End If

                    TablaPrincipalSb.AppendLine("  <tr>")
                    ' Total is formatted with the currency pattern of the culture of the process
                    ' that builds the mail, not of the recipient. The same amount can therefore
                    ' look different on machines with other regional settings.
                    Dim Total As Double = CDbl(Row("Total"))
                    ' Every text column is inserted as it comes from the row. ToString turns a
                    ' DBNull cell into an empty string, so a missing RFC, name or UUID shows as an
                    ' empty cell rather than an error.
                    TablaPrincipalSb.AppendLine(String.Format("    <td style='font-size:16px; font-family:arial ' width='145'>{0}</td>", Row("RFCEmisor").ToString))
                    TablaPrincipalSb.AppendLine(String.Format("    <td style='font-size:16px; font-family:arial ' width='187'>{0}</td>", Row("EmisorRazonSocial").ToString))
                    TablaPrincipalSb.AppendLine(String.Format("    <td style='font-size:16px; font-family:arial ' width='153'>{0}</td>", Row("UUID").ToString))
                    TablaPrincipalSb.AppendLine(String.Format("    <td style='font-size:16px; font-family:arial ' width='46'>{0}</td>", Total.ToString("C")))
                    TablaPrincipalSb.AppendLine(String.Format("    <td style='font-size:16px; font-family:arial ' width='192'><p>{0}</p></td>", VarDate))
                    ' A status outside the known values shows as an empty cell.
                    TablaPrincipalSb.AppendLine(String.Format("    <td style='font-size:16px; font-family:arial ' width='192'>{0}</td>", GetEstatusCancelacion(CType(Row("EstatusCancelacion"), CLS_ComprobanteInfo.eEstatusCancelacion))))
                    TablaPrincipalSb.AppendLine("  </tr>")
                Next
                TablaPrincipalSb.AppendLine("</table>")
                TablaPrincipalSb.AppendLine("</center>")

                Return TablaPrincipalSb.ToString
            Catch ex As Exception
                Throw New Exception(String.Format("GetPlantilla: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Used by NotificarRespuestaAProveedorPlantilla for both the acceptance and the rejection
        ''' mail. The single row describes the request passed in.
        ''' </summary>
        Public Function GetPlantillaCancelacion(CancelacionInfo As CLS_FacturasCancelacion_Info) As String


            ' Builds the one-row HTML table for an answer to a supplier. The last column always
            ' shows the day the mail is built, not a stored date.
            Try
                Dim varDate As String

                ' Or evaluates both sides. The second side turns the date into text, which is
                ' never blank, so only Date.MinValue gives an empty cell.
                If Date.MinValue = CancelacionInfo.FechaEmision Or String.IsNullOrWhiteSpace(CancelacionInfo.FechaEmision) Then
                    varDate = String.Empty
                Else
                    varDate = CancelacionInfo.FechaEmision.ToShortDateString.ToString
                End If

                Dim TablaPrincipalSb = New StringBuilder


                'Construimos tabla con informacion
                TablaPrincipalSb.AppendLine("<center><table width='1582' border='1' style='font-size:18px; font-family:arial ;color: black; text-align:center'>")
                TablaPrincipalSb.AppendLine("  <tr bgcolor='#2D3E6E'>")
                TablaPrincipalSb.AppendLine("    <td  width='145'style=""color:white""><b>Folio Fiscal</b></td>")
                TablaPrincipalSb.AppendLine("    <td  width='187'style=""color:white""><b>RFC Receptor</b></td>")
                TablaPrincipalSb.AppendLine("    <td  width='153'style=""color:white""><b>Razon Social Receptor</b></td>")
                TablaPrincipalSb.AppendLine("    <td  width='192'style=""color:white""><b>Fecha Timbrado</b></td>")
                TablaPrincipalSb.AppendLine("    <td  width='46'style=""color:white""><b>Monto</b></td>")
                TablaPrincipalSb.AppendLine("    <td  width='192'style=""color:white""><b><p>Fecha Rechazo</b></p></td>")
                TablaPrincipalSb.AppendLine("  </tr>")
                TablaPrincipalSb.AppendLine("  <tr>")

                ' UUID, RFCReceptor and ReceptorRazonSocial are each read with ToString. A Nothing
                ' in any of them throws, so the table is not built and the error carries a
                ' GetPlantillaCancelacion prefix.
                TablaPrincipalSb.AppendLine(String.Format("    <td style=' font-size:16px;font-family:arial ' width='145'>{0}</td>", CancelacionInfo.UUID.ToString()))
                TablaPrincipalSb.AppendLine(String.Format("    <td style=' font-size:16px;font-family:arial ' width='187'>{0}</td>", CancelacionInfo.RFCReceptor.ToString))
                TablaPrincipalSb.AppendLine(String.Format("    <td style=' font-size:16px;font-family:arial ' width='153'>{0}</td>", CancelacionInfo.ReceptorRazonSocial.ToString))
                TablaPrincipalSb.AppendLine(String.Format("    <td style=' font-size:16px;font-family:arial ' width='192'>{0}</td>", varDate))
                ' The same culture-dependent currency format as GetPlantilla is used, so both
                ' designed mails show amounts alike.
                TablaPrincipalSb.AppendLine(String.Format("    <td style=' font-size:16px;font-family:arial ' width='46'>{0}</td>", CancelacionInfo.Total.ToString("C")))
                TablaPrincipalSb.AppendLine(String.Format("    <td style=' font-size:16px;font-family:arial ' width='192'>{0}</td>", Date.Now.ToShortDateString.ToString))
                TablaPrincipalSb.AppendLine("  </tr>")
                TablaPrincipalSb.AppendLine("</table>")
                TablaPrincipalSb.AppendLine("</center>")

                Return TablaPrincipalSb.ToString
            Catch ex As Exception
                Throw New Exception(String.Format("GetPlantillaCancelacion: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Re-queries the provider for every request waiting on a customer's answer. For requests
        ''' now cancelled, it marks the operation and the comprobante, removes the provision,
        ''' updates the archive, books the cancellation and sends the acknowledgement. Horas is used
        ''' only when UUIDs is empty; with UUIDs given, exactly those requests are read. Returns
        ''' False if the setup or a status query fails. Errors in the later steps are only written
        ''' to Mensajes.
        ''' </summary>
        Public Function ConsultarRespuestasPendientesDeClientes(Horas As Integer, ByRef Mensajes As List(Of String), Optional UUIDs As List(Of String) = Nothing,
                                                                Optional ThrowExceptions As Boolean = False) As Boolean

            'Consultar pendientes de respuesta a clientes
            'Recuperar el estatus de acuerdo a la respuesta del servicio

            Dim Response As Boolean = True
            ' Mensajes is ByRef, so a caller that passes Nothing gets back the list created here.
            If Mensajes Is Nothing Then
                Mensajes = New List(Of String)
            End If

            ' One outer Try wraps everything below. A failure before the loop ends the whole run
            ' with Response False, while failures inside the loop are caught step by step, unless
            ' ThrowExceptions rethrows them.
            Try

                ' Cleared first, so a run that fails before listing any request leaves
                ' LastConsultedUUIDs as Nothing. The summary mail reads that as no new requests.
                Me.m_LastConsultedUUIDs = Nothing
                ' The active certificate is kept in a field because ObtenerEstatusDeCancelacion
                ' reads its key and certificate from it.
                m_CertificadoInfo = Me.m_CertificateBAL.GetCertificadoActivo(Now)
                If m_CertificadoInfo Is Nothing Then
                    Throw New Exception("No se fue posible cargar el Certificado.")
                End If

                ' Reloaded here so that configuration changes made since construction, such as the
                ' provider choice or the automatic-sending switches, apply to this run. The shared
                ' value is replaced for every other instance as well.
                MOD_General.gGeneralConfig = Me.m_GeneralConfigBAL.LoadGeneralConfiguracion

                If MOD_General.gGeneralConfig Is Nothing Then
                    Throw New Exception("No se fue posible cargar la configuración general.")
                End If

                'LEER PENDIENTES

                Dim RespuestasCancelaciones As List(Of CLS_FacturasCancelacion_Info) = Nothing


                ' Horas goes only to GetEntityObjects. An empty UUIDs list counts the same as
                ' Nothing, so passing New List(Of String) lists pending requests by Horas rather
                ' than none.
                If UUIDs Is Nothing OrElse UUIDs.Count <= 0 Then

                    RespuestasCancelaciones = Me.m_CancelacionBAL.GetEntityObjects(CLS_FacturasCancelacion_Info.eTipoCancelacion.RespuestaPendienteDeCliente, CLS_ComprobanteInfo.eEstatusCancelacion.EnProceso, Horas)

                Else
                    ' The type and status arguments are the same as in the Horas branch, so both
                    ' branches ask for requests of the same kind and differ only in how they are
                    ' selected.
                    RespuestasCancelaciones = Me.m_CancelacionBAL.GetCancelacionesInfo(UUIDs, CLS_FacturasCancelacion_Info.eTipoCancelacion.RespuestaPendienteDeCliente, CLS_ComprobanteInfo.eEstatusCancelacion.EnProceso)
                End If


                ' A Nothing or empty result goes to the Else branch, which logs a count of zero
                ' and leaves LastConsultedUUIDs as Nothing.
                If RespuestasCancelaciones IsNot Nothing AndAlso RespuestasCancelaciones.Count > 0 Then

                    ' Timestamps use HH:mm:ss:fff, for example 14:03:07:512, so the lines of one
                    ' run can be ordered by time of day.
                    Mensajes.Add(String.Format("{0} - Cancelaciones pendientes por respuesta de clientes: {1}", Now.ToString("HH:mm:ss:fff"), RespuestasCancelaciones.Count))

                    m_LastConsultedUUIDs = New List(Of String)

                    For Each RespuestaCancelacion In RespuestasCancelaciones

                        ' Declared inside the loop, so each request starts with Cancelled False,
                        ' an empty acknowledgement and no comprobante. When the status query
                        ' fails, Cancelled stays False, and the provision, archive, accounting and
                        ' acknowledgement steps are skipped for that request.
                        Dim Cancelled As Boolean = False
                        Dim AcuseXML As String = String.Empty
                        Dim ComprobanteInfo As CLS_ComprobanteInfo = Nothing

                        Mensajes.Add(String.Format("{0} - Procesando comprobante. {1}{2}: {3}", Now.ToString("HH:mm:ss:fff"), RespuestaCancelacion.FolioSerie, RespuestaCancelacion.FolioNumber, RespuestaCancelacion.UUID))
                        ' Added before any step runs, so a request whose query later fails still
                        ' counts as consulted in LastConsultedUUIDs.
                        m_LastConsultedUUIDs.Add(RespuestaCancelacion.UUID)

                        ' Each step for a request has its own Try, so one request's failure does
                        ' not stop the loop. With ThrowExceptions set, the rethrow is caught again
                        ' by the outer Catch. That logs the message a second time and skips the
                        ' remaining requests.
                        Try

                            ' Only the two ids are set here. GetComprobante returns the full
                            ' object that the status query needs, or Nothing when it cannot find
                            ' the comprobante.
                            ComprobanteInfo = New CLS_ComprobanteInfo With {
                                .Id = RespuestaCancelacion.ComprobanteId,
                                .ComprobanteBookId = RespuestaCancelacion.ComprobanteBookId
                            }

                            ComprobanteInfo = m_ComprobanteBAL.GetComprobante(ComprobanteInfo)
                            ' ObtenerEstatusDeCancelacion saves the query detail and commits its
                            ' own transaction before returning. Those writes persist even when a
                            ' later step for this request fails.
                            RespuestaCancelacion.EstatusCancelacion = Me.ObtenerEstatusDeCancelacion(ComprobanteInfo, RespuestaCancelacion, AcuseXML)
                            ' Cancelled can become True only when GetComprobante returned an
                            ' object, because ObtenerEstatusDeCancelacion reads
                            ' ComprobanteInfo.EstatusCancelacion. The steps below rely on that.
                            Cancelled = Me.IsCancelled(RespuestaCancelacion.EstatusCancelacion)

                            Mensajes.Add(String.Format("{0} - Estatus de cancelación: {1}", Now.ToString("HH:mm:ss:fff"), Me.GetEstatusCancelacion(RespuestaCancelacion.EstatusCancelacion)))

                        Catch ex As Exception
                            Mensajes.Add(String.Format("{0} - {1}", Now.ToString("HH:mm:ss:fff"), ex.Message))
                            Response = False
                            If ThrowExceptions Then
                                Throw New Exception(ex.Message)
                            End If
                        End Try

                        Try

                            'ACTUALIZA LOS COMPROBANTES CANCELADOS
                            RespuestaCancelacion.Estatus = "VIGENTE"

                            ' Estatus is reset to VIGENTE just above and becomes CANCELADO only
                            ' here. A request whose query failed therefore keeps VIGENTE in
                            ' memory.
                            If Cancelled Then
                                RespuestaCancelacion.FechaCancelacion = Now
                                RespuestaCancelacion.Estatus = "CANCELADO"

                                If RespuestaCancelacion.EstatusCancelacion <> CLS_ComprobanteInfo.eEstatusCancelacion.Ninguno Then
                                    Me.m_CancelacionBAL.UpdateEstatusCancelacion(RespuestaCancelacion)
                                End If

                                ' Only ids and flags are filled. CancelledOn and CancelledOnSAT
                                ' each read Now separately, so the two stamps can differ by a few
                                ' milliseconds.
                                Dim OperacionInfo As New CLS_OperacionInfo
                                With OperacionInfo
                                    .Id = RespuestaCancelacion.OperacionId
                                    .BookId = RespuestaCancelacion.OperacionBookId
                                    .IsCancelled = True
                                    .IsCancelledonSAT = True
                                    .CancelledOn = Now
                                    .CancelledOnSAT = Now
                                End With

                                ' The operation and the comprobante receive the same cancelled
                                ' flags, both stamped with the current time.
                                Me.m_OperacionDAO.UpdateStatusCanceladoCFDI(OperacionInfo)

                                ' These flags are set on the same object that
                                ' UpdateStatusComprobante receives below, inside the same Try. If
                                ' UpdateStatusCanceladoCFDI throws, the flags and the status write
                                ' are both skipped for this request.
                                With ComprobanteInfo
                                    .IsCancelled = True
                                    .CancelledOn = Now
                                    .isCancelledSAT = True
                                    .CancelledOnSAT = Now
                                End With
                            End If

                            ' ComprobanteInfo is Nothing here when GetComprobante returned
                            ' Nothing. In that case no status is written back for this request,
                            ' although the request itself was already saved by the status query.
                            If ComprobanteInfo IsNot Nothing Then
                                ' An empty acknowledgement never overwrites one already held by
                                ' the comprobante.
                                If Not String.IsNullOrWhiteSpace(AcuseXML) Then
                                    ComprobanteInfo.AcuseCancelado = AcuseXML
                                End If

                                ' The status is written whenever its numeric value is zero or
                                ' more, whether or not the request counted as cancelled. The write
                                ' therefore also happens for requests that did not count as
                                ' cancelled.
                                If RespuestaCancelacion.EstatusCancelacion >= 0 Then
                                    ComprobanteInfo.EstatusCancelacion = RespuestaCancelacion.EstatusCancelacion
                                    Me.m_ComprobanteDAO.UpdateStatusComprobante(ComprobanteInfo)
                                End If

                            End If


                        Catch ex As Exception
                            Mensajes.Add(String.Format("{0} - {1}", Now.ToString("HH:mm:ss:fff"), ex.Message))
                        End Try

                        Try

                            If Cancelled Then

                                'CANCELA EN PROVISION Y GENERA COMPLEMENTO DE CANCELACION
                                Dim InvoiceControlBAL As New Interfaces.CLS_InvoiceControlBAL
                                ' The provider cancellation call runs only after the provision was
                                ' deleted. Its return value is not checked, and any exception is
                                ' only logged.
                                Dim ReturnDelete As Boolean = InvoiceControlBAL.Delete(ComprobanteInfo.FolioSeries, ComprobanteInfo.FolioNumber, ComprobanteInfo.EmisorRFC)
                                If ReturnDelete Then
                                    Dim ServiceProxy = New CLS_DalvatixServiceProxy
                                    Dim ReturnCvoDel As Boolean = ServiceProxy.CancelaCFDI(ComprobanteInfo.EmisorRFC, ComprobanteInfo.UUID)
                                End If

                            End If

                        Catch ex As Exception
                            Mensajes.Add(String.Format("{0} - {1}", Now.ToString("HH:mm:ss:fff"), ex.Message))
                        End Try

                        'GUARDATA ENVIO AUTOMATICO
                        If Cancelled AndAlso MOD_General.gGeneralConfig IsNot Nothing Then

                            ' Reached only for cancelled requests. Each of the three steps below
                            ' catches and logs its own errors, so an archive failure does not stop
                            ' the accounting or the acknowledgement for the same request.
                            If MOD_General.gGeneralConfig.IsAutomaticSending2Guardata Then
                                Dim GuardataMessage As String = String.Empty
                                Dim IsInGuardata As Boolean
                                Dim IsCancelledInGuardata As Boolean
                                Try
                                    ' Sending also needs a project id above zero. With 0, nothing
                                    ' is sent and no message is added.
                                    If MOD_General.gGeneralConfig IsNot Nothing AndAlso MOD_General.gGeneralConfig.IdGuardataProject > 0 AndAlso
                                    MOD_General.gGeneralConfig.IsAutomaticSending2Guardata Then

                                        ' This overload only acts when Interface2Guardata holds an
                                        ' object whose type name is CLS_Interface2Guardata.
                                        ' Otherwise both flags stay False.
                                        Me.CancelarEnGuardata(ComprobanteInfo.UUID, MOD_General.gGeneralConfig.IdGuardataProject, IsInGuardata, IsCancelledInGuardata)

                                    End If

                                    If IsCancelledInGuardata Then
                                        Mensajes.Add(String.Format("{0} - Cancelado en Guardata.", Now.ToString("HH:mm:ss:fff")))
                                    End If

                                Catch ex As Exception
                                    ' Caught here so the error is written to Mensajes below rather
                                    ' than reaching the outer Catch, which would stop the
                                    ' remaining requests.
                                    GuardataMessage = ex.Message
                                End Try


                                If Not String.IsNullOrWhiteSpace(GuardataMessage) Then
                                    Mensajes.Add(String.Format("{0} - {1}", Now.ToString("HH:mm:ss:fff"), GuardataMessage))
                                End If

                            End If


                            ' With this setting on, ContabilizarCancelacion runs for the
                            ' comprobante's serie and folio. It returns an empty string whenever
                            ' it completes, so only an exception produces a line here.
                            If MOD_General.gGeneralConfig.CxCContabilizaAutomatica Then

                                Dim OperacionMessage As String = String.Empty

                                Try
                                    OperacionMessage = Me.ContabilizarCancelacion(ComprobanteInfo.FolioSeries, ComprobanteInfo.FolioNumber)
                                Catch ex As Exception
                                    OperacionMessage = ex.Message
                                End Try

                                If Not String.IsNullOrWhiteSpace(OperacionMessage) Then
                                    Mensajes.Add(String.Format("{0} - {1}", Now.ToString("HH:mm:ss:fff"), OperacionMessage))
                                End If

                            End If


                            'Enviar Acuse de Cancelacion
                            If MOD_General.gGeneralConfig.IsAutoSendAcuse Then

                                Dim AcuseMessage As String = String.Empty
                                Try
                                    ' The acknowledgement goes to the receptor address stored on
                                    ' the cancellation request, not to the comprobante's own
                                    ' address.
                                    ComprobanteInfo.Email = RespuestaCancelacion.EmailReceptor
                                    AcuseMessage = Me.EnviarAcuse(ComprobanteInfo)
                                Catch ex As Exception
                                    AcuseMessage = ex.Message
                                End Try

                                If Not String.IsNullOrWhiteSpace(AcuseMessage) Then
                                    Mensajes.Add(String.Format("{0} - {1}", Now.ToString("HH:mm:ss:fff"), AcuseMessage))
                                End If

                            End If

                        End If

                    Next

                Else

                    Mensajes.Add(String.Format("{0} - Cancelaciones pendientes por respuesta de clientes: 0", Now.ToString("HH:mm:ss:fff")))

                End If

            Catch ex As Exception

                ' The outer Catch adds the method name to the line. A run-level failure can thus
                ' be told apart in the log from per-request errors, which carry only the
                ' timestamp.
                Mensajes.Add(String.Format("{0} - ConsultarRespuestasPendientesDeClientes: {1}", Now.ToString("HH:mm:ss:fff"), ex.Message))
                Response = False
                If ThrowExceptions Then
                    Throw New Exception(ex.Message)
                End If

            End Try

            Return Response

        End Function

        'PASO 2
        Public Function ConsultarRespuestasPendientesAProveedores(Mensajes As List(Of String), Optional ThrowExceptions As Boolean = False) As Boolean

            'Consultar si previamente al solicitarle respuesta a proveedores ya no esta vigente (Cancelado) y si solo solicitar aceptacion
            'A lo que ya esta vigente, independientemente que se acepte o se decline la solicitud se debe generar un comprobante de cancelacion 
            'por lo que no aplica omitir el proceso automatico cancelando directamente como el paso anterior 6.3, el proveedor puede no contestar 
            'y que a los valores iniciales que vienen del proveedor los cancelen después de 72 horas. 

            Dim SqlCmd As CLS_SqlCommandWithTransaction = Nothing

            ' Refreshes the stored requests, then lists the UUIDs still waiting for this company's
            ' answer as receptor. For each one it saves a request with a new query detail.
            ' Mensajes must not be Nothing, because the Catch writes to it as well.
            Try

                ' Cleared before ActualizarEstatusCfdi, so a failure in that refresh or in any
                ' setup step leaves no list of new requests for the summary mail.
                Me.m_LastConsultedUUIDs = Nothing
                ' Runs first so the stored statuses are current before
                ' SolicitudesCanceladasVencidas compares them with the provider list.
                Me.ActualizarEstatusCfdi(CLS_FacturasCancelacion_Info.eTipoCancelacion.RespuestaPendienteAProveedor)

                ' Loaded only after ActualizarEstatusCfdi has run. That refresh therefore reads
                ' whatever MOD_General.gGeneralConfig already held, from the constructor or an
                ' earlier call.
                MOD_General.gGeneralConfig = Me.m_GeneralConfigBAL.LoadGeneralConfiguracion

                If MOD_General.gGeneralConfig Is Nothing Then
                    Throw New Exception("No fue posible cargar la configuración general.")
                End If

                ' The company's RFC identifies it as receptor when the provider is asked for
                ' pending requests. It is also stored on every request saved below.
                Dim CompaniaInfo As CLS_CompaniaInfo = Me.m_CompaniaBAL.GetCompaniaInfo()
                If CompaniaInfo Is Nothing Then
                    Throw New Exception("No fue posible cargar la configuración de la compañia. Verifique que esté configurado.")
                End If

                If String.IsNullOrWhiteSpace(CompaniaInfo.Rfc) Then
                    Throw New Exception("No está configurado el RFC de la compañia.")
                End If

                'CONSULTA LOS CFD PENDIENTES POR RESPONDER
                Dim FacturaHandler As New CFDLib.Bussines.FacturaHandler
                Dim ResultOneCancelacionesPendientesPorResponder As List(Of String) = Nothing

                Dim ConfiguracionPacBAL = New CLS_ConfiguracionPacBAL
                ' The PAC configuration is not checked for Nothing. Reading Usuario from a missing
                ' configuration throws, and the run ends through the Catch with a rollback.
                Dim ConfiguracionPacInfo = ConfiguracionPacBAL.GetConfiguracionPAC()

                ' The transaction opened here is handed to the serie lookup and the folio-control
                ' check, so both reads share one connection and transaction.
                SqlCmd = New CLS_SqlCommandWithTransaction(Me.ConnectionString)
                Dim SerieInfo As CLS_SerieInfo

                Dim SerieBAL = New CLS_SerieBAL With {
                    .ConnectionString = ConnectionString
                }

                ' Serie and NextFolio are read once, so every request saved in this run gets the
                ' same folio number.
                SerieInfo = SerieBAL.GetSerieFolio(SeriesDefault.RecibidasConsultasCancelacion, 0, SqlCmd, False)

                If SerieInfo Is Nothing Then
                    Throw New Exception(String.Format("No se encontró la serie {0}.", SeriesDefault.RecibidasConsultasCancelacion))
                End If

                Dim FoliosControlBAL As New CLS_FoliosControlBAL With {
                    .ConnectionString = Me.ConnectionString
                }

                Dim FoliosControlInfo As New CLS_FoliosControlInfo
                If MOD_General.gGeneralConfig.CFDVersion = CLS_GeneralConfigInfo.eCFDVersion.CFDI33 Then
                    FoliosControlInfo = FoliosControlBAL.GetFoliosControl(SqlCmd)
                    ' Only an overrun stops the run. With 100 folios bought, 100 consumed passes
                    ' and 101 consumed throws. Versions other than CFDI33 skip this check.
                    If FoliosControlInfo Is Nothing OrElse FoliosControlInfo.FolioConsumidos > FoliosControlInfo.FoliosComprados Then
                        Throw New Exception(String.Format("No hay folios disponibles. Favor de verificar.", SeriesDefault.RecibidasConsultasCancelacion))
                    End If
                End If

                ' Both branches make the same call with the same arguments, so every value of
                ' PSECFDIconsultas takes this same path.
                Select Case MOD_General.gGeneralConfig.PSECFDIconsultas

                    Case CLS_GeneralConfigInfo.ePSECFDI.InvoiceOne
                        'Consulta Cancelaciones En Proceso InvoiceOne Por responder
                        If Not MOD_General.gGeneralConfig.CFDIEnProduccion Then
                            ' In test mode a line is written to Mensajes and the run continues.
                            Mensajes.Add(String.Format("{0} - Modo Prueba", Now.ToString("HH:mm:ss:fff")))
                        End If
                        ' When this returns Nothing, SolicitudesCanceladasVencidas saves every
                        ' stored pending request as expired, Total stays 0, and nothing new is
                        ' saved.
                        ResultOneCancelacionesPendientesPorResponder = FacturaHandler.InvoiceOneCancelacionesPendientesPorResponder(MOD_General.gGeneralConfig.CFDIEnProduccion,
                                                                                           ConfiguracionPacInfo.Usuario,
                                                                                           ConfiguracionPacInfo.Password,
                                                                                           CompaniaInfo.Rfc)

                    Case Else
                        If Not MOD_General.gGeneralConfig.CFDIEnProduccion Then
                            Mensajes.Add(String.Format("{0} - Modo Prueba", Now.ToString("HH:mm:ss:fff")))
                        End If
                        ResultOneCancelacionesPendientesPorResponder = FacturaHandler.InvoiceOneCancelacionesPendientesPorResponder(MOD_General.gGeneralConfig.CFDIEnProduccion,
                                                                                           ConfiguracionPacInfo.Usuario,
                                                                                           ConfiguracionPacInfo.Password,
                                                                                           CompaniaInfo.Rfc)

                End Select

                ' This call must come before the list is stored and counted. It removes UUIDs that
                ' already have a stored request, so LastConsultedUUIDs and Total count only new
                ' requests. It also closes stored requests the provider no longer lists.
                Me.SolicitudesCanceladasVencidas(ResultOneCancelacionesPendientesPorResponder)

                Me.m_LastConsultedUUIDs = ResultOneCancelacionesPendientesPorResponder
                Dim Total As Integer = 0
                ' Total counts only the UUIDs that survived the filtering above. A provider answer
                ' that lists only already-stored requests yields 0, and no request is saved.
                If ResultOneCancelacionesPendientesPorResponder IsNot Nothing Then
                    Total = ResultOneCancelacionesPendientesPorResponder.Count
                End If

                Mensajes.Add(String.Format("{0} - Cancelaciones pendientes por responder a proveedores: {1}", Now.ToString("HH:mm:ss:fff"), Total))

                'GUARDAR LAS CANCELACIONES INFO
                If Total > 0 Then
                    Dim Fecha = DateAndTime.Now

                    For Each UUID In ResultOneCancelacionesPendientesPorResponder
                        ' GetCancelacionInfo may still find a stored request for this UUID. That
                        ' object is then reused and retyped as a pending answer to a supplier,
                        ' keeping its other loaded fields. Otherwise a new request is created.
                        Dim CancelacionInfo = m_FacturasCancelacionBAL.GetCancelacionInfo(UUID)

                        If CancelacionInfo Is Nothing Then
                            CancelacionInfo = New CLS_FacturasCancelacion_Info
                        End If

                        With CancelacionInfo
                            .Tipo = CLS_FacturasCancelacion_Info.eTipoCancelacion.RespuestaPendienteAProveedor
                            .UUID = UUID

                            ' A request date on or before the 1900 cutoff counts as unset. A
                            ' request already stored keeps its first request date on later runs.
                            If .FechaSolicitud <= New Date(1900, 1, 1) Then
                                .FechaSolicitud = Fecha
                            End If

                            ' Set to EnProceso on every run, so a request the provider still lists
                            ' as pending is stored as in process again, whatever status it held
                            ' before.
                            .EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.EnProceso
                            ' RFCReceptor is set to this company's RFC because these requests are
                            ' addressed to the company as receptor.
                            .RFCReceptor = CompaniaInfo.Rfc
                        End With

                        Dim Detailsinfo As New CLS_FacturasCancelacion_Info.DetailsInfo

                        With Detailsinfo

                            ' FechaConsulta_ uses the single Fecha read before the loop, so every
                            ' detail saved in one run carries the same timestamp.
                            .FechaConsulta_ = Fecha
                            .Usuario_ = PROCNASA.[GLOBAL].gUsuario.Login
                            .UUID_ = CancelacionInfo.UUID
                            .FolioSerie_ = SerieInfo.Serie
                            .FolioNumber_ = SerieInfo.NextFolio
                            ' PSECFDI_ is fixed to InvoiceOne, matching the call made above,
                            ' whatever PSECFDIconsultas holds.
                            .PSECFDI_ = CLS_GeneralConfigInfo.ePSECFDI.InvoiceOne

                        End With

                        If CancelacionInfo.Details Is Nothing Then
                            CancelacionInfo.Details = New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)
                        End If

                        ' Each run appends a detail, so a request that stays pending collects one
                        ' detail per run.
                        CancelacionInfo.Details.Add(Detailsinfo)

                        ' Save is not given SqlCmd. The commit and rollback of this method cover
                        ' only the work done through SqlCmd.
                        Me.m_FacturasCancelacionBAL.Save(CancelacionInfo)

                    Next

                End If

                ' Committing, disposing and setting SqlCmd to Nothing together keep the Finally
                ' from disposing twice. They also keep a later Catch from rolling back a committed
                ' transaction.
                SqlCmd.CommitTransaction()
                SqlCmd.Dispose()
                SqlCmd = Nothing

                Return True

            Catch ex As Exception

                ' SqlCmd is still Nothing when the failure came before the transaction was opened,
                ' such as a missing company RFC, so there is nothing to roll back.
                If SqlCmd IsNot Nothing Then
                    SqlCmd.RollBackTransaction()
                End If

                ' Unless ThrowExceptions is set, the error is only logged and the method returns
                ' False. The caller must read Mensajes to learn the reason.
                Mensajes.Add(String.Format("{0} - ConsultarRespuestasPendientesAProveedores: {1}", Now.ToString("HH:mm:ss:fff"), ex.Message))
                If ThrowExceptions Then
                    Throw New Exception(String.Format("ConsultarRespuestasPendientesAProveedores: {0}", ex.Message))
                End If

                Return False

            Finally
                If SqlCmd IsNot Nothing Then
                    SqlCmd.Dispose()
                End If
            End Try

        End Function
        'PASO 3
        Public Function ObtenerEstatusDeCancelacion(ComprobanteInfo As CLS_ComprobanteInfo, CancelacionInfo As CLS_FacturasCancelacion_Info, ByRef AcuseXML As String) As CLS_ComprobanteInfo.eEstatusCancelacion
            ' Asks the configured provider for the cancellation status of one comprobante. The
            ' answer is written into ComprobanteInfo and CancelacionInfo, and a query detail with
            ' a folio is appended. For the PACCOMERCIODIGITAL33 case, m_CertificadoInfo must
            ' already be loaded, because the password, key bytes and certificate bytes are read
            ' from it.
            Dim SqlCmd As CLS_SqlCommandWithTransaction = Nothing

            Try

                Dim ConfiguracionPacBAL = New CLS_ConfiguracionPacBAL
                ' Read only by the PACCOMERCIODIGITAL33 and InvoiceOne cases below. The
                ' EdicomConsulta cases take their credentials from the general configuration and
                ' never touch it.
                Dim ConfiguracionPacInfo = ConfiguracionPacBAL.GetConfiguracionPAC()

                '******************************************************************
                '* BUG 88 - Error en generación de Serie y Folio de Cancelación   *
                '******************************************************************

                'Al cancelar una factura y recibir respuesta del PAC, la Serie de la cancelación
                'se generaba con la última letra del número de folio del último documento. 
                'Falla en la generación del siguiente folio, pues lo genera con el último 
                '(Ejemplo: La Serie de la Factura va de A61 al A100 y genera una cancelación 
                'y genera el folio A10, cuando el siguiente folio debe de ser el A101)

                SqlCmd = New CLS_SqlCommandWithTransaction(Me.ConnectionString)

                'La serie se revisa y se bloquea para evitar que alguien mas lo pueda utilizar 
                'en el momento que se consulta.
                Dim SerieInfo As CLS_SerieInfo = Me.m_SerieBAL.GetSeriesBySerieWithTransact(SeriesDefault.Cancelacion, SqlCmd)
                If SerieInfo Is Nothing Then
                    Throw New Exception(String.Format("No se encontró la Serie para cancelaciones: {0}", SeriesDefault.Cancelacion))
                End If

                ' Both series rows, the cancellation series and the query series, are locked
                ' inside this transaction. No other run can take the same next folio until this
                ' one commits or rolls back. If either series is missing, the method stops before
                ' the provider is called.
                LockBookByUpdate(CLS_SerieDAO.BookName, SerieInfo.Id, SqlCmd)

                ' SerieInfo is reused. The cancellation serie's row is already locked, so only its
                ' id was needed. This value is replaced again below once the result decides which
                ' serie numbers the detail.
                SerieInfo = Me.m_SerieBAL.GetSeriesBySerieWithTransact(SeriesDefault.ConsultasCancelacion, SqlCmd)
                If SerieInfo Is Nothing Then
                    Throw New Exception(String.Format("No se encontró la Serie para consultas de Estatus de cancelación: {0}", SeriesDefault.ConsultasCancelacion))
                End If

                LockBookByUpdate(CLS_SerieDAO.BookName, SerieInfo.Id, SqlCmd)

                Dim FoliosControlBAL As New CLS_FoliosControlBAL With {
                    .ConnectionString = Me.ConnectionString
                }
                Dim FoliosControlInfo As CLS_FoliosControlInfo

                ' The folio-control rule of the supplier path also applies here, and it runs
                ' before the provider is called. An overrun therefore stops the query without
                ' contacting the provider.
                If MOD_General.gGeneralConfig.CFDVersion = CLS_GeneralConfigInfo.eCFDVersion.CFDI33 Then
                    FoliosControlInfo = FoliosControlBAL.GetFoliosControl(SqlCmd)
                    If FoliosControlInfo Is Nothing OrElse FoliosControlInfo.FolioConsumidos > FoliosControlInfo.FoliosComprados Then
                        Throw New Exception("No hay folios disponibles. Favor de verificar.")
                    End If
                End If

                Dim FacturaHandler As New CFDLib.Bussines.FacturaHandler

                'Consultamos el estatus de cancelación con el proveedor
                Dim InvoiceCancelacion As CFDLib.Bussines.FacturaHandler.CfdiStatusInfo = Nothing

                ' There is no Case Else. Any other provider setting leaves InvoiceCancelacion as
                ' Nothing. Nothing is then applied to ComprobanteInfo, the status below comes from
                ' what the comprobante already held, and a detail is still saved.
                Select Case MOD_General.gGeneralConfig.PSECFDIconsultas

                    Case CLS_GeneralConfigInfo.ePSECFDI.EdicomConsulta, CLS_GeneralConfigInfo.ePSECFDI.EdicomConsultaPAC

                        ' This case takes its user name and password from the general
                        ' configuration. The other cases use the PAC configuration.
                        InvoiceCancelacion =
                        FacturaHandler.EdicomConsultaCFDI(MOD_General.gGeneralConfig.CFDIEnProduccion,
                                                          MOD_General.gGeneralConfig.UserName,
                                                          MOD_General.gGeneralConfig.Password,
                                                          CancelacionInfo.RFCEmisor, CancelacionInfo.RFCReceptor, CancelacionInfo.UUID, CancelacionInfo.Total)

                    Case CLS_GeneralConfigInfo.ePSECFDI.PACCOMERCIODIGITAL33

                        ' The version text passed to the provider is the fixed literal below,
                        ' whatever the version of the comprobante being queried.
                        Dim CFDIvers = "cfdi3.3"
                        ' Convert.ToBase64String throws on Nothing bytes. A certificate without
                        ' key or certificate bytes fails here before the provider is called, and
                        ' the transaction is rolled back.
                        InvoiceCancelacion = FacturaHandler.ComercioDigitalCancelaCFDI33(MOD_General.gGeneralConfig.CFDIEnProduccion,
                                                               ConfiguracionPacInfo.Usuario,
                                                               ConfiguracionPacInfo.Password,
                                                               CFDIvers,
                                                               CancelacionInfo.RFCEmisor,
                                                               CancelacionInfo.UUID,
                                                               m_CertificadoInfo.Password,
                                                               Convert.ToBase64String(m_CertificadoInfo.KeyFileBytes),
                                                               Convert.ToBase64String(m_CertificadoInfo.CetificateFileBytes),
                                                               CancelacionInfo.EmailEmisor,
                                                               CancelacionInfo.EmailReceptor,
                                                               CancelacionInfo.RFCReceptor,
                                                               CancelacionInfo.Total,
                                                               CancelacionInfo.TipoComprobante)

                    Case CLS_GeneralConfigInfo.ePSECFDI.InvoiceOneVersion33, CLS_GeneralConfigInfo.ePSECFDI.InvoiceOneConsultaPAC,
                        CLS_GeneralConfigInfo.ePSECFDI.InvoiceOne, CLS_GeneralConfigInfo.ePSECFDI.InvoiceOneConsulta
                        InvoiceCancelacion =
                       FacturaHandler.InvoiceOneConsultaCFDI(MOD_General.gGeneralConfig.CFDIEnProduccion,
                                                              ConfiguracionPacInfo.Usuario,
                                                              ConfiguracionPacInfo.Password,
                                                              CancelacionInfo.UUID,
                                                              CancelacionInfo.RFCEmisor, CancelacionInfo.RFCReceptor, CancelacionInfo.Total)

                End Select

                ' IsCancelable stays True when no status came back, so a missing answer never
                ' raises the not-cancelable error below.
                Dim IsCancelable As Boolean = True
                If Not InvoiceCancelacion Is Nothing Then
                    ' The Boolean returned here only decides the not-cancelable error raised after
                    ' the commit. The status itself is read from ComprobanteInfo below.
                    IsCancelable = Me.m_ComprobanteBAL.SetComprobanteEstatusCancelacion(ComprobanteInfo, InvoiceCancelacion, MOD_General.gGeneralConfig.PSECFDIconsultas)
                End If


                ' The test below reads ComprobanteInfo without a Nothing check. A comprobante that
                ' GetComprobante could not find fails there at the latest, after the provider was
                ' called, and the Catch rolls back.
                Dim FolioNumber As Long
                'FOLIO PARA SOLICITUD DE CANCELACION

                If Me.IsCancelled(ComprobanteInfo.EstatusCancelacion) Then

                    ' Besides the folio, the SerieInfo returned here replaces the query serie, so
                    ' the detail saved below carries the cancellation serie code for a cancelled
                    ' comprobante.
                    SerieInfo = m_SerieBAL.GetSerieFolio(SeriesDefault.Cancelacion, ComprobanteInfo.FolioCancelacion, SqlCmd, False)
                    ' An already cancelled comprobante keeps the cancellation folio it got the
                    ' first time. Example: a FolioCancelacion of 57 stays 57 on every later query,
                    ' while 0 takes the series' NextFolio.
                    FolioNumber = If(CDbl(ComprobanteInfo.FolioCancelacion) > 0, ComprobanteInfo.FolioCancelacion, SerieInfo.NextFolio)
                    ComprobanteInfo.FolioCancelacion = FolioNumber
                    ' Enum.TryParse sets the output to the enum's default value when the provider
                    ' name matches no member.
                    If InvoiceCancelacion IsNot Nothing Then [Enum].TryParse(Of CLS_GeneralConfigInfo.ePSECFDI)(InvoiceCancelacion.PAC, ComprobanteInfo.PSECFDICAN)

                Else
                    ' A comprobante that is not cancelled gets its detail folio from the query
                    ' series. Queries and cancellations are numbered in separate series.
                    SerieInfo = m_SerieBAL.GetSerieFolio(SeriesDefault.ConsultasCancelacion, 0, SqlCmd, False)
                    FolioNumber = SerieInfo.NextFolio
                End If

                'Estatus de cancelación reciente
                CancelacionInfo.EstatusCancelacion = ComprobanteInfo.EstatusCancelacion

                'Guardar los Detalles de la consulta
                Dim Detailsinfo As New CLS_FacturasCancelacion_Info.DetailsInfo

                With Detailsinfo

                    ' FechaConsulta_ is the local time of saving. The accept and reject methods
                    ' use the provider's answer date instead.
                    .FechaConsulta_ = Now
                    .Usuario_ = PROCNASA.[GLOBAL].gUsuario.Login
                    .UUID_ = CancelacionInfo.UUID
                    .FolioSerie_ = SerieInfo.Serie
                    .FolioNumber_ = FolioNumber
                    If InvoiceCancelacion IsNot Nothing Then [Enum].TryParse(Of CLS_GeneralConfigInfo.ePSECFDI)(InvoiceCancelacion.PAC, .PSECFDI_)

                End With

                If CancelacionInfo.Details Is Nothing Then
                    CancelacionInfo.Details = New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)
                End If

                CancelacionInfo.Details.Add(Detailsinfo)

                ' Save is not given SqlCmd, so the request and its new detail are saved outside
                ' the transaction that holds the series locks. If Save throws, the Catch rolls
                ' back that transaction and the caller receives the error.
                Me.m_CancelacionBAL.Save(CancelacionInfo)

                SqlCmd.CommitTransaction()
                SqlCmd.Dispose()
                SqlCmd = Nothing

                ' The not-cancelable error is raised only after the commit, so the status just
                ' received and the query detail stay saved. SqlCmd is already Nothing here, so the
                ' Catch below does not roll anything back.
                If Not IsCancelable Then
                    Throw New Exception(String.Format("El comprobante Serie: {0} Folio: {1} No es cancelable. Primero cancele los documentos relacionados.", ComprobanteInfo.FolioSeries, ComprobanteInfo.FolioNumber))
                End If

                Return ComprobanteInfo.EstatusCancelacion

            Catch ex As Exception

                If SqlCmd IsNot Nothing Then
                    SqlCmd.RollBackTransaction()
                End If

                ' The wrapped message carries this method's name.
                ' ConsultarRespuestasPendientesDeClientes logs it as the message for that request.
                Throw New Exception(String.Format("ObtenerEstatusDeCancelacion: {0}", ex.Message))

            Finally
                If SqlCmd IsNot Nothing Then
                    SqlCmd.Dispose()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Compares the stored requests that are waiting on this company's answer with the UUIDs
        ''' the provider still reports as pending. A stored row whose UUID is no longer reported is
        ''' saved as PlazoVencido with Estatus "CANCELADO". A UUID that matches a stored row is
        ''' removed from the caller's list, so afterwards the list holds only UUIDs that were not
        ''' stored before. Example: rows A and B are stored and the provider reports B and C. A is
        ''' saved as expired, and the caller's list ends up holding only C.
        ''' </summary>
        Public Function SolicitudesCanceladasVencidas(UUID As List(Of String))

            Try
                Dim objfactura = New CLS_FacturasCancelacion_BAL
                Dim dt As DataTable = Nothing
                ' Only stored requests of the supplier-answer type are read, so customer-side
                ' requests are never expired here.
                dt = objfactura.GetCancelacionesPendientes(CLS_FacturasCancelacion_Info.eTipoCancelacion.RespuestaPendienteAProveedor, True)

                ' And evaluates both sides, which is harmless here because both are plain Nothing
                ' tests. A Nothing dt skips both branches, so nothing is expired and the caller's
                ' list is left untouched.
                If dt IsNot Nothing And UUID IsNot Nothing Then

                    ' Every stored row is first copied into an object. The matching below then
                    ' edits only the caller's list and saves these objects, never dt.
                    Dim InsercionDatos As New List(Of CLS_FacturasCancelacion_Info)
                    'Por cada uno obtiene los datos. 
                    For Each Row As DataRow In dt.Rows
                        Dim CancelacionInfoTMP = New CLS_FacturasCancelacion_Info
                        With CancelacionInfoTMP

                            ' Indexing through the column's Ordinal reads the same cell as
                            ' indexing by name. If the table lacks one of these columns,
                            ' Columns.Item returns Nothing, reading Ordinal throws, and the whole
                            ' method fails.
                            .Id = Row.Item(Convert.ToInt32(dt.Columns.Item("NUM_DOC").Ordinal.ToString())).ToString()
                            .Tipo = Convert.ToInt32(Row.Item(Convert.ToInt32(dt.Columns.Item("TIPO").Ordinal.ToString())).ToString())
                            .RFCEmisor = Row.Item(Convert.ToInt32(dt.Columns.Item("RFCEMISOR").Ordinal.ToString())).ToString()
                            .RFCReceptor = Row.Item(Convert.ToInt32(dt.Columns.Item("RFCRECEPTOR").Ordinal.ToString())).ToString()
                            .EmailEmisor = Row.Item(Convert.ToInt32(dt.Columns.Item("EMAILEMISOR").Ordinal.ToString())).ToString()
                            .EmailReceptor = Row.Item(Convert.ToInt32(dt.Columns.Item("EMAILRECEPTOR").Ordinal.ToString())).ToString()
                            .UUID = Row.Item(Convert.ToInt32(dt.Columns.Item("UUID").Ordinal.ToString())).ToString()
                            .FolioSerie = Row.Item(Convert.ToInt32(dt.Columns.Item("FOLIOSERIE").Ordinal.ToString())).ToString()
                            .FolioNumber = Row.Item(Convert.ToInt32(dt.Columns.Item("FOLIONUMBER").Ordinal.ToString())).ToString()
                            .TipoComprobante = Row.Item(Convert.ToInt32(dt.Columns.Item("TIPOCOMPROBANTE").Ordinal.ToString())).ToString()
                            ' Blank date cells leave the property at its default. Non-blank cells
                            ' are parsed with Date.Parse in the current culture, so text in
                            ' another date format throws and the whole method fails.
                            If Not String.IsNullOrEmpty(Row.Item(Convert.ToInt32(dt.Columns.Item("FECHAEMISION").Ordinal.ToString())).ToString()) Then
                                .FechaEmision = Date.Parse(Row.Item(Convert.ToInt32(dt.Columns.Item("FECHAEMISION").Ordinal.ToString())).ToString())
                            End If
                            ' Total and the first status read convert the cell text. A blank cell
                            ' throws, and because saving only starts after every row is copied, no
                            ' request is expired in that run.
                            .Total = Convert.ToDouble(Row.Item(Convert.ToInt32(dt.Columns.Item("TOTAL").Ordinal.ToString())).ToString())
                            .EstatusCancelacion = Convert.ToInt32(Row.Item(Convert.ToInt32(dt.Columns.Item("ESTATUSCANCELACION").Ordinal.ToString())).ToString())
                            If Not String.IsNullOrEmpty(Row.Item(Convert.ToInt32(dt.Columns.Item("FECHACANCELACION").Ordinal.ToString())).ToString()) Then
                                .FechaCancelacion = Date.Parse(Row.Item(Convert.ToInt32(dt.Columns.Item("FECHACANCELACION").Ordinal.ToString())).ToString())
                            End If
                            If Not String.IsNullOrEmpty(Row.Item(Convert.ToInt32(dt.Columns.Item("FECHASOLICITUD").Ordinal.ToString())).ToString()) Then
                                .FechaSolicitud = Date.Parse(Row.Item(Convert.ToInt32(dt.Columns.Item("FECHASOLICITUD").Ordinal.ToString())).ToString())
                            End If
                            .ComprobanteBookId = Row.Item(Convert.ToInt32(dt.Columns.Item("COMPROBANTEBOOKID").Ordinal.ToString())).ToString()
                            .ComprobanteId = Row.Item(Convert.ToInt32(dt.Columns.Item("COMPROBANTEID").Ordinal.ToString())).ToString()
                            .OperacionBookId = Row.Item(Convert.ToInt32(dt.Columns.Item("OPERACIONBOOKID").Ordinal.ToString())).ToString()
                            .OperacionId = Row.Item(Convert.ToInt32(dt.Columns.Item("OPERACIONID").Ordinal.ToString())).ToString()
                            .EmisorRazonSocial = Row.Item(Convert.ToInt32(dt.Columns.Item("EMISORRAZONSOCIAL").Ordinal.ToString())).ToString()
                            .ReceptorRazonSocial = Row.Item(Convert.ToInt32(dt.Columns.Item("RECEPTORRAZONSOCIAL").Ordinal.ToString())).ToString()
                            ' Every row loaded here gets this reason. It is only saved on rows
                            ' that end up marked expired below.
                            .MotivoCancelacion = "UUID no encontrado"
                            .EstatusCancelacion = Row.Item(Convert.ToInt32(dt.Columns.Item("ESTATUSCANCELACION").Ordinal.ToString())).ToString()
                            .UsuarioEstatus = ""

                        End With

                        InsercionDatos.Add(CancelacionInfoTMP)

                    Next

                    ' contador is a found flag for the current stored row. It is reset after each
                    ' row, so one match does not carry over to the next.
                    Dim contador As Integer = 0

                    'Elimina los uuid que si existen de la lista y cambia el estatus a los que faltan por responder

                    For Each inser In InsercionDatos
                        For Each UUIDs In UUID
                            If UUIDs = inser.UUID Then
                                contador = 1
                                ' The Exit For right after Remove is required. Changing a List
                                ' while a For Each walks it makes the enumerator throw on its next
                                ' step. Only the first match is removed, so a UUID the provider
                                ' reports twice leaves one copy in the list.
                                UUID.Remove(UUIDs)
                                Exit For
                            End If
                        Next

                        ' Rows that matched are not saved here at all, so their stored fields and
                        ' status stay as they were.
                        If contador = 0 Or UUID Is Nothing Then

                            inser.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.PlazoVencido
                            inser.Estatus = "CANCELADO"
                            objfactura.Save(inser)

                        End If

                        contador = 0
                    Next

                ElseIf dt IsNot Nothing And UUID Is Nothing Then

                    ' Without a list from the provider, every stored pending request counts as no
                    ' longer reported and is saved as expired.
                    Dim InsercionDatos As New List(Of CLS_FacturasCancelacion_Info)
                    'Por cada uno obtiene los datos. 
                    For Each Row As DataRow In dt.Rows
                        Dim CancelacionInfoTMP = New CLS_FacturasCancelacion_Info
                        With CancelacionInfoTMP

                            .Id = Row.Item(Convert.ToInt32(dt.Columns.Item("NUM_DOC").Ordinal.ToString())).ToString()
                            .Tipo = Convert.ToInt32(Row.Item(Convert.ToInt32(dt.Columns.Item("TIPO").Ordinal.ToString())).ToString())
                            .RFCEmisor = Row.Item(Convert.ToInt32(dt.Columns.Item("RFCEMISOR").Ordinal.ToString())).ToString()
                            .RFCReceptor = Row.Item(Convert.ToInt32(dt.Columns.Item("RFCRECEPTOR").Ordinal.ToString())).ToString()
                            .EmailEmisor = Row.Item(Convert.ToInt32(dt.Columns.Item("EMAILEMISOR").Ordinal.ToString())).ToString()
                            .EmailReceptor = Row.Item(Convert.ToInt32(dt.Columns.Item("EMAILRECEPTOR").Ordinal.ToString())).ToString()
                            .UUID = Row.Item(Convert.ToInt32(dt.Columns.Item("UUID").Ordinal.ToString())).ToString()
                            .FolioSerie = Row.Item(Convert.ToInt32(dt.Columns.Item("FOLIOSERIE").Ordinal.ToString())).ToString()
                            .FolioNumber = Row.Item(Convert.ToInt32(dt.Columns.Item("FOLIONUMBER").Ordinal.ToString())).ToString()
                            .TipoComprobante = Row.Item(Convert.ToInt32(dt.Columns.Item("TIPOCOMPROBANTE").Ordinal.ToString())).ToString()
                            If Not String.IsNullOrEmpty(Row.Item(Convert.ToInt32(dt.Columns.Item("FECHAEMISION").Ordinal.ToString())).ToString()) Then
                                .FechaEmision = Date.Parse(Row.Item(Convert.ToInt32(dt.Columns.Item("FECHAEMISION").Ordinal.ToString())).ToString())
                            End If
                            .Total = Convert.ToDouble(Row.Item(Convert.ToInt32(dt.Columns.Item("TOTAL").Ordinal.ToString())).ToString())
                            .EstatusCancelacion = Convert.ToInt32(Row.Item(Convert.ToInt32(dt.Columns.Item("ESTATUSCANCELACION").Ordinal.ToString())).ToString())
                            If Not String.IsNullOrEmpty(Row.Item(Convert.ToInt32(dt.Columns.Item("FECHACANCELACION").Ordinal.ToString())).ToString()) Then
                                .FechaCancelacion = Date.Parse(Row.Item(Convert.ToInt32(dt.Columns.Item("FECHACANCELACION").Ordinal.ToString())).ToString())
                            End If
                            If Not String.IsNullOrEmpty(Row.Item(Convert.ToInt32(dt.Columns.Item("FECHASOLICITUD").Ordinal.ToString())).ToString()) Then
                                .FechaSolicitud = Date.Parse(Row.Item(Convert.ToInt32(dt.Columns.Item("FECHASOLICITUD").Ordinal.ToString())).ToString())
                            End If
                            .ComprobanteBookId = Row.Item(Convert.ToInt32(dt.Columns.Item("COMPROBANTEBOOKID").Ordinal.ToString())).ToString()
                            .ComprobanteId = Row.Item(Convert.ToInt32(dt.Columns.Item("COMPROBANTEID").Ordinal.ToString())).ToString()
                            .OperacionBookId = Row.Item(Convert.ToInt32(dt.Columns.Item("OPERACIONBOOKID").Ordinal.ToString())).ToString()
                            .OperacionId = Row.Item(Convert.ToInt32(dt.Columns.Item("OPERACIONID").Ordinal.ToString())).ToString()
                            .EmisorRazonSocial = Row.Item(Convert.ToInt32(dt.Columns.Item("EMISORRAZONSOCIAL").Ordinal.ToString())).ToString()
                            .ReceptorRazonSocial = Row.Item(Convert.ToInt32(dt.Columns.Item("RECEPTORRAZONSOCIAL").Ordinal.ToString())).ToString()
                            .MotivoCancelacion = "UUID no encontrado"
                            .EstatusCancelacion = Row.Item(Convert.ToInt32(dt.Columns.Item("ESTATUSCANCELACION").Ordinal.ToString())).ToString()
                            .UsuarioEstatus = ""

                        End With

                        InsercionDatos.Add(CancelacionInfoTMP)

                    Next

                    'Cambia el estatus a los que faltan por responder
                    For Each inser In InsercionDatos

                        inser.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.PlazoVencido
                        inser.Estatus = "CANCELADO"
                        objfactura.Save(inser)

                    Next
                End If
            Catch ex As Exception
                ' The message gets this method's name as a prefix. The calling method's Catch adds
                ' its own prefix on top, so the logged line names both.
                Throw New Exception(String.Format("SolicitudesCanceladasVencidas() : {0}", ex.Message))
            End Try
        End Function

        'ENVIA A ACTUALIZAR POR UUID EN DB
        Public Sub ActualizarEstatusCfdi(TipoPendiente As CLS_FacturasCancelacion_Info.eTipoCancelacion)

            ' Re-checks each stored request of the given type against the status service and
            ' writes back its status. Rows are skipped untouched when they lack either RFC or the
            ' UUID, when the service gives no status, when the estado is NO_ENCONTRADO, or when
            ' the status is not recognised. Any error on one row is swallowed and the next row is
            ' tried.
            Try

                Dim objfacturaCancelacionBAL As New CLS_FacturasCancelacion_BAL
                ' This is the same pending-request source as SolicitudesCanceladasVencidas, but
                ' the type comes from the caller, so any request type can be refreshed.
                Dim dt As DataTable = objfacturaCancelacionBAL.GetCancelacionesPendientes(TipoPendiente, True)

                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    Dim ReceivedComprobanteDAO As New CLS_ReceivedComprobanteDAO
                    Dim BookBAL As New CLS_Book
                    ' Checked once before the loop. The received comprobante is cancelled below
                    ' only when this book exists.
                    Dim ReceivedComprobanteBookIsActive As Boolean = BookBAL.ChkifBookExists("eFact_ReceivedCFD")

                    For Each row As DataRow In dt.Rows

                        Try

                            Dim CancelacionInfo As New CLS_FacturasCancelacion_Info

                            With CancelacionInfo
                                ' Cells are read by name with ToString, so DBNull reads as an
                                ' empty string. Such rows are then skipped by the RFC and UUID
                                ' checks below.
                                .Id = row("NUM_DOC").ToString
                                .RFCEmisor = row("RFCEmisor").ToString
                                .RFCReceptor = row("RFCReceptor").ToString
                                ' Total is taken from the cell's text. A blank cell fails
                                ' conversion, and the Catch skips the row.
                                .Total = row("Total").ToString
                                .UUID = row("UUID").ToString
                                .Estatus = row("Estatus").ToString
                            End With

                            With CancelacionInfo

                                If String.IsNullOrWhiteSpace(.RFCEmisor) OrElse
                                    String.IsNullOrWhiteSpace(.RFCReceptor) Then
                                    Continue For
                                End If

                                If String.IsNullOrWhiteSpace(.UUID) Then
                                    Continue For
                                End If

                                ' GetCfdiStatus is called once per row, so the number of status
                                ' queries grows with the number of pending rows.
                                Dim InvoiceCancelacionCDFI = CLS_ComprobanteBAL.GetCfdiStatus(.RFCEmisor, .RFCReceptor, .Total, .UUID)
                                If InvoiceCancelacionCDFI Is Nothing OrElse String.IsNullOrWhiteSpace(InvoiceCancelacionCDFI.EstatusCancelacion) Then
                                    Continue For
                                End If

                                ' Estado is read without a Nothing check. A Nothing Estado throws,
                                ' and the bare Catch skips the row, leaving its stored status as
                                ' it was.
                                If LORVAVEX.PROCNASA.Funciones.RemoveSpecialCharacters(InvoiceCancelacionCDFI.Estado.Trim().ToUpper().Replace(" ", "_")) = "NO_ENCONTRADO" Then
                                    Continue For
                                End If

                                .EstatusCancelacion = Me.GetEnumEstatusCancelacion(InvoiceCancelacionCDFI.EstatusCancelacion)
                                If .EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.Ninguno Then
                                    Continue For
                                End If

                                ' Only Estado decides whether the CFDI itself is cancelled;
                                ' EstatusCancelacion records how. A request still in process keeps
                                ' Estatus VIGENTE.
                                Dim CfdiCancelado As Boolean = InvoiceCancelacionCDFI.Estado.Trim().ToUpper() = "CANCELADO"
                                .Estatus = "VIGENTE"

                                If CfdiCancelado Then

                                    ' One timestamp serves as the cancellation date and, further
                                    ' down, as the archive's status-change date.
                                    Dim fechaCancelacion As Date = Date.Now
                                    .FechaCancelacion = fechaCancelacion
                                    ' The reason is the provider's status text, not a fixed
                                    ' phrase, so it reads differently depending on how the
                                    ' cancellation ended.
                                    .MotivoCancelacion = InvoiceCancelacionCDFI.EstatusCancelacion
                                    .Estatus = "CANCELADO"


                                    If .EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.PlazoVencido Then
                                        If Not String.IsNullOrWhiteSpace(.MotivoCancelacion) Then
                                            .MotivoCancelacion &= ". "
                                        End If
                                        ' Example: a status text "Plazo vencido" becomes the
                                        ' reason "Plazo vencido. No se respondió antes de 72hrs".
                                        .MotivoCancelacion &= "No se respondió antes de 72hrs"
                                    End If

                                End If

                                ' Written for every row that reaches this point, cancelled or not.
                                ' A request still in process thus gets its refreshed
                                ' EstatusCancelacion with Estatus VIGENTE.
                                objfacturaCancelacionBAL.UpdateEstatusCancelacion(CancelacionInfo)

                                ' This method never loads the configuration. The archive step
                                ' reads whatever MOD_General.gGeneralConfig holds, set by the
                                ' constructor or an earlier public method.
                                If CfdiCancelado Then
                                    'GUARDATA ENVIO AUTOMATICO
                                    If MOD_General.gGeneralConfig IsNot Nothing AndAlso MOD_General.gGeneralConfig.IsAutomaticSending2Guardata Then
                                        Dim Comprobante As New CLS_ComprobanteInfo With {
                                            .UUID = CancelacionInfo.UUID,
                                            .CancelledOnSAT = CancelacionInfo.FechaCancelacion
                                        }

                                        ' The Shared overload is called with ThrowException False,
                                        ' so an archive failure never undoes or stops the status
                                        ' update already written.
                                        CancelarEnGuardata(Comprobante, MOD_General.gGeneralConfig.IdGuardataProject, False)
                                    End If

                                    'CancelaRecibido
                                    If ReceivedComprobanteBookIsActive Then

                                        ' The received comprobante is looked up by UUID only. A
                                        ' UUID with no received comprobante is skipped without
                                        ' error.
                                        Dim ComprobanteInfo As CLS_ComprobanteInfo = ReceivedComprobanteDAO.GetComprobante(CancelacionInfo.UUID)

                                        If Not ComprobanteInfo Is Nothing Then

                                            Dim TipoComprobanteBAL As New CLS_TipoComprobanteBAL
                                            ' GetTipoComprobante's result is read without a
                                            ' Nothing check. A failure here lands in the row Catch
                                            ' after the status update and the archive step have
                                            ' already run.
                                            Dim TipoComprobanteInfo As CLS_TipoComprobanteInfo = TipoComprobanteBAL.GetTipoComprobante(ComprobanteInfo.OperationType)

                                            ' The second argument tells CancelaComprobante whether
                                            ' the received comprobante's type is a payment.
                                            Me.m_ComprobanteBAL.CancelaComprobante(ComprobanteInfo, TipoComprobanteInfo.TipoOperacion = TipoOperacion.Pago)

                                        End If

                                    End If

                                End If
                            End With

                        Catch
                            ' The bare Catch drops the error entirely, so a failing row leaves no
                            ' trace in any log written by this method.
                            Continue For
                        End Try

                    Next

                End If

            Catch ex As Exception
                Throw New Exception(String.Format("ActualizarEstatusCfdi: {0}", ex.Message))
            End Try
        End Sub

        ''' <summary>
        ''' Sends this company's acceptance of one request to the provider and records the answer
        ''' returned for each UUID. Every UUID the provider returns must already have a stored
        ''' cancellation request, because its fields are set without a Nothing check.
        ''' </summary>
        Public Sub AceptarCancelacion(UUID As String, Optional Motivo As String = "")

            Dim SqlCmd As CLS_SqlCommandWithTransaction = Nothing

            Try

                ' A blank UUID fails before any configuration, certificate or provider call.
                If String.IsNullOrWhiteSpace(UUID) Then
                    Throw New Exception("No se recibió el UUID de un comprobante para cancelar.")
                End If

                ' The PfxFile and PfxPassword of this certificate are passed to the accept call
                ' below.
                m_CertificadoInfo = Me.m_CertificateBAL.GetCertificadoActivo(Now)
                If m_CertificadoInfo Is Nothing Then
                    Throw New Exception("No fue posible cargar el Certificado. Verifique que este configurado.")
                End If

                MOD_General.gGeneralConfig = Me.m_GeneralConfigBAL.LoadGeneralConfiguracion

                If MOD_General.gGeneralConfig Is Nothing Then
                    Throw New Exception("No fue posible cargar la configuración general.")
                End If

                ' CompaniaInfo.Rfc is sent as the receptor RFC. Unlike the supplier consultation,
                ' a blank RFC is not rejected here.
                Dim CompaniaBAL As New CLS_CompaniaBAL
                Dim CompaniaInfo As CLS_CompaniaInfo = CompaniaBAL.GetCompaniaInfo()
                If CompaniaInfo Is Nothing Then
                    Throw New Exception("No fue posible cargar la configuración de la compañia. Verifique que este configurado.")
                End If

                Dim ConfiguracionPacBAL = New CLS_ConfiguracionPacBAL
                Dim ConfiguracionPacInfo = ConfiguracionPacBAL.GetConfiguracionPAC()

                SqlCmd = New CLS_SqlCommandWithTransaction(Me.ConnectionString)

                Dim SerieBAL = New CLS_SerieBAL() With
                    {
                        .ConnectionString = Me.ConnectionString
                    }

                ' The received-side cancellation serie supplies the serie and folio of the details
                ' saved below. A missing serie stops the method before the provider is contacted.
                Dim SerieInfo = SerieBAL.GetSerieFolio(SeriesDefault.RecibidasCancelacion, 0, SqlCmd, False)

                If SerieInfo Is Nothing Then
                    Throw New Exception(String.Format("No se encontró la serie {0}.", SeriesDefault.RecibidasCancelacion))
                End If

                Dim FoliosControlBAL As New CLS_FoliosControlBAL With {
                    .ConnectionString = Me.ConnectionString
                }
                Dim FoliosControlInfo = New CLS_FoliosControlInfo

                If MOD_General.gGeneralConfig.CFDVersion = CLS_GeneralConfigInfo.eCFDVersion.CFDI33 Then
                    FoliosControlInfo = FoliosControlBAL.GetFoliosControl(SqlCmd)
                    If FoliosControlInfo Is Nothing OrElse FoliosControlInfo.FolioConsumidos > FoliosControlInfo.FoliosComprados Then
                        Throw New Exception(String.Format("No hay folios disponibles. Favor de verificar.", SeriesDefault.RecibidasCancelacion))
                    End If
                End If

                Dim FacturaHandler As New CFDLib.Bussines.FacturaHandler
                Dim ResultAccept As List(Of CFDLib.Bussines.FacturaHandler.CfdiStatusInfo) = Nothing

                ' Both branches make the same call. The UUID is sent as a one-element array, so
                ' the answer list normally holds one entry.
                Select Case MOD_General.gGeneralConfig.PSECFDIconsultas

                    Case CLS_GeneralConfigInfo.ePSECFDI.InvoiceOne
                        ResultAccept = FacturaHandler.InvoiceOneAceptaCancelacion(MOD_General.gGeneralConfig.CFDIEnProduccion,
                                                                                  ConfiguracionPacInfo.Usuario,
                                                                                  ConfiguracionPacInfo.Password,
                                                                                  CompaniaInfo.Rfc, New String() {UUID},
                                                                                  m_CertificadoInfo.PfxFile,
                                                                                  m_CertificadoInfo.PfxPassword)

                    Case Else
                        ResultAccept = FacturaHandler.InvoiceOneAceptaCancelacion(MOD_General.gGeneralConfig.CFDIEnProduccion,
                                                                                  ConfiguracionPacInfo.Usuario,
                                                                                  ConfiguracionPacInfo.Password,
                                                                                  CompaniaInfo.Rfc, New String() {UUID},
                                                                                  m_CertificadoInfo.PfxFile,
                                                                                  m_CertificadoInfo.PfxPassword)

                End Select

                ' Committed right after the provider call. The transaction only held the series
                ' and folio reads, and the results below are saved without it.
                SqlCmd.CommitTransaction()
                SqlCmd.Dispose()
                SqlCmd = Nothing

                ' A Nothing result records nothing and raises nothing. The caller cannot tell it
                ' apart from an answer with no entries.
                If ResultAccept IsNot Nothing Then

                    Dim ReceivedComprobanteDAO As New CLS_ReceivedComprobanteDAO
                    Dim BookBAL As New CLS_Book
                    ' Checked once per call, before the loop, as in ActualizarEstatusCfdi.
                    Dim ReceivedComprobanteBookIsActive As Boolean = BookBAL.ChkifBookExists("eFact_ReceivedCFD")

                    For Each CfdiStatusInfo In ResultAccept

                        ' ToUpper is applied last here, after RemoveSpecialCharacters. The other
                        ' normalisations in this class upper-case first.
                        Dim TipoEstatusCancelacion As String = PROCNASA.Funciones.RemoveSpecialCharacters(CfdiStatusInfo.EstatusCancelacion.Trim.Replace(" ", "_")).ToUpper()
                        Dim Cancelled As Boolean = False
                        Dim CancelacionInfo As CLS_FacturasCancelacion_Info = Me.m_CancelacionBAL.GetCancelacionInfo(CfdiStatusInfo.UUID)

                        ' Only ACEPTACION and PLAZO_VENCIDO close the request. Any other answer
                        ' still gets a detail saved but keeps its previous status.
                        If TipoEstatusCancelacion = "ACEPTACION" Then
                            Cancelled = True
                            ' FechaCancelacion comes from the provider's answer, not from the
                            ' local clock.
                            CancelacionInfo.FechaCancelacion = CfdiStatusInfo.Fecha
                            CancelacionInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.AceptacionCancelacion
                            CancelacionInfo.MotivoCancelacion = Motivo
                            ' Only an acceptance records the user who answered. An expired term
                            ' leaves UsuarioEstatus unchanged.
                            CancelacionInfo.UsuarioEstatus = PROCNASA.[GLOBAL].gUsuario.Login
                            CancelacionInfo.Estatus = "CANCELADO"
                        ElseIf TipoEstatusCancelacion = "PLAZO_VENCIDO" Then
                            Cancelled = True
                            CancelacionInfo.FechaCancelacion = CfdiStatusInfo.Fecha
                            CancelacionInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.PlazoVencido
                            CancelacionInfo.MotivoCancelacion = Motivo
                            CancelacionInfo.Estatus = "CANCELADO"
                        End If

                        'Guardar los Detalles de la consulta
                        Dim Detailsinfo As New CLS_FacturasCancelacion_Info.DetailsInfo

                        With Detailsinfo
                            ' FechaConsulta_ is the provider's answer date. The status query in
                            ' ObtenerEstatusDeCancelacion stamps its details with Now instead.
                            .FechaConsulta_ = CfdiStatusInfo.Fecha
                            .Usuario_ = PROCNASA.[GLOBAL].gUsuario.Login
                            .UUID_ = CancelacionInfo.UUID
                            .FolioSerie_ = SerieInfo.Serie
                            ' NextFolio was read once before the call, so all answers from one
                            ' call share it. PSECFDI_ is fixed to ePSECFDI.InvoiceOne whatever
                            ' PSECFDIconsultas holds.
                            .FolioNumber_ = SerieInfo.NextFolio
                            .PSECFDI_ = CLS_GeneralConfigInfo.ePSECFDI.InvoiceOne
                        End With


                        If CancelacionInfo.Details Is Nothing Then
                            CancelacionInfo.Details = New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)
                        End If
                        ' The request is saved for every answer, including answers that left its
                        ' status unchanged, so each answer adds one detail to the stored request.
                        CancelacionInfo.Details.Add(Detailsinfo)

                        'Guardar la informacion de la Cancelacion Aceptada
                        Me.m_FacturasCancelacionBAL.Save(CancelacionInfo)

                        If Cancelled Then

                            'GUARDATA ENVIO AUTOMATICO
                            If Not MOD_General.gGeneralConfig Is Nothing AndAlso MOD_General.gGeneralConfig.IsAutomaticSending2Guardata Then
                                ' The archive receives the acknowledgement XML and the answer date
                                ' that the provider returned for this UUID.
                                Dim Comprobante As New CLS_ComprobanteInfo With {
                                    .UUID = CfdiStatusInfo.UUID,
                                    .AcuseCancelado = CfdiStatusInfo.AcuseXml,
                                    .CancelledOnSAT = CfdiStatusInfo.Fecha
                                }

                                CancelarEnGuardata(Comprobante, MOD_General.gGeneralConfig.IdGuardataProject, False)
                            End If

                            'CancelaRecibido
                            If ReceivedComprobanteBookIsActive Then

                                Dim ComprobanteInfo As CLS_ComprobanteInfo = ReceivedComprobanteDAO.GetComprobante(CfdiStatusInfo.UUID)

                                If Not ComprobanteInfo Is Nothing Then

                                    Dim TipoComprobanteBAL As New CLS_TipoComprobanteBAL
                                    Dim TipoComprobanteInfo As CLS_TipoComprobanteInfo = TipoComprobanteBAL.GetTipoComprobante(ComprobanteInfo.OperationType)

                                    Me.m_ComprobanteBAL.CancelaComprobante(ComprobanteInfo, TipoComprobanteInfo.TipoOperacion = TipoOperacion.Pago)

                                End If

                            End If

                        End If

                    Next

                End If

            Catch ex As Exception

                ' SqlCmd is Nothing after the commit. A failure while recording answers rolls
                ' nothing back, and saves already made for earlier answers stay.
                If SqlCmd IsNot Nothing Then
                    SqlCmd.RollBackTransaction()
                End If

                Throw New Exception(String.Format("AceptarCancelacion: {0}", ex.Message))
            Finally

                If SqlCmd IsNot Nothing Then
                    SqlCmd.Dispose()
                End If

            End Try

        End Sub


        ''' <summary>
        ''' Same flow as AceptarCancelacion, but sends a rejection. A RECHAZO answer sets
        ''' RechazoCancelacion and keeps Estatus, so nothing is sent to the archive. Only
        ''' PLAZO_VENCIDO marks the request and the received comprobante as cancelled.
        ''' </summary>
        Public Sub RechazarCancelacion(UUID As String, Optional Motivo As String = "")

            Dim SqlCmd As CLS_SqlCommandWithTransaction = Nothing

            Try

                If String.IsNullOrWhiteSpace(UUID) Then
                    Throw New Exception("No se recibió el UUID de un comprobante para cancelar.")
                End If

                ' The PFX file and password of this certificate are sent with the rejection call
                ' below, as in acceptance.
                m_CertificadoInfo = Me.m_CertificateBAL.GetCertificadoActivo(Now)
                If m_CertificadoInfo Is Nothing Then
                    Throw New Exception("No se fue posible cargar el Certificado.")
                End If

                MOD_General.gGeneralConfig = Me.m_GeneralConfigBAL.LoadGeneralConfiguracion

                If MOD_General.gGeneralConfig Is Nothing Then
                    Throw New Exception("No se fue posible cargar la configuración general.")
                End If


                Dim CompaniaBAL As New CLS_CompaniaBAL
                Dim CompaniaInfo As CLS_CompaniaInfo = CompaniaBAL.GetCompaniaInfo()
                If CompaniaInfo Is Nothing Then
                    Throw New Exception("No fue posible cargar la configuración de la compañia. Verifique que este configurado.")
                End If

                Dim ConfiguracionPacBAL = New CLS_ConfiguracionPacBAL
                Dim ConfiguracionPacInfo = ConfiguracionPacBAL.GetConfiguracionPAC()

                SqlCmd = New CLS_SqlCommandWithTransaction(Me.ConnectionString)

                Dim SerieBAL = New CLS_SerieBAL() With
                {
                    .ConnectionString = Me.ConnectionString
                }

                ' Rejection uses the same received-side cancellation serie as acceptance, so
                ' accept and reject details share one serie.
                Dim SerieInfo = SerieBAL.GetSerieFolio(SeriesDefault.RecibidasCancelacion, 0, SqlCmd, False)
                If SerieInfo Is Nothing Then
                    Throw New Exception(String.Format("No se encontró la serie {0}.", SeriesDefault.RecibidasCancelacion))
                End If


                Dim FoliosControlBAL As New CLS_FoliosControlBAL With {
                    .ConnectionString = Me.ConnectionString
                }
                Dim FoliosControlInfo As New CLS_FoliosControlInfo

                If MOD_General.gGeneralConfig.CFDVersion = CLS_GeneralConfigInfo.eCFDVersion.CFDI33 Then
                    FoliosControlInfo = FoliosControlBAL.GetFoliosControl(SqlCmd)
                    If FoliosControlInfo Is Nothing OrElse FoliosControlInfo.FolioConsumidos > FoliosControlInfo.FoliosComprados Then
                        Throw New Exception(String.Format("No hay folios disponibles. Favor de verificar.", SeriesDefault.RecibidasConsultasCancelacion))
                    End If
                End If


                Dim FacturaHandler As New CFDLib.Bussines.FacturaHandler
                Dim ResultReject As List(Of CFDLib.Bussines.FacturaHandler.CfdiStatusInfo) = Nothing

                Select Case MOD_General.gGeneralConfig.PSECFDIconsultas

                    Case CLS_GeneralConfigInfo.ePSECFDI.InvoiceOne
                        ' The arguments match the accept call, with the UUID as a one-element
                        ' array, and both branches are identical.
                        ResultReject = FacturaHandler.InvoiceOneRechazaCancelacion(MOD_General.gGeneralConfig.CFDIEnProduccion, ConfiguracionPacInfo.Usuario, ConfiguracionPacInfo.Password, CompaniaInfo.Rfc, New String() {UUID}, m_CertificadoInfo.PfxFile, m_CertificadoInfo.PfxPassword)

                    Case Else
                        ResultReject = FacturaHandler.InvoiceOneRechazaCancelacion(MOD_General.gGeneralConfig.CFDIEnProduccion, ConfiguracionPacInfo.Usuario, ConfiguracionPacInfo.Password, CompaniaInfo.Rfc, New String() {UUID}, m_CertificadoInfo.PfxFile, m_CertificadoInfo.PfxPassword)

                End Select

                SqlCmd.CommitTransaction()
                SqlCmd.Dispose()
                SqlCmd = Nothing

                If ResultReject IsNot Nothing Then

                    Dim ReceivedComprobanteDAO As New CLS_ReceivedComprobanteDAO
                    Dim BookBAL As New CLS_Book
                    Dim ReceivedComprobanteBookIsActive As Boolean = BookBAL.ChkifBookExists("eFact_ReceivedCFD")

                    For Each CfdiStatusInfo In ResultReject

                        Dim TipoEstatusCancelacion As String = PROCNASA.Funciones.RemoveSpecialCharacters(CfdiStatusInfo.EstatusCancelacion.Trim.Replace(" ", "_")).ToUpper()
                        Dim Cancelled As Boolean = False
                        Dim CancelacionInfo As CLS_FacturasCancelacion_Info = Me.m_CancelacionBAL.GetCancelacionInfo(CfdiStatusInfo.UUID)

                        ' A RECHAZO answer records the user and the reason, but sets neither
                        ' FechaCancelacion nor Estatus, so those keep their stored values.
                        If TipoEstatusCancelacion = "RECHAZO" Then
                            CancelacionInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.RechazoCancelacion
                            CancelacionInfo.MotivoCancelacion = Motivo
                            CancelacionInfo.UsuarioEstatus = PROCNASA.[GLOBAL].gUsuario.Login
                        ElseIf TipoEstatusCancelacion = "PLAZO_VENCIDO" Then
                            ' An expired term closes the request as in AceptarCancelacion, without
                            ' recording the user who answered.
                            Cancelled = True
                            CancelacionInfo.FechaCancelacion = CfdiStatusInfo.Fecha
                            CancelacionInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.PlazoVencido
                            CancelacionInfo.MotivoCancelacion = Motivo
                            CancelacionInfo.Estatus = "CANCELADO"
                        End If

                        'Guardar los Detalles de la consulta
                        Dim Detailsinfo As New CLS_FacturasCancelacion_Info.DetailsInfo

                        With Detailsinfo
                            ' As in acceptance, the detail takes the provider's answer date and
                            ' the folio read once before the call.
                            .FechaConsulta_ = CfdiStatusInfo.Fecha
                            .Usuario_ = PROCNASA.[GLOBAL].gUsuario.Login
                            .UUID_ = CancelacionInfo.UUID
                            .FolioSerie_ = SerieInfo.Serie
                            .FolioNumber_ = SerieInfo.NextFolio
                            .PSECFDI_ = CLS_GeneralConfigInfo.ePSECFDI.InvoiceOne
                        End With

                        If CancelacionInfo.Details Is Nothing Then
                            CancelacionInfo.Details = New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)
                        End If

                        'Guardar la informacion de la Cancelacion
                        CancelacionInfo.Details.Add(Detailsinfo)
                        Me.m_FacturasCancelacionBAL.Save(CancelacionInfo)

                        If Cancelled Then

                            'GUARDATA ENVIO AUTOMATICO
                            If Not MOD_General.gGeneralConfig Is Nothing AndAlso MOD_General.gGeneralConfig.IsAutomaticSending2Guardata Then
                                Dim Comprobante As New CLS_ComprobanteInfo With {
                                    .UUID = CfdiStatusInfo.UUID,
                                    .AcuseCancelado = CfdiStatusInfo.AcuseXml,
                                    .CancelledOnSAT = CfdiStatusInfo.Fecha
                                }

                                CancelarEnGuardata(Comprobante, MOD_General.gGeneralConfig.IdGuardataProject, False)
                            End If

                            'CancelaRecibido
                            If ReceivedComprobanteBookIsActive Then

                                Dim ComprobanteInfo As CLS_ComprobanteInfo = ReceivedComprobanteDAO.GetComprobante(CfdiStatusInfo.UUID)

                                If Not ComprobanteInfo Is Nothing Then

                                    Dim TipoComprobanteBAL As New CLS_TipoComprobanteBAL
                                    Dim TipoComprobanteInfo As CLS_TipoComprobanteInfo = TipoComprobanteBAL.GetTipoComprobante(ComprobanteInfo.OperationType)

                                    Me.m_ComprobanteBAL.CancelaComprobante(ComprobanteInfo, TipoComprobanteInfo.TipoOperacion = TipoOperacion.Pago)

                                End If

                            End If

                        End If
                    Next

                End If

            Catch ex As Exception

                ' Rollback happens only when the failure came before the commit. After the commit,
                ' saves made for earlier answers stay in place.
                If SqlCmd IsNot Nothing Then
                    SqlCmd.RollBackTransaction()
                End If

                Throw New Exception(String.Format("RechazarCancelacion: {0}", ex.Message))

            Finally

                If SqlCmd IsNot Nothing Then
                    SqlCmd.Dispose()
                End If

            End Try

        End Sub

        Public Sub AutoCompletarInformacionComprobantes()

            ' Fills issuer, receptor, folio and amount data on requests that still lack an issuer.
            ' The archive's master index is tried first, and a match there zeroes the local
            ' comprobante and operation ids. Otherwise the received-comprobante book is used.
            ' Requests found in neither are left as they are. MOD_General.gGeneralConfig must be
            ' loaded, which the constructor does.
            Try

                ' A Nothing or empty list ends the method without building the archive connection
                ' string or checking any book.
                Dim CancelacionesInfo As List(Of CLS_FacturasCancelacion_Info) = Me.m_FacturasCancelacionBAL.GetCancelacionesPorResponderSinEmisor
                Me.EnviarUUID = String.Empty

                If CancelacionesInfo IsNot Nothing AndAlso CancelacionesInfo.Count > 0 Then

                    Dim ReceivedComprobanteDAO As New CLS_ReceivedComprobanteDAO
                    ' The archive project's connection string is built from IdGuardataProject in
                    ' the loaded configuration. A Nothing configuration throws here and ends the
                    ' method.
                    Dim ConnectionStringTMP As String = MOD_Funciones.GetProjectConnectionString(MOD_General.gGeneralConfig.IdGuardataProject)

                    Dim GuardataMasterBAL As New CLS_gMaestraBAL With {
                        .ConnectionString = ConnectionStringTMP
                    }

                    Dim BookBAL As New CLS_Book
                    ' The received book is checked before ConnectionString is switched. The
                    ' gMaestra check after the switch runs against the archive project's
                    ' connection.
                    Dim ReceivedComprobanteBookIsActive As Boolean = BookBAL.ChkifBookExists("eFact_ReceivedCFD")
                    BookBAL.ConnectionString = ConnectionStringTMP
                    Dim GmasterBookIsActive As Boolean = BookBAL.ChkifBookExists("gMaestra")

                    For Each CancelacionInfo As CLS_FacturasCancelacion_Info In CancelacionesInfo  'UUID pendientes

                        Dim GmasterInfo As CLS_gMaestraInfo

                        If GmasterBookIsActive Then
                            ' The connection string is passed to the call as well as set on the
                            ' BAL, so this lookup runs against the archive project.
                            GmasterInfo = GuardataMasterBAL.GetEntityObjectsByUUID(CancelacionInfo.UUID, ConnectionStringTMP)

                            If GmasterInfo IsNot Nothing Then

                                With CancelacionInfo
                                    ' Only the first letter of the type's text is kept, for
                                    ' example "ingreso" gives "I". An empty type text makes
                                    ' Substring throw.
                                    .TipoComprobante = GmasterInfo.TipoComprobante.ToString.Substring(0, 1).ToUpper
                                    .FechaEmision = GmasterInfo.FechaFacturacion
                                    .RFCEmisor = GmasterInfo.RFCEmisor
                                    .RFCReceptor = GmasterInfo.RFCReceptor
                                    .FolioNumber = GmasterInfo.Folio
                                    .FolioSerie = GmasterInfo.Serie
                                    .Total = GmasterInfo.Total
                                    .EmisorRazonSocial = GmasterInfo.RazonSocialEmisor
                                    .ReceptorRazonSocial = GmasterInfo.RazonSocialReceptor
                                    .ComprobanteId = 0
                                    .ComprobanteBookId = 0
                                    .OperacionId = 0
                                    .OperacionBookId = 0
                                End With

                                Me.m_FacturasCancelacionBAL.Save(CancelacionInfo)
                                ' Continue For skips the received-book lookup. An archive match
                                ' therefore always wins over a received comprobante with the same
                                ' UUID.
                                Continue For

                            End If

                        End If

                        If ReceivedComprobanteBookIsActive Then

                            Dim ComprobanteInfo As CLS_ComprobanteInfo = ReceivedComprobanteDAO.GetComprobante(CancelacionInfo.UUID)
                            If ComprobanteInfo Is Nothing Then
                                Continue For
                            End If

                            With CancelacionInfo
                                ' Only the first character of the TypeCFD member name is kept, for
                                ' example TypeCFD.Ingreso gives I. An operation type that maps to
                                ' no member prints as digits, and then only the first digit is
                                ' kept.
                                .TipoComprobante = CType(Me.m_ComprobanteDAO.GetCFDTypeByOperType(ComprobanteInfo.OperationType), TypeCFD).ToString.Substring(0, 1)
                                .FechaEmision = ComprobanteInfo.InvoiceDate
                                .RFCEmisor = ComprobanteInfo.EmisorRFC
                                .RFCReceptor = ComprobanteInfo.ReceptorRfc
                                .FolioNumber = ComprobanteInfo.FolioNumber
                                .FolioSerie = ComprobanteInfo.FolioSeries
                                .Total = ComprobanteInfo.Total
                                .ComprobanteId = ComprobanteInfo.Id
                                .ComprobanteBookId = ComprobanteInfo.ComprobanteBookId
                                .OperacionId = ComprobanteInfo.OperationId
                                .OperacionBookId = ComprobanteInfo.OperationBookId
                                .EmisorRazonSocial = ComprobanteInfo.EmisorName
                                .ReceptorRazonSocial = ComprobanteInfo.ReceptorName
                            End With

                            ' Saved once per request. A Save failure stops the loop, and the
                            ' remaining requests stay unfilled until the next call.
                            Me.m_FacturasCancelacionBAL.Save(CancelacionInfo)

                        End If

                    Next

                End If

            Catch ex As Exception
                Throw New Exception(String.Format("AutoCompletarInformacionComprobantes: {0}", ex.Message))
            End Try

        End Sub

        Public Sub CancelarEnGuardata(UUID As String, IdGuardataProject As Integer, ByRef IsInGuardata As Boolean, ByRef IsCancelledInGuardata As Boolean)

            ' Cancels one UUID in the archive through the late-bound Interface2Guardata. A
            ' satellite alert text aborts before anything is sent. An empty UUID sends nothing and
            ' leaves both flags unchanged.
            Try
                If Not Me.Interface2Guardata Is Nothing AndAlso Me.Interface2Guardata.GetType().Name = "CLS_Interface2Guardata" Then

                    ' The connection string and the alert check are reached only when the
                    ' type-name check passes. Otherwise the method returns without doing any work.
                    Dim ProjectConnectionString As String = MOD_Funciones.GetProjectConnectionString(IdGuardataProject)

                    Dim SatelliteAAlert As String = MOD_Funciones.GetSatelliteAlert(ProjectConnectionString, "Guardata")

                    ' Thrown inside the outer Try, so the caller receives the alert text with a
                    ' CancelarEnGuardata prefix, and nothing is sent.
                    If SatelliteAAlert IsNot Nothing Then
                        Throw New Exception(SatelliteAAlert)
                    End If

                    If Not String.IsNullOrEmpty(UUID) Then

                        Try
                            Dim TipoCaptura As Integer = 0
                            ' StartCancelacion is called late-bound with the UUID and the project
                            ' connection string, and its return value is treated as a Hashtable.
                            Dim Resultado As Hashtable = Me.Interface2Guardata.StartCancelacion(UUID, ProjectConnectionString, Nothing, "Clientes", TipoCaptura)

                            ' A non-empty result holds errors keyed by UUID, and the entry for
                            ' this UUID is raised. Only a missing or empty result sets both flags
                            ' True.
                            If Resultado IsNot Nothing AndAlso Resultado.Keys.Count > 0 Then
                                'ERROR
                                Throw New Exception(Resultado(UUID))
                            Else
                                IsInGuardata = True
                                IsCancelledInGuardata = True
                            End If

                        Catch ex As Exception
                            ' The rethrow keeps only the message. The caller sees the archive's
                            ' error text with a single CancelarEnGuardata prefix from the outer
                            ' Catch.
                            Throw New Exception(ex.Message)
                        End Try

                    End If

                End If

            Catch ex As Exception
                Throw New Exception(String.Format("CancelarEnGuardata: {0}", ex.Message))
            End Try

        End Sub

        ''' <summary>
        ''' ComprobanteInfo is ByRef, but only its members are changed. The caller would see the
        ''' flag changes on the same object even if it were passed ByVal.
        ''' </summary>
        Public Shared Sub CancelarEnGuardata(ByRef ComprobanteInfo As CLS_ComprobanteInfo, IdGuardataProject As Integer, Optional ThrowException As Boolean = True)
            ' Marks the archive's master record for the UUID as cancelled, with its
            ' acknowledgement and status-change date. When no record exists or its ID is not above
            ' zero, both flags are set False. With ThrowException False, every error is swallowed,
            ' including a satellite alert, and the flags keep whatever they held.
            Try
                Dim ProjectConnectionString As String = MOD_Funciones.GetProjectConnectionString(IdGuardataProject)

                Dim SatelliteAAlert As String = MOD_Funciones.GetSatelliteAlert(ProjectConnectionString, "Guardata")

                If SatelliteAAlert IsNot Nothing Then
                    Throw New Exception(SatelliteAAlert)
                End If

                Dim GMasterBAL = New CLS_gMaestraBAL With
                {
                    .ConnectionString = ProjectConnectionString
                }

                ' The master record is looked up by UUID alone in the project's master index.
                Dim GmasterInfo = GMasterBAL.GetEntityObjectsByUUID(ComprobanteInfo.UUID)
                If GmasterInfo Is Nothing OrElse GmasterInfo.ID <= 0 Then
                    ComprobanteInfo.IsInGuardata = False
                    ComprobanteInfo.IsCancelledInGuardata = False
                Else
                    'GUARDATA
                    GmasterInfo.Cancelado = True
                    ' Informacion is overwritten with the text Cancelado, replacing whatever the
                    ' record held before.
                    GmasterInfo.Informacion = "Cancelado"
                    GmasterInfo.AcuseCancelado = ComprobanteInfo.AcuseCancelado
                    ' IsCancelledInGuardata is True only when Save reports more than zero.
                    ComprobanteInfo.IsCancelledInGuardata = GMasterBAL.Save(GmasterInfo, Nothing, Nothing) > 0
                    ' The status-change date is written by a separate call after the save. A
                    ' failure there leaves the record cancelled without that date.
                    GmasterInfo.FechaCambioEstatus = ComprobanteInfo.CancelledOnSAT
                    GMasterBAL.ActualizarFechaCambioEstatus(GmasterInfo)

                End If

            Catch ex As Exception
                If ThrowException Then
                    Throw New Exception(String.Format("CancelarEnGuardata: {0}", ex.Message))
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Looks up the serie and the operation number for the folio, then the comprobante type of
        ''' the serie's operation type. It returns String.Empty on every path that completes, so
        ''' ConsultarRespuestasPendientesDeClientes adds a message only when it throws.
        ''' </summary>
        Public Function ContabilizarCancelacion(FolioSerie As String, FolioNumber As String) As String


            Try
                Dim NumOperacion As String = Nothing   'NUMDOC


                'enviar a extraer el comprobante
                Dim SerieInfo As CLS_SerieInfo = Me.m_SerieBAL.GetSeriesBySerie(FolioSerie)

                NumOperacion = Me.m_OperacionBAL.GetOperacionByFolioNumber(SerieInfo, FolioNumber)


                ' An operation number of "0" is treated the same as no operation.
                If Not String.IsNullOrWhiteSpace(NumOperacion) AndAlso NumOperacion <> "0" Then


                    Dim TipoComprobanteBAL As New CLS_TipoComprobanteBAL
                    Dim TipoComprobanteInfo As CLS_TipoComprobanteInfo =
                        TipoComprobanteBAL.GetTipoComprobante(CType(SerieInfo.OperationType, Integer))

                    Dim CxcMessage As String = String.Empty
                    If gGeneralConfig.idCxCProcesoDeContabilizacion = 0 Then

                        If TipoComprobanteInfo IsNot Nothing Then

                            Select Case TipoComprobanteInfo.TipoCfd
                                Case TypeCFD.Ingreso
                                Case Else
                            End Select

                        End If

                    Else

                        Select Case gGeneralConfig.idCxCProcesoDeContabilizacion
                            Case 1
                            Case 2
                        End Select

                    End If
                End If

                Return String.Empty

            Catch ex As Exception
                Throw New Exception(String.Format("ContabilizarCancelacion: {0}", ex.Message))
            End Try
        End Function
#End Region

#Region "Notifications"

        Public Function EnviarAcuse(ComprobanteInfo As CLS_ComprobanteInfo) As String

            ' Returns Nothing when there is no comprobante or its Id is not above zero, so the
            ' caller adds no message.
            Try

                ' The acknowledgement is read from ComprobanteInfo.AcuseCancelado as held in
                ' memory. In the customer path, that is the comprobante as loaded and updated
                ' earlier in the same loop.
                If Not ComprobanteInfo Is Nothing AndAlso ComprobanteInfo.Id > 0 Then

                    Dim AcuseXML As String = If(IsDBNull(ComprobanteInfo.AcuseCancelado), "", ComprobanteInfo.AcuseCancelado)

                    ' In VB a Nothing string compares equal to String.Empty, so a missing
                    ' acknowledgement also gives the "not found" text.
                    If AcuseXML <> String.Empty Then

                        ' InvoiceFunctions is late-bound. A result above zero counts as sent.
                        Dim SendResult As Integer = Me.InvoiceFunctions.SendByMailSelector(ComprobanteInfo)

                        ' The returned text becomes the log line in the customer path, so every
                        ' outcome except a missing comprobante leaves a line.
                        If SendResult > 0 Then
                            Return "El acuse de cancelación se envió correctamente."
                        Else
                            Return "El proceso de envío del acuse de cancelación finalizó con errores."
                        End If

                    Else
                        Return "No se encontró el acuse de cancelación."
                    End If

                End If

                Return Nothing

            Catch ex As Exception
                Throw New Exception(String.Format("EnviarAcuse: {0}", ex.Message))
            End Try

        End Function

        Public Function NotificarAdministrador(Mensajes As List(Of String)) As Boolean

            ' Mails the run log as a text attachment to every valid administrator address. An
            ' empty log throws instead of sending.
            Try

                If Mensajes Is Nothing OrElse Mensajes.Count <= 0 Then
                    Throw New Exception("No se ha recibido el resultado de la ejecución del proceso.")
                End If

                Dim ConfigDAO As New CLS_CONFIG99
                ' Mail settings come from the system configuration, not from the general
                ' configuration that the rest of the class reads.
                Dim EstuderConfiguration As CLS_EstuderConfigurationInfo = ConfigDAO.GetConfig()

                If EstuderConfiguration Is Nothing Then
                    Throw New Exception("No se ha cargado correctamente la configuración del sistema. Verifique su configuración [F5].")
                End If

                ' All four SMTP settings must be present and the port must be above zero. The SSL
                ' setting is passed on without checks.
                If String.IsNullOrWhiteSpace(EstuderConfiguration.SmtpServer) OrElse
                    EstuderConfiguration.SmtpPort <= 0 OrElse
                    String.IsNullOrWhiteSpace(EstuderConfiguration.SmtpLogin) OrElse
                    String.IsNullOrWhiteSpace(EstuderConfiguration.SmtpPass) Then
                    Throw New Exception("No se ha configurado correctamente el protocolo para el envío de correos (SMTP). Verifique su configuración [F5].")
                End If

                Dim RecipientsList As New List(Of String)
                ' Addresses are split on ";" with empty entries dropped. Blank or invalid entries
                ' are skipped, and at least one valid address must remain.
                Dim RecipientMail() As String = EstuderConfiguration.AdministratorEmail.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                For Each email In RecipientMail
                    If Not String.IsNullOrWhiteSpace(email) AndAlso
                        CLS_Email.IsValidEmailAddress(email) Then
                        RecipientsList.Add(email)
                    End If
                Next

                If RecipientsList.Count <= 0 Then
                    Throw New Exception("No se ha configurado correctamente el correo del Administrador del sistema. Verifique su configuración [F5].")
                End If

                Dim BDLBook As New CLS_EmailTemplate
                ' The template is looked up by the ConsultaCancelacionFacturas name that
                ' VerifyMailTemplate creates. Without that call on a fresh database, this throws.
                Dim TemplateInfo As CLS_EmailTemplateInfo = BDLBook.GetEmailTemplate(CLS_CancelacionCFDI.EmailTemplateNames.ConsultaCancelacionFacturas)

                If TemplateInfo Is Nothing Then
                    Throw New Exception(String.Format("No se encontró la plantilla de correo: {0}", "ConsultaCancelacionFacturas"))
                End If

                Dim MessageText As String = String.Empty

                For Each msg In Mensajes
                    If Not String.IsNullOrWhiteSpace(MessageText) Then
                        ' Lines are joined with newlines. A blank entry after some text still adds
                        ' a line break but no text.
                        MessageText &= vbNewLine
                    End If
                    If Not String.IsNullOrWhiteSpace(msg) Then
                        MessageText &= msg
                    End If
                Next

                Dim attachments As New List(Of String)

                ' When every log line is blank, no file is written and the mail goes out without
                ' an attachment.
                If Not String.IsNullOrWhiteSpace(MessageText) Then

                    Dim tmpFileName As String = Environment.CurrentDirectory
                    tmpFileName = IO.Path.Combine(tmpFileName, "eFactTMP")

                    If Not IO.Directory.Exists(tmpFileName) Then
                        IO.Directory.CreateDirectory(tmpFileName)
                    End If

                    ' The file sits in eFactTMP under the current working directory and is
                    ' overwritten on every call. Runs that share that directory replace each
                    ' other's attachment.
                    tmpFileName = IO.Path.Combine(tmpFileName, "ResultadoCancelacion.txt")
                    ' The attachment starts with today's date in the current culture's long date
                    ' pattern, followed by the log lines.
                    MessageText = String.Format("{0}{1}{2}", Now.ToString("D"), vbNewLine, MessageText)
                    IO.File.WriteAllText(tmpFileName, MessageText)
                    attachments.Add(tmpFileName)

                End If

                ' The template body is sent as stored. The run log reaches the recipients only
                ' through the attachment.
                CLS_Email.SendEmailMessage(EstuderConfiguration.SmtpServer,
                            EstuderConfiguration.SmtpPort,
                            EstuderConfiguration.SmtpLogin,
                            EstuderConfiguration.SmtpPass,
                            TemplateInfo.EmailSender,
                            TemplateInfo.DisplayName,
                            RecipientsList,
                            TemplateInfo.Subject,
                            TemplateInfo.Body,
                            False, True, attachments, EstuderConfiguration.SmtpSSL)

                Return True

            Catch ex As Exception
                Throw New Exception(String.Format("NotificarAdministrador: {0}", ex.Message))
            End Try

        End Function

        Public Function NotificarErrorAdministrador(Message As String) As Boolean

            ' Sends one error text to the administrators. The ConsultaCancelacionFacturas template
            ' only supplies sender, display name and subject; the body is built here. An empty
            ' Message returns False without sending.
            Try

                ' IsNullOrEmpty is used here, so a message made only of spaces is still sent.
                If String.IsNullOrEmpty(Message) Then
                    Return False
                End If

                Dim ConfigDAO As New CLS_CONFIG99
                Dim EstuderConfiguration As CLS_EstuderConfigurationInfo = ConfigDAO.GetConfig()

                If EstuderConfiguration Is Nothing Then
                    Throw New Exception("No se ha cargado correctamente la configuración del sistema. Verifique su configuración [F5].")
                End If

                If String.IsNullOrWhiteSpace(EstuderConfiguration.SmtpServer) OrElse
                    EstuderConfiguration.SmtpPort <= 0 OrElse
                    String.IsNullOrWhiteSpace(EstuderConfiguration.SmtpLogin) OrElse
                    String.IsNullOrWhiteSpace(EstuderConfiguration.SmtpPass) Then
                    Throw New Exception("No se ha configurado correctamente el protocolo para el envío de correos (SMTP). Verifique su configuración [F5].")
                End If

                Dim RecipientsList As New List(Of String)
                Dim RecipientMail() As String = EstuderConfiguration.AdministratorEmail.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                For Each email In RecipientMail
                    If Not String.IsNullOrWhiteSpace(email) AndAlso
                        CLS_Email.IsValidEmailAddress(email) Then
                        RecipientsList.Add(email)
                    End If
                Next

                If RecipientsList.Count <= 0 Then
                    Throw New Exception("No se ha configurado correctamente el correo del Administrador del sistema. Verifique su configuración [F5].")
                End If

                Dim BDLBook As New CLS_EmailTemplate
                Dim TemplateInfo As CLS_EmailTemplateInfo = BDLBook.GetEmailTemplate(CLS_CancelacionCFDI.EmailTemplateNames.ConsultaCancelacionFacturas)

                If TemplateInfo Is Nothing Then
                    Throw New Exception(String.Format("No se encontró la plantilla de correo: {0}", "ConsultaCancelacionFacturas"))
                End If

                Dim MessageText As New StringBuilder
                MessageText.AppendFormat("<h3><b>Consulta: {0}</b></h3>", DateTime.Now.ToString("F"))
                ' Message is placed into the HTML body exactly as given.
                MessageText.AppendFormat("<p>Estimado Administrador,<br/>Ocurrio un error durante la consulta:<br/>{0}</p>", Message)

                Dim Body As String = MessageText.ToString

                ' The body always holds the two formatted blocks, so this test always passes, and
                ' the method returns True after sending.
                If Not String.IsNullOrEmpty(Body) Then

                    CLS_Email.SendEmailMessage(EstuderConfiguration.SmtpServer,
                                EstuderConfiguration.SmtpPort,
                                EstuderConfiguration.SmtpLogin,
                                EstuderConfiguration.SmtpPass,
                                TemplateInfo.EmailSender,
                                TemplateInfo.DisplayName,
                                RecipientsList,
                                TemplateInfo.Subject,
                                MessageText.ToString,
                                False, True, Nothing, EstuderConfiguration.SmtpSSL)


                    Return True

                End If

                Return False

            Catch ex As Exception
                Throw New Exception(String.Format("NotificarAdministrador: {0}", ex.Message))
            End Try

        End Function

        Public Function NotificarResumenCancelacionAdministrador(dt As DataTable) As Boolean

            ' Mails the administrators the designed summary, with a table built from dt. The
            ' new-requests text depends on LastConsultedUUIDs of this same instance, so it must
            ' follow a consultation on the same object.
            Try

                Dim ConfigDAO As New CLS_CONFIG99
                Dim EstuderConfiguration As CLS_EstuderConfigurationInfo = ConfigDAO.GetConfig()

                If EstuderConfiguration Is Nothing Then
                    Throw New Exception("No se ha cargado correctamente la configuración del sistema. Verifique su configuración [F5].")
                End If

                If String.IsNullOrWhiteSpace(EstuderConfiguration.SmtpServer) OrElse
                    EstuderConfiguration.SmtpPort <= 0 OrElse
                    String.IsNullOrWhiteSpace(EstuderConfiguration.SmtpLogin) OrElse
                    String.IsNullOrWhiteSpace(EstuderConfiguration.SmtpPass) Then
                    Throw New Exception("No se ha configurado correctamente el protocolo para el envío de correos (SMTP). Verifique su configuración [F5].")
                End If

                Dim RecipientsList As New List(Of String)
                Dim RecipientMail() As String = EstuderConfiguration.AdministratorEmail.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                For Each email In RecipientMail
                    If Not String.IsNullOrWhiteSpace(email) AndAlso
                        CLS_Email.IsValidEmailAddress(email) Then
                        RecipientsList.Add(email)
                    End If
                Next

                If RecipientsList.Count <= 0 Then
                    Throw New Exception("No se ha configurado correctamente el correo del Administrador del sistema. Verifique su configuración [F5].")
                End If

                Dim BDLBook As New CLS_EmailTemplate
                ' This literal equals EmailTemplateNames.PlantillaDeCorreoConDiseñoConsulta, the
                ' designed summary template that VerifyMailTemplate creates.
                Dim TemplateInfo As CLS_EmailTemplateInfo = BDLBook.GetEmailTemplate("PlantillaDeConsultaDeCancelaciones")

                If TemplateInfo Is Nothing Then
                    Throw New Exception(String.Format("No se encontró la plantilla de correo: {0}", "PlantillaDeConsultaDeCancelaciones"))
                End If


                Dim CompaniaBAL As New CLS_CompaniaBAL
                Dim Body As String = String.Empty
                Dim EmailProveedor As String = String.Empty
                ' Declared As Object and turned into text by Replace. The greeting reads
                ' Administrador in this mail and Proveedor in the designed supplier mail.
                Dim AdmProv As Object = "Administrador"

                ' GetCompaniaInfo must return a company for the replacements below. A Nothing
                ' result throws when RazonSocial is read.
                If LastConsultedUUIDs IsNot Nothing AndAlso LastConsultedUUIDs.Count > 0 Then
                    Body = "Se encontraron nuevas solicitudes de cancelación"
                Else
                    Body = "No se encontraron nuevas solicitudes de cancelación."
                End If

                '@NombreEmpresa
                '@FechaCompleta
                '@HoraCompleta
                '@MSJSolicitudesCancelacion
                '@AdmProv

                TemplateInfo.Body = TemplateInfo.Body.Replace("@NombreEmpresa", CompaniaBAL.GetCompaniaInfo().RazonSocial)
                ' Date and time are taken when the mail is built and formatted in the current
                ' culture.
                TemplateInfo.Body = TemplateInfo.Body.Replace("@FechaCompleta", FormatDateTime(DateTime.Now, DateFormat.LongDate))
                TemplateInfo.Body = TemplateInfo.Body.Replace("@AdmProv", AdmProv)
                TemplateInfo.Body = TemplateInfo.Body.Replace("@HoraCompleta", DateTime.Now.ToLongTimeString())
                TemplateInfo.Body = TemplateInfo.Body.Replace("@MSJSolicitudesCancelacion", Body)
                ' dt must have the columns GetPlantilla reads.
                TemplateInfo.Body = TemplateInfo.Body.Replace("@Tabla", GetPlantilla(dt))

                ' The body is the stored template after all replacements. Only an empty template
                ' body skips the send and returns False.
                If Not String.IsNullOrEmpty(TemplateInfo.Body) Then

                    CLS_Email.SendEmailMessage(EstuderConfiguration.SmtpServer,
                                EstuderConfiguration.SmtpPort,
                                EstuderConfiguration.SmtpLogin,
                                EstuderConfiguration.SmtpPass,
                                TemplateInfo.EmailSender,
                                TemplateInfo.DisplayName,
                                RecipientsList,
                                TemplateInfo.Subject,
                                TemplateInfo.Body,
                                False, True, Nothing, EstuderConfiguration.SmtpSSL)

                    Return True

                End If

                Return False

            Catch ex As Exception
                Throw New Exception(String.Format("NotificarAdministrador: {0}", ex.Message))
            End Try

        End Function

        Public Function NotificarRespuestaAProveedor(CancelacionInfo As CLS_FacturasCancelacion_Info, IsDecline As Boolean, Comments As String) As Boolean

            ' Mails the supplier at EmailEmisor the plain accept or reject template. EmailEmisor
            ' must not be Nothing, because Split is called on it.
            Try

                If CancelacionInfo Is Nothing Then
                    Throw New Exception("No se ha recibido el resultado de la ejecución del proceso.")
                End If

                Dim ConfigDAO As New CLS_CONFIG99
                Dim EstuderConfiguration As CLS_EstuderConfigurationInfo = ConfigDAO.GetConfig()

                If EstuderConfiguration Is Nothing Then
                    Throw New Exception("No se ha cargado correctamente la configuración del sistema. Verifique su configuración [F5].")
                End If

                If String.IsNullOrWhiteSpace(EstuderConfiguration.SmtpServer) OrElse
                    EstuderConfiguration.SmtpPort <= 0 OrElse
                    String.IsNullOrWhiteSpace(EstuderConfiguration.SmtpLogin) OrElse
                    String.IsNullOrWhiteSpace(EstuderConfiguration.SmtpPass) Then
                    Throw New Exception("No se ha configurado correctamente el protocolo para el envío de correos (SMTP). Verifique su configuración [F5].")
                End If

                Dim RecipientsList As New List(Of String)
                ' Recipients come from the request's issuer address, split on ";" and filtered
                ' like the administrator list.
                Dim RecipientMail() As String = CancelacionInfo.EmailEmisor.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                For Each email In RecipientMail
                    If Not String.IsNullOrWhiteSpace(email) AndAlso
                        CLS_Email.IsValidEmailAddress(email) Then
                        RecipientsList.Add(email)
                    End If
                Next

                If RecipientsList.Count <= 0 Then
                    Throw New Exception("No se ha recibido el correo del proveedor.")
                End If

                Dim BDLBook As New CLS_EmailTemplate
                ' IsDecline True picks the rejection template and False the acceptance template.
                ' VerifyMailTemplate creates both.
                Dim TemplateInfo As CLS_EmailTemplateInfo =
                    BDLBook.GetEmailTemplate(If(IsDecline,
                    CLS_CancelacionCFDI.EmailTemplateNames.RechazarCancelacionDeProveedor,
                    CLS_CancelacionCFDI.EmailTemplateNames.AceptarCancelacionDeProveedor))

                If TemplateInfo Is Nothing Then
                    Throw New Exception(String.Format("No se encontró la plantilla de correo: {0}",
                    If(IsDecline,
                    CLS_CancelacionCFDI.EmailTemplateNames.RechazarCancelacionDeProveedor,
                    CLS_CancelacionCFDI.EmailTemplateNames.AceptarCancelacionDeProveedor)))
                End If


                ' String.Replace removes the placeholder when the replacement is Nothing, so a
                ' missing UUID or RFC leaves that field blank rather than failing.
                TemplateInfo.Body = TemplateInfo.Body.Replace("@UUID", CancelacionInfo.UUID)
                TemplateInfo.Body = TemplateInfo.Body.Replace("@RFCEMISOR", CancelacionInfo.RFCEmisor)
                TemplateInfo.Body = TemplateInfo.Body.Replace("@RFCRECEPTOR", CancelacionInfo.RFCReceptor)
                ' FechaEmision and FechaCancelacion are dates, turned into text in the current
                ' culture's format when passed to Replace.
                TemplateInfo.Body = TemplateInfo.Body.Replace("@FECHAEMISION", CancelacionInfo.FechaEmision)
                ' "C" uses the current culture's currency format, for example 1234.5 shows as
                ' $1,234.50 under es-MX.
                TemplateInfo.Body = TemplateInfo.Body.Replace("@TOTAL", CancelacionInfo.Total.ToString("C"))
                TemplateInfo.Body = TemplateInfo.Body.Replace("@FECHACANCELACION", CancelacionInfo.FechaCancelacion)
                ' Comments passes through unchanged. An empty text just removes the placeholder.
                TemplateInfo.Body = TemplateInfo.Body.Replace("@COMENTARIOS", Comments)

                ' Only the receptor RFC is replaced in the subject, matching the @RFCRECEPTOR
                ' placeholder in the default subjects.
                TemplateInfo.Subject = TemplateInfo.Subject.Replace("@RFCRECEPTOR", CancelacionInfo.RFCReceptor)

                CLS_Email.SendEmailMessage(EstuderConfiguration.SmtpServer,
                            EstuderConfiguration.SmtpPort,
                            EstuderConfiguration.SmtpLogin,
                            EstuderConfiguration.SmtpPass,
                            TemplateInfo.EmailSender,
                            TemplateInfo.DisplayName,
                            RecipientsList,
                            TemplateInfo.Subject,
                            TemplateInfo.Body,
                            False, True, Nothing, EstuderConfiguration.SmtpSSL)

                Return True

            Catch ex As Exception
                Throw New Exception(String.Format("NotificarAdministrador: {0}", ex.Message))
            End Try

        End Function

        '@NombreEmpresa
        '@FechaCompleta
        '@HoraCompleta
        '@AdmProv
        '@TextoComentario

        Public Function NotificarRespuestaAProveedorPlantilla(CancelacionInfo As CLS_FacturasCancelacion_Info, IsDecline As Boolean, Comments As String) As Boolean

            ' The designed variant fills the Plantilla templates with company name, date, time, a
            ' one-row table and the comments. Its address rules match
            ' NotificarRespuestaAProveedor.
            Try
                Dim Body As String = ""
                Dim Titulo As String = ""
                Dim Subtitulo As String = ""
                Dim Footer As String = ""
                ' The greeting placeholder becomes Proveedor in this mail.
                Dim AdmProv As Object = "Proveedor"

                If CancelacionInfo Is Nothing Then
                    Throw New Exception("No se ha recibido el resultado de la ejecución del proceso.")
                End If

                Dim ConfigDAO As New CLS_CONFIG99
                Dim EstuderConfiguration As CLS_EstuderConfigurationInfo = ConfigDAO.GetConfig()

                If EstuderConfiguration Is Nothing Then
                    Throw New Exception("No se ha cargado correctamente la configuración del sistema. Verifique su configuración [F5].")
                End If

                If String.IsNullOrWhiteSpace(EstuderConfiguration.SmtpServer) OrElse
                    EstuderConfiguration.SmtpPort <= 0 OrElse
                    String.IsNullOrWhiteSpace(EstuderConfiguration.SmtpLogin) OrElse
                    String.IsNullOrWhiteSpace(EstuderConfiguration.SmtpPass) Then
                    Throw New Exception("No se ha configurado correctamente el protocolo para el envío de correos (SMTP). Verifique su configuración [F5].")
                End If

                Dim RecipientsList As New List(Of String)
                Dim RecipientMail() As String = CancelacionInfo.EmailEmisor.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                For Each email In RecipientMail
                    If Not String.IsNullOrWhiteSpace(email) AndAlso
                        CLS_Email.IsValidEmailAddress(email) Then
                        RecipientsList.Add(email)
                    End If
                Next

                If RecipientsList.Count <= 0 Then
                    Throw New Exception("No se ha recibido el correo del proveedor.")
                End If

                Dim BDLBook As New CLS_EmailTemplate
                ' These literals equal PlantillaDeCorreoConDiseñoRechazo and
                ' PlantillaDeCorreoConDiseñoAceptacion, the designed templates that
                ' VerifyMailTemplate creates.
                Dim TemplateInfo As CLS_EmailTemplateInfo =
                    BDLBook.GetEmailTemplate(If(IsDecline,
                    "PlantillaDeRechazoDeCancelaciones",
                    "PlantillaDeAceptacionDeCancelaciones"))

                If TemplateInfo Is Nothing Then
                    Throw New Exception(String.Format("No se encontró la plantilla de correo: {0}",
                    If(IsDecline,
                    CLS_CancelacionCFDI.EmailTemplateNames.RechazarCancelacionDeProveedor,
                    CLS_CancelacionCFDI.EmailTemplateNames.AceptarCancelacionDeProveedor)))
                End If

                Dim CompaniaBAL As New CLS_CompaniaBAL

                ' GetCompaniaInfo's result is read without a check. A missing company throws, and
                ' the mail is not sent.
                TemplateInfo.Body = TemplateInfo.Body.Replace("@NombreEmpresa", CompaniaBAL.GetCompaniaInfo().RazonSocial)
                TemplateInfo.Body = TemplateInfo.Body.Replace("@FechaCompleta", FormatDateTime(DateTime.Now, DateFormat.LongDate))
                TemplateInfo.Body = TemplateInfo.Body.Replace("@AdmProv", AdmProv)
                TemplateInfo.Body = TemplateInfo.Body.Replace("@HoraCompleta", DateTime.Now.ToLongTimeString())
                ' The one-row table comes from GetPlantillaCancelacion, so its rules for Nothing
                ' values and dates apply to this mail.
                TemplateInfo.Body = TemplateInfo.Body.Replace("@Tabla", GetPlantillaCancelacion(CancelacionInfo))
                TemplateInfo.Body = TemplateInfo.Body.Replace("@TextoComentario", Comments)

                CLS_Email.SendEmailMessage(EstuderConfiguration.SmtpServer,
                            EstuderConfiguration.SmtpPort,
                            EstuderConfiguration.SmtpLogin,
                            EstuderConfiguration.SmtpPass,
                            TemplateInfo.EmailSender,
                            TemplateInfo.DisplayName,
                            RecipientsList,
                            TemplateInfo.Subject,
                            TemplateInfo.Body,
                            False, True, Nothing, EstuderConfiguration.SmtpSSL)

                Return True

            Catch ex As Exception
                Throw New Exception(String.Format("NotificarAdministrador: {0}", ex.Message))
            End Try

        End Function

#End Region

#Region "Verify"

        Public Shared Sub VerifyMailTemplate()

            ' Creates each cancellation template only when it is missing. An existing template is
            ' never overwritten, so new defaults here only reach databases that lack the template.
            ' Placeholders such as @UUID and @Tabla must match the Replace calls in the Notificar
            ' methods.
            Try

                Dim BDLBook As New CLS_EmailTemplate
                ' Each template is looked up and created on its own. An exception from any Save
                ' stops the method, and the templates after it are left for the next call.
                Dim TemplateInfo As CLS_EmailTemplateInfo = BDLBook.GetEmailTemplate(CLS_CancelacionCFDI.EmailTemplateNames.ConsultaCancelacionFacturas)

                If TemplateInfo Is Nothing Then

                    TemplateInfo = New CLS_EmailTemplateInfo
                    With TemplateInfo
                        .Name = CLS_CancelacionCFDI.EmailTemplateNames.ConsultaCancelacionFacturas
                        .EmailSender = "avisos@correo.example"
                        .DisplayName = "DALVATIX"
                        .Subject = "Consulta Cancelación Facturas"
                        .Body = "<P><FONT face=Arial>El proceso autómatico para consultar los comprobantes que " &
                                "están en proceso de cancelación se ha ejecutado. El resultado lo puede ver en el archivo " &
                                "adjunto.</FONT></P>"
                    End With

                    BDLBook.Save(TemplateInfo)

                End If

                ' The default body of this template contains no placeholders.
                TemplateInfo = BDLBook.GetEmailTemplate(CLS_CancelacionCFDI.EmailTemplateNames.SolicitudCancelacionFacturas)

                If TemplateInfo Is Nothing Then

                    TemplateInfo = New CLS_EmailTemplateInfo
                    With TemplateInfo
                        .Name = CLS_CancelacionCFDI.EmailTemplateNames.SolicitudCancelacionFacturas
                        .EmailSender = "avisos@correo.example"
                        .DisplayName = "Cancelación de factura"
                        .Subject = "Solicitud de cancelación"
                        .Body = "<FONT face=Arial>" &
                                "  <P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>Estimado cliente:</SPAN><?xml:namespace prefix = ""o"" ns = ""urn:schemas-microsoft-com:office:office"" /><o:p></o:p></P>" &
                                "  <P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>Se le notifica que la factura que se&nbsp;incluye en este correo se encuentra en proceso de cancelación, por lo que se requiere su pronta respuesta.</SPAN></P>" &
                                "  <P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>Favor de revisar su buzón tributario para proceder a tomar una acción sobre esta petición.</SPAN></FONT></P>"
                    End With

                    BDLBook.Save(TemplateInfo)

                End If

                TemplateInfo = BDLBook.GetEmailTemplate(CLS_CancelacionCFDI.EmailTemplateNames.AceptarCancelacionDeProveedor)

                If TemplateInfo Is Nothing Then

                    TemplateInfo = New CLS_EmailTemplateInfo
                    With TemplateInfo
                        .Name = CLS_CancelacionCFDI.EmailTemplateNames.AceptarCancelacionDeProveedor
                        .EmailSender = "avisos@correo.example"
                        .DisplayName = "Cancelación Acepatada"
                        ' The subject carries @RFCRECEPTOR, which NotificarRespuestaAProveedor
                        ' replaces with the request's receptor RFC.
                        .Subject = "Aceptación de Cancelación de Factura [@RFCRECEPTOR]"
                        Dim Temp As String = "<FONT face=Arial>" &
                                "  <P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>Estimado proveedor:</SPAN><?xml:namespace prefix = ""o"" ns = ""urn:schemas-microsoft-com:office:office"" /><o:p></o:p></P>" &
                                "  <P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>Se le notifica que ya fue ACEPTADA la cancelación de la factura que se incluye en este correo.</SPAN></P>"
                        ' Each of these lines holds one placeholder that
                        ' NotificarRespuestaAProveedor replaces by exact, case-sensitive text. The
                        ' uppercase spelling must therefore stay as written.
                        Temp &= "<P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>Folio Fiscal:    @UUID          </SPAN></P>"
                        Temp &= "<P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>RFC Emisor:      @RFCEMISOR     </SPAN></P>"
                        Temp &= "<P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>RFC Receptor:    @RFCRECEPTOR   </SPAN></P>"
                        Temp &= "<P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>Fecha Emisión:   @FECHAEMISION  </SPAN></P>"
                        Temp &= "<P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>Total:           @TOTAL         </SPAN></P>"
                        Temp &= "<P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>Fecha Aceptación:@FECHACANCELACION    </SPAN></P>"
                        Temp &= "<P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>Comentarios:     @COMENTARIOS    </SPAN></P>"
                        Temp &= "<BR><BR><P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>Puede revisar su buzón tributario para confirmar esta información.</SPAN></FONT></P>"
                        .Body = Temp
                    End With

                    BDLBook.Save(TemplateInfo)

                End If

                TemplateInfo = BDLBook.GetEmailTemplate(CLS_CancelacionCFDI.EmailTemplateNames.RechazarCancelacionDeProveedor)

                If TemplateInfo Is Nothing Then

                    TemplateInfo = New CLS_EmailTemplateInfo
                    With TemplateInfo
                        .Name = CLS_CancelacionCFDI.EmailTemplateNames.RechazarCancelacionDeProveedor
                        .EmailSender = "avisos@correo.example"
                        .DisplayName = "Cancelación Rechazada"
                        ' The rejection subject uses the same @RFCRECEPTOR placeholder as the
                        ' acceptance subject, and its body the same field placeholders.
                        .Subject = "Rechazo de Cancelación de Factura [@RFCRECEPTOR]"
                        Dim Temp As String = "<FONT face=Arial>" &
                                "  <P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>Estimado proveedor:</SPAN><?xml:namespace prefix = ""o"" ns = ""urn:schemas-microsoft-com:office:office"" /><o:p></o:p></P>" &
                                "  <P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>Se le notifica que fue RECHAZADA la cancelación de la factura que se incluye en este correo.</SPAN></P> "
                        Temp &= "<P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>Folio Fiscal:    @UUID          </SPAN></P>"
                        Temp &= "<P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>RFC Emisor:      @RFCEMISOR     </SPAN></P>"
                        Temp &= "<P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>RFC Receptor:    @RFCRECEPTOR   </SPAN></P>"
                        Temp &= "<P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>Fecha Emisión:   @FECHAEMISION  </SPAN></P>"
                        Temp &= "<P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>Total:           @TOTAL         </SPAN></P>"
                        Temp &= "<P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>Fecha Rechazo:   @FECHACANCELACION    </SPAN></P>"
                        Temp &= "<P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>Comentarios:     @COMENTARIOS    </SPAN></P>"
                        Temp &= "<BR><BR><P><SPAN style='FONT-FAMILY: ""Arial"",sans-serif'>Puede revisar su buzón tributario para confirmar esta información.</SPAN></FONT></P>"
                        .Body = Temp
                    End With

                    BDLBook.Save(TemplateInfo)

                End If

                TemplateInfo = BDLBook.GetEmailTemplate(CLS_CancelacionCFDI.EmailTemplateNames.PlantillaDeCorreoConDiseñoConsulta)

                If TemplateInfo Is Nothing Then

                    TemplateInfo = New CLS_EmailTemplateInfo
                    With TemplateInfo
                        .Name = CLS_CancelacionCFDI.EmailTemplateNames.PlantillaDeCorreoConDiseñoConsulta
                        .EmailSender = "avisos@correo.example"
                        .DisplayName = "DALVATIX"
                        .Subject = "Consulta Cancelación Facturas"
                        ' The designed summary body holds @NombreEmpresa, @FechaCompleta,
                        ' @HoraCompleta, @AdmProv, @MSJSolicitudesCancelacion and @Tabla.
                        ' NotificarResumenCancelacionAdministrador fills all of them.
                        Dim Temp As String = vbCrLf &
                            "                            <FONT face=Arial> " & vbCrLf &
                            "                            <BR> " & vbCrLf &
                            "                            <div style='background-color:#2D3E6E; color: white; font-weight: bold; font-size:34px;text-align:center'>@NombreEmpresa </div>" & vbCrLf &
                            "                            <body marginheight=""50"" marginwidth=""100"">" & vbCrLf &
                            " " & vbTab & "                        <br><br><br>" & vbCrLf &
                            " " & vbTab & "                        <p  style='text-align:right;font-size:18px;'> @FechaCompleta  @HoraCompleta </p>" & vbCrLf &
                            " " & vbTab & "                        <br><br><br>" & vbCrLf &
                            " " & vbTab & "                        <p style='text-align:left;font-size:18px'>Estimado @AdmProv, </p> " & vbTab & "                         " & vbCrLf &
                            " " & vbTab & "                        <p  style='text-align:left;font-size:18px'>@MSJSolicitudesCancelacion </p> " & vbTab & vbCrLf &
                            "                            <p  style='text-align:left;font-size:18px'>Resumen de Solicitudes de Cancelación: </p>                           " & vbCrLf &
                            "                            @Tabla" & vbCrLf &
                            " " & vbTab & "                        <br>                          " & vbCrLf &
                            "                            <p  style='text-align:left;font-size:18px'>Puede revisar su buzón Tributario para confirmar esta información</p>" & vbCrLf &
                            "                            </body>"
                        .Body = Temp
                    End With

                    BDLBook.Save(TemplateInfo)
                End If

                TemplateInfo = BDLBook.GetEmailTemplate(CLS_CancelacionCFDI.EmailTemplateNames.PlantillaDeCorreoConDiseñoAceptacion)

                If TemplateInfo Is Nothing Then

                    TemplateInfo = New CLS_EmailTemplateInfo
                    With TemplateInfo

                        .Name = CLS_CancelacionCFDI.EmailTemplateNames.PlantillaDeCorreoConDiseñoAceptacion
                        .EmailSender = "avisos@correo.example"
                        .DisplayName = "DALVATIX"
                        .Subject = "Aceptacion Cancelación Facturas"
                        ' The designed acceptance body holds the same header placeholders plus
                        ' @Tabla and @TextoComentario, which NotificarRespuestaAProveedorPlantilla
                        ' fills. It has no @MSJSolicitudesCancelacion.
                        Dim Temp As String = vbCrLf &
                            "                            <FONT face=Arial> " & vbCrLf &
                            "                            <div style='background-color:#2D3E6E; color: white; font-weight: bold; font-size:34px;text-align:center'>@NombreEmpresa </div>" & vbCrLf &
                            "                            <body marginheight=""50"" marginwidth=""100"">" & vbCrLf &
                            " " & vbTab & "                        <br><br><br>" & vbCrLf &
                            " " & vbTab & "                        <p  style='text-align:right;font-size:18px;'> @FechaCompleta  @HoraCompleta </p>" & vbCrLf &
                            " " & vbTab & "                        <br><br><br>" & vbCrLf &
                            " " & vbTab & "                        <p style='text-align:left;font-size:18px'>Estimado @AdmProv, </p>" & vbCrLf &
                            " " & vbTab & "                         " & vbCrLf &
                            " " & vbTab & "                        <p  style='text-align:left;font-size:18px'>Se le notifica que fue ACEPTADA la cancelación de la factura que se incluye en este correo. <br> </p>" & vbCrLf &
                            "                                        " & vbCrLf &
                            "                            @Tabla" & vbCrLf &
                            " " & vbTab & "                        <br>" & vbCrLf &
                            "                            <div style='background-color:#FAF0A0;  font-weight: bold; font-size: 18px; border: 1px solid #E8C424 ; border-radius: 0px;text-align:left; font-family:sans-serif'>Comentarios:@TextoComentario </div>" & vbCrLf &
                            "                            <p  style='text-align:left;font-size:18px'>Puede revisar su buzón Tributario para confirmar esta información</p>" & vbCrLf &
                            "                            </body>"

                        .Body = Temp

                    End With

                    BDLBook.Save(TemplateInfo)
                End If

                TemplateInfo = BDLBook.GetEmailTemplate(CLS_CancelacionCFDI.EmailTemplateNames.PlantillaDeCorreoConDiseñoRechazo)

                If TemplateInfo Is Nothing Then

                    TemplateInfo = New CLS_EmailTemplateInfo

                    With TemplateInfo

                        .Name = CLS_CancelacionCFDI.EmailTemplateNames.PlantillaDeCorreoConDiseñoRechazo
                        .EmailSender = "avisos@correo.example"
                        .DisplayName = "DALVATIX"
                        .Subject = "Rechazo Cancelación Facturas"
                        ' The rejection body has the same placeholders as the acceptance body.
                        ' Only the notice sentence and the subject differ.
                        Dim Temp As String = vbCrLf &
                            "                            <FONT face=Arial> " & vbCrLf &
                            "                            <div style='background-color:#2D3E6E; color: white; font-weight: bold; font-size:34px;text-align:center'>@NombreEmpresa </div>" & vbCrLf &
                            "                            <body marginheight=""50"" marginwidth=""100"">" & vbCrLf &
                            " " & vbTab & "                        <br><br><br>" & vbCrLf &
                            " " & vbTab & "                        <p  style='text-align:right;font-size:18px;'> @FechaCompleta  @HoraCompleta </p>" & vbCrLf &
                            " " & vbTab & "                        <br><br><br>" & vbCrLf &
                            " " & vbTab & "                        <p style='text-align:left;font-size:18px'>Estimado @AdmProv, </p>" & vbCrLf &
                            " " & vbTab & "                         " & vbCrLf &
                            " " & vbTab & "                        <p  style='text-align:left;font-size:18px'>Se le notifica que fue RECHAZADA la cancelación de la factura que se incluye en este correo. <br>  </p>" & vbCrLf &
                            " " & vbTab & "                            " & vbCrLf &
                            "                            @Tabla" & vbCrLf &
                            " " & vbTab & "                        <br>" & vbCrLf &
                            "                            <div style='background-color:#FAF0A0;  font-weight: bold; font-size: 18px; border: 1px solid #E8C424 ; border-radius: 0px;text-align:left; font-family:sans-serif'>Comentarios:@TextoComentario </div>" & vbCrLf &
                            "                            <p  style='text-align:left;font-size:18px'>Puede revisar su buzón Tributario para confirmar esta información</p>" & vbCrLf &
                            "                            </body>"

                        .Body = Temp


                    End With


                    BDLBook.Save(TemplateInfo)
                End If


            Catch ex As Exception
                Throw New Exception(String.Format("VerifyMailTemplate: {0}", ex.Message))
            End Try

        End Sub


        Public Shared Function VerifySeriesCancelacionEmitidas() As Boolean

            ' Creates the CANC and CONS series for issued comprobantes when their books are
            ' missing. They are inactive, use folios 1 to 1000000, and are tied to the first
            ' issued comprobante type found. When the book exists, only its fields are checked.
            ' Nothing is created when no issued type exists. There is no Return statement, so the
            ' result is always False, and a failure shows only as an exception.
            Try
                ' FindBy receives an info object with only CFDDirection set, which serves as the
                ' filter for issued types.
                Dim TipoComprobanteInfo As New CLS_TipoComprobanteInfo With {
                    .CFDDirection = CLS_ComprobanteInfo.eCFDDirection.FacturasEmitidas
                }

                Dim TipoComprobanteDAO As New CLS_TipoComprobanteDAO
                Dim TipoComprobanteInfoList As List(Of CLS_TipoComprobanteInfo) =
                    TipoComprobanteDAO.FindBy(TipoComprobanteInfo)


                If (Not (TipoComprobanteInfoList) Is Nothing AndAlso
                  (TipoComprobanteInfoList.Count > 0)) Then
                    'cancelacion
                    TipoComprobanteInfo = TipoComprobanteInfoList(0)

                    ' ApprovalYear is the year in which the serie is created, and OperationType is
                    ' the chosen type's Id cast to TypeCFD.
                    Dim SerieInfo As New CLS_SerieInfo With
                    {
                        .Rfc = String.Empty,
                        .Serie = "CANC",
                        .ApprovalNumber = 1234,
                        .ApprovalYear = Now.Year,
                        .FirstFolio = 1,
                        .LastFolio = 1000000,
                        .SerialKey = "ABCD",
                        .Active = False,
                        .OperationType = CType(TipoComprobanteInfo.Id, TypeCFD)
                    }

                    Dim FolioInfo As New CLS_FoliosInfo With
                    {
                        .ApprovalNumber = SerieInfo.ApprovalNumber,
                        .ApprovalYear = SerieInfo.ApprovalYear,
                        .FirstFolio = SerieInfo.FirstFolio,
                        .LastFolio = SerieInfo.LastFolio,
                        .SerialKey = "ABCD"
                    }

                    ' The single folio range copies the serie's approval data, folio limits and
                    ' key.
                    SerieInfo.Folios.Add(FolioInfo)

                    ' Example: serie CANC gives the book name eFact_SCANC09.
                    Dim BookName As String = String.Format("eFact_S{0}09", SerieInfo.Serie)
                    Dim BookBAL = New CLS_Book()

                    ' An id of zero or below means no book exists yet for the serie, so the serie
                    ' is created.
                    Dim BookId = BookBAL.GetId(BookName)

                    If BookId <= 0 Then

                        Dim SerieBAL = New CLS_SerieBAL
                        SerieBAL.Save(SerieInfo, True)

                    Else

                        Dim OperacionDAO = New CLS_OperacionDAO
                        OperacionDAO.CheckFields(BookName)

                    End If

                End If

                ' The second block repeats the same FindBy query, so both series get the same
                ' type.
                TipoComprobanteInfo = New CLS_TipoComprobanteInfo With {
                    .CFDDirection = CLS_ComprobanteInfo.eCFDDirection.FacturasEmitidas
                }
                TipoComprobanteInfoList = TipoComprobanteDAO.FindBy(TipoComprobanteInfo)

                If (Not (TipoComprobanteInfoList) Is Nothing AndAlso
                  (TipoComprobanteInfoList.Count > 0)) Then
                    'consulta de cancelacion
                    TipoComprobanteInfo = TipoComprobanteInfoList(0)

                    Dim SerieInfo As New CLS_SerieInfo With
                    {
                        .Rfc = String.Empty,
                        .Serie = "CONS",
                        .ApprovalNumber = 1234,
                        .ApprovalYear = Now.Year,
                        .FirstFolio = 1,
                        .LastFolio = 1000000,
                        .SerialKey = "ABCD",
                        .Active = False,
                        .OperationType = CType(TipoComprobanteInfo.Id, TypeCFD)
                    }

                    Dim FolioInfo As New CLS_FoliosInfo With
                    {
                        .ApprovalNumber = SerieInfo.ApprovalNumber,
                        .ApprovalYear = SerieInfo.ApprovalYear,
                        .FirstFolio = SerieInfo.FirstFolio,
                        .LastFolio = SerieInfo.LastFolio,
                        .SerialKey = "ABCD"
                    }

                    SerieInfo.Folios.Add(FolioInfo)

                    ' With serie CONS this gives eFact_SCONS09.
                    Dim BookName As String = String.Format("eFact_S{0}09", SerieInfo.Serie)
                    Dim BookBAL = New CLS_Book()

                    Dim BookId = BookBAL.GetId(BookName)

                    If BookId <= 0 Then

                        Dim SerieBAL = New CLS_SerieBAL
                        SerieBAL.Save(SerieInfo, True)

                    Else

                        Dim OperacionDAO = New CLS_OperacionDAO
                        OperacionDAO.CheckFields(BookName)

                    End If

                End If

            Catch ex As Exception
                Throw New Exception(String.Format("VerifySeriesCancelacionEmitidas: {0}", ex.Message))
            End Try

        End Function

        Public Shared Function VerifySeriesCancelacionRecibidas() As Boolean

            ' Same as VerifySeriesCancelacionEmitidas, for received comprobantes with the CANCREC
            ' and CONSREC series. The result is likewise always False.
            Try

                ' FindBy filters on the received direction. Without any received comprobante type,
                ' neither series is created.
                Dim TipoComprobanteInfo As New CLS_TipoComprobanteInfo With {
                    .CFDDirection = CLS_ComprobanteInfo.eCFDDirection.FacturasRecibidas
                }

                Dim TipoComprobanteDAO As New CLS_TipoComprobanteDAO
                Dim TipoComprobanteInfoList As List(Of CLS_TipoComprobanteInfo) =
                    TipoComprobanteDAO.FindBy(TipoComprobanteInfo)


                If (Not (TipoComprobanteInfoList) Is Nothing AndAlso
                  (TipoComprobanteInfoList.Count > 0)) Then
                    'cancelacion
                    TipoComprobanteInfo = TipoComprobanteInfoList(0)

                    Dim SerieInfo As New CLS_SerieInfo With
                    {
                        .Rfc = String.Empty,
                        .Serie = "CANCREC",
                        .ApprovalNumber = 1234,
                        .ApprovalYear = Now.Year,
                        .FirstFolio = 1,
                        .LastFolio = 1000000,
                        .SerialKey = "ABCD",
                        .Active = False,
                        .OperationType = CType(TipoComprobanteInfo.Id, TypeCFD)
                    }

                    Dim FolioInfo As New CLS_FoliosInfo With
                    {
                        .ApprovalNumber = SerieInfo.ApprovalNumber,
                        .ApprovalYear = SerieInfo.ApprovalYear,
                        .FirstFolio = SerieInfo.FirstFolio,
                        .LastFolio = SerieInfo.LastFolio,
                        .SerialKey = "ABCD"
                    }

                    SerieInfo.Folios.Add(FolioInfo)

                    ' With serie CANCREC this gives eFact_SCANCREC09.
                    Dim BookName As String = String.Format("eFact_S{0}09", SerieInfo.Serie)
                    Dim BookBAL = New CLS_Book()

                    Dim BookId = BookBAL.GetId(BookName)

                    If BookId <= 0 Then

                        Dim SerieBAL = New CLS_SerieBAL
                        SerieBAL.Save(SerieInfo, True)

                    Else

                        Dim OperacionDAO = New CLS_OperacionDAO
                        OperacionDAO.CheckFields(BookName)

                    End If

                End If

                TipoComprobanteInfo = New CLS_TipoComprobanteInfo With {
                    .CFDDirection = CLS_ComprobanteInfo.eCFDDirection.FacturasRecibidas
                }
                ' As in the issued case, the query is repeated, and CONSREC is tied to the same
                ' first received type.
                TipoComprobanteInfoList = TipoComprobanteDAO.FindBy(TipoComprobanteInfo)

                If (Not (TipoComprobanteInfoList) Is Nothing AndAlso
                  (TipoComprobanteInfoList.Count > 0)) Then
                    'consulta de cancelacion
                    TipoComprobanteInfo = TipoComprobanteInfoList(0)

                    Dim SerieInfo As New CLS_SerieInfo With
                    {
                        .Rfc = String.Empty,
                        .Serie = "CONSREC",
                        .ApprovalNumber = 1234,
                        .ApprovalYear = Now.Year,
                        .FirstFolio = 1,
                        .LastFolio = 1000000,
                        .SerialKey = "ABCD",
                        .Active = False,
                        .OperationType = CType(TipoComprobanteInfo.Id, TypeCFD)
                    }

                    Dim FolioInfo As New CLS_FoliosInfo With
                    {
                        .ApprovalNumber = SerieInfo.ApprovalNumber,
                        .ApprovalYear = SerieInfo.ApprovalYear,
                        .FirstFolio = SerieInfo.FirstFolio,
                        .LastFolio = SerieInfo.LastFolio,
                        .SerialKey = "ABCD"
                    }

                    SerieInfo.Folios.Add(FolioInfo)

                    ' With serie CONSREC this gives eFact_SCONSREC09.
                    Dim BookName As String = String.Format("eFact_S{0}09", SerieInfo.Serie)
                    Dim BookBAL = New CLS_Book()

                    Dim BookId = BookBAL.GetId(BookName)

                    If BookId <= 0 Then

                        Dim SerieBAL = New CLS_SerieBAL
                        SerieBAL.Save(SerieInfo, True)

                    Else

                        Dim OperacionDAO = New CLS_OperacionDAO
                        OperacionDAO.CheckFields(BookName)

                    End If

                End If

            Catch ex As Exception
                Throw New Exception(String.Format("VerifySeriesCancelacionRecibidas: {0}", ex.Message))
            End Try

        End Function

#End Region

    End Class 'CLS_CancelacionCFDI

End Namespace 'LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer
