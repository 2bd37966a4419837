' Reads search-key records from the header table of the book eClaveBusqueda, whose table name is
' resolved at run time through CLS_MAESTRA using the system connection. GetSimpleHelpTable returns
' all rows with a positive num_doc. The String overload of GetEntityObject finds one key and hands
' its first row to the DataRow overload, which maps the columns onto CLS_ClaveBusquedaInfo. Errors
' are rethrown as a plain Exception with a prefixed message.
Namespace DataLayer
Public Class CLS_ClaveBusquedaDAL
    ''' <summary>
    ''' The key used to look up the physical table name; the queries depend on this value, not on
    ''' HeaderTableName.
    ''' </summary>
    Public Const BookName As String = "eClaveBusqueda"
    Public Const HeaderTableName As String = "eClaveBusqueda"

    Public Sub New()

    End Sub

    Public Function GetSimpleHelpTable() As DataTable
        Try
            Dim clsMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            clsMaestra.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            Dim ClaveBusquedaTableName As String = clsMaestra.GetHeaderTableName(CLS_ClaveBusquedaDAL.BookName)
            ' Returns every column of every row with a positive num_doc, with no ordering.
            Dim mySQL As String = String.Format("SELECT * FROM {0} WHERE num_doc > 0 ;", ClaveBusquedaTableName)
            Return PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(mySQL, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

        Catch ex As Exception
            Dim errMessage As String = String.Format("CLS_TipoMovimientosDAL.GetSimpleHelpTable: {0}", ex.Message)
            Console.WriteLine(errMessage)
            Throw New Exception(errMessage)
        End Try
    End Function

    Public Shared Function GetEntityObject(ByVal CveBusqueda As String) As EntityObjects.CLS_ClaveBusquedaInfo
        Dim newEntityObject As EntityObjects.CLS_ClaveBusquedaInfo = Nothing
        Try
            'Carga la tabla maestra del libro
            Dim clsMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            clsMaestra.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            Dim myTableName As String = clsMaestra.GetHeaderTableName(CLS_ClaveBusquedaDAL.BookName)
            If Not String.IsNullOrEmpty(myTableName) Then
                ' Single quotes are doubled so the key stays inside the literal; AB'C becomes
                ' 'AB''C'. When several rows match, only the first is used, and without ORDER BY
                ' which row comes first is not fixed.
                Dim mySQL As String = String.Format("SELECT * FROM {0} WHERE CveBusqueda = '{1}' AND num_doc > 0", myTableName, Replace(CveBusqueda, "'", "''"))
                Dim myData As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(mySQL, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                If myData IsNot Nothing AndAlso myData.Rows.Count > 0 Then
                    newEntityObject = GetEntityObject(myData.Rows(0))
                End If
            Else
                ' This is caught just below and rethrown, so the caller sees the method prefix in
                ' front of this text.
                Throw New Exception(String.Format("No encontré la tabla de encabezado del book {0}", CLS_ClaveBusquedaDAL.BookName))
            End If
        Catch ex As Exception
            Dim errMessage As String = String.Format("CLS_ClaveBusquedaDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(errMessage)
            Throw New Exception(errMessage)
        End Try

        ' Returns Nothing when no row matches; a failure in the DataRow overload arrives here
        ' already prefixed and is prefixed a second time.
        Return newEntityObject
    End Function

    Public Shared Function GetEntityObject(ByVal Row As DataRow) As EntityObjects.CLS_ClaveBusquedaInfo
        Try
            If Row IsNot Nothing Then
                Dim newEntityObj As New EntityObjects.CLS_ClaveBusquedaInfo
                With newEntityObj
                    ' A DBNull column leaves the property at its default, but a column absent from
                    ' the row makes the indexer throw. The values are assigned through implicit
                    ' conversion from Object.
                    If Not IsDBNull(Row("num_doc")) Then .Id = Row("num_doc")
                    If Not IsDBNull(Row("CveBusqueda")) Then .CveBusqueda = Row("CveBusqueda")
                    If Not IsDBNull(Row("Descripcion")) Then .Descripcion = Row("Descripcion")
                    If Not IsDBNull(Row("CveEquivContpaq")) Then .CveEquivContpaq = Row("CveEquivContpaq")
                End With
                Return newEntityObj
            Else
                ' A Nothing row is rejected here instead of returning Nothing, so callers get an
                ' exception.
                Throw New Exception("No recibí el parámetro correctamente.")
            End If
        Catch ex As Exception
            Dim errMessage As String = String.Format("CLS_ClaveBusquedaDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(errMessage)
            Throw New Exception(errMessage)
        End Try
    End Function
End Class
End Namespace
