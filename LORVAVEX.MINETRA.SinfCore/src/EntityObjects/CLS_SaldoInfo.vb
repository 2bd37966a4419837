' Holds one balance record: five text keys (CveAnioEjer, CveTipoInf, CveCtaContable,
' CveDepartamento, CveEmpresa) and fourteen Double balances, Saldo00 through Saldo13. Each
' property simply stores and returns its private field, so values are neither summed nor checked
' against each other. The nested FieldName class lists string keys, including several that have no
' property here.
Namespace EntityObjects
Public Class CLS_SaldoInfo

#Region "Properties"

    ''' <summary>
    ''' CveAnioEjer is a string, so year comparisons are textual unless the value is parsed. All
    ''' five keys accept Nothing or empty strings without error.
    ''' </summary>
    Private m_CveAnioEjer As String
    Private m_CveTipoInf As String
    Private m_CveCtaContable As String
    Private m_CveDepartamento As String
    Private m_CveEmpresa As String
    ''' <summary>
    ''' Saldo00 to Saldo13 are fourteen separate fields with no array or indexer. Choosing a slot
    ''' from a number n means mapping n to the matching property, for example n = 7 to Saldo07; note
    ''' the two-digit, zero-padded suffix when building names.
    ''' </summary>
    Private m_Saldo00 As Double
    Private m_Saldo01 As Double
    Private m_Saldo02 As Double
    Private m_Saldo03 As Double
    Private m_Saldo04 As Double
    Private m_Saldo05 As Double
    Private m_Saldo06 As Double
    Private m_Saldo07 As Double
    Private m_Saldo08 As Double
    Private m_Saldo09 As Double
    Private m_Saldo10 As Double
    Private m_Saldo11 As Double
    Private m_Saldo12 As Double
    Private m_Saldo13 As Double

    Public Property CveAnioEjer As String
        Get
            Return m_CveAnioEjer
        End Get
        Set(ByVal value As String)
            m_CveAnioEjer = value
        End Set
    End Property
    Public Property CveTipoInf As String
        Get
            Return m_CveTipoInf
        End Get
        Set(ByVal value As String)
            m_CveTipoInf = value
        End Set
    End Property
    Public Property CveCtaContable As String
        Get
            Return m_CveCtaContable
        End Get
        Set(ByVal value As String)
            m_CveCtaContable = value
        End Set
    End Property
    ''' <summary>
    ''' CveDepartamento is text like the key in CLS_DepartamentoInfo, with no check that it matches
    ''' one.
    ''' </summary>
    Public Property CveDepartamento As String
        Get
            Return m_CveDepartamento
        End Get
        Set(ByVal value As String)
            m_CveDepartamento = value
        End Set
    End Property
    Public Property CveEmpresa As String
        Get
            Return m_CveEmpresa
        End Get
        Set(ByVal value As String)
            m_CveEmpresa = value
        End Set
    End Property
    ''' <summary>
    ''' Every Saldo property starts at 0.0 until assigned, so an unloaded balance and a true zero
    ''' balance look the same.
    ''' </summary>
    Public Property Saldo00 As Double
        Get
            Return m_Saldo00
        End Get
        Set(ByVal value As Double)
            m_Saldo00 = value
        End Set
    End Property
    Public Property Saldo01 As Double
        Get
            Return m_Saldo01
        End Get
        Set(ByVal value As Double)
            m_Saldo01 = value
        End Set
    End Property
    Public Property Saldo02 As Double
        Get
            Return m_Saldo02
        End Get
        Set(ByVal value As Double)
            m_Saldo02 = value
        End Set
    End Property
    Public Property Saldo03 As Double
        Get
            Return m_Saldo03
        End Get
        Set(ByVal value As Double)
            m_Saldo03 = value
        End Set
    End Property
    Public Property Saldo04 As Double
        Get
            Return m_Saldo04
        End Get
        Set(ByVal value As Double)
            m_Saldo04 = value
        End Set
    End Property
    Public Property Saldo05 As Double
        Get
            Return m_Saldo05
        End Get
        Set(ByVal value As Double)
            m_Saldo05 = value
        End Set
    End Property
    Public Property Saldo06 As Double
        Get
            Return m_Saldo06
        End Get
        Set(ByVal value As Double)
            m_Saldo06 = value
        End Set
    End Property
    Public Property Saldo07 As Double
        Get
            Return m_Saldo07
        End Get
        Set(ByVal value As Double)
            m_Saldo07 = value
        End Set
    End Property
    Public Property Saldo08 As Double
        Get
            Return m_Saldo08
        End Get
        Set(ByVal value As Double)
            m_Saldo08 = value
        End Set
    End Property
    Public Property Saldo09 As Double
        Get
            Return m_Saldo09
        End Get
        Set(ByVal value As Double)
            m_Saldo09 = value
        End Set
    End Property
    Public Property Saldo10 As Double
        Get
            Return m_Saldo10
        End Get
        Set(ByVal value As Double)
            m_Saldo10 = value
        End Set
    End Property
    Public Property Saldo11 As Double
        Get
            Return m_Saldo11
        End Get
        Set(ByVal value As Double)
            m_Saldo11 = value
        End Set
    End Property
    Public Property Saldo12 As Double
        Get
            Return m_Saldo12
        End Get
        Set(ByVal value As Double)
            m_Saldo12 = value
        End Set
    End Property
    ''' <summary>
    ''' No Saldo14 exists; Saldo13 is the highest slot, giving indices 0 to 13.
    ''' </summary>
    Public Property Saldo13 As Double
        Get
            Return m_Saldo13
        End Get
        Set(ByVal value As Double)
            m_Saldo13 = value
        End Set
    End Property
#End Region 'Properties

    ''' <summary>
    ''' Named FieldName, singular, unlike the FieldNames classes of the other entities, so
    ''' references must use this exact spelling.
    ''' </summary>
    Public Class FieldName
        Public Const CveAnioEjer As String = "CveAnioEjer"
        ''' <summary>
        ''' There is no CveTipoInf constant; the keys use TipoInfo here, so a key built from the
        ''' property name CveTipoInf is not in this list.
        ''' </summary>
        Public Const TipoInfo As String = "TipoInfo"
        Public Const CveCtaContable As String = "CveCtaContable"
        ''' <summary>
        ''' DescripCuenta and DescripDepto are keys with no property in this class; a value under
        ''' them cannot be kept on an instance.
        ''' </summary>
        Public Const DescripCuenta As String = "DescripCuenta"
        Public Const CveDepartamento As String = "CveDepartamento"
        Public Const DescripDepto As String = "DescripDepto"
        Public Const CveEmpresa As String = "CveEmpresa"
        ''' <summary>
        ''' Saldo00 to Saldo13 are the only keys here with Double properties; their values equal the
        ''' property names exactly.
        ''' </summary>
        Public Const Saldo00 As String = "Saldo00"
        Public Const Saldo01 As String = "Saldo01"
        Public Const Saldo02 As String = "Saldo02"
        Public Const Saldo03 As String = "Saldo03"
        Public Const Saldo04 As String = "Saldo04"
        Public Const Saldo05 As String = "Saldo05"
        Public Const Saldo06 As String = "Saldo06"
        Public Const Saldo07 As String = "Saldo07"
        Public Const Saldo08 As String = "Saldo08"
        Public Const Saldo09 As String = "Saldo09"
        Public Const Saldo10 As String = "Saldo10"
        Public Const Saldo11 As String = "Saldo11"
        Public Const Saldo12 As String = "Saldo12"
        Public Const Saldo13 As String = "Saldo13"
        ''' <summary>
        ''' MovMes00 to MovMes12 are thirteen keys, one fewer than the Saldo slots, and none has a
        ''' property here. For example, there is no MovMes13 to pair with Saldo13.
        ''' </summary>
        Public Const MovMes00 As String = "MovMes00"
        Public Const MovMes01 As String = "MovMes01"
        Public Const MovMes02 As String = "MovMes02"
        Public Const MovMes03 As String = "MovMes03"
        Public Const MovMes04 As String = "MovMes04"
        Public Const MovMes05 As String = "MovMes05"
        Public Const MovMes06 As String = "MovMes06"
        Public Const MovMes07 As String = "MovMes07"
        Public Const MovMes08 As String = "MovMes08"
        Public Const MovMes09 As String = "MovMes09"
        Public Const MovMes10 As String = "MovMes10"
        Public Const MovMes11 As String = "MovMes11"
        Public Const MovMes12 As String = "MovMes12"
        ''' <summary>
        ''' SaldoOCTAnt, SaldoNOVAnt and SaldoDICAnt are further keys without properties, so they
        ''' are never filled on this object.
        ''' </summary>
        Public Const SaldoOCTAnt As String = "SaldoOCTAnt"
        Public Const SaldoNOVAnt As String = "SaldoNOVAnt"
        Public Const SaldoDICAnt As String = "SaldoDICAnt"
    End Class
End Class
End Namespace
