Namespace EntityObjects

    ''' <summary>
    ''' A bank reply to a submitted file. It holds the reply's counters and the depositor entries it
    ''' reported.
    ''' </summary>
    Public Class CLS_PrivemexRespuestasInfo

#Region "Declaraciones"

        Private _Id As Integer
        ''' <summary>
        ''' ResponseId and Codigo are Integers, so an unset value reads as 0 rather than Nothing,
        ''' and code that reads them cannot tell "never set" apart from a real 0.
        ''' </summary>
        Private _ResponseId As Integer
        Private _Codigo As Integer
        ''' <summary>
        ''' The string fields start as Nothing rather than as empty strings, so calling a method
        ''' such as Trim on one that was never set raises a NullReferenceException.
        ''' </summary>
        Private _Estado As String
        ''' <summary>
        ''' ClaveUsuario and Contrato are kept as strings, so leading zeros and any other formatting
        ''' in the value are kept exactly as given.
        ''' </summary>
        Private _ClaveUsuario As String
        Private _Contrato As String
        Private _CarpetaServicio As String
        ''' <summary>
        ''' NombreArchivo and ExtensionArchivo are held apart, and nothing here checks whether the
        ''' extension carries a leading dot, so a caller joining the two must decide the separator
        ''' itself.
        ''' </summary>
        Private _NombreArchivo As String
        Private _ExtensionArchivo As String
        ''' <summary>
        ''' These counters all default to 0. Nothing here relates Total, Procesados, Validos,
        ''' Invalidos and ConError to one another, so no sum between them is guaranteed.
        ''' </summary>
        Private _Total As Integer
        ''' <summary>
        ''' Each counter is a separate Integer, and setting one never updates another; negative
        ''' values are also stored without complaint.
        ''' </summary>
        Private _Procesados As Integer
        Private _Validos As Integer
        Private _Invalidos As Integer
        Private _ConError As Integer
        ''' <summary>
        ''' Starts as Nothing, not an empty list. Create the list before adding to it, and test for
        ''' Nothing before iterating.
        ''' </summary>
        Private _Depositantes As List(Of CLS_PrivemexDepositantesInfo)

#End Region

#Region "Propiedades"

        ''' <summary>
        ''' Every property here passes straight through to its backing field with no validation,
        ''' trimming or change notification, so any value, including Nothing, is stored as given.
        ''' </summary>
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

        ''' <summary>
        ''' Estado is free text; nothing here limits it to a set of values, so comparisons on it
        ''' depend on the exact spelling and case that was stored.
        ''' </summary>
        Public Property Estado() As String
            Get
                Return _Estado
            End Get
            Set(ByVal value As String)
                _Estado = value
            End Set
        End Property
        Public Property ClaveUsuario() As String
            Get
                Return _ClaveUsuario
            End Get
            Set(ByVal value As String)
                _ClaveUsuario = value
            End Set
        End Property
        Public Property Contrato() As String
            Get
                Return _Contrato
            End Get
            Set(ByVal value As String)
                _Contrato = value
            End Set
        End Property

        Public Property CarpetaServicio() As String
            Get
                Return _CarpetaServicio
            End Get
            Set(ByVal value As String)
                _CarpetaServicio = value
            End Set
        End Property
        Public Property NombreArchivo() As String
            Get
                Return _NombreArchivo
            End Get
            Set(ByVal value As String)
                _NombreArchivo = value
            End Set
        End Property
        Public Property ExtensionArchivo() As String
            Get
                Return _ExtensionArchivo
            End Get
            Set(ByVal value As String)
                _ExtensionArchivo = value
            End Set
        End Property
        Public Property Total() As Integer
            Get
                Return _Total
            End Get
            Set(ByVal value As Integer)
                _Total = value
            End Set
        End Property
        Public Property Procesados() As Integer
            Get
                Return _Procesados
            End Get
            Set(ByVal value As Integer)
                _Procesados = value
            End Set
        End Property
        Public Property Validos() As Integer
            Get
                Return _Validos
            End Get
            Set(ByVal value As Integer)
                _Validos = value
            End Set
        End Property
        Public Property Invalidos() As Integer
            Get
                Return _Invalidos
            End Get
            Set(ByVal value As Integer)
                _Invalidos = value
            End Set
        End Property

        Public Property ConError() As Integer
            Get
                Return _ConError
            End Get
            Set(ByVal value As Integer)
                _ConError = value
            End Set
        End Property

        ''' <summary>
        ''' The getter returns the stored list itself, a reference type, so adding to or removing
        ''' from what it returns changes this object's entries; the setter likewise keeps the
        ''' caller's list rather than a copy of it.
        ''' </summary>
        Public Property Depositantes() As List(Of CLS_PrivemexDepositantesInfo)
            Get
                Return _Depositantes
            End Get
            Set(ByVal value As List(Of CLS_PrivemexDepositantesInfo))
                ' Assigning Nothing is accepted and returns the property to its starting, unset
                ' state.
                _Depositantes = value
            End Set
        End Property

#End Region

#Region "Auxiliares"

        ''' <summary>
        ''' Enumera los nombres de los campos de la entidad
        ''' </summary>
        Public Class FieldName
            ''' <summary>
            ''' Upper-case NUM_DOC, in a class named FieldName, as in CLS_PrivemexDepositantesInfo.
            ''' Depositantes has no column because the list is not part of this row.
            ''' </summary>
            Public Const Id As String = "NUM_DOC"
            ''' <summary>
            ''' Each remaining constant equals its property's name letter for letter, but they are
            ''' literal strings, so renaming a property leaves its constant unchanged and both must
            ''' be edited together.
            ''' </summary>
            Public Const ResponseId As String = "ResponseId"
            Public Const Codigo As String = "Codigo"
            Public Const Estado As String = "Estado"
            Public Const ClaveUsuario As String = "ClaveUsuario"
            Public Const Contrato As String = "Contrato"
            Public Const CarpetaServicio As String = "CarpetaServicio"
            Public Const NombreArchivo As String = "NombreArchivo"
            Public Const ExtensionArchivo As String = "ExtensionArchivo"
            Public Const Total As String = "Total"
            Public Const Procesados As String = "Procesados"
            Public Const Validos As String = "Validos"
            Public Const Invalidos As String = "Invalidos"
            ''' <summary>
            ''' A field added to the class gets no entry here on its own; a matching constant has to
            ''' be written by hand.
            ''' </summary>
            Public Const ConError As String = "ConError"
        End Class

#End Region

    End Class

End Namespace
