' LORVAVEX.MINETRA.CoreFoundation: helps (dbTAB_EST), reports (dbREPORTS) and the base of the
' book-backed catalogues (written from the callers).
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace eBook.DataLayer
    ''' <summary>Helps (look-up lists) of dbTAB_EST: a table and up to five columns shown.</summary>
    Public Class CLS_TAB_EST
        Inherits CLS_BaseDataObject
        ''' <summary>
        ''' Table name passed to the Db mapper calls below; Delete writes the same name literally in
        ''' its SQL text.
        ''' </summary>
        Friend Const TableName As String = "dbTAB_EST"

        ''' <summary>Helps with the filter's Code (or Id, or TableName) when given.</summary>
        Public Function FindBy(ByVal filter As CLS_TabEstInfo) As List(Of CLS_TabEstInfo)
            ' Only one filter field becomes the WHERE condition, tried in a fixed order: a
            ' positive Id first, then a non-empty Code, then TableName. For example, Id 3 with
            ' Code "X" searches by Id alone. With none set, every help is returned, ordered by the
            ' table's first column.
            If filter.Id > 0 Then Return Find(Of CLS_TabEstInfo)(ConnectionString, TableName, "Id", filter.Id)
            If Not String.IsNullOrEmpty(filter.Code) Then Return Find(Of CLS_TabEstInfo)(ConnectionString, TableName, "Code", filter.Code)
            If Not String.IsNullOrEmpty(filter.TableName) Then Return Find(Of CLS_TabEstInfo)(ConnectionString, TableName, "TableName", filter.TableName)
            Return Find(Of CLS_TabEstInfo)(ConnectionString, TableName)
        End Function
        Public Function Insert(ByVal info As CLS_TabEstInfo) As Integer
            ' Forcing Id to 0 makes Db.Save take its INSERT branch even for an object read from an
            ' existing row; Db.Save then writes the new Id back into info and returns it.
            info.Id = 0
            Return Db.Save(ConnectionString, TableName, info)
        End Function
        Public Function Save(ByVal info As CLS_TabEstInfo) As Integer
            ' This is an upsert keyed on Code. An unsaved object (Id 0) whose Code already exists
            ' takes that row's Id, so Db.Save updates the row instead of adding a second help with
            ' the same code. Objects with an Id, or without a Code, go straight to Db.Save: it
            ' updates when Id > 0 and inserts otherwise.
            If info.Id = 0 AndAlso Not String.IsNullOrEmpty(info.Code) Then
                Dim same = FindBy(New CLS_TabEstInfo With {.Code = info.Code})
                If same.Count > 0 Then info.Id = same(0).Id
            End If
            Return Db.Save(ConnectionString, TableName, info)
        End Function
        Public Sub Delete(ByVal id As Integer)
            Exec(ConnectionString, "DELETE FROM dbTAB_EST WHERE Id = @i", "@i", id)
        End Sub

        ''' <summary>Id of the help that shows field (and its description) of the book; made when missing.</summary>
        Public Function GetBindingId(ByVal bookName As String, ByVal fieldName As String, ByVal fieldDescription As String) As Integer
            Dim bookId As Integer = New eBOOK.DataLayer.CLS_Conf_Bloq With {.ConnectionString = ConnectionString}.GetBookId(bookName)
            ' The code is "<bookId>-<fieldName>", e.g. book 7 and field CLIENTE give "7-CLIENTE".
            ' Because Save matches on Code, repeated calls for the same book and field update and
            ' return the same row's Id instead of creating another help. The help reads the book's
            ' header table and shows that one field under its description.
            Return Save(New CLS_TabEstInfo With {.Code = bookId & "-" & fieldName, .Description = "Binding-" & bookName, .Status = CLS_TabEstInfo.eStatus.Activo,
                .TableName = New eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(bookName), .Field1 = fieldName, .Header1 = fieldDescription})
        End Function

        ''' <summary>Get-or-create of a help by code over a book's header table.</summary>
        Friend Shared Function HelpOn(ByVal code As String, ByVal description As String, ByVal bookName As String, ByVal ParamArray fieldsAndHeaders() As String) As Integer
            ' The CLS_MAESTRA here has no ConnectionString set, and the final Save runs on a new
            ' CLS_TAB_EST whose ConnectionString is empty, so it uses the system connection of the
            ' loaded settings.
            Dim t As New CLS_TabEstInfo With {.Code = code, .Description = description, .Status = CLS_TabEstInfo.eStatus.Activo,
                .TableName = New eBOOK.DataLayer.CLS_MAESTRA().GetHeaderTableName(bookName)}
            ' A book without a header table name (empty or Nothing) uses the book name itself as
            ' the table.
            If String.IsNullOrEmpty(t.TableName) Then t.TableName = bookName
            Dim p = GetType(CLS_TabEstInfo)
            ' fieldsAndHeaders alternates field and header, and at most its first ten items are
            ' read. With 7 items the loop runs i = 0, 2, 4, so three pairs are set and the odd
            ' seventh item is ignored. With 12 items it stops at i = 8 (five pairs). With 0 or 1
            ' items nothing is set.
            For i As Integer = 0 To Math.Min(fieldsAndHeaders.Length, 10) - 2 Step 2
                ' i \ 2 + 1 turns item index 0, 2, 4 into property suffix 1, 2, 3, i.e.
                ' Field1/Header1 and so on.
                p.GetProperty("Field" & (i \ 2 + 1)).SetValue(t, fieldsAndHeaders(i), Nothing)
                p.GetProperty("Header" & (i \ 2 + 1)).SetValue(t, fieldsAndHeaders(i + 1), Nothing)
            Next
            ' Save matches an existing help by code and overwrites it with these values, so the
            ' same code always yields the same Id.
            Return New CLS_TAB_EST().Save(t)
        End Function
    End Class

    ''' <summary>
    ''' Adds no members; it is the same help class under another name.
    ''' </summary>
    Public Class CLS_HELP
        Inherits CLS_TAB_EST
    End Class
End Namespace

Namespace eBook.BusinessLayer
    ''' <summary>CLS_HELP for the callers that import only eBook.BusinessLayer. Kept in a module so that
    ''' callers importing both layers find the DataLayer class first (no ambiguity).</summary>
    Public Module HelpTypes
        Public Class CLS_HELP
            Inherits eBook.DataLayer.CLS_TAB_EST
        End Class
    End Module

    ''' <summary>Reports (dbREPORTS) and their questions (dbREPORT_QUESTIONS).</summary>
    Public Class CLS_ReportBAL
        Inherits CLS_BaseDataObject

        Public Function GetId(ByVal reportName As String) As Integer
            ' Returns the lowest Id among reports of that name, or 0 when there is none, because
            ' ToInt turns Scalar's Nothing into 0.
            Return ToInt(Scalar(ConnectionString, "SELECT TOP 1 Id FROM dbREPORTS WHERE Name = @n ORDER BY Id", "@n", reportName))
        End Function
        Public Function GetReport(ByVal reportName As String) As CLS_ReportInfo
            ' FindOne gives the row that sorts first by the table's first column, or Nothing when
            ' no report matches.
            Return FindOne(Of CLS_ReportInfo)(ConnectionString, "dbREPORTS", "Name", reportName)
        End Function
        Public Function GetReport(ByVal reportId As Integer) As CLS_ReportInfo
            Return FindOne(Of CLS_ReportInfo)(ConnectionString, "dbREPORTS", "Id", reportId)
        End Function
        ''' <summary>The report's questions in their order.</summary>
        Public Function GetQuestions(ByVal reportId As Integer) As List(Of CLS_ReportQuestionInfo)
            ' Sorted in memory by Orden, which Save numbers 1, 2, 3… in list order each time it
            ' rewrites the questions.
            Return Find(Of CLS_ReportQuestionInfo)(ConnectionString, "dbREPORT_QUESTIONS", "ReportId", reportId).OrderBy(Function(q) q.Orden).ToList()
        End Function
        Public Function GetSimpleHelpTable() As DataTable
            Return Table(ConnectionString, "SELECT Id, Name, Description FROM dbREPORTS ORDER BY Id")
        End Function

        ''' <summary>Saves the report (matched by Id, else by Name) and replaces its questions.</summary>
        Public Function Save(ByVal report As CLS_ReportInfo, Optional ByVal questions As List(Of CLS_ReportQuestionInfo) = Nothing) As Integer
            ' A report without an Id adopts the Id of an existing report with the same name, so
            ' saving by name updates that report; GetId's 0 keeps it an insert.
            If report.Id = 0 Then report.Id = GetId(report.Name)
            ' A procedure is generated only when all of these hold: the report is of type
            ' Existente or StoredProcedure; it has no procedure yet, or only the one named after
            ' it; it has a statement; and a question list was passed whose filter names all start
            ' with "@". A report pointing at another procedure is left alone. An empty question
            ' list passes the All test and yields a procedure with no parameters.
            If (report.ReportType = CLS_ReportInfo.eReportType.Existente OrElse report.ReportType = CLS_ReportInfo.eReportType.StoredProcedure) AndAlso (String.IsNullOrEmpty(report.StoredProcedure) OrElse report.StoredProcedure = ProcName(report)) AndAlso Not String.IsNullOrEmpty(report.SQLStatement) AndAlso
                questions IsNot Nothing AndAlso questions.All(Function(q) q.FilterName.StartsWith("@")) Then MakeProcedure(report, questions)
            ' MakeProcedure runs first so that the StoredProcedure value it sets or clears is
            ' saved with the report.
            Dim id As Integer = Db.Save(ConnectionString, "dbREPORTS", report)
            If questions IsNot Nothing Then
                ' The questions are replaced, not merged. Every question row of the report is
                ' deleted, then each passed question is inserted as a new row (Id reset to 0) with
                ' this ReportId and a 1-based Orden. Passing Nothing leaves the stored questions
                ' untouched; an empty list removes them all.
                Exec(ConnectionString, "DELETE FROM dbREPORT_QUESTIONS WHERE ReportId = @r", "@r", id)
                Dim order As Integer = 0
                For Each q In questions
                    q.Id = 0 : q.ReportId = id : order += 1 : q.Orden = order
                    Db.Save(ConnectionString, "dbREPORT_QUESTIONS", q)
                Next
            End If
            Return id
        End Function
        ''' <summary>An existing-type or procedure report runs as a procedure (callers read StoredProcedure or EXECUTE usp_RPT_<name>): its statement becomes procedure usp_RPT_<name>
        ''' with the questions as parameters; a statement that cannot be a procedure body stays a plain statement.</summary>
        Private Shared Function ProcName(ByVal report As CLS_ReportInfo) As String
            ' Every non-word character of the name becomes "_", e.g. "Sales by month" gives
            ' "usp_RPT_Sales_by_month".
            Return "usp_RPT_" & System.Text.RegularExpressions.Regex.Replace(report.Name, "\W", "_")
        End Function
        Private Sub MakeProcedure(ByVal report As CLS_ReportInfo, ByVal questions As List(Of CLS_ReportQuestionInfo))
            Dim name As String = ProcName(report)
            ' Cleared first: if the drop or the create fails, the report keeps no procedure name
            ' and its statement stays a plain statement.
            report.StoredProcedure = ""
            ' Each question becomes a parameter typed from FieldType: FECHA gives DATETIME, NUMERO
            ' gives FLOAT, and anything else NVARCHAR(4000). For example: "@desde DATETIME,
            ' @cliente NVARCHAR(4000)".
            Dim prms As String = String.Join(", ", questions.Select(Function(q) q.FilterName & " " & If(q.FieldType = "FECHA", "DATETIME", If(q.FieldType = "NUMERO", "FLOAT", "NVARCHAR(4000)"))))
            Try
                ' CREATE PROCEDURE fails when the name is taken, so an existing procedure of that
                ' name is dropped first.
                Exec(ConnectionString, "IF OBJECT_ID('" & name & "') IS NOT NULL DROP PROCEDURE " & name)
                Exec(ConnectionString, "CREATE PROCEDURE " & name & " " & prms & " AS " & report.SQLStatement)
                ' Reached only when CREATE succeeded; a SqlException from either statement is
                ' caught, leaving StoredProcedure empty.
                report.StoredProcedure = name
            Catch ex As SqlClient.SqlException
            End Try
        End Sub
        Public Function Delete(ByVal reportId As Integer) As Integer
            ' Questions are deleted before the report. The result counts only the report rows
            ' deleted: 0 for an unknown Id.
            Exec(ConnectionString, "DELETE FROM dbREPORT_QUESTIONS WHERE ReportId = @r", "@r", reportId)
            Return Exec(ConnectionString, "DELETE FROM dbREPORTS WHERE Id = @r", "@r", reportId)
        End Function

        ''' <summary>Id of the SQL report of that name, created with the statement and questions when missing.</summary>
        Friend Shared Function GetOrCreate(ByVal name As String, ByVal description As String, ByVal sql As String, ByVal ParamArray questions() As CLS_ReportQuestionInfo) As CLS_ReportInfo
            ' Shorthand that creates the report with type SQL.
            Return GetOrCreate(CLS_ReportInfo.eReportType.SQL, name, description, sql, questions)
        End Function
        Friend Shared Function GetOrCreate(ByVal type As CLS_ReportInfo.eReportType, ByVal name As String, ByVal description As String, ByVal sql As String, ByVal ParamArray questions() As CLS_ReportQuestionInfo) As CLS_ReportInfo
            Dim bal As New CLS_ReportBAL
            Dim r = bal.GetReport(name)
            ' An existing report is returned as found; its statement, type and questions are not
            ' compared or updated.
            If r IsNot Nothing Then Return r
            r = New CLS_ReportInfo With {.Name = name, .Description = description, .ReportType = type, .SQLStatement = sql}
            ' Save writes the new Id back into r and, for Existente or StoredProcedure types, may
            ' fill r.StoredProcedure, so the returned object carries both.
            bal.Save(r, questions.ToList())
            Return r
        End Function

        Friend Shared Function Ask(ByVal name As String, ByVal prompt As String, ByVal fieldType As String, Optional ByVal helpId As Integer = 0, Optional ByVal obligatorio As Boolean = True) As CLS_ReportQuestionInfo
            ' The question compares with "="; its Id, ReportId and Orden are left for Save to
            ' assign.
            Return New CLS_ReportQuestionInfo With {.FilterName = name, .FilterPrompt = prompt, .FieldType = fieldType, .CompareOperator = "=", .HelpId = helpId, .Obligatorio = obligatorio}
        End Function
    End Class

    ''' <summary>Base of the catalogues kept in a book: its structure, default rows, helps and look-ups.</summary>
    Public MustInherit Class CLS_BookCatalogBAL
        Inherits CLS_BaseDataObject

        ''' <summary>
        ''' Name of the book this catalogue works on. It keys the header table look-up, the template
        ''' for helps and every insert.
        ''' </summary>
        Public Property BookName As String

        Protected Sub New(ByVal bookName As String)
            Me.BookName = bookName
        End Sub

        ''' <summary>The book's fields.</summary>
        Protected MustOverride Function Fields() As CLS_Template_Field_Collection
        ''' <summary>Rows written by InsertaRegistrosDefault when the book is empty (values in field order).</summary>
        Protected Overridable Function DefaultRows() As Object()()
            ' No default rows, so InsertaRegistrosDefault inserts nothing unless a derived class
            ' overrides this.
            Return New Object()() {}
        End Function

        Protected Shared Function Fld(ByVal name As String, ByVal type As String, Optional ByVal length As Integer = 50, Optional ByVal description As String = Nothing, Optional ByVal section As String = "E") As CLS_Template_Fields
            ' The description falls back to the field name. Fields default to length 50, section
            ' "E" and width 112.
            Return New CLS_Template_Fields With {.FieldName = name, .FieldType = type, .Length = length, .Description = If(description, name), .SectionType = section, .Width = 112}
        End Function
        Protected Shared Function Coll(ByVal ParamArray fields() As CLS_Template_Fields) As CLS_Template_Field_Collection
            Dim c As New CLS_Template_Field_Collection
            ' Tab order and layout follow position: TabIndex 1, 2, 3… in one column at X 5 and Y
            ' 5, 25, 45…, 20 apart. The passed field objects themselves are changed.
            For i As Integer = 0 To fields.Length - 1
                fields(i).TabIndex = i + 1 : fields(i).Coord_X = 5 : fields(i).Coord_Y = 5 + 20 * i
            Next
            c.AddRange(fields)
            Return c
        End Function

        Protected Function Structure_(ByVal assemblyName As String, ByVal name As String, ByVal description As String, ByVal fields As CLS_Template_Field_Collection) As CLS_BookStructure
            ' The header table takes the book's own name. The book starts active, with both folios
            ' at 1, and gets a template of version "1" holding the fields.
            Dim b As New CLS_BookInfo With {.Name = name, .Description = description, .HeaderTableName = name, .ModuleName = assemblyName,
                .Status = CLS_BookInfo.eStatus.Active, .InitialFolio = 1, .ActualFolio = 1}
            Return New CLS_BookStructure(assemblyName, b, description, New CLS_Template With {.Description = name, .Fields = fields, .Version = "1"})
        End Function

        Public Overridable Function GetBookStructure(ByVal assemblyName As String) As CLS_BookStructure
            ' The book name serves as both the name and the description.
            Return Structure_(assemblyName, BookName, BookName, Fields())
        End Function

        Protected Function HeaderTableName() As String
            ' The physical table is read from the stored book definition rather than assumed to be
            ' BookName.
            Return New eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)
        End Function

        ''' <summary>Header rows of the book; where is a condition with @-parameters given in args.</summary>
        Protected Function Rows(Optional ByVal where As String = "", Optional ByVal orderBy As String = "NUM_DOC", Optional ByVal args() As Object = Nothing) As DataTable
            ' where and orderBy are placed into the SQL text; only values travel as parameters,
            ' through args as name, value pairs, e.g. Rows("CODIGO = @c", "NUM_DOC", New Object()
            ' {"@c", "01"}).
            Return Table(ConnectionString, "SELECT * FROM [" & HeaderTableName() & "]" & If(where = "", "", " WHERE " & where) & " ORDER BY " & orderBy, If(args, New Object() {}))
        End Function

        Public Function GetSimpleHelpTable() As DataTable
            Return Rows()
        End Function

        Protected Function InsertRow(ByVal ParamArray nameValues() As Object) As Integer
            Dim l As New List(Of CLS_FieldValues)
            ' nameValues alternates field name and value, and an odd last item is ignored. Decimal
            ' and Integer values are typed Numeric; anything else, Long or Date included, gets
            ' FieldType.String.
            For i As Integer = 0 To nameValues.Length - 2 Step 2
                l.Add(New CLS_FieldValues(CStr(nameValues(i)), nameValues(i + 1), If(TypeOf nameValues(i + 1) Is Decimal OrElse TypeOf nameValues(i + 1) Is Integer, eBOOK.DataLayer.ModEnums.FieldType.Numeric, eBOOK.DataLayer.ModEnums.FieldType.String)))
            Next
            Return eBOOK.DataLayer.Functions.InsertinBook(BookName, l, Nothing, ConnectionString)
        End Function

        Public Overridable Sub InsertaRegistrosDefault()
            ' Runs only on an empty book; a single existing header row skips all defaults.
            If Rows().Rows.Count > 0 Then Return
            ' Default values are matched by position to the non-detail fields (SectionType other
            ' than "D"). For fields CODIGO, NOMBRE the row {"01", "Caja"} becomes CODIGO = "01",
            ' NOMBRE = "Caja". A row may hold no more values than there are such fields.
            Dim names = Fields().Where(Function(x) x.SectionType <> "D").Select(Function(x) x.FieldName).ToList()
            For Each r In DefaultRows()
                Dim nv As New List(Of Object)
                For i As Integer = 0 To r.Length - 1
                    nv.Add(names(i)) : nv.Add(r(i))
                Next
                InsertRow(nv.ToArray())
            Next
        End Sub

        ''' <summary>Gives a help to a field of this book's template.</summary>
        Protected Sub LinkHelp(ByVal fieldName As String, ByVal helpId As Integer, Optional ByVal bookName As String = Nothing)
            Dim b = New CLS_Book With {.ConnectionString = ConnectionString}.GetBook(If(bookName, Me.BookName))
            ' The book named (this one unless another is given) must exist; otherwise an exception
            ' with a Spanish message is raised.
            If b Is Nothing Then Throw New Exception("El book " & If(bookName, Me.BookName) & " no existe.")
            For Each f In CLS_Template_Fields.FindBy(New CLS_Template_Fields With {.TemplateId = b.TemplateId, .FieldName = fieldName, .SectionType = ChrW(0)})
                ' Every template field returned for that name gets the help and is saved one by
                ' one.
                f.HelpId = helpId
                f.Save()
            Next
        End Sub

        ''' <summary>Copies a description column of another book into this one where keys match.</summary>
        Protected Sub ImportDescription(ByVal keyField As String, ByVal descField As String, ByVal sourceBook As String, ByVal sourceKey As String, ByVal sourceDesc As String)
            Dim src = New eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(sourceBook)
            Dim tgt = HeaderTableName()
            ' Both table names come from the book definitions; if either book has none, nothing is
            ' changed.
            If String.IsNullOrEmpty(src) OrElse String.IsNullOrEmpty(tgt) Then Return
            ' The placeholders are {0} target table, {1} description, {2} source table, {3} source
            ' key, {4} source description and {5} target key. Only target rows whose description
            ' is NULL or empty are written, taking one source row whose key equals theirs. A row
            ' with no matching source gets NULL.
            Exec(ConnectionString, String.Format("UPDATE [{0}] SET [{1}] = (SELECT TOP 1 s.[{4}] FROM [{2}] s WHERE s.[{3}] = [{0}].[{5}]) WHERE [{1}] IS NULL OR [{1}] = ''", tgt, descField, src, sourceKey, sourceDesc, keyField))
        End Sub
    End Class
End Namespace
