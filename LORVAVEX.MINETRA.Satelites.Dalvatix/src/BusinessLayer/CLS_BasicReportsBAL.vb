' Registers a fixed set of invoice reports in the report catalog through CLS_ReportBAL, then
' builds five OLAP cubes over the active-invoices report, and also offers signature-cycle reports
' that callers create per cycle. Each report gets a name, a SQL statement, a list of filter
' questions and, for most basic reports, a .rpt template attached through CLS_FileAttach under
' ProgramSec "dbCONF_REPORTES" with the report id as IdSec. SQL comes from CLS_BasicReportsDAO
' scripts, from String.Format with a stored-procedure name, or from resource text whose
' placeholders are filled with table names from CLS_MAESTRA and the cycle id.
' CreateDalvatixReports fixes the order: the active-invoices report must be saved before the
' cubes, which take its id as their source. Cube layouts are XML files attached under ProgramSec
' "OlapCubeLayout" keyed by the cube id.
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Namespace BusinessLayer


    ''' <summary>
    ''' The creation methods are Shared and Private, so they run only through CreateDalvatixReports.
    ''' The cycle and verify methods are instance methods, so callers need an instance of this
    ''' class.
    ''' </summary>
    Public Class CLS_BasicReportsBAL


        ''' <summary>
        ''' Runs every basic report save in a fixed order and then creates the cubes. The first
        ''' exception stops all later steps. Reports and cubes saved before it remain saved, so the
        ''' method can be run again and will pick up the remaining steps.
        ''' </summary>
        Public Shared Sub CreateDalvatixReports()
            Try
                SaveInvoiceConsecutiveReport()
                SaveBasicReport()
                SaveBasicReportByClient()
                SaveBasicReportByClienteMayor()
                SaveBasicReportProdByClient()
                SaveBasicReportGetResultFile()
                SaveBasicReportGetImportResult()

                ' The cubes below must be created after this id exists. SaveBasicReportCFDsActvs
                ' returns the id of the active-invoices report, or 0 when it neither saved nor
                ' found one.
                Dim cubeSourceId As Integer = 0

                cubeSourceId = SaveBasicReportCFDsActvs()

                ' Each cube name is paired with its layout file name. The same pairs exist as
                ' constants in CubeName and CubeLayoutXmlFileName, but these calls use literals,
                ' so a rename has to be made in both places.
                SaveCube("FACTURAS X CLIENTE", cubeSourceId, "OlapCube_Fctrk_CFDxByClient_1.xml")
                SaveCube("FACTURAS X CLIENTE DETALLADO", cubeSourceId, "OlapCube_Fctrk_CFDxByClientDet_2.xml")
                SaveCube("FACTURAS X SERIE - CLIENTE", cubeSourceId, "OlapCube_Fctrk_CFDxBySerieClient_3.xml")
                SaveCube("FACTURAS X CLIENTE - MES", cubeSourceId, "OlapCube_Fctrk_CFDxByClientMonth_4.xml")
                SaveCube("FACTURAS X ANIO-MES", cubeSourceId, "OlapCube_Fctrk_CFDxByYearMonth_5.xml")

            Catch ex As Exception

                ' Only the message is carried into the new exception; the original exception type
                ' and stack are not kept. Messages from SaveCube arrive already prefixed. Example:
                ' "CLS_BasicReportsBAL.CreateDalvatixReports: CLS_BasicReportsBAL.SaveCube:
                ' <message>".
                Dim strError As String = String.Format("CLS_BasicReportsBAL.CreateDalvatixReports: {0}", ex.Message)
                Console.WriteLine(strError)
                Throw New Exception(strError)

            End Try
        End Sub

        ''' <summary>
        ''' Each constant is used both as the lookup key in GetReport and as the Name saved on the
        ''' report. This lets a later call find the report it created.
        ''' </summary>
        Public Const ReporteCicloFirmasRecibidas As String = "FirmasFacturasRecibidas"
        Public Const ReporteCicloFirmasGenerales As String = "FirmasFacturasGenerales"
        Public Const ReporteCicloFirmasFirmadas As String = "FirmasFacturasFirmadas"
        Public Const ReporteCicloFirmasPorFirmar As String = "FirmasFacturasPorFirmar"

        ''' <summary>
        ''' Serves as the report description and as the ShortDescription that
        ''' SaveInvoiceConsecutiveReport uses to find its menu option. Changing this text means the
        ''' existing menu entry is no longer found.
        ''' </summary>
        Public Shared ReadOnly REPORTNAME_INVOICE_CONSECUTIVE As String = "Consecutivo de facturas"

        ''' <summary>
        ''' Unlike the other basic reports, this one is deleted and saved again whenever its SQL
        ''' changes. Its menu option is then repointed to the new id, because a recreated report can
        ''' get a different id. Returns that id.
        ''' </summary>
        Private Shared Function SaveInvoiceConsecutiveReport() As Integer

            Dim intReportId As Integer = 0
            Dim bllReport As New CLS_ReportBAL
            ' The name passed here must equal the Name set below, or each run will treat the
            ' report as missing.
            Dim objReport As CLS_ReportInfo = bllReport.GetReport("ConsecutivodeFacturas")
            Dim blnNewRecord As Boolean

            ' The whole SQL script doubles as the version marker. Any edit to the script text
            ' counts as a new version of the report.
            Dim strVersion As String = DataLayer.CLS_BasicReportsDAO.GetBasicReportInvoicesConsecutiveScript()

            ' A missing report always goes the new-record path. intReportId stays 0 in that case.
            If objReport Is Nothing Then
                blnNewRecord = True
            Else
                ' An existing report counts as outdated when its SQLStatement text differs in
                ' any way from the current script, letter case included. That triggers the
                ' delete-and-recreate path below.
                blnNewRecord = (String.Compare(objReport.SQLStatement, strVersion) <> 0)
                intReportId = objReport.Id
            End If

            ' Traced cases: no report gives blnNewRecord True and a new object; an existing report
            ' with identical SQL keeps its object, so Save updates it in place; an existing report
            ' with different SQL gets a fresh object, which is then saved after the delete below.
            If intReportId <= 0 OrElse blnNewRecord Then
                objReport = New CLS_ReportInfo
            End If

            ' These fields are set on both paths. The stored name, description and SQL always
            ' match the current code after a save.
            With objReport
                .Name = "ConsecutivodeFacturas"
                .Description = REPORTNAME_INVOICE_CONSECUTIVE
                .ReportType = CLS_ReportInfo.eReportType.Normal
                .SQLStatement = strVersion
            End With


            'Creamos las preguntas de frente, se diferenciaran dependiendo si se tomaron de Lorvavex,
            '  se repondrán si ya existia el reporte en tal caso.
            Dim objReportQuestions As New List(Of CLS_ReportQuestionInfo)
            ' The two date questions form the report's range filter: @FECHAINICIAL is offered with
            ' >= and @FECHAFINAL with <=. They are rebuilt on every run and passed to Save along
            ' with the report.
            Dim obj As CLS_ReportQuestionInfo
            Dim obj1 As New CLS_ReportQuestionInfo

            With obj1
                .FilterName = "@FECHAINICIAL"
                .FilterPrompt = "Fecha Inicial"
                .FieldType = "FECHA"
                .CompareOperator = ">="
            End With
            objReportQuestions.Add(obj1)
            obj = New CLS_ReportQuestionInfo
            With obj
                .FilterName = "@FECHAFINAL"
                .FilterPrompt = "Fecha Final"
                .FieldType = "FECHA"
                .CompareOperator = "<="
            End With
            objReportQuestions.Add(obj)

            ' Delete receives the old report id. When no report existed before, that value is 0.
            If blnNewRecord Then
                bllReport.Delete(intReportId)

                Dim bllMNU As New Estuder.BusinessLayer.CLS_MENU_FILE
                Dim objMNU As New Estuder.EntityObjects.CLS_MenuOptionInfo
                objMNU.ItemType = Estuder.EntityObjects.CLS_MenuOptionInfo.eItemType.Reporte
                objMNU.ShortDescription = REPORTNAME_INVOICE_CONSECUTIVE 'Para ubicar el reporte que se está cambiando
                ' The menu option is located by item type Reporte plus a short description equal
                ' to REPORTNAME_INVOICE_CONSECUTIVE.
                Dim lstMNU As List(Of Estuder.EntityObjects.CLS_MenuOptionInfo) = bllMNU.FindBy(objMNU, False)

                ' The save happens only when ActualizarPorChk is True on the freshly created
                ' object. The returned id is what the menu option will point to.
                If objReport.ActualizarPorChk Then intReportId = bllReport.Save(objReport, objReportQuestions)

                ' Only the first matching menu option is updated. Its Parameters get the id as
                ' text, so report id 57 becomes "57".
                If lstMNU IsNot Nothing AndAlso lstMNU.Count > 0 Then
                    objMNU = lstMNU.First
                    objMNU.Parameters = intReportId.ToString
                    bllMNU.Save(objMNU)
                End If
            Else
                ' An unchanged report is still saved, so its questions are replaced with the list
                ' built above on every run.
                intReportId = bllReport.Save(objReport, objReportQuestions)
            End If
            ' A positive Id on the saved object takes precedence over the value Save returned.
            ' That id is used for the template attachment and the return value.
            If objReport.Id > 0 Then intReportId = objReport.Id

            ' The template is attached again on each run where ActualizarPorChk is True. IdSec
            ' ties the file to the report id found above.
            If objReport.ActualizarPorChk Then
                Dim bytResources() As Byte
                bytResources = My.Resources.Rpt_Fctrk_ConsecutivoFacturas05
                Dim bllFileAttach As New CLS_FileAttach
                Dim objFileAttach As New CLS_FileAttachInfo With {.ProgramSec = "dbCONF_REPORTES", _
                                                                  .IdSec = intReportId, _
                                                                  .AttachDate = Now(), _
                                                                  .FileName = "Rpt_Fctrk_ConsecutivoFacturas05.rpt", _
                                                                  .FileData = bytResources}
                bllFileAttach.Save(objFileAttach)
            End If
            Return intReportId
        End Function

        ''' <summary>
        ''' Unlike the invoice-consecutive report, this report is never deleted. An existing report
        ''' is reused and overwritten in place with the current script and questions. Returns the
        ''' report id, or 0 when nothing was saved and the object has no positive Id.
        ''' </summary>
        Private Shared Function SaveBasicReport() As Integer
            Dim intReportId As Integer = 0

            Dim strVersion As String = DataLayer.CLS_BasicReportsDAO.GetBasicReportScript()
            Dim bllReport As New CLS_ReportBAL
            Dim objReport As CLS_ReportInfo = bllReport.GetReport("GeneraTablaFactura")

            ' A report whose Id is 0 or negative is treated as missing and replaced by a new
            ' object.
            If objReport Is Nothing OrElse objReport.Id <= 0 Then
                objReport = New CLS_ReportInfo
            End If
            With objReport
                .Name = "GeneraTablaFactura"
                .Description = "Reporte principal de facturas generadas."
                .ReportType = CLS_ReportInfo.eReportType.Normal
                .SQLStatement = strVersion
            End With

            'Creamos las preguntas de frente, se diferenciaran dependiendo si se tomaron de Lorvavex,
            '  se repondrán si ya existia el reporte en tal caso.
            Dim objReportQuestions As New List(Of CLS_ReportQuestionInfo)
            Dim obj As CLS_ReportQuestionInfo
            Dim obj1 As New CLS_ReportQuestionInfo

            ' @PINITIALDATE and @PFINALDATE give the date range, offered with >= and <=. The same
            ' pair is used by the by-client, biggest-client and active-invoices reports.
            With obj1
                .FilterName = "@PINITIALDATE"
                .FilterPrompt = "Fecha Inicial"
                .FieldType = "FECHA"
                .CompareOperator = ">="
            End With
            objReportQuestions.Add(obj1)
            obj = New CLS_ReportQuestionInfo
            With obj
                .FilterName = "@PFINALDATE"
                .FilterPrompt = "Fecha Final"
                .FieldType = "FECHA"
                .CompareOperator = "<="
            End With
            objReportQuestions.Add(obj)

            ' Save runs only when ActualizarPorChk is True. Otherwise intReportId stays 0 unless
            ' the loaded report already carries a positive Id.
            If objReport.ActualizarPorChk Then intReportId = bllReport.Save(objReport, objReportQuestions)
            If objReport.Id > 0 Then 'Al insertar se asignará el Id
                intReportId = objReport.Id
            Else
                intReportId = intReportId
            End If

            ' The template upload is tied to the same ActualizarPorChk check as the save. With the
            ' check False, neither the report nor its file is written.
            If objReport.ActualizarPorChk Then
                Dim bytResources() As Byte
                bytResources = My.Resources.Rpt_Fctrk_CFDsListado
                Dim bllFileAttach As New CLS_FileAttach
                Dim objFileAttach As New CLS_FileAttachInfo With {.ProgramSec = "dbCONF_REPORTES", _
                                                                  .IdSec = intReportId, _
                                                                  .AttachDate = Now(), _
                                                                  .FileName = "Rpt_Fctrk_CFDsListado.rpt", _
                                                                  .FileData = bytResources}
                bllFileAttach.Save(objFileAttach)
            End If
            Return intReportId
        End Function

        ''' <summary>
        ''' Same reuse-and-overwrite flow as SaveBasicReport, with a third question that filters by
        ''' client RFC.
        ''' </summary>
        Private Shared Function SaveBasicReportByClient() As Integer
            Dim intReportId As Integer = 0

            Dim strVersion As String = DataLayer.CLS_BasicReportsDAO.GetBasicReportByClientScript()
            Dim bllReport As New CLS_ReportBAL
            Dim objReport As CLS_ReportInfo = bllReport.GetReport("GeneraTablaFacturaClientes")
            Dim obj1 As New CLS_ReportQuestionInfo

            If objReport Is Nothing OrElse objReport.Id <= 0 Then
                objReport = New CLS_ReportInfo
            End If
            With objReport
                .Name = "GeneraTablaFacturaClientes"
                .Description = "Reporte de facturas por cliente"
                .ReportType = CLS_ReportInfo.eReportType.Normal
                .SQLStatement = strVersion
            End With

            'Creamos las preguntas de frente, se diferenciaran dependiendo si se tomaron de Lorvavex,
            '  se repondrán si ya existia el reporte en tal caso.
            Dim objReportQuestions As New List(Of CLS_ReportQuestionInfo)
            Dim obj As CLS_ReportQuestionInfo

            With obj1
                .FilterName = "@PINITIALDATE"
                .FilterPrompt = "Fecha Inicial"
                .FieldType = "FECHA"
                .CompareOperator = ">="
            End With
            objReportQuestions.Add(obj1)
            obj = New CLS_ReportQuestionInfo
            With obj
                .FilterName = "@PFINALDATE"
                .FilterPrompt = "Fecha Final"
                .FieldType = "FECHA"
                .CompareOperator = "<="
            End With
            objReportQuestions.Add(obj)

            ' The RFC question is a text filter with operator "Igual a". Its HelpId is fetched
            ' from DefaultBooks.Client.GetOrCreateRFCHelp each time the question list is built.
            obj = New CLS_ReportQuestionInfo
            With obj
                .FilterName = "@PRFCCLIENTE"
                .FilterPrompt = "RFC del Cliente"
                .FieldType = "TEXTO"
                .CompareOperator = "Igual a"
                .HelpId = DefaultBooks.Client.GetOrCreateRFCHelp
            End With
            objReportQuestions.Add(obj)

            If objReport.ActualizarPorChk Then intReportId = bllReport.Save(objReport, objReportQuestions)
            If objReport.Id > 0 Then 'Al insertar se asignará el Id
                intReportId = objReport.Id
            Else
                intReportId = intReportId
            End If

            If objReport.ActualizarPorChk Then
                Dim bytResources() As Byte
                bytResources = My.Resources.Rpt_Fctrk_CFDsByClient
                Dim bllFileAttach As New CLS_FileAttach
                Dim objFileAttach As New CLS_FileAttachInfo With {.ProgramSec = "dbCONF_REPORTES", _
                                                                  .IdSec = intReportId, _
                                                                  .AttachDate = Now(), _
                                                                  .FileName = "Rpt_Fctrk_CFDsByClient.rpt", _
                                                                  .FileData = bytResources}
                bllFileAttach.Save(objFileAttach)
            End If
            Return intReportId
        End Function



        Private Shared Function SaveBasicReportProdByClient() As Integer
            Dim intReportId As Integer = 0

            Dim strVersion As String = DataLayer.CLS_BasicReportsDAO.GetBasicReportProdByClientScript()
            Dim bllReport As New CLS_ReportBAL
            Dim objReport As CLS_ReportInfo = bllReport.GetReport("GENERATABLAPRODUCTOXCLIENTES")
            Dim obj1 As New CLS_ReportQuestionInfo

            If objReport Is Nothing OrElse objReport.Id <= 0 Then
                objReport = New CLS_ReportInfo
            End If
            With objReport
                .Name = "GENERATABLAPRODUCTOXCLIENTES"
                .Description = "Reporte de productos por cliente"
                .ReportType = CLS_ReportInfo.eReportType.Normal
                .SQLStatement = strVersion
            End With


            'Creamos las preguntas de frente, se diferenciaran dependiendo si se tomaron de Lorvavex,
            '  se repondrán si ya existia el reporte en tal caso.
            Dim objReportQuestions As New List(Of CLS_ReportQuestionInfo)
            Dim obj As CLS_ReportQuestionInfo

            With obj1
                .FilterName = "@FECHA_I"
                .FilterPrompt = "Fecha Inicial"
                .FieldType = "FECHA"
                .CompareOperator = ">="
            End With
            objReportQuestions.Add(obj1)
            obj = New CLS_ReportQuestionInfo
            With obj
                .FilterName = "@FECHA_F"
                .FilterPrompt = "Fecha Final"
                .FieldType = "FECHA"
                .CompareOperator = "<="
            End With
            objReportQuestions.Add(obj)
            obj = New CLS_ReportQuestionInfo
            With obj
                .FilterName = "@RFC"
                .FilterPrompt = "RFC del Cliente"
                .FieldType = "TEXTO"
                .CompareOperator = "Igual a"
                .HelpId = DefaultBooks.Client.GetOrCreateRFCHelp
            End With
            objReportQuestions.Add(obj)

            If objReport.ActualizarPorChk Then intReportId = bllReport.Save(objReport, objReportQuestions)
            If objReport.Id > 0 Then 'Al insertar se asignará el Id
                intReportId = objReport.Id
            Else
                intReportId = intReportId
            End If

            If objReport.ActualizarPorChk Then
                Dim bytResources() As Byte
                bytResources = My.Resources.Rpt_Fctrk_ProdByClient
                Dim bllFileAttach As New CLS_FileAttach
                ' The attachment is stored as "Rpt_Fctrk_ProdByClient_01.rpt", while its bytes
                ' come from the resource Rpt_Fctrk_ProdByClient. The stored file name is this
                ' literal, not the resource name.
                Dim objFileAttach As New CLS_FileAttachInfo With {.ProgramSec = "dbCONF_REPORTES", _
                                                                  .IdSec = intReportId, _
                                                                  .AttachDate = Now(), _
                                                                  .FileName = "Rpt_Fctrk_ProdByClient_01.rpt", _
                                                                  .FileData = bytResources}
                bllFileAttach.Save(objFileAttach)
            End If
            Return intReportId
        End Function

        ''' <summary>
        ''' Same reuse-and-overwrite flow with only the date-range questions. Its template comes
        ''' from the Rpt_Fctrk_CFDsByClientMayor resource.
        ''' </summary>
        Private Shared Function SaveBasicReportByClienteMayor() As Integer
            Dim intReportId As Integer = 0

            Dim strVersion As String = DataLayer.CLS_BasicReportsDAO.GetBasicReportByClienteMayorScript()
            Dim bllReport As New CLS_ReportBAL
            Dim objReport As CLS_ReportInfo = bllReport.GetReport("GeneraTablaFacturaClientesMayor")

            If objReport Is Nothing OrElse objReport.Id <= 0 Then
                objReport = New CLS_ReportInfo
            End If
            With objReport
                .Name = "GeneraTablaFacturaClientesMayor"
                .Description = "Reporte de facturación de los clientes que más facturarón."
                .ReportType = CLS_ReportInfo.eReportType.Normal
                .SQLStatement = strVersion
            End With

            'Creamos las preguntas de frente, se diferenciaran dependiendo si se tomaron de Lorvavex,
            '  se repondrán si ya existia el reporte en tal caso.
            Dim objReportQuestions As New List(Of CLS_ReportQuestionInfo)
            Dim obj1 As New CLS_ReportQuestionInfo
            Dim obj As CLS_ReportQuestionInfo

            With obj1
                .FilterName = "@PINITIALDATE"
                .FilterPrompt = "Fecha Inicial"
                .FieldType = "FECHA"
                .CompareOperator = ">="
            End With
            objReportQuestions.Add(obj1)
            obj = New CLS_ReportQuestionInfo
            With obj
                .FilterName = "@PFINALDATE"
                .FilterPrompt = "Fecha Final"
                .FieldType = "FECHA"
                .CompareOperator = "<="
            End With
            objReportQuestions.Add(obj)

            If objReport.ActualizarPorChk Then intReportId = bllReport.Save(objReport, objReportQuestions)
            If objReport.Id > 0 Then 'Al insertar se asignará el Id
                intReportId = objReport.Id
            Else
                intReportId = intReportId
            End If

            If objReport.ActualizarPorChk Then
                Dim bytResources() As Byte
                bytResources = My.Resources.Rpt_Fctrk_CFDsByClientMayor
                Dim bllFileAttach As New CLS_FileAttach
                Dim objFileAttach As New CLS_FileAttachInfo With {.ProgramSec = "dbCONF_REPORTES", _
                                                                  .IdSec = intReportId, _
                                                                  .AttachDate = Now(), _
                                                                  .FileName = "Rpt_Fctrk_CFDsByClientMayor.rpt", _
                                                                  .FileData = bytResources}
                bllFileAttach.Save(objFileAttach)
            End If
            Return intReportId
        End Function


        ''' <summary>
        ''' This report gets no template attachment. Its id is returned because
        ''' CreateDalvatixReports uses it as the report source of every basic cube.
        ''' </summary>
        Private Shared Function SaveBasicReportCFDsActvs() As Integer
            Dim intReportId As Integer = 0

            Dim strVersion As String = DataLayer.CLS_BasicReportsDAO.GetBasicReportCFDsActvs()
            Dim bllReport As New CLS_ReportBAL
            ' Looked up and saved under the name "GetTodasFacturasStatusActivas". Every cube
            ' created by SaveCube refers to this report's id.
            Dim objReport As CLS_ReportInfo = bllReport.GetReport("GetTodasFacturasStatusActivas")

            If objReport Is Nothing OrElse objReport.Id <= 0 Then
                objReport = New CLS_ReportInfo
            End If
            With objReport
                .Name = "GetTodasFacturasStatusActivas"
                .Description = "Reporte de las facturas activas."
                .ReportType = CLS_ReportInfo.eReportType.Normal
                .SQLStatement = strVersion
            End With

            'Creamos las preguntas de frente, se diferenciaran dependiendo si se tomaron de Lorvavex,
            '  se repondrán si ya existia el reporte en tal caso.
            Dim objReportQuestions As New List(Of CLS_ReportQuestionInfo)
            Dim obj As CLS_ReportQuestionInfo
            Dim obj1 As New CLS_ReportQuestionInfo

            With obj1
                .FilterName = "@PINITIALDATE"
                .FilterPrompt = "Fecha Inicial"
                .FieldType = "FECHA"
                .CompareOperator = ">="
            End With
            objReportQuestions.Add(obj1)

            obj = New CLS_ReportQuestionInfo
            With obj
                .FilterName = "@PFINALDATE"
                .FilterPrompt = "Fecha Final"
                .FieldType = "FECHA"
                .CompareOperator = "<="
            End With
            objReportQuestions.Add(obj)

            ' When ActualizarPorChk is False and the report is new, nothing is saved and the
            ' method returns 0. In that case SaveCube receives "0" as the source id.
            If objReport.ActualizarPorChk Then intReportId = bllReport.Save(objReport, objReportQuestions)
            If objReport.Id > 0 Then 'Al insertar se asignará el Id
                intReportId = objReport.Id
            Else
                intReportId = intReportId
            End If

            Return intReportId
        End Function

        ''' <summary>
        ''' Creates a cube only when none with this name exists. An existing cube keeps its layout
        ''' and source id, even when SourceId differs. SourceId is declared as text, so the Integer
        ''' passed by CreateDalvatixReports is converted on the call.
        ''' </summary>
        Private Shared Function SaveCube(CubeName As String, SourceId As String, XMLLayoutName As String) As Integer
            Try

                Dim blnNewRecord As Boolean
                Dim objCube As New InternalBooks.CLS_OLAPCubeInfo()

                objCube.Name = CubeName

                Dim bllCube As New InternalBooks.CLS_OLAPCube()
                ' The search object has only Name set, so any cube with that name counts as
                ' existing, whatever its source or layout.
                Dim lstOLAPCube As List(Of InternalBooks.CLS_OLAPCubeInfo) = bllCube.FindBy(objCube)

                If lstOLAPCube IsNot Nothing AndAlso lstOLAPCube.Count > 0 Then
                    'Por el momento no actualizamos el layout pues es tedoso
                Else
                    ' blnNewRecord starts as False. Only an empty or Nothing search result
                    ' switches it to True.
                    blnNewRecord = True
                End If


                If blnNewRecord Then
                    Dim intCubeId As Integer = 0

                    objCube = New InternalBooks.CLS_OLAPCubeInfo()

                    With objCube
                        .Name = CubeName
                        .Description = CubeName
                        .ReportSourceId = SourceId
                        .AllowExportExcel = True
                        .AllowPrintPreview = True

                        ' The id from Save is written back onto the object. The layout attachment
                        ' below is keyed by this id, so a failed save makes the attachment point
                        ' to that returned value.
                        intCubeId = bllCube.Save(objCube)
                        .Id = intCubeId
                    End With

                    'Las vistas basicas para los cubos no se exportaran

                    Dim bytContent As Byte() = DataLayer.CLS_ReflectionDAO.LoadEmbeddedFileResource(XMLLayoutName)
                    Dim bllFileAttach As New CLS_FileAttach
                    ' ProgramSec "OlapCubeLayout" separates cube layouts from report templates,
                    ' which use "dbCONF_REPORTES". IdSec holds the cube id.
                    Dim objFileAttach As New CLS_FileAttachInfo With {.ProgramSec = "OlapCubeLayout", _
                                                                      .IdSec = intCubeId, _
                                                                      .AttachDate = Now(), _
                                                                      .FileName = XMLLayoutName, _
                                                                      .FileData = bytContent}
                    bllFileAttach.Save(objFileAttach)
                End If

            Catch ex As Exception
                Dim strError As String

                strError = String.Format("CLS_BasicReportsBAL.SaveCube: {0}", ex.Message)
                ' The error is written to the console only, then thrown again with a SaveCube
                ' prefix for CreateDalvatixReports to wrap.
                Console.WriteLine(strError)
                Throw New Exception(strError)

            End Try
        End Function

        ''' <summary>
        ''' Names of the five basic cubes. They are the same strings CreateDalvatixReports passes to
        ''' SaveCube, and SaveCube matches existing cubes by this name.
        ''' </summary>
        Public Class CubeName
            Public Const InvoicesByClient As String = "FACTURAS X CLIENTE"
            Public Const InvoicesByClientDetail As String = "FACTURAS X CLIENTE DETALLADO"
            Public Const InvoicesBySeriesClient As String = "FACTURAS X SERIE - CLIENTE"
            Public Const InvoicesByClientMonth As String = "FACTURAS X CLIENTE - MES"
            Public Const InvoicesByYearMonth As String = "FACTURAS X ANIO-MES"
        End Class

        ''' <summary>
        ''' Embedded layout file names for the five basic cubes. Each is in the same order as its
        ''' cube in CubeName.
        ''' </summary>
        Public Class CubeLayoutXmlFileName
            Public Const InvoicesByClient As String = "OlapCube_Fctrk_CFDxByClient_1.xml"
            Public Const InvoicesByClientDetail As String = "OlapCube_Fctrk_CFDxByClientDet_2.xml"
            Public Const InvoicesBySeriesClient As String = "OlapCube_Fctrk_CFDxBySerieClient_3.xml"
            Public Const InvoicesByClientMonth As String = "OlapCube_Fctrk_CFDxByClientMonth_4.xml"
            Public Const InvoicesByYearMonth As String = "OlapCube_Fctrk_CFDxByYearMonth_5.xml"
        End Class


        'SECCION PARA REPORTES DE CICLOS
        Public Function ReporteBaseFirmasDeFacturasRecibidas(IdCiclo As Integer) As Integer
            Dim By_ref_id_report As Integer = 0
            Dim bllMaestra As New CLS_MAESTRA
            ' Each GetHeaderTableName call maps a logical table key to the physical table name.
            ' That name replaces the matching # placeholder below; for example,
            ' "#ComprobantesRecibidos" becomes whatever name is returned for "eFact_ReceivedCFD".
            Dim strComprobantesrecibidos As String = bllMaestra.GetHeaderTableName("eFact_ReceivedCFD")
            Dim strFirmasDelDocumento As String = bllMaestra.GetHeaderTableName("iFirmaDelDocumento")
            Dim strTiposOperacion As String = bllMaestra.GetHeaderTableName("eFact_OperType")
            Dim strGruposFirmantes As String = bllMaestra.GetHeaderTableName("iGruposFirmantes")

            ' Despite its name, bytResources holds the SQL text as a String, which is edited step
            ' by step with Replace.
            Dim bytResources As String = My.Resources.FirmasDeFacturasRecibidas
            bytResources = bytResources.Replace("#ComprobantesRecibidos", strComprobantesrecibidos)
            bytResources = bytResources.Replace("#FirmasDelDocumento", strFirmasDelDocumento)
            bytResources = bytResources.Replace("#TiposDeOperacion", strTiposOperacion)
            bytResources = bytResources.Replace("#GruposFirmantes", strGruposFirmantes)
            ' The cycle id is written into the SQL text, so the stored report is saved again when
            ' it was made for another IdCiclo. String.Replace is case-sensitive: only the exact
            ' spelling "@IdCiclo" is replaced. Example: IdCiclo 12 turns "@IdCiclo" into "12".
            bytResources = bytResources.Replace("@IdCiclo", IdCiclo)

            Dim bllReport As New CLS_ReportBAL
            Dim objReport As CLS_ReportInfo = bllReport.GetReport(ReporteCicloFirmasRecibidas)
            ' Cycle reports are created when missing and saved again, under the same Id, when
            ' their SQL differs (a changed resource SQL, renamed tables or a different IdCiclo).
            ' Otherwise the existing report is returned as is.
            If objReport Is Nothing OrElse objReport.Id <= 0 OrElse objReport.SQLStatement <> bytResources Then
                ' An existing report object is reused, so when the SQL changed Save writes over
                ' the same record instead of adding a second one with this name.
                If objReport Is Nothing Then objReport = New CLS_ReportInfo
                With objReport
                    .Name = ReporteCicloFirmasRecibidas
                    .Description = "Reporte básico de firmas de las facturas recibidas."
                    .ReportType = CLS_ReportInfo.eReportType.Normal
                    .SQLStatement = bytResources
                End With

                Dim objReportQuestions As New List(Of CLS_ReportQuestionInfo)
                Dim obj As New CLS_ReportQuestionInfo
                Dim obj1 As CLS_ReportQuestionInfo
                ' @ANIO and @MES are numeric equality filters for year and month. Every cycle
                ' report offers this same pair.
                With obj
                    .FilterName = "@ANIO"
                    .FilterPrompt = "Año"
                    .FieldType = "NUMERO"
                    .CompareOperator = "="
                End With
                objReportQuestions.Add(obj)
                obj1 = New CLS_ReportQuestionInfo
                With obj1
                    .FilterName = "@MES"
                    .FilterPrompt = "Numero Mes"
                    .FieldType = "NUMERO"
                    .CompareOperator = "="
                End With
                objReportQuestions.Add(obj1)

                ' Questions are built and saved only together with a new or changed report. An
                ' unchanged report keeps whatever questions it already has.
                By_ref_id_report = bllReport.Save(objReport, objReportQuestions)

                If objReport.Id > 0 Then 'El Id viene de la conexión (Autoincrement)
                    By_ref_id_report = objReport.Id
                Else
                    By_ref_id_report = By_ref_id_report
                End If
            Else
                ' No save happens on this path. The stored report and its questions are returned
                ' as they are.
                By_ref_id_report = objReport.Id
            End If

            Return By_ref_id_report
        End Function

        Public Function ReporteBaseFirmasDeFacturasRecibidasGenerales(IdCiclo As Integer) As Integer
            Dim By_ref_id_report As Integer = 0
            Dim bllMaestra As New CLS_MAESTRA
            Dim strComprobantesrecibidos As String = bllMaestra.GetHeaderTableName("eFact_ReceivedCFD")
            Dim strFirmasDelDocumento As String = bllMaestra.GetHeaderTableName("iFirmaDelDocumento")
            Dim strGruposFirmantes As String = bllMaestra.GetHeaderTableName("iGruposFirmantes")

            Dim bytResources As String = My.Resources.FirmasDeFacturasGenerales
            bytResources = bytResources.Replace("#ComprobantesRecibidos", strComprobantesrecibidos)
            bytResources = bytResources.Replace("#FirmasDelDocumento", strFirmasDelDocumento)
            bytResources = bytResources.Replace("#GruposFirmantes", strGruposFirmantes)
            ' IdCiclo is converted to text for Replace; for example, cycle 7 turns every exact
            ' "@CICLO" into "7". Because only one report exists under this name, alternating
            ' between cycles saves the report again on each switch.
            bytResources = bytResources.Replace("@CICLO", IdCiclo)

            Dim bllReport As New CLS_ReportBAL
            Dim objReport As CLS_ReportInfo = bllReport.GetReport(ReporteCicloFirmasGenerales)
            If objReport Is Nothing OrElse objReport.Id <= 0 OrElse objReport.SQLStatement <> bytResources Then
                If objReport Is Nothing Then objReport = New CLS_ReportInfo
                With objReport
                    .Name = ReporteCicloFirmasGenerales
                    .Description = "Reporte básico CFD general de firmas."
                    .ReportType = CLS_ReportInfo.eReportType.Normal
                    .SQLStatement = bytResources
                End With

                Dim objReportQuestions As New List(Of CLS_ReportQuestionInfo)
                Dim obj As New CLS_ReportQuestionInfo
                Dim obj1 As CLS_ReportQuestionInfo
                With obj
                    .FilterName = "@ANIO"
                    .FilterPrompt = "Año"
                    .FieldType = "NUMERO"
                    .CompareOperator = "="
                End With
                objReportQuestions.Add(obj)
                obj1 = New CLS_ReportQuestionInfo
                With obj1
                    .FilterName = "@MES"
                    .FilterPrompt = "Numero Mes"
                    .FieldType = "NUMERO"
                    .CompareOperator = "="
                End With
                objReportQuestions.Add(obj1)


                By_ref_id_report = bllReport.Save(objReport, objReportQuestions)

                If objReport.Id > 0 Then 'El Id viene de la conexión (Autoincrement)
                    By_ref_id_report = objReport.Id
                Else
                    By_ref_id_report = By_ref_id_report
                End If
            Else
                By_ref_id_report = objReport.Id
            End If

            Return By_ref_id_report
        End Function


        ''' <summary>
        ''' Signed-signatures variant. Besides the shared table placeholders, it fills
        ''' "#UsuariosFirmantes" and adds an initials question.
        ''' </summary>
        Public Function ReporteBaseFirmasDeFacturasRecibidasFirmadas(IdCiclo As Integer) As Integer
            Dim By_ref_id_report As Integer = 0
            Dim bllMaestra As New CLS_MAESTRA
            Dim strComprobantesrecibidos As String = bllMaestra.GetHeaderTableName("eFact_ReceivedCFD")
            Dim strFirmasDelDocumento As String = bllMaestra.GetHeaderTableName("iFirmaDelDocumento")
            Dim strGruposFirmantes As String = bllMaestra.GetHeaderTableName("iGruposFirmantes")
            Dim strUsuariosFirmantes As String = bllMaestra.GetHeaderTableName("iUsuariosFirmantes")

            Dim bytResources As String = My.Resources.FirmasDeFacturasFirmadas
            bytResources = bytResources.Replace("#ComprobantesRecibidos", strComprobantesrecibidos)
            bytResources = bytResources.Replace("#FirmasDelDocumento", strFirmasDelDocumento)
            bytResources = bytResources.Replace("#UsuariosFirmantes", strUsuariosFirmantes)
            bytResources = bytResources.Replace("@CICLO", IdCiclo)

            Dim bllReport As New CLS_ReportBAL
            Dim objReport As CLS_ReportInfo = bllReport.GetReport(ReporteCicloFirmasFirmadas)
            If objReport Is Nothing OrElse objReport.Id <= 0 OrElse objReport.SQLStatement <> bytResources Then
                If objReport Is Nothing Then objReport = New CLS_ReportInfo
                With objReport
                    .Name = ReporteCicloFirmasFirmadas
                    .Description = "Reporte básico CFD de firmas realizadas."
                    .ReportType = CLS_ReportInfo.eReportType.Normal
                    .SQLStatement = bytResources
                End With

                Dim objReportQuestions As New List(Of CLS_ReportQuestionInfo)
                Dim obj As New CLS_ReportQuestionInfo
                Dim obj1 As CLS_ReportQuestionInfo
                Dim obj2 As CLS_ReportQuestionInfo
                With obj
                    .FilterName = "@ANIO"
                    .FilterPrompt = "Año"
                    .FieldType = "NUMERO"
                    .CompareOperator = "="
                End With
                objReportQuestions.Add(obj)
                obj1 = New CLS_ReportQuestionInfo
                With obj1
                    .FilterName = "@MES"
                    .FilterPrompt = "Numero Mes"
                    .FieldType = "NUMERO"
                    .CompareOperator = "="
                End With
                objReportQuestions.Add(obj1)
                obj2 = New CLS_ReportQuestionInfo
                With obj2
                    ' @INICIALES takes its value from the LoginId environment variable and is
                    ' marked read-only (SoloLectura). The report is therefore filtered by the
                    ' logged-in user rather than by typed input.
                    .FilterName = "@INICIALES"
                    .FilterPrompt = "Iniciales"
                    .FieldType = "TEXTO"
                    .CompareOperator = "="
                    .EnvironmentVariable = CLS_ReportQuestionInfo.eEnvironmentVariable.LoginId
                    .SoloLectura = True
                End With
                objReportQuestions.Add(obj2)

                By_ref_id_report = bllReport.Save(objReport, objReportQuestions)

                If objReport.Id > 0 Then 'El Id viene de la conexión (Autoincrement)
                    By_ref_id_report = objReport.Id
                Else
                    By_ref_id_report = By_ref_id_report
                End If
            Else
                By_ref_id_report = objReport.Id
            End If

            Return By_ref_id_report
        End Function

        ''' <summary>
        ''' Pending-signatures variant. It is the only cycle report that also substitutes a cycles
        ''' table, under "#Ciclos", and it upper-cases its SQL before inserting the cycle id.
        ''' </summary>
        Public Function ReporteBaseFirmasDeFacturasRecibidasPorRealizar(IdCiclo As Integer) As Integer
            Dim By_ref_id_report As Integer = 0
            Dim bllMaestra As New CLS_MAESTRA
            Dim strComprobantesrecibidos As String = bllMaestra.GetHeaderTableName("eFact_ReceivedCFD")
            Dim strFirmasDelDocumento As String = bllMaestra.GetHeaderTableName("iFirmaDelDocumento")
            Dim strGruposFirmantes As String = bllMaestra.GetHeaderTableName("iGruposFirmantes")
            Dim strUsuariosFirmantes As String = bllMaestra.GetHeaderTableName("iUsuariosFirmantes")
            Dim strCiclos As String = bllMaestra.GetHeaderTableName("iCicloDeFirmas")

            Dim bytResources As String = My.Resources.FirmasDeFacturasPorFirmar
            bytResources = bytResources.Replace("#ComprobantesRecibidos", strComprobantesrecibidos)
            bytResources = bytResources.Replace("#FirmasDelDocumento", strFirmasDelDocumento)
            bytResources = bytResources.Replace("#GruposFirmantes", strGruposFirmantes)
            bytResources = bytResources.Replace("#UsuariosFirmantes", strUsuariosFirmantes)
            bytResources = bytResources.Replace("#Ciclos", strCiclos)
            ' ToUpper runs on the whole text, including the table names already substituted, so
            ' the saved SQL is entirely upper case. A lower-case "@ciclo" in the resource is also
            ' replaced here, which does not happen in the other cycle methods.
            bytResources = bytResources.ToUpper.Replace("@CICLO", IdCiclo)

            Dim bllReport As New CLS_ReportBAL
            Dim objReport As CLS_ReportInfo = bllReport.GetReport(ReporteCicloFirmasPorFirmar)

            ' The comparison uses the upper-cased text. A stored copy saved in another letter case
            ' counts as different and is saved again.
            If objReport Is Nothing OrElse objReport.Id <= 0 OrElse objReport.SQLStatement <> bytResources Then
                If objReport Is Nothing Then objReport = New CLS_ReportInfo
                With objReport
                    .Name = ReporteCicloFirmasPorFirmar
                    .Description = "Reporte básico CFD de firmas por realizar."
                    .ReportType = CLS_ReportInfo.eReportType.Normal
                    .SQLStatement = bytResources
                End With

                Dim objReportQuestions As New List(Of CLS_ReportQuestionInfo)
                Dim obj As New CLS_ReportQuestionInfo
                Dim obj1 As CLS_ReportQuestionInfo
                Dim obj2 As CLS_ReportQuestionInfo

                With obj
                    .FilterName = "@ANIO"
                    .FilterPrompt = "Año"
                    .FieldType = "NUMERO"
                    .CompareOperator = "="
                End With
                objReportQuestions.Add(obj)
                obj1 = New CLS_ReportQuestionInfo
                With obj1
                    .FilterName = "@MES"
                    .FilterPrompt = "Numero Mes"
                    .FieldType = "NUMERO"
                    .CompareOperator = "="
                End With
                objReportQuestions.Add(obj1)
                obj2 = New CLS_ReportQuestionInfo
                With obj2
                    .FilterName = "@INICIALES"
                    .FilterPrompt = "Iniciales"
                    .FieldType = "TEXTO"
                    .CompareOperator = "="
                    .EnvironmentVariable = CLS_ReportQuestionInfo.eEnvironmentVariable.LoginId
                    .SoloLectura = True
                End With
                objReportQuestions.Add(obj2)


                By_ref_id_report = bllReport.Save(objReport, objReportQuestions)

                If objReport.Id > 0 Then 'El Id viene de la conexión (Autoincrement)
                    By_ref_id_report = objReport.Id
                Else
                    By_ref_id_report = By_ref_id_report
                End If
            Else
                By_ref_id_report = objReport.Id
            End If

            Return By_ref_id_report
        End Function




        'SECCION  VERIFY PARA GENERAR REPORTES BÁSICOS
        Public Function VerifyGetCFDIProcedure() As Boolean
            ' Delegates to CLS_BasicReportsDAO and returns its result unchanged.
            Dim daoReport As New DataLayer.CLS_BasicReportsDAO
            Return daoReport.VerifyGetCFDIProcedure()
        End Function

        ''' <summary>
        ''' Delegates to CLS_BasicReportsDAO and returns its result unchanged.
        ''' </summary>
        Public Function VerifyGetCFDIRecibidoProcedure() As Boolean
            Dim daoReport As New DataLayer.CLS_BasicReportsDAO
            Return daoReport.VerifyGetCFDIRecibidoProcedure()
        End Function

        ''' <summary>
        ''' Registers a report backed by a stored procedure rather than a DAO script. The procedure
        ''' is checked through the DAO right before each save, and its template is the v1_4
        ''' resource.
        ''' </summary>
        Private Shared Function SaveBasicReportGetResultFile() As Integer
            Dim intReportId As Integer = 0
            Dim strReport_Name As String = "GetResultFileValidation"
            ' String.Format gives "EXEC SP_Fctrk_GetResultFile @RFCEMISOR, @UUID,
            ' @CERTIFICADO,@SUBTOTAL,@IVA". Each of the five parameters gets a question below with
            ' the same name.
            Dim strSQLStatement As String = _
              String.Format("EXEC {0} @RFCEMISOR, @UUID, @CERTIFICADO,@SUBTOTAL,@IVA", "SP_Fctrk_GetResultFile")

            Dim bllReport As New CLS_ReportBAL
            Dim objReport As CLS_ReportInfo = bllReport.GetReport(strReport_Name)

            If objReport Is Nothing OrElse objReport.Id <= 0 Then
                objReport = New CLS_ReportInfo
            End If
            With objReport
                .Name = strReport_Name
                .Description = "Reporte de Acuse de Validación"
                .ReportType = CLS_ReportInfo.eReportType.Normal
                .SQLStatement = strSQLStatement
            End With

            'Creamos las preguntas de frente, se diferenciaran dependiendo si se tomaron de Lorvavex,
            '  se repondrán si ya existia el reporte en tal caso.
            Dim objReportQuestions As New List(Of CLS_ReportQuestionInfo)
            Dim obj As CLS_ReportQuestionInfo

            ' RFC, UUID and certificate are text filters. Subtotal and IVA are numeric ones. All
            ' five use "=".
            obj = New CLS_ReportQuestionInfo
            With obj
                .FilterName = "@RFCEMISOR"
                .FilterPrompt = "EMISOR RFC"
                .FieldType = "TEXTO"
                .CompareOperator = "="
            End With
            objReportQuestions.Add(obj)

            obj = New CLS_ReportQuestionInfo
            With obj
                .FilterName = "@UUID"
                .FilterPrompt = "UUID"
                .FieldType = "TEXTO"
                .CompareOperator = "="
            End With
            objReportQuestions.Add(obj)

            obj = New CLS_ReportQuestionInfo
            With obj
                .FilterName = "@CERTIFICADO"
                .FilterPrompt = "CERTIFICADO"
                .FieldType = "TEXTO"
                .CompareOperator = "="
            End With
            objReportQuestions.Add(obj)

            obj = New CLS_ReportQuestionInfo
            With obj
                .FilterName = "@SUBTOTAL"
                .FilterPrompt = "SUBTOTAL"
                .FieldType = "NUMERO"
                .CompareOperator = "="
            End With
            objReportQuestions.Add(obj)

            obj = New CLS_ReportQuestionInfo
            With obj
                .FilterName = "@IVA"
                .FilterPrompt = "IVA"
                .FieldType = "NUMERO"
                .CompareOperator = "="
            End With
            objReportQuestions.Add(obj)

            ' The DAO procedure check runs only when a save will follow, and always before it. If
            ' the check throws, Save is skipped and the error reaches CreateDalvatixReports.
            If objReport.ActualizarPorChk Then
                Call DataLayer.CLS_BasicReportsDAO.VerifiySPGetResultFile()
                intReportId = bllReport.Save(objReport, objReportQuestions)
            End If

            If objReport.Id > 0 Then
                'Al insertar se asignará el Id
                intReportId = objReport.Id
            Else
                intReportId = intReportId

            End If

            If objReport.ActualizarPorChk Then

                Dim bytResources() As Byte
                ' The template comes from the v1_4 resource and is stored under the same versioned
                ' file name.
                bytResources = My.Resources.Rpt_Fctrk_GetResultFile_v1_4

                Dim bllFileAttach As New CLS_FileAttach
                Dim objFileAttach As New CLS_FileAttachInfo With {
                    .ProgramSec = "dbCONF_REPORTES",
                    .IdSec = intReportId,
                    .AttachDate = Now(),
                    .FileName = "Rpt_Fctrk_GetResultFile_v1_4.rpt",
                    .FileData = bytResources
                }
                bllFileAttach.Save(objFileAttach)
            End If
            Return intReportId
        End Function

        ''' <summary>
        ''' Same procedure-backed flow as SaveBasicReportGetResultFile, with two parameters. Its
        ''' procedure check and template are the import-result ones.
        ''' </summary>
        Private Shared Function SaveBasicReportGetImportResult() As Integer
            Dim intReportId As Integer = 0
            Dim strReport_Name As String = "GetImportResultCFD"
            ' String.Format gives "EXEC SP_Fctrk_GetImportResult @RFCEMISOR, @UUID". The two
            ' questions below use these exact parameter names.
            Dim strSQLStatement As String = _
             String.Format("EXEC {0} @RFCEMISOR, @UUID", "SP_Fctrk_GetImportResult")
            Dim bllReport As New CLS_ReportBAL
            Dim objReport As CLS_ReportInfo = bllReport.GetReport(strReport_Name)

            If objReport Is Nothing OrElse objReport.Id <= 0 Then
                objReport = New CLS_ReportInfo
            End If
            With objReport
                .Name = strReport_Name
                .Description = "Reporte de Acuse de CFD Importados"
                .ReportType = CLS_ReportInfo.eReportType.Normal
                .SQLStatement = strSQLStatement
            End With

            'Creamos las preguntas de frente, se diferenciaran dependiendo si se tomaron de Lorvavex,
            '  se repondrán si ya existia el reporte en tal caso.
            Dim objReportQuestions As New List(Of CLS_ReportQuestionInfo)
            Dim obj As CLS_ReportQuestionInfo

            obj = New CLS_ReportQuestionInfo
            With obj
                .FilterName = "@RFCEMISOR"
                .FilterPrompt = "EMISOR RFC"
                .FieldType = "TEXTO"
                .CompareOperator = "="
            End With
            objReportQuestions.Add(obj)

            obj = New CLS_ReportQuestionInfo
            With obj
                .FilterName = "@UUID"
                .FilterPrompt = "UUID"
                .FieldType = "TEXTO"
                .CompareOperator = "="
            End With
            objReportQuestions.Add(obj)


            If objReport.ActualizarPorChk Then
                ' As in SaveBasicReportGetResultFile, the procedure check runs only ahead of a
                ' save and can stop it by throwing.
                Call DataLayer.CLS_BasicReportsDAO.VerifiySPGetImportResult()
                intReportId = bllReport.Save(objReport, objReportQuestions)
            End If

            If objReport.Id > 0 Then
                'Al insertar se asignará el Id
                intReportId = objReport.Id
            Else
                intReportId = intReportId

            End If

            If objReport.ActualizarPorChk Then

                Dim bytResources() As Byte
                ' The template comes from the v1_0 import-result resource and is attached under
                ' the report id found above.
                bytResources = My.Resources.Rpt_Fctrk_GetImportResult_v1_0

                Dim bllFileAttach As New CLS_FileAttach
                Dim objFileAttach As New CLS_FileAttachInfo With {
                    .ProgramSec = "dbCONF_REPORTES",
                    .IdSec = intReportId,
                    .AttachDate = Now(),
                    .FileName = "Rpt_Fctrk_GetImportResult_v1_0.rpt",
                    .FileData = bytResources
                }
                bllFileAttach.Save(objFileAttach)
            End If
            Return intReportId
        End Function


    End Class


End Namespace
