' Part of xFEC580010 that no copy holds: the procedure usp_FoliosDuplicadosxRFC that its Folios Dobles button runs, in its
' plainest working form (the issuer's CFDIs stamped in the range whose series and folio are held more than once, over
' the issued-CFDI books eFact_Cfds*), made in the CFDI database when the form loads and it is missing.
Partial Class xFEC580010
    Private Sub VerifyProcedures(sender As Object, e As EventArgs) Handles Me.Load
        Try
            If PROCNASA.DataAccess.SqlHelper.StoreProcedureExists("usp_FoliosDuplicadosxRFC", PROCNASA.[GLOBAL].CONFIG.CONN_STRING_CFD) Then Return
            PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(
"CREATE PROCEDURE usp_FoliosDuplicadosxRFC @EmisorRFC NVARCHAR(13), @InitialDate DATETIME, @FinalDate DATETIME AS
BEGIN
    DECLARE @u NVARCHAR(MAX), @q NVARCHAR(MAX), @w NVARCHAR(400)
    SET @u = ''
    SELECT @u = @u + ' UNION ALL SELECT EmisorRFC AS EmisorRfc, EmisorName AS EmisorRazonSocial, ReceptorRFC AS ReceptorRfc, ReceptorName AS ReceptorRazonSocial, FolioSeries AS Serie, FolioNumber AS Folio, OperationType AS TipoComprobante, FechaTimbrado, UUID, SubTotal AS Subtotal, IVA AS Iva, Total, CFDXML FROM [' + m.TAB_ENC + '] WHERE NUM_DOC > 0'
        FROM dbCONF_BLOQ b INNER JOIN dbMAESTRA m ON b.CVE_BLOQ = m.CVE_BLOQ WHERE b.DES_BLOQ LIKE 'eFact_Cfds%' AND b.ESTATUS = 'A'
    IF @u = ''
        SELECT '' AS Serie, 0 AS Folio WHERE 1 = 0
    ELSE
    BEGIN
        SET @u = '(' + SUBSTRING(@u, 12, LEN(@u)) + ')'
        SET @w = ' WHERE EmisorRfc = @r AND FechaTimbrado >= @a AND FechaTimbrado < DATEADD(day, 1, @b)'
        SET @q = 'SELECT c.* FROM ' + @u + ' c INNER JOIN (SELECT Serie, Folio FROM ' + @u + ' x' + @w + ' GROUP BY Serie, Folio HAVING COUNT(*) > 1) d ON d.Serie = c.Serie AND d.Folio = c.Folio' + @w
        EXEC sp_executesql @q, N'@r NVARCHAR(13), @a DATETIME, @b DATETIME', @r = @EmisorRFC, @a = @InitialDate, @b = @FinalDate
    END
END", PROCNASA.[GLOBAL].CONFIG.CONN_STRING_CFD)
        Catch ex As Exception
            MessageBox.Show(String.Format("xFEC580010.VerifyProcedures: {0}", ex.Message))
        End Try
    End Sub
End Class
