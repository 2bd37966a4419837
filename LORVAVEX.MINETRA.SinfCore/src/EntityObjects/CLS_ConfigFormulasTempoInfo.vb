' Carries one row of configuration: an integer CveMes plus the text values NombreMes, T00, Tmes,
' Tacu and TmesAnt. Each property stores and returns its value unchanged. The nested FieldNames
' class lists string keys, and it has more keys than the class has properties.
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects

Namespace EntityObjects
Public Class CLS_ConfigFormulasTempoInfo
    Public Class FieldNames
        Public Const CveMes As String = "CveMes"
        Public Const NombreMes As String = "NombreMes"
        Public Const T00 As String = "T00"
        Public Const Tmes As String = "Tmes"
        Public Const Tacu As String = "Tacu"
        ''' <summary>
        ''' The constant's text is Tmesant while the property below is TmesAnt; a case-sensitive
        ''' comparison between the two fails.
        ''' </summary>
        Public Const Tmesant As String = "Tmesant"

        ''' <summary>
        ''' TNombreMes through TResultados3 have no matching property here, so a value under these
        ''' keys cannot be held by an instance of this class.
        ''' </summary>
        Public Const TNombreMes As String = "TNombreMes"
        Public Const TBalance1 As String = "TBalance1"
        Public Const TBalance2 As String = "TBalance2"
        Public Const TBalance3 As String = "TBalance3"
        Public Const TResultados1 As String = "TResultados1"
        Public Const TResultados2 As String = "TResultados2"
        Public Const TResultados3 As String = "TResultados3"
    End Class 'FieldNames


#Region "Properties"
    ''' <summary>
    ''' CveMes starts at 0 until set, while the string fields start as Nothing.
    ''' </summary>
    Private m_CveMes As Integer
    Public Property CveMes As Integer
        Get
            Return m_CveMes
        End Get
        Set(ByVal value As Integer)
            m_CveMes = value
        End Set
    End Property

    Private m_NombreMes As String
    Public Property NombreMes As String
        Get
            Return m_NombreMes
        End Get
        Set(ByVal Value As String)
            m_NombreMes = Value
        End Set
    End Property

    Private m_T00 As String
    Public Property T00 As String
        Get
            Return m_T00
        End Get
        Set(ByVal value As String)
            m_T00 = value
        End Set
    End Property

    Private m_Tmes As String
    Public Property Tmes As String
        Get
            Return m_Tmes
        End Get
        Set(ByVal value As String)
            m_Tmes = value
        End Set
    End Property

    Private m_Tacu As String
    Public Property Tacu As String
        Get
            Return m_Tacu
        End Get
        Set(ByVal value As String)
            m_Tacu = value
        End Set
    End Property

    Private m_TmesAnt As String
    Public Property TmesAnt As String
        Get
            Return m_TmesAnt
        End Get
        Set(ByVal value As String)
            m_TmesAnt = value
        End Set
    End Property
#End Region
End Class
End Namespace
