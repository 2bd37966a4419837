' Supplies the SQL text for the accounts-receivable and accounting reports, and registers two
' query reports in the report catalog. Most members either return a script kept in the project
' resources or build a one-line EXECUTE of a stored procedure, leaving its @ parameters for the
' caller to bind. The Semaforo methods and DatosDeEmpresa first look up a book or table name and
' substitute it for placeholder tokens in the script text. DatosDeEmpresa and ConfigGeneralCXC
' find a catalog entry by one of the two constant names, fill it and save it through
' CLS_ReportBAL, then return its id. GetPolizasXFechaConUUIDScript instead runs its script
' directly against the system database.
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation
Imports System.Text
Namespace DataLayer
Public Class CLS_BasicCxCReportDAL

    ''' <summary>
    ''' DatosDeEmpresa and ConfigGeneralCXC use these names to find their catalog entries and to
    ''' save them. If one is renamed, the entry saved under the old name is no longer found.
    ''' </summary>
    Public Const rptDatosDeEmpresa As String = "cxc_DatosDeEmpresa"
    Public Const rptConfigGeneral As String = "cxc_ConfigGeneral"

#Region "REPORTE.1 ANTIGUEDAD DE SALDOS RESUMIDO y DETALLADO.DATOS DE LA EMPRESA"
    Public Function GetAntiguedadSaldosPrincipalScript() As String
        Return My.Resources.script_cxcAntiguedadDeSaldosQueryPrincipal.ToString()
    End Function
    ''' <summary>
    ''' Resumido, Detallado and SinFactCeros all return the same procedure call with the same six
    ''' parameters. Their text differs only in EXEC versus EXECUTE, which SQL Server treats alike.
    ''' </summary>
    Public Function GetAntiguedaSaldosResumidoScript() As String
        Dim Str As New System.Text.StringBuilder
        Str.AppendLine("EXECUTE USP_RPT_cxcAntiguedadDeSaldosQueryPrincipal @CUENTA, @FHACORTE, @TIPODRIVER, @CORTE1, @CORTE2, @CORTE3")
        Return Str.ToString
    End Function
    Public Function GetAntiguedaSaldosDetalladoScript() As String
        Dim Str As New System.Text.StringBuilder
        Str.AppendLine("EXEC USP_RPT_cxcAntiguedadDeSaldosQueryPrincipal @CUENTA, @FHACORTE, @TIPODRIVER, @CORTE1, @CORTE2, @CORTE3")
        Return Str.ToString
    End Function
    Public Function GetAntiguedaSaldosDetalladoSinFactCerosScript() As String
        Dim Str As New System.Text.StringBuilder
        Str.AppendLine("EXECUTE USP_RPT_cxcAntiguedadDeSaldosQueryPrincipal @CUENTA, @FHACORTE, @TIPODRIVER, @CORTE1, @CORTE2, @CORTE3")
        Return Str.ToString
    End Function
#End Region

#Region "REPORTE.2 ESTADO DE CUENTA RESUMIDO y DETALLADO"
    ''' <summary>
    ''' Calls the same procedure as the aging reports but binds only the first three arguments, with
    ''' none of the three CORTE values.
    ''' </summary>
    Public Function GetEstadoDeCuentaDetalladoScript() As String
        Dim Str As New System.Text.StringBuilder
        Str.AppendLine("EXECUTE USP_RPT_cxcAntiguedadDeSaldosQueryPrincipal @CUENTA, @FHACORTE, @TIPODRIVER")
        Return Str.ToString
    End Function
    Public Function GetEstadoDeCuentaDetalladoSinFactCerosScript() As String
        Dim Str As New System.Text.StringBuilder
        Str.AppendLine("EXECUTE USP_RPT_cxcAntiguedadDeSaldosQueryPrincipal @CUENTA, @FHACORTE, @TIPODRIVER")
        Return Str.ToString
    End Function


#End Region

#Region "REPORTE.3 BALANZA DE COMPROBACION"

    ''' <summary>
    ''' The resource script is returned as is, with no placeholder substitution, so the caller must
    ''' bind any parameters it declares. The same holds for the other resource-backed getters below.
    ''' </summary>
    Public Function GetBalanzaComprobacionScript() As String
        Return My.Resources.script_cxcBalanzaDeComprobacion.ToString()
    End Function
#End Region

#Region "REPORTE.4 BALANZA DE COMPROBACION ANUAL"
    Public Function GetBalanzaComprobacionAnualScript() As String
        Return My.Resources.script_cxcBalanzaDeComprobacionAnual.ToString
    End Function
#End Region

#Region "REPORTE.5 BALANZA DE COMPROBACION AGRUPADA SAT"
    Public Function BalanzaAgrupadaSAT() As String
        Return My.Resources.script_BalanzaAgrupadaSAT.ToString
    End Function

#End Region

#Region "REPORTE 12 BALANZA DE COMPROBACION AGRUPADA SAT"
    Public Function BalanzaAgrupadaSAT2() As String
        Return My.Resources.script_BalanzaAgrupadaSAT2.ToString

    End Function
#End Region
#Region "Reporte 10"

    Public Function BalanzaAgrupadaSATSumarizadaNivelX() As String
        Return My.Resources.script_BalanzaAgrupadaSATSumarizadaNivelX.ToString
    End Function


#End Region

#Region "REPORTE.6 AUXILIAR DE CUENTAS MENSUALES POR NIVEL"
    Public Function GetAuxiliarDecuentasMensualScript() As String
        ' The resource is already a String, so leaving out ToString returns the same text that the
        ' sibling getters return.
        Return My.Resources.script_cxcAuxiliarDeCuentas
    End Function
#End Region

#Region "REPORTE.7 AUXILIAR DE CUENTAS MES POR NIVEL"
    Public Function GetAuxiliarDeCuentasAniosSccript() As String
        Return My.Resources.script_cxcAuxiliarDeCuentasAnual.ToString
    End Function
#End Region

#Region "REPORTE.8 AUXILIAR MENSUAL DE CUENTAS POR DEPTO Y NIVEL"
    Public Function GetAuxiliarMensualDeptoNivelScript() As String
        Return My.Resources.script_cxcAuxiliarCuentasDeptoNivel.ToString
    End Function

    Public Function GetAuxiliarAnualDeptoNivelScript() As String
        Return My.Resources.script_cxcAuxCuentasAnioDeptoNivel.ToString
    End Function
#End Region

    ''' <summary>
    ''' Finds or creates the catalog entry named rptDatosDeEmpresa and stores the company-data query
    ''' in it, with the company table name substituted. Returns the entry's id, or 0 when it is new
    ''' and was not saved.
    ''' </summary>
    Public Function DatosDeEmpresa() As Integer
        Try
            Dim Id As Integer = 0
            Dim Script As String = My.Resources.SP_CXC_DATOSEMPRESA
            Dim ReportName As String = rptDatosDeEmpresa
            Dim ReportDescription As String = "Reporte Para Obtener Información de los Datos de la Empresa"
            Dim Report As New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL
            Dim ReportInfo As CoreFoundation.eBook.EntityObjects.CLS_ReportInfo = Report.GetReport(ReportName)
            ' An entry whose Id is zero or negative counts as absent and is replaced by a fresh
            ' object. Its old field values are therefore not carried over.
            If ReportInfo Is Nothing OrElse ReportInfo.Id <= 0 Then
                ReportInfo = New CoreFoundation.eBook.EntityObjects.CLS_ReportInfo
            End If
            ' Resolves the physical header table for the book "eFact_CompanyInfo". Every
            ' COMPANIAENC token in the script becomes that name, so the stored SQL names a real
            ' table.
            Dim CompanyTableName As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName("eFact_CompanyInfo", CONFIG.SystemConnectionString)
            Script = Script.Replace("COMPANIAENC", CompanyTableName)
            With ReportInfo
                .Name = ReportName
                .Description = ReportDescription
                .ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.Query
                .SQLStatement = Script
                Dim Questions As New List(Of CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo)
                ' The entry is saved only when ActualizarPorChk is set. It is saved with an empty
                ' question list, so the report asks the user nothing.
                If ReportInfo.ActualizarPorChk Then
                    Id = Report.Save(ReportInfo, Questions)
                End If
                ' A positive .Id wins over the Save result. For example, .Id 7 returns 7 even if
                ' Save returned another value, .Id 0 with Save returning 15 returns 15, and .Id 0
                ' with no save returns 0.
                Id = If(.Id > 0, .Id, Id)
            End With
            Return Id
        Catch ex As Exception
            ' The message is written to the console and rethrown as a new exception prefixed with
            ' the method name. Only the original message text is kept.
            Dim Msg As String = String.Format("CLS_BasicCXCReportDAL.DatosDeEmpresa: {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function

    ''' <summary>
    ''' Works the same way as DatosDeEmpresa but under rptConfigGeneral. The resource script is
    ''' stored without any token replacement.
    ''' </summary>
    Public Function ConfigGeneralCXC() As Integer
        Try
            Dim Id As Integer = 0
            Dim Script As String = My.Resources.SP_SINF_CONFIGGRAL
            Dim ReportName As String = rptConfigGeneral
            Dim ReportDescription As String = "Reporte Para Obtener Información de los Datos de la Config General"
            Dim Report As New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL
            Dim ReportInfo As CoreFoundation.eBook.EntityObjects.CLS_ReportInfo = Report.GetReport(ReportName)
            If ReportInfo Is Nothing OrElse ReportInfo.Id <= 0 Then
                ReportInfo = New CoreFoundation.eBook.EntityObjects.CLS_ReportInfo
            End If
            With ReportInfo
                .Name = ReportName
                .Description = ReportDescription
                .ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.Query
                .SQLStatement = Script
                Dim Questions As New List(Of CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo)
                If ReportInfo.ActualizarPorChk Then
                    Id = Report.Save(ReportInfo, Questions)
                End If
                Id = If(.Id > 0, .Id, Id)
            End With
            Return Id
        Catch ex As Exception
            Dim Msg As String = String.Format("CLS_BasicCXCReportDAL.ConfigGeneralCXC: {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function

#Region "REPORTE.10 AUXILIAR DE CUENTAS MES POR DEPTO"
    Public Function GetAuxiliarMensualDeptoScript() As String
        Return My.Resources.script_cxcAuxiliarDeCuentasDepto.ToString
    End Function

    Public Function GetAuxiliarAnualDeptoScript()
        Return My.Resources.script_cxcAuxiliarDeCuentasAnioDepto.ToString
    End Function
#End Region

#Region "REPORTE.11 POLIZAS X FECHA"
    Public Function GetPolizasXFechaScript() As String
        Return My.Resources.script_cxcPolizasxFecha.ToString
    End Function

    ''' <summary>
    ''' Despite the name, this method returns nothing. It drops usp_RPT_CXCPOLIZASXFECHA03 if it
    ''' exists, then runs the resource script on the system connection.
    ''' </summary>
    Public Sub GetPolizasXFechaConUUIDScript()
        Try
            'Borrando el SP si es que existe
            SqlHelper.ExecuteNonQuery(String.Format("IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[{0}]') AND type in (N'P', N'PC')) DROP PROCEDURE [dbo].[{0}]", "usp_RPT_CXCPOLIZASXFECHA03"), CONFIG.SystemConnectionString)

            ' The drop runs first, so any CREATE of that same procedure inside the resource script
            ' cannot collide with an existing one.
            SqlHelper.ExecuteNonQuery(My.Resources.script_cxcPolizasxFechaConUUID, CONFIG.SystemConnectionString)

        Catch ex As Exception
            Dim Msg As String = String.Format("CLS_BasicCXCReportDAL.GetPolizasXFechaConUUIDScript: {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Sub

    ''' <summary>
    ''' Only the two dates are bound; the remaining five arguments are passed as NULL.
    ''' </summary>
    Public Function GetPolizasXFechaResumenScript()
        Dim Str As New System.Text.StringBuilder
        Str.AppendLine("EXECUTE USP_RPT_CXCPOLIZASXFECHA @INITIALDATE, @FINALDATE, NULL, NULL, NULL, NULL, NULL")
        Return Str.ToString
    End Function


#End Region

#Region "Reporte.17 SEMAFORO DE FACTURAS NO PAGADAS"

    ''' <summary>
    ''' Fills in the two tokens of the all-invoices traffic-light script. When the book
    ''' "eFact_Folios" exists, its header table name and the flag 1 are used; otherwise "dbENC" and
    ''' 0 are used.
    ''' </summary>
    Public Function GetSemaforoFacturasNoPagadasTODAS() As String
        Dim Str As String = My.Resources.script_cxcSemaforoFacturasNoPagadasTODAS
        Dim HeaderTableName As String = "dbENC"
        Dim IsFactura As Integer = 0
        Dim Book As New MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book
        Dim BookInfo = Book.GetBook("eFact_Folios")
        If BookInfo IsNot Nothing Then
            HeaderTableName = BookInfo.HeaderTableName
            IsFactura = 1
        End If
        ' The Integer flag is converted implicitly to text. For example, with the book present and
        ' its header table named T, "@@ISDALVATIX" becomes "1" and "@@EFACT_FOLIOS" becomes "T".
        Str = Str.Replace("@@ISDALVATIX", IsFactura).Replace("@@EFACT_FOLIOS", HeaderTableName).ToString()
        Return Str
    End Function

    ''' <summary>
    ''' This is the same lookup and substitution as GetSemaforoFacturasNoPagadasTODAS, applied to
    ''' the up-to-30-days script.
    ''' </summary>
    Public Function GetSemaforoFacturasNoPagadasHASTA30DIAS() As String
        Dim Str As String = My.Resources.script_cxcSemaforoFacturasNoPagadasHASTA30DIAS
        Dim HeaderTableName As String = "dbENC"
        Dim IsFactura As Integer = 0
        Dim Book As New MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book
        Dim BookInfo = Book.GetBook("eFact_Folios")
        If BookInfo IsNot Nothing Then
            HeaderTableName = BookInfo.HeaderTableName
            IsFactura = 1
        End If
        Str = Str.Replace("@@ISDALVATIX", IsFactura).Replace("@@EFACT_FOLIOS", HeaderTableName).ToString()
        Return Str
    End Function

    ''' <summary>
    ''' This is the same lookup and substitution, applied to the 31-to-45-days script.
    ''' </summary>
    Public Function GetSemaforoFacturasNoPagadas31A45DIAS() As String

        Dim Str As String = My.Resources.script_cxcSemaforoFacturasNoPagadas31A45DIAS
        Dim HeaderTableName As String = "dbENC"
        Dim IsFactura As Integer = 0
        Dim Book As New MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book
        Dim BookInfo = Book.GetBook("eFact_Folios")
        If BookInfo IsNot Nothing Then
            HeaderTableName = BookInfo.HeaderTableName
            IsFactura = 1
        End If
        Str = Str.Replace("@@ISDALVATIX", IsFactura).Replace("@@EFACT_FOLIOS", HeaderTableName).ToString()
        Return Str

    End Function

    ''' <summary>
    ''' This is the same lookup and substitution, applied to the over-45-days script.
    ''' </summary>
    Public Function GetSemaforoFacturasNoPagadasMASDE45DIAS() As String
        Dim Str As String = My.Resources.script_cxcSemaforoFacturasNoPagadasMASDE45DIAS
        Dim HeaderTableName As String = "dbENC"
        Dim IsFactura As Integer = 0
        Dim Book As New MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book
        Dim BookInfo = Book.GetBook("eFact_Folios")
        If BookInfo IsNot Nothing Then
            HeaderTableName = BookInfo.HeaderTableName
            IsFactura = 1
        End If
        Str = Str.Replace("@@ISDALVATIX", IsFactura).Replace("@@EFACT_FOLIOS", HeaderTableName).ToString()
        Return Str

    End Function

#End Region

#Region "#Reporte 21:55 Estado de Resultados"
    ''' <summary>
    ''' Obtiene el script de Estado de Resultados de un Año, Para Sinfonia Cuntables
    ''' </summary>
    ''' <returns>Devuelve el script de Estado de Resultados de un Año, Para Sinfonía Contable</returns>
    ''' <remarks>Script contenido en My.Resources.script_sinfEstadoDeResultados.sql</remarks>
    Public Function GetEstadodeResultadosScript() As String
        Return My.Resources.script_sinfEstadoDeResultados.ToString
    End Function


    ''' <summary>
    ''' Calls the same procedure as the per-department variant, binding month, year and department
    ''' and passing NULL as the fourth argument.
    ''' </summary>
    Public Function GetEstadodeResultadosXdeptoScript() As String
        Dim Str As New System.Text.StringBuilder
        Str.AppendLine("EXECUTE USP_RPT_sinfEstadoDeResultados @MES, @YEAR, @DEPTO, NULL")
        Return Str.ToString
    End Function
#End Region

#REGION "Reporte 22:56 Balance General"
    ''' <summary>
    ''' Obtiene el script de Balance General, Para Sinfonia Cuntables
    ''' </summary>
    ''' <returns>Devuelve el Balance General, Para Sinfonía Contable</returns>
    ''' <remarks>Script contenido en My.Resources.script_sinfBalanceGeneral.sql </remarks>
    Public Function GetBalanceGeneralScript() As String
        Return My.Resources.script_sinfBalanceGeneral.ToString
    End Function
#End Region

    Public Function GetSaldosQueryPrincipalScript() As String
        Dim Str As New System.Text.StringBuilder
        Str.AppendLine("--CONSEGUIMOS EL SALDO INICIAL DE LAS CUENTAS SEGUN EL MES")
        Str.AppendLine("SELECT ESALDO.CVECTACONTABLE,")
        ' The opening balance is the previous month's closing column. For example, @MES 4 reads
        ' SALDO03 and @MES 1 reads SALDO00. A missing value becomes 0, and an @MES outside 1 to 12
        ' matches no branch and yields NULL.
        Str.AppendLine("CASE WHEN @MES =1  THEN ISNULL(ESALDO.SALDO00,0)")
        Str.AppendLine("WHEN @MES =2  THEN ISNULL(ESALDO.SALDO01,0) ")
        Str.AppendLine("WHEN @MES =3  THEN ISNULL(ESALDO.SALDO02,0) ")
        Str.AppendLine("WHEN @MES =4  THEN ISNULL(ESALDO.SALDO03,0) ")
        Str.AppendLine("WHEN @MES =5  THEN ISNULL(ESALDO.SALDO04,0) ")
        Str.AppendLine("WHEN @MES =6  THEN ISNULL(ESALDO.SALDO05,0) ")
        Str.AppendLine("WHEN @MES =7  THEN ISNULL(ESALDO.SALDO06,0) ")
        Str.AppendLine("WHEN @MES =8  THEN ISNULL(ESALDO.SALDO07,0) ")
        Str.AppendLine("WHEN @MES =9  THEN ISNULL(ESALDO.SALDO08,0) ")
        Str.AppendLine("WHEN @MES =10 THEN ISNULL(ESALDO.SALDO09,0) ")
        Str.AppendLine("WHEN @MES =11 THEN ISNULL(ESALDO.SALDO10,0) ")
        Str.AppendLine("WHEN @MES =12 THEN ISNULL(ESALDO.SALDO11,0) ")
        Str.AppendLine("END  AS SALDOINICIAL")
        Str.AppendLine("INTO #TEMPORALSALDO")
        Str.AppendLine("FROM ESALDO")

        Str.AppendLine("--OBTENEMOS LOS CARGOS Y ABONOS DEL MES Y AGREGAMOS EL SALDOINICIAL")
        Str.AppendLine("SELECT TMP.SALDOINICIAL,C.CVECTACONTABLE,C.DESCRIPCION,P.CARGO,P.CREDITO,P.FECHAPOLIZA,P.CVEDEPARTAMENTO,")
        ' Types 1, 3 and 5 add charges and subtract credits, while types 2 and 4 do the reverse.
        ' For example, an opening balance of 100 with CARGO 30 and CREDITO 10 gives 120 for type 1
        ' and 80 for type 2. Any other type gives NULL.
        Str.AppendLine("CASE WHEN TIPOCUENTA=1 THEN TMP.SALDOINICIAL + P.CARGO - P.CREDITO")
        Str.AppendLine("WHEN TIPOCUENTA=2 THEN TMP.SALDOINICIAL + P.CREDITO - P.CARGO")
        Str.AppendLine("WHEN TIPOCUENTA=3 THEN TMP.SALDOINICIAL + P.CARGO - P.CREDITO")
        Str.AppendLine("WHEN TIPOCUENTA=4 THEN TMP.SALDOINICIAL + P.CREDITO - P.CARGO")
        Str.AppendLine("WHEN TIPOCUENTA=5 THEN TMP.SALDOINICIAL + P.CARGO - P.CREDITO")
        Str.AppendLine("END AS SALDODIARIO")
        Str.AppendLine("FROM EPOLIZA P")
        Str.AppendLine("JOIN ECUENTACONTABLE C ON C.CVECTACONTABLE=P.CVECTACONTABLE")
        ' These are inner joins, so an entry is dropped when its account is missing from
        ' ECUENTACONTABLE or has no row in ESALDO.
        Str.AppendLine("JOIN #TEMPORALSALDO TMP ON TMP.CVECTACONTABLE=C.CVECTACONTABLE")

        ' Only entries with a positive NUM_DOC whose process month and year match the parameters
        ' are kept.
        Str.AppendLine("WHERE(P.NUM_DOC > 0 And P.MESPROCESO = @MES And P.ANIOPROCESO = @YEAR)")
        ' The grouping has no aggregates; with the entry's own NUM_DOC in it, only the repeats of
        ' one entry collapse into one row, while two equal entries stay two rows.
        Str.AppendLine("GROUP BY C.CVECTACONTABLE,TMP.SALDOINICIAL,C.DESCRIPCION,P.CARGO,P.CREDITO,P.FECHAPOLIZA,P.CVEDEPARTAMENTO,C.TIPOCUENTA,P.NUM_DOC")
        ' Rows come out by entry date and then by account, which is the order a daily listing
        ' reads in.
        Str.AppendLine("ORDER BY P.FECHAPOLIZA, C.CVECTACONTABLE")
        Return Str.ToString
    End Function

#Region "#Reporte 33:65 Saldos Diarios"
    ''' <summary>
    ''' Obtiene el script de Saldos Diarios, Para Sinfonia Cuntables
    ''' </summary>
    ''' <returns>Devuelve el script de Saldos Diarios, Para Sinfonía Contable</returns>
    ''' <remarks>Script contenido en script_sinfSaldosDiarios.sql</remarks>
    Public Function GetSaldosDiariosScript() As String
        ' Binds only the month and year; the procedure builds the daily balances.
        Dim str As New StringBuilder
        str.AppendLine("EXECUTE USP_RPT_sinfSaldosQueryPrincipal @MES, @YEAR")
        Return str.ToString
    End Function
#End Region

    ''' <summary>
    ''' Returns exactly the same call as GetSaldosDiariosScript.
    ''' </summary>
    Public Function GetSaldoAcumuladoScript() As String
        Dim str As New StringBuilder
        str.AppendLine("EXECUTE USP_RPT_sinfSaldosQueryPrincipal @MES, @YEAR")
        Return str.ToString
    End Function
End Class
End Namespace
