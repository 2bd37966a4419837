' Holds one check-account record as plain data: every property stores and returns its private
' field unchanged, with no validation or derived values. The nested FieldNames class gives one
' string constant per property, for code that reads or writes these values by field name. Nothing
' here initializes the fields, so unset strings stay Nothing, unset numbers 0 and unset Booleans
' False.
Namespace EntityObjects


    Public Class CLS_ChequeraInfo

        Private m_id As Integer
        Public Property Id() As Integer
            Get
                ' Assigning to the property's own name sets the getter's return value, which has
                ' the same effect as Return m_id; several getters in this class use this form.
                Id = m_id
            End Get
            Set(ByVal Value As Integer)
                m_id = Value
            End Set
        End Property

        ''' <summary>
        ''' Every constant except Id equals its property name. Id maps to num_doc, so code that
        ''' builds a field name from the property name would not find the Id value.
        ''' </summary>
        Public Class FieldNames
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


        Private m_esTransferencia As Boolean
        Public Property esTransferencia() As Boolean
            Get
                esTransferencia = m_esTransferencia
            End Get
            Set(ByVal Value As Boolean)
                m_esTransferencia = Value
            End Set
        End Property


        Private m_CveCon20 As String
        Public Property CveCon20() As String
            Get
                CveCon20 = m_CveCon20
            End Get
            Set(ByVal Value As String)
                m_CveCon20 = Value
            End Set
        End Property

        Private m_NumCta20 As String
        Public Property NumCta20() As String
            Get
                Return m_NumCta20
            End Get
            Set(ByVal Value As String)
                m_NumCta20 = Value
            End Set
        End Property

        Private m_NomBan20 As String
        Public Property NomBan20() As String
            Get
                Return m_NomBan20
            End Get
            Set(ByVal Value As String)
                m_NomBan20 = Value
            End Set
        End Property

        ''' <summary>
        ''' Unlike the other ...20 members, FolChe20 is an Integer, so a value stored here must be
        ''' numeric and within Integer range (-2147483648 to 2147483647).
        ''' </summary>
        Private m_FolChe20 As Integer
        Public Property FolChe20() As Integer
            Get
                Return m_FolChe20
            End Get
            Set(ByVal Value As Integer)
                m_FolChe20 = Value
            End Set
        End Property


        Private m_Sucurs20 As String
        Public Property Sucurs20() As String
            Get
                Sucurs20 = m_Sucurs20
            End Get
            Set(ByVal Value As String)
                m_Sucurs20 = Value
            End Set
        End Property

        Private m_CveBusqDefault As String
        Public Property CveBusqDefault() As String
            Get
                Return m_CveBusqDefault
            End Get
            Set(ByVal Value As String)
                m_CveBusqDefault = Value
            End Set
        End Property

        Private m_idReportCheque As Integer
        Public Property idReportCheque() As Integer
            Get
                Return m_idReportCheque
            End Get
            Set(ByVal Value As Integer)
                m_idReportCheque = Value
            End Set
        End Property

        ''' <summary>
        ''' Stored as free text, independent of esTransferencia; nothing here requires the flag to
        ''' be True when a type is set.
        ''' </summary>
        Private m_TipoTransferencia As String
        Public Property TipoTransferencia() As String
            Get
                Return m_TipoTransferencia
            End Get
            Set(ByVal Value As String)
                m_TipoTransferencia = Value
            End Set
        End Property

    End Class


End Namespace
