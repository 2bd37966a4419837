' Defines the SINF setup class. It lists the book structures the module needs. In one transaction
' it seeds default records, help fields, scripts, reports, menus, ribbon entries and a stored
' procedure text. ExecuteAssemblyBookStructure drives the work: it opens the connections, stores
' them on SqlHelper, runs the base class step, then calls this class's private helpers and many
' other business objects in a fixed order, and commits at the end or rolls back on any exception.
' The menu and ribbon builders add entries only when no matching top-level entry exists, so a
' rerun leaves those trees alone, while RepairMenu rewrites two known parameter values on every
' run. The program code 'SINF' appears in the constant and also as a literal in SQL and filter
' text, so all of them must change together.
Imports System.Drawing
Imports System.Reflection
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.Clases
Imports LORVAVEX.PROCNASA.GLOBAL

Imports LORVAVEX.MINETRA.eFacturas.CoreData
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer
Imports LORVAVEX.PROCNASA.Clases.CLS_CHKConnections
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Dalvatix

Namespace BusinessLayer
    ''' <summary>
    ''' Gives CLS_AssemblyStructure its name, description and icon through the Get* overrides. It
    ''' also gives the base class the book list through GetDefaultBookStruct and the setup sequence
    ''' through ExecuteAssemblyBookStructure.
    ''' </summary>
    Public Class CLS_ChkSINFbal
        Inherits CLS_AssemblyStructure

#Region "Constantes internas"

        ''' <summary>
        ''' Serves as the program code of every SINF menu item, ribbon node and book structure built
        ''' here, and as the key of the accounting system record. RepairMenu's SQL and
        ''' VerifySINF_Ribbon's row filter spell 'SINF' out literally, so a change here must be
        ''' repeated there, or those steps stop matching the rows this class creates.
        ''' </summary>
        Private Const m_AssemblyName As String = "SINF"
        ''' <summary>
        ''' Returned as-is by GetAssemblyDescription. Nothing else in the class reads it.
        ''' </summary>
        Private Const m_AssemblyDescription As String = "Sistema de Información Financiera"
        ''' <summary>
        ''' The executable placed on most EXE options in Verify_SINFMenu; those options differ only
        ''' by the parameter string passed with it. Verify_EFMenu writes its own 'SINF.EXE' literal
        ''' instead of using this constant.
        ''' </summary>
        Private Const mDefaultCxCExe As String = "Sinf.exe"
        ''' <summary>
        ''' Key of the policy capture configuration. ExecuteAssemblyBookStructure creates the
        ''' capture with GetOrCreateCapturaPoliza before Verify_SINFMenu looks it up with
        ''' GetCapturaPolizaCxC_CxP, and that lookup throws when it gets Nothing, so this order must
        ''' hold. InsertaRegistrosDefault also passes the key to the import configuration seed.
        ''' </summary>
        Private Const ClavePolizaSINF As String = "PolizaCxC"

#End Region


#Region "Propiedades Publicas"
        ''' <summary>
        ''' Passed to CLS_SemaphoreBAL in ExecuteAssemblyBookStructure and to CLS_CuentaContableBAL
        ''' in Verify_SINFMenu. It starts as an empty string, so a caller that needs a real path
        ''' must set it before calling ExecuteAssemblyBookStructure.
        ''' </summary>
        Public ApplicationPath As String = ""
#End Region

#Region "Metodos Base"

        ''' <summary>
        ''' Runs the whole SINF setup inside the transactions opened on zCHKConnections. The steps
        ''' run strictly in the order listed. Several later steps read records that an earlier step
        ''' creates: the policy capture, and the menu options that the ribbon looks up by caption.
        ''' Moving a call can therefore make a later lookup throw, which rolls back everything done
        ''' so far.
        ''' </summary>
        Public Overrides Function ExecuteAssemblyBookStructure() As Integer
            'check for the conection string
            Dim zReturnValue As Integer = 0
            ' Nothing assigns this after its declaration, so both the skipped path and the
            ' completed path return 0.
            Dim zRowsAffected As Integer = 0
            ' Owns the connections and transactions that CloseWithCommit and CloseWithRollBack end
            ' below.
            Dim zCHKConnections As New CLS_CHKConnections
            Try
                zCHKConnections.StartConnectionsAndTransactions()
                ' Reflection reads every public property of the connections object, and zOK is
                ' True only when all of them are Nothing. The setup body therefore runs only when
                ' at least one property holds a value after StartConnectionsAndTransactions.
                ' Otherwise nothing changes, neither commit nor rollback is called, and 0 is
                ' returned.
                Dim zOK As Boolean = zCHKConnections.GetType.GetProperties.All(Function(p As PropertyInfo) p.GetValue(zCHKConnections) Is Nothing)
                If Not zOK Then
                    ' The opened connections are stored on SqlHelper before the base step and
                    ' before every seeding call below. The catch block tests this same property to
                    ' decide whether to roll back.
                    SqlHelper.CHKConnections = zCHKConnections

                    ' The base class step runs first, ahead of every script, seed and menu step in
                    ' this method.
                    MyBase.ExecuteAssemblyBookStructure()

                    ' This instance is kept because it runs the semáforo function scripts much
                    ' later, after the CxC basic reports have been created.
                    Dim zCxCScripts As New CLS__ScriptsCxCBAL
                    zCxCScripts.ExecuteScript_SP_CXC_CreateCuentaContable()

                    ' This class's own seeding of ten catalogs. A failure there reaches this
                    ' method already prefixed with the InsertaRegistrosDefault name, and is then
                    ' wrapped a second time by the catch below.
                    InsertaRegistrosDefault()
                    ' This instance stays in use until the end: VerifyCuentasContables runs on it
                    ' after the permissions step.
                    Dim zCuentaContableBAL As New CLS_CuentaContableBAL
                    zCuentaContableBAL.InsertaRegistrosDefault()
                    zCuentaContableBAL.InsertaRegistrosDefaultFlujo()

                    Dim ZOtherHelps As New CLS_OtherHelps
                    ZOtherHelps.AyudaCampoCuenta_eClient()
                    ZOtherHelps.AyudaCampoCuenta_eProducts()
                    ZOtherHelps.AyudaCampoDepto_eProducts()

                    Dim zSemaforoBAL As New CLS__StatusSemaforoBAL
                    zSemaforoBAL.GetHelp_StatusSemaforo()

                    Dim zconfigBAL As New CLS_ConfigGralBAL
                    zconfigBAL.AyudaCampos_CuentasIVA()
                    zconfigBAL.InsertaRegistrosDefault()

                    Dim zCxCProjectVariablesBAL As New CLS__CxCProjectVariablesBAL
                    zCxCProjectVariablesBAL.InsertaRegistrosDefault()

                    ' Built with the argument 'ePoliza', while Verify_SINFMenu builds its
                    ' CLS_PolizaBAL with m_AssemblyName. The capture is created here under
                    ' ClavePolizaSINF so that the menu step can find it later.
                    Dim zPolizaBAL = New CLS_PolizaBAL("ePoliza")
                    zPolizaBAL.GetOrCreateCapturaPoliza(ClavePolizaSINF)
                    zPolizaBAL.AyudaCampo_CuentaNivel8()
                    zPolizaBAL.AyudaCampo_ClaveBusqueda()
                    zPolizaBAL.AyudaCampo_TipoMovimiento()
                    zPolizaBAL.AyudaCampo_DepartamentoNivel8()
                    zPolizaBAL.ImportacionDescripCuenta()
                    zPolizaBAL.AyudaCampo_CuentaFlujoNivel8()

                    Dim zPresupuestoBAL As New CLS_PresupuestoBAL()
                    zPresupuestoBAL.AyudaCampo_CuentaNivel8()
                    zPresupuestoBAL.AyudaCampo_DepartamentoNivel8()
                    zPresupuestoBAL.AyudaCampo_Anios()
                    zPresupuestoBAL.ImportacionDescripCuenta()
                    zPresupuestoBAL.ImportacionDescripDepto()

                    Dim zCuentasEquivalentesBAL As New CLS_CuentasEquivalentesBAL()
                    zCuentasEquivalentesBAL.AyudaCampo_CuentaNivel8()
                    zCuentasEquivalentesBAL.AyudaCampo_DepartamentoNivel8()

                    Dim zSistemaContableBAL = New CLS_SistemaContableBAL
                    ' The accounting system record is looked up or created under the same 'SINF'
                    ' key used throughout the class.
                    zSistemaContableBAL.GetOrCreateSistemaContable(m_AssemblyName)

                    Dim zReportBAL As New CLS_BasicSINFReportBAL
                    zReportBAL.CreateBasicReports()

                    ' Its three scripts run only after CLS_BasicSINFReportBAL has created the
                    ' basic reports.
                    Dim zCxCScripts2 As New CLS__ScriptsSINFbal
                    zCxCScripts2.ExecuteScript_fnt_SaldoInicial_CveCtaContable_ESALDO()
                    zCxCScripts2.ExecuteScript_GeneraEdosCta()
                    zCxCScripts2.Execute_createIndex_Poliza_CveCtaContableNumReferencia

                    ' First of two calls in this method; the second comes after
                    ' InsertaSubSetDefault. Each call looks up the 'eCuentaFlujoCode' entry,
                    ' reuses it when found, and saves freshly built text.
                    CreateCuentaFlujoProcedure()

                    Dim zDeptosVirtualesBAL = New CLS_DepartamentosVirtualBAL
                    zDeptosVirtualesBAL.AyudaCampo_DepartamentoNivel8()
                    zDeptosVirtualesBAL.ImportacionDescripDepto()

                    Dim zClientBAL As New Client
                    Dim zDefaultIntegradorInfo As CLS_IntegradorConfigInfo = zClientBAL.GetOrCreateDefaultIntegrador
                    Dim zSemaphorBAL As New CLS_SemaphoreBAL
                    ' The semáforo object only sees the path copied here, so ApplicationPath has
                    ' to be set before GetOrCreateSemaphoreDefaultConfig runs.
                    zSemaphorBAL.ApplicationPath = ApplicationPath
                    zSemaphorBAL.GetOrCreateSemaphoreDefaultConfig()

                    Dim zDiasCreditoBAL As New CLS_DiasCreditoBAL
                    zDiasCreditoBAL.GetOrCreateDefaultSubset()

                    ' Kept in scope so that InsertarAyudas can run on this same instance after the
                    ' supplier steps.
                    Dim zRecepcionDoctoBL As New CLS_RecepcionDoctoBAL
                    zRecepcionDoctoBL.GetOrCreateDefaultSubset()

                    Dim zBasicCxPReportBAL As New CLS_BasicCxPReportBAL
                    zBasicCxPReportBAL.CreateBasicReports()

                    Dim ZeSuppierBAL = New CLS_eSuppierBAL
                    ZeSuppierBAL.ShowCamposPlantilla()
                    ZeSuppierBAL.ImportProveedor()

                    Dim zSupplierBAL = New CLS_SupplierBAL
                    Dim zDefaultIntegradorInfoProv As CLS_IntegradorConfigInfo = zSupplierBAL.GetOrCreateDefaultIntegrador
                    ' Runs on the document reception object created earlier, after the supplier
                    ' import and the supplier integrator step.
                    zRecepcionDoctoBL.InsertarAyudas()
                    ' The CxP function scripts run one after another. An exception from any of
                    ' them skips the rest and rolls back the whole transaction.
                    Dim zCxPScripts As New CLS__ScriptsCxPBAL
                    zCxPScripts.ExecuteScript_fnt_CXP_SaldoXFactura()
                    zCxPScripts.ExecuteScript_fnt_CXP_Iva_DeFactura()
                    zCxPScripts.ExecuteScript_fnt_CXP_SaldoIva_DeFactura()
                    zCxPScripts.ExecuteScript_fnt_CXP_RFCProveedor()
                    zCxPScripts.ExecuteScript_CveBusqChequera()
                    zCxPScripts.ExecuteScript_Pt18_idChequera()

                    ' Seeds the chequeras and transfer-type subsets. InsertaRegistrosDefault has
                    ' already seeded the transfer-type defaults by this point.
                    InsertaSubSetDefault()

                    ' Second save of the flow-account procedure text, again under the code
                    ' 'eCuentaFlujoCode'.
                    CreateCuentaFlujoProcedure()

                    Dim zBasicCxCReportBAL As New CLS_BasicCxCReportBAL
                    ' The CxC reports are created before the CxC function scripts below run on the
                    ' zCxCScripts instance created at the top of the method.
                    zBasicCxCReportBAL.CreateBasicReports()
                    zCxCScripts.ExecuteScript_fnt_SemaforoSaldoCxCFactura()
                    zCxCScripts.ExecuteScript_fnt_DiasDeCreditoCxCFactura()
                    zCxCScripts.ExecuteScript_FNT_SEMAFOROCLIENTECXCFACTURA()
                    zCxCScripts.ExecuteScript_FNT_SEMAFOROIDCLIENTECXCFACTURA()
                    zCxCScripts.ExecuteScript_FNT_SEMAFORORFCCXCFACTURA()
                    zCxCScripts.ExecuteScript_FNT_SEMAFOROTELEFONOCXCFACTURA()
                    zCxCScripts.ExecuteScript_FNT_SEMAFOROIDPREFACTURACXCFACTURA()
                    zCxCScripts.ExecuteScript_FNT_SEMAFOROSTATUSCXCFACTURA()
                    zCxCScripts.ExecuteScript_FNT_SEMAFOROIDPOLIZA()
                    zCxCScripts.ExecuteScript_FNT_SEMAFOROSERIEPOLIZA()

                    ' The menu must come before the ribbon. VerifySINF_Ribbon finds options by
                    ' caption in the menu option table and takes the first match by index, so the
                    ' options that Verify_SINFMenu creates must already exist.
                    Verify_SINFMenu()
                    VerifySINF_Ribbon()
                    ' The EF defaults and the nine PHR book structures are set up before the EF
                    ' menu check runs.
                    InsertaRegistrosDefault_EF()

                    Create_sinfEF_BooksPHR()

                    Verify_EFMenu()

                    Dim ZContaNETBAL As New CLS_ContaNET
                    ZContaNETBAL.InsertaRegistrosDefault()

                    Dim zPermissionBAL As New CoreFoundation.eBook.BusinessLayer.Sinf.CLS_PermissionBAL
                    ' Permissions are verified before the account catalog check runs on
                    ' zCuentaContableBAL.
                    zPermissionBAL.VerifySinfPermissions
                    zCuentaContableBAL.VerifyCuentasContables()

                    Dim zSemaphoreBAL As New CLS_SemaphoreBAL
                    ' The resource key 'FondoCxc' selects the background image, and the resolved
                    ' path is passed on to InstallBackgroundImage.
                    Dim zBackgroundImagePath As String = zSemaphoreBAL.GetResourceIcon_Path("FondoCxc")
                    Dim zEstuderCtlgBAL As New CLS_ClientConfiguration
                    Dim zOk2 As Boolean = zEstuderCtlgBAL.InstallBackgroundImage(zBackgroundImagePath)

                    Dim zCuentaPagoBL As New Satelites.Dalvatix.BusinessLayer.Complementos.CLS_CuentaPagoBAL
                    zCuentaPagoBL.GetDefaultData

                    ' RepairMenu runs after every menu step, so its UPDATEs see the rows those
                    ' steps just created as well as older rows that still carry the old parameter
                    ' values.
                    RepairMenu()


                    ' Reached only when every step above returned without throwing, so a commit
                    ' means the full sequence completed.
                    zCHKConnections.CloseWithCommit()
                    zReturnValue = zRowsAffected
                End If
            Catch ex As Exception
                'rollback
                If SqlHelper.CHKConnections IsNot Nothing Then zCHKConnections.CloseWithRollBack()
                ' Rollback goes through zCHKConnections whenever SqlHelper.CHKConnections has a
                ' value. The rethrown Exception carries only the original message behind this
                ' prefix, not the original exception object or its stack trace.
                Dim zMessage As String = String.Format("CLS_ChkSINF_bal.ExecuteAssemblyBookStructure: {0}", ex.Message)
                Console.WriteLine(zMessage)
                Throw New Exception(zMessage)
            End Try
            ' On success this is zRowsAffected copied at the commit, which is still 0.
            Return zReturnValue
        End Function

        ''' <summary>
        ''' Has no Try of its own. An exception here goes to ExecuteAssemblyBookStructure's catch,
        ''' rolls back, and carries that method's prefix.
        ''' </summary>
        Private Sub InsertaSubSetDefault()
            Dim zChequerasBL As New CLS_ChequerasBAL
            zChequerasBL.GetOrCreateDefaultSubset()

            Dim ztipoTransferenciaBL As New CLS_TipoTransferenciaBAL
            ztipoTransferenciaBL.GetOrCreateDefaultSubset()
        End Sub

        Public Overrides Function GetAssemblyDescription() As String
            Return m_AssemblyDescription
        End Function

        ''' <summary>
        ''' The icon comes from the project resources as an Image.
        ''' </summary>
        Public Overrides Function GetAssemblyIcon() As Image
            Return My.Resources.sinf_02
        End Function

        Public Overrides Function GetAssemblyName() As String
            Return m_AssemblyName
        End Function

        ''' <summary>
        ''' No URL is published for this assembly; callers get an empty string, never Nothing.
        ''' </summary>
        Public Overrides Function GetAssemblyUrl() As String
            Return ""
        End Function

        ''' <summary>
        ''' Lists the book structures registered for SINF. Every entry uses m_AssemblyName except
        ''' the last two, which are registered under "Dalvatix". Besides building the list, this
        ''' method also calls GetOrCreateDefaultSubset on CLS_CuentasEquivalentesBAL. Any failure is
        ''' rethrown with a prefixed message.
        ''' </summary>
        Public Overrides Function GetDefaultBookStruct() As List(Of CLS_BookStructure)
            ' Each business object supplies one CLS_BookStructure, and the list keeps them in call
            ' order. Nothing here checks for repeats, so an object that is asked twice yields two
            ' entries.
            Try
                Dim zBooksList As New List(Of CLS_BookStructure)

                Dim zConfiGralBL As New CLS_ConfigGralBAL
                zBooksList.Add(zConfiGralBL.GetBookStructure(m_AssemblyName))

                Dim zCompanyBL As New CLS_CompaniaBAL
                zBooksList.Add(zCompanyBL.GetCompanyInfoBookStructure(m_AssemblyName))

                Dim zTipoMovimientosBL As New CLS_TipoMovimientosBAL
                zBooksList.Add(zTipoMovimientosBL.GetBookStructure(m_AssemblyName))

                Dim zDepartamentoBL As New CLS_DepartamentoBAL
                zBooksList.Add(zDepartamentoBL.GetBookStructure(m_AssemblyName))

                Dim zClaveBusquedaBL As New CLS_ClaveBusquedaBAL
                zBooksList.Add(zClaveBusquedaBL.GetBookStructure(m_AssemblyName))

                Dim zCuentaContableBL As New CLS_CuentaContableBAL
                zBooksList.Add(zCuentaContableBL.GetBookStructure(m_AssemblyName))

                Dim zRelacionCtaDeptoBL As New CLS_CuentaContableBAL
                ' The relation structure comes from the account BAL, with an empty third argument
                ' followed by the account and department book names.
                zBooksList.Add(zRelacionCtaDeptoBL.GetRelacionCuentaDeptoBookStructure(m_AssemblyName, "", "eCuentaContable", "eDepartamentoContable"))

                Dim zCuentaFlujoBAL As New CLS_CuentaContableBAL
                zBooksList.Add(zCuentaFlujoBAL.GetCuentaFlujoBookStructure(m_AssemblyName))

                Dim zMesesBL As New CLS_MesesBAL
                zBooksList.Add(zMesesBL.GetBookStructure(m_AssemblyName))

                Dim zAniosBL As New CLS_AniosBAL
                zBooksList.Add(zAniosBL.GetBookStructure(m_AssemblyName))

                Dim zDriverEdoCtaBL As New CLS__DriverEstadoDeCuentaBAL
                zBooksList.Add(zDriverEdoCtaBL.GetBookStructure(m_AssemblyName))

                Dim zSemaforoBL As New CLS__StatusSemaforoBAL
                zBooksList.Add(zSemaforoBL.GetBookStructure(m_AssemblyName))

                Dim ztipoDeCuentaBL As New CLS_TiposDeCuentaBAL
                zBooksList.Add(ztipoDeCuentaBL.GetBookStructure(m_AssemblyName))

                ' Built with the same 'ePoliza' constructor argument as in
                ' ExecuteAssemblyBookStructure.
                Dim zPolizaBL As New CLS_PolizaBAL("ePoliza")
                zBooksList.Add(zPolizaBL.GetBookStructure(m_AssemblyName))

                Dim zSaldoBL As New CLS_SaldoBAL
                zBooksList.Add(zSaldoBL.GetBookStructure(m_AssemblyName))

                Dim zClientBL As New Client
                zBooksList.Add(zClientBL.GetClientsBookStructure(m_AssemblyName))

                Dim zConfigImportarPoliza As New CLS_ConfigImportaPolizaBAL
                zBooksList.Add(zConfigImportarPoliza.GetBookStructure(m_AssemblyName))

                Dim zImportarPoliza As New CLS_ImportaPolizaBAL
                zBooksList.Add(zImportarPoliza.GetBookStructure(m_AssemblyName))

                Dim zPresupuestoBL As New CLS_PresupuestoBAL
                zBooksList.Add(zPresupuestoBL.GetBookStructure(m_AssemblyName))

                Dim zConfigPolizasWSHEBL As New CLS_sinfConfigPolizasWSHEbal
                zBooksList.Add(zConfigPolizasWSHEBL.GetBookStructure(m_AssemblyName))

                Dim zPolizaDiariaFrontBL As New CLS_sinfPolizaDiariaFrontBAL
                zBooksList.Add(zPolizaDiariaFrontBL.GetBookStructure(m_AssemblyName))

                Dim zPolizaDiariaAYBBL As New CLS_sinfPolizaDiariaAYBbal
                zBooksList.Add(zPolizaDiariaAYBBL.GetBookStructure(m_AssemblyName))

                Dim zPolizaCxCFrontBL As New CLS_sinfPolizaCxCFrontBAL
                zBooksList.Add(zPolizaCxCFrontBL.GetBookStructure(m_AssemblyName))

                Dim zPolizaCxCAYBBL As New CLS_sinfPolizaCxCAYBbal
                zBooksList.Add(zPolizaCxCAYBBL.GetBookStructure(m_AssemblyName))

                Dim zPolizaNominaBL As New CLS_sinfPolizaNominaBAL
                zBooksList.Add(zPolizaNominaBL.GetBookStructure(m_AssemblyName))

                Dim zPolizaAlmacenBL As New CLS_sinfPolizaAlmacenesBAL
                ' One almacenes object yields four structures. The first two pass a book name and
                ' two table names; the last two pass empty strings for both table arguments.
                zBooksList.Add(zPolizaAlmacenBL.GetBookStructure(m_AssemblyName, "INV_Invsae15", "INV_Invsae15Enc", " INV_Invsae15Det"))
                zBooksList.Add(zPolizaAlmacenBL.GetBookStructure(m_AssemblyName, "INV_Invsas16", "INV_Invsas16Enc", " INV_Invsas16Det"))
                zBooksList.Add(zPolizaAlmacenBL.GetBookStructure(m_AssemblyName, "sinfPolizaEntr2", "", ""))
                zBooksList.Add(zPolizaAlmacenBL.GetBookStructure(m_AssemblyName, "sinfPolizaSalid2", "", ""))

                ' zAniosBL from above is asked again, so a second years structure follows the
                ' almacén entries.
                zBooksList.Add(zAniosBL.GetBookStructure(m_AssemblyName))


                Dim zCatalogoMestroBL As New CLS_CatalogoMestroBAL
                zBooksList.Add(zCatalogoMestroBL.GetBookStructure(m_AssemblyName))

                Dim zSubirDatosPHRBL As New CLS_SubirDatosPHRbal
                zBooksList.Add(zSubirDatosPHRBL.GetBookStructure(m_AssemblyName))

                Dim zBackOffice_BL As New CLS_BackOffice_ConfigBAL
                zBooksList.Add(zBackOffice_BL.GetBookStructure(m_AssemblyName))

                Dim zEmpresasBL As New CLS_EmpresasBAL
                zBooksList.Add(zEmpresasBL.GetBookStructure(m_AssemblyName))

                Dim zFormulasTempoBAL As New CLS_FormulasTempoBAL
                zBooksList.Add(zFormulasTempoBAL.GetBookStructure(m_AssemblyName))

                Dim zTipoDatosBAL As New CLS_TipoDeDatosBAL
                zBooksList.Add(zTipoDatosBAL.GetBookStructure(m_AssemblyName))

                Dim zContaNetConfigBAL As New CLS_GeneralConfigBAL
                zBooksList.Add(zContaNetConfigBAL.GetBookStructure(m_AssemblyName))

                Dim zContaNetCodAgrupadorBAL As New CLS_CodAgrupadorCuentasSAT_BAL
                zBooksList.Add(zContaNetCodAgrupadorBAL.GetBookStructure(m_AssemblyName))

                Dim zContaNetTipoPolizaBAL As New CLS_TipoPolizaSAT_BAL
                zBooksList.Add(zContaNetTipoPolizaBAL.GetBookStructure(m_AssemblyName))

                Dim zContaNetBitacoraBAL As New CLS_BitacoraGeneracionBAL
                zBooksList.Add(zContaNetBitacoraBAL.GetBookStructure(m_AssemblyName))

                Dim zBancosDefaultBAL As New CLS_BankBAL
                zBooksList.Add(zBancosDefaultBAL.GetBookStructure(m_AssemblyName))

                Dim zConfigPolizaExpecialBL As New CLS_ConfiguracionPolizaExpecialBAL
                zBooksList.Add(zConfigPolizaExpecialBL.GetBookStructure(m_AssemblyName))

                Dim zMonedaBL As New CLS_Moneda_BAL
                zBooksList.Add(zMonedaBL.GetBookStructure(m_AssemblyName))

                Dim zFormaPagoBL As New CLS_MetodoPago_BAL
                zBooksList.Add(zFormaPagoBL.GetBookStructure(m_AssemblyName))

                Dim zeSupplierBL As New CLS_eSuppierBAL
                ' GetBookStructure is reached through the CLS_eSuppierBAL type itself, so it is a
                ' Shared member.
                zBooksList.Add(CLS_eSuppierBAL.GetBookStructure(m_AssemblyName))

                Dim zCompaniaBL As New CLS_CompaniaBAL
                ' A second company info structure, from a new CLS_CompaniaBAL, is appended after
                ' the supplier structure.
                zBooksList.Add(zCompaniaBL.GetCompanyInfoBookStructure(m_AssemblyName))


                ' The MT101 structure is added here and again further down, so the list holds it
                ' twice.
                zBooksList.Add(New CLS_PrivemexMT101BAL().GetBookStructure(m_AssemblyName))
                zBooksList.Add(New CLS_PrivemexMT940BAL().GetBookStructure(m_AssemblyName))

                Dim zCuentasEquivalentesBL As New CLS_CuentasEquivalentesBAL
                zBooksList.Add(zCuentasEquivalentesBL.GetBookStructure(m_AssemblyName))
                zCuentasEquivalentesBL.GetOrCreateDefaultSubset()

                Dim zEmpresasConsolidaBL As New CLS_EmpresasConsolidaBAL
                zBooksList.Add(zEmpresasConsolidaBL.GetBookStructure(m_AssemblyName))

                Dim zDeptosVirtualesBL As New CLS_DepartamentosVirtualBAL
                zBooksList.Add(zDeptosVirtualesBL.GetBookStructure(m_AssemblyName))

                Dim zDiasCreditoBL As New CLS_DiasCreditoBAL
                zBooksList.Add(zDiasCreditoBL.GetBookStructure(m_AssemblyName))

                Dim zSupplier_BL As New CLS_SupplierBAL
                zBooksList.Add(zSupplier_BL.GetBookStructure(m_AssemblyName))

                Dim zSupplier2_BL As New CLS_SupplierBAL
                zBooksList.Add(zSupplier2_BL.GetBookStructureSupplierUsers(m_AssemblyName))

                Dim zGenDoctosPagoBL As New CLS_GenDoctosPagoBAL
                zBooksList.Add(zGenDoctosPagoBL.GetBookStructure(m_AssemblyName))

                Dim zChequerasBL As New CLS_ChequerasBAL
                zBooksList.Add(zChequerasBL.GetBookStructure(m_AssemblyName))

                Dim zConfigChequeraProvBL As New CLS_ConfigChequeraProvBAL
                zBooksList.Add(zConfigChequeraProvBL.GetBookStructure(m_AssemblyName))

                Dim zDB00pt18BL As New CLS_DB00pt18BAL
                zBooksList.Add(zDB00pt18BL.GetBookStructure(m_AssemblyName))

                Dim zDB00po14BL As New CLS_DB00po14BAL
                zBooksList.Add(zDB00po14BL.GetBookStructure(m_AssemblyName))

                Dim zCxpDB00pt18_detBL As New CLS_cxpDB00pt18_detBAL
                zBooksList.Add(zCxpDB00pt18_detBL.GetBookStructure(m_AssemblyName))

                Dim zRecepcionDoctoBL As New CLS_RecepcionDoctoBAL
                zBooksList.Add(zRecepcionDoctoBL.GetBookStructure(m_AssemblyName))

                ' Second MT101 entry, followed by the transfer-type structure.
                zBooksList.Add(New CLS_PrivemexMT101BAL().GetBookStructure(m_AssemblyName))
                zBooksList.Add(New CLS_TipoTransferenciaBAL().GetBookStructure(m_AssemblyName))

                Dim ZPrivemexRespuestas = New CLS_PrivemexRespuestasBAL
                zBooksList.Add(ZPrivemexRespuestas.GetBookStructure(m_AssemblyName))

                Dim zPrivemexDepositantes = New CLS_PrivemexDepositantesBAL
                zBooksList.Add(zPrivemexDepositantes.GetBookStructure(m_AssemblyName))

                Dim zPrivemexEstadoDeCuenta = New CLS_PrivemexEstadoDeCuentaBAL
                zBooksList.Add(zPrivemexEstadoDeCuenta.GetBookStructure(m_AssemblyName))

                Dim zPrivemexDepositosBL = New CLS_PrivemexDepositosBAL
                zBooksList.Add(zPrivemexDepositosBL.GetBookStructure(m_AssemblyName))

                Dim zCuentaPagoBL = New Dalvatix.CLS_CuentaPagoBAL
                ' Registered under "Dalvatix" rather than m_AssemblyName.
                zBooksList.Add(zCuentaPagoBL.GetBookStructure("Dalvatix"))

                Dim zSerieBL As New Satelites.Dalvatix.BusinessLayer.CLS_SerieBAL
                ' The series structure is built with GetSeriesBookStructure under the same second
                ' program code as the entry above.
                zBooksList.Add(zSerieBL.GetSeriesBookStructure("Dalvatix"))

                ' A failure in any builder throws away the partial list; the caller receives the
                ' prefixed exception instead.
                Return zBooksList
            Catch ex As Exception
                ' The prefix names CLS_ChkCxCBAL.GetDefaultBookStruct, so that is the text to
                ' search for in console output from this method.
                Dim zMessage As String = String.Format("CLS_ChkCxCBAL.GetDefaultBookStruct: {0}", ex.Message)
                Console.WriteLine(zMessage)
                Throw New Exception(zMessage)
            End Try
        End Function

        ''' <summary>
        ''' Builds the full SINF menu tree only when no top-level SINF entry exists. On every run it
        ''' still makes sure the account tree config and the level-update process exist. Each
        ''' CreateMenuItem returns the new item's id, and that id is the parent of the next level
        ''' down. The tree is built top-down: the SINF root, then Configuración, Operación,
        ''' Reportes, Procesos and Manuales y Videos.
        ''' </summary>
        Private Sub Verify_SINFMenu()
            Try
                Dim zSubSetBAL As New CLS_SubSet()
                Dim zCuentaContableBL = New CLS_CuentaContableBAL
                zCuentaContableBL.ApplicationPath = ApplicationPath
                ' Fetched or created before the menu check, on every call. A Nothing result or an
                ' Id of 0 or less is fatal here, because the 'Catálogo de Cuentas' option stores
                ' this id.
                Dim zCuentaContaBkStcCfgInfo As CLS_BookTreeStructCfgInfo = zCuentaContableBL.GetOrCreateCuentaContableTreeConfig()
                If zCuentaContaBkStcCfgInfo Is Nothing OrElse zCuentaContaBkStcCfgInfo.Id <= 0 Then
                    Throw New Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas.")
                End If
                ' Also runs on every call. The id is used only when the menu is built, by the
                ' 'Niveles en Catálogo de Cuentas' PROC option.
                Dim zUpdLevCtaProcId As Integer = zCuentaContableBL.GetOrCreateActualizaNivelesProcess

                Dim zMenuInfo = New CLS_MenuInfo
                zMenuInfo.ProgramCode = m_AssemblyName
                zMenuInfo.ParentId = 0
                Dim zMenuBL = New CLS_MENU
                ' The search matches ProgramCode plus ParentId 0. Any existing SINF root, whatever
                ' children it has, stops the whole build, and missing sub-entries are not added on
                ' later runs.
                Dim zMenuInfoList As List(Of CLS_MenuInfo) = zMenuBL.FindBy(zMenuInfo)

                ' Nothing and an empty list both mean that no SINF root exists yet.
                If zMenuInfoList Is Nothing OrElse zMenuInfoList.Count = 0 Then

                    'reports
                    Dim zReportBAL As New CLS_ReportBAL
                    ' The flow tree and the department tree are needed only for menu options, so
                    ' they are fetched inside the build branch, each with the same Nothing-or-Id
                    ' check.
                    Dim zFlujoCtaContaBkStcCfgInfo As CLS_BookTreeStructCfgInfo = zCuentaContableBL.GetOrCreateCuentaFlujoTreeConfig()
                    If zFlujoCtaContaBkStcCfgInfo Is Nothing OrElse zFlujoCtaContaBkStcCfgInfo.Id <= 0 Then
                        Throw New Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas de Flujo.")
                    End If

                    Dim zDeptoBL As New CLS_DepartamentoBAL
                    Dim zDeptoContaBkStcCfgInfo As CLS_BookTreeStructCfgInfo = zDeptoBL.GetOrCreateDeptoContableTreeConfig()
                    If zDeptoContaBkStcCfgInfo Is Nothing OrElse zDeptoContaBkStcCfgInfo.Id <= 0 Then
                        Throw New Exception("No fue posible encontrar el árbol jerarquico para el control de deptos.")
                    End If

                    Dim zPolizaBL As New CLS_PolizaBAL(m_AssemblyName)
                    ' Relies on ExecuteAssemblyBookStructure having created the capture under
                    ' ClavePolizaSINF earlier. A Nothing result aborts the menu build before any
                    ' item is created.
                    Dim zPolzConfigInfo As CLS_PolicyConfigInfo = zPolizaBL.GetCapturaPolizaCxC_CxP(ClavePolizaSINF)
                    If zPolzConfigInfo Is Nothing Then
                        Throw New Exception("No fue posible encontrar la configuración de la captura de póliza para CxP.")
                    End If

                    'menu InternalBooks 
                    'PRINCIPAL
                    Dim zMenuId As Integer
                    Dim zMenuparentId As Integer

                    ' Root item with parent 0. m_AssemblyName serves as both its caption and its
                    ' program code, the value the FindBy check above matches on.
                    zMenuparentId = zMenuBL.CreateMenuItem(0, m_AssemblyName, "", m_AssemblyName)

                    ' Resolves book names such as 'eTipoMovimiento' and 'ePresupuesto' to the ids
                    ' stored on BOOK and TABLA options.
                    Dim zBook = New CLS_Book

                    'CONFIGURACION
                    zMenuId = zMenuBL.CreateMenuItem(zMenuparentId, "Configuración", "", m_AssemblyName)
                    'INICIALIZA SISTEMA
                    zMenuBL.CreateMenuItem(zMenuId, "Inicializa Sistema", "", m_AssemblyName)

                    'Configuracion Basica
                    Dim zConfigBasica As Integer = zMenuBL.CreateMenuItem(zMenuId, "Configuración Básica", "", m_AssemblyName)
                    'ALTA DE CUENTAS CONTABLES
                    zMenuBL.CreateMenuOption(zConfigBasica, "Catálogo de Cuentas", "", "ARBOL", zCuentaContaBkStcCfgInfo.Id, PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_Search, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    'ALTA DE CUENTAS LAS CUENTAS DE FLUJO
                    zMenuBL.CreateMenuOption(zConfigBasica, "Catálogo de Cuentas Flujo", "", "ARBOL", zFlujoCtaContaBkStcCfgInfo.Id, Nothing, "", m_AssemblyName)

                    ' ControlBooks 
                    Dim zConfigAvanzada As Integer = zMenuBL.CreateMenuItem(zMenuId, "Configuración Avanzada", "", m_AssemblyName)
                    'TipoMovimientos
                    zMenuBL.CreateMenuOption(zConfigAvanzada, "Tipos de Movimientos", "", "BOOK", zBook.GetId("eTipoMovimiento"), Nothing, "", m_AssemblyName)
                    ' Arbol de Deptos
                    zMenuBL.CreateMenuOption(zConfigAvanzada, "Departamentos Contables", "", "ARBOL", zDeptoContaBkStcCfgInfo.Id, PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_New, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    'RelacionCuentaDepto
                    zMenuBL.CreateMenuOption(zConfigAvanzada, "Relación Cuenta-Deptos.", "", "EXE", "eBook.exe", "&USR &PASS XEBD240010 SINF", Nothing, "", m_AssemblyName)
                    'Claves de busqueda
                    zMenuBL.CreateMenuOption(zConfigAvanzada, "Claves de Busqueda", "", "BOOK", zBook.GetId("eClaveBusqueda"), Nothing, "", m_AssemblyName)
                    ' Configuracion General
                    zMenuBL.CreateMenuOption(zConfigAvanzada, "Configuración General", "", "EXE", mDefaultCxCExe, "&USR &PASS CG", Nothing, "", m_AssemblyName)
                    ' Configuracion Importar Documentos
                    zMenuBL.CreateMenuOption(zConfigAvanzada, "Config. Importar de Documentos", "", "EXE", mDefaultCxCExe, "&USR &PASS SINF#3", Nothing, "", m_AssemblyName)
                    ' Configurar Directorios WSHE
                    zMenuBL.CreateMenuOption(zConfigAvanzada, "Config. Directorios WSHE", "", "BOOK", zBook.GetId("sinfConfigPolizasWSHE"), Nothing, "", m_AssemblyName)
                    ' Configuracion General BackOffice
                    zMenuBL.CreateMenuOption(zConfigAvanzada, "Config. General BackOffice", "Guardata Repositorio XML", "EXE", mDefaultCxCExe, "&USR &PASS CONFIG", Nothing, "", m_AssemblyName)
                    ' Configuracion Contabilidad Elctrónica. 
                    zMenuBL.CreateMenuOption(zConfigAvanzada, "Config. Contabilidad Electrónica", "ContaNET", "EXE", mDefaultCxCExe, "&USR &PASS CONFIGCONTANET", Nothing, "", m_AssemblyName)
                    'Datos de la Empresa
                    zMenuBL.CreateMenuOption(zConfigAvanzada, "Datos de la Empresa", "", "EXE", mDefaultCxCExe, "&USR &PASS CADE", Nothing, "", m_AssemblyName)

                    'Departamentos Virtuales
                    zMenuBL.CreateMenuOption(zConfigAvanzada, "Departamentos Virtuales", "", "BOOK", zBook.GetId("DepartamentosVirtual"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_New, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    ' ========

                    ' OPERACION
                    zMenuId = zMenuBL.CreateMenuItem(zMenuparentId, "Operación", "", m_AssemblyName)
                    ' Diaria
                    Dim zDiariaId As Integer = zMenuBL.CreateMenuItem(zMenuId, "Diaria", "", m_AssemblyName)
                    ' Captura de polizas
                    zMenuBL.CreateMenuOption(zDiariaId, "Captura de Pólizas", "", "CAPTURA", zPolzConfigInfo.Id, PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Window_Dialog, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    ' Importar documentos a polizas
                    zMenuBL.CreateMenuOption(zDiariaId, "Importar Documentos a Pólizas", "", "EXE", mDefaultCxCExe, "&USR &PASS SINF#4", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Cabinet_2_Check, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    ' Interfases WSHE
                    Dim zInterfasWSHEId As Integer = zMenuBL.CreateMenuItem(zDiariaId, "InterfaseWSHE", "", m_AssemblyName)
                    ' Poliza Front
                    zMenuBL.CreateMenuOption(zInterfasWSHEId, "Póliza Diaria FRONT", "", "EXE", mDefaultCxCExe, "&USR &PASS SINF#1", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Building, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    ' Poliza Ayb
                    zMenuBL.CreateMenuOption(zInterfasWSHEId, "Póliza Diaria AYB", "", "EXE", mDefaultCxCExe, "&USR &PASS SINF#2", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Beverages, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    ' Poliza Front PMOF
                    zMenuBL.CreateMenuOption(zInterfasWSHEId, "Póliza Diaria FRONT PMOF_", "", "EXE", mDefaultCxCExe, "&USR &PASS SINF_FRONTPMO", Nothing, "", m_AssemblyName)
                    ' Poliza ayb PMOA
                    zMenuBL.CreateMenuOption(zInterfasWSHEId, "Póliza Diaria AYB PMOA_", "", "EXE", mDefaultCxCExe, "&USR &PASS SINF_AYBPMO", Nothing, "", m_AssemblyName)

                    ' Poliza FRONT CXC
                    zMenuBL.CreateMenuOption(zInterfasWSHEId, "Póliza Diaria FRONT CXC", "", "EXE", mDefaultCxCExe, "&USR &PASS SINF_CXCFRONT", Nothing, "", m_AssemblyName)
                    ' Poliza ayb CXC
                    zMenuBL.CreateMenuOption(zInterfasWSHEId, "Póliza Diaria AYB CXC", "", "EXE", mDefaultCxCExe, "&USR &PASS SINF_CXCAYB", Nothing, "", m_AssemblyName)

                    ' Poliza Nómina
                    zMenuBL.CreateMenuOption(zInterfasWSHEId, "Póliza de Nómina", "", "EXE", mDefaultCxCExe, "&USR &PASS SINF_NOMINA", Nothing, "", m_AssemblyName)

                    ' The almacén options hang from a sub-item of the InterfaseWSHE node. Each EXE
                    ' option launches mDefaultCxCExe with its own parameter string. 'Importar
                    ' Documentos a Pólizas' and 'Contabilizar Pólizas Ingresos' both pass
                    ' 'SINF#4', so they start it with identical parameters.
                    Dim zInterfasAlmacen As Integer = zMenuBL.CreateMenuItem(zInterfasWSHEId, "InventariosSHE", "", m_AssemblyName)
                    ' Poliza entrada almacen
                    zMenuBL.CreateMenuOption(zInterfasAlmacen, "Póliza Entradas Almacén", "", "EXE", mDefaultCxCExe, "&USR &PASS SINF_ALME", Nothing, "", m_AssemblyName)
                    ' Poliza salida almacen
                    zMenuBL.CreateMenuOption(zInterfasAlmacen, "Póliza Salidas Almacén", "", "EXE", mDefaultCxCExe, "&USR &PASS SINF_ALMS", Nothing, "", m_AssemblyName)
                    ' Poliza entrada almacen # 2
                    zMenuBL.CreateMenuOption(zInterfasAlmacen, "Póliza Entradas Almacén #2", "", "EXE", mDefaultCxCExe, "&USR &PASS SINF_ALME#2", Nothing, "", m_AssemblyName)
                    ' Poliza salida almacen # 2
                    zMenuBL.CreateMenuOption(zInterfasAlmacen, "Póliza Salidas Almacén #2", "", "EXE", mDefaultCxCExe, "&USR &PASS SINF_ALMS#2", Nothing, "", m_AssemblyName)
                    ' Contabilizar polizas de ingresos
                    zMenuBL.CreateMenuOption(zInterfasWSHEId, "Contabilizar Pólizas Ingresos", "", "EXE", mDefaultCxCExe, "&USR &PASS SINF#4", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Cabinet_2_Check, Imaging.ImageFormat.Png), "", m_AssemblyName)

                    ' Mensual
                    Dim zMesualId As Integer = zMenuBL.CreateMenuItem(zMenuId, "Mensual", "", m_AssemblyName)
                    ' Apertura de mes
                    zMenuBL.CreateMenuOption(zMesualId, "Apertura De Mes", "", "EXE", mDefaultCxCExe, "&USR &PASS CIERRES APERTURA", Nothing, "", m_AssemblyName)
                    ' Cierre Mensual
                    zMenuBL.CreateMenuOption(zMesualId, "Cierre Mensual", "", "EXE", mDefaultCxCExe, "&USR &PASS CIERRES CIERRE", Nothing, "", m_AssemblyName)
                    ' Recálculo de Saldos
                    zMenuBL.CreateMenuOption(zMesualId, "Recalculo De Saldos", "", "EXE", mDefaultCxCExe, "&USR &PASS CIERRES RECALCULO", Nothing, "", m_AssemblyName)
                    ' Presupouesto
                    Dim zPresupuestoId As Integer = zMenuBL.CreateMenuItem(zMesualId, "Presupuesto", "", m_AssemblyName)
                    ' SINF#5 Captura de Presupuesto
                    zMenuBL.CreateMenuOption(zPresupuestoId, "Captura Presupuesto XLS", "", "EXE", mDefaultCxCExe, "&USR &PASS SINF#5", Nothing, "", m_AssemblyName)
                    ' Sube Excel Presupuesto
                    zMenuBL.CreateMenuOption(zPresupuestoId, "Subir XLS Presupuesto", "", "EXE", mDefaultCxCExe, "&USR &PASS SINF#6", Nothing, "", m_AssemblyName)
                    ' Capturar/Modificar Presupuesto
                    zMenuBL.CreateMenuOption(zPresupuestoId, "Captura/Modificar Presupuesto", "", "BOOK", zBook.GetId("ePresupuesto"), Nothing, "", m_AssemblyName)
                    ' Visualizar Presupuesto
                    zMenuBL.CreateMenuOption(zPresupuestoId, "Visualizar Presupuesto", "", "TABLA", zBook.GetId("ePresupuesto"), Nothing, "", m_AssemblyName)
                    ' Estadísticas
                    Dim zEstadíticasId As Integer = zMenuBL.CreateMenuItem(zMesualId, "Estadísticas", "", m_AssemblyName)
                    ' Captura de Estadísticas
                    zMenuBL.CreateMenuOption(zEstadíticasId, "Captura Estadísitcas", "", "EXE", mDefaultCxCExe, "&USR &PASS SINF#7", Nothing, "", m_AssemblyName)
                    'Contabilidad Electronica
                    Dim zContabilidadElectronicaId As Integer = zMenuBL.CreateMenuItem(zMesualId, "Contabilidad Electrónica", "", m_AssemblyName)
                    ' Genera XML.
                    zMenuBL.CreateMenuOption(zContabilidadElectronicaId, "Genera XML SAT", "", "EXE", mDefaultCxCExe, "&USR &PASS GENERAXML", Nothing, "", m_AssemblyName)
                    'Menu de Cuentas Contables
                    zMenuBL.CreateMenuOption(zContabilidadElectronicaId, "Configura Cat.Cuentas", "", "TABLA", zBook.GetId("eCuentaContable"), Nothing, "", m_AssemblyName)
                    'Menu de Tipo de Polizas
                    zMenuBL.CreateMenuOption(zContabilidadElectronicaId, "Configura TipoPólizas", "", "TABLA", zBook.GetId("eClaveBusqueda"), Nothing, "", m_AssemblyName)

                    ' REPORTES
                    zMenuId = zMenuBL.CreateMenuItem(zMenuparentId, "Reportes", "", m_AssemblyName)
                    'Reportes Internos
                    Dim zInternosId As Integer = zMenuBL.CreateMenuItem(zMenuId, "Operativos", "", m_AssemblyName)

                    'reportes mas usados
                    Dim zBalanzayAuxId As Integer = zMenuBL.CreateMenuItem(zInternosId, "Balanza y Auxiliares", "", m_AssemblyName)
                    ' Each report option stores the id that CLS_ReportBAL.GetId returns for a
                    ' report code. VerifySINF_Ribbon later looks up the caption, not the code, so
                    ' 'Balanza de Comprobación' and the other ribbon captions must stay identical
                    ' here.
                    Dim zBalanceGralId As Integer = zMenuBL.CreateMenuOption(zBalanzayAuxId, "Balanza de Comprobación", "", "REPORTE", zReportBAL.GetId("cxcBalanzaDeComprobacion"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Sharing, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    zMenuBL.CreateMenuOption(zBalanzayAuxId, "Auxiliar Mensual", "", "REPORTE", zReportBAL.GetId("cxcAuxiliarDeCuentas"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_Search, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    zMenuBL.CreateMenuOption(zBalanzayAuxId, "Auxiliar Anual", "", "REPORTE", zReportBAL.GetId("cxcAuxiliarDeCuentasAnual"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_Information, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    zMenuBL.CreateMenuOption(zBalanzayAuxId, "Auxiliar Mensual X Depto", "", "REPORTE", zReportBAL.GetId("cxcAuxiliarDeCuentasDepto"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_New, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    zMenuBL.CreateMenuOption(zBalanzayAuxId, "Auxiliar Anual X Depto", "", "REPORTE", zReportBAL.GetId("cxcAuxiliarDeCuentasAnioDepto"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_Information_2, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    zMenuBL.CreateMenuOption(zBalanzayAuxId, "Aux. Mensual X Depto y Nivel", "", "REPORTE", zReportBAL.GetId("cxcAuxiliarDeCuentasDeptoNivel"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_Information_2, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    zMenuBL.CreateMenuOption(zBalanzayAuxId, "Aux. Anual X Depto y Nivel", "", "REPORTE", zReportBAL.GetId("cxcAuxiliarDeCuentasAnioDeptoNivel"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_Information_2, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    zMenuBL.CreateMenuOption(zBalanzayAuxId, "Balanza de Comprobación Anual", "", "REPORTE", zReportBAL.GetId("cxcBalanzaDeComprobacionAnual"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Sharing, Imaging.ImageFormat.Png), "", m_AssemblyName)

                    ' Polizas
                    Dim zPolizasID As Integer = zMenuBL.CreateMenuItem(zInternosId, "Pólizas", "", m_AssemblyName)

                    ' The three Pólizas captions other than the UUID one are also ribbon entries
                    ' and are matched by this exact text.
                    zMenuBL.CreateMenuOption(zPolizasID, "Pólizas x Fecha", "", "REPORTE", zReportBAL.GetId("cxcPolizasxFecha"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Data_3_List_4, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    zMenuBL.CreateMenuOption(zPolizasID, "Pólizas x Fecha Resumida", "", "REPORTE", zReportBAL.GetId("cxcPolizasXFechaResumen"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Data_3_Table_2, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    zMenuBL.CreateMenuOption(zPolizasID, "Pólizas Resumida x Depto", "", "REPORTE", zReportBAL.GetId("cxcPolizasXFechaResumenDepto"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Data_3_Information_1, Imaging.ImageFormat.Png), "", m_AssemblyName)
                    zMenuBL.CreateMenuOption(zPolizasID, "Pólizas x Fecha Con UUID", "", "REPORTE", zReportBAL.GetId("cxcPolizasxFechaConUUID"), Nothing, "", m_AssemblyName)

                    ' These three report options sit directly under Operativos, not inside a
                    ' sub-item.
                    zMenuBL.CreateMenuOption(zInternosId, "Balance General", "", "REPORTE", zReportBAL.GetId("sinfBalanceGeneral"), Nothing, "", m_AssemblyName)
                    zMenuBL.CreateMenuOption(zInternosId, "Estado de Resultados", "", "REPORTE", zReportBAL.GetId("sinfEstadoDeResultados"), Nothing, "", m_AssemblyName)
                    zMenuBL.CreateMenuOption(zInternosId, "Estado de Resultados Vista X Depto", "", "REPORTE", zReportBAL.GetId("sinfEstadoDeResultadosXdepto"), Nothing, "", m_AssemblyName)

                    Dim zSaldosFlujoId As Integer = zMenuBL.CreateMenuItem(zInternosId, "Saldos y Flujo", "", m_AssemblyName)
                    zMenuBL.CreateMenuOption(zSaldosFlujoId, "Saldos Diario", "", "REPORTE", zReportBAL.GetId("sinfSaldosDiarios"), Nothing, "", m_AssemblyName)
                    ' Only the report code chooses the report; the caption 'Saldos Promedio' and
                    ' the code 'sinfSaldoAcumulado' are set independently.
                    zMenuBL.CreateMenuOption(zSaldosFlujoId, "Saldos Promedio", "", "REPORTE", zReportBAL.GetId("sinfSaldoAcumulado"), Nothing, "", m_AssemblyName)
                    zMenuBL.CreateMenuOption(zSaldosFlujoId, "Flujo Efectivo", "", "REPORTE", zReportBAL.GetId("REPORTEDEFLUJOCXC"), Nothing, "", m_AssemblyName)

                    'Reportes Gerenciales
                    Dim zGerencialesId As Integer = zMenuBL.CreateMenuItem(zMenuId, "Gerenciales", "", m_AssemblyName)

                    'Reportes Exclusivos del Cliente
                    Dim zExclusivosId As Integer = zMenuBL.CreateMenuItem(zMenuId, "Exclusivos del Cliente", "", m_AssemblyName)

                    'PRocesos
                    Dim zProcesosId As Integer = zMenuBL.CreateMenuItem(zMenuparentId, "Procesos", "", m_AssemblyName)
                    ' Actualiza niveles en el catalogo de cuentas
                    Dim zUpdateaNvlsID As Integer = zMenuBL.CreateMenuOption(zProcesosId, "Niveles en Catálogo de Cuentas", "", "PROC", zUpdLevCtaProcId, Nothing, "", m_AssemblyName)
                    'Verificación CheckaSINF
                    Dim zCheckSINFID As Integer = zMenuBL.CreateMenuOption(zProcesosId, "Verificación de CheckaSINF", "", "EXE", mDefaultCxCExe, "&USR &PASS CHK_SINF", Nothing, "", m_AssemblyName)
                    'SINFCHK SINF#0
                    Dim zSINFCHK0ID As Integer = zMenuBL.CreateMenuOption(zProcesosId, "Importar SINF a Minetra", "", "EXE", mDefaultCxCExe, "&USR &PASS SINF#0", Nothing, "", m_AssemblyName)

                    'Manuales y Videos
                    Dim zDocumentosVideoId As Integer = zMenuBL.CreateMenuItem(zMenuparentId, "Manuales y Videos", "", m_AssemblyName)

                    ' The CxC and CxP menus are verified only when the SINF root was built in this
                    ' call. A rerun with an existing root calls neither of them from here.
                    Dim zChk_BL As New CLS_ChkCxCBAL
                    zChk_BL.VerifyCxCMenu()

                    Dim zChkCxP_BL As New CLS_ChkCxP_BAL
                    zChkCxP_BL.VerifyCxPMenu()

                End If

            Catch ex As Exception
                ' Errors from any step, including the three tree checks and the capture lookup,
                ' surface with this prefix.
                Dim zMessage As String = String.Format("CLS_ChkSINFbal.Verify_SINFMenu: {0}", ex.Message)
                Console.WriteLine(zMessage)
                Throw New Exception(zMessage)
            End Try
        End Sub

        ''' <summary>
        ''' Creates the SINF ribbon once: a root node, an options child holding four menu options,
        ''' and a Reportes child holding eight report options. It then asks the CxC and CxP checkers
        ''' for their ribbons. If any ribbon row already has Description or ProgramCode 'SINF',
        ''' nothing is added, including the CxC and CxP ribbons.
        ''' </summary>
        Private Sub VerifySINF_Ribbon()
            Dim zConfigRibbonBL As New CLS_RibbonConfiguration
            ' Read before the Try, so an error here reaches the caller without this method's
            ' prefix.
            Dim zRibbonTable As DataTable = zConfigRibbonBL.GetSimpleTable
            Try
                ' The filter uses the literal 'SINF' rather than m_AssemblyName.
                Dim zTempRows As Array = zRibbonTable.Select("Description = 'SINF' or ProgramCode = 'SINF'")

                If zTempRows.Length <= 0 Then
                    'SINF
                    Dim zRibbonInfo As New CLS_RibbonConfigurationInfo
                    With zRibbonInfo
                        .Descripcion = m_AssemblyName
                        .ParentId = 0
                        .Order = 0
                        .ItemType = E_ItemType.Nodo_Padre
                        .ProgramCode = m_AssemblyName
                    End With

                    ' InsertParent returns the new node's id, which becomes ParentId for the next
                    ' level.
                    Dim zParenNodeSINF As Integer = zConfigRibbonBL.InsertParent(zRibbonInfo)

                    'SINF (Opciones)
                    zRibbonInfo = New CLS_RibbonConfigurationInfo()
                    With zRibbonInfo
                        .Descripcion = m_AssemblyName
                        .ParentId = zParenNodeSINF
                        .Order = 0
                        .ItemType = E_ItemType.Nodo_Hijo
                        .ProgramCode = m_AssemblyName
                    End With

                    ' The child node is also inserted through InsertParent; only its ItemType
                    ' Nodo_Hijo and its ParentId mark it as a child.
                    Dim zChildrenOptionsNode As Integer = zConfigRibbonBL.InsertParent(zRibbonInfo)

                    Dim zOptionsList As New List(Of String)
                    zOptionsList.Add("Contabilizar Pólizas Ingresos")
                    zOptionsList.Add("Captura de Pólizas")
                    zOptionsList.Add("Catálogo de Cuentas")
                    zOptionsList.Add("Departamentos Contables")

                    ' Read once and reused by both loops. It must already contain the options
                    ' Verify_SINFMenu created, because every caption below is looked up in it.
                    Dim zOptionsTable As DataTable = zConfigRibbonBL.GetOptionMenu

                    For Each option_ As String In zOptionsList
                        zRibbonInfo = New CLS_RibbonConfigurationInfo
                        ' Select returns every row whose Opcion equals the caption, and (0) takes
                        ' the first. When nothing matches, indexing the empty array throws, and
                        ' the whole setup rolls back.
                        Dim zRow As DataRow = zOptionsTable.Select(String.Format("Opcion = '{0}'", option_))(0)

                        ' Column 0 is read as the option id and column 1 as its display text, so
                        ' the column order of the GetOptionMenu table matters here.
                        Dim zOptionId As Integer = zRow(0)
                        Dim zDescripcionOpcion As String = zRow(1)

                        With zRibbonInfo
                            .Descripcion = zDescripcionOpcion
                            .ItemType = E_ItemType.Opcion
                            .MenuOptionId = zOptionId
                            .Order = 0
                            .ParentId = zChildrenOptionsNode
                            .ProgramCode = m_AssemblyName
                        End With
                        ' Every option is inserted with Order 0, so these inserts set no ordering
                        ' among siblings.
                        zConfigRibbonBL.InsertChild(zRibbonInfo)
                    Next

                    'Reportes
                    zRibbonInfo = New CLS_RibbonConfigurationInfo
                    With zRibbonInfo
                        .Descripcion = "Reportes"
                        .ParentId = zParenNodeSINF
                        .Order = 0
                        .ItemType = E_ItemType.Nodo_Hijo
                        .ProgramCode = m_AssemblyName
                    End With

                    ' zChildrenOptionsNode is reused for the Reportes node id, so the loop below
                    ' attaches its options to Reportes.
                    zChildrenOptionsNode = zConfigRibbonBL.InsertParent(zRibbonInfo)

                    Dim zOptionsListRep As New List(Of String)()
                    zOptionsListRep.Add("Balanza de Comprobación")
                    zOptionsListRep.Add("Auxiliar Mensual")
                    zOptionsListRep.Add("Auxiliar Anual")
                    zOptionsListRep.Add("Auxiliar Mensual X Depto")
                    zOptionsListRep.Add("Auxiliar Anual X Depto")
                    zOptionsListRep.Add("Pólizas x Fecha")
                    zOptionsListRep.Add("Pólizas x Fecha Resumida")
                    zOptionsListRep.Add("Pólizas Resumida x Depto")

                    For Each option_ As String In zOptionsListRep
                        zRibbonInfo = New CLS_RibbonConfigurationInfo
                        ' Same first-match lookup as the options loop. All eight report captions
                        ' must exist as menu options, or this line throws.
                        Dim zRow As DataRow = zOptionsTable.Select(String.Format("Opcion = '{0}'", option_))(0)

                        Dim zOptionId As Integer = zRow(0)
                        Dim zDescripcionOpcion As String = zRow(1)

                        With zRibbonInfo
                            .Descripcion = zDescripcionOpcion
                            .ItemType = E_ItemType.Opcion
                            .MenuOptionId = zOptionId
                            .Order = 0
                            .ParentId = zChildrenOptionsNode
                            .ProgramCode = m_AssemblyName
                        End With
                        zConfigRibbonBL.InsertChild(zRibbonInfo)
                    Next

                    ' The CxC and CxP ribbons are verified only in the branch that just created
                    ' the SINF ribbon.
                    Dim zCxcTaskBL As New CLS_ChkCxCBAL
                    zCxcTaskBL.VerifyCxCRibbon()

                    Dim zCxpTaskBL As New CLS_ChkCxP_BAL
                    zCxpTaskBL.VerifyCxPRibbon()

                End If
            Catch ex As Exception
                ' Errors are logged and rethrown under the prefix 'CLS_ChkCxPBAL.VerifyCxPRibbon',
                ' which is the text to look for in console output from this method.
                Dim zMessage As String = String.Format("CLS_ChkCxPBAL.VerifyCxPRibbon: {0}", ex.Message)
                Console.WriteLine(zMessage)
                Throw New Exception(zMessage)
            End Try
        End Sub

        ''' <summary>
        ''' Seeds default rows for ten catalogs in a fixed order inside one Try. The first failure
        ''' skips the remaining seeds and is rethrown with this method's prefix.
        ''' </summary>
        Private Sub InsertaRegistrosDefault()
            Try
                Dim zTipoMovimientosBL As New CLS_TipoMovimientosBAL
                zTipoMovimientosBL.InsertaRegistrosDefault()

                Dim zClaveBusquedaBL As New CLS_ClaveBusquedaBAL
                zClaveBusquedaBL.InsertaRegistrosDefault()

                Dim zDepartamentoBL As New CLS_DepartamentoBAL
                zDepartamentoBL.InsertaRegistrosDefault()

                Dim zMesesBL As New CLS__MesesBAL
                zMesesBL.InsertaRegistrosDefault()

                ' Years are seeded again later by InsertaRegistrosDefault_EF, through a separate
                ' CLS_AniosBAL.
                Dim zAniosBL As New CLS_AniosBAL
                zAniosBL.InsertaRegistrosDefault()

                Dim ztipoDeCuentaBL As New CLS_TiposDeCuentaBAL
                ztipoDeCuentaBL.InsertaRegistrosDefault()

                Dim zImportarPoliza As New CLS_ConfigImportaPolizaBAL
                ' The import configuration is the only seed that receives a key: ClavePolizaSINF,
                ' the same one used for the policy capture.
                zImportarPoliza.InsertaRegistrosDefault(ClavePolizaSINF)

                Dim zBancosBL As New CLS_BankBAL
                zBancosBL.InsertaRegistrosDefault()

                Dim zDiasCreditoBL As New CLS_DiasCreditoBAL
                zDiasCreditoBL.InsertaRegistrosDefault()

                Dim zTipoTransferenciaBL As New CLS_TipoTransferenciaBAL
                zTipoTransferenciaBL.InsertaRegistrosDefault()

            Catch ex As Exception
                Dim zMessage As String = String.Format("CLS_ChkSINFbal.InsertaRegistrosDefault: {0}", ex.Message)
                Console.WriteLine(zMessage)
                Throw New Exception(zMessage)
            End Try
        End Sub

        ''' <summary>
        ''' Rewrites the parameter string of two existing SINF EXE options, matched by caption.
        ''' 'Configuración General' goes from '&amp;USR &amp;PASS CONFIG' to '&amp;USR &amp;PASS
        ''' CG', and 'Config. General BackOffice' goes from '&amp;USR &amp;PASS CONFIGGUARDATA' to
        ''' '&amp;USR &amp;PASS CONFIG'. Each UPDATE also requires the old value, so rows that
        ''' already hold the new value are left alone, and a rerun changes nothing.
        ''' </summary>
        Private Sub RepairMenu()
            Try
                Dim zBulder As New Text.StringBuilder
                ' After the second statement the BackOffice row also holds '&USR &PASS CONFIG'.
                ' The caption filter on this first statement is what stops a later run from
                ' turning that row into CG.
                zBulder.AppendLine("UPDATE dbDBFILE01 set PARAM01='&USR &PASS CG'")
                zBulder.AppendLine("FROM dbDBFILE01 as f inner join dbNIVMEN00 as m on f.idpadre01=m.id")
                ' PROGRAMCODE00 and ProgramCode are both compared with the literal 'SINF', not
                ' with m_AssemblyName.
                zBulder.AppendLine("WHERE PROGRAMCODE00='SINF' AND ProgramCode ='SINF'")
                ' TIPO01=1 and the caption text must match what Verify_SINFMenu passes to
                ' CreateMenuOption for these two options.
                zBulder.AppendLine("AND TIPO01=1 AND PARAM01 = '&USR &PASS CONFIG' AND OPCION00='Configuración General'")

                zBulder.AppendLine("UPDATE dbDBFILE01 set PARAM01='&USR &PASS CONFIG'")
                zBulder.AppendLine("FROM dbDBFILE01 as f inner join dbNIVMEN00 as m on f.idpadre01=m.id")
                zBulder.AppendLine("WHERE PROGRAMCODE00='SINF' AND ProgramCode ='SINF'")
                zBulder.AppendLine("AND TIPO01=1 AND PARAM01 = '&USR &PASS CONFIGGUARDATA' AND OPCION00='Config. General BackOffice'")


                ' Both UPDATEs go in one batch on CONFIG.EstuderConnectionString. The catch keeps
                ' only the message, prefixed with 'RepairMenu', and unlike the other helpers it
                ' writes nothing to the console.
                SqlHelper.ExecuteNonQuery(zBulder.ToString, CONFIG.EstuderConnectionString)
            Catch ex As Exception
                Throw New Exception(String.Format("RepairMenu: {0}", ex.Message))
            End Try
        End Sub

#End Region

#Region "EF"
        ''' <summary>
        ''' Builds the Estados Financieros menu once, using the title as the caption of the root and
        ''' as the program code of every item. Unlike Verify_SINFMenu, it finds an existing root by
        ''' OptionName plus ParentId 0, so a root with this caption under any program code blocks
        ''' the build.
        ''' </summary>
        Private Sub Verify_EFMenu()
            Dim zMenutitle As String = "Estados Financieros"
            Try
                Dim zMenuInfo = New CLS_MenuInfo
                zMenuInfo.OptionName = zMenutitle
                zMenuInfo.ParentId = 0
                Dim zMenuBL = New CLS_MENU
                Dim zMenuInfoList As List(Of CLS_MenuInfo) = zMenuBL.FindBy(zMenuInfo)

                ' Nothing or an empty list means the root is missing.
                If zMenuInfoList Is Nothing OrElse zMenuInfoList.Count = 0 Then
                    Dim zMenuId As Integer
                    Dim zMenuparentId As Integer

                    ' The root takes the title both as caption and as program code, so the FindBy
                    ' check on OptionName matches it on the next run.
                    zMenuparentId = zMenuBL.CreateMenuItem(0, zMenutitle, "", zMenutitle)

                    Dim zBook = New CLS_Book

                    'CIERRE MENSUAL
                    zMenuId = zMenuBL.CreateMenuItem(zMenuparentId, "Cierre Mensual", "", zMenutitle)
                    ' The options here launch three different executables named by literals; the
                    ' SINF ones use 'SINF.EXE' rather than mDefaultCxCExe.
                    zMenuBL.CreateMenuOption(zMenuId, "Importa Info. Contpaq - Minetra", "", "EXE", "AldeviaNL.EXE", "&USR &PASS CONTPAQ", Nothing, "", zMenutitle)
                    zMenuBL.CreateMenuOption(zMenuId, "Importa Info. BackOffice - EF", "", "EXE", "SINF.EXE", "&USR &PASS EF_CIERRE", Nothing, "", zMenutitle)
                    zMenuBL.CreateMenuOption(zMenuId, "Importa Info. SINF [DOS] - Minetra", "", "EXE", "SINF.EXE", "&USR &PASS X", Nothing, "", zMenutitle)
                    ' 'Recalcula Mes Balanza' and the three options under the second Estados
                    ' Financieros item all pass '&USR &PASS EF_X', so they start the executable
                    ' with identical parameters.
                    zMenuBL.CreateMenuOption(zMenuId, "Recalcula Mes Balanza", "", "EXE", "SINF.EXE", "&USR &PASS EF_X", Nothing, "", zMenutitle)
                    zMenuBL.CreateMenuOption(zMenuId, "Genera Archivos Excel", "", "EXE", "PrismaDashBoards.EXE", "&USR &PASS AE", Nothing, "", zMenutitle)

                    ' Utilerias 
                    Dim zUtileriasOptionId As Integer = zMenuBL.CreateMenuItem(zMenuId, "Utilerías", "", zMenutitle)
                    zMenuBL.CreateMenuOption(zUtileriasOptionId, "Recontruye Catálogo Maestro EF", "BackOffice-Minetra", "EXE", "SINF.EXE", "&USR &PASS EF_CATMAESTR", Nothing, "", zMenutitle)
                    zMenuBL.CreateMenuOption(zUtileriasOptionId, "Recontruye Catálogo Maestro", "Interfasado Contpaq", "EXE", "PrismaDashBoards.EXE", "&USR &PASS AF", Nothing, "", zMenutitle)


                    'ESTADOS FINANCIEROS
                    zMenuId = zMenuBL.CreateMenuItem(zMenuparentId, "Estados Financieros", "", zMenutitle)
                    zMenuBL.CreateMenuOption(zMenuId, "Estado de Resultados", "", "EXE", "SINF.EXE", "&USR &PASS EF_X", Nothing, "", zMenutitle)
                    zMenuBL.CreateMenuOption(zMenuId, "Balance General", "", "EXE", "SINF.EXE", "&USR &PASS EF_X", Nothing, "", zMenutitle)

                    zMenuBL.CreateMenuOption(zMenuId, "<Todos EF y Anexos>", "", "EXE", "SINF.EXE", "&USR &PASS EF_X", Nothing, "", zMenutitle)

                End If

            Catch ex As Exception
                Dim zMessage As String = String.Format("CLS_ChkSINFbal.Verify_EFMenu: {0}", ex.Message)
                Console.WriteLine(zMessage)
                Throw New Exception(zMessage)
            End Try
        End Sub

        ''' <summary>
        ''' Seeds five catalogs used by the EF side in one Try, stopping at the first failure. Years
        ''' go through InsertaRegistrosDefault a second time here, on a new CLS_AniosBAL.
        ''' </summary>
        Private Sub InsertaRegistrosDefault_EF()
            Try
                Dim zAniosBL As New CLS_AniosBAL
                zAniosBL.InsertaRegistrosDefault()

                Dim zEmpresasBL As New CLS_EmpresasBAL
                zEmpresasBL.InsertaRegistrosDefault()

                Dim zTipoDatosBAL As New CLS_TipoDeDatosBAL
                zTipoDatosBAL.InsertaRegistrosDefault()

                Dim zFormulasTempoBAL As New CLS_FormulasTempoBAL
                zFormulasTempoBAL.InsertaRegistrosDefault()

                Dim zBackOffice_BL As New CLS_BackOffice_ConfigBAL
                zBackOffice_BL.InsertaRegistrosDefault

            Catch ex As Exception
                Dim zMessage As String = String.Format("CLS_ChkSINFbal.InsertaRegistrosDefault_EF: {0}", ex.Message)
                Console.WriteLine(zMessage)
                Throw New Exception(zMessage)
            End Try
        End Sub

        ''' <summary>
        ''' Verifies nine PHR book structures built from the template of the 'SubirDatosPHR' book.
        ''' Each uses one of the codes 'R', 'P' and 'H', 'E001' as the fourth argument, and a year.
        ''' With Date.Now.Year equal to Y the years are Y, Y+1 and Y−1, giving 3 × 3 = 9
        ''' GetBookStructure and VerifyBookStruct pairs.
        ''' </summary>
        Private Sub Create_sinfEF_BooksPHR()
            Try
                Dim zBookDatosPHRBL As New CLS_BookDatosPHRbal
                Dim zBookBL As New CLS_Book
                ' The new object is replaced by the first GetBookStructure result; this variable
                ' just carries each structure to VerifyBookStruct.
                Dim zBookStructInfo As New CLS_BookStructure

                Dim zEF_PHR_BookTitle As String = "SubirDatosPHR"
                ' TemplateId is read with no Nothing check. If GetBook returns Nothing, the
                ' resulting NullReferenceException is wrapped with this method's prefix.
                Dim zPhrBookInfo As CLS_BookInfo = New CLS_Book().GetBook(zEF_PHR_BookTitle)
                Dim zTemplateCode As String = zPhrBookInfo.TemplateId

                zBookStructInfo = zBookDatosPHRBL.GetBookStructure(m_AssemblyName, zTemplateCode, "R", "E001", Date.Now.Year)
                zBookBL.VerifyBookStruct(zBookStructInfo)
                zBookStructInfo = zBookDatosPHRBL.GetBookStructure(m_AssemblyName, zTemplateCode, "P", "E001", Date.Now.Year)
                zBookBL.VerifyBookStruct(zBookStructInfo)
                zBookStructInfo = zBookDatosPHRBL.GetBookStructure(m_AssemblyName, zTemplateCode, "H", "E001", Date.Now.Year)
                zBookBL.VerifyBookStruct(zBookStructInfo)

                ' The next year's three structures, in the same R, P, H order.
                zBookStructInfo = zBookDatosPHRBL.GetBookStructure(m_AssemblyName, zTemplateCode, "R", "E001", Date.Now.Year + 1)
                zBookBL.VerifyBookStruct(zBookStructInfo)
                zBookStructInfo = zBookDatosPHRBL.GetBookStructure(m_AssemblyName, zTemplateCode, "P", "E001", Date.Now.Year + 1)
                zBookBL.VerifyBookStruct(zBookStructInfo)
                zBookStructInfo = zBookDatosPHRBL.GetBookStructure(m_AssemblyName, zTemplateCode, "H", "E001", Date.Now.Year + 1)
                zBookBL.VerifyBookStruct(zBookStructInfo)

                ' The previous year's three structures. Each year is written out as separate
                ' calls, so changing the year window means editing these blocks.
                zBookStructInfo = zBookDatosPHRBL.GetBookStructure(m_AssemblyName, zTemplateCode, "R", "E001", Date.Now.Year - 1)
                zBookBL.VerifyBookStruct(zBookStructInfo)
                zBookStructInfo = zBookDatosPHRBL.GetBookStructure(m_AssemblyName, zTemplateCode, "P", "E001", Date.Now.Year - 1)
                zBookBL.VerifyBookStruct(zBookStructInfo)
                zBookStructInfo = zBookDatosPHRBL.GetBookStructure(m_AssemblyName, zTemplateCode, "H", "E001", Date.Now.Year - 1)
                zBookBL.VerifyBookStruct(zBookStructInfo)


            Catch ex As Exception
                ' Errors surface under the prefix 'CLS_ChkSINFbal.CrearTripletaBooksPHR', which is
                ' the text to search for in console output.
                Dim zMessage As String = String.Format("CLS_ChkSINFbal.CrearTripletaBooksPHR: {0}", ex.Message)
                Console.WriteLine(zMessage)
                Throw New Exception(zMessage)
            End Try
        End Sub


#End Region

#Region "StoreProcedures"

        ''' <summary>
        ''' Stores the T-SQL text from GetStoreProcedure as the procedure entry with code
        ''' 'eCuentaFlujoCode' and name 'eCuentaFlujo'. An entry found by that code is updated in
        ''' place. A missing entry, or one with Id 0 or less, is replaced by a new object. Code,
        ''' Name and the text are set on both paths, overwriting any stored values.
        ''' </summary>
        Private Sub CreateCuentaFlujoProcedure()
            Dim zProcedureBL As New CLS_ProceduresDbBAL
            Dim ZProcedureInfo As CLS_ProceduresDbInfo = zProcedureBL.GetEntityObjects("eCuentaFlujoCode")

            If ZProcedureInfo Is Nothing OrElse ZProcedureInfo.Id <= 0 Then
                ZProcedureInfo = New CLS_ProceduresDbInfo
            End If

            With ZProcedureInfo
                .Code = "eCuentaFlujoCode"
                .Name = "eCuentaFlujo"
                .StoredProcedure = GetStoreProcedure()
            End With
            ' There is no Try here, so an exception from Save goes straight to
            ' ExecuteAssemblyBookStructure's catch and rolls back.
            zProcedureBL.Save(ZProcedureInfo)
        End Sub

        ''' <summary>
        ''' Builds, but does not run, a T-SQL batch that fills the level columns of ECUENTAFLUJO. A
        ''' cursor walks the rows, and for each one Part 1 writes the row's own description and key
        ''' into TextoNivelN and NivelN, where N is its NivelSum. Part 2 then copies levels 1 to N−1
        ''' from its parent. The function is declared without As, so it returns Object, holding the
        ''' StringBuilder text.
        ''' </summary>
        Private Function GetStoreProcedure()
            Dim zString As New Text.StringBuilder

            With zString
                .AppendLine("DECLARE")
                .AppendLine("@Num_Doc Int,")
                .AppendLine("@NivelSum Int,")
                .AppendLine("@Descripcion Nvarchar(255),")
                .AppendLine("@CveCtaContable Int")
                .AppendLine("")
                .AppendLine("DECLARE FillCtaInfo CURSOR FOR")
                .AppendLine("")
                .AppendLine("SELECT  Num_Doc, NivelSum, Descripcion, CveCtaContable")
                .AppendLine("FROM ecuentaflujo")
                ' Rows with num_doc of 0 or less are never fetched, so none of the UPDATEs, which
                ' all filter on the fetched num_doc, ever target them.
                .AppendLine("where num_doc > 0")
                .AppendLine("ORDER BY NivelSum, CveCtaContable")
                .AppendLine("")
                .AppendLine("OPEN FillCtaInfo")
                ' FETCH and WHILE share one line. The body repeats while @@FETCH_STATUS is 0, and
                ' the FETCH at the end of the body advances the cursor.
                .AppendLine("FETCH FillCtaInfo INTO  @Num_Doc, @NivelSum, @Descripcion, @CveCtaContable  WHILE (@@FETCH_STATUS = 0 ) BEGIN")
                .AppendLine("")
                .AppendLine("--- PARTE 1")
                ' The column names depend on the level number, so the UPDATE has to be dynamic
                ' SQL. Example: Num_Doc 12, NivelSum 3, CveCtaContable 1500 and Descripcion Bank's
                ' give UPDATE ECUENTAFLUJO SET TextoNivel3 = 'Bank''s', Nivel3 = '1500' where
                ' num_doc = 12.
                .AppendLine("Declare @TextoNivel nvarchar(100); set @TextoNivel = 'TextoNivel'+ convert(nvarchar(50),@NivelSum);")
                .AppendLine("Declare @NivelCuenta nvarchar(50); set @NivelCuenta = 'Nivel'+ convert(nvarchar(50),@NivelSum);")
                .AppendLine("Declare @Sql nvarchar(max);")
                ' REPLACE doubles every apostrophe in the description so it stays inside the
                ' quoted literal. The key is converted to nvarchar and written quoted as well.
                .AppendLine("set @Sql = N'UPDATE ECUENTAFLUJO SET ' + @TextoNivel + N' = ''' + REPLACE(@Descripcion, '''', '''''') + N''', ' + @NivelCuenta +")
                .AppendLine("N' = ''' + convert(nvarchar(50),@CveCtaContable) + N''' where num_doc =  ' + convert(nvarchar(50), @Num_Doc);")
                .AppendLine("exec(@Sql)")

                .AppendLine("---PARTE 2")
                ' The parent is the row with the largest CveCtaContable below the current key
                ' among rows of lower NivelSum. Example: the current key is 1520 at level 3, and
                ' rows 1000 (level 1), 1500 (level 2) and 1510 (level 3) exist; 1510 fails the
                ' level test, so 1500 is chosen. This search is not limited to num_doc > 0.
                .AppendLine("SELECT TOP 1 * INTO #TMP FROM ECUENTAFLUJO WHERE CVECTACONTABLE < @CveCtaContable AND NIVELSUM < @NivelSum ORDER BY CVECTACONTABLE DESC;")
                .AppendLine("")
                .AppendLine("DECLARE @TXNIVEL1 NVARCHAR(100); DECLARE @TXNIVEL2 NVARCHAR(100); DECLARE @TXNIVEL3 NVARCHAR(100);")
                .AppendLine("DECLARE @TXNIVEL4 NVARCHAR(100); DECLARE @TXNIVEL5 NVARCHAR(100); DECLARE @TXNIVEL6 NVARCHAR(100);")
                .AppendLine("DECLARE @TXNIVEL7 NVARCHAR(100); DECLARE @TXNIVEL8 NVARCHAR(100);")
                .AppendLine("")
                .AppendLine("DECLARE @NIVCTA1 NVARCHAR(50); DECLARE @NIVCTA2 NVARCHAR(50); DECLARE @NIVCTA3 NVARCHAR(50);")
                .AppendLine("DECLARE @NIVCTA4 NVARCHAR(50); DECLARE @NIVCTA5 NVARCHAR(50); DECLARE @NIVCTA6 NVARCHAR(50);")
                .AppendLine("DECLARE @NIVCTA7 NVARCHAR(50); DECLARE @NIVCTA8 NVARCHAR(50);")
                ' T-SQL keeps a variable's value across loop passes even though DECLARE sits
                ' inside the loop, and SELECT @x = col from an empty #TMP leaves @x unchanged.
                ' These resets stop a previous row's parent values from being copied when no
                ' parent is found.
                .AppendLine("SELECT @TXNIVEL1 = NULL, @TXNIVEL2 = NULL, @TXNIVEL3 = NULL, @TXNIVEL4 = NULL, @TXNIVEL5 = NULL, @TXNIVEL6 = NULL, @TXNIVEL7 = NULL, @TXNIVEL8 = NULL;")
                .AppendLine("SELECT @NIVCTA1 = NULL, @NIVCTA2 = NULL, @NIVCTA3 = NULL, @NIVCTA4 = NULL, @NIVCTA5 = NULL, @NIVCTA6 = NULL, @NIVCTA7 = NULL, @NIVCTA8 = NULL;")
                ' Level N copies levels 1 to N-1 from the parent, and branches exist for levels 2
                ' to 8. The values copied are whatever the parent row holds at that moment in the
                ' loop. The cursor's SELECT orders by NivelSum, so a parent is filled before its children.
                .AppendLine("IF (@NivelSum = 2) BEGIN")
                ' When no parent was found the variables stay NULL, so @Sql becomes NULL under the
                ' default null-concatenation setting and exec runs nothing; the row keeps only its
                ' Part 1 values. The same happens when any copied parent value is NULL. Level 1
                ' rows have no branch and receive only Part 1.
                .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP; SELECT  @NIVCTA1 = NIVEL1 FROM #TMP;")
                .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + REPLACE(@TXNIVEL1, '''', '''''') + N'''' + ', NIVEL1 = ''' + @NIVCTA1 + N'''' + ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
                .AppendLine("exec (@Sql)")
                .AppendLine("END")
                ' Level 3 copies two text columns and two key columns from the parent. Each
                ' further branch adds one more pair, up to seven pairs for level 8.
                .AppendLine("IF (@NivelSum = 3) BEGIN")
                .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP; SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;")
                .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; ")
                .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + REPLACE(@TXNIVEL1, '''', '''''') + N'''' + ', TEXTONIVEL2 = ''' + REPLACE(@TXNIVEL2, '''', '''''') + N''''+ ', NIVEL1 = ''' + @NIVCTA1 + N''''")
                .AppendLine("+ ', NIVEL2 = ''' + @NIVCTA2 + N'''' + ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
                .AppendLine("exec (@Sql)")
                .AppendLine("END")
                .AppendLine("IF (@NivelSum = 4) BEGIN")
                .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP; SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP; SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;")
                .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT @NIVCTA2 = NIVEL2 FROM #TMP; SELECT @NIVCTA3 = NIVEL3 FROM #TMP;")
                .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + REPLACE(@TXNIVEL1, '''', '''''') + N'''' + ', TEXTONIVEL2 = ''' + REPLACE(@TXNIVEL2, '''', '''''') + N'''' + ', TEXTONIVEL3 = ''' + REPLACE(@TXNIVEL3, '''', '''''') + N''''")
                .AppendLine("+ ', NIVEL1 = ''' + @NIVCTA1 + N'''' + ', NIVEL2 = ''' + @NIVCTA2 + N'''' + ', NIVEL3 = ''' + @NIVCTA3 + N''''")
                .AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
                .AppendLine("exec (@Sql)")
                .AppendLine("END")
                .AppendLine("IF (@NivelSum = 5) BEGIN")
                .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP;SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;SELECT  @TXNIVEL4 = TEXTONIVEL4 FROM #TMP;")
                .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT @NIVCTA2 = NIVEL2 FROM #TMP; SELECT @NIVCTA3 = NIVEL3 FROM #TMP; SELECT @NIVCTA4 = NIVEL4 FROM #TMP;  ")
                .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + REPLACE(@TXNIVEL1, '''', '''''') + N'''' + ', TEXTONIVEL2 = ''' + REPLACE(@TXNIVEL2, '''', '''''') + N'''' + ', TEXTONIVEL3 = ''' + REPLACE(@TXNIVEL3, '''', '''''') + N''''")
                .AppendLine("+ ', TEXTONIVEL4 = ''' + REPLACE(@TXNIVEL4, '''', '''''') + N''''")
                .AppendLine("+ ', NIVEL1 = ''' + @NIVCTA1 + N'''' + ', NIVEL2 = ''' + @NIVCTA2 + N'''' + ', NIVEL3 = ''' + @NIVCTA3 + N'''' + ', NIVEL4 = ''' + @NIVCTA4 + N''''")
                .AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
                .AppendLine("exec (@Sql)")
                .AppendLine("END")
                .AppendLine("IF (@NivelSum = 6) BEGIN")
                .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP;SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;SELECT  @TXNIVEL4 = TEXTONIVEL4 FROM #TMP;")
                .AppendLine("SELECT  @TXNIVEL5 = TEXTONIVEL5 FROM #TMP;")
                .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; SELECT  @NIVCTA3 = NIVEL3 FROM #TMP; SELECT  @NIVCTA4 = NIVEL4 FROM #TMP; ")
                .AppendLine("SELECT  @NIVCTA5 = NIVEL5 FROM #TMP; ")
                .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + REPLACE(@TXNIVEL1, '''', '''''') + N'''' + ', TEXTONIVEL2 = ''' + REPLACE(@TXNIVEL2, '''', '''''') + N'''' + ', TEXTONIVEL3 = ''' + REPLACE(@TXNIVEL3, '''', '''''') + N''''")
                .AppendLine("+ ', TEXTONIVEL4 = ''' + REPLACE(@TXNIVEL4, '''', '''''') + N'''' + ', TEXTONIVEL5 = ''' + REPLACE(@TXNIVEL5, '''', '''''') + N''''")
                .AppendLine("+ ', NIVEL1 = ''' + @NIVCTA1 + N'''' + ', NIVEL2 = ''' + @NIVCTA2 + N''''+ ', NIVEL3 = ''' + @NIVCTA3 + N''''+ ', NIVEL4 = ''' + @NIVCTA4 + N'''' + ', NIVEL5 = ''' + @NIVCTA5 + N''''")
                .AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
                .AppendLine("exec (@Sql)")
                .AppendLine("END")
                .AppendLine("IF (@NivelSum = 7) BEGIN")
                .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP;SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;SELECT  @TXNIVEL4 = TEXTONIVEL4 FROM #TMP;")
                .AppendLine("SELECT  @TXNIVEL5 = TEXTONIVEL5 FROM #TMP;SELECT  @TXNIVEL6 = TEXTONIVEL6 FROM #TMP;")
                .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; SELECT  @NIVCTA3 = NIVEL3 FROM #TMP; SELECT  @NIVCTA4 = NIVEL4 FROM #TMP; ")
                .AppendLine("SELECT  @NIVCTA5 = NIVEL5 FROM #TMP; SELECT  @NIVCTA6 = NIVEL6 FROM #TMP; ")
                .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET'+ ' TEXTONIVEL1 = ''' + REPLACE(@TXNIVEL1, '''', '''''') + N''''+ ', TEXTONIVEL2 = ''' + REPLACE(@TXNIVEL2, '''', '''''') + N''''+ ', TEXTONIVEL3 = ''' + REPLACE(@TXNIVEL3, '''', '''''') + N''''")
                .AppendLine("+ ', TEXTONIVEL4 = ''' + REPLACE(@TXNIVEL4, '''', '''''') + N''''+ ', TEXTONIVEL5 = ''' + REPLACE(@TXNIVEL5, '''', '''''') + N''''+ ', TEXTONIVEL6 = ''' + REPLACE(@TXNIVEL6, '''', '''''') + N''''")
                .AppendLine("+ ', NIVEL1 = ''' + @NIVCTA1 + N''''+ ', NIVEL2 = ''' + @NIVCTA2 + N''''+ ', NIVEL3 = ''' + @NIVCTA3 + N''''+ ', NIVEL4 = ''' + @NIVCTA4 + N''''")
                .AppendLine("+ ', NIVEL5 = ''' + @NIVCTA5 + N''''+ ', NIVEL6 = ''' + @NIVCTA6 + N''''")
                .AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
                .AppendLine("exec (@Sql)")
                .AppendLine("END")
                .AppendLine("IF (@NivelSum = 8) BEGIN")
                .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP;SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;SELECT  @TXNIVEL4 = TEXTONIVEL4 FROM #TMP;")
                .AppendLine("SELECT  @TXNIVEL5 = TEXTONIVEL5 FROM #TMP;SELECT  @TXNIVEL6 = TEXTONIVEL6 FROM #TMP;SELECT  @TXNIVEL7 = TEXTONIVEL7 FROM #TMP;")
                .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; SELECT  @NIVCTA3 = NIVEL3 FROM #TMP; SELECT  @NIVCTA4 = NIVEL4 FROM #TMP; ")
                .AppendLine("SELECT  @NIVCTA5 = NIVEL5 FROM #TMP; SELECT  @NIVCTA6 = NIVEL6 FROM #TMP; SELECT  @NIVCTA7 = NIVEL7 FROM #TMP; ")
                .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET'+ ' TEXTONIVEL1 = ''' + REPLACE(@TXNIVEL1, '''', '''''') + N''''+ ', TEXTONIVEL2 = ''' + REPLACE(@TXNIVEL2, '''', '''''') + N''''+ ', TEXTONIVEL3 = ''' + REPLACE(@TXNIVEL3, '''', '''''') + N''''")
                .AppendLine("+ ', TEXTONIVEL4 = ''' + REPLACE(@TXNIVEL4, '''', '''''') + N''''+ ', TEXTONIVEL5 = ''' + REPLACE(@TXNIVEL5, '''', '''''') + N''''+ ', TEXTONIVEL6 = ''' + REPLACE(@TXNIVEL6, '''', '''''') + N''''")
                .AppendLine("+ ', TEXTONIVEL7 = ''' + REPLACE(@TXNIVEL7, '''', '''''') + N''''")
                .AppendLine("+ ', NIVEL1 = ''' + @NIVCTA1 + N'''' + ', NIVEL2 = ''' + @NIVCTA2 + N''''+ ', NIVEL3 = ''' + @NIVCTA3 + N''''+ ', NIVEL4 = ''' + @NIVCTA4 + N''''")
                .AppendLine("+ ', NIVEL5 = ''' + @NIVCTA5 + N''''+ ', NIVEL6 = ''' + @NIVCTA6 + N''''+ ', NIVEL7 = ''' + @NIVCTA7 + N''''")
                .AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
                .AppendLine("exec (@Sql)")
                .AppendLine("END")
                ' Dropped on every pass because SELECT ... INTO fails when the table already
                ' exists; the next row's Part 2 creates it again.
                .AppendLine("DROP TABLE #TMP;")

                ' Moves to the next row. Once the cursor is exhausted, @@FETCH_STATUS is no longer
                ' 0 and the loop ends.
                .AppendLine("FETCH FillCtaInfo INTO  @Num_Doc, @NivelSum, @Descripcion, @CveCtaContable;")
                .AppendLine("END")
                ' Closing and deallocating frees the name FillCtaInfo, so the cursor can be
                ' declared again the next time this text runs on the same connection.
                .AppendLine("CLOSE FillCtaInfo")
                .AppendLine("DEALLOCATE FillCtaInfo")
            End With
            ' The builder's text is the value that CreateCuentaFlujoProcedure saves as
            ' StoredProcedure.
            Return zString.ToString
        End Function

#End Region

    End Class
End Namespace
