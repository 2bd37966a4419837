' Describes one statement book to the eBook framework and moves its records between callers and
' CLS_PrivemexMT940DAL. GetBookStructure pairs book metadata with the field template from
' GetTemplateFieldCollection, stamped with TemplateVersion. GetOrCreateDefaultSubset then looks up
' the registered book by BookName and attaches a read-only view named SubSetName. GetEntityObject
' and Save delegate to the single DAL instance created in the constructor, and Save picks insert
' or update from the record's Id. Failures in the data methods and in GetBookStructure are
' rethrown with the method name prefixed to the message, while the subset method lets exceptions
' pass through unchanged.
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks

Namespace BusinessLayer
''' <summary>
''' Defines the ePrivemexMT940 book for daily MT940 statements: its header fields, its header and
''' detail tables, and a default read-only subset. It also loads and saves statement records through
''' CLS_PrivemexMT940DAL.
''' </summary>
Public Class CLS_PrivemexMT940BAL
    ''' <summary>
    ''' Used as both name and description of the book in GetBookStructure, and as the key for the
    ''' book id lookup in GetOrCreateDefaultSubset, so both paths depend on this one value.
    ''' </summary>
    Public Const BookName As String = "ePrivemexMT940"
    ''' <summary>
    ''' Serves both as the key passed to GetSubSetConfiguration and as the Code given to a newly
    ''' created subset.
    ''' </summary>
    Public Const SubSetName As String = "SubSet-ePrivemexMT940"

    ''' <summary>
    ''' One DAL per instance, created in the constructor; every read and write in this class goes
    ''' through it.
    ''' </summary>
    Private m_EntityObjectDAL As CLS_PrivemexMT940DAL
    ''' <summary>
    ''' Copied into the template's Version when GetBookStructure builds the template.
    ''' </summary>
    Public Const TemplateVersion As String = "4.4.5.9"

    Sub New()
        m_EntityObjectDAL = New CLS_PrivemexMT940DAL()
    End Sub


    ''' <summary>
    ''' Builds nine text fields for the header section in display order. Each field sits 20 units
    ''' below the previous one and gets a tab index 5 higher, so the first lands at Y 25 with tab
    ''' index 5 and the ninth at Y 185 with tab index 45. All of them share width 112, length 500,
    ''' an empty default and SectionType "E", and all are optional and editable.
    ''' </summary>
    Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
        Dim _Template_Fields As New CLS_Template_Field_Collection
        Dim objTemplate_Field As New eBook.BusinessLayer.CLS_Template_Fields

        ' The layout counters are held as Double and converted with CInt on assignment; both
        ' advance before each field is created, so the starting values 5 and 0 are never assigned
        ' to a field.
        Dim intLpCoord_Y As Double = 5
        Dim intLpTabIndex As Double = 0

        Dim intIncrement As Double = 20
        Dim LpTabIndexIncrement As Double = 5

        ' Every block follows the same steps: advance both counters, create a fresh
        ' CLS_Template_Fields, fill it, add it. A field inserted anywhere shifts the Y position
        ' and tab index of every field after it.
        intLpCoord_Y += intIncrement
        intLpTabIndex += LpTabIndexIncrement
        objTemplate_Field = New eBook.BusinessLayer.CLS_Template_Fields
        ' Only the first two fields set BaseField, to 1 and 2; the other seven keep whatever value
        ' CLS_Template_Fields starts with.
        objTemplate_Field.BaseField = 1
        objTemplate_Field.Coord_X = 5
        objTemplate_Field.Coord_Y = CInt(intLpCoord_Y)
        objTemplate_Field.Description = "HeaderFile"
        objTemplate_Field.FieldName = "HeaderFile"
        objTemplate_Field.FieldType = "TEXTO"
        objTemplate_Field.isMandatory = False
        objTemplate_Field.TabIndex = CInt(intLpTabIndex)
        objTemplate_Field.Width = 112
        objTemplate_Field.Hide = False
        objTemplate_Field.Length = 500
        objTemplate_Field.Read_Only = False
        objTemplate_Field.DefaultValue = ""
        objTemplate_Field.SectionType = CChar("E")
        objTemplate_Field.ActualizaChecka = True
        _Template_Fields.Add(objTemplate_Field)

        intLpCoord_Y += intIncrement
        intLpTabIndex += LpTabIndexIncrement
        objTemplate_Field = New eBook.BusinessLayer.CLS_Template_Fields
        objTemplate_Field.BaseField = 2
        objTemplate_Field.Coord_X = 5
        objTemplate_Field.Coord_Y = CInt(intLpCoord_Y)
        objTemplate_Field.Description = "TransactionReferenceNumber"
        objTemplate_Field.FieldName = "TransactionReferenceNumber"
        objTemplate_Field.FieldType = "TEXTO"
        objTemplate_Field.isMandatory = False
        objTemplate_Field.TabIndex = CInt(intLpTabIndex)
        objTemplate_Field.Width = 112
        objTemplate_Field.Hide = False
        objTemplate_Field.Length = 500
        objTemplate_Field.Read_Only = False
        objTemplate_Field.DefaultValue = ""
        objTemplate_Field.SectionType = CChar("E")
        objTemplate_Field.ActualizaChecka = True
        _Template_Fields.Add(objTemplate_Field)

        intLpCoord_Y += intIncrement
        intLpTabIndex += LpTabIndexIncrement
        objTemplate_Field = New eBook.BusinessLayer.CLS_Template_Fields
        objTemplate_Field.Coord_X = 5
        objTemplate_Field.Coord_Y = CInt(intLpCoord_Y)
        objTemplate_Field.Description = "RelatedReference"
        objTemplate_Field.FieldName = "RelatedReference"
        objTemplate_Field.FieldType = "TEXTO"
        objTemplate_Field.isMandatory = False
        objTemplate_Field.TabIndex = CInt(intLpTabIndex)
        objTemplate_Field.Width = 112
        objTemplate_Field.Hide = False
        objTemplate_Field.Length = 500
        objTemplate_Field.Read_Only = False
        objTemplate_Field.DefaultValue = ""
        objTemplate_Field.SectionType = CChar("E")
        objTemplate_Field.ActualizaChecka = True
        _Template_Fields.Add(objTemplate_Field)

        intLpCoord_Y += intIncrement
        intLpTabIndex += LpTabIndexIncrement
        objTemplate_Field = New eBook.BusinessLayer.CLS_Template_Fields
        objTemplate_Field.Coord_X = 5
        objTemplate_Field.Coord_Y = CInt(intLpCoord_Y)
        objTemplate_Field.Description = "AccountIdentification"
        objTemplate_Field.FieldName = "AccountIdentification"
        objTemplate_Field.FieldType = "TEXTO"
        objTemplate_Field.isMandatory = False
        objTemplate_Field.TabIndex = CInt(intLpTabIndex)
        objTemplate_Field.Width = 112
        objTemplate_Field.Hide = False
        objTemplate_Field.Length = 500
        objTemplate_Field.Read_Only = False
        objTemplate_Field.DefaultValue = ""
        objTemplate_Field.SectionType = CChar("E")
        objTemplate_Field.ActualizaChecka = True
        _Template_Fields.Add(objTemplate_Field)

        intLpCoord_Y += intIncrement
        intLpTabIndex += LpTabIndexIncrement
        objTemplate_Field = New eBook.BusinessLayer.CLS_Template_Fields
        objTemplate_Field.Coord_X = 5
        objTemplate_Field.Coord_Y = CInt(intLpCoord_Y)
        objTemplate_Field.Description = "StatementNumber"
        objTemplate_Field.FieldName = "StatementNumber"
        objTemplate_Field.FieldType = "TEXTO"
        objTemplate_Field.isMandatory = False
        objTemplate_Field.TabIndex = CInt(intLpTabIndex)
        objTemplate_Field.Width = 112
        objTemplate_Field.Hide = False
        objTemplate_Field.Length = 500
        objTemplate_Field.Read_Only = False
        objTemplate_Field.DefaultValue = ""
        objTemplate_Field.SectionType = CChar("E")
        objTemplate_Field.ActualizaChecka = True
        _Template_Fields.Add(objTemplate_Field)

        intLpCoord_Y += intIncrement
        intLpTabIndex += LpTabIndexIncrement
        objTemplate_Field = New eBook.BusinessLayer.CLS_Template_Fields
        objTemplate_Field.Coord_X = 5
        objTemplate_Field.Coord_Y = CInt(intLpCoord_Y)
        objTemplate_Field.Description = "OpeningBalance"
        objTemplate_Field.FieldName = "OpeningBalance"
        objTemplate_Field.FieldType = "TEXTO"
        objTemplate_Field.isMandatory = False
        objTemplate_Field.TabIndex = CInt(intLpTabIndex)
        objTemplate_Field.Width = 112
        objTemplate_Field.Hide = False
        objTemplate_Field.Length = 500
        objTemplate_Field.Read_Only = False
        objTemplate_Field.DefaultValue = ""
        objTemplate_Field.SectionType = CChar("E")
        objTemplate_Field.ActualizaChecka = True
        _Template_Fields.Add(objTemplate_Field)

        intLpCoord_Y += intIncrement
        intLpTabIndex += LpTabIndexIncrement
        objTemplate_Field = New eBook.BusinessLayer.CLS_Template_Fields
        objTemplate_Field.Coord_X = 5
        objTemplate_Field.Coord_Y = CInt(intLpCoord_Y)
        objTemplate_Field.Description = "StatementLine"
        objTemplate_Field.FieldName = "StatementLine"
        objTemplate_Field.FieldType = "TEXTO"
        objTemplate_Field.isMandatory = False
        objTemplate_Field.TabIndex = CInt(intLpTabIndex)
        objTemplate_Field.Width = 112
        objTemplate_Field.Hide = False
        objTemplate_Field.Length = 500
        objTemplate_Field.Read_Only = False
        objTemplate_Field.DefaultValue = ""
        objTemplate_Field.SectionType = CChar("E")
        objTemplate_Field.ActualizaChecka = True
        _Template_Fields.Add(objTemplate_Field)

        intLpCoord_Y += intIncrement
        intLpTabIndex += LpTabIndexIncrement
        objTemplate_Field = New eBook.BusinessLayer.CLS_Template_Fields
        objTemplate_Field.Coord_X = 5
        objTemplate_Field.Coord_Y = CInt(intLpCoord_Y)
        objTemplate_Field.Description = "OrderingCustomer"
        objTemplate_Field.FieldName = "OrderingCustomer"
        objTemplate_Field.FieldType = "TEXTO"
        objTemplate_Field.isMandatory = False
        objTemplate_Field.TabIndex = CInt(intLpTabIndex)
        objTemplate_Field.Width = 112
        objTemplate_Field.Hide = False
        objTemplate_Field.Length = 500
        objTemplate_Field.Read_Only = False
        objTemplate_Field.DefaultValue = ""
        objTemplate_Field.SectionType = CChar("E")
        objTemplate_Field.ActualizaChecka = True
        _Template_Fields.Add(objTemplate_Field)

        intLpCoord_Y += intIncrement
        intLpTabIndex += LpTabIndexIncrement
        objTemplate_Field = New eBook.BusinessLayer.CLS_Template_Fields
        objTemplate_Field.Coord_X = 5
        objTemplate_Field.Coord_Y = CInt(intLpCoord_Y)
        objTemplate_Field.Description = "ClosingBalance"
        objTemplate_Field.FieldName = "ClosingBalance"
        objTemplate_Field.FieldType = "TEXTO"
        objTemplate_Field.isMandatory = False
        objTemplate_Field.TabIndex = CInt(intLpTabIndex)
        objTemplate_Field.Width = 112
        objTemplate_Field.Hide = False
        objTemplate_Field.Length = 500
        objTemplate_Field.Read_Only = False
        objTemplate_Field.DefaultValue = ""
        objTemplate_Field.SectionType = CChar("E")
        objTemplate_Field.ActualizaChecka = True
        _Template_Fields.Add(objTemplate_Field)

        Return _Template_Fields
    End Function


    ''' <summary>
    ''' AssemblyName names the owning module and is also passed to CLS_BookStructure. The header
    ''' table is ePrivemexMT940ENC and the detail table is ePrivemexMT940DET.
    ''' </summary>
    Public Function GetBookStructure(ByVal AssemblyName As String) As eBook.BusinessLayer.CLS_BookStructure
        Dim _PayrollBookStructure As eBook.BusinessLayer.CLS_BookStructure = Nothing
        Try

            Dim _Book_Info As New eBook.EntityObjects.CLS_BookInfo()
            _Book_Info.Description = CLS_PrivemexMT940BAL.BookName
            _Book_Info.HeaderTableName = "ePrivemexMT940ENC"
            _Book_Info.DetailTableName = "ePrivemexMT940DET"
            _Book_Info.Name = CLS_PrivemexMT940BAL.BookName
            _Book_Info.IsForModule = True
            _Book_Info.ModuleName = AssemblyName

            Dim _CLS_Template As New eBook.BusinessLayer.CLS_Template()
            _CLS_Template.Description = CLS_PrivemexMT940BAL.BookName
            ' The field collection is rebuilt on every call, so each returned structure gets its
            ' own field objects.
            _CLS_Template.Fields = GetTemplateFieldCollection()
            _CLS_Template.Version = TemplateVersion
            _PayrollBookStructure = New eBook.BusinessLayer.CLS_BookStructure(AssemblyName, _Book_Info, "Book para el registro de Formato MT940", _CLS_Template)

        Catch ex As Exception
            ' Any failure is wrapped with the method name prefixed, and the original is kept as
            ' InnerException, so no partly built structure is returned.
            Throw New Exception(String.Format("CLS_PrivemexMT940BAL.GetBookStructure: {0}", ex.Message), ex)
        End Try
        ' Reached only after the structure has been constructed without an exception.
        Return _PayrollBookStructure
    End Function


    Public Function GetEntityObject(ByVal Id As Integer) As CLS_PrivemexMT940Info
        Try
            Return m_EntityObjectDAL.GetEntityObject(Id)
        Catch ex As Exception
            ' The message is written to the console, and a new exception carrying only that text
            ' is thrown; the original exception is not attached, so callers do not receive its
            ' type or stack.
            Dim strError As String = String.Format("CLS_PrivemexMT940CBAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(strError)
            Throw New Exception(strError)
        End Try
    End Function

    Public Function Save(ByVal EntityObject As CLS_PrivemexMT940Info) As Integer
        Dim ReturnValue As Integer = 0
        Try
            ' A null record reaches the Throw below, and the Catch at the end of this method also
            ' handles that exception, so callers see "CLS_PrivemexMT940BAL.Save: " followed by the
            ' Spanish message.
            If (EntityObject IsNot Nothing) Then
                Dim _EntityObjectAux As CLS_PrivemexMT940Info = EntityObject

                ' An Id of 0 marks a new record, and whatever Insert returns is passed back. Any
                ' other Id, negative ones included, is treated as an existing record: it is
                ' updated and its own Id is returned. For example, a record with Id 42 yields 42
                ' after Update.
                If (EntityObject.Id = 0) Then
                    ReturnValue = m_EntityObjectDAL.Insert(EntityObject)
                Else
                    m_EntityObjectDAL.Update(EntityObject)
                    ReturnValue = _EntityObjectAux.Id
                End If

                Return ReturnValue
            Else
                Throw New Exception("No recibí el parámetro correcto para guardar los datos.")
            End If
        Catch ex As Exception
            ' Same handling as GetEntityObject: the prefixed message is logged to the console and
            ' rethrown without the original exception attached.
            Dim strError As String = String.Format("CLS_PrivemexMT940BAL.Save: {0}", ex.Message)
            Console.WriteLine(strError)
            Throw New Exception(strError)
        End Try
    End Function


    Public Function GetOrCreateDefaultSubset() As CLS_SubsetInfo
        Dim ReturnValue As CLS_SubsetInfo = Nothing
        Dim _Subset As New eBook.BusinessLayer.InternalBooks.CLS_SubSet()
        ' An existing configuration found under SubSetName is returned as it is, so repeated calls
        ' neither create a second subset nor reset its settings.
        Dim _SubSetInfo As eBook.EntityObjects.InternalBooks.CLS_SubsetInfo = _Subset.GetSubSetConfiguration(CLS_PrivemexMT940BAL.SubSetName)
        If (_SubSetInfo IsNot Nothing) Then
            ReturnValue = _SubSetInfo
        Else
            ' The book must already be registered under BookName. When GetId returns 0 or less,
            ' nothing is created and the method returns Nothing.
            Dim _BookId As Integer = (New eBook.BusinessLayer.CLS_Book).GetId(CLS_PrivemexMT940BAL.BookName)
            If (_BookId > 0) Then
                _SubSetInfo = New eBook.EntityObjects.InternalBooks.CLS_SubsetInfo()
                ' Gives users a view-only subset: no edits and no new rows, Excel export and
                ' preview shown, email hidden, and the data comes straight from the book
                ' identified by its id.
                _SubSetInfo.AllowEdit = False
                _SubSetInfo.AllowNew = False
                _SubSetInfo.Code = CLS_PrivemexMT940BAL.SubSetName
                _SubSetInfo.DisplayEmailButton = False
                _SubSetInfo.DisplayExcelButton = True
                _SubSetInfo.DisplayPreviewButton = True
                _SubSetInfo.SourceId = _BookId
                _SubSetInfo.SourceType = eBook.EntityObjects.InternalBooks.CLS_SubsetInfo.eSubSetSourceType.Book
                _SubSetInfo.Title = "Formato MT940 Estado de Cuenta Diario"
                ' The id returned by Save is written back, so the returned object refers to the
                ' stored subset rather than an unsaved one.
                _SubSetInfo.Id = _Subset.Save(_SubSetInfo)
                ReturnValue = _SubSetInfo
            End If
        End If
        ' This is Nothing only when the book id lookup failed. The method has no Try block, so
        ' errors from the subset and book classes reach the caller unchanged.
        Return ReturnValue
    End Function

End Class
End Namespace
