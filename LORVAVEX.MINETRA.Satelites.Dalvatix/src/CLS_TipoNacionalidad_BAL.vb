' Defines the nationality-type catalog book and manages its help entry. GetBookStructure combines
' the metadata with the single-field template from the shared GetFieldCollection; it sets the
' header table name to BookName and marks the book as belonging to a module. GetOrCreateHelp finds
' or inserts a one-column help entry over that header table. VerifyDefaults hands default-row
' checking to the data layer. The field name TipoNacion appears in both the template and the help
' entry, so the two must stay in step.
Imports LORVAVEX.PROCNASA.[GLOBAL]

Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer

Public Class CLS_TipoNacionalidad_BAL
   'Intefaz que conecta directamente a la capa de Negocios y que será la
   'única referencia utilizada desde la capa de Presentación, es decir, desde la Aplicación o la Interface de Usuario

   'La capa de Negocios se encargará de invocar a métodos de la capa de Acceso de Datos para obtener los datos que serán
   'requeridos desde la interface de usuario.

   Public Const BookName As String = "Retencion_Nacionalidad"

   'Object relations (connect to):
   'Fields
   Private m_TipoNacionalidadDAL As CLS_TipoNacionalidad_DAL
   'Constructor

   Public Sub New()
       m_TipoNacionalidadDAL = New CLS_TipoNacionalidad_DAL
   End Sub

   ''' <summary>
   ''' Reads and writes the connection setting held by the data-layer object created in the
   ''' constructor.
   ''' </summary>
   Public Property ConnectionString As String
       Get
           Return m_TipoNacionalidadDAL.ConnectionString
       End Get
       Set(ByVal value As String)
           m_TipoNacionalidadDAL.ConnectionString = value
       End Set
   End Property

   Public Const TemplateVersion As String = "4.1.9.9"

   ''' <summary>
   ''' Builds a new collection on each call holding one mandatory, editable TEXTO field, TipoNacion,
   ''' 50 characters long, at tab index 0 in section E. Failures are rethrown with a prefixed
   ''' message.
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
               .Description = "Tipo de Nacionalidad"
               .Documentation = "Establece el tipo de nacionalidad ya sea nacional o extranjero"
               .FieldName = "TipoNacion"
               .FieldType = "TEXTO"
               .isMandatory = True
               .Length = 50
               .Letter = ""
               .Read_Only = False
               .SectionType = "E"
               .TabIndex = 0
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
   ''' Along with folio counters at 1, the global login as last user and active status, this sets
   ''' HeaderTableName to BookName and IsForModule, so the header table name matches the book name.
   ''' </summary>
   Public Function GetBookStructure(ByVal AssamblyName As String) As CLS_BookStructure
       Try
           Dim _Description As String = "Book para almacenar los tipos de nacionalliad de retenciones"

           Dim _BookInfo As New CLS_BookInfo
           _BookInfo.ActualFolio = 1
           _BookInfo.InitialFolio = 1
           _BookInfo.LastUser = LORVAVEX.PROCNASA.[GLOBAL].gUsuario.Login
           _BookInfo.HeaderTableName = BookName
           _BookInfo.IsForModule = True
           _BookInfo.Name = BookName
           _BookInfo.Description = "Tipos de Nacionalidad"
           _BookInfo.Status = CLS_BookInfo.eStatus.Active
           '
           Dim _BookTemplate As New CLS_Template
           _BookTemplate.Description = BookName
           _BookTemplate.Fields = CLS_TipoNacionalidad_BAL.GetFieldCollection
           _BookTemplate.Version = TemplateVersion
           '
           Return New CLS_BookStructure(AssamblyName, _BookInfo, _Description, _BookTemplate)
           '
       Catch ex As Exception
           Throw New Exception($"CLS_TipoNacionalidad_BAL: {ex.Message}")
       End Try
   End Function

   ''' <summary>
   ''' Returns the help entry id, or 0 when GetId reports no book (zero or less). An entry found by
   ''' description alone is reused, with the first match winning.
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
           _Tab_EstInfo.Description = "AYUDA-TipoNacionalidad-Retencion"
           Dim tabs = _helpDAL.FindBy(_Tab_EstInfo)
           '
           If Not tabs Is Nothing AndAlso tabs.Count > 0 Then
               helpId = tabs(0).Id
               Return (helpId)
           End If
           '
           _Tab_EstInfo.Field1 = "TipoNacion"
           _Tab_EstInfo.Code = $"AF4-{nBook}"
           _Tab_EstInfo.Header1 = "Nacionalidad"
           _Tab_EstInfo.TableName = currTableName
           '
           _Tab_EstInfo.Id = _helpDAL.Insert(_Tab_EstInfo)
           helpId = _Tab_EstInfo.Id
       End If
       Return helpId
   End Function

   ''' <summary>
   ''' Which rows count as defaults, and how missing ones are added, is decided by the data layer's
   ''' verifyDefaultRegisters.
   ''' </summary>
   Public Sub VerifyDefaults()
       m_TipoNacionalidadDAL.verifyDefaultRegisters()
   End Sub
End Class
