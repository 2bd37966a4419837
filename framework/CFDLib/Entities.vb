' The CFDI library's entities (written from its callers): what a CFDI 3.3 is built from and what comes back.
Namespace Entities
    ''' <summary>
    ''' Certificate data as a CFDI signer uses it. Nothing here checks that ValidFrom precedes
    ''' ValidTo or that Active agrees with those dates.
    ''' </summary>
    Public Class CertificadoEntity
        Public Property Active As Boolean
        ''' <summary>The CSD certificate (.cer) as Base64.</summary>
        Public Property Data As String = ""
        Public Property SerialNumber As String = ""
        Public Property ValidFrom As Date
        Public Property ValidTo As Date
        ''' <summary>
        ''' An Integer, so it reads 0 when the key length was never set.
        ''' </summary>
        Public Property PrivateKeyLength As Integer
    End Class

    ''' <summary>
    ''' A folio range and its next number as plain integers. Nothing here keeps NextFolio inside
    ''' FirstFolio..LastFolio.
    ''' </summary>
    Public Class FoliosEntity
        Public Property ApprovalNumber As Integer
        Public Property ApprovalYear As Integer
        Public Property FirstFolio As Integer
        Public Property LastFolio As Integer
        Public Property NextFolio As Integer
        Public Property Rfc As String = ""
        Public Property SerialKey As String = ""
        Public Property Serie As String = ""
    End Class

    Public Class ConfiguracionEntity
        ''' <summary>
        ''' Defaults to 2 decimals and to sealing the voucher (SellarComprobante True); every other
        ''' flag starts False.
        ''' </summary>
        Public Property CantidadDecimalesEnCFD As Short = 2
        Public Property HideExchangeRate As Boolean
        Public Property SellarComprobante As Boolean = True
        Public Property IdIntegrator As String = ""
        Public Property SendToMinetra As Boolean
        Public Property Konesh_token As String = ""
        Public Property Konesh_cuenta As String = ""
        Public Property Konesh_usuario As String = ""
        Public Property Konesh_password As String = ""
        ''' <summary>
        ''' The proxy settings are all text, the port included, so any conversion to a number
        ''' happens in the code that reads them.
        ''' </summary>
        Public Property IsProxy As Boolean
        Public Property ProxyServer As String = ""
        Public Property ProxyPort As String = ""
        Public Property ProxyUser As String = ""
        Public Property ProxyPassword As String = ""
        ''' <summary>
        ''' Credentials for the stamping provider; both start as "".
        ''' </summary>
        Public Property UsuarioPAC As String = ""
        Public Property PasswordPAC As String = ""
    End Class

    ''' <summary>
    ''' The stamp data the tax authority returns. UUID stays "" and FechaTimbrado stays
    ''' Date.MinValue until a stamp is filled in.
    ''' </summary>
    Public Class TimbreFiscalDigitalEntity
        Public Property UUID As String = ""
        Public Property FechaTimbrado As Date
        Public Property noCertificadoSAT As String = ""
        Public Property SelloSAT As String = ""
    End Class

    ''' <summary>A generated CFDI: its XML, seal and, once stamped, its timbre.</summary>
    Public Class CfdEntity
        ''' <summary>
        ''' Version starts as "3.3". TimbreFiscalDigital is created with the entity, so it is never
        ''' Nothing, even before stamping.
        ''' </summary>
        Public Property Version As String = "3.3"
        Public Property Serie As String = ""
        Public Property Folio As Integer
        Public Property Fecha As Date
        Public Property ApprovalNumber As Integer
        Public Property ApprovalYear As Integer
        Public Property NoCertificado As String = ""
        Public Property Sello As String = ""
        Public Property CadenaOriginal As String = ""
        Public Property CFDXML As String = ""
        Public Property TimbreFiscalDigital As New TimbreFiscalDigitalEntity
    End Class
End Namespace

Namespace Entities.Cfd33
    Public Class Comprobante
        Public Property Version As String = "3.3"
        Public Property Serie As String
        Public Property Folio As Integer
        ''' <summary>
        ''' Now is evaluated when each Comprobante is constructed, so Fecha is the instance's
        ''' creation time unless a caller sets it. Currency defaults to MXN and type to "I".
        ''' </summary>
        Public Property Fecha As Date = Now
        Public Property FormaPago As String
        Public Property CondicionesDePago As String
        Public Property SubTotal As Decimal
        ''' <summary>
        ''' Descuento and TipoCambio are nullable so that "not given" (Nothing) differs from 0.
        ''' </summary>
        Public Property Descuento As Decimal?
        Public Property Moneda As String = "MXN"
        Public Property TipoCambio As Decimal?
        Public Property Total As Decimal
        Public Property TipoDeComprobante As String = "I"
        Public Property MetodoPago As String
        Public Property LugarExpedicion As String
        ''' <summary>
        ''' Emisor, Receptor and an empty Conceptos list exist from construction; Impuestos and
        ''' Complemento start as Nothing.
        ''' </summary>
        Public Property Emisor As New Emisor
        Public Property Receptor As New Receptor
        Public Property Conceptos As New List(Of Concepto)
        Public Property Impuestos As Impuestos
        Public Property Complemento As Complemento
    End Class
    Public Class Emisor
        Public Property Rfc As String
        Public Property Nombre As String
        Public Property RegimenFiscal As String
    End Class
    Public Class Receptor
        Public Property Rfc As String
        Public Property Nombre As String
        Public Property ResidenciaFiscal As String
        Public Property NumRegIdTrib As String
        Public Property UsoCFDI As String
    End Class
    ''' <summary>
    ''' Importe and Descuento are stored as given; nothing here derives Importe from Cantidad times
    ''' ValorUnitario.
    ''' </summary>
    Public Class Concepto
        Public Property ClaveProdServ As String
        Public Property NoIdentificacion As String
        Public Property Cantidad As Decimal
        Public Property ClaveUnidad As String
        Public Property Unidad As String
        Public Property Descripcion As String
        Public Property ValorUnitario As Decimal
        Public Property Importe As Decimal
        Public Property Descuento As Decimal?
        Public Property Impuestos As Impuestos
    End Class
    ''' <summary>
    ''' Both totals are nullable, so a voucher without withholdings can leave
    ''' TotalImpuestosRetenidos as Nothing instead of 0. Both lists start as Nothing.
    ''' </summary>
    Public Class Impuestos
        Public Property TotalImpuestosRetenidos As Decimal?
        Public Property TotalImpuestosTrasladados As Decimal?
        Public Property Retenciones As List(Of Retencion)
        Public Property Traslados As List(Of Traslado)
    End Class
    ''' <summary>
    ''' Every numeric field is nullable, so Base, rate and amount can each be absent.
    ''' </summary>
    Public Class Traslado
        Public Property Base As Decimal?
        Public Property Impuesto As String
        Public Property TipoFactor As String
        Public Property TasaOCuota As Decimal?
        Public Property Importe As Decimal?
    End Class
    Public Class Retencion
        Public Property Base As Decimal?
        Public Property Impuesto As String
        Public Property TipoFactor As String
        Public Property TasaOCuota As Decimal?
        Public Property Importe As Decimal?
    End Class
    ''' <summary>
    ''' Only the payment-receipt complement has a slot here; it starts as Nothing.
    ''' </summary>
    Public Class Complemento
        Public Property RecepcionPagos As Complementos.RecepcionPagos.CLS_RecepcionPagos
    End Class
End Namespace

Namespace Entities.Complementos.RecepcionPagos
    ''' <summary>Complemento de recepción de pagos 1.0 (pago10:Pagos).</summary>
    Public Class CLS_RecepcionPagos
        Public Property Version As String = "1.0"
        ''' <summary>
        ''' Pagos starts as Nothing; a payments complement gets its list from the caller.
        ''' </summary>
        Public Property Pagos As List(Of CLS_Pago)
    End Class
    Public Class CLS_Pago
        Public Property FechaPago As Date
        Public Property FormaDePagoP As String
        Public Property MonedaP As String
        ''' <summary>
        ''' TipoCambioP is nullable, to be left as Nothing when it is not given. Monto is a plain
        ''' Decimal.
        ''' </summary>
        Public Property TipoCambioP As Decimal?
        Public Property Monto As Decimal
        Public Property NumOperacion As String
        Public Property RfcEmisorCtaOrd As String
        Public Property NomBancoOrdExt As String
        Public Property CtaOrdenante As String
        Public Property RfcEmisorCtaBen As String
        Public Property CtaBeneficiario As String
        Public Property TipoCadPago As String
        Public Property CertPago As String
        Public Property CadPago As String
        Public Property SelloPago As String
        ''' <summary>
        ''' Both lists start as Nothing. CLS_Impuestos here is this namespace's own type, not the
        ''' one in PagoTerceros.
        ''' </summary>
        Public Property Documentos As List(Of CLS_DoctoRelacionado)
        Public Property Impuestos As List(Of CLS_Impuestos)
    End Class
    ''' <summary>
    ''' Folio is text here, while Comprobante.Folio is an Integer. The amounts and NumParcialidad
    ''' are nullable, so each one can be left out.
    ''' </summary>
    Public Class CLS_DoctoRelacionado
        Public Property IdDocumento As String
        Public Property Serie As String
        Public Property Folio As String
        Public Property MonedaDR As String
        Public Property TipoCambioDR As Decimal?
        Public Property MetodoDePagoDR As String
        Public Property NumParcialidad As Integer?
        Public Property ImpSaldoAnt As Decimal?
        Public Property ImpPagado As Decimal?
        Public Property ImpSaldoInsoluto As Decimal?
    End Class
    ''' <summary>
    ''' Same name as the class in Complementos.PagoTerceros but a different type; the namespace
    ''' decides which one a file gets.
    ''' </summary>
    Public Class CLS_Impuestos
        Public Property TotalImpuestosRetenidos As Decimal?
        Public Property TotalImpuestosTrasladados As Decimal?
        Public Property Retenciones As List(Of CLS_Retencion)
        Public Property Traslados As List(Of CLS_Traslado)
    End Class
    Public Class CLS_Traslado
        Public Property Impuesto As String
        Public Property TipoFactor As String
        Public Property TasaOCuota As Decimal?
        Public Property Importe As Decimal?
    End Class
    ''' <summary>
    ''' Impuesto is a String here, unlike the enum-typed CLS_Retencion of the third-party
    ''' complement.
    ''' </summary>
    Public Class CLS_Retencion
        Public Property Impuesto As String
        Public Property Importe As Decimal?
    End Class
End Namespace
