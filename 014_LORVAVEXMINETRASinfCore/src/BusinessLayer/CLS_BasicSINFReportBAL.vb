' Registers the accounting reports in the report catalog and attaches their stored layouts.
' CreateBasicReports is the entry point: it runs two company and configuration steps on the DAL,
' then delegates most reports to the balance, account and journal-entry BAL classes, and builds
' the rest with this class's own methods. Each local method follows one pattern: look up a report
' by name, or start a new CLS_ReportInfo, set its SQL text and prompt list, save only when
' ActualizarPorChk is set, then upsert a report layout attachment keyed by the report id. SaveCube
' is separate and creates an OLAP cube record plus its layout only when no cube of that name
' exists.
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks

Namespace BusinessLayer
    ''' <summary>
    ''' The class has no fields, so nothing is shared between calls; every method creates its own
    ''' DAL and BAL objects and passes values between them only through the catalog and through
    ''' return values.
    ''' </summary>
    Public Class CLS_BasicSINFReportBAL


        ''' <summary>
        ''' Steps run in a fixed order. Later reports reuse ids or names that earlier steps
        ''' register, so reordering the calls changes which settings end up stored.
        ''' </summary>
        Public Sub CreateBasicReports()

            ' The DAL's company-data and general-configuration steps run before any report is
            ' registered here.
            Dim cls_cxcDalc = New CLS_BasicCxCReportDAL
            cls_cxcDalc.DatosDeEmpresa()
            cls_cxcDalc.ConfigGeneralCXC()

            ' One CLS_SaldoBAL instance serves the five balance reports below. Each call receives
            ' the report name plus the same four entity names, in the order account, department,
            ' balance, journal entry.
            Dim lclsSaldoBllc = New CLS_SaldoBAL


            lclsSaldoBllc.GetOrCreateBalanzaComprobacionReport("cxcBalanzaDeComprobacion",
                                                               "ECUENTACONTABLE",
                                                               "EDEPARTAMENTOCONTABLE",
                                                               "ESALDO",
                                                               "EPOLIZA")


            lclsSaldoBllc.GetOrCreateBalanzaComprobacionAnualReport("cxcBalanzaDeComprobacionAnual",
                                                                    "ECUENTACONTABLE",
                                                                    "EDEPARTAMENTOCONTABLE",
                                                                    "ESALDO",
                                                                    "EPOLIZA")


            lclsSaldoBllc.GetOrCreateEstadoResultadosReport("sinfEstadoDeResultados",
                                                            "ECUENTACONTABLE",
                                                            "EDEPARTAMENTOCONTABLE",
                                                            "ESALDO",
                                                            "EPOLIZA")


            lclsSaldoBllc.GetOrCreateEstadoResultadosPorDeptoReport("sinfEstadoDeResultadosXdepto",
                                                                    "ECUENTACONTABLE",
                                                                    "EDEPARTAMENTOCONTABLE",
                                                                    "ESALDO",
                                                                    "EPOLIZA")


            lclsSaldoBllc.GetOrCreateBalanceGeneralReport("sinfBalanceGeneral",
                                                          "ECUENTACONTABLE",
                                                          "EDEPARTAMENTOCONTABLE",
                                                          "ESALDO",
                                                          "EPOLIZA")


            ' These three SAT grouped balances are built in this class rather than through
            ' CLS_SaldoBAL. Each returns its report id, and the id is discarded here.
            BalanzaAgrupadaSAT()
            BalanzaAgrupadaSAT2()
            BalanzaAgrupadaSATSumarizadaNivelX()


            ' One CLS_CuentaContableBAL instance registers the six account auxiliaries. They are
            ' the monthly and annual versions, each in plain, by-department and
            ' by-department-and-level form.
            Dim lclsCuentaBllc = New CLS_CuentaContableBAL


            lclsCuentaBllc.GetOrCreateAuxiliarMensualReport("cxcAuxiliarDeCuentas",
                                                            "ECUENTACONTABLE",
                                                            "EDEPARTAMENTOCONTABLE",
                                                            "ESALDO",
                                                            "EPOLIZA")

            lclsCuentaBllc.GetOrCreateAuxiliarAnualReport("cxcAuxiliarDeCuentasAnual",
                                                          "ECUENTACONTABLE",
                                                          "EDEPARTAMENTOCONTABLE",
                                                          "ESALDO",
                                                          "EPOLIZA")

            lclsCuentaBllc.GetOrCreateAuxiliarMensualDeptoReport("cxcAuxiliarDeCuentasDepto",
                                                                 "ECUENTACONTABLE",
                                                                 "EDEPARTAMENTOCONTABLE",
                                                                 "ESALDO",
                                                                 "EPOLIZA")

            lclsCuentaBllc.GetOrCreateAuxiliarMensualDeptoNivelReport("cxcAuxiliarDeCuentasDeptoNivel",
                                                                      "ECUENTACONTABLE",
                                                                      "EDEPARTAMENTOCONTABLE",
                                                                      "ESALDO",
                                                                      "EPOLIZA")

            lclsCuentaBllc.GetOrCreateAuxiliarAnualDeptoReport("cxcAuxiliarDeCuentasAnioDepto",
                                                               "ECUENTACONTABLE",
                                                               "EDEPARTAMENTOCONTABLE",
                                                               "ESALDO",
                                                               "EPOLIZA")


            lclsCuentaBllc.GetOrCreateAuxiliarAnualDeptoNivelReport("cxcAuxiliarDeCuentasAnioDeptoNivel",
                                                                    "ECUENTACONTABLE",
                                                                    "EDEPARTAMENTOCONTABLE",
                                                                    "ESALDO",
                                                                    "EPOLIZA")

            ' This BAL gets the account entity name at construction, but the journal-entry reports
            ' below still pass their entity names per call.
            Dim lclsPolizasBllc = New CLS_PolizaBAL("ECUENTACONTABLE")

            ' The returned object is kept because its Id feeds the summarized report on the next
            ' call. That report therefore has to be registered after this one.
            Dim PolizasDiario = lclsPolizasBllc.GetOrCreatePolizasPorFechaReport("cxcPolizasxFecha",
                                                                                 "EPOLIZA", "ECUENTACONTABLE",
                                                                                 "EDEPARTAMENTOCONTABLE", "EPOLIZA",
                                                                                 "ECLAVEBUSQUEDA")

            ' The summarized journal-entry report is created from the by-date report's id rather
            ' than from entity names.
            lclsPolizasBllc.GetOrCreatePolizasPorFechaResumidoReport("cxcPolizasXFechaResumen",
                                                                     PolizasDiario.Id)


            lclsPolizasBllc.GetOrCreatePolizasPorFechaResumenDeptoReport("cxcPolizasXFechaResumenDepto",
                                                                         "EPOLIZA", "ECUENTACONTABLE",
                                                                         "EDEPARTAMENTOCONTABLE", "EPOLIZA",
                                                                         "ECLAVEBUSQUEDA")


            ' The journal-entries-with-UUID report is registered through a stored-procedure call
            ' built in this class.
            GetOrCreatePolizasXFechaConUUID()

            ' This call targets the same name, sinfBalanceGeneral, as the CLS_SaldoBAL call above.
            ' Because it runs later, its SQL text, prompts and layout are the last ones applied to
            ' that name when ActualizarPorChk lets it save.
            GetBalanceGeneral()

            ' The balance and cash-flow reports run last. Each one is independent of the others
            ' and returns an id that is ignored here.
            GetSaldosPrincipal()
            GetSaldosDiarios()
            GetSaldoAcumulado()
            GetOrCreateFlujoDeEfectivo()


        End Sub

        ''' <summary>
        ''' Builds the CUBOBALANZA cube over the trial balance report. The report id is found by
        ''' name, so cxcBalanzaDeComprobacion must already be registered, which CreateBasicReports
        ''' does.
        ''' </summary>
        Public Function BalanzaComprobacion_CuboDeDatos() As Integer

            Dim lclsReportBllc As New CLS_ReportBAL
            Try

                ' GetId resolves the report's numeric id from its catalog name.
                Dim repCxCBC As Integer = lclsReportBllc.GetId("cxcBalanzaDeComprobacion")


                ' The Integer id goes into SaveCube's String SourceId parameter through VB's
                ' implicit conversion. The last argument names the XML layout attachment.
                SaveCube("CUBOBALANZA", repCxCBC, "OlapCube20140904174338.xml")


            Catch ex As Exception
                ' Any failure is logged to the console and rethrown as a plain Exception whose
                ' message starts with this method's name. Callers see only that message text.
                Dim Message = String.Format("BalanzaComprobacion_CuboDeDatos: {0}", ex.Message)
                Console.WriteLine(Message)
                Throw New Exception(Message)
            End Try

        End Function

        ''' <summary>
        ''' Creates a cube record and its layout attachment only when no cube named CubeName exists.
        ''' An existing cube is left untouched, so the layout is not refreshed. The Try block does
        ''' not assign the function's result, so the return value is never set here.
        ''' </summary>
        Private Shared Function SaveCube(ByVal CubeName As String,
                                         ByVal SourceId As String,
                                         ByVal XMLLayoutName As String) As Integer
            Try


                ' The info object serves as a query by example: only Name is set before FindBy.
                Dim lclsMainBook = New CLS_OLAPCubeInfo
                lclsMainBook.Name = CubeName

                Dim lclsReportBllc = New CLS_OLAPCube

                ' FindBy returns the cubes matching the example. Both Nothing and an empty result
                ' count as "not found" on the next line.
                Dim lobjMainBook = lclsReportBllc.FindBy(lclsMainBook)

                ' The create-only branch. Running SaveCube again with the same name adds no
                ' duplicate cube and no second attachment.
                If (lobjMainBook Is Nothing OrElse lobjMainBook.Count <= 0) Then

                    ' ReportId holds the id Save assigns to the new cube. The attachment below is
                    ' keyed to it through IdSec.
                    Dim ReportId As Integer = 0

                    lclsMainBook = New CLS_OLAPCubeInfo
                    With lclsMainBook
                        .Name = CubeName
                        .Description = CubeName
                        ' The cube reads its data from the report whose id arrives in SourceId.
                        .ReportSourceId = SourceId
                        .AllowExportExcel = True
                        .AllowPrintPreview = False
                        ' Save runs inside the With block, and its result is copied back to .Id so
                        ' the info object carries the new key.
                        ReportId = lclsReportBllc.Save(lclsMainBook)

                        .Id = ReportId
                    End With


                    ' Attach ReportLayout
                    Dim OlapCubeLayout() As Byte = System.Text.Encoding.ASCII.GetBytes(My.Resources.OlapCube20140904174338)

                    Dim DocFileName = "My.Resources." & XMLLayoutName
                    Dim FileArray() As Byte = System.Text.Encoding.ASCII.GetBytes(DocFileName)

                    Dim lclsFileAttachBillc = New CLS_FileAttach

                    ' The attachment is filed under ProgramSec "OlapCubeLayout" with the cube id.
                    ' Its bytes are the embedded OlapCube layout resource, ASCII-encoded, which
                    ' turns any character outside 0–127 into '?'. XMLLayoutName is stored only as
                    ' the attachment's file name.
                    Dim lclsFileAttachInfo = New CLS_FileAttachInfo() With {
                        .ProgramSec = "OlapCubeLayout",
                        .IdSec = ReportId,
                        .AttachDate = Now(),
                        .FileName = XMLLayoutName,
                        .FileData = OlapCubeLayout
                    }

                    ' Saved after the cube, because IdSec must already hold the cube's id.
                    lclsFileAttachBillc.Save(lclsFileAttachInfo)

                End If

            Catch ex As Exception
                ' As in the caller, the message is prefixed with the class and method name before
                ' it is logged and rethrown.
                Dim Message = String.Format("CLS_BasicReportsBAL.SaveCube: {0}", ex.Message)
                Console.WriteLine(Message)
                Throw New Exception(Message)
            End Try

        End Function

        ''' <summary>
        ''' Registers or updates cxcBalanzaAgrupadaSAT with SQL text from the DAL and four prompts.
        ''' It returns the catalog id, or 0 when the report is new and was not saved.
        ''' </summary>
        Public Function BalanzaAgrupadaSAT() As Integer

            Dim r As Integer = 0
            Dim lclsCxCDalc = New CLS_BasicCxCReportDAL

            ' The SQL text comes from the DAL property, so changing the query means changing the
            ' DAL, not this method.
            Dim Query As String = lclsCxCDalc.BalanzaAgrupadaSAT

            Dim lclsReportBllc = New CLS_ReportBAL


            ' Looks the report up by name, so calling this again updates the existing catalog row
            ' instead of adding a second one.
            Dim lobjReportInfo = lclsReportBllc.GetReport("cxcBalanzaAgrupadaSAT")

            ' The empty Then branch keeps an existing report. Only a missing report or one with Id
            ' 0 is replaced by a fresh info object.
            If (Not lobjReportInfo Is Nothing AndAlso lobjReportInfo.Id > 0) Then
            Else
                lobjReportInfo = New CLS_ReportInfo()
            End If

            ' These properties are overwritten in memory whether the report is new or existing.
            ' They reach storage only if the save below runs.
            With lobjReportInfo
                .Name = "cxcBalanzaAgrupadaSAT"
                .Description = "Reporte Balanza AgrupadaSAT Contabilidad Electrónica"
                .ReportType = CLS_ReportInfo.eReportType.SQLStament
                .SQLStatement = Query
            End With


            'Parámetros

            Dim lobjParameterList = New List(Of CLS_ReportQuestionInfo)

            ' Month and year are required. Their defaults are read from the clock when this method
            ' runs; for example, a run in March 2024 stores 3 and 2024.
            Dim lobjParameterInfo01 = New CLS_ReportQuestionInfo With {
                .FilterName = "@MES",
                .FilterPrompt = "Mes de la Balanza",
                .FieldType = "NUMERO",
                .CompareOperator = "=",
                .HelpId = CLS__MesesBAL.GetHelp_Meses,
                .Obligatorio = True,
                .DefaultValue = Now.Month
            }

            lobjParameterList.Add(lobjParameterInfo01)


            Dim lobjParameterInfo02 = New CLS_ReportQuestionInfo With {
                .FilterName = "@ANIO",
                .FilterPrompt = "Año de la Balanza",
                .FieldType = "NUMERO",
                .CompareOperator = "=",
                .HelpId = CLS__AniosBAL.GetHelp_Anios,
                .Obligatorio = True,
                .DefaultValue = Now.Year
            }

            lobjParameterList.Add(lobjParameterInfo02)


            ' Account and department are optional filters, each with its own help list for picking
            ' values.
            Dim lobjParameterInfo03 = New CLS_ReportQuestionInfo With {
                .FilterName = "@CUENTACONTABLE",
                .FilterPrompt = "Cuenta Contable",
                .FieldType = "CLAVE",
                .CompareOperator = "=",
                .HelpId = CLS_CuentaContableBAL.GetHelp_Cuenta()
            }

            lobjParameterList.Add(lobjParameterInfo03)


            With New CLS_DepartamentoBAL

                Dim lobjParameterInfo07 = New CLS_ReportQuestionInfo With {
                    .FilterName = "@DEPTO",
                    .FilterPrompt = "Departamento",
                    .FieldType = "NUMERO",
                    .CompareOperator = "=",
                    .HelpId = .GetHelp_DepartamentoNivel8
                }

                lobjParameterList.Add(lobjParameterInfo07)
            End With

            ' Nothing is written unless ActualizarPorChk is set on the loaded or new info object.
            ' With the flag off, an existing report keeps its stored SQL and prompts.
            If (lobjReportInfo.ActualizarPorChk) Then
                r = lclsReportBllc.Save(lobjReportInfo, lobjParameterList)
            End If

            ' An existing report's Id wins over Save's result. If the report was found with Id 42,
            ' the method returns 42. If it is new and Save returns 57, then 57 is returned as long
            ' as Id is still 0. If it is new and unsaved, the method returns 0.
            If (lobjReportInfo.Id > 0) Then
                r = lobjReportInfo.Id
            Else
                r = r
            End If


            Return r

        End Function

        ''' <summary>
        ''' Same flow and prompts as BalanzaAgrupadaSAT, with its own name and DAL query, plus a
        ''' yes/no prompt for grouping collective accounts.
        ''' </summary>
        Public Function BalanzaAgrupadaSAT2() As Integer

            Dim r As Integer = 0
            Dim lclsCxCDalc = New CLS_BasicCxCReportDAL

            Dim Query As String = lclsCxCDalc.BalanzaAgrupadaSAT2

            Dim lclsReportBllc = New CLS_ReportBAL


            Dim lobjReportInfo = lclsReportBllc.GetReport("cxcBalanzaAgrupadaSAT2")

            If (Not lobjReportInfo Is Nothing AndAlso lobjReportInfo.Id > 0) Then
            Else
                lobjReportInfo = New CLS_ReportInfo()
            End If

            With lobjReportInfo
                .Name = "cxcBalanzaAgrupadaSAT2"
                .Description = "Reporte Balanza AgrupadaSAT Contabilidad Electrónica II"
                .ReportType = CLS_ReportInfo.eReportType.SQLStament
                .SQLStatement = Query
            End With


            'Parámetros

            Dim lobjParameterList = New List(Of CLS_ReportQuestionInfo)

            Dim lobjParameterInfo01 = New CLS_ReportQuestionInfo With {
                .FilterName = "@MES",
                .FilterPrompt = "Mes de la Balanza",
                .FieldType = "NUMERO",
                .CompareOperator = "=",
                .HelpId = CLS__MesesBAL.GetHelp_Meses,
                .Obligatorio = True,
                .DefaultValue = Now.Month
            }

            lobjParameterList.Add(lobjParameterInfo01)


            Dim lobjParameterInfo02 = New CLS_ReportQuestionInfo With {
                .FilterName = "@ANIO",
                .FilterPrompt = "Año de la Balanza",
                .FieldType = "NUMERO",
                .CompareOperator = "=",
                .HelpId = CLS__AniosBAL.GetHelp_Anios,
                .Obligatorio = True,
                .DefaultValue = Now.Year
            }

            lobjParameterList.Add(lobjParameterInfo02)


            Dim lobjParameterInfo03 = New CLS_ReportQuestionInfo With {
                .FilterName = "@CUENTACONTABLE",
                .FilterPrompt = "Cuenta Contable",
                .FieldType = "CLAVE",
                .CompareOperator = "=",
                .HelpId = CLS_CuentaContableBAL.GetHelp_Cuenta()
            }

            lobjParameterList.Add(lobjParameterInfo03)


            With New CLS_DepartamentoBAL

                Dim lobjParameterInfo07 = New CLS_ReportQuestionInfo With {
                    .FilterName = "@DEPTO",
                    .FilterPrompt = "Departamento",
                    .FieldType = "NUMERO",
                    .CompareOperator = "=",
                    .HelpId = .GetHelp_DepartamentoNivel8
                }

                lobjParameterList.Add(lobjParameterInfo07)


                ' A free-text flag with default "N". It is not required, so a run that leaves it
                ' untouched gets "N".
                Dim lobjParameterInfo08 = New CLS_ReportQuestionInfo With {
                    .FilterName = "@AGRUPAR_COLECTIVAS",
                    .FilterPrompt = "¿Agrupar Colectivas?",
                    .FieldType = "TEXTO",
                    .CompareOperator = "=",
                    .DefaultValue = "N"
                }

                lobjParameterList.Add(lobjParameterInfo08)

            End With

            If (lobjReportInfo.ActualizarPorChk) Then
                r = lclsReportBllc.Save(lobjReportInfo, lobjParameterList)
            End If

            If (lobjReportInfo.Id > 0) Then
                r = lobjReportInfo.Id
            Else
                r = r
            End If

            Return r

        End Function

        ''' <summary>
        ''' A SAT balance summarized to a chosen account level. It takes month, year and a level; it
        ''' has no account or department filter.
        ''' </summary>
        Public Function BalanzaAgrupadaSATSumarizadaNivelX() As Integer

            Dim r As Integer = 0
            Dim lclsCxCDalc = New CLS_BasicCxCReportDAL

            Dim Query As String = lclsCxCDalc.BalanzaAgrupadaSATSumarizadaNivelX

            Dim lclsReportBllc = New CLS_ReportBAL


            Dim lobjReportInfo = lclsReportBllc.GetReport("cxcBalanzaAgrupadaSATSumarizadaNivelX")

            If (Not lobjReportInfo Is Nothing AndAlso lobjReportInfo.Id > 0) Then
            Else
                lobjReportInfo = New CLS_ReportInfo()
            End If

            With lobjReportInfo
                .Name = "cxcBalanzaAgrupadaSATSumarizadaNivelX"
                .Description = "Reporte Balanza AgrupadaSAT Contabilidad Electrónica con Sumarización a un determinado nivel"
                .ReportType = CLS_ReportInfo.eReportType.SQLStament
                .SQLStatement = Query
            End With


            'Parámetros

            Dim lobjParameterList = New List(Of CLS_ReportQuestionInfo)

            Dim lobjParameterInfo01 = New CLS_ReportQuestionInfo With {
                .FilterName = "@MES",
                .FilterPrompt = "Mes de la Balanza",
                .FieldType = "NUMERO",
                .CompareOperator = "=",
                .HelpId = CLS__MesesBAL.GetHelp_Meses,
                .Obligatorio = True,
                .DefaultValue = Now.Month
            }

            lobjParameterList.Add(lobjParameterInfo01)


            Dim lobjParameterInfo02 = New CLS_ReportQuestionInfo With {
                .FilterName = "@ANIO",
                .FilterPrompt = "Año de la Balanza",
                .FieldType = "NUMERO",
                .CompareOperator = "=",
                .HelpId = CLS__AniosBAL.GetHelp_Anios,
                .Obligatorio = True,
                .DefaultValue = Now.Year
            }

            lobjParameterList.Add(lobjParameterInfo02)


            With New CLS_DepartamentoBAL

                ' The level prompt has no default and is not marked required.
                Dim lobjParameterInfo08 = New CLS_ReportQuestionInfo With {
                    .FilterName = "@NIVEL",
                    .FilterPrompt = "NivelDeSumarización",
                    .FieldType = "NUMERO",
                    .CompareOperator = "="
                }

                lobjParameterList.Add(lobjParameterInfo08)

            End With

            If (lobjReportInfo.ActualizarPorChk) Then
                r = lclsReportBllc.Save(lobjReportInfo, lobjParameterList)
            End If

            If (lobjReportInfo.Id > 0) Then
                r = lobjReportInfo.Id
            Else
                r = r
            End If

            Return r

        End Function

        ''' <summary>
        ''' Registers cxcPolizasxFechaConUUID as a call to a stored procedure and attaches the
        ''' cxcPolizasxFecha08_15CB layout. The return value follows the same id rule as the balance
        ''' methods.
        ''' </summary>
        Public Function GetOrCreatePolizasXFechaConUUID() As Integer

            Dim ReportId As Integer = 0
            Dim Name = "cxcPolizasxFechaConUUID"
            Dim Description = "Reporte de Pólizas x Fecha Con UUID"
            Dim lclsDalc = New CLS_BasicCxCReportDAL

            Dim Query = lclsDalc.GetPolizasXFechaConUUIDScript()

            ' Builds the statement text, which expands to "EXEC usp_RPT_CXCPOLIZASXFECHA03
            ' @INITIALDATE,@FINALDATE,@TIPOPOLIZA,@POLIZAXHOJA,@FOLINICIAL,@FOLFINAL,@NUMPOLIZA,@NUMPOLFIN".
            ' The arguments are positional, so their order must match the procedure's parameter
            ' order. Each placeholder has a matching FilterName in the prompt list below.
            Dim SPQuery = String.Format("EXEC {0} {1},{2},{3},{4},{5},{6},{7},{8}",
                                        "usp_RPT_CXCPOLIZASXFECHA03",
                                        "@INITIALDATE",
                                        "@FINALDATE",
                                        "@TIPOPOLIZA",
                                        "@POLIZAXHOJA",
                                        "@FOLINICIAL",
                                        "@FOLFINAL",
                                        "@NUMPOLIZA",
                                        "@NUMPOLFIN")


            Dim lclsReportBAL = New CLS_ReportBAL
            Dim lobjReportInfo = lclsReportBAL.GetReport("cxcPolizasxFechaConUUID")

            If (Not lobjReportInfo Is Nothing AndAlso lobjReportInfo.Id > 0) Then
            Else
                lobjReportInfo = New CLS_ReportInfo()
            End If

            ' The stored SQL for this report is the EXEC text built above.
            With lobjReportInfo
                .Name = Name
                .Description = Description
                .ReportType = CLS_ReportInfo.eReportType.SQLStament
                .SQLStatement = SPQuery
            End With

            'Parámetros
            Dim lobjParameterList = New List(Of CLS_ReportQuestionInfo)

            ' The start and end dates are the only required prompts. They use >= and <= so both
            ' ends of the range are included.
            Dim lobjFechaInicial As New CLS_ReportQuestionInfo
            With lobjFechaInicial
                .FilterName = "@INITIALDATE"
                .FilterPrompt = "Fecha Inicial"
                .FieldType = "FECHA"
                .CompareOperator = ">="
                .Obligatorio = True
            End With
            lobjParameterList.Add(lobjFechaInicial)

            Dim lobjFechaFinal As New CLS_ReportQuestionInfo
            With lobjFechaFinal
                .FilterName = "@FINALDATE"
                .FilterPrompt = "Fecha Final"
                .FieldType = "FECHA"
                .CompareOperator = "<="
                .Obligatorio = True
            End With
            lobjParameterList.Add(lobjFechaFinal)

            ' The entry type is optional and chosen from the search-key help list.
            Dim lobjTipoPoliza As New CLS_ReportQuestionInfo
            With lobjTipoPoliza
                .FilterName = "@TIPOPOLIZA"
                .FilterPrompt = "TipoDePóliza"
                .FieldType = "CLAVE"
                .CompareOperator = "="
                .HelpId = CLS_ClaveBusquedaBAL.GetHelp_ClaveBusqueda
                .Obligatorio = False
            End With
            lobjParameterList.Add(lobjTipoPoliza)


            ' The one-entry-per-page flag defaults to "N".
            Dim lobjPolizaXHoja As New CLS_ReportQuestionInfo
            With lobjPolizaXHoja
                '@POLIZAXHOJA

                .FilterName = "@POLIZAXHOJA"
                .FilterPrompt = "PólizaXhoja"
                .FieldType = "CLAVE"
                .CompareOperator = "="
                .DefaultValue = "N"
                .Obligatorio = False
            End With
            lobjParameterList.Add(lobjPolizaXHoja)




            ' One CLS_OtherHelps instance supplies the folio help for both the start and end folio
            ' prompts.
            Dim ohelps As CLS_OtherHelps = New CLS_OtherHelps
            Dim lobjFolioInicial As New CLS_ReportQuestionInfo
            With lobjFolioInicial

                ' The folio and entry-number ranges default to an empty string and are optional,
                ' so a run can leave them blank.
                .FilterName = "@FOLINICIAL"
                .FilterPrompt = "FolioInicial"
                .FieldType = "NUMERO"
                .CompareOperator = ">="
                .DefaultValue = ""
                .HelpId = ohelps.GetHelp_FoliosPolizas
                .Obligatorio = False
            End With
            lobjParameterList.Add(lobjFolioInicial)

            Dim lobjFolioFinal As New CLS_ReportQuestionInfo
            With lobjFolioFinal

                .FilterName = "@FOLFINAL"
                .FilterPrompt = "FolioFinal"
                .FieldType = "NUMERO"
                .CompareOperator = "<="
                .DefaultValue = ""
                .HelpId = ohelps.GetHelp_FoliosPolizas
                .Obligatorio = False
            End With
            lobjParameterList.Add(lobjFolioFinal)

            ' Entry number start and end use the same >= / <= pairing as the dates. They have no
            ' help list.
            Dim lobjNumPoliza As New CLS_ReportQuestionInfo
            With lobjNumPoliza

                .FilterName = "@NUMPOLIZA"
                .FilterPrompt = "NúmPóliza"
                .FieldType = "NUMERO"
                .CompareOperator = ">="
                .DefaultValue = ""
                .Obligatorio = False
            End With
            lobjParameterList.Add(lobjNumPoliza)


            Dim lobjNumPolizaFin As New CLS_ReportQuestionInfo
            With lobjNumPolizaFin

                .FilterName = "@NUMPOLFIN"
                .FilterPrompt = "NúmPóliza Fin"
                .FieldType = "NUMERO"
                .CompareOperator = "<="
                .DefaultValue = ""
                .Obligatorio = False
            End With
            lobjParameterList.Add(lobjNumPolizaFin)
            ' Same guarded save and id selection as in the balance methods.
            If (lobjReportInfo.ActualizarPorChk) Then
                ReportId = lclsReportBAL.Save(lobjReportInfo, lobjParameterList)
            End If

            If (lobjReportInfo.Id > 0) Then
                ReportId = lobjReportInfo.Id
            Else
                ReportId = ReportId
            End If


            ' The layout is attached only when the flag allowed the report to be saved, so
            ' ReportId is nonzero whenever a save returned or found one.
            If (lobjReportInfo.ActualizarPorChk) Then

                Dim layout = My.Resources.cxcPolizasxFecha08_15CB

                Dim lclsFileAttachBal = New CLS_FileAttach
                ' Attachments for reports are keyed by ProgramSec "dbCONF_REPORTES" and the report
                ' id. At most one is fetched here, and that one is updated in place.
                Dim oFileAttach = lclsFileAttachBal.GetFileAttach("dbCONF_REPORTES", ReportId, False)

                ' No attachment yet, or one with a non-positive Id, gets a new info object
                ' carrying only the two key fields. The fields below are then filled in for both
                ' cases.
                If (oFileAttach Is Nothing OrElse oFileAttach.Id <= 0) Then
                    oFileAttach = New CLS_FileAttachInfo() With {
                        .ProgramSec = "dbCONF_REPORTES",
                        .IdSec = ReportId
                    }

                End If

                ' Date, file name and bytes are replaced on every run, so the stored layout always
                ' matches the embedded resource.
                oFileAttach.AttachDate = Now()
                oFileAttach.FileName = "cxcPolizasxFecha08_15CB.rpt"
                oFileAttach.FileData = layout
                lclsFileAttachBal.Save(oFileAttach)

            End If

            Return ReportId

        End Function

        ''' <summary>
        ''' Registers sinfBalanceGeneral with SQL text from the DAL, five prompts and the
        ''' sinfBalanceGeneral06_3 layout. It shares its name with the CLS_SaldoBAL balance report,
        ''' so it loads and overwrites that catalog row.
        ''' </summary>
        Public Function GetBalanceGeneral() As Integer

            Dim ReportId As Integer = 0

            Dim lclsDalc = New CLS_BasicCxCReportDAL
            Dim Query = lclsDalc.GetBalanceGeneralScript()

            Dim lclsReportBllc = New CLS_ReportBAL
            Dim lobjReportInfo = lclsReportBllc.GetReport("sinfBalanceGeneral")

            If (Not lobjReportInfo Is Nothing AndAlso lobjReportInfo.Id > 0) Then
            Else
                lobjReportInfo = New CLS_ReportInfo()
            End If

            With lobjReportInfo
                .Name = "sinfBalanceGeneral"
                .Description = "Reporte del Balance General"
                .ReportType = CLS_ReportInfo.eReportType.SQLStament
                .SQLStatement = Query
            End With

            'Parámetros
            Dim lobjParameterList = New List(Of CLS_ReportQuestionInfo)
            'Mes
            Dim lobjMes As New CLS_ReportQuestionInfo
            ' Month and year are required but, unlike the SAT balances, have no default. This
            ' report names the year @YEAR, not @ANIO.
            With lobjMes
                .FilterName = "@MES"
                .FilterPrompt = "Mes"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .HelpId = CLS__MesesBAL.GetHelp_Meses
                .Obligatorio = True
            End With
            lobjParameterList.Add(lobjMes)
            'Año
            Dim lobjAnio As New CLS_ReportQuestionInfo
            With lobjAnio
                .FilterName = "@YEAR"
                .FilterPrompt = "Anio"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .HelpId = CLS__AniosBAL.GetHelp_Anios
                .Obligatorio = True
            End With
            lobjParameterList.Add(lobjAnio)

            'Cuenta
            Dim lobjCuenta As New CLS_ReportQuestionInfo
            ' The capital-account prompt is required. Its help list comes from the fully qualified
            ' DefaultBooks account BAL.
            With lobjCuenta
                .FilterName = "@CUENTA"
                .FilterPrompt = "Cuenta Capital"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .HelpId = LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL.GetHelp_CuentasCapitalNivel8()
                .Obligatorio = True
            End With
            lobjParameterList.Add(lobjCuenta)
            'Nivel
            Dim lobjNivel As New CLS_ReportQuestionInfo
            ' The summarization level defaults to 8 and is not required.
            With lobjNivel
                .FilterName = "@NIVEL"
                .FilterPrompt = "NivelDeSumarización"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .DefaultValue = 8
            End With
            lobjParameterList.Add(lobjNivel)

            Dim lclsDeptoBal As New CLS_DepartamentoBAL()
            'Departamento
            Dim lobjDepto As New CLS_ReportQuestionInfo
            ' The department defaults to "50", stored as a string even though the field type is
            ' NUMERO.
            With lobjDepto
                .FilterName = "@DEPTO"
                .FilterPrompt = "Departamento"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .DefaultValue = "50"
                .HelpId = lclsDeptoBal.GetHelp_DepartamentoNivel8()
            End With
            lobjParameterList.Add(lobjDepto)


            ' From here on, the save, id selection and layout upsert follow the same steps as the
            ' journal-entry report.
            If (lobjReportInfo.ActualizarPorChk) Then
                ReportId = lclsReportBllc.Save(lobjReportInfo, lobjParameterList)
            End If

            If (lobjReportInfo.Id > 0) Then
                ReportId = lobjReportInfo.Id
            Else
                ReportId = ReportId
            End If

            If (lobjReportInfo.ActualizarPorChk) Then

                ' The embedded sinfBalanceGeneral06_3 layout replaces whatever layout is attached
                ' to this report id.
                Dim layout = My.Resources.sinfBalanceGeneral06_3

                Dim lclsFileAttachBal = New CLS_FileAttach
                Dim oFileAttach = lclsFileAttachBal.GetFileAttach("dbCONF_REPORTES", ReportId, False)

                If (oFileAttach Is Nothing OrElse oFileAttach.Id <= 0) Then
                    oFileAttach = New CLS_FileAttachInfo() With {
                        .ProgramSec = "dbCONF_REPORTES",
                        .IdSec = ReportId
                    }

                End If

                oFileAttach.AttachDate = Now()
                oFileAttach.FileName = "sinfBalanceGeneral06_3.rpt"
                oFileAttach.FileData = layout
                lclsFileAttachBal.Save(oFileAttach)

            End If

            Return ReportId

        End Function

        ''' <summary>
        ''' Registers sinfSaldosQueryPrincipal with month and year prompts. Unlike its neighbours,
        ''' it attaches no layout, and its description is just its name.
        ''' </summary>
        Public Function GetSaldosPrincipal() As Integer
            Dim ReportId As Integer = 0

            Dim lclsDalc = New CLS_BasicCxCReportDAL
            ' The SQL text comes from the DAL's principal balances script.
            Dim Query = lclsDalc.GetSaldosQueryPrincipalScript()

            Dim lclsReportBllc = New CLS_ReportBAL
            Dim lobjReportInfo = lclsReportBllc.GetReport("sinfSaldosQueryPrincipal")

            If (Not lobjReportInfo Is Nothing AndAlso lobjReportInfo.Id > 0) Then
            Else
                lobjReportInfo = New CLS_ReportInfo()
            End If

            With lobjReportInfo
                .Name = "sinfSaldosQueryPrincipal"
                .Description = "sinfSaldosQueryPrincipal"
                .ReportType = CLS_ReportInfo.eReportType.SQLStament
                .SQLStatement = Query
            End With
            'Parámetros
            Dim lobjParameterList = New List(Of CLS_ReportQuestionInfo)

            'Mes
            Dim lobjMes As New CLS_ReportQuestionInfo
            ' Both prompts are required, have no default, and use @MES and @YEAR.
            With lobjMes
                .FilterName = "@MES"
                .FilterPrompt = "Mes"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .HelpId = CLS__MesesBAL.GetHelp_Meses
                .Obligatorio = True
            End With
            lobjParameterList.Add(lobjMes)
            'Año
            Dim lobjAnio As New CLS_ReportQuestionInfo
            With lobjAnio
                .FilterName = "@YEAR"
                .FilterPrompt = "Anio"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .HelpId = CLS__AniosBAL.GetHelp_Anios
                .Obligatorio = True
            End With
            lobjParameterList.Add(lobjAnio)


            ' Same guarded save and id rule; this is the last step before the id is returned.
            If (lobjReportInfo.ActualizarPorChk) Then
                ReportId = lclsReportBllc.Save(lobjReportInfo, lobjParameterList)
            End If

            If (lobjReportInfo.Id > 0) Then
                ReportId = lobjReportInfo.Id
            Else
                ReportId = ReportId
            End If

            Return ReportId

        End Function

        ''' <summary>
        ''' Registers sinfSaldosDiarios with month and year prompts and attaches the
        ''' sinfSaldosDiarios01 layout.
        ''' </summary>
        Public Function GetSaldosDiarios() As Integer

            Dim ReportId As Integer = 0

            Dim lclsDalc = New CLS_BasicCxCReportDAL
            Dim Query = lclsDalc.GetSaldosDiariosScript()

            Dim lclsReportBllc = New CLS_ReportBAL
            Dim lobjReportInfo = lclsReportBllc.GetReport("sinfSaldosDiarios")

            If (Not lobjReportInfo Is Nothing AndAlso lobjReportInfo.Id > 0) Then
            Else
                lobjReportInfo = New CLS_ReportInfo()
            End If

            With lobjReportInfo
                .Name = "sinfSaldosDiarios"
                .Description = "Reporte de Saldos Diarios"
                .ReportType = CLS_ReportInfo.eReportType.SQLStament
                .SQLStatement = Query
            End With
            'Parámetros
            Dim lobjParameterList = New List(Of CLS_ReportQuestionInfo)

            'Mes
            Dim lobjMes As New CLS_ReportQuestionInfo
            ' Month and year here also set EnvironmentVariable to 8 and 9; the other reports in
            ' this class leave it unset.
            With lobjMes
                .FilterName = "@MES"
                .FilterPrompt = "Mes"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .HelpId = CLS__MesesBAL.GetHelp_Meses
                .Obligatorio = True
                .EnvironmentVariable = 8
            End With
            lobjParameterList.Add(lobjMes)
            'Año
            Dim lobjAnio As New CLS_ReportQuestionInfo
            With lobjAnio
                .FilterName = "@YEAR"
                .FilterPrompt = "Anio"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .HelpId = CLS__AniosBAL.GetHelp_Anios
                .Obligatorio = True
                .EnvironmentVariable = 9
            End With
            lobjParameterList.Add(lobjAnio)


            ' The save and the layout upsert below are both gated on ActualizarPorChk, so with the
            ' flag off neither the SQL nor the layout changes.
            If (lobjReportInfo.ActualizarPorChk) Then
                ReportId = lclsReportBllc.Save(lobjReportInfo, lobjParameterList)

            End If

            If (lobjReportInfo.Id > 0) Then
                ReportId = lobjReportInfo.Id
            Else
                ReportId = ReportId
            End If

            If (lobjReportInfo.ActualizarPorChk) Then

                ' The daily balances layout comes from the embedded resource sinfSaldosDiarios01.
                Dim layout = My.Resources.sinfSaldosDiarios01

                Dim lclsFileAttachBal = New CLS_FileAttach
                Dim oFileAttach = lclsFileAttachBal.GetFileAttach("dbCONF_REPORTES", ReportId, False)

                If (oFileAttach Is Nothing OrElse oFileAttach.Id <= 0) Then
                    oFileAttach = New CLS_FileAttachInfo() With {
                        .ProgramSec = "dbCONF_REPORTES",
                        .IdSec = ReportId
                    }

                End If

                oFileAttach.AttachDate = Now()
                oFileAttach.FileName = "sinfSaldosDiarios01.rpt"
                oFileAttach.FileData = layout
                lclsFileAttachBal.Save(oFileAttach)

            End If

            Return ReportId

        End Function

        ''' <summary>
        ''' Registers sinfSaldoAcumulado with SQL from the DAL and the sinfSaldosAcumulados01
        ''' layout. The prompts match the daily balances report, including the EnvironmentVariable
        ''' values.
        ''' </summary>
        Public Function GetSaldoAcumulado() As Integer
            Dim ReportId As Integer = 0

            Dim lclsDalc = New CLS_BasicCxCReportDAL
            Dim Query = lclsDalc.GetSaldoAcumuladoScript()

            Dim lclsReportBllc = New CLS_ReportBAL
            Dim lobjReportInfo = lclsReportBllc.GetReport("sinfSaldoAcumulado")

            If (Not lobjReportInfo Is Nothing AndAlso lobjReportInfo.Id > 0) Then
            Else
                lobjReportInfo = New CLS_ReportInfo()
            End If

            With lobjReportInfo
                .Name = "sinfSaldoAcumulado"
                .Description = "Reporte de Saldos Acumulados"
                .ReportType = CLS_ReportInfo.eReportType.SQLStament
                .SQLStatement = Query
            End With
            'Parámetros
            Dim lobjParameterList = New List(Of CLS_ReportQuestionInfo)

            'Mes
            Dim lobjMes As New CLS_ReportQuestionInfo
            ' Required month, with EnvironmentVariable 8 as in the daily report.
            With lobjMes
                .FilterName = "@MES"
                .FilterPrompt = "Mes"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .HelpId = CLS__MesesBAL.GetHelp_Meses
                .Obligatorio = True
                .EnvironmentVariable = 8
            End With
            lobjParameterList.Add(lobjMes)
            'Año
            Dim lobjAnio As New CLS_ReportQuestionInfo
            With lobjAnio
                .FilterName = "@YEAR"
                .FilterPrompt = "Anio"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .HelpId = CLS__AniosBAL.GetHelp_Anios
                .Obligatorio = True
                .EnvironmentVariable = 9
            End With
            lobjParameterList.Add(lobjAnio)


            ' Guarded save, then the stored or saved id is chosen as in the other methods.
            If (lobjReportInfo.ActualizarPorChk) Then
                ReportId = lclsReportBllc.Save(lobjReportInfo, lobjParameterList)
            End If

            If (lobjReportInfo.Id > 0) Then
                ReportId = lobjReportInfo.Id
            Else
                ReportId = ReportId
            End If

            If (lobjReportInfo.ActualizarPorChk) Then

                ' The accumulated balances layout comes from the embedded resource
                ' sinfSaldosAcumulados01.
                Dim layout = My.Resources.sinfSaldosAcumulados01

                Dim lclsFileAttachBal = New CLS_FileAttach
                Dim oFileAttach = lclsFileAttachBal.GetFileAttach("dbCONF_REPORTES", ReportId, False)

                If (oFileAttach Is Nothing OrElse oFileAttach.Id <= 0) Then
                    oFileAttach = New CLS_FileAttachInfo() With {
                        .ProgramSec = "dbCONF_REPORTES",
                        .IdSec = ReportId
                    }

                End If

                oFileAttach.AttachDate = Now()
                oFileAttach.FileName = "sinfSaldosAcumulados01.rpt"
                oFileAttach.FileData = layout
                lclsFileAttachBal.Save(oFileAttach)

            End If


            Return ReportId

        End Function

        ''' <summary>
        ''' Registers REPORTEDEFLUJOCXC, the cash-flow report, with month, year and breakdown
        ''' prompts and the ReporteFlujo03_02 layout.
        ''' </summary>
        Public Function GetOrCreateFlujoDeEfectivo() As Integer
            Dim ReportId As Integer = 0

            Dim lclsDalc = New CLS_BasicCxCReportDAL
            ' Unlike the other methods, the SQL text comes from an embedded resource, not from the
            ' DAL. Changing the query means changing that resource.
            Dim Query = My.Resources.REPORTEDEFLUJOCXC.ToString

            Dim lclsReportBllc = New CLS_ReportBAL
            Dim lobjReportInfo = lclsReportBllc.GetReport("REPORTEDEFLUJOCXC")

            If (Not lobjReportInfo Is Nothing AndAlso lobjReportInfo.Id > 0) Then
            Else
                lobjReportInfo = New CLS_ReportInfo()
            End If

            With lobjReportInfo
                .Name = "REPORTEDEFLUJOCXC"
                .Description = "Reporte de flujo de efectivo"
                .ReportType = CLS_ReportInfo.eReportType.SQLStament
                .SQLStatement = Query
            End With
            'Parámetros
            Dim lobjParameterList = New List(Of CLS_ReportQuestionInfo)

            'Mes
            Dim lobjMes As New CLS_ReportQuestionInfo
            ' This report names the year @ANIO, like the SAT balances, and neither required prompt
            ' has a default.
            With lobjMes
                .FilterName = "@MES"
                .FilterPrompt = "Mes"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .HelpId = CLS__MesesBAL.GetHelp_Meses
                .Obligatorio = True
            End With
            lobjParameterList.Add(lobjMes)
            'Año
            Dim lobjAnio As New CLS_ReportQuestionInfo
            With lobjAnio
                .FilterName = "@ANIO"
                .FilterPrompt = "Anio"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .HelpId = CLS__AniosBAL.GetHelp_Anios
                .Obligatorio = True
            End With
            lobjParameterList.Add(lobjAnio)
            'desglosado
            Dim lobjDesglosado As New CLS_ReportQuestionInfo
            ' The breakdown flag is required free text with no default, so each run must supply
            ' it. The prompt asks for S or N.
            With lobjDesglosado
                .FilterName = "@DESGLOSADO"
                .FilterPrompt = "Desglosado S/N"
                .FieldType = "TEXTO"
                .CompareOperator = "="
                .Obligatorio = True
            End With
            lobjParameterList.Add(lobjDesglosado)


            ' Guarded save; without the flag, an existing cash-flow report keeps its stored SQL
            ' and prompts.
            If (lobjReportInfo.ActualizarPorChk) Then
                ReportId = lclsReportBllc.Save(lobjReportInfo, lobjParameterList)
            End If

            If (lobjReportInfo.Id > 0) Then
                ReportId = lobjReportInfo.Id
            Else
                ReportId = ReportId
            End If

            If (lobjReportInfo.ActualizarPorChk) Then

                ' The cash-flow layout comes from the embedded resource ReporteFlujo03_02 and is
                ' upserted under the report's id.
                Dim layout = My.Resources.ReporteFlujo03_02

                Dim lclsFileAttachBal = New CLS_FileAttach
                Dim oFileAttach = lclsFileAttachBal.GetFileAttach("dbCONF_REPORTES", ReportId, False)

                If (oFileAttach Is Nothing OrElse oFileAttach.Id <= 0) Then
                    oFileAttach = New CLS_FileAttachInfo() With {
                        .ProgramSec = "dbCONF_REPORTES",
                        .IdSec = ReportId
                    }

                End If

                oFileAttach.AttachDate = Now()
                oFileAttach.FileName = "ReporteFlujo03_02.rpt"
                oFileAttach.FileData = layout
                lclsFileAttachBal.Save(oFileAttach)

            End If


            ' Returns the existing id, the id from Save, or 0 for a new report that was not saved.
            Return ReportId

        End Function
    End Class
End Namespace
