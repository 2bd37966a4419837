' Holds one record of account, bank and cheque-folio settings as plain get/set properties, and a
' nested FieldNames class gives the string key for each property. Nothing is checked or computed:
' each setter stores its value as given and each getter returns it. Until a caller assigns them,
' numbers stay 0, flags stay False and strings stay Nothing. Code that fills or reads these
' objects is expected to pair each property with the FieldNames constant of the same name.
Namespace EntityObjects

    Public Class CLS_ChequeraInfo

#Region "Declaraciones"

        Private m_id As Integer
        ''' <summary>
        ''' This flag is stored separately from TipoTransferencia, and the class does not keep the
        ''' two consistent. A False flag with a filled TipoTransferencia is kept unchanged.
        ''' </summary>
        Private m_esTransferencia As Boolean

        Private m_CveCon20 As String
        Private m_NumCta20 As String
        Private m_NomBan20 As String
        ''' <summary>
        ''' FolChe20 is an Integer while the other fields ending in 20 are strings, so a value read
        ''' as text must be converted before it is assigned here.
        ''' </summary>
        Private m_FolChe20 As Integer
        Private m_Sucurs20 As String
        Private m_CveBusqDefault As String
        ''' <summary>
        ''' Integer key with no range check. A value of 0 here cannot be told apart from a key that
        ''' was never set.
        ''' </summary>
        Private m_idReportCheque As Integer

        Private m_TipoTransferencia As String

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

        Public Property esTransferencia() As Boolean
            Get
                Return m_esTransferencia
            End Get
            Set(ByVal Value As Boolean)
                m_esTransferencia = Value
            End Set
        End Property
        Public Property CveCon20() As String
            Get
                Return m_CveCon20
            End Get
            Set(ByVal Value As String)
                m_CveCon20 = Value
            End Set
        End Property

        Public Property NumCta20() As String
            Get
                Return m_NumCta20
            End Get
            Set(ByVal Value As String)
                m_NumCta20 = Value
            End Set
        End Property

        Public Property NomBan20() As String
            Get
                Return m_NomBan20
            End Get
            Set(ByVal Value As String)
                m_NomBan20 = Value
            End Set
        End Property

        Public Property FolChe20() As Integer
            Get
                Return m_FolChe20
            End Get
            Set(ByVal Value As Integer)
                m_FolChe20 = Value
            End Set
        End Property

        Public Property Sucurs20() As String
            Get
                Return m_Sucurs20
            End Get
            Set(ByVal Value As String)
                m_Sucurs20 = Value
            End Set
        End Property

        Public Property CveBusqDefault() As String
            Get
                Return m_CveBusqDefault
            End Get
            Set(ByVal Value As String)
                m_CveBusqDefault = Value
            End Set
        End Property
        Public Property idReportCheque() As Integer
            Get
                Return m_idReportCheque
            End Get
            Set(ByVal Value As Integer)
                m_idReportCheque = Value
            End Set
        End Property

        Public Property TipoTransferencia() As String
            Get
                Return m_TipoTransferencia
            End Get
            Set(ByVal Value As String)
                m_TipoTransferencia = Value
            End Set
        End Property


#End Region

#Region "Auxiliares"

        ''' <summary>
        ''' Key strings for the properties. Each constant equals its property name except Id.
        ''' </summary>
        Public Class FieldNames
            ''' <summary>
            ''' Id maps to num_doc rather than to its property name, so a lookup that builds keys
            ''' from property names would miss this one.
            ''' </summary>
            Public Const Id As String = "num_doc"

            Public Const CveCon20 As String = "CveCon20"
            Public Const NumCta20 As String = "NumCta20"
            Public Const NomBan20 As String = "NomBan20"
            Public Const FolChe20 As String = "FolChe20"
            Public Const Sucurs20 As String = "Sucurs20"
            Public Const CveBusqDefault As String = "CveBusqDefault"
            Public Const idReportCheque As String = "idReportCheque"
            Public Const esTransferencia As String = "esTransferencia"
            Public Const TipoTransferencia As String = "TipoTransferencia"
        End Class
#End Region

    End Class

End Namespace
