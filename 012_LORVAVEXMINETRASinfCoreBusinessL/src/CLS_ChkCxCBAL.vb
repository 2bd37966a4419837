' Registers the accounts-receivable module ("CxC") with the shared assembly-structure base class
' and builds everything the module needs to run. ExecuteAssemblyBookStructure is the entry point.
' It seeds default catalog records, field helps, scripts, reports, the policy capture, the
' semaphore and the integrator, and then builds the menu and the ribbon. GetDefaultBookStruct
' supplies the list of book structures the module owns, each tagged with the same assembly name.
' The menu and ribbon builders only create rows when none exist yet, and the ribbon links to menu
' options by their caption, so the menu must be built first. Each method with a Try block writes
' its error to the console and rethrows it with the method name as a prefix.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks

''' <summary>
''' Concrete module definition: it overrides the base hooks for name, description, icon, URL,
''' default books and the setup routine. Its public ApplicationPath must be assigned by the caller
''' before setup runs.
''' </summary>
Public Class CLS_ChkCxCBAL
  Inherits CoreFoundation.eBook.BusinessLayer.CLS_AssemblyStructure

#Region " Miembros de la clase "
  ''' <summary>
  ''' Serves as the assembly name, the ProgramCode stamped on every menu and ribbon row, the key
  ''' passed to every GetBookStructure call and the key for the semaphore config lookup.
  ''' VerifyCxCMenu detects an existing menu by this ProgramCode, so changing the value makes the
  ''' next run build a second menu tree next to the old one.
  ''' </summary>
  Private Const m_AssemblyName As String = "CxC"
  ''' <summary>
  ''' Text returned by GetAssemblyDescription. Nothing else in this class reads it.
  ''' </summary>
  Private Const m_AssemblyDescription As String = "Módulo Cuentas por Cobrar."
  ''' <summary>
  ''' Executable targeted by every "EXE" menu option built here, with one exception: "Relación
  ''' Cuenta-Deptos." names a different executable directly.
  ''' </summary>
  Private Const mDefaultCxCExe As String = "Sinf.exe"
  ''' <summary>
  ''' Empty until the caller sets it. It is copied into the semaphore BAL in
  ''' ExecuteAssemblyBookStructure and into the account BAL in VerifyCxCMenu, so it has to be
  ''' assigned before either method is called for those objects to see a path.
  ''' </summary>
  Public ApplicationPath As String = ""
  ''' <summary>
  ''' Key of the CxC policy capture. ExecuteAssemblyBookStructure creates the capture under this
  ''' key, and VerifyCxCMenu reads it back with the same key and throws if it is missing, so both
  ''' places must use the same constant.
  ''' </summary>
  Public Const ClavePolizaCxC As String = "PolizaCxC"
  ''' <summary>
  ''' Book name passed to each of the three CLS_PolizaBAL instances in this class: the one in setup,
  ''' the one in the book list and the one in the menu builder.
  ''' </summary>
  Public Const PolizaBookName As String = "ePoliza"
#End Region

#Region " Métodos más usados de la clase "

  ''' <summary>
  ''' Runs the full module setup in a fixed order, where later steps read objects created by earlier
  ''' ones. Examples are the policy capture, integrator and semaphore, which VerifyCxCMenu requires,
  ''' and the menu, which VerifyCxCRibbon requires. No return value is ever assigned, so on success
  ''' the function yields 0, the Integer default. Any failure stops the remaining steps, and the
  ''' steps already done are not undone.
  ''' </summary>
  Public Overrides Function ExecuteAssemblyBookStructure() As Integer
    Try
      ' Mandar llamar a la versión de la clase padre 
      Call MyBase.ExecuteAssemblyBookStructure()

      ' Inserta Registros por Default
      Call InsertaRegistrosDefault()

      ' This instance is kept for the whole method. It seeds accounts here and is reused at the
      ' end to verify the accounts once the menu and ribbon exist.
      Dim VPeriodosContBAL As New DefaultBooks.CLS_CuentaContableBAL
      ' Default accounts are inserted first, then the default cash-flow accounts. Both calls run
      ' before the account-related field helps and policy helps below.
      Call VPeriodosContBAL.InsertaRegistrosDefault()
      Call VPeriodosContBAL.InsertaRegistrosDefaultFlujo()

      ' Ayudas de campo
      Dim lobjCLS_OtherHelps As New CLS_OtherHelps
      ' Field helps for the account field in the client and product books, and for the department
      ' field in the product book.
      Call lobjCLS_OtherHelps.AyudaCampoCuenta_eClient()
      Call lobjCLS_OtherHelps.AyudaCampoCuenta_eProducts()
      Call lobjCLS_OtherHelps.AyudaCampoDepto_eProducts()

      ' Ayuda del status del semáforo
      Dim lobjCLS__StatusSemaforoBAL As New CLS__StatusSemaforoBAL
      ' Builds the help over semaphore statuses. The status records it lists are seeded earlier by
      ' InsertaRegistrosDefault.
      Call lobjCLS__StatusSemaforoBAL.GetHelp_StatusSemaforo()

      ' Configuración General
      Dim lobjCLS_ConfigGralBAL As New CLS_ConfigGralBAL
      ' The IVA account field helps are created before the general configuration defaults are
      ' inserted.
      Call lobjCLS_ConfigGralBAL.AyudaCampos_CuentasIVA()
      Call lobjCLS_ConfigGralBAL.InsertaRegistrosDefault()

      ' Variables del proyecto
      Dim lobjCLS__CxCProjectVariablesBAL As New CLS__CxCProjectVariablesBAL
      ' Seeds the module's default project variables.
      Call lobjCLS__CxCProjectVariablesBAL.InsertaRegistrosDefault()

      ' Captura de Pólizas y sus ayudas
      Dim lobjCLS_PolizaBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL(PolizaBookName)
      ' Ensures the CxC policy capture exists. VerifyCxCMenu later fetches it with
      ' GetCapturaPolizaCxC_CxP under the same key and aborts the menu build if it is missing, so
      ' this call must stay before VerifyCxCMenu.
      Call lobjCLS_PolizaBAL.GetOrCreateCapturaPoliza(ClavePolizaCxC)
      ' The field helps and the description import that follow are attached through the same
      ' policy BAL, which was built with PolizaBookName.
      Call lobjCLS_PolizaBAL.AyudaCampo_CuentaNivel8()
      Call lobjCLS_PolizaBAL.AyudaCampo_ClaveBusqueda()
      Call lobjCLS_PolizaBAL.AyudaCampo_TipoMovimiento()
      Call lobjCLS_PolizaBAL.AyudaCampo_DepartamentoNivel8()
      Call lobjCLS_PolizaBAL.ImportacionDescripCuenta()
      Call lobjCLS_PolizaBAL.AyudaCampo_CuentaFlujoNivel8()

      ' Crea REPORTES y Objetos BASE por Default Sinf
      Dim lobjCLS_BasicReportBAL = New CLS_BasicCxCReportBAL
      ' Creates the CxC reports before the menu is built. VerifyCxCMenu resolves each report
      ' option's id by report name through CLS_ReportBAL.GetId.
      Call lobjCLS_BasicReportBAL.CreateBasicReports()

      ' Crear Scripts 
      Dim lobjCLS__ScriptsSINFbal = New CLS__ScriptsSINFbal
      ' This script object is used again near the end for the policy index, which is created only
      ' after the CxC scripts below have run.
      Call lobjCLS__ScriptsSINFbal.ExecuteScript_fnt_SaldoInicial_CveCtaContable_ESALDO()
      Call lobjCLS__ScriptsSINFbal.ExecuteScript_GeneraEdosCta()

      ' Crea OBJETOS BASE por Default Sinf
      Dim lobjCLS_BasicSinfReportBAL = New CLS_BasicSINFReportBAL
      ' Second set of base reports and objects, created through a separate report BAL after the
      ' first set of scripts.
      Call lobjCLS_BasicSinfReportBAL.CreateBasicReports()

      Dim lobjClient As New Client
      Dim lclsIntegradorConfigInfo As CLS_IntegradorConfigInfo
      ' Ensures the default integrator exists. VerifyCxCMenu calls GetOrCreateDefaultIntegrador
      ' again, throws if it gets Nothing, and uses its Id for the client catalog options.
      lclsIntegradorConfigInfo = lobjClient.GetOrCreateDefaultIntegrador()

      'Creación de Semaforo 
      Dim lcolSemaphoreConfigInfo As CLS_SemaphoreConfigInfo
      Dim lsemaphoneBAL As New CLS_SemaphoreBAL
      ' The path is handed over before the default config is created, which is the only call made
      ' on this BAL here.
      lsemaphoneBAL.ApplicationPath = ApplicationPath
      ' Creates the default semaphore config. The menu step later looks up a semaphore config by
      ' assembly name and throws if none is found, so this must run before VerifyCxCMenu.
      lcolSemaphoreConfigInfo = lsemaphoneBAL.GetOrCreateSemaphoreDefaultConfig()

      ' Crear Scripts 
      Dim lobjCLS__ScriptsCxCbal = New CLS__ScriptsCxCBAL
      ' The CxC scripts run in this order: the account-creation procedure first, then the invoice
      ' balance and credit-days functions, then the semaphore functions.
      Call lobjCLS__ScriptsCxCbal.ExecuteScript_SP_CXC_CreateCuentaContable()
      Call lobjCLS__ScriptsCxCbal.ExecuteScript_fnt_SemaforoSaldoCxCFactura()
      Call lobjCLS__ScriptsCxCbal.ExecuteScript_fnt_DiasDeCreditoCxCFactura()

      'SCRIPTS DEL SEMAFORO DE FACTURAS POR VENCER
      Call lobjCLS__ScriptsCxCbal.ExecuteScript_FNT_SEMAFOROCLIENTECXCFACTURA()
      ' The semaphore script group continues one call per invoice or policy attribute (client id,
      ' RFC, phone, date, pre-invoice, status, policy id and series). They are all run on the same
      ' script object.
      Call lobjCLS__ScriptsCxCbal.ExecuteScript_FNT_SEMAFOROIDCLIENTECXCFACTURA()
      Call lobjCLS__ScriptsCxCbal.ExecuteScript_FNT_SEMAFORORFCCXCFACTURA()
      Call lobjCLS__ScriptsCxCbal.ExecuteScript_FNT_SEMAFOROTELEFONOCXCFACTURA()
      Call lobjCLS__ScriptsCxCbal.ExecuteScript_FNT_SEMAFOROFECHACXCFACTURA()
      Call lobjCLS__ScriptsCxCbal.ExecuteScript_FNT_SEMAFOROIDPREFACTURACXCFACTURA()
      Call lobjCLS__ScriptsCxCbal.ExecuteScript_FNT_SEMAFOROSTATUSCXCFACTURA()
      Call lobjCLS__ScriptsCxCbal.ExecuteScript_FNT_SEMAFOROIDPOLIZA()
      Call lobjCLS__ScriptsCxCbal.ExecuteScript_FNT_SEMAFOROSERIEPOLIZA()

      ' The policy index on account key and reference number is created after all CxC scripts have
      ' run.
      Call lobjCLS__ScriptsSINFbal.Execute_createIndex_Poliza_CveCtaContableNumReferencia()

      Dim lobjSistemaContableBAL = New CLS_SistemaContableBAL
      ' Creates or fetches the accounting system registered under the key "SINF".
      lobjSistemaContableBAL.GetOrCreateSistemaContable("SINF")

      Dim DeptoVirtualBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_DepartamentosVirtualBAL
      ' Department field help and the department description import for virtual departments. Both
      ' run after the department defaults seeded in InsertaRegistrosDefault.
      Call DeptoVirtualBAL.AyudaCampo_DepartamentoNivel8()
      Call DeptoVirtualBAL.ImportacionDescripDepto()

      ' The menu must be created before the ribbon. VerifyCxCRibbon looks up menu options by
      ' caption and silently skips any it cannot find. Because the ribbon is only created when
      ' none exists, skipped entries would not be added on a later run either.
      Call VerifyCxCMenu()

      ' Asegurar los objetos del Ribbon 
      Call VerifyCxCRibbon()

      ' Account verification runs after the menu and ribbon, on the same BAL that seeded the
      ' accounts at the start.
      Call VPeriodosContBAL.VerifyCuentasContables()

      'ADICIONANDO LA IMAGEN DE FONDO 1024x1024
      Dim mBAL As New CLS_SemaphoreBAL()
      Dim strIconFileName As String
      ' Resolves the background image's file path from the resource key "FondoCxc" through a fresh
      ' semaphore BAL. That path is then passed to InstallBackgroundImage.
      strIconFileName = mBAL.GetResourceIcon_Path("FondoCxc")
      Dim objClientConfig As New CoreFoundation.Estuder.BusinessLayer.CLS_ClientConfiguration
      Dim blnResult = objClientConfig.InstallBackgroundImage(strIconFileName)

      Dim permissionBAL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Sinf.CLS_PermissionBAL()
      ' Checks the module's permissions once all objects they could refer to have been created.
      Call permissionBAL.VerifySinfPermissions()

      ' Crear la cuenta de pago default
      Dim accountBAL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Dalvatix.CLS_CuentaPagoBAL()
      ' Loads or creates the default payment account as the final setup step.
      Call accountBAL.GetDefaultData()


    Catch ex As System.Exception
      ' Only the message is carried forward. The new exception has no inner exception, so the
      ' original type and stack are dropped. For example, a failure in InsertaRegistrosDefault
      ' reaches the caller as "CLS_ChkCxCBAL.ExecuteAssemblyBookStructure:
      ' CLS_ChkCxCBAL.InsertaRegistrosDefault: <original message>".
      Dim msg As String = String.Format("CLS_ChkCxCBAL.ExecuteAssemblyBookStructure: {0}", ex.Message)
      Console.WriteLine(msg)
      Throw New System.Exception(msg)
    End Try
  End Function

  ''' <summary>
  ''' Returns the fixed Spanish module description.
  ''' </summary>
  Public Overrides Function GetAssemblyDescription() As String
    Return m_AssemblyDescription
  End Function

  ''' <summary>
  ''' Returns "CxC", the same value used as ProgramCode throughout this class.
  ''' </summary>
  Public Overrides Function GetAssemblyName() As String
    Return m_AssemblyName
  End Function

  ' Función que Obtiene el Icono del Assembly
  Public Overrides Function GetAssemblyIcon() As Drawing.Image
    ' Icon taken from the project's embedded resources.
    Return My.Resources.CxC2
  End Function

  ' Redireccionamiento al Portal Dalvatix
  ' Función que Obtiene la Url del Portal Dalvatix
  Public Overrides Function GetAssemblyUrl() As String
    ' Fixed portal address for this module. The address is not built from any field.
    Return ("http://www.portal.example/CxC/")
  End Function
#End Region

#Region " Métodos Default de la clase "

  ''' <summary>
  ''' Builds the list of book structures owned by this module. Each entry comes from a separate
  ''' BAL's GetBookStructure-style call tagged with m_AssemblyName. There are 25 entries, added in a
  ''' fixed order. Any exception discards the partial list and rethrows with the method name
  ''' prefixed.
  ''' </summary>
  Public Overrides Function GetDefaultBookStruct() As System.Collections.Generic.List(Of CoreFoundation.eBook.BusinessLayer.CLS_BookStructure)
    Try
      ' A new list is built on every call, so callers never share an instance.
      Dim lcolBookStructList = New System.Collections.Generic.List(Of CoreFoundation.eBook.BusinessLayer.CLS_BookStructure)

      ' Configuración de Catálogos y Cuentas Predefinidas 
      Dim lobjCLS_ConfigGralBAL = New CLS_ConfigGralBAL
      ' The general configuration book comes first in the list.
      lcolBookStructList.Add(lobjCLS_ConfigGralBAL.GetBookStructure(m_AssemblyName))

      ' Tipos de Movimientos 
      Dim lobjCLS_TipoMovimientosBAL = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_TipoMovimientosBAL
      lcolBookStructList.Add(lobjCLS_TipoMovimientosBAL.GetBookStructure(m_AssemblyName))

      ' Departamento
      Dim lobjDepartamentosBAL As New DefaultBooks.CLS_DepartamentoBAL
      lcolBookStructList.Add(lobjDepartamentosBAL.GetBookStructure(m_AssemblyName))

      ' Claves de Búsqueda 
      Dim lobjCLS_ClaveBusquedaBAL = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ClaveBusquedaBAL
      lcolBookStructList.Add(lobjCLS_ClaveBusquedaBAL.GetBookStructure(m_AssemblyName))

      Dim lobjCLS_CuentaContableBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
      ' Three separate account BAL instances provide three different books: the account catalog,
      ' the account-department relation and the cash-flow accounts.
      lcolBookStructList.Add(lobjCLS_CuentaContableBAL.GetBookStructure(m_AssemblyName))

      ' Relación Cuentas Contables y Departamentos  
      Dim lobjCLS_CuentaContableBAL2 As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
      ' The relation book links the book named "eCuentaContable" to "eDepartamentoContable". The
      ' empty string is passed as the second argument as shown.
      lcolBookStructList.Add(lobjCLS_CuentaContableBAL2.GetRelacionCuentaDeptoBookStructure( _
          m_AssemblyName, _
          "", _
          "eCuentaContable", _
          "eDepartamentoContable"))

      ' Catalogos de Cuentas
      Dim lobjCLS_CuentaContableBAL3 As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
      ' Cash-flow account catalog, produced by a dedicated method rather than GetBookStructure.
      lcolBookStructList.Add(lobjCLS_CuentaContableBAL3.GetCuentaFlujoBookStructure(m_AssemblyName))

      ' Meses 
      Dim lobjCLS_MesesBAL = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_MesesBAL
      lcolBookStructList.Add(lobjCLS_MesesBAL.GetBookStructure(m_AssemblyName))

      ' Año
      Dim lobjClS__AniosBAl = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_AniosBAL
      lcolBookStructList.Add(lobjClS__AniosBAl.GetBookStructure(m_AssemblyName))

      ' Estado de Cuenta
      Dim lobjCLS__DriverEstadoDeCuentaBAL = New CLS__DriverEstadoDeCuentaBAL
      ' Account statement driver book. Its default records are seeded in InsertaRegistrosDefault.
      lcolBookStructList.Add(lobjCLS__DriverEstadoDeCuentaBAL.GetBookStructure(m_AssemblyName))

      ' Creación del nuevo book de semáforo 
      Dim lobjCLS__StatusSemaforoBAL = New CLS__StatusSemaforoBAL()
      ' Semaphore status book. Its records are seeded in InsertaRegistrosDefault and read by the
      ' help built in setup.
      lcolBookStructList.Add(lobjCLS__StatusSemaforoBAL.GetBookStructure(m_AssemblyName))

      ' Tipo de Cuenta
      Dim lobjCLS_TiposDeCuentaBAL = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_TiposDeCuentaBAL
      lcolBookStructList.Add(lobjCLS_TiposDeCuentaBAL.GetBookStructure(m_AssemblyName))

      ' Captura de Polizas
      Dim lobjCLS_PolizaBAL = New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL(PolizaBookName)
      ' Policy capture book, built with the same PolizaBookName used by the capture created in
      ' setup.
      lcolBookStructList.Add(lobjCLS_PolizaBAL.GetBookStructure(m_AssemblyName))

      ' Saldos
      Dim lobjCLS_SaldoBAL = New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_SaldoBAL
      lcolBookStructList.Add(lobjCLS_SaldoBAL.GetBookStructure(m_AssemblyName))

      ' Clientes
      Dim lobjClient As New CoreFoundation.eBOOK.BusinessLayer.DefaultBooks.Client
      ' The client book comes from GetClientsBookStructure on the default Client class. The same
      ' class supplies the integrator in setup and in the menu builder.
      lcolBookStructList.Add(lobjClient.GetClientsBookStructure(m_AssemblyName))

      Dim lobjCLS_BankBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_BankBAL
      lcolBookStructList.Add(lobjCLS_BankBAL.GetBookStructure(m_AssemblyName))

      ' Configuracion de Polizas Especiales
      Dim lobjCLS_ConfiguracionPolizaExpecialBAL As New CLS_ConfiguracionPolizaExpecialBAL
      lcolBookStructList.Add(lobjCLS_ConfiguracionPolizaExpecialBAL.GetBookStructure(m_AssemblyName))

      ' Datos de la Empresa
      Dim lobjCLS_CompaniaBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL
      ' Company data book, produced by GetCompanyInfoBookStructure.
      lcolBookStructList.Add(lobjCLS_CompaniaBAL.GetCompanyInfoBookStructure(m_AssemblyName))

      ' Tipos de Cambio Diarios
      Dim lobjCLS_TipoCambioDiarioBAL = New CLS_TipoCambioDiarioBAL
      lcolBookStructList.Add(lobjCLS_TipoCambioDiarioBAL.GetBookStructure(m_AssemblyName))

      ' Empresas a Consolidar
      Dim lobjCLS_EmpresasConsolidaBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_EmpresasConsolidaBAL
      lcolBookStructList.Add(lobjCLS_EmpresasConsolidaBAL.GetBookStructure(m_AssemblyName))
      'Departamentos Virtuales
      Dim lobjDeptoVirtualBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_DepartamentosVirtualBAL
      ' Virtual departments book. The menu's "Departamentos Virtuales" option resolves this book's
      ' id by the name "DepartamentosVirtual".
      lcolBookStructList.Add(lobjDeptoVirtualBAL.GetBookStructure(m_AssemblyName))

      ' Respuestas de PRIVEMEX
      Dim objCLS_PrivemexRespuestaBAL = New CLS_PrivemexRespuestasBAL
      ' The last four entries cover bank responses, depositors, account statements and the
      ' deposits within those statements.
      lcolBookStructList.Add(objCLS_PrivemexRespuestaBAL.GetBookStructure(m_AssemblyName))

      ' Depositantes de PRIVEMEX
      Dim objCLS_PrivemexDepositantesBAL = New CLS_PrivemexDepositantesBAL
      lcolBookStructList.Add(objCLS_PrivemexDepositantesBAL.GetBookStructure(m_AssemblyName))

      ' Estado de Cuenta Privemex
      Dim objCLS_PrivemexEstadoDeCuentaBAL = New CLS_PrivemexEstadoDeCuentaBAL
      lcolBookStructList.Add(objCLS_PrivemexEstadoDeCuentaBAL.GetBookStructure(m_AssemblyName))

      ' Depositos en Estado de Cuenta Privemex
      Dim objCLS_PrivemexDepositosBAL = New CLS_PrivemexDepositosBAL
      lcolBookStructList.Add(objCLS_PrivemexDepositosBAL.GetBookStructure(m_AssemblyName))

      ' Returned only when every Add succeeded.
      Return lcolBookStructList

    Catch ex As System.Exception
      ' Same wrapping as the other methods: console output, then a new exception carrying only the
      ' prefixed message.
      Dim msg As String = String.Format("CLS_ChkCxCBAL.GetDefaultBookStruct: {0}", ex.Message)
      Console.WriteLine(msg)
      Throw New System.Exception(msg)
    End Try
  End Function

#End Region

#Region " Métodos Específicos de la clase "

  ' Función que inserta las opciones del Menú Default al objeto Menú 
  Public Sub VerifyCxCMenu()
    Try
      ' Leer el menú de opciones del CxC
      Dim lclsMenuInfo As New CoreFoundation.Estuder.EntityObjects.CLS_MenuInfo
      ' The probe matches root rows for this module: ProgramCode equal to the assembly name and
      ' ParentId 0. The root item created later at the top of the tree has exactly these values,
      ' which is how later runs detect an existing menu.
      lclsMenuInfo.ProgramCode = m_AssemblyName
      lclsMenuInfo.ParentId = 0

      Dim lblnMENU As New CoreFoundation.Estuder.BusinessLayer.CLS_MENU
      Dim lcolMenus As List(Of CoreFoundation.Estuder.EntityObjects.CLS_MenuInfo)
      ' A Nothing result and an empty list are both treated as "no menu yet" by the check below.
      lcolMenus = lblnMENU.FindBy(lclsMenuInfo)

      ' Verificar si ya esta definido el Menú default 
      If lcolMenus Is Nothing OrElse lcolMenus.Count = 0 Then
        ' The whole tree is built only when no root exists, and an existing tree, even an
        ' incomplete one, is left untouched. Every prerequisite lookup that can throw comes before
        ' the first CreateMenuItem call, so a missing prerequisite aborts before any menu row is
        ' written.
        Dim lclsReportBAL = New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL

        ' Recuperar el arbol de configuracion de cuentas contables
        Dim cuentaBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
        ' The path is set before GetOrCreateCuentaContableTreeConfig so the tree config can use
        ' it.
        cuentaBAL.ApplicationPath = Me.ApplicationPath
        Dim lobjArbolCuentas As CLS_BookTreeStructCfgInfo = cuentaBAL.GetOrCreateCuentaContableTreeConfig()
        ' A returned object with an Id of 0 or less counts as missing, just like Nothing. Its Id
        ' is later the target of both "ARBOL" account catalog options.
        If lobjArbolCuentas Is Nothing OrElse lobjArbolCuentas.Id <= 0 Then
          Throw New System.Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas.")
        End If

        ' Recuperar el arbol de configuracion de deptos
        Dim deptosBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_DepartamentoBAL
        Dim lobjArbolDeptos As CLS_BookTreeStructCfgInfo = deptosBAL.GetOrCreateDeptoContableTreeConfig()
        ' Same rule for the department tree. Its Id feeds the "Departamentos Contables" option.
        If lobjArbolDeptos Is Nothing OrElse lobjArbolDeptos.Id <= 0 Then
          Throw New System.Exception("No fue posible encontrar el árbol jerarquico para el control de deptos.")
        End If


        ' Recuperar la configuracion de la captura de polizas para CXC
        Dim lobjCLS_PolizaBAL = New DefaultBooks.CLS_PolizaBAL(PolizaBookName)
        Dim lobjCLS_PolicyConfigInfo As CLS_PolicyConfigInfo
        ' Reads the capture created in setup under ClavePolizaCxC. Its Id is the target of the
        ' "Captura de Póliza" option.
        lobjCLS_PolicyConfigInfo = lobjCLS_PolizaBAL.GetCapturaPolizaCxC_CxP(ClavePolizaCxC)
        If lobjCLS_PolicyConfigInfo Is Nothing Then
          Throw New System.Exception("No fue posible encontrar la configuración de la captura de póliza para CxC.")
        End If

        ' Recupera Integrador Configinfo
        Dim lobjClient As New CoreFoundation.eBOOK.BusinessLayer.DefaultBooks.Client
        Dim lclsIntegradorConfigInfo As CLS_IntegradorConfigInfo
        lclsIntegradorConfigInfo = lobjClient.GetOrCreateDefaultIntegrador()
        ' The integrator Id is the target of both "Catálogo de Clientes" options.
        If lclsIntegradorConfigInfo Is Nothing Then
          Throw New System.Exception("No fue posible encontrar la configuración del Integrador para book de eCliente")
        End If

        'Creación de Semaforo 
        Dim lcolSemaphoreConfigBAL = New InternalBooks.CLS_SemaphoreConfigBAL
        Dim lcolSemaphoreConfigInfo As CLS_SemaphoreConfigInfo
        ' Fetched by assembly name. Its Id is the target of the "Semáforo de Facturas VENCIDAS"
        ' option.
        lcolSemaphoreConfigInfo = lcolSemaphoreConfigBAL.GetEntityObject(m_AssemblyName)

        If lcolSemaphoreConfigInfo Is Nothing Then
          Throw New System.Exception("No fue posible encontrar la configuración de Semáforo para CxC.")
        End If

        ' Operación
        Dim lintParentIdOperacion As Integer
        ' Root item with parent 0, captioned with the assembly name. Its id is the parent of the
        ' five top sections: Configuración, Operación, Reportes, Procesos and Manuales y Videos.
        lintParentIdOperacion = lblnMENU.CreateMenuItem(0, m_AssemblyName, "", m_AssemblyName)

        ' Used only to resolve book ids by book name, for example "eTipoMovimiento", for the
        ' "BOOK" options.
        Dim lclsBook As New CoreFoundation.eBOOK.BusinessLayer.CLS_Book

        ' Configuración 
        Dim lintParentIdConfiguración As Integer
        lintParentIdConfiguración = lblnMENU.CreateMenuItem(lintParentIdOperacion, "Configuración", "", m_AssemblyName)

        ' Inicializa Sistema
        Dim lintParentIdInicializaSistema As Integer
        ' Configuración is split into Inicializa Sistema, Configuración Básica and Configuración
        ' Avanzada, each hanging from the id returned for Configuración.
        lintParentIdInicializaSistema = lblnMENU.CreateMenuItem(lintParentIdConfiguración, "Inicializa Sistema", "", m_AssemblyName)

        Dim lintMenuOptionId As Integer

        ' Option arguments follow this pattern: parent id, caption, "", option type, target, and
        ' for "EXE" an argument string, then icon bytes or Nothing, "", ProgramCode, "". The CxC
        ' EXE argument strings all start with "&USR &PASS" followed by a token that differs per
        ' option, here ASISTENTE.
        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdInicializaSistema, _
         "Asistente de configuración inicial", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS ASISTENTE", _
         Nothing, "", m_AssemblyName, "")

        ' Video de Introducción
        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdInicializaSistema, _
         "Video Introducción a CxC", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS X", _
         Nothing, "", m_AssemblyName, "")

        ' For "INTEGRADOR", "ARBOL", "BOOK", "CAPTURA", "SEMAFORO" and "REPORTE" options, the
        ' target is an id resolved earlier and there is no argument string. Icons are converted to
        ' PNG byte arrays before being stored.
        lintMenuOptionId = lblnMENU.CreateMenuOption( _
            lintParentIdInicializaSistema, _
            "Catálogo de Clientes", "", "INTEGRADOR", lclsIntegradorConfigInfo.Id, _
            LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Group, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdInicializaSistema, _
         "Asigna Cuenta a Clientes", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS PB", _
         LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_Check, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdInicializaSistema, _
         "Asigna Cuenta a Productos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS PC", _
         Nothing, "", m_AssemblyName, "")

        ' This caption has no accent, unlike the same option under Configuración Básica. The
        ' ribbon looks up "Catálogo de Cuentas" by exact text, so only the accented option can
        ' match.
        lintMenuOptionId = lblnMENU.CreateMenuOption( _
            lintParentIdInicializaSistema, _
            "Catalogo de Cuentas", "", "ARBOL", lobjArbolCuentas.Id, _
            LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_Search, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")


        ' Item de la Importación de la Póliza de Apertura
        lintMenuOptionId = lblnMENU.CreateMenuOption( _
                   lintParentIdInicializaSistema, _
                   "Importación Póliza de Apertura", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS APERTURA", _
                   Nothing, "", m_AssemblyName, "")


        ' Configuración Basica
        Dim lintParentIdConfiguracionBasica As Integer
        ' Configuración Básica repeats the client and account catalog options with the same
        ' targets as Inicializa Sistema.
        lintParentIdConfiguracionBasica = lblnMENU.CreateMenuItem(lintParentIdConfiguración, "Configuración Básica", "", m_AssemblyName)
        lintMenuOptionId = lblnMENU.CreateMenuOption( _
            lintParentIdConfiguracionBasica, _
            "Catálogo de Clientes", "", "INTEGRADOR", lclsIntegradorConfigInfo.Id, _
            LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Group, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

        lintMenuOptionId = lblnMENU.CreateMenuOption( _
            lintParentIdConfiguracionBasica, _
            "Catálogo de Cuentas", "", "ARBOL", lobjArbolCuentas.Id, _
            LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_Search, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

        ' Configuración Avanzada
        Dim lintParentIdConfiguracionAvanzada As Integer
        ' Configuración Avanzada groups the movement types, departments, relation, search keys,
        ' general configuration, company data and virtual departments options.
        lintParentIdConfiguracionAvanzada = lblnMENU.CreateMenuItem(lintParentIdConfiguración, "Configuración Avanzada", "", m_AssemblyName)

        ' The book id is resolved by name at build time, so the book must already exist. The book
        ' list and setup defaults provide it.
        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdConfiguracionAvanzada, _
         "Tipos de Movimientos", "", "BOOK", lclsBook.GetId("eTipoMovimiento"), _
         Nothing, "", m_AssemblyName, "")

        lintMenuOptionId = lblnMENU.CreateMenuOption( _
               lintParentIdConfiguracionAvanzada, _
               "Departamentos Contables", "", "ARBOL", lobjArbolDeptos.Id, _
               LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_New, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

        ' The only EXE option here that targets a different executable. It uses its own argument
        ' string ending in "CXC".
        lintMenuOptionId = lblnMENU.CreateMenuOption( _
          lintParentIdConfiguracionAvanzada, _
          "Relación Cuenta-Deptos.", "", "EXE", "eBook.exe", "&USR &PASS XEBD240010 CXC", _
          Nothing, "", m_AssemblyName, "")

        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdConfiguracionAvanzada, _
         "Claves de Busqueda", "", "BOOK", lclsBook.GetId("eClaveBusqueda"), _
         Nothing, "", m_AssemblyName, "")

        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdConfiguracionAvanzada, _
         "Configuración General", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CG", _
         Nothing, "", m_AssemblyName, "")

        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdConfiguracionAvanzada, _
         "Datos de la Empresa", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CADE", _
         Nothing, "", m_AssemblyName, "")

        'Departamentos Virtuales
        lintMenuOptionId = lblnMENU.CreateMenuOption( _
          lintParentIdConfiguracionAvanzada, _
          "Departamentos Virtuales", "", "BOOK", lclsBook.GetId("DepartamentosVirtual"), _
          LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_New, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

        'Operacion Diaria y Mensual 
        Dim lintParentIdOperacionDiaria As Integer
        ' Operación splits into Diaria and Mensual. Both are items whose options launch captures,
        ' executables and the semaphore.
        lintParentIdOperacionDiaria = lblnMENU.CreateMenuItem(lintParentIdOperacion, "Operación", "", m_AssemblyName)

        Dim lintParentIdOperacionDiariaDe As Integer
        lintParentIdOperacionDiariaDe = lblnMENU.CreateMenuItem(lintParentIdOperacionDiaria, "Diaria", "", m_AssemblyName)

        ' Captura y Modifica las Polizas 
        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdOperacionDiariaDe, _
         "Captura de Póliza", "", "CAPTURA", lobjCLS_PolicyConfigInfo.Id, _
         LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Window_Dialog, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

        ' Interfase de Transferencia de Polizas  
        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdOperacionDiariaDe, _
         "Importar Facturas a Pólizas", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS INTERFASE", _
         LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Rename, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

        ' "Importar Facturas a Pólizas" and "Facturas Pendientes X Contabilizar" launch the same
        ' executable, distinguished by the tokens INTERFASE and INTERFASE_PEND_CONT.
        lintMenuOptionId = lblnMENU.CreateMenuOption(lintParentIdOperacionDiariaDe,
                                                    "Facturas Pendientes X Contabilizar", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS INTERFASE_PEND_CONT",
                                                    LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Invoices, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")


        lintMenuOptionId = lblnMENU.CreateMenuOption( _
          lintParentIdOperacionDiariaDe,
          "Capturar Pagos a Facturas", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS PAGOS_CXC",
          LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Loan, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

        ' The semaphore option targets the config Id fetched before the tree was started.
        lintMenuOptionId = lblnMENU.CreateMenuOption(lintParentIdOperacionDiariaDe, _
         "Semáforo de Facturas VENCIDAS", "", "SEMAFORO", lcolSemaphoreConfigInfo.Id, _
         LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.semaphore_ico, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

        lintMenuOptionId = lblnMENU.CreateMenuOption(lintParentIdOperacionDiariaDe, _
         "Estados de Cuenta", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS EDOSCTA", _
         Nothing, "", m_AssemblyName, "")

        'Operacion Mensual
        Dim lintParentIdOperacionDiariaMe As Integer
        ' The three monthly options all pass the CIERRES token followed by a sub-action: APERTURA,
        ' CIERRE or RECALCULO.
        lintParentIdOperacionDiariaMe = lblnMENU.CreateMenuItem(lintParentIdOperacionDiaria, "Mensual", "", m_AssemblyName)

        ' Para el año XXXX  
        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdOperacionDiariaMe, _
         "Apertura De Mes", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CIERRES APERTURA", _
         Nothing, "", m_AssemblyName, "")

        ' Para el año XXXX 
        lintMenuOptionId = lblnMENU.CreateMenuOption( _
           lintParentIdOperacionDiariaMe, _
         "Cierre Mensual", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CIERRES CIERRE", _
         Nothing, "", m_AssemblyName, "")

        ' Para el año XXXX 
        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdOperacionDiariaMe, _
         "Recalculo De Saldos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CIERRES RECALCULO", _
         Nothing, "", m_AssemblyName, "")

        ' Reportes

        Dim lintParentIdReportes As Integer
        ' Reportes holds Operativos, Gerenciales and Exclusivos del Cliente.
        lintParentIdReportes = lblnMENU.CreateMenuItem(lintParentIdOperacion, "Reportes", "", m_AssemblyName)

        ' Operativos 
        Dim lintParentIdOperativos As Integer
        lintParentIdOperativos = lblnMENU.CreateMenuItem(lintParentIdReportes, "Operativos", "", m_AssemblyName)


        ' Antiguedad de Saldos 
        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdOperativos, _
         "Antiguedad de Saldos Resumido", "", "REPORTE", lclsReportBAL.GetId("cxcAntiguedadDeSaldosResumido"), _
         LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Clipboard, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

        ' The caption and the report name differ. "Detallado" opens the report named with the
        ' SinFactCeros suffix, and "Historial" below opens the plain detailed report.
        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdOperativos, _
         "Antiguedad de Saldos Detallado", "", "REPORTE", lclsReportBAL.GetId("cxcAntiguedadDeSaldosDetalladoSinFactCeros"), _
         LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Clipboard_Search, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdOperativos, _
         "Antiguedad de Saldos Historial", "", "REPORTE", lclsReportBAL.GetId("cxcAntiguedadDeSaldosDetallado"), _
         LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Clipboard_History, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")


        'Estados de Cuenta 
        Dim lintParentIdEstadosDeCuenta As Integer
        lintParentIdEstadosDeCuenta = lblnMENU.CreateMenuItem(lintParentIdOperativos, "Estados de Cuenta", "", m_AssemblyName)

        ' The account statements follow the same mapping: the "Detallado" caption uses the
        ' SinFactCeros report and "Historial" uses the plain detailed report.
        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdEstadosDeCuenta, _
         "Estado de Cuenta Detallado", "", "REPORTE", lclsReportBAL.GetId("cxcEstadoDeCuentaDetalladoSinFactCeros"), _
         Nothing, "", m_AssemblyName, "")

        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdEstadosDeCuenta, _
         "Estado de Cuenta Historial", "", "REPORTE", lclsReportBAL.GetId("cxcEstadoDeCuentaDetallado"), _
         Nothing, "", m_AssemblyName, "")

        ' Balanza  
        Dim lintParentIdBalanzaAuxiliares As Integer
        ' Monthly and annual trial balance and ledger reports, each resolved by report name.
        lintParentIdBalanzaAuxiliares = lblnMENU.CreateMenuItem(lintParentIdOperativos, "Balanza y Auxiliares", "", m_AssemblyName)

        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdBalanzaAuxiliares, _
         "Balanza de Comprobación", "", "REPORTE", lclsReportBAL.GetId("cxcBalanzaDeComprobacion"), _
         LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Sharing, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdBalanzaAuxiliares, _
         "Auxiliar Mensual", "", "REPORTE", lclsReportBAL.GetId("cxcAuxiliarDeCuentas"), _
         LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_Search, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdBalanzaAuxiliares, _
         "Auxiliar Anual", "", "REPORTE", lclsReportBAL.GetId("cxcAuxiliarDeCuentasAnual"), _
         LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_Information, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdBalanzaAuxiliares, _
         "Balanza de Comprobación Anual", "", "REPORTE", lclsReportBAL.GetId("cxcBalanzaDeComprobacionAnual"), _
         LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Sharing, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")


        ' Polizas 
        Dim lintParentIdPolizas As Integer
        ' Policy reports by date, full and summarised, plus an EXE option for policy export.
        lintParentIdPolizas = lblnMENU.CreateMenuItem(lintParentIdOperativos, "Pólizas", "", m_AssemblyName)

        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdPolizas, _
         "Pólizas x Fecha", "", "REPORTE", lclsReportBAL.GetId("cxcPolizasxFecha"), _
         LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Data_3_List_4, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdPolizas, _
         "Pólizas x Fecha Resumida", "", "REPORTE", lclsReportBAL.GetId("cxcPolizasXFechaResumen"), _
         LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Data_3_Table_2, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

        'Exportar a Contpaq
        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdPolizas, _
         "Exportar Póliza Contpaq", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS POLIZACONTPAQ", _
         Nothing, "", m_AssemblyName, "")

        ' Gerenciales 
        Dim lintParentIdGerenciales As Integer
        ' Gerenciales and Exclusivos del Cliente are created with no options beneath them.
        lintParentIdGerenciales = lblnMENU.CreateMenuItem(lintParentIdReportes, "Gerenciales", "", m_AssemblyName)


        ' Exclusivos 
        Dim lintParentIdExclusivos As Integer
        lintParentIdExclusivos = lblnMENU.CreateMenuItem(lintParentIdReportes, "Exclusivos del Cliente", "", m_AssemblyName)

        'Procesos 
        Dim lintParentIdProcesos As Integer
        ' Procesos repeats several Inicializa Sistema options with identical arguments, so each of
        ' those captions exists twice in the menu table.
        lintParentIdProcesos = lblnMENU.CreateMenuItem(lintParentIdOperacion, "Procesos", "", m_AssemblyName)


        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdProcesos, _
         "Asigna Cuenta a Clientes", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS PB", _
         LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_Check, Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")


        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdProcesos, _
         "Asigna Cuenta a Productos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS PC", _
         Nothing, "", m_AssemblyName, "")

        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdProcesos, _
         "Niveles en Catálogo de Cuentas", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS FILLLEVEL", _
         Nothing, "", m_AssemblyName, "")

        ' Item de la Importación de la Póliza de Apertura
        lintMenuOptionId = lblnMENU.CreateMenuOption( _
         lintParentIdProcesos, _
         "Importación Póliza de Apertura", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS APERTURA", _
         Nothing, "", m_AssemblyName, "")

        ' Launches the module check through the same executable with the CHK_CXC token.
        lintMenuOptionId = lblnMENU.CreateMenuOption( _
        lintParentIdProcesos, _
         "Verificación de ChkCxC", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CHK_CXC", _
         Nothing, "", m_AssemblyName, "")

        ' Manuales y Videos
        Dim lintParentIdManualesVideos As Integer
        ' The last top section. It is created empty.
        lintParentIdManualesVideos = lblnMENU.CreateMenuItem(lintParentIdOperacion, "Manuales y Videos", "", m_AssemblyName)

      End If
    Catch ex As System.Exception
      ' Because every prerequisite check runs before any insert, an error raised here after
      ' inserts began can leave a partial tree. The next run will not complete it, since the root
      ' already exists.
      Dim msg As String = String.Format("CLS_ChkCxCBAL.VerifyCxCMenu: {0}", ex.Message)
      Console.WriteLine(msg)
      Throw New System.Exception(msg)
    End Try
  End Sub

  ''' <summary>
  ''' Builds the module's ribbon once. It creates a root, an "Opciones CxC" header and a "Reportes"
  ''' header, then adds one child per listed caption that matches a menu option.
  ''' </summary>
  Public Sub VerifyCxCRibbon()
    Try
      ' Crear CLS__RibbonConfigurationBAL 
      Dim lclsCLS__RibbonConfigurationBAL As New CoreFoundation.Estuder.BusinessLayer.CLS_RibbonConfiguration

      ' Verificar Existencia
      Dim ldtbRibbonConfig As DataTable = lclsCLS__RibbonConfigurationBAL.GetSimpleTable()
      ' Matches rows whose Description or ProgramCode is the literal 'CxC', which is the current
      ' value of m_AssemblyName. Any single match skips the whole build.
      Dim lrowAssemblyArray As Array = ldtbRibbonConfig.Select("Description = 'CxC' Or ProgramCode = 'CxC'")
      If lrowAssemblyArray.Length <= 0 Then
        ' Crear CLS__RibbonConfigurationInfo 
        Dim lclsCLS__RibbonConfigurationInfo As New CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo


        ' Item types as used here: 0 for the root with ParentId 0, 1 for the headers beneath it,
        ' and 2 for entries pointing at a menu option.
        With lclsCLS__RibbonConfigurationInfo
          .Descripcion = m_AssemblyName
          .ParentId = 0
          .Order = 0
          .ItemType = 0
          .ProgramCode = m_AssemblyName
        End With

        ' Insertar 
        Dim lintParentId As Integer = lclsCLS__RibbonConfigurationBAL.InsertParent(lclsCLS__RibbonConfigurationInfo)

        ' Verificar Header  
        lclsCLS__RibbonConfigurationInfo = New CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo
        ' The header hangs from the id returned by inserting the root.
        With lclsCLS__RibbonConfigurationInfo
          .Descripcion = "Opciones CxC"
          .ParentId = lintParentId
          .Order = 0
          .ItemType = 1
          .ProgramCode = m_AssemblyName
        End With

        ' Insertar 
        Dim lintParentIdHeader As Integer = lclsCLS__RibbonConfigurationBAL.InsertParent(lclsCLS__RibbonConfigurationInfo)
        ' These captions must equal menu option text exactly, accents included. "Catálogo de
        ' Clientes" and "Asigna Cuenta a Clientes" each exist twice in the menu, and the first row
        ' Select returns is the one used.
        Dim lcolOpciones As New List(Of String)
        lcolOpciones.Add("Catálogo de Clientes")
        lcolOpciones.Add("Catálogo de Cuentas")
        lcolOpciones.Add("Asigna Cuenta a Clientes")
        lcolOpciones.Add("Captura de Póliza")
        lcolOpciones.Add("Importar Facturas a Pólizas")
        lcolOpciones.Add("Capturar Pagos a Facturas")
        lcolOpciones.Add("Semáforo de Facturas VENCIDAS")
        ' The option table is read once, after VerifyCxCMenu has run, and both loops search it.
        Dim dtbMenuOptionTable As DataTable = lclsCLS__RibbonConfigurationBAL.GetOptionMenu()
        For Each lstrOpcion As String In lcolOpciones
          lclsCLS__RibbonConfigurationInfo = New CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo
          Dim lrowData As DataRow
          ' Takes the first matching row. If no option has this exact text, the array is empty and
          ' the option is skipped.
          Dim lrowsFound As DataRow() = dtbMenuOptionTable.Select(String.Format("Opcion = '{0}'", lstrOpcion))
          If lrowsFound.Length = 0 Then Continue For
          lrowData = lrowsFound(0)
          ' Columns are read by position: column 0 is the menu option id and column 1 is its
          ' description. A DBNull in either column makes CInt or CStr throw, which aborts the rest
          ' of the ribbon.
          Dim lintMenuOptionId As Integer = CInt(lrowData(0))
          Dim lstrDescription As String = CStr(lrowData(1))

          With lclsCLS__RibbonConfigurationInfo
            ' The ribbon entry shows the description stored on the menu option, not the caption
            ' used for the lookup.
            .Descripcion = lstrDescription
            .ItemType = 2
            .MenuOptionId = lintMenuOptionId
            .Order = 0
            .ParentId = lintParentIdHeader
            .ProgramCode = m_AssemblyName
          End With
          ' Each entry is a child of the "Opciones CxC" header and carries the option id found
          ' above.
          lclsCLS__RibbonConfigurationBAL.InsertChild(lclsCLS__RibbonConfigurationInfo)
        Next

        ' REPORTES
        ' Crear CLS__RibbonConfigurationInfo 
        lclsCLS__RibbonConfigurationInfo = New CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo


        ' Second header under the same root, for report shortcuts.
        With lclsCLS__RibbonConfigurationInfo
          .Descripcion = "Reportes"
          .ParentId = lintParentId
          .Order = 0
          .ItemType = 1
          .ProgramCode = m_AssemblyName
        End With

        ' Insertar 
        Dim lintReportesHeaderId As Integer = lclsCLS__RibbonConfigurationBAL.InsertParent(lclsCLS__RibbonConfigurationInfo)
        ' These three aging-report captions match options under Reportes > Operativos. Any caption
        ' not found is skipped, as in the first loop.
        Dim coListReporte As New List(Of String)
        coListReporte.Add("Antiguedad de Saldos Resumido")
        coListReporte.Add("Antiguedad de Saldos Detallado")
        coListReporte.Add("Antiguedad de Saldos Historial")
        For Each strReporte As String In coListReporte
          lclsCLS__RibbonConfigurationInfo = New CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo
          Dim lrowData As DataRow
          ' The second loop reuses the same option table with the same exact-text lookup.
          Dim lrowsFound As DataRow() = dtbMenuOptionTable.Select(String.Format("Opcion = '{0}'", strReporte))
          If lrowsFound.Length = 0 Then Continue For
          lrowData = lrowsFound(0)
          Dim lintMenuOptionId As Integer = CInt(lrowData(0))
          Dim lstrDescription As String = CStr(lrowData(1))

          With lclsCLS__RibbonConfigurationInfo
            .Descripcion = lstrDescription
            .ItemType = 2
            .MenuOptionId = lintMenuOptionId
            .Order = 0
            .ParentId = lintReportesHeaderId
            .ProgramCode = m_AssemblyName
          End With
          ' Report entries are children of the "Reportes" header.
          lclsCLS__RibbonConfigurationBAL.InsertChild(lclsCLS__RibbonConfigurationInfo)
        Next
      End If
    Catch ex As System.Exception
      ' If this is raised after the root was inserted, the ribbon stays partial, and later runs
      ' skip it because the root now matches the existence check.
      Dim msg As String = String.Format("CLS_ChkCxCBAL.VerifyCxCRibbon: {0}", ex.Message)
      Console.WriteLine(msg)
      Throw New System.Exception(msg)
    End Try
  End Sub

#End Region

  ''' <summary>
  ''' Seeds the default catalog records. It runs first in ExecuteAssemblyBookStructure, right after
  ''' the base setup, so the helps, menu and book ids built later find these records present.
  ''' </summary>
  Private Sub InsertaRegistrosDefault()
    Try
      ' Inserta los registros de Tipo de Movimientos por Default
      Dim mblnMovim As New CLS_TipoMovimientosBAL
      ' Movement types are seeded first. The menu's "Tipos de Movimientos" option later resolves
      ' the book by the name "eTipoMovimiento".
      Call mblnMovim.InsertaRegistrosDefault()

      ' Crear CLS__ClaveBusquedaInfo
      Dim mobjBura As New InternalBooks.CLS_ClaveBusquedaBAL()

      ' Insertar Registros por Default de CLAVE DE BUSQUEDA 
      Call mobjBura.InsertaRegistrosDefault()

      ' Crear CLS__DepartamentoInfo
      Dim mobjDepa As New DefaultBooks.CLS_DepartamentoBAL()

      ' Insertar Registros por Default del DEPARTAMENTO 
      Call mobjDepa.InsertaRegistrosDefault()

      ' Inserta los registros de meses por Default
      Dim mblnMes As New CLS__MesesBAL
      ' Months are seeded through a different months BAL class than the one that supplies the
      ' months book structure.
      Call mblnMes.InsertaRegistrosDefault()

      ' Insertar Anio
      Dim lobjCLS_AnioBAL = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_AniosBAL
      ' Years catalog defaults.
      Call lobjCLS_AnioBAL.InsertaRegistrosDefault()

      ' Inserta los registros del estado en el semáforo por default
      Dim mblnSemaforo As New CLS__StatusSemaforoBAL
      ' Semaphore statuses are seeded here, before ExecuteAssemblyBookStructure builds the help
      ' that lists them.
      Call mblnSemaforo.InsertaRegistrosDefault()

      Dim lobjStatus As New CLS__DriverEstadoDeCuentaBAL
      ' Default records for the account statement driver book.
      Call lobjStatus.InsertaRegistrosDefault()

      ' Creación de objeto para la inserción de tipos de cuenta 
      Dim lobjCLS_TiposDeCuentaBAL = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_TiposDeCuentaBAL
      ' Account type defaults.
      Call lobjCLS_TiposDeCuentaBAL.InsertaRegistrosDefault()

      Dim objCLS_BankBAL As New DefaultBooks.CLS_BankBAL
      ' Bank defaults, inserted last. The first failing insert stops the ones after it.
      Call objCLS_BankBAL.InsertaRegistrosDefault()

    Catch ex As System.Exception
      ' The message gets this method's name as a prefix, and ExecuteAssemblyBookStructure then
      ' adds its own prefix in front.
      Dim msg As String = String.Format("CLS_ChkCxCBAL.InsertaRegistrosDefault: {0}", ex.Message)
      Console.WriteLine(msg)
      Throw New System.Exception(msg)
    End Try
  End Sub

End Class
