' Builds and returns SQL text for accounts-payable reports; no method here runs a query, so
' callers must execute the returned string and supply the named parameters it references. The
' aging and statement methods all return the same EXECUTE of one stored procedure, which expects
' @CUENTA, @FHACORTE, @TIPODRIVER and the cutoffs @CORTE1 to @CORTE3. The check-printing scripts
' need @CHEQUEINICIAL, @CHEQUEFINAL and @CVECHEQUERA, the policy script needs @FOLIOPOLIZA, and
' the DIOT script needs @FHACORTE. Every inline SELECT keeps only rows with a positive NUM_DOC.
Namespace DataLayer
Public Class CLS_BasicCxPReportDAL

#Region "Antigüedad de Saldos Script"
    ''' <summary>
    ''' Returns the text held in the project resource script_cxpAntiguedadDeSaldosQueryPrincipal, so
    ''' this report's SQL is edited in the resource file rather than in this class.
    ''' </summary>
    Public Function GetAntiguedadSaldosPrincipalScript() As String
        Return My.Resources.script_cxpAntiguedadDeSaldosQueryPrincipal.ToString
    End Function
    ''' <summary>
    ''' The summary, detailed and detailed-without-zero-invoice variants build the same procedure
    ''' call, so the string alone does not tell them apart; any difference between those reports
    ''' comes from the parameter values the caller binds.
    ''' </summary>
    Public Function GetAntiguedaSaldosResumidoScript() As String
        Dim oScript As New System.Text.StringBuilder()
        oScript.AppendLine("EXECUTE USP_RPT_cxpAntiguedadDeSaldosQueryPrincipal @CUENTA, @FHACORTE, @TIPODRIVER,@CORTE1, @CORTE2, @CORTE3")

        Return oScript.ToString

    End Function
    Public Function GetAntiguedaSaldosDetalladoScript() As String
        Dim oScript As New System.Text.StringBuilder()
        oScript.AppendLine("EXECUTE USP_RPT_cxpAntiguedadDeSaldosQueryPrincipal @CUENTA, @FHACORTE, @TIPODRIVER, @CORTE1, @CORTE2, @CORTE3")

        Return oScript.ToString

    End Function
    Public Function GetAntiguedaSaldosDetalladoSinFactCerosScript() As String
        Dim oScript As New System.Text.StringBuilder()
        oScript.AppendLine("EXECUTE USP_RPT_cxpAntiguedadDeSaldosQueryPrincipal @CUENTA, @FHACORTE, @TIPODRIVER, @CORTE1, @CORTE2, @CORTE3")

        Return oScript.ToString

    End Function
#End Region
#Region "Estado de Cuenta Detallado"
    ''' <summary>
    ''' The statement-of-account scripts also return the aging procedure call, with the same six
    ''' parameters to bind.
    ''' </summary>
    Public Function GetEstadoDeCuentaDetalladoScript() As String
        Dim oScript As New System.Text.StringBuilder()
        oScript.AppendLine("EXECUTE USP_RPT_cxpAntiguedadDeSaldosQueryPrincipal @CUENTA, @FHACORTE, @TIPODRIVER, @CORTE1, @CORTE2, @CORTE3")

        Return oScript.ToString
    End Function
    Public Function GetEstadoDeCuentaDetalladoSinFactCerosScript() As String
        Dim oScript As New System.Text.StringBuilder()
        oScript.AppendLine("EXECUTE USP_RPT_cxpAntiguedadDeSaldosQueryPrincipal @CUENTA, @FHACORTE, @TIPODRIVER, @CORTE1, @CORTE2, @CORTE3")

        Return oScript.ToString
    End Function
#End Region


#Region "Impresión de Cheques"
    ''' <summary>
    ''' Takes no parameters; rows whose NUM_DOC is zero or negative are left out.
    ''' </summary>
    Public Function GetDoctosParaPago_Script() As String
        Dim oScript As New System.Text.StringBuilder()
        oScript.AppendLine("SELECT * ")
        oScript.AppendLine("FROM eTAB17 ")
        oScript.AppendLine("WHERE NUM_DOC>0 ")

        Return oScript.ToString
    End Function
    Public Function GetImpresionCheque_Script() As String
        Dim oScript As New System.Text.StringBuilder()
        oScript.AppendLine("DECLARE @HEADERTABLENAME NVARCHAR(50) ")
        oScript.AppendLine("SELECT  @HEADERTABLENAME = DBMAESTRA.TAB_ENC ")
        oScript.AppendLine("FROM DBCONF_BLOQ ")
        oScript.AppendLine("LEFT OUTER JOIN DBMAESTRA ON DBCONF_BLOQ.CVE_BLOQ = DBMAESTRA.CVE_BLOQ ")
        oScript.AppendLine("WHERE  DES_BLOQ = 'CXPDB00PT18' ")
        oScript.AppendLine("--PRINT @HEADERTABLENAME ")
        oScript.AppendLine("--")
        oScript.AppendLine("--DECLARE @HEADERTABLENAME NVARCHAR(50) ")
        oScript.AppendLine("--SET @HEADERTABLENAME = 'DBENC80' ")
        oScript.AppendLine("--")
        oScript.AppendLine("--DECLARE @CVECHEQUERA NVARCHAR(10) ")
        oScript.AppendLine("--DECLARE @CHEQUEINICIAL NVARCHAR(10) ")
        oScript.AppendLine("--DECLARE @CHEQUEFINAL NVARCHAR(10) ")
        oScript.AppendLine("--SET @CVECHEQUERA = 1120501 ")
        oScript.AppendLine("--SET @CHEQUEINICIAL = 2 ")
        oScript.AppendLine("--SET @CHEQUEFINAL = 2 ")
        oScript.AppendLine("--")
        ' A table name cannot be a parameter, so the statement is assembled as text, while the
        ' check range and checkbook are passed to sp_executesql as NVARCHAR(50) parameters instead
        ' of being concatenated. The range is inclusive at both ends, so equal start and end
        ' values select a single check number, and only rows in state 'CONTA' are returned.
        oScript.AppendLine("DECLARE @SQL NVARCHAR(500) ")
        oScript.AppendLine("SET @SQL = 'SELECT * FROM ' + @HEADERTABLENAME  ")
        oScript.AppendLine("SET @SQL = @SQL + ' WHERE STATES18 = ''CONTA'' AND (NUMCHEQUE >= @CHEQUEINICIAL AND NUMCHEQUE <= @CHEQUEFINAL) AND IdChequera18 = @CVECHEQUERA AND NUM_DOC >0' ")
        oScript.AppendLine("PRINT @SQL ")
        oScript.AppendLine("--")
        oScript.AppendLine("EXECUTE SP_EXECUTESQL @SQL, N'@CHEQUEINICIAL NVARCHAR(50), @CHEQUEFINAL NVARCHAR(50), @CVECHEQUERA NVARCHAR(50)', @CHEQUEINICIAL, @CHEQUEFINAL, @CVECHEQUERA ")


        Return oScript.ToString
    End Function
    Public Function GetImpresionPolizaCheque_Script() As String
        Dim oScript As New System.Text.StringBuilder()
        oScript.AppendLine("SELECT * ")
        oScript.AppendLine("FROM EPOLIZA ")
        oScript.AppendLine("WHERE FOLIOPOLIZA = @FOLIOPOLIZA ")
        oScript.AppendLine("AND NUM_DOC > 0 ")

        Return oScript.ToString
    End Function
#End Region

#Region "DIOT"
    ''' <summary>
    ''' Selects checks in state 'CONTA' that are flagged EfecCobrado = 'S' and not yet reported for
    ''' DIOT. ReportadoDIOT counts as unreported when it is NULL, empty or any value other than 'S'.
    ''' </summary>
    Public Function GetReporteDIOT_Script() As String
        Dim oScript As New System.Text.StringBuilder()
        oScript.AppendLine("SELECT * FROM cxpDB00pt18")
        oScript.AppendLine(" WHERE States18 = 'CONTA'" & vbTab & "-- está marcado como Efectivamente Cobrado")
        oScript.AppendLine(" AND (ReportadoDIOT is null or ReportadoDIOT = '' or ReportadoDIOT <> 'S')" & vbTab & "--no ha sido Reportado DIOT")
        oScript.AppendLine(" AND" & vbTab & "EfecCobrado = 'S'" & vbTab & "-- está marcado como Efectivamente Cobrado")
        ' dateadd(dd, datediff(dd, 0, FechaCheque), 0) strips the time of day. A check written at
        ' 17:30 on the cutoff day therefore still qualifies when @FHACORTE holds midnight of that
        ' day.
        oScript.AppendLine(" AND dateadd(dd, datediff(dd, 0, FechaCheque), 0) <=  @FHACORTE")
        oScript.AppendLine(" AND num_doc > 0")
        ' Rows come grouped by beneficiary key and, within each beneficiary, by check number.
        oScript.AppendLine(" ORDER BY EfecCobrado, CveBen18, NumCheque")


        Return oScript.ToString
    End Function
#End Region
End Class
End Namespace
