' Builds ten stored report definitions and writes them to the report catalogue. Each one gets a
' fixed name, a description, SQL text taken from CLS_BasicCxCReportDAL and a list of filter
' questions. CreateBasicReports is the only public entry point; each private builder works on its
' own. A builder looks up an existing definition by name, overwrites its fields, and saves it
' through CLS_ReportBAL only when the definition's ActualizarPorChk flag is set. Five builders
' also store an embedded .rpt layout as a file attachment keyed by the resulting report id. The
' builders share no state.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks

Namespace BusinessLayer
    ''' <summary>
    ''' Stateless: every method creates its own DAL, report and attachment objects, so the builders
    ''' can be called in any combination.
    ''' </summary>
    Public Class CLS_BasicCxCReportBAL

#Region "Public Methods"
        ''' <summary>
        ''' Runs every report builder once, after the two setup calls on a fresh DAL instance. The
        ''' ids the builders return are discarded here. Each builder decides for itself, through
        ''' ActualizarPorChk, whether it writes anything.
        ''' </summary>
        Public Sub CreateBasicReports()
            ' This DAL instance is used only for the two setup calls; each builder below creates
            ' its own instance to fetch its SQL text.
            Dim objBasicCxCReportDAL As New CLS_BasicCxCReportDAL
            ' Called before any builder runs, so whatever these two calls prepare is in place
            ' before the report SQL is requested.
            objBasicCxCReportDAL.DatosDeEmpresa()
            objBasicCxCReportDAL.ConfigGeneralCXC()

            ' Six builders with six filter questions each: account, cutoff date, statement format
            ' and three limits. All but the first also attach an .rpt layout.
            cxc_AntiguedadSaldosPrincipal()
            cxc_AntiguedadSaldosResumido()
            cxc_AntiguedadSaldosDetallado()
            cxc_AntiguedadSaldosDetalladoSinFactCeros()
            cxc_EstadoDeCuentaDetallado()
            cxc_EstadoDeCuentaDetalladoSinFactCeros()

            ' Four builders with a single cutoff-date question and no layout attachment.
            cxcSemaforoFacturasNoPagadas31A45DIAS()
            cxcSemaforoFacturasNoPagadasHASTA30DIAS()
            cxcSemaforoFacturasNoPagadasMASDE45DIAS()
            cxcSemaforoFacturasNoPagadasTODAS()

        End Sub
        ''' <summary>
        ''' Builds the main definition without help lists, defaults or a layout file. The three
        ''' limit questions use their filter names as prompts. Returns the stored report id, or 0
        ''' when nothing was saved and no existing id was found.
        ''' </summary>
        Private Function cxc_AntiguedadSaldosPrincipal() As Integer
            ' Stays 0 unless Save is called or the looked-up definition already has a positive Id.
            Dim ReportId As Integer = 0
            Dim objBasicCxCReportDAL As New CLS_BasicCxCReportDAL
            ' SQL text is fetched on every call, so a saved definition always receives the DAL's
            ' current script when the save happens.
            Dim sSqlStatement As String = objBasicCxCReportDAL.GetAntiguedadSaldosPrincipalScript()
            Dim objReportBAL As New CLS_ReportBAL
            ' Lookup is by the same name string written into .Name below; if the two ever differ,
            ' each run would create a new definition instead of updating the old one.
            Dim objReportInfo As CLS_ReportInfo = objReportBAL.GetReport("cxcAntiguedadDeSaldosQueryPrincipal")

            ' A Nothing result and a result with Id 0 or less are treated alike: a blank
            ' definition is used. Blank fields such as ActualizarPorChk then come from
            ' CLS_ReportInfo's own defaults.
            If objReportInfo Is Nothing OrElse objReportInfo.Id <= 0 Then
                objReportInfo = New CLS_ReportInfo
            End If
            ' The fields below are overwritten even on an existing definition, so any edits made
            ' to these values elsewhere are replaced by the values hard-coded here.
            With objReportInfo
                .Name = "cxcAntiguedadDeSaldosQueryPrincipal"
                .Description = "Reporte Antigüedad de Saldos (Reporte Principal)"
                .ReportType = CLS_ReportInfo.eReportType.Ninguno
                .SQLStatement = sSqlStatement
                ' The question list is rebuilt from scratch on each call and handed to Save whole.
                ' The list order below (account, date, format, limit 1, 2, 3) is the order passed
                ' to Save, whatever the variable numbers say.
                Dim lstQuestions As List(Of CLS_ReportQuestionInfo) = New List(Of CLS_ReportQuestionInfo)
                Dim objQuestion1 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                ' Filter names carry the "@" prefix used for parameter names; they are the link
                ' between the question and the SQL text.
                objQuestion1.FilterName = "@CUENTA"
                objQuestion1.FilterPrompt = "Cuenta"
                objQuestion1.FieldType = "TEXTO"
                objQuestion1.CompareOperator = "="
                ' Every question in this method is marked mandatory, with no default value.
                objQuestion1.Obligatorio = True
                lstQuestions.Add(objQuestion1)
                Dim objQuestion2 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion2.FilterName = "@FHACORTE"
                objQuestion2.FilterPrompt = "Fecha Corte"
                objQuestion2.FieldType = "FECHA"
                objQuestion2.CompareOperator = "="
                objQuestion2.Obligatorio = True
                lstQuestions.Add(objQuestion2)
                ' Named objQuestion7 but added third, right after the cutoff date.
                Dim objQuestion7 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion7.FilterName = "@TIPODRIVER"
                objQuestion7.FilterPrompt = "Formato Estado De Cuenta"
                objQuestion7.FieldType = "NUMERO"
                objQuestion7.CompareOperator = "="
                objQuestion7.Obligatorio = True
                lstQuestions.Add(objQuestion7)
                ' The three limit questions differ only in filter name; here the prompt repeats
                ' the filter name instead of a readable label.
                Dim objQuestion3 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion3.FilterName = "@CORTE1"
                objQuestion3.FilterPrompt = "@CORTE1"
                objQuestion3.FieldType = "NUMERO"
                objQuestion3.CompareOperator = "="
                objQuestion3.Obligatorio = True
                lstQuestions.Add(objQuestion3)
                Dim objQuestion4 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion4.FilterName = "@CORTE2"
                objQuestion4.FilterPrompt = "@CORTE2"
                objQuestion4.FieldType = "NUMERO"
                objQuestion4.CompareOperator = "="
                objQuestion4.Obligatorio = True
                lstQuestions.Add(objQuestion4)
                Dim objQuestion5 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion5.FilterName = "@CORTE3"
                objQuestion5.FilterPrompt = "@CORTE3"
                objQuestion5.FieldType = "NUMERO"
                objQuestion5.CompareOperator = "="
                objQuestion5.Obligatorio = True
                lstQuestions.Add(objQuestion5)


                ' Nothing is written unless the definition's ActualizarPorChk flag is set. With
                ' the flag off, an existing definition stays as stored and a new one is never
                ' created.
                If .ActualizarPorChk Then
                    ReportId = objReportBAL.Save(objReportInfo, lstQuestions)
                End If
                ' A positive Id on the definition overrides Save's return value. Example: an
                ' existing definition with Id 42 returns 42 whatever Save returned. A blank one
                ' returns Save's result if the flag was set, or 0 if it was not.
                If .Id > 0 Then
                    ReportId = .Id
                Else
                    ReportId = ReportId
                End If
            End With
            ' The caller ignores this value; it is returned for callers that need the id.
            Return ReportId
        End Function
        ''' <summary>
        ''' Same pattern as the main builder, but the account and format questions get help lists
        ''' and the limits get defaults. After saving, the embedded summary layout is attached to
        ''' the report id.
        ''' </summary>
        Private Function cxc_AntiguedadSaldosResumido() As Integer
            Dim ReportId As Integer = 0
            Dim objBasicCxCReportDAL As New CLS_BasicCxCReportDAL
            ' The SQL comes from this report's own DAL script; the lookup name below must stay in
            ' step with the name written into .Name.
            Dim sSqlStatement As String = objBasicCxCReportDAL.GetAntiguedaSaldosResumidoScript()
            Dim objReportBAL As New CLS_ReportBAL
            Dim objReportInfo As CLS_ReportInfo = objReportBAL.GetReport("cxcAntiguedadDeSaldosResumido")

            ' A missing definition and one without a positive Id both fall back to a new blank
            ' CLS_ReportInfo.
            If objReportInfo Is Nothing OrElse objReportInfo.Id <= 0 Then
                objReportInfo = New CLS_ReportInfo
            End If
            With objReportInfo
                .Name = "cxcAntiguedadDeSaldosResumido"
                .Description = "Reporte de Antigüedad de Saldos Resumido."
                .ReportType = CLS_ReportInfo.eReportType.Ninguno
                .SQLStatement = sSqlStatement
                Dim lstQuestions As List(Of CLS_ReportQuestionInfo) = New List(Of CLS_ReportQuestionInfo)
                Dim objQuestion1 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion1.FilterName = "@CUENTA"
                objQuestion1.FilterPrompt = "Cuenta"
                objQuestion1.FieldType = "TEXTO"
                objQuestion1.CompareOperator = "="
                ' The help id comes from CLS_CuentaContableBAL, giving the account question its
                ' lookup list.
                objQuestion1.HelpId = CLS_CuentaContableBAL.GetHelp_Cuenta
                objQuestion1.Obligatorio = True
                lstQuestions.Add(objQuestion1)
                Dim objQuestion2 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion2.FilterName = "@FHACORTE"
                objQuestion2.FilterPrompt = "Fecha Corte"
                objQuestion2.FieldType = "FECHA"
                objQuestion2.CompareOperator = "="
                objQuestion2.Obligatorio = True
                lstQuestions.Add(objQuestion2)
                ' Added third in the list; its help id comes from CLS__DriverEstadoDeCuentaBAL and
                ' its default is 0.
                Dim objQuestion7 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion7.FilterName = "@TIPODRIVER"
                objQuestion7.FilterPrompt = "Formato Estado De Cuenta"
                objQuestion7.FieldType = "NUMERO"
                objQuestion7.CompareOperator = "Igual a"
                ' The default 0 here contrasts with the default 1 used by the two statement
                ' builders further down.
                objQuestion7.DefaultValue = 0
                objQuestion7.HelpId = CLS__DriverEstadoDeCuentaBAL.GetHelp_DriverEstadoDeCuenta
                objQuestion7.Obligatorio = True
                lstQuestions.Add(objQuestion7)
                Dim objQuestion3 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion3.FilterName = "@CORTE1"
                objQuestion3.FilterPrompt = "Límite 1"
                objQuestion3.FieldType = "NUMERO"
                objQuestion3.CompareOperator = "="
                objQuestion3.Obligatorio = True
                ' Limit defaults rise 30, 60, 90, so a user who accepts all three gets three
                ' increasing boundaries without typing any.
                objQuestion3.DefaultValue = 30
                lstQuestions.Add(objQuestion3)
                Dim objQuestion4 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion4.FilterName = "@CORTE2"
                objQuestion4.FilterPrompt = "Límite 2"
                objQuestion4.FieldType = "NUMERO"
                objQuestion4.CompareOperator = "="
                objQuestion4.Obligatorio = True
                objQuestion4.DefaultValue = 60
                lstQuestions.Add(objQuestion4)
                Dim objQuestion5 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion5.FilterName = "@CORTE3"
                objQuestion5.FilterPrompt = "Límite 3"
                objQuestion5.FieldType = "NUMERO"
                objQuestion5.CompareOperator = "="
                objQuestion5.Obligatorio = True
                objQuestion5.DefaultValue = 90
                lstQuestions.Add(objQuestion5)

                ' Save receives the definition and the freshly built question list together; its
                ' return value becomes the report id for a new definition.
                If .ActualizarPorChk Then
                    ReportId = objReportBAL.Save(objReportInfo, lstQuestions)
                End If
                ' An existing positive Id wins over Save's return value; for a blank definition
                ' with the flag off this leaves 0.
                If .Id > 0 Then
                    ReportId = .Id
                Else
                    ReportId = ReportId
                End If
            End With
            ' Checked again outside the With block, so the layout is written only in runs where
            ' the definition itself was saved.
            If objReportInfo.ActualizarPorChk Then

                ' The layout bytes come from the assembly's embedded resources and are copied into
                ' the attachment on every save.
                Dim ObjectData As Byte() = My.Resources.cxcAntiguedadDeSaldosRESUMIDO19_27_R
                Dim objFileAttachBAL As New CLS_FileAttach
                ' Attachments are found by the fixed table name "dbCONF_REPORTES" and the report
                ' id. The final False argument is passed through as is to CLS_FileAttach.
                Dim objFileAttachInfo As CLS_FileAttachInfo = objFileAttachBAL.GetFileAttach("dbCONF_REPORTES", ReportId, False)
                ' With no attachment found, a new one is keyed to this report id. An existing
                ' attachment keeps its key and has only its date, name and data replaced.
                If objFileAttachInfo Is Nothing OrElse objFileAttachInfo.Id <= 0 Then
                    objFileAttachInfo = New CLS_FileAttachInfo
                    objFileAttachInfo.ProgramSec = "dbCONF_REPORTES"
                    ' Whatever ReportId holds is used here, so a 0 id from the logic above gives
                    ' an attachment keyed to 0.
                    objFileAttachInfo.IdSec = ReportId
                End If

                ' The date is stamped at each save, so it records the last time the layout was
                ' rewritten, not when it was first attached.
                objFileAttachInfo.AttachDate = Now
                objFileAttachInfo.FileName = "cxcAntiguedadDeSaldosRESUMIDO19_27_R.rpt"
                objFileAttachInfo.FileData = ObjectData
                ' One save per run updates the existing attachment or stores the new one; the
                ' report and its layout are saved in two separate calls.
                objFileAttachBAL.Save(objFileAttachInfo)

            End If
            ' The id returned here is the same one the attachment was keyed to.
            Return ReportId

        End Function

        ''' <summary>
        ''' Same flow as the summary builder, with the detailed SQL script and the detailed .rpt
        ''' layout. The questions and their defaults (format 0, limits 30/60/90) match the summary
        ''' report.
        ''' </summary>
        Private Function cxc_AntiguedadSaldosDetallado() As Integer
            Dim ReportId As Integer = 0
            Dim objBasicCxCReportDAL As New CLS_BasicCxCReportDAL
            Dim sSqlStatement As String = objBasicCxCReportDAL.GetAntiguedaSaldosDetalladoScript()
            Dim objReportBAL As New CLS_ReportBAL
            ' Lookup name and the .Name written below are the same literal; both have to change
            ' together.
            Dim objReportInfo As CLS_ReportInfo = objReportBAL.GetReport("cxcAntiguedadDeSaldosDetallado")

            ' A missing definition, or one with Id 0 or less, falls back to a fresh blank
            ' CLS_ReportInfo.
            If objReportInfo Is Nothing OrElse objReportInfo.Id <= 0 Then
                objReportInfo = New CLS_ReportInfo
            End If
            With objReportInfo
                .Name = "cxcAntiguedadDeSaldosDetallado"
                .Description = "Reporte de Antigüedad de Saldos Detallado"
                .ReportType = CLS_ReportInfo.eReportType.Ninguno
                .SQLStatement = sSqlStatement
                ' Six questions in the order account, date, format, limit 1, limit 2, limit 3; all
                ' six are mandatory here.
                Dim lstQuestions As List(Of CLS_ReportQuestionInfo) = New List(Of CLS_ReportQuestionInfo)
                Dim objQuestion1 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion1.FilterName = "@CUENTA"
                objQuestion1.FilterPrompt = "Cuenta"
                objQuestion1.FieldType = "TEXTO"
                objQuestion1.CompareOperator = "="
                objQuestion1.HelpId = CLS_CuentaContableBAL.GetHelp_Cuenta
                objQuestion1.Obligatorio = True
                lstQuestions.Add(objQuestion1)
                Dim objQuestion2 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion2.FilterName = "@FHACORTE"
                objQuestion2.FilterPrompt = "Fecha Corte"
                objQuestion2.FieldType = "FECHA"
                objQuestion2.CompareOperator = "="
                objQuestion2.Obligatorio = True
                lstQuestions.Add(objQuestion2)
                Dim objQuestion7 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                ' Unlike the summary builder, the format question here uses "=" as its compare
                ' operator; the default is still 0.
                objQuestion7.FilterName = "@TIPODRIVER"
                objQuestion7.FilterPrompt = "Formato Estado De Cuenta"
                objQuestion7.FieldType = "NUMERO"
                objQuestion7.CompareOperator = "="
                objQuestion7.DefaultValue = 0
                objQuestion7.HelpId = CLS__DriverEstadoDeCuentaBAL.GetHelp_DriverEstadoDeCuenta
                objQuestion7.Obligatorio = True
                lstQuestions.Add(objQuestion7)
                Dim objQuestion3 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion3.FilterName = "@CORTE1"
                objQuestion3.FilterPrompt = "Límite 1"
                objQuestion3.FieldType = "NUMERO"
                objQuestion3.CompareOperator = "="
                objQuestion3.Obligatorio = True
                objQuestion3.DefaultValue = 30
                lstQuestions.Add(objQuestion3)
                Dim objQuestion4 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion4.FilterName = "@CORTE2"
                objQuestion4.FilterPrompt = "Límite 2"
                objQuestion4.FieldType = "NUMERO"
                objQuestion4.CompareOperator = "="
                objQuestion4.Obligatorio = True
                objQuestion4.DefaultValue = 60
                lstQuestions.Add(objQuestion4)
                Dim objQuestion5 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion5.FilterName = "@CORTE3"
                objQuestion5.FilterPrompt = "Límite 3"
                objQuestion5.FieldType = "NUMERO"
                objQuestion5.CompareOperator = "="
                objQuestion5.Obligatorio = True
                objQuestion5.DefaultValue = 90
                lstQuestions.Add(objQuestion5)

                ' The definition is written only when ActualizarPorChk is set on it.
                If .ActualizarPorChk Then
                    ReportId = objReportBAL.Save(objReportInfo, lstQuestions)
                End If
                ' A positive existing Id overrides Save's return value.
                If .Id > 0 Then
                    ReportId = .Id
                Else
                    ReportId = ReportId
                End If
            End With
            ' The layout step reuses the same ActualizarPorChk test, so a skipped report save also
            ' skips the attachment.
            If objReportInfo.ActualizarPorChk Then

                ' Embedded resource copied as a byte array into the attachment's FileData.
                Dim ObjectData As Byte() = My.Resources.cxcAntiguedadDeSaldosDETALLAD12_02
                Dim objFileAttachBAL As New CLS_FileAttach
                ' Same lookup key as the other builders: the table name plus this report's id.
                ' This keeps attachments of different reports apart only while their ids differ.
                Dim objFileAttachInfo As CLS_FileAttachInfo = objFileAttachBAL.GetFileAttach("dbCONF_REPORTES", ReportId, False)
                ' Create only when no attachment with a positive Id exists; otherwise the existing
                ' record is updated in place.
                If objFileAttachInfo Is Nothing OrElse objFileAttachInfo.Id <= 0 Then
                    objFileAttachInfo = New CLS_FileAttachInfo
                    objFileAttachInfo.ProgramSec = "dbCONF_REPORTES"
                    objFileAttachInfo.IdSec = ReportId
                End If

                ' The file name stored with the attachment matches the resource name plus the .rpt
                ' extension.
                objFileAttachInfo.AttachDate = Now
                objFileAttachInfo.FileName = "cxcAntiguedadDeSaldosDETALLAD12_02.rpt"
                objFileAttachInfo.FileData = ObjectData
                objFileAttachBAL.Save(objFileAttachInfo)

            End If
            ' Returns the id used for both the definition and its attachment.
            Return ReportId

        End Function

        ''' <summary>
        ''' Same six questions and defaults as the detailed builder, with the SQL script and layout
        ''' for the variant named without zero invoices. What that variant filters is decided in the
        ''' DAL script, not here.
        ''' </summary>
        Private Function cxc_AntiguedadSaldosDetalladoSinFactCeros() As Integer
            Dim ReportId As Integer = 0
            Dim objBasicCxCReportDAL As New CLS_BasicCxCReportDAL
            Dim sSqlStatement As String = objBasicCxCReportDAL.GetAntiguedaSaldosDetalladoSinFactCerosScript()
            Dim objReportBAL As New CLS_ReportBAL
            ' Lookup uses the same literal that is assigned to .Name below.
            Dim objReportInfo As CLS_ReportInfo = objReportBAL.GetReport("cxcAntiguedadDeSaldosDetalladoSinFactCeros")

            ' A fresh definition is used when the lookup finds nothing usable.
            If objReportInfo Is Nothing OrElse objReportInfo.Id <= 0 Then
                objReportInfo = New CLS_ReportInfo
            End If
            With objReportInfo
                .Name = "cxcAntiguedadDeSaldosDetalladoSinFactCeros"
                .Description = "Reporte de Antigüedad de Saldos Detallado sin Facturas en Ceros."
                .ReportType = CLS_ReportInfo.eReportType.Ninguno
                .SQLStatement = sSqlStatement
                ' The question list is rebuilt in full on each call, so Save always receives all
                ' six questions, not only the changed ones.
                Dim lstQuestions As List(Of CLS_ReportQuestionInfo) = New List(Of CLS_ReportQuestionInfo)
                Dim objQuestion1 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion1.FilterName = "@CUENTA"
                objQuestion1.FilterPrompt = "Cuenta"
                objQuestion1.FieldType = "TEXTO"
                objQuestion1.CompareOperator = "="
                objQuestion1.HelpId = CLS_CuentaContableBAL.GetHelp_Cuenta
                objQuestion1.Obligatorio = True
                lstQuestions.Add(objQuestion1)
                Dim objQuestion2 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion2.FilterName = "@FHACORTE"
                objQuestion2.FilterPrompt = "Fecha Corte"
                objQuestion2.FieldType = "FECHA"
                objQuestion2.CompareOperator = "="
                objQuestion2.Obligatorio = True
                lstQuestions.Add(objQuestion2)
                Dim objQuestion7 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                ' The format question defaults to 0 here, like the other aging builders.
                objQuestion7.FilterName = "@TIPODRIVER"
                objQuestion7.FilterPrompt = "Formato Estado De Cuenta"
                objQuestion7.FieldType = "NUMERO"
                objQuestion7.CompareOperator = "="
                objQuestion7.DefaultValue = 0
                objQuestion7.HelpId = CLS__DriverEstadoDeCuentaBAL.GetHelp_DriverEstadoDeCuenta
                objQuestion7.Obligatorio = True
                lstQuestions.Add(objQuestion7)
                Dim objQuestion3 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion3.FilterName = "@CORTE1"
                objQuestion3.FilterPrompt = "Límite 1"
                objQuestion3.FieldType = "NUMERO"
                objQuestion3.CompareOperator = "="
                objQuestion3.Obligatorio = True
                objQuestion3.DefaultValue = 30
                lstQuestions.Add(objQuestion3)
                Dim objQuestion4 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion4.FilterName = "@CORTE2"
                objQuestion4.FilterPrompt = "Límite 2"
                objQuestion4.FieldType = "NUMERO"
                objQuestion4.CompareOperator = "="
                objQuestion4.Obligatorio = True
                objQuestion4.DefaultValue = 60
                lstQuestions.Add(objQuestion4)
                Dim objQuestion5 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion5.FilterName = "@CORTE3"
                objQuestion5.FilterPrompt = "Límite 3"
                objQuestion5.FieldType = "NUMERO"
                objQuestion5.CompareOperator = "="
                objQuestion5.Obligatorio = True
                objQuestion5.DefaultValue = 90
                lstQuestions.Add(objQuestion5)

                ' Save is called only when the flag is set.
                If .ActualizarPorChk Then
                    ReportId = objReportBAL.Save(objReportInfo, lstQuestions)
                End If
                ' The existing Id takes precedence; with a blank definition and no save, the
                ' method ends with 0.
                If .Id > 0 Then
                    ReportId = .Id
                Else
                    ReportId = ReportId
                End If
            End With
            ' Attachment handling repeats the summary builder's steps, with this report's resource
            ' and file name.
            If objReportInfo.ActualizarPorChk Then

                Dim ObjectData As Byte() = My.Resources.cxcAntiguedadDeSaldosDETALLADSnFc18_04
                Dim objFileAttachBAL As New CLS_FileAttach
                ' The attachment is found by table name and report id. If ReportId is 0 here, the
                ' lookup uses 0 too.
                Dim objFileAttachInfo As CLS_FileAttachInfo = objFileAttachBAL.GetFileAttach("dbCONF_REPORTES", ReportId, False)
                If objFileAttachInfo Is Nothing OrElse objFileAttachInfo.Id <= 0 Then
                    objFileAttachInfo = New CLS_FileAttachInfo
                    objFileAttachInfo.ProgramSec = "dbCONF_REPORTES"
                    objFileAttachInfo.IdSec = ReportId
                End If

                objFileAttachInfo.AttachDate = Now
                ' The stored file name mirrors the resource name so the attachment can be matched
                ' to its layout.
                objFileAttachInfo.FileName = "cxcAntiguedadDeSaldosDETALLADSnFc18_04.rpt"
                objFileAttachInfo.FileData = ObjectData
                objFileAttachBAL.Save(objFileAttachInfo)

            End If
            ' The id shared by the definition and its attachment.
            Return ReportId

        End Function

        ''' <summary>
        ''' Builds the detailed statement definition. Unlike the aging builders, the cutoff-date and
        ''' format questions are not marked mandatory, and the format defaults to 1. The three
        ''' limits stay mandatory with defaults 30/60/90, and a layout is attached after saving.
        ''' </summary>
        Private Function cxc_EstadoDeCuentaDetallado() As Integer
            Dim ReportId As Integer = 0
            Dim objBasicCxCReportDAL As New CLS_BasicCxCReportDAL
            Dim sSqlStatement As String = objBasicCxCReportDAL.GetEstadoDeCuentaDetalladoScript()
            Dim objReportBAL As New CLS_ReportBAL
            ' Lookup by the literal written into .Name below.
            Dim objReportInfo As CLS_ReportInfo = objReportBAL.GetReport("cxcEstadoDeCuentaDetallado")

            ' A Nothing or non-positive-Id lookup result is replaced by a blank definition.
            If objReportInfo Is Nothing OrElse objReportInfo.Id <= 0 Then
                objReportInfo = New CLS_ReportInfo
            End If
            With objReportInfo
                .Name = "cxcEstadoDeCuentaDetallado"
                .Description = "Reporte de Estado de Cuenta Detallado."
                .ReportType = CLS_ReportInfo.eReportType.Ninguno
                .SQLStatement = sSqlStatement
                Dim lstQuestions As List(Of CLS_ReportQuestionInfo) = New List(Of CLS_ReportQuestionInfo)
                Dim objQuestion1 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion1.FilterName = "@CUENTA"
                objQuestion1.FilterPrompt = "Cuenta"
                objQuestion1.FieldType = "TEXTO"
                objQuestion1.CompareOperator = "="
                objQuestion1.HelpId = CLS_CuentaContableBAL.GetHelp_Cuenta
                objQuestion1.Obligatorio = True
                lstQuestions.Add(objQuestion1)
                ' Obligatorio is left unset on this question, so whether the date is required
                ' depends on CLS_ReportQuestionInfo's default.
                Dim objQuestion2 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion2.FilterName = "@FHACORTE"
                objQuestion2.FilterPrompt = "Fecha Corte"
                objQuestion2.FieldType = "FECHA"
                objQuestion2.CompareOperator = "="
                lstQuestions.Add(objQuestion2)
                Dim objQuestion7 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion7.FilterName = "@TIPODRIVER"
                objQuestion7.FilterPrompt = "Formato Estado De Cuenta"
                objQuestion7.FieldType = "NUMERO"
                objQuestion7.CompareOperator = "="
                ' Default 1, where the aging builders use 0, so this report opens with a different
                ' format preselected.
                objQuestion7.DefaultValue = 1
                ' Help list from CLS__DriverEstadoDeCuentaBAL; Obligatorio is again left unset.
                objQuestion7.HelpId = CLS__DriverEstadoDeCuentaBAL.GetHelp_DriverEstadoDeCuenta
                lstQuestions.Add(objQuestion7)
                Dim objQuestion3 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion3.FilterName = "@CORTE1"
                objQuestion3.FilterPrompt = "Límite 1"
                objQuestion3.FieldType = "NUMERO"
                objQuestion3.CompareOperator = "="
                objQuestion3.Obligatorio = True
                objQuestion3.DefaultValue = 30
                lstQuestions.Add(objQuestion3)
                Dim objQuestion4 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion4.FilterName = "@CORTE2"
                objQuestion4.FilterPrompt = "Límite 2"
                objQuestion4.FieldType = "NUMERO"
                objQuestion4.CompareOperator = "="
                objQuestion4.Obligatorio = True
                objQuestion4.DefaultValue = 60
                lstQuestions.Add(objQuestion4)
                Dim objQuestion5 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion5.FilterName = "@CORTE3"
                objQuestion5.FilterPrompt = "Límite 3"
                objQuestion5.FieldType = "NUMERO"
                objQuestion5.CompareOperator = "="
                objQuestion5.Obligatorio = True
                objQuestion5.DefaultValue = 90
                lstQuestions.Add(objQuestion5)

                ' Writes only when ActualizarPorChk is set on the definition.
                If .ActualizarPorChk Then
                    ReportId = objReportBAL.Save(objReportInfo, lstQuestions)
                End If
                ' Existing positive Id wins; otherwise Save's result, or 0 when nothing was saved.
                If .Id > 0 Then
                    ReportId = .Id
                Else
                    ReportId = ReportId
                End If
            End With
            ' The layout is attached only in runs where the definition was saved.
            If objReportInfo.ActualizarPorChk Then

                Dim ObjectData As Byte() = My.Resources.cxcEstadoDeCuentaDETALLADO_08_02
                Dim objFileAttachBAL As New CLS_FileAttach
                ' The existing attachment is looked up by the fixed table name and the report id.
                Dim objFileAttachInfo As CLS_FileAttachInfo = objFileAttachBAL.GetFileAttach("dbCONF_REPORTES", ReportId, False)
                If objFileAttachInfo Is Nothing OrElse objFileAttachInfo.Id <= 0 Then
                    objFileAttachInfo = New CLS_FileAttachInfo
                    objFileAttachInfo.ProgramSec = "dbCONF_REPORTES"
                    objFileAttachInfo.IdSec = ReportId
                End If

                ' Date, name and data are overwritten on both new and existing attachments.
                objFileAttachInfo.AttachDate = Now
                objFileAttachInfo.FileName = "cxcEstadoDeCuentaDETALLADO_08_02.rpt"
                objFileAttachInfo.FileData = ObjectData
                objFileAttachBAL.Save(objFileAttachInfo)

            End If
            ' Returns the report id used for the attachment key.
            Return ReportId

        End Function

        ''' <summary>
        ''' Same questions as the detailed statement builder (date and format not marked mandatory,
        ''' format default 1). It uses the SQL script and layout for the variant named without zero
        ''' invoices.
        ''' </summary>
        Private Function cxc_EstadoDeCuentaDetalladoSinFactCeros() As Integer
            Dim ReportId As Integer = 0
            Dim objBasicCxCReportDAL As New CLS_BasicCxCReportDAL
            Dim sSqlStatement As String = objBasicCxCReportDAL.GetEstadoDeCuentaDetalladoSinFactCerosScript()
            Dim objReportBAL As New CLS_ReportBAL
            ' Lookup literal and .Name literal must stay equal, or a duplicate definition is
            ' created on each run.
            Dim objReportInfo As CLS_ReportInfo = objReportBAL.GetReport("cxcEstadoDeCuentaDetalladoSinFactCeros")

            ' Blank definition when no usable record is found.
            If objReportInfo Is Nothing OrElse objReportInfo.Id <= 0 Then
                objReportInfo = New CLS_ReportInfo
            End If
            With objReportInfo
                .Name = "cxcEstadoDeCuentaDetalladoSinFactCeros"
                .Description = "Estado de Cuenta Detallado sin facturas en Cero."
                .ReportType = CLS_ReportInfo.eReportType.Ninguno
                .SQLStatement = sSqlStatement
                Dim lstQuestions As List(Of CLS_ReportQuestionInfo) = New List(Of CLS_ReportQuestionInfo)
                Dim objQuestion1 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion1.FilterName = "@CUENTA"
                objQuestion1.FilterPrompt = "Cuenta"
                objQuestion1.FieldType = "TEXTO"
                objQuestion1.CompareOperator = "="
                objQuestion1.HelpId = CLS_CuentaContableBAL.GetHelp_Cuenta
                objQuestion1.Obligatorio = True
                lstQuestions.Add(objQuestion1)
                ' As in the detailed statement, this date question has no Obligatorio assignment.
                Dim objQuestion2 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion2.FilterName = "@FHACORTE"
                objQuestion2.FilterPrompt = "Fecha Corte"
                objQuestion2.FieldType = "FECHA"
                objQuestion2.CompareOperator = "="
                lstQuestions.Add(objQuestion2)
                Dim objQuestion7 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion7.FilterName = "@TIPODRIVER"
                objQuestion7.FilterPrompt = "Formato Estado De Cuenta"
                objQuestion7.FieldType = "NUMERO"
                objQuestion7.CompareOperator = "="
                ' The format default is 1, matching the detailed statement builder.
                objQuestion7.DefaultValue = 1
                objQuestion7.HelpId = CLS__DriverEstadoDeCuentaBAL.GetHelp_DriverEstadoDeCuenta
                lstQuestions.Add(objQuestion7)
                Dim objQuestion3 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion3.FilterName = "@CORTE1"
                objQuestion3.FilterPrompt = "Límite 1"
                objQuestion3.FieldType = "NUMERO"
                objQuestion3.CompareOperator = "="
                objQuestion3.Obligatorio = True
                objQuestion3.DefaultValue = 30
                lstQuestions.Add(objQuestion3)
                Dim objQuestion4 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion4.FilterName = "@CORTE2"
                objQuestion4.FilterPrompt = "Límite 2"
                objQuestion4.FieldType = "NUMERO"
                objQuestion4.CompareOperator = "="
                objQuestion4.Obligatorio = True
                objQuestion4.DefaultValue = 60
                lstQuestions.Add(objQuestion4)
                Dim objQuestion5 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                objQuestion5.FilterName = "@CORTE3"
                objQuestion5.FilterPrompt = "Límite 3"
                objQuestion5.FieldType = "NUMERO"
                objQuestion5.CompareOperator = "="
                objQuestion5.Obligatorio = True
                objQuestion5.DefaultValue = 90
                lstQuestions.Add(objQuestion5)

                ' Save only when the flag is set.
                If .ActualizarPorChk Then
                    ReportId = objReportBAL.Save(objReportInfo, lstQuestions)
                End If
                ' A positive Id on the definition overrides Save's return value.
                If .Id > 0 Then
                    ReportId = .Id
                Else
                    ReportId = ReportId
                End If
            End With
            ' Attachment step gated by the same flag as the report save.
            If objReportInfo.ActualizarPorChk Then

                Dim ObjectData As Byte() = My.Resources.cxcEstadoDeCuentaDETALLADOSnFctCero09_03
                Dim objFileAttachBAL As New CLS_FileAttach
                ' The key is the table name plus report id; a new attachment is created under this
                ' key only if none with a positive Id exists.
                Dim objFileAttachInfo As CLS_FileAttachInfo = objFileAttachBAL.GetFileAttach("dbCONF_REPORTES", ReportId, False)
                If objFileAttachInfo Is Nothing OrElse objFileAttachInfo.Id <= 0 Then
                    objFileAttachInfo = New CLS_FileAttachInfo
                    objFileAttachInfo.ProgramSec = "dbCONF_REPORTES"
                    objFileAttachInfo.IdSec = ReportId
                End If

                objFileAttachInfo.AttachDate = Now
                objFileAttachInfo.FileName = "cxcEstadoDeCuentaDETALLADOSnFctCero09_03.rpt"
                objFileAttachInfo.FileData = ObjectData
                ' The attachment is saved separately from the report definition.
                objFileAttachBAL.Save(objFileAttachInfo)

            End If
            ' The id shared by the report and its layout attachment.
            Return ReportId

        End Function

        ''' <summary>
        ''' Builds a one-question definition: a mandatory cutoff date compared with "&lt;=". It has
        ''' no help list, no default and no layout attachment. Returns the stored id, or 0 when the
        ''' definition is new and not saved.
        ''' </summary>
        Private Function cxcSemaforoFacturasNoPagadasTODAS() As Integer
            Dim ReportId As Integer = 0
            Dim objBasicCxCReportDAL As New CLS_BasicCxCReportDAL
            Dim sSqlStatement As String = objBasicCxCReportDAL.GetSemaforoFacturasNoPagadasTODAS()
            Dim objReportBAL As New CLS_ReportBAL
            ' Lookup literal must match the .Name assigned below.
            Dim objReportInfo As CLS_ReportInfo = objReportBAL.GetReport("cxcSemaforoFacturasNoPagadasTODAS")

            ' A Nothing or non-positive-Id lookup gives a blank definition.
            If objReportInfo Is Nothing OrElse objReportInfo.Id <= 0 Then
                objReportInfo = New CLS_ReportInfo
            End If
            With objReportInfo
                .Name = "cxcSemaforoFacturasNoPagadasTODAS"
                .Description = "Reporte Semaforo de Facturas no Pagadas"
                .ReportType = CLS_ReportInfo.eReportType.Ninguno
                .SQLStatement = sSqlStatement
                Dim lstQuestions As List(Of CLS_ReportQuestionInfo) = New List(Of CLS_ReportQuestionInfo)
                Dim objQuestion1 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                ' The filter name differs from the @FHACORTE used by the six-question builders, so
                ' the two groups bind different parameter names.
                objQuestion1.FilterName = "@FECHACORTE"
                objQuestion1.FilterPrompt = "FechaDeCorte"
                objQuestion1.FieldType = "FECHA"
                ' The only builders with a compare operator other than "="; all four
                ' single-question builders use "<=".
                objQuestion1.CompareOperator = "<="
                objQuestion1.Obligatorio = True
                lstQuestions.Add(objQuestion1)


                ' Written only when ActualizarPorChk is set.
                If .ActualizarPorChk Then
                    ReportId = objReportBAL.Save(objReportInfo, lstQuestions)
                End If
                ' A positive existing Id overrides Save's return value.
                If .Id > 0 Then
                    ReportId = .Id
                Else
                    ReportId = ReportId
                End If
            End With
            Return ReportId

        End Function
        ''' <summary>
        ''' Same single cutoff-date question and flow as the builder for all unpaid invoices, but
        ''' with its own SQL script and name.
        ''' </summary>
        Private Function cxcSemaforoFacturasNoPagadasHASTA30DIAS() As Integer
            Dim ReportId As Integer = 0
            Dim objBasicCxCReportDAL As New CLS_BasicCxCReportDAL
            Dim sSqlStatement As String = objBasicCxCReportDAL.GetSemaforoFacturasNoPagadasHASTA30DIAS()
            Dim objReportBAL As New CLS_ReportBAL
            ' Lookup and .Name use the same literal.
            Dim objReportInfo As CLS_ReportInfo = objReportBAL.GetReport("cxcSemaforoFacturasNoPagadasHASTA30DIAS")

            ' Falls back to a blank definition when nothing usable is found.
            If objReportInfo Is Nothing OrElse objReportInfo.Id <= 0 Then
                objReportInfo = New CLS_ReportInfo
            End If
            With objReportInfo
                .Name = "cxcSemaforoFacturasNoPagadasHASTA30DIAS"
                .Description = "Semaforo de facturas No Pagadas hasta 30 Días"
                .ReportType = CLS_ReportInfo.eReportType.Ninguno
                .SQLStatement = sSqlStatement
                Dim lstQuestions As List(Of CLS_ReportQuestionInfo) = New List(Of CLS_ReportQuestionInfo)
                Dim objQuestion1 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                ' Same @FECHACORTE filter and "<=" operator as the other single-question builders.
                objQuestion1.FilterName = "@FECHACORTE"
                objQuestion1.FilterPrompt = "FechaDeCorte"
                objQuestion1.FieldType = "FECHA"
                objQuestion1.CompareOperator = "<="
                objQuestion1.Obligatorio = True
                lstQuestions.Add(objQuestion1)


                ' Writes only with the flag set.
                If .ActualizarPorChk Then
                    ReportId = objReportBAL.Save(objReportInfo, lstQuestions)
                End If
                ' An existing positive Id takes precedence over Save's result.
                If .Id > 0 Then
                    ReportId = .Id
                Else
                    ReportId = ReportId
                End If
            End With
            Return ReportId

        End Function

        ''' <summary>
        ''' Same single-question flow, with the SQL script and name for the 31-to-45-day group.
        ''' </summary>
        Private Function cxcSemaforoFacturasNoPagadas31A45DIAS() As Integer
            Dim ReportId As Integer = 0
            Dim objBasicCxCReportDAL As New CLS_BasicCxCReportDAL
            Dim sSqlStatement As String = objBasicCxCReportDAL.GetSemaforoFacturasNoPagadas31A45DIAS()
            Dim objReportBAL As New CLS_ReportBAL
            ' The lookup literal must match .Name, or a new definition is created on each run.
            Dim objReportInfo As CLS_ReportInfo = objReportBAL.GetReport("cxcSemaforoFacturasNoPagadas31A45DIAS")

            ' A blank definition is used when the lookup returns Nothing or a non-positive Id.
            If objReportInfo Is Nothing OrElse objReportInfo.Id <= 0 Then
                objReportInfo = New CLS_ReportInfo
            End If
            With objReportInfo
                .Name = "cxcSemaforoFacturasNoPagadas31A45DIAS"
                .Description = "Reporte Semaforo de Facturas NO Pagadas de 31 a 45 Dias."
                .ReportType = CLS_ReportInfo.eReportType.Ninguno
                .SQLStatement = sSqlStatement
                Dim lstQuestions As List(Of CLS_ReportQuestionInfo) = New List(Of CLS_ReportQuestionInfo)
                Dim objQuestion1 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                ' The cutoff date is the only filter; any day ranges come from the DAL script, not
                ' from a question here.
                objQuestion1.FilterName = "@FECHACORTE"
                objQuestion1.FilterPrompt = "FechaDeCorte"
                objQuestion1.FieldType = "FECHA"
                objQuestion1.CompareOperator = "<="
                objQuestion1.Obligatorio = True
                lstQuestions.Add(objQuestion1)


                ' Save only when ActualizarPorChk is set.
                If .ActualizarPorChk Then
                    ReportId = objReportBAL.Save(objReportInfo, lstQuestions)
                End If
                ' The existing Id wins over Save's return value.
                If .Id > 0 Then
                    ReportId = .Id
                Else
                    ReportId = ReportId
                End If
            End With
            Return ReportId

        End Function
        ''' <summary>
        ''' Same single-question flow, with the SQL script and name for the over-45-day group.
        ''' Together with the two other day-range builders and the all-invoices builder, this
        ''' completes the four single-date definitions.
        ''' </summary>
        Private Function cxcSemaforoFacturasNoPagadasMASDE45DIAS() As Integer
            Dim ReportId As Integer = 0
            Dim objBasicCxCReportDAL As New CLS_BasicCxCReportDAL
            Dim sSqlStatement As String = objBasicCxCReportDAL.GetSemaforoFacturasNoPagadasMASDE45DIAS()
            Dim objReportBAL As New CLS_ReportBAL
            ' Lookup and .Name share the same literal.
            Dim objReportInfo As CLS_ReportInfo = objReportBAL.GetReport("cxcSemaforoFacturasNoPagadasMASDE45DIAS")

            ' Blank definition when the lookup finds no usable record.
            If objReportInfo Is Nothing OrElse objReportInfo.Id <= 0 Then
                objReportInfo = New CLS_ReportInfo
            End If
            With objReportInfo
                .Name = "cxcSemaforoFacturasNoPagadasMASDE45DIAS"
                .Description = "Reporte semáforo de Facturas No Pagadas de más de 45 Días"
                .ReportType = CLS_ReportInfo.eReportType.Ninguno
                .SQLStatement = sSqlStatement
                Dim lstQuestions As List(Of CLS_ReportQuestionInfo) = New List(Of CLS_ReportQuestionInfo)
                Dim objQuestion1 As CLS_ReportQuestionInfo = New CLS_ReportQuestionInfo
                ' The single mandatory cutoff date, compared with "<=" like the other
                ' single-question builders.
                objQuestion1.FilterName = "@FECHACORTE"
                objQuestion1.FilterPrompt = "FechaDeCorte"
                objQuestion1.FieldType = "FECHA"
                objQuestion1.CompareOperator = "<="
                objQuestion1.Obligatorio = True
                lstQuestions.Add(objQuestion1)


                ' Written only when the definition's flag is set.
                If .ActualizarPorChk Then
                    ReportId = objReportBAL.Save(objReportInfo, lstQuestions)
                End If
                ' A positive Id takes precedence; otherwise Save's result, or 0 when nothing was
                ' saved.
                If .Id > 0 Then
                    ReportId = .Id
                Else
                    ReportId = ReportId
                End If
            End With
            ' Returns the stored id; CreateBasicReports does not use it.
            Return ReportId

        End Function


#End Region

    End Class


End Namespace
