' Holds the shared state of a Partial class implementing IDalvatixGenericSQLInterfase: connection
' details, one field for each data-access class, and constants. Being Partial, every member here
' is visible to each other declaration of the same class.
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer.Interfaces
Imports System.Xml.Serialization
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports System.Data.OleDb
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks

Namespace BusinessLayer.Interfase

    Partial Public Class CLS_InterfaseGenericSQLBAL
        Implements IDalvatixGenericSQLInterfase

        ''' <summary>
        ''' Public constants can be read through the class name without creating an instance.
        ''' </summary>
        Public Const ProgramName As String = "InterfaseAlpha"
        Public Const SectionName As String = "ProcessFacturas"

        Protected GenericSQLConn As CLS_DatabaseConnectionInfo
        ''' <summary>
        ''' Starts as an empty String, so it is never Nothing before it is assigned.
        ''' </summary>
        Protected GenericSQLConnectionString As String = ""

        ''' <summary>
        ''' Private, unlike the Protected fields below, so derived classes cannot reach it.
        ''' </summary>
        Private m_InterfaseDAO As CLS_GenericSQLInterfaseDAO
        ''' <summary>
        ''' None of these Protected fields is initialized here, so each stays Nothing until code
        ''' assigns it, and derived classes can use them too.
        ''' </summary>
        Protected SAPImportDAO As CLS_SAPB1DAO
        Protected TacticaImportDAO As CLS_TacticaDAO
        Protected BrararaImportDAO As CLS_InterfaseBrararaDAO
        Protected XMLBrisavanMeridaDAO As CLS_XMLBrisavanMeridaDAO
        Protected XMLQRDAO As CLS_XMLQRDAO
        Protected FileAgenciasSelneliaDAO As CLS_FilesAgenciasSelneliaDAO
        Protected FileGenericDAO As CLS_FilesGenericDAO
        Protected DBFContpaqAdminPaq As CLS_DBFContpaqAdminPaq
        Protected JaltaNorDAO As CLS_JaltaNorDAO
        Protected AjaltaNor2012DAO As CLS_AjaltaNor2012DAO
        Protected HotelPlayaDelCarmenDAO As CLS_XMLHotelPlayaDelCarmenDAO
        Protected ZalviTorDAO As CLS_ZalviTorDAO
        Protected OasisHotelDAO As CLS_InterfazOasisHotelDAO
        Protected XMLPelriViaDAO As CLS_XMLPelriViaDAO
        Protected XMLCfd As CLS_XmlCfdV22
        Protected XMLCfdi As CLS_XmlCfdV32
        Protected StoreProcedureDAO As CLS_InterfazStoreProcedureDAO
        Protected ZenroZoDAO As CLS_ZenroZoDAO
        Protected GrupoKelQDAO As CLS_GrupoVelberoDAO
        Protected FenmerenDAO As CLS_InterfaseFenmerenDAO
        Protected VelrazoSapDAO As CLS_VelrazoDAO
        Protected VeldavikDAO As CLS_VeldavikDAO
        Protected OasisCoolerDAO As CLS_OasisCoolerDAO
        Protected SoldeniaInterfaseSalesDAO As CLS_SoldeniaInterfaseSalesDAO
        Protected XMLOrthopedicsDAO As CLS_XMLOrthopedicsDAO

        ''' <summary>
        ''' Const members are implicitly Shared and fixed at compile time.
        ''' </summary>
        Public Const DefaultCxCFolioPolizaCanc As Integer = 0
        Public Const DefaultBookPoliza As String = "ePoliza"
        ''' <summary>
        ''' Private DataTable that is Nothing until assigned.
        ''' </summary>
        Private m_conv As DataTable

    End Class

End Namespace
