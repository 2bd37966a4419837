' A deposit record made of auto-implemented properties, plus a Detalle list of
' CLS_PrivemexDepositosDETInfo items. A nested FieldName class gives a column-name string for each
' scalar property. The class holds no logic, and there is no constructor, so the strings and
' Detalle start as Nothing and the numbers start at 0.
Namespace EntityObjects
  Public Class CLS_PrivemexDepositosInfo

    Public Property Id As Integer
    Public Property ClaveLiquidacion As String
    Public Property ClaveMoneda As String
    Public Property MonedaDescripcion As String
    Public Property NombreCliente As String
    Public Property NumeroContrato As String
    Public Property SucursalContrato As String
    ''' <summary>
    ''' Fecha and Hora are separate DateTime values, and nothing here combines them.
    ''' </summary>
    Public Property Fecha As DateTime
    Public Property Hora As DateTime
    Public Property NombreDepositante As String
    Public Property AliasDepositante As Double
    Public Property EmpleadoId As Double
    Public Property CLABEDepositante As String
    Public Property CorreoDepositante As String
    Public Property MontoDepositado As Double
    Public Property CLABEContrato As String
    Public Property Empresa As String
    Public Property MontoRecibido As Double
    Public Property BancoReceptor As String
    Public Property Saldado As String

    ''' <summary>
    ''' Detalle is the only property without a FieldName constant. It stays Nothing until a caller
    ''' assigns a list.
    ''' </summary>
    Public Property Detalle As List(Of CLS_PrivemexDepositosDETInfo)

    ''' <summary>
    ''' Columnas para llenar la consulta
    ''' </summary>
    Public Class FieldName
      ''' <summary>
      ''' Id maps to "NUM_DOC" rather than to its own name. The other 19 constants repeat their
      ''' property names exactly.
      ''' </summary>
      Public Const Id As String = "NUM_DOC"
      Public Const ClaveLiquidacion As String = "ClaveLiquidacion"
      Public Const ClaveMoneda As String = "ClaveMoneda"
      Public Const MonedaDescripcion As String = "MonedaDescripcion"
      Public Const NombreCliente As String = "NombreCliente"
      Public Const NumeroContrato As String = "NumeroContrato"
      Public Const SucursalContrato As String = "SucursalContrato"
      Public Const Fecha As String = "Fecha"
      Public Const Hora As String = "Hora"
      Public Const NombreDepositante As String = "NombreDepositante"
      Public Const AliasDepositante As String = "AliasDepositante"
      Public Const EmpleadoId As String = "EmpleadoId"
      Public Const CLABEDepositante As String = "CLABEDepositante"
      Public Const CorreoDepositante As String = "CorreoDepositante"
      Public Const MontoDepositado As String = "MontoDepositado"
      Public Const CLABEContrato As String = "CLABEContrato"
      Public Const Empresa As String = "Empresa"
      Public Const MontoRecibido As String = "MontoRecibido"
      Public Const BancoReceptor As String = "BancoReceptor"
      Public Const Saldado As String = "Saldado"
    End Class


  End Class
End Namespace
