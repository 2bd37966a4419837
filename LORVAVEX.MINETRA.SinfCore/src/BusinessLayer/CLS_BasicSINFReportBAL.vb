' Registers the accounting report definitions, their prompt questions and, for several reports,
' their stored layout files. CreateBasicReports is the entry point. It runs two DAL setup calls,
' hands most reports to get-or-create helpers of the balance, account and voucher classes, and
' then runs this class's own builders. Each builder follows one pattern: obtain its SQL text, look
' the report up by name, reuse the record or start a blank one, and overwrite its name,
' description, type and SQL. It then builds an ordered question list and saves only when the
' record's ActualizarPorChk flag is set. Builders with a layout then attach a resource byte array
' to the resulting report id, and SaveCube separately registers an OLAP cube over the trial
' balance report.
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Security
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks

Imports System.Text

Namespace BusinessLayer

''' <summary>
''' The class holds no fields, and every method creates its own DAL and BAL objects. Methods
''' therefore share state only through the database records they read and write by report name.
''' </summary>
Public Class CLS_BasicSINFReportBAL

    ''' <summary>
    ''' Provisions the whole report set in a fixed sequence. Nothing here catches exceptions, so a
    ''' failure in any call stops every step after it.
    ''' </summary>
    Public Sub CreateBasicReports()
        Dim data As New CLS_BasicCxCReportDAL
        ' Both setup calls run for their effects only, before any report is defined. Nothing they
        ' return is read.
        data.DatosDeEmpresa()
        data.ConfigGeneralCXC()
        '-----------------------------
        Dim Saldos As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_SaldoBAL
        ' Each shared helper takes the report name followed by ECUENTACONTABLE,
        ' EDEPARTAMENTOCONTABLE, ESALDO and EPOLIZA, in that order. New calls keep the same
        ' argument order.
        Saldos.GetOrCreateBalanzaComprobacionReport("cxcBalanzaDeComprobacion", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "ESALDO", "EPOLIZA")
        Saldos.GetOrCreateBalanzaComprobacionAnualReport("cxcBalanzaDeComprobacionAnual", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "ESALDO", "EPOLIZA")
        Saldos.GetOrCreateEstadoResultadosReport("sinfEstadoDeResultados", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "ESALDO", "EPOLIZA")
        Saldos.GetOrCreateEstadoResultadosPorDeptoReport("sinfEstadoDeResultadosXdepto", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "ESALDO", "EPOLIZA")
        ' GetBalanceGeneral, called near the end of this method, uses the same name
        ' sinfBalanceGeneral. When a record with that name exists and its ActualizarPorChk is set,
        ' the later method saves its own SQL and questions over this one.
        Saldos.GetOrCreateBalanceGeneralReport("sinfBalanceGeneral", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "ESALDO", "EPOLIZA")
        ' These three builders are defined in this class rather than in CLS_SaldoBAL. Each returns
        ' a report id, and that id is discarded here.
        BalanzaAgrupadaSAT()
        BalanzaAgrupadaSAT2()
        BalanzaAgrupadaSATSumarizadaNivelX()

        Dim Cuenta As New CLS_CuentaContableBAL
        Cuenta.GetOrCreateAuxiliarMensualReport("cxcAuxiliarDeCuentas", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "ESALDO", "EPOLIZA")
        Cuenta.GetOrCreateAuxiliarAnualReport("cxcAuxiliarDeCuentasAnual", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "ESALDO", "EPOLIZA")
        Cuenta.GetOrCreateAuxiliarMensualDeptoReport("cxcAuxiliarDeCuentasDepto", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "ESALDO", "EPOLIZA")
        Cuenta.GetOrCreateAuxiliarMensualDeptoNivelReport("cxcAuxiliarDeCuentasDeptoNivel", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "ESALDO", "EPOLIZA")
        Cuenta.GetOrCreateAuxiliarAnualDeptoReport("cxcAuxiliarDeCuentasAnioDepto", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "ESALDO", "EPOLIZA")
        Cuenta.GetOrCreateAuxiliarAnualDeptoNivelReport("cxcAuxiliarDeCuentasAnioDeptoNivel", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "ESALDO", "EPOLIZA")
        '-----------------------------
        Dim Poliza As New CLS_PolizaBAL("ECUENTACONTABLE")
        ' Info keeps the first voucher report's record because the summary report on the next line
        ' is created from its Id.
        Dim Info As CLS_ReportInfo

        Info = Poliza.GetOrCreatePolizasPorFechaReport("cxcPolizasxFecha", "EPOLIZA", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "EPOLIZA", "ECLAVEBUSQUEDA")
        ' This call reads Info.Id directly. If the call above returned Nothing, this line throws a
        ' NullReferenceException and CreateBasicReports stops here.
        Poliza.GetOrCreatePolizasPorFechaResumidoReport("cxcPolizasXFechaResumen", Info.Id)
        Poliza.GetOrCreatePolizasPorFechaResumenDeptoReport("cxcPolizasXFechaResumenDepto", "EPOLIZA", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "EPOLIZA", "ECLAVEBUSQUEDA")
        ' The UUID variant is built locally instead of through CLS_PolizaBAL, and it also stores
        ' its own layout file.
        GetOrCreatePolizasXFechaConUUID()
        '-----------------------------

        GetBalanceGeneral()
        ' Of the four builders that follow GetBalanceGeneral, only GetSaldosPrincipal attaches no
        ' layout.
        GetSaldosPrincipal()
        GetSaldosDiarios()
        GetSaldoAcumulado()
        ' The cash flow report is the only builder here that reads its SQL from a resource instead
        ' of the DAL.
        GetOrCreateFlujoDeEfectivo()

    End Sub

    ''' <summary>
    ''' Registers the CUBOBALANZA cube over the cxcBalanzaDeComprobacion report. It returns the new
    ''' cube id, or 0 when a cube with that name already exists. The report id comes from a name
    ''' lookup, so the report is expected to exist already; CreateBasicReports passes that name to
    ''' CLS_SaldoBAL first. This method is not called from CreateBasicReports.
    ''' </summary>
    Public Function BalanzaComprobacion_CuboDeDatos() As Integer
        Dim Ide As Integer
        Dim RepBAL As New CLS_ReportBAL
        Try

            Dim KeyCubo As Integer = RepBAL.GetId("cxcBalanzaDeComprobacion")

            ' The id is passed as a string and converted back with CInt inside SaveCube. The third
            ' argument only becomes the stored file name of the layout.
            Ide = SaveCube("CUBOBALANZA", CStr(KeyCubo), "OlapCube20140904174338.xml")

        Catch ex As Exception
            ' The rethrown Exception carries this method's name and the original message, but not
            ' the original exception object. The message is also echoed to the console first.
            Dim strAux As String = String.Format("BalanzaComprobacion_CuboDeDatos: {0}", ex.Message)
            Console.WriteLine(strAux)
            Throw New Exception(strAux)
        End Try

        Return Ide
    End Function

    ''' <summary>
    ''' Creates a cube named CubeName over report SourceId and attaches its XML layout. When a cube
    ''' with that name already exists, Exit Try leaves before SaveCube is ever assigned, so the
    ''' function returns Integer's default of 0 and writes nothing. Example: a first run whose
    ''' CubeBAL.Save returns 12 returns 12, and a second run with the same name returns 0.
    ''' </summary>
    Private Shared Function SaveCube(ByVal CubeName As String, ByVal SourceId As String, ByVal XMLLayoutName As String) As Integer
        Dim strAux As String
        Try
            'Define Olap Cube for User Balances
            Dim CubeInfo As New CLS_OLAPCubeInfo
            CubeInfo.Name = CubeName
            Dim CubeBAL As New CLS_OLAPCube
            ' The lookup uses a template object in which only Name is set.
            Dim CubeList As List(Of CLS_OLAPCubeInfo) = CubeBAL.FindBy(CubeInfo)

            ' Both Nothing and an empty list mean no cube exists, so creation continues. One or
            ' more matches end the method with 0.
            If Not CubeList Is Nothing AndAlso CubeList.Count > 0 Then Exit Try

            Dim Value As Integer = 0
            CubeInfo = New CLS_OLAPCubeInfo
            CubeInfo.Name = CubeName
            CubeInfo.Description = CubeName
            ' CInt throws on a non-numeric SourceId. The Catch below rethrows that error with the
            ' SaveCube prefix.
            CubeInfo.ReportSourceId = CInt(SourceId)
            CubeInfo.AllowExportExcel = True
            CubeInfo.AllowPrintPreview = False

            ' Save's return value becomes the cube id on CubeInfo and in the function result
            ' before the attachment step. An exception while attaching therefore reaches the
            ' caller instead of the id.
            Value = CubeBAL.Save(CubeInfo)
            CubeInfo.Id = Value
            SaveCube = Value

            ' The bytes always come from the OlapCube20140904174338 resource text encoded as
            ' ASCII, so any character outside ASCII becomes '?'. XMLLayoutName affects only the
            ' FileName stored below.
            Dim XMLLayout As Byte() = System.Text.Encoding.ASCII.GetBytes(My.Resources.OlapCube20140904174338)
            Dim AlternativeString As String = "My.Resources." & XMLLayoutName
            Dim Buf As Byte() = System.Text.Encoding.ASCII.GetBytes(AlternativeString)
            Dim DocBal As New CLS_FileAttach
            Dim DocInfo As New CLS_FileAttachInfo
            ' The attachment is keyed by program OlapCubeLayout and the new cube id, which ties it
            ' to this cube record.
            DocInfo.ProgramSec = "OlapCubeLayout"
            DocInfo.IdSec = Value

            DocInfo.AttachDate = System.DateTime.Now
            DocInfo.FileName = XMLLayoutName
            DocInfo.FileData = XMLLayout
            DocBal.Save(DocInfo)
        Catch ex As Exception
            strAux = String.Format("CLS_BasicReportsBAL.SaveCube: {0}", ex.Message)
            Console.WriteLine(strAux)
            Throw New Exception(strAux)
        End Try
    End Function

    ''' <summary>
    ''' Builds the cxcBalanzaAgrupadaSAT report from the DAL script with month, year, account and
    ''' department questions. It returns the report id, or 0 when the record is new and nothing was
    ''' saved.
    ''' </summary>
    Public Function BalanzaAgrupadaSAT() As Integer
        Dim Bal As New CLS_BasicCxCReportDAL()
        ' The SQL text is fetched from the DAL on every run. Whenever saving is allowed, a re-run
        ' replaces the stored statement with the current script.
        Dim ScriptString As String = Bal.BalanzaAgrupadaSAT()
        Dim RepBAL As New CLS_ReportBAL
        Dim infoR As CLS_ReportInfo = RepBAL.GetReport("cxcBalanzaAgrupadaSAT")
        Dim Value As Integer = 0
        ' A record with an Id of 0 or less counts as absent and is replaced by a blank
        ' CLS_ReportInfo. Whatever GetReport returned is discarded.
        If infoR Is Nothing OrElse infoR.Id <= 0 Then
            infoR = New CLS_ReportInfo
        End If
        ' Name, description, type and SQL are overwritten even on an existing record. They reach
        ' the database only through the Save call below.
        With infoR
            .Name = "cxcBalanzaAgrupadaSAT"
            .Description = "Reporte Balanza AgrupadaSAT Contabilidad Electrónica"
            .ReportType = CLS_ReportInfo.eReportType.StoredProcedure
            .SQLStatement = ScriptString
            '-------------------------
            Dim Questions As New List(Of CLS_ReportQuestionInfo)
            ' Preg is reassigned to a New instance before each block. Adding one instance
            ' repeatedly would make every list entry the same object, holding only the last
            ' block's values.
            Dim Preg As New CLS_ReportQuestionInfo
            '-------------------------
            Preg.FilterName = "@MES"
            Preg.FilterPrompt = "Mes de la Balanza"
            Preg.FieldType = "NUMERO"
            Preg.CompareOperator = "="
            Preg.HelpId = CLS__MesesBAL.GetHelp_Meses
            Preg.Obligatorio = True
            ' Now.Month and Now.Year are read when this method runs, not when the report is later
            ' opened.
            Preg.DefaultValue = Now.Month
            Questions.Add(Preg)
            '-------------------------
            Preg = New CLS_ReportQuestionInfo
            Preg.FilterName = "@ANIO"
            Preg.FilterPrompt = "Año de la Balanza"
            Preg.FieldType = "NUMERO"
            Preg.CompareOperator = "="
            Preg.HelpId = CLS__AniosBAL.GetHelp_Anios
            Preg.Obligatorio = True
            Preg.DefaultValue = Now.Year
            Questions.Add(Preg)
            '-------------------------
            Preg = New CLS_ReportQuestionInfo
            ' The account question leaves Obligatorio unset and has no default, unlike month and
            ' year.
            Preg.FilterName = "@CUENTACONTABLE"
            Preg.FilterPrompt = "Cuenta Contable"
            Preg.FieldType = "CLAVE"
            Preg.CompareOperator = "="
            Preg.HelpId = CLS_CuentaContableBAL.GetHelp_Cuenta()
            Questions.Add(Preg)
            '-------------------------
            Dim Dp As New CLS_DepartamentoBAL()
            Preg = New CLS_ReportQuestionInfo
            Preg.FilterName = "@DEPTO"
            Preg.FilterPrompt = "Departamento"
            Preg.FieldType = "NUMERO"
            Preg.CompareOperator = "="
            ' The department help list comes from an instance of CLS_DepartamentoBAL, while the
            ' month, year and account helps are called through their class names.
            Preg.HelpId = Dp.GetHelp_DepartamentoNivel8()
            Questions.Add(Preg)

            ' Saving happens only when ActualizarPorChk is set. Otherwise the record and questions
            ' built above are dropped, and this method writes nothing.
            If .ActualizarPorChk Then
                Value = RepBAL.Save(infoR, Questions)
            End If
            ' The id of an existing record takes priority over Save's return value. Example: a
            ' stored report with Id 42 returns 42 whether or not it was saved. A new record whose
            ' Id is still 0 returns Save's value, for example 57, or 0 when ActualizarPorChk was
            ' off and Save never ran.
            If .Id > 0 Then
                Value = .Id
            Else
                Value = Value
            End If
        End With
        Return Value
    End Function

    Public Function BalanzaAgrupadaSAT2() As Integer
        Dim Bal As New CLS_BasicCxCReportDAL()
        Dim ScriptString As String = Bal.BalanzaAgrupadaSAT2()
        Dim RepBAL As New CLS_ReportBAL
        Dim infoR As CLS_ReportInfo = RepBAL.GetReport("cxcBalanzaAgrupadaSAT2")
        Dim Value As Integer = 0
        If infoR Is Nothing OrElse infoR.Id <= 0 Then
            infoR = New CLS_ReportInfo
        End If
        With infoR
            .Name = "cxcBalanzaAgrupadaSAT2"
            .Description = "Reporte Balanza AgrupadaSAT Contabilidad Electrónica II"
            .ReportType = CLS_ReportInfo.eReportType.StoredProcedure
            .SQLStatement = ScriptString
            '-------------------------
            Dim Questions As New List(Of CLS_ReportQuestionInfo)
            Dim Preg As New CLS_ReportQuestionInfo
            '-------------------------
            Preg.FilterName = "@MES"
            Preg.FilterPrompt = "Mes de la Balanza"
            Preg.FieldType = "NUMERO"
            Preg.CompareOperator = "="
            Preg.HelpId = CLS__MesesBAL.GetHelp_Meses
            Preg.Obligatorio = True
            Preg.DefaultValue = Now.Month
            Questions.Add(Preg)
            '-------------------------
            Preg = New CLS_ReportQuestionInfo
            Preg.FilterName = "@ANIO"
            Preg.FilterPrompt = "Año de la Balanza"
            Preg.FieldType = "NUMERO"
            Preg.CompareOperator = "="
            Preg.HelpId = CLS__AniosBAL.GetHelp_Anios
            Preg.Obligatorio = True
            Preg.DefaultValue = Now.Year
            Questions.Add(Preg)
            '-------------------------
            Preg = New CLS_ReportQuestionInfo
            Preg.FilterName = "@CUENTACONTABLE"
            Preg.FilterPrompt = "Cuenta Contable"
            Preg.FieldType = "CLAVE"
            Preg.CompareOperator = "="
            Preg.HelpId = CLS_CuentaContableBAL.GetHelp_Cuenta()
            Questions.Add(Preg)
            '-------------------------
            Dim Dp As New CLS_DepartamentoBAL()
            Preg = New CLS_ReportQuestionInfo
            Preg.FilterName = "@DEPTO"
            Preg.FilterPrompt = "Departamento"
            Preg.FieldType = "NUMERO"
            Preg.CompareOperator = "="
            Preg.HelpId = Dp.GetHelp_DepartamentoNivel8()
            Questions.Add(Preg)
            '-------------------------
            Preg = New CLS_ReportQuestionInfo
            ' Free-text flag defaulting to "N". It is not marked Obligatorio, and nothing here
            ' validates the answer.
            Preg.FilterName = "@AGRUPAR_COLECTIVAS"
            Preg.FilterPrompt = "¿Agrupar Colectivas?"
            Preg.FieldType = "TEXTO"
            Preg.CompareOperator = "="
            Preg.DefaultValue = "N"
            Questions.Add(Preg)
            '-------------------------
            If .ActualizarPorChk Then
                Value = RepBAL.Save(infoR, Questions)
            End If
            If .Id > 0 Then
                Value = .Id
            Else
                Value = Value
            End If
        End With
        Return Value
    End Function

    Public Function BalanzaAgrupadaSATSumarizadaNivelX() As Integer
        Dim Bal As New CLS_BasicCxCReportDAL()
        Dim ScriptString As String = Bal.BalanzaAgrupadaSATSumarizadaNivelX()
        Dim RepBAL As New CLS_ReportBAL
        Dim infoR As CLS_ReportInfo = RepBAL.GetReport("cxcBalanzaAgrupadaSATSumarizadaNivelX")
        Dim Value As Integer = 0
        If infoR Is Nothing OrElse infoR.Id <= 0 Then
            infoR = New CLS_ReportInfo
        End If
        With infoR
            .Name = "cxcBalanzaAgrupadaSATSumarizadaNivelX"
            .Description = "Reporte Balanza AgrupadaSAT Contabilidad Electrónica con Sumarización a un determinado nivel"
            .ReportType = CLS_ReportInfo.eReportType.StoredProcedure
            .SQLStatement = ScriptString
            '-------------------------
            Dim Questions As New List(Of CLS_ReportQuestionInfo)
            Dim Preg As New CLS_ReportQuestionInfo
            '-------------------------
            Preg.FilterName = "@MES"
            Preg.FilterPrompt = "Mes de la Balanza"
            Preg.FieldType = "NUMERO"
            Preg.CompareOperator = "="
            Preg.HelpId = CLS__MesesBAL.GetHelp_Meses
            Preg.Obligatorio = True
            Preg.DefaultValue = Now.Month
            Questions.Add(Preg)
            '-------------------------
            Preg = New CLS_ReportQuestionInfo
            Preg.FilterName = "@ANIO"
            Preg.FilterPrompt = "Año de la Balanza"
            Preg.FieldType = "NUMERO"
            Preg.CompareOperator = "="
            Preg.HelpId = CLS__AniosBAL.GetHelp_Anios
            Preg.Obligatorio = True
            Preg.DefaultValue = Now.Year
            Questions.Add(Preg)
            '-------------------------

            Dim Dp As New CLS_DepartamentoBAL()
            Preg = New CLS_ReportQuestionInfo
            ' @NIVEL has no help list, default or Obligatorio flag here, unlike the @NIVEL
            ' question in GetBalanceGeneral, which defaults to 8.
            Preg.FilterName = "@NIVEL"
            Preg.FilterPrompt = "NivelDeSumarización"
            Preg.FieldType = "NUMERO"
            Preg.CompareOperator = "="
            Questions.Add(Preg)
            '-------------------------
            If .ActualizarPorChk Then
                Value = RepBAL.Save(infoR, Questions)
            End If
            If .Id > 0 Then
                Value = .Id
            Else
                Value = Value
            End If
        End With
        Return Value
    End Function

    ''' <summary>
    ''' Defines the voucher-by-date-with-UUID report from a fixed EXEC statement with eight
    ''' questions. When saving is allowed, it also stores the cxcPolizasxFecha08_15CB layout under
    ''' the resulting report id, which it returns.
    ''' </summary>
    Public Function GetOrCreatePolizasXFechaConUUID() As Integer
        Dim Value As Integer = 0
        Dim RepName As String = "cxcPolizasxFechaConUUID"
        Dim RepDesc As String = "Reporte de Pólizas x Fecha Con UUID"
        Dim Bal As New CLS_BasicCxCReportDAL()
        Bal.GetPolizasXFechaConUUIDScript() : Dim ScriptString As String
        ' The composed statement reads "EXEC usp_RPT_CXCPOLIZASXFECHA03
        ' @INITIALDATE,@FINALDATE,@TIPOPOLIZA,@POLIZAXHOJA,@FOLINICIAL,@FOLFINAL,@NUMPOLIZA,@NUMPOLFIN".
        ' Its eight placeholders correspond one to one, in order, with the FilterNames of the
        ' questions added below.
        ScriptString = String.Format("EXEC {0} {1},{2},{3},{4},{5},{6},{7},{8}", "usp_RPT_CXCPOLIZASXFECHA03", "@INITIALDATE", "@FINALDATE", "@TIPOPOLIZA", "@POLIZAXHOJA", "@FOLINICIAL", "@FOLFINAL", "@NUMPOLIZA", "@NUMPOLFIN")
        '---------------------------------------------------------------
        Dim REPBal As New CLS_ReportBAL
        ' The lookup uses the literal name instead of RepName. Both hold the same text, so
        ' renaming the report means changing both.
        Dim REP As CLS_ReportInfo = REPBal.GetReport("cxcPolizasxFechaConUUID")
        If REP Is Nothing OrElse REP.Id <= 0 Then
            REP = New CLS_ReportInfo
        End If

        With REP
            .Name = RepName
            .Description = RepDesc
            .ReportType = CLS_ReportInfo.eReportType.StoredProcedure
            .SQLStatement = ScriptString

            '-------------------- ------  Filters  --------------------------
            Dim Questions As New List(Of CLS_ReportQuestionInfo)
            Dim filter As New CLS_ReportQuestionInfo
            '-------------------------
            filter.FilterName = "@INITIALDATE"
            filter.FilterPrompt = "Fecha Inicial"
            filter.FieldType = "FECHA"
            filter.CompareOperator = ">="
            filter.Obligatorio = True
            Questions.Add(filter)
            '-------------------------
            Dim filter2 As New CLS_ReportQuestionInfo
            filter2.FilterName = "@FINALDATE"
            filter2.FilterPrompt = "Fecha Final"
            filter2.FieldType = "FECHA"
            filter2.CompareOperator = "<="
            filter2.Obligatorio = True
            Questions.Add(filter2)

            ' The voucher type is optional and picks its value from the CLS_ClaveBusquedaBAL help
            ' list.
            Dim preg As New CLS_ReportQuestionInfo
            preg.FilterName = "@TIPOPOLIZA"
            preg.FilterPrompt = "TipoDePóliza"
            preg.FieldType = "CLAVE"
            preg.CompareOperator = "="
            preg.HelpId = CLS_ClaveBusquedaBAL.GetHelp_ClaveBusqueda()
            preg.Obligatorio = False
            Questions.Add(preg)
            '
            Dim preg1 As New CLS_ReportQuestionInfo
            ' A CLAVE question defaulting to "N", with no help list.
            preg1.FilterName = "@POLIZAXHOJA"
            preg1.FilterPrompt = "PólizaXhoja"
            preg1.FieldType = "CLAVE"
            preg1.CompareOperator = "="
            preg1.DefaultValue = "N"
            preg1.Obligatorio = False
            Questions.Add(preg1)
            '
            Dim k As New CLS_OtherHelps

            ' The folio range is optional. Both ends default to an empty string and use the same
            ' help list from the CLS_OtherHelps instance.
            Dim filter3 As New CLS_ReportQuestionInfo
            filter3.FilterName = "@FOLINICIAL"
            filter3.FilterPrompt = "FolioInicial"
            filter3.FieldType = "NUMERO"
            filter3.CompareOperator = ">="
            filter3.DefaultValue = ""
            filter3.HelpId = k.GetHelp_FoliosPolizas()
            filter3.Obligatorio = False
            Questions.Add(filter3)

            Dim filter4 As New CLS_ReportQuestionInfo
            filter4.FilterName = "@FOLFINAL"
            filter4.FilterPrompt = "FolioFinal"
            filter4.FieldType = "NUMERO"
            filter4.CompareOperator = "<="
            filter4.DefaultValue = ""
            filter4.HelpId = k.GetHelp_FoliosPolizas()
            filter4.Obligatorio = False
            Questions.Add(filter4)

            '
            Dim pp As New CLS_ReportQuestionInfo
            ' The voucher number range mirrors the folio range with >= and <=, but it has no help
            ' list.
            pp.FilterName = "@NUMPOLIZA"
            pp.FilterPrompt = "NúmPóliza"
            pp.FieldType = "NUMERO"
            pp.CompareOperator = ">="
            pp.DefaultValue = ""
            pp.Obligatorio = False
            Questions.Add(pp)
            '
            Dim pp1 As New CLS_ReportQuestionInfo
            pp1.FilterName = "@NUMPOLFIN"
            pp1.FilterPrompt = "NúmPóliza Fin"
            pp1.FieldType = "NUMERO"
            pp1.CompareOperator = "<="
            pp1.DefaultValue = ""
            pp1.Obligatorio = False
            Questions.Add(pp1)
            '

            If .ActualizarPorChk Then
                Value = REPBal.Save(REP, Questions)
            End If
            If .Id > 0 Then
                Value = .Id
            Else
                Value = Value
            End If
        End With

        ' The layout step comes after the With block because it needs Value, the final report id.
        ' It repeats the ActualizarPorChk test so the attachment is written only when the
        ' definition was saved.
        If REP.ActualizarPorChk Then
            Dim ReportLayout As Byte() = My.Resources.cxcPolizasxFecha08_15CB
            Dim DocBal As New CLS_FileAttach
            ' The existing attachment is looked up by program key dbCONF_REPORTES and the report
            ' id.
            Dim DocInfo As CLS_FileAttachInfo = DocBal.GetFileAttach("dbCONF_REPORTES", Value, False)
            ' A missing attachment, or one with an Id of 0 or less, is replaced by a new one keyed
            ' the same way. A found one is updated in place with its keys kept.
            If DocInfo Is Nothing OrElse DocInfo.Id <= 0 Then
                DocInfo = New CLS_FileAttachInfo
                DocInfo.ProgramSec = "dbCONF_REPORTES"
                DocInfo.IdSec = Value
            End If

            ' Date, file name and bytes are refreshed on every save, so a re-run replaces the
            ' stored layout with the current resource bytes.
            DocInfo.AttachDate = System.DateTime.Now
            DocInfo.FileName = "cxcPolizasxFecha08_15CB.rpt"
            DocInfo.FileData = ReportLayout
            DocBal.Save(DocInfo)
        End If

        Return Value
    End Function

    ''' <summary>
    ''' Defines sinfBalanceGeneral with month, year, capital account, level and department
    ''' questions, then attaches the sinfBalanceGeneral06_3 layout. The same name is passed to
    ''' CLS_SaldoBAL in CreateBasicReports, and this method runs later.
    ''' </summary>
    Public Function GetBalanceGeneral() As Integer
        Dim Value As Integer = 0
        Dim RepDAL As New CLS_BasicCxCReportDAL()
        Dim ScriptString As String = RepDAL.GetBalanceGeneralScript()
        Dim RepBAL As New CLS_ReportBAL
        Dim InfoI As CLS_ReportInfo = RepBAL.GetReport("sinfBalanceGeneral")
        If InfoI Is Nothing OrElse InfoI.Id <= 0 Then
            InfoI = New CLS_ReportInfo
        End If
        With InfoI
            .Name = "sinfBalanceGeneral"
            .Description = "Reporte del Balance General"
            .ReportType = CLS_ReportInfo.eReportType.StoredProcedure
            .SQLStatement = ScriptString

            Dim Questions As New List(Of CLS_ReportQuestionInfo)
            Dim Pregunta As New CLS_ReportQuestionInfo
            Pregunta.FilterName = "@MES"
            Pregunta.FilterPrompt = "Mes"
            Pregunta.FieldType = "NUMERO"
            Pregunta.CompareOperator = "="
            Pregunta.HelpId = CLS__MesesBAL.GetHelp_Meses
            Pregunta.Obligatorio = True
            Questions.Add(Pregunta)

            Pregunta = New CLS_ReportQuestionInfo
            Pregunta.FilterName = "@YEAR"
            Pregunta.FilterPrompt = "Anio"
            Pregunta.FieldType = "NUMERO"
            Pregunta.CompareOperator = "="
            Pregunta.HelpId = CLS__AniosBAL.GetHelp_Anios
            Pregunta.Obligatorio = True
            Questions.Add(Pregunta)

            Pregunta = New CLS_ReportQuestionInfo
            ' @CUENTA is typed NUMERO and is required. Its help list comes from
            ' GetHelp_CuentasCapitalNivel8.
            Pregunta.FilterName = "@CUENTA"
            Pregunta.FilterPrompt = "Cuenta Capital"
            Pregunta.FieldType = "NUMERO"
            Pregunta.CompareOperator = "="
            Pregunta.HelpId = CLS_CuentaContableBAL.GetHelp_CuentasCapitalNivel8
            Pregunta.Obligatorio = True
            Questions.Add(Pregunta)

            Pregunta = New CLS_ReportQuestionInfo
            Pregunta.FilterName = "@NIVEL"
            Pregunta.FilterPrompt = "NivelDeSumarización"
            Pregunta.FieldType = "NUMERO"
            Pregunta.CompareOperator = "="
            ' Level defaults to the integer 8, while the department default below is the string
            ' "50". Both go into the same DefaultValue property, and neither question is marked
            ' Obligatorio.
            Pregunta.DefaultValue = 8
            Questions.Add(Pregunta)

            Dim Dp As New CLS_DepartamentoBAL
            Pregunta = New CLS_ReportQuestionInfo
            Pregunta.FilterName = "@DEPTO"
            Pregunta.FilterPrompt = "Departamento"
            Pregunta.FieldType = "NUMERO"
            Pregunta.CompareOperator = "="
            Pregunta.DefaultValue = "50"
            Pregunta.HelpId = Dp.GetHelp_DepartamentoNivel8()
            Questions.Add(Pregunta)

            If .ActualizarPorChk Then
                Value = RepBAL.Save(InfoI, Questions)
            End If
            If .Id > 0 Then
                Value = .Id
            Else
                Value = Value
            End If
        End With

        If InfoI.ActualizarPorChk Then
            Dim ReportLayout As Byte() = My.Resources.sinfBalanceGeneral06_3
            Dim DocBal As New CLS_FileAttach
            Dim DocInfo As CLS_FileAttachInfo = DocBal.GetFileAttach("dbCONF_REPORTES", Value, False)
            If DocInfo Is Nothing OrElse DocInfo.Id <= 0 Then
                DocInfo = New CLS_FileAttachInfo
                DocInfo.ProgramSec = "dbCONF_REPORTES"
                DocInfo.IdSec = Value
            End If

            DocInfo.AttachDate = System.DateTime.Now()
            DocInfo.FileName = "sinfBalanceGeneral06_3.rpt"
            DocInfo.FileData = ReportLayout
            DocBal.Save(DocInfo)
        End If

        Return Value
    End Function

    ''' <summary>
    ''' Registers sinfSaldosQueryPrincipal with required month and year questions only. Unlike its
    ''' neighbours it attaches no layout, and its description is the report name itself.
    ''' </summary>
    Public Function GetSaldosPrincipal() As Integer
        Dim Value As Integer = 0
        Dim RepDAL As New CLS_BasicCxCReportDAL()
        Dim ScriptString As String = RepDAL.GetSaldosQueryPrincipalScript()
        Dim RepBAL As New CLS_ReportBAL
        Dim InfoI As CLS_ReportInfo = RepBAL.GetReport("sinfSaldosQueryPrincipal")
        If InfoI Is Nothing OrElse InfoI.Id <= 0 Then
            InfoI = New CLS_ReportInfo
        End If
        With InfoI
            .Name = "sinfSaldosQueryPrincipal"
            .Description = "sinfSaldosQueryPrincipal"
            .ReportType = CLS_ReportInfo.eReportType.StoredProcedure
            .SQLStatement = ScriptString

            Dim Questions As New List(Of CLS_ReportQuestionInfo)
            Dim Pregunta As New CLS_ReportQuestionInfo
            Pregunta.FilterName = "@MES"
            Pregunta.FilterPrompt = "Mes"
            Pregunta.FieldType = "NUMERO"
            Pregunta.CompareOperator = "="
            Pregunta.HelpId = CLS__MesesBAL.GetHelp_Meses
            Pregunta.Obligatorio = True
            Questions.Add(Pregunta)

            Pregunta = New CLS_ReportQuestionInfo
            Pregunta.FilterName = "@YEAR"
            Pregunta.FilterPrompt = "Anio"
            Pregunta.FieldType = "NUMERO"
            Pregunta.CompareOperator = "="
            Pregunta.HelpId = CLS__AniosBAL.GetHelp_Anios
            Pregunta.Obligatorio = True
            Questions.Add(Pregunta)

            If .ActualizarPorChk Then
                Value = RepBAL.Save(InfoI, Questions)
            End If
            If .Id > 0 Then
                Value = .Id
            Else
                Value = Value
            End If
        End With

        Return Value
    End Function

    ''' <summary>
    ''' Defines sinfSaldosDiarios with required month and year questions. When saving is allowed, it
    ''' attaches the sinfSaldosDiarios01 layout under the returned report id.
    ''' </summary>
    Public Function GetSaldosDiarios() As Integer
        Dim Value As Integer = 0
        Dim RepDAL As New CLS_BasicCxCReportDAL()
        Dim ScriptString As String = RepDAL.GetSaldosDiariosScript()
        Dim RepBAL As New CLS_ReportBAL
        Dim InfoI As CLS_ReportInfo = RepBAL.GetReport("sinfSaldosDiarios")
        If InfoI Is Nothing OrElse InfoI.Id <= 0 Then
            InfoI = New CLS_ReportInfo
        End If
        With InfoI
            .Name = "sinfSaldosDiarios"
            .Description = "Reporte de Saldos Diarios"
            .ReportType = CLS_ReportInfo.eReportType.StoredProcedure
            .SQLStatement = ScriptString

            Dim Questions As New List(Of CLS_ReportQuestionInfo)
            Dim Pregunta As New CLS_ReportQuestionInfo
            Pregunta.FilterName = "@MES"
            Pregunta.FilterPrompt = "Mes"
            Pregunta.FieldType = "NUMERO"
            Pregunta.CompareOperator = "="
            Pregunta.HelpId = CLS__MesesBAL.GetHelp_Meses
            Pregunta.Obligatorio = True
            ' EnvironmentVariable is set to 8 on the month question and 9 on the year question.
            ' GetSaldoAcumulado uses the same pairing.
            Pregunta.EnvironmentVariable = 8
            Questions.Add(Pregunta)

            Pregunta = New CLS_ReportQuestionInfo
            Pregunta.FilterName = "@YEAR"
            Pregunta.FilterPrompt = "Anio"
            Pregunta.FieldType = "NUMERO"
            Pregunta.CompareOperator = "="
            Pregunta.HelpId = CLS__AniosBAL.GetHelp_Anios
            Pregunta.Obligatorio = True
            Pregunta.EnvironmentVariable = 9
            Questions.Add(Pregunta)

            If .ActualizarPorChk Then
                Value = RepBAL.Save(InfoI, Questions)
            End If
            If .Id > 0 Then
                Value = .Id
            Else
                Value = Value
            End If
        End With

        ' As in the other builders, the attachment is written only when the definition was saved
        ' in this run.
        If InfoI.ActualizarPorChk Then
            Dim ReportLayout As Byte() = My.Resources.sinfSaldosDiarios01
            Dim DocBal As New CLS_FileAttach
            Dim DocInfo As CLS_FileAttachInfo = DocBal.GetFileAttach("dbCONF_REPORTES", Value, False)
            If DocInfo Is Nothing OrElse DocInfo.Id <= 0 Then
                DocInfo = New CLS_FileAttachInfo
                DocInfo.ProgramSec = "dbCONF_REPORTES"
                DocInfo.IdSec = Value
            End If

            DocInfo.AttachDate = System.DateTime.Now
            DocInfo.FileName = "sinfSaldosDiarios01.rpt"
            DocInfo.FileData = ReportLayout
            DocBal.Save(DocInfo)
        End If

        Return Value
    End Function

    ''' <summary>
    ''' Same shape as GetSaldosDiarios, including the EnvironmentVariable values. It has its own
    ''' name, its own DAL script and the sinfSaldosAcumulados01 layout.
    ''' </summary>
    Public Function GetSaldoAcumulado() As Integer
        Dim Value As Integer = 0
        Dim RepDAL As New CLS_BasicCxCReportDAL()
        Dim ScriptString As String = RepDAL.GetSaldoAcumuladoScript()
        Dim RepBAL As New CLS_ReportBAL
        Dim InfoI As CLS_ReportInfo = RepBAL.GetReport("sinfSaldoAcumulado")
        If InfoI Is Nothing OrElse InfoI.Id <= 0 Then
            InfoI = New CLS_ReportInfo
        End If
        With InfoI
            .Name = "sinfSaldoAcumulado"
            .Description = "Reporte de Saldos Acumulados"
            .ReportType = CLS_ReportInfo.eReportType.StoredProcedure
            .SQLStatement = ScriptString

            Dim Questions As New List(Of CLS_ReportQuestionInfo)
            Dim Pregunta As New CLS_ReportQuestionInfo
            Pregunta.FilterName = "@MES"
            Pregunta.FilterPrompt = "Mes"
            Pregunta.FieldType = "NUMERO"
            Pregunta.CompareOperator = "="
            Pregunta.HelpId = CLS__MesesBAL.GetHelp_Meses
            Pregunta.Obligatorio = True
            Pregunta.EnvironmentVariable = 8
            Questions.Add(Pregunta)

            Pregunta = New CLS_ReportQuestionInfo
            Pregunta.FilterName = "@YEAR"
            Pregunta.FilterPrompt = "Anio"
            Pregunta.FieldType = "NUMERO"
            Pregunta.CompareOperator = "="
            Pregunta.HelpId = CLS__AniosBAL.GetHelp_Anios
            Pregunta.Obligatorio = True
            Pregunta.EnvironmentVariable = 9
            Questions.Add(Pregunta)

            If .ActualizarPorChk Then
                Value = RepBAL.Save(InfoI, Questions)
            End If
            If .Id > 0 Then
                Value = .Id
            Else
                Value = Value
            End If
        End With

        If InfoI.ActualizarPorChk Then
            Dim ReportLayout As Byte() = My.Resources.sinfSaldosAcumulados01
            Dim DocBal As New CLS_FileAttach
            Dim DocInfo As CLS_FileAttachInfo = DocBal.GetFileAttach("dbCONF_REPORTES", Value, False)
            If DocInfo Is Nothing OrElse DocInfo.Id <= 0 Then
                DocInfo = New CLS_FileAttachInfo
                DocInfo.ProgramSec = "dbCONF_REPORTES"
                DocInfo.IdSec = Value
            End If

            DocInfo.AttachDate = System.DateTime.Now
            DocInfo.FileName = "sinfSaldosAcumulados01.rpt"
            DocInfo.FileData = ReportLayout
            DocBal.Save(DocInfo)
        End If

        Return Value
    End Function

    ''' <summary>
    ''' Defines the REPORTEDEFLUJOCXC report with month, year and a breakdown flag, and attaches the
    ''' ReporteFlujo03_02 layout when saving is allowed.
    ''' </summary>
    Public Function GetOrCreateFlujoDeEfectivo() As Integer
        Dim Value As Integer = 0
        Dim RepDAL As New CLS_BasicCxCReportDAL()
        ' The SQL comes from the REPORTEDEFLUJOCXC resource rather than the DAL object created
        ' above. Changing this script means changing that resource.
        Dim ScriptString As String = My.Resources.REPORTEDEFLUJOCXC.ToString
        Dim RepBAL As New CLS_ReportBAL
        Dim InfoI As CLS_ReportInfo = RepBAL.GetReport("REPORTEDEFLUJOCXC")
        If InfoI Is Nothing OrElse InfoI.Id <= 0 Then
            InfoI = New CLS_ReportInfo
        End If
        With InfoI
            .Name = "REPORTEDEFLUJOCXC"
            .Description = "Reporte de flujo de efectivo"
            .ReportType = CLS_ReportInfo.eReportType.StoredProcedure
            .SQLStatement = ScriptString

            Dim Questions As New List(Of CLS_ReportQuestionInfo)
            Dim Pregunta As New CLS_ReportQuestionInfo
            Pregunta.FilterName = "@MES"
            Pregunta.FilterPrompt = "Mes"
            Pregunta.FieldType = "NUMERO"
            Pregunta.CompareOperator = "="
            Pregunta.HelpId = CLS__MesesBAL.GetHelp_Meses
            Pregunta.Obligatorio = True
            Questions.Add(Pregunta)

            Pregunta = New CLS_ReportQuestionInfo
            ' This report names its year parameter @ANIO, as the AgrupadaSAT reports do, while the
            ' balance and saldo reports use @YEAR.
            Pregunta.FilterName = "@ANIO"
            Pregunta.FilterPrompt = "Anio"
            Pregunta.FieldType = "NUMERO"
            Pregunta.CompareOperator = "="
            Pregunta.HelpId = CLS__AniosBAL.GetHelp_Anios
            Pregunta.Obligatorio = True
            Questions.Add(Pregunta)

            Pregunta = New CLS_ReportQuestionInfo
            ' @DESGLOSADO is required free text with no default or help list. The prompt asks for
            ' S or N, but nothing here checks the answer.
            Pregunta.FilterName = "@DESGLOSADO"
            Pregunta.FilterPrompt = "Desglosado S/N"
            Pregunta.FieldType = "TEXTO"
            Pregunta.CompareOperator = "="
            Pregunta.Obligatorio = True
            Questions.Add(Pregunta)

            If .ActualizarPorChk Then
                Value = RepBAL.Save(InfoI, Questions)
            End If
            ' An existing record returns its own Id. A new record whose Id is still 0 returns
            ' Save's result, or 0 if it was not saved.
            If .Id > 0 Then
                Value = .Id
            Else
                Value = Value
            End If
        End With

        ' The layout block runs only when ActualizarPorChk is set, so a definition that was not
        ' saved gets no attachment.
        If InfoI.ActualizarPorChk Then
            Dim ReportLayout As Byte() = My.Resources.ReporteFlujo03_02
            Dim DocBal As New CLS_FileAttach
            Dim DocInfo As CLS_FileAttachInfo = DocBal.GetFileAttach("dbCONF_REPORTES", Value, False)
            If DocInfo Is Nothing OrElse DocInfo.Id <= 0 Then
                DocInfo = New CLS_FileAttachInfo
                DocInfo.ProgramSec = "dbCONF_REPORTES"
                DocInfo.IdSec = Value
            End If

            DocInfo.AttachDate = System.DateTime.Now()
            DocInfo.FileName = "ReporteFlujo03_02.rpt"
            DocInfo.FileData = ReportLayout
            DocBal.Save(DocInfo)
        End If

        Return Value
    End Function
End Class


End Namespace
