' Reads and soft-deletes rows of the header table for the "Empresas" book, keyed on ClaveHotel.
' Each shared method gets its table name by passing BookName to GetHeaderTableName and runs SQL
' text against [GLOBAL].CONFIG.SystemConnectionString, so that configuration must be loaded before
' any call. Reads keep only rows whose num_doc is above zero, which is how rows negated by Delete
' drop out. The Int32 GetEntityObject fetches one row and hands it to the DataRow overload, which
' maps its columns onto the info object. On failure each method writes a prefixed message to the
' console and throws a new Exception carrying only that text.
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Data

Namespace DataLayer
Public Class CLS_ConfigEmpresasDAL
    ''' <summary>
    ''' Every shared method derives its table from this name through GetHeaderTableName.
    ''' </summary>
    Public Const BookName = "Empresas"
    Private m_ConnectionString As String
    ''' <summary>
    ''' Only the constructor sets this; the shared methods below never read it and use the global
    ''' system connection string instead.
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
    ''' The value is copied only when CONFIG exists and its string is non-empty, so otherwise
    ''' ConnectionString stays Nothing.
    ''' </summary>
    Public Sub New()
        If [GLOBAL].CONFIG IsNot Nothing Then
            If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
            End If
        End If
    End Sub
    Public Shared Function GetSimpleHelpTable() As DataTable
        Try
            'CONTROL DE TRANSACCION LOCAL
            Dim TableName = GetHeaderTableName(BookName, [GLOBAL].CONFIG.SystemConnectionString)
            ' Returns a single ClaveHotel column holding one row per live record, suitable for a
            ' lookup list.
            Return SqlHelper.ExecuteDatatable(String.Format("Select ClaveHotel FROM {0} WHERE num_doc > 0;", TableName), [GLOBAL].CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim ErrMsg As String = String.Format("CLS_ConfigEmpresasDAL.GetSimpleHelpTable: {0}", ex.Message)
            Console.WriteLine(ErrMsg)
            Throw New Exception(ErrMsg)
        End Try
    End Function
    Public Shared Function GetEntityObject(ByVal idProceso As Int32) As CLS_ConfigEmpresasInfo
        'CONTROL DE TRANSACCION LOCAL
        Dim Entity As CLS_ConfigEmpresasInfo = Nothing
        Try
            Dim TableName = GetHeaderTableName(BookName)
            If Not String.IsNullOrEmpty(TableName) Then
                ' The key is formatted straight into the SQL, so idProceso 12 gives "WHERE
                ' ClaveHotel = 12 AND num_doc > 0".
                Dim dt As DataTable = SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE ClaveHotel = {1} AND num_doc > 0", TableName, idProceso), [GLOBAL].CONFIG.SystemConnectionString)
                ' Only the first returned row is mapped; when no row matches, Entity stays Nothing
                ' and the caller gets Nothing rather than an exception.
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    Entity = GetEntityObject(dt.Rows(0))
                End If
            Else
                ' This is caught by the handler below, so the caller sees it with the method
                ' prefix added.
                Throw New Exception(String.Format("No encontré la tabla de encabezado del book {0}", BookName))
            End If
        Catch ex As Exception
            Dim ErrMsg As String = String.Format("CLS_ConfigEmpresasDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(ErrMsg)
            Throw New Exception(ErrMsg)
        End Try
        Return Entity
    End Function
    Public Shared Function GetEntityObject(ByVal Row As DataRow) As CLS_ConfigEmpresasInfo
        Try
            If Row IsNot Nothing Then
                'CONTROL DE LA TRANSACCION LOCAL
                Dim Entity As New CLS_ConfigEmpresasInfo
                With Entity
                    ' Each column is copied only when it is not DBNull, so a null column leaves
                    ' the property at its default; a missing column makes Row.Item throw, and that
                    ' error is wrapped too.
                    If Not IsDBNull(Row.Item("ClaveHotel")) Then .ClaveHotel = Row.Item("ClaveHotel")
                    If Not IsDBNull(Row.Item("DescripcionHote")) Then .Descripcion = Row.Item("DescripcionHote")
                    If Not IsDBNull(Row.Item("DescripcionLarg")) Then .DescripcionLarga = Row.Item("DescripcionLarg")
                End With
                Return Entity
            Else
                Throw New Exception("No recibí el parámetro correctamente.")
            End If
        Catch ex As Exception
            Dim ErrMsg As String = String.Format("CLS_ConfigEmpresaDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(ErrMsg)
            Throw New Exception(ErrMsg)
        End Try
    End Function
    ''' <summary>
    ''' This is a soft delete: num_doc is negated, so 7 becomes -7 and reads that filter on num_doc
    ''' &gt; 0 skip the row. A second call on the same row leaves it at -7. Returns the number of
    ''' rows updated.
    ''' </summary>
    Public Shared Function Delete(ByVal idProceso As Int32) As Int32
        Try
            Dim TableName = GetHeaderTableName(BookName)
            ' The key column name fills {1} and idProceso fills {2}; when no table name is found,
            ' no UPDATE is run.
            If Not String.IsNullOrEmpty(TableName) Then
                'CONTROL DE LA TRANSACCION LOCAL
                Return SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET num_doc = (num_Doc * -1) WHERE {1} = {2} AND num_doc > 0; select @@RowCount;", TableName, "ClaveHotel", idProceso), [GLOBAL].CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim ErrMsg As String = String.Format("CLS_ConfigEmpresasDAL.Delete: {0}", ex.Message)
            Console.WriteLine(ErrMsg)
            Throw New Exception(ErrMsg)
        End Try
    End Function
End Class
End Namespace
