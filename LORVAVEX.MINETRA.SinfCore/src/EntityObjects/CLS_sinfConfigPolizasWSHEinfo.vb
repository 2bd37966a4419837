' Holds one configuration record: an integer Id and five directory strings, each exposed by a
' property that stores and returns its value unchanged. The nested FieldNames class gives string
' keys for all six.
Namespace EntityObjects
Public Class CLS_sinfConfigPolizasWSHEinfo
    Public Class FieldNames
        ''' <summary>
        ''' The Id key's text is lowercase num_doc, while CLS_TipoMovimientosInfo uses Num_Doc; a
        ''' case-sensitive lookup treats these as different keys.
        ''' </summary>
        Public Const Id As String = "num_doc"
        Public Const DirectorioFront As String = "DirectorioFront"
        Public Const DirectorioAyB As String = "DirectorioAyB"
        Public Const DirectorioNomina As String = "DirectorioNomina"
        Public Const DirectorioAlmacen As String = "DirectorioAlmacen"
        Public Const DirectorioAlmacen2 As String = "DirectorioAlmacen2"
    End Class 'FieldNames

    ''' <summary>
    ''' The constructor only calls the Object base constructor, so Id starts at 0 and each directory
    ''' is Nothing.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Private m_id As Integer
    Public Property Id As Integer
        Get
            Return m_id
        End Get
        Set(ByVal value As Integer)
            m_id = value
        End Set
    End Property
    ''' <summary>
    ''' The directory setters take any string, including Nothing, empty or relative text; no path is
    ''' checked for existence or format here.
    ''' </summary>
    Private m_DirectorioFront As String
    Public Property DirectorioFront As String
        Get
            Return m_DirectorioFront
        End Get
        Set(ByVal value As String)
            m_DirectorioFront = value
        End Set
    End Property
    Private m_DirectorioAyB As String
    Public Property DirectorioAyB As String
        Get
            Return m_DirectorioAyB
        End Get
        Set(ByVal value As String)
            m_DirectorioAyB = value
        End Set
    End Property
    Private m_DirectorioNomina As String
    Public Property DirectorioNomina As String
        Get
            Return m_DirectorioNomina
        End Get
        Set(ByVal value As String)
            m_DirectorioNomina = value
        End Set
    End Property
    Private m_DirectorioAlmacen As String
    Public Property DirectorioAlmacen As String
        Get
            Return m_DirectorioAlmacen
        End Get
        Set(ByVal value As String)
            m_DirectorioAlmacen = value
        End Set
    End Property
    Private m_DirectorioAlmacen2 As String
    Public Property DirectorioAlmacen2 As String
        Get
            Return m_DirectorioAlmacen2
        End Get
        Set(ByVal value As String)
            m_DirectorioAlmacen2 = value
        End Set
    End Property

End Class
End Namespace
