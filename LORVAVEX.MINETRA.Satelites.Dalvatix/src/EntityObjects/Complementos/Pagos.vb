' Written from the callers: a payment received (complemento de recepción de pagos 1.0) as the payment BALs hand it over.
Namespace EntityObjects.Complementos
    ''' <summary>
    ''' Holds one received payment together with its related documents and tax blocks. The string
    ''' properties with an initializer start as empty text, and MonedaP starts as "MXN". The other
    ''' string properties start as Nothing, so code reading them must allow for Nothing.
    ''' </summary>
    Public Class CLS_Pago
        Public Property RFC As String = ""
        Public Property CuentaPago As String = ""
        Public Property FechaPago As Date
        Public Property FormaDePagoP As String = ""
        Public Property MonedaP As String = "MXN"
        ''' <summary>
        ''' The exchange rate here is text, unlike TipoCambioDR of the related document, which is a
        ''' nullable Decimal.
        ''' </summary>
        Public Property TipoCambioP As String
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
        ''' Both lists are created with each instance, so a new payment starts with empty lists
        ''' rather than Nothing and callers can Add to them straight away.
        ''' </summary>
        Public Property Documentos As New List(Of CLS_DoctoRelacionado)
        Public Property Impuestos As New List(Of CLS_Impuestos)
    End Class
    Public Class CLS_DoctoRelacionado
        Public Property IdDocumento As String = ""
        Public Property Serie As String = ""
        Public Property Folio As String = ""
        Public Property MonedaDR As String = "MXN"
        ''' <summary>
        ''' TipoCambioDR and NumParcialidad are nullable so that an absent value stays distinct from
        ''' zero; TipoCambioFactura keeps a rate separately, as text.
        ''' </summary>
        Public Property TipoCambioDR As Decimal?
        Public Property TipoCambioFactura As String = ""
        Public Property MetodoDePagoDR As String = ""
        Public Property NumParcialidad As Integer?
        ''' <summary>
        ''' The three balances are independent: nothing in this class computes ImpSaldoInsoluto, so
        ''' a caller that sets ImpSaldoAnt to 1000 and ImpPagado to 400 must set 600 itself.
        ''' </summary>
        Public Property ImpSaldoAnt As Decimal
        Public Property ImpPagado As Decimal
        Public Property ImpSaldoInsoluto As Decimal
    End Class
    Public Class CLS_Impuestos
        ''' <summary>
        ''' The totals are not summed from Retenciones or Traslados; they stay Nothing unless a
        ''' caller sets them.
        ''' </summary>
        Public Property TotalImpuestosRetenidos As Decimal?
        Public Property TotalImpuestosTrasladados As Decimal?
        Public Property Retenciones As New List(Of CLS_Retencion)
        Public Property Traslados As New List(Of CLS_Traslado)
    End Class
    Public Class CLS_Retencion
        Public Property Impuesto As String = ""
        Public Property Importe As Decimal?
    End Class
    Public Class CLS_Traslado
        Public Property Impuesto As String = ""
        Public Property TipoFactor As String = ""
        ''' <summary>
        ''' Rate and amount are nullable so a transfer line can carry only its tax and factor.
        ''' </summary>
        Public Property TasaOCuota As Decimal?
        Public Property Importe As Decimal?
    End Class
End Namespace
