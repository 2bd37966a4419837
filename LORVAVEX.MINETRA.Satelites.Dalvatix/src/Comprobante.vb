' Written from the callers: members of CLS_ComprobanteDAO that no copy holds, the user's series and
' branches, MOD_General and the payments DAO.
Imports LORVAVEX.PROCNASA.DataAccess

Partial Public Class CLS_ComprobanteDAO
    Public Shared ReadOnly Property BookName As String = "eFact_Cfds"

    ''' <summary>Header tables of the active comprobante books (eFact_Cfds*).</summary>
    Private Function CfdTables() As List(Of String)
        Dim dt = ExecuteDatatable("select m.tab_enc from dbconf_bloq b inner join dbmaestra m on b.cve_bloq = m.cve_bloq where b.des_bloq like 'eFact_Cfds%' and b.estatus = 'A' order by b.cve_bloq desc")
        Return dt.AsEnumerable().Select(Function(r) r(0).ToString().Trim()).Where(Function(t) t <> "").ToList()
    End Function

    ''' <summary>The stored row of the comprobante: book ComprobanteBookId, number Id.</summary>
    Public Function GetComprobanteAsTable(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As DataTable
        Dim tab = ExecuteScalar("select tab_enc from dbmaestra where cve_bloq = @Book", {"@Book"}, {ComprobanteInfo.ComprobanteBookId})
        If tab Is Nothing OrElse IsDBNull(tab) Then Return Nothing
        Return ExecuteDatatable(String.Format("select {0} from {1} where num_doc = @Id", GetComprobanteFieldList(False), tab.ToString().Trim()), {"@Id"}, {ComprobanteInfo.Id})
    End Function

    ''' <summary>Plain form of the pending-to-send list: the comprobantes of every book not sent yet.</summary>
    Public Function GetComprobantesPendientesEnvioTableSS() As DataTable
        Dim parts = CfdTables().Select(Function(t) "select tbl.*, tbl.CVE_BLOQ as BookId from " & t & " tbl where tbl.num_doc > 0 and (tbl.isSent <> 1 or tbl.isSent is null)").ToList()
        If parts.Count = 0 Then Return New DataTable()
        Return ExecuteDatatable(String.Join(" union all ", parts))
    End Function
End Class

Public Class CLS_UserSerieInfo
    Public Property Id As Integer
    Public Property Serie As String = ""
    Public Property AsignadoAUsuario As String = ""
End Class

Public Class CLS_UserSucursalInfo
    Public Property Id As Integer
    Public Property Sucursal As String = ""
    Public Property AsignadoAUsuario As String = ""
End Class

''' <summary>Series assigned to users (book eFact_UserSerie).</summary>
Public Class CLS_UserSerieBAL
    Public Property ConnectionString As String = ""
    Public Function GetUserSerie(ByVal Filter As String) As List(Of CLS_UserSerieInfo)
        Dim tab = MOD_Funciones.GetHeaderTableName("eFact_UserSerie", ConnectionString)
        If String.IsNullOrEmpty(tab) Then Return New List(Of CLS_UserSerieInfo)
        Return New CLS_BaseDataObject With {.ConnectionString = ConnectionString}.ExecuteDatatable(String.Format("select * from {0} where num_doc > 0 and ({1})", tab, Filter)).AsEnumerable().
            Select(Function(r) New CLS_UserSerieInfo With {.Id = r("NUM_DOC"), .Serie = r("Serie").ToString(), .AsignadoAUsuario = r("AsignadoAUsuario").ToString()}).ToList()
    End Function
End Class

''' <summary>Branches assigned to users (book eFact_UserSucursal).</summary>
Public Class CLS_UserSucursalBAL
    Public Property ConnectionString As String = ""
    Public Function GetUserSucursal(ByVal Filter As String) As List(Of CLS_UserSucursalInfo)
        Dim tab = MOD_Funciones.GetHeaderTableName("eFact_UserSucursal", ConnectionString)
        If String.IsNullOrEmpty(tab) Then Return New List(Of CLS_UserSucursalInfo)
        Return New CLS_BaseDataObject With {.ConnectionString = ConnectionString}.ExecuteDatatable(String.Format("select * from {0} where num_doc > 0 and ({1})", tab, Filter)).AsEnumerable().
            Select(Function(r) New CLS_UserSucursalInfo With {.Id = r("NUM_DOC"), .Sucursal = r("Sucursal").ToString(), .AsignadoAUsuario = r("AsignadoAUsuario").ToString()}).ToList()
    End Function
End Class

''' <summary>The general configuration loaded by the entry points (CLS_GeneralConfigBAL.LoadGeneralConfiguracion).</summary>
Public Module MOD_General
    Public gSystemConfig As New CLS_ConfiguracionInfo
    Public gGeneralConfig As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo
End Module

Namespace DataLayer.Complementos
    ''' <summary>The payments received (complemento de recepción de pagos): book with ComprobanteId/ComprobanteBookId.</summary>
    Public Class CLS_RecepcionPagosDAO
        Inherits CLS_BaseDataObject
        Public Shared ReadOnly Property BookName2 As String = "eFact_RecepcionPagos"
        ''' <summary>The ledger account (CveCtaContable) of payment account Id (book eCuentaPago); "" when none.</summary>
        Public Function CuentaPago(Id As Integer) As String
            Dim t = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName("eCuentaPago", ConnectionString)
            If String.IsNullOrEmpty(t) Then Return ""
            Return Convert.ToString(ExecuteScalar("SELECT CveCtaContable FROM [" & t & "] WHERE NUM_DOC = @id", {"@id"}, {Id}))
        End Function
    End Class
End Namespace
