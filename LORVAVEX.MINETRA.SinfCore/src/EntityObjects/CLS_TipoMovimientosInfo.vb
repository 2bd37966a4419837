' Holds a movement type as an integer Id, a Clave and a Descripcion, each a plain stored property.
Namespace EntityObjects
Public Class CLS_TipoMovimientosInfo

#Region "Properties"

    Private m_Id As Integer
    Private m_Clave As String
    Private m_Descripcion As String

    Public Class FieldNames
        Public Const Clave As String = "Clave"
        Public Const Descripcion As String = "Descripcion"
        ''' <summary>
        ''' The Id key's text is Num_Doc, not Id, so code matching keys to property names by text
        ''' will not pair them.
        ''' </summary>
        Public Const Id As String = "Num_Doc"
    End Class 'FieldNames

    ''' <summary>
    ''' Id is 0 until assigned.
    ''' </summary>
    Public Property Id As Integer
        Get
            Return m_Id
        End Get
        Set(ByVal value As Integer)
            m_Id = value
        End Set
    End Property
    Public Property Clave As String
        Get
            Return m_Clave
        End Get
        Set(ByVal value As String)
            m_Clave = value
        End Set
    End Property
    Public Property Descripcion As String
        Get
            Return m_Descripcion
        End Get
        Set(ByVal value As String)
            m_Descripcion = value
        End Set
    End Property
#End Region 'Properties

End Class
End Namespace
