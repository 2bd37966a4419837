' Holds one configuration record for a poliza import process as plain get/set properties, with a
' nested FieldNames class of matching key strings. The setters accept any value without checks, so
' range or consistency rules are not enforced by this class. Two of the flags and the
' TipoImportaLayoutXLS code sit side by side with no link between them here. Any rule such as "the
' type only matters when the XLS flag is on" has to be enforced by the code that reads the object.
' ClaveSistemaContable is the only field given a starting value.
Namespace EntityObjects
    Public Class CLS_ConfigImportaPolizaInfo

#Region "Declaraciones"

        Private m_id As Integer
        Private m_NumProceso As Integer
        Private m_NombreProceso As String
        ''' <summary>
        ''' CveBusqueda1 and CveBusqueda2 are independent strings. Either can be Nothing while the
        ''' other is set, and neither is compared against the other.
        ''' </summary>
        Private m_CveBusqueda1 As String
        Private m_CveBusqueda2 As String
        Private m_BookTemporal As String
        ''' <summary>
        ''' Starts as an empty string rather than Nothing, so reading ClaveSistemaContable on a
        ''' fresh object gives a string and string methods can be called on it without a null check.
        ''' Assigning Nothing through the setter removes that guarantee.
        ''' </summary>
        Private m_ClaveSistemaContable As String = ""
        Private m_IdCapturaPoliza As Integer

        ''' <summary>
        ''' The two Boolean flags default to False. An object that was never filled therefore
        ''' reports neither XLS layout import nor import by date.
        ''' </summary>
        Private m_ImportaLayoutXLS As Boolean
        ''' <summary>
        ''' Integer code with no enumeration or bounds in this class. It defaults to 0, and the
        ''' meaning of each value is decided by the code that reads it.
        ''' </summary>
        Private m_TipoImportaLayoutXLS As Integer
        Private m_ImportaPorFecha As Boolean


#End Region

#Region "Propiedades"
        Public Property Id() As Integer
            Get
                Return m_id
            End Get
            Set(ByVal Value As Integer)
                m_id = Value
            End Set
        End Property

        Public Property NumProceso() As Integer
            Get
                Return m_NumProceso
            End Get
            Set(ByVal Value As Integer)
                m_NumProceso = Value
            End Set
        End Property

        Public Property NombreProceso() As String
            Get
                Return m_NombreProceso
            End Get
            Set(ByVal Value As String)
                m_NombreProceso = Value
            End Set
        End Property

        Public Property CveBusqueda1() As String
            Get
                Return m_CveBusqueda1
            End Get
            Set(ByVal Value As String)
                m_CveBusqueda1 = Value
            End Set
        End Property

        Public Property CveBusqueda2() As String
            Get
                Return m_CveBusqueda2
            End Get
            Set(ByVal Value As String)
                m_CveBusqueda2 = Value
            End Set
        End Property

        Public Property BookTemporal() As String
            Get
                Return m_BookTemporal
            End Get
            Set(ByVal Value As String)
                m_BookTemporal = Value
            End Set
        End Property

        Public Property ClaveSistemaContable() As String
            Get
                Return m_ClaveSistemaContable
            End Get
            Set(ByVal Value As String)
                m_ClaveSistemaContable = Value
            End Set
        End Property

        Public Property IdCapturaPoliza() As Integer
            Get
                Return m_IdCapturaPoliza
            End Get
            Set(ByVal Value As Integer)
                m_IdCapturaPoliza = Value
            End Set
        End Property

        Public Property ImportaLayoutXLS() As Boolean
            Get
                Return m_ImportaLayoutXLS
            End Get
            Set(ByVal Value As Boolean)
                m_ImportaLayoutXLS = Value
            End Set
        End Property
        Public Property TipoImportaLayoutXLS() As Integer
            Get
                Return m_TipoImportaLayoutXLS
            End Get
            Set(ByVal Value As Integer)
                m_TipoImportaLayoutXLS = Value
            End Set
        End Property

        Public Property ImportaPorFecha() As Boolean
            Get
                Return m_ImportaPorFecha
            End Get
            Set(ByVal Value As Boolean)
                m_ImportaPorFecha = Value
            End Set
        End Property

#End Region

#Region "Auxiliares"

        ''' <summary>
        ''' Key strings for the properties. Every constant matches its property name except Id, and
        ''' ClaveSistemaContable has a key like the others even though it is the only field with a
        ''' starting value.
        ''' </summary>
        Public Class FieldNames
            ''' <summary>
            ''' Id maps to num_doc, the same key the other entity classes use for their Id.
            ''' </summary>
            Public Const Id As String = "num_doc"

            Public Const NumProceso As String = "NumProceso"
            Public Const NombreProceso As String = "NombreProceso"
            Public Const CveBusqueda1 As String = "CveBusqueda1"
            Public Const CveBusqueda2 As String = "CveBusqueda2"
            Public Const BookTemporal As String = "BookTemporal"
            Public Const ClaveSistemaContable As String = "ClaveSistemaContable"
            Public Const IdCapturaPoliza As String = "IdCapturaPoliza"
            Public Const ImportaLayoutXLS As String = "ImportaLayoutXLS"
            Public Const TipoImportaLayoutXLS As String = "TipoImportaLayoutXLS"
            Public Const ImportaPorFecha As String = "ImportaPorFecha"

        End Class

#End Region

    End Class
End Namespace
