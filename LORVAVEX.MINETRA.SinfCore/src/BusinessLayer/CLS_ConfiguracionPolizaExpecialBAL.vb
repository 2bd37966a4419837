' Describes a configurable book for the eBook framework that holds the account and department keys
' used to post invoices as journal entries, and fetches saved records through a data-layer object.
' GetBookStructure builds the book's metadata and a template. It calls GetTemplateFieldCollection
' to lay out one key field and then a grid of forty account and department fields, in ten rows of
' four. The two GetEntityObject overloads pass straight through to the data-layer instance that is
' created with the class. The book metadata reads the shared global user at call time, so that
' user must be set before GetBookStructure runs.
Imports LORVAVEX.MinetraMexico.Conta_Logic
Namespace BusinessLayer
    ''' <summary>
    ''' Keeps only a connection string and a data-layer object as state. The book structure depends
    ''' only on constants, the global user and the caller's assembly name, so repeated calls produce
    ''' equivalent structures made of fresh objects.
    ''' </summary>
    Public Class CLS_ConfiguracionPolizaExpecialBAL

#Region "Atributos"

        ''' <summary>
        ''' Backing store for ConnectionString; it stays Nothing until a caller assigns a value.
        ''' </summary>
        Private m_ConnectionString As String
        ''' <summary>
        ''' Public so callers can identify the book. GetBookStructure uses it as the book's Name and
        ''' also as the template's Description, so changing it renames both at once.
        ''' </summary>
        Public Const BookName As String = "sinfConfiguracionPolizasSOLDENIA"

#End Region

        ''' <summary>
        ''' Plain get and set over m_ConnectionString with no validation; Nothing or an empty string
        ''' is stored as given.
        ''' </summary>
        Public Property ConnectionString() As String
            Get
                Return m_ConnectionString
            End Get
            Set(ByVal Value As String)
                m_ConnectionString = Value
            End Set
        End Property

        ''' <summary>
        ''' Created by the field initializer when the class is instantiated, before the constructor
        ''' body runs, so both GetEntityObject overloads can use it without any setup call. Each
        ''' instance of this class owns its own data-layer object.
        ''' </summary>
        Private _ConfiguracionPolizaExpecialDAL As New DataLayer.CLS_ConfiguracionPolizaEspecialDAL

#Region "Métodos"

        ''' <summary>
        ''' Does no work of its own; the data-layer field is already initialised when this runs, and
        ''' ConnectionString stays unset until assigned.
        ''' </summary>
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Builds three parts (book info, template and free-text description) and passes them, with
        ''' the caller's AssemblyName, to the CLS_BookStructure constructor. Any exception from
        ''' these steps is rethrown wrapped with a fixed label, including a failure while reading
        ''' the global user or building the fields. A caller therefore gets either a complete
        ''' structure or an exception, never a partial one.
        ''' </summary>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
            Try
                ' Sets the implicit return variable first, so the function would yield Nothing if
                ' it ended before the final assignment. Every failure path below throws instead,
                ' so Nothing is not actually returned.
                GetBookStructure = Nothing
                Dim _Description As String
                ' This long text goes to the book structure constructor on its own; it is a
                ' different string from the short BookInfo.Description set below.
                _Description = "Book para configurar las cuentas contables para la contabilizacion de Facturas a Polizas de SOLDENIA."
                Dim BookInfo As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
                With BookInfo
                    ' Both folio counters are set to 1 on every call; this method never reads a
                    ' stored counter, so these values do not reflect any existing book.
                    .ActualFolio = 1
                    .InitialFolio = 1
                    ' Read from shared global state at the moment of the call. If gUsuario is
                    ' Nothing this throws a NullReferenceException, which the Catch below wraps.
                    .LastUser = PROCNASA.GLOBAL.gUsuario.Login
                    .Name = BookName
                    .Description = "Configuracion Polizas Especial [1]"
                    ' The book is always built with Activo status; no other status is chosen here.
                    .Status = CoreFoundation.eBook.EntityObjects.CLS_BookInfo.eStatus.Activo
                End With

                Dim TempTemplate As New CoreFoundation.eBook.BusinessLayer.CLS_Template
                With TempTemplate
                    ' The template description reuses BookName rather than the longer text, which
                    ' ties the template's label to the constant above.
                    .Description = BookInfo.Name
                    ' The field list is rebuilt on each call, so every book structure gets its own
                    ' collection of field objects instead of sharing one.
                    .Fields = GetTemplateFieldCollection()
                    ' A fixed version string stored on the template. It is not derived from the
                    ' field list, so adding or changing fields leaves it unchanged unless it is
                    ' edited by hand.
                    .Version = "1.0.0.7"
                End With

                ' Reached only after all three parts are built. The argument order is assembly
                ' name, book info, description text, template.
                GetBookStructure = New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, BookInfo, _Description, TempTemplate)

            Catch ex As Exception
                ' The new message is the fixed label followed by the original message. The
                ' original exception is kept as InnerException, so its stack trace survives.
                ' Callers that filter on exception type will see only System.Exception.
                Throw New Exception(String.Format("GetBookStructureConfiguracionInterfazFacturasToPolizas: {0}", ex.Message), ex)
            End Try
        End Function

        ''' <summary>
        ''' Returns a new collection of 41 field definitions, added in tab order: a key field
        ''' "Clave" on row Y=0, then ten rows at Y = 20, 40 … 200. Row k (1 to 10) holds four
        ''' fields: cargo account at X=5, its department at X=300, credit account at X=600 and
        ''' credit department at X=900. Their TabIndex values are 20k−10, 20k−5, 20k and 20k+5. For
        ''' example, row 9 (IEPS) sits at Y=180 with tab indexes 170, 175, 180 and 185.
        ''' </summary>
        Public Function GetTemplateFieldCollection() As CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection
            ' Starts empty; each block below appends exactly one field, and nothing is ever
            ' removed or reordered.
            Dim TempFieldCollection As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection

            'Se Crea el Template
            Dim _Template_Field As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

            'Se carga la informacion del Header al Template

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            ' The key field sits alone at Y=0 with TabIndex 0, so it comes before every account
            ' field, which start at TabIndex 10. It is 112 wide against 150 for account fields,
            ' but shares their length limit of 50.
            With _Template_Field
                .Coord_X = 5
                .Coord_Y = 0
                .Description = "Clave:"
                .Documentation = "Clave del tipo de documento"
                .FieldName = "Clave"
                ' Every field in this method uses the CLAVE field type, whether key, account or
                ' department; the three kinds differ only in Length, Width and position.
                .FieldType = "CLAVE"
                .Hide = False
                ' All 41 fields are marked mandatory, visible (Hide False) and editable (Read_Only
                ' False); no field below sets these differently.
                .isMandatory = True
                .Length = 50
                .Letter = ""
                .Read_Only = False
                ' Every field uses SectionType "E", so the key field is not in a separate section;
                ' only its row sets it apart.
                .SectionType = "E"
                .TabIndex = 0
                ' Unique is set False on the key field and on each account field. The department
                ' fields below set neither Unique nor Documentation, so they keep whatever
                ' CLS_Template_Fields has when constructed.
                .Unique = False
                .Width = 112
            End With
            ' Fields are added in ascending TabIndex order, so collection order and tab order
            ' match. A field inserted elsewhere breaks that match unless its TabIndex is chosen to
            ' fit between its neighbours.
            TempFieldCollection.Add(_Template_Field)


#Region "Campos"

            'Partida - Ing. Gravado - Cargo

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            ' Row 1 (k=1), cargo account: Y = 20×1 = 20 and TabIndex = 20×1 − 10 = 10. The other
            ' three fields of the row follow at 15, 20 and 25.
            With _Template_Field
                .Coord_X = 5
                .Coord_Y = 20
                .Description = "CtaIngGravado [cargo]"
                .Documentation = "Cuenta igreso gravado [cargo]"
                .FieldName = "CtaIngresoGr_cargo"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                ' Account keys accept up to 50 characters, while each paired department key
                ' accepts only 3.
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 10
                .Unique = False
                .Width = 150
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            ' First department field, paired with the account field to its left at the same Y.
            ' Length 3 and Width 50 apply to all twenty department fields, and none of them sets
            ' Documentation.
            With _Template_Field
                .Coord_X = 300
                .Coord_Y = 20
                .Description = "DeptoIngGravado [cargo]"
                .FieldName = "DeptoIngresoGr_cargo"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 3
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 15
                .Width = 50
            End With
            TempFieldCollection.Add(_Template_Field)

            'Partida - Ing. Gravado - Abono

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            ' The credit side of row 1 starts at X=600, after the cargo account (X=5, width 150)
            ' and its department (X=300, width 50).
            With _Template_Field
                .Coord_X = 600
                .Coord_Y = 20
                .Description = "CtaIngGravado [credito]"
                .Documentation = "Cuenta igreso gravado [credito]"
                .FieldName = "CtaIngresoGr_credito"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 20
                .Unique = False
                .Width = 150
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            ' The last column, at X=900, holds the credit department. Its TabIndex 25 closes row 1
            ' before row 2 begins at 30.
            With _Template_Field
                .Coord_X = 900
                .Coord_Y = 20
                .Description = "DeptoIngGravado [credito]"
                .FieldName = "DeptoIngresoGr_credito"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 3
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 25
                .Width = 50
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            ' Row 2 (k=2) at Y=40, with tab indexes 30, 35, 40 and 45; it follows the same
            ' four-column pattern as row 1, here for the exempt-income accounts.
            With _Template_Field
                .Coord_X = 5
                .Coord_Y = 40
                .Description = "CtaIngExento [cargo]"
                .Documentation = "Cuenta igreso exento [cargo]"
                .FieldName = "CtaIngresoEx_cargo"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 30
                .Unique = False
                .Width = 150
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 300
                .Coord_Y = 40
                .Description = "DeptoIngExento [cargo]"
                .FieldName = "DeptoIngresoEx_cargo"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 3
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 35
                .Width = 50
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 600
                .Coord_Y = 40
                .Description = "CtaIngExento [credito]"
                .Documentation = "Cuenta igreso Exento [credito]"
                .FieldName = "CtaIngresoEx_credito"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 40
                .Unique = False
                .Width = 150
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 900
                .Coord_Y = 40
                .Description = "DeptoIngExento [credito]"
                .FieldName = "DeptoIngresoEx_credito"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 3
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 45
                .Width = 50
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            ' Row 3 (k=3) at Y=60, with tab indexes 50 through 65.
            With _Template_Field
                .Coord_X = 5
                .Coord_Y = 60
                .Description = "CtaDescPlazaGravado [cargo]"
                .Documentation = "Cuenta Desc Plaza gravado [cargo]"
                .FieldName = "CtaDescPlazaGr_cargo"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 50
                .Unique = False
                .Width = 150
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 300
                .Coord_Y = 60
                .Description = "DeptoDescPlazaGravado [cargo]"
                .FieldName = "DeptoDescPlazaGr_cargo"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 3
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 55
                .Width = 50
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 600
                .Coord_Y = 60
                .Description = "CtaDescPlazaGravado [credito]"
                .Documentation = "Cuenta igreso Exento [credito]"
                .FieldName = "CtaDescPlazaGr_credito"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 60
                .Unique = False
                .Width = 150
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 900
                .Coord_Y = 60
                .Description = "DeptoDescPlazaGravado [credito]"
                .FieldName = "DeptoDescPlazaGr_credito"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 3
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 65
                .Width = 50
            End With
            TempFieldCollection.Add(_Template_Field)


            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            ' Row 4 (k=4) at Y=80, with tab indexes 70 through 85.
            With _Template_Field
                .Coord_X = 5
                .Coord_Y = 80
                .Description = "CtaDescPlazaExento [cargo]"
                .Documentation = "Cuenta Desc Plaza exento [cargo]"
                .FieldName = "CtaDescPlazaEx_cargo"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 70
                .Unique = False
                .Width = 150
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 300
                .Coord_Y = 80
                .Description = "DeptoDescPlazaExento [cargo]"
                .FieldName = "DeptoDescPlazaEx_cargo"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 3
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 75
                .Width = 50
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 600
                .Coord_Y = 80
                .Description = "CtaDescPlazaExento [credito]"
                .Documentation = "Cuenta Desc Plaza Exento [credito]"
                .FieldName = "CtaDescPlazaEx_credito"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 80
                .Unique = False
                .Width = 150
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 900
                .Coord_Y = 80
                .Description = "DeptoDescPlazaExento [credito]"
                .FieldName = "DeptoDescPlazaEx_credito"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 3
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 85
                .Width = 50
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            ' Row 5 (k=5) at Y=100, with tab indexes 90 through 105. FieldName is shorter than
            ' Description here (DescSuc against DescSucursal), so the two texts do not match.
            With _Template_Field
                .Coord_X = 5
                .Coord_Y = 100
                .Description = "CtaDescSucursalGravado [cargo]"
                .Documentation = "Cuenta Desc Sucursal gravado [cargo]"
                .FieldName = "CtaDescSucGr_cargo"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 90
                .Unique = False
                .Width = 150
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 300
                .Coord_Y = 100
                .Description = "DeptoDescSucursalGravado [cargo]"
                .FieldName = "DeptoDescSucGr_cargo"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 3
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 95
                .Width = 50
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 600
                .Coord_Y = 100
                .Description = "CtaDescSucursalGravado [credito]"
                .Documentation = "Cuenta Desc Sucursal Gravado [credito]"
                .FieldName = "CtaDescSucGr_credito"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 100
                .Unique = False
                .Width = 150
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 900
                .Coord_Y = 100
                .Description = "DeptoDescSucursalGravado [credito]"
                .FieldName = "DeptoDescSucGr_credito"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 3
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 105
                .Width = 50
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            ' Row 6 (k=6) at Y=120, with tab indexes 110 through 125.
            With _Template_Field
                .Coord_X = 5
                .Coord_Y = 120
                .Description = "CtaDescSucursalExento [cargo]"
                .Documentation = "Cuenta Desc Sucursal exento [cargo]"
                .FieldName = "CtaDescSucEx_cargo"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 110
                .Unique = False
                .Width = 150
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 300
                .Coord_Y = 120
                .Description = "DeptoDescSucursalExento [cargo]"
                .FieldName = "DeptoDescSucEx_cargo"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 3
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 115
                .Width = 50
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 600
                .Coord_Y = 120
                .Description = "CtaDescSucursalExento [credito]"
                .Documentation = "Cuenta Desc Sucursal Exento [credito]"
                .FieldName = "CtaDescSucEx_credito"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 120
                .Unique = False
                .Width = 150
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 900
                .Coord_Y = 120
                .Description = "DeptoDescSucursalExento [credito]"
                .FieldName = "DeptoDescSucEx_credito"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 3
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 125
                .Width = 50
            End With
            TempFieldCollection.Add(_Template_Field)


            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            ' Row 7 (k=7) at Y=140, with tab indexes 130 through 145.
            With _Template_Field
                .Coord_X = 5
                .Coord_Y = 140
                .Description = "CtaDescForaneoGravado [cargo]"
                .Documentation = "Cuenta Desc Foraneo gravado [cargo]"
                .FieldName = "CtaDescForaneoGr_cargo"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 130
                .Unique = False
                .Width = 150
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 300
                .Coord_Y = 140
                .Description = "DeptoDescForaneoGravado [cargo]"
                .FieldName = "DeptoDescForaneoGr_cargo"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 3
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 135
                .Width = 50
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 600
                .Coord_Y = 140
                .Description = "CtaDescForaneoGravado [credito]"
                .Documentation = "Cuenta Desc Foraneo Gravado [credito]"
                .FieldName = "CtaDescForaneoGr_credito"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 140
                .Unique = False
                .Width = 150
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 900
                .Coord_Y = 140
                .Description = "DeptoDescForaneoGravado [credito]"
                .FieldName = "DeptoDescForaneoGr_credito"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 3
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 145
                .Width = 50
            End With
            TempFieldCollection.Add(_Template_Field)


            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            ' Row 8 (k=8) at Y=160, with tab indexes 150 through 165; this is the last row split
            ' into Gr and Ex variants.
            With _Template_Field
                .Coord_X = 5
                .Coord_Y = 160
                .Description = "CtaDescForaneoExento [cargo]"
                .Documentation = "Cuenta Desc Foraneo exento [cargo]"
                .FieldName = "CtaDescForaneoEx_cargo"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 150
                .Unique = False
                .Width = 150
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 300
                .Coord_Y = 160
                .Description = "DeptoDescForaneoExento [cargo]"
                .FieldName = "DeptoDescForaneoEx_cargo"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 3
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 155
                .Width = 50
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 600
                .Coord_Y = 160
                .Description = "CtaDescForaneoExento [credito]"
                .Documentation = "Cuenta Desc Foraneo Exento [credito]"
                .FieldName = "CtaDescForaneoEx_credito"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 160
                .Unique = False
                .Width = 150
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 900
                .Coord_Y = 160
                .Description = "DeptoDescForaneoExento [credito]"
                .FieldName = "DeptoDescForaneoEx_credito"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 3
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 165
                .Width = 50
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            ' Row 9 (k=9, IEPS) at Y=180, with tab indexes 170 through 185. Its names have no Gr
            ' or Ex suffix, so it appears as a single row, like the IVA row after it.
            With _Template_Field
                .Coord_X = 5
                .Coord_Y = 180
                .Description = "CtaIEPS [cargo]"
                .Documentation = "Cuenta IEPS [cargo]"
                .FieldName = "CtaIEPS_cargo"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 170
                .Unique = False
                .Width = 150
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 300
                .Coord_Y = 180
                .Description = "DeptoIEPS [cargo]"
                .FieldName = "DeptoIEPS_cargo"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 3
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 175
                .Width = 50
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 600
                .Coord_Y = 180
                .Description = "CtaIEPS [credito]"
                .Documentation = "Cuenta IEPS [credito]"
                .FieldName = "CtaIEPS_credito"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 180
                .Unique = False
                .Width = 150
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 900
                .Coord_Y = 180
                .Description = "DeptoIEPS [credito]"
                .FieldName = "DeptoIEPS_credito"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 3
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 185
                .Width = 50
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            ' Row 10 (k=10, IVA), the last row, at Y=200 with tab indexes 190 through 205. A row
            ' added after it would follow the pattern at Y=220 with TabIndex 210, 215, 220 and
            ' 225.
            With _Template_Field
                .Coord_X = 5
                .Coord_Y = 200
                .Description = "CtaIVA [cargo]"
                .Documentation = "Cuenta IVA [cargo]"
                .FieldName = "CtaIVA_cargo"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 190
                .Unique = False
                .Width = 150
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 300
                .Coord_Y = 200
                .Description = "DeptoIVA [cargo]"
                .FieldName = "DeptoIVA_cargo"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 3
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 195
                .Width = 50
            End With
            TempFieldCollection.Add(_Template_Field)


            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 600
                .Coord_Y = 200
                .Description = "CtaIVA [credito]"
                .Documentation = "Cuenta IVA [credito]"
                .FieldName = "CtaIVA_credito"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 200
                .Unique = False
                .Width = 150
            End With
            TempFieldCollection.Add(_Template_Field)

            _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            With _Template_Field
                .Coord_X = 900
                .Coord_Y = 200
                .Description = "DeptoIVA [credito]"
                .FieldName = "DeptoIVA_credito"
                .FieldType = "CLAVE"
                .Hide = False
                .isMandatory = True
                .Length = 3
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                ' 205 is the highest TabIndex in the template.
                .TabIndex = 205
                .Width = 50
            End With
            TempFieldCollection.Add(_Template_Field)


#End Region


            ' Returns the filled collection of 41 fields. Nothing is cached, so each call builds
            ' new field objects.
            Return TempFieldCollection
        End Function

        ''' <summary>
        ''' Delegates directly to the data-layer object with no arguments and returns its result
        ''' unchanged; what gets loaded is decided there.
        ''' </summary>
        Public Function GetEntityObject() As EntityObjects.CLS_ConfiguracionPolizaEspecialInfo
            Return _ConfiguracionPolizaExpecialDAL.GetEntityObject
        End Function
        ''' <summary>
        ''' Passes Clave to the data-layer object unchanged, with no trimming or null check here, so
        ''' a Nothing or empty key reaches it as given.
        ''' </summary>
        Public Function GetEntityObject(ByVal Clave As String) As EntityObjects.CLS_ConfiguracionPolizaEspecialInfo
            Return _ConfiguracionPolizaExpecialDAL.GetEntityObject(Clave)
        End Function

#End Region

    End Class
End Namespace
