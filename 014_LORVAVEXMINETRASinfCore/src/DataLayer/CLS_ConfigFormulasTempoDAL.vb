' Reads and soft-deletes rows of the "FormulasTempo" book's header table, keyed by the month code
' CveMes. Every shared method resolves the table from the book name through
' Functions.GetHeaderTableName and queries through the system connection string in
' PROCNASA.GLOBAL.CONFIG. Only rows with num_doc > 0 are read, and Delete negates num_doc to hide
' a row. A key lookup loads a DataTable and maps its first row through the DataRow overload into a
' CLS_ConfigFormulasTempoInfo. Each method writes its errors to the console and rethrows them with
' a prefix naming a class and method.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Common.General
Imports LORVAVEX.MINETRA.CoreFoundation.Common.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Notifications

#Region "Empresa Info"
Namespace DataLayer
Public Class CLS_ConfigFormulasTempoDAL

    ''' <summary>
    ''' Logical book name, resolved to the physical header table each time a method runs.
    ''' </summary>
    Public Const BookName As String = "FormulasTempo"

#Region "Propiedades"
    ''' <summary>
    ''' Set only by the constructor; the shared methods read PROCNASA.GLOBAL.CONFIG instead of this
    ''' field.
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

#End Region

#Region "Contructor"
    Public Sub New()
        ' If the config is missing or its connection string is empty, ConnectionString stays
        ' Nothing.
        If PROCNASA.GLOBAL.CONFIG IsNot Nothing AndAlso (Not String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString)) Then
            Me.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Returns CveMes and NombreMes for each live row, using the GetHeaderTableName overload that
    ''' is also given the connection string.
    ''' </summary>
    Public Shared Function GetSimpleHelpTable() As DataTable

        Try
            Dim tableName As String = Functions.GetHeaderTableName(BookName, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            ' Rows soft-deleted by Delete have num_doc ≤ 0 and do not appear here.
            Dim strSQL As String = String.Format("Select CveMes, NombreMes FROM {0} WHERE num_doc > 0;", tableName)
            Return PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSQL, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim message As String = String.Format("CLS_ConfigFormulasTempoDAL.GetSimpleHelpTable: {0}", ex.Message)
            Console.WriteLine(message)
            ' Only the message text is carried forward; the original exception's type and stack
            ' trace are dropped.
            Throw New Exception(message)
        End Try

    End Function

#Region "Métodos Selects"
    ''' <summary>
    ''' Consulta y devuelve un Objeto de Negocio
    ''' </summary>
    ''' <param name="idProceso"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetEntityObject(ByVal idProceso As Integer) As CLS_ConfigFormulasTempoInfo

        ' Remains Nothing when no live row has this CveMes, so callers must check for Nothing.
        Dim Result As CLS_ConfigFormulasTempoInfo = Nothing

        Try

            Dim tableName As String = Functions.GetHeaderTableName(BookName)

            If Not String.IsNullOrEmpty(tableName) Then
                ' For idProceso 3 the query is "SELECT * FROM <table> WHERE cvemes = 3 AND num_doc
                ' > 0". SELECT * must return every column the DataRow overload reads.
                Dim strSQL As String = String.Format("SELECT * FROM {0} WHERE cvemes = {1} AND num_doc > 0", tableName, idProceso)
                Dim dt As DataTable = CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(strSQL, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    ' Only the first matching row is mapped. Errors from the mapping arrive
                    ' already prefixed once and get a second prefix below.
                    Result = GetEntityObject(dt.Rows(0))
                End If
            Else
                Throw New Exception(String.Format("No encontré la tabla de encabezado del book {0}", BookName))
            End If

        Catch ex As Exception
            ' Errors from this method appear in the console and in exception messages under the
            ' text CLS_ConfigBackOffice_ConfigDAL.GetEntityObject, not this class's name.
            Dim message As String = String.Format("CLS_ConfigBackOffice_ConfigDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Devuelve un objeto de tipo Entidad usando un DataRow que recibe como parametro
    ''' </summary>
    ''' <param name="Row"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetEntityObject(ByVal Row As DataRow) As CLS_ConfigFormulasTempoInfo

        Try
            If Row IsNot Nothing Then
                Dim Entity As New CLS_ConfigFormulasTempoInfo()
                With Entity

                    ' Each DBNull column leaves its property at the default. A column absent from
                    ' the row raises an error from DataRow, which is wrapped below.
                    If Not IsDBNull(Row("CveMes")) Then .CveMes = CType(Row("CveMes"), Integer)
                    If Not IsDBNull(Row("NombreMes")) Then .NombreMes = CType(Row("NombreMes"), String)
                    If Not IsDBNull(Row("T00")) Then .T00 = CType(Row("T00"), String)
                    If Not IsDBNull(Row("Tmes")) Then .Tmes = CType(Row("Tmes"), String)
                    If Not IsDBNull(Row("Tacu")) Then .Tacu = CType(Row("Tacu"), String)
                    ' The column is named Tmesant and the property TmesAnt.
                    If Not IsDBNull(Row("Tmesant")) Then .TmesAnt = CType(Row("Tmesant"), String)


                End With
                Return Entity
            Else
                ' A Nothing row is treated as an error, whereas the key overload returns Nothing
                ' when nothing matches.
                Throw New Exception("No recibí el parámetro correctamente.")
            End If
        Catch ex As Exception
            Dim message As String = String.Format("CLS_ConfigFormulasTempoDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try

    End Function

#End Region

#Region "Métodos Deletes"


    ''' <summary>
    ''' Returns how many live rows with this CveMes were marked deleted.
    ''' </summary>
    Public Shared Function Delete(ByVal idProceso As Integer) As Integer

        Try

            Dim tableName As String = Functions.GetHeaderTableName(BookName)

            If Not String.IsNullOrEmpty(tableName) Then
                ' num_doc 12 becomes -12 and drops out of every num_doc > 0 read. A second call
                ' leaves it at -12. The scalar is the count of updated rows.
                Dim strSQL As String = String.Format("UPDATE {0} SET num_doc = (num_Doc * -1) WHERE {1} = {2} AND num_doc > 0; select @@RowCount;", tableName, "CveMes", idProceso)

                ' CInt converts the scalar count into the return value.
                Delete = CInt(PROCNASA.DataAccess.SqlHelper.ExecuteScalar(strSQL, PROCNASA.GLOBAL.CONFIG.SystemConnectionString))
                Return Delete
            End If
        Catch ex As Exception
            ' Delete failures are logged and rethrown under the prefix
            ' CLS_ConfigBackOffice_ConfigDAL.Delete.
            Dim message As String = String.Format("CLS_ConfigBackOffice_ConfigDAL.Delete: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try

    End Function


#End Region

End Class
End Namespace
#End Region
