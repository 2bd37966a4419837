' Builds the description of a data-capture book: a book record holding a name and description,
' plus a template listing every input field with its type and on-screen position. GetBookStructure
' makes the book record and the template, fills the template's field list from
' GetTemplateFieldCollection, and returns them together in a CLS_BookStructure tagged with the
' caller's assembly name. GetTemplateFieldCollection is shared and builds a new collection of 47
' fields on every call, laid out in three columns. The class keeps no instance state beyond its
' constants, so the two methods need no particular call order.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Exceptions
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.MinetraCore.BaseDatos.OperationsData

Namespace BusinessLayer

    ''' <summary>
    ''' Exposes one instance method and one shared method; neither reads or writes fields, so an
    ''' instance exists only to reach GetBookStructure.
    ''' </summary>
    Public Class CLS_SubirDatosPHRbal

#Region " Declaraciones "
        ''' <summary>
        ''' Private and not read by any method in this class; changing it has no effect on the
        ''' structure or fields built here.
        ''' </summary>
        Private Const TemplateVersion As String = "3.6.7.2"
        ''' <summary>
        ''' Used twice: as the book record's Name and as the template's Description, so renaming it
        ''' changes both at once, while the literal description strings below stay as they are.
        ''' </summary>
        Public Const BookName As String = "SubirDatosPHR"


#End Region

#Region " Constructor "

#End Region

#Region " Metodos Publicos "

#Region " Templates "

        ''' <summary>
        ''' AssemblyName is passed straight into the CLS_BookStructure constructor without checks,
        ''' so a null or empty value reaches that constructor unchanged.
        ''' </summary>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Dim MyBookInfo As CLS_BookInfo
            Dim MyTemplate As CLS_Template

            Try
                ' The book record's Description is a separate literal from BookName, so the two
                ' can drift apart if only one is edited.
                MyBookInfo = New CLS_BookInfo()
                With MyBookInfo
                    .Description = "EF_SubirDatosPHR"
                    .Name = BookName
                End With

                ' The template gets a brand-new field collection on each call because
                ' GetTemplateFieldCollection never caches, so changes a caller makes to one
                ' returned structure's fields do not show up in another.
                MyTemplate = New CLS_Template()
                With MyTemplate
                    .Description = BookName
                    .Fields = GetTemplateFieldCollection()
                End With

                ' The third argument is a fixed human-readable caption that also contains the book
                ' name as literal text, so it does not follow BookName if that constant changes.
                Return New CLS_BookStructure(AssemblyName, MyBookInfo, "Book para la captura:  SubirDatosPHR.", MyTemplate)

            Catch ex As Exception
                ' Any exception from building the record, the template or the field list is
                ' wrapped once, e.g. a failure with message "X" comes out as "GetBookStructure:
                ' X", and the original is kept as InnerException so its stack trace survives.
                Dim strError As String = String.Format("GetBookStructure: {0}", ex.Message)
                Throw New Exception(strError, ex)
            End Try

        End Function

#End Region

        ''' <summary>
        ''' Shared, so callers can get the field list without an instance. Every field gets the same
        ''' Length 50, Width 112, SectionType "E", an empty Letter and Hide and Read_Only both
        ''' False; only position, names, type and TabIndex vary. The fields are added in the order
        ''' written here.
        ''' </summary>
        Public Shared Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            Dim Coleccion As New CLS_Template_Field_Collection
            ' One variable is reused for each field, but every block starts with New, so each
            ' entry in the collection is a distinct object and setting a later field never alters
            ' one already added.
            Dim Campo As CLS_Template_Fields

            Campo = New CLS_Template_Fields
            ' Column one sits at X 5 and rows go down by 20 from Y 5, so row n (counting from 1)
            ' is at 5 + 20 × (n − 1); here row 1 is at 5.
            Campo.Coord_X = 5
            Campo.Coord_Y = 5
            Campo.Description = "Anio"
            Campo.FieldName = "Anio"
            ' The first five fields, from Anio to Sucursal, are typed "CLAVE"; one more field of
            ' that type, CuentaDepto, appears at the top of column three.
            Campo.FieldType = "CLAVE"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            ' TabIndex steps by 5 across the first five fields (5, 10, 15, 20, 25) and then stays
            ' at 25 for Sucursal and every field after it, so TabIndex alone gives no order among
            ' those later fields.
            Campo.TabIndex = 5
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 5
            Campo.Coord_Y = 25
            ' Description and FieldName differ only in letter case here ("Tipoinf" against
            ' "TipoInf"), so code matching one against the other must not assume they are
            ' identical.
            Campo.Description = "Tipoinf"
            Campo.FieldName = "TipoInf"
            Campo.FieldType = "CLAVE"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 10
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 5
            Campo.Coord_Y = 45
            Campo.Description = "Cuenta"
            Campo.FieldName = "Cuenta"
            Campo.FieldType = "CLAVE"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 15
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 5
            Campo.Coord_Y = 65
            Campo.Description = "Depto"
            Campo.FieldName = "Depto"
            Campo.FieldType = "CLAVE"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 20
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 5
            Campo.Coord_Y = 85
            Campo.Description = "Sucursal"
            Campo.FieldName = "Sucursal"
            Campo.FieldType = "CLAVE"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 5
            Campo.Coord_Y = 105
            ' Description "sal00" and FieldName "Sal00" again differ in case; Sal00 is the first
            ' "NUMERO" field and is followed by the twelve month-named numeric fields.
            Campo.Description = "sal00"
            Campo.FieldName = "Sal00"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            ' Ene through Abr continue column one at Y 125, 145, 165 and 185; Abr is row 10, so 5
            ' + 20 × 9 = 185, the last row of that column.
            Campo.Coord_X = 5
            Campo.Coord_Y = 125
            Campo.Description = "Ene"
            Campo.FieldName = "Ene"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 5
            Campo.Coord_Y = 145
            Campo.Description = "Feb"
            Campo.FieldName = "Feb"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 5
            Campo.Coord_Y = 165
            Campo.Description = "Mar"
            Campo.FieldName = "Mar"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 5
            Campo.Coord_Y = 185
            Campo.Description = "Abr"
            Campo.FieldName = "Abr"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            ' Column two starts at X 300 and goes back to Y 5. With Width 112, column one runs
            ' from 5 to 117, so the two columns leave a gap and do not overlap.
            Campo.Coord_X = 300
            Campo.Coord_Y = 5
            ' The Description "Mayo" and the FieldName "May" differ by more than case, unlike the
            ' other months, where both strings match.
            Campo.Description = "Mayo"
            Campo.FieldName = "May"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            ' May through Dic take rows 1 to 8 of column two (Y 5 to 145), so the twelve month
            ' fields are split four in column one and eight in column two.
            Campo.Coord_X = 300
            Campo.Coord_Y = 25
            Campo.Description = "Jun"
            Campo.FieldName = "Jun"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 300
            Campo.Coord_Y = 45
            Campo.Description = "Jul"
            Campo.FieldName = "Jul"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 300
            Campo.Coord_Y = 65
            Campo.Description = "Ago"
            Campo.FieldName = "Ago"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 300
            Campo.Coord_Y = 85
            Campo.Description = "Sep"
            Campo.FieldName = "Sep"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 300
            Campo.Coord_Y = 105
            Campo.Description = "Oct"
            Campo.FieldName = "Oct"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 300
            Campo.Coord_Y = 125
            Campo.Description = "Nov"
            Campo.FieldName = "Nov"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 300
            Campo.Coord_Y = 145
            Campo.Description = "Dic"
            Campo.FieldName = "Dic"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 300
            Campo.Coord_Y = 165
            Campo.Description = "Ini"
            Campo.FieldName = "Ini"
            ' Ini is the first "TEXTO" field; it and UltFha fill rows 9 and 10 of column two at Y
            ' 165 and 185, the same depth as column one.
            Campo.FieldType = "TEXTO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 300
            Campo.Coord_Y = 185
            Campo.Description = "UltFha"
            Campo.FieldName = "UltFha"
            ' UltFha is the only field typed "FECHA"; every other field uses "CLAVE", "NUMERO" or
            ' "TEXTO".
            Campo.FieldType = "FECHA"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            ' Column three starts at X 600, again at Y 5. With Width 112 it begins well right of
            ' column two's end at 300 + 112 = 412. It holds 27 fields, far deeper than the other
            ' two.
            Campo.Coord_X = 600
            Campo.Coord_Y = 5
            Campo.Description = "CuentaDepto"
            Campo.FieldName = "CuentaDepto"
            ' CuentaDepto is a "CLAVE" field even though it sits in column three, away from the
            ' other five key fields at the top of column one.
            Campo.FieldType = "CLAVE"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 25
            Campo.Description = "t00"
            ' T00, Tmes, Tacu and TMesAnt are numeric fields on rows 2 to 5 of column three (Y 25
            ' to 85); their descriptions are lowercase forms of the field names.
            Campo.FieldName = "T00"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 45
            Campo.Description = "tmes"
            Campo.FieldName = "Tmes"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 65
            Campo.Description = "tacu"
            Campo.FieldName = "Tacu"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 85
            Campo.Description = "tmesant"
            Campo.FieldName = "TMesAnt"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 105
            Campo.Description = "TNombreMes"
            ' FieldName "TnombreMes" and Description "TNombreMes" differ in case; this is a
            ' "TEXTO" field between the numeric totals above and the balance fields below.
            Campo.FieldName = "TnombreMes"
            Campo.FieldType = "TEXTO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 125
            Campo.Description = "TBalance1"
            ' TBalance1 to TBalance3 take rows 7 to 9 of column three (Y 125, 145, 165), and
            ' TResultados1 to TResultados3 follow on rows 10 to 12 (Y 185, 205, 225).
            Campo.FieldName = "TBalance1"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 145
            Campo.Description = "TBalance2"
            Campo.FieldName = "TBalance2"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 165
            Campo.Description = "TBalance3"
            Campo.FieldName = "TBalance3"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 185
            Campo.Description = "TResultados1"
            ' The TResultados rows go past column one's last Y of 185, so from here on column
            ' three has no neighbours on the left.
            Campo.FieldName = "TResultados1"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 205
            Campo.Description = "TResultados2"
            Campo.FieldName = "TResultados2"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 225
            Campo.Description = "TResultados3"
            Campo.FieldName = "TResultados3"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 245
            ' Of the last three numeric fields, this one and the next two have descriptions with
            ' spaces and full month words, while their FieldNames are compact, e.g. "Saldo OCTUBRE
            ' Ant" against "SaldoOCTAnt".
            Campo.Description = "Saldo OCTUBRE Ant"
            Campo.FieldName = "SaldoOCTAnt"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 265
            Campo.Description = "Saldo NOVIEMBRE Ant"
            Campo.FieldName = "SaldoNOVAnt"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 285
            Campo.Description = "Saldo DICIEMBRE Ant"
            ' SaldoDICAnt is row 15 of column three, so its Y is 5 + 20 × 14 = 285; it is the last
            ' "NUMERO" field in the list.
            Campo.FieldName = "SaldoDICAnt"
            Campo.FieldType = "NUMERO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 305
            Campo.Description = "TendMovtosMes01"
            ' Twelve "TEXTO" fields, TendMovtosMes01 to TendMovtosMes12, close the list, with a
            ' two-digit suffix that keeps the names the same length and lets them sort in order as
            ' text.
            Campo.FieldName = "TendMovtosMes01"
            Campo.FieldType = "TEXTO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 325
            Campo.Description = "TendMovtosMes02"
            Campo.FieldName = "TendMovtosMes02"
            Campo.FieldType = "TEXTO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 345
            Campo.Description = "TendMovtosMes03"
            Campo.FieldName = "TendMovtosMes03"
            Campo.FieldType = "TEXTO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 365
            Campo.Description = "TendMovtosMes04"
            Campo.FieldName = "TendMovtosMes04"
            Campo.FieldType = "TEXTO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 385
            Campo.Description = "TendMovtosMes05"
            Campo.FieldName = "TendMovtosMes05"
            Campo.FieldType = "TEXTO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 405
            Campo.Description = "TendMovtosMes06"
            Campo.FieldName = "TendMovtosMes06"
            Campo.FieldType = "TEXTO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 425
            Campo.Description = "TendMovtosMes07"
            Campo.FieldName = "TendMovtosMes07"
            Campo.FieldType = "TEXTO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 445
            Campo.Description = "TendMovtosMes08"
            Campo.FieldName = "TendMovtosMes08"
            Campo.FieldType = "TEXTO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 465
            Campo.Description = "TendMovtosMes09"
            Campo.FieldName = "TendMovtosMes09"
            Campo.FieldType = "TEXTO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 485
            Campo.Description = "TendMovtosMes10"
            Campo.FieldName = "TendMovtosMes10"
            Campo.FieldType = "TEXTO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            Campo.Coord_Y = 505
            Campo.Description = "TendMovtosMes11"
            Campo.FieldName = "TendMovtosMes11"
            Campo.FieldType = "TEXTO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            Campo = New CLS_Template_Fields
            Campo.Coord_X = 600
            ' TendMovtosMes12 is row 27 of column three, so 5 + 20 × 26 = 525, the lowest Y on the
            ' template.
            Campo.Coord_Y = 525
            Campo.Description = "TendMovtosMes12"
            Campo.FieldName = "TendMovtosMes12"
            Campo.FieldType = "TEXTO"
            Campo.Hide = False
            Campo.Length = 50
            Campo.Letter = ""
            Campo.Read_Only = False
            Campo.SectionType = "E"
            Campo.TabIndex = 25
            Campo.Width = 112
            Coleccion.Add(Campo)

            ' The returned collection holds 10 fields in column one, 10 in column two and 27 in
            ' column three, 47 in all; adding a field means adding another block before this line
            ' with its own unique X and Y.
            Return Coleccion

        End Function

#End Region
    End Class
End Namespace
