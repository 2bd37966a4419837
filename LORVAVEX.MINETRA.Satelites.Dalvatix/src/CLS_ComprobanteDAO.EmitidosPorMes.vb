Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports Minetra.Core.Entidades
Imports System.Xml.Serialization
Imports LORVAVEX.MinetraLogic
Imports LORVAVEX.CFDv33.Complementos.ImpuestosLocales
Imports LORVAVEX.CFDv33.Timbre
Imports LORVAVEX.CFDv33.Comprobante
Imports LORVAVEX.CFDv33.Complementos.INEEcuentaContable
Imports LORVAVEX.CFDv33.Complementos
Imports LORVAVEX.CFDv33
Imports LORVAVEX.CFDv33.Complementos.ComercioExterior
Imports LORVAVEX.CFDv33.Complementos.Nomina12
Imports LORVAVEX.CFDv33.Complementos.Donatarias
Imports LORVAVEX.CFDv33.Complementos.ConsumoCombustible
Imports LORVAVEX.CFDv33.Complementos.ValesDeDespensa
Imports DevExpress.XtraReports.UI
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.PDFGEN
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects
Imports ClosedXML.Excel
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess


Partial Public Class CLS_ComprobanteDAO
    Inherits CLS_BaseDataObject

    Public Const m_BookNamePrefix As String = "eFact_Cfds"

    ''' <summary>
    ''' Returns the month's issued invoices, each with the balance of its account entries. It finds
    ''' the invoice books for the month and checks them for any OperationBookId. It then sends one
    ''' batch: a cursor fills #FE_Operation from every operation book those invoices reference, and
    ''' per-book selects join the invoices to that table, to the client table and to the poliza
    ''' table in database BaseDatos. When the check finds no OperationBookId it returns Nothing, not
    ''' an empty table.
    ''' </summary>
    Public Function GetComprobantesEmitidosTable33(ByVal Anio As Integer,
                                                   ByVal Mes As Integer,
                                                   BaseDatos As String) As DataTable

        Dim strSql As String
        Dim strCriterio As String
        Dim intIndice, intCount As Integer

        Dim dt As DataTable

        Try
            Dim eBOOK = New CLS_MAESTRA()
            ' The connection string is set before any GetHeaderTableName lookup below.
            eBOOK.ConnectionString = ConnectionString

            Dim tbPoliza As String
            Dim MaeTable As String

            ' ePoliza supplies the cargo and credito entries summed into Saldo. eClient supplies
            ' the client rows that link an invoice's ReceptorRFC to a cvectacontable.
            tbPoliza = eBOOK.GetHeaderTableName("ePoliza")
            MaeTable = eBOOK.GetHeaderTableName("eClient")


            Dim serieBAL As CLS_SerieBAL = New CLS_SerieBAL
            Dim SerieQuery As String = serieBAL.GetSeriesNotasCreditoQueryPart()
            ' This criterion ends up inside the T-SQL literal assigned to @sql, so every quote is
            ' written four times: '''' becomes '' in @sql and then an empty string when exec runs
            ' it. A poliza entry matches when SerieReferencia is null or equals the invoice
            ' series. A null FolioSeries fails the <>'' test and is compared as ''. The
            ' credit-note series part from CLS_SerieBAL is placed inside the same parentheses.
            Dim CriterioSerieV3 As String = String.Format("and ((ep.SerieReferencia is null) or (ep.SerieReferencia=case when tbl.folioseries<>'''' then  tbl.folioseries else '''' end) {0} )", SerieQuery)

            '-----SUCURSALES
            Dim TableUserSucursalName As String
            Dim CriterioUserSucursal As String = String.Empty


            TableUserSucursalName = eBOOK.GetHeaderTableName("eFact_UserSucursal")

            Dim TableUserSerieName As String


            TableUserSerieName = eBOOK.GetHeaderTableName("eFact_UserSerie")
            ' The series restriction applies only when the eFact_UserSerie book exists and
            ' GetUserSerie returns at least one assignment; otherwise no series filter is added.
            If Not String.IsNullOrEmpty(TableUserSerieName) Then
                Dim userSerieBAL As CLS_UserSerieBAL = New CLS_UserSerieBAL
                Dim seriesAsignadas As List(Of CLS_UserSerieInfo) = userSerieBAL.GetUserSerie("0=0")
                If seriesAsignadas.Count > 0 Then
                    ' Limits the results to series assigned to the current login. The text is
                    ' spliced into the @sql literal, so ''{1}'' becomes '{1}' in the executed SQL.
                    ' Each quote in the login is quadrupled to pass both quoting levels: O'Neil is
                    ' written O''''Neil here and matches as O'Neil.
                    CriterioUserSucursal = String.Format(" and tbl.FolioSeries in (select us.serie from {0} us where us.asignadoausuario=''{1}'')", TableUserSerieName, Replace([GLOBAL].gUsuario.Login, "'", "''''"))

                End If
            End If
            '---------------


            strSql = String.Format("where (des_bloq='{0}')or(des_bloq='{1}')",
                                   m_BookNamePrefix,
                                   m_BookNamePrefix & Format(Anio, "0#") & Format(Mes, "0#"))


            ' Selects the base invoice book and the month's book from dbCONF_BLOQ. Format with
            ' "0#" pads the month to two digits, so Anio 2024 and Mes 3 match des_bloq
            ' 'eFact_Cfds' or 'eFact_Cfds202403'.
            strSql = String.Format("select cve_bloq,des_bloq from dbCONF_BLOQ {0}", strSql)
            dt = Me.ExecuteDatatable(strSql, Nothing, Nothing)

            strSql = ""
            intCount = dt.Rows.Count
            intIndice = 1

            Dim cfdTabla As String
            ' Table of the base book, compared below against each found book's table.
            cfdTabla = eBOOK.GetHeaderTableName(m_BookNamePrefix)
            Dim operationBookId As String = String.Empty
            Dim operationquery As String = String.Empty
            ' Builds two queries over the found books. operationBookId is a UNION of each book's
            ' distinct non-null OperationBookId and later feeds the cursor. operationquery is run
            ' only to learn whether any such row exists.
            For Each dr As DataRow In dt.Rows
                strCriterio = eBOOK.GetHeaderTableName(CInt(dr("cve_bloq")))
                If String.IsNullOrEmpty(operationBookId) Then
                    operationBookId = String.Format(" select OperationBookId from {0} where operationbookid is not null group by OperationBookId ", strCriterio)
                    operationquery = String.Format(" select top 1 OperationBookId from {0} where operationbookid is not null", strCriterio)
                Else
                    ' This must run before operationBookId is extended on the next line. As
                    ' written, it unions the ids already accumulated from earlier books with one
                    ' row from the current book.
                    operationquery = String.Format(" {0} union select top 1 OperationBookId from {1} where operationbookid is not null ", operationBookId, strCriterio)
                    operationBookId = String.Format(" {0} union select OperationBookId from {1} where operationbookid is not null group by OperationBookId ", operationBookId, strCriterio)
                End If
            Next

            ' If dbCONF_BLOQ returned no book, operationquery stays empty, this check is skipped
            ' and the batch is still built.
            If Not String.IsNullOrEmpty(operationquery) Then
                Dim dt1 As DataTable = SqlHelper.ExecuteDatatable(operationquery, ConnectionString)
                If dt1 Is Nothing OrElse dt1.Rows.Count <= 0 Then
                    ' Callers receive Nothing here and must test for it before using the table.
                    Return Nothing
                End If
            End If

            'Create Temporary ORDENES Table
            strSql = "declare @OperationBookId int "
            ' Everything that reads #FE_Operation is appended to @sql and run by a single exec. A
            ' temp table created inside exec is dropped when that exec ends, so its fill, the
            ' selects and the drop must share the same string.
            strSql &= " declare @sql as nvarchar(max) "
            strSql &= " Set @sql = '' "
            strSql &= " declare @campos as varchar(max) "
            strSql &= " declare @camposS as varchar(max) "
            strSql &= " declare @tabla as nvarchar(50) "
            ' These are the operation columns copied into #FE_Operation; a null cxcFolioPolizaCanc
            ' is stored as 0.
            strSql &= " set @campos = 'cxcFolioPoliza as cxcFolioPoliza, IsNull(cxcFolioPolizaCanc, 0) as cxcFolioPolizaCanc'"

            ' The same columns, qualified by FE_Operation, are appended to the GROUP BY, because
            ' FE_Operation.* is in the grouped select list.
            strSql &= " set @camposS = ',FE_Operation.cxcFolioPoliza, FE_Operation.cxcFolioPolizaCanc' "


            ' The cursor walks the distinct OperationBookIds and reads each book's table from
            ' dbMAESTRA.tab_enc. For the first book it adds a SELECT INTO that creates
            ' #FE_Operation; for each later book it adds an INSERT. Only rows with NUM_DOC > 0,
            ' IsGenerated = 1 and an InvoiceDate in Mes and Anio are copied. Mes and Anio are
            ' integers written straight into the text.
            strSql &= " declare #Cursor cursor local " & _
                                        " for " & operationBookId & " open #" & "Cursor " & _
                                        " fetch #Cursor " & _
                                      " into @OperationBookId " & _
                                      " while @@fetch_status=0 " & _
                                                " begin " & _
                                                " " & vbTab & "select @tabla = tab_enc from  dbMAESTRA where cve_bloq = @OperationBookId " & _
                                                " " & vbTab & "if @sql = ''" &
                                                    "      begin " &
                                                    " " & vbTab & vbTab & "set @sql = ' SELECT CVE_BLOQ AS OperationBookId, NUM_DOC AS OperationId, ' + @campos + ',FolioNumber into #FE_Operation  from ' + @tabla " &
                                                    " + ' WHERE (NUM_DOC > 0) AND (IsGenerated = 1) and month(InvoiceDate) = " & Mes & " and year(InvoiceDate) = " & Anio & "' " &
                                                    "    End  " &
                                                    " Else" &
                                                    " begin" &
                                                    "      set @sql =  @sql + ' insert into #FE_Operation SELECT CVE_BLOQ AS OperationBookId, NUM_DOC AS OperationId, ' + @campos + ',FolioNumber from ' + @tabla " &
                                                    " + ' WHERE (NUM_DOC > 0) AND (IsGenerated = 1) and month(InvoiceDate) =  " & Mes & " and year(InvoiceDate) = " & Anio & "'" &
                                                    " End" &
                                      " fetch #Cursor " & _
                                      " into @OperationBookId " & _
                                      " End" &
                                      " close #Cursor " &
                                      " deallocate #Cursor" & " "
            Dim joinString As String = " LEFT OUTER JOIN #FE_Operation FE_Operation ON tbl.OperationBookId = FE_Operation.OperationBookId AND tbl.OperationId = FE_Operation.OperationId "
            ' A book adds a select only when its table name differs, ignoring case, from the base
            ' book's table. The base table itself contributes no select.
            For Each dr As DataRow In dt.Rows
                strCriterio = eBOOK.GetHeaderTableName(CInt(dr("cve_bloq")))
                If String.Compare(strCriterio, cfdTabla, True) <> 0 Then
                    If strCriterio = cfdTabla Then
                        strSql &= String.Format("set @sql = @sql + ' select tbl.CVE_BLOQ,tbl.NUM_DOC,tbl.USUARIO,tbl.ULTIMOUSR,tbl.Email,tbl.Email,isnull(tbl.FolioSeries,'''') as FolioSeries,tbl.FolioNumber, ISNULL (tbl.UUID,'''') AS UUID,tbl.InvoiceDate, tbl.FechaTimbrado,tbl.ReceptorRFC,tbl.ReceptorName,tbl.SubTotal,tbl.Descuento,tbl.IVA,tbl.Total,tbl.isSent,tbl.NoControl,tbl.NoDeOrden,tbl.NoRemision,tbl.isCancelled,tbl.CancelledOn,tbl.EstatusCancelacion,tbl.isCancelledSAT,tbl.CancelledOnSAT,tbl.IsProgramado,tbl.isPaid,tbl.PaidOn, tbl.CVE_BLOQ as BookId, tbl.OperationBookId, tbl.OperationId, tbl.Moneda, tbl.Paridad, tbl.Departamento,tbl.IsInGuardata, tbl.IsCancelledInGuardata,FE_Operation.*,0 as Saldo,cast ((0)as bit) as Liquidado from {0} tbl {1} where (tbl.num_doc>0) and tbl.UUID is not null {2} ' ", strCriterio, joinString, CriterioUserSucursal)
                    Else
                        ' The client is the eClient row with the invoice's RFC. If IDCliente is
                        ' null or 0, the row with the highest cvectacontable among num_doc > 0 is
                        ' used; otherwise the row whose num_doc equals IDCliente. Saldo is that
                        ' client's summed cargo minus credito on entries whose numreferencia
                        ' equals FolioNumber. For example, cargo 1000 and credito 400 give Saldo
                        ' 600 and Liquidado 0; with no entries Saldo is 0 and Liquidado 1.
                        ' BaseDatos is bracketed with ] doubled and ' doubled. The INNER JOIN
                        ' keeps only invoices whose operation reached #FE_Operation.
                        strSql &= String.Format("set @sql = @sql + ' select tbl.CVE_BLOQ,tbl.NUM_DOC,tbl.USUARIO,tbl.ULTIMOUSR,tbl.Email,tbl.Email,isnull(tbl.FolioSeries,'''') as FolioSeries,tbl.FolioNumber, ISNULL( tbl.UUID,'''') AS UUID,tbl.InvoiceDate, tbl.FechaTimbrado,tbl.ReceptorRFC,tbl.ReceptorName,tbl.SubTotal,tbl.Descuento,tbl.IVA,tbl.Total,tbl.isSent, tbl.NoControl,tbl.NoDeOrden,tbl.NoRemision,tbl.isCancelled,tbl.CancelledOn,tbl.EstatusCancelacion,tbl.isCancelledSAT,tbl.CancelledOnSAT,tbl.IsProgramado,tbl.isPaid,tbl.PaidOn, tbl.CVE_BLOQ as BookId, tbl.OperationBookId, tbl.OperationId, tbl.Moneda, tbl.Paridad,tbl.Departamento,tbl.IsInGuardata,tbl.IsCancelledInGuardata,FE_Operation.*,isnull(sum(isnull(Ep.cargo, 0)) - sum(isnull(Ep.credito, 0)), 0) as Saldo,cast((case when isnull(sum(isnull(Ep.cargo, 0)) - sum(isnull(Ep.credito, 0)), 0)=0 then 1 else 0 end) as bit) as Liquidado from {0} tbl " &
                                    " left outer join {1} cli on tbl.ReceptorRFC=cli.RFC and cli.num_doc in ( case when isnull(tbl.IDCliente,0)=0 then (select top 1 c.num_doc from {1} c where c.rfc = tbl.receptorrfc and c.num_doc > 0 order by c.cvectacontable desc) " & vbCrLf &
                                    "                                            else (select top 1 c.num_doc from {1} c where c.rfc = tbl.receptorrfc and c.num_doc > 0 and c.num_doc=tbl.IDCliente order by c.cvectacontable desc) end )                                             " & vbCrLf &
                                    "                                            LEFT OUTER JOIN [" & Replace(Replace(BaseDatos, "]", "]]"), "'", "''") & "].[dbo].{2} Ep ON cli.cvectacontable=ep.cvectacontable and  tbl.FolioNumber=convert(nvarchar(50),ep.numreferencia) and  ep.num_doc > 0 " & CriterioSerieV3 & "INNER JOIN #FE_Operation FE_Operation ON tbl.OperationBookId = FE_Operation.OperationBookId AND (tbl.OperationId = FE_Operation.OperationId) where (tbl.num_doc>0) {3} group by  tbl.CVE_BLOQ,tbl.NUM_DOC,tbl.USUARIO,tbl.ULTIMOUSR,tbl.Email,tbl.FolioSeries,tbl.FolioNumber, tbl.UUID,tbl.InvoiceDate, tbl.FechaTimbrado,tbl.ReceptorRFC,tbl.ReceptorName,tbl.SubTotal,tbl.Descuento,tbl.IVA,tbl.Total,tbl.isSent, tbl.NoControl,tbl.NoDeOrden,tbl.NoRemision,tbl.isCancelled,tbl.CancelledOn,tbl.EstatusCancelacion,tbl.isCancelledSAT,tbl.CancelledOnSAT,tbl.IsProgramado,tbl.isPaid,tbl.PaidOn, tbl.CVE_BLOQ, tbl.OperationBookId, tbl.OperationId, tbl.Moneda, tbl.Paridad,tbl.Departamento,tbl.IsInGuardata,tbl.IsCancelledInGuardata,FE_Operation.OperationBookId,FE_Operation.OperationId'+@CamposS + ' ,FE_Operation.FolioNumber'", strCriterio, MaeTable, tbPoliza, CriterioUserSucursal)
                    End If
                    intIndice += 1
                End If
            Next
            ' The drop belongs to @sql so that it runs in the exec scope that created the table.
            strSql &= " set @sql = @sql + ' Drop Table #FE_Operation' "
            strSql &= " exec(@sql)"
            Return Me.ExecuteDatatable(strSql, Nothing, Nothing)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the month's invoices from the base and monthly books as a plain UNION ALL, without
    ''' operation columns or balances. Each book's rows are filtered by the year and month of
    ''' InvoiceDate.
    ''' </summary>
    Public Function GetComprobantesEmitidosTable(ByVal Anio As Integer,
                                                    ByVal Mes As Integer) As DataTable

        Dim strSql As String
        Dim strCriterio As String
        Dim intIndice, intCount As Integer

        Dim dt As DataTable

        Try
            Dim eBOOK = New CLS_MAESTRA()
            eBOOK.ConnectionString = ConnectionString

            Dim TableUserSerieName As String
            Dim CriterioUserSerieName As String

            CriterioUserSerieName = String.Empty


            TableUserSerieName = eBOOK.GetHeaderTableName("eFact_UserSerie")
            If Not String.IsNullOrEmpty(TableUserSerieName) Then
                Dim userSerieBAL As CLS_UserSerieBAL = New CLS_UserSerieBAL
                Dim seriesAsignadas As List(Of CLS_UserSerieInfo) = userSerieBAL.GetUserSerie("0=0")
                If seriesAsignadas.Count > 0 Then
                    ' This SQL runs directly rather than inside a dynamic @sql string, so a single
                    ' level of quoting is enough: O'Neil becomes O''Neil. FolioSeries is
                    ' unqualified because each select reads a single table.
                    CriterioUserSerieName = String.Format(" and FolioSeries in (select us.serie from {0} us where us.asignadoausuario='{1}') ", TableUserSerieName, Replace([GLOBAL].gUsuario.Login, "'", "''"))

                End If
            End If

            strSql = String.Format("where (des_bloq='{0}')or(des_bloq='{1}')",
                                   m_BookNamePrefix,
                                   m_BookNamePrefix & Format(Anio, "0#") & Format(Mes, "0#"))


            ' The same month filter on dbCONF_BLOQ as GetComprobantesEmitidosTable33: the base
            ' book plus eFact_Cfds followed by the four-digit year and two-digit month.
            strSql = String.Format("select cve_bloq,des_bloq from dbCONF_BLOQ {0}", strSql)
            dt = Me.ExecuteDatatable(strSql, Nothing, Nothing)

            strSql = ""
            intCount = dt.Rows.Count
            intIndice = 1

            Dim cfdTabla As String
            cfdTabla = eBOOK.GetHeaderTableName(m_BookNamePrefix)

            For Each dr As DataRow In dt.Rows
                strCriterio = eBOOK.GetHeaderTableName(CInt(dr("cve_bloq")))
                ' One select per book. The unqualified Email and UUID columns come from that
                ' book's table; a null UUID is returned as an empty string.
                strSql &= String.Format("select CVE_BLOQ,NUM_DOC,USUARIO,ULTIMOUSR,Email,FolioSeries,FolioNumber, isnull (UUID,'') as UUID,InvoiceDate, FechaTimbrado,ReceptorRFC,ReceptorName,SubTotal,Descuento,IVA,Total,isSent, NoControl,NoDeOrden,NoRemision,isCancelled,CancelledOn,isCancelledSAT,CancelledOnSAT,IsProgramado,isPaid,PaidOn, CVE_BLOQ as BookId, OperationBookId, OperationId, Moneda, Paridad, Departamento,IsInGuardata,IsCancelledInGuardata from {0} where (num_doc>0)and(year(InvoiceDate)={1} and month(InvoiceDate)={2}) {3}", strCriterio, Anio.ToString, Mes.ToString, CriterioUserSerieName)
                ' Adds UNION ALL after every select except the last. With two books, intIndice 1
                ' is less than 2, so it is appended; at intIndice 2 it is not. With no books,
                ' strSql stays empty.
                strSql &= IIf(intCount > intIndice, String.Format("{0} UNION ALL {0}", vbCrLf), String.Empty)
                intIndice += 1
            Next

            Return Me.ExecuteDatatable(strSql, Nothing, Nothing)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GetComprobantesEmitidosWithOperationTable(ByVal Anio As Integer,
                                                            ByVal Mes As Integer,
                                                            FieldOperation As String) As DataTable

        Dim strSql As String
        Dim strCriterio As String
        Dim intIndice, intCount As Integer

        Dim dt As DataTable

        Try
            Dim eBOOK = New CLS_MAESTRA()
            eBOOK.ConnectionString = ConnectionString

            '-----SUCURSALES
            Dim TableUserSucursalName As String
            Dim CriterioUserSucursal As String = String.Empty


            TableUserSucursalName = eBOOK.GetHeaderTableName("eFact_UserSucursal")

            ' Sucursal filtering applies only when eFact_UserSucursal exists and GetUserSucursal
            ' returns at least one assignment.
            If Not String.IsNullOrEmpty(TableUserSucursalName) Then
                Dim userSucursalBAL As CLS_UserSucursalBAL = New CLS_UserSucursalBAL
                Dim sucursalesAsignadas As List(Of CLS_UserSucursalInfo) = userSucursalBAL.GetUserSucursal("0=0")
                If sucursalesAsignadas.Count > 0 Then

                    ' ExpedidoEn must be a sucursal assigned to the login. This criterion is
                    ' appended to the cursor's WHERE on the operation tables, so it limits the
                    ' operation rows and, through the inner join, the invoices. Quotes are doubled
                    ' or quadrupled for the two literal levels.
                    CriterioUserSucursal = String.Format(" and ExpedidoEn in (select sucursal from {0} where AsignadoAUsuario=''{1}'') ", TableUserSucursalName, Replace([GLOBAL].gUsuario.Login, "'", "''''"))

                End If
            End If
            '---------------

            Dim TableUserSerieName As String
            Dim CriterioUserSerieName As String


            CriterioUserSerieName = String.Empty


            TableUserSerieName = eBOOK.GetHeaderTableName("eFact_UserSerie")
            If Not String.IsNullOrEmpty(TableUserSerieName) Then
                Dim userSerieBAL As CLS_UserSerieBAL = New CLS_UserSerieBAL
                Dim seriesAsignadas As List(Of CLS_UserSerieInfo) = userSerieBAL.GetUserSerie("0=0")
                If seriesAsignadas.Count > 0 Then
                    ' Series filter on the invoice tables, quoted twice over because it is spliced
                    ' into the @sql literal.
                    CriterioUserSerieName = String.Format(" and tbl.FolioSeries in (select us.serie from {0} us where us.asignadoausuario=''{1}'')", TableUserSerieName, Replace([GLOBAL].gUsuario.Login, "'", "''''"))

                End If
            End If
            '---------------
            Dim strFiltroConexion As String
            strFiltroConexion = String.Format("where (des_bloq='{0}')or(des_bloq='{1}')",
                               m_BookNamePrefix,
                               m_BookNamePrefix & Format(Anio, "0#") & Format(Mes, "0#"))


            strSql = String.Format("select cve_bloq,des_bloq from dbCONF_BLOQ {0}", strFiltroConexion)
            dt = Me.ExecuteDatatable(strSql, Nothing, Nothing)

            strSql = String.Empty
            intCount = dt.Rows.Count
            intIndice = 1

            Dim operationBookId As String = String.Empty
            ' Only the UNION of distinct OperationBookIds is built here; it is the cursor's
            ' source.
            For Each dr As DataRow In dt.Rows
                strCriterio = eBOOK.GetHeaderTableName(CInt(dr("cve_bloq")))
                If String.IsNullOrEmpty(operationBookId) Then
                    operationBookId = String.Format(" select OperationBookId from {0} where operationbookid is not null group by OperationBookId ", strCriterio)
                Else
                    operationBookId = String.Format(" {0} union select OperationBookId from {1} where operationbookid is not null group by OperationBookId ", operationBookId, strCriterio)
                End If
            Next

            'Create Temporary ORDENES Table
            strSql = "declare @OperationBookId int "
            strSql &= " declare @sql as nvarchar(max) "
            strSql &= " Set @sql = '' "
            strSql &= " declare @campos as varchar(max) "
            strSql &= " declare @tabla as nvarchar(50) "
            ' FieldOperation is placed verbatim between single quotes and becomes @campos, which
            ' is spliced into the SELECT lists. It therefore has to be a valid column list for the
            ' operation tables, with any quote already doubled.
            strSql &= " set @campos = '" & FieldOperation & "' "
            ' The same cursor fill as in GetComprobantesEmitidosTable33, with the sucursal
            ' criterion added after the month and year tests.
            strSql &= " declare #Cursor cursor local " & _
                                        " for " & operationBookId & " open #" & "Cursor " & _
                                        " fetch #Cursor " & _
                                      " into @OperationBookId " & _
                                      " while @@fetch_status=0 " & _
                                                " begin " & _
                                                " " & vbTab & "select @tabla = tab_enc from  dbMAESTRA where cve_bloq = @OperationBookId " & _
                                                " " & vbTab & "if @sql = ''" &
                                                    "      begin " &
                                                    " " & vbTab & vbTab & "set @sql = ' SELECT CVE_BLOQ AS OperationBookId, NUM_DOC AS OperationId, ' + @campos + ' into #FE_Operation  from ' + @tabla " &
                                                    " + ' WHERE (NUM_DOC > 0) AND (IsGenerated = 1) and month(InvoiceDate) = " & Mes & " and year(InvoiceDate) = " & Anio & CriterioUserSucursal & "' " &
                                                    "    End  " &
                                                    " Else" &
                                                    " begin" &
                                                    "      set @sql =  @sql + ' insert into #FE_Operation SELECT CVE_BLOQ AS OperationBookId, NUM_DOC AS OperationId, ' + @campos + ' from ' + @tabla " &
                                                    " + ' WHERE (NUM_DOC > 0) AND (IsGenerated = 1) and month(InvoiceDate) =  " & Mes & " and year(InvoiceDate) = " & Anio & CriterioUserSucursal & "'" &
                                                    " End" &
                                      " fetch #Cursor " & _
                                      " into @OperationBookId " & _
                                      " End" &
                                      " close #Cursor " &
                                      " deallocate #Cursor" & " "
            ' The INNER JOIN drops invoices whose operation was not copied into #FE_Operation.
            Dim joinString As String = " INNER JOIN #FE_Operation FE_Operation ON tbl.OperationBookId = FE_Operation.OperationBookId AND tbl.OperationId = FE_Operation.OperationId "
            For Each dr As DataRow In dt.Rows
                strCriterio = eBOOK.GetHeaderTableName(CInt(dr("cve_bloq")))
                ' FE_Operation.* adds OperationBookId, OperationId and the FieldOperation columns
                ' after the invoice columns.
                strSql &= String.Format("set @sql = @sql + ' select tbl.CVE_BLOQ,tbl.NUM_DOC,tbl.USUARIO,tbl.ULTIMOUSR,tbl.Email,tbl.FolioSeries,tbl.FolioNumber, ISNULL(tbl.UUID,'''') AS UUID,tbl.InvoiceDate, tbl.FechaTimbrado,tbl.ReceptorRFC,tbl.ReceptorName,tbl.SubTotal,tbl.Descuento,tbl.IVA,tbl.Total,tbl.isSent, tbl.NoControl,tbl.NoDeOrden,tbl.NoRemision,tbl.isCancelled,tbl.CancelledOn,tbl.isCancelledSAT,tbl.CancelledOnSAT,tbl.IsProgramado,tbl.isPaid,tbl.PaidOn, tbl.CVE_BLOQ as BookId, tbl.OperationBookId, tbl.OperationId, tbl.Moneda, tbl.Paridad, tbl.Departamento,tbl.IsInGuardata,tbl.IsCancelledInGuardata,FE_Operation.* from {0} tbl {1} where (tbl.num_doc>0) {2}' ", strCriterio, joinString, CriterioUserSerieName)
                ' UNION ALL is written into @sql between the selects, using the same counter rule
                ' as in GetComprobantesEmitidosTable.
                strSql &= IIf(intCount > intIndice, String.Format("set @sql = @sql + '{0} UNION ALL {0}' ", vbCrLf), "")
                intIndice += 1
            Next
            ' The drop runs inside the same exec that created #FE_Operation.
            strSql &= " set @sql = @sql + ' Drop Table #FE_Operation' "
            strSql &= " exec(@sql)"
            Return Me.ExecuteDatatable(strSql, Nothing, Nothing)

        Catch ex As Exception
            Throw ex
        End Try
    End Function


End Class
