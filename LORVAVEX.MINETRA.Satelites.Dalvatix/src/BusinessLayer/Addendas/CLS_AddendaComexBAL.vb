' Describes the eBook book for another addenda type: a five-field template and the book record
' around it, built the same way as the other addenda classes. GetBookStructure fills a
' CLS_BookInfo with folios at 1, LastUser from gUsuario and Name from BookName. It wraps
' GetFieldCollectionStructure's result in a CLS_Template and returns a new CLS_BookStructure for
' the given assembly name. Every field here has SectionType "E", and errors are printed to the
' console, then rethrown with a method prefix.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA.[GLOBAL]

Namespace BusinessLayer.Addendas
    Public Class CLS_AddendaComexBAL
        ''' <summary>
        ''' Book name and type code constants that callers can use without an instance.
        ''' </summary>
        Public Const BookName As String = "eFact_AddendaComex"
        Public Const AddendaTypeCode As String = "Comex"

#Region "Template for ComexBook"
        ''' <summary>
        ''' Fields are added in this order: two hidden link fields in a second column at Coord_X
        ''' 305, then three visible ones at Coord_X 5 with Coord_Y 5, 25, 45 and TabIndex 10, 15,
        ''' 20.
        ''' </summary>
        Public Shared Function GetFieldCollectionStructure() As CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection
            Try
                Dim rFields As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection()
                Dim Objeto As CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                ' Because the hidden link fields sit at X 305 with Y 5 and 25, their coordinates
                ' do not coincide with the visible fields at X 5 on the same rows.
                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 305
                    .Coord_Y = 5
                    .Description = "Id Operacion"
                    .Documentation = "En este campo se guarda el id de la prefactura a la cual está ligada esta ."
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

                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 305
                    .Coord_Y = 25
                    .Description = "Id Book Operacion"
                    .Documentation = "En este campo se guarda el id del book de la prefactura a la cual está ligada esta ."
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

                ' Mandatory numeric order number, the first visible field, with Width 100; its
                ' Letter "A" is the same as that of the hidden OperacionId above.
                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "Número Pedido"
                    .Documentation = "Número de Pedido a mandar para COMEX"
                    .FieldName = "nodepedido"
                    .FieldType = "NUMERO"
                    .isMandatory = True
                    .Length = 50
                    .Letter = "A"
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 10
                    .Width = 100
                End With
                rFields.Add(Objeto)

                ' Currency defaults to "MXN", and Length 3 fits the three-letter codes listed in
                ' its documentation; Width 300 makes it three times the order number's width.
                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 25
                    .DefaultValue = "MXN"
                    .Description = "Moneda"
                    .Documentation = "Identificador de la moneda.(MXN:Moneda Nacional, USD:Dólar Americano, CAD:Dólar Canadiense, EUR:Euro, CHE:Franco Suizo, GBP:Libra Esterlina)"
                    .FieldName = "moneda"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 3
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 15
                    .Width = 300
                End With
                rFields.Add(Objeto)

                ' Exchange rate defaults to "1", the value its documentation asks for with the
                ' peso, so the untouched defaults of this field and the currency field match each
                ' other.
                Objeto = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                With Objeto
                    .Coord_X = 5
                    .Coord_Y = 45
                    .DefaultValue = "1"
                    .Description = "Tipo de Cambio"
                    .Documentation = "Paridad, valor de la moneda. En caso de ser peso mexicano poner valor 1"
                    .FieldName = "paridad"
                    .FieldType = "NUMERO"
                    .isMandatory = True
                    .Length = 100
                    .Letter = "B"
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 20
                End With
                rFields.Add(Objeto)

                ' Returns the five fields in insertion order once every Add has succeeded.
                Return rFields
            Catch ex As Exception
                ' The console line and the new exception's message both carry this prefix followed
                ' by the original message only.
                Dim errMessage As String = String.Format("CLS_AddendaComexBAL.GetFieldCollection: {0}", ex.Message)
                Console.WriteLine(errMessage)
                Throw New Exception(errMessage)
            End Try
        End Function
#End Region
        ''' <summary>
        ''' Passes the assembly name through and wraps errors like the field method does; a failure
        ''' inside GetFieldCollectionStructure reaches callers with both method prefixes in one
        ''' message.
        ''' </summary>
        Public Shared Function GetBookStructure(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
            Try
                Dim bookDescription = "Book para almacenar la información de la addenda de Comex."

                Dim BookInformation As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo()
                With BookInformation
                    .ActualFolio = 1
                    .InitialFolio = 1
                    .LastUser = gUsuario.Login
                    .Name = BookName
                    .Description = "Addenda Comex"
                    .Status = CoreFoundation.eBook.EntityObjects.CLS_BookInfo.eStatus.Active
                End With

                Dim TemplateInformation As New CoreFoundation.eBook.BusinessLayer.CLS_Template()
                With TemplateInformation
                    .Description = BookName
                    .Fields = GetFieldCollectionStructure()
                End With

                Return New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, BookInformation, bookDescription, TemplateInformation)

            Catch ex As Exception
                Dim errMessage As String = String.Format("CLS_AddendaComexBAL.GetBookStructure: {0}", ex.Message)
                Console.WriteLine(errMessage)
                Throw New Exception(errMessage)
            End Try
        End Function

    End Class
End Namespace
