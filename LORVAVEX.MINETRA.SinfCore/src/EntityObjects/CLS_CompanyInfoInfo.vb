' Holds three text values for one company record, each property a plain get/set over its private
' field with no checks. The nested FieldNames class has constants whose text equals the property
' names.
Namespace EntityObjects
Public Class CLS_CompanyInfoInfo
#Region "Properties"
    Private m_CveEmpresa As String
    ''' <summary>
    ''' MesEnProceso and AnioEnProceso are strings, so ordering them as text puts "9" after "10";
    ''' parse them before comparing.
    ''' </summary>
    Private m_MesEnProceso As String
    Private m_AnioEnProceso As String
    Public Property CveEmpresa As String
        Get
            Return m_CveEmpresa
        End Get
        Set(ByVal value As String)
            m_CveEmpresa = value
        End Set
    End Property
    Public Property MesEnProceso As String
        Get
            Return m_MesEnProceso
        End Get
        Set(ByVal value As String)
            m_MesEnProceso = value
        End Set
    End Property
    Public Property AnioEnProceso As String
        Get
            Return m_AnioEnProceso
        End Get
        Set(ByVal value As String)
            m_AnioEnProceso = value
        End Set
    End Property
#End Region 'Properties

    Public Class FieldNames
        Public Const CveEmpresa As String = "CveEmpresa"
        Public Const MesEnProceso As String = "MesEnProceso"
        Public Const AnioEnProceso As String = "AnioEnProceso"
    End Class 'FieldNames

End Class
End Namespace
