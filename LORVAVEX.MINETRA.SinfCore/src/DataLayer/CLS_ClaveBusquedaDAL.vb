' Reads the search-key catalog stored in the book eClaveBusqueda and maps its rows to
' CLS_ClaveBusquedaInfo. Both queries first resolve the book's physical header table through
' CLS_MAESTRA on the system connection, and keep only rows whose num_doc is positive. The key
' lookup passes its first match to the DataRow overload, which copies the columns into the entity.
' Every failure is logged to the console and rethrown with the method name prefixed.
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation
Namespace DataLayer
Public Class CLS_ClaveBusquedaDAL
    ''' <summary>
    ''' GetHeaderTableName uses this book name to find the real table. HeaderTableName is not read
    ''' anywhere in this class.
    ''' </summary>
    Public Const BookName As String = "eClaveBusqueda"
    Public Const HeaderTableName As String = "eClaveBusqueda"
    Public Function GetSimpleHelpTable() As DataTable
        Try
            Dim BOOK As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With
            {
                    .ConnectionString = CONFIG.SystemConnectionString
            }
            Dim HdTableName = BOOK.GetHeaderTableName(BookName)
            ' Returns every live row, meaning those with a positive num_doc, with all columns, for
            ' use as a help list.
            Return SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE num_doc > 0 ;", HdTableName), CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim Msg As String = String.Format("CLS_TipoMovimientosDAL.GetSimpleHelpTable: {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function

    Public Shared Function GetEntityObject(ByVal CveBusqueda As String) As CLS_ClaveBusquedaInfo
        Dim Result As CLS_ClaveBusquedaInfo = Nothing
        Try
            Dim BOOK As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With
            {
                    .ConnectionString = CONFIG.SystemConnectionString
            }
            Dim HdTableName = BOOK.GetHeaderTableName(BookName)
            If Not String.IsNullOrEmpty(HdTableName) Then
                ' A Nothing key becomes an empty string, and each quote is doubled so the literal
                ' stays closed. For example, A'B becomes A''B.
                Dim SafeCveBusqueda As String = If(CveBusqueda, String.Empty).Replace("'", "''")
                Dim Dt = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE CveBusqueda = '{1}' AND num_doc > 0", HdTableName, SafeCveBusqueda), CONFIG.SystemConnectionString)
                ' Only the first matching row is mapped. If nothing matches, the method returns
                ' Nothing rather than throwing.
                If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then
                    Result = GetEntityObject(Dt.Rows(0))

                End If
            Else
                ' The catch below catches this exception and wraps it again. The caller therefore
                ' sees the method prefix followed by this text.
                Throw New Exception(String.Format("No encontré la tabla de encabezado del book {0}", BookName))
            End If
        Catch ex As Exception
            Dim Msg As String = String.Format("CLS_ClaveBusquedaDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Copies num_doc, CveBusqueda, Descripcion and CveEquivContpaq into a new entity. A missing
    ''' column makes the DataRow indexer throw, which is then wrapped.
    ''' </summary>
    Public Shared Function GetEntityObject(ByVal Row As DataRow) As CLS_ClaveBusquedaInfo
        Try
            If Row IsNot Nothing Then
                Dim Result As New CLS_ClaveBusquedaInfo
                With Result
                    ' Any column that holds DBNull is skipped, so that property keeps the entity's
                    ' default value.
                    If Not IsDBNull(Row("num_doc")) Then
                        .Id = Row("num_doc")
                    End If
                    If Not IsDBNull(Row("CveBusqueda")) Then
                        .CveBusqueda = Row("CveBusqueda")
                    End If
                    If Not IsDBNull(Row("Descripcion")) Then
                        .Descripcion = Row("Descripcion")
                    End If
                    If Not IsDBNull(Row("CveEquivContpaq")) Then
                        .CveEquivContpaq = Row("CveEquivContpaq")
                    End If
                End With
                Return Result
            Else
                ' A Nothing row is treated as a caller error. The exception is wrapped by the
                ' catch with the method name.
                Throw New Exception("No recibí el parámetro correctamente.")
            End If
        Catch ex As Exception
            Dim Msg As String = String.Format("CLS_ClaveBusquedaDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function
End Class
End Namespace
