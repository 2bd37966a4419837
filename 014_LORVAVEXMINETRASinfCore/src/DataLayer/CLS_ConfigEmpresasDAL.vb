' Reads and soft-deletes company rows stored in the header table of the "Empresas" book. Each
' shared method first turns the book name into a physical table name through
' Functions.GetHeaderTableName, then runs SQL on the system connection string in
' PROCNASA.GLOBAL.CONFIG. A row counts as live only while num_doc > 0, and Delete negates num_doc
' so that every read here skips it. The key lookup fetches a DataTable and hands its first row to
' the DataRow overload, which maps columns onto a CLS_ConfigEmpresasInfo. Each method writes its
' failures to the console and rethrows them as a new Exception prefixed with a class and method
' name.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Common.General
Imports LORVAVEX.MINETRA.CoreFoundation.Common.EntityObjects

#Region "Empresa Info"
Namespace DataLayer
Public Class CLS_ConfigEmpresasDAL

    ''' <summary>
    ''' Logical book name, resolved to the real table name at run time on every call rather than
    ''' stored as a table name.
    ''' </summary>
    Public Const BookName As String = "Empresas"

#Region "Propiedades"
    ''' <summary>
    ''' Filled only by the constructor; the shared methods below take their connection string from
    ''' PROCNASA.GLOBAL.CONFIG, not from this field.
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
        ' If the config is Nothing or its connection string is empty, ConnectionString stays
        ' Nothing.
        If PROCNASA.GLOBAL.CONFIG IsNot Nothing AndAlso (Not String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString)) Then
            Me.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Returns one ClaveHotel column holding every live key, using the GetHeaderTableName overload
    ''' that also takes the connection string.
    ''' </summary>
    Public Shared Function GetSimpleHelpTable() As DataTable

        Try
            Dim tableName As String = Functions.GetHeaderTableName(BookName, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            ' The num_doc > 0 filter leaves out rows that Delete has negated.
            Dim strSQL As String = String.Format("Select ClaveHotel FROM {0} WHERE num_doc > 0;", tableName)
            Return PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSQL, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim message As String = String.Format("CLS_ConfigEmpresasDAL.GetSimpleHelpTable: {0}", ex.Message)
            Console.WriteLine(message)
            ' Only the message text survives; the new Exception does not carry the original
            ' exception's type or stack trace.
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
    Public Shared Function GetEntityObject(ByVal idProceso As Integer) As CLS_ConfigEmpresasInfo

        ' Stays Nothing when no live row matches, so an unknown or deleted key returns Nothing
        ' instead of throwing.
        Dim Result As CLS_ConfigEmpresasInfo = Nothing

        Try

            Dim tableName As String = Functions.GetHeaderTableName(BookName)

            If Not String.IsNullOrEmpty(tableName) Then
                ' idProceso is an Integer, so 15 renders as "WHERE ClaveHotel = 15 AND num_doc >
                ' 0". SELECT * must return the three columns that the DataRow overload reads.
                Dim strSQL As String = String.Format("SELECT * FROM {0} WHERE ClaveHotel = {1} AND num_doc > 0", tableName, idProceso)
                Dim dt As DataTable = CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(strSQL, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    ' When several live rows share a key, only the first is mapped. A mapping
                    ' error comes back wrapped twice, e.g. "CLS_ConfigEmpresasDAL.GetEntityObject:
                    ' CLS_ConfigEmpresaDAL.GetEntityObject: …".
                    Result = GetEntityObject(dt.Rows(0))
                End If
            Else
                ' Thrown inside the Try, so it reaches the caller with this method's prefix added.
                Throw New Exception(String.Format("No encontré la tabla de encabezado del book {0}", BookName))
            End If

        Catch ex As Exception
            Dim message As String = String.Format("CLS_ConfigEmpresasDAL.GetEntityObject: {0}", ex.Message)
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
    Public Shared Function GetEntityObject(ByVal Row As DataRow) As CLS_ConfigEmpresasInfo

        Try
            If Row IsNot Nothing Then
                Dim Entity As New CLS_ConfigEmpresasInfo()
                With Entity

                    ' A DBNull column leaves that property at its default. A column missing from
                    ' the row makes DataRow throw, and that error is wrapped below.
                    If Not IsDBNull(Row("ClaveHotel")) Then .ClaveHotel = CType(Row("ClaveHotel"), Integer)
                    If Not IsDBNull(Row("DescripcionHote")) Then .Descripcion = CType(Row("DescripcionHote"), String)
                    If Not IsDBNull(Row("DescripcionLarg")) Then .DescripcionLarga = CType(Row("DescripcionLarg"), String)


                End With
                Return Entity
            Else
                ' A Nothing row is reported as an error rather than returning Nothing, unlike the
                ' key overload when nothing matches.
                Throw New Exception("No recibí el parámetro correctamente.")
            End If
        Catch ex As Exception
            Dim message As String = String.Format("CLS_ConfigEmpresaDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try

    End Function
#End Region

#Region "Métodos Deletes"

    ''' <summary>
    ''' Returns the number of rows marked deleted for the given ClaveHotel.
    ''' </summary>
    Public Shared Function Delete(ByVal idProceso As Integer) As Integer

        Try

            Dim tableName As String = Functions.GetHeaderTableName(BookName)

            If Not String.IsNullOrEmpty(tableName) Then
                ' The sign flip turns num_doc 7 into -7, which hides the row from the num_doc > 0
                ' reads. Calling it again on the same key leaves -7 as it is. @@RowCount returns
                ' the number of rows updated, which is 0 when the key is absent.
                Dim strSQL As String = String.Format("UPDATE {0} SET num_doc = (num_Doc * -1) WHERE {1} = {2} AND num_doc > 0; select @@RowCount;", tableName, "ClaveHotel", idProceso)

                ' CInt turns the scalar row count into the function result.
                Delete = CInt(PROCNASA.DataAccess.SqlHelper.ExecuteScalar(strSQL, PROCNASA.GLOBAL.CONFIG.SystemConnectionString))
                Return Delete
            End If
        Catch ex As Exception
            Dim message As String = String.Format("CLS_ConfigEmpresasDAL.Delete: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try

    End Function

#End Region

End Class
End Namespace
#End Region
