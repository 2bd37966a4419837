' Written from the callers: the interface settings (gSystemConfig, xFEC640110), the Dalvatix general
' configuration, document types, payment accounts, the module installer and the central-service client.
Imports System.IO
Imports System.Xml.Serialization
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

''' <summary>Settings of the invoice interface (directories, printers, mail, interface kind).</summary>
Public Class CLS_ConfiguracionInfo
    ''' <summary>
    ''' XmlSerializer writes and reads enum members by name, so renaming or removing a member in
    ''' this or the other enums stops existing eFactInterfase.xml files from loading.
    ''' </summary>
    Public Enum eInterfaseType
        Alpha
        Zensis
        GenericMegaMax
        Soldenia
    End Enum
    Public Enum eImportProcess
        Manual
    End Enum
    Public Enum eFeedBackProcess
        Ninguno
    End Enum
    Public Enum eEncodingType
        UTF8
        [Default]
    End Enum
    ''' <summary>
    ''' XmlSerializer builds the object with the parameterless constructor and then sets only the
    ''' elements present in the file, so any element missing from an older file keeps the default
    ''' given here.
    ''' </summary>
    Public Property ModuleName As String = ""
    Public Property ApplicationDirectory As String = ""
    Public Property SucursalPrefix As String = ""
    Public Property AutoStart As Boolean
    Public Property AutomaticSendToMailFactura As Boolean
    Public Property AutomaticSendToMailNota As Boolean
    Public Property AutomaticSendToMailPagos As Boolean
    Public Property DefaultMail As String = ""
    Public Property AutomaticSendToPrinterFactura As Boolean
    Public Property AutomaticSendToPrinterNota As Boolean
    Public Property AutomaticSendToPrinterPagos As Boolean
    Public Property PrinterNameFacturas As String = ""
    Public Property PrinterNameFacturasAux As String = ""
    Public Property PrinterNameNotas As String = ""
    ''' <summary>
    ''' A file without this element loads with 1 copy, not 0, because the initializer runs before
    ''' deserialization; the same holds for NumberOfCopiesNotas and Attemps.
    ''' </summary>
    Public Property NumberOfCopiesFactura As Integer = 1
    Public Property NumberOfCopiesNotas As Integer = 1
    Public Property Attemps As Integer = 1
    Public Property InputDirectory As String = ""
    Public Property OutputDirectory As String = ""
    Public Property TempDirectory As String = ""
    Public Property AutoSaveClients As Boolean
    Public Property AutoSaveProducts As Boolean
    Public Property AutoPrintPreInvoice As Boolean
    Public Property SavePrePago As Boolean
    Public Property InterfaseType As eInterfaseType
    Public Property ImportProcess As eImportProcess
    Public Property FeedBackProcess As eFeedBackProcess
    Public Property Encoding As eEncodingType
    Public Property RfcCompany As String = ""
    Public Property EbookServer As String = ""
    Public Property EbookDatabase As String = ""
    Public Property EbookUser As String = ""
    Public Property EbookPassword As String = ""
End Class

''' <summary>Keeps the interface settings in eFactInterfase.xml in the working folder.</summary>
Public Class CLS_ConfiguracionBAL
    ''' <summary>
    ''' Shared ReadOnly, so the path is fixed from the working folder at the moment the class is
    ''' first used; changing Environment.CurrentDirectory afterwards does not move the file that
    ''' Load and Save use.
    ''' </summary>
    Private Shared ReadOnly FilePath As String = Path.Combine(Environment.CurrentDirectory, "eFactInterfase.xml")

    ''' <summary>
    ''' Returns Nothing when the file does not exist yet, so callers must handle a first run before
    ''' any Save. A file that exists but does not match the class makes Deserialize throw
    ''' InvalidOperationException instead.
    ''' </summary>
    Public Function LoadConfiguracionInterfase() As CLS_ConfiguracionInfo
        If Not File.Exists(FilePath) Then Return Nothing
        Using s = File.OpenRead(FilePath)
            Return CType(New XmlSerializer(GetType(CLS_ConfiguracionInfo)).Deserialize(s), CLS_ConfiguracionInfo)
        End Using
    End Function

    ''' <summary>
    ''' File.Create truncates any existing file, so every Save rewrites the whole settings object.
    ''' To keep the other settings, load the current instance, change it and save that same
    ''' instance.
    ''' </summary>
    Public Sub Save(info As CLS_ConfiguracionInfo)
        Using s = File.Create(FilePath)
            Call New XmlSerializer(GetType(CLS_ConfiguracionInfo)).Serialize(s, info)
        End Using
    End Sub
End Class

''' <summary>Client of the central Dalvatix service (issued CFDIs by date, cancellations).</summary>
Public Class CLS_DalvatixServiceProxy
    ''' <summary>
    ''' Passes the arguments unchanged to the central service and returns its DataTable as is, with
    ''' no filtering or checks on the date range.
    ''' </summary>
    Public Function GetCFDIsXFechas(rfc As String, fechaInicial As Date, fechaFinal As Date) As DataTable
        Return Pac.DalvatixCentral.CfdisByDate(rfc, fechaInicial, fechaFinal)
    End Function

    ''' <summary>
    ''' The Boolean comes straight from the central service's Cancel. No local state records the
    ''' cancellation.
    ''' </summary>
    Public Function CancelaCFDI(rfc As String, uuid As String) As Boolean
        Return Pac.DalvatixCentral.Cancel(rfc, uuid)
    End Function
End Class

Namespace BusinessLayer
    ''' <summary>
    ''' Adds no members, so every behaviour comes from the CoreFoundation base class of the same
    ''' name; the same holds for CLS_CuentaPagoBAL under Complementos.
    ''' </summary>
    Public Class CLS_GeneralConfigBAL
        Inherits LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Dalvatix.CLS_GeneralConfigBAL
    End Class

    Public Class CLS_TipoComprobanteBAL
        ''' <summary>
        ''' Each method copies this value into a new DAO at the moment of the call, so set it before
        ''' calling any of them.
        ''' </summary>
        Public Property ConnectionString As String = ""
        ''' <summary>
        ''' Loads the whole list again on every call and filters it in memory. Returns Nothing when
        ''' no Id matches, and the first match when Ids repeat.
        ''' </summary>
        Public Function GetTipoComprobante(id As Integer) As CLS_TipoComprobanteInfo
            Return GetTiposComprobante().FirstOrDefault(Function(t) t.Id = id)
        End Function
        Public Function GetTiposComprobante() As List(Of CLS_TipoComprobanteInfo)
            Return New CLS_TipoComprobanteDAO With {.ConnectionString = ConnectionString}.GetTiposComprobante()
        End Function
        Public Function FindBy(filter As CLS_TipoComprobanteInfo) As List(Of CLS_TipoComprobanteInfo)
            Return New CLS_TipoComprobanteDAO With {.ConnectionString = ConnectionString}.FindBy(filter)
        End Function
        ''' <summary>
        ''' Both sides are trimmed and compared ignoring case, and a Nothing clave is treated as an
        ''' empty string. For example, " ab " finds a type whose Clave is "AB".
        ''' </summary>
        Public Function GetTipoComprobanteByClave(clave As String) As CLS_TipoComprobanteInfo
            Return GetTiposComprobante().FirstOrDefault(Function(t) String.Equals(t.Clave.Trim(), If(clave, "").Trim(), StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    ''' <summary>Sends the folios each series has used to the central service.</summary>
    Public Class CLS_FoliosConsumidos_BAL
        ''' <summary>
        ''' Reports, for each series, the folios used as NextFolio minus FirstFolio, floored at 0.
        ''' With FirstFolio 1 and NextFolio 51 it reports 50; a NextFolio below FirstFolio reports
        ''' 0. The service is called once per series, in the order GetSeries returns them.
        ''' </summary>
        Public Sub SendFoliosToCentral()
            For Each s In New CLS_SerieBAL().GetSeries()
                Pac.DalvatixCentral.ReportFolios(s.Rfc, s.Serie, Math.Max(0, s.NextFolio - s.FirstFolio))
            Next
        End Sub
    End Class

    Namespace Complementos
        Public Class CLS_CuentaPagoBAL
            Inherits LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Dalvatix.CLS_CuentaPagoBAL
        End Class
    End Namespace

    Namespace AssemblyStructures
        ''' <summary>Installer of the Dalvatix books.</summary>
        Public Class CLS_eFacturacion
            Inherits CLS_AssemblyStructure
            ''' <summary>
            ''' Serves both as the assembly name and as the ModuleName of every book this class
            ''' builds through Struct and the other BookStructure calls.
            ''' </summary>
            Private Const Name As String = "LORVAVEX.MINETRA.Satelites.Dalvatix"
            Public Overrides Function GetAssemblyName() As String
                Return Name
            End Function
            Public Overrides Function GetAssemblyDescription() As String
                Return "Dalvatix"
            End Function
            Public Overrides Function GetAssemblyIcon() As Image
                Return Nothing
            End Function
            Public Overrides Function GetAssemblyUrl() As String
                Return ""
            End Function
            ''' <summary>
            ''' The list starts with the foreign-trade complement's structures, followed by the
            ''' fixed entries in the order written. The two CLS_CatalogosBAL calls are the only ones
            ''' here that do not receive Name.
            ''' </summary>
            Public Overrides Function GetDefaultBookStruct() As List(Of CLS_BookStructure)
                Dim catalogos As New CLS_CatalogosBAL
                Return Complementos.CLS_ComercioExteriorBAL.GetBookStructures(Name).Concat(New List(Of CLS_BookStructure) From {
                    New CLS_SerieBAL().GetSeriesBookStructure(Name), New CLS_CertificadoBAL().GetCertificateBookStructure(Name),
                    New CLS_MailTemplateBAL().GetEmailBookStructure(Name), New CLS_ListanegraBAL().GetBookStructure(Name),
                    New CLS_EstatusCobranzaBAL().GetEstatusCobranzaBookStructure(Name), New CLS_Pais_BAL().GetBookStructure(Name),
                    New CLS_Estado_BAL().GetBookStructure(Name), New CLS_TipoNacionalidad_BAL().GetBookStructure(Name),
                    catalogos.GetFormaPagoBookStructure(), catalogos.GetMetodoPagoBookStructure(),
                    New Complementos.CLS_CuentaPagoBAL().GetBookStructure(Name), CLS_ConfiguracionPacBAL.GetBookStructure(Name),
                    Struct(DataLayer.CLS_FoliosControlDAO.BookName, "Control de folios comprados", {"FoliosConsumidos|NUMERO|0|E", "FoliosComprados|NUMERO|0|E", "SerialKeyENC|TEXTO|500|E", "FechaCompra|FECHA|0|D", "Cantidad|NUMERO|0|D", "SerialKeyDET|TEXTO|500|D"}),
                    Struct(DataLayer.CLS_FacturasCancelacion_DAL.BookName, "Solicitudes de cancelación de CFDI", Props(GetType(CLS_FacturasCancelacion_Info), "E").Concat(Props(GetType(CLS_FacturasCancelacion_Info.DetailsInfo), "D"))),
                    Struct("eFact_GralConfig", "Configuración general", Props(GetType(LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo), "E")),
                    Struct(CLS_AddendaBAL.BookName, "Addendas", Props(GetType(CLS_AddendaInfo), "E")),
                    Struct(CLS_TipoComprobanteDAO.BookName, "Tipos de operación", Props(GetType(CLS_TipoComprobanteInfo), "E").Concat({"CFDType|NUMERO|0|E", "TypeDescription|TEXTO|100|E"})),
                    Struct(CLS_PrintRuleDAO.m_BookNamePrefix, "Reglas de impresión", {"RuleName|TEXTO|100|E", "PrinterName|TEXTO|250|E", "TemplateId|NUMERO|0|E", "Copies|NUMERO|0|E", "OrderRule|NUMERO|0|E", "Prioridad|NUMERO|0|E", "FieldName|TEXTO|100|D", "FieldValue|TEXTO|250|D"}),
                    Struct("eFact_FacturasFijas", "Facturas fijas", {"idEmpresa|NUMERO|0|E", "RFC|TEXTO|13|E", "RazonSocial|TEXTO|250|E", "Email|TEXTO|250|E", "quienvende|TEXTO|20|E", "equipo|TEXTO|100|E", "fechainstala|FECHA|0|E", "FormadePago|TEXTO|50|E",
                        "ExpedidoEn|TEXTO|100|E", "Observaciones9|TEXTO|500|E", "TOT_Importe|NUMERO|0|E", "ClaveProducto|TEXTO|50|D", "Descripcion|TEXTO|500|D", "Medida|TEXTO|50|D", "Cantidad|NUMERO|0|D", "ValorUnitario|NUMERO|0|D", "Importe|NUMERO|0|D"}),
                    Struct("eFact_Restricciones", "Restricciones de facturación", New String() {})}).ToList()
            End Function
            ' The fields "name|type|length|section" of an Info class's simple properties (NUM_DOC holds its Id).
            Private Shared Function Props(t As Type, section As String) As IEnumerable(Of String)
                ' Skips Id and any property that is neither a value type nor a String. String maps
                ' to TEXTO, Date maps to FECHA, and every other value type (Boolean, Integer,
                ' Decimal, enums) maps to NUMERO, all with length 0. A String property RFC with
                ' section "E" gives "RFC|TEXTO|0|E". GetProperties does not guarantee order, and
                ' that order becomes the fields' TabIndex.
                Return t.GetProperties().Where(Function(p) p.Name <> "Id" AndAlso (p.PropertyType.IsValueType OrElse p.PropertyType Is GetType(String))).
                    Select(Function(p) p.Name & If(p.PropertyType Is GetType(String), "|TEXTO|0|", If(p.PropertyType Is GetType(Date), "|FECHA|0|", "|NUMERO|0|")) & section)
            End Function
            ' A book of the module whose fields are given as "name|type|length|section" (E header, D detail), as its DAO reads and writes them
            ' (no caller names the fields of eFact_Restricciones, which only its screen xFER130010 shows).
            Private Shared Function Struct(book As String, description As String, fields As IEnumerable(Of String)) As CLS_BookStructure
                ' The template's Description is set to the book name, while the human-readable
                ' description goes to CLS_BookInfo and CLS_BookStructure.
                Dim tpl As New CLS_Template With {.Description = book}
                For Each f In fields
                    ' Each entry must have exactly four parts, and the third must parse as an
                    ' integer for CInt. "Copies|NUMERO|0|E" becomes field Copies, type NUMERO,
                    ' length 0, section E. TabIndex is the field count before the Add, so indexes
                    ' run 0, 1, 2 in list order. An empty array, as for eFact_Restricciones,
                    ' yields a template with no fields.
                    Dim p = f.Split("|"c)
                    tpl.Fields.Add(New CLS_Template_Fields With {.FieldName = p(0), .Description = p(0), .FieldType = p(1), .Length = CInt(p(2)), .SectionType = p(3), .TabIndex = tpl.Fields.Count})
                Next
                ' Every book built here is flagged both IsForModule and IsInternalBook, with this
                ' module's Name as owner.
                Return New CLS_BookStructure(Name, New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo With {.Name = book, .Description = description, .ModuleName = Name, .IsForModule = True, .IsInternalBook = True}, description, tpl)
            End Function
            ' The received CFDIs' book (eFact_ReceivedCFD) takes the columns of a CFDI book, as CLS_ComprobanteDAO.Insert gives the issued ones;
            ' the branches' book (eFact_Sucursales) and the mail templates' book the fields of their DAO's CheckFields.
            Public Overrides Function ExecuteAssemblyBookStructure() As Integer
                ' The base class result is kept and returned unchanged; the books below are
                ' handled after it and do not change the count.
                Dim n = MyBase.ExecuteAssemblyBookStructure()
                ' The received-CFDI book gets its CFDI columns only when it is created here. An
                ' existing book is not passed to CheckFields again.
                If Not New CLS_Book().ChkifBookExists(CLS_ReceivedComprobanteBAL.BookName) Then
                    MOD_Funciones.CreateBook(CLS_ReceivedComprobanteBAL.BookName, "Comprobantes recibidos", True, False, 0)
                    Call New CLS_ComprobanteDAO().CheckFields(CLS_ReceivedComprobanteBAL.BookName)
                End If
                ' The branches' book is created only when missing, but its CheckFields, like the
                ' mail templates' one on the next lines, runs on every execution, including when
                ' the book already existed.
                If Not New CLS_Book().ChkifBookExists(CLS_SucursalDAO.BookName) Then MOD_Funciones.CreateBook(CLS_SucursalDAO.BookName, "Sucursales", True, True, 0)
                Call New CLS_SucursalDAO().CheckFields()
                Call New CLS_MailTemplateBAL().CheckFields()
                Return n
            End Function
        End Class
    End Namespace
End Namespace
