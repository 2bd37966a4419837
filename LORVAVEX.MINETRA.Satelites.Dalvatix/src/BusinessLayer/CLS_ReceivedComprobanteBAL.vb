' Business logic for received invoices: provisioning methods set up the default, RECPAG and PAG
' series with their books, email templates, an import-log report, extra header columns, a view and
' a signing cycle with groups, users, subsets and buttons, while runtime methods render PDFs,
' insert CBB documents and wrap DAO lookups. Most provisioning looks an object up by a fixed key
' and then either creates it when absent or updates it in place, so reruns do not duplicate it.
' The DAO built in the constructor backs ConnectionString and the lookups, and TempPath must be
' set before GetComprobantePDF. Shared members build a multi-company report, write it to an .xls
' workbook and email it.
Imports System.IO
Imports System.Text
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer.InternalDAO
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Funciones
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Common_Functions
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Interfaces
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects.Interfaces

Namespace BusinessLayer
Public Class CLS_ReceivedComprobanteBAL
    ''' <summary>
    ''' Name of the received-invoices book. SaveComprobanteCBB attaches files to it,
    ''' VerificaCicloDeFirmas needs its id to be positive, and Addcolumns alters its header table.
    ''' The Verify* methods declare a local BookName that hides this constant inside them.
    ''' </summary>
    Public Const BookName As String = "eFact_ReceivedCFD"
    ''' <summary>
    ''' Series for plain received invoices. The book name is derived as
    ''' String.Format("eFact_S{0}09", serie), so this value yields eFact_SRecibidas09, the book that
    ''' both VerifyReceivedCFDRows and CreateRecividasDatosExtraView look up.
    ''' </summary>
    Public Const DefaultSerie As String = "Recibidas"
    ''' <summary>
    ''' Through the same eFact_S{0}09 pattern this series yields eFact_SRECPAG09, which is the same
    ''' text as BookNamePagos.
    ''' </summary>
    Public Const RECPAGSerie As String = "RECPAG"
    ''' <summary>
    ''' Series built by VerifySeriePAG. Its book name resolves to eFact_SPAG09.
    ''' </summary>
    Public Const PAGSerie As String = "PAG"
    ''' <summary>
    ''' Used as the template name looked up to find an existing view id and as the Description given
    ''' to the view, so a rerun finds and reuses the view it saved before.
    ''' </summary>
    Public Const DefaultViewName As String = "eFact_RecibidasView"
    Public Const DefaultViewName1 As String = "eFact_RECPAGView"
    Public Const BookNamePagos As String = "eFact_SRECPAG09"
    ''' <summary>
    ''' Keys under which VerifyReceivedCFDRows looks up the supplier and administrator email
    ''' templates and stores them when absent. ImportReport is the report name it checks in the same
    ''' way.
    ''' </summary>
    Public Const ImportResultSupplierTemplate As String = "ResultSupplierEmail"
    Public Const ImportResultAdminTemplate As String = "ResultAdminEmail"
    Public Const ImportReport As String = "ReporteDeImportacion"

    ''' <summary>
    ''' Created once in the constructor and shared by ConnectionString and by the GetComprobante,
    ''' GetXml, Existe* and GetPendingCFD wrappers. SaveComprobanteCBB, ExisteComprobanteCBB and
    ''' UpdateReferencia create their own DAO instances, which do not receive the connection string
    ''' assigned through this class.
    ''' </summary>
    Private ReceivedComprobanteDAL As CLS_ReceivedComprobanteDAO

    'Constantes ciclo de firmas
    Public Const ClaveCicloDeFirmas As String = "FacturasRecibidas"
    ''' <summary>
    ''' Keys of the three signer groups. VerificaCicloDeFirmas gives them OrdenJerarquico 1, 2 and 3
    ''' in this order.
    ''' </summary>
    Public Const ClaveGrupoFirmante1 As String = "GrupoFBajo"
    Public Const ClaveGrupoFirmante2 As String = "GrupoFMedio"
    Public Const ClaveGrupoFirmante3 As String = "GrupoFAlto"
    ''' <summary>
    ''' Keys used to look up the two signer users. The first is stored with IdUsuario 2 in the low
    ''' group and the second with IdUsuario 1 in the high group. This code attaches no user to the
    ''' middle group.
    ''' </summary>
    Public Const ClaveUsuarioFirmante1 As String = "2"
    Public Const ClaveUsuarioFirmante2 As String = "1"

    Public Const ClaveSubConjuntoFirmasFacturasRecibidas As String = "FirmasFacturasRecibidas"
    ''' <summary>
    ''' Codes of the three read-only subsets built in VerificaCicloDeFirmas: general, signed and
    ''' pending signatures.
    ''' </summary>
    Public Const ClaveSubConjuntoFirmasFacturasRecibidasGenerales As String = "FirmasFacturasGenerales"
    Public Const ClaveSubConjuntoFirmasFacturasRecibidasFirmadas As String = "FirmasFacturasFirmadas"
    Public Const ClaveSubConjuntoFirmasFacturasRecibidasPorFirmar As String = "FirmasFacturasPorFirmar"

    Private m_ConnectionString As String
    ''' <summary>
    ''' Once the DAO exists, it holds the value: the getter returns the DAO's string and the setter
    ''' writes both the field and the DAO. The constructor always creates the DAO, so in practice
    ''' the getter returns the DAO's value.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            If ReceivedComprobanteDAL IsNot Nothing Then
                Return ReceivedComprobanteDAL.ConnectionString
            End If
            Return m_ConnectionString
        End Get
        Set(ByVal value As String)
            m_ConnectionString = value
            If ReceivedComprobanteDAL IsNot Nothing Then
                ReceivedComprobanteDAL.ConnectionString = value
            End If
        End Set
    End Property

    Private m_TempPath As String
    ''' <summary>
    ''' Working directory for PDF export. Both GetComprobantePDF overloads throw before any database
    ''' work when it is null or empty. They create it when it is missing and delete the exported
    ''' file once its bytes have been read.
    ''' </summary>
    Public Property TempPath() As String
        Get
            Return m_TempPath
        End Get
        Set(ByVal value As String)
            m_TempPath = value
        End Set
    End Property

    Public Sub New()
        ' The DAO must exist before ConnectionString is set; otherwise the value would only reach
        ' the backing field.
        ReceivedComprobanteDAL = New CLS_ReceivedComprobanteDAO()
    End Sub

    ''' <summary>
    ''' Esta función va a by la encargada de verificar la creación de la serie RECPAG
    ''' en caso de que no este creada y configurada.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VerifySerieRECPAG() As Boolean
        ' Looks up received-invoice document types. When there are more than two, it builds the
        ' RECPAG series from the third entry (index 2). With two or fewer types nothing is created
        ' or checked.
        Try
            Dim TipoComprobanteInfo As New CLS_TipoComprobanteInfo()
            TipoComprobanteInfo.CFDDirection = CLS_ComprobanteInfo.eCFDDirection.FacturasRecibidas

            Dim TipoComprobanteDAO As New CLS_TipoComprobanteDAO()
            Dim tpInfos As List(Of CLS_TipoComprobanteInfo) = TipoComprobanteDAO.FindBy(TipoComprobanteInfo)
            ' Count > 2 guards Item(2); with exactly two types, Item(2) would be out of range.
            If tpInfos IsNot Nothing AndAlso tpInfos.Count > 2 Then
                'Si hay resultados nomás tomo la primer fila y genero la serie por default
                TipoComprobanteInfo = tpInfos.Item(2)

                Dim SerieInfo As New CLS_SerieInfo()
                SerieInfo.Rfc = ""  ' SendersRFC
                SerieInfo.Serie = RECPAGSerie
                SerieInfo.ApprovalNumber = 1234
                ' The approval year follows the clock at the time of the call, while the other
                ' approval values are fixed literals.
                SerieInfo.ApprovalYear = Now.Year
                SerieInfo.FirstFolio = 1
                SerieInfo.LastFolio = 100000
                SerieInfo.SerialKey = "ABCD"
                ' Saved inactive, unlike the PAG series, which is saved active.
                SerieInfo.Active = False
                ' The document type id is cast straight to the TypeCFD enum, so the enum values
                ' have to line up with the type ids returned by the DAO.
                SerieInfo.OperationType = CType(TipoComprobanteInfo.Id, CLS_SerieInfo.TypeCFD)
                SerieInfo.TimbraFactura = "S"
                ' One folio block is attached, copying the series' approval data and its 1 to
                ' 100000 range, so the series and its only block cover the same folios.
                Dim FoliosInfo As New CLS_FoliosInfo()
                With FoliosInfo
                    .ApprovalNumber = SerieInfo.ApprovalNumber
                    .ApprovalYear = SerieInfo.ApprovalYear
                    .FirstFolio = SerieInfo.FirstFolio
                    .LastFolio = SerieInfo.LastFolio
                    .SerialKey = "ABCD"
                End With
                SerieInfo.Folios.Add(FoliosInfo)

                'verifica si no existe el libro
                Dim BookName As String = String.Format("eFact_S{0}09", SerieInfo.Serie)
                ' GetId on eFact_SRECPAG09. A value of zero or less is treated as "book does not
                ' exist yet".
                Dim bookId As Integer = (New CLS_Book).GetId(BookName)

                If bookId <= 0 Then
                    'Si el libro no esta creado se crea la serie y con ello el libro
                    Dim SerieBAL As New CLS_SerieBAL()
                    ' The second argument is hard-coded True here, while VerifyReceivedCFDRows
                    ' passes its CreateBook parameter through.
                    SerieBAL.Save(SerieInfo, True)
                Else
                    'verifica los campos en el libro
                    Dim OperacionDao As New CLS_OperacionDAO()
                    ' For an existing book only the field layout is checked. The series is not
                    ' saved again, so changes to the literals above do not reach a series whose
                    ' book already exists.
                    OperacionDao.CheckFields(BookName)
                End If
            End If
        Catch ex As Exception
            ' The failure is written to the console and rethrown as a new Exception that carries
            ' only the prefixed message. The original exception is not attached as InnerException.
            Dim msg As String = String.Format("CLS_ReceivedComprobanteBAL.VerifySerieRECPAG: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function


    ''' <summary>
    ''' Esta función va a by la encargada de verificar la creación de la serie PAG
    ''' en caso de que no este creada y configurada.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VerifySeriePAG() As Boolean
        ' Same flow as VerifySerieRECPAG, but over issued-invoice types. It needs more than five
        ' of them and uses the sixth (index 5), and the resulting book is eFact_SPAG09.
        Try
            Dim TipoComprobanteInfo As New CLS_TipoComprobanteInfo()
            TipoComprobanteInfo.CFDDirection = CLS_ComprobanteInfo.eCFDDirection.FacturasEmitidas

            Dim TipoComprobanteDAO As New CLS_TipoComprobanteDAO()
            Dim tpInfos As List(Of CLS_TipoComprobanteInfo) = TipoComprobanteDAO.FindBy(TipoComprobanteInfo)
            If tpInfos IsNot Nothing AndAlso tpInfos.Count > 5 Then
                'Si hay resultados nomás tomo la primer fila y genero la serie por default
                TipoComprobanteInfo = tpInfos.Item(5)

                Dim SerieInfo As New CLS_SerieInfo()
                SerieInfo.Rfc = ""  ' SendersRFC
                SerieInfo.Serie = PAGSerie
                SerieInfo.ApprovalNumber = 1234
                SerieInfo.ApprovalYear = Now.Year
                SerieInfo.FirstFolio = 1
                SerieInfo.LastFolio = 100000
                SerieInfo.SerialKey = "ABCD"
                ' Saved active, in contrast to the RECPAG and default series.
                SerieInfo.Active = True
                SerieInfo.OperationType = CType(TipoComprobanteInfo.Id, CLS_SerieInfo.TypeCFD)
                SerieInfo.TimbraFactura = "S"
                Dim FoliosInfo As New CLS_FoliosInfo()
                With FoliosInfo
                    .ApprovalNumber = SerieInfo.ApprovalNumber
                    .ApprovalYear = SerieInfo.ApprovalYear
                    .FirstFolio = SerieInfo.FirstFolio
                    .LastFolio = SerieInfo.LastFolio
                    .SerialKey = "ABCD"
                End With
                SerieInfo.Folios.Add(FoliosInfo)

                'verifica si no existe el libro
                Dim BookName As String = String.Format("eFact_S{0}09", SerieInfo.Serie)
                Dim bookId As Integer = (New CLS_Book).GetId(BookName)

                If bookId <= 0 Then
                    'Si el libro no esta creado se crea la serie y con ello el libro
                    Dim SerieBAL As New CLS_SerieBAL()
                    ' The book is created together with the series, as in VerifySerieRECPAG.
                    SerieBAL.Save(SerieInfo, True)
                Else
                    'verifica los campos en el libro
                    Dim OperacionDao As New CLS_OperacionDAO()
                    OperacionDao.CheckFields(BookName)
                End If
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_ReceivedComprobanteBAL.VerifySerieRECPAG: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function


    ''' <summary>
    ''' Esta función va a by la encargada de verificar la creación de la serie DEFAULT, los templates de correo
    ''' necesarios y el reporte para exportar las importaciones si es que alguna carga esta rota.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function VerifyReceivedCFDRows(Optional ByVal CreateBook As Boolean = False) As Boolean
        ' Ensures, in this order, the default received series and book, the two import-result
        ' email templates, the import log table and the import report. The series uses the first
        ' received-invoice type, so a single type is enough. With no types the series step is
        ' skipped, but the templates and the report are still checked.
        Try
            Dim TipoComprobanteInfo As New CLS_TipoComprobanteInfo()
            TipoComprobanteInfo.CFDDirection = CLS_ComprobanteInfo.eCFDDirection.FacturasRecibidas

            Dim TipoComprobanteDAO As New CLS_TipoComprobanteDAO()
            Dim tpInfos As List(Of CLS_TipoComprobanteInfo) = TipoComprobanteDAO.FindBy(TipoComprobanteInfo)
            If tpInfos IsNot Nothing AndAlso tpInfos.Count > 0 Then
                'Si hay resultados nomás tomo la primer fila y genero la serie por default
                TipoComprobanteInfo = tpInfos.Item(0)

                Dim SerieInfo As New CLS_SerieInfo()
                SerieInfo.Rfc = ""  ' SendersRFC
                SerieInfo.Serie = DefaultSerie
                SerieInfo.ApprovalNumber = 1234
                SerieInfo.ApprovalYear = Now.Year
                SerieInfo.FirstFolio = 1
                ' The range here is 1 to 1000000, ten times the RECPAG and PAG ranges, and
                ' TimbraFactura is left unset.
                SerieInfo.LastFolio = 1000000
                SerieInfo.SerialKey = "ABCD"
                SerieInfo.Active = False
                SerieInfo.OperationType = CType(TipoComprobanteInfo.Id, CLS_SerieInfo.TypeCFD)
                Dim FoliosInfo As New CLS_FoliosInfo()
                With FoliosInfo
                    .ApprovalNumber = SerieInfo.ApprovalNumber
                    .ApprovalYear = SerieInfo.ApprovalYear
                    .FirstFolio = SerieInfo.FirstFolio
                    .LastFolio = SerieInfo.LastFolio
                    .SerialKey = "ABCD"
                End With
                SerieInfo.Folios.Add(FoliosInfo)

                'verifica si no existe el libro
                Dim BookName As String = String.Format("eFact_S{0}09", SerieInfo.Serie)
                Dim bookId As Integer = (New CLS_Book).GetId(BookName)

                If bookId <= 0 Then
                    'Si el libro no esta creado se crea la serie y con ello el libro
                    Dim SerieBAL As New CLS_SerieBAL()
                    ' CreateBook defaults to False, so the book is created along with the series
                    ' only when the caller passes True.
                    SerieBAL.Save(SerieInfo, CreateBook)
                Else
                    'verifica los campos en el libro
                    Dim OperacionDao As New CLS_OperacionDAO()
                    OperacionDao.CheckFields(BookName)
                End If
            End If

            '--Si los correos no existen, crea las plantillas respectivas
            Dim emailTemplateBAL As New CLS_EmailTemplate()
            'si no existe la plantilla de correo para el proveedor 
            'crea la plantilla y carga en la base de datos
            Dim templateInfo As CLS_EmailTemplateInfo = emailTemplateBAL.GetEmailTemplate(ImportResultSupplierTemplate)
            ' A template counts as missing when the lookup returns Nothing or a non-positive Id.
            ' An existing one is never rebuilt, so edits made to it in the database survive
            ' reruns.
            If templateInfo Is Nothing OrElse templateInfo.Id <= 0 Then
                Dim templateSupplierInfo As New CLS_EmailTemplateInfo()
                With templateSupplierInfo
                    .Subject = "Respuesta a la validación de documentos"
                    .Name = ImportResultSupplierTemplate
                    .EmailSender = "validador@facturacion.example"
                    .DisplayName = "Validador de Dalvatix"
                    Dim sb As New System.Text.StringBuilder()
                    sb.AppendLine("<table cellspacing=""0"" cellpadding=""0"" border=""0"" align=""center"" style=""border-right: 1px solid #0B3567; border-left: 1px solid #0B3567;"">")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>")
                    sb.AppendLine("<p style=""font-family: Arial, Helvetica, sans-serif; font-size: small"">")
                    sb.AppendLine("Estimado proveedor: <br><br>&nbsp;&nbsp;&nbsp;Sus facturas han sido recibidas y se ha obtenido el siguiente resultado:<br><br>&nbsp;")
                    sb.AppendLine("</p>")
                    sb.AppendLine("</td>")
                    sb.AppendLine("</tr>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style=""font-family: Arial, Helvetica, sans-serif; font-size: small"">")
                    ' This token is the same text as EmailVariables.ResultTable.
                    sb.AppendLine("{@ResultTable}")
                    sb.AppendLine("</td>")
                    sb.AppendLine("</tr>")
                    sb.AppendLine("</table>")
                    .Body = sb.ToString
                End With
                emailTemplateBAL.Save(templateSupplierInfo)
            End If

            'si no existe la plantilla de correo para el administrador 
            'crea la plantilla y carga en la base de datos

            templateInfo = emailTemplateBAL.GetEmailTemplate(ImportResultAdminTemplate)
            If templateInfo Is Nothing OrElse templateInfo.Id <= 0 Then
                Dim templateAdminInfo As New CLS_EmailTemplateInfo()
                With templateAdminInfo
                    ' The subject embeds the short date, in the current culture, of the day the
                    ' template is first created. Because existing templates are not rebuilt, that
                    ' date then stays fixed.
                    .Subject = String.Format("Resumen de la importación {0}", Now.ToShortDateString)
                    .Name = ImportResultAdminTemplate
                    .EmailSender = "validador@facturacion.example"
                    .DisplayName = "Validador de Dalvatix"
                    Dim sb As New System.Text.StringBuilder()
                    sb.AppendLine("<table cellspacing=""0"" cellpadding=""0"" border=""0"" align=""center"" style=""border-right: 1px solid #0B3567; border-left: 1px solid #0B3567;"">")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>")
                    sb.AppendLine("<p style=""font-family: Arial, Helvetica, sans-serif; font-size: small"">")
                    sb.AppendLine("Estimado administrador: <br><br>&nbsp;&nbsp;&nbsp;Se completó el proceso de importación de facturas y se ha obtenido el siguiente resultado:<br><br>&nbsp;")
                    sb.AppendLine("</p>")
                    sb.AppendLine("</td>")
                    sb.AppendLine("</tr>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style=""font-family: Arial, Helvetica, sans-serif; font-size: small"">")
                    sb.AppendLine("{@ResultTable}")
                    sb.AppendLine("</td>")
                    sb.AppendLine("</tr>")
                    sb.AppendLine("</table>")
                    .Body = sb.ToString
                End With
                emailTemplateBAL.Save(templateAdminInfo)
            End If

            '-- Prepara la tabla de importación (LOG)
            CLS_ImportCFDBAL.CreateImportCFDXMLTable()
            ' la tabla de importación ya establece un modo de búsqueda de problemas en la carga, que el usuario
            ' puede manipular, pero por si tienen algún problema que no pueda resolver, se crea esta consulta en cada
            ' IMD para poder detectar los problemas en la carga.
            Dim reportBAL As New CLS_ReportBAL()
            Dim reportInfo As CLS_ReportInfo = reportBAL.GetReport(ImportReport)
            ' Here only Id = 0 counts as missing, whereas the template checks above also treat
            ' negative ids as missing.
            If reportInfo Is Nothing OrElse reportInfo.Id = 0 Then
                reportInfo = New CLS_ReportInfo()
                With reportInfo
                    .Name = ImportReport
                    .Description = "Reporte de las importaciones realizadas."
                    .ReportType = CLS_ReportInfo.eReportType.Query
                    ' dateadd(dd, datediff(dd, 0, x), 0) truncates a datetime to midnight, so
                    ' BETWEEN compares whole days and includes both ends. For example, a row
                    ' created at 23:59 on the final day truncates to that day's midnight and is
                    ' included.
                    .SQLStatement = "SELECT * FROM DBIMPORTCFDXML WHERE dateadd(dd, datediff(dd, 0, CREATIONDATE), 0) BETWEEN dateadd(dd, datediff(dd, 0, @INITIALDATE), 0) AND dateadd(dd, datediff(dd, 0, @FINALDATE), 0)"
                    ' Each question binds a prompt to an SQL parameter through FilterName, so
                    ' these names must stay identical to @INITIALDATE and @FINALDATE in the
                    ' statement.
                    Dim reportQuestions As New List(Of CLS_ReportQuestionInfo)
                    Dim Question As New CLS_ReportQuestionInfo()
                    Question.CompareOperator = ">="
                    Question.FilterPrompt = "Fecha Inicial"
                    Question.FilterName = "@INITIALDATE"
                    Question.FieldType = "FECHA"
                    reportQuestions.Add(Question)
                    Question = New CLS_ReportQuestionInfo()
                    Question.CompareOperator = "<="
                    Question.FilterPrompt = "Fecha Final"
                    Question.FilterName = "@FINALDATE"
                    Question.FieldType = "FECHA"
                    reportQuestions.Add(Question)
                    reportBAL.Save(reportInfo, reportQuestions)
                End With

            End If

        Catch ex As Exception
            Dim msg As String = String.Format("CLS_ReceivedComprobanteBAL.VerifyReceivedCFDRows: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try

    End Function

    ''' <summary>
    ''' Esta función va a by la encargada de crear el View para poder ver todos los datos
    ''' que se importaron del proveedor.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateRecividasDatosExtraView() As Boolean
        ' Builds or refreshes the view over the default received book. The view takes every field
        ' of the book's template, locks the identifying fields as read-only and leaves Propina
        ' editable with a default of 0. It returns True when Save returns a non-zero value.
        Try
            Dim bkName As String = String.Format("eFact_S{0}09", DefaultSerie)
            Dim view As New CLS_View()
            Dim BOOK As New CLS_Book()
            Dim bkinfo As CLS_BookInfo = BOOK.GetBook(bkName)

            'tomamos los campos de la REC y creamos la vista 
            Dim REC As New CLS_Template(bkinfo.TemplateId)

            'Tomamos la vista para saber su id principal
            Dim objView As CLS_Template = New CLS_Template(DefaultViewName)

            view.Description = DefaultViewName

            ' Fields come from the book's template, so a field added to the book appears in the
            ' view on the next run.
            view.Fields = REC.Fields
            view.BookId = bkinfo.Id
            view.ParentTemplate = bkinfo.TemplateId

            'Verificamos si existe la vista previamente
            If objView IsNot Nothing And objView.Id > 0 Then
                ' Carrying over the id found by name lets the save target the existing view on
                ' reruns instead of one with Id 0.
                view.Id = objView.Id
            End If


            'maremos los campos en modo solo lecturta 
            'y configuramos el campo de propina.
            Dim rFCField As CLS_Template_Fields = view.Fields.GetField("RFC", "E"c)
            Dim razonSocialField As CLS_Template_Fields = view.Fields.GetField("RazonSocial", "E"c)
            Dim serieField As CLS_Template_Fields = view.Fields.GetField("FolioSerie", "E"c)
            Dim folioField As CLS_Template_Fields = view.Fields.GetField("FolioNumber", "E"c)
            Dim uidField As CLS_Template_Fields = view.Fields.GetField("UUID", "E"c)
            Dim propinafield As CLS_Template_Fields = view.Fields.GetField("Propina", "E"c)

            rFCField.Read_Only = True
            razonSocialField.Read_Only = True
            serieField.Read_Only = True
            folioField.Read_Only = True
            uidField.Read_Only = True
            ' Propina is set editable with default "0" after the identifying fields have been
            ' locked.
            propinafield.Read_Only = False
            propinafield.DefaultValue = "0"

            'Guardamos la libreta
            Return view.Save <> 0


        Catch ex As Exception
            Dim msg As String = String.Format("CLS_ReceivedComprobanteBAL.CreateRecividasDatosExtraView: {0}", ex.Message)
            ' Unlike most methods here, this one keeps the original exception as InnerException.
            Throw New Exception(msg, ex)
        End Try
    End Function

    Public Function GetComprobantePDF(ByVal UUID As String, ByVal EmisorRFC As String, ByVal Serie As String, ByVal Folio As String) As Byte()
        ' Returns Nothing when no comprobante matches the four keys. Throws when TempPath is empty
        ' or when no published report format exists.
        Dim fileData As Byte() = Nothing

        If String.IsNullOrEmpty(TempPath) Then
            Throw New Exception("No ha especificado el directorio temporal a utilizar en esta función.")
        End If

        ' The lookup uses the instance DAO. Its connection string is also handed to the serie and
        ' comprobante BAL objects, so all reads go to the same database.
        Dim CFDInfo As CLS_ComprobanteInfo = ReceivedComprobanteDAL.GetComprobante(UUID, EmisorRFC, Serie, Folio)
        If CFDInfo IsNot Nothing Then
            Dim SerieBAL As New CLS_SerieBAL() With {.ConnectionString = Me.ConnectionString}
            ' The series is loaded from the comprobante's SerieId; both the comprobante and the
            ' series feed the report DataSet.
            Dim SerieInfo As CLS_SerieInfo = SerieBAL.GetSerie(CFDInfo.SerieId)

            Dim ComprobanteBAL As New CLS_ComprobanteBAL() With {.ConnectionString = Me.ConnectionString}
            Dim dsReporte As DataSet = ComprobanteBAL.GetReportDataSource(CFDInfo, SerieInfo)

            ' The directory is created only after a comprobante has been found, so a failed lookup
            ' leaves the file system untouched.
            If Not Directory.Exists(TempPath) Then
                Directory.CreateDirectory(TempPath)
            End If

            ' LookForRPTPublished yields a path relative to gSystemConfig.TempDirectory, not to
            ' TempPath. An empty result means there is no format and leads to the exception below.
            Dim formatPath As String = ComprobanteBAL.LookForRPTPublished(CFDInfo)
            If Not String.IsNullOrEmpty(formatPath) Then
                formatPath = Path.Combine(gSystemConfig.TempDirectory, formatPath)

                Dim rptDocument As New CrystalDecisions.CrystalReports.Engine.ReportDocument()
                rptDocument.Load(formatPath)
                rptDocument.SetDataSource(dsReporte)
                ' QR code parameters are filled on the loaded document before export, so they go
                ' into the PDF.
                ComprobanteBAL.LoadQRCodeParameters(rptDocument, CFDInfo)

                Dim DiskOptions As New CrystalDecisions.Shared.DiskFileDestinationOptions()
                ' The PDF is written to TempPath under a name that carries a timestamp with second
                ' precision.
                Dim fileName As String = Path.Combine(TempPath, String.Format("PDF{0}.pdf", Format(Now, "yyyyMMddHHmmss")))
                DiskOptions.DiskFileName = fileName

                rptDocument.ExportOptions.ExportDestinationType = CrystalDecisions.[Shared].ExportDestinationType.DiskFile
                rptDocument.ExportOptions.ExportFormatOptions = New CrystalDecisions.[Shared].PdfRtfWordFormatOptions()
                rptDocument.ExportOptions.ExportFormatType = CrystalDecisions.[Shared].ExportFormatType.PortableDocFormat
                rptDocument.ExportOptions.DestinationOptions = DiskOptions

                rptDocument.Export()

                ' The bytes are read before the document is closed and disposed, and the temporary
                ' PDF is then deleted, so a successful call leaves no file in TempPath.
                fileData = CLS_FileAccess.GetFileAsByteArray(fileName)
                rptDocument.Close()
                rptDocument.Dispose()
                If File.Exists(fileName) Then File.Delete(fileName)
            Else
                Throw New Exception("No encontré un rpt publicado para las facturas recibidas.")
            End If
        End If

        Return fileData
    End Function

    ''' <summary>
    ''' Same pipeline as the overload above, but the comprobante is found by its numeric id.
    ''' </summary>
    Public Function GetComprobantePDF(ByVal ComprobanteId As Integer) As Byte()
        Dim fileData As Byte() = Nothing

        If String.IsNullOrEmpty(TempPath) Then
            Throw New Exception("No ha especificado el directorio temporal a utilizar en esta función.")
        End If

        Dim CFDInfo As CLS_ComprobanteInfo = ReceivedComprobanteDAL.GetComprobante(ComprobanteId)
        If CFDInfo IsNot Nothing Then
            Dim SerieBAL As New CLS_SerieBAL() With {.ConnectionString = Me.ConnectionString}
            Dim SerieInfo As CLS_SerieInfo = SerieBAL.GetSerie(CFDInfo.SerieId)

            Dim ComprobanteBAL As New CLS_ComprobanteBAL() With {.ConnectionString = Me.ConnectionString}
            Dim dsReporte As DataSet = ComprobanteBAL.GetReportDataSource(CFDInfo, SerieInfo)

            If Not Directory.Exists(TempPath) Then
                Directory.CreateDirectory(TempPath)
            End If

            Dim formatPath As String = ComprobanteBAL.LookForRPTPublished(CFDInfo)
            If Not String.IsNullOrEmpty(formatPath) Then
                formatPath = Path.Combine(gSystemConfig.TempDirectory, formatPath)

                Dim rptDocument As New CrystalDecisions.CrystalReports.Engine.ReportDocument()
                rptDocument.Load(formatPath)
                rptDocument.SetDataSource(dsReporte)
                ComprobanteBAL.LoadQRCodeParameters(rptDocument, CFDInfo)

                Dim DiskOptions As New CrystalDecisions.Shared.DiskFileDestinationOptions()
                Dim fileName As String = Path.Combine(TempPath, String.Format("PDF{0}.pdf", Format(Now, "yyyyMMddHHmmss")))
                DiskOptions.DiskFileName = fileName

                rptDocument.ExportOptions.ExportDestinationType = CrystalDecisions.[Shared].ExportDestinationType.DiskFile
                rptDocument.ExportOptions.ExportFormatOptions = New CrystalDecisions.[Shared].PdfRtfWordFormatOptions()
                rptDocument.ExportOptions.ExportFormatType = CrystalDecisions.[Shared].ExportFormatType.PortableDocFormat
                rptDocument.ExportOptions.DestinationOptions = DiskOptions

                rptDocument.Export()

                fileData = CLS_FileAccess.GetFileAsByteArray(fileName)
                rptDocument.Close()
                rptDocument.Dispose()
                If File.Exists(fileName) Then File.Delete(fileName)
            Else
                Throw New Exception("No encontré un rpt publicado para las facturas recibidas.")
            End If
        End If

        Return fileData
    End Function

#Region "SaveComprobanteCBB"
    ''' <summary>
    ''' Marks the document as version CBB before the duplicate check, so both the lookup and the
    ''' insert see that version. Returns the id from InsertCBB for a new document, or -100 when it
    ''' already exists.
    ''' </summary>
    Public Function SaveComprobanteCBB(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Integer
        Try
            Dim ImportCFDDao As New CLS_ReceivedComprobanteDAO
            Dim opInfo As New CLS_OperacionInfo()
            Dim fileResult As Boolean

            ComprobanteInfo.Version = "CBB"
            Dim existe As Boolean = ExisteComprobanteCBB(ComprobanteInfo)

            If Not existe Then
                ' Only new documents are inserted, and a positive id is required before the SAT
                ' report can be attached.
                Dim hId As Integer = ImportCFDDao.InsertCBB(ComprobanteInfo)

                ' al registro (si existe) se almacena la representacion impresa del SAT.
                If hId > 0 Then
                    Dim _rb1 As New CLS_Book, _fd1 As New CLS_FileFieldAttachmentBAL
                    ' The SAT report is uploaded to the SATReport field of the new row in the
                    ' BookName book, under the current user's initials. A blank SatReport skips
                    ' the upload.
                    If Not String.IsNullOrEmpty(ComprobanteInfo.SatReport.Trim) Then
                        fileResult = _fd1.UploadFile(_rb1.[GetId](BookName),
                                                     "E", hId, "SATReport", gUsuario.Iniciales,
                                                     ComprobanteInfo.SatReport)
                    End If

                End If

                Return hId

            Else
                ' -100 is the duplicate marker callers can test for.
                Return -100
            End If


        Catch ex As Exception
            Dim msg As String = String.Format("CLS_ImportCFDBAL.InportComprobanteCBB: {0}", ex.Message)
            Throw New Exception(msg)
        End Try
    End Function

    Private Function ExisteComprobanteCBB(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Boolean
        Try
            Dim ImportCFDResult As New CLS_ReceivedComprobanteDAO
            ' Returns True whenever the DAO returns any object for the criteria carried in
            ' ComprobanteInfo, including the Version that the caller set.
            Dim infoResult As CLS_ComprobanteInfo = ImportCFDResult.GetComprobanteCBB(ComprobanteInfo)

            If infoResult IsNot Nothing Then
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds or refreshes the signing cycle of the received-invoice book in dependency order: the
    ''' cycle, then three groups, then two users, then three report-backed subsets, each with three
    ''' launcher buttons. Each Save returns the id that the next level stores as its parent key.
    ''' Nothing happens when the book does not exist.
    ''' </summary>
    Public Function VerificaCicloDeFirmas() As Boolean
        Dim bb As New CLS_Book
        Dim bookID As Integer = bb.GetId(BookName)

        If bookID > 0 Then
            'BASE:
            Dim cicloFirmasBAL As New CLS_CicloDeFirmasBAL
            ' Entities are upserted: fetched by key, created when absent, then overwritten with
            ' the values below and saved, so manual edits to these fields are reset on every run.
            Dim ci As CLS_CicloDeFirmasInfo = cicloFirmasBAL.GetEntityObject(ClaveCicloDeFirmas)
            If ci Is Nothing Then ci = New CLS_CicloDeFirmasInfo
            With ci
                .BookId = bookID
                .Clave = ClaveCicloDeFirmas
                .Descripcion = "Ciclo de firmas base para las facturas recibidas."
                .Nombre = "Facturas Recibidas"
                .TipodeCiclo = CLS_CicloDeFirmasInfo.eTipoDeCiclo.FacturacionNormal
            End With
            Dim cicloID As Integer = cicloFirmasBAL.Save(ci)
            'Grupos Firmantes
            Dim grupoBAL As New CLS_GruposFirmantesBAL
            Dim g1 As CLS_GruposFirmantesInfo = grupoBAL.GetEntityObject(ClaveGrupoFirmante1)
            If g1 Is Nothing Then g1 = New CLS_GruposFirmantesInfo
            With g1
                ' cicloID links each group to the cycle, and OrdenJerarquico orders the groups
                ' from 1 (low) to 3 (high).
                .CicloId = cicloID
                .Clave = ClaveGrupoFirmante1
                .Descripcion = "Grupo Bajo"
                .Nombre = "Grupo Bajo"
                .OrdenJerarquico = 1
            End With
            Dim g1ID As Integer = grupoBAL.Save(g1)

            Dim g2 As CLS_GruposFirmantesInfo = grupoBAL.GetEntityObject(ClaveGrupoFirmante2)
            If g2 Is Nothing Then g2 = New CLS_GruposFirmantesInfo
            With g2
                .CicloId = cicloID
                .Clave = ClaveGrupoFirmante2
                .Descripcion = "Grupo Medio"
                .Nombre = "Grupo Medio"
                .OrdenJerarquico = 2
            End With
            Dim g2ID As Integer = grupoBAL.Save(g2)

            Dim g3 As CLS_GruposFirmantesInfo = grupoBAL.GetEntityObject(ClaveGrupoFirmante3)
            If g3 Is Nothing Then g3 = New CLS_GruposFirmantesInfo
            With g3
                .CicloId = cicloID
                .Clave = ClaveGrupoFirmante3
                .Descripcion = "Grupo Alto"
                .Nombre = "Grupo Alto"
                .OrdenJerarquico = 3
            End With
            Dim g3ID As Integer = grupoBAL.Save(g3)

            'usuarios Firmantes
            Dim usuarioBAL As New CLS_UsuariosFirmantesBAL
            ' Users are looked up by the ClaveUsuarioFirmante keys but saved with the IdUsuario,
            ' Iniciales and Nombre values set below.
            Dim FUser1 As CLS_UsuariosFirmantesInfo = usuarioBAL.GetEntityObject(ClaveUsuarioFirmante1)
            If FUser1 Is Nothing Then FUser1 = New CLS_UsuariosFirmantesInfo
            With FUser1
                .IdGrupo = g1ID
                .IdUsuario = 2
                .Iniciales = "DEMO"
                .Nombre = "DEMO"
            End With
            Dim u1ID As Integer = usuarioBAL.Save(FUser1)

            Dim FUser2 As CLS_UsuariosFirmantesInfo = usuarioBAL.GetEntityObject(ClaveUsuarioFirmante2)
            If FUser2 Is Nothing Then FUser2 = New CLS_UsuariosFirmantesInfo
            With FUser2
                .IdGrupo = g3ID
                .IdUsuario = 1
                .Iniciales = "LORVAVEX"
                .Nombre = "LORVAVEX"
            End With
            Dim u2ID As Integer = usuarioBAL.Save(FUser2)

            'sub conjunto
            Dim subsetBAL As New CLS_SubSet
            ' ****** Primer conjunto
            Dim cb As CLS_SubsetInfo = subsetBAL.GetSubSetConfiguration(ClaveSubConjuntoFirmasFacturasRecibidasGenerales)
            If cb Is Nothing Then cb = New CLS_SubsetInfo
            Dim BasicReportBAL As New CLS_BasicReportsBAL
            ' Each subset's source is a report produced by CLS_BasicReportsBAL for this cycle id,
            ' and SourceType Report ties the subset to that report.
            Dim sourceId As Integer = BasicReportBAL.ReporteBaseFirmasDeFacturasRecibidasGenerales(cicloID)
            ' All three subsets get the same settings: no new, edit, grid edit or delete;
            ' read-only; and email, Excel and preview buttons shown.
            With cb
                .AllowDelete = False
                .AllowEdit = False
                .AllowEditOnGrid = False
                .AllowNew = False
                .IdCicloDeFirmas = cicloID
                .Code = ClaveSubConjuntoFirmasFacturasRecibidasGenerales
                .DisplayEmailButton = True
                .DisplayExcelButton = True
                .DisplayPreviewButton = True
                .ReadOnly = True
                .SourceId = sourceId
                .SourceType = CLS_SubsetInfo.eSubSetSourceType.Report
                .Title = "Firmas Generales de las facturas"
            End With
            Dim cbid As Integer = subsetBAL.Save(cb)

            Dim cbb As New CLS_Button
            ' botones para conjunto Generales. 
            Dim cbbf As New CLS_ButtonInfo With {.ProgramName = CLS_ButtonInfo.eProgramName.GestionDeFacturas.ToString,
                                               .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.FacturaRecibida.ToString,
                                               .IdConfiguracion = cbid,
                                               .Description = "Ver XML"}
            Dim lbtls = cbb.FindBy(cbbf)
            If lbtls Is Nothing OrElse lbtls.Count <= 0 Then
                cbbf.ExeFullPath = "eFacturas.exe"
                ' The parameter strings are stored verbatim. Across the three buttons only the
                ' command word (VFR, MFR, EXPORTPDF) and the trailing token differ.
                cbbf.ExeParameters = "&USR &PASS VFR &FOLIONUMBER"
                cbbf.ProcessType = CLS_ButtonInfo.eType.Programa
                cbbf.Prompt = "Ver XML"
                ' The button is saved first because the icon upload needs its id.
                Dim btnid As Integer = cbb.Save(cbbf)
                ' The embedded PNG resource is written to eFacturasTMP under the current
                ' directory, uploaded and then deleted. Any failure is swallowed and leaves the
                ' button without an icon, and since the button then exists, a rerun does not retry
                ' the upload.
                Try
                    'Tratamos de guardar la imagen
                    Dim tmpDir As String = Path.Combine(Environment.CurrentDirectory, "eFacturasTMP")
                    If Not Directory.Exists(tmpDir) Then Directory.CreateDirectory(tmpDir)
                    ' The timestamp in the file name keeps files from different runs apart. The
                    ' PDF buttons' icons also use the DocViz prefix.
                    Dim fName As String = Path.Combine(tmpDir, $"DocVer{DateTime.Now.ToString("yyyyMMddHHmmss")}.png")
                    CLS_FileAccess.WriteFile(fName, CLS_Image.ConvertImageToByteArray(My.Resources.ExportXML, System.Drawing.Imaging.ImageFormat.Png))
                    cbb.UploadIconImageFile(btnid, fName, gUsuario.Iniciales)
                    File.Delete(fName)
                Catch ex As Exception
                    'Se ignora el error.
                End Try

            End If

            Dim cbbfV As New CLS_ButtonInfo With {.ProgramName = CLS_ButtonInfo.eProgramName.GestionDeFacturas.ToString,
                                               .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.FacturaRecibida.ToString,
                                               .IdConfiguracion = cbid,
                                               .Description = "Visualizar XML"}
            lbtls = cbb.FindBy(cbbfV)
            If lbtls Is Nothing OrElse lbtls.Count <= 0 Then
                cbbfV.ExeFullPath = "eFacturas.exe"
                cbbfV.ExeParameters = "&USR &PASS MFR &FOLIONUMBER"
                cbbfV.ProcessType = CLS_ButtonInfo.eType.Programa
                cbbfV.Prompt = "Visualizar XML"
                Dim btnid As Integer = cbb.Save(cbbfV)
                Try
                    'Tratamos de guardar la imagen
                    Dim tmpDir As String = Path.Combine(Environment.CurrentDirectory, "eFacturasTMP")
                    If Not Directory.Exists(tmpDir) Then Directory.CreateDirectory(tmpDir)
                    Dim fName As String = Path.Combine(tmpDir, $"DocViz{DateTime.Now.ToString("yyyyMMddHHmmss")}.png")
                    CLS_FileAccess.WriteFile(fName, CLS_Image.ConvertImageToByteArray(My.Resources.Bitacora, System.Drawing.Imaging.ImageFormat.Png))
                    cbb.UploadIconImageFile(btnid, fName, gUsuario.Iniciales)
                    File.Delete(fName)
                Catch ex As Exception
                    'Se ignora el error.
                End Try
            End If

            Dim cbbpdf As New CLS_ButtonInfo With {.ProgramName = CLS_ButtonInfo.eProgramName.GestionDeFacturas.ToString,
                                               .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.FacturaRecibida.ToString,
                                               .IdConfiguracion = cbid,
                                               .Description = "Exportar PDF"}
            lbtls = cbb.FindBy(cbbpdf)
            If lbtls Is Nothing OrElse lbtls.Count <= 0 Then
                cbbpdf.ExeFullPath = "eFacturas.exe"
                cbbpdf.ExeParameters = "&USR &PASS EXPORTPDF &NUM_DOC"
                cbbpdf.ProcessType = CLS_ButtonInfo.eType.Programa
                cbbpdf.Prompt = "Exportar PDF"
                Dim btnid As Integer = cbb.Save(cbbpdf)
                Try
                    'Tratamos de guardar la imagen
                    Dim tmpDir As String = Path.Combine(Environment.CurrentDirectory, "eFacturasTMP")
                    If Not Directory.Exists(tmpDir) Then Directory.CreateDirectory(tmpDir)
                    Dim fName As String = Path.Combine(tmpDir, $"DocViz{DateTime.Now.ToString("yyyyMMddHHmmss")}.png")
                    CLS_FileAccess.WriteFile(fName, CLS_Image.ConvertImageToByteArray(My.Resources.PDF, System.Drawing.Imaging.ImageFormat.Png))
                    cbb.UploadIconImageFile(btnid, fName, gUsuario.Iniciales)
                    File.Delete(fName)
                Catch ex As Exception
                    'Se ignora el error.
                End Try
            End If

            ' ****** Segundo conjunto
            Dim cbp As CLS_SubsetInfo = subsetBAL.GetSubSetConfiguration(ClaveSubConjuntoFirmasFacturasRecibidasFirmadas)
            If cbp Is Nothing Then cbp = New CLS_SubsetInfo
            ' basesourceId is reused below for the third subset's report id.
            Dim basesourceId As Integer = BasicReportBAL.ReporteBaseFirmasDeFacturasRecibidasFirmadas(cicloID)
            With cbp
                .AllowDelete = False
                .AllowEdit = False
                .AllowEditOnGrid = False
                .AllowNew = False
                .IdCicloDeFirmas = cicloID
                .Code = ClaveSubConjuntoFirmasFacturasRecibidasFirmadas
                .DisplayEmailButton = True
                .DisplayExcelButton = True
                .ReadOnly = True
                .DisplayPreviewButton = True
                .SourceId = basesourceId
                .SourceType = CLS_SubsetInfo.eSubSetSourceType.Report
                .Title = "Firmas realizadas de las facturas"
            End With
            ' The signed subset gets the same three buttons keyed to its own id, so identical
            ' descriptions in different subsets do not match each other in FindBy.
            Dim cbpid As Integer = subsetBAL.Save(cbp)
            ' botones para conjunto Firmas Realizadas
            'Ver XML
            Dim cbcf As New CLS_ButtonInfo With {.ProgramName = CLS_ButtonInfo.eProgramName.GestionDeFacturas.ToString,
                                               .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.FacturaRecibida.ToString,
                                               .IdConfiguracion = cbpid,
                                               .Description = "Ver XML"}
            lbtls = cbb.FindBy(cbcf)
            If lbtls Is Nothing OrElse lbtls.Count <= 0 Then
                cbcf.ExeFullPath = "eFacturas.exe"
                cbcf.ExeParameters = "&USR &PASS VFR &FOLIONUMBER"
                cbcf.ProcessType = CLS_ButtonInfo.eType.Programa
                cbcf.Prompt = "Ver XML"
                Dim btnid As Integer = cbb.Save(cbcf)
                Try
                    'Tratamos de guardar la imagen
                    Dim tmpDir As String = Path.Combine(Environment.CurrentDirectory, "eFacturasTMP")
                    If Not Directory.Exists(tmpDir) Then Directory.CreateDirectory(tmpDir)
                    Dim fName As String = Path.Combine(tmpDir, $"DocVer{DateTime.Now.ToString("yyyyMMddHHmmss")}.png")
                    CLS_FileAccess.WriteFile(fName, CLS_Image.ConvertImageToByteArray(My.Resources.ExportXML, System.Drawing.Imaging.ImageFormat.Png))
                    cbb.UploadIconImageFile(btnid, fName, gUsuario.Iniciales)
                    File.Delete(fName)
                Catch ex As Exception
                    'Se ignora el error.
                End Try
            End If
            ' Visualizar XML.
            Dim cbbV As New CLS_ButtonInfo With {.ProgramName = CLS_ButtonInfo.eProgramName.GestionDeFacturas.ToString,
                                               .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.FacturaRecibida.ToString,
                                               .IdConfiguracion = cbpid,
                                               .Description = "Visualizar XML"}
            lbtls = cbb.FindBy(cbbV)
            If lbtls Is Nothing OrElse lbtls.Count <= 0 Then
                cbbV.ExeFullPath = "eFacturas.exe"
                cbbV.ExeParameters = "&USR &PASS MFR &FOLIONUMBER"
                cbbV.ProcessType = CLS_ButtonInfo.eType.Programa
                cbbV.Prompt = "Visualizar XML"
                Dim btnid As Integer = cbb.Save(cbbV)
                Try
                    'Tratamos de guardar la imagen
                    Dim tmpDir As String = Path.Combine(Environment.CurrentDirectory, "eFacturasTMP")
                    If Not Directory.Exists(tmpDir) Then Directory.CreateDirectory(tmpDir)
                    Dim fName As String = Path.Combine(tmpDir, $"DocViz{DateTime.Now.ToString("yyyyMMddHHmmss")}.png")
                    CLS_FileAccess.WriteFile(fName, CLS_Image.ConvertImageToByteArray(My.Resources.Bitacora, System.Drawing.Imaging.ImageFormat.Png))
                    cbb.UploadIconImageFile(btnid, fName, gUsuario.Iniciales)
                    File.Delete(fName)
                Catch ex As Exception
                    'Se ignora el error.
                End Try
            End If

            ' Exportar PDF.
            Dim cbbpdfV As New CLS_ButtonInfo With {.ProgramName = CLS_ButtonInfo.eProgramName.GestionDeFacturas.ToString,
                                               .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.FacturaRecibida.ToString,
                                               .IdConfiguracion = cbpid,
                                               .Description = "Exportar PDF"}
            lbtls = cbb.FindBy(cbbpdfV)
            If lbtls Is Nothing OrElse lbtls.Count <= 0 Then
                cbbpdfV.ExeFullPath = "eFacturas.exe"
                cbbpdfV.ExeParameters = "&USR &PASS EXPORTPDF &NUM_DOC"
                cbbpdfV.ProcessType = CLS_ButtonInfo.eType.Programa
                cbbpdfV.Prompt = "Exportar PDF"
                Dim btnid As Integer = cbb.Save(cbbpdfV)
                Try
                    'Tratamos de guardar la imagen
                    Dim tmpDir As String = Path.Combine(Environment.CurrentDirectory, "eFacturasTMP")
                    If Not Directory.Exists(tmpDir) Then Directory.CreateDirectory(tmpDir)
                    Dim fName As String = Path.Combine(tmpDir, $"DocViz{DateTime.Now.ToString("yyyyMMddHHmmss")}.png")
                    CLS_FileAccess.WriteFile(fName, CLS_Image.ConvertImageToByteArray(My.Resources.PDF, System.Drawing.Imaging.ImageFormat.Png))
                    cbb.UploadIconImageFile(btnid, fName, gUsuario.Iniciales)
                    File.Delete(fName)
                Catch ex As Exception
                    'Se ignora el error.
                End Try
            End If

            ' ****** Tercer conjunto
            Dim cbz As CLS_SubsetInfo = subsetBAL.GetSubSetConfiguration(ClaveSubConjuntoFirmasFacturasRecibidasPorFirmar)
            If cbz Is Nothing Then cbz = New CLS_SubsetInfo
            ' The pending-signatures report id overwrites basesourceId, which the second subset
            ' has already used.
            basesourceId = BasicReportBAL.ReporteBaseFirmasDeFacturasRecibidasPorRealizar(cicloID)
            With cbz
                .AllowDelete = False
                .AllowEdit = False
                .AllowEditOnGrid = False
                .AllowNew = False
                .IdCicloDeFirmas = cicloID
                .Code = ClaveSubConjuntoFirmasFacturasRecibidasPorFirmar
                .DisplayEmailButton = True
                .DisplayExcelButton = True
                .ReadOnly = True
                .DisplayPreviewButton = True
                .SourceId = basesourceId
                .SourceType = CLS_SubsetInfo.eSubSetSourceType.Report
                .Title = "Firmas por realizar de las facturas"
            End With
            ' cbzid keys the third subset's three buttons.
            Dim cbzid As Integer = subsetBAL.Save(cbz)

            Dim cbcx As New CLS_ButtonInfo With {.ProgramName = CLS_ButtonInfo.eProgramName.GestionDeFacturas.ToString,
                                               .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.FacturaRecibida.ToString,
                                               .IdConfiguracion = cbzid,
                                               .Description = "Ver XML"}
            lbtls = cbb.FindBy(cbcx)
            If lbtls Is Nothing OrElse lbtls.Count <= 0 Then
                cbcx.ExeFullPath = "eFacturas.exe"
                cbcx.ExeParameters = "&USR &PASS VFR &FOLIONUMBER"
                cbcx.ProcessType = CLS_ButtonInfo.eType.Programa
                cbcx.Prompt = "Ver XML"
                Dim btnid As Integer = cbb.Save(cbcx)
                Try
                    'Tratamos de guardar la imagen
                    Dim tmpDir As String = Path.Combine(Environment.CurrentDirectory, "eFacturasTMP")
                    If Not Directory.Exists(tmpDir) Then Directory.CreateDirectory(tmpDir)
                    Dim fName As String = Path.Combine(tmpDir, $"DocVer{DateTime.Now.ToString("yyyyMMddHHmmss")}.png")
                    CLS_FileAccess.WriteFile(fName, CLS_Image.ConvertImageToByteArray(My.Resources.ExportXML, System.Drawing.Imaging.ImageFormat.Png))
                    cbb.UploadIconImageFile(btnid, fName, gUsuario.Iniciales)
                    File.Delete(fName)
                Catch ex As Exception
                    'Se ignora el error.
                End Try

            End If

            'boton: visualizar XML
            Dim cbVx As New CLS_ButtonInfo With {.ProgramName = CLS_ButtonInfo.eProgramName.GestionDeFacturas.ToString,
                                               .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.FacturaRecibida.ToString,
                                               .IdConfiguracion = cbzid,
                                               .Description = "Visualizar XML"}
            lbtls = cbb.FindBy(cbVx)
            If lbtls Is Nothing OrElse lbtls.Count <= 0 Then
                cbVx.ExeFullPath = "eFacturas.exe"
                cbVx.ExeParameters = "&USR &PASS MFR &FOLIONUMBER"
                cbVx.ProcessType = CLS_ButtonInfo.eType.Programa
                cbVx.Prompt = "Visualizar XML"
                Dim btnid As Integer = cbb.Save(cbVx)
                Try
                    'Tratamos de guardar la imagen
                    Dim tmpDir As String = Path.Combine(Environment.CurrentDirectory, "eFacturasTMP")
                    If Not Directory.Exists(tmpDir) Then Directory.CreateDirectory(tmpDir)
                    Dim fName As String = Path.Combine(tmpDir, $"DocViz{DateTime.Now.ToString("yyyyMMddHHmmss")}.png")
                    CLS_FileAccess.WriteFile(fName, CLS_Image.ConvertImageToByteArray(My.Resources.Bitacora, System.Drawing.Imaging.ImageFormat.Png))
                    cbb.UploadIconImageFile(btnid, fName, gUsuario.Iniciales)
                    File.Delete(fName)
                Catch ex As Exception
                    'Se ignora el error.
                End Try
            End If

            Dim cbVp As New CLS_ButtonInfo With {.ProgramName = CLS_ButtonInfo.eProgramName.GestionDeFacturas.ToString,
                                               .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.FacturaRecibida.ToString,
                                               .IdConfiguracion = cbzid,
                                               .Description = "Exportar PDF"}
            lbtls = cbb.FindBy(cbVp)
            If lbtls Is Nothing OrElse lbtls.Count <= 0 Then
                cbVp.ExeFullPath = "eFacturas.exe"
                cbVp.ExeParameters = "&USR &PASS EXPORTPDF &NUM_DOC"
                cbVp.ProcessType = CLS_ButtonInfo.eType.Programa
                cbVp.Prompt = "Exportar PDF"
                Dim btnid As Integer = cbb.Save(cbVp)
                Try
                    'Tratamos de guardar la imagen
                    Dim tmpDir As String = Path.Combine(Environment.CurrentDirectory, "eFacturasTMP")
                    If Not Directory.Exists(tmpDir) Then Directory.CreateDirectory(tmpDir)
                    Dim fName As String = Path.Combine(tmpDir, $"DocViz{DateTime.Now.ToString("yyyyMMddHHmmss")}.png")
                    CLS_FileAccess.WriteFile(fName, CLS_Image.ConvertImageToByteArray(My.Resources.PDF, System.Drawing.Imaging.ImageFormat.Png))
                    cbb.UploadIconImageFile(btnid, fName, gUsuario.Iniciales)
                    File.Delete(fName)
                Catch ex As Exception
                    'Se ignora el error.
                End Try
            End If
        End If

        ' Reached whether or not the book existed, so True does not confirm that the cycle was
        ' built.
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Delegates to a new DAO rather than the instance one and returns the DAO's Boolean as it is.
    ''' </summary>
    Public Function UpdateReferencia(ByVal uuid As String, ByVal docsap As String, ByVal referencia As String) As Boolean
        Dim recComprobanteDao As New CLS_ReceivedComprobanteDAO
        Return recComprobanteDao.UpdateReferencia(uuid, docsap, referencia)

    End Function

    ''' <summary>
    ''' Adds ten text columns to the header table of the BookName book, in one batch, when they are
    ''' missing. COL_LENGTH returns NULL for a non-existent column, so each ALTER runs only for
    ''' absent columns and reruns add nothing. Any exception is swallowed and reported as False.
    ''' </summary>
    Public Function Addcolumns() As Boolean

        Try
            Dim sqlS As New StringBuilder
            Dim MDao As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            ' The physical header table name is resolved from the book name through CLS_MAESTRA,
            ' using this instance's connection string.
            Dim headerTableName As String = MDao.GetHeaderTableName(BookName)

            ' Acciones del query.
            With sqlS
                .AppendLine("IF COL_LENGTH('" & headerTableName & "','DocSAP') IS NULL BEGIN")
                .AppendLine("ALTER TABLE " & headerTableName & " ADD DocSAP nvarchar(250)")
                .AppendLine("END")

                .AppendLine("IF COL_LENGTH('" & headerTableName & "','MonSap') IS NULL BEGIN")
                .AppendLine("ALTER TABLE " & headerTableName & " ADD MonSap nvarchar(250)")
                .AppendLine("END")

                .AppendLine("IF COL_LENGTH('" & headerTableName & "','ImporteSap') IS NULL BEGIN")
                .AppendLine("ALTER TABLE " & headerTableName & " ADD ImporteSap nvarchar(250)")
                .AppendLine("END")

                .AppendLine("IF COL_LENGTH('" & headerTableName & "','FhaInicialXML') IS NULL BEGIN")
                .AppendLine("ALTER TABLE " & headerTableName & " ADD FhaInicialXML nvarchar(250)")
                .AppendLine("END")


                .AppendLine("IF COL_LENGTH('" & headerTableName & "','EstatusIniSat') IS NULL BEGIN")
                .AppendLine("ALTER TABLE " & headerTableName & " ADD EstatusIniSat nvarchar(250)")
                .AppendLine("END")

                .AppendLine("IF COL_LENGTH('" & headerTableName & "','Referencia') IS NULL BEGIN")
                .AppendLine("ALTER TABLE " & headerTableName & " ADD Referencia nvarchar(250)")
                .AppendLine("END")

                .AppendLine("IF COL_LENGTH('" & headerTableName & "','FechaActualizacionSAT') IS NULL BEGIN")
                .AppendLine("ALTER TABLE " & headerTableName & " ADD FechaActualizacionSAT nvarchar(250)")
                .AppendLine("END")

                .AppendLine("IF COL_LENGTH('" & headerTableName & "','EstatusSAT') IS NULL BEGIN")
                .AppendLine("ALTER TABLE " & headerTableName & " ADD EstatusSAT nvarchar(250)")
                .AppendLine("END")

                .AppendLine("IF COL_LENGTH('" & headerTableName & "','Mensaje') IS NULL BEGIN")
                ' Mensaje and Observaciones are nvarchar(max); the other eight columns are
                ' nvarchar(250).
                .AppendLine("ALTER TABLE " & headerTableName & " ADD Mensaje nvarchar(max)")
                .AppendLine("END")


                .AppendLine("IF COL_LENGTH('" & headerTableName & "','Observaciones') IS NULL BEGIN")
                .AppendLine("ALTER TABLE " & headerTableName & " ADD Observaciones nvarchar(max)")
                .AppendLine("END")
            End With

            'Ejecuta la actualizacion a la tabla solo si los campos no existen
            Return SqlHelper.ExecuteNonQuery(sqlS.ToString, ConnectionString) <> 0

        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' This wrapper and the ones below call the instance DAO. On failure they throw a new Exception
    ''' whose message is the method name followed by the original message, without an
    ''' InnerException.
    ''' </summary>
    Public Function GetComprobante(ByVal UUID As String) As CLS_ComprobanteInfo
        Try
            Return ReceivedComprobanteDAL.GetComprobante(UUID)
        Catch ex As Exception
            Throw New Exception(String.Format("GetComprobante: {0}", ex.Message))
        End Try
    End Function

    Public Function GetXml(ByVal UUID As String) As String
        Try
            Return ReceivedComprobanteDAL.GetXml(UUID)
        Catch ex As Exception
            Throw New Exception(String.Format("GetXml: {0}", ex.Message))
        End Try
    End Function

    Public Function GetXmlAcuseCancelado(ByVal UUID As String) As String
        Try
            Return ReceivedComprobanteDAL.GetXmlAcuseCancelado(UUID)
        Catch ex As Exception
            Throw New Exception(String.Format("GetXmlAcuseCancelado: {0}", ex.Message))
        End Try
    End Function

    Public Function ExisteComprobante(ByVal UUID As String) As Boolean
        Try
            Return ReceivedComprobanteDAL.ExisteComprobante(UUID)
        Catch ex As Exception
            Throw New Exception(String.Format("ExisteComprobante: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Passes the whole UUID list to the DAO in one call; how a partly present list is answered is
    ''' decided there.
    ''' </summary>
    Public Function ExisteListaComprobante(ByVal UUIDList As List(Of String)) As Boolean
        Try
            Return ReceivedComprobanteDAL.ExisteListaComprobante(UUIDList)
        Catch ex As Exception
            Throw New Exception(String.Format("ExisteListaComprobante: {0}", ex.Message))
        End Try
    End Function

    Public Function GetPendingCFD() As DataTable
        Try
            Return ReceivedComprobanteDAL.GetPendingCFD()
        Catch ex As Exception
            Throw New Exception(String.Format("GetPendingCFD: {0}", ex.Message))
        End Try
    End Function

#Region "Reporte consolidado de recepción de documentos"
    ''' <summary>
    ''' Placeholder tokens for email bodies. Among the templates built in this class, only
    ''' ResultTable appears, inside the two import-result bodies.
    ''' </summary>
    Public Class EmailVariables
        'Variables del correo del REPORTE CONSOLIDADO DE DOCUMENTOS RECIBIDOS
        Public Const ResultTable As String = "{@ResultTable}"
        Public Const CompanyName As String = "{@CompanyName}"
        Public Const SupplierRFC As String = "{@EmisorRFC}"
        Public Const SupplierName As String = "{@EmisorRazonSocial}"
        Public Const SupplierUserName As String = "{@UserName}"
        Public Const SupplierPassword As String = "{@Password}"
        Public Const FolioNumber As String = "{@FolioNumber}"
        Public Const FolioSerie As String = "{@FolioSerie}"
    End Class

    ''' <summary>
    ''' Names of the two consolidated-report templates. SendReceivedReport picks RecibidosImportados
    ''' for the Importados type and RecibidosConError for any other type.
    ''' </summary>
    Public Structure EmailTemplateNames
        Public Const RecibidosImportados As String = "RecibidosImportados"
        Public Const RecibidosConError As String = "RecibidosConError"
    End Structure

    ''' <summary>
    ''' Creates each consolidated-report template only when its lookup returns Nothing and leaves
    ''' existing templates untouched. Any error is appended to Email_Log.txt in the current
    ''' directory and not rethrown, so callers see no failure.
    ''' </summary>
    Public Shared Sub VerifyMailTemplate()
        Try
            Dim templateBAL As New CLS_EmailTemplate

            'REPORTE CONSOLIDADO DE RECEPCIÓN Y VALIDACIÓN
            Dim templateInfo As CLS_EmailTemplateInfo = templateBAL.GetEmailTemplate(EmailTemplateNames.RecibidosImportados)
            If templateInfo Is Nothing Then
                templateInfo = New CLS_EmailTemplateInfo
                With templateInfo
                    .Name = EmailTemplateNames.RecibidosImportados
                    .EmailSender = "notificaciones@empresa.example"
                    .DisplayName = "ValidaNet"
                    .Subject = "Reporte consolidado de recepción y validación."
                    ' The last two format arguments are empty strings, so the body is just the
                    ' greeting plus the description line. SendReceivedReport may append a no-data
                    ' line at send time.
                    .Body = String.Format("{0}{1}{2}{3}",
                                      "<font>A quien corresponda:</font><br><br>",
                                      "<font>Relación de documentos recibidos de todas las sociedades en ValidaNet.</font><br><br><br>", "", "")

                End With
                templateBAL.Save(templateInfo)
            End If

            'REPORTE CONSOLIDADO DE RECEPCIÓN Y VALIDACIÓN POR INCIDENCIAS EN VALIDACIÓN
            templateInfo = templateBAL.GetEmailTemplate(EmailTemplateNames.RecibidosConError)
            If templateInfo Is Nothing Then
                templateInfo = New CLS_EmailTemplateInfo
                With templateInfo
                    .Name = EmailTemplateNames.RecibidosConError
                    .EmailSender = "notificaciones@empresa.example"
                    .DisplayName = "ValidaNet"
                    .Subject = "Reporte consolidado de recepción y validación por incidencias en validación."
                    .Body = String.Format("{0}{1}{2}{3}",
                                      "<font>A quien corresponda:</font><br><br>",
                                      "<font>Relación de documentos recibidos con ERRORES de todas las sociedades en ValidaNet.</font><br><br><br>", "", "")

                End With
                templateBAL.Save(templateInfo)
            End If


        Catch ex As Exception
            File.AppendAllLines("Email_Log.txt", {$"{Now.ToString} ChangeProjectAndGetData: {ex.Message}"})
        End Try
    End Sub

    ''' <summary>
    ''' Sends the consolidated report for one date and report type. Checks run in this order:
    ''' general configuration, a valid SMTP login (which is also the sender address), interface
    ''' configuration, and at least one valid recipient. The first three checks throw; an empty
    ''' recipient list simply ends the method without sending.
    ''' </summary>
    Public Shared Sub SendReceivedReport(ByVal _fecha As DateTime, ByVal tipoReporte As CLS_ReceivedComprobanteDAO.TipoReporteRecibidos)
        Try
            'Parametros de la consulta
            'Validar la configuración general, y que tenga correo de salida config
            Dim configBAL As New CLS_ClientConfiguration
            Dim configEstuder As CLS_EstuderConfigurationInfo = configBAL.GetConfig

            If configEstuder Is Nothing Then
                Throw New Exception("No se encontró la configuración general de MINETRA (F5)")
            End If
            If String.IsNullOrWhiteSpace(configEstuder.SmtpLogin) OrElse
                Not CLS_Email.IsValidEmailAddress(configEstuder.SmtpLogin) Then
                Throw New Exception("No está configurado el correo de salida (F5), o no es un correo válido")
            End If

            'validar que esté configurado ValidaNet
            Dim _cfgBAL1 As Object = New CLS_InterfaseBetaConfigBAL
            ' _cfgBAL1 is declared As Object, so LoadConfiguration is resolved by late binding at
            ' run time.
            Dim _cfg1 As CLS_InterfaseBetaConfigInfo = _cfgBAL1.LoadConfiguration
            If _cfg1 Is Nothing Then
                Throw New Exception("No está configurado ValidaNet.")
            End If

            'validar que los recipientes sean válidos
            'Caso contrario no enviamos correo: No hay a quien 

            Dim recipientsList As New List(Of String)
            'Agregar destinatarios de correo
            'Filtrar direcciones que no sean correos
            If Not String.IsNullOrWhiteSpace(_cfg1.EmailForResults) Then
                ' EmailForResults is a semicolon-separated list. Empty parts are dropped by the
                ' split, and blank or malformed entries are skipped. For example, two addresses
                ' separated by ";;" give two recipients. Entries are not trimmed before
                ' validation.
                Dim recipAddress As String() = _cfg1.EmailForResults.Split(New String() {";"},
                                                            StringSplitOptions.RemoveEmptyEntries)
                For Each recipientAddress As String In recipAddress
                    If Not String.IsNullOrWhiteSpace(recipientAddress) AndAlso
                            CLS_Email.IsValidEmailAddress(recipientAddress) Then
                        recipientsList.Add(recipientAddress)
                    End If
                Next
            End If
            If recipientsList.Count > 0 Then
                Dim templateBAL As New CLS_EmailTemplate
                Dim templateInfo As CLS_EmailTemplateInfo =
                    templateBAL.GetEmailTemplate(If(tipoReporte = CLS_ReceivedComprobanteDAO.TipoReporteRecibidos.Importados,
                                                    EmailTemplateNames.RecibidosImportados,
                                                    EmailTemplateNames.RecibidosConError))
                If templateInfo Is Nothing Then
                    Throw New Exception($"No se encontró la plantilla de correo: {If(tipoReporte = CLS_ReceivedComprobanteDAO.TipoReporteRecibidos.Importados, EmailTemplateNames.RecibidosImportados, EmailTemplateNames.RecibidosConError)}")
                End If

                Dim attachFiles As New List(Of String)
                'Opcional: Si existe el reporte agregarlo como archivo
                Dim excelFileName As String = String.Format("{0}.xls", Now.ToString("yyyyMMddHHmmssfff"))
                Dim excelFilePath As String = Path.Combine(Environment.CurrentDirectory, "Temp")
                Dim excelFullFileame As String = Path.Combine(excelFilePath, excelFileName)
                Dim dsExcel As DataSet = GetMultiCompanyReceivedData(_fecha, tipoReporte)

                ' A Nothing result (no multi-company configuration) and an empty DataSet (no
                ' project had rows) both take the else branch, which adds the no-data line to the
                ' in-memory body and sends without an attachment.
                If dsExcel IsNot Nothing AndAlso dsExcel.Tables.Count > 0 Then
                    If Not Directory.Exists(excelFilePath) Then
                        Directory.CreateDirectory(excelFilePath)
                    End If
                    ' The file is attached only when generarExcel reports success.
                    If generarExcel(dsExcel,
                            excelFilePath,
                            Path.GetFileNameWithoutExtension(excelFileName), tipoReporte) Then
                        attachFiles.Add(excelFullFileame)
                    End If
                Else
                    'No hay archivo para generar reporte
                    'Se manda mensaje en correo indicando que no hay reporte para la fecha
                    templateInfo.Body &= "<font>No hay información para mostrar en la fecha indicada</font><br><br><br>"
                End If

                ' The Finally block deletes the workbook whether or not sending succeeds, and a
                ' failed delete is ignored so it cannot replace the send error.
                Try
                    'Envio de correo
                    CLS_Email.SendEmailMessage(configEstuder.SmtpServer,
                                            configEstuder.SmtpPort,
                                            configEstuder.SmtpLogin,
                                            configEstuder.SmtpPass,
                                            configEstuder.SmtpLogin,
                                            templateInfo.DisplayName,
                                            recipientsList, templateInfo.Subject, templateInfo.Body, False, True,
                                            attachFiles, configEstuder.SmtpSSL)
                Finally
                    'Eliminar archivo excel
                    Try
                        If File.Exists(excelFullFileame) Then File.Delete(excelFullFileame)
                    Catch
                    End Try
                End Try
            End If

        Catch ex As Exception
            ' Every failure, including the configuration checks above, reaches the caller as one
            ' Exception prefixed with the method name.
            Throw New Exception($"SendReceivedReport: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Collects one DataTable per configured project for the given date and type. Returns Nothing
    ''' when there is no configuration or no project, and an empty DataSet when projects exist but
    ''' none has rows.
    ''' </summary>
    Public Shared Function GetMultiCompanyReceivedData(ByVal Fecha As DateTime, ByVal tipoReporte As CLS_ReceivedComprobanteDAO.TipoReporteRecibidos) As DataSet
        Try
            'Cargar config, obtener los proyectos
            ' por cada proyecto verificar si hay sociedades por generar reportes
            ' Recuperar la bd del proyecto
            ' Verificar las afectaciones en la tabla
            ' Agregar datos al dataset

            Dim multicompanyInfo As CLS_MultiCompanyConfigInfo = CLS_MultiCompanyConfigInfo.LoadConfig
            If multicompanyInfo IsNot Nothing AndAlso
                   multicompanyInfo.ProjectsConfigList.Count > 0 Then
                Dim result As New DataSet()

                For Each projconfig As CLS_MultiCompanyConfigInfo.ProjectConfigInfo In multicompanyInfo.ProjectsConfigList
                    ' Each project is queried on its own database, through the connection string
                    ' resolved from its ProjectId.
                    Dim ConnectionString As String = GetProjectConnectionString(projconfig.ProjectId)
                    Dim dt As DataTable = CLS_ReceivedComprobanteDAO.GetReceivedData(Fecha, tipoReporte, ConnectionString)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        If tipoReporte = CLS_ReceivedComprobanteDAO.TipoReporteRecibidos.Errores Then
                            ' For the error report, the Fecha column is removed before the table
                            ' is added.
                            dt.Columns.Remove("Fecha")
                        End If
                        ' The table is named after the project's RFC, which later becomes the
                        ' worksheet name. DataSet table names must be unique, so two projects with
                        ' the same RFC would make Tables.Add throw.
                        dt.TableName = projconfig.RFC
                        result.Tables.Add(dt)
                    End If
                Next
                Return result
            End If

            Return Nothing
        Catch ex As Exception
            Throw New Exception($"GetMultiCompanyReceivedData: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Writes each table of the DataSet to its own worksheet and saves the workbook in
    ''' SpreadsheetGear's Excel8 (.xls) format at mod_path_(path) &amp; fileName &amp; ".xls".
    ''' Returns False without writing when the DataSet, the path or the name is missing, or when the
    ''' name is blank.
    ''' </summary>
    Private Shared Function generarExcel(ByVal dsXls As DataSet, ByVal path As String, ByVal fileName As String, tipoReporte As CLS_ReceivedComprobanteDAO.TipoReporteRecibidos) As Boolean
        Try
            Dim filename2 As String
            Dim wb As SpreadsheetGear.IWorkbook

            If dsXls IsNot Nothing AndAlso path IsNot Nothing AndAlso fileName IsNot Nothing AndAlso fileName.Trim <> "" Then
                wb = SpreadsheetGear.Factory.GetWorkbook(System.Globalization.CultureInfo.CurrentCulture)
                Dim index As Integer = 0

                Dim letras As Char() = "ABCDEFGHIJKLMNOPQRSTUVWXYZ".ToCharArray

                For Each table As DataTable In dsXls.Tables
                    ' A new workbook already holds one sheet, so a sheet is added only from the
                    ' second table on, which keeps Worksheets(index) aligned with the current
                    ' table.
                    If index <> 0 Then
                        wb.Worksheets.Add()
                    End If
                    Dim wbSheet As SpreadsheetGear.IWorksheet = wb.Worksheets(index)

                    Dim rrr As SpreadsheetGear.IRange = wbSheet.Cells("A1")
                    rrr.CopyFromDataTable(table, SpreadsheetGear.Data.SetDataFlags.None)
                    ' The header row is bolded from A to the letter of the last column; for
                    ' example, 5 columns give A1:E1. Because the letter comes from letras, this
                    ' works for at most 26 columns, and a 27th column puts the index out of range.
                    rrr(String.Format("A1:{0}1", letras(table.Columns.Count - 1).ToString)).Font.Bold = True

                    ' Whole columns are formatted because of EntireColumn. For Importados, A2:Bn
                    ' formats both columns A and B as dates; for the error report only column A.
                    ' The next line applies the currency format to column H or G, respectively.
                    rrr(String.Format("A2:{0}{1}", If(tipoReporte = CLS_ReceivedComprobanteDAO.TipoReporteRecibidos.Importados, "B", "A"), table.Rows.Count.ToString)).EntireColumn.NumberFormat = "DD/MM/YYYY"
                    rrr(String.Format("{0}2:{0}{1}", If(tipoReporte = CLS_ReceivedComprobanteDAO.TipoReporteRecibidos.Importados, "H", "G"), table.Rows.Count.ToString)).EntireColumn.NumberFormat = "$#,##0.#0"

                    wbSheet.UsedRange.Columns.AutoFit()
                    ' Sheet names are the table names, that is, the company RFCs.
                    wbSheet.Name = table.TableName
                    index += 1
                Next


                filename2 = mod_path_(path) & fileName & ".xls"
                wb.SaveAs(filename2, SpreadsheetGear.FileFormat.Excel8)
                wb.Close()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Console.WriteLine($"generarExcel: {ex.ToString}")
            Throw ex
        End Try
    End Function
#End Region

#Region "Creación de la estructura de Subconjuntos"
    ''' <summary>
    ''' Returns the subset with code SubSet-FactByOC, creating it on first use from a report found
    ''' by a fixed name. Returns Nothing when the subset does not exist and the report id is not
    ''' positive. A newly created subset starts with an empty Processes list.
    ''' </summary>
    Public Function GetOrCreateSubsetOC() As CLS_SubsetInfo
        Dim CodeSubset As String = "SubSet-FactByOC"
        Dim ReportName As String = "FacturasOC"
        GetOrCreateSubsetOC = Nothing

        'Validar si ya existe el subset.
        Dim subsetBAL As New CLS_SubSet
        Dim subSetConfiguration As CLS_SubsetInfo = subsetBAL.GetSubSetConfiguration(CodeSubset)
        'En caso de existir regresa, sino crea el subset.
        If subSetConfiguration IsNot Nothing Then
            GetOrCreateSubsetOC = subSetConfiguration
        Else
            '-- INICIALIZA.
            'Validar el reporte por descripcion "ValidaNET_FacturasConOC"
            Dim reportBAL As New CLS_ReportBAL
            ' The report is found by name. A zero or negative id means it is missing, and then no
            ' subset is created.
            Dim intReporte = reportBAL.GetId("ValidaNET_FacturasConOC")
            If intReporte > 0 Then
                '-- Conjunto.
                subSetConfiguration = New CLS_SubsetInfo
                subSetConfiguration.Processes = New List(Of CLS_SubsetProcessInfo)
                With subSetConfiguration
                    .AllowEdit = False
                    .AllowNew = False
                    .Code = CodeSubset
                    .DisplayEmailButton = False
                    .DisplayExcelButton = True
                    .DisplayPreviewButton = True
                    .MultiSelect = True
                    .SourceId = intReporte
                    .SourceType = CLS_SubsetInfo.eSubSetSourceType.Report
                    .Title = "Facturas con Orden de compras"
                End With
                ' The id returned by Save is written back, so the caller receives the subset with
                ' its stored id.
                subSetConfiguration.Id = subsetBAL.Save(subSetConfiguration)
                GetOrCreateSubsetOC = subSetConfiguration
            Else

            End If

        End If


    End Function

    ''' <summary>
    ''' Builds a one-entry process list with the executable and parameters shown. Returns Nothing
    ''' only if building the entry throws.
    ''' </summary>
    Private Function Conf_ProcesosOC() As List(Of CLS_SubsetProcessInfo)
        Dim Lista As New List(Of CLS_SubsetProcessInfo)
        Try
            '-- ENVIAR A GUARDATA.
            Dim x As New CLS_SubsetProcessInfo
            With x
                .ProcessName = "Enviar a Guardata."
                .FullPath = "ValidaNET.exe"
                .Parameters = "&USR &PASS BA &UUID"
                .UpdateAfterExecution = False
                .Visible = True
            End With
            Lista.Add(x)
            '-- FIN
        Catch ex As Exception
            Return Nothing
        End Try
        Return Lista
    End Function

    ''' <summary>
    ''' Ensures one launcher button for the given subset id, identified by subset id, program,
    ''' section and prompt. An existing button is fetched but not changed or saved. A missing one is
    ''' created with order 1 and, when the resource icon resolves to an existing file, with that
    ''' icon. Returns True for any positive id, whether or not a button was created.
    ''' </summary>
    Public Function AddBotonesVisualesToSubset(ByVal IntegradorId As Integer) As Boolean
        Dim Objeto = New CLS_Funciones
        Dim _iconPath As String = ""
        Dim _idBtn As Integer = 0

        If IntegradorId > 0 Then
            Dim Pbb As New CLS_Button
            Dim Pb As New CLS_ButtonInfo
            Pb = New CLS_ButtonInfo
            Dim lbtlsx = Pbb.FindBy(Pb)
            Pb = New CLS_ButtonInfo
            With Pb
                .IdConfiguracion = IntegradorId
                .ProgramName = CLS_ButtonInfo.eProgramName.GestionDeFacturas.ToString
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.FacturaRecibida.ToString
                .Prompt = "Enviar a Guardata."
            End With
            lbtlsx = Pbb.FindBy(Pb)
            If lbtlsx IsNot Nothing AndAlso lbtlsx.Count > 0 Then
                Pb = lbtlsx.Item(0)
            End If
            If lbtlsx Is Nothing OrElse lbtlsx.Count <= 0 Then
                With Pb
                    .IdConfiguracion = IntegradorId
                    .ProgramName = CLS_ButtonInfo.eProgramName.GestionDeFacturas.ToString
                    .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.FacturaRecibida.ToString
                    .Prompt = "Enviar a Guardata."
                    .MinetraOptionType = CLS_OptionTypeInfo.eMinetraElement.NONE
                    .Description = "Mediante esta opción usted podrá enviar a guardata."
                    .ExeFullPath = "ValidaNET.exe"
                    .ExeParameters = "&USR &PASS BA &UUID"
                    .OptionTypeId = CLS_OptionTypeInfo.eMinetraElement.NONE
                    .Order = 1
                    .ProcessType = CLS_ButtonInfo.eType.Programa
                    .Enabled = True
                End With
                'Buscamos eel icono del ejecutable.
                _iconPath = Objeto.GetResourceIcon_Path("BtnEnviarGuardata")
                ' The icon path is set on the object before saving, and the image is uploaded
                ' after saving because the upload needs the new button id.
                If Not String.IsNullOrEmpty(_iconPath) AndAlso File.Exists(_iconPath) Then
                    'Guardamos los cambios en el objeto
                    Pb.IconPath = _iconPath
                End If
                _idBtn = Pbb.Save(Pb)
                If Not String.IsNullOrEmpty(_iconPath) AndAlso File.Exists(_iconPath) Then
                    'Si hay icono lo cargamos en la información del botón
                    Pbb.UploadIconImageFile(_idBtn, _iconPath, gUsuario.Iniciales)
                End If
            End If
        End If
        Return IntegradorId > 0
    End Function
#End Region
End Class
End Namespace
