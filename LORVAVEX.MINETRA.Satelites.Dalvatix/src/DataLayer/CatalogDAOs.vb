' Written from the callers: data access of the small catalogue books.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess

Namespace DataLayer
    Public Class CLS_Estado_DAL
        Inherits CLS_BaseDataObject
    End Class

    Public Class CLS_Pais_DAL
        Inherits CLS_BaseDataObject
    End Class

    Public Class CLS_TipoNacionalidad_DAL
        Inherits CLS_BaseDataObject

        ''' <summary>Fills the empty nationality book with its two values.</summary>
        Public Sub verifyDefaultRegisters()
            Dim table As String = Functions.GetHeaderTableName(CLS_TipoNacionalidad_BAL.BookName, ConnectionString)
            ' Only rows with NUM_DOC above zero count. Any such row skips the seeding, so repeated
            ' calls never add the two values twice.
            If CInt(ExecuteScalar("SELECT COUNT(*) FROM [" & table & "] WHERE NUM_DOC > 0")) > 0 Then Exit Sub
            For Each v In {"Nacional", "Extranjero"}
                ' One InsertinBook call per value, each setting only the TipoNacion field.
                Functions.InsertinBook(CLS_TipoNacionalidad_BAL.BookName, New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues) From {
                    New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoNacion", v)}, Nothing, ConnectionString)
            Next
        End Sub
    End Class
End Namespace

Public Class CLS_CatalogosDAO
    Inherits CLS_BaseDataObject

    Private Function BookTable(bookName As String) As DataTable
        ' Returns the book's rows with positive NUM_DOC ordered by Clave, so each catalogue passed
        ' here needs a Clave column.
        Return ExecuteDatatable("SELECT * FROM [" & Functions.GetHeaderTableName(bookName, ConnectionString) & "] WHERE NUM_DOC > 0 ORDER BY Clave")
    End Function

    Public Function GetFormasPagoTable() As DataTable
        Return BookTable(CLS_CatalogosBAL.BookNameFormasPago)
    End Function

    Public Function GetMetodosPagoTable() As DataTable
        Return BookTable(CLS_CatalogosBAL.BookNameMetodosPago)
    End Function
End Class
