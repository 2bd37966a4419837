' Installs and verifies the SINF accounting module inside the surrounding book framework, and
' describes that module to it. ExecuteAssemblyBookStructure is the entry point. It opens a shared
' connection set, runs the base installation, then calls a long, ordered chain of business-layer
' objects and private helpers. These create columns, default rows, field helps, reports, SQL
' functions, menus and a ribbon, and the whole run ends in a commit on success or a rollback on
' failure. The menu and ribbon helpers build their trees only when no matching root exists, while
' RepairMenu patches rows of trees built in earlier runs. GetDefaultBookStruct separately lists
' the book structures the module owns, and GetStoreProcedure supplies the T-SQL text that
' CreateCuentaFlujoProcedure saves as a procedure record.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer
Imports LORVAVEX.PROCNASA.BusinessLayer.CLS_Image
Imports LORVAVEX.PROCNASA.GLOBAL.CONFIG
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>
''' Subclass of CLS_AssemblyStructure whose overrides give the framework the module's name,
''' description, icon, URL, book structures and installation routine; the text keys shared by
''' several methods are kept in the constants below.
''' </summary>
Public Class CLS_ChkSINFbal
    Inherits CoreFoundation.eBook.BusinessLayer.CLS_AssemblyStructure

    ''' <summary>
    ''' Program code for what this class creates: it is passed as the owner of the book structures
    ''' and as ProgramCode on the SINF menu and ribbon entries. VerifySINF_Ribbon and RepairMenu
    ''' search for the literal 'SINF' in filter and SQL text, so changing this value alone would
    ''' make those searches stop matching the rows created here.
    ''' </summary>
    Private Const m_AssemblyName As String = "SINF"
    Private Const m_AssemblyDescription As String = "Sistema de Información Financiera"
    ''' <summary>
    ''' Executable named by most EXE menu options in Verify_SINFMenu; Verify_EFMenu writes its own
    ''' target as the literal "SINF.EXE" instead of using this constant.
    ''' </summary>
    Private Const mDefaultCxCExe As String = "Sinf.exe"
    ''' <summary>
    ''' Public so the caller can set it before ExecuteAssemblyBookStructure; it is forwarded to
    ''' CLS_SemaphoreBAL there and to CLS_CuentaContableBAL in Verify_SINFMenu. If the caller never
    ''' sets it, those objects receive the empty string.
    ''' </summary>
    Public ApplicationPath As String = ""
    ''' <summary>
    ''' Key of the policy-capture configuration. The same key goes to GetOrCreateCapturaPoliza, to
    ''' CLS_ConfigImportaPolizaBAL.InsertaRegistrosDefault and to GetCapturaPolizaCxC_CxP, so all
    ''' three must agree for Verify_SINFMenu to find the configuration it links to the "Captura de
    ''' Pólizas" option.
    ''' </summary>
    Private Const ClavePolizaSINF As String = "PolizaCxC"

    ''' <summary>
    ''' Runs the full installation on one set of connections and transactions. It returns 0 on
    ''' success and also when the connection set comes back with no property assigned, in which case
    ''' nothing is installed. Any exception triggers a rollback and is rethrown with this method's
    ''' label in the message. The steps depend on earlier ones: reports, trees and the policy
    ''' configuration must exist before the menu is built, and the menu must exist before the ribbon
    ''' looks options up by their text.
    ''' </summary>
    Public Overrides Function ExecuteAssemblyBookStructure() As Integer

        ' The connection set opened here is published through SqlHelper.CHKConnections, so the
        ' calls below run on its connections; it is also the object committed or rolled back at
        ' the end.
        Dim mCheckConnections As New LORVAVEX.PROCNASA.Clases.CLS_CHKConnections()
        Try

            mCheckConnections.StartConnectionsAndTransactions()
            ' Reflects over the public properties of the connection set and yields True only if
            ' every one of them is Nothing, meaning StartConnectionsAndTransactions left nothing
            ' assigned. For example, if one connection property is set, All returns False and
            ' installation proceeds.
            Dim mBooleanCollection As Boolean = mCheckConnections.GetType().GetProperties().All(Function(p) p.GetValue(mCheckConnections) Is Nothing)

            ' When every property is Nothing, the whole block is skipped, no commit is issued, and
            ' control falls through to the final Return 0.
            If Not mBooleanCollection Then

                ' Publishes the connection set before any other call, so the base installation and
                ' the business-layer objects below can reach it through SqlHelper; the catch block
                ' also tests this field to decide whether to roll back.
                SqlHelper.CHKConnections = mCheckConnections

                ' The base class installation runs before any SINF-specific step.
                MyBase.ExecuteAssemblyBookStructure()

                ' This instance is kept for the block of CxC semaphore function scripts run much
                ' later in the method; only the account-creation script runs at this point.
                Dim mCxC As New CLS__ScriptsCxCBAL()
                mCxC.ExecuteScript_SP_CXC_CreateCuentaContable()

                ' Adds InteractiveMode, ConfirmationMessage and BlockAutomaticPolicies when they
                ' are absent; it runs before CreateCuentaFlujoProcedure saves a ProceduresDb
                ' record, so those columns already exist on that table by then.
                AddNewFields()

                ' Seeds the movement-type, search-key, department, month, year, account-type,
                ' policy-import, bank, credit-day and transfer-type catalogs.
                InsertaRegistrosDefault()

                ' This instance is reused near the end for VerifyCuentasContables, after the other
                ' steps have run.
                Dim mBalCuentaContable As New DefaultBooks.CLS_CuentaContableBAL()
                mBalCuentaContable.InsertaRegistrosDefault()
                mBalCuentaContable.InsertaRegistrosDefaultFlujo()

                ' Registers helps for the account field of the client and product books and for
                ' the department field of the product book.
                Dim mBalOtherHelps As New CLS_OtherHelps()
                mBalOtherHelps.AyudaCampoCuenta_eClient()
                mBalOtherHelps.AyudaCampoCuenta_eProducts()
                mBalOtherHelps.AyudaCampoDepto_eProducts()

                Dim mBalStatusSemaforo As New CLS__StatusSemaforoBAL()
                mBalStatusSemaforo.GetHelp_StatusSemaforo()

                ' The IVA account field helps are registered before the general configuration's
                ' default rows are inserted.
                Dim mBalConfigGral As New CLS_ConfigGralBAL()
                mBalConfigGral.AyudaCampos_CuentasIVA()
                mBalConfigGral.InsertaRegistrosDefault()

                Dim mBalProjectVariables As New CLS__CxCProjectVariablesBAL()
                mBalProjectVariables.InsertaRegistrosDefault()

                ' Gets or creates the capture configuration under ClavePolizaSINF for the
                ' "ePoliza" book, then adds its field helps and description import;
                ' Verify_SINFMenu later throws if this configuration cannot be found.
                Dim obalPoliza As New DefaultBooks.CLS_PolizaBAL("ePoliza")
                obalPoliza.GetOrCreateCapturaPoliza(ClavePolizaSINF)
                obalPoliza.AyudaCampo_CuentaNivel8()
                obalPoliza.AyudaCampo_ClaveBusqueda()
                obalPoliza.AyudaCampo_TipoMovimiento()
                obalPoliza.AyudaCampo_DepartamentoNivel8()
                obalPoliza.ImportacionDescripCuenta()
                obalPoliza.AyudaCampo_CuentaFlujoNivel8()

                ' The budget book gets level-8 account and department helps, a years help and
                ' description imports for both account and department.
                Dim obalPresup As New CLS_PresupuestoBAL()
                obalPresup.AyudaCampo_CuentaNivel8()
                obalPresup.AyudaCampo_DepartamentoNivel8()
                obalPresup.AyudaCampo_Anios()
                obalPresup.ImportacionDescripCuenta()
                obalPresup.ImportacionDescripDepto()

                Dim obalCtasEqui As New CLS_CuentasEquivalentesBAL()
                obalCtasEqui.AyudaCampo_CuentaNivel8()
                obalCtasEqui.AyudaCampo_DepartamentoNivel8()

                ' Registers the accounting-system record under the program code "SINF".
                Dim mBalSistemaContable As New CLS_SistemaContableBAL()
                mBalSistemaContable.GetOrCreateSistemaContable(m_AssemblyName)

                ' Basic reports are created here because Verify_SINFMenu resolves report ids by
                ' code through CLS_ReportBAL.GetId when it builds the report menu entries.
                Dim mBalReport As New CLS_BasicSINFReportBAL()
                mBalReport.CreateBasicReports()

                ' Database scripts for the initial-balance function, account-statement generation
                ' and a policy index on account key and reference number.
                Dim mBalScriptsSinf As New CLS__ScriptsSINFbal()
                mBalScriptsSinf.ExecuteScript_fnt_SaldoInicial_CveCtaContable_ESALDO()
                mBalScriptsSinf.ExecuteScript_GeneraEdosCta()
                mBalScriptsSinf.Execute_createIndex_Poliza_CveCtaContableNumReferencia()
                ' Saves the eCuentaFlujoCode procedure record; it is called again after the CxP
                ' scripts, and each call looks the record up by code first, so a stored record
                ' with a positive Id is reused instead of a new object being built.
                CreateCuentaFlujoProcedure()

                Dim mBalDeptoVirtual As New InternalBooks.CLS_DepartamentosVirtualBAL()
                mBalDeptoVirtual.AyudaCampo_DepartamentoNivel8()
                mBalDeptoVirtual.ImportacionDescripDepto()

                ' Gets or creates the default integrator for the client book.
                Dim mBalClient As New eBOOK.BusinessLayer.DefaultBooks.Client()
                Dim mBalIntegrador = mBalClient.GetOrCreateDefaultIntegrador()

                ' The semaphore configuration receives ApplicationPath before its default
                ' configuration is created.
                Dim mSemaphoreBal As New CLS_SemaphoreBAL()
                mSemaphoreBal.ApplicationPath = ApplicationPath
                mSemaphoreBal.GetOrCreateSemaphoreDefaultConfig()

                ' Default subsets for credit days and document reception; the reception object is
                ' kept for InsertarAyudas further down.
                Dim mCxP As New CLS_DiasCreditoBAL()
                mCxP.GetOrCreateDefaultSubset()

                Dim obalRecepcion As New CLS_RecepcionDoctoBAL()
                obalRecepcion.GetOrCreateDefaultSubset()

                Dim mCxPReport As New CLS_BasicCxPReportBAL()
                mCxPReport.CreateBasicReports()

                ' Supplier template fields are shown and suppliers imported before the default
                ' supplier integrator is obtained.
                Dim mBalCxP As New CLS_eSuppierBAL()
                mBalCxP.ShowCamposPlantilla()
                mBalCxP.ImportProveedor()

                Dim mBalProv As New DefaultBooks.CLS_SupplierBAL()
                Dim mBalIntegradorProv = mBalProv.GetOrCreateDefaultIntegrador()

                ' Reception helps are inserted only after the supplier data and the supplier
                ' integrator above have been set up.
                obalRecepcion.InsertarAyudas()

                ' CxP SQL scripts for balance per invoice, invoice IVA, IVA balance, supplier RFC,
                ' checkbook search key and a checkbook id script.
                Dim mScriptsCxPBal As New CLS__ScriptsCxPBAL()
                mScriptsCxPBal.ExecuteScript_fnt_CXP_SaldoXFactura()
                mScriptsCxPBal.ExecuteScript_fnt_CXP_Iva_DeFactura()
                mScriptsCxPBal.ExecuteScript_fnt_CXP_SaldoIva_DeFactura()
                mScriptsCxPBal.ExecuteScript_fnt_CXP_RFCProveedor()
                mScriptsCxPBal.ExecuteScript_CveBusqChequera()
                mScriptsCxPBal.ExecuteScript_Pt18_idChequera()
                ' Creates the default checkbook and transfer-type subsets.
                InsertaSubSetDefault()
                ' Second save of the same procedure record; its text is taken from
                ' GetStoreProcedure again.
                CreateCuentaFlujoProcedure()

                ' CxC basic reports are created before the CxC semaphore functions below.
                Dim mBalCuentaPagoReport As New CLS_BasicCxCReportBAL()
                mBalCuentaPagoReport.CreateBasicReports()

                ' Creates the CxC invoice semaphore SQL functions with the instance made at the
                ' start of the method.
                mCxC.ExecuteScript_fnt_SemaforoSaldoCxCFactura()
                mCxC.ExecuteScript_fnt_DiasDeCreditoCxCFactura()
                mCxC.ExecuteScript_FNT_SEMAFOROCLIENTECXCFACTURA()
                mCxC.ExecuteScript_FNT_SEMAFOROIDCLIENTECXCFACTURA()
                mCxC.ExecuteScript_FNT_SEMAFORORFCCXCFACTURA()
                mCxC.ExecuteScript_FNT_SEMAFOROTELEFONOCXCFACTURA()
                mCxC.ExecuteScript_FNT_SEMAFOROIDPREFACTURACXCFACTURA()
                mCxC.ExecuteScript_FNT_SEMAFOROSTATUSCXCFACTURA()
                mCxC.ExecuteScript_FNT_SEMAFOROIDPOLIZA()
                mCxC.ExecuteScript_FNT_SEMAFOROSERIEPOLIZA()

                ' Menu first, ribbon second: VerifySINF_Ribbon finds menu options by their text,
                ' so those options must already exist.
                Verify_SINFMenu()

                VerifySINF_Ribbon()

                ' Seeds the financial-statement catalogs before the PHR books and the EF menu are
                ' created.
                InsertaRegistrosDefault_EF()

                Create_sinfEF_BooksPHR()

                Verify_EFMenu()

                ' ContaNET defaults and SINF permissions are set after the menus exist.
                Dim mBalConteNET As New CLS_ContaNET()
                mBalConteNET.InsertaRegistrosDefault()

                Dim mBalPermission As New CoreFoundation.eBook.BusinessLayer.Sinf.CLS_PermissionBAL()
                mBalPermission.VerifySinfPermissions()

                ' Runs after the defaults and scripts, using the account instance created early in
                ' the method.
                mBalCuentaContable.VerifyCuentasContables()

                ' Resolves the path of the "FondoCxc" icon resource and hands it to
                ' InstallBackgroundImage, whose Boolean result is stored in flag.
                Dim MyBalSemaphore As New CLS_SemaphoreBAL()
                Dim Path As String = MyBalSemaphore.GetResourceIcon_Path("FondoCxc")

                Dim mEstuderBal As New CoreFoundation.Estuder.BusinessLayer.CLS_ClientConfiguration()
                Dim flag As Boolean = mEstuderBal.InstallBackgroundImage(Path)

                ' Loads the default data of the payment-account complement.
                Dim mBalCuentaPago As New Satelites.Dalvatix.BusinessLayer.Complementos.CLS_CuentaPagoBAL()
                mBalCuentaPago.GetDefaultData()

                ' RepairMenu runs after Verify_SINFMenu, so its updates also reach menu rows
                ' created earlier in this same run.
                RepairMenu()

                ' The commit is issued only here, after every step above has succeeded.
                mCheckConnections.CloseWithCommit()

                Return 0

            End If

        Catch ex As Exception
            ' A rollback is issued on the local connection set when the shared field is set; an
            ' exception thrown before that field was assigned does not reach this call unless the
            ' field already held a value.
            If (SqlHelper.CHKConnections IsNot Nothing) Then
                mCheckConnections.CloseWithRollBack()
            End If
            ' The rethrown exception carries this label plus the original message, which is also
            ' written to the console.
            Dim mMsg As String = String.Format("CLS_ChkSINF_bal.ExecuteAssemblyBookStructure: {0}", ex.Message)
            System.Console.WriteLine(mMsg)
            Throw (New Exception(mMsg))
        End Try

        ' Reached only when every connection property was Nothing; it returns 0 exactly like the
        ' success path, so a caller cannot tell the two outcomes apart by the result.
        Return 0

    End Function

    ''' <summary>
    ''' Creates the default subsets of the checkbook and transfer-type books;
    ''' ExecuteAssemblyBookStructure calls it after the CxP scripts.
    ''' </summary>
    Private Sub InsertaSubSetDefault()
        Dim obalCheques As New CLS_ChequerasBAL()
        obalCheques.GetOrCreateDefaultSubset()
        Dim oBalTransferencia As New CLS_TipoTransferenciaBAL()
        oBalTransferencia.GetOrCreateDefaultSubset()
    End Sub

    ''' <summary>
    ''' Returns the Spanish module description held in the constant above.
    ''' </summary>
    Public Overrides Function GetAssemblyDescription() As String
        Return m_AssemblyDescription
    End Function

    ''' <summary>
    ''' The icon is the embedded sinf_02 image resource.
    ''' </summary>
    Public Overrides Function GetAssemblyIcon() As Image
        Return My.Resources.sinf_02
    End Function

    ''' <summary>
    ''' The name returned is the same "SINF" used as owner and program code throughout the class.
    ''' </summary>
    Public Overrides Function GetAssemblyName() As String
        Return m_AssemblyName
    End Function

    ''' <summary>
    ''' No URL is provided; an empty string is returned.
    ''' </summary>
    Public Overrides Function GetAssemblyUrl() As String
        Return ""
    End Function

    ''' <summary>
    ''' Lists every book structure the SINF assembly supplies, in the order added. Some structures
    ''' appear twice (years, company info, PrivemexMT101), so consumers must tolerate repeats.
    ''' </summary>
    Public Overrides Function GetDefaultBookStruct() As System.Collections.Generic.List(Of eBook.BusinessLayer.CLS_BookStructure)

        ' Most statements create a business object and append the structure it builds for the
        ' owner name, so the list order follows the order of the calls.
        Try
            Dim mBookStructList As List(Of CLS_BookStructure) = New List(Of CLS_BookStructure)

            Dim mBalConfigGral As New CLS_ConfigGralBAL()
            mBookStructList.Add(mBalConfigGral.GetBookStructure(m_AssemblyName))

            Dim mBalCompania As New DefaultBooks.CLS_CompaniaBAL()
            mBookStructList.Add(mBalCompania.GetCompanyInfoBookStructure(m_AssemblyName))

            Dim mBalTipoMovimientos As New InternalBooks.CLS_TipoMovimientosBAL()
            mBookStructList.Add(mBalTipoMovimientos.GetBookStructure(m_AssemblyName))

            Dim mBalDepartamento As New DefaultBooks.CLS_DepartamentoBAL()
            mBookStructList.Add(mBalDepartamento.GetBookStructure(m_AssemblyName))

            Dim mBalClaveBusqueda As New InternalBooks.CLS_ClaveBusquedaBAL()
            mBookStructList.Add(mBalClaveBusqueda.GetBookStructure(m_AssemblyName))

            Dim mBalCuentaContable As New DefaultBooks.CLS_CuentaContableBAL()
            mBookStructList.Add(mBalCuentaContable.GetBookStructure(m_AssemblyName))

            ' A separate account instance builds the account–department relation structure,
            ' passing "eCuentaContable" and "eDepartamentoContable" as the two related books.
            Dim mBal As New DefaultBooks.CLS_CuentaContableBAL()
            mBookStructList.Add(mBal.GetRelacionCuentaDeptoBookStructure(m_AssemblyName, "", "eCuentaContable", "eDepartamentoContable"))

            Dim mBalFlujo As New DefaultBooks.CLS_CuentaContableBAL()
            mBookStructList.Add(mBalFlujo.GetCuentaFlujoBookStructure(m_AssemblyName))

            Dim mBalMeses As New InternalBooks.CLS_MesesBAL()
            mBookStructList.Add(mBalMeses.GetBookStructure(m_AssemblyName))

            Dim mBalAnios As New InternalBooks.CLS_AniosBAL()
            mBookStructList.Add(mBalAnios.GetBookStructure(m_AssemblyName))

            Dim mBalDriverListaDeEdoDeCuenta As New CLS__DriverEstadoDeCuentaBAL()
            mBookStructList.Add(mBalDriverListaDeEdoDeCuenta.GetBookStructure(m_AssemblyName))

            Dim mBalStatusSemaforo As New CLS__StatusSemaforoBAL()
            mBookStructList.Add(mBalStatusSemaforo.GetBookStructure(m_AssemblyName))

            Dim mBalTiposCuenta As New InternalBooks.CLS_TiposDeCuentaBAL()
            mBookStructList.Add(mBalTiposCuenta.GetBookStructure(m_AssemblyName))

            ' The policy BAL is constructed with "ePoliza" here, while Verify_SINFMenu constructs
            ' its own instance with the assembly name.
            Dim obalPoliza As New DefaultBooks.CLS_PolizaBAL("ePoliza")
            mBookStructList.Add(obalPoliza.GetBookStructure(m_AssemblyName))

            Dim mBalSaldo As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_SaldoBAL()
            mBookStructList.Add(mBalSaldo.GetBookStructure(m_AssemblyName))

            Dim mBalClients As New eBOOK.BusinessLayer.DefaultBooks.Client()
            mBookStructList.Add(mBalClients.GetClientsBookStructure(m_AssemblyName))

            Dim mBalConfigImportaPoliza As New CLS_ConfigImportaPolizaBAL()
            mBookStructList.Add(mBalConfigImportaPoliza.GetBookStructure(m_AssemblyName))
            Dim mBalImportaPoliza As New CLS_ImportaPolizaBAL()
            mBookStructList.Add(mBalImportaPoliza.GetBookStructure(m_AssemblyName))

            Dim obalPresupuesto As New CLS_PresupuestoBAL()
            mBookStructList.Add(obalPresupuesto.GetBookStructure(m_AssemblyName))

            Dim obalPolizasWSHE As New CLS_sinfConfigPolizasWSHEbal()
            mBookStructList.Add(obalPolizasWSHE.GetBookStructure(m_AssemblyName))

            Dim obalPolizaDiaria As New CLS_sinfPolizaDiariaFrontBAL()
            mBookStructList.Add(obalPolizaDiaria.GetBookStructure(m_AssemblyName))

            Dim obalPolizaDiariaAYB As New CLS_sinfPolizaDiariaAYBbal()
            mBookStructList.Add(obalPolizaDiariaAYB.GetBookStructure(m_AssemblyName))

            Dim obalPolizaCxCFRONT As New CLS_sinfPolizaCxCFrontBAL()
            mBookStructList.Add(obalPolizaCxCFRONT.GetBookStructure(m_AssemblyName))

            Dim obalPolizaCxC As New CLS_sinfPolizaCxCAYBbal()
            mBookStructList.Add(obalPolizaCxC.GetBookStructure(m_AssemblyName))

            Dim obalPolizaNomina As New CLS_sinfPolizaNominaBAL()
            mBookStructList.Add(obalPolizaNomina.GetBookStructure(m_AssemblyName))

            Dim oBalPolizaAlmacenes As New CLS_sinfPolizaAlmacenesBAL()
            ' The warehouse-policy BAL is called four times with different book codes; the last
            ' two calls pass empty strings for the two trailing arguments.
            mBookStructList.Add(oBalPolizaAlmacenes.GetBookStructure(m_AssemblyName, "INV_Invsae15", "INV_Invsae15Enc", " INV_Invsae15Det"))
            mBookStructList.Add(oBalPolizaAlmacenes.GetBookStructure(m_AssemblyName, "INV_Invsas16", "INV_Invsas16Enc", " INV_Invsas16Det"))
            mBookStructList.Add(oBalPolizaAlmacenes.GetBookStructure(m_AssemblyName, "sinfPolizaEntr2", "", ""))
            mBookStructList.Add(oBalPolizaAlmacenes.GetBookStructure(m_AssemblyName, "sinfPolizaSalid2", "", ""))

            mBookStructList.Add(mBalAnios.GetBookStructure(m_AssemblyName))

            Dim mBalCatalogoMestro As New CLS_CatalogoMestroBAL()
            mBookStructList.Add(mBalCatalogoMestro.GetBookStructure(m_AssemblyName))

            Dim mBalLibrosPHR As New CLS_SubirDatosPHRbal()
            mBookStructList.Add(mBalLibrosPHR.GetBookStructure(m_AssemblyName))
            Dim mBalBackOffice_Config As New CLS_BackOffice_ConfigBAL()
            mBookStructList.Add(mBalBackOffice_Config.GetBookStructure(m_AssemblyName))

            Dim mBalEmpresaEF As New CLS_EmpresasBAL()
            mBookStructList.Add(mBalEmpresaEF.GetBookStructure(m_AssemblyName))

            Dim mBalFormulasTempo As New CLS_FormulasTempoBAL()
            mBookStructList.Add(mBalFormulasTempo.GetBookStructure(m_AssemblyName))

            Dim mBalTiposDeDatos As New CLS_TipoDeDatosBAL()
            mBookStructList.Add(mBalTiposDeDatos.GetBookStructure(m_AssemblyName))

            Dim mBalContaNetConfig As New CLS_GeneralConfigBAL()
            mBookStructList.Add(mBalContaNetConfig.GetBookStructure(m_AssemblyName))

            Dim mBalContaNetCod As New CLS_CodAgrupadorCuentasSAT_BAL()
            mBookStructList.Add(mBalContaNetCod.GetBookStructure(m_AssemblyName))

            Dim mBalContaNetTipoPoliza As New CLS_TipoPolizaSAT_BAL()
            mBookStructList.Add(mBalContaNetTipoPoliza.GetBookStructure(m_AssemblyName))

            Dim mBalContaNetBitacora As New CLS_BitacoraGeneracionBAL()
            mBookStructList.Add(mBalContaNetBitacora.GetBookStructure(m_AssemblyName))

            Dim obalBank As New eBook.BusinessLayer.DefaultBooks.CLS_BankBAL()
            mBookStructList.Add(obalBank.GetBookStructure(m_AssemblyName))

            Dim obalConfigPolizaEspecial As New CLS_ConfiguracionPolizaExpecialBAL()
            mBookStructList.Add(obalConfigPolizaEspecial.GetBookStructure(m_AssemblyName))

            Dim mBal_Moneda As New CLS_Moneda_BAL
            mBookStructList.Add(mBal_Moneda.GetBookStructure(m_AssemblyName))

            Dim mBal_MetodoPago As New CLS_MetodoPago_BAL
            mBookStructList.Add(mBal_MetodoPago.GetBookStructure(m_AssemblyName))

            Dim mBal_CxP As New CLS_eSuppierBAL()
            mBookStructList.Add(mBal_CxP.GetBookStructure(m_AssemblyName))

            Dim mBalCompaniaCxP As New DefaultBooks.CLS_CompaniaBAL()
            mBookStructList.Add(mBalCompaniaCxP.GetCompanyInfoBookStructure(m_AssemblyName))


            Dim mBal2 As New CLS_PrivemexMT101BAL
            mBookStructList.Add(mBal2.GetBookStructure(m_AssemblyName))

            Dim mBal4 As New CLS_PrivemexMT940BAL
            mBookStructList.Add(mBal4.GetBookStructure(m_AssemblyName))

            Dim mBalCtasEquivalentes As New CLS_CuentasEquivalentesBAL
            mBookStructList.Add(mBalCtasEquivalentes.GetBookStructure(m_AssemblyName))

            ' Besides building the list, this call gets or creates the default subset of the
            ' equivalent-accounts book, so GetDefaultBookStruct has that database side effect.
            mBalCtasEquivalentes.GetOrCreateDefaultSubset()

            Dim mBalEmpresasConsolida As New InternalBooks.CLS_EmpresasConsolidaBAL
            mBookStructList.Add(mBalEmpresasConsolida.GetBookStructure(m_AssemblyName))

            Dim mBalDeptoVirtual As New InternalBooks.CLS_DepartamentosVirtualBAL()
            mBookStructList.Add(mBalDeptoVirtual.GetBookStructure(m_AssemblyName))

            Dim mBalCxP_Credito As New CLS_DiasCreditoBAL()
            mBookStructList.Add(mBalCxP_Credito.GetBookStructure(m_AssemblyName))

            ' Two supplier instances are used: one for the supplier book and one for the
            ' supplier-users book.
            Dim obalSupplier As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_SupplierBAL()
            mBookStructList.Add(obalSupplier.GetBookStructure(m_AssemblyName))

            Dim obalSupplierUser As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_SupplierBAL()
            mBookStructList.Add(obalSupplierUser.GetBookStructureSupplierUsers(m_AssemblyName))

            Dim mBalCxP_GenDoctosPago As New CLS_GenDoctosPagoBAL()
            mBookStructList.Add(mBalCxP_GenDoctosPago.GetBookStructure(m_AssemblyName))

            Dim obalCheques As New CLS_ChequerasBAL()
            mBookStructList.Add(obalCheques.GetBookStructure(m_AssemblyName))

            Dim obalConfigChequeras As New CLS_ConfigChequeraProvBAL()
            mBookStructList.Add(obalConfigChequeras.GetBookStructure(m_AssemblyName))

            Dim obalProvEncabezado As New CLS_DB00pt18BAL()
            mBookStructList.Add(obalProvEncabezado.GetBookStructure(m_AssemblyName))

            Dim obalProvPartidas As New CLS_DB00po14BAL()
            mBookStructList.Add(obalProvPartidas.GetBookStructure(m_AssemblyName))

            Dim obalProvImp As New CLS_cxpDB00pt18_detBAL()
            mBookStructList.Add(obalProvImp.GetBookStructure(m_AssemblyName))

            Dim obalBooksCxP As New CLS_RecepcionDoctoBAL()
            mBookStructList.Add(obalBooksCxP.GetBookStructure(m_AssemblyName))

            Dim obal As New CLS_PrivemexMT101BAL
            mBookStructList.Add(obal.GetBookStructure(m_AssemblyName))

            Dim obalTipoTransferencia As New CLS_TipoTransferenciaBAL()
            mBookStructList.Add(obalTipoTransferencia.GetBookStructure(m_AssemblyName))

            Dim obalRespuestas As New CLS_PrivemexRespuestasBAL
            mBookStructList.Add(obalRespuestas.GetBookStructure(m_AssemblyName))

            Dim obalDep As New CLS_PrivemexDepositantesBAL
            mBookStructList.Add(obalDep.GetBookStructure(m_AssemblyName))

            Dim obalSaldo As New CLS_PrivemexEstadoDeCuentaBAL
            mBookStructList.Add(obalSaldo.GetBookStructure(m_AssemblyName))

            Dim obalDeposito As New CLS_PrivemexDepositosBAL
            mBookStructList.Add(obalDeposito.GetBookStructure(m_AssemblyName))

            Dim mBalCuentaPago As New CoreFoundation.eBook.BusinessLayer.Dalvatix.CLS_CuentaPagoBAL()
            ' These two structures register under "Dalvatix" rather than this assembly's name.
            mBookStructList.Add(mBalCuentaPago.GetBookStructure("Dalvatix"))

            Dim mBalSerieDalvatix As New Satelites.Dalvatix.BusinessLayer.CLS_SerieBAL
            mBookStructList.Add(mBalSerieDalvatix.GetSeriesBookStructure("Dalvatix"))

            ' On success the list is returned with every structure appended above.
            Return mBookStructList

        Catch ex As Exception
            ' Failures are written to the console and rethrown with a label prefixed to the
            ' message.
            Dim mMsg As String = String.Format("CLS_ChkCxCBAL.GetDefaultBookStruct: {0}", ex.Message)
            Console.WriteLine(mMsg)
            Throw (New Exception(mMsg))
        End Try

    End Function

    ''' <summary>
    ''' Ensures the account tree and the level-update process exist, then builds the SINF menu tree
    ''' only if no root menu with program code SINF and parent 0 is found. Existing menus are left
    ''' untouched, which is why RepairMenu is used to change parameters in rows built earlier. Each
    ''' creation call returns the new item's id, which becomes the parent of the next level down.
    ''' </summary>
    Private Sub Verify_SINFMenu()

        Try
            Dim obalSubSet As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_SubSet
            Dim mBalCtaContable As New DefaultBooks.CLS_CuentaContableBAL()
            mBalCtaContable.ApplicationPath = ApplicationPath
            ' The account tree is fetched or created on every run, even when the menu already
            ' exists; a missing tree or a non-positive Id aborts with an exception.
            Dim mTreeInfoCta As CLS_BookTreeStructCfgInfo = mBalCtaContable.GetOrCreateCuentaContableTreeConfig()
            If mTreeInfoCta Is Nothing OrElse Not (mTreeInfoCta.Id > 0) Then Throw New Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas.")
            ' This process id is bound later to the "Niveles en Catálogo de Cuentas" PROC option.
            Dim actualizProcess As Integer = mBalCtaContable.GetOrCreateActualizaNivelesProcess()

            Dim mMenuInfo As New CLS_MenuInfo()
            mMenuInfo.ProgramCode = m_AssemblyName
            mMenuInfo.ParentId = 0
            Dim mBalMenu As New CLS_MENU()
            ' Searches by ProgramCode "SINF" and ParentId 0; a Nothing result and an empty list
            ' both mean the menu has to be created.
            Dim lMenuList As List(Of CLS_MenuInfo) = mBalMenu.FindBy(mMenuInfo)
            If lMenuList Is Nothing OrElse lMenuList.Count = 0 Then
                ' Report lookup object used for the REPORTE options below.
                Dim mBalReport As New CLS_ReportBAL()

                ' The flow tree, department tree and policy capture configuration are required
                ' only when building the menu; each missing one aborts with its own message before
                ' any menu row is created.
                Dim mTreeInfoCtaFlujo As CLS_BookTreeStructCfgInfo = mBalCtaContable.GetOrCreateCuentaFlujoTreeConfig()
                If mTreeInfoCtaFlujo Is Nothing OrElse Not (mTreeInfoCtaFlujo.Id > 0) Then Throw New Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas de Flujo.")

                Dim mBalDepartamento As New DefaultBooks.CLS_DepartamentoBAL()
                Dim mTreeInfoDepto As CLS_BookTreeStructCfgInfo = mBalDepartamento.GetOrCreateDeptoContableTreeConfig()
                If mTreeInfoDepto Is Nothing OrElse Not (mTreeInfoDepto.Id > 0) Then Throw New Exception("No fue posible encontrar el árbol jerarquico para el control de deptos.")

                Dim mBalPoliza As New DefaultBooks.CLS_PolizaBAL(m_AssemblyName)
                Dim mPolizaConfigCPX As CLS_PolicyConfigInfo = mBalPoliza.GetCapturaPolizaCxC_CxP(ClavePolizaSINF)
                If mPolizaConfigCPX Is Nothing Then Throw New Exception("No fue posible encontrar la configuración de la captura de póliza para CxP.")

                ' Root item under parent 0; its id is the parent of the Configuración, Operación,
                ' Reportes, Procesos and "Manuales y Videos" branches.
                Dim mID_sinf As Int32 = mBalMenu.CreateMenuItem(0, m_AssemblyName, "", m_AssemblyName)

                ' Book lookup that turns book codes such as "eTipoMovimiento" into ids for the
                ' BOOK and TABLA options.
                Dim mTablas As New eBOOK.BusinessLayer.CLS_Book

                'parte configuración 
                Dim mID_Config As Int32 = mBalMenu.CreateMenuItem(mID_sinf, "Configuración", "", m_AssemblyName)
                ' "Inicializa Sistema" is created as an item with no children in this method.
                Dim mID_InitSist As Int32 = mBalMenu.CreateMenuItem(mID_Config, "Inicializa Sistema", "", m_AssemblyName)

                Dim mID_ConfigBasica As Int32 = mBalMenu.CreateMenuItem(mID_Config, "Configuración Básica", "", m_AssemblyName)
                ' Option kinds used here: ARBOL takes a tree id, BOOK and TABLA a book id, REPORTE
                ' a report id, CAPTURA a capture configuration id, PROC a process id, and EXE an
                ' executable name plus a parameter string. The image argument is a PNG byte array
                ' or Nothing.
                Dim mID_CatalogoCuentas As Int32 = mBalMenu.CreateMenuOption(mID_ConfigBasica, "Catálogo de Cuentas", "", "ARBOL", mTreeInfoCta.Id,
                                                                             ConvertImageToByteArray(My.Resources.File_Documents_Search, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                Dim mID_CatalogoCuentasFlujo As Int32 = mBalMenu.CreateMenuOption(mID_ConfigBasica, "Catálogo de Cuentas Flujo", "", "ARBOL", mTreeInfoCtaFlujo.Id,
                                                                             Nothing, "", m_AssemblyName)
                Dim mID_ConfigAvan As Int32 = mBalMenu.CreateMenuItem(mID_Config, "Configuración Avanzada", "", m_AssemblyName)
                Dim mID_TipoMovs As Int32 = mBalMenu.CreateMenuOption(mID_ConfigAvan, "Tipos de Movimientos", "", "BOOK", mTablas.GetId("eTipoMovimiento"), Nothing, "", m_AssemblyName)
                Dim mID_DeptoContables As Int32 = mBalMenu.CreateMenuOption(mID_ConfigAvan, "Departamentos Contables", "", "ARBOL", mTreeInfoDepto.Id,
                                                                             ConvertImageToByteArray(My.Resources.File_Documents_New, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                ' This option launches eBook.exe rather than Sinf.exe with its own parameter
                ' string; the "&USR &PASS" prefix is passed verbatim as part of that string, as in
                ' the other EXE options.
                Dim mID_RelCtaDepto As Int32 = mBalMenu.CreateMenuOption(mID_ConfigAvan, "Relación Cuenta-Deptos.", "", "EXE", "eBook.exe", "&USR &PASS XEBD240010 SINF", Nothing, "", m_AssemblyName)
                Dim mID_ClaveBusqueda As Int32 = mBalMenu.CreateMenuOption(mID_ConfigAvan, "Claves de Busqueda", "", "BOOK", mTablas.GetId("eClaveBusqueda"), Nothing, "", m_AssemblyName)
                ' The parameter "CG" matches the value RepairMenu writes when it finds an older
                ' "Configuración General" row that still holds "&USR &PASS CONFIG".
                Dim mID_ConfigGral As Int32 = mBalMenu.CreateMenuOption(mID_ConfigAvan, "Configuración General", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CG", Nothing, "", m_AssemblyName)
                Dim mID_ConfigDocImports As Int32 = mBalMenu.CreateMenuOption(mID_ConfigAvan, "Config. Importar de Documentos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS SINF#3", Nothing, "", m_AssemblyName)
                Dim mID_ConfigPolizasWSHE As Int32 = mBalMenu.CreateMenuOption(mID_ConfigAvan, "Config. Directorios WSHE", "", "BOOK", mTablas.GetId("sinfConfigPolizasWSHE"), Nothing, "", m_AssemblyName)
                ' The parameter "CONFIG" is the same value RepairMenu writes into older "Config.
                ' General BackOffice" rows that still hold "CONFIGGUARDATA".
                Dim mID_ConfigBackoffice As Int32 = mBalMenu.CreateMenuOption(mID_ConfigAvan, "Config. General BackOffice", "Guardata Repositorio XML", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CONFIG", Nothing, "", m_AssemblyName)
                Dim mID_ConfigEFbackoffice As Int32 = mBalMenu.CreateMenuOption(mID_ConfigAvan, "Config. Contabilidad Electrónica", "ContaNET", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CONFIGCONTANET", Nothing, "", m_AssemblyName)
                Dim mID_DatosEmpresa As Int32 = mBalMenu.CreateMenuOption(mID_ConfigAvan, "Datos de la Empresa", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CADE", Nothing, "", m_AssemblyName)
                Dim mID_Deptos_VIRTUALES As Int32 = mBalMenu.CreateMenuOption(mID_ConfigAvan, "Departamentos Virtuales", "", "BOOK", mTablas.GetId("DepartamentosVirtual"), ConvertImageToByteArray(My.Resources.File_Documents_New, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)

                'parte operación
                Dim mID_Step1 As Int32 = mBalMenu.CreateMenuItem(mID_sinf, "Operación", "", m_AssemblyName)
                Dim mID_Step11 As Int32 = mBalMenu.CreateMenuItem(mID_Step1, "Diaria", "", m_AssemblyName)
                ' The capture option opens the configuration found under ClavePolizaSINF.
                Dim mID_Step111_1 As Int32 = mBalMenu.CreateMenuOption(mID_Step11, "Captura de Pólizas", "", "CAPTURA", mPolizaConfigCPX.Id, ConvertImageToByteArray(My.Resources.Window_Dialog, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                ' "Importar Documentos a Pólizas" here and "Contabilizar Pólizas Ingresos" further
                ' down both launch Sinf.exe with the same "SINF#4" parameter.
                Dim mID_Step111_2 As Int32 = mBalMenu.CreateMenuOption(mID_Step11, "Importar Documentos a Pólizas", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS SINF#4", ConvertImageToByteArray(My.Resources.Cabinet_2_Check, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                Dim mID_Step111_3 As Int32 = mBalMenu.CreateMenuItem(mID_Step11, "InterfaseWSHE", "", m_AssemblyName)
                Dim mID_Step111_1_interface As Int32 = mBalMenu.CreateMenuOption(mID_Step111_3, "Póliza Diaria FRONT", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS SINF#1", ConvertImageToByteArray(My.Resources.Building, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                Dim mID_Step111_2_interface As Int32 = mBalMenu.CreateMenuOption(mID_Step111_3, "Póliza Diaria AYB", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS SINF#2", ConvertImageToByteArray(My.Resources.Beverages, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                Dim mID_Step111_11_interface As Int32 = mBalMenu.CreateMenuOption(mID_Step111_3, "Póliza Diaria FRONT PMOF_", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS SINF_FRONTPMO", Nothing, "", m_AssemblyName)
                Dim mID_Step111_12_interface As Int32 = mBalMenu.CreateMenuOption(mID_Step111_3, "Póliza Diaria AYB PMOA_", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS SINF_AYBPMO", Nothing, "", m_AssemblyName)
                Dim mID_Step111_13_interface As Int32 = mBalMenu.CreateMenuOption(mID_Step111_3, "Póliza Diaria FRONT CXC", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS SINF_CXCFRONT", Nothing, "", m_AssemblyName)
                Dim mID_Step111_14_interface As Int32 = mBalMenu.CreateMenuOption(mID_Step111_3, "Póliza Diaria AYB CXC", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS SINF_CXCAYB", Nothing, "", m_AssemblyName)
                Dim mID_Step111_15_interface As Int32 = mBalMenu.CreateMenuOption(mID_Step111_3, "Póliza de Nómina", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS SINF_NOMINA", Nothing, "", m_AssemblyName)
                ' Warehouse item nested inside the WSHE interface item, holding four entry and
                ' exit options.
                Dim mID_Step112_1_inventories As Int32 = mBalMenu.CreateMenuItem(mID_Step111_3, "InventariosSHE", "", m_AssemblyName)

                Dim mID_Step112_1_inventories_e As Int32 = mBalMenu.CreateMenuOption(mID_Step112_1_inventories, "Póliza Entradas Almacén", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS SINF_ALME", Nothing, "", m_AssemblyName)
                Dim mID_Step112_1_inventories_s As Int32 = mBalMenu.CreateMenuOption(mID_Step112_1_inventories, "Póliza Salidas Almacén", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS SINF_ALMS", Nothing, "", m_AssemblyName)
                Dim mID_Step112_1_inventories_e2 As Int32 = mBalMenu.CreateMenuOption(mID_Step112_1_inventories, "Póliza Entradas Almacén #2", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS SINF_ALME#2", Nothing, "", m_AssemblyName)
                Dim mID_Step112_1_inventories_s2 As Int32 = mBalMenu.CreateMenuOption(mID_Step112_1_inventories, "Póliza Salidas Almacén #2", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS SINF_ALMS#2", Nothing, "", m_AssemblyName)
                Dim mID_Step111_4 As Int32 = mBalMenu.CreateMenuOption(mID_Step111_3, "Contabilizar Pólizas Ingresos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS SINF#4", ConvertImageToByteArray(My.Resources.Cabinet_2_Check, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)

                ' The Mensual branch holds month opening, monthly close and balance recalculation,
                ' then the budget, statistics and electronic-accounting items.
                Dim mID_Mensual As Int32 = mBalMenu.CreateMenuItem(mID_Step1, "Mensual", "", m_AssemblyName)

                Dim mID_Mens_Apertura As Int32 = mBalMenu.CreateMenuOption(mID_Mensual, "Apertura De Mes", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CIERRES APERTURA", Nothing, "", m_AssemblyName)
                Dim mID_Mens_Cierre As Int32 = mBalMenu.CreateMenuOption(mID_Mensual, "Cierre Mensual", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CIERRES CIERRE", Nothing, "", m_AssemblyName)
                Dim mID_Mens_Recalculo As Int32 = mBalMenu.CreateMenuOption(mID_Mensual, "Recalculo De Saldos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CIERRES RECALCULO", Nothing, "", m_AssemblyName)

                Dim mID_Step221 As Int32 = mBalMenu.CreateMenuItem(mID_Mensual, "Presupuesto", "", m_AssemblyName)
                Dim mID_Mens_Presupuesto_Xls1 As Int32 = mBalMenu.CreateMenuOption(mID_Step221, "Captura Presupuesto XLS", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS SINF#5", Nothing, "", m_AssemblyName)
                Dim mID_Mens_Presupuesto_Xls2 As Int32 = mBalMenu.CreateMenuOption(mID_Step221, "Subir XLS Presupuesto", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS SINF#6", Nothing, "", m_AssemblyName)
                ' The same ePresupuesto book is offered both as BOOK for capture and as TABLA for
                ' viewing.
                Dim mId_Mens_Prespuesto_Captura As Int32 = mBalMenu.CreateMenuOption(mID_Step221, "Captura/Modificar Presupuesto", "", "BOOK", mTablas.GetId("ePresupuesto"), Nothing, "", m_AssemblyName)
                Dim mID_Mens_Presupuesto_Visual As Int32 = mBalMenu.CreateMenuOption(mID_Step221, "Visualizar Presupuesto", "", "TABLA", mTablas.GetId("ePresupuesto"), Nothing, "", m_AssemblyName)

                Dim mID_Step222 As Int32 = mBalMenu.CreateMenuItem(mID_Mensual, "Estadísticas", "", m_AssemblyName)
                Dim mID_Mens_Statistics_Est As Int32 = mBalMenu.CreateMenuOption(mID_Step222, "Captura Estadísitcas", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS SINF#7", Nothing, "", m_AssemblyName)

                Dim mID_Step223 As Int32 = mBalMenu.CreateMenuItem(mID_Mensual, "Contabilidad Electrónica", "", m_AssemblyName)
                Dim mID_Mens_GeneraXML_ContaE As Int32 = mBalMenu.CreateMenuOption(mID_Step223, "Genera XML SAT", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS GENERAXML", Nothing, "", m_AssemblyName)
                ' Electronic-accounting setup opens the eCuentaContable and eClaveBusqueda books
                ' in table view.
                Dim mID_Mens_CatCta_ContaE As Int32 = mBalMenu.CreateMenuOption(mID_Step223, "Configura Cat.Cuentas", "", "TABLA", mTablas.GetId("eCuentaContable"), Nothing, "", m_AssemblyName)
                Dim mID_Mens_TipoPolizaContaE As Int32 = mBalMenu.CreateMenuOption(mID_Step223, "Configura TipoPólizas", "", "TABLA", mTablas.GetId("eClaveBusqueda"), Nothing, "", m_AssemblyName)

                'parte reportes
                Dim mID_Reportes As Int32 = mBalMenu.CreateMenuItem(mID_sinf, "Reportes", "", m_AssemblyName)

                Dim mID_Ope_ReporteSinf As Int32 = mBalMenu.CreateMenuItem(mID_Reportes, "Operativos", "", m_AssemblyName)

                'parte reportes operativos
                Dim mID_Balan_Aux As Int32 = mBalMenu.CreateMenuItem(mID_Ope_ReporteSinf, "Balanza y Auxiliares", "", m_AssemblyName)
                ' Report ids are looked up by code when the option is created; the reports come
                ' from the CreateBasicReports calls ExecuteAssemblyBookStructure makes before this
                ' method.
                Dim mID_Balan As Int32 = mBalMenu.CreateMenuOption(mID_Balan_Aux, "Balanza de Comprobación", "", "REPORTE", mBalReport.GetId("cxcBalanzaDeComprobacion"), ConvertImageToByteArray(My.Resources.File_Sharing, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                Dim mID_Aux As Int32 = mBalMenu.CreateMenuOption(mID_Balan_Aux, "Auxiliar Mensual", "", "REPORTE", mBalReport.GetId("cxcAuxiliarDeCuentas"), ConvertImageToByteArray(My.Resources.Report_Search, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                Dim mID_AuxAnual As Int32 = mBalMenu.CreateMenuOption(mID_Balan_Aux, "Auxiliar Anual", "", "REPORTE", mBalReport.GetId("cxcAuxiliarDeCuentasAnual"), ConvertImageToByteArray(My.Resources.Report_Information, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                Dim mID_AuxMensualDepto As Int32 = mBalMenu.CreateMenuOption(mID_Balan_Aux, "Auxiliar Mensual X Depto", "", "REPORTE", mBalReport.GetId("cxcAuxiliarDeCuentasDepto"), ConvertImageToByteArray(My.Resources.Report_New, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                Dim mID_AuxAnioDepto As Int32 = mBalMenu.CreateMenuOption(mID_Balan_Aux, "Auxiliar Anual X Depto", "", "REPORTE", mBalReport.GetId("cxcAuxiliarDeCuentasAnioDepto"), ConvertImageToByteArray(My.Resources.Report_Information_2, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                Dim mID_AuxMensDeptoNivel As Int32 = mBalMenu.CreateMenuOption(mID_Balan_Aux, "Aux. Mensual X Depto y Nivel", "", "REPORTE", mBalReport.GetId("cxcAuxiliarDeCuentasDeptoNivel"), ConvertImageToByteArray(My.Resources.Report_Information_2, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                Dim mID_AuxAnioDeptoNivel As Int32 = mBalMenu.CreateMenuOption(mID_Balan_Aux, "Aux. Anual X Depto y Nivel", "", "REPORTE", mBalReport.GetId("cxcAuxiliarDeCuentasAnioDeptoNivel"), ConvertImageToByteArray(My.Resources.Report_Information_2, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                Dim mID_BalanAnual As Int32 = mBalMenu.CreateMenuOption(mID_Balan_Aux, "Balanza de Comprobación Anual", "", "REPORTE", mBalReport.GetId("cxcBalanzaDeComprobacionAnual"), ConvertImageToByteArray(My.Resources.File_Sharing, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)

                Dim mID_PolizasYComentarios As Int32 = mBalMenu.CreateMenuItem(mID_Ope_ReporteSinf, "Pólizas", "", m_AssemblyName)
                Dim mID_Ope_PolizasxFecha As Int32 = mBalMenu.CreateMenuOption(mID_PolizasYComentarios, "Pólizas x Fecha", "", "REPORTE", mBalReport.GetId("cxcPolizasxFecha"), ConvertImageToByteArray(My.Resources.Data_3_List_4, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                Dim mID_Ope_PolizasxFechaResumida As Int32 = mBalMenu.CreateMenuOption(mID_PolizasYComentarios, "Pólizas x Fecha Resumida", "", "REPORTE", mBalReport.GetId("cxcPolizasXFechaResumen"), ConvertImageToByteArray(My.Resources.Data_3_Table_2, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                Dim mID_Ope_PolizasxFechaDepto As Int32 = mBalMenu.CreateMenuOption(mID_PolizasYComentarios, "Pólizas Resumida x Depto", "", "REPORTE", mBalReport.GetId("cxcPolizasXFechaResumenDepto"), ConvertImageToByteArray(My.Resources.Data_3_Information_1, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                Dim mID_est_rept As Int32 = mBalMenu.CreateMenuOption(mID_PolizasYComentarios, "Pólizas x Fecha Con UUID", "", "REPORTE", mBalReport.GetId("cxcPolizasxFechaConUUID"), Nothing, "", m_AssemblyName)
                ' Balance sheet, the two income-statement options and the "Saldos y Flujo" item
                ' hang directly from Operativos, beside the two item groups above.
                Dim mID_Balance As Int32 = mBalMenu.CreateMenuOption(mID_Ope_ReporteSinf, "Balance General", "", "REPORTE", mBalReport.GetId("sinfBalanceGeneral"), Nothing, "", m_AssemblyName)
                Dim mID_EdoResultados As Int32 = mBalMenu.CreateMenuOption(mID_Ope_ReporteSinf, "Estado de Resultados", "", "REPORTE", mBalReport.GetId("sinfEstadoDeResultados"), Nothing, "", m_AssemblyName)
                Dim mID_EdoResultadosXdepto As Int32 = mBalMenu.CreateMenuOption(mID_Ope_ReporteSinf, "Estado de Resultados Vista X Depto", "", "REPORTE", mBalReport.GetId("sinfEstadoDeResultadosXdepto"), Nothing, "", m_AssemblyName)
                Dim mID_DatosProyect As Int32 = mBalMenu.CreateMenuItem(mID_Ope_ReporteSinf, "Saldos y Flujo", "", m_AssemblyName)
                Dim mID_Saldos As Int32 = mBalMenu.CreateMenuOption(mID_DatosProyect, "Saldos Diario", "", "REPORTE", mBalReport.GetId("sinfSaldosDiarios"), Nothing, "", m_AssemblyName)
                Dim mID_SaldoAcumulado As Int32 = mBalMenu.CreateMenuOption(mID_DatosProyect, "Saldos Promedio", "", "REPORTE", mBalReport.GetId("sinfSaldoAcumulado"), Nothing, "", m_AssemblyName)
                Dim mID_FlujoEfectivo As Int32 = mBalMenu.CreateMenuOption(mID_DatosProyect, "Flujo Efectivo", "", "REPORTE", mBalReport.GetId("REPORTEDEFLUJOCXC"), Nothing, "", m_AssemblyName)
                ' Gerenciales and "Exclusivos del Cliente" are created as empty items in this
                ' method.
                Dim mID_Ger As Int32 = mBalMenu.CreateMenuItem(mID_Reportes, "Gerenciales", "", m_AssemblyName)
                Dim mID_Exclu As Int32 = mBalMenu.CreateMenuItem(mID_Reportes, "Exclusivos del Cliente", "", m_AssemblyName)

                'parte procesos
                Dim mID_Procesos As Int32 = mBalMenu.CreateMenuItem(mID_sinf, "Procesos", "", m_AssemblyName)
                ' PROC option bound to the process id returned by
                ' GetOrCreateActualizaNivelesProcess.
                Dim mID_Niveles_Ctas As Int32 = mBalMenu.CreateMenuOption(mID_Procesos, "Niveles en Catálogo de Cuentas", "", "PROC", actualizProcess, Nothing, "", m_AssemblyName)
                Dim mID_ChkSinf As Int32 = mBalMenu.CreateMenuOption(mID_Procesos, "Verificación de CheckaSINF", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CHK_SINF", Nothing, "", m_AssemblyName)
                Dim mID_ImpToMinetra As Int32 = mBalMenu.CreateMenuOption(mID_Procesos, "Importar SINF a Minetra", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS SINF#0", Nothing, "", m_AssemblyName)

                'Parte de Manuales y Videos
                Dim mID_Videos As Int32 = mBalMenu.CreateMenuItem(mID_sinf, "Manuales y Videos", "", m_AssemblyName)

                ' The CxC and CxP menus are verified only inside this branch, so they are checked
                ' only on a run where the SINF root was missing.
                Dim mBalChkCxC As New CLS_ChkCxCBAL()
                mBalChkCxC.VerifyCxCMenu()

                Dim mBalChkCxP As New CLS_ChkCxP_BAL
                mBalChkCxP.VerifyCxPMenu()
            End If

        Catch ex As Exception
            ' The error is logged to the console and rethrown with this method's label.
            Dim mMsg As String = String.Format("CLS_ChkSINFbal.Verify_SINFMenu: {0}", ex.Message)
            Console.WriteLine(mMsg)
            Throw (New Exception(mMsg))
        End Try

    End Sub

    ''' <summary>
    ''' Builds the SINF ribbon only when no ribbon row has Description or ProgramCode 'SINF'. It
    ''' inserts a support parent, a SINF group with four menu options, and a Reportes group with
    ''' eight report options. Each option is found by its menu text, so Verify_SINFMenu must run
    ''' first and the texts here must match the menu exactly.
    ''' </summary>
    Private Sub VerifySINF_Ribbon()

        Dim mBalRibbonConf As New CoreFoundation.Estuder.BusinessLayer.CLS_RibbonConfiguration
        Dim mRibbonCfgInfo As CLS_RibbonConfigurationInfo
        Dim mIdPadre As Integer
        Dim mIdHijo As Integer
        ' The ribbon table is read before the Try, so a failure in this call escapes without the
        ' labelled message.
        Dim mTable As DataTable = mBalRibbonConf.GetSimpleTable()
        Dim rows() As Data.DataRow

        Try

            ' DataTable.Select filter; an empty result means no SINF ribbon exists yet.
            rows = mTable.Select("Description = 'SINF' or ProgramCode = 'SINF'")
            If rows.Length <= 0 Then

                mRibbonCfgInfo = New CLS_RibbonConfigurationInfo
                With mRibbonCfgInfo
                    .Descripcion = m_AssemblyName
                    .ParentId = 0
                    .Order = 0
                    .ItemType = eRibbonItemType.Support_1100
                    .ProgramCode = m_AssemblyName
                End With
                ' InsertParent returns the id used as ParentId of the next level; the group below
                ' is inserted with the same call but type MenuItem_1103.
                mIdPadre = mBalRibbonConf.InsertParent(mRibbonCfgInfo)


                mRibbonCfgInfo = New CLS_RibbonConfigurationInfo
                With mRibbonCfgInfo
                    .Descripcion = m_AssemblyName
                    .ParentId = mIdPadre
                    .Order = 0
                    .ItemType = eRibbonItemType.MenuItem_1103
                    .ProgramCode = m_AssemblyName
                End With
                mIdHijo = mBalRibbonConf.InsertParent(mRibbonCfgInfo)

                ' These texts must equal Opcion values in the menu-option table; for example
                ' "Catálogo de Cuentas" matches the ARBOL option created by Verify_SINFMenu.
                Dim mRibbonOptions As New List(Of String)
                mRibbonOptions.Add("Contabilizar Pólizas Ingresos")
                mRibbonOptions.Add("Captura de Pólizas")
                mRibbonOptions.Add("Catálogo de Cuentas")
                mRibbonOptions.Add("Departamentos Contables")

                Dim r As DataRow
                Dim OptionMenuAux As String
                ' Menu-option table searched by both loops; column 0 is read as the option id and
                ' column 1 as its name.
                Dim dtAux As DataTable = mBalRibbonConf.GetOptionMenu
                For Each OptionMenuAux In mRibbonOptions
                    mRibbonCfgInfo = New CLS_RibbonConfigurationInfo
                    ' Select returns an array and GetValue(0) throws IndexOutOfRangeException when
                    ' no option has this text, which the catch rewraps and rethrows. A single
                    ' quote inside an option text would also break this filter expression.
                    r = dtAux.Select(String.Format("Opcion = '{0}'", OptionMenuAux)).GetValue(0)
                    With mRibbonCfgInfo
                        Dim idMenu As Integer = CInt(r(0))
                        Dim nombreMenu As String = CStr(r(1))
                        .Descripcion = nombreMenu
                        .ItemType = eRibbonItemType.MenuOption_1102
                        .MenuOptionId = idMenu
                        .Order = 0
                        .ParentId = mIdHijo
                        .ProgramCode = m_AssemblyName
                    End With
                    mBalRibbonConf.InsertChild(mRibbonCfgInfo)

                Next

                mRibbonCfgInfo = New CLS_RibbonConfigurationInfo
                With mRibbonCfgInfo
                    .Descripcion = "Reportes"
                    .ParentId = mIdPadre
                    .Order = 0
                    .ItemType = eRibbonItemType.MenuItem_1103
                    .ProgramCode = m_AssemblyName
                End With
                ' mIdHijo is reassigned so the report options hang from the new Reportes group
                ' rather than the first group.
                mIdHijo = mBalRibbonConf.InsertParent(mRibbonCfgInfo)

                Dim mRibbonReports As New List(Of String)
                mRibbonReports.Add("Balanza de Comprobación")
                mRibbonReports.Add("Auxiliar Mensual")
                mRibbonReports.Add("Auxiliar Anual")
                mRibbonReports.Add("Auxiliar Mensual X Depto")
                mRibbonReports.Add("Auxiliar Anual X Depto")
                mRibbonReports.Add("Pólizas x Fecha")
                mRibbonReports.Add("Pólizas x Fecha Resumida")
                mRibbonReports.Add("Pólizas Resumida x Depto")

                For Each OptionMenuAux In mRibbonReports
                    mRibbonCfgInfo = New CLS_RibbonConfigurationInfo
                    r = dtAux.Select(String.Format("Opcion = '{0}'", OptionMenuAux)).GetValue(0)
                    With mRibbonCfgInfo
                        Dim idMenu As Integer = CInt(r(0))
                        Dim nombreMenu As String = CStr(r(1))
                        .Descripcion = nombreMenu
                        .ItemType = eRibbonItemType.MenuOption_1102
                        .MenuOptionId = idMenu
                        .Order = 0
                        .ParentId = mIdHijo
                        .ProgramCode = m_AssemblyName
                    End With
                    mBalRibbonConf.InsertChild(mRibbonCfgInfo)

                Next

                ' The CxC and CxP ribbons are verified only when the SINF ribbon was just created.
                Dim mBalChkCxC As New CLS_ChkCxCBAL()
                mBalChkCxC.VerifyCxCRibbon()

                Dim mBalChkCxP As New CLS_ChkCxP_BAL
                mBalChkCxP.VerifyCxPRibbon()
            End If

        Catch ex As Exception
            Dim mMsg As String = String.Format("CLS_ChkCxPBAL.VerifyCxPRibbon: {0}", ex.Message)
            Console.WriteLine(mMsg)
            Throw (New Exception(mMsg))
        End Try

    End Sub

    ''' <summary>
    ''' Seeds default rows for the core SINF catalogs; it runs early in
    ''' ExecuteAssemblyBookStructure, right after AddNewFields.
    ''' </summary>
    Private Sub InsertaRegistrosDefault()

        Try
            Dim mBalTipoMovimientos As New CLS_TipoMovimientosBAL()
            mBalTipoMovimientos.InsertaRegistrosDefault()

            Dim mBalClaveBusqueda As New InternalBooks.CLS_ClaveBusquedaBAL()
            mBalClaveBusqueda.InsertaRegistrosDefault()

            Dim mBalDepartamento As New DefaultBooks.CLS_DepartamentoBAL()
            mBalDepartamento.InsertaRegistrosDefault()

            ' Months are seeded through CLS__MesesBAL, a different class from the
            ' InternalBooks.CLS_MesesBAL used in GetDefaultBookStruct.
            Dim mBalMeses As New CLS__MesesBAL()
            mBalMeses.InsertaRegistrosDefault()

            Dim mBalAnios As New InternalBooks.CLS_AniosBAL()
            mBalAnios.InsertaRegistrosDefault()

            Dim mBalTiposCuenta As New InternalBooks.CLS_TiposDeCuentaBAL()
            mBalTiposCuenta.InsertaRegistrosDefault()

            Dim mBalConfigImportaPoliza As New CLS_ConfigImportaPolizaBAL()
            ' The import configuration is keyed by ClavePolizaSINF, the same key used for the
            ' policy capture configuration.
            mBalConfigImportaPoliza.InsertaRegistrosDefault(ClavePolizaSINF)

            Dim mBalBank As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_BankBAL()
            mBalBank.InsertaRegistrosDefault()

            Dim mBalCxP As New CLS_DiasCreditoBAL()
            mBalCxP.InsertaRegistrosDefault()

            Dim mBalTipoTransferencia As New CLS_TipoTransferenciaBAL()
            mBalTipoTransferencia.InsertaRegistrosDefault()

        Catch ex As Exception
            Dim mMsg As String = String.Format("CLS_ChkSINFbal.InsertaRegistrosDefault: {0}", ex.Message)
            Console.WriteLine(mMsg)
            Throw (New Exception(mMsg))
        End Try

    End Sub

    ''' <summary>
    ''' Adds two sets of columns when missing, checking information_schema.columns first so repeat
    ''' runs leave the schema as it is. Both checks and both changes run on SystemConnectionString.
    ''' </summary>
    Private Sub AddNewFields()

        Try

            Dim mSql As New StringBuilder()
            Dim tableProcedures As String = "ProceduresDb"
            ' The physical table name is obtained from GetHeaderTableName for the "ProceduresDb"
            ' code.
            Dim mTable As String = eBOOK.DataLayer.Functions.GetHeaderTableName(tableProcedures, SystemConnectionString)
            mSql.AppendFormat("SELECT * FROM information_schema.columns WHERE table_name='{0}' and column_name='{1}'  ", mTable, "InteractiveMode")
            ' The scalar result is Nothing when no column row matches, meaning the column is
            ' absent. Only InteractiveMode is checked; ConfirmationMessage is added together with
            ' it in the same ALTER.
            Dim Obj As Object = SqlHelper.ExecuteScalar(mSql.ToString(), SystemConnectionString)
            If Obj Is Nothing Then
                ' The ALTER text is appended to the same builder, so the batch sent holds the
                ' SELECT followed by the ALTER, which adds InteractiveMode as int and
                ' ConfirmationMessage as nvarchar(500).
                mSql.AppendFormat("ALTER TABLE {0} ADD {1} int, {2} nvarchar(500) ", mTable, "InteractiveMode", "ConfirmationMessage")
                SqlHelper.ExecuteNonQuery(mSql.ToString(), SystemConnectionString)
            End If

            ' A fresh builder for eConfigGral keeps the first table's statements out of the second
            ' batch.
            mSql = New StringBuilder()
            tableProcedures = "eConfigGral"
            mTable = eBOOK.DataLayer.Functions.GetHeaderTableName(tableProcedures, SystemConnectionString)
            mSql.AppendFormat("SELECT * FROM information_schema.columns WHERE table_name = '{0}' and column_name= '{1}'", mTable, "BlockAutomaticPolicies")
            Obj = SqlHelper.ExecuteScalar(mSql.ToString(), SystemConnectionString)
            If Obj Is Nothing Then
                ' BlockAutomaticPolicies is added as a nullable bit column.
                mSql.AppendFormat("ALTER TABLE {0} ADD {1} bit ", mTable, "BlockAutomaticPolicies")
                SqlHelper.ExecuteNonQuery(mSql.ToString(), SystemConnectionString)
            End If


        Catch ex As Exception
            Throw New Exception(String.Format("AddNewFields: {0}", ex.Message))
        End Try

    End Sub

    ''' <summary>
    ''' Patches menu rows that earlier runs may have left with outdated values. Each UPDATE matches
    ''' only the old value in its WHERE clause, so rerunning changes nothing once the rows are
    ''' fixed. The batch runs on EstuderConnectionString, not the SystemConnectionString used by
    ''' AddNewFields.
    ''' </summary>
    Private Sub RepairMenu()

        Try
            Dim mSb As New StringBuilder()
            Dim obalReport As New eBook.BusinessLayer.CLS_ReportBAL()
            ' Ids of three aging reports, looked up by code.
            Dim Reporte_ID_Det As Integer = obalReport.GetReport("cxcAntiguedadDeSaldosDetalladoSinFactCeros").Id
            Dim Reporte_ID_Res As Integer = obalReport.GetReport("cxcAntiguedadDeSaldosResumido").Id
            Dim Reporte_ID_Hist As Integer = obalReport.GetReport("cxcAntiguedadDeSaldosDetallado").Id

            ' The report links are written only when all three ids are positive; And evaluates
            ' every operand.
            If Reporte_ID_Det > 0 And Reporte_ID_Hist > 0 And Reporte_ID_Res > 0 Then
                ' Each statement fills DESCLG01 only for TIPO01=3 rows with the given description
                ' whose DESCLG01 is still 0. For example, with Reporte_ID_Res = 42 the first
                ' statement sets DESCLG01 = 42 on the "Antiguedad de Saldos Resumido" row.
                mSb.AppendLine(String.Format("UPDATE dbDBFILE01 SET DESCLG01={0} WHERE TIPO01=3 AND DESCCT01='Antiguedad de Saldos Resumido' AND DESCLG01=0", Reporte_ID_Res))
                mSb.AppendLine(String.Format("UPDATE dbDBFILE01 SET DESCLG01={0} WHERE TIPO01=3 AND DESCCT01='Antiguedad de Saldos Detallado' AND DESCLG01=0", Reporte_ID_Det))
                mSb.AppendLine(String.Format("UPDATE dbDBFILE01 SET DESCLG01={0} WHERE TIPO01=3 AND DESCCT01='Antiguedad de Saldos Historial' AND DESCLG01=0", Reporte_ID_Hist))
            End If


            ' Joins the option table to its parent through idpadre01 and limits the change to SINF
            ' rows with TIPO01=1, parameter "&USR &PASS CONFIG" and OPCION00 'Configuración
            ' General', turning the parameter into the "CG" form Verify_SINFMenu now creates.
            mSb.AppendLine("UPDATE dbDBFILE01 set PARAM01='&USR &PASS CG'")
            mSb.AppendLine("FROM dbDBFILE01 as f inner join dbNIVMEN00 as m on f.idpadre01=m.id")
            mSb.AppendLine("WHERE PROGRAMCODE00='SINF' AND ProgramCode ='SINF'")
            mSb.AppendLine("AND TIPO01=1 AND PARAM01 = '&USR &PASS CONFIG' AND OPCION00='Configuración General'")

            ' The two statements filter on different OPCION00 values, so the CONFIG value written
            ' here for 'Config. General BackOffice' rows is not turned into CG by the previous
            ' statement.
            mSb.AppendLine("UPDATE dbDBFILE01 set PARAM01='&USR &PASS CONFIG'")
            mSb.AppendLine("FROM dbDBFILE01 as f inner join dbNIVMEN00 as m on f.idpadre01=m.id")
            mSb.AppendLine("WHERE PROGRAMCODE00='SINF' AND ProgramCode ='SINF'")
            mSb.AppendLine("AND TIPO01=1 AND PARAM01 = '&USR &PASS CONFIGGUARDATA' AND OPCION00='Config. General BackOffice'")

            ' Both repairs, plus the report links when present, go to the database in one batch.
            SqlHelper.ExecuteNonQuery(mSb.ToString(), EstuderConnectionString)

        Catch ex As Exception
            Throw New Exception(String.Format("RepairMenu: {0}", ex.Message))
        End Try

    End Sub

    ''' <summary>
    ''' Builds the "Estados Financieros" menu only when no root item with that option name exists;
    ''' its entries launch AldeviaNL.EXE, SINF.EXE and PrismaDashBoards.EXE. The program code of
    ''' every item created here is the module name, not "SINF".
    ''' </summary>
    Private Sub Verify_EFMenu()

        Dim ModuleEF As String = "Estados Financieros"

        Dim mMenuInfo As CLS_MenuInfo
        Dim mBalMenu As CLS_MENU
        Dim lMenuList As List(Of CLS_MenuInfo)

        Try

            mMenuInfo = New CLS_MenuInfo()
            mMenuInfo.OptionName = ModuleEF
            mMenuInfo.ParentId = 0
            mBalMenu = New CLS_MENU()
            lMenuList = mBalMenu.FindBy(mMenuInfo)

            ' Nothing or an empty list both trigger creation; otherwise the existing menu is left
            ' as it is.
            If lMenuList Is Nothing OrElse lMenuList.Count = 0 Then

                ' Root item under parent 0 with program code "Estados Financieros".
                Dim mID_bkoff As Int32 = mBalMenu.CreateMenuItem(0, ModuleEF, "", ModuleEF)
                Dim mTablas As New eBOOK.BusinessLayer.CLS_Book

                Dim mID_bkConfiguracion As Int32 = mBalMenu.CreateMenuItem(mID_bkoff, "Cierre Mensual", "", ModuleEF)

                ' Cierre Mensual holds the import, recalculation and Excel options plus a
                ' Utilerías sub-item.
                Dim mId_Carga_Saldos_Poliza As Int32 = mBalMenu.CreateMenuOption(mID_bkConfiguracion, "Importa Info. Contpaq - Minetra", "", "EXE", "AldeviaNL.EXE", "&USR &PASS CONTPAQ", Nothing, "", ModuleEF)
                Dim mId_Carga_Saldos_ImportaEFSINF As Int32 = mBalMenu.CreateMenuOption(mID_bkConfiguracion, "Importa Info. BackOffice - EF", "", "EXE", "SINF.EXE", "&USR &PASS EF_CIERRE", Nothing, "", ModuleEF)
                Dim mId_Carga_Saldos_IMportaSINFDOS As Int32 = mBalMenu.CreateMenuOption(mID_bkConfiguracion, "Importa Info. SINF [DOS] - Minetra", "", "EXE", "SINF.EXE", "&USR &PASS X", Nothing, "", ModuleEF)
                Dim mId_Recontruye_Balanza As Int32 = mBalMenu.CreateMenuOption(mID_bkConfiguracion, "Recalcula Mes Balanza", "", "EXE", "SINF.EXE", "&USR &PASS EF_X", Nothing, "", ModuleEF)
                Dim mId_Recontruye_Excel As Int32 = mBalMenu.CreateMenuOption(mID_bkConfiguracion, "Genera Archivos Excel", "", "EXE", "PrismaDashBoards.EXE", "&USR &PASS AE", Nothing, "", ModuleEF)

                Dim mID_bkAjustes As Int32 = mBalMenu.CreateMenuItem(mID_bkConfiguracion, "Utilerías", "", ModuleEF)
                Dim mRecontruye_catalogo_mestro As Int32 = mBalMenu.CreateMenuOption(mID_bkAjustes, "Recontruye Catálogo Maestro EF", "BackOffice-Minetra", "EXE", "SINF.EXE", "&USR &PASS EF_CATMAESTR", Nothing, "", ModuleEF)
                Dim mRecontruye_catalogo_mestro_External = mBalMenu.CreateMenuOption(mID_bkAjustes, "Recontruye Catálogo Maestro", "Interfasado Contpaq", "EXE", "PrismaDashBoards.EXE", "&USR &PASS AF", Nothing, "", ModuleEF)


                'consulta 
                Dim mID_Consulta As Int32 = mBalMenu.CreateMenuItem(mID_bkoff, "Estados Financieros", "", ModuleEF)
                Dim mID_EdoResultados As Int32 = mBalMenu.CreateMenuOption(mID_Consulta, "Estado de Resultados", "", "EXE", "SINF.EXE", "&USR &PASS EF_X", Nothing, "", ModuleEF)
                Dim mID_balance As Int32 = mBalMenu.CreateMenuOption(mID_Consulta, "Balance General", "", "EXE", "SINF.EXE", "&USR &PASS EF_X", Nothing, "", ModuleEF)
                Dim mID_Todos_out As Int32 = mBalMenu.CreateMenuOption(mID_Consulta, "<Todos EF y Anexos>", "", "EXE", "SINF.EXE", "&USR &PASS EF_X", Nothing, "", ModuleEF)
            End If

        Catch ex As Exception
            Dim mMsg As String = String.Format("CLS_ChkSINFbal.Verify_EFMenu: {0}", ex.Message)
            Console.WriteLine(mMsg)
            Throw (New Exception(mMsg))
        End Try

    End Sub

    ''' <summary>
    ''' Seeds the financial-statement catalogs; the years catalog is seeded again here after
    ''' InsertaRegistrosDefault already seeded it.
    ''' </summary>
    Private Sub InsertaRegistrosDefault_EF()

        Try
            Dim mBalAnios As New InternalBooks.CLS_AniosBAL()
            mBalAnios.InsertaRegistrosDefault()

            Dim mBalEmpresaEF As New CLS_EmpresasBAL()
            mBalEmpresaEF.InsertaRegistrosDefault()

            Dim mBalTiposDeDatos As New CLS_TipoDeDatosBAL()
            mBalTiposDeDatos.InsertaRegistrosDefault()

            Dim mBalFormulasTempo As New CLS_FormulasTempoBAL()
            mBalFormulasTempo.InsertaRegistrosDefault()

            Dim mBalBackOffice_Config As New CLS_BackOffice_ConfigBAL()
            mBalBackOffice_Config.InsertaRegistrosDefault()

        Catch ex As Exception
            Dim mMsg As String = String.Format("CLS_ChkSINFbal.InsertaRegistrosDefault_EF: {0}", ex.Message)
            Console.WriteLine(mMsg)
            Throw (New Exception(mMsg))
        End Try

    End Sub


    ''' <summary>
    ''' Verifies nine PHR book structures for company code "E001": types "R", "P" and "H" for each
    ''' of three years. For example, if Now.Year is Y the years are Y, then Y+1, then Y-1. All nine
    ''' share the template of the "SubirDatosPHR" book.
    ''' </summary>
    Private Sub Create_sinfEF_BooksPHR()
        Try
            Dim mBalDatosPHR As New CLS_BookDatosPHRbal()
            Dim mBalBook As New eBOOK.BusinessLayer.CLS_Book()
            Dim mBookStruct As New eBook.BusinessLayer.CLS_BookStructure()

            Dim mBookCode As String = "SubirDatosPHR"
            ' If GetBook returns Nothing, reading TemplateId throws and the catch rethrows with
            ' its label.
            Dim mBookInfo As eBook.EntityObjects.CLS_BookInfo = New CoreFoundation.eBOOK.BusinessLayer.CLS_Book().GetBook(mBookCode)
            Dim mTemplateID As Integer = mBookInfo.TemplateId

            ' Each structure is built and passed straight to VerifyBookStruct; the structure
            ' created at the top is replaced by the first result.
            mBookStruct = mBalDatosPHR.GetBookStructure(m_AssemblyName, mTemplateID, "R", "E001", Now.Year)
            mBalBook.VerifyBookStruct(mBookStruct)

            mBookStruct = mBalDatosPHR.GetBookStructure(m_AssemblyName, mTemplateID, "P", "E001", Now.Year)
            mBalBook.VerifyBookStruct(mBookStruct)

            mBookStruct = mBalDatosPHR.GetBookStructure(m_AssemblyName, mTemplateID, "H", "E001", Now.Year)
            mBalBook.VerifyBookStruct(mBookStruct)

            mBookStruct = mBalDatosPHR.GetBookStructure(m_AssemblyName, mTemplateID, "R", "E001", Now.Year + 1)
            mBalBook.VerifyBookStruct(mBookStruct)

            mBookStruct = mBalDatosPHR.GetBookStructure(m_AssemblyName, mTemplateID, "P", "E001", Now.Year + 1)
            mBalBook.VerifyBookStruct(mBookStruct)

            mBookStruct = mBalDatosPHR.GetBookStructure(m_AssemblyName, mTemplateID, "H", "E001", Now.Year + 1)
            mBalBook.VerifyBookStruct(mBookStruct)

            mBookStruct = mBalDatosPHR.GetBookStructure(m_AssemblyName, mTemplateID, "R", "E001", Now.Year - 1)
            mBalBook.VerifyBookStruct(mBookStruct)

            mBookStruct = mBalDatosPHR.GetBookStructure(m_AssemblyName, mTemplateID, "P", "E001", Now.Year - 1)
            mBalBook.VerifyBookStruct(mBookStruct)

            mBookStruct = mBalDatosPHR.GetBookStructure(m_AssemblyName, mTemplateID, "H", "E001", Now.Year - 1)
            mBalBook.VerifyBookStruct(mBookStruct)

        Catch ex As Exception
            Dim mMsg As String = String.Format("CLS_ChkSINFbal.CrearTripletaBooksPHR: {0}", ex.Message)
            System.Console.WriteLine(mMsg)
            Throw (New Exception(mMsg))
        End Try
    End Sub

    ''' <summary>
    ''' Saves the ProceduresDb record with code "eCuentaFlujoCode". The stored record is reused when
    ''' its Id is positive, otherwise a new one is started; the code, name and SQL text are then
    ''' overwritten and the record saved.
    ''' </summary>
    Private Sub CreateCuentaFlujoProcedure()

        Dim balProcedure As New InternalBooks.CLS_ProceduresDbBAL()
        Dim ProcedureInfo As CLS_ProceduresDbInfo = balProcedure.GetEntityObjects("eCuentaFlujoCode")
        If ProcedureInfo Is Nothing OrElse Not (ProcedureInfo.Id > 0) Then
            ProcedureInfo = New CLS_ProceduresDbInfo()
        End If
        With ProcedureInfo
            .Code = "eCuentaFlujoCode"
            .Name = "eCuentaFlujo"
            .StoredProcedure = GetStoreProcedure()
        End With
        balProcedure.Save(ProcedureInfo)

    End Sub

    ''' <summary>
    ''' Returns T-SQL batch text that fills the level columns of ecuentaflujo; with no As clause the
    ''' return type is Object. For each row, in ascending level order, it writes the row's own
    ''' description and key into its level's columns. It then copies levels 1 to N-1 from the
    ''' nearest preceding row of a lower level, so children inherit parent columns completed in
    ''' earlier iterations.
    ''' </summary>
    Private Function GetStoreProcedure()
        Dim mSb As New StringBuilder()
        With mSb
            .AppendLine("DECLARE")
            .AppendLine("@Num_Doc Int,")
            .AppendLine("@NivelSum Int,")
            .AppendLine("@Descripcion Nvarchar(255),")
            .AppendLine("@CveCtaContable Int")

            .AppendLine("")
            ' Cursor over rows with num_doc > 0, ordered by NivelSum then CveCtaContable, so every
            ' level-1 row is processed before any level-2 row, and so on.
            .AppendLine("DECLARE FillCtaInfo CURSOR FOR")

            .AppendLine("")
            .AppendLine("SELECT  Num_Doc, NivelSum, Descripcion, CveCtaContable")
            .AppendLine("FROM ecuentaflujo")
            .AppendLine("where num_doc > 0")
            .AppendLine("ORDER BY NivelSum, CveCtaContable")

            .AppendLine("")
            .AppendLine("OPEN FillCtaInfo")
            ' The first FETCH and the WHILE share one line; the loop body ends with a second FETCH
            ' before its END.
            .AppendLine("FETCH FillCtaInfo INTO  @Num_Doc, @NivelSum, @Descripcion, @CveCtaContable  WHILE (@@FETCH_STATUS = 0 ) BEGIN")

            .AppendLine("")
            .AppendLine("--- PARTE 1")
            ' Part 1 builds the column names from the level number because the target column
            ' varies; for example NivelSum 3 gives TextoNivel3 and Nivel3.
            .AppendLine("Declare @TextoNivel nvarchar(100); set @TextoNivel = 'TextoNivel'+ convert(nvarchar(50),@NivelSum);")
            .AppendLine("Declare @NivelCuenta nvarchar(50); set @NivelCuenta = 'Nivel'+ convert(nvarchar(50),@NivelSum);")
            .AppendLine("Declare @Sql nvarchar(max);")
            ' REPLACE doubles each single quote so a description containing an apostrophe stays
            ' inside its literal. Example: Num_Doc 7, NivelSum 3, Descripcion 'Caja',
            ' CveCtaContable 1101 produce UPDATE ECUENTAFLUJO SET TextoNivel3 = 'Caja', Nivel3 =
            ' '1101' where num_doc = 7.
            .AppendLine("set @Sql = N'UPDATE ECUENTAFLUJO SET ' + @TextoNivel + N' = ''' + REPLACE(@Descripcion, N'''', N'''''') + N''', ' + @NivelCuenta +")
            .AppendLine("N' = ''' + convert(nvarchar(50),@CveCtaContable) + N''' where num_doc =  ' + convert(nvarchar(50), @Num_Doc);")
            .AppendLine("exec(@Sql)")

            .AppendLine("---PARTE 2")
            ' The parent is the row with the highest key below the current key among rows of a
            ' lower level; this query has no num_doc filter, so rows with num_doc <= 0 can be
            ' chosen. Example: for key 110101 at level 3, with rows 11 at level 1 and 1101 at
            ' level 2, the row 1101 is chosen.
            .AppendLine("SELECT TOP 1 * INTO #TMP FROM ECUENTAFLUJO WHERE CVECTACONTABLE < @CveCtaContable AND NIVELSUM < @NivelSum ORDER BY CVECTACONTABLE DESC;") ' solo obtiene el Renglon anterior


            .AppendLine("")
            .AppendLine("DECLARE @TXNIVEL1 NVARCHAR(100); DECLARE @TXNIVEL2 NVARCHAR(100); DECLARE @TXNIVEL3 NVARCHAR(100);")
            .AppendLine("DECLARE @TXNIVEL4 NVARCHAR(100); DECLARE @TXNIVEL5 NVARCHAR(100); DECLARE @TXNIVEL6 NVARCHAR(100);")
            .AppendLine("DECLARE @TXNIVEL7 NVARCHAR(100); DECLARE @TXNIVEL8 NVARCHAR(100);")
            .AppendLine("")
            .AppendLine("DECLARE @NIVCTA1 NVARCHAR(50); DECLARE @NIVCTA2 NVARCHAR(50); DECLARE @NIVCTA3 NVARCHAR(50);")
            .AppendLine("DECLARE @NIVCTA4 NVARCHAR(50); DECLARE @NIVCTA5 NVARCHAR(50); DECLARE @NIVCTA6 NVARCHAR(50);")
            .AppendLine("DECLARE @NIVCTA7 NVARCHAR(50); DECLARE @NIVCTA8 NVARCHAR(50);")
            ' All sixteen variables are reset on each iteration so values read for the previous
            ' row cannot carry over.
            .AppendLine("SELECT @TXNIVEL1 = NULL, @TXNIVEL2 = NULL, @TXNIVEL3 = NULL, @TXNIVEL4 = NULL, @TXNIVEL5 = NULL, @TXNIVEL6 = NULL, @TXNIVEL7 = NULL, @TXNIVEL8 = NULL, @NIVCTA1 = NULL, @NIVCTA2 = NULL, @NIVCTA3 = NULL, @NIVCTA4 = NULL, @NIVCTA5 = NULL, @NIVCTA6 = NULL, @NIVCTA7 = NULL, @NIVCTA8 = NULL;")

            ' Level 2 copies level 1, level 3 copies levels 1–2, and so on up to level 8 copying
            ' levels 1–7; level-1 rows get only Part 1. If #TMP is empty or a needed column is
            ' NULL, the concatenation yields NULL under the default CONCAT_NULL_YIELDS_NULL
            ' setting and EXEC runs nothing, so that row's upper levels stay unchanged.
            .AppendLine("IF (@NivelSum = 2) BEGIN")
            .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP; SELECT  @NIVCTA1 = NIVEL1 FROM #TMP;")
            .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + REPLACE(@TXNIVEL1, N'''', N'''''') + N'''' + ', NIVEL1 = ''' + REPLACE(@NIVCTA1, N'''', N'''''') + N'''' + ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
            .AppendLine("exec (@Sql)")
            .AppendLine("END")

            ' Same pattern as level 2 with one more level: text and key of levels 1 and 2 are read
            ' from #TMP and written in a single UPDATE.
            .AppendLine("IF (@NivelSum = 3) BEGIN")
            .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP; SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;")
            .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; ")
            .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + REPLACE(@TXNIVEL1, N'''', N'''''') + N'''' + ', TEXTONIVEL2 = ''' + REPLACE(@TXNIVEL2, N'''', N'''''') + N''''+ ', NIVEL1 = ''' + REPLACE(@NIVCTA1, N'''', N'''''') + N''''")
            .AppendLine("+ ', NIVEL2 = ''' + REPLACE(@NIVCTA2, N'''', N'''''') + N'''' + ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
            .AppendLine("exec (@Sql)")
            .AppendLine("END")

            .AppendLine("IF (@NivelSum = 4) BEGIN")
            .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP; SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP; SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;")
            .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT @NIVCTA2 = NIVEL2 FROM #TMP; SELECT @NIVCTA3 = NIVEL3 FROM #TMP;")
            .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + REPLACE(@TXNIVEL1, N'''', N'''''') + N'''' + ', TEXTONIVEL2 = ''' + REPLACE(@TXNIVEL2, N'''', N'''''') + N'''' + ', TEXTONIVEL3 = ''' + REPLACE(@TXNIVEL3, N'''', N'''''') + N''''")
            .AppendLine("+ ', NIVEL1 = ''' + REPLACE(@NIVCTA1, N'''', N'''''') + N'''' + ', NIVEL2 = ''' + REPLACE(@NIVCTA2, N'''', N'''''') + N'''' + ', NIVEL3 = ''' + REPLACE(@NIVCTA3, N'''', N'''''') + N''''")
            .AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
            .AppendLine("exec (@Sql)")
            .AppendLine("END")

            .AppendLine("IF (@NivelSum = 5) BEGIN")
            .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP;SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;SELECT  @TXNIVEL4 = TEXTONIVEL4 FROM #TMP;")
            .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT @NIVCTA2 = NIVEL2 FROM #TMP; SELECT @NIVCTA3 = NIVEL3 FROM #TMP; SELECT @NIVCTA4 = NIVEL4 FROM #TMP;  ")
            .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + REPLACE(@TXNIVEL1, N'''', N'''''') + N'''' + ', TEXTONIVEL2 = ''' + REPLACE(@TXNIVEL2, N'''', N'''''') + N'''' + ', TEXTONIVEL3 = ''' + REPLACE(@TXNIVEL3, N'''', N'''''') + N''''")
            .AppendLine("+ ', TEXTONIVEL4 = ''' + REPLACE(@TXNIVEL4, N'''', N'''''') + N''''")
            .AppendLine("+ ', NIVEL1 = ''' + REPLACE(@NIVCTA1, N'''', N'''''') + N'''' + ', NIVEL2 = ''' + REPLACE(@NIVCTA2, N'''', N'''''') + N'''' + ', NIVEL3 = ''' + REPLACE(@NIVCTA3, N'''', N'''''') + N'''' + ', NIVEL4 = ''' + REPLACE(@NIVCTA4, N'''', N'''''') + N''''")
            .AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
            .AppendLine("exec (@Sql)")
            .AppendLine("END")

            .AppendLine("IF (@NivelSum = 6) BEGIN")
            .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP;SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;SELECT  @TXNIVEL4 = TEXTONIVEL4 FROM #TMP;")
            .AppendLine("SELECT  @TXNIVEL5 = TEXTONIVEL5 FROM #TMP;")
            .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; SELECT  @NIVCTA3 = NIVEL3 FROM #TMP; SELECT  @NIVCTA4 = NIVEL4 FROM #TMP; ")
            .AppendLine("SELECT  @NIVCTA5 = NIVEL5 FROM #TMP; ")
            .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + REPLACE(@TXNIVEL1, N'''', N'''''') + N'''' + ', TEXTONIVEL2 = ''' + REPLACE(@TXNIVEL2, N'''', N'''''') + N'''' + ', TEXTONIVEL3 = ''' + REPLACE(@TXNIVEL3, N'''', N'''''') + N''''")
            .AppendLine("+ ', TEXTONIVEL4 = ''' + REPLACE(@TXNIVEL4, N'''', N'''''') + N'''' + ', TEXTONIVEL5 = ''' + REPLACE(@TXNIVEL5, N'''', N'''''') + N''''")
            .AppendLine("+ ', NIVEL1 = ''' + REPLACE(@NIVCTA1, N'''', N'''''') + N'''' + ', NIVEL2 = ''' + REPLACE(@NIVCTA2, N'''', N'''''') + N''''+ ', NIVEL3 = ''' + REPLACE(@NIVCTA3, N'''', N'''''') + N''''+ ', NIVEL4 = ''' + REPLACE(@NIVCTA4, N'''', N'''''') + N'''' + ', NIVEL5 = ''' + REPLACE(@NIVCTA5, N'''', N'''''') + N''''")
            .AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
            .AppendLine("exec (@Sql)")
            .AppendLine("END")

            .AppendLine("IF (@NivelSum = 7) BEGIN")
            .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP;SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;SELECT  @TXNIVEL4 = TEXTONIVEL4 FROM #TMP;")
            .AppendLine("SELECT  @TXNIVEL5 = TEXTONIVEL5 FROM #TMP;SELECT  @TXNIVEL6 = TEXTONIVEL6 FROM #TMP;")
            .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; SELECT  @NIVCTA3 = NIVEL3 FROM #TMP; SELECT  @NIVCTA4 = NIVEL4 FROM #TMP; ")
            .AppendLine("SELECT  @NIVCTA5 = NIVEL5 FROM #TMP; SELECT  @NIVCTA6 = NIVEL6 FROM #TMP; ")
            .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET'+ ' TEXTONIVEL1 = ''' + REPLACE(@TXNIVEL1, N'''', N'''''') + N''''+ ', TEXTONIVEL2 = ''' + REPLACE(@TXNIVEL2, N'''', N'''''') + N''''+ ', TEXTONIVEL3 = ''' + REPLACE(@TXNIVEL3, N'''', N'''''') + N''''")
            .AppendLine("+ ', TEXTONIVEL4 = ''' + REPLACE(@TXNIVEL4, N'''', N'''''') + N''''+ ', TEXTONIVEL5 = ''' + REPLACE(@TXNIVEL5, N'''', N'''''') + N''''+ ', TEXTONIVEL6 = ''' + REPLACE(@TXNIVEL6, N'''', N'''''') + N''''")
            .AppendLine("+ ', NIVEL1 = ''' + REPLACE(@NIVCTA1, N'''', N'''''') + N''''+ ', NIVEL2 = ''' + REPLACE(@NIVCTA2, N'''', N'''''') + N''''+ ', NIVEL3 = ''' + REPLACE(@NIVCTA3, N'''', N'''''') + N''''+ ', NIVEL4 = ''' + REPLACE(@NIVCTA4, N'''', N'''''') + N''''")
            .AppendLine("+ ', NIVEL5 = ''' + REPLACE(@NIVCTA5, N'''', N'''''') + N''''+ ', NIVEL6 = ''' + REPLACE(@NIVCTA6, N'''', N'''''') + N''''")
            .AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
            .AppendLine("exec (@Sql)")
            .AppendLine("END")

            ' Level 8 is the highest level handled; a row with a larger NivelSum matches none of
            ' these blocks and gets only Part 1.
            .AppendLine("IF (@NivelSum = 8) BEGIN")
            .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP;SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;SELECT  @TXNIVEL4 = TEXTONIVEL4 FROM #TMP;")
            .AppendLine("SELECT  @TXNIVEL5 = TEXTONIVEL5 FROM #TMP;SELECT  @TXNIVEL6 = TEXTONIVEL6 FROM #TMP;SELECT  @TXNIVEL7 = TEXTONIVEL7 FROM #TMP;")
            .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; SELECT  @NIVCTA3 = NIVEL3 FROM #TMP; SELECT  @NIVCTA4 = NIVEL4 FROM #TMP; ")
            .AppendLine("SELECT  @NIVCTA5 = NIVEL5 FROM #TMP; SELECT  @NIVCTA6 = NIVEL6 FROM #TMP; SELECT  @NIVCTA7 = NIVEL7 FROM #TMP; ")
            .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET'+ ' TEXTONIVEL1 = ''' + REPLACE(@TXNIVEL1, N'''', N'''''') + N''''+ ', TEXTONIVEL2 = ''' + REPLACE(@TXNIVEL2, N'''', N'''''') + N''''+ ', TEXTONIVEL3 = ''' + REPLACE(@TXNIVEL3, N'''', N'''''') + N''''")
            .AppendLine("+ ', TEXTONIVEL4 = ''' + REPLACE(@TXNIVEL4, N'''', N'''''') + N''''+ ', TEXTONIVEL5 = ''' + REPLACE(@TXNIVEL5, N'''', N'''''') + N''''+ ', TEXTONIVEL6 = ''' + REPLACE(@TXNIVEL6, N'''', N'''''') + N''''")
            .AppendLine("+ ', TEXTONIVEL7 = ''' + REPLACE(@TXNIVEL7, N'''', N'''''') + N''''")
            .AppendLine("+ ', NIVEL1 = ''' + REPLACE(@NIVCTA1, N'''', N'''''') + N'''' + ', NIVEL2 = ''' + REPLACE(@NIVCTA2, N'''', N'''''') + N''''+ ', NIVEL3 = ''' + REPLACE(@NIVCTA3, N'''', N'''''') + N''''+ ', NIVEL4 = ''' + REPLACE(@NIVCTA4, N'''', N'''''') + N''''")
            .AppendLine("+ ', NIVEL5 = ''' + REPLACE(@NIVCTA5, N'''', N'''''') + N''''+ ', NIVEL6 = ''' + REPLACE(@NIVCTA6, N'''', N'''''') + N''''+ ', NIVEL7 = ''' + REPLACE(@NIVCTA7, N'''', N'''''') + N''''")
            .AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
            .AppendLine("exec (@Sql)")
            .AppendLine("END")

            ' #TMP is dropped on every iteration because SELECT INTO creates it anew; without the
            ' drop the next iteration's SELECT INTO would fail since the table would already
            ' exist.
            .AppendLine("DROP TABLE #TMP;")
            ' This FETCH advances the cursor; @@FETCH_STATUS becomes non-zero after the last row,
            ' which ends the WHILE.
            .AppendLine("FETCH FillCtaInfo INTO  @Num_Doc, @NivelSum, @Descripcion, @CveCtaContable;")
            .AppendLine("END")
            ' Closing and deallocating the cursor lets the name FillCtaInfo be declared again on a
            ' later run in the same session.
            .AppendLine("CLOSE FillCtaInfo")
            .AppendLine("DEALLOCATE FillCtaInfo")


        End With

        ' The text is only returned here; CreateCuentaFlujoProcedure stores it as the
        ' StoredProcedure of the record.
        Return mSb.ToString()

    End Function

End Class
