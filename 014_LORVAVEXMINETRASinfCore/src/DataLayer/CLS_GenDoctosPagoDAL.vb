' Gives shared access to the eTAB17 table: reading its live rows, reading only its column layout,
' soft-deleting one row, and deleting every row. HeaderTableName is used directly as the table
' name in every query instead of being resolved through Functions.GetHeaderTableName. All queries
' run on [GLOBAL].CONFIG.SystemConnectionString.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects

Namespace DataLayer
Public Class CLS_GenDoctosPagoDAL


#Region "Declaraciones constantes"
    Public Const BookName As String = "eTAB17"
    ''' <summary>
    ''' This name is placed verbatim into every query, so it must equal the physical table name.
    ''' </summary>
    Public Const HeaderTableName As String = "eTAB17"
#End Region


#Region "Métodos Shared"

#Region "GETS"
    Public Shared Function GetDocumentosTab17() As DataTable
        Try
            Dim sSql As String

            sSql = String.Format("Select * FROM {0} WHERE num_doc > 0;", CLS_GenDoctosPagoDAL.HeaderTableName)

            GetDocumentosTab17 = SqlHelper.ExecuteDatatable(sSql, [GLOBAL].CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim StrError As String
            StrError = String.Format("CLS_GenDoctosPagoDAL.GetDocumentosTab17: {0}", ex.Message)
            Console.WriteLine(StrError)
            Throw New Exception(StrError)
        End Try
    End Function
#End Region

#Region "DELETES"
    Public Shared Function BorraDocumentosTab17() As Integer
        Try
            If Not String.IsNullOrEmpty(CLS_GenDoctosPagoDAL.HeaderTableName) Then
                Dim sSQL As String = String.Format("DELETE FROM {0}; select @@RowCount;", CLS_GenDoctosPagoDAL.HeaderTableName)
                Return SqlHelper.ExecuteScalar(sSQL, [GLOBAL].CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim StrError As String
            StrError = String.Format("CLS_GenDoctosPagoDAL.BorraDocumentosTab17: {0}", ex.Message)
            Console.WriteLine(StrError)
            Throw New Exception(StrError)
        End Try
    End Function

    ''' <summary>
    ''' Soft delete: a row with num_doc 15 becomes -15 and no longer appears in GetDocumentosTab17.
    ''' The return value is the number of rows changed, 0 when nothing matched. Passing -15 matches
    ''' the soft-deleted row and turns it back into 15.
    ''' </summary>
    Public Shared Function BorraUnDocumentoTab17(ByVal Id As Integer) As Integer
        Try
            If Not String.IsNullOrEmpty(CLS_GenDoctosPagoDAL.HeaderTableName) Then
                Dim sSQL As String = String.Format("UPDATE {0} SET num_doc = (num_doc * -1 ) WHERE num_doc = {1}; select @@RowCount;", CLS_GenDoctosPagoDAL.HeaderTableName, Id)
                Return SqlHelper.ExecuteScalar(sSQL, [GLOBAL].CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim StrError As String
            StrError = String.Format("CLS_GenDoctosPagoDAL.BorraUnDocumentoTab17: {0}", ex.Message)
            Console.WriteLine(StrError)
            Throw New Exception(StrError)
        End Try
    End Function

#End Region

#Region "Metodos para expander la tabla Tab17"
    ''' <summary>
    ''' WHERE 1 = 2 never matches, so the result is an empty DataTable whose columns reproduce the
    ''' table's layout.
    ''' </summary>
    Public Shared Function GetEstructuraTab17() As DataTable
        Try
            Dim sSql As String

            sSql = String.Format("Select * FROM {0} WHERE 1 = 2;", CLS_GenDoctosPagoDAL.HeaderTableName)

            GetEstructuraTab17 = SqlHelper.ExecuteDatatable(sSql, [GLOBAL].CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim StrError As String
            StrError = String.Format("CLS_GenDoctosPagoDAL.GetEstructuraTab17: {0}", ex.Message)
            Console.WriteLine(StrError)
            Throw New Exception(StrError)
        End Try
    End Function
#End Region

#End Region


End Class
End Namespace
