' Stores one credit-term entry, a number of days and its description, as plain properties, with a
' FieldNames class of matching keys. Setters apply no checks.
Namespace EntityObjects

    Public Class CLS_DiasCreditoInfo


#Region "Declaraciones"

        Private m_Id As Integer
        ''' <summary>
        ''' Dias is a Double, so fractional or negative day counts are stored exactly as given.
        ''' Callers needing whole days must round or validate them.
        ''' </summary>
        Private m_Dias As Double
        Private m_Descripcion As String

#End Region

#Region "Propiedades"

        Public Property Id() As Integer
            Get
                Return m_Id
            End Get
            Set(ByVal Value As Integer)
                m_Id = Value
            End Set
        End Property
        Public Property Dias() As Double
            Get
                Return m_Dias
            End Get
            Set(ByVal Value As Double)
                m_Dias = Value
            End Set
        End Property
        Public Property Descripcion() As String
            Get
                Return m_Descripcion
            End Get
            Set(ByVal Value As String)
                m_Descripcion = Value
            End Set
        End Property

#End Region

#Region "Auxiliares"

        Public Class FieldNames
            Public Const Id As String = "num_doc"

            Public Const Dias As String = "Dias"
            Public Const Descripcion As String = "Descripcion"

        End Class

#End Region

    End Class

End Namespace
