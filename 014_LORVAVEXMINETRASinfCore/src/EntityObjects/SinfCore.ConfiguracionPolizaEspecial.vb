' One configuration record, keyed by Id and Clave, that stores an account and a department for ten
' posting concepts, each on a cargo side and a credito side, all as public String fields. The only
' logic is the constructor. It sets Id to 0 and each of the 41 String fields to String.Empty, so a
' fresh instance holds no Nothing strings. Unlike the other records in this folder, it has no
' FieldName class of column-name constants.
Namespace EntityObjects
Public Class CLS_ConfiguracionPolizaEspecialInfo

    ''' <summary>
    ''' These are public fields rather than properties, so no code runs when a value is read or
    ''' written.
    ''' </summary>
    Public Id As Integer
    Public Clave As String
    ''' <summary>
    ''' Each concept uses four fields in the same order: Cuenta then Depto for _cargo, then Cuenta
    ''' then Depto for _credito. Keep this pattern when adding a concept.
    ''' </summary>
    Public CuentaIngresoGravado_cargo As String
    Public DeptoIngresoGravado_cargo As String
    Public CuentaIngresoGravado_credito As String
    Public DeptoIngresoGravado_credito As String
    Public CuentaIngresoExento_cargo As String
    Public DeptoIngresoExento_cargo As String
    Public CuentaIngresoExento_credito As String
    Public DeptoIngresoExento_credito As String
    ''' <summary>
    ''' The discounts come in three groups, Plaza, Sucursal and Foraneo. Each group is split into
    ''' Gravado and Exento like the ingreso fields above, so discounts make up six of the ten
    ''' concepts.
    ''' </summary>
    Public CuentaDescuentoPlazaGravado_cargo As String
    Public DeptoDescuentoPlazaGravado_cargo As String
    Public CuentaDescuentoPlazaGravado_credito As String
    Public DeptoDescuentoPlazaGravado_credito As String
    Public CuentaDescuentoPlazaExento_cargo As String
    Public DeptoDescuentoPlazaExento_cargo As String
    Public CuentaDescuentoPlazaExento_credito As String
    Public DeptoDescuentoPlazaExento_credito As String
    Public CuentaDescuentoSucursalGravado_cargo As String
    Public DeptoDescuentoSucursalGravado_cargo As String
    Public CuentaDescuentoSucursalGravado_credito As String
    Public DeptoDescuentoSucursalGravado_credito As String
    Public CuentaDescuentoSucursalExento_cargo As String
    Public DeptoDescuentoSucursalExento_cargo As String
    Public CuentaDescuentoSucursalExento_credito As String
    Public DeptoDescuentoSucursalExento_credito As String
    Public CuentaDescuentoForaneoGravado_cargo As String
    Public DeptoDescuentoForaneoGravado_cargo As String
    Public CuentaDescuentoForaneoGravado_credito As String
    Public DeptoDescuentoForaneoGravado_credito As String
    Public CuentaDescuentoForaneoExento_cargo As String
    Public DeptoDescuentoForaneoExento_cargo As String
    Public CuentaDescuentoForaneoExento_credito As String
    Public DeptoDescuentoForaneoExento_credito As String
    ''' <summary>
    ''' IEPS and IVA are the only concepts with no Gravado/Exento split.
    ''' </summary>
    Public CuentaIEPS_cargo As String
    Public DeptoIEPS_cargo As String
    Public CuentaIEPS_credito As String
    Public DeptoIEPS_credito As String
    Public CuentaIVA_cargo As String
    Public DeptoIVA_cargo As String
    Public CuentaIVA_credito As String
    Public DeptoIVA_credito As String

    ''' <summary>
    ''' Any String field added above needs a matching line here. Without one, that field starts as
    ''' Nothing while all the others start empty.
    ''' </summary>
    Public Sub New()
        ' 0 is already the Integer default, but it is set here explicitly alongside the string
        ' resets.
        Me.Id = 0
        Me.Clave = String.Empty
        Me.CuentaIngresoGravado_cargo = String.Empty
        Me.DeptoIngresoGravado_cargo = String.Empty
        Me.CuentaIngresoGravado_credito = String.Empty
        Me.DeptoIngresoGravado_credito = String.Empty
        Me.CuentaIngresoExento_cargo = String.Empty
        Me.DeptoIngresoExento_cargo = String.Empty
        Me.CuentaIngresoExento_credito = String.Empty
        Me.DeptoIngresoExento_credito = String.Empty
        Me.CuentaDescuentoPlazaGravado_cargo = String.Empty
        Me.DeptoDescuentoPlazaGravado_cargo = String.Empty
        Me.CuentaDescuentoPlazaGravado_credito = String.Empty
        Me.DeptoDescuentoPlazaGravado_credito = String.Empty
        Me.CuentaDescuentoPlazaExento_cargo = String.Empty
        Me.DeptoDescuentoPlazaExento_cargo = String.Empty
        Me.CuentaDescuentoPlazaExento_credito = String.Empty
        Me.DeptoDescuentoPlazaExento_credito = String.Empty
        Me.CuentaDescuentoSucursalGravado_cargo = String.Empty
        Me.DeptoDescuentoSucursalGravado_cargo = String.Empty
        Me.CuentaDescuentoSucursalGravado_credito = String.Empty
        Me.DeptoDescuentoSucursalGravado_credito = String.Empty
        Me.CuentaDescuentoSucursalExento_cargo = String.Empty
        Me.DeptoDescuentoSucursalExento_cargo = String.Empty
        Me.CuentaDescuentoSucursalExento_credito = String.Empty
        Me.DeptoDescuentoSucursalExento_credito = String.Empty
        Me.CuentaDescuentoForaneoGravado_cargo = String.Empty
        Me.DeptoDescuentoForaneoGravado_cargo = String.Empty
        Me.CuentaDescuentoForaneoGravado_credito = String.Empty
        Me.DeptoDescuentoForaneoGravado_credito = String.Empty
        Me.CuentaDescuentoForaneoExento_cargo = String.Empty
        Me.DeptoDescuentoForaneoExento_cargo = String.Empty
        Me.CuentaDescuentoForaneoExento_credito = String.Empty
        Me.DeptoDescuentoForaneoExento_credito = String.Empty
        Me.CuentaIEPS_cargo = String.Empty
        Me.DeptoIEPS_cargo = String.Empty
        Me.CuentaIEPS_credito = String.Empty
        Me.DeptoIEPS_credito = String.Empty
        Me.CuentaIVA_cargo = String.Empty
        Me.DeptoIVA_cargo = String.Empty
        Me.CuentaIVA_credito = String.Empty
        Me.DeptoIVA_credito = String.Empty
    End Sub
End Class

End Namespace
