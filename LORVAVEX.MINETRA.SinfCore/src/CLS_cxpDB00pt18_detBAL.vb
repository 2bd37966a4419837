''' <summary>
''' Describes a fixed data-capture template as a book structure for the CoreFoundation eBook layer.
''' GetBookStructure builds the book info and a template, names both after m_BookName, and fills the
''' template with the field list that GetTemplateFieldCollection returns. That field list is rebuilt
''' from hard-coded values on each call and holds sixteen entries laid out in two columns. No state
''' is kept between calls apart from the constants, so the two methods can be called in any order
''' and any number of times.
''' </summary>
Public Class CLS_cxpDB00pt18_detBAL
#Region "VARIABLES"
	Public Const m_BookDescription As String = ""
	Public Const m_Version As String = "4.1.6.9"
	''' <summary>
	''' Public constants can be read without an instance. GetBookStructure uses this one value for
	''' the book's name, description and header table name, for the template description and for the
	''' caption text, so changing it renames all of them together.
	''' </summary>
	Public Const m_BookName As String = "cxpDB00pt18_det"
#End Region
#Region "FUNCIONES"
	''' <summary>
	''' Builds the result in three steps: first the book info, then the template with its fields,
	''' then the structure itself. The structure receives AssemblyName unchanged, along with a
	''' caption built from m_BookName. Any exception from these steps comes back wrapped, including
	''' one raised while the field list is built.
	''' </summary>
	Public Function GetBookStructure(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
		Try

			' All three properties take the same constant, so the header table name always equals
			' the book name.
			Dim l_BookInfo As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
			l_BookInfo.Description = m_BookName
			l_BookInfo.HeaderTableName = m_BookName
			l_BookInfo.Name = m_BookName

			Dim l_Template As New CoreFoundation.eBook.BusinessLayer.CLS_Template
			l_Template.Description = m_BookName
			' A new call is made for every structure, so each structure gets its own freshly built
			' field list, and edits to one structure's fields do not reach another's.
			l_Template.Fields = GetTemplateFieldCollection()

			' The third argument is caption text made by joining a fixed prefix with m_BookName.
			Return New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, l_BookInfo, "Book para la captura: " & " '" & m_BookName & ".", l_Template)
		Catch ex As Exception
			' Rethrows as a plain Exception whose message is prefixed with the method name. The
			' original stays as InnerException, so callers can still see its type and stack trace.
			Throw New System.Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
		End Try
	End Function

	''' <summary>
	''' Each block fills one field definition and adds it to the collection, so the order of the
	''' blocks is the order of the fields in the result. Nothing is caught here: a failure goes
	''' straight to the caller, and through GetBookStructure it arrives wrapped.
	''' </summary>
	Public Function GetTemplateFieldCollection() As CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
		Dim l_Template_Field_Collection As New CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
		' One variable serves every field. Each later block assigns it a new instance before
		' setting properties. A block left without that New line would start from the previous
		' field's values.
		Dim l_Template_Fields As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
		'llenado de campos
		'cxpDB00pt18_detBOOK.Folio18,
		l_Template_Fields.Coord_X = 5
		' The left column sits at X = 5, and Y grows by 20 per field: 5, 25, 45 and so on up to
		' 185 for the tenth field. A field inserted here means shifting the Y of every later field
		' in this column by 20.
		l_Template_Fields.Coord_Y = 5
		l_Template_Fields.Description = "Folio18"
		l_Template_Fields.FieldName = "Folio18"
		l_Template_Fields.FieldType = "NUMERO"
		l_Template_Fields.Hide = False
		' Length and Width are set independently. Length varies by field (50 here, 100 for most,
		' 400 for the last one), while Width is 112 for every field.
		l_Template_Fields.Length = 50
		' Letter values advance from A to M in block order across the fields that set one.
		l_Template_Fields.Letter = "A"
		l_Template_Fields.Read_Only = False
		' All sixteen fields share section E and are set with Hide and Read_Only both False.
		l_Template_Fields.SectionType = "E"
		' TabIndex starts at 5 and rises by one per block up to 20, following block order rather
		' than screen position. After the tenth field the tab order jumps from the bottom of the
		' left column (Y = 185) to the top of the right column (Y = 65).
		l_Template_Fields.TabIndex = 5
		l_Template_Fields.Width = 112
		l_Template_Field_Collection.Add(l_Template_Fields)

		'cxpDB00pt18_detBOOK.CveBen18,
		l_Template_Fields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
		l_Template_Fields.Coord_X = 5
		l_Template_Fields.Coord_Y = 25
		l_Template_Fields.Description = "CveBen18"
		l_Template_Fields.FieldName = "CveBen18"
		' CveBen18 is the only field typed CLAVE; every other field is NUMERO or TEXTO.
		l_Template_Fields.FieldType = "CLAVE"
		l_Template_Fields.Hide = False
		l_Template_Fields.Length = 50
		l_Template_Fields.Letter = ""
		l_Template_Fields.Read_Only = False
		l_Template_Fields.SectionType = "E"
		l_Template_Fields.TabIndex = 6
		l_Template_Fields.Width = 112
		l_Template_Field_Collection.Add(l_Template_Fields)

		'cxpDB00pt18_detBOOK.DesBen18,
		l_Template_Fields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
		l_Template_Fields.Coord_X = 5
		l_Template_Fields.Coord_Y = 45
		l_Template_Fields.Description = "DesBen18"
		l_Template_Fields.FieldName = "DesBen18"
		l_Template_Fields.FieldType = "TEXTO"
		l_Template_Fields.Hide = False
		l_Template_Fields.Length = 100
		l_Template_Fields.Letter = ""
		l_Template_Fields.Read_Only = False
		l_Template_Fields.SectionType = "E"
		l_Template_Fields.TabIndex = 7
		l_Template_Fields.Width = 112
		l_Template_Field_Collection.Add(l_Template_Fields)

		'cxpDB00pt18_detBOOK.NumFactura,
		l_Template_Fields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
		l_Template_Fields.Coord_X = 5
		l_Template_Fields.Coord_Y = 65
		l_Template_Fields.Description = "NumFactura"
		l_Template_Fields.FieldName = "NumFactura"
		l_Template_Fields.FieldType = "NUMERO"
		l_Template_Fields.Hide = False
		l_Template_Fields.Length = 100
		l_Template_Fields.Letter = "B"
		l_Template_Fields.Read_Only = False
		l_Template_Fields.SectionType = "E"
		l_Template_Fields.TabIndex = 8
		l_Template_Fields.Width = 112
		l_Template_Field_Collection.Add(l_Template_Fields)

		'cxpDB00pt18_detBOOK.MontoOriginal,
		l_Template_Fields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
		l_Template_Fields.Coord_X = 5
		l_Template_Fields.Coord_Y = 85
		l_Template_Fields.Description = "MontoOriginal"
		l_Template_Fields.FieldName = "MontoOriginal"
		l_Template_Fields.FieldType = "NUMERO"
		l_Template_Fields.Hide = False
		l_Template_Fields.Length = 100
		l_Template_Fields.Letter = "C"
		l_Template_Fields.Read_Only = False
		l_Template_Fields.SectionType = "E"
		l_Template_Fields.TabIndex = 9
		l_Template_Fields.Width = 112
		l_Template_Field_Collection.Add(l_Template_Fields)

		'cxpDB00pt18_detBOOK.IVAoriginal,
		l_Template_Fields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
		l_Template_Fields.Coord_X = 5
		l_Template_Fields.Coord_Y = 105
		l_Template_Fields.Description = "IVAoriginal"
		l_Template_Fields.FieldName = "IVAoriginal"
		l_Template_Fields.FieldType = "NUMERO"
		l_Template_Fields.Hide = False
		l_Template_Fields.Length = 100
		l_Template_Fields.Letter = "D"
		l_Template_Fields.Read_Only = False
		l_Template_Fields.SectionType = "E"
		l_Template_Fields.TabIndex = 10
		l_Template_Fields.Width = 112
		l_Template_Field_Collection.Add(l_Template_Fields)

		'cxpDB00pt18_detBOOK.CantPagarProv,
		l_Template_Fields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
		l_Template_Fields.Coord_X = 5
		l_Template_Fields.Coord_Y = 125
		l_Template_Fields.Description = "CantPagarProv"
		l_Template_Fields.FieldName = "CantPagarProv"
		l_Template_Fields.FieldType = "NUMERO"
		l_Template_Fields.Hide = False
		l_Template_Fields.Length = 100
		l_Template_Fields.Letter = "E"
		l_Template_Fields.Read_Only = False
		l_Template_Fields.SectionType = "E"
		l_Template_Fields.TabIndex = 11
		l_Template_Fields.Width = 112
		l_Template_Field_Collection.Add(l_Template_Fields)

		'cxpDB00pt18_detBOOK.IVAacreditable,
		l_Template_Fields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
		l_Template_Fields.Coord_X = 5
		l_Template_Fields.Coord_Y = 145
		l_Template_Fields.Description = "IVAacreditable"
		l_Template_Fields.FieldName = "IVAacreditable"
		l_Template_Fields.FieldType = "NUMERO"
		l_Template_Fields.Hide = False
		l_Template_Fields.Length = 100
		l_Template_Fields.Letter = "F"
		l_Template_Fields.Read_Only = False
		l_Template_Fields.SectionType = "E"
		l_Template_Fields.TabIndex = 12
		l_Template_Fields.Width = 112
		l_Template_Field_Collection.Add(l_Template_Fields)

		'cxpDB00pt18_detBOOK.IdSupplier,
		l_Template_Fields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
		l_Template_Fields.Coord_X = 5
		l_Template_Fields.Coord_Y = 165
		l_Template_Fields.Description = "IdSupplier"
		l_Template_Fields.FieldName = "IdSupplier"
		l_Template_Fields.FieldType = "NUMERO"
		l_Template_Fields.Hide = False
		l_Template_Fields.Length = 100
		l_Template_Fields.Letter = "G"
		l_Template_Fields.Read_Only = False
		l_Template_Fields.SectionType = "E"
		l_Template_Fields.TabIndex = 13
		l_Template_Fields.Width = 112
		l_Template_Field_Collection.Add(l_Template_Fields)

		'cxpDB00pt18_detBOOK.RFCSupplier,
		l_Template_Fields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
		l_Template_Fields.Coord_X = 5
		l_Template_Fields.Coord_Y = 185
		l_Template_Fields.Description = "RFCSupplier"
		l_Template_Fields.FieldName = "RFCSupplier"
		l_Template_Fields.FieldType = "TEXTO"
		l_Template_Fields.Hide = False
		l_Template_Fields.Length = 100
		l_Template_Fields.Letter = "G"
		l_Template_Fields.Read_Only = False
		l_Template_Fields.SectionType = "E"
		l_Template_Fields.TabIndex = 14
		l_Template_Fields.Width = 112
		l_Template_Field_Collection.Add(l_Template_Fields)


		'cxpDB00pt18_detBOOK.RetIVA,
		l_Template_Fields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
		' The right column starts here at X = 350, Y = 65, level with NumFactura on the left, and
		' steps by 20 down to 165. Its six fields therefore line up with the left column's rows
		' from NumFactura to IdSupplier.
		l_Template_Fields.Coord_X = 350
		l_Template_Fields.Coord_Y = 65
		l_Template_Fields.Description = "RetIVA"
		l_Template_Fields.FieldName = "RetIVA"
		l_Template_Fields.FieldType = "NUMERO"
		l_Template_Fields.Hide = False
		l_Template_Fields.Length = 100
		l_Template_Fields.Letter = "H"
		l_Template_Fields.Read_Only = False
		l_Template_Fields.SectionType = "E"
		l_Template_Fields.TabIndex = 15
		l_Template_Fields.Width = 112
		l_Template_Field_Collection.Add(l_Template_Fields)

		'cxpDB00pt18_detBOOK.RetISR,
		l_Template_Fields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
		l_Template_Fields.Coord_X = 350
		l_Template_Fields.Coord_Y = 85
		l_Template_Fields.Description = "RetISR"
		l_Template_Fields.FieldName = "RetISR"
		l_Template_Fields.FieldType = "NUMERO"
		l_Template_Fields.Hide = False
		l_Template_Fields.Length = 100
		l_Template_Fields.Letter = "I"
		l_Template_Fields.Read_Only = False
		l_Template_Fields.SectionType = "E"
		l_Template_Fields.TabIndex = 16
		l_Template_Fields.Width = 112
		l_Template_Field_Collection.Add(l_Template_Fields)

		'cxpDB00pt18_detBOOK.Ret4Fletes,
		l_Template_Fields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
		l_Template_Fields.Coord_X = 350
		l_Template_Fields.Coord_Y = 105
		l_Template_Fields.Description = "Ret4Fletes"
		l_Template_Fields.FieldName = "Ret4Fletes"
		l_Template_Fields.FieldType = "NUMERO"
		l_Template_Fields.Hide = False
		l_Template_Fields.Length = 100
		l_Template_Fields.Letter = "J"
		l_Template_Fields.Read_Only = False
		l_Template_Fields.SectionType = "E"
		l_Template_Fields.TabIndex = 17
		l_Template_Fields.Width = 112
		l_Template_Field_Collection.Add(l_Template_Fields)

		'cxpDB00pt18_detBOOK.RetIVAxArren,
		l_Template_Fields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
		l_Template_Fields.Coord_X = 350
		l_Template_Fields.Coord_Y = 125
		l_Template_Fields.Description = "RetIVAxArren"
		l_Template_Fields.FieldName = "RetIVAxArren"
		l_Template_Fields.FieldType = "NUMERO"
		l_Template_Fields.Hide = False
		l_Template_Fields.Length = 100
		l_Template_Fields.Letter = "K"
		l_Template_Fields.Read_Only = False
		l_Template_Fields.SectionType = "E"
		l_Template_Fields.TabIndex = 18
		l_Template_Fields.Width = 112
		l_Template_Field_Collection.Add(l_Template_Fields)

		'cxpDB00pt18_detBOOK.RetISRxArren
		l_Template_Fields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
		l_Template_Fields.Coord_X = 350
		l_Template_Fields.Coord_Y = 145
		l_Template_Fields.Description = "RetISRxArren"
		l_Template_Fields.FieldName = "RetISRxArren"
		l_Template_Fields.FieldType = "NUMERO"
		l_Template_Fields.Hide = False
		l_Template_Fields.Length = 100
		l_Template_Fields.Letter = "L"
		l_Template_Fields.Read_Only = False
		l_Template_Fields.SectionType = "E"
		l_Template_Fields.TabIndex = 19
		l_Template_Fields.Width = 112
		l_Template_Field_Collection.Add(l_Template_Fields)

		'cxpDB00pt18_detBOOK.ConceptoDet
		l_Template_Fields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
		l_Template_Fields.Coord_X = 350
		l_Template_Fields.Coord_Y = 165
		l_Template_Fields.Description = "ConceptoDet"
		l_Template_Fields.FieldName = "ConceptoDet"
		l_Template_Fields.FieldType = "TEXTO"
		l_Template_Fields.Hide = False
		' ConceptoDet has the largest Length, 400, yet keeps the same Width of 112 as the other
		' fields.
		l_Template_Fields.Length = 400
		l_Template_Fields.Letter = "M"
		l_Template_Fields.Read_Only = False
		l_Template_Fields.SectionType = "E"
		l_Template_Fields.TabIndex = 20
		l_Template_Fields.Width = 112
		' This is the last field added, so the returned collection holds sixteen entries in block
		' order.
		l_Template_Field_Collection.Add(l_Template_Fields)
		'fin llenado de campos
		Return l_Template_Field_Collection
	End Function

#End Region
End Class
