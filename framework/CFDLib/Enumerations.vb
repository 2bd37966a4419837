''' <summary>Kind of operation of a voucher type (the ids of the TipoOperacion catalogue).</summary>
Public Enum TipoOperacion
    Factura = 1
    NotaCredito = 2
    Traslado = 3
    Pago = 4
End Enum
