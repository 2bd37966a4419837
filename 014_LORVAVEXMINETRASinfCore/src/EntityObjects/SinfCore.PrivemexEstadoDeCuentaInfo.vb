' A header record with opening and closing balance fields and a Movimientos list of nested
' CLS_Movimientos_Info rows, all as auto-implemented properties with no logic. FieldName gives a
' column-name string for each header property, and its nested Details class does the same for each
' movement property, which keeps header and movement columns in separate groups. There is no
' constructor, so Movimientos is Nothing until a list is assigned.
Namespace EntityObjects
  Public Class CLS_PrivemexEstadoDeCuentaInfo

    Public Property Id As Integer
    Public Property Cabecera1 As String
    Public Property Cabecera2 As String
    Public Property ClaveBanco As String
    Public Property Fecha As DateTime
    Public Property Secuencia As Integer
    Public Property ReferRelacionada As String
    Public Property NumeroContrato As String
    Public Property CLABE As String
    Public Property MesEmision As Integer
    Public Property NumeroSecuencia As Integer
    ''' <summary>
    ''' The SalIni fields (type, date, currency) go with SaldoInicial, and the SalFin fields go with
    ''' SaldoFinal in the same order.
    ''' </summary>
    Public Property SalIniTipo As String
    Public Property SalIniFecha As DateTime
    Public Property SalIniMoneda As String
    Public Property SaldoInicial As Double
    Public Property SalFinTipo As String
    Public Property SalFinFecha As DateTime
    Public Property SalFinMoneda As String
    Public Property SaldoFinal As Double

    ''' <summary>
    ''' The element type resolves to the nested class declared below.
    ''' </summary>
    Public Property Movimientos As List(Of CLS_Movimientos_Info)

    ''' <summary>
    ''' Columnas para llenar la consulta
    ''' </summary>
    Public Class FieldName
      ''' <summary>
      ''' The header key is "NUM_DOC" while the movement key in Details is "idDet", so the two Id
      ''' properties are tied to different names.
      ''' </summary>
      Public Const Id As String = "NUM_DOC"
      Public Const Cabecera1 As String = "Cabecera1"
      Public Const Cabecera2 As String = "Cabecera2"
      Public Const ClaveBanco As String = "ClaveBanco"
      Public Const Fecha As String = "Fecha"
      Public Const Secuencia As String = "Secuencia"
      Public Const ReferRelacionada As String = "ReferRelacionada"
      Public Const NumeroContrato As String = "NumeroContrato"
      Public Const CLABE As String = "CLABE"
      Public Const MesEmision As String = "MesEmision"
      Public Const NumeroSecuencia As String = "NumeroSecuencia"
      Public Const SalIniTipo As String = "SalIniTipo"
      Public Const SalIniFecha As String = "SalIniFecha"
      Public Const SalIniMoneda As String = "SalIniMoneda"
      Public Const SaldoInicial As String = "SaldoInicial"
      Public Const SalFinTipo As String = "SalFinTipo"
      Public Const SalFinFecha As String = "SalFinFecha"
      Public Const SalFinMoneda As String = "SalFinMoneda"
      Public Const SaldoFinal As String = "SaldoFinal"

      Public Class Details
        ''' <summary>
        ''' Details has one constant for each of the ten CLS_Movimientos_Info properties, and only
        ''' Id differs from its property name.
        ''' </summary>
        Public Const Id As String = "idDet"
        Public Const MovtoFecha As String = "MovtoFecha"
        Public Const MovtoTipo As String = "MovtoTipo"
        Public Const MovtoImporte As String = "MovtoImporte"
        Public Const MovtoTipoOper As String = "MovtoTipoOper"
        Public Const MovtoReferTrans As String = "MovtoReferTrans"
        Public Const MovtoInforAdic As String = "MovtoInforAdic"
        Public Const MovtoClaveOper As String = "MovtoClaveOper"
        Public Const MovtoReferOper As String = "MovtoReferOper"
        Public Const ClienteOrdenante As String = "ClienteOrdenante"
      End Class

    End Class

    ''' <summary>
    ''' This class is nested inside the statement class, so outside code refers to it as
    ''' CLS_PrivemexEstadoDeCuentaInfo.CLS_Movimientos_Info.
    ''' </summary>
    Public Class CLS_Movimientos_Info
      Public Property Id As Integer
      Public Property MovtoFecha As DateTime
      Public Property MovtoTipo As String
      Public Property MovtoImporte As Double
      Public Property MovtoTipoOper As String
      Public Property MovtoReferTrans As String
      Public Property MovtoInforAdic As String
      Public Property MovtoClaveOper As String
      Public Property MovtoReferOper As String

      ''' <summary>
      ''' ClienteOrdenante is the only movement property without the Movto prefix, and its Details
      ''' constant uses the same name.
      ''' </summary>
      Public Property ClienteOrdenante As String
    End Class

  End Class
End Namespace
