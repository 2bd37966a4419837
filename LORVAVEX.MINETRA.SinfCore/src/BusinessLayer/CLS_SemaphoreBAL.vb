' Ensures that the accounts-receivable semaphore configuration with code CxC exists in the eBook
' store, together with an advanced collection schedule, two lookup helps and a fixed set of
' command buttons. It also extracts embedded bitmaps to disk as icons for those buttons.
' GetOrCreateSemaphoreDefaultConfig drives the flow: it reads the configuration by code and
' creates it only when absent. It then checks each button by program, section and prompt and saves
' only the missing ones, so repeated calls add what is missing without duplicating or updating
' stored rows. GetSemaphoreConfig is the read-only counterpart.
Imports System.Drawing
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer

Namespace BusinessLayer

    Public Class CLS_SemaphoreBAL

        ''' <summary>
        ''' Key under which the configuration is stored and found by both public Get methods;
        ''' changing it makes any stored configuration invisible here, and the next GetOrCreate call
        ''' then creates a fresh one.
        ''' </summary>
        Public Const SemaphoreCode As String = "CxC"
        ''' <summary>
        ''' Written only when the configuration is created, so editing it does not rename a
        ''' configuration that already exists.
        ''' </summary>
        Private Const SemaphoreName As String = "CxC Semaforo"

        ''' <summary>
        ''' Base folder for the CXCtmp subfolder where icon files are written; with the default
        ''' empty value, Path.Combine yields the relative path CXCtmp.
        ''' </summary>
        Public ApplicationPath As String = ""

        ''' <summary>
        ''' Always goes through the create path, which returns the stored configuration when one
        ''' exists but still adds any missing buttons, so calling this has database side effects
        ''' even when nothing new is configured.
        ''' </summary>
        Public Function GetOrCreateSemaphoreDefaultConfig() As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SemaphoreConfigInfo
            Return Me.CreateDefaultSemaphoreConfig()
        End Function

        ''' <summary>
        ''' Read-only lookup by SemaphoreCode that returns Nothing when no configuration exists;
        ''' unlike the GetOrCreate path, it never creates schedules, helps or buttons.
        ''' </summary>
        Public Function GetSemaphoreConfig() As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SemaphoreConfigInfo

            Dim _cfg As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SemaphoreConfigInfo = Nothing

            ' si ya existe el semaforo default con la configuracion por defecto entonces retorna el objeto creado
            Dim _semaphoreBal As CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_SemaphoreConfigBAL = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_SemaphoreConfigBAL() With {.ConnectionString = PROCNASA.[GLOBAL].CONFIG.SystemConnectionString}
            Dim _semaphore As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SemaphoreConfigInfo = _semaphoreBal.GetEntityObject(CLS_SemaphoreBAL.SemaphoreCode)
            If _semaphore IsNot Nothing Then
                _cfg = _semaphore
            End If

            Return _cfg
        End Function

        ''' <summary>
        ''' Builds and saves the configuration only when none is stored under SemaphoreCode, then
        ''' runs the button checks in both cases using the new or existing configuration id.
        ''' </summary>
        Private Function CreateDefaultSemaphoreConfig() As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SemaphoreConfigInfo

            Try

                Dim _semaphoreBal As CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_SemaphoreConfigBAL = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_SemaphoreConfigBAL() With {.ConnectionString = PROCNASA.[GLOBAL].CONFIG.SystemConnectionString}
                ' Resolves report codes to ids, both for the semaphore's four reports and for the
                ' two statement buttons further down.
                Dim _reportBal As New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL

                ' buscar el semaforo
                Dim _semaphore As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SemaphoreConfigInfo = _semaphoreBal.GetEntityObject(CLS_SemaphoreBAL.SemaphoreCode)
                Dim _semaphoreId As Integer

                ' The schedules and report ids are fetched only on this branch, so an existing
                ' configuration keeps its current reports and schedule untouched.
                If _semaphore Is Nothing Then
                    _semaphore = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SemaphoreConfigInfo

                    Dim _default_schedule_config As CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ScheduleConfigInfo
                    _default_schedule_config = (New CoreFoundation.eBOOK.BusinessLayer.DefaultBooks.Client With {.ConnectionString = PROCNASA.[GLOBAL].CONFIG.SystemConnectionString}).GetOrCreateDefaultSchedule

                    Dim _advanced_schedule_config As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ScheduleConfigInfo
                    ' Can return Nothing when no Agenda_Sistema book exists; the default schedule
                    ' fetched above then remains the one assigned.
                    _advanced_schedule_config = Me.GetOrCreate_AvanzadaSchedule()

                    ' buscar los reportes que trabajan con los semaforos

                    Dim repId_FacturasNoPagadasTODAS, repId_FacturasNoPagadasHASTA30DIAS, repId_FacturasNoPagadas31A45DIAS, repId_FacturasNoPagadasMASDE45DIAS As Integer

                    ' The principal report covers all unpaid invoices, and the other three split
                    ' them into the age buckets labelled below.
                    repId_FacturasNoPagadasTODAS = _reportBal.GetId("cxcSemaforoFacturasNoPagadasTODAS")
                    repId_FacturasNoPagadasHASTA30DIAS = _reportBal.GetId("cxcSemaforoFacturasNoPagadasHASTA30DIAS")
                    repId_FacturasNoPagadas31A45DIAS = _reportBal.GetId("cxcSemaforoFacturasNoPagadas31A45DIAS")
                    repId_FacturasNoPagadasMASDE45DIAS = _reportBal.GetId("cxcSemaforoFacturasNoPagadasMASDE45DIAS")

                    ' configurar los datos comunes
                    _semaphore.Code = CLS_SemaphoreBAL.SemaphoreCode
                    _semaphore.Name = CLS_SemaphoreBAL.SemaphoreName
                    _semaphore.Description = "CxC Semaforo Descripcion"

                    ' configurar datos de los reportes
                    _semaphore.PrincipalReportId = repId_FacturasNoPagadasTODAS

                    ' The colour descriptions label the buckets: up to 30 days is green, 31 to 45
                    ' is yellow and over 45 is red, each tied to its own report id.
                    _semaphore.ReportGreenId = repId_FacturasNoPagadasHASTA30DIAS
                    _semaphore.DescriptionGreen = "HASTA 30 DIAS"

                    _semaphore.ReportYellowId = repId_FacturasNoPagadas31A45DIAS
                    _semaphore.DescriptionYellow = "31 A 45 DIAS"

                    _semaphore.ReportRedId = repId_FacturasNoPagadasMASDE45DIAS
                    _semaphore.DescriptionRed = "MAS DE 45 DIAS"

                    ' configurar los datos de la agenda

                    ' en este caso se configura la agenda predeterminada creada por el sistema
                    If _default_schedule_config IsNot Nothing Then _semaphore.ScheduleId = _default_schedule_config.Id
                    ' se decidio que el semaforo usara una agenda avanzada
                    If _advanced_schedule_config IsNot Nothing Then _semaphore.ScheduleId = _advanced_schedule_config.Id
                    ' Set even when neither schedule was found, in which case ScheduleId keeps
                    ' whatever value a new CLS_SemaphoreConfigInfo starts with.
                    _semaphore.UsarAgenda = True

                    ' Save returns the new id, which links every button below to this
                    ' configuration; -1 is treated as a failed insert and aborts before any button
                    ' is created.
                    _semaphoreId = _semaphoreBal.Save(_semaphore)
                    If _semaphoreId = -1 Then Throw New Exception("No se puede insertar la configuración del semáforo de cuentas por cobrar")

                Else
                    ' For an existing configuration, its stored id is used so that missing buttons
                    ' still attach to it.
                    _semaphoreId = _semaphore.Id
                End If

                ' crear los botones para acceder al cliente, a las facturas y sus pagos

                Dim _btnBal As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_Button
                ' One entity and one result pair are reused across all button blocks; each block
                ' starts from a new CLS_ButtonInfo so no field leaks from the previous button.
                Dim _btn As CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
                Dim _result_btnId As Integer
                Dim _result_btnIconPath As String


                ' factura 
                _btn = New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
                _btn.Description = ""
                _btn.ExeFullPath = "efacturas.exe"
                ' The ampersand tokens are stored verbatim as part of the parameter string, not
                ' resolved here.
                _btn.ExeParameters = "&USR &PASS CCB4 &#FACTURA &SERIE"
                _btn.IdConfiguracion = _semaphoreId
                _btn.ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.PROCNASA
                With _btn
                    .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.COM_DOCTOS.ToString
                    .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Comandos.ToString
                    .Prompt = "Ver Factura"
                End With

                ' The existence check keys only on program name, section and prompt, not on
                ' IdConfiguracion, so a button with this prompt in COM_DOCTOS/Comandos blocks
                ' creation whichever configuration owns it; fields changed here never reach
                ' buttons already stored.
                If _btnBal.GetEntityObject(_btn.ProgramName, _btn.ProgramSectionName, _btn.Prompt) Is Nothing Then
                    ' The icon is uploaded only right after a successful new save, using the id
                    ' Save returns, so an existing button never gets its icon replaced.
                    _result_btnId = _btnBal.Save(_btn)
                    _result_btnIconPath = Me.GetResourceIcon_Path("BtnVerFactura")
                    ' GetResourceIcon_Path returns an empty string for unknown icon keys, and this
                    ' check then skips the upload instead of failing.
                    If Not String.IsNullOrEmpty(_result_btnIconPath) AndAlso IO.File.Exists(_result_btnIconPath) Then _btnBal.UploadIconImageFile(_result_btnId, _result_btnIconPath, PROCNASA.[GLOBAL].gUsuario.Iniciales)
                End If

                ' pagos
                _btn = New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
                _btn.Description = ""
                _btn.ExeFullPath = "sinf.exe"
                ' Differs from the invoice button in executable, command word and the extra
                ' account, balance, cut-off and RFC tokens.
                _btn.ExeParameters = "&USR &PASS PE &CveCtaContable &#Factura &SALDO_PENDIENTE &FECHACORTE &RFC"
                _btn.IdConfiguracion = _semaphoreId
                _btn.ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.PROCNASA
                With _btn
                    .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.COM_DOCTOS.ToString
                    .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Comandos.ToString
                    .Prompt = "Ver Pagos"
                End With

                If _btnBal.GetEntityObject(_btn.ProgramName, _btn.ProgramSectionName, _btn.Prompt) Is Nothing Then
                    _result_btnId = _btnBal.Save(_btn)
                    _result_btnIconPath = Me.GetResourceIcon_Path("BtnVerPagos")
                    If Not String.IsNullOrEmpty(_result_btnIconPath) AndAlso IO.File.Exists(_result_btnIconPath) Then _btnBal.UploadIconImageFile(_result_btnId, _result_btnIconPath, PROCNASA.[GLOBAL].gUsuario.Iniciales)
                End If

                ' clientes
                _btn = New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
                _btn.Description = "Ver Cliente"
                _btn.ExeFullPath = "ebook.exe"
                ' The client button is the first to set a non-empty Description, like every button
                ' after it.
                _btn.ExeParameters = "&USR &PASS SEMAINTEGRADOR &IDCLIENTE"
                _btn.IdConfiguracion = _semaphoreId
                _btn.ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.PROCNASA
                With _btn
                    .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.COM_DOCTOS.ToString
                    .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Comandos.ToString
                    .Prompt = "Ver Cliente"
                End With

                If _btnBal.GetEntityObject(_btn.ProgramName, _btn.ProgramSectionName, _btn.Prompt) Is Nothing Then
                    _result_btnId = _btnBal.Save(_btn)
                    _result_btnIconPath = Me.GetResourceIcon_Path("BtnVerCliente")
                    If Not String.IsNullOrEmpty(_result_btnIconPath) AndAlso IO.File.Exists(_result_btnIconPath) Then _btnBal.UploadIconImageFile(_result_btnId, _result_btnIconPath, PROCNASA.[GLOBAL].gUsuario.Iniciales)
                End If

                ' cambiar status
                _btn = New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
                _btn.Description = "Cambiar Status"
                _btn.ExeFullPath = "ebook.exe"
                _btn.ExeParameters = "&USR &PASS Z &IDFACTURA &SERIE"
                _btn.IdConfiguracion = _semaphoreId
                _btn.ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.PROCNASA
                With _btn
                    .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.COM_DOCTOS.ToString
                    .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Comandos.ToString
                    .Prompt = "Cambiar Status"
                End With

                If _btnBal.GetEntityObject(_btn.ProgramName, _btn.ProgramSectionName, _btn.Prompt) Is Nothing Then
                    _result_btnId = _btnBal.Save(_btn)
                    _result_btnIconPath = Me.GetResourceIcon_Path("BtnCambiarStatus")
                    If Not String.IsNullOrEmpty(_result_btnIconPath) AndAlso IO.File.Exists(_result_btnIconPath) Then _btnBal.UploadIconImageFile(_result_btnId, _result_btnIconPath, PROCNASA.[GLOBAL].gUsuario.Iniciales)
                End If

                ' estado de cuenta con facturas
                _btn = New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
                _btn.Description = "Estado de Cuenta"
                ' A MINETRA button runs no executable; it opens the report whose id is in
                ' OptionTypeId, so the exe fields are left empty.
                _btn.ExeFullPath = ""
                _btn.ExeParameters = ""
                _btn.IdConfiguracion = _semaphoreId
                _btn.OptionTypeId = _reportBal.GetId("cxcEstadoDeCuentaDetalladoSinFactCeros")
                _btn.MinetraOptionType = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.Reporte
                _btn.ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.MINETRA
                With _btn
                    .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.COM_DOCTOS.ToString
                    .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Comandos.ToString
                    .Prompt = "Estado de Cuenta"
                    ' Semicolon-separated KEY=value pairs; each doubled quote inside the VB
                    ' literal becomes one quote character in the stored text, and the space before
                    ' REPORTE.BOOK_ID is stored as written.
                    .MinetraParameters = "REPORTE.FILTER_RESP01=&CVECTACONTABLE;REPORTE.FILTER_RESP02="";REPORTE.FILTER_RESP03=""; REPORTE.BOOK_ID=21;REPORTE.DOC_NUMBER=&IDCLIENTE;REPORTE.EMAIL_FIELD=EMAIL"
                End With

                If _btnBal.GetEntityObject(_btn.ProgramName, _btn.ProgramSectionName, _btn.Prompt) Is Nothing Then
                    _result_btnId = _btnBal.Save(_btn)
                    _result_btnIconPath = Me.GetResourceIcon_Path("BtnEstadoCuenta")
                    If Not String.IsNullOrEmpty(_result_btnIconPath) AndAlso IO.File.Exists(_result_btnIconPath) Then _btnBal.UploadIconImageFile(_result_btnId, _result_btnIconPath, PROCNASA.[GLOBAL].gUsuario.Iniciales)
                End If

                ' NASACONTACTOS: Integracion con Semanota
                '----------------------------------------------

                ' NOTAS DE LA FACTURA
                _btn = New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
                _btn.Description = "Notas Factura"
                _btn.ExeFullPath = "ebook.exe"
                ' Passes the series before the invoice id, the reverse of the Cambiar Status
                ' button's order.
                _btn.ExeParameters = "&USR &PASS SEMANOTAFACTURA &SERIE &IDFACTURA"
                _btn.IdConfiguracion = _semaphoreId
                _btn.ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.PROCNASA
                With _btn
                    .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.COM_DOCTOS.ToString
                    .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Comandos.ToString
                    .Prompt = "Notas Factura"
                End With

                If _btnBal.GetEntityObject(_btn.ProgramName, _btn.ProgramSectionName, _btn.Prompt) Is Nothing Then
                    _result_btnId = _btnBal.Save(_btn)
                    _result_btnIconPath = Me.GetResourceIcon_Path("BtnNotasFactura")
                    If Not String.IsNullOrEmpty(_result_btnIconPath) AndAlso IO.File.Exists(_result_btnIconPath) Then _btnBal.UploadIconImageFile(_result_btnId, _result_btnIconPath, PROCNASA.[GLOBAL].gUsuario.Iniciales)
                End If
                'NASACONTACTOS

                'Nuevo Pago
                _btn = New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
                _btn.Description = "Capturar Pago"
                _btn.ExeFullPath = "SINF.exe"
                ' Same account, invoice and balance tokens as the Ver Pagos button, but a
                ' different command word and no cut-off date or RFC.
                _btn.ExeParameters = "&USR &PASS PAGOS_CXC_SEMAFORO &CveCtaContable &#Factura &SALDO_PENDIENTE"
                _btn.IdConfiguracion = _semaphoreId
                _btn.ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.PROCNASA
                With _btn
                    .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.COM_DOCTOS.ToString
                    .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Comandos.ToString
                    .Prompt = "Capturar Pago"
                End With

                If _btnBal.GetEntityObject(_btn.ProgramName, _btn.ProgramSectionName, _btn.Prompt) Is Nothing Then
                    _result_btnId = _btnBal.Save(_btn)
                    _result_btnIconPath = Me.GetResourceIcon_Path("BtnCapturarPago")
                    If Not String.IsNullOrEmpty(_result_btnIconPath) AndAlso IO.File.Exists(_result_btnIconPath) Then _btnBal.UploadIconImageFile(_result_btnId, _result_btnIconPath, PROCNASA.[GLOBAL].gUsuario.Iniciales)
                End If

                ' enviar estado de cuenta por email
                _btn = New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
                _btn.Description = "Enviar Estados de Cuenta selecionados"
                _btn.ExeFullPath = ""
                _btn.ExeParameters = ""
                _btn.IdConfiguracion = _semaphoreId
                ' Uses the same report as the Estado de Cuenta button but with the EMAIL process
                ' type; the different prompt lets both buttons exist side by side.
                _btn.OptionTypeId = _reportBal.GetId("cxcEstadoDeCuentaDetalladoSinFactCeros")
                _btn.MinetraOptionType = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.Reporte
                _btn.ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.EMAIL
                With _btn
                    .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.COM_DOCTOS.ToString
                    .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Comandos.ToString
                    .Prompt = "Enviar por Email"
                End With

                If _btnBal.GetEntityObject(_btn.ProgramName, _btn.ProgramSectionName, _btn.Prompt) Is Nothing Then
                    _result_btnId = _btnBal.Save(_btn)
                    _result_btnIconPath = Me.GetResourceIcon_Path("BtnSendByEmail")
                    If Not String.IsNullOrEmpty(_result_btnIconPath) AndAlso IO.File.Exists(_result_btnIconPath) Then _btnBal.UploadIconImageFile(_result_btnId, _result_btnIconPath, PROCNASA.[GLOBAL].gUsuario.Iniciales)
                End If

                ' botón para enviar por lote los estados de cuenta
                _btn = New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo
                _btn.Description = "Envío masivo estados de cuenta selecionados"
                _btn.ExeFullPath = "SINF.exe"
                ' Unlike the email button above, this one launches SINF.exe with the account and
                ' email tokens instead of referencing a report.
                _btn.ExeParameters = "&USR &PASS EECPC &CVECTACONTABLE &EMAIL"
                _btn.IdConfiguracion = _semaphoreId
                _btn.ProcessType = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eType.PROCNASA
                With _btn
                    .ProgramName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eProgramName.COM_DOCTOS.ToString
                    .ProgramSectionName = CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo.eSectionProgramName.Comandos.ToString
                    .Prompt = "Envío masivo Edo Cta"
                End With

                If _btnBal.GetEntityObject(_btn.ProgramName, _btn.ProgramSectionName, _btn.Prompt) Is Nothing Then
                    _result_btnId = _btnBal.Save(_btn)
                    ' Reuses the BtnSendByEmail icon; each call writes its own timestamped file,
                    ' so the two uploads read separate copies of the same bitmap.
                    _result_btnIconPath = Me.GetResourceIcon_Path("BtnSendByEmail")
                    If Not String.IsNullOrEmpty(_result_btnIconPath) AndAlso IO.File.Exists(_result_btnIconPath) Then _btnBal.UploadIconImageFile(_result_btnId, _result_btnIconPath, PROCNASA.[GLOBAL].gUsuario.Iniciales)
                End If

                ' Returns the stored configuration when one existed, otherwise the object
                ' populated and saved above.
                Return _semaphore

            Catch ex As Exception

                ' Any failure, including the -1 save result, reaches the caller as a new exception
                ' carrying only the original message.
                Throw New Exception(ex.Message)

            End Try

        End Function

        ''' <summary>
        ''' Maps a button key to an embedded bitmap, writes it as a timestamped file under CXCtmp
        ''' and returns that path; unknown keys return an empty string and write nothing.
        ''' </summary>
        Public Function GetResourceIcon_Path(btnIcon As String) As String

            Try

                Dim carpeta As String = IO.Path.Combine(Me.ApplicationPath, "CXCtmp")
                ' For example, BtnVerPagos yields BtnVerPagos_ followed by a 14-digit timestamp
                ' and .PNG inside CXCtmp.
                Dim archivo_temp As String = String.Format("{0}_{1}.PNG", btnIcon, Format(Now(), "yyyyMMddHHmmss"))
                Dim path_filename_temp As String = IO.Path.Combine(carpeta, archivo_temp)

                ' The folder is created before the key is checked, so even an unknown key leaves
                ' an empty CXCtmp folder behind.
                If Not IO.Directory.Exists(carpeta) Then
                    IO.Directory.CreateDirectory(carpeta)
                End If

                Dim icon_original As Bitmap = Nothing

                Select Case btnIcon

                    Case "BtnVerFactura" : icon_original = My.Resources.Clipboard_Search
                    Case "BtnVerPagos" : icon_original = My.Resources.Cash_Check
                    Case "BtnVerCliente" : icon_original = My.Resources.Clipboard_Check
                    Case "BtnEditarPagos" : icon_original = My.Resources.Clipboard_Edit_2
                    Case "BtnCambiarStatus" : icon_original = My.Resources.draw_24
                    Case "BtnEstadoCuenta" : icon_original = My.Resources.Document_2_Information_2
                    Case "BtnNotasFactura" : icon_original = My.Resources.BtnNotasFactura
                    Case "BtnCapturarPago" : icon_original = My.Resources.Loan
                    Case "BtnSendByEmail" : icon_original = My.Resources.BtnSendByEmail
                    Case "FondoCxc" : icon_original = My.Resources.Fondo_CxC
                    ' Returning here skips the save and the dispose, which is needed because
                    ' icon_original is still Nothing.
                    Case Else : Return ""

                End Select

                ' The Finally block disposes the bitmap whether or not Save throws, and the file
                ' path is returned only after a successful save.
                Try
                    icon_original.Save(path_filename_temp)
                Finally
                    icon_original.Dispose()
                End Try

                Return path_filename_temp

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Finds the CXCCOBRANZA schedule or creates it on the Agenda_Sistema book, wiring the
        ''' client help as the first lookup and the journal-entry help as the second.
        ''' </summary>
        Private Function GetOrCreate_AvanzadaSchedule() As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ScheduleConfigInfo

            Dim _result As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ScheduleConfigInfo = Nothing
            ' One string serves as the lookup key and as the new schedule's Code, Name and
            ' Description, so a later lookup by this name finds the created schedule.
            Dim _scheduleName As String = "CXCCOBRANZA"

            Dim _scheduleBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ScheduleConfigBAL
            ' An existing schedule is returned as stored; its helps and filters are not checked or
            ' refreshed.
            Dim _schedule As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ScheduleConfigInfo = _scheduleBAL.GetScheduleConfig(_scheduleName)

            If _schedule IsNot Nothing Then
                _result = _schedule
            Else
                ' buscar el libro que se usará para esta agenda
                Dim _bookId As Integer = (New CoreFoundation.eBOOK.BusinessLayer.CLS_Book).GetId("Agenda_Sistema")

                ' If there is no Agenda_Sistema book, nothing is created and Nothing is returned,
                ' and the caller then keeps the default schedule instead.
                If _bookId > 0 Then

                    ' crear una configuracion para esta agenda avanzada de cobranza
                    _schedule = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ScheduleConfigInfo
                    _schedule.BookId = _bookId
                    _schedule.Code = _scheduleName
                    _schedule.Name = _scheduleName
                    _schedule.Description = _scheduleName
                    ' The flag is stored as the text S rather than a Boolean.
                    _schedule.EsAvanzada = "S"

                    ' 1.- configurar la ayuda para que despliegue los clientes para cobranza
                    _schedule.Help1Id = Me.GetOrCreate_HelpClientesCobranza
                    ' Help1Id is assigned first, so the client help is found or created before the
                    ' journal-entry help; either call yields 0 when its book is missing.
                    _schedule.Help2Id = Me.GetOrCreate_HelpPolizasFacturas
                    _schedule.CampoFiltroHelp2 = "CveCtaContable"
                    _schedule.ValorFiltroHelp2 = "CveCtaContable"
                    ' The filter names CveCtaContable, a column both helps expose (Field4 in the
                    ' client help, Field2 in the journal-entry help).
                    _schedule.FiltroCadenaHelp2 = "CveCtaContable = [@CveCtaContable]"

                    _schedule.IsPublic = False
                    _schedule.SeguimientoAlTerminar = True

                    ' salvar
                    _schedule.Id = _scheduleBAL.Save(_schedule)

                    _result = _schedule
                End If

            End If

            Return _result
        End Function

        ''' <summary>
        ''' Returns the id of the client lookup help, creating it on the eClient book if none is
        ''' found by description; returns 0 when that book is missing.
        ''' </summary>
        Private Function GetOrCreate_HelpClientesCobranza() As Integer

            ' buscar el objeto en ebook que tiene sus datos para la ayuda
            Dim _objetoName As String = "eClient"
            Dim _bookId As Integer = (New CoreFoundation.eBOOK.BusinessLayer.CLS_Book).GetId(_objetoName)

            ' Computed before the book check but used only when a new help is inserted.
            Dim _tableName As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(_objetoName)

            If _bookId > 0 Then
                ' buscar si esta ayuda ya existe
                Dim _tabestBAL As New CoreFoundation.eBook.DataLayer.CLS_HELP()
                Dim _tabest As New CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo
                _tabest.Description = "AYUDA-ClientesCobranza"
                ' The probe entity has only Description set, and the same object is filled in and
                ' inserted when nothing matches.
                Dim _tabestList As List(Of CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo) = _tabestBAL.FindBy(_tabest)
                Dim _tabestId As Integer

                If _tabestList IsNot Nothing AndAlso _tabestList.Count > 0 Then
                    ' When several helps share this description, the first one returned is used.
                    _tabestId = _tabestList(0).Id
                Else

                    ' crear la configuracion de la tabla de esta ayuda
                    _tabest.Field1 = "NombreComercial"
                    _tabest.Header1 = "NombreComercial"

                    _tabest.Field2 = "RFC"
                    _tabest.Header2 = "RFC"

                    _tabest.Field3 = "num_Doc"
                    _tabest.Header3 = "num_Doc"

                    _tabest.Field4 = "CveCtaContable"
                    _tabest.Header4 = "CveCtaContable"

                    _tabest.Field5 = "Email"
                    _tabest.Header5 = "Email"

                    ' The code joins a fixed prefix with the book id, so a book id of 12 gives
                    ' AF4-12.
                    _tabest.Code = String.Format("AF4-{0}", _bookId.ToString)
                    _tabest.TableName = _tableName

                    _tabestId = _tabestBAL.Insert(_tabest)

                End If

                Return _tabestId
            Else
                ' Returning Nothing from an Integer function yields 0, and that 0 ends up in the
                ' schedule's Help1Id.
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' Same find-or-create pattern as the client help, keyed on its own description over the
        ''' ePoliza book, with five journal-entry columns ending in the Cargo amount.
        ''' </summary>
        Private Function GetOrCreate_HelpPolizasFacturas() As Integer

            ' buscar el objeto en ebook que tiene sus datos para la ayuda
            Dim _objetoName As String = "ePoliza"
            Dim _bookId As Integer = (New CoreFoundation.eBOOK.BusinessLayer.CLS_Book).GetId(_objetoName)

            Dim _tableName As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(_objetoName)

            If _bookId > 0 Then
                ' buscar si esta ayuda ya existe
                Dim _tabestBAL As New CoreFoundation.eBook.DataLayer.CLS_HELP()
                Dim _tabest As New CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo
                _tabest.Description = "AYUDA-PolizasFacturas"
                Dim _tabestList As List(Of CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo) = _tabestBAL.FindBy(_tabest)
                Dim _tabestId As Integer

                If _tabestList IsNot Nothing AndAlso _tabestList.Count > 0 Then
                    ' When several helps share this description, the first one returned is used.
                    _tabestId = _tabestList(0).Id
                Else

                    ' crear la configuracion de la tabla de esta ayuda
                    _tabest.Field1 = "NumReferencia"
                    _tabest.Header1 = "NumReferencia"

                    _tabest.Field2 = "CveCtaContable"
                    _tabest.Header2 = "CveCtaContable"

                    _tabest.Field3 = "DescripCuenta"
                    _tabest.Header3 = "DescripCuenta"

                    _tabest.Field4 = "ReferenciaMovto"
                    _tabest.Header4 = "ReferenciaMovto"

                    _tabest.Field5 = "Cargo"
                    _tabest.Header5 = "Cargo"

                    ' Uses the same prefix as the client help, so the two helps' codes differ only
                    ' by their book id.
                    _tabest.Code = String.Format("AF4-{0}", _bookId.ToString)
                    _tabest.TableName = _tableName

                    _tabestId = _tabestBAL.Insert(_tabest)
                End If

                Return _tabestId
            Else
                ' As in the client help, Nothing becomes 0 here and is stored as the schedule's
                ' Help2Id.
                Return Nothing
            End If

        End Function

    End Class

End Namespace
