Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.ContaNet.BusinessLayer

Namespace BusinessLayer
	''' <summary>
	''' Setup for the CxC assembly. It declares the books, fills default records, runs database
	''' scripts, and builds the menu and ribbon. Each method rethrows with its own name, so one
	''' failing step stops every step after it.
	''' </summary>
	Public Class CLS_ChkCxCBAL
		Inherits CLS_AssemblyStructure

#Region "Atributos"

		''' <summary>
		''' Used as the ProgramCode of every menu and ribbon item and as the owner passed to each
		''' book structure. The ribbon guard in VerifyCxCRibbon repeats this value as a literal, so
		''' both must change together.
		''' </summary>
		Private Const m_AssemblyName As String = "CxC"
		Private Const m_AssemblyDescription As String = "Módulo Cuentas por Cobrar."

        ''' <summary>
        ''' Target of every EXE option this class creates, except "Relación Cuenta-Deptos.", which
        ''' launches eBook.exe.
        ''' </summary>
        Private Const mDefaultCxCExe As String = "Sinf.exe"

        ''' <summary>
        ''' Set this before ExecuteAssemblyBookStructure or VerifyCxCMenu. Its value is copied into
        ''' the semaphore and account objects those methods create, and an empty value is passed on
        ''' unchanged.
        ''' </summary>
        Public ApplicationPath As String = ""
		''' <summary>
		''' Se define la clave de la configuración de póliza que usará el módulo de SinfCxC
		''' </summary>
		''' <remarks></remarks>
		Public Const ClavePolizaCxC As String = "PolizaCxC"

        ''' <summary>
        ''' Every CLS_PolizaBAL in this class is built on this book name, both when its structure is
        ''' declared and when its capture is created.
        ''' </summary>
        Public Const PolizaBookName As String = "ePoliza"

#End Region

#Region "Métodos Públicos"

		''' <summary>
		''' Ejecuta la creación de la estructura de books y configuración del ensamblado.
		''' </summary>
		''' <returns></returns>
		Public Overrides Function ExecuteAssemblyBookStructure() As Integer
			Try
				'Se ejecuta la creación de books base.
				MyBase.ExecuteAssemblyBookStructure()

				'Inserta Registros Default de todos los Books
				Me.InsertaRegistrosDefault()

				'Se llena la tabla eCuenta, con catalogos SAT
                Dim DefaultBooks As New CLS_CuentaContableBAL()
                ' DefaultBooks is kept and used again after the menus for VerifyCuentasContables.
                DefaultBooks.InsertaRegistrosDefault()
                DefaultBooks.InsertaRegistrosDefaultFlujo()

                'Se llena la tabla de Ayuda
                Dim otrosBal As New CLS_OtherHelps()
				otrosBal.AyudaCampoCuenta_eClient()
				otrosBal.AyudaCampoCuenta_eProducts()
				otrosBal.AyudaCampoDepto_eProducts()

                'Se ejecuta el script encargado de llenar la configuracion básica que se usa el modulo de Sinf para los reportes.
                Dim StatusSemaforoBal As New CLS__StatusSemaforoBAL()

                'Se lanza la función que llamará el SP para llenar los datos del help
                StatusSemaforoBal.GetHelp_StatusSemaforo()

                'Se lanza el alta del help de subcuentas
                Dim instanciaConfigGral As New CLS_ConfigGralBAL()
                instanciaConfigGral.AyudaCampos_CuentasIVA()
                instanciaConfigGral.InsertaRegistrosDefault()

                Dim CxCProjectVariablesBAL As New CLS__CxCProjectVariablesBAL
                CxCProjectVariablesBAL.InsertaRegistrosDefault()

                'Se crea el book de dcaptura de pólzia
                Dim polizaBAL As New CLS_PolizaBAL(PolizaBookName)
				' Must run before VerifyCxCMenu, which looks this capture up by the same key and
				' throws without it.
				polizaBAL.GetOrCreateCapturaPoliza(ClavePolizaCxC)
                polizaBAL.AyudaCampo_CuentaNivel8()
                polizaBAL.AyudaCampo_ClaveBusqueda()
                polizaBAL.AyudaCampo_TipoMovimiento()
				polizaBAL.AyudaCampo_DepartamentoNivel8()
				polizaBAL.ImportacionDescripCuenta()
				polizaBAL.AyudaCampo_CuentaFlujoNivel8()

				'Creamos el Report Design.
				Dim basicReportBAL As New CLS_BasicCxCReportBAL()
				' Reports are created here so that VerifyCxCMenu can resolve them with
				' reportBal.GetId by name. Each report option points at whatever id that lookup
				' returns.
				basicReportBAL.CreateBasicReports()

                'Se ejecuta el script que crea la funcion de calculo de saldo inicial, se utiliza el parametro CveCtaContable
                Dim scriptSINF As New CLS__ScriptsSINFbal
                ' scriptSINF is reused after the CxC scripts to create the poliza index by
                ' CveCtaContable and NumReferencia.
                scriptSINF.ExecuteScript_fnt_SaldoInicial_CveCtaContable_ESALDO()
                scriptSINF.ExecuteScript_GeneraEdosCta()

                Dim basicReportSinfBal As New CLS_BasicSINFReportBAL
                basicReportSinfBal.CreateBasicReports()

                'Se crea el catalogo de clientes como tipo lista para el tipo de captura de la poliza.
                Dim catalogoClientes As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.DefaultBooks.Client()
                ' VerifyCxCMenu calls the same GetOrCreateDefaultIntegrador and uses the returned
                ' Id for both Catálogo de Clientes options.
                catalogoClientes.GetOrCreateDefaultIntegrador()

                'Se crea la configuración standar de Semáforo para la eBook.
				Dim semaforoStandar As New CLS_SemaphoreBAL()
				semaforoStandar.ApplicationPath = Me.ApplicationPath
				' Must precede VerifyCxCMenu, which reads this config by m_AssemblyName and throws
				' when it is absent.
				semaforoStandar.GetOrCreateSemaphoreDefaultConfig()

				'Esta función, crea el script SP_CXC_CreateCuentaContable para que le de inserción a cuentas contables desde Dalvatix

                Dim scriptBAL As New CLS__ScriptsCxCBAL()
                scriptBAL.ExecuteScript_SP_CXC_CreateCuentaContable()

                'Se crean los scripts para el semaforo de cobranza
                scriptBAL.ExecuteScript_fnt_SemaforoSaldoCxCFactura()
                scriptBAL.ExecuteScript_fnt_DiasDeCreditoCxCFactura()
                scriptBAL.ExecuteScript_FNT_SEMAFOROCLIENTECXCFACTURA()
                scriptBAL.ExecuteScript_FNT_SEMAFOROIDCLIENTECXCFACTURA()
                scriptBAL.ExecuteScript_FNT_SEMAFORORFCCXCFACTURA()
                scriptBAL.ExecuteScript_FNT_SEMAFOROTELEFONOCXCFACTURA()
                scriptBAL.ExecuteScript_FNT_SEMAFOROFECHACXCFACTURA()
                scriptBAL.ExecuteScript_FNT_SEMAFOROIDPREFACTURACXCFACTURA()
                scriptBAL.ExecuteScript_FNT_SEMAFOROSTATUSCXCFACTURA()

                'Scritps agregados debido a que no se crearon por la actualizacion del sistema
                scriptBAL.ExecuteScript_FNT_SEMAFOROIDPOLIZA()
                scriptBAL.ExecuteScript_FNT_SEMAFOROSERIEPOLIZA()


                'Se crea el índice de Póliza por CveCtaContable y NumReferencia
                scriptSINF.Execute_createIndex_Poliza_CveCtaContableNumReferencia()


                Dim sistemaConABAL As New CLS_SistemaContableBAL
				sistemaConABAL.GetOrCreateSistemaContable("SINF")

				Dim deptosvirtualesBal As New CLS_DepartamentosVirtualBAL
				deptosvirtualesBal.AyudaCampo_DepartamentoNivel8()
				deptosvirtualesBal.ImportacionDescripDepto()

				' The menu must exist before the ribbon, because the ribbon links to menu options
				' looked up by their text. Both run after the poliza capture, integrator,
				' semaphore config and reports above are created, since VerifyCxCMenu reads their
				' ids and throws if any is missing.
				Me.VerifyCxCMenu()
                Me.VerifyCxCRibbon()

                DefaultBooks.VerifyCuentasContables()
                Dim semaforoBAL As New CLS_SemaphoreBAL

                Dim imagePath As String = semaforoBAL.GetResourceIcon_Path("FondoCxc")
                Dim clientConfigBAL As New CLS_ClientConfiguration
                clientConfigBAL.InstallBackgroundImage(imagePath)

                Dim sinfPermissionsBAL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Sinf.CLS_PermissionBAL()
                sinfPermissionsBAL.VerifySinfPermissions()

                'Se inserta el default de cuentas cobro Dalvatix
                Dim defaultcuentas As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.Dalvatix.CLS_CuentaPagoBAL()
                defaultcuentas.GetDefaultData()

            Catch ex As Exception
                ' Only the message text is carried into the new exception, prefixed with class and
                ' method name to identify the failing step. The original exception is not
                ' attached, so its type and stack trace end here.
                Dim errMessage As String = String.Format("CLS_ChkCxCBAL.ExecuteAssemblyBookStructure: {0}", ex.Message)
				Console.WriteLine(errMessage)
				Throw New System.Exception(errMessage)
			End Try
		End Function

		Public Overrides Function GetAssemblyDescription() As String
			Return m_AssemblyDescription
		End Function

		'''<summary>
		''' Regresa el nombre del ensamblado.
		''' </summary>
		''' <returns></returns>
		Public Overrides Function GetAssemblyName() As String
			Return m_AssemblyName
		End Function
		Public Overrides Function GetAssemblyIcon() As System.Drawing.Image
			Return My.Resources.CxC2
		End Function

		''' <summary>
		''' Regresa la Url de la página que describe al ensamblado.
		''' </summary>
		''' <returns></returns>
		Public Overrides Function GetAssemblyUrl() As String
			Return "http://www.cuentasweb.example/CxC/"
		End Function

		'''<summary>
		''' Se codificará la estructura de todos los eBooks necesarios para el ensamblado.
		''' </summary>
		''' <returns></returns>
		Public Overrides Function GetDefaultBookStruct() As System.Collections.Generic.List(Of CoreFoundation.eBook.BusinessLayer.CLS_BookStructure)
			Try
				' Any exception while building one structure aborts the whole list. The list is
				' never returned partially filled.
				Dim bookStructList As New System.Collections.Generic.List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookStructure)()

				'Se consulta la estructura del fichero de configuración general del módulo de CxC.
				Dim configGralBAL As New CLS_ConfigGralBAL()
				bookStructList.Add(configGralBAL.GetBookStructure(m_AssemblyName))

				'Se crea la estructura del book de Tipos de Movimientos.
				Dim tMovsBAL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_TipoMovimientosBAL()
				bookStructList.Add(tMovsBAL.GetBookStructure(m_AssemblyName))

				'Se crea la estructura del book eDepartamento.
				Dim deptoBAL As New CLS_DepartamentoBAL()
				bookStructList.Add(deptoBAL.GetBookStructure(m_AssemblyName))

				'Se crea la estructura del book eClaveBusqueda.
				Dim claveBusquedaBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ClaveBusquedaBAL()
				bookStructList.Add(claveBusquedaBAL.GetBookStructure(m_AssemblyName))

				'Se crea la estructura del book eCuenta.
                Dim DefaultBooks As New CLS_CuentaContableBAL()
                bookStructList.Add(DefaultBooks.GetBookStructure(m_AssemblyName))
                Dim relacionCuentaDeptoBAL As New CLS_CuentaContableBAL()
                ' Declares the relation book between the eCuentaContable and eDepartamentoContable
                ' books named in the arguments.
                bookStructList.Add(relacionCuentaDeptoBAL.GetRelacionCuentaDeptoBookStructure(m_AssemblyName, "", "eCuentaContable", "eDepartamentoContable"))
                Dim cuentaFlujoBAL As New CLS_CuentaContableBAL()
                bookStructList.Add(cuentaFlujoBAL.GetCuentaFlujoBookStructure(m_AssemblyName))

                'Se crea la estructura del book eMeses
                Dim mesBAL As New CLS_MesesBAL()
				bookStructList.Add(mesBAL.GetBookStructure(m_AssemblyName))

				'Se crear la estructura del book eAños
				Dim anioBAL As New CLS_AniosBAL()
				bookStructList.Add(anioBAL.GetBookStructure(m_AssemblyName))

                'SE crea un Driver de STATUS DE FACTURA PARA EDOS DE CTA
                Dim _driverEstadoDeCuentaBAL As New CLS__DriverEstadoDeCuentaBAL()
                bookStructList.Add(_driverEstadoDeCuentaBAL.GetBookStructure(m_AssemblyName))

                'Libro informal para el semaforo
                Dim _statusSemaforoBAL As New CLS__StatusSemaforoBAL
                bookStructList.Add(_statusSemaforoBAL.GetBookStructure(m_AssemblyName))

                'Se crea el book para Tipo de Cuenta.
                Dim tiposCuentaBAL As New CLS_TiposDeCuentaBAL()
                bookStructList.Add(tiposCuentaBAL.GetBookStructure(m_AssemblyName))

                'Se crea el book para Captura de Póliza.
                Dim polizaBAL As New CLS_PolizaBAL(PolizaBookName)
                bookStructList.Add(polizaBAL.GetBookStructure(m_AssemblyName))

                'Se crea el book de eSaldo
                Dim DefaultBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_SaldoBAL()
                bookStructList.Add(DefaultBAL.GetBookStructure(m_AssemblyName))

                'Se crea el book de eCliente
                Dim clientBAL As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.DefaultBooks.Client()
                bookStructList.Add(clientBAL.GetClientsBookStructure(m_AssemblyName))

                'Se crea la estructura del book eBanco.
                Dim bankBAL As New CLS_BankBAL()
                bookStructList.Add(bankBAL.GetBookStructure(m_AssemblyName))

                'Se crea la estructura del book eConfiguracionPolizaExpecial
                Dim ConfigPolExpBAL As New CLS_ConfiguracionPolizaExpecialBAL()
                bookStructList.Add(ConfigPolExpBAL.GetBookStructure(m_AssemblyName))

                'Se crea el libro de datos de la empresa
                Dim companyBAL As New CLS_CompaniaBAL()
                bookStructList.Add(companyBAL.GetCompanyInfoBookStructure(m_AssemblyName))

				'Se crea el book de Tipo de Cambio
				Dim tipodecambiodiarioBAL As New CLS_TipoCambioDiarioBAL()
				bookStructList.Add(tipodecambiodiarioBAL.GetBookStructure(m_AssemblyName))

                'Se crea el book de Empresas Consolidadas
                Dim empresasConsolidaBAL As New CLS_EmpresasConsolidaBAL()
                bookStructList.Add(empresasConsolidaBAL.GetBookStructure(m_AssemblyName))

                'Se crea el book de DepartamentosVirtual
                Dim deptoVirtualBAL As New CLS_DepartamentosVirtualBAL()
                bookStructList.Add(deptoVirtualBAL.GetBookStructure(m_AssemblyName))

                'Se crea el book de Respuestas del Banco Privemex
                Dim DepositantesBAL As New CLS_PrivemexRespuestasBAL()
                bookStructList.Add(DepositantesBAL.GetBookStructure(m_AssemblyName))

                'Se crea el book de Depositantes del Banco Privemex
                Dim RespuestasBAL As New CLS_PrivemexDepositantesBAL()
                bookStructList.Add(RespuestasBAL.GetBookStructure(m_AssemblyName))

                'Se crea el book de eBanco.eEstadoDeCuenta
                Dim BanCtaBAL As New CLS_PrivemexEstadoDeCuentaBAL()
                bookStructList.Add(BanCtaBAL.GetBookStructure(m_AssemblyName))

                'Se crea el book de Importación de Depositos del Banco Privemex
                Dim ePrivemexBAL As New CLS_PrivemexDepositosBAL()
                bookStructList.Add(ePrivemexBAL.GetBookStructure(m_AssemblyName))

                Return bookStructList
			Catch ex As Exception
				Dim errMessage As String = String.Format("CLS_ChkCxCBAL.GetDefaultBookStruct: {0}", ex.Message)
				Console.WriteLine(errMessage)
				Throw New System.Exception(errMessage)
			End Try
		End Function
#End Region

		''' <summary>
		''' Builds the CxC menu tree under one root in this order: Configuración, Operación,
		''' Reportes, Procesos, and Manuales y Videos. Gerenciales, Exclusivos del Cliente and
		''' Manuales y Videos are created without options.
		''' </summary>
		Public Sub VerifyCxCMenu()
			Try
				'1) Verificamos que no exista el menú para el ensamblado a checar
				Dim menuEO As New CLS_MenuInfo()
				menuEO.ProgramCode = m_AssemblyName
				menuEO.ParentId = 0
				Dim menuBAL As New CLS_MENU()
				Dim lstMenu As List(Of CLS_MenuInfo) = menuBAL.FindBy(menuEO)
				' The whole menu is built only when no root item with this ProgramCode and
				' ParentId 0 exists. Any existing root, even an incomplete one, skips this block.
				' Options added here later never reach installations that already have the menu.
				If (lstMenu Is Nothing OrElse lstMenu.Count = 0) Then
					'3) Se obtiene el Id o la Información del Book necesarios para el resto del proceso
					Dim reportBal As New CLS_ReportBAL
					Dim cuentaBAL As New CLS_CuentaContableBAL
					cuentaBAL.ApplicationPath = Me.ApplicationPath
					Dim treeCxC As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_BookTreeStructCfgInfo = cuentaBAL.GetOrCreateCuentaContableTreeConfig()
					' An Id of zero or less is treated the same as no tree at all.
					If (treeCxC Is Nothing OrElse treeCxC.Id <= 0) Then
						Throw New System.Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas.")
					End If
					Dim deptoBAL As New CLS_DepartamentoBAL()
					Dim treeCxCDepto As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_BookTreeStructCfgInfo = deptoBAL.GetOrCreateDeptoContableTreeConfig()
					If (treeCxCDepto Is Nothing OrElse treeCxCDepto.Id <= 0) Then
						Throw New System.Exception("No fue posible encontrar el árbol jerarquico para el control de deptos.")
					End If

					'4) Obtenemos la configuración de la captura de Póliza.
					Dim polizaBAL As New CLS_PolizaBAL(PolizaBookName)
					' Looked up by ClavePolizaCxC. This only succeeds after
					' GetOrCreateCapturaPoliza has run with the same key, as
					' ExecuteAssemblyBookStructure does before calling this method.
					Dim capturaPoliza As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_PolicyConfigInfo = polizaBAL.GetCapturaPolizaCxC_CxP(ClavePolizaCxC)
					If (capturaPoliza Is Nothing) Then
						Throw New System.Exception("No fue posible encontrar la configuración de la captura de póliza para CxC.")
					End If

                    '5) Obtenemos la configuración del Integrador para el Catálogo de Clientes
                    Dim intBAL As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.DefaultBooks.Client()
                    Dim defaultIntegrador As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_IntegradorConfigInfo = intBAL.GetOrCreateDefaultIntegrador()
                    If (defaultIntegrador Is Nothing) Then
                        Throw New System.Exception("No fue posible encontrar la configuración del Integrador para book de eCliente")
                    End If

                    '6) Obtenemos la configuración del Semáforo Standar para CxC
                    Dim semaficoBAL As New CLS_SemaphoreConfigBAL
                    ' Read, not created, here. The config must already exist from
                    ' GetOrCreateSemaphoreDefaultConfig in ExecuteAssemblyBookStructure, or this
                    ' step throws.
                    Dim semaforoStandar As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SemaphoreConfigInfo = semaficoBAL.GetEntityObject(m_AssemblyName)
                    If (semaforoStandar Is Nothing) Then
                        Throw New System.Exception("No fue posible encontrar la configuración de Semáforo para CxC.")
                    End If

					'7) Creamos el menú raiz de ensamblado
					Dim raizMenuId As Integer = menuBAL.CreateMenuItem(0, m_AssemblyName, "", m_AssemblyName)

                    ' GetId resolves books by name. eTipoMovimiento, eClaveBusqueda and
                    ' DepartamentosVirtual must match books already created, or the options below
                    ' get whatever id the lookup yields for a missing name.
                    Dim eBookapp As New CLS_Book

                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    'MODULO DE SINFCXC
                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
					'-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
					'-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    'Se crea el menú "Configuración" como primer nodo.

                    Dim ConfiguracionMnuId As Integer = menuBAL.CreateMenuItem(raizMenuId, "Configuración", "", m_AssemblyName)

                    'INICIO DE CONFIGURACIÓN
                    Dim configInicialMnuId As Integer = menuBAL.CreateMenuItem(ConfiguracionMnuId, "Inicializa Sistema", "", m_AssemblyName)

                    'Se crea la opcion "Asistente de configuración inicial" como primer elemento en el nodo.
                    menuBAL.CreateMenuOption(configInicialMnuId, "Asistente de configuración inicial", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS ASISTENTE", Nothing, "", m_AssemblyName, "")

                    'Se crea la opción de video 
                    menuBAL.CreateMenuOption(configInicialMnuId, "Video Introducción a CxC", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS X", Nothing, "", m_AssemblyName, "")

                    'Se crea la opción libro de clientes 
                    menuBAL.CreateMenuOption(configInicialMnuId, "Catálogo de Clientes", "", "INTEGRADOR", defaultIntegrador.Id, CLS_Image.ConvertImageToByteArray(My.Resources.Group, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                    'Se crea el menú de "Asigna Cuenta a Clientes"
                    menuBAL.CreateMenuOption(configInicialMnuId, "Asigna Cuenta a Clientes", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS PB", CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_Check, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                    'Se crea el menú de "Asigna Cuenta a productos"
                    menuBAL.CreateMenuOption(configInicialMnuId, "Asigna Cuenta a Productos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS PC", Nothing, "", m_AssemblyName, "")

                    'Se crea menú catalogo de Cuentas
                    menuBAL.CreateMenuOption(configInicialMnuId, "Catalogo de Cuentas", "", "ARBOL", treeCxC.Id, CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_Search, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                    'Se crea el menú de Asistente
                    menuBAL.CreateMenuOption(configInicialMnuId, "Importación Póliza de Apertura", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS APERTURA", Nothing, "", m_AssemblyName, "")

                    'CONFIGURACIÓN BÁSICA
                    Dim configBasicaMnuId As Integer = menuBAL.CreateMenuItem(ConfiguracionMnuId, "Configuración Básica", "", m_AssemblyName)


                    'Se crea la opcion libro de clientes 
                    menuBAL.CreateMenuOption(configBasicaMnuId, "Catálogo de Clientes", "", "INTEGRADOR", defaultIntegrador.Id, CLS_Image.ConvertImageToByteArray(My.Resources.Group, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                    'Se crea menú catalogo de Cuentas
                    menuBAL.CreateMenuOption(configBasicaMnuId, "Catálogo de Cuentas", "", "ARBOL", treeCxC.Id, CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_Search, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")


                    'CONFIGURACIÓN AVANZADA
                    Dim configAvanzadaMnuId As Integer = menuBAL.CreateMenuItem(ConfiguracionMnuId, "Configuración Avanzada", "", m_AssemblyName)

                    ''Se crea opción de Tipos de Movimientos()
                    menuBAL.CreateMenuOption(configAvanzadaMnuId, "Tipos de Movimientos", "", "BOOK", _
                             eBookapp.GetId("eTipoMovimiento"), Nothing, "", m_AssemblyName, "")

                    ''Se crea menu de Departamentos contables
                    menuBAL.CreateMenuOption(configAvanzadaMnuId, "Departamentos Contables", "", "ARBOL", treeCxCDepto.Id, CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_New, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                    ''Se crea el menú de "Relación Cuenta-Deptos." 
                    menuBAL.CreateMenuOption(configAvanzadaMnuId, "Relación Cuenta-Deptos.", "", "EXE", "eBook.exe", "&USR &PASS XEBD240010 CXC", Nothing, "", m_AssemblyName, "")

                    'Se crea opción de Claves de Busqueda
                    menuBAL.CreateMenuOption(configAvanzadaMnuId, "Claves de Busqueda", "", "BOOK", eBookapp.GetId("eClaveBusqueda"), Nothing, "", m_AssemblyName, "")

                    'Se crea el menú de "Configuración General"
                    menuBAL.CreateMenuOption(configAvanzadaMnuId, "Configuración General", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CG", Nothing, "", m_AssemblyName, "")

                    'Se crea el menú de "Datos de la Empresa"
                    menuBAL.CreateMenuOption(configAvanzadaMnuId, "Datos de la Empresa", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CADE", Nothing, "", m_AssemblyName, "")

                    'Departamentos Virtuales
                    menuBAL.CreateMenuOption(configAvanzadaMnuId, "Departamentos Virtuales", "", "BOOK", eBookapp.GetId("DepartamentosVirtual"), CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_New, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")


                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    'Operación
                    Dim operacionMenuId As Integer = menuBAL.CreateMenuItem(raizMenuId, "Operación", "", m_AssemblyName)

                    'Diaria
					Dim operacionDiariaMenuId As Integer = menuBAL.CreateMenuItem(operacionMenuId, "Diaria", "", m_AssemblyName)

					'CAPTURA DE POLIZA
					menuBAL.CreateMenuOption(operacionDiariaMenuId, "Captura de Póliza", "", "CAPTURA", capturaPoliza.Id, _
							 CLS_Image.ConvertImageToByteArray(My.Resources.Window_Dialog, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

					'Importar Facturas a Polizas
                    menuBAL.CreateMenuOption(operacionDiariaMenuId, "Importar Facturas a Pólizas", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS INTERFASE", CLS_Image.ConvertImageToByteArray(My.Resources.Rename, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                    'Facturas Pendientes X Contabilizar
                    menuBAL.CreateMenuOption(operacionDiariaMenuId, "Facturas Pendientes X Contabilizar", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS INTERFASE_PEND_CONT", CLS_Image.ConvertImageToByteArray(My.Resources.Invoices, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                    'CAPTURA DE PAGOS A FACTURAS
                    menuBAL.CreateMenuOption(operacionDiariaMenuId, "Capturar Pagos a Facturas", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS PAGOS_CXC", CLS_Image.ConvertImageToByteArray(My.Resources.Loan, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                    'Semáforo de cobranza Facturas vencidas
                    menuBAL.CreateMenuOption(operacionDiariaMenuId, "Semáforo de Facturas VENCIDAS", "", "SEMAFORO", semaforoStandar.Id, CLS_Image.ConvertImageToByteArray(My.Resources.semaphore_ico, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

					'Estados de Cuenta
                    menuBAL.CreateMenuOption(operacionDiariaMenuId, "Estados de Cuenta", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS EDOSCTA", Nothing, "", m_AssemblyName, "")

                    'Mensual
					Dim operacionMensualMenuId As Integer = menuBAL.CreateMenuItem(operacionMenuId, "Mensual", "", m_AssemblyName)

                    'Apertura De Mes
                    menuBAL.CreateMenuOption(operacionMensualMenuId, "Apertura De Mes", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CIERRES APERTURA", Nothing, "", m_AssemblyName, "")

                    'Cierre Mensual
                    menuBAL.CreateMenuOption(operacionMensualMenuId, "Cierre Mensual", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CIERRES CIERRE", Nothing, "", m_AssemblyName, "")

                    'Recalculo De Saldos
                    menuBAL.CreateMenuOption(operacionMensualMenuId, "Recalculo De Saldos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CIERRES RECALCULO", Nothing, "", m_AssemblyName, "")

                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    'Reportes
                    Dim reportesMnuId As Integer = menuBAL.CreateMenuItem(raizMenuId, "Reportes", "", m_AssemblyName)

					'Operativos
					Dim reportesFinancierosMnuId As Integer = menuBAL.CreateMenuItem(reportesMnuId, "Operativos", "", m_AssemblyName)

					' Antiguedad de cobranza
                    menuBAL.CreateMenuOption(reportesFinancierosMnuId, "Antiguedad de Saldos Resumido", "", "REPORTE", _
							reportBal.GetId("cxcAntiguedadDeSaldosResumido"), CLS_Image.ConvertImageToByteArray(My.Resources.Clipboard, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
					' Label and report key differ here. "Detallado" opens
					' cxcAntiguedadDeSaldosDetalladoSinFactCeros, while "Historial" opens
					' cxcAntiguedadDeSaldosDetallado. Keep this pairing when renaming either.
					menuBAL.CreateMenuOption(reportesFinancierosMnuId, "Antiguedad de Saldos Detallado", "", "REPORTE", _
							reportBal.GetId("cxcAntiguedadDeSaldosDetalladoSinFactCeros"), CLS_Image.ConvertImageToByteArray(My.Resources.Clipboard_Search, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
					menuBAL.CreateMenuOption(reportesFinancierosMnuId, "Antiguedad de Saldos Historial", "", "REPORTE", _
							reportBal.GetId("cxcAntiguedadDeSaldosDetallado"), CLS_Image.ConvertImageToByteArray(My.Resources.Clipboard_History, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

					' Estado de cuenta por cliente
					Dim reportesFinancierosEdosCtaMnuId As Integer = menuBAL.CreateMenuItem(reportesFinancierosMnuId, "Estados de Cuenta", "", m_AssemblyName)
                    ' Same pairing as the aging reports: Detallado opens the SinFactCeros variant,
                    ' and Historial opens the plain Detallado one.
                    menuBAL.CreateMenuOption(reportesFinancierosEdosCtaMnuId, "Estado de Cuenta Detallado", "", "REPORTE", _
                            reportBal.GetId("cxcEstadoDeCuentaDetalladoSinFactCeros"), Nothing, "", m_AssemblyName, "")
                    menuBAL.CreateMenuOption(reportesFinancierosEdosCtaMnuId, "Estado de Cuenta Historial", "", "REPORTE", _
                            reportBal.GetId("cxcEstadoDeCuentaDetallado"), Nothing, "", m_AssemblyName, "")

                    ' Balanza y Auxíliares
                    Dim reportesBalanzaYAuxiliaresMnuId As Integer = menuBAL.CreateMenuItem(reportesFinancierosMnuId, "Balanza y Auxiliares", "", m_AssemblyName)
					menuBAL.CreateMenuOption(reportesBalanzaYAuxiliaresMnuId, "Balanza de Comprobación", "", "REPORTE", _
							reportBal.GetId("cxcBalanzaDeComprobacion"), CLS_Image.ConvertImageToByteArray(My.Resources.File_Sharing, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
					menuBAL.CreateMenuOption(reportesBalanzaYAuxiliaresMnuId, "Auxiliar Mensual", "", "REPORTE", _
							reportBal.GetId("cxcAuxiliarDeCuentas"), CLS_Image.ConvertImageToByteArray(My.Resources.Report_Search, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
					menuBAL.CreateMenuOption(reportesBalanzaYAuxiliaresMnuId, "Auxiliar Anual", "", "REPORTE", _
							reportBal.GetId("cxcAuxiliarDeCuentasAnual"), CLS_Image.ConvertImageToByteArray(My.Resources.Report_Information, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
					menuBAL.CreateMenuOption(reportesBalanzaYAuxiliaresMnuId, "Balanza de Comprobación Anual", "", "REPORTE", _
							reportBal.GetId("cxcBalanzaDeComprobacionAnual"), CLS_Image.ConvertImageToByteArray(My.Resources.File_Sharing, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

					' Pólizas
					Dim reportesPolizasMnuId As Integer = menuBAL.CreateMenuItem(reportesFinancierosMnuId, "Pólizas", "", m_AssemblyName)
					menuBAL.CreateMenuOption(reportesPolizasMnuId, "Pólizas x Fecha", "", "REPORTE", _
							reportBal.GetId("cxcPolizasxFecha"), CLS_Image.ConvertImageToByteArray(My.Resources.Data_3_List_4, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
					menuBAL.CreateMenuOption(reportesPolizasMnuId, "Pólizas x Fecha Resumida", "", "REPORTE", _
							reportBal.GetId("cxcPolizasXFechaResumen"), CLS_Image.ConvertImageToByteArray(My.Resources.Data_3_Table_2, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                    'Se crea el menú de "Exportar Póliza Contpaq"
                    menuBAL.CreateMenuOption(reportesPolizasMnuId, "Exportar Póliza Contpaq", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS POLIZACONTPAQ", Nothing, "", m_AssemblyName, "")

                    ' Gerenciales
					menuBAL.CreateMenuItem(reportesMnuId, "Gerenciales", "", m_AssemblyName)

					' Reportes exclusivos del Cliente
					menuBAL.CreateMenuItem(reportesMnuId, "Exclusivos del Cliente", "", m_AssemblyName)

                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    'Se crea el menú "Procesos"
                    Dim procesosMenuId As Integer = menuBAL.CreateMenuItem(raizMenuId, "Procesos", "", m_AssemblyName)

                    'Se crea el menú de "Asigna Cuenta a Clientes"
                    menuBAL.CreateMenuOption(procesosMenuId, "Asigna Cuenta a Clientes", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS PB", CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_Check, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                    'Se crea el menú de "Asigna Cuenta a productos"
                    menuBAL.CreateMenuOption(procesosMenuId, "Asigna Cuenta a Productos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS PC", Nothing, "", m_AssemblyName, "")

                    'Se crea el menú de "Niveles en Catálogo de Cuentas"
                    menuBAL.CreateMenuOption(procesosMenuId, "Niveles en Catálogo de Cuentas", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS FILLLEVEL", Nothing, "", m_AssemblyName, "")

                    'Se crea el menú de "Importación Póliza de Apertura"
                    menuBAL.CreateMenuOption(procesosMenuId, "Importación Póliza de Apertura", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS APERTURA", Nothing, "", m_AssemblyName, "")

                    'Se crea el menú de "Verificación de ChkCxC"
                    menuBAL.CreateMenuOption(procesosMenuId, "Verificación de ChkCxC", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CHK_CXC", Nothing, "", m_AssemblyName, "")

                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    'Se crea el menú de "Manuales y Videos"
                    menuBAL.CreateMenuItem(raizMenuId, "Manuales y Videos", "", m_AssemblyName)

                End If

			Catch ex As Exception
				Dim errMessage As String = String.Format("CLS_ChkCxCBAL.VerifyCxCMenu: {0}", ex.Message)
				Console.WriteLine(errMessage)
				Throw New System.Exception(errMessage)
			End Try
		End Sub

        ''' <summary>
        ''' Builds the CxC ribbon: a root, an options section and a reports section. Every button
        ''' points at a menu option created by VerifyCxCMenu.
        ''' </summary>
        Public Sub VerifyCxCRibbon()
            Dim ribbonBAL As New CLS_RibbonConfiguration

            ' Read outside the Try, so an error here is not wrapped with the method name.
            Dim rawTable As DataTable = ribbonBAL.GetSimpleTable
            Try
                ' The guard matches the literal 'CxC', not m_AssemblyName. If the constant
                ' changes, this check no longer finds the rows created below, and a second ribbon
                ' is inserted on every run.
                Dim rowsArray() As DataRow = rawTable.Select("Description = 'CxC' Or ProgramCode = 'CxC'")
                If rowsArray.Length <= 0 Then
                    Dim ribbonEO As CLS_RibbonConfigurationInfo
                    Dim padreId As Integer
                    Dim seccionId As Integer

                    'Creamos el ribbon padre
                    ribbonEO = New CLS_RibbonConfigurationInfo
                    ' Ribbon levels by ItemType: 0 is the root with ParentId 0, 1 is a section
                    ' under it, and 2 is a button tied to a MenuOptionId. Order is 0 for every
                    ' item this method creates.
                    ribbonEO.Descripcion = m_AssemblyName
                    ribbonEO.ParentId = 0
                    ribbonEO.Order = 0
                    ribbonEO.ItemType = 0
                    ribbonEO.ProgramCode = m_AssemblyName
                    padreId = ribbonBAL.InsertParent(ribbonEO)
                    'Fin del primer ribbon padre
                    'Creamos la sección de opciones
                    ribbonEO = New CLS_RibbonConfigurationInfo
                    ribbonEO.Descripcion = "Opciones CxC"
                    ribbonEO.ParentId = padreId
                    ribbonEO.Order = 0
                    ribbonEO.ItemType = 1
                    ribbonEO.ProgramCode = m_AssemblyName
                    seccionId = ribbonBAL.InsertParent(ribbonEO)
                    'Fin de la sección de opciones

                    'Primera subseccion en el ribbon.
                    Dim optionList As New List(Of String)
                    optionList.Add("Catálogo de Clientes")
                    ' This matches the accented "Catálogo de Cuentas" created under Configuración
                    ' Básica. The option under Inicializa Sistema is spelled "Catalogo de Cuentas"
                    ' and would not match this text.
                    optionList.Add("Catálogo de Cuentas")
                    optionList.Add("Asigna Cuenta a Clientes")
                    optionList.Add("Captura de Póliza")
                    optionList.Add("Importar Facturas a Pólizas")
                    optionList.Add("Capturar Pagos a Facturas")
                    optionList.Add("Semáforo de Facturas VENCIDAS")

                    ' Read once for both sections. The lookups below see only options that existed
                    ' at this moment, which is why VerifyCxCMenu has to run first.
                    Dim optionRows As DataTable = ribbonBAL.GetOptionMenu()
                    Dim optionMenu As String
                    Dim rowSelected As DataRow
                    Dim menuOptionId As Integer
                    Dim menuDescription As String

                    For Each optionMenu In optionList
                        'Creamos el ribbon hijo para cada opción del menú
                        ribbonEO = New CLS_RibbonConfigurationInfo
                        ' Options are matched by their menu text, so each name in the lists must
                        ' equal the text given to CreateMenuOption in VerifyCxCMenu, accents
                        ' included. A name with no match is skipped, so an older menu lacking it
                        ' still gets the rest of the ribbon. A name holding a single quote
                        ' would break the filter expression. When two menu options share a text,
                        ' as "Catálogo de Clientes" and "Asigna Cuenta a Clientes" do, the row the
                        ' filter returns first is used.
                        Dim rowsFound() As DataRow = optionRows.Select(String.Format("Opcion = '{0}'", optionMenu))
                        If rowsFound.Length = 0 Then Continue For
                        rowSelected = rowsFound(0)
                        ' Id and description are read by position, so they depend on the column
                        ' order GetOptionMenu returns.
                        menuOptionId = rowSelected.Item(0)
                        menuDescription = rowSelected.Item(1)
                        ribbonEO.Descripcion = menuDescription
                        ribbonEO.ItemType = 2
                        ribbonEO.MenuOptionId = menuOptionId
                        ribbonEO.Order = 0
                        ribbonEO.ParentId = seccionId
                        ribbonEO.ProgramCode = m_AssemblyName
                        ribbonBAL.InsertChild(ribbonEO)
                    Next

                    'Segunda subseccion en el ribbon
                    'Creamos la sección de reportes
                    ribbonEO = New CLS_RibbonConfigurationInfo
                    ribbonEO.Descripcion = "Reportes"
                    ribbonEO.ParentId = padreId
                    ribbonEO.Order = 0
                    ribbonEO.ItemType = 1
                    ribbonEO.ProgramCode = m_AssemblyName
                    ' seccionId is reused. From here on, children attach to the Reportes section
                    ' instead of Opciones CxC.
                    seccionId = ribbonBAL.InsertParent(ribbonEO)
                    'Fin de la sección de reportes

                    'Definimos las opciones del ribbon que iran en la seccingón de Reportes Operativos
                    Dim opcionesReportesEnRibbon As New List(Of String)
                    opcionesReportesEnRibbon.Add("Antiguedad de Saldos Resumido")
                    opcionesReportesEnRibbon.Add("Antiguedad de Saldos Detallado")
                    opcionesReportesEnRibbon.Add("Antiguedad de Saldos Historial")

                    For Each [option] As String In opcionesReportesEnRibbon
                        'Creamos el ribbon hijo para cada reporte
                        ribbonEO = New CLS_RibbonConfigurationInfo
                        Dim rowsFound() As DataRow = optionRows.Select(String.Format("Opcion = '{0}'", [option]))
                        If rowsFound.Length = 0 Then Continue For
                        rowSelected = rowsFound(0)
                        menuOptionId = rowSelected.Item(0)
                        menuDescription = rowSelected.Item(1)
                        ribbonEO.Descripcion = menuDescription
                        ribbonEO.ItemType = 2
                        ribbonEO.MenuOptionId = menuOptionId
                        ribbonEO.Order = 0
                        ribbonEO.ParentId = seccionId
                        ribbonEO.ProgramCode = m_AssemblyName
                        ribbonBAL.InsertChild(ribbonEO)
                    Next

                End If
            Catch ex As Exception
                Dim errMessage As String = String.Format("CLS_ChkCxCBAL.VerifyCxCRibbon: {0}", ex.Message)
                Console.WriteLine(errMessage)
                Throw New System.Exception(errMessage)
            End Try
        End Sub

        ''' <summary>
        ''' Fills default rows into the internal books. It is private and is called only from
        ''' ExecuteAssemblyBookStructure, after the base call has created those books.
        ''' </summary>
        Private Sub InsertaRegistrosDefault()
			Try
				'Insertamos los tipos de movimientos
				Dim tMovsBAL As New CLS_TipoMovimientosBAL()
                tMovsBAL.InsertaRegistrosDefault()

                'Se crea el book eClaveBusqueda.
                Dim claveBusquedaBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ClaveBusquedaBAL()
                claveBusquedaBAL.InsertaRegistrosDefault()

                'Se crea el book eDepartamento.
                Dim deptoBAL As New CLS_DepartamentoBAL()
                deptoBAL.InsertaRegistrosDefault()

                'Se crea la configuracion para Meses que solo aplica para esta herramienta.
                Dim mesesBAL As New CLS__MesesBAL()
                mesesBAL.InsertaRegistrosDefault()

                'Se crean los registros del libro informal de años.
                Dim _anioBAL As New CLS_AniosBAL()
                _anioBAL.InsertaRegistrosDefault()

                'Libro informal para el semaforo
                Dim _statusSemaforoBAL As New CLS__StatusSemaforoBAL
                _statusSemaforoBAL.InsertaRegistrosDefault()

                'SE crea un Driver de Edos de Cta
                Dim _driverEstadoDeCuentaBAL As New CLS__DriverEstadoDeCuentaBAL()
                _driverEstadoDeCuentaBAL.InsertaRegistrosDefault()

                'Se crea el book para Tipos de Cuenta.
                Dim TipoCtaBal As New CLS_TiposDeCuentaBAL
                TipoCtaBal.InsertaRegistrosDefault()

                'Se crea el book de Banco.
                Dim bankBal As New CLS_BankBAL()
                bankBal.InsertaRegistrosDefault()

			Catch ex As Exception
				Dim errMessage As String = String.Format("CLS_ChkCxCBAL.InsertaRegistrosDefault: {0}", ex.Message)
				Console.WriteLine(errMessage)
				Throw New System.Exception(errMessage)
			End Try
		End Sub

	End Class
End Namespace
