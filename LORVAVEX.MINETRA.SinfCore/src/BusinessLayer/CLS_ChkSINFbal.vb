' Installs and checks the SINF accounting module inside one connection and transaction scope.
' ExecuteAssemblyBookStructure opens the connections and calls the base implementation. It then
' runs a long fixed sequence of default-record inserts, field helps, SQL scripts, reports, menus,
' ribbon entries and permission checks, and commits only at the end. GetDefaultBookStruct supplies
' the module's book structures, most of them under the SINF program code. The menu and ribbon
' methods build their trees only when the root entries are missing, and the ribbon step finds its
' targets by the option labels the menu step wrote, so it must run after it.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer.CLS_CONFIG
Imports LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.CLS_Moneda_BAL
Imports LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityObjects.CLS_Moneda_INFO
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Sinf
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf
Imports LORVAVEX.PROCNASA.Clases
Imports LORVAVEX.PROCNASA.Clases.CLS_CONFIG


Namespace BusinessLayer
''' <summary>
''' Inherits CLS_AssemblyStructure and overrides its name, description, icon, URL, book-structure
''' list and install entry point. The program code m_AssemblyName ties together the menus, the
''' ribbon, the accounting-system record and the books created here.
''' </summary>
Public Class CLS_ChkSINFbal
    Inherits CoreFoundation.eBook.BusinessLayer.CLS_AssemblyStructure

    ''' <summary>
    ''' Program code used for menu rows, ribbon rows, the accounting-system lookup and the owner of
    ''' most book structures. VerifySINF_Ribbon's row filter and RepairMenu's SQL spell 'SINF' as a
    ''' literal instead of reading this constant, so a rename has to touch those strings too.
    ''' </summary>
    Private Const m_AssemblyName As String = "SINF"
    ''' <summary>
    ''' Read only by GetAssemblyDescription in this class.
    ''' </summary>
    Private Const m_AssemblyDescription As String = "Sistema de Información Financiera"
    ''' <summary>
    ''' Executable that most EXE options in the SINF menu launch. Verify_EFMenu writes its
    ''' executable names as literals, so changing this constant does not reach the Financial
    ''' Statements options.
    ''' </summary>
    Const mDefaultCxCExe = "Sinf.exe"
    ''' <summary>
    ''' Set by the caller before ExecuteAssemblyBookStructure. It is copied onto
    ''' CLS_CuentaContableBAL in Verify_SINFMenu and onto CLS_SemaphoreBAL before the default
    ''' semaphore configuration is requested.
    ''' </summary>
    Public ApplicationPath As String = ""

    ''' <summary>
    ''' Key of the policy capture configuration. ExecuteAssemblyBookStructure creates the
    ''' configuration under it, InsertaRegistrosDefault passes it to the import-policy defaults, and
    ''' Verify_SINFMenu reads it back and throws if nothing is found, so all three uses must agree.
    ''' </summary>
    Const ClavePolizaSINF As String = "PolizaCxC"
    ''' <summary>
    ''' Runs the whole SINF installation. The order matters: the base step and new columns come
    ''' first, then defaults and helps, then reports before the menus that look up report ids by
    ''' name. The SINF menu comes before the ribbon that looks up its option labels, and the commit
    ''' comes last, so any failure rolls back the work done before it.
    ''' </summary>
    Public Overrides Function ExecuteAssemblyBookStructure() As Integer
        ' Never reassigned below, so both Return statements give 0; the base call's result is not
        ' stored here.
        Dim lIntDbBooksId As Integer = 0
        ' Holds the connections and transactions for the whole run. It is the object committed or
        ' rolled back at the end, and it is published to the shared SqlHelper.CHKConnections once
        ' the check below passes.
        Dim ConnectionEnvironment As New PROCNASA.Clases.CLS_CHKConnections

        Try
            ' Opens connections and starts transactions before anything else, because the check
            ' that follows inspects what this call filled in.
            ConnectionEnvironment.StartConnectionsAndTransactions()
            ' Reflection check: it reads every public property of the connection object and goes
            ' on only if at least one is not Nothing. When all are Nothing, no install step runs
            ' and control falls through to the final Return with 0, with neither commit nor
            ' rollback.
            If Not ConnectionEnvironment.GetType().GetProperties().All(Function(lProperty) lProperty.GetValue(ConnectionEnvironment) Is Nothing) Then
                ' Static assignment: the value stays set after this method returns, and the catch
                ' block below tests it to decide whether to roll back.
                PROCNASA.DataAccess.SqlHelper.CHKConnections = ConnectionEnvironment
                ' The base-class install step runs before any SINF-specific step; its return value
                ' is discarded.
                MyBase.ExecuteAssemblyBookStructure()

                ' This script helper is kept and reused much later for the
                ' ExecuteScript_FNT_SEMAFORO series, which runs after the receivables reports are
                ' created.
                Dim lScriptBal As New CLS__ScriptsCxCBAL()
                lScriptBal.ExecuteScript_SP_CXC_CreateCuentaContable()

                ' Adds the InteractiveMode, ConfirmationMessage and BlockAutomaticPolicies columns
                ' if they are missing. This runs before CLS_ConfigGralBAL inserts its defaults
                ' further down, so those inserts meet a table that already has the new column.
                AddNewFields()
                ' Seeds this class's own catalogs; the account and flow defaults from
                ' CLS_CuentaContableBAL follow right after.
                InsertaRegistrosDefault()

                ' The same instance is kept for the VerifyCuentasContables call near the end of
                ' the run.
                Dim lCuentaContableBAL As New CLS_CuentaContableBAL
                lCuentaContableBAL.InsertaRegistrosDefault()
                lCuentaContableBAL.InsertaRegistrosDefaultFlujo()

                Dim lOtherHelps As New CLS_OtherHelps
                lOtherHelps.AyudaCampoCuenta_eClient()
                lOtherHelps.AyudaCampoCuenta_eProducts()
                lOtherHelps.AyudaCampoDepto_eProducts()

                Dim lStatusSemaforoBAL As New CLS__StatusSemaforoBAL
                lStatusSemaforoBAL.GetHelp_StatusSemaforo()

                Dim lConfigBal As New CLS_ConfigGralBAL
                lConfigBal.AyudaCampos_CuentasIVA()
                ' Runs on the same instance right after the IVA account helps, and after
                ' AddNewFields has added BlockAutomaticPolicies to the general-configuration
                ' table.
                lConfigBal.InsertaRegistrosDefault()

                'Proyecto particular variables para SINF (sólo creadas en DB)
                Dim lProjVarsBal As New CLS__CxCProjectVariablesBAL
                lProjVarsBal.InsertaRegistrosDefault()


                ' Built with the book name "ePoliza". GetOrCreateCapturaPoliza uses
                ' ClavePolizaSINF, so Verify_SINFMenu can later find the capture configuration
                ' under the same key.
                Dim lPolizaBAL As New CLS_PolizaBAL("ePoliza")
                lPolizaBAL.GetOrCreateCapturaPoliza(ClavePolizaSINF)
                lPolizaBAL.AyudaCampo_CuentaNivel8()
                lPolizaBAL.AyudaCampo_ClaveBusqueda()
                lPolizaBAL.AyudaCampo_TipoMovimiento()
                lPolizaBAL.AyudaCampo_DepartamentoNivel8()
                lPolizaBAL.ImportacionDescripCuenta()
                lPolizaBAL.AyudaCampo_CuentaFlujoNivel8()

                'Presupuesto
                Dim lPresupBAL As New CLS_PresupuestoBAL
                lPresupBAL.AyudaCampo_CuentaNivel8()
                lPresupBAL.AyudaCampo_DepartamentoNivel8()
                lPresupBAL.AyudaCampo_Anios()
                lPresupBAL.ImportacionDescripCuenta()
                lPresupBAL.ImportacionDescripDepto()

                'Base Cuentas Equivalentes SINF (sólo creadas en DB)
                Dim lCuentasEqvBAL As New CLS_CuentasEquivalentesBAL
                lCuentasEqvBAL.AyudaCampo_CuentaNivel8()
                lCuentasEqvBAL.AyudaCampo_DepartamentoNivel8()

                Dim lSinfSysStructBal As New CLS_SistemaContableBAL()
                ' Uses the same name that GetEntityObjects reads next. lSinfSys is used without a
                ' Nothing check, so a missing record ends the run in the catch block with a
                ' rollback.
                lSinfSysStructBal.GetOrCreateSistemaContable(m_AssemblyName)
                ' The budget book this installer creates is SINF's (SINF#5, SINF#6 and the consolidation read it there).
                Dim lSistemasBal As New CLS_AccountingSystemBAL()
                Dim lSinfSys As CLS_AccountingSystemInfo = lSistemasBal.GetEntityObjects(m_AssemblyName)
                ' The budget book id is resolved from the book name "ePresupuesto" at install
                ' time, stored on the record and then saved.
                lSinfSys.IdBookPresupuestos = New CLS_Book().GetId("ePresupuesto")
                lSistemasBal.Save(lSinfSys)

                Dim lBasicReportsBal As New CLS_BasicSINFReportBAL()
                ' Basic SINF reports are created here, well before Verify_SINFMenu resolves report
                ' ids through CLS_ReportBAL.GetId by name.
                lBasicReportsBal.CreateBasicReports()

                Dim lScriptSinfBal As New CLS__ScriptsSINFbal()
                lScriptSinfBal.ExecuteScript_fnt_SaldoInicial_CveCtaContable_ESALDO()
                lScriptSinfBal.ExecuteScript_usp_RPT_CXCBALANZADECOMPROBACION()
                lScriptSinfBal.ExecuteScript_GeneraEdosCta()
                lScriptSinfBal.Execute_createIndex_Poliza_CveCtaContableNumReferencia()
                ' Stores the ecuentaflujo fill script as the eCuentaFlujoCode procedure record.
                ' The same call is repeated after the payables scripts; each call looks the record
                ' up by code first and reuses it when it is found.
                Me.CreateCuentaFlujoProcedure()

                ' Departamento Virtual
                Dim lDeptoVirtualBal As New CLS_DepartamentosVirtualBAL
                lDeptoVirtualBal.AyudaCampo_DepartamentoNivel8()
                lDeptoVirtualBal.ImportacionDescripDepto()

                'Verifica integrador 
                Dim lCliBal As New CoreFoundation.eBOOK.BusinessLayer.DefaultBooks.Client
                lCliBal.GetOrCreateDefaultIntegrador()

                'Dias de Credito (ahora propio de SINF)
                Dim lDiasCreditoBAL As New CLS_DiasCreditoBAL
                ' Credit-days default subset; the credit-days catalog rows were already seeded by
                ' InsertaRegistrosDefault earlier in the run.
                lDiasCreditoBAL.GetOrCreateDefaultSubset()

                'Recepcion De Documentos 
                Dim lRecepcionDoctoBal As New CLS_RecepcionDoctoBAL
                ' lRecepcionDoctoBal is kept and reused after the supplier steps to insert its
                ' helps.
                lRecepcionDoctoBal.GetOrCreateDefaultSubset()

                Dim lBasicCxPReportBal As New CLS_BasicCxPReportBAL()
                lBasicCxPReportBal.CreateBasicReports()

                Dim leSuppierBAL As New CLS_eSuppierBAL

                leSuppierBAL.ShowCamposPlantilla()
                leSuppierBAL.ImportProveedor()

                Dim lSupplierBal As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_SupplierBAL()
                ' The supplier integrator is created after the supplier template fields are shown
                ' and the supplier import has run.
                lSupplierBal.GetOrCreateDefaultIntegrador()

                'Ayudas de BooksPhr
                lRecepcionDoctoBal.InsertarAyudas()

                ' Script SINF
                Dim lScriptCxPBal As New CLS__ScriptsCxPBAL
                ' The payables SQL functions, including the checkbook-related ones, are created
                ' before InsertaSubSetDefault builds the checkbook and transfer-type subsets.
                lScriptCxPBal.ExecuteScript_fnt_CXP_SaldoXFactura()
                lScriptCxPBal.ExecuteScript_fnt_CXP_Iva_DeFactura()
                lScriptCxPBal.ExecuteScript_fnt_CXP_SaldoIva_DeFactura()
                lScriptCxPBal.ExecuteScript_fnt_CXP_RFCProveedor()
                lScriptCxPBal.ExecuteScript_CveBusqChequera()
                lScriptCxPBal.ExecuteScript_Pt18_idChequera()
                Me.InsertaSubSetDefault()

                Me.CreateCuentaFlujoProcedure()

                ' Reportes 
                Dim lBasicCxCReportBal As New CLS_BasicCxCReportBAL()
                ' Receivables reports are created before the semaphore functions below and before
                ' the menu step that looks reports up by name.
                lBasicCxCReportBal.CreateBasicReports()

                ' Script de SINF
                lScriptBal.ExecuteScript_fnt_SemaforoSaldoCxCFactura()
                lScriptBal.ExecuteScript_fnt_DiasDeCreditoCxCFactura()
                lScriptBal.ExecuteScript_FNT_SEMAFOROCLIENTECXCFACTURA()
                lScriptBal.ExecuteScript_FNT_SEMAFOROIDCLIENTECXCFACTURA()
                lScriptBal.ExecuteScript_FNT_SEMAFORORFCCXCFACTURA()
                lScriptBal.ExecuteScript_FNT_SEMAFOROTELEFONOCXCFACTURA()
                lScriptBal.ExecuteScript_FNT_SEMAFOROIDPREFACTURACXCFACTURA()
                lScriptBal.ExecuteScript_FNT_SEMAFOROSTATUSCXCFACTURA()
                lScriptBal.ExecuteScript_FNT_SEMAFOROIDPOLIZA()
                lScriptBal.ExecuteScript_FNT_SEMAFOROSERIEPOLIZA()

                Dim lSemaphoreBal As New CLS_SemaphoreBAL()
                lSemaphoreBal.ApplicationPath = Me.ApplicationPath
                ' ApplicationPath is copied onto this helper before the call. The second
                ' CLS_SemaphoreBAL created later for the background icon is not given it.
                lSemaphoreBal.GetOrCreateSemaphoreDefaultConfig()


                ' Menu before ribbon: VerifySINF_Ribbon finds each ribbon target by the exact
                ' option label Verify_SINFMenu writes, and throws when a label is missing.
                Me.Verify_SINFMenu()
                Me.VerifySINF_Ribbon()

                ' Libros de Estados Financieros
                InsertaRegistrosDefault_EF()
                ' Reads the template id of the SubirDatosPHR book, which is one of the default
                ' structures, and creates the yearly PHR books from it.
                Create_sinfEF_BooksPHR()
                ' Independent of the SINF menu: it checks for its own root entry by option name
                ' and creates its tree under its own program code.
                Me.Verify_EFMenu()

                Dim lContaNETBal As New CLS_ContaNET
                lContaNETBal.InsertaRegistrosDefault()

                ' Permisos especiales 
                Dim lPermissionBal As New CLS_PermissionBAL()
                ' Permissions are checked after both menu trees and the ribbon are in place.
                lPermissionBal.VerifySinfPermissions()


                'Verifica cto  
                lCuentaContableBAL.VerifyCuentasContables()

                'Actualiza el icono del Background Image
                Dim lSemaphor As New CLS_SemaphoreBAL
                ' Resolves a resource icon path by the key "FondoCxc" and installs it as the
                ' client background image.
                Dim lBackIcon = lSemaphor.GetResourceIcon_Path("FondoCxc")
                Dim lClntCfgBAL As New CoreFoundation.Estuder.BusinessLayer.CLS_ClientConfiguration()
                lClntCfgBAL.InstallBackgroundImage(lBackIcon)

                'Datos de cuenta de pago para el SINF 
                Dim lEturSinfBAL As New Satelites.Dalvatix.BusinessLayer.Complementos.CLS_CuentaPagoBAL
                lEturSinfBAL.GetDefaultData()


                ' Runs after the menus exist, so its UPDATE statements find menu rows to correct.
                Me.RepairMenu()


                'Limpieza de TipoCtoContable duplicados
                Dim lCtaContableBal As New CLS_eCuentaContableBAL
                lCtaContableBal.VerifyCuentasContables()

                ' Commit is the last step; an exception raised by any earlier step is handled by
                ' the catch block instead.
                ConnectionEnvironment.CloseWithCommit()

                Return lIntDbBooksId
            End If
        Catch lExc As Exception
            ' Rolls back only when the shared SqlHelper.CHKConnections is set. Because that field
            ' is static, a value left over from an earlier run also satisfies this check.
            If PROCNASA.DataAccess.SqlHelper.CHKConnections IsNot Nothing Then
                ConnectionEnvironment.CloseWithRollBack()
            End If

            ' Only the message text is carried on; the new exception does not wrap the original
            ' one. Helpers add their own prefixes, so a failure in InsertaRegistrosDefault shows
            ' as "CLS_ChkSINF_bal.ExecuteAssemblyBookStructure:
            ' CLS_ChkSINFbal.InsertaRegistrosDefault: <original message>".
            Dim lExcMessage As String = String.Format("CLS_ChkSINF_bal.ExecuteAssemblyBookStructure: {0}", lExc.Message)
            Console.WriteLine(lExcMessage)
            Throw New Exception(lExcMessage)
        Finally

        End Try
        ' Reached only when the connection check fails; no install step has run, and 0 is
        ' returned.
        Return lIntDbBooksId
    End Function

    ''' <summary>
    ''' Default subsets for the checkbook and transfer-type books, called right after the payables
    ''' scripts.
    ''' </summary>
    Private Sub InsertaSubSetDefault()
        Dim lClnBankBal As New CLS_ChequerasBAL
        lClnBankBal.GetOrCreateDefaultSubset()

        Dim lClnBankTrnBal As New CLS_TipoTransferenciaBAL
        lClnBankTrnBal.GetOrCreateDefaultSubset()
    End Sub

    Public Overrides Function GetAssemblyDescription() As String
        Return m_AssemblyDescription
    End Function

    Public Overrides Function GetAssemblyIcon() As System.Drawing.Image
        Return My.Resources.sinf_02
    End Function

    Public Overrides Function GetAssemblyName() As String
        Return m_AssemblyName
    End Function

    Public Overrides Function GetAssemblyUrl() As String
        Return ""
    End Function

    ''' <summary>
    ''' Collects the book structures for this module under m_AssemblyName. The payment account and
    ''' series books are the exception and are registered under Dalvatix. Any exception is rethrown
    ''' with a prefixed message.
    ''' </summary>
    Public Overrides Function GetDefaultBookStruct() As List(Of CoreFoundation.eBook.BusinessLayer.CLS_BookStructure)
        ' Built in a fixed order. Each entry comes from a separate BAL's GetBookStructure, mostly
        ' with m_AssemblyName as owner.
        Dim lLibrosList As New List(Of CoreFoundation.eBook.BusinessLayer.CLS_BookStructure)

        Try

            Dim lSinfCfgBal As New CLS_ConfigGralBAL
            ' The general-configuration book is the first entry in the list.
            lLibrosList.Add(lSinfCfgBal.GetBookStructure(m_AssemblyName))

            'Datos de la Compania
            Dim lCompaniaBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL
            lLibrosList.Add(lCompaniaBAL.GetCompanyInfoBookStructure(m_AssemblyName))

            'Subconjunto de Tipos de Movimientos para pólizas
            Dim lTipoMovimientosBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_TipoMovimientosBAL
            lLibrosList.Add(lTipoMovimientosBAL.GetBookStructure(m_AssemblyName))

            'Departamentos Contables
            Dim lDepartamentoBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_DepartamentoBAL
            lLibrosList.Add(lDepartamentoBAL.GetBookStructure(m_AssemblyName))

            'Clave año-mes de departamento (para pólizas)
            Dim lClaveBusquedaBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ClaveBusquedaBAL
            lLibrosList.Add(lClaveBusquedaBAL.GetBookStructure(m_AssemblyName))

            'Catalogo de cuentas Mexico
            Dim lCuentaContableBal As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
            lLibrosList.Add(lCuentaContableBal.GetBookStructure(m_AssemblyName))

            ' Catalogo de Cuentas Relación-Depto
            Dim lCtaContableBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
            ' Relation book between accounts and departments, built from the two book names passed
            ' as the last arguments; the second parameter keeps its default.
            lLibrosList.Add(lCtaContableBAL.GetRelacionCuentaDeptoBookStructure(m_AssemblyName, , "eCuentaContable", "eDepartamentoContable"))


            'Catalogo de Cuentas Flujo
            Dim lCuentaFlujoContableBal As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
            lLibrosList.Add(lCuentaFlujoContableBal.GetCuentaFlujoBookStructure(m_AssemblyName))


            'Clave de meses
            Dim lMesesBal As New CoreFoundation.eBOOK.BusinessLayer.InternalBooks.CLS_MesesBAL
            lLibrosList.Add(lMesesBal.GetBookStructure(m_AssemblyName))
            Dim lAniosBal As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_AniosBAL
            lLibrosList.Add(lAniosBal.GetBookStructure(m_AssemblyName))

            Dim lDriverEdoCtaBal As New CLS__DriverEstadoDeCuentaBAL
            lLibrosList.Add(lDriverEdoCtaBal.GetBookStructure(m_AssemblyName))

            'Semaforización SINF
            Dim lCLS__StatusSemaforoBAL As New CLS__StatusSemaforoBAL
            lLibrosList.Add(lCLS__StatusSemaforoBAL.GetBookStructure(m_AssemblyName))

            'Tabla con los Tipos de Cuenta
            Dim lTiposDeCuentaBal As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_TiposDeCuentaBAL
            lLibrosList.Add(lTiposDeCuentaBal.GetBookStructure(m_AssemblyName))

            'Poliza Contable electrónica
            Dim lPolizaBal As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza")
            lLibrosList.Add(lPolizaBal.GetBookStructure(m_AssemblyName))

            Dim lSaldoBal As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_SaldoBAL()
            lLibrosList.Add(lSaldoBal.GetBookStructure(m_AssemblyName))
            lLibrosList.Add(New CLS_AlertasConfigBAL().GetBookStructure(m_AssemblyName)) ' the process-month alert (CLS_AlertasBAL)

            'Adicion de Campos Especificos
            Dim lClienteBal As New CoreFoundation.eBOOK.BusinessLayer.DefaultBooks.Client()
            lLibrosList.Add(lClienteBal.GetClientsBookStructure(m_AssemblyName))

            ' Configuración para registrar Pólizas del Sistema INBS o SINF
            Dim lImportaPolizaParamBal As CLS_ConfigImportaPolizaBAL = New CLS_ConfigImportaPolizaBAL()
            lLibrosList.Add(lImportaPolizaParamBal.GetBookStructure(m_AssemblyName))

            Dim lImportaPolizaBal As CLS_ImportaPolizaBAL = New CLS_ImportaPolizaBAL()
            lLibrosList.Add(lImportaPolizaBal.GetBookStructure(m_AssemblyName))

            Dim lPresupuestoBal As New CLS_PresupuestoBAL()
            lLibrosList.Add(lPresupuestoBal.GetBookStructure(m_AssemblyName))

            ' Configuración Integradora WSHE
            Dim lConfigPolizasBAL As New CLS_sinfConfigPolizasWSHEbal
            lLibrosList.Add(lConfigPolizasBAL.GetBookStructure(m_AssemblyName))


            ' Libro Integrador WSHE
            Dim lPolizaDiaria1WSHEbal As New CLS_sinfPolizaDiariaFrontBAL
            lLibrosList.Add(lPolizaDiaria1WSHEbal.GetBookStructure(m_AssemblyName))

            Dim lPolizaDiaria2WSHEbal As New CLS_sinfPolizaDiariaAYBbal
            lLibrosList.Add(lPolizaDiaria2WSHEbal.GetBookStructure(m_AssemblyName))


            ' Libro ClientesWSHE
            Dim lPolizaCXC1WSHEbal As New CLS_sinfPolizaCxCFrontBAL
            lLibrosList.Add(lPolizaCXC1WSHEbal.GetBookStructure(m_AssemblyName))

            Dim lPolizaCXC2WSHEbal As New CLS_sinfPolizaCxCAYBbal
            lLibrosList.Add(lPolizaCXC2WSHEbal.GetBookStructure(m_AssemblyName))


            ' Libro NominaWSHE
            Dim lPolizaNominabal As New CLS_sinfPolizaNominaBAL
            lLibrosList.Add(lPolizaNominabal.GetBookStructure(m_AssemblyName))

            'Libro AlmacenesWSHE 
            Dim lPolizaAlmacenesBAL As New CLS_sinfPolizaAlmacenesBAL
            ' The same BAL instance yields four almacenes structures. Two are the INV_ books with
            ' header and detail table names, and two are sinfPoliza books passed empty header and
            ' detail names.
            lLibrosList.Add(lPolizaAlmacenesBAL.GetBookStructure(m_AssemblyName, "INV_Invsae15", "INV_Invsae15Enc", " INV_Invsae15Det"))
            lLibrosList.Add(lPolizaAlmacenesBAL.GetBookStructure(m_AssemblyName, "INV_Invsas16", "INV_Invsas16Enc", " INV_Invsas16Det"))
            lLibrosList.Add(lPolizaAlmacenesBAL.GetBookStructure(m_AssemblyName, "sinfPolizaEntr2", "", ""))
            lLibrosList.Add(lPolizaAlmacenesBAL.GetBookStructure(m_AssemblyName, "sinfPolizaSalid2", "", ""))

            Dim lTiposPolizaBal As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_EjerciciosBAL
            lLibrosList.Add(lTiposPolizaBal.GetBookStructure(m_AssemblyName))

            'Catalogo Maestro
            Dim lCatalogoMestroBal As New CLS_CatalogoMestroBAL()
            lLibrosList.Add(lCatalogoMestroBal.GetBookStructure(m_AssemblyName))

            ' Libro SubirDatosPHR
            Dim lSubirDatosPHRbal As New CLS_SubirDatosPHRbal
            lLibrosList.Add(lSubirDatosPHRbal.GetBookStructure(m_AssemblyName))

            Dim lBackOffice_ConfigBal As New CLS_BackOffice_ConfigBAL
            lLibrosList.Add(lBackOffice_ConfigBal.GetBookStructure(m_AssemblyName))

            'Parametrización de Empresas
            Dim llEmpresasBAL As New CLS_EmpresasBAL
            lLibrosList.Add(llEmpresasBAL.GetBookStructure(m_AssemblyName))

            Dim lFormulasBal As New CLS_FormulasTempoBAL
            lLibrosList.Add(lFormulasBal.GetBookStructure(m_AssemblyName))

            'Catalogo de Tipos de datos
            Dim lTipoDatosBAL As New CLS_TipoDeDatosBAL
            lLibrosList.Add(lTipoDatosBAL.GetBookStructure(m_AssemblyName))

            'Encabezado de configuración General de Contabilidad Electrónica
            Dim lConfigContaEBal As New Satelites.ConteNET.ContaNetCore.BusinessLayer.CLS_GeneralConfigBAL()
            lLibrosList.Add(lConfigContaEBal.GetBookStructure(m_AssemblyName))

            'Catalogo de Cuentas Maestra
            Dim lCatalogoSAT_BAL As New CLS_CodAgrupadorCuentasSAT_BAL
            lLibrosList.Add(lCatalogoSAT_BAL.GetBookStructure(m_AssemblyName))

            'Catalogo SAT de Tipos de Póliza
            Dim lTipoPolizaSAT_BAL As New CLS_TipoPolizaSAT_BAL
            lLibrosList.Add(lTipoPolizaSAT_BAL.GetBookStructure(m_AssemblyName))

            'Bitacora de Generación de Pólizas XML
            Dim lBitacoraGeneracionBAL As New CLS_BitacoraGeneracionBAL
            lLibrosList.Add(lBitacoraGeneracionBAL.GetBookStructure(m_AssemblyName))

            'Catalogo de Bancos
            Dim lBankBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_BankBAL
            lLibrosList.Add(lBankBAL.GetBookStructure(m_AssemblyName))

            'Poliza Especial
            Dim lPolizaExpecialBal As New CLS_ConfiguracionPolizaExpecialBAL
            lLibrosList.Add(lPolizaExpecialBal.GetBookStructure(m_AssemblyName))

            'Catálogo SAT Moneda 
            Dim lMonedaBal As New CLS_Moneda_BAL
            lLibrosList.Add(lMonedaBal.GetBookStructure(m_AssemblyName))

            Dim lFormaPagoBal As New CLS_MetodoPago_BAL
            lLibrosList.Add(lFormaPagoBal.GetBookStructure(m_AssemblyName))

            'Catalogo de Proveedores
            Dim lSupplierBal As CLS_eSuppierBAL = New CLS_eSuppierBAL()
            lLibrosList.Add(CLS_eSuppierBAL.GetBookStructure(m_AssemblyName))

            ' Sección irán los libros bases de SINF 
            Dim lCompaniaBaseBal As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL
            lLibrosList.Add(lCompaniaBaseBal.GetCompanyInfoBookStructure(m_AssemblyName))

            'PRIVEMEX MT101
            lLibrosList.Add(New CLS_PrivemexMT101BAL().GetBookStructure(m_AssemblyName))
            'PRIVEMEX MT940
            lLibrosList.Add(New CLS_PrivemexMT940BAL().GetBookStructure(m_AssemblyName))

            'Libros Equivalentes SINF
            Dim leCuentasEquiv As New CLS_CuentasEquivalentesBAL
            lLibrosList.Add(leCuentasEquiv.GetBookStructure(m_AssemblyName))
            ' This call creates the default subset for the equivalent-accounts book while the list
            ' is being built, so GetDefaultBookStruct writes data and is not a pure query.
            leCuentasEquiv.GetOrCreateDefaultSubset()

            ' Empresas a comparar estados Financieros EFBAL
            Dim lEmprConsolidaBal As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_EmpresasConsolidaBAL
            lLibrosList.Add(lEmprConsolidaBal.GetBookStructure(m_AssemblyName))

            ' Depto Virtual
            Dim lVirtualBal As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_DepartamentosVirtualBAL
            lLibrosList.Add(lVirtualBal.GetBookStructure(m_AssemblyName))

            ' Libros SINF
            Dim lDiasCreditoBal As New CLS_DiasCreditoBAL
            lLibrosList.Add(lDiasCreditoBal.GetBookStructure(m_AssemblyName))

            Dim lSuppliersBal As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_SupplierBAL
            lLibrosList.Add(lSuppliersBal.GetBookStructure(m_AssemblyName))

            Dim lSupplierUserBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_SupplierBAL
            lLibrosList.Add(lSupplierUserBAL.GetBookStructureSupplierUsers(m_AssemblyName))

            Dim lLibroDoctosPagoBal As New CLS_GenDoctosPagoBAL
            lLibrosList.Add(lLibroDoctosPagoBal.GetBookStructure(m_AssemblyName))

            Dim lChequerasBal As New CLS_ChequerasBAL
            lLibrosList.Add(lChequerasBal.GetBookStructure(m_AssemblyName))

            Dim lConfigChequeraProvBal As New CLS_ConfigChequeraProvBAL
            lLibrosList.Add(lConfigChequeraProvBal.GetBookStructure(m_AssemblyName))

            'Recepcion de Documentos
            Dim lDB00pt18Bal As New CLS_DB00pt18BAL
            lLibrosList.Add(lDB00pt18Bal.GetBookStructure(m_AssemblyName))

            'Programacion de Recepciones
            Dim lDB00po14Bal As New CLS_DB00po14BAL
            lLibrosList.Add(lDB00po14Bal.GetBookStructure(m_AssemblyName))

            Dim lpt18_det_Bal As New CLS_cxpDB00pt18_detBAL
            lLibrosList.Add(lpt18_det_Bal.GetBookStructure(m_AssemblyName))

            Dim lDoctoBal As New CLS_RecepcionDoctoBAL
            lLibrosList.Add(lDoctoBal.GetBookStructure(m_AssemblyName))

            ' Libros Privemex
            lLibrosList.Add(New CLS_PrivemexMT101BAL().GetBookStructure(m_AssemblyName))
            'Transferencias de fondos
            Dim lMovtosBal As New CLS_TipoTransferenciaBAL
            lLibrosList.Add(lMovtosBal.GetBookStructure(m_AssemblyName))


            'PRIVEMEX RESPUESTAS
            Dim lRespuestasBAL As New CLS_PrivemexRespuestasBAL
            lLibrosList.Add(lRespuestasBAL.GetBookStructure(m_AssemblyName))

            'PRIVEMEX DEPOSITANTES
            Dim LDepositanteBAL As New CLS_PrivemexDepositantesBAL
            lLibrosList.Add(LDepositanteBAL.GetBookStructure(m_AssemblyName))


            'PRIVEMEX ESTADO DE CUENTA
            Dim lExtractosBal As New CLS_PrivemexEstadoDeCuentaBAL()
            lLibrosList.Add(lExtractosBal.GetBookStructure(m_AssemblyName))

            'PRIVEMEX DEPOSITOS
            Dim lDepositosBal As New CLS_PrivemexDepositosBAL()
            lLibrosList.Add(lDepositosBal.GetBookStructure(m_AssemblyName))

            ' Cuentas de Pago 
            Dim lCuentaPagoBal As New CoreFoundation.eBook.BusinessLayer.Dalvatix.CLS_CuentaPagoBAL
            ' Registered under Dalvatix rather than m_AssemblyName.
            lLibrosList.Add(lCuentaPagoBal.GetBookStructure("Dalvatix"))

            'Catalogo de Series 
            Dim lSerieBal As New Satelites.Dalvatix.BusinessLayer.CLS_SerieBAL
            lLibrosList.Add(lSerieBal.GetSeriesBookStructure("Dalvatix"))

            ' Returned only when every GetBookStructure call succeeded; on any failure control
            ' goes to the catch block and no partial list is returned.
            Return lLibrosList

        Catch lExc As Exception
            ' Failures surface with the prefix "CLS_ChkCxCBAL.GetDefaultBookStruct:" followed by
            ' the original message.
            Dim lExcMessage As String = String.Format("CLS_ChkCxCBAL.GetDefaultBookStruct: {0}", lExc.Message)
            Console.WriteLine(lExcMessage)
            Throw New Exception(lExcMessage)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Builds the whole SINF menu tree, but only when no root menu with this program code and
    ''' ParentId 0 exists. The account tree configuration and the level-update process are fetched
    ''' or created on every call, before that check. When the tree is built, the CxC and CxP menus
    ''' are checked too; when the root already exists, neither is touched.
    ''' </summary>
    Private Sub Verify_SINFMenu()
        ' Id of the level-update process; it becomes the target of the PROC option "Niveles en
        ' Catálogo de Cuentas".
        Dim lNivMenIntFlid As Integer = 0

        Try
            Dim lStSubCnjt As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_SubSet

            'Cofiguracion de Árboles en Tabla Interna dbArbolesTrId
            Dim lCtaContableBal As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
            lCtaContableBal.ApplicationPath = Me.ApplicationPath
            ' Account tree configuration; an Id of 0 or less counts as missing and stops the
            ' method with an exception.
            Dim lCtaContableArbolTrConfigInfo As CLS_BookTreeStructCfgInfo = lCtaContableBal.GetOrCreateCuentaContableTreeConfig()
            If lCtaContableArbolTrConfigInfo Is Nothing OrElse lCtaContableArbolTrConfigInfo.Id <= 0 Then
                Throw New Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas.")
            End If


            'Actualiza Niveles Catalogo de Cuentas
            lNivMenIntFlid = lCtaContableBal.GetOrCreateActualizaNivelesProcess()


            'Verificación del Nivel de Menú
            Dim lNivMenuArch As New CLS_MenuInfo
            lNivMenuArch.ProgramCode = m_AssemblyName
            lNivMenuArch.ParentId = 0
            Dim lNivMenuBal As New CLS_MENU
            ' The filter object gets ProgramCode and ParentId 0. If FindBy returns any row,
            ' nothing below is created, so an existing tree is left exactly as it is.
            Dim lNivMenuList As List(Of CLS_MenuInfo) = lNivMenuBal.FindBy(lNivMenuArch)
            If lNivMenuList Is Nothing OrElse lNivMenuList.Count = 0 Then

                Dim lReportBAL As New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL

                ' The flow-account tree, the department tree and the capture configuration are all
                ' checked before the first CreateMenuItem, so a missing prerequisite throws before
                ' any menu row is written.
                Dim lCtaFlujoContableArbolTrConfigInfo As CLS_BookTreeStructCfgInfo = lCtaContableBal.GetOrCreateCuentaFlujoTreeConfig()
                If lCtaFlujoContableArbolTrConfigInfo Is Nothing OrElse lCtaFlujoContableArbolTrConfigInfo.Id <= 0 Then
                    Throw New Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas de Flujo.")
                End If

                Dim lDepartamentoBal As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_DepartamentoBAL
                Dim lDepartamentoArbolTrConfigInfo As CLS_BookTreeStructCfgInfo = lDepartamentoBal.GetOrCreateDeptoContableTreeConfig()
                If lDepartamentoArbolTrConfigInfo Is Nothing OrElse lDepartamentoArbolTrConfigInfo.Id <= 0 Then
                    Throw New Exception("No fue posible encontrar el árbol jerarquico para el control de deptos.")
                End If

                Dim lPolizaBal As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL(m_AssemblyName)
                ' Looked up with ClavePolizaSINF, the same key ExecuteAssemblyBookStructure used
                ' to create the capture configuration.
                Dim lCapturaPolizaConfigInfo As CLS_PolicyConfigInfo = lPolizaBal.GetCapturaPolizaCxC_CxP(ClavePolizaSINF)
                If lCapturaPolizaConfigInfo Is Nothing Then
                    Throw New Exception("No fue posible encontrar la configuración de la captura de póliza para CxP.")
                End If

                ' Root entry with parent 0 and label m_AssemblyName. Each CreateMenuItem result is
                ' used as the parent of the next level down.
                Dim lNewMenuIntFlid As Integer = lNivMenuBal.CreateMenuItem(0, m_AssemblyName, "", m_AssemblyName)

                Dim lBookBal As New CoreFoundation.eBOOK.BusinessLayer.CLS_Book
                'Verificación del Nivel Sistemas
                Dim lNewSysMenuIntFlid As Integer
                lNewSysMenuIntFlid = lNivMenuBal.CreateMenuItem(lNewMenuIntFlid, "Configuración", "", m_AssemblyName)

                'Verificación del Nivel Inicializar Sistemas
                Dim lNewIniSysMenuIntFlid As Integer
                ' Created with no options beneath it in this method.
                lNewIniSysMenuIntFlid = lNivMenuBal.CreateMenuItem(lNewSysMenuIntFlid, "Inicializa Sistema", , m_AssemblyName)

                'Verificación del Nivel Configuración Básica
                Dim lNewCfgBasMenuIntFlid As Integer
                lNewCfgBasMenuIntFlid = lNivMenuBal.CreateMenuItem(lNewSysMenuIntFlid, "Configuración Básica", "", m_AssemblyName)

                'Crear la opción Catálogo de Cuentas
                Dim lNewOpcMenuIntFlid As Integer
                ' ARBOL options take a tree configuration id as target. BOOK, TABLA, REPORTE,
                ' CAPTURA and PROC options take an integer id, while EXE options take an
                ' executable name plus a parameter string.
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewCfgBasMenuIntFlid, "Catálogo de Cuentas", , "ARBOL", lCtaContableArbolTrConfigInfo.Id, PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_Search, Drawing.Imaging.ImageFormat.Png), , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewCfgBasMenuIntFlid, "Catálogo de Cuentas Flujo", , "ARBOL", lCtaFlujoContableArbolTrConfigInfo.Id, Nothing, , m_AssemblyName)


                'Verificación del Nivel Configuración Avanzada
                Dim lNewCfgAvaMenuIntFlid As Integer
                lNewCfgAvaMenuIntFlid = lNivMenuBal.CreateMenuItem(lNewSysMenuIntFlid, "Configuración Avanzada", "", m_AssemblyName)

                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewCfgAvaMenuIntFlid, "Tipos de Movimientos", , "BOOK", lBookBal.GetId("eTipoMovimiento"), Nothing, , m_AssemblyName)
                'Crear la opción Departamentos Contables
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewCfgAvaMenuIntFlid, "Departamentos Contables", , "ARBOL", lDepartamentoArbolTrConfigInfo.Id, PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_New, Drawing.Imaging.ImageFormat.Png), , m_AssemblyName)

                'Asignar relacion cuentas-deptos 
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewCfgAvaMenuIntFlid, "Relación Cuenta-Deptos.", , "EXE", "eBook.exe", "&USR &PASS XEBD240010 SINF", Nothing, , m_AssemblyName)
                'Crear la opción de claves de fondo
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewCfgAvaMenuIntFlid, "Claves de Busqueda", , "BOOK", lBookBal.GetId("eClaveBusqueda"), Nothing, , m_AssemblyName)

                ' The parameter "&USR &PASS CG" must stay in step with RepairMenu, which changes
                ' rows of this label carrying "&USR &PASS CONFIG" to CG.
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewCfgAvaMenuIntFlid, "Configuración General", , "EXE", mDefaultCxCExe, "&USR &PASS CG", Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewCfgAvaMenuIntFlid, "Config. Importar de Documentos", , "EXE", mDefaultCxCExe, "&USR &PASS SINF#3", Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewCfgAvaMenuIntFlid, "Config. Directorios WSHE", , "BOOK", lBookBal.GetId("sinfConfigPolizasWSHE"), Nothing, , m_AssemblyName)
                ' The second argument fills the option's secondary text. "&USR &PASS CONFIG" is
                ' the value RepairMenu writes for rows of this label that carry "&USR &PASS
                ' CONFIGGUARDATA".
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewCfgAvaMenuIntFlid, "Config. General BackOffice", "Guardata Repositorio XML", "EXE", mDefaultCxCExe, "&USR &PASS CONFIG", Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewCfgAvaMenuIntFlid, "Config. Contabilidad Electrónica", "ContaNET", "EXE", mDefaultCxCExe, "&USR &PASS CONFIGCONTANET", Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewCfgAvaMenuIntFlid, "Datos de la Empresa", , "EXE", mDefaultCxCExe, "&USR &PASS CADE", Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewCfgAvaMenuIntFlid, "Departamentos Virtuales", , "BOOK", lBookBal.GetId("DepartamentosVirtual"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_New, Drawing.Imaging.ImageFormat.Png), , m_AssemblyName)

                Dim lNewOperMenuIntFlid As Integer
                ' Operación branch: Diaria holds capture and the WSHE interface options, and
                ' Mensual holds opening, closing, recalculation, budget, statistics and electronic
                ' accounting.
                lNewOperMenuIntFlid = lNivMenuBal.CreateMenuItem(lNewMenuIntFlid, "Operación", , m_AssemblyName)

                Dim lNewSubOperMenuIntFlid As Integer
                lNewSubOperMenuIntFlid = lNivMenuBal.CreateMenuItem(lNewOperMenuIntFlid, "Diaria", , m_AssemblyName)

                ' The CAPTURA option targets the capture configuration id found earlier under
                ' ClavePolizaSINF.
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewSubOperMenuIntFlid, "Captura de Pólizas", , "CAPTURA", lCapturaPolizaConfigInfo.Id, PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Window_Dialog, Drawing.Imaging.ImageFormat.Png), , m_AssemblyName)
                ' Uses the same parameter string as "Contabilizar Pólizas Ingresos" under
                ' InterfaseWSHE, so both entries launch the executable with identical arguments.
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewSubOperMenuIntFlid, "Importar Documentos a Pólizas", , "EXE", mDefaultCxCExe, "&USR &PASS SINF#4", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Cabinet_2_Check, Drawing.Imaging.ImageFormat.Png), , m_AssemblyName)

                Dim lSubMenu2 As Int32
                lSubMenu2 = lNivMenuBal.CreateMenuItem(lNewSubOperMenuIntFlid, "InterfaseWSHE", , m_AssemblyName)

                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lSubMenu2, "Póliza Diaria FRONT", , "EXE", mDefaultCxCExe, "&USR &PASS SINF#1", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Building, Drawing.Imaging.ImageFormat.Png), , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lSubMenu2, "Póliza Diaria AYB", , "EXE", mDefaultCxCExe, "&USR &PASS SINF#2", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Beverages, Drawing.Imaging.ImageFormat.Png), , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lSubMenu2, "Póliza Diaria FRONT PMOF_", , "EXE", mDefaultCxCExe, "&USR &PASS SINF_FRONTPMO", Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lSubMenu2, "Póliza Diaria AYB PMOA_", , "EXE", mDefaultCxCExe, "&USR &PASS SINF_AYBPMO", Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lSubMenu2, "Póliza Diaria FRONT CXC", , "EXE", mDefaultCxCExe, "&USR &PASS SINF_CXCFRONT", Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lSubMenu2, "Póliza Diaria AYB CXC", , "EXE", mDefaultCxCExe, "&USR &PASS SINF_CXCAYB", Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lSubMenu2, "Póliza de Nómina", , "EXE", mDefaultCxCExe, "&USR &PASS SINF_NOMINA", Nothing, , m_AssemblyName)

                'Menús para Integradora de Inventarios 
                Dim lSubMenuInv As Int32
                ' InventariosSHE is nested inside InterfaseWSHE, one level deeper than the other
                ' interface options.
                lSubMenuInv = lNivMenuBal.CreateMenuItem(lSubMenu2, "InventariosSHE", , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lSubMenuInv, "Póliza Entradas Almacén", , "EXE", mDefaultCxCExe, "&USR &PASS SINF_ALME", Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lSubMenuInv, "Póliza Salidas Almacén", , "EXE", mDefaultCxCExe, "&USR &PASS SINF_ALMS", Nothing, , m_AssemblyName)

                '2da INTEGRADORAS DE INV
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lSubMenuInv, "Póliza Entradas Almacén #2", , "EXE", mDefaultCxCExe, "&USR &PASS SINF_ALME#2", Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lSubMenuInv, "Póliza Salidas Almacén #2", , "EXE", mDefaultCxCExe, "&USR &PASS SINF_ALMS#2", Nothing, , m_AssemblyName)

                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lSubMenu2, "Contabilizar Pólizas Ingresos", , "EXE", mDefaultCxCExe, "&USR &PASS SINF#4", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Cabinet_2_Check, Drawing.Imaging.ImageFormat.Png), , m_AssemblyName)

                Dim lNewMonOperMenuIntFlid As Integer
                lNewMonOperMenuIntFlid = lNivMenuBal.CreateMenuItem(lNewOperMenuIntFlid, "Mensual", , m_AssemblyName)

                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewMonOperMenuIntFlid, "Apertura De Mes", , "EXE", mDefaultCxCExe, "&USR &PASS CIERRES APERTURA", Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewMonOperMenuIntFlid, "Cierre Mensual", , "EXE", mDefaultCxCExe, "&USR &PASS CIERRES CIERRE", Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewMonOperMenuIntFlid, "Recalculo De Saldos", , "EXE", mDefaultCxCExe, "&USR &PASS CIERRES RECALCULO", Nothing, , m_AssemblyName)

                Dim lPresupuestoMon As Integer
                lPresupuestoMon = lNivMenuBal.CreateMenuItem(lNewMonOperMenuIntFlid, "Presupuesto", , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lPresupuestoMon, "Captura Presupuesto XLS", , "EXE", mDefaultCxCExe, "&USR &PASS SINF#5", Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lPresupuestoMon, "Subir XLS Presupuesto", , "EXE", mDefaultCxCExe, "&USR &PASS SINF#6", Nothing, , m_AssemblyName)
                ' The ePresupuesto book appears twice: as a BOOK option for capture and as a TABLA
                ' option for viewing. Both resolve the book id by name when the option is created.
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lPresupuestoMon, "Captura/Modificar Presupuesto", , "BOOK", lBookBal.GetId("ePresupuesto"), Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lPresupuestoMon, "Visualizar Presupuesto", , "TABLA", lBookBal.GetId("ePresupuesto"), Nothing, , m_AssemblyName)


                Dim lEstadisticasMon As Integer
                lEstadisticasMon = lNivMenuBal.CreateMenuItem(lNewMonOperMenuIntFlid, "Estadísticas", , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lEstadisticasMon, "Captura Estadísitcas", , "EXE", mDefaultCxCExe, "&USR &PASS SINF#7", Nothing, , m_AssemblyName)


                ' Menu de Contabilidad Electrónica
                Dim lContElectMenuId As Integer
                lContElectMenuId = lNivMenuBal.CreateMenuItem(lNewMonOperMenuIntFlid, "Contabilidad Electrónica", , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lContElectMenuId, "Genera XML SAT", , "EXE", mDefaultCxCExe, "&USR &PASS GENERAXML", Nothing, , m_AssemblyName)
                ' TABLA options over the account and search-key books, grouped under Contabilidad
                ' Electrónica.
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lContElectMenuId, "Configura Cat.Cuentas", , "TABLA", lBookBal.GetId("eCuentaContable"), Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lContElectMenuId, "Configura TipoPólizas", , "TABLA", lBookBal.GetId("eClaveBusqueda"), Nothing, , m_AssemblyName)

                'Verificación del Nivel a los Reportes
                Dim lReportMenuIntFlid As Integer
                ' Reportes branch: every REPORTE option resolves its report id through
                ' CLS_ReportBAL.GetId by report name, so these reports have to exist before this
                ' method runs.
                lReportMenuIntFlid = lNivMenuBal.CreateMenuItem(lNewMenuIntFlid, "Reportes", , m_AssemblyName)

                ' SubMenús del Menú Operativos
                Dim lOperativosMenu As Integer
                lOperativosMenu = lNivMenuBal.CreateMenuItem(lReportMenuIntFlid, "Operativos", , m_AssemblyName)

                ' BALANZA
                Dim lBalanzaMenu As Integer
                lBalanzaMenu = lNivMenuBal.CreateMenuItem(lOperativosMenu, "Balanza y Auxiliares", , m_AssemblyName)
                ' Several labels in this group are also strings that VerifySINF_Ribbon searches
                ' for, so renaming one here breaks the ribbon lookup.
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lBalanzaMenu, "Balanza de Comprobación", , "REPORTE", lReportBAL.GetId("cxcBalanzaDeComprobacion"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Sharing, Drawing.Imaging.ImageFormat.Png), , m_AssemblyName)

                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lBalanzaMenu, "Auxiliar Mensual", , "REPORTE", lReportBAL.GetId("cxcAuxiliarDeCuentas"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_Search, Drawing.Imaging.ImageFormat.Png), , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lBalanzaMenu, "Auxiliar Anual", , "REPORTE", lReportBAL.GetId("cxcAuxiliarDeCuentasAnual"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_Information, Drawing.Imaging.ImageFormat.Png), , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lBalanzaMenu, "Auxiliar Mensual X Depto", , "REPORTE", lReportBAL.GetId("cxcAuxiliarDeCuentasDepto"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_New, Drawing.Imaging.ImageFormat.Png), , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lBalanzaMenu, "Auxiliar Anual X Depto", , "REPORTE", lReportBAL.GetId("cxcAuxiliarDeCuentasAnioDepto"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_Information_2, Drawing.Imaging.ImageFormat.Png), , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lBalanzaMenu, "Aux. Mensual X Depto y Nivel", , "REPORTE", lReportBAL.GetId("cxcAuxiliarDeCuentasDeptoNivel"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_Information_2, Drawing.Imaging.ImageFormat.Png), , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lBalanzaMenu, "Aux. Anual X Depto y Nivel", , "REPORTE", lReportBAL.GetId("cxcAuxiliarDeCuentasAnioDeptoNivel"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_Information_2, Drawing.Imaging.ImageFormat.Png), , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lBalanzaMenu, "Balanza de Comprobación Anual", , "REPORTE", lReportBAL.GetId("cxcBalanzaDeComprobacionAnual"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Sharing, Drawing.Imaging.ImageFormat.Png), , m_AssemblyName)

                'Polizas
                Dim lPolizasMenu As Integer
                lPolizasMenu = lNivMenuBal.CreateMenuItem(lOperativosMenu, "Pólizas", , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lPolizasMenu, "Pólizas x Fecha", , "REPORTE", lReportBAL.GetId("cxcPolizasxFecha"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Data_3_List_4, Drawing.Imaging.ImageFormat.Png), , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lPolizasMenu, "Pólizas x Fecha Resumida", , "REPORTE", lReportBAL.GetId("cxcPolizasXFechaResumen"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Data_3_Table_2, Drawing.Imaging.ImageFormat.Png), , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lPolizasMenu, "Pólizas Resumida x Depto", , "REPORTE", lReportBAL.GetId("cxcPolizasXFechaResumenDepto"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Data_3_Information_1, Drawing.Imaging.ImageFormat.Png), , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lPolizasMenu, "Pólizas x Fecha Con UUID", , "REPORTE", lReportBAL.GetId("cxcPolizasxFechaConUUID"), Nothing, , m_AssemblyName)

                ' These three statement reports hang directly under Operativos rather than in a
                ' subgroup.
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lOperativosMenu, "Balance General", , "REPORTE", lReportBAL.GetId("sinfBalanceGeneral"), Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lOperativosMenu, "Estado de Resultados", , "REPORTE", lReportBAL.GetId("sinfEstadoDeResultados"), Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lOperativosMenu, "Estado de Resultados Vista X Depto", , "REPORTE", lReportBAL.GetId("sinfEstadoDeResultadosXdepto"), Nothing, , m_AssemblyName)

                'Saldos y Flujo
                Dim lSaldosMenu As Integer
                lSaldosMenu = lNivMenuBal.CreateMenuItem(lOperativosMenu, "Saldos y Flujo", , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lSaldosMenu, "Saldos Diario", , "REPORTE", lReportBAL.GetId("sinfSaldosDiarios"), Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lSaldosMenu, "Saldos Promedio", , "REPORTE", lReportBAL.GetId("sinfSaldoAcumulado"), Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lSaldosMenu, "Flujo Efectivo", , "REPORTE", lReportBAL.GetId("REPORTEDEFLUJOCXC"), Nothing, , m_AssemblyName)

                'Reporte Gerencial 
                lNivMenuBal.CreateMenuItem(lReportMenuIntFlid, "Gerenciales", , m_AssemblyName)


                'Reporte Gerencial 
                lNivMenuBal.CreateMenuItem(lReportMenuIntFlid, "Exclusivos del Cliente", , m_AssemblyName)

                'Verificación del Nivel a los Procesos
                Dim lProcMenuIntFlid As Integer
                ' Procesos branch: the PROC option uses the level-process id that was obtained
                ' before the existence check.
                lProcMenuIntFlid = lNivMenuBal.CreateMenuItem(lNewMenuIntFlid, "Procesos", , m_AssemblyName)

                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lProcMenuIntFlid, "Niveles en Catálogo de Cuentas", , "PROC", lNivMenIntFlid, Nothing, , m_AssemblyName)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lProcMenuIntFlid, "Verificación de CheckaSINF", , "EXE", mDefaultCxCExe, "&USR &PASS CHK_SINF", Nothing, , m_AssemblyName)

                'Examenes
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lProcMenuIntFlid, "Importar SINF a Minetra", , "EXE", mDefaultCxCExe, "&USR &PASS SINF#0", Nothing, , m_AssemblyName)

                'Verificación del Nivel Manuales y Videos
                Dim lNewSupportMenuIntFlid As Integer
                ' Created with no options beneath it in this method.
                lNewSupportMenuIntFlid = lNivMenuBal.CreateMenuItem(lNewMenuIntFlid, "Manuales y Videos", , m_AssemblyName)

                ' CxC
                Dim lChkCxCBal As New CLS_ChkCxCBAL
                ' Receivables and payables menus are checked only on the branch that built the
                ' SINF tree.
                lChkCxCBal.VerifyCxCMenu()

                Dim lChkCxPBal As New CLS_ChkCxP_BAL
                lChkCxPBal.VerifyCxPMenu()
            End If

        Catch lExc As Exception
            ' Errors raised above, including the prerequisite messages, surface with the prefix
            ' "CLS_ChkSINFbal.Verify_SINFMenu:".
            Dim lExcMessage As String = String.Format("CLS_ChkSINFbal.Verify_SINFMenu: {0}", lExc.Message)
            Console.WriteLine(lExcMessage)
            Throw New Exception(lExcMessage)
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Adds SINF entries to the ribbon configuration only when no row has Description or
    ''' ProgramCode equal to 'SINF'. It inserts a root parent, then a SINF group and a Reportes
    ''' group under it. Under each group it adds one child per listed menu option, pointing to the
    ''' menu option id found by its exact label.
    ''' </summary>
    Private Sub VerifySINF_Ribbon()
        Dim lRibbonParentId As Integer
        Dim lRibbonConfigBal As New LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer.CLS_RibbonConfiguration()
        ' Fetched outside the Try, so a failure here is not wrapped with a method prefix.
        Dim lDtTable As DataTable = lRibbonConfigBal.GetSimpleTable()

        Try
            ' DataTable.Select filter on the literal 'SINF'; any matching row means the ribbon is
            ' treated as already installed.
            Dim lRows As DataRow() = lDtTable.Select("Description = 'SINF' or ProgramCode = 'SINF'")
            If lRows.Length <= 0 Then
                Dim lRibbonInfo As CLS_RibbonConfigurationInfo = New LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo()
                lRibbonInfo.Descripcion = m_AssemblyName
                lRibbonInfo.ParentId = 0
                lRibbonInfo.Order = 0
                ' The root is inserted with ItemType 0 and ParentId 0; groups use ItemType 1 and
                ' option entries ItemType 2.
                lRibbonInfo.ItemType = 0
                lRibbonInfo.ProgramCode = m_AssemblyName
                lRibbonParentId = lRibbonConfigBal.InsertParent(lRibbonInfo)

                lRibbonInfo = New CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo()
                lRibbonInfo.Descripcion = m_AssemblyName
                lRibbonInfo.ParentId = lRibbonParentId
                lRibbonInfo.Order = 0
                lRibbonInfo.ItemType = 1
                lRibbonInfo.ProgramCode = m_AssemblyName
                ' Id of the SINF group and parent of the operation options; the variable is reused
                ' later for the Reportes group id.
                Dim lParentId As Integer = lRibbonConfigBal.InsertParent(lRibbonInfo)

                'Operaciones
                Dim lListOptions As List(Of String) = New List(Of String)
                lListOptions.Add("Contabilizar Pólizas Ingresos")
                lListOptions.Add("Captura de Pólizas")
                lListOptions.Add("Catálogo de Cuentas")
                lListOptions.Add("Departamentos Contables")


                ' The menu-option table is read once and reused for both loops; the menu step must
                ' already have created every label listed here.
                Dim lMenuOptDT As DataTable = lRibbonConfigBal.GetOptionMenu()

                For Each lOptions As String In lListOptions
                    lRibbonInfo = New CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo()
                    ' Insertar Opción Catalogo de Cuentas
                    Dim lFindDR As DataRow = lMenuOptDT.Select(String.Format("Opcion = '{0}'", lOptions)).GetValue(0)
                    ' The row comes from an exact-label Select, so "Catálogo de Cuentas" does not
                    ' match "Catálogo de Cuentas Flujo", and the first match wins when a label
                    ' repeats. No match makes GetValue(0) throw an index exception that ends the
                    ' method. Column 0 is read as the menu id and column 1 as the description, so
                    ' the column order of GetOptionMenu matters.
                    Dim lMenuId As Integer = CInt(lFindDR(0))
                    Dim lDescripcion As String = CStr(lFindDR(1))
                    lRibbonInfo.Descripcion = lDescripcion
                    lRibbonInfo.ItemType = 2
                    lRibbonInfo.MenuOptionId = lMenuId
                    lRibbonInfo.Order = 0
                    lRibbonInfo.ParentId = lParentId
                    lRibbonInfo.ProgramCode = m_AssemblyName
                    lRibbonConfigBal.InsertChild(lRibbonInfo)
                Next

                ' Reportes
                lRibbonInfo = New CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo()
                lRibbonInfo.Descripcion = "Reportes"
                lRibbonInfo.ParentId = lRibbonParentId
                lRibbonInfo.Order = 0
                lRibbonInfo.ItemType = 1
                lRibbonInfo.ProgramCode = m_AssemblyName
                ' The Reportes group hangs from the root beside the SINF group, and its id
                ' replaces lParentId for the report loop.
                lParentId = lRibbonConfigBal.InsertParent(lRibbonInfo)

                Dim lListReports As List(Of String) = New List(Of String)
                ' Eight report labels from the Balanza and Pólizas groups go on the ribbon; the
                ' other report options stay menu-only.
                lListReports.Add("Balanza de Comprobación")
                lListReports.Add("Auxiliar Mensual")
                lListReports.Add("Auxiliar Anual")
                lListReports.Add("Auxiliar Mensual X Depto")
                lListReports.Add("Auxiliar Anual X Depto")
                lListReports.Add("Pólizas x Fecha")
                lListReports.Add("Pólizas x Fecha Resumida")
                lListReports.Add("Pólizas Resumida x Depto")

                For Each lReport As String In lListReports
                    lRibbonInfo = New CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo()
                    ' Insertar Opción Catalogo de Cuentas
                    Dim lFindDR As DataRow = lMenuOptDT.Select(String.Format("Opcion = '{0}'", lReport)).GetValue(0)
                    Dim lMenuId As Integer = CInt(lFindDR(0))
                    Dim lDescripcion As String = CStr(lFindDR(1))
                    lRibbonInfo.Descripcion = lDescripcion
                    lRibbonInfo.ItemType = 2
                    lRibbonInfo.MenuOptionId = lMenuId
                    lRibbonInfo.Order = 0
                    lRibbonInfo.ParentId = lParentId
                    lRibbonInfo.ProgramCode = m_AssemblyName
                    lRibbonConfigBal.InsertChild(lRibbonInfo)
                Next

                'CXC
                Dim lChkCxCBal As New CLS_ChkCxCBAL
                ' CxC and CxP ribbon entries are added only when the SINF entries were just
                ' inserted.
                lChkCxCBal.VerifyCxCRibbon()

                'CXP
                Dim lChkCxPBal As New CLS_ChkCxP_BAL
                lChkCxPBal.VerifyCxPRibbon()
            End If
        Catch ex As Exception
            ' Failures in this method are reported with the prefix
            ' "CLS_ChkCxPBAL.VerifyCxPRibbon:".
            Dim lExcMessage As String = String.Format("CLS_ChkCxPBAL.VerifyCxPRibbon: {0}", ex.Message)
            Console.WriteLine(lExcMessage)
            Throw New Exception(lExcMessage)
        End Try

    End Sub
    ''' <summary>
    ''' Seeds catalogs through each BAL's own InsertaRegistrosDefault in a fixed order; only the
    ''' import-policy configuration gets an argument, the ClavePolizaSINF key. The first failing
    ''' call skips the rest and is rethrown with the method prefix.
    ''' </summary>
    Private Sub InsertaRegistrosDefault()
        Try
            ' Registros al catalogo básico 
            Dim lTiposMovtoBal As New CLS_TipoMovimientosBAL
            lTiposMovtoBal.InsertaRegistrosDefault()

            ' Registros al catalogo 
            Dim lClvBusqBal As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ClaveBusquedaBAL
            lClvBusqBal.InsertaRegistrosDefault()

            ' Registros al catalogo 
            Dim lDeptoBal As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_DepartamentoBAL
            lDeptoBal.InsertaRegistrosDefault()

            ' Registros al catalogo 
            Dim lMesesBal As New CLS__MesesBAL
            lMesesBal.InsertaRegistrosDefault()

            ' Registros al catalogo 
            Dim lAniosBal As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_AniosBAL
            lAniosBal.InsertaRegistrosDefault()


            'Captura Numeros de cuenta maestro
            Dim lTiposCtaBal As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_TiposDeCuentaBAL
            lTiposCtaBal.InsertaRegistrosDefault()

            'Registro Config importanzación de Polizas
            Dim lImportaPolCfgBal As New CLS_ConfigImportaPolizaBAL
            lImportaPolCfgBal.InsertaRegistrosDefault(ClavePolizaSINF)

            ' Carga de Bancos de México
            Dim lBancoMexBal As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_BankBAL
            lBancoMexBal.InsertaRegistrosDefault()

            ' Carga de Días de Crédito
            Dim lDiasCreditoBal As New CLS_DiasCreditoBAL
            lDiasCreditoBal.InsertaRegistrosDefault()

            'Transferencias de fondos
            Dim lMovtosBal As New CLS_TipoTransferenciaBAL
            lMovtosBal.InsertaRegistrosDefault()


        Catch lExc As Exception
            Dim lExcMessage As String = String.Format("CLS_ChkSINFbal.InsertaRegistrosDefault: {0}", lExc.Message)
            Console.WriteLine(lExcMessage)
            Throw New Exception(lExcMessage)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Adds columns to two header tables if they are absent, checking information_schema.columns by
    ''' table name and column name on the system connection.
    ''' </summary>
    Private Sub AddNewFields()
        Try

            Dim lQuery As New StringBuilder
            Dim lNewField As String = "InteractiveMode"
            Dim lTableName As String
            ' The physical table name comes from the book name "ProceduresDb" and is spliced into
            ' both the lookup text and the ALTER text.
            lTableName = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName("ProceduresDb", LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString)
            lQuery.AppendFormat("SELECT * FROM information_schema.columns WHERE table_name='{0}' and column_name='{1}'  ", lTableName, lNewField)
            ' A Nothing result is taken to mean the column is absent.
            Dim lResult = SqlHelper.ExecuteScalar(lQuery.ToString, LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString)
            If lResult Is Nothing Then
                ' Appended to the same builder, so the batch sent is the lookup SELECT followed by
                ' the ALTER. Only InteractiveMode is checked; ConfirmationMessage is added in the
                ' same statement and is not checked on its own.
                lQuery.AppendFormat("ALTER TABLE {0} ADD {1} int, {2} nvarchar(500) ", lTableName, lNewField, "ConfirmationMessage")
                SqlHelper.ExecuteNonQuery(lQuery.ToString, LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString)
            End If

            ' A fresh builder keeps the first table's statements out of the second batch.
            lQuery = New StringBuilder
            lNewField = "BlockAutomaticPolicies"
            lTableName = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName("eConfigGral", LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString)
            lQuery.AppendFormat("SELECT * FROM information_schema.columns WHERE table_name = '{0}' and column_name= '{1}'", lTableName, lNewField)

            lResult = SqlHelper.ExecuteScalar(lQuery.ToString, LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString)
            If lResult Is Nothing Then
                lQuery.AppendFormat("ALTER TABLE {0} ADD {1} bit ", lTableName, lNewField)
                SqlHelper.ExecuteNonQuery(lQuery.ToString, LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString)
            End If


        Catch lExc As Exception
            ' Wrapped with the short prefix "AddNewFields:" without the class name, then wrapped
            ' again by the caller.
            Throw New Exception(String.Format("AddNewFields: {0}", lExc.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Corrects existing menu rows in dbDBFILE01 with one batch. It fills in report ids for three
    ''' aging-report entries and rewrites the parameter strings of two configuration options to the
    ''' values Verify_SINFMenu writes.
    ''' </summary>
    Private Sub RepairMenu()
        Try
            Dim lQuery As New StringBuilder

            Dim lReportBAL As New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL

            Dim lAntesSinFacturasCeros = lReportBAL.GetReport("cxcAntiguedadDeSaldosDetalladoSinFactCeros")
            Dim lAntesDetallado = lReportBAL.GetReport("cxcAntiguedadDeSaldosResumido")
            Dim lAntesHistorial = lReportBAL.GetReport("cxcAntiguedadDeSaldosDetallado")

            'Intercambio array de reportes de AntiguedadDeSaldos
            Dim lIdAntesSinFacturasCeros As Integer = lAntesSinFacturasCeros.Id
            ' Each id is read from the object GetReport returned; the check below decides whether
            ' these ids are used.
            Dim lIdAntesDetallado As Integer = lAntesDetallado.Id
            Dim lIdAntesHistorial As Integer = lAntesHistorial.Id


            ' All three report ids must be positive; otherwise the id updates are left out and
            ' only the two parameter updates run.
            If lIdAntesSinFacturasCeros > 0 And lIdAntesHistorial > 0 And lIdAntesDetallado > 0 Then
                ' Mapping by code: the "Resumido" row gets cxcAntiguedadDeSaldosResumido,
                ' "Detallado" gets cxcAntiguedadDeSaldosDetalladoSinFactCeros, and "Historial"
                ' gets cxcAntiguedadDeSaldosDetallado. DESCLG01=0 limits each update to rows with
                ' no id yet, so a rerun leaves linked rows alone.
                lQuery.AppendLine(String.Format("UPDATE dbDBFILE01 SET DESCLG01={0} WHERE TIPO01=3 AND DESCCT01='Antiguedad de Saldos Resumido' AND DESCLG01=0", lIdAntesDetallado))

                lQuery.AppendLine(String.Format("UPDATE dbDBFILE01 SET DESCLG01={0} WHERE TIPO01=3 AND DESCCT01='Antiguedad de Saldos Detallado' AND DESCLG01=0", lIdAntesSinFacturasCeros))
                lQuery.AppendLine(String.Format("UPDATE dbDBFILE01 SET DESCLG01={0} WHERE TIPO01=3 AND DESCCT01='Antiguedad de Saldos Historial' AND DESCLG01=0", lIdAntesHistorial))
            End If


            ' Joins option rows to their parent menu rows, and changes only SINF rows labelled
            ' "Configuración General" whose parameter is "&USR &PASS CONFIG" to CG.
            lQuery.AppendLine("UPDATE dbDBFILE01 set PARAM01='&USR &PASS CG'")
            lQuery.AppendLine("FROM dbDBFILE01 as f inner join dbNIVMEN00 as m on f.idpadre01=m.id")
            lQuery.AppendLine("WHERE PROGRAMCODE00='SINF' AND ProgramCode ='SINF'")
            lQuery.AppendLine("AND TIPO01=1 AND PARAM01 = '&USR &PASS CONFIG' AND OPCION00='Configuración General'")

            ' This statement writes CONFIG for "Config. General BackOffice" after the first
            ' statement has run. The first statement also filters on a different label, so it
            ' never picks up these rows.
            lQuery.AppendLine("UPDATE dbDBFILE01 set PARAM01='&USR &PASS CONFIG'")
            lQuery.AppendLine("FROM dbDBFILE01 as f inner join dbNIVMEN00 as m on f.idpadre01=m.id")
            lQuery.AppendLine("WHERE PROGRAMCODE00='SINF' AND ProgramCode ='SINF'")
            lQuery.AppendLine("AND TIPO01=1 AND PARAM01 = '&USR &PASS CONFIGGUARDATA' AND OPCION00='Config. General BackOffice'")
            ' All statements go in one ExecuteNonQuery on EstuderConnectionString, while
            ' AddNewFields uses SystemConnectionString.
            SqlHelper.ExecuteNonQuery(lQuery.ToString, LORVAVEX.PROCNASA.[GLOBAL].CONFIG.EstuderConnectionString)

        Catch lExc As Exception
            Throw New Exception(String.Format("RepairMenu: {0}", lExc.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Builds the Financial Statements workspace menu once. Its root is found by OptionName and
    ''' ParentId 0, not by ProgramCode as in Verify_SINFMenu, and every row here uses the workspace
    ''' name as program code.
    ''' </summary>
    Private Sub Verify_EFMenu()
        Dim lEspacioTrabjo As String = "Estados Financieros"
        Try
            'Verificación del Nivel de Menú
            Dim lNivMenuArch As New CLS_MenuInfo
            lNivMenuArch.OptionName = lEspacioTrabjo
            lNivMenuArch.ParentId = 0
            Dim lNivMenuBal As New CLS_MENU
            Dim lNivMenuList As List(Of CLS_MenuInfo) = lNivMenuBal.FindBy(lNivMenuArch)
            If lNivMenuList Is Nothing OrElse lNivMenuList.Count = 0 Then

                Dim lNewMenuIntFlid As Integer = lNivMenuBal.CreateMenuItem(0, lEspacioTrabjo, "", lEspacioTrabjo)

                Dim lBookBal As New CoreFoundation.eBOOK.BusinessLayer.CLS_Book
                'Verificación del Nivel Cierre Mensual/Anual
                Dim lNewSysMenuIntFlid As Integer
                lNewSysMenuIntFlid = lNivMenuBal.CreateMenuItem(lNewMenuIntFlid, "Cierre Mensual", "", lEspacioTrabjo)

                ' EXE options here name their executables directly instead of using
                ' mDefaultCxCExe.
                Dim lNewOpcMenuIntFlid As Integer = lNivMenuBal.CreateMenuOption(lNewSysMenuIntFlid, "Importa Info. Contpaq - Minetra", , "EXE", "AldeviaNL.EXE", "&USR &PASS CONTPAQ", Nothing, , lEspacioTrabjo)

                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewSysMenuIntFlid, "Importa Info. BackOffice - EF", , "EXE", "SINF.EXE", "&USR &PASS EF_CIERRE", Nothing, , lEspacioTrabjo)

                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewSysMenuIntFlid, "Importa Info. SINF [DOS] - Minetra", , "EXE", "SINF.EXE", "&USR &PASS X", Nothing, , lEspacioTrabjo)
                ' Shares "&USR &PASS EF_X" with the three statement options below, so all four
                ' entries launch the same executable with the same arguments.
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewSysMenuIntFlid, "Recalcula Mes Balanza", , "EXE", "SINF.EXE", "&USR &PASS EF_X", Nothing, , lEspacioTrabjo)

                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lNewSysMenuIntFlid, "Genera Archivos Excel", , "EXE", "PrismaDashBoards.EXE", "&USR &PASS AE", Nothing, , lEspacioTrabjo)

                Dim lUtilariasLid As Integer
                lUtilariasLid = lNivMenuBal.CreateMenuItem(lNewSysMenuIntFlid, "Utilerías", , lEspacioTrabjo)
                ' The second argument sets secondary text that tells apart two rebuild options
                ' with almost the same label.
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lUtilariasLid, "Recontruye Catálogo Maestro EF", "BackOffice-Minetra", "EXE", "SINF.EXE", "&USR &PASS EF_CATMAESTR", Nothing, , lEspacioTrabjo)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lUtilariasLid, "Recontruye Catálogo Maestro", "Interfasado Contpaq", "EXE", "PrismaDashBoards.EXE", "&USR &PASS AF", Nothing, , lEspacioTrabjo)

                'Crear la opción Estado de Resultados
                Dim lEstadosFinancierosLid As Integer
                lEstadosFinancierosLid = lNivMenuBal.CreateMenuItem(lNewMenuIntFlid, "Estados Financieros", , lEspacioTrabjo)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lEstadosFinancierosLid, "Estado de Resultados", , "EXE", "SINF.EXE", "&USR &PASS EF_X", Nothing, , lEspacioTrabjo)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lEstadosFinancierosLid, "Balance General", , "EXE", "SINF.EXE", "&USR &PASS EF_X", Nothing, , lEspacioTrabjo)
                lNewOpcMenuIntFlid = lNivMenuBal.CreateMenuOption(lEstadosFinancierosLid, "<Todos EF y Anexos>", , "EXE", "SINF.EXE", "&USR &PASS EF_X", Nothing, , lEspacioTrabjo)

            End If

        Catch lExc As Exception
            Dim lExcMessage As String = String.Format("CLS_ChkSINFbal.Verify_EFMenu: {0}", lExc.Message)
            Console.WriteLine(lExcMessage)
            Throw New Exception(lExcMessage)
        End Try
    End Sub

    ''' <summary>
    ''' Seeds the Financial Statements catalogs: years, companies, data types, formulas and
    ''' BackOffice configuration, in that order. Years were already seeded by
    ''' InsertaRegistrosDefault earlier in the same run, so that call is made a second time here.
    ''' </summary>
    Private Sub InsertaRegistrosDefault_EF()
        Try


            ' Registros al catalogo 
            Dim lMesesBal As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_AniosBAL
            lMesesBal.InsertaRegistrosDefault()

            ' Registros al catalogo del EMPRESA
            Dim lEmpresasBAL As New CLS_EmpresasBAL
            lEmpresasBAL.InsertaRegistrosDefault()

            ' Registros al catalogo de Tipos de Datos
            Dim lTiposDatosBAL As New CLS_TipoDeDatosBAL
            lTiposDatosBAL.InsertaRegistrosDefault()

            'Inserta Formulas
            Dim lFormulasBal As New CLS_FormulasTempoBAL
            lFormulasBal.InsertaRegistrosDefault()

            'Inserta valores de configuración general para BackOffice EF
            Dim lBackOffice_BAL As New CLS_BackOffice_ConfigBAL
            lBackOffice_BAL.InsertaRegistrosDefault()

        Catch lExc As Exception
            Dim lExcMessage As String = String.Format("CLS_ChkSINFbal.InsertaRegistrosDefault_EF: {0}", lExc.Message)
            Console.WriteLine(lExcMessage)
            Throw New Exception(lExcMessage)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' For three years around the current one, and for each of the codes R, P and H, asks
    ''' CLS_BookDatosPHRbal for a structure tied to the SubirDatosPHR template with E001, then
    ''' checks it with the flag True. That gives nine structures per run; with Now.Year = Y they
    ''' cover Y, Y+1 and Y−1.
    ''' </summary>
    Private Sub Create_sinfEF_BooksPHR()
        Try
            Dim lBookphrBal As New CLS_BookDatosPHRbal
            Dim lBook As New CoreFoundation.eBOOK.BusinessLayer.CLS_Book()
            Dim lBkEstrucCfg As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure

            Dim lBookName As String = "SubirDatosPHR"
            ' The template id is read from the SubirDatosPHR book that GetDefaultBookStruct
            ' registers through CLS_SubirDatosPHRbal, so that book must exist before this runs.
            Dim lTemplateId As Integer = lBook.GetBook(lBookName).TemplateId


            lBkEstrucCfg = lBookphrBal.GetBookStructure(m_AssemblyName, lTemplateId, "R", "E001", Now.Year)
            lBook.VerifyBookStruct(lBkEstrucCfg, True)
            lBkEstrucCfg = lBookphrBal.GetBookStructure(m_AssemblyName, lTemplateId, "P", "E001", Now.Year)
            lBook.VerifyBookStruct(lBkEstrucCfg, True)
            lBkEstrucCfg = lBookphrBal.GetBookStructure(m_AssemblyName, lTemplateId, "H", "E001", Now.Year)
            lBook.VerifyBookStruct(lBkEstrucCfg, True)

            lBkEstrucCfg = lBookphrBal.GetBookStructure(m_AssemblyName, lTemplateId, "R", "E001", Now.Year + 1)
            lBook.VerifyBookStruct(lBkEstrucCfg, True)
            lBkEstrucCfg = lBookphrBal.GetBookStructure(m_AssemblyName, lTemplateId, "P", "E001", Now.Year + 1)
            lBook.VerifyBookStruct(lBkEstrucCfg, True)
            lBkEstrucCfg = lBookphrBal.GetBookStructure(m_AssemblyName, lTemplateId, "H", "E001", Now.Year + 1)
            lBook.VerifyBookStruct(lBkEstrucCfg, True)

            lBkEstrucCfg = lBookphrBal.GetBookStructure(m_AssemblyName, lTemplateId, "R", "E001", Now.Year - 1)
            lBook.VerifyBookStruct(lBkEstrucCfg, True)
            lBkEstrucCfg = lBookphrBal.GetBookStructure(m_AssemblyName, lTemplateId, "P", "E001", Now.Year - 1)
            lBook.VerifyBookStruct(lBkEstrucCfg, True)
            lBkEstrucCfg = lBookphrBal.GetBookStructure(m_AssemblyName, lTemplateId, "H", "E001", Now.Year - 1)
            lBook.VerifyBookStruct(lBkEstrucCfg, True)

        Catch lExc As Exception
            ' Errors are reported under the name CrearTripletaBooksPHR; search the console output
            ' for that string.
            Dim lExcMessage As String = String.Format("CLS_ChkSINFbal.CrearTripletaBooksPHR: {0}", lExc.Message)
            Console.WriteLine(lExcMessage)
            Throw New Exception(lExcMessage)
        Finally

        End Try
    End Sub


    ''' <summary>
    ''' Writes the procedure record with code eCuentaFlujoCode. An existing record with a positive
    ''' Id is reused, otherwise a new one is made, and in both cases code, name and script text are
    ''' set before Save.
    ''' </summary>
    Private Sub CreateCuentaFlujoProcedure()
        Dim lProcDb01Bal As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ProceduresDbBAL
        Dim lProcDb01Info As CLS_ProceduresDbInfo = lProcDb01Bal.GetEntityObjects("eCuentaFlujoCode")
        ' An Id of 0 or less counts as not found.
        If lProcDb01Info Is Nothing OrElse lProcDb01Info.Id <= 0 Then
            lProcDb01Info = New CLS_ProceduresDbInfo
        End If

        lProcDb01Info.Code = "eCuentaFlujoCode"
        lProcDb01Info.Name = "eCuentaFlujo"
        ' The script text is regenerated on every call, so edits to GetStoreProcedure reach the
        ' record the next time the install runs.
        lProcDb01Info.StoredProcedure = GetStoreProcedure()

        lProcDb01Bal.Save(lProcDb01Info)
    End Sub

    ''' <summary>
    ''' Returns the text of a T-SQL batch, with no CREATE PROCEDURE header, that fills the level
    ''' columns of ecuentaflujo. For each row it writes the row's own description and account key
    ''' into TextoNivelN and NivelN, where N is NivelSum. It then copies levels 1 to N−1 from the
    ''' nearest preceding row of a higher level.
    ''' </summary>
    Private Function GetStoreProcedure()
        Dim lQuery As New StringBuilder
        ' The cursor variables mirror the four selected columns.
        lQuery.AppendLine("DECLARE")
        lQuery.AppendLine("@Num_Doc Int,")
        lQuery.AppendLine("@NivelSum Int,")
        lQuery.AppendLine("@Descripcion Nvarchar(255),")
        lQuery.AppendLine("@CveCtaContable Int")

        lQuery.AppendLine("")

        ' Rows with num_doc 0 or less are skipped. Ordering by NivelSum first finishes every
        ' level-1 row before any level-2 row, so a parent's inherited columns are already filled
        ' when its children copy them.
        lQuery.AppendLine("DECLARE FillCtaInfo CURSOR FOR")
        lQuery.AppendLine("")
        lQuery.AppendLine("SELECT  Num_Doc, NivelSum, Descripcion, CveCtaContable")
        lQuery.AppendLine("FROM ecuentaflujo")
        lQuery.AppendLine("where num_doc > 0")
        lQuery.AppendLine("ORDER BY NivelSum, CveCtaContable")
        lQuery.AppendLine("")
        lQuery.AppendLine("OPEN FillCtaInfo")
        ' The first FETCH happens before the WHILE; the loop body ends with a second FETCH, and
        ' @@FETCH_STATUS = 0 keeps the loop going while rows remain.
        lQuery.AppendLine("FETCH FillCtaInfo INTO  @Num_Doc, @NivelSum, @Descripcion, @CveCtaContable  WHILE (@@FETCH_STATUS = 0 ) BEGIN")
        lQuery.AppendLine("")
        lQuery.AppendLine("--- PARTE 1")
        ' Column names are built from NivelSum: NivelSum 3 gives TextoNivel3 and Nivel3, which is
        ' why the UPDATE has to be dynamic SQL.
        lQuery.AppendLine("Declare @TextoNivel nvarchar(100); set @TextoNivel = 'TextoNivel'+ convert(nvarchar(50),@NivelSum);")
        lQuery.AppendLine("Declare @NivelCuenta nvarchar(50); set @NivelCuenta = 'Nivel'+ convert(nvarchar(50),@NivelSum);")
        lQuery.AppendLine("Declare @Sql nvarchar(max);")
        ' Doubling single quotes keeps an apostrophe in the description from ending the string
        ' literal. Example: Descripcion 'Caja y Bancos', CveCtaContable 1100, Num_Doc 7 and
        ' NivelSum 2 build UPDATE ECUENTAFLUJO SET TextoNivel2 = 'Caja y Bancos', Nivel2 = '1100'
        ' where num_doc = 7.
        lQuery.AppendLine("set @Sql = N'UPDATE ECUENTAFLUJO SET ' + @TextoNivel + N' = ''' + REPLACE(@Descripcion, '''', '''''') + N''', ' + @NivelCuenta +")
        lQuery.AppendLine("N' = ''' + convert(nvarchar(50),@CveCtaContable) + N''' where num_doc =  ' + convert(nvarchar(50), @Num_Doc);")
        lQuery.AppendLine("exec(@Sql)")
        lQuery.AppendLine("---PARTE 2")
        ' Picks the nearest earlier account of a higher level: the largest CveCtaContable below
        ' the current one among rows with a smaller NivelSum. Example: for account 1105 at level
        ' 3, with 1100 at level 2 and 1000 at level 1, 1100 is chosen. SELECT INTO creates #TMP
        ' afresh on each iteration.
        lQuery.AppendLine("SELECT TOP 1 * INTO #TMP FROM ECUENTAFLUJO WHERE CVECTACONTABLE < @CveCtaContable AND NIVELSUM < @NivelSum ORDER BY CVECTACONTABLE DESC;")
        ' The parent's texts are escaped in the temporary copy because they are about to be
        ' spliced into another dynamic UPDATE.
        lQuery.AppendLine("UPDATE #TMP SET TEXTONIVEL1 = REPLACE(TEXTONIVEL1, '''', ''''''), TEXTONIVEL2 = REPLACE(TEXTONIVEL2, '''', ''''''), TEXTONIVEL3 = REPLACE(TEXTONIVEL3, '''', ''''''), TEXTONIVEL4 = REPLACE(TEXTONIVEL4, '''', ''''''), TEXTONIVEL5 = REPLACE(TEXTONIVEL5, '''', ''''''), TEXTONIVEL6 = REPLACE(TEXTONIVEL6, '''', ''''''), TEXTONIVEL7 = REPLACE(TEXTONIVEL7, '''', '''''');")
        lQuery.AppendLine("")
        ' In T-SQL a DECLARE inside a loop does not reset a variable, so the two SELECT ... = NULL
        ' lines below clear all sixteen values on each row before they are read from #TMP.
        lQuery.AppendLine("DECLARE @TXNIVEL1 NVARCHAR(100); DECLARE @TXNIVEL2 NVARCHAR(100); DECLARE @TXNIVEL3 NVARCHAR(100);")
        lQuery.AppendLine("DECLARE @TXNIVEL4 NVARCHAR(100); DECLARE @TXNIVEL5 NVARCHAR(100); DECLARE @TXNIVEL6 NVARCHAR(100);")
        lQuery.AppendLine("DECLARE @TXNIVEL7 NVARCHAR(100); DECLARE @TXNIVEL8 NVARCHAR(100);")
        lQuery.AppendLine("")
        lQuery.AppendLine("DECLARE @NIVCTA1 NVARCHAR(50); DECLARE @NIVCTA2 NVARCHAR(50); DECLARE @NIVCTA3 NVARCHAR(50);")
        lQuery.AppendLine("DECLARE @NIVCTA4 NVARCHAR(50); DECLARE @NIVCTA5 NVARCHAR(50); DECLARE @NIVCTA6 NVARCHAR(50);")
        lQuery.AppendLine("DECLARE @NIVCTA7 NVARCHAR(50); DECLARE @NIVCTA8 NVARCHAR(50);")
        lQuery.AppendLine("SELECT @TXNIVEL1 = NULL, @TXNIVEL2 = NULL, @TXNIVEL3 = NULL, @TXNIVEL4 = NULL, @TXNIVEL5 = NULL, @TXNIVEL6 = NULL, @TXNIVEL7 = NULL, @TXNIVEL8 = NULL;")
        lQuery.AppendLine("SELECT @NIVCTA1 = NULL, @NIVCTA2 = NULL, @NIVCTA3 = NULL, @NIVCTA4 = NULL, @NIVCTA5 = NULL, @NIVCTA6 = NULL, @NIVCTA7 = NULL, @NIVCTA8 = NULL;")
        ' One branch per level from 2 to 8, where level N copies levels 1 to N−1; level 1 and any
        ' level above 8 get only the PARTE 1 update. If #TMP is empty or a copied column is NULL,
        ' the concatenated @Sql becomes NULL under SQL Server's default CONCAT_NULL_YIELDS_NULL
        ' setting, and EXEC then runs nothing for that row.
        lQuery.AppendLine("IF (@NivelSum = 2) BEGIN")
        lQuery.AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP; SELECT  @NIVCTA1 = NIVEL1 FROM #TMP;")
        ' Example: for a level-2 row whose parent is 1000 with TEXTONIVEL1 'Activo', this builds
        ' UPDATE ECUENTAFLUJO SET TEXTONIVEL1 = 'Activo', NIVEL1 = '1000' WHERE NUM_DOC = <current
        ' Num_Doc>.
        lQuery.AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N'''' + ', NIVEL1 = ''' + @NIVCTA1 + N'''' + ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
        lQuery.AppendLine("exec (@Sql)")
        lQuery.AppendLine("END")
        lQuery.AppendLine("IF (@NivelSum = 3) BEGIN")
        lQuery.AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP; SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;")
        lQuery.AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; ")
        lQuery.AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N'''' + ', TEXTONIVEL2 = ''' + @TXNIVEL2 + N''''+ ', NIVEL1 = ''' + @NIVCTA1 + N''''")
        lQuery.AppendLine("+ ', NIVEL2 = ''' + @NIVCTA2 + N'''' + ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
        lQuery.AppendLine("exec (@Sql)")
        lQuery.AppendLine("END")
        lQuery.AppendLine("IF (@NivelSum = 4) BEGIN")
        lQuery.AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP; SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP; SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;")
        lQuery.AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT @NIVCTA2 = NIVEL2 FROM #TMP; SELECT @NIVCTA3 = NIVEL3 FROM #TMP;")
        lQuery.AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N'''' + ', TEXTONIVEL2 = ''' + @TXNIVEL2 + N'''' + ', TEXTONIVEL3 = ''' + @TXNIVEL3 + N''''")
        lQuery.AppendLine("+ ', NIVEL1 = ''' + @NIVCTA1 + N'''' + ', NIVEL2 = ''' + @NIVCTA2 + N'''' + ', NIVEL3 = ''' + @NIVCTA3 + N''''")
        lQuery.AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
        lQuery.AppendLine("exec (@Sql)")
        lQuery.AppendLine("END")
        lQuery.AppendLine("IF (@NivelSum = 5) BEGIN")
        lQuery.AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP;SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;SELECT  @TXNIVEL4 = TEXTONIVEL4 FROM #TMP;")
        lQuery.AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT @NIVCTA2 = NIVEL2 FROM #TMP; SELECT @NIVCTA3 = NIVEL3 FROM #TMP; SELECT @NIVCTA4 = NIVEL4 FROM #TMP;  ")
        lQuery.AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N'''' + ', TEXTONIVEL2 = ''' + @TXNIVEL2 + N'''' + ', TEXTONIVEL3 = ''' + @TXNIVEL3 + N''''")
        lQuery.AppendLine("+ ', TEXTONIVEL4 = ''' + @TXNIVEL4 + N''''")
        lQuery.AppendLine("+ ', NIVEL1 = ''' + @NIVCTA1 + N'''' + ', NIVEL2 = ''' + @NIVCTA2 + N'''' + ', NIVEL3 = ''' + @NIVCTA3 + N'''' + ', NIVEL4 = ''' + @NIVCTA4 + N''''")
        lQuery.AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
        lQuery.AppendLine("exec (@Sql)")
        lQuery.AppendLine("END")
        lQuery.AppendLine("IF (@NivelSum = 6) BEGIN")
        lQuery.AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP;SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;SELECT  @TXNIVEL4 = TEXTONIVEL4 FROM #TMP;")
        lQuery.AppendLine("SELECT  @TXNIVEL5 = TEXTONIVEL5 FROM #TMP;")
        lQuery.AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; SELECT  @NIVCTA3 = NIVEL3 FROM #TMP; SELECT  @NIVCTA4 = NIVEL4 FROM #TMP; ")
        lQuery.AppendLine("SELECT  @NIVCTA5 = NIVEL5 FROM #TMP; ")
        lQuery.AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N'''' + ', TEXTONIVEL2 = ''' + @TXNIVEL2 + N'''' + ', TEXTONIVEL3 = ''' + @TXNIVEL3 + N''''")
        lQuery.AppendLine("+ ', TEXTONIVEL4 = ''' + @TXNIVEL4 + N'''' + ', TEXTONIVEL5 = ''' + @TXNIVEL5 + N''''")
        lQuery.AppendLine("+ ', NIVEL1 = ''' + @NIVCTA1 + N'''' + ', NIVEL2 = ''' + @NIVCTA2 + N''''+ ', NIVEL3 = ''' + @NIVCTA3 + N''''+ ', NIVEL4 = ''' + @NIVCTA4 + N'''' + ', NIVEL5 = ''' + @NIVCTA5 + N''''")
        lQuery.AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
        lQuery.AppendLine("exec (@Sql)")
        lQuery.AppendLine("END")
        lQuery.AppendLine("IF (@NivelSum = 7) BEGIN")
        lQuery.AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP;SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;SELECT  @TXNIVEL4 = TEXTONIVEL4 FROM #TMP;")
        lQuery.AppendLine("SELECT  @TXNIVEL5 = TEXTONIVEL5 FROM #TMP;SELECT  @TXNIVEL6 = TEXTONIVEL6 FROM #TMP;")
        lQuery.AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; SELECT  @NIVCTA3 = NIVEL3 FROM #TMP; SELECT  @NIVCTA4 = NIVEL4 FROM #TMP; ")
        lQuery.AppendLine("SELECT  @NIVCTA5 = NIVEL5 FROM #TMP; SELECT  @NIVCTA6 = NIVEL6 FROM #TMP; ")
        lQuery.AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET'+ ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N''''+ ', TEXTONIVEL2 = ''' + @TXNIVEL2 + N''''+ ', TEXTONIVEL3 = ''' + @TXNIVEL3 + N''''")
        lQuery.AppendLine("+ ', TEXTONIVEL4 = ''' + @TXNIVEL4 + N''''+ ', TEXTONIVEL5 = ''' + @TXNIVEL5 + N''''+ ', TEXTONIVEL6 = ''' + @TXNIVEL6 + N''''")
        lQuery.AppendLine("+ ', NIVEL1 = ''' + @NIVCTA1 + N''''+ ', NIVEL2 = ''' + @NIVCTA2 + N''''+ ', NIVEL3 = ''' + @NIVCTA3 + N''''+ ', NIVEL4 = ''' + @NIVCTA4 + N''''")
        lQuery.AppendLine("+ ', NIVEL5 = ''' + @NIVCTA5 + N''''+ ', NIVEL6 = ''' + @NIVCTA6 + N''''")
        lQuery.AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
        lQuery.AppendLine("exec (@Sql)")
        lQuery.AppendLine("END")
        lQuery.AppendLine("IF (@NivelSum = 8) BEGIN")
        lQuery.AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP;SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;SELECT  @TXNIVEL4 = TEXTONIVEL4 FROM #TMP;")
        lQuery.AppendLine("SELECT  @TXNIVEL5 = TEXTONIVEL5 FROM #TMP;SELECT  @TXNIVEL6 = TEXTONIVEL6 FROM #TMP;SELECT  @TXNIVEL7 = TEXTONIVEL7 FROM #TMP;")
        lQuery.AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; SELECT  @NIVCTA3 = NIVEL3 FROM #TMP; SELECT  @NIVCTA4 = NIVEL4 FROM #TMP; ")
        lQuery.AppendLine("SELECT  @NIVCTA5 = NIVEL5 FROM #TMP; SELECT  @NIVCTA6 = NIVEL6 FROM #TMP; SELECT  @NIVCTA7 = NIVEL7 FROM #TMP; ")
        lQuery.AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET'+ ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N''''+ ', TEXTONIVEL2 = ''' + @TXNIVEL2 + N''''+ ', TEXTONIVEL3 = ''' + @TXNIVEL3 + N''''")
        lQuery.AppendLine("+ ', TEXTONIVEL4 = ''' + @TXNIVEL4 + N''''+ ', TEXTONIVEL5 = ''' + @TXNIVEL5 + N''''+ ', TEXTONIVEL6 = ''' + @TXNIVEL6 + N''''")
        lQuery.AppendLine("+ ', TEXTONIVEL7 = ''' + @TXNIVEL7 + N''''")
        lQuery.AppendLine("+ ', NIVEL1 = ''' + @NIVCTA1 + N'''' + ', NIVEL2 = ''' + @NIVCTA2 + N''''+ ', NIVEL3 = ''' + @NIVCTA3 + N''''+ ', NIVEL4 = ''' + @NIVCTA4 + N''''")
        lQuery.AppendLine("+ ', NIVEL5 = ''' + @NIVCTA5 + N''''+ ', NIVEL6 = ''' + @NIVCTA6 + N''''+ ', NIVEL7 = ''' + @NIVCTA7 + N''''")
        lQuery.AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
        lQuery.AppendLine("exec (@Sql)")
        lQuery.AppendLine("END")
        ' #TMP is dropped before the next FETCH because the next iteration's SELECT INTO would
        ' fail if the table still existed.
        lQuery.AppendLine("DROP TABLE #TMP;")
        lQuery.AppendLine("FETCH FillCtaInfo INTO  @Num_Doc, @NivelSum, @Descripcion, @CveCtaContable;")
        lQuery.AppendLine("END")
        ' The cursor is closed and deallocated after the loop, so its name is free to be declared
        ' again on a later run.
        lQuery.AppendLine("CLOSE FillCtaInfo")
        lQuery.AppendLine("DEALLOCATE FillCtaInfo")
        Return lQuery.ToString
    End Function


End Class
End Namespace
