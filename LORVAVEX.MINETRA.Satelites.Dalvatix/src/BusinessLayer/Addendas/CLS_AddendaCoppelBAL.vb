' Builds the eBook definition for a third addenda type: a nine-field template and the book record
' that wraps it. GetBookStructure sets up a CLS_BookInfo with folios at 1, LastUser taken from
' gUsuario and Name from BookName. It places a fresh field collection in a CLS_Template and
' returns a new CLS_BookStructure for the caller's assembly name. Exceptions in either shared
' method are printed to the console and rethrown as a plain Exception carrying a prefix and the
' original message.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA.[GLOBAL]

Namespace BusinessLayer.Addendas
    Public Class CLS_AddendaCoppelBAL
        ''' <summary>
        ''' Public constants for the book name and addenda type code, readable without an instance.
        ''' </summary>
        Public Const BookName As String = "eFact_AddendaCoppel"
        Public Const AddendaTypeCode As String = "Coppel"

#Region "Template for Coppel Addenda"
        ''' <summary>
        ''' Nine fields, all with SectionType "E": two hidden link fields, two read-only fields with
        ''' defaults, then five editable mandatory fields. Visible rows step Coord_Y by 20 from 25
        ''' to 145, with TabIndex 5 through 35 in steps of 5.
        ''' </summary>
        Public Shared Function GetFieldCollectionStructure() As CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection
            Try
                Dim rFields As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection()
                Dim Objeto As CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                ' Hidden, optional numeric link field at 5,5 with TabIndex 0, set up the same way
                ' as the book-id field that follows.
                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "Id Operacion"
                    .Documentation = "En este campo se guarda el id de la prefactura a la cual está ligada esta."
                    .FieldName = "OperacionId"
                    .FieldType = "NUMERO"
                    .isMandatory = False
                    .Hide = True
                    .Length = 50
                    .Letter = "A"
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 0
                End With
                rFields.Add(Objeto)

                ' Hidden book-id link field; its Coord_Y of 25 equals that of the Version field
                ' right after it.
                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 25
                    .Description = "Id BookOperacion"
                    .Documentation = "En este campo se guarda el id de la prefactura a la cual está ligada esta."
                    .FieldName = "OperacionBookId"
                    .FieldType = "NUMERO"
                    .isMandatory = False
                    .Hide = True
                    .Length = 50
                    .Letter = "AA"
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 0
                End With
                rFields.Add(Objeto)

                ' Version combines Read_Only True with DefaultValue "1" and Length 4; the default
                ' is the only value this definition supplies for it.
                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 25
                    .DefaultValue = "1"
                    .Description = "Versión utilizada"
                    .Documentation = "Versión del XML"
                    .FieldName = "Version"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 4
                    .Letter = ""
                    .Read_Only = True
                    .SectionType = "E"
                    .TabIndex = 5
                    .Width = 170
                End With
                rFields.Add(Objeto)

                ' Second read-only field; its DefaultValue "INVOICE" is the only value this
                ' definition supplies, and Width 170 matches the other visible text fields in this
                ' template.
                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 45
                    .DefaultValue = "INVOICE"
                    .Description = "Tipo Operacion"
                    .Documentation = "Se recibiran Notas de crédito/débito solo para servicios (se excluye materiales: PMT) FA = Factura Electrónica, NC = Nota de Crédito, ND = Nota de Débito"
                    .FieldName = "TipoOperacion"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 100
                    .Letter = ""
                    .Read_Only = True
                    .SectionType = "E"
                    .TabIndex = 10
                    .Width = 170
                End With
                rFields.Add(Objeto)

                ' Order number is declared TEXTO with Length 100 and is the first editable field,
                ' at TabIndex 15.
                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 65
                    .Description = "No. Pedido"
                    .Documentation = "Numero del Pedido que soporta la Factura"
                    .FieldName = "NoPedido"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 15
                    .Width = 170
                End With
                rFields.Add(Objeto)

                ' The two date fields use FieldType "FECHA" and are the only visible fields here
                ' that set no Width, so they keep whatever width CLS_Template_Fields starts with.
                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 85
                    .Description = "Fecha Pedido"
                    .Documentation = "Fecha en la cual se generó esta factura."
                    .FieldName = "FechaPedido"
                    .FieldType = "FECHA"
                    .isMandatory = True
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 20
                End With
                rFields.Add(Objeto)

                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 105
                    .Description = "Fecha Entrega"
                    .Documentation = "Fecha en la cual se entregará el Pedido."
                    .FieldName = "FechaEntrega"
                    .FieldType = "FECHA"
                    .isMandatory = True
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 25
                End With
                rFields.Add(Objeto)

                ' The two warehouse key fields are mandatory text at Y 125 and 145, the last
                ' visible rows.
                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 125
                    .Description = "Bodega Destino"
                    .Documentation = "Clave de la Bodega Destino"
                    .FieldName = "BodegaDestino"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 30
                    .Width = 170
                End With
                rFields.Add(Objeto)

                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 145
                    .Description = "Bodega Receptora"
                    .Documentation = "Clave de la Bodega Receptora"
                    .FieldName = "BodegaReceptora"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 35
                    .Width = 170
                End With
                rFields.Add(Objeto)

                ' Returns all nine fields in insertion order once no Add has failed.
                Return rFields
            Catch ex As Exception
                ' The console text and the rethrown message use exactly this literal prefix
                ' followed by the original message.
                Dim errMessage As String = String.Format("CLS_AddendaVolkswagenBAL.GetFieldCollection: {0}", ex.Message)
                Console.WriteLine(errMessage)
                Throw New Exception(errMessage)
            End Try
        End Function
#End Region

        ''' <summary>
        ''' Builds the book record and template the same way as the other addenda classes; the only
        ''' inputs that change per type are BookName, the two description strings and this class's
        ''' field collection.
        ''' </summary>
        Public Shared Function GetBookStructure(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
            Try
                Dim bookDescription = "Book para almacenar la información de la addenda de Coppel."

                Dim BookInformation As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo()
                With BookInformation
                    .ActualFolio = 1
                    .InitialFolio = 1
                    .LastUser = gUsuario.Login
                    .Name = BookName
                    .Description = "Addenda Coppel"
                    .Status = CoreFoundation.eBook.EntityObjects.CLS_BookInfo.eStatus.Active
                End With

                Dim TemplateInformation As New CoreFoundation.eBook.BusinessLayer.CLS_Template()
                With TemplateInformation
                    .Description = BookName
                    .Fields = GetFieldCollectionStructure()
                End With

                ' The caller's AssemblyName, the book info, the description and the template are
                ' passed to the CLS_BookStructure constructor in this order.
                Return New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, BookInformation, bookDescription, TemplateInformation)

            Catch ex As Exception
                Dim errMessage As String = String.Format("CLS_AddendaCoppelBAL.GetBookStructure: {0}", ex.Message)
                Console.WriteLine(errMessage)
                Throw New Exception(errMessage)
            End Try
        End Function
    End Class
End Namespace
