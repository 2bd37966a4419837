' Defines the business layer for an MT940 bank-statement book. It describes the book's tables and
' the layout of its capture template, loads and saves single records through a data-access object,
' and finds or creates a default read-only subset bound to the book. GetBookStructure calls
' GetTemplateFieldCollection to fill the template. The subset step depends on a book already being
' registered under BookName. The constants BookName and SubSetName are the shared keys that tie
' the book, the template and the subset together.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects

Namespace BusinessLayer
    Public Class CLS_PrivemexMT940BAL
        ''' <summary>
        ''' BookName serves as the book's name and description, the template's description and the
        ''' key passed to CLS_Book.GetId when the subset is created, so these uses must stay in
        ''' step.
        ''' </summary>
        Public Const BookName As String = "ePrivemexMT940"
        ''' <summary>
        ''' SubSetName is both the key searched by GetSubSetConfiguration and the Code given to a
        ''' newly created subset, so once a subset is created, later calls find it instead of
        ''' creating another.
        ''' </summary>
        Public Const SubSetName As String = "SubSet-ePrivemexMT940"

        ''' <summary>
        ''' One data-access object per instance of this class, shared by GetEntityObject and Save.
        ''' </summary>
        Private m_EntityObjectDAL As New CLS_PrivemexMT940DAL
        ''' <summary>
        ''' Stamped on the template that GetBookStructure builds.
        ''' </summary>
        Public Const TemplateVersion As String = "4.4.5.9"

        ''' <summary>
        ''' Builds nine text fields, all in header section "E". Every field is optional, visible,
        ''' editable, 112 wide, 500 long and flagged ActualizaChecka. Each block first advances both
        ''' running counters and then copies them into the new field.
        ''' </summary>
        Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            '***** Siempre incrementando el tabindex y el coord_y en UN NUMERO ******
            '**** desde el inicio hasta el fin de los fields.
            Dim Fields As New CLS_Template_Field_Collection
            Dim aField As New CLS_Template_Fields

            ' TabIndex starts at 5 and grows by 20 per field, and Coord_Y starts at 0 and grows by
            ' 5. The first field therefore sees 25 and 5, and the ninth sees 185 and 45. Each
            ' field's Coord_Y property takes the running TabIndex, and its TabIndex property takes
            ' the running Coord_Y.
            Dim TabIndex As Double = 5.0
            Dim Inc_TabIndex As Double = 20.0
            Dim Coord_Y As Double = 0
            Dim Inc_Coord_Y As Double = 5
            Dim DefaultValue As String = ""

            '*****************************************
            '**** 1. Encabezado
            '*****************************************
            TabIndex += Inc_TabIndex
            Coord_Y += Inc_Coord_Y

            aField = New CLS_Template_Fields
            ' Only the first two fields are mapped to base fields: FOLIO here and REFERENCIA for
            ' TransactionReferenceNumber. The remaining seven leave BaseField unset.
            aField.BaseField = eBaseFields.FOLIO
            aField.Coord_X = 5
            aField.Coord_Y = TabIndex
            aField.Description = "HeaderFile"
            aField.FieldName = "HeaderFile"
            aField.FieldType = "TEXTO"
            aField.isMandatory = False
            aField.TabIndex = Coord_Y
            aField.Width = 112
            aField.Hide = False
            aField.Length = 500
            aField.Read_Only = False
            aField.DefaultValue = DefaultValue
            aField.SectionType = "E"c
            aField.ActualizaChecka = True
            Fields.Add(aField)

            '*****************************************
            '**** 2. Encabezado TransactionReferenceNumber
            '*****************************************
            TabIndex += Inc_TabIndex
            Coord_Y += Inc_Coord_Y

            aField = New CLS_Template_Fields
            aField.BaseField = eBaseFields.REFERENCIA
            aField.Coord_X = 5
            aField.Coord_Y = TabIndex
            aField.Description = "TransactionReferenceNumber"
            aField.FieldName = "TransactionReferenceNumber"
            aField.FieldType = "TEXTO"
            aField.isMandatory = False
            aField.TabIndex = Coord_Y
            aField.Width = 112
            aField.Hide = False
            aField.Length = 500
            aField.Read_Only = False
            aField.DefaultValue = DefaultValue
            aField.SectionType = "E"c
            aField.ActualizaChecka = True
            Fields.Add(aField)

            '*****************************************
            '**** 3. Encabezado
            '*****************************************
            TabIndex += Inc_TabIndex
            Coord_Y += Inc_Coord_Y

            aField = New CLS_Template_Fields
            aField.Coord_X = 5
            aField.Coord_Y = TabIndex
            aField.Description = "RelatedReference"
            aField.FieldName = "RelatedReference"
            aField.FieldType = "TEXTO"
            aField.isMandatory = False
            aField.TabIndex = Coord_Y
            aField.Width = 112
            aField.Hide = False
            aField.Length = 500
            aField.Read_Only = False
            aField.DefaultValue = DefaultValue
            aField.SectionType = "E"c
            aField.ActualizaChecka = True
            Fields.Add(aField)

            '*****************************************
            '**** 4. Encabezado
            '*****************************************
            TabIndex += Inc_TabIndex
            Coord_Y += Inc_Coord_Y

            aField = New CLS_Template_Fields
            aField.Coord_X = 5
            aField.Coord_Y = TabIndex
            aField.Description = "AccountIdentification"
            aField.FieldName = "AccountIdentification"
            aField.FieldType = "TEXTO"
            aField.isMandatory = False
            aField.TabIndex = Coord_Y
            aField.Width = 112
            aField.Hide = False
            aField.Length = 500
            aField.Read_Only = False
            aField.DefaultValue = DefaultValue
            aField.SectionType = "E"c
            aField.ActualizaChecka = True
            Fields.Add(aField)

            '*****************************************
            '**** 5. Encabezado
            '*****************************************
            TabIndex += Inc_TabIndex
            Coord_Y += Inc_Coord_Y

            aField = New CLS_Template_Fields
            aField.Coord_X = 5
            aField.Coord_Y = TabIndex
            aField.Description = "StatementNumber"
            aField.FieldName = "StatementNumber"
            aField.FieldType = "TEXTO"
            aField.isMandatory = False
            aField.TabIndex = Coord_Y
            aField.Width = 112
            aField.Hide = False
            aField.Length = 500
            aField.Read_Only = False
            aField.DefaultValue = DefaultValue
            aField.SectionType = "E"c
            aField.ActualizaChecka = True
            Fields.Add(aField)


            '*****************************************
            '**** 6. Encabezado
            '*****************************************
            TabIndex += Inc_TabIndex
            Coord_Y += Inc_Coord_Y

            aField = New CLS_Template_Fields
            aField.Coord_X = 5
            aField.Coord_Y = TabIndex
            aField.Description = "OpeningBalance"
            aField.FieldName = "OpeningBalance"
            aField.FieldType = "TEXTO"
            aField.isMandatory = False
            aField.TabIndex = Coord_Y
            aField.Width = 112
            aField.Hide = False
            aField.Length = 500
            aField.Read_Only = False
            aField.DefaultValue = DefaultValue
            aField.SectionType = "E"c
            aField.ActualizaChecka = True
            Fields.Add(aField)

            '*****************************************
            '****  7. Encabezado
            '*****************************************
            TabIndex += Inc_TabIndex
            Coord_Y += Inc_Coord_Y

            aField = New CLS_Template_Fields
            aField.Coord_X = 5
            aField.Coord_Y = TabIndex
            aField.Description = "StatementLine"
            aField.FieldName = "StatementLine"
            aField.FieldType = "TEXTO"
            aField.isMandatory = False
            aField.TabIndex = Coord_Y
            aField.Width = 112
            aField.Hide = False
            aField.Length = 500
            aField.Read_Only = False
            aField.DefaultValue = DefaultValue
            aField.SectionType = "E"c
            aField.ActualizaChecka = True
            Fields.Add(aField)

            '*****************************************
            '**** 8. Encabezado
            '*****************************************
            TabIndex += Inc_TabIndex
            Coord_Y += Inc_Coord_Y

            aField = New CLS_Template_Fields
            aField.Coord_X = 5
            aField.Coord_Y = TabIndex
            aField.Description = "OrderingCustomer"
            aField.FieldName = "OrderingCustomer"
            aField.FieldType = "TEXTO"
            aField.isMandatory = False
            aField.TabIndex = Coord_Y
            aField.Width = 112
            aField.Hide = False
            aField.Length = 500
            aField.Read_Only = False
            aField.DefaultValue = DefaultValue
            aField.SectionType = "E"c
            aField.ActualizaChecka = True
            Fields.Add(aField)

            '*****************************************
            '**** 9. Encabezado
            '*****************************************
            TabIndex += Inc_TabIndex
            Coord_Y += Inc_Coord_Y

            ' This is the last field. A field added after it should repeat the two counter
            ' increments so that both values keep rising.
            aField = New CLS_Template_Fields
            aField.Coord_X = 5
            aField.Coord_Y = TabIndex
            aField.Description = "ClosingBalance"
            aField.FieldName = "ClosingBalance"
            aField.FieldType = "TEXTO"
            aField.isMandatory = False
            aField.TabIndex = Coord_Y
            aField.Width = 112
            aField.Hide = False
            aField.Length = 500
            aField.Read_Only = False
            aField.DefaultValue = DefaultValue
            aField.SectionType = "E"c
            aField.ActualizaChecka = True
            Fields.Add(aField)
            Return Fields

        End Function

        ''' <summary>
        ''' Assembles the book description, its template and the assembly name into one structure.
        ''' Any failure is rethrown with a method prefix, and the original exception is kept as the
        ''' inner exception.
        ''' </summary>
        Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
            Dim result As CLS_BookStructure = Nothing

            Try
                Dim newBook As New CLS_BookInfo
                With newBook
                    .Description = BookName
                    ' Header and detail rows of this book are stored in these two tables.
                    .HeaderTableName = "ePrivemexMT940ENC"
                    .DetailTableName = "ePrivemexMT940DET"
                    .Name = BookName
                    ' Marks the book as belonging to a module and names that module after the
                    ' caller's assembly.
                    .IsForModule = True
                    .ModuleName = AssemblyName
                End With

                Dim newTemplate As New CLS_Template()
                With newTemplate
                    .Description = BookName
                    ' The template's field list comes from GetTemplateFieldCollection, so a layout
                    ' change there reaches every structure built here.
                    .Fields = GetTemplateFieldCollection()
                    .Version = TemplateVersion
                End With

                result = New CLS_BookStructure(AssemblyName, newBook, "Book para el registro de Formato MT940", newTemplate)
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_PrivemexMT940BAL.GetBookStructure: {0}", ex.Message)
                ' Because this throws, the Nothing held in result is never returned on failure.
                Throw New Exception(msg, ex)
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Delegates the lookup to the data-access object. On error it writes a prefixed message to
        ''' the console and throws a new exception that carries only that message text.
        ''' </summary>
        Public Function GetEntityObject(Id As Integer) As CLS_PrivemexMT940Info
            Try
                Return m_EntityObjectDAL.GetEntityObject(Id)
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_PrivemexMT940CBAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Inserts or updates a record and returns its Id. A Nothing argument and any data-access
        ''' error both end in an exception whose message starts with "CLS_PrivemexMT940BAL.Save: ".
        ''' </summary>
        Public Function Save(EntityObject As CLS_PrivemexMT940Info) As Integer
            Dim result As Integer = 0

            Try
                If EntityObject IsNot Nothing Then
                    With EntityObject
                        ' An Id of 0 means the record is new, and the result is whatever Insert
                        ' returns. Any other Id, including a negative one, goes to Update, and the
                        ' record's own Id is returned unchanged.
                        If EntityObject.Id = 0 Then
                            result = m_EntityObjectDAL.Insert(EntityObject)
                        Else
                            m_EntityObjectDAL.Update(EntityObject)
                            result = .Id
                        End If
                    End With
                Else
                    ' This throw sits inside the Try, so the Catch below rewraps it with the
                    ' method prefix before it leaves.
                    Throw New Exception("No recibí el parámetro correcto para guardar los datos.")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_PrivemexMT940BAL.Save: {0}", ex.Message)
                ' Writes the message to the console before rethrowing, and the rethrown exception
                ' carries no inner exception.
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Returns the subset stored under SubSetName. If none exists, it creates one bound to the
        ''' book named BookName. It returns Nothing when that book cannot be found, so the book must
        ''' be registered before this method can create the subset.
        ''' </summary>
        Public Function GetOrCreateDefaultSubset() As CLS_SubsetInfo
            Dim oSubSetInfo As CLS_SubsetInfo = Nothing
            Dim bs As New CLS_SubSet

            Dim tmp As CLS_SubsetInfo = bs.GetSubSetConfiguration(SubSetName)
            If tmp IsNot Nothing Then
                oSubSetInfo = tmp
            Else
                Dim oBookBal As New CLS_Book
                ' GetId is called only on the creation path. An existing subset is returned
                ' without checking that its book still exists.
                Dim idBook As Int32 = oBookBal.GetId(BookName)
                ' A non-positive Id means no book was found. In that case nothing is saved and the
                ' method returns Nothing.
                If idBook > 0 Then
                    tmp = New CLS_SubsetInfo
                    With tmp
                        ' The subset is view-only. New and edit are disabled, and of the three
                        ' buttons only Excel export and preview are shown.
                        .AllowEdit = False
                        .AllowNew = False
                        .Code = SubSetName
                        .DisplayEmailButton = False
                        .DisplayExcelButton = True
                        .DisplayPreviewButton = True
                        .SourceId = idBook
                        ' Binds the subset to the book row found above rather than to another kind
                        ' of source.
                        .SourceType = CLS_SubsetInfo.eSubSetSourceType.Book
                        .Title = "Formato MT940 Estado de Cuenta Diario"
                    End With

                    ' The Id returned by Save is written back so the caller receives a subset
                    ' object that carries its stored Id.
                    tmp.Id = bs.Save(tmp)
                    oSubSetInfo = tmp
                End If
            End If

            Return oSubSetInfo
        End Function
    End Class
End Namespace
