' Reads and writes the import-configuration records kept in the "eConfigImportaPoliza" book, and
' maps each row to a CLS_ConfigImportaPolizaInfo. Reads look up the physical header table through
' Functions.GetHeaderTableName and then query it directly, keeping only rows whose num_doc is
' greater than zero. Writes build a list of CLS_FieldValues and pass it to Functions.InsertinBook
' or UpdateinBook using the instance ConnectionString, while the shared methods use
' [GLOBAL].CONFIG.SystemConnectionString. Delete keeps the row but negates num_doc, which hides
' the record from both read queries. Each method writes its failure to the console and rethrows a
' new exception whose message starts with a method label.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation.Common

Namespace DataLayer
	Public Class CLS_ConfigImportaPolizaDAL

        ' Propiedades
        Public Const BookName As String = "eConfigImportaPoliza"
        Public Const HeaderTableName As String = "eConfigImportaPoliza"

        Private m_ConnectionString As String
        ''' <summary>
        ''' Only Insert and Update use this value; the shared methods read the global system
        ''' connection string instead.
        ''' </summary>
        Public Property ConnectionString() As String
            Get
                Return m_ConnectionString
            End Get
            Set(ByVal value As String)
                m_ConnectionString = value
            End Set
        End Property


        ''' <summary>
        ''' The system connection string is copied only when the global configuration exists and its
        ''' value is non-empty; otherwise ConnectionString stays Nothing until a caller sets it, so
        ''' set it before calling Insert or Update in that case.
        ''' </summary>
        Public Sub New()
            If [GLOBAL].CONFIG IsNot Nothing Then
                If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                    ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
                End If
            End If
        End Sub

		''' <summary>
		''' Returns only the NumProceso and NombreProceso columns of active records (num_doc &gt;
		''' 0), one row per record; this overload of GetHeaderTableName is given the system
		''' connection string explicitly.
		''' </summary>
		Public Shared Function GetSimpleHelpTable() As DataTable
			Try
                Dim ImportaPolizaHeaderTable As String = Functions.GetHeaderTableName(BookName, [GLOBAL].CONFIG.SystemConnectionString)
                Return SqlHelper.ExecuteDatatable(String.Format("Select NumProceso, NombreProceso FROM {0} WHERE num_doc > 0;", ImportaPolizaHeaderTable), [GLOBAL].CONFIG.SystemConnectionString)
			Catch ex As Exception
                ' The new exception carries only the message text and does not attach the original
                ' exception, so the original stack trace is lost here.
                Dim ErrMsg As String = String.Format("CLS_ConfigImportaPolizasDAL.GetSimpleHelpTable: {0}", ex.Message)
				Console.WriteLine(ErrMsg)
				Throw New Exception(ErrMsg)
			End Try
		End Function

        ''' <summary>
        ''' Looks up the record by NumProceso, not by num_doc, and maps only the first matching
        ''' active row. Returns Nothing when no row matches, and throws when the book has no header
        ''' table name.
        ''' </summary>
        Public Shared Function GetEntityObject(ByVal idProceso As Integer) As CLS_ConfigImportaPolizaInfo
            Dim emptyReturn As CLS_ConfigImportaPolizaInfo = Nothing

            Try
                Dim _strBookName As String = BookName
                Dim Book As String = Functions.GetHeaderTableName(_strBookName)

                If Not String.IsNullOrEmpty(Book) Then
                    Dim p_objDtbEntities As DataTable = LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NumProceso = {1} AND num_doc > 0", Book, idProceso), [GLOBAL].CONFIG.SystemConnectionString)
                    ' A null table and an empty table both give Nothing, so callers must test for
                    ' Nothing rather than expect an exception.
                    If (p_objDtbEntities Is Nothing OrElse p_objDtbEntities.Rows.Count <= 0) Then Return emptyReturn
                    ' The row overload does the column mapping. If it fails, its already-labelled
                    ' message gets the same label again here, for example
                    ' "CLS_ConfigImportaPolizaDAL.GetEntityObject:
                    ' CLS_ConfigImportaPolizaDAL.GetEntityObject: ...".
                    Return GetEntityObject(p_objDtbEntities.Rows(0))
                Else
                    ' This is thrown inside the Try, so the caller receives it wrapped with the
                    ' method label.
                    Throw New Exception(String.Format("No encontré la tabla de encabezado del book {0}", BookName))
                End If

            Catch ex As Exception
                Dim ErrMsg As String = String.Format("CLS_ConfigImportaPolizaDAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(ErrMsg)
                Throw New Exception(ErrMsg)
            End Try
        End Function

        ''' <summary>
        ''' The row must contain every column read below; a missing column raises an error, which is
        ''' rethrown with the method label. A DBNull value only leaves that property at its default.
        ''' </summary>
        Public Shared Function GetEntityObject(ByVal Row As DataRow) As CLS_ConfigImportaPolizaInfo

            Try
                If Row IsNot Nothing Then
                    Dim _objImportaPolizaInfo As CLS_ConfigImportaPolizaInfo = New CLS_ConfigImportaPolizaInfo()
                    With _objImportaPolizaInfo
                        ' num_doc becomes Id, the document number that Update passes as its key.
                        If Not IsDBNull(Row("num_doc")) Then .Id = CInt(Row("num_doc"))
                        If Not IsDBNull(Row("NumProceso")) Then .NumProceso = CInt(Row("NumProceso"))
                        If Not IsDBNull(Row("NombreProceso")) Then .NombreProceso = CStr(Row("NombreProceso"))
                        If Not IsDBNull(Row("CveBusqueda1")) Then .CveBusqueda1 = CStr(Row("CveBusqueda1"))
                        If Not IsDBNull(Row("CveBusqueda2")) Then .CveBusqueda2 = CStr(Row("CveBusqueda2"))
                        If Not IsDBNull(Row("BookTemporal")) Then .BookTemporal = CStr(Row("BookTemporal"))
                        If Not IsDBNull(Row("ClaveSistemaContable")) Then .ClaveSistemaContable = CStr(Row("ClaveSistemaContable"))
                        If Not IsDBNull(Row("IdCapturaPoliza")) Then .IdCapturaPoliza = CInt(Row("IdCapturaPoliza"))
                        ' The flag columns are stored as numbers: 1 maps to True, and any other
                        ' value, such as 0 or 2, maps to False. The comparison is late-bound
                        ' because Option Strict is Off.
                        If Not IsDBNull(Row("ImportaLayoutXLS")) Then .ImportaLayoutXLS = IIf(Row("ImportaLayoutXLS") = 1, True, False)
                        If Not IsDBNull(Row("TipoImportaLayoutXLS")) Then .TipoImportaLayoutXLS = CInt(Row("TipoImportaLayoutXLS"))
                        If Not IsDBNull(Row("CveFlujo")) Then .CveFlujo = CStr(Row("CveFlujo"))
                        If Not IsDBNull(Row("ImportaPorFecha")) Then .ImportaPorFecha = IIf(Row("ImportaPorFecha") = 1, True, False)
                    End With
                    Return _objImportaPolizaInfo
                Else
                    Throw New Exception("No recibí el parámetro correctamente.")
                End If

            Catch ex As Exception
                Dim ErrMsg As String = String.Format("CLS_ConfigImportaPolizaDAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(ErrMsg)
                Throw New Exception(ErrMsg)
            End Try
        End Function

        ''' <summary>
        ''' Sends every field except num_doc, so the book assigns the document number, and returns
        ''' whatever InsertinBook returns. A null argument throws.
        ''' </summary>
        Public Function Insert(ConfigImportaPolizaInfo As CLS_ConfigImportaPolizaInfo) As Integer

            Try
                If ConfigImportaPolizaInfo IsNot Nothing Then
                    With ConfigImportaPolizaInfo
                        Dim FieldValuesList As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)

                        FieldValuesList.Add(New CLS_FieldValues("NumProceso", .NumProceso, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NumericObject))
                        FieldValuesList.Add(New CLS_FieldValues("NombreProceso", .NombreProceso, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.StringObject))
                        ' CveBusqueda1 and CveBusqueda2 are sent as LookUp fields rather than
                        ' plain strings, and Update sends them the same way.
                        FieldValuesList.Add(New CLS_FieldValues("CveBusqueda1", .CveBusqueda1, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.LookUp))
                        FieldValuesList.Add(New CLS_FieldValues("CveBusqueda2", .CveBusqueda2, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.LookUp))
                        FieldValuesList.Add(New CLS_FieldValues("BookTemporal", .BookTemporal, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.StringObject))
                        FieldValuesList.Add(New CLS_FieldValues("ClaveSistemaContable", .ClaveSistemaContable, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.StringObject))
                        FieldValuesList.Add(New CLS_FieldValues("IdCapturaPoliza", .IdCapturaPoliza, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NumericObject))
                        FieldValuesList.Add(New CLS_FieldValues("CveFlujo", .CveFlujo, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.StringObject))
                        ' Booleans are written as 1 or 0, the same encoding GetEntityObject reads
                        ' back, so both sides must change together.
                        If .ImportaLayoutXLS = True Then
                            FieldValuesList.Add(New CLS_FieldValues("ImportaLayoutXLS", 1, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NumericObject))
                        Else
                            FieldValuesList.Add(New CLS_FieldValues("ImportaLayoutXLS", 0, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NumericObject))
                        End If
                        FieldValuesList.Add(New CLS_FieldValues("TipoImportaLayoutXLS", .TipoImportaLayoutXLS, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NumericObject))
                        If .ImportaPorFecha = True Then
                            FieldValuesList.Add(New CLS_FieldValues("ImportaPorFecha", 1, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NumericObject))
                        Else
                            FieldValuesList.Add(New CLS_FieldValues("ImportaPorFecha", 0, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NumericObject))
                        End If

                        ' Nothing is passed as the third argument here and in Update; the instance
                        ' ConnectionString decides which database is written.
                        Dim result As Integer = Functions.InsertinBook(BookName, FieldValuesList, Nothing, ConnectionString)
                        Return result
                    End With
                Else
                    Throw New Exception("No recibí los parámetros para realizar esta operación.")
                End If

            Catch ex As Exception
                Dim ErrMsg As String = String.Format("CLS_SemaphoreConfigInfo.Insert: {0}", ex.Message)
                Console.WriteLine(ErrMsg)
                Throw New Exception(ErrMsg)
            End Try
        End Function

        ''' <summary>
        ''' Sends the same fields as Insert plus num_doc. .Id is also passed to UpdateinBook as the
        ''' record key, so the entity must carry the stored num_doc, for example one read with
        ''' GetEntityObject.
        ''' </summary>
        Public Function Update(ConfigImportaPolizaInfo As CLS_ConfigImportaPolizaInfo) As Integer

            Try
                If ConfigImportaPolizaInfo IsNot Nothing Then
                    With ConfigImportaPolizaInfo
                        Dim FieldValuesList As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)

                        FieldValuesList.Add(New CLS_FieldValues("num_doc", .Id, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NumericObject))
                        FieldValuesList.Add(New CLS_FieldValues("NumProceso", .NumProceso, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NumericObject))
                        FieldValuesList.Add(New CLS_FieldValues("NombreProceso", .NombreProceso, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.StringObject))
                        FieldValuesList.Add(New CLS_FieldValues("CveBusqueda1", .CveBusqueda1, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.LookUp))
                        FieldValuesList.Add(New CLS_FieldValues("CveBusqueda2", .CveBusqueda2, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.LookUp))
                        FieldValuesList.Add(New CLS_FieldValues("BookTemporal", .BookTemporal, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.StringObject))
                        FieldValuesList.Add(New CLS_FieldValues("ClaveSistemaContable", .ClaveSistemaContable, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.StringObject))
                        FieldValuesList.Add(New CLS_FieldValues("IdCapturaPoliza", .IdCapturaPoliza, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NumericObject))
                        FieldValuesList.Add(New CLS_FieldValues("CveFlujo", .CveFlujo, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.StringObject))
                        If .ImportaLayoutXLS = True Then
                            FieldValuesList.Add(New CLS_FieldValues("ImportaLayoutXLS", 1, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NumericObject))
                        Else
                            FieldValuesList.Add(New CLS_FieldValues("ImportaLayoutXLS", 0, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NumericObject))
                        End If
                        FieldValuesList.Add(New CLS_FieldValues("TipoImportaLayoutXLS", .TipoImportaLayoutXLS, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NumericObject))
                        If .ImportaPorFecha = True Then
                            FieldValuesList.Add(New CLS_FieldValues("ImportaPorFecha", 1, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NumericObject))
                        Else
                            FieldValuesList.Add(New CLS_FieldValues("ImportaPorFecha", 0, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NumericObject))
                        End If

                        Dim result As Integer = Functions.UpdateinBook(BookName, FieldValuesList, Nothing, .Id, ConnectionString)
                        Return result
                    End With
                Else
                    Throw New Exception("No recibí los parámetros para realizar esta operación.")
                End If

            Catch ex As Exception
                Dim ErrMsg As String = String.Format("CLS_SemaphoreConfigDAL.Update: {0}", ex.Message)
                Console.WriteLine(ErrMsg)
                Throw New Exception(ErrMsg)
            End Try
        End Function

        Public Shared Function Delete(ByVal idProceso As Integer) As Integer
            Try
                Dim Book As String = Functions.GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(Book) Then
                    ' ExecuteScalar yields the value of the trailing select @@RowCount, which is
                    ' converted implicitly to Integer because Option Strict is Off.
                    Return SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET num_doc = (num_Doc * -1) WHERE {1} = {2}; select @@RowCount;", Book, "num_doc", idProceso), [GLOBAL].CONFIG.SystemConnectionString)
                End If

            Catch ex As Exception
                Dim ErrMsg As String = String.Format("CLS_ConfigImportaPolizaDAL.Delete: {0}", ex.Message)
                Console.WriteLine(ErrMsg)
                Throw New Exception(ErrMsg)
            End Try
        End Function

    End Class

End Namespace
