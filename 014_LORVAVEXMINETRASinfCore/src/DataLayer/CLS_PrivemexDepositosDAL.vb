' Moves deposit records between the database and CLS_PrivemexDepositosInfo objects. The header and
' detail table names are looked up once, in the constructor, from the book name and the configured
' system connection string. Header-only reads copy each column onto the property of the same name
' by reflection, while the WithDetails methods map named columns by hand and attach the invoice
' rows as Detalle. Writes turn an entity into CLS_FieldValues lists and hand them with BookName to
' InsertinBook or UpdateinBook. The GetDepositos queries return listing DataTables, filtered to
' positive NUM_DOC and optionally to one depositor CLABE.
Imports LORVAVEX.EVRERA
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace DataLayer
    ''' <summary>
    ''' Reads and writes deposit headers and their invoice detail rows in the tables registered for
    ''' the ePrivemexDepositos book.
    ''' </summary>
    Public Class CLS_PrivemexDepositosDAL
        ''' <summary>
        ''' Key used to resolve the physical tables through CLS_MAESTRA, passed to InsertinBook and
        ''' UpdateinBook, and used as the TableName of the tables that GetDepositos and
        ''' GetDepositosWithRFC return.
        ''' </summary>
        Public Const BookName As String = "ePrivemexDepositos"
        ''' <summary>
        ''' Set by the constructor, and left empty when no system connection string was configured
        ''' at construction time; GetEntityObject throws while it is empty. Being a public field, a
        ''' caller may also assign it directly.
        ''' </summary>
        Public HeaderTableName As String = String.Empty
        ''' <summary>
        ''' Resolved together with HeaderTableName; InsertinBook and UpdateinBook receive only
        ''' BookName, so this field is used only by the read queries.
        ''' </summary>
        Public DetailTableName As String = String.Empty

        ''' <summary>
        ''' Backing field; CLS_MAESTRA lookups read this field directly rather than the property.
        ''' </summary>
        Private m_ConnectionString As String
        ''' <summary>
        ''' Setting this after construction changes where queries run but does not reload
        ''' HeaderTableName or DetailTableName, which keep whatever the constructor resolved.
        ''' </summary>
        Property ConnectionString() As String
            Get
                Return m_ConnectionString
            End Get
            Set(value As String)
                m_ConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' Table names are resolved only when a non-empty connection string came from
        ''' [GLOBAL].CONFIG. Otherwise ConnectionString stays Nothing and both table names stay
        ''' empty, so every read that needs them fails until they are assigned.
        ''' </summary>
        Public Sub New()
            If [GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
            End If
            If Not String.IsNullOrEmpty(ConnectionString) AndAlso String.IsNullOrEmpty(HeaderTableName) Then
                ' A separate CLS_MAESTRA instance, given the same connection string, turns the
                ' book name into the header and detail table names.
                Dim book As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {
                    .ConnectionString = m_ConnectionString
                }
                HeaderTableName = book.GetHeaderTableName(BookName)
                DetailTableName = book.GetDetailTableName(BookName)
            End If
        End Sub

        ''' <summary>
        ''' Loads one header by document number and maps it through the DataRow overload. The
        ''' NUM_DOC &gt; 0 condition means an Id of 0 or a negative Id never matches: Id = 0 builds
        ''' "NUM_DOC &gt; 0 and NUM_DOC = 0", gets no rows, and the method returns Nothing.
        ''' </summary>
        Public Function GetEntityObject(ByVal Id As Integer) As CLS_PrivemexDepositosInfo
            Try
                If Not String.IsNullOrEmpty(HeaderTableName) Then
                    Dim mySQL As String = String.Format("Select top 1 * from {0} where NUM_DOC > 0 and NUM_DOC = {1}", HeaderTableName, Id)
                    Dim dt As DataTable = DataAccess.SqlHelper.ExecuteDatatable(mySQL, ConnectionString)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        Return GetEntityObject(dt.Rows(0))
                    End If
                Else
                    ' Thrown inside the Try, so the Catch below rewraps it and callers see the
                    ' message prefixed with "GetEntityObject: ".
                    Throw New Exception(String.Format("No se ha cargado el nombre de la tabla encabezado del book <{0}>", BookName))
                End If
                Return Nothing
            Catch ex As Exception
                ' The new exception carries only the message text, not the original exception as
                ' InnerException, so the original type and stack are not available to callers.
                Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
            End Try
        End Function
        ''' <summary>
        ''' Returns every header with a positive NUM_DOC, each mapped through the DataRow overload.
        ''' When the query finds no rows it returns Nothing, not an empty list.
        ''' </summary>
        Public Function GetEntityObject() As List(Of CLS_PrivemexDepositosInfo)
            Try
                If Not String.IsNullOrEmpty(HeaderTableName) Then
                    Dim lst As List(Of CLS_PrivemexDepositosInfo) = New List(Of CLS_PrivemexDepositosInfo)
                    Dim mySQL As String = String.Format("Select * from {0} where NUM_DOC >0", HeaderTableName)
                    Dim dt As DataTable = DataAccess.SqlHelper.ExecuteDatatable(mySQL, ConnectionString)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each dr As DataRow In dt.Rows
                            lst.Add(GetEntityObject(dr))
                        Next
                        Return lst
                    End If
                Else
                    Throw New Exception(String.Format("No se ha cargado el nombre de la tabla encabezado del book <{0}>", BookName))
                End If
                ' Reached when the table name is known but the query returned no rows.
                Return Nothing
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function
        ''' <summary>
        ''' Row-to-entity mapper shared by both GetEntityObject lookups. A Nothing row returns
        ''' Nothing. Otherwise each public property whose name matches a column gets that column's
        ''' value converted to the property's type, and DBNull columns leave the property at its
        ''' default. Any failed conversion or assignment aborts the whole mapping with a
        ''' "GetEntityObject: " message.
        ''' </summary>
        Public Function GetEntityObject(ByVal EntityRow As DataRow) As CLS_PrivemexDepositosInfo
            Dim ReturnEntity As CLS_PrivemexDepositosInfo

            Try
                If EntityRow Is Nothing Then Return Nothing
                ReturnEntity = New CLS_PrivemexDepositosInfo

                Dim recInfo As System.Reflection.PropertyInfo() = ReturnEntity.GetType().GetProperties()

                ' NUM_DOC is copied separately because the entity exposes it as Id, which the
                ' name-matching loop below would not find.
                If EntityRow.Table.Columns.Contains("NUM_DOC") Then
                    If Not IsDBNull(EntityRow.Item("NUM_DOC")) Then
                        ReturnEntity.Id = CInt(EntityRow.Item("NUM_DOC"))
                    End If
                End If

                For Each field As System.Reflection.PropertyInfo In recInfo
                    If EntityRow.Table.Columns.Contains(field.Name) Then
                        If Not IsDBNull(EntityRow.Item(field.Name)) Then
                            ' Convert.ChangeType converts the column value to the property's
                            ' declared type; for example, a numeric column read into a Double
                            ' property becomes a Double before SetValue.
                            Dim value As Object = Convert.ChangeType(EntityRow.Item(field.Name), field.PropertyType)
                            field.SetValue(ReturnEntity, value, Nothing)
                        End If
                    End If
                Next

                Return ReturnEntity
            Catch ex As Exception
                Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
            End Try
        End Function
        ''' <summary>
        ''' Inserts the header only, passing Nothing for detail rows. Fields come from
        ''' GetFieldValues, and the Integer returned by InsertinBook is passed back unchanged.
        ''' </summary>
        Public Function Insert(ByVal EntityObject As CLS_PrivemexDepositosInfo) As Integer
            Try
                If EntityObject IsNot Nothing Then
                    Return InsertinBook(BookName, GetFieldValues(EntityObject), Nothing, ConnectionString)
                End If
                ' Reached only when EntityObject is Nothing; the Catch below turns it into an
                ' "Insert: " message.
                Throw New Exception("No se recibió el parámetro correcto")
            Catch ex As Exception
                Dim msg As String = String.Format("Insert: {0}", ex.Message)
                ' The message is written to the console before rethrowing, so the failure is
                ' visible even if the caller swallows the exception.
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function
        ''' <summary>
        ''' Updates the header identified by EntityObject.Id, using the same reflected field list as
        ''' Insert and passing Nothing for detail rows.
        ''' </summary>
        Public Function Update(ByVal EntityObject As CLS_PrivemexDepositosInfo) As Integer
            Try
                If EntityObject IsNot Nothing Then
                    Return UpdateinBook(BookName, GetFieldValues(EntityObject), Nothing, EntityObject.Id, ConnectionString)
                End If
                Throw New Exception("No se recibió el parámetro correcto")
            Catch ex As Exception
                Dim msg As String = String.Format("Update: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function
        ''' <summary>
        ''' Builds the field list for Insert and Update by reflection over the entity's public
        ''' properties. Id is skipped because it identifies the record rather than being a column
        ''' value. Nothing-valued properties are omitted. Each remaining value is tagged by its
        ''' runtime type and sent as text. Types outside the listed ones keep the enum's default
        ''' FieldType value.
        ''' </summary>
        Public Function GetFieldValues(ByVal EntityObject As CLS_PrivemexDepositosInfo) As List(Of CLS_FieldValues)
            Try
                Dim FieldsValues As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)
                Dim entity As CLS_PrivemexDepositosInfo = EntityObject
                ' 1753-01-01 is the earliest value SQL Server's datetime type can store. Dates
                ' before it, such as an unset Date of 01/01/0001, are left out of the list rather
                ' than sent.
                Dim Minimum As Date = New Date(1753, 1, 1)
                Dim recInfo As System.Reflection.PropertyInfo() = entity.GetType().GetProperties()
                For Each field As System.Reflection.PropertyInfo In recInfo
                    If field.Name = "Id" Then Continue For
                    Dim value As Object = field.GetValue(entity, Nothing)
                    If value IsNot Nothing Then
                        Dim fieldType As ModEnums.FieldType = Nothing
                        Select Case value.GetType
                            Case GetType(String)
                                fieldType = ModEnums.FieldType.TEXTO
                            Case GetType(Short), GetType(Integer), GetType(Long), GetType(Single), GetType(Double)
                                fieldType = ModEnums.FieldType.NUMERICO
                            Case GetType(Boolean)
                                fieldType = ModEnums.FieldType.SI_NO
                            Case GetType(Date)
                                fieldType = ModEnums.FieldType.FECHA
                        End Select
                        Select Case fieldType
                            Case ModEnums.FieldType.TEXTO
                                If value Is Nothing Then Continue For
                            Case ModEnums.FieldType.FECHA
                                ' With a value of 1900-01-01 the field is kept; with 0001-01-01 it
                                ' is dropped. The comparison is late-bound because value is typed
                                ' Object.
                                If value < Minimum Then Continue For
                        End Select
                        ' Every value, whatever its FieldType, is passed as text through CStr; the
                        ' FieldType is the only indication of how the receiving code should treat
                        ' it.
                        FieldsValues.Add(New CLS_FieldValues(field.Name, CStr(value), fieldType))
                    End If
                Next
                Return FieldsValues
            Catch ex As Exception
                Throw New Exception(String.Format("GetFieldValues: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Loads a header plus its invoice detail rows by document number. Unlike
        ''' GetEntityObject(Id), it returns a new, mostly default entity rather than Nothing when no
        ''' header matches, and it does not check that the table names are loaded. Every listed
        ''' column must exist in the result, or the indexer throws and the method fails with a
        ''' prefixed message.
        ''' </summary>
        Public Function GetEntityObjectWithDetails(ByVal Id As Integer) As CLS_PrivemexDepositosInfo
            Try
                Dim mySQL As String = String.Format("Select * From {0} Where Num_Doc = {1} And Num_Doc > 0", HeaderTableName, Id)
                Dim dt As DataTable = DataAccess.SqlHelper.ExecuteDatatable(mySQL, ConnectionString)
                Dim PrivemexDepositosInfo As CLS_PrivemexDepositosInfo = New CLS_PrivemexDepositosInfo
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    With PrivemexDepositosInfo
                        ' For a DBNull column each line reassigns the property's current value,
                        ' which is its default on a freshly created entity. Non-null values are
                        ' assigned from Object by implicit conversion.
                        .Id = If(IsDBNull(dt.Rows(0)("NUM_DOC")), .Id, dt.Rows(0)("NUM_DOC"))
                        .ClaveLiquidacion = If(IsDBNull(dt.Rows(0)("ClaveLiquidacion")), .ClaveLiquidacion, dt.Rows(0)("ClaveLiquidacion"))
                        .ClaveMoneda = If(IsDBNull(dt.Rows(0)("ClaveMoneda")), .ClaveMoneda, dt.Rows(0)("ClaveMoneda"))
                        .MonedaDescripcion = If(IsDBNull(dt.Rows(0)("MonedaDescripcion")), .MonedaDescripcion, dt.Rows(0)("MonedaDescripcion"))
                        .NombreCliente = If(IsDBNull(dt.Rows(0)("NombreCliente")), .NombreCliente, dt.Rows(0)("NombreCliente"))
                        .NumeroContrato = If(IsDBNull(dt.Rows(0)("NumeroContrato")), .NumeroContrato, dt.Rows(0)("NumeroContrato"))
                        .SucursalContrato = If(IsDBNull(dt.Rows(0)("SucursalContrato")), .SucursalContrato, dt.Rows(0)("SucursalContrato"))
                        .Fecha = If(IsDBNull(dt.Rows(0)("Fecha")), .Fecha, dt.Rows(0)("Fecha"))
                        .Hora = If(IsDBNull(dt.Rows(0)("Hora")), .Hora, dt.Rows(0)("Hora"))
                        .NombreDepositante = If(IsDBNull(dt.Rows(0)("NombreDepositante")), .NombreDepositante, dt.Rows(0)("NombreDepositante"))
                        .AliasDepositante = If(IsDBNull(dt.Rows(0)("AliasDepositante")), .AliasDepositante, dt.Rows(0)("AliasDepositante"))
                        .EmpleadoId = If(IsDBNull(dt.Rows(0)("EmpleadoId")), .EmpleadoId, dt.Rows(0)("EmpleadoId"))
                        .CLABEDepositante = If(IsDBNull(dt.Rows(0)("CLABEDepositante")), .CLABEDepositante, dt.Rows(0)("CLABEDepositante"))
                        .CorreoDepositante = If(IsDBNull(dt.Rows(0)("CorreoDepositante")), .CorreoDepositante, dt.Rows(0)("CorreoDepositante"))
                        .MontoDepositado = If(IsDBNull(dt.Rows(0)("MontoDepositado")), .MontoDepositado, dt.Rows(0)("MontoDepositado"))
                        .CLABEContrato = If(IsDBNull(dt.Rows(0)("CLABEContrato")), .CLABEContrato, dt.Rows(0)("CLABEContrato"))
                        .Empresa = If(IsDBNull(dt.Rows(0)("Empresa")), .Empresa, dt.Rows(0)("Empresa"))
                        .MontoRecibido = If(IsDBNull(dt.Rows(0)("MontoRecibido")), .MontoRecibido, dt.Rows(0)("MontoRecibido"))
                        ' Saldado is not among the columns copied here, although InsertWithDetails
                        ' and UpdateWithDetails write it.
                        .BancoReceptor = If(IsDBNull(dt.Rows(0)("BancoReceptor")), .BancoReceptor, dt.Rows(0)("BancoReceptor"))
                    End With
                End If

                ' Detail rows share the header's NUM_DOC, so the same Id selects them. The query
                ' runs even when no header row was found.
                mySQL = String.Format("Select * From {0} Where Num_Doc={1} And Num_Doc>0", DetailTableName, Id)
                dt = DataAccess.SqlHelper.ExecuteDatatable(mySQL, ConnectionString)
                Dim ListaDetalles As New List(Of CLS_PrivemexDepositosDETInfo)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        Dim PrivemexDepositosDETInfo = New CLS_PrivemexDepositosDETInfo
                        With PrivemexDepositosDETInfo
                            .UUID = If(IsDBNull(dr("UUID")), .UUID, dr("UUID"))
                            ' The detail columns FolioSeries and FolioNumber map to Serie and
                            ' Folio. This mapping must stay in step with InsertWithDetails and
                            ' UpdateWithDetails, which write them back under the column names.
                            .Serie = If(IsDBNull(dr("FolioSeries")), .Serie, dr("FolioSeries"))
                            .Folio = If(IsDBNull(dr("FolioNumber")), .Folio, dr("FolioNumber"))
                            .InvoiceDate = If(IsDBNull(dr("InvoiceDate")), .InvoiceDate, dr("InvoiceDate"))
                            .Moneda = If(IsDBNull(dr("Moneda")), .Moneda, dr("Moneda"))
                            .Paridad = If(IsDBNull(dr("Paridad")), .Paridad, dr("Paridad"))
                            .Subtotal = If(IsDBNull(dr("Subtotal")), .Subtotal, dr("Subtotal"))
                            .Total = If(IsDBNull(dr("Total")), .Total, dr("Total"))
                            .ImpSaldoAnt = If(IsDBNull(dr("ImpSaldoAnt")), .ImpSaldoAnt, dr("ImpSaldoAnt"))
                            .ImpPagado = If(IsDBNull(dr("ImpPagado")), .ImpPagado, dr("ImpPagado"))
                            .SaldoActual = If(IsDBNull(dr("SaldoActual")), .SaldoActual, dr("SaldoActual"))
                        End With
                        ListaDetalles.Add(PrivemexDepositosDETInfo)
                    Next
                End If

                ' Detalle is always assigned a list, which is empty when no detail rows exist.
                PrivemexDepositosInfo.Detalle = ListaDetalles
                Return PrivemexDepositosInfo
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_PrivemexDepositosDAL.GetEntityObjectWithDetails: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function
        ''' <summary>
        ''' Inserts a header and its detail rows in one InsertinBook call. Fields are listed by
        ''' hand, with an explicit FieldType for dates, numbers and the Saldado flag. There is no
        ''' Try here, so exceptions from building the lists or from InsertinBook reach the caller
        ''' without a prefix. A Nothing Detalle makes the For Each below throw.
        ''' </summary>
        Public Function InsertWithDetails(ByVal PrivemexDepositosInfo As CLS_PrivemexDepositosInfo) As Integer
            If PrivemexDepositosInfo Is Nothing Then Throw New Exception("No recibí el parametro PrivemexDepositosInfo")
            Dim myFieldsValues As New List(Of CLS_FieldValues)
            With PrivemexDepositosInfo
                myFieldsValues.Add(New CLS_FieldValues("ClaveLiquidacion", .ClaveLiquidacion))
                myFieldsValues.Add(New CLS_FieldValues("ClaveMoneda", .ClaveMoneda))
                myFieldsValues.Add(New CLS_FieldValues("MonedaDescripcion", .MonedaDescripcion))
                myFieldsValues.Add(New CLS_FieldValues("NombreCliente", .NombreCliente))
                myFieldsValues.Add(New CLS_FieldValues("NumeroContrato", .NumeroContrato))
                myFieldsValues.Add(New CLS_FieldValues("SucursalContrato", .SucursalContrato))
                myFieldsValues.Add(New CLS_FieldValues("Fecha", .Fecha, ModEnums.FieldType.FECHA))
                myFieldsValues.Add(New CLS_FieldValues("Hora", .Hora, ModEnums.FieldType.FECHA))
                myFieldsValues.Add(New CLS_FieldValues("NombreDepositante", .NombreDepositante))
                ' AliasDepositante is stored as a number; GetDepositosWithRFC and
                ' GetDepositosDetail join it to the depositantes table's ClientId.
                myFieldsValues.Add(New CLS_FieldValues("AliasDepositante", .AliasDepositante, ModEnums.FieldType.NUMERICO))
                myFieldsValues.Add(New CLS_FieldValues("EmpleadoId", .EmpleadoId, ModEnums.FieldType.NUMERICO))
                myFieldsValues.Add(New CLS_FieldValues("CLABEDepositante", .CLABEDepositante))
                myFieldsValues.Add(New CLS_FieldValues("CorreoDepositante", .CorreoDepositante))
                myFieldsValues.Add(New CLS_FieldValues("MontoDepositado", .MontoDepositado, ModEnums.FieldType.NUMERICO))
                myFieldsValues.Add(New CLS_FieldValues("CLABEContrato", .CLABEContrato))
                myFieldsValues.Add(New CLS_FieldValues("Empresa", .Empresa))
                myFieldsValues.Add(New CLS_FieldValues("MontoRecibido", .MontoRecibido, ModEnums.FieldType.NUMERICO))
                myFieldsValues.Add(New CLS_FieldValues("BancoReceptor", .BancoReceptor))
                myFieldsValues.Add(New CLS_FieldValues("Saldado", .Saldado, ModEnums.FieldType.SI_NO))
            End With
            ' One inner list per detail entity, in Detalle order, each holding that row's column
            ' values.
            Dim myDetailFieldsValues As New List(Of List(Of CLS_FieldValues))
            Dim myDetailsFields As List(Of CLS_FieldValues)
            For Each DetailEntity In PrivemexDepositosInfo.Detalle
                myDetailsFields = New List(Of CLS_FieldValues)
                With DetailEntity
                    myDetailsFields.Add(New CLS_FieldValues("UUID", .UUID))
                    myDetailsFields.Add(New CLS_FieldValues("FolioSeries", .Serie))
                    myDetailsFields.Add(New CLS_FieldValues("FolioNumber", .Folio))
                    myDetailsFields.Add(New CLS_FieldValues("InvoiceDate", .InvoiceDate, ModEnums.FieldType.FECHA))
                    myDetailsFields.Add(New CLS_FieldValues("Moneda", .Moneda))
                    myDetailsFields.Add(New CLS_FieldValues("Paridad", .Paridad, ModEnums.FieldType.NUMERICO))
                    myDetailsFields.Add(New CLS_FieldValues("Subtotal", .Subtotal, ModEnums.FieldType.NUMERICO))
                    myDetailsFields.Add(New CLS_FieldValues("Total", .Total, ModEnums.FieldType.NUMERICO))
                    myDetailsFields.Add(New CLS_FieldValues("ImpSaldoAnt", .ImpSaldoAnt, ModEnums.FieldType.NUMERICO))
                    myDetailsFields.Add(New CLS_FieldValues("ImpPagado", .ImpPagado, ModEnums.FieldType.NUMERICO))
                    myDetailsFields.Add(New CLS_FieldValues("SaldoActual", .SaldoActual, ModEnums.FieldType.NUMERICO))
                End With
                myDetailFieldsValues.Add(myDetailsFields)
            Next
            Dim retValue As Integer

            ' The result of InsertinBook is returned unchanged.
            retValue = InsertinBook(BookName, myFieldsValues, myDetailFieldsValues, ConnectionString)
            Return retValue
        End Function

        ''' <summary>
        ''' Same header and detail field lists as InsertWithDetails, sent to UpdateinBook with
        ''' PrivemexDepositosInfo.Id as the record to update. Any column added to one method needs
        ''' adding to the other. As in InsertWithDetails, there is no Try and a Nothing Detalle
        ''' throws.
        ''' </summary>
        Public Function UpdateWithDetails(ByVal PrivemexDepositosInfo As CLS_PrivemexDepositosInfo) As Integer
            If PrivemexDepositosInfo Is Nothing Then Throw New Exception("No recibí el parametro PrivemexDepositosInfo")
            Dim retValue As Integer
            Dim myFieldsValues As New List(Of CLS_FieldValues)
            With PrivemexDepositosInfo
                myFieldsValues.Add(New CLS_FieldValues("ClaveLiquidacion", .ClaveLiquidacion))
                myFieldsValues.Add(New CLS_FieldValues("ClaveMoneda", .ClaveMoneda))
                myFieldsValues.Add(New CLS_FieldValues("MonedaDescripcion", .MonedaDescripcion))
                myFieldsValues.Add(New CLS_FieldValues("NombreCliente", .NombreCliente))
                myFieldsValues.Add(New CLS_FieldValues("NumeroContrato", .NumeroContrato))
                myFieldsValues.Add(New CLS_FieldValues("SucursalContrato", .SucursalContrato))
                myFieldsValues.Add(New CLS_FieldValues("Fecha", .Fecha, ModEnums.FieldType.FECHA))
                myFieldsValues.Add(New CLS_FieldValues("Hora", .Hora, ModEnums.FieldType.FECHA))
                myFieldsValues.Add(New CLS_FieldValues("NombreDepositante", .NombreDepositante))
                myFieldsValues.Add(New CLS_FieldValues("AliasDepositante", .AliasDepositante, ModEnums.FieldType.NUMERICO))
                myFieldsValues.Add(New CLS_FieldValues("EmpleadoId", .EmpleadoId, ModEnums.FieldType.NUMERICO))
                myFieldsValues.Add(New CLS_FieldValues("CLABEDepositante", .CLABEDepositante))
                myFieldsValues.Add(New CLS_FieldValues("CorreoDepositante", .CorreoDepositante))
                myFieldsValues.Add(New CLS_FieldValues("MontoDepositado", .MontoDepositado, ModEnums.FieldType.NUMERICO))
                myFieldsValues.Add(New CLS_FieldValues("CLABEContrato", .CLABEContrato))
                myFieldsValues.Add(New CLS_FieldValues("Empresa", .Empresa))
                myFieldsValues.Add(New CLS_FieldValues("MontoRecibido", .MontoRecibido, ModEnums.FieldType.NUMERICO))
                myFieldsValues.Add(New CLS_FieldValues("BancoReceptor", .BancoReceptor))
                myFieldsValues.Add(New CLS_FieldValues("Saldado", .Saldado, ModEnums.FieldType.SI_NO))
            End With
            Dim myDetailFieldsValues As New List(Of List(Of CLS_FieldValues))
            Dim myDetailsFields As List(Of CLS_FieldValues)
            For Each DetailEntity In PrivemexDepositosInfo.Detalle
                myDetailsFields = New List(Of CLS_FieldValues)
                With DetailEntity
                    myDetailsFields.Add(New CLS_FieldValues("UUID", .UUID))
                    myDetailsFields.Add(New CLS_FieldValues("FolioSeries", .Serie))
                    myDetailsFields.Add(New CLS_FieldValues("FolioNumber", .Folio))
                    myDetailsFields.Add(New CLS_FieldValues("InvoiceDate", .InvoiceDate, ModEnums.FieldType.FECHA))
                    myDetailsFields.Add(New CLS_FieldValues("Moneda", .Moneda))
                    myDetailsFields.Add(New CLS_FieldValues("Paridad", .Paridad, ModEnums.FieldType.NUMERICO))
                    myDetailsFields.Add(New CLS_FieldValues("Subtotal", .Subtotal, ModEnums.FieldType.NUMERICO))
                    myDetailsFields.Add(New CLS_FieldValues("Total", .Total, ModEnums.FieldType.NUMERICO))
                    myDetailsFields.Add(New CLS_FieldValues("ImpSaldoAnt", .ImpSaldoAnt, ModEnums.FieldType.NUMERICO))
                    myDetailsFields.Add(New CLS_FieldValues("ImpPagado", .ImpPagado, ModEnums.FieldType.NUMERICO))
                    myDetailsFields.Add(New CLS_FieldValues("SaldoActual", .SaldoActual, ModEnums.FieldType.NUMERICO))
                End With
                myDetailFieldsValues.Add(myDetailsFields)
            Next
            retValue = UpdateinBook(BookName, myFieldsValues, myDetailFieldsValues, PrivemexDepositosInfo.Id, ConnectionString)
            Return retValue
        End Function

        ''' <summary>
        ''' Checks whether a deposit with the same date, time, depositor CLABE, contract CLABE,
        ''' deposited amount, received amount and receiving bank is already stored. A blank CLABE or
        ''' bank, or a Fecha equal to Nothing (the default Date), throws instead of querying. The
        ''' SQL returns a single bit column that CBool converts.
        ''' </summary>
        Public Function Exists(ByVal EntityObject As CLS_PrivemexDepositosInfo) As Boolean
            Try
                If EntityObject IsNot Nothing Then
                    Dim mySQL As String = String.Empty
                    With EntityObject
                        If (.CLABEDepositante Is Nothing OrElse String.IsNullOrEmpty(.CLABEDepositante.Trim)) OrElse
                            (.CLABEContrato Is Nothing OrElse String.IsNullOrEmpty(.CLABEContrato.Trim)) OrElse
                            (.BancoReceptor Is Nothing OrElse String.IsNullOrEmpty(.BancoReceptor.Trim)) OrElse
                            .Fecha = Nothing Then Throw New Exception("No se ha podido verificar si el depósito ya existe en la base de datos.")
                    End With


                    mySQL = String.Empty
                    mySQL &= String.Format("if exists( {0}", vbNewLine)
                    mySQL &= String.Format("select NUM_DOC from {0} {1}", HeaderTableName, vbNewLine)
                    ' CONVERT style 111 renders the stored date as yyyy/mm/dd and style 108
                    ' renders the time as hh:mi:ss. The entity's Fecha and Hora are formatted to
                    ' the same patterns, so the check compares text rather than datetime values.
                    mySQL &= String.Format("where CONVERT(varchar,Fecha,111) = '{0}' and CONVERT(varchar,Hora,108)  = '{1}' and {2}", EntityObject.Fecha.ToString("yyyy/MM/dd"), EntityObject.Hora.ToString("HH:mm:ss"), vbNewLine)
                    ' Values are trimmed and single quotes are doubled so they can sit inside the
                    ' SQL string literals.
                    mySQL &= String.Format("CLABEDepositante = '{0}' and CLABEContrato = '{1}' and {2}", EntityObject.CLABEDepositante.Trim.Replace("'", "''"), EntityObject.CLABEContrato.Trim.Replace("'", "''"), vbNewLine)
                    mySQL &= String.Format("MontoDepositado = {0} and MontoRecibido = {1} and BancoReceptor = '{2}') {3}", EntityObject.MontoDepositado, EntityObject.MontoRecibido, EntityObject.BancoReceptor.Trim.Replace("'", "''"), vbNewLine)
                    ' IF EXISTS selects either 1 or 0 as a bit column named Exists, so
                    ' ExecuteScalar always gets exactly one value.
                    mySQL &= String.Format("select cast(1 as bit) as [Exists] else select cast(0 as bit) as [Exists]")

                    Return CBool(DataAccess.SqlHelper.ExecuteScalar(mySQL, ConnectionString))
                End If
                ' Reached only for a Nothing entity; the Catch prefixes it with "Exists: ".
                Throw New Exception("No se recibieron los parámetros correctos.")
            Catch ex As Exception
                Throw New Exception(String.Format("Exists: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Returns the deposit listing with NUM_DOC aliased as Folio and CLABEDepositante as CLABE.
        ''' A non-empty CLABE adds an exact-match filter. GetEmptyTable inserts TOP 0, giving the
        ''' same columns with no rows. For example, CLABE Nothing with GetEmptyTable False lists
        ''' every deposit with NUM_DOC &gt; 0.
        ''' </summary>
        Public Function GetDepositos(Optional ByVal CLABE As String = Nothing, Optional ByVal GetEmptyTable As Boolean = False) As DataTable
            Try
                Dim QueryCLABE As String = String.Empty
                If CLABE IsNot Nothing AndAlso Not String.IsNullOrEmpty(CLABE) Then
                    QueryCLABE = String.Format("and CLABEDepositante = '{0}'", CLABE.Replace("'", "''"))
                End If
                Dim QueryTop As String = String.Empty
                If GetEmptyTable Then
                    ' The leading space matters because placeholder {2} follows "select" directly:
                    ' with it the SQL reads "select Top 0 NUM_DOC ...", and without it the
                    ' keywords would run together.
                    QueryTop = " Top 0"
                End If
                Dim mySql As String = String.Empty
                mySql = String.Format("select{2} NUM_DOC as Folio, NombreDepositante, CLABEDepositante as CLABE, NumeroContrato, Fecha, Hora, ClaveMoneda, MontoDepositado, MontoRecibido from {0} where NUM_DOC>0 {1}", HeaderTableName, QueryCLABE, QueryTop)
                Dim table As DataTable = DataAccess.SqlHelper.ExecuteDatatable(mySql, ConnectionString)
                ' The returned table is named after the book, whatever name SqlHelper gave it.
                table.TableName = BookName
                Return table
            Catch ex As Exception
                Throw New Exception(String.Format("GetDepositos: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Same listing as GetDepositos, plus the depositor's RFC joined from the depositantes
        ''' header table on AliasDepositante = ClientId, and only for deposits whose Saldado is 0 or
        ''' NULL. The WHERE test DT.NUM_DOC &gt; 0 is false for NULL, so deposits with no matching
        ''' depositor row are excluded despite the LEFT OUTER JOIN. Errors carry the "GetDepositos:
        ''' " prefix.
        ''' </summary>
        Public Function GetDepositosWithRFC(Optional ByVal CLABE As String = Nothing, Optional ByVal GetEmptyTable As Boolean = False) As DataTable
            Try
                Dim book As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {
                    .ConnectionString = m_ConnectionString
                }
                ' The depositantes table name is resolved on every call through its own book name
                ' rather than stored in a field like the header and detail names.
                Dim DepositantesTableName As String = book.GetHeaderTableName("ePrivemexDepositantes")

                Dim QueryCLABE As String = String.Empty
                If CLABE IsNot Nothing AndAlso Not String.IsNullOrEmpty(CLABE) Then
                    QueryCLABE = String.Format("and CLABEDepositante = '{0}'", CLABE.Replace("'", "''"))
                End If
                Dim QueryTop As String = String.Empty
                If GetEmptyTable Then
                    QueryTop = " Top 0"
                End If
                Dim mySql As String = String.Empty
                mySql = String.Format("select{2} DP.NUM_DOC as Folio, DP.NombreDepositante, DT.RFC,DP.CLABEDepositante as CLABE, DP.NumeroContrato, DP.Fecha, DP.Hora, DP.ClaveMoneda, DP.MontoDepositado, DP.MontoRecibido 
                from {0} DP LEFT OUTER JOIN {3} DT ON DP.AliasDepositante = DT.ClientId                
                where DT.NUM_DOC > 0 AND DP.NUM_DOC > 0 AND isNull(DP.Saldado, 0) = 0 {1}", HeaderTableName, QueryCLABE, QueryTop, DepositantesTableName)
                Dim table As DataTable = DataAccess.SqlHelper.ExecuteDatatable(mySql, ConnectionString)
                table.TableName = BookName
                Return table
            Catch ex As Exception
                Throw New Exception(String.Format("GetDepositos: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Returns the invoice detail rows of deposits not marked as settled, with columns renamed
        ''' for display and the table named DocRelacionados. IsNull(DP.Saldado, 0) = 0 also keeps
        ''' detail rows that have no matching header, because DP.Saldado is then NULL. Distinct
        ''' collapses duplicate rows, such as those that arise when several depositor rows share one
        ''' ClientId.
        ''' </summary>
        Public Function GetDepositosDetail() As DataTable
            Try
                Dim book As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {
                    .ConnectionString = m_ConnectionString
                }
                Dim DepositantesTableName As String = book.GetHeaderTableName("ePrivemexDepositantes")
                Dim results As DataTable = Nothing
                Dim mySql As String = String.Format("select Distinct DPDET.NUM_DOC As [IdDeposito], DPDET.UUID, DPDET.FolioSeries as [Serie], DPDET.FolioNumber as [Folio], DPDET.InvoiceDate As [FechaFactura], DPDET.Moneda, DPDET.Paridad, DPDET.Subtotal, DPDET.Total ,DPDET.ImpSaldoAnt, DPDET.ImpPagado, DPDET.SaldoActual 
                from {1} DPDET LEFT OUTER JOIN  {0} DP On DPDET.NUM_DOC = DP.NUM_DOC
				   LEFT OUTER JOIN {2} DT ON DP.AliasDepositante = DT.ClientId
                Where IsNull(DP.Saldado, 0) = 0", HeaderTableName, DetailTableName, DepositantesTableName)
                Dim table As DataTable = DataAccess.SqlHelper.ExecuteDatatable(mySql, ConnectionString)
                table.TableName = "DocRelacionados"
                Return table
            Catch ex As Exception
                Throw New Exception(String.Format("GetDepositosDetail: {0}", ex.Message))
            End Try
        End Function
    End Class
End Namespace
