' LORVAVEX.MINETRA.CoreFoundation: entity objects of the books layer, written from the members their callers use.
Namespace MinetraLicenseService
    ''' <summary>
    ''' Carries a user name and password pair. Every String property in these classes starts as an
    ''' empty string, so a fresh instance yields "" rather than Nothing. Integer, Decimal, Boolean
    ''' and Date properties take their type defaults: 0, 0D, False and #1/1/0001#.
    ''' </summary>
    Public Class AuthSoapHd
        Public Property Password As String = ""
        Public Property UserName As String = ""
    End Class
End Namespace
Namespace eBook.EntityObjects.InternalBooks
    ''' <summary>
    ''' The Id* properties are plain integers that default to 0, so an unset one reads as 0 rather
    ''' than as missing. EsEmpresaConsolidadora is held as text, not Boolean, so callers test its
    ''' string value.
    ''' </summary>
    Public Class CLS_AccountingSystemInfo
        Public Property BookRelacionCuentaDepto As String = ""
        Public Property Clave As String = ""
        Public Property Descripcion As String = ""
        Public Property Id As Integer
        Public Property IdAuxAnual As Integer
        Public Property IdAuxMensual As Integer
        Public Property IdBalanzaComprobacion As Integer
        Public Property IdBookPolizas As Integer
        Public Property IdBookPresupuestos As Integer
        Public Property IdBookSaldos As Integer
        Public Property IdCapturaContable As Integer
        Public Property IdCatalogoCuentas As Integer
        Public Property IdCatalogoDeptos As Integer
        Public Property IdPolizasPorFecha As Integer
        Public Property IdPolizasXFechaResumen As Integer
        Public Property Nombre As String = ""
        Public Property EsEmpresaConsolidadora As String = ""
    End Class
    ''' <summary>
    ''' Ties a Code to the book in BookId and holds three field names as plain text. Nothing here
    ''' checks that those names exist anywhere; whoever reads the names must match them.
    ''' </summary>
    Public Class CLS_BookTreeStructCfgInfo
        Public Property Id As Integer
        Public Property Code As String = ""
        Public Property BookId As Integer
        Public Property KeyField As String = ""
        Public Property ParentField As String = ""
        Public Property TextField As String = ""
    End Class
    Public Class CLS_CatalogoConfigInfo
        Public Property Code As String = ""
        Public Property Description As String = ""
        Public Property Id As Integer
        Public Property IdCatalog As Integer
        Public Property IdTreeConfig As Integer
        Public Property Name As String = ""
    End Class
    Public Class CLS_DatabaseConnectionInfo
        ''' <summary>
        ''' Declares SQLServer as 0. DatabaseType below is an Integer, not this enum, so callers
        ''' convert between them. A new instance has DatabaseType 0, which equals
        ''' eDatabaseType.SQLServer without being set.
        ''' </summary>
        Public Enum eDatabaseType
            SQLServer = 0
        End Enum
        Public Property Database As String = ""
        Public Property DatabaseType As Integer
        Public Property Id As Integer
        Public Property Password As String = ""
        Public Property ProgramName As String = ""
        Public Property ProgramSectionName As String = ""
        Public Property Server As String = ""
        Public Property UserName As String = ""
    End Class
    Public Class CLS_EmailTemplateInfo
        Public Property Body As String = ""
        Public Property DisplayName As String = ""
        Public Property EmailSender As String = ""
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property Subject As String = ""
    End Class
    Public Class CLS_IntegradorConfigInfo
        Public Property Id As Integer
        Public Property Code As String = ""
        Public Property BookId As Integer
    End Class
    Public Class CLS_MatriculaInfo
        Public Property Descripcion As String = ""
        Public Property NextFol As Integer
        Public Property Serie As String = ""
        Public Property Id As Integer
    End Class
    Public Class CLS_PolicyConfigInfo
        Public Property BookId As Integer
        Public Property Id As Integer
        Public Property Code As String = ""
        Public Property Name As String = ""
    End Class
    Public Class CLS_ProceduresDbInfo
        Public Property Code As String = ""
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property StoredProcedure As String = ""
    End Class
    Public Class CLS_ProjectVariableInfo
        ''' <summary>
        ''' Decimal keeps base-ten values exact: 0.1D + 0.2D equals 0.3D, whereas the same sum in
        ''' Double does not compare equal to 0.3.
        ''' </summary>
        Public Property NumeroValue As Decimal
        Public Property Id As Integer
        Public Property ProgramName As String = ""
        Public Property SectionName As String = ""
        Public Property Name As String = ""
    End Class
    Public Class CLS_ScheduleConfigInfo
        Public Property BookId As Integer
        Public Property CampoFiltroHelp2 As String = ""
        Public Property Code As String = ""
        Public Property Description As String = ""
        ''' <summary>
        ''' EsAvanzada is text while IsPublic and SeguimientoAlTerminar are Boolean, so the flags on
        ''' this class are read in two different ways.
        ''' </summary>
        Public Property EsAvanzada As String = ""
        Public Property FiltroCadenaHelp2 As String = ""
        Public Property Help1Id As Integer
        Public Property Help2Id As Integer
        Public Property Id As Integer
        Public Property IsPublic As Boolean
        Public Property Name As String = ""
        Public Property SeguimientoAlTerminar As Boolean
        Public Property ValorFiltroHelp2 As String = ""
    End Class
    ''' <summary>
    ''' Carries three parallel sets, one per colour (green, yellow, red), each with a description
    ''' and a report Id. It also carries a principal report Id and a schedule Id; all Ids default to
    ''' 0.
    ''' </summary>
    Public Class CLS_SemaphoreConfigInfo
        Public Property Code As String = ""
        Public Property Description As String = ""
        Public Property DescriptionGreen As String = ""
        Public Property DescriptionRed As String = ""
        Public Property DescriptionYellow As String = ""
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property PrincipalReportId As Integer
        Public Property ReportGreenId As Integer
        Public Property ReportRedId As Integer
        Public Property ReportYellowId As Integer
        Public Property ScheduleId As Integer
        Public Property UsarAgenda As Boolean
    End Class
    Public Class CLS_SubsetInfo
        ''' <summary>
        ''' SourceType below is an Integer compared against these values. Its default of 0 means a
        ''' new subset counts as Book-sourced until SourceType is set to 1 (Report).
        ''' </summary>
        Public Enum eSubSetSourceType
            Book = 0
            Report = 1
        End Enum
        Public Property AllowDelete As Boolean
        Public Property AllowEdit As Boolean
        Public Property AllowEditOnGrid As Boolean
        Public Property AllowNew As Boolean
        Public Property Code As String = ""
        Public Property DisplayEmailButton As Boolean
        Public Property DisplayExcelButton As Boolean
        Public Property DisplayPreviewButton As Boolean
        Public Property Id As Integer
        Public Property IdCicloDeFirmas As Integer
        Public Property MultiSelect As Boolean
        ''' <summary>
        ''' Built with New, so a fresh instance already holds an empty list. Callers can Add to it
        ''' without a null check, though assigning Nothing later would undo that.
        ''' </summary>
        Public Property Processes As New List(Of CLS_SubsetProcessInfo)
        ''' <summary>
        ''' Bracketed because ReadOnly is a Visual Basic keyword; callers may write it as x.ReadOnly
        ''' without the brackets.
        ''' </summary>
        Public Property [ReadOnly] As Boolean
        Public Property SourceId As Integer
        Public Property SourceType As Integer
        Public Property Title As String = ""
    End Class
    Public Class CLS_OLAPCubeInfo
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property ReportSourceId As Integer
        Public Property AllowExportExcel As Boolean
        Public Property AllowPrintPreview As Boolean
    End Class
    ''' <summary>A program a subset's screen runs on its rows (dbSubsetProcess).</summary>
    Public Class CLS_SubsetProcessInfo
        Public Property Id As Integer
        Public Property SubsetId As Integer
        Public Property ProcessName As String = ""
        Public Property FullPath As String = ""
        Public Property Parameters As String = ""
        Public Property UpdateAfterExecution As Boolean
        Public Property Visible As Boolean
    End Class
End Namespace
Namespace eBook.EntityObjects
    ''' <summary>The base field a template field stands for (CLS_Template_Fields.BaseField); Nada: none.</summary>
    Public Enum Fields
        ''' <summary>
        ''' Nada is set to -1 so that the other members keep their values from 0 up. As a result, an
        ''' unset Fields variable, which defaults to 0, reads as Codigo, not Nada; "none" must be
        ''' assigned explicitly.
        ''' </summary>
        Nada = -1 : Codigo = 0 : Descripcion = 1 : Clave = 2 : NombreContable = 3
    End Enum
    ''' <summary>A file kept for a program section and key (dbFileAttach), e.g. a report layout.</summary>
    Public Class CLS_FileAttachInfo
        ''' <summary>
        ''' FileData has no initializer, so it is Nothing until set, unlike the string properties.
        ''' AttachDate is #1/1/0001# until assigned.
        ''' </summary>
        Public Property Id As Integer
        Public Property ProgramSec As String = ""
        Public Property IdSec As Integer
        Public Property AttachDate As Date
        Public Property FileName As String = ""
        Public Property FileData As Byte()
    End Class
    Public Class CLS_Bitacora_Info
        Public Property LogDate As Date
        Public Property LogType As Integer
        Public Property Message As String = ""
        Public Property Id As Integer
        Public Property UserId As Integer
    End Class
    Public Class CLS_ReportInfo
        ''' <summary>
        ''' Several names share one value, so comparisons must be by value: eReportType.Query =
        ''' eReportType.SQL is True because both are 1. ToString on a shared value returns only one
        ''' of its names. A new CLS_ReportInfo has ReportType 0, which equals Ninguno, Normal and
        ''' Existente alike.
        ''' </summary>
        Public Enum eReportType
            Ninguno = 0 : Normal = 0 : Existente = 0
            SQL = 1 : Query = 1 : Consulta = 1 : SQLStatement = 1 : SQLStament = 1 : DatabaseQuery = 1 : SQL_SERVER = 1
            StoreProcedure = 2 : StoredProcedure = 2 : SPs = 2
            Documentos = 3
            ExcelData = 4
        End Enum
        ''' <summary>True for a new report: an installer (re)writes it; a stored one keeps what dbREPORTS holds.</summary>
        Public Property ActualizarPorChk As Boolean = True
        Public Property Description As String = ""
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property ReportType As eReportType
        Public Property SQLStatement As String = ""
        Public Property StoredProcedure As String = ""
    End Class
    Public Class CLS_ReportQuestionInfo
        ''' <summary>
        ''' Only 0 and 8 are named. The EnvironmentVariable property is an Integer, so it can also
        ''' hold values that have no member here; its default 0 matches Ninguna.
        ''' </summary>
        Public Enum eEnvironmentVariable
            Ninguna = 0
            LoginId = 8
        End Enum
        Public Property CompareOperator As String = ""
        Public Property DefaultValue As String = ""
        Public Property EnvironmentVariable As Integer
        Public Property FieldType As String = ""
        Public Property FilterName As String = ""
        Public Property FilterPrompt As String = ""
        Public Property HelpId As Integer
        Public Property Obligatorio As Boolean
        Public Property SoloLectura As Boolean
        Public Property Id As Integer
        Public Property ReportId As Integer
        Public Property Orden As Integer
        ''' <summary>The help of level-8 departments (for a department question).</summary>
        Public Function GetHelp_DepartamentoNivel8() As Integer
            ' Builds a new CLS_DepartamentoBAL on every call and returns its result directly. It
            ' reads no property of this question, so every instance gets the same answer from the
            ' business layer.
            Return New eBook.BusinessLayer.DefaultBooks.CLS_DepartamentoBAL().GetHelp_DepartamentoNivel8()
        End Function
    End Class
    Public Class CLS_TabEstInfo
        ''' <summary>
        ''' Activo and Active are aliases of one value. Status below is an Integer defaulting to 0,
        ''' which matches neither member: a new CLS_TabEstInfo has Status 0, not 65 or 73, until a
        ''' caller sets it.
        ''' </summary>
        Public Enum eStatus
            Activo = 65 : Active = 65
            Inactivo = 73
        End Enum
        Public Property Code As String = ""
        Public Property Description As String = ""
        Public Property Field1 As String = ""
        Public Property Field2 As String = ""
        Public Property Field3 As String = ""
        Public Property Field4 As String = ""
        Public Property Field5 As String = ""
        Public Property FilterId As Integer
        Public Property Header1 As String = ""
        Public Property Header2 As String = ""
        Public Property Header3 As String = ""
        Public Property Header4 As String = ""
        Public Property Header5 As String = ""
        Public Property Id As Integer
        Public Property Status As Integer
        Public Property TableName As String = ""
    End Class
End Namespace
Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>
    ''' Visual Basic matches namespace names without regard to case, so
    ''' eBOOK.EntityObjects.InternalBooks is the same namespace as eBook.EntityObjects.InternalBooks
    ''' earlier in this file.
    ''' </summary>
    Public Class CLS_ButtonInfo
        Public Enum eType
            ''' <summary>
            ''' PROCNASA and Programa are two names for 0, so either one matches a value of 0.
            ''' </summary>
            PROCNASA = 0 : Programa = 0
            MINETRA = 1
            EMAIL = 2
            Executable = 3
        End Enum
        ''' <summary>
        ''' These members have no explicit values, so they run 0 to 3 in declaration order.
        ''' Inserting one mid-list would shift every value after it. The ProgramName and
        ''' ProgramSectionName properties below are strings, not these enums.
        ''' </summary>
        Public Enum eProgramName
            COM_DOCTOS
            GestionDeFacturas
            eSinf
            semaforo
        End Enum
        Public Enum eSectionProgramName
            Comandos
            FacturaRecibida
            detalleSemaforo
            eProcess
        End Enum
        Public Property Description As String = ""
        Public Property Enabled As Boolean
        Public Property ExeFullPath As String = ""
        Public Property ExeParameters As String = ""
        Public Property IconPath As String = ""
        Public Property IdConfiguracion As Integer
        Public Property MinetraOptionType As String = ""
        Public Property MinetraParameters As String = ""
        ''' <summary>
        ''' OptionTypeId is numeric while MinetraOptionType is text; the two are independent
        ''' properties and nothing here keeps them consistent.
        ''' </summary>
        Public Property OptionTypeId As Integer
        Public Property Order As Integer
        Public Property ProcessType As String = ""
        Public Property ProgramName As String = ""
        Public Property ProgramSectionName As String = ""
        Public Property Prompt As String = ""
        Public Property Id As Integer
        Public Property LastUser As String = ""
    End Class
End Namespace
Namespace eBOOK.EntityObjects.DefaultBooks
    ''' <summary>
    ''' Postal code and street numbers are kept as text, so leading zeros and non-digits survive: a
    ''' postal code of "04510" stays exactly as entered.
    ''' </summary>
    Public Class CLS_ClientInfo
        Public Property Calle As String = ""
        Public Property CodigoPostal As String = ""
        Public Property Colonia As String = ""
        Public Property CveCtaContable As String = ""
        Public Property Email As String = ""
        Public Property Estado As String = ""
        Public Property Localidad As String = ""
        Public Property Municipio As String = ""
        Public Property NoExterior As String = ""
        Public Property NoInterior As String = ""
        Public Property NombreComercial As String = ""
        Public Property Pais As String = ""
        Public Property RFC As String = ""
        Public Property RazonSocial As String = ""
        Public Property Id As Integer
    End Class
    Public Class CLS_ProductInfo
        Public Property Code As String = ""
        Public Property Description As String = ""
        Public Property Name As String = ""
    End Class
End Namespace
Namespace eBook.EntityObjects.DefaultBooks
    ''' <summary>
    ''' Sits in the same namespace as CLS_ClientInfo above, since the eBOOK and eBook spellings are
    ''' merged.
    ''' </summary>
    Public Class CLS_SupplierInfo
        Public Property Id As Integer
        Public Property RFC As String = ""
        Public Property RazonSocial As String = ""
        Public Property NombreComercial As String = ""
    End Class
    Public Class CLS_CompaniaInfo
        Public Property Id As Integer
        Public Property NombreComercial As String = ""
        Public Property RazonSocial As String = ""
        Public Property Rfc As String = ""
        Public Property RegimenFiscal As String = ""
        Public Property CodigoPostal As String = ""
    End Class
    Public Class CLS_CuentaContableInfo
        Public Property CodigoBancoSAT As String = ""
        Public Property CveCtaContable As String = ""
        Public Property Descripcion As String = ""
        Public Property Id As Integer
        Public Property NivelSum As Integer
    End Class
    ''' <summary>
    ''' Cargo, Credito, MontoXML and Paridad are Decimal, so amounts add without binary rounding.
    ''' The three dates read #1/1/0001# and AnioProceso and MesProceso read 0 until a caller fills
    ''' them. Estatus is text while EstatusDet is an Integer.
    ''' </summary>
    Public Class CLS_PolizaInfo
        Public Property AnioProceso As Integer
        Public Property Cargo As Decimal
        Public Property CopaConceptoServicio As String = ""
        Public Property Credito As Decimal
        Public Property CveBusqueda1 As String = ""
        Public Property CveBusqueda2 As String = ""
        Public Property CveCtaContable As String = ""
        Public Property CveDepartamento As String = ""
        Public Property DescripCuenta As String = ""
        Public Property Estatus As String = ""
        Public Property EstatusDet As Integer
        Public Property FechaDocumento As Date
        Public Property FechaMovto As Date
        Public Property FechaPoliza As Date
        Public Property FolioPoliza As Integer
        Public Property IdCapturaContable As Integer
        Public Property IdGuardata As Integer
        Public Property MesProceso As Integer
        Public Property Moneda As String = ""
        Public Property MontoXML As Decimal
        Public Property NumMovimiento As Integer
        Public Property NumPoliza As Integer
        Public Property NumReferencia As Integer
        Public Property Paridad As Decimal
        Public Property RFCxml As String = ""
        Public Property ReferPoliza As String = ""
        Public Property ReferenciaMovto As String = ""
        Public Property SerieReferencia As String = ""
        Public Property TipoMovimiento As String = ""
        Public Property UUIDxml As String = ""
        Public Property versPoliza As String = ""
    End Class
End Namespace
Namespace Estuder.EntityObjects
    ''' <summary>
    ''' Holds only the eType enum and no properties. It is a separate type from
    ''' eBook.EntityObjects.CLS_Bitacora_Info, whose LogType is a bare Integer. Proceso is 0, so an
    ''' unset eType value reads as Proceso.
    ''' </summary>
    Public Class CLS_BitacoraInfo
        Public Enum eType
            Proceso = 0
            Excepcion_General = 1
        End Enum
    End Class
    Public Class CLS_OptionTypeInfo
        ''' <summary>
        ''' Reporte and minetraReport are two names for 1; NONE is 0 and is what an unset value
        ''' holds.
        ''' </summary>
        Public Enum eMinetraElement
            NONE = 0
            Reporte = 1 : minetraReport = 1
            Dashboard = 2
            process = 3
        End Enum
    End Class
    ''' <summary>
    ''' Image is Nothing until assigned. ProxyPort and SmtpPort read 0 and IsProxy and SmtpSSL read
    ''' False on a new instance, so callers set them before use.
    ''' </summary>
    Public Class CLS_EstuderConfigurationInfo
        Public Property ImageName As String = ""
        Public Property Theme As String = ""
        Public Property Image As Byte()
        Public Property AdministratorEmail As String = ""
        Public Property IsProxy As Boolean
        Public Property ProxyLogin As String = ""
        Public Property ProxyPass As String = ""
        Public Property ProxyPort As Integer
        Public Property ProxyServer As String = ""
        Public Property SmtpLogin As String = ""
        Public Property SmtpPass As String = ""
        Public Property SmtpPort As Integer
        Public Property SmtpSSL As Boolean
        Public Property SmtpServer As String = ""
        Public Property Id As Integer
    End Class
    Public Class CLS_MenuInfo
        Public Property OptionName As String = ""
        Public Property ParentId As Integer
        Public Property ProgramCode As String = ""
        Public Property Id As Integer
    End Class
    Public Class CLS_RibbonConfigurationInfo
        Public Property Descripcion As String = ""
        Public Property ItemType As Integer
        Public Property MenuOptionId As Integer
        Public Property Order As Integer
        Public Property ParentId As Integer
        Public Property ProgramCode As String = ""
        Public Property Id As Integer
    End Class
End Namespace
Namespace eBook.EntityObjects.Sinf
    ''' <summary>
    ''' Many switches here, such as AfectaIVAenChequesCxP and lValidarUsuariosConectados, are
    ''' strings, while IsCuentaEquivalencia is Boolean and BlockAutomaticPolicies an Integer. This
    ''' class shares its short name with the one in eBook.EntityObjects.Dalvatix, so code importing
    ''' both must qualify it.
    ''' </summary>
    Public Class CLS_GeneralConfigInfo
        Public Property AfectaIVAenChequesCxP As String = ""
        Public Property AfectaIVAenPagosCxC As String = ""
        Public Property BlockAutomaticPolicies As Integer
        Public Property CMBanco As String = ""
        Public Property CMDirectorio As String = ""
        Public Property CMRefBancaria As String = ""
        Public Property CMResponseWaitTime As Integer
        Public Property CtaBancoOrden As String = ""
        Public Property CtaChequeraDefault As Integer
        Public Property CtaClienteOrden As String = ""
        Public Property CtaDevengarOrden As String = ""
        Public Property CuentasOmitir As String = ""
        Public Property CveCtaAjuste As String = ""
        Public Property CveCtaDescuento As String = ""
        Public Property CveCtaDolaresComplementariaClientes As String = ""
        Public Property CveCtaGastoGeneral As String = ""
        Public Property CveCtaISH As String = ""
        Public Property CveCtaISR As String = ""
        Public Property CveCtaImpDerecho As String = ""
        Public Property CveCtaIngresoPolizaApertura As String = ""
        Public Property CveCtaIva0 As String = ""
        Public Property CveCtaIva11 As String = ""
        Public Property CveCtaIva16 As String = ""
        Public Property CveCtaIvaAcreeditable As String = ""
        Public Property CveCtaIvaExento As String = ""
        Public Property CveCtaIvaTrasladado16 As String = ""
        Public Property CveCtaIvaXacreeditar As String = ""
        Public Property CveCtaMayorClientes As String = ""
        Public Property CveCtaMayorProdcts As String = ""
        Public Property CveCtaMayorProveedores As String = ""
        Public Property CveCtaPagoPolizaApertura As String = ""
        Public Property CveCtaPerdidaUSD As String = ""
        Public Property CveCtaPropinaFront As String = ""
        Public Property CveCtaUtilidadPerdidaDolares As String = ""
        Public Property CveCtaUtilidadUSD As String = ""
        Public Property CveFiltroFacturasAPolizas As String = ""
        Public Property CveFlujoPagosClientes As String = ""
        Public Property CveFlujoPagosProv As String = ""
        Public Property CxCContabilizaCtasOrden As String = ""
        Public Property FacturasAPolizasDolaresAsientoComplementaria As String = ""
        Public Property FiltraFacturasAPolizas As String = ""
        Public Property FolioPolizaApertura As Integer
        Public Property Id As Integer
        Public Property IsCuentaEquivalencia As Boolean
        Public Property ResponsableCXC As String = ""
        Public Property ctaEquivContpaqCLIENTES As String = ""
        Public Property ctaEquivContpaqPROVEED As String = ""
        Public Property idProyectoCompras As String = ""
        Public Property idProyectoDalvatix As String = ""
        Public Property idProyectoGuardata As String = ""
        Public Property lFuncionamientoPantallaDOS As String = ""
        Public Property lValidarUsuariosConectados As String = ""
    End Class
End Namespace
Namespace eBook.EntityObjects.Dalvatix
    Public Class CLS_GeneralConfigInfo
        ''' <summary>
        ''' Each version has several aliases with one value: V3_3, v33 and CFDI33 are all 2. The
        ''' CFDVersion property below starts at CFDI33 rather than 0, so a new instance already
        ''' compares equal to any of those three names.
        ''' </summary>
        Public Enum eCFDVersion
            CFD = 0 : V2_0 = 0 : v2 = 0 : V2_0_R2 = 0
            CFDI = 1 : CFDI32 = 1 : v32 = 1
            CFDI33 = 2 : V3_3 = 2 : v33 = 2
            CFDI33WA = 3
        End Enum
        ''' <summary>
        ''' No explicit values: members number 0 to 18 in declaration order, first to last. Both
        ''' PSECFDI and PSECFDIconsultas default to the first member (0). Inserting a member
        ''' mid-list renumbers all members after it.
        ''' </summary>
        Public Enum ePSECFDI
            InvoiceOne
            InvoiceOneV2
            InvoiceOneV3
            InvoiceOneVersion33
            InvoiceOneIntegrador
            InvoiceOneConsulta
            InvoiceOneConsultaPAC
            Edicom
            EdicomV2
            EdicomConsulta
            EdicomConsultaPAC
            ComercioDigital
            PACCOMERCIODIGITAL33
            Certifika
            ECLIPSE
            ECodex
            Konesh
            PSATValida
            SolucionFactible
        End Enum
        Public Property CFDIEnProduccion As Boolean
        ''' <summary>
        ''' The only enum property in the file with an explicit starting value, CFDI33 (2), instead
        ''' of the type default 0.
        ''' </summary>
        Public Property CFDVersion As eCFDVersion = eCFDVersion.CFDI33
        Public Property Id As Integer
        Public Property IdGuardataProject As Integer
        Public Property IsAutomaticSending2Guardata As Boolean
        Public Property IsDigitalizadorValidaNET As Boolean
        Public Property PSECFDI As ePSECFDI
        Public Property SavePDFInDB As Boolean
        Public Property SeriePAGDefault As String = ""
        Public Property ConservaNombreOriginal As Boolean
        Public Property CuentaPagoDefault As String = ""
        Public Property CxCContabilizaAutomatica As Boolean
        Public Property FormatOutputName As String = ""
        Public Property HideExchangeRateXML As Boolean
        Public Property IdIntegrador As Integer
        Public Property IdSINFProject As Integer
        Public Property ImportedDirectory As String = ""
        Public Property IsAutoSendAcuse As Boolean
        Public Property Konesh_cuenta As String = ""
        Public Property Konesh_password As String = ""
        Public Property Konesh_token As String = ""
        Public Property Konesh_usuario As String = ""
        Public Property PSECFDIconsultas As ePSECFDI
        Public Property UserName As String = ""
        Public Property Password As String = ""
        Public Property SendCFDIToMinetra As Boolean
        Public Property idCxCProcesoDeContabilizacion As Integer
    End Class
End Namespace
Namespace CHK_NET.EntityObjects
    ''' <summary>
    ''' EstuderDatabase and EstuderDatabsase are two distinct properties; setting one leaves the
    ''' other at "". The Ebook*, Estuder* and Password* groups each hold their own connection parts.
    ''' </summary>
    Public Class CLS_ProjectInfo
        Public Property ConfigurationName As String = ""
        Public Property EbookDatabase As String = ""
        Public Property EbookPassword As String = ""
        Public Property EbookServer As String = ""
        Public Property EbookUser As String = ""
        Public Property EstuderDatabase As String = ""
        Public Property EstuderDatabsase As String = ""
        Public Property EstuderUser As String = ""
        Public Property Id As Integer
        Public Property IdSerial As Integer
        Public Property LicenseObjectId As Integer
        Public Property LicenseSerial As String = ""
        Public Property PasswordDatabase As String = ""
        Public Property PasswordPassword As String = ""
        Public Property PasswordServer As String = ""
        Public Property PasswordUser As String = ""
        Public Property ProjectKey As String = ""
    End Class
    Public Class CLS_SatelliteInfo
        Public Property IsActive As Boolean
        Public Property Id As Integer
        Public Property ProgramCode As String = ""
        Public Property Version As String = ""
    End Class
End Namespace
Namespace eBook.EntityObjects
    ''' <summary>Kind of CFDI (SAT TipoDeComprobante).</summary>
    Public Enum TypeCFD
        Ingreso
        Egreso
        Traslado
        Nomina
        Pago
    End Enum
End Namespace
Namespace Estuder.EntityObjects
    Public Class CLS_MenuOptionInfo
        ''' <summary>dbDBFILE01.TIPO01 of the option.</summary>
        Public Enum eItemType
            Ninguno = 0
            Executable = 1
            Integrador = 2
            Reporte = 3
            SubSet = 4
            Semaforo = 5
        End Enum
        Public Property Id As Integer
        ''' <summary>
        ''' Typed as eItemType rather than Integer, so a new option reads Ninguno (0) until
        ''' assigned.
        ''' </summary>
        Public Property ItemType As eItemType
        Public Property ShortDescription As String = ""
        Public Property Parameters As String = ""
    End Class
End Namespace
