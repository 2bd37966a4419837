' Written from the callers (issue 9): the interface settings (gSystemConfig, xFEC640110), the Dalvatix general
' configuration, document types, payment accounts, the module installer and the central-service client.
Imports System.IO
Imports System.Xml.Serialization
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

''' <summary>Settings of the invoice interface (directories, printers, mail, interface kind).</summary>
Public Class CLS_ConfiguracionInfo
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
    Private Shared ReadOnly FilePath As String = Path.Combine(Environment.CurrentDirectory, "eFactInterfase.xml")

    Public Function LoadConfiguracionInterfase() As CLS_ConfiguracionInfo
        If Not File.Exists(FilePath) Then Return Nothing
        Using s = File.OpenRead(FilePath)
            Return CType(New XmlSerializer(GetType(CLS_ConfiguracionInfo)).Deserialize(s), CLS_ConfiguracionInfo)
        End Using
    End Function

    Public Sub Save(info As CLS_ConfiguracionInfo)
        Using s = File.Create(FilePath)
            Call New XmlSerializer(GetType(CLS_ConfiguracionInfo)).Serialize(s, info)
        End Using
    End Sub
End Class

''' <summary>Client of the central Dalvatix service (issued CFDIs by date, cancellations).</summary>
Public Class CLS_DalvatixServiceProxy
    Public Function GetCFDIsXFechas(rfc As String, fechaInicial As Date, fechaFinal As Date) As DataTable
        Return Pac.DalvatixCentral.CfdisByDate(rfc, fechaInicial, fechaFinal)
    End Function

    Public Function CancelaCFDI(rfc As String, uuid As String) As Boolean
        Return Pac.DalvatixCentral.Cancel(rfc, uuid)
    End Function
End Class

Namespace BusinessLayer
    Public Class CLS_GeneralConfigBAL
        Inherits LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Dalvatix.CLS_GeneralConfigBAL
        ''' <summary>The stored configuration; when none is stored, the one the program holds (MOD_General.gGeneralConfig).</summary>
        Public Shadows Function LoadGeneralConfiguracion() As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo
            Return If(MyBase.LoadGeneralConfiguracion(), MOD_General.gGeneralConfig)
        End Function
    End Class

    Public Class CLS_TipoComprobanteBAL
        Public Property ConnectionString As String = ""
        Public Function GetTipoComprobante(id As Integer) As CLS_TipoComprobanteInfo
            Return GetTiposComprobante().FirstOrDefault(Function(t) t.Id = id)
        End Function
        Public Function GetTiposComprobante() As List(Of CLS_TipoComprobanteInfo)
            Return New CLS_TipoComprobanteDAO With {.ConnectionString = ConnectionString}.GetTiposComprobante()
        End Function
        Public Function FindBy(filter As CLS_TipoComprobanteInfo) As List(Of CLS_TipoComprobanteInfo)
            Return New CLS_TipoComprobanteDAO With {.ConnectionString = ConnectionString}.FindBy(filter)
        End Function
        Public Function GetTipoComprobanteByClave(clave As String) As CLS_TipoComprobanteInfo
            Return GetTiposComprobante().FirstOrDefault(Function(t) String.Equals(t.Clave.Trim(), If(clave, "").Trim(), StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    ''' <summary>Sends the folios each series has used to the central service.</summary>
    Public Class CLS_FoliosConsumidos_BAL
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
            Public Overrides Function GetDefaultBookStruct() As List(Of CLS_BookStructure)
                Dim catalogos As New CLS_CatalogosBAL
                Return Complementos.CLS_ComercioExteriorBAL.GetBookStructures(Name).Concat(New List(Of CLS_BookStructure) From {
                    New CLS_SerieBAL().GetSeriesBookStructure(Name), New CLS_CertificadoBAL().GetCertificateBookStructure(Name),
                    New CLS_MailTemplateBAL().GetEmailBookStructure(Name), New CLS_ListanegraBAL().GetBookStructure(Name),
                    New CLS_EstatusCobranzaBAL().GetEstatusCobranzaBookStructure(Name), New CLS_Pais_BAL().GetBookStructure(Name),
                    New CLS_Estado_BAL().GetBookStructure(Name), New CLS_TipoNacionalidad_BAL().GetBookStructure(Name),
                    catalogos.GetFormaPagoBookStructure(), catalogos.GetMetodoPagoBookStructure(),
                    New Complementos.CLS_CuentaPagoBAL().GetBookStructure(Name), FoliosControlStructure(), CancelacionStructure()}).ToList()
            End Function
            ' The cancellation requests that CLS_FacturasCancelacion_DAL writes: the properties of its Info (header) and DetailsInfo (detail).
            Private Shared Function CancelacionStructure() As CLS_BookStructure
                Dim tpl As New CLS_Template With {.Description = DataLayer.CLS_FacturasCancelacion_DAL.BookName}
                For Each sec In {New With {.S = "E", .T = GetType(CLS_FacturasCancelacion_Info)}, New With {.S = "D", .T = GetType(CLS_FacturasCancelacion_Info.DetailsInfo)}}
                    For Each p In sec.T.GetProperties().Where(Function(x) x.Name <> "Id" AndAlso x.Name <> "Details")
                        tpl.Fields.Add(New CLS_Template_Fields With {.FieldName = p.Name, .Description = p.Name, .SectionType = sec.S, .TabIndex = tpl.Fields.Count,
                            .FieldType = If(p.PropertyType Is GetType(String), "TEXTO", If(p.PropertyType Is GetType(Date), "FECHA", "NUMERO")), .Length = If(p.PropertyType Is GetType(String), 1000, 0)})
                    Next
                Next
                Return New CLS_BookStructure(Name, New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo With {.Name = DataLayer.CLS_FacturasCancelacion_DAL.BookName, .Description = "Solicitudes de cancelación", .ModuleName = Name, .IsForModule = True, .IsInternalBook = True},
                                             "Solicitudes de cancelación de CFDI", tpl)
            End Function
            ' The received CFDIs' book (eFact_ReceivedCFD) takes the columns of a CFDI book, as CLS_ComprobanteDAO.Insert gives the issued ones.
            Public Overrides Function ExecuteAssemblyBookStructure() As Integer
                Dim n = MyBase.ExecuteAssemblyBookStructure()
                If Not New CLS_Book().ChkifBookExists(CLS_ReceivedComprobanteBAL.BookName) Then
                    MOD_Funciones.CreateBook(CLS_ReceivedComprobanteBAL.BookName, "Comprobantes recibidos", True, False, 0)
                    Call New CLS_ComprobanteDAO().CheckFields(CLS_ReceivedComprobanteBAL.BookName)
                End If
                Return n
            End Function
            ' The purchased folio pool (header: counts and key; detail: purchases) that CLS_FoliosControlDAO reads.
            Private Shared Function FoliosControlStructure() As CLS_BookStructure
                Dim tpl As New CLS_Template With {.Description = DataLayer.CLS_FoliosControlDAO.BookName}
                Dim i As Integer = 0
                For Each f In {"FoliosConsumidos|NUMERO|0|E", "FoliosComprados|NUMERO|0|E", "SerialKeyENC|TEXTO|500|E", "FechaCompra|FECHA|0|D", "Cantidad|NUMERO|0|D", "SerialKeyDET|TEXTO|500|D"}
                    Dim p = f.Split("|"c)
                    tpl.Fields.Add(New CLS_Template_Fields With {.FieldName = p(0), .Description = p(0), .FieldType = p(1), .Length = CInt(p(2)), .SectionType = p(3), .TabIndex = i})
                    i += 1
                Next
                Return New CLS_BookStructure(Name, New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo With {.Name = DataLayer.CLS_FoliosControlDAO.BookName, .Description = "Control de folios", .ModuleName = Name, .IsForModule = True, .IsInternalBook = True},
                                             "Control de folios comprados", tpl)
            End Function
        End Class
    End Namespace
End Namespace
