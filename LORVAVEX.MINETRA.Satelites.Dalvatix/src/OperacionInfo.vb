' Written from the callers: an operation (pre-invoice) of a series' book, its lines, customer and complements.

Public Class CLS_OperacionInfo
    Public Property Id As Integer
    Public Property BookId As Integer
    Public Property BookName As String = ""
    Public Property CfdId As Integer
    Public Property CfdBookId As Integer
    Public Property Version As String = ""
    ''' <summary>
    ''' Serie has no initializer and stays Nothing until a caller assigns one. The same is true of
    ''' TipoComprobante and Complemento, so code that reads their members must check them first.
    ''' </summary>
    Public Property Serie As CLS_SerieInfo
    Public Property FolioSerie As String = ""
    Public Property FolioNumber As Integer
    Public Property TipoComprobante As CLS_TipoComprobanteInfo
    ''' <summary>
    ''' Now is evaluated each time an instance is constructed, so FechaFactura and InvoiceDate both
    ''' start at the object's creation time in local time. They keep that value until a caller
    ''' assigns another one.
    ''' </summary>
    Public Property FechaFactura As Date = Now
    Public Property InvoiceDate As Date = Now
    ''' <summary>
    ''' FechaTimbrado has no initializer, so it holds Date's default value (the year 1) until it is
    ''' set. The same applies to the other Date properties below that have no initializer.
    ''' </summary>
    Public Property FechaTimbrado As Date
    Public Property UUID As String = ""
    Public Property FormaPago As String = ""
    Public Property MetodoPago As String = ""
    Public Property CondicionesPago As String = ""
    Public Property NumCtaPago As String = ""
    Public Property MotivoDescuento As String = ""
    Public Property Moneda As String = ""
    ''' <summary>
    ''' Paridad starts at 0, like every Decimal here without an initializer. Nothing in this class
    ''' sets it.
    ''' </summary>
    Public Property Paridad As Decimal
    Public Property UsoCFDI As String = ""
    Public Property ResidenciaFiscal As String = ""
    Public Property NumRegIdTrib As String = ""
    ''' <summary>
    ''' Each operation creates its own ExpedidoEn, Receptor and EntregarA objects, so callers can
    ''' fill nested fields directly. Receptor and EntregarA are separate instances even when they
    ''' describe the same customer.
    ''' </summary>
    Public Property ExpedidoEn As New CLS_SurcursalInfo
    Public Property Receptor As New CLS_ClienteInfo
    Public Property EntregarA As New CLS_ClienteInfo
    ''' <summary>
    ''' IDCliente is a plain integer. This class does not tie it to Receptor, so changing one leaves
    ''' the other as it was.
    ''' </summary>
    Public Property IDCliente As Integer
    ''' <summary>
    ''' The amounts from here to GranTotal are stored values only. Nothing in this class derives
    ''' them from Detalle or Impuestos, so whoever fills the object must keep the totals consistent
    ''' with the lines.
    ''' </summary>
    Public Property Subtotal As Decimal
    Public Property DescuentoPorciento As Decimal
    Public Property DescuentoImporte As Decimal
    Public Property TasaIva As Decimal
    Public Property TotalIva As Decimal
    Public Property IvaRetenido As Decimal
    Public Property IsrRetenido As Decimal
    Public Property IepsPorciento As Decimal
    Public Property IepsImporte As Decimal
    Public Property ISHPorciento As Decimal
    Public Property ISHImporte As Decimal
    Public Property ImpLocRetenidoDescripcion As String = ""
    Public Property ImpLocRetenidoTasa As Decimal
    Public Property ImpLocRetenidoImporte As Decimal
    Public Property ImpLocTrasladoDescripcion As String = ""
    Public Property ImpLocTrasladoTasa As Decimal
    Public Property ImpLocTrasladoImporte As Decimal
    Public Property ImpSanAmbientalPorciento As Decimal
    Public Property ImpSanAmbientalImporte As Decimal
    Public Property ImpuestosLocales As String = ""
    Public Property Propina As Decimal
    Public Property TotalImporte As Decimal
    Public Property GranTotal As Decimal
    ''' <summary>
    ''' Impuestos and Detalle start as empty lists, never Nothing, on a new object. For Each over
    ''' them simply does nothing when there are zero entries.
    ''' </summary>
    Public Property Impuestos As New List(Of CLS_ImpuestoInfo)
    Public Property Detalle As New List(Of CLS_OperacionDetalleInfo)
    ''' <summary>
    ''' This CCE list is separate from Complemento.CCE. This one starts empty, while Complemento is
    ''' Nothing until assigned.
    ''' </summary>
    Public Property CCE As New List(Of EntityObjects.Complementos.CLS_ComercioExteriorInfo)
    Public Property Complemento As CLS_ComplementoInfo
    Public Property NumeroControl As String = ""
    Public Property NumeroOrden As String = ""
    Public Property NumeroRemision As String = ""
    Public Property Departamento As String = ""
    Public Property CveCtaContable As String = ""
    Public Property CveCtaContablePago As String = ""
    Public Property GenPago As Boolean
    Public Property cxcFolioPoliza As String = ""
    Public Property cxcFolioPolizaCanc As String = ""
    Public Property FolioFiscalOriginal As String = ""
    Public Property SerieFolioFiscalOriginal As String = ""
    Public Property FechaFolioFiscalOriginal As Date
    Public Property MontoFolioFiscalOriginal As Decimal
    Public Property TipoRelacionCFDIRelacionado As String = ""
    Public Property UUIDCFDIRelacionado As String = ""
    Public Property PDFFile As String = ""
    Public Property Impresiones As Integer
    Public Property IsGenerated As Boolean
    Public Property IsEspecial As Boolean
    Public Property IsCancelled As Boolean
    Public Property IsCancelledonSAT As Boolean
    Public Property IsPaid As Boolean
    Public Property IsProgramado As Boolean
    ''' <summary>
    ''' EstadoPagado is an integer kept apart from IsPaid and PaidOn. This class does not keep them
    ''' in step.
    ''' </summary>
    Public Property EstadoPagado As Integer
    Public Property CancelledOn As Date
    Public Property CancelledOnSAT As Date
    Public Property PaidOn As Date
    ''' <summary>
    ''' Observaciones1 to 25 and ExtraNumerico1 to 10 are numbered free slots. The text slots start
    ''' as "" and the numeric ones at 0.
    ''' </summary>
    Public Property Observaciones1 As String = ""
    Public Property Observaciones2 As String = ""
    Public Property Observaciones3 As String = ""
    Public Property Observaciones4 As String = ""
    Public Property Observaciones5 As String = ""
    Public Property Observaciones6 As String = ""
    Public Property Observaciones7 As String = ""
    Public Property Observaciones8 As String = ""
    Public Property Observaciones9 As String = ""
    Public Property Observaciones10 As String = ""
    Public Property Observaciones11 As String = ""
    Public Property Observaciones12 As String = ""
    Public Property Observaciones13 As String = ""
    Public Property Observaciones14 As String = ""
    Public Property Observaciones15 As String = ""
    Public Property Observaciones16 As String = ""
    Public Property Observaciones17 As String = ""
    Public Property Observaciones18 As String = ""
    Public Property Observaciones19 As String = ""
    Public Property Observaciones20 As String = ""
    Public Property Observaciones21 As String = ""
    Public Property Observaciones22 As String = ""
    Public Property Observaciones23 As String = ""
    Public Property Observaciones24 As String = ""
    Public Property Observaciones25 As String = ""
    Public Property ExtraNumerico1 As Decimal
    Public Property ExtraNumerico2 As Decimal
    Public Property ExtraNumerico3 As Decimal
    Public Property ExtraNumerico4 As Decimal
    Public Property ExtraNumerico5 As Decimal
    Public Property ExtraNumerico6 As Decimal
    Public Property ExtraNumerico7 As Decimal
    Public Property ExtraNumerico8 As Decimal
    Public Property ExtraNumerico9 As Decimal
    Public Property ExtraNumerico10 As Decimal
End Class

''' <summary>Customer of an operation (receptor) with its fiscal address.</summary>
Public Class CLS_ClienteInfo
    ''' <summary>
    ''' Every string field starts as "", so Trim or concatenation on a new customer does not throw.
    ''' </summary>
    Public Property ClaveCliente As String = ""
    Public Property Rfc As String = ""
    Public Property NombreComercial As String = ""
    Public Property RazonSocial As String = ""
    Public Property Email As String = ""
    ''' <summary>
    ''' Each customer gets its own address object. The property is spelled DomicilioFical, and
    ''' callers or any name-based mapping must use it exactly as written.
    ''' </summary>
    Public Property DomicilioFical As New CLS_DomicilioFiscalInfo
End Class

Public Class CLS_DomicilioFiscalInfo
    Public Property Calle As String = ""
    Public Property noExterior As String = ""
    Public Property noInterior As String = ""
    Public Property Referencia As String = ""
    Public Property Colonia As String = ""
    Public Property Localidad As String = ""
    Public Property Municipio As String = ""
    Public Property Estado As String = ""
    Public Property Pais As String = ""
    Public Property CodigoPostal As String = ""
End Class

''' <summary>A line (concepto) of an operation; its properties are the columns of the book's detail table.</summary>
Public Class CLS_OperacionDetalleInfo
    ''' <summary>
    ''' Cantidad, ValorUnitario, DescuentoImporte, the tax amounts and Importe are independent
    ''' values. Nothing here computes Importe from quantity times unit value.
    ''' </summary>
    Public Property Cantidad As Decimal
    Public Property Unidades As String = ""
    Public Property ClaveUnidad As String = ""
    Public Property ClaveProdServ As String = ""
    Public Property ClaveProducto As String = ""
    Public Property Identificacion As String = ""
    Public Property Codigo As String = ""
    Public Property Descripcion As String = ""
    Public Property ValorUnitario As Decimal
    Public Property DescuentoPorciento As Decimal
    Public Property DescuentoImporte As Decimal
    Public Property IvaPorciento As Decimal
    Public Property IvaImporte As Decimal
    Public Property IepsPorcentaje As Decimal
    Public Property IepsImporte As Decimal
    Public Property IepsRetImporte As Decimal
    Public Property ISRRetImporte As Decimal
    Public Property IVARetImporte As Decimal
    Public Property Importe As Decimal
    Public Property Pedimento As String = ""
    ''' <summary>
    ''' FhaPedimento is a String, not a Date, so its format is whatever the source supplies.
    ''' </summary>
    Public Property FhaPedimento As String = ""
    Public Property AduanaPedimento As String = ""
    Public Property Observaciones As String = ""
    Public Property Observaciones2 As String = ""
    Public Property Observaciones3 As String = ""
    Public Property Observaciones4 As String = ""
    Public Property Observaciones5 As String = ""
    Public Property ExtraNumerico1 As Decimal
    Public Property ExtraNumerico2 As Decimal
    Public Property ExtraNumerico3 As Decimal
    Public Property ExtraNumerico4 As Decimal
    Public Property ExtraNumerico5 As Decimal
    ''' <summary>
    ''' ExcluirDelCFD and ExcluirDeImpresion default to False, so a line is included unless a caller
    ''' sets them.
    ''' </summary>
    Public Property ExcluirDelCFD As Boolean
    Public Property ExcluirDeImpresion As Boolean
End Class

Public Class CLS_ImpuestoInfo
    ''' <summary>
    ''' Tasa and Importe are a plain pair of stored values. No computation links them.
    ''' </summary>
    Public Property Tasa As Decimal
    Public Property Importe As Decimal
End Class

''' <summary>Complements an interface brings with an operation.</summary>
Public Class CLS_ComplementoInfo
    Public Property VehiculoUsado As EntityObjects.Complementos.CLS_VehiculoUsadoInfo
    ''' <summary>
    ''' This CCE has no initializer, so it is Nothing until assigned, unlike the operation's own CCE
    ''' list.
    ''' </summary>
    Public Property CCE As List(Of EntityObjects.Complementos.CLS_ComercioExteriorInfo)
End Class
