' Builds a detached copy of one DataTable row, with its NUM_DOC column renumbered from the row's
' position.
Imports System.Data
Imports System.Data.OleDb
Imports System.Exception
Imports Oracle.ManagedDataAccess.Client

Namespace Data
Partial Public Class CLS_gMaestraDAL
    Function AddGenericRowG(ByVal dt As DataTable, ByVal i As Integer) As DataRow
        Dim newRow As DataRow = dt.NewRow
        For Each DtColumn As DataColumn In dt.Columns
            newRow(DtColumn.ColumnName) = dt.Rows(i)(DtColumn.ColumnName)
            ' NUM_DOC becomes the 1-based position, so copying row 0 gives 1; the caller must add
            ' the returned row to dt.
            If DtColumn.ColumnName = "NUM_DOC" Then newRow(DtColumn.ColumnName) = i + 1
        Next
        Return newRow
    End Function

End Class
End Namespace
