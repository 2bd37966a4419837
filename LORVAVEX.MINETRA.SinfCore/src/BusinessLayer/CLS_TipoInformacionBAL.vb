Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

Namespace BusinessLayer
''' <summary>
''' Holds no state, so one instance can build this layout any number of times.
''' </summary>
Public Class CLS_TipoInformacionBAL

    ''' <summary>
    ''' Builds the entry form layout for information types: the key field, then the description 20
    ''' units lower. TabIndex 5 and 10 fix the tab order. Every call returns new objects.
    ''' </summary>
    Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
        Dim CollectionTemplateFields As New CLS_Template_Field_Collection

        ' Key field at the top left, visible and editable.
        Dim m_TemplateFields As New CLS_Template_Fields
        m_TemplateFields.Coord_X = 5
        m_TemplateFields.Coord_Y = 5
        m_TemplateFields.Description = "Clave del tipo de información"
        m_TemplateFields.FieldName = "CveTipoInf"
        m_TemplateFields.FieldType = "CLAVE"
        m_TemplateFields.Hide = False
        m_TemplateFields.Length = 50
        m_TemplateFields.Letter = ""
        m_TemplateFields.Read_Only = False
        m_TemplateFields.SectionType = "E"c
        m_TemplateFields.TabIndex = 5
        m_TemplateFields.Width = 112
        CollectionTemplateFields.Add(m_TemplateFields)

        ' A fresh object is made so that setting the second field cannot change the first one
        ' already in the collection.
        m_TemplateFields = New CLS_Template_Fields
        m_TemplateFields.Coord_X = 5
        ' A Y of 25 is the key's Y of 5 plus 20, which places the description just below the key.
        m_TemplateFields.Coord_Y = 25
        m_TemplateFields.Description = "Descripción"
        m_TemplateFields.FieldName = "Descripcion"
        m_TemplateFields.FieldType = "TEXTO"
        m_TemplateFields.Hide = False
        m_TemplateFields.Length = 50
        m_TemplateFields.Letter = ""
        m_TemplateFields.Read_Only = False
        m_TemplateFields.SectionType = "E"c
        m_TemplateFields.TabIndex = 10
        ' A width of 400, against the key's 112, gives the description the wider box; both fields
        ' share section E and length 50.
        m_TemplateFields.Width = 400
        CollectionTemplateFields.Add(m_TemplateFields)

        ' The collection has received exactly two fields, the key added before the description.
        Return CollectionTemplateFields
    End Function
End Class
End Namespace
