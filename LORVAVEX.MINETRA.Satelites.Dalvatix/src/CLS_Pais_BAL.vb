' Registers, seeds and serves the country catalog, which is stored as an eBook named by BookName.
' GetBookStructure combines the book metadata with the shared two-field template.
' InsertarRegistrosDefault fills an empty catalog once from a spreadsheet embedded in the
' resources. GetSimpleHelpTable and ExisteCodigoPais query the stored rows, and GetOrCreateHelp
' finds or inserts the help entry over the same header table. The columns Clave and Descripcion
' are named in each of these places, so they must change together.
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports LORVAVEX.PROCNASA.BusinessLayer

Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer

Public Class CLS_Pais_BAL
   'Intefaz que conecta directamente a la capa de Negocios y que será la
   'única referencia utilizada desde la capa de Presentación, es decir, desde la Aplicación o la Interface de Usuario

   'La capa de Negocios se encargará de invocar a métodos de la capa de Acceso de Datos para obtener los datos que serán
   'requeridos desde la interface de usuario.

   Public Const BookName As String = "ePaises-Retencion"

   'Object relations (connect to):
   'Fields
   Private m_PaisDAL As CLS_Pais_DAL
   'Constructor

   Public Sub New()
       m_PaisDAL = New CLS_Pais_DAL
   End Sub

   ''' <summary>
   ''' Reads and writes the setting on the data-layer object built in New; GetSimpleHelpTable sends
   ''' this value to SqlHelper, so it must be set before querying.
   ''' </summary>
   Public Property ConnectionString As String
       Get
           Return m_PaisDAL.ConnectionString
       End Get
       Set(ByVal value As String)
           m_PaisDAL.ConnectionString = value
       End Set
   End Property

   Public Const TemplateVersion As String = "4.1.8.8"

   ''' <summary>
   ''' Returns a new collection on each call with the key field Clave (type CLAVE, 4 characters, tab
   ''' index 0, at 5,5) and the text field Descripcion (200 characters, tab index 4, at 5,25), both
   ''' mandatory, editable and in section E. Failures are rethrown with the method name prefixed to
   ''' the message.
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
               .Description = "Código"
               .Documentation = "Código de país"
               ' This FieldName becomes the key column that the seeding loop, the help query and
               ' the help entry all refer to.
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
               .Description = "Tipo Retencion"
               .Documentation = "Nombre del país"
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
           Throw New Exception("CLS_Pais_BAL.GetFieldCollection: " & ex.Message)
       End Try
   End Function

   ''' <summary>
   ''' Packages the book: folio counters at 1, last user from the global logged-in user, active
   ''' status, and a template described by BookName that uses GetFieldCollection and
   ''' TemplateVersion; AssamblyName goes unchanged into the resulting structure.
   ''' </summary>
   Public Function GetBookStructure(ByVal AssamblyName As String) As CLS_BookStructure
       Try
           Dim _Description As String = "Book para almacenar los países"

           Dim _BookInfo As New CLS_BookInfo
           _BookInfo.ActualFolio = 1
           _BookInfo.InitialFolio = 1
           _BookInfo.LastUser = LORVAVEX.PROCNASA.[GLOBAL].gUsuario.Login
           _BookInfo.Name = BookName
           _BookInfo.Description = "Paises"
           _BookInfo.Status = CLS_BookInfo.eStatus.Active
           '
           Dim _BookTemplate As New CLS_Template
           _BookTemplate.Description = BookName
           _BookTemplate.Fields = CLS_Pais_BAL.GetFieldCollection
           _BookTemplate.Version = TemplateVersion
           '
           Return New CLS_BookStructure(AssamblyName, _BookInfo, _Description, _BookTemplate)
           '
       Catch ex As Exception
           Throw New Exception($"CLS_Pais_BAL: {ex.Message}")
       End Try
   End Function

   ''' <summary>
   ''' Se encarga verificar la existencia o vacio de la tabla y si es el caso crear los 
   ''' registros iniciales, apartir de un archivo de excel para el catalogo de países
   ''' </summary>
   Public Sub InsertarRegistrosDefault()
       Try
           '
           Dim _BookDataset As New CLS_BookDataset(BookName, "num_doc > 0")
           ' The dataset filtered on num_doc > 0 is opened first; its header table row count
           ' decides below whether anything is inserted.
           If Not _BookDataset Is Nothing Then
               ' The resource bytes are written to Temp under the current working directory,
               ' created on demand, because CLS_Excel reads from a file path.
               Dim pth = IO.Path.Combine(Environment.CurrentDirectory, "Temp")
               Dim fileName = "Paises.xls"
               If Not IO.Directory.Exists(pth) Then IO.Directory.CreateDirectory(pth)
               Dim filePath As String = IO.Path.Combine(pth, fileName)
               PROCNASA.BusinessLayer.CLS_FileAccess.WriteFile(filePath, My.Resources.Paises)
               '
               Dim _ExcelDs = CLS_Excel.GetExcelData(filePath)
               ' Only the first table read from the workbook is used; column 0 maps to Clave and
               ' column 1 to Descripcion.
               Dim dtItems As DataTable = _ExcelDs.Tables(0)
               '
               If Not dtItems Is Nothing Then
                   ' Seeding runs only when the filtered header table has no rows, so repeated
                   ' calls do not duplicate the catalog; the temp file is still produced and
                   ' removed each time.
                   If _BookDataset.HeaderTable.Rows.Count = 0 Then
                       For Each row As DataRow In dtItems.Rows
                           Dim dRow As DataRow = _BookDataset.HeaderTable.NewRow
                           ' Cell values are converted to text and trimmed, so " 01 " is stored as
                           ' "01".
                           dRow("Clave") = row(0).ToString().Trim()
                           dRow("Descripcion") = row(1).ToString().Trim()
                           _BookDataset.HeaderTable.Rows.Add(dRow)
                       Next
                       ' One Update after the loop writes all the added rows.
                       _BookDataset.Update()
                   End If
               End If
               ' Delete errors are swallowed so cleanup cannot fail the call; an exception in any
               ' earlier step skips this delete and leaves the file behind.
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
   ''' Resolves the header table for BookName with CLS_MAESTRA and runs select Clave,Descripcion
   ''' from &lt;table&gt; where NUM_DOC &gt; 0; so every stored row with a positive NUM_DOC is
   ''' returned.
   ''' </summary>
   Public Function GetSimpleHelpTable() As DataTable
       Dim m_maestra As New CLS_MAESTRA()
       Dim currTableName As String = m_maestra.GetHeaderTableName(BookName)
       Dim StatementSelect As String = $"select {"Clave"},{"Descripcion"} from {currTableName} where {"NUM_DOC"} > 0;"
       '
       Return PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(StatementSelect, ConnectionString)
   End Function

   ''' <summary>
   ''' Fetches the full help table again on each call and filters it in memory. For codigo 01 the
   ''' filter is Clave = '01'. It returns True if any current row matches.
   ''' </summary>
   Public Function ExisteCodigoPais(codigo As String) As Boolean
       Dim dt As DataTable = Me.GetSimpleHelpTable
       Dim rows As DataRow() = dt.Select($"{"Clave"} = '{codigo}'", "", DataViewRowState.CurrentRows)
       Return (Not rows Is Nothing AndAlso rows.Length > 0)
   End Function

   ''' <summary>
   ''' Returns the id of the country help entry, inserting it when none exists. It returns 0 when
   ''' GetId gives zero or less for the book name.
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
           '
           Dim _helpDAL As New CoreFoundation.eBook.DataLayer.CLS_HELP
           Dim _Tab_EstInfo As New CLS_TabEstInfo
           _Tab_EstInfo.Description = "AYUDA-Paises-Retencion"
           ' Only Description is set on the lookup object here; the first entry found is reused.
           Dim tabs = _helpDAL.FindBy(_Tab_EstInfo)
           '
           If Not tabs Is Nothing AndAlso tabs.Count > 0 Then
               helpId = tabs(0).Id
               Return (helpId)
           End If
           '
           _Tab_EstInfo.Field1 = "Clave"
           _Tab_EstInfo.Field2 = "Descripcion"
           ' These values are set only before the insert; book id 7 gives the code AF4-7, shown
           ' with the headers Clave and Nombre de País.
           _Tab_EstInfo.Code = $"AF4-{nBook}"
           _Tab_EstInfo.Header1 = "Clave"
           _Tab_EstInfo.Header2 = "Nombre de País"
           _Tab_EstInfo.TableName = currTableName
           '
           _Tab_EstInfo.Id = _helpDAL.Insert(_Tab_EstInfo)
           helpId = _Tab_EstInfo.Id
       End If
       Return helpId
   End Function

End Class
