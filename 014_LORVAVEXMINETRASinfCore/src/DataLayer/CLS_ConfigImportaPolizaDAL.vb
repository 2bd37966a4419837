' Reads and writes configuration records of the eConfigImportaPoliza book. The Shared methods
' resolve the book's header table through Functions.GetHeaderTableName and run SQL on
' [GLOBAL].CONFIG.SystemConnectionString. Insert and Update are instance methods: they pass a
' field list to Functions.InsertinBook and UpdateinBook together with the instance
' ConnectionString. Delete is soft: it negates num_doc, which is why every read filters on num_doc
' > 0. GetEntityObject by id passes its first row to the DataRow overload, the one place where
' columns become CLS_ConfigImportaPolizaInfo properties; Insert and Update write the same columns
' back, storing the two booleans as 1 or 0.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects

Namespace DataLayer
Public Class CLS_ConfigImportaPolizaDAL

#Region "Declaraciones constantes"
    ''' <summary>
    ''' Book name given to the Functions helpers, which resolve the physical table from it at run
    ''' time.
    ''' </summary>
    Public Const BookName As String = "eConfigImportaPoliza"
    Public Const HeaderTableName As String = "eConfigImportaPoliza"
#End Region

#Region "Atributos"
    ''' <summary>
    ''' Only Insert and Update read this value; the Shared methods use
    ''' [GLOBAL].CONFIG.SystemConnectionString directly.
    ''' </summary>
    Private m_ConnectionString As String
#End Region

#Region "Propiedades"
    Public Property ConnectionString() As String
        Get
            ConnectionString = m_ConnectionString
        End Get
        Set(ByVal Value As String)
            m_ConnectionString = Value
        End Set
    End Property
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The system connection string is copied only when the global config exists and holds a
    ''' non-empty value. Otherwise ConnectionString stays Nothing until a caller sets it, and Insert
    ''' or Update would pass Nothing to the book functions.
    ''' </summary>
    Public Sub New()
        If (Not [GLOBAL].CONFIG Is Nothing) AndAlso Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
            ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
        End If
    End Sub
#End Region

#Region "Métodos Shared"
    ''' <summary>
    ''' Returns only NumProceso and NombreProceso for live rows. No ORDER BY is applied, so rows
    ''' come back in whatever order the server returns.
    ''' </summary>
    Public Shared Function GetSimpleHelpTable() As DataTable
        Try
            ' This overload of GetHeaderTableName receives the connection string explicitly,
            ' unlike the calls in GetEntityObject and Delete.
            Dim TableName As String = Functions.GetHeaderTableName(CLS_ConfigImportaPolizaDAL.BookName, [GLOBAL].CONFIG.SystemConnectionString)
            Dim sSql As String
            sSql = String.Format("Select NumProceso, NombreProceso FROM {0} WHERE num_doc > 0;", TableName)
            Return SqlHelper.ExecuteDatatable(sSql, [GLOBAL].CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim StrError As String
            StrError = String.Format("CLS_ConfigImportaPolizasDAL.GetSimpleHelpTable: {0}", ex.Message)
            Console.WriteLine(StrError)
            Throw New Exception(StrError)
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when no live row has the given NumProceso; when several rows match, only the
    ''' first one returned is used.
    ''' </summary>
    Public Shared Function GetEntityObject(ByVal idProceso As Integer) As CLS_ConfigImportaPolizaInfo
        Dim oCLS_ConfigImportaPolizaInfo As CLS_ConfigImportaPolizaInfo = Nothing
        Try
            Dim TableName As String = Functions.GetHeaderTableName(CLS_ConfigImportaPolizaDAL.BookName)
            ' An empty table name raises an exception in the Else branch, and the Catch below
            ' wraps that exception again with its prefix.
            If Not String.IsNullOrEmpty(TableName) Then
                Dim sSQL As String = String.Format("SELECT * FROM {0} WHERE NumProceso = {1} AND num_doc > 0", TableName, idProceso)
                Dim Data As DataTable = CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(sSQL, [GLOBAL].CONFIG.SystemConnectionString)
                If Data IsNot Nothing AndAlso Data.Rows.Count > 0 Then
                    ' Errors from the DataRow overload arrive already prefixed, so the outer Catch
                    ' adds a second prefix, giving "CLS_ConfigImportaPolizaDAL.GetEntityObject:
                    ' CLS_ConfigImportaPolizaDAL.GetEntityObject: " followed by the inner message.
                    oCLS_ConfigImportaPolizaInfo = GetEntityObject(Data.Rows(0))
                End If
            Else
                Throw New Exception(String.Format("No encontré la tabla de encabezado del book {0}", CLS_ConfigImportaPolizaDAL.BookName))
            End If
        Catch ex As Exception
            Dim StrError As String
            StrError = String.Format("CLS_ConfigImportaPolizaDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(StrError)
            Throw New Exception(StrError)
        End Try
        Return oCLS_ConfigImportaPolizaInfo
    End Function

    ''' <summary>
    ''' Maps one row to a new CLS_ConfigImportaPolizaInfo. Each column is copied only when it is not
    ''' DBNull, so a null column leaves that property at the entity's own default. If the row lacks
    ''' any listed column, the DataRow indexer throws and the Catch reports it. A Nothing row raises
    ''' an exception instead of returning Nothing.
    ''' </summary>
    Public Shared Function GetEntityObject(ByVal Row As DataRow) As CLS_ConfigImportaPolizaInfo
        Try
            If Row IsNot Nothing Then
                Dim lfCLS_ConfigImportaPolizaInfo As New CLS_ConfigImportaPolizaInfo
                With lfCLS_ConfigImportaPolizaInfo
                    ' num_doc becomes Id; Update later writes Id back as num_doc and also passes
                    ' it as the record key.
                    If Not IsDBNull(Row("num_doc")) Then .Id = CInt(Row("num_doc"))
                    If Not IsDBNull(Row("NumProceso")) Then .NumProceso = CInt(Row("NumProceso"))
                    If Not IsDBNull(Row("NombreProceso")) Then .NombreProceso = Row("NombreProceso")
                    If Not IsDBNull(Row("CveBusqueda1")) Then .CveBusqueda1 = CStr(Row("CveBusqueda1"))
                    If Not IsDBNull(Row("CveBusqueda2")) Then .CveBusqueda2 = CStr(Row("CveBusqueda2"))
                    If Not IsDBNull(Row("BookTemporal")) Then .BookTemporal = Row("BookTemporal")
                    If Not IsDBNull(Row("ClaveSistemaContable")) Then .ClaveSistemaContable = Row("ClaveSistemaContable")
                    If Not IsDBNull(Row("IdCapturaPoliza")) Then .IdCapturaPoliza = CInt(Row("IdCapturaPoliza"))
                    ' The flag is stored as a number and only 1 yields True; 0 or any other value,
                    ' such as 2, yields False.
                    If Not IsDBNull(Row("ImportaLayoutXLS")) Then .ImportaLayoutXLS = IIf(Row("ImportaLayoutXLS") = 1, True, False)
                    If Not IsDBNull(Row("TipoImportaLayoutXLS")) Then .TipoImportaLayoutXLS = CInt(Row("TipoImportaLayoutXLS"))
                    ' Uses the same rule as ImportaLayoutXLS: only a stored 1 becomes True.
                    If Not IsDBNull(Row("ImportaPorFecha")) Then .ImportaPorFecha = IIf(Row("ImportaPorFecha") = 1, True, False)
                End With
                Return lfCLS_ConfigImportaPolizaInfo
            Else
                Throw New Exception("No recibí el parámetro correctamente.")
            End If
        Catch ex As Exception
            Dim StrError As String
            StrError = String.Format("CLS_ConfigImportaPolizaDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(StrError)
            Throw New Exception(StrError)
        End Try
    End Function


#End Region

    ''' <summary>
    ''' Builds the column list for a new record and returns whatever Functions.InsertinBook returns.
    ''' num_doc is not in the list, so the entity's Id is not written.
    ''' </summary>
    Public Function Insert(ByVal ConfigImportaPolizaInfo As CLS_ConfigImportaPolizaInfo) As Integer
        Try
            If Not ConfigImportaPolizaInfo Is Nothing Then
                With ConfigImportaPolizaInfo
                    Dim ListFieldValues As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NumProceso", .NumProceso, ModEnums.FieldType.Numeric))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NombreProceso", .NombreProceso, ModEnums.FieldType.Alfanumeric))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CveBusqueda1", .CveBusqueda1, ModEnums.FieldType.Memo))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CveBusqueda2", .CveBusqueda2, ModEnums.FieldType.Memo))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("BookTemporal", .BookTemporal, ModEnums.FieldType.Alfanumeric))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ClaveSistemaContable", .ClaveSistemaContable, ModEnums.FieldType.Alfanumeric))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("IdCapturaPoliza", .IdCapturaPoliza, ModEnums.FieldType.Numeric))
                    ' Each boolean is written as 1 or 0, which matches the read rule in
                    ' GetEntityObject where only 1 maps back to True.
                    If .ImportaLayoutXLS = True Then
                        ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ImportaLayoutXLS", 1, ModEnums.FieldType.Numeric))
                    Else
                        ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ImportaLayoutXLS", 0, ModEnums.FieldType.Numeric))
                    End If
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoImportaLayoutXLS", .TipoImportaLayoutXLS, ModEnums.FieldType.Numeric))
                    If .ImportaPorFecha = True Then
                        ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ImportaPorFecha", 1, ModEnums.FieldType.Numeric))
                    Else
                        ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ImportaPorFecha", 0, ModEnums.FieldType.Numeric))
                    End If

                    ' The instance ConnectionString is passed here rather than the global one, so
                    ' its value depends on the constructor or on the property setter.
                    Return Functions.InsertinBook(CLS_ConfigImportaPolizaDAL.BookName, ListFieldValues, Nothing, Me.ConnectionString)
                End With
            Else
                Throw New Exception("No recibí los parámetros para realizar esta operación.")
            End If
        Catch ex As Exception
            Dim StrError As String
            StrError = String.Format("CLS_SemaphoreConfigInfo.Insert: {0}", ex.Message)
            Console.WriteLine(StrError)
            Throw New Exception(StrError)
        End Try
    End Function

    ''' <summary>
    ''' Sends the same columns as Insert plus num_doc. The same .Id is also passed to UpdateinBook
    ''' to select the record, so the entity must carry the Id loaded from num_doc.
    ''' </summary>
    Public Function Update(ByVal ConfigImportaPolizaInfo As CLS_ConfigImportaPolizaInfo) As Integer
        Try
            If ConfigImportaPolizaInfo IsNot Nothing Then
                With ConfigImportaPolizaInfo
                    Dim ListFieldValues As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("num_doc", .Id, ModEnums.FieldType.Numeric))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NumProceso", .NumProceso, ModEnums.FieldType.Numeric))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NombreProceso", .NombreProceso, ModEnums.FieldType.Alfanumeric))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CveBusqueda1", .CveBusqueda1, ModEnums.FieldType.Memo))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CveBusqueda2", .CveBusqueda2, ModEnums.FieldType.Memo))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("BookTemporal", .BookTemporal, ModEnums.FieldType.Alfanumeric))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ClaveSistemaContable", .ClaveSistemaContable, ModEnums.FieldType.Alfanumeric))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("IdCapturaPoliza", .IdCapturaPoliza, ModEnums.FieldType.Numeric))
                    If .ImportaLayoutXLS = True Then
                        ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ImportaLayoutXLS", 1, ModEnums.FieldType.Numeric))
                    Else
                        ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ImportaLayoutXLS", 0, ModEnums.FieldType.Numeric))
                    End If
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoImportaLayoutXLS", .TipoImportaLayoutXLS, ModEnums.FieldType.Numeric))
                    If .ImportaPorFecha = True Then
                        ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ImportaPorFecha", 1, ModEnums.FieldType.Numeric))
                    Else
                        ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ImportaPorFecha", 0, ModEnums.FieldType.Numeric))
                    End If
                    Return Functions.UpdateinBook(CLS_ConfigImportaPolizaDAL.BookName, ListFieldValues, Nothing, .Id, Me.ConnectionString)
                End With
            Else
                Throw New Exception("No recibí los parámetros para realizar esta operación.")
            End If
        Catch ex As Exception
            Dim StrError As String
            StrError = String.Format("CLS_SemaphoreConfigDAL.Update: {0}", ex.Message)
            Console.WriteLine(StrError)
            Throw New Exception(StrError)
        End Try
    End Function

    Public Shared Function Delete(ByVal idProceso As Integer) As Integer
        Try
            Dim TableName As String = Functions.GetHeaderTableName(CLS_ConfigImportaPolizaDAL.BookName)
            ' When the table name is empty, no SQL runs and the function falls through to its end,
            ' returning the Integer default 0.
            If Not String.IsNullOrEmpty(TableName) Then
                Dim sSQL As String = String.Format("UPDATE {0} SET num_doc = (num_Doc * -1) WHERE {1} = {2}; select @@RowCount;", TableName, "num_doc", idProceso)
                ' The Object returned by ExecuteScalar is converted implicitly to Integer on
                ' return.
                Return SqlHelper.ExecuteScalar(sSQL, [GLOBAL].CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim StrError As String
            StrError = String.Format("CLS_ConfigImportaPolizaDAL.Delete: {0}", ex.Message)
            Console.WriteLine(StrError)
            Throw New Exception(StrError)
        End Try
    End Function

End Class

End Namespace
