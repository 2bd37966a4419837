' Consolidates accounting data from several source projects into one target project.
' VerifySelectProject points the shared [GLOBAL].CONFIG at the target. VerificationProject only
' returns a connection string for each source and leaves that configuration alone, so sources can
' be read while the target stays selected. When rows were read, each public Get routine copies
' selected columns into new rows from the target table's structure, numbers them through SetTable
' and bulk-inserts them with CLS_ConsolidaNASADAL. Any exception, including one from a source
' lookup, ends the routine with one ERROR callback instead of reaching the caller.
Imports LORVAVEX.MINETRA.CoreFoundation.MinetraLicenseService
Imports LORVAVEX.MINETRA.CoreFoundation.Chk_Net.BusinessLayer
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports System.Text
Imports System.Threading
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Namespace BusinessLayer
    ''' <summary>
    ''' Copies journal entries, yearly balances, accounts and departments from each listed source
    ''' company into the target project, renumbering rows before bulk loading. Each public Get
    ''' routine resolves the target with VerifySelectProject, merges every source and only then
    ''' calls its Delete routine. It then builds rows on the target's table structure
    ''' and reports BEGIN, PROGRESS, FINISHED or ERROR through the callback.
    ''' </summary>
    Public Class CLS_ConsolidaLorvavexBAL

        ''' <summary>
        ''' Overwrites NUM_DOC on every row with consecutive numbers, starting at the value GetFol
        ''' returns for this table name and row count. Example: three rows and a GetFol result of
        ''' 500 give 500, 501 and 502. The rows are changed in place and the same DataTable is
        ''' returned. For an empty table GetFol is still called, with a count of 0, and nothing is
        ''' changed.
        ''' </summary>
        Public Function SetTable(ByVal dt As DataTable, ByVal TableName As String) As DataTable
            Dim objDal As New CLS_ConsolidaNASADAL
            Dim fol As Integer
            fol = objDal.GetFol(TableName, dt.Rows.Count)
            ' Rows are numbered in the table's current order, which for the Get routines is the
            ' order in which they were added.
            For Each r As DataRow In dt.Rows
                r("NUM_DOC") = fol
                fol += 1
            Next
            Return dt
        End Function
        ''' <summary>
        ''' Resolves the target project and rewrites the shared [GLOBAL].CONFIG with its databases,
        ''' credentials and connection strings, so any later step that reads that configuration
        ''' works against this project. It throws when the project is found neither locally nor
        ''' through the licensing service, or when its system database does not answer.
        ''' </summary>
        Public Sub VerifySelectProject(ByVal ProjectId As String)
            Dim objProjectBAL As New CLS_Project()
            ' The local project list is tried first, and the licensing web service is contacted
            ' only when it has no entry for this id. CInt throws on a non-numeric ProjectId.
            Dim xEmpresa As CoreFoundation.CHK_NET.EntityObjects.CLS_ProjectInfo = objProjectBAL.GetProjectFromSys(CInt(ProjectId))

            If xEmpresa Is Nothing Then

                Using objlicensing As New Service

                    ' The service credentials travel in a SOAP header. Each stored value is
                    ' decrypted with AES256_Decrypt and then passed through Encrypt before being
                    ' assigned.
                    objlicensing.AuthSoapHdValue = New AuthSoapHd()

                    objlicensing.AuthSoapHdValue.UserName = PROCNASA.BusinessLayer.CLS_Encryption.Encrypt(PROCNASA.BusinessLayer.CLS_Encryption.AES256_Decrypt("<LICENSE_SERVICE_USER_ENCRYPTED>"))
                    objlicensing.AuthSoapHdValue.Password = PROCNASA.BusinessLayer.CLS_Encryption.Encrypt(PROCNASA.BusinessLayer.CLS_Encryption.AES256_Decrypt("<LICENSE_SERVICE_PASSWORD_ENCRYPTED>"))

                    Dim ProjectInfo As CLS_ProjectInfo = objlicensing.GetProject(CInt(ProjectId))

                    ' A project that the service also cannot find ends the call with an exception
                    ' naming the id.
                    If ProjectInfo Is Nothing Then
                        Throw New Exception(String.Format("No fue posible encontrar al proyecto [{0}] especificado en el Projects.sys", ProjectId))
                    Else
                        ' From the service result, only the database names, credentials,
                        ' configuration name, id and license object id are copied into the local
                        ' entity type; the rest of the entity is not set here.
                        xEmpresa = New CoreFoundation.CHK_NET.EntityObjects.CLS_ProjectInfo
                        With xEmpresa
                            .EstuderDatabase = ProjectInfo.EstuderDatabsase
                            .PasswordDatabase = ProjectInfo.PasswordDatabase
                            .EbookDatabase = ProjectInfo.EbookDatabase
                            .PasswordPassword = ProjectInfo.PasswordPassword
                            .ConfigurationName = ProjectInfo.ConfigurationName
                            .PasswordServer = ProjectInfo.PasswordServer
                            .PasswordUser = ProjectInfo.PasswordUser
                            .Id = ProjectInfo.Id
                            .LicenseObjectId = ProjectInfo.LicenseObjectId
                        End With

                    End If

                End Using

            End If

            ' GetConnectionStringsObject supplies the configuration object, and its fields are
            ' then overwritten from the project entity below. Because [GLOBAL].CONFIG is shared,
            ' calling this again for another project replaces the previous target.
            [GLOBAL].CONFIG = objProjectBAL.GetConnectionStringsObject(xEmpresa)

            With [GLOBAL].CONFIG

                .DbEstuder = xEmpresa.EstuderDatabase
                .DbPass = xEmpresa.PasswordDatabase
                .DbSystem = xEmpresa.EbookDatabase
                .Password = xEmpresa.PasswordPassword
                .ProjectName = xEmpresa.ConfigurationName
                .Server = xEmpresa.PasswordServer
                .Username = xEmpresa.PasswordUser
                .LicenseCode = xEmpresa.IdSerial.ToString()
                .ProjectCode = xEmpresa.Id.ToString()
                .LicenseObjectId = xEmpresa.LicenseObjectId
                .LicenseSerial = xEmpresa.LicenseSerial

                ' A non-empty Username selects SQL authentication with server, user and password.
                ' An empty one switches all three strings to integrated security, giving only
                ' catalog and server. The three strings share server and credentials and differ
                ' only in database (DbSystem, DbPass, DbEstuder), each value trimmed.
                If Not String.IsNullOrEmpty(.Username) Then

                    .SystemConnectionString = String.Format("server={0};uid={1};pwd={2};database={3}", .Server.ToString.Trim(), .Username.ToString.Trim(), .Password.ToString().Trim(), .DbSystem.ToString.Trim())

                    .PassConnectionString = String.Format("server={0};uid={1};pwd={2};database={3}", .Server.ToString.Trim(), .Username.ToString.Trim(), .Password.ToString().Trim(), .DbPass.ToString.Trim())

                    .EstuderConnectionString = String.Format("server={0};uid={1};pwd={2};database={3}", .Server.ToString.Trim(), .Username.ToString.Trim(), .Password.ToString().Trim(), .DbEstuder.ToString.Trim())

                Else

                    .SystemConnectionString = String.Format("Persist Security Info=False; Integrated Security=True; Initial Catalog={0}; Server={1}", .DbSystem.ToString.Trim(), .Server.ToString.Trim())

                    .PassConnectionString = String.Format("Persist Security Info=False; Integrated Security=True; Initial Catalog={0}; Server={1}", .DbPass.ToString.Trim(), .Server.ToString.Trim())

                    .EstuderConnectionString = String.Format("Persist Security Info=False; Integrated Security=True; Initial Catalog={0}; Server={1}", .DbEstuder.ToString.Trim(), .Server.ToString.Trim())

                End If

            End With

            ' The CONN_STRING fields are filled crosswise: CONN_STRING_SIST receives the Estuder
            ' string and CONN_STRING_BOOK the system string, so code reading those names gets this
            ' mapping.
            [GLOBAL].CONFIG.CONN_STRING_SIST = [GLOBAL].CONFIG.EstuderConnectionString
            [GLOBAL].CONFIG.CONN_STRING_PASS = [GLOBAL].CONFIG.PassConnectionString
            [GLOBAL].CONFIG.CONN_STRING_BOOK = [GLOBAL].CONFIG.SystemConnectionString

            ' Only the system database connection is tested; the Pass and Estuder strings are not
            ' opened here.
            If Not SqlHelper.VerifyDatabaseConnection([GLOBAL].CONFIG.SystemConnectionString) Then
                Throw New Exception(String.Format("No fue posible contectarse al proyecto especificado: {0}", ProjectId))
            End If

        End Sub
        ''' <summary>
        ''' Builds and tests the eBook connection string of one source project and returns it
        ''' without touching [GLOBAL].CONFIG, so the Get routines can call it once per source after
        ''' the target is selected. Any failure is rethrown as a new exception whose message is
        ''' prefixed with "VerificationProject:" and keeps only the inner message.
        ''' </summary>
        Public Function VerificationProject(ByVal ProjectId As String) As String
            Dim ConnectionString As String
            Try

                ' Same two-step lookup as VerifySelectProject: the local list first, and the
                ' licensing service only when the id is not found there.
                Dim xEmpresa As CoreFoundation.CHK_NET.EntityObjects.CLS_ProjectInfo = New CLS_Project().GetProjectFromSys(CInt(ProjectId))

                If xEmpresa Is Nothing Then

                    Using objlicensing As New Service

                        objlicensing.AuthSoapHdValue = New AuthSoapHd()

                        objlicensing.AuthSoapHdValue.UserName = PROCNASA.BusinessLayer.CLS_Encryption.Encrypt(PROCNASA.BusinessLayer.CLS_Encryption.AES256_Decrypt("<LICENSE_SERVICE_USER_ENCRYPTED>"))
                        objlicensing.AuthSoapHdValue.Password = PROCNASA.BusinessLayer.CLS_Encryption.Encrypt(PROCNASA.BusinessLayer.CLS_Encryption.AES256_Decrypt("<LICENSE_SERVICE_PASSWORD_ENCRYPTED>"))

                        Dim ProjectInfo As CLS_ProjectInfo = objlicensing.GetProject(CInt(ProjectId))

                        If ProjectInfo Is Nothing Then
                            Throw New Exception(String.Format("No fue posible encontrar al proyecto [{0}] especificado en el Projects.sys", ProjectId))
                        Else
                            ' Only the eBook server, user, password and database, plus
                            ' EstuderUser, are taken from the service result, and LicenseSerial is
                            ' set to an empty string.
                            xEmpresa = New CoreFoundation.CHK_NET.EntityObjects.CLS_ProjectInfo
                            With xEmpresa
                                .EbookServer = ProjectInfo.EbookServer
                                .EbookUser = ProjectInfo.EbookUser
                                .EbookPassword = ProjectInfo.EbookPassword
                                .EbookDatabase = ProjectInfo.EbookDatabase
                                .EstuderUser = ProjectInfo.EstuderUser
                                .LicenseSerial = String.Empty
                            End With
                        End If
                    End Using
                End If

                ConnectionString = String.Empty

                ' The choice of SQL login depends on EbookUser, and the credentials put into
                ' the string are EbookUser and EbookPassword.
                If Not String.IsNullOrEmpty(xEmpresa.EbookUser) Then
                    ConnectionString = String.Format("server={0};uid={1};pwd={2};database={3}", xEmpresa.EbookServer.Trim, xEmpresa.EbookUser.ToString.Trim, xEmpresa.EbookPassword.ToString.Trim, xEmpresa.EbookDatabase.Trim)
                Else
                    ConnectionString = String.Format("Persist Security Info=False; Integrated Security=True; Initial Catalog={0}; Server={1}", xEmpresa.EbookDatabase.ToString().Trim(), xEmpresa.EbookServer.ToString().Trim())
                End If

                ' A connection that cannot be opened becomes an exception naming the id, which the
                ' Catch below wraps once more with its prefix.
                If Not SqlHelper.VerifyDatabaseConnection(ConnectionString) Then
                    Throw New Exception(String.Format("No fue posible contectarse al proyecto especificado: {0}", ProjectId))
                End If

                Return ConnectionString
            Catch ex As Exception
                Throw New Exception(String.Format("VerificationProject:{0}", ex.Message))
            End Try
        End Function
        ''' <summary>
        ''' Consolidates the journal entries of one month. It merges every source's rows, then calls
        ''' DeletePolicesProcesss for the book, month and year and gives each entry a new period
        ''' folio. Finally it stores the last sequence used and bulk-loads the rows into ePoliza.
        ''' </summary>
        Public Sub GetPoliza(ByVal CallBack As BackgroundTask.CLS_BackgroundCallBack,
                                   ByVal YearProcess As String,
                                   ByVal MonthProcess As String, ByVal Projects As List(Of String), ByVal Project As String)

            ' Target selection, source reads, deletion and loading all run inside this Try, so the
            ' caller learns of a failure only through the ERROR callback.
            Try
                Dim objConsolidaNASADAL As New CLS_ConsolidaNASADAL
                Dim Bloq As Integer
                Dim FolPeriodo As String
                Dim IdCapturaContable As Integer
                ' BEGIN is sent before the target is selected, so a failed project lookup shows up
                ' as BEGIN followed by ERROR.
                Call CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "BEGIN"})
                VerifySelectProject(Project)
                ' FolPeriodo is the last two digits of a four-digit year followed by the month
                ' padded to two digits. Example: YearProcess "2024" and MonthProcess "3" give "24"
                ' and "03", so "2403". A YearProcess shorter than three characters contributes
                ' nothing to the prefix.
                FolPeriodo = String.Format("{0}{1}", Mid(YearProcess, 3, 2), MonthProcess.PadLeft(2, "0"))

                Dim objAccountingSystemBAL As New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_AccountingSystemBAL
                Dim objAccountingSystemInfo = New Lorvavex.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_AccountingSystemInfo
                ' The "SINF" accounting system entry supplies the capture id stored on every row
                ' and the book id used both for the deletion and for Cve_bloq.
                objAccountingSystemInfo = objAccountingSystemBAL.GetEntityObjects("SINF")

                IdCapturaContable = objAccountingSystemInfo.IdCapturaContable
                Bloq = objAccountingSystemInfo.IdBookPolizas
                Dim connectionString = String.Empty
                Dim dtDataProcess As New DataTable
                ' Each source is verified and read in turn with its own connection string, and
                ' Merge adds its rows to one table. The item column carries the company and is
                ' copied later into CveEmpresa.
                For Each proyecto As String In Projects
                    connectionString = VerificationProject(proyecto)
                    dtDataProcess.Merge(objConsolidaNASADAL.GetPolices("Epoliza", YearProcess, MonthProcess, proyecto, connectionString))
                Next
                ' This runs after every source company is read and verified.
                objConsolidaNASADAL.DeletePolicesProcesss(Bloq, MonthProcess, YearProcess)

                ' When GetMatriculaProcess has no row for this capture id and period,
                ' obtenSiguienteFolioPoliza is called for the year and month before any rows are
                ' built. The second lookup after the loop stores the last sequence only if a row
                ' exists by then.
                If objConsolidaNASADAL.GetMatriculaProcess(IdCapturaContable, FolPeriodo).Rows.Count = 0 Then

                    Dim REPOLIBAL As New CLS_ImportaPolizaBAL
                    REPOLIBAL.obtenSiguienteFolioPoliza(YearProcess, MonthProcess, IdCapturaContable)

                End If

                ' Month and year are stored as process variables after every source is read.
                objConsolidaNASADAL.SetVariablesProcess(MonthProcess, "Mesproceso")
                objConsolidaNASADAL.SetVariablesProcess(YearProcess, "AnioProceso")

                ' With no source rows the deletion above has still run, so nothing is written and
                ' FINISHED is still reported.
                If dtDataProcess.Rows.Count > 0 Then
                    ' GetStructureTable supplies an empty table with the target's columns. Every
                    ' new row comes from it, so assigning a column name that ePoliza lacks throws.
                    Dim dtTableModel As DataTable = objConsolidaNASADAL.GetStructureTable("epoliza")
                    Dim Index As Integer = 0
                    Dim counter As Integer = 1
                    ' cveproceso starts empty, so the first row never matches it and raises Index
                    ' to 1. From there Index counts the distinct company and folio keys seen.
                    Dim cveproceso As String = String.Empty
                    ' The renumbering below relies on this sort by company, original folio and
                    ' movement number. The source rows in dtDataProcess are only read.
                    For Each Row As DataRow In dtDataProcess.Select("", "item, FolioPoliza, NumMovimiento")
                        ' IntValue is counter * 100 / total, rounded to an Integer. Example: with
                        ' 200 rows, row 2 reports 1 and the last row 100, while row 1 (0.5)
                        ' reports 0 because CType rounds halves to even.
                        Call CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "PROGRESS",
                                                                                                      .MssgGral = "Exportando Polizas",
                                                                                                      .MssgDet = String.Format("Procesando....... {0} de {1}", counter, dtDataProcess.Rows.Count),
                                                                                                      .IntValue = CType(counter * 100 / dtDataProcess.Rows.Count, Integer)})
                        ' Sleep(1) pauses the worker on every row, so the run time grows with the
                        ' number of rows.
                        Threading.Thread.Sleep(1)
                        Dim dRow As DataRow = dtTableModel.NewRow
                        ' These bookkeeping columns are the same on every row: the SINF book id,
                        ' the current time, the logged-in user's login, zero parent document and
                        ' block, and CONT_ENC of 1.
                        dRow("Cve_bloq") = Bloq
                        dRow("FHA_ALTA") = Now()
                        dRow("USUARIO") = [GLOBAL].gUsuario.Login
                        dRow("NUMDOCPADRE") = 0
                        dRow("BLQPADRE") = 0
                        dRow("CONT_ENC") = 1

                        ' Index advances only when the company and trimmed FolioPoliza differ from
                        ' the previous row's. Rows are visited sorted by company and folio, so all
                        ' lines of one entry share a number and different companies never do.
                        If Not cveproceso.Equals(String.Format("{0}|{1}", Row("item"), Row("FolioPoliza").ToString.Trim)) Then
                            cveproceso = String.Format("{0}|{1}", Row("item"), Row("FolioPoliza").ToString.Trim)
                            Index = Index + 1
                        End If

                        ' Example: FolPeriodo "2403" and Index 7 give "240300007". PadLeft only
                        ' adds zeros, so an Index above 99999 makes the folio one character longer
                        ' rather than cutting it.
                        dRow("FolioPoliza") = String.Format("{0}{1}", FolPeriodo, Index.ToString.PadLeft(5, "0"))
                        ' The source folio is kept in FolioPolizaOriginal and the company in
                        ' CveEmpresa, so each renumbered entry can be traced to its origin.
                        dRow("FolioPolizaOriginal") = Row("FolioPoliza")
                        dRow("CveEmpresa") = Row("item")
                        dRow("MesProceso") = Row("MesProceso")
                        dRow("AnioProceso") = Row("AnioProceso")
                        ' IdCapturaContable comes from the SINF entry rather than the source row;
                        ' the columns that follow are copied as they are.
                        dRow("IdCapturaContable") = IdCapturaContable
                        dRow("CveBusqueda1") = Row("CveBusqueda1")
                        dRow("CveBusqueda2") = Row("CveBusqueda2")
                        dRow("Estatus") = Row("Estatus")
                        dRow("CveCtaContable") = Row("CveCtaContable")
                        dRow("CveDepartamento") = Row("CveDepartamento")
                        dRow("SerieReferencia") = Row("SerieReferencia")
                        dRow("EstatusDet") = Row("EstatusDet")
                        dRow("TipoMovimiento") = Row("TipoMovimiento")
                        dRow("CveFlujo") = Row("CveFlujo")
                        dRow("RFCxml") = Row("RFCxml")
                        dRow("versPoliza") = Row("versPoliza")
                        dRow("Moneda") = Row("Moneda")
                        dRow("DescripCuenta") = Row("DescripCuenta")
                        dRow("ReferenciaMovto") = Row("ReferenciaMovto")
                        dRow("ReferPoliza") = Row("ReferPoliza")
                        dRow("UUIDxml") = Row("UUIDxml")
                        dRow("FechaPoliza") = Row("FechaPoliza")
                        dRow("FechaMovto") = Row("FechaMovto")
                        dRow("FechaDocumento") = Row("FechaDocumento")
                        dRow("NumPoliza") = Row("NumPoliza")
                        dRow("NumMovimiento") = Row("NumMovimiento")
                        dRow("Cargo") = Row("Cargo")
                        dRow("Credito") = Row("Credito")
                        dRow("NumReferencia") = Row("NumReferencia")
                        dRow("MesSinfExport") = Row("MesSinfExport")
                        dRow("IdProcesoImportacion") = Row("IdProcesoImportacion")
                        dRow("Paridad") = Row("Paridad")
                        dtTableModel.Rows.Add(dRow)
                        counter += 1
                    Next

                    ' dtDataProcess is emptied and then reused to hold the sequence lookup for the
                    ' period.
                    dtDataProcess.Clear()

                    dtDataProcess = objConsolidaNASADAL.GetMatriculaProcess(IdCapturaContable, FolPeriodo)
                    If dtDataProcess.Rows.Count > 0 Then
                        ' The final Index is stored against the CVE_ENC of the period's sequence
                        ' row. Example: three entries from one company and two from another store
                        ' 5.
                        objConsolidaNASADAL.SetMatriculaProcess(CInt(dtDataProcess.Rows(0)("CVE_ENC")), Index)
                    End If

                    ' Numbering runs once, after all rows are built, so a single GetFol call
                    ' covers the whole batch.
                    dtTableModel = SetTable(dtTableModel, "epoliza")
                    ' The whole batch is loaded into ePoliza at the end. A failure here comes
                    ' after the deletion, the process variables and the sequence update have been
                    ' written.
                    objConsolidaNASADAL.BulkIns("ePoliza", dtTableModel)
                End If
                ' FINISHED is sent whether or not any rows were loaded.
                Call CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "FINISHED"})
            Catch ex As Exception
                ' Only ex.Message is forwarded; the exception itself is not passed on.
                Call CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "ERROR", .MssgError = ex.Message})
            End Try
        End Sub
        ''' <summary>
        ''' Consolidates one year's balances. It merges every source's data, calls DeleteBalance
        ''' for the year and writes one esaldo row per distinct account and department with the
        ''' amounts summed.
        ''' </summary>
        Public Sub GetBalance(ByVal CallBack As BackgroundTask.CLS_BackgroundCallBack, ByVal YearProcess As String, ByVal Projects As List(Of String), ByVal Project As String)
            ' As in GetPoliza, target selection, source reads, deletion and loading share this
            ' Try, and a failure is reported only through the ERROR callback.
            Try
                Call CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "BEGIN"})
                Dim objConsolidaNASADAL As New CLS_ConsolidaNASADAL
                Dim BookIdSaldo As Integer
                VerifySelectProject(Project)
                ' CLS_MAESTRA uses the target's system connection string set by
                ' VerifySelectProject, so the esaldo book id can only be looked up after that
                ' call.
                Dim objMaestraDAL As New CLS_MAESTRA
                With objMaestraDAL
                    .ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
                    BookIdSaldo = .GetBookIdbyTableName("esaldo")
                End With
                Dim connectionString = String.Empty
                Dim dtDataProcess As New DataTable
                ' Balances are read per source with the connection string VerificationProject
                ' returns; the merged table holds the rows of every company together.
                For Each proyecto As String In Projects
                    connectionString = VerificationProject(proyecto)
                    dtDataProcess.Merge(objConsolidaNASADAL.GetBalanceProcess(YearProcess, connectionString))
                Next
                ' The year is cleared after all sources have been read, even when none returned
                ' rows.
                objConsolidaNASADAL.DeleteBalance(YearProcess)

                If dtDataProcess.Rows.Count > 0 Then
                    Dim dtTableModel As DataTable = objConsolidaNASADAL.GetStructureTable("esaldo")
                    Dim counter As Integer = 1
                    ' Accounts and departments are collected across all companies, and each
                    ' account becomes one output row per department it has balances in.
                    Dim listaCuentas As List(Of String) = dtDataProcess.AsEnumerable().Select(Function(r) r.Field(Of String)("cveCtaContable")).Distinct().ToList()
                    Dim departamento As List(Of String) = dtDataProcess.AsEnumerable().Select(Function(r) r.Field(Of String)("CveDepartamento")).Distinct().ToList()

                    For Each numeroCuenta As String In listaCuentas
                        ' Progress counts accounts, not output rows. An account with balances in
                        ' several departments still advances the bar by one step.
                        Call CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "PROGRESS",
                                                                                                .MssgGral = "Exportando Saldo",
                                                                                                .MssgDet = String.Format("Procesando....... {0} de {1}", counter, listaCuentas.Count),
                                                                                                .IntValue = CType(counter * 100 / listaCuentas.Count, Integer)})
                        Threading.Thread.Sleep(1)


                        ' dRow is created for each department of the account, so the Saldo and
                        ' MovMes columns are summed across the source companies within one
                        ' department only. Example: Saldo01 of 100 in one department and 50 in
                        ' another yield two rows, with Saldo01 = 100 and Saldo01 = 50.
                        For Each dp As String In departamento
                            Dim dtRows() As DataRow
                            ' Each account is paired with every department seen in any company,
                            ' and pairs without source rows are skipped, so the number of filters
                            ' run is accounts times departments.
                            dtRows = dtDataProcess.Select(String.Format("cveCtaContable = '{0}' AND CveDepartamento = '{1}'", numeroCuenta, dp))
                            If dtRows.Length <> 0 Then
                                Dim dRow As DataRow = dtTableModel.NewRow
                                ' Each matching row, one per source row with this account and
                                ' department, is folded into the same dRow. Key and description
                                ' columns are overwritten on every pass, so the last match
                                ' supplies them, while the amounts below accumulate.
                                For Each rowData As DataRow In dtRows
                                    dRow("Cve_bloq") = BookIdSaldo
                                    dRow("FHA_ALTA") = Now()
                                    dRow("USUARIO") = [GLOBAL].gUsuario.Login
                                    dRow("NUMDOCPADRE") = 0
                                    dRow("BLQPADRE") = 0
                                    dRow("CONT_ENC") = 1

                                    dRow("CveAnioEjer") = rowData("CveAnioEjer")
                                    dRow("TipoInfo") = rowData("TipoInfo")
                                    dRow("CveCtaContable") = rowData("CveCtaContable")
                                    dRow("CveDepartamento") = rowData("CveDepartamento")
                                    dRow("DescripCuenta") = rowData("DescripCuenta")
                                    dRow("DescripDepto") = rowData("DescripDepto")
                                    ' When dRow has no value yet (DBNull), the first pass adds the
                                    ' source value to 0. IIf evaluates both branches, but only the
                                    ' selected one reaches CDec, so DBNull on either side counts
                                    ' as 0. Example: Saldo00 of 100 and 40 from two companies
                                    ' gives 100 after the first pass and 140 after the second.
                                    dRow("Saldo00") = CDec(IIf(Not DBNull.Value.Equals(dRow("Saldo00")), dRow("Saldo00"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("Saldo00")), rowData("Saldo00"), 0))
                                    dRow("Saldo01") = CDec(IIf(Not DBNull.Value.Equals(dRow("Saldo01")), dRow("Saldo01"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("Saldo01")), rowData("Saldo01"), 0))
                                    dRow("Saldo02") = CDec(IIf(Not DBNull.Value.Equals(dRow("Saldo02")), dRow("Saldo02"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("Saldo02")), rowData("Saldo02"), 0))
                                    dRow("Saldo03") = CDec(IIf(Not DBNull.Value.Equals(dRow("Saldo03")), dRow("Saldo03"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("Saldo03")), rowData("Saldo03"), 0))
                                    dRow("Saldo04") = CDec(IIf(Not DBNull.Value.Equals(dRow("Saldo04")), dRow("Saldo04"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("Saldo04")), rowData("Saldo04"), 0))
                                    dRow("Saldo05") = CDec(IIf(Not DBNull.Value.Equals(dRow("Saldo05")), dRow("Saldo05"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("Saldo05")), rowData("Saldo05"), 0))
                                    dRow("Saldo06") = CDec(IIf(Not DBNull.Value.Equals(dRow("Saldo06")), dRow("Saldo06"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("Saldo06")), rowData("Saldo06"), 0))
                                    dRow("Saldo07") = CDec(IIf(Not DBNull.Value.Equals(dRow("Saldo07")), dRow("Saldo07"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("Saldo07")), rowData("Saldo07"), 0))
                                    dRow("Saldo08") = CDec(IIf(Not DBNull.Value.Equals(dRow("Saldo08")), dRow("Saldo08"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("Saldo08")), rowData("Saldo08"), 0))
                                    dRow("Saldo09") = CDec(IIf(Not DBNull.Value.Equals(dRow("Saldo09")), dRow("Saldo09"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("Saldo09")), rowData("Saldo09"), 0))
                                    dRow("Saldo10") = CDec(IIf(Not DBNull.Value.Equals(dRow("Saldo10")), dRow("Saldo10"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("Saldo10")), rowData("Saldo10"), 0))
                                    dRow("Saldo11") = CDec(IIf(Not DBNull.Value.Equals(dRow("Saldo11")), dRow("Saldo11"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("Saldo11")), rowData("Saldo11"), 0))
                                    dRow("Saldo12") = CDec(IIf(Not DBNull.Value.Equals(dRow("Saldo12")), dRow("Saldo12"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("Saldo12")), rowData("Saldo12"), 0))

                                    ' MovMes00 to MovMes12 accumulate in the same way as the Saldo
                                    ' columns.
                                    dRow("MovMes00") = CDec(IIf(Not DBNull.Value.Equals(dRow("MovMes00")), dRow("MovMes00"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("MovMes00")), rowData("MovMes00"), 0))
                                    dRow("MovMes01") = CDec(IIf(Not DBNull.Value.Equals(dRow("MovMes01")), dRow("MovMes01"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("MovMes01")), rowData("MovMes01"), 0))
                                    dRow("MovMes02") = CDec(IIf(Not DBNull.Value.Equals(dRow("MovMes02")), dRow("MovMes02"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("MovMes02")), rowData("MovMes02"), 0))
                                    dRow("MovMes03") = CDec(IIf(Not DBNull.Value.Equals(dRow("MovMes03")), dRow("MovMes03"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("MovMes03")), rowData("MovMes03"), 0))
                                    dRow("MovMes04") = CDec(IIf(Not DBNull.Value.Equals(dRow("MovMes04")), dRow("MovMes04"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("MovMes04")), rowData("MovMes04"), 0))
                                    dRow("MovMes05") = CDec(IIf(Not DBNull.Value.Equals(dRow("MovMes05")), dRow("MovMes05"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("MovMes05")), rowData("MovMes05"), 0))
                                    dRow("MovMes06") = CDec(IIf(Not DBNull.Value.Equals(dRow("MovMes06")), dRow("MovMes06"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("MovMes06")), rowData("MovMes06"), 0))
                                    dRow("MovMes07") = CDec(IIf(Not DBNull.Value.Equals(dRow("MovMes07")), dRow("MovMes07"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("MovMes07")), rowData("MovMes07"), 0))
                                    dRow("MovMes08") = CDec(IIf(Not DBNull.Value.Equals(dRow("MovMes08")), dRow("MovMes08"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("MovMes08")), rowData("MovMes08"), 0))
                                    dRow("MovMes09") = CDec(IIf(Not DBNull.Value.Equals(dRow("MovMes09")), dRow("MovMes09"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("MovMes09")), rowData("MovMes09"), 0))
                                    dRow("MovMes10") = CDec(IIf(Not DBNull.Value.Equals(dRow("MovMes10")), dRow("MovMes10"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("MovMes10")), rowData("MovMes10"), 0))
                                    dRow("MovMes11") = CDec(IIf(Not DBNull.Value.Equals(dRow("MovMes11")), dRow("MovMes11"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("MovMes11")), rowData("MovMes11"), 0))
                                    dRow("MovMes12") = CDec(IIf(Not DBNull.Value.Equals(dRow("MovMes12")), dRow("MovMes12"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("MovMes12")), rowData("MovMes12"), 0))

                                    ' The three prior-year month columns are summed in the same
                                    ' way.
                                    dRow("SaldoOCTAnt") = CDec(IIf(Not DBNull.Value.Equals(dRow("SaldoOCTAnt")), dRow("SaldoOCTAnt"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("SaldoOCTAnt")), rowData("SaldoOCTAnt"), 0))
                                    dRow("SaldoNOVAnt") = CDec(IIf(Not DBNull.Value.Equals(dRow("SaldoNOVAnt")), dRow("SaldoNOVAnt"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("SaldoNOVAnt")), rowData("SaldoNOVAnt"), 0))
                                    dRow("SaldoDICAnt") = CDec(IIf(Not DBNull.Value.Equals(dRow("SaldoDICAnt")), dRow("SaldoDICAnt"), 0)) + CDec(IIf(Not DBNull.Value.Equals(rowData("SaldoDICAnt")), rowData("SaldoDICAnt"), 0))
                                Next
                                ' The row is added once, after every source row for this account
                                ' and department has been folded in.
                                dtTableModel.Rows.Add(dRow)
                            End If
                        Next

                        counter += 1
                    Next

                    ' NUM_DOC is assigned across all output rows in one pass before the single
                    ' bulk load into esaldo.
                    dtTableModel = SetTable(dtTableModel, "esaldo")
                    objConsolidaNASADAL.BulkIns("esaldo", dtTableModel)

                End If
                Call CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "FINISHED"})

            Catch ex As Exception
                Call CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "ERROR", .MssgError = ex.Message})
            End Try
        End Sub
        ''' <summary>
        ''' Rebuilds the chart of accounts. It merges every source's accounts, clears the target
        ''' eCuentaContable table and keeps one row per distinct account number.
        ''' </summary>
        Public Sub GetAccount(ByVal CallBack As BackgroundTask.CLS_BackgroundCallBack, ByVal Projects As List(Of String), ByVal Project As String)
            Dim Bloq As Integer
            Try
                Call CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "BEGIN"})
                Dim objConsolidaNASADAL As New CLS_ConsolidaNASADAL
                VerifySelectProject(Project)
                Dim objMaestraDAL As New CLS_MAESTRA
                With objMaestraDAL
                    ' The book id for eCuentaContable is read from the target's system database
                    ' configured by VerifySelectProject.
                    .ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
                    .GetHeaderTableName("eCuentaContable")
                    Bloq = .GetBookIdbyTableName("eCuentaContable")
                End With

                Dim strDeleteInbox As New StringBuilder
                Dim connectionString = String.Empty
                Dim dtDataProcess As New DataTable
                ' A source that fails verification stops the routine before DeleteTable runs,
                ' leaving the target table as it was.
                For Each proyecto As String In Projects
                    connectionString = VerificationProject(proyecto)
                    ' Each source's eCuentaContable is read whole and merged, so the same account
                    ' number can appear once per company.
                    dtDataProcess.Merge(objConsolidaNASADAL.GetDataTable("eCuentaContable", connectionString))
                Next
                ' This is called after every source is read.
                objConsolidaNASADAL.DeleteTable("eCuentaContable")

                If dtDataProcess.Rows.Count > 0 Then
                    Dim dtTableModel As DataTable = objConsolidaNASADAL.GetStructureTable("eCuentaContable")
                    ' Distinct compares account numbers as exact, case-sensitive strings, so
                    ' values that differ only in case or padding are listed as separate accounts.
                    Dim listaCuentas As List(Of String) = dtDataProcess.AsEnumerable().Select(Function(r) r.Field(Of String)("cveCtaContable")).Distinct().ToList()
                    Dim counter As Integer = 1
                    For Each numeroCuenta As String In listaCuentas
                        ' Progress counts distinct accounts. counter moves only when a row is
                        ' written, so the reported step stays behind when an account finds no
                        ' match.
                        Call CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "PROGRESS",
                                                                                                .MssgGral = "Exportando CuentasContables",
                                                                                                .MssgDet = String.Format("Procesando....... {0} de {1}", counter, listaCuentas.Count),
                                                                                                .IntValue = CType(counter * 100 / listaCuentas.Count, Integer)})
                        Threading.Thread.Sleep(1)
                        Dim dRow As DataRow = dtTableModel.NewRow
                        Dim dtRows() As DataRow
                        ' All rows for the account are found, but only dtRows(0) is used. When
                        ' several companies carry the account, that first match decides every
                        ' column and the other rows are ignored.
                        dtRows = dtDataProcess.Select(String.Format("cveCtaContable = '{0}'", numeroCuenta))
                        ' A null account number is formatted as an empty string, and the filter =
                        ' '' matches no row, so such an account is not written.
                        If dtRows.Length <> 0 Then
                            dRow("Cve_bloq") = Bloq
                            dRow("FHA_ALTA") = Now()
                            dRow("USUARIO") = [GLOBAL].gUsuario.Login
                            dRow("NUMDOCPADRE") = 0
                            dRow("BLQPADRE") = 0
                            dRow("CONT_ENC") = 1

                            ' Text columns fall back to String.Empty, and the numeric flags and
                            ' ids below fall back to 0, when the source value is DBNull, so none
                            ' of these assigned columns receives a null.
                            dRow("CveCtaContable") = IIf(Not DBNull.Value.Equals(dtRows(0)("CveCtaContable")), dtRows(0)("CveCtaContable"), String.Empty)
                            dRow("CategoriaCuenta") = IIf(Not DBNull.Value.Equals(dtRows(0)("CategoriaCuenta")), dtRows(0)("CategoriaCuenta"), String.Empty)
                            dRow("CodAgrupacionSAT") = IIf(Not DBNull.Value.Equals(dtRows(0)("CodAgrupacionSAT")), dtRows(0)("CodAgrupacionSAT"), String.Empty)
                            dRow("CodigoBancoSAT") = IIf(Not DBNull.Value.Equals(dtRows(0)("CodigoBancoSAT")), dtRows(0)("CodigoBancoSAT"), String.Empty)
                            dRow("CtaBeneficiario") = IIf(Not DBNull.Value.Equals(dtRows(0)("CtaBeneficiario")), dtRows(0)("CtaBeneficiario"), String.Empty)
                            dRow("Nivel1") = IIf(Not DBNull.Value.Equals(dtRows(0)("Nivel1")), dtRows(0)("Nivel1"), String.Empty)
                            dRow("Nivel2") = IIf(Not DBNull.Value.Equals(dtRows(0)("Nivel2")), dtRows(0)("Nivel2"), String.Empty)
                            dRow("Nivel3") = IIf(Not DBNull.Value.Equals(dtRows(0)("Nivel3")), dtRows(0)("Nivel3"), String.Empty)
                            dRow("Nivel4") = IIf(Not DBNull.Value.Equals(dtRows(0)("Nivel4")), dtRows(0)("Nivel4"), String.Empty)
                            dRow("Nivel5") = IIf(Not DBNull.Value.Equals(dtRows(0)("Nivel5")), dtRows(0)("Nivel5"), String.Empty)
                            dRow("Nivel6") = IIf(Not DBNull.Value.Equals(dtRows(0)("Nivel6")), dtRows(0)("Nivel6"), String.Empty)
                            dRow("Nivel7") = IIf(Not DBNull.Value.Equals(dtRows(0)("Nivel7")), dtRows(0)("Nivel7"), String.Empty)
                            dRow("Nivel8") = IIf(Not DBNull.Value.Equals(dtRows(0)("Nivel8")), dtRows(0)("Nivel8"), String.Empty)
                            dRow("CveCtaEquivalencia") = IIf(Not DBNull.Value.Equals(dtRows(0)("CveCtaEquivalencia")), dtRows(0)("CveCtaEquivalencia"), String.Empty)
                            dRow("CveCtaComplementaria") = IIf(Not DBNull.Value.Equals(dtRows(0)("CveCtaComplementaria")), dtRows(0)("CveCtaComplementaria"), String.Empty)
                            dRow("Descripcion") = IIf(Not DBNull.Value.Equals(dtRows(0)("Descripcion")), dtRows(0)("Descripcion"), String.Empty)
                            ' TextoNivel1 alone is converted with ToString(); the other columns
                            ' pass through with their source type.
                            dRow("TextoNivel1") = IIf(Not DBNull.Value.Equals(dtRows(0)("TextoNivel1")), dtRows(0)("TextoNivel1").ToString(), String.Empty)
                            dRow("TextoNivel2") = IIf(Not DBNull.Value.Equals(dtRows(0)("TextoNivel2")), dtRows(0)("TextoNivel2"), String.Empty)
                            dRow("TextoNivel3") = IIf(Not DBNull.Value.Equals(dtRows(0)("TextoNivel3")), dtRows(0)("TextoNivel3"), String.Empty)
                            dRow("TextoNivel4") = IIf(Not DBNull.Value.Equals(dtRows(0)("TextoNivel4")), dtRows(0)("TextoNivel4"), String.Empty)
                            dRow("TextoNivel5") = IIf(Not DBNull.Value.Equals(dtRows(0)("TextoNivel5")), dtRows(0)("TextoNivel5"), String.Empty)
                            dRow("TextoNivel6") = IIf(Not DBNull.Value.Equals(dtRows(0)("TextoNivel6")), dtRows(0)("TextoNivel6"), String.Empty)
                            dRow("TextoNivel7") = IIf(Not DBNull.Value.Equals(dtRows(0)("TextoNivel7")), dtRows(0)("TextoNivel7"), String.Empty)
                            dRow("TextoNivel8") = IIf(Not DBNull.Value.Equals(dtRows(0)("TextoNivel8")), dtRows(0)("TextoNivel8"), String.Empty)
                            dRow("EsDolares") = IIf(Not DBNull.Value.Equals(dtRows(0)("EsDolares")), dtRows(0)("EsDolares"), 0)
                            dRow("TipoCuenta") = IIf(Not DBNull.Value.Equals(dtRows(0)("TipoCuenta")), dtRows(0)("TipoCuenta"), 0)
                            dRow("NivelSum") = IIf(Not DBNull.Value.Equals(dtRows(0)("NivelSum")), dtRows(0)("NivelSum"), 0)
                            dRow("IdCuentaPadre") = IIf(Not DBNull.Value.Equals(dtRows(0)("IdCuentaPadre")), dtRows(0)("IdCuentaPadre"), 0)

                            dtTableModel.Rows.Add(dRow)
                            counter += 1
                        End If

                    Next

                    ' Numbering and loading happen once for the whole chart, after all accounts
                    ' are built.
                    dtTableModel = SetTable(dtTableModel, "eCuentaContable")
                    objConsolidaNASADAL.BulkIns("eCuentaContable", dtTableModel)
                End If
                Call CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "FINISHED"})

            Catch ex As Exception
                Call CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "ERROR", .MssgError = ex.Message})
            End Try
        End Sub
        ''' <summary>
        ''' Rebuilds eDepartamentoContable the same way GetAccount rebuilds accounts. It merges the
        ''' sources, clears the target table and keeps one row per distinct cveCtaContable.
        ''' </summary>
        Public Sub GetAccountDep(ByVal CallBack As BackgroundTask.CLS_BackgroundCallBack, ByVal Projects As List(Of String), ByVal Project As String)
            Dim Bloq As Integer
            Try
                Call CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "BEGIN"})
                Dim objConsolidaNASADAL As New CLS_ConsolidaNASADAL
                VerifySelectProject(Project)
                Dim objMaestraDAL As New CLS_MAESTRA
                With objMaestraDAL
                    .ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
                    ' The book id of eDepartamentoContable is read from the target's system
                    ' database configured by VerifySelectProject.
                    .GetHeaderTableName("eDepartamentoContable")
                    Bloq = .GetBookIdbyTableName("eDepartamentoContable")
                End With
                Dim connectionString = String.Empty
                Dim dtDataProcess As New DataTable
                ' Each source's eDepartamentoContable is read whole and merged. A source that
                ' fails verification stops the routine before DeleteTable runs.
                For Each proyecto As String In Projects
                    connectionString = VerificationProject(proyecto)
                    dtDataProcess.Merge(objConsolidaNASADAL.GetDataTable("eDepartamentoContable", connectionString))
                Next
                objConsolidaNASADAL.DeleteTable("eDepartamentoContable")

                If dtDataProcess.Rows.Count > 0 Then
                    Dim dtTableModel As DataTable = objConsolidaNASADAL.GetStructureTable("eDepartamentoContable")
                    ' Rows are grouped by cveCtaContable, the same key GetAccount uses, so the
                    ' merged department data must have that column or Field throws.
                    Dim listaCuentas As List(Of String) = dtDataProcess.AsEnumerable().Select(Function(r) r.Field(Of String)("cveCtaContable")).Distinct().ToList()
                    Dim counter As Integer = 1
                    For Each numeroCuenta As String In listaCuentas
                        Call CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "PROGRESS",
                                                                                                .MssgGral = "Exportando DepartamentoContables",
                                                                                                .MssgDet = String.Format("Procesando....... {0} de {1}", counter, listaCuentas.Count),
                                                                                                .IntValue = CType(counter * 100 / listaCuentas.Count, Integer)})
                        Threading.Thread.Sleep(1)
                        Dim dRow As DataRow = dtTableModel.NewRow
                        Dim dtRows() As DataRow
                        ' As in GetAccount, the first matching row supplies all columns for each
                        ' distinct key, and a null key matches no row and is skipped.
                        dtRows = dtDataProcess.Select(String.Format("cveCtaContable = '{0}'", numeroCuenta))
                        If dtRows.Length <> 0 Then
                            dRow("Cve_bloq") = Bloq
                            dRow("FHA_ALTA") = Now()
                            dRow("USUARIO") = [GLOBAL].gUsuario.Login
                            dRow("NUMDOCPADRE") = 0
                            dRow("BLQPADRE") = 0
                            dRow("CONT_ENC") = 1

                            ' DBNull text becomes String.Empty and DBNull numbers become 0. Every
                            ' column assigned here must exist in both the source rows and the
                            ' target structure, or the assignment throws.
                            dRow("CveCtaContable") = IIf(Not DBNull.Value.Equals(dtRows(0)("CveCtaContable")), dtRows(0)("CveCtaContable"), String.Empty)
                            dRow("CategoriaCuenta") = IIf(Not DBNull.Value.Equals(dtRows(0)("CategoriaCuenta")), dtRows(0)("CategoriaCuenta"), String.Empty)
                            dRow("CodAgrupacionSAT") = IIf(Not DBNull.Value.Equals(dtRows(0)("CodAgrupacionSAT")), dtRows(0)("CodAgrupacionSAT"), String.Empty)
                            dRow("CodigoBancoSAT") = IIf(Not DBNull.Value.Equals(dtRows(0)("CodigoBancoSAT")), dtRows(0)("CodigoBancoSAT"), String.Empty)
                            dRow("CtaBeneficiario") = IIf(Not DBNull.Value.Equals(dtRows(0)("CtaBeneficiario")), dtRows(0)("CtaBeneficiario"), String.Empty)
                            dRow("Nivel1") = IIf(Not DBNull.Value.Equals(dtRows(0)("Nivel1")), dtRows(0)("Nivel1"), String.Empty)
                            dRow("Nivel2") = IIf(Not DBNull.Value.Equals(dtRows(0)("Nivel2")), dtRows(0)("Nivel2"), String.Empty)
                            dRow("Nivel3") = IIf(Not DBNull.Value.Equals(dtRows(0)("Nivel3")), dtRows(0)("Nivel3"), String.Empty)
                            dRow("Nivel4") = IIf(Not DBNull.Value.Equals(dtRows(0)("Nivel4")), dtRows(0)("Nivel4"), String.Empty)
                            dRow("Nivel5") = IIf(Not DBNull.Value.Equals(dtRows(0)("Nivel5")), dtRows(0)("Nivel5"), String.Empty)
                            dRow("Nivel6") = IIf(Not DBNull.Value.Equals(dtRows(0)("Nivel6")), dtRows(0)("Nivel6"), String.Empty)
                            dRow("Nivel7") = IIf(Not DBNull.Value.Equals(dtRows(0)("Nivel7")), dtRows(0)("Nivel7"), String.Empty)
                            dRow("Nivel8") = IIf(Not DBNull.Value.Equals(dtRows(0)("Nivel8")), dtRows(0)("Nivel8"), String.Empty)
                            dRow("CveCtaEquivalencia") = IIf(Not DBNull.Value.Equals(dtRows(0)("CveCtaEquivalencia")), dtRows(0)("CveCtaEquivalencia"), String.Empty)
                            dRow("CveCtaComplementaria") = IIf(Not DBNull.Value.Equals(dtRows(0)("CveCtaComplementaria")), dtRows(0)("CveCtaComplementaria"), String.Empty)
                            dRow("Descripcion") = IIf(Not DBNull.Value.Equals(dtRows(0)("Descripcion")), dtRows(0)("Descripcion"), String.Empty)
                            dRow("TextoNivel1") = IIf(Not DBNull.Value.Equals(dtRows(0)("TextoNivel1")), dtRows(0)("TextoNivel1").ToString(), String.Empty)
                            dRow("TextoNivel2") = IIf(Not DBNull.Value.Equals(dtRows(0)("TextoNivel2")), dtRows(0)("TextoNivel2"), String.Empty)
                            dRow("TextoNivel3") = IIf(Not DBNull.Value.Equals(dtRows(0)("TextoNivel3")), dtRows(0)("TextoNivel3"), String.Empty)
                            dRow("TextoNivel4") = IIf(Not DBNull.Value.Equals(dtRows(0)("TextoNivel4")), dtRows(0)("TextoNivel4"), String.Empty)
                            dRow("TextoNivel5") = IIf(Not DBNull.Value.Equals(dtRows(0)("TextoNivel5")), dtRows(0)("TextoNivel5"), String.Empty)
                            dRow("TextoNivel6") = IIf(Not DBNull.Value.Equals(dtRows(0)("TextoNivel6")), dtRows(0)("TextoNivel6"), String.Empty)
                            dRow("TextoNivel7") = IIf(Not DBNull.Value.Equals(dtRows(0)("TextoNivel7")), dtRows(0)("TextoNivel7"), String.Empty)
                            dRow("TextoNivel8") = IIf(Not DBNull.Value.Equals(dtRows(0)("TextoNivel8")), dtRows(0)("TextoNivel8"), String.Empty)
                            dRow("EsDolares") = IIf(Not DBNull.Value.Equals(dtRows(0)("EsDolares")), dtRows(0)("EsDolares"), 0)
                            dRow("TipoCuenta") = IIf(Not DBNull.Value.Equals(dtRows(0)("TipoCuenta")), dtRows(0)("TipoCuenta"), 0)
                            dRow("NivelSum") = IIf(Not DBNull.Value.Equals(dtRows(0)("NivelSum")), dtRows(0)("NivelSum"), 0)
                            dRow("IdCuentaPadre") = IIf(Not DBNull.Value.Equals(dtRows(0)("IdCuentaPadre")), dtRows(0)("IdCuentaPadre"), 0)

                            dtTableModel.Rows.Add(dRow)
                            ' counter advances only for written rows, as in GetAccount, so
                            ' progress reflects rows produced.
                            counter += 1
                        End If

                    Next

                    ' The whole table is numbered by SetTable and loaded with one BulkIns call.
                    dtTableModel = SetTable(dtTableModel, "eDepartamentoContable")
                    objConsolidaNASADAL.BulkIns("eDepartamentoContable", dtTableModel)
                End If
                Call CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "FINISHED"})

            Catch ex As Exception
                Call CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "ERROR", .MssgError = ex.Message})
            End Try
        End Sub

    End Class

End Namespace
