' Issues or cancels fiscal documents against an invoice that was already issued, driven by the
' sign of OperationInfo.ExtraNumerico8. The method resolves the operation's series to its book and
' reads the header row whose num_doc equals the absolute value of ExtraNumerico8. It then
' branches. A negative value cancels that invoice's CFDI through GetComprobante and CancelaCFDI.
' Zero or a positive value builds a credit note in the series named "NC" plus the original series,
' saves it as a new operation, generates its CFD and passes it to PrintAndSendByMail. Any failure
' is rethrown as one wrapped exception.
Option Strict Off
Imports LORVAVEX.MinetraLogic
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.DataAccess.SqlHelper
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects.Interfaces
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.CLS_ComprobanteBAL
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace BusinessLayer
    Partial Public Class CLS_ComprobanteBAL


        ''' <summary>
        ''' Genera una nota de credito para invalidar una factura ya emitida
        ''' </summary>
        Public Sub GeneraNotaCredito(OperationInfo As CLS_OperacionInfo, Print As Boolean, HamptomOnQConfigInfo As CLS_HamptonOnQInfo)
            Try
                Dim lcsOperacionesBAL As New CLS_OperacionBAL
                Dim lcsSerieBAL As New CLS_SerieBAL
                Dim lcsSerieInfo As New CLS_SerieInfo
                Dim lcsTipoComprobanteBal As New CLS_TipoComprobanteBAL
                Dim lcsTipoComprobanteInfo As New CLS_TipoComprobanteInfo
                Dim lcsBAL As New CLS_Book
                Dim lcsBookInfo As New CLS_BookInfo
                Dim Docs As DataTable

                ' The series lookup supplies BookId, and the book supplies the header table name
                ' that the query below reads from.
                lcsSerieInfo = lcsSerieBAL.GetSeriesBySerie(OperationInfo.FolioSerie)
                lcsBookInfo = lcsBAL.GetBook(lcsSerieInfo.BookId)
                ' The sign is stripped for the lookup, so ExtraNumerico8 = -150 and ExtraNumerico8
                ' = 150 both query num_doc = 150; only the sign selects the branch below.
                Dim sSql As String = String.Format("Select * from {0} where num_doc = {1}", lcsBookInfo.HeaderTableName, IIf(OperationInfo.ExtraNumerico8 < 0, OperationInfo.ExtraNumerico8 * -1, OperationInfo.ExtraNumerico8))
                Docs = ExecuteDatatable(sSql, CONFIG.SystemConnectionString, 300)

                ' Both branches read Docs.Rows(0); if no header row matches, that access throws
                ' and ends in the Catch at the bottom.
                If OperationInfo.ExtraNumerico8 < 0 Then

                    Dim lcsComprobanteBAL As New CLS_ComprobanteBAL
                    Dim lcsComproanteInfo As New CLS_ComprobanteInfo
                    Dim lcsGeneralConfigBal As New CLS_GeneralConfigBAL
                    Dim lcsConfigurationInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo = lcsGeneralConfigBal.LoadGeneralConfiguracion

                    ' A missing ComprobanteID or ComprobanteBookID becomes an empty string;
                    ' together with the series id they form the key GetComprobante uses to load
                    ' the full voucher before it is cancelled.
                    lcsComproanteInfo.Id = IIf(IsDBNull(Docs.Rows(0)("ComprobanteID")), "", Docs.Rows(0)("ComprobanteID"))
                    lcsComproanteInfo.SerieId = lcsSerieInfo.Id
                    lcsComproanteInfo.ComprobanteBookId = IIf(IsDBNull(Docs.Rows(0)("ComprobanteBookID")), "", Docs.Rows(0)("ComprobanteBookID"))

                    lcsComproanteInfo = lcsComprobanteBAL.GetComprobante(lcsComproanteInfo)
                    lcsComprobanteBAL.CancelaCFDI(lcsComproanteInfo, lcsConfigurationInfo, False)

                Else

                    ' For an original series "A" this yields "NCA"; a series with that exact name
                    ' must exist, otherwise the check below skips all work without raising an
                    ' error.
                    Dim NewFolioSerie As String = String.Format("NC{0}", lcsSerieInfo.Serie)
                    lcsSerieInfo = New CLS_SerieInfo
                    lcsSerieInfo = lcsSerieBAL.GetSeriesBySerie(NewFolioSerie)

                    Dim Observaciones As String
                    ' Built before OperationInfo is overwritten, because it quotes the incoming
                    ' NumeroOrden, FolioSerie and FolioNumber that the following assignments
                    ' reset.
                    Observaciones = String.Format("Refacturacion Folio: {0} Factura: {1}-{2} Factura Generada {3}-{4}", OperationInfo.NumeroOrden, Docs.Rows(0)("FolioSerie"), Docs.Rows(0)("FolioNumber"), OperationInfo.FolioSerie, OperationInfo.FolioNumber.ToString)

                    If Not IsNothing(lcsSerieInfo) Then
                        lcsTipoComprobanteInfo = lcsTipoComprobanteBal.GetTipoComprobante(lcsSerieInfo.OperationType)

                        ' The caller's OperationInfo is turned in place into the credit note: ids,
                        ' folio and CFD references are zeroed, and the receptor is reloaded from
                        ' the original invoice row, with DBNull text columns turned into empty
                        ' strings.
                        OperationInfo.Id = 0
                        OperationInfo.ExtraNumerico8 = 0
                        OperationInfo.Receptor.Rfc = Docs.Rows(0)("RFC")
                        OperationInfo.Receptor.NombreComercial = IIf(IsDBNull(Docs.Rows(0)("NombreComercial")), "", Docs.Rows(0)("NombreComercial"))
                        OperationInfo.Receptor.RazonSocial = IIf(IsDBNull(Docs.Rows(0)("RazonSocial")), "", Docs.Rows(0)("RazonSocial"))
                        OperationInfo.Receptor.DomicilioFical.Calle = IIf(IsDBNull(Docs.Rows(0)("Calle")), "", Docs.Rows(0)("Calle"))
                        OperationInfo.Receptor.DomicilioFical.noExterior = IIf(IsDBNull(Docs.Rows(0)("NoExterior")), "", Docs.Rows(0)("NoExterior"))
                        OperationInfo.Receptor.DomicilioFical.noInterior = IIf(IsDBNull(Docs.Rows(0)("NoInterior")), "", Docs.Rows(0)("NoInterior"))
                        OperationInfo.Receptor.DomicilioFical.Colonia = IIf(IsDBNull(Docs.Rows(0)("Colonia")), "", Docs.Rows(0)("Colonia"))
                        OperationInfo.Receptor.DomicilioFical.Municipio = IIf(IsDBNull(Docs.Rows(0)("Municipio")), "", Docs.Rows(0)("Municipio"))
                        OperationInfo.Receptor.DomicilioFical.Estado = IIf(IsDBNull(Docs.Rows(0)("Estado")), "", Docs.Rows(0)("Estado"))
                        OperationInfo.Receptor.DomicilioFical.Pais = IIf(IsDBNull(Docs.Rows(0)("Pais")), "", Docs.Rows(0)("Pais"))
                        OperationInfo.Receptor.DomicilioFical.CodigoPostal = IIf(IsDBNull(Docs.Rows(0)("CodigoPostal")), "", Docs.Rows(0)("CodigoPostal"))
                        OperationInfo.NumeroOrden = ""
                        OperationInfo.Serie = lcsSerieInfo
                        OperationInfo.TipoComprobante = lcsTipoComprobanteInfo
                        OperationInfo.BookId = lcsSerieInfo.BookId
                        OperationInfo.BookName = lcsBAL.GetBook(lcsSerieInfo.BookId).HeaderTableName
                        OperationInfo.FolioSerie = NewFolioSerie
                        OperationInfo.ExtraNumerico9 = 0
                        OperationInfo.Observaciones1 = Observaciones
                        OperationInfo.CfdBookId = 0
                        OperationInfo.CfdId = 0
                        OperationInfo.FolioNumber = 0
                        OperationInfo.IsGenerated = False
                        OperationInfo.Id = 0
                        OperationInfo.NumeroControl = ""
                        ' A null email on the invoice falls back to the configured CorreoFG
                        ' address.
                        OperationInfo.Receptor.Email = IIf(IsDBNull(Docs.Rows(0)("email")), HamptomOnQConfigInfo.CorreoFG, Docs.Rows(0)("email"))
                        ' The original invoice's UUID becomes the related CFDI, and relation type
                        ' "01" links the credit note to it.
                        OperationInfo.UUIDCFDIRelacionado = Docs.Rows(0)("UUID")
                        OperationInfo.TipoRelacionCFDIRelacionado = "01"

                        'operación
                        Dim OperacionId As Integer = lcsOperacionesBAL.Save(lcsSerieInfo, OperationInfo)
                        ' The id returned by Save replaces the zero set above, so the CFD is
                        ' created from the stored operation; InvoiceDate is stamped with the
                        ' current time just before generation.
                        OperationInfo.Id = OperacionId
                        OperationInfo.InvoiceDate = Now

                        Dim lcsComprobanteInfo As New CLS_ComprobanteInfo
                        lcsComprobanteInfo = lcsOperacionesBAL.CreateCfdWithLorvavexLibrary2(OperationInfo)
                        ' Print comes straight from the caller, while the second flag is always
                        ' True on this path.
                        Dim IdCfd As Integer = New CLS_ComprobanteBAL().PrintAndSendByMail(lcsComprobanteInfo, Print, True)

                    End If
                End If
            Catch ex As Exception
                ' The new exception's message carries the method label, the inner message and the
                ' stack trace as plain text.
                Throw New Exception(String.Format("GeneraNotadeCredito: {0} {1}", ex.Message, ex.StackTrace))
            End Try
        End Sub

    End Class
End Namespace
