' Consolidates accounting data from several source projects into one target project: policy rows
' for a month, balances for a year, the account catalog and the department account catalog. Each
' Get* routine first calls VerifySelectProject for the target, which rewrites the shared
' [GLOBAL].CONFIG settings. It then clears the target data and calls VerificationProject for each
' source project to get that source's connection string. The rows the sources return are merged
' into one DataTable, and target rows are built from them. SetTable numbers those rows in NUM_DOC
' and BulkIns writes them. Each Get* routine reports to its caller through CLS_BackgroundCallBack
' events named BEGIN, PROGRESS, FINISHED and ERROR.
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.BusinessLayer

Namespace BusinessLayer
    ''' <summary>
    ''' The class declares no fields and each call creates its own data-layer objects, so the state
    ''' shared between calls lives in [GLOBAL], mainly CONFIG and gUsuario.
    ''' </summary>
    Public Class CLS_ConsolidaLorvavexBAL
        ''' <summary>
        ''' Numbers the rows of dt in NUM_DOC consecutively, starting from the value GetFol returns
        ''' for TableName and the row count, and returns the same table instance it changed. For
        ''' example, if GetFol returns 101 for three rows, they receive 101, 102 and 103. An empty
        ''' table has no row changed, but GetFol is still called with a count of zero. Callers run
        ''' it only after all rows are added, since a row added later gets no NUM_DOC.
        ''' </summary>
        Public Function SetTable(ByVal dt As DataTable, ByVal TableName As String) As DataTable

            Dim objDalMaster As New DataLayer.CLS_ConsolidaNASADAL()
            Dim number As Integer = objDalMaster.GetFol(TableName, dt.Rows.Count)

            For Each row As DataRow In dt.Rows
                row("NUM_DOC") = number
                number += 1
            Next

            Return dt

        End Function
        ''' <summary>
        ''' Makes the given project the current target. It looks the project up with
        ''' GetProjectFromSys and, when that yields Nothing, asks the license web service. The
        ''' result replaces [GLOBAL].CONFIG and fills its database names, credentials, codes and
        ''' three connection strings, so later readers of CONFIG, such as CLS_MAESTRA in the Get*
        ''' routines, see this project. It throws when neither source knows the project or the
        ''' system database cannot be reached. ProjectId must parse as an Int32, or Convert.ToInt32
        ''' throws.
        ''' </summary>
        Public Sub VerifySelectProject(ProjectId As String)

            Dim obj As New CoreFoundation.Chk_Net.BusinessLayer.CLS_Project()
            Dim objProjectInfo As CoreFoundation.CHK_NET.EntityObjects.CLS_ProjectInfo

            objProjectInfo = obj.GetProjectFromSys(Convert.ToInt32(ProjectId))

            If objProjectInfo Is Nothing Then

                ' The Using block disposes the service proxy even when GetProject throws or the
                ' Throw below leaves the block.
                Using svcOnLine As New CoreFoundation.MinetraLicenseService.Service

                    svcOnLine.AuthSoapHdValue = New CoreFoundation.MinetraLicenseService.AuthSoapHd()

                    ' The SOAP header carries the service user name and password only in the form
                    ' CLS_Encryption.Encrypt produces.
                    svcOnLine.AuthSoapHdValue.UserName = CLS_Encryption.Encrypt("svc_usuario")
                    svcOnLine.AuthSoapHdValue.Password = CLS_Encryption.Encrypt("<PASSWORD>")

                    Dim objProjectInfoOnLine As MINETRA.CoreFoundation.MinetraLicenseService.CLS_ProjectInfo = svcOnLine.GetProject(Convert.ToInt32(ProjectId))

                    If objProjectInfoOnLine Is Nothing Then

                        ' The exception reaches the callers' Catch blocks, which report ERROR
                        ' through the callback for an unknown project.
                        Throw New Exception(String.Format("No fue posible encontrar al proyecto [{0}] especificado en el Projects.sys", ProjectId))

                    Else

                        ' Only the members copied here come from the web service; other members
                        ' read below, such as IdSerial and LicenseSerial, keep the values the
                        ' CLS_ProjectInfo constructor gives them.
                        objProjectInfo = New CoreFoundation.CHK_NET.EntityObjects.CLS_ProjectInfo()

                        objProjectInfo.EstuderDatabase = objProjectInfoOnLine.EstuderDatabsase
                        objProjectInfo.PasswordDatabase = objProjectInfoOnLine.PasswordDatabase
                        objProjectInfo.EbookDatabase = objProjectInfoOnLine.EbookDatabase
                        objProjectInfo.PasswordPassword = objProjectInfoOnLine.PasswordPassword
                        objProjectInfo.ConfigurationName = objProjectInfoOnLine.ConfigurationName
                        objProjectInfo.PasswordServer = objProjectInfoOnLine.PasswordServer
                        objProjectInfo.PasswordUser = objProjectInfoOnLine.PasswordUser
                        objProjectInfo.Id = objProjectInfoOnLine.Id
                        objProjectInfo.LicenseObjectId = objProjectInfoOnLine.LicenseObjectId

                    End If

                End Using

            End If

            ' CONFIG becomes the object GetConnectionStringsObject builds for this project, and
            ' the assignments below then overwrite its fields from objProjectInfo.
            [GLOBAL].CONFIG = obj.GetConnectionStringsObject(objProjectInfo)

            [GLOBAL].CONFIG.DbEstuder = objProjectInfo.EstuderDatabase
            [GLOBAL].CONFIG.DbPass = objProjectInfo.PasswordDatabase
            [GLOBAL].CONFIG.DbSystem = objProjectInfo.EbookDatabase
            [GLOBAL].CONFIG.Password = objProjectInfo.PasswordPassword
            [GLOBAL].CONFIG.ProjectName = objProjectInfo.ConfigurationName
            [GLOBAL].CONFIG.Server = objProjectInfo.PasswordServer
            [GLOBAL].CONFIG.Username = objProjectInfo.PasswordUser
            [GLOBAL].CONFIG.LicenseCode = objProjectInfo.IdSerial.ToString()
            [GLOBAL].CONFIG.ProjectCode = objProjectInfo.Id.ToString()
            [GLOBAL].CONFIG.LicenseObjectId = objProjectInfo.LicenseObjectId
            [GLOBAL].CONFIG.LicenseSerial = objProjectInfo.LicenseSerial

            ' A non-empty Username selects SQL Server authentication with trimmed server, user,
            ' password and database. An empty or null Username selects Windows integrated security
            ' on the same server. For example, an empty Username, Server " SRV1 " and DbSystem
            ' "BOOK " give "Persist Security Info=False; Integrated Security=True; Initial
            ' Catalog=BOOK; Server=SRV1". A null Server, Password or database name makes ToString
            ' throw NullReferenceException.
            If Not String.IsNullOrEmpty([GLOBAL].CONFIG.Username) Then

                [GLOBAL].CONFIG.SystemConnectionString = String.Format("server={0};uid={1};pwd={2};database={3}", [GLOBAL].CONFIG.Server.ToString().Trim(), [GLOBAL].CONFIG.Username.ToString().Trim(), [GLOBAL].CONFIG.Password.ToString().Trim(), [GLOBAL].CONFIG.DbSystem.ToString().Trim())

                [GLOBAL].CONFIG.PassConnectionString = String.Format("server={0};uid={1};pwd={2};database={3}", [GLOBAL].CONFIG.Server.ToString().Trim(), [GLOBAL].CONFIG.Username.ToString().Trim(), [GLOBAL].CONFIG.Password.ToString().Trim(), [GLOBAL].CONFIG.DbPass.ToString().Trim())

                [GLOBAL].CONFIG.EstuderConnectionString = String.Format("server={0};uid={1};pwd={2};database={3}", [GLOBAL].CONFIG.Server.ToString().Trim(), [GLOBAL].CONFIG.Username.ToString().Trim(), [GLOBAL].CONFIG.Password.ToString().Trim(), [GLOBAL].CONFIG.DbEstuder.ToString().Trim())

            Else

                [GLOBAL].CONFIG.SystemConnectionString = String.Format("Persist Security Info=False; Integrated Security=True; Initial Catalog={0}; Server={1}", [GLOBAL].CONFIG.DbSystem.ToString().Trim(), [GLOBAL].CONFIG.Server.ToString().Trim())

                [GLOBAL].CONFIG.PassConnectionString = String.Format("Persist Security Info=False; Integrated Security=True; Initial Catalog={0}; Server={1}", [GLOBAL].CONFIG.DbPass.ToString().Trim(), [GLOBAL].CONFIG.Server.ToString().Trim())

                [GLOBAL].CONFIG.EstuderConnectionString = String.Format("Persist Security Info=False; Integrated Security=True; Initial Catalog={0}; Server={1}", [GLOBAL].CONFIG.DbEstuder.ToString().Trim(), [GLOBAL].CONFIG.Server.ToString().Trim())

            End If

            '- --------------------------------------------------------------------['ESTUDER] 09/MAR/2011
            [GLOBAL].CONFIG.CONN_STRING_SIST = [GLOBAL].CONFIG.EstuderConnectionString
            '- --------------------------------------------------------------------['PASS] 09/MAR/2011
            [GLOBAL].CONFIG.CONN_STRING_PASS = [GLOBAL].CONFIG.PassConnectionString
            '- --------------------------------------------------------------------['BOOK] 09/MAR/2011
            [GLOBAL].CONFIG.CONN_STRING_BOOK = [GLOBAL].CONFIG.SystemConnectionString

            ' Only the system (book) connection is tested; the Pass and Estuder strings are stored
            ' without a check. A failed test throws, and the calling Get* routine turns that into
            ' an ERROR event.
            Dim bolValidConn As Boolean = DataAccess.SqlHelper.VerifyDatabaseConnection([GLOBAL].CONFIG.SystemConnectionString)

            If bolValidConn = False Then

                Throw New Exception(String.Format("No fue posible contectarse al proyecto especificado: {0}", ProjectId))

            End If

        End Sub
        ''' <summary>
        ''' Resolves a source project to the connection string of its book database and returns that
        ''' string, which the Get* routines pass to the data layer as the source to read. The lookup
        ''' follows the same local-then-web-service order as VerifySelectProject. It builds the
        ''' string in a local variable and leaves [GLOBAL].CONFIG untouched.
        ''' </summary>
        Public Function VerificationProject(ProjectId As String) As String

            Try

                Dim obj As New CoreFoundation.Chk_Net.BusinessLayer.CLS_Project()
                Dim objProjectInfo As CoreFoundation.CHK_NET.EntityObjects.CLS_ProjectInfo

                objProjectInfo = obj.GetProjectFromSys(Convert.ToInt32(ProjectId))

                ' The lookup is local first with the web service as fallback. An unknown project
                ' is reported to the caller by the exception below.
                If objProjectInfo Is Nothing Then

                    Using svcOnLine As New CoreFoundation.MinetraLicenseService.Service

                        svcOnLine.AuthSoapHdValue = New CoreFoundation.MinetraLicenseService.AuthSoapHd()

                        svcOnLine.AuthSoapHdValue.UserName = CLS_Encryption.Encrypt("svc_usuario")
                        svcOnLine.AuthSoapHdValue.Password = CLS_Encryption.Encrypt("<PASSWORD>")

                        Dim objProjectInfoOnLine As MINETRA.CoreFoundation.MinetraLicenseService.CLS_ProjectInfo = svcOnLine.GetProject(Convert.ToInt32(ProjectId))

                        If objProjectInfoOnLine Is Nothing Then

                            Throw New Exception(String.Format("No fue posible encontrar al proyecto [{0}] especificado en el Projects.sys", ProjectId))

                        Else

                            ' The web-service object fills only EbookServer, EbookUser,
                            ' EbookPassword, EbookDatabase and EstuderUser, which are exactly the
                            ' members the connection string below reads.
                            objProjectInfo = New CoreFoundation.CHK_NET.EntityObjects.CLS_ProjectInfo()

                            objProjectInfo.EbookServer = objProjectInfoOnLine.EbookServer
                            objProjectInfo.EbookUser = objProjectInfoOnLine.EbookUser
                            objProjectInfo.EbookPassword = objProjectInfoOnLine.EbookPassword
                            objProjectInfo.EbookDatabase = objProjectInfoOnLine.EbookDatabase
                            objProjectInfo.EstuderUser = objProjectInfoOnLine.EstuderUser
                            objProjectInfo.LicenseSerial = String.Empty

                        End If

                    End Using

                End If

                Dim ConnectionString As String = String.Empty
                ' EstuderUser decides the authentication mode, while the credentials come from
                ' EbookUser and EbookPassword. A non-empty EstuderUser gives a SQL login string;
                ' an empty or null one gives integrated security. For example, EbookServer "SRV2",
                ' EbookDatabase "BOOK2" and an empty EstuderUser give "Persist Security
                ' Info=False; Integrated Security=True; Initial Catalog=BOOK2; Server=SRV2".
                If Not String.IsNullOrEmpty(objProjectInfo.EstuderUser) Then

                    ConnectionString = String.Format("server={0};uid={1};pwd={2};database={3}", objProjectInfo.EbookServer.Trim(), objProjectInfo.EbookUser.ToString().Trim(), objProjectInfo.EbookPassword.ToString().Trim(), objProjectInfo.EbookDatabase.Trim())

                Else

                    ConnectionString = String.Format("Persist Security Info=False; Integrated Security=True; Initial Catalog={0}; Server={1}", objProjectInfo.EbookDatabase.ToString().Trim(), objProjectInfo.EbookServer.ToString().Trim())

                End If

                ' The string is returned only after a test connection succeeds, so a caller never
                ' receives a string that failed this check.
                Dim bolValidConn As Boolean = DataAccess.SqlHelper.VerifyDatabaseConnection(ConnectionString)

                If bolValidConn = False Then

                    Throw New Exception(String.Format("No fue posible contectarse al proyecto especificado: {0}", ProjectId))

                End If

                Return ConnectionString

            Catch ex As Exception
                ' Every failure inside the Try, the Throw statements above included, leaves as a
                ' new Exception whose message starts with "VerificationProject:". In the Get*
                ' routines that message becomes the ERROR text.
                Throw New Exception(String.Format("VerificationProject:{0}", ex.Message))
            End Try

        End Function

#Region "Proceso de Unificacion de Polizas"
        ''' <summary>
        ''' Rebuilds the target's policy rows for one month. It calls the delete for the book, month
        ''' and year, merges the "Epoliza" rows of each source project, renumbers the policy folios
        ''' within the period, records the folio count on the period's matricula row and
        ''' bulk-inserts the result. Project is the target and Projects lists the sources.
        ''' </summary>
        Public Sub GetPoliza(CallBack As BackgroundTask.CLS_BackgroundCallBack, YearProcess As String, MonthProcess As String, Projects As List(Of String), Project As String)

            Try

                Dim dalMaster As New CLS_ConsolidaNASADAL()

                CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo With {
                                .StepCustom = "BEGIN"
                            })

                ' Runs first so that the target's settings in [GLOBAL].CONFIG are in place before
                ' anything below reads or writes data.
                VerifySelectProject(Project)

                ' The period key is the third and fourth characters of YearProcess followed by the
                ' month padded to two digits. For example, "2024" and "3" give "2403"; Mid is
                ' one-based.
                Dim MatriculaProcess As String = String.Format("{0}{1}", Mid(YearProcess, 3, 2), MonthProcess.PadLeft(2, "0"c))

                'Obtener el Id de Las tablas operativas segun el sistema al que pertenece
                Dim objCls_AccountingSystemBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_AccountingSystemBAL()
                Dim objCls_AccountingSystemInfo As New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_AccountingSystemInfo()
                ' The "SINF" accounting system supplies the capture id used to find the matricula
                ' row and the book id (Cve_bloq) stamped on every inserted policy.
                objCls_AccountingSystemInfo = objCls_AccountingSystemBAL.GetEntityObjects("SINF")

                Dim IdCapturaContable As Integer = objCls_AccountingSystemInfo.IdCapturaContable
                Dim Cve_bloq As Integer = objCls_AccountingSystemInfo.IdBookPolizas

                'eliminar polizas a importar 
                dalMaster.DeletePolicesProcesss(Cve_bloq, MonthProcess, YearProcess)

                Dim matricula As DataTable = dalMaster.GetMatriculaProcess(IdCapturaContable, MatriculaProcess)

                ' obtenSiguienteFolioPoliza is called only when the lookup finds no matricula row
                ' for this capture id and period. The same lookup is repeated after the rows are
                ' built, and the folio count is recorded only if a row is found then.
                If matricula.Rows.Count = 0 Then

                    Dim dal As New BusinessLayer.CLS_ImportaPolizaBAL()
                    dal.obtenSiguienteFolioPoliza(YearProcess, MonthProcess, IdCapturaContable)

                End If

                ' Month and year are passed to SetVariablesProcess before the per-project reads
                ' start.
                dalMaster.SetVariablesProcess(MonthProcess, "Mesproceso")
                dalMaster.SetVariablesProcess(YearProcess, "AnioProceso")

                Dim ProjectName As String = String.Empty

                Dim GralTable As New DataTable()

                ' Sources are read in list order. An empty list leaves GralTable without rows, so
                ' nothing is inserted and the run still ends with FINISHED. An unknown or
                ' unreachable source throws from VerificationProject and ends the run after the
                ' delete above but before any insert.
                For Each prj As String In Projects

                    ' ProjectName receives the connection string VerificationProject returns, and
                    ' GetPolices gets it together with prj.
                    ProjectName = VerificationProject(prj)

                    '--getPolizas
                    GralTable.Merge(dalMaster.GetPolices("Epoliza", YearProcess, MonthProcess, prj, ProjectName))

                Next

                '--Polizas
                If GralTable.Rows.Count > 0 Then

                    ' TableTemp has the target's "epoliza" structure. Every column name assigned
                    ' below must exist in it, or the DataRow indexer throws ArgumentException and
                    ' the run ends with ERROR.
                    Dim TableTemp As DataTable = dalMaster.GetStructureTable("epoliza")

                    Dim FolAsent As Integer = 0
                    Dim FolAux As Integer = 0
                    Dim FolPoliza As Integer = 0
                    Dim Count As Integer = 1
                    Dim FolPol As String = String.Empty

                    For Each r As DataRow In GralTable.Rows

                        ' Progress is Count*100/total rounded by CInt. For example, row 3 of 8
                        ' gives 37.5, which CInt rounds to 38 because it rounds halves to the even
                        ' integer.
                        CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo With {
                                .StepCustom = "PROGRESS",
                                .MssgGral = "Exportando Polizas",
                                .MssgDet = String.Format("Procesando....... {0} de {1}", Count, GralTable.Rows.Count),
                                .IntValue = CInt(((Count * 100) / GralTable.Rows.Count))
                        })

                        ' Pauses the worker thread at least one millisecond per row, so the run
                        ' time grows with the row count.
                        Threading.Thread.Sleep(1)

                        Dim NewRow As DataRow = TableTemp.NewRow()

                        NewRow("Cve_bloq") = Cve_bloq
                        ' Now() is evaluated per row, so rows of one run can carry slightly
                        ' different FHA_ALTA values.
                        NewRow("FHA_ALTA") = Now()
                        NewRow("USUARIO") = [GLOBAL].gUsuario.Login
                        NewRow("NUMDOCPADRE") = 0
                        NewRow("BLQPADRE") = 0
                        NewRow("CONT_ENC") = 1

                        ' FolPoliza advances only when the source folio differs from the previous
                        ' row's folio, so consecutive rows of one source policy share a new folio.
                        ' Source folios A, A, B, A give 1, 1, 2, 3, because the check compares
                        ' only with the row before.
                        If Not FolPol.Equals(r("FolioPoliza").ToString().Trim()) Then

                            FolPol = r("FolioPoliza").ToString().Trim()
                            FolPoliza += 1

                        End If

                        ' The new folio is the period key followed by the counter padded to five
                        ' digits; for example, "2403" and 12 give "240300012". The source folio is
                        ' kept in FolioPolizaOriginal.
                        NewRow("FolioPoliza") = String.Format("{0}{1}", MatriculaProcess, FolPoliza.ToString.PadLeft(5, "0"c))
                        NewRow("FolioPolizaOriginal") = r("FolioPoliza")
                        ' CveEmpresa takes the source column named "item", which GetPolices must
                        ' return along with every other column copied here.
                        NewRow("CveEmpresa") = r("item")
                        NewRow("MesProceso") = r("MesProceso")
                        NewRow("AnioProceso") = r("AnioProceso")
                        NewRow("IdCapturaContable") = IdCapturaContable
                        NewRow("CveBusqueda1") = r("CveBusqueda1")
                        NewRow("CveBusqueda2") = r("CveBusqueda2")
                        NewRow("Estatus") = r("Estatus")
                        NewRow("CveCtaContable") = r("CveCtaContable")
                        NewRow("CveDepartamento") = r("CveDepartamento")
                        NewRow("SerieReferencia") = r("SerieReferencia")
                        NewRow("EstatusDet") = r("EstatusDet")
                        NewRow("TipoMovimiento") = r("TipoMovimiento")
                        NewRow("CveFlujo") = r("CveFlujo")
                        NewRow("RFCxml") = r("RFCxml")
                        NewRow("versPoliza") = r("versPoliza")
                        NewRow("Moneda") = r("Moneda")
                        NewRow("DescripCuenta") = r("DescripCuenta")
                        NewRow("ReferenciaMovto") = r("ReferenciaMovto")
                        NewRow("ReferPoliza") = r("ReferPoliza")
                        NewRow("UUIDxml") = r("UUIDxml")
                        NewRow("FechaPoliza") = r("FechaPoliza")
                        NewRow("FechaMovto") = r("FechaMovto")
                        NewRow("FechaDocumento") = r("FechaDocumento")
                        NewRow("NumPoliza") = r("NumPoliza")
                        NewRow("NumMovimiento") = r("NumMovimiento")
                        NewRow("Cargo") = r("Cargo")
                        NewRow("Credito") = r("Credito")
                        NewRow("NumReferencia") = r("NumReferencia")
                        NewRow("MesSinfExport") = r("MesSinfExport")
                        NewRow("IdProcesoImportacion") = r("IdProcesoImportacion")
                        NewRow("Paridad") = r("Paridad")

                        TableTemp.Rows.Add(NewRow)
                        Count += 1

                    Next

                    ' GralTable is cleared and replaced by a new matricula lookup, which sees any
                    ' row added at the start of the run. FolPoliza now holds the number of folio
                    ' runs, which is also the last folio issued.
                    GralTable.Clear()
                    GralTable = dalMaster.GetMatriculaProcess(IdCapturaContable, MatriculaProcess)

                    If GralTable.Rows.Count > 0 Then

                        ' The CVE_ENC of the first matricula row identifies the row that receives
                        ' the folio count.
                        dalMaster.SetMatriculaProcess(GralTable.Rows(0).Item("CVE_ENC"), FolPoliza)

                    End If

                    ' NUM_DOC numbering comes after every row exists, so each row gets exactly one
                    ' number before BulkIns writes "ePoliza".
                    TableTemp = SetTable(TableTemp, "epoliza")
                    dalMaster.BulkIns("ePoliza", TableTemp)

                End If

                ' Reached only when every step above succeeded. Any exception skips it and is
                ' reported as ERROR with its message instead of being rethrown.
                CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo With {
                                .StepCustom = "FINISHED"
                                })

            Catch ex As Exception

                CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo With {
                                .StepCustom = "ERROR",
                                .MssgError = ex.Message
                                })

            End Try

        End Sub
#End Region


        ''' <summary>
        ''' Replaces one year's balances in the target with one row per account and department. Each
        ''' row sums the Saldo, MovMes and previous-year columns of every matching row from all
        ''' projects in that department.
        ''' </summary>
        Public Sub GetBalance(CallBack As BackgroundTask.CLS_BackgroundCallBack, YearProcess As String, Projects As List(Of String), Project As String)

            Try

                CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo With {
                                .StepCustom = "BEGIN"
                            })

                Dim dalMaster As New CLS_ConsolidaNASADAL()

                ' Must run before CLS_MAESTRA is built, because MAESTRA's connection string is
                ' read from [GLOBAL].CONFIG.SystemConnectionString, which this call sets.
                VerifySelectProject(Project)

                Dim maestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With
                {
                   .ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
                }

                ' The book id stamped on every balance row is looked up by the target table name
                ' "esaldo".
                Dim Cve_bloq As Integer = maestra.GetBookIdbyTableName("esaldo")

                ' Balances of YearProcess are cleared before any source is read. A later source
                ' failure still ends the run before any insert.
                dalMaster.DeleteBalance(YearProcess)

                Dim ProjectName As String = String.Empty

                Dim GralTable As New DataTable()
                For Each prj As String In Projects

                    ProjectName = VerificationProject(prj)

                    '-- Saldos
                    GralTable.Merge(dalMaster.GetBalanceProcess(YearProcess, ProjectName))

                Next

                If GralTable.Rows.Count > 0 Then

                    Dim TableTemp As DataTable = dalMaster.GetStructureTable("esaldo")

                    Dim FolAsent As Integer = 0
                    Dim FolAux As Integer = 0
                    Dim Count As Integer = 1

                    ' Accounts and departments are collected separately across all rows, so the
                    ' loops below try every account with every department and skip the pairs that
                    ' have no rows. For example, 3 accounts and 4 departments mean 12 Select
                    ' calls, and only the pairs that are present produce a row.
                    Dim Cuentas As List(Of String) = (From codigo In GralTable Select codigo.Field(Of String)("cveCtaContable")).Distinct().ToList()
                    Dim Departamentos As List(Of String) = (From codigo In GralTable Select codigo.Field(Of String)("CveDepartamento")).Distinct().ToList()

                    For Each cta As String In Cuentas

                        ' Progress counts accounts, not output rows, because Count advances once
                        ' per account.
                        CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo With {
                                .StepCustom = "PROGRESS",
                                .MssgGral = "Exportando Saldo",
                                .MssgDet = String.Format("Procesando....... {0} de {1}", Count, Cuentas.Count),
                                .IntValue = CInt(((Count * 100) / Cuentas.Count))
                        })

                        Threading.Thread.Sleep(1)

                        ' One row is created per department of the account, so the departments of
                        ' an account keep their own rows.

                        For Each dep As String In Departamentos

                            Dim views As DataRow() = GralTable.[Select](String.Format("cveCtaContable = '{0}' AND CveDepartamento = '{1}'", cta, dep))
                            If (views.Length = 0) Then
                                Continue For
                            End If
                            ' The new row's Saldo, MovMes and previous-year columns start at their
                            ' column defaults, DBNull unless a default is set, and the sums below
                            ' read DBNull as zero on the first pass.
                            Dim NewRow As DataRow = TableTemp.NewRow()

                            Dim r As DataRow
                            For Each r In views

                                ' Key and text columns are overwritten by each matching row, so
                                ' the last row Select returns supplies them; only the numeric
                                ' columns accumulate.
                                NewRow("Cve_bloq") = Cve_bloq
                                NewRow("FHA_ALTA") = Now()
                                NewRow("USUARIO") = [GLOBAL].gUsuario.Login
                                NewRow("NUMDOCPADRE") = 0
                                NewRow("BLQPADRE") = 0
                                NewRow("CONT_ENC") = 1
                                NewRow("CveAnioEjer") = r("CveAnioEjer")
                                NewRow("TipoInfo") = r("TipoInfo")
                                NewRow("CveCtaContable") = r("CveCtaContable")
                                NewRow("CveDepartamento") = r("CveDepartamento")
                                NewRow("DescripCuenta") = r("DescripCuenta")
                                NewRow("DescripDepto") = r("DescripDepto")
                                ' A DBNull on either side counts as 0 before the Decimal addition.
                                ' For example, Saldo00 values of 100.50, DBNull and 20 from three
                                ' projects sum to 120.50.
                                NewRow("Saldo00") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("Saldo00")), NewRow("Saldo00"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("Saldo00")), r("Saldo00"), 0))
                                NewRow("Saldo01") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("Saldo01")), NewRow("Saldo01"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("Saldo01")), r("Saldo01"), 0))
                                NewRow("Saldo02") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("Saldo02")), NewRow("Saldo02"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("Saldo02")), r("Saldo02"), 0))
                                NewRow("Saldo03") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("Saldo03")), NewRow("Saldo03"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("Saldo03")), r("Saldo03"), 0))
                                NewRow("Saldo04") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("Saldo04")), NewRow("Saldo04"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("Saldo04")), r("Saldo04"), 0))
                                NewRow("Saldo05") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("Saldo05")), NewRow("Saldo05"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("Saldo05")), r("Saldo05"), 0))
                                NewRow("Saldo06") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("Saldo06")), NewRow("Saldo06"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("Saldo06")), r("Saldo06"), 0))
                                NewRow("Saldo07") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("Saldo07")), NewRow("Saldo07"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("Saldo07")), r("Saldo07"), 0))
                                NewRow("Saldo08") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("Saldo08")), NewRow("Saldo08"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("Saldo08")), r("Saldo08"), 0))
                                NewRow("Saldo09") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("Saldo09")), NewRow("Saldo09"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("Saldo09")), r("Saldo09"), 0))
                                NewRow("Saldo10") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("Saldo10")), NewRow("Saldo10"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("Saldo10")), r("Saldo10"), 0))
                                NewRow("Saldo11") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("Saldo11")), NewRow("Saldo11"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("Saldo11")), r("Saldo11"), 0))
                                NewRow("Saldo12") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("Saldo12")), NewRow("Saldo12"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("Saldo12")), r("Saldo12"), 0))

                                NewRow("MovMes00") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("MovMes00")), NewRow("MovMes00"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("MovMes00")), r("MovMes00"), 0))
                                NewRow("MovMes01") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("MovMes01")), NewRow("MovMes01"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("MovMes01")), r("MovMes01"), 0))
                                NewRow("MovMes02") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("MovMes02")), NewRow("MovMes02"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("MovMes02")), r("MovMes02"), 0))
                                NewRow("MovMes03") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("MovMes03")), NewRow("MovMes03"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("MovMes03")), r("MovMes03"), 0))
                                NewRow("MovMes04") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("MovMes04")), NewRow("MovMes04"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("MovMes04")), r("MovMes04"), 0))
                                NewRow("MovMes05") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("MovMes05")), NewRow("MovMes05"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("MovMes05")), r("MovMes05"), 0))
                                NewRow("MovMes06") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("MovMes06")), NewRow("MovMes06"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("MovMes06")), r("MovMes06"), 0))
                                NewRow("MovMes07") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("MovMes07")), NewRow("MovMes07"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("MovMes07")), r("MovMes07"), 0))
                                NewRow("MovMes08") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("MovMes08")), NewRow("MovMes08"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("MovMes08")), r("MovMes08"), 0))
                                NewRow("MovMes09") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("MovMes09")), NewRow("MovMes09"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("MovMes09")), r("MovMes09"), 0))
                                NewRow("MovMes10") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("MovMes10")), NewRow("MovMes10"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("MovMes10")), r("MovMes10"), 0))
                                NewRow("MovMes11") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("MovMes11")), NewRow("MovMes11"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("MovMes11")), r("MovMes11"), 0))
                                NewRow("MovMes12") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("MovMes12")), NewRow("MovMes12"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("MovMes12")), r("MovMes12"), 0))
                                ' The previous-year October, November and December balances are
                                ' summed the same way as the monthly columns.
                                NewRow("SaldoOCTAnt") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("SaldoOCTAnt")), NewRow("SaldoOCTAnt"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("SaldoOCTAnt")), r("SaldoOCTAnt"), 0))
                                NewRow("SaldoNOVAnt") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("SaldoNOVAnt")), NewRow("SaldoNOVAnt"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("SaldoNOVAnt")), r("SaldoNOVAnt"), 0))
                                NewRow("SaldoDICAnt") = Convert.ToDecimal(IIf(Not DBNull.Value.Equals(NewRow("SaldoDICAnt")), NewRow("SaldoDICAnt"), 0)) + Convert.ToDecimal(IIf(Not DBNull.Value.Equals(r("SaldoDICAnt")), r("SaldoDICAnt"), 0))

                            Next
                            ' The row is added only after all matching source rows are folded in,
                            ' giving one row per account and department pair that has data.
                            TableTemp.Rows.Add(NewRow)

                        Next

                        Count += 1

                    Next

                    ' SetTable numbers the esaldo rows in NUM_DOC and BulkIns then writes them.
                    ' When GralTable has no rows, both calls are skipped and the year stays empty
                    ' after the delete.
                    TableTemp = SetTable(TableTemp, "esaldo")
                    dalMaster.BulkIns("esaldo", TableTemp)

                End If

                CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo With {
                                .StepCustom = "FINISHED"
                                })

            Catch ex As Exception

                CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo With {
                                .StepCustom = "ERROR",
                                .MssgError = ex.Message
                                })

            End Try

        End Sub


        ''' <summary>
        ''' Rebuilds the target's account catalog "eCuentaContable". The table is emptied, the
        ''' catalogs of all source projects are merged, and one row is written per distinct account
        ''' key, copied from the first row that matches it. DBNull text columns become empty strings
        ''' and DBNull numeric columns become 0, so the copied columns never receive null.
        ''' </summary>
        Public Sub GetAccount(CallBack As BackgroundTask.CLS_BackgroundCallBack, Projects As List(Of String), Project As String)

            Try

                CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo With {
                                .StepCustom = "BEGIN"
                            })

                Dim dalMaster As New CLS_ConsolidaNASADAL()

                VerifySelectProject(Project)

                Dim maestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With
                {
                   .ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
                }
                Dim HeaderTableName As String = maestra.GetHeaderTableName("eCuentaContable")
                Dim Cve_bloq As Integer = maestra.GetBookIdbyTableName("eCuentaContable")

                Dim errores As New Text.StringBuilder()

                ' The delete comes before any source is read, so a later failure ends the run
                ' after it.
                dalMaster.DeleteTable("eCuentaContable")

                Dim ProjectName As String = String.Empty

                Dim GralTable As New DataTable()

                For Each prj As String In Projects

                    ' As in the other routines, the returned connection string, not a name, is
                    ' what GetDataTable receives.
                    ProjectName = VerificationProject(prj)

                    '-- Catalogo Cuentas Contables
                    GralTable.Merge(dalMaster.GetDataTable("eCuentaContable", ProjectName))

                Next

                If GralTable.Rows.Count > 0 Then

                    Dim TableTemp As DataTable = dalMaster.GetStructureTable("eCuentaContable")
                    Dim views As DataRow()

                    ' Duplicate account keys across projects collapse here, so an account present
                    ' in several sources is written once.
                    Dim Cuentas As List(Of String) = (From codigo In GralTable Select codigo.Field(Of String)("cveCtaContable")).Distinct().ToList()

                    Dim Count As Integer = 1
                    For Each CtaContable As String In Cuentas

                        CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo With {
                                .StepCustom = "PROGRESS",
                                .MssgGral = "Exportando CuentasContables",
                                .MssgDet = String.Format("Procesando....... {0} de {1}", Count, Cuentas.Count),
                                .IntValue = CInt(((Count * 100) / Cuentas.Count))
                        })

                        Threading.Thread.Sleep(1)

                        Dim NewRow As DataRow = TableTemp.NewRow()

                        ' views(0) is the first matching row Select returns; the values of later
                        ' duplicates from other projects are not used.
                        views = GralTable.[Select](String.Format("cveCtaContable = '{0}'", CtaContable))

                        If (views.Length = 0) Then
                        Else

                            NewRow("Cve_bloq") = Cve_bloq
                            NewRow("FHA_ALTA") = Now()
                            NewRow("USUARIO") = [GLOBAL].gUsuario.Login
                            NewRow("NUMDOCPADRE") = 0
                            NewRow("BLQPADRE") = 0
                            NewRow("CONT_ENC") = 1
                            ' Each column maps DBNull to String.Empty, or to 0 for EsDolares,
                            ' TipoCuenta, NivelSum and IdCuentaPadre.
                            NewRow("CveCtaContable") = IIf(Not DBNull.Value.Equals(views(0)("CveCtaContable")), views(0)("CveCtaContable"), String.Empty)
                            NewRow("CategoriaCuenta") = IIf(Not DBNull.Value.Equals(views(0)("CategoriaCuenta")), views(0)("CategoriaCuenta"), String.Empty)
                            NewRow("CodAgrupacionSAT") = IIf(Not DBNull.Value.Equals(views(0)("CodAgrupacionSAT")), views(0)("CodAgrupacionSAT"), String.Empty)
                            NewRow("CodigoBancoSAT") = IIf(Not DBNull.Value.Equals(views(0)("CodigoBancoSAT")), views(0)("CodigoBancoSAT"), String.Empty)
                            NewRow("CtaBeneficiario") = IIf(Not DBNull.Value.Equals(views(0)("CtaBeneficiario")), views(0)("CtaBeneficiario"), String.Empty)
                            NewRow("Nivel1") = IIf(Not DBNull.Value.Equals(views(0)("Nivel1")), views(0)("Nivel1"), String.Empty)
                            NewRow("Nivel2") = IIf(Not DBNull.Value.Equals(views(0)("Nivel2")), views(0)("Nivel2"), String.Empty)
                            NewRow("Nivel3") = IIf(Not DBNull.Value.Equals(views(0)("Nivel3")), views(0)("Nivel3"), String.Empty)
                            NewRow("Nivel4") = IIf(Not DBNull.Value.Equals(views(0)("Nivel4")), views(0)("Nivel4"), String.Empty)
                            NewRow("Nivel5") = IIf(Not DBNull.Value.Equals(views(0)("Nivel5")), views(0)("Nivel5"), String.Empty)
                            NewRow("Nivel6") = IIf(Not DBNull.Value.Equals(views(0)("Nivel6")), views(0)("Nivel6"), String.Empty)
                            NewRow("Nivel7") = IIf(Not DBNull.Value.Equals(views(0)("Nivel7")), views(0)("Nivel7"), String.Empty)
                            NewRow("Nivel8") = IIf(Not DBNull.Value.Equals(views(0)("Nivel8")), views(0)("Nivel8"), String.Empty)
                            NewRow("CveCtaEquivalencia") = IIf(Not DBNull.Value.Equals(views(0)("CveCtaEquivalencia")), views(0)("CveCtaEquivalencia"), String.Empty)
                            NewRow("CveCtaComplementaria") = IIf(Not DBNull.Value.Equals(views(0)("CveCtaComplementaria")), views(0)("CveCtaComplementaria"), String.Empty)
                            NewRow("Descripcion") = IIf(Not DBNull.Value.Equals(views(0)("Descripcion")), views(0)("Descripcion"), String.Empty)
                            NewRow("TextoNivel1") = IIf(Not DBNull.Value.Equals(views(0)("TextoNivel1")), views(0)("TextoNivel1").ToString(), String.Empty)
                            NewRow("TextoNivel2") = IIf(Not DBNull.Value.Equals(views(0)("TextoNivel2")), views(0)("TextoNivel2"), String.Empty)
                            NewRow("TextoNivel3") = IIf(Not DBNull.Value.Equals(views(0)("TextoNivel3")), views(0)("TextoNivel3"), String.Empty)
                            NewRow("TextoNivel4") = IIf(Not DBNull.Value.Equals(views(0)("TextoNivel4")), views(0)("TextoNivel4"), String.Empty)
                            NewRow("TextoNivel5") = IIf(Not DBNull.Value.Equals(views(0)("TextoNivel5")), views(0)("TextoNivel5"), String.Empty)
                            NewRow("TextoNivel6") = IIf(Not DBNull.Value.Equals(views(0)("TextoNivel6")), views(0)("TextoNivel6"), String.Empty)
                            NewRow("TextoNivel7") = IIf(Not DBNull.Value.Equals(views(0)("TextoNivel7")), views(0)("TextoNivel7"), String.Empty)
                            NewRow("TextoNivel8") = IIf(Not DBNull.Value.Equals(views(0)("TextoNivel8")), views(0)("TextoNivel8"), String.Empty)
                            NewRow("EsDolares") = IIf(Not DBNull.Value.Equals(views(0)("EsDolares")), views(0)("EsDolares"), 0)
                            NewRow("TipoCuenta") = IIf(Not DBNull.Value.Equals(views(0)("TipoCuenta")), views(0)("TipoCuenta"), 0)
                            NewRow("NivelSum") = IIf(Not DBNull.Value.Equals(views(0)("NivelSum")), views(0)("NivelSum"), 0)
                            NewRow("IdCuentaPadre") = IIf(Not DBNull.Value.Equals(views(0)("IdCuentaPadre")), views(0)("IdCuentaPadre"), 0)

                            TableTemp.Rows.Add(NewRow)
                            ' Count advances only when a row is written, so progress counts
                            ' written accounts.
                            Count += 1

                        End If

                    Next

                    ' NUM_DOC is assigned to the finished catalog rows before BulkIns writes
                    ' "eCuentaContable".
                    TableTemp = SetTable(TableTemp, "eCuentaContable")
                    dalMaster.BulkIns("eCuentaContable", TableTemp)

                End If

                CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo With {
                                .StepCustom = "FINISHED"
                                })

            Catch ex As Exception

                CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo With {
                                .StepCustom = "ERROR",
                                .MssgError = ex.Message
                                })

            End Try

        End Sub

#Region "Proceso de Unificacion de de Catalogo de Cuentas x Depto"

        ''' <summary>
        ''' Follows the same flow as GetAccount for "eDepartamentoContable": the table is emptied,
        ''' source tables are merged, and rows are grouped by cveCtaContable alone. Each account key
        ''' therefore yields one row, taken from its first matching source row. The source table
        ''' must carry the same columns as the account catalog, or the indexer throws and ERROR is
        ''' reported.
        ''' </summary>
        Public Sub GetAccountDep(CallBack As BackgroundTask.CLS_BackgroundCallBack, Projects As List(Of String), Project As String)

            Try
                CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo With {
                                .StepCustom = "BEGIN"
                            })

                Dim dalMaster As New CLS_ConsolidaNASADAL()

                VerifySelectProject(Project)

                Dim maestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With
                {
                   .ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
                }
                Dim HeaderTableName As String = maestra.GetHeaderTableName("eDepartamentoContable")
                Dim Cve_bloq As Integer = maestra.GetBookIdbyTableName("eDepartamentoContable")

                ' The delete precedes the source reads, so a source failure ends the run after it.
                dalMaster.DeleteTable("eDepartamentoContable")

                Dim ProjectName As String = String.Empty

                Dim GralTable As New DataTable()

                For Each prj As String In Projects

                    ProjectName = VerificationProject(prj)

                    GralTable.Merge(dalMaster.GetDataTable("eDepartamentoContable", ProjectName))

                Next

                If GralTable.Rows.Count > 0 Then

                    Dim TableTemp As DataTable = dalMaster.GetStructureTable("eDepartamentoContable")

                    Dim views As DataRow()

                    ' The grouping key is the account key only, so department rows that share an
                    ' account key are reduced to one output row.
                    Dim Cuentas As List(Of String) = (From codigo In GralTable Select codigo.Field(Of String)("cveCtaContable")).Distinct().ToList()

                    Dim Count As Integer = 1
                    For Each CtaContable As String In Cuentas

                        CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo With {
                                            .StepCustom = "PROGRESS",
                                            .MssgGral = "Exportando DepartamentoContables",
                                            .MssgDet = String.Format("Procesando....... {0} de {1}", Count, Cuentas.Count),
                                            .IntValue = CInt(((Count * 100) / Cuentas.Count))
                                        })

                        Threading.Thread.Sleep(1)

                        Dim NewRow As DataRow = TableTemp.NewRow()

                        ' As in GetAccount, the filter selects by account key only, and views(0)
                        ' supplies every copied value.
                        views = GralTable.[Select](String.Format("cveCtaContable = '{0}'", CtaContable))

                        If (views.Length = 0) Then
                        Else

                            NewRow("Cve_bloq") = Cve_bloq
                            NewRow("FHA_ALTA") = Now()
                            NewRow("USUARIO") = [GLOBAL].gUsuario.Login
                            NewRow("NUMDOCPADRE") = 0
                            NewRow("BLQPADRE") = 0
                            NewRow("CONT_ENC") = 1
                            NewRow("CveCtaContable") = IIf(Not DBNull.Value.Equals(views(0)("CveCtaContable")), views(0)("CveCtaContable"), String.Empty)
                            NewRow("CategoriaCuenta") = IIf(Not DBNull.Value.Equals(views(0)("CategoriaCuenta")), views(0)("CategoriaCuenta"), String.Empty)
                            NewRow("CodAgrupacionSAT") = IIf(Not DBNull.Value.Equals(views(0)("CodAgrupacionSAT")), views(0)("CodAgrupacionSAT"), String.Empty)
                            NewRow("CodigoBancoSAT") = IIf(Not DBNull.Value.Equals(views(0)("CodigoBancoSAT")), views(0)("CodigoBancoSAT"), String.Empty)
                            NewRow("CtaBeneficiario") = IIf(Not DBNull.Value.Equals(views(0)("CtaBeneficiario")), views(0)("CtaBeneficiario"), String.Empty)
                            NewRow("Nivel1") = IIf(Not DBNull.Value.Equals(views(0)("Nivel1")), views(0)("Nivel1"), String.Empty)
                            NewRow("Nivel2") = IIf(Not DBNull.Value.Equals(views(0)("Nivel2")), views(0)("Nivel2"), String.Empty)
                            NewRow("Nivel3") = IIf(Not DBNull.Value.Equals(views(0)("Nivel3")), views(0)("Nivel3"), String.Empty)
                            NewRow("Nivel4") = IIf(Not DBNull.Value.Equals(views(0)("Nivel4")), views(0)("Nivel4"), String.Empty)
                            NewRow("Nivel5") = IIf(Not DBNull.Value.Equals(views(0)("Nivel5")), views(0)("Nivel5"), String.Empty)
                            NewRow("Nivel6") = IIf(Not DBNull.Value.Equals(views(0)("Nivel6")), views(0)("Nivel6"), String.Empty)
                            NewRow("Nivel7") = IIf(Not DBNull.Value.Equals(views(0)("Nivel7")), views(0)("Nivel7"), String.Empty)
                            NewRow("Nivel8") = IIf(Not DBNull.Value.Equals(views(0)("Nivel8")), views(0)("Nivel8"), String.Empty)
                            NewRow("CveCtaEquivalencia") = IIf(Not DBNull.Value.Equals(views(0)("CveCtaEquivalencia")), views(0)("CveCtaEquivalencia"), String.Empty)
                            NewRow("CveCtaComplementaria") = IIf(Not DBNull.Value.Equals(views(0)("CveCtaComplementaria")), views(0)("CveCtaComplementaria"), String.Empty)
                            NewRow("Descripcion") = IIf(Not DBNull.Value.Equals(views(0)("Descripcion")), views(0)("Descripcion"), String.Empty)
                            NewRow("TextoNivel1") = IIf(Not DBNull.Value.Equals(views(0)("TextoNivel1")), views(0)("TextoNivel1").ToString(), String.Empty)
                            NewRow("TextoNivel2") = IIf(Not DBNull.Value.Equals(views(0)("TextoNivel2")), views(0)("TextoNivel2"), String.Empty)
                            NewRow("TextoNivel3") = IIf(Not DBNull.Value.Equals(views(0)("TextoNivel3")), views(0)("TextoNivel3"), String.Empty)
                            NewRow("TextoNivel4") = IIf(Not DBNull.Value.Equals(views(0)("TextoNivel4")), views(0)("TextoNivel4"), String.Empty)
                            NewRow("TextoNivel5") = IIf(Not DBNull.Value.Equals(views(0)("TextoNivel5")), views(0)("TextoNivel5"), String.Empty)
                            NewRow("TextoNivel6") = IIf(Not DBNull.Value.Equals(views(0)("TextoNivel6")), views(0)("TextoNivel6"), String.Empty)
                            NewRow("TextoNivel7") = IIf(Not DBNull.Value.Equals(views(0)("TextoNivel7")), views(0)("TextoNivel7"), String.Empty)
                            NewRow("TextoNivel8") = IIf(Not DBNull.Value.Equals(views(0)("TextoNivel8")), views(0)("TextoNivel8"), String.Empty)
                            NewRow("EsDolares") = IIf(Not DBNull.Value.Equals(views(0)("EsDolares")), views(0)("EsDolares"), 0)
                            NewRow("TipoCuenta") = IIf(Not DBNull.Value.Equals(views(0)("TipoCuenta")), views(0)("TipoCuenta"), 0)
                            NewRow("NivelSum") = IIf(Not DBNull.Value.Equals(views(0)("NivelSum")), views(0)("NivelSum"), 0)
                            NewRow("IdCuentaPadre") = IIf(Not DBNull.Value.Equals(views(0)("IdCuentaPadre")), views(0)("IdCuentaPadre"), 0)

                            TableTemp.Rows.Add(NewRow)
                            ' Count advances only for written rows, matching the progress total of
                            ' distinct account keys.
                            Count += 1

                        End If

                    Next

                    ' NUM_DOC numbering precedes BulkIns into "eDepartamentoContable".
                    TableTemp = SetTable(TableTemp, "eDepartamentoContable")
                    dalMaster.BulkIns("eDepartamentoContable", TableTemp)

                End If

                CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo With {
                                    .StepCustom = "FINISHED"
                                })

            Catch ex As Exception

                ' The ERROR event carries only ex.Message; for source lookup problems that message
                ' begins with "VerificationProject:".
                CallBack.FireEvent(New BackgroundTask.CLS_BackgroundResponseInfo With {
                                .StepCustom = "ERROR",
                                .MssgError = ex.Message
                            })

            End Try

        End Sub

#End Region

    End Class
End Namespace
