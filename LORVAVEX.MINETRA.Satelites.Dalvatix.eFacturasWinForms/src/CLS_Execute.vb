' Lets an outside caller run one e-invoicing option by key. ExecuteOption splits a space-separated
' argument string and passes it to Login, then dispatches on OptionKey to a Perform method that
' opens the matching form, and finally wraps the outcome in a Response built by
' GetResponseFromString. Login has to succeed first: it loads the shared CONFIG, checks the
' database connection, sets the gSystemConfig directories, loads gUsuario and fills OptionKey and
' ParameterList from the tokens. The Perform methods share module-level state through MOD_General,
' chiefly gGeneralConfig, which several of them reload before choosing a form. ValidaSeries,
' ValidaCertificado and VerificaVersion3 gate the forms and show a message box when they refuse.
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer
Imports LORVAVEX.PROCNASA.[GLOBAL]

''' <summary>
''' Esta clase se utiliza para validar parametros de entrada asi como para hacer
''' La invocacion a las diferentes opciones identificadas con claves de Bookmap
''' cuando la ejecucion se realiza externamente.
''' </summary>
''' <remarks></remarks>
Public Class CLS_Execute

#Region "Atributos"
    ''' <summary>
    ''' Option key taken from the third argument token by Login, and the value ExecuteOption's
    ''' Select Case dispatches on. It lives on the instance, so it holds the last key read.
    ''' </summary>
    Private _OptionKey As String
    ''' <summary>
    ''' Tokens after the option key. Login creates the list only when it sees more than three
    ''' tokens. Otherwise the list keeps its earlier value, which is Nothing on a fresh instance.
    ''' </summary>
    Private _ParameterList As List(Of String)

    ''' <summary>
    ''' Last response built by ExecuteOption. Every branch overwrites it before it is returned.
    ''' </summary>
    Private ResponseSZ As New PROCNASA.BusinessLayer.CLS_ServerZeroClient.Response
    ''' <summary>
    ''' First field of the response built on failure. Successful branches put 0 there instead.
    ''' </summary>
    Private IDbitacora As String = "1"
#End Region

#Region "Propiedades"

    Public Property OptionKey() As String
        Get
            Return _OptionKey
        End Get
        Set(ByVal value As String)
            _OptionKey = value
        End Set
    End Property
    Public Property ParameterList() As List(Of String)
        Get
            Return _ParameterList
        End Get
        Set(ByVal value As List(Of String))
            _ParameterList = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Prepares the process and parses the argument tokens. It returns an empty string when
    ''' everything is set, or a message for the first failure. The expected order is two user
    ''' tokens, then the option key, then option parameters. For example, tokens u, p, CCB2, R give
    ''' OptionKey CCB2 and a ParameterList holding R. Any exception becomes its message as the
    ''' return value, so callers only test for a non-empty string.
    ''' </summary>
    Public Function Login(ByVal Parameters() As String, ByVal Path As String) As String
        Try
            ' Global product name, set on every call before any configuration is read.
            SateliteProductName = "Dalvatix"

            ' Leendo la configuracion actual del sistema
            If CONFIG Is Nothing OrElse String.IsNullOrEmpty(CONFIG.SystemConnectionString) Then
                ' Configuration is read only when none is loaded yet or it has no system
                ' connection string, so later calls in the same process reuse the first one. The
                ' three CONN_STRING values are copied from the freshly read configuration, and the
                ' system key is fixed to eFact.
                CONFIG = New PROCNASA.BusinessLayer.CLS_Config99("Lorvavex", Path)
                CONFIG.Read()
                CONFIG.CONN_STRING_SIST = CONFIG.EstuderConnectionString
                CONFIG.CONN_STRING_PASS = CONFIG.PassConnectionString
                CONFIG.CONN_STRING_BOOK = CONFIG.SystemConnectionString
                CONFIG.CLAVE_SISTEMA = "eFact"
            End If

            'Leendo la correspondiente cadena de conexion
            If Not PROCNASA.DataAccess.SqlHelper.VerifyDatabaseConnection(CONFIG.SystemConnectionString) Then
                ' Stops before any user lookup when the system connection string cannot reach its
                ' database. The message names the project from the configuration.
                Return String.Format("No fue posible conectarse con los datos de conexion: {0}", CONFIG.ProjectName)
            End If

            ' Directory settings are applied only after the connection check passes and before the
            ' user is loaded.
            SetInitialParamters()

            ' Estableciendo parametros de usuario
            If Parameters.Length > 1 Then
                ' Needs at least two tokens. The first two are checked together, and only the
                ' first is used to load the global user.
                If PROCNASA.Classes.CLS_USUARIO.ExistUsuario_(Parameters(0), Parameters(1)) Then
                    gUsuario = PROCNASA.Classes.CLS_USUARIO.GetUsuaurioByLogin_(Parameters(0))
                Else
                    Return "El usuario especificado no existe, favor de verificar los datos."
                End If
            Else
                ' Reached when fewer than two tokens were passed.
                Return "No se establecieron los datos de usuario"
            End If

            ' Validando si se trata de una invocacion a una opcion especifi.
            If Parameters.Length > 2 Then
                ' The third token becomes the option key without any check here. ExecuteOption
                ' rejects an unknown key later.
                OptionKey = Parameters(2)
                ' Cargando lista de parametros
                If Parameters.Length > 3 Then
                    ParameterList = New List(Of String)
                    ' Copies tokens from index 3 to the end in order, so ParameterList(0) is the
                    ' fourth token.
                    For I = 3 To Parameters.Length - 1
                        ParameterList.Add(Parameters(I))
                    Next
                End If
            Else
                ' With exactly two tokens the user is already loaded into gUsuario, but no option
                ' can run.
                Return "No se ha especificado la opción a ejecutar"
            End If

            ' The empty string is the success signal that ExecuteOption tests.
            Return String.Empty
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Private Sub StartSubProcesses()
        Try
            Dim facturasBAL = New BusinessLayer.CLS_FoliosConsumidos_BAL

            ' Sending Folios Information to Sat Central
            facturasBAL.SendFoliosToCentral()

        Catch ex As Exception
            Console.WriteLine("SubProcesses: {0}", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the module name and the application and temporary directories in gSystemConfig. Both
    ''' directories are built from the current working directory, not from the executable's
    ''' location, and each ends in a backslash. For a working directory D, the temporary directory
    ''' becomes D\eFactTMP\. Errors are shown in a message box and not returned, so Login carries on
    ''' after a failure here.
    ''' </summary>
    Public Sub SetInitialParamters()
        Try
            MOD_General.gSystemConfig.ModuleName = "eFact"
            MOD_General.gSystemConfig.ApplicationDirectory = System.Environment.CurrentDirectory & "\"
            MOD_General.gSystemConfig.TempDirectory = System.Environment.CurrentDirectory & "\" & "eFactTMP" & "\"
        Catch ex As Exception
            MessageBox.Show(String.Format("SetInitialParameters: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Runs Login on the space-split args, dispatches on OptionKey and returns a Response. Success
    ''' yields OK True, description OK and 0 as the first field. Any failure, including a failed
    ''' Login or an unknown key, is caught and becomes a Response with OK False, IDbitacora as the
    ''' first field and the exception message as the description. Each branch returns once its form
    ''' call returns; for modal forms that is when the user closes them.
    ''' </summary>
    Public Function ExecuteOption(ByVal Id As String, ByVal args As String, path As String)
        Try
            ' Both stay empty in every branch that uses them, so the called forms receive empty
            ' operation and series values.
            Dim ViewOperation As String = "" 'RADC100010
            Dim ViewSeries As String = ""   'RADC110021

            ' Splits on a single space, so two spaces in a row produce an empty token and shift
            ' every later position. Login receives this same array.
            Dim ArgsList() As String = args.Split(" ")

            ' Retornando error en caso de ocurrir.
            Dim Result As String = Login(ArgsList, path)
            ' A non-empty Login message is thrown so that the Catch below builds the failure
            ' response from it.
            If Not String.IsNullOrEmpty(Result) Then
                Throw New Exception(Result)
            End If

            ' Process

            Select Case OptionKey
                Case "AA"
                    ' These branches pass Nothing for the parent form or the startup arguments.
                    ' The form therefore opens on its own, and no URLDOC documentation link is
                    ' read.
                    Me.PerformMenuCompania(Nothing)
                    ' The success string has ten pipe-separated fields: 0, true, OK and seven
                    ' empty ones. That is exactly the count GetResponseFromString needs to fill
                    ' its row.
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "AB"
                    Me.PerformMenuTipoOperacion(Nothing)
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "AC"
                    Me.PerformMenuSucursales(Nothing)
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "AD"
                    Me.PerformMenuCertificado(Nothing, Nothing)
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "AE"
                    Me.PerformMenuSeries(Nothing, Nothing)
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "AE3"
                    Me.PerformMenuFolios(Nothing, Nothing)
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "AF"
                    Me.PerformMenuCorreoTemplate(Nothing, Nothing)
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "AG"
                    Me.PerformMenuFormatoImpresion(Nothing)
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "AH"
                    Me.PerformMenuAddendasCfg(Nothing)
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "AAJ"
                    Me.PerformReglasDeImpresion(Nothing)
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "AAK"
                    Me.PerformMenuGeneralConfig(Nothing)
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                '==================================================================================
                ' Inicia implementacion de opciones migradas de Estudar 20190923
                Case "AAL"
                    ' Estatus de Configuracion de Folios [xFEC790010]=> AAL
                    Using frmx As New xFEC790010
                        ' The modal form is opened directly. Using disposes it once it closes,
                        ' before the success response is built.
                        frmx.ShowDialog()
                    End Using
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "CCB"
                    ' PerformMenuComprobantesEmitidos calls Show even without a parent. This
                    ' branch therefore reports success as soon as the form is displayed, not when
                    ' it closes. When no series exists nothing is shown, and success is still
                    ' reported.
                    Me.PerformMenuComprobantesEmitidos(Nothing, "")
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "BB"
                    Me.PerformMenuProductos()
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "CA"
                    ' The Shared method is called without Me. Its DialogResult is discarded, so
                    ' cancelling the operation still yields a success response.
                    PerformMenuNuevaOperacion(ViewOperation, ViewSeries)
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "CCB2"
                    ' Facturas X cliente [xFEC570010]=> CCB2
                    Dim RFCClient As String = ""
                    ' ArgsList(3) is the first token after the option key, the same value as
                    ' ParameterList(0). Without it RFCClient stays empty, and the form's RFCClient
                    ' is left unset.
                    If ArgsList.Count > 3 Then
                        RFCClient = ArgsList(3)
                    End If

                    Me.PerformFacturasxClient(Nothing, RFCClient)
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "CCA"
                    ' As in the CCC branch below, the form opens modally only when at least one
                    ' series exists.
                    Me.PerformMenuPendientesPorEnviar(Nothing, ViewOperation, ViewSeries)
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "CCC"
                    Me.PerformMenuComprobantesCancelados(Nothing, ViewOperation, ViewSeries)
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "CCAB"
                    ' Facturacion Fija [xFEC800010]=> CCAB
                    Using frmx As New xFEC800010
                        frmx.ShowDialog()
                    End Using
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "CCACD"
                    ' Facturacion Fija [xFEC810010]=> CCACD
                    Me.PerfomFacturacionFija1()

                    ' Retornando resultado exitoso
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "CCD"
                    Me.PerformMenuArchicoSat(Nothing)
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "DC"
                    ' Execute Dalvatix Checker Klon [xFEC820010]=> DC
                    ExecuteDalvatixChkK()
                    ' Retornando resultado exitoso
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                ' A folio form opens only when some series reaches the threshold in
                ' PerformChecarFolioss. Otherwise nothing appears, and success is still returned.
                Case "CHECARFOLIOS"
                    ' Ejecutar el checador de folios
                    PerformChecarFolioss()
                    ' Retornando el resultado exitoso
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "DIJ"
                    ' Configuración de plantillas
                    perfromMailTemplateRulerss()
                    ' Retornando el resultado exitoso
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "XFER130010"
                    ' CAPTURA DE RESTRICCIONES DE {xFER130010}
                    ' Capturando las restricciones de Facturación Electrónica (eFact_Restricciones)
                    PerformMenuRestricciones(Nothing)
                    ' Retornando el resultado exitoso
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                ' The form opens only when series are configured. Otherwise a message is shown and
                ' success is still reported.
                Case "XFEC8400"
                    PerformPreFacturasFijas(Nothing)
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                Case "XFEC760010"
                    PerformMenuSalidaInventario(Nothing)
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))

                ' Key 76 opens xFEC760010 directly as a modal form.
                Case "76"
                    Using frmx As New xFEC760010
                        frmx.ShowDialog()
                    End Using
                    ResponseSZ = GetResponseFromString(String.Format("{0}|true|OK|||||||", 0))
                Case Else
                    ' Any key not listed above becomes a failure response through the Catch, with
                    ' the key shown in brackets.
                    Throw New Exception(String.Format("La opción especificada [{0}] no existe", OptionKey))
            End Select

            ' Retornando resultado exitoso
            Return ResponseSZ

        Catch ex As Exception
            ' Boolean False formats as the text False. GetResponseFromString compares that against
            ' true, so it maps to OK False. A message containing a pipe is split further, and
            ' Description then keeps only the text before the first pipe.
            ResponseSZ = GetResponseFromString(String.Format("{0}|{1}|{2}|||||||", IDbitacora, False, ex.Message))
            Return ResponseSZ
        End Try
    End Function

    ''' <summary>
    ''' Parses a pipe-separated string into a Response. Field 1 equal to the lowercase text true
    ''' sets OK, and field 2 becomes Description. The first ten fields are stored as one DataTable
    ''' row with columns Campo1 to Campo10, serialized as DataSet XML into Data. With fewer than ten
    ''' fields the Response keeps its default values and Data is left unset. Fields beyond the tenth
    ''' are ignored.
    ''' </summary>
    Private Function GetResponseFromString(ByVal _result As String) As PROCNASA.BusinessLayer.CLS_ServerZeroClient.Response
        Dim oResponse As New PROCNASA.BusinessLayer.CLS_ServerZeroClient.Response

        Try
            Dim _fields = _result.Split("|")

            If (_fields.Length >= 10) Then
                oResponse.OK = IIf(_fields(1) = "true", True, False)
                oResponse.Description = _fields(2)
                Dim dtResponse = New DataTable("Response")

                ' Column names run from 1 to 10, while the row below is filled by zero-based index
                ' 0 to 9. Field 0 therefore lands in Campo1, and field 9 in Campo10.
                For Each Index As Integer In Enumerable.Range(1, 10)
                    dtResponse.Columns.Add(String.Format("Campo{0}", Index.ToString), GetType(String))
                Next

                Dim dRow = dtResponse.NewRow()

                For Each Index As Integer In Enumerable.Range(0, 10)
                    dRow(Index) = _fields(Index)
                Next

                dtResponse.Rows.Add(dRow)

                Dim dsResut = New DataSet("Result")
                dsResut.Tables.Add(dtResponse)

                ' The XML has a Result element holding one Response element, whose children are
                ' Campo1 to Campo10.
                oResponse.Data = dsResut.GetXml
            End If

            Return oResponse

        Catch ex As Exception
            ' Rethrows with only the message, so the original exception type and stack trace are
            ' not kept.
            Throw New Exception(ex.Message)
        End Try
    End Function

#Region "Ejecución de opciones de menú en sentido inverso"

    ''' <summary>
    ''' Reloads gGeneralConfig on every call, then opens xFEC540011 only when series exist. Without
    ''' a parent the form is still opened with Show, so the call returns while it is open and the
    ''' form is not disposed here. No Try is present, so a configuration load error reaches the
    ''' caller.
    ''' </summary>
    Public Sub PerformMenuComprobantesEmitidos(ByVal Parent As Form, Optional ByVal ViewSeries As String = "")
        MOD_General.gGeneralConfig = New CoreFoundation.eBook.BusinessLayer.Dalvatix.CLS_GeneralConfigBAL().LoadGeneralConfiguracion()
        If (ValidaSeries()) Then
            Dim frm As New xFEC540011
            If (Parent IsNot Nothing) Then
                frm.MdiParent = Parent
                frm.ViewSeries = ViewSeries
                frm.Show()
            Else
                frm.ViewSeries = ViewSeries
                frm.Show()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks up the eProduct book id and opens the generic book form on it modally. An id of 0 or
    ''' less means the book does not exist, and only an error message is shown.
    ''' </summary>
    Public Sub PerformMenuProductos()
        Try
            Dim bookid = (New CoreFoundation.eBOOK.BusinessLayer.CLS_Book).GetId("eProduct")
            If (bookid > 0) Then
                Using frmx As New LORVAVEX.MINETRA.WinForms.eBook.xEBC110014
                    frmx.BookId = bookid
                    frmx.WindowState = FormWindowState.Normal
                    frmx.ShowDialog()
                End Using
            Else
                MessageBox.Show("No existe el book de Productos", "Importante", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformMenuProductosClick: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Opens xFEC570010 non-modally once series exist, with or without a parent. RFCClient is
    ''' assigned only when it is non-empty, so otherwise the form's own default is kept. Errors
    ''' appear in a message box and are not passed on.
    ''' </summary>
    Public Sub PerformFacturasxClient(ByVal Parent As Form, ByVal RFCClient As String)
        Try
            If (ValidaSeries()) Then
                Dim frmX As New xFEC570010
                If Not String.IsNullOrEmpty(RFCClient) Then
                    frmX.RFCClient = RFCClient
                End If
                If (Parent IsNot Nothing) Then
                    frmX.MdiParent = Parent
                    frmX.Show()
                Else
                    frmX.Show()
                End If
            End If

        Catch ex As Exception
            MessageBox.Show(String.Format("PerformFacturasxClient: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Runs the new-operation flow as a chain of modal forms and returns the DialogResult of the
    ''' final document form. FC210010 first picks the operation book and series, and only OK with a
    ''' positive OperationBook continues. Under CFDI33 the series' operation type decides the next
    ''' step. Factura and NotaCredito need a prefactura id above 0, Traslado needs one only when the
    ''' user chooses to relate it, and Pago switches to xFEC501011. Any early stop or exception
    ''' returns the default DialogResult, None.
    ''' </summary>
    Public Shared Function PerformMenuNuevaOperacion(Optional ByVal ViewOperation As String = "", Optional ByVal ViewSeries As String = "") As DialogResult
        Dim Result As DialogResult
        ' Declared as Double but passed through CInt below. It stays 0 when no prefactura step
        ' runs.
        Dim IdPrefactura As Double
        Try
            Dim Continuar As Boolean = True
            Dim TipoForma As Integer = 0
            Using frm As New FC210010
                With frm
                    .ViewOperation = ViewOperation
                    .ViewSeries = ViewSeries
                    .ShowDialog()
                    If .DialogResult = DialogResult.OK AndAlso .OperationBook > 0 Then
                        ' Loads the global configuration only when no earlier call has done so.
                        ' Unlike several menu methods, it does not force a reload.
                        If IsNothing(MOD_General.gGeneralConfig) Then
                            MOD_General.gGeneralConfig = New BusinessLayer.CLS_GeneralConfigBAL().LoadGeneralConfiguracion()
                        End If

                        If MOD_General.gGeneralConfig.CFDVersion = CoreFoundation.eBOOK.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.eCFDVersion.CFDI33 Then
                            ' The series id comes from the selected value of the picker's series
                            ' combo box. It is read after the dialog has closed but before Using
                            ' disposes the form.
                            Dim SerieInfo As CLS_SerieInfo = New BusinessLayer.CLS_SerieBAL().GetSerie(CInt(frm.cboSerie.SelectedValue))
                            Dim TipoComprobante As CLS_TipoComprobanteInfo = New CLS_TipoComprobanteBAL().GetTipoComprobante(SerieInfo.OperationType)
                            If TipoComprobante.TipoOperacion = TipoOperacion.Factura Or TipoComprobante.TipoOperacion = TipoOperacion.NotaCredito Then
                                Using frmPrefactura As New xFEC590010
                                    frmPrefactura.OperationId = 0
                                    frmPrefactura.SerieInfo = SerieInfo
                                    frmPrefactura.ShowDialog()
                                    IdPrefactura = frmPrefactura.IdPrefactura
                                    ' Closing the prefactura form without an id stops the flow
                                    ' here.
                                    Continuar = IdPrefactura > 0
                                End Using
                            ElseIf TipoComprobante.TipoOperacion = TipoOperacion.Traslado Then
                                ' Answering No leaves Continuar True and IdPrefactura 0, so the
                                ' book form opens with DocumentNumber 0.
                                If MessageBox.Show("Desea Relacionar el Traslado a una Factura ya generada?", "Información", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                    Using frmTraslado As New xFEC590110
                                        frmTraslado.OperationId = 0
                                        frmTraslado.SerieInfo = SerieInfo
                                        frmTraslado.ShowDialog()
                                        IdPrefactura = frmTraslado.IdPrefactura
                                    End Using
                                    Continuar = IdPrefactura > 0
                                End If
                            ElseIf TipoComprobante.TipoOperacion = TipoOperacion.Pago Then
                                ' Pago skips the prefactura step. IdPrefactura stays 0, and the
                                ' payment document form is used instead of the book form.
                                TipoForma = 1
                            End If
                        End If

                        ' For any version other than CFDI33 this point is reached with Continuar
                        ' True, TipoForma 0 and IdPrefactura 0, so the generic book form opens
                        ' directly.
                        If Continuar Then
                            If TipoForma = 1 Then
                                Using frmDocumento As New xFEC501011
                                    frmDocumento.BookId = frm.OperationBook
                                    frmDocumento.OnlyOneDocument = True
                                    frmDocumento.DocumentNumber = CInt(IdPrefactura)
                                    Result = frmDocumento.ShowDialog()
                                    ' Returning inside Using still disposes the document form
                                    ' before the result reaches the caller.
                                    Return Result
                                End Using
                            Else
                                Using frmBook As New LORVAVEX.MINETRA.WinForms.eBook.xEBC110014
                                    frmBook.BookId = frm.OperationBook
                                    frmBook.OnlyOneDocument = True
                                    frmBook.DocumentNumber = CInt(IdPrefactura)
                                    Result = frmBook.ShowDialog()
                                    Return Result
                                End Using
                            End If
                        End If
                    End If
                End With
            End Using
        Catch ex As Exception
            ' Failures are only written to the console, and Result keeps its default value.
            Console.WriteLine(String.Format("ModGlobal.PerformNewOperation: {0}", ex.Message))
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Requires both a certificate active at the current moment and at least one series. A nonzero
    ''' Pedido is passed to the form, while 0 leaves the form's default.
    ''' </summary>
    Public Sub PerformMenuPendientesEmitir(ByVal Parent As Form, Optional ByVal ViewOperation As String = "", Optional ByVal ViewSeries As String = "", Optional ByVal Pedido As Integer = 0)
        ' AndAlso skips the series check, and its message, when the certificate check has already
        ' failed.
        If ValidaCertificado(Now()) AndAlso ValidaSeries() Then
            Dim frm As New xFEC500110
            If (Pedido <> 0) Then
                frm.Pedido = Pedido
            End If
            If (Parent IsNot Nothing) Then
                frm.MdiParent = Parent
                frm.ViewOperation = ViewOperation
                frm.ViewSeries = ViewSeries
                frm.Show()
            Else
                frm.ViewOperation = ViewOperation
                frm.ViewSeries = ViewSeries
                ' Without a parent the form is modal and disposed right after it closes. An MDI
                ' child is not disposed by this method.
                frm.ShowDialog()
                frm.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same gate and show pattern as PerformMenuComprobantesCancelados. Series must exist,
    ''' the form is an MDI child when a parent is given, and otherwise it is modal and disposed
    ''' after closing.
    ''' </summary>
    Public Sub PerformMenuPendientesPorEnviar(ByVal Parent As Form, Optional ByVal ViewOperation As String = "", Optional ByVal ViewSeries As String = "")
        If ValidaSeries() Then
            Dim frm As New xFEC510010
            If (Parent IsNot Nothing) Then
                frm.MdiParent = Parent
                frm.ViewOperation = ViewOperation
                frm.ViewSeries = ViewSeries
                frm.Show()
            Else
                frm.ViewOperation = ViewOperation
                frm.ViewSeries = ViewSeries
                frm.ShowDialog()
                frm.Dispose()
            End If
        End If
    End Sub
    Public Sub PerformMenuComprobantesCancelados(ByVal Parent As Form, Optional ByVal ViewOperation As String = "", Optional ByVal ViewSeries As String = "")
        If ValidaSeries() Then
            Dim frm As New xFEC550010
            If (Parent IsNot Nothing) Then
                frm.MdiParent = Parent
                frm.ViewOperation = ViewOperation
                frm.ViewSeries = ViewSeries
                frm.Show()
            Else
                frm.ViewOperation = ViewOperation
                frm.ViewSeries = ViewSeries
                frm.ShowDialog()
                frm.Dispose()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Checks series directly instead of calling ValidaSeries, so it shows its own message. With no
    ''' Try here, an exception goes to the caller rather than to a message box.
    ''' </summary>
    Public Sub PerformPreFacturasFijas(ByVal Parent As Form)
        Dim dseries As List(Of CLS_SerieInfo) = (New BusinessLayer.CLS_SerieBAL).GetSeries()
        If dseries IsNot Nothing AndAlso dseries.Count > 0 Then
            Dim frm As New Forms.xFEC840011
            If (Parent IsNot Nothing) Then
                frm.MdiParent = Parent
                frm.Show()
            Else
                frm.ShowDialog()
                frm.Dispose()
            End If
        Else
            MessageBox.Show("No podrá utilizar esta opción hasta que haya configurado series de folios en la configuracion básica.")
        End If

    End Sub

    Public Sub PerformMenuSalidaInventario(ByVal Parent As Form)

    End Sub

    Public Sub PerfomFacturacionFija1()
        Using frmx As New xFEC810010
            frmx.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Applies two gates in order: series must exist, then VerificaVersion3 must accept the
    ''' configured CFD version. Either failure leaves without opening xFEC560010.
    ''' </summary>
    Public Sub PerformMenuArchicoSat(ByVal Parent As Form)
        If ValidaSeries() Then
            If Not VerificaVersion3() Then
                Exit Sub
            End If
            Dim frm As New xFEC560010
            If (Parent IsNot Nothing) Then
                frm.MdiParent = Parent
                frm.Show()
            Else
                frm.ShowDialog()
                frm.Dispose()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens the company book on the existing company record, with the book found by the
    ''' eFact_CompanyInfo key. When GetCompaniaInfo returns a record with a positive Id, that Id
    ''' becomes the document number. When no company exists yet, DocumentNumber stays 0 and is not
    ''' assigned, leaving the form's default. A URLDOC command-line argument, if present, sets the
    ''' documentation link.
    ''' </summary>
    Public Sub PerformMenuCompania(ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs)
        Try
            Dim BookId As Integer
            Dim DocumentNumber As Integer

            Dim CompaniaInfo = (New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL).GetCompaniaInfo()
            BookId = (New CoreFoundation.eBOOK.BusinessLayer.CLS_Book()).GetId("eFact_CompanyInfo")

            If (CompaniaInfo IsNot Nothing) AndAlso (CompaniaInfo.Id > 0) Then
                DocumentNumber = CompaniaInfo.Id
            End If

            If (BookId > 0) Then
                Using frmx As New LORVAVEX.MINETRA.WinForms.eBook.xEBC110014
                    With frmx
                        .BookId = BookId
                        If (DocumentNumber > 0) Then
                            .DocumentNumber = DocumentNumber
                        End If

                        If (e IsNot Nothing) Then
                            Dim URL = PROCNASA.BusinessLayer.CLS_ExecutableArguments.ArgumentRequest(e.CommandLine, "URLDOC")
                            If Not String.IsNullOrEmpty(URL) Then
                                .UrlDocumentation = URL
                            End If
                        End If

                        .WindowState = FormWindowState.Normal
                        ' OnlyOneDocument is set whether or not a company record was found.
                        .OnlyOneDocument = True
                        .ShowDialog()
                    End With
                End Using
            Else
                MessageBox.Show("No se encuentra el book de datos de la empresa.", "Importante", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            MessageBox.Show("ModGlobal.PerformCompanyInfo: " & ex.Message)
        End Try
    End Sub

    Public Sub PerformMenuTipoOperacion(ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs)
        Try
            Dim BookId As Integer

            ' Unlike the company method, this one opens the form without checking for a book id of
            ' 0.
            BookId = (New CoreFoundation.eBOOK.BusinessLayer.CLS_Book()).GetId("eFact_OperType")
            Using frmx As New LORVAVEX.MINETRA.WinForms.eBook.xEBC110014
                With frmx
                    .BookId = BookId

                    If (e IsNot Nothing) Then
                        Dim strURL As String = PROCNASA.BusinessLayer.CLS_ExecutableArguments.ArgumentRequest(e.CommandLine, "URLDOC")
                        If Not String.IsNullOrEmpty(strURL) Then
                            .UrlDocumentation = strURL
                        End If
                    End If


                    .WindowState = FormWindowState.Normal
                    .ShowDialog()
                    ' Runs only after the dialog has closed, so it works on the operation types as
                    ' they were left there. An exception here is reported with the same message
                    ' prefix as a form error.
                    BusinessLayer.CLS_MailTemplateBAL.VerifyDefaultTemplatesCfg()

                End With
            End Using

        Catch ex As Exception
            MessageBox.Show("rbbtnNueva_ItemClick: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Works like PerformMenuTipoOperacion but for the eFact_Sucursales book, with no template
    ''' check afterwards.
    ''' </summary>
    Public Sub PerformMenuSucursales(ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs)
        Try
            Dim BookId As Integer

            BookId = (New CoreFoundation.eBOOK.BusinessLayer.CLS_Book()).GetId("eFact_Sucursales")
            Using frmx As New LORVAVEX.MINETRA.WinForms.eBook.xEBC110014
                With frmx
                    .BookId = BookId

                    If (e IsNot Nothing) Then
                        Dim strURL As String = PROCNASA.BusinessLayer.CLS_ExecutableArguments.ArgumentRequest(e.CommandLine, "URLDOC")
                        If Not String.IsNullOrEmpty(strURL) Then
                            .UrlDocumentation = strURL
                        End If
                    End If

                    .WindowState = FormWindowState.Normal
                    .ShowDialog()
                End With
            End Using

        Catch ex As Exception
            MessageBox.Show("rbbtnNueva_ItemClick: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the certificate form with the usual parent and URLDOC handling. There is no Try, so
    ''' errors reach the caller, where ExecuteOption turns them into a failure response.
    ''' </summary>
    Public Sub PerformMenuCertificado(ByVal Parent As Form, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs)
        Dim frmx As New xFEC230011
        If (e IsNot Nothing) Then
            Dim strURL As String = PROCNASA.BusinessLayer.CLS_ExecutableArguments.ArgumentRequest(e.CommandLine, "URLDOC")
            If Not String.IsNullOrEmpty(strURL) Then
                frmx.UrlDocumentation = strURL
            End If
        End If

        If (Parent IsNot Nothing) Then
            frmx.MdiParent = Parent
            frmx.Show()
        Else
            frmx.ShowDialog()
            frmx.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Reloads gGeneralConfig and picks the series form by CFD version: CFDI33 and CFDI33WA use
    ''' xFEC240012, and any other version uses xFEC240011. frmx is typed Object, so
    ''' UrlDocumentation, MdiParent, Show and Dispose are bound at run time, and a missing member
    ''' fails only then.
    ''' </summary>
    Public Sub PerformMenuSeries(ByVal Parent As Form, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs)
        Dim frmx As Object
        MOD_General.gGeneralConfig = New BusinessLayer.CLS_GeneralConfigBAL().LoadGeneralConfiguracion()
        If (MOD_General.gGeneralConfig.CFDVersion = CoreFoundation.eBOOK.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.eCFDVersion.CFDI33 Or MOD_General.gGeneralConfig.CFDVersion = CoreFoundation.eBOOK.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.eCFDVersion.CFDI33WA) Then
            frmx = New xFEC240012
        Else
            frmx = New xFEC240011
        End If
        If (e IsNot Nothing) Then
            Dim strURL As String = PROCNASA.BusinessLayer.CLS_ExecutableArguments.ArgumentRequest(e.CommandLine, "URLDOC")
            If Not String.IsNullOrEmpty(strURL) Then
                frmx.UrlDocumentation = strURL
            End If
        End If

        If (Parent IsNot Nothing) Then
            frmx.MdiParent = Parent
            frmx.Show()
        Else
            frmx.ShowDialog()
            frmx.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Opens the mail template form with the usual parent and URLDOC handling. Errors are shown and
    ''' not passed on.
    ''' </summary>
    Public Sub PerformMenuCorreoTemplate(ByVal Parent As Form, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs)
        Try
            Dim frm As New xFEC220012

            If (e IsNot Nothing) Then
                Dim strURL As String = PROCNASA.BusinessLayer.CLS_ExecutableArguments.ArgumentRequest(e.CommandLine, "URLDOC")
                If Not String.IsNullOrEmpty(strURL) Then
                    frm.UrlDocumentation = strURL
                End If
            End If

            If (Parent IsNot Nothing) Then
                frm.MdiParent = Parent
                frm.Show()
            Else
                frm.ShowDialog()
                frm.Dispose()
            End If
        Catch ex As Exception
            MessageBox.Show("PerformMenuCorreoTemplateClick: " & ex.Message)
        End Try
    End Sub

    Public Sub PerformMenuFormatoImpresion(ByVal Parent As Form)
        Try
            Dim frm As New xFEC530011
            If (Parent IsNot Nothing) Then
                frm.MdiParent = Parent
                frm.Show()
            Else
                frm.ShowDialog()
                frm.Dispose()
            End If
        Catch ex As Exception
            MessageBox.Show("rbbtnNueva_ItemClick: " & ex.Message)
        End Try
    End Sub

    Public Sub PerformMenuAddendasCfg(ByVal Parent As Form)
        Try
            Dim frm As New xFEC700010
            If (Parent IsNot Nothing) Then
                frm.MdiParent = Parent
                frm.Show()
            Else
                frm.ShowDialog()
                frm.Dispose()
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformMenuGeneralConfigClick: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' There is no Try here, unlike the neighbouring methods, so an error reaches the caller.
    ''' </summary>
    Public Sub PerformReglasDeImpresion(ByVal Parent As Form)
        Dim frmx As New xFEC710010
        If (Parent IsNot Nothing) Then
            frmx.MdiParent = Parent
            frmx.Show()
        Else
            frmx.ShowDialog()
            frmx.Dispose()
        End If
    End Sub

    Public Sub PerformMenuGeneralConfig(ByVal Parent As Form)
        Try
            Dim frm As New xFEC670011
            If (Parent IsNot Nothing) Then
                frm.MdiParent = Parent
                frm.Show()
            Else
                frm.ShowDialog()
                frm.Dispose()
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformMenuGeneralConfigClick: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same version switch as PerformMenuSeries, but CFDI33 and CFDI33WA get xFEC260010.
    ''' Other versions fall back to xFEC240011, the same form PerformMenuSeries uses for them.
    ''' </summary>
    Public Sub PerformMenuFolios(ByVal Parent As Form, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs)
        Dim frmx As Object
        MOD_General.gGeneralConfig = New BusinessLayer.CLS_GeneralConfigBAL().LoadGeneralConfiguracion()
        If (MOD_General.gGeneralConfig.CFDVersion = CoreFoundation.eBOOK.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.eCFDVersion.CFDI33 Or MOD_General.gGeneralConfig.CFDVersion = CoreFoundation.eBOOK.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.eCFDVersion.CFDI33WA) Then
            frmx = New xFEC260010
        Else
            frmx = New xFEC240011
        End If
        If (e IsNot Nothing) Then
            Dim strURL As String = PROCNASA.BusinessLayer.CLS_ExecutableArguments.ArgumentRequest(e.CommandLine, "URLDOC")
            If Not String.IsNullOrEmpty(strURL) Then
                frmx.UrlDocumentation = strURL
            End If
        End If

        If (Parent IsNot Nothing) Then
            frmx.MdiParent = Parent
            frmx.Show()
        Else
            frmx.ShowDialog()
            frmx.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation, then runs the structure check with a progress form fed by the
    ''' checker's ProgressTable. The progress form is shown non-modally, and the work runs on the
    ''' calling thread. Finally disposes the progress form whether the work succeeds or fails, and
    ''' skips it when the user answers No, since it was never created.
    ''' </summary>
    Public Sub ExecuteDalvatixChkK()
        Dim frmProgress As LORVAVEX.MINETRA.WinForms.xFrmProgress = Nothing
        Try
            If MessageBox.Show("Con este proceso verificará la estructura de las tablas que usa dalvatix. El proceso puede tardar un par de minutos. ¿Confirma que desea ejecutar el proceso de verificación de tablas de Dalvatix?", "Pregunta", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                ' Probando book
                Dim obj As New BusinessLayer.AssemblyStructures.CLS_eFacturacion
                frmProgress = New LORVAVEX.MINETRA.WinForms.xFrmProgress(obj.ProgressTable)
                frmProgress.Show()
                ' Correccion de estructuras
                obj.ExecuteAssemblyBookStructure()
                frmProgress.Hide()
                ' Mostrado mensaje de termino
                MessageBox.Show("Proceso de verificación terminado correctamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            MessageBox.Show(String.Format("ExecuteDalvatixChk: {0}", ex.Message))
        Finally
            If (frmProgress IsNot Nothing) Then
                frmProgress.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Reads a consumed-percentage value per series and opens the folio form only when at least one
    ''' value is 80 or more. For example, values 45 and 82 trigger it, while 45 and 79 do not. The
    ''' loop stops at the first value that reaches the threshold. There is no Try, so a lookup or
    ''' conversion error reaches the caller.
    ''' </summary>
    Public Sub PerformChecarFolioss()
        Dim Alerta = (New BusinessLayer.CLS_SerieBAL()).GetPorcentajeFoliosConsumidos()
        Dim ExisteAlerta = False
        If (Alerta IsNot Nothing) AndAlso (Alerta.Keys.Count > 0) Then
            For index As Integer = 0 To Alerta.Keys.Count - 1
                ' CInt rounds rather than truncates, so a value of 79.6 becomes 80 and counts as
                ' an alert.
                If CInt(Alerta.Item(Alerta.Keys(index))) >= 80 Then
                    ExisteAlerta = True
                    Exit For
                End If
            Next
        End If

        ' Preguntando si existe alguna serie con alerta
        If ExisteAlerta Then
            ' Obteniendo la configuracion general de comprobantes
            If IsNothing(MOD_General.gGeneralConfig) Then
                ' The configuration is loaded only when it is not yet set.
                MOD_General.gGeneralConfig = (New BusinessLayer.CLS_GeneralConfigBAL).LoadGeneralConfiguracion()
            End If

            ' Validando si se trata de version 3.2 o 3.3
            If (MOD_General.gGeneralConfig.CFDVersion = CoreFoundation.eBOOK.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.eCFDVersion.CFDI33 Or MOD_General.gGeneralConfig.CFDVersion = CoreFoundation.eBOOK.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.eCFDVersion.CFDI33WA) Then
                ' Uses the same form choice as PerformMenuFolios: CFDI33 and CFDI33WA open
                ' xFEC260010, and any other version opens xFEC240011.
                Using frmx As New xFEC260010
                    frmx.ShowDialog()
                End Using
            Else
                Using frmx As New xFEC240011
                    frmx.ShowDialog()
                End Using
            End If

        End If
    End Sub

    ''' <summary>
    ''' Opens xFEC840010 modally. ExecuteOption reaches it with the key DIJ.
    ''' </summary>
    Public Sub perfromMailTemplateRulerss()
        Using frmx As New xFEC840010
            frmx.ShowDialog()
        End Using
    End Sub

#End Region

#Region "Apartado para acceso directo de las opciones"

    ''' <summary>
    ''' Opens xFER130010 with the usual parent handling. Errors are shown and not passed on.
    ''' </summary>
    Public Sub PerformMenuRestricciones(ByVal Parent As Form)
        Try
            Dim frm As New xFER130010
            If (Parent IsNot Nothing) Then
                frm.MdiParent = Parent
                frm.Show()
            Else
                frm.ShowDialog()
                frm.Dispose()
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("PerformMenuRestriccionesClick: {0}", ex.Message))
        End Try
    End Sub

#End Region

#Region "Validaciones"

    ''' <summary>
    ''' Returns True when GetSeries returns at least one series. An empty or Nothing list shows a
    ''' warning and returns False. On an exception the message is shown and the function ends
    ''' without a Return, giving the Boolean default False.
    ''' </summary>
    Private Function ValidaSeries() As Boolean
        Try
            Dim dseries As List(Of CLS_SerieInfo) = (New BusinessLayer.CLS_SerieBAL).GetSeries()
            If dseries IsNot Nothing AndAlso dseries.Count > 0 Then
                Return True
            Else
                MessageBox.Show("No cuenta con SERIE/FOLIOS configurados. Configure nueva serie y folios.", "Importante", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End If

        Catch ex As Exception
            MessageBox.Show(String.Format("{0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Accepts only when GetCertificadoActivo returns a certificate for InvoiceDate whose ValidTo
    ''' date is today or later. Times are dropped on both sides, so a certificate ending today still
    ''' passes. No certificate, an expired one or an exception yields False, the last through the
    ''' Boolean default.
    ''' </summary>
    Private Function ValidaCertificado(ByVal InvoiceDate As Date) As Boolean
        Try
            Dim oCertificate = New CLS_CertificadoBAL().GetCertificadoActivo(InvoiceDate)

            ' Verificando si existe un certificado activo
            If (oCertificate IsNot Nothing) Then

                ' Verificando si el certificado a expeirado
                If (oCertificate.ValidTo.Date >= Now.Date) Then
                    ' The warning shows when the certificate expires less than two whole months
                    ' from today. Both branches still return True; this is only a warning.
                    If oCertificate.ValidTo.Date < Now.Date.AddMonths(2) Then
                        ' For example, a ValidTo 45 days ahead falls before today plus two months
                        ' and warns, while one 90 days ahead does not.
                        MessageBox.Show("Le quedan menos de 2 meses de vigencia a su certificado. Considere solicitar y configurar un nuevo certificado.", "Importante", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Return True
                    Else
                        Return True
                    End If
                Else
                    MessageBox.Show("Su certificado ha expirado. Favor de configurar nuevo certficado.", "Importnate", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return False
                End If
            Else
                MessageBox.Show("No cuenta con ningun certificado activo. Favor de configurar certficado.", "Importante", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns False only when the configuration loads and its version is CFD. A Nothing
    ''' configuration is accepted. An exception shows its message and yields the Boolean default
    ''' False.
    ''' </summary>
    Private Function VerificaVersion3() As Boolean
        Try
            Dim oComprobanteCfg = (New BusinessLayer.CLS_GeneralConfigBAL).LoadGeneralConfiguracion()
            If (oComprobanteCfg IsNot Nothing) AndAlso oComprobanteCfg.CFDVersion = CoreFoundation.eBOOK.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.eCFDVersion.CFD Then
                MessageBox.Show("Esta opción no puede ser utilizada para CFDIs", "Importante", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            MessageBox.Show(String.Format("ValidaVersion3: {0}", ex.Message))
        End Try
    End Function

#End Region

End Class
