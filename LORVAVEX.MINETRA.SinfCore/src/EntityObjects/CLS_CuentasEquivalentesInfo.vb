Namespace EntityObjects
''' <summary>
''' Links a CuentaMinetra account to a CuentaExterna account for one Depto_Contable. The setters do
''' no checking, so Nothing or empty strings pass through.
''' </summary>
Public Class CLS_CuentasEquivalentesInfo

    Public Class FieldNames
        ''' <summary>
        ''' The Id constant names the Num_Doc column, but this class has no Id property to hold it.
        ''' </summary>
        Public Const Id As String = "Num_Doc"
        Public Const CuentaMinetra As String = "CuentaMinetra"
        Public Const CuentaExterna As String = "CuentaExterna"
        Public Const Depto_Contable As String = "Depto_Contable"
    End Class 'FieldNames

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region 'Constructors

#Region "Properties"

    ''' <summary>
    ''' The backing stores are private auto-properties rather than fields. They behave the same way
    ''' and hold Nothing until set.
    ''' </summary>
    Private Property m_CuentaMinetra As String
    Public Property CuentaMinetra As String
        Get
            Return m_CuentaMinetra
        End Get
        Set(ByVal value As String)
            m_CuentaMinetra = value
        End Set
    End Property
    Private Property m_CuentaExterna As String
    Public Property CuentaExterna As String
        Get
            Return m_CuentaExterna
        End Get
        Set(ByVal value As String)
            m_CuentaExterna = value
        End Set
    End Property
    Private Property m_Depto_Contable As String
    Public Property Depto_Contable As String
        Get
            Return m_Depto_Contable
        End Get
        Set(ByVal value As String)
            m_Depto_Contable = value
        End Set
    End Property
#End Region 'Properties

End Class
End Namespace
