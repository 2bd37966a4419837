' Written from the callers: the SAT blacklist book (Listanegra) and the PAC configuration book (eFact_ConfigPAC).
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

''' <summary>
''' One blacklist entry; GetListanegra fills Id from the row's NUM_DOC.
''' </summary>
Public Class CLS_ListanegraInfo
    Public Property Id As Integer
    Public Property RFC As String = ""
    Public Property Nombre As String = ""
    Public Property Tipo As Integer
End Class

''' <summary>
''' Rows enter through BulkIns with NUM_DOC 0, and UpdateBulk then numbers them. Every reader
''' filters on NUM_DOC &gt; 0, so rows that are loaded but not yet numbered stay invisible to
''' GetListanegra and ExistsRFC.
''' </summary>
Public Class CLS_ListanegraDAO
    Inherits CLS_BaseDataObject

    ''' <summary>
    ''' Resolves the header table from the book name on every call, using this object's connection
    ''' string.
    ''' </summary>
    Private Function Table() As String
        Return Functions.GetHeaderTableName(BusinessLayer.CLS_ListanegraBAL.BookName, ConnectionString)
    End Function

    Public Sub TruncateLista()
        ' Deletes only numbered rows; rows still at NUM_DOC 0 are left in place.
        ExecuteNonQuery("DELETE FROM [" & Table() & "] WHERE NUM_DOC > 0")
    End Sub

    ''' <summary>Inserts the rows of dt (its columns are the table's) with NUM_DOC 0.</summary>
    Public Sub BulkIns(dt As DataTable)
        ' Column names and the @p0, @p1… markers are built once, in column order, so each row's
        ' ItemArray lines up with them by position. For example, columns RFC, Nombre, Tipo give
        ' "([RFC],[Nombre],[Tipo]) VALUES (@p0,@p1,@p2)".
        Dim names = dt.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToArray()
        Dim pars = names.Select(Function(n, i) "@p" & i).ToArray()
        Dim sql As String = String.Format("INSERT INTO [{0}] ({1}) VALUES ({2})", Table(), String.Join(",", names.Select(Function(n) "[" & n & "]")), String.Join(",", pars))
        For Each r As DataRow In dt.Rows
            ' Rows marked deleted are skipped, because reading the ItemArray of a deleted row
            ' throws.
            If r.RowState = DataRowState.Deleted Then Continue For
            ExecuteNonQuery(sql, pars, r.ItemArray)
        Next
    End Sub

    ''' <summary>Numbers the rows inserted by BulkIns after the largest NUM_DOC of the book.</summary>
    Public Sub UpdateBulk()
        Dim t As String = Table()
        ' Numbering continues after the largest NUM_DOC in the table; an empty table gives 0, so
        ' the first new group gets 1.
        Dim n As Integer = CInt(If(ExecuteScalar("SELECT ISNULL(MAX(NUM_DOC), 0) FROM [" & t & "]"), 0))
        ' Numbers are given per distinct RFC and Tipo pair, not per row. With a current maximum of
        ' 40 and two new pairs, they get 41 and 42, and every unnumbered row of a pair shares that
        ' pair's number.
        For Each r As DataRow In ExecuteDatatable("SELECT DISTINCT RFC, Tipo FROM [" & t & "] WHERE NUM_DOC = 0").Rows
            n += 1
            ExecuteNonQuery("UPDATE [" & t & "] SET NUM_DOC = @n WHERE NUM_DOC = 0 AND RFC = @r AND Tipo = @t", {"@n", "@r", "@t"}, {n, r("RFC"), r("Tipo")})
        Next
    End Sub

    Public Function GetListanegra(TipoLista As Integer) As List(Of CLS_ListanegraInfo)
        Dim l As New List(Of CLS_ListanegraInfo)
        For Each r As DataRow In ExecuteDatatable("SELECT NUM_DOC, RFC, Nombre, Tipo FROM [" & Table() & "] WHERE NUM_DOC > 0 AND Tipo = @t ORDER BY RFC", {"@t"}, {TipoLista}).Rows
            ' A null Tipo reads as 0, and a null RFC or Nombre becomes empty text because DBNull's
            ' ToString is empty.
            l.Add(New CLS_ListanegraInfo With {.Id = CInt(r("NUM_DOC")), .RFC = r("RFC").ToString(), .Nombre = r("Nombre").ToString(), .Tipo = CInt(If(IsDBNull(r("Tipo")), 0, r("Tipo")))})
        Next
        Return l
    End Function

    ''' <summary>How many blacklist entries the RFC has (0: not listed).</summary>
    Public Function ExistsRFC(RFC As String) As Integer
        ' The RFC is trimmed and Nothing is treated as empty. The count can exceed 1 when the RFC
        ' appears in several numbered rows, for example under different Tipo values.
        Return CInt(ExecuteScalar("SELECT COUNT(*) FROM [" & Table() & "] WHERE NUM_DOC > 0 AND RFC = @r", {"@r"}, {If(RFC, "").Trim()}))
    End Function
End Class

Namespace EntityObjects
    Public Class CLS_ConfiguracionPacInfo
        Public Property Id As Integer
        Public Property Usuario As String = ""
        Public Property Password As String = ""
        Public Property EmisorRfc As String = ""
        Public Property EmisorNombre As String = ""
        Public Property EmisorEmail As String = ""
        Public Property IsRegistered As Boolean
        Public Property UltimaConsulta As Date
    End Class
End Namespace

Namespace DataLayer
    Public Class CLS_ConfiguracionPacDAO
        Inherits CLS_BaseDataObject

        ''' <summary>
        ''' Returns the lowest-numbered row with NUM_DOC &gt; 0. It returns Nothing when the book
        ''' has no table or no numbered row. Both public methods go through it, so they always read
        ''' the same row.
        ''' </summary>
        Private Function Row() As DataRow
            Dim t = Functions.GetHeaderTableName("eFact_ConfigPAC", ConnectionString)
            If String.IsNullOrEmpty(t) Then Return Nothing
            Dim dt = ExecuteDatatable("SELECT TOP 1 * FROM [" & t & "] WHERE NUM_DOC > 0 ORDER BY NUM_DOC")
            Return If(dt.Rows.Count > 0, dt.Rows(0), Nothing)
        End Function

        Public Function GetConfiguracionPAC() As EntityObjects.CLS_ConfiguracionPacInfo
            Dim r = Row()
            If r Is Nothing Then Return Nothing
            ' Gives Nothing for a column the table lacks or a DB null, so each field below falls
            ' back to its default instead of throwing.
            Dim v = Function(c As String) If(r.Table.Columns.Contains(c) AndAlso Not IsDBNull(r(c)), r(c), Nothing)
            ' IsRegistered is True when the trimmed text begins with 1, S, s, T or t (for example
            ' "Si", "true" or "1"); empty or any other text gives False. A missing UltimaConsulta
            ' becomes Date.MinValue.
            Return New EntityObjects.CLS_ConfiguracionPacInfo With {.Id = CInt(r("NUM_DOC")), .Usuario = CStr(If(v("UsuarioPAC"), "")).Trim(), .Password = CStr(If(v("PasswordPAC"), "")).Trim(),
                .EmisorRfc = CStr(If(v("EmisorRfc"), "")).Trim(), .EmisorNombre = CStr(If(v("EmisorNombre"), "")).Trim(), .EmisorEmail = CStr(If(v("EmisorEmail"), "")).Trim(),
                .IsRegistered = CStr(If(v("IsRegistered"), "")).Trim() Like "[1SsTt]*", .UltimaConsulta = CDate(If(v("UltimaConsulta"), Date.MinValue))}
        End Function

        ''' <summary>NUM_DOC of the configuration row (0 when there is none).</summary>
        Public Function GetDocumentId() As Integer
            Dim r = Row()
            Return If(r Is Nothing, 0, CInt(r("NUM_DOC")))
        End Function
    End Class
End Namespace
