' Wraps a data-access object for Privemex response records and adds three things on top of it: a
' template that describes those records, CRUD calls that pass straight through to the data layer,
' and a parser that turns an XML result file into a response entity with its depositor list. The
' constructor creates the data object, and ConnectionString and every CRUD method work through
' that one instance. Each method catches any exception and throws a new one whose message starts
' with the method name, so callers see only the text. GetTemplateFields is shared and is called by
' GetBookStructure to fill the template. The XML overload of GetEntityObject either fills a fresh
' entity or completes one passed in, following the file's table layout.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects

Namespace BusinessLayer
    Public Class CLS_PrivemexRespuestasBAL
        ''' <summary>
        ''' Goes into the template's Version. BookName is used three ways: as the book info name, as
        ''' the template description, and after "Book " in the display name.
        ''' </summary>
        Public Const TemplateVersion As String = "1.0.0.0"
        Public Const BookName As String = "ePrivemexRespuestas"

#Region "Attributes"
        ''' <summary>
        ''' Created once in the constructor and shared by every call in this class. It is protected,
        ''' so a derived class can swap it, and the ConnectionString property and all CRUD methods
        ''' will then use the replacement.
        ''' </summary>
        Protected m_PrivemexRespuestasDAL As CLS_PrivemexRespuestasDAL

        ''' <summary>
        ''' Has no backing field here; it reads and writes the data object's own property, so the
        ''' value lives with the data layer.
        ''' </summary>
        Public Property ConnectionString As String
            Get
                Return m_PrivemexRespuestasDAL.ConnectionString
            End Get
            Set(value As String)
                m_PrivemexRespuestasDAL.ConnectionString = value
            End Set
        End Property

#End Region

#Region "Constructores"

        Public Sub New()
            ' Created in the constructor so that ConnectionString and the CRUD methods have an
            ' object to work with as soon as the class is built.
            m_PrivemexRespuestasDAL = New CLS_PrivemexRespuestasDAL
        End Sub

#End Region

#Region "eBook Functions"
        ''' <summary>
        ''' The book's display name is "Book ePrivemexRespuestas", and its template version comes from
        ''' TemplateVersion. Errors are written to the console and rethrown as a plain Exception
        ''' that keeps only the message.
        ''' </summary>
        Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
            Try
                Dim _BookNname As String = String.Format("Book {0}", BookName)
                ' The book is always marked with status Publicado, and its description is a fixed
                ' Spanish text.
                Dim _BookInfo As New CLS_BookInfo() With {
                    .Name = BookName,
                    .Description = "Respuestas de Privemex",
                    .Status = CLS_BookInfo.eStatus.Publicado
                }
                ' Fields come from GetTemplateFields, which builds a new collection on every call,
                ' so each book structure holds its own field objects.
                Dim _Template As New CLS_Template() With {
                    .Version = TemplateVersion,
                    .Description = BookName,
                    .Fields = GetTemplateFields()
                }
                ' AssemblyName is passed through unchanged, so the caller decides which assembly
                ' the structure is tied to.
                Return New CLS_BookStructure(AssemblyName, _BookInfo, _BookNname, _Template)

            Catch ex As Exception
                Dim _Message As String = String.Format("GetBookStructure: {0}", ex.Message)
                Console.WriteLine(_Message)
                Throw New Exception(_Message)
            End Try
        End Function


        ''' <summary>
        ''' Builds 13 field definitions in a fixed order, all with SectionType "E" and Width 112.
        ''' Coord_Y grows by 21 per field, from 5 for the first to 257 for the last (5 + 21 × 12).
        ''' TabIndex grows by 4, from 4 on the second field to 48 on the last. Only NUMERO fields
        ''' get a Letter, and only TEXTO fields get Length 255.
        ''' </summary>
        Public Shared Function GetTemplateFields() As CLS_Template_Field_Collection
            Dim _V As New CLS_Template_Field_Collection
            ' The same variable is reused, but a New instance is assigned before each block is
            ' filled. Without that, the later blocks would overwrite the object that was already
            ' added to the collection.
            Dim _F As New CLS_Template_Fields

            'Response Id
            With _F
                ' This first field sets no TabIndex, so it keeps the field class's default value.
                .Description = "ResponseId"
                .SectionType = "E"c
                .FieldType = "NUMERO"
                .Letter = "A"
                .FieldName = "ResponseId"
                .Documentation = "Número de folio"
                .Coord_X = 5
                .Coord_Y = 5
                .Width = 112
            End With
            _V.Add(_F)

            ' A new instance for this block: Coord_Y 26 is one step of 21 below the first field,
            ' and TabIndex 4 starts the step of 4.
            _F = New CLS_Template_Fields
            With _F
                .Description = "Código"
                .SectionType = "E"c
                .FieldType = "NUMERO"
                .TabIndex = 4
                .Letter = "B"
                .FieldName = "Codigo"
                .Documentation = "Identificador de error de sintaxis"
                .Coord_X = 5
                .Coord_Y = 26
                .Width = 112
            End With
            _V.Add(_F)

            ' The first TEXTO field; from here on each text field has Length 255 and no Letter.
            _F = New CLS_Template_Fields
            With _F
                .Description = "Estado"
                .SectionType = "E"c
                .FieldType = "TEXTO"
                .Length = 255
                .TabIndex = 8
                .FieldName = "Estado"
                .Documentation = "Descripción de error de sintaxis"
                .Coord_X = 5
                .Coord_Y = 47
                .Width = 112
            End With
            _V.Add(_F)

            _F = New CLS_Template_Fields
            With _F
                .Description = "Clave de usuario"
                .SectionType = "E"c
                .FieldType = "TEXTO"
                .Length = 255
                .TabIndex = 12
                .FieldName = "ClaveUsuario"
                .Documentation = "Clave de usuario"
                .Coord_X = 5
                .Coord_Y = 68
                .Width = 112
            End With
            _V.Add(_F)

            _F = New CLS_Template_Fields
            With _F
                .Description = "Contrato"
                .SectionType = "E"c
                .FieldType = "TEXTO"
                .Length = 255
                .TabIndex = 16
                .FieldName = "Contrato"
                .Documentation = "Número de contrato Privemex"
                .Coord_X = 5
                .Coord_Y = 89
                .Width = 112
            End With
            _V.Add(_F)

            _F = New CLS_Template_Fields
            With _F
                .Description = "Carpeta de servicio"
                .SectionType = "E"c
                .FieldType = "TEXTO"
                .Length = 255
                .TabIndex = 20
                .FieldName = "CarpetaServicio"
                .Documentation = "Tipo de servicio"
                ' This field is placed at Coord_X 11 instead of the 5 used by most fields, so it
                ' is drawn out of line with them.
                .Coord_X = 11
                .Coord_Y = 110
                .Width = 112
            End With
            _V.Add(_F)

            _F = New CLS_Template_Fields
            With _F
                .Description = "Nombre del archivo"
                .SectionType = "E"c
                .FieldType = "TEXTO"
                .Length = 255
                .TabIndex = 24
                .FieldName = "NombreArchivo"
                .Documentation = "Nombre del archivo"
                .Coord_X = 5
                .Coord_Y = 131
                .Width = 112
            End With
            _V.Add(_F)

            _F = New CLS_Template_Fields
            With _F
                .Description = "Extensión del archivo"
                .SectionType = "E"c
                .FieldType = "TEXTO"
                .Length = 255
                .TabIndex = 28
                .FieldName = "ExtensionArchivo"
                .Documentation = "Tipo de archivo"
                ' Coord_X is 1 here, also unlike the usual 5.
                .Coord_X = 1
                .Coord_Y = 152
                .Width = 112
            End With
            _V.Add(_F)

            '***********************************************************************************
            '******     ENCABEZADO
            '***********************************************************************************
            _F = New CLS_Template_Fields
            ' The five counter fields get their letters in reverse order, G down to C, while
            ' Coord_Y keeps rising. So letter order and position order do not match: Total is G at
            ' Y 173, and ConError is C at Y 257.
            With _F
                .Description = "Total"
                .SectionType = "E"c
                .FieldType = "NUMERO"
                .TabIndex = 32
                .Letter = "G"
                .FieldName = "Total"
                .Documentation = "Total de elementos"
                .Coord_X = 5
                .Coord_Y = 173
                .Width = 112
            End With
            _V.Add(_F)

            _F = New CLS_Template_Fields
            With _F
                .Description = "Procesados"
                .SectionType = "E"c
                .FieldType = "NUMERO"
                .TabIndex = 36
                .Letter = "F"
                .FieldName = "Procesados"
                .Documentation = "Elementos procesados"
                .Coord_X = 5
                .Coord_Y = 194
                .Width = 112
            End With
            _V.Add(_F)

            _F = New CLS_Template_Fields
            With _F
                .Description = "Válidos"
                .SectionType = "E"c
                .FieldType = "NUMERO"
                .TabIndex = 40
                .Letter = "E"
                .FieldName = "Validos"
                .Documentation = "Elementos válidos"
                .Coord_X = 5
                .Coord_Y = 215
                .Width = 112
            End With
            _V.Add(_F)

            _F = New CLS_Template_Fields
            With _F
                .Description = "Inválidos"
                .SectionType = "E"c
                .FieldType = "NUMERO"
                .TabIndex = 44
                .Letter = "D"
                .FieldName = "Invalidos"
                .Documentation = "Elementos inválidos"
                .Coord_X = 5
                .Coord_Y = 236
                .Width = 112
            End With
            _V.Add(_F)

            _F = New CLS_Template_Fields
            With _F
                .Description = "Con error"
                .SectionType = "E"c
                .FieldType = "NUMERO"
                .TabIndex = 48
                .Letter = "C"
                .FieldName = "ConError"
                .Documentation = "Elementos con error"
                .Coord_X = 5
                .Coord_Y = 257
                .Width = 112
            End With
            _V.Add(_F)

            ' The order of adding sets the order of fields in the template.
            Return _V
        End Function
#End Region

#Region "Methods CRUD"

        ''' <summary>
        ''' Obtiene instancia de la clase actual
        ''' </summary>
        ''' <param name="Id">Identificador del objeto</param>
        ''' <returns>CLS_PrivemexRespuestasInfo</returns>
        Public Function GetEntityObject(Id As Integer) As CLS_PrivemexRespuestasInfo
            Try
                ' Passes the Id straight to the data layer; any failure comes back as a new
                ' exception whose message starts with "GetEntityObject:".
                Return m_PrivemexRespuestasDAL.GetEntityObject(Id)
            Catch ex As Exception
                Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
            End Try
        End Function
        Public Function GetEntityObjectByResponseId(ResponseId As Integer) As CLS_PrivemexRespuestasInfo
            Try
                ' The error message uses the prefix "GetEntityObject:", the same as the Id
                ' overload, so the text alone does not tell which of the two lookups failed.
                Return m_PrivemexRespuestasDAL.GetEntityObjectByResponseId(ResponseId)
            Catch ex As Exception
                Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
            End Try
        End Function
        ''' <summary>
        ''' Obtiene instancia de la clase actual
        ''' </summary>
        ''' <returns>CLS_PrivemexRespuestasInfo</returns>
        Public Function GetEntityObject() As List(Of CLS_PrivemexRespuestasInfo)
            Try
                Return m_PrivemexRespuestasDAL.GetEntityObject()
            Catch ex As Exception
                ' Unlike the other methods, this one rethrows the message with no method-name
                ' prefix.
                Throw New Exception(ex.Message)
            End Try
        End Function
        ''' <summary>
        ''' Obtiene instancia de la clase actual
        ''' </summary>
        ''' <returns>CLS_PrivemexRespuestasInfo</returns>
        Public Function GetEntityObject(EntityRow As DataRow) As CLS_PrivemexRespuestasInfo
            Try
                ' Turns an existing DataRow into an entity through the data layer; no database key
                ' is passed.
                Return m_PrivemexRespuestasDAL.GetEntityObject(EntityRow)
            Catch ex As Exception
                Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
            End Try
        End Function
        ''' <summary>
        ''' Guarda el registro del objeto
        ''' </summary>
        ''' <param name="EntityObject">Objeto</param>
        ''' <remarks>Este objeto debe venir con el identificador en 0, 
        ''' ya que así lo trate como un registro nuevo a insertar.</remarks>
        Public Function Save(EntityObject As CLS_PrivemexRespuestasInfo) As Integer
            Try
                ' A Nothing argument takes the Else branch. Its exception is caught by this
                ' method's own Catch, so the caller gets the message "Save: No recibí el parámetro
                ' correcto para guardar los datos.".
                If Not EntityObject Is Nothing Then
                    With EntityObject
                        ' Id 0 means insert, and any other value, including a negative one, means
                        ' update. The Integer returned is whatever Insert or Update returns.
                        If .Id = 0 Then
                            Return m_PrivemexRespuestasDAL.Insert(EntityObject)
                        Else
                            Return m_PrivemexRespuestasDAL.Update(EntityObject)
                        End If
                    End With
                Else
                    Throw New Exception("No recibí el parámetro correcto para guardar los datos.")
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("Save: {0}", ex.Message))
            End Try
        End Function
        ''' <summary>
        ''' Elimina un registro de la base de datos
        ''' </summary>
        ''' <param name="Id">Identificador del registro</param>
        Public Function Delete(Id As Integer) As Integer
            Try
                ' Returns the data layer's Integer result unchanged.
                Return m_PrivemexRespuestasDAL.Delete(Id)
            Catch ex As Exception
                Throw New Exception(String.Format("Delete: {0}", ex.Message))
            End Try
        End Function
        ''' <summary>
        ''' Busca un registro por medio de un objeto o atributos del mismo
        ''' </summary>
        ''' <param name="EntityObject">Objeto a buscar</param>
        ''' <param name="IgnoreStatus"></param>
        Public Function FindResponse(EntityObject As CLS_PrivemexRespuestasInfo, Optional IgnoreStatus As Boolean = True) As List(Of CLS_PrivemexRespuestasInfo)
            Try
                ' IgnoreStatus defaults to True and is passed on as given; all filtering is done
                ' in the data layer.
                Return m_PrivemexRespuestasDAL.FindResponse(EntityObject, IgnoreStatus)
            Catch ex As Exception
                Throw New Exception(String.Format("FindResponse: {0}", ex.Message))
            End Try
        End Function
        ''' <summary>
        ''' Obtiene la fila correspondiente al objeto actual de la base de datos
        ''' </summary>
        ''' <param name="EntityObject">Instancia del objeto</param>
        ''' <returns>DataRow</returns>
        Public Function GetEntityRow(EntityObject As CLS_PrivemexRespuestasInfo) As DataRow
            Try
                ' Finds the row from an entity; the Id overload below does the same from a key.
                Return m_PrivemexRespuestasDAL.GetEntityRow(EntityObject)
            Catch ex As Exception
                Throw New Exception(String.Format("GetEntityRow: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Obtiene la fila correspondiente al identificador de la tabla
        ''' </summary>
        ''' <param name="Id">Identificador del registro</param>
        ''' <returns>DataRow</returns>
        Public Function GetEntityRow(Id As Integer) As DataRow
            Try
                Return m_PrivemexRespuestasDAL.GetEntityRow(Id)
            Catch ex As Exception
                Throw New Exception(String.Format("GetEntityRow: {0}", ex.Message))
            End Try
        End Function
        ''' <summary>
        ''' Obtiene la estructura de datos procesada en la carpeta de DropBox (Procesado)
        ''' </summary>
        ''' <param name="XmlPath">Ruta del archivo de carga</param>
        ''' <remarks></remarks>
        Public Function GetEntityObject(XmlPath As String, Optional ResponseInfo As CLS_PrivemexRespuestasInfo = Nothing)
            ' The function declares no return type, so callers receive the entity typed as Object
            ' and must cast it to CLS_PrivemexRespuestasInfo.
            Try
                Dim _Set As New DataSet
                ' ReadXml infers tables from the element names, and nested elements become parent
                ' and child tables joined by relations named Parent_Child. GetParentRow below
                ' relies on that naming.
                _Set.ReadXml(XmlPath)

                If Not _Set Is Nothing Then
                    ' When no entity is passed, a new one is created, so the result is never
                    ' Nothing.
                    If Not ResponseInfo Is Nothing Then

                    Else
                        ResponseInfo = New CLS_PrivemexRespuestasInfo
                    End If

                    ' The file's contents are copied only when ResponseId is 0 and Estado is not
                    ' "TERMINADO". For example, an entity passed in with ResponseId 15 comes back
                    ' unchanged, even though the file was still read. An Estado of Nothing also
                    ' passes this test.
                    If ResponseInfo.ResponseId = 0 AndAlso Not ResponseInfo.Estado = "TERMINADO" Then
                        'Obtiene información de la cabecera
                        With ResponseInfo
                            ' The header values come from the first HubResult row only; any other
                            ' rows are ignored.
                            If _Set.Tables.Contains("HubResult") Then
                                Dim _Table As DataTable = _Set.Tables("HubResult")
                                If Not _Table Is Nothing Then
                                    If _Table.Rows.Count > 0 Then
                                        Dim _r As DataRow = _Table.Rows(0)
                                        ' DataColumnCollection looks up names without regard to
                                        ' case, so the check for "id" also matches a column named
                                        ' "Id". A DBNull value makes CInt throw, which aborts the
                                        ' whole parse.
                                        If _Table.Columns.Contains("id") Then .ResponseId = CInt(_r("Id"))
                                        ' Estado is stored in upper case, so a file value such as
                                        ' "terminado" will match "TERMINADO" in the test above on
                                        ' a later call.
                                        If _Table.Columns.Contains("estado") Then .Estado = _r("estado").ToString.ToUpper
                                        If _Table.Columns.Contains("codigo") Then .Codigo = CInt(_r("codigo"))

                                    End If
                                End If
                            End If
                            'ResponseId
                            '"estado"

                            'Obtiene información de los parámetros
                            If _Set.Tables.Contains("Param") Then
                                Dim _Table As DataTable = _Set.Tables("Param")
                                If Not _Table Is Nothing Then
                                    If _Table.Rows.Count > 0 Then
                                        For Each _Row As DataRow In _Table.Rows

                                            ' Every Param row is checked by its name value.
                                            ' Unknown names fall into the empty Case Else, and if
                                            ' a name repeats, the last row wins. For example,
                                            ' "fileNameNoExtension" fills NombreArchivo.
                                            Select Case _Row("name")
                                                Case "claveUsuario"
                                                    .ClaveUsuario = CStr(_Row("Value"))

                                                Case "contrato"
                                                    .Contrato = CStr(_Row("Value"))

                                                Case "fileNameNoExtension"
                                                    .NombreArchivo = CStr(_Row("Value"))

                                                Case "carpetaServicio"
                                                    .CarpetaServicio = CStr(_Row("Value"))

                                                Case "fileExtension"
                                                    .ExtensionArchivo = CStr(_Row("Value"))

                                                Case Else
                                            End Select
                                        Next
                                    End If
                                End If
                            End If

                            If _Set.Tables.Contains("Stats") Then
                                Dim _Table As DataTable = _Set.Tables("Stats")
                                If Not _Table Is Nothing Then
                                    If _Table.Rows.Count > 0 Then
                                        ' The counters come from the first Stats row, and each one
                                        ' is set only if its column exists; missing ones keep
                                        ' their current values.
                                        Dim _r As DataRow = _Table.Rows(0)
                                        If _Table.Columns.Contains("elementosConError") Then .ConError = CInt(_r("elementosConError"))
                                        If _Table.Columns.Contains("elementosInvalidos") Then .Invalidos = CInt(_r("elementosInvalidos"))
                                        If _Table.Columns.Contains("elementosProcesados") Then .Procesados = CInt(_r("elementosProcesados"))
                                        If _Table.Columns.Contains("elementosValidos") Then .Validos = CInt(_r("elementosValidos"))
                                        If _Table.Columns.Contains("totalElementos") Then .Total = CInt(_r("totalElementos"))

                                    End If
                                End If
                            End If
                            'Stats
                            'elementosConError
                            'elementosInvalidos
                            'elementosProcesados
                            'elementosValidos
                            'totalElementos

                        End With

                        With _Set
                            ' Tables returns Nothing when the file has no ProcessUnit element; the
                            ' code below checks for that before reading code and mensaje.
                            Dim _refUnit As DataTable = .Tables("ProcessUnit")
                            Dim _DepositanteTable As DataTable = .Tables("Depositante")
                            If Not _DepositanteTable Is Nothing Then
                                ' Any Depositantes list already on a passed-in entity is replaced,
                                ' not added to.
                                ResponseInfo.Depositantes = New List(Of CLS_PrivemexDepositantesInfo)
                                For Each _Depositante As DataRow In _DepositanteTable.Rows
                                    Dim _DepositanteInfo As New CLS_PrivemexDepositantesInfo
                                    With _DepositanteInfo
                                        If Not ResponseInfo Is Nothing Then
                                            ' Each depositor takes the header's ResponseId, which
                                            ' is still 0 if HubResult had no id column.
                                            .ResponseId = ResponseInfo.ResponseId
                                        End If

                                        ' The parent ProcessUnit row holds the processing result
                                        ' for this depositor, so each depositor gets its own
                                        ' Codigo and Mensaje.
                                        Dim _ParentProcessUnit As DataRow = _Depositante.GetParentRow("ProcessUnit_Depositante")
                                        If Not _ParentProcessUnit Is Nothing Then
                                            If Not _refUnit Is Nothing Then
                                                ' The column checks use the ProcessUnit table, but
                                                ' the values are read from the parent row, which
                                                ' belongs to that same table.
                                                If _refUnit.Columns.Contains("code") Then
                                                    .Codigo = CInt(_ParentProcessUnit("code"))
                                                End If
                                                If _refUnit.Columns.Contains("mensaje") Then
                                                    .Mensaje = CStr(_ParentProcessUnit("mensaje"))
                                                End If

                                            End If
                                        End If

                                        If _DepositanteTable.Columns.Contains("nomPersona") Then
                                            .Nombre = CStr(_Depositante("nomPersona"))
                                        End If
                                        If _DepositanteTable.Columns.Contains("alias") Then
                                            ' The alias value is converted to an Integer ClientId.
                                            ' A non-numeric alias makes CInt throw, and the whole
                                            ' parse fails.
                                            .ClientId = CInt(_Depositante("alias"))
                                        End If
                                        If _DepositanteTable.Columns.Contains("email") Then
                                            .Correo = CStr(_Depositante("email"))
                                        End If
                                        If _DepositanteTable.Columns.Contains("clabe") Then
                                            .CLABE = CStr(_Depositante("clabe"))
                                        End If
                                    End With
                                    ResponseInfo.Depositantes.Add(_DepositanteInfo)
                                Next
                            End If

                        End With
                    End If

                End If

                ' Returns the entity passed in, or the one created above, whether or not any file
                ' data was copied into it.
                Return ResponseInfo

            Catch ex As Exception
                ' The message gets only a ": " prefix and no method name, unlike the other
                ' methods.
                Throw New Exception(String.Format(": {0}", ex.Message))
            End Try

        End Function
#End Region

    End Class
End Namespace
