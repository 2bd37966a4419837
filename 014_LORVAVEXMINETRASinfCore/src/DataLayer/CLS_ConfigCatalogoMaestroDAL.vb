' Reads, writes and soft-deletes rows of the master catalogue book, keyed by the integer Cuenta
' column. The physical table is resolved from BookName through Functions.GetHeaderTableName. The
' shared readers and Delete run SQL on the global system connection string and see only rows with
' num_doc above zero. The keyed GetEntityObject feeds its first match to the DataRow overload,
' which maps fifteen columns onto a CLS_ConfigCatalogoMaestroInfo. Insert and Update are instance
' methods that turn that same object into a field list for the book helpers, using the instance
' ConnectionString. Failures are written to the console and rethrown with a prefixed message.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.PROCNASA

Namespace DataLayer
Public Class CLS_ConfigCatalogoMaestroDAL
    Public Const BookName As String = "CatalogoMaestro"
    ''' <summary>
    ''' Read only by the instance methods Insert and Update; the shared methods take the global
    ''' connection string instead.
    ''' </summary>
    Private m_ConnectionString As String
    Public Property ConnectionString As String
        Get
            Return m_ConnectionString
        End Get
        Set(value As String)
            m_ConnectionString = value
        End Set
    End Property
    ''' <summary>
    ''' Leaves ConnectionString as Nothing when the global config or its system connection string is
    ''' missing, and Insert and Update then pass Nothing on to the book helpers. In that case set
    ''' the property by hand before calling them.
    ''' </summary>
    Public Sub New()
        If [GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
            ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
        End If
    End Sub


    ''' <summary>
    ''' Lists Cuenta and Depto of each active row. These rows lack the other thirteen mapped
    ''' columns, so they cannot be passed to GetEntityObject(Row).
    ''' </summary>
    Public Shared Function GetSimpleHelpTable() As DataTable
        Try
            Dim TableName As String = Functions.GetHeaderTableName(CLS_ConfigCatalogoMaestroDAL.BookName, [GLOBAL].CONFIG.SystemConnectionString)
            Dim sqlQuery As String = String.Format("Select Cuenta, Depto FROM {0} WHERE num_doc > 0;", TableName)

            Dim dtx As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sqlQuery, [GLOBAL].CONFIG.SystemConnectionString)
            Return dtx
        Catch ex As System.Exception
            Dim Message As String = String.Format("CLS_ConfigCatalogoMaestroDAL.GetSimpleHelpTable: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New System.Exception(Message)
        End Try
    End Function
    ''' <summary>
    ''' idProceso is formatted straight into the query as a Cuenta value: 1001 gives WHERE Cuenta =
    ''' 1001 AND num_doc &gt; 0. If several active rows share the key, only the first one returned
    ''' is mapped, and the query has no ORDER BY. If none match, the result is Nothing, unlike the
    ''' back-office reader, which returns an empty object. A missing table name throws and is
    ''' rethrown with the method prefix.
    ''' </summary>
    Public Shared Function GetEntityObject(ByVal idProceso As Integer) As CLS_ConfigCatalogoMaestroInfo
        Dim objResult As CLS_ConfigCatalogoMaestroInfo = Nothing
        Try

            Dim TableName As String = Functions.GetHeaderTableName(CLS_ConfigCatalogoMaestroDAL.BookName)
            If Not String.IsNullOrEmpty(TableName) Then
                Dim sqlQuery As String = String.Format("SELECT * FROM {0} WHERE Cuenta = {1} AND num_doc > 0", TableName, idProceso)
                Dim dtx As DataTable = SQLDisconectedSchema.ExecuteDatatable(sqlQuery, [GLOBAL].CONFIG.SystemConnectionString)

                If dtx IsNot Nothing AndAlso dtx.Rows.Count > 0 Then
                    Return GetEntityObject(dtx.Rows(0))
                End If
            Else
                Throw New Exception(String.Format("No encontré la tabla de encabezado del book {0}", CLS_ConfigCatalogoMaestroDAL.BookName))
            End If

        Catch ex As System.Exception
            Dim Message As String = String.Format("CLS_ConfigCatalogoMaestroDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New System.Exception(Message)
        End Try
        Return objResult
    End Function
    ''' <summary>
    ''' Copies each non-null column into its property and leaves defaults for DBNull. The row must
    ''' contain all fifteen columns, since indexing a missing name throws. Values are converted from
    ''' Object to the property types at run time, so a column of an incompatible type ends in the
    ''' wrapped exception rather than a partly filled object.
    ''' </summary>
    Public Shared Function GetEntityObject(ByVal Row As DataRow) As CLS_ConfigCatalogoMaestroInfo
        Try
            If Row IsNot Nothing Then
                Dim ConfiguracionBackOfficeObj As New CLS_ConfigCatalogoMaestroInfo()

                With ConfiguracionBackOfficeObj
                    If Not IsDBNull(Row("Cuenta")) Then .Cuenta = Row("Cuenta")
                    If Not IsDBNull(Row("Depto")) Then .Depto = Row("Depto")
                    If Not IsDBNull(Row("TipoGeneral")) Then .TipoGeneral = Row("TipoGeneral")
                    If Not IsDBNull(Row("CuentaDepto")) Then .CuentaDepto = Row("CuentaDepto")
                    If Not IsDBNull(Row("Descripcion")) Then .Descripcion = Row("Descripcion")
                    If Not IsDBNull(Row("Nivel")) Then .Nivel = Row("Nivel")
                    If Not IsDBNull(Row("Cta1")) Then .cta1 = Row("Cta1")
                    If Not IsDBNull(Row("Cta2")) Then .cta2 = Row("Cta2")
                    If Not IsDBNull(Row("Cta3")) Then .cta3 = Row("Cta3")
                    If Not IsDBNull(Row("Cta4")) Then .cta4 = Row("Cta4")
                    If Not IsDBNull(Row("Cta5")) Then .cta5 = Row("Cta5")
                    If Not IsDBNull(Row("Cta6")) Then .cta6 = Row("Cta6")
                    If Not IsDBNull(Row("Cta7")) Then .cta7 = Row("Cta7")
                    If Not IsDBNull(Row("Cta8")) Then .cta8 = Row("Cta8")
                    If Not IsDBNull(Row("Tipo")) Then .tipo = Row("Tipo")

                End With
                Return ConfiguracionBackOfficeObj
            Else
                Throw New System.Exception("No recibí el parámetro correctamente.")
            End If
        Catch ex As System.Exception
            Dim Message As String = String.Format("CLS_ConfigCatalogoMaestroDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New System.Exception(Message)
        End Try

    End Function
    ''' <summary>
    ''' Builds one name, value and type entry per column. Cuenta and CuentaDepto go as Integer,
    ''' Depto and Nivel as Varchar, and the rest as String, in the same order and with the same
    ''' types as Update. A column added to the info object has to be added here, in Update and in
    ''' the DataRow mapping, or it will not round-trip. The integer from Functions.InsertinBook is
    ''' returned unchanged. A null argument raises an error that the catch rethrows with a prefix.
    ''' </summary>
    Public Function Insert(ByVal ConfigCatalogoMaestroInfo As CLS_ConfigCatalogoMaestroInfo) As Integer
        Try
            If ConfigCatalogoMaestroInfo IsNot Nothing Then
                With ConfigCatalogoMaestroInfo
                    Dim pFieldValues As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Cuenta", .Cuenta, ModEnums.FieldType.Integer))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Depto", .Depto, ModEnums.FieldType.Varchar))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoGeneral", .TipoGeneral, ModEnums.FieldType.String))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CuentaDepto", .CuentaDepto, ModEnums.FieldType.Integer))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Descripcion", .Descripcion, ModEnums.FieldType.String))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Nivel", .Nivel, ModEnums.FieldType.Varchar))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Cta1", .cta1, ModEnums.FieldType.String))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Cta2", .cta2, ModEnums.FieldType.String))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Cta3", .cta3, ModEnums.FieldType.String))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Cta4", .cta4, ModEnums.FieldType.String))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Cta5", .cta5, ModEnums.FieldType.String))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Cta6", .cta6, ModEnums.FieldType.String))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Cta7", .cta7, ModEnums.FieldType.String))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Cta8", .cta8, ModEnums.FieldType.String))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Tipo", .tipo, ModEnums.FieldType.String))

                    Return Functions.InsertinBook(CLS_ConfigCatalogoMaestroDAL.BookName, pFieldValues, Nothing, ConnectionString)
                End With
            Else
                Throw New System.Exception("No recibí los parámetros para realizar esta operación.")
            End If
        Catch ex As System.Exception
            Dim Message As String = String.Format("CLS_SemaphoreConfigInfo.Insert: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New System.Exception(Message)
        End Try

    End Function

    ''' <summary>
    ''' Sends the same fifteen fields as Insert and passes .Cuenta as the key to
    ''' Functions.UpdateinBook, so the key comes from the object being written. To edit a record,
    ''' load it with GetEntityObject(1001), change the other properties and pass it back. Changing
    ''' Cuenta itself changes which key is sent.
    ''' </summary>
    Public Function Update(ByVal ConfigCatalogoMaestroInfo As CLS_ConfigCatalogoMaestroInfo) As Integer
        Try
            If ConfigCatalogoMaestroInfo IsNot Nothing Then
                With ConfigCatalogoMaestroInfo
                    Dim pFieldValues As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)


                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Cuenta", .Cuenta, ModEnums.FieldType.Integer))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Depto", .Depto, ModEnums.FieldType.Varchar))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoGeneral", .TipoGeneral, ModEnums.FieldType.String))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CuentaDepto", .CuentaDepto, ModEnums.FieldType.Integer))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Descripcion", .Descripcion, ModEnums.FieldType.String))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Nivel", .Nivel, ModEnums.FieldType.Varchar))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Cta1", .cta1, ModEnums.FieldType.String))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Cta2", .cta2, ModEnums.FieldType.String))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Cta3", .cta3, ModEnums.FieldType.String))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Cta4", .cta4, ModEnums.FieldType.String))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Cta5", .cta5, ModEnums.FieldType.String))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Cta6", .cta6, ModEnums.FieldType.String))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Cta7", .cta7, ModEnums.FieldType.String))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Cta8", .cta8, ModEnums.FieldType.String))
                    pFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Tipo", .tipo, ModEnums.FieldType.String))

                    ' The integer from UpdateinBook is returned as is. The same Cuenta value
                    ' appears both in the field list and as the key argument.
                    Return Functions.UpdateinBook(CLS_ConfigCatalogoMaestroDAL.BookName, pFieldValues, Nothing, .Cuenta, ConnectionString)
                End With
            Else
                Throw New System.Exception("No recibí los parámetros para realizar esta operación.")
            End If
        Catch ex As System.Exception
            Dim Message As String = String.Format("CLS_SemaphoreConfigDAL.Update: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New System.Exception(Message)
        End Try
    End Function

    ''' <summary>
    ''' Keyed on Cuenta like GetEntityObject(idProceso): once Delete(1001) has changed a row,
    ''' GetEntityObject(1001) returns Nothing because it filters on num_doc &gt; 0. An empty table
    ''' name skips the statement, and the function then returns Integer's default of 0.
    ''' </summary>
    Public Shared Function Delete(ByVal idProceso As Integer) As Integer
        Try

            Dim TableName As String = Functions.GetHeaderTableName(CLS_ConfigCatalogoMaestroDAL.BookName)
            If Not String.IsNullOrEmpty(TableName) Then
                ' Soft delete of every row with this Cuenta: num_doc is negated, so readers
                ' filtering on num_doc > 0 stop seeing it. For example, 42 becomes -42. Deleting
                ' the same Cuenta again leaves it at -42, and a row with num_doc 0 is
                ' unaffected. The returned scalar is the count of rows changed.
                Dim sqlQuery As String = String.Format("UPDATE {0} SET num_doc = (num_Doc * -1) WHERE {1} = {2} AND num_doc > 0; select @@RowCount;", TableName, "Cuenta", idProceso)
                ' ExecuteScalar yields the @@RowCount value as an Object, which is converted to
                ' Integer on return, so 0 means no active row had that Cuenta.
                Return PROCNASA.DataAccess.SqlHelper.ExecuteScalar(sqlQuery, [GLOBAL].CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim Message As String = String.Format("CLS_ConfigCatalogoMaestroDAL.Delete: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New System.Exception(Message)
        End Try
    End Function

End Class
End Namespace
