' Business-layer operations on comprobantes (fiscal invoices), most of which pass their arguments
' straight to m_ComprobanteDAO and return its result. Some members catch a DAO exception and
' rethrow a new Exception whose message is the method name followed by the original message; the
' others let DAO exceptions pass through unchanged. GetCfdiStatus is the one member that does not
' use the DAO. It is Shared and queries the public CFDI status SOAP service, then maps the first
' ConsultaResult row into a CLS_CfdiStatusInfo.
Imports LORVAVEX.PROCNASA.BusinessLayer.CLS_WebService
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataAccessLayer

Namespace BusinessLayer
    Partial Public Class CLS_ComprobanteBAL

        ''' <summary>
        ''' The search method and both filter arrays go to the DAO unchanged, so how they are
        ''' interpreted is decided there.
        ''' </summary>
        Public Function GetPagoFacturasPUE(MetodoBusqueda As Integer, dt As DataTable, dt2 As DataTable, Buq_AnioxMes() As String, Buq_User_Fechas() As String) As DataTable
            Return m_ComprobanteDAO.GetPagoFacturasPUE(MetodoBusqueda, dt, dt2, Buq_AnioxMes, Buq_User_Fechas)
        End Function

        Public Function RemoverSeriePago(dt As DataTable, dtPagos As DataTable) As DataTable
            Return m_ComprobanteDAO.RemoverSeriePago(dt, dtPagos)
        End Function
        Public Function GetComprobante2(UUID As String, BookId As Integer) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobante2(UUID, BookId)
        End Function
        Public Function GetComprobanteByNum_DocFecha(Num_Doc As String, FechaAlta As Date) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobanteByNum_DocFecha(Num_Doc, FechaAlta)
        End Function

        ''' <summary>
        ''' Only the DAO's message survives the rethrow; the new exception does not set
        ''' InnerException, so the original type and stack trace are lost to callers.
        ''' </summary>
        Public Function FolioRepetidoMensual(FolioNumber As String, Fecha As Date) As Boolean
            ' The False default is only returned when the DAO call succeeds; on failure the method
            ' throws instead.
            Dim res As Boolean = False
            Try
                res = m_ComprobanteDAO.FolioRepetidoBMensual(FolioNumber, Fecha)
            Catch ex As Exception
                Throw New Exception(String.Format("FolioRepetidoMensual: {0}", ex.Message))
            End Try
            Return res
        End Function

        ''' <summary>
        ''' Same wrapping as FolioRepetidoMensual, with a "UniqueUUIDBMes: " message prefix.
        ''' </summary>
        Public Function UniqueUUIDBMes(UUID As String, Fecha As Date) As Boolean
            Dim res As Boolean = False
            Try
                res = m_ComprobanteDAO.UniqueUUIDBMes(UUID, Fecha)
            Catch ex As Exception
                Throw New Exception(String.Format("UniqueUUIDBMes: {0}", ex.Message))
            End Try
            Return res
        End Function

        Public Function ValidFolioSerie(FolioSerie As String) As DataTable
            ' Nothing comes back only if the DAO itself returns Nothing, because a DAO failure is
            ' rethrown rather than swallowed.
            Dim res As DataTable = Nothing
            Try
                res = m_ComprobanteDAO.ValidFolioSerie(FolioSerie)
            Catch ex As Exception
                Throw New Exception(String.Format("ValidFolioSerie: {0}", ex.Message))
            End Try
            Return res
        End Function

        ''' <summary>
        ''' Unlike the wrapped checks, a DAO exception here reaches the caller with its original
        ''' type.
        ''' </summary>
        Public Function ValidarOC(OrdenCompra As String, BookName As String) As Integer
            Return m_ComprobanteDAO.ValidarOC(OrdenCompra, BookName)
        End Function

        Public Function UniqueUUIDSerie(UUID As String, TabEnc As String) As Boolean
            Dim res As Boolean = False
            Try
                res = m_ComprobanteDAO.UniqueUUIDSerie(UUID, TabEnc)
            Catch ex As Exception
                Throw New Exception(String.Format("UniqueUUIDSerie: {0}", ex.Message))
            End Try
            Return res
        End Function

        ''' <summary>
        ''' This uses no instance state. The Throw for service-reported errors sits inside the Try,
        ''' so it is caught and rewrapped, giving messages such as "GetCfdiStatus: &lt;Status&gt;.
        ''' &lt;Message&gt;".
        ''' </summary>
        Public Shared Function GetCfdiStatus(RfcEmisor As String, RfcReceptor As String, Total As Double, UUID As String) As CLS_CfdiStatusInfo
            Try
                Dim SoapClient As New SOAP("https://consultaqr.facturaelectronica.sat.gob.mx/ConsultaCFDIService.svc?wsdl")
                Dim Request As New SOAP.WsRequestInfo
                With Request
                    .SoapAction = "http://tempuri.org/IConsultaCFDIService/Consulta"
                    .MethodName = "Consulta"
                    .Params = New Dictionary(Of String, String)
                    ' The expression carries re, rr, tt and id, wrapped in CDATA. Total is
                    ' formatted with the current culture, so 1160.5 becomes "1160.5" or "1160,5"
                    ' depending on the culture. A Nothing RFC or UUID makes Trim throw, and that
                    ' exception is wrapped as well.
                    .Params.Add("expresionImpresa",
                        String.Format("<![CDATA[?re={0}&rr={1}&tt={2}&id={3}]]>",
                            RfcEmisor.Trim(), RfcReceptor.Trim(), Total, UUID.Trim()))
                End With

                Dim Response As SOAP.WsResponseInfo = SoapClient.Invoke(Request)

                If Response IsNot Nothing AndAlso Response.ResponseExceptionInfo IsNot Nothing Then
                    Throw New Exception(String.Format("{0}. {1}", Response.ResponseExceptionInfo.Status, Response.ResponseExceptionInfo.Message))
                End If

                ' This is checked after ResponseExceptionInfo, so an empty response returns
                ' Nothing only when no exception info is present.
                If Response Is Nothing OrElse String.IsNullOrWhiteSpace(Response.ResponseString) Then
                    Return Nothing
                End If

                ' ReadXml infers the table layout from the response XML, so a ConsultaResult
                ' element becomes a table whose columns are its child elements.
                Using ValidationResult As New DataSet
                    Using StringReader As New IO.StringReader(Response.ResponseString)
                        ValidationResult.ReadXml(StringReader)
                    End Using

                    Const DataTableName As String = "ConsultaResult"

                    If ValidationResult IsNot Nothing AndAlso ValidationResult.Tables.Contains(DataTableName) Then
                        Dim ResultTable As DataTable = ValidationResult.Tables(DataTableName)
                        ' Only the first row is used. A missing column or a DBNull value makes
                        ' indexing or CStr throw, and the outer Catch wraps that exception.
                        If ResultTable.Rows.Count > 0 Then
                            Return New CLS_CfdiStatusInfo() With {
                                .RfcEmisor = RfcEmisor,
                                .RfcReceptor = RfcReceptor,
                                .Total = CStr(Total),
                                .UUID = UUID,
                                .CodigoEstatus = CStr(ResultTable.Rows(0)("CodigoEstatus")),
                                .EsCancelable = CStr(ResultTable.Rows(0)("EsCancelable")),
                                .Estado = CStr(ResultTable.Rows(0)("Estado")),
                                .EstatusCancelacion = CStr(ResultTable.Rows(0)("EstatusCancelacion"))
                            }
                        End If
                    End If
                End Using

                ' This line is reached when the XML holds no ConsultaResult table or that table
                ' has no rows.
                Return Nothing
            Catch ex As Exception
                Throw New Exception(String.Format("GetCfdiStatus: {0}", ex.Message))
            End Try
        End Function

        Public Function GetComprobantesEmitidos33ConPagos(ClientRFC As String, EbookDataBase As String) As DataSet
            Return m_ComprobanteDAO.GetComprobantesEmitidos33ConPagos(ClientRFC, EbookDataBase)
        End Function
        Public Function GetComprobantesDocumentRelation(RFC As String, UUID As String, FolioNumber As Decimal, Serie As String) As DataSet
            ' CInt rounds to the nearest even integer on .5, so 12.5 becomes 12 and 13.5 becomes
            ' 14. A value outside the Int32 range throws OverflowException.
            Return m_ComprobanteDAO.GetComprobantesDocumentRelation(RFC, UUID, CInt(FolioNumber), Serie)
        End Function
        ''' <summary>
        ''' The client RFC and e-book database name are passed to the DAO unchanged, with no
        ''' wrapping of its exceptions.
        ''' </summary>
        Public Function GetComprobantesEmitidosCliente(ClientRFC As String, EbookDataBase As String) As DataTable
            Return m_ComprobanteDAO.GetComprobantesEmitidosCliente(ClientRFC, EbookDataBase)
        End Function
    End Class
End Namespace
