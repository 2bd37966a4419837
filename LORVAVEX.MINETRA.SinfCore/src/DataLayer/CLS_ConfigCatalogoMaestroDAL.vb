' Maintains the master catalog book, whose rows are looked up and deleted by the Cuenta column.
' Reads are Shared: GetSimpleHelpTable lists Cuenta and Depto for live rows (num_doc > 0), and
' GetEntityObject(idProceso) finds the live row with a matching Cuenta and passes it to the
' DataRow overload, which builds a CLS_ConfigCatalogoMaestroInfo. Writes are instance methods:
' Insert and Update turn the info object into a list of CLS_FieldValues and hand it to the book
' functions together with the instance's ConnectionString. Delete soft-deletes matching rows by
' negating num_doc. Failures are logged to the console and rethrown with a method prefix.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Namespace DataLayer

    Public Class CLS_ConfigCatalogoMaestroDAL
        Public Const BookName As String = "CatalogoMaestro"
        Public Property ConnectionString As String

        ''' <summary>
        ''' ConnectionString is read only here, so an instance created while the global
        ''' configuration is missing or has an empty connection string keeps Nothing and passes it
        ''' on to InsertinBook and UpdateinBook.
        ''' </summary>
        Public Sub New()
            If LORVAVEX.PROCNASA.GLOBAL.CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
                ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            End If
        End Sub

        Public Shared Function GetSimpleHelpTable() As DataTable
            Try
                Dim headerTable As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                ' Only these two columns come back, so rows from this table can't go through the
                ' DataRow overload of GetEntityObject, which reads fifteen columns.
                Dim strQuery As String = String.Format("Select Cuenta, Depto FROM {0} WHERE num_doc > 0;", headerTable)
                Return LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strQuery, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_ConfigCatalogoMaestroDAL.GetSimpleHelpTable: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function


        Public Shared Function GetEntityObject(ByVal idProceso As Integer) As CLS_ConfigCatalogoMaestroInfo
            Dim ConfigCatalogoMaestroInfo As CLS_ConfigCatalogoMaestroInfo = Nothing
            Try
                Dim headerTable As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(headerTable) Then
                    ' idProceso is matched against Cuenta, not num_doc; if several live rows share
                    ' that Cuenta, the first row returned is used, and there is no ORDER BY to fix
                    ' which one.
                    Dim startupTable As DataTable = SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE Cuenta = {1} AND num_doc > 0", headerTable, idProceso), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                    ' With no match the result stays Nothing, so callers must handle a null
                    ' return; the back-office reader returns a default object in this case
                    ' instead.
                    If startupTable IsNot Nothing AndAlso startupTable.Rows.Count > 0 Then
                        ConfigCatalogoMaestroInfo = GetEntityObject(startupTable.Rows(0))
                    End If
                Else
                    ' Thrown inside the Try, so the Catch rewraps it and the caller sees it behind
                    ' the method prefix.
                    Throw New Exception(String.Format("No encontré la tabla de encabezado del book {0}", BookName))
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_ConfigCatalogoMaestroDAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
            Return ConfigCatalogoMaestroInfo
        End Function

        ''' <summary>
        ''' A column is copied only when it is not DBNull, so a null leaves the property at the
        ''' default of a new CLS_ConfigCatalogoMaestroInfo. The row must carry all fifteen column
        ''' names or DataRow.Item throws. An integer column whose value does not fit in Integer
        ''' makes CType throw, and that is rewrapped below.
        ''' </summary>
        Public Shared Function GetEntityObject(ByVal Row As DataRow) As CLS_ConfigCatalogoMaestroInfo
            Try
                If Row IsNot Nothing Then
                    Dim ConfigCatalogoMaestroInfo As New CLS_ConfigCatalogoMaestroInfo
                    With ConfigCatalogoMaestroInfo
                        If Not IsDBNull(Row.Item("Cuenta")) Then .Cuenta = CType(Row.Item("Cuenta"), Integer)
                        If Not IsDBNull(Row.Item("Depto")) Then .Depto = CType(Row.Item("Depto"), Integer)
                        If Not IsDBNull(Row.Item("TipoGeneral")) Then .TipoGeneral = CType(Row.Item("TipoGeneral"), String)
                        If Not IsDBNull(Row.Item("CuentaDepto")) Then .CuentaDepto = CType(Row.Item("CuentaDepto"), Integer)
                        If Not IsDBNull(Row.Item("Descripcion")) Then .Descripcion = CType(Row.Item("Descripcion"), String)
                        If Not IsDBNull(Row.Item("Nivel")) Then .Nivel = CType(Row.Item("Nivel"), Integer)
                        If Not IsDBNull(Row.Item("Cta1")) Then .cta1 = CType(Row.Item("Cta1"), String)
                        If Not IsDBNull(Row.Item("Cta2")) Then .cta2 = CType(Row.Item("Cta2"), String)
                        If Not IsDBNull(Row.Item("Cta3")) Then .cta3 = CType(Row.Item("Cta3"), String)
                        If Not IsDBNull(Row.Item("Cta4")) Then .cta4 = CType(Row.Item("Cta4"), String)
                        If Not IsDBNull(Row.Item("Cta5")) Then .cta5 = CType(Row.Item("Cta5"), String)
                        If Not IsDBNull(Row.Item("Cta6")) Then .cta6 = CType(Row.Item("Cta6"), String)
                        If Not IsDBNull(Row.Item("Cta7")) Then .cta7 = CType(Row.Item("Cta7"), String)
                        If Not IsDBNull(Row.Item("Cta8")) Then .cta8 = CType(Row.Item("Cta8"), String)
                        If Not IsDBNull(Row.Item("Tipo")) Then .tipo = CType(Row.Item("Tipo"), String)
                    End With
                    Return ConfigCatalogoMaestroInfo
                Else
                    ' A Nothing row throws here and is rewrapped by the Catch with the method
                    ' prefix.
                    Throw New Exception("No recibí el parámetro correctamente.")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_ConfigCatalogoMaestroDAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function


        ''' <summary>
        ''' The fifteen fields are listed in the same order and with the same type arguments as in
        ''' Update, so a change to a column has to be made in both lists.
        ''' </summary>
        Public Function Insert(ByVal ConfigCatalogoMaestroInfo As CLS_ConfigCatalogoMaestroInfo) As Integer
            Try
                If ConfigCatalogoMaestroInfo IsNot Nothing Then
                    With ConfigCatalogoMaestroInfo
                        Dim tableValues As New List(Of CLS_FieldValues)
                        ' Integer properties are sent as text through CStr, e.g. Cuenta 4100
                        ' becomes "4100"; the FieldType argument travels with that text to the
                        ' book function.
                        tableValues.Add(New CLS_FieldValues("Cuenta", CStr(.Cuenta), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.ftNumeric))
                        tableValues.Add(New CLS_FieldValues("Depto", CStr(.Depto), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.ftString))
                        ' String properties use the two-argument constructor with no FieldType,
                        ' and the property value is passed as it stands, Nothing included.
                        tableValues.Add(New CLS_FieldValues("TipoGeneral", .TipoGeneral))
                        tableValues.Add(New CLS_FieldValues("CuentaDepto", CStr(.CuentaDepto), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.ftNumeric))
                        tableValues.Add(New CLS_FieldValues("Descripcion", .Descripcion))
                        tableValues.Add(New CLS_FieldValues("Nivel", CStr(.Nivel), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.ftString))
                        tableValues.Add(New CLS_FieldValues("Cta1", .cta1))
                        tableValues.Add(New CLS_FieldValues("Cta2", .cta2))
                        tableValues.Add(New CLS_FieldValues("Cta3", .cta3))
                        tableValues.Add(New CLS_FieldValues("Cta4", .cta4))
                        tableValues.Add(New CLS_FieldValues("Cta5", .cta5))
                        tableValues.Add(New CLS_FieldValues("Cta6", .cta6))
                        tableValues.Add(New CLS_FieldValues("Cta7", .cta7))
                        tableValues.Add(New CLS_FieldValues("Cta8", .cta8))
                        tableValues.Add(New CLS_FieldValues("Tipo", .tipo))

                        ' Written with the instance's ConnectionString, whereas the Shared reads
                        ' and Delete use the global system connection string directly.
                        Return CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(CLS_ConfigCatalogoMaestroDAL.BookName, tableValues, Nothing, ConnectionString)
                    End With
                Else
                    ' A Nothing argument throws here and reaches the Catch, which rewraps it with
                    ' the prefix; Update handles a Nothing argument the same way.
                    Throw New Exception("No recibí los parámetros para realizar esta operación.")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_SemaphoreConfigInfo.Insert: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        Public Function Update(ByVal ConfigCatalogoMaestroInfo As CLS_ConfigCatalogoMaestroInfo) As Integer
            Try
                If ConfigCatalogoMaestroInfo IsNot Nothing Then
                    With ConfigCatalogoMaestroInfo
                        Dim tableValues As New List(Of CLS_FieldValues)
                        tableValues.Add(New CLS_FieldValues("Cuenta", CStr(.Cuenta), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.ftNumeric))
                        tableValues.Add(New CLS_FieldValues("Depto", CStr(.Depto), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.ftString))
                        tableValues.Add(New CLS_FieldValues("TipoGeneral", .TipoGeneral))
                        tableValues.Add(New CLS_FieldValues("CuentaDepto", CStr(.CuentaDepto), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.ftNumeric))
                        tableValues.Add(New CLS_FieldValues("Descripcion", .Descripcion))
                        tableValues.Add(New CLS_FieldValues("Nivel", CStr(.Nivel), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.ftString))
                        tableValues.Add(New CLS_FieldValues("Cta1", .cta1))
                        tableValues.Add(New CLS_FieldValues("Cta2", .cta2))
                        tableValues.Add(New CLS_FieldValues("Cta3", .cta3))
                        tableValues.Add(New CLS_FieldValues("Cta4", .cta4))
                        tableValues.Add(New CLS_FieldValues("Cta5", .cta5))
                        tableValues.Add(New CLS_FieldValues("Cta6", .cta6))
                        tableValues.Add(New CLS_FieldValues("Cta7", .cta7))
                        tableValues.Add(New CLS_FieldValues("Cta8", .cta8))
                        tableValues.Add(New CLS_FieldValues("Tipo", .tipo))
                        ' The Long passed to UpdateinBook is Cuenta widened with CLng, e.g. 4100
                        ' becomes 4100L, and the same Cuenta value is also among the fields
                        ' written.
                        Return CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(CLS_ConfigCatalogoMaestroDAL.BookName, tableValues, Nothing, CLng(.Cuenta), ConnectionString)
                    End With
                Else
                    Throw New Exception("No recibí los parámetros para realizar esta operación.")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_SemaphoreConfigDAL.Update: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        Public Shared Function Delete(ByVal idProceso As Integer) As Integer
            Try
                Dim headerTable As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(headerTable) Then
                    Return CInt(LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET num_doc = (num_Doc * -1) WHERE {1} = {2} AND num_doc > 0; select @@RowCount;", headerTable, "Cuenta", idProceso), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString))
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_ConfigCatalogoMaestroDAL.Delete: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
            ' Reached only when the header table name is empty, so a result of 0 means either that
            ' no live row matched or that no table name was found.
            Return 0
        End Function


    End Class

End Namespace
