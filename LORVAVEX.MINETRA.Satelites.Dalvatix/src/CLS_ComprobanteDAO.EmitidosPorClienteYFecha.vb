Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects

Partial Public Class CLS_ComprobanteDAO
    Inherits CLS_BaseDataObject

    Public Function GetComprobantesEmitidosWithOperationTablePE(ByVal FieldOperation As String) As DataTable
        Dim sbSQL As New StringBuilder
        Dim sUnion As String
        Dim dt As DataTable
        Try
            ' CLS_MAESTRA resolves logical book names or ids to physical header table names; it
            ' gets this object's connection string so lookups go to the same database as the
            ' queries built here.
            Dim ds As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            ds.ConnectionString = Me.ConnectionString

            Dim OperationBookId As Integer
            Dim sTablaEnc As String
            Dim dt1 As DataTable
            Dim Total As Integer
            Dim It As Integer


            '*** Validar el UserSucursal
            Dim TableNameUserSucursal As String
            ' Branch filtering turns on only when the user-to-branch table is configured and holds
            ' at least one row for any user; an empty assignment table means no branch filter for
            ' anybody.
            Dim ValidaUserSucursal As Boolean = False

            TableNameUserSucursal = ds.GetHeaderTableName("eFact_UserSucursal")
            If Not String.IsNullOrEmpty(TableNameUserSucursal) Then
                Dim oUserSucursalBAL As New CLS_UserSucursalBAL
                ' The condition "0=0" loads every assignment row; only the count is used.
                Dim lista As List(Of CLS_UserSucursalInfo) = oUserSucursalBAL.GetUserSucursal("0=0")
                If lista.Count > 0 Then
                    ValidaUserSucursal = True
                End If
            End If

            'Validar el UserSerie
            Dim TableNameUserSerie As String
            ' Same rule for series: results are filtered by FolioSeries only if the user-to-series
            ' table exists and is not empty.
            Dim ValidaUserSerie As Boolean = False

            TableNameUserSerie = ds.GetHeaderTableName("eFact_UserSerie")
            If Not String.IsNullOrEmpty(TableNameUserSerie) Then
                Dim oUserSerieBAL As New CLS_UserSerieBAL
                Dim lista As List(Of CLS_UserSerieInfo) = oUserSerieBAL.GetUserSerie("0=0")
                If lista.Count > 0 Then
                    ValidaUserSerie = True
                End If
            End If

            ' Active books (estatus 'A') whose description begins with the prefix; each cve_bloq
            ' feeds one arm of the cursor query and one arm of the final union.
            sbSQL.Append(String.Format("select cve_bloq,des_bloq from dbCONF_BLOQ  where (des_bloq like '{0}%') and estatus = 'A'", m_BookNamePrefix))
            dt = Me.ExecuteDatatable(sbSQL.ToString, Nothing, Nothing)
            sbSQL.Clear()

            sUnion = "UNION"
            Total = dt.Rows.Count
            It = 1

            'agregado para omitir procesar la operacion de la prefactura
            Dim PreFacturaBook As CLS_BookInfo = (New CLS_Book()).GetBook("eFact_SPAG09")
            Dim Where As String = String.Empty
            If PreFacturaBook IsNot Nothing Then
                Where = String.Format(" WHERE OperationBookId <> {0} ", PreFacturaBook.Id)
            End If

            'eFact, obtener el nombre de la tabla de la tabla de operaciones
            Dim sTableNameOperation As String = ds.GetHeaderTableName("eFact_OperType")
            ' Limits pairs to operation types listed in the operation-type table with num_doc
            ' above zero and a cfdtype other than 5.
            Dim ConditionForProgram As String = String.Format("and operationtype in (select num_doc from {0} where cfdtype not in (5) and num_doc > 0)", sTableNameOperation)
            Dim sWithTabla As String = ""
            ' Builds one UNION of distinct unsent (OperationBookId, OperationId) pairs across all
            ' books; a null isSent counts as unsent. The first book starts the text, and each
            ' later book is prefixed with "union" and a line break.
            For Each dr As DataRow In dt.Rows
                'Se obtiene la consulta de todos los comprobantes sin enviar de los diferntes libros CFDi 
                OperationBookId = dr("cve_bloq")
                ' Header table of the current book; this loop and the second loop below both read
                ' from it.
                sTablaEnc = ds.GetHeaderTableName(OperationBookId)

                '*** Validar que muestre unicamente los comprobantes ligados a la sucursal del ususario
                If sWithTabla = "" Then
                    If ValidaUserSucursal Then
                        ' The login goes straight into a literal here, so its single quotes are
                        ' doubled once: a'b becomes a''b.
                        sWithTabla = String.Format(" select OperationBookId, OperationId from {0} where isnull(isSent,0) = 0 and EmisorName in (select sucursal from {1} where AsignadoAUsuario='{2}') {3} group by OperationBookId, OperationId ", sTablaEnc, TableNameUserSucursal, Replace(gUsuario.Login, "'", "''"), ConditionForProgram)
                    Else
                        sWithTabla = String.Format(" select OperationBookId, OperationId from {0} where isnull(isSent,0) = 0 {1} group by OperationBookId, OperationId ", sTablaEnc, ConditionForProgram)
                    End If
                Else
                    If ValidaUserSucursal Then
                        sWithTabla = String.Format(" {0} union {2}select OperationBookId, OperationId from {1} where isnull(isSent,0) = 0 and EmisorName in (select sucursal from {3} where AsignadoAUsuario='{4}') {5} group by OperationBookId, OperationId ", sWithTabla, sTablaEnc, vbCrLf, TableNameUserSucursal, Replace(gUsuario.Login, "'", "''"), ConditionForProgram)
                    Else
                        '*** Se modificó para poner la opción del enter para mejorar la legibilidad del SQl
                        sWithTabla = String.Format(" {0} union {2}select OperationBookId, OperationId from {1} where isnull(isSent,0) = 0 {3} group by OperationBookId, OperationId ", sWithTabla, sTablaEnc, vbCrLf, ConditionForProgram)

                    End If
                End If

            Next

            sbSQL.Append(" declare @OperationBookId int " & vbCrLf)
            sbSQL.Append(" declare @OperationId int " & vbCrLf)
            sbSQL.Append(" declare @sql as nvarchar(max) " & vbCrLf)
            sbSQL.Append(" Set @sql = '' " & vbCrLf)
            sbSQL.Append(" declare @campos as varchar(max) " & vbCrLf)
            sbSQL.Append(" declare @tabla as nvarchar(50) " & vbCrLf)
            ' FieldOperation is placed as-is inside a quoted literal and later spliced into a
            ' SELECT list, so it must be a comma-separated list of columns present in every
            ' operation table the cursor reaches.
            sbSQL.Append(" set @campos = '" & FieldOperation & "' " & vbCrLf)
            ' The cursor walks the pairs gathered above; for each pair it reads the operation
            ' book's tab_enc from dbMAESTRA.
            sbSQL.Append(" declare #Cursor cursor local " & vbCrLf)
            sbSQL.Append(" for " & vbCrLf)
            sbSQL.Append(sWithTabla & vbCrLf)
            sbSQL.Append(" open #Cursor " & vbCrLf)
            sbSQL.Append(" fetch #Cursor " & vbCrLf)
            sbSQL.Append(" into @OperationBookId, @OperationId " & vbCrLf)
            sbSQL.Append(" while @@fetch_status=0 " & vbCrLf)
            sbSQL.Append(" begin " & vbCrLf)
            sbSQL.Append(" " & vbTab & "select @tabla = tab_enc from  dbMAESTRA where cve_bloq = @OperationBookId " & vbCrLf)
            ' The first pair produces SELECT ... INTO, which creates #FE_Operation with columns
            ' from that table and FieldOperation. Every later pair appends an INSERT INTO, so all
            ' operation tables must yield compatible columns. Only rows with IsGenerated = 1 are
            ' copied.
            sbSQL.Append(" " & vbTab & "if @sql = '' " & vbCrLf)
            sbSQL.Append("     begin " & vbCrLf)
            sbSQL.Append(" " & vbTab & vbTab & "set @sql = ' SELECT CVE_BLOQ AS OperationBookId, NUM_DOC AS OperationId, ' + @campos + ' into #FE_Operation " &
                         " from ' + @tabla  + ' WHERE (NUM_DOC = ' + cast(@OperationId as nvarchar(50)) + ') AND (IsGenerated = 1) '" & vbCrLf)
            sbSQL.Append("     End" & vbCrLf)
            sbSQL.Append("   Else begin " & vbCrLf)
            sbSQL.Append("     set @sql = @sql + ' insert into #FE_Operation " &
                         "SELECT CVE_BLOQ AS OperationBookId, NUM_DOC AS OperationId, ' + @campos + ' from ' + @tabla  + ' WHERE (NUM_DOC = ' + cast(@OperationId as nvarchar(50)) + ') AND (IsGenerated = 1) '" & vbCrLf)
            sbSQL.Append(" End" & vbCrLf)
            sbSQL.Append(" fetch #Cursor " & vbCrLf)
            sbSQL.Append(" into @OperationBookId, @OperationId " & vbCrLf)
            sbSQL.Append(" End" & vbCrLf)
            sbSQL.Append(" close #Cursor " & vbCrLf)
            sbSQL.Append(" deallocate #Cursor " & vbCrLf)

            ' Second pass over the same books. Still inside @sql, it appends one select per header
            ' table that keeps unsent rows with num_doc above zero and left-joins #FE_Operation.
            ' Rows without operation data still appear, with null FE_Operation columns. UNION
            ' between arms drops duplicate rows.
            For Each dr As DataRow In dt.Rows
                OperationBookId = dr("cve_bloq")
                sTablaEnc = ds.GetHeaderTableName(OperationBookId)
                If ValidaUserSerie = True Then
                    If It = 1 Then
                        Dim Join As String = " LEFT OUTER JOIN #FE_Operation FE_Operation ON tbl.OperationBookId = FE_Operation.OperationBookId AND tbl.OperationId = FE_Operation.OperationId "
                        ' The login is nested twice here, in the outer batch literal and again in
                        ' the dynamic text, so each quote becomes four. For example, a'b is
                        ' written a''''b, reads a''b inside @sql, and is compared as a'b.
                        sbSQL.Append(
                            String.Format(
                                "set @sql = @sql + ' select tbl.CVE_BLOQ,tbl.NUM_DOC,tbl.USUARIO,tbl.ULTIMOUSR,tbl.Email,tbl.FolioSeries,tbl.FolioNumber, " &
                                "tbl.UUID,tbl.InvoiceDate, tbl.FechaTimbrado,tbl.ReceptorRFC,tbl.ReceptorName,tbl.SubTotal,tbl.Descuento,tbl.IVA,tbl.Total,tbl.isSent, " &
                                "tbl.NoControl,tbl.NoDeOrden,tbl.NoRemision,tbl.isCancelled,tbl.CancelledOn,tbl.isCancelledSAT,tbl.CancelledOnSAT,tbl.IsProgramado,tbl.isPaid,tbl.PaidOn, " &
                                "tbl.CVE_BLOQ as BookId, tbl.OperationBookId, tbl.OperationId, tbl.Moneda, tbl.Paridad, tbl.Departamento,tbl.IsInGuardata,tbl.IsCancelledInGuardata,FE_Operation.* " &
                                " from {0} tbl " &
                                "{1} " &
                                "where (tbl.num_doc>0) and (tbl.isSent<>1 or tbl.isSent is null) and tbl.FolioSeries in (select us.serie from {2} us where us.asignadoausuario=''{3}'')' ",
                                sTablaEnc, Join, TableNameUserSerie, Replace(gUsuario.Login, "'", "''''"))
                        )

                    Else
                        Dim Join As String = " LEFT OUTER JOIN #FE_Operation FE_Operation ON tbl.OperationBookId = FE_Operation.OperationBookId AND tbl.OperationId = FE_Operation.OperationId "
                        sbSQL.Append(
                            String.Format(
                                "{2} set @sql = @sql + '  union  select tbl.CVE_BLOQ,tbl.NUM_DOC,tbl.USUARIO,tbl.ULTIMOUSR,tbl.Email,tbl.FolioSeries,tbl.FolioNumber, " &
                                "tbl.UUID,tbl.InvoiceDate, tbl.FechaTimbrado,tbl.ReceptorRFC,tbl.ReceptorName,tbl.SubTotal,tbl.Descuento,tbl.IVA,tbl.Total,tbl.isSent, " &
                                "tbl.NoControl,tbl.NoDeOrden,tbl.NoRemision,tbl.isCancelled,tbl.CancelledOn,tbl.isCancelledSAT,tbl.CancelledOnSAT,tbl.IsProgramado,tbl.isPaid,tbl.PaidOn, " &
                                "tbl.CVE_BLOQ as BookId, tbl.OperationBookId, tbl.OperationId, tbl.Moneda, tbl.Paridad, tbl.Departamento,tbl.IsInGuardata,tbl.IsCancelledInGuardata,FE_Operation.* " &
                                " from {0} tbl {1} where (tbl.num_doc>0) and (tbl.isSent<>1 or tbl.isSent is null) and tbl.FolioSeries in (select us.serie from {3} us where us.asignadoausuario=''{4}'')  '{2}", sTablaEnc, Join, vbCrLf, TableNameUserSerie, Replace(gUsuario.Login, "'", "''''"))
                        )
                    End If
                Else
                    ' Without the series filter, each arm is the same query minus the FolioSeries
                    ' condition.
                    If It = 1 Then
                        Dim Join As String = " LEFT OUTER JOIN #FE_Operation FE_Operation ON tbl.OperationBookId = FE_Operation.OperationBookId AND tbl.OperationId = FE_Operation.OperationId "
                        sbSQL.Append(
                            String.Format(
                                "set @sql = @sql + ' select tbl.CVE_BLOQ,tbl.NUM_DOC,tbl.USUARIO,tbl.ULTIMOUSR,tbl.Email,tbl.FolioSeries,tbl.FolioNumber, " &
                                "tbl.UUID,tbl.InvoiceDate, tbl.FechaTimbrado,tbl.ReceptorRFC,tbl.ReceptorName,tbl.SubTotal,tbl.Descuento,tbl.IVA,tbl.Total,tbl.isSent, " &
                                "tbl.NoControl,tbl.NoDeOrden,tbl.NoRemision,tbl.isCancelled,tbl.CancelledOn,tbl.isCancelledSAT,tbl.CancelledOnSAT,tbl.IsProgramado,tbl.isPaid,tbl.PaidOn, " &
                                "tbl.CVE_BLOQ as BookId, tbl.OperationBookId, tbl.OperationId, tbl.Moneda, tbl.Paridad, tbl.Departamento,tbl.IsInGuardata,tbl.IsCancelledInGuardata,FE_Operation.* " &
                                " from {0} tbl {1} where (tbl.num_doc>0) and (tbl.isSent<>1 or tbl.isSent is null) ' ", sTablaEnc, Join)
                        )
                    Else
                        Dim Join As String = " LEFT OUTER JOIN #FE_Operation FE_Operation ON tbl.OperationBookId = FE_Operation.OperationBookId AND tbl.OperationId = FE_Operation.OperationId "
                        sbSQL.Append(
                            String.Format(
                                "{2} set @sql = @sql + '  union  select tbl.CVE_BLOQ,tbl.NUM_DOC,tbl.USUARIO,tbl.ULTIMOUSR,tbl.Email,tbl.FolioSeries,tbl.FolioNumber, " &
                                "tbl.UUID,tbl.InvoiceDate, tbl.FechaTimbrado,tbl.ReceptorRFC,tbl.ReceptorName,tbl.SubTotal,tbl.Descuento,tbl.IVA,tbl.Total,tbl.isSent, " &
                                "tbl.NoControl,tbl.NoDeOrden,tbl.NoRemision,tbl.isCancelled,tbl.CancelledOn,tbl.isCancelledSAT,tbl.CancelledOnSAT,tbl.IsProgramado,tbl.isPaid,tbl.PaidOn, " &
                                "tbl.CVE_BLOQ as BookId, tbl.OperationBookId, tbl.OperationId, tbl.Moneda, tbl.Paridad, tbl.Departamento,tbl.IsInGuardata,tbl.IsCancelledInGuardata,FE_Operation.* " &
                                " from {0} tbl {1} where (tbl.num_doc>0) and (tbl.isSent<>1 or tbl.isSent is null)  '{2}", sTablaEnc, Join, vbCrLf)
                        )
                    End If

                End If
                ' It counts books, so only the first arm is emitted without the union keyword.
                It = It + 1
            Next

            ' After the union, the dynamic text selects all of #FE_Operation (minus the
            ' pre-invoice book when Where is set) and then drops the temp table. The joined result
            ' therefore comes first and the raw operation rows second.
            sbSQL.Append(" set @sql = @sql + ' select * from #FE_Operation" + Where + " ' " & vbCrLf)
            sbSQL.Append(" set @sql = @sql + ' Drop Table #FE_Operation '" & vbCrLf)
            ' If the cursor found no pairs, @sql never creates #FE_Operation. The joins then
            ' reference a table that does not exist, exec fails, and the Catch branch supplies the
            ' result.
            sbSQL.Append(" exec(@sql)" & vbCrLf)

            dt = Me.ExecuteDatatable(sbSQL.ToString, Nothing, Nothing)

        Catch ex As Exception
            ' Any failure, whether while building the text or running it, ends up here and is
            ' replaced by the result of GetComprobantesPendientesEnvioTableSS.
            dt = GetComprobantesPendientesEnvioTableSS()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Obtiene la lista de comprobantes emitidos
    ''' </summary>
    Public Function GetComprobantesEmitidosTable(ByVal ClientRFC As String) As DataTable

        ' Unions, over every active book with the prefix, the header rows with num_doc above zero
        ' issued to ClientRFC, newest InvoiceDate first; errors are rethrown to the caller.
        Try
            Dim dt As DataTable
            Dim sSQL As String
            Dim sUnion As String
            Dim st As String
            Dim Total As Integer
            Dim It As Integer
            Dim BookId As Integer

            ' The left join to dbMaestra supplies each book's header table name. A book without a
            ' dbMaestra row gives a null tab_enc, which ToString turns into an empty table name,
            ' and the built query then fails.
            sSQL = String.Format("select b.cve_bloq, b.des_bloq, m.tab_enc from dbCONF_BLOQ b left outer join dbMaestra m on (b.cve_bloq = m.cve_bloq) where (b.des_bloq like '{0}%') and b.estatus = 'A'", m_BookNamePrefix)
            dt = Me.ExecuteDatatable(sSQL, Nothing, Nothing)

            sSQL = ""
            sUnion = "UNION"
            Total = dt.Rows.Count
            It = 1

            For Each dr As DataRow In dt.Rows
                BookId = dr("cve_bloq")
                st = dr("tab_enc").ToString.Trim()
                ' IIf appends UNION only while It is below Total: with three books, the first two
                ' arms end in UNION and the last does not. UNION matches columns by position, so
                ' every header table must have all listed columns. The RFC's quotes are doubled
                ' for the literal.
                sSQL = sSQL & String.Format("select CVE_BLOQ,NUM_DOC,USUARIO,ULTIMOUSR,Email,FolioSeries,FolioNumber, UUID,InvoiceDate, FechaTimbrado,ReceptorRFC,ReceptorName,SubTotal,Descuento,IVA,Total,isSent, NoControl, NoDeOrden, NoRemision, isCancelled,IsProgramado,isPaid,PaidOn, CVE_BLOQ as BookId, OperationBookId, OperationId, Moneda, Paridad, Departamento, OperationType from {0} where (num_doc>0)and(ReceptorRFC='{1}')", st, Replace(ClientRFC, "'", "''")) & IIf(Total > It, String.Format("{0} {1} {0}", vbCrLf, sUnion), "")
                It += 1
            Next

            ' The trailing ORDER BY sorts the whole union, not just the last arm. With no active
            ' books, sSQL holds only this clause, execution raises an error, and that error is
            ' rethrown.
            sSQL = sSQL & vbCrLf & Space(1) & "ORDER BY InvoiceDate DESC"

            Return Me.ExecuteDatatable(sSQL, Nothing, Nothing)

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Obtiene la lista de comprobantes emitidos
    ''' </summary>
    Public Function GetComprobantesEmitidos33Table(ByVal ClientRFC As String, EbookDataBase As String) As DataTable

        ' Unions the client's invoices across active books like GetComprobantesEmitidosTable, but
        ' adds each invoice's balance from accounting entries in EPOLIZA and whether that balance
        ' is settled.
        Try
            Dim _base As String = String.Empty
            ' EPOLIZA is read from EbookDataBase when IdSINFProject is nonzero, and from
            ' CONFIG.DbSystem otherwise.
            If (gGeneralConfig.IdSINFProject <> 0) Then
                _base = EbookDataBase
            Else
                _base = CONFIG.DbSystem
            End If
            Dim dt As DataTable
            Dim sSQL As String
            Dim sUnion As String
            Dim st As String
            Dim Total As Integer
            Dim It As Integer
            Dim BookId As Integer
            Dim _inner As String
            Dim _inner2 As String
            Dim _SUM As String
            Dim _GBY As String

            sSQL = String.Format("select b.cve_bloq, b.des_bloq, m.tab_enc from dbCONF_BLOQ b left outer join dbMaestra m on (b.cve_bloq = m.cve_bloq) where (b.des_bloq like '{0}%') and b.estatus = 'A'", m_BookNamePrefix)
            dt = Me.ExecuteDatatable(sSQL, Nothing, Nothing)

            sSQL = ""
            sUnion = "UNION"
            Total = dt.Rows.Count
            It = 1

            For Each dr As DataRow In dt.Rows
                BookId = dr("cve_bloq")
                st = dr("tab_enc").ToString.Trim()
                ' Matches the invoice's ReceptorRFC to the client catalogue (the eClient header
                ' table) to get the client's accounting account. It then picks EPOLIZA entries for
                ' that account whose NumReferencia equals the invoice FolioNumber.
                _inner = String.Format(" LEFT OUTER JOIN {0} C ON F.ReceptorRFC=C.RFC AND C.NUM_DOC>0 ",
                    New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA().GetHeaderTableName("eClient"))
                _inner2 = String.Format(" LEFT OUTER JOIN [{0}].[DBO].EPOLIZA P ON C.CVECTACONTABLE=P.CVECTACONTABLE AND F.FOLIONUMBER=P.NUMREFERENCIA AND P.NUM_DOC > 0 ",
                    _base)
                ' SALDO is total CARGO minus total CREDITO over the matched entries; LIQUIDADO is
                ' 1 when that difference is zero. Example: charges 1000 and credits 400 give SALDO
                ' 600 and LIQUIDADO 0; charges 1000 and credits 1000 give 0 and 1. With no
                ' matching entries, the left joins yield nulls, ISNULL turns them into 0, and the
                ' invoice reports SALDO 0 and LIQUIDADO 1.
                _SUM = String.Format(" , ISNULL(SUM(ISNULL(P.CARGO, 0)) - SUM(ISNULL(P.CREDITO, 0)), 0) AS SALDO, " & vbCrLf &
                                            "CASE WHEN (ISNULL(SUM(ISNULL(P.CARGO, 0)) - SUM(ISNULL(P.CREDITO, 0)), 0) = 0) THEN CONVERT(bit, 1) ELSE CONVERT(bit, 0) END AS LIQUIDADO ")
                ' GROUP BY repeats every non-aggregated invoice column so the sums fold to one row
                ' per invoice; any column added to the select list must also be added here.
                ' ISNULL(f.UUID,'') is allowed because f.UUID is grouped.
                _GBY = String.Format(" GROUP BY f.CVE_BLOQ,f.NUM_DOC,f.USUARIO,f.ULTIMOUSR,f.Email,f.FolioSeries,f.FolioNumber, f.UUID,f.InvoiceDate, f.FechaTimbrado,f.ReceptorRFC,f.ReceptorName,f.SubTotal,f.Descuento,f.IVA,f.Total,f.isSent, f.NoControl, f.NoDeOrden, f.NoRemision, f.isCancelled,f.IsProgramado,f.isPaid,f.PaidOn, f.CVE_BLOQ, f.OperationBookId, f.OperationId, f.Moneda, f.Paridad, f.Departamento, f.OperationType ")
                sSQL = sSQL & String.Format("select f.CVE_BLOQ,f.NUM_DOC,f.USUARIO,f.ULTIMOUSR,f.Email,f.FolioSeries,f.FolioNumber, ISNULL(f.UUID,'') AS UUID,f.InvoiceDate, f.FechaTimbrado,f.ReceptorRFC,f.ReceptorName,f.SubTotal,f.Descuento,f.IVA,f.Total,f.isSent, f.NoControl, f.NoDeOrden, f.NoRemision, f.isCancelled,f.IsProgramado,f.isPaid,f.PaidOn, f.CVE_BLOQ as BookId, f.OperationBookId, f.OperationId, f.Moneda, f.Paridad, f.Departamento, f.OperationType {4} from {0} f {2} {3} where (f.num_doc>0)and(f.ReceptorRFC='{1}') {5} ",
                                            st,
                                            Replace(ClientRFC, "'", "''"),
                                            _inner,
                                            _inner2,
                                            _SUM,
                                            _GBY) & IIf(Total > It, String.Format("{0} {1} {0}", vbCrLf, sUnion), "")
                It += 1
            Next

            ' The sort applies to the combined union, newest invoices first.
            sSQL = String.Concat(sSQL, vbCrLf, Space(1), "ORDER BY InvoiceDate DESC")

            Return Me.ExecuteDatatable(sSQL, Nothing, Nothing)

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Overload that adds EstatusRelacion and narrows results by operation kind and an optional raw
    ''' SQL condition. Rows come back in ascending InvoiceDate order, unlike the other overload.
    ''' </summary>
    Public Function GetComprobantesEmitidos33Table(ByVal ClientRFC As String, EbookDataBase As String, TipoOperacion As CFDLib.TipoOperacion, Optional Filtro As String = "") As DataTable

        Try
            Dim _base As String = String.Empty
            If (gGeneralConfig.IdSINFProject <> 0) Then
                _base = EbookDataBase
            Else
                _base = CONFIG.DbSystem
            End If
            Dim dt As DataTable
            Dim sSQL As String
            Dim sUnion As String
            Dim st As String
            Dim Total As Integer
            Dim It As Integer
            Dim BookId As Integer
            Dim _inner As String
            Dim _inner2 As String
            Dim _SUM As String
            Dim _GBY As String
            Dim _whr As String = ""

            sSQL = String.Format("select b.cve_bloq, b.des_bloq, m.tab_enc from dbCONF_BLOQ b left outer join dbMaestra m on (b.cve_bloq = m.cve_bloq) where (b.des_bloq like '{0}%') and b.estatus = 'A'", m_BookNamePrefix)
            dt = Me.ExecuteDatatable(sSQL, Nothing, Nothing)

            sSQL = ""
            sUnion = "UNION"
            Total = dt.Rows.Count
            It = 1

            If Not IsNothing(TipoOperacion) Then
                ' Keeps invoices whose OperationType appears in the operation-type table with the
                ' given TipoOperacion, compared by its integer value.
                _whr = String.Format(" and OperationType in (select num_doc from {0} where TipoOperacion = {1})", _
                    New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA().GetHeaderTableName("eFact_OperType"), _
                    CInt(TipoOperacion))
            End If

            If Not String.IsNullOrEmpty(Filtro) Then
                ' Filtro goes after the operation-type condition, so with both set _whr reads "
                ' and OperationType in (...) and <Filtro>". It is inserted verbatim and must be a
                ' valid predicate for every header table; the aliases f, C and P are in scope.
                ' Because it sits in WHERE, it filters invoice and entry rows before grouping, not
                ' the totals.
                _whr = String.Format("{1} and {0}", Filtro, _whr)
            End If

            For Each dr As DataRow In dt.Rows
                BookId = dr("cve_bloq")
                st = dr("tab_enc").ToString.Trim()
                _inner = String.Format(" LEFT OUTER JOIN {0} C ON F.ReceptorRFC=C.RFC AND C.NUM_DOC>0 ",
                    New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA().GetHeaderTableName("eClient"))
                _inner2 = String.Format(" LEFT OUTER JOIN [{0}].[DBO].EPOLIZA P ON C.CVECTACONTABLE=P.CVECTACONTABLE AND F.FOLIONUMBER=P.NUMREFERENCIA AND P.NUM_DOC > 0 ",
                    _base)
                _SUM = String.Format(" , ISNULL(SUM(ISNULL(P.CARGO, 0)) - SUM(ISNULL(P.CREDITO, 0)), 0) AS SALDO, " &
                                            "CASE WHEN (ISNULL(SUM(ISNULL(P.CARGO, 0)) - SUM(ISNULL(P.CREDITO, 0)), 0) = 0) THEN CONVERT(bit, 1) ELSE CONVERT(bit, 0) END AS LIQUIDADO ")
                _GBY = String.Format(" GROUP BY f.CVE_BLOQ,f.NUM_DOC,f.USUARIO,f.ULTIMOUSR,f.Email,f.FolioSeries,f.FolioNumber, f.UUID,f.InvoiceDate, f.FechaTimbrado,f.ReceptorRFC,f.ReceptorName,f.SubTotal,f.Descuento,f.IVA,f.Total,f.isSent, f.NoControl, f.NoDeOrden, f.NoRemision, f.isCancelled,f.IsProgramado,f.isPaid,f.PaidOn, f.CVE_BLOQ, f.OperationBookId, f.OperationId, f.Moneda, f.Paridad, f.Departamento, f.OperationType, f.EstatusRelacion ")
                ' Placeholder {6} (_whr) follows the fixed WHERE conditions and precedes {5} (the
                ' GROUP BY), so the extra filters become part of the WHERE clause.
                sSQL = sSQL & String.Format("select f.CVE_BLOQ,f.NUM_DOC,f.USUARIO,f.ULTIMOUSR,f.Email,f.FolioSeries,f.FolioNumber, ISNULL(f.UUID,'') AS UUID,f.InvoiceDate, f.FechaTimbrado,f.ReceptorRFC,f.ReceptorName,f.SubTotal,f.Descuento,f.IVA,f.Total,f.isSent, f.NoControl, f.NoDeOrden, f.NoRemision, f.isCancelled,f.IsProgramado,f.isPaid,f.PaidOn, f.CVE_BLOQ as BookId, f.OperationBookId, f.OperationId, f.Moneda, f.Paridad, f.Departamento, f.OperationType, f.EstatusRelacion  {4} from {0} f {2} {3} where (f.num_doc>0)and(f.ReceptorRFC='{1}') {6} {5} ",
                                            st,
                                            Replace(ClientRFC, "'", "''"),
                                            _inner,
                                            _inner2,
                                            _SUM,
                                            _GBY,
                                            _whr) & IIf(Total > It, String.Format("{0} {1} {0}", vbCrLf, sUnion), "")
                It += 1
            Next

            ' Ascending order here, unlike the other listings in this class.
            sSQL = String.Concat(sSQL, vbCrLf, Space(1), "ORDER BY InvoiceDate")

            Return Me.ExecuteDatatable(sSQL, Nothing, Nothing)

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Obtiene la lista de comprobantes emitidos
    ''' </summary>
    Public Function GetComprobantesEmitidosByFecha(ByVal Fecha As Date) As DataTable

        ' Unions, across active books, the invoices whose InvoiceDate falls on the calendar day of
        ' Fecha, newest first; errors are rethrown.
        Try
            Dim dt As DataTable
            Dim sSQL As String
            Dim sUnion As String
            Dim st As String
            Dim Total As Integer
            Dim It As Integer
            Dim BookId As Integer
            Dim vFecha1 As Date
            Dim vFecha2 As Date
            Dim strFecha1 As String
            Dim strFecha2 As String

            sSQL = String.Format("select b.cve_bloq, b.des_bloq, m.tab_enc from dbCONF_BLOQ b left outer join dbMaestra m on (b.cve_bloq = m.cve_bloq) where (b.des_bloq like '{0}%') and b.estatus = 'A'", m_BookNamePrefix)
            dt = Me.ExecuteDatatable(sSQL, Nothing, Nothing)

            sSQL = ""
            sUnion = "UNION"
            Total = dt.Rows.Count
            It = 1

            ' Subtracting the hour, minute, second and millisecond parts moves Fecha to midnight
            ' of the same day. Adding 23:59:59.999 then gives the last millisecond, so the between
            ' range covers the whole day inclusively. Example: 14:30:15.250 yields 00:00:00.0 and
            ' 23:59:59.999 of that day.
            vFecha1 = Fecha.AddHours(-1 * Fecha.Hour)
            vFecha1 = vFecha1.AddMinutes(-1 * vFecha1.Minute)
            vFecha1 = vFecha1.AddSeconds(-1 * vFecha1.Second)
            vFecha1 = vFecha1.AddMilliseconds(-1 * vFecha1.Millisecond)
            vFecha2 = vFecha1.AddHours(23)
            vFecha2 = vFecha2.AddMinutes(59)
            vFecha2 = vFecha2.AddSeconds(59)
            vFecha2 = vFecha2.AddMilliseconds(999)

            ' Parts are joined without zero padding, so midnight is written "0:0:0.0" and a
            ' single-digit month or day appears as one digit. The server parses this text as a
            ' literal in the query.
            strFecha1 = vFecha1.Year.ToString & "-" & vFecha1.Month.ToString & "-" & vFecha1.Day.ToString & " " & vFecha1.Hour.ToString & ":" & vFecha1.Minute.ToString & ":" & vFecha1.Second.ToString & "." & vFecha1.Millisecond.ToString
            strFecha2 = vFecha2.Year.ToString & "-" & vFecha2.Month.ToString & "-" & vFecha2.Day.ToString & " " & vFecha2.Hour.ToString & ":" & vFecha2.Minute.ToString & ":" & vFecha2.Second.ToString & "." & vFecha2.Millisecond.ToString


            For Each dr As DataRow In dt.Rows
                BookId = dr("cve_bloq")
                st = dr("tab_enc").ToString.Trim()
                ' This select list has no IsProgramado or PaidOn, and CVE_BLOQ appears only as
                ' BookId, unlike the by-client queries.
                sSQL = sSQL & String.Format("select NUM_DOC,USUARIO,ULTIMOUSR,Email,FolioSeries,FolioNumber, UUID,InvoiceDate, FechaTimbrado,ReceptorRFC,ReceptorName,SubTotal,Descuento,IVA,Total,isSent, NoControl, NoDeOrden, NoRemision, isCancelled,isPaid, CVE_BLOQ as BookId, OperationBookId, OperationId, Moneda, Paridad, Departamento from {0} where (num_doc>0) and (InvoiceDate between '{1}' and '{2}')", st, strFecha1, strFecha2) & IIf(Total > It, String.Format("{0} {1} {0}", vbCrLf, sUnion), "")
                It += 1
            Next

            sSQL = String.Concat(sSQL, vbCrLf, Space(1), "ORDER BY InvoiceDate DESC")

            Return Me.ExecuteDatatable(sSQL, Nothing, Nothing)

        Catch ex As Exception
            Throw ex
        End Try

    End Function


    ''' <summary>
    ''' Obtiene la lista de comprobantes emitidos que coinciden con la clave del cliente proporcionado
    ''' </summary>
    Public Function GetComprobantesEmitidosTable_ByClaveCliente(ByVal ClaveCliente As String) As DataTable

        ' Unions, over every active book, the invoices whose ClaveCliente equals the given key,
        ' newest first; the key's quotes are doubled before embedding.
        Try
            Dim dt As DataTable
            Dim sSQL As String
            Dim sUnion As String
            Dim st As String
            Dim Total As Integer
            Dim It As Integer
            Dim BookId As Integer

            sSQL = String.Format("select b.cve_bloq, b.des_bloq, m.tab_enc from dbCONF_BLOQ b left outer join dbMaestra m on (b.cve_bloq = m.cve_bloq) where (b.des_bloq like '{0}%') and b.estatus = 'A'", m_BookNamePrefix)
            dt = Me.ExecuteDatatable(sSQL, Nothing, Nothing)

            sSQL = ""
            sUnion = "UNION"
            Total = dt.Rows.Count
            It = 1

            For Each dr As DataRow In dt.Rows
                BookId = dr("cve_bloq")
                st = dr("tab_enc").ToString.Trim()
                ' Every header table needs a ClaveCliente column, since it is both filtered and
                ' returned, and all arms must list the same columns in the same order for the
                ' UNION.
                sSQL = sSQL & String.Format("select CVE_BLOQ,NUM_DOC,USUARIO,ULTIMOUSR,Email,FolioSeries,FolioNumber, UUID,InvoiceDate, FechaTimbrado,ReceptorRFC,ReceptorName,SubTotal,Descuento,IVA,Total,isSent, NoControl, NoDeOrden, NoRemision, isCancelled,IsProgramado,isPaid,PaidOn, CVE_BLOQ as BookId, OperationBookId, OperationId, Moneda, Paridad, ClaveCliente, Departamento FROM {0} WHERE (num_doc>0) AND (ClaveCliente='{1}')", st, Replace(ClaveCliente, "'", "''")) & IIf(Total > It, String.Format("{0} {1} {0}", vbCrLf, sUnion), "")
                It += 1
            Next

            sSQL = String.Concat(sSQL, vbCrLf, Space(1), "ORDER BY InvoiceDate DESC")

            Return Me.ExecuteDatatable(sSQL, Nothing, Nothing)

        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Class
