' Registers the accounts-receivable report set by first running the company-data and general
' receivables configuration steps through the data layer, then creating or refreshing each report
' definition by name. Every report function follows one path: fetch a SQL script from
' CLS_BasicCxCReportDAL, look up the stored CLS_ReportInfo by a fixed name or start a new one,
' overwrite its name, description, type and SQL, build its list of prompt questions, and save both
' through CLS_ReportBAL only when ActualizarPorChk is set. Five of the six aging and statement
' reports (all but the principal one) then attach a report file taken from the embedded resources,
' keyed by "dbCONF_REPORTES" and the report's id. The four traffic-light reports ask only for a
' cut-off date and carry no file.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks

Namespace BusinessLayer
''' <summary>
''' The class has no fields: each function builds its own DAL, BAL and info objects, so the
''' functions share no in-memory state and talk to one another only through what they store.
''' </summary>
Public Class CLS_BasicCxCReportBAL

#Region "CxC"

    ''' <summary>
    ''' Sub with no access modifier is Public in VB, so this is the one member callers can reach. It
    ''' runs the two configuration steps first and then every report setup function. The ids those
    ''' functions return are not used here, so nothing in this sub reacts to a report whose save was
    ''' skipped.
    ''' </summary>
    Sub CreateBasicReports()
        ' This data-layer instance serves only the two configuration calls; each report function
        ' creates its own instance to fetch its script.
        Dim COntaNetDaL_BasicReport As New CLS_BasicCxCReportDAL

        'ConfigElements
        COntaNetDaL_BasicReport.DatosDeEmpresa()            'Datos de la empresa.
        COntaNetDaL_BasicReport.ConfigGeneralCXC()          'Configuración General de Cuentas por Cobrar.


        'Reportes Basicos
        Me.cxc_AntiguedadSaldosPrincipal()                  'Antiguedad de saldos
        ' Each call reads its own script, looks up its own report by a fixed name and writes it
        ' back; none of them uses another's result.
        Me.cxc_AntiguedadSaldosResumido()                   'Antiguedad de saldos resumido
        Me.cxc_AntiguedadSaldosDetallado()                  'Antiguedad de saldos detallado
        Me.cxc_AntiguedadSaldosDetalladoSinFactCeros()      'Antiguedad de saldos detallado sin facturas con saldo en ceros.
        Me.cxc_EstadoDeCuentaDetallado()                    'Estado de cuenta detallado.
        Me.cxc_EstadoDeCuentaDetalladoSinFactCeros()        'Estado de cuenta detallado sin facturas con saldo en ceros.

        'Semaforos 
        Me.cxcSemaforoFacturasNoPagadas31A45DIAS()          'Semaforo de facturas no pagas de 31 a 45 dias.
        ' The traffic-light reports are called in a different order from the one their functions
        ' appear in below; like the calls above, none depends on another's result.
        Me.cxcSemaforoFacturasNoPagadasHASTA30DIAS()        'Semaforo de facturas no pagas hasta 30 días.
        Me.cxcSemaforoFacturasNoPagadasMASDE45DIAS()        'Semaforo de facturas no pagas mas de 45 dias.
        Me.cxcSemaforoFacturasNoPagadasTODAS()              'Semaforo de facturas no pagadas todas.

    End Sub

#Region "Antigüedad de Saldos"

    'Configuración de reportes

    Private Function cxc_AntiguedadSaldosPrincipal() As Integer

        ' Result: the stored report's Id when it is positive after the optional save, otherwise
        ' Save's return value, or 0 when no save ran.
        Dim resp As Integer = 0


        'Creación de script con parámetros
        Dim ContaNetDAL_Script As New CLS_BasicCxCReportDAL
        Dim Script As String
        ' The SQL text comes whole from the data layer; this class only stores it as the report's
        ' statement and never parses or changes it.
        Script = ContaNetDAL_Script.GetAntiguedadSaldosPrincipalScript()

        'Creación de reporte asociado
        Dim ContaNetBal_Reporte As New CLS_ReportBAL
        ' The lookup name must equal the .Name assigned below, or each run would miss the stored
        ' report and start again from a fresh CLS_ReportInfo.
        Dim ContaNetReporteInfo As CLS_ReportInfo = ContaNetBal_Reporte.GetReport("cxcAntiguedadDeSaldosQueryPrincipal")

        ' A missing record and a non-positive Id both count as not found; OrElse short-circuits,
        ' so Id is never read on Nothing.
        If ContaNetReporteInfo Is Nothing OrElse ContaNetReporteInfo.Id <= 0 Then
            ContaNetReporteInfo = New CLS_ReportInfo
        End If

        ' These four properties are overwritten on every run, so edits to the stored name,
        ' description or SQL are replaced by the values here whenever the save below goes through.
        With ContaNetReporteInfo
            .Name = "cxcAntiguedadDeSaldosQueryPrincipal"
            .Description = "Reporte Antigüedad de Saldos (Reporte Principal)"
            ' The SQLStatement report type ties the report to the script text stored in
            ' .SQLStatement on the next line.
            .ReportType = CLS_ReportInfo.eReportType.SQLStatement
            .SQLStatement = Script
        End With

        'Creación de preguntas
        Dim ContaNetReport_Preguntas As New List(Of CLS_ReportQuestionInfo)
        'Nombres de preguntas
        Dim CuentaQuestion As CLS_ReportQuestionInfo
        Dim FhaCorteQuestion As CLS_ReportQuestionInfo
        Dim TipoDriverQuestion As CLS_ReportQuestionInfo
        Dim Corte1Question As CLS_ReportQuestionInfo
        Dim Corte2Question As CLS_ReportQuestionInfo
        Dim Corte3Question As CLS_ReportQuestionInfo
        'Definición de Preguntas
        CuentaQuestion = New CLS_ReportQuestionInfo 'Instancia
        With CuentaQuestion
            ' FilterName is the key each question is stored under. The six keys built here
            ' (@CUENTA, @FHACORTE, @TIPODRIVER, @CORTE1 to @CORTE3) match, in the same order,
            ' those of the other aging and statement reports.
            .FilterName = "@CUENTA"
            .FilterPrompt = "Cuenta"
            .FieldType = "TEXTO"
            .CompareOperator = "="
            .Obligatorio = True
        End With
        ' The list is built on every run, even when the save below is skipped, and its order is
        ' the order handed to Save.
        ContaNetReport_Preguntas.Add(CuentaQuestion) 'Agregar Pregunta a la lista.

        FhaCorteQuestion = New CLS_ReportQuestionInfo 'Instancia
        With FhaCorteQuestion
            .FilterName = "@FHACORTE"
            .FilterPrompt = "Fecha Corte"
            .FieldType = "FECHA"
            .CompareOperator = "="
            .Obligatorio = True
        End With
        ContaNetReport_Preguntas.Add(FhaCorteQuestion) 'Agregar Pregunta a la lista.

        TipoDriverQuestion = New CLS_ReportQuestionInfo
        With TipoDriverQuestion
            .FilterName = "@TIPODRIVER"
            .FilterPrompt = "Formato Estado De Cuenta"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .Obligatorio = True
        End With
        ContaNetReport_Preguntas.Add(TipoDriverQuestion)

        ' Unlike the other aging reports, the principal report gives its three cut questions the
        ' filter name as prompt text and sets no default value or help lookup on them. Its account
        ' question has no HelpId either.
        Corte1Question = New CLS_ReportQuestionInfo
        With Corte1Question
            .FilterName = "@CORTE1"
            .FilterPrompt = "@CORTE1"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .Obligatorio = True
        End With
        ContaNetReport_Preguntas.Add(Corte1Question)

        Corte2Question = New CLS_ReportQuestionInfo
        With Corte2Question
            .FilterName = "@CORTE2"
            .FilterPrompt = "@CORTE2"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .Obligatorio = True
        End With
        ContaNetReport_Preguntas.Add(Corte2Question)

        Corte3Question = New CLS_ReportQuestionInfo
        With Corte3Question
            .FilterName = "@CORTE3"
            .FilterPrompt = "@CORTE3"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .Obligatorio = True
        End With
        ContaNetReport_Preguntas.Add(Corte3Question)

        'Guardar reporte con su script y preguntas
        If ContaNetReporteInfo.ActualizarPorChk Then
            ' Save receives the report and its full question list together. When ActualizarPorChk
            ' is false nothing is written and resp stays 0 until the Id check below.
            resp = ContaNetBal_Reporte.Save(ContaNetReporteInfo, ContaNetReport_Preguntas)
        End If

        ' A positive Id takes priority over Save's return value. Example: a stored report found
        ' with Id 12 yields 12 whether or not the save ran. A new report whose Id stays 0 keeps
        ' Save's return value, and returns 0 if no save ran.
        If ContaNetReporteInfo.Id > 0 Then
            resp = ContaNetReporteInfo.Id
        Else
            resp = resp
        End If

        ' This report gets no attached file, so the returned id is the only result.
        Return resp

    End Function

    ''' <summary>
    ''' Same create-or-update path as the principal report. It adds help lookups for the account and
    ''' format questions, defaults for the format and cut questions, and a report file attached
    ''' after the save.
    ''' </summary>
    Private Function cxc_AntiguedadSaldosResumido() As Integer

        ' resp ends up as the report id and is also used below as the key for the attached file.
        Dim resp As Integer = 0


        'Creación de script con parámetros
        Dim ContaNetDAL_Script As New CLS_BasicCxCReportDAL
        Dim Script As String
        Script = ContaNetDAL_Script.GetAntiguedaSaldosResumidoScript()

        'Creación de reporte asociado
        Dim ContaNetBal_Reporte As New CLS_ReportBAL
        ' The lookup name and the .Name set below must match. Otherwise the stored report is never
        ' found, and its attachment would be looked up under a different id.
        Dim ContaNetReporteInfo As CLS_ReportInfo = ContaNetBal_Reporte.GetReport("cxcAntiguedadDeSaldosResumido")

        If ContaNetReporteInfo Is Nothing OrElse ContaNetReporteInfo.Id <= 0 Then
            ContaNetReporteInfo = New CLS_ReportInfo
        End If

        With ContaNetReporteInfo
            .Name = "cxcAntiguedadDeSaldosResumido"
            .Description = "Reporte de Antigüedad de Saldos Resumido."
            .ReportType = CLS_ReportInfo.eReportType.SQLStatement
            .SQLStatement = Script
        End With

        'Creación de preguntas
        Dim ContaNetReport_Preguntas As New List(Of CLS_ReportQuestionInfo)
        'Nombres de preguntas
        Dim CuentaQuestion As CLS_ReportQuestionInfo
        Dim FhaCorteQuestion As CLS_ReportQuestionInfo
        Dim TipoDriverQuestion As CLS_ReportQuestionInfo
        Dim Corte1Question As CLS_ReportQuestionInfo
        Dim Corte2Question As CLS_ReportQuestionInfo
        Dim Corte3Question As CLS_ReportQuestionInfo
        'Definición de Preguntas
        CuentaQuestion = New CLS_ReportQuestionInfo 'Instancia
        With CuentaQuestion
            .FilterName = "@CUENTA"
            .FilterPrompt = "Cuenta"
            .FieldType = "TEXTO"
            .CompareOperator = "="
            ' GetHelp_Cuenta is a shared call evaluated on each run, so the question stores
            ' whatever help id it returns at that moment.
            .HelpId = CLS_CuentaContableBAL.GetHelp_Cuenta()
            .Obligatorio = True
        End With
        ContaNetReport_Preguntas.Add(CuentaQuestion) 'Agregar Pregunta a la lista.

        FhaCorteQuestion = New CLS_ReportQuestionInfo 'Instancia
        With FhaCorteQuestion
            .FilterName = "@FHACORTE"
            .FilterPrompt = "Fecha Corte"
            .FieldType = "FECHA"
            .CompareOperator = "="
            .Obligatorio = True
        End With
        ContaNetReport_Preguntas.Add(FhaCorteQuestion) 'Agregar Pregunta a la lista.

        TipoDriverQuestion = New CLS_ReportQuestionInfo
        With TipoDriverQuestion
            .FilterName = "@TIPODRIVER"
            .FilterPrompt = "Formato Estado De Cuenta"
            .FieldType = "NUMERO"
            .CompareOperator = "Igual a"
            ' The format defaults to 0 in the aging reports that set a default, while both
            ' statement reports default it to 1.
            .DefaultValue = 0
            ' The format question takes its help id from CLS__DriverEstadoDeCuentaBAL, called once
            ' per run as with the account help above.
            .HelpId = CLS__DriverEstadoDeCuentaBAL.GetHelp_DriverEstadoDeCuenta()
            .Obligatorio = True
        End With
        ContaNetReport_Preguntas.Add(TipoDriverQuestion)

        Corte1Question = New CLS_ReportQuestionInfo
        With Corte1Question
            .FilterName = "@CORTE1"
            .FilterPrompt = "Límite 1"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .Obligatorio = True
            ' The three limits default to 30, 60 and 90, rising in steps of 30. Every report here
            ' with defaulted cut questions uses these same three values.
            .DefaultValue = 30

        End With
        ContaNetReport_Preguntas.Add(Corte1Question)

        Corte2Question = New CLS_ReportQuestionInfo
        With Corte2Question
            .FilterName = "@CORTE2"
            .FilterPrompt = "Límite 2"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .Obligatorio = True
            .DefaultValue = 60
        End With
        ContaNetReport_Preguntas.Add(Corte2Question)

        Corte3Question = New CLS_ReportQuestionInfo
        With Corte3Question
            .FilterName = "@CORTE3"
            .FilterPrompt = "Límite 3"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .Obligatorio = True
            .DefaultValue = 90
        End With
        ContaNetReport_Preguntas.Add(Corte3Question)

        'Guardar reporte con su script y preguntas
        If ContaNetReporteInfo.ActualizarPorChk Then
            ' The save is the only write of the report and its questions; the attachment step
            ' further down tests the same flag.
            resp = ContaNetBal_Reporte.Save(ContaNetReporteInfo, ContaNetReport_Preguntas)
        End If

        ' If Id stays 0 after a save, Save's return value is used instead. Either way, this value
        ' becomes the IdSec under which the file below is looked up and stored.
        If ContaNetReporteInfo.Id > 0 Then
            resp = ContaNetReporteInfo.Id
        Else
            resp = resp
        End If


        'Reporte Anexo
        If ContaNetReporteInfo.ActualizarPorChk Then
            'Carga de archivo anexo
            Dim bytesReporte As Byte() = My.Resources.cxcAntiguedadDeSaldosRESUMIDO19_26_R
            ' The attachment step repeats the ActualizarPorChk test, so when the report is not
            ' refreshed, its stored file is not touched either.
            Dim ContaNetBAL_File As New CLS_FileAttach
            ' Attachments are found by the program key "dbCONF_REPORTES" plus the report id in
            ' resp; with resp = 12 the lookup is ("dbCONF_REPORTES", 12), so an existing file for
            ' this report is loaded and reused.
            Dim FileInfoF As CLS_FileAttachInfo = ContaNetBAL_File.GetFileAttach("dbCONF_REPORTES", resp, False)
            ' Not found (Nothing or Id <= 0) means a new attachment record, tied to the same
            ' program key and report id so the next run can find it.
            If FileInfoF Is Nothing OrElse FileInfoF.Id <= 0 Then
                FileInfoF = New CLS_FileAttachInfo With {.ProgramSec = "dbCONF_REPORTES", .IdSec = resp}
            End If
            ' Date, file name and bytes are replaced on each refreshing run, so afterwards the
            ' stored file matches the resource embedded in this assembly.
            FileInfoF.AttachDate = Now
            ' The stored file name is the resource name plus ".rpt"; keep the two in step when
            ' swapping the resource.
            FileInfoF.FileName = "cxcAntiguedadDeSaldosRESUMIDO19_26_R.rpt"
            FileInfoF.FileData = bytesReporte
            ' The attachment save's result is not checked; the function returns resp regardless.
            ContaNetBAL_File.Save(FileInfoF)
        End If

        Return resp

    End Function

    ''' <summary>
    ''' Same shape as the resumido report. Only the script, report name, description, embedded file
    ''' and the format question's compare text differ.
    ''' </summary>
    Private Function cxc_AntiguedadSaldosDetallado() As Integer

        Dim resp As Integer = 0


        'Creación de script con parámetros
        Dim ContaNetDAL_Script As New CLS_BasicCxCReportDAL
        Dim Script As String
        ' The detailed aging SQL comes from its own DAL method. Changing which method is called
        ' changes the stored statement on the next refreshing run.
        Script = ContaNetDAL_Script.GetAntiguedaSaldosDetalladoScript()

        'Creación de reporte asociado
        Dim ContaNetBal_Reporte As New CLS_ReportBAL
        ' Name key for the detailed aging report; it must match the .Name below for the
        ' create-or-update to find the stored record.
        Dim ContaNetReporteInfo As CLS_ReportInfo = ContaNetBal_Reporte.GetReport("cxcAntiguedadDeSaldosDetallado")

        If ContaNetReporteInfo Is Nothing OrElse ContaNetReporteInfo.Id <= 0 Then
            ContaNetReporteInfo = New CLS_ReportInfo
        End If

        With ContaNetReporteInfo
            .Name = "cxcAntiguedadDeSaldosDetallado"
            .Description = "Reporte de Antigüedad de Saldos Detallado"
            .ReportType = CLS_ReportInfo.eReportType.SQLStatement
            .SQLStatement = Script
        End With

        'Creación de preguntas
        Dim ContaNetReport_Preguntas As New List(Of CLS_ReportQuestionInfo)
        'Nombres de preguntas
        Dim CuentaQuestion As CLS_ReportQuestionInfo
        Dim FhaCorteQuestion As CLS_ReportQuestionInfo
        Dim TipoDriverQuestion As CLS_ReportQuestionInfo
        Dim Corte1Question As CLS_ReportQuestionInfo
        Dim Corte2Question As CLS_ReportQuestionInfo
        Dim Corte3Question As CLS_ReportQuestionInfo
        'Definición de Preguntas
        CuentaQuestion = New CLS_ReportQuestionInfo 'Instancia
        With CuentaQuestion
            .FilterName = "@CUENTA"
            .FilterPrompt = "Cuenta"
            .FieldType = "TEXTO"
            .CompareOperator = "="
            .HelpId = CLS_CuentaContableBAL.GetHelp_Cuenta()
            .Obligatorio = True
        End With
        ContaNetReport_Preguntas.Add(CuentaQuestion) 'Agregar Pregunta a la lista.

        FhaCorteQuestion = New CLS_ReportQuestionInfo 'Instancia
        With FhaCorteQuestion
            .FilterName = "@FHACORTE"
            .FilterPrompt = "Fecha Corte"
            .FieldType = "FECHA"
            .CompareOperator = "="
            .Obligatorio = True
        End With
        ContaNetReport_Preguntas.Add(FhaCorteQuestion) 'Agregar Pregunta a la lista.

        TipoDriverQuestion = New CLS_ReportQuestionInfo
        With TipoDriverQuestion
            .FilterName = "@TIPODRIVER"
            .FilterPrompt = "Formato Estado De Cuenta"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .DefaultValue = 0
            .HelpId = CLS__DriverEstadoDeCuentaBAL.GetHelp_DriverEstadoDeCuenta()
            .Obligatorio = True
        End With
        ContaNetReport_Preguntas.Add(TipoDriverQuestion)

        Corte1Question = New CLS_ReportQuestionInfo
        With Corte1Question
            .FilterName = "@CORTE1"
            .FilterPrompt = "Límite 1"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .Obligatorio = True
            .DefaultValue = 30

        End With
        ContaNetReport_Preguntas.Add(Corte1Question)

        Corte2Question = New CLS_ReportQuestionInfo
        With Corte2Question
            .FilterName = "@CORTE2"
            .FilterPrompt = "Límite 2"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .Obligatorio = True
            .DefaultValue = 60
        End With
        ContaNetReport_Preguntas.Add(Corte2Question)

        Corte3Question = New CLS_ReportQuestionInfo
        With Corte3Question
            .FilterName = "@CORTE3"
            .FilterPrompt = "Límite 3"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .Obligatorio = True
            .DefaultValue = 90
        End With
        ContaNetReport_Preguntas.Add(Corte3Question)

        'Guardar reporte con su script y preguntas
        If ContaNetReporteInfo.ActualizarPorChk Then
            ' Skipped when ActualizarPorChk is false, leaving resp at 0 unless the stored report
            ' already has a positive Id.
            resp = ContaNetBal_Reporte.Save(ContaNetReporteInfo, ContaNetReport_Preguntas)
        End If

        ' The id chosen here keys the attachment lookup below, so the file stays tied to this
        ' report's record.
        If ContaNetReporteInfo.Id > 0 Then
            resp = ContaNetReporteInfo.Id
        Else
            resp = resp
        End If

        'Reporte Anexo
        If ContaNetReporteInfo.ActualizarPorChk Then
            'Carga de archivo anexo
            Dim bytesReporte As Byte() = My.Resources.cxcAntiguedadDeSaldosDETALLAD12_01
            ' The bytes read from the embedded resource just above are stored unchanged as the
            ' attachment's data.
            Dim ContaNetBAL_File As New CLS_FileAttach
            ' Looked up under the same "dbCONF_REPORTES" key and report id as in the other
            ' attachment steps, so each report keeps its own file.
            Dim FileInfoF As CLS_FileAttachInfo = ContaNetBAL_File.GetFileAttach("dbCONF_REPORTES", resp, False)
            If FileInfoF Is Nothing OrElse FileInfoF.Id <= 0 Then
                FileInfoF = New CLS_FileAttachInfo With {.ProgramSec = "dbCONF_REPORTES", .IdSec = resp}
            End If
            FileInfoF.AttachDate = Now
            ' The file name mirrors the resource name with ".rpt" appended.
            FileInfoF.FileName = "cxcAntiguedadDeSaldosDETALLAD12_01.rpt"
            FileInfoF.FileData = bytesReporte
            ContaNetBAL_File.Save(FileInfoF)
        End If

        Return resp

    End Function

    ''' <summary>
    ''' Registers the aging-detail variant whose script comes from
    ''' GetAntiguedaSaldosDetalladoSinFactCerosScript. Its questions, defaults and attachment step
    ''' match the detailed aging report.
    ''' </summary>
    Private Function cxc_AntiguedadSaldosDetalladoSinFactCeros() As Integer

        Dim resp As Integer = 0


        'Creación de script con parámetros
        Dim ContaNetDAL_Script As New CLS_BasicCxCReportDAL
        Dim Script As String
        Script = ContaNetDAL_Script.GetAntiguedaSaldosDetalladoSinFactCerosScript()

        'Creación de reporte asociado
        Dim ContaNetBal_Reporte As New CLS_ReportBAL
        ' Separate name key, so this variant is stored as its own report and its own attachment
        ' owner.
        Dim ContaNetReporteInfo As CLS_ReportInfo = ContaNetBal_Reporte.GetReport("cxcAntiguedadDeSaldosDetalladoSinFactCeros")

        If ContaNetReporteInfo Is Nothing OrElse ContaNetReporteInfo.Id <= 0 Then
            ContaNetReporteInfo = New CLS_ReportInfo
        End If

        With ContaNetReporteInfo
            .Name = "cxcAntiguedadDeSaldosDetalladoSinFactCeros"
            .Description = "Reporte de Antigüedad de Saldos Detallado sin Facturas en Ceros."
            .ReportType = CLS_ReportInfo.eReportType.SQLStatement
            .SQLStatement = Script
        End With

        'Creación de preguntas
        Dim ContaNetReport_Preguntas As New List(Of CLS_ReportQuestionInfo)
        'Nombres de preguntas
        Dim CuentaQuestion As CLS_ReportQuestionInfo
        Dim FhaCorteQuestion As CLS_ReportQuestionInfo
        Dim TipoDriverQuestion As CLS_ReportQuestionInfo
        Dim Corte1Question As CLS_ReportQuestionInfo
        Dim Corte2Question As CLS_ReportQuestionInfo
        Dim Corte3Question As CLS_ReportQuestionInfo
        'Definición de Preguntas
        CuentaQuestion = New CLS_ReportQuestionInfo 'Instancia
        With CuentaQuestion
            .FilterName = "@CUENTA"
            .FilterPrompt = "Cuenta"
            .FieldType = "TEXTO"
            .CompareOperator = "="
            .HelpId = CLS_CuentaContableBAL.GetHelp_Cuenta()
            .Obligatorio = True
        End With
        ContaNetReport_Preguntas.Add(CuentaQuestion) 'Agregar Pregunta a la lista.

        FhaCorteQuestion = New CLS_ReportQuestionInfo 'Instancia
        With FhaCorteQuestion
            .FilterName = "@FHACORTE"
            .FilterPrompt = "Fecha Corte"
            .FieldType = "FECHA"
            .CompareOperator = "="
            .Obligatorio = True
        End With
        ContaNetReport_Preguntas.Add(FhaCorteQuestion) 'Agregar Pregunta a la lista.

        TipoDriverQuestion = New CLS_ReportQuestionInfo
        With TipoDriverQuestion
            .FilterName = "@TIPODRIVER"
            .FilterPrompt = "Formato Estado De Cuenta"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .DefaultValue = 0
            .HelpId = CLS__DriverEstadoDeCuentaBAL.GetHelp_DriverEstadoDeCuenta()
            .Obligatorio = True
        End With
        ContaNetReport_Preguntas.Add(TipoDriverQuestion)

        Corte1Question = New CLS_ReportQuestionInfo
        With Corte1Question
            .FilterName = "@CORTE1"
            .FilterPrompt = "Límite 1"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .Obligatorio = True
            .DefaultValue = 30

        End With
        ContaNetReport_Preguntas.Add(Corte1Question)

        Corte2Question = New CLS_ReportQuestionInfo
        With Corte2Question
            .FilterName = "@CORTE2"
            .FilterPrompt = "Límite 2"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .Obligatorio = True
            .DefaultValue = 60
        End With
        ContaNetReport_Preguntas.Add(Corte2Question)

        Corte3Question = New CLS_ReportQuestionInfo
        With Corte3Question
            .FilterName = "@CORTE3"
            .FilterPrompt = "Límite 3"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .Obligatorio = True
            .DefaultValue = 90
        End With
        ContaNetReport_Preguntas.Add(Corte3Question)

        'Guardar reporte con su script y preguntas
        If ContaNetReporteInfo.ActualizarPorChk Then
            ' Save runs only under ActualizarPorChk; resp takes its return value before the Id
            ' check decides the final result.
            resp = ContaNetBal_Reporte.Save(ContaNetReporteInfo, ContaNetReport_Preguntas)
        End If

        If ContaNetReporteInfo.Id > 0 Then
            resp = ContaNetReporteInfo.Id
        Else
            resp = resp
        End If

        'Reporte Anexo
        If ContaNetReporteInfo.ActualizarPorChk Then
            'Carga de archivo anexo
            Dim bytesReporte As Byte() = My.Resources.cxcAntiguedadDeSaldosDETALLADSnFc18_03
            Dim ContaNetBAL_File As New CLS_FileAttach
            ' The report id in resp keys the file, so this variant's file is never mixed with the
            ' detailed report's file.
            Dim FileInfoF As CLS_FileAttachInfo = ContaNetBAL_File.GetFileAttach("dbCONF_REPORTES", resp, False)
            If FileInfoF Is Nothing OrElse FileInfoF.Id <= 0 Then
                FileInfoF = New CLS_FileAttachInfo With {.ProgramSec = "dbCONF_REPORTES", .IdSec = resp}
            End If
            FileInfoF.AttachDate = Now
            FileInfoF.FileName = "cxcAntiguedadDeSaldosDETALLADSnFc18_03.rpt"
            FileInfoF.FileData = bytesReporte
            ContaNetBAL_File.Save(FileInfoF)
        End If

        ' Returns the id used for the attachment, or 0 when nothing was saved and no stored record
        ' was found.
        Return resp

    End Function

#End Region

#Region "Estado De Cuenta"

    ''' <summary>
    ''' Account-statement report on the same create-or-update path. Its questions match the aging
    ''' reports except that the cut-off date and format questions leave Obligatorio unset and the
    ''' format defaults to 1.
    ''' </summary>
    Private Function cxc_EstadoDeCuentaDetallado() As Integer

        Dim resp As Integer = 0


        'Creación de script con parámetros
        Dim ContaNetDAL_Script As New CLS_BasicCxCReportDAL
        Dim Script As String
        Script = ContaNetDAL_Script.GetEstadoDeCuentaDetalladoScript()

        'Creación de reporte asociado
        Dim ContaNetBal_Reporte As New CLS_ReportBAL
        ' The statement report is looked up by its own name, independent of the aging reports.
        Dim ContaNetReporteInfo As CLS_ReportInfo = ContaNetBal_Reporte.GetReport("cxcEstadoDeCuentaDetallado")

        If ContaNetReporteInfo Is Nothing OrElse ContaNetReporteInfo.Id <= 0 Then
            ContaNetReporteInfo = New CLS_ReportInfo
        End If

        With ContaNetReporteInfo
            .Name = "cxcEstadoDeCuentaDetallado"
            .Description = "Reporte de Estado de Cuenta Detallado."
            .ReportType = CLS_ReportInfo.eReportType.SQLStatement
            .SQLStatement = Script
        End With

        'Creación de preguntas
        Dim ContaNetReport_Preguntas As New List(Of CLS_ReportQuestionInfo)
        'Nombres de preguntas
        Dim CuentaQuestion As CLS_ReportQuestionInfo
        Dim FhaCorteQuestion As CLS_ReportQuestionInfo
        Dim TipoDriverQuestion As CLS_ReportQuestionInfo
        Dim Corte1Question As CLS_ReportQuestionInfo
        Dim Corte2Question As CLS_ReportQuestionInfo
        Dim Corte3Question As CLS_ReportQuestionInfo
        'Definición de Preguntas
        CuentaQuestion = New CLS_ReportQuestionInfo 'Instancia
        With CuentaQuestion
            .FilterName = "@CUENTA"
            .FilterPrompt = "Cuenta"
            .FieldType = "TEXTO"
            .CompareOperator = "="
            .HelpId = CLS_CuentaContableBAL.GetHelp_Cuenta()
            .Obligatorio = True
        End With
        ContaNetReport_Preguntas.Add(CuentaQuestion) 'Agregar Pregunta a la lista.

        FhaCorteQuestion = New CLS_ReportQuestionInfo 'Instancia
        With FhaCorteQuestion
            .FilterName = "@FHACORTE"
            .FilterPrompt = "Fecha Corte"
            ' Obligatorio is not set here, so this question keeps whatever value
            ' CLS_ReportQuestionInfo starts with.
            .FieldType = "FECHA"
            .CompareOperator = "="
        End With
        ContaNetReport_Preguntas.Add(FhaCorteQuestion) 'Agregar Pregunta a la lista.

        TipoDriverQuestion = New CLS_ReportQuestionInfo
        With TipoDriverQuestion
            .FilterName = "@TIPODRIVER"
            .FilterPrompt = "Formato Estado De Cuenta"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            ' Default 1 here versus 0 in the aging reports. This format question also leaves
            ' Obligatorio unset.
            .DefaultValue = 1
            .HelpId = CLS__DriverEstadoDeCuentaBAL.GetHelp_DriverEstadoDeCuenta()
        End With
        ContaNetReport_Preguntas.Add(TipoDriverQuestion)

        Corte1Question = New CLS_ReportQuestionInfo
        With Corte1Question
            .FilterName = "@CORTE1"
            .FilterPrompt = "Límite 1"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .Obligatorio = True
            .DefaultValue = 30

        End With
        ContaNetReport_Preguntas.Add(Corte1Question)

        Corte2Question = New CLS_ReportQuestionInfo
        With Corte2Question
            .FilterName = "@CORTE2"
            .FilterPrompt = "Límite 2"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .Obligatorio = True
            .DefaultValue = 60
        End With
        ContaNetReport_Preguntas.Add(Corte2Question)

        Corte3Question = New CLS_ReportQuestionInfo
        With Corte3Question
            .FilterName = "@CORTE3"
            .FilterPrompt = "Límite 3"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .Obligatorio = True
            .DefaultValue = 90
        End With
        ContaNetReport_Preguntas.Add(Corte3Question)

        'Guardar reporte con su script y preguntas
        If ContaNetReporteInfo.ActualizarPorChk Then
            ' Writes the report and its six questions together when ActualizarPorChk is set.
            resp = ContaNetBal_Reporte.Save(ContaNetReporteInfo, ContaNetReport_Preguntas)
        End If

        If ContaNetReporteInfo.Id > 0 Then
            resp = ContaNetReporteInfo.Id
        Else
            resp = resp
        End If

        'Reporte Anexo
        If ContaNetReporteInfo.ActualizarPorChk Then
            'Carga de archivo anexo
            Dim bytesReporte As Byte() = My.Resources.cxcEstadoDeCuentaDETALLADO_08_02
            Dim ContaNetBAL_File As New CLS_FileAttach
            ' Same attachment keying: program key "dbCONF_REPORTES" plus the statement report's
            ' id.
            Dim FileInfoF As CLS_FileAttachInfo = ContaNetBAL_File.GetFileAttach("dbCONF_REPORTES", resp, False)
            If FileInfoF Is Nothing OrElse FileInfoF.Id <= 0 Then
                FileInfoF = New CLS_FileAttachInfo With {.ProgramSec = "dbCONF_REPORTES", .IdSec = resp}
            End If
            FileInfoF.AttachDate = Now
            ' ".rpt" name matching the embedded resource loaded just above.
            FileInfoF.FileName = "cxcEstadoDeCuentaDETALLADO_08_02.rpt"
            FileInfoF.FileData = bytesReporte
            ContaNetBAL_File.Save(FileInfoF)
        End If

        Return resp

    End Function

    ''' <summary>
    ''' Statement variant that reads GetEstadoDeCuentaDetalladoSinFactCerosScript. Its questions,
    ''' defaults and attachment step match the detailed statement report.
    ''' </summary>
    Private Function cxc_EstadoDeCuentaDetalladoSinFactCeros() As Integer

        Dim resp As Integer = 0


        'Creación de script con parámetros
        Dim ContaNetDAL_Script As New CLS_BasicCxCReportDAL
        Dim Script As String
        Script = ContaNetDAL_Script.GetEstadoDeCuentaDetalladoSinFactCerosScript()

        'Creación de reporte asociado
        Dim ContaNetBal_Reporte As New CLS_ReportBAL
        ' Separate name key, so this variant keeps its own stored record and file.
        Dim ContaNetReporteInfo As CLS_ReportInfo = ContaNetBal_Reporte.GetReport("cxcEstadoDeCuentaDetalladoSinFactCeros")

        If ContaNetReporteInfo Is Nothing OrElse ContaNetReporteInfo.Id <= 0 Then
            ContaNetReporteInfo = New CLS_ReportInfo
        End If

        With ContaNetReporteInfo
            .Name = "cxcEstadoDeCuentaDetalladoSinFactCeros"
            .Description = "Estado de Cuenta Detallado sin facturas en Cero."
            .ReportType = CLS_ReportInfo.eReportType.SQLStatement
            .SQLStatement = Script
        End With

        'Creación de preguntas
        Dim ContaNetReport_Preguntas As New List(Of CLS_ReportQuestionInfo)
        'Nombres de preguntas
        Dim CuentaQuestion As CLS_ReportQuestionInfo
        Dim FhaCorteQuestion As CLS_ReportQuestionInfo
        Dim TipoDriverQuestion As CLS_ReportQuestionInfo
        Dim Corte1Question As CLS_ReportQuestionInfo
        Dim Corte2Question As CLS_ReportQuestionInfo
        Dim Corte3Question As CLS_ReportQuestionInfo
        'Definición de Preguntas
        CuentaQuestion = New CLS_ReportQuestionInfo 'Instancia
        With CuentaQuestion
            .FilterName = "@CUENTA"
            .FilterPrompt = "Cuenta"
            .FieldType = "TEXTO"
            .CompareOperator = "="
            .HelpId = CLS_CuentaContableBAL.GetHelp_Cuenta()
            .Obligatorio = True
        End With
        ContaNetReport_Preguntas.Add(CuentaQuestion) 'Agregar Pregunta a la lista.

        FhaCorteQuestion = New CLS_ReportQuestionInfo 'Instancia
        With FhaCorteQuestion
            .FilterName = "@FHACORTE"
            .FilterPrompt = "Fecha Corte"
            .FieldType = "FECHA"
            .CompareOperator = "="
        End With
        ContaNetReport_Preguntas.Add(FhaCorteQuestion) 'Agregar Pregunta a la lista.

        TipoDriverQuestion = New CLS_ReportQuestionInfo
        With TipoDriverQuestion
            .FilterName = "@TIPODRIVER"
            .FilterPrompt = "Formato Estado De Cuenta"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            ' Same format default of 1 as the detailed statement report, with Obligatorio left
            ' unset.
            .DefaultValue = 1
            .HelpId = CLS__DriverEstadoDeCuentaBAL.GetHelp_DriverEstadoDeCuenta()
        End With
        ContaNetReport_Preguntas.Add(TipoDriverQuestion)

        Corte1Question = New CLS_ReportQuestionInfo
        With Corte1Question
            .FilterName = "@CORTE1"
            .FilterPrompt = "Límite 1"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .Obligatorio = True
            .DefaultValue = 30

        End With
        ContaNetReport_Preguntas.Add(Corte1Question)

        Corte2Question = New CLS_ReportQuestionInfo
        With Corte2Question
            .FilterName = "@CORTE2"
            .FilterPrompt = "Límite 2"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .Obligatorio = True
            .DefaultValue = 60
        End With
        ContaNetReport_Preguntas.Add(Corte2Question)

        Corte3Question = New CLS_ReportQuestionInfo
        With Corte3Question
            .FilterName = "@CORTE3"
            .FilterPrompt = "Límite 3"
            .FieldType = "NUMERO"
            .CompareOperator = "="
            .Obligatorio = True
            .DefaultValue = 90
        End With
        ContaNetReport_Preguntas.Add(Corte3Question)

        'Guardar reporte con su script y preguntas
        If ContaNetReporteInfo.ActualizarPorChk Then
            resp = ContaNetBal_Reporte.Save(ContaNetReporteInfo, ContaNetReport_Preguntas)
        End If

        If ContaNetReporteInfo.Id > 0 Then
            resp = ContaNetReporteInfo.Id
        Else
            resp = resp
        End If

        'Reporte Anexo
        If ContaNetReporteInfo.ActualizarPorChk Then
            'Carga de archivo anexo
            Dim bytesReporte As Byte() = My.Resources.cxcEstadoDeCuentaDETALLADOSnFctCero09_03
            Dim ContaNetBAL_File As New CLS_FileAttach
            ' Keyed by this report's id, so refreshing it replaces only its own attachment.
            Dim FileInfoF As CLS_FileAttachInfo = ContaNetBAL_File.GetFileAttach("dbCONF_REPORTES", resp, False)
            If FileInfoF Is Nothing OrElse FileInfoF.Id <= 0 Then
                FileInfoF = New CLS_FileAttachInfo With {.ProgramSec = "dbCONF_REPORTES", .IdSec = resp}
            End If
            FileInfoF.AttachDate = Now
            FileInfoF.FileName = "cxcEstadoDeCuentaDETALLADOSnFctCero09_03.rpt"
            FileInfoF.FileData = bytesReporte
            ContaNetBAL_File.Save(FileInfoF)
        End If

        ' Returns the id that keyed the attachment, or Save's result when the object's Id stayed
        ' 0.
        Return resp


    End Function


#End Region

#Region "Semaforo de Facturas No Pagadas"

    ''' <summary>
    ''' Traffic-light report over all unpaid invoices: one mandatory date question, with no help
    ''' lookups, no defaults and no attached file.
    ''' </summary>
    Private Function cxcSemaforoFacturasNoPagadasTODAS() As Integer

        Dim resp As Integer = 0


        'Creación de script con parámetros
        Dim ContaNetDAL_Script As New CLS_BasicCxCReportDAL
        Dim Script As String
        Script = ContaNetDAL_Script.GetSemaforoFacturasNoPagadasTODAS()

        'Creación de reporte asociado
        Dim ContaNetBal_Reporte As New CLS_ReportBAL
        ' The traffic-light reports use their own name keys and never look up the aging or
        ' statement records.
        Dim ContaNetReporteInfo As CLS_ReportInfo = ContaNetBal_Reporte.GetReport("cxcSemaforoFacturasNoPagadasTODAS")

        If ContaNetReporteInfo Is Nothing OrElse ContaNetReporteInfo.Id <= 0 Then
            ContaNetReporteInfo = New CLS_ReportInfo
        End If

        With ContaNetReporteInfo
            .Name = "cxcSemaforoFacturasNoPagadasTODAS"
            .Description = "Reporte Semaforo de Facturas no Pagadas"
            .ReportType = CLS_ReportInfo.eReportType.SQLStatement
            .SQLStatement = Script
        End With

        'Creación de preguntas
        Dim ContaNetReport_Preguntas As New List(Of CLS_ReportQuestionInfo)
        'Nombres de preguntas
        Dim FechaCorteQuestion As CLS_ReportQuestionInfo
        'Definición de Preguntas
        FechaCorteQuestion = New CLS_ReportQuestionInfo 'Instancia
        With FechaCorteQuestion
            .FilterName = "@FECHACORTE"
            .FilterPrompt = "FechaDeCorte"
            .FieldType = "FECHA"
            ' "<=" is the only compare operator in this class that is not an equality form. The
            ' key here is @FECHACORTE, not the @FHACORTE used by the aging and statement reports.
            .CompareOperator = "<="
            .Obligatorio = True
        End With
        ContaNetReport_Preguntas.Add(FechaCorteQuestion) 'Agregar Pregunta a la lista.

        'Guardar reporte con su script y preguntas
        If ContaNetReporteInfo.ActualizarPorChk Then
            ' Saves the report with its single question when ActualizarPorChk is set.
            resp = ContaNetBal_Reporte.Save(ContaNetReporteInfo, ContaNetReport_Preguntas)
        End If

        If ContaNetReporteInfo.Id > 0 Then
            resp = ContaNetReporteInfo.Id
        Else
            resp = resp
        End If

        ' No attachment step follows, so the id or Save's result is the whole outcome.
        Return resp

    End Function

    ''' <summary>
    ''' Same single-question shape for the up-to-30-days report. No question here carries a day
    ''' value, so the range comes only from the script the data layer returns.
    ''' </summary>
    Private Function cxcSemaforoFacturasNoPagadasHASTA30DIAS() As Integer

        Dim resp As Integer = 0


        'Creación de script con parámetros
        Dim ContaNetDAL_Script As New CLS_BasicCxCReportDAL
        Dim Script As String
        Script = ContaNetDAL_Script.GetSemaforoFacturasNoPagadasHASTA30DIAS()

        'Creación de reporte asociado
        Dim ContaNetBal_Reporte As New CLS_ReportBAL
        ' Own name key; it must match the .Name set below.
        Dim ContaNetReporteInfo As CLS_ReportInfo = ContaNetBal_Reporte.GetReport("cxcSemaforoFacturasNoPagadasHASTA30DIAS")

        If ContaNetReporteInfo Is Nothing OrElse ContaNetReporteInfo.Id <= 0 Then
            ContaNetReporteInfo = New CLS_ReportInfo
        End If

        With ContaNetReporteInfo
            .Name = "cxcSemaforoFacturasNoPagadasHASTA30DIAS"
            .Description = "Semaforo de facturas No Pagadas hasta 30 Días"
            .ReportType = CLS_ReportInfo.eReportType.SQLStatement
            .SQLStatement = Script
        End With

        'Creación de preguntas
        Dim ContaNetReport_Preguntas As New List(Of CLS_ReportQuestionInfo)
        'Nombres de preguntas
        Dim FechaCorteQuestion As CLS_ReportQuestionInfo
        'Definición de Preguntas
        FechaCorteQuestion = New CLS_ReportQuestionInfo 'Instancia
        With FechaCorteQuestion
            .FilterName = "@FECHACORTE"
            .FilterPrompt = "FechaDeCorte"
            .FieldType = "FECHA"
            .CompareOperator = "<="
            .Obligatorio = True
        End With
        ContaNetReport_Preguntas.Add(FechaCorteQuestion) 'Agregar Pregunta a la lista.

        'Guardar reporte con su script y preguntas
        If ContaNetReporteInfo.ActualizarPorChk Then
            resp = ContaNetBal_Reporte.Save(ContaNetReporteInfo, ContaNetReport_Preguntas)
        End If

        If ContaNetReporteInfo.Id > 0 Then
            resp = ContaNetReporteInfo.Id
        Else
            resp = resp
        End If

        Return resp

    End Function

    ''' <summary>
    ''' Same single-question shape for the 31-to-45-day report. As with the other traffic-light
    ''' reports, the script from the data layer is the only part that differs besides name and
    ''' description.
    ''' </summary>
    Private Function cxcSemaforoFacturasNoPagadas31A45DIAS() As Integer

        Dim resp As Integer = 0


        'Creación de script con parámetros
        Dim ContaNetDAL_Script As New CLS_BasicCxCReportDAL
        Dim Script As String
        Script = ContaNetDAL_Script.GetSemaforoFacturasNoPagadas31A45DIAS()

        'Creación de reporte asociado
        Dim ContaNetBal_Reporte As New CLS_ReportBAL
        ' Own name key; a mismatch with .Name would make every run start from a fresh
        ' CLS_ReportInfo.
        Dim ContaNetReporteInfo As CLS_ReportInfo = ContaNetBal_Reporte.GetReport("cxcSemaforoFacturasNoPagadas31A45DIAS")

        If ContaNetReporteInfo Is Nothing OrElse ContaNetReporteInfo.Id <= 0 Then
            ContaNetReporteInfo = New CLS_ReportInfo
        End If

        With ContaNetReporteInfo
            .Name = "cxcSemaforoFacturasNoPagadas31A45DIAS"
            .Description = "Reporte Semaforo de Facturas NO Pagadas de 31 a 45 Dias."
            .ReportType = CLS_ReportInfo.eReportType.SQLStatement
            .SQLStatement = Script
        End With

        'Creación de preguntas
        Dim ContaNetReport_Preguntas As New List(Of CLS_ReportQuestionInfo)
        'Nombres de preguntas
        Dim FechaCorteQuestion As CLS_ReportQuestionInfo
        'Definición de Preguntas
        FechaCorteQuestion = New CLS_ReportQuestionInfo 'Instancia
        With FechaCorteQuestion
            .FilterName = "@FECHACORTE"
            .FilterPrompt = "FechaDeCorte"
            .FieldType = "FECHA"
            .CompareOperator = "<="
            .Obligatorio = True
        End With
        ContaNetReport_Preguntas.Add(FechaCorteQuestion) 'Agregar Pregunta a la lista.

        'Guardar reporte con su script y preguntas
        If ContaNetReporteInfo.ActualizarPorChk Then
            resp = ContaNetBal_Reporte.Save(ContaNetReporteInfo, ContaNetReport_Preguntas)
        End If

        If ContaNetReporteInfo.Id > 0 Then
            resp = ContaNetReporteInfo.Id
        Else
            resp = resp
        End If

        Return resp

    End Function

    ''' <summary>
    ''' Same single-question shape for the over-45-days report. Among the four traffic-light
    ''' functions, only the script, name and description differ.
    ''' </summary>
    Private Function cxcSemaforoFacturasNoPagadasMASDE45DIAS() As Integer

        Dim resp As Integer = 0


        'Creación de script con parámetros
        Dim ContaNetDAL_Script As New CLS_BasicCxCReportDAL
        Dim Script As String
        Script = ContaNetDAL_Script.GetSemaforoFacturasNoPagadasMASDE45DIAS()

        'Creación de reporte asociado
        Dim ContaNetBal_Reporte As New CLS_ReportBAL
        ' Own name key, matched by the .Name assigned below.
        Dim ContaNetReporteInfo As CLS_ReportInfo = ContaNetBal_Reporte.GetReport("cxcSemaforoFacturasNoPagadasMASDE45DIAS")

        If ContaNetReporteInfo Is Nothing OrElse ContaNetReporteInfo.Id <= 0 Then
            ContaNetReporteInfo = New CLS_ReportInfo
        End If

        With ContaNetReporteInfo
            .Name = "cxcSemaforoFacturasNoPagadasMASDE45DIAS"
            .Description = "Reporte semáforo de Facturas No Pagadas de más de 45 Días"
            .ReportType = CLS_ReportInfo.eReportType.SQLStatement
            .SQLStatement = Script
        End With

        'Creación de preguntas
        Dim ContaNetReport_Preguntas As New List(Of CLS_ReportQuestionInfo)
        'Nombres de preguntas
        Dim FechaCorteQuestion As CLS_ReportQuestionInfo
        'Definición de Preguntas
        FechaCorteQuestion = New CLS_ReportQuestionInfo 'Instancia
        With FechaCorteQuestion
            .FilterName = "@FECHACORTE"
            .FilterPrompt = "FechaDeCorte"
            .FieldType = "FECHA"
            .CompareOperator = "<="
            .Obligatorio = True
        End With
        ContaNetReport_Preguntas.Add(FechaCorteQuestion) 'Agregar Pregunta a la lista.

        'Guardar reporte con su script y preguntas
        If ContaNetReporteInfo.ActualizarPorChk Then
            resp = ContaNetBal_Reporte.Save(ContaNetReporteInfo, ContaNetReport_Preguntas)
        End If

        If ContaNetReporteInfo.Id > 0 Then
            resp = ContaNetReporteInfo.Id
        Else
            resp = resp
        End If

        ' Like the other traffic-light functions, returns the stored report id or Save's result
        ' with no attachment step.
        Return resp

    End Function


#End Region

#End Region

End Class
End Namespace
