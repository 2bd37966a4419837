' Looks up, or on first use builds, the stored configuration for the semaphore with code CxC. The
' configuration groups unpaid-invoice reports into three age bands, links them to a schedule and
' attaches seven action buttons. GetOrCreateSemaphoreDefaultConfig is the entry point: it reads
' through GetSemaphoreConfig and calls CreateDefaultSemaphoreConfig only when nothing is stored.
' Creation first resolves a schedule, preferring the advanced schedule from
' GetOrCreate_AvanzadaSchedule, which itself gets or creates its two help lookups. It then saves
' the configuration and each button, keyed to the saved id. Button icons are embedded bitmaps that
' GetResourceIcon_Path writes to the CXCtmp folder under ApplicationPath, so that field should be
' set before creation runs.
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks

Public Class CLS_SemaphoreBAL

    ''' <summary>
    ''' This is the key under which the configuration is fetched, and it is also the Code given to a
    ''' newly created configuration, so both must stay equal for later lookups to find it.
    ''' </summary>
    Public Const SemaphoreCode As String = "CxC"
    Private Const SemaphoreName As String = "CxC Semaforo"

#Region "Class Level Properties"

    'El path de la aplicacion desde donde se llamo por primera vez el proceso
    Public ApplicationPath As String = ""


#End Region

#Region "Get Semaphore Config Methods"


    ''' <summary>
    ''' Returns the stored configuration if one exists; otherwise it creates and saves a default
    ''' one. Creation also inserts buttons, so going through this lookup first keeps repeated calls
    ''' from adding a second set.
    ''' </summary>
    Public Function GetOrCreateSemaphoreDefaultConfig() As CLS_SemaphoreConfigInfo
        Dim semaphoreConfig As CLS_SemaphoreConfigInfo = GetSemaphoreConfig()
        If Not semaphoreConfig Is Nothing Then
            Return semaphoreConfig
        Else
            Return CreateDefaultSemaphoreConfig()
        End If
    End Function

    'Obtiene la configuracion del semaforo
    Public Function GetSemaphoreConfig() As CLS_SemaphoreConfigInfo

        ' Stays Nothing when no configuration is stored under SemaphoreCode, so callers must check
        ' the result.
        Dim result As CLS_SemaphoreConfigInfo = Nothing
        Dim semaforoConfigBAL As New CLS_SemaphoreConfigBAL With {.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString}
        Dim semaphoreConfig As CLS_SemaphoreConfigInfo = semaforoConfigBAL.GetEntityObject(SemaphoreCode)

        If Not semaphoreConfig Is Nothing Then
            result = semaphoreConfig
        Else
            'No existe la configuracion del semaforo
        End If

        Return result
    End Function

    'Crea una nueva configuracion del semaforo.
    Private Function CreateDefaultSemaphoreConfig() As CLS_SemaphoreConfigInfo
        Try

            Dim semaphoreConfig As New CLS_SemaphoreConfigInfo
            Dim semaforoConfigBAL As New CLS_SemaphoreConfigBAL With {.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString}

            'Creamos la agenda para tener quick access
            Dim clienteBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.Client With {.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString}
            ' The default client schedule is fetched or created first, so the configuration has a
            ' fallback ScheduleId even when the advanced schedule cannot be built.
            Dim defaultSchedule As CLS_ScheduleConfigInfo = clienteBAL.GetOrCreateDefaultSchedule()

            'Creamos la agenda para ir a cobranza cxc
            Dim scheduleAvanzada As CLS_ScheduleConfigInfo = GetOrCreate_AvanzadaSchedule()

            Dim reportBal As New CLS_ReportBAL
            ' Report ids are resolved by code: one for all unpaid invoices and one per age band
            ' (up to 30, 31 to 45, and over 45 days), matching the green, yellow and red
            ' descriptions set below.
            Dim idPrincipalReport As Integer = reportBal.GetId("cxcSemaforoFacturasNoPagadasTODAS")
            Dim idGreenReport As Integer = reportBal.GetId("cxcSemaforoFacturasNoPagadasHASTA30DIAS")
            Dim idYellowReport As Integer = reportBal.GetId("cxcSemaforoFacturasNoPagadas31A45DIAS")
            Dim idRedReport As Integer = reportBal.GetId("cxcSemaforoFacturasNoPagadasMASDE45DIAS")

            With semaphoreConfig
                .Code = SemaphoreCode
                .Name = SemaphoreName
                .Description = "CxC Semaforo Descripcion"
                .PrincipalReportId = idPrincipalReport
                .ReportGreenId = idGreenReport
                .DescriptionGreen = "HASTA 30 DIAS"
                .ReportYellowId = idYellowReport
                .DescriptionYellow = "31 A 45 DIAS"
                .ReportRedId = idRedReport
                .DescriptionRed = "MAS DE 45 DIAS"
                .ScheduleId = defaultSchedule.Id
                ' The advanced schedule replaces the default one when it exists. It is Nothing
                ' when the Agenda_Sistema book is missing, and then the default schedule id stays.
                If Not scheduleAvanzada Is Nothing Then .ScheduleId = scheduleAvanzada.Id
                .UsarAgenda = True
            End With

            Dim idConfiguration As Integer = semaforoConfigBAL.Save(semaphoreConfig)
            ' Save reports failure with -1. Every button needs this id as IdConfiguracion, so
            ' creation stops here rather than saving buttons tied to no configuration.
            If idConfiguration = -1 Then Throw New Exception("No se puede insertar la configuración del semáforo de cuentas por cobrar")

            'Creamos los botones por default
            '1. Ver factura
            Dim buttonBal As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_Button
            ' Each of the seven buttons follows the same steps: fill a CLS_ButtonInfo, save it to
            ' get its id, then upload an icon with the current user's initials, but only if
            ' GetResourceIcon_Path returned a path to an existing file.
            Dim buttonInfo As New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo

            With buttonInfo
                .Description = ""
                .ExeFullPath = "efacturas.exe"
                ' ExeParameters is a space-separated string in which words starting with & are
                ' stored as written, alongside literal arguments such as CCB4.
                .ExeParameters = "&USR &PASS CCB4 &#FACTURA &SERIE"
                .IdConfiguracion = idConfiguration
                .ProcessType = CLS_ButtonInfo.eType.Executable
                .ProgramName = CLS_ButtonInfo.eProgramName.eSinf.ToString()
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.eProcess.ToString()
                .Prompt = "Ver Factura"
            End With
            Dim idButton As Integer = buttonBal.Save(buttonInfo)
            Dim resourceIcon_Path As String = GetResourceIcon_Path("BtnVerFactura")
            If Not String.IsNullOrEmpty(resourceIcon_Path) Then
                If IO.File.Exists(resourceIcon_Path) Then
                    buttonBal.UploadIconImageFile(idButton, resourceIcon_Path, PROCNASA.GLOBAL.gUsuario.Iniciales)
                End If
            End If

            '2. Ver Pagos
            buttonBal = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_Button
            buttonInfo = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo

            With buttonInfo
                .Description = ""
                .ExeFullPath = "sinf.exe"
                .ExeParameters = "&USR &PASS PE &CveCtaContable &#Factura &SALDO_PENDIENTE &FECHACORTE &RFC"
                .IdConfiguracion = idConfiguration
                .ProcessType = CLS_ButtonInfo.eType.Executable
                .ProgramName = CLS_ButtonInfo.eProgramName.eSinf.ToString()
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.eProcess.ToString()
                .Prompt = "Ver Pagos"
            End With
            idButton = buttonBal.Save(buttonInfo)
            resourceIcon_Path = GetResourceIcon_Path("BtnVerPagos")
            If Not String.IsNullOrEmpty(resourceIcon_Path) Then
                If IO.File.Exists(resourceIcon_Path) Then
                    buttonBal.UploadIconImageFile(idButton, resourceIcon_Path, PROCNASA.GLOBAL.gUsuario.Iniciales)
                End If
            End If

            '3. Ver Cliente
            buttonBal = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_Button
            buttonInfo = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo

            With buttonInfo
                .Description = "Ver Cliente"
                .ExeFullPath = "ebook.exe"
                .ExeParameters = "&USR &PASS SEMAINTEGRADOR &IDCLIENTE"
                .IdConfiguracion = idConfiguration
                .ProcessType = CLS_ButtonInfo.eType.Executable
                .ProgramName = CLS_ButtonInfo.eProgramName.eSinf.ToString()
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.eProcess.ToString()
                .Prompt = "Ver Cliente"
            End With
            idButton = buttonBal.Save(buttonInfo)
            resourceIcon_Path = GetResourceIcon_Path("BtnVerCliente")
            If Not String.IsNullOrEmpty(resourceIcon_Path) Then
                If IO.File.Exists(resourceIcon_Path) Then
                    buttonBal.UploadIconImageFile(idButton, resourceIcon_Path, PROCNASA.GLOBAL.gUsuario.Iniciales)
                End If
            End If

            '4. Cambiar Status
            buttonBal = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_Button
            buttonInfo = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo

            With buttonInfo
                .Description = "Cambiar Status"
                .ExeFullPath = "ebook.exe"
                .ExeParameters = "&USR &PASS Z &IDFACTURA &SERIE"
                .IdConfiguracion = idConfiguration
                .ProcessType = CLS_ButtonInfo.eType.Executable
                .ProgramName = CLS_ButtonInfo.eProgramName.eSinf.ToString()
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.eProcess.ToString()
                .Prompt = "Cambiar Status"
            End With
            idButton = buttonBal.Save(buttonInfo)
            resourceIcon_Path = GetResourceIcon_Path("BtnCambiarStatus")

            If Not String.IsNullOrEmpty(resourceIcon_Path) Then
                If IO.File.Exists(resourceIcon_Path) Then
                    buttonBal.UploadIconImageFile(idButton, resourceIcon_Path, PROCNASA.GLOBAL.gUsuario.Iniciales)
                End If
            End If

            '5. EstadoDeCuenta
            buttonBal = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_Button
            buttonInfo = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo

            With buttonInfo
                .Description = "Estado de Cuenta"
                ' This button is of the Minetra type and points to a report rather than an
                ' executable, so the executable path and its arguments stay empty.
                .ExeFullPath = ""
                .ExeParameters = ""
                .IdConfiguracion = idConfiguration
                ' OptionTypeId holds the report id converted to text.
                .OptionTypeId = CStr(reportBal.GetId("cxcEstadoDeCuentaDetalladoSinFactCeros"))
                .MinetraOptionType = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.minetraReport
                .ProcessType = CLS_ButtonInfo.eType.Minetra
                .ProgramName = CLS_ButtonInfo.eProgramName.eSinf.ToString()
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.eProcess.ToString()
                .Prompt = "Estado de Cuenta"
                ' MinetraParameters is a list of KEY=VALUE pairs separated by semicolons. Inside
                ' the VB literal each doubled quote produces one quote character, so FILTER_RESP02
                ' and FILTER_RESP03 each receive a single quote. The account filter and the
                ' document number carry the &CVECTACONTABLE and &IDCLIENTE tokens.
                .MinetraParameters = "REPORTE.FILTER_RESP01=&CVECTACONTABLE;REPORTE.FILTER_RESP02="";REPORTE.FILTER_RESP03=""; " & _
                                   "REPORTE.BOOK_ID=21;REPORTE.DOC_NUMBER=&IDCLIENTE;REPORTE.EMAIL_FIELD=EMAIL"
            End With
            idButton = buttonBal.Save(buttonInfo)
            resourceIcon_Path = GetResourceIcon_Path("BtnEstadoCuenta")

            If Not String.IsNullOrEmpty(resourceIcon_Path) Then
                If IO.File.Exists(resourceIcon_Path) Then
                    buttonBal.UploadIconImageFile(idButton, resourceIcon_Path, PROCNASA.GLOBAL.gUsuario.Iniciales)
                End If
            End If


            '6. Notas Factura
            buttonBal = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_Button
            buttonInfo = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo

            With buttonInfo
                .Description = "Notas Factura"
                .ExeFullPath = "ebook.exe"
                .ExeParameters = "&USR &PASS SEMANOTAFACTURA &SERIE &IDFACTURA"
                .IdConfiguracion = idConfiguration
                .ProcessType = CLS_ButtonInfo.eType.Executable
                .ProgramName = CLS_ButtonInfo.eProgramName.eSinf.ToString()
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.eProcess.ToString()
                .Prompt = "Notas Factura"
            End With

            idButton = buttonBal.Save(buttonInfo)
            resourceIcon_Path = GetResourceIcon_Path("BtnNotasFactura")

            If Not String.IsNullOrEmpty(resourceIcon_Path) Then
                If IO.File.Exists(resourceIcon_Path) Then
                    buttonBal.UploadIconImageFile(idButton, resourceIcon_Path, PROCNASA.GLOBAL.gUsuario.Iniciales)
                End If
            End If

            '7. Capturar Pago
            buttonBal = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_Button
            buttonInfo = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo

            With buttonInfo
                .Description = "Capturar Pago"
                .ExeFullPath = "SINF.exe"
                .ExeParameters = "&USR &PASS PAGOS_CXC_SEMAFORO &CveCtaContable &#Factura &SALDO_PENDIENTE"
                .IdConfiguracion = idConfiguration
                .ProcessType = CLS_ButtonInfo.eType.Executable
                .ProgramName = CLS_ButtonInfo.eProgramName.eSinf.ToString()
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.eProcess.ToString()
                .Prompt = "Capturar Pago"
            End With

            idButton = buttonBal.Save(buttonInfo)
            resourceIcon_Path = GetResourceIcon_Path("BtnCapturarPago")

            If Not String.IsNullOrEmpty(resourceIcon_Path) Then
                If IO.File.Exists(resourceIcon_Path) Then
                    buttonBal.UploadIconImageFile(idButton, resourceIcon_Path, PROCNASA.GLOBAL.gUsuario.Iniciales)
                End If
            End If

            ' Callers receive the configuration object that was passed to Save. On any failure the
            ' exception is replaced by a new one that carries only the original message.
            Return semaphoreConfig
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Writes the embedded bitmap for a known button or background key to a PNG file under CXCtmp
    ''' and returns its full path. For an unknown key it returns an empty string, which callers
    ''' treat as no icon, though the folder has already been created by then.
    ''' </summary>
    Public Function GetResourceIcon_Path(btnIcon As String) As String
        Try
            Dim fileTmpFolder As String = IO.Path.Combine(ApplicationPath, "CXCtmp")
            ' For example, BtnVerPagos becomes BtnVerPagos_ followed by a 14-digit yyyyMMddHHmmss
            ' timestamp and .PNG. Two calls for the same key within one second write to the same
            ' file.
            Dim fileTmpName As String = String.Format("{0}_{1}.PNG", btnIcon, Format(Now, "yyyyMMddHHmmss"))
            Dim fileTmpPath As String = IO.Path.Combine(fileTmpFolder, fileTmpName)

            If Not IO.Directory.Exists(fileTmpFolder) Then
                IO.Directory.CreateDirectory(fileTmpFolder)
            End If

            Dim result As Drawing.Bitmap = Nothing

            Select Case btnIcon
                Case "BtnVerFactura"
                    result = My.Resources.Clipboard_Search
                Case "BtnVerPagos"
                    result = My.Resources.Cash_Check
                Case "BtnVerCliente"
                    result = My.Resources.Clipboard_Check
                Case "BtnEditarPagos"
                    result = My.Resources.Clipboard_Edit_2
                Case "BtnCambiarStatus"
                    result = My.Resources.draw_24
                Case "BtnEstadoCuenta"
                    result = My.Resources.Document_2_Information_2
                Case "BtnNotasFactura"
                    result = My.Resources.BtnNotasFactura
                Case "BtnCapturarPago"
                    result = My.Resources.Loan
                Case "FondoCxc"
                    result = My.Resources.Fondo_CxC
                Case Else
                    'Let the control draw like the default way
                    Return ""
            End Select

            ' Using disposes the bitmap as soon as it has been written to disk.
            Using result
                result.Save(fileTmpPath)
            End Using
            Return fileTmpPath
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns the schedule with code CXCCOBRANZA, creating it as an advanced, non-public schedule
    ''' in the Agenda_Sistema book when it is missing. It returns Nothing if that book has no id
    ''' above zero, and the caller then keeps the default schedule.
    ''' </summary>
    Private Function GetOrCreate_AvanzadaSchedule() As CLS_ScheduleConfigInfo
        Dim result As CLS_ScheduleConfigInfo = Nothing

        Dim clientCode As String = "CXCCOBRANZA"
        'Recuperamos la informacion de la agenda
        Dim clientBal As New CLS_ScheduleConfigBAL
        Dim schedule As CLS_ScheduleConfigInfo = clientBal.GetScheduleConfig(clientCode)
        If Not schedule Is Nothing Then
            result = schedule
        Else
            'No existe la agenda, hay que crearla
            Dim bookBAL As New CLS_Book
            Dim clientBookId As Integer = bookBAL.GetId("Agenda_Sistema")

            If clientBookId <= 0 Then
                'No existe el libro agenda
            Else
                'Se crea la entidad
                schedule = New CLS_ScheduleConfigInfo
                With schedule
                    .BookId = clientBookId
                    .Code = clientCode
                    .Name = clientCode
                    .Description = clientCode
                    .EsAvanzada = "S"
                    ' Both help lookups are resolved before saving; either one yields 0 when its
                    ' source book is not found.
                    .Help1Id = GetOrCreate_HelpClientesCobranza()
                    .Help2Id = GetOrCreate_HelpPolizasFacturas()

                    ' The second help is filtered on CveCtaContable, a column that the first help
                    ' also shows, using the [@CveCtaContable] placeholder in its filter string.
                    .CampoFiltroHelp2 = "CveCtaContable"
                    .ValorFiltroHelp2 = "CveCtaContable"
                    .FiltroCadenaHelp2 = "CveCtaContable = [@CveCtaContable]"

                    .IsPublic = False
                    .SeguimientoAlTerminar = True
                End With
                ' The id returned by Save is written back so the caller can store it as the
                ' configuration's ScheduleId.
                schedule.Id = clientBal.Save(schedule)
                result = schedule
            End If

        End If
        Return result
    End Function
    ''' <summary>
    ''' Gets or creates the help entry described as AYUDA-ClientesCobranza over the header table of
    ''' the eClient book and returns its id. It returns 0, the Integer default, when that book is
    ''' not found.
    ''' </summary>
    Private Function GetOrCreate_HelpClientesCobranza() As Integer

        Dim dbName As String = "eClient"
        Dim bookBAL As New CLS_Book
        Dim bookId As Integer = bookBAL.GetId(dbName)
        Dim tableName As String = Functions.GetHeaderTableName(dbName)
        Dim result As Integer

        If bookId > 0 Then
            Dim HELP_DAL As New DataLayer.CLS_HELP
            Dim tabEstFilter As New CLS_TabEstInfo
            tabEstFilter.Description = "AYUDA-ClientesCobranza"
            ' The lookup matches on Description alone and reuses the first match, so existing
            ' duplicates are tolerated and no new entry is added.
            Dim tabEstList As List(Of CLS_TabEstInfo) = HELP_DAL.FindBy(tabEstFilter)

            If Not tabEstList Is Nothing AndAlso tabEstList.Count > 0 Then
                result = tabEstList(0).Id
            Else
                ' The same filter object becomes the record to insert, so it keeps the Description
                ' used in the search and a later call finds it.
                tabEstFilter.Field1 = "NombreComercial"
                tabEstFilter.Header1 = "NombreComercial"
                tabEstFilter.Field2 = "RFC"
                tabEstFilter.Header2 = "RFC"
                tabEstFilter.Field3 = "num_Doc"
                tabEstFilter.Header3 = "num_Doc"
                tabEstFilter.Field4 = "CveCtaContable"
                tabEstFilter.Header4 = "CveCtaContable"
                tabEstFilter.Field5 = "Email"
                tabEstFilter.Header5 = "Email"
                ' Code joins a fixed prefix with the book id; for example, a book id of 7 gives
                ' AF4-7.
                tabEstFilter.Code = String.Format("AF4-{0}", bookId.ToString())
                tabEstFilter.TableName = tableName
                ' Insert is reached through the CLS_TAB_EST type, which this cast requires
                ' CLS_HELP to derive from, and its return value becomes the help id.
                result = DirectCast(HELP_DAL, DataLayer.CLS_TAB_EST).Insert(tabEstFilter)
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Follows the same get-or-create steps as the clients help, but for the AYUDA-PolizasFacturas
    ''' entry over the ePoliza header table, with reference, account, account description, movement
    ''' reference and charge columns. It returns 0 when that book is missing.
    ''' </summary>
    Private Function GetOrCreate_HelpPolizasFacturas() As Integer

        Dim dbName As String = "ePoliza"
        Dim bookBAL As New CLS_Book
        Dim bookId As Integer = bookBAL.GetId(dbName)
        Dim tableName As String = Functions.GetHeaderTableName(dbName)
        Dim result As Integer

        If bookId > 0 Then
            Dim HELP_DAL As New DataLayer.CLS_HELP
            Dim tabEstFilter As New CLS_TabEstInfo
            tabEstFilter.Description = "AYUDA-PolizasFacturas"
            Dim tabEstList As List(Of CLS_TabEstInfo) = HELP_DAL.FindBy(tabEstFilter)

            If Not tabEstList Is Nothing AndAlso tabEstList.Count > 0 Then
                result = tabEstList(0).Id
            Else
                tabEstFilter.Field1 = "NumReferencia"
                tabEstFilter.Header1 = "NumReferencia"
                tabEstFilter.Field2 = "CveCtaContable"
                tabEstFilter.Header2 = "CveCtaContable"
                tabEstFilter.Field3 = "DescripCuenta"
                tabEstFilter.Header3 = "DescripCuenta"
                tabEstFilter.Field4 = "ReferenciaMovto"
                tabEstFilter.Header4 = "ReferenciaMovto"
                tabEstFilter.Field5 = "Cargo"
                tabEstFilter.Header5 = "Cargo"
                tabEstFilter.Code = String.Format("AF4-{0}", bookId.ToString())
                tabEstFilter.TableName = tableName
                result = DirectCast(HELP_DAL, DataLayer.CLS_TAB_EST).Insert(tabEstFilter)
            End If
        End If
        Return result
    End Function
End Class
