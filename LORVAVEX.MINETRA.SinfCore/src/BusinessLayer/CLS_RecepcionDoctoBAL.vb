' Defines a capture book for receiving purchase documents against a supplier and a purchase order,
' and provisions the stored records that go with it. GetBookStructure pairs book info with the
' field layout from GetTemplateFieldCollection without touching the store. InsertarAyudas,
' GetHelp_Proveedor, GetHelpId, GetBinding and GetOrCreateDefaultSubset each look up a book by
' name first, then return an existing help, binding or subset, or create one when none is found.
' When the book they need is not registered, they return 0 or Nothing rather than create anything.
' Save and GetEntityObject hand record persistence to one data-layer object kept per instance.
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks


Namespace BusinessLayer
''' <summary>
''' Instances hold no state besides the data-layer object, so each method builds its own book, help,
''' binding and subset helpers on every call.
''' </summary>
Public Class CLS_RecepcionDoctoBAL

#Region " Propiedades de la Clase "

    ''' <summary>
    ''' GetBookStructure, InsertarAyudas, GetHelpId, GetBinding and GetOrCreateDefaultSubset all use
    ''' this name to find or describe the book. GetHelpId also builds its help description from it
    ''' ("AYUDA-CXP_RecepcionDocto"), so renaming it changes what those searches look for.
    ''' </summary>
    Public Const BookName As String = "CXP_RecepcionDocto"
    ''' <summary>
    ''' GetBinding stores this as the Description of every binding it creates. Bindings for
    ''' different fields are told apart only by their Code.
    ''' </summary>
    Public Const BindingName As String = "Binding-CXP_RecepcionDocto"
    ''' <summary>
    ''' GetOrCreateDefaultSubset uses this both as the lookup key and as the Code of the subset it
    ''' creates, so a created subset carries the same name the lookup uses.
    ''' </summary>
    Public Const SubSetName As String = "SubSet-CXP_RecepcionDocto"
    ''' <summary>
    ''' A single data-layer instance per business object, shared by Save and GetEntityObject.
    ''' </summary>
    Private m_EntityObjectDAL As CLS_RecepcionDoctoDAL = New CLS_RecepcionDoctoDAL
    ''' <summary>
    ''' Constante que indica la versión de la plantilla del Book que se importó.
    ''' </summary>
    ''' <remarks>Esta constante es solo informativa para llevar registro de
    ''' la versión de la plantilla que se utiliza.</remarks>
    Public Const TemplateVersion As String = "4.0.5.6"

#End Region

#Region " Book Info "

    ''' <summary>
    ''' Builds the in-memory description of the book from BookName and the field template; it reads
    ''' nothing from the store. Any failure is rethrown with a method prefix and the original
    ''' exception kept as the inner exception.
    ''' </summary>
    Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure

        Dim oBookStructure As CLS_BookStructure = Nothing
        Try
            Dim oBookInfo As New CLS_BookInfo
            With oBookInfo
                .Description = BookName
                .Name = BookName
            End With

            'crear la plantilla
            Dim oTemplate As New CLS_Template
            With oTemplate
                .Description = BookName
                ' Each call builds a new field collection, so the structure never shares field
                ' objects with an earlier call.
                .Fields = GetTemplateFieldCollection()
            End With

            ' AssemblyName is passed through unchanged; the description text is fixed.
            oBookStructure = New CLS_BookStructure(AssemblyName, oBookInfo, "Book para la captura de las Recepciones de Documentos de Compra.", oTemplate)


        Catch ex As Exception
            Dim msg As String = String.Format("CLS_CLS_RecepcionDoctoBAL.GetBookStructure: {0}", ex.Message)
            Throw New Exception(msg, ex)
        End Try

        ' The Catch always rethrows, so the Nothing set at the start is never returned.
        Return oBookStructure
    End Function

    ''' <summary>
    ''' Returns 25 field definitions in a fixed order, all mandatory and all in section 'E'. Layout
    ''' uses two columns: X=5 for the document's own values and X=250 for the purchase-order ("OC")
    ''' values. Rows step down by 21, for example Subtotal at Y=130, then Descuento at 151 and
    ''' ImpuestoIVA at 172. TabIndex mostly rises by 5 per field.
    ''' </summary>
    Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection

        Dim oTemplateFieldCollection As New CLS_Template_Field_Collection
        Dim oTmpl As New CLS_Template_Fields

        ' Each field gets a newly created object before its properties are set and it is added to
        ' the collection.
        oTmpl = New CLS_Template_Fields
        With oTmpl
            ' Only this field and IdProveedor set BaseField to a nonzero value (1 and 2). Every
            ' later field uses 0.
            .BaseField = 1
            .Coord_X = 5
            .Coord_Y = 25
            .Description = "Orden de Compra"
            .FieldName = "OrdenCompra"
            ' The first two fields are of type "CLAVE". This field sets no Letter, so it keeps
            ' whatever default the class gives.
            .FieldType = "CLAVE"
            .Hide = False
            .isMandatory = True
            .Length = 50
            .Read_Only = False
            ' InsertarAyudas searches the stored template with this same section character, so the
            ' two must match for the supplier help to be attached.
            .SectionType = "E"c
            .TabIndex = 5
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 2
            .Coord_X = 5
            .Coord_Y = 46
            .Description = "Proveedor"
            ' InsertarAyudas finds this field by its FieldName to attach the supplier help, so
            ' renaming it breaks that link.
            .FieldName = "IdProveedor"
            .FieldType = "CLAVE"
            .Hide = False
            .isMandatory = True
            .Length = 50
            ' Letters run in sequence from "A" here to "S" on GranTotalOC. Only this field and the
            ' numeric fields get a non-empty letter.
            .Letter = "A"
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 10
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            .Coord_X = 5
            .Coord_Y = 67
            .Description = "Tipo Documento"
            .FieldName = "TipoDocto"
            .FieldType = "TEXTO"
            .Hide = False
            .isMandatory = True
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 15
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            .Coord_X = 5
            .Coord_Y = 88
            .Description = "Archivo"
            .FieldName = "ArchivoRecibido"
            ' The file field is the only "ARCHIVO" type. Its length of 4000 and width of 400 are
            ' larger than those of the other visible fields.
            .FieldType = "ARCHIVO"
            .Hide = False
            .isMandatory = True
            .Length = 4000
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 20
            .Width = 400
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            .Coord_X = 5
            ' Shares position (5, 88) and TabIndex 20 with ArchivoRecibido but is hidden, so only
            ' the file field shows at that spot.
            .Coord_Y = 88
            .Description = "Ruta Archivo"
            .FieldName = "RutaArchivo"
            .FieldType = "TEXTO"
            .Hide = True
            .isMandatory = True
            .Length = 400
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 20
            .Width = 400
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            .Coord_X = 5
            .Coord_Y = 109
            .Description = "Fecha Recepción"
            .FieldName = "FechaRecepcion"
            .FieldType = "FECHA"
            .Hide = False
            .isMandatory = True
            ' Both date fields use length 250, unlike the 50 used by the text and numeric fields.
            .Length = 250
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            ' Placed in the right column on the same row (Y=109) as FechaRecepcion, with the same
            ' TabIndex 25.
            .Coord_X = 250
            .Coord_Y = 109
            .Description = "Fecha Factura"
            .FieldName = "FechaFactura"
            .FieldType = "FECHA"
            .Hide = False
            .isMandatory = True
            .Length = 250
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            ' Start of the left numeric block. Rows step by 21 from Subtotal at 130 down to
            ' GranTotal at 256.
            .Coord_X = 5
            .Coord_Y = 130
            .Description = "Subtotal"
            .FieldName = "Subtotal"
            .FieldType = "NUMERO"
            .Hide = False
            .isMandatory = True
            .Length = 50
            .Letter = "B"
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 30
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            .Coord_X = 5
            .Coord_Y = 151
            .Description = "Descuento"
            .FieldName = "Descuento"
            .FieldType = "NUMERO"
            .Hide = False
            .isMandatory = True
            .Length = 50
            .Letter = "C"
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 35
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            .Coord_X = 5
            .Coord_Y = 172
            .Description = "Impuesto IVA"
            .FieldName = "ImpuestoIVA"
            .FieldType = "NUMERO"
            .Hide = False
            .isMandatory = True
            .Length = 50
            .Letter = "D"
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 40
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            .Coord_X = 5
            .Coord_Y = 193
            .Description = "Impuesto IEPS"
            .FieldName = "ImpuestoIEPS"
            .FieldType = "NUMERO"
            .Hide = False
            .isMandatory = True
            .Length = 50
            .Letter = "E"
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 45
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            .Coord_X = 5
            .Coord_Y = 214
            .Description = "Impuesto ISH"
            .FieldName = "ImpuestoISH"
            .FieldType = "NUMERO"
            .Hide = False
            .isMandatory = True
            .Length = 50
            .Letter = "F"
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 50
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            .Coord_X = 5
            .Coord_Y = 235
            .Description = "Total General"
            .FieldName = "TotalGeneral"
            .FieldType = "NUMERO"
            .Hide = False
            .isMandatory = True
            .Length = 50
            .Letter = "G"
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 55
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            .Coord_X = 5
            .Coord_Y = 256
            .Description = "Gran Total"
            .FieldName = "GranTotal"
            .FieldType = "NUMERO"
            .Hide = False
            .isMandatory = True
            .Length = 50
            .Letter = "H"
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 60
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            ' The right-hand "OC" block starts on the same row as Subtotal, so Subtotal sits
            ' beside SubtotalOC and Descuento beside DescuentoOC.
            .Coord_X = 250
            .Coord_Y = 130
            .Description = "Subtotal OC"
            .FieldName = "SubtotalOC"
            .FieldType = "NUMERO"
            .Hide = False
            .isMandatory = True
            .Length = 50
            .Letter = "I"
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 65
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            .Coord_X = 250
            .Coord_Y = 151
            .Description = "Descuento OC"
            .FieldName = "DescuentoOC"
            .FieldType = "NUMERO"
            .Hide = False
            .isMandatory = True
            .Length = 50
            .Letter = "J"
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 70
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            .Coord_X = 250
            .Coord_Y = 172
            .Description = "IVA OC"
            .FieldName = "ImpuestoIVAOC"
            .FieldType = "NUMERO"
            .Hide = False
            .isMandatory = True
            .Length = 50
            .Letter = "K"
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 75
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            .Coord_X = 250
            .Coord_Y = 193
            .Description = "IEPS OC"
            .FieldName = "ImpuestoIEPSOC"
            .FieldType = "NUMERO"
            .Hide = False
            .isMandatory = True
            .Length = 50
            .Letter = "L"
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 80
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            .Coord_X = 250
            .Coord_Y = 214
            .Description = "Total General OC"
            .FieldName = "TotalGeneralOC"
            .FieldType = "NUMERO"
            .Hide = False
            .isMandatory = True
            .Length = 50
            .Letter = "M"
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 85
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            .Coord_X = 250
            .Coord_Y = 235
            .Description = "Ret. IVA OC"
            .FieldName = "RetIVAOC"
            .FieldType = "NUMERO"
            .Hide = False
            .isMandatory = True
            .Length = 50
            .Letter = "N"
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 90
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            .Coord_X = 250
            ' From here the right column lines up with GranTotal at 256 and then keeps going to
            ' 277, 298, 319 and 340, past the end of the left column.
            .Coord_Y = 256
            .Description = "Ret. ISR OC"
            .FieldName = "RetISROC"
            .FieldType = "NUMERO"
            .Hide = False
            .isMandatory = True
            .Length = 50
            .Letter = "O"
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 95
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            .Coord_X = 250
            .Coord_Y = 277
            .Description = "Ret. Flete OC"
            .FieldName = "RetFleteOC"
            .FieldType = "NUMERO"
            .Hide = False
            .isMandatory = True
            .Length = 50
            .Letter = "P"
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 100
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            .Coord_X = 250
            .Coord_Y = 298
            .Description = "Ret. IVA Arren. OC"
            .FieldName = "RetIVAxArrenOC"
            .FieldType = "NUMERO"
            .Hide = False
            .isMandatory = True
            .Length = 50
            .Letter = "Q"
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 105
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            .Coord_X = 250
            .Coord_Y = 319
            .Description = "Ret. ISR Arren. OC"
            .FieldName = "RetISRxArrenOC"
            .FieldType = "NUMERO"
            .Hide = False
            .isMandatory = True
            .Length = 50
            .Letter = "R"
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 110
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        oTmpl = New CLS_Template_Fields
        With oTmpl
            .BaseField = 0
            .Coord_X = 250
            .Coord_Y = 340
            .Description = "Gran Total OC"
            .FieldName = "GranTotalOC"
            .FieldType = "NUMERO"
            .Hide = False
            .isMandatory = True
            .Length = 50
            .Letter = "S"
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 115
            .Width = 112
        End With
        oTemplateFieldCollection.Add(oTmpl)

        ' Fields come back in the order they were added here.
        Return oTemplateFieldCollection

    End Function

    ''' <summary>
    ''' Attaches the supplier lookup help to this book's IdProveedor template field, but only when a
    ''' header table name is found for "eSupplier". CLS_ChequerasBAL.SetHelpDefault then runs
    ''' whether or not the supplier step ran. Exceptions are rethrown.
    ''' </summary>
    Public Sub InsertarAyudas()
        Try
            'Proveedor
            Dim num_doc As String = ""

            ' The supplier book's header table name is used here only as a presence check before
            ' any help work is done.
            num_doc = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName("eSupplier")

            ' In Visual Basic a Nothing string compares equal to "", so a missing table name also
            ' skips the supplier step. Both tests check the same empty value.
            If num_doc <> String.Empty AndAlso num_doc <> "" Then

                Dim oBook As New CLS_Book
                ' This book must already be registered, because its TemplateId is what narrows the
                ' field search below.
                Dim oBookInfoProveedor As CLS_BookInfo = oBook.GetBook(BookName)
                ' The help is looked up or created before the field search, so it can exist even
                ' if the field is not found afterwards.
                Dim IdHelpProveedor As Integer = GetHelp_Proveedor()

                Dim oTmpl As New CLS_Template_Fields
                oTmpl.FieldName = "IdProveedor"
                oTmpl.SectionType = "E"c
                ' Name, section and template id together pick out the IdProveedor field defined in
                ' GetTemplateFieldCollection.
                oTmpl.TemplateId = oBookInfoProveedor.TemplateId

                Dim oTmplC As CLS_Template_Field_Collection = CLS_Template_Fields.FindBy(oTmpl)

                ' Only the first match is updated and saved. With no match the field is left
                ' unchanged and no error is raised.
                If Not oTmplC Is Nothing AndAlso oTmplC.Count > 0 Then
                    oTmpl = oTmplC(0)
                    oTmpl.HelpId = IdHelpProveedor
                    oTmpl.Save()
                End If

            End If

            ' This step runs on both paths, including when the supplier step was skipped.
            Dim oBalChequeras As New CLS_ChequerasBAL
            oBalChequeras.SetHelpDefault()

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Returns the id of the help described "AYUDA-INV_ProveedorRC". When none is found, it creates
    ''' one over the supplier book's header table with four fixed columns. When the "eSupplier" book
    ''' is missing, it returns the function's own unassigned return value, which is 0 for Integer.
    ''' </summary>
    Public Function GetHelp_Proveedor() As Integer

        Try
            Dim oBook As New CLS_Book
            Dim oBookInfo As CLS_BookInfo = oBook.GetBook("eSupplier")
            'Salir de la función si no encontró el Book
            If oBookInfo Is Nothing OrElse oBookInfo.Id <= 0 Then Return GetHelp_Proveedor

            Dim oTabEstInfo As New CLS_TabEstInfo
            Dim oBalHelp As New CLS_HELP

            ' The description alone is the search key for FindBy. A newly created help is saved
            ' with the same description.
            oTabEstInfo.Description = "AYUDA-INV_ProveedorRC"

            Dim lstHelps As List(Of CLS_TabEstInfo) = oBalHelp.FindBy(oTabEstInfo)
            ' With several matches, the first one returned is used.
            If Not lstHelps Is Nothing AndAlso lstHelps.Count > 0 Then
                Return lstHelps.Item(0).Id
            Else
                ''insertamos la ayuda a nivel BD y ficha, con los encabezados preestablecidos
                oTabEstInfo.Field1 = "num_doc"
                oTabEstInfo.Field2 = "RFC"
                oTabEstInfo.Field3 = "RazonSocial"
                oTabEstInfo.Field4 = "NombreComercial"
                oTabEstInfo.Header1 = "num_doc"
                oTabEstInfo.Header2 = "RFC"
                oTabEstInfo.Header3 = "RazonSocial"
                oTabEstInfo.Header4 = "NombreComercial"
                ' Columns come from the supplier book's header table, not from this book's table.
                oTabEstInfo.TableName = oBookInfo.HeaderTableName
                ' Code is "AF4-" followed by the supplier book id; for book id 12 it would be
                ' "AF4-12".
                oTabEstInfo.Code = "AF4-" & oBookInfo.Id.ToString
                oTabEstInfo.Status = CLS_TabEstInfo.eStatus.Activo

                ' The value returned by Save is passed back as the help id.
                Return oBalHelp.Save(oTabEstInfo)
            End If
        Catch ex As Exception
            Throw ex
        End Try


    End Function

#End Region

#Region " Generación Automática "

    ''' <summary>
    ''' Guarda o actualiza un objeto de la clase CLS_RecepcionDoctoInfo.
    ''' </summary>
    ''' <param name="EntityObject">Objeto con credenciales y con el resto de datos a guardar o
    ''' actualizar.</param>
    ''' <returns>Devuelve el número entero del Id del objeto.</returns>
    ''' <remarks>Utiliza el Id del objeto para determinar si es actualización o una inserción.</remarks>
    Public Function Save(ByVal EntityObject As CLS_RecepcionDoctoInfo) As Integer

        ' Stays 0 only if Insert itself returns 0; the null path throws instead.
        Dim iResultado As Integer = 0
        Try
            If Not EntityObject Is Nothing Then
                With EntityObject
                    ' Only an Id of exactly 0 means insert. Any other value, negative ones
                    ' included, is sent to Update.
                    If .Id = 0 Then

                        ' The id for a new record comes from Insert's return value.
                        iResultado = m_EntityObjectDAL.Insert(EntityObject)
                    Else
                        m_EntityObjectDAL.Update(EntityObject)
                        ' Update returns nothing here, so the caller gets back the Id it already
                        ' had.
                        iResultado = .Id
                    End If
                End With
                Return iResultado
            Else
                ' This is thrown inside the Try, so the Catch below wraps it as well. The caller
                ' sees "CLS_RecepcionDoctoBAL.Save: No recibí el parámetro correcto para guardar
                ' los datos."
                Throw New Exception("No recibí el parámetro correcto para guardar los datos.")
            End If
        Catch ex As Exception
            ' The new exception keeps only the message text. The original exception is not
            ' attached as the inner exception.
            Dim msg As String = String.Format("CLS_RecepcionDoctoBAL.Save: {0}", ex.Message)
            ' The message is also written to the console before the rethrow.
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try

    End Function

    ''' <summary>
    ''' Obtiene un objeto con las características especificadas en el parámetro FILTRO.
    ''' </summary>
    ''' <param name="Filtro">Filtro que identifica al objeto a devolver.</param>
    ''' <returns>Objeto generado a partir de los datos que cumplen con el parámetro FILTRO.</returns>
    Public Function GetEntityObject(ByVal Filtro As String) As CLS_RecepcionDoctoInfo
        ' Filtro is passed to the data layer unchanged; this method adds no checks of its own.
        Try

            Return m_EntityObjectDAL.GetEntityObject(Filtro)
        Catch ex As Exception
            ' On failure the message is printed and rethrown with this prefix. The original
            ' exception is not kept as the inner exception.
            Dim msg As String = String.Format("CLS_RecepcionDoctoDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

#End Region

#Region " Funciones Help "

    ''' <summary>
    ''' Same find-or-create pattern as GetHelp_Proveedor, but for this book. The description is
    ''' "AYUDA-CXP_RecepcionDocto" and the columns are num_doc, IdProveedor, OrdenCompra and
    ''' FechaRecepcion. Returns 0 when this book is not registered.
    ''' </summary>
    Public Function GetHelpId() As Integer

        Try
            Dim oBook As New CLS_Book
            Dim oBookInfo As CLS_BookInfo = oBook.GetBook(BookName)
            'Salir de la función si no encontró el Book
            If oBookInfo Is Nothing OrElse oBookInfo.Id <= 0 Then Return GetHelpId

            Dim oTabEstInfo As New CLS_TabEstInfo
            Dim oBalHelp As New CLS_HELP

            ' Built from BookName, so it always matches the record this method creates on an
            ' earlier call.
            oTabEstInfo.Description = String.Format("AYUDA-{0}", BookName)

            Dim lstHelps As List(Of CLS_TabEstInfo) = oBalHelp.FindBy(oTabEstInfo)
            If Not lstHelps Is Nothing AndAlso lstHelps.Count > 0 Then
                Return lstHelps.Item(0).Id
            Else
                ''insertamos la ayuda a nivel BD y ficha, con los encabezados preestablecidos
                oTabEstInfo.Field1 = "num_doc"
                oTabEstInfo.Field2 = "IdProveedor"
                oTabEstInfo.Field3 = "OrdenCompra"
                oTabEstInfo.Field4 = "FechaRecepcion"
                oTabEstInfo.Header1 = "num_doc"
                oTabEstInfo.Header2 = "IdProveedor"
                oTabEstInfo.Header3 = "OrdenCompra"
                oTabEstInfo.Header4 = "FechaRecepcion"
                ' The help reads from this book's own header table.
                oTabEstInfo.TableName = oBookInfo.HeaderTableName
                ' Uses the same "AF4-" prefix as the supplier help but with this book's id. For
                ' example, supplier book 12 and this book 30 give "AF4-12" and "AF4-30".
                oTabEstInfo.Code = "AF4-" & oBookInfo.Id.ToString
                oTabEstInfo.Status = CLS_TabEstInfo.eStatus.Activo

                Return oBalHelp.Save(oTabEstInfo)
            End If
        Catch ex As Exception
            Throw ex
        End Try


    End Function

#End Region

    ''' <summary>
    ''' Returns the id of a binding record for one field of this book, inserting the record when the
    ''' search finds none. The search goes through the data-layer CLS_TAB_EST directly. Returns 0
    ''' when the book id is not positive; other exceptions are rethrown.
    ''' </summary>
    Public Function GetBinding(ByVal FieldName As String, ByVal FieldDescription As String) As Integer

        Dim oTabEstInfo As New CLS_TabEstInfo
        Dim lstTabEstInfo As List(Of CLS_TabEstInfo)
        Dim oTabEstDal As New CoreFoundation.eBook.DataLayer.CLS_TAB_EST

        Try
            'obtener el book id
            Dim iBookId As Integer
            With New CoreFoundation.eBOOK.DataLayer.CLS_Conf_Bloq
                ' The book id is resolved through CLS_Conf_Bloq here, while
                ' GetOrCreateDefaultSubset uses CLS_Book.GetId for the same purpose.
                iBookId = .GetBookId(BookName)
            End With

            If iBookId > 0 Then
                Dim oMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
                With oTabEstInfo
                    ' Code combines book id and field name; for book 30 and field "IdProveedor" it
                    ' is "30-IdProveedor".
                    .Code = String.Format("{0}-{1}", iBookId, FieldName)
                    .Description = BindingName ' nombre del binding
                    ' The header table name comes from CLS_MAESTRA using the book name.
                    .TableName = oMaestra.GetHeaderTableName(BookName)
                    .Field1 = FieldName 'Nombre del campo que se consultará
                    .Header1 = FieldDescription 'Nombre o descripción del campo
                End With

                'buscar el binding
                lstTabEstInfo = oTabEstDal.FindBy(oTabEstInfo)
                If Not lstTabEstInfo Is Nothing AndAlso lstTabEstInfo.Count > 0 Then
                    'regresar el id del binding 
                    Return lstTabEstInfo.Item(0).Id
                Else
                    'se inserta
                    With oTabEstInfo
                        ' The id returned by Insert becomes the binding id.
                        Return oTabEstDal.Insert(oTabEstInfo)
                    End With
                End If
            Else
                'no encontró el book
                Return 0
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function

#Region " SubSet "

    Public Function GetOrCreateDefaultSubset() As CLS_SubsetInfo
        Dim oSubset As CLS_SubsetInfo = Nothing

        Dim oBalSubset As New CLS_SubSet
        Dim oSubSetTmp As CLS_SubsetInfo = oBalSubset.GetSubSetConfiguration(SubSetName)

        If Not oSubSetTmp Is Nothing Then
            oSubset = oSubSetTmp
        Else
            'como no existe el subset, este se crea
            Dim oBook As New CoreFoundation.eBook.BusinessLayer.CLS_Book
            ' The subset is tied to the book through this id, stored below as SourceId with source
            ' type Book.
            Dim iBookId As Integer = oBook.GetId(BookName)
            If iBookId > 0 Then
                oSubSetTmp = New CLS_SubsetInfo
                With oSubSetTmp
                    ' Built-in add and edit are turned off while Excel and preview buttons are on.
                    ' Creating and editing are offered through the "Nuevo" and "Editar" processes
                    ' below.
                    .AllowEdit = False
                    .AllowNew = False
                    .ReadOnly = False
                    .Code = SubSetName
                    .DisplayEmailButton = False
                    .DisplayExcelButton = True
                    .DisplayPreviewButton = True
                    .SourceId = iBookId
                    .SourceType = CLS_SubsetInfo.eSubSetSourceType.Book
                    .Title = "Todos los Registros"
                    'procesos
                    Dim oProcessInfo As CLS_SubsetProcessInfo
                    Dim lstProcessInfo As New List(Of CLS_SubsetProcessInfo)
                    ' * proceso Nuevo
                    oProcessInfo = New CLS_SubsetProcessInfo
                    oProcessInfo.ProcessName = "Nuevo"
                    oProcessInfo.FullPath = "sinf.exe"
                    ' The format gives "&USR &PWD CXP#9"; the "&" tokens are kept as literal text.
                    oProcessInfo.Parameters = String.Format("&USR &PWD {0}", "CXP#9")
                    oProcessInfo.UpdateAfterExecution = True
                    oProcessInfo.Visible = True
                    lstProcessInfo.Add(oProcessInfo)
                    ' Processes points to the same list object, so the second assignment below
                    ' holds both processes either way.
                    .Processes = lstProcessInfo
                    'Editar
                    oProcessInfo = New CLS_SubsetProcessInfo
                    oProcessInfo.ProcessName = "Editar"
                    oProcessInfo.FullPath = "sinf.exe"
                    ' Editar gets the same arguments as Nuevo plus "&NUM_DOC".
                    oProcessInfo.Parameters = String.Format("&USR &PWD {0} &NUM_DOC", "CXP#9")
                    oProcessInfo.UpdateAfterExecution = True
                    oProcessInfo.Visible = True
                    lstProcessInfo.Add(oProcessInfo)
                    .Processes = lstProcessInfo
                End With
                'guardar
                oSubSetTmp.Id = oBalSubset.Save(oSubSetTmp)

                oSubset = oSubSetTmp
            Else

            End If

        End If

        ' Nothing when the book was not found, because the empty Else leaves oSubset unset.
        Return oSubset
    End Function

#End Region

End Class
End Namespace
