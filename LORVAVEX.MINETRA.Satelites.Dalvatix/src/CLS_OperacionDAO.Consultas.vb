' Written from the callers: members of CLS_OperacionDAO that no copy holds (operation books: header = the
' pre-invoice, detail = its lines, columns named as CLS_OperacionDAO.GetOperacion reads them).
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Partial Public Class CLS_OperacionDAO
    ''' <summary>Header columns (name:kind[:length]; N number, F date, T text).</summary>
    Private Shared ReadOnly HeaderFields As String() = ("FHA_ALTA:F USUARIO:T:10 ULTIMOUSR:T:10 NoControl:T:50 FolioSerie:T:25 FolioNumber:N InvoiceDate:F FHAFacturaOriginalRefact:F Version:T:5 FormaDePago:T:100 CondicionesPago:T:250 MotivoDescuento:T:250 " &
        "MetodoDePago:T:100 NumCtaPago:T:50 Moneda:T:10 Paridad:N UsoCFDI:T:5 ResidenciaFiscal:T:5 NumRegIdTrib:T:40 ExpedidoEn:T:100 ExpCalle:T:100 ExpNoExterior:T:50 ExpNoInterior:T:50 " &
        "ExpReferencia:T:100 ExpColonia:T:100 ExpLocalidad:T:100 ExpMunicipio:T:100 ExpEstado:T:100 ExpPais:T:100 ExpCodigoPostal:T:10 ExpLugarExpedicion:T:100 IDCliente:N ClaveCliente:T:50 " &
        "RFC:T:13 NombreComercial:T:250 RazonSocial:T:250 Calle:T:100 noExterior:T:50 noInterior:T:50 Referencia:T:100 Colonia:T:100 Localidad:T:100 Municipio:T:100 Estado:T:100 Pais:T:100 " &
        "CodigoPostal:T:10 Email:T:250 TOT_importe:N DescuentoPct:N Descuento:N numIVA:N IvaCalculado:N IepsPorciento:N IepsImporte:N RetencionIVA:N RetencionISR:N ISHPorciento:N ISHImporte:N " &
        "ImpLocRetenidoDesc:T:100 ImpLocRetenidoTasa:N ImpLocRetenidoImporte:N ImpLocTrasladoDesc:T:100 ImpLocTrasladoTasa:N ImpLocTrasladoImporte:N ImpSanAmbientalPorciento:N " &
        "ImpSanAmbientalImporte:N ImpuestosLocales:T:0 Propina:N TotalAPagar:N GranTotal:N IsGenerated:N IsCancelled:N IsCancelledOnSAT:N IsPaid:N IsProgramado:N EstadoPagado:N " &
        "CancelledOn:F CancelledOnSAT:F PaidOn:F CfdId:N CfdBookId:N UUID:T:40 FechaTimbrado:F PDFFile:T:0 Impresiones:N NodeOrden:T:50 NumeroRemision:T:50 Departamento:T:50 " &
        "CveCtaContable:T:50 CveCtaContablePago:T:50 cxcFolioPoliza:T:50 cxcFolioPolizaCanc:T:50 FolioFiscalOrig:T:40 SerieFolioFiscalOrig:T:25 FechaFolioFiscalOrig:F " &
        "MontoFolioFiscalOrig:N TipoRelacionCFDIRelacionado:T:5 UUIDCFDIRelacionado:T:0 EntregarA:T:250 " &
        String.Join(" ", Enumerable.Range(1, 25).Select(Function(i) "Observaciones" & i & ":T:500")) & " " &
        String.Join(" ", Enumerable.Range(1, 10).Select(Function(i) "ExtraNumerico" & i & ":N"))).Split(" "c)

    ''' <summary>
    ''' Maps the kind letter of a field spec to the template's field type: "N" gives NUMERO, "F"
    ''' gives FECHA, and any other letter, "T" included, gives TEXTO.
    ''' </summary>
    Private Shared Function Kind(k As String) As String
        Return If(k = "N", "NUMERO", If(k = "F", "FECHA", "TEXTO"))
    End Function

    ''' <summary>
    ''' Adds to template docID, in the given section, each spec named in fields that the template
    ''' lacks, then re-saves the book of that name so it picks up the template. A docID of zero or
    ''' less does nothing, not even the book save.
    ''' </summary>
    Private Sub CheckSection(BookName As String, docID As Integer, section As Char, fields As IEnumerable(Of String))
        If docID <= 0 Then Exit Sub
        ' Existing names are upper-cased, so "fha_alta" in the template counts as the spec
        ' "FHA_ALTA" and is not added again.
        Dim have = CLS_Template_Fields.FindBy(New CLS_Template_Fields With {.TemplateId = docID, .SectionType = section}).Select(Function(f) f.FieldName.ToUpperInvariant()).ToList()
        ' New fields continue the tab order after the existing ones. If the template holds 3
        ' fields and 2 are missing, they get TabIndex 4 and 5.
        Dim i As Integer = have.Count
        For Each spec In fields
            ' A spec is "name:kind[:length]". For "RFC:T:13" the parts are RFC, T and 13. For
            ' "Paridad:N" there is no third part, so Length is saved as 0.
            Dim p = spec.Split(":"c)
            If have.Contains(p(0).ToUpperInvariant()) Then Continue For
            i += 1
            Call New CLS_Template_Fields With {.TemplateId = docID, .FieldName = p(0), .Description = p(0), .FieldType = Kind(p(1)), .Length = If(p.Length > 2, CInt(p(2)), 0), .SectionType = section, .TabIndex = i}.Save()
        Next
        ' This runs even when no field was added. When no book has this name, the template rows
        ' stay saved and the book step is skipped.
        Dim book = New CLS_Book With {.ConnectionString = ConnectionString}.GetBook(BookName)
        If book IsNot Nothing Then Call New CLS_Book With {.ConnectionString = ConnectionString}.Save(book)
    End Sub

    ''' <summary>Adds the header fields the operations use to the book's template (docID) and its table.</summary>
    Public Sub CheckFieldsHeader(BookName As String, docID As Integer)
        ' "E" is the header section. The specs come from HeaderFields, the same list
        ' GetOperacionTableSchema turns into columns.
        CheckSection(BookName, docID, "E"c, HeaderFields)
    End Sub

    ''' <summary>Adds the line fields (the properties of CLS_OperacionDetalleInfo) to the book's template and detail table.</summary>
    Public Sub CheckFieldsDetails(BookName As String, docID As Integer)
        ' Specs are built from CLS_OperacionDetalleInfo's properties. String properties become
        ' text of length 250, and every other property type becomes a number field.
        CheckSection(BookName, docID, "D"c, GetType(CLS_OperacionDetalleInfo).GetProperties().Select(Function(p) p.Name & ":" &
            If(p.PropertyType Is GetType(String), "T:250", "N")))
    End Sub

    ''' <summary>The lines of the operation, read from the detail table of its book.</summary>
    Public Function GetOperacionDetail(TipoInfo As CLS_TipoComprobanteInfo, OperacionInfo As CLS_OperacionInfo) As List(Of CLS_OperacionDetalleInfo)
        ' The document-type argument is not read. Only OperacionInfo.BookId and OperacionInfo.Id
        ' decide which rows come back.
        Dim l As New List(Of CLS_OperacionDetalleInfo)
        ' The null-conditional read means an unknown BookId gives an empty list here, whereas
        ' Book() would throw.
        Dim table As String = New CLS_Book With {.ConnectionString = ConnectionString}.GetBook(OperacionInfo.BookId)?.DetailTableName
        If String.IsNullOrEmpty(table) Then Return l
        ' Lines are the detail rows whose NUM_DOC is the operation's Id, returned in NUM_REN
        ' order. The Id is passed as the parameter @d.
        For Each r As DataRow In ExecuteDatatable("SELECT * FROM [" & table & "] WHERE NUM_DOC = @d ORDER BY NUM_REN", {"@d"}, {OperacionInfo.Id}).Rows
            Dim d As New CLS_OperacionDetalleInfo
            For Each p In GetType(CLS_OperacionDetalleInfo).GetProperties()
                ' A property is filled only when the table has a column of that name and the value
                ' is not DBNull. Otherwise it keeps the default from New. CTypeDynamic converts
                ' the stored value to the property's type, for example a decimal column into an
                ' Integer property.
                If r.Table.Columns.Contains(p.Name) AndAlso Not IsDBNull(r(p.Name)) Then p.SetValue(d, CTypeDynamic(r(p.Name), p.PropertyType), Nothing)
            Next
            l.Add(d)
        Next
        Return l
    End Function
End Class

Partial Public Class CLS_OperacionDAO
    ''' <summary>
    ''' Resolves a book id for the query helpers. A missing book throws with the id in the message
    ''' rather than returning Nothing, so callers can use HeaderTableName directly.
    ''' </summary>
    Private Function Book(bookId As Integer) As CLS_BookInfo
        Dim b = New CLS_Book With {.ConnectionString = ConnectionString}.GetBook(bookId)
        If b Is Nothing Then Throw New Exception(String.Format("El book {0} no existe.", bookId))
        Return b
    End Function

    ''' <summary>The operation of the series' book whose first row meets the condition (Nothing when none).</summary>
    Private Function Find(SerieInfo As CLS_SerieInfo, where As String, names As String(), values As Object()) As CLS_OperacionInfo
        ' NUM_DOC > 0 leaves out rows numbered zero or below. When several rows match, ORDER BY
        ' NUM_DOC DESC with TOP 1 picks the highest number. The condition text is placed into the
        ' SQL, and its values travel as the named parameters.
        Dim id = ExecuteScalar("SELECT TOP 1 NUM_DOC FROM [" & Book(SerieInfo.BookId).HeaderTableName & "] WHERE NUM_DOC > 0 AND " & where & " ORDER BY NUM_DOC DESC", names, values)
        ' No match gives Nothing, not an exception. A match is reloaded in full, lines included,
        ' through GetOperacion.
        If id Is Nothing OrElse IsDBNull(id) Then Return Nothing
        Return GetOperacion(SerieInfo, New CLS_OperacionInfo With {.Id = CInt(id)})
    End Function

    ''' <summary>The operation (Id) of the series' book with its lines; its document type is the series'.</summary>
    Public Function GetOperacion(SerieInfo As CLS_SerieInfo, OperacionInfo As CLS_OperacionInfo) As CLS_OperacionInfo
        ' Fills in the passed object itself: its series, folio series and book all come from
        ' SerieInfo, and the same object is handed on.
        OperacionInfo.Serie = SerieInfo
        OperacionInfo.FolioSerie = SerieInfo.Serie
        OperacionInfo.BookId = SerieInfo.BookId
        ' A document type already set on the operation is kept. The series' OperationType is
        ' looked up only when none is set.
        If OperacionInfo.TipoComprobante Is Nothing Then OperacionInfo.TipoComprobante = New BusinessLayer.CLS_TipoComprobanteBAL With {.ConnectionString = ConnectionString}.GetTipoComprobante(SerieInfo.OperationType)
        Return GetOperacion(OperacionInfo.TipoComprobante, OperacionInfo)
    End Function

    Public Function GetOperacionByComprobante(SerieInfo As CLS_SerieInfo, OperationBookId As Integer, OperationId As Integer) As CLS_OperacionInfo
        ' When no series is given, or the series belongs to another book, it is swapped for a bare
        ' series that holds only the requested book and the old OperationType (0 without a
        ' series). Its other members keep their defaults, and GetOperacion then copies them onto
        ' the operation.
        If SerieInfo Is Nothing OrElse SerieInfo.BookId <> OperationBookId Then SerieInfo = New CLS_SerieInfo With {.BookId = OperationBookId, .OperationType = If(SerieInfo?.OperationType, 0)}
        Return GetOperacion(SerieInfo, New CLS_OperacionInfo With {.Id = OperationId})
    End Function

    ''' <summary>The payment operation (series PAG) number Num_Doc.</summary>
    Public Function GetOperacionByComprobantePago(Num_Doc As String, Optional ConnString As String = "") As CLS_OperacionInfo
        ' A non-empty ConnString replaces this object's ConnectionString for this call and for
        ' every later call on the same instance.
        If Not String.IsNullOrEmpty(ConnString) Then ConnectionString = ConnString
        Dim serie = New DataLayer.CLS_SerieDAO With {.ConnectionString = ConnectionString}.GetSerieBySerie("PAG")
        ' Nothing comes back when no series "PAG" exists. A Num_Doc that is not numeric makes CInt
        ' throw.
        Return If(serie Is Nothing, Nothing, GetOperacion(serie, New CLS_OperacionInfo With {.Id = CInt(Num_Doc)}))
    End Function

    Public Function GetOperacionByNumeroControl(SerieInfo As CLS_SerieInfo, OperacionInfo As CLS_OperacionInfo) As CLS_OperacionInfo
        ' Looks up by the NoControl column and returns the highest-numbered match.
        Return Find(SerieInfo, "NoControl = @n", {"@n"}, {OperacionInfo.NumeroControl})
    End Function

    Public Function GetOperacionPolizaCXCByFolioNumber(SerieInfo As CLS_SerieInfo, FolioNumber As String) As CLS_OperacionInfo
        ' Val reads only the leading number of the text, so "123A" searches for 123 and "abc"
        ' searches for 0.
        Return Find(SerieInfo, "FolioNumber = @f", {"@f"}, {Val(FolioNumber)})
    End Function

    Public Function GetOperacionPolizaCXCByUUID(SerieInfo As CLS_SerieInfo, UUID As String) As CLS_OperacionInfo
        ' The UUID is compared exactly as given, with no trimming or case change.
        Return Find(SerieInfo, "UUID = @u", {"@u"}, {UUID})
    End Function

    ''' <summary>Number of the last operation of the series.</summary>
    Public Function GetLastOperacion(serie As String) As Integer
        ' An unknown series gives 0. A series whose book is missing throws through Book().
        Dim s = New DataLayer.CLS_SerieDAO With {.ConnectionString = ConnectionString}.GetSerieBySerie(serie)
        If s Is Nothing Then Return 0
        Dim v = ExecuteScalar("SELECT MAX(NUM_DOC) FROM [" & Book(s.BookId).HeaderTableName & "]")
        ' MAX over an empty table is NULL, so an empty book also gives 0.
        Return If(v Is Nothing OrElse IsDBNull(v), 0, CInt(v))
    End Function

    ''' <summary>UUID of the operation with that control number in the books given ("" when none).</summary>
    Public Function GetUUIDByNoControl(NoControl As String, BookIds As List(Of Integer)) As String
        ' Distinct keeps a book listed twice from being queried twice. Books are tried in list
        ' order, and the first one holding a non-empty UUID for NoControl wins, even if later
        ' books also match.
        For Each id In BookIds.Distinct()
            Dim v = ExecuteScalar("SELECT TOP 1 UUID FROM [" & Book(id).HeaderTableName & "] WHERE NUM_DOC > 0 AND NoControl = @n AND UUID IS NOT NULL AND UUID <> ''", {"@n"}, {NoControl})
            ' The UUID is trimmed before it is returned. An empty list, or no match in any book,
            ' gives "".
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return v.ToString().Trim()
        Next
        Return ""
    End Function

    ''' <summary>An empty table with the columns of an operation header.</summary>
    Public Function GetOperacionTableSchema() As DataTable
        ' NUM_DOC comes first as an Integer, followed by one column per HeaderFields spec in list
        ' order.
        Dim t As New DataTable("Operacion")
        t.Columns.Add("NUM_DOC", GetType(Integer))
        For Each spec In HeaderFields
            Dim p = spec.Split(":"c)
            ' N becomes Decimal, F becomes Date, and everything else becomes String. Spec lengths
            ' are not applied to the columns.
            t.Columns.Add(p(0), If(p(1) = "N", GetType(Decimal), If(p(1) = "F", GetType(Date), GetType(String))))
        Next
        Return t
    End Function

    ''' <summary>An empty table with the columns of an operation line.</summary>
    Public Function GetOperacionDetailTableSchema() As DataTable
        Dim t As New DataTable("OperacionDetalle")
        ' NUM_DOC (the operation number) and NUM_REN (the line number) are the columns
        ' GetOperacionDetail filters and sorts by.
        t.Columns.Add("NUM_DOC", GetType(Integer))
        t.Columns.Add("NUM_REN", GetType(Integer))
        For Each p In GetType(CLS_OperacionDetalleInfo).GetProperties()
            ' Column types are the property types as declared, with no mapping of Boolean or Date
            ' the way Lines maps values.
            t.Columns.Add(p.Name, p.PropertyType)
        Next
        Return t
    End Function

    ''' <summary>
    ''' Resolves the detail table by book name. An unknown name returns 0 without running SQL.
    ''' Otherwise it returns what ExecuteNonQuery reports for the ALTER.
    ''' </summary>
    Private Function AlterDetail(BookName As String, column As String) As Integer
        Dim b = New CLS_Book With {.ConnectionString = ConnectionString}.GetBook(BookName)
        If b Is Nothing Then Return 0
        ' DECIMAL(18,6) keeps 6 decimals and 12 integer digits, so 12.5 is stored as 12.500000.
        ' NULL is allowed on the column.
        Return ExecuteNonQuery("ALTER TABLE [" & b.DetailTableName & "] ALTER COLUMN [" & column & "] DECIMAL(18,6) NULL")
    End Function

    ''' <summary>Lets the lines' discount percentage hold decimals.</summary>
    Public Function AlterTableFieldDescuentoPct(BookName As String) As Integer
        Return AlterDetail(BookName, "DescuentoPorciento")
    End Function

    Public Function AlterTableFieldIvaPct(BookName As String) As Integer
        ' Same change as AlterTableFieldDescuentoPct, applied to the IvaPorciento column of the
        ' detail table.
        Return AlterDetail(BookName, "IvaPorciento")
    End Function

    ''' <summary>The header columns of the operation (names as GetOperacion reads them).</summary>
    Private Shared Function Header(o As CLS_OperacionInfo) As List(Of CLS_FieldValues)
        ' Date.MinValue marks an unset date. It is written as DBNull, so an empty date is stored
        ' as NULL rather than as year 1.
        Dim d = Function(x As Date) If(x = Date.MinValue, CObj(DBNull.Value), x)
        ' Booleans are stored as 1 or 0, the same encoding Lines and Sets use.
        Dim b = Function(x As Boolean) If(x, 1, 0)
        ' Status and stamping columns such as UUID, CfdId, IsCancelled and IsPaid are not in this
        ' list; only the Sets-based methods write them. USUARIO is also absent: Insert adds it,
        ' and Update never sends it.
        Dim f As New List(Of CLS_FieldValues) From {
            New CLS_FieldValues("fha_alta", d(o.FechaFactura)), New CLS_FieldValues("NoControl", o.NumeroControl), New CLS_FieldValues("FolioSerie", o.FolioSerie), New CLS_FieldValues("FolioNumber", o.FolioNumber), New CLS_FieldValues("InvoiceDate", d(o.InvoiceDate)), New CLS_FieldValues("Version", o.Version),
            New CLS_FieldValues("FormaDePago", o.FormaPago), New CLS_FieldValues("CondicionesPago", o.CondicionesPago), New CLS_FieldValues("MotivoDescuento", o.MotivoDescuento),
            New CLS_FieldValues("MetodoDePago", o.MetodoPago), New CLS_FieldValues("NumCtaPago", o.NumCtaPago), New CLS_FieldValues("Moneda", o.Moneda), New CLS_FieldValues("Paridad", o.Paridad),
            New CLS_FieldValues("UsoCFDI", o.UsoCFDI), New CLS_FieldValues("ResidenciaFiscal", o.ResidenciaFiscal), New CLS_FieldValues("NumRegIdTrib", o.NumRegIdTrib), New CLS_FieldValues("IDCliente", o.IDCliente),
            New CLS_FieldValues("TOT_importe", o.Subtotal), New CLS_FieldValues("DescuentoPct", o.DescuentoPorciento), New CLS_FieldValues("Descuento", o.DescuentoImporte), New CLS_FieldValues("numIVA", o.TasaIva),
            New CLS_FieldValues("IvaCalculado", o.TotalIva), New CLS_FieldValues("IepsPorciento", o.IepsPorciento), New CLS_FieldValues("IepsImporte", o.IepsImporte), New CLS_FieldValues("RetencionIVA", o.IvaRetenido),
            New CLS_FieldValues("RetencionISR", o.IsrRetenido), New CLS_FieldValues("ISHPorciento", o.ISHPorciento), New CLS_FieldValues("ISHImporte", o.ISHImporte),
            New CLS_FieldValues("ImpLocRetenidoDesc", o.ImpLocRetenidoDescripcion), New CLS_FieldValues("ImpLocRetenidoTasa", o.ImpLocRetenidoTasa), New CLS_FieldValues("ImpLocRetenidoImporte", o.ImpLocRetenidoImporte),
            New CLS_FieldValues("ImpLocTrasladoDesc", o.ImpLocTrasladoDescripcion), New CLS_FieldValues("ImpLocTrasladoTasa", o.ImpLocTrasladoTasa), New CLS_FieldValues("ImpLocTrasladoImporte", o.ImpLocTrasladoImporte),
            New CLS_FieldValues("ImpSanAmbientalPorciento", o.ImpSanAmbientalPorciento), New CLS_FieldValues("ImpSanAmbientalImporte", o.ImpSanAmbientalImporte), New CLS_FieldValues("ImpuestosLocales", o.ImpuestosLocales),
            New CLS_FieldValues("Propina", o.Propina), New CLS_FieldValues("TotalAPagar", o.TotalImporte), New CLS_FieldValues("GranTotal", o.GranTotal), New CLS_FieldValues("IsGenerated", b(o.IsGenerated)),
            New CLS_FieldValues("NodeOrden", o.NumeroOrden), New CLS_FieldValues("NumeroRemision", o.NumeroRemision), New CLS_FieldValues("Departamento", o.Departamento),
            New CLS_FieldValues("CveCtaContable", o.CveCtaContable), New CLS_FieldValues("CveCtaContablePago", o.CveCtaContablePago), New CLS_FieldValues("FolioFiscalOrig", o.FolioFiscalOriginal),
            New CLS_FieldValues("SerieFolioFiscalOrig", o.SerieFolioFiscalOriginal), New CLS_FieldValues("FechaFolioFiscalOrig", d(o.FechaFolioFiscalOriginal)), New CLS_FieldValues("MontoFolioFiscalOrig", o.MontoFolioFiscalOriginal),
            New CLS_FieldValues("TipoRelacionCFDIRelacionado", o.TipoRelacionCFDIRelacionado), New CLS_FieldValues("UUIDCFDIRelacionado", o.UUIDCFDIRelacionado), New CLS_FieldValues("Impresiones", o.Impresiones),
            New CLS_FieldValues("ULTIMOUSR", LORVAVEX.PROCNASA.GLOBAL.gUsuario?.Iniciales)}
        ' ExpedidoEn is read without a null check, so it must be set before Insert or Update.
        With o.ExpedidoEn
            f.AddRange({New CLS_FieldValues("ExpedidoEn", .Nombre), New CLS_FieldValues("ExpCalle", .Calle), New CLS_FieldValues("ExpNoExterior", .NoExterior), New CLS_FieldValues("ExpNoInterior", .NoInterior),
                New CLS_FieldValues("ExpReferencia", .Referencia), New CLS_FieldValues("ExpColonia", .Colonia), New CLS_FieldValues("ExpLocalidad", .Localidad), New CLS_FieldValues("ExpMunicipio", .Municipio),
                New CLS_FieldValues("ExpEstado", .Estado), New CLS_FieldValues("ExpPais", .Pais), New CLS_FieldValues("ExpCodigoPostal", .CodigoPostal), New CLS_FieldValues("ExpLugarExpedicion", .LugarExpedicion)})
        End With
        ' Receptor and its DomicilioFical are read the same way and must not be Nothing.
        With o.Receptor
            f.AddRange({New CLS_FieldValues("ClaveCliente", .ClaveCliente), New CLS_FieldValues("RFC", .Rfc), New CLS_FieldValues("NombreComercial", .NombreComercial), New CLS_FieldValues("RazonSocial", .RazonSocial),
                New CLS_FieldValues("Email", .Email), New CLS_FieldValues("Calle", .DomicilioFical.Calle), New CLS_FieldValues("noExterior", .DomicilioFical.noExterior), New CLS_FieldValues("noInterior", .DomicilioFical.noInterior),
                New CLS_FieldValues("Referencia", .DomicilioFical.Referencia), New CLS_FieldValues("Colonia", .DomicilioFical.Colonia), New CLS_FieldValues("Localidad", .DomicilioFical.Localidad),
                New CLS_FieldValues("Municipio", .DomicilioFical.Municipio), New CLS_FieldValues("Estado", .DomicilioFical.Estado), New CLS_FieldValues("Pais", .DomicilioFical.Pais), New CLS_FieldValues("CodigoPostal", .DomicilioFical.CodigoPostal)})
        End With
        ' EntregarA is sent only when the recipient object exists, and then only its RazonSocial.
        If o.EntregarA IsNot Nothing Then f.Add(New CLS_FieldValues("EntregarA", o.EntregarA.RazonSocial))
        ' The properties Observaciones1 to Observaciones25 are read by name through reflection.
        ' Each name must exist on CLS_OperacionInfo, or GetProperty returns Nothing and the
        ' GetValue call fails.
        For i As Integer = 1 To 25
            f.Add(New CLS_FieldValues("Observaciones" & i, GetType(CLS_OperacionInfo).GetProperty("Observaciones" & i).GetValue(o, Nothing)))
        Next
        ' ExtraNumerico1 to ExtraNumerico10 are read the same way and must exist on
        ' CLS_OperacionInfo.
        For i As Integer = 1 To 10
            f.Add(New CLS_FieldValues("ExtraNumerico" & i, GetType(CLS_OperacionInfo).GetProperty("ExtraNumerico" & i).GetValue(o, Nothing)))
        Next
        Return f
    End Function

    Private Shared Function Lines(o As CLS_OperacionInfo) As List(Of List(Of CLS_FieldValues))
        ' Gives one field list per detail line, with one entry per property of
        ' CLS_OperacionDetalleInfo. A Detalle of Nothing gives no lines. Booleans become 1 or 0.
        ' Other values, dates included, are passed as they are, with no DBNull mapping as in
        ' Header.
        Return If(o.Detalle, New List(Of CLS_OperacionDetalleInfo)).Select(Function(x) GetType(CLS_OperacionDetalleInfo).GetProperties().Select(Function(p) New CLS_FieldValues(p.Name,
            If(p.PropertyType Is GetType(Boolean), If(CBool(p.GetValue(x, Nothing)), 1, 0), p.GetValue(x, Nothing)))).ToList()).ToList()
    End Function

    ''' <summary>Stores a new operation (header and lines) in the series' book; returns its number.</summary>
    Public Function Insert(SerieInfo As CLS_SerieInfo, OperacionInfo As CLS_OperacionInfo) As Integer
        ' The header fields plus USUARIO, the initials of the global user, or Nothing when no user
        ' is set.
        Dim f = Header(OperacionInfo)
        f.Add(New CLS_FieldValues("USUARIO", LORVAVEX.PROCNASA.GLOBAL.gUsuario?.Iniciales))
        ' Writes back into the passed object: BookId comes from the series and Id from the number
        ' InsertinBook returns. After the call the object can go straight to Update or to the
        ' Sets-based methods.
        OperacionInfo.BookId = SerieInfo.BookId
        OperacionInfo.Id = Functions.InsertinBook(SerieInfo.BookId, f, Lines(OperacionInfo), ConnectionString)
        Return OperacionInfo.Id
    End Function

    ''' <summary>
    ''' Uses the operation's own Serie, which must be set, because the overload reads its BookId.
    ''' </summary>
    Public Function Insert(OperacionInfo As CLS_OperacionInfo) As Integer
        Return Insert(OperacionInfo.Serie, OperacionInfo)
    End Function

    ''' <summary>Rewrites the operation's header and lines; returns its number.</summary>
    Public Function Update(OperacionInfo As CLS_OperacionInfo) As Integer
        ' The target is OperacionInfo.BookId and OperacionInfo.Id, not the series. The value
        ' UpdateinBook returns is dropped, and the Id is returned instead.
        Functions.UpdateinBook(OperacionInfo.BookId, Header(OperacionInfo), Lines(OperacionInfo), OperacionInfo.Id, ConnectionString)
        Return OperacionInfo.Id
    End Function

    ''' <summary>
    ''' Takes name and value pairs: even positions hold names and odd positions hold values. For
    ''' example, (o, "IsGenerated", True, "NoControl", "A1") gives IsGenerated = 1 and NoControl =
    ''' "A1". Booleans become 1 or 0, and Date.MinValue becomes DBNull.
    ''' </summary>
    Private Function Sets(o As CLS_OperacionInfo, ParamArray nameValues() As Object) As Integer
        Dim f As New List(Of CLS_FieldValues)
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            f.Add(New CLS_FieldValues(CStr(nameValues(i)), If(TypeOf nameValues(i + 1) Is Boolean, If(CBool(nameValues(i + 1)), 1, 0), If(TypeOf nameValues(i + 1) Is Date AndAlso CDate(nameValues(i + 1)) = Date.MinValue, DBNull.Value, nameValues(i + 1)))))
        Next
        ' Only header columns change, because the line list is Nothing. The book is o.BookId when
        ' positive and the series' book otherwise. The result of UpdateinBook is returned.
        Return Functions.UpdateinBook(If(o.BookId > 0, o.BookId, o.Serie?.BookId), f, Nothing, o.Id, ConnectionString)
    End Function

    Public Function UpdateUUID(o As CLS_OperacionInfo) As Integer
        ' An unset FechaTimbrado (Date.MinValue) is stored as NULL through Sets.
        Return Sets(o, "UUID", o.UUID, "FechaTimbrado", o.FechaTimbrado)
    End Function

    Public Function UpdatePDFFile(o As CLS_OperacionInfo) As Integer
        Return Sets(o, "PDFFile", o.PDFFile)
    End Function

    ''' <summary>Links the operation to its CFDI (book, number, UUID, folio) and marks it generated.</summary>
    Public Function UpdateOperacionComprobante(o As CLS_OperacionInfo) As Integer
        ' Writes the CFDI link fields and sets IsGenerated to 1 in a single update.
        Return Sets(o, "CfdId", o.CfdId, "CfdBookId", o.CfdBookId, "UUID", o.UUID, "FolioNumber", o.FolioNumber, "FechaTimbrado", o.FechaTimbrado, "IsGenerated", True)
    End Function

    Public Function UpdateStatusGenerado(o As CLS_OperacionInfo, Optional NoControl As String = "") As Integer
        ' With the default empty NoControl, only IsGenerated is written and the stored control
        ' number is left alone.
        Return If(NoControl = "", Sets(o, "IsGenerated", True), Sets(o, "IsGenerated", True, "NoControl", NoControl))
    End Function

    Public Function UpdateFolioPolizaCXC(o As CLS_OperacionInfo, EsCancelacion As Boolean) As Integer
        ' The flag picks the column. A cancellation writes only cxcFolioPolizaCanc, and anything
        ' else writes only cxcFolioPoliza.
        Return If(EsCancelacion, Sets(o, "cxcFolioPolizaCanc", o.cxcFolioPolizaCanc), Sets(o, "cxcFolioPoliza", o.cxcFolioPoliza))
    End Function

    Public Function UpdateStatusCancelado(o As CLS_OperacionInfo) As Integer
        ' An unset CancelledOn is replaced by Now in the stored row only. The object's CancelledOn
        ' stays Date.MinValue.
        Return Sets(o, "IsCancelled", True, "CancelledOn", If(o.CancelledOn = Date.MinValue, Now, o.CancelledOn))
    End Function

    Public Function UpdateStatusCanceladoCFDI(o As CLS_OperacionInfo) As Integer
        ' Writes the same two columns as UpdateStatusCancelado.
        Return UpdateStatusCancelado(o)
    End Function

    Public Function UpdateStatusCanceladoOnSATCFDI(o As CLS_OperacionInfo) As Integer
        ' Both values go through Sets, so an unset CancelledOnSAT is stored as NULL.
        Return Sets(o, "IsCancelledOnSAT", o.IsCancelledonSAT, "CancelledOnSAT", o.CancelledOnSAT)
    End Function

    Public Function UpdateStatusPagado(o As CLS_OperacionInfo) As Integer
        ' The paid flag, the paid date and the scheduled flag are written together. A PaidOn of
        ' Date.MinValue is stored as NULL.
        Return Sets(o, "IsPaid", o.IsPaid, "PaidOn", o.PaidOn, "IsProgramado", o.IsProgramado)
    End Function

    Public Function UpdateStatusPagado2(o As CLS_OperacionInfo) As Integer
        ' Only EstadoPagado changes; IsPaid, PaidOn and IsProgramado are left as stored.
        Return Sets(o, "EstadoPagado", o.EstadoPagado)
    End Function
End Class
