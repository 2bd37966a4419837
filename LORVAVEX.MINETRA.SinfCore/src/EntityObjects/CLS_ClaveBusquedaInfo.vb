' Holds one search-key record: an integer Id plus three text fields. Each field sits in a private
' backing field behind a plain get/set property with no checks, and the text fields stay Nothing
' until assigned. The nested FieldNames constants give the column name paired with each property.
Namespace EntityObjects
Public Class CLS_ClaveBusquedaInfo

#Region "Atributos"
    Private m_id As Integer
    Private m_CveBusqueda As String
    Private m_Descripcion As String
    Private m_CveEquivContpaq As String
#End Region

#Region "Propiedades"

    Public Property Id() As Integer
        Get
            Return m_id
        End Get
        Set(value As Integer)
            m_id = value
        End Set
    End Property

    Public Property CveBusqueda() As String
        Get
            Return m_CveBusqueda
        End Get
        Set(value As String)
            m_CveBusqueda = value
        End Set
    End Property

    Public Property Descripcion() As String
        Get
            Return m_Descripcion
        End Get
        Set(value As String)
            m_Descripcion = value
        End Set
    End Property

    Public Property CveEquivContpaq() As String
        Get
            Return m_CveEquivContpaq
        End Get
        Set(value As String)
            m_CveEquivContpaq = value
        End Set
    End Property

#End Region

    Public Class FieldNames
        ''' <summary>
        ''' Id pairs with the name "num_doc", while the other three constants repeat their property
        ''' names exactly.
        ''' </summary>
        Public Const Id As String = "num_doc"
        Public Const CveBusqueda As String = "CveBusqueda"
        Public Const Descripcion As String = "Descripcion"
        Public Const CveEquivContpaq As String = "CveEquivContpaq"
    End Class

End Class
End Namespace
