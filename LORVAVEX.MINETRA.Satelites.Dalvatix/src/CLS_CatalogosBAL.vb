' Supplies the payment-form and payment-method catalogs in two shapes: as data tables read through
' a new CLS_CatalogosDAO, and as eBook structure definitions built in memory. Both structure
' builders follow one recipe. They fill a CLS_BookInfo, add a mandatory key field and a mandatory
' description field to a field collection, wrap those in a template stamped with TemplateVersion,
' and hand everything to CLS_BookStructure with the assembly name. The two builders differ only in
' the book name and the descriptive texts, so any change to the field layout must be made in both.
Imports LORVAVEX.PROCNASA.[GLOBAL]
Public Class CLS_CatalogosBAL

    ''' <summary>
    ''' Overwritten by each table getter, so no DAO state carries from one call to the next.
    ''' </summary>
    Private m_CatalogosDAO As CLS_CatalogosDAO

    Public Const BookNameFormasPago As String = "eFact_FormaPago"   'ESTO ES LA ULTIMA PARTE DEL NOMBRE DE LOS LIBROS DINAMICOS QUE SE CREAN.
    Public Const BookNameMetodosPago As String = "eFact_MetodoPago" 'ESTO ES LA ULTIMA PARTE DEL NOMBRE DE LOS LIBROS DINAMICOS QUE SE CREAN.
    ''' <summary>
    ''' The same string becomes the Version of both templates, so changing it affects both catalog
    ''' books at once.
    ''' </summary>
    Public Const TemplateVersion As String = "3.6.6.8"

    Public Function GetFormasPagoTable() As DataTable
        Try
            ' A fresh DAO is created per call, so the table comes from whatever the DAO reads at
            ' that moment.
            Me.m_CatalogosDAO = New CLS_CatalogosDAO
            Return Me.m_CatalogosDAO.GetFormasPagoTable()
        Catch ex As Exception
            ' The caught exception is rethrown as is, so callers receive the DAO's original
            ' exception type.
            Throw ex
        End Try

    End Function

    Public Function GetMetodosPagoTable() As DataTable
        Try
            Me.m_CatalogosDAO = New CLS_CatalogosDAO
            Return Me.m_CatalogosDAO.GetMetodosPagoTable()
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Public Function GetFormaPagoBookStructure() As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
        Try
            '--------------------------- Campos de Captura ---------------------------------
            Dim Fields As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection
            Dim FieldInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            Dim BookDescription As String = "Book para almacenar catalogo de Formas de Pago."

            Dim BI As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            With BI
                ' Both folio counters start at 1, so a newly created book begins numbering from
                ' its first folio.
                .ActualFolio = 1
                .InitialFolio = 1
                ' Reads the login of the current gUsuario; if that object is not set, the access
                ' fails inside the Try and surfaces through the prefixed message below.
                .LastUser = gUsuario.Login
                ' This name is reused as the template Description, so book and template always
                ' carry the same name.
                .Name = BookNameFormasPago
                .Description = "Catalogo Formas de Pago"
                .Status = CoreFoundation.eBook.EntityObjects.CLS_BookInfo.eStatus.BOOK_ACTIVE
            End With

            Fields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection
            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With FieldInfo
                ' Key field: BaseField 0, TabIndex 0, at Y 0 with width 112. The description field
                ' below is BaseField 1, TabIndex 5, placed 20 units lower and 400 wide, so the key
                ' comes first on screen and in tab order.
                .BaseField = 0
                .Coord_X = 0
                .Coord_Y = 0
                .Description = "Clave"
                .Documentation = "Clave de la Forma de Pago"
                .FieldName = "Clave"
                .FieldType = "CLAVE"
                .isMandatory = True
                ' Key values are limited to Length 20, while the description allows 500.
                .Length = 20
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 0
                .Width = 112
            End With
            Fields.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With FieldInfo
                .BaseField = 1
                .Coord_X = 0
                .Coord_Y = 20
                .Description = "Descripcion"
                .Documentation = "Descripcion de Forma de Pago"
                .FieldName = "Descripcion"
                .FieldType = "TEXTO"
                .isMandatory = True
                .Length = 500
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 5
                .Width = 400
            End With
            Fields.Add(FieldInfo)

            Dim FormaPagoTemplate As New CoreFoundation.eBook.BusinessLayer.CLS_Template
            With FormaPagoTemplate
                .Description = BI.Name
                .Fields = Fields
                .Version = TemplateVersion
            End With

            ' My.Resources.AssemblyName ties the structure to this assembly, alongside the book
            ' info, description and template built above.
            Return New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(My.Resources.AssemblyName, BI, BookDescription, FormaPagoTemplate)
        Catch ex As Exception
            Dim sMsg As String = "eFact.GetFormaPagoBookStructure: " & ex.Message
            Console.WriteLine(sMsg)
            ' Callers get a plain Exception whose message starts with the method name; only the
            ' original message text is carried over.
            Throw New Exception(sMsg)
        End Try
    End Function

    ''' <summary>
    ''' Same layout as GetFormaPagoBookStructure, with field for field identical values; only the
    ''' book name and the texts differ.
    ''' </summary>
    Public Function GetMetodoPagoBookStructure() As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
        Try
            '--------------------------- Campos de Captura ---------------------------------
            Dim Fields As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection
            Dim FieldInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            Dim BookDescription As String = "Book para almacenar catalogo de Metodos de Pago."

            Dim BI As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            With BI
                .ActualFolio = 1
                .InitialFolio = 1
                .LastUser = gUsuario.Login
                ' The method-of-payment book name keeps this catalog separate from the
                ' payment-form book, although both templates are identical.
                .Name = BookNameMetodosPago
                .Description = "Catalogo Metodo de Pago"
                .Status = CoreFoundation.eBook.EntityObjects.CLS_BookInfo.eStatus.BOOK_ACTIVE
            End With

            Fields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection
            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With FieldInfo
                .BaseField = 0
                .Coord_X = 0
                .Coord_Y = 0
                .Description = "Clave"
                .Documentation = "Clave del Metodo de Pago"
                .FieldName = "Clave"
                .FieldType = "CLAVE"
                .isMandatory = True
                .Length = 20
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 0
                .Width = 112
            End With
            Fields.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With FieldInfo
                .BaseField = 1
                .Coord_X = 0
                .Coord_Y = 20
                .Description = "Descripcion"
                .Documentation = "Descripcion del Metodo de Pago"
                .FieldName = "Descripcion"
                .FieldType = "TEXTO"
                .isMandatory = True
                .Length = 500
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 5
                .Width = 400
            End With
            Fields.Add(FieldInfo)

            Dim MetodoPagoTemplate As New CoreFoundation.eBook.BusinessLayer.CLS_Template
            With MetodoPagoTemplate
                .Description = BI.Name
                .Fields = Fields
                .Version = TemplateVersion
            End With

            Return New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(My.Resources.AssemblyName, BI, BookDescription, MetodoPagoTemplate)
        Catch ex As Exception
            Dim sMsg As String = "eFact.GetMetodoPagoBookStructure: " & ex.Message
            Console.WriteLine(sMsg)
            ' The message is prefixed with this method's name, as in the payment-form builder.
            Throw New Exception(sMsg)
        End Try
    End Function

End Class
