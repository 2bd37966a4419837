' Gathers thirty-one values into one flat object: poliza identifiers and dates, cheque data,
' per-movement amounts and references, and three INV_ integers. Every property is a direct get/set
' over a private field declared at the top, with no validation or derived values. An instance
' therefore holds exactly what callers assign, and unset fields keep their type defaults. The
' nested FieldNames class supplies string keys whose set differs from the property set in both
' directions.
Namespace EntityObjects
Public Class CLS_PolizaInfo
#Region "Properties"

    ''' <summary>
    ''' Each private field backs exactly one public property below. The properties add no logic, so
    ''' reading a field directly and reading its property give the same value.
    ''' </summary>
    Private m_CveEmpresa As String
    Private m_CveTipoInf As String
    ''' <summary>
    ''' FolioPoliza, NumPoliza, NumCheque, NumMovimiento and NumReferencia are Short, with a range
    ''' of -32768 to 32767. Passing an Integer such as 40000 to one of them converts it at the call
    ''' site and, with Visual Basic's default overflow checking, raises OverflowException.
    ''' </summary>
    Private m_FolioPoliza As Short
    Private m_NumPoliza As Short
    Private m_CveBusqueda1 As String
    Private m_CveBusqueda2 As String
    ''' <summary>
    ''' The three DateTime fields are value types, so an unset date is DateTime.MinValue rather than
    ''' Nothing. Code that needs to know whether a date was set must compare it with that value.
    ''' </summary>
    Private m_FechaPoliza As DateTime
    Private m_Estatus As String
    Private m_CveBeneficiario As String
    Private m_Beneficiario As String
    Private m_EstatusCheque As String
    Private m_LeyendaCheque As String
    Private m_CveChequera As String
    Private m_CveFlujo As String
    ''' <summary>
    ''' ImporteCheque, Cargo and Credito are Double, so decimal amounts are stored in binary
    ''' floating point. For example, 0.1 + 0.2 does not equal 0.3 exactly, which matters when totals
    ''' of Cargo and Credito are compared for equality.
    ''' </summary>
    Private m_ImporteCheque As Double
    Private m_Referencia As String
    Private m_NumCheque As Short
    Private m_NumMovimiento As Short
    Private m_CveDepartamento As String
    Private m_Cargo As Double
    Private m_Credito As Double
    Private m_ReferenciaMovto As String
    Private m_FechaMovto As DateTime
    Private m_FechaDocumento As DateTime
    Private m_NumReferencia As Short
    Private m_EstatusDet As String
    Private m_TipoMovimiento As String
    Private m_ReferPoliza As String
    ''' <summary>
    ''' The INV_ fields are Integer and default to 0 when not assigned, so a real 0 cannot be told
    ''' apart from an unset value.
    ''' </summary>
    Private m_INV_TipoDoc As Integer
    Private m_INV_NoDoc As Integer
    Private m_INV_IdSupplier As Integer

    ''' <summary>
    ''' Keys cover 22 of the 31 properties. CveTipoInf, CveBeneficiario, Beneficiario,
    ''' EstatusCheque, LeyendaCheque, CveChequera, ImporteCheque, Referencia and NumCheque have
    ''' none.
    ''' </summary>
    Public Class FieldNames
        Public Const CveEmpresa As String = "CveEmpresa"
        Public Const FolioPoliza As String = "FolioPoliza"
        Public Const NumPoliza As String = "NumPoliza"
        Public Const CveBusqueda1 As String = "CveBusqueda1"
        Public Const CveBusqueda2 As String = "CveBusqueda2"
        Public Const FechaPoliza As String = "FechaPoliza"
        Public Const Estatus As String = "Estatus"
        ''' <summary>
        ''' IdCapturaContable, CveCtaContable, DescripCuenta, MesProceso, AnioProceso and
        ''' MesSinfExport are keys with no property in this class, so values found under them have
        ''' no place on an instance.
        ''' </summary>
        Public Const IdCapturaContable As String = "IdCapturaContable"
        Public Const CveFlujo As String = "CveFlujo"
        Public Const NumMovimiento As String = "NumMovimiento"
        Public Const CveCtaContable As String = "CveCtaContable"
        Public Const DescripCuenta As String = "DescripCuenta"
        Public Const CveDepartamento As String = "CveDepartamento"
        Public Const Cargo As String = "Cargo"
        Public Const Credito As String = "Credito"
        Public Const ReferenciaMovto As String = "ReferenciaMovto"
        Public Const FechaMovto As String = "FechaMovto"
        Public Const FechaDocumento As String = "FechaDocumento"
        Public Const NumReferencia As String = "NumReferencia"
        Public Const EstatusDet As String = "EstatusDet"
        Public Const TipoMovimiento As String = "TipoMovimiento"
        Public Const ReferPoliza As String = "ReferPoliza"
        Public Const MesProceso As String = "MesProceso"
        Public Const AnioProceso As String = "AnioProceso"
        Public Const MesSinfExport As String = "MesSinfExport"

        ''' <summary>
        ''' These three keys match the Integer INV_ properties declared at the end of the class.
        ''' </summary>
        Public Const INV_TipoDoc As String = "INV_TipoDoc"
        Public Const INV_NoDoc As String = "INV_NoDoc"
        Public Const INV_IdSupplier As String = "INV_IdSupplier"
    End Class 'FieldNames

    ''' <summary>
    ''' CveEmpresa and the other string setters store whatever they receive, including Nothing and
    ''' empty strings, with no trimming or length check.
    ''' </summary>
    Public Property CveEmpresa As String
        Get
            Return m_CveEmpresa
        End Get
        Set(ByVal value As String)
            m_CveEmpresa = value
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
    ''' <summary>
    ''' FolioPoliza and NumPoliza are separate Short values; nothing here ties one to the other or
    ''' keeps either unique.
    ''' </summary>
    Public Property FolioPoliza As Short
        Get
            Return m_FolioPoliza
        End Get
        Set(ByVal value As Short)
            m_FolioPoliza = value
        End Set
    End Property
    Public Property NumPoliza As Short
        Get
            Return m_NumPoliza
        End Get
        Set(ByVal value As Short)
            m_NumPoliza = value
        End Set
    End Property
    Public Property CveBusqueda1 As String
        Get
            Return m_CveBusqueda1
        End Get
        Set(ByVal value As String)
            m_CveBusqueda1 = value
        End Set
    End Property
    Public Property CveBusqueda2 As String
        Get
            Return m_CveBusqueda2
        End Get
        Set(ByVal value As String)
            m_CveBusqueda2 = value
        End Set
    End Property
    ''' <summary>
    ''' FechaPoliza, FechaMovto and FechaDocumento keep any Kind and time of day carried by the
    ''' assigned DateTime; nothing here strips the time.
    ''' </summary>
    Public Property FechaPoliza As DateTime
        Get
            Return m_FechaPoliza
        End Get
        Set(ByVal value As DateTime)
            m_FechaPoliza = value
        End Set
    End Property
    Public Property Estatus As String
        Get
            Return m_Estatus
        End Get
        Set(ByVal value As String)
            m_Estatus = value
        End Set
    End Property
    Public Property CveBeneficiario As String
        Get
            Return m_CveBeneficiario
        End Get
        Set(ByVal value As String)
            m_CveBeneficiario = value
        End Set
    End Property
    Public Property Beneficiario As String
        Get
            Return m_Beneficiario
        End Get
        Set(ByVal value As String)
            m_Beneficiario = value
        End Set
    End Property
    Public Property EstatusCheque As String
        Get
            Return m_EstatusCheque
        End Get
        Set(ByVal value As String)
            m_EstatusCheque = value
        End Set
    End Property
    Public Property LeyendaCheque As String
        Get
            Return m_LeyendaCheque
        End Get
        Set(ByVal value As String)
            m_LeyendaCheque = value
        End Set
    End Property

    Public Property CveChequera As String
        Get
            Return m_CveChequera
        End Get
        Set(ByVal value As String)
            m_CveChequera = value
        End Set
    End Property
    Public Property CveFlujo As String
        Get
            Return m_CveFlujo
        End Get
        Set(ByVal value As String)
            m_CveFlujo = value
        End Set
    End Property
    ''' <summary>
    ''' ImporteCheque is independent of Cargo and Credito; setting one does not change or check the
    ''' others.
    ''' </summary>
    Public Property ImporteCheque As Double
        Get
            Return m_ImporteCheque
        End Get
        Set(ByVal value As Double)
            m_ImporteCheque = value
        End Set
    End Property

    Public Property Referencia As String
        Get
            Return m_Referencia
        End Get
        Set(ByVal value As String)
            m_Referencia = value
        End Set
    End Property
    ''' <summary>
    ''' NumCheque is also Short, so a cheque number of 32768 or more does not fit.
    ''' </summary>
    Public Property NumCheque As Short
        Get
            Return m_NumCheque
        End Get
        Set(ByVal value As Short)
            m_NumCheque = value
        End Set
    End Property
    Public Property NumMovimiento As Short
        Get
            Return m_NumMovimiento
        End Get
        Set(ByVal value As Short)
            m_NumMovimiento = value
        End Set
    End Property
    Public Property CveDepartamento As String
        Get
            Return m_CveDepartamento
        End Get
        Set(ByVal value As String)
            m_CveDepartamento = value
        End Set
    End Property
    ''' <summary>
    ''' Cargo and Credito are stored separately with no sign rule, so a negative value, or both set
    ''' on the same instance, is accepted as given.
    ''' </summary>
    Public Property Cargo As Double
        Get
            Return m_Cargo
        End Get
        Set(ByVal value As Double)
            m_Cargo = value
        End Set
    End Property
    Public Property Credito As Double
        Get
            Return m_Credito
        End Get
        Set(ByVal value As Double)
            m_Credito = value
        End Set
    End Property
    Public Property ReferenciaMovto As String
        Get
            Return m_ReferenciaMovto
        End Get
        Set(ByVal value As String)
            m_ReferenciaMovto = value
        End Set
    End Property
    Public Property FechaMovto As DateTime
        Get
            Return m_FechaMovto
        End Get
        Set(ByVal value As DateTime)
            m_FechaMovto = value
        End Set
    End Property
    Public Property FechaDocumento As DateTime
        Get
            Return m_FechaDocumento
        End Get
        Set(ByVal value As DateTime)
            m_FechaDocumento = value
        End Set
    End Property
    Public Property NumReferencia As Short
        Get
            Return m_NumReferencia
        End Get
        Set(ByVal value As Short)
            m_NumReferencia = value
        End Set
    End Property
    Public Property EstatusDet As String
        Get
            Return m_EstatusDet
        End Get
        Set(ByVal value As String)
            m_EstatusDet = value
        End Set
    End Property
    Public Property TipoMovimiento As String
        Get
            Return m_TipoMovimiento
        End Get
        Set(ByVal value As String)
            m_TipoMovimiento = value
        End Set
    End Property
    Public Property ReferPoliza As String
        Get
            Return m_ReferPoliza
        End Get
        Set(ByVal value As String)
            m_ReferPoliza = value
        End Set
    End Property
    Public Property INV_TipoDoc As Integer
        Get
            Return m_INV_TipoDoc
        End Get
        Set(ByVal value As Integer)
            m_INV_TipoDoc = value
        End Set
    End Property
    Public Property INV_NoDoc As Integer
        Get
            Return m_INV_NoDoc
        End Get
        Set(ByVal value As Integer)
            m_INV_NoDoc = value
        End Set
    End Property
    Public Property INV_IdSupplier As Integer
        Get
            Return m_INV_IdSupplier
        End Get
        Set(ByVal value As Integer)
            m_INV_IdSupplier = value
        End Set
    End Property


#End Region 'Properties

End Class
End Namespace
