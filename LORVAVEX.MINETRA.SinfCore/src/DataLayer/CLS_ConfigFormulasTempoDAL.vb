' Reads and soft-deletes rows of the header table for the "FormulasTempo" book, keyed on CveMes.
' Each shared method passes BookName to GetHeaderTableName for its table and runs SQL text against
' [GLOBAL].CONFIG.SystemConnectionString, which therefore has to be set before any call. Reads
' filter on num_doc above zero, so rows negated by Delete are skipped. The Int32 GetEntityObject
' queries one row and passes it to the DataRow overload, which copies the month and T columns onto
' the info object. Failures are written to the console and rethrown as a new Exception whose
' message holds a prefix plus the inner message.
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Data

Namespace DataLayer
Public Class CLS_ConfigFormulasTempoDAL
    ''' <summary>
    ''' The name handed to GetHeaderTableName in every shared method to find the table.
    ''' </summary>
    Public Const BookName = "FormulasTempo"
    Private m_ConnectionString As String
    ''' <summary>
    ''' Set by the constructor only; the shared methods read the global connection string directly.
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
    ''' ConnectionString stays Nothing when CONFIG is missing or its system connection string is
    ''' empty.
    ''' </summary>
    Public Sub New()
        If [GLOBAL].CONFIG IsNot Nothing Then
            If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
            End If
        End If
    End Sub
    ''' <summary>
    ''' A null CONFIG also ends up here, raised as a NullReferenceException and rewrapped by the
    ''' handler.
    ''' </summary>
    Public Shared Function GetSimpleHelpTable() As DataTable
        Try
            'CONTROL DE TRANSACCION LOCAL
            Dim TableName = GetHeaderTableName(BookName, [GLOBAL].CONFIG.SystemConnectionString)
            ' Returns CveMes and NombreMes for live rows only, as a lookup list.
            Return SqlHelper.ExecuteDatatable(String.Format("Select CveMes, NombreMes FROM {0} WHERE num_doc > 0;", TableName), [GLOBAL].CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim ErrMsg As String = String.Format("CLS_ConfigFormulasTempoDAL.GetSimpleHelpTable: {0}", ex.Message)
            Console.WriteLine(ErrMsg)
            Throw New Exception(ErrMsg)
        End Try
    End Function
    Public Shared Function GetEntityObject(ByVal idProceso As Int32) As CLS_ConfigFormulasTempoInfo
        'CONTROL DE TRANSACCION LOCAL
        Dim Entity As CLS_ConfigFormulasTempoInfo = Nothing
        Try
            Dim TableName = GetHeaderTableName(BookName)
            If Not String.IsNullOrEmpty(TableName) Then
                ' idProceso is written into the text as the CveMes value, so 3 gives "WHERE cvemes
                ' = 3 AND num_doc > 0".
                Dim dt As DataTable = SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE cvemes = {1} AND num_doc > 0", TableName, idProceso), [GLOBAL].CONFIG.SystemConnectionString)
                ' Only the first row is used; with no match the method returns Nothing instead of
                ' throwing.
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    Entity = GetEntityObject(dt.Rows(0))
                End If
            Else
                ' Raised inside the Try, so it reaches the caller wrapped with the handler's
                ' prefix.
                Throw New Exception(String.Format("No encontré la tabla de encabezado del book {0}", BookName))
            End If
        Catch ex As Exception
            Dim ErrMsg As String = String.Format("CLS_ConfigBackOffice_ConfigDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(ErrMsg)
            Throw New Exception(ErrMsg)
        End Try
        Return Entity
    End Function
    Public Shared Function GetEntityObject(ByVal Row As DataRow) As CLS_ConfigFormulasTempoInfo
        Try
            ' A Nothing row throws, and the message is wrapped by the handler below.
            If Row IsNot Nothing Then
                'CONTROL DE LA TRANSACCION LOCAL
                Dim Entity As New CLS_ConfigFormulasTempoInfo
                With Entity
                    ' Every column is assigned only when not DBNull, leaving the property default
                    ' for nulls; note that the column Tmesant maps onto the property TmesAnt.
                    If Not IsDBNull(Row.Item("CveMes")) Then .CveMes = Row.Item("CveMes")
                    If Not IsDBNull(Row.Item("NombreMes")) Then .NombreMes = Row.Item("NombreMes")
                    If Not IsDBNull(Row.Item("T00")) Then .T00 = Row.Item("T00")
                    If Not IsDBNull(Row.Item("Tmes")) Then .Tmes = Row.Item("Tmes")
                    If Not IsDBNull(Row.Item("Tacu")) Then .Tacu = Row.Item("Tacu")
                    If Not IsDBNull(Row.Item("Tmesant")) Then .TmesAnt = Row.Item("Tmesant")
                End With
                Return Entity
            Else
                Throw New Exception("No recibí el parámetro correctamente.")
            End If
        Catch ex As Exception
            Dim ErrMsg As String = String.Format("CLS_ConfigFormulasTempoDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(ErrMsg)
            Throw New Exception(ErrMsg)
        End Try
    End Function
    ''' <summary>
    ''' Marks rows deleted by negating num_doc, so 3 becomes -3 and the reads above no longer return
    ''' them. Calling it again on the same row leaves it at -3. Returns the updated row count.
    ''' </summary>
    Public Shared Function Delete(ByVal idProceso As Int32) As Int32
        Try
            Dim TableName = GetHeaderTableName(BookName)
            ' CveMes fills {1} and idProceso fills {2} in the UPDATE; with an empty table name
            ' nothing is executed.
            If Not String.IsNullOrEmpty(TableName) Then
                'CONTROL DE LA TRANSACCION LOCAL
                Return SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET num_doc = (num_Doc * -1) WHERE {1} = {2} AND num_doc > 0; select @@RowCount;", TableName, "CveMes", idProceso), [GLOBAL].CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim ErrMsg As String = String.Format("CLS_ConfigBackOffice_ConfigDAL.Delete: {0}", ex.Message)
            Console.WriteLine(ErrMsg)
            Throw New Exception(ErrMsg)
        End Try
    End Function
End Class
End Namespace
