' LORVAVEX.MINETRA.CoreFoundation: the default books of the accounting modules (accounts, departments,
' balances, journal entries, banks, company, clients, suppliers), written from their callers.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports R = LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL

Namespace eBook.BusinessLayer.DefaultBooks

    ''' <summary>Chart of accounts (eCuentaContable). NivelSum 8 marks an account that takes entries; TipoCuenta is
    ''' 1 activo, 2 pasivo, 3 capital, 4 ingresos, 5 costos, 6 gastos, 8 orden; CveTipoCuenta is the caller's kind (C client, N other);
    ''' CategoriaCuenta is C for client and supplier accounts (entries by invoice), B for banks, N for the rest.</summary>
    Public Class CLS_CuentaContableBAL
        Inherits CLS_BookCatalogBAL
        Public Property ApplicationPath As String = ""
        Public Property HelperDataTable As DataTable

        ''' <summary>
        ''' Other book names let the same catalogue logic run on another account book; the instance
        ''' methods reach their table through HeaderTableName() and Rows, so they follow whichever
        ''' name is passed here.
        ''' </summary>
        Public Sub New(Optional ByVal bookName As String = "eCuentaContable")
            MyBase.New(bookName)
        End Sub

        Protected Overrides Function Fields() As CLS_Template_Field_Collection
            ' Each default row lines up in order with the first seven fields (CveCtaContable
            ' through Naturaleza). CveCuentaPadre holds the parent's key, which builds the account
            ' tree that obtieneSiguienteCtaDeMayor, VerifyCuentasContables and the tree
            ' configuration read.
            Return Coll(Fld("CveCtaContable", "CLAVE", 20, "Cuenta"), Fld("Descripcion", "TEXTO", 100), Fld("NivelSum", "NUMERO"), Fld("TipoCuenta", "TEXTO", 2), Fld("CveTipoCuenta", "CLAVE", 10),
                        Fld("CveCuentaPadre", "CLAVE", 20), Fld("Naturaleza", "TEXTO", 1), Fld("CodAgrupacionSAT", "TEXTO", 20), Fld("CodigoBancoSAT", "TEXTO", 10), Fld("Moneda", "TEXTO", 3),
                        Fld("CategoriaCuenta", "TEXTO", 1))
        End Function
        Protected Overrides Function DefaultRows() As Object()()
            ' Six root accounts, one per TipoCuenta 1 to 6, each at NivelSum 1 with no parent;
            ' there is no default root for TipoCuenta 8. Naturaleza is D for activo, costos and
            ' gastos and A for pasivo, capital and ingresos. Keys are ten digits, so the first
            ' child of 1000000000 is 1000000001, padded to ten digits.
            Return {New Object() {"1000000000", "ACTIVO", 1D, "1", "", "", "D"}, New Object() {"2000000000", "PASIVO", 1D, "2", "", "", "A"},
                    New Object() {"3000000000", "CAPITAL", 1D, "3", "", "", "A"}, New Object() {"4000000000", "INGRESOS", 1D, "4", "", "", "A"},
                    New Object() {"5000000000", "COSTOS", 1D, "5", "", "", "D"}, New Object() {"6000000000", "GASTOS", 1D, "6", "", "", "D"}}
        End Function

        Public Function GetCuentaFlujoBookStructure(ByVal assemblyName As String) As CLS_BookStructure
            ' Same three fields as FlujoBAL.Fields. This method returns the structure of
            ' eCuentaFlujo while FlujoBAL writes its default rows, so the two field lists must
            ' stay in step.
            Return Structure_(assemblyName, "eCuentaFlujo", "Cuentas de flujo", Coll(Fld("CveCtaFlujo", "CLAVE", 20), Fld("Descripcion", "TEXTO", 100), Fld("NivelSum", "NUMERO")))
        End Function
        Public Sub InsertaRegistrosDefaultFlujo()
            ' A separate catalogue object is used because the base class's default-row logic works
            ' on the book name it was built with; copying ConnectionString points it at the same
            ' database.
            Dim bal As New FlujoBAL With {.ConnectionString = ConnectionString}
            bal.InsertaRegistrosDefault()
        End Sub
        ''' <summary>
        ''' Private, so the flow catalogue can only be seeded through InsertaRegistrosDefaultFlujo;
        ''' it supplies only the book name, the fields and the two root rows.
        ''' </summary>
        Private Class FlujoBAL
            Inherits CLS_BookCatalogBAL
            Public Sub New()
                MyBase.New("eCuentaFlujo")
            End Sub
            Protected Overrides Function Fields() As CLS_Template_Field_Collection
                Return Coll(Fld("CveCtaFlujo", "CLAVE", 20), Fld("Descripcion", "TEXTO", 100), Fld("NivelSum", "NUMERO"))
            End Function
            Protected Overrides Function DefaultRows() As Object()()
                ' Two roots, inflows and outflows, both at summary level 1.
                Return {New Object() {"1", "ENTRADAS", 1D}, New Object() {"2", "SALIDAS", 1D}}
            End Function
        End Class

        ''' <summary>
        ''' prefix goes in front of the book name, so several relation books can coexist. The two
        ''' book names appear only in the title.
        ''' </summary>
        Public Function GetRelacionCuentaDeptoBookStructure(ByVal assemblyName As String, Optional ByVal prefix As String = "", Optional ByVal cuentaBook As String = "eCuentaContable", Optional ByVal deptoBook As String = "eDepartamentoContable") As CLS_BookStructure
            ' One document per account (header CveCtaContable, Descripcion) whose detail rows (table <name>_Det) are its departments.
            Dim s = Structure_(assemblyName, prefix & "eRelCuentaDepto", "Relación " & cuentaBook & "-" & deptoBook, Coll(Fld("CveCtaContable", "CLAVE", 20), Fld("Descripcion", "TEXTO", 100), Fld("CveDepartamento", "CLAVE", 20, , "D")))
            ' SaveRelacionCuentaDepto reads DetailTableName back to delete an account's
            ' departments, so the name must follow this pattern.
            s.Book.DetailTableName = s.Book.Name & "_Det"
            Return s
        End Function
        ''' <summary>Writes each row (CUENTA, DESCRIPCION and one Boolean column per department code) as the account's
        ''' document of the relation book, replacing the one it had; its True columns become the detail rows.</summary>
        Public Sub SaveRelacionCuentaDepto(ByVal rows As IEnumerable, ByVal relationBook As Object)
            ' Resolving the book gives the header and detail table names that both deletes use.
            Dim b = New eBOOK.DataLayer.CLS_Conf_Bloq With {.ConnectionString = ConnectionString}.GetBook(relationBook)
            ' Fails before touching any row, rather than skipping rows silently.
            If b Is Nothing Then Throw New Exception("No existe el book de relación cuenta-departamento.")
            ' Each row rewrites one account's document. An account with no document simply gets a
            ' new one, and when rows repeat a CUENTA only the last one written remains.
            For Each r As DataRow In rows
                Dim cta = r("CUENTA").ToString()
                ' Detail rows go first because they are found through their header's NUM_DOC.
                ' Deleting the header first would leave detail rows this query could no longer
                ' reach.
                Exec(ConnectionString, "DELETE FROM [" & b.DetailTableName & "] WHERE NUM_DOC IN (SELECT NUM_DOC FROM [" & b.HeaderTableName & "] WHERE CveCtaContable = @c)", "@c", cta)
                Exec(ConnectionString, "DELETE FROM [" & b.HeaderTableName & "] WHERE CveCtaContable = @c", "@c", cta)
                ' Every Boolean column set to True gives one detail row whose CveDepartamento is
                ' the column's name. DBNull and False are skipped, and non-Boolean columns such as
                ' CUENTA never qualify. Example: D10 = True, D20 = False, D30 = DBNull gives a
                ' single detail row for D10.
                Dim deptos = r.Table.Columns.Cast(Of DataColumn).Where(Function(c) c.DataType Is GetType(Boolean) AndAlso r(c) IsNot DBNull.Value AndAlso CBool(r(c))).
                    Select(Function(c) New List(Of CLS_FieldValues) From {New CLS_FieldValues("CveDepartamento", c.ColumnName)}).ToList()
                ' The header holds the account key and its description, which is "" when the table
                ' has no DESCRIPCION column. An account with no True column still gets a header
                ' with no detail rows.
                eBOOK.DataLayer.Functions.InsertinBook(b.Id, New List(Of CLS_FieldValues) From {New CLS_FieldValues("CveCtaContable", cta),
                    New CLS_FieldValues("Descripcion", If(r.Table.Columns.Contains("DESCRIPCION"), r("DESCRIPCION"), ""))}, deptos, ConnectionString)
            Next
        End Sub

        Public Function GetCuentaInfo(ByVal cveCtaContable As String) As CLS_CuentaContableInfo
            ' Exact key match; if several rows share the key, only the first returned is used.
            Dim dt = Rows("CveCtaContable = @c", , {"@c", cveCtaContable})
            ' Nothing marks an unknown key. Alta uses it to skip existing accounts, and
            ' AltaCuenta_Automatica uses it to detect a missing parent.
            If dt.Rows.Count = 0 Then Return Nothing
            Dim r = dt.Rows(0)
            ' Id is the document's NUM_DOC; only these five values are filled.
            Return New CLS_CuentaContableInfo With {.Id = ToInt(r("NUM_DOC")), .CveCtaContable = r("CveCtaContable").ToString(), .Descripcion = r("Descripcion").ToString(),
                .NivelSum = ToInt(r("NivelSum")), .CodigoBancoSAT = r("CodigoBancoSAT").ToString()}
        End Function
        Public Function GetCuentasContablesExt(ByVal orderField As String, ByVal filter As String) As DataTable
            ' An empty or Nothing filter returns the whole book; otherwise the match is on a
            ' prefix, so filter 11 returns 11, 1100000000, 1105000000 and so on. orderField is
            ' bracketed as a column name.
            Return Rows(If(String.IsNullOrEmpty(filter), "", "CveCtaContable LIKE @f"), "[" & orderField & "]", {"@f", filter & "%"})
        End Function
        Public Function GetCuentasNivelX(ByVal nivel As Integer) As DataTable
            ' Any level, ordered by key. GetCuentasNivel8 reads a raw table instead, so that it
            ' can target another book.
            Return Rows("NivelSum = @n", "CveCtaContable", {"@n", nivel})
        End Function
        ''' <summary>Level-8 accounts of the catalogue book given by id (this book when 0).</summary>
        Public Function GetCuentasNivel8(Optional ByVal bookId As Integer = 0) As DataTable
            ' A positive bookId reads that book's header table, so the same query can serve
            ' another chart of accounts; 0 or a negative id reads this book's own table.
            Dim t As String = If(bookId > 0, New eBOOK.DataLayer.CLS_Conf_Bloq With {.ConnectionString = ConnectionString}.GetBook(bookId).HeaderTableName, HeaderTableName())
            ' Only accounts that take entries (NivelSum 8), ordered by key.
            Return Table(ConnectionString, "SELECT * FROM [" & t & "] WHERE NivelSum = 8 ORDER BY CveCtaContable")
        End Function

        Public Shared Function GetHelp_Cuenta() As Integer
            Return eBook.DataLayer.CLS_TAB_EST.HelpOn("eCuentaContable-Cuenta", "Ayuda de cuentas contables", "eCuentaContable", "CveCtaContable", "Cuenta", "Descripcion", "Descripción")
        End Function
        ''' <summary>
        ''' Adds NivelSum as a column titled Nivel. AyudaCampo_CuentaNivel8 links the journal's
        ''' CveCtaContable field to this help.
        ''' </summary>
        Public Shared Function GetHelp_CuentaNivel8() As Integer
            Return eBook.DataLayer.CLS_TAB_EST.HelpOn("eCuentaContable-Nivel8", "Ayuda de cuentas de nivel 8", "eCuentaContable", "CveCtaContable", "Cuenta", "Descripcion", "Descripción", "NivelSum", "Nivel")
        End Function
        ''' <summary>
        ''' Adds TipoCuenta as a column titled Tipo. Each help has its own code, so all three can
        ''' coexist over the same book.
        ''' </summary>
        Public Shared Function GetHelp_CuentasCapitalNivel8() As Integer
            Return eBook.DataLayer.CLS_TAB_EST.HelpOn("eCuentaContable-CapitalNivel8", "Ayuda de cuentas de capital de nivel 8", "eCuentaContable", "CveCtaContable", "Cuenta", "Descripcion", "Descripción", "TipoCuenta", "Tipo")
        End Function

        ''' <summary>The next free sub-account of a parent account (last child + 1, or parent + 1).</summary>
        Public Function obtieneSiguienteCtaDeMayor(ByVal cveCtaMayor As String) As String
            ' The last child is the greatest key among the accounts whose CveCuentaPadre is the
            ' parent, compared as stored text.
            Dim last = Scalar(ConnectionString, "SELECT MAX(CveCtaContable) FROM [" & HeaderTableName() & "] WHERE CveCuentaPadre = @p", "@p", cveCtaMayor)
            ' Keys must be numeric text. Example: parent 1100000000 whose children end at
            ' 1100000003 yields 1100000004. With no child, Scalar gives Nothing and the result is
            ' the parent plus one, 1100000001.
            Dim n As Decimal = CDec(If(last Is Nothing, cveCtaMayor, last.ToString())) + 1D
            ' Format 0 drops decimals, and PadLeft restores leading zeros up to the parent's
            ' length, so parent 0100 gives 0101. A result longer than the parent is not cut.
            Return n.ToString("0").PadLeft(cveCtaMayor.Length, "0"c)
        End Function

        ''' <summary>Creates the account and writes its key into the column of the document numDoc; Nothing (and no key
        ''' written) when the key is already in the catalogue.</summary>
        Private Function Alta(ByVal data As CLS_BookDataset, ByVal numDoc As Integer, ByVal column As String, ByVal cve As String, ByVal nombre As String, ByVal tipo As String, ByVal padre As String, ByVal moneda As String) As String
            ' An existing key leaves both the catalogue and the document untouched.
            If GetCuentaInfo(cve) IsNot Nothing Then Return Nothing
            ' The new account inherits its parent's TipoCuenta; an unknown parent leaves it empty.
            Dim tipoCuenta = Scalar(ConnectionString, "SELECT TipoCuenta FROM [" & HeaderTableName() & "] WHERE CveCtaContable = @p", "@p", padre)
            ' Created at level 8 so it can take entries at once. The parent's level stays as it is
            ' until VerifyCuentasContables or the stored process recomputes levels.
            InsertRow("CveCtaContable", cve, "Descripcion", nombre, "NivelSum", 8D, "TipoCuenta", If(tipoCuenta, ""), "CveTipoCuenta", tipo, "CveCuentaPadre", padre, "Moneda", moneda)
            ' Runs only after InsertRow returns, so if the insert throws, no key is written into
            ' the document.
            SetCuenta(data, numDoc, column, cve)
            Return "Cuenta " & cve & " dada de alta."
        End Function
        ''' <summary>Creates the next sub-account of its parent (cveCuentaPadre when the catalogue holds it, else ctaMayor) for a
        ''' client/supplier and, when created, writes it into the document numDoc of the dataset's book (column CveCtaContable). Returns a message, or Nothing when no account was created.</summary>
        Public Function AltaCuenta_Automatica(ByVal data As CLS_BookDataset, ByVal ctaMayor As CLS_CuentaContableInfo, ByVal numDoc As Integer, ByVal nombre As String, ByVal razon As String, ByVal cveTipoCuenta As String, Optional ByVal cveCuentaPadre As String = "") As String
            ' The requested parent is used only when it is non-empty and present in the catalogue;
            ' otherwise the major account's key is the parent.
            Dim padre = If(String.IsNullOrEmpty(cveCuentaPadre) OrElse GetCuentaInfo(cveCuentaPadre) Is Nothing, ctaMayor.CveCtaContable, cveCuentaPadre)
            ' The description is razon when given, else nombre; the currency is MXN.
            Return Alta(data, numDoc, "CveCtaContable", obtieneSiguienteCtaDeMayor(padre), If(String.IsNullOrEmpty(razon), nombre, razon), cveTipoCuenta, padre, "MXN")
        End Function
        Public Function SOLBENO_AltaCuenta_Automatica_Dolares(ByVal data As CLS_BookDataset, ByVal cta As CLS_CuentaContableInfo, ByVal numDoc As Integer, ByVal nombre As String, ByVal razon As String, ByVal cveTipoCuenta As String) As String
            ' cta is the parent directly, with no fallback. The new key goes into CtaMonedaExtran,
            ' and the description takes the USD suffix with currency USD.
            Return Alta(data, numDoc, "CtaMonedaExtran", obtieneSiguienteCtaDeMayor(cta.CveCtaContable), If(String.IsNullOrEmpty(razon), nombre, razon) & " USD", cveTipoCuenta, cta.CveCtaContable, "USD")
        End Function
        Public Function SOLBENO_AltaCuenta_Automatica_CtaComplementaria(ByVal data As CLS_BookDataset, ByVal cta As CLS_CuentaContableInfo, ByVal numDoc As Integer, ByVal nombre As String, ByVal razon As String, ByVal cveTipoCuenta As String) As String
            ' Same as the USD variant, but the key goes into CtaComplementar, with suffix
            ' COMPLEMENTARIA and currency MXN.
            Return Alta(data, numDoc, "CtaComplementar", obtieneSiguienteCtaDeMayor(cta.CveCtaContable), If(String.IsNullOrEmpty(razon), nombre, razon) & " COMPLEMENTARIA", cveTipoCuenta, cta.CveCtaContable, "MXN")
        End Function
        Private Shared Sub SetCuenta(ByVal data As CLS_BookDataset, ByVal numDoc As Integer, ByVal column As String, ByVal cve As String)
            ' A missing dataset, header table or target column makes this a silent no-op, and Alta
            ' still reports the account as created.
            If data Is Nothing OrElse data.HeaderTable Is Nothing OrElse Not data.HeaderTable.Columns.Contains(column) Then Return
            ' Every header row of that document gets the key; numDoc is an Integer, so the filter
            ' text is plain digits.
            For Each r As DataRow In data.HeaderTable.Select("NUM_DOC = " & numDoc)
                r(column) = cve
            Next
            ' Writes the changed rows back through the dataset.
            data.Update()
        End Sub

        ''' <summary>Marks as level 8 every account that has no sub-accounts, and the others as summary (1).</summary>
        Public Sub VerifyCuentasContables()
            Dim t = HeaderTableName()
            ' Recomputes every row in one statement: a row that any row names as CveCuentaPadre
            ' becomes 1, and all others become 8. Example: 1100000000 with child 1100000001
            ' becomes 1, and the childless 1100000001 becomes 8. Levels set by hand are
            ' overwritten, including a default root with no children, which becomes 8.
            Exec(ConnectionString, String.Format("UPDATE [{0}] SET NivelSum = CASE WHEN EXISTS (SELECT 1 FROM [{0}] h WHERE h.CveCuentaPadre = [{0}].CveCtaContable) THEN 1 ELSE 8 END", t))
        End Sub

        Public Function GetOrCreateCuentaContableTreeConfig() As CLS_BookTreeStructCfgInfo
            ' Tree over key CveCtaContable, parent CveCuentaPadre and label Descripcion.
            Return InternalBooks.CLS_BookTreeStructCfg.GetOrCreate(BookName, "CveCtaContable", "CveCuentaPadre", "Descripcion", ConnectionString)
        End Function
        Public Function GetOrCreateCuentaFlujoTreeConfig() As CLS_BookTreeStructCfgInfo
            ' The flow catalogue has no parent column, so the parent field is empty.
            Return InternalBooks.CLS_BookTreeStructCfg.GetOrCreate("eCuentaFlujo", "CveCtaFlujo", "", "Descripcion", ConnectionString)
        End Function
        ''' <summary>The stored statement that recomputes NivelSum (see VerifyCuentasContables); returns its id.</summary>
        Public Function GetOrCreateActualizaNivelesProcess() As Integer
            Dim bal As New CLS_ProceduresDbBAL With {.ConnectionString = ConnectionString}
            ' Looked up by the fixed code eCuentaActualizaNiveles.
            Dim p = bal.GetEntityObjects("eCuentaActualizaNiveles")
            ' An existing process is returned as it is, so changing the statement text here does
            ' not reach databases that already hold it.
            If p IsNot Nothing AndAlso p.Id > 0 Then Return p.Id
            ' The table name is fixed at creation from this instance's HeaderTableName. The
            ' statement is the same as in VerifyCuentasContables, and the two must stay in step.
            Return bal.Save(New CLS_ProceduresDbInfo With {.Code = "eCuentaActualizaNiveles", .Name = "Actualiza niveles de cuentas",
                .StoredProcedure = String.Format("UPDATE [{0}] SET NivelSum = CASE WHEN EXISTS (SELECT 1 FROM [{0}] h WHERE h.CveCuentaPadre = [{0}].CveCtaContable) THEN 1 ELSE 8 END", HeaderTableName())})
        End Function

        ' Account ledgers: the entries of one account (and department) in a month or a year.
        Private Function Auxiliar(ByVal name As String, ByVal desc As String, ByVal cuentaBook As String, ByVal deptoBook As String, ByVal polizaBook As String, ByVal anual As Boolean, ByVal depto As Boolean) As CLS_ReportInfo
            Dim m As New eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = ConnectionString}
            ' Joins the journal to the catalogue for the description. LEFT OUTER keeps movements
            ' whose account is missing from the catalogue, with DescripcionCuenta NULL. Month and
            ' department filters are added only when requested, and the order by date then folio
            ' comes last.
            Dim sql = String.Format("SELECT p.*, c.Descripcion AS DescripcionCuenta FROM [{0}] p LEFT OUTER JOIN [{1}] c ON c.CveCtaContable = p.CveCtaContable WHERE p.CveCtaContable = @CUENTA AND p.AnioProceso = @ANIO", m.GetHeaderTableName(polizaBook), m.GetHeaderTableName(cuentaBook)) &
                If(anual, "", " AND p.MesProceso = @MES") & If(depto, " AND p.CveDepartamento = @DEPTO", "") & " ORDER BY p.FechaPoliza, p.FolioPoliza"
            ' The questions must match the parameters in sql: @CUENTA, with the account help, and
            ' @ANIO are always asked.
            Dim qs As New List(Of CLS_ReportQuestionInfo) From {R.Ask("@CUENTA", "Cuenta", "TEXTO", GetHelp_Cuenta()), R.Ask("@ANIO", "Año", "NUMERO")}
            If Not anual Then qs.Add(R.Ask("@MES", "Mes", "NUMERO"))
            ' The department question uses the help of the default department book,
            ' eDepartamentoContable.
            If depto Then qs.Add(R.Ask("@DEPTO", "Departamento", "TEXTO", New CLS_DepartamentoBAL().GetHelp_DepartamentoNivel8()))
            Return R.GetOrCreate(name, desc, sql, qs.ToArray())
        End Function
        ''' <summary>
        ''' The flag pairs (anual, depto) are: monthly False/False, annual True/False, monthly by
        ''' department False/True, annual by department True/True.
        ''' </summary>
        Public Function GetOrCreateAuxiliarMensualReport(ByVal name As String, ByVal cuentaBook As String, ByVal deptoBook As String, ByVal saldoBook As String, ByVal polizaBook As String) As CLS_ReportInfo
            Return Auxiliar(name, "Auxiliar de cuentas mensual", cuentaBook, deptoBook, polizaBook, False, False)
        End Function
        Public Function GetOrCreateAuxiliarAnualReport(ByVal name As String, ByVal cuentaBook As String, ByVal deptoBook As String, ByVal saldoBook As String, ByVal polizaBook As String) As CLS_ReportInfo
            Return Auxiliar(name, "Auxiliar de cuentas anual", cuentaBook, deptoBook, polizaBook, True, False)
        End Function
        Public Function GetOrCreateAuxiliarMensualDeptoReport(ByVal name As String, ByVal cuentaBook As String, ByVal deptoBook As String, ByVal saldoBook As String, ByVal polizaBook As String) As CLS_ReportInfo
            Return Auxiliar(name, "Auxiliar de cuentas por departamento", cuentaBook, deptoBook, polizaBook, False, True)
        End Function
        Public Function GetOrCreateAuxiliarAnualDeptoReport(ByVal name As String, ByVal cuentaBook As String, ByVal deptoBook As String, ByVal saldoBook As String, ByVal polizaBook As String) As CLS_ReportInfo
            Return Auxiliar(name, "Auxiliar anual de cuentas por departamento", cuentaBook, deptoBook, polizaBook, True, True)
        End Function
        ''' <summary>
        ''' Builds the same query and questions as the monthly department ledger; only the name and
        ''' title differ.
        ''' </summary>
        Public Function GetOrCreateAuxiliarMensualDeptoNivelReport(ByVal name As String, ByVal cuentaBook As String, ByVal deptoBook As String, ByVal saldoBook As String, ByVal polizaBook As String) As CLS_ReportInfo
            Return Auxiliar(name, "Auxiliar de cuentas por departamento y nivel", cuentaBook, deptoBook, polizaBook, False, True)
        End Function
        Public Function GetOrCreateAuxiliarAnualDeptoNivelReport(ByVal name As String, ByVal cuentaBook As String, ByVal deptoBook As String, ByVal saldoBook As String, ByVal polizaBook As String) As CLS_ReportInfo
            Return Auxiliar(name, "Auxiliar anual de cuentas por departamento y nivel", cuentaBook, deptoBook, polizaBook, True, True)
        End Function
    End Class

    ''' <summary>Departments (eDepartamentoContable).</summary>
    Public Class CLS_DepartamentoBAL
        Inherits CLS_BookCatalogBAL
        Public Sub New(Optional ByVal bookName As String = "eDepartamentoContable")
            MyBase.New(bookName)
        End Sub
        Protected Overrides Function Fields() As CLS_Template_Field_Collection
            ' The key column is named CveCtaContable like the accounts' and is labelled
            ' Departamento. CveDeptoPadre forms the department tree, and the default row fills the
            ' first four fields in order.
            Return Coll(Fld("CveCtaContable", "CLAVE", 20, "Departamento"), Fld("Descripcion", "TEXTO", 100), Fld("NivelSum", "NUMERO"), Fld("CveDeptoPadre", "CLAVE", 20), Fld("TipoCuenta", "TEXTO", 2), Fld("IdCuentaPadre", "NUMERO"))
        End Function
        Protected Overrides Function DefaultRows() As Object()()
            ' Key 0 at level 8 with no parent, so a movement without a real department can still
            ' name one from the level-8 help.
            Return {New Object() {"0", "SIN DEPARTAMENTO", 8D, ""}}
        End Function
        Public Function GetHelp_DepartamentoNivel8() As Integer
            ' Unlike the shared account helps, this one uses the instance's BookName, so the book
            ' follows the constructor while the help code stays fixed.
            Return eBook.DataLayer.CLS_TAB_EST.HelpOn("eDepartamentoContable-Nivel8", "Ayuda de departamentos de nivel 8", BookName, "CveCtaContable", "Departamento", "Descripcion", "Descripción", "NivelSum", "Nivel")
        End Function
        Public Function GetOrCreateDeptoContableTreeConfig() As CLS_BookTreeStructCfgInfo
            ' Tree over key CveCtaContable, parent CveDeptoPadre and label Descripcion.
            Return InternalBooks.CLS_BookTreeStructCfg.GetOrCreate(BookName, "CveCtaContable", "CveDeptoPadre", "Descripcion", ConnectionString)
        End Function
    End Class

    ''' <summary>Balances (eSaldo): one row per year (CveAnioEjer), kind (TipoInfo 1 = real), account and department with the
    ''' balance at the end of each month (Saldo00 = opening … Saldo12, Saldo13 = closing entries) and the month's net movement
    ''' (MovMes00–MovMes13); and the statements built on them.</summary>
    Public Class CLS_SaldoBAL
        Inherits CLS_BookCatalogBAL
        Public Sub New()
            MyBase.New("eSaldo")
        End Sub
        Protected Overrides Function Fields() As CLS_Template_Field_Collection
            ' Four key fields, then Saldo00 to Saldo13 and MovMes00 to MovMes13, 32 fields in all.
            ' Range(0, 14) gives 0 to 13, and format 00 gives the two-digit suffixes that ByMonth
            ' and Report rebuild.
            Dim f As New List(Of CLS_Template_Fields) From {Fld("CveAnioEjer", "NUMERO"), Fld("TipoInfo", "NUMERO"), Fld("CveCtaContable", "CLAVE", 20), Fld("CveDepartamento", "CLAVE", 20)}
            For Each p In {"Saldo", "MovMes"}
                f.AddRange(Enumerable.Range(0, 14).Select(Function(m) Fld(p & m.ToString("00"), "NUMERO")))
            Next
            Return Coll(f.ToArray())
        End Function
        ''' <summary>CASE over @MES picking column prefix + (month + offset), e.g. Saldo of the month before.</summary>
        Private Shared Function ByMonth(ByVal prefix As String, ByVal offset As Integer) As String
            ' Example: ByMonth("Saldo", -1) gives ISNULL(CASE @MES WHEN 1 THEN s.Saldo00 WHEN 2
            ' THEN s.Saldo01 … WHEN 12 THEN s.Saldo11 END, 0). Only months 1 to 12 have a branch,
            ' so any other @MES yields 0 through ISNULL.
            Return "ISNULL(CASE @MES " & String.Join(" ", Enumerable.Range(1, 12).Select(Function(m) String.Format("WHEN {0} THEN s.{1}{2:00}", m, prefix, m + offset))) & " END, 0)"
        End Function
        Private Function Report(ByVal name As String, ByVal desc As String, ByVal cuentaBook As String, ByVal saldoBook As String, ByVal where As String, ByVal mensual As Boolean, ByVal depto As Boolean, Optional ByVal type As CLS_ReportInfo.eReportType = CLS_ReportInfo.eReportType.SQL) As CLS_ReportInfo
            Dim m As New eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = ConnectionString}
            ' The procedure also takes department and level (EXECUTE USP_RPT_sinfEstadoDeResultados @MES, @YEAR, @DEPTO, NULL).
            Dim proc = type = CLS_ReportInfo.eReportType.StoredProcedure
            ' Only the stored-procedure variant adds these filters, and a NULL parameter turns its
            ' filter off. For example, @NIVEL 3 keeps accounts with NivelSum up to 3.
            If proc Then where &= " AND (@DEPTO IS NULL OR s.CveDepartamento = @DEPTO) AND (@NIVEL IS NULL OR c.NivelSum <= @NIVEL)"
            ' Monthly: opening is the previous month's Saldo (Saldo00 for month 1), movement is
            ' that month's MovMes, and closing is that month's Saldo. Annual: opening is Saldo00,
            ' movement is MovMes01 through MovMes12 added up, and closing is Saldo12, so MovMes00,
            ' MovMes13 and Saldo13 are left out.
            Dim cols = If(mensual, {ByMonth("Saldo", -1), ByMonth("MovMes", 0), ByMonth("Saldo", 0)},
                          {"ISNULL(s.Saldo00, 0)", String.Join(" + ", Enumerable.Range(1, 12).Select(Function(i) "ISNULL(s.MovMes" & i.ToString("00") & ", 0)")), "ISNULL(s.Saldo12, 0)"})
            ' Placeholders: 0 is the balance table, 1 the account table, 2 the extra WHERE text, 3
            ' and 4 add CveDepartamento to the select and group when reporting by department, and
            ' 5 to 7 are the three column expressions. Only real figures (TipoInfo 1) of @ANIO are
            ' used, summed to one line per account, or per account and department.
            Dim sql = String.Format("SELECT s.CveCtaContable, c.Descripcion, {3}SUM({5}) AS SaldoInicial, SUM({6}) AS Movimientos, SUM({7}) AS SaldoFinal " &
                "FROM [{0}] s INNER JOIN [{1}] c ON c.CveCtaContable = s.CveCtaContable WHERE s.CveAnioEjer = @ANIO AND s.TipoInfo = 1{2} GROUP BY s.CveCtaContable, c.Descripcion{4} ORDER BY s.CveCtaContable",
                m.GetHeaderTableName(saldoBook), m.GetHeaderTableName(cuentaBook), where, If(depto, "s.CveDepartamento, ", ""), If(depto, ", s.CveDepartamento", ""), cols(0), cols(1), cols(2))
            ' Month before year, as the callers give them (EXECUTE USP_RPT_sinfEstadoDeResultados @MES, @YEAR; the balance of the opening entry).
            Dim qs As New List(Of CLS_ReportQuestionInfo) From {R.Ask("@ANIO", "Año", "NUMERO")}
            If mensual Then qs.Insert(0, R.Ask("@MES", "Mes", "NUMERO"))
            ' Optional questions, so the user may leave them empty and the filters in the WHERE
            ' text are turned off.
            If proc Then qs.AddRange({R.Ask("@DEPTO", "Departamento", "CLAVE", obligatorio:=False), R.Ask("@NIVEL", "Nivel", "NUMERO", obligatorio:=False)})
            Return R.GetOrCreate(type, name, desc, sql, qs.ToArray())
        End Function
        Public Function GetOrCreateBalanzaComprobacionReport(ByVal name As String, ByVal cuentaBook As String, ByVal deptoBook As String, ByVal saldoBook As String, ByVal polizaBook As String) As CLS_ReportInfo
            ' Monthly trial balance over all account types.
            Return Report(name, "Balanza de comprobación", cuentaBook, saldoBook, "", True, False)
        End Function
        Public Function GetOrCreateBalanzaComprobacionAnualReport(ByVal name As String, ByVal cuentaBook As String, ByVal deptoBook As String, ByVal saldoBook As String, ByVal polizaBook As String) As CLS_ReportInfo
            ' Same query in its annual form, so no @MES question.
            Return Report(name, "Balanza de comprobación anual", cuentaBook, saldoBook, "", False, False)
        End Function
        Public Function GetOrCreateBalanceGeneralReport(ByVal name As String, ByVal cuentaBook As String, ByVal deptoBook As String, ByVal saldoBook As String, ByVal polizaBook As String) As CLS_ReportInfo
            ' Monthly balance sheet limited to activo, pasivo and capital accounts.
            Return Report(name, "Balance general", cuentaBook, saldoBook, " AND c.TipoCuenta IN ('1', '2', '3')", True, False)
        End Function
        Public Function GetOrCreateEstadoResultadosReport(ByVal name As String, ByVal cuentaBook As String, ByVal deptoBook As String, ByVal saldoBook As String, ByVal polizaBook As String) As CLS_ReportInfo
            ' Income statement over ingresos, costos and gastos; as a stored-procedure report it
            ' also asks the optional department and level.
            Return Report(name, "Estado de resultados", cuentaBook, saldoBook, " AND c.TipoCuenta IN ('4', '5', '6')", True, False, CLS_ReportInfo.eReportType.StoredProcedure)
        End Function
        Public Function GetOrCreateEstadoResultadosPorDeptoReport(ByVal name As String, ByVal cuentaBook As String, ByVal deptoBook As String, ByVal saldoBook As String, ByVal polizaBook As String) As CLS_ReportInfo
            ' Same account types grouped by department, as plain SQL with no optional questions.
            Return Report(name, "Estado de resultados por departamento", cuentaBook, saldoBook, " AND c.TipoCuenta IN ('4', '5', '6')", True, True)
        End Function
    End Class

    ''' <summary>Journal entries (ePoliza by default): one row per movement.</summary>
    Public Class CLS_PolizaBAL
        Inherits CLS_BookCatalogBAL
        Public Sub New(Optional ByVal bookName As String = "ePoliza")
            MyBase.New(bookName)
        End Sub
        Protected Overrides Function Fields() As CLS_Template_Field_Collection
            ' Each row is one movement. FolioPoliza groups an entry's movements within a month,
            ' which Save relies on, and Cargo and Credito are the two sides the summaries add up.
            Return Coll(Fld("FolioPoliza", "NUMERO"), Fld("NumPoliza", "NUMERO"), Fld("SerieReferencia", "TEXTO", 20), Fld("FechaPoliza", "FECHA"), Fld("AnioProceso", "NUMERO"), Fld("MesProceso", "NUMERO"),
                Fld("NumMovimiento", "NUMERO"), Fld("CveCtaContable", "CLAVE", 20), Fld("DescripCuenta", "TEXTO", 100), Fld("CveDepartamento", "CLAVE", 20), Fld("Cargo", "NUMERO"), Fld("Credito", "NUMERO"),
                Fld("TipoMovimiento", "CLAVE", 5), Fld("CveBusqueda1", "CLAVE", 20), Fld("CveBusqueda2", "CLAVE", 20), Fld("NumReferencia", "NUMERO"), Fld("ReferPoliza", "TEXTO", 100),
                Fld("ReferenciaMovto", "TEXTO", 200), Fld("FechaDocumento", "FECHA"), Fld("FechaMovto", "FECHA"), Fld("Estatus", "TEXTO", 1), Fld("EstatusDet", "NUMERO"), Fld("Moneda", "TEXTO", 3),
                Fld("Paridad", "NUMERO"), Fld("IdCapturaContable", "NUMERO"), Fld("CopaConceptoServicio", "TEXTO", 100), Fld("IdGuardata", "TEXTO", 50), Fld("UUIDxml", "TEXTO", 40),
                Fld("RFCxml", "TEXTO", 15), Fld("MontoXML", "NUMERO"), Fld("versPoliza", "TEXTO", 10), Fld("CveCtaFlujo", "CLAVE", 20),
                Fld("INV_IdSupplier", "NUMERO"), Fld("INV_TipoDoc", "TEXTO", 10), Fld("INV_NoDoc", "TEXTO", 50),
                Fld("CveFlujo", "CLAVE", 20), Fld("CveEmpresa", "TEXTO", 20), Fld("FolioPolizaOriginal", "NUMERO"), Fld("MesSinfExport", "NUMERO"), Fld("IdProcesoImportacion", "NUMERO"), Fld("IdGrupoXMLs", "NUMERO"))
        End Function

        ''' <summary>Writes the movements of one entry; returns the entry's folio.</summary>
        Public Function Save(ByVal movements As List(Of CLS_PolizaInfo), ByVal unused As Object) As Integer
            ' Stays 0 when the list is empty.
            Dim folio As Integer = 0
            ' Movements without a folio take the entry's next folio of their month.
            If movements.Count > 0 AndAlso movements(0).FolioPoliza = 0 Then
                Dim f = movements(0).FechaPoliza
                ' The year and month come from the first movement's FechaPoliza, not from its
                ' AnioProceso or MesProceso. Example: folios 1 to 7 already in that month give 8
                ' to every movement.
                Dim n = ToInt(Scalar(ConnectionString, "SELECT MAX(FolioPoliza) FROM [" & HeaderTableName() & "] WHERE AnioProceso = @a AND MesProceso = @m", "@a", f.Year, "@m", f.Month)) + 1
                movements.ForEach(Sub(m) m.FolioPoliza = n)
            End If
            For Each p In movements
                Dim v = Db.Values(p, Nothing)
                ' Dates become Fecha fields, strings String fields, and every other value Numeric.
                Dim l = v.Select(Function(kv) New CLS_FieldValues(kv.Key, kv.Value, If(TypeOf kv.Value Is Date, eBOOK.DataLayer.ModEnums.FieldType.Fecha,
                    If(TypeOf kv.Value Is String, eBOOK.DataLayer.ModEnums.FieldType.String, eBOOK.DataLayer.ModEnums.FieldType.Numeric)))).ToList()
                ' Unset dates (Date.MinValue) are dropped, so they are not written as that value.
                If p.FechaDocumento = Date.MinValue Then l.RemoveAll(Function(x) x.FieldName = "FechaDocumento")
                If p.FechaMovto = Date.MinValue Then l.RemoveAll(Function(x) x.FieldName = "FechaMovto")
                ' Each movement is inserted separately by book name with no detail rows; a failure
                ' midway leaves the earlier movements written.
                eBOOK.DataLayer.Functions.InsertinBook(BookName, l, Nothing, ConnectionString)
                ' The result is the last movement's folio, which equals every movement's when the
                ' folio was assigned above.
                folio = p.FolioPoliza
            Next
            Return folio
        End Function

        Public Sub AyudaCampo_CuentaNivel8()
            ' Links the journal's CveCtaContable field to the level-8 account help.
            LinkHelp("CveCtaContable", CLS_CuentaContableBAL.GetHelp_CuentaNivel8())
        End Sub
        Public Sub AyudaCampo_CuentaFlujoNivel8()
            LinkHelp("CveCtaFlujo", eBook.DataLayer.CLS_TAB_EST.HelpOn("eCuentaFlujo-Nivel8", "Ayuda de cuentas de flujo", "eCuentaFlujo", "CveCtaFlujo", "Cuenta", "Descripcion", "Descripción"))
        End Sub
        Public Sub AyudaCampo_DepartamentoNivel8()
            LinkHelp("CveDepartamento", New CLS_DepartamentoBAL().GetHelp_DepartamentoNivel8())
        End Sub
        Public Sub AyudaCampo_ClaveBusqueda()
            Dim h = eBook.DataLayer.CLS_TAB_EST.HelpOn("eClaveBusqueda", "Ayuda de claves de búsqueda", "eClaveBusqueda", "Clave", "Clave", "Descripcion", "Descripción")
            ' One help serves both search key fields.
            LinkHelp("CveBusqueda1", h) : LinkHelp("CveBusqueda2", h)
        End Sub
        Public Sub AyudaCampo_TipoMovimiento()
            LinkHelp("TipoMovimiento", eBook.DataLayer.CLS_TAB_EST.HelpOn("eTipoMovimientos", "Ayuda de tipos de movimiento", "eTipoMovimientos", "Clave", "Clave", "Descripcion", "Descripción"))
        End Sub
        Public Sub ImportacionDescripCuenta()
            ' Pairs this book's CveCtaContable and DescripCuenta with the catalogue
            ' eCuentaContable's CveCtaContable and Descripcion.
            ImportDescription("CveCtaContable", "DescripCuenta", "eCuentaContable", "CveCtaContable", "Descripcion")
        End Sub

        ''' <summary>The journal capture configuration of that key, created on this book when missing.</summary>
        Public Function GetOrCreateCapturaPoliza(ByVal key As String) As CLS_PolicyConfigInfo
            ' Looked up by Code in dbPolicyConfig, so repeated calls return the stored
            ' configuration and creation happens only once.
            Dim c = GetCapturaPolizaCxC_CxP(key)
            If c IsNot Nothing Then Return c
            ' BookId ties the new configuration to this book through its name.
            c = New CLS_PolicyConfigInfo With {.Code = key, .Name = "Captura de pólizas " & key, .BookId = New CLS_Book With {.ConnectionString = ConnectionString}.GetBookId(BookName)}
            Db.Save(ConnectionString, "dbPolicyConfig", c)
            Return c
        End Function
        Public Function GetCapturaPolizaCxC_CxP(ByVal key As String) As CLS_PolicyConfigInfo
            Return FindOne(Of CLS_PolicyConfigInfo)(ConnectionString, "dbPolicyConfig", "Code", key)
        End Function

        Private Function PorFecha(ByVal name As String, ByVal desc As String, ByVal polizaBook As String, ByVal cuentaBook As String, ByVal select_ As String, ByVal groupBy As String, Optional ByVal type As CLS_ReportInfo.eReportType = CLS_ReportInfo.eReportType.SQL) As CLS_ReportInfo
            Dim m As New eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim qs As New List(Of CLS_ReportQuestionInfo) From {R.Ask("@FECHAINI", "Fecha inicial", "FECHA"), R.Ask("@FECHAFIN", "Fecha final", "FECHA")}
            ' The procedure also takes entry type, one entry per page, folio range and entry number
            ' (EXECUTE USP_RPT_CXCPOLIZASXFECHA @INITIALDATE, @FINALDATE, NULL, NULL, NULL, NULL, NULL).
            If type = CLS_ReportInfo.eReportType.StoredProcedure Then
                ' The filters are put in front of the tail text, so they land inside WHERE before
                ' the ORDER BY or GROUP BY the tail carries. A NULL parameter turns its filter
                ' off.
                groupBy = " AND (@TIPOPOLIZA IS NULL OR p.CveBusqueda1 = @TIPOPOLIZA) AND (@FOLINICIAL IS NULL OR p.FolioPoliza >= @FOLINICIAL)" &
                    " AND (@FOLFINAL IS NULL OR p.FolioPoliza <= @FOLFINAL) AND (@NUMPOLIZA IS NULL OR p.NumPoliza >= @NUMPOLIZA)" & groupBy
                qs.AddRange({R.Ask("@TIPOPOLIZA", "Tipo de póliza", "CLAVE", obligatorio:=False), R.Ask("@POLIZAXHOJA", "Póliza por hoja", "CLAVE", obligatorio:=False), R.Ask("@FOLINICIAL", "Folio inicial", "NUMERO", obligatorio:=False),
                             R.Ask("@FOLFINAL", "Folio final", "NUMERO", obligatorio:=False), R.Ask("@NUMPOLIZA", "Número de póliza", "NUMERO", obligatorio:=False)})
            End If
            ' Placeholders: 0 is the journal table, 1 the account table, 2 the select list and 3
            ' the tail. BETWEEN includes both end dates.
            Dim sql = String.Format("SELECT {2} FROM [{0}] p LEFT OUTER JOIN [{1}] c ON c.CveCtaContable = p.CveCtaContable WHERE p.FechaPoliza BETWEEN @FECHAINI AND @FECHAFIN{3}",
                m.GetHeaderTableName(polizaBook), m.GetHeaderTableName(cuentaBook), select_, groupBy)
            Return R.GetOrCreate(type, name, desc, sql, qs.ToArray())
        End Function
        Public Function GetOrCreatePolizasPorFechaReport(ByVal name As String, ByVal polizaBook As String, ByVal cuentaBook As String, ByVal deptoBook As String, ByVal polizaBook2 As String, ByVal claveBook As String) As CLS_ReportInfo
            ' Full detail ordered by date, folio and movement, as a stored-procedure report with
            ' the optional questions.
            Return PorFecha(name, "Pólizas por fecha", polizaBook, cuentaBook, "p.*, c.Descripcion AS DescripcionCuenta", " ORDER BY p.FechaPoliza, p.FolioPoliza, p.NumMovimiento", CLS_ReportInfo.eReportType.StoredProcedure)
        End Function
        Public Function GetOrCreatePolizasPorFechaResumenDeptoReport(ByVal name As String, ByVal polizaBook As String, ByVal cuentaBook As String, ByVal deptoBook As String, ByVal polizaBook2 As String, ByVal claveBook As String) As CLS_ReportInfo
            ' Sums Cargo and Credito per account and department; as plain SQL it asks only the
            ' date range.
            Return PorFecha(name, "Pólizas por fecha resumidas por departamento", polizaBook, cuentaBook, "p.CveCtaContable, c.Descripcion, p.CveDepartamento, SUM(p.Cargo) AS Cargo, SUM(p.Credito) AS Credito",
                " GROUP BY p.CveCtaContable, c.Descripcion, p.CveDepartamento ORDER BY p.CveCtaContable")
        End Function
        ''' <summary>The summary by account of the entries of the report detailId.</summary>
        Public Function GetOrCreatePolizasPorFechaResumidoReport(ByVal name As String, ByVal detailId As Integer) As CLS_ReportInfo
            ' Reads this book against the default catalogue eCuentaContable and sums by account.
            Return PorFecha(name, "Pólizas por fecha resumidas", BookName, "eCuentaContable", "p.CveCtaContable, c.Descripcion, SUM(p.Cargo) AS Cargo, SUM(p.Credito) AS Credito",
                " GROUP BY p.CveCtaContable, c.Descripcion ORDER BY p.CveCtaContable")
        End Function
    End Class

    Public Class CLS_BankBAL
        Inherits CLS_BookCatalogBAL
        Public Sub New()
            MyBase.New("eBanco")
        End Sub
        Protected Overrides Function Fields() As CLS_Template_Field_Collection
            Return Coll(Fld("CodigoBancoSAT", "CLAVE", 10, "Clave SAT"), Fld("NombreCorto", "TEXTO", 50), Fld("RazonSocial", "TEXTO", 150))
        End Function
        ''' <summary>Banks of the SAT catalogue.</summary>
        Protected Overrides Function DefaultRows() As Object()()
            ' Keys are three-digit text codes, kept as strings so their leading zeros stay.
            Return {New Object() {"002", "BANAMEX", "Banco Nacional de México, S.A."}, New Object() {"012", "BBVA BANCOMER", "BBVA Bancomer, S.A."},
                    New Object() {"014", "SANTANDER", "Banco Santander (México), S.A."}, New Object() {"021", "HSBC", "HSBC México, S.A."},
                    New Object() {"030", "BAJIO", "Banco del Bajío, S.A."}, New Object() {"036", "INBURSA", "Banco Inbursa, S.A."},
                    New Object() {"044", "SCOTIABANK", "Scotiabank Inverlat, S.A."}, New Object() {"072", "BANORTE", "Banco Mercantil del Norte, S.A."}}
        End Function
    End Class

    ''' <summary>The company's own data (eFact_CompanyInfo, one row: the book name its callers look up).</summary>
    Public Class CLS_CompaniaBAL
        Inherits CLS_BookCatalogBAL
        Public Sub New()
            MyBase.New("eFact_CompanyInfo")
        End Sub
        Protected Overrides Function Fields() As CLS_Template_Field_Collection
            Return Coll(Fld("RazonSocial", "TEXTO", 200), Fld("NombreComercial", "TEXTO", 200), Fld("Rfc", "CLAVE", 15), Fld("Calle", "TEXTO", 100), Fld("CodigoPostal", "TEXTO", 10), Fld("RegimenFiscal", "TEXTO", 100))
        End Function
        Public Function GetCompanyInfoBookStructure(ByVal assemblyName As String) As CLS_BookStructure
            Return GetBookStructure(assemblyName)
        End Function
        Public Function GetCompaniaInfo() As CLS_CompaniaInfo
            ' Only the first row is read; an empty book gives Nothing, and Calle is not copied
            ' into the result.
            Dim dt = Rows()
            If dt.Rows.Count = 0 Then Return Nothing
            Return New CLS_CompaniaInfo With {.Id = ToInt(dt.Rows(0)("NUM_DOC")), .RazonSocial = dt.Rows(0)("RazonSocial").ToString(), .NombreComercial = dt.Rows(0)("NombreComercial").ToString(), .Rfc = dt.Rows(0)("Rfc").ToString(),
                .RegimenFiscal = dt.Rows(0)("RegimenFiscal").ToString(), .CodigoPostal = dt.Rows(0)("CodigoPostal").ToString()}
        End Function
    End Class

    Public Class CLS_SupplierBAL
        Inherits CLS_BookCatalogBAL
        Public Sub New()
            MyBase.New("eSupplier")
        End Sub
        Protected Overrides Function Fields() As CLS_Template_Field_Collection
            Return Coll(Fld("Codigo", "CLAVE", 20), Fld("RazonSocial", "TEXTO", 200), Fld("NombreComercial", "TEXTO", 200), Fld("RFC", "CLAVE", 15), Fld("CveCtaContable", "CLAVE", 20), Fld("Email", "TEXTO", 200), Fld("DiasCredito", "NUMERO"),
                        Fld("DescCtaContable", "TEXTO", 100), Fld("cxpFormaPago", "CLAVE", 20), Fld("CveFlujoPagosProv", "CLAVE", 20))
        End Function
        Public Function GetBookStructureSupplierUsers(ByVal assemblyName As String) As CLS_BookStructure
            ' A separate book keyed by supplier code, holding that supplier's users.
            Return Structure_(assemblyName, "eSupplierUsers", "Usuarios de proveedores", Coll(Fld("CodigoProveedor", "CLAVE", 20), Fld("Usuario", "TEXTO", 50), Fld("Email", "TEXTO", 200)))
        End Function
        ''' <summary>The supplier with that NUM_DOC (empty when there is none).</summary>
        Public Function GetSupplier(ByVal code As Integer) As CLS_SupplierInfo
            ' Looked up by document number, not by the Codigo field.
            Dim dt = Rows("NUM_DOC = @c", , {"@c", code})
            ' An unknown id gives an empty object rather than Nothing.
            If dt.Rows.Count = 0 Then Return New CLS_SupplierInfo
            Dim s = Fill(Of CLS_SupplierInfo)(dt.Rows(0))
            ' Id is the number asked for, set after Fill.
            s.Id = code
            Return s
        End Function
        Public Function GetOrCreateDefaultIntegrador() As CLS_IntegradorConfigInfo
            ' Integrator configuration eIntegradorProveedores over this book, created when
            ' missing.
            Return CLS_IntegradorConfigBAL.GetOrCreate("eIntegradorProveedores", BookName, ConnectionString)
        End Function
    End Class

    ''' <summary>Clients (eClient).</summary>
    Public Class Client
        Inherits CLS_BookCatalogBAL
        Public Sub New()
            MyBase.New("eClient")
        End Sub
        Public Shared Function ClientsFieldCollection() As CLS_Template_Field_Collection
            ' Shared, so the client field list can be read without an instance; Fields returns the
            ' same list.
            Return Coll(Fld("RFC", "CLAVE", 15), Fld("RazonSocial", "TEXTO", 200), Fld("NombreComercial", "TEXTO", 200), Fld("Calle", "TEXTO", 100), Fld("NoExterior", "TEXTO", 20),
                Fld("NoInterior", "TEXTO", 20), Fld("Colonia", "TEXTO", 100), Fld("Localidad", "TEXTO", 100), Fld("Municipio", "TEXTO", 100), Fld("Estado", "TEXTO", 100),
                Fld("Pais", "TEXTO", 100), Fld("CodigoPostal", "TEXTO", 10), Fld("Email", "TEXTO", 200), Fld("CveCtaContable", "CLAVE", 20))
        End Function
        Protected Overrides Function Fields() As CLS_Template_Field_Collection
            Return ClientsFieldCollection()
        End Function
        Public Function GetClientsBookStructure(ByVal assemblyName As String) As CLS_BookStructure
            Return GetBookStructure(assemblyName)
        End Function
        ''' <summary>The client with that NUM_DOC when id is given, else the one with that RFC.</summary>
        Public Function GetClient(ByVal rfc As String, Optional ByVal id As Integer = 0) As eBOOK.EntityObjects.DefaultBooks.CLS_ClientInfo
            ' A positive id takes precedence and rfc is then ignored; otherwise the first row with
            ' that RFC is used.
            Dim dt = If(id > 0, Rows("NUM_DOC = @i", , {"@i", id}), Rows("RFC = @r", , {"@r", rfc}))
            If dt.Rows.Count = 0 Then Return Nothing
            Return New eBook.DataLayer.DefaultBooks.CLS_ClientDAL().GetClient(dt.Rows(0))
        End Function
        ''' <summary>Inserts the client or updates the one with the same RFC; returns its NUM_DOC.</summary>
        Public Function Save(ByVal client As eBOOK.EntityObjects.DefaultBooks.CLS_ClientInfo) As Integer
            ' Id is left out, so it is never written as a column.
            Dim l = Db.Values(client, Nothing).Where(Function(kv) kv.Key <> "Id").Select(Function(kv) New CLS_FieldValues(kv.Key, kv.Value)).ToList()
            ' Matching is by RFC alone: an existing client with that RFC is updated in place, even
            ' when client.Id names another document.
            Dim same = GetClient(client.RFC)
            If same IsNot Nothing Then
                eBOOK.DataLayer.Functions.UpdateinBook(BookName, l, Nothing, same.Id, ConnectionString)
                Return same.Id
            End If
            ' The value InsertinBook returns is handed back as the new client's NUM_DOC.
            Return eBOOK.DataLayer.Functions.InsertinBook(BookName, l, Nothing, ConnectionString)
        End Function
        Public Shared Function GetOrCreateRFCHelp() As Integer
            ' Keyed by RFC and also shows the business name, account and email.
            Return eBook.DataLayer.CLS_TAB_EST.HelpOn("eClient-RFC", "Ayuda de clientes", "eClient", "RFC", "RFC", "RazonSocial", "Razón social", "CveCtaContable", "Cuenta", "Email", "Email")
        End Function
        Public Function GetOrCreateDefaultIntegrador() As CLS_IntegradorConfigInfo
            Return CLS_IntegradorConfigBAL.GetOrCreate("eIntegradorClientes", BookName, ConnectionString)
        End Function
        ''' <summary>The follow-up agenda of client collections.</summary>
        Public Function GetOrCreateDefaultSchedule() As CLS_ScheduleConfigInfo
            Dim bal As New CLS_ScheduleConfigBAL With {.ConnectionString = ConnectionString}
            ' Looked up by its fixed code, so it is created only once.
            Dim s = bal.GetScheduleConfig("eClient-Agenda")
            If s IsNot Nothing Then Return s
            ' The new agenda is public, belongs to this book, and uses the RFC help as its first
            ' help.
            s = New CLS_ScheduleConfigInfo With {.Code = "eClient-Agenda", .Name = "Agenda de clientes", .Description = "Agenda de clientes",
                .BookId = New CLS_Book With {.ConnectionString = ConnectionString}.GetBookId(BookName), .Help1Id = GetOrCreateRFCHelp(), .IsPublic = True}
            ' Id comes from Save, so the returned object can be used as stored.
            s.Id = bal.Save(s)
            Return s
        End Function
    End Class

    ''' <summary>Countries and states: helps over the SAT catalogues kept as books.</summary>
    Public Class Country
        Public Shared Function GetOrCreateHelp() As Integer
            ' Help over ePais, keyed by Clave with the description shown as País.
            Return eBook.DataLayer.CLS_TAB_EST.HelpOn("ePais", "Ayuda de países", "ePais", "Clave", "Clave", "Descripcion", "País")
        End Function
    End Class
    Public Class State
        Public Shared Function GetOrCreateHelp() As Integer
            ' Help over eEstado, keyed by Clave with the description shown as Estado.
            Return eBook.DataLayer.CLS_TAB_EST.HelpOn("eEstado", "Ayuda de estados", "eEstado", "Clave", "Clave", "Descripcion", "Estado")
        End Function
    End Class
End Namespace

Namespace eBOOK.BusinessLayer.DefaultBooks
    Public Class CLS_ProductBAL
        Inherits CLS_BookCatalogBAL
        Public Sub New()
            MyBase.New("eProduct")
        End Sub
        Protected Overrides Function Fields() As CLS_Template_Field_Collection
            ' Clave is the key the posting jobs look products up by; the account/department fields under the names their callers read
            Return Coll(Fld("Code", "CLAVE", 50), Fld("Name", "TEXTO", 200), Fld("Description", "TEXTO", 500), Fld("Clave", "CLAVE", 50), Fld("Descripcion", "TEXTO", 500),
                        Fld("CveCtaContable", "CLAVE", 20, "Cuenta"), Fld("CveDepto", "CLAVE", 20), Fld("Departamento", "CLAVE", 20), Fld("CveDeptoContable", "CLAVE", 20))
        End Function
        ''' <summary>Inserts the product or updates the one with the same Code.</summary>
        Public Function Save(ByVal product As eBOOK.EntityObjects.DefaultBooks.CLS_ProductInfo) As Integer
            ' Code is written to both Code and Clave so lookups by either key agree; the account
            ' and department fields are not among the values saved.
            Dim l = New List(Of CLS_FieldValues) From {New CLS_FieldValues("Code", product.Code), New CLS_FieldValues("Clave", product.Code), New CLS_FieldValues("Name", product.Name), New CLS_FieldValues("Description", product.Description)}
            ' Matching is by Code; the first matching document is updated and its NUM_DOC
            ' returned.
            Dim dt = Rows("Code = @c", , {"@c", product.Code})
            If dt.Rows.Count > 0 Then
                eBOOK.DataLayer.Functions.UpdateinBook(BookName, l, Nothing, ToInt(dt.Rows(0)("NUM_DOC")), ConnectionString)
                Return ToInt(dt.Rows(0)("NUM_DOC"))
            End If
            Return eBOOK.DataLayer.Functions.InsertinBook(BookName, l, Nothing, ConnectionString)
        End Function
    End Class
End Namespace

Namespace eBook.DataLayer.DefaultBooks
    Public Class CLS_ClientDAL
        ''' <summary>The client of a row of book eClient (Id is its NUM_DOC).</summary>
        Public Function GetClient(ByVal row As DataRow) As eBOOK.EntityObjects.DefaultBooks.CLS_ClientInfo
            ' Fills the client's properties from the row's columns.
            Dim c = Fill(Of eBOOK.EntityObjects.DefaultBooks.CLS_ClientInfo)(row)
            ' Id is taken from NUM_DOC, which Client.Save and GetClient rely on.
            c.Id = ToInt(row("NUM_DOC"))
            Return c
        End Function
    End Class
End Namespace
