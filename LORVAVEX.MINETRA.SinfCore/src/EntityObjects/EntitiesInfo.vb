' Declares plain record classes: each keeps private fields behind get/set properties that store
' and return values unchanged, and each nests a class of string constants that pair properties
' with field-name strings. Two classes carry child lists. A response summary holds depositor rows,
' and both share a ResponseId property. A transfer type holds Campo/Valor detail rows. Two classes
' hold only constants and no data. No class computes, validates or persists anything, so any
' relation between totals, counts or flags is left to the code that fills them.
Namespace EntityObjects

    ''' <summary>
    ''' Summary of one response: identifying codes and text plus five counters, with the depositor
    ''' rows attached through Depositantes. The counters are independent Integers. Nothing here
    ''' keeps Total, Procesados, Validos, Invalidos and ConError consistent with each other or with
    ''' the size of Depositantes.
    ''' </summary>
    Public Class CLS_PrivemexRespuestasInfo

        Private _Id As Integer
        Private _ResponseId As Integer
        ''' <summary>
        ''' Codigo is an Integer and Estado a String; they are stored separately, and nothing
        ''' derives one from the other.
        ''' </summary>
        Private _Codigo As Integer
        Private _Estado As String
        Private _ClaveUsuario As String
        Private _Contrato As String
        Private _CarpetaServicio As String
        Private _NombreArchivo As String
        Private _ExtensionArchivo As String
        Private _Total As Integer
        Private _Procesados As Integer
        Private _Validos As Integer
        Private _Invalidos As Integer
        Private _ConError As Integer

        ''' <summary>
        ''' Not initialized, so Depositantes returns Nothing until a list is assigned; code that
        ''' adds rows must assign a list first. FieldName has no entry for it.
        ''' </summary>
        Private _Depositantes As List(Of CLS_PrivemexDepositantesInfo)


        ''' <summary>
        ''' Named FieldName, not FieldNames as in most classes here, so references must use this
        ''' spelling. Id maps to upper-case NUM_DOC, and the remaining constants equal their
        ''' property names.
        ''' </summary>
        Public Class FieldName
            Public Const Id As String = "NUM_DOC"
            Public Const ResponseId As String = "ResponseId"
            Public Const Codigo As String = "Codigo"
            Public Const Estado As String = "Estado"
            Public Const ClaveUsuario As String = "ClaveUsuario"
            Public Const Contrato As String = "Contrato"
            Public Const CarpetaServicio As String = "CarpetaServicio"
            Public Const NombreArchivo As String = "NombreArchivo"
            Public Const ExtensionArchivo As String = "ExtensionArchivo"
            Public Const Total As String = "Total"
            Public Const Procesados As String = "Procesados"
            Public Const Validos As String = "Validos"
            Public Const Invalidos As String = "Invalidos"
            Public Const ConError As String = "ConError"

        End Class

        Public Property Id() As Integer
            Get
                Id = _Id
            End Get
            Set(ByVal Value As Integer)
                _Id = Value
            End Set
        End Property

        Public Property ResponseId() As Integer
            Get
                Return _ResponseId
            End Get
            Set(ByVal value As Integer)
                _ResponseId = value
            End Set
        End Property


        Public Property Codigo() As Integer
            Get
                Return _Codigo
            End Get
            Set(ByVal value As Integer)
                _Codigo = value
            End Set
        End Property


        Public Property Estado() As String
            Get
                Return _Estado
            End Get
            Set(ByVal value As String)
                _Estado = value
            End Set
        End Property


        Public Property ClaveUsuario() As String
            Get
                Return _ClaveUsuario
            End Get
            Set(ByVal value As String)
                _ClaveUsuario = value
            End Set
        End Property


        Public Property Contrato() As String
            Get
                Return _Contrato
            End Get
            Set(ByVal value As String)
                _Contrato = value
            End Set
        End Property


        Public Property CarpetaServicio() As String
            Get
                Return _CarpetaServicio
            End Get
            Set(ByVal value As String)
                _CarpetaServicio = value
            End Set
        End Property


        Public Property NombreArchivo() As String
            Get
                Return _NombreArchivo
            End Get
            Set(ByVal value As String)
                _NombreArchivo = value
            End Set
        End Property

        ''' <summary>
        ''' NombreArchivo and ExtensionArchivo are kept apart; nothing here joins them or checks
        ''' whether NombreArchivo already ends in the extension.
        ''' </summary>
        Public Property ExtensionArchivo As String
            Get
                Return _ExtensionArchivo
            End Get
            Set(value As String)
                _ExtensionArchivo = value
            End Set
        End Property

        ''' <summary>
        ''' Total, Procesados, Validos, Invalidos and ConError start at 0, so an unset counter
        ''' cannot be told apart from a real zero.
        ''' </summary>
        Public Property Total As Integer
            Get
                Return _Total
            End Get
            Set(value As Integer)
                _Total = value
            End Set
        End Property

        Public Property Procesados As Integer
            Get
                Return _Procesados
            End Get
            Set(value As Integer)
                _Procesados = value
            End Set
        End Property

        Public Property Validos As Integer
            Get
                Return _Validos
            End Get
            Set(value As Integer)
                _Validos = value
            End Set
        End Property

        Public Property Invalidos As Integer
            Get
                Return _Invalidos
            End Get
            Set(value As Integer)
                _Invalidos = value
            End Set
        End Property

        Public Property ConError As Integer
            Get
                Return _ConError
            End Get
            Set(value As Integer)
                _ConError = value
            End Set
        End Property


        ''' <summary>
        ''' Returns and replaces the list reference itself. Items added through the getter change
        ''' this object's list, and a list passed to the setter is shared, not copied.
        ''' </summary>
        Public Property Depositantes() As List(Of CLS_PrivemexDepositantesInfo)
            Get
                Return _Depositantes
            End Get
            Set(ByVal value As List(Of CLS_PrivemexDepositantesInfo))
                _Depositantes = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' One depositor row of a response, with a numeric result code and a message plus identifying
    ''' text fields. An instance holds no reference to its CLS_PrivemexRespuestasInfo object, only
    ''' the shared ResponseId value.
    ''' </summary>
    Public Class CLS_PrivemexDepositantesInfo


        Private _Id As Integer
        ''' <summary>
        ''' Uses the same ResponseId column name as CLS_PrivemexRespuestasInfo. Nothing in either class
        ''' checks that a depositor's value matches its response's value.
        ''' </summary>
        Private _ResponseId As Integer
        Private _Codigo As Integer
        Private _Mensaje As String
        Private _ClientId As Integer
        ''' <summary>
        ''' RFC, Nombre and Correo are stored as given; nothing here trims, upper-cases or checks
        ''' their format.
        ''' </summary>
        Private _RFC As String
        Private _Nombre As String
        Private _Correo As String
        ''' <summary>
        ''' Held as a String, so leading zeros are kept and no Integer range applies. A CLABE has 18
        ''' digits, which would exceed Integer's 2147483647 limit.
        ''' </summary>
        Private _CLABE As String

        ''' <summary>
        ''' Every constant except Id equals its property name.
        ''' </summary>
        Public Class FieldName
            ''' <summary>
            ''' Upper-case NUM_DOC, the same spelling as in CLS_PrivemexRespuestasInfo.FieldName.
            ''' </summary>
            Public Const Id As String = "NUM_DOC"
            Public Const ResponseId As String = "ResponseId"
            Public Const Codigo As String = "Codigo"
            Public Const Mensaje As String = "Mensaje"
            Public Const ClientId As String = "ClientId"
            Public Const RFC As String = "RFC"
            Public Const Nombre As String = "Nombre"
            Public Const Correo As String = "Correo"
            Public Const CLABE As String = "CLABE"

        End Class
        Public Property Id() As Integer
            Get
                Id = _Id
            End Get
            Set(ByVal Value As Integer)
                _Id = Value
            End Set
        End Property
        Public Property ResponseId() As Integer
            Get
                Return _ResponseId
            End Get
            Set(ByVal value As Integer)
                _ResponseId = value
            End Set
        End Property
        ''' <summary>
        ''' Codigo and Mensaje are stored independently; nothing checks that a message accompanies a
        ''' particular code.
        ''' </summary>
        Public Property Codigo() As Integer
            Get
                Return _Codigo
            End Get
            Set(ByVal value As Integer)
                _Codigo = value
            End Set
        End Property
        Public Property Mensaje() As String
            Get
                Return _Mensaje
            End Get
            Set(ByVal value As String)
                _Mensaje = value
            End Set
        End Property
        Public Property ClientId() As Integer
            Get
                Return _ClientId
            End Get
            Set(ByVal value As Integer)
                _ClientId = value
            End Set
        End Property
        Public Property RFC() As String
            Get
                Return _RFC
            End Get
            Set(ByVal value As String)
                _RFC = value
            End Set
        End Property
        Public Property Nombre() As String
            Get
                Return _Nombre
            End Get
            Set(ByVal value As String)
                _Nombre = value
            End Set
        End Property
        Public Property Correo() As String
            Get
                Return _Correo
            End Get
            Set(ByVal value As String)
                _Correo = value
            End Set
        End Property
        Public Property CLABE() As String
            Get
                Return _CLABE
            End Get
            Set(ByVal value As String)
                _CLABE = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One daily exchange rate: a date and a Double rate. There is no Id property or Id constant,
    ''' and nothing here prevents two instances with the same date.
    ''' </summary>
    Public Class CLS_TipoCambioDiarioInfo


        ''' <summary>
        ''' Date is a value type, so when unset this holds Date.MinValue rather than Nothing.
        ''' </summary>
        Private m_FechaTipoDeCambio As Date
        Public Property FechaTipoDeCambio() As Date
            Get
                FechaTipoDeCambio = m_FechaTipoDeCambio
            End Get
            Set(ByVal Value As Date)
                m_FechaTipoDeCambio = Value
            End Set
        End Property


        ''' <summary>
        ''' Stored as a Double, so values are binary approximations; for example, 0.1 + 0.2 gives
        ''' 0.30000000000000004. Amounts computed with this rate can carry digits beyond two
        ''' decimals.
        ''' </summary>
        Private m_TipoDeCambio As Double
        Public Property TipoDeCambio() As Double
            Get
                TipoDeCambio = m_TipoDeCambio
            End Get
            Set(ByVal Value As Double)
                m_TipoDeCambio = Value
            End Set
        End Property

        Public Class FieldNames
            ''' <summary>
            ''' Both constants equal their property names, and there is no Id entry.
            ''' </summary>
            Public Const FechaTipoDeCambio As String = "FechaTipoDeCambio"
            Public Const TipoDeCambio As String = "TipoDeCambio"
        End Class


    End Class


    ''' <summary>
    ''' Has no fields or properties and only supplies the two strings in FieldNames. Its name has a
    ''' double underscore after CLS, so references must match that spelling.
    ''' </summary>
    Public Class CLS__StatusSemaforoInfo

        Public Class FieldNames
            ''' <summary>
            ''' StatusCobranza and Descripcion have no matching properties in this class.
            ''' </summary>
            Public Const StatusCobranza As String = "StatusCobranza"
            Public Const Descripcion As String = "Descripcion"
        End Class

    End Class


    ''' <summary>
    ''' Process settings held as plain properties. The Boolean flags ImportaLayoutXLS and
    ''' ImportaPorFecha and the Integer TipoImportaLayoutXLS are stored independently, so nothing
    ''' here ties TipoImportaLayoutXLS to ImportaLayoutXLS being True.
    ''' </summary>
    Public Class CLS_ConfigImportaPolizaInfo


        Private m_id As Integer
        Public Property Id() As Integer
            Get
                Id = m_id
            End Get
            Set(ByVal Value As Integer)
                m_id = Value
            End Set
        End Property

        Private m_NumProceso As Integer
        Public Property NumProceso() As Integer
            Get
                Return m_NumProceso
            End Get
            Set(ByVal Value As Integer)
                m_NumProceso = Value
            End Set
        End Property

        Private m_NombreProceso As String
        Public Property NombreProceso() As String
            Get
                Return m_NombreProceso
            End Get
            Set(ByVal Value As String)
                m_NombreProceso = Value
            End Set
        End Property


        Private m_CveBusqueda1 As String
        Public Property CveBusqueda1() As String
            Get
                CveBusqueda1 = m_CveBusqueda1
            End Get
            Set(ByVal Value As String)
                m_CveBusqueda1 = Value
            End Set
        End Property

        Private m_CveBusqueda2 As String
        Public Property CveBusqueda2() As String
            Get
                CveBusqueda2 = m_CveBusqueda2
            End Get
            Set(ByVal Value As String)
                m_CveBusqueda2 = Value
            End Set
        End Property

        Private m_BookTemporal As String
        Public Property BookTemporal() As String
            Get
                BookTemporal = m_BookTemporal
            End Get
            Set(ByVal Value As String)
                m_BookTemporal = Value
            End Set
        End Property


        ''' <summary>
        ''' The only string field in this class with an initial value: it starts as an empty String
        ''' rather than Nothing. Calls such as Length or Trim on it do not throw before a value is
        ''' set, while on the other string fields here they do until those fields are assigned.
        ''' </summary>
        Private m_ClaveSistemaContable As String = ""
        Public Property ClaveSistemaContable() As String
            Get
                ClaveSistemaContable = m_ClaveSistemaContable
            End Get
            Set(ByVal Value As String)
                m_ClaveSistemaContable = Value
            End Set
        End Property

        Private m_IdCapturaPoliza As Integer
        Public Property IdCapturaPoliza() As Integer
            Get
                IdCapturaPoliza = m_IdCapturaPoliza
            End Get
            Set(ByVal Value As Integer)
                m_IdCapturaPoliza = Value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to False, as does ImportaPorFecha; TipoImportaLayoutXLS defaults to 0.
        ''' </summary>
        Private m_ImportaLayoutXLS As Boolean
        Public Property ImportaLayoutXLS() As Boolean
            Get
                ImportaLayoutXLS = m_ImportaLayoutXLS
            End Get
            Set(ByVal Value As Boolean)
                m_ImportaLayoutXLS = Value
            End Set
        End Property

        Private m_TipoImportaLayoutXLS As Integer
        Public Property TipoImportaLayoutXLS() As Integer
            Get
                TipoImportaLayoutXLS = m_TipoImportaLayoutXLS
            End Get
            Set(ByVal Value As Integer)
                m_TipoImportaLayoutXLS = Value
            End Set
        End Property

        Private m_ImportaPorFecha As Boolean
        Public Property ImportaPorFecha() As Boolean
            Get
                ImportaPorFecha = m_ImportaPorFecha
            End Get
            Set(ByVal Value As Boolean)
                m_ImportaPorFecha = Value
            End Set
        End Property


        ''' <summary>
        ''' The same CveFlujo field-name string also appears in CLS_ImportaPolizaInfo.FieldNames;
        ''' this class only stores the value.
        ''' </summary>
        Private m_CveFlujo As String
        Public Property CveFlujo() As String
            Get
                Return m_CveFlujo
            End Get
            Set(ByVal Value As String)
                m_CveFlujo = Value
            End Set
        End Property

        ''' <summary>
        ''' Id maps to num_doc, and every other constant equals its property name.
        ''' </summary>
        Public Class FieldNames
            Public Const Id As String = "num_doc"
            Public Const NumProceso As String = "NumProceso"
            Public Const NombreProceso As String = "NombreProceso"
            Public Const CveBusqueda1 As String = "CveBusqueda1"
            Public Const CveBusqueda2 As String = "CveBusqueda2"
            Public Const BookTemporal As String = "BookTemporal"
            Public Const ClaveSistemaContable As String = "ClaveSistemaContable"
            Public Const IdCapturaPoliza As String = "IdCapturaPoliza"
            Public Const ImportaLayoutXLS As String = "ImportaLayoutXLS"
            Public Const TipoImportaLayoutXLS As String = "TipoImportaLayoutXLS"
            Public Const ImportaPorFecha As String = "ImportaPorFecha"
            Public Const CveFlujo As String = "CveFlujo"
        End Class


    End Class


    Public Class CLS_DiasCreditoInfo

        Private m_Id As Integer
        Public Property Id() As Integer
            Get
                Return m_Id
            End Get
            Set(ByVal value As Integer)
                m_Id = value
            End Set
        End Property

        ''' <summary>
        ''' Stored as a Double, so fractional values such as 7.5 are possible. Nothing here
        ''' restricts the value to whole or non-negative numbers.
        ''' </summary>
        Private m_Dias As Double
        Public Property Dias() As Double
            Get
                Return m_Dias
            End Get
            Set(ByVal value As Double)
                m_Dias = value
            End Set
        End Property

        Private m_Descripcion As String
        Public Property Descripcion() As String
            Get
                Return m_Descripcion
            End Get
            Set(ByVal value As String)
                m_Descripcion = value
            End Set
        End Property

        ''' <summary>
        ''' Id maps to num_doc, while Dias and Descripcion equal their property names.
        ''' </summary>
        Public Class FieldNames
            Public Const Id As String = "num_doc"
            Public Const Dias As String = "Dias"
            Public Const Descripcion As String = "Descripcion"
        End Class


    End Class

    ''' <summary>
    ''' Holds only field-name constants and no data properties, so an instance stores nothing.
    ''' </summary>
    Public Class CLS_ImportaPolizaInfo

        Public Class FieldNames
            Public Const Id As String = "num_doc"
            Public Const Fecha As String = "Fecha"
            Public Const Cuenta As String = "Cuenta"
            Public Const Cargos As String = "Cargos"
            Public Const Creditos As String = "Creditos"
            Public Const Depto As String = "Depto"
            Public Const Origen As String = "Origen"
            Public Const ReferN As String = "ReferN"
            Public Const FhaPago As String = "FhaPago"
            Public Const ReferC As String = "ReferC"
            Public Const MonIVA As String = "MonIVA"
            Public Const TotFac As String = "TotFac"
            Public Const TipoDoc As String = "TipoDoc"
            Public Const NoDoc As String = "NoDoc"
            Public Const IdSupplier As String = "IdSupplier"
            Public Const SerieReferencia As String = "SerieReferencia"
            ''' <summary>
            ''' The constant's name and value differ: IdGrupoXML holds the string Idgrupo, so
            ''' searching for IdGrupoXML as a field name would not match.
            ''' </summary>
            Public Const IdGrupoXML As String = "Idgrupo"
            Public Const UUID As String = "UUID"
            Public Const CveFlujo As String = "CveFlujo"

        End Class


    End Class


    ''' <summary>
    ''' A received document with order, supplier, file and date data. Most amounts come in pairs: a
    ''' plain property and one with the OC suffix. Totals are stored as assigned, so setting
    ''' Subtotal or an Impuesto value does not recompute TotalGeneral or GranTotal. Nothing here
    ''' compares a plain amount with its OC counterpart.
    ''' </summary>
    Public Class CLS_RecepcionDoctoInfo


        ''' <summary>
        ''' Amounts here are Double, so a sum can differ from the written decimal in its last
        ''' digits; for example, 0.1 + 0.2 yields 0.30000000000000004. An exact = comparison of a
        ''' plain amount with its OC pair can fail on such a difference.
        ''' </summary>
        Private m_ImpuestoIVAOC As Double
        Public Property ImpuestoIVAOC() As Double
            Get
                Return m_ImpuestoIVAOC
            End Get
            Set(ByVal Value As Double)
                m_ImpuestoIVAOC = Value
            End Set
        End Property


        Private m_ImpuestoIEPSOC As Double
        Public Property ImpuestoIEPSOC() As Double
            Get
                Return m_ImpuestoIEPSOC
            End Get
            Set(ByVal Value As Double)
                m_ImpuestoIEPSOC = Value
            End Set
        End Property

        Private m_Descuento As Double
        Public Property Descuento() As Double
            Get
                Return m_Descuento
            End Get
            Set(ByVal Value As Double)
                m_Descuento = Value
            End Set
        End Property


        Private m_Subtotal As Double
        Public Property Subtotal() As Double
            Get
                Return m_Subtotal
            End Get
            Set(ByVal Value As Double)
                m_Subtotal = Value
            End Set
        End Property

        Private m_TotalGeneral As Double
        Public Property TotalGeneral() As Double
            Get
                Return m_TotalGeneral
            End Get
            Set(ByVal Value As Double)
                m_TotalGeneral = Value
            End Set
        End Property


        Private m_GranTotal As Double
        Public Property GranTotal() As Double
            Get
                Return m_GranTotal
            End Get
            Set(ByVal Value As Double)
                m_GranTotal = Value
            End Set
        End Property


        Private m_DescuentoOC As Double
        Public Property DescuentoOC() As Double
            Get
                Return m_DescuentoOC
            End Get
            Set(ByVal Value As Double)
                m_DescuentoOC = Value
            End Set
        End Property


        Private m_SubtotalOC As Double
        Public Property SubtotalOC() As Double
            Get
                Return m_SubtotalOC
            End Get
            Set(ByVal Value As Double)
                m_SubtotalOC = Value
            End Set
        End Property


        Private m_TotalGeneralOC As Double
        Public Property TotalGeneralOC() As Double
            Get
                Return m_TotalGeneralOC
            End Get
            Set(ByVal Value As Double)
                m_TotalGeneralOC = Value
            End Set
        End Property

        Private m_GranTotalOC As Double
        Public Property GranTotalOC() As Double
            Get
                Return m_GranTotalOC
            End Get
            Set(ByVal Value As Double)
                m_GranTotalOC = Value
            End Set
        End Property


        ''' <summary>
        ''' The five retention properties exist only in OC form, with no plain counterpart.
        ''' </summary>
        Private m_RetIVAOC As Double
        Public Property RetIVAOC() As Double
            Get
                Return m_RetIVAOC
            End Get
            Set(ByVal Value As Double)
                m_RetIVAOC = Value
            End Set
        End Property

        Private m_RetISROC As Double
        Public Property RetISROC() As Double
            Get
                Return m_RetISROC
            End Get
            Set(ByVal Value As Double)
                m_RetISROC = Value
            End Set
        End Property


        Private m_RetFleteOC As Double
        Public Property RetFleteOC() As Double
            Get
                Return m_RetFleteOC
            End Get
            Set(ByVal Value As Double)
                m_RetFleteOC = Value
            End Set
        End Property


        Private m_RetIVAxArrenOC As Double
        Public Property RetIVAxArrenOC() As Double
            Get
                Return m_RetIVAxArrenOC
            End Get
            Set(ByVal Value As Double)
                m_RetIVAxArrenOC = Value
            End Set
        End Property

        Private m_RetISRxArrenOC As Double
        Public Property RetISRxArrenOC() As Double
            Get
                Return m_RetISRxArrenOC
            End Get
            Set(ByVal Value As Double)
                m_RetISRxArrenOC = Value
            End Set
        End Property

        ''' <summary>
        ''' Id starts at 0 when unset, so an unset Id cannot be told apart from a real 0.
        ''' </summary>
        Private m_Id As Integer
        Public Property Id() As Integer
            Get
                Return m_Id
            End Get
            Set(ByVal value As Integer)
                m_Id = value
            End Set
        End Property

        ''' <summary>
        ''' OrdenCompra is a String, so an order identifier keeps any leading zeros or letters;
        ''' IdProveedor, by contrast, is an Integer.
        ''' </summary>
        Private m_OrdenCompra As String
        Public Property OrdenCompra() As String
            Get
                Return m_OrdenCompra
            End Get
            Set(ByVal value As String)
                m_OrdenCompra = value
            End Set
        End Property

        Private m_IdProveedor As Integer
        Public Property IdProveedor() As Integer
            Get
                Return m_IdProveedor
            End Get
            Set(ByVal value As Integer)
                m_IdProveedor = value
            End Set
        End Property

        Private m_TipoDocto As String
        Public Property TipoDocto() As String
            Get
                Return m_TipoDocto
            End Get
            Set(ByVal value As String)
                m_TipoDocto = value
            End Set
        End Property

        ''' <summary>
        ''' ArchivoRecibido and RutaArchivo are separate strings; nothing here combines them into a
        ''' full path or checks that either exists.
        ''' </summary>
        Private m_ArchivoRecibido As String
        Public Property ArchivoRecibido() As String
            Get
                Return m_ArchivoRecibido
            End Get
            Set(ByVal value As String)
                m_ArchivoRecibido = value
            End Set
        End Property

        Private m_RutaArchivo As String
        Public Property RutaArchivo() As String
            Get
                Return m_RutaArchivo
            End Get
            Set(ByVal value As String)
                m_RutaArchivo = value
            End Set
        End Property

        ''' <summary>
        ''' FechaRecepcion and FechaFactura are value-type Dates, so when unset they hold
        ''' Date.MinValue, not Nothing. Nothing here requires one to come before the other.
        ''' </summary>
        Private m_FechaRecepcion As Date
        Public Property FechaRecepcion() As Date
            Get
                Return m_FechaRecepcion
            End Get
            Set(ByVal value As Date)
                m_FechaRecepcion = value
            End Set
        End Property

        Private m_FechaFactura As Date
        Public Property FechaFactura() As Date
            Get
                Return m_FechaFactura
            End Get
            Set(ByVal value As Date)
                m_FechaFactura = value
            End Set
        End Property

        Private m_ImpuestoIVA As Double
        Public Property ImpuestoIVA() As Double
            Get
                Return m_ImpuestoIVA
            End Get
            Set(ByVal value As Double)
                m_ImpuestoIVA = value
            End Set
        End Property

        Private m_ImpuestoIEPS As Double
        Public Property ImpuestoIEPS() As Double
            Get
                Return m_ImpuestoIEPS
            End Get
            Set(ByVal value As Double)
                m_ImpuestoIEPS = value
            End Set
        End Property

        ''' <summary>
        ''' ImpuestoISH has no OC counterpart, unlike ImpuestoIVA and ImpuestoIEPS.
        ''' </summary>
        Private m_ImpuestoISH As Double
        Public Property ImpuestoISH() As Double
            Get
                Return m_ImpuestoISH
            End Get
            Set(ByVal value As Double)
                m_ImpuestoISH = value
            End Set
        End Property

        ''' <summary>
        ''' One constant per property, 26 in all. Id maps to num_doc, and every other value equals
        ''' its property name.
        ''' </summary>
        Public Class FieldNames
            Public Const Id As String = "num_doc"
            Public Const OrdenCompra As String = "OrdenCompra"
            Public Const IdProveedor As String = "IdProveedor"
            Public Const TipoDocto As String = "TipoDocto"
            Public Const ArchivoRecibido As String = "ArchivoRecibido"
            Public Const RutaArchivo As String = "RutaArchivo"
            Public Const FechaRecepcion As String = "FechaRecepcion"
            Public Const FechaFactura As String = "FechaFactura"
            Public Const ImpuestoIVA As String = "ImpuestoIVA"
            Public Const ImpuestoIEPS As String = "ImpuestoIEPS"
            Public Const ImpuestoISH As String = "ImpuestoISH"
            Public Const Descuento As String = "Descuento"
            Public Const Subtotal As String = "Subtotal"
            Public Const TotalGeneral As String = "TotalGeneral"
            Public Const GranTotal As String = "GranTotal"
            Public Const DescuentoOC As String = "DescuentoOC"
            Public Const SubtotalOC As String = "SubtotalOC"
            Public Const TotalGeneralOC As String = "TotalGeneralOC"
            Public Const GranTotalOC As String = "GranTotalOC"
            Public Const ImpuestoIVAOC As String = "ImpuestoIVAOC"
            Public Const ImpuestoIEPSOC As String = "ImpuestoIEPSOC"
            Public Const RetIVAOC As String = "RetIVAOC"
            Public Const RetISROC As String = "RetISROC"
            Public Const RetFleteOC As String = "RetFleteOC"
            Public Const RetIVAxArrenOC As String = "RetIVAxArrenOC"
            Public Const RetISRxArrenOC As String = "RetISRxArrenOC"
        End Class


    End Class


    ''' <summary>
    ''' A transfer type: Id, Clave and Descripcion, plus a list of Campo/Valor rows in Detalle. Only
    ''' the three scalar properties have FieldNames entries.
    ''' </summary>
    Public Class CLS_TipoTransferenciaInfo

        Private _Id As Integer
        Private _Clave As String
        Private _Descripcion As String
        ''' <summary>
        ''' Created as an empty list along with the instance, so Detalle is never Nothing unless
        ''' Nothing is assigned through the setter. This differs from Depositantes in the response
        ''' class, which starts as Nothing.
        ''' </summary>
        Private _Detalle As New List(Of CLS_TipoTransferenciaDETInfo)

        Public Property Id() As Integer
            Get
                Return _Id
            End Get
            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property

        Public Property Clave() As String
            Get
                Return _Clave
            End Get
            Set(ByVal value As String)
                _Clave = value
            End Set
        End Property

        Public Property Descripcion() As String
            Get
                Return _Descripcion
            End Get
            Set(ByVal value As String)
                _Descripcion = value
            End Set
        End Property

        ''' <summary>
        ''' Hands out the list itself, so callers that add rows through Detalle change this
        ''' instance. A list given to the setter replaces the original without being copied.
        ''' </summary>
        Public Property Detalle() As List(Of CLS_TipoTransferenciaDETInfo)
            Get
                Return _Detalle
            End Get
            Set(ByVal value As List(Of CLS_TipoTransferenciaDETInfo))
                _Detalle = value
            End Set
        End Property

        Public Class FieldNames
            ''' <summary>
            ''' Id maps to Num_Doc, a third spelling beside the num_doc and NUM_DOC used by other
            ''' classes in this file.
            ''' </summary>
            Public Const Id As String = "Num_Doc"
            Public Const Clave As String = "Clave"
            Public Const Descripcion As String = "Descripcion"
        End Class

    End Class

    ''' <summary>
    ''' One Campo/Valor text pair in a transfer type's Detalle list. Nothing prevents two pairs in
    ''' the same list from having the same Campo, and both values are free text with no type checks.
    ''' </summary>
    Public Class CLS_TipoTransferenciaDETInfo

        Private _Campo As String
        Private _Valor As String

        Public Property Campo() As String
            Get
                Return _Campo
            End Get
            Set(ByVal value As String)
                _Campo = value
            End Set
        End Property

        Public Property Valor() As String
            Get
                Return _Valor
            End Get
            Set(ByVal value As String)
                _Valor = value
            End Set
        End Property

        Public Class FieldNames
            Public Const Campo As String = "Campo"
            Public Const Valor As String = "Valor"
        End Class

    End Class

    ''' <summary>
    ''' Transfer data for one transaction: flag, date, destination banks, destination account and
    ''' type. Its constants class is named DataBaseFieldName rather than FieldNames, and the class
    ''' has no Id.
    ''' </summary>
    Public Class CLS_TransferenciaInfo

        ''' <summary>
        ''' Here EsTransferencia is a String, while CLS_ChequeraInfo.esTransferencia is a Boolean.
        ''' Under Option Strict Off, an implicit String-to-Boolean conversion accepts True, False or
        ''' a numeric string and throws InvalidCastException on any other text.
        ''' </summary>
        Private m_EsTransferencia As String
        Public Property EsTransferencia() As String
            Get
                EsTransferencia = m_EsTransferencia
            End Get
            Set(ByVal Value As String)
                m_EsTransferencia = Value
            End Set
        End Property

        ''' <summary>
        ''' Date is a value type, so when unset FechaTransaccion holds Date.MinValue.
        ''' </summary>
        Private m_FechaTransaccion As Date
        Public Property FechaTransaccion() As Date
            Get
                FechaTransaccion = m_FechaTransaccion
            End Get
            Set(ByVal Value As Date)
                m_FechaTransaccion = Value
            End Set
        End Property

        ''' <summary>
        ''' BancoDestinoExtanjero and BancoDestinoNacional are separate strings; nothing requires
        ''' exactly one of them to be set.
        ''' </summary>
        Private m_BancoDestinoExtanjero As String
        Public Property BancoDestinoExtanjero() As String
            Get
                BancoDestinoExtanjero = m_BancoDestinoExtanjero
            End Get
            Set(ByVal Value As String)
                m_BancoDestinoExtanjero = Value
            End Set
        End Property

        Private m_BancoDestinoNacional As String
        Public Property BancoDestinoNacional() As String
            Get
                BancoDestinoNacional = m_BancoDestinoNacional
            End Get
            Set(ByVal Value As String)
                m_BancoDestinoNacional = Value
            End Set
        End Property

        Private m_CuentaDestino As String
        Public Property CuentaDestino() As String
            Get
                CuentaDestino = m_CuentaDestino
            End Get
            Set(ByVal Value As String)
                m_CuentaDestino = Value
            End Set
        End Property

        ''' <summary>
        ''' Free text; nothing here checks it against the Clave of a CLS_TipoTransferenciaInfo.
        ''' </summary>
        Private m_TipoTransferencia As String
        Public Property TipoTransferencia() As String
            Get
                Return m_TipoTransferencia
            End Get
            Set(ByVal Value As String)
                m_TipoTransferencia = Value
            End Set
        End Property

        ''' <summary>
        ''' Three values differ from their property names: CuentaDestino is CtaDest,
        ''' BancoDestinoNacional is BancoDestNal and BancoDestinoExtanjero is BancoDestExt. The
        ''' other three match their property names.
        ''' </summary>
        Public Class DataBaseFieldName
            Public Const EsTransferencia As String = "EsTransferencia"
            Public Const CuentaDestino As String = "CtaDest"
            Public Const BancoDestinoNacional As String = "BancoDestNal"
            Public Const BancoDestinoExtanjero As String = "BancoDestExt"
            Public Const FechaTransaccion As String = "FechaTransaccion"
            Public Const TipoTransferencia As String = "TipoTransferencia"
        End Class


    End Class

End Namespace
