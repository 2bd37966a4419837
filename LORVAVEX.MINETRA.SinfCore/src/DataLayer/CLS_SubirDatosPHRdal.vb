' Reads and writes rows of the SubirDatosPHR book, whose physical table name is resolved at run
' time through GetHeaderTableName and whose rows are addressed by the Cuenta column. The shared
' read methods and Delete build their SQL from that table name and use the global system
' connection string. Insert and Update are instance methods: they pass a list of column, text
' value and FieldType entries to InsertinBook or UpdateinBook, with the connection string captured
' by the constructor. GetEntityObject(idProceso) fetches a matching row and passes it to
' GetEntityObject(Row), which maps every column onto a CLS_SubirDatosPHRInfo; Update sends that
' object's fields back. Deletion flips the sign of num_doc, and both reads filter on num_doc > 0,
' so deleted rows stop appearing. Each query or write method catches any exception, prints a
' prefixed message to the console and throws a new Exception that carries only that message.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA


Namespace DataLayer
    ''' <summary>
    ''' An instance carries a connection string that only Insert and Update use. The shared methods
    ''' read the global configuration on every call, so setting ConnectionString on an instance
    ''' changes where rows are written but not where they are read or deleted.
    ''' </summary>
    Public Class CLS_SubirDatosPHRdal

        ''' <summary>
        ''' Every method resolves its table from this book name, and it is also passed to
        ''' InsertinBook and UpdateinBook, so changing it points all of them at a different book at
        ''' once.
        ''' </summary>
        Public Const BookName As String = "SubirDatosPHR"

        ''' <summary>
        ''' Stays Nothing until the constructor finds a usable global connection string or a caller
        ''' sets the property.
        ''' </summary>
        Private m_ConnectionString As String
        Public Property ConnectionString() As String
            Get
                Return m_ConnectionString
            End Get
            Set(ByVal Value As String)
                m_ConnectionString = Value
            End Set
        End Property

        ''' <summary>
        ''' Copies the system connection string only when the global configuration exists and the
        ''' string is not empty. Otherwise ConnectionString stays Nothing until a caller sets it,
        ''' and Insert and Update pass that Nothing on to the book helpers.
        ''' </summary>
        Sub New()
            If LORVAVEX.PROCNASA.GLOBAL.CONFIG IsNot Nothing Then
                If Not String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
                    Me.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns anio and cuenta for every live row, in whatever order the database yields, since
        ''' there is no ORDER BY. These rows hold only two columns, so they cannot be passed to
        ''' GetEntityObject(Row), which indexes TipoInf and the other columns by name and would
        ''' throw.
        ''' </summary>
        Shared Function GetSimpleHelpTable() As DataTable
            Try
                ' If the global CONFIG is Nothing, reading SystemConnectionString throws here, and
                ' the Catch below turns that into the prefixed exception.
                Dim tableName As String = GetHeaderTableName(BookName, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                Return SqlHelper.ExecuteDatatable(String.Format("Select anio, cuenta FROM {0} WHERE num_doc > 0;", tableName), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Catch ex As Exception
                ' Only ex.Message survives. The new Exception has no InnerException, so callers
                ' lose the original exception type and stack trace and see just this prefixed
                ' text.
                Dim errmsg As String = String.Format("CLS_Config141H_E00113DAL.GetSimpleHelpTable: {0}", ex.Message)
                Console.WriteLine(errmsg)
                Throw New Exception(errmsg)
            End Try
        End Function

        ''' <summary>
        ''' Looks up a live row whose Cuenta equals idProceso. For idProceso 1050 the query is
        ''' SELECT * FROM &lt;table&gt; WHERE Cuenta = 1050 AND num_doc &gt; 0. When several rows
        ''' match, only the first one returned is mapped.
        ''' </summary>
        Shared Function GetEntityObject(idProceso As Integer) As CLS_SubirDatosPHRInfo
            Dim Config141H_E00113Info As CLS_SubirDatosPHRInfo = Nothing
            Try
                ' An empty table name leads to the throw further down instead of a query. That
                ' throw is caught by this method's own Catch, so the caller sees the message with
                ' the prefix added once.
                Dim tableName As String = GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(tableName) Then
                    Dim dt As DataTable = SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE Cuenta = {1} AND num_doc > 0", tableName, idProceso), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                    ' A Nothing table and an empty table are treated the same way: the result
                    ' stays Nothing and no exception is raised.
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        Config141H_E00113Info = GetEntityObject(dt.Rows(0))
                    End If
                Else
                    Throw New Exception(String.Format("No encontré la tabla de encabezado del book {0}", BookName))
                End If
            Catch ex As Exception
                Dim errmsg As String = String.Format("CLS_Config141H_E00113DAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(errmsg)
                Throw New Exception(errmsg)
            End Try
            ' Nothing here means there is no live row for that account, either because none exists
            ' or because Delete has negated its num_doc.
            Return Config141H_E00113Info
        End Function

        ''' <summary>
        ''' Builds a new CLS_SubirDatosPHRInfo from one row. Every column named here must exist in
        ''' the row's table, because indexing a DataRow by a missing column name throws. A DBNull
        ''' value leaves the property at whatever the new object starts with. A Nothing row is
        ''' rejected with an exception.
        ''' </summary>
        Shared Function GetEntityObject(Row As DataRow) As CLS_SubirDatosPHRInfo
            Try
                If Row IsNot Nothing Then
                    Dim infoOld As New CLS_SubirDatosPHRInfo

                    With infoOld
                        ' CInt rounds rather than truncates, and ties go to the even number: 2.5
                        ' becomes 2 and 3.5 becomes 4. Anio, TipoInf, Cuenta, Depto, Sucursal and
                        ' CuentaDepto therefore need whole values to come back unchanged.
                        If Not IsDBNull(Row("Anio")) Then
                            .anio = CInt(Row("Anio"))
                        End If

                        If Not IsDBNull(Row("TipoInf")) Then
                            .tipoinf = CInt(Row("TipoInf"))
                        End If

                        If Not IsDBNull(Row("Cuenta")) Then
                            .cuenta = CInt(Row("Cuenta"))
                        End If

                        If Not IsDBNull(Row("Depto")) Then
                            .depto = CInt(Row("Depto"))
                        End If

                        If Not IsDBNull(Row("Sucursal")) Then
                            .sucursal = CInt(Row("Sucursal"))
                        End If

                        ' Balance columns are written as Numeric and read back through CDec, which
                        ' keeps the fraction, so a read-then-update cycle stores the same values.
                        If Not IsDBNull(Row("Sal00")) Then
                            .sal00 = CDec(Row("Sal00"))
                        End If

                        If Not IsDBNull(Row("Ene")) Then
                            .ene = CDec(Row("Ene"))
                        End If

                        If Not IsDBNull(Row("Feb")) Then
                            .feb = CDec(Row("Feb"))
                        End If

                        If Not IsDBNull(Row("Mar")) Then
                            .mar = CDec(Row("Mar"))
                        End If

                        If Not IsDBNull(Row("Abr")) Then
                            .abr = CDec(Row("Abr"))
                        End If

                        If Not IsDBNull(Row("May")) Then
                            .may = CDec(Row("May"))
                        End If

                        If Not IsDBNull(Row("Jun")) Then
                            .jun = CDec(Row("Jun"))
                        End If

                        If Not IsDBNull(Row("Jul")) Then
                            .jul = CDec(Row("Jul"))
                        End If

                        If Not IsDBNull(Row("Ago")) Then
                            .ago = CDec(Row("Ago"))
                        End If

                        If Not IsDBNull(Row("Sep")) Then
                            .sep = CDec(Row("Sep"))
                        End If

                        If Not IsDBNull(Row("Oct")) Then
                            .oct = CDec(Row("Oct"))
                        End If

                        If Not IsDBNull(Row("Nov")) Then
                            .nov = CDec(Row("Nov"))
                        End If

                        If Not IsDBNull(Row("Dic")) Then
                            .dic = CDec(Row("Dic"))
                        End If

                        ' Ini, TnombreMes and the TendMovtosMes columns are converted with CStr.
                        ' When such a column is DBNull, the property keeps the value the new
                        ' object starts with rather than becoming an empty string.
                        If Not IsDBNull(Row("Ini")) Then
                            .ini = CStr(Row("Ini"))
                        End If

                        ' CDate takes a DateTime column value as it is; a text value would instead
                        ' be parsed using the current culture.
                        If Not IsDBNull(Row("UltFha")) Then
                            .ultfha = CDate(Row("UltFha"))
                        End If

                        If Not IsDBNull(Row("CuentaDepto")) Then
                            .cuentadepto = CInt(Row("CuentaDepto"))
                        End If

                        ' The totals T00, Tmes, Tacu and TMesAnt go through the same CDec conversion
                        ' as the monthly balances.
                        If Not IsDBNull(Row("T00")) Then
                            .t00 = CDec(Row("T00"))
                        End If

                        If Not IsDBNull(Row("Tmes")) Then
                            .tmes = CDec(Row("Tmes"))
                        End If

                        If Not IsDBNull(Row("Tacu")) Then
                            .tacu = CDec(Row("Tacu"))
                        End If

                        If Not IsDBNull(Row("TMesAnt")) Then
                            .tmesant = CDec(Row("TMesAnt"))
                        End If

                        If Not IsDBNull(Row("TnombreMes")) Then
                            .tnombremes = CStr(Row("TnombreMes"))
                        End If

                        ' The twelve TendMovtosMes columns are read in month order, and Insert and
                        ' Update list them in the same order. Adding a month column means changing
                        ' all three places.
                        If Not IsDBNull(Row("TendMovtosMes01")) Then
                            .TendMovtosMes01 = CStr(Row("TendMovtosMes01"))
                        End If

                        If Not IsDBNull(Row("TendMovtosMes02")) Then
                            .TendMovtosMes02 = CStr(Row("TendMovtosMes02"))
                        End If

                        If Not IsDBNull(Row("TendMovtosMes03")) Then
                            .TendMovtosMes03 = CStr(Row("TendMovtosMes03"))
                        End If

                        If Not IsDBNull(Row("TendMovtosMes04")) Then
                            .TendMovtosMes04 = CStr(Row("TendMovtosMes04"))
                        End If

                        If Not IsDBNull(Row("TendMovtosMes05")) Then
                            .TendMovtosMes05 = CStr(Row("TendMovtosMes05"))
                        End If

                        If Not IsDBNull(Row("TendMovtosMes06")) Then
                            .TendMovtosMes06 = CStr(Row("TendMovtosMes06"))
                        End If

                        If Not IsDBNull(Row("TendMovtosMes07")) Then
                            .TendMovtosMes07 = CStr(Row("TendMovtosMes07"))
                        End If

                        If Not IsDBNull(Row("TendMovtosMes08")) Then
                            .TendMovtosMes08 = CStr(Row("TendMovtosMes08"))
                        End If

                        If Not IsDBNull(Row("TendMovtosMes09")) Then
                            .TendMovtosMes09 = CStr(Row("TendMovtosMes09"))
                        End If

                        If Not IsDBNull(Row("TendMovtosMes10")) Then
                            .TendMovtosMes10 = CStr(Row("TendMovtosMes10"))
                        End If

                        If Not IsDBNull(Row("TendMovtosMes11")) Then
                            .TendMovtosMes11 = CStr(Row("TendMovtosMes11"))
                        End If

                        If Not IsDBNull(Row("TendMovtosMes12")) Then
                            .TendMovtosMes12 = CStr(Row("TendMovtosMes12"))
                        End If

                    End With
                    Return infoOld
                Else
                    ' This throw happens inside the Try, so it reaches the caller wrapped with the
                    ' GetEntityObject prefix.
                    Throw New Exception("No recibí el parámetro correctamente.")
                End If
            Catch ex As Exception
                Dim errmsg As String = String.Format("CLS_Config141H_E00113DAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(errmsg)
                Throw New Exception(errmsg)
            End Try
        End Function

        ''' <summary>
        ''' Builds one CLS_FieldValues entry for each column, holding the column name, the value as
        ''' text and a FieldType tag. The list goes to InsertinBook for this book, and that method's
        ''' integer result is returned. It uses the instance ConnectionString, so an instance
        ''' created without global configuration passes Nothing.
        ''' </summary>
        Public Function Insert(Config141H_E00113Info As CLS_SubirDatosPHRInfo) As Integer
            Try
                If Config141H_E00113Info IsNot Nothing Then
                    With Config141H_E00113Info
                        Dim data As New List(Of CLS_FieldValues)
                        ' CStr formats numbers with the current culture. A decimal 1234.5 becomes
                        ' "1234,5" under a comma-decimal culture, and that string plus its
                        ' FieldType tag is all the book helper receives for the column.
                        data.Add(New CLS_FieldValues("Anio", CStr(.anio), ModEnums.FieldType.[Integer]))
                        data.Add(New CLS_FieldValues("TipoInf", CStr(.tipoinf), ModEnums.FieldType.[Integer]))
                        data.Add(New CLS_FieldValues("Cuenta", CStr(.cuenta), ModEnums.FieldType.[Integer]))
                        data.Add(New CLS_FieldValues("Depto", CStr(.depto), ModEnums.FieldType.[Integer]))
                        data.Add(New CLS_FieldValues("Sucursal", CStr(.sucursal), ModEnums.FieldType.[Integer]))
                        data.Add(New CLS_FieldValues("Sal00", CStr(.sal00), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Ene", CStr(.ene), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Feb", CStr(.feb), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Mar", CStr(.mar), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Abr", CStr(.abr), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("May", CStr(.may), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Jun", CStr(.jun), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Jul", CStr(.jul), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Ago", CStr(.ago), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Sep", CStr(.sep), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Oct", CStr(.oct), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Nov", CStr(.nov), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Dic", CStr(.dic), ModEnums.FieldType.Numeric))
                        ' Text fields are passed as they are, without CStr, so a Nothing property
                        ' reaches the helper as Nothing rather than an empty string.
                        data.Add(New CLS_FieldValues("Ini", .ini, ModEnums.FieldType.Text))
                        ' When ultfha holds a Date, CStr omits the time part if it is exactly
                        ' midnight. For example, the 5th at 00:00 is sent as the date alone.
                        data.Add(New CLS_FieldValues("UltFha", CStr(.ultfha), ModEnums.FieldType.[Date]))
                        data.Add(New CLS_FieldValues("CuentaDepto", CStr(.cuentadepto), ModEnums.FieldType.[Integer]))
                        data.Add(New CLS_FieldValues("T00", CStr(.t00), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Tmes", CStr(.tmes), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Tacu", CStr(.tacu), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("TMesAnt", CStr(.tmesant), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("TnombreMes", .tnombremes, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes01", .TendMovtosMes01, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes02", .TendMovtosMes02, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes03", .TendMovtosMes03, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes04", .TendMovtosMes04, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes05", .TendMovtosMes05, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes06", .TendMovtosMes06, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes07", .TendMovtosMes07, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes08", .TendMovtosMes08, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes09", .TendMovtosMes09, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes10", .TendMovtosMes10, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes11", .TendMovtosMes11, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes12", .TendMovtosMes12, ModEnums.FieldType.Text))

                        ' The third argument is Nothing, and the helper's result is returned
                        ' unchanged to the caller.
                        Return InsertinBook(BookName, data, Nothing, ConnectionString())
                    End With
                Else
                    ' This throw happens inside the Try, so the Catch below rethrows it with the
                    ' Insert prefix added.
                    Throw New Exception("No recibí los parámetros para realizar esta operación.")
                End If
            Catch ex As Exception
                Dim errmsg As String = String.Format("CLS_SemaphoreConfigInfo.Insert: {0}", ex.Message)
                Console.WriteLine(errmsg)
                Throw New Exception(errmsg)
            End Try
        End Function

        ''' <summary>
        ''' Sends every column again, Cuenta included, and returns UpdateinBook's integer result
        ''' unchanged. A Nothing argument raises an exception, as in Insert.
        ''' </summary>
        Public Function Update(Config141H_E00113Info As CLS_SubirDatosPHRInfo) As Integer
            Try
                If Config141H_E00113Info IsNot Nothing Then
                    With Config141H_E00113Info
                        ' This column list matches Insert entry for entry. Keep both lists and
                        ' GetEntityObject(Row) in step whenever a column is added, renamed or
                        ' retyped.
                        Dim data As New List(Of CLS_FieldValues)
                        data.Add(New CLS_FieldValues("Anio", CStr(.anio), ModEnums.FieldType.[Integer]))
                        data.Add(New CLS_FieldValues("TipoInf", CStr(.tipoinf), ModEnums.FieldType.[Integer]))
                        data.Add(New CLS_FieldValues("Cuenta", CStr(.cuenta), ModEnums.FieldType.[Integer]))
                        data.Add(New CLS_FieldValues("Depto", CStr(.depto), ModEnums.FieldType.[Integer]))
                        data.Add(New CLS_FieldValues("Sucursal", CStr(.sucursal), ModEnums.FieldType.[Integer]))
                        data.Add(New CLS_FieldValues("Sal00", CStr(.sal00), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Ene", CStr(.ene), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Feb", CStr(.feb), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Mar", CStr(.mar), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Abr", CStr(.abr), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("May", CStr(.may), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Jun", CStr(.jun), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Jul", CStr(.jul), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Ago", CStr(.ago), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Sep", CStr(.sep), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Oct", CStr(.oct), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Nov", CStr(.nov), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Dic", CStr(.dic), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Ini", .ini, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("UltFha", CStr(.ultfha), ModEnums.FieldType.[Date]))
                        data.Add(New CLS_FieldValues("CuentaDepto", CStr(.cuentadepto), ModEnums.FieldType.[Integer]))
                        data.Add(New CLS_FieldValues("T00", CStr(.t00), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Tmes", CStr(.tmes), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("Tacu", CStr(.tacu), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("TMesAnt", CStr(.tmesant), ModEnums.FieldType.Numeric))
                        data.Add(New CLS_FieldValues("TnombreMes", .tnombremes, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes01", .TendMovtosMes01, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes02", .TendMovtosMes02, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes03", .TendMovtosMes03, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes04", .TendMovtosMes04, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes05", .TendMovtosMes05, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes06", .TendMovtosMes06, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes07", .TendMovtosMes07, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes08", .TendMovtosMes08, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes09", .TendMovtosMes09, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes10", .TendMovtosMes10, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes11", .TendMovtosMes11, ModEnums.FieldType.Text))
                        data.Add(New CLS_FieldValues("TendMovtosMes12", .TendMovtosMes12, ModEnums.FieldType.Text))

                        ' The fourth argument is the object's own cuenta, the same value sent for
                        ' the Cuenta column above, so the key passed and the Cuenta written are
                        ' always equal.
                        Return UpdateinBook(BookName, data, Nothing, .cuenta, ConnectionString())
                    End With
                Else
                    Throw New Exception("No recibí los parámetros para realizar esta operación.")
                End If
            Catch ex As Exception
                Dim errmsg As String = String.Format("CLS_SemaphoreConfigDAL.Update: {0}", ex.Message)
                Console.WriteLine(errmsg)
                Throw New Exception(errmsg)
            End Try
        End Function

        ''' <summary>
        ''' Soft-deletes the live rows of account idProceso by negating num_doc, and returns the
        ''' number of rows changed, which is 0 when none were live. For idProceso 1050 the
        ''' statement's filter is WHERE Cuenta = 1050 AND num_doc &gt; 0.
        ''' </summary>
        Shared Function Delete(idProceso As Integer) As Integer
            Try
                ' GetHeaderTableName is called without a connection string here, as in
                ' GetEntityObject(idProceso).
                Dim tableName As String = GetHeaderTableName(BookName)
                ' When the table name is empty, this block is skipped and the function ends
                ' without a Return, so it yields 0, the same result as deleting nothing.
                If Not String.IsNullOrEmpty(tableName) Then
                    ' Only live rows are negated. A num_doc of 7 becomes -7 and disappears from
                    ' reads, and a second call on the same account leaves -7 as it is. A row with
                    ' num_doc 0 stays 0 and is never visible either way.
                    ' @@RowCount counts only the rows negated by this call.
                    Return CInt(SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET num_doc = (num_Doc * -1) WHERE {1} = {2} AND num_doc > 0; select @@RowCount;", tableName, "Cuenta", idProceso), PROCNASA.GLOBAL.CONFIG.SystemConnectionString))
                End If
            Catch ex As Exception
                ' Failures from the UPDATE or from converting the scalar result with CInt are
                ' rethrown with the Delete prefix and without the original exception attached.
                Dim errmsg As String = String.Format("CLS_Config141H_E00113DAL.Delete: {0}", ex.Message)
                Console.WriteLine(errmsg)
                Throw New Exception(errmsg)
            End Try
        End Function


    End Class
End Namespace
