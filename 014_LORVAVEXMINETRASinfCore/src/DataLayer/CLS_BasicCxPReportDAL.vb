' Builds the SQL text for accounts-payable reports: balance aging, account statements, documents
' for payment, cheque and cheque-voucher printing, and the DIOT listing. No method opens a
' connection or runs anything; each one returns a command string, and the caller must bind the
' named parameters that string uses. Parameters such as @CUENTA or @FOLIOPOLIZA are supplied by
' the caller.
Namespace DataLayer
Public Class CLS_BasicCxPReportDAL
    ''' <summary>
    ''' The text comes from a project resource rather than being built here, so changing this query
    ''' means editing that resource. The ToString call returns the same text.
    ''' </summary>
    Public Function GetAntiguedadSaldosPrincipalScript() As String
        Dim s As String = My.Resources.script_cxpAntiguedadDeSaldosQueryPrincipal
        Return s.ToString
    End Function
    Public Function GetAntiguedaSaldosResumidoScript() As String
        Dim sql As New System.Text.StringBuilder
        sql.AppendLine("EXECUTE USP_RPT_cxpAntiguedadDeSaldosQueryPrincipal @CUENTA, @FHACORTE, @TIPODRIVER,@CORTE1, @CORTE2, @CORTE3")
        Return sql.ToString
    End Function
    Public Function GetAntiguedaSaldosDetalladoScript() As String
        Dim sql As New System.Text.StringBuilder
        sql.AppendLine("EXECUTE USP_RPT_cxpAntiguedadDeSaldosQueryPrincipal @CUENTA, @FHACORTE, @TIPODRIVER, @CORTE1, @CORTE2, @CORTE3")
        Return sql.ToString
    End Function
    Public Function GetAntiguedaSaldosDetalladoSinFactCerosScript() As String
        Dim sql As New System.Text.StringBuilder
        sql.AppendLine("EXECUTE USP_RPT_cxpAntiguedadDeSaldosQueryPrincipal @CUENTA, @FHACORTE, @TIPODRIVER, @CORTE1, @CORTE2, @CORTE3")
        Return sql.ToString
    End Function
    Public Function GetEstadoDeCuentaDetalladoScript() As String
        Dim sql As New System.Text.StringBuilder
        sql.AppendLine("EXECUTE USP_RPT_cxpAntiguedadDeSaldosQueryPrincipal @CUENTA, @FHACORTE, @TIPODRIVER, @CORTE1, @CORTE2, @CORTE3")
        Return sql.ToString
    End Function
    Public Function GetEstadoDeCuentaDetalladoSinFactCerosScript() As String
        Dim sql As New System.Text.StringBuilder
        sql.AppendLine("EXECUTE USP_RPT_cxpAntiguedadDeSaldosQueryPrincipal @CUENTA, @FHACORTE, @TIPODRIVER, @CORTE1, @CORTE2, @CORTE3")
        Return sql.ToString
    End Function

    Public Function GetDoctosParaPago_Script() As String
        Dim sql As New System.Text.StringBuilder
        sql.AppendLine("SELECT * ")
        sql.AppendLine("FROM eTAB17 ")
        sql.AppendLine("WHERE NUM_DOC>0 ")
        Return sql.ToString
    End Function

    Public Function GetImpresionCheque_Script() As String
        Dim sql As New System.Text.StringBuilder
        sql.AppendLine("DECLARE @HEADERTABLENAME NVARCHAR(50) ")
        sql.AppendLine("SELECT  @HEADERTABLENAME = DBMAESTRA.TAB_ENC ")
        sql.AppendLine("FROM DBCONF_BLOQ ")
        sql.AppendLine("LEFT OUTER JOIN DBMAESTRA ON DBCONF_BLOQ.CVE_BLOQ = DBMAESTRA.CVE_BLOQ ")
        sql.AppendLine("WHERE  DES_BLOQ = 'CXPDB00PT18' ")
        sql.AppendLine("--PRINT @HEADERTABLENAME ")
        sql.AppendLine("--")
        sql.AppendLine("--DECLARE @HEADERTABLENAME NVARCHAR(50) ")
        sql.AppendLine("--SET @HEADERTABLENAME = 'DBENC80' ")
        sql.AppendLine("--")
        sql.AppendLine("--DECLARE @CVECHEQUERA NVARCHAR(10) ")
        sql.AppendLine("--DECLARE @CHEQUEINICIAL NVARCHAR(10) ")
        sql.AppendLine("--DECLARE @CHEQUEFINAL NVARCHAR(10) ")
        sql.AppendLine("--SET @CVECHEQUERA = 1120501 ")
        sql.AppendLine("--SET @CHEQUEINICIAL = 2 ")
        sql.AppendLine("--SET @CHEQUEFINAL = 2 ")
        sql.AppendLine("--")
        sql.AppendLine("DECLARE @SQL NVARCHAR(500) ")
        sql.AppendLine("SET @SQL = 'SELECT * FROM ' + @HEADERTABLENAME  ")
        ' Inside the literal, the doubled quotes become 'CONTA'. The cheque range and chequera
        ' values are written as @p placeholders rather than pasted in, so they reach the inner
        ' query only through the SP_EXECUTESQL bindings below.
        sql.AppendLine("SET @SQL = @SQL + ' WHERE STATES18 = ''CONTA'' AND (NUMCHEQUE >= @pChequeInicial AND NUMCHEQUE <= @pChequeFinal) AND IdChequera18 = @pCveChequera AND NUM_DOC >0' ")
        sql.AppendLine("PRINT @SQL ")
        sql.AppendLine("--")
        ' The outer batch never declares @CHEQUEINICIAL, @CHEQUEFINAL or @CVECHEQUERA, so the
        ' caller must bind them. Here they are mapped onto the inner @p names and typed as
        ' NVARCHAR(4000).
        sql.AppendLine("EXECUTE SP_EXECUTESQL @SQL, N'@pChequeInicial NVARCHAR(4000), @pChequeFinal NVARCHAR(4000), @pCveChequera NVARCHAR(4000)', @pChequeInicial = @CHEQUEINICIAL, @pChequeFinal = @CHEQUEFINAL, @pCveChequera = @CVECHEQUERA ")
        Return sql.ToString
    End Function

    Public Function GetImpresionPolizaCheque_Script() As String
        Dim sql As New System.Text.StringBuilder
        sql.AppendLine("SELECT * ")
        sql.AppendLine("FROM EPOLIZA ")
        sql.AppendLine("WHERE FOLIOPOLIZA = @FOLIOPOLIZA ")
        sql.AppendLine("AND NUM_DOC > 0 ")
        Return sql.ToString
    End Function

    Public Function GetReporteDIOT_Script() As String
        Dim sql As New System.Text.StringBuilder
        sql.AppendLine("SELECT * FROM cxpDB00pt18")
        ' Each fragment ends with AppendLine, so the tab-separated "--" remark ends at that
        ' newline and does not comment out the next condition.
        sql.AppendLine(" WHERE States18 = 'CONTA'" & vbTab & "-- está marcado como Efectivamente Cobrado")
        ' The IS NULL test is needed because, in SQL, NULL <> 'S' is unknown rather than true.
        ' Without it, rows never marked would be dropped.
        sql.AppendLine(" AND (ReportadoDIOT is null or ReportadoDIOT = '' or ReportadoDIOT <> 'S')" & vbTab & "--no ha sido Reportado DIOT")
        sql.AppendLine(" AND" & vbTab & "EfecCobrado = 'S'" & vbTab & "-- está marcado como Efectivamente Cobrado")
        ' Cuts FechaCheque down to midnight before comparing. For example, a cheque dated 15:30 on
        ' the cut-off day becomes 00:00 that day and still passes when @FHACORTE is that date at
        ' midnight.
        sql.AppendLine(" AND dateadd(dd, datediff(dd, 0, FechaCheque), 0) <=  @FHACORTE")
        sql.AppendLine(" AND num_doc > 0")
        sql.AppendLine(" ORDER BY EfecCobrado, CveBen18, NumCheque")
        Return sql.ToString
    End Function

End Class
End Namespace
