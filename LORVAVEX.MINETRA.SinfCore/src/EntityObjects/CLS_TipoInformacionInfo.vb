' Describes one information type: a key and a description, plus two pairs of text bounds,
' EjercicioIni/EjercicioFin and VerPtoInicial/VerPtoFinal. Each value is kept as given by a plain
' property.
Namespace EntityObjects
Public Class CLS_TipoInformacionInfo
    ''' <summary>
    ''' Only CveTipoInf and Descripcion have keys; the four bound properties have no FieldNames
    ''' constant.
    ''' </summary>
    Public Class FieldNames
        Public Const CveTipoInf As String = "CveTipoInf"
        Public Const Descripcion As String = "Descripcion"
    End Class 'FieldNames

    ''' <summary>
    ''' The explicit constructor calls only the base Object constructor, so every field starts as
    ''' Nothing.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Private m_CveTipoInf As String
    Public Property CveTipoInf As String
        Get
            Return m_CveTipoInf
        End Get
        Set(ByVal value As String)
            m_CveTipoInf = value
        End Set
    End Property

    Private m_Descripcion As String
    Public Property Descripcion As String
        Get
            Return m_Descripcion
        End Get
        Set(ByVal value As String)
            m_Descripcion = value
        End Set
    End Property

    ''' <summary>
    ''' The bounds are strings, and nothing checks that EjercicioIni precedes EjercicioFin; compared
    ''' as text, "2" sorts after "10".
    ''' </summary>
    Private m_EjercicioIni As String
    Public Property EjercicioIni As String
        Get
            Return m_EjercicioIni
        End Get
        Set(ByVal value As String)
            m_EjercicioIni = value
        End Set
    End Property
    Private m_EjercicioFin As String
    Public Property EjercicioFin As String
        Get
            Return m_EjercicioFin
        End Get
        Set(ByVal value As String)
            m_EjercicioFin = value
        End Set
    End Property

    Private m_VerPtoInicial As String
    Public Property VerPtoInicial As String
        Get
            Return m_VerPtoInicial
        End Get
        Set(ByVal value As String)
            m_VerPtoInicial = value
        End Set
    End Property

    Private m_VerPtoFinal As String
    Public Property VerPtoFinal As String
        Get
            Return m_VerPtoFinal
        End Get
        Set(ByVal value As String)
            m_VerPtoFinal = value
        End Set
    End Property

End Class
End Namespace
