' Queries and updates the cheque book cxpDB00PT18 and the poliza-line book cxpDB00PO14 as cheques
' go from unposted to posted and onward to the DIOT listings. A cheque counts as unposted while
' States18 is null or empty; MarcaChequeContabilizado sets it to 'CONTA' and records its poliza
' folio and date, after which the DIOT queries can list it. The same ChequeFolioRelacion value
' selects a cheque by its Num_Doc and its poliza lines by Folio14, which ties ObtenPolizaCheque
' and the delete methods to the cheque. Every statement limits itself to rows with num_doc greater
' than zero, which is how rows negated by BorraPolizaTemporal drop out of all later reads. All
' methods are Shared and stateless.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL

Namespace DataLayer

    Public Class CLS_ImprimeContabilizChequeDAL
        ''' <summary>
        ''' Nombre del libro de Trabajo.
        ''' </summary>
        Public Const BookName As String = "cxpDB00PT18"

        ''' <summary>
        ''' Lists unposted cheques of one chequebook, matched on both the account key CveBan18 and
        ''' the chequebook id, so the same account key under another id is excluded.
        ''' </summary>
        Public Shared Function GetChequesSinContabilizarDeChequera(ByVal CveCuentaChequera As String, ByVal IdChequera As Integer) As DataTable
            Dim strSql As String
            Try
                Dim TableName As String = GetHeaderTableName(BookName, CONFIG.SystemConnectionString)
                strSql = ""
                strSql = "SELECT * FROM " & TableName
                strSql = strSql & " WHERE CveBan18 = '" & Replace(CveCuentaChequera, "'", "''") & "' AND IdChequera18=" & IdChequera
                ' Null and empty string are both tested because a comparison with null is never
                ' true in SQL, and either value marks a cheque not yet posted.
                strSql = strSql & " AND (States18 is null or States18 = '')"
                strSql = strSql & " AND num_doc > 0"

                Return SqlHelper.ExecuteDatatable(strSql, CONFIG.SystemConnectionString)

            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_ImprimeContabilizChequeDAL.GetChequesChequera: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function

        ''' <summary>
        ''' Returns the NUM_DOC of the first unposted cheque that matches the chequebook, amount and
        ''' NumPol18, as text, or an empty string. Any error is raised as an exception.
        ''' </summary>
        Public Shared Function GetChequesSinContabilizarDeChequeraByVal(ByVal CveCuentaChequera As String, ByVal IdChequera As Integer, ByVal Import As Double, ByVal NumPol As Integer) As String

            ' Builds one query that narrows the unposted cheques of a chequebook to a single
            ' amount and poliza number, then reads only the NUM_DOC column.
            Try
                Dim CadSalida As String = String.Empty
                Dim dtSalida As DataTable
                Dim TableName As String = GetHeaderTableName(BookName, CONFIG.SystemConnectionString)
                Dim strSql As String = ""
                strSql = "SELECT NUM_DOC FROM " & TableName
                strSql = strSql & " WHERE CveBan18 = '" & Replace(CveCuentaChequera, "'", "''") & "' AND IdChequera18=" & IdChequera
                strSql = strSql & " AND (States18 is null or States18 = '')"

                ' Import18 is compared for exact equality with the Double as written into the SQL
                ' text, so the amount must match the stored value exactly to be found.
                strSql = strSql & " AND  Import18 = " & Import
                strSql = strSql & " AND  NumPol18 = " & NumPol
                strSql = strSql & " AND num_doc > 0"

                dtSalida = SqlHelper.ExecuteDatatable(strSql, CONFIG.SystemConnectionString)
                If Not dtSalida Is Nothing Then
                    If dtSalida.Rows.Count > 0 Then
                        ' When several cheques match, only the first returned row is used;
                        ' ToString gives the number as text, and the caller converts it if it
                        ' needs a number.
                        CadSalida = dtSalida.Rows(0).Item("NUM_DOC").ToString
                    End If
                End If
                Return CadSalida
            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_ImprimeContabilizChequeDAL.GetChequesSinContabilizarDeChequeraByVal: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function

        ''' <summary>
        ''' Lists unposted cheques across all chequebooks and adds a computed CHEQUERA column for
        ''' display. For idChequera18 = 3, DescripCveBAn = BANCO and CveBu118 = A1 it yields "[3]
        ''' BANCO  *A1*".
        ''' </summary>
        Public Shared Function GetChequesSinContabilizarTodasLasChequeras() As DataTable
            Try
                Dim TableName As String = GetHeaderTableName(BookName, CONFIG.SystemConnectionString)

                ' str pads the id to ten characters and ltrim removes that padding. Under SQL
                ' Server's default null handling, a null description or CveBu118 makes the whole
                ' CHEQUERA value null.
                GetChequesSinContabilizarTodasLasChequeras = SqlHelper.ExecuteDatatable("SELECT *, '[' + ltrim(str(idChequera18)) + ']  ' + DescripCveBAn + '  *" & _
                                             "' + CveBu118 + '*' as CHEQUERA " & _
                                             " FROM " & TableName &
                                             " WHERE (States18 is null or States18 = '')" & _
                                             " AND num_doc > 0", CONFIG.SystemConnectionString)

            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_ImprimeContabilizChequeDAL.GetChequesSinContabilizarTodasLasChequeras: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function
        ''' <summary>
        ''' Same display column as the unposted list, but for cheques already posted with States18 =
        ''' 'CONTA'. Here only one space comes before the first asterisk, so the labels differ
        ''' slightly between the two lists.
        ''' </summary>
        Public Shared Function GetChequesContabilizadosTodasLasChequeras() As DataTable
            Try
                Dim TableName As String = GetHeaderTableName(BookName, CONFIG.SystemConnectionString)

                GetChequesContabilizadosTodasLasChequeras = SqlHelper.ExecuteDatatable("SELECT *, '[' + ltrim(str(idChequera18)) + ']  ' + DescripCveBAn + ' *" & _
                                             "' + CveBu118 + '*' as CHEQUERA " & _
                                             " FROM " & TableName &
                                            " WHERE States18 = 'CONTA'" & _
                                             " AND num_doc > 0", CONFIG.SystemConnectionString)
            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_ImprimeContabilizChequeDAL.GetChequesContabilizadosTodasLasChequeras: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function

        ''' <summary>
        ''' Returns posted ('CONTA') and 'CANCE' cheques whose cheque date falls in the given range,
        ''' ordered by bank description and cheque number.
        ''' </summary>
        Public Shared Function GetChequesConsecutivo_Contabilizados_Cancelados(ByVal FhaInicial As Date, ByVal FhaFinal As Date) As DataTable
            Try
                Dim TableName As String = GetHeaderTableName(BookName, CONFIG.SystemConnectionString)

                ' dateadd with datediff strips the time from FechaCheque, so both bounds compare
                ' whole days. A cheque written at 18:40 on the final day is still included,
                ' because it is cut to midnight before the <= test.
                GetChequesConsecutivo_Contabilizados_Cancelados = SqlHelper.ExecuteDatatable("SELECT * FROM " & TableName &
                                             " WHERE (States18 = 'CONTA' OR States18 = 'CANCE')" & _
                                            " AND (dateadd(dd, datediff(dd, 0, FechaCheque), 0) >=  " &
                                            "'" & Format(FhaInicial, "MM/dd/yyyy") & "'" &
                                            "     AND dateadd(dd, datediff(dd, 0, FechaCheque), 0) <=  " &
                                            "'" & Format(FhaFinal, "MM/dd/yyyy") & "')" &
                                            " AND num_doc > 0" &
                                             " ORDER BY DescripCveBan, NumCheque", CONFIG.SystemConnectionString)
            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_ImprimeContabilizChequeDAL.GetChequesConsecutivo_Contabilizados_Cancelados: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function

        ''' <summary>
        ''' Finds cheques by the FolioPoliza that MarcaChequeContabilizado writes, giving the route
        ''' from a poliza folio back to its cheque.
        ''' </summary>
        Public Shared Function GetChequePorFolioPoliza(ByVal FolioPoliza As Integer) As DataTable
            Try
                Dim TableName As String = GetHeaderTableName(BookName, CONFIG.SystemConnectionString)
                GetChequePorFolioPoliza = SqlHelper.ExecuteDatatable("SELECT * FROM " & TableName &
                               " WHERE FolioPoliza = " & FolioPoliza &
                                " AND num_doc > 0", CONFIG.SystemConnectionString)
            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_ImprimeContabilizChequeDAL.GetChequePorFolioPoliza: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function


        ''' <summary>
        ''' Returns every active cheque of one account key in any state and under any chequebook id.
        ''' </summary>
        Public Shared Function GetTodosChequesUnaChequera(ByVal CveCuentaChequera As String) As DataTable
            Try
                Dim TableName As String = GetHeaderTableName(BookName, CONFIG.SystemConnectionString)

                GetTodosChequesUnaChequera = SqlHelper.ExecuteDatatable("SELECT * FROM " & TableName &
                               " WHERE CveBan18 = '" & Replace(CveCuentaChequera, "'", "''") & "'" &
                                " AND num_doc > 0", CONFIG.SystemConnectionString)

            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_ImprimeContabilizChequeDAL.GetChequesChequera: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function


        ''' <summary>
        ''' Lists posted cheques of one chequebook dated on or before the cut-off day and not yet
        ''' marked as reported to DIOT.
        ''' </summary>
        Public Shared Function GetChequesContabilizados_NoReportadosDIOT(ByVal CveCuentaChequera As String, ByVal idChequera As Integer, ByVal FhaCorte As Date) As DataTable
            Try
                Dim strSql As String
                Dim TableName As String = GetHeaderTableName(BookName, CONFIG.SystemConnectionString)
                strSql = ""
                strSql = "SELECT * FROM " & TableName
                strSql = strSql & " WHERE CveBan18 = '" & Replace(CveCuentaChequera, "'", "''") & "' AND idChequera18=" & idChequera
                strSql = strSql & " AND States18 = 'CONTA'"
                ' This test keeps every value except 'S'. The explicit null check is needed
                ' because ReportadoDIOT <> 'S' is not true when the column is null.
                strSql = strSql & " AND (ReportadoDIOT is null or ReportadoDIOT = '' or ReportadoDIOT <> 'S') "
                strSql = strSql & " AND dateadd(dd, datediff(dd, 0, FechaCheque), 0) <=  " &
                                            "'" & Format(FhaCorte, "MM/dd/yyyy") & "'"
                strSql = strSql & " AND num_doc > 0"
                ' Sorting on EfecCobrado first groups uncashed ('N') and cashed ('S') cheques
                ' apart, each group in cheque-number order.
                strSql = strSql & " ORDER BY EfecCobrado, NumCheque"

                GetChequesContabilizados_NoReportadosDIOT = SqlHelper.ExecuteDatatable(strSql, CONFIG.SystemConnectionString)

            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_ImprimeContabilizChequeDAL.GetChequesChequera: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function


        ''' <summary>
        ''' Same DIOT filter as the single-chequebook version, but across all chequebooks, with no
        ''' cut-off date, and with the CHEQUERA display column added.
        ''' </summary>
        Public Shared Function GetChequesContabilizados_NoReportadosDIOT_TodasChequeras() As DataTable
            Try
                Dim TableName As String = GetHeaderTableName(BookName, CONFIG.SystemConnectionString)

                GetChequesContabilizados_NoReportadosDIOT_TodasChequeras = SqlHelper.ExecuteDatatable("SELECT *, '[' + ltrim(str(idChequera18)) + ']  ' + DescripCveBAn + '  *" & _
                                            "' + CveBu118 + '*' as CHEQUERA " &
                                            "FROM " & TableName &
                                            " WHERE States18 = 'CONTA'" &
                                            " AND (ReportadoDIOT is null or ReportadoDIOT = '' or ReportadoDIOT <> 'S') " &
                                            " AND num_doc > 0" &
                                            " ORDER BY EfecCobrado, NumCheque", CONFIG.SystemConnectionString)
            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_ImprimeContabilizChequeDAL.GetChequesChequera: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function


        ''' <summary>
        ''' Narrows the DIOT candidates of one account key to cheques marked cashed (EfecCobrado =
        ''' 'S') up to the cut-off day, across every chequebook id under that key.
        ''' </summary>
        Public Shared Function GetChequesContabilizados_NoReportadosDIOT_EfectCobrados(ByVal CveCuentaChequera As String, ByVal FhaCorte As Date) As DataTable
            Try
                Dim TableName As String = GetHeaderTableName(BookName, CONFIG.SystemConnectionString)

                ' The vbTab added into the SQL only acts as whitespace, and the ORDER BY on
                ' EfecCobrado has no effect because every row here is 'S'.
                GetChequesContabilizados_NoReportadosDIOT_EfectCobrados = SqlHelper.ExecuteDatatable("SELECT * FROM " & TableName &
                                            " WHERE  CveBan18 = '" & Replace(CveCuentaChequera, "'", "''") & "'" &
                                            " AND States18 = 'CONTA'" &
                                            " AND (ReportadoDIOT is null or ReportadoDIOT = '' or ReportadoDIOT <> 'S') " &
                                            " AND" & vbTab & "EfecCobrado = 'S'" &
                                             " AND dateadd(dd, datediff(dd, 0, FechaCheque), 0) <=  " &
                                            "'" & Format(FhaCorte, "MM/dd/yyyy") & "'" &
                                            " AND num_doc > 0" &
                                            " ORDER BY EfecCobrado, CveBen18, NumCheque", CONFIG.SystemConnectionString)
            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_ImprimeContabilizChequeDAL.GetChequesContabilizados_NoReportadosDIOT_EfectCobrados: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function
        ''' <summary>
        ''' Reads the poliza lines of one cheque from cxpDB00PO14, whose Folio14 holds the cheque's
        ''' Num_Doc. It adds the account category from eCuentaContable and the supplier's
        ''' payment-flow key from eSupplier.
        ''' </summary>
        Public Shared Function ObtenPolizaCheque(ByVal ChequeFolioRelacion As Integer) As DataTable
            Try
                Dim TableName As String = GetHeaderTableName("cxpDB00PO14", CONFIG.SystemConnectionString)
                Dim TablenameProv As String = GetHeaderTableName("eSupplier", CONFIG.SystemConnectionString)
                Dim TableNameCtaCtables As String = GetHeaderTableName("eCuentaContable", CONFIG.SystemConnectionString)

                ' Both joins are LEFT OUTER, so a line with no matching supplier or account is
                ' still returned, with null CategoriaCuenta or CveFlujoPagosProv. The c.num_doc >
                ' 0 test sits in the join, so an inactive account nulls the category instead of
                ' removing the line.
                ObtenPolizaCheque = SqlHelper.ExecuteDatatable(String.Format("Select db14.CVE_ENC, db14.CVE_BLOQ, db14.NUM_DOC, db14.FHA_ALTA, db14.FHA_CAMBIO, db14.USUARIO, db14.ULTIMOUSR, db14.ACTUALIZADO," _
                & " db14.NUMDOCPADRE, db14.BLQPADRE, db14.CONT_ENC, db14.CveBu114, db14.CveBu214, db14.CveCon14, db14.NumDep14, db14.CveServicio14," _
                & " db14.isEditable14, db14.RefMov14, db14.ReferPoliza14, db14.DescripCuenta14, db14.FhaMov14, db14.FhaDoc14, db14.Folio14, db14.NumPol14," _
                & " db14.NumMov14, db14.SalCar14, db14.SalCre14, db14.NumRes14, db14.IdSupplier, db14.CveFlujo, C.CategoriaCuenta, S.CveFlujoPagosProv, db14.UUIDxml" _
                & " From {0} db14 LEFT OUTER Join" _
                & " {1} S On db14.IdSupplier = S.NUM_DOC LEFT OUTER Join" _
                & " {2} C On db14.CveCon14 = C.CveCtaContable and c.num_doc > 0" _
                & " Where (db14.Folio14 ='{3}' and db14.num_doc > 0)" _
                & " Order By db14.isEditable14", TableName, TablenameProv, TableNameCtaCtables, ChequeFolioRelacion), CONFIG.SystemConnectionString)

            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_ImprimeContabilizChequeDAL.ObtenPolizaCheque: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function

        ''' <summary>
        ''' Posts a cheque: sets States18 to 'CONTA' and stores its cheque number, poliza folio and
        ''' poliza date in the row selected by Num_Doc.
        ''' </summary>
        Public Shared Sub MarcaChequeContabilizado(ByVal ChequeFolioRelacion As Integer, ByVal NumCheque As Integer,
                                                   ByVal nextFolioPoliza As Integer, ByVal FechaPoliza As DateTime)
            Try
                Dim TableName As String = GetHeaderTableName(BookName, CONFIG.SystemConnectionString)
                Dim strSql As String = ""
                strSql = "UPDATE " & TableName
                strSql = strSql & " SET States18= 'CONTA',"
                strSql = strSql & " NumCheque=" & NumCheque & ","
                ' Only the date part of FechaPoliza is stored as FechaCheque, so the day-based
                ' range and cut-off queries treat it as midnight of that day.
                strSql = strSql & " FolioPoliza=" & nextFolioPoliza & ", FechaCheque='" & Format(FechaPoliza.Date, "MM/dd/yyyy") & "',"
                ' Resetting EfecCobrado to 'N' keeps a newly posted cheque out of
                ' GetChequesContabilizados_NoReportadosDIOT_EfectCobrados until the flag is set to
                ' 'S'.
                strSql = strSql & " EfecCobrado = 'N'"
                strSql = strSql & " WHERE Num_Doc = '" & ChequeFolioRelacion & "'"
                strSql = strSql & " AND num_doc > 0"

                ' ExecuteScalar is used only to run the UPDATE; its result is discarded.
                SqlHelper.ExecuteScalar(strSql, CONFIG.SystemConnectionString)

            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_ImprimeContabilizChequeDAL.MarcaChequeContabilizado: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Sub
        ''' <summary>
        ''' Returns the full active row of one cheque by Num_Doc, despite the method's name.
        ''' </summary>
        Public Shared Function GetTipoTransferencia(ByVal ChequeFolioRelacion As Integer) As DataTable
            Try
                Dim TableName As String = GetHeaderTableName(BookName, CONFIG.SystemConnectionString)
                GetTipoTransferencia = SqlHelper.ExecuteDatatable("SELECT * FROM " & TableName &
                                " WHERE Num_Doc = '" & ChequeFolioRelacion & "'" &
                                " AND num_doc > 0", CONFIG.SystemConnectionString)
            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_ImprimeContabilizChequeDAL.MarcaChequeContabilizado: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function

        ''' <summary>
        ''' Soft-deletes a cheque's poliza lines by negating num_doc, so every num_doc &gt; 0 filter
        ''' hides them afterwards. Lines with isEditable14 = 'S' are kept.
        ''' </summary>
        Public Shared Function BorraPolizaTemporal(ByVal ChequeFolioRelacion As Integer)
            Try

                Dim TableName As String = GetHeaderTableName("cxpDB00PO14", CONFIG.SystemConnectionString)
                ' The num_doc > 0 guard stops a second call from flipping rows back: a line with
                ' num_doc 57 becomes -57, and a repeat call skips it instead of restoring 57.
                SqlHelper.ExecuteScalar("UPDATE " & TableName & " SET num_doc = (num_doc * -1)" &
                              " WHERE Folio14 = '" & ChequeFolioRelacion & "'" &
                              " AND (isEditable14 <> 'S' or isEditable14 is null)" &
                              " AND num_doc > 0", CONFIG.SystemConnectionString)
            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_ImprimeContabilizChequeDAL.BorraPolizaTemporal: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function

        ''' <summary>
        ''' Removes all active poliza lines of the cheque, editable ones included. Lines already
        ''' negated by BorraPolizaTemporal stay in the table.
        ''' </summary>
        Public Shared Function BorraPolizaTemporalSiOSi(ByVal ChequeFolioRelacion As Integer)
            Try

                Dim TableName As String = GetHeaderTableName("cxpDB00PO14", CONFIG.SystemConnectionString)
                SqlHelper.ExecuteScalar("DELETE FROM " & TableName &
                              " WHERE Folio14 = '" & ChequeFolioRelacion & "'" &
                              " AND num_doc > 0", CONFIG.SystemConnectionString)

            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_ImprimeContabilizChequeDAL.BorraPolizaTemporalSiOsi: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function

        ''' <summary>
        ''' Removes a cheque row by Num_Doc, then its detail rows from the matching _det book by
        ''' Folio18.
        ''' </summary>
        Public Shared Function BorraChequePreviosSiOsi(ByVal ChequeFolioRelacion As Integer)
            Try

                ' This local variable hides the class constant BookName inside this method;
                ' appending "_det" to it gives the detail book name.
                Dim BookName As String = "cxpDB00pt18"
                Dim TableName As String = GetHeaderTableName(BookName, CONFIG.SystemConnectionString)
                SqlHelper.ExecuteScalar("DELETE FROM " & TableName &
                             " WHERE NUM_DOC = '" & ChequeFolioRelacion & "'" &
                             " AND num_doc > 0", CONFIG.SystemConnectionString)

                ' The header row is deleted before its details. If the second DELETE fails, the
                ' header is already gone and the detail rows remain.
                TableName = GetHeaderTableName(BookName & "_det", CONFIG.SystemConnectionString)
                SqlHelper.ExecuteScalar("DELETE FROM " & TableName &
                             " WHERE Folio18 = '" & ChequeFolioRelacion & "'" &
                             " AND num_doc > 0", CONFIG.SystemConnectionString)

            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_ImprimeContabilizChequeDAL.BorraChequePreviosSiOsi: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function

    End Class
End Namespace
