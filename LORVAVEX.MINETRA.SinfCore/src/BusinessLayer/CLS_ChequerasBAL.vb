' Defines and looks up checkbook configuration. It passes checkbook lookups and cheque-folio
' saving straight through to CLS_ChequerasDAL. It also builds the eBook definition for capturing
' checkbooks: GetBookStructure wraps the fields from GetTemplateFieldCollection in a book and
' template named BookName. GetOrCreateDefaultSubset and SetHelpDefault look that book up by
' BookName, so they can only take effect after the book has been registered. SetHelpDefault
' finishes the TipoTransferencia field, which the field collection leaves without a help lookup.
Option Strict Off
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace BusinessLayer
    Public Class CLS_ChequerasBAL


        ''' <summary>
        ''' Used as the book's name and description and as the key for GetId and GetBook. Books
        ''' already registered under another value would no longer be found.
        ''' </summary>
        Public Const BookName As String = "cxpTab20"
        ''' <summary>
        ''' Stamped on the template that GetBookStructure builds.
        ''' </summary>
        Private Const TemplateVersion As String = "4.4.6.1"
        ''' <summary>
        ''' Serves as the lookup key in GetSubSetConfiguration and as the Code of a newly created
        ''' subset. Because of this, a second call finds the saved subset instead of creating
        ''' another one.
        ''' </summary>
        Public Const SubSetName As String = "SubSet-CxP_ConfigChequera"

#Region "BUSINESS"

        ''' <summary>
        ''' Calls the data layer's shared method directly, without creating an instance.
        ''' </summary>
        Public Function GetSimpleHelpTable() As DataTable
            Return CLS_ChequerasDAL.GetSimpleHelpTable()
        End Function

        ''' <summary>
        ''' Creates a new data-layer instance for each call and returns its result unchanged.
        ''' </summary>
        Public Function GetChequeraInfo(ByVal CveCuentaChequera As String) As CLS_ChequeraInfo
            Dim MyChequeraDAL As New CLS_ChequerasDAL()
            Return MyChequeraDAL.GetChequeraInfo(CveCuentaChequera)
        End Function

        ''' <summary>
        ''' Overload that also passes idChequera, so the lookup uses both the account key and the
        ''' numeric id.
        ''' </summary>
        Public Function GetChequeraInfo(ByVal CveCuentaChequera As String, ByVal idChequera As Integer) As CLS_ChequeraInfo
            Dim MyChequeraDAL As New CLS_ChequerasDAL()
            Return MyChequeraDAL.GetChequeraInfo(CveCuentaChequera, idChequera)
        End Function

        ''' <summary>
        ''' Has no As clause, so under Option Strict Off it returns Object and passes through
        ''' whatever the data layer returns.
        ''' </summary>
        Public Function GrabaFolioCheque(ByVal NumCheque As Integer, ByVal CveCtaChequera As String, ByVal idChequera As Integer)
            Return CLS_ChequerasDAL.GrabaFolioCheque(NumCheque, CveCtaChequera, idChequera)
        End Function

        ''' <summary>
        ''' Returns the subset stored under SubSetName if one exists. Otherwise it creates one
        ''' pointing at the book found by BookName. If GetId returns zero or less, nothing is
        ''' created and the method returns Nothing.
        ''' </summary>
        Public Function GetOrCreateDefaultSubset() As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo
            Dim MySubSetInfo As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo = Nothing
            Dim MySubSetBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_SubSet()
            Dim MySubSetDefault As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo = MySubSetBAL.GetSubSetConfiguration(SubSetName)
            If Not (MySubSetDefault Is Nothing) Then
                MySubSetInfo = MySubSetDefault
            Else
                Dim MyBookBAL As New CoreFoundation.eBook.BusinessLayer.CLS_Book()
                Dim idBook As Integer = MyBookBAL.GetId(BookName)
                ' An id of zero or below means the book is not registered yet, so the method makes
                ' no attempt to save a subset.
                If idBook > 0 Then
                    MySubSetDefault = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo()
                    With MySubSetDefault
                        .AllowEdit = True
                        .AllowNew = True
                        .Code = SubSetName
                        .DisplayEmailButton = False
                        .DisplayExcelButton = True
                        .DisplayPreviewButton = True
                        ' With SourceType Book, SourceId is read as the book id obtained just
                        ' above.
                        .SourceType = CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo.eSubSetSourceType.Book
                        .SourceId = idBook
                        .Title = "Configuración de Chequera"
                    End With
                    ' The id returned by Save is copied onto the object, so the caller receives
                    ' the persisted record rather than an unsaved copy.
                    MySubSetDefault.Id = MySubSetBAL.Save(MySubSetDefault)
                    MySubSetInfo = MySubSetDefault
                End If
            End If
            ' Assigning to the function name is how this method returns its value: either the
            ' found subset, the newly saved one, or Nothing.
            GetOrCreateDefaultSubset = MySubSetInfo
        End Function

        ''' <summary>
        ''' Looks up the TipoTransferencia header field of the book's template and sets its HelpId
        ''' from CLS_TipoTransferenciaBAL, then saves it. MyBookInfo must not be Nothing, because
        ''' its TemplateId is read to scope the search.
        ''' </summary>
        Public Sub SetHelpDefault()
            Dim MyBook As New CoreFoundation.eBook.BusinessLayer.CLS_Book()
            Dim MyBookInfo As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = MyBook.GetBook(BookName)
            Try
                Dim MyTipoTransferenciaBal As New CLS_TipoTransferenciaBAL()
                Dim MyField As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
                ' The field name, section "E" and ActualizaChecka flag match the values the
                ' TipoTransferencia field receives in GetTemplateFieldCollection.
                MyField.FieldName = "TipoTransferencia"
                MyField.SectionType = "E"
                MyField.ActualizaChecka = True
                MyField.TemplateId = MyBookInfo.TemplateId
                Dim Myfields As CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection = CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields.FindBy(MyField)
                ' Only the first match is updated. If FindBy returns Nothing or an empty
                ' collection, nothing is saved.
                If Not Myfields Is Nothing AndAlso Myfields.Count > 0 Then
                    MyField = Myfields.Item(0)
                    MyField.HelpId = MyTipoTransferenciaBal.GetHelpId()
                    MyField.Save()
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Assembles the in-memory book definition for AssemblyName. The book's name and
        ''' description and the template's description are all BookName. Any failure is rethrown
        ''' with a "GetBookStructure:" prefix, and the original exception is kept as the inner
        ''' exception.
        ''' </summary>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
            Dim mystruct As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure = Nothing
            Try
                Dim mybook As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo()
                With mybook
                    .Description = BookName
                    .Name = BookName
                End With
                Dim mytemplate As New CoreFoundation.eBook.BusinessLayer.CLS_Template()
                With mytemplate
                    .Description = BookName
                    ' The field list is rebuilt on every call, so the help ids fetched in
                    ' GetTemplateFieldCollection are read again each time.
                    .Fields = GetTemplateFieldCollection()
                    .Version = TemplateVersion
                End With
                mystruct = New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, mybook, "Book para la captura:  " & BookName & ".", mytemplate)
            Catch ex As Exception
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
            Return mystruct
        End Function

        ''' <summary>
        ''' Builds nine header-section ("E") fields in tab order. TabIndex runs 5, 10, 20, 25 and
        ''' then rises by 5 up to 50. Coord_Y starts at 5 and grows by 21 per field, giving 5, 26,
        ''' 47, … 173. A new field placed between two others needs coordinates and a TabIndex that
        ''' fit this sequence.
        ''' </summary>
        Public Function GetTemplateFieldCollection() As CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection
            Dim mycollection As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection()
            Dim mytemplatefield As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
            mytemplatefield = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
            With mytemplatefield
                .Coord_X = 33
                .Coord_Y = 5
                .Description = "# Cuenta de Banco: "
                .FieldName = "NumCta20"
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 5
                .Width = 112
                ' The account number is bound to the Descripcion base field and is mandatory.
                .BaseField = Fields.Descripcion
                .isMandatory = True
                .ActualizaChecka = True
            End With
            mycollection.Add(mytemplatefield)
            mytemplatefield = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
            With mytemplatefield
                .Coord_X = 25
                .Coord_Y = 26
                .Description = "Nombre de Chequera: "
                .FieldName = "NomBan20"
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 100
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 10
                .Width = 252
                ' The checkbook name is bound to Codigo and is the only field marked Unique, so it
                ' serves as the record's identifying code.
                .BaseField = Fields.Codigo
                .Unique = True
                .isMandatory = True
                .ActualizaChecka = True
            End With
            mycollection.Add(mytemplatefield)
            mytemplatefield = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
            With mytemplatefield
                .Coord_X = 16
                .Coord_Y = 47
                .Description = "# de Sucursal de Banco: "
                .FieldName = "Sucurs20"
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 20
                .Width = 112
                ' Sucursal sets neither isMandatory nor BaseField, so it is an optional field with
                ' no base-field binding.
                .ActualizaChecka = True
            End With
            mycollection.Add(mytemplatefield)
            mytemplatefield = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
            With mytemplatefield
                .Coord_X = 3
                .Coord_Y = 68
                .Description = "Folio Inicial para Cheques: "
                .FieldName = "FolChe20"
                ' NUMERO type: the starting cheque folio is entered as a number and is mandatory.
                .FieldType = "NUMERO"
                .Hide = False
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 25
                .Width = 112
                .isMandatory = True
                .ActualizaChecka = True
            End With
            mycollection.Add(mytemplatefield)
            mytemplatefield = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
            With mytemplatefield
                .Coord_X = 33
                .Coord_Y = 89
                .Description = "Cuenta Contable:"
                .FieldName = "CveCon20"
                .FieldType = "CLAVE"
                .Hide = False
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 30
                .Width = 112
                .BaseField = Fields.NombreContable
                .isMandatory = True
                ' The help lookup id for the accounting account is fetched while the collection is
                ' being built, not when the field is displayed.
                .HelpId = CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL.GetHelp_CuentaNivel8()
                .ActualizaChecka = True
            End With
            mycollection.Add(mytemplatefield)

            mytemplatefield = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
            With mytemplatefield
                .Coord_X = 33
                .Coord_Y = 110
                .Description = "Clave de Búsqueda: "
                .FieldName = "CveBusqDefault"
                .FieldType = "CLAVE"
                .Hide = False
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 35
                .Width = 112
                ' Bound to the Clave base field, with its help id taken from CLS_ClaveBusquedaBAL
                ' at build time.
                .BaseField = Fields.Clave
                .HelpId = CLS_ClaveBusquedaBAL.GetHelp_ClaveBusqueda()
                .isMandatory = True
                .ActualizaChecka = True
            End With
            mycollection.Add(mytemplatefield)

            mytemplatefield = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
            With mytemplatefield
                .Coord_X = 4
                .Coord_Y = 131
                .Description = "Id de Formato de Cheque: "
                .FieldName = "idReportCheque"
                ' The cheque report format is entered as a plain mandatory number, with no help
                ' lookup attached.
                .FieldType = "NUMERO"
                .Hide = False
                .Length = 50
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 40
                .Width = 112
                .isMandatory = True
                .ActualizaChecka = True
            End With
            mycollection.Add(mytemplatefield)

            mytemplatefield = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
            With mytemplatefield
                .Coord_X = 4
                .Coord_Y = 152
                .Description = "¿Es Transferencia?"
                .FieldName = "esTransferencia"
                ' SINO type, optional, with BaseField Nada. Unlike the earlier fields it sets no
                ' Length.
                .FieldType = "SINO"
                .isMandatory = False
                .BaseField = Fields.Nada
                .TabIndex = 45
                .Width = 112
                .Hide = False
                .Read_Only = False
                .Letter = ""
                .SectionType = "E"
                .ActualizaChecka = True
            End With
            mycollection.Add(mytemplatefield)

            mytemplatefield = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
            With mytemplatefield
                .Coord_X = 4
                .Coord_Y = 173
                .Description = "Tipo Transferencia"
                .FieldName = "TipoTransferencia"
                ' Declared as CLAVE but given no HelpId here. SetHelpDefault attaches one after
                ' the template exists.
                .FieldType = "CLAVE"
                .isMandatory = False
                .BaseField = Fields.Nada
                .TabIndex = 50
                .Width = 112
                .Hide = False
                .Read_Only = False
                .Letter = ""
                .SectionType = "E"
                .ActualizaChecka = True
            End With
            mycollection.Add(mytemplatefield)
            ' The order in which fields are added matches their TabIndex and Coord_Y order.
            Return mycollection
        End Function

#End Region

    End Class

End Namespace
