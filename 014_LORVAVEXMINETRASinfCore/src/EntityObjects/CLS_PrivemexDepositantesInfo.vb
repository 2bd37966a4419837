' Plain property holder for one depositor result, with a per-entry Codigo and Mensaje beside the
' identifying data. Setters store values without checks, so a missing RFC, CLABE or mail address
' stays Nothing. The key class here is named FieldName and spells the Id key in upper case. Code
' written against the FieldNames class of the other entities has to use these exact names.
Namespace EntityObjects

    ''' <summary>
    ''' One depositor entry in a bank reply. CLS_PrivemexRespuestasInfo.Depositantes holds a list of
    ''' these, and both classes carry a ResponseId.
    ''' </summary>
    Public Class CLS_PrivemexDepositantesInfo

#Region "Declaraciones"

        Private _Id As Integer
        ''' <summary>
        ''' Links this entry to its reply. The value is copied in by whoever builds the object;
        ''' nothing here checks it against the owning reply's ResponseId.
        ''' </summary>
        Private _ResponseId As Integer
        ''' <summary>
        ''' Codigo and Mensaje belong to this single entry. One reply can therefore hold entries
        ''' with different codes.
        ''' </summary>
        Private _Codigo As Integer
        Private _Mensaje As String
        ''' <summary>
        ''' ClientId is an Integer that defaults to 0, so an unset client cannot be told apart from
        ''' a client whose id is 0.
        ''' </summary>
        Private _ClientId As Integer
        Private _RFC As String
        Private _Nombre As String
        Private _Correo As String
        ''' <summary>
        ''' CLABE is kept as text, which preserves leading zeros. No length or digit check is
        ''' applied.
        ''' </summary>
        Private _CLABE As String

#End Region

#Region "Propiedades"

        Public Property Id() As Integer
            Get
                Return _Id
            End Get
            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property

        Public Property ResponseId() As Integer
            Get
                Return _ResponseId
            End Get
            Set(ByVal value As Integer)
                _ResponseId = value
            End Set
        End Property

        Public Property Codigo() As Integer
            Get
                Return _Codigo
            End Get
            Set(ByVal value As Integer)
                _Codigo = value
            End Set
        End Property

        Public Property Mensaje() As String
            Get
                Return _Mensaje
            End Get
            Set(ByVal value As String)
                _Mensaje = value
            End Set
        End Property

        Public Property ClientId() As Integer
            Get
                Return _ClientId
            End Get
            Set(ByVal value As Integer)
                _ClientId = value
            End Set
        End Property

        Public Property RFC() As String
            Get
                Return _RFC
            End Get
            Set(ByVal value As String)
                _RFC = value
            End Set
        End Property

        Public Property Nombre() As String
            Get
                Return _Nombre
            End Get
            Set(ByVal value As String)
                _Nombre = value
            End Set
        End Property

        Public Property Correo() As String
            Get
                Return _Correo
            End Get
            Set(ByVal value As String)
                _Correo = value
            End Set
        End Property

        Public Property CLABE() As String
            Get
                Return _CLABE
            End Get
            Set(ByVal value As String)
                _CLABE = value
            End Set
        End Property

#End Region

#Region "Auxiliares"

        ''' <summary>
        ''' Key strings for the properties. The class name is singular here, unlike the FieldNames
        ''' classes in the other entities.
        ''' </summary>
        Public Class FieldName
            ''' <summary>
            ''' NUM_DOC is upper case here while the other entities use num_doc. Any comparison of
            ''' keys that is case-sensitive will treat them as different.
            ''' </summary>
            Public Const Id As String = "NUM_DOC"
            Public Const ResponseId As String = "ResponseId"
            Public Const Codigo As String = "Codigo"
            Public Const Mensaje As String = "Mensaje"
            Public Const ClientId As String = "ClientId"
            Public Const RFC As String = "RFC"
            Public Const Nombre As String = "Nombre"
            Public Const Correo As String = "Correo"
            Public Const CLABE As String = "CLABE"
        End Class

#End Region

    End Class

End Namespace
