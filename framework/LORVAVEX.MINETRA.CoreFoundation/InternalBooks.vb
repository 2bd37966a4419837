' LORVAVEX.MINETRA.CoreFoundation: internal books (small catalogues) and the configuration objects of
' the modules (accounting systems, captures, agendas, semaphores, subsets, buttons...), from the callers.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks

Namespace eBook.BusinessLayer.InternalBooks

    ''' <summary>
    ''' Catalogue of years whose default rows are computed from the clock, so the default list grows
    ''' by one each calendar year.
    ''' </summary>
    Public Class CLS_AniosBAL
        Inherits CLS_BookCatalogBAL
        Public Sub New()
            MyBase.New("Anios")
        End Sub
        Protected Overrides Function Fields() As CLS_Template_Field_Collection
            ' The third argument is left out, so NumeroAnio takes Fld's default for it, while the
            ' key and text fields elsewhere pass a length.
            Return Coll(Fld("NumeroAnio", "NUMERO", , "Año"))
        End Function
        ''' <summary>The years from 2000 to next year.</summary>
        Protected Overrides Function DefaultRows() As Object()()
            ' Enumerable.Range(start, count) yields count values from start. With the current year
            ' Y the count is Y - 1998, so the last value is 2000 + (Y - 1998) - 1 = Y + 1. Each
            ' year becomes a one-value row and is passed as Decimal through CDec, the same form
            ' CLS_MesesBAL uses for its NUMERO month numbers.
            Return Enumerable.Range(2000, Date.Today.Year - 1998).Select(Function(y) New Object() {CDec(y)}).ToArray()
        End Function
    End Class

    Public Class CLS_MesesBAL
        Inherits CLS_BookCatalogBAL
        Public Sub New()
            MyBase.New("Meses")
        End Sub
        Protected Overrides Function Fields() As CLS_Template_Field_Collection
            ' Two columns per row: the month number, then a name of up to 20 characters.
            ' DefaultRows() fills them in that order.
            Return Coll(Fld("NumeroMes", "NUMERO", , "Mes"), Fld("NombreMes", "TEXTO", 20, "Nombre"))
        End Function
        Protected Overrides Function DefaultRows() As Object()()
            ' Month names come from the fixed es-MX culture, not from the current thread culture,
            ' so the stored names are the same on any machine.
            Dim es = Globalization.CultureInfo.GetCultureInfo("es-MX").DateTimeFormat
            ' Each of the twelve rows is {month number as Decimal, month name upper-cased with
            ' invariant rules}. Month 1 becomes {1D, the es-MX name of the first month in
            ' capitals}.
            Return Enumerable.Range(1, 12).Select(Function(m) New Object() {CDec(m), es.GetMonthName(m).ToUpperInvariant()}).ToArray()
        End Function
    End Class

    ''' <summary>Search keys of journal movements (eClaveBusqueda).</summary>
    Public Class CLS_ClaveBusquedaBAL
        Inherits CLS_BookCatalogBAL
        Public Sub New()
            MyBase.New("eClaveBusqueda")
        End Sub
        Protected Overrides Function Fields() As CLS_Template_Field_Collection
            ' Clave holds up to 20 characters and Descripcion up to 100. The default keys below
            ' run from 2 to 7 characters.
            Return Coll(Fld("Clave", "CLAVE", 20), Fld("Descripcion", "TEXTO", 100))
        End Function
        Protected Overrides Function DefaultRows() As Object()()
            ' Each inner array gives one value per field, in the order Fields() declares them: key
            ' first, description second.
            Return {New Object() {"FAC", "FACTURA"}, New Object() {"FACPROV", "FACTURA DE PROVEEDOR"}, New Object() {"PAG", "PAGO"}, New Object() {"CHE", "CHEQUE"}, New Object() {"NC", "NOTA DE CRÉDITO"}}
        End Function
    End Class

    ''' <summary>Kinds of journal movement (eTipoMovimientos).</summary>
    Public Class CLS_TipoMovimientosBAL
        Inherits CLS_BookCatalogBAL
        Public Sub New()
            MyBase.New("eTipoMovimientos")
        End Sub
        Protected Overrides Function Fields() As CLS_Template_Field_Collection
            ' Clave is limited to 5 characters, and each default key below is a single letter.
            Return Coll(Fld("Clave", "CLAVE", 5), Fld("Descripcion", "TEXTO", 100))
        End Function
        Protected Overrides Function DefaultRows() As Object()()
            Return {New Object() {"F", "FACTURA"}, New Object() {"P", "PAGO"}, New Object() {"C", "CHEQUE"}, New Object() {"D", "DIARIO"}, New Object() {"I", "INGRESO"}, New Object() {"E", "EGRESO"}}
        End Function
    End Class

    ''' <summary>Account types (eTiposDeCuenta).</summary>
    Public Class CLS_TiposDeCuentaBAL
        Inherits CLS_BookCatalogBAL
        Public Sub New()
            MyBase.New("eTiposDeCuenta")
        End Sub
        Protected Overrides Function Fields() As CLS_Template_Field_Collection
            ' Three columns per account type; Naturaleza is limited to one character.
            Return Coll(Fld("CveTipoCuenta", "CLAVE", 10), Fld("Descripcion", "TEXTO", 100), Fld("Naturaleza", "TEXTO", 1))
        End Function
        Protected Overrides Function DefaultRows() As Object()()
            ' Seven rows of {key, description, Naturaleza}. The keys are strings, matching the
            ' CLAVE field, and each Naturaleza value is "D" or "A", within its one-character
            ' limit.
            Return {New Object() {"1", "ACTIVO", "D"}, New Object() {"2", "PASIVO", "A"}, New Object() {"3", "CAPITAL", "A"}, New Object() {"4", "INGRESOS", "A"}, New Object() {"5", "COSTOS", "D"}, New Object() {"6", "GASTOS", "D"}, New Object() {"8", "ORDEN", "D"}}
        End Function
    End Class

    ''' <summary>Virtual departments that group real ones (eDepartamentosVirtual).</summary>
    Public Class CLS_DepartamentosVirtualBAL
        Inherits CLS_BookCatalogBAL
        Public Sub New()
            MyBase.New("eDepartamentosVirtual")
        End Sub
        Protected Overrides Function Fields() As CLS_Template_Field_Collection
            ' Each row carries both the virtual department's key and description and a real
            ' department's key and description. ImportacionDescripDepto is what fills
            ' DescripDepto.
            Return Coll(Fld("CveDeptoVirtual", "CLAVE", 20), Fld("Descripcion", "TEXTO", 100), Fld("CveDepartamento", "CLAVE", 20), Fld("DescripDepto", "TEXTO", 100))
        End Function
        Public Sub AyudaCampo_DepartamentoNivel8()
            ' The help (pick list) of the CveDepartamento field is tied to the level-8 department
            ' help built by a new CLS_DepartamentoBAL.
            LinkHelp("CveDepartamento", New DefaultBooks.CLS_DepartamentoBAL().GetHelp_DepartamentoNivel8())
        End Sub
        Public Sub ImportacionDescripDepto()
            ' Passes the key field CveDepartamento, the field to fill (DescripDepto), and the book
            ' eDepartamentoContable with its key column CveCtaContable and its Descripcion column
            ' to the inherited ImportDescription.
            ImportDescription("CveDepartamento", "DescripDepto", "eDepartamentoContable", "CveCtaContable", "Descripcion")
        End Sub
    End Class

    ''' <summary>The system agenda (Agenda_Sistema): the follow-ups that schedule configurations write; every installer makes it.</summary>
    Friend Class CLS_AgendaSistema
        Inherits CLS_BookCatalogBAL
        Public Sub New()
            MyBase.New("Agenda_Sistema")
        End Sub
        Protected Overrides Function Fields() As CLS_Template_Field_Collection
            ' Fields of a follow-up: date, title, description up to 2000 characters, user, a
            ' one-character status and an account key. The class overrides no DefaultRows, so it
            ' supplies no default rows of its own.
            Return Coll(Fld("Fecha", "FECHA"), Fld("Titulo", "TEXTO", 200), Fld("Descripcion", "TEXTO", 2000), Fld("Usuario", "TEXTO", 50), Fld("Estatus", "TEXTO", 1), Fld("CveCtaContable", "CLAVE", 20))
        End Function
    End Class

    Public Class CLS_EjerciciosBAL
        Inherits CLS_BookCatalogBAL
        Public Sub New()
            MyBase.New("eEjercicios")
        End Sub
        Protected Overrides Function Fields() As CLS_Template_Field_Collection
            ' A year number, two dates and a SINO flag. With no DefaultRows override, the class
            ' lists no rows of its own.
            Return Coll(Fld("Ejercicio", "NUMERO"), Fld("FechaInicial", "FECHA"), Fld("FechaFinal", "FECHA"), Fld("Cerrado", "SINO"))
        End Function
    End Class

    ''' <summary>Companies whose books are consolidated (EmpresasConsolida: a row per member company, a "True" column per consolidating company, the month last sent).</summary>
    Public Class CLS_EmpresasConsolidaBAL
        Inherits CLS_BookCatalogBAL
        Public Sub New()
            MyBase.New("EmpresasConsolida")
        End Sub
        Protected Overrides Function Fields() As CLS_Template_Field_Collection
            ' Nine fields per member company: its key and name, four text fields for reaching its
            ' database (server, database, user, password), and three Consolida* columns, two
            ' numeric and one text of up to 20 characters.
            Return Coll(Fld("ClaveSINF", "CLAVE", 20), Fld("Nombre", "TEXTO", 200), Fld("Servidor", "TEXTO", 100), Fld("BaseDatos", "TEXTO", 100), Fld("Usuario", "TEXTO", 50), Fld("Password", "TEXTO", 50),
                        Fld("ConsolidaMesNum", "NUMERO"), Fld("ConsolidaMesEnv", "TEXTO", 20), Fld("ConsolidaAnioEn", "NUMERO"))
        End Function
    End Class

    ' ---- configuration objects, one base table each (see Schema.sql) ----

    Public Class CLS_AccountingSystemBAL
        Inherits CLS_BaseDataObject
        Public Function GetEntityObjects(ByVal code As String) As CLS_AccountingSystemInfo
            ' Returns the single row of dbAccountingSystem whose Clave equals code. Callers treat
            ' a Nothing result as no match, as the GetOrCreate methods below do.
            Return FindOne(Of CLS_AccountingSystemInfo)(ConnectionString, "dbAccountingSystem", "Clave", code)
        End Function
        Public Function Save(ByVal info As CLS_AccountingSystemInfo) As Integer
            ' Db.Save's Integer is the saved row's id, the value CLS_SubSet.Save uses as the
            ' SubsetId of its process rows.
            Return Db.Save(ConnectionString, "dbAccountingSystem", info)
        End Function
        Public Function GetSimpleHelpTable() As DataTable
            ' Every column of every accounting system, in Id order.
            Return Table(ConnectionString, "SELECT * FROM dbAccountingSystem ORDER BY Id")
        End Function
    End Class

    ''' <summary>Tree views of books: key field, parent field and text field.</summary>
    Public Class CLS_BookTreeStructCfg
        Inherits CLS_BaseDataObject
        Public Function GetEntityObject(ByVal idOrCode As Object) As CLS_BookTreeStructCfgInfo
            ' A String that is not numeric is taken as a Code. Everything else goes through CInt
            ' and is matched against Id, so "12" and 12 both find Id 12, and "CTAS" finds Code
            ' CTAS. Nothing is not a String, so it becomes CInt(Nothing) = 0.
            If TypeOf idOrCode Is String AndAlso Not IsNumeric(idOrCode) Then Return FindOne(Of CLS_BookTreeStructCfgInfo)(ConnectionString, "dbBookTreeStructCfg", "Code", idOrCode)
            Return FindOne(Of CLS_BookTreeStructCfgInfo)(ConnectionString, "dbBookTreeStructCfg", "Id", CInt(idOrCode))
        End Function
        ''' <summary>
        ''' Shared, with an explicit connection string cs, because there is no instance to carry
        ''' ConnectionString. The book name doubles as the configuration's Code.
        ''' </summary>
        Friend Shared Function GetOrCreate(ByVal bookName As String, ByVal keyField As String, ByVal parentField As String, ByVal textField As String, ByVal cs As String) As CLS_BookTreeStructCfgInfo
            Dim t = FindOne(Of CLS_BookTreeStructCfgInfo)(cs, "dbBookTreeStructCfg", "Code", bookName)
            ' An existing configuration is returned as stored: the key, parent and text fields
            ' passed in are not applied to it.
            If t IsNot Nothing Then Return t
            ' The BookId of a new configuration is resolved by book name through CLS_Book on the
            ' same connection cs.
            t = New CLS_BookTreeStructCfgInfo With {.Code = bookName, .BookId = New CLS_Book With {.ConnectionString = cs}.GetBookId(bookName), .KeyField = keyField, .ParentField = parentField, .TextField = textField}
            Db.Save(cs, "dbBookTreeStructCfg", t)
            Return t
        End Function
    End Class

    ''' <summary>Catalogue configurations (dbCatalogoConfig) by id.</summary>
    Public Class CLS_CatalogoConfigBAL
        Inherits CLS_BaseDataObject
        Public Function GetEntityObject(ByVal id As Integer) As CLS_CatalogoConfigInfo
            ' Look-up by Id only; CLS_CatalogoConfigDAL further down finds the same table by Code.
            Return FindOne(Of CLS_CatalogoConfigInfo)(ConnectionString, "dbCatalogoConfig", "Id", id)
        End Function
    End Class

    ''' <summary>Buttons that programs show in their sections (dbButton).</summary>
    Public Class CLS_Button
        Inherits CLS_BaseDataObject
        Public Function FindBy(ByVal filter As CLS_ButtonInfo) As List(Of CLS_ButtonInfo)
            Return Db.FindBy(Of CLS_ButtonInfo)(ConnectionString, "dbButton", filter)
        End Function
        Public Function GetEntityObject(ByVal programName As String, ByVal sectionName As String, ByVal prompt As String) As CLS_ButtonInfo
            ' A button is identified by program, section and prompt together; all three must
            ' match.
            Return FindOne(Of CLS_ButtonInfo)(ConnectionString, "dbButton", "ProgramName", programName, "ProgramSectionName", sectionName, "Prompt", prompt)
        End Function
        Public Function Save(ByVal info As CLS_ButtonInfo) As Integer
            Return Db.Save(ConnectionString, "dbButton", info)
        End Function
        ''' <summary>Stores the icon file's bytes with the button.</summary>
        Public Sub UploadIconImageFile(ByVal buttonId As Integer, ByVal path As String, Optional ByVal user As String = "")
            ' File.ReadAllBytes reads the whole icon file into memory before the statement runs,
            ' and it throws if the path does not exist. The path goes to IconPath, the bytes to
            ' IconImage and the user to LastUser (empty when not given). If no button has that Id,
            ' no row changes.
            Exec(ConnectionString, "UPDATE dbButton SET IconPath = @p, IconImage = @i, LastUser = @u WHERE Id = @b", "@p", path, "@i", IO.File.ReadAllBytes(path), "@u", user, "@b", buttonId)
        End Sub
    End Class

    ''' <summary>Outside databases that processes connect to (dbDatabaseConnection).</summary>
    Public Class CLS_DatabaseConnection
        Inherits CLS_BaseDataObject
        Public Function GetEntityObject(ByVal programName As String, ByVal sectionName As String) As CLS_DatabaseConnectionInfo
            Return FindOne(Of CLS_DatabaseConnectionInfo)(ConnectionString, "dbDatabaseConnection", "ProgramName", programName, "ProgramSectionName", sectionName)
        End Function
        Public Function Save(ByVal info As CLS_DatabaseConnectionInfo) As Integer
            Return Db.Save(ConnectionString, "dbDatabaseConnection", info)
        End Function
    End Class

    Public Class CLS_EmailTemplate
        Inherits CLS_BaseDataObject
        Public Function GetEmailTemplate(ByVal name As String) As CLS_EmailTemplateInfo
            Return FindOne(Of CLS_EmailTemplateInfo)(ConnectionString, "dbEmailTemplate", "Name", name)
        End Function
        Public Function Save(ByVal info As CLS_EmailTemplateInfo) As Integer
            Return Db.Save(ConnectionString, "dbEmailTemplate", info)
        End Function
    End Class

    ''' <summary>Integrators: the screens that capture a book (dbIntegradorConfig).</summary>
    Public Class CLS_IntegradorConfigBAL
        Inherits CLS_BaseDataObject
        Public Function GetEntityObject(ByVal code As String) As CLS_IntegradorConfigInfo
            ' Two overloads: a String argument searches Code and an Integer argument searches Id.
            ' The overload is chosen by the argument's declared type at compile time.
            Return FindOne(Of CLS_IntegradorConfigInfo)(ConnectionString, "dbIntegradorConfig", "Code", code)
        End Function
        Public Function GetEntityObject(ByVal id As Integer) As CLS_IntegradorConfigInfo
            Return FindOne(Of CLS_IntegradorConfigInfo)(ConnectionString, "dbIntegradorConfig", "Id", id)
        End Function
        ''' <summary>
        ''' Same get-or-create pattern as CLS_BookTreeStructCfg.GetOrCreate. An existing integrator
        ''' with that Code is returned untouched; otherwise a new one is stored with the BookId of
        ''' bookName.
        ''' </summary>
        Friend Shared Function GetOrCreate(ByVal code As String, ByVal bookName As String, ByVal cs As String) As CLS_IntegradorConfigInfo
            ' A temporary instance is built only to reuse GetEntityObject on the connection string
            ' cs.
            Dim i = New CLS_IntegradorConfigBAL With {.ConnectionString = cs}.GetEntityObject(code)
            If i IsNot Nothing Then Return i
            i = New CLS_IntegradorConfigInfo With {.Code = code, .BookId = New CLS_Book With {.ConnectionString = cs}.GetBookId(bookName)}
            Db.Save(cs, "dbIntegradorConfig", i)
            Return i
        End Function
    End Class

    ''' <summary>Folio series (dbMatricula): next folio of each series.</summary>
    Public Class CLS_MatriculaBAL
        Inherits CLS_BaseDataObject
        Public Function GetMatriculas(ByVal serie As String) As CLS_MatriculaInfo
            Return FindOne(Of CLS_MatriculaInfo)(ConnectionString, "dbMatricula", "Serie", serie)
        End Function
        Public Function Insert(ByVal info As CLS_MatriculaInfo) As Integer
            ' Clearing Id makes Db.Save add a new row even when info was read from an existing
            ' one. Update and the Save methods below rely on the same rule: Id 0 means a new row.
            info.Id = 0
            Return Db.Save(ConnectionString, "dbMatricula", info)
        End Function
        Public Function Update(ByVal info As CLS_MatriculaInfo) As Integer
            ' When Id is unknown, the existing row with the same Serie supplies it. When there is
            ' none, Id stays 0 and the series is created; this is how
            ' GetNextFolio_Serie_AnioMesProceso starts a new month's series.
            If info.Id = 0 Then info.Id = If(GetMatriculas(info.Serie)?.Id, 0)
            Return Db.Save(ConnectionString, "dbMatricula", info)
        End Function
        ''' <summary>Hands back the last folio drawn from the series (an entry that was not saved).</summary>
        Public Sub DescuentaFolio(ByVal serie As String)
            ' Runs as one statement on the stored value, with no lower limit. If
            ' GetNextFolio_Serie_AnioMesProceso drew folio 15 and left NextFol at 16, this sets it
            ' back to 15, so the next draw returns 15 again unless entry 15 has been saved in the
            ' book since. A series that does not exist changes nothing.
            Exec(ConnectionString, "UPDATE dbMatricula SET NextFol = NextFol - 1 WHERE Serie = @s", "@s", serie)
        End Sub
    End Class

    ''' <summary>Journal captures (dbPolicyConfig) and the folios of their entries.</summary>
    Public Class CLS_PolicyBAL
        Inherits CLS_BaseDataObject
        Public Function GetPolicyInfo(ByVal id As Integer) As CLS_PolicyConfigInfo
            Return FindOne(Of CLS_PolicyConfigInfo)(ConnectionString, "dbPolicyConfig", "Id", id)
        End Function
        Public Function GetSimpleHelpTable() As DataTable
            ' Id is repeated first under the name NUM_DOC, ahead of all the columns.
            Return Table(ConnectionString, "SELECT Id AS NUM_DOC, * FROM dbPolicyConfig ORDER BY Id")
        End Function
        ''' <summary>Draws the next entry folio of that year and month from its folio series (dbMatricula, key yymm), never
        ''' below the last folio of the capture's book + 1: entries built before they are saved each get their own.</summary>
        Public Function GetNextFolio_Serie_AnioMesProceso(ByVal anio As Integer, ByVal mes As Integer, ByVal idCaptura As Integer) As Integer
            Dim p = GetPolicyInfo(idCaptura)
            ' The capture supplies the book whose entries are checked. An unknown id throws before
            ' any folio is drawn.
            If p Is Nothing Then Throw New Exception("No existe la captura de pólizas " & idCaptura)
            Dim b = New eBOOK.DataLayer.CLS_Conf_Bloq With {.ConnectionString = ConnectionString}.GetBook(p.BookId)
            ' The highest FolioPoliza already stored for that process year and month, read from
            ' the header table of the capture's book, whose name comes from CLS_Conf_Bloq.
            Dim ultimo = ToInt(Scalar(ConnectionString, "SELECT MAX(FolioPoliza) FROM [" & b.HeaderTableName & "] WHERE AnioProceso = @a AND MesProceso = @m", "@a", anio, "@m", mes))
            ' Series key yymm: anio 2030 and mes 4 give "30" & "04" = "3004". The century is
            ' dropped, so years a hundred apart share a series.
            Dim serie = (anio Mod 100).ToString("00") & mes.ToString("00")
            Dim m As New CLS_MatriculaBAL With {.ConnectionString = ConnectionString}
            ' A missing series starts as a new object with Id 0 and a "Polizas: " description; the
            ' Update below stores it.
            Dim info = If(m.GetMatriculas(serie), New CLS_MatriculaInfo With {.Serie = serie, .Descripcion = "Polizas: " & serie})
            ' The folio is the larger of the series' next folio and the book's last folio + 1.
            ' With NextFol 10 and a book maximum of 14, the result is 15 and NextFol becomes 16,
            ' so folios already used in the book are skipped.
            Dim folio = Math.Max(info.NextFol, ultimo + 1)
            info.NextFol = folio + 1
            m.Update(info)
            Return folio
        End Function
    End Class

    ''' <summary>Stored statements of the program (dbProceduresDb).</summary>
    Public Class CLS_ProceduresDbBAL
        Inherits CLS_BaseDataObject
        Public Function GetEntityObjects(ByVal code As String) As CLS_ProceduresDbInfo
            Return FindOne(Of CLS_ProceduresDbInfo)(ConnectionString, "dbProceduresDb", "Code", code)
        End Function
        Public Function Save(ByVal info As CLS_ProceduresDbInfo) As Integer
            ' Upsert by Code: with Id 0, the stored procedure of the same Code is overwritten. A
            ' new row is added only when no such Code exists.
            If info.Id = 0 Then info.Id = If(GetEntityObjects(info.Code)?.Id, 0)
            Return Db.Save(ConnectionString, "dbProceduresDb", info)
        End Function
    End Class

    ''' <summary>Variables of each program section (dbProjectVariable), e.g. MesProceso, AnioProceso.</summary>
    Public Class CLS_ProjectVariableBAL
        Inherits CLS_BaseDataObject
        Public Function GetProjectVariable(ByVal programName As String, ByVal sectionName As String, ByVal variableName As String) As CLS_ProjectVariableInfo
            ' A variable is keyed by program, section and variable name together.
            Return FindOne(Of CLS_ProjectVariableInfo)(ConnectionString, "dbProjectVariable", "ProgramName", programName, "SectionName", sectionName, "Name", variableName)
        End Function
    End Class

    Public Class CLS_ScheduleConfigBAL
        Inherits CLS_BaseDataObject
        Public Function GetScheduleConfig(ByVal code As String) As CLS_ScheduleConfigInfo
            Return FindOne(Of CLS_ScheduleConfigInfo)(ConnectionString, "dbScheduleConfig", "Code", code)
        End Function
        Public Function Save(ByVal info As CLS_ScheduleConfigInfo) As Integer
            Return Db.Save(ConnectionString, "dbScheduleConfig", info)
        End Function
    End Class

    Public Class CLS_SemaphoreConfigBAL
        Inherits CLS_BaseDataObject
        Public Function GetEntityObject(ByVal code As String) As CLS_SemaphoreConfigInfo
            ' Same two look-up overloads as CLS_IntegradorConfigBAL: by Code for a String, by Id
            ' for an Integer.
            Return FindOne(Of CLS_SemaphoreConfigInfo)(ConnectionString, "dbSemaphoreConfig", "Code", code)
        End Function
        Public Function GetEntityObject(ByVal id As Integer) As CLS_SemaphoreConfigInfo
            Return FindOne(Of CLS_SemaphoreConfigInfo)(ConnectionString, "dbSemaphoreConfig", "Id", id)
        End Function
        Public Function Save(ByVal info As CLS_SemaphoreConfigInfo) As Integer
            Return Db.Save(ConnectionString, "dbSemaphoreConfig", info)
        End Function
    End Class

    ''' <summary>Subsets: grid views over a book or report (dbSubset).</summary>
    Public Class CLS_SubSet
        Inherits CLS_BaseDataObject
        Public Function GetSubSetConfiguration(ByVal code As String) As CLS_SubsetInfo
            Dim s = FindOne(Of CLS_SubsetInfo)(ConnectionString, "dbSubset", "Code", code)
            ' Processes are loaded only when the subset exists; the list is replaced by the
            ' dbSubsetProcess rows that carry its Id.
            If s IsNot Nothing Then s.Processes = Find(Of CLS_SubsetProcessInfo)(ConnectionString, "dbSubsetProcess", "SubsetId", s.Id)
            Return s
        End Function
        ''' <summary>Saves the subset and replaces its processes.</summary>
        Public Function Save(ByVal info As CLS_SubsetInfo) As Integer
            ' Upsert by Code, as in CLS_ProceduresDbBAL.Save.
            If info.Id = 0 Then info.Id = If(GetSubSetConfiguration(info.Code)?.Id, 0)
            ' The subset row is saved first because its id is the SubsetId that every process row
            ' needs.
            Dim id = Db.Save(ConnectionString, "dbSubset", info)
            ' All stored processes of the subset are deleted and the list is written again, so
            ' processes left out of info.Processes disappear. With Processes = Nothing, the subset
            ' ends up with none.
            Exec(ConnectionString, "DELETE FROM dbSubsetProcess WHERE SubsetId = @s", "@s", id)
            For Each p In If(info.Processes, New List(Of CLS_SubsetProcessInfo))
                ' Each process is forced to be a new row under this subset. The caller's objects
                ' are changed to Id 0 and this SubsetId before they are saved.
                p.Id = 0 : p.SubsetId = id
                Db.Save(ConnectionString, "dbSubsetProcess", p)
            Next
            Return id
        End Function
    End Class

    ''' <summary>Row filters of a template (dbTemplateFilters) with their conditions (dbTemplateFilters_Detail).</summary>
    Public Class CLS_TemplateFilters
        Public Property Id As Integer
        Public Property TemplateId As Integer
        Public Property FilterDescription As String = ""
        Public Property FilterSelection As String = ""
        ''' <summary>
        ''' Never Nothing on a new object, so Save can loop over it without a check.
        ''' </summary>
        Public Property FilterCollection As New List(Of CLS_TemplateFilters_Detail)

        Public Shared Function FindBy(ByVal filter As CLS_TemplateFilters) As List(Of CLS_TemplateFilters)
            ' The empty connection string is passed to Db as is, as in the other classes here that
            ' have no ConnectionString property.
            Dim l = Db.FindBy(Of CLS_TemplateFilters)("", "dbTemplateFilters", filter)
            For Each f In l
                ' One extra query per filter loads its conditions by FilterId, replacing the empty
                ' default list.
                f.FilterCollection = Find(Of CLS_TemplateFilters_Detail)("", "dbTemplateFilters_Detail", "FilterId", f.Id)
            Next
            Return l
        End Function
        Public Function Save() As Integer
            ' Id takes what Db.Save returns, so a new filter has its Id before its conditions are
            ' written under it.
            Id = Db.Save("", "dbTemplateFilters", Me)
            ' Conditions are replaced, not merged: every stored condition of the filter is
            ' deleted, and each entry of FilterCollection is saved again as a new row.
            Exec("", "DELETE FROM dbTemplateFilters_Detail WHERE FilterId = @f", "@f", Id)
            For Each d In FilterCollection
                d.Id = 0 : d.FilterId = Id
                Db.Save("", "dbTemplateFilters_Detail", d)
            Next
            Return Id
        End Function
    End Class
End Namespace

Namespace eBook.BusinessLayer
    Public Class CLS_TemplateFilters_Detail
        Public Property Id As Integer
        Public Property FilterId As Integer
        Public Property FieldName As String = ""
        Public Property FieldDescription As String = ""
        Public Property FieldBookType As String = ""
        Public Property SectionType As String = "E"
        ''' <summary>
        ''' The brackets are needed because Operator is a Visual Basic keyword; the default
        ''' comparison is "=".
        ''' </summary>
        Public Property [Operator] As String = "="
        Public Property DefValue As String = ""
        Public Property VariableName As String = ""
        Public Property Concatena As String = ""
    End Class
End Namespace

Namespace eBook.DataLayer.InternalBooks
    ''' <summary>Catalogue configurations (dbCatalogoConfig): a catalogue book and its tree view.</summary>
    Public Class CLS_CatalogoConfigDAL
        Inherits CLS_BaseDataObject
        Public Function GetEntityObject(ByVal code As String) As CLS_CatalogoConfigInfo
            Return FindOne(Of CLS_CatalogoConfigInfo)(ConnectionString, "dbCatalogoConfig", "Code", code)
        End Function
        Public Function Insert(ByVal info As CLS_CatalogoConfigInfo) As Integer
            ' Id 0 forces a new row, as in CLS_MatriculaBAL.Insert.
            info.Id = 0
            Return Db.Save(ConnectionString, "dbCatalogoConfig", info)
        End Function
    End Class
End Namespace

Namespace eBook.BusinessLayer.InternalBooks
    ''' <summary>OLAP cube views over a report (dbOLAPCube).</summary>
    Public Class CLS_OLAPCube
        Inherits CLS_BaseDataObject
        Public Function FindBy(ByVal filter As CLS_OLAPCubeInfo) As List(Of CLS_OLAPCubeInfo)
            Return Db.FindBy(Of CLS_OLAPCubeInfo)(ConnectionString, "dbOLAPCube", filter)
        End Function
        Public Function Save(ByVal info As CLS_OLAPCubeInfo) As Integer
            Return Db.Save(ConnectionString, "dbOLAPCube", info)
        End Function
    End Class
End Namespace
