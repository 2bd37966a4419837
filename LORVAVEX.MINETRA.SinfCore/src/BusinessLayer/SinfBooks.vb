' Stand-in: SinfCore classes and members that no copy of the program holds, written from their callers
' (installers CLS_Chk*, report BALs, 002's forms, 008's CLS_PolizasPartidasBAL).
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects

Namespace BusinessLayer

    ''' <summary>Parameterised queries on a book's header table.</summary>
    Friend Module SinfSql
        ''' <summary>
        ''' Every helper in this module passes its connection string through here, so an empty
        ''' string or Nothing means the system database and any other value is returned unchanged.
        ''' </summary>
        Friend Function Conn(Optional ByVal connectionString As String = "") As String
            Return If(String.IsNullOrEmpty(connectionString), PROCNASA.GLOBAL.CONFIG.SystemConnectionString, connectionString)
        End Function
        ''' <summary>
        ''' Looks up the physical header table for a book name on the chosen database. Callers join
        ''' the result into the SQL text rather than binding it, because a table name cannot be a
        ''' parameter.
        ''' </summary>
        Friend Function HeaderTable(ByVal bookName As String, Optional ByVal connectionString As String = "") As String
            Dim t = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(bookName, Conn(connectionString))
            ' Throwing here means no caller ever builds SQL such as "SELECT … FROM  WHERE …" with
            ' an empty table name. The message says the book's header table was not found.
            If String.IsNullOrEmpty(t) Then Throw New Exception(String.Format("No encontré la tabla de encabezado del book {0}", bookName))
            Return t
        End Function
        ''' <summary>Runs body on a command for sql (@p0, @p1… bound to args): inside the installer's transaction
        ''' (PROCNASA SqlHelper.CHKConnections) when it holds one for that connection, else on a fresh connection.</summary>
        Private Function Run(Of T)(ByVal connectionString As String, ByVal sql As String, ByVal args() As Object, ByVal body As Func(Of SqlCommand, T)) As T
            ' The connection string is resolved first, so the transaction lookup below and the
            ' fresh connection both use the same string.
            Dim cs = Conn(connectionString)
            Dim k = PROCNASA.DataAccess.SqlHelper.CHKConnections
            ' CHKConnections may be Nothing outside an install run. In that case, and when it
            ' holds no transaction for this string, tr stays Nothing and the command runs on its
            ' own connection.
            Dim tr = If(k Is Nothing, Nothing, k.GetTransaction(cs))
            ' When a transaction is joined, its connection belongs to the transaction's holder.
            ' This method then neither opens nor disposes it, as the checks on tr further down
            ' show.
            Dim cn = If(tr Is Nothing, New SqlConnection(cs), tr.Connection)
            Try
                ' The transaction is always assigned, even when it is Nothing. A command on a
                ' connection with a pending local transaction must carry that transaction to
                ' execute.
                Using cmd As New SqlCommand(sql, cn) With {.Transaction = tr}
                    For i = 0 To args.Length - 1
                        ' Parameters are named by position, so Exec("", "… VALUES (@p0, @p1)", 5,
                        ' "x") binds @p0 = 5 and @p1 = "x". A Nothing argument is sent as DBNull
                        ' so the column gets SQL NULL.
                        cmd.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
                    Next
                    ' Only the connection this method created is opened here, since a
                    ' transaction's connection is already open.
                    If tr Is Nothing Then cn.Open()
                    ' Whatever body returns must be complete before the Finally runs, because the
                    ' owned connection is disposed there. Table and Exec meet this by loading a
                    ' DataTable or returning a row count.
                    Return body(cmd)
                End Using
            Finally
                ' Runs on success and on exception alike, but only releases a connection this call
                ' created.
                If tr Is Nothing Then cn.Dispose()
            End Try
        End Function
        Friend Function Table(ByVal connectionString As String, ByVal sql As String, ByVal ParamArray args() As Object) As DataTable
            Return Run(connectionString, sql, args, Function(cmd)
                                                        Dim dt As New DataTable
                                                        Using r = cmd.ExecuteReader()
                                                            dt.Load(r)
                                                        End Using
                                                        Return dt
                                                    End Function)
        End Function
        ''' <summary>
        ''' Returns ExecuteNonQuery's affected-row count.
        ''' </summary>
        Friend Function Exec(ByVal connectionString As String, ByVal sql As String, ByVal ParamArray args() As Object) As Integer
            Return Run(connectionString, sql, args, Function(cmd) cmd.ExecuteNonQuery())
        End Function
    End Module

    ''' <summary>
    ''' Base of the simple SinfCore catalogue books: structure from a field list ("Name:TYPE:Length"),
    ''' default rows, help, subset and help table.
    ''' </summary>
    Public MustInherit Class CLS_SinfBookBase
        ''' <summary>
        ''' Used as the book key for every CoreFoundation lookup and as the suffix of the help
        ''' description and subset code, so it must name a registered book.
        ''' </summary>
        Protected MustOverride ReadOnly Property Book As String
        ''' <summary>
        ''' Each entry is "Name:TYPE:Length". GetBookStructure reads all three parts and needs an
        ''' integer length, while the other members use only the name before the first colon.
        ''' </summary>
        Protected MustOverride ReadOnly Property FieldList As String()
        ''' <summary>Rows written by InsertaRegistrosDefault, values in FieldList order.</summary>
        Protected Overridable ReadOnly Property DefaultRows As Object()()
            Get
                ' An empty array means InsertaRegistrosDefault writes nothing for books that do
                ' not override this.
                Return New Object()() {}
            End Get
        End Property

        ''' <summary>
        ''' Builds an active book whose folios start at 1. The last user is the logged-in login, or
        ''' "" when no user is set. The template has one field per FieldList entry.
        ''' </summary>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Dim info As New CLS_BookInfo With {.ActualFolio = 1, .InitialFolio = 1, .Name = Book, .Description = Book,
                .LastUser = If(PROCNASA.GLOBAL.gUsuario Is Nothing, "", PROCNASA.GLOBAL.gUsuario.Login),
                .Status = CLS_BookInfo.eStatus.Activo}
            Dim t As New CLS_Template With {.Description = Book, .Version = "1.0.0.0"}
            ' Every field is placed in section "E" and stacked 20 units apart: entry 0 at Y 0,
            ' entry 2 at Y 40. Tab order follows the list, and only the first field is mandatory.
            For i = 0 To FieldList.Length - 1
                Dim p = FieldList(i).Split(":"c)
                t.Fields.Add(New CLS_Template_Fields With {.FieldName = p(0), .Description = p(0), .Documentation = p(0), .FieldType = p(1),
                    .Length = CInt(p(2)), .SectionType = "E", .Coord_X = 5, .Coord_Y = 20 * i, .Width = 150, .TabIndex = i, .isMandatory = (i = 0)})
            Next
            Return New CLS_BookStructure(AssemblyName, info, Book, t)
        End Function

        ''' <summary>Writes DefaultRows when the book's table has no row yet.</summary>
        Public Sub InsertaRegistrosDefault()
            ' Counts only rows with num_doc > 0, so rows at num_doc 0 or below do not count as
            ' data. Any counted row stops the defaults, which makes repeated calls add nothing.
            Dim n = CInt(Table("", "SELECT COUNT(*) FROM " & HeaderTable(Book) & " WHERE num_doc > 0").Rows(0)(0))
            If n > 0 Then Return
            ' Values map to fields by position: in the credit-days book, {15, "15 días"} becomes
            ' Dias = 15 and Descripcion = "15 días". A row longer than FieldList fails on the
            ' index.
            For Each row In DefaultRows
                Dim values As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
                For i = 0 To row.Length - 1
                    values.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues(FieldList(i).Split(":"c)(0), row(i)))
                Next
                ' Each default row is inserted separately on the system connection, the same
                ' database the count above was read from.
                CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(Book, values, Nothing, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Next
        End Sub

        ''' <summary>
        ''' Returns all columns, limited to rows with num_doc &gt; 0 like the count in
        ''' InsertaRegistrosDefault.
        ''' </summary>
        Public Function GetSimpleHelpTable() As DataTable
            Return Table("", "SELECT * FROM " & HeaderTable(Book) & " WHERE num_doc > 0")
        End Function

        ''' <summary>Get-or-create of the help (code AF4-bookId) that lists the first two fields.</summary>
        Public Function GetHelpId() As Integer
            ' An unregistered book, or one whose id is not positive, yields 0 rather than an
            ' exception.
            Dim bookInfo As CLS_BookInfo = (New CLS_Book).GetBook(Book)
            If bookInfo Is Nothing OrElse bookInfo.Id <= 0 Then Return 0
            Dim help As New CLS_HELP
            ' The help is found by its description "AYUDA-" plus the book name, so repeated calls
            ' return the first existing match instead of creating duplicates.
            Dim found = help.FindBy(New CLS_TabEstInfo With {.Description = "AYUDA-" & Book})
            If found IsNot Nothing AndAlso found.Count > 0 Then Return found(0).Id
            ' Math.Min keeps a one-field list in range. For the years book, Math.Min(1, 0) = 0, so
            ' both help columns show NumeroAnio.
            Dim f1 = FieldList(0).Split(":"c)(0), f2 = FieldList(Math.Min(1, FieldList.Length - 1)).Split(":"c)(0)
            ' Save's return value is handed back as the help id. The code joins "AF4-" and the
            ' book id: id 37 gives "AF4-37".
            Return help.Save(New CLS_TabEstInfo With {.Description = "AYUDA-" & Book, .Field1 = f1, .Field2 = f2, .Header1 = f1, .Header2 = f2,
                .TableName = bookInfo.HeaderTableName, .Code = "AF4-" & bookInfo.Id, .Status = CLS_TabEstInfo.eStatus.Activo})
        End Function

        ''' <summary>Get-or-create of the grid subset "SubSet-Book" over the book.</summary>
        Public Function GetOrCreateDefaultSubset() As CLS_SubsetInfo
            Dim bal As New CLS_SubSet
            Dim code = "SubSet-" & Book
            ' An existing subset with this code is returned as it stands, and none of the flags
            ' below are reapplied to it.
            Dim s = bal.GetSubSetConfiguration(code)
            If s IsNot Nothing Then Return s
            Dim id = (New CLS_Book).GetBookId(Book)
            ' Returns Nothing when the book is not registered, so no subset points at a missing
            ' source.
            If id <= 0 Then Return Nothing
            s = New CLS_SubsetInfo With {.Code = code, .Title = Book, .SourceId = id, .SourceType = CLS_SubsetInfo.eSubSetSourceType.Book,
                .AllowNew = True, .AllowEdit = True, .AllowDelete = True, .DisplayExcelButton = True}
            ' The id returned by Save is written into the new object, so the caller gets a saved
            ' subset with its id set.
            s.Id = bal.Save(s)
            Return s
        End Function
    End Class

    ''' <summary>
    ''' A one-field year book with no default rows.
    ''' </summary>
    Public Class CLS__AniosBAL
        Inherits CLS_SinfBookBase
        Protected Overrides ReadOnly Property Book As String = CLS__AniosDAL.BookName
        Protected Overrides ReadOnly Property FieldList As String() = {"NumeroAnio:NUMERO:4"}
        Public Shared Function GetHelp_Anios() As Integer
            Return New CLS__AniosBAL().GetHelpId()
        End Function
    End Class

    Public Class CLS__MesesBAL
        Inherits CLS_SinfBookBase
        Protected Overrides ReadOnly Property Book As String = CLS__MesesDAL.BookName
        ''' <summary>
        ''' Month number plus name. DefaultRows below fills both fields positionally.
        ''' </summary>
        Protected Overrides ReadOnly Property FieldList As String() = {"NumeroMes:NUMERO:2", "NombreMes:TEXTO:20"}
        Protected Overrides ReadOnly Property DefaultRows As Object()()
            Get
                ' Twelve rows, 1 to 12, each with the es-MX month name in proper case: month 1
                ' gives "enero", which becomes "Enero".
                Return Enumerable.Range(1, 12).Select(Function(m) New Object() {m, StrConv(Globalization.CultureInfo.GetCultureInfo("es-MX").DateTimeFormat.GetMonthName(m), VbStrConv.ProperCase)}).ToArray()
            End Get
        End Property
        ''' <summary>
        ''' Shadows hides the inherited instance method when it is called through this class. This
        ''' shared version reads through the DAL, not the base query.
        ''' </summary>
        Public Shared Shadows Function GetSimpleHelpTable() As DataTable
            Return CLS__MesesDAL.GetSimpleHelpTable()
        End Function
        Public Shared Function GetHelp_Meses() As Integer
            Return New CLS__MesesBAL().GetHelpId()
        End Function
    End Class

    Public Class CLS_DiasCreditoBAL
        Inherits CLS_SinfBookBase
        Protected Overrides ReadOnly Property Book As String = CLS_DiasCreditoDAL.BookName
        Protected Overrides ReadOnly Property FieldList As String() = {"Dias:NUMERO:4", "Descripcion:TEXTO:100"}
        Protected Overrides ReadOnly Property DefaultRows As Object()()
            Get
                ' Five credit terms, with 0 days labelled "Contado".
                Return New Object()() {New Object() {0, "Contado"}, New Object() {15, "15 días"}, New Object() {30, "30 días"}, New Object() {60, "60 días"}, New Object() {90, "90 días"}}
            End Get
        End Property
    End Class

    Public Class CLS_TipoTransferenciaBAL
        Inherits CLS_SinfBookBase
        Protected Overrides ReadOnly Property Book As String = CLS_TipoTransferenciaDAL.BookName
        Protected Overrides ReadOnly Property FieldList As String() = {"Clave:CLAVE:10", "Descripcion:TEXTO:100"}
        Protected Overrides ReadOnly Property DefaultRows As Object()()
            Get
                ' Two transfer types keyed by short codes.
                Return New Object()() {New Object() {"CHQ", "Cheque"}, New Object() {"TRA", "Transferencia"}}
            End Get
        End Property
    End Class

    Public Class CLS__DriverEstadoDeCuentaBAL
        Inherits CLS_SinfBookBase
        Protected Overrides ReadOnly Property Book As String = CLS__DriverEstadoDeCuentaDAL.BookName
        ''' <summary>
        ''' Three fields and no default rows, so InsertaRegistrosDefault leaves this book empty.
        ''' </summary>
        Protected Overrides ReadOnly Property FieldList As String() = {"TipoDriver:CLAVE:20", "Descripcion:TEXTO:100", "Contenido:TEXTO:500"}
        Public Shared Function GetHelp_DriverEstadoDeCuenta() As Integer
            Return New CLS__DriverEstadoDeCuentaBAL().GetHelpId()
        End Function
    End Class

    Public Class CLS__StatusSemaforoBAL
        Inherits CLS_SinfBookBase
        Protected Overrides ReadOnly Property Book As String = CLS__StatusSemaforoDAL.BookName
        Protected Overrides ReadOnly Property FieldList As String() = {"StatusCobranza:CLAVE:20", "Descripcion:TEXTO:100"}
        ''' <summary>
        ''' An instance method, unlike the shared help getters of the sibling classes, so callers
        ''' construct the class first.
        ''' </summary>
        Public Function GetHelp_StatusSemaforo() As Integer
            Return GetHelpId()
        End Function
    End Class

    Public Class CLS_TipoDeDatosBAL
        Inherits CLS_SinfBookBase
        Protected Overrides ReadOnly Property Book As String = CLS_TipoDeDatosDAL.BookName
        Protected Overrides ReadOnly Property FieldList As String() = {"Clave:CLAVE:20", "Descripcion:TEXTO:100"}
        Protected Overrides ReadOnly Property DefaultRows As Object()()
            Get
                ' Three data-type keys, each with a display name.
                Return New Object()() {New Object() {"TEXTO", "Texto"}, New Object() {"NUMERICO", "Número"}, New Object() {"FECHA", "Fecha"}}
            End Get
        End Property
    End Class

    Public Class CLS_TipoCambioDiarioBAL
        Inherits CLS_SinfBookBase
        ''' <summary>
        ''' The book name is a literal here, not a DAL constant.
        ''' </summary>
        Protected Overrides ReadOnly Property Book As String = "eTipoCambioDiario"
        Protected Overrides ReadOnly Property FieldList As String() = {"FechaTipoDeCambio:FECHA:10", "TipoDeCambio:NUMERO:18"}
    End Class

    Public Class CLS_PrivemexMT101BAL
        Inherits CLS_SinfBookBase
        Protected Overrides ReadOnly Property Book As String = CLS_PrivemexMT101DAL.BookName
        Protected Overrides ReadOnly Property FieldList As String() = {"Referencia:CLAVE:50", "Fecha:FECHA:10", "Importe:NUMERO:18", "CuentaOrigen:TEXTO:50", "CuentaDestino:TEXTO:50", "Beneficiario:TEXTO:100"}
    End Class

    Public Class CLS_PrivemexEstadoDeCuentaBAL
        Inherits CLS_SinfBookBase
        Protected Overrides ReadOnly Property Book As String = "ePrivemexEstadoDeCuenta"
        Protected Overrides ReadOnly Property FieldList As String() = {"Fecha:FECHA:10", "Referencia:TEXTO:50", "Concepto:TEXTO:200", "Cargo:NUMERO:18", "Abono:NUMERO:18", "Saldo:NUMERO:18"}
    End Class

    Public Class CLS_PrivemexDepositantesBAL
        Inherits CLS_SinfBookBase
        ''' <summary>
        ''' A public constant, so other code can name this book without an instance.
        ''' </summary>
        Public Const BookName As String = "ePrivemexDepositantes"
        Protected Overrides ReadOnly Property Book As String = BookName
        Protected Overrides ReadOnly Property FieldList As String() = {"ClientId:CLAVE:20", "RFC:TEXTO:13", "Nombre:TEXTO:200", "Correo:TEXTO:100", "CLABE:TEXTO:18", "ResponseId:NUMERO:10", "Codigo:NUMERO:10", "Mensaje:TEXTO:255"}

        ''' <summary>Clients of eClient: 0 not yet registered as depositors (the bank answers each by its alias, the client's num_doc), 1 registered, any other value all.</summary>
        Public Function GetTableClients(ByVal Filtro As Integer) As DataTable
            ' Both header tables are resolved up front, so a missing client or depositor book
            ' throws before any query runs.
            Dim cli = HeaderTable("eClient"), dep = HeaderTable(Book)
            Dim sql = "SELECT c.* FROM " & cli & " c WHERE c.num_doc > 0"
            ' A Filtro of 0 adds NOT EXISTS, giving clients whose num_doc appears as no
            ' depositor's ClientId. A Filtro of 1 adds EXISTS. Any other value adds no condition
            ' and returns every client with num_doc > 0.
            If Filtro = 0 Or Filtro = 1 Then sql &= " AND " & If(Filtro = 0, "NOT ", "") & "EXISTS (SELECT 1 FROM " & dep & " d WHERE d.num_doc > 0 AND d.ClientId = c.num_doc)"
            Return Table("", sql)
        End Function

        Public Function GetDepositantes(ByVal ResponseId As Integer) As DataTable
            ' ResponseId is bound as @p0, giving the depositor rows of that response.
            Return Table("", "SELECT * FROM " & HeaderTable(Book) & " WHERE num_doc > 0 AND ResponseId = @p0", ResponseId)
        End Function
    End Class

    Public Class CLS_ConfigImportaPolizaBAL
        Inherits CLS_SinfBookBase
        Protected Overrides ReadOnly Property Book As String = CLS_ConfigImportaPolizaDAL.BookName
        Protected Overrides ReadOnly Property FieldList As String() = {"NumProceso:NUMERO:10", "NombreProceso:TEXTO:100", "CveBusqueda1:TEXTO:50", "CveBusqueda2:TEXTO:50", "BookTemporal:TEXTO:100",
            "ClaveSistemaContable:TEXTO:20", "IdCapturaPoliza:NUMERO:10", "CveFlujo:TEXTO:50", "ImportaLayoutXLS:TEXTO:1", "TipoImportaLayoutXLS:TEXTO:20", "ImportaPorFecha:TEXTO:1"}
        ''' <summary>An import process for the journal capture configuration of that key, when it has none.</summary>
        Public Overloads Sub InsertaRegistrosDefault(ByVal ClaveCaptura As String)
            ' Gets or creates the journal capture configuration for the key in the ePoliza book.
            ' Its Id links the import process below.
            Dim cfg = New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza").GetOrCreateCapturaPoliza(ClaveCaptura)
            ' If any process already references this capture id, nothing is inserted, so repeated
            ' installs add no duplicate.
            If Table("", "SELECT num_doc FROM " & HeaderTable(Book) & " WHERE num_doc > 0 AND IdCapturaPoliza = @p0", cfg.Id).Rows.Count > 0 Then Return
            ' Inserts process 1, using the key as both its name and its accounting-system key,
            ' through the DAL on the system connection.
            Call New CLS_ConfigImportaPolizaDAL With {.ConnectionString = Conn()}.Insert(New CLS_ConfigImportaPolizaInfo With {.NumProceso = 1, .NombreProceso = ClaveCaptura, .ClaveSistemaContable = ClaveCaptura, .IdCapturaPoliza = cfg.Id})
        End Sub
    End Class

    Public Class CLS__ScriptsSINFbal
        ''' <summary>
        ''' A single DAL instance that every script method below delegates to.
        ''' </summary>
        Private ReadOnly dal As New CLS__ScriptsSINFdal
        Public Sub ExecuteScript_fnt_SaldoInicial_CveCtaContable_ESALDO()
            dal.ExecuteScript_fnt_SaldoInicial_CveCtaContable_ESALDO()
        End Sub
        Public Sub ExecuteScript_GeneraEdosCta()
            dal.CreateStoredProcedureGeneraEdosCta()
        End Sub
        Public Sub Execute_createIndex_Poliza_CveCtaContableNumReferencia()
            dal.Execute_createIndex_Poliza_CveCtaContableNumReferencia()
        End Sub
        ''' <summary>The trial balance the month close reads (CLS_SaldoDAL.BalanzaDeComprobacion), created when missing.</summary>
        Public Sub ExecuteScript_usp_RPT_CXCBALANZADECOMPROBACION()
            ' The procedure script comes from the project resources and runs on the system
            ' connection only when the procedure does not exist yet.
            If Not PROCNASA.DataAccess.SqlHelper.StoreProcedureExists("usp_RPT_CXCBALANZADECOMPROBACION") Then PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(My.Resources.usp_RPT_CXCBALANZADECOMPROBACION, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
        End Sub
        Public Sub Execute_createIndex_Poliza_FolioPolizaINV_IdSupplier()
            dal.Execute_createIndex_Poliza_FolioPolizaINV_IdSupplier()
        End Sub
    End Class

    Partial Public Class CLS_ConfigGralBAL
        ''' <summary>Account for cancelled ALDEVIA invoices: CtaBajaAldevia of the first eConfigGral row; "" when not set.</summary>
        Public Function GetCtaBajaAldevia() As String
            Dim t = Table("", "SELECT * FROM " & HeaderTable(BookName) & " WHERE num_doc > 0")
            ' The column check returns "" on a table without CtaBajaAldevia instead of throwing on
            ' the lookup.
            If t.Rows.Count = 0 OrElse Not t.Columns.Contains("CtaBajaAldevia") Then Return ""
            ' Only the first row is read. A DBNull value becomes "" through ToString, and the
            ' result is trimmed.
            Return t.Rows(0)("CtaBajaAldevia").ToString.Trim
        End Function
    End Class

    Partial Public Class CLS_ImportaPolizaBAL
        ''' <summary>ContabilizaPoliza on the project database connectionString (the ePoliza book polizaBookId lives there).</summary>
        Public Function ContabilizaPolizaPartida(ByVal ConfigImportaPolizaInfo As CLS_ConfigImportaPolizaInfo, ByVal dtPolizas As DataTable, ByVal polizaBookId As Integer, ByVal connectionString As String) As Integer
            ' ConnectionString stays set on this instance after the call returns, so later calls
            ' on the same object use this database too.
            Me.ConnectionString = connectionString
            Return ContabilizaPoliza(ConfigImportaPolizaInfo, dtPolizas)
        End Function
    End Class

    Partial Public Class CLS_ClaveBusquedaBAL
        ''' <summary>The eClaveBusqueda row of CveBusqueda in the database of connectionString; Nothing when none.</summary>
        Public Function GetEntityObject(ByVal CveBusqueda As String, ByVal connectionString As String) As CLS_ClaveBusquedaInfo
            ' A Nothing key is bound as "" rather than DBNull, so the query compares against an
            ' empty key instead of NULL. The table lookup and the query both use the given
            ' connection.
            Dim t = Table(connectionString, "SELECT * FROM " & HeaderTable(BookName, connectionString) & " WHERE CveBusqueda = @p0 AND num_doc > 0", If(CveBusqueda, ""))
            ' Only the first matching row is converted.
            Return If(t.Rows.Count = 0, Nothing, CLS_ClaveBusquedaDAL.GetEntityObject(t.Rows(0)))
        End Function
    End Class

    Public Class CLS__CxCProjectVariablesBAL
        ''' <summary>Creates the process month and year (Polizas/Polizas MesProceso, AnioProceso) with today's values when missing.</summary>
        Public Sub InsertaRegistrosDefault()
            ' Each variable is checked separately, so a missing month is created even when the
            ' year already exists, and the reverse.
            Dim bal As New CLS_ProjectVariableBAL
            For Each nv In New Object()() {New Object() {"MesProceso", Now.Month}, New Object() {"AnioProceso", Now.Year}}
                If bal.GetProjectVariable("Polizas", "Polizas", CStr(nv(0))) Is Nothing Then
                    ' @p0 binds the value and @p1 the name, matching the column order NumeroValue
                    ' then Name. The stored values are the current month (1–12) and the four-digit
                    ' year.
                    Exec("", "INSERT INTO dbProjectVariable (NumeroValue, ProgramName, SectionName, Name) VALUES (@p0, 'Polizas', 'Polizas', @p1)", nv(1), nv(0))
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Id holds the row's num_doc. Titulo and Valor start as "" so an unset instance has no Nothing
    ''' strings.
    ''' </summary>
    Public Class CLS_AlertasConfigInfo
        Public Property Id As Integer
        Public Property Titulo As String = ""
        Public Property Valor As String = ""
        Public Property Activo As Boolean
    End Class

    ''' <summary>Alerts shown to the user (book eAlertasConfig: Titulo, Valor, Activo).</summary>
    Public Class CLS_AlertasConfigBAL
        Inherits CLS_SinfBookBase
        Protected Overrides ReadOnly Property Book As String = "eAlertasConfig"
        Protected Overrides ReadOnly Property FieldList As String() = {"Titulo:CLAVE:100", "Valor:TEXTO:250", "Activo:LOGICO:1"}
        ''' <summary>
        ''' Returns the first row with that Titulo, or Nothing when there is none.
        ''' </summary>
        Public Function GetEntityObject(ByVal Titulo As String) As CLS_AlertasConfigInfo
            Dim t = Table("", "SELECT * FROM " & HeaderTable(Book) & " WHERE num_doc > 0 AND Titulo = @p0", Titulo)
            If t.Rows.Count = 0 Then Return Nothing
            Dim r = t.Rows(0)
            ' A DBNull Activo reads as False rather than failing in CBool.
            Return New CLS_AlertasConfigInfo With {.Id = CInt(r("num_doc")), .Titulo = r("Titulo").ToString, .Valor = r("Valor").ToString, .Activo = Not IsDBNull(r("Activo")) AndAlso CBool(r("Activo"))}
        End Function
        Public Function Save(ByVal info As CLS_AlertasConfigInfo) As Integer
            Dim v As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues) From {
                New CoreFoundation.Common.DataLayer.CLS_FieldValues("Titulo", info.Titulo), New CoreFoundation.Common.DataLayer.CLS_FieldValues("Valor", info.Valor),
                New CoreFoundation.Common.DataLayer.CLS_FieldValues("Activo", info.Activo)}
            ' A positive Id updates the row with that num_doc and returns whatever UpdateinBook
            ' returns.
            If info.Id > 0 Then Return CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(Book, v, Nothing, info.Id, Conn())
            ' On insert, the new id is written back into info, so saving the same object again
            ' takes the update path.
            info.Id = CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(Book, v, Nothing, Conn())
            Return info.Id
        End Function
    End Class

    ''' <summary>Helps put on fields of books that other assemblies define.</summary>
    Public Class CLS_OtherHelps
        ''' <summary>Sets helpId on field fieldName (section E) of the book's template; a missing book or field is skipped.</summary>
        Friend Shared Sub SetHelp(ByVal bookName As String, ByVal fieldName As String, ByVal helpId As Integer)
            ' A missing book returns quietly, so helps can be applied in any install order without
            ' failing.
            Dim info As CLS_BookInfo = (New CLS_Book).GetBook(bookName)
            If info Is Nothing Then Return
            ' Matches the field by name, in section "E", within the book's own template.
            Dim found = CLS_Template_Fields.FindBy(New CLS_Template_Fields With {.FieldName = fieldName, .SectionType = "E"c, .TemplateId = info.TemplateId})
            If found Is Nothing OrElse found.Count = 0 Then Return
            ' Only the first match is updated and saved.
            found.Item(0).HelpId = helpId
            found.Item(0).Save()
        End Sub
        Public Sub AyudaCampoCuenta_eClient()
            ' The level-8 account help goes on eClient's account field.
            SetHelp("eClient", "CveCtaContable", CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL.GetHelp_CuentaNivel8())
        End Sub
        Public Sub AyudaCampoCuenta_eProducts()
            SetHelp("eProduct", "CveCtaContable", CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL.GetHelp_CuentaNivel8())
        End Sub
        Public Sub AyudaCampoDepto_eProducts()
            SetHelp("eProduct", "Departamento", New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_DepartamentoBAL().GetHelp_DepartamentoNivel8())
        End Sub
        ''' <summary>Help listing the journal entries of ePoliza by FolioPoliza (code AF4-FOLIOSPOLIZA).</summary>
        Public Function GetHelp_FoliosPolizas() As Integer
            ' Same get-or-create pattern as GetHelpId, but under the fixed description
            ' "AYUDA-FoliosPolizas".
            Dim help As New CLS_HELP
            Dim found = help.FindBy(New CLS_TabEstInfo With {.Description = "AYUDA-FoliosPolizas"})
            If found IsNot Nothing AndAlso found.Count > 0 Then Return found(0).Id
            ' HeaderTable throws when ePoliza is not registered, so no help is saved with an empty
            ' table name.
            Return help.Save(New CLS_TabEstInfo With {.Description = "AYUDA-FoliosPolizas", .Field1 = "FolioPoliza", .Header1 = "Folio", .Field2 = "NumPoliza", .Header2 = "Póliza",
                .TableName = HeaderTable("ePoliza"), .Code = "AF4-FOLIOSPOLIZA", .Status = CLS_TabEstInfo.eStatus.Activo})
        End Function
    End Class

    ''' <summary>Cheque settings (cxpTab97): default payment account, cash-flow account and legend; the first row is read.</summary>
    Public Class CLS_Tab97BAL
        Inherits CLS_SinfBookBase
        Protected Overrides ReadOnly Property Book As String = "cxpTab97"
        ''' <summary>
        ''' Three fields and no default rows.
        ''' </summary>
        Protected Overrides ReadOnly Property FieldList As String() = {"CveCon97:CLAVE:20", "CveFlu97:NUMERO:10", "Leyenda97:TEXTO:250"}
    End Class

    Public Class CLS_ConfigChequeraProvBAL
        Inherits CLS_SinfBookBase
        Protected Overrides ReadOnly Property Book As String = "CXP_ConfigChequeraProv"
        Protected Overrides ReadOnly Property FieldList As String() = {"LeyendaDefault:TEXTO:250"}
        ''' <summary>The cheque legend of the first configuration row; "" when none.</summary>
        Public Function GetLeyendaDefault_Config() As String
            ' Reads through the inherited help query, so only rows with num_doc > 0 are
            ' considered.
            Dim t = GetSimpleHelpTable()
            ' Takes the first row's legend, trimmed.
            Return If(t.Rows.Count = 0, "", t.Rows(0)("LeyendaDefault").ToString.Trim)
        End Function
    End Class

End Namespace
