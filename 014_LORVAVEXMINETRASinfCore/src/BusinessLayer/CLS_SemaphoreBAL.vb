' Makes sure the CxC semaphore configuration exists in the system database and that its detail
' section has a fixed set of action buttons. GetOrCreateSemaphoreDefaultConfig hands off to
' CreateDefaultSemaphoreConfig. That method reuses a stored configuration found by code, or builds
' and saves a new one from report Ids and a schedule, then creates each missing button and uploads
' its icon. Icons come from GetResourceIcon_Path, which writes embedded bitmaps into CXCtmp under
' ApplicationPath. The schedule comes from GetOrCreate_AvanzadaSchedule, which in turn gets or
' creates two help lookups. GetSemaphoreConfig only reads and returns Nothing when no
' configuration exists.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports TAB_SemaphoreConfig = LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.PROCNASA.GLOBAL

Namespace BusinessLayer
Public Class CLS_SemaphoreBAL

    ''' <summary>
    ''' Key used both to look up and to save the configuration, so GetSemaphoreConfig and
    ''' CreateDefaultSemaphoreConfig reach the same record.
    ''' </summary>
    Public Const SemaphoreCode As String = "CxC"
    Private Const SemaphoreName As String = "CxC Semaforo"

    ''' <summary>
    ''' Base folder for the CXCtmp icon files; with the empty default, Path.Combine gives the
    ''' relative path CXCtmp, resolved against the current directory.
    ''' </summary>
    Public ApplicationPath As String = ""

    ''' <summary>
    ''' Despite the name, this runs the full get-or-create path: each call also checks for and adds
    ''' any missing buttons, and any failure reaches the caller as an Exception.
    ''' </summary>
    Public Function GetOrCreateSemaphoreDefaultConfig() As CLS_SemaphoreConfigInfo
        Return CreateDefaultSemaphoreConfig()
    End Function

    ''' <summary>
    ''' Lookup by SemaphoreCode only; returns Nothing when no configuration has been saved, and
    ''' never creates one.
    ''' </summary>
    Public Function GetSemaphoreConfig() As CLS_SemaphoreConfigInfo
        Dim ret As CLS_SemaphoreConfigInfo = Nothing
        Dim _TAB_SemaphoreConfig As New TAB_SemaphoreConfig.CLS_SemaphoreConfigBAL()
        _TAB_SemaphoreConfig.ConnectionString = CONFIG.SystemConnectionString
        Dim configInfo As CLS_SemaphoreConfigInfo = _TAB_SemaphoreConfig.GetEntityObject(CLS_SemaphoreBAL.SemaphoreCode)

        If Not IsNothing(configInfo) Then
            ret = configInfo
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Repeatable setup: an existing configuration is reused as it is, and its report and schedule
    ''' Ids are not refreshed. Buttons are checked one by one, so a run that stopped partway is
    ''' completed on the next call.
    ''' </summary>
    Private Function CreateDefaultSemaphoreConfig() As CLS_SemaphoreConfigInfo
        '
        ' Si viene vacío el semáforo de cuentas por cobrar en integrador, se debe crear una configuración automáticamente
        Dim semaphoreInfo As CLS_SemaphoreConfigInfo
        Dim _TAB_SemaphoreConfig As New TAB_SemaphoreConfig.CLS_SemaphoreConfigBAL()
        _TAB_SemaphoreConfig.ConnectionString = CONFIG.SystemConnectionString
        ' Resolves report codes to Ids; also used further down for the statement report Id of two
        ' buttons.
        Dim _TAB_Report As New CLS_ReportBAL()

        Try
            semaphoreInfo = _TAB_SemaphoreConfig.GetEntityObject(CLS_SemaphoreBAL.SemaphoreCode)

            ' Only a missing configuration is built inside this block; everything after its End If
            ' runs on every call.
            If IsNothing(semaphoreInfo) Then
                semaphoreInfo = New CLS_SemaphoreConfigInfo()
                With _TAB_Report
                    Dim objClient As New Client() With {.ConnectionString = CONFIG.SystemConnectionString}
                    ' GetOrCreate_AvanzadaSchedule may return Nothing when the "Agenda_Sistema"
                    ' book is missing. The collection schedule Id is then kept.
                    Dim objScheduleConfigInfo_COBRANZA As CLS_ScheduleConfigInfo = objClient.GetOrCreateDefaultSchedule()
                    Dim objScheduleConfigInfo_AVANZADA As CLS_ScheduleConfigInfo = Me.GetOrCreate_AvanzadaSchedule()

                    'Se buscan los reportes
                    Dim id_PrincipalReport As Integer = .GetId("cxcSemaforoFacturasNoPagadasTODAS")
                    Dim id_ReportGreen As Integer = .GetId("cxcSemaforoFacturasNoPagadasHASTA30DIAS")
                    Dim id_ReportYellow As Integer = .GetId("cxcSemaforoFacturasNoPagadas31A45DIAS")
                    Dim id_ReportRed As Integer = .GetId("cxcSemaforoFacturasNoPagadasMASDE45DIAS")

                    With semaphoreInfo
                        .Code = CLS_SemaphoreBAL.SemaphoreCode
                        .Name = CLS_SemaphoreBAL.SemaphoreName
                        .Description = "CxC Semaforo Descripcion"


                        'Asociar los datos del semáforo
                        .PrincipalReportId = id_PrincipalReport

                        ' Each colour band gets its own report and label: green up to 30 days,
                        ' yellow 31 to 45, red beyond 45, matching the report codes looked up
                        ' above.
                        .ReportGreenId = id_ReportGreen
                        .DescriptionGreen = "HASTA 30 DIAS"

                        .ReportYellowId = id_ReportYellow
                        .DescriptionYellow = "31 A 45 DIAS"

                        .ReportRedId = id_ReportRed
                        .DescriptionRed = "MAS DE 45 DIAS"

                        ' The default collection schedule's Id is read before any override, so a
                        ' Nothing from GetOrCreateDefaultSchedule would end in the Catch below.
                        .ScheduleId = objScheduleConfigInfo_COBRANZA.Id
                        If Not IsNothing(objScheduleConfigInfo_AVANZADA) Then .ScheduleId = objScheduleConfigInfo_AVANZADA.Id
                        .UsarAgenda = True

                    End With
                End With

                ' A result of -1 is written to the console and raised, so no buttons are
                ' registered against an unsaved configuration.
                Dim intErr As Integer = _TAB_SemaphoreConfig.Save(semaphoreInfo)
                Select Case intErr
                    Case -1
                        Console.WriteLine("CLS_SemaphoreBAL.CreateDefaultSemaphoreConfig: No se puede insertar la configuración del semáforo de cuentas por cobrar")
                        Throw New Exception("No se puede insertar la configuración del semáforo de cuentas por cobrar")
                    Case Else
                        ' Any result other than -1 counts as success. The Id is read from
                        ' semaphoreInfo, so Save is expected to set it there, because every button
                        ' below links to semaphoreInfo.Id.
                        Console.WriteLine("CLS_SemaphoreBAL.CreateDefaultSemaphoreConfig: Se ha creado el semáforo de cuentas por cobrar con el ID {0}", semaphoreInfo.Id)
                End Select

            End If

            ' Each button below follows one pattern: look it up by ProgramName, ProgramSectionName
            ' and Prompt, save it only if absent, and add an icon only when it is created. The
            ' Prompt text is therefore the button's identity, and changing it here would add a
            ' second button on the next run instead of updating the first.
            Dim _TAB_Button As New TAB_SemaphoreConfig.CLS_Button
            ' The &-prefixed tokens in ExeParameters are stored as plain text for the button;
            ' nothing in this class expands them.
            Dim objBtn As New CLS_ButtonInfo() _
            With
                {.Description = "",
                .ExeFullPath = "efacturas.exe",
                .ExeParameters = "&USR &PASS CCB4 &#FACTURA &SERIE",
                .IdConfiguracion = semaphoreInfo.Id,
                .ProcessType = CLS_ButtonInfo.eType.run,
                .ProgramName = CLS_ButtonInfo.eProgramName.semaforo.ToString(),
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.detalleSemaforo.ToString(),
                .Prompt = "Ver Factura"}

            Dim objBtnVerFactura As CLS_ButtonInfo = _TAB_Button.GetEntityObject(objBtn.ProgramName, objBtn.ProgramSectionName, objBtn.Prompt)
            If objBtnVerFactura Is Nothing Then
                ' Save returns the new button Id, which the icon upload needs; if no icon file can
                ' be produced, the button is kept without one.
                Dim savedId As Integer = _TAB_Button.Save(objBtn)
                ' Writes a fresh PNG into CXCtmp for each created button; this class does not
                ' delete the file afterwards.
                Dim jpgPath As String = Me.GetResourceIcon_Path("BtnVerFactura")
                If Not String.IsNullOrEmpty(jpgPath) AndAlso System.IO.File.Exists(jpgPath) Then
                    ' The upload is tagged with the current user's initials taken from gUsuario.
                    _TAB_Button.UploadIconImageFile(savedId, jpgPath, LORVAVEX.PROCNASA.GLOBAL.gUsuario.Iniciales)
                End If
            End If

            ' Assigning a new object replaces the whole definition, so fields such as OptionTypeId
            ' set on one button never carry over to the next.
            objBtn = New CLS_ButtonInfo() _
            With
                {.Description = "",
                .ExeFullPath = "sinf.exe",
                .ExeParameters = "&USR &PASS PE &CveCtaContable &#Factura &SALDO_PENDIENTE &FECHACORTE &RFC",
                .IdConfiguracion = semaphoreInfo.Id,
                .ProcessType = CLS_ButtonInfo.eType.run,
                .ProgramName = CLS_ButtonInfo.eProgramName.semaforo.ToString(),
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.detalleSemaforo.ToString(),
                .Prompt = "Ver Pagos"}

            Dim objBtnVerPagos As CLS_ButtonInfo = _TAB_Button.GetEntityObject(objBtn.ProgramName, objBtn.ProgramSectionName, objBtn.Prompt)
            If objBtnVerPagos Is Nothing Then
                Dim savedId As Integer = _TAB_Button.Save(objBtn)
                Dim jpgPath As String = Me.GetResourceIcon_Path("BtnVerPagos")
                If Not String.IsNullOrEmpty(jpgPath) AndAlso System.IO.File.Exists(jpgPath) Then
                    _TAB_Button.UploadIconImageFile(savedId, jpgPath, LORVAVEX.PROCNASA.GLOBAL.gUsuario.Iniciales)
                End If
            End If

            objBtn = New CLS_ButtonInfo() With {
                .Description = "Ver Cliente",
                .ExeFullPath = "ebook.exe",
                .ExeParameters = "&USR &PASS SEMAINTEGRADOR &IDCLIENTE",
                .IdConfiguracion = semaphoreInfo.Id,
                .ProcessType = CLS_ButtonInfo.eType.run,
                .ProgramName = CLS_ButtonInfo.eProgramName.semaforo.ToString(),
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.detalleSemaforo.ToString(),
                .Prompt = "Ver Cliente"
            }

            Dim objBtnVerCliente As CLS_ButtonInfo = _TAB_Button.GetEntityObject(objBtn.ProgramName, objBtn.ProgramSectionName, objBtn.Prompt)
            If objBtnVerCliente Is Nothing Then
                Dim savedId As Integer = _TAB_Button.Save(objBtn)
                Dim jpgPath As String = Me.GetResourceIcon_Path("BtnVerCliente")
                If Not String.IsNullOrEmpty(jpgPath) AndAlso System.IO.File.Exists(jpgPath) Then
                    _TAB_Button.UploadIconImageFile(savedId, jpgPath, LORVAVEX.PROCNASA.GLOBAL.gUsuario.Iniciales)
                End If
            End If

            ' objBtnVerCliente is reused here to hold the Cambiar Status definition, and the
            ' lookup and save below read it, not objBtn.
            objBtnVerCliente = New CLS_ButtonInfo() With {
                .Description = "Cambiar Status",
                .ExeFullPath = "ebook.exe",
                .ExeParameters = "&USR &PASS Z &IDFACTURA &SERIE",
                .IdConfiguracion = semaphoreInfo.Id,
                .ProcessType = CLS_ButtonInfo.eType.run,
                .ProgramName = CLS_ButtonInfo.eProgramName.semaforo.ToString(),
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.detalleSemaforo.ToString(),
                .Prompt = "Cambiar Status"
            }

            Dim objBtnCambiarStatus As CLS_ButtonInfo = _TAB_Button.GetEntityObject(objBtnVerCliente.ProgramName, objBtnVerCliente.ProgramSectionName, objBtnVerCliente.Prompt)
            If objBtnCambiarStatus Is Nothing Then
                Dim savedId As Integer = _TAB_Button.Save(objBtnVerCliente)
                Dim jpgPath As String = Me.GetResourceIcon_Path("BtnCambiarStatus")
                If Not String.IsNullOrEmpty(jpgPath) AndAlso System.IO.File.Exists(jpgPath) Then
                    _TAB_Button.UploadIconImageFile(savedId, jpgPath, LORVAVEX.PROCNASA.GLOBAL.gUsuario.Iniciales)
                End If
            End If

            ' This button has no executable. It runs the statement report whose Id comes from its
            ' report code. MinetraParameters supply the account key and client number as report
            ' filters.
            objBtn = New CLS_ButtonInfo() With {
                .Description = "Estado de Cuenta",
                .ExeFullPath = "",
                .ExeParameters = "",
                .IdConfiguracion = semaphoreInfo.Id,
                .OptionTypeId = _TAB_Report.GetId("cxcEstadoDeCuentaDetalladoSinFactCeros"),
                .MinetraOptionType = CLS_OptionTypeInfo.eMinetraElement.report,
                .ProcessType = CLS_ButtonInfo.eType.sinfReport,
                .ProgramName = CLS_ButtonInfo.eProgramName.semaforo.ToString(),
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.detalleSemaforo.ToString(),
                .Prompt = "Estado de Cuenta",
                .MinetraParameters = "REPORTE.FILTER_RESP01=&CVECTACONTABLE;REPORTE.FILTER_RESP02="";REPORTE.FILTER_RESP03=""; REPORTE.BOOK_ID=21;REPORTE.DOC_NUMBER=&IDCLIENTE;REPORTE.EMAIL_FIELD=EMAIL"
            }

            ' MinetraParameters is a semicolon-separated list of NAME=value pairs mixing
            ' &-prefixed tokens with literal values; the book Id in it is written as a literal,
            ' not looked up like the report Id.
            Dim objButtonInfo_EstadoDeCuenta As CLS_ButtonInfo = _TAB_Button.GetEntityObject(objBtn.ProgramName, objBtn.ProgramSectionName, objBtn.Prompt)
            If objButtonInfo_EstadoDeCuenta Is Nothing Then
                Dim savedId As Integer = _TAB_Button.Save(objBtn)
                Dim jpgPath As String = Me.GetResourceIcon_Path("BtnEstadoCuenta")
                If Not String.IsNullOrEmpty(jpgPath) AndAlso System.IO.File.Exists(jpgPath) Then
                    _TAB_Button.UploadIconImageFile(savedId, jpgPath, LORVAVEX.PROCNASA.GLOBAL.gUsuario.Iniciales)
                End If
            End If

            ' Notas Factura passes &SERIE before &IDFACTURA, the reverse of Cambiar Status, so the
            ' argument order belongs to each stored command line.
            objBtnVerCliente = New CLS_ButtonInfo() With {
                .Description = "Notas Factura",
                .ExeFullPath = "ebook.exe",
                .ExeParameters = "&USR &PASS SEMANOTAFACTURA &SERIE &IDFACTURA",
                .IdConfiguracion = semaphoreInfo.Id,
                .ProcessType = CLS_ButtonInfo.eType.run,
                .ProgramName = CLS_ButtonInfo.eProgramName.semaforo.ToString(),
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.detalleSemaforo.ToString(),
                .Prompt = "Notas Factura"
            }

            Dim objBtnNotasFactura As CLS_ButtonInfo = _TAB_Button.GetEntityObject(objBtnVerCliente.ProgramName, objBtnVerCliente.ProgramSectionName, objBtnVerCliente.Prompt)
            If objBtnNotasFactura Is Nothing Then
                Dim savedId As Integer = _TAB_Button.Save(objBtnVerCliente)
                Dim jpgPath As String = Me.GetResourceIcon_Path("BtnNotasFactura")
                If Not String.IsNullOrEmpty(jpgPath) AndAlso System.IO.File.Exists(jpgPath) Then
                    _TAB_Button.UploadIconImageFile(savedId, jpgPath, LORVAVEX.PROCNASA.GLOBAL.gUsuario.Iniciales)
                End If
            End If

            ' Capturar Pago passes the same account, invoice and balance tokens as Ver Pagos, but
            ' with a different third argument and without &FECHACORTE and &RFC.
            objBtnVerCliente = New CLS_ButtonInfo() With {
                .Description = "Capturar Pago",
                .ExeFullPath = "SINF.exe",
                .ExeParameters = "&USR &PASS PAGOS_CXC_SEMAFORO &CveCtaContable &#Factura &SALDO_PENDIENTE",
                .IdConfiguracion = semaphoreInfo.Id,
                .ProcessType = CLS_ButtonInfo.eType.run,
                .ProgramName = CLS_ButtonInfo.eProgramName.semaforo.ToString(),
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.detalleSemaforo.ToString(),
                .Prompt = "Capturar Pago"
            }

            Dim objBtnCapturarPago As CLS_ButtonInfo = _TAB_Button.GetEntityObject(objBtnVerCliente.ProgramName, objBtnVerCliente.ProgramSectionName, objBtnVerCliente.Prompt)
            If objBtnCapturarPago Is Nothing Then
                Dim savedId As Integer = _TAB_Button.Save(objBtnVerCliente)
                Dim jpgPath As String = Me.GetResourceIcon_Path("BtnCapturarPago")
                If Not String.IsNullOrEmpty(jpgPath) AndAlso System.IO.File.Exists(jpgPath) Then
                    _TAB_Button.UploadIconImageFile(savedId, jpgPath, LORVAVEX.PROCNASA.GLOBAL.gUsuario.Iniciales)
                End If
            End If

            ' Enviar por Email points at the same statement report Id as Estado de Cuenta, but it
            ' is stored as a process rather than a report, and it sets no MinetraParameters.
            objBtn = New CLS_ButtonInfo() With {
                .Description = "Enviar Estados de Cuenta selecionados",
                .ExeFullPath = "",
                .ExeParameters = "",
                .IdConfiguracion = semaphoreInfo.Id,
                .OptionTypeId = _TAB_Report.GetId("cxcEstadoDeCuentaDetalladoSinFactCeros"),
                .MinetraOptionType = CLS_OptionTypeInfo.eMinetraElement.process,
                .ProcessType = CLS_ButtonInfo.eType.process,
                .ProgramName = CLS_ButtonInfo.eProgramName.semaforo.ToString(),
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.detalleSemaforo.ToString(),
                .Prompt = "Enviar por Email"
            }

            Dim objBtnEnviarEstadosCuentaSeleccionados As CLS_ButtonInfo = _TAB_Button.GetEntityObject(objBtn.ProgramName, objBtn.ProgramSectionName, objBtn.Prompt)
            If objBtnEnviarEstadosCuentaSeleccionados Is Nothing Then
                Dim savedId As Integer = _TAB_Button.Save(objBtn)
                Dim jpgPath As String = Me.GetResourceIcon_Path("BtnSendByEmail")
                If Not String.IsNullOrEmpty(jpgPath) AndAlso System.IO.File.Exists(jpgPath) Then
                    _TAB_Button.UploadIconImageFile(savedId, jpgPath, LORVAVEX.PROCNASA.GLOBAL.gUsuario.Iniciales)
                End If
            End If

            ' semaphoreInfo is returned whether it was loaded or newly saved.
            Return semaphoreInfo
        Catch ex As Exception
            ' The log line keeps the method name, but the rethrown Exception carries only
            ' ex.Message, so callers lose the original exception type and stack trace.
            Dim msg As String = String.Format("CLS_SemaphoreBAL.CreateDefaultSemaphoreConfig. Error: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(ex.Message)
        End Try

    End Function

    'en realidad si puede devolver string vacio
    Public Function GetResourceIcon_Path(btnIcon As String) As String
        ' Maps a button key to an embedded bitmap, saves it as a timestamped file in CXCtmp under
        ' ApplicationPath and returns the full path. An unrecognised key returns an empty string,
        ' which the callers test before uploading.
        Try

            Dim temporalPath As String = System.IO.Path.Combine(Me.ApplicationPath, "CXCtmp")
            ' Names use second precision: the key BtnVerPagos gives BtnVerPagos_ followed by a
            ' yyyyMMddHHmmss stamp and .PNG, so two calls for the same key within one second
            ' target the same file.
            Dim templateName As String = String.Format("{0}_{1}.PNG", btnIcon, Format(Now(), "yyyyMMddHHmmss"))
            Dim templateFN As String = System.IO.Path.Combine(temporalPath, templateName)

            ' The folder is created before the key is checked, so even an unknown key leaves
            ' CXCtmp in place.
            If Not System.IO.Directory.Exists(temporalPath) Then
                System.IO.Directory.CreateDirectory(temporalPath)
            End If

            Dim imgToExtract As System.Drawing.Bitmap = Nothing

            Select Case btnIcon
                Case "BtnVerFactura"
                    imgToExtract = My.Resources.Clipboard_Search

                Case "BtnVerPagos"
                    imgToExtract = My.Resources.Cash_Check

                Case "BtnVerCliente"
                    imgToExtract = My.Resources.Clipboard_Check

                Case "BtnEditarPagos"
                    imgToExtract = My.Resources.Clipboard_Edit_2

                Case "BtnCambiarStatus"
                    imgToExtract = My.Resources.draw_24

                Case "BtnEstadoCuenta"
                    imgToExtract = My.Resources.Document_2_Information_2

                Case "BtnNotasFactura"
                    imgToExtract = My.Resources.BtnNotasFactura

                Case "BtnCapturarPago"
                    imgToExtract = My.Resources.Loan

                Case "BtnSendByEmail"
                    imgToExtract = My.Resources.BtnSendByEmail

                Case "FondoCxc"
                    imgToExtract = My.Resources.Fondo_CxC

                Case Else
                    Return ""
            End Select

            ' Using disposes the bitmap once it has been written; only the path is returned.
            Using imgToExtract
                imgToExtract.Save(templateFN)
            End Using
            Return templateFN

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Lookup and creation both key on pName, so a schedule saved here is found by the same name on
    ''' later calls instead of being created again.
    ''' </summary>
    Private Function GetOrCreate_AvanzadaSchedule() As CLS_ScheduleConfigInfo
        Dim pScheduleConfigInfo As CLS_ScheduleConfigInfo = Nothing
        Dim pName As String = "CXCCOBRANZA"
        Dim _TAB_ScheduleConfig As New TAB_SemaphoreConfig.CLS_ScheduleConfigBAL()
        Dim objScheduleConfigInfo As CLS_ScheduleConfigInfo = _TAB_ScheduleConfig.GetScheduleConfig(pName)
        If Not IsNothing(objScheduleConfigInfo) Then
            'Se cargó la agenda del sistema
            pScheduleConfigInfo = objScheduleConfigInfo
        Else
            'No se había creado la agenda del sistema, se crea
            Dim _TAB_Book As New CLS_Book()
            Dim BookId_AgendaSistema As Integer = _TAB_Book.GetId("Agenda_Sistema")

            ' The book counts as found only when GetId is above zero; otherwise creation is
            ' skipped and the result stays Nothing.
            If BookId_AgendaSistema > 0 Then
                ' Create a custom schedule 
                objScheduleConfigInfo = New CLS_ScheduleConfigInfo() With {
                    .BookId = BookId_AgendaSistema,
                    .Code = pName,
                    .Name = pName,
                    .Description = pName,
                    .EsAvanzada = "S",
                    .Help1Id = Me.GetOrCreate_HelpClientesCobranza(),
                    .Help2Id = Me.GetOrCreate_HelpPolizasFacturas(),
                    .CampoFiltroHelp2 = "CveCtaContable",
                    .ValorFiltroHelp2 = "CveCtaContable",
                    .FiltroCadenaHelp2 = "CveCtaContable = [@CveCtaContable]",
                    .IsPublic = False,
                    .SeguimientoAlTerminar = True
                }

                ' The help lookups run while the object is built, before this Save, so they can
                ' insert help records even if saving the schedule then fails. Save's return value
                ' is stored as the schedule Id because the caller reads .Id from the result.
                objScheduleConfigInfo.Id = _TAB_ScheduleConfig.Save(objScheduleConfigInfo)
                pScheduleConfigInfo = objScheduleConfigInfo
            End If
        End If
        Return pScheduleConfigInfo
    End Function

    ''' <summary>
    ''' Gets or creates the client help lookup, matching an existing one by its Description alone.
    ''' Returns 0 when the eClient book is missing, because ret keeps its default value.
    ''' </summary>
    Private Function GetOrCreate_HelpClientesCobranza() As Integer
        Dim pBookName As String = "eClient"
        Dim _TAB_Book As New CLS_Book()
        Dim BookId_Clientes As Integer = _TAB_Book.GetId(pBookName)
        ' The header table name is resolved before the book check, so it is computed even when the
        ' book does not exist.
        Dim BookHeaderTableName_Clientes As String = Functions.GetHeaderTableName(pBookName)
        Dim ret As Integer
        If BookId_Clientes > 0 Then
            Dim _TAB_Help As New CLS_HELP()

            Dim objTabEst As New CLS_TabEstInfo() With {.Description = "AYUDA-ClientesCobranza"}
            ' FindBy receives an object with only Description set; when several records match, the
            ' first one's Id is used.
            Dim objTabEstList As List(Of CLS_TabEstInfo) = _TAB_Help.FindBy(objTabEst)

            If Not objTabEstList Is Nothing AndAlso objTabEstList.Count > 0 Then
                ret = objTabEstList(0).Id
            Else
                ' The object used for the search is filled in and inserted, so the new record
                ' carries the searched Description and is found on the next call.
                objTabEst.Field1 = "NombreComercial"
                objTabEst.Header1 = "NombreComercial"
                objTabEst.Field2 = "RFC"
                objTabEst.Header2 = "RFC"
                objTabEst.Field3 = "num_Doc"
                objTabEst.Header3 = "num_Doc"
                objTabEst.Field4 = "CveCtaContable"
                objTabEst.Header4 = "CveCtaContable"
                objTabEst.Field5 = "Email"
                objTabEst.Header5 = "Email"
                ' Code joins AF4- with the book Id; for example, book Id 7 gives AF4-7.
                objTabEst.Code = String.Format("AF4-{0}", BookId_Clientes.ToString())
                objTabEst.TableName = BookHeaderTableName_Clientes
                ret = _TAB_Help.Insert(objTabEst)
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Same get-or-create steps as GetOrCreate_HelpClientesCobranza, over the ePoliza book and
    ''' keyed on the AYUDA-PolizasFacturas description; it also returns 0 when that book is missing.
    ''' </summary>
    Private Function GetOrCreate_HelpPolizasFacturas() As Integer
        Dim pBookName As String = "ePoliza"
        Dim _TAB_Book As New CLS_Book()
        Dim BookId_Polizas As Integer = _TAB_Book.GetId(pBookName)
        Dim BookHeaderTableName_Polizas As String = Functions.GetHeaderTableName(pBookName)
        Dim ret As Integer
        If BookId_Polizas > 0 Then
            Dim _TAB_Help As New CLS_HELP()

            Dim objTabEst As New CLS_TabEstInfo() With {.Description = "AYUDA-PolizasFacturas"}
            Dim objTabEstList As List(Of CLS_TabEstInfo) = _TAB_Help.FindBy(objTabEst)

            If Not objTabEstList Is Nothing AndAlso objTabEstList.Count > 0 Then
                ret = objTabEstList(0).Id
            Else
                ' Field2 is CveCtaContable, the column named in the schedule's Help2 filter
                ' string, which the client help also exposes as Field4.
                objTabEst.Field1 = "NumReferencia"
                objTabEst.Header1 = "NumReferencia"
                objTabEst.Field2 = "CveCtaContable"
                objTabEst.Header2 = "CveCtaContable"
                objTabEst.Field3 = "DescripCuenta"
                objTabEst.Header3 = "DescripCuenta"
                objTabEst.Field4 = "ReferenciaMovto"
                objTabEst.Header4 = "ReferenciaMovto"
                objTabEst.Field5 = "Cargo"
                objTabEst.Header5 = "Cargo"
                objTabEst.Code = String.Format("AF4-{0}", BookId_Polizas.ToString())
                objTabEst.TableName = BookHeaderTableName_Polizas
                ' Insert's return value is passed back as the help Id, and the schedule stores it
                ' as Help2Id.
                ret = _TAB_Help.Insert(objTabEst)
            End If
        End If
        Return ret
    End Function


End Class
End Namespace
