' Installs and checks the module whose program code is m_AssemblyName, on top of the shared book
' framework. ExecuteAssemblyBookStructure is the entry point: after the base class runs, it seeds
' default catalog rows, help fields, scripts, reports and subsets, and stores the flow-account
' procedure text. It then builds the menu, the ribbon and the permissions, in that order.
' GetDefaultBookStruct separately returns the book structures the module declares. The menu and
' ribbon builders act only when no root entry for the module exists yet, and the ribbon finds its
' targets by the exact captions the menu builder wrote. The larger methods catch failures in their
' Try blocks, print them to the console and rethrow them with the method name as a prefix.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects


Namespace BusinessLayer
''' <summary>
''' Overrides the framework's assembly hooks: name, description, icon, URL, the list of book
''' structures, and the install routine that seeds data and builds navigation for this module.
''' </summary>
Public Class CLS_ChkCxP_BAL
    Inherits LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_AssemblyStructure

#Region "--Informacion del Assembly--"
    ''' <summary>
    ''' Serves as the program code stamped on every menu item, ribbon node and book structure this
    ''' class creates. VerifyCxPRibbon filters on the literal 'CxP' rather than on this constant, so
    ''' that filter must change if this value changes.
    ''' </summary>
    Const m_AssemblyName As String = "CxP"
    Const m_AssemblyDescription As String = "Módulo Cuentas por Pagar."
    ''' <summary>
    ''' Every "EXE" menu option except one launches this executable, passing an argument string that
    ''' starts with "&amp;USR &amp;PASS" and ends with a code for the option.
    ''' </summary>
    Const mDefaultCxCExe As String = "Sinf.exe"
    ''' <summary>
    ''' Left empty unless a caller sets it. VerifyCxPMenu passes it to the chart-of-accounts object
    ''' before that object looks up or creates the account tree configuration.
    ''' </summary>
    Public ApplicationPath As String = ""
    ''' <summary>
    ''' Key of the voucher capture configuration. ExecuteAssemblyBookStructure creates it through
    ''' GetOrCreateCapturaPoliza, and VerifyCxPMenu reads it back through GetCapturaPolizaCxC_CxP.
    ''' Both calls must use the same key, or the menu build throws.
    ''' </summary>
    Const ClavePolizaCxP As String = "PolizaCxC"
#End Region
    ''' <summary>
    ''' Runs the full install in a fixed order. Data, subsets, reports, books and the integrator
    ''' configuration are created first because VerifyCxPMenu looks them up by id or name and throws
    ''' if some are missing. The menu comes before VerifyCxPRibbon because the ribbon links to menu
    ''' options by caption. Reaching End Function with no Return gives 0 in VB, so success returns 0
    ''' and failure throws.
    ''' </summary>
    Public Overrides Function ExecuteAssemblyBookStructure() As Integer

        Try

            ' The base structure is set up first and its return value is ignored. The
            ' module-specific seeding below runs only if the base call does not throw.
            MyBase.ExecuteAssemblyBookStructure()

            ' Seeds catalog rows such as movement types, departments, months, years, account
            ' types, banks, credit days and transfer types before the account and configuration
            ' defaults below are inserted.
            InsertaRegistrosDefault()

            ' Seeds the default chart of accounts and then the flow-account defaults, through the
            ' same object.
            Dim BankBAL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
            BankBAL.InsertaRegistrosDefault()
            BankBAL.InsertaRegistrosDefaultFlujo()

            ' Registers the VAT-account help fields before inserting the general configuration
            ' defaults.
            Dim cfgGral As New CLS_ConfigGralBAL
            cfgGral.AyudaCampos_CuentasIVA()
            cfgGral.InsertaRegistrosDefault()

            ' The "__" class seeds this module's project variables.
            Dim projVarBAL As New CLS__CxCProjectVariablesBAL
            projVarBAL.InsertaRegistrosDefault()

            ' The book name "ePoliza" matches the one used in GetDefaultBookStruct and
            ' VerifyCxPMenu. This call must run before the menu build, which throws when the
            ' capture configuration for ClavePolizaCxP cannot be found.
            Dim polBAL As New CLS_PolizaBAL("ePoliza")
            polBAL.GetOrCreateCapturaPoliza(ClavePolizaCxP)
            ' Adds lookup help to the voucher book: level-8 account, search key, movement type,
            ' level-8 department and level-8 flow account, plus the import of account
            ' descriptions.
            polBAL.AyudaCampo_CuentaNivel8()
            polBAL.AyudaCampo_ClaveBusqueda()
            polBAL.AyudaCampo_TipoMovimiento()
            polBAL.AyudaCampo_DepartamentoNivel8()
            polBAL.ImportacionDescripCuenta()
            polBAL.AyudaCampo_CuentaFlujoNivel8()

            ' This script object is kept so that the voucher index can be created later, after the
            ' module's own scripts have run.
            Dim script As New CLS__ScriptsSINFbal
            script.ExecuteScript_fnt_SaldoInicial_CveCtaContable_ESALDO()

            ' Report definitions are created here. VerifyCxPMenu later resolves "REPORTE" options
            ' by report name through CLS_ReportBAL.GetId, so these definitions have to exist
            ' first.
            Dim rptCxP As New CLS_BasicCxPReportBAL
            rptCxP.CreateBasicReports()

            Dim rptSinf As New CLS_BasicSINFReportBAL
            rptSinf.CreateBasicReports()

            ' Both default subsets are created ahead of the menu, which looks up
            ' "SubSet-CXP_DiasCredito" and "SubSet-CXP_RecepcionDocto" by name to attach "SUBSET"
            ' options.
            Dim diasCredBAL As New CLS_DiasCreditoBAL
            diasCredBAL.GetOrCreateDefaultSubset()

            Dim recepDoctoBAL As New CLS_RecepcionDoctoBAL
            recepDoctoBAL.GetOrCreateDefaultSubset()


            'Proveedores
            Dim eSupplierBAL As New CLS_eSuppierBAL
            ' Shows the template fields on the supplier book and then imports suppliers.
            eSupplierBAL.ShowCamposPlantilla()
            eSupplierBAL.ImportProveedor()

            Dim supplierBAL As New CLS_SupplierBAL
            ' Creates the default integrator ahead of the menu. VerifyCxPMenu calls the same
            ' method again and throws if it returns Nothing. The value kept here is not read again
            ' in this method.
            Dim integradorCfgInfo As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_IntegradorConfigInfo = supplierBAL.GetOrCreateDefaultIntegrador()
            ' Reuses the document-reception object created above to register its help fields,
            ' after the supplier setup has run.
            recepDoctoBAL.InsertarAyudas()

            'ScriptsCXP
            Dim scriptsCxpBAL As New CLS__ScriptsCxPBAL
            ' Deploys this module's database functions and scripts: balance per invoice, invoice
            ' VAT, VAT balance, supplier tax id, checkbook search key and the checkbook id script.
            scriptsCxpBAL.ExecuteScript_fnt_CXP_SaldoXFactura()
            scriptsCxpBAL.ExecuteScript_fnt_CXP_Iva_DeFactura()
            scriptsCxpBAL.ExecuteScript_fnt_CXP_SaldoIva_DeFactura()
            scriptsCxpBAL.ExecuteScript_fnt_CXP_RFCProveedor()
            scriptsCxpBAL.ExecuteScript_CveBusqChequera()
            scriptsCxpBAL.ExecuteScript_Pt18_idChequera()

            ' Runs after the module scripts, on the shared script object created earlier.
            script.Execute_createIndex_Poliza_CveCtaContableNumReferencia()

            'Sistema Contable
            Dim sistemaContableBAL As New CLS_SistemaContableBAL
            ' Registers or reuses the accounting system identified by "SINF".
            sistemaContableBAL.GetOrCreateSistemaContable("SINF")

            ' Creates the checkbook and transfer-type subsets. The menu's "Config. Chequeras" and
            ' "Tipos de Transferencia" options look these up by subset name.
            Me.InsertaSubSetDefault()

            ' Stores, and does not run, the T-SQL text that fills the level columns of the
            ' flow-account table.
            Me.CreateCuentaFlujoProcedure()

            'Creacion de departamentos virtuales
            Dim deptosVirtualBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_DepartamentosVirtualBAL
            ' Virtual departments get their help field and description import here. The menu links
            ' to their book through GetId("DepartamentosVirtual").
            deptosVirtualBAL.AyudaCampo_DepartamentoNivel8()
            deptosVirtualBAL.ImportacionDescripDepto()

            'Todo lo que tenga que ver con la creacion de Menu
            Me.VerifyCxPMenu()

            'RebbonConfig
            Me.VerifyCxPRibbon()

            'Funciones de Seguridad
            Dim perm As New CoreFoundation.eBook.BusinessLayer.Sinf.CLS_PermissionBAL
            ' Permissions are checked last, after the menu and ribbon they relate to have been
            ' built.
            perm.VerifySinfPermissions()

        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the message. Nested failures
            ' stack their prefixes, for example "CLS_ChkCxP_BAL.ExecuteAssemblyBookStructure:
            ' CLS_ChkCxP_BAL.InsertaRegistrosDefault: <original message>".
            Dim msg As String = String.Format("CLS_ChkCxP_BAL.ExecuteAssemblyBookStructure: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try

    End Function

    ''' <summary>
    ''' Creates the checkbook subset first and then the transfer-type subset, each through its own
    ''' get-or-create call, so running this again does not depend on whether they already exist.
    ''' </summary>
    Private Sub InsertaSubSetDefault()
        Dim Chequera As New CLS_ChequerasBAL
        Chequera.GetOrCreateDefaultSubset()

        Dim TipoTransferencia As New CLS_TipoTransferenciaBAL
        TipoTransferencia.GetOrCreateDefaultSubset()

    End Sub

    ''' <summary>
    ''' Upserts one stored-procedure record keyed by code "eCuentaFlujoCode", with its name and its
    ''' SQL text built by GetStoreProcedure.
    ''' </summary>
    Private Sub CreateCuentaFlujoProcedure()
        Dim procBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ProceduresDbBAL
        Dim procInfo As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ProceduresDbInfo = procBAL.GetEntityObjects("eCuentaFlujoCode")
        ' A missing record, or one without a positive Id, is replaced by a fresh object. That case
        ' saves a new record, while a found record is saved with its loaded Id.
        If procInfo Is Nothing OrElse procInfo.Id <= 0 Then
            procInfo = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ProceduresDbInfo()
        End If
        With procInfo
            .Code = "eCuentaFlujoCode"
            .Name = "eCuentaFlujo"
            ' The SQL text is rebuilt on every install, so a saved record always receives the
            ' current GetStoreProcedure text.
            .StoredProcedure = GetStoreProcedure()
        End With

        procBAL.Save(procInfo)
    End Sub

    ''' <summary>
    ''' Builds a T-SQL batch that walks the flow-account table in account-key order. For each row it
    ''' writes the row's own description and key into the level columns for its NivelSum, then
    ''' copies levels 1 to NivelSum-1 from the closest earlier row at a lower level. Because parents
    ''' sort before their children, a parent's level columns are already filled when its children
    ''' are read, so each row inherits the whole chain above it.
    ''' </summary>
    Private Function GetStoreProcedure()
        Dim str As New System.Text.StringBuilder
        With str
            .AppendLine("DECLARE")
            ' Cursor targets, one for each column selected below. @Descripcion holds up to 255
            ' characters.
            .AppendLine("@Num_Doc Int,")
            .AppendLine("@NivelSum Int,")
            .AppendLine("@Descripcion Nvarchar(255),")
            .AppendLine("@CveCtaContable Int")
            .AppendLine("")
            ' The filter skips rows whose num_doc is zero or negative. Ordering by CveCtaContable
            ' is required because Part 2 relies on earlier keys having been processed already.
            .AppendLine("DECLARE FillCtaInfo CURSOR FOR")
            .AppendLine("")
            .AppendLine("SELECT  Num_Doc, NivelSum, Descripcion, CveCtaContable")
            .AppendLine("FROM ecuentaflujo")
            .AppendLine("where num_doc > 0 ORDER BY CveCtaContable")
            .AppendLine("")
            .AppendLine("OPEN FillCtaInfo")
            ' The first FETCH runs once before the loop. The loop continues while @@FETCH_STATUS
            ' is 0, and a second FETCH at the end of the body moves to the next row.
            .AppendLine("FETCH FillCtaInfo INTO  @Num_Doc, @NivelSum, @Descripcion, @CveCtaContable  WHILE (@@FETCH_STATUS = 0 ) BEGIN")
            .AppendLine("")
            .AppendLine("--- PARTE 1")
            ' The target columns are named from the level. For NivelSum 3, this gives TextoNivel3
            ' and Nivel3, which is why the update has to be dynamic SQL.
            .AppendLine("Declare @TextoNivel nvarchar(100); set @TextoNivel = 'TextoNivel'+ convert(nvarchar(50),@NivelSum);")
            .AppendLine("Declare @NivelCuenta nvarchar(50); set @NivelCuenta = 'Nivel'+ convert(nvarchar(50),@NivelSum);")
            .AppendLine("Declare @Sql nvarchar(max);")
            ' Single quotes in the description are doubled so it can be placed inside a quoted
            ' literal of the dynamic statement. For example, O'Brien becomes O''Brien.
            .AppendLine("Declare @DescripcionSql nvarchar(max); set @DescripcionSql = REPLACE(@Descripcion, '''', '''''');")
            ' Example: Num_Doc 7, NivelSum 2, Descripcion "Bancos", CveCtaContable 110 builds
            ' UPDATE ECUENTAFLUJO SET TextoNivel2 = 'Bancos', Nivel2 = '110' where num_doc = 7.
            .AppendLine("set @Sql = N'UPDATE ECUENTAFLUJO SET ' + @TextoNivel + N' = ''' + @DescripcionSql + N''', ' + @NivelCuenta +")
            .AppendLine("N' = ''' + convert(nvarchar(50),@CveCtaContable) + N''' where num_doc =  ' + convert(nvarchar(50), @Num_Doc);")
            .AppendLine("exec(@Sql)")
            .AppendLine("---PARTE 2")
            ' Picks the row with the greatest key below the current one among rows at a lower
            ' level. For a row at level 3, this is normally its level-2 parent. If no row
            ' qualifies, #TMP is created empty.
            .AppendLine("SELECT TOP 1 * INTO #TMP FROM ECUENTAFLUJO WHERE CVECTACONTABLE < @CveCtaContable AND NIVELSUM < @NivelSum ORDER BY CVECTACONTABLE DESC;")
            ' Copied texts go into another quoted literal, so their quotes are doubled as well.
            ' Levels 1 to 7 are the only texts ever copied, since a level-8 row inherits at most
            ' seven levels.
            .AppendLine("UPDATE #TMP SET TEXTONIVEL1 = REPLACE(TEXTONIVEL1, '''', ''''''), TEXTONIVEL2 = REPLACE(TEXTONIVEL2, '''', ''''''), TEXTONIVEL3 = REPLACE(TEXTONIVEL3, '''', ''''''), TEXTONIVEL4 = REPLACE(TEXTONIVEL4, '''', ''''''), TEXTONIVEL5 = REPLACE(TEXTONIVEL5, '''', ''''''), TEXTONIVEL6 = REPLACE(TEXTONIVEL6, '''', ''''''), TEXTONIVEL7 = REPLACE(TEXTONIVEL7, '''', '''''');")
            .AppendLine("")
            .AppendLine("DECLARE @TXNIVEL1 NVARCHAR(100); DECLARE @TXNIVEL2 NVARCHAR(100); DECLARE @TXNIVEL3 NVARCHAR(100);")
            .AppendLine("DECLARE @TXNIVEL4 NVARCHAR(100); DECLARE @TXNIVEL5 NVARCHAR(100); DECLARE @TXNIVEL6 NVARCHAR(100);")
            .AppendLine("DECLARE @TXNIVEL7 NVARCHAR(100); DECLARE @TXNIVEL8 NVARCHAR(100);")
            .AppendLine("")
            .AppendLine("DECLARE @NIVCTA1 NVARCHAR(50); DECLARE @NIVCTA2 NVARCHAR(50); DECLARE @NIVCTA3 NVARCHAR(50);")
            .AppendLine("DECLARE @NIVCTA4 NVARCHAR(50); DECLARE @NIVCTA5 NVARCHAR(50); DECLARE @NIVCTA6 NVARCHAR(50);")
            .AppendLine("DECLARE @NIVCTA7 NVARCHAR(50); DECLARE @NIVCTA8 NVARCHAR(50);")
            ' A SELECT that assigns from an empty #TMP leaves the variables unchanged, so they are
            ' reset on every row. Without the reset, values left over from the previous cursor row
            ' would be written.
            .AppendLine("SELECT @TXNIVEL1 = NULL, @TXNIVEL2 = NULL, @TXNIVEL3 = NULL, @TXNIVEL4 = NULL, @TXNIVEL5 = NULL, @TXNIVEL6 = NULL, @TXNIVEL7 = NULL, @TXNIVEL8 = NULL;")
            .AppendLine("SELECT @NIVCTA1 = NULL, @NIVCTA2 = NULL, @NIVCTA3 = NULL, @NIVCTA4 = NULL, @NIVCTA5 = NULL, @NIVCTA6 = NULL, @NIVCTA7 = NULL, @NIVCTA8 = NULL;")
            ' At level 2, only level 1 is inherited. Level-1 rows match no branch and keep only
            ' what Part 1 wrote.
            .AppendLine("IF (@NivelSum = 2) BEGIN")
            .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP; SELECT  @NIVCTA1 = NIVEL1 FROM #TMP;")
            ' Under the default null-concatenation setting, a NULL among the copied values makes
            ' @Sql NULL, and the EXEC runs nothing. The row then keeps only its own level from
            ' Part 1.
            .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N'''' + ', NIVEL1 = ''' + @NIVCTA1 + N'''' + ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
            .AppendLine("exec (@Sql)")
            .AppendLine("END")
            .AppendLine("IF (@NivelSum = 3) BEGIN")
            .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP; SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;")
            .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; ")
            .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N'''' + ', TEXTONIVEL2 = ''' + @TXNIVEL2 + N''''+ ', NIVEL1 = ''' + @NIVCTA1 + N''''")
            .AppendLine("+ ', NIVEL2 = ''' + @NIVCTA2 + N'''' + ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
            .AppendLine("exec (@Sql)")
            .AppendLine("END")
            ' Each deeper branch follows the same pattern with one more level. For example, a
            ' level-4 row copies TEXTONIVEL1 to 3 and NIVEL1 to 3 from the row chosen into #TMP.
            .AppendLine("IF (@NivelSum = 4) BEGIN")
            .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP; SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP; SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;")
            .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT @NIVCTA2 = NIVEL2 FROM #TMP; SELECT @NIVCTA3 = NIVEL3 FROM #TMP;")
            .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N'''' + ', TEXTONIVEL2 = ''' + @TXNIVEL2 + N'''' + ', TEXTONIVEL3 = ''' + @TXNIVEL3 + N''''")
            .AppendLine("+ ', NIVEL1 = ''' + @NIVCTA1 + N'''' + ', NIVEL2 = ''' + @NIVCTA2 + N'''' + ', NIVEL3 = ''' + @NIVCTA3 + N''''")
            .AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
            .AppendLine("exec (@Sql)")
            .AppendLine("END")
            .AppendLine("IF (@NivelSum = 5) BEGIN")
            .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP;SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;SELECT  @TXNIVEL4 = TEXTONIVEL4 FROM #TMP;")
            .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT @NIVCTA2 = NIVEL2 FROM #TMP; SELECT @NIVCTA3 = NIVEL3 FROM #TMP; SELECT @NIVCTA4 = NIVEL4 FROM #TMP;  ")
            .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N'''' + ', TEXTONIVEL2 = ''' + @TXNIVEL2 + N'''' + ', TEXTONIVEL3 = ''' + @TXNIVEL3 + N''''")
            .AppendLine("+ ', TEXTONIVEL4 = ''' + @TXNIVEL4 + N''''")
            .AppendLine("+ ', NIVEL1 = ''' + @NIVCTA1 + N'''' + ', NIVEL2 = ''' + @NIVCTA2 + N'''' + ', NIVEL3 = ''' + @NIVCTA3 + N'''' + ', NIVEL4 = ''' + @NIVCTA4 + N''''")
            .AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
            .AppendLine("exec (@Sql)")
            .AppendLine("END")
            .AppendLine("IF (@NivelSum = 6) BEGIN")
            .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP;SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;SELECT  @TXNIVEL4 = TEXTONIVEL4 FROM #TMP;")
            .AppendLine("SELECT  @TXNIVEL5 = TEXTONIVEL5 FROM #TMP;")
            .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; SELECT  @NIVCTA3 = NIVEL3 FROM #TMP; SELECT  @NIVCTA4 = NIVEL4 FROM #TMP; ")
            .AppendLine("SELECT  @NIVCTA5 = NIVEL5 FROM #TMP; ")
            .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N'''' + ', TEXTONIVEL2 = ''' + @TXNIVEL2 + N'''' + ', TEXTONIVEL3 = ''' + @TXNIVEL3 + N''''")
            .AppendLine("+ ', TEXTONIVEL4 = ''' + @TXNIVEL4 + N'''' + ', TEXTONIVEL5 = ''' + @TXNIVEL5 + N''''")
            .AppendLine("+ ', NIVEL1 = ''' + @NIVCTA1 + N'''' + ', NIVEL2 = ''' + @NIVCTA2 + N''''+ ', NIVEL3 = ''' + @NIVCTA3 + N''''+ ', NIVEL4 = ''' + @NIVCTA4 + N'''' + ', NIVEL5 = ''' + @NIVCTA5 + N''''")
            .AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
            .AppendLine("exec (@Sql)")
            .AppendLine("END")
            .AppendLine("IF (@NivelSum = 7) BEGIN")
            .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP;SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;SELECT  @TXNIVEL4 = TEXTONIVEL4 FROM #TMP;")
            .AppendLine("SELECT  @TXNIVEL5 = TEXTONIVEL5 FROM #TMP;SELECT  @TXNIVEL6 = TEXTONIVEL6 FROM #TMP;")
            .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; SELECT  @NIVCTA3 = NIVEL3 FROM #TMP; SELECT  @NIVCTA4 = NIVEL4 FROM #TMP; ")
            .AppendLine("SELECT  @NIVCTA5 = NIVEL5 FROM #TMP; SELECT  @NIVCTA6 = NIVEL6 FROM #TMP; ")
            .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET'+ ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N''''+ ', TEXTONIVEL2 = ''' + @TXNIVEL2 + N''''+ ', TEXTONIVEL3 = ''' + @TXNIVEL3 + N''''")
            .AppendLine("+ ', TEXTONIVEL4 = ''' + @TXNIVEL4 + N''''+ ', TEXTONIVEL5 = ''' + @TXNIVEL5 + N''''+ ', TEXTONIVEL6 = ''' + @TXNIVEL6 + N''''")
            .AppendLine("+ ', NIVEL1 = ''' + @NIVCTA1 + N''''+ ', NIVEL2 = ''' + @NIVCTA2 + N''''+ ', NIVEL3 = ''' + @NIVCTA3 + N''''+ ', NIVEL4 = ''' + @NIVCTA4 + N''''")
            .AppendLine("+ ', NIVEL5 = ''' + @NIVCTA5 + N''''+ ', NIVEL6 = ''' + @NIVCTA6 + N''''")
            .AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
            .AppendLine("exec (@Sql)")
            .AppendLine("END")
            ' The deepest branch. A level-8 row copies levels 1 to 7, and its own level 8 was
            ' already set in Part 1.
            .AppendLine("IF (@NivelSum = 8) BEGIN")
            .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP;SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;SELECT  @TXNIVEL4 = TEXTONIVEL4 FROM #TMP;")
            .AppendLine("SELECT  @TXNIVEL5 = TEXTONIVEL5 FROM #TMP;SELECT  @TXNIVEL6 = TEXTONIVEL6 FROM #TMP;SELECT  @TXNIVEL7 = TEXTONIVEL7 FROM #TMP;")
            .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; SELECT  @NIVCTA3 = NIVEL3 FROM #TMP; SELECT  @NIVCTA4 = NIVEL4 FROM #TMP; ")
            .AppendLine("SELECT  @NIVCTA5 = NIVEL5 FROM #TMP; SELECT  @NIVCTA6 = NIVEL6 FROM #TMP; SELECT  @NIVCTA7 = NIVEL7 FROM #TMP; ")
            .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET'+ ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N''''+ ', TEXTONIVEL2 = ''' + @TXNIVEL2 + N''''+ ', TEXTONIVEL3 = ''' + @TXNIVEL3 + N''''")
            .AppendLine("+ ', TEXTONIVEL4 = ''' + @TXNIVEL4 + N''''+ ', TEXTONIVEL5 = ''' + @TXNIVEL5 + N''''+ ', TEXTONIVEL6 = ''' + @TXNIVEL6 + N''''")
            .AppendLine("+ ', TEXTONIVEL7 = ''' + @TXNIVEL7 + N''''")
            .AppendLine("+ ', NIVEL1 = ''' + @NIVCTA1 + N'''' + ', NIVEL2 = ''' + @NIVCTA2 + N''''+ ', NIVEL3 = ''' + @NIVCTA3 + N''''+ ', NIVEL4 = ''' + @NIVCTA4 + N''''")
            .AppendLine("+ ', NIVEL5 = ''' + @NIVCTA5 + N''''+ ', NIVEL6 = ''' + @NIVCTA6 + N''''+ ', NIVEL7 = ''' + @NIVCTA7 + N''''")
            .AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
            .AppendLine("exec (@Sql)")
            .AppendLine("END")
            ' #TMP is dropped on each pass because SELECT ... INTO fails if the table still exists
            ' when the next row is processed.
            .AppendLine("DROP TABLE #TMP;")
            .AppendLine("FETCH FillCtaInfo INTO  @Num_Doc, @NivelSum, @Descripcion, @CveCtaContable;")
            .AppendLine("END")
            ' Closing and deallocating free the cursor name, so the stored text can run again in
            ' the same session.
            .AppendLine("CLOSE FillCtaInfo")
            .AppendLine("DEALLOCATE FillCtaInfo")
        End With
        Return str.ToString()

    End Function

    Public Overrides Function GetAssemblyDescription() As String
        Return m_AssemblyDescription
    End Function

    ''' <summary>
    ''' The icon comes from the project's embedded resources.
    ''' </summary>
    Public Overrides Function GetAssemblyIcon() As System.Drawing.Image
        Return My.Resources.CxP2
    End Function

    Public Overrides Function GetAssemblyName() As String
        Return m_AssemblyName
    End Function

    Public Overrides Function GetAssemblyUrl() As String
        Return ""
    End Function

    ''' <summary>
    ''' Returns the book structures this module declares, each tagged with m_AssemblyName. The list
    ''' order follows the calls below, from configuration and catalogs through vouchers, suppliers,
    ''' payment documents, checkbooks and departments. Any failure throws instead of returning a
    ''' partial list.
    ''' </summary>
    Public Overrides Function GetDefaultBookStruct() As System.Collections.Generic.List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookStructure)
        Try

            Dim lstBooks As New List(Of CLS_BookStructure)

            Dim configBAL As New CLS_ConfigGralBAL
            lstBooks.Add(configBAL.GetBookStructure(m_AssemblyName))

            'Compañia
            Dim comp As New CLS_CompaniaBAL
            lstBooks.Add(comp.GetCompanyInfoBookStructure(m_AssemblyName))

            Dim tipoMovtoBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_TipoMovimientosBAL
            lstBooks.Add(tipoMovtoBAL.GetBookStructure(m_AssemblyName))

            Dim departamentosBAL As New CLS_DepartamentoBAL
            lstBooks.Add(departamentosBAL.GetBookStructure(m_AssemblyName))

            Dim clavebusquedaBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ClaveBusquedaBAL
            lstBooks.Add(clavebusquedaBAL.GetBookStructure(m_AssemblyName))

            'Catalogo de Cuentas
            Dim cuentasBAL As New CLS_CuentaContableBAL
            lstBooks.Add(cuentasBAL.GetBookStructure(m_AssemblyName))

            'Relacion cuenta Depto
            Dim cuentadeptoBAL As New CLS_CuentaContableBAL
            ' Uses the same account class to describe the account-department relation, passing the
            ' two book names "eCuentaContable" and "eDepartamentoContable".
            lstBooks.Add(cuentadeptoBAL.GetRelacionCuentaDeptoBookStructure(m_AssemblyName, "", "eCuentaContable", "eDepartamentoContable"))

            Dim cuentasFlujoBAL As New CLS_CuentaContableBAL
            ' The flow-account structure comes from the account class, not from a separate flow
            ' class.
            lstBooks.Add(cuentasFlujoBAL.GetCuentaFlujoBookStructure(m_AssemblyName))

            Dim mesesBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_MesesBAL
            lstBooks.Add(mesesBAL.GetBookStructure(m_AssemblyName))

            Dim aniosBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_AniosBAL
            lstBooks.Add(aniosBAL.GetBookStructure(m_AssemblyName))

            Dim tiposCuentaBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_TiposDeCuentaBAL
            lstBooks.Add(tiposCuentaBAL.GetBookStructure(m_AssemblyName))

            ' Uses the same "ePoliza" book name as the install and menu code.
            Dim CapturaPolBAL As New CLS_PolizaBAL("ePoliza")
            lstBooks.Add(CapturaPolBAL.GetBookStructure(m_AssemblyName))

            Dim SaldoBAL As New CLS_SaldoBAL
            lstBooks.Add(SaldoBAL.GetBookStructure(m_AssemblyName))

            Dim routeBAL As New CLS_DiasCreditoBAL
            lstBooks.Add(routeBAL.GetBookStructure(m_AssemblyName))

            'Proveedores
            Dim supplierBAL As New CLS_SupplierBAL
            lstBooks.Add(supplierBAL.GetBookStructure(m_AssemblyName))

            ' A second structure from the supplier class, built by a separate method for supplier
            ' users.
            Dim supplierUSersBAL As New CLS_SupplierBAL
            lstBooks.Add(supplierUSersBAL.GetBookStructureSupplierUsers(m_AssemblyName))

            Dim configImpPolBAL As New CLS_ConfigImportaPolizaBAL
            lstBooks.Add(configImpPolBAL.GetBookStructure(m_AssemblyName))
            Dim importaPolBAL As New CLS_ImportaPolizaBAL
            lstBooks.Add(importaPolBAL.GetBookStructure(m_AssemblyName))

            'Documentos Por Pagar
            Dim docNtUnoBAL As New CLS_GenDoctosPagoBAL
            lstBooks.Add(docNtUnoBAL.GetBookStructure(m_AssemblyName))

            'Chequeras
            Dim chequeras As New CLS_ChequerasBAL
            lstBooks.Add(chequeras.GetBookStructure(m_AssemblyName))

            Dim configChequeraBAL As New CLS_ConfigChequeraProvBAL
            lstBooks.Add(configChequeraBAL.GetBookStructure(m_AssemblyName))

            'Seleccion de documentos por pagar
            Dim docsSeleccion As New CLS_DB00pt18BAL
            lstBooks.Add(docsSeleccion.GetBookStructure(m_AssemblyName))

            'Auxiliar docs por pagar
            Dim auxiliar As New CLS_DB00po14BAL
            lstBooks.Add(auxiliar.GetBookStructure(m_AssemblyName))

            'Pol de Cheques x Proveedor
            Dim detalle_Cheques As New CLS_cxpDB00pt18_detBAL
            lstBooks.Add(detalle_Cheques.GetBookStructure(m_AssemblyName))

            Dim bankBAL As New CLS_BankBAL
            lstBooks.Add(bankBAL.GetBookStructure(m_AssemblyName))

            Dim recepDoctoBal As New CLS_RecepcionDoctoBAL
            lstBooks.Add(recepDoctoBal.GetBookStructure(m_AssemblyName))

            Dim privemexMT101BAL As New CLS_PrivemexMT101BAL
            lstBooks.Add(privemexMT101BAL.GetBookStructure(m_AssemblyName))

            Dim tipoTransfBal As New CLS_TipoTransferenciaBAL
            lstBooks.Add(tipoTransfBal.GetBookStructure(m_AssemblyName))

            'Empresas en DIOT
            Dim empDiotBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_EmpresasConsolidaBAL
            lstBooks.Add(empDiotBAL.GetBookStructure(m_AssemblyName))

            'Creacion de VDEPTO
            Dim deptoVirtualBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_DepartamentosVirtualBAL
            lstBooks.Add(deptoVirtualBAL.GetBookStructure(m_AssemblyName))

            ' Reaches here only when every structure call succeeded.
            Return lstBooks

        Catch ex As Exception
            ' Wraps the failure the same way as the install routine, prefixing this method's name.
            Dim msg As String = String.Format("CLS_ChkCxP_BAL.GetDefaultBookStruct: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try

    End Function

    ''' <summary>
    ''' Builds the whole module menu tree once. It checks first that the account tree, flow-account
    ''' tree, department tree, voucher capture and integrator configurations exist, then creates the
    ''' nodes. Each option stores a type string ("ARBOL", "BOOK", "SUBSET", "EXE", "REPORTE",
    ''' "CAPTURA", "INTEGRADOR") together with the id or executable it opens.
    ''' </summary>
    Public Sub VerifyCxPMenu()

        Try

            Dim subsetBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_SubSet
            Dim menuInfoWhere As New CLS_MenuInfo

            ' Searches for a top-level item (ParentId 0) belonging to this program code. Finding
            ' one means the menu was built before.
            menuInfoWhere.ProgramCode = m_AssemblyName
            menuInfoWhere.ParentId = 0

            Dim menuBAL As New CoreFoundation.Estuder.BusinessLayer.CLS_MENU
            Dim menuList As List(Of CLS_MenuInfo) = menuBAL.FindBy(menuInfoWhere)

            ' The whole tree is built only when no root exists. Options added here later will not
            ' reach an install that already has its root item.
            If menuList Is Nothing OrElse menuList.Count = 0 Then

                '.:: Creacion de Menu ::.
                '.:::::::::::::::::::::.

                Dim repBal As New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL
                ' ApplicationPath is copied into the account object before the tree configuration
                ' is looked up or created.
                Dim cuentasBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
                cuentasBAL.ApplicationPath = ApplicationPath
                Dim treeConfigInfo As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_BookTreeStructCfgInfo = cuentasBAL.GetOrCreateCuentaContableTreeConfig()
                ' All required configurations are checked before the first menu item is written. A
                ' missing one throws without creating any nodes.
                If treeConfigInfo Is Nothing OrElse treeConfigInfo.Id <= 0 Then
                    Throw New Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas.")
                End If
                Dim treeConfigInfoFlujo As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_BookTreeStructCfgInfo = cuentasBAL.GetOrCreateCuentaFlujoTreeConfig()
                If treeConfigInfoFlujo Is Nothing OrElse treeConfigInfoFlujo.Id <= 0 Then
                    Throw New Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas de Flujo.")
                End If

                Dim deptoBAL As New CLS_DepartamentoBAL
                Dim treeConfigDeptoInfo As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_BookTreeStructCfgInfo = deptoBAL.GetOrCreateDeptoContableTreeConfig()
                If treeConfigDeptoInfo Is Nothing OrElse treeConfigDeptoInfo.Id <= 0 Then
                    Throw New Exception("No fue posible encontrar el árbol jerarquico para el control de deptos.")
                End If

                Dim polBAL As New CLS_PolizaBAL("ePoliza")
                Dim polCfg As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_PolicyConfigInfo = polBAL.GetCapturaPolizaCxC_CxP(ClavePolizaCxP)
                If polCfg Is Nothing Then
                    Throw New Exception("No fue posible encontrar la configuración de la captura de póliza para CxP.")
                End If

                Dim integraBAL As New CLS_SupplierBAL
                Dim iCfgInfo As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_IntegradorConfigInfo = integraBAL.GetOrCreateDefaultIntegrador()
                If iCfgInfo Is Nothing Then
                    Throw New Exception("No fue posible encontrar la configuración del Integrador para book de eSupplier")
                End If

                'Parent Node m_AssemblyName
                Dim parentID As Integer = menuBAL.CreateMenuItem(0, m_AssemblyName, "", m_AssemblyName)

                ' Used to resolve "BOOK" options to book ids by book name.
                Dim bok As New CoreFoundation.eBook.BusinessLayer.CLS_Book

                '..:: CONFIGURACION ::.
                Dim configID As Integer = menuBAL.CreateMenuItem(parentID, "Configuración", "", m_AssemblyName)

                ' Creates a submenu under Configuración. No options are attached beneath it here.
                Dim inicializaID As Integer = menuBAL.CreateMenuItem(configID, "Inicializa Sistema", "", m_AssemblyName)

                'Catalogos
                'Config-Catálogos
                Dim configCatalogosID As Integer = menuBAL.CreateMenuItem(configID, "Configuración Básica", "", m_AssemblyName)
                ' CreateMenuOption takes the parent id, caption, an empty field, the type string,
                ' the target id, an optional PNG icon as a byte array (or Nothing), another empty
                ' field and the program code.
                Dim subMenuOptConfigProveedoresID As Integer = menuBAL.CreateMenuOption(configCatalogosID, "Catálogo de Proveedores", "", "INTEGRADOR", iCfgInfo.Id, PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Group, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                Dim subMenuOptConfigCuentasID As Integer = menuBAL.CreateMenuOption(configCatalogosID, "Catálogo de Cuentas", "", "ARBOL", treeConfigInfo.Id, PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_Search, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                Dim subMenuOptConfigCuentasFlujoID As Integer = menuBAL.CreateMenuOption(configCatalogosID, "Catálogo de Cuentas Flujo", "", "ARBOL", treeConfigInfoFlujo.Id, Nothing, "", m_AssemblyName)
                ' Subset ids are read by name. ExecuteAssemblyBookStructure creates these subsets
                ' before calling this method.
                Dim submenuoptdiascred As Integer = menuBAL.CreateMenuOption(configCatalogosID, "Días de Credito", "", "SUBSET", subsetBAL.GetSubSetConfiguration("SubSet-CXP_DiasCredito").Id, Nothing, "", m_AssemblyName)

                'Configuración Avanzada
                Dim configAvanzadaID As Integer = menuBAL.CreateMenuItem(configID, "Configuración Avanzada", "", m_AssemblyName)
                ' Book ids are resolved by name through the CLS_Book object created above.
                Dim SubMenuOptionCfgTipoMovtoID As Integer = menuBAL.CreateMenuOption(configAvanzadaID, "Tipos de Movimientos", "", "BOOK", bok.GetId("eTipoMovimiento"), Nothing, "", m_AssemblyName)
                Dim subMenuOptDeptoID As Integer = menuBAL.CreateMenuOption(configAvanzadaID, "Departamentos Contables", "", "ARBOL", treeConfigDeptoInfo.Id, PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_New, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                ' The only option that launches eBook.exe rather than mDefaultCxCExe. Its argument
                ' string is passed as it stands.
                Dim subMenuOptCoBAL As Integer = menuBAL.CreateMenuOption(configAvanzadaID, "Relación Cuenta-Deptos.", "", "EXE", "eBook.exe", "&USR &PASS XEBD240010 CXP", Nothing, "", m_AssemblyName)

                Dim subMenuOptClaveBusqID As Integer = menuBAL.CreateMenuOption(configAvanzadaID, "Claves de Busqueda", "", "BOOK", bok.GetId("eClaveBusqueda"), Nothing, "", m_AssemblyName)

                ' String.Format("{0}", mDefaultCxCExe) yields the executable name unchanged. Here
                ' and in the other "EXE" options, the text after "&USR &PASS" selects what the
                ' executable opens.
                Dim SubMenuOptCfGralID As Integer = menuBAL.CreateMenuOption(configAvanzadaID, "Configuración General", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CG", Nothing, "", m_AssemblyName)

                Dim SubMenuOptCfDoctosAImportarID As Integer = menuBAL.CreateMenuOption(configAvanzadaID, "Config. Importar de Documentos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CXP#2", Nothing, "", m_AssemblyName)

                Dim SubMenuOptConfChequeraID As Integer = menuBAL.CreateMenuOption(configAvanzadaID, "Config. Chequeras", "", "SUBSET", subsetBAL.GetSubSetConfiguration("SubSet-CxP_ConfigChequera").Id, Nothing, "", m_AssemblyName)
                Dim SubMenuOptChequeraProvID As Integer = menuBAL.CreateMenuOption(configAvanzadaID, "Config. Chequera/Proveedores", "", "BOOK", bok.GetId("cxpTab97"), Nothing, "", m_AssemblyName)

                Dim submenutipotransfer As Integer = menuBAL.CreateMenuOption(configAvanzadaID, "Tipos de Transferencia", "", "SUBSET", subsetBAL.GetSubSetConfiguration("SubSet-cxp_TipoTransferencia").Id, Nothing, "", m_AssemblyName)

                Dim subMenuOptDeptoVirtualID As Integer = menuBAL.CreateMenuOption(configAvanzadaID, "Departamentos Virtuales", "", "BOOK", bok.GetId("DepartamentosVirtual"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_New, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)

                '..:: Operacion Diaria ::..
                Dim diariaID As Integer = menuBAL.CreateMenuItem(parentID, "Operación", "", m_AssemblyName)

                '.::DIARIA::.
                Dim menuOptionDiariaID As Integer = menuBAL.CreateMenuItem(diariaID, "Diaria", "", m_AssemblyName)

                ' VerifyCxPRibbon searches for this caption, so renaming it stops the ribbon from
                ' linking to this option.
                Dim subMenuOptIDcxp As Integer = menuBAL.CreateMenuOption(menuOptionDiariaID, "Importar Documentos a Pólizas", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CXP#3", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Cabinet_2_Check, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                ' The capture option opens the configuration found through ClavePolizaCxP, using
                ' the id checked above.
                Dim menuoptcapturapol As Integer = menuBAL.CreateMenuOption(menuOptionDiariaID, "Captura de Pólizas", "", "CAPTURA", polCfg.Id, PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Window_Dialog, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)

                'Proveedores (parent)
                Dim diaCxPId As Integer = menuBAL.CreateMenuItem(menuOptionDiariaID, "Proveedores", "", m_AssemblyName)

                ' The four supplier options share the group node diaCxPId and differ only in the
                ' numeric code passed to the executable.
                Dim submenoptFirmaDestinoId As Integer = menuBAL.CreateMenuOption(diaCxPId, "Generación de Documentos por Pagar", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS 1251", Nothing, "", m_AssemblyName)

                Dim submenoptproveedor As Integer = menuBAL.CreateMenuOption(diaCxPId, "Selección de Documentos para Pago", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS 1252", Nothing, "", m_AssemblyName)

                Dim subsubmenoptproveedor As Integer = menuBAL.CreateMenuOption(diaCxPId, "Reporte de Documentos para Pago", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS 1253", Nothing, "", m_AssemblyName)

                Dim subsubsubmenoptproveedor As Integer = menuBAL.CreateMenuOption(diaCxPId, "Generación Previa de Documentos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS 1254", Nothing, "", m_AssemblyName)

                Dim menuoptemisiondocto As Integer = menuBAL.CreateMenuOption(menuOptionDiariaID, "Emisión de Documentos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CXP#4", Nothing, "", m_AssemblyName)
                Dim menuoptimpcont As Integer = menuBAL.CreateMenuOption(menuOptionDiariaID, "Impresión/Contabiliza Documentos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CXP#5", Nothing, "", m_AssemblyName)
                Dim menuopttransito As Integer = menuBAL.CreateMenuOption(menuOptionDiariaID, "Documentos en Tránsito", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CXP#6", Nothing, "", m_AssemblyName)
                Dim menuoptconsecdoc As Integer = menuBAL.CreateMenuOption(menuOptionDiariaID, "Consulta Consecutivo Documentos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CXP#7", Nothing, "", m_AssemblyName)
                Dim menuoptcancelcheq As Integer = menuBAL.CreateMenuOption(menuOptionDiariaID, "Cancelación Cheques", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CXP#8", Nothing, "", m_AssemblyName)
                Dim menuoptmanagerprov As Integer = menuBAL.CreateMenuOption(menuOptionDiariaID, "Manager Proveedores", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CXP_MNGR", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Group_Idea, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)


                'Recepcion de Ordenes de Compra
                Dim optrecepcionOC As Integer = menuBAL.CreateMenuOption(menuOptionDiariaID, "Recepción de Ordenes de Compra", "", "SUBSET", subsetBAL.GetSubSetConfiguration("SubSet-CXP_RecepcionDocto").Id, Nothing, "", m_AssemblyName)

                '.:: Operacion Mensual ::.
                Dim mensualID As Integer = menuBAL.CreateMenuItem(diariaID, "Mensual", "", m_AssemblyName)

                '.::Apertura-Cierre::.
                Dim subMenuOptAperturaID As Integer = menuBAL.CreateMenuOption(mensualID, "Apertura De Mes", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CIERRES APERTURA", Nothing, "", m_AssemblyName)
                ' The monthly opening, closing and recalculation options hang under "Mensual",
                ' which is a child of "Operación" (diariaID), not of "Diaria".
                Dim subMenuOptCierreID As Integer = menuBAL.CreateMenuOption(mensualID, "Cierre Mensual", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CIERRES CIERRE", Nothing, "", m_AssemblyName)

                '.::Recalcula Saldos::.
                Dim subMenuOptReCalculaSaldosID As Integer = menuBAL.CreateMenuOption(mensualID, "Recalculo De Saldos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CIERRES RECALCULO", Nothing, "", m_AssemblyName)

                '.::Operacion DIOT::.
                Dim menuOptDiotID As Integer = menuBAL.CreateMenuItem(mensualID, "DIOT", "", m_AssemblyName)
                ' Report ids are resolved by report name. The names are used exactly as given
                ' here, so each one must match an existing report definition.
                Dim menuOptReporteDiotID As Integer = menuBAL.CreateMenuOption(menuOptDiotID, "Reporte DIOT", "", "REPORTE", repBal.GetId("cxpRerporteDIOT"), Nothing, "", m_AssemblyName)
                Dim menuOptMarcarPagosReportadosDIOT As Integer = menuBAL.CreateMenuOption(menuOptDiotID, "Marcar Pagos Reportados DIOT", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS DIOT", Nothing, "", m_AssemblyName)
                Dim menuOptReporteDIOTHistID As Integer = menuBAL.CreateMenuOption(menuOptDiotID, "Reporte DIOT Historial", "", "REPORTE", repBal.GetId("cxpXXXX"), Nothing, "", m_AssemblyName)


                '..:: Reportería ::..
                Dim reportesID As Integer = menuBAL.CreateMenuItem(parentID, "Reportes", "", m_AssemblyName)

                '.::OPERATIVOS::.
                Dim operativosID As Integer = menuBAL.CreateMenuItem(reportesID, "Operativos", "", m_AssemblyName)

                '.::Antiguedades::.
                Dim mnuOptAntSldsResID As Integer = menuBAL.CreateMenuOption(operativosID, "Antiguedad de Saldos Resumido.", "", "REPORTE", repBal.GetId("cxpAntiguedadDeSaldosResumido"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Clipboard, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                ' The captions of the three aging options, including their trailing periods, are
                ' what VerifyCxPRibbon searches for.
                Dim mnuOptAntSldsDetID As Integer = menuBAL.CreateMenuOption(operativosID, "Antiguedad de Saldos Detallado.", "", "REPORTE", repBal.GetId("cxpAntiguedadDeSaldosDetalladoSinFactCeros"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Clipboard_Search, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                Dim mnuOptAntSaldosDetHistID As Integer = menuBAL.CreateMenuOption(operativosID, "Antiguedad de Saldos Historial.", "", "REPORTE", repBal.GetId("cxpAntiguedadDeSaldosDetallado"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Clipboard_History, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)

                'EdoCta
                Dim menuEdoCtaID As Integer = menuBAL.CreateMenuItem(operativosID, "Estados de Cuenta", "", m_AssemblyName)
                Dim menuAuxCxCOptSCFsID As Integer = menuBAL.CreateMenuOption(menuEdoCtaID, "Estado de Cuenta Detallado", "", "REPORTE", repBal.GetId("cxpEstadoDeCuentaDetalladoSinFactCeros"), Nothing, "", m_AssemblyName)
                Dim menuAuxCxCOptFID As Integer = menuBAL.CreateMenuOption(menuEdoCtaID, "Estado de Cuenta Historial", "", "REPORTE", repBal.GetId("cxpEstadoDeCuentaDetallado"), Nothing, "", m_AssemblyName)
                'BALANZA Y AUXILIARES
                Dim menuBalanzaAuxID As Integer = menuBAL.CreateMenuItem(operativosID, "Balanza y Auxiliares", "", m_AssemblyName)

                Dim menuOptBalanzaComID As Integer = menuBAL.CreateMenuOption(menuBalanzaAuxID, "Balanza de Comprobación", "", "REPORTE", repBal.GetId("cxcBalanzaDeComprobacion"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Sharing, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                Dim menuOptAuxCuentasMenID As Integer = menuBAL.CreateMenuOption(menuBalanzaAuxID, "Auxiliar Mensual", "", "REPORTE", repBal.GetId("cxcAuxiliarDeCuentas"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_Search, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                Dim menuOptAuxCuentasAnID As Integer = menuBAL.CreateMenuOption(menuBalanzaAuxID, "Auxiliar Anual", "", "REPORTE", repBal.GetId("cxcAuxiliarDeCuentasAnual"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_Information, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)

                'POLIZAS
                Dim menupolizasID As Integer = menuBAL.CreateMenuItem(operativosID, "Pólizas", "", m_AssemblyName)
                Dim menuOpPolfechaID As Integer = menuBAL.CreateMenuOption(menupolizasID, "Pólizas x Fecha", "", "REPORTE", repBal.GetId("cxcPolizasxFecha"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Data_3_List_4, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                Dim menuOptPolfechaRID As Integer = menuBAL.CreateMenuOption(menupolizasID, "Pólizas x Fecha Resumida", "", "REPORTE", repBal.GetId("cxcPolizasXFechaResumen"), PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Data_3_Table_2, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
                ' Launches the default executable with the code that exports vouchers.
                Dim menuOptPolizaContpaqID As Integer = menuBAL.CreateMenuOption(menupolizasID, "Exportar Póliza Contpaq", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS POLIZACONTPAQ", Nothing, "", m_AssemblyName)

                '.::Gerenciales::.
                Dim GerencialesID As Integer = menuBAL.CreateMenuItem(reportesID, "Gerenciales", "", m_AssemblyName)

                '.:::Extra:::.
                Dim ExtraID As Integer = menuBAL.CreateMenuItem(reportesID, "Exclusivos del Cliente", "", m_AssemblyName)

                '..:: Procesos Especiales ::..
                Dim procesosID As Integer = menuBAL.CreateMenuItem(parentID, "Procesos", "", m_AssemblyName)

                ' "Asigna Cuenta a Proveedores" is also a ribbon target under Configuración.
                Dim menuOptAsignaCtaCxPDptosID As Integer = menuBAL.CreateMenuOption(procesosID, "Asigna Cuenta a Proveedores", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS PROC#2", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_Check, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)

                Dim menuoptfilllevel As Integer = menuBAL.CreateMenuOption(procesosID, "Niveles en Catálogo de Cuentas", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS FILLLEVEL", Nothing, "", m_AssemblyName)

                Dim menuoptchkcxp As Integer = menuBAL.CreateMenuOption(procesosID, "Verificación de Tablas", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS CHK_CXP", Nothing, "", m_AssemblyName)


                '..:: Manuales y Videos ::..
                Dim MA_videosID As Integer = menuBAL.CreateMenuItem(parentID, "Manuales y Videos", "", m_AssemblyName)

            End If

        Catch ex As Exception
            Dim msg As String = String.Format("CLS_ChkCxCBAL.VerifyCxCMenu: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the ribbon once: a root node, a group with the module's name, and groups named
    ''' "Configuración" and "Reportes". Each group links to existing menu options found by caption,
    ''' which means it depends on VerifyCxPMenu having run first.
    ''' </summary>
    Public Sub VerifyCxPRibbon()

        Dim ribSinf As New CoreFoundation.Estuder.BusinessLayer.CLS_RibbonConfiguration
        Dim ribCfg As CLS_RibbonConfigurationInfo
        ' This load runs before the Try, so a failure here reaches the caller without this
        ' method's prefix.
        Dim sTable As DataTable = ribSinf.GetSimpleTable()
        Dim strFind As Array

        Try
            ' Any row whose Description or ProgramCode is 'CxP' counts as an existing ribbon, and
            ' the whole build is skipped.
            strFind = sTable.Select("Description = 'CxP' or ProgramCode = 'CxP'")

            ' Builds nodes only when no such row exists. Later additions to the lists below do not
            ' reach an install that already has its ribbon.
            If strFind.Length = 0 Then

                'Nodo Padre
                ribCfg = New CLS_RibbonConfigurationInfo
                With ribCfg
                    .Descripcion = m_AssemblyName
                    .ParentId = 0
                    .Order = 0
                    .ItemType = 0 'Padre.
                    .ProgramCode = m_AssemblyName
                End With
                ' InsertParent returns the new node's id, which becomes the parent of the groups
                ' created next.
                Dim paPlayID As Integer = ribSinf.InsertParent(ribCfg)

                'Nodo Abuelo
                ribCfg = New CLS_RibbonConfigurationInfo
                With ribCfg
                    .Descripcion = m_AssemblyName
                    .ParentId = paPlayID
                    .Order = 0
                    .ItemType = 1
                    .ProgramCode = m_AssemblyName
                End With
                ' The first group sits under the root and repeats the module name as its
                ' description. It uses ItemType 1, while the root uses 0.
                Dim grdPaPlayID As Integer = ribSinf.InsertParent(ribCfg)

                Dim rows1 As DataRow

                'hijos de CxP
                Dim optionMenuList As New List(Of String)
                ' These captions must match menu option texts exactly, because each one is looked
                ' up in the option table below.
                optionMenuList.Add("Importar Documentos a Pólizas")
                optionMenuList.Add("Manager Proveedores")
                optionMenuList.Add("Captura de Pólizas") 'NUEVO



                ' The option table is loaded once and reused for all three groups.
                Dim optionMenu As DataTable = ribSinf.GetOptionMenu()
                For Each strItem In optionMenuList
                    ribCfg = New CLS_RibbonConfigurationInfo()
                    ' A text that no menu option has is skipped, so an older menu lacking it
                    ' still gets the rest of the ribbon. When several options share the
                    ' text, the first row returned is used. A single quote in the text would have
                    ' to be doubled for the filter.
                    Dim found1 As DataRow() = optionMenu.Select(String.Format("Opcion = '{0}'", strItem))
                    If found1.Length = 0 Then Continue For
                    rows1 = found1(0)

                    ' The code relies on column order: column 0 is read as the option id and
                    ' column 1 as its caption, which becomes the ribbon node's description.
                    Dim idOpt As Integer = rows1(0)
                    Dim OpcionMenu As String = rows1(1)

                    With ribCfg
                        .Descripcion = OpcionMenu
                        .ItemType = 2 'Option Menu
                        .MenuOptionId = idOpt
                        .Order = 0
                        ' Each option is attached to the group created just before its loop.
                        .ParentId = grdPaPlayID
                        .ProgramCode = m_AssemblyName
                    End With

                    ribSinf.InsertChild(ribCfg)
                Next

                '#### GRANDPARENT 1 Configuración ####'
                'Opciones de Menu Padre 1
                ribCfg = New CLS_RibbonConfigurationInfo
                With ribCfg
                    .Descripcion = "Configuración"
                    .ParentId = paPlayID
                    .Order = 0
                    .ItemType = 1
                    .ProgramCode = m_AssemblyName
                End With
                ' The second group also hangs directly under the root node.
                Dim grdPaPlay2ID As Integer = ribSinf.InsertParent(ribCfg)

                'hijos de Configuración
                Dim optionMenuList2 As New List(Of String)
                ' These three captions come from the catalog submenu and the Procesos submenu.
                optionMenuList2.Add("Catálogo de Cuentas")
                optionMenuList2.Add("Catálogo de Proveedores")
                optionMenuList2.Add("Asigna Cuenta a Proveedores")
                Dim rows2 As DataRow

                For Each strItem2 In optionMenuList2
                    ribCfg = New CLS_RibbonConfigurationInfo()
                    Dim found2 As DataRow() = optionMenu.Select(String.Format("Opcion = '{0}'", strItem2))
                    If found2.Length = 0 Then Continue For
                    rows2 = found2(0)

                    Dim idOpt2 As Integer = rows2(0)
                    Dim OpcionMenu2 As String = rows2(1)

                    With ribCfg
                        .Descripcion = OpcionMenu2
                        .ItemType = 2 'Option Menu
                        .MenuOptionId = idOpt2
                        .Order = 0
                        .ParentId = grdPaPlay2ID
                        .ProgramCode = m_AssemblyName
                    End With

                    ribSinf.InsertChild(ribCfg)
                Next


                '#### GRANDPARENT 1 REPORTES ####'
                'Opciones de Menu Padre 3
                ribCfg = New CLS_RibbonConfigurationInfo
                With ribCfg
                    .Descripcion = "Reportes"
                    .ParentId = paPlayID
                    .Order = 0
                    .ItemType = 1
                    .ProgramCode = m_AssemblyName
                End With
                ' The third group, for reports, is also placed under the root.
                Dim grdPaPlay3ID As Integer = ribSinf.InsertParent(ribCfg)

                'hijos de Reportes
                Dim optionMenuList3 As New List(Of String)
                ' The trailing period is part of the menu caption and must be kept for the match
                ' to succeed.
                optionMenuList3.Add("Antiguedad de Saldos Resumido.")
                optionMenuList3.Add("Antiguedad de Saldos Detallado.")
                optionMenuList3.Add("Antiguedad de Saldos Historial.")
                Dim rows3 As DataRow
                For Each strItem3 In optionMenuList3
                    ribCfg = New CLS_RibbonConfigurationInfo()
                    Dim found3 As DataRow() = optionMenu.Select(String.Format("Opcion = '{0}'", strItem3))
                    If found3.Length = 0 Then Continue For
                    rows3 = found3(0)

                    Dim idOpt3 As Integer = rows3(0)
                    Dim OpcionMenu3 As String = rows3(1)
                    With ribCfg
                        .Descripcion = OpcionMenu3
                        .ItemType = 2 'Option Menu
                        .MenuOptionId = idOpt3
                        .Order = 0
                        .ParentId = grdPaPlay3ID
                        .ProgramCode = m_AssemblyName
                    End With

                    ribSinf.InsertChild(ribCfg)
                Next
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_ChkCxPBAL.VerifyCxPRibbon: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try

    End Sub

    ''' <summary>
    ''' Seeds default rows in the basic catalogs, each through its own object's
    ''' InsertaRegistrosDefault. ExecuteAssemblyBookStructure calls this right after the base setup,
    ''' and a failure stops the install there.
    ''' </summary>
    Private Sub InsertaRegistrosDefault()
        Try

            Dim tiposMovto As New CLS_TipoMovimientosBAL
            tiposMovto.InsertaRegistrosDefault()

            Dim claveBusq As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ClaveBusquedaBAL
            claveBusq.InsertaRegistrosDefault()

            Dim deptosBAL As New CLS_DepartamentoBAL
            deptosBAL.InsertaRegistrosDefault()

            Dim mesesBAL As New CLS__MesesBAL
            mesesBAL.InsertaRegistrosDefault()

            Dim aniosBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_AniosBAL
            aniosBAL.InsertaRegistrosDefault()

            Dim tipoCuentas As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_TiposDeCuentaBAL
            tipoCuentas.InsertaRegistrosDefault()

            Dim bankBAL As New CLS_BankBAL
            bankBAL.InsertaRegistrosDefault()

            Dim routeBAL As New CLS_DiasCreditoBAL
            routeBAL.InsertaRegistrosDefault()

            Dim tipotransfer As New CLS_TipoTransferenciaBAL
            tipotransfer.InsertaRegistrosDefault()

        Catch ex As Exception
            ' This message gets a second prefix from ExecuteAssemblyBookStructure when it passes
            ' through that method's catch.
            Dim msg As String = String.Format("CLS_ChkCxP_BAL.InsertaRegistrosDefault: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub

End Class
End Namespace
