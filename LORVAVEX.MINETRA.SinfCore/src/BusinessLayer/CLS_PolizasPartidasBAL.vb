' Gathers accounting line items (partidas) from per-project databases and posts them as a journal
' entry (póliza), reporting progress to a UI through background callbacks. Each query path first
' resolves a project with GetProject, which tries a local lookup and falls back to a web service.
' It then builds a SQL connection string from the project's Ebook fields, reads the company record
' to choose the company name, and passes that name to the data layer. LoadDataSource picks the
' UUID, folio or period query from its arguments. GenerarPoliza resolves the search keys and the
' ePoliza book before importing the rows. GetStructureProject fills the shared dtProject table,
' and GetPartidasUserAndProjects calls it before reading that table.
Imports LORVAVEX.EVRERA
Imports LORVAVEX.EVRERA.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Chk_Net.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Chk_Net.EntityObjects
Imports LORVAVEX.EVRERA.SecurityManagerService
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer

Namespace BusinessLayer
''' <summary>
''' Objeto de negocio para Proceso - Polizas
''' </summary>
''' <remarks></remarks>
Public Class CLS_PolizasPartidasBAL
    ''' <summary>
    ''' Data-layer instance used by every method here except GetCreateReportGenerateOC, which
    ''' declares a local of the same type and name that hides this field.
    ''' </summary>
    Private PolizasP_DAL As New DataLayer.CLS_PolizasPartidasDAL
    ''' <summary>
    ''' Project list rebuilt by GetStructureProject and read by GetPartidasUserAndProjects; each
    ''' call to GetStructureProject replaces it with a new table rather than adding to it.
    ''' </summary>
    Private dtProject As DataTable

    ''' <summary>
    ''' Método que funciona para obtener partidas del Reporte indicado
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPartbyContabilizar(ByVal Empresa As String, ByVal Anio As Integer, ByVal Mes As Integer,
                                ByVal ProjectKey As String, ByVal ProjectId As Integer,
                                Optional ByVal NewConnectionString As String = "") As DataTable
        Try
            ' Thin wrapper over the data layer; its only added behaviour is the Catch below.
            Return PolizasP_DAL.GetPartbyContabilizar(Empresa, Anio, Mes, ProjectKey, ProjectId, NewConnectionString)
        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception whose message is prefixed with the
            ' method name, so callers see the original message but not the original exception
            ' type.
            Throw New Exception(String.Format("GetPartbyContabilizar: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Obtiene las partidas de todos los proyectos a los que tenga acceso el usuario
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPartidasUserAndProjects(ByVal Anio As Integer, ByVal Mes As Integer,
                                               ByVal Iniciales As String)
        Try
            Dim dtResult As DataTable = Nothing
            'Traer información de todos proyectos y filtrar por info de estructura
            Call GetStructureProject()
            ' Reads the table that GetStructureProject just rebuilt; with its current single row,
            ' the loop below runs once.
            Dim dtProjects As DataTable = dtProject
            Dim obj As New Chk_Net.BusinessLayer.CLS_Project
            If Not dtProjects Is Nothing AndAlso dtProjects.Rows.Count > 0 Then
                For Each rwProject As DataRow In dtProjects.Rows
                    ' Each row's PROJECTID resolves to full project info, whose Ebook fields point
                    ' at that project's own database and are used for both the company lookup and
                    ' the partidas query.
                    Dim ProjInfo As CLS_ProjectInfo = GetProject(rwProject("PROJECTID"))
                    With ProjInfo
                        Dim ConnectionString As String = DataAccess.SqlHelper.BuildSQLConnectionString(.EbookServer, .EbookUser, .EbookPassword, .EbookDatabase)
                        Dim objBO As New CLS_CompaniaBAL With {.ConnectionString = ConnectionString}
                        Dim EntCompania As CLS_CompaniaInfo = objBO.GetCompaniaInfo
                        Dim EmpresaAContabilizar As String = String.Empty
                        ' A project without a configured company aborts the whole loop, so rows
                        ' already gathered from earlier projects are discarded along with the
                        ' exception.
                        If EntCompania Is Nothing Then Throw New Exception("No se encontro la empresa configurada.")
                        ' RazonSocial is used when it has text; otherwise NombreComercial is used
                        ' as is. The chosen name is the company filter for the partidas query.
                        If Not String.IsNullOrEmpty(EntCompania.RazonSocial) Then
                            EmpresaAContabilizar = EntCompania.RazonSocial
                        Else
                            EmpresaAContabilizar = EntCompania.NombreComercial
                        End If
                        Dim dtResultTemp As DataTable = PolizasP_DAL.GetPartbyContabilizar(EmpresaAContabilizar, Anio, Mes, .ProjectKey, .Id, ConnectionString)
                        ' The first project's table becomes the result and later tables are merged
                        ' into it. With Merge's default schema action, columns that the first
                        ' table lacks are added.
                        If dtResult Is Nothing Then
                            dtResult = dtResultTemp
                        Else
                            dtResult.Merge(dtResultTemp)
                        End If
                    End With
                Next
            End If

            ' Returns Nothing when dtProject has no rows, because dtResult is only assigned inside
            ' the loop.
            Return dtResult

        Catch ex As Exception
            Throw New Exception(String.Format("GetPartidasUserAndProjects: {0}", ex.Message))
        End Try
    End Function
    Public Function GetPartidasUserAndProjectsAndUUID(ByVal ProjectKey As String, ByVal ProjectId As Integer, ByVal UUID As String)
        Try
            Dim dtResult As DataTable = Nothing
            ' The project is looked up by ProjectId only; ProjectKey is forwarded to the data
            ' layer unchecked, so a mismatched pair is not detected here.
            Dim ProjInfo As CLS_ProjectInfo = GetProject(ProjectId)

            With ProjInfo

                Dim ConnectionString As String = DataAccess.SqlHelper.BuildSQLConnectionString(.EbookServer, .EbookUser, .EbookPassword, .EbookDatabase)
                Dim objBO As New CLS_CompaniaBAL With {.ConnectionString = ConnectionString}
                Dim EntCompania As CLS_CompaniaInfo = objBO.GetCompaniaInfo
                Dim EmpresaAContabilizar As String = String.Empty
                If EntCompania Is Nothing Then Throw New Exception("No se encontro la empresa configurada.")
                If Not String.IsNullOrEmpty(EntCompania.RazonSocial) Then
                    EmpresaAContabilizar = EntCompania.RazonSocial
                Else
                    EmpresaAContabilizar = EntCompania.NombreComercial
                End If
                ' Same company-name rule as the period query, but the rows are filtered by UUID
                ' and project instead of by year and month.
                Dim dtResultTemp As DataTable = PolizasP_DAL.GetPartidasUserAndProjectsAndUUID(EmpresaAContabilizar, UUID, ProjectId,
                                                                                               ProjectKey, ConnectionString)
                dtResult = dtResultTemp
            End With

            Return dtResult

        Catch ex As Exception
            Throw New Exception(String.Format("GetPartidasUserAndProjectsAndUUID: {0}", ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Abre la configuración corp para obtener información de  los servidores
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LoadConfigCorp() As Boolean
        Try
            ' Creates the corporate configuration in a global and reads it. Any failure returns
            ' False instead of throwing; if Read fails, the global has already been replaced by
            ' the new, unread object.
            LORVAVEX.EVRERA.GLOBAL.CONFIG_CORP = New CLS_ConfigCorp("MinetraCorp") : Call LORVAVEX.EVRERA.GLOBAL.CONFIG_CORP.Read() : Return True
        Catch ex As Exception : Return False
        End Try
    End Function
    ''' <summary>
    ''' Retorna los datos de conexión a un proyecto
    ''' </summary>
    ''' <param name="ProjectKey"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetProjectConnectionString(ByVal ProjectKey As String) As String
        Try
            Dim ObjPro As New CLS_Project
            ' Unlike GetProject, this finds the project by key through the data layer and decrypts
            ' the row, with no web-service fallback.
            Dim Prod As DataRow = PolizasP_DAL.GetProjectByKey(ProjectKey)
            ' An unknown key becomes an exception here, which the Catch rethrows with the
            ' method-name prefix.
            If Prod Is Nothing Then Throw New Exception("No se encontro el proyecto")
            Dim ProductInfo As CLS_ProjectInfo = ObjPro.GetEntityObjectDecrypt(Prod)
            With ProductInfo
                Return DataAccess.SqlHelper.BuildSQLConnectionString(.EbookServer, .EbookUser, .EbookPassword, .EbookDatabase)
            End With
        Catch ex As Exception
            ' Any failure, including an unknown ProjectKey, surfaces as this exception with the original message.
            Throw New Exception(String.Format("GetProjectConnectionString: {0}", ex.Message))
        End Try
    End Function
    Public Sub GetStructureProject()
        ' Rebuilds dtProject from scratch with a fixed schema and one hard-coded row, dropping
        ' whatever project list it held before.
        dtProject = New DataTable
        ' The column name PROJECTID must match the key that GetPartidasUserAndProjects reads from
        ' each row.
        dtProject.Columns.Add("PROJECTID", GetType(Integer))
        dtProject.Columns.Add("PROJECTNAME", GetType(String))
        dtProject.Columns.Add("PROJECTKEY", GetType(String))

        Dim drowProject As DataRow
        drowProject = dtProject.NewRow
        drowProject.Item("PROJECTID") = 233278
        drowProject.Item("PROJECTNAME") = "Respaldo_Garrolix_MG"
        drowProject.Item("PROJECTKEY") = "RFTR"
        dtProject.Rows.Add(drowProject)

    End Sub
    Public Function GetProject(ByVal ProjectId As Integer) As CLS_ProjectInfo
        '-> Objeto de negocios para la consulta de información de proyectos
        Dim ObjPro As New CLS_Project
        ' The local system lookup is tried first, and the web service is called only when it
        ' returns Nothing.
        Dim ProductInfo As CLS_ProjectInfo = ObjPro.GetProjectFromSys(ProjectId)

        'Mandar a consultar el proyecto desde Web Services.
        If ProductInfo Is Nothing Then
            ' Using disposes the service proxy even when the lookup below throws.
            Using objWS As New LORVAVEX.MINETRA.CoreFoundation.MinetraLicenseService.Service
                objWS.AuthSoapHdValue = New LORVAVEX.MINETRA.CoreFoundation.MinetraLicenseService.AuthSoapHd
                ' Both SOAP header values pass through CLS_Encryption.Encrypt before being sent to
                ' the service.
                objWS.AuthSoapHdValue.UserName = EVRERA.BusinessLayer.CLS_Encryption.Encrypt("usuario.servicio")
                objWS.AuthSoapHdValue.Password = EVRERA.BusinessLayer.CLS_Encryption.Encrypt("<PASSWORD>")

                'Hacer la consulta usando el objeto de servicios
                Dim Prod As LORVAVEX.MINETRA.CoreFoundation.MinetraLicenseService.CLS_ProjectInfo = objWS.GetProject(Convert.ToInt32(ProjectId))
                ' A project the service does not know is an error rather than a Nothing result, so
                ' this method never returns Nothing from the fallback path.
                If Prod Is Nothing Then Throw New Exception(String.Format("No fue posible encontrar al proyecto [{0}] especificado en el Projects.sys", ProjectId))

                'Llenar informacion del Proyecto en formato Entity Object
                '->Esta información será accesible para todos los que usen la clase
                ProductInfo = New CLS_ProjectInfo
                ProductInfo.EstuderDatabase = Prod.EstuderDatabsase
                ProductInfo.PasswordDatabase = Prod.PasswordDatabase
                ProductInfo.EbookDatabase = Prod.EbookDatabase
                ProductInfo.EbookPassword = Prod.EbookPassword
                ProductInfo.EbookServer = Prod.EbookServer
                ProductInfo.EbookUser = Prod.EbookUser
                ProductInfo.PasswordPassword = Prod.PasswordPassword
                ProductInfo.ConfigurationName = Prod.ConfigurationName
                ProductInfo.PasswordServer = Prod.PasswordServer
                ProductInfo.PasswordUser = Prod.PasswordUser
                ' IdSerial and LicenseSerial are not copied from the service object; they get
                ' fixed defaults instead.
                ProductInfo.IdSerial = 0
                ProductInfo.Id = Prod.Id
                ProductInfo.LicenseObjectId = Prod.LicenseObjectId
                ProductInfo.LicenseSerial = String.Empty
            End Using
        End If

        ' When the local lookup succeeded, its object is returned unchanged.
        Return ProductInfo

    End Function
    ''' <summary>
    ''' Creates or updates the report definition named SINF_GenerarPolizasOC, using the SQL text
    ''' from the data layer and four filter questions, then returns the report's id.
    ''' </summary>
    Public Function GetCreateReportGenerateOC()
        Dim ReportId As Integer = 0
        Dim objBO As New eBook.DataLayer.CLS_MAESTRA


        Dim ReportS As String
        Dim PolizasP_DAL As New DataLayer.CLS_PolizasPartidasDAL
        ' The report's SQL text comes from the data layer, so changing the query there changes
        ' what this report runs once the definition is saved again.
        ReportS = PolizasP_DAL.GetReportString

        'Creación o actualización de reporte
        Dim BOReport As New CLS_ReportBAL
        Dim sRepName As String = "SINF_GenerarPolizasOC"
        Dim EntReport As CLS_ReportInfo = BOReport.GetReport(sRepName)
        ' A missing report, or one whose Id is zero or negative, starts a new definition, so the
        ' save below creates rather than updates.
        If EntReport Is Nothing OrElse EntReport.Id <= 0 Then EntReport = New CLS_ReportInfo
        With EntReport
            .Name = sRepName
            .Description = "Reporte para Generar Polizas OC"
            .ReportType = CLS_ReportInfo.eReportType.SQL_SERVER

            'Asociar el SQLStatement de nuestra clase al Reporte
            .SQLStatement = ReportS

            ' Each question links a filter name carrying the @ prefix of a SQL parameter to a
            ' prompt and a field type: TEXTO for the company, UUID and project key, and NUMERO for
            ' the project id.
            Dim reportQuestions As New List(Of CLS_ReportQuestionInfo)
            Dim Question As New CLS_ReportQuestionInfo

            With Question
                .FilterName = "@EMPRESA"
                .FilterPrompt = "Empresa"
                .FieldType = "TEXTO"
                .CompareOperator = "="
            End With
            reportQuestions.Add(Question)

            Dim Question3 As New CLS_ReportQuestionInfo

            With Question3
                .FilterName = "@UUID"
                .FilterPrompt = "UUID"
                .FieldType = "TEXTO"
                .CompareOperator = "="
            End With
            reportQuestions.Add(Question3)

            Dim Question4 As New CLS_ReportQuestionInfo

            With Question4
                .FilterName = "@PROJECTID"
                .FilterPrompt = "ProjectID"
                .FieldType = "NUMERO"
                .CompareOperator = "="
            End With
            reportQuestions.Add(Question4)

            Dim Question5 As New CLS_ReportQuestionInfo

            With Question5
                .FilterName = "@PROJECTKEY"
                .FilterPrompt = "ProjectKey"
                .FieldType = "TEXTO"
                .CompareOperator = "="
            End With
            reportQuestions.Add(Question5)

            ' The definition is saved only when ActualizarPorChk is set, and the Save result
            ' becomes ReportId.
            If .ActualizarPorChk Then ReportId = BOReport.Save(EntReport, reportQuestions)
            ' A positive Id on the entity after this point replaces ReportId. If no save happened
            ' and Id is not positive, the method returns 0.
            If .Id > 0 Then ReportId = .Id
        End With
        'fin del reporte

        Return ReportId
    End Function

    ''' <summary>
    ''' Runs the query that fits the arguments and hands the table to the UI through the callback.
    ''' Errors become an ERROR event instead of propagating, and FINISHED is sent from Finally on
    ''' every path.
    ''' </summary>
    Public Sub LoadDataSource(ByVal Callback As LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundCallBack, ByVal Anio As Integer, ByVal Mes As Integer, ByVal UUID As String, ByVal ProjectId As Integer, ByVal ProjectKey As String, ByVal FolioPoliza As Integer)
        Try
            Callback.FireEvent(New LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "LOAD"})
            'Mostrar mensaje de espera al iniciar operación
            Callback.FireEvent(New LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "SHOWSPLASH", .MssgGral = "Por favor, espere un momento...", .MssgDet = "Obteniendo documentos"})

            'process de base de datos 
            Dim dtView As DataTable
            ' The UUID query needs a non-empty UUID, a positive ProjectId and FolioPoliza 0.
            ' Example: UUID set, ProjectId 5 and folio 0 take this branch; the same call with
            ' folio 12 goes to the folio query; no UUID with folio 0 falls to the period query.
            If Not String.IsNullOrEmpty(UUID) And ProjectId > 0 And FolioPoliza = 0 Then
                dtView = GetPartidasUserAndProjectsAndUUID(ProjectKey, ProjectId, UUID)
            Else
                If FolioPoliza > 0 Then
                    dtView = GetPartidasUserAndProjectsAndFolioPoliza(ProjectKey, ProjectId, UUID, FolioPoliza)
                    ' CXPPOLIZA tells the UI which folio is being shown; it is sent only on the
                    ' folio path.
                    Callback.FireEvent(New LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "CXPPOLIZA", .IntValue = FolioPoliza})
                Else
                    ' The period query ignores UUID, ProjectId and ProjectKey, and draws from the
                    ' projects in dtProject using the logged-in user's initials.
                    dtView = GetPartidasUserAndProjects(Anio, Mes, LORVAVEX.EVRERA.GLOBAL.gUsuario.Iniciales)
                End If
            End If
            'Mostrar información de la lista
            Callback.FireEvent(New LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "LOADGRIDCONTROL", .TableValue = dtView})
        Catch ex As Exception
            ' The message carries this method's prefix on top of any prefix added by the query
            ' method, e.g. "LoadDataSource: GetPartidasUserAndProjects: ...".
            Callback.FireEvent(New LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "ERROR", .MssgError = String.Format("LoadDataSource: {0}", ex.Message)})
        Finally
            'Cerrar el splash de estado 
            Callback.FireEvent(New LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "FINISHED"})
        End Try
    End Sub
    Public Sub GenerarPoliza(ByVal Callback As LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundCallBack, ByVal dtPolizas As DataTable, ByVal ProjectId As Integer, ByVal ProjectKey As String, ByVal SESSION_ID As Integer)
        ' Project resolution runs before the Try, so a failure here propagates to the caller
        ' instead of becoming an ERROR event, and no FINISHED event is sent.
        Dim ProjInfo As CLS_ProjectInfo = GetProject(ProjectId)
        Dim newConnectionstring As String = DataAccess.SqlHelper.BuildSQLConnectionString(ProjInfo.EbookServer, ProjInfo.EbookUser, ProjInfo.EbookPassword, ProjInfo.EbookDatabase)

        Dim CveBusqueda1 As String = String.Empty
        Dim CveBusqueda2 As String = String.Empty
        ' The import object is bound to the project's own database through the connection string
        ' built just above.
        Dim ObjBO As New SinfCore.BusinessLayer.CLS_ImportaPolizaBAL With {.ConnectionString = newConnectionstring}

        Dim ConfigContab As EntityObjects.CLS_ConfigImportaPolizaInfo = New EntityObjects.CLS_ConfigImportaPolizaInfo

        Try
            Dim FolioPoliza As Integer = 0

            Dim objClaveBusquedaBO As New CLS_ClaveBusquedaBAL
            Dim ConfigvBusq As EntityObjects.CLS_ClaveBusquedaInfo = New EntityObjects.CLS_ClaveBusquedaInfo
            Callback.FireEvent(New LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "SHOWSPLASH", .MssgGral = "Por favor, espere un momento...", .MssgDet = "Validando CveBusqueda1"})
            ' A missing search-key configuration stops the process with an ERROR event. Exit Sub
            ' inside the Try still runs Finally, so FINISHED is also sent.
            ConfigvBusq = objClaveBusquedaBO.GetEntityObject("FACPROV", newConnectionstring)
            If ConfigvBusq Is Nothing Then
                Callback.FireEvent(New LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "ERROR", .MssgError = "El campo de CveBusqueda1 configurado, no existe en el Catálogo." & vbNewLine & "Proceso no fué realizado."})
                Exit Sub
            End If
            CveBusqueda1 = ConfigvBusq.CveBusqueda
            Callback.FireEvent(New LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "SHOWSPLASH", .MssgGral = "Por favor, espere un momento...", .MssgDet = "Validando CveBusqueda2"})
            ConfigvBusq = objClaveBusquedaBO.GetEntityObject("FACPROV", newConnectionstring)
            If ConfigvBusq Is Nothing Then
                Callback.FireEvent(New LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "ERROR", .MssgError = "El campo de CveBusqueda2 no existe en el Catálogo." & vbNewLine & "Proceso no fué realizado."})
                Exit Sub
            End If
            CveBusqueda2 = ConfigvBusq.CveBusqueda

            Callback.FireEvent(New LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "SHOWSPLASH", .MssgGral = "Por favor, espere un momento...", .MssgDet = "Validando claveSistemaContable."})
            Dim ClaveSistemaContable As String = ""
            If String.IsNullOrEmpty(ClaveSistemaContable) Then
                ClaveSistemaContable = "SINF"
                ObjBO.ProgramName = "Polizas"
                ObjBO.SectionName = "Polizas"
            Else
                ObjBO.ProgramName = "MINETRA"
                ObjBO.SectionName = ClaveSistemaContable
            End If
            If ClaveSistemaContable = "SINF" Or ClaveSistemaContable = "CXC" Or ClaveSistemaContable = "CXP" Then
                ClaveSistemaContable = ClaveSistemaContable
                ObjBO.ProgramName = "Polizas"
                ObjBO.SectionName = "Polizas"
            End If

            Dim HeaderTableName As String = ""
            Dim ObjBookBO As New eBook.BusinessLayer.CLS_Book With {.ConnectionString = newConnectionstring}
            Dim BookInfo As eBook.EntityObjects.CLS_BookInfo
            ' The ePoliza book supplies the book Id passed to the import. If GetBook returns
            ' Nothing, the next line throws and the Catch reports it as an ERROR event.
            BookInfo = ObjBookBO.GetBook("ePoliza")
            HeaderTableName = BookInfo.HeaderTableName
            ConfigContab.CveBusqueda1 = CveBusqueda1
            ConfigContab.CveBusqueda2 = CveBusqueda2

            ConfigContab.IdCapturaPoliza = 1

            Callback.FireEvent(New LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "SHOWSPLASH", .MssgGral = "Por favor, espere un momento...", .MssgDet = "Importando poliza."})
            ' ContabilizaPolizaPartida returns the folio, and the branches below read it three
            ' ways: a positive value is success, -1 also relays the import object's msjErr as a
            ' CIERRE event, and any other non-positive value only shows the failure message.
            FolioPoliza = ObjBO.ContabilizaPolizaPartida(ConfigContab, dtPolizas, BookInfo.Id, newConnectionstring)
            ' CXPPOLIZA is sent with the folio whatever its value, before success is judged.
            Callback.FireEvent(New LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "CXPPOLIZA", .IntValue = FolioPoliza})
            If FolioPoliza > 0 Then

                ' Records the new folio against SESSION_ID through the class-level data layer,
                ' before the success message is shown.
                PolizasP_DAL.UpdateVarCxpFolioPoliza(FolioPoliza, SESSION_ID, "")

                ' This FINISHED event carries the success text; the Finally block sends a second,
                ' bare FINISHED afterwards.
                Callback.FireEvent(New LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "FINISHED", .MssgGral = "Contabilizar", .MssgDet = "Póliza fué Grabada con éxito, con el Folio #" & FolioPoliza & ";" & vbNewLine & _
                                            "Se mostrará a continuación para su revisión."})
            Else
                Callback.FireEvent(New LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "FINISHED", .MssgGral = "Contabilizar", .MssgDet = "La Póliza no pudo ser grabada, puede revisar la columna Mensaje para posibles validaciones."})
                If FolioPoliza = -1 Then
                    Callback.FireEvent(New LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "CIERRE", .StrValue = ObjBO.msjErr})
                End If
            End If
        Catch ex As Exception
            Callback.FireEvent(New LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "ERROR", .MssgError = String.Format("GenerarPoliza: {0}", ex.Message)})
        Finally
            Callback.FireEvent(New LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "FINISHED"})
        End Try
    End Sub

    Public Function GetPartidasUserAndProjectsAndFolioPoliza(ByVal ProjectKey As String, ByVal ProjectId As Integer, ByVal UUID As String, ByVal FolioPoliza As Integer)
        Try
            Dim dtResult As DataTable = Nothing
            ' Folio variant of the UUID query: the same project and company-name resolution, with
            ' folio, project id, key and UUID all passed to GetPoliza.
            Dim ProjInfo As CLS_ProjectInfo = GetProject(ProjectId)

            With ProjInfo

                Dim ConnectionString As String = DataAccess.SqlHelper.BuildSQLConnectionString(.EbookServer, .EbookUser, .EbookPassword, .EbookDatabase)
                Dim objBO As New CLS_CompaniaBAL With {.ConnectionString = ConnectionString}
                Dim EntCompania As CLS_CompaniaInfo = objBO.GetCompaniaInfo
                Dim EmpresaAContabilizar As String = String.Empty
                ' A project without a configured company fails the query; the Catch rethrows the
                ' error with a prefixed message.
                If EntCompania Is Nothing Then Throw New Exception("No se encontro la empresa configurada.")
                If Not String.IsNullOrEmpty(EntCompania.RazonSocial) Then
                    EmpresaAContabilizar = EntCompania.RazonSocial
                Else
                    EmpresaAContabilizar = EntCompania.NombreComercial
                End If
                Dim dtResultTemp As DataTable = PolizasP_DAL.GetPoliza(EmpresaAContabilizar, FolioPoliza, ProjectId,
                                                                                               ProjectKey, UUID, ConnectionString)
                dtResult = dtResultTemp
            End With

            Return dtResult

        Catch ex As Exception
            Throw New Exception(String.Format("GetPartidasUserAndProjectsAndUUID: {0}", ex.Message))
        End Try
    End Function

End Class

End Namespace
