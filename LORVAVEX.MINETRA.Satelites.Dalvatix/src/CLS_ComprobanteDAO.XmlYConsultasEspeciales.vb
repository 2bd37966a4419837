' Builds and runs SQL against the comprobante book tables for CLS_ComprobanteDAO: monthly and
' date-range listings, bulk updates of Referencia, lookups of stored CFD XML and cancellation
' acknowledgements, and a search for cancelled payments by client RFC. Each method first resolves
' physical table names through CLS_MAESTRA.GetHeaderTableName and formats them into the query
' text, so a blank name from that lookup changes which path a method takes. Lookups given a book
' id read one table directly, while the UUID-only overloads build dynamic T-SQL that probes every
' book whose description starts with eFact_Cfds. Queries run through SqlHelper with the instance's
' ConnectionString, and the XML and payment lookups rewrap failures in a new Exception that keeps
' only the message.
Imports System.Text
Imports Cryptography.v3
Imports LORVAVEX.MINETRA.Base.v5
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer.Complementos
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.MODELO

Partial Public Class CLS_ComprobanteDAO
    Inherits CLS_BaseDataObject

    '20220822
    Public Function GetComprobantesTableEx1(ByVal Book_Name As String, ByVal Anio As Integer, ByVal Mes As Integer) As System.Data.DataTable
        ' Returns one month of comprobantes from the book named Book_Name, with the payment-status
        ' name joined from "Estatus Pagado". The two paths return different columns: the plain one
        ' has IvaRetenido and IsrRetenido, while the attachment path drops those and adds
        ' Departamento, a second NoControl and HasAttachment, so callers binding by column name
        ' must cope with both.
        Dim cMAESTRA As New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
        Try
            Dim Tab_CFD As String = cMAESTRA.GetHeaderTableName(Book_Name)
            Dim Tab_Documento As String = cMAESTRA.GetHeaderTableName("Digital_Documentos")
            Dim Tab_EstatusPagado As String = cMAESTRA.GetHeaderTableName("Estatus Pagado")
            Dim query As String
            ' A blank Digital_Documentos table name means there is nothing to count attachments
            ' against, so a single select is used instead of the temp-table batch.
            If Tab_Documento = String.Empty Then
                query = String.Format("select a.CVE_BLOQ, a.NUM_DOC,a.FHA_ALTA,a.USUARIO,a.ULTIMOUSR,a.Email,a.FolioSeries,a.FolioNumber, " +
                                     "a.UUID,a.InvoiceDate, a.FechaTimbrado,a.EmisorClave, a.EmisorRFC, a.EmisorName, a.ReceptorRFC,a.ReceptorName,a.SubTotal,a.Descuento,a.IVA,a.IvaRetenido,a.IsrRetenido,a.Total," +
                                     "a.isSent,a.isCancelled, a.NoControl,a.CVE_BLOQ as BookId, a.Moneda, a.Paridad ,EP.Nombre,a.IsProgramado,a.IsPaid,a.PaidOn, a.IsInGuardata " +
                                     "from {0} a left outer join {1} EP on a.EstadoPagado= EP.NUM_DOC where (a.num_doc>0)and(year(a.InvoiceDate)={2} and month(a.InvoiceDate)={3})", Tab_CFD, Tab_EstatusPagado, Anio.ToString, Mes.ToString)
            Else
                ' The order must match the placeholders in GetSpecialQueryForDigitalizer1: {0}
                ' comprobante table, {1} documents table, {2} year, {3} month, {4} payment-status
                ' table.
                Dim args As String() = {Tab_CFD, Tab_Documento, Anio.ToString, Mes.ToString, Tab_EstatusPagado}
                query = GetSpecialQueryForDigitalizer1(args)
            End If

            Return SqlHelper.ExecuteDatatable(query, Me.ConnectionString)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    '20220822
    Private Function GetSpecialQueryForDigitalizer1(ByVal params As String()) As String
        ' Produces one T-SQL batch of four steps: count attachments into #con1, select the month's
        ' comprobantes into #con2, join the two for the result set, then drop both temp tables.
        ' The text is returned with its placeholders filled from params and is executed by the
        ' caller.
        Dim builder As New StringBuilder

        Try
            ' Groups document rows by owner key and by the numeric form of NoControl, with NULL
            ' NoControl treated as '0'; a grouped row always has a count of at least one.
            builder.AppendLine("select b.ClavePropietario, convert(numeric(18,0),dbo.fGetNumericValueString(IsNull(b.NoControl,'0'))) AS NoControl, count(*) as ArchivosAdjuntos")
            builder.AppendLine("into #con1")
            builder.AppendLine("		   				      from {1} b")
            builder.AppendLine("		   				      where(b.num_doc > 0)")
            builder.AppendLine("		   				      group by b.ClavePropietario, dbo.fGetNumericValueString(IsNull(b.NoControl,'0'))")

            ' Same columns as the plain query minus the withheld taxes, plus FolioNumberAux, which
            ' exists only to serve as the join key in the final select.
            builder.AppendLine("select a.CVE_BLOQ")
            builder.AppendLine(", a.NUM_DOC")
            builder.AppendLine(", a.FHA_ALTA")
            builder.AppendLine(", a.USUARIO")
            builder.AppendLine(", a.ULTIMOUSR")
            builder.AppendLine(", a.Email")
            builder.AppendLine(", a.FolioSeries")
            builder.AppendLine(", a.FolioNumber")
            ' FolioNumberAux comes from FolioNumber when it is present and not '0', and from UUID
            ' otherwise, both passed through dbo.fGetNumericValueString.
            builder.AppendLine(", (case when isnull(a.FolioNumber,'0')<>'0' then dbo.fGetNumericValueString(a.FolioNumber) else dbo.fGetNumericValueString(a.UUID) end) as FolioNumberAux")
            builder.AppendLine(", a.UUID")
            builder.AppendLine(", a.InvoiceDate")
            builder.AppendLine(", a.FechaTimbrado")
            builder.AppendLine(", a.EmisorClave")
            builder.AppendLine(", a.EmisorRFC")
            builder.AppendLine(", a.EmisorName")
            builder.AppendLine(", a.ReceptorRFC")
            builder.AppendLine(", a.ReceptorName")
            builder.AppendLine(", a.SubTotal")
            builder.AppendLine(", a.Descuento")
            builder.AppendLine(", a.IVA")
            builder.AppendLine(", a.Total")
            builder.AppendLine(", a.isSent")
            builder.AppendLine(", a.isCancelled")
            builder.AppendLine(", a.NoControl")
            builder.AppendLine(", a.CVE_BLOQ as BookId")
            builder.AppendLine(", a.Moneda")
            builder.AppendLine(", a.Paridad ")
            builder.AppendLine(", a.Departamento ")
            builder.AppendLine(",EP.Nombre ")
            builder.AppendLine(",a.IsProgramado")
            builder.AppendLine(",a.IsPaid")
            builder.AppendLine(",a.PaidOn")
            builder.AppendLine(",a.IsInGuardata")
            builder.AppendLine(" into #con2")
            builder.AppendLine("from {0} a left outer join {4} EP on a.EstadoPagado= EP.NUM_DOC")
            builder.AppendLine("where (a.num_doc>0)and(year(a.InvoiceDate)={2} and month(a.InvoiceDate)={3})")


            ' Final result: every #con2 row is kept by the left join, and bb.NoControl is NULL
            ' when no attachment group matches.
            builder.AppendLine("select a.CVE_BLOQ")
            builder.AppendLine(", a.NUM_DOC")
            builder.AppendLine(", a.FHA_ALTA")
            builder.AppendLine(", a.USUARIO")
            builder.AppendLine(", a.ULTIMOUSR")
            builder.AppendLine(", a.Email")
            builder.AppendLine(", a.FolioSeries")
            builder.AppendLine(", a.FolioNumber")
            builder.AppendLine(", a.UUID")
            builder.AppendLine(", a.InvoiceDate")
            builder.AppendLine(", a.FechaTimbrado")
            builder.AppendLine(", a.EmisorClave")
            builder.AppendLine(", a.EmisorRFC")
            builder.AppendLine(", a.EmisorName")
            builder.AppendLine(", a.ReceptorRFC")
            builder.AppendLine(", a.ReceptorName")
            builder.AppendLine(", a.SubTotal")
            builder.AppendLine(", a.Descuento")
            builder.AppendLine(", a.IVA")
            builder.AppendLine(", a.Total")
            builder.AppendLine(", a.isSent")
            builder.AppendLine(", a.isCancelled")
            builder.AppendLine(", a.NoControl")
            builder.AppendLine(", a.CVE_BLOQ as BookId")
            builder.AppendLine(", a.Moneda")
            builder.AppendLine(", a.Paridad ")
            builder.AppendLine(", a.Departamento ")
            builder.AppendLine(", bb.NoControl")
            builder.AppendLine(", a.Nombre ")
            builder.AppendLine(",a.IsProgramado")
            builder.AppendLine(",a.IsPaid")
            builder.AppendLine(",a.PaidOn")
            builder.AppendLine(",a.IsInGuardata")
            ' Because a #con1 row never holds a zero count, HasAttachment is 0 in practice only
            ' when the left join found no matching #con1 row.
            builder.AppendLine(", (case when bb.ArchivosAdjuntos=0 or bb.ArchivosAdjuntos is null then CAST(0 AS BIT) else CAST(1 AS BIT) end) AS HasAttachment ")
            ' A row matches when the issuer RFC equals the document owner key and the numeric
            ' folio equals the numeric control number counted in #con1.
            builder.AppendLine("from #con2 a left join #con1 bb on (a.EmisorRFC=bb.ClavePropietario and convert(numeric(18,0),a.FolioNumberAux)=bb.NoControl) ")

            ' SELECT ... INTO fails if the temp table already exists, so dropping both at the end
            ' lets the batch run again on the same session.
            builder.AppendLine("drop table #con1 ")
            builder.AppendLine("drop table #con2 ")

            ' String.Format parses the whole batch, so any literal brace added to the SQL above
            ' would have to be doubled or the call throws a FormatException.
            Return String.Format(builder.ToString, params)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    '20220818
    Public Function UpdateReferencia(ByVal ListaUUIDs As String, ByVal referencia As String) As Integer
        ' If the table lookup or the update throws, the exception is passed on to the
        ' caller.
        Try
            Dim query As String
            Dim oMaestraDAO As New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            Dim tbl As String = oMaestraDAO.GetHeaderTableName("eFact_ReceivedCFD")
            ' Single quotes in referencia are doubled for its string literal, and the UUID list is
            ' rebuilt by ToSqlStringList; the return value is whatever SqlHelper.ExecuteNonQuery
            ' reports for the update.
            query = String.Format("update {0} set referencia = '{1}' where uuid in ({2})", tbl, Replace(referencia, "'", "''"), ToSqlStringList(ListaUUIDs))
            Return SqlHelper.ExecuteNonQuery(query, Me.ConnectionString)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated list into quoted SQL literals for an IN clause, accepting items that
    ''' are already quoted. For example "'O''Brien', abc ,''" becomes 'O''Brien','abc'. Null or
    ''' whitespace input returns an empty string.
    ''' </summary>
    Private Shared Function ToSqlStringList(ByVal lista As String) As String
        If String.IsNullOrWhiteSpace(lista) Then Return String.Empty
        Dim valores As New System.Collections.Generic.List(Of String)
        For Each item As String In lista.Split(","c)
            Dim valor As String = item.Trim()
            ' An item already wrapped in quotes is unwrapped and its doubled quotes are collapsed
            ' first, so it is not escaped twice when it is re-quoted below.
            If valor.Length >= 2 AndAlso valor.StartsWith("'") AndAlso valor.EndsWith("'") Then
                valor = valor.Substring(1, valor.Length - 2).Replace("''", "'")
            End If
            ' Items that end up empty, such as a bare '' or a gap between commas, are dropped.
            If valor.Length > 0 Then valores.Add("'" & valor.Replace("'", "''") & "'")
        Next
        Return String.Join(",", valores)
    End Function

    '20220716
    Public Function GetXml(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As String

        Try
            Dim oMaestraDAO As New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            Dim Tab_CFD As String = oMaestraDAO.GetHeaderTableName(ComprobanteInfo.ComprobanteBookId)
            If Not String.IsNullOrWhiteSpace(Tab_CFD) Then
                ' The row is found by NUM_DOC = Id and must also have a non-null, non-zero
                ' SerieID; isnull turns a stored NULL CFDXML into an empty string.
                Dim query As String = String.Format("select top 1 isnull(CFDXML,'') from {0} where NUM_DOC>0 and NUM_DOC={1} and isnull(SerieID,0)<>0;", Tab_CFD, ComprobanteInfo.Id)
                Return CType(SqlHelper.ExecuteScalar(query, Me.ConnectionString), String)
            End If
            ' Nothing is returned when ComprobanteBookId resolves to no table name, which callers
            ' can tell apart from an empty XML string.
            Return Nothing
        Catch ex As Exception
            ' Only the message is kept, prefixed with "GetXml: ", so the original exception type
            ' and stack trace do not reach the caller.
            Throw New Exception(String.Format("GetXml: {0}", ex.Message))
        End Try
    End Function

    '20220716
    Public Function GetXml(ByVal UUID As String, ByVal BookId As Integer) As String
        Try
            If String.IsNullOrWhiteSpace(UUID) Then

                Throw New Exception("No se puede obtener el comprobante, no se recibió el UUID.")

            End If

            ' A missing or non-positive book id falls back to the UUID-only overload, which
            ' searches every eFact_Cfds book.
            If BookId <= 0 Then

                Return GetXml(UUID)

            End If

            Dim cMAESTRA As New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            Dim Tab_CFD As String = cMAESTRA.GetHeaderTableName(BookId)


            If String.IsNullOrWhiteSpace(Tab_CFD) Then

                ' The message includes the BookName member and the requested BookId, and the catch
                ' below prefixes it again with "GetXml: ".
                Throw New Exception(String.Format("No se puede obtener el comprobante, No existe el book {0}... con la clave {1}.", BookName, BookId))

            End If

            ' The UUID sits inside one level of string literal here, so each quote is doubled
            ' once.
            Dim Query As String = String.Format("select top 1 isnull(CFDXML,'') from {0} where NUM_DOC>0 and UUID='{1}'", Tab_CFD, UUID.Replace("'", "''"))
            Return CType(SqlHelper.ExecuteScalar(Query, Me.ConnectionString), String)

        Catch ex As Exception
            Throw New Exception(String.Format("GetXml: {0}", ex.Message))
        End Try
    End Function

    '20220716
    Public Function GetXml(ByVal UUID As String) As String
        Try
            If String.IsNullOrWhiteSpace(UUID) Then Throw New Exception("No se puede obtener el comprobante, no se recibió el UUID.")
            Dim Query As String = String.Empty

            ' Builds a batch that itself writes a second batch into @Query: one "if @CFDXML is
            ' NULL select top 1 ..." line for each matching book table, followed by a final
            ' select, all run by exec. The first table, in the row order dbMAESTRA returns, that
            ' holds the UUID supplies the value, and later lines are skipped once @CFDXML is set.
            Query += String.Format("declare @Query as nvarchar(max) {0}", vbCrLf)
            Query += String.Format("set @Query = 'declare @CFDXML as nvarchar(max)' + CHAR(13) + CHAR(10) {0}", vbCrLf)
            ' The UUID ends up inside a literal within a literal, so each quote becomes four: O'X
            ' is written as O''''X in the outer text, reaches @Query as O''X and compares as O'X.
            Query += String.Format("select @Query = @Query + 'if @CFDXML is NULL select top 1 @CFDXML=CFDXML from ' + TAB_ENC + ' where NUM_DOC>0 and UUID = ''{0}''' + CHAR(13) + CHAR(10) {1}", UUID.Replace("'", "''''"), vbCrLf)
            ' TAB_ENC is read from dbMAESTRA for each row, and only the books whose dbCONF_BLOQ
            ' description starts with eFact_Cfds contribute a line.
            Query += String.Format("from dbMAESTRA where CVE_BLOQ in (select CVE_BLOQ from dbCONF_BLOQ where DES_BLOQ like 'eFact_Cfds%') {0}", vbCrLf)
            ' If no table holds the UUID, @CFDXML stays NULL and the result is an empty string
            ' rather than NULL.
            Query += String.Format("set @Query = @Query + 'select isnull(@CFDXML,'''') as [CFDXML]' {0}", vbCrLf)
            Query += String.Format("exec (@Query)")
            Return CType(SqlHelper.ExecuteScalar(Query, Me.ConnectionString), String)
        Catch ex As Exception
            Throw New Exception(String.Format("GetXml: {0}", ex.Message))
        End Try
    End Function

    '20220716
    Public Function GetXmlAcuseCancelado(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As String

        ' Same lookup as GetXml for a CLS_ComprobanteInfo, but reads the AcuseCancelado column
        ' under the same NUM_DOC and SerieID conditions.
        Try
            Dim oMaestraDAO As New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            Dim Tab_CFD As String = oMaestraDAO.GetHeaderTableName(ComprobanteInfo.ComprobanteBookId)
            If Not String.IsNullOrWhiteSpace(Tab_CFD) Then
                Dim query As String = String.Format("select top 1 isnull(AcuseCancelado,'') from {0} where NUM_DOC>0 and NUM_DOC={1} and isnull(SerieID,0)<>0;", Tab_CFD, ComprobanteInfo.Id)
                Return CType(SqlHelper.ExecuteScalar(query, Me.ConnectionString), String)
            End If
            Return Nothing
        Catch ex As Exception
            Throw New Exception(String.Format("GetXmlAcuseCancelado: {0}", ex.Message))
        End Try
    End Function

    '20220716
    Public Function GetXmlAcuseCancelado(ByVal UUID As String, ByVal BookId As Integer) As String
        Try
            If String.IsNullOrWhiteSpace(UUID) Then

                Throw New Exception("No se puede obtener el comprobante, no se recibió el UUID.")

            End If

            If BookId <= 0 Then

                ' A non-positive BookId hands off to the UUID-only overload, which scans all
                ' eFact_Cfds books for the acknowledgement.
                Return GetXmlAcuseCancelado(UUID)

            End If

            Dim cMAESTRA As New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            Dim Tab_CFD As String = cMAESTRA.GetHeaderTableName(BookId)


            If String.IsNullOrWhiteSpace(Tab_CFD) Then

                Throw New Exception(String.Format("No se puede obtener el comprobante, No existe el book {0}... con la clave {1}.", BookName, BookId))

            End If

            ' Reads AcuseCancelado by UUID in the resolved table, with quotes in the UUID doubled
            ' once for the single literal level.
            Dim Query As String = String.Format("select top 1 isnull(AcuseCancelado,'') from {0} where NUM_DOC>0 and UUID='{1}'", Tab_CFD, UUID.Replace("'", "''"))
            Return CType(SqlHelper.ExecuteScalar(Query, Me.ConnectionString), String)

        Catch ex As Exception
            Throw New Exception(String.Format("GetXmlAcuseCancelado: {0}", ex.Message))
        End Try
    End Function

    '20220716
    Public Function GetXmlAcuseCancelado(ByVal UUID As String) As String
        Try
            If String.IsNullOrWhiteSpace(UUID) Then Throw New Exception("No se puede obtener el comprobante, no se recibió el UUID.")
            Dim Query As String = String.Empty

            ' Same two-level dynamic batch as GetXml(UUID), collecting AcuseCancelado into @ACUSE
            ' instead of CFDXML.
            Query += String.Format("declare @Query as nvarchar(max) {0}", vbCrLf)
            Query += String.Format("set @Query = 'declare @ACUSE as nvarchar(max)' + CHAR(13) + CHAR(10) {0}", vbCrLf)
            ' The UUID again gets its quotes quadrupled because it is nested two literal levels
            ' deep.
            Query += String.Format("select @Query = @Query + 'if @ACUSE is NULL select top 1 @ACUSE=AcuseCancelado from ' + TAB_ENC + ' where NUM_DOC>0 and UUID = ''{0}''' + CHAR(13) + CHAR(10) {1}", UUID.Replace("'", "''''"), vbCrLf)
            Query += String.Format("from dbMAESTRA where CVE_BLOQ in (select CVE_BLOQ from dbCONF_BLOQ where DES_BLOQ like 'eFact_Cfds%') {0}", vbCrLf)
            Query += String.Format("set @Query = @Query + 'select isnull(@ACUSE,'''') as [AcuseCancelado]' {0}", vbCrLf)
            Query += String.Format("exec (@Query)")
            Return CType(SqlHelper.ExecuteScalar(Query, Me.ConnectionString), String)
        Catch ex As Exception
            Throw New Exception(String.Format("GetXmlAcuseCancelado: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Returns cancelled payment-series documents for one client RFC, or Nothing when there are
    ''' none. One batch walks every active folio series of the PAGOS operation type and, for each,
    ''' every payment row that names a comprobante, inserting the matches into #PAGO1, which is
    ''' selected at the end.
    ''' </summary>
    Public Function GetAyudaPagosCancelados(ByVal RFCCliente As String) As DataTable
        Try
            Dim oMAESTRADAO As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            Dim TBEstadosPagosCFDs As String = oMAESTRADAO.GetHeaderTableName("eFact_SPAG09")
            Dim TabFolios As String = oMAESTRADAO.GetHeaderTableName("efact_Folios")
            Dim TabTemp1 As String = oMAESTRADAO.GetHeaderTableName(CLS_RecepcionPagosDAO.BookName2)
            ' The eFact_SPAG09 table name only gates the whole search; a blank name returns
            ' Nothing without running any SQL.
            If (Not String.IsNullOrEmpty(TBEstadosPagosCFDs)) Then
                Dim sbQueryllenado As New System.Text.StringBuilder()
                sbQueryllenado.AppendLine("Declare @BookIdPago INT")
                sbQueryllenado.AppendLine("Declare @BOOKOPERTYPE NVARCHAR(50)")
                sbQueryllenado.AppendLine("Declare @OPERTYPE NVARCHAR(50)")
                sbQueryllenado.AppendLine("Declare @queryOT NVARCHAR(1000)")
                sbQueryllenado.AppendLine("Declare @BOOKID AS INTEGER")
                sbQueryllenado.AppendLine("Declare @QUERY AS NVARCHAR(MAX)")
                sbQueryllenado.AppendLine("Declare @NUM_DOC AS INT ")
                sbQueryllenado.AppendLine("Declare @COMP_ID AS INT")
                sbQueryllenado.AppendLine("Declare @COMP_BOOKID AS INT")
                ' #PAGO1 collects the results and #TEMP1 holds the payment rows that carry both a
                ' comprobante id and a comprobante book id.
                sbQueryllenado.AppendLine("CREATE TABLE #PAGO1 (UUID NVARCHAR(100),FechaPago DATETIME, FOLIOSERIES NVARCHAR(50), FOLIONUMBER NVARCHAR(50),Monto float)")
                sbQueryllenado.AppendLine("CREATE TABLE #TEMP1 (NUM_DOC INT, COMPROBANTEID INT,COMPROBANTEBOOKID INT)")
                sbQueryllenado.AppendLine(String.Format("Insert INTO  #TEMP1 Select NUM_DOC,COMPROBANTEID,COMPROBANTEBOOKID FROM {0} WHERE  COMPROBANTEID Is Not NULL And COMPROBANTEBOOKID Is Not NULL", TabTemp1))
                ' The PAGOS operation type number is found through dynamic SQL because the
                ' eFact_OperType table name is only known once its book id has been read from
                ' DBCONF_BLOQ.
                sbQueryllenado.AppendLine("SELECT @BOOKOPERTYPE = CVE_BLOQ FROM DBCONF_BLOQ WHERE DES_BLOQ = 'eFact_OperType'")
                sbQueryllenado.AppendLine(String.Format("Set @queryOT = 'SELECT @OPERTYPEOUT = operationType FROM {0} where operationType = (Select NUM_DOC from dbENC' + @BOOKOPERTYPE + ' WHERE TypeDescription = ''PAGOS'')' ", TabFolios))
                sbQueryllenado.AppendLine("EXECUTE SP_EXECUTESQL @queryOT,N'@OPERTYPEOUT nvarchar(50) output',@OPERTYPEOUT = @OPERTYPE output")
                sbQueryllenado.AppendLine("Set @BookIdPago=0	")
                sbQueryllenado.AppendLine("Set @QUERY=''")
                ' The outer cursor yields the BookId of each active folio series with that
                ' operation type; each one is the table suffix of a payment-series table.
                sbQueryllenado.AppendLine("Declare #SeriesPagos CURSOR LOCAL  ")
                sbQueryllenado.AppendLine(String.Format("For SELECT  F.BookId FROM  {0} F   where F.active= 1 And F.num_doc > 0 And F.operationType =@OPERTYPE", TabFolios))
                sbQueryllenado.AppendLine("OPEN #SeriesPagos  ")
                sbQueryllenado.AppendLine("FETCH #SeriesPagos INTO @BookIdPago")
                sbQueryllenado.AppendLine("While @@FETCH_STATUS=0  ")
                sbQueryllenado.AppendLine("BEGIN  ")
                ' The inner cursor is declared, closed and deallocated on every outer pass, so the
                ' same name can be declared again on the next series.
                sbQueryllenado.AppendLine("   Declare #PagosV CURSOR LOCAL  ")
                sbQueryllenado.AppendLine("   For SELECT  * FROM #TEMP1 ")
                sbQueryllenado.AppendLine("   OPEN #PagosV  ")
                sbQueryllenado.AppendLine("   FETCH #PagosV INTO @NUM_DOC,@COMP_ID,@COMP_BOOKID")
                sbQueryllenado.AppendLine("   While @@FETCH_STATUS=0  ")
                sbQueryllenado.AppendLine("   BEGIN  ")
                ' This N'...' literal runs across several appended lines and closes after the
                ' GROUP BY. #PAGO1 was created in the outer batch, so the INSERT inside
                ' SP_EXECUTESQL can see it.
                sbQueryllenado.AppendLine("       Set @QUERY =  N'INSERT INTO #PAGO1 SELECT SP.UUID,PP.FECHAPAGO, SP.FOLIOSERIE, SP.FOLIONUMBER ,PP.Monto")
                sbQueryllenado.AppendLine("       FROM  #TEMP1 T")
                sbQueryllenado.AppendLine(String.Format("       Left OUTER JOIN {0} PP On T.NUM_DOC=PP.NUM_DOC", TabTemp1))
                ' Table names are assembled as DBENC plus the comprobante book id and the series
                ' book id of the current cursor rows.
                sbQueryllenado.AppendLine("       Left OUTER JOIN DBENC'+CAST(@COMP_BOOKID AS NVARCHAR(10))+' C ON PP.COMPROBANTEID=C.NUM_DOC AND PP.COMPROBANTEBOOKID=C.CVE_BLOQ")
                sbQueryllenado.AppendLine("       Left OUTER JOIN DBENC'+CAST(@BookIdPago AS NVARCHAR(10))+' SP ON C.FOLIOSERIES=SP.FOLIOSERIE AND C.FOLIONUMBER=SP.FOLIONUMBER")
                ' The RFC is nested inside the dynamic literal, so its quotes are written four
                ' times to come out as one.
                sbQueryllenado.AppendLine(String.Format("       WHERE PP.NUM_DOC = '+CAST(@NUM_DOC AS NVARCHAR(10))+' AND C.OperationBookId='+CAST(@BookIdPago AS NVARCHAR(10))+' and SP.IsCancelled=1 AND SP.RFC=''{0}''", Replace(RFCCliente, "'", "''''")))
                ' GROUP BY removes duplicate rows within each insert, but the same payment can
                ' still be inserted by more than one pass.
                sbQueryllenado.AppendLine("       GROUP BY SP.UUID,PP.FECHAPAGO,SP.FOLIOSERIE, SP.FOLIONUMBER ,PP.Monto'")
                sbQueryllenado.AppendLine("       EXECUTE SP_EXECUTESQL @QUERY")
                sbQueryllenado.AppendLine("   FETCH #PagosV INTO @NUM_DOC,@COMP_ID,@COMP_BOOKID")
                sbQueryllenado.AppendLine("END")
                sbQueryllenado.AppendLine("CLOSE #PagosV  ")
                sbQueryllenado.AppendLine("DEALLOCATE #PagosV  ")
                sbQueryllenado.AppendLine("FETCH #SeriesPagos INTO @BookIdPago  ")
                sbQueryllenado.AppendLine("End")
                sbQueryllenado.AppendLine("CLOSE #SeriesPagos  ")
                sbQueryllenado.AppendLine("DEALLOCATE #SeriesPagos  ")
                sbQueryllenado.AppendLine("Select * FROM #PAGO1")
                sbQueryllenado.AppendLine("DROP TABLE #TEMP1")
                sbQueryllenado.AppendLine("DROP TABLE #PAGO1")
                Dim dt As DataTable = SqlHelper.ExecuteDatatable(sbQueryllenado.ToString(), Me.ConnectionString)
                ' An empty result is turned into Nothing, so callers check for Nothing rather than
                ' for zero rows.
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    Return dt
                End If
            End If
            Return Nothing
        Catch ex As Exception
            ' Only the message is kept; the exception type and stack are replaced.
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Function GetComprobantesTable3(ByVal Book_Name As String, ByVal Anio As Integer, ByVal Mes As Integer) As System.Data.DataTable
        Try
            Dim cMAESTRA As New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            Dim Tab_CFD As String = cMAESTRA.GetHeaderTableName(Book_Name)
            Dim Tab_EstatusPagado As String = cMAESTRA.GetHeaderTableName("Estatus Pagado")

            Dim hSQLParamsValue As New Hashtable
            hSQLParamsValue.Add("@ANIO", Anio)
            hSQLParamsValue.Add("@MES", Mes)
            Dim dt As DataTable = SqlHelper.GetTableFromStoredProcedure("usp_RPT_VALIDANET_FACTURASRECIBIDAS", hSQLParamsValue, Me.ConnectionString)
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    '20220107, 20220820
    Public Function GetComprobantesTable3(ByVal Book_Name As String, ByVal fini As String, ByVal ffin As String, ByVal usr As String) As System.Data.DataTable

        ' Both dates are optional strings; when one is null or empty its Date variable keeps its
        ' default value and is never formatted.
        Dim fecini As Date
        Dim fecfin As Date

        Try
            If Not String.IsNullOrEmpty(fini) Then
                ' CDate parses text using the current culture and throws for text it cannot read,
                ' which the catch passes on.
                fecini = CDate(fini)
            End If

            If Not String.IsNullOrEmpty(ffin) Then
                fecfin = CDate(ffin)
            End If

            Dim cMAESTRADAO As New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}

            Dim Tab_CFD As String = cMAESTRADAO.GetHeaderTableName(Book_Name)
            Dim Tab_EstatusPagado As String = cMAESTRADAO.GetHeaderTableName("Estatus Pagado")

            Dim hSQLParamsValue As New Hashtable
            hSQLParamsValue.Add("@USUARIO", usr)
            ' A given date is sent as yyyy-MM-dd text, whatever format it arrived in, and a
            ' missing date is sent as an empty string for the procedure to handle.
            hSQLParamsValue.Add("@FHAINI", If(String.IsNullOrEmpty(fini), "", fecini.ToString("yyyy-MM-dd")))
            hSQLParamsValue.Add("@FHAFIN", If(String.IsNullOrEmpty(ffin), "", fecfin.ToString("yyyy-MM-dd")))
            Dim dt As DataTable = SqlHelper.GetTableFromStoredProcedure("usp_RPT_VALIDANET_FACTURASRECIBIDAS", hSQLParamsValue, Me.ConnectionString)
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns a select template over received CFDs, left-joined to eFact_SRecibidas09 by UUID and
    ''' to "Estatus Pagado" by EstadoPagado. The WHERE clause keeps a literal {0} that the caller
    ''' fills with String.Format, so an empty string gives all rows with num_doc &gt; 0.
    ''' </summary>
    Public Function QueryNormal() As String
        Dim maestra As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
        Dim Tab_CR As String = maestra.GetHeaderTableName("eFact_ReceivedCFD")
        Dim Tab_EstatusPagado As String = maestra.GetHeaderTableName("Estatus Pagado")
        Dim Tab_SRecibidas09 As String = maestra.GetHeaderTableName("eFact_SRecibidas09")

        Dim sb As New System.Text.StringBuilder

        ' xx1 and xx2 are fragments spliced into the SUBSTRING/PATINDEX expression on the next
        ' line, which cuts the text around the TipoDeComprobante attribute out of CFDXML and names
        ' it TypeDescription. They hold no braces, so the String.Format that inserts them leaves
        ' the SQL intact.
        Dim xx1 As String = "%', CR.CFDXML) - 18),0,PATINDEX('%"
        Dim xx2 As String = "PATINDEX('%TipoDeComprobante=""%', CR.CFDXML) - 18))) AS TypeDescription"

        '20211110
        sb.AppendLine(String.Format("select CR.NUM_DOC,CR.Email, (cast(0 as bit)) as Complementos,CR.NUM_DOC as ID, CR.FHA_ALTA , CR.USUARIO,SUBSTRING(RIGHT(CR.CFDXML, LEN(CR.CFDXML) - PATINDEX('%TipoDeComprobante=""{0}""%',RIGHT(CR.CFDXML, LEN(CR.CFDXML) - {1},", xx1, xx2))
        sb.AppendLine("CR.FolioSeries, CR.FolioNumber, CR.UUID, CR.InvoiceDate, CR.FechaTimbrado,")
        sb.AppendLine("CR.EmisorClave, CR.EmisorRFC, CR.EmisorName,CR.SubTotal,")
        sb.AppendLine("CR.Descuento, CR.IVA, CR.IvaRetenido, CR.IsrRetenido, CR.Total, CR.isSent, CR.isCancelled,")
        sb.AppendLine("CR.IsCancelledSAT, CR.NoControl, CR.CVE_BLOQ As BookId, CR.Moneda, CR.Paridad,")
        ' ValInterna is inverted: a NULL or '0' stored value yields 1, and anything else yields 0.
        sb.AppendLine("CR.DocSap, MonSap, ImporteSap,CASE WHEN (ISNULL(ValInterna, '0') = '0') THEN CONVERT(BIT, 1) ELSE CONVERT(BIT, 0) END AS ValInterna,")
        '20220713
        sb.AppendLine("CR.Departamento, CR.IsInGuardata,CAST( CASE WHEN CR.IsPaid=1 THEN '0' ELSE CASE WHEN CR.IsProgramado=1 THEN '1' END END as bit) AS IMAGE , CR.IsProgramado, CR.IsPaid, CR.PaidOn, CR.IsCancelledInGuardata ,")
        '20220719, 20220803
        sb.AppendLine("EP.Nombre, CR.Sucursal,case when CR.paridad>1 then (CR.SubTotal/CR.paridad) else 0 end as [SubTotal_MonExt],")
        '20220803
        sb.AppendLine("Case when CR.paridad>1 then (CR.IVA/CR.Paridad) else 0 end as [IVA_MonExt],case when CR.paridad>1 then (CR.Total/CR.Paridad) else 0 end as [Total_MonExt], ")
        ' UltimoUsuario falls back to USUARIO when ULTIMOUSR is NULL or empty.
        sb.AppendLine("Case when isnull(CR.ULTIMOUSR ,'')='' then CR.USUARIO else CR.ULTIMOUSR end as UltimoUsuario,CR.Referencia,")
        '20220826
        sb.AppendLine("CR.EstatusSat, CR.FechaActualizacionSat, CR.ListaNegra, PR.FormaDePago, PR.MetodoDePago,CR.Observaciones,CR.FhaInicialXML,CR.EstatusIniSat ,CR.Mensaje,CR.Version,CAST(0 AS BIT) AS HASATTACHMENT")
        sb.AppendLine(String.Format("From {0} CR ", Tab_CR))
        sb.AppendLine(String.Format("Left outer join {0} PR on CR.UUID= PR.UUID", Tab_SRecibidas09))
        sb.AppendLine(String.Format("Left outer join {0} EP on CR.EstadoPagado= EP.NUM_DOC ", Tab_EstatusPagado))
        ' This {0} is deliberately left unformatted here, and any extra condition the caller
        ' supplies must begin with its own "and".
        sb.AppendLine("where(CR.num_doc > 0) {0}")

        Return sb.ToString

    End Function

End Class
