' Builds the eBook definition for one addenda type: a template of eleven input fields and the book
' record that carries it. GetBookStructure fills a CLS_BookInfo with folio counters starting at 1
' and the current user's login. It wraps the result of GetFieldCollectionStructure in a
' CLS_Template whose Description is BookName, and hands both to a new CLS_BookStructure along with
' the caller's assembly name. Both methods are shared and keep no state, so each call builds fresh
' objects. A failure in either is written to the console and rethrown as a plain Exception whose
' message starts with the method's prefix.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA.[GLOBAL]


Namespace BusinessLayer.Addendas
    ''' <summary>
    ''' Has no instance members; BookName and AddendaTypeCode are public constants that callers can
    ''' use without creating an instance.
    ''' </summary>
    Public Class CLS_AddendaArcelorMittalBAL

        Public Const BookName As String = "eFact_AddendaArcelorMittal"
        Public Const AddendaTypeCode As String = "ArcelorMittal"


#Region "Template for ArcelorMittal Addenda"
        ''' <summary>
        ''' Returns a new collection with the fields in the order they are added: two hidden link
        ''' fields, three visible fields with SectionType "E", then six with SectionType "D".
        ''' Visible rows step Coord_Y by 20, from 25 for version down to 185 for total. TabIndex
        ''' runs 10, 15, 20, 25, 30, 45, 50, 55, 60.
        ''' </summary>
        Public Shared Function GetFieldCollectionStructure() As CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection
            Try
                Dim rFields As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection()
                Dim Objeto As CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                ' Hidden, optional numeric field that holds the id of the pre-invoice operation
                ' this addenda is tied to; both hidden link fields use TabIndex 0, below the first
                ' visible field's 10.
                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "Id Operacion"
                    .Documentation = "En este campo se guarda el id de la prefactura a la cual está ligada esta addenda."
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

                ' Companion hidden field that holds the id of the book owning that operation; it
                ' differs from OperacionId only in name, texts, Letter and its Coord_Y of 25,
                ' which it shares with the version field below.
                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 25
                    .Description = "Id Book Operacion"
                    .Documentation = "En este campo se guarda el id del book de la prefactura a la cual está ligada esta addenda."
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

                ' This is the only field here that sets DefaultValue, and the only visible one
                ' that sets Hide explicitly; the empty default is written out rather than left
                ' unset.
                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 25
                    .DefaultValue = ""
                    .Description = "Version:"
                    .Documentation = "Version."
                    .FieldName = "version"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 10
                End With
                rFields.Add(Objeto)

                ' The supplier number and the next field, the term in days, are both declared
                ' TEXTO with Length 100 rather than NUMERO.
                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 45
                    .Description = "No. Proveedor:"
                    .Documentation = "Numero de proveedor"
                    .FieldName = "noProveedor"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 15
                End With
                rFields.Add(Objeto)

                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 65
                    .Description = "Dias de Plazo:"
                    .Documentation = "Dias de plazo"
                    .FieldName = "plazoDias"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 20
                End With
                rFields.Add(Objeto)

                ' First of the six fields with SectionType "D"; the numeric fields in this group
                ' carry a Letter (B, D, E, F), while the text fields material and posicion leave
                ' it empty.
                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 85
                    .Description = "Numero de Orden"
                    .Documentation = "Numero de orden de compra."
                    .FieldName = "numero"
                    .FieldType = "NUMERO"
                    .isMandatory = True
                    .Length = 100
                    .Letter = "B"
                    .Read_Only = False
                    .SectionType = "D"
                    .TabIndex = 25
                End With
                rFields.Add(Objeto)

                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 105
                    .Description = "Material"
                    .Documentation = "Material."
                    .FieldName = "material"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "D"
                    .TabIndex = 30
                End With
                rFields.Add(Objeto)

                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 125
                    .Description = "Posicion"
                    .Documentation = "Posicion."
                    .FieldName = "posicion"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "D"
                    .TabIndex = 45
                End With
                rFields.Add(Objeto)

                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 145
                    .Description = "Cantidad"
                    .Documentation = "Cantidad."
                    .FieldName = "Cantidad"
                    .FieldType = "NUMERO"
                    .isMandatory = True
                    .Length = 100
                    .Letter = "D"
                    .Read_Only = False
                    .SectionType = "D"
                    .TabIndex = 50
                End With
                rFields.Add(Objeto)

                ' Length is 10 here, while every other visible field in this template uses 100.
                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 165
                    .Description = "Precio"
                    .Documentation = "Precio."
                    .FieldName = "precio"
                    .FieldType = "NUMERO"
                    .isMandatory = True
                    .Length = 10
                    .Letter = "E"
                    .Read_Only = False
                    .SectionType = "D"
                    .TabIndex = 55
                End With
                rFields.Add(Objeto)

                ' Total is a separate mandatory entry; nothing in this method derives it from
                ' Cantidad and precio.
                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 185
                    .Description = "Total"
                    .Documentation = "Total."
                    .FieldName = "total"
                    .FieldType = "NUMERO"
                    .isMandatory = True
                    .Length = 100
                    .Letter = "F"
                    .Read_Only = False
                    .SectionType = "D"
                    .TabIndex = 60
                End With
                rFields.Add(Objeto)


                ' Reached only after all eleven Add calls succeed; on any exception the collection
                ' is discarded instead of being returned partly filled.
                Return rFields
            Catch ex As Exception
                ' This prefix literal is the text that appears both on the console and in the new
                ' exception's message; only the original message is carried over, not its
                ' exception type.
                Dim errMessage As String = String.Format("CLS_AddendaArcelorMittal.GetFieldCollection: {0}", ex.Message)
                Console.WriteLine(errMessage)
                Throw New Exception(errMessage)
            End Try
        End Function
#End Region

        ''' <summary>
        ''' AssemblyName is passed unchanged to the CLS_BookStructure constructor.
        ''' </summary>
        Public Shared Function GetBookStructure(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
            Try
                Dim bookDescription = "Book para almacenar la información de la addenda de Arcelor Mittal."

                Dim BookInformation As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo()
                With BookInformation
                    ' Both folio counters start at 1 for a newly described book.
                    .ActualFolio = 1
                    .InitialFolio = 1
                    ' gUsuario must be available when this runs; any exception raised while
                    ' reading its Login is caught and wrapped by the Catch below.
                    .LastUser = gUsuario.Login
                    .Name = BookName
                    .Description = "Addenda ArcelorMittal"
                    .Status = CoreFoundation.eBook.EntityObjects.CLS_BookInfo.eStatus.Active
                End With

                ' The template's Description reuses BookName, and its Fields come from a fresh
                ' call to GetFieldCollectionStructure. If that call fails, its already wrapped
                ' exception is wrapped a second time here, so the final message carries both
                ' prefixes one after the other.
                Dim TemplateInformation As New CoreFoundation.eBook.BusinessLayer.CLS_Template()
                With TemplateInformation
                    .Description = BookName
                    .Fields = GetFieldCollectionStructure()
                End With

                Return New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, BookInformation, bookDescription, TemplateInformation)

            Catch ex As Exception
                Dim errMessage As String = String.Format("CLS_AddendaArcelorMittal.GetBookStructure: {0}", ex.Message)
                Console.WriteLine(errMessage)
                Throw New Exception(errMessage)
            End Try
        End Function
    End Class
End Namespace
