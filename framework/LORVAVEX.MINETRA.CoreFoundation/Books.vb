' LORVAVEX.MINETRA.CoreFoundation: the eBook "books" layer (written from the callers).
' A book is a row of dbCONF_BLOQ (name, template, folios, status 'A') and of dbMAESTRA (its header
' and detail tables). Its template (dbPLANTILLA) lists its fields (dbDOC_GRL01); the physical header
' table holds NUM_DOC plus the "E" fields, the detail table NUM_DOC, NUM_REN plus the "D" fields.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace eBook.EntityObjects
    ''' <summary>
    ''' In-memory form of one dbCONF_BLOQ row joined to its dbMAESTRA row, as GetBook fills it and
    ''' CLS_Book.Save writes it back.
    ''' </summary>
    Public Class CLS_BookInfo
        ''' <summary>Status letter of the book (dbCONF_BLOQ.ESTATUS): A active, D in definition.</summary>
        Public Enum eStatus
            ''' <summary>
            ''' The values are character codes, so all these names are aliases of the same 'A'
            ''' status. GetBook turns the stored letter into the enum with AscW, and CLS_Book.Save
            ''' writes it back with ChrW(Status).
            ''' </summary>
            Active = 65 : Activo = 65 : Alta = 65 : BOOK_ACTIVE = 65 : Publicado = 65 : Open = 65 : Ready = 65 : Completar = 65
            ''' <summary>
            ''' The character code of 'D'; a stored "D" maps here through the AscW conversion in
            ''' GetBook.
            ''' </summary>
            Definition = 68
        End Enum
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property HeaderTableName As String = ""
        Public Property DetailTableName As String = ""
        Public Property TemplateId As Integer
        ''' <summary>
        ''' A new book is active and starts both folios at 1 unless the caller changes them.
        ''' </summary>
        Public Property Status As eStatus = eStatus.Active
        Public Property InitialFolio As Integer = 1
        Public Property ActualFolio As Integer = 1
        Public Property IsInternalBook As Boolean
        Public Property IsForModule As Boolean
        Public Property ModuleName As String = ""
        Public Property LastUser As String = ""
    End Class
End Namespace

Namespace eBOOK.DataLayer
    ''' <summary>dbCONF_BLOQ: the register of books.</summary>
    Public Class CLS_Conf_Bloq
        Inherits CLS_BaseDataObject

        Public Function GetBookId(ByVal bookName As String) As Integer
            ' Only active books count. When several share the name, the lowest CVE_BLOQ is taken,
            ' which is the same row GetBook and the CLS_MAESTRA name lookups pick.
            Return ToInt(Scalar(ConnectionString, "SELECT TOP 1 CVE_BLOQ FROM dbCONF_BLOQ WHERE DES_BLOQ = @n AND ESTATUS = 'A' ORDER BY CVE_BLOQ", "@n", bookName))
        End Function

        ''' <summary>
        ''' A numeric key finds the book whatever its status; any other argument is turned into text
        ''' and matched by name among active books only. The LEFT OUTER JOIN still returns a book
        ''' that has no dbMAESTRA row, with empty table names, because DBNull.ToString() gives "".
        ''' </summary>
        Friend Function GetBook(ByVal book As Object) As CLS_BookInfo
            Dim sql As String = "SELECT b.*, m.TAB_ENC, m.TAB_DET FROM dbCONF_BLOQ b LEFT OUTER JOIN dbMAESTRA m ON b.CVE_BLOQ = m.CVE_BLOQ WHERE "
            Dim dt As DataTable
            If TypeOf book Is Integer OrElse TypeOf book Is Long OrElse TypeOf book Is Short OrElse TypeOf book Is Decimal Then
                dt = Table(ConnectionString, sql & "b.CVE_BLOQ = @k", "@k", CInt(book))
            Else
                dt = Table(ConnectionString, sql & "b.DES_BLOQ = @k AND b.ESTATUS = 'A' ORDER BY b.CVE_BLOQ", "@k", CStr(book))
            End If
            If dt.Rows.Count = 0 Then Return Nothing
            Dim r As DataRow = dt.Rows(0)
            ' Status uses the first character of ESTATUS & "A": a stored "D" gives "DA", whose
            ' first code is 68 (Definition), and an empty status gives "A", which is 65 (Active).
            Return New CLS_BookInfo With {.Id = ToInt(r("CVE_BLOQ")), .Name = r("DES_BLOQ").ToString(), .Description = r("DESCRIPCION").ToString(),
                .TemplateId = ToInt(r("CVE_DOC")), .Status = CType(AscW(r("ESTATUS").ToString() & "A"), CLS_BookInfo.eStatus),
                .InitialFolio = ToInt(r("FOL_INIT")), .ActualFolio = ToInt(r("FOL_ACT")), .IsInternalBook = ToInt(r("INTERNO")) <> 0,
                .IsForModule = ToInt(r("ES_MODULO")) <> 0, .ModuleName = r("MODULO").ToString(), .LastUser = r("ULT_USUARIO").ToString(),
                .HeaderTableName = r("TAB_ENC").ToString(), .DetailTableName = r("TAB_DET").ToString()}
        End Function

        ''' <summary>Takes the next document number of the book and advances its folio.</summary>
        Friend Function NextFolio(ByVal bookId As Integer, ByVal headerTable As String) As Integer
            ' Takes the larger of the stored FOL_ACT and one past the highest NUM_DOC already in
            ' the header table, never below 1, then stores the next value. With FOL_ACT 5 and
            ' documents up to 9 it returns 10 and leaves FOL_ACT at 11. Rows added without going
            ' through the folio are therefore skipped over.
            Dim folio As Integer = ToInt(Scalar(ConnectionString, "SELECT FOL_ACT FROM dbCONF_BLOQ WHERE CVE_BLOQ = @c", "@c", bookId))
            Dim used As Integer = ToInt(Scalar(ConnectionString, "SELECT MAX(NUM_DOC) FROM [" & headerTable & "]"))
            folio = Math.Max(Math.Max(folio, used + 1), 1)
            Exec(ConnectionString, "UPDATE dbCONF_BLOQ SET FOL_ACT = @f WHERE CVE_BLOQ = @c", "@f", folio + 1, "@c", bookId)
            Return folio
        End Function
    End Class

    ''' <summary>dbMAESTRA: the physical tables of each book.</summary>
    Public Class CLS_MAESTRA
        Inherits CLS_BaseDataObject

        Public Function GetHeaderTableName(ByVal bookName As String) As String
            ' "" when no active book has that name. The active-only, lowest-key choice matches
            ' GetBookId.
            Return CStr(If(Scalar(ConnectionString, "SELECT TOP 1 m.TAB_ENC FROM dbMAESTRA m INNER JOIN dbCONF_BLOQ b ON m.CVE_BLOQ = b.CVE_BLOQ WHERE b.DES_BLOQ = @n AND b.ESTATUS = 'A' ORDER BY b.CVE_BLOQ", "@n", bookName), ""))
        End Function
        Public Function GetHeaderTableName(ByVal bookId As Integer) As String
            ' Looks up by key with no status filter, unlike the name overload.
            Return CStr(If(Scalar(ConnectionString, "SELECT TAB_ENC FROM dbMAESTRA WHERE CVE_BLOQ = @i", "@i", bookId), ""))
        End Function
        Public Function GetDetailTableName(ByVal bookName As String) As String
            Return CStr(If(Scalar(ConnectionString, "SELECT TOP 1 m.TAB_DET FROM dbMAESTRA m INNER JOIN dbCONF_BLOQ b ON m.CVE_BLOQ = b.CVE_BLOQ WHERE b.DES_BLOQ = @n AND b.ESTATUS = 'A' ORDER BY b.CVE_BLOQ", "@n", bookName), ""))
        End Function
        Public Function GetBookIdbyTableName(ByVal tableName As String) As Integer
            ' Matches either the header or the detail table name, so a detail table name also
            ' leads back to its book.
            Return ToInt(Scalar(ConnectionString, "SELECT TOP 1 CVE_BLOQ FROM dbMAESTRA WHERE TAB_ENC = @t OR TAB_DET = @t", "@t", tableName))
        End Function
    End Class

    ''' <summary>Book documents read and written by field name.</summary>
    Public Module Functions
        ''' <summary>
        ''' The book is looked up as given first. A numeric string that matches no active book name
        ''' is tried again as a key, so "12" finds book 12 when no book is named "12". When neither
        ''' lookup succeeds it throws instead of returning Nothing.
        ''' </summary>
        Private Function Book(ByVal bookNameOrId As Object, ByVal cs As String) As CLS_BookInfo
            Dim b As CLS_BookInfo = New CLS_Conf_Bloq With {.ConnectionString = cs}.GetBook(bookNameOrId)
            If b Is Nothing AndAlso TypeOf bookNameOrId Is String AndAlso IsNumeric(bookNameOrId) Then b = New CLS_Conf_Bloq With {.ConnectionString = cs}.GetBook(CInt(bookNameOrId))
            If b Is Nothing Then Throw New Exception(String.Format("El book {0} no existe.", bookNameOrId))
            Return b
        End Function

        Public Function GetHeaderTableName(ByVal bookName As String, Optional ByVal connectionString As String = "") As String
            ' Name lookup only, so it returns "" for an unknown or inactive book instead of
            ' throwing.
            Return New CLS_MAESTRA With {.ConnectionString = connectionString}.GetHeaderTableName(bookName)
        End Function
        Public Function GetDetailTableName(ByVal bookName As String, Optional ByVal connectionString As String = "") As String
            Return New CLS_MAESTRA With {.ConnectionString = connectionString}.GetDetailTableName(bookName)
        End Function

        ''' <summary>
        ''' Keys ignore case. NUM_DOC is dropped because the insert takes it from the folio and the
        ''' update uses it in its WHERE. A field the table lacks throws before anything is written.
        ''' A repeated field name keeps its last value, and a Nothing list gives an empty
        ''' dictionary.
        ''' </summary>
        Private Function ToDict(ByVal fields As List(Of CLS_FieldValues), ByVal cols As DataColumnCollection) As Dictionary(Of String, Object)
            Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            If fields Is Nothing Then Return d
            For Each f In fields
                If String.Equals(f.FieldName, "NUM_DOC", StringComparison.OrdinalIgnoreCase) Then Continue For
                If cols IsNot Nothing AndAlso Not cols.Contains(f.FieldName) Then Throw New Exception(String.Format("El campo {0} no existe en {1}.", f.FieldName, cols(0).Table.TableName))
                d(f.FieldName) = f.DbValue()
            Next
            Return d
        End Function

        ''' <summary>Sets the control columns that the table has and the caller left unset (pairs of name and value).</summary>
        Private Sub Stamp(ByVal d As IDictionary(Of String, Object), ByVal cols As DataColumnCollection, ByVal ParamArray pairs() As Object)
            ' Walks the pairs two at a time, so eight arguments give i = 0, 2, 4 and 6, and an
            ' unpaired last element is ignored. A value the caller supplied is never overwritten.
            For i As Integer = 0 To pairs.Length - 2 Step 2
                If cols IsNot Nothing AndAlso cols.Contains(CStr(pairs(i))) AndAlso Not d.ContainsKey(CStr(pairs(i))) Then d(CStr(pairs(i))) = pairs(i + 1)
            Next
        End Sub
        Private Function User() As String
            ' The logged-in user's login, or "" when there is no current user.
            Return If(LORVAVEX.PROCNASA.[GLOBAL].gUsuario?.Login, "")
        End Function

        ''' <summary>
        ''' Numbering continues after the highest NUM_REN already stored for numDoc: with rows 1 to
        ''' 3 in place, two new rows get 4 and 5.
        ''' </summary>
        Private Sub InsertDetails(ByVal b As CLS_BookInfo, ByVal numDoc As Integer, ByVal details As List(Of List(Of CLS_FieldValues)), ByVal cs As String)
            If details Is Nothing OrElse details.Count = 0 Then Return
            Dim cols = Columns(cs, b.DetailTableName)
            Dim ren As Integer = ToInt(Scalar(cs, "SELECT MAX(NUM_REN) FROM [" & b.DetailTableName & "] WHERE NUM_DOC = @d", "@d", numDoc))
            ' The header's CVE_ENC is copied into each detail row only when both tables have that
            ' column. It is read from the stored header, so the header must already be written.
            Dim cveEnc = If(cols.Contains("CVE_ENC") AndAlso Columns(cs, b.HeaderTableName).Contains("CVE_ENC"), Scalar(cs, "SELECT CVE_ENC FROM [" & b.HeaderTableName & "] WHERE NUM_DOC = @d", "@d", numDoc), Nothing)
            For Each row In details
                Dim d = ToDict(row, cols)
                ren += 1
                ' NUM_DOC and NUM_REN are set after the caller's fields, so a NUM_REN in the row
                ' data is replaced by the computed one.
                d("NUM_DOC") = numDoc : d("NUM_REN") = ren
                Stamp(d, cols, "CVE_BLOQ", b.Id, "CVE_ENC", cveEnc, "FHA_ALTA", Now, "USUARIO", User())
                Db.Insert(cs, b.DetailTableName, d, Nothing)
            Next
        End Sub

        ''' <summary>Inserts a document (header fields and detail rows); returns its NUM_DOC.</summary>
        Public Function InsertinBook(ByVal book As Object, ByVal headerFields As List(Of CLS_FieldValues), Optional ByVal detailRows As List(Of List(Of CLS_FieldValues)) = Nothing, Optional ByVal connectionString As String = "") As Integer
            ' The fields are checked against the table before the folio is taken, so a bad field
            ' name throws without using up a document number.
            Dim b = Functions.Book(book, connectionString)
            Dim cols = Columns(connectionString, b.HeaderTableName)
            Dim d = ToDict(headerFields, cols)
            Dim numDoc As Integer = New CLS_Conf_Bloq With {.ConnectionString = connectionString}.NextFolio(b.Id, b.HeaderTableName)
            d("NUM_DOC") = numDoc
            Stamp(d, cols, "CVE_BLOQ", b.Id, "FHA_ALTA", Now, "USUARIO", User())
            ' The header is inserted before the details, because InsertDetails reads its CVE_ENC
            ' back from the header table.
            Db.Insert(connectionString, b.HeaderTableName, d, Nothing)
            InsertDetails(b, numDoc, detailRows, connectionString)
            Return numDoc
        End Function

        ''' <summary>Updates the header of document numDoc; detail rows given replace its detail.
        ''' Returns the number of header rows changed.</summary>
        Public Function UpdateinBook(ByVal book As Object, ByVal headerFields As List(Of CLS_FieldValues), Optional ByVal detailRows As List(Of List(Of CLS_FieldValues)) = Nothing, Optional ByVal numDoc As Integer = 0, Optional ByVal connectionString As String = "") As Integer
            ' numDoc defaults to 0, so a call without it targets the rows whose NUM_DOC is 0. No
            ' folio is taken on update.
            Dim b = Functions.Book(book, connectionString)
            Dim cols = Columns(connectionString, b.HeaderTableName)
            Dim d = ToDict(headerFields, cols)
            Stamp(d, cols, "FHA_CAMBIO", Now, "ULTIMOUSR", User())
            Dim n As Integer = Db.Update(connectionString, b.HeaderTableName, d, "NUM_DOC", numDoc)
            ' Nothing leaves the detail untouched. Any list, even an empty one, first deletes all
            ' of the document's detail rows, so an empty list clears the detail and InsertDetails
            ' then adds nothing.
            If detailRows IsNot Nothing Then
                Exec(connectionString, "DELETE FROM [" & b.DetailTableName & "] WHERE NUM_DOC = @d", "@d", numDoc)
                InsertDetails(b, numDoc, detailRows, connectionString)
            End If
            Return n
        End Function
    End Module

    ''' <summary>One row of dbDOC_GRL01 (a template field) under its original column names.</summary>
    Public Class CLS_DOC_GRL01
        Public Property Id As Integer
        Public Property Cve_Doc As Integer
        Public Property Plantilla As Integer
        Public Property Nombre As String
        Public Property Dato_Gen As String
        Public Property Documentacion As String
        Public Property Longitud As Integer
        ''' <summary>
        ''' Defaults to the header section, matching CLS_Template_Fields.
        ''' </summary>
        Public Property Tipo_Sec As Char = "E"c
        Public Property Coord_X As Short
        Public Property Coord_Y As Short
        Public Property Width As Short
        Public Property Idx_Tab As Short
        Public Property O_Dato As Char
        Public Property CmpBase As Char
        Public Property C_Dato As Integer

        ''' <summary>Fields of template Cve_Doc, with the same Nombre when one is given.</summary>
        Public Shared Function SimpleHelp_FindBy(ByVal filter As CLS_DOC_GRL01) As CLS_DOC_GRL01()
            ' The filter object keeps SectionType's default "E", so FindBy also restricts by
            ' section and only header fields come back. A Nothing or empty Nombre adds no name
            ' filter.
            Dim f As New CLS_Template_Fields With {.TemplateId = filter.Cve_Doc, .FieldName = filter.Nombre}
            ' CChar keeps only the first character, so an empty section becomes "E". O_Dato,
            ' CmpBase and C_Dato are not filled from the field.
            Return CLS_Template_Fields.FindBy(f).Select(Function(x) New CLS_DOC_GRL01 With {.Id = x.Id, .Cve_Doc = x.TemplateId, .Plantilla = x.TemplateId,
                .Nombre = x.FieldName, .Dato_Gen = x.Description, .Documentacion = x.Documentation, .Longitud = x.Length, .Tipo_Sec = CChar(x.SectionType & "E"),
                .Coord_X = CShort(x.Coord_X), .Coord_Y = CShort(x.Coord_Y), .Width = CShort(x.Width), .Idx_Tab = CShort(x.TabIndex)}).ToArray()
        End Function

        ''' <summary>Adds this field to template Plantilla (a TEXTO field of Longitud); returns its id.</summary>
        Public Function Insert() As Integer
            ' Plantilla wins when positive, otherwise Cve_Doc is the template. Only the character
            ' "1" in CmpBase makes BaseField 1, and every field added this way is TEXTO.
            Dim f As New CLS_Template_Fields With {.TemplateId = If(Plantilla > 0, Plantilla, Cve_Doc), .FieldName = Nombre, .Description = Dato_Gen,
                .Documentation = Documentacion, .Length = Longitud, .SectionType = Tipo_Sec.ToString(), .Coord_X = Coord_X, .Coord_Y = Coord_Y,
                .Width = Width, .TabIndex = Idx_Tab, .FieldType = "TEXTO", .BaseField = If(CmpBase = "1"c, 1, 0)}
            ' The id Save returns is also kept in Id.
            Id = f.Save()
            Return Id
        End Function
    End Class
End Namespace

Namespace eBook.BusinessLayer
    Public Class CLS_Template
        Public Property Id As Integer
        Public Property Description As String = ""
        Public Property Version As String = ""
        Public Property Fields As New CLS_Template_Field_Collection
        Public Sub New()
        End Sub
        ''' <summary>The last stored template of that description (the book name the default books give it).</summary>
        Public Sub New(ByVal description As String)
            ' Picks the highest Id among templates with that description, then loads it through
            ' the Integer constructor.
            Me.New(ToInt(Scalar("", "SELECT MAX(Id) FROM dbPLANTILLA WHERE Description = @d", "@d", description)))
        End Sub
        ''' <summary>The stored template and its fields (Id 0 when it does not exist).</summary>
        Public Sub New(ByVal templateId As Integer)
            Dim dt = Table("", "SELECT * FROM dbPLANTILLA WHERE Id = @i", "@i", templateId)
            ' No row leaves Id at 0 and Fields as the empty collection it was created with.
            If dt.Rows.Count = 0 Then Return
            Id = templateId : Description = dt.Rows(0)("Description").ToString() : Version = dt.Rows(0)("Version").ToString()
            ' ChrW(0) as the section switches off FindBy's section filter, so header and detail
            ' fields are both loaded.
            Fields = CLS_Template_Fields.FindBy(New CLS_Template_Fields With {.TemplateId = templateId, .SectionType = ChrW(0)})
        End Sub
    End Class


    ''' <summary>A field of a template (dbDOC_GRL01).</summary>
    Public Class CLS_Template_Fields
        ''' <summary>Section letters: E header, D detail.</summary>
        Public NotInheritable Class eSection_Type
            Public Const Encabezado As String = "E"
            Public Const Detalle As String = "D"
        End Class

        Public Property Id As Integer
        Public Property TemplateId As Integer
        Public Property FieldName As String = ""
        Public Property Description As String = ""
        Public Property Documentation As String = ""
        ''' <summary>TEXTO, CLAVE, NUMERO, FECHA, SINO or ARCHIVO.</summary>
        Public Property FieldType As String = "TEXTO"
        Public Property Length As Integer = 50
        ''' <summary>
        ''' The default "E" also acts as a section filter when the object is passed to FindBy; set
        ''' ChrW(0) or a space to match every section.
        ''' </summary>
        Public Property SectionType As Char = "E"c
        Public Property Coord_X As Integer
        Public Property Coord_Y As Integer
        Public Property Width As Integer
        Public Property TabIndex As Integer
        Public Property Hide As Boolean
        Public Property isMandatory As Boolean
        Public Property Read_Only As Boolean
        Public Property Letter As String = ""
        Public Property HelpId As Integer
        Public Property DefaultValue As String = ""
        Public Property BaseField As Integer
        Public Property BindingField As String = ""
        Public Property BindingTable As Integer
        Public Property HourType As Boolean
        Public Property Unique As Boolean
        Public Property isKeyField As Boolean
        Public Property ActualizaChecka As Boolean

        Friend Const TableName As String = "dbDOC_GRL01"

        ''' <summary>Fields equal to the filter's template, name and section (those given).</summary>
        Public Shared Function FindBy(ByVal filter As CLS_Template_Fields) As CLS_Template_Field_Collection
            ' Builds alternating column names and values for Find. Only the criteria that are set
            ' are added: a positive TemplateId, a non-empty FieldName, and a section other than
            ' NUL or space.
            Dim w As New List(Of Object)
            If filter.TemplateId > 0 Then w.AddRange({"TemplateId", filter.TemplateId})
            If Not String.IsNullOrEmpty(filter.FieldName) Then w.AddRange({"FieldName", filter.FieldName})
            If filter.SectionType <> ChrW(0) AndAlso filter.SectionType <> " "c Then w.AddRange({"SectionType", filter.SectionType.ToString()})
            Dim c As New CLS_Template_Field_Collection
            c.AddRange(Find(Of CLS_Template_Fields)("", TableName, w.ToArray()))
            Return c
        End Function

        Public Function Save() As Integer
            Return Db.Save("", TableName, Me)
        End Function

        ''' <summary>A field that describes a data column (type by the column's data type).</summary>
        Public Shared Function GetFieldConfiguration(ByVal column As DataColumn, ByVal section As Mod_Enums.eSectionType, ByVal templateId As Integer) As CLS_Template_Fields
            ' Date maps to FECHA and Boolean to SINO. Decimal, Double, Single, Integer, Long and
            ' Short map to NUMERO, and any other type, Byte and String included, to TEXTO.
            Dim t As Type = column.DataType
            Dim kind As String = If(t Is GetType(Date), "FECHA", If(t Is GetType(Boolean), "SINO",
                If(t Is GetType(Decimal) OrElse t Is GetType(Double) OrElse t Is GetType(Single) OrElse t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Short), "NUMERO", "TEXTO")))
            ' DataColumn.MaxLength is -1 for non-string columns, so those get 255. Only Detalle
            ' gives "D"; every other section value gives "E".
            Return New CLS_Template_Fields With {.TemplateId = templateId, .FieldName = column.ColumnName, .Description = column.ColumnName,
                .FieldType = kind, .Length = If(column.MaxLength > 0, column.MaxLength, 255), .SectionType = If(section = Mod_Enums.eSectionType.Detalle, "D", "E")}
        End Function

        ''' <summary>The SQL Server type of the column this field makes.</summary>
        Friend Function SqlType() As String
            ' The type name is trimmed and compared in upper case, and a Nothing FieldType is
            ' treated as "". CLAVE and unknown names fall through to text.
            Select Case (If(FieldType, "")).Trim().ToUpperInvariant()
                Case "NUMERO", "NUMERICO" : Return "FLOAT"
                Case "FECHA" : Return "DATETIME"
                Case "SINO" : Return "NVARCHAR(1)"
                Case "ARCHIVO" : Return "VARBINARY(MAX)"
                ' Text length decides the width: 50 gives NVARCHAR(50), while 0, a negative value
                ' or anything over 4000 gives NVARCHAR(MAX).
                Case Else : Return If(Length <= 0 OrElse Length > 4000, "NVARCHAR(MAX)", "NVARCHAR(" & Length & ")")
            End Select
        End Function
    End Class

    ''' <summary>A book, its template and the module that declares it.</summary>
    Public Class CLS_BookStructure
        Public Property AssemblyName As String
        Public Property Book As CLS_BookInfo
        Public Property Documentation As String
        Public Property Template As CLS_Template
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Only stores the four values; the installers pass these objects to
        ''' CLS_Book.VerifyBookStruct.
        ''' </summary>
        Public Sub New(ByVal assemblyName As String, ByVal book As CLS_BookInfo, ByVal documentation As String, ByVal template As CLS_Template)
            Me.AssemblyName = assemblyName : Me.Book = book : Me.Documentation = documentation : Me.Template = template
        End Sub
    End Class


    ''' <summary>The header (and detail) rows of a book that fit a filter, written back by Update.
    ''' New header rows without NUM_DOC take the book's next folio.</summary>
    Public Class CLS_BookDataset
        Public Property HeaderTable As DataTable
        Public Property DetailTable As DataTable
        Private ReadOnly m_Book As CLS_BookInfo
        Private ReadOnly m_Cs As String

        ''' <summary>
        ''' An unknown book leaves both tables Nothing, and Update then returns 0. The detail is
        ''' loaded only when a detail filter is given.
        ''' </summary>
        Public Sub New(ByVal book As Object, Optional ByVal headerFilter As String = "", Optional ByVal detailFilter As String = "", Optional ByVal connectionString As String = "")
            m_Cs = connectionString
            m_Book = New eBOOK.DataLayer.CLS_Conf_Bloq With {.ConnectionString = connectionString}.GetBook(book)
            If m_Book Is Nothing Then Return
            HeaderTable = Load(m_Book.HeaderTableName, headerFilter)
            If Not String.IsNullOrEmpty(detailFilter) Then DetailTable = Load(m_Book.DetailTableName, detailFilter)
        End Sub

        Private Function Load(ByVal table As String, ByVal filter As String) As DataTable
            ' The filter is the caller's own SQL condition, as in every book query of the program.
            Dim dt = Db.Table(m_Cs, "SELECT * FROM [" & table & "]" & If(String.IsNullOrEmpty(filter), "", " WHERE " & filter))
            ' Write later uses this name as the target of its INSERT, UPDATE and DELETE
            ' statements.
            dt.TableName = table
            ' Columns a caller adds in memory (frmChequesEmision03's CveFlujo) are not the table's and are not written.
            For Each c As DataColumn In dt.Columns : c.ExtendedProperties("Db") = True : Next
            Return dt
        End Function

        ''' <summary>Writes the added, changed and deleted rows, found by their original key (the header row's own CVE_ENC, as NUM_DOC
        ''' may repeat; NUM_DOC and NUM_REN in the detail); a changed NUM_DOC is written too (the program cancels a row by negating it).</summary>
        Private Sub Write(ByVal dt As DataTable)
            If dt Is Nothing Then Return
            ' A table with NUM_REN is a detail table keyed by NUM_DOC and NUM_REN, even though it
            ' also has CVE_ENC. A header uses CVE_ENC when it has one, otherwise NUM_DOC.
            Dim keys = If(dt.Columns.Contains("NUM_REN"), {"NUM_DOC", "NUM_REN"}, If(dt.Columns.Contains("CVE_ENC"), {"CVE_ENC"}, {"NUM_DOC"}))
            ' Goes over a snapshot list of the rows while their values and states are changed.
            For Each r As DataRow In dt.Rows.Cast(Of DataRow).ToList()
                Select Case r.RowState
                    Case DataRowState.Added
                        Dim v As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                        For Each c As DataColumn In dt.Columns
                            ' DBNull values and columns without the "Db" mark are left out of the
                            ' INSERT.
                            If r(c) IsNot DBNull.Value AndAlso c.ExtendedProperties.ContainsKey("Db") Then v(c.ColumnName) = r(c)
                        Next
                        For Each kv In {New KeyValuePair(Of String, Object)("CVE_BLOQ", m_Book.Id), New KeyValuePair(Of String, Object)("FHA_ALTA", Now), New KeyValuePair(Of String, Object)("USUARIO", If(LORVAVEX.PROCNASA.[GLOBAL].gUsuario?.Login, ""))}
                            ' Missing control values are written both to the INSERT and into the
                            ' row, so the in-memory row matches what was stored.
                            If dt.Columns.Contains(kv.Key) AndAlso Not v.ContainsKey(kv.Key) Then v(kv.Key) = kv.Value : r(kv.Key) = kv.Value
                        Next
                        ' For a CVE_ENC-keyed table the new identity is requested and stored in
                        ' the row, so a later change can find the row by it.
                        Dim id = Db.Insert(m_Cs, dt.TableName, v, If(keys(0) = "CVE_ENC", "CVE_ENC", Nothing))
                        If keys(0) = "CVE_ENC" Then r("CVE_ENC") = id
                    Case DataRowState.Modified, DataRowState.Deleted
                        ' A deleted row only has its original values, while a modified row is
                        ' written with its current ones.
                        Dim version = If(r.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)
                        Dim args As New List(Of Object)
                        ' With the detail keys this reads "[NUM_DOC] = @k0 AND [NUM_REN] = @k1".
                        ' The parameters take the original values, so a row whose NUM_DOC was
                        ' changed is still found under its old number.
                        Dim where = String.Join(" AND ", keys.Select(Function(k, i) String.Format("[{0}] = @k{1}", k, i)))
                        For i As Integer = 0 To keys.Length - 1
                            args.Add("@k" & i) : args.Add(r(keys(i), DataRowVersion.Original))
                        Next
                        If r.RowState = DataRowState.Deleted Then
                            Exec(m_Cs, "DELETE FROM [" & dt.TableName & "] WHERE " & where, args.ToArray())
                        Else
                            ' Set before the SET list is built, so the change stamp is written
                            ' with the row.
                            If dt.Columns.Contains("FHA_CAMBIO") Then r("FHA_CAMBIO") = Now
                            If dt.Columns.Contains("ULTIMOUSR") Then r("ULTIMOUSR") = If(LORVAVEX.PROCNASA.[GLOBAL].gUsuario?.Login, "")
                            Dim sets As New List(Of String)
                            For Each c As DataColumn In dt.Columns
                                ' CVE_ENC is never written back, since it is only used to find the
                                ' row. The key columns are part of the SET, which is how a new
                                ' NUM_DOC reaches the table. Parameter names use the column
                                ' ordinal, so they never clash with the @k names.
                                If c.ColumnName.Equals("CVE_ENC", StringComparison.OrdinalIgnoreCase) OrElse Not c.ExtendedProperties.ContainsKey("Db") Then Continue For
                                sets.Add(String.Format("[{0}] = @v{1}", c.ColumnName, c.Ordinal)) : args.Add("@v" & c.Ordinal) : args.Add(r(c, version))
                            Next
                            Exec(m_Cs, "UPDATE [" & dt.TableName & "] SET " & String.Join(", ", sets) & " WHERE " & where, args.ToArray())
                        End If
                End Select
            Next
            ' The rows become Unchanged and deleted ones leave the table, so a second Update
            ' writes nothing again.
            dt.AcceptChanges()
        End Sub

        Public Function Update() As Integer
            If HeaderTable Is Nothing Then Return 0
            For Each r As DataRow In HeaderTable.Rows
                ' New header rows without a document number take the next folio before anything is
                ' written.
                If r.RowState = DataRowState.Added AndAlso ToInt(r("NUM_DOC")) = 0 Then
                    r("NUM_DOC") = New eBOOK.DataLayer.CLS_Conf_Bloq With {.ConnectionString = m_Cs}.NextFolio(m_Book.Id, m_Book.HeaderTableName)
                End If
            Next

            ' New detail rows of a one-header document (CLS_Book_Document) take its NUM_DOC and the next NUM_REN.
            If DetailTable IsNot Nothing AndAlso HeaderTable.Rows.Count = 1 Then
                ' Each new row takes the header's NUM_DOC, and one past the highest NUM_REN for
                ' that document in memory. Each value is set before the next row is computed, so
                ' with rows 1 and 2 present, two new rows get 3 and 4.
                For Each d As DataRow In DetailTable.Select("", "", DataViewRowState.Added)
                    If ToInt(d("NUM_DOC")) = 0 Then d("NUM_DOC") = HeaderTable.Rows(0)("NUM_DOC")
                    If ToInt(d("NUM_REN")) = 0 Then d("NUM_REN") = ToInt(DetailTable.Compute("MAX(NUM_REN)", "NUM_DOC = " & ToInt(d("NUM_DOC")))) + 1
                Next
            End If
            ' Counted before Write, because Write's AcceptChanges leaves no changes to count. The
            ' header table is written before the detail.
            Dim n As Integer = If(HeaderTable.GetChanges()?.Rows.Count, 0)
            Write(HeaderTable) : Write(DetailTable)
            Return n
        End Function
    End Class

    ''' <summary>One document of a book: its header row (dtEnc) and detail rows (dtDet).</summary>
    Public Class CLS_Book_Document
        Public Property dtEnc As DataTable
        Public Property dtDet As DataTable
        Private ReadOnly m_Book As Object
        Private ReadOnly m_Cs As String
        Private m_Data As CLS_BookDataset

        ''' <summary>A new document (empty header and detail tables, as GENERA_OC and OC_ALMACEN fill them) until SetNumDocto.</summary>
        Public Sub New(ByVal book As CLS_BookInfo, Optional ByVal connectionString As String = "")
            ' "1 > 2" matches no rows, so both tables come back with their columns but empty. The
            ' detail is loaded because the filter is not empty.
            m_Book = book.Id : m_Cs = connectionString : Carga("1 > 2")
        End Sub
        Public Sub New(ByVal bookName As String, Optional ByVal connectionString As String = "")
            m_Book = bookName : m_Cs = connectionString : Carga("1 > 2")
        End Sub

        Public Sub SetNumDocto(ByVal numDoc As Integer)
            ' Builds a new dataset for that document, so unsaved edits in the previous dtEnc and
            ' dtDet are dropped.
            Carga("NUM_DOC = " & numDoc)
        End Sub
        Private Sub Carga(ByVal filtro As String)
            ' The same filter serves both tables, since the header and the detail each have
            ' NUM_DOC.
            m_Data = New CLS_BookDataset(m_Book, filtro, filtro, m_Cs)
            dtEnc = m_Data.HeaderTable : dtDet = m_Data.DetailTable
        End Sub

        Public Function Save() As Integer
            If m_Data Is Nothing Then Return 0
            Return m_Data.Update()
        End Function
        Public Function Update() As Integer
            ' Same as Save; it writes the added, changed and deleted rows through the dataset.
            Return Save()
        End Function
    End Class

    ''' <summary>Base of the module installers: declares the module's books and creates them.</summary>
    Public MustInherit Class CLS_AssemblyStructure
        ''' <summary>The installer's progress: one row whose Message a progress window shows.</summary>
        Public Property ProgressTable As DataTable = New LORVAVEX.PROCNASA.Data.GeneralTables.ProgressTableDataTable
        Public MustOverride Function GetAssemblyName() As String
        Public MustOverride Function GetAssemblyDescription() As String
        Public MustOverride Function GetAssemblyIcon() As System.Drawing.Image
        Public MustOverride Function GetAssemblyUrl() As String
        Public MustOverride Function GetDefaultBookStruct() As List(Of CLS_BookStructure)

        ''' <summary>Creates or updates every book the module declares; returns how many.</summary>
        Public Overridable Function ExecuteAssemblyBookStructure() As Integer
            ' One CLS_Book runs every step below against the data object's own connection string.
            Dim book As New CLS_Book
            ' The system agenda and product books are checked first on every run and are not
            ' counted in the result.
            book.VerifyBookStruct(New InternalBooks.CLS_AgendaSistema().GetBookStructure("LORVAVEX.MINETRA.CoreFoundation"))
            book.VerifyBookStruct(New eBOOK.BusinessLayer.DefaultBooks.CLS_ProductBAL().GetBookStructure("LORVAVEX.MINETRA.CoreFoundation"))
            Dim n As Integer = 0
            For Each s In GetDefaultBookStruct()
                ' Entries that are Nothing are skipped and not counted.
                If s Is Nothing Then Continue For
                ' A book without a module name takes the structure's AssemblyName, or the
                ' installer's own name when that is Nothing.
                If String.IsNullOrEmpty(s.Book.ModuleName) Then s.Book.ModuleName = If(s.AssemblyName, GetAssemblyName())
                book.VerifyBookStruct(s, False)
                ' Counts each non-Nothing structure passed to VerifyBookStruct.
                n += 1
            Next
            ' The installed module is a satellite of the project (dbSatellites), which the options that need it ask for.
            If ToInt(Scalar("", "SELECT COUNT(*) FROM dbSatellites WHERE ProgramCode = @p", "@p", GetAssemblyName())) = 0 Then
                ' Registered only the first time per ProgramCode, with the version of the assembly
                ' that defines the concrete installer. Later runs do not change the stored
                ' version.
                Exec("", "INSERT INTO dbSatellites (IsActive, ProgramCode, Version) VALUES (1, @p, @v)", "@p", GetAssemblyName(), "@v", Me.GetType().Assembly.GetName().Version.ToString())
            End If
            Return n
        End Function
    End Class
End Namespace

' C# callers name these two under the casing eBOOK (VB emits each declaration's own casing).
Namespace eBOOK.BusinessLayer
    Public Class CLS_Template_Field_Collection
        Inherits List(Of CLS_Template_Fields)
        ''' <summary>The field of that name in that section (E or D), or Nothing.</summary>
        Public Function GetField(ByVal fieldName As String, ByVal section As Char) As CLS_Template_Fields
            ' The name ignores case but the section must match exactly, so "e" does not find an
            ' "E" field. Returns Nothing when no field matches.
            Return Find(Function(f) String.Equals(f.FieldName, fieldName, StringComparison.OrdinalIgnoreCase) AndAlso f.SectionType = section.ToString())
        End Function
        ''' <summary>
        ''' Ignores the section. Overloads keeps the List's own Contains(item) available next to
        ''' this name-based one.
        ''' </summary>
        Public Overloads Function Contains(ByVal fieldName As String) As Boolean
            Return Exists(Function(f) String.Equals(f.FieldName, fieldName, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class CLS_Book
        Inherits CLS_BaseDataObject

        Private Function Bloq() As eBOOK.DataLayer.CLS_Conf_Bloq
            ' A fresh data object on each call, sharing this instance's connection string.
            Return New eBOOK.DataLayer.CLS_Conf_Bloq With {.ConnectionString = ConnectionString}
        End Function

        Public Function GetBook(ByVal bookName As String) As CLS_BookInfo
            ' The String overload looks up active books by name, while the Integer overload below
            ' finds a book by key whatever its status.
            Return Bloq().GetBook(bookName)
        End Function
        Public Function GetBook(ByVal bookId As Integer) As CLS_BookInfo
            Return Bloq().GetBook(bookId)
        End Function
        Public Function GetBookId(ByVal bookName As String) As Integer
            Return Bloq().GetBookId(bookName)
        End Function
        Public Function GetId(ByVal bookName As String) As Integer
            ' Same lookup as GetBookId.
            Return Bloq().GetBookId(bookName)
        End Function
        Public Function GetBookName(ByVal bookId As Integer) As String
            Dim b = Bloq().GetBook(bookId)
            ' "" when no book has that key.
            Return If(b Is Nothing, "", b.Name)
        End Function
        Public Function ChkifBookExists(ByVal bookName As String) As Boolean
            ' True only for an active book of that name with a positive key.
            Return GetBookId(bookName) > 0
        End Function
        ''' <summary>The last document number handed out by the book (0 when none).</summary>
        Public Function GetLastAssignedDocumentNumber(ByVal bookName As String) As Integer
            Dim b = GetBook(bookName)
            If b Is Nothing Then Return 0
            ' Only active books are looked up by name. Math.Max turns a negative maximum into 0:
            ' with NUM_DOC values -3 and -1 the result is 0.
            Return Math.Max(ToInt(Scalar(ConnectionString, "SELECT MAX(NUM_DOC) FROM [" & b.HeaderTableName & "]")), 0)
        End Function

        ''' <summary>Registers or updates the book and creates or widens its tables from its template.</summary>
        Public Function Save(ByVal book As CLS_BookInfo) As Integer
            ' A positive Id finds the book by key; otherwise it is found by name among active
            ' books.
            Dim existing = If(book.Id > 0, Bloq().GetBook(book.Id), Bloq().GetBook(book.Name))
            Dim v As New Dictionary(Of String, Object) From {
                {"DES_BLOQ", book.Name}, {"DESCRIPCION", book.Description}, {"CVE_DOC", book.TemplateId}, {"ESTATUS", ChrW(book.Status).ToString()},
                {"INTERNO", If(book.IsInternalBook, 1, 0)}, {"ES_MODULO", If(book.IsForModule, 1, 0)}, {"MODULO", book.ModuleName}, {"ULT_USUARIO", book.LastUser}}
            If existing Is Nothing Then
                ' Folios are set only for a new book: FOL_INIT is at least 1 and FOL_ACT at least
                ' FOL_INIT. InitialFolio 100 with ActualFolio 1 gives FOL_ACT 100.
                v("FOL_INIT") = Math.Max(book.InitialFolio, 1) : v("FOL_ACT") = Math.Max(book.ActualFolio, Math.Max(book.InitialFolio, 1))
                ' The row is inserted first because the default table names need the new CVE_BLOQ.
                book.Id = Db.Insert(ConnectionString, "dbCONF_BLOQ", v, "CVE_BLOQ")
                If String.IsNullOrEmpty(book.HeaderTableName) Then book.HeaderTableName = "dbENC" & book.Id
                ' Book 7 with no names gets dbENC7 and dbDET7, while a header named dbPEDIDOS gets
                ' dbPEDIDOSDET.
                If String.IsNullOrEmpty(book.DetailTableName) Then book.DetailTableName = If(book.HeaderTableName = "dbENC" & book.Id, "dbDET" & book.Id, book.HeaderTableName & "DET")
                Db.Insert(ConnectionString, "dbMAESTRA", New Dictionary(Of String, Object) From {{"CVE_BLOQ", book.Id}, {"TAB_ENC", book.HeaderTableName}, {"TAB_DET", book.DetailTableName}}, Nothing)
            Else
                book.Id = existing.Id
                ' A TemplateId of 0 keeps the stored template instead of clearing it. The folio
                ' columns are not in the update, so an existing book's folios stay as they are.
                If book.TemplateId = 0 Then v("CVE_DOC") = existing.TemplateId : book.TemplateId = existing.TemplateId
                Db.Update(ConnectionString, "dbCONF_BLOQ", v, "CVE_BLOQ", book.Id)
                ' An existing book keeps its stored table names; names set on the caller's object
                ' are replaced and dbMAESTRA is not changed.
                book.HeaderTableName = existing.HeaderTableName : book.DetailTableName = existing.DetailTableName
            End If
            ' Runs on both paths, so fields added to the template later become new columns of
            ' tables that already exist.
            CreateTables(book)
            Return book.Id
        End Function

        Private Sub CreateTables(ByVal book As CLS_BookInfo)
            ' Without a template only the key and control columns are made. The header takes every
            ' field not marked "D"; the detail takes only "D" fields.
            Dim fields = If(book.TemplateId > 0, CLS_Template_Fields.FindBy(New CLS_Template_Fields With {.TemplateId = book.TemplateId, .SectionType = ChrW(0)}), New CLS_Template_Field_Collection)
            MakeTable(book.HeaderTableName, "NUM_DOC INT NOT NULL PRIMARY KEY", fields.Where(Function(f) f.SectionType <> "D"), HeaderControl)
            MakeTable(book.DetailTableName, "NUM_DOC INT NOT NULL, NUM_REN INT NOT NULL, PRIMARY KEY (NUM_DOC, NUM_REN)", fields.Where(Function(f) f.SectionType = "D"), DetailControl)
        End Sub

        ''' <summary>Control columns of every header and detail table (book, header key, who and when).</summary>
        Private Shared ReadOnly HeaderControl As String() = {"CVE_ENC INT IDENTITY(1,1) NOT NULL", "CVE_BLOQ INT NULL", "FHA_ALTA DATETIME NULL", "FHA_CAMBIO DATETIME NULL",
            "USUARIO NVARCHAR(50) NULL", "ULTIMOUSR NVARCHAR(50) NULL", "NUMDOCPADRE INT NULL", "BLQPADRE INT NULL", "ACTUALIZADO INT NULL", "CONT_ENC INT NULL"}
        ''' <summary>
        ''' CVE_ENC is a plain INT here, filled from the header's identity when detail rows are
        ''' inserted.
        ''' </summary>
        Private Shared ReadOnly DetailControl As String() = {"CVE_BLOQ INT NULL", "CVE_ENC INT NULL", "FHA_ALTA DATETIME NULL", "USUARIO NVARCHAR(50) NULL", "CONT_DET INT NULL"}

        Private Sub MakeTable(ByVal name As String, ByVal keys As String, ByVal fields As IEnumerable(Of CLS_Template_Fields), ByVal control As String())
            Dim cols = Columns(ConnectionString, name)
            ' Columns gives Nothing for a table that does not exist yet, which is the create
            ' branch.
            If cols Is Nothing Then
                ' Keeps only the column definitions before the PRIMARY KEY clause. The detail keys
                ' become "NUM_DOC INT NOT NULL, NUM_REN INT NOT NULL", and the header keys, which
                ' have no "PRIMARY KEY (", stay whole.
                Dim defs As New List(Of String) From {keys.Replace("PRIMARY KEY (", "|").Split("|"c)(0).TrimEnd(" "c, ",")}
                defs.AddRange(control)
                ' Duplicate field names, compared in upper case, keep their first definition. A
                ' field named like a control column is skipped so the column is not declared
                ' twice.
                For Each f In fields.GroupBy(Function(x) x.FieldName.ToUpperInvariant()).Select(Function(g) g.First()).Where(Function(x) Not control.Any(Function(c) c.StartsWith(x.FieldName & " ", StringComparison.OrdinalIgnoreCase)))
                    defs.Add("[" & f.FieldName & "] " & f.SqlType() & " NULL")
                Next
                ' The composite key clause is put back after all the columns, as "PRIMARY KEY
                ' (NUM_DOC, NUM_REN)".
                If keys.Contains("PRIMARY KEY (") Then defs.Add("PRIMARY KEY (" & keys.Split({"PRIMARY KEY ("}, StringSplitOptions.None)(1))
                Exec(ConnectionString, "CREATE TABLE [" & name & "] (" & String.Join(", ", defs) & ")")
            Else
                For Each c In control.Where(Function(x) Not cols.Contains(x.Split(" "c)(0)))
                    ' On an existing table CVE_ENC is added as a plain nullable INT, without
                    ' IDENTITY.
                    Exec(ConnectionString, "ALTER TABLE [" & name & "] ADD " & c.Replace("IDENTITY(1,1) NOT NULL", "NULL"))
                Next
                ' Read again so the field loop sees the control columns just added.
                cols = Columns(ConnectionString, name)
                For Each f In fields
                    If Not cols.Contains(f.FieldName) Then
                        Exec(ConnectionString, "ALTER TABLE [" & name & "] ADD [" & f.FieldName & "] " & f.SqlType() & " NULL")
                        ' Re-read after each addition so a name repeated in fields is not added
                        ' twice. Existing columns are never altered or dropped, even when a
                        ' field's type or length changed.
                        cols = Columns(ConnectionString, name)
                    End If
                Next
            End If
        End Sub

        ''' <summary>Makes the book of the structure exist: its template (kept by the book once
        ''' created), its fields (added or updated by name and section) and its tables.</summary>
        Public Function VerifyBookStruct(ByVal book As CLS_BookInfo, ByVal template As CLS_Template, Optional ByVal force As Boolean = False) As Integer
            ' The module name becomes the structure's assembly name and the description its
            ' documentation.
            Return VerifyBookStruct(New CLS_BookStructure(book.ModuleName, book, book.Description, template), force)
        End Function
        Public Function VerifyBookStruct(ByVal struct As CLS_BookStructure, Optional ByVal paginado As Boolean = False) As Integer
            Dim book = struct.Book
            ' An existing book is found only by name among active books.
            Dim existing = Bloq().GetBook(book.Name)
            Dim tpl = struct.Template
            If tpl IsNot Nothing Then
                ' A template with Id 0 takes the existing book's template, so running the
                ' installer again updates it instead of creating a second one.
                If tpl.Id = 0 AndAlso existing IsNot Nothing Then tpl.Id = existing.TemplateId
                Dim tv As New Dictionary(Of String, Object) From {{"Description", tpl.Description}, {"Version", tpl.Version}}
                ' It is updated only if that Id is still stored; otherwise a new template row is
                ' inserted and its Id adopted.
                If tpl.Id > 0 AndAlso ToInt(Scalar(ConnectionString, "SELECT COUNT(*) FROM dbPLANTILLA WHERE Id = @i", "@i", tpl.Id)) > 0 Then
                    Db.Update(ConnectionString, "dbPLANTILLA", tv, "Id", tpl.Id)
                Else
                    tpl.Id = Db.Insert(ConnectionString, "dbPLANTILLA", tv)
                End If
                Dim current = CLS_Template_Fields.FindBy(New CLS_Template_Fields With {.TemplateId = tpl.Id, .SectionType = ChrW(0)})
                ' A template whose Fields is Nothing is treated as having no fields.
                For Each f In If(tpl.Fields, New CLS_Template_Field_Collection)
                    f.TemplateId = tpl.Id
                    ' A blank section is stored as the header section.
                    If f.SectionType = ChrW(0) OrElse f.SectionType = " "c Then f.SectionType = "E"c
                    ' A field matched by name (ignoring case) and section takes the stored Id, so
                    ' Save updates it. A HelpId of 0 keeps the stored one.
                    Dim same = current.FirstOrDefault(Function(c) String.Equals(c.FieldName, f.FieldName, StringComparison.OrdinalIgnoreCase) AndAlso c.SectionType = f.SectionType)
                    If same IsNot Nothing Then
                        f.Id = same.Id
                        If f.HelpId = 0 Then f.HelpId = same.HelpId
                    End If
                    f.Save()
                Next
                ' The book is bound to the saved template; without a template its TemplateId is
                ' left as the caller set it.
                book.TemplateId = tpl.Id
            End If
            ' Registers or updates the book and then creates or widens its tables from the
            ' template just saved.
            Return Save(book)
        End Function
    End Class
End Namespace
