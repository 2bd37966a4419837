' Written from the callers: members of CLS_ComprobanteBAL that no copy holds (connection, save, cancel, the
' printed form's data, mail and print).
Imports System.IO
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects

Namespace BusinessLayer
    Partial Public Class CLS_ComprobanteBAL
        ''' <summary>Set by the cancel methods when the document was cancelled.</summary>
        Public Property CanceloDocumento As Boolean

        Public Sub New()
            m_ComprobanteDAO = New CLS_ComprobanteDAO
        End Sub

        Public Property ConnectionString As String
            Get
                Return m_ComprobanteDAO.ConnectionString
            End Get
            Set(value As String)
                m_ComprobanteDAO.ConnectionString = value
            End Set
        End Property

        Public Function GetCFDTypeByOperType(OperationType As Integer) As Integer
            Return m_ComprobanteDAO.GetCFDTypeByOperType(OperationType)
        End Function

        ''' <summary>Cancels the CFDI and its operation (see CancelaComprobante_OLD).</summary>
        Public Function CancelaComprobante(ComprobanteInfo As CLS_ComprobanteInfo, Optional EsPago As Boolean = False) As Integer
            Return CancelaComprobante_OLD(ComprobanteInfo, EsPago)
        End Function

        ''' <summary>Cancels the CFDI at the PAC and then locally (see CancelaCFDIRetry_OLD).</summary>
        Public Function CancelaCFDI(ComprobanteInfo As CLS_ComprobanteInfo, GeneralConfigInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo, Optional EsPago As Boolean = False) As Integer
            Return CancelaCFDIRetry_OLD(ComprobanteInfo, EsPago)
        End Function

        ''' <summary>Stores the CFDI (new when Id is 0); a given InvoiceDate replaces the info's. Returns its Id.</summary>
        Public Function Save(ComprobanteInfo As CLS_ComprobanteInfo, Optional InvoiceDate As Date = Nothing) As Integer
            If InvoiceDate <> Date.MinValue Then ComprobanteInfo.InvoiceDate = InvoiceDate
            If ComprobanteInfo.Id > 0 Then
                m_ComprobanteDAO.Update(ComprobanteInfo)
                Return ComprobanteInfo.Id
            End If
            Return m_ComprobanteDAO.Insert(ComprobanteInfo)
        End Function

        ''' <summary>The header row of the operation (book, number) as table Book_Header.</summary>
        Public Function GetOperationDataTable(OperationBookId As Integer, OperationId As Integer) As DataTable
            Dim b = New CLS_Book With {.ConnectionString = ConnectionString}.GetBook(OperationBookId)
            If b Is Nothing Then Return Nothing
            Dim dt = m_ComprobanteDAO.ExecuteDatatable("SELECT * FROM [" & b.HeaderTableName & "] WHERE NUM_DOC = @d", {"@d"}, {OperationId})
            dt.TableName = "Book_Header"
            Return dt
        End Function

        ''' <summary>The data of the printed form: the tables of the CFDI's XML plus the stored row (table CFD).</summary>
        Public Function GetComprobanteDataSource(ComprobanteInfo As CLS_ComprobanteInfo) As DataSet
            Dim ds As New DataSet("Comprobante")
            If Not String.IsNullOrWhiteSpace(ComprobanteInfo.CFDXML) Then
                Using r As New StringReader(ComprobanteInfo.CFDXML)
                    ds.ReadXml(r)
                End Using
            End If
            Dim row = m_ComprobanteDAO.GetComprobanteAsTable(ComprobanteInfo)
            If row IsNot Nothing Then
                row.TableName = "CFD"
                ds.Tables.Add(row)
            End If
            Return ds
        End Function

        Public Function GetReportDataSource(ComprobanteInfo As CLS_ComprobanteInfo, SerieInfo As CLS_SerieInfo) As DataSet
            Dim ds = GetComprobanteDataSource(ComprobanteInfo)
            Dim h = GetOperationDataTable(ComprobanteInfo.OperationBookId, ComprobanteInfo.OperationId)
            If h IsNot Nothing AndAlso Not ds.Tables.Contains(h.TableName) Then ds.Tables.Add(h)
            Return ds
        End Function

        ''' <summary>File (relative to the interface's temp folder) of the form the print rules give the CFDI; "" when none.</summary>
        Public Function LookForRPTPublished(ComprobanteInfo As CLS_ComprobanteInfo) As String
            Dim serie = New CLS_SerieBAL With {.ConnectionString = ConnectionString}.GetSerie(ComprobanteInfo.SerieId)
            Dim rule = GetComprobantePrintRuleEx(ComprobanteInfo, serie, GetReportDataSource(ComprobanteInfo, serie))
            Return If(rule?.PrintTemplate?.FileName, "")
        End Function

        ''' <summary>The text with each {Column} replaced by that column's value in the first row of the tables that have it.</summary>
        Public Function ReplaceVariables(ds As DataSet, text As String) As String
            For Each t As DataTable In ds.Tables
                If t.Rows.Count = 0 Then Continue For
                For Each c As DataColumn In t.Columns
                    text = text.Replace("{" & c.ColumnName & "}", t.Rows(0)(c).ToString().Trim()).Replace("{" & t.TableName & "." & c.ColumnName & "}", t.Rows(0)(c).ToString().Trim())
                Next
            Next
            Return text
        End Function

        Public Function DeleteCharactersFromFile(fileName As String) As String
            Return String.Concat(fileName.Where(Function(ch) Not Path.GetInvalidFileNameChars().Contains(ch)))
        End Function

        Private Shared Function TempDir() As String
            Return If(String.IsNullOrEmpty(MOD_General.gSystemConfig.TempDirectory), Path.GetTempPath(), MOD_General.gSystemConfig.TempDirectory)
        End Function

        ''' <summary>Exports the CFDI's printed form to the PDF file; False when no form is published for it.</summary>
        Private Function ExportPdf(ComprobanteInfo As CLS_ComprobanteInfo, pdf As String) As Boolean
            Dim form As String = LookForRPTPublished(ComprobanteInfo)
            If form = "" Then Return False
            Dim rpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument()
            rpt.Load(Path.Combine(TempDir(), form))
            rpt.SetDataSource(GetReportDataSource(ComprobanteInfo, Nothing))
            LoadQRCodeParameters(rpt, ComprobanteInfo)
            rpt.ExportOptions.ExportDestinationType = CrystalDecisions.[Shared].ExportDestinationType.DiskFile
            rpt.ExportOptions.ExportFormatType = CrystalDecisions.[Shared].ExportFormatType.PortableDocFormat
            rpt.ExportOptions.DestinationOptions = New CrystalDecisions.Shared.DiskFileDestinationOptions() With {.DiskFileName = pdf}
            rpt.Export()
            Return True
        End Function

        ''' <summary>Writes the CFDI's XML and its printed form (PDF) to the temp folder; returns both paths (PDF "" when no form is published).</summary>
        Private Function WriteFiles(ComprobanteInfo As CLS_ComprobanteInfo) As String()
            Directory.CreateDirectory(TempDir())
            Dim name As String = GetComprobanteOutputFileName(ComprobanteInfo)
            If name = "" Then name = ComprobanteInfo.FolioSeries & ComprobanteInfo.FolioNumber
            Dim xml As String = Path.Combine(TempDir(), name & ".xml")
            File.WriteAllText(xml, ComprobanteInfo.CFDXML)
            Dim pdf As String = Path.Combine(TempDir(), name & ".pdf")
            Return {xml, If(ExportPdf(ComprobanteInfo, pdf), pdf, "")}
        End Function

        ''' <summary>Mails the CFDI (XML and PDF as the document type's mail template says) to its Email; returns 1 when sent, 0 when it has no address.</summary>
        Public Overridable Function SendByMail(ComprobanteInfo As CLS_ComprobanteInfo, GeneralCfg As CLS_EstuderConfigurationInfo, PrintTemplateInfo As CLS_PrintTemplateInfo, ConnectionInfo As CLS_DatabaseConnectionInfo) As Integer
            Dim recipients = If(ComprobanteInfo.Email, "").Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) x.Trim()).Where(Function(x) CLS_Email.IsValidEmailAddress(x)).ToList()
            If recipients.Count = 0 Then Return 0
            If GeneralCfg Is Nothing Then GeneralCfg = New LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer.CLS_ClientConfiguration().GetConfig()
            If String.IsNullOrEmpty(GeneralCfg.SmtpServer) Then Throw New Exception("No está configurado el servidor de correo de salida (F5).")
            Dim tipo = New CLS_TipoComprobanteBAL With {.ConnectionString = ConnectionString}.GetTipoComprobante(ComprobanteInfo.OperationType)
            Dim tpl = If(If(tipo Is Nothing, Nothing, New CLS_MailTemplateBAL().GetMailTemplateByTipoComprobante(tipo)), New CLS_MailTemplateInfo)
            Dim files = WriteFiles(ComprobanteInfo)
            Dim attach As New List(Of String)
            If tpl.SendXmlFile Then attach.Add(files(0))
            If tpl.SendPdfFile AndAlso files(1) <> "" Then attach.Add(files(1))
            CLS_Email.SendEmailMessage(GeneralCfg.SmtpServer, GeneralCfg.SmtpPort, GeneralCfg.SmtpLogin, GeneralCfg.SmtpPass, If(tpl.Email = "", GeneralCfg.SmtpLogin, tpl.Email),
                                       If(tpl.DisplayName = "", ComprobanteInfo.EmisorName, tpl.DisplayName), recipients, String.Format("{0} {1}{2}", tpl.Subject, ComprobanteInfo.FolioSeries, ComprobanteInfo.FolioNumber),
                                       tpl.Body, False, True, attach, GeneralCfg.SmtpSSL)
            ComprobanteInfo.IsSent = True
            m_ComprobanteDAO.UpdateinBook(ComprobanteInfo.ComprobanteBookId, New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues) From {New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("IsSent", 1)}, Nothing, ComprobanteInfo.Id)
            Return 1
        End Function

        ''' <summary>Prints the CFDI's form: with no printer driver here, each copy is spooled as a PDF into Temp/Impresion/{printer}.</summary>
        Private Sub Print(ComprobanteInfo As CLS_ComprobanteInfo, PrinterName As String, Copies As Integer)
            Dim dir As String = Path.Combine(TempDir(), "Impresion", DeleteCharactersFromFile(If(String.IsNullOrEmpty(PrinterName), "Predeterminada", PrinterName)))
            Directory.CreateDirectory(dir)
            For i As Integer = 1 To Math.Max(Copies, 1)
                If Not ExportPdf(ComprobanteInfo, Path.Combine(dir, String.Format("{0}{1}_{2}.pdf", ComprobanteInfo.FolioSeries, ComprobanteInfo.FolioNumber, i))) Then Exit Sub
            Next
        End Sub

        ''' <summary>Prints and/or mails the CFDI; returns its Id.</summary>
        Public Function PrintAndSendByMail(ComprobanteInfo As CLS_ComprobanteInfo, PrintIt As Boolean, SendIt As Boolean) As Integer
            If PrintIt Then Print(ComprobanteInfo, MOD_General.gSystemConfig.PrinterNameFacturas, MOD_General.gSystemConfig.NumberOfCopiesFactura)
            If SendIt Then SendByMail(ComprobanteInfo)
            Return ComprobanteInfo.Id
        End Function

        ''' <summary>The interface's delivery: mail when SendIt, print on the printer(s) when PrintIt (copies of the operation).</summary>
        Public Function SendByMail3(ComprobanteInfo As CLS_ComprobanteInfo, OperacionInfo As CLS_OperacionInfo, SendIt As Boolean, PrintIt As Boolean, PrinterName As String,
                                    PrinterNameAux As String, Optional Extra1 As String = "", Optional Extra2 As String = "") As Integer
            If SendIt Then SendByMail(ComprobanteInfo)
            If PrintIt Then
                Dim copies As Integer = If(OperacionInfo Is Nothing, 1, OperacionInfo.Impresiones)
                Print(ComprobanteInfo, PrinterName, copies)
                If Not String.IsNullOrEmpty(PrinterNameAux) Then Print(ComprobanteInfo, PrinterNameAux, copies)
            End If
            Return ComprobanteInfo.Id
        End Function
    End Class

    ''' <summary>The printing forms (book eFact_PrintTemplates): FileName is the form's file in the interface's temp folder.</summary>
    Public Class CLS_PrintTemplateBAL
        Inherits CLS_BookEntityBAL(Of CLS_PrintTemplateInfo)
        Protected Overrides ReadOnly Property BookName As String = "eFact_PrintTemplates"
        Protected Overrides ReadOnly Property KeyField As String = "NUM_DOC"
        Public Function GetPrintTemplate(Id As Integer) As CLS_PrintTemplateInfo
            Return GetEntityObject(Id)
        End Function
    End Class

    Public Class CLS_PrintRuleBAL
        Public Function GetPrintRuleList() As List(Of CLS_RuleInfo)
            Return New CLS_PrintRuleDAO().GetPrintRuleList()
        End Function
    End Class

    ''' <summary>Keeps the text of the SAT verification QR code of each CFDI (table CFDQRCode) for the printed forms.</summary>
    Public Class CLS_QRCodeBAL
        Inherits CLS_BaseDataObject
        Public Sub BuildAndInsertQRCode(c As CLS_ComprobanteInfo)
            If Not LORVAVEX.PROCNASA.DataAccess.SqlHelper.TableExists("CFDQRCode", ConnectionString) Then
                ExecuteNonQuery("CREATE TABLE CFDQRCode (ComprobanteId INT, ComprobanteBookId INT, UUID VARCHAR(40), QRText VARCHAR(400))")
            End If
            Dim sello As String = If(c.DigitalSeal, "")
            Dim text As String = String.Format("https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id={0}&re={1}&rr={2}&tt={3:0.000000}&fe={4}", c.UUID, c.EmisorRFC, c.ReceptorRfc, c.Total, If(sello.Length > 8, sello.Substring(sello.Length - 8), sello))
            ExecuteNonQuery("DELETE FROM CFDQRCode WHERE ComprobanteId = @i AND ComprobanteBookId = @b", {"@i", "@b"}, {c.Id, c.ComprobanteBookId})
            ExecuteNonQuery("INSERT INTO CFDQRCode (ComprobanteId, ComprobanteBookId, UUID, QRText) VALUES (@i, @b, @u, @t)", {"@i", "@b", "@u", "@t"}, {c.Id, c.ComprobanteBookId, c.UUID, text})
        End Sub
    End Class
End Namespace

Public Class CLS_PrintTemplateInfo
    Public Property Id As Integer
    Public Property Nombre As String = ""
    Public Property FileName As String = ""
End Class

Partial Public Class CLS_RuleInfo
    Public Property PrintTemplate As CLS_PrintTemplateInfo
End Class
