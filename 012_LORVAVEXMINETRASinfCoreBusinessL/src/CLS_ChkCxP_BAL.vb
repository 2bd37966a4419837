' Sets up the CxP module inside the eBook framework. It declares the module's books, seeds their
' default catalogue records, installs database scripts and reports, and builds the module's menu
' and ribbon entries. ExecuteAssemblyBookStructure drives the work and calls the other steps in a
' fixed order: default records and subsets, then the eCuentaFlujo level-filling script, then
' VerifyCxPMenu, VerifyCxPRibbon and finally permissions. The order matters because the menu looks
' up the póliza capture, trees, subsets, books and reports created earlier, and the ribbon links
' to menu options by their captions. GetDefaultBookStruct separately lists the book structures
' tagged with the module name. Most of the longer steps write a failure to the console and rethrow
' it as a new Exception whose message starts with the step's name.
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.CxP.BusinessLayer
Imports LORVAVEX.MINETRA.CxP.BusinessLayer.BasicReports
Imports LORVAVEX.MINETRA.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.ReportsForm
Imports LORVAVEX.MINETRA.SinfCore.ReportObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
''' <summary>
''' Module descriptor reached through the CLS_AssemblyStructure overrides. Its only instance state
''' is the ApplicationPath field, so each method builds the BAL objects it needs as locals and
''' shares nothing between calls except the constants below.
''' </summary>
Public Class CLS_ChkCxP_BAL
    Inherits LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_AssemblyStructure

    ''' <summary>
    ''' Module name "CxP". It is the ProgramCode on menu and ribbon rows, the owner tag passed to
    ''' every GetBookStructure call, and the caption of the root menu item. VerifyCxPRibbon's
    ''' existence filter spells 'CxP' literally rather than reading this constant, so the two have
    ''' to agree.
    ''' </summary>
    Private Const m_AssemblyName As String = "CxP"
    ''' <summary>
    ''' Returned unchanged by GetAssemblyDescription.
    ''' </summary>
    Private Const m_AssemblyDescription As String = "Módulo Cuentas por Pagar."

    ''' <summary>
    ''' Executable launched by most of the EXE menu options. Each launch passes an argument string
    ''' made of "&amp;USR &amp;PASS " followed by an option code such as "CXP#3", "1251" or "CIERRES
    ''' CIERRE".
    ''' </summary>
    Private Const mDefaultCxCExe As String = "Sinf.exe"

    ''' <summary>
    ''' Copied into the account BAL in VerifyCxPMenu just before the account tree config is fetched.
    ''' It stays empty unless the caller assigns it before that method runs.
    ''' </summary>
    Public ApplicationPath As String = ""
    ''' <summary>
    ''' Key of the póliza capture configuration. ExecuteAssemblyBookStructure creates the capture
    ''' under this key, and VerifyCxPMenu reads it back with the same key, aborting the whole menu
    ''' build if nothing is found. Changing it in one place only would make the menu step throw.
    ''' </summary>
    Private Const ClavePolizaCxP As String = "PolizaCxC"

    ''' <summary>
    ''' All steps run top to bottom inside one Try, so the first exception skips every later step,
    ''' including the menu, ribbon and permission steps. No Return statement is executed, so a
    ''' completed run returns the Integer default, 0.
    ''' </summary>
    Public Overrides Function ExecuteAssemblyBookStructure() As Integer
        Try
            ' The base class's step runs before any of this module's default records, subsets or
            ' scripts are touched.
            MyBase.ExecuteAssemblyBookStructure()

            '* Inserta los registros default para Información Interna
            InsertaRegistrosDefault()

            '* Books del Standard
            Dim bPlan As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
            ' Account defaults are seeded first and flow-account defaults second, on the same
            ' instance, ahead of the configuration, póliza, report and menu steps further down.
            bPlan.InsertaRegistrosDefault()
            bPlan.InsertaRegistrosDefaultFlujo()

            '* Book de configuración general
            Dim bCfg As New CLS_ConfigGralBAL
            '* Campos auxiliares para agregar las Cuentas de IVA
            bCfg.AyudaCampos_CuentasIVA()
            ' The IVA account help fields are added to the general configuration book before its
            ' default records go in.
            bCfg.InsertaRegistrosDefault()

            '* Book de variables
            Dim CxC As New CLS__CxCProjectVariablesBAL
            ' The module's project-variable book gets its default rows here.
            CxC.InsertaRegistrosDefault()

            '* Books de Pólizas
            Dim bPoliza As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza")
            ' Creates the póliza capture under ClavePolizaCxP if it is absent. VerifyCxPMenu later
            ' depends on finding it and throws otherwise. The AyudaCampo_* calls that follow
            ' attach help fields to the same ePoliza book instance.
            bPoliza.GetOrCreateCapturaPoliza(ClavePolizaCxP)
            bPoliza.AyudaCampo_CuentaNivel8()
            bPoliza.AyudaCampo_ClaveBusqueda()
            bPoliza.AyudaCampo_TipoMovimiento()
            bPoliza.AyudaCampo_DepartamentoNivel8()

            bPoliza.ImportacionDescripCuenta()
            bPoliza.AyudaCampo_CuentaFlujoNivel8()

            ' _scripts is kept so that the póliza index step further down can reuse it, after all
            ' the CxP scripts have run.
            Dim _scripts As New CLS__ScriptsSINFbal
            _scripts.ExecuteScript_fnt_SaldoInicial_CveCtaContable_ESALDO()

            '*  Inserta los reportes standard predeterminados
            Dim basicReport As New CLS_BasicCxPReportBAL
            ' Report definitions are created before VerifyCxPMenu, whose REPORTE options resolve
            ' report Ids by code through CLS_ReportBAL.GetId.
            basicReport.CreateBasicReports()

            Dim basicSINF As New CLS_BasicSINFReportBAL
            basicSINF.CreateBasicReports()


            '* Creación del catálgo de Días de crédito
            Dim cDiasCredit As New CLS_DiasCreditoBAL
            ' Catalogue subsets are created before the menu. The menu looks up subset
            ' configurations by key, such as "SubSet-CXP_DiasCredito", and reads their Id
            ' directly.
            cDiasCredit.GetOrCreateDefaultSubset()

            '* Creación del catálogo de Recepción de documentos
            Dim cRecepcionDocto As New CLS_RecepcionDoctoBAL
            cRecepcionDocto.GetOrCreateDefaultSubset()

            '* Creacion del book(Cuestionario Supplier y usuarios)
            Dim cSuppliers As New CLS_eSuppierBAL
            cSuppliers.ShowCamposPlantilla()
            cSuppliers.ImportProveedor()

            '* Creación del integrador de proveedores para eSupplier
            Dim sp As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_SupplierBAL
            ' Ensures the eSupplier integrador exists. VerifyCxPMenu calls
            ' GetOrCreateDefaultIntegrador again and links the "Catálogo de Proveedores" option to
            ' the Id it returns.
            Dim intConfig As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_IntegradorConfigInfo = sp.GetOrCreateDefaultIntegrador()

            '* Asigna las ayudas default del cuestionario.
            cRecepcionDocto.InsertarAyudas()

            Dim cCxPScripts As New CLS__ScriptsCxPBAL
            ' The CxP database scripts run one at a time in this order. An exception from any of
            ' them skips the remaining scripts and every step after them, and it surfaces with
            ' this method's prefix.
            cCxPScripts.ExecuteScript_fnt_CXP_SaldoXFactura()

            cCxPScripts.ExecuteScript_fnt_CXP_Iva_DeFactura()

            cCxPScripts.ExecuteScript_fnt_CXP_SaldoIva_DeFactura()

            cCxPScripts.ExecuteScript_fnt_CXP_RFCProveedor()

            cCxPScripts.ExecuteScript_CveBusqChequera()

            cCxPScripts.ExecuteScript_Pt18_idChequera()

            ' Index creation on the póliza table runs only after all the CxP scripts above have
            ' completed.
            _scripts.Execute_createIndex_Poliza_CveCtaContableNumReferencia()

            '* Se inserta el registro default para sistema contable
            Dim sistCont As New CLS_SistemaContableBAL
            ' Ensures an accounting-system record with the code "SINF" exists.
            sistCont.GetOrCreateSistemaContable("SINF")

            'insertar registro subset por default
            InsertaSubSetDefault()

            ' Only stores the level-filling script text under the code eCuentaFlujoCode. Nothing
            ' in this file executes it.
            CreateCuentaFlujoProcedure()
            '* Book de departamentos virtuales
            Dim dv As New CLS_DepartamentosVirtualBAL
            ' Sets up help fields and description import for virtual departments. The menu later
            ' links to their book by the name "DepartamentosVirtual".
            dv.AyudaCampo_DepartamentoNivel8()
            dv.ImportacionDescripDepto()

            '* Actualiza el menú
            VerifyCxPMenu()
            ' The ribbon is built after the menu because it attaches buttons to existing menu
            ' options by caption. If the ribbon were built first on a fresh install, every caption
            ' lookup would miss and every button would be skipped.
            VerifyCxPRibbon()
            '* Actualiza los permisos
            Dim PermissionBAL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Sinf.CLS_PermissionBAL
            ' Permissions are verified last, after the menu and ribbon rows have been written.
            PermissionBAL.VerifySinfPermissions()

        Catch ex As Exception
            Dim message As String
            ' The message combines this method's name with the inner message. A failure inside
            ' InsertaRegistrosDefault therefore reads
            ' "CLS_ChkCxP_BAL.ExecuteAssemblyBookStructure:
            ' CLS_ChkCxP_BAL.InsertaRegistrosDefault: …".
            message = String.Format("CLS_ChkCxP_BAL.ExecuteAssemblyBookStructure: {0}", ex.Message)
            Console.WriteLine(message)
            ' A new Exception carrying only that text replaces the caught one, so callers can
            ' inspect the message but not the original exception type.
            Throw New Exception(message)
        End Try

    End Function
    ''' <summary>
    ''' Creates the default subsets for chequeras and transfer types before VerifyCxPMenu, which
    ''' reads the "SubSet-CxP_ConfigChequera" and "SubSet-cxp_TipoTransferencia" configurations.
    ''' This method has no Try of its own, so a failure surfaces under
    ''' ExecuteAssemblyBookStructure's prefix.
    ''' </summary>
    Private Sub InsertaSubSetDefault()
        '*Subset de Chequeras
        Dim chequeras As New CLS_ChequerasBAL
        chequeras.GetOrCreateDefaultSubset()
        '*Subset de Tipo de transferencias
        Dim tipoTransferencia As New CLS_TipoTransferenciaBAL
        tipoTransferencia.GetOrCreateDefaultSubset()
    End Sub

#Region " Crear Store eCuentaFlujo "
    ''' <summary>
    ''' Upserts the script record by code. An existing record with Id &gt; 0 is reused, so Save
    ''' receives that Id; otherwise a fresh entity is filled in. Code, Name and script text are
    ''' reassigned on every run, so a change to GetStoreProcedure is passed to Save the next time
    ''' the module is checked.
    ''' </summary>
    Private Sub CreateCuentaFlujoProcedure()
        Dim pBAL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ProceduresDbBAL

        Dim pEO As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ProceduresDbInfo
        pEO = pBAL.GetEntityObjects("eCuentaFlujoCode")
        ' Nothing and a non-positive Id both count as "not found".
        If pEO Is Nothing OrElse pEO.Id <= 0 Then
            pEO = New CLS_ProceduresDbInfo
        End If

        With pEO
            .Code = "eCuentaFlujoCode"
            .Name = "eCuentaFlujo"
            ' The full script text is regenerated on every run, with no comparison against the
            ' stored text.
            .StoredProcedure = GetStoreProcedure()
        End With
        pBAL.Save(pEO)
    End Sub
    ''' <summary>
    ''' Builds a T-SQL batch as plain text. The batch walks ecuentaflujo rows in ascending
    ''' CveCtaContable order. For a row at level NivelSum = N, it writes the row's own description
    ''' and key into the level-N columns, then copies levels 1..N-1 from the closest earlier row of
    ''' a shallower level. Parents sort before their children, so a parent already holds its
    ''' complete ancestor chain by the time its children are visited, and the chain propagates
    ''' downward one level per row.
    ''' </summary>
    Private Function GetStoreProcedure()
        Dim str As New StringBuilder
        With str
            .AppendLine("DECLARE")
            ' These are the cursor targets. The four columns are fetched for each row in the same
            ' order as the SELECT list below.
            .AppendLine("@Num_Doc Int,")
            .AppendLine("@NivelSum Int,")
            .AppendLine("@Descripcion Nvarchar(255),")
            .AppendLine("@CveCtaContable Int")
            .AppendLine("")

            .AppendLine("DECLARE FillCtaInfo CURSOR FOR")
            .AppendLine("")
            .AppendLine("SELECT  Num_Doc, NivelSum, Descripcion, CveCtaContable")
            .AppendLine("FROM ecuentaflujo")
            ' Rows with num_doc <= 0 are never visited. The ORDER BY is what makes Part 2 work: an
            ' ancestor with a lower key must be updated before any descendant copies from it.
            .AppendLine("where num_doc > 0 ORDER BY CveCtaContable")
            .AppendLine("")

            .AppendLine("OPEN FillCtaInfo")
            ' The first FETCH sits before the WHILE on the same line, and the loop body ends with
            ' a second FETCH. @@FETCH_STATUS is therefore tested after every read, and the loop
            ' stops once no row is left.
            .AppendLine("FETCH FillCtaInfo INTO  @Num_Doc, @NivelSum, @Descripcion, @CveCtaContable  WHILE (@@FETCH_STATUS = 0 ) BEGIN")
            .AppendLine("")

            .AppendLine("--- PARTE 1")
            ' Column names are built from NivelSum, so level 3 targets TextoNivel3 and Nivel3.
            ' T-SQL cannot take a column name from a variable, which is why the UPDATE is
            ' assembled as dynamic SQL.
            .AppendLine("Declare @TextoNivel nvarchar(100); set @TextoNivel = 'TextoNivel'+ convert(nvarchar(50),@NivelSum);")
            .AppendLine("Declare @NivelCuenta nvarchar(50); set @NivelCuenta = 'Nivel'+ convert(nvarchar(50),@NivelSum);")
            .AppendLine("Declare @Sql nvarchar(max);")
            ' Example: Num_Doc 15, NivelSum 3, Descripcion Caja Chica and CveCtaContable 1110 give
            ' UPDATE ECUENTAFLUJO SET TextoNivel3 = 'Caja Chica', Nivel3 = '1110' where num_doc =
            ' 15. REPLACE doubles single quotes so that a description containing an apostrophe
            ' stays one string literal. With a NULL Descripcion, @Sql becomes NULL under SQL
            ' Server's default null-concatenation setting, and the row's own level is not written.
            .AppendLine("set @Sql = N'UPDATE ECUENTAFLUJO SET ' + @TextoNivel + N' = ''' + REPLACE(@Descripcion, N'''', N'''''') + N''', ' + @NivelCuenta +")
            .AppendLine("N' = ''' + convert(nvarchar(50),@CveCtaContable) + N''' where num_doc =  ' + convert(nvarchar(50), @Num_Doc);")
            .AppendLine("exec(@Sql)")


            .AppendLine("---PARTE 2")

            ' Picks the parent candidate: among rows of a shallower level, the one with the
            ' greatest key below the current row's key. Example: visiting 1110 at level 3, with
            ' 1000 at level 1 and 1100 at level 2 earlier, selects 1100. SELECT INTO creates #TMP
            ' even when no row qualifies, as for a level-1 row, and the table is then empty.
            .AppendLine("SELECT TOP 1 * INTO #TMP FROM ECUENTAFLUJO WHERE CVECTACONTABLE < @CveCtaContable AND NIVELSUM < @NivelSum ORDER BY CVECTACONTABLE DESC;")
            .AppendLine("")
            ' T-SQL variables are scoped to the batch, not to the loop body. These DECLAREs
            ' therefore do not reinitialise anything on later iterations; the explicit NULL
            ' assignments below do that.
            .AppendLine("DECLARE @TXNIVEL1 NVARCHAR(100); DECLARE @TXNIVEL2 NVARCHAR(100); DECLARE @TXNIVEL3 NVARCHAR(100);")
            .AppendLine("DECLARE @TXNIVEL4 NVARCHAR(100); DECLARE @TXNIVEL5 NVARCHAR(100); DECLARE @TXNIVEL6 NVARCHAR(100);")
            .AppendLine("DECLARE @TXNIVEL7 NVARCHAR(100); DECLARE @TXNIVEL8 NVARCHAR(100);")
            .AppendLine("")
            .AppendLine("DECLARE @NIVCTA1 NVARCHAR(50); DECLARE @NIVCTA2 NVARCHAR(50); DECLARE @NIVCTA3 NVARCHAR(50);")
            .AppendLine("DECLARE @NIVCTA4 NVARCHAR(50); DECLARE @NIVCTA5 NVARCHAR(50); DECLARE @NIVCTA6 NVARCHAR(50);")
            .AppendLine("DECLARE @NIVCTA7 NVARCHAR(50); DECLARE @NIVCTA8 NVARCHAR(50);")
            ' The reset is needed because SELECT @v = col FROM #TMP leaves @v untouched when #TMP
            ' has no row. Without it, a row with no parent would receive the previous row's
            ' ancestor values.
            .AppendLine("SELECT @TXNIVEL1 = NULL, @TXNIVEL2 = NULL, @TXNIVEL3 = NULL, @TXNIVEL4 = NULL, @TXNIVEL5 = NULL, @TXNIVEL6 = NULL, @TXNIVEL7 = NULL, @TXNIVEL8 = NULL;")
            .AppendLine("SELECT @NIVCTA1 = NULL, @NIVCTA2 = NULL, @NIVCTA3 = NULL, @NIVCTA4 = NULL, @NIVCTA5 = NULL, @NIVCTA6 = NULL, @NIVCTA7 = NULL, @NIVCTA8 = NULL;")
            ' Level 2 copies only level 1 from the parent, and each later block copies one more
            ' level, up to level 8, which copies levels 1..7. Level 1 has no block, and a NivelSum
            ' above 8 gets no ancestor copy at all.
            .AppendLine("IF (@NivelSum = 2) BEGIN")

            .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP; SELECT  @NIVCTA1 = NIVEL1 FROM #TMP;")
            ' Every copied value is concatenated into @Sql. One NULL among them, from a missing
            ' parent or a parent whose ancestor columns are empty, makes @Sql NULL under the
            ' default setting, and the row's ancestor columns are left as they were. In the
            ' example, row 1100 (level 2) takes TEXTONIVEL1 and NIVEL1 from row 1000.
            .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + REPLACE(@TXNIVEL1, N'''', N'''''') + N'''' + ', NIVEL1 = ''' + REPLACE(@NIVCTA1, N'''', N'''''') + N'''' + ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
            .AppendLine("exec (@Sql)")

            .AppendLine("END")

            .AppendLine("IF (@NivelSum = 3) BEGIN")

            .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP; SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;")
            .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; ")
            ' For level 3, two text columns and two key columns come from the parent. In the
            ' example, row 1110 takes levels 1 and 2 from row 1100, which row 1100 received in
            ' Part 1 and Part 2 of earlier iterations.
            .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + REPLACE(@TXNIVEL1, N'''', N'''''') + N'''' + ', TEXTONIVEL2 = ''' + REPLACE(@TXNIVEL2, N'''', N'''''') + N''''+ ', NIVEL1 = ''' + REPLACE(@NIVCTA1, N'''', N'''''') + N''''")
            ' AppendLine ends each piece with a newline. Each continuation line therefore starts
            ' with + so that T-SQL reads the pieces as one expression across line breaks.
            .AppendLine("+ ', NIVEL2 = ''' + REPLACE(@NIVCTA2, N'''', N'''''') + N'''' + ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
            .AppendLine("exec (@Sql)")

            .AppendLine("END")

            .AppendLine("IF (@NivelSum = 4) BEGIN")

            .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP; SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP; SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;")
            .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT @NIVCTA2 = NIVEL2 FROM #TMP; SELECT @NIVCTA3 = NIVEL3 FROM #TMP;")
            ' Level 4 follows the same pattern, with text and key columns 1..3 copied from the
            ' parent row.
            .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + REPLACE(@TXNIVEL1, N'''', N'''''') + N'''' + ', TEXTONIVEL2 = ''' + REPLACE(@TXNIVEL2, N'''', N'''''') + N'''' + ', TEXTONIVEL3 = ''' + REPLACE(@TXNIVEL3, N'''', N'''''') + N''''")
            .AppendLine("+ ', NIVEL1 = ''' + REPLACE(@NIVCTA1, N'''', N'''''') + N'''' + ', NIVEL2 = ''' + REPLACE(@NIVCTA2, N'''', N'''''') + N'''' + ', NIVEL3 = ''' + REPLACE(@NIVCTA3, N'''', N'''''') + N''''")
            .AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
            .AppendLine("exec (@Sql)")

            .AppendLine("END")


            .AppendLine("IF (@NivelSum = 5) BEGIN")

            .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP;SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;SELECT  @TXNIVEL4 = TEXTONIVEL4 FROM #TMP;")
            .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT @NIVCTA2 = NIVEL2 FROM #TMP; SELECT @NIVCTA3 = NIVEL3 FROM #TMP; SELECT @NIVCTA4 = NIVEL4 FROM #TMP;  ")
            ' Level 5 copies columns 1..4. Each column pair goes through the same quote-doubling
            ' REPLACE as in Part 1.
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
            ' Level 6 copies columns 1..5 from the parent into the current row.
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
            ' Level 7 copies columns 1..6 from the parent into the current row.
            .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET'+ ' TEXTONIVEL1 = ''' + REPLACE(@TXNIVEL1, N'''', N'''''') + N''''+ ', TEXTONIVEL2 = ''' + REPLACE(@TXNIVEL2, N'''', N'''''') + N''''+ ', TEXTONIVEL3 = ''' + REPLACE(@TXNIVEL3, N'''', N'''''') + N''''")
            .AppendLine("+ ', TEXTONIVEL4 = ''' + REPLACE(@TXNIVEL4, N'''', N'''''') + N''''+ ', TEXTONIVEL5 = ''' + REPLACE(@TXNIVEL5, N'''', N'''''') + N''''+ ', TEXTONIVEL6 = ''' + REPLACE(@TXNIVEL6, N'''', N'''''') + N''''")
            .AppendLine("+ ', NIVEL1 = ''' + REPLACE(@NIVCTA1, N'''', N'''''') + N''''+ ', NIVEL2 = ''' + REPLACE(@NIVCTA2, N'''', N'''''') + N''''+ ', NIVEL3 = ''' + REPLACE(@NIVCTA3, N'''', N'''''') + N''''+ ', NIVEL4 = ''' + REPLACE(@NIVCTA4, N'''', N'''''') + N''''")
            .AppendLine("+ ', NIVEL5 = ''' + REPLACE(@NIVCTA5, N'''', N'''''') + N''''+ ', NIVEL6 = ''' + REPLACE(@NIVCTA6, N'''', N'''''') + N''''")
            .AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
            .AppendLine("exec (@Sql)")

            .AppendLine("END")

            .AppendLine("IF (@NivelSum = 8) BEGIN")

            .AppendLine("SELECT  @TXNIVEL1 = TEXTONIVEL1 FROM #TMP;SELECT  @TXNIVEL2 = TEXTONIVEL2 FROM #TMP;SELECT  @TXNIVEL3 = TEXTONIVEL3 FROM #TMP;SELECT  @TXNIVEL4 = TEXTONIVEL4 FROM #TMP;")
            .AppendLine("SELECT  @TXNIVEL5 = TEXTONIVEL5 FROM #TMP;SELECT  @TXNIVEL6 = TEXTONIVEL6 FROM #TMP;SELECT  @TXNIVEL7 = TEXTONIVEL7 FROM #TMP;")
            .AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; SELECT  @NIVCTA3 = NIVEL3 FROM #TMP; SELECT  @NIVCTA4 = NIVEL4 FROM #TMP; ")
            .AppendLine("SELECT  @NIVCTA5 = NIVEL5 FROM #TMP; SELECT  @NIVCTA6 = NIVEL6 FROM #TMP; SELECT  @NIVCTA7 = NIVEL7 FROM #TMP; ")
            ' Level 8, the deepest handled, copies columns 1..7. No block reads TEXTONIVEL8 or
            ' NIVEL8 from a parent, because no handled level has a level-8 ancestor.
            .AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET'+ ' TEXTONIVEL1 = ''' + REPLACE(@TXNIVEL1, N'''', N'''''') + N''''+ ', TEXTONIVEL2 = ''' + REPLACE(@TXNIVEL2, N'''', N'''''') + N''''+ ', TEXTONIVEL3 = ''' + REPLACE(@TXNIVEL3, N'''', N'''''') + N''''")
            .AppendLine("+ ', TEXTONIVEL4 = ''' + REPLACE(@TXNIVEL4, N'''', N'''''') + N''''+ ', TEXTONIVEL5 = ''' + REPLACE(@TXNIVEL5, N'''', N'''''') + N''''+ ', TEXTONIVEL6 = ''' + REPLACE(@TXNIVEL6, N'''', N'''''') + N''''")
            .AppendLine("+ ', TEXTONIVEL7 = ''' + REPLACE(@TXNIVEL7, N'''', N'''''') + N''''")
            .AppendLine("+ ', NIVEL1 = ''' + REPLACE(@NIVCTA1, N'''', N'''''') + N'''' + ', NIVEL2 = ''' + REPLACE(@NIVCTA2, N'''', N'''''') + N''''+ ', NIVEL3 = ''' + REPLACE(@NIVCTA3, N'''', N'''''') + N''''+ ', NIVEL4 = ''' + REPLACE(@NIVCTA4, N'''', N'''''') + N''''")
            .AppendLine("+ ', NIVEL5 = ''' + REPLACE(@NIVCTA5, N'''', N'''''') + N''''+ ', NIVEL6 = ''' + REPLACE(@NIVCTA6, N'''', N'''''') + N''''+ ', NIVEL7 = ''' + REPLACE(@NIVCTA7, N'''', N'''''') + N''''")
            .AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
            .AppendLine("exec (@Sql)")

            .AppendLine("END")

            ' #TMP is dropped on every iteration because the next SELECT … INTO #TMP fails if the
            ' table still exists. SELECT INTO always creates the table, so this DROP always has a
            ' table to drop.
            .AppendLine("DROP TABLE #TMP;")

            ' Advances the cursor, and the WHILE at the top then re-checks @@FETCH_STATUS.
            .AppendLine("FETCH FillCtaInfo INTO  @Num_Doc, @NivelSum, @Descripcion, @CveCtaContable;")
            .AppendLine("END")

            ' The cursor is closed and released once every row has been processed.
            .AppendLine("CLOSE FillCtaInfo")
            .AppendLine("DEALLOCATE FillCtaInfo")
        End With
        ' Returns the whole batch as a single string, which CreateCuentaFlujoProcedure stores
        ' without running it.
        Return str.ToString()
    End Function
#End Region

    Public Overrides Function GetAssemblyDescription() As String
        Return m_AssemblyDescription
    End Function

    Public Overrides Function GetAssemblyIcon() As System.Drawing.Image
        ' The icon comes from the project's embedded resources.
        Return My.Resources.CxP2
    End Function

    Public Overrides Function GetAssemblyName() As String
        Return m_AssemblyName
    End Function

    Public Overrides Function GetAssemblyUrl() As String
        ' No URL is published for this module, so callers get an empty string.
        Return ""
    End Function

    ''' <summary>
    ''' Lists the book structures the module declares, each built with the module name as owner tag,
    ''' in the order of the Add calls. A separate BAL instance is created even where one class
    ''' supplies several structures: the account BAL gives the accounts, the account–department
    ''' relation and the flow accounts, and the supplier BAL gives suppliers and supplier users.
    ''' </summary>
    Public Overrides Function GetDefaultBookStruct() As System.Collections.Generic.List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookStructure)
        Try
            Dim lstBooks As New System.Collections.Generic.List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookStructure)

            '* Books del Standard
            Dim bCfg As New CLS_ConfigGralBAL
            lstBooks.Add(bCfg.GetBookStructure(m_AssemblyName))


            '* Book de parámetros de sistema a nivel de módulo
            Dim bCompania As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL
            lstBooks.Add(bCompania.GetCompanyInfoBookStructure(m_AssemblyName))

            '*Books de Información Interna
            '*Books de Tipo de Movimientos
            Dim bTipoMov As New CLS_TipoMovimientosBAL()
            lstBooks.Add(bTipoMov.GetBookStructure(m_AssemblyName))

            '*Books de Departamentos Contables
            Dim bDepto As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_DepartamentoBAL
            lstBooks.Add(bDepto.GetBookStructure(m_AssemblyName))

            Dim bClaveBusq As New CLS_ClaveBusquedaBAL
            lstBooks.Add(bClaveBusq.GetBookStructure(m_AssemblyName))

            '* Books del Standard
            Dim bPlan As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
            lstBooks.Add(bPlan.GetBookStructure(m_AssemblyName))

            Dim bPlanDepto As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
            ' Builds the account–department relation structure from the eCuentaContable and
            ' eDepartamentoContable books, with an empty string as the second argument.
            lstBooks.Add(bPlanDepto.GetRelacionCuentaDeptoBookStructure(m_AssemblyName, "", "eCuentaContable", "eDepartamentoContable"))

            Dim bCuentaFlujo As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
            ' The flow-account structure comes from the same account BAL class through its own
            ' call.
            lstBooks.Add(bCuentaFlujo.GetCuentaFlujoBookStructure(m_AssemblyName))


            '**************************** Meses del año *****************************************
            Dim bMeses As New CLS_MesesBAL
            lstBooks.Add(bMeses.GetBookStructure(m_AssemblyName))

            '**************************** Años  *****************************************
            Dim bAnios As New CLS_AniosBAL
            lstBooks.Add(bAnios.GetBookStructure(m_AssemblyName))


            '**************************** Catálogo de Tipos de Cuenta (Activo, Capital, Gasto) *****************************************
            Dim bTipoCta As New CLS_TiposDeCuentaBAL
            lstBooks.Add(bTipoCta.GetBookStructure(m_AssemblyName))

            '*Books de Polizas
            Dim bPoliza As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza")
            lstBooks.Add(bPoliza.GetBookStructure(m_AssemblyName))

            'Books de Saldos
            Dim bSaldo As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_SaldoBAL
            lstBooks.Add(bSaldo.GetBookStructure(m_AssemblyName))

            '* Books Dias Creedito
            Dim bDiasCredit As New CLS_DiasCreditoBAL()
            lstBooks.Add(bDiasCredit.GetBookStructure(m_AssemblyName))

            '* Books Supplier
            Dim bSupplier As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_SupplierBAL()
            lstBooks.Add(bSupplier.GetBookStructure(m_AssemblyName))

            '* Book supplier users
            Dim sp As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_SupplierBAL
            ' Supplier users get their own structure from a second CLS_SupplierBAL instance.
            lstBooks.Add(sp.GetBookStructureSupplierUsers(m_AssemblyName))

            Dim bConfigImportaPoliza As New CLS_ConfigImportaPolizaBAL
            lstBooks.Add(bConfigImportaPoliza.GetBookStructure(m_AssemblyName))

            Dim bImportaPoliza As New CLS_ImportaPolizaBAL
            lstBooks.Add(bImportaPoliza.GetBookStructure(m_AssemblyName))

            '*Books de Generación de Pagos
            '*Books de GenDoctos, GenCrpoDocto, GenDoctoPagados
            Dim bGenPagos As New CLS_GenDoctosPagoBAL()
            lstBooks.Add(bGenPagos.GetBookStructure(m_AssemblyName))

            '*Book de Cat Chequeras
            Dim bChequeras As New CLS_ChequerasBAL()
            lstBooks.Add(bChequeras.GetBookStructure(m_AssemblyName))

            Dim bConfigChequeraProv As New CLS_ConfigChequeraProvBAL()
            lstBooks.Add(bConfigChequeraProv.GetBookStructure(m_AssemblyName))

            Dim bDB00PT18 As New CLS_DB00pt18BAL
            lstBooks.Add(bDB00PT18.GetBookStructure(m_AssemblyName))

            Dim bDb00PO14 As New CLS_DB00po14BAL
            lstBooks.Add(bDb00PO14.GetBookStructure(m_AssemblyName))

            Dim bDB00PT18_D As New CLS_cxpDB00pt18_detBAL()
            lstBooks.Add(bDB00PT18_D.GetBookStructure(m_AssemblyName))

            '* Books Bank
            Dim bBank As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_BankBAL()
            lstBooks.Add(bBank.GetBookStructure(m_AssemblyName))

            '* Books Recepcion Documentos
            Dim bRecepcionDocto As New CLS_RecepcionDoctoBAL()
            lstBooks.Add(bRecepcionDocto.GetBookStructure(m_AssemblyName))

            '* Books Copia de archivo de bos de CONTPAQ
            Dim bCopia As New CLS_PrivemexMT101BAL()
            lstBooks.Add(bCopia.GetBookStructure(m_AssemblyName))

            '* Book TipoTransferencia
            Dim bTipoTransferencia As New CLS_TipoTransferenciaBAL()
            lstBooks.Add(bTipoTransferencia.GetBookStructure(m_AssemblyName))


            '*Book de CatalogoEmpresasConsolidacion
            Dim bEmpresasConsolida As New CLS_EmpresasConsolidaBAL
            lstBooks.Add(bEmpresasConsolida.GetBookStructure(m_AssemblyName))

            '* Books de departamentos virtuales
            Dim bDeptosVirtual As New CLS_DepartamentosVirtualBAL()
            lstBooks.Add(bDeptosVirtual.GetBookStructure(m_AssemblyName))

            ' The list is returned only if every Add succeeded. A failure in any structure call
            ' discards the partial list and is rethrown with this method's prefix.
            Return lstBooks
        Catch ex As Exception
            Dim message As String
            message = String.Format("CLS_ChkCxP_BAL.GetDefaultBookStruct: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try

    End Function
    ''' <summary>
    ''' Builds the whole menu tree only when no root entry with ProgramCode "CxP" and ParentId 0
    ''' exists. If such an entry exists, nothing happens, so an option added to this method does not
    ''' reach a database that already has the CxP root.
    ''' </summary>
    Public Sub VerifyCxPMenu()
        Try
            ' CLS_SubSet is used only to resolve subset configuration Ids by key for the SUBSET
            ' options.
            Dim subsetBAL As New CLS_SubSet
            Dim menu_eo As New CLS_MenuInfo
            With menu_eo
                .ProgramCode = m_AssemblyName
                .ParentId = 0
            End With
            Dim menu_bal As New CLS_MENU
            ' Both Nothing and an empty list mean the module has no menu yet.
            Dim lstMenu As List(Of CLS_MenuInfo) = menu_bal.FindBy(menu_eo)
            If lstMenu Is Nothing OrElse lstMenu.Count = 0 Then
                '* Obtiene el Book de componentes de reportes individuales
                Dim report_bal As New CLS_ReportBAL

                '* Obtiene el book de cuenta contable y luego va por su árbol jerárquico.
                Dim bCuenta As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
                ' ApplicationPath has to be on bCuenta before the tree config call below, which is
                ' this method's first use of it.
                bCuenta.ApplicationPath = ApplicationPath
                Dim oCuenta As CLS_BookTreeStructCfgInfo = bCuenta.GetOrCreateCuentaContableTreeConfig()
                ' The prerequisite checks run before the first CreateMenuItem. A missing account
                ' tree, flow tree, department tree, póliza capture or integrador therefore aborts
                ' with its message before the root item is written.
                If oCuenta Is Nothing OrElse oCuenta.Id <= 0 Then
                    Throw New Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas.")
                End If

                '*Buscar la cuenta flujo
                Dim oCuentaFlujo As CLS_BookTreeStructCfgInfo = bCuenta.GetOrCreateCuentaFlujoTreeConfig()
                If oCuentaFlujo Is Nothing OrElse oCuentaFlujo.Id <= 0 Then
                    Throw New Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas de Flujo.")
                End If
                '* Obtiene el Book de departamentos contables y luego va por su árbol jerárquico.
                Dim bDepto As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_DepartamentoBAL
                Dim oDepto As CLS_BookTreeStructCfgInfo = bDepto.GetOrCreateDeptoContableTreeConfig()
                If oDepto Is Nothing OrElse oDepto.Id <= 0 Then
                    Throw New Exception("No fue posible encontrar el árbol jerarquico para el control de deptos.")
                End If

                Dim bPoliza As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza")
                ' Reads the capture created under ClavePolizaCxP in ExecuteAssemblyBookStructure.
                ' Here only Nothing counts as missing, unlike the Id <= 0 checks on the trees.
                Dim eoPoliza As CLS_PolicyConfigInfo = bPoliza.GetCapturaPolizaCxC_CxP(ClavePolizaCxP)
                If eoPoliza Is Nothing Then
                    Throw New Exception("No fue posible encontrar la configuración de la captura de póliza para CxP.")
                End If

                '* Obtiene el Integrador de Books de eSupplier
                Dim sp As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_SupplierBAL
                Dim intConfig As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_IntegradorConfigInfo = sp.GetOrCreateDefaultIntegrador()
                If intConfig Is Nothing Then
                    Throw New Exception("No fue posible encontrar la configuración del Integrador para book de eSupplier")
                End If

                ' Creates the root with parent 0. Each CreateMenuItem returns the new item's Id,
                ' and the following calls pass that Id as the parent to build the tree level by
                ' level.
                Dim parentId As Integer = menu_bal.CreateMenuItem(0, m_AssemblyName, "", m_AssemblyName)
                Dim _bookBal As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book

                Dim configParent As Integer = menu_bal.CreateMenuItem(parentId, "Configuración", "", m_AssemblyName)

                Dim sistaParent As Integer = menu_bal.CreateMenuItem(configParent, "Inicializa Sistema", "", m_AssemblyName)

                Dim configBasic As Integer = menu_bal.CreateMenuItem(configParent, "Configuración Básica", "", m_AssemblyName)
                ' CreateMenuOption takes a parent, a caption, an option type and a target. For
                ' INTEGRADOR, ARBOL, SUBSET, BOOK, CAPTURA and REPORTE options, the target is an
                ' Id. The image argument is a PNG byte array, or Nothing for no icon.
                Dim menuoption3001 As Integer = menu_bal.CreateMenuOption(configBasic, "Catálogo de Proveedores", "", "INTEGRADOR", intConfig.Id, LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Group, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
                Dim menuoption200 As Integer = menu_bal.CreateMenuOption(configBasic, "Catálogo de Cuentas", "", "ARBOL", oCuenta.Id, LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_Search, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
                Dim menuoption102 As Integer = menu_bal.CreateMenuOption(configBasic, "Catálogo de Cuentas Flujo", "", "ARBOL", oCuentaFlujo.Id, Nothing, "", m_AssemblyName, "")

                ' .Id is read straight from GetSubSetConfiguration, so the configuration for this
                ' key has to exist before the menu is built.
                Dim menuoption202 As Integer = menu_bal.CreateMenuOption(configBasic, "Días de Credito", "", "SUBSET", subsetBAL.GetSubSetConfiguration("SubSet-CXP_DiasCredito").Id, Nothing, "", m_AssemblyName, "")
                Dim configAdvance As Integer = menu_bal.CreateMenuItem(configParent, "Configuración Avanzada", "", m_AssemblyName)
                ' BOOK options resolve the book Id by book name through CLS_Book.GetId.
                Dim menuoption1 As Integer = menu_bal.CreateMenuOption(configAdvance, "Tipos de Movimientos", "", "BOOK", _bookBal.GetId("eTipoMovimiento"), Nothing, "", m_AssemblyName, "")
                Dim menuoption201 As Integer = menu_bal.CreateMenuOption(configAdvance, "Departamentos Contables", "", "ARBOL", oDepto.Id, LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_New, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
                ' EXE options use an overload that takes an executable name and an argument string
                ' instead of an Id. This one launches eBook.exe rather than mDefaultCxCExe.
                Dim menuoption100 As Integer = menu_bal.CreateMenuOption(configAdvance, "Relación Cuenta-Deptos.", "", "EXE", "eBook.exe", "&USR &PASS " & "XEBD240010 CXP", Nothing, "", m_AssemblyName, "")
                Dim menu_Ayuda As Integer = menu_bal.CreateMenuOption(configAdvance, "Claves de Busqueda", "", "BOOK", _bookBal.GetId("eClaveBusqueda"), Nothing, "", m_AssemblyName, "")
                ' String.Format("{0}", mDefaultCxCExe) yields the constant itself, "Sinf.exe". The
                ' text after "&USR &PASS " differs per option and is the only thing that
                ' distinguishes these launches.
                Dim menuoption2 As Integer = menu_bal.CreateMenuOption(configAdvance, "Configuración General", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "CG", Nothing, "", m_AssemblyName, "")
                Dim menuoption3 As Integer = menu_bal.CreateMenuOption(configAdvance, "Config. Importar de Documentos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "CXP#2", Nothing, "", m_AssemblyName, "")
                Dim menuoption202Chq As Integer = menu_bal.CreateMenuOption(configAdvance, "Config. Chequeras", "", "SUBSET", subsetBAL.GetSubSetConfiguration("SubSet-CxP_ConfigChequera").Id, Nothing, "", m_AssemblyName, "")
                Dim menu_Ayuda2 As Integer = menu_bal.CreateMenuOption(configAdvance, "Config. Chequera/Proveedores", "", "BOOK", _bookBal.GetId("cxpTab97"), Nothing, "", m_AssemblyName, "")
                ' Subset keys use different casing ("SubSet-CXP_…", "SubSet-CxP_…",
                ' "SubSet-cxp_…"), and each is passed exactly as written.
                Dim menuoption201TipoTrans As Integer = menu_bal.CreateMenuOption(configAdvance, "Tipos de Transferencia", "", "SUBSET", subsetBAL.GetSubSetConfiguration("SubSet-cxp_TipoTransferencia").Id, Nothing, "", m_AssemblyName, "")

                Dim menuDeptosVirt As Integer = menu_bal.CreateMenuOption(configAdvance, "Departamentos Virtuales", "", "BOOK", _bookBal.GetId("DepartamentosVirtual"), LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_New, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                ' The Operación branch holds a Diaria group, with document and póliza options plus
                ' a Proveedores sub-group, and a Mensual group, with month opening, closing,
                ' recalculation and DIOT.
                Dim menu_operation As Integer = menu_bal.CreateMenuItem(parentId, "Operación", "", m_AssemblyName)

                Dim dayOperation As Integer = menu_bal.CreateMenuItem(menu_operation, "Diaria", "", m_AssemblyName)
                ' VerifyCxPRibbon looks up this caption verbatim, along with "Captura de Pólizas",
                ' "Manager Proveedores", "Catálogo de Cuentas", "Catálogo de Proveedores", "Asigna
                ' Cuenta a Proveedores" and the three Antiguedad de Saldos captions. Renaming any
                ' of them drops its ribbon button.
                Dim menuoption1001 As Integer = menu_bal.CreateMenuOption(dayOperation, "Importar Documentos a Pólizas", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "CXP#3", LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Cabinet_2_Check, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
                ' The CAPTURA option targets the póliza capture config that was fetched and
                ' checked before the root was created.
                Dim menu_Ayuda1 As Integer = menu_bal.CreateMenuOption(dayOperation, "Captura de Pólizas", "", "CAPTURA", eoPoliza.Id, LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Window_Dialog, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                Dim provMenu As Integer = menu_bal.CreateMenuItem(dayOperation, "Proveedores", "", m_AssemblyName)
                ' The four supplier document options differ only in the numeric code appended to
                ' the launch arguments.
                Dim menuoption1003 As Integer = menu_bal.CreateMenuOption(provMenu, "Generación de Documentos por Pagar", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "1251", Nothing, "", m_AssemblyName, "")
                Dim menuoption1004 As Integer = menu_bal.CreateMenuOption(provMenu, "Selección de Documentos para Pago", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "1252", Nothing, "", m_AssemblyName, "")
                Dim menuoption1005 As Integer = menu_bal.CreateMenuOption(provMenu, "Reporte de Documentos para Pago", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "1253", Nothing, "", m_AssemblyName, "")
                Dim menuoption1015 As Integer = menu_bal.CreateMenuOption(provMenu, "Generación Previa de Documentos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "1254", Nothing, "", m_AssemblyName, "")

                Dim menuoption1006 As Integer = menu_bal.CreateMenuOption(dayOperation, "Emisión de Documentos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "CXP#4", Nothing, "", m_AssemblyName, "")
                Dim menuoption1008 As Integer = menu_bal.CreateMenuOption(dayOperation, "Impresión/Contabiliza Documentos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "CXP#5", Nothing, "", m_AssemblyName, "")
                Dim menuoption1007 As Integer = menu_bal.CreateMenuOption(dayOperation, "Documentos en Tránsito", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "CXP#6", Nothing, "", m_AssemblyName, "")
                Dim menuoption1011 As Integer = menu_bal.CreateMenuOption(dayOperation, "Consulta Consecutivo Documentos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "CXP#7", Nothing, "", m_AssemblyName, "")
                Dim menuoption1012 As Integer = menu_bal.CreateMenuOption(dayOperation, "Cancelación Cheques", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "CXP#8", Nothing, "", m_AssemblyName, "")
                Dim menuoption1013 As Integer = menu_bal.CreateMenuOption(dayOperation, "Manager Proveedores", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "CXP_MNGR", LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Group_Idea, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
                '* Documentos para Pago
                Dim menuoption1014 As Integer = menu_bal.CreateMenuOption(dayOperation, "Recepción de Ordenes de Compra", "", "SUBSET", subsetBAL.GetSubSetConfiguration("SubSet-CXP_RecepcionDocto").Id, Nothing, "", m_AssemblyName, "")


                Dim monthOperation As Integer = menu_bal.CreateMenuItem(menu_operation, "Mensual", "", m_AssemblyName)
                ' Apertura, Cierre and Recalculo share the "CIERRES" code followed by a second
                ' word.
                Dim menuoption1010 As Integer = menu_bal.CreateMenuOption(monthOperation, "Apertura De Mes", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "CIERRES APERTURA", Nothing, "", m_AssemblyName, "")
                Dim menuoption1009 As Integer = menu_bal.CreateMenuOption(monthOperation, "Cierre Mensual", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "CIERRES CIERRE", Nothing, "", m_AssemblyName, "")
                Dim menuoption1016 As Integer = menu_bal.CreateMenuOption(monthOperation, "Recalculo De Saldos", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "CIERRES RECALCULO", Nothing, "", m_AssemblyName, "")

                Dim menu As Integer = menu_bal.CreateMenuItem(monthOperation, "DIOT", "", m_AssemblyName)
                ' REPORTE options resolve report Ids by code through CLS_ReportBAL.GetId, and each
                ' code is passed exactly as written.
                Dim menuoption3023 As Integer = menu_bal.CreateMenuOption(menu, "Reporte DIOT", "", "REPORTE", report_bal.GetId("cxpRerporteDIOT"), Nothing, "", m_AssemblyName, "")
                Dim optionmenu2001 As Integer = menu_bal.CreateMenuOption(menu, "Marcar Pagos Reportados DIOT", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "DIOT", Nothing, "", m_AssemblyName, "")
                Dim menuoption3024 As Integer = menu_bal.CreateMenuOption(menu, "Reporte DIOT Historial", "", "REPORTE", report_bal.GetId("cxpXXXX"), Nothing, "", m_AssemblyName, "")

                '**************************** REPORTES ******************************* 
                Dim reportParent As Integer = menu_bal.CreateMenuItem(parentId, "Reportes", "", m_AssemblyName)

                ' Operativos holds the aging reports directly, plus three sub-groups: account
                ' statements, balance and ledgers, and pólizas.
                Dim reportop1 As Integer = menu_bal.CreateMenuItem(reportParent, "Operativos", "", m_AssemblyName)
                ' The caption ends with a period, and the ribbon's lookup includes that period, so
                ' the two strings must stay identical.
                Dim menuoption3018 As Integer = menu_bal.CreateMenuOption(reportop1, "Antiguedad de Saldos Resumido.", "", "REPORTE", report_bal.GetId("cxpAntiguedadDeSaldosResumido"), LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Clipboard, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
                Dim menuoption3014 As Integer = menu_bal.CreateMenuOption(reportop1, "Antiguedad de Saldos Detallado.", "", "REPORTE", report_bal.GetId("cxpAntiguedadDeSaldosDetalladoSinFactCeros"), LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Clipboard_Search, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
                Dim menuoption3022 As Integer = menu_bal.CreateMenuOption(reportop1, "Antiguedad de Saldos Historial.", "", "REPORTE", report_bal.GetId("cxpAntiguedadDeSaldosDetallado"), LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Clipboard_History, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                Dim Estados As Integer = menu_bal.CreateMenuItem(reportop1, "Estados de Cuenta", "", m_AssemblyName)
                Dim menuoption3025 As Integer = menu_bal.CreateMenuOption(Estados, "Estado de Cuenta Detallado", "", "REPORTE", report_bal.GetId("cxpEstadoDeCuentaDetalladoSinFactCeros"), Nothing, "", m_AssemblyName, "")
                Dim menuoption3019 As Integer = menu_bal.CreateMenuOption(Estados, "Estado de Cuenta Historial", "", "REPORTE", report_bal.GetId("cxpEstadoDeCuentaDetallado"), Nothing, "", m_AssemblyName, "")


                Dim ReportOptionBal As Integer = menu_bal.CreateMenuItem(reportop1, "Balanza y Auxiliares", "", m_AssemblyName)
                Dim menuoption3007 As Integer = menu_bal.CreateMenuOption(ReportOptionBal, "Balanza de Comprobación", "", "REPORTE", report_bal.GetId("cxcBalanzaDeComprobacion"), LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Sharing, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
                Dim menuoption3008 As Integer = menu_bal.CreateMenuOption(ReportOptionBal, "Auxiliar Mensual", "", "REPORTE", report_bal.GetId("cxcAuxiliarDeCuentas"), LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_Search, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
                Dim menuoption3009 As Integer = menu_bal.CreateMenuOption(ReportOptionBal, "Auxiliar Anual", "", "REPORTE", report_bal.GetId("cxcAuxiliarDeCuentasAnual"), LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_Information, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                Dim Polizas As Integer = menu_bal.CreateMenuItem(reportop1, "Pólizas", "", m_AssemblyName)
                Dim menupoliza1 As Integer = menu_bal.CreateMenuOption(Polizas, "Pólizas x Fecha", "", "REPORTE", report_bal.GetId("cxcPolizasxFecha"), LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Data_3_List_4, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
                Dim menupoliza2 As Integer = menu_bal.CreateMenuOption(Polizas, "Pólizas x Fecha Resumida", "", "REPORTE", report_bal.GetId("cxcPolizasXFechaResumen"), LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Data_3_Table_2, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
                Dim menupoliza3 As Integer = menu_bal.CreateMenuOption(Polizas, "Exportar Póliza Contpaq", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "POLIZACONTPAQ", Nothing, "", m_AssemblyName, "")

                ' Gerenciales and Exclusivos del Cliente receive no options in this method.
                Dim gerencialMenu As Integer = menu_bal.CreateMenuItem(reportParent, "Gerenciales", "", m_AssemblyName)

                '* Reportes a la medida del cliente
                Dim menuExclusivoCliente As Integer = menu_bal.CreateMenuItem(reportParent, "Exclusivos del Cliente", "", m_AssemblyName)

                ' The Procesos branch launches mDefaultCxCExe with the PROC#2, FILLLEVEL and
                ' CHK_CXP codes.
                Dim procesosmenu As Integer = menu_bal.CreateMenuItem(parentId, "Procesos", "", m_AssemblyName)
                Dim menuoptionm1 As Integer = menu_bal.CreateMenuOption(procesosmenu, "Asigna Cuenta a Proveedores", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "PROC#2", LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_Check, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
                Dim procesobtn1 As Integer = menu_bal.CreateMenuOption(procesosmenu, "Niveles en Catálogo de Cuentas", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "FILLLEVEL", Nothing, "", m_AssemblyName, "")
                Dim procesobtn0 As Integer = menu_bal.CreateMenuOption(procesosmenu, "Verificación de Tablas", "", "EXE", String.Format("{0}", mDefaultCxCExe), "&USR &PASS " & "CHK_CXP", Nothing, "", m_AssemblyName, "")
                '* Manuales y videos
                Dim mmenu_videos As Integer = menu_bal.CreateMenuItem(parentId, "Manuales y Videos", "", m_AssemblyName)
            End If
        Catch ex As Exception
            Dim message As String
            ' The prefix text is CLS_ChkCxCBAL.VerifyCxCMenu. That is what appears in console
            ' output and in the rethrown message for menu failures.
            message = String.Format("CLS_ChkCxCBAL.VerifyCxCMenu: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Sub
    ''' <summary>
    ''' Insertar en base de datos la configuracion del ribbon
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub VerifyCxPRibbon()
        ' These two calls sit outside the Try, so a failure here propagates without the
        ' method-name prefix.
        Dim ribbonBAL As New LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer.CLS_RibbonConfiguration
        Dim dtRibbon As DataTable = ribbonBAL.GetSimpleTable()
        Try
            ' Any ribbon row whose Description or ProgramCode is 'CxP' counts as already
            ' installed, and nothing is added; otherwise the full ribbon is inserted in one pass.
            Dim result As System.Array = dtRibbon.Select("Description = 'CxP' or ProgramCode = 'CxP'")
            If result.Length <= 0 Then
                Dim eoRibbon As New LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo
                With eoRibbon
                    .Descripcion = m_AssemblyName
                    .ParentId = 0
                    .Order = 0
                    .ItemType = 0
                    .ProgramCode = m_AssemblyName
                End With
                ' Inserts the root ribbon entry with ItemType 0 and parent 0. InsertParent returns
                ' its Id, which becomes the parent of all three groups.
                Dim ribparentId As Integer = ribbonBAL.InsertParent(eoRibbon)
                eoRibbon = New LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo
                With eoRibbon
                    .Descripcion = m_AssemblyName
                    .ParentId = ribparentId
                    .Order = 0
                    .ItemType = 1
                    .ProgramCode = m_AssemblyName
                End With
                ' This first group, with ItemType 1, is captioned with the module name and
                ' receives the operation buttons.
                Dim ribbonGrupoId As Integer = ribbonBAL.InsertParent(eoRibbon)
                '#Region " Operacion "
                Dim lstInput As New List(Of String)
                lstInput.Add("Importar Documentos a Pólizas")
                lstInput.Add("Manager Proveedores")
                lstInput.Add("Captura de Pólizas")
                ' Menu options are read once and reused by all three groups, so they reflect the
                ' menu as it stood when this line ran.
                Dim dtOpcion As DataTable = ribbonBAL.GetOptionMenu
                For Each sItem As String In lstInput
                    eoRibbon = New LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo
                    ' An unmatched caption is skipped, so an older menu lacking it still gets the
                    ' rest of the ribbon. Captions must not contain a single quote, because they
                    ' are pasted into the filter expression.
                    Dim drFound As DataRow() = dtOpcion.Select(String.Format("Opcion = '{0}'", sItem))
                    If drFound.Length = 0 Then Continue For
                    Dim drOp As DataRow = drFound(0)
                    ' Column 0 holds the menu option Id, and column 1 holds its description, which
                    ' becomes the button caption.
                    Dim idMenuOption As Integer = drOp.Item(0)
                    Dim descmenu As String = drOp.Item(1)
                    With eoRibbon
                        .Descripcion = descmenu
                        .ItemType = 2 'Opcion
                        .MenuOptionId = idMenuOption
                        .Order = 0
                        .ParentId = ribbonGrupoId
                        .ProgramCode = m_AssemblyName
                    End With
                    ribbonBAL.InsertChild(eoRibbon)
                Next
                '#End Region

                eoRibbon = New LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo
                With eoRibbon
                    .Descripcion = "Configuración"
                    .ParentId = ribparentId
                    .Order = 0
                    .ItemType = 1
                    .ProgramCode = m_AssemblyName
                End With
                ' ribbonGrupoId is reassigned, so buttons in the next loop attach to the
                ' Configuración group rather than the first one.
                ribbonGrupoId = ribbonBAL.InsertParent(eoRibbon)
                '#Region " Configuracion "
                lstInput = New List(Of String)
                lstInput.Add("Catálogo de Cuentas")
                lstInput.Add("Catálogo de Proveedores")
                lstInput.Add("Asigna Cuenta a Proveedores")
                For Each sItem As String In lstInput
                    eoRibbon = New LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo
                    ' Uses the same caption lookup, against the same dtOpcion table, as the first
                    ' loop.
                    Dim drFound As DataRow() = dtOpcion.Select(String.Format("Opcion = '{0}'", sItem))
                    If drFound.Length = 0 Then Continue For
                    Dim drOp As DataRow = drFound(0)
                    Dim idMenuOption As Integer = drOp.Item(0)
                    Dim descmenu As String = drOp.Item(1)
                    With eoRibbon
                        .Descripcion = descmenu
                        .ItemType = 2 'Opcion
                        .MenuOptionId = idMenuOption
                        .Order = 0
                        .ParentId = ribbonGrupoId
                        .ProgramCode = m_AssemblyName
                    End With
                    ribbonBAL.InsertChild(eoRibbon)
                Next
                '#End Region

                eoRibbon = New LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo
                With eoRibbon
                    .Descripcion = "Reportes"
                    .ParentId = ribparentId
                    .Order = 0
                    .ItemType = 1
                    .ProgramCode = m_AssemblyName
                End With
                ' Creates the Reportes group. Its captions keep the trailing period that the
                ' matching menu options carry.
                ribbonGrupoId = ribbonBAL.InsertParent(eoRibbon)
                '#Region " Reportes "
                lstInput = New List(Of String)
                lstInput.Add("Antiguedad de Saldos Resumido.")
                lstInput.Add("Antiguedad de Saldos Detallado.")
                lstInput.Add("Antiguedad de Saldos Historial.")
                For Each sItem As String In lstInput
                    eoRibbon = New LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo
                    Dim drFound As DataRow() = dtOpcion.Select(String.Format("Opcion = '{0}'", sItem))
                    If drFound.Length = 0 Then Continue For
                    Dim drOp As DataRow = drFound(0)
                    Dim idMenuOption As Integer = drOp.Item(0)
                    Dim descmenu As String = drOp.Item(1)
                    With eoRibbon
                        .Descripcion = descmenu
                        .ItemType = 2 'Opcion
                        .MenuOptionId = idMenuOption
                        .Order = 0
                        .ParentId = ribbonGrupoId
                        .ProgramCode = m_AssemblyName
                    End With
                    ribbonBAL.InsertChild(eoRibbon)
                Next
                '#End Region
            End If
        Catch ex As Exception
            Dim message As String
            ' The prefix reads CLS_ChkCxPBAL, without the underscore used in the class name.
            message = String.Format("CLS_ChkCxPBAL.VerifyCxPRibbon: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try

    End Sub

    '********************************************************************************************
    '*
    '*   M E T O D O S     D E     C O N V E R S I O N 
    '*
    '********************************************************************************************

    Private Sub InsertaRegistrosDefault()
        ' Seeds the catalogues behind the module's books. The first failure stops the remaining
        ' seeds and surfaces with this method's prefix, which ExecuteAssemblyBookStructure then
        ' prefixes again.
        Try
            '* Inserta los registros default para el Catálogo de Tipo de Movimientos
            Dim tipoMovimTransf As New CLS_TipoMovimientosBAL
            tipoMovimTransf.InsertaRegistrosDefault()

            '* Inserta los registros default para el Catálogo de Clave de Búsqueda
            Dim bClaveBusq As New CLS_ClaveBusquedaBAL
            bClaveBusq.InsertaRegistrosDefault()

            '* Inserta los registros default para el Catálogo de Departamentos Contables
            Dim bDepto As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_DepartamentoBAL
            ' Department defaults come from the shared default-book BAL, the same class that
            ' supplies the department tree in VerifyCxPMenu.
            bDepto.InsertaRegistrosDefault()

            Dim bMeses As New CLS__MesesBAL
            bMeses.InsertaRegistrosDefault()

            Dim bAnios As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_AniosBAL
            bAnios.InsertaRegistrosDefault()

            '* Inserta los registros default para el Catalogo de Tipos de Cuenta
            Dim tipoCuenta As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_TiposDeCuentaBAL
            tipoCuenta.InsertaRegistrosDefault()

            'Catálogo de bancos
            Dim bBank As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_BankBAL()
            ' Bank defaults are seeded before the subsets and supplier steps of the main sequence
            ' run.
            bBank.InsertaRegistrosDefault()

            '* Creación del catálgo de Días de crédito
            Dim cDiasCredit As New CLS_DiasCreditoBAL
            ' Days-of-credit records are seeded here. Their subset is created later in
            ' ExecuteAssemblyBookStructure through GetOrCreateDefaultSubset.
            cDiasCredit.InsertaRegistrosDefault()

            '* Inserta los registros default para el Catálogo de Tipos de Transferencia
            Dim cTipoTransferencia As New CLS_TipoTransferenciaBAL
            ' Transfer types are seeded here, and InsertaSubSetDefault creates their subset later
            ' in the main sequence.
            cTipoTransferencia.InsertaRegistrosDefault()


        Catch ex As Exception
            Dim message As String
            message = String.Format("CLS_ChkCxP_BAL.InsertaRegistrosDefault: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Sub

End Class
