' Registers, seeds and serves the state catalog, which is stored as an eBook named by BookName.
' GetBookStructure combines the book metadata with the template from the shared
' GetFieldCollection. InsertarRegistrosDefault fills an empty catalog from a spreadsheet embedded
' in the resources. GetSimpleHelpTable and ExisteClaveEstado read the catalog back through SQL,
' and GetOrCreateHelp links the catalog to a help entry. All of these rely on the column names
' Clave and Descripcion, so renaming a template field means changing the seeding, the query and
' the help code as well.
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports LORVAVEX.PROCNASA.BusinessLayer

Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer

Public Class CLS_Estado_BAL
   'Intefaz que conecta directamente a la capa de Negocios y que será la
   'única referencia utilizada desde la capa de Presentación, es decir, desde la Aplicación o la Interface de Usuario
   'La capa de Negocios se encargará de invocar a métodos de la capa de Acceso de Datos para obtener los datos que serán
   'requeridos desde la interface de usuario.

   Public Const BookName As String = "eEstados-Retencion"

   'Object relations (connect to):
   'Fields
   Private m_EstadoDAL As CLS_Estado_DAL
   'Constructor

   Public Sub New()
       m_EstadoDAL = New CLS_Estado_DAL
   End Sub

   ''' <summary>
   ''' Reads and writes the setting on the data-layer object built in the constructor, so it works
   ''' right after New; GetSimpleHelpTable hands this value to SqlHelper, so set it before any
   ''' query.
   ''' </summary>
   Public Property ConnectionString As String
       Get
           Return m_EstadoDAL.ConnectionString
       End Get
       Set(ByVal value As String)
           m_EstadoDAL.ConnectionString = value
       End Set
   End Property

   Public Const TemplateVersion As String = "4.1.8.8"

   ''' <summary>
   ''' Builds a new collection on each call with two mandatory, editable fields in section E: the
   ''' key Clave (type CLAVE, 4 characters, tab index 0, at 5,5) and the name Descripcion (type
   ''' TEXTO, 200 characters, tab index 4, at 5,25). Any failure is rethrown with a new exception
   ''' whose message carries the method prefix.
   ''' </summary>
   Public Shared Function GetFieldCollection() As CLS_Template_Field_Collection
       Try
           '
           Dim _BookTemplateFieldCollection As New CLS_Template_Field_Collection
           '
           Dim _BookTemplateField As New CLS_Template_Fields
           With _BookTemplateField
               .BaseField = 1
               .Coord_X = 5
               .Coord_Y = 5
               .Description = "Clave"
               .Documentation = "Clave de estado"
               ' The FieldName values here are the column names that the seeding loop, the help
               ' query and the help entry use.
               .FieldName = "Clave"
               .FieldType = "CLAVE"
               .isMandatory = True
               .Length = 4
               .Letter = ""
               .Read_Only = False
               .SectionType = "E"
               .TabIndex = 0
           End With
           '
           _BookTemplateFieldCollection.Add(_BookTemplateField)
           '
           _BookTemplateField = New CLS_Template_Fields
           With _BookTemplateField
               .BaseField = 2
               .Coord_X = 5
               .Coord_Y = 25
               .Description = "Estado"
               .Documentation = "Nombre del Estado"
               .FieldName = "Descripcion"
               .FieldType = "TEXTO"
               .isMandatory = True
               .Length = 200
               .Letter = ""
               .Read_Only = False
               .SectionType = "E"
               .TabIndex = 4
           End With
           '
           _BookTemplateFieldCollection.Add(_BookTemplateField)
           '
           Return _BookTemplateFieldCollection
           '
       Catch ex As Exception
           Throw New Exception("CLS_Estado.GetFieldCollection: " & ex.Message)
       End Try
   End Function

   ''' <summary>
   ''' Assembles the book definition: folio counters starting at 1, last user taken from the global
   ''' logged-in user, active status, and a template described by BookName with the shared fields
   ''' and TemplateVersion; AssamblyName is passed through unchanged.
   ''' </summary>
   Public Function GetBookStructure(ByVal AssamblyName As String) As CLS_BookStructure
       Try
           Dim _Description As String = "Book para almacenar los Estados"

           Dim _BookInfo As New CLS_BookInfo
           _BookInfo.ActualFolio = 1
           _BookInfo.InitialFolio = 1
           _BookInfo.LastUser = LORVAVEX.PROCNASA.[GLOBAL].gUsuario.Login
           _BookInfo.Name = BookName
           _BookInfo.Description = "Estados"
           _BookInfo.Status = CLS_BookInfo.eStatus.Active
           '
           Dim _BookTemplate As New CLS_Template
           _BookTemplate.Description = BookName
           _BookTemplate.Fields = CLS_Estado_BAL.GetFieldCollection
           _BookTemplate.Version = TemplateVersion
           '
           Return New CLS_BookStructure(AssamblyName, _BookInfo, _Description, _BookTemplate)
           '
       Catch ex As Exception
           Throw New Exception($"CLS_Estado_BAL: {ex.Message}")
       End Try
   End Function

   ''' <summary>
   ''' Se encarga verificar la existencia o vacio de la tabla y si es el caso crear los 
   ''' registros iniciales, apartir de un archivo de excel para el catalogo de estados
   ''' </summary>
   Public Sub InsertarRegistrosDefault()
       Try
           '
           Dim _BookDataset As New CLS_BookDataset(BookName, "num_doc > 0")
           ' The dataset is opened with the filter num_doc > 0 before the spreadsheet is touched;
           ' its header table decides below whether seeding happens.
           If Not _BookDataset Is Nothing Then
               ' The embedded spreadsheet is written to a Temp folder under the current working
               ' directory, which is created if absent, so CLS_Excel can read it from disk.
               Dim pth = IO.Path.Combine(Environment.CurrentDirectory, "Temp")
               Dim fileName = "Estados.xls"
               If Not IO.Directory.Exists(pth) Then IO.Directory.CreateDirectory(pth)
               Dim filePath As String = IO.Path.Combine(pth, fileName)
               PROCNASA.BusinessLayer.CLS_FileAccess.WriteFile(filePath, My.Resources.Estados)
               '
               Dim _ExcelDs = CLS_Excel.GetExcelData(filePath)
               ' Only the first table of the workbook is used; column 0 supplies the key and
               ' column 1 the name.
               Dim dtItems As DataTable = _ExcelDs.Tables(0)
               '
               If Not dtItems Is Nothing Then
                   ' Rows are added only when the filtered header table is empty, so running this
                   ' again on a seeded catalog inserts nothing, though the file is still written,
                   ' read and deleted each time.
                   If _BookDataset.HeaderTable.Rows.Count = 0 Then
                       For Each row As DataRow In dtItems.Rows
                           Dim dRow As DataRow = _BookDataset.HeaderTable.NewRow
                           ' Both values are trimmed before storing, so a cell " 01 " is saved as
                           ' "01".
                           dRow("Clave") = row(0).ToString().Trim()
                           dRow("Descripcion") = row(1).ToString().Trim()
                           _BookDataset.HeaderTable.Rows.Add(dRow)
                       Next
                       ' A single Update after the loop persists every row that was added.
                       _BookDataset.Update()
                   End If
               End If
               ' A failed delete is swallowed so it cannot fail the seeding; if any earlier step
               ' throws, this delete is not reached and the file stays in Temp.
               Try
                   IO.File.Delete(filePath)
               Catch ex As Exception
               End Try
           End If
       Catch ex1 As Exception
           Throw ex1
       End Try
   End Sub

   ''' <summary>
   ''' Resolves the header table from BookName through CLS_MAESTRA. The interpolated literals yield
   ''' plain text such as select Clave,Descripcion from &lt;table&gt; where NUM_DOC &gt; 0; so every
   ''' stored row with a positive NUM_DOC is returned.
   ''' </summary>
   Public Function GetSimpleHelpTable() As DataTable
       Dim m_maestra As New CLS_MAESTRA()
       Dim currTableName As String = m_maestra.GetHeaderTableName(BookName)
       Dim StatementSelect As String = $"select {"Clave"},{"Descripcion"} from {currTableName} where {"NUM_DOC"} > 0;"
       '
       Return PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(StatementSelect, ConnectionString)
   End Function

   ''' <summary>
   ''' Reloads the whole help table on each call and filters it in memory. The code is placed inside
   ''' quotes, so codigo 01 gives the filter Clave = '01'. The result is True when at least one
   ''' current row matches.
   ''' </summary>
   Public Function ExisteClaveEstado(codigo As String) As Boolean
       Dim dt As DataTable = Me.GetSimpleHelpTable
       Dim rows As DataRow() = dt.Select($"{"Clave"} = '{codigo}'", "", DataViewRowState.CurrentRows)
       Return (Not rows Is Nothing AndAlso rows.Length > 0)
   End Function

   ''' <summary>
   ''' Returns the help entry id for this catalog, creating the entry if needed. When GetId gives
   ''' zero or less, it returns 0 and nothing is created.
   ''' </summary>
   Public Function GetOrCreateHelp() As Integer
       Dim _book As New CLS_Book
       Dim nBook As Integer = _book.GetId(BookName)
       '
       Dim m_maestra As New CLS_MAESTRA()
       Dim currTableName As String = m_maestra.GetHeaderTableName(BookName)
       '
       Dim helpId As Integer = 0
       If (nBook > 0) Then
           Dim _helpDAL As New CoreFoundation.eBook.DataLayer.CLS_HELP
           Dim _Tab_EstInfo As New CLS_TabEstInfo
           _Tab_EstInfo.Description = "AYUDA-Estados-Retencion"
           ' At this point the lookup object carries only its Description; when there are several
           ' matches, the first one's id is returned.
           Dim tabs = _helpDAL.FindBy(_Tab_EstInfo)
           '
           If Not tabs Is Nothing AndAlso tabs.Count > 0 Then
               helpId = tabs(0).Id
               Return (helpId)
           End If
           '
           _Tab_EstInfo.Field1 = "Clave"
           _Tab_EstInfo.Field2 = "Descripcion"
           _Tab_EstInfo.Code = $"AF4-{nBook}"
           _Tab_EstInfo.Header1 = "Clave"
           _Tab_EstInfo.Header2 = "Nombre de Estado"
           _Tab_EstInfo.TableName = currTableName
           '
           _Tab_EstInfo.Id = _helpDAL.Insert(_Tab_EstInfo)
           helpId = _Tab_EstInfo.Id
       End If
       Return helpId
   End Function

End Class
