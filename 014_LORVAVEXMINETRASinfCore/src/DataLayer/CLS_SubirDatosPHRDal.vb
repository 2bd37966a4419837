' Reads, writes and soft-deletes the rows of the book named by BookName, and turns each row into a
' CLS_SubirDatosPHRInfo object column by column. The shared reads first ask GetHeaderTableName for
' the table behind the book, then run SQL against it, and hand the first matching DataRow to the
' row overload of GetEntityObject. Insert and Update go the other way: they flatten the entity
' into an ordered list of name, text value and field type, then pass it to InsertinBook or
' UpdateinBook. The shared methods read [GLOBAL].CONFIG on each call, while the instance methods
' use the connection string copied or set on the object. Every read filters on num_doc > 0, and
' Delete relies on that filter to hide rows by flipping their sign.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.PROCNASA

Namespace DataLayer

    ''' <summary>
    ''' Insert and Update are instance methods and need an object, whose connection string can be
    ''' set; the reads and Delete are Shared and always use the global configuration.
    ''' </summary>
    Public Class CLS_SubirDatosPHRdal
        ''' <summary>
        ''' Key passed to every book helper here. GetHeaderTableName, InsertinBook and UpdateinBook
        ''' all receive it, so changing it points the whole class at another book.
        ''' </summary>
        Public Const BookName As String = "SubirDatosPHR"

#Region "Propiedades"
        ''' <summary>
        ''' Stays Nothing unless the constructor finds a configured value or a caller sets the
        ''' property. Only Insert and Update read it.
        ''' </summary>
        Private m_ConnectionString As String
        Public Property ConnectionString() As String
            Get
                Return m_ConnectionString
            End Get
            Set(ByVal value As String)
                m_ConnectionString = value
            End Set
        End Property
#End Region


        ''' <summary>
        ''' Copies the global connection string once, at construction. If the configuration changes
        ''' later, objects that already exist keep the old value.
        ''' </summary>
        Public Sub New()
            ' AndAlso stops before SystemConnectionString is touched when CONFIG is Nothing. If
            ' either check fails, ConnectionString is left unset rather than set to an empty
            ' string.
            If [GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
            End If
        End Sub

        ''' <summary>
        ''' Returns only the anio and cuenta columns for every live row, for a lookup or help list.
        ''' An empty table means the book has no rows with num_doc &gt; 0.
        ''' </summary>
        Public Shared Function GetSimpleHelpTable() As DataTable
            Try

                ' This overload passes the connection string to the table-name lookup, unlike
                ' GetEntityObject and Delete, which call the one-argument form.
                Dim HeaderTableName As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, [GLOBAL].CONFIG.SystemConnectionString)
                ' The table name goes into the SQL as text, so whatever GetHeaderTableName returns
                ' is used verbatim as the FROM target.
                Dim sql As String = String.Format("Select anio, cuenta FROM {0} WHERE num_doc > 0;", HeaderTableName)
                ' This read uses DataAccess.SqlHelper, while GetEntityObject reads through
                ' SQLDisconectedSchema. Both use the global connection string, not the instance
                ' property.
                Return DataAccess.SqlHelper.ExecuteDatatable(sql, [GLOBAL].CONFIG.SystemConnectionString)

            Catch ex As Exception
                ' The caught exception is replaced by a plain Exception that holds only this
                ' prefixed text. The message is written to the console first, so it shows up even
                ' if a caller swallows the rethrow.
                Dim msg As String = String.Format("CLS_Config141H_E00113DAL.GetSimpleHelpTable: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Looks up one live row by account number. It returns Nothing when no row matches and
        ''' throws when the book has no header table. Despite the parameter name, the value is
        ''' compared with the Cuenta column.
        ''' </summary>
        Public Shared Function GetEntityObject(ByVal idProceso As Integer) As CLS_SubirDatosPHRInfo
            Dim Config141H_E00113Object As CLS_SubirDatosPHRInfo = Nothing
            Try
                ' The one-argument form is used here, so the table name is resolved without the
                ' global connection string being passed in.
                Dim HeaderTableName As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(HeaderTableName) Then

                    ' The id is formatted straight into the WHERE clause as a number. For example,
                    ' idProceso 1050 gives Cuenta = 1050 AND num_doc > 0, so rows already
                    ' soft-deleted by Delete never come back.
                    Dim sql As String = String.Format("SELECT * FROM {0} WHERE Cuenta = {1} AND num_doc > 0", HeaderTableName, idProceso)

                    ' Uses SQLDisconectedSchema rather than SqlHelper. The row handed on must
                    ' carry every column the row overload reads, which SELECT * provides.
                    Dim dt As DataTable = CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(sql, [GLOBAL].CONFIG.SystemConnectionString)

                    ' If several live rows share the account, only the first one in result order
                    ' is mapped and the rest are ignored. A Nothing or empty table leaves the
                    ' result as Nothing.
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        Config141H_E00113Object = GetEntityObject(dt.Rows(0))
                    End If
                Else
                    ' This throw sits inside the Try, so the catch below wraps it again. The
                    ' caller sees the prefix followed by this Spanish text.
                    Throw New Exception(String.Format("No encontré la tabla de encabezado del book {0}", BookName))
                End If
            Catch ex As Exception
                ' Errors from the row overload arrive already prefixed, so they end up prefixed
                ' twice. For example, a missing column yields
                ' "CLS_Config141H_E00113DAL.GetEntityObject:
                ' CLS_Config141H_E00113DAL.GetEntityObject: " followed by the DataRow error text.
                Dim msg As String = String.Format("CLS_Config141H_E00113DAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try

            Return Config141H_E00113Object
        End Function

        ''' <summary>
        ''' Builds an entity from one DataRow. It is used by the id overload and can be called
        ''' directly on rows from any query that returns these column names.
        ''' </summary>
        Public Shared Function GetEntityObject(ByVal Row As DataRow) As CLS_SubirDatosPHRInfo
            Try
                ' A Nothing row is not treated as "no result". It raises the exception below,
                ' which is then wrapped by the catch.
                If Row IsNot Nothing Then

                    Dim Config141H_E00113obj As New CLS_SubirDatosPHRInfo
                    With Config141H_E00113obj

                        ' Each column name must exist in the row's table, or the indexer throws
                        ' and the catch wraps the error. A DBNull value skips the assignment, so
                        ' the property keeps whatever default the new object gave it.
                        If Not IsDBNull(Row("Anio")) Then .anio = CInt(Row("Anio"))
                        If Not IsDBNull(Row("TipoInf")) Then .tipoinf = CInt(Row("TipoInf"))
                        If Not IsDBNull(Row("Cuenta")) Then .cuenta = CInt(Row("Cuenta"))
                        If Not IsDBNull(Row("Depto")) Then .depto = CInt(Row("Depto"))
                        If Not IsDBNull(Row("Sucursal")) Then .sucursal = CInt(Row("Sucursal"))
                        If Not IsDBNull(Row("Sal00")) Then .sal00 = CDec(Row("Sal00"))
                        If Not IsDBNull(Row("Ene")) Then .ene = CDec(Row("Ene"))
                        If Not IsDBNull(Row("Feb")) Then .feb = CDec(Row("Feb"))
                        If Not IsDBNull(Row("Mar")) Then .mar = CDec(Row("Mar"))
                        If Not IsDBNull(Row("Abr")) Then .abr = CDec(Row("Abr"))
                        If Not IsDBNull(Row("May")) Then .may = CDec(Row("May"))
                        If Not IsDBNull(Row("Jun")) Then .jun = CDec(Row("Jun"))
                        If Not IsDBNull(Row("Jul")) Then .jul = CDec(Row("Jul"))
                        If Not IsDBNull(Row("Ago")) Then .ago = CDec(Row("Ago"))
                        If Not IsDBNull(Row("Sep")) Then .sep = CDec(Row("Sep"))
                        If Not IsDBNull(Row("Oct")) Then .oct = CDec(Row("Oct"))
                        If Not IsDBNull(Row("Nov")) Then .nov = CDec(Row("Nov"))
                        If Not IsDBNull(Row("Dic")) Then .dic = CDec(Row("Dic"))
                        ' Strings are copied as stored. A NULL leaves the property at its default
                        ' instead of setting it to an empty string.
                        If Not IsDBNull(Row("Ini")) Then .ini = CStr(Row("Ini"))
                        ' CDate converts the stored value into a Date. A NULL date leaves ultfha
                        ' at the object's default.
                        If Not IsDBNull(Row("UltFha")) Then .ultfha = CDate(Row("UltFha"))
                        If Not IsDBNull(Row("CuentaDepto")) Then .cuentadepto = CInt(Row("CuentaDepto"))
                        If Not IsDBNull(Row("T00")) Then .t00 = CDec(Row("T00"))
                        If Not IsDBNull(Row("Tmes")) Then .tmes = CDec(Row("Tmes"))
                        If Not IsDBNull(Row("Tacu")) Then .tacu = CDec(Row("Tacu"))
                        If Not IsDBNull(Row("TMesAnt")) Then .tmesant = CDec(Row("TMesAnt"))
                        If Not IsDBNull(Row("TnombreMes")) Then .tnombremes = CStr(Row("TnombreMes"))

                        ' The twelve monthly trend columns are read as text, one per month from 01
                        ' to 12. Each follows the same DBNull rule as the fields above.
                        If Not IsDBNull(Row("TendMovtosMes01")) Then .TendMovtosMes01 = CStr(Row("TendMovtosMes01"))
                        If Not IsDBNull(Row("TendMovtosMes02")) Then .TendMovtosMes02 = CStr(Row("TendMovtosMes02"))
                        If Not IsDBNull(Row("TendMovtosMes03")) Then .TendMovtosMes03 = CStr(Row("TendMovtosMes03"))
                        If Not IsDBNull(Row("TendMovtosMes04")) Then .TendMovtosMes04 = CStr(Row("TendMovtosMes04"))
                        If Not IsDBNull(Row("TendMovtosMes05")) Then .TendMovtosMes05 = CStr(Row("TendMovtosMes05"))
                        If Not IsDBNull(Row("TendMovtosMes06")) Then .TendMovtosMes06 = CStr(Row("TendMovtosMes06"))
                        If Not IsDBNull(Row("TendMovtosMes07")) Then .TendMovtosMes07 = CStr(Row("TendMovtosMes07"))
                        If Not IsDBNull(Row("TendMovtosMes08")) Then .TendMovtosMes08 = CStr(Row("TendMovtosMes08"))
                        If Not IsDBNull(Row("TendMovtosMes09")) Then .TendMovtosMes09 = CStr(Row("TendMovtosMes09"))
                        If Not IsDBNull(Row("TendMovtosMes10")) Then .TendMovtosMes10 = CStr(Row("TendMovtosMes10"))
                        If Not IsDBNull(Row("TendMovtosMes11")) Then .TendMovtosMes11 = CStr(Row("TendMovtosMes11"))
                        If Not IsDBNull(Row("TendMovtosMes12")) Then .TendMovtosMes12 = CStr(Row("TendMovtosMes12"))

                    End With

                    Return Config141H_E00113obj
                Else
                    ' Raised inside the Try and rewrapped below, so the message gains the method
                    ' prefix.
                    Throw New Exception("No recibí el parámetro correctamente.")
                End If
            Catch ex As Exception
                ' The text is logged, then rethrown as a new Exception. The original exception
                ' type is not passed to the caller.
                Dim msg As String = String.Format("CLS_Config141H_E00113DAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Sends one entity to InsertinBook and returns that helper's integer result unchanged. It
        ''' uses the instance ConnectionString, which is Nothing if the constructor found no
        ''' configuration and no caller set it.
        ''' </summary>
        Public Function Insert(ByVal Config141H_E00113Info As CLS_SubirDatosPHRInfo) As Integer
            Try
                ' A Nothing argument is rejected before any list is built, and the exception goes
                ' through the same wrapping as other errors.
                If Config141H_E00113Info IsNot Nothing Then

                    With Config141H_E00113Info
                        Dim lista As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)

                        ' Every value travels as a string made by CStr, which formats numbers and
                        ' dates with the current culture. The third argument tags each value as
                        ' Numeric, Money, Text or SmallDateTime for the book helper.
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Anio", CStr(.anio), ModEnums.FieldType.Numeric))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoInf", CStr(.tipoinf), ModEnums.FieldType.Numeric))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Cuenta", CStr(.cuenta), ModEnums.FieldType.Numeric))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Depto", CStr(.depto), ModEnums.FieldType.Numeric))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Sucursal", CStr(.sucursal), ModEnums.FieldType.Numeric))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Sal00", CStr(.sal00), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Ene", CStr(.ene), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Feb", CStr(.feb), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Mar", CStr(.mar), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Abr", CStr(.abr), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("May", CStr(.may), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Jun", CStr(.jun), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Jul", CStr(.jul), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Ago", CStr(.ago), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Sep", CStr(.sep), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Oct", CStr(.oct), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Nov", CStr(.nov), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Dic", CStr(.dic), ModEnums.FieldType.Money))
                        ' Text fields are passed without CStr, so a Nothing string goes into the
                        ' list as Nothing.
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Ini", .ini, ModEnums.FieldType.Text))
                        ' The date is turned into text here and tagged SmallDateTime. An unset
                        ' Date property is sent as the default Date value, not as NULL.
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("UltFha", CStr(.ultfha), ModEnums.FieldType.SmallDateTime))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CuentaDepto", CStr(.cuentadepto), ModEnums.FieldType.Numeric))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("T00", CStr(.t00), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Tmes", CStr(.tmes), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Tacu", CStr(.tacu), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TMesAnt", CStr(.tmesant), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TnombreMes", .tnombremes, ModEnums.FieldType.Text))

                        ' The column names in this list must match the ones GetEntityObject reads,
                        ' so that a row written here can be read back without a missing-column
                        ' error.
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes01", .TendMovtosMes01, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes02", .TendMovtosMes02, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes03", .TendMovtosMes03, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes04", .TendMovtosMes04, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes05", .TendMovtosMes05, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes06", .TendMovtosMes06, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes07", .TendMovtosMes07, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes08", .TendMovtosMes08, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes09", .TendMovtosMes09, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes10", .TendMovtosMes10, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes11", .TendMovtosMes11, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes12", .TendMovtosMes12, ModEnums.FieldType.Text))

                        ' The third argument is Nothing, and no key is passed, unlike Update,
                        ' which also sends .cuenta.
                        Return CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(BookName, lista, Nothing, ConnectionString)
                    End With
                Else
                    ' Reached only when the entity argument is Nothing. The message is wrapped by
                    ' the catch below.
                    Throw New Exception("No recibí los parámetros para realizar esta operación.")
                End If
            Catch ex As Exception
                ' Insert failures are logged and rethrown as a plain Exception with this prefix.
                ' The caller gets no error from InsertinBook other than its message text.
                Dim msg As String = String.Format("CLS_SemaphoreConfigInfo.Insert: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Builds the same list as Insert, in the same order, and passes it to UpdateinBook with
        ''' the account as the key. Like Insert, it depends on the instance ConnectionString.
        ''' </summary>
        Public Function Update(ByVal Config141H_E00113Info As CLS_SubirDatosPHRInfo) As Integer
            Try
                If Config141H_E00113Info IsNot Nothing Then

                    With Config141H_E00113Info
                        Dim lista As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)

                        ' All columns are always sent, including Cuenta itself, so an update
                        ' rewrites every listed field from the entity, not just the changed ones.
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Anio", CStr(.anio), ModEnums.FieldType.Numeric))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoInf", CStr(.tipoinf), ModEnums.FieldType.Numeric))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Cuenta", CStr(.cuenta), ModEnums.FieldType.Numeric))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Depto", CStr(.depto), ModEnums.FieldType.Numeric))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Sucursal", CStr(.sucursal), ModEnums.FieldType.Numeric))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Sal00", CStr(.sal00), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Ene", CStr(.ene), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Feb", CStr(.feb), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Mar", CStr(.mar), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Abr", CStr(.abr), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("May", CStr(.may), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Jun", CStr(.jun), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Jul", CStr(.jul), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Ago", CStr(.ago), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Sep", CStr(.sep), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Oct", CStr(.oct), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Nov", CStr(.nov), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Dic", CStr(.dic), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Ini", .ini, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("UltFha", CStr(.ultfha), ModEnums.FieldType.SmallDateTime))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CuentaDepto", CStr(.cuentadepto), ModEnums.FieldType.Numeric))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("T00", CStr(.t00), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Tmes", CStr(.tmes), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Tacu", CStr(.tacu), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TMesAnt", CStr(.tmesant), ModEnums.FieldType.Money))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TnombreMes", .tnombremes, ModEnums.FieldType.Text))

                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes01", .TendMovtosMes01, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes02", .TendMovtosMes02, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes03", .TendMovtosMes03, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes04", .TendMovtosMes04, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes05", .TendMovtosMes05, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes06", .TendMovtosMes06, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes07", .TendMovtosMes07, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes08", .TendMovtosMes08, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes09", .TendMovtosMes09, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes10", .TendMovtosMes10, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes11", .TendMovtosMes11, ModEnums.FieldType.Text))
                        lista.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TendMovtosMes12", .TendMovtosMes12, ModEnums.FieldType.Text))

                        ' .cuenta is passed as the key argument. The integer returned by
                        ' UpdateinBook is handed back to the caller as is.
                        Return CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(BookName, lista, Nothing, .cuenta, ConnectionString)
                    End With
                Else
                    Throw New Exception("No recibí los parámetros para realizar esta operación.")
                End If
            Catch ex As Exception
                ' Update errors are wrapped and logged the same way as Insert errors, with this
                ' prefix on the message.
                Dim msg As String = String.Format("CLS_SemaphoreConfigDAL.Update: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Hides every live row for an account and returns how many changed. The reads above then
        ''' stop seeing those rows.
        ''' </summary>
        Public Shared Function Delete(ByVal idProceso As Integer) As Integer
            Try
                ' Resolves the table with the one-argument lookup, like GetEntityObject. When no
                ' name comes back, the function ends without a Return, so Visual Basic gives back
                ' the default 0.
                Dim HeaderTableName As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(HeaderTableName) Then

                    ' Soft delete: num_doc changes sign instead of the row being removed. A value
                    ' of 7 becomes -7, and the num_doc > 0 filter in the reads then hides the row.
                    ' Only rows with num_doc > 0 change, so a second call on the same Cuenta leaves
                    ' -7 as it is. A row with num_doc 0 stays at 0 and was never listed.
                    Dim sql As String = String.Format("UPDATE {0} SET num_doc = (num_Doc * -1) WHERE {1} = {2} AND num_doc > 0; select @@RowCount;", HeaderTableName, "Cuenta", idProceso)
                    ' @@RowCount counts every listed row with this Cuenta, so the result can be more than
                    ' 1 when several rows share the account. A result of 0 means nothing matched.
                    Return CInt(DataAccess.SqlHelper.ExecuteScalar(sql, [GLOBAL].CONFIG.SystemConnectionString))
                End If
            Catch ex As Exception
                ' Errors from the SQL call are logged and rethrown with this prefix. A count of 0
                ' is not an error and returns normally.
                Dim msg As String = String.Format("CLS_Config141H_E00113DAL.Delete: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function


    End Class

End Namespace
