' Supplies the payment-form and payment-method catalogues in two ways. Two table getters pass
' through to a new CLS_CatalogosDAO on each call. Two builders assemble the book definitions for
' these catalogues. Each builder fills a CLS_BookInfo named by one of the public name constants
' and builds a template of two mandatory fields, Clave and Descripcion, stamped with
' TemplateVersion. It then wraps both in a CLS_BookStructure. Builder failures are written to the
' console and rethrown with the method name prefixed to the message.
Imports System

Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA

Public Class CLS_CatalogosBAL

    ''' <summary>
    ''' These book names also become each template's Description, so renaming one changes both
    ''' values.
    ''' </summary>
    Public Const BookNameFormasPago As String = "eFact_FormaPago"
    Public Const BookNameMetodosPago As String = "eFact_MetodoPago"
    ''' <summary>
    ''' This version string is stamped on both templates.
    ''' </summary>
    Public Const TemplateVersion As String = "3.6.6.8"

    ''' <summary>
    ''' The field is replaced by a new instance on every getter call, so no DAO state carries over
    ''' between calls.
    ''' </summary>
    Private m_CatalogosDAO As CLS_CatalogosDAO

    Public Function GetFormasPagoTable() As DataTable

        Try
            m_CatalogosDAO = New CLS_CatalogosDAO()
            Return m_CatalogosDAO.GetFormasPagoTable()
        Catch ex As Exception
            ' Callers receive the DAO's exception with its type and message unchanged.
            Throw ex
        End Try

    End Function

    Public Function GetMetodosPagoTable() As DataTable

        Try
            m_CatalogosDAO = New CLS_CatalogosDAO()
            Return m_CatalogosDAO.GetMetodosPagoTable()
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Public Function GetFormaPagoBookStructure() As CLS_BookStructure
        Try
            Dim bookFieldDescription As String = "Book para almacenar catalogo de Formas de Pago."

            Dim bookInfo As New CLS_BookInfo()
            With bookInfo
                ' A new book starts with both its initial and current folio at 1.
                .ActualFolio = 1
                .InitialFolio = 1
                ' An exception while reading the current login from gUsuario is caught below and
                ' rethrown with the method prefix.
                .LastUser = gUsuario.Login
                .Name = BookNameFormasPago
                .Description = "Catalogo Formas de Pago"
                .Status = CLS_BookInfo.eStatus.Active
            End With

            Dim template As CLS_Template
            Dim fields As CLS_Template_Field_Collection
            Dim field As CLS_Template_Fields

            fields = New CLS_Template_Field_Collection()

            'Clave
            field = New CLS_Template_Fields()
            With field
                ' The Clave key field sits at the top of the section, first in tab order, and
                ' allows up to 20 characters.
                .BaseField = 0
                .Coord_X = 0
                .Coord_Y = 0
                .Description = "Clave"
                .Documentation = "Clave de la Forma de Pago"
                .FieldName = "Clave"
                .FieldType = "CLAVE"
                .isMandatory = True
                .Length = 20
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 0
                .Width = 112
            End With
            fields.Add(field)

            'Decripcion
            field = New CLS_Template_Fields()
            With field
                ' BaseField numbers the two fields 0 and 1 in the order they are added. Coord_Y 20
                ' places Descripcion below Clave.
                .BaseField = 1
                .Coord_X = 0
                .Coord_Y = 20
                .Description = "Descripcion"
                .Documentation = "Descripcion de Forma de Pago"
                .FieldName = "Descripcion"
                .FieldType = "TEXTO"
                .isMandatory = True
                .Length = 500
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                ' TabIndex 5 puts Descripcion after Clave (0) in tab order.
                .TabIndex = 5
                .Width = 400
            End With
            fields.Add(field)

            template = New CLS_Template()
            With template
                .Description = bookInfo.Name
                .Fields = fields
                .Version = TemplateVersion
            End With

            ' The resource AssemblyName, the book info, the description text and the template are
            ' combined into the returned structure.
            Return New CLS_BookStructure(My.Resources.AssemblyName, bookInfo, bookFieldDescription, template)
        Catch ex As Exception
            ' Only the message text survives in the new exception, for example
            ' "eFact.GetFormaPagoBookStructure: " followed by the original message. The original
            ' type and stack are not carried.
            Dim ErrorMsg As String = "eFact.GetFormaPagoBookStructure: " & ex.Message
            System.Console.WriteLine(ErrorMsg)
            Throw New Exception(ErrorMsg)
        End Try
    End Function

    ''' <summary>
    ''' This builder mirrors GetFormaPagoBookStructure field for field, and only names, descriptions
    ''' and documentation differ. A change to the layout must be made in both builders.
    ''' </summary>
    Public Function GetMetodoPagoBookStructure() As CLS_BookStructure
        Try
            Dim bookFieldDescription As String = "Book para almacenar catalogo de Metodos de Pago."

            Dim bookInfo As New CLS_BookInfo()
            With bookInfo
                .ActualFolio = 1
                .InitialFolio = 1
                .LastUser = gUsuario.Login
                .Name = BookNameMetodosPago
                .Description = "Catalogo Metodo de Pago"
                .Status = CLS_BookInfo.eStatus.Active
            End With

            Dim template As CLS_Template
            Dim fields As CLS_Template_Field_Collection
            Dim field As CLS_Template_Fields

            fields = New CLS_Template_Field_Collection()

            'Clave
            field = New CLS_Template_Fields()
            With field
                .BaseField = 0
                .Coord_X = 0
                .Coord_Y = 0
                .Description = "Clave"
                .Documentation = "Clave del Metodo de Pago"
                .FieldName = "Clave"
                .FieldType = "CLAVE"
                .isMandatory = True
                .Length = 20
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 0
                .Width = 112
            End With
            fields.Add(field)

            'Decripcion
            field = New CLS_Template_Fields()
            With field
                .BaseField = 1
                .Coord_X = 0
                .Coord_Y = 20
                .Description = "Descripcion"
                .Documentation = "Descripcion del Metodo de Pago"
                .FieldName = "Descripcion"
                .FieldType = "TEXTO"
                .isMandatory = True
                .Length = 500
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 5
                .Width = 400
            End With
            fields.Add(field)

            template = New CLS_Template()
            With template
                .Description = bookInfo.Name
                .Fields = fields
                .Version = TemplateVersion
            End With

            Return New CLS_BookStructure(My.Resources.AssemblyName, bookInfo, bookFieldDescription, template)
        Catch ex As Exception
            ' The same message-only rethrow as the payment-form builder, prefixed with this
            ' method's name.
            Dim ErrorMsg As String = "eFact.GetMetodoPagoBookStructure: " & ex.Message
            System.Console.WriteLine(ErrorMsg)
            Throw New Exception(ErrorMsg)
        End Try
    End Function

End Class
