' A plain data holder with four read-write properties, each storing and returning its private
' field with no checks, plus a nested FieldNames class holding one string constant per property.
' There is no constructor, so the three String properties are Nothing and Id is 0 until they are
' set.
Namespace EntityObjects
Public Class CLS_ClaveBusquedaInfo
  Private m_id As Integer
  Public Property Id() As Integer
    Get
      Return m_id
    End Get
    Set(ByVal Value As Integer)
      m_id = Value
    End Set
  End Property
  Private m_CveBusqueda As String
  Public Property CveBusqueda() As String
    Get
      Return Me.m_CveBusqueda
    End Get
    Set(ByVal Value As String)
      Me.m_CveBusqueda = Value
    End Set
  End Property
  Private m_Descripcion As String
  Public Property Descripcion() As String
    Get
      Return Me.m_Descripcion
    End Get
    Set(ByVal Value As String)
      Me.m_Descripcion = Value
    End Set
  End Property
  Private m_CveEquivContpaq As String
  Public Property CveEquivContpaq() As String
    Get
      Return Me.m_CveEquivContpaq
    End Get
    Set(ByVal Value As String)
      Me.m_CveEquivContpaq = Value
    End Set
  End Property

  Public Class FieldNames
    ''' <summary>
    ''' Unlike the other three constants, Id's constant does not repeat the property name: it is
    ''' "num_doc".
    ''' </summary>
    Public Const Id As String = "num_doc"
    Public Const CveBusqueda As String = "CveBusqueda"
    Public Const Descripcion As String = "Descripcion"
    Public Const CveEquivContpaq As String = "CveEquivContpaq"
  End Class
  End Class
End Namespace
