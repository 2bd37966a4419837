Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Namespace BusinessLayer
''' <summary>
''' Defines the book named by BookName for the rest of the program. GetBookStructure wraps the book
''' info, a template and the description text into a CLS_BookStructure. The template carries the
''' field list from GetTemplateFieldCollection and the Version constant.
''' GetChequesTransferenciasTable returns the header table of a dataset opened under the same name.
''' The class keeps no state besides BookName and Version. Each call builds its objects from
''' scratch, so the methods can be called in any order and as often as needed.
''' </summary>
Public Class CLS_DB00pt18BAL
    ''' <summary>
    ''' One name serves as the book name, the book description, the header table name and the
    ''' template description. GetChequesTransferenciasTable also opens the dataset by it, so
    ''' renaming it points every one of these at a different table.
    ''' </summary>
    Dim BookName As String = "cxpDB00pt18"
    ''' <summary>
    ''' This string is copied into the template Version below. Per the remark on GetBookStructure,
    ''' it must change whenever a field is added to GetTemplateFieldCollection, so the field list
    ''' and the version always travel together.
    ''' </summary>
    Const Version As String = "4.4.6.0"

    ''' <summary>
    ''' Regresa la estructura para la creacion del libro y sus campos.
    ''' </summary>
    ''' <param name="AssemblyName">Nombre del Ensamble que manda llamar la funcionalidad del libro</param>
    ''' <returns>CLS_BookStructure</returns>
    ''' <remarks>Cada vez que se integra un nuevo campo a este libro es necesario modificar la version.</remarks>
    Public Function GetBookStructure(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure

        ' Declared before the Try so it is still in scope for the Return after End Try. It stays
        ' Nothing only until the constructor call inside the Try assigns it.
        Dim mBookStructure As CLS_BookStructure = Nothing
        ' Every step that builds the structure sits inside the Try. A failure while building the
        ' field collection, the template or the CLS_BookStructure therefore reaches the Catch
        ' below.
        Try
            ' The same BookName goes into all three properties. The object is then passed as the
            ' second argument of the CLS_BookStructure constructor. AssemblyName is not checked
            ' anywhere in this method: whatever the caller passes, including Nothing or an empty
            ' string, reaches that constructor unchanged.
            Dim mBook_InfoEntity As New CLS_BookInfo
            With mBook_InfoEntity
                .Description = BookName
                .HeaderTableName = BookName
                ' Name, HeaderTableName and Description all read "cxpDB00pt18". No other value is
                ' set on this object here, so any other property keeps whatever CLS_BookInfo
                ' starts with.
                .Name = BookName
            End With

            ' The template takes its Description from BookName and its Fields from
            ' GetTemplateFieldCollection. The Version set below therefore has to describe exactly
            ' the fields returned by that function.
            Dim mTemplate As New CLS_Template
            ' The template is filled before the CLS_BookStructure is built, because the
            ' constructor receives it as its fourth argument already complete.
            With mTemplate
                .Description = BookName
                ' This call builds a new collection every time, so each template owns its own list
                ' of 45 entries. Changes made through one template do not show up in a structure
                ' built later.
                .Fields = GetTemplateFieldCollection()
                .Version = Version
            End With


            ' The description text is built from BookName. With the current name it reads "Book
            ' para la captura:  'cxpDB00pt18.".
            mBookStructure = New CLS_BookStructure(AssemblyName, mBook_InfoEntity, "Book para la captura: " & " '" & BookName & ".", mTemplate)

        Catch ex As Exception
            ' The method name is prefixed to the message and the original exception is kept as
            ' InnerException. A failed build always throws rather than returning Nothing.
            Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
        End Try

        ' This line is reached only after the constructor above has run, so the value returned
        ' here is never Nothing.
        Return mBookStructure

    End Function

    ''' <summary>
    ''' Arma la estructura de la plantilla del libro
    ''' </summary>
    ''' <returns>CLS_Template_Field_Collection</returns>
    Public Function GetTemplateFieldCollection() As CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection

        ' A fresh collection is built on each call, and fields are added in the order listed. For
        ' every field, FieldName and Description hold the same text.
        Dim mTemplate_Field_Collection As New CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
        ' One variable is reused for every field in this method. Each block first assigns a New
        ' instance to it. Without that New, a block would start from the previous field's values
        ' instead of a blank field.
        Dim mTemplate_Fields As CLS_Template_Fields


        ' In the left column, X stays at 5 and Y grows by 20 per field, starting at 5. The
        ' twentieth field, NumPol18, lands at 5 + 19 * 20 = 385.
        mTemplate_Fields = New CLS_Template_Fields
        ' Every block sets the same eleven properties in the same order. A new field should follow
        ' this pattern, so that no property is left to the class default by mistake.
        With mTemplate_Fields
            .Coord_X = 5
            .Coord_Y = 5
            .Description = "CveBu118"
            .FieldName = "CveBu118"
            ' Across the whole collection, FieldType takes only four literal values: CLAVE,
            ' NUMERO, TEXTO and FECHA. Values are written in upper case with no spaces, and a new
            ' field should use one of these spellings exactly.
            .FieldType = "CLAVE"
            .Hide = False
            ' Keys, numbers and dates use Length 50. Longer text such as DesBen18, Leyend18,
            ' DescripCveBan and Refere18 uses 200, and the transfer fields EsTransferencia,
            ' BancoDestExt and BancoDestNal use 150.
            .Length = 50
            ' Letter is the empty string for every field in the collection, including the two
            ' added by the loop further down.
            .Letter = ""
            .Read_Only = False
            ' Every field in this collection uses SectionType "E" and Read_Only False. Width is
            ' 112 throughout, whatever the Length.
            .SectionType = "E"
            ' TabIndex climbs by 5 over the first five fields, from 5 to 25. Every later field
            ' reuses 25, except TipoTransferencia, which takes 26.
            .TabIndex = 5
            .Width = 112
        End With
        ' The Add order sets each entry's position in the collection. The left column is added
        ' first, from top to bottom, so in this column the position and the Y coordinate rise
        ' together: entry n sits at Y = 5 + 20 × (n − 1).
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 5
            .Coord_Y = 25
            .Description = "CveBu218"
            .FieldName = "CveBu218"
            .FieldType = "CLAVE"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            ' The second field takes TabIndex 10, which is 5 more than the first. The first five
            ' fields follow this step: 5, 10, 15, 20, 25.
            .TabIndex = 10
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 5
            .Coord_Y = 45
            .Description = "TotCar18"
            .FieldName = "TotCar18"
            ' TotCar18 is the first NUMERO field. Like every other NUMERO field in this
            ' collection, it keeps Length 50.
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 15
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 5
            .Coord_Y = 65
            .Description = "TotCre18"
            .FieldName = "TotCre18"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 20
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 5
            .Coord_Y = 85
            .Description = "Status18"
            .FieldName = "Status18"
            .FieldType = "CLAVE"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            ' Status18 is the fifth field and the last one whose TabIndex differs from the one
            ' before it. Every later field repeats 25, except the final one.
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 5
            .Coord_Y = 105
            .Description = "Fcheque18"
            .FieldName = "Fcheque18"
            .FieldType = "CLAVE"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            ' Fcheque18 repeats the 25 just given to Status18. From here on, TabIndex no longer
            ' tells the fields apart.
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        'CveBen18
        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 5
            .Coord_Y = 125
            .Description = "CveBen18"
            .FieldName = "CveBen18"
            .FieldType = "CLAVE"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

       'DesBen18
        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 5
            .Coord_Y = 145
            .Description = "DesBen18"
            .FieldName = "DesBen18"
            .FieldType = "TEXTO"
            .Hide = False
            ' DesBen18 is the first field with Length 200, four times the 50 used by the fields
            ' above it. Width stays at 112, so a larger Length never changes Width in this
            ' collection.
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)


        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 5
            .Coord_Y = 165
            .Description = "Leyend18"
            .FieldName = "Leyend18"
            .FieldType = "TEXTO"
            .Hide = False
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 5
            .Coord_Y = 185
            .Description = "CveBan18"
            .FieldName = "CveBan18"
            .FieldType = "CLAVE"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)


        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 5
            .Coord_Y = 205
            .Description = "CveFlu18"
            .FieldName = "CveFlu18"
            .FieldType = "CLAVE"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 5
            .Coord_Y = 225
            ' DescripCveBan is the only field name in the left column without the 18 suffix, apart
            ' from the NumCheque, NumFactura and original-amount fields that follow Refere18.
            .Description = "DescripCveBan"
            .FieldName = "DescripCveBan"
            .FieldType = "TEXTO"
            .Hide = False
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 5
            .Coord_Y = 245
            .Description = "Import18"
            .FieldName = "Import18"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 5
            .Coord_Y = 265
            .Description = "Refere18"
            .FieldName = "Refere18"
            .FieldType = "TEXTO"
            .Hide = False
            ' Refere18 is the last of the four left-column TEXTO fields with Length 200. After it,
            ' the left column holds only CLAVE and NUMERO fields.
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)


        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 5
            .Coord_Y = 285
            .Description = "States18"
            .FieldName = "States18"
            .FieldType = "CLAVE"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 5
            .Coord_Y = 305
            .Description = "NumCheque"
            .FieldName = "NumCheque"
            ' NumCheque is typed NUMERO with Length 50, the same settings as the amount fields
            ' around it.
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)


        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 5
            .Coord_Y = 325
            .Description = "NumFactura"
            .FieldName = "NumFactura"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 5
            .Coord_Y = 345
            .Description = "MontoOriginal"
            .FieldName = "MontoOriginal"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 5
            .Coord_Y = 365
            .Description = "IVAOriginal"
            .FieldName = "IVAOriginal"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 5
            ' NumPol18 closes the left column as its twentieth entry. The next Add starts the
            ' right column at the top again.
            .Coord_Y = 385
            .Description = "NumPol18"
            .FieldName = "NumPol18"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)
        '-------------------------------Columna 2 Lado derecho (250)
        mTemplate_Fields = New CLS_Template_Fields
        ' In the right column, X is fixed at 250, Y restarts at 5 and again steps by 20 per field.
        With mTemplate_Fields
            ' FolioPoliza is the 21st entry in the collection. It shares Y 5 with the first entry,
            ' CveBu118, and sits 245 units to its right (250 − 5). Collection order and vertical
            ' order therefore no longer match from here on.
            .Coord_X = 250
            .Coord_Y = 5
            .Description = "FolioPoliza"
            .FieldName = "FolioPoliza"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 250
            .Coord_Y = 25
            .Description = "FechaCheque"
            .FieldName = "FechaCheque"
            ' FechaCheque is the first FECHA field. FechaCancela, FechaMarcaCobro, FechaMarcaDIOT
            ' and FechaTransaccion follow it, and all five keep Length 50.
            .FieldType = "FECHA"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 250
            .Coord_Y = 45
            .Description = "FechaCancela"
            .FieldName = "FechaCancela"
            .FieldType = "FECHA"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 250
            .Coord_Y = 65
            .Description = "EfecCobrado"
            .FieldName = "EfecCobrado"
            ' EfecCobrado and ReportadoDIOT are the only CLAVE fields in the right column with
            ' Length 50. EsTransferencia, the third CLAVE field there, uses 150.
            .FieldType = "CLAVE"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 250
            .Coord_Y = 85
            .Description = "FechaMarcaCobro"
            .FieldName = "FechaMarcaCobro"
            .FieldType = "FECHA"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 250
            .Coord_Y = 105
            .Description = "ReportadoDIOT"
            .FieldName = "ReportadoDIOT"
            .FieldType = "CLAVE"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 250
            ' FechaMarcaDIOT takes Y 125. The two fields added by the loop below reuse this exact
            ' spot instead of moving down.
            .Coord_Y = 125
            .Description = "FechaMarcaDIOT"
            .FieldName = "FechaMarcaDIOT"
            .FieldType = "FECHA"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)
        ' The period that Cheque_ReportadoDIOT stamps on a cheque reported in the DIOT.
        For Each campo In {"MesDIOT", "AnioDIOT"}
            ' The loop adds MesDIOT and then AnioDIOT with an object initializer. Both are placed
            ' at (250, 125), the same point as FechaMarcaDIOT. Hide and Read_Only are not assigned
            ' here, so these two entries keep whatever values CLS_Template_Fields starts with,
            ' unlike the explicit values every With block sets. A property added to the With
            ' blocks must also be added to this initializer if the loop fields should carry it.
            mTemplate_Field_Collection.Add(New CLS_Template_Fields With {.Coord_X = 250, .Coord_Y = 125, .Description = campo, .FieldName = campo, .FieldType = "NUMERO",
                .Length = 50, .Letter = "", .SectionType = "E", .TabIndex = 25, .Width = 112})
        Next

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 250
            ' IVAacreditable continues the 20-unit step from FechaMarcaDIOT (125 + 20 = 145).
            ' Because the two loop entries take no slot of their own, the right column's position
            ' count now runs two ahead of its Y steps. IVAacreditable is the 10th right-column
            ' entry but sits at the 8th slot, 5 + 7 × 20.
            .Coord_Y = 145
            .Description = "IVAacreditable"
            .FieldName = "IVAacreditable"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 250
            .Coord_Y = 165
            .Description = "IdSupplier"
            .FieldName = "IdSupplier"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 250
            .Coord_Y = 185
            .Description = "RFCSupplier"
            .FieldName = "RFCSupplier"
            ' RFCSupplier is TEXTO but keeps Length 50. The left column's longer text fields use
            ' 200, so text fields in this collection do not share one Length.
            .FieldType = "TEXTO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 250
            .Coord_Y = 205
            .Description = "RetIVA"
            .FieldName = "RetIVA"
            ' RetIVA starts a run of five NUMERO fields, through RetISRxArren, all at Length 50.
            ' They fill Y 205 to 285 in steps of 20.
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 250
            .Coord_Y = 225
            .Description = "RetISR"
            .FieldName = "RetISR"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 250
            .Coord_Y = 245
            .Description = "Ret4Fletes"
            .FieldName = "Ret4Fletes"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 250
            .Coord_Y = 265
            .Description = "RetIVAxArren"
            .FieldName = "RetIVAxArren"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 250
            ' RetISRxArren sits at Y 285. The five hidden fields below reuse this same coordinate.
            .Coord_Y = 285
            .Description = "RetISRxArren"
            .FieldName = "RetISRxArren"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 250
            .Coord_Y = 305
            ' Leyend_SN at Y 305 is the lowest visible right-column field before the hidden group.
            ' It is a TEXTO field with Length 50.
            .Description = "Leyend_SN"
            .FieldName = "Leyend_SN"
            .FieldType = "TEXTO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)
        'Proyecto 28357
        mTemplate_Fields = New CLS_Template_Fields
        ' This field and the four after it (BancoDestExt, BancoDestNal, CtaDest and
        ' FechaTransaccion) are the only ones created with Hide set to True.
        With mTemplate_Fields
            ' All five hidden fields are placed at (250, 285), the same spot as RetISRxArren. The
            ' visible field after them, IdChequera18, takes 325 instead of 305, so the hidden
            ' group does not move the visible layout down.
            .Coord_X = 250
            .Coord_Y = 285
            .Description = "EsTransferencia"
            .FieldName = "EsTransferencia"
            .FieldType = "CLAVE"
            .Hide = True
            ' EsTransferencia is a CLAVE field, yet it gets Length 150. It is the only CLAVE field
            ' in the collection whose Length is not 50.
            .Length = 150
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 250
            .Coord_Y = 285
            .Description = "BancoDestExt"
            .FieldName = "BancoDestExt"
            .FieldType = "TEXTO"
            .Hide = True
            ' BancoDestExt and BancoDestNal both use Length 150 and type TEXTO. They differ only
            ' in their names.
            .Length = 150
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 250
            .Coord_Y = 285
            .Description = "BancoDestNal"
            .FieldName = "BancoDestNal"
            .FieldType = "TEXTO"
            .Hide = True
            .Length = 150
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 250
            .Coord_Y = 285
            .Description = "CtaDest"
            .FieldName = "CtaDest"
            .FieldType = "TEXTO"
            .Hide = True
            ' CtaDest is TEXTO like the two bank fields above, but it keeps Length 50 rather than
            ' 150.
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 250
            .Coord_Y = 285
            .Description = "FechaTransaccion"
            .FieldName = "FechaTransaccion"
            .FieldType = "FECHA"
            ' FechaTransaccion is the only hidden FECHA field and the last of the five fields with
            ' Hide set to True.
            .Hide = True
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)
        'Proyecto 32988
        mTemplate_Fields = New CLS_Template_Fields
        ' From this field on, Hide is False again.
        With mTemplate_Fields
            .Coord_X = 250
            ' IdChequera18 continues the right column at 325, 20 below Leyend_SN, not below the
            ' hidden group at 285. TipoTransferencia then follows at 345.
            .Coord_Y = 325
            .Description = "IdChequera18"
            .FieldName = "IdChequera18"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        mTemplate_Field_Collection.Add(mTemplate_Fields)

        mTemplate_Fields = New CLS_Template_Fields
        With mTemplate_Fields
            .Coord_X = 250
            .Coord_Y = 345
            .Description = "TipoTransferencia"
            .FieldName = "TipoTransferencia"
            .FieldType = "TEXTO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            ' 26 is the only TabIndex above 25 in the whole collection, so TipoTransferencia is
            ' the single field with a TabIndex value of its own after the first five.
            .TabIndex = 26
            .Width = 112
        End With
        ' TipoTransferencia is the last of 45 entries: 20 in the left column and 25 in the right.
        ' Adding, removing or reordering any entry changes the list that Version describes, which
        ' is why GetBookStructure's remark asks for Version to change with it.
        mTemplate_Field_Collection.Add(mTemplate_Fields)


        ' The caller receives the collection just built. No reference to it is kept on the class,
        ' so changes a caller makes to it do not reach later calls.
        Return mTemplate_Field_Collection

    End Function

    ''' <summary>
    ''' Regresa el Datatable estructurado deacuerdo al libro solicitado
    ''' </summary>
    ''' <returns>Nos regresa el Datatable del libro</returns>
    ''' <remarks>Funcionalidad de Cheques, con el objetivo de solo exponer la tabla de Transferencias para Cheques</remarks>
    Public Function GetChequesTransferenciasTable() As DataTable
        ' A new CLS_BookDataset is constructed for BookName on every call, and only its
        ' HeaderTable is handed back. Nothing is cached on this class between calls.
        Return (New CLS_BookDataset(BookName).HeaderTable)
    End Function

End Class

End Namespace
