' Reads the rows of the policy-import book, checks whether a document or a dated import has
' already produced a poliza, and loads the account-equivalence and account-to-department settings
' used during an import. Every method is Shared and keeps no state between calls. Most table names
' are looked up at call time from a book name, while ePoliza and eRelCuentaDepto are queried by
' fixed name. Every query keeps only rows with num_doc greater than zero, so rows whose num_doc is
' zero or negative never come back. Most methods catch failures and raise a new exception that
' prefixes the method name to the original message.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL

Namespace DataLayer

    Public Class CLS_ImportaPolizaDAL
        ''' <summary>
        ''' Nombre del libro para generar el nombre de la tabla que lo contiene.
        ''' </summary>
        Public Const BookName As String = "eImportaPoliza"
        ''' <summary>
        ''' Nombre de la tabla que contiene la estructura del libro de trabajo.
        ''' </summary>
        Public Const HeaderTableName As String = "eImportaPoliza"

        ''' <summary>
        ''' Returns every row with a positive num_doc from the table resolved for the given import
        ''' book, with no date filter.
        ''' </summary>
        Public Shared Function GetRowsPolicyImport(ByVal bookNameImportacion As String) As DataTable
            Try
                ' The table is resolved on each call, so a book whose header table changes is
                ' picked up without restarting.
                Dim TableName As String = GetHeaderTableName(bookNameImportacion, CONFIG.SystemConnectionString)
                GetRowsPolicyImport = SqlHelper.ExecuteDatatable("Select * FROM " & TableName & " WHERE num_doc > 0;", CONFIG.SystemConnectionString)
            Catch ex As Exception
                ' Only the message text is passed on; the new exception does not carry the
                ' original exception's type or stack trace.
                Dim msgError As String = String.Format("CLS_ImportaPolizaDAL.GetRowsPolicyImport: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function

        ''' <summary>
        ''' Same as the single-argument overload but also requires Fecha to equal the given day.
        ''' </summary>
        Public Shared Function GetRowsPolicyImport(ByVal bookNameImportacion As String, ByVal fechaImportacion As DateTime) As DataTable
            Try
                Dim TableName As String = GetHeaderTableName(bookNameImportacion, CONFIG.SystemConnectionString)
                ' The date is written as a quoted literal with the month first and then the day,
                ' whatever the current culture's own date order is.
                GetRowsPolicyImport = SqlHelper.ExecuteDatatable("Select * FROM " & TableName & " WHERE Fecha= '" _
                                                                 & Format(fechaImportacion, "MM/dd/yyyy") & "'" _
                                                                 & " AND num_doc > 0;", CONFIG.SystemConnectionString)

            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_ImportaPolizaDAL.GetRowsPolicyImport: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function
        ''' <summary>
        ''' Looks for poliza rows tied to one supplier document, matched on document type, document
        ''' number and supplier together. An empty table means no match, and rows with num_doc at or
        ''' below zero are ignored.
        ''' </summary>
        Public Shared Function Existe_DocumentoEnPolizas(ByVal TipoDoc As Integer, ByVal NoDoc As Integer, ByVal IdSupplier As Integer) As DataTable
            Try
                Dim strSQL As String = ""

                strSQL = "SELECT * FROM ePoliza"
                strSQL = strSQL & " WHERE INV_TipoDoc=" & TipoDoc & " AND INV_NoDoc=" & NoDoc & " AND INV_IdSupplier=" & IdSupplier
                strSQL = strSQL & " AND num_Doc >0"

                Return SqlHelper.ExecuteDatatable(strSQL, CONFIG.SystemConnectionString)

            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_ImportaPolizaDAL.Existe_DocumentoEnPolizas: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function
        ''' <summary>
        ''' Returns the FolioPoliza of the first active row in the given poliza table for this
        ''' import process and date, or 0 when no row matches.
        ''' </summary>
        Public Shared Function Existe_PolizaImportada(ByVal IdProcesoImportacion As Integer, ByVal FechaPoliza As Date, ByVal PolizaTableName As String) As Integer
            Dim FolioPoliza As Integer = 0
            Try
                Dim dt As DataTable = Nothing
                ' An empty or Nothing table name is rejected before any SQL runs.
                If Not String.IsNullOrEmpty(PolizaTableName) Then
                    dt = SqlHelper.ExecuteDatatable("SELECT * FROM " & PolizaTableName &
                                                " WHERE IdProcesoImportacion=" & IdProcesoImportacion &
                                                " AND FechaPoliza= '" & Format(FechaPoliza, "MM/dd/yyyy") & "'" &
                                                " AND num_Doc >0", CONFIG.SystemConnectionString)
                    If dt IsNot Nothing Then
                        If dt.Rows.Count > 0 Then
                            ' Only the first matching row is used. The value is trimmed and
                            ' converted with CInt, so a blank or non-numeric folio ends in the
                            ' wrapped exception instead of a return value.
                            FolioPoliza = CInt(dt.Rows(0).Item("FolioPoliza").ToString.Trim)
                        End If
                    End If
                Else
                    ' This exception is caught just below and re-raised with the method name
                    ' prefixed.
                    Throw New Exception("No recibí nombre de Tabla de Pólizas")
                End If


                Return FolioPoliza
            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_ImportaPolizaDAL.Existe_PolizaImportada: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function


        ''' <summary>
        ''' Loads NUM_DOC, CveCtaContable, Descripcion and EquivalenciaERP for active rows of the
        ''' eCuentaEquivalencia book, resolving its table through a CLS_MAESTRA instance.
        ''' </summary>
        Public Shared Function GetCuentaEquivalenciaTable() As DataTable
            GetCuentaEquivalenciaTable = Nothing
            Dim dt As DataTable = Nothing
            Dim CLS_CuentaEquivalencia As CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            Dim CtaEquivalenciaTableName As String
            Try
                CLS_CuentaEquivalencia = New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
                CtaEquivalenciaTableName = CLS_CuentaEquivalencia.GetHeaderTableName("eCuentaEquivalencia")
                ' When no table name is found, the method returns Nothing instead of an empty
                ' table, so callers must check for Nothing.
                If Not String.IsNullOrEmpty(CtaEquivalenciaTableName) Then
                    dt = SqlHelper.ExecuteDatatable("select NUM_DOC,CveCtaContable,Descripcion,EquivalenciaERP from " & CtaEquivalenciaTableName & " where (NUM_DOC>0);", CONFIG.SystemConnectionString)

                End If

                Return dt
            Catch ex As Exception
                ' Unlike the other methods, this one re-raises the caught exception without adding
                ' a prefix or writing to the console.
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Two-step lookup: finds the eRelCuentaDepto header row for an account key, then returns
        ''' the eRelCuentaDepto_Det rows whose Num_Doc equals that header's Num_Doc. Returns Nothing
        ''' when the account has no active header.
        ''' </summary>
        Public Shared Function ObtenerRelCuentaDeptoPoliza(ByVal CveCtaContable As String) As DataTable
            ObtenerRelCuentaDeptoPoliza = Nothing
            Dim dtRelCuentasDepto As DataTable = Nothing
            Dim dtRelCuentasDeptoDetalle As DataTable = Nothing
            Try
                ' Single quotes in the key are doubled, so an input of O'Neil becomes the literal
                ' 'O''Neil' in the SQL text.
                dtRelCuentasDepto = SqlHelper.ExecuteDatatable("SELECT * FROM eRelCuentaDepto" &
                                    " WHERE (CveCtaContable = '" & Replace(CveCtaContable, "'", "''") & "')" &
                                    " And num_Doc > 0", CONFIG.SystemConnectionString)
                If dtRelCuentasDepto IsNot Nothing Then
                    If dtRelCuentasDepto.Rows.Count > 0 Then
                        Dim intNumDoc As Integer = 0
                        ' If several headers share the account key, only the first returned row's
                        ' Num_Doc is used to load details.
                        intNumDoc = CInt(dtRelCuentasDepto.Rows(0).Item("Num_Doc").ToString.Trim)
                        ''cargar el detalle de la configuracion de la cuenta
                        dtRelCuentasDeptoDetalle = SqlHelper.ExecuteDatatable("SELECT * FROM eRelCuentaDepto_Det" &
                                            " WHERE (Num_Doc = " & intNumDoc & ")" &
                                            " And num_Doc > 0", CONFIG.SystemConnectionString)
                    End If
                End If

                Return dtRelCuentasDeptoDetalle
            Catch ex As Exception
                Throw New Exception(String.Format("CLS_ImportaPolizaDAL.ObtenerRelCuentaDeptoPoliza: {0}", ex.Message))
            End Try
        End Function

    End Class
End Namespace
