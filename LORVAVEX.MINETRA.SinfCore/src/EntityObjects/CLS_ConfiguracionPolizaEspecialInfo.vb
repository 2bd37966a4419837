' Carries the account and department settings for one special policy configuration, identified by
' Id and Clave, as plain public fields with no behaviour. Every text field starts as String.Empty,
' so a new instance reads as blank rather than Nothing until it is filled. Fields come in blocks
' of four per concept: an account and a department for the _cargo side, and the same two for the
' _credito side.
Namespace EntityObjects
Public Class CLS_ConfiguracionPolizaEspecialInfo

    Public Id As Integer = 0

    Public Clave As String = String.Empty

    ''' <summary>
    ''' Ingreso settings split into a Gravado block and an Exento block, each with the same
    ''' four-field layout.
    ''' </summary>
    Public CuentaIngresoGravado_cargo As String = String.Empty
    Public DeptoIngresoGravado_cargo As String = String.Empty
    Public CuentaIngresoGravado_credito As String = String.Empty
    Public DeptoIngresoGravado_credito As String = String.Empty

    Public CuentaIngresoExento_cargo As String = String.Empty
    Public DeptoIngresoExento_cargo As String = String.Empty
    Public CuentaIngresoExento_credito As String = String.Empty
    Public DeptoIngresoExento_credito As String = String.Empty


    ''' <summary>
    ''' Descuento settings repeat the Gravado/Exento split for each of Plaza, Sucursal and Foraneo,
    ''' giving six blocks of four fields. Adding a new variant means adding all four fields to keep
    ''' the pattern.
    ''' </summary>
    Public CuentaDescuentoPlazaGravado_cargo As String = String.Empty
    Public DeptoDescuentoPlazaGravado_cargo As String = String.Empty
    Public CuentaDescuentoPlazaGravado_credito As String = String.Empty
    Public DeptoDescuentoPlazaGravado_credito As String = String.Empty

    Public CuentaDescuentoPlazaExento_cargo As String = String.Empty
    Public DeptoDescuentoPlazaExento_cargo As String = String.Empty
    Public CuentaDescuentoPlazaExento_credito As String = String.Empty
    Public DeptoDescuentoPlazaExento_credito As String = String.Empty

    Public CuentaDescuentoSucursalGravado_cargo As String = String.Empty
    Public DeptoDescuentoSucursalGravado_cargo As String = String.Empty
    Public CuentaDescuentoSucursalGravado_credito As String = String.Empty
    Public DeptoDescuentoSucursalGravado_credito As String = String.Empty

    Public CuentaDescuentoSucursalExento_cargo As String = String.Empty
    Public DeptoDescuentoSucursalExento_cargo As String = String.Empty
    Public CuentaDescuentoSucursalExento_credito As String = String.Empty
    Public DeptoDescuentoSucursalExento_credito As String = String.Empty

    Public CuentaDescuentoForaneoGravado_cargo As String = String.Empty
    Public DeptoDescuentoForaneoGravado_cargo As String = String.Empty
    Public CuentaDescuentoForaneoGravado_credito As String = String.Empty
    Public DeptoDescuentoForaneoGravado_credito As String = String.Empty

    Public CuentaDescuentoForaneoExento_cargo As String = String.Empty
    Public DeptoDescuentoForaneoExento_cargo As String = String.Empty
    Public CuentaDescuentoForaneoExento_credito As String = String.Empty
    Public DeptoDescuentoForaneoExento_credito As String = String.Empty


    ''' <summary>
    ''' IEPS and IVA have a single block each, without the Gravado/Exento split.
    ''' </summary>
    Public CuentaIEPS_cargo As String = String.Empty
    Public DeptoIEPS_cargo As String = String.Empty
    Public CuentaIEPS_credito As String = String.Empty
    Public DeptoIEPS_credito As String = String.Empty

    Public CuentaIVA_cargo As String = String.Empty
    Public DeptoIVA_cargo As String = String.Empty
    Public CuentaIVA_credito As String = String.Empty
    Public DeptoIVA_credito As String = String.Empty

End Class
End Namespace
