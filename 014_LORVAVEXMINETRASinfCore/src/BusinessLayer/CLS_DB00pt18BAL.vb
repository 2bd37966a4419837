' Builds the fixed definition of the capture book cxpDB00pt18 for the CoreFoundation eBook
' framework entirely in code. GetBookStructure assembles a header record and a versioned template,
' takes the template's field list from GetTemplateFieldCollection, and passes both with the
' caller's assembly name into a CLS_BookStructure. GetTemplateFieldCollection creates a new
' collection of 43 field definitions on every call, laid out in two columns, and keeps no state
' between calls. GetChequesTransferenciasTable reaches the same book through a CLS_BookDataset and
' returns its header table. The private BookName value links all three entry points, so changing
' it changes the name each of them uses.
Namespace BusinessLayer
	''' <summary>
	''' Holds no per-call state: its only data are the two values set by their declarations, so one
	''' instance can serve any number of calls.
	''' </summary>
	Public Class CLS_DB00pt18BAL

		''' <summary>
		''' Serves as book name, book description, header table name, template description and
		''' dataset name; it is a field rather than a constant, but nothing in this class reassigns
		''' it.
		''' </summary>
		Private BookName As String = "cxpDB00pt18"
		''' <summary>
		''' Stamped onto the template in GetBookStructure, and the only version value this class
		''' supplies to the book structure.
		''' </summary>
		Private Const Version As String = "4.4.5.9"
		''' <summary>
		''' Nothing to initialise, because BookName and Version are both set where they are
		''' declared.
		''' </summary>
		Public Sub New()

		End Sub
		''' <summary>
		''' Builds the complete book description for the given assembly in three steps: header info,
		''' then a template carrying the version and fields, then the CLS_BookStructure that
		''' combines them. AssemblyName is passed to that constructor unchanged; this method neither
		''' checks nor otherwise uses it.
		''' </summary>
		Public Function GetBookStructure(AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
			' Starts as Nothing only so the variable is assigned before the Try. On success the
			' constructor result replaces it, and on failure the Catch throws, so the Return below
			' never hands back this initial Nothing.
			Dim BookStructure As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure = Nothing
			Dim Book As CoreFoundation.eBook.EntityObjects.CLS_BookInfo
			Dim Template As CoreFoundation.eBook.BusinessLayer.CLS_Template
			' Every step up to the constructor call runs inside this single Try, so a failure at
			' any step produces the same wrapped exception.
			Try
				' Header
				Book = New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
				' Name, Description and HeaderTableName all take BookName, so the header table
				' carries the book's own name, the same string GetChequesTransferenciasTable
				' passes to CLS_BookDataset.
				With Book
					.Description = BookName
					.HeaderTableName = BookName
					.Name = BookName
				End With
				' Template
				Template = New CoreFoundation.eBook.BusinessLayer.CLS_Template
				' Template description reuses BookName, and Version comes from the class constant,
				' so editing the field list without editing Version leaves the template reporting
				' the same version string.
				With Template
					.Description = BookName
					' Calls the builder anew here, so each book structure receives its own freshly
					' built field objects rather than a shared collection.
					.Fields = GetTemplateFieldCollection()
					.Version = Version
				End With
				' The caption is a literal that spells the book name out separately instead of
				' using BookName, so renaming BookName leaves this text unchanged.
				BookStructure = New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, Book, "Book para la captura:  'cxpDB00pt18.", Template)
			Catch ex As Exception
				' Rewraps any failure, including one raised inside GetTemplateFieldCollection or
				' the CLS_BookStructure constructor. A message of "x" becomes "GetBookStructure:
				' x", and the original exception stays attached as InnerException with its stack
				' trace.
				Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
			End Try
			Return BookStructure
		End Function

		''' <summary>
		''' Returns 43 field definitions in a fixed order; each block makes a new
		''' CLS_Template_Fields, sets every property in a With block and adds it. Fields sit in two
		''' columns at X=5 and X=250, with Y starting at 5 and rising by 20, so the nth entry of a
		''' column, counting from 0, lands at Y = 5 + 20n; for example NumPol18, the left column's
		''' entry 19, lands at 5 + 20*19 = 385.
		''' </summary>
		Public Function GetTemplateFieldCollection() As CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection
			Dim TemplateFieldCollection As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection
			Dim TemplateField As CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			' A new instance is created before each With block, so no property value from the
			' previous field carries over into the next.
			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				' First entry of the left column, which runs from Y=5 down to Y=385 in steps of
				' 20.
				.Coord_X = 5
				.Coord_Y = 5
				.Description = "CveBu118"
				.FieldName = "CveBu118"
				' FieldType takes one of four literal codes in this method (CLAVE, NUMERO, TEXTO,
				' FECHA). They are plain strings, so the exact spelling is what each field
				' carries.
				.FieldType = "CLAVE"
				.Hide = False
				' Length is 50 unless the field is a long free-text field (200) or one of three
				' hidden transfer fields (150).
				.Length = 50
				.Letter = ""
				.Read_Only = False
				' SectionType is the Char literal E rather than a String, and every field built
				' here uses it.
				.SectionType = "E"c
				' TabIndex rises 5, 10, 15, 20 across the first four fields; from Status18 on,
				' every field uses 25 except TipoTransferencia at 26.
				.TabIndex = 5
				' Every field uses Width 112, narrower than the 245-unit distance between the two
				' columns' X positions (250 - 5).
				.Width = 112
			End With
			' Collection order follows these Add calls one by one, not the Y coordinates.
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 5
				.Coord_Y = 25
				.Description = "CveBu218"
				.FieldName = "CveBu218"
				.FieldType = "CLAVE"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 10
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 5
				.Coord_Y = 45
				.Description = "TotCar18"
				.FieldName = "TotCar18"
				.FieldType = "NUMERO"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 15
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 5
				.Coord_Y = 65
				.Description = "TotCre18"
				.FieldName = "TotCre18"
				.FieldType = "NUMERO"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 20
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 5
				.Coord_Y = 85
				.Description = "Status18"
				.FieldName = "Status18"
				.FieldType = "CLAVE"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 5
				.Coord_Y = 105
				.Description = "Fcheque18"
				.FieldName = "Fcheque18"
				.FieldType = "CLAVE"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 5
				.Coord_Y = 125
				.Description = "CveBen18"
				.FieldName = "CveBen18"
				.FieldType = "CLAVE"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 5
				.Coord_Y = 145
				.Description = "DesBen18"
				.FieldName = "DesBen18"
				.FieldType = "TEXTO"
				.Hide = False
				' DesBen18 is the first TEXTO field, and like Leyend18, DescripCveBan and Refere18
				' it gets Length 200 instead of the usual 50.
				.Length = 200
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 5
				.Coord_Y = 165
				.Description = "Leyend18"
				.FieldName = "Leyend18"
				.FieldType = "TEXTO"
				.Hide = False
				.Length = 200
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 5
				.Coord_Y = 185
				.Description = "CveBan18"
				.FieldName = "CveBan18"
				.FieldType = "CLAVE"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 5
				.Coord_Y = 205
				.Description = "CveFlu18"
				.FieldName = "CveFlu18"
				.FieldType = "CLAVE"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 5
				.Coord_Y = 225
				.Description = "DescripCveBan"
				.FieldName = "DescripCveBan"
				.FieldType = "TEXTO"
				.Hide = False
				.Length = 200
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 5
				.Coord_Y = 245
				.Description = "Import18"
				.FieldName = "Import18"
				.FieldType = "NUMERO"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 5
				.Coord_Y = 265
				.Description = "Refere18"
				.FieldName = "Refere18"
				.FieldType = "TEXTO"
				.Hide = False
				.Length = 200
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 5
				.Coord_Y = 285
				.Description = "States18"
				.FieldName = "States18"
				.FieldType = "CLAVE"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 5
				.Coord_Y = 305
				.Description = "NumCheque"
				.FieldName = "NumCheque"
				.FieldType = "NUMERO"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 5
				.Coord_Y = 325
				.Description = "NumFactura"
				.FieldName = "NumFactura"
				.FieldType = "NUMERO"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 5
				.Coord_Y = 345
				.Description = "MontoOriginal"
				.FieldName = "MontoOriginal"
				.FieldType = "NUMERO"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 5
				.Coord_Y = 365
				.Description = "IVAOriginal"
				.FieldName = "IVAOriginal"
				.FieldType = "NUMERO"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 5
				.Coord_Y = 385
				.Description = "NumPol18"
				.FieldName = "NumPol18"
				.FieldType = "NUMERO"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				' The right column starts here: X jumps to 250 and Y restarts at 5.
				.Coord_X = 250
				.Coord_Y = 5
				.Description = "FolioPoliza"
				.FieldName = "FolioPoliza"
				.FieldType = "NUMERO"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				.Coord_Y = 25
				.Description = "FechaCheque"
				.FieldName = "FechaCheque"
				' FECHA appears only in the right column: FechaCheque, FechaCancela,
				' FechaMarcaCobro, FechaMarcaDIOT and the hidden FechaTransaccion.
				.FieldType = "FECHA"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				.Coord_Y = 45
				.Description = "FechaCancela"
				.FieldName = "FechaCancela"
				.FieldType = "FECHA"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				.Coord_Y = 65
				.Description = "EfecCobrado"
				.FieldName = "EfecCobrado"
				.FieldType = "CLAVE"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				.Coord_Y = 85
				.Description = "FechaMarcaCobro"
				.FieldName = "FechaMarcaCobro"
				.FieldType = "FECHA"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				.Coord_Y = 105
				.Description = "ReportadoDIOT"
				.FieldName = "ReportadoDIOT"
				.FieldType = "CLAVE"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				.Coord_Y = 125
				.Description = "FechaMarcaDIOT"
				.FieldName = "FechaMarcaDIOT"
				.FieldType = "FECHA"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				.Coord_Y = 145
				.Description = "IVAacreditable"
				.FieldName = "IVAacreditable"
				.FieldType = "NUMERO"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				.Coord_Y = 165
				.Description = "IdSupplier"
				.FieldName = "IdSupplier"
				.FieldType = "NUMERO"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				.Coord_Y = 185
				.Description = "RFCSupplier"
				.FieldName = "RFCSupplier"
				.FieldType = "TEXTO"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				' RetIVA is added before RetISR but placed at Y=305, the slot between Leyend_SN
				' (285) and IdChequera18 (325), while RetISR takes 205 right after RFCSupplier at
				' 185. Insertion order and vertical order therefore differ here.
				.Coord_Y = 305
				.Description = "RetIVA"
				.FieldName = "RetIVA"
				.FieldType = "NUMERO"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				.Coord_Y = 205
				.Description = "RetISR"
				.FieldName = "RetISR"
				.FieldType = "NUMERO"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				.Coord_Y = 225
				.Description = "Ret4Fletes"
				.FieldName = "Ret4Fletes"
				.FieldType = "NUMERO"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				.Coord_Y = 245
				.Description = "RetIVAxArren"
				.FieldName = "RetIVAxArren"
				.FieldType = "NUMERO"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				.Coord_Y = 265
				.Description = "RetISRxArren"
				.FieldName = "RetISRxArren"
				.FieldType = "NUMERO"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				.Coord_Y = 285
				.Description = "Leyend_SN"
				.FieldName = "Leyend_SN"
				.FieldType = "TEXTO"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				' Leyend_SN shares Y=285 with the five transfer fields that follow, and each of
				' those five has Hide set to True.
				.Coord_Y = 285
				.Description = "EsTransferencia"
				.FieldName = "EsTransferencia"
				.FieldType = "CLAVE"
				' The hidden fields keep real coordinates, type codes and lengths. Hide is the
				' only flag that sets them apart from visible fields, since Read_Only stays False
				' for all of them.
				.Hide = True
				.Length = 150
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				.Coord_Y = 285
				.Description = "BancoDestExt"
				.FieldName = "BancoDestExt"
				.FieldType = "TEXTO"
				.Hide = True
				.Length = 150
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				.Coord_Y = 285
				.Description = "BancoDestNal"
				.FieldName = "BancoDestNal"
				.FieldType = "TEXTO"
				.Hide = True
				.Length = 150
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				.Coord_Y = 285
				.Description = "CtaDest"
				.FieldName = "CtaDest"
				.FieldType = "TEXTO"
				.Hide = True
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				.Coord_Y = 285
				.Description = "FechaTransaccion"
				.FieldName = "FechaTransaccion"
				.FieldType = "FECHA"
				.Hide = True
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				' After the hidden block the column resumes at Y=325, because RetIVA already holds
				' 305.
				.Coord_Y = 325
				.Description = "IdChequera18"
				.FieldName = "IdChequera18"
				.FieldType = "NUMERO"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				.TabIndex = 25
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)

			TemplateField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
			With TemplateField
				.Coord_X = 250
				.Coord_Y = 345
				.Description = "TipoTransferencia"
				.FieldName = "TipoTransferencia"
				.FieldType = "TEXTO"
				.Hide = False
				.Length = 50
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				' The only field with TabIndex 26, one above the value shared by every field from
				' Status18 onward.
				.TabIndex = 26
				.Width = 112
			End With
			TemplateFieldCollection.Add(TemplateField)
			' The returned collection holds 20 left-column and 23 right-column entries, five of
			' them hidden.
			Return TemplateFieldCollection
		End Function

		''' <summary>
		''' Returns the HeaderTable of a new CLS_BookDataset built from BookName, the same string
		''' GetBookStructure uses as HeaderTableName. A new dataset object is created on every call,
		''' and the method reads no other state.
		''' </summary>
		Public Function GetChequesTransferenciasTable() As DataTable
			Dim Dataset As New CoreFoundation.eBook.BusinessLayer.CLS_BookDataset(BookName)
			Return Dataset.HeaderTable
		End Function
	End Class
End Namespace
