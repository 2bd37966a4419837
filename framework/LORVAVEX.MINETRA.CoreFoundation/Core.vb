' LORVAVEX.MINETRA.CoreFoundation: the program's own framework, written from its callers.
' Data access shared by every part of the framework: parameterised SQL on System.Data.SqlClient
' and a plain mapper between entity objects (public fields/properties) and their base tables.
Imports System.Data.SqlClient
Imports System.Reflection

''' <summary>
''' Every call opens its own connection unless an installer transaction is active for that
''' connection string (see Run). Statement parameters come as a flat array of name, value pairs.
''' </summary>
Friend Module Db

    ''' <summary>The given connection string, or the system one of the loaded settings.</summary>
    Function Cs(ByVal connectionString As String) As String
        ' An empty or Nothing string falls back to the system connection of the loaded settings.
        If Not String.IsNullOrEmpty(connectionString) Then Return connectionString
        Return LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString
    End Function

    Private Function Cmd(ByVal cn As SqlConnection, ByVal sql As String, ByVal args() As Object) As SqlCommand
        Dim c As New SqlCommand(sql, cn)
        ' Pairs are read two at a time and an odd last item is ignored. A Nothing value is sent as
        ' DBNull.
        For i As Integer = 0 To args.Length - 2 Step 2
            c.Parameters.AddWithValue(CStr(args(i)), If(args(i + 1), DBNull.Value))
        Next
        Return c
    End Function

    ''' <summary>Runs a command on a fresh connection or, while an installer holds one for this connection
    ''' string (SqlHelper.CHKConnections), on that connection inside its transaction.</summary>
    Function Run(Of T)(ByVal connectionString As String, ByVal sql As String, ByVal args() As Object, ByVal body As Func(Of SqlCommand, T), Optional ByVal timeout As Integer = -1) As T
        ' ?. gives Nothing when no installer has set CHKConnections, and then a new connection is
        ' built.
        Dim tr = LORVAVEX.PROCNASA.DataAccess.SqlHelper.CHKConnections?.GetTransaction(Cs(connectionString))
        Dim cn = If(tr IsNot Nothing, tr.Connection, New SqlConnection(Cs(connectionString)))
        Try
            Using c = Cmd(cn, sql, args)
                ' On a connection with a pending local transaction, SqlClient requires every
                ' command to be enlisted in it; on a fresh connection this sets Nothing.
                c.Transaction = tr
                ' A negative timeout, the default, keeps SqlCommand's own default of 30 seconds.
                If timeout >= 0 Then c.CommandTimeout = timeout
                ' A shared installer connection may already be open; only a closed one is opened
                ' here.
                If cn.State <> ConnectionState.Open Then cn.Open()
                Return body(c)
            End Using
        Finally
            ' Only a connection created here is disposed; the installer's connection must stay
            ' open for its transaction.
            If tr Is Nothing Then cn.Dispose()
        End Try
    End Function

    ''' <summary>Runs a query; args are pairs of parameter name and value.</summary>
    Function Table(ByVal connectionString As String, ByVal sql As String, ByVal ParamArray args() As Object) As DataTable
        Return Run(connectionString, sql, args, Function(c)
                                                    Dim dt As New DataTable()
                                                    Using da As New SqlDataAdapter(c)
                                                        da.Fill(dt)
                                                    End Using
                                                    Return dt
                                                End Function)
    End Function

    Function Exec(ByVal connectionString As String, ByVal sql As String, ByVal ParamArray args() As Object) As Integer
        Return Run(connectionString, sql, args, Function(c) c.ExecuteNonQuery())
    End Function

    Function Scalar(ByVal connectionString As String, ByVal sql As String, ByVal ParamArray args() As Object) As Object
        Dim r As Object = Run(connectionString, sql, args, Function(c) c.ExecuteScalar())
        ' Both DBNull and an empty result (Nothing from ExecuteScalar) come back as Nothing.
        Return If(r Is DBNull.Value, Nothing, r)
    End Function

    Function ToInt(ByVal v As Object) As Integer
        ' Non-numeric input, e.g. Nothing or "abc", gives 0. CInt rounds to even, so 2.5 gives 2
        ' and 3.5 gives 4, and a value beyond Integer range raises OverflowException.
        If v Is Nothing OrElse v Is DBNull.Value OrElse Not IsNumeric(v) Then Return 0
        Return CInt(v)
    End Function

    ''' <summary>Columns of a table, or Nothing when the table does not exist.</summary>
    Function Columns(ByVal connectionString As String, ByVal tableName As String) As DataColumnCollection
        Try
            ' TOP 0 returns no rows but the full column schema. A missing table raises
            ' SqlException, which becomes Nothing.
            Return Table(connectionString, "SELECT TOP 0 * FROM [" & tableName & "]").Columns
        Catch ex As SqlException
            Return Nothing
        End Try
    End Function

    ''' <summary>INSERT of name/value pairs; returns the Id column of the new row (largest Id).</summary>
    Function Insert(ByVal connectionString As String, ByVal tableName As String, ByVal values As IDictionary(Of String, Object), Optional ByVal idColumn As String = "Id") As Integer
        Dim names As New List(Of String), pars As New List(Of Object)
        Dim i As Integer = 0
        For Each kv In values
            ' Each value gets a positional parameter @p0, @p1… in the dictionary's order; column
            ' names are bracketed.
            names.Add("[" & kv.Key & "]") : pars.Add("@p" & i) : pars.Add(kv.Value) : i += 1
        Next
        Dim ph As New List(Of String)
        For j As Integer = 0 To i - 1 : ph.Add("@p" & j) : Next
        Exec(connectionString, String.Format("INSERT INTO [{0}] ({1}) VALUES ({2})", tableName, String.Join(", ", names), String.Join(", ", ph)), pars.ToArray())
        If String.IsNullOrEmpty(idColumn) Then Return 0
        ' The new Id is read afterwards as MAX of the id column in a separate command. An empty
        ' idColumn skips this and returns 0.
        Return ToInt(Scalar(connectionString, String.Format("SELECT MAX([{0}]) FROM [{1}]", idColumn, tableName)))
    End Function

    Function Update(ByVal connectionString As String, ByVal tableName As String, ByVal values As IDictionary(Of String, Object), ByVal keyColumn As String, ByVal key As Object) As Integer
        Dim sets As New List(Of String), pars As New List(Of Object)
        Dim i As Integer = 0
        For Each kv In values
            ' The key column, matched ignoring case, is never set; its value only goes into the
            ' WHERE clause.
            If String.Equals(kv.Key, keyColumn, StringComparison.OrdinalIgnoreCase) Then Continue For
            sets.Add(String.Format("[{0}] = @p{1}", kv.Key, i)) : pars.Add("@p" & i) : pars.Add(kv.Value) : i += 1
        Next
        pars.Add("@key") : pars.Add(key)
        ' With nothing to set besides the key, no statement runs and 0 is returned.
        If sets.Count = 0 Then Return 0
        Return Exec(connectionString, String.Format("UPDATE [{0}] SET {1} WHERE [{2}] = @key", tableName, String.Join(", ", sets), keyColumn), pars.ToArray())
    End Function

    ' ---- entity objects kept in a base table whose columns carry the member names ----

    Private Function Members(ByVal t As Type) As List(Of MemberInfo)
        Dim l As New List(Of MemberInfo)
        For Each m As MemberInfo In t.GetMembers(BindingFlags.Public Or BindingFlags.Instance)
            Dim vt As Type = MemberType(m)
            ' Only public instance fields and writable, non-indexed properties of simple types are
            ' mapped: primitives (including Char and Boolean), enums, String, Decimal, Date and
            ' Byte arrays. Object-typed and read-only members are skipped.
            If vt IsNot Nothing AndAlso (vt.IsPrimitive OrElse vt.IsEnum OrElse vt Is GetType(String) OrElse vt Is GetType(Decimal) OrElse vt Is GetType(Date) OrElse vt Is GetType(Byte())) Then l.Add(m)
        Next
        Return l
    End Function

    Private Function MemberType(ByVal m As MemberInfo) As Type
        If TypeOf m Is FieldInfo Then Return DirectCast(m, FieldInfo).FieldType
        ' Read-only or indexed properties return Nothing, which makes Members drop them.
        If TypeOf m Is PropertyInfo AndAlso DirectCast(m, PropertyInfo).CanWrite AndAlso DirectCast(m, PropertyInfo).GetIndexParameters().Length = 0 Then Return DirectCast(m, PropertyInfo).PropertyType
        Return Nothing
    End Function

    ''' <summary>Copies the row's columns into the members of the same name.</summary>
    Function Fill(Of T As New)(ByVal row As DataRow) As T
        Dim o As New T()
        For Each m In Members(GetType(T))
            ' A member without a column of its name, or whose value is NULL, keeps the new
            ' object's default.
            If Not row.Table.Columns.Contains(m.Name) OrElse row(m.Name) Is DBNull.Value Then Continue For
            Dim vt As Type = MemberType(m)
            Dim v As Object = row(m.Name)
            ' Each value is converted by the member's type. Enums are built from the column's
            ' integer, and Byte() is taken as is. Char takes the first character, with an empty
            ' string giving ChrW(0). Decimal is divided by one at scale 28, which keeps the value
            ' but drops trailing zeros, e.g. 12.500 becomes 12.5. Anything else goes through
            ' Convert.ChangeType.
            v = If(vt.IsEnum, [Enum].ToObject(vt, CInt(v)), If(vt Is GetType(Byte()), v, If(vt Is GetType(Char), (v.ToString() & ChrW(0))(0), If(vt Is GetType(Decimal), CDec(v) / 1.0000000000000000000000000000D, Convert.ChangeType(v, vt)))))
            If TypeOf m Is FieldInfo Then DirectCast(m, FieldInfo).SetValue(o, v) Else DirectCast(m, PropertyInfo).SetValue(o, v, Nothing)
        Next
        Return o
    End Function

    Function Values(ByVal o As Object, ByVal cols As DataColumnCollection) As Dictionary(Of String, Object)
        ' Keys ignore case, so Save finds the "Id" entry whatever the case of the member name.
        Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each m In Members(o.GetType())
            ' With a column list, members lacking a column are dropped; when cols is Nothing (e.g.
            ' a missing table), every member is kept.
            If cols IsNot Nothing AndAlso Not cols.Contains(m.Name) Then Continue For
            Dim v As Object = If(TypeOf m Is FieldInfo, DirectCast(m, FieldInfo).GetValue(o), DirectCast(m, PropertyInfo).GetValue(o, Nothing))
            ' Enums are stored as their integer. A Char ChrW(0) becomes "" and any other Char its
            ' one-letter string, which is the reverse of Fill's conversion.
            If v IsNot Nothing AndAlso v.GetType().IsEnum Then v = CInt(v)
            If TypeOf v Is Char Then v = If(CChar(v) = ChrW(0), "", v.ToString())
            d(m.Name) = v
        Next
        Return d
    End Function

    ''' <summary>Rows of a base table whose given columns equal the given values.</summary>
    Function Find(Of T As New)(ByVal connectionString As String, ByVal tableName As String, ByVal ParamArray where() As Object) As List(Of T)
        Dim conds As New List(Of String), pars As New List(Of Object)
        For i As Integer = 0 To where.Length - 2 Step 2
            ' Conditions are equalities joined by AND. Parameters are named by pair position (@w0,
            ' @w2, @w4…), and column names go bracketed into the text.
            conds.Add(String.Format("[{0}] = @w{1}", where(i), i)) : pars.Add("@w" & i) : pars.Add(where(i + 1))
        Next
        ' ORDER BY 1 sorts by the table's first column, which also fixes which row FindOne
        ' returns.
        Dim sql As String = "SELECT * FROM [" & tableName & "]" & If(conds.Count > 0, " WHERE " & String.Join(" AND ", conds), "") & " ORDER BY 1"
        Dim l As New List(Of T)
        For Each r As DataRow In Table(connectionString, sql, pars.ToArray()).Rows
            l.Add(Fill(Of T)(r))
        Next
        Return l
    End Function

    Function FindOne(Of T As {Class, New})(ByVal connectionString As String, ByVal tableName As String, ByVal ParamArray where() As Object) As T
        Dim l = Find(Of T)(connectionString, tableName, where)
        Return If(l.Count > 0, l(0), Nothing)
    End Function

    ''' <summary>Rows equal to the filter object in every member it sets (non-empty text, non-zero number).</summary>
    Function FindBy(Of T As New)(ByVal connectionString As String, ByVal tableName As String, ByVal filter As Object) As List(Of T)
        Dim w As New List(Of Object)
        For Each kv In Values(filter, Columns(connectionString, tableName))
            Dim v = kv.Value
            ' Members that are Nothing, empty text or numerically zero count as unset, and Boolean
            ' and Date members are never used as conditions. A filter with Code "A1", Id 0 and an
            ' enum Status of 0 therefore searches Code only. An all-unset filter returns every
            ' row.
            If v Is Nothing OrElse TypeOf v Is Boolean OrElse TypeOf v Is Date OrElse (TypeOf v Is String AndAlso CStr(v) = "") OrElse (IsNumeric(v) AndAlso Not TypeOf v Is String AndAlso CDec(v) = 0) Then Continue For
            w.Add(kv.Key) : w.Add(v)
        Next
        Return Find(Of T)(connectionString, tableName, w.ToArray())
    End Function

    ''' <summary>Inserts (Id = 0) or updates the object's row; returns its Id.</summary>
    Function Save(ByVal connectionString As String, ByVal tableName As String, ByVal o As Object) As Integer
        Dim v = Values(o, Columns(connectionString, tableName))
        ' A missing Id member or column, or an Id of 0 or less, leads to an insert.
        Dim id As Integer = ToInt(If(v.ContainsKey("Id"), v("Id"), Nothing))
        If id > 0 Then
            Update(connectionString, tableName, v, "Id", id)
            Return id
        End If
        ' Id is kept out of the INSERT, and Db.Insert reads the new Id back as the table's largest
        ' one.
        v.Remove("Id")
        id = Insert(connectionString, tableName, v)
        Dim p = o.GetType().GetProperty("Id")
        ' The new Id is written back to a writable Id property, or else to a public Id field, so
        ' callers can use the object's Id right after Save.
        If p IsNot Nothing AndAlso p.CanWrite Then p.SetValue(o, id, Nothing) Else If o.GetType().GetField("Id") IsNot Nothing Then o.GetType().GetField("Id").SetValue(o, id)
        Return id
    End Function

End Module

''' <summary>Base of the data objects: one connection (empty means the system one) and SQL with
''' optional parameters (names in columns, values in values).</summary>
Public Class CLS_BaseDataObject
    ''' <summary>
    ''' Empty means no connection of its own was set.
    ''' </summary>
    Private m_Cs As String = ""
    ''' <summary>The connection set, else the system one of the loaded settings.</summary>
    Public Property ConnectionString As String
        Get
            ' With nothing set and settings loaded, the system connection is returned. With no
            ' settings loaded, the empty string comes back.
            If String.IsNullOrEmpty(m_Cs) AndAlso LORVAVEX.PROCNASA.[GLOBAL].CONFIG IsNot Nothing Then Return LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString
            Return m_Cs
        End Get
        Set(ByVal value As String)
            m_Cs = value
        End Set
    End Property
    ''' <summary>This object: derived data objects write CLS_BaseDataObject.ConnectionString for their own
    ''' connection (004's CLS_ComprobanteDAO); a Shared property could not be set in the callers' object initializers.</summary>
    Protected ReadOnly Property CLS_BaseDataObject As CLS_BaseDataObject
        Get
            Return Me
        End Get
    End Property

    Private Shared Function Pairs(ByVal columns() As String, ByVal values() As Object) As Object()
        Dim l As New List(Of Object)
        If columns IsNot Nothing Then
            For i As Integer = 0 To columns.Length - 1
                l.Add(columns(i)) : l.Add(values(i))
            Next
        End If
        Return l.ToArray()
    End Function
    Public Function ExecuteDatatable(ByVal sql As String, Optional ByVal columns() As String = Nothing, Optional ByVal values() As Object = Nothing) As DataTable
        Return Db.Table(ConnectionString, sql, Pairs(columns, values))
    End Function
    Public Function ExecuteNonQuery(ByVal sql As String, Optional ByVal columns() As String = Nothing, Optional ByVal values() As Object = Nothing) As Integer
        Return Db.Exec(ConnectionString, sql, Pairs(columns, values))
    End Function
    Public Function ExecuteScalar(ByVal sql As String, Optional ByVal columns() As String = Nothing, Optional ByVal values() As Object = Nothing) As Object
        Return Db.Scalar(ConnectionString, sql, Pairs(columns, values))
    End Function
    Public Function InsertinBook(ByVal book As Object, ByVal headerFields As List(Of Common.DataLayer.CLS_FieldValues), Optional ByVal detailRows As List(Of List(Of Common.DataLayer.CLS_FieldValues)) = Nothing) As Integer
        ' Both book methods pass this object's connection string on to the book functions.
        Return eBOOK.DataLayer.Functions.InsertinBook(book, headerFields, detailRows, ConnectionString)
    End Function
    Public Function UpdateinBook(ByVal book As Object, ByVal headerFields As List(Of Common.DataLayer.CLS_FieldValues), Optional ByVal detailRows As List(Of List(Of Common.DataLayer.CLS_FieldValues)) = Nothing, Optional ByVal numDoc As Integer = 0) As Integer
        Return eBOOK.DataLayer.Functions.UpdateinBook(book, headerFields, detailRows, numDoc, ConnectionString)
    End Function
End Class
