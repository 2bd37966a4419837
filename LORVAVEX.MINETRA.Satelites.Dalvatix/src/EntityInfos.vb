' Written from the callers: entity objects of the Dalvatix books (members as the DAOs read and write them).

Public Class CLS_MailTemplateInfo
    ''' <summary>
    ''' One mail template per document type, matched through FindBy; its text members start as empty
    ''' text or a fixed default, never Nothing.
    ''' </summary>
    Public Property Id As Integer
    Public Property OperationType As Integer
    Public Property Email As String = ""
    Public Property DisplayName As String = ""
    ''' <summary>
    ''' New templates start with a fixed Spanish subject, and both attachment flags for the XML and
    ''' PDF files start True.
    ''' </summary>
    Public Property Subject As String = "Comprobante fiscal digital"
    Public Property Body As String = ""
    Public Property SendXmlFile As Boolean = True
    Public Property SendPdfFile As Boolean = True
    Public Property SendIdReport As Integer
    Public Property SendByWebService As Boolean
    Public Property SendByOutlook As Boolean

    ''' <summary>
    ''' This runs after the property initializers, so Body ends up as the text of
    ''' GetDefaultEmailBody2012 and not the empty initializer; the constructor never applies the
    ''' shorter text of GetDefaultEmailBody.
    ''' </summary>
    Public Sub New()
        Body = GetDefaultEmailBody2012()
    End Sub

    ''' <summary>Predicate for List.Find: the template of the same document type.</summary>
    Public Function FindBy(other As CLS_MailTemplateInfo) As Boolean
        ' Compares only OperationType, so two templates with a different Id or Email still match;
        ' a Nothing argument gives False, and the method fits List.Find through AddressOf
        ' template.FindBy.
        Return other IsNot Nothing AndAlso other.OperationType = OperationType
    End Function

    Public Function GetDefaultEmailBody() As String
        Return "Se anexa el comprobante fiscal digital."
    End Function

    Public Function GetDefaultEmailBody2012() As String
        Return "Estimado cliente: se anexan el archivo XML y la representación impresa (PDF) de su comprobante fiscal digital por internet."
    End Function
End Class

''' <summary>
''' Describes one document type: its operation kind, its direction, its CFDI type from the core
''' library and whether it is a retention.
''' </summary>
Public Class CLS_TipoComprobanteInfo
    Public Property Id As Integer
    Public Property Descripcion As String = ""
    ''' <summary>Id of the operation kind (CFDLib.TipoOperacion).</summary>
    Public Property TipoOperacion As Integer
    ''' <summary>
    ''' Uses the direction enum of CLS_ComprobanteInfo, where FacturasRecibidas and Recibidos share
    ''' the value 1.
    ''' </summary>
    Public Property CFDDirection As CLS_ComprobanteInfo.eCFDDirection
    Public Property TipoCfd As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.TypeCFD
    Public Property IsRetencion As Boolean
    Public Property Clave As String = ""
End Class

Public Class CLS_EstatusCobranzaInfo
    Public Property Id As Integer
    Public Property Name As String = ""
    Public Property Description As String = ""
End Class

''' <summary>
''' Names a file together with the text of its header, detail and CCE parts; IsProcessed and IsError
''' both start False.
''' </summary>
Public Class CLS_FileInfo
    Public Property ID As Integer
    Public Property FileName As String = ""
    Public Property FileEncabezado As String = ""
    Public Property FileDetalle As String = ""
    Public Property FileCCE As String = ""
    Public Property IsProcessed As Boolean
    Public Property IsError As Boolean
    Public Property OperationID As Integer
    Public Property ComprobanteID As Integer
    Public Property FolioSerie As String = ""
    Public Property FolioNumber As Integer
    ''' <summary>
    ''' Fecha is set when the object is constructed, not when it is stored.
    ''' </summary>
    Public Property Fecha As Date = Now
End Class

Partial Public Class CLS_RuleInfo
    Public Property Id As Integer
    Public Property TemplateId As Integer
    Public Property Nombre As String = ""
    Public Property PrinterName As String = ""
    ''' <summary>
    ''' Copias starts at 1, and Rules starts as an empty list, so a new rule can be filled without
    ''' creating the list first.
    ''' </summary>
    Public Property Copias As Integer = 1
    Public Property Orden As Integer
    Public Property Prioridad As Integer
    Public Property Rules As New List(Of CLS_RuleFieldsInfo)

    ''' <summary>
    ''' Each entry pairs a field name with a value, both starting as empty text.
    ''' </summary>
    Public Class CLS_RuleFieldsInfo
        Public Property RuleFieldName As String = ""
        Public Property RuleFieldValue As String = ""
    End Class
End Class

Public Class CLS_ProyectosInfo
    Public Property Id As Integer
    Public Property Clave As String = ""
    Public Property Descripcion As String = ""
End Class

''' <summary>
''' Every address member starts as empty text, and IsDefault starts False.
''' </summary>
Public Class CLS_SurcursalInfo
    Public Property Id As Integer
    Public Property Nombre As String = ""
    Public Property Rfc As String = ""
    Public Property Calle As String = ""
    Public Property NoExterior As String = ""
    Public Property NoInterior As String = ""
    Public Property Colonia As String = ""
    Public Property Localidad As String = ""
    Public Property Referencia As String = ""
    Public Property Municipio As String = ""
    Public Property Estado As String = ""
    Public Property Pais As String = ""
    Public Property CodigoPostal As String = ""
    Public Property Telefono As String = ""
    Public Property LugarExpedicion As String = ""
    Public Property ZonaHoraria As String = ""
    Public Property IsDefault As Boolean
End Class

''' <summary>A cancellation request (issued or received CFDI); its properties are the columns of its book.</summary>
Public Class CLS_FacturasCancelacion_Info
    ''' <summary>
    ''' Cancelacion is 0, the same value an Integer member holds before it is set.
    ''' </summary>
    Public Enum eTipoCancelacion
        Cancelacion = 0
        RespuestaPendienteDeCliente = 1
        RespuestaPendienteAProveedor = 2
    End Enum

    ''' <summary>One query of the request (a detail row; column names end in _).</summary>
    Public Class DetailsInfo
        Public Property Id As Integer
        Public Property FechaConsulta_ As Date
        Public Property Usuario_ As String = ""
        Public Property UUID_ As String = ""
        Public Property FolioSerie_ As String = ""
        Public Property FolioNumber_ As Integer
        Public Property PSECFDI_ As Integer
    End Class

    Public Property Id As Integer
    Public Property Tipo As Integer
    Public Property EmailEmisor As String = ""
    Public Property EmailReceptor As String = ""
    Public Property FechaEmision As Date
    Public Property FolioSerie As String = ""
    Public Property FolioNumber As Integer
    Public Property TipoComprobante As String = ""
    Public Property RFCEmisor As String = ""
    Public Property RFCReceptor As String = ""
    Public Property UUID As String = ""
    Public Property Total As Double
    ''' <summary>
    ''' FechaEmision, FechaSolicitud and FechaCancelacion stay at Date.MinValue until assigned.
    ''' </summary>
    Public Property FechaSolicitud As Date
    Public Property FechaCancelacion As Date
    Public Property EstatusCancelacion As Integer
    Public Property OperacionId As Integer
    Public Property OperacionBookId As Integer
    Public Property ComprobanteId As Integer
    Public Property ComprobanteBookId As Integer
    Public Property EmisorRazonSocial As String = ""
    Public Property ReceptorRazonSocial As String = ""
    Public Property MotivoCancelacion As String = ""
    Public Property Estatus As String = ""
    Public Property UsuarioEstatus As String = ""
    ''' <summary>
    ''' Unlike the other list members of this file, Details has no initializer, so it is Nothing
    ''' until a caller assigns it.
    ''' </summary>
    Public Property Details As List(Of DetailsInfo)
End Class

Public Class CLS_FoliosControlInfo
    Public Property Id As Integer
    Public Property FoliosComprados As Integer
    Public Property FolioConsumidos As Integer
    Public Property SerialKeyENC As String = ""
    ''' <summary>
    ''' Starts as an empty list; each entry holds a purchase date, a quantity and a key.
    ''' </summary>
    Public Property Folios As New List(Of CLS_FoliosControlDetalleInfo)
End Class

Public Class CLS_FoliosControlDetalleInfo
    Public Property FechaCompra As Date
    Public Property Cantidad As Integer
    Public Property SerialKeyDET As String = ""
End Class

Public Class CLS_HamptonOnQInfo
    Public Property DirectorioDeEntrada As String = ""
    Public Property DirectorioDeSalida As String = ""
    Public Property IVA As Decimal
    Public Property ISH As Decimal
    Public Property Serie As String = ""
    ''' <summary>
    ''' TipoInterfaz and TipoBusqueda are plain Integers with no enum bound to them here.
    ''' </summary>
    Public Property TipoInterfaz As Integer
    Public Property TipoBusqueda As Integer
    Public Property RFCPublicoGral As String = ""
    Public Property SeriePublicoGral As String = ""
    Public Property SerieCXC As String = ""
    Public Property SerieBoletos As String = ""
    Public Property SerieConsumos As String = ""
    Public Property HoraGeneraFG As String = ""
    Public Property CorreoFG As String = ""
    Public Property ServidorTCA As String = ""
    Public Property UsuarioTCA As String = ""
    Public Property PassTCA As String = ""
    Public Property dbTCA As String = ""
    Public Property AgruparDetalle As Boolean
    Public Property EditarDetalle As Boolean
    Public Property ImprimirFactura As Boolean
    Public Property PreFactPorUser As Boolean
    Public Property FacturaMasDeUnaRazonSocial As Boolean
    ''' <summary>
    ''' Starts as an empty list of product key and description pairs.
    ''' </summary>
    Public Property Detalle As New List(Of CLS_HamptomOnQDetalleInfo)
End Class

Public Class CLS_HamptomOnQDetalleInfo
    Public Property ClaveProducto As String = ""
    Public Property Descripcion As String = ""
End Class

Public Class CLS_InterfaseBetaConfigInfo
    ''' <summary>
    ''' Ninguno is 0, so a new configuration whose OrdenarProcesadosPor is never set carries
    ''' Ninguno.
    ''' </summary>
    Public Enum eOrdenarProcesadosPor
        Ninguno = 0
        Fecha = 1
        Proveedor = 2
    End Enum
    Public Property Id As Integer
    Public Property AutoStart As Boolean
    Public Property CloseWhenFinish As Boolean
    Public Property EmailForResults As String = ""
    Public Property ImportPath As String = ""
    Public Property ProcessedPath As String = ""
    Public Property SendResultEmail As Boolean
    Public Property SendResultsToSuppliers As Boolean
    Public Property AttachResultFile As Boolean
    Public Property OrdenarProcesadosPor As eOrdenarProcesadosPor
End Class

' A stored CFDI (row of the comprobantes book), as the DAOs read and write it.
Partial Public Class CLS_ComprobanteInfo
    ''' <summary>
    ''' FacturasRecibidas and Recibidos are two names for the value 1, so either one compares equal
    ''' to a received direction stored as 1.
    ''' </summary>
    Public Enum eCFDDirection
        FacturasEmitidas = 0
        FacturasRecibidas = 1
        Recibidos = 1
    End Enum
    ''' <summary>
    ''' Values run from 0 to 3, with NINGUNO as the 0 value.
    ''' </summary>
    Public Enum eEsCancelable
        NINGUNO = 0
        CANCELABLE_SIN_ACEPTACION = 1
        CANCELABLE_CON_ACEPTACION = 2
        NO_CANCELABLE = 3
    End Enum
    Public Property Id As Integer
    Public Property ComprobanteBookId As Integer
    Public Property FolioApprovalNumber As Integer
    Public Property FolioApprovalYear As Integer
    Public Property FolioNumber As Integer
    Public Property OperationType As Integer
    Public Property SerieId As Integer
    Public Property OperationBookId As Integer
    Public Property OperationId As Integer
    Public Property IDCliente As Integer
    Public Property AgrupacionId As Integer
    Public Property Impresiones As Integer
    Public Property EstadoPagado As Integer
    ''' <summary>
    ''' All Boolean flags start False until they are read or assigned.
    ''' </summary>
    Public Property IsSent As Boolean
    Public Property IsCancelled As Boolean
    Public Property isCancelledSAT As Boolean
    Public Property IsProgramado As Boolean
    Public Property IsPaid As Boolean
    Public Property IsEspecial As Boolean
    Public Property IsInGuardata As Boolean
    Public Property IsValid As Boolean
    Public Property IsCancelledInGuardata As Boolean
    Public Property SendToHub As Boolean
    ''' <summary>
    ''' Date members start at Date.MinValue and Double members at 0 until they are read or assigned.
    ''' </summary>
    Public Property InvoiceDate As Date
    Public Property CreatedOn As Date
    Public Property CancelledOn As Date
    Public Property CancelledOnSAT As Date
    Public Property PaidOn As Date
    Public Property FechaTimbrado As Date
    Public Property FechaActualizacionSAT As Date
    Public Property SubTotal As Double
    Public Property Iva As Double
    Public Property IvaRetenido As Double
    Public Property IsrRetenido As Double
    Public Property Total As Double
    Public Property Paridad As Double
    Public Property Version As String = ""
    Public Property FolioSeries As String = ""
    Public Property CertificateSerialNumber As String = ""
    Public Property OriginalString As String = ""
    Public Property DigitalSeal As String = ""
    Public Property CFDXML As String = ""
    Public Property Email As String = ""
    Public Property NumeroControl As String = ""
    Public Property ReceptorRfc As String = ""
    Public Property ReceptorName As String = ""
    Public Property UUID As String = ""
    Public Property EmisorClave As String = ""
    Public Property EmisorRFC As String = ""
    Public Property EmisorName As String = ""
    Public Property Moneda As String = ""
    Public Property PDFFile As String = ""
    Public Property ClaveCliente As String = ""
    Public Property AcuseCancelado As String = ""
    Public Property PSECFDI As String = ""
    Public Property TotalEnLetras As String = ""
    Public Property CertificadoSAT As String = ""
    Public Property TimbreDigital As String = ""
    Public Property EstatusSAT As String = ""
    Public Property EstatusRelacion As String = ""
    Public Property Sucursal As String = ""
    Public Property LugarExpedicion As String = ""
    ''' <summary>
    ''' PSECFDICAN is an Integer while PSECFDI is text.
    ''' </summary>
    Public Property PSECFDICAN As Integer
    Public Property FolioCancelacion As String = ""
    Public Property NumeroOrden As String = ""
    Public Property NumeroRemision As String = ""
    Public Property Departamento As String = ""
    Public Property SatReport As String = ""
    ''' <summary>
    ''' An unset status reads as Ninguno (0); the values run from 0 to 8.
    ''' </summary>
    Public Property EstatusCancelacion As eEstatusCancelacion
    Public Enum eEstatusCancelacion
        Ninguno = 0
        EnProceso = 1
        Cancelado = 2
        CanceladoSinAceptacion = 3
        CanceladoConAceptacion = 4
        PlazoVencido = 5
        SolicitudRechazada = 6
        AceptacionCancelacion = 7
        RechazoCancelacion = 8
    End Enum
End Class
