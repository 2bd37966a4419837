' Registers the receivables module with the host framework by overriding CLS_AssemblyStructure. It
' reports the module's name, description, icon and address, lists the book structures the module
' declares, and runs a long one-time setup. ExecuteAssemblyBookStructure drives that setup in a
' fixed order: base structures, default records, field helps, the voucher capture, reports and
' database scripts, integrator and semaphore configuration, then the menu tree and the ribbon
' built on top of it. VerifyCxCMenu and VerifyCxCRibbon write only when they find no existing
' entry for the module, and the ribbon finds its items by the captions the menu created. Each
' method catches any failure and throws a new exception prefixed with its class and method name.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Trace.BusinessLayer

Namespace BusinessLayer

    ''' <summary>
    ''' Subclass of CLS_AssemblyStructure for the receivables module. The framework reaches it
    ''' through the overridden members, while VerifyCxCMenu and VerifyCxCRibbon are public and can
    ''' also be run on their own. No state is kept between calls except ApplicationPath, and every
    ''' BAL object used here is created fresh inside the method that needs it.
    ''' </summary>
    Public Class CLS_ChkCxCBAL
        Inherits CLS_AssemblyStructure

        ''' <summary>
        ''' Module key. It is used as the program code on menu items, menu options, ribbon rows and
        ''' book structures, as the caption of the menu root and the ribbon root, and as the key for
        ''' the semaphore configuration lookup. VerifyCxCRibbon filters on the literal 'CxC' rather
        ''' than on this constant. If this value changes, that filter string must change with it, or
        ''' the ribbon block would be inserted again on every run.
        ''' </summary>
        Private Const m_AssemblyName As String = "CxC"
        ''' <summary>
        ''' Text returned by GetAssemblyDescription. Nothing in this class writes it to a book, menu
        ''' or ribbon row.
        ''' </summary>
        Private Const m_AssemblyDescription As String = "Módulo Cuentas por Cobrar."
        ''' <summary>
        ''' Executable named as the target of every EXE menu option except the account-department
        ''' relation entry, which launches eBook.exe instead. Wrapping it in String.Format("{0}",
        ''' ...) at each use yields the same text unchanged.
        ''' </summary>
        Private Const mDefaultCxCExe As String = "Sinf.exe"
        ''' <summary>
        ''' Installation path supplied by the caller. It is copied into the semaphore BAL in
        ''' ExecuteAssemblyBookStructure and into the account BAL in VerifyCxCMenu, so set it before
        ''' calling either method; otherwise those objects receive the empty default.
        ''' </summary>
        Public ApplicationPath As String = ""

        '-Constantes para Importación de Facturas de CxC a Pólizas--------------------------------
        Public Const ClavePolizaCxC As String = "PolizaCxC"
        ''' <summary>
        ''' Book name given to every CLS_PolizaBAL created in this class. Because of that, the
        ''' capture created during setup, the structure listed in GetDefaultBookStruct and the
        ''' capture looked up by VerifyCxCMenu all refer to the same book. ClavePolizaCxC is the key
        ''' of the capture inside that book.
        ''' </summary>
        Public Const PolizaBookName As String = "ePoliza"

        ''' <summary>
        ''' Runs the module setup as one ordered sequence with no rollback. The first step that
        ''' throws stops every later step, and the steps already done stay done. There is no Return
        ''' statement, so a successful run returns the Integer default of 0; failures come back only
        ''' as exceptions.
        ''' </summary>
        Public Overrides Function ExecuteAssemblyBookStructure() As Integer
            Try
                'Inserta la estructura de libros.
                MyBase.ExecuteAssemblyBookStructure()

                'Inserta registros default de libros
                Me.InsertaRegistrosDefault()

                '-Pone default a Cuenta Contable---------------------------------------
                Dim oCuentaContable As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
                ' Account defaults are seeded before the helps and scripts below that work with
                ' account codes. The same oCuentaContable instance is reused near the end for
                ' VerifyCuentasContables, which runs after the menu and ribbon exist.
                oCuentaContable.InsertaRegistrosDefault()

                ' Flow-account defaults come from the same account BAL. GetDefaultBookStruct
                ' declares the matching flow-account book through a separate
                ' GetCuentaFlujoBookStructure call.
                oCuentaContable.InsertaRegistrosDefaultFlujo()

                '-Creación de Relación de campos a otras entidades--------------------------------------------------
                Dim onewOtherHelps As New CLS_OtherHelps
                ' These field helps link account codes to the client and product books, and
                ' departments to the product book. They run after InsertaRegistrosDefault has
                ' seeded the department records and the account defaults above have been inserted.
                onewOtherHelps.AyudaCampoCuenta_eClient()
                onewOtherHelps.AyudaCampoCuenta_eProducts()
                onewOtherHelps.AyudaCampoDepto_eProducts()

                Dim oStatus As New CLS__StatusSemaforoBAL
                ' Runs after InsertaRegistrosDefault has seeded the semaphore status records
                ' through the same CLS__StatusSemaforoBAL class.
                oStatus.GetHelp_StatusSemaforo()


                '-Configuración de Cuentas de IVA--------------------------------
                Dim oConfig As New CLS_ConfigGralBAL
                ' The same CLS_ConfigGralBAL instance first sets up the IVA account helps and
                ' then, two steps later, seeds the general configuration defaults.
                oConfig.AyudaCampos_CuentasIVA()


                '-Pone datos default a Config General--------------------------------
                oConfig.InsertaRegistrosDefault()

                '---Variables de proyecto de CxC
                Dim oCxCVariables As New CLS__CxCProjectVariablesBAL
                ' Seeds the module's project variables. Nothing else in this class reads them
                ' back.
                oCxCVariables.InsertaRegistrosDefault()

                '-Se crea la captura de poliza para CxC-------------------------------
                Dim oPolBook As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL(PolizaBookName)
                ' Creates or fetches the capture stored under ClavePolizaCxC. VerifyCxCMenu later
                ' fetches the same key with GetCapturaPolizaCxC_CxP and throws if it gets Nothing,
                ' so this call has to stay ahead of the menu step.
                oPolBook.GetOrCreateCapturaPoliza(ClavePolizaCxC)
                'fin captura de poliza

                '-Ayudas de campos de la captura de pólizas--------------------------------
                oPolBook.AyudaCampo_CuentaNivel8()                'coombo que aparecerá en los renglones de la captura de pólizas
                ' Every help in this group is attached to the book named by PolizaBookName, the
                ' book the capture above lives in. The movement-type, search-key and department
                ' helps rely on the records seeded earlier by InsertaRegistrosDefault.
                oPolBook.AyudaCampo_ClaveBusqueda()               'coombo que aparecerá en los renglones de la captura de pólizas
                oPolBook.AyudaCampo_TipoMovimiento()              'coombo que aparecerá en los renglones de la captura de pólizas
                oPolBook.AyudaCampo_DepartamentoNivel8()          'coombo que aparecerá en los renglones de la captura de pólizas
                oPolBook.ImportacionDescripCuenta()               'create origen importación sobre eConfigPolizaEspecial, para complementar descripciones en renglones
                oPolBook.AyudaCampo_CuentaFlujoNivel8()           'coombo que aparecerá en los renglones de la captura de pólizas

                '---------Creación de Reportes de CxC---------------------------
                Dim ocxc As New CLS_BasicCxCReportBAL
                ' Report creation runs before the menu step. VerifyCxCMenu resolves every REPORTE
                ' option by key through CLS_ReportBAL.GetId, and all the keys it uses begin with
                ' cxc.
                ocxc.CreateBasicReports()

                '---------Creación de Scritp para generar SALDO INICIAL ---------------------------
                Dim oSinfScript As New CLS__ScriptsSINFbal
                ' The opening-balance function and the statement-generation script run through
                ' oSinfScript. The same instance is reused later for the voucher index, which is
                ' created only after all the CxC scripts below have run.
                oSinfScript.ExecuteScript_fnt_SaldoInicial_CveCtaContable_ESALDO()
                oSinfScript.ExecuteScript_GeneraEdosCta()

                '---------Creación de Reportes de SINF---------------------------
                Dim oSINFReports As New CLS_BasicSINFReportBAL
                ' A second report set is created here. The report keys looked up by VerifyCxCMenu
                ' all start with cxc.
                oSINFReports.CreateBasicReports()

                '-Asignación de Catalogos a Aplicación----------------------------------
                Dim oCliente As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.Client
                ' Creates or fetches the client-book integrator configuration before the menu
                ' step. VerifyCxCMenu calls the same method again, and its two Catálogo de
                ' Clientes options launch the integrator by its Id.
                Dim oIntegrador As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_IntegradorConfigInfo = oCliente.GetOrCreateDefaultIntegrador()

                '---------Creación de Configuración de Semáforo------------------------------
                'Crea objeto de Configuración de Semáforo y pone valores default
                Dim oSemaphore As New CLS_SemaphoreBAL
                ' ApplicationPath must be copied before GetOrCreateSemaphoreDefaultConfig runs.
                ' VerifyCxCMenu later reads the semaphore configuration keyed by m_AssemblyName
                ' and throws if it is Nothing, so this block has to come before the menu step.
                oSemaphore.ApplicationPath = Me.ApplicationPath
                oSemaphore.GetOrCreateSemaphoreDefaultConfig()


                '---------Creación de Procedimiento Almacenado para búsqueda de Cuenta Contable--
                Dim oCxCScript As New CLS__ScriptsCxCBAL
                ' Each ExecuteScript_ call below is independent and runs in the order written. A
                ' failure in any one of them ends the whole setup with the prefixed message from
                ' this method's Catch.
                oCxCScript.ExecuteScript_SP_CXC_CreateCuentaContable()

                '---------Creación de Función de Usuario de Semáforo Saldo de Factura por Cliente--
                oCxCScript.ExecuteScript_fnt_SemaforoSaldoCxCFactura()

                '---------Creación de Función de Usuario Dias de Crédito de Factura por Cliente--
                oCxCScript.ExecuteScript_fnt_DiasDeCreditoCxCFactura()

                '---------Creación de Función de Usuario Semáforo Cliente de Factura por Cliente--
                oCxCScript.ExecuteScript_FNT_SEMAFOROCLIENTECXCFACTURA()

                '---------Creación de Función de Usuario Semáforo Id-Cliente de Factura por Cliente--
                oCxCScript.ExecuteScript_FNT_SEMAFOROIDCLIENTECXCFACTURA()

                '---------Creación de Función de Usuario Semáforo RFC-CURP de Factura por Cliente--
                oCxCScript.ExecuteScript_FNT_SEMAFORORFCCXCFACTURA()

                '---------Creación de Función de Usuario Semáforo Telefono de Factura por Cliente--
                oCxCScript.ExecuteScript_FNT_SEMAFOROTELEFONOCXCFACTURA()

                '---------Creación de Función de Usuario Semáforo Fecha de Factura por Cliente--
                oCxCScript.ExecuteScript_FNT_SEMAFOROFECHACXCFACTURA()

                '---------Creación de Función de Usuario Semáforo IdPreFactura de Factura por Cliente--
                oCxCScript.ExecuteScript_FNT_SEMAFOROIDPREFACTURACXCFACTURA()

                '---------Creación de Función de Usuario Semáforo Status de Factura por Cliente--
                oCxCScript.ExecuteScript_FNT_SEMAFOROSTATUSCXCFACTURA()

                '---------Creación de Función de Usuario Semáforo IdPoliza de Factura por Cliente--
                oCxCScript.ExecuteScript_FNT_SEMAFOROIDPOLIZA()

                '---------Creación de Función de Usuario Semáforo Serie de Factura por Cliente--
                oCxCScript.ExecuteScript_FNT_SEMAFOROSERIEPOLIZA()

                '--se coloco aqui para integrar la creación de un indice para mejorar rendimiento sobre pólizas
                oSinfScript.Execute_createIndex_Poliza_CveCtaContableNumReferencia()

                '---Creación de Sistema Contable--
                Dim oCLS_SistemaContableBAL As New CLS_SistemaContableBAL
                ' Creates or fetches the accounting system under a literal key that does not
                ' depend on m_AssemblyName.
                oCLS_SistemaContableBAL.GetOrCreateSistemaContable("SINF")

                '-Verifica recursos para departamentos virtuales-----------------------------------------
                Dim oBalDepartamentoV As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_DepartamentosVirtualBAL
                ' Department help and description import for the virtual-departments book, whose
                ' structure GetDefaultBookStruct also declares. These run before the menu step,
                ' whose Departamentos Virtuales option opens that book by id.
                oBalDepartamentoV.AyudaCampo_DepartamentoNivel8()
                oBalDepartamentoV.ImportacionDescripDepto()

                '------------------Configura Menu de CUENTAS POR COBRAR---------
                'Agrega Opciones de Cuentas por Cobrar
                Me.VerifyCxCMenu()

                '-Verifica Ribbon de CxC
                Me.VerifyCxCRibbon()

                'Verifica cuentas contables
                oCuentaContable.VerifyCuentasContables()

                '----------------ACTUALIZACIÓN DE IMAGEN DE FONDO SISTEMA -----------------------
                Dim oSemaphoreBAL As New CLS_SemaphoreBAL
                ' Resolves the background image path by resource name through a fresh
                ' CLS_SemaphoreBAL. The path is then handed to the client configuration for
                ' installation.
                Dim lsFilePath As String = oSemaphoreBAL.GetResourceIcon_Path("FondoCxc")
                'Instalar imagen de fondo
                Dim oClientConfiguration As New CoreFoundation.Estuder.BusinessLayer.CLS_ClientConfiguration()
                Dim lbResult As Boolean = oClientConfiguration.InstallBackgroundImage(lsFilePath)

                '--------------------------VERIFICA PERMISOS DE ESTE SISTEMA ------------------------------
                Dim iPermission As New CoreFoundation.eBook.BusinessLayer.Sinf.CLS_PermissionBAL()
                ' Permission verification runs after the menu and ribbon have been created, so the
                ' module's menu entries already exist when it runs.
                iPermission.VerifySinfPermissions()

                '---------meterle para que hereden atributos a las cuentas de pago de los clientes-----------
                Dim ohbuturper As New CoreFoundation.eBook.BusinessLayer.Dalvatix.CLS_CuentaPagoBAL
                ' Last step of the setup. It runs through a separate payment-account BAL once
                ' every catalog, menu and ribbon entry is in place.
                ohbuturper.GetDefaultData()

            Catch ex As Exception
                ' The new exception keeps only the message text. VerifyCxCMenu, VerifyCxCRibbon
                ' and InsertaRegistrosDefault wrap their errors the same way. For example, a
                ' missing semaphore configuration reaches the caller as
                ' "CLS_ChkCxCBAL.ExecuteAssemblyBookStructure: CLS_ChkCxCBAL.VerifyCxCMenu: No fue
                ' posible encontrar la configuración de Semáforo para CxC.", which shows the full
                ' path of the failure.
                Dim lsMessage As String = String.Format("CLS_ChkCxCBAL.ExecuteAssemblyBookStructure: {0}", ex.Message)
                ' The message is written to the console before the rethrow, so it is visible even
                ' if the caller discards the exception.
                Console.WriteLine(lsMessage)
                Throw New Exception(lsMessage)
            End Try
        End Function

        Public Overrides Function GetAssemblyDescription() As String
            ' Returns the fixed description constant as is.
            Return m_AssemblyDescription
        End Function

        Public Overrides Function GetAssemblyName() As String
            ' Returns m_AssemblyName, the same key written as ProgramCode on the menu and ribbon
            ' rows this class creates.
            Return m_AssemblyName
        End Function

        Public Overrides Function GetAssemblyIcon() As Image
            ' Icon taken from the project's embedded resources under the name CxC2.
            Return My.Resources.CxC2
        End Function

        Public Overrides Function GetAssemblyUrl() As String
            Return "http://www.cxc-portal.example/CxC/"
        End Function

        ''' <summary>
        ''' Builds the list of book structures the module declares, each obtained from its own BAL
        ''' with m_AssemblyName as the owning module. The list follows the order of the Add calls.
        ''' Any exception aborts the whole list, so the caller gets either every structure or the
        ''' prefixed error, never a partial list.
        ''' </summary>
        Public Overrides Function GetDefaultBookStruct() As List(Of CoreFoundation.eBook.BusinessLayer.CLS_BookStructure)
            Try
                ' A new list is built on each call, so changes a caller makes to it do not carry
                ' over to the next call.
                Dim loListado As New List(Of CoreFoundation.eBook.BusinessLayer.CLS_BookStructure)

                'Libro de Configuración General-------------
                Dim oConfigGralBook As New CLS_ConfigGralBAL()
                loListado.Add(oConfigGralBook.GetBookStructure(m_AssemblyName))

                '-Agrega libro de Tipos de movimientos---------------------------------
                Dim oTipoMovimientos As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_TipoMovimientosBAL
                loListado.Add(oTipoMovimientos.GetBookStructure(m_AssemblyName))

                'Libro de Departamento Contable---------------------------------------
                Dim oDepartamento As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_DepartamentoBAL
                loListado.Add(oDepartamento.GetBookStructure(m_AssemblyName))

                'Libro de Cveas de Busqueda de Cuenta Contable---------------------------------------
                Dim oCveBusqueda As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ClaveBusquedaBAL
                loListado.Add(oCveBusqueda.GetBookStructure(m_AssemblyName))

                'Libro de Cuenta Contable---------------------------------------
                Dim oCuentaContable As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
                loListado.Add(oCuentaContable.GetBookStructure(m_AssemblyName))

                'Libro de Relacion de Cuentas a Deptos---------------------------------------
                Dim oCuentaContableDepto As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
                ' Account-to-department relation book, supplied by a separate
                ' CLS_CuentaContableBAL. It receives an empty string as the second argument and
                ' the names of the two books it links, eCuentaContable and eDepartamentoContable.
                loListado.Add(oCuentaContableDepto.GetRelacionCuentaDeptoBookStructure(m_AssemblyName, "", "eCuentaContable", "eDepartamentoContable"))

                '--libro de cuentas de flujo
                Dim onewbalflujo As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
                ' Flow-account book, taken from yet another CLS_CuentaContableBAL. Three
                ' structures in this list therefore come from that one class, through three
                ' different methods.
                loListado.Add(onewbalflujo.GetCuentaFlujoBookStructure(m_AssemblyName))

                'Libro de Meses normales---------------------------------------
                Dim oMeses As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_MesesBAL
                loListado.Add(oMeses.GetBookStructure(m_AssemblyName))

                'Libro de Años ---------------------------------------
                Dim oAnios As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_AniosBAL
                loListado.Add(oAnios.GetBookStructure(m_AssemblyName))

                'Libro de Driver de Estado de Cuenta---------------------------------------
                Dim oDriver As New CLS__DriverEstadoDeCuentaBAL
                loListado.Add(oDriver.GetBookStructure(m_AssemblyName))

                'Libro de Status del Semáforo---------------------------------------
                Dim oStatus As New CLS__StatusSemaforoBAL
                loListado.Add(oStatus.GetBookStructure(m_AssemblyName))

                'Libro de Tipo de Cuenta---------------------------------------
                Dim oTiposDeCuenta As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_TiposDeCuentaBAL
                loListado.Add(oTiposDeCuenta.GetBookStructure(m_AssemblyName))

                'Libro de Captura de Pólizas---------------------------------------
                Dim oPoliza As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL(PolizaBookName)
                ' Built with PolizaBookName, matching the book in which
                ' ExecuteAssemblyBookStructure creates the capture and in which VerifyCxCMenu
                ' looks it up.
                loListado.Add(oPoliza.GetBookStructure(m_AssemblyName))

                'Libro de Saldos ---------------------------------------
                Dim oSaldo As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_SaldoBAL
                loListado.Add(oSaldo.GetBookStructure(m_AssemblyName))

                'Libro de Clientes---------------------------------------
                Dim oClient As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.Client
                ' Client book structure from the Client class. The same class supplies the
                ' integrator configuration used by the menu's Catálogo de Clientes options.
                loListado.Add(oClient.GetClientsBookStructure(m_AssemblyName))

                'Libro de Bancos---------------------------------------
                Dim oBank As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_BankBAL
                loListado.Add(oBank.GetBookStructure(m_AssemblyName))

                'Libro eConfigPolizaEspecial---------------------------------------
                Dim oHelpBook As New CLS_ConfiguracionPolizaExpecialBAL()
                loListado.Add(oHelpBook.GetBookStructure(m_AssemblyName))

                'Libro de Compañía---------------------------------------
                Dim oCompania As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL
                ' Company information comes from its own method, GetCompanyInfoBookStructure,
                ' rather than from GetBookStructure.
                loListado.Add(oCompania.GetCompanyInfoBookStructure(m_AssemblyName))

                '-Creación de eTipoCambioDiario (Antes eTipoDeCambioCxC)-----------------
                Dim oTipoDeCambioCxC As New CLS_TipoCambioDiarioBAL
                loListado.Add(oTipoDeCambioCxC.GetBookStructure(m_AssemblyName))

                'Libro de Organizations---------------------------------------
                Dim oOrg As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_EmpresasConsolidaBAL
                loListado.Add(oOrg.GetBookStructure(m_AssemblyName))

                '-Departamentos Virtuales----------------------------------------------------------------
                Dim oBalDepartamentoV As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_DepartamentosVirtualBAL
                ' Declares the virtual-departments book. ExecuteAssemblyBookStructure adds helps
                ' to it, and the menu opens it by the name DepartamentosVirtual.
                loListado.Add(oBalDepartamentoV.GetBookStructure(m_AssemblyName))

                '*** BOOK Privemex ********************************************************************************************************

                Dim oPrivemexRespuestas As New CLS_PrivemexRespuestasBAL()
                ' The four structures added from here to the end of the list come from BALs that
                ' are used nowhere else in this class.
                loListado.Add(oPrivemexRespuestas.GetBookStructure(m_AssemblyName))

                Dim oPrivemexDepositantes As New CLS_PrivemexDepositantesBAL()
                loListado.Add(oPrivemexDepositantes.GetBookStructure(m_AssemblyName))

                Dim oPrivemexEstadoDeCuenta As New CLS_PrivemexEstadoDeCuentaBAL()
                loListado.Add(oPrivemexEstadoDeCuenta.GetBookStructure(m_AssemblyName))

                Dim oPrivemexDepositos As New CLS_PrivemexDepositosBAL()
                loListado.Add(oPrivemexDepositos.GetBookStructure(m_AssemblyName))

                '***********************************************************************************************************************


                Return loListado

            Catch ex As Exception
                ' Same wrapping as the other methods. The prefix names this method, so a failure
                ' while building any one structure is traced back here.
                Dim lsMessage As String = String.Format("CLS_ChkCxCBAL.GetDefaultBookStruct: {0}", ex.Message)
                Console.WriteLine(lsMessage)
                Throw New Exception(lsMessage)
            End Try
        End Function

        ''' <summary>
        ''' Builds the module's whole menu tree in one pass, but only when no top-level entry with
        ''' this program code exists yet. Before writing anything, it resolves five prerequisites:
        ''' the account tree, the department tree, the voucher capture, the client integrator and
        ''' the semaphore configuration. It throws if any of them is missing, so a missing
        ''' prerequisite leaves the menu untouched. Each CreateMenuItem returns the new item's id,
        ''' which becomes the parent of the items and options created beneath it.
        ''' </summary>
        Public Sub VerifyCxCMenu()
            Try
                ' Probe entity for FindBy. Program code m_AssemblyName together with ParentId 0
                ' selects this module's top-level menu entries.
                Dim ONewEntity As New CLS_MenuInfo
                ONewEntity.ProgramCode = m_AssemblyName
                ONewEntity.ParentId = 0

                Dim ONewBAL As New CoreFoundation.Estuder.BusinessLayer.CLS_MENU
                Dim OList As List(Of CLS_MenuInfo) = ONewBAL.FindBy(ONewEntity)
                ' A Nothing result and an empty list both mean the menu is absent. Only top-level
                ' entries are checked, so if an earlier run stopped after creating the root, this
                ' whole block is skipped on later runs and the options missing below the root are
                ' not added.
                If OList Is Nothing OrElse OList.Count = 0 Then
                    ' Used only to turn report keys into ids for the REPORTE options further down.
                    Dim oReportBAL As New CLS_ReportBAL

                    'Ubica Arbol de Cuenta Contable
                    Dim oBal As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
                    ' The account BAL receives ApplicationPath before it creates or fetches the
                    ' account tree configuration.
                    oBal.ApplicationPath = ApplicationPath

                    Dim oTreeConfig As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_BookTreeStructCfgInfo = oBal.GetOrCreateCuentaContableTreeConfig()
                    ' An Id of 0 or below is treated the same as a missing configuration, because
                    ' this Id becomes the stored target of both account-catalog ARBOL options.
                    If oTreeConfig Is Nothing OrElse oTreeConfig.Id <= 0 Then
                        Throw New Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas.")
                    End If

                    'Ubica Arbol de Deptos Contables
                    Dim oDeptoBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_DepartamentoBAL
                    Dim oTreeConfigDepto As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_BookTreeStructCfgInfo = oDeptoBAL.GetOrCreateDeptoContableTreeConfig()
                    ' Same rule for the department tree, whose Id becomes the target of the
                    ' Departamentos Contables option.
                    If oTreeConfigDepto Is Nothing OrElse oTreeConfigDepto.Id <= 0 Then
                        Throw New Exception("No fue posible encontrar el árbol jerarquico para el control de deptos.")
                    End If

                    'Ubica configurada Captura de Póliza para Clientes.
                    Dim ObalPoliza As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL(PolizaBookName)
                    ' Looks up the capture that ExecuteAssemblyBookStructure created under the
                    ' same ClavePolizaCxC key. Its Id becomes the target of the Captura de Póliza
                    ' option. Only Nothing is checked here, not the Id value.
                    Dim oPolizaInfo As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_PolicyConfigInfo = ObalPoliza.GetCapturaPolizaCxC_CxP(ClavePolizaCxC)
                    If oPolizaInfo Is Nothing Then
                        Throw New Exception("No fue posible encontrar la configuración de la captura de póliza para CxC.")
                    End If

                    '-Asignación de Catalogos a Aplicación----------------------------------
                    Dim oCliente As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.Client
                    ' Creates or fetches the client integrator. Its Id is the target of both
                    ' Catálogo de Clientes options.
                    Dim oIntegrador As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_IntegradorConfigInfo = oCliente.GetOrCreateDefaultIntegrador()
                    If oIntegrador Is Nothing Then
                        Throw New Exception("No fue posible encontrar la configuración del Integrador para book de eCliente")
                    End If

                    '--------------------------------------------------------------------
                    'Ubica configuración de Semáforo.
                    Dim oBal1 As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_SemaphoreConfigBAL
                    ' Semaphore configuration looked up by module key. Its Id is the target of the
                    ' SEMAFORO option. As with the capture, only Nothing is rejected.
                    Dim oConfig As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SemaphoreConfigInfo = oBal1.GetEntityObject(m_AssemblyName)
                    If oConfig Is Nothing Then
                        Throw New Exception("No fue posible encontrar la configuración de Semáforo para CxC.")
                    End If
                    '--------------------------------------------------------------------

                    '---------------------------------Agrega Menú Principal de CxC---------------------------------------------
                    Dim pCxCMenu As Integer = ONewBAL.CreateMenuItem(0, m_AssemblyName, "", m_AssemblyName)

                    '########Crea Libro padre de libros activos######################################################
                    Dim oPadreLibros As New CoreFoundation.eBook.BusinessLayer.CLS_Book
                    '----------------------------------Agrega Item Configuración de Menú CxC------------------------------------
                    Dim mCxCConfigMenu As Integer = ONewBAL.CreateMenuItem(pCxCMenu, "Configuración", "", m_AssemblyName)

                    '----------------------------------Agrega Item Inicializa Sistema------------------------------------
                    Dim mCxCConfigInicializa As Integer = ONewBAL.CreateMenuItem(mCxCConfigMenu, "Inicializa Sistema", "", m_AssemblyName)

                    '----------------------------------Agrega Opcionese CxC Menu Configuración - Inicializa Sistema------------------------------------
                    Dim mCxCConfigAsistente As Integer = ONewBAL.CreateMenuOption(mCxCConfigInicializa, "Asistente de configuración inicial", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS ASISTENTE",
                                                                                     Nothing, "", m_AssemblyName)
                    ' Each EXE option passes mDefaultCxCExe plus an argument string that starts
                    ' with the tokens &USR &PASS and ends with a keyword naming the screen to
                    ' open: X here, ASISTENTE in the option above. Options that share a keyword,
                    ' such as PB, PC and APERTURA, open the same screen from two places in the
                    ' menu.
                    Dim mIntroVideo As Integer = ONewBAL.CreateMenuOption(mCxCConfigInicializa, "Video Introducción a CxC", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS X",
                                                                                    Nothing, "", m_AssemblyName)
                    ' INTEGRADOR options take the integrator Id where EXE options take an
                    ' executable and argument string. Icons are passed as PNG byte arrays, or as
                    ' Nothing when the option has no icon.
                    Dim mCxCConfigCatalogos As Integer = ONewBAL.CreateMenuOption(mCxCConfigInicializa, "Catálogo de Clientes", "", "INTEGRADOR", oIntegrador.Id, PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Group, Imaging.ImageFormat.Png),
                                                                                     "", m_AssemblyName)
                    ' Same command as the Asigna Cuenta a Clientes option under Procesos; both use
                    ' the PB keyword. VerifyCxCRibbon uses the first of the two rows its caption
                    ' lookup returns.
                    Dim mCxCConfigDeptosCuentas As Integer = ONewBAL.CreateMenuOption(mCxCConfigInicializa, "Asigna Cuenta a Clientes", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS PB",
                                                    PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_Check, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    ' Paired with the Procesos entry of the same caption through the PC keyword.
                    Dim mCxCConfigDeptosCuentasProductos As Integer = ONewBAL.CreateMenuOption(mCxCConfigInicializa, "Asigna Cuenta a Productos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS PC",
                                   Nothing, "", m_AssemblyName)
                    ' This caption is spelled Catalogo, without the accent. It differs from the
                    ' Configuración Básica entry and from the caption VerifyCxCRibbon searches
                    ' for.
                    Dim mCxCArbolCuentas As Integer = ONewBAL.CreateMenuOption(mCxCConfigInicializa, "Catalogo de Cuentas", "", "ARBOL", oTreeConfig.Id, PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_Search, Imaging.ImageFormat.Png),
                                                                                     "", m_AssemblyName)
                    ' Also offered under Procesos with the same APERTURA keyword.
                    Dim mCxCImportaPolizaApertura As Integer = ONewBAL.CreateMenuOption(mCxCConfigInicializa, "Importación Póliza de Apertura", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS APERTURA",
                                                                                 Nothing, "", m_AssemblyName)

                    '----------------------------------Agrega Item Configuración Básica------------------------------------
                    Dim mCxCConfigBasica As Integer = ONewBAL.CreateMenuItem(mCxCConfigMenu, "Configuración Básica", "", m_AssemblyName)

                    '----------------------------------Agrega Opcionese CxC Menu Configuración - Configuración Básica------------------------------------
                    Dim mCxCConfigBasicaCatalogos As Integer = ONewBAL.CreateMenuOption(mCxCConfigBasica, "Catálogo de Clientes", "", "INTEGRADOR", oIntegrador.Id, PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Group, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    ' Its accented caption, Catálogo de Cuentas, is the one VerifyCxCRibbon's
                    ' account-catalog entry can match.
                    Dim mCxCConfigBasicaArbolCuentas As Integer = ONewBAL.CreateMenuOption(mCxCConfigBasica, "Catálogo de Cuentas", "", "ARBOL", oTreeConfig.Id, PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_Search, Imaging.ImageFormat.Png), "", m_AssemblyName)

                    '----------------------------------Agrega Item Configuración Avanzada------------------------------------
                    Dim mCxCConfigAvanzada As Integer = ONewBAL.CreateMenuItem(mCxCConfigMenu, "Configuración Avanzada", "", m_AssemblyName)

                    '----------------------------------Agrega Opcionese CxC Menu Configuración - Configuración Avanzada------------------------------------
                    Dim mCxCConfigTipoMovimientos As Integer = ONewBAL.CreateMenuOption(mCxCConfigAvanzada, "Tipos de Movimientos", "", "BOOK", oPadreLibros.GetId("eTipoMovimiento"), Nothing, "", m_AssemblyName)
                    ' Department tree option, targeting the Id checked at the start of this
                    ' method.
                    Dim mCxCConfigDeptoContables As Integer = ONewBAL.CreateMenuOption(mCxCConfigAvanzada, "Departamentos Contables", "", "ARBOL", oTreeConfigDepto.Id, PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_New, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    ' The only option in this method that launches eBook.exe instead of
                    ' mDefaultCxCExe. It has its own argument string.
                    Dim mCxCConfigCuentasDepto As Integer = ONewBAL.CreateMenuOption(mCxCConfigAvanzada, "Relación Cuenta-Deptos.", "", "EXE", "eBook.exe", "&USR &PASS XEBD240010 CXC", Nothing, "", m_AssemblyName)
                    ' oPadreLibros resolves book ids by book name for the BOOK options. The three
                    ' BOOK entries use eTipoMovimiento, eClaveBusqueda and DepartamentosVirtual.
                    Dim mCxCConfigClavesbusq As Integer = ONewBAL.CreateMenuOption(mCxCConfigAvanzada, "Claves de Busqueda", "", "BOOK", oPadreLibros.GetId("eClaveBusqueda"), Nothing, "", m_AssemblyName)
                    ' The general configuration and company data options differ only in caption
                    ' and keyword, CG here and CADE below.
                    Dim mCxCConfigGral As Integer = ONewBAL.CreateMenuOption(mCxCConfigAvanzada, "Configuración General", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CG", Nothing, "", m_AssemblyName)


                    Dim mCxCConfigDatosEmpresa As Integer = ONewBAL.CreateMenuOption(mCxCConfigAvanzada, "Datos de la Empresa", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CADE", Nothing, "", m_AssemblyName)
                    ' Opens the DepartamentosVirtual book by id. GetDefaultBookStruct declares
                    ' that book, and ExecuteAssemblyBookStructure adds its helps.
                    Dim mCxCConfigDeptosVirtuales As Integer = ONewBAL.CreateMenuOption(mCxCConfigAvanzada, "Departamentos Virtuales", "", "BOOK", oPadreLibros.GetId("DepartamentosVirtual"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_New, Imaging.ImageFormat.Png), "", m_AssemblyName)


                    '----------------------------------Agrega Item Operación Diaria------------------------------------
                    Dim pCxCOperacion As Integer = ONewBAL.CreateMenuItem(pCxCMenu, "Operación", "", m_AssemblyName)

                    '----------------------------------Agrega Item Operación Diaria------------------------------------
                    Dim mCxCOperacionDiaria As Integer = ONewBAL.CreateMenuItem(pCxCOperacion, "Diaria", "", m_AssemblyName)

                    '----------------------------------Agrega Opcionese CxC Menu Operación - Diaria------------------------------------
                    Dim mCxCCapturaPoliza As Integer = ONewBAL.CreateMenuOption(mCxCOperacionDiaria, "Captura de Póliza", "", "CAPTURA", oPolizaInfo.Id, PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Window_Dialog, Imaging.ImageFormat.Png), "", m_AssemblyName)

                    ' Captura de Póliza, Importar Facturas a Pólizas, Capturar Pagos a Facturas
                    ' and the semaphore option are captions that VerifyCxCRibbon looks up by text.
                    ' Editing one of these captions requires the same edit in the ribbon list.
                    Dim mCxCImportaFacturasAPolizas As Integer = ONewBAL.CreateMenuOption(mCxCOperacionDiaria, "Importar Facturas a Pólizas", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS INTERFASE",
                                                                                     PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Rename, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    ' Keyword INTERFASE_PEND_CONT. This option is not in the ribbon list, so it
                    ' appears only in the menu.
                    Dim mCxCContabiliza As Integer = ONewBAL.CreateMenuOption(mCxCOperacionDiaria, "Facturas Pendientes X Contabilizar", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS INTERFASE_PEND_CONT",
                                                                                     PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Invoices, Imaging.ImageFormat.Png), "", m_AssemblyName)

                    ' Keyword PAGOS_CXC. Its caption is copied into the ribbon's Opciones CxC
                    ' group.
                    Dim mCxCRecepcionPagos As Integer = ONewBAL.CreateMenuOption(mCxCOperacionDiaria, "Capturar Pagos a Facturas", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS PAGOS_CXC",
                                                                                     PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Loan, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    ' SEMAFORO option pointing at the semaphore configuration Id resolved at the
                    ' top of the method.
                    Dim mCxCSemaforo As Integer = ONewBAL.CreateMenuOption(mCxCOperacionDiaria, "Semáforo de Facturas VENCIDAS", "", "SEMAFORO", oConfig.Id, PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.semaphore_ico, Imaging.ImageFormat.Png), "", m_AssemblyName)

                    '-------Estado de Cuenta de Clientes----------------------------------
                    Dim mCxCEstadosCliente As Integer = ONewBAL.CreateMenuOption(mCxCOperacionDiaria, "Estados de Cuenta", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS EDOSCTA", Nothing, "", m_AssemblyName)

                    '--------------------------------------------------------------------

                    '----------------------------------Agrega Item Operación Mensual------------------------------------

                    Dim mCxCOperacionMensual As Integer = ONewBAL.CreateMenuItem(pCxCOperacion, "Mensual", "", m_AssemblyName)
                    '----------------------------------Agrega Opcionese CxC Menu Operación - Mensual------------------------------------

                    '----------------------------cierres
                    Dim MensualCierres As Integer = ONewBAL.CreateMenuOption(mCxCOperacionMensual, "Apertura De Mes", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CIERRES APERTURA",
                                                                                     Nothing, "", m_AssemblyName)
                    '----------------------------cierres
                    Dim MensualCierresCierre As Integer = ONewBAL.CreateMenuOption(mCxCOperacionMensual, "Cierre Mensual", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CIERRES CIERRE",
                                                                                Nothing, "", m_AssemblyName)
                    '----------------------------cierres
                    Dim MensualRecalculosaldos As Integer = ONewBAL.CreateMenuOption(mCxCOperacionMensual, "Recalculo De Saldos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CIERRES RECALCULO",
                                                                                Nothing, "", m_AssemblyName)

                    '----------------------------------Agrega Opcionese CxC Menu Reportes------------------------------------
                    Dim pCxCReportes As Integer = ONewBAL.CreateMenuItem(pCxCMenu, "Reportes", "", m_AssemblyName)

                    '----------------------------------Agrega Opcionese CxC Menu Reportes - Operativos------------------------------------
                    Dim pCxCReporOperativos As Integer = ONewBAL.CreateMenuItem(pCxCReportes, "Operativos", "", m_AssemblyName)

                    ' REPORTE options store the id that CLS_ReportBAL.GetId returns for a report
                    ' key. Caption and key are independent of each other, as the next two options
                    ' show.
                    Dim mCxCAntiguedadDeSaldosResumido As Integer = ONewBAL.CreateMenuOption(pCxCReporOperativos, "Antiguedad de Saldos Resumido", "", "REPORTE", oReportBAL.GetId("cxcAntiguedadDeSaldosResumido"),
                                                                                             PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Clipboard, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    ' The Detallado caption is tied to the SinFactCeros key, while Historial below
                    ' uses the plain cxcAntiguedadDeSaldosDetallado key. The two statement reports
                    ' follow the same pattern.
                    Dim mCxCAntiguedadDeSaldosDetallado As Integer = ONewBAL.CreateMenuOption(pCxCReporOperativos, "Antiguedad de Saldos Detallado", "", "REPORTE", oReportBAL.GetId("cxcAntiguedadDeSaldosDetalladoSinFactCeros"),
                                                                                              PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Clipboard_Search, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    ' Together with the two aging reports above, this is one of the three report
                    ' captions VerifyCxCRibbon copies into its Reportes group.
                    Dim mCxCAntiguedadDeSaldosDetalle As Integer = ONewBAL.CreateMenuOption(pCxCReporOperativos, "Antiguedad de Saldos Historial", "", "REPORTE", oReportBAL.GetId("cxcAntiguedadDeSaldosDetallado"),
                                                                                            PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Clipboard_History, Imaging.ImageFormat.Png), "", m_AssemblyName)


                    ' A submenu item inside Operativos. Its id is the parent of the two statement
                    ' reports.
                    Dim mCxCEdoDeCtaDetallado As Integer = ONewBAL.CreateMenuItem(pCxCReporOperativos, "Estados de Cuenta", "", m_AssemblyName)
                    ' Detallado again maps to the SinFactCeros variant of the statement report.
                    Dim mCxCEdoDeCtaDetalladoReporte As Integer = ONewBAL.CreateMenuOption(mCxCEdoDeCtaDetallado, "Estado de Cuenta Detallado", "", "REPORTE", oReportBAL.GetId("cxcEstadoDeCuentaDetalladoSinFactCeros"), Nothing, "", m_AssemblyName)
                    Dim mCxCEdoDeCtaDetallado2Reporte As Integer = ONewBAL.CreateMenuOption(mCxCEdoDeCtaDetallado, "Estado de Cuenta Historial", "", "REPORTE", oReportBAL.GetId("cxcEstadoDeCuentaDetallado"), Nothing, "", m_AssemblyName)


                    ' Submenu grouping the trial-balance and ledger reports. Its id is the parent
                    ' of the four options below.
                    Dim mCxCBalanzaComprobacion As Integer = ONewBAL.CreateMenuItem(pCxCReporOperativos, "Balanza y Auxiliares", "", m_AssemblyName)
                    Dim mCxCBalanzaComprobacionReporte As Integer = ONewBAL.CreateMenuOption(mCxCBalanzaComprobacion, "Balanza de Comprobación", "", "REPORTE", oReportBAL.GetId("cxcBalanzaDeComprobacion"),
                                                                                             PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Sharing, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    Dim mCxCAuxiliarMensualReporte As Integer = ONewBAL.CreateMenuOption(mCxCBalanzaComprobacion, "Auxiliar Mensual", "", "REPORTE", oReportBAL.GetId("cxcAuxiliarDeCuentas"),
                                                                                          PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_Search, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    Dim mCxCAuxiliarAnualReporte As Integer = ONewBAL.CreateMenuOption(mCxCBalanzaComprobacion, "Auxiliar Anual", "", "REPORTE", oReportBAL.GetId("cxcAuxiliarDeCuentasAnual"),
                                                                                        PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_Information, Imaging.ImageFormat.Png), "", m_AssemblyName)

                    Dim mCxCBalanzaComprobacion2Reporte As Integer = ONewBAL.CreateMenuOption(mCxCBalanzaComprobacion, "Balanza de Comprobación Anual", "", "REPORTE", oReportBAL.GetId("cxcBalanzaDeComprobacionAnual"),
                                                                                              PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Sharing, Imaging.ImageFormat.Png), "", m_AssemblyName)


                    'Pólizas

                    Dim mCxCPolizas As Integer = ONewBAL.CreateMenuItem(pCxCReporOperativos, "Pólizas", "", m_AssemblyName)
                    ' Voucher reports by date, full and summarised, under the Pólizas submenu.
                    Dim mCxCPolizasReporte As Integer = ONewBAL.CreateMenuOption(mCxCPolizas, "Pólizas x Fecha", "", "REPORTE", oReportBAL.GetId("cxcPolizasxFecha"),
                                                                                  PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Data_3_List_4, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    Dim mCxCPolizasReporte2 As Integer = ONewBAL.CreateMenuOption(mCxCPolizas, "Pólizas x Fecha Resumida", "", "REPORTE", oReportBAL.GetId("cxcPolizasXFechaResumen"),
                                                                                   PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Data_3_Table_2, Imaging.ImageFormat.Png), "", m_AssemblyName)

                    'Provicional
                    Dim mCxCPolizasReporte3 As Integer = ONewBAL.CreateMenuOption(mCxCPolizas, "Exportar Póliza Contpaq", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS POLIZACONTPAQ",
                                                                                      Nothing, "", m_AssemblyName)

                    '---------------------------------------------------------------------------
                    '----------------------------------Agrega Opcionese CxC Menu Reportes - Gerenciales------------------------------------
                    Dim pCxCReporGerenciales As Integer = ONewBAL.CreateMenuItem(pCxCReportes, "Gerenciales", "", m_AssemblyName)
                    '---------------------------------------------------------------------------

                    '----------------------------------Agrega Opcionese CxC Menu Reportes - Exclusivos de Cliente------------------------------------
                    Dim pCxCReporExclusivo As Integer = ONewBAL.CreateMenuItem(pCxCReportes, "Exclusivos del Cliente", "", m_AssemblyName)
                    '-------------------------------------------------------------------------------------------------------------------------------


                    '-Procesos----------------------------------------------------------
                    Dim pCxCProcesos As Integer = ONewBAL.CreateMenuItem(pCxCMenu, "Procesos", "", m_AssemblyName)

                    ' Procesos repeats the PB and PC commands with the same arguments as the
                    ' Inicializa Sistema entries.
                    Dim mCxCConfigDeptosCuentasClientes As Integer = ONewBAL.CreateMenuOption(pCxCProcesos, "Asigna Cuenta a Clientes", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS PB",
                                            PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_Check, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    Dim mCxCDeptosCuentasProductos As Integer = ONewBAL.CreateMenuOption(pCxCProcesos, "Asigna Cuenta a Productos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS PC",
                                                                                                       Nothing, "", m_AssemblyName)
                    ' Keyword FILLLEVEL, for the account catalog levels screen.
                    Dim mCxCFillLevel As Integer = ONewBAL.CreateMenuOption(pCxCProcesos, "Niveles en Catálogo de Cuentas", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS FILLLEVEL",
                                               Nothing, "", m_AssemblyName)

                    Dim mCxCImportaApertura As Integer = ONewBAL.CreateMenuOption(pCxCProcesos, "Importación Póliza de Apertura", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS APERTURA",
                                                             Nothing, "", m_AssemblyName)

                    ' Keyword CHK_CXC. This option starts the verification screen from the menu.
                    Dim mCxCChkCxC As Integer = ONewBAL.CreateMenuOption(pCxCProcesos, "Verificación de ChkCxC", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CHK_CXC",
                                                               Nothing, "", m_AssemblyName)

                    '-------------------------

                    'Manuales y videos
                    Dim pCxCManuales As Integer = ONewBAL.CreateMenuItem(pCxCMenu, "Manuales y Videos", "", m_AssemblyName)
                    '------------------------------------------------------------------------------------

                End If
            Catch ex As Exception
                ' Prefixes this method's name. When called from ExecuteAssemblyBookStructure, the
                ' message is prefixed a second time.
                Dim lsMessage As String = String.Format("CLS_ChkCxCBAL.VerifyCxCMenu: {0}", ex.Message)
                Console.WriteLine(lsMessage)
                Throw New Exception(lsMessage)
            End Try
        End Sub

        ''' <summary>
        ''' Adds the module's ribbon block when no ribbon row has Description or ProgramCode equal
        ''' to 'CxC'. It inserts a root row (ItemType 0), two group rows (ItemType 1) and child rows
        ''' (ItemType 2) that point at existing menu options found by caption. It must therefore run
        ''' after VerifyCxCMenu, or the caption lookups find nothing and both groups stay empty.
        ''' </summary>
        Public Sub VerifyCxCRibbon()
            Dim oRibbonConfig As New CoreFoundation.Estuder.BusinessLayer.CLS_RibbonConfiguration()
            ' The table is read before the Try, so a failure here reaches the caller without this
            ' method's prefix.
            Dim loRow As DataTable = oRibbonConfig.GetSimpleTable()
            Try
                'Verifica si existe la opción de Cuentas Por Cobrar
                Dim CxCArray As Array = loRow.Select("Description = 'CxC' Or ProgramCode = 'CxC'")

                ' Any matching row, including one left by an earlier partial run, skips the whole
                ' block.
                If CxCArray.Length <= 0 Then

                    '-----------------------------INSERCIÓN DE CUENTAS POR COBRAR EN EL RIBBON-------------------------------
                    Dim oRibbonConfigParentCxC As New CLS_RibbonConfigurationInfo()
                    ' Root row with ParentId 0, ItemType 0 and Order 0. InsertParent returns its
                    ' id, which both groups use as their ParentId.
                    With oRibbonConfigParentCxC
                        .Descripcion = m_AssemblyName
                        .ParentId = 0
                        .Order = 0
                        .ItemType = 0
                        'Si se hereda, se debe comentar
                        .ProgramCode = m_AssemblyName
                    End With
                    ' Assigning Nothing to an Integer gives 0. The next line replaces it with the
                    ' id returned by InsertParent.
                    Dim parentId As Integer = Nothing
                    parentId = oRibbonConfig.InsertParent(oRibbonConfigParentCxC)
                    '-----------------------------INSERCIÓN DE CUENTAS POR COBRAR EN EL RIBBON-------------------------------

                    '-----------------------------INSERCIÓN DE OPCIONES CUENTAS POR COBRAR EN EL RIBBON-------------------------------
                    Dim oRibbonConfigParentOpCxC As New CLS_RibbonConfigurationInfo()
                    ' First group, Opciones CxC, which holds the operational screens.
                    With oRibbonConfigParentOpCxC
                        .Descripcion = "Opciones CxC"
                        .ParentId = parentId
                        .Order = 0
                        .ItemType = 1 'Padre
                        'Si se hereda, se debe comentar
                        .ProgramCode = m_AssemblyName
                    End With
                    Dim parentOPCxC As Integer = Nothing
                    ' Id of the Opciones CxC group, used as ParentId by every child row inserted
                    ' in the next loop.
                    parentOPCxC = oRibbonConfig.InsertParent(oRibbonConfigParentOpCxC)

                    ' Captions copied into the Opciones CxC group, in insertion order. They must
                    ' stay in step with the captions VerifyCxCMenu writes.
                    Dim loCxCOptions As New List(Of String)
                    loCxCOptions.Add("Catálogo de Clientes")
                    ' Written with the accent, so of the two account-catalog captions
                    ' VerifyCxCMenu creates, only the one under Configuración Básica can match it.
                    loCxCOptions.Add("Catálogo de Cuentas")
                    loCxCOptions.Add("Asigna Cuenta a Clientes")
                    loCxCOptions.Add("Captura de Póliza")
                    loCxCOptions.Add("Importar Facturas a Pólizas")
                    loCxCOptions.Add("Capturar Pagos a Facturas")
                    loCxCOptions.Add("Semáforo de Facturas VENCIDAS")

                    ' The option table is read once and reused by both loops, so menu options
                    ' added after this point are not seen.
                    Dim oRowOptions As DataTable = oRibbonConfig.GetOptionMenu()
                    For Each Option_CxC As String In loCxCOptions
                        Dim oRibbonConfigCxC As New CLS_RibbonConfigurationInfo()
                        ' The caption goes inside single quotes in a DataTable filter, so every
                        ' name in the list above must match a menu option's Opcion text exactly
                        ' and must not contain an apostrophe. A caption with no match is skipped,
                        ' so an older menu lacking it still gets the rest of the ribbon. If a
                        ' caption appears twice in the menu, as "Catálogo de Clientes" and
                        ' "Asigna Cuenta a Clientes" do, the first row returned is used.
                        Dim optionRowsCxC As DataRow() = oRowOptions.Select(String.Format("Opcion = '{0}'", Option_CxC))
                        If optionRowsCxC.Length = 0 Then Continue For
                        Dim optionRowCxC As DataRow = optionRowsCxC(0)
                        ' Column 0 is taken as the option id and column 1 as its display text,
                        ' which relies on GetOptionMenu returning them in that order. The implicit
                        ' conversions throw on DBNull, and the Catch then reports that with this
                        ' method's prefix.
                        Dim MenuOptionIdCxC As Integer = optionRowCxC(0)
                        Dim descriptionCxC As String = optionRowCxC(1)
                        With oRibbonConfigCxC
                            .Descripcion = descriptionCxC
                            ' ItemType 2 marks a child row. It links to the menu option through
                            ' MenuOptionId and sits under the Opciones CxC group.
                            .ItemType = 2 'Hijos
                            .MenuOptionId = MenuOptionIdCxC
                            .Order = 0
                            .ParentId = parentOPCxC
                            'Si se hereda, se debe comentar
                            .ProgramCode = m_AssemblyName
                        End With
                        ' One row is inserted per matched caption. A caption listed twice would be
                        ' inserted twice, because nothing in the loop checks for duplicates.
                        oRibbonConfig.InsertChild(oRibbonConfigCxC)
                    Next
                    '-----------------------------INSERCIÓN DE OPCIONES CUENTAS POR COBRAR EN EL RIBBON----------------------------------

                    '-----------------------------INSERCION DE REPORTES DE CUENTAS POR COBRAR EN EL RIBBON---------------------------------
                    Dim oRibbonConfigReportesCxC As New CLS_RibbonConfigurationInfo()
                    ' Second group, Reportes, under the same root as Opciones CxC.
                    With oRibbonConfigReportesCxC
                        .Descripcion = "Reportes"
                        .ParentId = parentId
                        .Order = 0
                        .ItemType = 1 'Padre
                        'Si se hereda, se debe comentar
                        .ProgramCode = m_AssemblyName
                    End With
                    Dim parentRptCxC As Integer = Nothing
                    parentRptCxC = oRibbonConfig.InsertParent(oRibbonConfigReportesCxC)

                    ' Only the three aging reports go into the ribbon. The other report options
                    ' VerifyCxCMenu creates appear only in the menu.
                    Dim loCxCReportes As New List(Of String)
                    loCxCReportes.Add("Antiguedad de Saldos Resumido")
                    loCxCReportes.Add("Antiguedad de Saldos Detallado")
                    loCxCReportes.Add("Antiguedad de Saldos Historial")

                    For Each report_cxc As String In loCxCReportes
                        Dim oRibbonConfigCxCRt As New CLS_RibbonConfigurationInfo()
                        ' Same lookup and skip rule as the options loop. Each of these three
                        ' captions appears once in the menu VerifyCxCMenu builds, so the first row
                        ' is the only row.
                        Dim optionRowsCxCRt As DataRow() = oRowOptions.Select(String.Format("Opcion = '{0}'", report_cxc))
                        If optionRowsCxCRt.Length = 0 Then Continue For
                        Dim optionRowCxCRt As DataRow = optionRowsCxCRt(0)
                        Dim MenuOptionIdCxCRt As Integer = optionRowCxCRt(0)
                        Dim descriptionCxCRt As String = optionRowCxCRt(1)
                        With oRibbonConfigCxCRt
                            .Descripcion = descriptionCxCRt
                            .ItemType = 2 'Hijos
                            .MenuOptionId = MenuOptionIdCxCRt
                            .Order = 0
                            .ParentId = parentRptCxC
                            'Si se hereda, se debe comentar
                            .ProgramCode = m_AssemblyName
                        End With
                        ' Each matched report becomes an ItemType 2 child of the Reportes group.
                        oRibbonConfig.InsertChild(oRibbonConfigCxCRt)
                    Next
                    '-----------------------------INSERCIÓN DE REPORTES DE CUENTAS POR COBRAR EN EL RIBBON---------------------------------

                End If

            Catch ex As Exception
                ' Same wrapping as the menu method, so a ribbon failure also reaches the setup
                ' caller with two prefixes.
                Dim lsMessage As String = String.Format("CLS_ChkCxCBAL.VerifyCxCRibbon: {0}", ex.Message)
                Console.WriteLine(lsMessage)
                Throw New Exception(lsMessage)
            End Try
        End Sub

        '...Si es requerido se inserta algo---------------------------------------------------------------------------------------------
        Private Sub InsertaRegistrosDefault()
            ' Seeds default records for the catalog books in the order written. This private
            ' method is reached only from ExecuteAssemblyBookStructure, right after the base
            ' ExecuteAssemblyBookStructure call.
            Try
                'Inserta los tipos de movimientos
                Dim obal As New CLS_TipoMovimientosBAL
                ' Movement types are seeded first. The voucher helps set up later include
                ' AyudaCampo_TipoMovimiento.
                obal.InsertaRegistrosDefault()

                'Inserta las claves de busqueda
                Dim obalclaves As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ClaveBusquedaBAL
                ' Search keys are seeded before the AyudaCampo_ClaveBusqueda voucher help is
                ' created.
                obalclaves.InsertaRegistrosDefault()

                'Inserta los departamentos simples
                Dim obalDeptos As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_DepartamentoBAL
                ' Departments are seeded before the department helps on products and voucher rows
                ' are created.
                obalDeptos.InsertaRegistrosDefault()

                'Inserta los meses
                Dim oBalMeses As New CLS__MesesBAL
                ' Months are seeded through CLS__MesesBAL, while GetDefaultBookStruct takes the
                ' months book structure from InternalBooks.CLS_MesesBAL.
                oBalMeses.InsertaRegistrosDefault()

                '-Inserta Registros a Libro de Años-----------------------------
                Dim oBalAnio As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_AniosBAL
                ' Years are seeded through the same InternalBooks class that supplies the years
                ' book structure.
                oBalAnio.InsertaRegistrosDefault()

                'Inserta los Status de Semáforo
                Dim oStatus As New CLS__StatusSemaforoBAL
                ' Semaphore statuses are seeded before ExecuteAssemblyBookStructure calls
                ' GetHelp_StatusSemaforo.
                oStatus.InsertaRegistrosDefault()

                '-Pone drivers default a estado de cuenta--------------------------------
                Dim oDriverEstadoCuenta As New CLS__DriverEstadoDeCuentaBAL
                ' Statement drivers, whose book is declared by the same
                ' CLS__DriverEstadoDeCuentaBAL class in GetDefaultBookStruct.
                oDriverEstadoCuenta.InsertaRegistrosDefault()

                '-Pone datos default a Tipos de Cuenta--------------------------------
                Dim oTiposDeCuenta As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_TiposDeCuentaBAL
                ' Account types come from the InternalBooks class that also declares their book.
                oTiposDeCuenta.InsertaRegistrosDefault()

                '-----------------------------------------------------------------
                '-Pone datos default a Bancos---------------------------------
                Dim oBank As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_BankBAL
                ' Banks are seeded last. Their book is declared through CLS_BankBAL in
                ' GetDefaultBookStruct.
                oBank.InsertaRegistrosDefault()

            Catch ex As Exception
                ' Any failure among the seed steps stops the remaining ones. The message is
                ' prefixed here and again by ExecuteAssemblyBookStructure.
                Dim lsMessage As String = String.Format("CLS_ChkCxCBAL.InsertaRegistrosDefault: {0}", ex.Message)
                Console.WriteLine(lsMessage)
                Throw New Exception(lsMessage)
            End Try
        End Sub

    End Class

End Namespace
