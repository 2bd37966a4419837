' LORVAVEX.MINETRA.CoreFoundation: module configuration (Sinf, Dalvatix), the log, file fields, menus and
' ribbon (Estuder), and the licence/project look-ups (Chk_Net). MinetraLicenseService.Service below is a
' STAND-IN for the licence web service: it refuses every request.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace eBook.DataLayer.Sinf
    ''' <summary>The general configuration of SINF: the first document of book eConfigGral.</summary>
    Public Class CLS_GeneralConfigDAL
        Inherits CLS_BaseDataObject
        ''' <summary>
        ''' The book name that every member here resolves into a header table through
        ''' Functions.GetHeaderTableName.
        ''' </summary>
        Public Const BookName As String = "eConfigGral"

        Public Function GetEntityObject() As eBook.EntityObjects.Sinf.CLS_GeneralConfigInfo
            Dim h = eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, ConnectionString)
            ' An empty table name means the book is not set up on this connection. Nothing is
            ' returned then, and also when the book has no documents.
            If String.IsNullOrEmpty(h) Then Return Nothing
            ' Documents are ordered by NUM_DOC and only the first row is used, so the
            ' configuration is the lowest-numbered document.
            Dim dt = Table(ConnectionString, "SELECT * FROM [" & h & "] ORDER BY NUM_DOC")
            If dt.Rows.Count = 0 Then Return Nothing
            Dim info = Fill(Of eBook.EntityObjects.Sinf.CLS_GeneralConfigInfo)(dt.Rows(0))
            ' The property CveCtaIvaAcreeditable is kept in the column CveCtaIvaXacreeditable (as CLS_ConfigGralDAL writes it).
            If dt.Columns.Contains("CveCtaIvaXacreeditable") Then info.CveCtaIvaAcreeditable = dt.Rows(0)("CveCtaIvaXacreeditable").ToString()
            ' NUM_DOC becomes Id, which Update later sends as the document number.
            info.Id = ToInt(dt.Rows(0)("NUM_DOC"))
            Return info
        End Function
        Public Function Insert(ByVal info As eBook.EntityObjects.Sinf.CLS_GeneralConfigInfo) As Integer
            ' Writes a new eConfigGral document from the values Fields extracts. The result is
            ' what CLS_GeneralConfigBAL.Save returns for a new configuration.
            Return eBOOK.DataLayer.Functions.InsertinBook(BookName, Fields(info), Nothing, ConnectionString)
        End Function
        Public Function Update(ByVal info As eBook.EntityObjects.Sinf.CLS_GeneralConfigInfo) As Integer
            ' Rewrites the document whose number is info.Id, the NUM_DOC read by GetEntityObject.
            Return eBOOK.DataLayer.Functions.UpdateinBook(BookName, Fields(info), Nothing, info.Id, ConnectionString)
        End Function
        Private Function Fields(ByVal info As Object) As List(Of CLS_FieldValues)
            ' Takes the header table's columns, resolved again on each call, so that Values pairs
            ' only existing columns with info's values.
            Dim cols = Columns(ConnectionString, eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, ConnectionString))
            Dim v = Values(info, cols)
            ' info is declared As Object, so info.CveCtaIvaAcreeditable is resolved at run time.
            ' Its value is written under the column name the book actually has, mirroring the read
            ' in GetEntityObject.
            If cols IsNot Nothing AndAlso cols.Contains("CveCtaIvaXacreeditable") Then v("CveCtaIvaXacreeditable") = info.CveCtaIvaAcreeditable
            ' Id is dropped because the document number travels as a separate argument; every
            ' other pair becomes a CLS_FieldValues.
            Return v.Where(Function(kv) kv.Key <> "Id").Select(Function(kv) New CLS_FieldValues(kv.Key, kv.Value)).ToList()
        End Function
    End Class
End Namespace

Namespace eBook.BusinessLayer.Sinf
    Public Class CLS_GeneralConfigBAL
        Inherits CLS_BaseDataObject
        Public Function GetEntityObject() As eBook.EntityObjects.Sinf.CLS_GeneralConfigInfo
            Return New eBook.DataLayer.Sinf.CLS_GeneralConfigDAL With {.ConnectionString = ConnectionString}.GetEntityObject()
        End Function
        Public Function Save(ByVal info As eBook.EntityObjects.Sinf.CLS_GeneralConfigInfo) As Integer
            Dim dal As New eBook.DataLayer.Sinf.CLS_GeneralConfigDAL With {.ConnectionString = ConnectionString}
            ' Id 0 means there is no document yet, and Insert's result is returned. Otherwise the
            ' existing document is rewritten and its own Id is returned; Update's result is not
            ' used.
            If info.Id = 0 Then Return dal.Insert(info)
            dal.Update(info)
            Return info.Id
        End Function
    End Class

    ''' <summary>The SINF permissions: one row per menu option of module SINF in dbPermisos.</summary>
    Public Class CLS_PermissionBAL
        Inherits CLS_BaseDataObject
        Public Sub VerifySinfPermissions()
            ' Adds one dbPermisos row for each menu option with program code SINF, CxC or CxP that
            ' has no permission row with its ID yet. Existing rows are left alone, so running it
            ' again only adds options created since; the option's DESCCT01 text becomes the
            ' Descripcion.
            Exec(ConnectionString, "INSERT INTO dbPermisos (ProgramCode, OptionId, Descripcion) SELECT f.PROGRAMCODE, f.ID, f.DESCCT01 FROM dbDBFILE01 f " &
                 "WHERE f.PROGRAMCODE IN ('SINF', 'CxC', 'CxP') AND NOT EXISTS (SELECT 1 FROM dbPermisos p WHERE p.OptionId = f.ID)")
        End Sub
    End Class
End Namespace

Namespace eBook.BusinessLayer.Dalvatix
    ''' <summary>The general configuration of Dalvatix: the first document of book eFact_GralConfig.</summary>
    Public Class CLS_GeneralConfigBAL
        Inherits CLS_BaseDataObject
        Public Function LoadGeneralConfiguracion() As eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo
            ' Same read as Sinf CLS_GeneralConfigDAL.GetEntityObject, for book eFact_GralConfig.
            ' It returns Nothing when the book has no table or no documents; otherwise it returns
            ' the lowest NUM_DOC document with NUM_DOC as Id, without the column rename.
            Dim h = eBOOK.DataLayer.Functions.GetHeaderTableName("eFact_GralConfig", ConnectionString)
            If String.IsNullOrEmpty(h) Then Return Nothing
            Dim dt = Table(ConnectionString, "SELECT * FROM [" & h & "] ORDER BY NUM_DOC")
            If dt.Rows.Count = 0 Then Return Nothing
            Dim info = Fill(Of eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo)(dt.Rows(0))
            info.Id = ToInt(dt.Rows(0)("NUM_DOC"))
            Return info
        End Function
    End Class

    ''' <summary>Look-ups over the issued CFDI books (eFact_Cfds...).</summary>
    Public Class CLS_ComprobanteBAL
        Inherits CLS_BaseDataObject
        Private Function CfdiTables() As List(Of String)
            ' TAB_ENC table names of every active (ESTATUS 'A') book whose DES_BLOQ starts with
            ' eFact_Cfds. They are ordered by CVE_BLOQ descending, so the highest book code is
            ' searched first by the methods below.
            Return Table(ConnectionString, "SELECT m.TAB_ENC FROM dbCONF_BLOQ b INNER JOIN dbMAESTRA m ON b.CVE_BLOQ = m.CVE_BLOQ WHERE b.DES_BLOQ LIKE 'eFact_Cfds%' AND b.ESTATUS = 'A' ORDER BY b.CVE_BLOQ DESC").
                Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).ToList()
        End Function
        ''' <summary>Folio number of the issued CFDI with that UUID (0 when none).</summary>
        Public Function GetFolioxUUID(ByVal uuid As String) As Integer
            ' Tables are tried in that order, and the first one holding the UUID gives the folio;
            ' later tables are not read.
            For Each t In CfdiTables()
                Dim v = Scalar(ConnectionString, "SELECT TOP 1 FolioNumber FROM [" & t & "] WHERE UUID = @u", "@u", uuid)
                If v IsNot Nothing Then Return ToInt(v)
            Next
            ' Zero also results when there is no active CFDI table at all.
            Return 0
        End Function
        ''' <summary>The issued CFDIs that the document (book, NUM_DOC) names in UUIDCFDIRelacionado.</summary>
        Public Function GetDocumentoRelacionTable(ByVal bookId As Integer, ByVal numDoc As Integer) As DataTable
            ' The document's book supplies the header table in which UUIDCFDIRelacionado is read.
            ' An unknown book yields an empty table.
            Dim b = New eBOOK.DataLayer.CLS_Conf_Bloq With {.ConnectionString = ConnectionString}.GetBook(bookId)
            Dim result As New DataTable
            If b Is Nothing Then Return result
            Dim uuid = Scalar(ConnectionString, "SELECT UUIDCFDIRelacionado FROM [" & b.HeaderTableName & "] WHERE NUM_DOC = @d", "@d", numDoc)
            ' A missing document or a blank field also yields an empty table with no columns.
            If uuid Is Nothing OrElse uuid.ToString().Trim() = "" Then Return result
            For Each t In CfdiTables()
                ' Every active CFDI table is searched. DataTable.Merge without a primary key
                ' appends rows, and MissingSchemaAction.Add adds any column the result lacks, so
                ' one UUID found in two tables gives two rows.
                result.Merge(Table(ConnectionString, "SELECT * FROM [" & t & "] WHERE UUID = @u", "@u", uuid.ToString().Trim()), False, MissingSchemaAction.Add)
            Next
            Return result
        End Function
    End Class

    ''' <summary>Accounts that take customer payments (eCuentaPago).</summary>
    Public Class CLS_CuentaPagoBAL
        Inherits eBook.BusinessLayer.CLS_BookCatalogBAL
        Public Sub New()
            MyBase.New("eCuentaPago")
        End Sub
        Protected Overrides Function Fields() As eBook.BusinessLayer.CLS_Template_Field_Collection
            Return Coll(Fld("Clave", "CLAVE", 20), Fld("Descripcion", "TEXTO", 100), Fld("CveCtaContable", "CLAVE", 20))
        End Function
        Protected Overrides Function DefaultRows() As Object()()
            ' Two default rows; by field order, each third value goes into CveCtaContable.
            Return {New Object() {"CAJA", "CAJA GENERAL", "1110000001"}, New Object() {"BANCO", "BANCOS", "1120000001"}}
        End Function
        Public Sub GetDefaultData()
            ' Public entry point that runs the inherited InsertaRegistrosDefault.
            InsertaRegistrosDefault()
        End Sub
    End Class
End Namespace

Namespace eBook.DataLayer.Dalvatix
    Public Class CLS_SerieDAL
        Inherits CLS_BaseDataObject
        ''' <summary>The series of payment receipts (OperationType PAG) of book eFact_Folios.</summary>
        Public Function GetSeriesPAG() As DataTable
            ' The header table name of eFact_Folios is looked up on each call and placed in the
            ' statement; the operation type "PAG" goes in as a parameter.
            Return Table(ConnectionString, "SELECT * FROM [" & eBOOK.DataLayer.Functions.GetHeaderTableName("eFact_Folios", ConnectionString) & "] WHERE OperationType = @t", "@t", "PAG")
        End Function
    End Class
End Namespace

Namespace eBook.BusinessLayer.DefaultBooks
    ''' <summary>Electronic accounting: the Guardata (document vault) project of the company.</summary>
    Public Class CLS_ContabilidadElectronicaSINFbal
        Inherits CLS_BaseDataObject
        Public Function GetIdGuardataProject() As Integer
            Dim c = New eBook.BusinessLayer.Sinf.CLS_GeneralConfigBAL With {.ConnectionString = ConnectionString}.GetEntityObject()
            ' A missing SINF general configuration gives 0, the same value
            ' GetStringConexionGuardata treats as no project.
            Return If(c Is Nothing, 0, ToInt(c.idProyectoGuardata))
        End Function
        ''' <summary>The project's connection comes from the licence service; no project configured (0) has none.</summary>
        Public Function GetStringConexionGuardata(ByVal projectId As Integer, Optional ByVal database As String = "EBOOK") As String
            ' Project 0 returns an empty string without contacting the licence service.
            If projectId = 0 Then Return ""
            ' The project's values come from CLS_LicenseServiceProxy, and any exception there
            ' reaches the caller. MinetraLicenseService.Service throws UnauthorizedAccessException
            ' from GetProject.
            Dim p = New Chk_Net.BusinessLayer.CLS_LicenseServiceProxy().GetProject(projectId)
            ' The connection string is built by SqlHelper.BuildSQLConnectionString from the
            ' project's four Ebook values: server, user, password and database.
            Return LORVAVEX.PROCNASA.DataAccess.SqlHelper.BuildSQLConnectionString(p.EbookServer, p.EbookUser, p.EbookPassword, p.EbookDatabase)
        End Function
        ''' <summary>
        ''' Visual Basic names are case-insensitive, so the connectionString parameter hides the
        ''' inherited ConnectionString property. These queries run on the connection passed in, such
        ''' as one from GetStringConexionGuardata, not on the instance's connection.
        ''' </summary>
        Public Function GetIdsXMLsAgrupados(ByVal idGrupo As Integer, ByVal connectionString As String) As DataTable
            Return Table(connectionString, "SELECT * FROM dbGrupoXMLs WHERE IdGrupo = @g", "@g", idGrupo)
        End Function
        Public Function IdGudardata(ByVal uuid As String, ByVal connectionString As String) As Integer
            Return ToInt(Scalar(connectionString, "SELECT TOP 1 Id FROM dbDocumentos WHERE UUID = @u", "@u", uuid))
        End Function
    End Class
End Namespace

Namespace eBook.BusinessLayer
    ''' <summary>Files kept by program section and key (dbFileAttach).</summary>
    Public Class CLS_FileAttach
        Inherits CLS_BaseDataObject
        ''' <summary>The file of that section and key, or Nothing (its data is always read).</summary>
        Public Function GetFileAttach(ByVal programSec As String, ByVal idSec As Integer, ByVal unused As Boolean) As CLS_FileAttachInfo
            ' The file is found by program section and key together.
            Return FindOne(Of CLS_FileAttachInfo)(ConnectionString, "dbFileAttach", "ProgramSec", programSec, "IdSec", idSec)
        End Function
        Public Function Save(ByVal info As CLS_FileAttachInfo) As Integer
            Return Db.Save(ConnectionString, "dbFileAttach", info)
        End Function
    End Class

    ''' <summary>A view of a book: a template of its own (dbPLANTILLA with BookId and ParentTemplate, the book's template) and the fields it shows.</summary>
    Public Class CLS_View
        Public Property Id As Integer
        Public Property Description As String = ""
        Public Property Fields As New CLS_Template_Field_Collection
        Public Property BookId As Integer
        Public Property ParentTemplate As Integer
        ''' <summary>Stores the view's template (new when Id is 0) and replaces its fields; returns its id.</summary>
        Public Function Save() As Integer
            ' Version is always written as "1"; the four values go to dbPLANTILLA as named
            ' columns.
            Dim v As New Dictionary(Of String, Object) From {{"Description", Description}, {"Version", "1"}, {"BookId", BookId}, {"ParentTemplate", ParentTemplate}}
            ' A positive Id updates that template. 0 or a negative Id inserts a new one and takes
            ' its id, so the fields below can point at it.
            If Id > 0 Then Db.Update("", "dbPLANTILLA", v, "Id", Id) Else Id = Db.Insert("", "dbPLANTILLA", v)
            ' All field rows of the template are deleted before Fields is written again, so fields
            ' removed from the collection disappear.
            Exec("", "DELETE FROM dbDOC_GRL01 WHERE TemplateId = @t", "@t", Id)
            For Each f In Fields
                ' Each field is stored as a new row of this template; the caller's field objects
                ' are changed to Id 0 and the new TemplateId.
                f.Id = 0 : f.TemplateId = Id
                f.Save()
            Next
            Return Id
        End Function
    End Class

    ''' <summary>Variables kept for a session key (dbSESS_VARS), e.g. for a report to read.</summary>
    Public Class CLS_SESS_VARS
        ''' <summary>
        ''' The session key is set at construction, and every putVar of this instance writes under
        ''' it.
        ''' </summary>
        Private ReadOnly m_Session As String
        Public Sub New(ByVal session As String)
            m_Session = session
        End Sub
        Public Sub putVar(ByVal name As String, ByVal value As Object)
            ' Delete-then-insert replaces a variable, so this method leaves at most one row per
            ' name in a session.
            Exec("", "DELETE FROM dbSESS_VARS WHERE SessionId = @s AND VarName = @n", "@s", m_Session, "@n", name)
            ' Values are stored as text through ToString, with Nothing stored as an empty string.
            ' The two statements run separately.
            Exec("", "INSERT INTO dbSESS_VARS (SessionId, VarName, VarValue) VALUES (@s, @n, @v)", "@s", m_Session, "@n", name, "@v", If(value, "").ToString())
        End Sub
    End Class

    ''' <summary>The program's log (dbBitacora).</summary>
    Public Class CLS_Bitacora
        Public Shared Function Save(ByVal info As CLS_Bitacora_Info) As Integer
            ' Shared: writes the entry to dbBitacora on the connection named by the empty string
            ' and returns Db.Save's result.
            Return Db.Save("", "dbBitacora", info)
        End Function
    End Class

    ''' <summary>Files kept in the ARCHIVO fields of book documents.</summary>
    Public Class CLS_FileFieldAttachmentBAL
        Inherits CLS_BaseDataObject
        Private Function TableOf(ByVal bookId As Integer, ByVal section As String) As String
            Dim b = New eBOOK.DataLayer.CLS_Conf_Bloq With {.ConnectionString = ConnectionString}.GetBook(bookId)
            ' Section "D" selects the book's detail table; any other value, empty included,
            ' selects the header table.
            Return If(section = "D", b.DetailTableName, b.HeaderTableName)
        End Function
        ''' <summary>Stores the file's bytes in the field of document numDoc; returns the rows changed.</summary>
        Public Function UploadFile(ByVal bookId As Integer, ByVal section As String, ByVal numDoc As Integer, ByVal fieldName As String, ByVal user As String, ByVal filePath As String) As Integer
            ' The whole file is read into memory and written as bytes into the named column of
            ' document numDoc. The result counts changed rows, so 0 means there is no document
            ' with that number.
            Return Exec(ConnectionString, "UPDATE [" & TableOf(bookId, section) & "] SET [" & fieldName & "] = @f WHERE NUM_DOC = @d", "@f", IO.File.ReadAllBytes(filePath), "@d", numDoc)
        End Function
        Public Function DeleteFile(ByVal bookId As Integer, ByVal section As String, ByVal numDoc As Integer, ByVal fieldName As String) As Integer
            ' Clears the field to NULL; 0 rows means the document was not found.
            Return Exec(ConnectionString, "UPDATE [" & TableOf(bookId, section) & "] SET [" & fieldName & "] = NULL WHERE NUM_DOC = @d", "@d", numDoc)
        End Function
    End Class
End Namespace

Namespace Estuder.BusinessLayer
    ''' <summary>
    ''' Same class name as eBook.BusinessLayer.CLS_Bitacora, which is why the call below is fully
    ''' qualified.
    ''' </summary>
    Public Class CLS_Bitacora
        Public Function PushBitacora(ByVal userId As Integer, ByVal type As Estuder.EntityObjects.CLS_BitacoraInfo.eType, ByVal message As String) As Integer
            ' The entry is stamped with the local time (Now) at the moment of the call and written
            ' through the shared eBook save.
            Return eBook.BusinessLayer.CLS_Bitacora.Save(New CLS_Bitacora_Info With {.UserId = userId, .LogType = type, .LogDate = Now, .Message = message})
        End Function
    End Class

    ''' <summary>Menus: folders (dbNIVMEN00) and options (dbDBFILE01).</summary>
    Public Class CLS_MENU
        Inherits CLS_BaseDataObject
        Public Function FindBy(ByVal filter As Estuder.EntityObjects.CLS_MenuInfo) As List(Of Estuder.EntityObjects.CLS_MenuInfo)
            ' Filter fields left empty do not restrict. An empty ProgramCode or OptionName becomes
            ' '' and disables its test. @p is -1, matching every parent, only when ParentId is 0
            ' and both texts are empty, so {ParentId 0, ProgramCode "SINF"} returns only SINF
            ' folders directly under parent 0.
            Dim dt = Table(ConnectionString, "SELECT * FROM dbNIVMEN00 WHERE (@p < 0 OR IDPADRE00 = @p) AND (@c = '' OR PROGRAMCODE00 = @c) AND (@o = '' OR OPCION00 = @o) ORDER BY ID",
                           "@p", If(filter.ParentId = 0 AndAlso String.IsNullOrEmpty(filter.ProgramCode) AndAlso String.IsNullOrEmpty(filter.OptionName), -1, filter.ParentId),
                           "@c", If(filter.ProgramCode, ""), "@o", If(filter.OptionName, ""))
            Return dt.Rows.Cast(Of DataRow).Select(Function(r) New Estuder.EntityObjects.CLS_MenuInfo With {.Id = ToInt(r("ID")), .ParentId = ToInt(r("IDPADRE00")),
                .OptionName = r("OPCION00").ToString(), .ProgramCode = r("PROGRAMCODE00").ToString()}).ToList()
        End Function
        ''' <summary>The folder of that text under parentId, created when missing; returns its id.</summary>
        Public Function CreateMenuItem(ByVal parentId As Integer, ByVal text As String, Optional ByVal description As String = "", Optional ByVal programCode As String = "") As Integer
            ' Looks up by parent and text first, so calling again with the same pair returns the
            ' same folder.
            Dim id = ToInt(Scalar(ConnectionString, "SELECT TOP 1 ID FROM dbNIVMEN00 WHERE IDPADRE00 = @p AND OPCION00 = @o", "@p", parentId, "@o", text))
            If id > 0 Then Return id
            ' Description and program code are written only when the folder is created; an
            ' existing folder keeps its own.
            Return Db.Insert(ConnectionString, "dbNIVMEN00", New Dictionary(Of String, Object) From {{"IDPADRE00", parentId}, {"OPCION00", text}, {"DESCRIPCION", description}, {"PROGRAMCODE00", programCode}}, "ID")
        End Function
        ''' <summary>The option of that text under parentId, created when missing; returns its id. The
        ''' target is an executable (EXE) or the id of a report, integrator, subset or semaphore.
        ''' Callers pass either (…, parameters, icon, x, programCode, y) or (…, icon, x, programCode, y).</summary>
        Public Function CreateMenuOption(ByVal parentId As Integer, ByVal text As String, Optional ByVal description As String = "", Optional ByVal optionType As String = "", Optional ByVal target As Object = Nothing,
                                         Optional ByVal parameters As Object = Nothing, Optional ByVal icon As Object = Nothing, Optional ByVal a As String = "", Optional ByVal b As String = "", Optional ByVal c As String = "") As Integer
            Dim programCode As String = b
            ' A byte array in the parameters slot marks the shorter call shape (icon, x,
            ' programCode, y), where every argument sits one slot early. The bytes move to icon,
            ' parameters becomes empty and programCode comes from a. For example, (…, target,
            ' bytes, "x", "SINF", "y") ends with icon = bytes and programCode = "SINF".
            If TypeOf parameters Is Byte() Then
                icon = parameters : parameters = "" : programCode = a
            End If
            ' Options are deduplicated by parent and text, as folders are.
            Dim id = ToInt(Scalar(ConnectionString, "SELECT TOP 1 ID FROM dbDBFILE01 WHERE IDPADRE01 = @p AND DESCCT01 = @o", "@p", parentId, "@o", text))
            If id > 0 Then Return id
            ' TIPO01 is the option type's 1-based position in the list, compared upper-cased, so
            ' "Reporte" gives 3. An empty or unknown type gives IndexOf -1 + 1 = 0.
            Dim kind As Integer = Array.IndexOf({"EXE", "INTEGRADOR", "REPORTE", "SUBSET", "SEMAFORO"}, (If(optionType, "")).ToUpperInvariant()) + 1
            ' A String target is kept in EXE01, and ToInt(target) goes to DESCLG01 for the ids of
            ' reports, integrators, subsets or semaphores. ICONO01 receives the icon only when it
            ' is a byte array, and TIPOOPCION keeps the type text as passed.
            Return Db.Insert(ConnectionString, "dbDBFILE01", New Dictionary(Of String, Object) From {{"IDPADRE01", parentId}, {"DESCCT01", text}, {"DESCRIPCION", description},
                {"TIPO01", kind}, {"TIPOOPCION", optionType}, {"EXE01", If(TypeOf target Is String, CStr(target), "")}, {"DESCLG01", ToInt(target)},
                {"PARAM01", If(parameters, "").ToString()}, {"ICONO01", If(TypeOf icon Is Byte(), icon, Nothing)}, {"PROGRAMCODE", programCode}}, "ID")
        End Function
        ''' <summary>The folder with that menu code, else CreateMenuItem's, which then takes the code.</summary>
        Public Function CreateMenuItem(ByVal code As String, ByVal parentId As Integer, ByVal text As String, ByVal description As String, ByVal programCode As String) As Integer
            ' A folder that already carries the code wins over parent and text.
            Dim id = ToInt(Scalar(ConnectionString, "SELECT TOP 1 ID FROM dbNIVMEN00 WHERE CLAVE = @k", "@k", code))
            If id > 0 Then Return id
            ' Otherwise the folder comes from the other overload, which may return an existing
            ' folder with the same text. That folder then has its CLAVE overwritten with this
            ' code.
            id = CreateMenuItem(parentId, text, description, programCode)
            Exec(ConnectionString, "UPDATE dbNIVMEN00 SET CLAVE = @k WHERE ID = @i", "@k", code, "@i", id)
            Return id
        End Function
        ''' <summary>The option with that menu code, else CreateMenuOption's, which then takes the code.</summary>
        Public Function CreateMenuOption(ByVal code As String, ByVal parentId As Integer, ByVal text As String, ByVal description As String, ByVal optionType As String, ByVal target As Object,
                                         ByVal parameters As Object, Optional ByVal icon As Object = Nothing, Optional ByVal a As String = "", Optional ByVal b As String = "") As Integer
            Dim id = ToInt(Scalar(ConnectionString, "SELECT TOP 1 ID FROM dbDBFILE01 WHERE CLAVE = @k", "@k", code))
            If id > 0 Then Return id
            ' parameters and icon are passed in the same slots, so the byte-array shift of the
            ' other overload applies here too; its c argument stays empty.
            id = CreateMenuOption(parentId, text, description, optionType, target, parameters, icon, a, b)
            Exec(ConnectionString, "UPDATE dbDBFILE01 SET CLAVE = @k WHERE ID = @i", "@k", code, "@i", id)
            Return id
        End Function
    End Class

    ''' <summary>Menu options (dbDBFILE01) seen as entity objects.</summary>
    Public Class CLS_MENU_FILE
        Inherits CLS_BaseDataObject
        Public Function FindBy(ByVal filter As Estuder.EntityObjects.CLS_MenuOptionInfo, Optional ByVal partial_ As Boolean = False) As List(Of Estuder.EntityObjects.CLS_MenuOptionInfo)
            ' @t = 0 means any type. partial_ switches the text test to a prefix LIKE, so "Rep"
            ' matches "Reportes", and % or _ in the text act as wildcards there.
            Dim dt = Table(ConnectionString, "SELECT * FROM dbDBFILE01 WHERE (@t = 0 OR TIPO01 = @t) AND (@d = '' OR DESCCT01 " & If(partial_, "LIKE @d + '%'", "= @d") & ") ORDER BY ID",
                           "@t", CInt(filter.ItemType), "@d", If(filter.ShortDescription, ""))
            ' Parameters is read from DESCLG01, the column CreateMenuOption fills with
            ' ToInt(target); Save writes it back there.
            Return dt.Rows.Cast(Of DataRow).Select(Function(r) New Estuder.EntityObjects.CLS_MenuOptionInfo With {.Id = ToInt(r("ID")),
                .ItemType = CType(ToInt(r("TIPO01")), Estuder.EntityObjects.CLS_MenuOptionInfo.eItemType), .ShortDescription = r("DESCCT01").ToString(), .Parameters = r("DESCLG01").ToString()}).ToList()
        End Function
        Public Function Save(ByVal info As Estuder.EntityObjects.CLS_MenuOptionInfo) As Integer
            ' Only type, text and DESCLG01 are rewritten. An Id with no row changes nothing, and
            ' the Id passed in is returned either way.
            Exec(ConnectionString, "UPDATE dbDBFILE01 SET TIPO01 = @t, DESCCT01 = @d, DESCLG01 = @p WHERE ID = @i", "@t", CInt(info.ItemType), "@d", info.ShortDescription, "@p", ToInt(info.Parameters), "@i", info.Id)
            Return info.Id
        End Function
    End Class

    ''' <summary>The ribbon (dbRIBBON): groups (InsertParent) and their buttons (InsertChild).</summary>
    Public Class CLS_RibbonConfiguration
        Inherits CLS_BaseDataObject
        Public Function InsertParent(ByVal info As Estuder.EntityObjects.CLS_RibbonConfigurationInfo) As Integer
            ' A node is identified by parent, text and program code; an existing one is returned
            ' without changing its order or type.
            Dim id = ToInt(Scalar(ConnectionString, "SELECT TOP 1 Id FROM dbRIBBON WHERE ParentId = @p AND Descripcion = @d AND ProgramCode = @c",
                                  "@p", info.ParentId, "@d", info.Descripcion, "@c", info.ProgramCode))
            If id > 0 Then Return id
            Return Db.Save(ConnectionString, "dbRIBBON", info)
        End Function
        Public Function InsertChild(ByVal info As Estuder.EntityObjects.CLS_RibbonConfigurationInfo) As Integer
            ' A button is identified by its group and menu option, so an option appears once per
            ' group whatever its text; an existing button keeps its Order.
            Dim id = ToInt(Scalar(ConnectionString, "SELECT TOP 1 Id FROM dbRIBBON WHERE ParentId = @p AND MenuOptionId = @m", "@p", info.ParentId, "@m", info.MenuOptionId))
            If id > 0 Then Return id
            Return Db.Save(ConnectionString, "dbRIBBON", info)
        End Function
        Public Function GetSimpleTable() As DataTable
            ' Descripcion is repeated as Description. [Order] is bracketed because ORDER is an SQL
            ' keyword.
            Return Table(ConnectionString, "SELECT *, Descripcion AS Description FROM dbRIBBON ORDER BY ParentId, [Order], Id")
        End Function

        ' Pages (ItemType 0), groups (1) and buttons (2) that open the menu option of the same text.
        Private Function Node(ByVal parentId As Integer, ByVal text As String, ByVal itemType As Integer, ByVal order As Integer, ByVal programCode As String, Optional ByVal menuOptionId As Integer = 0) As Integer
            ' Every page and group made here goes through InsertParent, so it is deduplicated by
            ' parent, text and program code.
            Return InsertParent(New Estuder.EntityObjects.CLS_RibbonConfigurationInfo With {.ParentId = parentId, .Descripcion = text, .ItemType = itemType, .Order = order, .ProgramCode = programCode, .MenuOptionId = menuOptionId})
        End Function
        Public Function RibbonAddPage(ByVal text As String, ByVal programCode As String) As Integer
            Return Node(0, text, 0, 0, programCode)
        End Function
        Public Function RibbonAddGroup(ByVal pageId As Integer, ByVal order As Integer, ByVal text As String, ByVal programCode As String) As Integer
            Return Node(pageId, text, 1, order, programCode)
        End Function
        Public Sub RibbonFixGroupProgramCode(ByVal pageId As Integer, ByVal programCode As String)
            ' Every row directly under the page, group or otherwise, takes the program code.
            Exec(ConnectionString, "UPDATE dbRIBBON SET ProgramCode = @c WHERE ParentId = @p", "@c", programCode, "@p", pageId)
        End Sub
        Public Sub RibbonCleanObsoleteGroup(ByVal pageId As Integer, ByVal text As String, ByVal programCode As String)
            ' Buttons of the matching groups are deleted first, while their groups still exist for
            ' the subquery to find; the groups are deleted by the second statement.
            Exec(ConnectionString, "DELETE FROM dbRIBBON WHERE ParentId IN (SELECT Id FROM dbRIBBON WHERE ParentId = @p AND Descripcion = @d AND ProgramCode = @c)", "@p", pageId, "@d", text, "@c", programCode)
            Exec(ConnectionString, "DELETE FROM dbRIBBON WHERE ParentId = @p AND Descripcion = @d AND ProgramCode = @c", "@p", pageId, "@d", text, "@c", programCode)
        End Sub
        ''' <summary>Adds a button per menu option text (options that do not exist are skipped).</summary>
        Public Sub RibbonAddItems(ByVal groupId As Integer, ByVal items As List(Of String), ByVal programCode As String)
            For i As Integer = 0 To items.Count - 1
                ' When several options share the text, the one with the lowest ID is used.
                Dim opt = ToInt(Scalar(ConnectionString, "SELECT TOP 1 ID FROM dbDBFILE01 WHERE DESCCT01 = @d ORDER BY ID", "@d", items(i)))
                ' i is the Order even when an earlier item was skipped, so orders can have gaps:
                ' for {"A", "X", "B"} with no option "X", A gets 0 and B gets 2. Because
                ' InsertChild returns existing buttons, rerunning does not change their Order.
                If opt > 0 Then InsertChild(New Estuder.EntityObjects.CLS_RibbonConfigurationInfo With {.ParentId = groupId, .Descripcion = items(i), .ItemType = 2, .Order = i, .ProgramCode = programCode, .MenuOptionId = opt})
            Next
        End Sub
        Public Sub RibbonRemoveMissingItems(ByVal groupId As Integer, ByVal items As List(Of String))
            For Each r As DataRow In Table(ConnectionString, "SELECT Id, Descripcion FROM dbRIBBON WHERE ParentId = @p", "@p", groupId).Rows
                ' List.Contains compares texts exactly, case included. Each row directly under the
                ' group whose text is not in items is deleted, one statement per row.
                If Not items.Contains(r("Descripcion").ToString()) Then Exec(ConnectionString, "DELETE FROM dbRIBBON WHERE Id = @i", "@i", r("Id"))
            Next
        End Sub
        Public Sub RibbonRemoveEmptyGroups(ByVal pageId As Integer)
            ' Only groups (ItemType 1) under the page with no row pointing at them are removed;
            ' the correlated subquery checks for children.
            Exec(ConnectionString, "DELETE FROM dbRIBBON WHERE ParentId = @p AND ItemType = 1 AND NOT EXISTS (SELECT 1 FROM dbRIBBON c WHERE c.ParentId = dbRIBBON.Id)", "@p", pageId)
        End Sub
        ''' <summary>The menu options (id, text, program) that ribbon buttons can point at.</summary>
        Public Function GetOptionMenu() As DataTable
            Return Table(ConnectionString, "SELECT ID, DESCCT01 AS Opcion, PROGRAMCODE, TIPO01 FROM dbDBFILE01 ORDER BY ID")
        End Function
    End Class

    ''' <summary>The client's configuration (dbEstuderConfiguration: mail, proxy, background).</summary>
    Public Class CLS_ClientConfiguration
        Inherits CLS_BaseDataObject
        Public Function GetConfig() As Estuder.EntityObjects.CLS_EstuderConfigurationInfo
            ' When the table has no row, a new empty configuration is returned, so callers always
            ' receive an object.
            Return If(FindOne(Of Estuder.EntityObjects.CLS_EstuderConfigurationInfo)(ConnectionString, "dbEstuderConfiguration"), New Estuder.EntityObjects.CLS_EstuderConfigurationInfo)
        End Function
        Public Function Save(ByVal info As Estuder.EntityObjects.CLS_EstuderConfigurationInfo) As Integer
            Return Db.Save(ConnectionString, "dbEstuderConfiguration", info)
        End Function
        Public Sub InstallBackgroundImage(ByVal imagePath As String)
            ' An empty path or a file that does not exist is ignored silently.
            If String.IsNullOrEmpty(imagePath) OrElse Not IO.File.Exists(imagePath) Then Return
            Dim c = GetConfig()
            ' The image bytes and the file name, without its folder, replace the stored ones, and
            ' the whole configuration is saved back.
            c.Image = IO.File.ReadAllBytes(imagePath) : c.ImageName = IO.Path.GetFileName(imagePath)
            Save(c)
        End Sub
    End Class
End Namespace

Namespace MinetraLicenseService
    ''' <summary>Client of the licence web service. Every request is refused: no licence or project
    ''' look-up passes (stand-in for the licence service).</summary>
    Public Class Service
        Implements IDisposable
        Public Property AuthSoapHdValue As New AuthSoapHd
        Public Property UserAgent As String = ""
        Private Shared Function Refuse() As Exception
            Return New UnauthorizedAccessException("El servicio de licencias rechazó la solicitud.")
        End Function
        Public Function GetProject(ByVal projectId As Integer) As CLS_ProjectInfo
            ' Throws the UnauthorizedAccessException from Refuse before doing anything else, so no
            ' project is returned; GetFoliosDescargados does the same.
            Throw Refuse()
        End Function
        Public Function GetFoliosDescargados(ByVal licenseCode As String, ByVal projectCode As String) As DataTable
            Throw Refuse()
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Adds nothing to the CHK_NET project type, so Service.GetProject's result converts to it
    ''' directly, as CLS_LicenseServiceProxy.GetProject returns it.
    ''' </summary>
    Public Class CLS_ProjectInfo
        Inherits CHK_NET.EntityObjects.CLS_ProjectInfo
    End Class
End Namespace

Namespace Chk_Net.BusinessLayer
    ''' <summary>Licence and project look-ups: all go to the licence service.</summary>
    Public Class CLS_LicenseServiceProxy
        Public Function LicenseServiceActive() As Boolean
            ' The answer rests on a project-0 look-up returning something. An exception from
            ' GetProject is not caught, so with the Service above this call ends in
            ' UnauthorizedAccessException.
            Return New MinetraLicenseService.Service().GetProject(0) IsNot Nothing
        End Function
        Public Function GetProject(ByVal projectId As Integer) As CHK_NET.EntityObjects.CLS_ProjectInfo
            Return New MinetraLicenseService.Service().GetProject(projectId)
        End Function
    End Class

    Public Class CLS_Project
        Public Function GetProjectFromSys(ByVal projectId As Integer) As CHK_NET.EntityObjects.CLS_ProjectInfo
            Return New CLS_LicenseServiceProxy().GetProject(projectId)
        End Function
        ''' <summary>The project of a dbPROJECTS row, as the licence service knows it.</summary>
        Public Function GetEntityObjectDecrypt(ByVal row As DataRow) As CHK_NET.EntityObjects.CLS_ProjectInfo
            ' Only the PROJECTID column of the row is used, converted by ToInt.
            Return New CLS_LicenseServiceProxy().GetProject(ToInt(row("PROJECTID")))
        End Function
        Public Function DeserializeProjects() As List(Of CHK_NET.EntityObjects.CLS_ProjectInfo)
            ' Always a one-item list holding the project with id 0, as the licence service returns
            ' it.
            Return New List(Of CHK_NET.EntityObjects.CLS_ProjectInfo) From {New CLS_LicenseServiceProxy().GetProject(0)}
        End Function
        ''' <summary>The settings of the project, once the licence service confirms it.</summary>
        Public Function GetConnectionStringsObject(ByVal project As CHK_NET.EntityObjects.CLS_ProjectInfo) As LORVAVEX.PROCNASA.BusinessLayer.CLS_Config99
            ' Visual Basic needs Call to start a statement with a New expression. The look-up's
            ' result is discarded; an exception from it stops the method before the configuration
            ' is returned.
            Call New CLS_LicenseServiceProxy().GetProject(project.Id)
            ' The global CONFIG is returned whatever project was passed.
            Return LORVAVEX.PROCNASA.[GLOBAL].CONFIG
        End Function
    End Class

    ''' <summary>Installed satellites (dbSatellites).</summary>
    Public Class CLS_SatelliteBAL
        Public Function GetSatellite(ByVal programCode As String) As CHK_NET.EntityObjects.CLS_SatelliteInfo
            ' Uses the connection named by the empty string, like the other classes here without a
            ' ConnectionString.
            Return FindOne(Of CHK_NET.EntityObjects.CLS_SatelliteInfo)("", "dbSatellites", "ProgramCode", programCode)
        End Function
    End Class
End Namespace
