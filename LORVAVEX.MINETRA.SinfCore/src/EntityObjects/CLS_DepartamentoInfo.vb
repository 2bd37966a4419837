' Represents a department as a key and a description, with FieldNames giving string keys for them.
Namespace EntityObjects
Public Class CLS_DepartamentoInfo
#Region "Properties"
    Private m_CveDepartamento As String
    Public Property CveDepartamento() As String
        Get
            Return m_CveDepartamento
        End Get
        Set(ByVal Value As String)
            m_CveDepartamento = Value
        End Set
    End Property
    ''' <summary>
    ''' Both setters accept any string, Nothing included.
    ''' </summary>
    Private m_Descripcion As String
    Public Property Descripcion() As String
        Get
            Return m_Descripcion
        End Get
        Set(ByVal Value As String)
            m_Descripcion = Value
        End Set
    End Property
#End Region

    Public Class FieldNames
        Public Const CveDepartamento As String = "CveDepartamento"
        Public Const Descripcion As String = "Descripcion"
        ''' <summary>
        ''' NumeroDepto has no property in this class; a value under this key cannot be stored on an
        ''' instance.
        ''' </summary>
        Public Const NumeroDepto As String = "NumeroDepto"
    End Class
End Class
End Namespace
