' Builds and runs T-SQL that turns supplier invoices linked to purchase orders with Estatus 2 into
' accounting-entry lines with charges and credits, lists the projects a user may access, stores a
' policy folio in a session variable and reads stored policy lines back. Most methods take an
' optional connection string and fall back to the instance ConnectionString, which the constructor
' fills from global configuration. Physical table names are resolved at run time, either in .NET
' through CLS_MAESTRA.GetHeaderTableName or inside the generated script through DBMAESTRA and
' DBCONF_BLOQ. Caller strings are passed through SqlText before being concatenated into SQL.
' GetReportString only returns script text, while GetPartidasUserAndProjectsAndUUID runs the
' stored procedure of the report named by ReportName, passing four parameters whose names match
' the variables that script reads.
Imports System.Text
Imports LORVAVEX.PROCNASA

Namespace DataLayer
''' <summary>
''' Keeps only the connection string between calls. Every query method builds its SQL text fresh and
''' returns a DataTable, a DataRow, a count or a script string.
''' </summary>
Public Class CLS_PolizasPartidasDAL
    ''' <summary>
    ''' Key handed to CLS_ReportBAL.GetReport in GetPartidasUserAndProjectsAndUUID to find the
    ''' report whose StoredProcedure is executed.
    ''' </summary>
    Public Const ReportName As String = "SINF_GenerarPolizasOC"
    Private m_ConnectionString As String
    Public Property ConnectionString() As String
        Get
            Return m_ConnectionString
        End Get
        Set(ByVal value As String)
            m_ConnectionString = value
        End Set
    End Property
    ''' <summary>
    ''' The global connection string is copied only when CONFIG exists and the string is non-empty.
    ''' Otherwise ConnectionString stays Nothing, and callers must either set it or pass
    ''' NewConnectionString to each method.
    ''' </summary>
    Public Sub New()
        If [GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
            Me.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
        End If
    End Sub

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a T-SQL string literal, for example
    ''' O'Brien becomes O''Brien. Nothing becomes an empty string, so a missing value matches only
    ''' empty text.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return String.Empty
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns one charge line and one credit line, each for the invoice total, for every supplier
    ''' invoice of the given month whose purchase order has Estatus 2. The month is taken from the
    ''' stamping date or the invoicing date, depending on the general configuration.
    ''' </summary>
    Public Function GetPartbyContabilizar(ByVal Empresa As String, ByVal Anio As Integer, ByVal Mes As Integer, ByVal ProjectKey As String, ByVal ProjectId As Integer, Optional ByVal NewConnectionString As String = "") As DataTable
        Try
            ' An empty or missing argument means the instance connection string is used, both for
            ' resolving table names and for running the query.
            If String.IsNullOrEmpty(NewConnectionString) Then NewConnectionString = Me.ConnectionString
            ' The names returned here are placed directly after FROM and JOIN, so every later
            ' query hits whatever physical tables the connected database maps these logical names
            ' to.
            Dim BDCCEBOOK As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = NewConnectionString}
            Dim eSupplier As String = BDCCEBOOK.GetHeaderTableName("eSupplier")
            Dim gControlOrdenCompra As String = BDCCEBOOK.GetHeaderTableName("gControlOrdenCompra")
            Dim COM_Partidas As String = BDCCEBOOK.GetHeaderTableName("COM_Partidas")
            Dim gMaestra As String = BDCCEBOOK.GetHeaderTableName("gMaestra")
            Dim ConfigGral As String = BDCCEBOOK.GetHeaderTableName("gGeneralConfig")
            Dim sql As New StringBuilder

            sql.AppendLine("DECLARE @FECHA NVARCHAR(50)")
            sql.AppendLine("DECLARE @ANIO INT")
            sql.AppendLine("DECLARE @MES INT")
            sql.AppendLine()
            ' Anio and Mes are Integers, so they are formatted straight into the script without
            ' quoting.
            sql.AppendLine(String.Format("SET @ANIO ={0}", Anio))
            sql.AppendLine(String.Format("SET @MES ={0}", Mes))
            ' If the configuration table holds several active rows, the SELECT assignment leaves
            ' @FECHA with the value from one of them. If it holds none, @FECHA stays NULL.
            sql.AppendLine(String.Format("SELECT @FECHA= TipoFecha FROM {0} where NUM_DOC >0", ConfigGral))
            sql.AppendLine()
            ' First half of the UNION: the invoice Total goes into Cargo with Credito 0, Depto is
            ' the constant '50' and the account comes from the supplier record. Referencia joins
            ' order number, partida number and expense concept with slashes.
            sql.AppendLine(String.Format("select '{0}' as Empresa, OC.NoDeOrden as OrdenCompra, OC.NoDePedido as Partida, M.FechaTimbrado as Fecha,P.CveCtaContable as Cuenta,'50' as Depto , M.Total as Cargo,0 as Credito,M.Serie As SerieRefer,M.Folio as #Ref,Pt.NumeroOrdenCompra + '/' + Pt.NumeroPartida + '/'+ Pt.ConGasto as Referencia", SqlText(Empresa)))
            sql.AppendLine(String.Format("from {0} M", gMaestra))
            sql.AppendLine(String.Format("left outer join {0} P on M.RFCEmisor  = P.RFC  and P.NUM_DOC > 0", eSupplier))
            sql.AppendLine(String.Format("left outer join {0} OC on M.UUID = OC.UUID  and OC.NUM_DOC >0", gControlOrdenCompra))
            sql.AppendLine(String.Format("left outer join {0} Pt on M.UUID = Pt.UUIDFactura and Pt.NUM_DOC >0", COM_Partidas))
            ' M.UUID = OC.UUID and P.NUM_DOC > 0 reject rows where the left joins found nothing,
            ' so only invoices with both a purchase-order control row and an active supplier
            ' survive. Payment receipts and invoices not from Proveedores are excluded.
            sql.AppendLine("where M.NUM_DOC >0 and M.TipoComprobante <>'pago' and M.Origen ='Proveedores' and M.UUID = OC.UUID  and P.NUM_DOC >0 and OC.Estatus =2 AND ")
            ' @FECHA picks which date column is compared. For example, with Mes = 3 and 'Fecha de
            ' Timbrado', only invoices stamped in month 3 of @Anio qualify. Any other @FECHA value
            ' makes both CASE expressions NULL, and the query returns no rows.
            sql.AppendLine("CASE WHEN @FECHA = 'Fecha de Timbrado'  THEN YEAR(fechatimbrado) WHEN @FECHA = 'Fecha de Facturación' THEN YEAR(fechaFacturacion) END =  @Anio AND ")
            sql.AppendLine("CASE WHEN @FECHA = 'Fecha de Timbrado' THEN MONTH(fechatimbrado) WHEN @FECHA = 'Fecha de Facturación' THEN MONTH(fechaFacturacion) END = @Mes")

            ' UNION rather than UNION ALL removes duplicate rows. Because Cargo and Credito are
            ' swapped between the two halves, a charge row never collapses into its matching
            ' credit row, except when Total is 0.
            sql.AppendLine("UNION")

            ' Second half: identical filters and joins, but the Total moves to Credito. This gives
            ' each invoice a balancing pair of lines on the same supplier account.
            sql.AppendLine(String.Format("select '{0}' as Empresa, OC.NoDeOrden as OrdenCompra, OC.NoDePedido as Partida, M.FechaTimbrado as Fecha,P.CveCtaContable as Cuenta,'50' as Depto ,0 as Cargo, M.Total as Credito,M.Serie As SerieRefer,M.Folio as #Ref,Pt.NumeroOrdenCompra + '/' + Pt.NumeroPartida + '/'+ Pt.ConGasto as Referencia", SqlText(Empresa)))
            sql.AppendLine(String.Format("from {0} M", gMaestra))
            sql.AppendLine(String.Format("left outer join {0} P on M.RFCEmisor  = P.RFC  and P.NUM_DOC > 0", eSupplier))
            sql.AppendLine(String.Format("left outer join {0} OC on M.UUID = OC.UUID  and OC.NUM_DOC >0", gControlOrdenCompra))
            sql.AppendLine(String.Format("left outer join {0} Pt on M.UUID = Pt.UUIDFactura and Pt.NUM_DOC >0", COM_Partidas))
            sql.AppendLine("where M.NUM_DOC >0 and M.TipoComprobante <>'pago' and M.Origen ='Proveedores' and M.UUID = OC.UUID  and P.NUM_DOC >0 and OC.Estatus =2 AND")
            sql.AppendLine("CASE WHEN @FECHA = 'Fecha de Timbrado'  THEN YEAR(fechatimbrado) WHEN @FECHA = 'Fecha de Facturación' THEN YEAR(fechaFacturacion) END =  @Anio AND ")
            sql.AppendLine("CASE WHEN @FECHA = 'Fecha de Timbrado' THEN MONTH(fechatimbrado) WHEN @FECHA = 'Fecha de Facturación' THEN MONTH(fechaFacturacion) END = @Mes")
            sql.AppendLine()

            ' Runs the whole batch, including the DECLARE and SET statements, as one command text
            ' on the chosen connection.
            Return DataAccess.SqlHelper.ExecuteDatatable(sql.ToString, NewConnectionString)

        Catch ex As Exception
            ' The new exception carries only ex.Message. The original exception is not attached as
            ' InnerException, so its stack trace is not passed on.
            Throw New Exception(String.Format("GetOrdenesCompraByRFC: {0}", ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Lists the projects a user can open, either through a direct permit or through any group the
    ''' user belongs to. The ConnectionString parameter shadows the instance property, so the query
    ''' runs only against the connection passed in.
    ''' </summary>
    Public Function GetProjectsByUser(ByVal Initials As String, ByVal ConnectionString As String) As DataTable
        Try
            Dim sql As New System.Text.StringBuilder

            ' The initials are escaped and stored once in @Usuario, and every later statement in
            ' the batch reads that variable.
            sql.AppendLine(String.Format("DECLARE @Usuario nvarchar(50); Set @Usuario = '{0}';", SqlText(Initials)))
            sql.AppendLine("SELECT PROJECTKEY AS projectid INTO #up FROM dbPROJECTPERMIT WHERE INICIALES = @Usuario AND PERMIT = 1")
            sql.AppendLine("SELECT GROUP_NAME INTO #UserGroups FROM dbREL_GROUP_USER WHERE INICPW = @Usuario")
            ' Group grants count only where the group's permit flag is 1. The group codes come
            ' from the user's rows in dbREL_GROUP_USER.
            sql.AppendLine("SELECT PROJECT_CODE AS projectid INTO #gp FROM dbPROJECT_PERMIT_GROUPS INNER JOIN #UserGroups ON permit = 1 AND GROUP_CODE = GROUP_NAME ")
            ' UNION merges direct and group grants without duplicates. A project granted both ways
            ' yields one projectid.
            sql.AppendLine("SELECT projectid INTO #p FROM #up UNION SELECT projectid FROM #gp")
            ' Temporary tables take tempdb's collation, so the key comparison is forced to the
            ' database default. Without it, a collation mismatch between #p and dbPROJECTS could
            ' make the join fail.
            sql.AppendLine("SELECT dbP.PROJECTID,dbP.PROJECTNAME,dbP.PROJECTKEY INTO #projects FROM #p INNER JOIN dbPROJECTS AS dbP ON #p.projectid COLLATE DATABASE_DEFAULT = dbP.PROJECTKEY ")
            ' The SELECT is the batch's only result set. The temporary tables are dropped
            ' afterwards so the session can run the batch again without name clashes.
            sql.AppendLine("SELECT * FROM #projects")
            sql.AppendLine("DROP TABLE #UserGroups")
            sql.AppendLine("DROP TABLE #up")
            sql.AppendLine("DROP TABLE #gp")
            sql.AppendLine("DROP TABLE #p")
            sql.AppendLine("DROP TABLE #projects")

            Dim dt As DataTable = DataAccess.SqlHelper.ExecuteDatatable(sql.ToString, ConnectionString)
            Return dt

        Catch ex As Exception
            Throw New Exception(String.Format("GetProjectsByUser: {0}", ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Looks up a project by key in the corporate database, not the instance connection. Returns
    ''' the first matching row, or Nothing when there is no match.
    ''' </summary>
    Public Function GetProjectByKey(ByVal ProjectKey As String) As DataRow
        Try
            Dim sql As String = String.Format("SELECT * FROM dbPROJECTS WHERE PROJECTKEY = '{0}'", SqlText(ProjectKey))
            ' The connection comes from CONFIG_CORP, so neither ConnectionString nor any argument
            ' affects where this query runs.
            Dim dt As DataTable = DataAccess.SqlHelper.ExecuteDatatable(sql, [GLOBAL].CONFIG_CORP.DbMinetraConnectionString)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then Return dt.Rows(0)
            Return Nothing
        Catch ex As Exception
            Throw New Exception(String.Format("GetProjectByKey: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Runs the stored procedure configured for ReportName for a single invoice UUID and returns
    ''' its rows. An empty NewConnectionString falls back to the instance connection.
    ''' </summary>
    Public Function GetPartidasUserAndProjectsAndUUID(ByVal Empresa As String, ByVal UUID As String, ByVal ProjectId As Integer, ByVal ProjectKey As String, ByVal NewConnectionString As String) As DataTable
        Try
            If String.IsNullOrEmpty(NewConnectionString) Then NewConnectionString = Me.ConnectionString
            Dim BL_Report As New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL With {.ConnectionString = NewConnectionString}
            ' The report definition is read through the same connection, so each database can map
            ' ReportName to its own stored procedure.
            Dim oReport As CoreFoundation.eBook.EntityObjects.CLS_ReportInfo = BL_Report.GetReport(ReportName)
            ' The four parameter names match the variables that the GetReportString script reads
            ' without declaring: @EMPRESA, @UUID, @PROJECTID and @PROJECTKEY.
            Dim prms As New Hashtable
            prms.Add("@EMPRESA", Empresa)
            prms.Add("@UUID", UUID)
            prms.Add("@PROJECTID", ProjectId)
            prms.Add("@PROJECTKEY", ProjectKey)
            Dim z As String = oReport.StoredProcedure.ToString
            ' The stored procedure named in the report definition is executed with the hashtable
            ' of parameters, and 999 is passed as the final argument.
            Dim dt As DataTable = PROCNASA.DataAccess.SqlHelper.GetTableFromStoredProcedure(oReport.StoredProcedure, prms, NewConnectionString, 999)
            Return dt
        Catch ex As Exception
            Throw New Exception(String.Format("GetPartidasUserAndProjectsAndUUID: {0}", ex.Message))
        End Try
    End Function

    Public Function GetReportString() As String
        Dim result As String = String.Empty

        Try
            ' The .NET side resolves only the chart-of-accounts table name, which is formatted
            ' into the text below. Every other table name is resolved by the script itself when it
            ' runs.
            Dim bdminetra As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            Dim ECTACONTABLE As String = bdminetra.GetHeaderTableName("ECUENTACONTABLE")

            Dim sql As New System.Text.StringBuilder

            sql.AppendLine("")
            ' These statements sit inside a T-SQL block comment, so they have no effect. The four
            ' variables must come from the surrounding procedure or caller.
            sql.AppendLine("/*SET @EMPRESA ='LORVAVEX'")
            sql.AppendLine("SET @UUID ='157131be-bc11-460b-959a-a4dc88fc2e00'")
            sql.AppendLine("SET @PROJECTID =122")
            sql.AppendLine("SET @PROJECTKEY ='AAAA'*/")
            sql.AppendLine()
            sql.AppendLine("DECLARE @GMAESTRA NVARCHAR(50)")
            sql.AppendLine("DECLARE @GCONTROL NVARCHAR(50)")
            sql.AppendLine("DECLARE @COM_PARTIDA NVARCHAR(50)")
            sql.AppendLine("DECLARE @PROVEEDORES NVARCHAR(50)")
            sql.AppendLine("DECLARE @GTRASLADO NVARCHAR(50)")
            sql.AppendLine("DECLARE @GRETENCIONES NVARCHAR(50)")
            sql.AppendLine("DECLARE @ECONFIGGRALNAME NVARCHAR(50)")
            sql.AppendLine("DECLARE @COM_CONCEPTOSGASTOSNAME NVARCHAR(50)")
            sql.AppendLine("DECLARE @COM_CENTROSCOSTONAME NVARCHAR(50)")

            sql.AppendLine("DECLARE @SQL NVARCHAR(MAX)")
            sql.AppendLine("DECLARE @NUM_DOC INT")
            ' Tax totals per type. They start at 0 and stay 0 when the invoice has no tax rows of
            ' that type.
            sql.AppendLine("DECLARE @RET_IVA DECIMAL(19,2)")
            sql.AppendLine("DECLARE @RET_ISR DECIMAL(19,2)")
            sql.AppendLine("DECLARE @RETI_IESP DECIMAL(19,2)")
            sql.AppendLine("DECLARE @TRAS_IVA DECIMAL(19,2)")
            sql.AppendLine("DECLARE @TRAS_IEPS DECIMAL(19,2)")

            sql.AppendLine("DECLARE @CON_RET_IVA NVARCHAR(3000)")
            sql.AppendLine("DECLARE @CON_RET_ISR NVARCHAR(3000)")

            sql.AppendLine("DECLARE @CTACONTABLE_IVA_TRAS NVARCHAR(20)")
            sql.AppendLine("DECLARE @CTACONTABLE_IVA_RET NVARCHAR(20)")
            sql.AppendLine("DECLARE @CTACONTABLE_ISR_RET NVARCHAR(20)")
            sql.AppendLine("DECLARE @CONCEPTOPARTIDA NVARCHAR(MAX)")

            sql.AppendLine("DECLARE @CTACONTABLE_IVA_CG NVARCHAR(20)")
            sql.AppendLine("DECLARE @CTACONTABLE_IVA_RET_CG NVARCHAR(20)")
            sql.AppendLine("DECLARE @CTACONTABLE_ISR_RET_CG NVARCHAR(20)")

            sql.AppendLine()
            ' The initial 0 matters: a later SELECT assignment that finds no row leaves the
            ' variable unchanged, and the IF tests compare these values with 0.
            sql.AppendLine("SET @RET_IVA=0")
            sql.AppendLine("SET @RET_ISR =0")
            sql.AppendLine("SET @RETI_IESP =0")
            sql.AppendLine("SET @TRAS_IVA =0")
            sql.AppendLine("SET @TRAS_IEPS =0")
            sql.AppendLine()
            ' Account and label variables start as empty strings rather than NULL, so the <>''
            ' tests and string concatenations later in the script behave predictably.
            sql.AppendLine("SET @CTACONTABLE_IVA_TRAS =''")
            sql.AppendLine("SET @CTACONTABLE_IVA_RET =''")
            sql.AppendLine("SET @CTACONTABLE_ISR_RET =''")
            sql.AppendLine("SET @CTACONTABLE_IVA_RET_CG=''")
            sql.AppendLine("SET @CTACONTABLE_ISR_RET_CG=''")
            sql.AppendLine("SET @CON_RET_ISR =''")
            sql.AppendLine("SET @CON_RET_IVA =''")
            sql.AppendLine("SET @CONCEPTOPARTIDA=''")
            sql.AppendLine()
            ' #IMP_TRAS and #IMP_RET hold one summed amount per tax clave. #RESULT collects the
            ' entry lines that the batch finally returns.
            sql.AppendLine("CREATE TABLE #IMP_TRAS(IMPORTE DECIMAL(19,2), CLAVE NVARCHAR(10), IDCOMPROBANTE INT)")
            sql.AppendLine("CREATE TABLE #IMP_RET(IMPORTE DECIMAL(19,2), CLAVE NVARCHAR(10), IDCOMPROBANTE INT)")
            ' ID orders the lines. IMPUESTO tags each line as C, P, IVA16, IVARET or ISRRET, and
            ' the cursor below uses that tag to choose accounts.
            sql.AppendLine("CREATE TABLE #RESULT(ID INT,EMPRESA NVARCHAR(MAX), UUIDXML NVARCHAR(50), ORDENCOMPRA NVARCHAR(50), PARTIDA NVARCHAR(50), FECHA DATETIME,CENTROCOSTO NVARCHAR(50), CUENTA NVARCHAR(50),NOMBRECUENTA NVARCHAR(MAX), DEPTO NVARCHAR(50), CARGOS DECIMAL(19,2), CREDITOS DECIMAL(19,2), SERIEREFERENCIA NVARCHAR(100),REFERN NVARCHAR(100), REFERC NVARCHAR(MAX), PROJECTID INT , PROJECTKEY NVARCHAR(10), IMPUESTO NVARCHAR(100), CONCEPTO NVARCHAR(MAX), FHAPAGO DATETIME,TIPODOC FLOAT, NODOC FLOAT, IDSUPPLIER FLOAT,IDGRUPO FLOAT,UUID NVARCHAR(50))")
            sql.AppendLine()
            ' Each logical block name maps to its physical table through the first active
            ' DBCONF_BLOQ row. If a block is missing, the variable is NULL, and any @SQL built
            ' from it becomes NULL.
            sql.AppendLine("SET @GMAESTRA = (SELECT TAB_ENC FROM DBMAESTRA WHERE CVE_BLOQ =( SELECT TOP 1 CVE_BLOQ FROM DBCONF_BLOQ WHERE DES_BLOQ='gMaestra' AND ESTATUS='A'));")
            sql.AppendLine("SET @GCONTROL = (SELECT TAB_ENC FROM DBMAESTRA WHERE CVE_BLOQ =( SELECT TOP 1 CVE_BLOQ FROM DBCONF_BLOQ WHERE DES_BLOQ='gControlOrdenCompra' AND ESTATUS='A'));")
            sql.AppendLine("SET @COM_PARTIDA = (SELECT TAB_ENC FROM DBMAESTRA WHERE CVE_BLOQ =( SELECT TOP 1 CVE_BLOQ FROM DBCONF_BLOQ WHERE DES_BLOQ='COM_Partidas' AND ESTATUS='A'));")
            sql.AppendLine("SET @PROVEEDORES = (SELECT TAB_ENC FROM DBMAESTRA WHERE CVE_BLOQ =( SELECT TOP 1 CVE_BLOQ FROM DBCONF_BLOQ WHERE DES_BLOQ='eSupplier' AND ESTATUS='A'));")
            sql.AppendLine("SET @GTRASLADO = (SELECT TAB_ENC FROM DBMAESTRA WHERE CVE_BLOQ =( SELECT TOP 1 CVE_BLOQ FROM DBCONF_BLOQ WHERE DES_BLOQ='gTraslados' AND ESTATUS='A'));")
            sql.AppendLine("SET @GRETENCIONES = (SELECT TAB_ENC FROM DBMAESTRA WHERE CVE_BLOQ =( SELECT TOP 1 CVE_BLOQ FROM DBCONF_BLOQ WHERE DES_BLOQ='gRetenciones' AND ESTATUS='A'));")
            sql.AppendLine("SET @ECONFIGGRALNAME = (SELECT TAB_ENC FROM DBMAESTRA WHERE CVE_BLOQ =( SELECT TOP 1 CVE_BLOQ FROM DBCONF_BLOQ WHERE DES_BLOQ='eConfigGral' AND ESTATUS='A'));")
            sql.AppendLine("SET @COM_CONCEPTOSGASTOSNAME = (SELECT TAB_ENC FROM DBMAESTRA WHERE CVE_BLOQ =( SELECT TOP 1 CVE_BLOQ FROM DBCONF_BLOQ WHERE DES_BLOQ='COM_ConceptosGastos' AND ESTATUS='A'));")
            sql.AppendLine("SET @COM_CENTROSCOSTONAME = (SELECT TAB_ENC FROM DBMAESTRA WHERE CVE_BLOQ =( SELECT TOP 1 CVE_BLOQ FROM DBCONF_BLOQ WHERE DES_BLOQ='COM_CENTROSCOSTOS' AND ESTATUS='A'));")
            sql.AppendLine()
            ' Dynamic SQL is needed because the table name is in a variable. The invoice's NUM_DOC
            ' comes back through an output parameter and keys the tax tables below.
            sql.AppendLine("SET @SQL ='SELECT @NUM_DOC = NUM_DOC FROM '+@GMAESTRA+' WHERE UUID ='''+REPLACE(@UUID,'''','''''')+''' AND NUM_DOC >0'")
            sql.AppendLine("EXECUTE SP_EXECUTESQL @SQL,N' @NUM_DOC INT output',@NUM_DOC = @NUM_DOC output")
            sql.AppendLine()
            ' Sums the transferred taxes of the invoice per clave. For example, two rows of clave
            ' 002 worth 80 and 80 insert one row of 160. GROUP BY yields no row when a clave has
            ' none.
            sql.AppendLine("SET @SQL='INSERT INTO #IMP_TRAS SELECT SUM(ISNULL(I.IMPORTE,0)),''002'', I.IDCOMPROBANTE  FROM '+@GTRASLADO+' I WHERE I.IDCOMPROBANTE='+CAST(@NUM_DOC AS NVARCHAR(50))+ ' AND CLAVE_IMPUESTO=''002'' GROUP BY I.IDCOMPROBANTE ' + CHAR(13) ---IVA")
            sql.AppendLine("SET @SQL= @SQL + 'UNION' + CHAR(13)")
            sql.AppendLine("SET @SQL= @SQL + 'SELECT SUM(ISNULL(I.IMPORTE,0)),''003'', I.IDCOMPROBANTE  FROM '+@GTRASLADO+' I WHERE I.IDCOMPROBANTE='+CAST(@NUM_DOC AS NVARCHAR(50))+ ' AND CLAVE_IMPUESTO=''003''  GROUP BY I.IDCOMPROBANTE ' + CHAR(13)  ---IEPS")
            sql.AppendLine("EXECUTE SP_EXECUTESQL @SQL")
            sql.AppendLine()
            ' Same summing for withheld taxes, covering claves 001, 002 and 003 from the
            ' retentions table.
            sql.AppendLine("SET @SQL='INSERT INTO #IMP_RET SELECT SUM(ISNULL(I.IMPORTE,0)),''001'', I.IDCOMPROBANTE  FROM '+@GRETENCIONES+' I WHERE I.IDCOMPROBANTE='+CAST(@NUM_DOC AS NVARCHAR(50))+ ' AND CLAVE_IMPUESTO=''001'' GROUP BY I.IDCOMPROBANTE ' + CHAR(13) ---ISR")
            sql.AppendLine("SET @SQL= @SQL + 'UNION' + CHAR(13)")
            sql.AppendLine("SET @SQL= @SQL + 'SELECT SUM(ISNULL(I.IMPORTE,0)),''002'', I.IDCOMPROBANTE  FROM '+@GRETENCIONES+' I WHERE I.IDCOMPROBANTE='+CAST(@NUM_DOC AS NVARCHAR(50))+ ' AND CLAVE_IMPUESTO=''002''  GROUP BY I.IDCOMPROBANTE ' + CHAR(13)  ---IVA")
            sql.AppendLine("SET @SQL= @SQL + 'UNION' + CHAR(13)")
            sql.AppendLine("SET @SQL= @SQL + 'SELECT SUM(ISNULL(I.IMPORTE,0)),''003'', I.IDCOMPROBANTE  FROM '+@GRETENCIONES+' I WHERE I.IDCOMPROBANTE='+CAST(@NUM_DOC AS NVARCHAR(50))+ ' AND CLAVE_IMPUESTO=''003''  GROUP BY I.IDCOMPROBANTE ' + CHAR(13)  ---IEPS")
            sql.AppendLine("EXECUTE SP_EXECUTESQL @SQL")
            sql.AppendLine()
            ' Copies each summed amount into its scalar. A clave that was absent leaves its
            ' variable at 0.
            sql.AppendLine("SELECT @TRAS_IVA = IMPORTE FROM #IMP_TRAS WHERE CLAVE ='002'")
            sql.AppendLine("SELECT @TRAS_IEPS  = IMPORTE  FROM #IMP_TRAS WHERE CLAVE ='003'")
            sql.AppendLine("SELECT @RET_ISR= IMPORTE FROM #IMP_RET WHERE CLAVE ='001'")
            sql.AppendLine("SELECT @RET_IVA= IMPORTE FROM #IMP_RET WHERE CLAVE ='002'")
            sql.AppendLine("SELECT @RETI_IESP = IMPORTE FROM #IMP_RET WHERE CLAVE ='003'")
            sql.AppendLine()
            ' Chooses the labels appended to retention references. With ISR and IVA both withheld,
            ' the honorarios labels are used. With only IVA withheld, the 16% label is used. With
            ' only ISR withheld, both labels stay empty.
            sql.AppendLine("IF(@RET_ISR>0 AND @RET_IVA>0) BEGIN")
            sql.AppendLine("	SET @CON_RET_IVA='RETENCION IVA HONORARIOS'")
            sql.AppendLine("	SET @CON_RET_ISR ='RETENCION ISR 10% HONORARIOS'")
            sql.AppendLine("END ELSE BEGIN")
            sql.AppendLine("	IF(@RET_ISR=0 AND @RET_IVA>0) BEGIN")
            sql.AppendLine("		SET @CON_RET_IVA='RETENCION IVA 16%'")
            sql.AppendLine("		SET @CON_RET_ISR =''")
            sql.AppendLine("	END")
            sql.AppendLine("END")
            sql.AppendLine()
            ' Reads the default accounts for transferred IVA, withheld ISR and withheld IVA from
            ' the first active general-configuration row.
            sql.AppendLine("SET @SQL='SELECT TOP 1 @CTACONTABLE_IVA_TRAS1=CveCtaIva16,@CTACONTABLE_ISR_RET1= CveCtaISR ,@CTACONTABLE_IVA_RET1=CveCtaIvaRetenido  FROM '+@ECONFIGGRALNAME+' WHERE NUM_DOC >0'")
            sql.AppendLine("EXECUTE SP_EXECUTESQL @SQL,N'@CTACONTABLE_IVA_TRAS1 NVARCHAR(20) output,@CTACONTABLE_IVA_RET1 NVARCHAR(20) output, @CTACONTABLE_ISR_RET1 NVARCHAR(20) output',@CTACONTABLE_IVA_TRAS1 = @CTACONTABLE_IVA_TRAS output,@CTACONTABLE_IVA_RET1 = @CTACONTABLE_IVA_RET output, @CTACONTABLE_ISR_RET1 =@CTACONTABLE_ISR_RET output")
            sql.AppendLine()
            ' Builds a single INSERT ... SELECT whose UNION branches each contribute one kind of
            ' line. The optional retention branches are appended to @SQL before it runs.
            sql.AppendLine("SET @SQL='INSERT INTO #RESULT'+ CHAR(13) ")
            sql.AppendLine("SET @SQL= @SQL + 'SELECT 1,'''+REPLACE(@EMPRESA,'''','''''') +''',M.UUID, OC.NODEORDEN, OC.NODEPEDIDO, M.FECHATIMBRADO,PT.CENTROCOSTO,CASE WHEN ISNULL(PT.CTACONTABLE,'''')='''' THEN ''0'' ELSE PT.CTACONTABLE END,PT.CONGASTO,'''' , M.SUBTOTAL,0,M.SERIE,M.FOLIO,PT.NUMEROORDENCOMPRA + ''/'' + PT.NUMEROPARTIDA + ''/''+ PT.CONGASTO,'+ CAST(@PROJECTID AS NVARCHAR(50)) +','''+ REPLACE(@PROJECTKEY,'''','''''') +''',''C'',PT.CONGASTO,NULL,0,0,0,0,M.UUID")
            sql.AppendLine("FROM '+@GMAESTRA+' M")
            sql.AppendLine("--LEFT OUTER JOIN '+@PROVEEDORES+' P ON M.RFCEMISOR  = P.RFC  AND P.NUM_DOC > 0")
            sql.AppendLine("LEFT OUTER JOIN '+@GCONTROL+' OC ON M.UUID = OC.UUID  AND OC.NUM_DOC >0")
            sql.AppendLine("LEFT OUTER JOIN '+@COM_PARTIDA+' PT ON M.UUID = PT.UUIDFACTURA AND PT.NUM_DOC >0")
            ' Unlike the month query, this one filters on the single @UUID, so every line belongs
            ' to one invoice. There is one line per matching partida row.
            sql.AppendLine("WHERE M.NUM_DOC >0 AND M.TIPOCOMPROBANTE <>''PAGO'' AND M.ORIGEN =''PROVEEDORES'' AND M.UUID = OC.UUID AND OC.ESTATUS =2 AND M.UUID ='''+ REPLACE(@UUID,'''','''''') +'''")
            sql.AppendLine("UNION")
            sql.AppendLine("SELECT 2,'''+REPLACE(@EMPRESA,'''','''''') +''',M.UUID, OC.NODEORDEN, OC.NODEPEDIDO, M.FECHATIMBRADO,'''',CASE WHEN ISNULL(P.CVECTACONTABLE,'''')='''' THEN ''0'' ELSE P.CVECTACONTABLE END,'''',''50'',0, M.TOTAL,M.SERIE,M.FOLIO,PT.NUMEROORDENCOMPRA + ''/'' + PT.NUMEROPARTIDA + ''/''+ M.RFCEMISOR,'+ CAST(@PROJECTID AS NVARCHAR(50)) +','''+ REPLACE(@PROJECTKEY,'''','''''') +''',''P'','''',NULL,0,0,0,0,M.UUID")
            sql.AppendLine("FROM '+@GMAESTRA+' M")
            sql.AppendLine("LEFT OUTER JOIN '+@PROVEEDORES+' P ON M.RFCEMISOR  = P.RFC  AND P.NUM_DOC > 0")
            sql.AppendLine("LEFT OUTER JOIN '+@GCONTROL+' OC ON M.UUID = OC.UUID  AND OC.NUM_DOC >0")
            sql.AppendLine("LEFT OUTER JOIN '+@COM_PARTIDA+' PT ON M.UUID = PT.UUIDFACTURA AND PT.NUM_DOC >0")
            sql.AppendLine("WHERE M.NUM_DOC >0 AND M.TIPOCOMPROBANTE <>''PAGO'' AND M.ORIGEN =''PROVEEDORES'' AND P.NUM_DOC >0 AND M.UUID = OC.UUID AND OC.ESTATUS =2 AND M.UUID ='''+REPLACE(@UUID,'''','''''') +'''")
            sql.AppendLine("UNION")
            sql.AppendLine("SELECT 3,'''+REPLACE(@EMPRESA,'''','''''') +''',M.UUID, OC.NODEORDEN, OC.NODEPEDIDO, M.FECHATIMBRADO,PT.CENTROCOSTO,'''+REPLACE(@CTACONTABLE_IVA_TRAS,'''','''''')+''','''','''',M.IVA,0,M.SERIE,M.FOLIO,PT.NUMEROORDENCOMPRA + ''/'' + PT.NUMEROPARTIDA + ''/IVA ACREDITABLE 16%'','+ CAST(@PROJECTID AS NVARCHAR(50)) +','''+ REPLACE(@PROJECTKEY,'''','''''') +''',''IVA16'','''',NULL,0,0,0,0,M.UUID")
            sql.AppendLine("FROM '+@GMAESTRA+' M")
            sql.AppendLine("--LEFT OUTER JOIN '+@PROVEEDORES+' P ON M.RFCEMISOR  = P.RFC  AND P.NUM_DOC > 0")
            sql.AppendLine("LEFT OUTER JOIN '+@GCONTROL+' OC ON M.UUID = OC.UUID  AND OC.NUM_DOC >0")
            sql.AppendLine("LEFT OUTER JOIN '+@COM_PARTIDA+' PT ON M.UUID = PT.UUIDFACTURA AND PT.NUM_DOC >0")
            sql.AppendLine("WHERE M.NUM_DOC >0 AND M.TIPOCOMPROBANTE <>''PAGO'' AND M.ORIGEN =''PROVEEDORES'' AND M.UUID = OC.UUID AND OC.ESTATUS =2 AND M.UUID ='''+REPLACE(@UUID,'''','''''') +'''' + CHAR(13) ")
            sql.AppendLine()
            ' Row 4 is appended when IVA is retained, and row 5 when ISR is retained. With
            ' neither retained, no retention row is produced.
            sql.AppendLine("IF(@RET_IVA>0) BEGIN	")
            sql.AppendLine("	SET @SQL= @SQL+'UNION '+ CHAR(13) ")
            ' The withheld IVA amount is cast into the text as a constant credit, and the account
            ' starts as '0' until the cursor replaces it.
            sql.AppendLine("	SET @SQL= @SQL+	'SELECT 4,'''+REPLACE(@EMPRESA,'''','''''') +''',M.UUID, OC.NODEORDEN, OC.NODEPEDIDO, M.FECHATIMBRADO,PT.CENTROCOSTO,''0'','''','''',0, '+ CAST(@RET_IVA AS NVARCHAR(50))+',M.SERIE,M.FOLIO,PT.NUMEROORDENCOMPRA + ''/'' + PT.NUMEROPARTIDA + ''/''+ '''+REPLACE(@CON_RET_IVA,'''','''''')+''','+ CAST(@PROJECTID AS NVARCHAR(50)) +','''+ REPLACE(@PROJECTKEY,'''','''''') +''',''IVARET'','''',NULL,0,0,0,0,M.UUID")
            sql.AppendLine("	FROM '+@GMAESTRA+' M")
            sql.AppendLine("	--LEFT OUTER JOIN '+@PROVEEDORES+' P ON M.RFCEMISOR  = P.RFC  AND P.NUM_DOC > 0")
            sql.AppendLine("	LEFT OUTER JOIN '+@GCONTROL+' OC ON M.UUID = OC.UUID  AND OC.NUM_DOC >0")
            sql.AppendLine("	LEFT OUTER JOIN '+@COM_PARTIDA+' PT ON M.UUID = PT.UUIDFACTURA AND PT.NUM_DOC >0")
            sql.AppendLine("	WHERE M.NUM_DOC >0 AND M.TIPOCOMPROBANTE <>''PAGO'' AND M.ORIGEN =''PROVEEDORES'' AND M.UUID = OC.UUID AND OC.ESTATUS =2 AND M.UUID ='''+REPLACE(@UUID,'''','''''') +'''' + CHAR(13) ")
            sql.AppendLine("END")
            sql.AppendLine()
            sql.AppendLine("IF(@RET_ISR>0) BEGIN	")
            sql.AppendLine("	SET @SQL= @SQL+'UNION '+ CHAR(13)	")
            ' Mirrors the IVA branch for withheld ISR. If ISR is withheld without IVA,
            ' @CON_RET_ISR is still empty, so the reference ends with a bare slash.
            sql.AppendLine("	SET @SQL= @SQL+	'SELECT 5,'''+REPLACE(@EMPRESA,'''','''''') +''',M.UUID, OC.NODEORDEN, OC.NODEPEDIDO, M.FECHATIMBRADO,PT.CENTROCOSTO,''0'','''','''',0, '+ CAST(@RET_ISR AS NVARCHAR(50))+',M.SERIE,M.FOLIO,PT.NUMEROORDENCOMPRA + ''/'' + PT.NUMEROPARTIDA + ''/''+ '''+REPLACE(@CON_RET_ISR,'''','''''')+''','+ CAST(@PROJECTID AS NVARCHAR(50)) +','''+ REPLACE(@PROJECTKEY,'''','''''') +''',''ISRRET'','''',NULL,0,0,0,0,M.UUID")
            sql.AppendLine("	FROM '+@GMAESTRA+' M")
            sql.AppendLine("	--LEFT OUTER JOIN '+@PROVEEDORES+' P ON M.RFCEMISOR  = P.RFC  AND P.NUM_DOC > 0")
            sql.AppendLine("	LEFT OUTER JOIN '+@GCONTROL+' OC ON M.UUID = OC.UUID  AND OC.NUM_DOC >0")
            sql.AppendLine("	LEFT OUTER JOIN '+@COM_PARTIDA+' PT ON M.UUID = PT.UUIDFACTURA AND PT.NUM_DOC >0")
            sql.AppendLine("	WHERE M.NUM_DOC >0 AND M.TIPOCOMPROBANTE <>''PAGO'' AND M.ORIGEN =''PROVEEDORES'' AND M.UUID = OC.UUID AND OC.ESTATUS =2 AND M.UUID ='''+REPLACE(@UUID,'''','''''') +'''' + CHAR(13) ")
            sql.AppendLine("END")
            ' Only after this runs does #RESULT contain lines. Every step below reads or rewrites
            ' those rows.
            sql.AppendLine("EXECUTE SP_EXECUTESQL @SQL")
            sql.AppendLine()
            ' Takes the expense concept from a C line. If several C lines exist, the assignment
            ' keeps the value from one of them.
            sql.AppendLine("SELECT @CONCEPTOPARTIDA = CONCEPTO FROM #RESULT WHERE IMPUESTO ='C'")
            sql.AppendLine()
            ' Looks up concept-specific retention accounts by matching the concept description. If
            ' no row matches, both outputs keep their empty starting values.
            sql.AppendLine("SET @SQL='SELECT TOP 1 @CTACONTABLE_ISR_RET_CG1=CTACONTABLERETISR,@CTACONTABLE_IVA_RET_CG1= CTACONTABLERETIVA  FROM '+@COM_CONCEPTOSGASTOSNAME+' WHERE NUM_DOC >0 AND DESCRIPCION='''+REPLACE(@CONCEPTOPARTIDA,'''','''''')+''''")
            sql.AppendLine("EXECUTE SP_EXECUTESQL @SQL,N'@CTACONTABLE_ISR_RET_CG1 NVARCHAR(20) output,@CTACONTABLE_IVA_RET_CG1 NVARCHAR(20) output',@CTACONTABLE_ISR_RET_CG1 = @CTACONTABLE_ISR_RET_CG output,@CTACONTABLE_IVA_RET_CG1 = @CTACONTABLE_IVA_RET_CG output")
            sql.AppendLine()

            sql.AppendLine("DECLARE @IMPUESTO NVARCHAR(20)")
            sql.AppendLine("DECLARE @CUENTA NVARCHAR(20)")
            sql.AppendLine("DECLARE @NOMBRECUENTA NVARCHAR(MAX)")
            sql.AppendLine("DECLARE @CENTROCOSTO NVARCHAR(50)")
            sql.AppendLine("DECLARE @CTACENTROCOSTO NVARCHAR(50)")
            sql.AppendLine("DECLARE @CENTROCOSTOTMP NVARCHAR(50)")
            sql.AppendLine("DECLARE @DEPTO NVARCHAR(50)")

            sql.AppendLine("SET @NOMBRECUENTA=''")
            sql.AppendLine("SET @CENTROCOSTO= ''")
            sql.AppendLine("SET @CENTROCOSTOTMP= ''")
            sql.AppendLine("SET @DEPTO=''")
            sql.AppendLine("SET @CTACENTROCOSTO=''")
            sql.AppendLine()
            ' The first non-empty cost center, in ID order, stands for the whole invoice. Its
            ' account becomes the department of every line that has a cost center.
            sql.AppendLine("SELECT TOP 1 @CENTROCOSTOTMP = CENTROCOSTO FROM #RESULT WHERE ISNULL(CENTROCOSTO,'')<>'' ORDER BY ID ")
            sql.AppendLine()
            sql.AppendLine("SET @SQL='SELECT TOP 1 @CENTROCOSTO1=CTACONTABLE FROM '+@COM_CENTROSCOSTONAME+' WHERE NUM_DOC >0 AND CLAVE='''+REPLACE(@CENTROCOSTOTMP,'''','''''')+''''")
            sql.AppendLine("EXECUTE SP_EXECUTESQL @SQL,N'@CENTROCOSTO1 NVARCHAR(50) OUTPUT',@CENTROCOSTO1 = @CTACENTROCOSTO OUTPUT")

            sql.AppendLine()
            ' Walks every #RESULT line to set its department and account name, and to fill in the
            ' retention accounts.
            sql.AppendLine("DECLARE Partidas_cursor CURSOR FOR  ")
            sql.AppendLine("SELECT IMPUESTO, CUENTA,CENTROCOSTO FROM #RESULT ")
            sql.AppendLine("OPEN Partidas_cursor ")
            sql.AppendLine("FETCH NEXT FROM Partidas_cursor INTO @IMPUESTO,@CUENTA,@CENTROCOSTO ")
            sql.AppendLine("IF @@FETCH_STATUS <> 0  ")
            sql.AppendLine("    PRINT '<<None>>' ")
            sql.AppendLine("WHILE @@FETCH_STATUS = 0 ")
            sql.AppendLine("BEGIN ")
            sql.AppendLine()
            sql.AppendLine("	IF ISNULL(@CENTROCOSTO,'')<>'' BEGIN")
            sql.AppendLine("		SET @DEPTO=@CTACENTROCOSTO")
            sql.AppendLine("	END ELSE BEGIN")
            sql.AppendLine("		SET @DEPTO='50'")
            sql.AppendLine("	END")
            sql.AppendLine()
            ' Clearing the name first stops the previous line's description from carrying over
            ' when this account has no match in the chart of accounts.
            sql.AppendLine("  SET @NOMBRECUENTA=''")
            sql.AppendLine(String.Format("  SELECT @NOMBRECUENTA= Descripcion FROM {0} WHERE NUM_DOC >0 AND CveCtaContable =@CUENTA", ECTACONTABLE))
            sql.AppendLine()
            ' The ISRRET account prefers the concept-specific account and otherwise uses the
            ' general-configuration one. The name is then looked up again for the account that was
            ' chosen.
            sql.AppendLine("	IF (@IMPUESTO ='ISRRET') BEGIN")
            sql.AppendLine("		IF (@CTACONTABLE_ISR_RET_CG<>'') BEGIN")
            sql.AppendLine("			SET @CUENTA= @CTACONTABLE_ISR_RET_CG")
            sql.AppendLine("			UPDATE #RESULT SET CUENTA =@CTACONTABLE_ISR_RET_CG, DEPTO = @DEPTO WHERE IMPUESTO ='ISRRET'")
            sql.AppendLine("		END ELSE BEGIN")
            sql.AppendLine("			SET @CUENTA= @CTACONTABLE_ISR_RET")
            sql.AppendLine("			UPDATE #RESULT SET CUENTA =@CTACONTABLE_ISR_RET, DEPTO = @DEPTO WHERE IMPUESTO ='ISRRET'")
            sql.AppendLine("		END	")
            sql.AppendLine(String.Format("		SELECT @NOMBRECUENTA= Descripcion FROM {0} WHERE NUM_DOC >0 AND CveCtaContable =@CUENTA", ECTACONTABLE))
            sql.AppendLine("	END")
            sql.AppendLine()
            ' Same choice for IVARET: a concept-specific account first, the general IVA-retained
            ' account otherwise.
            sql.AppendLine("	IF (@IMPUESTO ='IVARET') BEGIN")
            sql.AppendLine("		IF (@CTACONTABLE_IVA_RET_CG<>'')BEGIN")
            sql.AppendLine("			SET @CUENTA= @CTACONTABLE_IVA_RET_CG")
            sql.AppendLine("			UPDATE #RESULT SET CUENTA =@CTACONTABLE_IVA_RET_CG, DEPTO = @DEPTO WHERE IMPUESTO ='IVARET'")
            sql.AppendLine("		END ELSE BEGIN")
            sql.AppendLine("			SET @CUENTA= @CTACONTABLE_IVA_RET")
            sql.AppendLine("			UPDATE #RESULT SET CUENTA =@CTACONTABLE_IVA_RET, DEPTO = @DEPTO WHERE IMPUESTO ='IVARET'")
            sql.AppendLine("		END")
            sql.AppendLine(String.Format("		SELECT @NOMBRECUENTA= Descripcion FROM {0} WHERE NUM_DOC >0 AND CveCtaContable =@CUENTA", ECTACONTABLE))
            sql.AppendLine("	END")
            sql.AppendLine()
            sql.AppendLine("	UPDATE #RESULT SET NOMBRECUENTA = @NOMBRECUENTA WHERE CUENTA = @CUENTA AND ISNULL(NOMBRECUENTA,'')=''")
            ' Every line sharing this account takes the current department, so a later line with
            ' the same account overwrites the department set by an earlier one.
            sql.AppendLine("	UPDATE #RESULT SET DEPTO = @DEPTO WHERE CUENTA = @CUENTA")
            ' Resets the working variables so nothing leaks into the next fetched line.
            sql.AppendLine("	SET @CUENTA=''")
            sql.AppendLine("  SET @DEPTO=''")
            sql.AppendLine()
            sql.AppendLine("    FETCH NEXT FROM Partidas_cursor INTO @IMPUESTO,@CUENTA,@CENTROCOSTO")
            sql.AppendLine("    END")
            sql.AppendLine("CLOSE Partidas_cursor ")
            sql.AppendLine("DEALLOCATE Partidas_cursor ")
            sql.AppendLine()
            ' The batch's only result set is the lines ordered by ID. The temporary tables are
            ' then dropped so the same session can run the batch again.
            sql.AppendLine("SELECT * FROM #RESULT ORDER BY ID ")
            sql.AppendLine()
            sql.AppendLine("DROP TABLE #IMP_TRAS")
            sql.AppendLine("DROP TABLE #IMP_RET")
            sql.AppendLine("DROP TABLE #RESULT")

            ' Only the script text is returned. It executes only when some caller sends it to the
            ' server.
            result = sql.ToString
            Return result
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Writes the policy folio into the FOLIO_POLIZA variable row of the given session and returns
    ''' what ExecuteNonQuery reports.
    ''' </summary>
    Public Function UpdateVarCxpFolioPoliza(ByVal CxpFolioPolisa As Integer, ByVal SESSION_ID As Integer, Optional ByVal NewConnectionString As String = "") As Integer
        Try
            If String.IsNullOrEmpty(NewConnectionString) Then NewConnectionString = Me.ConnectionString
            Dim sql As New StringBuilder
            ' Both values are Integers, so formatting them needs no escaping. The folio is stored
            ' as quoted text in VAR_VALUE.
            sql.AppendLine(String.Format("UPDATE dbSessVars_DET SET VAR_VALUE ='{0}' WHERE VAR_NAME ='xGDC490010.FOLIO_POLIZA' AND SESSION_ID={1}", CxpFolioPolisa.ToString, SESSION_ID))
            Return DataAccess.SqlHelper.ExecuteNonQuery(sql.ToString, NewConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("UpdateVarCxpFolioPoliza: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored lines of one policy folio and labels them with company, order, partida and
    ''' project, under column names matching those of the GetReportString result.
    ''' </summary>
    Public Function GetPoliza(ByVal Empresa As String, ByVal FolioPoliza As Integer, ByVal PROJECTID As Integer, ByVal PROJECTKEY As String, ByVal UUID As String, Optional ByVal NewConnectionString As String = "") As DataTable
        Try
            Dim REsult As New DataTable
            Dim dtDatosOC As New DataTable
            Dim ORDENCOMPRA As String = ""
            Dim PARTIDA As String = ""

            If String.IsNullOrEmpty(NewConnectionString) Then NewConnectionString = Me.ConnectionString
            Dim BDCCEBOOK As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = NewConnectionString}
            Dim ePoliza As String = BDCCEBOOK.GetHeaderTableName("ePoliza")
            Dim gControlOrdenCompra As String = BDCCEBOOK.GetHeaderTableName("gControlOrdenCompra")


            ' The order and partida numbers come from the first purchase-order control row for the
            ' UUID.
            dtDatosOC = DataAccess.SqlHelper.ExecuteDatatable(String.Format("select top 1 NoDeOrden,NoDePedido from {0} where UUID ='{1}' and NUM_DOC >0", gControlOrdenCompra, SqlText(UUID)), NewConnectionString)
            ' When the UUID has no control row, ORDENCOMPRA and PARTIDA stay empty strings, and
            ' the policy lines are still returned.
            If Not dtDatosOC Is Nothing AndAlso dtDatosOC.Rows.Count > 0 Then
                ORDENCOMPRA = dtDatosOC.Rows(0)("NoDeOrden").ToString
                PARTIDA = dtDatosOC.Rows(0)("NoDePedido").ToString
            End If

            Dim sql As New StringBuilder
            ' Every line gets ID 0 and the same company, order and partida values. The aliases
            ' CARGOS, CREDITOS, REFERN and REFERC reuse the names of the GetReportString output.
            sql.AppendLine(String.Format("SELECT 0 AS ID,'{0}' AS EMPRESA,'{1}' AS ORDENCOMPRA,'{2}' AS PARTIDA, FECHADOCUMENTO AS FECHA, CVECTACONTABLE AS CUENTA,DESCRIPCUENTA AS NOMBRECUENTA, CVEDEPARTAMENTO AS DEPTO,CARGO  AS CARGOS, CREDITO AS CREDITOS,", SqlText(Empresa), SqlText(ORDENCOMPRA), SqlText(PARTIDA)))
            ' Placeholders are out of order on purpose: {2} is the folio, an unquoted Integer, and
            ' {3} is the resolved policy table name.
            sql.AppendLine(String.Format("SERIEREFERENCIA, NUMREFERENCIA AS REFERN, {0} AS PROJECTID,'{1}' AS PROJECTKEY, REFERENCIAMOVTO  AS REFERC FROM {3} WHERE NUM_DOC>0 AND FOLIOPOLIZA ={2}", PROJECTID, SqlText(PROJECTKEY), FolioPoliza, ePoliza))
            REsult = DataAccess.SqlHelper.ExecuteDatatable(sql.ToString, NewConnectionString)
            Return REsult
        Catch ex As Exception
            Throw New Exception(String.Format("GetPoliza: {0}", ex.Message))
        End Try
    End Function
End Class
End Namespace
