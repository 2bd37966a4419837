' Supplies the SQL text and report definitions behind the accounts-receivable and accounting
' reports. Most methods return either a script read from the embedded resources or a one-line
' EXECUTE of a stored procedure whose named parameters the caller must bind. DatosDeEmpresa and
' ConfigGeneralCXC look up a report definition by name through CLS_ReportBAL, refresh it,
' optionally save it and return its Id. GetPolizasXFechaConUUIDScript runs DDL against the system
' connection, and the Semaforo methods patch book-dependent placeholders into their scripts. No
' state is shared: each call builds its own business objects.
Namespace DataLayer
Public Class CLS_BasicCxCReportDAL
    'Constantes
    Public Const rptDatosDeEmpresa As String = "cxc_DatosDeEmpresa"
    Public Const rptConfigGeneral As String = "cxc_ConfigGeneral"


    ''' <summary>
    ''' Returns the resource text as is; calling ToString on a String returns the same string, so no
    ''' placeholder is replaced here.
    ''' </summary>
    Public Function GetAntiguedadSaldosPrincipalScript() As String
        Dim mySQL As String = My.Resources.script_cxcAntiguedadDeSaldosQueryPrincipal
        Return mySQL.ToString()
    End Function
    Public Function GetAntiguedaSaldosResumidoScript() As String
        Dim mySQL As New Text.StringBuilder
        mySQL.AppendLine("EXECUTE USP_RPT_cxcAntiguedadDeSaldosQueryPrincipal @CUENTA, @FHACORTE, @TIPODRIVER, @CORTE1, @CORTE2, @CORTE3")
        Return mySQL.ToString()
    End Function
    Public Function GetAntiguedaSaldosDetalladoScript() As String
        Dim mySQL As New Text.StringBuilder
        mySQL.AppendLine("EXEC USP_RPT_cxcAntiguedadDeSaldosQueryPrincipal @CUENTA, @FHACORTE, @TIPODRIVER, @CORTE1, @CORTE2, @CORTE3")
        Return mySQL.ToString()
    End Function
    Public Function GetAntiguedaSaldosDetalladoSinFactCerosScript() As String
        Dim mySQL As New Text.StringBuilder
        mySQL.AppendLine("EXECUTE USP_RPT_cxcAntiguedadDeSaldosQueryPrincipal @CUENTA, @FHACORTE, @TIPODRIVER, @CORTE1, @CORTE2, @CORTE3")
        Return mySQL.ToString()
    End Function
    Public Function GetEstadoDeCuentaDetalladoScript() As String
        Dim mySQL As New Text.StringBuilder
        mySQL.AppendLine("EXECUTE USP_RPT_cxcAntiguedadDeSaldosQueryPrincipal @CUENTA, @FHACORTE, @TIPODRIVER")
        Return mySQL.ToString()
    End Function
    Public Function GetEstadoDeCuentaDetalladoSinFactCerosScript() As String
        Dim mySQL As New Text.StringBuilder
        mySQL.AppendLine("EXECUTE USP_RPT_cxcAntiguedadDeSaldosQueryPrincipal @CUENTA, @FHACORTE, @TIPODRIVER")
        Return mySQL.ToString()
    End Function
    Public Function GetBalanzaComprobacionScript() As String
        Dim mySQL As String = My.Resources.script_cxcBalanzaDeComprobacion
        Return mySQL.ToString()
    End Function

    Public Function GetBalanzaComprobacionAnualScript() As String
        Dim mySQL As String = My.Resources.script_cxcBalanzaDeComprobacionAnual
        Return mySQL.ToString()
    End Function
    ''' <summary>
    ''' The Balanza scripts are returned unchanged, with no table-name substitution, unlike the
    ''' Semaforo methods below.
    ''' </summary>
    Public Function BalanzaAgrupadaSAT() As String
        Dim mySQL As String = My.Resources.script_BalanzaAgrupadaSAT
        Return mySQL.ToString()
    End Function
    Public Function BalanzaAgrupadaSAT2() As String
        Dim mySQL As String = My.Resources.script_BalanzaAgrupadaSAT2
        Return mySQL.ToString()
    End Function
    Public Function BalanzaAgrupadaSATSumarizadaNivelX() As String
        Dim mySQL As String = My.Resources.script_BalanzaAgrupadaSATSumarizadaNivelX
        Return mySQL.ToString()
    End Function
    Public Function GetAuxiliarDecuentasMensualScript() As String
        Dim mySQL As String = My.Resources.script_cxcAuxiliarDeCuentas
        Return mySQL
    End Function

    Public Function GetAuxiliarDeCuentasAniosSccript() As String
        Dim mySQL As String = My.Resources.script_cxcAuxiliarDeCuentasAnual
        Return mySQL.ToString()
    End Function
    Public Function GetAuxiliarMensualDeptoNivelScript() As String
        Dim mySQL As String = My.Resources.script_cxcAuxiliarCuentasDeptoNivel
        Return mySQL.ToString()
    End Function

    Public Function GetAuxiliarAnualDeptoNivelScript() As String
        Dim mySQL As String = My.Resources.script_cxcAuxCuentasAnioDeptoNivel
        Return mySQL.ToString()
    End Function

#Region "Reportes de Configuracion"
    ''' <summary>
    ''' Refreshes the stored report definition for company data and returns its Id. An existing
    ''' definition with Id 12 returns 12 whether or not it is saved. A new definition returns Save's
    ''' result, or 0 when ActualizarPorChk is false.
    ''' </summary>
    Public Function DatosDeEmpresa() As Integer
        Try
            Dim NewReportID As Integer = 0
            Dim SqlScript As String = My.Resources.SP_CXC_DATOSEMPRESA
            Dim ReportName As String = rptDatosDeEmpresa
            Dim ReportDesc As String = "Reporte Para Obtener Información de los Datos de la Empresa"
            Dim bal As New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL
            Dim rptInfo As CoreFoundation.eBook.EntityObjects.CLS_ReportInfo = bal.GetReport(ReportName)
            ' An Id of zero or less is treated as not found, so the fetched object is replaced by
            ' a blank one and none of its other properties carry over.
            If rptInfo Is Nothing OrElse rptInfo.Id <= 0 Then
                rptInfo = New CoreFoundation.eBook.EntityObjects.CLS_ReportInfo
            End If

            ' The resource script contains the token COMPANIAENC, which is replaced with the
            ' header table name of the eFact_CompanyInfo book. String.Replace is case-sensitive
            ' and replaces every occurrence.
            Dim CompanyHeaderTableName As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName("eFact_CompanyInfo", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            SqlScript = SqlScript.Replace("COMPANIAENC", CompanyHeaderTableName)

            With rptInfo
                .Name = ReportName
                .Description = ReportDesc
                .ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.Query
                .SQLStatement = SqlScript
                ' Passed empty, so the definition is saved with no question entries.
                Dim rptQuestions As New List(Of CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo)
                ' When ActualizarPorChk is false nothing is persisted, although the object in
                ' memory has already been overwritten.
                If rptInfo.ActualizarPorChk Then
                    NewReportID = bal.Save(rptInfo, rptQuestions)
                End If
                ' A positive Id on the object takes precedence over the value returned by Save.
                If .Id > 0 Then
                    NewReportID = .Id
                Else
                    NewReportID = NewReportID
                End If
            End With
            Return NewReportID
        Catch ex As Exception
            Dim errMessage As String = String.Format("CLS_BasicCXCReportDAL.DatosDeEmpresa: {0}", ex.Message)
            Console.WriteLine(errMessage)
            Throw New Exception(errMessage)
        End Try
    End Function
    ''' <summary>
    ''' Same flow as DatosDeEmpresa, under the name cxc_ConfigGeneral, except that the resource
    ''' script is stored without any token replacement.
    ''' </summary>
    Public Function ConfigGeneralCXC() As Integer
        Try
            Dim NewReportID As Integer = 0
            Dim SqlScript As String = My.Resources.SP_SINF_CONFIGGRAL
            Dim ReportName As String = rptConfigGeneral
            Dim ReportDesc As String = "Reporte Para Obtener Información de los Datos de la Config General"

            Dim bal As New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL
            Dim rptInfo As CoreFoundation.eBook.EntityObjects.CLS_ReportInfo = bal.GetReport(ReportName)
            If rptInfo Is Nothing OrElse rptInfo.Id <= 0 Then
                rptInfo = New CoreFoundation.eBook.EntityObjects.CLS_ReportInfo
            End If
            With rptInfo
                .Name = ReportName
                .Description = ReportDesc
                .ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.Query
                .SQLStatement = SqlScript
                Dim rptQuestions As New List(Of CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo)
                If rptInfo.ActualizarPorChk Then
                    NewReportID = bal.Save(rptInfo, rptQuestions)
                End If
                If .Id > 0 Then
                    NewReportID = .Id
                Else
                    NewReportID = NewReportID
                End If
            End With
            Return NewReportID
        Catch ex As Exception
            Dim errMessage As String = String.Format("CLS_BasicCXCReportDAL.ConfigGeneralCXC: {0}", ex.Message)
            Console.WriteLine(errMessage)
            Throw New Exception(errMessage)
        End Try
    End Function

#End Region

    Public Function GetAuxiliarMensualDeptoScript() As String
        Dim mySQL As String = My.Resources.script_cxcAuxiliarDeCuentasDepto
        Return mySQL.ToString()
    End Function

    Public Function GetAuxiliarAnualDeptoScript()
        Dim mySQL As String = My.Resources.script_cxcAuxiliarDeCuentasAnioDepto
        Return mySQL.ToString()
    End Function

    Public Function GetPolizasXFechaScript() As String
        Dim mySQL As String = My.Resources.script_cxcPolizasxFecha
        Return mySQL.ToString()
    End Function
    ''' <summary>
    ''' Returns nothing despite its name. It drops usp_RPT_CXCPOLIZASXFECHA03 when a procedure of
    ''' type P or PC with that name exists, then runs the resource script. If the second step fails,
    ''' the procedure stays dropped and the error is rethrown.
    ''' </summary>
    Public Sub GetPolizasXFechaConUUIDScript()
        Try
            ' Both {0} slots take the same procedure name, so the existence check and the DROP
            ' refer to the same object.
            Dim mySQL As String = String.Format("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[{0}]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[{0}]", "usp_RPT_CXCPOLIZASXFECHA03")
            PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(mySQL, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            mySQL = My.Resources.script_cxcPolizasxFechaConUUID
            PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(mySQL, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

        Catch ex As Exception
            Dim errMessage As String = String.Format("CLS_BasicCXCReportDAL.GetPolizasXFechaConUUIDScript: {0}", ex.Message)
            Console.WriteLine(errMessage)
            Throw New Exception(errMessage)

        End Try

    End Sub

    Public Function GetPolizasXFechaResumenScript()
        Dim mySQL As New Text.StringBuilder
        mySQL.AppendLine("EXECUTE USP_RPT_CXCPOLIZASXFECHA @INITIALDATE, @FINALDATE, NULL, NULL, NULL, NULL, NULL")
        Return mySQL.ToString()
    End Function

#Region "Semaforo CxC"

    Public Function GetSemaforoFacturasNoPagadasTODAS() As String

        Dim mySQL As String = My.Resources.script_cxcSemaforoFacturasNoPagadasTODAS
        Dim FactTableName As String = "dbENC"
        Dim IsDalvaTix As Integer = 0
        Dim bk As New CoreFoundation.eBook.BusinessLayer.CLS_Book


        Dim newBookInfo As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = bk.GetBook("eFact_Folios")
        If newBookInfo IsNot Nothing Then
            FactTableName = newBookInfo.HeaderTableName
            IsDalvaTix = 1 'Es DalvaTix
        End If

        ' The Integer argument becomes the text 0 or 1 through implicit conversion to String.
        mySQL = mySQL.Replace("@@ISDALVATIX", IsDalvaTix)
        mySQL = mySQL.Replace("@@EFACT_FOLIOS", FactTableName)

        Return mySQL.ToString()
    End Function
    ''' <summary>
    ''' Same substitution as the TODAS variant; only the resource script differs.
    ''' </summary>
    Public Function GetSemaforoFacturasNoPagadasHASTA30DIAS() As String

        Dim mySQL As String = My.Resources.script_cxcSemaforoFacturasNoPagadasHASTA30DIAS
        Dim FactTableName As String = "dbENC"
        Dim IsDalvaTix As Integer = 0
        Dim bk As New CoreFoundation.eBook.BusinessLayer.CLS_Book


        Dim newBookInfo As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = bk.GetBook("eFact_Folios")
        If newBookInfo IsNot Nothing Then
            FactTableName = newBookInfo.HeaderTableName
            IsDalvaTix = 1 'Es DalvaTix
        End If

        mySQL = mySQL.Replace("@@ISDALVATIX", IsDalvaTix)
        mySQL = mySQL.Replace("@@EFACT_FOLIOS", FactTableName)

        Return mySQL.ToString()
    End Function


    ''' <summary>
    ''' Same substitution as the TODAS variant; only the resource script differs.
    ''' </summary>
    Public Function GetSemaforoFacturasNoPagadas31A45DIAS() As String

        Dim mySQL As String = My.Resources.script_cxcSemaforoFacturasNoPagadas31A45DIAS
        Dim FactTableName As String = "dbENC"
        Dim IsDalvaTix As Integer = 0
        Dim bk As New CoreFoundation.eBook.BusinessLayer.CLS_Book


        Dim newBookInfo As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = bk.GetBook("eFact_Folios")
        If newBookInfo IsNot Nothing Then
            FactTableName = newBookInfo.HeaderTableName
            IsDalvaTix = 1 'Es DalvaTix
        End If

        mySQL = mySQL.Replace("@@ISDALVATIX", IsDalvaTix)
        mySQL = mySQL.Replace("@@EFACT_FOLIOS", FactTableName)

        Return mySQL.ToString()
    End Function

    ''' <summary>
    ''' Same substitution as the TODAS variant; only the resource script differs.
    ''' </summary>
    Public Function GetSemaforoFacturasNoPagadasMASDE45DIAS() As String

        Dim mySQL As String = My.Resources.script_cxcSemaforoFacturasNoPagadasMASDE45DIAS
        Dim FactTableName As String = "dbENC"
        Dim IsDalvaTix As Integer = 0
        Dim bk As New CoreFoundation.eBook.BusinessLayer.CLS_Book


        Dim newBookInfo As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = bk.GetBook("eFact_Folios")
        If newBookInfo IsNot Nothing Then
            FactTableName = newBookInfo.HeaderTableName
            IsDalvaTix = 1 'Es DalvaTix
        End If

        mySQL = mySQL.Replace("@@ISDALVATIX", IsDalvaTix)
        mySQL = mySQL.Replace("@@EFACT_FOLIOS", FactTableName)

        Return mySQL.ToString()
    End Function
#End Region

#Region "Estado de Resultados"
    Public Function GetEstadodeResultadosScript() As String
        Dim mySQL As String = My.Resources.script_sinfEstadoDeResultados
        Return mySQL.ToString()
    End Function

    Public Function GetEstadodeResultadosXdeptoScript() As String
        Dim mySQL As New Text.StringBuilder
        mySQL.AppendLine("EXECUTE USP_RPT_sinfEstadoDeResultados @MES, @YEAR, @DEPTO, NULL")
        Return mySQL.ToString()
    End Function
#End Region

#Region "Balance General"
    Public Function GetBalanceGeneralScript() As String
        Dim mySQL As String = My.Resources.script_sinfBalanceGeneral
        Return mySQL.ToString()
    End Function
#End Region


    'Saldos Diarios 
    Public Function GetSaldosQueryPrincipalScript() As String
        ' Builds a two-statement batch: an opening balance per account into a temp table, then
        ' every posted entry of the period joined to that balance.
        Dim mySQL As New Text.StringBuilder
        mySQL.AppendLine("--CONSEGUIMOS EL SALDO INICIAL DE LAS CUENTAS SEGUN EL MES")
        mySQL.AppendLine("SELECT ESALDO.CVECTACONTABLE,")
        ' The opening balance for month M is taken from column SALDO(M-1): @MES=1 reads SALDO00
        ' and @MES=12 reads SALDO11. With no ELSE branch, a month outside 1 to 12 yields NULL,
        ' while ISNULL turns a stored NULL balance into 0.
        mySQL.AppendLine("CASE WHEN @MES =1  THEN ISNULL(ESALDO.SALDO00,0)")
        mySQL.AppendLine("WHEN @MES =2  THEN ISNULL(ESALDO.SALDO01,0) ")
        mySQL.AppendLine("WHEN @MES =3  THEN ISNULL(ESALDO.SALDO02,0) ")
        mySQL.AppendLine("WHEN @MES =4  THEN ISNULL(ESALDO.SALDO03,0) ")
        mySQL.AppendLine("WHEN @MES =5  THEN ISNULL(ESALDO.SALDO04,0) ")
        mySQL.AppendLine("WHEN @MES =6  THEN ISNULL(ESALDO.SALDO05,0) ")
        mySQL.AppendLine("WHEN @MES =7  THEN ISNULL(ESALDO.SALDO06,0) ")
        mySQL.AppendLine("WHEN @MES =8  THEN ISNULL(ESALDO.SALDO07,0) ")
        mySQL.AppendLine("WHEN @MES =9  THEN ISNULL(ESALDO.SALDO08,0) ")
        mySQL.AppendLine("WHEN @MES =10 THEN ISNULL(ESALDO.SALDO09,0) ")
        mySQL.AppendLine("WHEN @MES =11 THEN ISNULL(ESALDO.SALDO10,0) ")
        mySQL.AppendLine("WHEN @MES =12 THEN ISNULL(ESALDO.SALDO11,0) ")
        mySQL.AppendLine("END  AS SALDOINICIAL")
        ' SELECT INTO creates #TEMPORALSALDO in the session, so the batch needs a session where
        ' that table does not exist yet.
        mySQL.AppendLine("INTO #TEMPORALSALDO")
        mySQL.AppendLine("FROM ESALDO")

        'obtenemos los cargos y abonos
        mySQL.AppendLine("--OBTENEMOS LOS CARGOS Y ABONOS DEL MES Y AGREGAMOS EL SALDOINICIAL")
        mySQL.AppendLine("SELECT TMP.SALDOINICIAL,C.CVECTACONTABLE,C.DESCRIPCION,P.CARGO,P.CREDITO,P.FECHAPOLIZA,P.CVEDEPARTAMENTO,")
        ' Types 1, 3 and 5 add charges and subtract credits; types 2 and 4 do the reverse, and any
        ' other type gives NULL. With an opening balance of 100, CARGO 30 and CREDITO 10, type 1
        ' gives 120 and type 2 gives 80. Each row adds only its own entry, so the value is not a
        ' running total.
        mySQL.AppendLine("CASE WHEN TIPOCUENTA=1 THEN TMP.SALDOINICIAL + P.CARGO - P.CREDITO")
        mySQL.AppendLine("WHEN TIPOCUENTA=2 THEN TMP.SALDOINICIAL + P.CREDITO - P.CARGO")
        mySQL.AppendLine("WHEN TIPOCUENTA=3 THEN TMP.SALDOINICIAL + P.CARGO - P.CREDITO")
        mySQL.AppendLine("WHEN TIPOCUENTA=4 THEN TMP.SALDOINICIAL + P.CREDITO - P.CARGO")
        mySQL.AppendLine("WHEN TIPOCUENTA=5 THEN TMP.SALDOINICIAL + P.CARGO - P.CREDITO")
        mySQL.AppendLine("END AS SALDODIARIO")
        mySQL.AppendLine("FROM EPOLIZA P")
        mySQL.AppendLine("JOIN ECUENTACONTABLE C ON C.CVECTACONTABLE=P.CVECTACONTABLE")
        mySQL.AppendLine("JOIN #TEMPORALSALDO TMP ON TMP.CVECTACONTABLE=C.CVECTACONTABLE")
        ' Only entries with a positive NUM_DOC in the given month and year are kept.
        mySQL.AppendLine("WHERE(P.NUM_DOC > 0 And P.MESPROCESO = @MES And P.ANIOPROCESO = @YEAR)")
        ' With no aggregates and the entry's own NUM_DOC listed, this GROUP BY collapses only the
        ' repeats of one entry. Two entries on the same account, date, department and amounts
        ' stay two rows.
        mySQL.AppendLine("GROUP BY C.CVECTACONTABLE,TMP.SALDOINICIAL,C.DESCRIPCION,P.CARGO,P.CREDITO,P.FECHAPOLIZA,P.CVEDEPARTAMENTO,C.TIPOCUENTA,P.NUM_DOC")
        ' Rows come out by entry date, then by account.
        mySQL.AppendLine("ORDER BY P.FECHAPOLIZA, C.CVECTACONTABLE")

        Return mySQL.ToString()
    End Function

    Public Function GetSaldosDiariosScript() As String
        Dim mySQL As New Text.StringBuilder
        mySQL.AppendLine("EXECUTE USP_RPT_sinfSaldosQueryPrincipal @MES, @YEAR")
        Return mySQL.ToString()
    End Function
    Public Function GetSaldoAcumuladoScript() As String
        Dim mySQL As New Text.StringBuilder
        mySQL.AppendLine("EXECUTE USP_RPT_sinfSaldosQueryPrincipal @MES, @YEAR")
        Return mySQL.ToString()
    End Function
End Class
End Namespace
