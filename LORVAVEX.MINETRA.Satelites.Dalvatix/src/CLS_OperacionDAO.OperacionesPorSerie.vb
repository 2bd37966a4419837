' Builds one SQL query that reads operation header rows from the book table of each series and
' returns the combined rows as a DataTable. There are also helpers that list series book ids and
' check a book's fields. Both table methods follow the same steps. They look up the optional
' user-branch and user-series tables through CLS_MAESTRA, and from them derive a branch filter and
' decide whether to limit series to the current login. They then fetch the series, drop the
' skipped ones and those found in the GetSeriesPAG table, join one SELECT per remaining series
' with UNION ALL, and run the query once.
Option Strict Off
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess

Partial Public Class CLS_OperacionDAO
       Inherits CLS_BaseDataObject


       ''' <summary>
       ''' Returns Nothing instead of an empty table when no series survives the filters, so callers
       ''' must test for Nothing. IsGenerated picks rows flagged 1 or 0, and rows whose IsGenerated
       ''' is null are included in both cases. CamposExtra is inserted as-is after a comma following
       ''' Observaciones9, so it must be a valid column list with no leading comma.
       ''' </summary>
       Public Function GetOperacionesTable(ByVal IsGenerated As Boolean, Optional ByVal CamposExtra As String = "", Optional SkipSeriesId As List(Of Int32) = Nothing) As DataTable
           Try
               Dim MyTableName As String
               Dim s As String
               Dim CamposDetalles() As String
               Dim Series As List(Of CLS_SerieInfo)
               Dim dao As CLS_MAESTRA
               Dim eFact_UserSucursal As String
               Dim FilterBynSucursal As String
               ' An empty string means no branch restriction. The filter is added unchanged to the
               ' where clause of every SELECT built below.
               FilterBynSucursal = String.Empty
               dao = New CLS_MAESTRA
               dao.ConnectionString = Me.ConnectionString
               eFact_UserSucursal = dao.GetHeaderTableName("eFact_UserSucursal")
               ' The branch filter applies only when the mapping table name resolves and
               ' GetUserSucursal("0=0") returns at least one row. It then limits ExpedidoEn to the
               ' branches assigned to the current login. A null login becomes an empty string, and
               ' single quotes are doubled.
               If Not String.IsNullOrEmpty(eFact_UserSucursal) Then
                   Dim daoSucursal As New CLS_UserSucursalBAL
                   daoSucursal.ConnectionString = ConnectionString
                   Dim list As List(Of CLS_UserSucursalInfo) = daoSucursal.GetUserSucursal("0=0")
                   If list.Count > 0 Then
                       FilterBynSucursal = String.Format(" and ExpedidoEn in (select sucursal from {0} where AsignadoAUsuario='{1}' )", eFact_UserSucursal, If([GLOBAL].gUsuario.Login, String.Empty).Replace("'", "''"))
                   End If
               End If
               ' Series are limited to the current login only when the user-series table resolves
               ' and holds any row; otherwise every series returned by GetSeriesComprobantes is
               ' used.
               Dim FilterBySeriesAssigned As Boolean = False
               Dim eFact_UserSerie = dao.GetHeaderTableName("eFact_UserSerie")
               If Not String.IsNullOrEmpty(eFact_UserSerie) Then
                   Dim daoSerieUsr As New CLS_UserSerieBAL
                   daoSerieUsr.ConnectionString = ConnectionString
                   Dim list As List(Of CLS_UserSerieInfo) = daoSerieUsr.GetUserSerie("0=0")
                   If list.Count > 0 Then
                       FilterBySeriesAssigned = True
                   End If
               End If
               Dim dao_Serie As New DataLayer.CLS_SerieDAO With {.ConnectionString = ConnectionString}
               If FilterBySeriesAssigned Then
                   ' The condition uses the alias us, so it relies on the query
                   ' GetSeriesComprobantes builds around that alias. The login is quoted the same
                   ' way as in the branch filter.
                   Series = dao_Serie.GetSeriesComprobantes(String.Format("us.AsignadoAUsuario='{0}'", If([GLOBAL].gUsuario.Login, String.Empty).Replace("'", "''")))
               Else
                   Series = dao_Serie.GetSeriesComprobantes()
               End If
               Dim serieDAO As New CoreFoundation.eBook.DataLayer.Dalvatix.CLS_SerieDAL
               ' Any series whose BookId appears in this table is skipped in the loop below.
               Dim DatosPAG As DataTable = serieDAO.GetSeriesPAG()
               s = String.Empty
               For Each serie As CLS_SerieInfo In Series
                   ' A linear scan of SkipSeriesId; a null or empty list skips nothing.
                   If Not SkipSeriesId Is Nothing AndAlso SkipSeriesId.Count > 0 Then
                       Dim found As Boolean = False
                       For Each idSerie As Int32 In SkipSeriesId
                           If serie.Id = idSerie Then
                               found = True
                               Exit For
                           End If
                       Next
                       If found Then Continue For
                   End If
                   ' BookId is formatted into a DataTable.Select expression. For example, BookId 7
                   ' gives "BookId=7", and a single matching row is enough to leave the series
                   ' out.
                   Dim selElectronico() As DataRow = DatosPAG.Select(String.Format("BookId={0}", serie.BookId))
                   If selElectronico.Length > 0 Then
                       Continue For
                   End If
                   MyTableName = dao.GetHeaderTableName(serie.BookId)
                   ' UNION ALL goes only between SELECTs, so the first has none. Duplicate rows
                   ' across tables are kept. Every branch has the same column list because
                   ' CamposExtra and the filter are shared.
                   If Not String.IsNullOrEmpty(s) Then
                       s &= String.Format("{0}UNION ALL{0}", vbNewLine)
                   End If
                   ' Placeholders: {0} table, {1} the flag 1 or 0, {2} the null alternative plus
                   ' the closing parenthesis, {3} the series as a literal column, {4} extra
                   ' columns, {5} branch filter. For example, IsGenerated True and serie "A'B "
                   ' give 'A''B' as Serie and (IsGenerated=1 or IsGenerated is null).
                   CamposDetalles = New String() {MyTableName, IIf(IsGenerated, "1", "0"), "or IsGenerated is null)", ("'" & serie.Serie.Trim.Replace("'", "''")) & "' as Serie", IIf(CamposExtra = "", "", String.Format(",{0}", CamposExtra)), FilterBynSucursal}
                   s &= String.Format("select NUM_DOC,FHA_ALTA,USUARIO,ULTIMOUSR,RFC,RazonSocial,Municipio,Estado,ExpedidoEn,TOT_Importe,IVACalculado,TotalaPagar,NoControl,IsGenerated,CVE_BLOQ as BookId, Moneda,Paridad,Departamento,{3},Observaciones2 as Huesped, Observaciones3 as Habitacion, NodeOrden as Referencia, Observaciones9{4} from {0} where(num_doc>0)and(IsGenerated={1} {2}{5}", CamposDetalles)
               Next
               If String.IsNullOrEmpty(s) Then Return Nothing
               ' All selected series are read in a single round trip.
               Return ExecuteDatatable(s, Nothing, Nothing)
           Catch ex As Exception
               Throw ex
           End Try
       End Function

       ''' <summary>
       ''' Same flow and filters as GetOperacionesTable. The only difference is that FolioNumber as
       ''' Folio is added after Departamento, which shifts the position of every later column.
       ''' </summary>
       Public Function GetOperacionesTableALDEVIA(ByVal IsGenerated As Boolean, Optional ByVal CamposExtra As String = "", Optional SkipSeriesId As List(Of Int32) = Nothing) As DataTable
           Try
               Dim MyTableName As String
               Dim s As String
               Dim CamposDetalles() As String
               Dim Series As List(Of CLS_SerieInfo)
               Dim dao As CLS_MAESTRA
               Dim eFact_UserSucursal As String
               Dim FilterBynSucursal As String
               FilterBynSucursal = String.Empty
               dao = New CLS_MAESTRA
               dao.ConnectionString = Me.ConnectionString
               eFact_UserSucursal = dao.GetHeaderTableName("eFact_UserSucursal")
               If Not String.IsNullOrEmpty(eFact_UserSucursal) Then
                   Dim daoSucursal As New CLS_UserSucursalBAL
                   daoSucursal.ConnectionString = ConnectionString
                   Dim list As List(Of CLS_UserSucursalInfo) = daoSucursal.GetUserSucursal("0=0")
                   If list.Count > 0 Then
                       FilterBynSucursal = String.Format(" and ExpedidoEn in (select sucursal from {0} where AsignadoAUsuario='{1}' )", eFact_UserSucursal, If([GLOBAL].gUsuario.Login, String.Empty).Replace("'", "''"))
                   End If
               End If
               Dim FilterBySeriesAssigned As Boolean = False
               Dim eFact_UserSerie = dao.GetHeaderTableName("eFact_UserSerie")
               If Not String.IsNullOrEmpty(eFact_UserSerie) Then
                   Dim daoSerieUsr As New CLS_UserSerieBAL
                   daoSerieUsr.ConnectionString = ConnectionString
                   Dim list As List(Of CLS_UserSerieInfo) = daoSerieUsr.GetUserSerie("0=0")
                   If list.Count > 0 Then
                       FilterBySeriesAssigned = True
                   End If
               End If
               Dim dao_Serie As New DataLayer.CLS_SerieDAO With {.ConnectionString = ConnectionString}
               If FilterBySeriesAssigned Then
                   Series = dao_Serie.GetSeriesComprobantes(String.Format("us.AsignadoAUsuario='{0}'", If([GLOBAL].gUsuario.Login, String.Empty).Replace("'", "''")))
               Else
                   Series = dao_Serie.GetSeriesComprobantes()
               End If
               Dim serieDAO As New CoreFoundation.eBook.DataLayer.Dalvatix.CLS_SerieDAL
               Dim DatosPAG As DataTable = serieDAO.GetSeriesPAG()
               s = String.Empty
               For Each serie As CLS_SerieInfo In Series
                   If Not SkipSeriesId Is Nothing AndAlso SkipSeriesId.Count > 0 Then
                       Dim found As Boolean = False
                       For Each idSerie As Int32 In SkipSeriesId
                           If serie.Id = idSerie Then
                               found = True
                               Exit For
                           End If
                       Next
                       If found Then Continue For
                   End If
                   Dim selElectronico() As DataRow = DatosPAG.Select(String.Format("BookId={0}", serie.BookId))
                   If selElectronico.Length > 0 Then
                       Continue For
                   End If
                   MyTableName = dao.GetHeaderTableName(serie.BookId)
                   If Not String.IsNullOrEmpty(s) Then
                       s &= String.Format("{0}UNION ALL{0}", vbNewLine)
                   End If
                   CamposDetalles = New String() {MyTableName, IIf(IsGenerated, "1", "0"), "or IsGenerated is null)", ("'" & serie.Serie.Trim.Replace("'", "''")) & "' as Serie", IIf(CamposExtra = "", "", String.Format(",{0}", CamposExtra)), FilterBynSucursal}
                   ' Folio comes before the Serie literal here, so callers that read columns by
                   ' position see a different layout than in GetOperacionesTable.
                   s &= String.Format("select NUM_DOC,FHA_ALTA,USUARIO,ULTIMOUSR,RFC,RazonSocial,Municipio,Estado,ExpedidoEn,TOT_Importe,IVACalculado,TotalaPagar,NoControl,IsGenerated,CVE_BLOQ as BookId, Moneda,Paridad,Departamento, FolioNumber as Folio,{3},Observaciones2 as Huesped, Observaciones3 as Habitacion, NodeOrden as Referencia, Observaciones9{4} from {0} where(num_doc>0)and(IsGenerated={1} {2}{5}", CamposDetalles)
               Next
               If String.IsNullOrEmpty(s) Then Return Nothing
               Return ExecuteDatatable(s, Nothing, Nothing)
           Catch ex As Exception
               Throw ex
           End Try
       End Function

       ''' <summary>
       ''' Returns the BookId of every series from an unfiltered GetSeriesComprobantes call, in the
       ''' order returned and with duplicates kept. No user, skip or PAG filtering applies here.
       ''' </summary>
       Public Function GetSeriesBookId() As List(Of Int32)
           Try
               Dim res As New List(Of Integer)
               Dim dao_Serie As New DataLayer.CLS_SerieDAO With {.ConnectionString = ConnectionString}
               Dim series As List(Of CLS_SerieInfo) = dao_Serie.GetSeriesComprobantes()
               For Each serie As CLS_SerieInfo In series
                   res.Add(serie.BookId)
               Next
               Return res
           Catch ex As Exception
               Throw ex
           End Try
       End Function

	''' <summary>
	''' Looks up the CVE_DOC of the active book (estatus 'A') whose description equals BookName,
	''' through the system connection. It checks the header fields and then the detail fields
	''' against that id, and returns the id. A null BookName is treated as an empty string.
	''' </summary>
	Public Overridable Function CheckFields(ByVal BookName As String) As Integer
		Try
			Dim sql As String
			sql = String.Format("select CVE_DOC from dbCONF_BLOQ where (des_bloq='{0}')and(estatus='A');", If(BookName, String.Empty).Replace("'", "''"))
			' The scalar result is converted to Int32 implicitly, which Option Strict Off at the
			' top of the file permits.
			Dim docID As Int32 = SqlHelper.ExecuteScalar(sql, [GLOBAL].CONFIG.SystemConnectionString)
			' Header fields are checked before details, and both calls receive the same docID.
			CheckFieldsHeader(BookName, docID)
			CheckFieldsDetails(BookName, docID)
			Return docID
		Catch ex As System.Exception
			Throw ex
		End Try
	End Function
End Class
