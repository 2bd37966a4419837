' Reads and changes the cheque rows of the book named by BookName, and the entry lines of book
' cxpDB00PO14 that are linked to a cheque through Folio14. Every method first turns a book key
' into a physical table name with GetHeaderTableName, then builds SQL text and runs it through
' SqlHelper on SystemConnectionString. Every statement filters num_doc > 0, so rows whose num_doc
' has been negated by BorraPolizaTemporal drop out of all later reads and writes. States18 moves a
' cheque between lists: unposted rows have it null or empty, MarcaChequeContabilizado sets it to
' 'CONTA', and the consecutive report also reads 'CANCE'.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation

Namespace DataLayer
Public Class CLS_ImprimeContabilizChequeDAL

    ''' <summary>
    ''' Book key, not a table name: it is resolved to the physical table at every call, so each
    ''' method sees the current mapping.
    ''' </summary>
    Public Const BookName As String = "cxpDB00PT18"

    ''' <summary>
    ''' Returns every column of the unposted cheques for one account and one chequera. Unposted
    ''' means States18 is NULL or an empty string, and both are tested because either can mark a
    ''' cheque not yet posted.
    ''' </summary>
    Public Shared Function GetChequesSinContabilizarDeChequera(ByVal CveCuentaChequera As String, ByVal IdChequera As Integer) As DataTable

        Try
            Dim HeaderNameTable As String = DataLayer.Functions.GetHeaderTableName(BookName, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Dim sql As String = ""
            sql = "SELECT * FROM " & HeaderNameTable
            ' Only the string key has its quotes doubled, so AB'1 is sent as 'AB''1'. IdChequera
            ' is an Integer and is appended as bare digits.
            sql += " WHERE CveBan18 = '" & Replace(CveCuentaChequera, "'", "''") & "' AND IdChequera18=" & IdChequera
            sql += " AND (States18 is null or States18 = '')"
            ' Rows with num_doc at zero or below are logically deleted and are kept out of every
            ' query in this class.
            sql += " AND num_doc > 0"

            Dim Res As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Return Res

        Catch ex As Exception
            Dim msgErr As String = String.Format("CLS_ImprimeContabilizChequeDAL.GetChequesChequera: {0}", ex.Message)
            Console.WriteLine(msgErr)
            ' The new exception keeps only the prefixed message, so callers can't see the original
            ' exception's type or stack trace.
            Throw New Exception(msgErr)
        End Try
    End Function


    ''' <summary>
    ''' Returns the NUM_DOC of an unposted cheque matching account, chequera, exact amount and
    ''' NumPol18. Returns an empty string when nothing matches.
    ''' </summary>
    Public Shared Function GetChequesSinContabilizarDeChequeraByVal(ByVal CveCuentaChequera As String, ByVal IdChequera As Integer,
                                                               ByVal Import As Double, ByVal NumPol As Integer) As String
        Try

            Dim ChequeFolio As String = String.Empty
            Dim ChequeFolioDT As DataTable

            Dim HeaderNameTable As String = DataLayer.Functions.GetHeaderTableName(BookName, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Dim sql As String = ""
            sql = "SELECT NUM_DOC FROM " & HeaderNameTable
            sql += " WHERE CveBan18 = '" & Replace(CveCuentaChequera, "'", "''") & "' AND IdChequera18=" & IdChequera
            sql += " AND (States18 is null or States18 = '')"
            ' The amount is compared with =, so only a cheque whose stored Import18 equals the
            ' given amount exactly is found.
            sql += " AND  Import18 = " & Import
            sql += " AND  NumPol18 = " & NumPol
            sql += " AND num_doc > 0"

            ChequeFolioDT = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            If Not ChequeFolioDT Is Nothing Then
                ' With several matches only the first row's NUM_DOC is used, and because there is
                ' no ORDER BY the database decides which row that is.
                If ChequeFolioDT.Rows.Count > 0 Then
                    ChequeFolio = ChequeFolioDT(0)("NUM_DOC").ToString
                End If
            End If
            ' A null table gives String.Empty as well, so callers test for an empty string, not
            ' for Nothing.
            Return ChequeFolio
        Catch ex As Exception
            ' Errors are rethrown with a prefixed message, as in the other methods.
            Dim msgErr As String = String.Format("CLS_ImprimeContabilizChequeDAL.GetChequesSinContabilizarDeChequeraByVal: {0}", ex.Message)
            Console.WriteLine(msgErr)
            Throw New Exception(msgErr)
        End Try
    End Function

    ''' <summary>
    ''' Unposted cheques of every chequera, each with an extra CHEQUERA text column for display.
    ''' </summary>
    Public Shared Function GetChequesSinContabilizarTodasLasChequeras() As DataTable
        Try

            Dim HeaderNameTable As String = DataLayer.Functions.GetHeaderTableName(BookName, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Dim sql As String = ""
            ' STR pads the number on the left, and ltrim removes that padding. With idChequera18 =
            ' 3, DescripCveBAn = BANCO and CveBu118 = 01 the label is "[3]  BANCO  *01*". Under
            ' SQL Server's default settings a NULL in either text column makes the whole label
            ' NULL.
            sql = "SELECT *, '[' + ltrim(str(idChequera18)) + ']  ' + DescripCveBAn + '  *' + CveBu118 + '*' as CHEQUERA "
            sql += " FROM " & HeaderNameTable
            sql += " WHERE (States18 is null or States18 = '')"
            sql += " AND num_doc > 0"

            Dim Res As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Return Res

        Catch ex As Exception
            Dim msgErr As String = String.Format("CLS_ImprimeContabilizChequeDAL.GetChequesSinContabilizarTodasLasChequeras: {0}", ex.Message)
            Console.WriteLine(msgErr)
            Throw New Exception(msgErr)
        End Try
    End Function

    ''' <summary>
    ''' Posted cheques of every chequera. The label is built as in the unposted list, but with a
    ''' single space before the first asterisk.
    ''' </summary>
    Public Shared Function GetChequesContabilizadosTodasLasChequeras() As DataTable
        Try

            Dim HeaderNameTable As String = DataLayer.Functions.GetHeaderTableName(BookName, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Dim sql As String = ""
            sql = "SELECT *, '[' + ltrim(str(idChequera18)) + ']  ' + DescripCveBAn + ' *' + CveBu118 + '*' as CHEQUERA "
            sql += " FROM " & HeaderNameTable
            sql += " WHERE States18 = 'CONTA'"
            sql += " AND num_doc > 0"

            Dim Res As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Return Res

        Catch ex As Exception
            Dim msgErr As String = String.Format("CLS_ImprimeContabilizChequeDAL.GetChequesContabilizadosTodasLasChequeras: {0}", ex.Message)
            Console.WriteLine(msgErr)
            Throw New Exception(msgErr)
        End Try
    End Function

    ''' <summary>
    ''' Posted or cancelled cheques whose date falls between the two dates, with both ends included.
    ''' </summary>
    Public Shared Function GetChequesConsecutivo_Contabilizados_Cancelados(ByVal FhaInicial As Date, ByVal FhaFinal As Date) As DataTable

        Try
            Dim HeaderNameTable As String = DataLayer.Functions.GetHeaderTableName(BookName, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Dim sql As String = ""
            sql = "SELECT * FROM " & HeaderNameTable
            sql += " WHERE (States18 = 'CONTA' OR States18 = 'CANCE')"
            ' dateadd(dd, datediff(dd, 0, x), 0) cuts the time from FechaCheque, so a cheque
            ' written late on FhaFinal still passes the <= test. Both bounds are sent as
            ' month-first text literals.
            sql += " AND (dateadd(dd, datediff(dd, 0, FechaCheque), 0) >=  '" & Format(FhaInicial, "MM/dd/yyyy") & "'"
            sql += "     AND dateadd(dd, datediff(dd, 0, FechaCheque), 0) <=  '" & Format(FhaFinal, "MM/dd/yyyy") & "')"
            sql += " AND num_doc > 0"
            ' Sorting by bank description, then number, keeps each bank's cheques together in
            ' number order.
            sql += " ORDER BY DescripCveBan, NumCheque"

            Dim Res As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Return Res

        Catch ex As Exception
            Dim msgErr As String = String.Format("CLS_ImprimeContabilizChequeDAL.GetChequesConsecutivo_Contabilizados_Cancelados: {0}", ex.Message)
            Console.WriteLine(msgErr)
            Throw New Exception(msgErr)
        End Try
    End Function


    ''' <summary>
    ''' FolioPoliza is the value written by MarcaChequeContabilizado as nextFolioPoliza, so this
    ''' finds the cheque that a given poliza folio posted.
    ''' </summary>
    Public Shared Function GetChequePorFolioPoliza(ByVal FolioPoliza As Integer) As DataTable

        Try
            Dim HeaderNameTable As String = DataLayer.Functions.GetHeaderTableName(BookName, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Dim sql As String = ""
            sql = "SELECT * FROM " & HeaderNameTable
            sql += " WHERE FolioPoliza = " & FolioPoliza
            sql += " AND num_doc > 0"

            Dim Res As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Return Res

        Catch ex As Exception
            Dim msgErr As String = String.Format("CLS_ImprimeContabilizChequeDAL.GetChequePorFolioPoliza: {0}", ex.Message)
            Console.WriteLine(msgErr)
            Throw New Exception(msgErr)
        End Try
    End Function

    ''' <summary>
    ''' Every cheque of one account, whatever its chequera or status.
    ''' </summary>
    Public Shared Function GetTodosChequesUnaChequera(ByVal CveCuentaChequera As String) As DataTable

        Try
            Dim HeaderNameTable As String = DataLayer.Functions.GetHeaderTableName(BookName, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Dim sql As String = ""
            sql = "SELECT * FROM " & HeaderNameTable
            sql += " WHERE CveBan18 = '" & Replace(CveCuentaChequera, "'", "''") & "'"
            sql += " AND num_doc > 0"

            Dim Res As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Return Res

        Catch ex As Exception
            Dim msgErr As String = String.Format("CLS_ImprimeContabilizChequeDAL.GetChequesChequera: {0}", ex.Message)
            Console.WriteLine(msgErr)
            Throw New Exception(msgErr)
        End Try
    End Function

    ''' <summary>
    ''' Posted cheques of one account and chequera, dated up to the cutoff, that are not yet flagged
    ''' ReportadoDIOT = 'S'.
    ''' </summary>
    Public Shared Function GetChequesContabilizados_NoReportadosDIOT(ByVal CveCuentaChequera As String, ByVal idChequera As Integer, ByVal FhaCorte As Date) As DataTable

        Try
            Dim HeaderNameTable As String = DataLayer.Functions.GetHeaderTableName(BookName, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Dim sql As String = ""
            sql = "SELECT * FROM " & HeaderNameTable
            sql += " WHERE CveBan18 = '" & Replace(CveCuentaChequera, "'", "''") & "' AND idChequera18=" & idChequera
            sql += " AND States18 = 'CONTA'"
            ' A NULL compared with <> 'S' is unknown in SQL and would drop the row, so the IS NULL
            ' test is needed to keep cheques that were never flagged.
            sql += " AND (ReportadoDIOT is null or ReportadoDIOT = '' or ReportadoDIOT <> 'S') "
            sql += " AND dateadd(dd, datediff(dd, 0, FechaCheque), 0) <=  '" & Format(FhaCorte, "MM/dd/yyyy") & "'"
            sql += " AND num_doc > 0"
            ' Sorting on EfecCobrado first groups the cheques by that flag, which posting sets to
            ' 'N', and then by cheque number.
            sql += " ORDER BY EfecCobrado, NumCheque"

            Dim Res As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Return Res

        Catch ex As Exception
            Dim msgErr As String = String.Format("CLS_ImprimeContabilizChequeDAL.GetChequesChequera: {0}", ex.Message)
            Console.WriteLine(msgErr)
            Throw New Exception(msgErr)
        End Try
    End Function

    ''' <summary>
    ''' Same filter as the previous method, but across all chequeras, with no cutoff date and with
    ''' the CHEQUERA label column.
    ''' </summary>
    Public Shared Function GetChequesContabilizados_NoReportadosDIOT_TodasChequeras() As DataTable

        Try
            Dim HeaderNameTable As String = DataLayer.Functions.GetHeaderTableName(BookName, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Dim sql As String = ""
            sql = "SELECT *, '[' + ltrim(str(idChequera18)) + ']  ' + DescripCveBAn + '  *' + CveBu118 + '*' as CHEQUERA "
            ' No leading space is needed here because the previous fragment ends with one. Keep
            ' that space if the select list changes.
            sql += "FROM " & HeaderNameTable
            sql += " WHERE States18 = 'CONTA'"
            sql += " AND (ReportadoDIOT is null or ReportadoDIOT = '' or ReportadoDIOT <> 'S') "
            sql += " AND num_doc > 0"
            sql += " ORDER BY EfecCobrado, NumCheque"

            Dim Res As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Return Res

        Catch ex As Exception
            Dim msgErr As String = String.Format("CLS_ImprimeContabilizChequeDAL.GetChequesChequera: {0}", ex.Message)
            Console.WriteLine(msgErr)
            Throw New Exception(msgErr)
        End Try
    End Function

    ''' <summary>
    ''' Posted, unreported cheques of one account in any chequera, restricted to EfecCobrado = 'S'
    ''' and dated up to the cutoff.
    ''' </summary>
    Public Shared Function GetChequesContabilizados_NoReportadosDIOT_EfectCobrados(ByVal CveCuentaChequera As String, ByVal FhaCorte As Date) As DataTable

        Try
            Dim HeaderNameTable As String = DataLayer.Functions.GetHeaderTableName(BookName, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Dim sql As String = ""
            sql = "SELECT * FROM " & HeaderNameTable
            sql += " WHERE  CveBan18 = '" & Replace(CveCuentaChequera, "'", "''") & "' AND States18 = 'CONTA'"
            sql += " AND (ReportadoDIOT is null or ReportadoDIOT = '' or ReportadoDIOT <> 'S') "
            sql += " AND	EfecCobrado = 'S'"
            sql += " AND dateadd(dd, datediff(dd, 0, FechaCheque), 0) <=  '" & Format(FhaCorte, "MM/dd/yyyy") & "'"
            sql += " AND num_doc > 0"
            ' All rows share EfecCobrado = 'S', so in practice the order is by CveBen18 and then
            ' by cheque number.
            sql += " ORDER BY EfecCobrado, CveBen18, NumCheque"

            Dim Res As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Return Res

        Catch ex As Exception
            Dim msgErr As String = String.Format("CLS_ImprimeContabilizChequeDAL.GetChequesContabilizados_NoReportadosDIOT_EfectCobrados: {0}", ex.Message)
            Console.WriteLine(msgErr)
            Throw New Exception(msgErr)
        End Try
    End Function

    ''' <summary>
    ''' Reads the cxpDB00PO14 entry lines whose Folio14 equals the given cheque folio. Supplier and
    ''' account-catalog data are added through LEFT joins, so a line with no matching supplier or
    ''' account is still returned, with NULLs in those columns.
    ''' </summary>
    Public Shared Function ObtenPolizaCheque(ByVal ChequeFolioRelacion As Integer) As DataTable


        Try

            Dim bkName As String = "cxpDB00PO14"
            Dim headerNameTable As String = DataLayer.Functions.GetHeaderTableName(bkName, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Dim eSupplier_TableName As String = DataLayer.Functions.GetHeaderTableName("eSupplier", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Dim eCuentaContable_TableName As String = DataLayer.Functions.GetHeaderTableName("eCuentaContable", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Dim sql As String = ""
            sql = "Select db14.CVE_ENC, db14.CVE_BLOQ, db14.NUM_DOC, db14.FHA_ALTA, db14.FHA_CAMBIO, db14.USUARIO, db14.ULTIMOUSR, db14.ACTUALIZADO,"
            sql += " db14.NUMDOCPADRE, db14.BLQPADRE, db14.CONT_ENC, db14.CveBu114, db14.CveBu214, db14.CveCon14, db14.NumDep14, db14.CveServicio14,"
            sql += " db14.isEditable14, db14.RefMov14, db14.ReferPoliza14, db14.DescripCuenta14, db14.FhaMov14, db14.FhaDoc14, db14.Folio14, db14.NumPol14,"
            sql += " db14.NumMov14, db14.SalCar14, db14.SalCre14, db14.NumRes14, db14.IdSupplier, C.CategoriaCuenta, S.CveFlujoPagosProv, db14.UUIDxml"
            sql += " From {0} db14 LEFT OUTER Join"
            sql += " {1} S On db14.IdSupplier = S.NUM_DOC LEFT OUTER Join"
            ' The catalog's num_doc > 0 test sits in the ON clause rather than the WHERE clause. A
            ' deleted account row then only blanks C's columns instead of removing the entry line.
            sql += " {2} C On db14.CveCon14 = C.CveCtaContable and c.num_doc > 0"
            ' Folio14 is compared as quoted text, and the integer folio fills {3} as digits.
            sql += " Where (db14.Folio14 ='{3}' and db14.num_doc > 0)"
            sql += " Order By db14.isEditable14"
            ' Placeholders {0} to {3} are filled by String.Format, so any literal brace added to
            ' this SQL would have to be doubled.
            sql = String.Format(sql, headerNameTable, eSupplier_TableName, eCuentaContable_TableName, ChequeFolioRelacion)

            Dim Res As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Return Res

        Catch ex As Exception
            Dim msgErr As String = String.Format("CLS_ImprimeContabilizChequeDAL.ObtenPolizaCheque: {0}", ex.Message)
            Console.WriteLine(msgErr)
            Throw New Exception(msgErr)
        End Try
    End Function

    ''' <summary>
    ''' Posts one cheque, selected by Num_Doc. It sets States18 to 'CONTA', stores the cheque number
    ''' and poliza folio, and resets EfecCobrado to 'N'. The cheque then leaves the unposted queries
    ''' and appears in the 'CONTA' and unreported lists.
    ''' </summary>
    Public Shared Sub MarcaChequeContabilizado(ByVal ChequeFolioRelacion As Integer, ByVal NumCheque As Integer,
                                               ByVal nextFolioPoliza As Integer, ByVal FechaPoliza As Date)

        Try
            Dim HeaderNameTable As String = DataLayer.Functions.GetHeaderTableName(BookName, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Dim sql As String = ""
            sql = "UPDATE " & HeaderNameTable
            sql += " SET States18= 'CONTA',"
            sql += " NumCheque=" & NumCheque & ","
            ' FechaCheque is overwritten with the poliza date, without its time part.
            sql += " FolioPoliza=" & nextFolioPoliza & ", FechaCheque='" & Format(FechaPoliza.Date, "MM/dd/yyyy") & "',"
            sql += " EfecCobrado = 'N'"
            sql += " WHERE Num_Doc = '" & ChequeFolioRelacion & "'"
            sql += " AND num_doc > 0"

            ' The UPDATE is run through ExecuteScalar and the rows affected are not checked, so an
            ' unknown Num_Doc changes nothing and raises no error.
            LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

        Catch ex As Exception
            Dim msgErr As String = String.Format("CLS_ImprimeContabilizChequeDAL.MarcaChequeContabilizado: {0}", ex.Message)
            Console.WriteLine(msgErr)
            Throw New Exception(msgErr)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the whole row of one cheque by Num_Doc, and the caller picks the fields it needs
    ''' from it.
    ''' </summary>
    Public Shared Function GetTipoTransferencia(ByVal ChequeFolioRelacion As Integer) As DataTable

        Try
            Dim HeaderNameTable As String = DataLayer.Functions.GetHeaderTableName(BookName, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Dim sql As String = ""
            sql = "SELECT * FROM " & HeaderNameTable
            sql += " WHERE Num_Doc = '" & ChequeFolioRelacion & "'"
            sql += " AND num_doc > 0"

            Dim Res As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Return Res

        Catch ex As Exception
            Dim msgErr As String = String.Format("CLS_ImprimeContabilizChequeDAL.MarcaChequeContabilizado: {0}", ex.Message)
            Console.WriteLine(msgErr)
            Throw New Exception(msgErr)
        End Try
    End Function

    ''' <summary>
    ''' Logical delete: it negates num_doc on the non-editable lines of the folio, so 57 becomes -57
    ''' and every num_doc &gt; 0 filter hides the line. Lines with isEditable14 = 'S' are left
    ''' alone. The num_doc &gt; 0 guard stops a second call from turning -57 back into 57.
    ''' </summary>
    Public Shared Function BorraPolizaTemporal(ByVal ChequeFolioRelacion As Integer)

        Try

            Dim bkName14 As String = "cxpDB00PO14"
            Dim headerNameTable14 As String = DataLayer.Functions.GetHeaderTableName(bkName14, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            '' Borra la poliza, como si nada
            Dim sql As String = ""
            sql = "UPDATE " & headerNameTable14
            sql += " SET num_doc = (num_doc * -1)"
            sql += " WHERE Folio14 = '" & ChequeFolioRelacion & "'"
            sql += " AND (isEditable14 <> 'S' or isEditable14 is null)"
            sql += " AND num_doc > 0"

            LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

        Catch ex As Exception
            Dim msgErr As String = String.Format("CLS_ImprimeContabilizChequeDAL.BorraPolizaTemporal: {0}", ex.Message)
            Console.WriteLine(msgErr)
            Throw New Exception(msgErr)
        End Try

        ' Declared without a return type, so the function returns Object, and callers always get
        ' Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Physical delete of the folio's entry lines, editable ones included. Lines already negated by
    ''' BorraPolizaTemporal are not matched and remain.
    ''' </summary>
    Public Shared Function BorraPolizaTemporalSiOSi(ByVal ChequeFolioRelacion As Integer)

        Try

            Dim bkName14 As String = "cxpDB00PO14"
            Dim headerNameTable14 As String = DataLayer.Functions.GetHeaderTableName(bkName14, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            '' Borra la poliza, como si nada
            Dim sql As String = ""
            sql = "DELETE FROM " & headerNameTable14
            sql += " WHERE Folio14 = '" & ChequeFolioRelacion & "'"
            sql += " AND num_doc > 0"

            LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

        Catch ex As Exception
            Dim msgErr As String = String.Format("CLS_ImprimeContabilizChequeDAL.BorraPolizaTemporalSiOsi: {0}", ex.Message)
            Console.WriteLine(msgErr)
            Throw New Exception(msgErr)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Deletes the cheque row, then the detail rows of the _det book keyed by Folio18, as two
    ''' separate statements. If the second statement fails, the cheque row is already gone when the
    ''' exception is rethrown.
    ''' </summary>
    Public Shared Function BorraChequePreviosSiOsi(ByVal ChequeFolioRelacion As Integer)

        Try

            Dim bkName18 As String = "cxpDB00pt18"
            Dim headerNameTable18 As String = DataLayer.Functions.GetHeaderTableName(bkName18, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            '' Borra el cheque, como si nada
            Dim sql As String = ""
            sql = "DELETE FROM " & headerNameTable18
            sql += " WHERE NUM_DOC = '" & ChequeFolioRelacion & "'"
            sql += " AND num_doc > 0"

            LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            '' Borra el detalle del cheque, como si nada
            Dim headerNameTable18_det As String = DataLayer.Functions.GetHeaderTableName(bkName18 + "_det", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            sql = "DELETE FROM " & headerNameTable18_det
            sql += " WHERE Folio18 = '" & ChequeFolioRelacion & "'"
            sql += " AND num_doc > 0"

            LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

        Catch ex As Exception
            Dim msgErr As String = String.Format("CLS_ImprimeContabilizChequeDAL.BorraChequePreviosSiOsi: {0}", ex.Message)
            Console.WriteLine(msgErr)
            Throw New Exception(msgErr)
        End Try

        Return Nothing
    End Function

End Class
End Namespace
