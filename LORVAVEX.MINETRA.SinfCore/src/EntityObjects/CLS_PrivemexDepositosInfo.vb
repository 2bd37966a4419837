' Carries one header record's values together with a list of objects of the detail type, kept in
' Detalle. Each scalar property has a matching column-name constant in FieldName. The header and
' the detail type share NUM_DOC as their Id column. The class only stores values; filling it is
' left to the calling code, including creating and filling the Detalle list.
Namespace EntityObjects
''' <summary>
''' Every property is a direct get/set over its backing field with no checks, so values arrive
''' exactly as the caller supplies them.
''' </summary>
Public Class CLS_PrivemexDepositosInfo
    Inherits System.Object

#Region "Variables"

    ''' <summary>
    ''' These are the column names for the properties. Id maps to "NUM_DOC", the same column name
    ''' that CLS_PrivemexDepositosDETInfo uses for its Id.
    ''' </summary>
    Class FieldName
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
        ''' <summary>
        ''' FieldName has one constant for each of the twenty scalar properties and none for
        ''' Detalle. The detail list has no column of its own here and must be filled separately.
        ''' </summary>
        Public Const Saldado As String = "Saldado"
    End Class

    Private _Id As Integer
    Private _ClaveLiquidacion As String
    Private _ClaveMoneda As String
    Private _MonedaDescripcion As String
    Private _NombreCliente As String
    Private _NumeroContrato As String
    Private _SucursalContrato As String
    ''' <summary>
    ''' Fecha and Hora are both stored as Date, so each holds a full date-and-time value. Which part
    ''' matters depends on how the caller fills them.
    ''' </summary>
    Private _Fecha As Date
    Private _Hora As Date
    Private _NombreDepositante As String
    ''' <summary>
    ''' AliasDepositante and EmpleadoId are held as Double, so their column values have to be
    ''' numeric or converted before assignment.
    ''' </summary>
    Private _AliasDepositante As Double
    Private _EmpleadoId As Double
    Private _CLABEDepositante As String
    Private _CorreoDepositante As String
    ''' <summary>
    ''' MontoDepositado and MontoRecibido are separate Doubles; nothing here compares them or
    ''' derives one from the other.
    ''' </summary>
    Private _MontoDepositado As Double
    Private _CLABEContrato As String
    Private _Empresa As String
    Private _MontoRecibido As Double
    Private _BancoReceptor As String
    ''' <summary>
    ''' Saldado is a String, not a Boolean, so this class sets no rule on which values it may hold.
    ''' </summary>
    Private _Saldado As String

    ''' <summary>
    ''' The list starts as Nothing because neither this declaration nor the constructor creates it.
    ''' A list must be assigned through Detalle before detail items are added, or calls on it throw
    ''' NullReferenceException.
    ''' </summary>
    Private _Detalle As List(Of CLS_PrivemexDepositosDETInfo)

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Performs only the base construction and sets no defaults.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Properties"

    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal Value As Integer)
            _Id = Value
        End Set
    End Property

    Public Property ClaveLiquidacion() As String
        Get
            Return _ClaveLiquidacion
        End Get
        Set(ByVal Value As String)
            _ClaveLiquidacion = Value
        End Set
    End Property

    Public Property ClaveMoneda() As String
        Get
            Return _ClaveMoneda
        End Get
        Set(ByVal Value As String)
            _ClaveMoneda = Value
        End Set
    End Property

    Public Property MonedaDescripcion() As String
        Get
            Return _MonedaDescripcion
        End Get
        Set(ByVal Value As String)
            _MonedaDescripcion = Value
        End Set
    End Property

    Public Property NombreCliente() As String
        Get
            Return _NombreCliente
        End Get
        Set(ByVal Value As String)
            _NombreCliente = Value
        End Set
    End Property

    Public Property NumeroContrato() As String
        Get
            Return _NumeroContrato
        End Get
        Set(ByVal Value As String)
            _NumeroContrato = Value
        End Set
    End Property

    Public Property SucursalContrato() As String
        Get
            Return _SucursalContrato
        End Get
        Set(ByVal Value As String)
            _SucursalContrato = Value
        End Set
    End Property

    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(ByVal Value As Date)
            _Fecha = Value
        End Set
    End Property

    Public Property Hora() As Date
        Get
            Return _Hora
        End Get
        Set(ByVal Value As Date)
            _Hora = Value
        End Set
    End Property

    Public Property NombreDepositante() As String
        Get
            Return _NombreDepositante
        End Get
        Set(ByVal Value As String)
            _NombreDepositante = Value
        End Set
    End Property

    Public Property AliasDepositante() As Double
        Get
            Return _AliasDepositante
        End Get
        Set(ByVal Value As Double)
            _AliasDepositante = Value
        End Set
    End Property

    Public Property EmpleadoId() As Double
        Get
            Return _EmpleadoId
        End Get
        Set(ByVal Value As Double)
            _EmpleadoId = Value
        End Set
    End Property

    Public Property CLABEDepositante() As String
        Get
            Return _CLABEDepositante
        End Get
        Set(ByVal Value As String)
            _CLABEDepositante = Value
        End Set
    End Property

    Public Property CorreoDepositante() As String
        Get
            Return _CorreoDepositante
        End Get
        Set(ByVal Value As String)
            _CorreoDepositante = Value
        End Set
    End Property

    Public Property MontoDepositado() As Double
        Get
            Return _MontoDepositado
        End Get
        Set(ByVal Value As Double)
            _MontoDepositado = Value
        End Set
    End Property

    Public Property CLABEContrato() As String
        Get
            Return _CLABEContrato
        End Get
        Set(ByVal Value As String)
            _CLABEContrato = Value
        End Set
    End Property

    Public Property Empresa() As String
        Get
            Return _Empresa
        End Get
        Set(ByVal Value As String)
            _Empresa = Value
        End Set
    End Property

    Public Property MontoRecibido() As Double
        Get
            Return _MontoRecibido
        End Get
        Set(ByVal Value As Double)
            _MontoRecibido = Value
        End Set
    End Property

    Public Property BancoReceptor() As String
        Get
            Return _BancoReceptor
        End Get
        Set(ByVal Value As String)
            _BancoReceptor = Value
        End Set
    End Property

    Public Property Saldado() As String
        Get
            Return _Saldado
        End Get
        Set(ByVal Value As String)
            _Saldado = Value
        End Set
    End Property

    ''' <summary>
    ''' Get returns the stored list itself, not a copy, so items added through the returned list
    ''' change this object. Set replaces the whole list reference, and assigning Nothing restores
    ''' the initial state.
    ''' </summary>
    Public Property Detalle() As List(Of CLS_PrivemexDepositosDETInfo)
        Get
            Return _Detalle
        End Get
        Set(ByVal Value As List(Of CLS_PrivemexDepositosDETInfo))
            _Detalle = Value
        End Set
    End Property
#End Region

    
End Class
End Namespace
