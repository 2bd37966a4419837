' Business-layer wrapper over one data-access object for response records, plus two builders that
' need no database. The first describes the record's book as a fixed template of thirteen fields.
' The second parses an XML response file into a response entity with its list of depositor
' entries. The retrieval, save, delete and search methods forward to the single data-access
' instance created in the constructor. They rethrow any failure as a new Exception carrying only
' the original message behind a prefix. The connection string property reads and writes that same
' instance's value, so a string set once serves every later data call.
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports System.Data.SqlClient
Imports System.Data

Namespace BusinessLayer

Public Class CLS_PrivemexRespuestasBAL

    ''' <summary>
    ''' Copied into the template's Version by GetBookStructure; the version travels with the
    ''' structure, not with each field.
    ''' </summary>
    Public Const TemplateVersion As String = "1.0.0.0"
    ''' <summary>
    ''' One name feeds three places in GetBookStructure: the book info Name, the template
    ''' Description and the container name.
    ''' </summary>
    Public Const BookName As String = "ePrivemexRespuestas"

    ''' <summary>
    ''' One instance per business object, created in the constructor and shared by every data method
    ''' and by the ConnectionString property.
    ''' </summary>
    Protected m_PrivemexRespuestasDAL As CLS_PrivemexRespuestasDAL
    ''' <summary>
    ''' Has no storage of its own; both accessors pass straight through to the data-access object,
    ''' so reading it returns whatever that object currently holds.
    ''' </summary>
    Public Property ConnectionString As String
        Get
            ConnectionString = m_PrivemexRespuestasDAL.ConnectionString
        End Get
        Set(value As String)
            m_PrivemexRespuestasDAL.ConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Creating the data-access object here means ConnectionString and the data methods have an
    ''' instance to use from the first call.
    ''' </summary>
    Public Sub New()
        m_PrivemexRespuestasDAL = New CLS_PrivemexRespuestasDAL
    End Sub

    ''' <summary>
    ''' Builds book info, container name and template from the constants and GetTemplateFields, then
    ''' hands them with AssemblyName, unchanged, to the CLS_BookStructure constructor. On failure
    ''' the message is written to the console and rethrown prefixed with "GetBookStructure: ",
    ''' keeping only the original message.
    ''' </summary>
    Public Function GetBookStructure(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
        Try
            ' With BookName as declared, the container is named "Book ePrivemexRespuestas".
            Dim sContainer As String = String.Format("Book {0}", BookName)

            Dim eBookInfo As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            eBookInfo.Name = BookName
            eBookInfo.Description = "Respuestas de Privemex"
            eBookInfo.Status = CoreFoundation.eBook.EntityObjects.CLS_BookInfo.eStatus.Active

            Dim eTemplateInfo As New CoreFoundation.eBook.BusinessLayer.CLS_Template
            eTemplateInfo.Version = TemplateVersion
            eTemplateInfo.Description = BookName
            ' GetTemplateFields is shared and builds a new collection on each call, so every
            ' structure gets its own field list.
            eTemplateInfo.Fields = GetTemplateFields()

            Dim BookStruct As New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, eBookInfo, sContainer, eTemplateInfo)
            Return BookStruct

        Catch ex As Exception
            Dim ErrMessage As String = String.Format("GetBookStructure: {0}", ex.Message)
            Console.WriteLine(ErrMessage)
            Throw New Exception(ErrMessage)
        End Try
    End Function

    ''' <summary>
    ''' Returns the thirteen fields in display order. Each FieldName matches a property of the
    ''' response entity that the XML parser fills. Fields are stacked at one x position, mostly 5,
    ''' with Coord_Y rising by 21 from 5; the thirteenth is at 5 + 21 × 12 = 257. All are 112 wide.
    ''' TabIndex rises by 4, from 4 on the second field to 48 on the last; the first sets none.
    ''' Numeric fields carry a Letter, and text fields carry a Length of 255 instead.
    ''' </summary>
    Public Shared Function GetTemplateFields() As CLS_Template_Field_Collection
        Dim eTemplateFieldCollection As New CLS_Template_Field_Collection
        Dim eTemplateFields As New CLS_Template_Fields

        eTemplateFields.Description = "ResponseId"
        eTemplateFields.SectionType = "E"
        eTemplateFields.FieldType = "NUMERO"
        eTemplateFields.Letter = "A"
        eTemplateFields.FieldName = "ResponseId"
        eTemplateFields.Documentation = "Número de folio"
        eTemplateFields.Coord_X = 5.0
        eTemplateFields.Coord_Y = 5.0
        eTemplateFields.Width = 112
        eTemplateFieldCollection.Add(eTemplateFields)

        ' A new field object is created before each block of settings, so no entry reuses the
        ' object of the one before it.
        eTemplateFields = New CLS_Template_Fields
        eTemplateFields.Description = "Código"
        eTemplateFields.SectionType = "E"
        eTemplateFields.FieldType = "NUMERO"
        eTemplateFields.TabIndex = 4
        eTemplateFields.Letter = "B"
        eTemplateFields.FieldName = "Codigo"
        eTemplateFields.Documentation = "Identificador de error de sintaxis"
        eTemplateFields.Coord_X = 5.0
        eTemplateFields.Coord_Y = 26.0
        eTemplateFields.Width = 112
        eTemplateFieldCollection.Add(eTemplateFields)

        eTemplateFields = New CLS_Template_Fields
        eTemplateFields.Description = "Estado"
        eTemplateFields.SectionType = "E"
        eTemplateFields.FieldType = "TEXTO"
        eTemplateFields.Length = 255
        eTemplateFields.TabIndex = 8
        eTemplateFields.FieldName = "Estado"
        eTemplateFields.Documentation = "Descripción de error de sintaxis"
        eTemplateFields.Coord_X = 5.0
        eTemplateFields.Coord_Y = 47.0
        eTemplateFields.Width = 112
        eTemplateFieldCollection.Add(eTemplateFields)

        eTemplateFields = New CLS_Template_Fields
        eTemplateFields.Description = "Clave de usuario"
        eTemplateFields.SectionType = "E"
        eTemplateFields.FieldType = "TEXTO"
        eTemplateFields.Length = 255
        eTemplateFields.TabIndex = 12
        eTemplateFields.FieldName = "ClaveUsuario"
        eTemplateFields.Documentation = "Clave de usuario"
        eTemplateFields.Coord_X = 5.0
        eTemplateFields.Coord_Y = 68.0
        eTemplateFields.Width = 112
        eTemplateFieldCollection.Add(eTemplateFields)

        eTemplateFields = New CLS_Template_Fields
        eTemplateFields.Description = "Contrato"
        eTemplateFields.SectionType = "E"
        eTemplateFields.FieldType = "TEXTO"
        eTemplateFields.Length = 255
        eTemplateFields.TabIndex = 16
        eTemplateFields.FieldName = "Contrato"
        eTemplateFields.Documentation = "Número de contrato Privemex"
        eTemplateFields.Coord_X = 5.0
        eTemplateFields.Coord_Y = 89.0
        eTemplateFields.Width = 112
        eTemplateFieldCollection.Add(eTemplateFields)

        eTemplateFields = New CLS_Template_Fields
        eTemplateFields.Description = "Carpeta de servicio"
        eTemplateFields.SectionType = "E"
        eTemplateFields.FieldType = "TEXTO"
        eTemplateFields.Length = 255
        eTemplateFields.TabIndex = 20
        eTemplateFields.FieldName = "CarpetaServicio"
        eTemplateFields.Documentation = "Tipo de servicio"
        eTemplateFields.Coord_X = 11.0
        eTemplateFields.Coord_Y = 110.0
        eTemplateFields.Width = 112
        eTemplateFieldCollection.Add(eTemplateFields)

        eTemplateFields = New CLS_Template_Fields
        eTemplateFields.Description = "Nombre del archivo"
        eTemplateFields.SectionType = "E"
        eTemplateFields.FieldType = "TEXTO"
        eTemplateFields.Length = 255
        eTemplateFields.TabIndex = 24
        eTemplateFields.FieldName = "NombreArchivo"
        eTemplateFields.Documentation = "Nombre del archivo"
        eTemplateFields.Coord_X = 5.0
        eTemplateFields.Coord_Y = 131.0
        eTemplateFields.Width = 112
        eTemplateFieldCollection.Add(eTemplateFields)

        eTemplateFields = New CLS_Template_Fields
        eTemplateFields.Description = "Extensión del archivo"
        eTemplateFields.SectionType = "E"
        eTemplateFields.FieldType = "TEXTO"
        eTemplateFields.Length = 255
        eTemplateFields.TabIndex = 28
        eTemplateFields.FieldName = "ExtensionArchivo"
        eTemplateFields.Documentation = "Tipo de archivo"
        eTemplateFields.Coord_X = 1.0
        eTemplateFields.Coord_Y = 152.0
        eTemplateFields.Width = 112
        eTemplateFieldCollection.Add(eTemplateFields)

        eTemplateFields = New CLS_Template_Fields
        eTemplateFields.Description = "Total"
        eTemplateFields.SectionType = "E"
        eTemplateFields.FieldType = "NUMERO"
        eTemplateFields.TabIndex = 32
        eTemplateFields.Letter = "G"
        eTemplateFields.FieldName = "Total"
        eTemplateFields.Documentation = "Total de elementos"
        eTemplateFields.Coord_X = 5.0
        eTemplateFields.Coord_Y = 173.0
        eTemplateFields.Width = 112
        eTemplateFieldCollection.Add(eTemplateFields)

        eTemplateFields = New CLS_Template_Fields
        eTemplateFields.Description = "Procesados"
        eTemplateFields.SectionType = "E"
        eTemplateFields.FieldType = "NUMERO"
        eTemplateFields.TabIndex = 36
        eTemplateFields.Letter = "F"
        eTemplateFields.FieldName = "Procesados"
        eTemplateFields.Documentation = "Elementos procesados"
        eTemplateFields.Coord_X = 5.0
        eTemplateFields.Coord_Y = 194.0
        eTemplateFields.Width = 112
        eTemplateFieldCollection.Add(eTemplateFields)

        eTemplateFields = New CLS_Template_Fields
        eTemplateFields.Description = "Válidos"
        eTemplateFields.SectionType = "E"
        eTemplateFields.FieldType = "NUMERO"
        eTemplateFields.TabIndex = 40
        eTemplateFields.Letter = "E"
        eTemplateFields.FieldName = "Validos"
        eTemplateFields.Documentation = "Elementos válidos"
        eTemplateFields.Coord_X = 5.0
        eTemplateFields.Coord_Y = 215.0
        eTemplateFields.Width = 112
        eTemplateFieldCollection.Add(eTemplateFields)

        eTemplateFields = New CLS_Template_Fields
        eTemplateFields.Description = "Inválidos"
        eTemplateFields.SectionType = "E"
        eTemplateFields.FieldType = "NUMERO"
        eTemplateFields.TabIndex = 44
        eTemplateFields.Letter = "D"
        eTemplateFields.FieldName = "Invalidos"
        eTemplateFields.Documentation = "Elementos inválidos"
        eTemplateFields.Coord_X = 5.0
        eTemplateFields.Coord_Y = 236.0
        eTemplateFields.Width = 112
        eTemplateFieldCollection.Add(eTemplateFields)

        eTemplateFields = New CLS_Template_Fields
        eTemplateFields.Description = "Con error"
        eTemplateFields.SectionType = "E"
        eTemplateFields.FieldType = "NUMERO"
        eTemplateFields.TabIndex = 48
        eTemplateFields.Letter = "C"
        eTemplateFields.FieldName = "ConError"
        eTemplateFields.Documentation = "Elementos con error"
        eTemplateFields.Coord_X = 5.0
        eTemplateFields.Coord_Y = 257.0
        eTemplateFields.Width = 112
        eTemplateFieldCollection.Add(eTemplateFields)

        Return eTemplateFieldCollection
    End Function

    ''' <summary>
    ''' Looks up a record by its own Id, the key that Save and Delete also use.
    ''' </summary>
    Public Function GetEntityObject(ByVal Id As Integer) As CLS_PrivemexRespuestasInfo
        Try
            Return m_PrivemexRespuestasDAL.GetEntityObject(Id)
        Catch ex As Exception
            Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Looks up by ResponseId, the identifier that the XML parser reads from the HubResult element,
    ''' not by the record's Id.
    ''' </summary>
    Public Function GetEntityObjectByResponseId(ByVal ResponseId As Integer) As CLS_PrivemexRespuestasInfo
        Try
            Return m_PrivemexRespuestasDAL.GetEntityObjectByResponseId(ResponseId)
        Catch ex As Exception
            Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
        End Try
    End Function


    ''' <summary>
    ''' Returns every record from the data layer; the rethrown message carries no method prefix,
    ''' unlike the other wrappers.
    ''' </summary>
    Public Function GetEntityObject() As List(Of CLS_PrivemexRespuestasInfo)
        Try
            Return m_PrivemexRespuestasDAL.GetEntityObject()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Maps an existing DataRow to an entity through the data layer, without any lookup of its own.
    ''' </summary>
    Public Function GetEntityObject(ByVal EntityRow As DataRow) As CLS_PrivemexRespuestasInfo
        Try
            Return m_PrivemexRespuestasDAL.GetEntityObject(EntityRow)
        Catch ex As Exception
            Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
        End Try
    End Function


    ''' <summary>
    ''' An entity whose Id is 0 counts as new and is inserted; any other Id, negative included, goes
    ''' to Update. The result is whatever the chosen data-layer call returns. A Nothing argument
    ''' raises an exception inside the Try, so the caller sees it with the "Save: " prefix like any
    ''' data-layer failure.
    ''' </summary>
    Public Function Save(ByVal EntityObject As CLS_PrivemexRespuestasInfo) As Integer
        Try
            If Not EntityObject Is Nothing Then
                If EntityObject.Id = 0 Then
                    Return m_PrivemexRespuestasDAL.Insert(EntityObject)
                Else
                    Return m_PrivemexRespuestasDAL.Update(EntityObject)
                End If
            Else
                Throw New Exception("No recibí el parámetro correcto para guardar los datos.")
            End If

        Catch ex As Exception
            Throw New Exception(String.Format("Save: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Deletes by Id and returns the data layer's result unchanged.
    ''' </summary>
    Public Function Delete(ByVal Id As Integer) As Integer
        Try
            Return m_PrivemexRespuestasDAL.Delete(Id)
        Catch ex As Exception
            Throw New Exception(String.Format("Delete: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' IgnoreStatus defaults to True and is passed through as given; the matching rules live in the
    ''' data layer.
    ''' </summary>
    Public Function FindResponse(ByVal EntityObject As CLS_PrivemexRespuestasInfo, Optional ByVal IgnoreStatus As Boolean = True) As List(Of CLS_PrivemexRespuestasInfo)
        Try
            Return m_PrivemexRespuestasDAL.FindResponse(EntityObject, IgnoreStatus)
        Catch ex As Exception
            Throw New Exception(String.Format("FindResponse: {0}", ex.Message))
        End Try
    End Function


    ''' <summary>
    ''' Converts an entity to a DataRow through the data layer, the reverse of
    ''' GetEntityObject(DataRow).
    ''' </summary>
    Public Function GetEntityRow(ByVal EntityObject As CLS_PrivemexRespuestasInfo) As DataRow
        Try
            Return m_PrivemexRespuestasDAL.GetEntityRow(EntityObject)
        Catch ex As Exception
            Throw New Exception(String.Format("GetEntityRow: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Fetches the row for a record Id without converting it to an entity.
    ''' </summary>
    Public Function GetEntityRow(ByVal Id As Integer) As DataRow
        Try
            Return m_PrivemexRespuestasDAL.GetEntityRow(Id)
        Catch ex As Exception
            Throw New Exception(String.Format("GetEntityRow: {0}", ex.Message))
        End Try
    End Function


    ''' <summary>
    ''' Has no declared return type, so callers receive Object holding the response entity. Reads
    ''' the whole file into a DataSet, whose tables are named after the XML elements. Fills the
    ''' entity passed in, or a new one, and returns it. Any failure, including a value that cannot
    ''' convert to Integer, is rethrown with the message prefixed by ": ".
    ''' </summary>
    Public Function GetEntityObject(ByVal XmlPath As String, Optional ByVal ResponseInfo As CLS_PrivemexRespuestasInfo = Nothing)
        Try
            Dim XmlPrivemexDS As New DataSet
            XmlPrivemexDS.ReadXml(XmlPath)

            If Not XmlPrivemexDS Is Nothing Then
                If ResponseInfo Is Nothing Then
                    ResponseInfo = New CLS_PrivemexRespuestasInfo
                End If

                ' Parsing only runs for an entity not yet tied to a response and not finished. For
                ' example, an entity already holding ResponseId 42, or Estado "TERMINADO", comes
                ' back untouched. Because Estado is stored uppercased below, a file stating
                ' "terminado" makes a second call with the same object skip parsing.
                If ResponseInfo.ResponseId = 0 AndAlso ResponseInfo.Estado <> "TERMINADO" Then

                    With ResponseInfo
                        ' Only the first HubResult row is read. Each column is checked before use,
                        ' so an absent attribute leaves the entity's current value in place.
                        If XmlPrivemexDS.Tables.Contains("HubResult") Then
                            Dim eHubResultDT As DataTable = XmlPrivemexDS.Tables("HubResult")
                            If Not eHubResultDT Is Nothing AndAlso eHubResultDT.Rows.Count > 0 Then
                                Dim eHubResultRow As DataRow = eHubResultDT.Rows(0)
                                If eHubResultDT.Columns.Contains("id") Then
                                    .ResponseId = CType(eHubResultRow.Item("Id"), Integer)
                                End If

                                If eHubResultDT.Columns.Contains("estado") Then
                                    .Estado = eHubResultRow.Item("estado").ToString.ToUpper
                                End If

                                If eHubResultDT.Columns.Contains("codigo") Then
                                    .Codigo = CType(eHubResultRow.Item("codigo"), Integer)
                                End If
                            End If
                        End If

                        ' Param rows are name/value pairs. Known names map to entity properties
                        ' and other names are ignored; if a name appears twice, the later row
                        ' wins.
                        If XmlPrivemexDS.Tables.Contains("Param") Then
                            Dim eParamDT As DataTable = XmlPrivemexDS.Tables("Param")
                            If Not eParamDT Is Nothing AndAlso eParamDT.Rows.Count > 0 Then
                                For Each eRow As DataRow In eParamDT.Rows
                                    Select Case eRow.Item("name")
                                        Case "claveUsuario"
                                            .ClaveUsuario = CStr(eRow.Item("Value"))
                                        Case "contrato"
                                            .Contrato = CStr(eRow.Item("Value"))
                                        Case "fileNameNoExtension"
                                            .NombreArchivo = CStr(eRow.Item("Value"))
                                        Case "carpetaServicio"
                                            .CarpetaServicio = CStr(eRow.Item("Value"))
                                        Case "fileExtension"
                                            .ExtensionArchivo = CStr(eRow.Item("Value"))
                                    End Select
                                Next
                            End If
                        End If

                        ' Only the first Stats row is read, and each of the five counters is set
                        ' only if its column exists.
                        If XmlPrivemexDS.Tables.Contains("Stats") Then
                            Dim eStatsDT As DataTable = XmlPrivemexDS.Tables("Stats")
                            If Not eStatsDT Is Nothing AndAlso eStatsDT.Rows.Count > 0 Then
                                Dim eStatsRow As DataRow = eStatsDT.Rows(0)
                                If eStatsDT.Columns.Contains("elementosConError") Then
                                    .ConError = CType(eStatsRow.Item("elementosConError"), Integer)
                                End If
                                If eStatsDT.Columns.Contains("elementosInvalidos") Then
                                    .Invalidos = CType(eStatsRow.Item("elementosInvalidos"), Integer)
                                End If
                                If eStatsDT.Columns.Contains("elementosProcesados") Then
                                    .Procesados = CType(eStatsRow.Item("elementosProcesados"), Integer)
                                End If
                                If eStatsDT.Columns.Contains("elementosValidos") Then
                                    .Validos = CType(eStatsRow.Item("elementosValidos"), Integer)
                                End If
                                If eStatsDT.Columns.Contains("totalElementos") Then
                                    .Total = CType(eStatsRow.Item("totalElementos"), Integer)
                                End If
                            End If
                        End If
                    End With


                    ' Looking up a missing table by name yields Nothing, which the check below
                    ' relies on for files without depositors.
                    Dim ProcessUnitDT As DataTable = XmlPrivemexDS.Tables("ProcessUnit")
                    Dim DepositantesDT As DataTable = XmlPrivemexDS.Tables("Depositante")

                    'Depositante
                    If Not DepositantesDT Is Nothing Then
                        ' The depositor list is replaced, not appended to, whenever the file has a
                        ' Depositante table. Without that table an existing list is left as it
                        ' was.
                        ResponseInfo.Depositantes = New List(Of CLS_PrivemexDepositantesInfo)
                        For Each DepositantesRow As DataRow In DepositantesDT.Rows
                            Dim EDepositante As New CLS_PrivemexDepositantesInfo
                            With EDepositante
                                ' Each depositor inherits the header's ResponseId: the HubResult
                                ' value if one was read, otherwise 0.
                                If Not ResponseInfo Is Nothing Then .ResponseId = ResponseInfo.ResponseId

                                ' The relation name follows the Parent_Child pattern that
                                ' DataSet.ReadXml uses for nested elements. Through it each
                                ' depositor is linked to the ProcessUnit element that encloses it
                                ' in the file.
                                Dim ProcessUnitRow As DataRow = DepositantesRow.GetParentRow("ProcessUnit_Depositante")
                                'Asigna información del padre ProcessUnit porque es la información del error
                                If Not ProcessUnitRow Is Nothing AndAlso Not ProcessUnitDT Is Nothing Then
                                    ' Code and message come from the enclosing ProcessUnit, so
                                    ' depositors inside the same unit get identical values.
                                    If ProcessUnitDT.Columns.Contains("code") Then .Codigo = CType(ProcessUnitRow.Item("code"), Integer)
                                    If ProcessUnitDT.Columns.Contains("mensaje") Then .Mensaje = CType(ProcessUnitRow.Item("mensaje"), String)
                                End If

                                If DepositantesDT.Columns.Contains("nomPersona") Then .Nombre = CType(DepositantesRow.Item("nomPersona"), String)
                                ' The alias attribute is converted to Integer for ClientId; a
                                ' non-numeric alias makes the whole parse fail.
                                If DepositantesDT.Columns.Contains("alias") Then .ClientId = CType(DepositantesRow.Item("alias"), Integer)
                                If DepositantesDT.Columns.Contains("email") Then .Correo = CType(DepositantesRow.Item("email"), String)
                                If DepositantesDT.Columns.Contains("clabe") Then .CLABE = CType(DepositantesRow.Item("clabe"), String)
                            End With
                            ResponseInfo.Depositantes.Add(EDepositante)
                        Next
                    End If
                End If
            End If

            ' Returns the same object that was passed in, when one was given, so the caller's
            ' entity has already been filled in place.
            Return ResponseInfo

        Catch ex As Exception
            Throw New Exception(String.Format(": {0}", ex.Message))
        End Try
    End Function

End Class

End Namespace
