' Defines the data-capture "book" named cxpDB00pt18_det and the layout of its fields.
' GetBookStructure builds the book info and a template, then wraps both in a CLS_BookStructure
' together with the caller's assembly name and a caption string. The template's fields come from
' GetTemplateFieldCollection, which builds a new collection on every call. That collection holds
' sixteen fields in a fixed order, each with its placement, type, length, letter and tab stop. The
' fields form two columns, at X=5 and X=350, and TabIndex runs 5 through 20 in the order the
' fields are added.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects


Public Class CLS_cxpDB00pt18_detBAL
	Public Const m_BookDescription As String = ""
	Public Const m_Version As String = "4.1.6.9"
	Public Const m_BookName As String = "cxpDB00pt18_det"

	''' <summary>
	''' AssemblyName goes to the CLS_BookStructure constructor unchanged, and every other piece
	''' comes from this class's constants and its field collection.
	''' </summary>
	Public Shadows Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
		Dim _result As CLS_BookStructure = Nothing
		Try
			Dim mybookinfo As New CLS_BookInfo
			With mybookinfo
				' Description, HeaderTableName and Name all reuse m_BookName, so changing that
				' constant also changes the header table the book points at.
				.Description = m_BookName
				.HeaderTableName = m_BookName
				.Name = m_BookName
			End With
			Dim mytemplate As New CLS_Template
			With mytemplate
				.Description = m_BookName
				' The template gets a freshly built collection, so edits a caller makes to one
				' returned structure do not affect the next call's fields.
				.Fields = GetTemplateFieldCollection()
			End With
			' The caption literal is passed as the constructor's third argument, between the book
			' info and the template.
			_result = New CLS_BookStructure(AssemblyName, mybookinfo, "Book para la captura:  'cxpDB00pt18_det.", mytemplate)
		Catch ex As Exception
			' Any failure while building is rethrown with a "GetBookStructure:" prefix and the
			' original kept as the inner exception, so the Return below runs only on success.
			Dim strTitle As String = String.Format("GetBookStructure: {0}", ex.Message)
			Throw New Exception(strTitle, ex)
		End Try
		Return _result
	End Function
	''' <summary>
	''' Each block below assigns a New CLS_Template_Fields before setting properties and adding it.
	''' Dropping a New would make later blocks modify and re-add the object already in the
	''' collection.
	''' </summary>
	Public Shadows Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
		Dim mycollection As New CLS_Template_Field_Collection
		Dim myfield As CLS_Template_Fields
		'------------------------------------------------------------------------------------------
		myfield = New CLS_Template_Fields
		' The left column starts at X=5, Y=5 and steps Y by 20 per field: Folio18 at 5, CveBen18
		' at 25, DesBen18 at 45, on down to RFCSupplier at 185.
		myfield.Coord_X = 5
		myfield.Coord_Y = 5
		myfield.Description = "Folio18"
		myfield.FieldName = "Folio18"
		' FieldType is a plain string ("NUMERO", "CLAVE" or "TEXTO" in this file), so it must
		' match whatever literal the consumer of the template compares it against.
		myfield.FieldType = "NUMERO"
		myfield.Hide = False
		myfield.Length = 50
		' Letter runs A through M across the fields. CveBen18 and DesBen18 get an empty string,
		' and IdSupplier and RFCSupplier both carry "G".
		myfield.Letter = "A"
		myfield.Read_Only = False
		' SectionType is a Char literal ("E"c). Every field in this collection uses 'E'.
		myfield.SectionType = "E"c
		' TabIndex follows the Add order, so tabbing walks the left column top to bottom and then
		' the right column.
		myfield.TabIndex = 5
		myfield.Width = 112
		mycollection.Add(myfield)

		'------------------------------------------------------------------------------------------

		myfield = New CLS_Template_Fields
		myfield.Coord_X = 5
		myfield.Coord_Y = 25
		myfield.Description = "CveBen18"
		myfield.FieldName = "CveBen18"
		' CveBen18 is the only field typed "CLAVE", and its Length is 50, like Folio18's.
		myfield.FieldType = "CLAVE"
		myfield.Hide = False
		myfield.Length = 50
		myfield.Letter = ""
		myfield.Read_Only = False
		myfield.SectionType = "E"c
		myfield.TabIndex = 6
		myfield.Width = 112
		mycollection.Add(myfield)

		'------------------------------------------------------------------------------------------

		myfield = New CLS_Template_Fields
		myfield.Coord_X = 5
		myfield.Coord_Y = 45
		myfield.Description = "DesBen18"
		myfield.FieldName = "DesBen18"
		myfield.FieldType = "TEXTO"
		myfield.Hide = False
		' From DesBen18 onward, Length is 100, while Width stays 112 for every field regardless of
		' Length.
		myfield.Length = 100
		myfield.Letter = ""
		myfield.Read_Only = False
		myfield.SectionType = "E"c
		myfield.TabIndex = 7
		myfield.Width = 112
		mycollection.Add(myfield)

		'------------------------------------------------------------------------------------------

		myfield = New CLS_Template_Fields
		myfield.Coord_X = 5
		myfield.Coord_Y = 65
		myfield.Description = "NumFactura"
		myfield.FieldName = "NumFactura"
		myfield.FieldType = "NUMERO"
		myfield.Hide = False
		myfield.Length = 100
		myfield.Letter = "B"
		myfield.Read_Only = False
		myfield.SectionType = "E"c
		myfield.TabIndex = 8
		myfield.Width = 112
		mycollection.Add(myfield)

		'------------------------------------------------------------------------------------------

		myfield = New CLS_Template_Fields
		myfield.Coord_X = 5
		myfield.Coord_Y = 85
		myfield.Description = "MontoOriginal"
		myfield.FieldName = "MontoOriginal"
		myfield.FieldType = "NUMERO"
		myfield.Hide = False
		myfield.Length = 100
		myfield.Letter = "C"
		myfield.Read_Only = False
		myfield.SectionType = "E"c
		myfield.TabIndex = 9
		myfield.Width = 112
		mycollection.Add(myfield)

		'------------------------------------------------------------------------------------------

		myfield = New CLS_Template_Fields
		myfield.Coord_X = 5
		myfield.Coord_Y = 105
		myfield.Description = "IVAoriginal"
		myfield.FieldName = "IVAoriginal"
		myfield.FieldType = "NUMERO"
		myfield.Hide = False
		myfield.Length = 100
		myfield.Letter = "D"
		myfield.Read_Only = False
		myfield.SectionType = "E"c
		myfield.TabIndex = 10
		myfield.Width = 112
		mycollection.Add(myfield)

		'------------------------------------------------------------------------------------------

		myfield = New CLS_Template_Fields
		myfield.Coord_X = 5
		myfield.Coord_Y = 125
		myfield.Description = "CantPagarProv"
		myfield.FieldName = "CantPagarProv"
		myfield.FieldType = "NUMERO"
		myfield.Hide = False
		myfield.Length = 100
		myfield.Letter = "E"
		myfield.Read_Only = False
		myfield.SectionType = "E"c
		myfield.TabIndex = 11
		myfield.Width = 112
		mycollection.Add(myfield)

		'------------------------------------------------------------------------------------------

		myfield = New CLS_Template_Fields
		myfield.Coord_X = 5
		myfield.Coord_Y = 145
		myfield.Description = "IVAacreditable"
		myfield.FieldName = "IVAacreditable"
		myfield.FieldType = "NUMERO"
		myfield.Hide = False
		myfield.Length = 100
		myfield.Letter = "F"
		myfield.Read_Only = False
		myfield.SectionType = "E"c
		myfield.TabIndex = 12
		myfield.Width = 112
		mycollection.Add(myfield)

		'------------------------------------------------------------------------------------------

		myfield = New CLS_Template_Fields
		myfield.Coord_X = 5
		myfield.Coord_Y = 165
		myfield.Description = "IdSupplier"
		myfield.FieldName = "IdSupplier"
		myfield.FieldType = "NUMERO"
		myfield.Hide = False
		myfield.Length = 100
		myfield.Letter = "G"
		myfield.Read_Only = False
		myfield.SectionType = "E"c
		myfield.TabIndex = 13
		myfield.Width = 112
		mycollection.Add(myfield)
		'------------------------------------------------------------------------------------------

		myfield = New CLS_Template_Fields
		myfield.Coord_X = 5
		myfield.Coord_Y = 185
		myfield.Description = "RFCSupplier"
		myfield.FieldName = "RFCSupplier"
		myfield.FieldType = "TEXTO"
		myfield.Hide = False
		myfield.Length = 100
		' RFCSupplier closes the left column at Y=185 and is a text field, although its Letter
		' repeats IdSupplier's "G".
		myfield.Letter = "G"
		myfield.Read_Only = False
		myfield.SectionType = "E"c
		myfield.TabIndex = 14
		myfield.Width = 112
		mycollection.Add(myfield)
		'------------------------------------------------------------------------------------------

		'------------------------------------------------------------------------------------------

		myfield = New CLS_Template_Fields
		' The right column at X=350 starts at Y=65, level with NumFactura, and steps by 20 down to
		' ConceptoDet at Y=165.
		myfield.Coord_X = 350
		myfield.Coord_Y = 65
		myfield.Description = "RetIVA"
		myfield.FieldName = "RetIVA"
		myfield.FieldType = "NUMERO"
		myfield.Hide = False
		myfield.Length = 100
		myfield.Letter = "H"
		myfield.Read_Only = False
		myfield.SectionType = "E"c
		myfield.TabIndex = 15
		myfield.Width = 112
		mycollection.Add(myfield)

		'------------------------------------------------------------------------------------------

		myfield = New CLS_Template_Fields
		myfield.Coord_X = 350
		myfield.Coord_Y = 85
		myfield.Description = "RetISR"
		myfield.FieldName = "RetISR"
		myfield.FieldType = "NUMERO"
		myfield.Hide = False
		myfield.Length = 100
		myfield.Letter = "I"
		myfield.Read_Only = False
		myfield.SectionType = "E"c
		myfield.TabIndex = 16
		myfield.Width = 112
		mycollection.Add(myfield)

		'------------------------------------------------------------------------------------------

		myfield = New CLS_Template_Fields
		myfield.Coord_X = 350
		myfield.Coord_Y = 105
		myfield.Description = "Ret4Fletes"
		myfield.FieldName = "Ret4Fletes"
		myfield.FieldType = "NUMERO"
		myfield.Hide = False
		myfield.Length = 100
		myfield.Letter = "J"
		myfield.Read_Only = False
		myfield.SectionType = "E"c
		myfield.TabIndex = 17
		myfield.Width = 112
		mycollection.Add(myfield)

		'------------------------------------------------------------------------------------------

		myfield = New CLS_Template_Fields
		myfield.Coord_X = 350
		myfield.Coord_Y = 125
		myfield.Description = "RetIVAxArren"
		myfield.FieldName = "RetIVAxArren"
		myfield.FieldType = "NUMERO"
		myfield.Hide = False
		myfield.Length = 100
		myfield.Letter = "K"
		myfield.Read_Only = False
		myfield.SectionType = "E"c
		myfield.TabIndex = 18
		myfield.Width = 112
		mycollection.Add(myfield)

		'------------------------------------------------------------------------------------------

		myfield = New CLS_Template_Fields
		myfield.Coord_X = 350
		myfield.Coord_Y = 145
		myfield.Description = "RetISRxArren"
		myfield.FieldName = "RetISRxArren"
		myfield.FieldType = "NUMERO"
		myfield.Hide = False
		myfield.Length = 100
		myfield.Letter = "L"
		myfield.Read_Only = False
		myfield.SectionType = "E"c
		myfield.TabIndex = 19
		myfield.Width = 112
		mycollection.Add(myfield)

		'------------------------------------------------------------------------------------------
		myfield = New CLS_Template_Fields
		myfield.Coord_X = 350
		myfield.Coord_Y = 165
		myfield.Description = "ConceptoDet"
		myfield.FieldName = "ConceptoDet"
		myfield.FieldType = "TEXTO"
		myfield.Hide = False
		' ConceptoDet allows 400 characters, the largest Length here, yet keeps the same 112 Width
		' as the other fields.
		myfield.Length = 400
		myfield.Letter = "M"
		myfield.Read_Only = False
		myfield.SectionType = "E"c
		myfield.TabIndex = 20
		myfield.Width = 112
		mycollection.Add(myfield)

		'------------------------------------------------------------------------------------------
		Return mycollection
	End Function

End Class
