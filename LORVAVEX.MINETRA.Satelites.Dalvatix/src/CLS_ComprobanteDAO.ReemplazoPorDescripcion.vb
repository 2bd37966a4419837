Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Xml.Serialization
Imports Microsoft.Win32
Imports LORVAVEX.MINETRA.CoreFoundation.GENERALES
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.HashAndCryptography

Partial Public Class CLS_ComprobanteDAO
    Inherits CLS_BaseDataObject

    ''' <summary>
    ''' Reemplaza los datos de la clave por la descripcion en la tabla de maetros, regresa vacio si no hay una factura con el valor del filtro
    ''' </summary>
    Public Function ReplaceByDescripcion(BookName As String, Clave As String, Descripcion As String, FiltroValor As String) As String


        Dim MAESTRA As New CLS_MAESTRA() With {.ConnectionString = ConnectionString}
        Dim TableName = MAESTRA.GetHeaderTableName(BookName)

        ' Doubled quotes keep FiltroValor one string literal; num_doc>0 keeps only posted
        ' invoices.
        Dim sql As String =
            String.Format("select {2} from {0} where num_doc>0 and {1} = '{3}';", TableName, QuoteColumnName(Clave), QuoteColumnName(Descripcion), Replace(FiltroValor, "'", "''"))
        Dim TableAux = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sql, ConnectionString)

        If (Not TableAux Is Nothing) AndAlso (TableAux.Rows.Count > 0) Then
            ' Only the first match counts, and with no ORDER BY which one comes first is not
            ' fixed.
            Return TableAux.Rows(0).Item(Descripcion).ToString
        End If

        ' Callers get empty text, never Nothing.
        Return ""

    End Function

    Private Shared Function QuoteColumnName(Name As String) As String
        ' Doubling ] keeps a name one bracketed identifier, e.g. a]b becomes [a]]b]; Nothing
        ' becomes [].
        Return "[" & If(Name, "").Replace("]", "]]") & "]"
    End Function


End Class
