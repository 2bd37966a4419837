' Written from the callers: members of CLS_ComprobanteDAO that no copy holds (look-ups over the issued CFDI
' books eFact_Cfds / eFact_CfdsYYYYMM, whose columns CLS_ComprobanteDAO.CheckFields makes).
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Partial Public Class CLS_ComprobanteDAO
    ''' <summary>Union over the CFDI books of the columns given, rows NUM_DOC &gt; 0 that meet the condition.</summary>
    Private Function Cfds(columns As String, where As String, Optional names As String() = Nothing, Optional values As Object() = Nothing) As DataTable
        ' Builds one SELECT per table name from CfdTables and joins them with UNION ALL, so
        ' matches from every book come back together and duplicates are kept. The caller's
        ' condition is wrapped in parentheses after the NUM_DOC > 0 filter, so an OR inside it
        ' cannot bypass that filter. An empty or null condition adds nothing, which leaves every
        ' row with NUM_DOC > 0.
        Dim parts = CfdTables().Select(Function(t) "SELECT " & columns & " FROM [" & t & "] tbl WHERE tbl.NUM_DOC > 0" & If(String.IsNullOrEmpty(where), "", " AND (" & where & ")")).ToList()
        ' With no book tables there is no query to run. The result is an empty DataTable without
        ' columns, so callers that count Rows get 0 and callers that index rows get no match.
        If parts.Count = 0 Then Return New DataTable()
        ' The names and values arrays are passed through unchanged, so each "@x" placeholder used
        ' in the condition must appear in names at the same position as its value.
        Return ExecuteDatatable(String.Join(" UNION ALL ", parts), names, values)
    End Function

    ''' <summary>
    ''' Returns the full comprobante column list (GetComprobanteFieldList(False)) across all books.
    ''' GetComprobante(DataRow) can map these rows, as One relies on.
    ''' </summary>
    Private Function Rows(where As String, Optional names As String() = Nothing, Optional values As Object() = Nothing) As DataTable
        Return Cfds(GetComprobanteFieldList(False), where, names, values)
    End Function

    ''' <summary>
    ''' Returns the first matching comprobante across all books, or Nothing when no row matches.
    ''' </summary>
    Private Function One(where As String, Optional names As String() = Nothing, Optional values As Object() = Nothing) As CLS_ComprobanteInfo
        Dim dt = Rows(where, names, values)
        ' The union has no ORDER BY, so when several books hold a match, the query does not fix
        ' which one is returned.
        Return If(dt.Rows.Count > 0, GetComprobante(dt.Rows(0)), Nothing)
    End Function

    ''' <summary>
    ''' Gives the half-open range of the calendar month containing d, from its first day up to the
    ''' first day of the next month. For example, the 15th of some month at 18:00 gives {1st of that
    ''' month 00:00, 1st of the next month 00:00}. Callers test InvoiceDate &gt;= a AND InvoiceDate
    ''' &lt; b.
    ''' </summary>
    Private Shared Function Month(d As Date) As Object()
        Dim a As New Date(d.Year, d.Month, 1)
        Return {a, a.AddMonths(1)}
    End Function

    ''' <summary>
    ''' Resolves a book to its header table name. An Integer is looked up as a book id, and any
    ''' other value is converted with CStr and looked up as a book name.
    ''' </summary>
    Private Function BookTable(book As Object) As String
        ' Only a value whose runtime type is Integer takes the id path, so a Long or a numeric
        ' string is treated as a name.
        Dim b = If(TypeOf book Is Integer, New CLS_Book With {.ConnectionString = ConnectionString}.GetBook(CInt(book)), New CLS_Book With {.ConnectionString = ConnectionString}.GetBook(CStr(book)))
        ' An unknown book throws instead of returning an empty result, so every caller of
        ' BookTable fails early on a bad name or id.
        If b Is Nothing Then Throw New Exception(String.Format("El book {0} no existe.", book))
        Return b.HeaderTableName
    End Function

    ''' <summary>
    ''' Delegates to GetComprobanteByUUID.
    ''' </summary>
    Public Function GetComprobante(UUID As String) As CLS_ComprobanteInfo
        Return GetComprobanteByUUID(UUID)
    End Function

    ''' <summary>By UUID in the book named (the received book included).</summary>
    Public Function GetComprobante(UUID As String, BookName As String) As CLS_ComprobanteInfo
        ' Searches only the header table of the named book instead of the union, so this overload
        ' can read books outside CfdTables, such as the received book. The first matching row is
        ' mapped.
        Dim dt = ExecuteDatatable("SELECT " & GetComprobanteFieldList(False) & " FROM [" & BookTable(BookName) & "] WHERE NUM_DOC > 0 AND UUID = @u", {"@u"}, {UUID})
        Return If(dt.Rows.Count > 0, GetComprobante(dt.Rows(0)), Nothing)
    End Function

    ''' <summary>Issued (or, for FacturasRecibidas, received) CFDIs dated between the two days.</summary>
    Public Function GetComprobantesTable(FechaInicial As Date, FechaFinal As Date, Direccion As CLS_ComprobanteInfo.eCFDDirection) As DataTable
        ' Half-open date range. Together with the end bound on the next line, it covers the final
        ' day completely.
        Dim w As String = "InvoiceDate >= @a AND InvoiceDate < @b"
        ' FechaFinal is moved to midnight of the following day. For example, a range ending on the
        ' 10th becomes InvoiceDate < the 11th at 00:00, so invoices at any hour of the 10th are
        ' included. Any time part of FechaInicial is dropped.
        Dim v As Object() = {FechaInicial.Date, FechaFinal.Date.AddDays(1)}
        ' Received CFDIs are read from the single received book with
        ' GetComprobanteFieldList(True). Every other direction falls through to the union of
        ' issued books.
        If Direccion = CLS_ComprobanteInfo.eCFDDirection.FacturasRecibidas Then
            Return ExecuteDatatable("SELECT " & GetComprobanteFieldList(True) & " FROM [" & BookTable(DataLayer.CLS_ReceivedComprobanteDAO.BookName) & "] WHERE NUM_DOC > 0 AND " & w, {"@a", "@b"}, v)
        End If
        Return Rows(w, {"@a", "@b"}, v)
    End Function

    Public Function FolioRepetidoBMensual(FolioNumber As String, Fecha As Date) As Boolean
        ' True when any book holds a row with that folio number in the calendar month of Fecha.
        ' Month(Fecha) is evaluated twice and both calls give the same pair.
        Return Cfds("NUM_DOC", "FolioNumber = @f AND InvoiceDate >= @a AND InvoiceDate < @b", {"@f", "@a", "@b"}, {FolioNumber, Month(Fecha)(0), Month(Fecha)(1)}).Rows.Count > 0
    End Function

    ''' <summary>True when no CFDI of the month of Fecha has the UUID.</summary>
    Public Function UniqueUUIDBMes(UUID As String, Fecha As Date) As Boolean
        ' Same month range as the folio check. Because of UNION ALL, a match in any book makes the
        ' result False.
        Return Cfds("NUM_DOC", "UUID = @u AND InvoiceDate >= @a AND InvoiceDate < @b", {"@u", "@a", "@b"}, {UUID, Month(Fecha)(0), Month(Fecha)(1)}).Rows.Count = 0
    End Function

    Public Function UniqueUUIDSerie(UUID As String, TabEnc As String) As Boolean
        ' TabEnc is used directly as the table name and is not resolved through BookTable.
        ' COUNT(*) always returns one row, so the result is True exactly when the count is 0.
        Return CInt(ExecuteScalar("SELECT COUNT(*) FROM [" & TabEnc & "] WHERE NUM_DOC > 0 AND UUID = @u", {"@u"}, {UUID})) = 0
    End Function

    Public Function GetAllComprobantesTable() As DataTable
        ' An empty condition makes Cfds add no extra filter, so this returns every issued row with
        ' NUM_DOC > 0.
        Return Rows("")
    End Function

    Public Function GetCFDIsCanceladosPdtesSATTable() As DataTable
        ' A NULL IsCancelledSAT counts the same as 0, so rows cancelled locally but never marked
        ' at the SAT are included.
        Return Rows("IsCancelled = 1 AND (IsCancelledSAT IS NULL OR IsCancelledSAT = 0)")
    End Function

    Public Function GetComprobantesCanceladosTable() As DataTable
        Return Rows("IsCancelled = 1")
    End Function

    Public Function GetComprobantesCanceladosTableSS() As DataTable
        Return GetComprobantesCanceladosTable()
    End Function

    ''' <summary>The kind of CFDI (TypeCFD) of the document type.</summary>
    Public Function GetCFDTypeByOperType(OperationType As Integer) As Integer
        ' Loads every document type and picks the one whose Id equals OperationType.
        Dim t = New CLS_TipoComprobanteDAO With {.ConnectionString = ConnectionString}.GetTiposComprobante().FirstOrDefault(Function(x) x.Id = OperationType)
        ' An unknown operation type gives 0 instead of throwing.
        Return If(t Is Nothing, 0, CInt(t.TipoCfd))
    End Function

    ''' <summary>The active books of the database.</summary>
    Public Function GetCatalogos() As DataTable
        ' Only rows with ESTATUS 'A' are listed, sorted by DES_BLOQ.
        Return ExecuteDatatable("SELECT CVE_BLOQ, DES_BLOQ, DESCRIPCION FROM dbCONF_BLOQ WHERE ESTATUS = 'A' ORDER BY DES_BLOQ")
    End Function

    Public Function GetComprobante2(UUID As String, BookId As Integer) As CLS_ComprobanteInfo
        ' Same as the name overload, but BookTable receives an Integer, so the book is looked up
        ' by id.
        Dim dt = ExecuteDatatable("SELECT " & GetComprobanteFieldList(False) & " FROM [" & BookTable(BookId) & "] WHERE NUM_DOC > 0 AND UUID = @u", {"@u"}, {UUID})
        Return If(dt.Rows.Count > 0, GetComprobante(dt.Rows(0)), Nothing)
    End Function

    Public Function GetComprobanteByNum_DocFecha(Num_Doc As String, FechaAlta As Date) As CLS_ComprobanteInfo
        ' Val takes the leading numeric part of Num_Doc, and a non-numeric string gives 0. Since
        ' every union row needs NUM_DOC > 0, that case returns Nothing. fha_alta is the storage
        ' timestamp written by Insert, so the match is on the day the row was stored, covering
        ' that whole day.
        Return One("NUM_DOC = @n AND fha_alta >= @a AND fha_alta < @b", {"@n", "@a", "@b"}, {Val(Num_Doc), FechaAlta.Date, FechaAlta.Date.AddDays(1)})
    End Function

    Public Function GetComprobanteBySerieFolioFecha(SerieName As String, FolioNumber As String, Fecha As Date) As CLS_ComprobanteInfo
        ' Only the calendar month of Fecha is checked, not its exact day.
        Return One("FolioSeries = @s AND FolioNumber = @f AND InvoiceDate >= @a AND InvoiceDate < @b", {"@s", "@f", "@a", "@b"}, {SerieName, FolioNumber, Month(Fecha)(0), Month(Fecha)(1)})
    End Function

    Public Function GetComprobanteByUuidFecha(UUID As String, Fecha As Date) As CLS_ComprobanteInfo
        Return One("UUID = @u", {"@u"}, {UUID})
    End Function

    Public Function GetComprobanteRecibido(FolioNumber As String) As CLS_ComprobanteInfo
        ' The search is handed to the received-comprobante DAO, so this reads received CFDIs and
        ' not the issued books.
        Return New DataLayer.CLS_ReceivedComprobanteDAO With {.ConnectionString = ConnectionString}.Find("FolioNumber = @f", {"@f"}, {FolioNumber})
    End Function

    Public Function GetComprobantebyOPID(OpId As String) As CLS_ComprobanteInfo
        ' As with Num_Doc, a non-numeric OpId becomes 0 through Val.
        Return One("OperationId = @o", {"@o"}, {Val(OpId)})
    End Function

    ''' <summary>The other CFDIs of the customer, for relating documents.</summary>
    Public Function GetComprobantesDocumentRelation(RFC As String, UUID As String, FolioNumber As Integer, Serie As String) As DataSet
        Dim ds As New DataSet()
        ' Keeps the customer's other CFDIs. A null UUID or Serie becomes "", so the comparisons
        ' still bind a value. Under SQL NULL rules, rows whose UUID, FolioSeries or FolioNumber is
        ' NULL fail these tests and are left out. The NOT clause drops the document itself by
        ' serie and folio.
        Dim dt = Rows("ReceptorRFC = @r AND UUID <> @u AND NOT (FolioSeries = @s AND FolioNumber = @f)", {"@r", "@u", "@s", "@f"}, {RFC, If(UUID, ""), If(Serie, ""), FolioNumber})
        dt.TableName = "Comprobantes"
        ds.Tables.Add(dt)
        Return ds
    End Function

    Public Function GetComprobantesEmitidos33ConPagos(ClientRFC As String, EbookDataBase As String) As DataSet
        Dim ds As New DataSet()
        ' The table is renamed "Comprobantes" before it is added, so consumers of the DataSet can
        ' find it by that name.
        Dim dt = GetComprobantesEmitidos33Table(ClientRFC, EbookDataBase)
        dt.TableName = "Comprobantes"
        ds.Tables.Add(dt)
        Return ds
    End Function

    Public Function GetComprobantesEmitidosCliente(ClientRFC As String, EbookDataBase As String) As DataTable
        Return GetComprobantesEmitidos33Table(ClientRFC, EbookDataBase)
    End Function

    Public Function GetComprobantesEmitidosRecPreFac(Anio As Integer, Mes As Integer) As DataTable
        Return GetComprobantesEmitidosTable(Anio, Mes)
    End Function

    Public Function GetComprobantesEmitidosTableSS(Anio As Integer, Mes As Integer) As DataTable
        Return GetComprobantesEmitidosTable(Anio, Mes)
    End Function

    Public Function GetComprobantesEmitidosWithOperationTable33(Anio As Integer, Mes As Integer, FieldOperation As String, CamposSimples As String, BaseDatos As String) As DataTable
        Return GetComprobantesEmitidosWithOperationTable(Anio, Mes, FieldOperation)
    End Function

    Public Function GetComprobantesEmitidosTable_ByClaveCliente(ClaveCliente As String, Anio As Integer, Mes As Integer) As DataTable
        ' An invalid Anio or Mes makes the Date constructor throw before any query runs.
        Dim m = Month(New Date(Anio, Mes, 1))
        Return Rows("ClaveCliente = @c AND InvoiceDate >= @a AND InvoiceDate < @b", {"@c", "@a", "@b"}, {ClaveCliente, m(0), m(1)})
    End Function

    Public Function GetComprobantesEmitidosTable_ByFolioNumber(FolioNumber As Integer) As DataTable
        Return Rows("FolioNumber = @f", {"@f"}, {FolioNumber})
    End Function

    Public Function GetComprobantesEmitidosTable_ByRFCCliente(RFCCliente As String) As DataTable
        Return Rows("ReceptorRFC = @r", {"@r"}, {RFCCliente})
    End Function

    Public Function GetComprobantesHastaLaFecha(FechaCorte As Date) As DataTable
        ' Cut-off inclusive of the whole FechaCorte day, since the bound is the next midnight.
        Return Rows("InvoiceDate < @f", {"@f"}, {FechaCorte.Date.AddDays(1)})
    End Function

    Public Function GetComprobantesbyFecha(initialDate As Date) As DataTable
        ' Starts at midnight of initialDate, so earlier times on that day are included too.
        Return Rows("InvoiceDate >= @f", {"@f"}, {initialDate.Date})
    End Function

    Public Function GetComprobantesToReportTable(Anio As Integer, Mes As Integer) As DataTable
        Dim m = Month(New Date(Anio, Mes, 1))
        ' The two-element month array is used directly as the values, in the order @a, @b.
        Return Rows("InvoiceDate >= @a AND InvoiceDate < @b", {"@a", "@b"}, m)
    End Function

    Public Function GetComprobantesPendientesEnvioTable() As DataTable
        Return GetComprobantesPendientesEnvioTableSS()
    End Function

    Public Function GetComprobantesTable(Book_Name As String, Anio As Integer, Mes As Integer) As DataTable
        Return GetComprobantesTable3(Book_Name, Anio, Mes)
    End Function

    Public Function GetComprobantesTable2(Book_Name As String, fini As String, ffin As String, usr As String) As DataTable
        Return GetComprobantesTable3(Book_Name, fini, ffin, usr)
    End Function

    Public Function GetComprobantesTableEx(Book_Name As String, Anio As Integer, Mes As Integer) As DataTable
        Return GetComprobantesTableEx1(Book_Name, Anio, Mes)
    End Function

    ''' <summary>The CFDI books (id, name, header table).</summary>
    Public Function GetComprobantesTables() As DataTable
        ' The LIKE pattern matches the base book and every monthly eFact_Cfds book. The INNER JOIN
        ' keeps only books that have a dbMAESTRA row, and TAB_ENC supplies the header table.
        Return ExecuteDatatable("SELECT b.CVE_BLOQ, b.DES_BLOQ, m.TAB_ENC FROM dbCONF_BLOQ b INNER JOIN dbMAESTRA m ON b.CVE_BLOQ = m.CVE_BLOQ WHERE b.DES_BLOQ LIKE 'eFact_Cfds%' AND b.ESTATUS = 'A' ORDER BY b.CVE_BLOQ")
    End Function

    Public Function GetNotaVenta(filtro As String) As DataTable
        ' filtro is a raw SQL condition, placed in parentheses after the NUM_DOC > 0 filter by
        ' Cfds.
        Return Rows(filtro)
    End Function

    ''' <summary>Serie and folio of the CFDI made from the operation with that control number ("" when none).</summary>
    Public Function GetCresfact06(NumControl As String, BookId As Integer, SeriesFolios As String) As String
        ' Searches all books for the CFDI generated from that control number in the operation book
        ' given.
        Dim dt = Cfds("FolioSeries, FolioNumber", "NoControl = @n AND OperationBookId = @b", {"@n", "@b"}, {NumControl, BookId})
        ' Serie and folio are trimmed and joined without a separator. For example, serie "A " and
        ' folio "12" give "A12". No match gives "".
        Return If(dt.Rows.Count = 0, "", dt.Rows(0)(0).ToString().Trim() & dt.Rows(0)(1).ToString().Trim())
    End Function

    Public Function GetDBTable(BookName As String, Fields As String, Optional Filters As String = "") As DataTable
        ' Unlike the other look-ups, this adds no NUM_DOC > 0 filter. Fields and Filters go into
        ' the SQL text as given.
        Return ExecuteDatatable("SELECT " & Fields & " FROM [" & BookTable(BookName) & "]" & If(String.IsNullOrEmpty(Filters), "", " WHERE " & Filters))
    End Function

    ''' <summary>The employees table of the invoice database (Empleados).</summary>
    Public Function GetEmployeedAll() As DataTable
        Return ExecuteDatatable("SELECT * FROM Empleados")
    End Function

    Public Function GetCountEmployees() As DataTable
        Return ExecuteDatatable("SELECT COUNT(*) AS Total FROM Empleados")
    End Function

    Public Function GetTopEmployeesAll(Registros As Integer) As DataTable
        ' SQL Server requires the parentheses so that TOP can take a parameter. No ORDER BY is
        ' given, so which rows are returned is not fixed.
        Return ExecuteDatatable("SELECT TOP (@n) * FROM Empleados", {"@n"}, {Registros})
    End Function

    Public Function MarcaEmployeeEspirit(CveTrabajador As String) As Integer
        ' Returns the number of rows marked, which is 0 when no employee has that key.
        Return ExecuteNonQuery("UPDATE Empleados SET Marcado = 1 WHERE CveTrabajador = @c", {"@c"}, {CveTrabajador})
    End Function

    ''' <summary>The invoices of dt paid by the payments of dt2 (by UUID): MetodoBusqueda 1 keeps the months yyyyMM of
    ''' Buq_AnioxMes, otherwise Buq_User_Fechas = {user, from, to} filters by USUARIO and invoice date.</summary>
    Public Function GetPagoFacturasPUE(MetodoBusqueda As Integer, dt As DataTable, dt2 As DataTable, Buq_AnioxMes() As String, Buq_User_Fechas() As String) As DataTable
        ' Set of paid UUIDs, trimmed and compared without regard to case, so casing or padding
        ' differences between the two tables still match.
        Dim paid = New HashSet(Of String)(dt2.AsEnumerable().Select(Function(r) r("UUID").ToString().Trim()), StringComparer.OrdinalIgnoreCase)
        ' Deferred LINQ query: the filters added below are applied only when the rows are
        ' enumerated during the copy.
        Dim q = dt.AsEnumerable().Where(Function(r) paid.Contains(r("UUID").ToString().Trim()))
        If MetodoBusqueda = 1 Then
            ' InvoiceDate is formatted as a six-digit year-then-month string and must equal one
            ' entry of Buq_AnioxMes exactly. A DBNull InvoiceDate makes CDate throw.
            q = q.Where(Function(r) Buq_AnioxMes.Contains(CDate(r("InvoiceDate")).ToString("yyyyMM")))
        ElseIf Buq_User_Fechas IsNot Nothing AndAlso Buq_User_Fechas.Length >= 3 Then
            ' An empty user means any USUARIO. Both dates are compared by day and are inclusive at
            ' both ends. CDate parses the strings with the current culture. When the array is
            ' Nothing or has fewer than 3 items, only the UUID filter applies.
            q = q.Where(Function(r) (Buq_User_Fechas(0) = "" OrElse r("USUARIO").ToString().Trim() = Buq_User_Fechas(0)) AndAlso
                CDate(r("InvoiceDate")).Date >= CDate(Buq_User_Fechas(1)).Date AndAlso CDate(r("InvoiceDate")).Date <= CDate(Buq_User_Fechas(2)).Date)
        End If
        ' Clone copies the schema without data, so the result has dt's columns and dt itself is
        ' left untouched.
        Dim result = dt.Clone()
        For Each r In q : result.ImportRow(r) : Next
        Return result
    End Function

    ''' <summary>dt without the rows of the payment series' books (BookId listed in dtPagos).</summary>
    Public Function RemoverSeriePago(dt As DataTable, dtPagos As DataTable) As DataTable
        ' BookIds are compared as strings, so values of different numeric types with the same text
        ' still match.
        Dim books = dtPagos.AsEnumerable().Select(Function(r) r("BookId").ToString()).ToList()
        ' ToList takes a snapshot before any removal, so rows are never removed from the
        ' collection while it is being enumerated.
        For Each r In dt.AsEnumerable().Where(Function(x) books.Contains(x("BookId").ToString())).ToList()
            ' Rows are removed from the caller's dt itself, and the same instance is returned.
            dt.Rows.Remove(r)
        Next
        Return dt
    End Function

    ''' <summary>The folio series called FolioSerie.</summary>
    Public Function ValidFolioSerie(FolioSerie As String) As DataTable
        Return ExecuteDatatable("SELECT * FROM [" & BookTable(DataLayer.CLS_SerieDAO.BookName) & "] WHERE NUM_DOC > 0 AND Series = @s", {"@s"}, {FolioSerie})
    End Function

    ''' <summary>How many CFDIs carry the purchase order.</summary>
    Public Function ValidarOC(OrdenCompra As Integer) As Integer
        ' The order number is converted to a string before binding. The count covers every book,
        ' and rows duplicated across books are counted each time.
        Return Cfds("NUM_DOC", "NoDeOrden = @o", {"@o"}, {OrdenCompra.ToString()}).Rows.Count
    End Function

    ''' <summary>How many documents of the book carry the purchase order.</summary>
    Public Function ValidarOC(OrdenCompra As String, BookName As String) As Integer
        ' Counts only in the one book named, with the order number bound as passed.
        Return CInt(ExecuteScalar("SELECT COUNT(*) FROM [" & BookTable(BookName) & "] WHERE NUM_DOC > 0 AND NoDeOrden = @o", {"@o"}, {OrdenCompra}))
    End Function

    ''' <summary>Sets the unit value (and amount) of the pre-invoice's line with that product key.</summary>
    Public Function ReconstruirPrefactura(BookID As Integer, ValorUnitario As Decimal, NoIdentificacion As String, NUMDOC As Integer) As Integer
        Dim b = New CLS_Book With {.ConnectionString = ConnectionString}.GetBook(BookID)
        ' Importe is recalculated from the stored Cantidad and the new unit value in the same
        ' statement. Every detail line of that document with that Identificacion is updated, and
        ' the number of rows changed is returned.
        Return ExecuteNonQuery("UPDATE [" & b.DetailTableName & "] SET ValorUnitario = @v, Importe = Cantidad * @v WHERE NUM_DOC = @d AND Identificacion = @i", {"@v", "@d", "@i"}, {ValorUnitario, NUMDOC, NoIdentificacion})
    End Function

    Public Function QueryDitalizador() As String
        ' Delegates to QueryNormal.
        Return QueryNormal()
    End Function

    ''' <summary>Columns of the comprobante books and the CLS_ComprobanteInfo values they hold.</summary>
    Friend Shared Function Values(c As CLS_ComprobanteInfo) As List(Of CLS_FieldValues)
        ' An unset date (Date.MinValue) is stored as NULL. CObj gives both branches the type
        ' Object.
        Dim d = Function(x As Date) If(x = Date.MinValue, CObj(DBNull.Value), x)
        ' Booleans are stored as 1 or 0.
        Dim b = Function(x As Boolean) If(x, 1, 0)
        ' Column-to-value pairs shared by Insert and Update, so a column added here is written by
        ' both. Every name must exist in the book, as created by CheckFields.
        Return New List(Of CLS_FieldValues) From {
            New CLS_FieldValues("version", c.Version), New CLS_FieldValues("FolioApprovalNumber", c.FolioApprovalNumber), New CLS_FieldValues("FolioApprovalYear", c.FolioApprovalYear),
            New CLS_FieldValues("FolioSeries", c.FolioSeries), New CLS_FieldValues("FolioNumber", c.FolioNumber), New CLS_FieldValues("CertificateSerialNumber", c.CertificateSerialNumber),
            New CLS_FieldValues("OriginalString", c.OriginalString), New CLS_FieldValues("DigitalSeal", c.DigitalSeal), New CLS_FieldValues("CFDXML", c.CFDXML),
            New CLS_FieldValues("InvoiceDate", d(c.InvoiceDate)), New CLS_FieldValues("OperationType", c.OperationType), New CLS_FieldValues("SerieId", c.SerieId),
            New CLS_FieldValues("OperationBookId", c.OperationBookId), New CLS_FieldValues("OperationId", c.OperationId), New CLS_FieldValues("IsSent", b(c.IsSent)),
            New CLS_FieldValues("Email", c.Email), New CLS_FieldValues("IsCancelled", b(c.IsCancelled)), New CLS_FieldValues("CancelledOn", d(c.CancelledOn)),
            New CLS_FieldValues("ReceptorRFC", c.ReceptorRfc), New CLS_FieldValues("ReceptorName", c.ReceptorName), New CLS_FieldValues("SubTotal", c.SubTotal),
            New CLS_FieldValues("IVA", c.Iva), New CLS_FieldValues("IvaRetenido", c.IvaRetenido), New CLS_FieldValues("IsrRetenido", c.IsrRetenido), New CLS_FieldValues("Total", c.Total),
            New CLS_FieldValues("NoControl", c.NumeroControl), New CLS_FieldValues("EmisorClave", c.EmisorClave), New CLS_FieldValues("Moneda", c.Moneda), New CLS_FieldValues("Paridad", c.Paridad),
            New CLS_FieldValues("IsProgramado", b(c.IsProgramado)), New CLS_FieldValues("IsPaid", b(c.IsPaid)), New CLS_FieldValues("UUID", c.UUID), New CLS_FieldValues("PaidOn", d(c.PaidOn)),
            New CLS_FieldValues("FechaTimbrado", d(c.FechaTimbrado)), New CLS_FieldValues("EmisorRFC", c.EmisorRFC), New CLS_FieldValues("EmisorName", c.EmisorName),
            New CLS_FieldValues("IsValid", b(c.IsValid)), New CLS_FieldValues("Departamento", c.Departamento), New CLS_FieldValues("PDFFile", c.PDFFile),
            New CLS_FieldValues("ClaveCliente", c.ClaveCliente), New CLS_FieldValues("AcuseCancelado", c.AcuseCancelado), New CLS_FieldValues("PSECFDI", c.PSECFDI),
            New CLS_FieldValues("TotalEnLetras", c.TotalEnLetras), New CLS_FieldValues("CertificadoSAT", c.CertificadoSAT), New CLS_FieldValues("TimbreDigital", c.TimbreDigital),
            New CLS_FieldValues("LugarExpedicion", c.LugarExpedicion), New CLS_FieldValues("IDCliente", c.IDCliente), New CLS_FieldValues("NoDeOrden", c.NumeroOrden),
            New CLS_FieldValues("NoRemision", c.NumeroRemision), New CLS_FieldValues("IsCancelledSAT", b(c.isCancelledSAT)), New CLS_FieldValues("CancelledOnSAT", d(c.CancelledOnSAT))}
    End Function

    ''' <summary>Stores a new CFDI in the book of its month (eFact_CfdsYYYYMM, made when missing); returns its NUM_DOC.</summary>
    Public Function Insert(ComprobanteInfo As CLS_ComprobanteInfo) As Integer
        ' The monthly book is chosen by the invoice's own InvoiceDate, not by the date it is
        ' stored.
        Dim name As String = m_BookNamePrefix & ComprobanteInfo.InvoiceDate.ToString("yyyyMM")
        Dim bk As New CLS_Book With {.ConnectionString = ConnectionString}
        ' A missing monthly book is created first and then given its columns by CheckFields. Both
        ' steps must finish before InsertinBook, or the insert would reference columns that do not
        ' exist.
        If Not bk.ChkifBookExists(name) Then
            MOD_Funciones.CreateBook(name, "Comprobantes de " & ComprobanteInfo.InvoiceDate.ToString("MM/yyyy"), True, False, 0, ConnectionString)
            CheckFields(name)
        End If
        Dim f = Values(ComprobanteInfo)
        ' Storage timestamp. It is not in Values, so Update never changes it, and
        ' GetComprobanteByNum_DocFecha looks it up.
        f.Add(New CLS_FieldValues("fha_alta", Now))
        ' The null-conditional gives Nothing when there is no global user, instead of throwing.
        f.Add(New CLS_FieldValues("USUARIO", LORVAVEX.PROCNASA.GLOBAL.gUsuario?.Iniciales))
        ' The book id is stored on the object so that Update and the status updates write to this
        ' same monthly book later.
        ComprobanteInfo.ComprobanteBookId = bk.GetBookId(name)
        ' InsertinBook's result becomes the object's Id and the return value. Update later uses it
        ' as the row number.
        ComprobanteInfo.Id = Functions.InsertinBook(name, f, Nothing, ConnectionString)
        Return ComprobanteInfo.Id
    End Function

    ''' <summary>Rewrites the stored CFDI (book ComprobanteBookId, number Id).</summary>
    Public Function Update(ComprobanteInfo As CLS_ComprobanteInfo) As Integer
        ' Writes to the book recorded at insert time, so changing InvoiceDate leaves the row in
        ' its original monthly book. fha_alta and USUARIO are not rewritten.
        Return Functions.UpdateinBook(ComprobanteInfo.ComprobanteBookId, Values(ComprobanteInfo), Nothing, ComprobanteInfo.Id, ConnectionString)
    End Function

    Private Function Book(Book_Name As String) As Object
        ' An empty or null name falls back to the class's BookName. CObj makes both branches
        ' Object, so BookTable and UpdateinBook receive the value as given.
        Return If(String.IsNullOrEmpty(Book_Name), CObj(BookName), Book_Name)
    End Function

    Public Function UpdateComentario(Book_Name As String, Id As Integer, Comment As String) As Boolean
        ' Returns True only when UpdateinBook returns a positive count.
        Return Functions.UpdateinBook(Book(Book_Name), New List(Of CLS_FieldValues) From {New CLS_FieldValues("Comentario", Comment)}, Nothing, Id, ConnectionString) > 0
    End Function

    Public Function UpdateSAP(Book_Name As String, UUID As String, DocSAP As String, MonSAP As String, ImporteSAP As String) As Boolean
        ' No NUM_DOC filter is applied, so every row in the book with that UUID is updated. The
        ' result is True when at least one row changed.
        Return ExecuteNonQuery("UPDATE [" & BookTable(Book(Book_Name)) & "] SET DocSAP = @d, MonSap = @m, ImporteSap = @i WHERE UUID = @u", {"@d", "@m", "@i", "@u"}, {DocSAP, MonSAP, ImporteSAP, UUID}) > 0
    End Function

    Public Function UpdateValInterna(Book_Name As String, Id As Integer) As Boolean
        ' ValInterna is written as the string "1", not as a number.
        Return Functions.UpdateinBook(Book(Book_Name), New List(Of CLS_FieldValues) From {New CLS_FieldValues("ValInterna", "1")}, Nothing, Id, ConnectionString) > 0
    End Function

    Public Function UpdateStatusCancelado(ComprobanteInfo As CLS_ComprobanteInfo) As Integer
        ' A cancellation with no CancelledOn set is stamped with the current time. IsCancelled is
        ' stored as 1 or 0.
        Return Functions.UpdateinBook(ComprobanteInfo.ComprobanteBookId, New List(Of CLS_FieldValues) From {New CLS_FieldValues("IsCancelled", If(ComprobanteInfo.IsCancelled, 1, 0)),
            New CLS_FieldValues("CancelledOn", If(ComprobanteInfo.CancelledOn = Date.MinValue, CObj(Now), ComprobanteInfo.CancelledOn)), New CLS_FieldValues("AcuseCancelado", ComprobanteInfo.AcuseCancelado)}, Nothing, ComprobanteInfo.Id, ConnectionString)
    End Function

    Public Function UpdateStatusPagado2(ComprobanteInfo As CLS_ComprobanteInfo) As Integer
        ' Unlike cancellation, an unset PaidOn is stored as NULL and not stamped with the current
        ' time.
        Return Functions.UpdateinBook(ComprobanteInfo.ComprobanteBookId, New List(Of CLS_FieldValues) From {New CLS_FieldValues("EstadoPagado", ComprobanteInfo.EstadoPagado),
            New CLS_FieldValues("IsPaid", If(ComprobanteInfo.IsPaid, 1, 0)), New CLS_FieldValues("PaidOn", If(ComprobanteInfo.PaidOn = Date.MinValue, CObj(DBNull.Value), ComprobanteInfo.PaidOn))}, Nothing, ComprobanteInfo.Id, ConnectionString)
    End Function
End Class
