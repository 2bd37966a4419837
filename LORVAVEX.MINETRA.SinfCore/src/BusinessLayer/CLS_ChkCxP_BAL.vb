' Installs and describes the accounts-payable module whose program code is m_AssemblyName.
' ExecuteAssemblyBookStructure seeds catalog defaults, accounts, the policy-capture configuration,
' scripts, reports, subsets and a stored SQL routine, then builds the module menu and ribbon.
' GetDefaultBookStruct lists the book structures the module owns. The install steps depend on
' their order: the capture configuration must exist before VerifyCxPMenu reads it back with a
' get-only call, and the menu must exist before VerifyCxPRibbon looks its options up by caption.
' Menu and ribbon are each built only when no existing entry for the module is found, so later
' runs leave them as they are.
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer

Namespace BusinessLayer
''' <summary>
''' Overrides the base assembly-structure hooks to supply this module's name, description, icon,
''' book list and install routine. The install-related methods catch failures, print them to the
''' console and rethrow a new exception whose message carries the method name as a prefix.
''' </summary>
Public Class CLS_ChkCxP_BAL
    Inherits eBook.BusinessLayer.CLS_AssemblyStructure

#Region "Variables"
    ''' <summary>
    ''' Program code of the module. It tags every book structure in GetDefaultBookStruct, is the
    ''' caption and ProgramCode of the root menu item, is the ProgramCode of every ribbon entry, and
    ''' is the key FindBy uses to decide whether the menu already exists. VerifyCxPRibbon repeats
    ''' the same text as a literal in its existence filter, so a change here must be made there as
    ''' well.
    ''' </summary>
    Private Const m_AssemblyName As String = "CxP"
    ''' <summary>
    ''' Text handed back unchanged by GetAssemblyDescription.
    ''' </summary>
    Private Const m_AssemblyDescription As String = "Módulo Cuentas por Pagar."
    ''' <summary>
    ''' Executable named by most EXE-type menu options built in VerifyCxPMenu; those options differ
    ''' only in caption and argument string. The account-department relation option names its own
    ''' executable instead.
    ''' </summary>
    Private Const mDefaultCxCExe As String = "Sinf.exe"
    ''' <summary>
    ''' Handed to the account-catalog business object when VerifyCxPMenu builds the menu, so
    ''' whatever value it holds at that moment is what that object receives; nothing else in this
    ''' class reads or assigns it.
    ''' </summary>
    Public ApplicationPath As String = ""
    ''' <summary>
    ''' Key of the policy-capture configuration. ExecuteAssemblyBookStructure creates the
    ''' configuration under this key, and VerifyCxPMenu reads it back with the same key and aborts
    ''' the menu build when nothing comes back, so both calls must keep using this one constant.
    ''' </summary>
    Const ClavePolizaCxP As String = "PolizaCxC"
#End Region

    ''' <summary>
    ''' Parameterless constructor with no setup of its own; all the work happens in the overridden
    ''' methods and the helpers they call.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' Install routine. It runs the inherited step first and then seeds data in dependency order.
    ''' Catalog defaults come first. Then come accounts and general configuration, the policy
    ''' capture and its field helps, scripts and reports, and subsets and supplier setup. After
    ''' those come the supplier-document scripts and their indexes, the accounting-system record,
    ''' the stored flow-account routine and virtual departments. Menu, ribbon and permissions come
    ''' last. Moving VerifyCxPMenu ahead of GetOrCreateCapturaPoliza would make it throw, because
    ''' the menu build only reads that configuration and never creates it.
    ''' </summary>
    Public Overrides Function ExecuteAssemblyBookStructure() As Integer
        Try
            Call MyBase.ExecuteAssemblyBookStructure()

            ' Catalog defaults are written first, ahead of the accounts, policies, subsets and
            ' menu entries seeded below.
            Call InsertaRegistrosDefault()

            'Cuentas Contables
            Dim objCuentaContableBAL As New eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL()
            ' Default accounts are inserted first and their flow-account counterparts second, both
            ' through one account business object.
            Call objCuentaContableBAL.InsertaRegistrosDefault()
            Call objCuentaContableBAL.InsertaRegistrosDefaultFlujo()

            'Configuracion General
            Dim objCfgGral As New CLS_ConfigGralBAL()
            ' Field helps for the VAT account fields are set up on the general-configuration
            ' object before its default records are inserted.
            Call objCfgGral.AyudaCampos_CuentasIVA()
            Call objCfgGral.InsertaRegistrosDefault()

            ' Project variables get their default records right after the general configuration.
            Dim objVariablesProject As New CLS__CxCProjectVariablesBAL()
            Call objVariablesProject.InsertaRegistrosDefault()

            'Captura de Pólizas
            Dim objPolizaBAL As New eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza")
            ' Creates the capture configuration under ClavePolizaCxP if it is absent.
            ' VerifyCxPMenu later fetches it by the same key and uses its Id as the target of the
            ' 'Captura de Pólizas' option.
            Call objPolizaBAL.GetOrCreateCapturaPoliza(ClavePolizaCxP)

            ' Field helps and the account-description import run on the same policy object, after
            ' its capture configuration exists.
            Call objPolizaBAL.AyudaCampo_CuentaNivel8()
            Call objPolizaBAL.AyudaCampo_ClaveBusqueda()
            Call objPolizaBAL.AyudaCampo_TipoMovimiento()
            Call objPolizaBAL.AyudaCampo_DepartamentoNivel8()
            Call objPolizaBAL.ImportacionDescripCuenta()
            Call objPolizaBAL.AyudaCampo_CuentaFlujoNivel8()


            'Scripts

            'Configuracion General, y Captura de Pólizas
            Dim objScriptsBAL As New CLS__ScriptsSINFbal()
            ' The scripts object created here is kept and reused further down to create the policy
            ' indexes, after the supplier-document scripts have run.
            Call objScriptsBAL.ExecuteScript_fnt_SaldoInicial_CveCtaContable_ESALDO()

            ' Report creation comes before the menu build, which resolves each REPORTE option by
            ' report name through CLS_ReportBAL.GetId.
            Dim objReports As New CLS_BasicCxPReportBAL
            objReports.CreateBasicReports()

            Dim objReportsSinf As New CLS_BasicSINFReportBAL
            objReportsSinf.CreateBasicReports()

            'Configuracion de Work-FLOW
            Dim objDiasCreditoBAL As New CLS_DiasCreditoBAL
            ' Default subsets are created here and in InsertaSubSetDefault. The menu build reads
            ' subset configurations by name and takes their Id, so it has to run after these
            ' calls.
            Call objDiasCreditoBAL.GetOrCreateDefaultSubset()

            Dim objRecepcionDocto As New CLS_RecepcionDoctoBAL
            ' The document-reception object is kept, because its helps are inserted a few steps
            ' later, after the supplier setup.
            Call objRecepcionDocto.GetOrCreateDefaultSubset()

            Dim objeSupplierBAL As New CLS_eSuppierBAL
            ' Template fields are shown before suppliers are imported on the same object.
            Call objeSupplierBAL.ShowCamposPlantilla()
            Call objeSupplierBAL.ImportProveedor()

            Dim eSupplierBAL As New eBook.BusinessLayer.DefaultBooks.CLS_SupplierBAL
            ' VerifyCxPMenu calls GetOrCreateDefaultIntegrador again and uses the Id it returns as
            ' the target of the supplier catalog option.
            Call eSupplierBAL.GetOrCreateDefaultIntegrador()

            'BOOK de Recepcion documentos
            Call objRecepcionDocto.InsertarAyudas()

            'SCRIPTS para Documentos COMPLETOS
            Dim objScriptsCxPBal As New CLS__ScriptsCxPBAL
            ' The supplier-document scripts run one after another on a single object. The first
            ' one that throws stops the rest, and the catch at the end of this method rewraps the
            ' error.
            Call objScriptsCxPBal.ExecuteScript_fnt_CXP_SaldoXFactura()
            Call objScriptsCxPBal.ExecuteScript_fnt_CXP_Iva_DeFactura()
            Call objScriptsCxPBal.ExecuteScript_fnt_CXP_SaldoIva_DeFactura()
            Call objScriptsCxPBal.ExecuteScript_fnt_CXP_TOTAL_DeFactura()
            Call objScriptsCxPBal.ExecuteScript_fnt_CXP_RFCProveedor()
            Call objScriptsCxPBal.ExecuteScript_CveBusqChequera()
            Call objScriptsCxPBal.ExecuteScript_Pt18_idChequera()

            'Indices Requeridos por Scripts
            Call objScriptsBAL.Execute_createIndex_Poliza_CveCtaContableNumReferencia()
            Call objScriptsBAL.Execute_createIndex_Poliza_FolioPolizaINV_IdSupplier()

            'Sistema Contable
            Dim objSistemaContableBAL As New CLS_SistemaContableBAL()
            ' Registers the accounting-system record under the code given here; the returned value
            ' is not kept.
            objSistemaContableBAL.GetOrCreateSistemaContable("SINF")

            'Subsets
            Call InsertaSubSetDefault()
            ' Saves the text of the flow-account SQL routine as a procedures record; the SQL is
            ' stored here, not run.
            Call CreateCuentaFlujoProcedure()

            'Los departamentos virtuales
            Dim DepartamentosVirtual As New eBook.BusinessLayer.InternalBooks.CLS_DepartamentosVirtualBAL
            ' Virtual-department field help and description import run after
            ' InsertaRegistrosDefault has written the department defaults.
            Call DepartamentosVirtual.AyudaCampo_DepartamentoNivel8()
            Call DepartamentosVirtual.ImportacionDescripDepto()

            'Menú CxP
            Call VerifyCxPMenu()

            'Ribbon para Apolo
            Call VerifyCxPRibbon()

            '+08082018
            Call (New eBook.BusinessLayer.Sinf.CLS_PermissionBAL).VerifySinfPermissions()
            '-08082018

        Catch ex As Exception
            ' Every step funnels here. The message is printed and rethrown in a new exception with
            ' this method's name as prefix, so only the text is passed on, not the original type
            ' or stack trace. Records written by earlier steps are not undone.
            Dim strError As String = String.Format("CLS_ChkCxP_BAL.ExecuteAssemblyBookStructure: {0}", ex.Message)
            Console.WriteLine(strError)
            Throw New Exception(strError)
        End Try
    End Function

    ''' <summary>
    ''' Creates the default checkbook and transfer-type subsets. It has no catch of its own, so a
    ''' failure rises to ExecuteAssemblyBookStructure's handler.
    ''' </summary>
    Private Sub InsertaSubSetDefault()

        Dim objChequera As New CLS_ChequerasBAL()
        Call objChequera.GetOrCreateDefaultSubset()
        Dim objTipoTransferenciaBAL As New CLS_TipoTransferenciaBAL()
        Call objTipoTransferenciaBAL.GetOrCreateDefaultSubset()

    End Sub

    ''' <summary>
    ''' Creates or refreshes the procedures record with code eCuentaFlujoCode that holds the
    ''' level-filling SQL for ecuentaflujo. An existing record is reused only when its Id is
    ''' positive; otherwise a new info object is filled in. Code, Name and StoredProcedure are
    ''' reassigned on every install run, so the saved SQL follows GetStoreProcedure's current text.
    ''' </summary>
    Private Sub CreateCuentaFlujoProcedure()

        'Cuenta de Flujos
        Dim oProceduresBAL As New eBook.BusinessLayer.InternalBooks.CLS_ProceduresDbBAL()
        Dim oProceeduresInfo As CLS_ProceduresDbInfo
        oProceeduresInfo = oProceduresBAL.GetEntityObjects("eCuentaFlujoCode")
        ' A lookup that returns Nothing or a non-positive Id counts as not found.
        If oProceeduresInfo Is Nothing OrElse oProceeduresInfo.Id <= 0 Then
            oProceeduresInfo = New CLS_ProceduresDbInfo()
        End If
        oProceeduresInfo.Code = "eCuentaFlujoCode"
        oProceeduresInfo.Name = "eCuentaFlujo"
        ' GetStoreProcedure declares no return type, so its result arrives as Object and is
        ' converted here with CStr.
        oProceeduresInfo.StoredProcedure = CStr(GetStoreProcedure())
        oProceduresBAL.Save(oProceeduresInfo)

    End Sub

    ''' <summary>
    ''' Builds the T-SQL that fills the level columns of ecuentaflujo. For each row with num_doc
    ''' above zero, part 1 writes the row's own description and key into TextoNivelN and NivelN,
    ''' where N is its NivelSum. Part 2 copies levels 1 to N-1 from the nearest earlier row that has
    ''' a lower NivelSum. Example: rows 100 (level 1), 110 (level 2) and 111 (level 3) leave row 111
    ''' with Nivel1 = 100, Nivel2 = 110 and Nivel3 = 111, plus the matching descriptions.
    ''' </summary>
    Private Function GetStoreProcedure()
        Dim Sql As New System.Text.StringBuilder
        ' Cursor variables. @CveCtaContable is an Int, so keys are compared as numbers and turned
        ' into text only when they are written into the NivelN columns.
        Sql.AppendLine("DECLARE")
        Sql.AppendLine("@Num_Doc Int,")
        Sql.AppendLine("@NivelSum Int,")
        Sql.AppendLine("@Descripcion Nvarchar(255),")
        Sql.AppendLine("@CveCtaContable Int")
        Sql.AppendLine("")
        ' The cursor visits rows by CveCtaContable, so a parent (a lower key) is filled before its
        ' children. The levels copied from a parent are whatever that parent row holds at the
        ' moment this row is reached.
        Sql.AppendLine("DECLARE FillCtaInfo CURSOR FOR")
        Sql.AppendLine("")
        Sql.AppendLine("SELECT  Num_Doc, NivelSum, Descripcion, CveCtaContable")
        Sql.AppendLine("FROM ecuentaflujo")
        ' Rows with num_doc of zero or below are never visited. Part 2's ancestor lookup has no
        ' such filter, so those rows can still be chosen as ancestors.
        Sql.AppendLine("where num_doc > 0 ORDER BY CveCtaContable")
        Sql.AppendLine("")
        Sql.AppendLine("OPEN FillCtaInfo")
        ' The first FETCH and the WHILE header share one line. The loop body runs while
        ' @@FETCH_STATUS is 0, meaning a row was read, and ends with the second FETCH near the
        ' END.
        Sql.AppendLine("FETCH FillCtaInfo INTO  @Num_Doc, @NivelSum, @Descripcion, @CveCtaContable  WHILE (@@FETCH_STATUS = 0 ) BEGIN")
        Sql.AppendLine("")
        Sql.AppendLine("--- PARTE 1")
        ' Part 1 derives column names from NivelSum; for example, NivelSum 3 targets TextoNivel3
        ' and Nivel3. Column names cannot be passed as parameters, so the UPDATE is assembled as
        ' dynamic SQL and run with exec.
        Sql.AppendLine("Declare @TextoNivel nvarchar(100); set @TextoNivel = 'TextoNivel'+ convert(nvarchar(50),@NivelSum);")
        Sql.AppendLine("Declare @NivelCuenta nvarchar(50); set @NivelCuenta = 'Nivel'+ convert(nvarchar(50),@NivelSum);")
        Sql.AppendLine("Declare @Sql nvarchar(max);")
        ' Quotes in the description are doubled so the text stays a single literal inside the
        ' dynamic UPDATE, and the key is written as quoted text. The WHERE matches on num_doc, so
        ' every row sharing that num_doc receives the values.
        Sql.AppendLine("set @Sql = N'UPDATE ECUENTAFLUJO SET ' + @TextoNivel + N' = ''' + REPLACE(@Descripcion, '''', '''''') + N''', ' + @NivelCuenta +")
        Sql.AppendLine("N' = ''' + convert(nvarchar(50),@CveCtaContable) + N''' where num_doc =  ' + convert(nvarchar(50), @Num_Doc);")
        Sql.AppendLine("exec(@Sql)")
        Sql.AppendLine("---PARTE 2")
        ' Picks the highest CveCtaContable below the current one whose NivelSum is lower. For key
        ' 111 at level 3, with earlier rows 110 at level 3 and 105 at level 2, row 110 is excluded
        ' by its level and 105 is taken. SELECT INTO fails if #TMP already exists, so the table is
        ' dropped at the end of every pass.
        Sql.AppendLine("SELECT TOP 1 * INTO #TMP FROM ECUENTAFLUJO WHERE CVECTACONTABLE < @CveCtaContable AND NIVELSUM < @NivelSum ORDER BY CVECTACONTABLE DESC;")
        Sql.AppendLine("")
        ' Buffers for the ancestor's descriptions, one per level up to 8.
        Sql.AppendLine("DECLARE @TXNIVEL1 NVARCHAR(100); DECLARE @TXNIVEL2 NVARCHAR(100); DECLARE @TXNIVEL3 NVARCHAR(100);")
        Sql.AppendLine("DECLARE @TXNIVEL4 NVARCHAR(100); DECLARE @TXNIVEL5 NVARCHAR(100); DECLARE @TXNIVEL6 NVARCHAR(100);")
        Sql.AppendLine("DECLARE @TXNIVEL7 NVARCHAR(100); DECLARE @TXNIVEL8 NVARCHAR(100);")
        Sql.AppendLine("")
        ' Buffers for the ancestor's level keys, one per level up to 8.
        Sql.AppendLine("DECLARE @NIVCTA1 NVARCHAR(50); DECLARE @NIVCTA2 NVARCHAR(50); DECLARE @NIVCTA3 NVARCHAR(50);")
        Sql.AppendLine("DECLARE @NIVCTA4 NVARCHAR(50); DECLARE @NIVCTA5 NVARCHAR(50); DECLARE @NIVCTA6 NVARCHAR(50);")
        Sql.AppendLine("DECLARE @NIVCTA7 NVARCHAR(50); DECLARE @NIVCTA8 NVARCHAR(50);")
        ' Declarations inside the loop do not reset values between passes, and SELECT @v = col
        ' FROM an empty #TMP leaves @v unchanged. These resets stop one row's ancestor values from
        ' carrying into the next row when no ancestor is found.
        Sql.AppendLine("SELECT @TXNIVEL1 = NULL, @TXNIVEL2 = NULL, @TXNIVEL3 = NULL, @TXNIVEL4 = NULL, @TXNIVEL5 = NULL, @TXNIVEL6 = NULL, @TXNIVEL7 = NULL, @TXNIVEL8 = NULL;")
        Sql.AppendLine("SELECT @NIVCTA1 = NULL, @NIVCTA2 = NULL, @NIVCTA3 = NULL, @NIVCTA4 = NULL, @NIVCTA5 = NULL, @NIVCTA6 = NULL, @NIVCTA7 = NULL, @NIVCTA8 = NULL;")

        ' One branch per level from 2 to 8 copies levels 1 through NivelSum-1. Level 1 has no
        ' branch because it has no ancestor, and a NivelSum outside 2 to 8 gets only part 1.
        Sql.AppendLine("IF (@NivelSum = 2) BEGIN")
        ' Ancestor descriptions are quote-doubled again because they are spliced into a new string
        ' literal.
        Sql.AppendLine("SELECT  @TXNIVEL1 = REPLACE(TEXTONIVEL1, '''', '''''') FROM #TMP; SELECT  @NIVCTA1 = NIVEL1 FROM #TMP;")
        ' If #TMP is empty or any copied value is NULL, the whole concatenated @Sql becomes NULL
        ' under the default CONCAT_NULL_YIELDS_NULL setting. exec then runs nothing, and the row
        ' keeps the ancestor levels it already had.
        Sql.AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N'''' + ', NIVEL1 = ''' + @NIVCTA1 + N'''' + ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
        Sql.AppendLine("exec (@Sql)")
        Sql.AppendLine("END")

        ' Same pattern as level 2, now copying text and keys for levels 1 and 2.
        Sql.AppendLine("IF (@NivelSum = 3) BEGIN")
        Sql.AppendLine("SELECT  @TXNIVEL1 = REPLACE(TEXTONIVEL1, '''', '''''') FROM #TMP; SELECT  @TXNIVEL2 = REPLACE(TEXTONIVEL2, '''', '''''') FROM #TMP;")
        Sql.AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; ")
        Sql.AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N'''' + ', TEXTONIVEL2 = ''' + @TXNIVEL2 + N''''+ ', NIVEL1 = ''' + @NIVCTA1 + N''''")
        Sql.AppendLine("+ ', NIVEL2 = ''' + @NIVCTA2 + N'''' + ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
        Sql.AppendLine("exec (@Sql)")
        Sql.AppendLine("END")

        ' Each higher branch adds one more text column and one more key column. A change to the
        ' copying rule has to be repeated in all seven branches.
        Sql.AppendLine("IF (@NivelSum = 4) BEGIN")
        Sql.AppendLine("SELECT  @TXNIVEL1 = REPLACE(TEXTONIVEL1, '''', '''''') FROM #TMP; SELECT  @TXNIVEL2 = REPLACE(TEXTONIVEL2, '''', '''''') FROM #TMP; SELECT  @TXNIVEL3 = REPLACE(TEXTONIVEL3, '''', '''''') FROM #TMP;")
        Sql.AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT @NIVCTA2 = NIVEL2 FROM #TMP; SELECT @NIVCTA3 = NIVEL3 FROM #TMP;")
        Sql.AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N'''' + ', TEXTONIVEL2 = ''' + @TXNIVEL2 + N'''' + ', TEXTONIVEL3 = ''' + @TXNIVEL3 + N''''")
        Sql.AppendLine("+ ', NIVEL1 = ''' + @NIVCTA1 + N'''' + ', NIVEL2 = ''' + @NIVCTA2 + N'''' + ', NIVEL3 = ''' + @NIVCTA3 + N''''")
        Sql.AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
        Sql.AppendLine("exec (@Sql)")
        Sql.AppendLine("END")

        ' Level 5 copies levels 1 to 4 from the chosen ancestor.
        Sql.AppendLine("IF (@NivelSum = 5) BEGIN")
        Sql.AppendLine("SELECT  @TXNIVEL1 = REPLACE(TEXTONIVEL1, '''', '''''') FROM #TMP;SELECT  @TXNIVEL2 = REPLACE(TEXTONIVEL2, '''', '''''') FROM #TMP;SELECT  @TXNIVEL3 = REPLACE(TEXTONIVEL3, '''', '''''') FROM #TMP;SELECT  @TXNIVEL4 = REPLACE(TEXTONIVEL4, '''', '''''') FROM #TMP;")
        Sql.AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT @NIVCTA2 = NIVEL2 FROM #TMP; SELECT @NIVCTA3 = NIVEL3 FROM #TMP; SELECT @NIVCTA4 = NIVEL4 FROM #TMP;  ")
        Sql.AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N'''' + ', TEXTONIVEL2 = ''' + @TXNIVEL2 + N'''' + ', TEXTONIVEL3 = ''' + @TXNIVEL3 + N''''")
        Sql.AppendLine("+ ', TEXTONIVEL4 = ''' + @TXNIVEL4 + N''''")
        Sql.AppendLine("+ ', NIVEL1 = ''' + @NIVCTA1 + N'''' + ', NIVEL2 = ''' + @NIVCTA2 + N'''' + ', NIVEL3 = ''' + @NIVCTA3 + N'''' + ', NIVEL4 = ''' + @NIVCTA4 + N''''")
        Sql.AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
        Sql.AppendLine("exec (@Sql)")
        Sql.AppendLine("END")

        ' Level 6 copies levels 1 to 5; the variables are read one SELECT per column from the
        ' single-row #TMP.
        Sql.AppendLine("IF (@NivelSum = 6) BEGIN")
        Sql.AppendLine("SELECT  @TXNIVEL1 = REPLACE(TEXTONIVEL1, '''', '''''') FROM #TMP;SELECT  @TXNIVEL2 = REPLACE(TEXTONIVEL2, '''', '''''') FROM #TMP;SELECT  @TXNIVEL3 = REPLACE(TEXTONIVEL3, '''', '''''') FROM #TMP;SELECT  @TXNIVEL4 = REPLACE(TEXTONIVEL4, '''', '''''') FROM #TMP;")
        Sql.AppendLine("SELECT  @TXNIVEL5 = REPLACE(TEXTONIVEL5, '''', '''''') FROM #TMP;")
        Sql.AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; SELECT  @NIVCTA3 = NIVEL3 FROM #TMP; SELECT  @NIVCTA4 = NIVEL4 FROM #TMP; ")
        Sql.AppendLine("SELECT  @NIVCTA5 = NIVEL5 FROM #TMP; ")
        Sql.AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET' + ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N'''' + ', TEXTONIVEL2 = ''' + @TXNIVEL2 + N'''' + ', TEXTONIVEL3 = ''' + @TXNIVEL3 + N''''")
        Sql.AppendLine("+ ', TEXTONIVEL4 = ''' + @TXNIVEL4 + N'''' + ', TEXTONIVEL5 = ''' + @TXNIVEL5 + N''''")
        Sql.AppendLine("+ ', NIVEL1 = ''' + @NIVCTA1 + N'''' + ', NIVEL2 = ''' + @NIVCTA2 + N''''+ ', NIVEL3 = ''' + @NIVCTA3 + N''''+ ', NIVEL4 = ''' + @NIVCTA4 + N'''' + ', NIVEL5 = ''' + @NIVCTA5 + N''''")
        Sql.AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
        Sql.AppendLine("exec (@Sql)")
        Sql.AppendLine("END")

        ' Level 7 copies levels 1 to 6.
        Sql.AppendLine("IF (@NivelSum = 7) BEGIN")
        Sql.AppendLine("SELECT  @TXNIVEL1 = REPLACE(TEXTONIVEL1, '''', '''''') FROM #TMP;SELECT  @TXNIVEL2 = REPLACE(TEXTONIVEL2, '''', '''''') FROM #TMP;SELECT  @TXNIVEL3 = REPLACE(TEXTONIVEL3, '''', '''''') FROM #TMP;SELECT  @TXNIVEL4 = REPLACE(TEXTONIVEL4, '''', '''''') FROM #TMP;")
        Sql.AppendLine("SELECT  @TXNIVEL5 = REPLACE(TEXTONIVEL5, '''', '''''') FROM #TMP;SELECT  @TXNIVEL6 = REPLACE(TEXTONIVEL6, '''', '''''') FROM #TMP;")
        Sql.AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; SELECT  @NIVCTA3 = NIVEL3 FROM #TMP; SELECT  @NIVCTA4 = NIVEL4 FROM #TMP; ")
        Sql.AppendLine("SELECT  @NIVCTA5 = NIVEL5 FROM #TMP; SELECT  @NIVCTA6 = NIVEL6 FROM #TMP; ")
        Sql.AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET'+ ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N''''+ ', TEXTONIVEL2 = ''' + @TXNIVEL2 + N''''+ ', TEXTONIVEL3 = ''' + @TXNIVEL3 + N''''")
        Sql.AppendLine("+ ', TEXTONIVEL4 = ''' + @TXNIVEL4 + N''''+ ', TEXTONIVEL5 = ''' + @TXNIVEL5 + N''''+ ', TEXTONIVEL6 = ''' + @TXNIVEL6 + N''''")
        Sql.AppendLine("+ ', NIVEL1 = ''' + @NIVCTA1 + N''''+ ', NIVEL2 = ''' + @NIVCTA2 + N''''+ ', NIVEL3 = ''' + @NIVCTA3 + N''''+ ', NIVEL4 = ''' + @NIVCTA4 + N''''")
        Sql.AppendLine("+ ', NIVEL5 = ''' + @NIVCTA5 + N''''+ ', NIVEL6 = ''' + @NIVCTA6 + N''''")
        Sql.AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
        Sql.AppendLine("exec (@Sql)")
        Sql.AppendLine("END")

        ' Level 8 is the deepest level handled and copies levels 1 to 7.
        Sql.AppendLine("IF (@NivelSum = 8) BEGIN")
        Sql.AppendLine("SELECT  @TXNIVEL1 = REPLACE(TEXTONIVEL1, '''', '''''') FROM #TMP;SELECT  @TXNIVEL2 = REPLACE(TEXTONIVEL2, '''', '''''') FROM #TMP;SELECT  @TXNIVEL3 = REPLACE(TEXTONIVEL3, '''', '''''') FROM #TMP;SELECT  @TXNIVEL4 = REPLACE(TEXTONIVEL4, '''', '''''') FROM #TMP;")
        Sql.AppendLine("SELECT  @TXNIVEL5 = REPLACE(TEXTONIVEL5, '''', '''''') FROM #TMP;SELECT  @TXNIVEL6 = REPLACE(TEXTONIVEL6, '''', '''''') FROM #TMP;SELECT  @TXNIVEL7 = REPLACE(TEXTONIVEL7, '''', '''''') FROM #TMP;")
        Sql.AppendLine("SELECT  @NIVCTA1 = NIVEL1 FROM #TMP; SELECT  @NIVCTA2 = NIVEL2 FROM #TMP; SELECT  @NIVCTA3 = NIVEL3 FROM #TMP; SELECT  @NIVCTA4 = NIVEL4 FROM #TMP; ")
        Sql.AppendLine("SELECT  @NIVCTA5 = NIVEL5 FROM #TMP; SELECT  @NIVCTA6 = NIVEL6 FROM #TMP; SELECT  @NIVCTA7 = NIVEL7 FROM #TMP; ")
        Sql.AppendLine("SET @Sql = N' UPDATE ECUENTAFLUJO SET'+ ' TEXTONIVEL1 = ''' + @TXNIVEL1 + N''''+ ', TEXTONIVEL2 = ''' + @TXNIVEL2 + N''''+ ', TEXTONIVEL3 = ''' + @TXNIVEL3 + N''''")
        Sql.AppendLine("+ ', TEXTONIVEL4 = ''' + @TXNIVEL4 + N''''+ ', TEXTONIVEL5 = ''' + @TXNIVEL5 + N''''+ ', TEXTONIVEL6 = ''' + @TXNIVEL6 + N''''")
        Sql.AppendLine("+ ', TEXTONIVEL7 = ''' + @TXNIVEL7 + N''''")
        Sql.AppendLine("+ ', NIVEL1 = ''' + @NIVCTA1 + N'''' + ', NIVEL2 = ''' + @NIVCTA2 + N''''+ ', NIVEL3 = ''' + @NIVCTA3 + N''''+ ', NIVEL4 = ''' + @NIVCTA4 + N''''")
        Sql.AppendLine("+ ', NIVEL5 = ''' + @NIVCTA5 + N''''+ ', NIVEL6 = ''' + @NIVCTA6 + N''''+ ', NIVEL7 = ''' + @NIVCTA7 + N''''")
        Sql.AppendLine("+ ' WHERE NUM_DOC = ' + CONVERT(NVARCHAR(50),@Num_Doc)")
        Sql.AppendLine("exec (@Sql)")
        Sql.AppendLine("END")
        ' Dropped inside the loop on every pass, whether or not a branch ran, so the next SELECT
        ' INTO can recreate it.
        Sql.AppendLine("DROP TABLE #TMP;")

        ' Advances the cursor. When no rows remain, @@FETCH_STATUS becomes nonzero and the WHILE
        ' exits.
        Sql.AppendLine("FETCH FillCtaInfo INTO  @Num_Doc, @NivelSum, @Descripcion, @CveCtaContable;")
        Sql.AppendLine("END")
        ' Closing and deallocating release the cursor name, so the text can be run again in the
        ' same connection without a duplicate-cursor error.
        Sql.AppendLine("CLOSE FillCtaInfo")
        Sql.AppendLine("DEALLOCATE FillCtaInfo")

        ' Only the assembled text is returned; CreateCuentaFlujoProcedure stores it in the
        ' procedures record.
        Return Sql.ToString
    End Function


    Public Overrides Function GetAssemblyDescription() As String
        Return m_AssemblyDescription
    End Function

    ''' <summary>
    ''' Module icon, taken from the project's embedded resources.
    ''' </summary>
    Public Overrides Function GetAssemblyIcon() As Image
        Return My.Resources.CxP2
    End Function

    Public Overrides Function GetAssemblyName() As String
        Return m_AssemblyName
    End Function

    Public Overrides Function GetAssemblyUrl() As String
        Return ""
    End Function

    ''' <summary>
    ''' Lists the book structures this module owns. Each is requested with m_AssemblyName so it is
    ''' tagged with this module, and the list order follows the Add calls. Each structure comes from
    ''' a new business-object instance, and any exception discards the partial list.
    ''' </summary>
    Public Overrides Function GetDefaultBookStruct() As System.Collections.Generic.List(Of eBook.BusinessLayer.CLS_BookStructure)
        Try
            Dim oCuentasBalList As New List(Of eBook.BusinessLayer.CLS_BookStructure)
            'BOOK NO1

            Dim objCfgGralBAL As New CLS_ConfigGralBAL()
            ' The general-configuration book is the first entry.
            oCuentasBalList.Add(objCfgGralBAL.GetBookStructure(m_AssemblyName))

            'CLS_CompaniaBAL
            Dim objCompaniaBAL As New eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL()
            oCuentasBalList.Add(objCompaniaBAL.GetCompanyInfoBookStructure(m_AssemblyName))

            'CLS_TipoMovimientosBAL
            Dim objTiposMovimientosBAL As New eBook.BusinessLayer.InternalBooks.CLS_TipoMovimientosBAL
            oCuentasBalList.Add(objTiposMovimientosBAL.GetBookStructure(m_AssemblyName))

            'CLS_DepartamentoBAL
            Dim objDepartamentoBAL As New eBook.BusinessLayer.DefaultBooks.CLS_DepartamentoBAL
            oCuentasBalList.Add(objDepartamentoBAL.GetBookStructure(m_AssemblyName))

            'CLS_ClaveBusquedaBAL
            Dim objClaveBusquedaBAL As New eBook.BusinessLayer.InternalBooks.CLS_ClaveBusquedaBAL
            oCuentasBalList.Add(objClaveBusquedaBAL.GetBookStructure(m_AssemblyName))

            'CLS_CuentaContableBAL
            Dim objCuentaContable As New eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
            oCuentasBalList.Add(objCuentaContable.GetBookStructure(m_AssemblyName))

            'RELACION CUENTA CONTABLE CON SU DEPARTAMENTO
            Dim objCuentasCntblsBAL As New eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
            ' Account, account-department relation and flow-account structures each come from a
            ' separate account business object. The relation call passes an empty string and names
            ' eCuentaContable and eDepartamentoContable as its two tables.
            oCuentasBalList.Add(objCuentasCntblsBAL.GetRelacionCuentaDeptoBookStructure(m_AssemblyName, "", "eCuentaContable", "eDepartamentoContable"))

            'CUENTA FLUJO
            Dim objCuetaFlujo As New eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
            oCuentasBalList.Add(objCuetaFlujo.GetCuentaFlujoBookStructure(m_AssemblyName))

            'CLS_MesesBAL
            Dim objMesesBAL As New eBook.BusinessLayer.InternalBooks.CLS_MesesBAL
            oCuentasBalList.Add(objMesesBAL.GetBookStructure(m_AssemblyName))

            'CLS_AniosBAL
            Dim objAniosBAL As New eBook.BusinessLayer.InternalBooks.CLS_AniosBAL
            oCuentasBalList.Add(objAniosBAL.GetBookStructure(m_AssemblyName))

            'CLS_TiposDeCuentaBAL
            Dim objTiposCuentaBAL As New eBook.BusinessLayer.InternalBooks.CLS_TiposDeCuentaBAL
            oCuentasBalList.Add(objTiposCuentaBAL.GetBookStructure(m_AssemblyName))

            'CLS_PolizaBAL
            Dim objPolizaBAL As New eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza")
            ' Built with the same ePoliza argument as the policy objects in
            ' ExecuteAssemblyBookStructure and VerifyCxPMenu.
            oCuentasBalList.Add(objPolizaBAL.GetBookStructure(m_AssemblyName))

            'Saldos
            Dim objSaldoBAL As New eBook.BusinessLayer.DefaultBooks.CLS_SaldoBAL
            oCuentasBalList.Add(objSaldoBAL.GetBookStructure(m_AssemblyName))

            'Dias de Credito
            Dim objDiasCreditoBAL As New CLS_DiasCreditoBAL
            oCuentasBalList.Add(objDiasCreditoBAL.GetBookStructure(m_AssemblyName))

            'Cuentas Proveedores / Integrador
            Dim eSupplierBAL As New eBook.BusinessLayer.DefaultBooks.CLS_SupplierBAL
            ' Integrator structure for suppliers; a new supplier object then supplies the
            ' supplier-users structure.
            oCuentasBalList.Add(eSupplierBAL.GetBookStructure(m_AssemblyName))

            'Cuentas Proveedores / Usuarios
            eSupplierBAL = New eBook.BusinessLayer.DefaultBooks.CLS_SupplierBAL
            oCuentasBalList.Add(eSupplierBAL.GetBookStructureSupplierUsers(m_AssemblyName))

            'Configuracion de Importacion de Pólizas
            Dim objConfigImportaPolizaBAL As New CLS_ConfigImportaPolizaBAL
            ' Import configuration and import log for policies are added as two separate
            ' structures.
            oCuentasBalList.Add(objConfigImportaPolizaBAL.GetBookStructure(m_AssemblyName))

            'Importa Pólizas Bitácora
            Dim objEntImportacionPolizas As New CLS_ImportaPolizaBAL()
            oCuentasBalList.Add(objEntImportacionPolizas.GetBookStructure(m_AssemblyName))

            'Generacion de Documentos por Pagar / INFO
            Dim objGenDoctosPagoBal As New CLS_GenDoctosPagoBAL
            oCuentasBalList.Add(objGenDoctosPagoBal.GetBookStructure(m_AssemblyName))

            'Selección de Documentos.... sin BOOK

            'Reporte de Documentos para Pago... sin BOOK

            'Generacion Previa de Documentos/ Chequeras.....
            Dim objChequerasBal As New CLS_ChequerasBAL
            oCuentasBalList.Add(objChequerasBal.GetBookStructure(m_AssemblyName))

            Dim objConfigChequeraProvBal As New CLS_ConfigChequeraProvBAL
            oCuentasBalList.Add(objConfigChequeraProvBal.GetBookStructure(m_AssemblyName))
            ' Added without a local variable. The menu's 'Config. Chequera/Proveedores' option
            ' resolves its book through GetId with the name cxpTab97.
            oCuentasBalList.Add(New CLS_Tab97BAL().GetBookStructure(m_AssemblyName))

            'Impresion de Cheques...-->> sin BOOK!!

            'Impresion /Contabilización de Documentos
            Dim objCxpDB00pt18BAL As New CLS_DB00pt18BAL
            ' Three structures for document printing and posting follow, then the bank structure.
            oCuentasBalList.Add(objCxpDB00pt18BAL.GetBookStructure(m_AssemblyName))

            Dim objCxpDB00po14BAL As New CLS_DB00po14BAL
            oCuentasBalList.Add(objCxpDB00po14BAL.GetBookStructure(m_AssemblyName))

            Dim objDB00pt18_detBAL As New CLS_cxpDB00pt18_detBAL
            oCuentasBalList.Add(objDB00pt18_detBAL.GetBookStructure(m_AssemblyName))

            Dim objBankBal As New eBook.BusinessLayer.DefaultBooks.CLS_BankBAL
            oCuentasBalList.Add(objBankBal.GetBookStructure(m_AssemblyName))

            'Documentos en Tránsito... sin book


            'Impresion de Cheques...-->> sin BOOK!!

            'Recepcion de Documentos Docto / OC de Internet
            Dim objRecepcionDocto As New CLS_RecepcionDoctoBAL
            ' Document-reception structure; its subset and helps are created during install.
            oCuentasBalList.Add(objRecepcionDocto.GetBookStructure(m_AssemblyName))

            Dim objPrivemexMT101BAL As New CLS_PrivemexMT101BAL
            oCuentasBalList.Add(objPrivemexMT101BAL.GetBookStructure(m_AssemblyName))

            Dim objTipoTransferenciaBAL As New CLS_TipoTransferenciaBAL

            ' Transfer-type structure; its defaults and subset are seeded during install.
            oCuentasBalList.Add(objTipoTransferenciaBAL.GetBookStructure(m_AssemblyName))

            Dim objEmpresasConsolida As New eBook.BusinessLayer.InternalBooks.CLS_EmpresasConsolidaBAL

            oCuentasBalList.Add(objEmpresasConsolida.GetBookStructure(m_AssemblyName))
            Dim DepartamentosVirtual As New eBook.BusinessLayer.InternalBooks.CLS_DepartamentosVirtualBAL

            oCuentasBalList.Add(DepartamentosVirtual.GetBookStructure(m_AssemblyName))

            ' Reached only when every structure call succeeded.
            Return oCuentasBalList

        Catch ex As Exception
            ' Same wrapping as the install routine: printed, then rethrown with this method's name
            ' as prefix.
            Dim strError As String = String.Format("CLS_ChkCxP_BAL.GetDefaultBookStruct: {0}", _
                                                   ex.Message)
            Console.WriteLine(strError)
            Throw New Exception(strError)
        End Try
    End Function

#Region "Validacion de Menu"
    ''' <summary>
    ''' Builds the whole module menu tree once. FindBy looks for a root item (ParentId 0) with this
    ''' ProgramCode, and if one is found nothing is changed, so edits to captions or options below
    ''' reach only installations without a menu yet. Prerequisite lookups all run before the first
    ''' CreateMenuItem, so a missing configuration stops the build before any item is written.
    ''' Captions used by VerifyCxPRibbon must stay exactly as written here.
    ''' </summary>
    Public Sub VerifyCxPMenu()
        Try
            ' Used only to turn subset names into configuration ids for SUBSET options. If a
            ' lookup returns Nothing, reading .Id throws and the catch rewraps the error.
            Dim objSubSet As New eBook.BusinessLayer.InternalBooks.CLS_SubSet()
            Dim miMenuInfo As New CoreFoundation.Estuder.EntityObjects.CLS_MenuInfo()
            miMenuInfo.ProgramCode = m_AssemblyName
            miMenuInfo.ParentId = 0
            Dim miMenuBAL As New CoreFoundation.Estuder.BusinessLayer.CLS_MENU()
            Dim Lista As List(Of CoreFoundation.Estuder.EntityObjects.CLS_MenuInfo)
            Lista = miMenuBAL.FindBy(miMenuInfo)
            ' Nothing and an empty list both count as no menu yet.
            If Lista Is Nothing OrElse Lista.Count = 0 Then
                'Objetos requeridos para crear el menu
                Dim miBookBAL As New eBook.BusinessLayer.CLS_ReportBAL()
                ' Receives ApplicationPath before the account and flow-account tree configurations
                ' are fetched from it.
                Dim objCuentasCntblsBAL As New eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL() With {.ApplicationPath = ApplicationPath}
                Dim objTreeInfoCtaCtnbl As CLS_BookTreeStructCfgInfo = _
                    objCuentasCntblsBAL.GetOrCreateCuentaContableTreeConfig()
                ' The tree lookups are get-or-create, yet a Nothing result or a non-positive Id
                ' still stops the build, each with its own message.
                If objTreeInfoCtaCtnbl Is Nothing OrElse objTreeInfoCtaCtnbl.Id <= 0 Then
                    Throw New Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas.")
                End If
                Dim objTreeInfoCtaFlujo As CLS_BookTreeStructCfgInfo = _
                    objCuentasCntblsBAL.GetOrCreateCuentaFlujoTreeConfig()
                If objTreeInfoCtaFlujo Is Nothing OrElse objTreeInfoCtaFlujo.Id <= 0 Then
                    Throw New Exception("No fue posible encontrar el árbol jerarquico para el control de cuentas de Flujo.")
                End If
                Dim objDeptosContblsBAL As New eBook.BusinessLayer.DefaultBooks.CLS_DepartamentoBAL
                Dim objTreeInfoDptoCtnbl As CLS_BookTreeStructCfgInfo = _
                    objDeptosContblsBAL.GetOrCreateDeptoContableTreeConfig()
                If objTreeInfoDptoCtnbl Is Nothing OrElse objTreeInfoDptoCtnbl.Id <= 0 Then
                    Throw New Exception("No fue posible encontrar el árbol jerarquico para el control de deptos.")
                End If
                Dim objPolizaBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza")
                ' Get-only lookup of the configuration that ExecuteAssemblyBookStructure creates
                ' under ClavePolizaCxP. Without it the capture option would have no target, so the
                ' build stops here.
                Dim objConfigCapturaPolizaCxP As CLS_PolicyConfigInfo = objPolizaBAL.GetCapturaPolizaCxC_CxP(ClavePolizaCxP)
                If objConfigCapturaPolizaCxP Is Nothing Then
                    Throw New Exception("No fue posible encontrar la configuración de la captura de póliza para CxP.")
                End If

                Dim eSupplierObjBAL As New eBook.BusinessLayer.DefaultBooks.CLS_SupplierBAL
                Dim myeSupplierInfo As CLS_IntegradorConfigInfo

                ' Its Id becomes the target of the 'Catálogo de Proveedores' option.
                myeSupplierInfo = eSupplierObjBAL.GetOrCreateDefaultIntegrador()
                If myeSupplierInfo Is Nothing Then
                    Throw New Exception("No fue posible encontrar la configuración del Integrador para book de eSupplier")
                End If
                'Creacion del menu
                Dim Parent As Integer = miMenuBAL.CreateMenuItem(0, m_AssemblyName, "", m_AssemblyName)
                ' Resolves BOOK option ids by book name.
                Dim myBookBal As New eBook.BusinessLayer.CLS_Book()

                'Creando Configuración del Sistema
                Dim idOption As Integer = miMenuBAL.CreateMenuItem(Parent, "Configuración", "", m_AssemblyName)
                miMenuBAL.CreateMenuItem(idOption, "Inicializa Sistema", "", m_AssemblyName)

                Dim idOptionCfgBasic As Integer = miMenuBAL.CreateMenuItem(idOption, "Configuración Básica", "", m_AssemblyName)
                ' Arguments in order: parent, caption, empty text, option type, then the target,
                ' which is an id or, for EXE, an executable followed by its argument string. Then
                ' come icon bytes or Nothing, empty text, the program code and empty text. This
                ' caption is also one the ribbon looks up.
                miMenuBAL.CreateMenuOption(idOptionCfgBasic,
                                               "Catálogo de Proveedores", "", "INTEGRADOR", myeSupplierInfo.Id,
                                           LORVAVEX.Procnasa.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Group, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                ' 'Catálogo de Cuentas' is matched by the ribbon under this exact caption.
                miMenuBAL.CreateMenuOption(idOptionCfgBasic,
                                               "Catálogo de Cuentas", "", "ARBOL", objTreeInfoCtaCtnbl.Id,
                                           LORVAVEX.Procnasa.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_Search, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
                ' Flow-account tree option, created without an icon.
                miMenuBAL.CreateMenuOption(idOptionCfgBasic,
                                       "Catálogo de Cuentas Flujo", "", "ARBOL", objTreeInfoCtaFlujo.Id, Nothing, "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(idOptionCfgBasic,
                                            "Días de Credito", "", "SUBSET", objSubSet.GetSubSetConfiguration("SubSet-CXP_DiasCredito").Id, Nothing, "", m_AssemblyName, "")

                ' Advanced configuration group. Its options mix BOOK, ARBOL, EXE and SUBSET
                ' targets.
                Dim idOptionCfgAdvanced As Integer = miMenuBAL.CreateMenuItem(idOption, "Configuración Avanzada", "", m_AssemblyName)
                'Book CLS_TipoMovimientosBAL
                miMenuBAL.CreateMenuOption(idOptionCfgAdvanced,
                                           "Tipos de Movimientos", "", "BOOK",
                                           myBookBal.GetId("eTipoMovimiento"), Nothing, "", m_AssemblyName, "")

                ' Department tree option; its id was checked above along with the other trees.
                miMenuBAL.CreateMenuOption(idOptionCfgAdvanced,
                                               "Departamentos Contables", "", "ARBOL", objTreeInfoDptoCtnbl.Id,
                                           LORVAVEX.Procnasa.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_New, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
                'Relación Cuenta-Deptos..
                miMenuBAL.CreateMenuOption(idOptionCfgAdvanced,
                                           "Relación Cuenta-Deptos.", "", "EXE", "eBook.exe", "&USR &PASS XEBD240010 CXP", Nothing, "", m_AssemblyName, "")
                'Claves de Busqueda
                miMenuBAL.CreateMenuOption(idOptionCfgAdvanced,
                                           "Claves de Busqueda", "", "BOOK",
                                           myBookBal.GetId("eClaveBusqueda"), Nothing, "", m_AssemblyName, "")

                'Configuración General
                miMenuBAL.CreateMenuOption(idOptionCfgAdvanced,
                                           "Configuración General", "", "EXE",
                                           String.Format("{0}", mDefaultCxCExe), "&USR &PASS CG", Nothing, "", m_AssemblyName, "")
                'Configuración Importar de Documentos
                miMenuBAL.CreateMenuOption(idOptionCfgAdvanced,
                                           "Config. Importar de Documentos", "", "EXE",
                                           String.Format("{0}", mDefaultCxCExe), "&USR &PASS CXP#2", Nothing, "", m_AssemblyName, "")

                ' Subset configurations are matched by the exact names written in these calls.
                miMenuBAL.CreateMenuOption(idOptionCfgAdvanced,
                                            "Config. Chequeras", "", "SUBSET", objSubSet.GetSubSetConfiguration("SubSet-CxP_ConfigChequera").Id, Nothing, "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(idOptionCfgAdvanced,
                                           "Config. Chequera/Proveedores", "", "BOOK",
                                            myBookBal.GetId("cxpTab97"), Nothing, "", m_AssemblyName, "")

                ' Transfer-type subset option; the matching subset is created in
                ' InsertaSubSetDefault during install.
                miMenuBAL.CreateMenuOption(idOptionCfgAdvanced,
                                           "Tipos de Transferencia", "", "SUBSET", objSubSet.GetSubSetConfiguration("SubSet-cxp_TipoTransferencia").Id, Nothing, "", m_AssemblyName, "")

                ' Virtual-department book option. It is the only advanced option here that passes
                ' an icon through line continuations.
                miMenuBAL.CreateMenuOption(idOptionCfgAdvanced,
                                           "Departamentos Virtuales", "", "BOOK",
                                           myBookBal.GetId("DepartamentosVirtual"), _
                                           LORVAVEX.Procnasa.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_New, System.Drawing.Imaging.ImageFormat.Png), _
                                           "", m_AssemblyName, "")

                ' Operation branch, with daily and monthly groups beneath it.
                Dim imgDiariaOp As Integer = miMenuBAL.CreateMenuItem(Parent, "Operación", "", m_AssemblyName)
                Dim imgDiariaIn As Integer = miMenuBAL.CreateMenuItem(imgDiariaOp, "Diaria", "", m_AssemblyName)

                ' 'Importar Documentos a Pólizas' is a ribbon caption, so renaming it drops that
                ' ribbon entry.
                miMenuBAL.CreateMenuOption(imgDiariaIn,
                                               "Importar Documentos a Pólizas", "", "EXE",
                                           String.Format("{0}", mDefaultCxCExe), "&USR &PASS CXP#3",
                                           LORVAVEX.Procnasa.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Cabinet_2_Check, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                ' Target is the capture configuration fetched above; 'Captura de Pólizas' is also
                ' a ribbon caption.
                miMenuBAL.CreateMenuOption(imgDiariaIn,
                                               "Captura de Pólizas", "", "CAPTURA", objConfigCapturaPolizaCxP.Id,
                                           LORVAVEX.Procnasa.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Window_Dialog, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                ' Supplier group inside the daily group. Its four EXE options share the executable
                ' and differ only in argument string.
                Dim imgProveedores As Integer = miMenuBAL.CreateMenuItem(imgDiariaIn, "Proveedores", "", m_AssemblyName)

                miMenuBAL.CreateMenuOption(imgProveedores,
                                "Generación de Documentos por Pagar", "", "EXE",
                           String.Format("{0}", mDefaultCxCExe), "&USR &PASS 1251", Nothing, "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(imgProveedores,
                                "Selección de Documentos para Pago", "", "EXE",
                           String.Format("{0}", mDefaultCxCExe), "&USR &PASS 1252", Nothing, "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(imgProveedores,
                                "Reporte de Documentos para Pago", "", "EXE",
                           String.Format("{0}", mDefaultCxCExe), "&USR &PASS 1253", Nothing, "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(imgProveedores,
                                "Generación Previa de Documentos", "", "EXE",
                           String.Format("{0}", mDefaultCxCExe), "&USR &PASS 1254", Nothing, "", m_AssemblyName, "")

                ' Remaining daily options hang directly off the daily group, not the supplier
                ' group.
                miMenuBAL.CreateMenuOption(imgDiariaIn,
                                               "Emisión de Documentos", "", "EXE",
                                           String.Format("{0}", mDefaultCxCExe), "&USR &PASS CXP#4", Nothing, "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(imgDiariaIn,
                                               "Impresión/Contabiliza Documentos", "", "EXE",
                                           String.Format("{0}", mDefaultCxCExe), "&USR &PASS CXP#5", Nothing, "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(imgDiariaIn,
                                               "Documentos en Tránsito", "", "EXE",
                                           String.Format("{0}", mDefaultCxCExe), "&USR &PASS CXP#6", Nothing, "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(imgDiariaIn,
                                               "Consulta Consecutivo Documentos", "", "EXE",
                                           String.Format("{0}", mDefaultCxCExe), "&USR &PASS CXP#7", Nothing, "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(imgDiariaIn,
                                               "Cancelación Cheques", "", "EXE",
                                           String.Format("{0}", mDefaultCxCExe), "&USR &PASS CXP#8", Nothing, "", m_AssemblyName, "")

                ' 'Manager Proveedores' is looked up by the ribbon under this exact caption.
                miMenuBAL.CreateMenuOption(imgDiariaIn,
                                               "Manager Proveedores", "", "EXE",
                                           String.Format("{0}", mDefaultCxCExe), "&USR &PASS CXP_MNGR",
                                           LORVAVEX.Procnasa.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Group_Idea, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")
                'RecepcionDocto
                miMenuBAL.CreateMenuOption(imgDiariaIn,
                                            "Recepción de Ordenes de Compra", "", "SUBSET", objSubSet.GetSubSetConfiguration("SubSet-CXP_RecepcionDocto").Id, Nothing, "", m_AssemblyName, "")

                ' The monthly group hangs off the operation branch, beside the daily group.
                Dim imgMensualOp As Integer = miMenuBAL.CreateMenuItem(imgDiariaOp, "Mensual", "", m_AssemblyName)

                miMenuBAL.CreateMenuOption(imgMensualOp,
                                               "Apertura De Mes", "", "EXE",
                                           String.Format("{0}", mDefaultCxCExe), "&USR &PASS CIERRES APERTURA", Nothing, "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(imgMensualOp,
                                               "Cierre Mensual", "", "EXE",
                                           String.Format("{0}", mDefaultCxCExe), "&USR &PASS CIERRES CIERRE", Nothing, "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(imgMensualOp,
                                               "Recalculo De Saldos", "", "EXE",
                                           String.Format("{0}", mDefaultCxCExe), "&USR &PASS CIERRES RECALCULO", Nothing, "", m_AssemblyName, "")

                ' Nested under the monthly group; it holds two REPORTE options and one EXE option.
                Dim imgDIOT As Integer = miMenuBAL.CreateMenuItem(imgMensualOp, "DIOT", "", m_AssemblyName)

                ' REPORTE options take their id from miBookBAL.GetId with the report's name.
                miMenuBAL.CreateMenuOption(imgDIOT,
                                   "Reporte DIOT", "", "REPORTE",
                               miBookBAL.GetId("cxpRerporteDIOT"), Nothing, "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(imgDIOT,
                                               "Marcar Pagos Reportados DIOT", "", "EXE",
                                           String.Format("{0}", mDefaultCxCExe), "&USR &PASS DIOT", Nothing, "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(imgDIOT,
                                   "Reporte DIOT Historial", "", "REPORTE",
                               miBookBAL.GetId("cxpXXXX"), Nothing, "", m_AssemblyName, "")

                ' Reports branch, with operational, management and client-specific groups.
                Dim imgReportes As Integer = miMenuBAL.CreateMenuItem(Parent, "Reportes", "", m_AssemblyName)
                Dim imgOperativos As Integer = miMenuBAL.CreateMenuItem(imgReportes, "Operativos", "", m_AssemblyName)


                ' The three aging captions end with a period, and the ribbon matches them
                ' including that period. Each caption points at the report name passed to GetId,
                ' not at a name derived from the caption.
                miMenuBAL.CreateMenuOption(imgOperativos,
                                   "Antiguedad de Saldos Resumido.", "", "REPORTE",
                               miBookBAL.GetId("cxpAntiguedadDeSaldosResumido"),
                           LORVAVEX.Procnasa.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Clipboard, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(imgOperativos,
                                   "Antiguedad de Saldos Detallado.", "", "REPORTE",
                               miBookBAL.GetId("cxpAntiguedadDeSaldosDetalladoSinFactCeros"),
                           LORVAVEX.Procnasa.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Clipboard_Search, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(imgOperativos,
                                   "Antiguedad de Saldos Historial.", "", "REPORTE",
                               miBookBAL.GetId("cxpAntiguedadDeSaldosDetallado"),
                           LORVAVEX.Procnasa.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Clipboard_History, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")


                ' Statements group inside the operational reports.
                Dim imgEstdsCta As Integer = miMenuBAL.CreateMenuItem(imgOperativos, "Estados de Cuenta", "", m_AssemblyName)


                miMenuBAL.CreateMenuOption(imgEstdsCta,
                                   "Estado de Cuenta Detallado", "", "REPORTE",
                               miBookBAL.GetId("cxpEstadoDeCuentaDetalladoSinFactCeros"), Nothing, "", m_AssemblyName, "")


                miMenuBAL.CreateMenuOption(imgEstdsCta,
                                   "Estado de Cuenta Historial", "", "REPORTE",
                               miBookBAL.GetId("cxpEstadoDeCuentaDetallado"), Nothing, "", m_AssemblyName, "")

                ' Trial-balance and ledger options point at reports whose names begin with cxc.
                Dim imgBalanza As Integer = miMenuBAL.CreateMenuItem(imgOperativos, "Balanza y Auxiliares", "", m_AssemblyName)
                miMenuBAL.CreateMenuOption(imgBalanza,
                                   "Balanza de Comprobación", "", "REPORTE",
                               miBookBAL.GetId("cxcBalanzaDeComprobacion"),
                           LORVAVEX.Procnasa.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Sharing, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(imgBalanza,
                                   "Auxiliar Mensual", "", "REPORTE",
                               miBookBAL.GetId("cxcAuxiliarDeCuentas"),
                           LORVAVEX.Procnasa.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_Search, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(imgBalanza,
                                   "Auxiliar Anual", "", "REPORTE",
                               miBookBAL.GetId("cxcAuxiliarDeCuentasAnual"),
                           LORVAVEX.Procnasa.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Report_Information, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                ' Policy reports group; it also holds one EXE export option.
                Dim imgPolizas As Integer = miMenuBAL.CreateMenuItem(imgOperativos, "Pólizas", "", m_AssemblyName)
                miMenuBAL.CreateMenuOption(imgPolizas,
                                   "Pólizas x Fecha", "", "REPORTE",
                               miBookBAL.GetId("cxcPolizasxFecha"),
                           LORVAVEX.Procnasa.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Data_3_List_4, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(imgPolizas, _
                                   "Pólizas x Fecha Resumida", "", "REPORTE", _
                               miBookBAL.GetId("cxcPolizasXFechaResumen"), _
                           LORVAVEX.Procnasa.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Data_3_Table_2, System.Drawing.Imaging.ImageFormat.Png), _
                               "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(imgPolizas,
                                               "Exportar Póliza Contpaq", "", "EXE",
                                           String.Format("{0}", mDefaultCxCExe), "&USR &PASS POLIZACONTPAQ", Nothing, "", m_AssemblyName, "")

                ' The management and client-specific groups are created empty; this method adds no
                ' options to them.
                Dim imgGerencia As Integer = miMenuBAL.CreateMenuItem(imgReportes, "Gerenciales", "", m_AssemblyName)

                Dim imgExclusivo As Integer = miMenuBAL.CreateMenuItem(imgReportes, "Exclusivos del Cliente", "", m_AssemblyName)

                ' Processes branch; 'Asigna Cuenta a Proveedores' is also a ribbon caption.
                Dim imgProcesos As Integer = miMenuBAL.CreateMenuItem(Parent, "Procesos", "", m_AssemblyName)

                miMenuBAL.CreateMenuOption(imgProcesos,
                                           "Asigna Cuenta a Proveedores", "", "EXE",
                                        String.Format("{0}", mDefaultCxCExe), "&USR &PASS PROC#2",
                                           LORVAVEX.Procnasa.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.File_Documents_Check, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(imgProcesos,
                                           "Niveles en Catálogo de Cuentas", "", "EXE",
                                        String.Format("{0}", mDefaultCxCExe), "&USR &PASS FILLLEVEL", Nothing, "", m_AssemblyName, "")

                miMenuBAL.CreateMenuOption(imgProcesos,
                                           "Verificación de Tablas", "", "EXE",
                                        String.Format("{0}", mDefaultCxCExe), "&USR &PASS CHK_CXP", Nothing, "", m_AssemblyName, "")

                ' Last root child, created without options.
                miMenuBAL.CreateMenuItem(Parent, "Manuales y Videos", "", m_AssemblyName)
            End If
        Catch ex As Exception
            ' Items created before a failure stay in place, since nothing here removes them. The
            ' error is printed and rethrown with a method-name prefix.
            Dim strError As String = String.Format("CLS_ChkCxCBAL.VerifyCxCMenu: {0}", _
                                                   ex.Message)
            Console.WriteLine(strError)
            Throw New Exception(strError)
        End Try
    End Sub
#End Region
#Region "Validacion de Ribbon"
    ''' <summary>
    ''' Builds the ribbon once. It creates a root (ItemType 0), then three groups (ItemType 1) named
    ''' after the module, 'Configuración' and 'Reportes'. Under each group go option entries
    ''' (ItemType 2) that point at menu option ids. Every entry gets Order 0 and ProgramCode
    ''' m_AssemblyName.
    ''' </summary>
    Public Sub VerifyCxPRibbon()
        Dim RibbonBal As New CoreFoundation.Estuder.BusinessLayer.CLS_RibbonConfiguration
        'Validar la Existencia de al menos un registro
        Dim RibbonSimple As DataTable = RibbonBal.GetSimpleTable
        ' ParentId holds the root id for all three groups. ItemId is reassigned to each group in
        ' turn before that group's children are inserted.
        Dim ParentId, ItemId As Integer
        Try
            ' Any row whose Description or ProgramCode equals CxP counts as an existing ribbon,
            ' and then nothing at all is inserted.
            If RibbonSimple.Select("Description = 'CxP' or ProgramCode = 'CxP'").Length <= 0 Then
                Dim ribbonInfo As CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo
                ribbonInfo = New CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo
                ribbonInfo.Descripcion = m_AssemblyName
                ribbonInfo.ParentId = 0
                ribbonInfo.Order = 0
                ribbonInfo.ItemType = 0
                ribbonInfo.ProgramCode = m_AssemblyName
                ' InsertParent returns the new id, which becomes the parent of all three groups.
                ParentId = RibbonBal.InsertParent(ribbonInfo)

                ribbonInfo = New CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo
                ribbonInfo.Descripcion = m_AssemblyName
                ribbonInfo.ParentId = ParentId
                ribbonInfo.Order = 0
                ribbonInfo.ItemType = 1
                ribbonInfo.ProgramCode = m_AssemblyName
                ' First group, carrying the module name.
                ItemId = RibbonBal.InsertParent(ribbonInfo)

                Dim OptionsList As New List(Of String)
                OptionsList.Add("Importar Documentos a Pólizas")
                OptionsList.Add("Manager Proveedores")
                OptionsList.Add("Captura de Pólizas")
                ' One snapshot of menu options serves all three lists, so the menu has to be built
                ' before this runs.
                Dim ojgOptions As DataTable = RibbonBal.GetOptionMenu
                For Each item As String In OptionsList
                    ribbonInfo = New CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo
                    ' Each ribbon entry is found by its exact menu option text, including trailing
                    ' periods. A name no option matches is skipped, so an older menu lacking it
                    ' still gets the rest of the ribbon. An apostrophe in a name would break the
                    ' filter expression.
                    Dim oRowsFound() As DataRow = ojgOptions.Select(String.Format("Opcion = '{0}'", item))
                    If oRowsFound.Length = 0 Then Continue For
                    Dim oRow As DataRow = oRowsFound(0)
                    ' Column 0 is read as the menu option id and column 1 as its description. The
                    ' ribbon shows that stored description, not the list text.
                    Dim IdMenu = CInt(oRow(0))
                    Dim Descrip = CStr(oRow(1))
                    ribbonInfo.Descripcion = Descrip
                    ribbonInfo.ItemType = 2
                    ribbonInfo.MenuOptionId = IdMenu
                    ribbonInfo.Order = 0
                    ribbonInfo.ParentId = ItemId
                    ribbonInfo.ProgramCode = m_AssemblyName
                    RibbonBal.InsertChild(ribbonInfo)
                Next

                ' Second group; ItemId now points here.
                ribbonInfo = New CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo
                ribbonInfo.Descripcion = "Configuración"
                ribbonInfo.ParentId = ParentId
                ribbonInfo.Order = 0
                ribbonInfo.ItemType = 1
                ribbonInfo.ProgramCode = m_AssemblyName
                ItemId = RibbonBal.InsertParent(ribbonInfo)

                ' These captions have to match the menu options created in VerifyCxPMenu exactly.
                Dim CuentasList As New List(Of String)
                CuentasList.Add("Catálogo de Cuentas")
                CuentasList.Add("Catálogo de Proveedores")
                CuentasList.Add("Asigna Cuenta a Proveedores")
                For Each item As String In CuentasList
                    ribbonInfo = New CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo
                    ' Same lookup and skip rule as the first list.
                    Dim oRowsFound() As DataRow = ojgOptions.Select(String.Format("Opcion = '{0}'", item))
                    If oRowsFound.Length = 0 Then Continue For
                    Dim oRow As DataRow = oRowsFound(0)
                    Dim IdMenu = CInt(oRow(0))
                    Dim Descrip = CStr(oRow(1))
                    ribbonInfo.Descripcion = Descrip
                    ribbonInfo.ItemType = 2
                    ribbonInfo.MenuOptionId = IdMenu
                    ribbonInfo.Order = 0
                    ribbonInfo.ParentId = ItemId
                    ribbonInfo.ProgramCode = m_AssemblyName
                    RibbonBal.InsertChild(ribbonInfo)
                Next

                ' Third group.
                ribbonInfo = New CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo
                ribbonInfo.Descripcion = "Reportes"
                ribbonInfo.ParentId = ParentId
                ribbonInfo.Order = 0
                ribbonInfo.ItemType = 1
                ribbonInfo.ProgramCode = m_AssemblyName
                ItemId = RibbonBal.InsertParent(ribbonInfo)

                Dim ReportesList As New List(Of String)
                ' The trailing periods are part of the menu captions.
                ReportesList.Add("Antiguedad de Saldos Resumido.")
                ReportesList.Add("Antiguedad de Saldos Detallado.")
                ReportesList.Add("Antiguedad de Saldos Historial.")
                For Each item As String In ReportesList
                    ribbonInfo = New CoreFoundation.Estuder.EntityObjects.CLS_RibbonConfigurationInfo
                    Dim oRowsFound() As DataRow = ojgOptions.Select(String.Format("Opcion = '{0}'", item))
                    If oRowsFound.Length = 0 Then Continue For
                    Dim oRow As DataRow = oRowsFound(0)
                    Dim IdMenu = CInt(oRow(0))
                    Dim Descrip = CStr(oRow(1))
                    ribbonInfo.Descripcion = Descrip
                    ribbonInfo.ItemType = 2
                    ribbonInfo.MenuOptionId = IdMenu
                    ribbonInfo.Order = 0
                    ribbonInfo.ParentId = ItemId
                    ribbonInfo.ProgramCode = m_AssemblyName
                    RibbonBal.InsertChild(ribbonInfo)
                Next
            End If

        Catch ex As Exception
            Dim strError As String = String.Format("CLS_ChkCxPBAL.VerifyCxPRibbon: {0}", _
                                                   ex.Message)
            Console.WriteLine(strError)
            Throw New Exception(strError)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Writes default rows for movement types, search keys, departments, months, years, account
    ''' types, banks, credit days and transfer types. It is called first in
    ''' ExecuteAssemblyBookStructure. A failure is wrapped twice: here, and again by the outer
    ''' catch.
    ''' </summary>
    Private Sub InsertaRegistrosDefault()
        'TipoMovimiento
        Try
            Dim objTipoMovimientoBAL As New CLS_TipoMovimientosBAL()
            Call objTipoMovimientoBAL.InsertaRegistrosDefault()
            'ClaveBusquedaBAL
            Dim objClaveBusquedaBAL As New eBook.BusinessLayer.InternalBooks.CLS_ClaveBusquedaBAL()
            Call objClaveBusquedaBAL.InsertaRegistrosDefault()

            'DepartamentoBAL
            Dim objDepartmentBal As New eBook.BusinessLayer.DefaultBooks.CLS_DepartamentoBAL()
            Call objDepartmentBal.InsertaRegistrosDefault()

            ' Months are seeded through CLS__MesesBAL here, while GetDefaultBookStruct takes the
            ' months structure from InternalBooks.CLS_MesesBAL.
            Dim objMesesBAL As New CLS__MesesBAL()
            Call objMesesBAL.InsertaRegistrosDefault()

            'AniosBAL
            Dim objAniosBAL As New eBook.BusinessLayer.InternalBooks.CLS_AniosBAL()
            Call objAniosBAL.InsertaRegistrosDefault()

            'TiposDeCuentaBAL
            Dim objTiposCuenta As New eBook.BusinessLayer.InternalBooks.CLS_TiposDeCuentaBAL()
            Call objTiposCuenta.InsertaRegistrosDefault()

            Dim objBancos As New eBook.BusinessLayer.DefaultBooks.CLS_BankBAL
            Call objBancos.InsertaRegistrosDefault()

            ' Credit-day and transfer-type defaults are inserted before
            ' ExecuteAssemblyBookStructure creates their default subsets.
            Dim objDiasCreditoBAL As New CLS_DiasCreditoBAL()
            Call objDiasCreditoBAL.InsertaRegistrosDefault()

            Dim objTipoTransferenciaBAL As New CLS_TipoTransferenciaBAL()
            Call objTipoTransferenciaBAL.InsertaRegistrosDefault()

        Catch ex As Exception
            ' Example: a failure here reaches the caller as
            ' 'CLS_ChkCxP_BAL.ExecuteAssemblyBookStructure:
            ' CLS_ChkCxP_BAL.InsertaRegistrosDefault: ' followed by the original message, and is
            ' printed once at each level.
            Dim strError As String = String.Format("CLS_ChkCxP_BAL.InsertaRegistrosDefault: {0}", ex.Message)
            Console.WriteLine(strError)
            Throw New Exception(strError)
        End Try
    End Sub

End Class
End Namespace
