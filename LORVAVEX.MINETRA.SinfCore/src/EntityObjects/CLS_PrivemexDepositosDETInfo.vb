' Carries the values of one detail record as a plain property bag, with the column name for each
' property kept in the nested FieldName class. The header entity type in this namespace holds
' instances of this class in its Detalle list. Both types map their Id to the same NUM_DOC column.
Namespace EntityObjects
''' <summary>
''' No logic or validation lives here: every property reads and writes its backing field directly.
''' Any consistency between the amount values is left to the code that fills the object.
''' </summary>
Public Class CLS_PrivemexDepositosDETInfo
    Inherits System.Object

#Region "Variables"

    ''' <summary>
    ''' Constant names do not always match the column text. Id maps to NUM_DOC, Serie to FolioSeries
    ''' and Folio to FolioNumber, so code that reads columns has to use these constants rather than
    ''' the property names.
    ''' </summary>
    Class FieldName
        Public Const Id As String = "NUM_DOC"
        Public Const UUID As String = "UUID"
        Public Const Serie As String = "FolioSeries"
        Public Const Folio As String = "FolioNumber"
        Public Const InvoiceDate As String = "InvoiceDate"
        Public Const Moneda As String = "Moneda"
        Public Const Paridad As String = "Paridad"
        Public Const Subtotal As String = "Subtotal"
        Public Const Total As String = "Total"
        Public Const ImpSaldoAnt As String = "ImpSaldoAnt"
        Public Const ImpPagado As String = "ImpPagado"
        Public Const SaldoActual As String = "SaldoActual"
    End Class

    ''' <summary>
    ''' Until they are set, numeric fields hold 0, InvoiceDate holds the default Date value, and the
    ''' String fields hold Nothing. Readers of UUID, Serie, Folio or Moneda must allow for Nothing.
    ''' </summary>
    Private _Id As Integer
    Private _UUID As String
    Private _Serie As String
    Private _Folio As String
    Private _InvoiceDate As Date
    Private _Moneda As String
    Private _Paridad As Double
    Private _Subtotal As Double
    Private _Total As Double
    Private _ImpSaldoAnt As Double
    Private _ImpPagado As Double
    Private _SaldoActual As Double

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Sets no fields, so a new instance carries only the defaults of its backing fields.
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

    Public Property UUID() As String
        Get
            Return _UUID
        End Get
        Set(ByVal Value As String)
            _UUID = Value
        End Set
    End Property

    Public Property Serie() As String
        Get
            Return _Serie
        End Get
        Set(ByVal Value As String)
            _Serie = Value
        End Set
    End Property

    Public Property Folio() As String
        Get
            Return _Folio
        End Get
        Set(ByVal Value As String)
            _Folio = Value
        End Set
    End Property

    Public Property InvoiceDate() As Date
        Get
            Return _InvoiceDate
        End Get
        Set(ByVal Value As Date)
            _InvoiceDate = Value
        End Set
    End Property

    Public Property Moneda() As String
        Get
            Return _Moneda
        End Get
        Set(ByVal Value As String)
            _Moneda = Value
        End Set
    End Property

    Public Property Paridad() As Double
        Get
            Return _Paridad
        End Get
        Set(ByVal Value As Double)
            _Paridad = Value
        End Set
    End Property

    Public Property Subtotal() As Double
        Get
            Return _Subtotal
        End Get
        Set(ByVal Value As Double)
            _Subtotal = Value
        End Set
    End Property

    Public Property Total() As Double
        Get
            Return _Total
        End Get
        Set(ByVal Value As Double)
            _Total = Value
        End Set
    End Property

    Public Property ImpSaldoAnt() As Double
        Get
            Return _ImpSaldoAnt
        End Get
        Set(ByVal Value As Double)
            _ImpSaldoAnt = Value
        End Set
    End Property

    Public Property ImpPagado() As Double
        Get
            Return _ImpPagado
        End Get
        Set(ByVal Value As Double)
            _ImpPagado = Value
        End Set
    End Property

    Public Property SaldoActual() As Double
        Get
            Return _SaldoActual
        End Get
        Set(ByVal Value As Double)
            _SaldoActual = Value
        End Set
    End Property
#End Region

    
End Class
End Namespace
