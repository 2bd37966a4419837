' Queries and clears the eTAB17 table directly by its literal name, without looking up a header
' table through Functions. Active rows are those with num_doc above zero. The single-document
' removal negates num_doc to hide one row, while the full clear physically deletes every row,
' hidden ones included.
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
	Public Class CLS_GenDoctosPagoDAL
        ' Propiedades
        Public Const BookName As String = "eTAB17"
		Public Const HeaderTableName As String = "eTAB17"

        ' Metodos
        Public Shared Function GetDocumentosTab17() As DataTable
            Try
                ' Returns all columns, but only for active rows.
                Return SqlHelper.ExecuteDatatable(String.Format("Select * FROM {0} WHERE num_doc > 0;", HeaderTableName), [GLOBAL].CONFIG.SystemConnectionString)
            Catch ex As Exception
                Dim ErrMsg As String = String.Format("CLS_GenDoctosPagoDAL.GetDocumentosTab17: {0}", ex.Message)
                Console.WriteLine(ErrMsg)
                Throw New Exception(ErrMsg)
            End Try
        End Function
        'Para limpiar tabla de documentos
        Public Shared Function BorraDocumentosTab17() As Integer
            ' Physically deletes every row, including soft-deleted ones, and returns the number of
            ' rows removed through @@RowCount.
            Try
                If Not String.IsNullOrEmpty("eTAB17") Then
                    Return SqlHelper.ExecuteScalar(String.Format("DELETE FROM {0}; select @@RowCount;", "eTAB17"), [GLOBAL].CONFIG.SystemConnectionString)
                End If
            Catch ex As Exception
                Dim ErrMsg As String = String.Format("CLS_GenDoctosPagoDAL.BorraDocumentosTab17: {0}", ex.Message)
                Console.WriteLine(ErrMsg)
                Throw New Exception(ErrMsg)
            End Try
        End Function

        Public Shared Function BorraUnDocumentoTab17(Id As Integer) As Integer
            Try
                If Not String.IsNullOrEmpty("eTAB17") Then
                    ' Soft-deletes one document by negating its num_doc; for example, 12 becomes
                    ' -12. Returns 1 on a hit and 0 when no row has that number.
                    Return SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET num_doc = (num_doc * -1 ) WHERE num_doc = {1}; select @@RowCount;", "eTAB17", Id), [GLOBAL].CONFIG.SystemConnectionString)
                End If
            Catch ex As Exception
                Dim ErrMsg As String = String.Format("CLS_GenDoctosPagoDAL.BorraUnDocumentoTab17: {0}", ex.Message)
                Console.WriteLine(ErrMsg)
                Throw New Exception(ErrMsg)
            End Try
        End Function
        Public Shared Function GetEstructuraTab17() As DataTable
            Try
                ' WHERE 1 = 2 never matches, so the result has zero rows but the table's full
                ' column schema, and can serve as an empty template with eTAB17's shape.
                Return SqlHelper.ExecuteDatatable(String.Format("Select * FROM {0} WHERE 1 = 2;", HeaderTableName), [GLOBAL].CONFIG.SystemConnectionString)
            Catch ex As Exception
                Dim ErrMsg As String = String.Format("CLS_GenDoctosPagoDAL.GetEstructuraTab17: {0}", ex.Message)
                Console.WriteLine(ErrMsg)
                Throw New Exception(ErrMsg)
            End Try
        End Function
    End Class
End Namespace
