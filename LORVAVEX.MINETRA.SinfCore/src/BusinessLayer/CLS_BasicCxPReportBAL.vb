' Creates or refreshes ten report definitions in the report catalog. Each definition has a name, a
' description, a SQL script taken from CLS_BasicCxPReportDAL and a list of prompt parameters.
' CreateBasicReports runs the ten builders in a fixed sequence. Each builder looks its report up
' by name through CLS_ReportBAL.GetReport, reuses the stored record or starts a new
' CLS_ReportInfo, overwrites its fields, and saves only when the record's ActualizarPorChk flag is
' set. In that case eight of the builders also store a .rpt layout from the project resources
' through CLS_FileAttach, keyed by "dbCONF_REPORTES" and the report's id. The builders share no
' state, because each one creates its own data-layer and business-layer objects.
Imports System.Data.SqlClient
Imports MinetraData.Data
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks

Namespace BusinessLayer
''' <summary>
''' Holds no fields. All work happens inside the private builder functions, which are reached only
''' through CreateBasicReports.
''' </summary>
Public Class CLS_BasicCxPReportBAL

    ''' <summary>
    ''' The constructor is empty, so a new instance needs no setup before CreateBasicReports is
    ''' called.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' This is the single public entry point. It calls every builder once and returns nothing. A
    ''' caller cannot tell from here which reports were saved or which ids they received.
    ''' </summary>
    Public Sub CreateBasicReports()

        ' The return value of each builder is discarded. Each builder reads and writes only its
        ' own report name, so the shown code does not require this order; the sequence only fixes
        ' the order in which the saves reach the catalog.
        cxp_AntiguedadSaldosPrincipal()
        cxp_AntiguedadSaldosResumido()
        cxp_AntiguedadSaldosDetallado()
        cxp_AntiguedadSaldosDetalladoSinFactCeros()
        cxp_EstadoDeCuentaDetallado()
        cxp_EstadoDeCuentaDetalladoSinFactCeros()
        DoctosParaPago()
        ImpresionCheque()
        ImpresionPolizaCheque()
        ReporteDIOT()

    End Sub

    ''' <summary>
    ''' Builds the main aging definition with six required parameters. Unlike most of its siblings,
    ''' it attaches no layout file. It returns the stored Id when the record has one, otherwise the
    ''' value returned by Save, otherwise 0.
    ''' </summary>
    Private Function cxp_AntiguedadSaldosPrincipal() As Int32
        Dim lresult As Int32 = 0
        Dim dalReportRef As New CLS_BasicCxPReportDAL
        ' The script is fetched before the catalog lookup. It always replaces SQLStatement on the
        ' record, so a re-run pushes the current DAL script over whatever text was stored before.
        Dim SqlStatement As String = dalReportRef.GetAntiguedadSaldosPrincipalScript
        Dim balReportRef As New CLS_ReportBAL
        Dim infoReporte As CLS_ReportInfo
        Dim infoParamCol As List(Of CLS_ReportQuestionInfo)

        ' The lookup key must stay identical to the Name assigned below. If the two drift apart,
        ' the lookup fails on every run and each saved run starts from a fresh CLS_ReportInfo
        ' instead of the stored record.
        infoReporte = balReportRef.GetReport("cxpAntiguedadDeSaldosQueryPrincipal")
        ' A missing record and a record with Id 0 or less are treated the same way. Both are
        ' replaced by a new CLS_ReportInfo, so nothing from a record without a positive id is
        ' carried forward.
        If infoReporte Is Nothing OrElse infoReporte.Id <= 0 Then infoReporte = New CLS_ReportInfo

        ' The fields are overwritten even on a record that already exists. The stored definition
        ' therefore always ends up matching this code, whatever was edited in the catalog.
        With infoReporte
            .Name = "cxpAntiguedadDeSaldosQueryPrincipal"
            .Description = "Reporte Antigüedad de Saldos (Reporte Principal)"
            .ReportType = CLS_ReportInfo.eReportType.Documentos
            .SQLStatement = SqlStatement

            ' The parameter list is rebuilt from scratch on each call and handed to Save as a
            ' whole. Parameters stored earlier are not merged in here.
            infoParamCol = New List(Of CLS_ReportQuestionInfo)
            Dim infoParam As CLS_ReportQuestionInfo

            ' FilterName is the placeholder expected in the SQL script, and FilterPrompt is the
            ' label shown to the user. FieldType "TEXTO" marks a text value. Obligatorio is set to
            ' True on all six parameters of this report.
            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CUENTA"
            infoParam.FilterPrompt = "Cuenta"
            infoParam.FieldType = "TEXTO"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = True
            infoParamCol.Add(infoParam)

            ' FieldType "FECHA" marks this cut-off date parameter as a date value. The other five
            ' builders that prompt for @FHACORTE use the same name and type.
            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@FHACORTE"
            infoParam.FilterPrompt = "Fecha Corte"
            infoParam.FieldType = "FECHA"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = True
            infoParamCol.Add(infoParam)

            ' Unlike the later builders, this one gives @TIPODRIVER no HelpId and no DefaultValue,
            ' so the user must type the number with no help attached to the prompt.
            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@TIPODRIVER"
            infoParam.FilterPrompt = "Formato Estado De Cuenta"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = True
            infoParamCol.Add(infoParam)

            ' The three limit parameters use the raw filter name as their prompt and have no
            ' default. The other builders label them "Límite 1..3" and default them to 30, 60 and
            ' 90.
            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CORTE1"
            infoParam.FilterPrompt = "@CORTE1"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = True
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CORTE2"
            infoParam.FilterPrompt = "@CORTE2"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = True
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CORTE3"
            infoParam.FilterPrompt = "@CORTE3"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = True
            infoParamCol.Add(infoParam)

            ' Saving happens only when the record's ActualizarPorChk flag is set. For a freshly
            ' created CLS_ReportInfo, the result depends on that class's default for the flag,
            ' which this code does not set.
            If .ActualizarPorChk Then
                lresult = balReportRef.Save(infoReporte, infoParamCol)
            End If
            ' The record's own Id takes priority over Save's return value. For example, a stored
            ' report with Id 42 returns 42 whether or not Save ran. A new record whose Id stays 0
            ' returns whatever Save returned, or 0 when no save happened.
            If .Id > 0 Then
                lresult = .Id
            Else
                lresult = lresult
            End If
        End With

        ' This builder has no attachment step, so its result is used only as this function's
        ' return value, and CreateBasicReports ignores it.
        Return lresult
    End Function

    ''' <summary>
    ''' Builds the summary aging definition. It has the same six parameters as the main report, plus
    ''' account and format help lookups and defaults for the format and the three limits. It then
    ''' stores the summary .rpt layout under the resulting id.
    ''' </summary>
    Private Function cxp_AntiguedadSaldosResumido() As Int32
        Dim lresult As Int32 = 0
        Dim dalReportRef As New CLS_BasicCxPReportDAL
        Dim SqlStatement As String = dalReportRef.GetAntiguedaSaldosResumidoScript
        Dim balReportRef As New CLS_ReportBAL
        Dim infoReporte As CLS_ReportInfo
        Dim infoParamCol As List(Of CLS_ReportQuestionInfo)

        infoReporte = balReportRef.GetReport("cxpAntiguedadDeSaldosResumido")
        If infoReporte Is Nothing OrElse infoReporte.Id <= 0 Then infoReporte = New CLS_ReportInfo

        With infoReporte
            .Name = "cxpAntiguedadDeSaldosResumido" 'ctCXP_SP_REPORTEANTIGSALDOS
            .Description = "Reporte de Antigüedad de Saldos Resumido."
            .ReportType = CLS_ReportInfo.eReportType.Documentos
            .SQLStatement = SqlStatement

            infoParamCol = New List(Of CLS_ReportQuestionInfo)
            Dim infoParam As CLS_ReportQuestionInfo

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CUENTA"
            infoParam.FilterPrompt = "Cuenta"
            infoParam.FieldType = "TEXTO"
            infoParam.CompareOperator = "="
            ' HelpId is computed on each call from CLS_CuentaContableBAL. It ties the account
            ' prompt to that class's account lookup help.
            infoParam.HelpId = CLS_CuentaContableBAL.GetHelp_Cuenta()
            infoParam.Obligatorio = True
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@FHACORTE"
            infoParam.FilterPrompt = "Fecha Corte"
            infoParam.FieldType = "FECHA"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = True
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@TIPODRIVER"
            infoParam.FilterPrompt = "Formato Estado De Cuenta"
            infoParam.FieldType = "NUMERO"
            ' This is the one parameter in the file whose comparison operator is the text "Igual
            ' a" instead of "=". Any code that interprets CompareOperator sees that exact string
            ' for this report.
            infoParam.CompareOperator = "Igual a"
            ' Format 0 is preselected for the aging reports. The two account-statement builders
            ' preselect 1 instead.
            infoParam.DefaultValue = 0
            infoParam.HelpId = CLS__DriverEstadoDeCuentaBAL.GetHelp_DriverEstadoDeCuenta()
            infoParam.Obligatorio = True
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CORTE1"
            infoParam.FilterPrompt = "Límite 1"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = True
            ' The three limits default to 30, 60 and 90, rising in steps of 30. A user who accepts
            ' all the defaults sends @CORTE1=30, @CORTE2=60 and @CORTE3=90 to the script.
            infoParam.DefaultValue = 30
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CORTE2"
            infoParam.FilterPrompt = "Límite 2"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = True
            infoParam.DefaultValue = 60
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CORTE3"
            infoParam.FilterPrompt = "Límite 3"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = True
            infoParam.DefaultValue = 90
            infoParamCol.Add(infoParam)

            If .ActualizarPorChk Then
                lresult = balReportRef.Save(infoReporte, infoParamCol)
            End If
            If .Id > 0 Then
                lresult = .Id
            Else
                lresult = lresult
            End If
        End With

        ' The flag is read again after the With block, so the attachment is written only in runs
        ' where the definition was also saved. lresult then carries the id from the step above.
        If infoReporte.ActualizarPorChk = True Then

            ' The .rpt layout is compiled into the assembly as a byte array. Changing the layout
            ' means replacing this resource and rebuilding, not editing a file on disk.
            Dim WithStream As Byte() = My.Resources.cxpAntiguedadDeSaldosRESUMIDO16_39_R
            Dim balFileAttach As New CLS_FileAttach
            Dim infoFileAttach As CLS_FileAttachInfo
            ' Attachments are addressed by the pair ("dbCONF_REPORTES", report id). Because
            ' lresult is used as the id, the layout follows the report record found or created
            ' above.
            infoFileAttach = balFileAttach.GetFileAttach("dbCONF_REPORTES", lresult, False)
            ' An existing attachment is updated in place. Otherwise a new one is created already
            ' carrying the program key and report id, so that Save files it under the same pair
            ' used for the lookup.
            If infoFileAttach Is Nothing OrElse infoFileAttach.Id <= 0 Then
                infoFileAttach = New CLS_FileAttachInfo() With {.ProgramSec = "dbCONF_REPORTES", .IdSec = lresult}
            End If
            ' The attach date is set to local time on each save, so it records the latest refresh
            ' rather than the first creation.
            infoFileAttach.AttachDate = Now
            ' The stored file name and the resource bytes are set together. When one of them
            ' changes, the other must change with it so that the name describes the content.
            infoFileAttach.FileName = "cxpAntiguedadDeSaldosRESUMIDO16_39_R.rpt"
            infoFileAttach.FileData = WithStream
            ' Saved separately from the report definition. If this call fails, the report row from
            ' Save above remains with its previous or missing layout.
            balFileAttach.Save(infoFileAttach)

        End If

        Return lresult
    End Function

    Private Function cxp_AntiguedadSaldosDetallado() As Int32
        Dim lresult As Int32 = 0
        Dim dalReportRef As New CLS_BasicCxPReportDAL
        Dim SqlStatement As String = dalReportRef.GetAntiguedaSaldosDetalladoScript
        Dim balReportRef As New CLS_ReportBAL
        Dim infoReporte As CLS_ReportInfo
        Dim infoParamCol As List(Of CLS_ReportQuestionInfo)

        infoReporte = balReportRef.GetReport("cxpAntiguedadDeSaldosDetallado")
        If infoReporte Is Nothing OrElse infoReporte.Id <= 0 Then infoReporte = New CLS_ReportInfo

        With infoReporte
            .Name = "cxpAntiguedadDeSaldosDetallado"
            .Description = "Reporte de Antigüedad de Saldos Detallado"
            .ReportType = CLS_ReportInfo.eReportType.Documentos
            .SQLStatement = SqlStatement

            infoParamCol = New List(Of CLS_ReportQuestionInfo)
            Dim infoParam As CLS_ReportQuestionInfo

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CUENTA"
            infoParam.FilterPrompt = "Cuenta"
            infoParam.FieldType = "TEXTO"
            infoParam.CompareOperator = "="
            infoParam.HelpId = CLS_CuentaContableBAL.GetHelp_Cuenta()
            infoParam.Obligatorio = True
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@FHACORTE"
            infoParam.FilterPrompt = "Fecha Corte"
            infoParam.FieldType = "FECHA"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = True
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@TIPODRIVER"
            infoParam.FilterPrompt = "Formato Estado De Cuenta"
            infoParam.FieldType = "NUMERO"
            ' Here the format parameter uses "=" where the summary report's identical parameter
            ' uses "Igual a".
            infoParam.CompareOperator = "="
            infoParam.DefaultValue = 0
            infoParam.HelpId = CLS__DriverEstadoDeCuentaBAL.GetHelp_DriverEstadoDeCuenta()
            infoParam.Obligatorio = True
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CORTE1"
            infoParam.FilterPrompt = "Límite 1"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = True
            infoParam.DefaultValue = 30
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CORTE2"
            infoParam.FilterPrompt = "Límite 2"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = True
            infoParam.DefaultValue = 60
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CORTE3"
            infoParam.FilterPrompt = "Límite 3"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = True
            infoParam.DefaultValue = 90
            infoParamCol.Add(infoParam)

            If .ActualizarPorChk Then
                lresult = balReportRef.Save(infoReporte, infoParamCol)
            End If
            If .Id > 0 Then
                lresult = .Id
            Else
                lresult = lresult
            End If
        End With

        ' Identical attachment path to the summary report. Only the resource bytes and file name
        ' differ, and they are keyed to this report's id.
        If infoReporte.ActualizarPorChk = True Then

            Dim WithStream As Byte() = My.Resources.cxpAntiguedadDeSaldosDETALLADO11_6_R
            Dim balFileAttach As New CLS_FileAttach
            Dim infoFileAttach As CLS_FileAttachInfo
            infoFileAttach = balFileAttach.GetFileAttach("dbCONF_REPORTES", lresult, False)
            If infoFileAttach Is Nothing OrElse infoFileAttach.Id <= 0 Then
                infoFileAttach = New CLS_FileAttachInfo() With {.ProgramSec = "dbCONF_REPORTES", .IdSec = lresult}
            End If
            infoFileAttach.AttachDate = Now
            infoFileAttach.FileName = "cxpAntiguedadDeSaldosDETALLADO11_6_R.rpt"
            infoFileAttach.FileData = WithStream
            balFileAttach.Save(infoFileAttach)

        End If

        Return lresult
    End Function

    ''' <summary>
    ''' Same six parameters and defaults as the detailed aging report. A separate DAL script and
    ''' layout make this a distinct catalog entry with its own name and id.
    ''' </summary>
    Private Function cxp_AntiguedadSaldosDetalladoSinFactCeros() As Int32
        Dim lresult As Int32 = 0
        Dim dalReportRef As New CLS_BasicCxPReportDAL
        ' The only input that sets this report's data apart from the detailed aging report is the
        ' script returned here. The parameter definitions are the same.
        Dim SqlStatement As String = dalReportRef.GetAntiguedaSaldosDetalladoSinFactCerosScript
        Dim balReportRef As New CLS_ReportBAL
        Dim infoReporte As CLS_ReportInfo
        Dim infoParamCol As List(Of CLS_ReportQuestionInfo)

        infoReporte = balReportRef.GetReport("cxpAntiguedadDeSaldosDetalladoSinFactCeros")
        If infoReporte Is Nothing OrElse infoReporte.Id <= 0 Then infoReporte = New CLS_ReportInfo

        With infoReporte
            .Name = "cxpAntiguedadDeSaldosDetalladoSinFactCeros" 'ctCXP_SP_RPTEANTIGSALDOSDETSINFACTCEROS
            .Description = "Reporte de Antigüedad de Saldos Detallado sin Facturas en Ceros."
            .ReportType = CLS_ReportInfo.eReportType.Documentos
            .SQLStatement = SqlStatement

            infoParamCol = New List(Of CLS_ReportQuestionInfo)
            Dim infoParam As CLS_ReportQuestionInfo

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CUENTA"
            infoParam.FilterPrompt = "Cuenta"
            infoParam.FieldType = "TEXTO"
            infoParam.CompareOperator = "="
            infoParam.HelpId = CLS_CuentaContableBAL.GetHelp_Cuenta()
            infoParam.Obligatorio = True
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@FHACORTE"
            infoParam.FilterPrompt = "Fecha Corte"
            infoParam.FieldType = "FECHA"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = True
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@TIPODRIVER"
            infoParam.FilterPrompt = "Formato Estado De Cuenta"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            infoParam.DefaultValue = 0
            infoParam.HelpId = CLS__DriverEstadoDeCuentaBAL.GetHelp_DriverEstadoDeCuenta()
            infoParam.Obligatorio = True
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CORTE1"
            infoParam.FilterPrompt = "Límite 1"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = True
            infoParam.DefaultValue = 30
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CORTE2"
            infoParam.FilterPrompt = "Límite 2"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = True
            infoParam.DefaultValue = 60
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CORTE3"
            infoParam.FilterPrompt = "Límite 3"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = True
            infoParam.DefaultValue = 90
            infoParamCol.Add(infoParam)

            If .ActualizarPorChk Then
                lresult = balReportRef.Save(infoReporte, infoParamCol)
            End If
            If .Id > 0 Then
                lresult = .Id
            Else
                lresult = lresult
            End If
        End With

        If infoReporte.ActualizarPorChk = True Then

            ' This report's layout is stored as its own resource. It is written to the attachment
            ' keyed by this builder's id, not to the detailed report's id.
            Dim WithStream As Byte() = My.Resources.cxpAntiguedadDeSaldosDETALLAD_SnFc17_21
            Dim balFileAttach As New CLS_FileAttach
            Dim infoFileAttach As CLS_FileAttachInfo
            infoFileAttach = balFileAttach.GetFileAttach("dbCONF_REPORTES", lresult, False)
            If infoFileAttach Is Nothing OrElse infoFileAttach.Id <= 0 Then
                infoFileAttach = New CLS_FileAttachInfo() With {.ProgramSec = "dbCONF_REPORTES", .IdSec = lresult}
            End If
            infoFileAttach.AttachDate = Now
            infoFileAttach.FileName = "cxpAntiguedadDeSaldosDETALLAD_SnFc17_21.rpt"
            infoFileAttach.FileData = WithStream
            balFileAttach.Save(infoFileAttach)

        End If

        Return lresult
    End Function

    ''' <summary>
    ''' Builds the detailed account-statement definition. Only the three limit parameters are
    ''' explicitly optional; the first three leave Obligatorio unset. The format defaults to 1.
    ''' </summary>
    Private Function cxp_EstadoDeCuentaDetallado() As Int32
        Dim lresult As Int32 = 0
        Dim dalReportRef As New CLS_BasicCxPReportDAL
        Dim SqlStatement As String = dalReportRef.GetEstadoDeCuentaDetalladoScript
        Dim balReportRef As New CLS_ReportBAL
        Dim infoReporte As CLS_ReportInfo
        Dim infoParamCol As List(Of CLS_ReportQuestionInfo)

        infoReporte = balReportRef.GetReport("cxpEstadoDeCuentaDetallado")
        If infoReporte Is Nothing OrElse infoReporte.Id <= 0 Then infoReporte = New CLS_ReportInfo

        With infoReporte
            .Name = "cxpEstadoDeCuentaDetallado" 'ctCXP_SP_REPORTEESTADOCTADETALLADO
            .Description = "Reporte de Estado de Cuenta Detallado."
            .ReportType = CLS_ReportInfo.eReportType.Documentos
            .SQLStatement = SqlStatement

            infoParamCol = New List(Of CLS_ReportQuestionInfo)
            Dim infoParam As CLS_ReportQuestionInfo

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CUENTA"
            infoParam.FilterPrompt = "Cuenta"
            infoParam.FieldType = "TEXTO"
            infoParam.CompareOperator = "="
            infoParam.HelpId = CLS_CuentaContableBAL.GetHelp_Cuenta()
            ' No Obligatorio is set on the account, date or format parameters of this report, so
            ' whether they are required depends on CLS_ReportQuestionInfo's default.
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@FHACORTE"
            infoParam.FilterPrompt = "Fecha Corte"
            infoParam.FieldType = "FECHA"
            infoParam.CompareOperator = "="
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@TIPODRIVER"
            infoParam.FilterPrompt = "Formato Estado De Cuenta"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            ' Default format 1 differs from the 0 preselected by the aging builders. The same
            ' HelpId lookup is attached.
            infoParam.DefaultValue = 1
            infoParam.HelpId = CLS__DriverEstadoDeCuentaBAL.GetHelp_DriverEstadoDeCuenta()
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CORTE1"
            infoParam.FilterPrompt = "Límite 1"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            ' Obligatorio is explicitly False, so the user may leave the limit empty. The default
            ' of 30 is still offered.
            infoParam.Obligatorio = False
            infoParam.DefaultValue = 30
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CORTE2"
            infoParam.FilterPrompt = "Límite 2"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = False
            infoParam.DefaultValue = 60
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CORTE3"
            infoParam.FilterPrompt = "Límite 3"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = False
            infoParam.DefaultValue = 90
            infoParamCol.Add(infoParam)

            If .ActualizarPorChk Then
                lresult = balReportRef.Save(infoReporte, infoParamCol)
            End If
            If .Id > 0 Then
                lresult = .Id
            Else
                lresult = lresult
            End If
        End With

        ' Attaches the statement layout under this report's id, following the same fetch-or-create
        ' and save steps as the aging builders.
        If infoReporte.ActualizarPorChk = True Then

            Dim WithStream As Byte() = My.Resources.cxpEstadoDeCuentaDETALLADO6
            Dim balFileAttach As New CLS_FileAttach
            Dim infoFileAttach As CLS_FileAttachInfo
            infoFileAttach = balFileAttach.GetFileAttach("dbCONF_REPORTES", lresult, False)
            If infoFileAttach Is Nothing OrElse infoFileAttach.Id <= 0 Then
                infoFileAttach = New CLS_FileAttachInfo() With {.ProgramSec = "dbCONF_REPORTES", .IdSec = lresult}
            End If
            infoFileAttach.AttachDate = Now
            infoFileAttach.FileName = "cxpEstadoDeCuentaDETALLADO6.rpt"
            infoFileAttach.FileData = WithStream
            balFileAttach.Save(infoFileAttach)

        End If

        Return lresult
    End Function

    ''' <summary>
    ''' Mirrors the detailed statement builder: the same parameters, the same format default of 1
    ''' and the same optional limits. The name, description, DAL script and layout resource differ.
    ''' </summary>
    Private Function cxp_EstadoDeCuentaDetalladoSinFactCeros() As Int32
        Dim lresult As Int32 = 0
        Dim dalReportRef As New CLS_BasicCxPReportDAL
        Dim SqlStatement As String = dalReportRef.GetEstadoDeCuentaDetalladoSinFactCerosScript
        Dim balReportRef As New CLS_ReportBAL
        Dim infoReporte As CLS_ReportInfo
        Dim infoParamCol As List(Of CLS_ReportQuestionInfo)

        infoReporte = balReportRef.GetReport("cxpEstadoDeCuentaDetalladoSinFactCeros")
        If infoReporte Is Nothing OrElse infoReporte.Id <= 0 Then infoReporte = New CLS_ReportInfo

        With infoReporte
            .Name = "cxpEstadoDeCuentaDetalladoSinFactCeros" 'ctCXP_SP_REPORTEESTADOCTADETSINFACTCEROS
            .Description = "Estado de Cuenta Detallado sin facturas en Cero."
            .ReportType = CLS_ReportInfo.eReportType.Documentos
            .SQLStatement = SqlStatement

            infoParamCol = New List(Of CLS_ReportQuestionInfo)
            Dim infoParam As CLS_ReportQuestionInfo

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CUENTA"
            infoParam.FilterPrompt = "Cuenta"
            infoParam.FieldType = "TEXTO"
            infoParam.CompareOperator = "="
            infoParam.HelpId = CLS_CuentaContableBAL.GetHelp_Cuenta()
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@FHACORTE"
            infoParam.FilterPrompt = "Fecha Corte"
            infoParam.FieldType = "FECHA"
            infoParam.CompareOperator = "="
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@TIPODRIVER"
            infoParam.FilterPrompt = "Formato Estado De Cuenta"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            ' As in the detailed statement, format 1 is preselected and the account-statement
            ' driver help is attached.
            infoParam.DefaultValue = 1
            infoParam.HelpId = CLS__DriverEstadoDeCuentaBAL.GetHelp_DriverEstadoDeCuenta()
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CORTE1"
            infoParam.FilterPrompt = "Límite 1"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = False
            infoParam.DefaultValue = 30
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CORTE2"
            infoParam.FilterPrompt = "Límite 2"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = False
            infoParam.DefaultValue = 60
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CORTE3"
            infoParam.FilterPrompt = "Límite 3"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            infoParam.Obligatorio = False
            infoParam.DefaultValue = 90
            infoParamCol.Add(infoParam)

            If .ActualizarPorChk Then
                lresult = balReportRef.Save(infoReporte, infoParamCol)
            End If
            If .Id > 0 Then
                lresult = .Id
            Else
                lresult = lresult
            End If
        End With

        If infoReporte.ActualizarPorChk = True Then

            Dim WithStream As Byte() = My.Resources.cxpEstadoDeCuentaDETALLADOSnFctCero7
            Dim balFileAttach As New CLS_FileAttach
            Dim infoFileAttach As CLS_FileAttachInfo
            infoFileAttach = balFileAttach.GetFileAttach("dbCONF_REPORTES", lresult, False)
            If infoFileAttach Is Nothing OrElse infoFileAttach.Id <= 0 Then
                infoFileAttach = New CLS_FileAttachInfo() With {.ProgramSec = "dbCONF_REPORTES", .IdSec = lresult}
            End If
            infoFileAttach.AttachDate = Now
            infoFileAttach.FileName = "cxpEstadoDeCuentaDETALLADOSnFctCero7.rpt"
            infoFileAttach.FileData = WithStream
            balFileAttach.Save(infoFileAttach)

        End If

        Return lresult
    End Function

    ''' <summary>
    ''' Builds the definition for documents to be paid. It declares no prompt parameters, so the
    ''' script runs with no user input supplied through this catalog.
    ''' </summary>
    Private Function DoctosParaPago() As Int32
        Dim lresult As Int32 = 0
        Dim dalReportRef As New CLS_BasicCxPReportDAL
        Dim SqlStatement As String = dalReportRef.GetDoctosParaPago_Script
        Dim balReportRef As New CLS_ReportBAL
        Dim infoReporte As CLS_ReportInfo
        Dim infoParamCol As List(Of CLS_ReportQuestionInfo)

        infoReporte = balReportRef.GetReport("cxpRpteDoctosPago")
        If infoReporte Is Nothing OrElse infoReporte.Id <= 0 Then infoReporte = New CLS_ReportInfo

        With infoReporte
            .Name = "cxpRpteDoctosPago"    'ctCXP_SP_RPTEDOCTOSPARAPAGO
            .Description = "Reporte Documentos para Pago"
            .ReportType = CLS_ReportInfo.eReportType.Documentos
            .SQLStatement = SqlStatement

            ' Even with zero entries, the empty list is passed to Save.
            infoParamCol = New List(Of CLS_ReportQuestionInfo)

            If .ActualizarPorChk Then
                lresult = balReportRef.Save(infoReporte, infoParamCol)
            End If
            If .Id > 0 Then
                lresult = .Id
            Else
                lresult = lresult
            End If
        End With

        If infoReporte.ActualizarPorChk = True Then

            ' This layout is stored under this report's id in the same way as the other attached
            ' reports.
            Dim WithStream As Byte() = My.Resources.cxpRpteDoctosPago2
            Dim balFileAttach As New CLS_FileAttach
            Dim infoFileAttach As CLS_FileAttachInfo
            infoFileAttach = balFileAttach.GetFileAttach("dbCONF_REPORTES", lresult, False)
            If infoFileAttach Is Nothing OrElse infoFileAttach.Id <= 0 Then
                infoFileAttach = New CLS_FileAttachInfo() With {.ProgramSec = "dbCONF_REPORTES", .IdSec = lresult}
            End If
            infoFileAttach.AttachDate = Now
            infoFileAttach.FileName = "cxpRpteDoctosPago2.rpt"
            infoFileAttach.FileData = WithStream
            balFileAttach.Save(infoFileAttach)

        End If

        Return lresult
    End Function

    ''' <summary>
    ''' Builds the check-printing definition. It has three text parameters: the first check, the
    ''' last check and the checkbook key. It then attaches a layout under the resulting id.
    ''' </summary>
    Private Function ImpresionCheque() As Int32
        Dim lresult As Int32 = 0
        Dim dalReportRef As New CLS_BasicCxPReportDAL
        Dim SqlStatement As String = dalReportRef.GetImpresionCheque_Script
        Dim balReportRef As New CLS_ReportBAL
        Dim infoReporte As CLS_ReportInfo
        Dim infoParamCol As List(Of CLS_ReportQuestionInfo)

        infoReporte = balReportRef.GetReport("cxpCheque1")
        If infoReporte Is Nothing OrElse infoReporte.Id <= 0 Then infoReporte = New CLS_ReportInfo

        With infoReporte
            .Name = "cxpCheque1" 'REPORTEIMPRESIONCHEQUE
            .Description = "Reporte Impresion de Cheque CXP"
            .ReportType = CLS_ReportInfo.eReportType.Documentos
            .SQLStatement = SqlStatement

            infoParamCol = New List(Of CLS_ReportQuestionInfo)
            Dim infoParam As CLS_ReportQuestionInfo

            infoParam = New CLS_ReportQuestionInfo
            ' Both ends of the check range are typed as TEXTO, so any ordering between them is
            ' textual. For example, "9" sorts after "10". None of the three parameters sets
            ' Obligatorio or a default.
            infoParam.FilterName = "@CHEQUEINICIAL"
            infoParam.FilterPrompt = "Cheque Inicial"
            infoParam.FieldType = "TEXTO"
            infoParam.CompareOperator = "="
            infoParamCol.Add(infoParam)

            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CHEQUEFINAL"
            infoParam.FilterPrompt = "Cheque Final"
            infoParam.FieldType = "TEXTO"
            infoParam.CompareOperator = "="
            infoParamCol.Add(infoParam)

            ' The prompt text is "IdChequera", while the placeholder is @CVECHEQUERA. The script
            ' sees the placeholder name, not the prompt.
            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@CVECHEQUERA"
            infoParam.FilterPrompt = "IdChequera"
            infoParam.FieldType = "TEXTO"
            infoParam.CompareOperator = "="
            infoParamCol.Add(infoParam)

            If .ActualizarPorChk Then
                lresult = balReportRef.Save(infoReporte, infoParamCol)
            End If
            If .Id > 0 Then
                lresult = .Id
            Else
                lresult = lresult
            End If
        End With

        If infoReporte.ActualizarPorChk = True Then

            ' The resource attached to the check report is cxpChequePoliza5_02, stored as
            ' cxpChequePoliza5_02.rpt.
            Dim WithStream As Byte() = My.Resources.cxpChequePoliza5_02
            Dim balFileAttach As New CLS_FileAttach
            Dim infoFileAttach As CLS_FileAttachInfo
            infoFileAttach = balFileAttach.GetFileAttach("dbCONF_REPORTES", lresult, False)
            If infoFileAttach Is Nothing OrElse infoFileAttach.Id <= 0 Then
                infoFileAttach = New CLS_FileAttachInfo() With {.ProgramSec = "dbCONF_REPORTES", .IdSec = lresult}
            End If
            infoFileAttach.AttachDate = Now
            infoFileAttach.FileName = "cxpChequePoliza5_02.rpt"
            infoFileAttach.FileData = WithStream
            balFileAttach.Save(infoFileAttach)

        End If

        Return lresult
    End Function

    ''' <summary>
    ''' Builds the definition for a check's accounting-entry print. It has a single numeric folio
    ''' parameter and no layout attachment, so its result is just the report's id.
    ''' </summary>
    Private Function ImpresionPolizaCheque() As Int32
        Dim lresult As Int32 = 0
        Dim dalReportRef As New CLS_BasicCxPReportDAL
        Dim SqlStatement As String = dalReportRef.GetImpresionPolizaCheque_Script
        Dim balReportRef As New CLS_ReportBAL
        Dim infoReporte As CLS_ReportInfo
        Dim infoParamCol As List(Of CLS_ReportQuestionInfo)

        infoReporte = balReportRef.GetReport("cxpChequePoliza1")
        If infoReporte Is Nothing OrElse infoReporte.Id <= 0 Then infoReporte = New CLS_ReportInfo

        With infoReporte
            .Name = "cxpChequePoliza1" 'ctCXP_REPORTEIMPRESPOLIZACHEQUE
            .Description = "Reporte Impresion de la Póliza de un Cheque CXP"
            .ReportType = CLS_ReportInfo.eReportType.Documentos
            .SQLStatement = SqlStatement

            infoParamCol = New List(Of CLS_ReportQuestionInfo)
            Dim infoParam As CLS_ReportQuestionInfo

            infoParam = New CLS_ReportQuestionInfo
            ' The folio is typed NUMERO. Unlike the text check numbers in the check-printing
            ' report, it is compared as a number.
            infoParam.FilterName = "@FOLIOPOLIZA"
            infoParam.FilterPrompt = "FolioPoliza"
            infoParam.FieldType = "NUMERO"
            infoParam.CompareOperator = "="
            infoParamCol.Add(infoParam)

            ' The save uses the same ActualizarPorChk gate as the other builders. Nothing further
            ' is written afterwards for this report.
            If .ActualizarPorChk Then
                lresult = balReportRef.Save(infoReporte, infoParamCol)
            End If
            If .Id > 0 Then
                lresult = .Id
            Else
                lresult = lresult
            End If
        End With

        ' When Id is positive, the returned value is that Id. CreateBasicReports discards it
        ' either way.
        Return lresult
    End Function

    ''' <summary>
    ''' Builds the DIOT report definition. It has one date parameter and stores its layout under the
    ''' resulting id.
    ''' </summary>
    Private Function ReporteDIOT() As Int32
        Dim lresult As Int32 = 0
        Dim dalReportRef As New CLS_BasicCxPReportDAL
        Dim SqlStatement As String = dalReportRef.GetReporteDIOT_Script
        Dim balReportRef As New CLS_ReportBAL
        Dim infoReporte As CLS_ReportInfo
        Dim infoParamCol As List(Of CLS_ReportQuestionInfo)

        ' The spelling "cxpRerporteDIOT" must match the Name below exactly. The lookup relies on
        ' it to find the stored record on later runs.
        infoReporte = balReportRef.GetReport("cxpRerporteDIOT")
        If infoReporte Is Nothing OrElse infoReporte.Id <= 0 Then infoReporte = New CLS_ReportInfo

        With infoReporte
            .Name = "cxpRerporteDIOT" 'ctCXP_SP_RPTEREPORTEDIOT
            .Description = "Reporte DIOT"
            .ReportType = CLS_ReportInfo.eReportType.Documentos
            .SQLStatement = SqlStatement

            infoParamCol = New List(Of CLS_ReportQuestionInfo)
            Dim infoParam As CLS_ReportQuestionInfo

            ' The cut-off date is the report's only parameter. It leaves Obligatorio and the
            ' default unset, unlike the aging reports, which mark @FHACORTE as required.
            infoParam = New CLS_ReportQuestionInfo
            infoParam.FilterName = "@FHACORTE"
            infoParam.FilterPrompt = "Fecha Corte"
            infoParam.FieldType = "FECHA"
            infoParam.CompareOperator = "="
            infoParamCol.Add(infoParam)

            If .ActualizarPorChk Then
                lresult = balReportRef.Save(infoReporte, infoParamCol)
            End If
            If .Id > 0 Then
                lresult = .Id
            Else
                lresult = lresult
            End If
        End With

        If infoReporte.ActualizarPorChk = True Then

            ' The DIOT layout bytes come from the resources and are attached only in runs where
            ' the definition itself was saved.
            Dim WithStream As Byte() = My.Resources.cxpReporteDIOT00
            Dim balFileAttach As New CLS_FileAttach
            Dim infoFileAttach As CLS_FileAttachInfo
            infoFileAttach = balFileAttach.GetFileAttach("dbCONF_REPORTES", lresult, False)
            If infoFileAttach Is Nothing OrElse infoFileAttach.Id <= 0 Then
                infoFileAttach = New CLS_FileAttachInfo() With {.ProgramSec = "dbCONF_REPORTES", .IdSec = lresult}
            End If
            infoFileAttach.AttachDate = Now
            infoFileAttach.FileName = "cxpReporteDIOT00.rpt"
            infoFileAttach.FileData = WithStream
            balFileAttach.Save(infoFileAttach)

        End If

        ' The value returned is the report id used for the attachment, or 0 when there was no
        ' stored id and no save.
        Return lresult
    End Function

End Class
End Namespace
