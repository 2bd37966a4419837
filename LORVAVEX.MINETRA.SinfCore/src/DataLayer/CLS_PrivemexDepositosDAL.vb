' Reads and writes deposit records of the ePrivemexDepositos book, which is stored as a header
' table plus a detail table, and converts between DataRows and CLS_PrivemexDepositosInfo objects
' with their DET detail items. The constructor must find a configured system connection string so
' that CLS_MAESTRA can resolve both table names, and every query then formats those names into SQL
' text that SqlHelper runs. Writes go to InsertinBook and UpdateinBook as CLS_FieldValues lists:
' Insert and Update build the header list by reflection and send no details, while the WithDetails
' pair build fixed header and detail lists by hand. Reads either map one row by reflection, load a
' header with its details, or return flat DataTables that list unsettled deposits and their
' related invoices. Most methods rethrow a failure as a plain Exception whose message starts with
' a method name.
Imports LORVAVEX.EVRERA.DataAccess
Imports LORVAVEX.EVRERA
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports System.Reflection

Namespace DataLayer
''' <summary>
''' Data access for the ePrivemexDepositos book. Header and detail table names come from the book
''' definition, not from constants.
''' </summary>
Public Class CLS_PrivemexDepositosDAL
    ''' <summary>
    ''' Key under which CLS_MAESTRA looks up the physical table names, and which InsertinBook and
    ''' UpdateinBook receive to pick the book. GetDepositos and GetDepositosWithRFC also use it as
    ''' the returned DataTable's TableName.
    ''' </summary>
    Public Const BookName As String = "ePrivemexDepositos"
    ''' <summary>
    ''' Filled only by the constructor, and only when a connection string is available then. It
    ''' stays empty if ConnectionString is set after construction, and GetEntityObject then throws
    ''' its "table not loaded" message. Callers can also overwrite it directly.
    ''' </summary>
    Public HeaderTableName As String = String.Empty
    ''' <summary>
    ''' Resolved together with HeaderTableName. Only GetEntityObjectWithDetails and
    ''' GetDepositosDetail read it.
    ''' </summary>
    Public DetailTableName As String = String.Empty

    Private m_ConnectionString As String
    Public Property ConnectionString() As String
        Get
            Return Me.m_ConnectionString
        End Get
        Set(ByVal Value As String)
            Me.m_ConnectionString = Value
        End Set
    End Property

    ''' <summary>
    ''' Order matters here. The connection string must be in place before CLS_MAESTRA is asked for
    ''' table names, because the lookup is given that same string.
    ''' </summary>
    Public Sub New()
        If [GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then Me.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
        ' The empty-name test lets the lookup run only once per instance.
        If Not String.IsNullOrEmpty(Me.ConnectionString) AndAlso String.IsNullOrEmpty(Me.HeaderTableName) Then
            Dim oMaestra As New CLS_MAESTRA
            oMaestra.ConnectionString = Me.m_ConnectionString
            Me.HeaderTableName = oMaestra.GetHeaderTableName(BookName)
            Me.DetailTableName = oMaestra.GetDetailTableName(BookName)
        End If
    End Sub

    ''' <summary>
    ''' Loads one header by its document number. Ids of zero or below never match because of the
    ''' NUM_DOC &gt; 0 filter, so they return Nothing, the same as an id that is not found.
    ''' </summary>
    Public Function GetEntityObject(ByVal Id As Integer) As SinfCore.EntityObjects.CLS_PrivemexDepositosInfo
        Try
            If Not String.IsNullOrEmpty(Me.HeaderTableName) Then
                ' Top 1 guards against duplicate NUM_DOC rows: only the first returned row is
                ' mapped.
                Dim tbl As DataTable = SqlHelper.ExecuteDatatable(String.Format("Select top 1 * from {0} where NUM_DOC > 0 and NUM_DOC = {1}", Me.HeaderTableName, Id), Me.ConnectionString)
                If tbl IsNot Nothing AndAlso tbl.Rows.Count > 0 Then
                    Return Me.GetEntityObject(tbl.Rows(0))
                Else : Return Nothing
                End If
            Else : Throw New Exception(String.Format("No se ha cargado el nombre de la tabla encabezado del book <{0}>", BookName))
            End If
        Catch ex As Exception
            ' A mapping failure comes back with the prefix twice, for example "GetEntityObject:
            ' GetEntityObject: ...", because the DataRow overload adds its own prefix.
            Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Maps every header with a positive NUM_DOC. An empty table gives Nothing rather than an empty
    ''' list, so callers must check for Nothing before they iterate.
    ''' </summary>
    Public Function GetEntityObject() As List(Of SinfCore.EntityObjects.CLS_PrivemexDepositosInfo)
        Try
            If Not String.IsNullOrEmpty(Me.HeaderTableName) Then
                Dim lst As New List(Of SinfCore.EntityObjects.CLS_PrivemexDepositosInfo)
                Dim tbl As DataTable = SqlHelper.ExecuteDatatable(String.Format("Select * from {0} where NUM_DOC >0", Me.HeaderTableName), Me.ConnectionString)
                If tbl IsNot Nothing AndAlso tbl.Rows.Count > 0 Then
                    For Each rw As DataRow In tbl.Rows
                        lst.Add(Me.GetEntityObject(rw))
                    Next
                    Return lst
                Else : Return Nothing
                End If
            Else : Throw New Exception(String.Format("No se ha cargado el nombre de la tabla encabezado del book <{0}>", BookName))
            End If
        Catch ex As Exception
            ' Unlike the other overloads, this one adds no prefix, so an inner message that
            ' already has "GetEntityObject:" passes through unchanged.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Generic reflective mapper: each public property takes the value of the column with the same
    ''' name, if there is one. NUM_DOC has no property of that name, so it is copied into Id
    ''' separately. A Nothing row gives Nothing, and DBNull columns leave the property at its
    ''' default value.
    ''' </summary>
    Public Function GetEntityObject(ByVal EntityRow As DataRow) As SinfCore.EntityObjects.CLS_PrivemexDepositosInfo
        Try
            If EntityRow Is Nothing Then Return Nothing
            Dim oEntity As New SinfCore.EntityObjects.CLS_PrivemexDepositosInfo
            Dim oProperties() As PropertyInfo = oEntity.GetType.GetProperties

            ' The Contains check lets projections without NUM_DOC still map; Id then stays at its
            ' default value.
            If EntityRow.Table.Columns.Contains("NUM_DOC") Then
                If Not IsDBNull(EntityRow.Item("NUM_DOC")) Then
                    oEntity.Id = CType(EntityRow.Item("NUM_DOC"), Integer)
                End If
            End If

            For Each oProp As PropertyInfo In oProperties
                If EntityRow.Table.Columns.Contains(oProp.Name) Then
                    If Not IsDBNull(EntityRow.Item(oProp.Name)) Then
                        ' ChangeType converts the provider's column type to the property's
                        ' declared type, for example a decimal column into a Double property. A
                        ' value that cannot be converted throws, and the catch below wraps it.
                        Dim Value As Object = [Convert].ChangeType(EntityRow.Item(oProp.Name), oProp.PropertyType)
                        oProp.SetValue(oEntity, Value, Nothing)
                    End If
                End If
            Next
            Return oEntity
        Catch ex As Exception
            Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Saves only the header, built reflectively by GetFieldValues. Nothing is passed for details,
    ''' and no Id is sent, so the record is added as new.
    ''' </summary>
    Public Function Insert(ByVal EntityObject As SinfCore.EntityObjects.CLS_PrivemexDepositosInfo) As Integer
        Try
            If EntityObject IsNot Nothing Then Return InsertinBook(BookName, Me.GetFieldValues(EntityObject), Nothing, Me.ConnectionString)
            Throw New Exception("No se recibió el parámetro correcto")
        Catch ex As Exception
            Dim msg As String = String.Format("Insert: {0}", ex.Message)
            ' The message is written to the console before it is rethrown, so the failure appears
            ' on the console even if the caller swallows the exception.
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Updates only the header of the record EntityObject.Id. Because GetFieldValues omits Nothing
    ''' values and very early dates, those properties are not in the field list at all and are not
    ''' sent as nulls.
    ''' </summary>
    Public Function Update(ByVal EntityObject As SinfCore.EntityObjects.CLS_PrivemexDepositosInfo) As Integer
        Try
            If EntityObject IsNot Nothing Then Return UpdateinBook(BookName, Me.GetFieldValues(EntityObject), Nothing, EntityObject.Id, Me.ConnectionString)
            Throw New Exception("No se recibió el parámetro correcto")
        Catch ex As Exception
            Dim msg As String = String.Format("Update: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Turns every public property except Id into a name/value/type triple for the book writers. Id
    ''' is left out because the writers take the key as a separate argument (UpdateinBook) or not at
    ''' all (InsertinBook).
    ''' </summary>
    Public Function GetFieldValues(ByVal EntityObject As SinfCore.EntityObjects.CLS_PrivemexDepositosInfo) As List(Of CLS_FieldValues)
        Try
            Dim lstFV As New List(Of CLS_FieldValues)
            ' Lower bound of the SQL Server datetime range. A Date property left at its default
            ' value (Date.MinValue) is earlier than this, so it is skipped instead of being sent.
            Dim minDate As New Date(1753, 1, 1)
            Dim oProperties() As PropertyInfo = EntityObject.GetType.GetProperties
            For Each oProp As PropertyInfo In oProperties
                'Primero Excluir al campo Id
                If oProp.Name <> "Id" Then
                    Dim oValue As Object = oProp.GetValue(EntityObject, Nothing)
                    'Si el valor no viene nulo lo asigno
                    If oValue IsNot Nothing Then
                        Dim fType As FieldType = Nothing
                        ' The type is chosen from the runtime type of the value, not the declared
                        ' type. A type that is not listed, such as Decimal, leaves fType at the
                        ' enum's zero value and is still added to the list.
                        Select Case oValue.GetType
                            Case GetType(String) : fType = FieldType.String
                            Case GetType(Short), GetType(Integer), GetType(Long), GetType(Single), GetType(Double) : fType = FieldType.Numeric
                            Case GetType(Boolean) : fType = FieldType.Bool
                            Case GetType(Date) : fType = FieldType.DateTime
                        End Select
                        Select Case fType
                            Case FieldType.String
                                If oValue Is Nothing Then Continue For
                            Case FieldType.DateTime
                                If oValue < minDate Then Continue For
                        End Select
                        ' The column name sent is the property name exactly, so property names
                        ' must match the book's column names.
                        lstFV.Add(New CLS_FieldValues(oProp.Name, oValue, fType))
                    End If
                End If
            Next
            Return lstFV
        Catch ex As Exception
            Throw New Exception(String.Format("GetFieldValues: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Loads a header plus all of its detail rows by mapping each column explicitly. It does not
    ''' check whether the table names are empty. If the header is not found, it still returns a new
    ''' empty entity (not Nothing), with whatever detail rows match the id.
    ''' </summary>
    Public Function GetEntityObjectWithDetails(ByVal Id As Integer) As SinfCore.EntityObjects.CLS_PrivemexDepositosInfo
        Try
            Dim tbl As DataTable = Nothing

            'Header
            tbl = SqlHelper.ExecuteDatatable(String.Format("Select * From {0} Where Num_Doc = {1} And Num_Doc > 0", Me.HeaderTableName, Id), Me.ConnectionString)
            ' Each assignment keeps the constructor's default value when the column is DBNull. It
            ' reads the column by name, so a column missing from the table throws and the catch
            ' wraps it.
            Dim oEntity As New SinfCore.EntityObjects.CLS_PrivemexDepositosInfo
            If tbl IsNot Nothing AndAlso tbl.Rows.Count > 0 Then
                With oEntity
                    ' Saldado is not among the columns read here, so it keeps its default value on
                    ' entities loaded by this method.
                    .Id = If(IsDBNull(tbl.Rows(0).Item("NUM_DOC")), .Id, tbl.Rows(0).Item("NUM_DOC"))
                    .ClaveLiquidacion = If(IsDBNull(tbl.Rows(0).Item("ClaveLiquidacion")), .ClaveLiquidacion, tbl.Rows(0).Item("ClaveLiquidacion"))
                    .ClaveMoneda = If(IsDBNull(tbl.Rows(0).Item("ClaveMoneda")), .ClaveMoneda, tbl.Rows(0).Item("ClaveMoneda"))
                    .MonedaDescripcion = If(IsDBNull(tbl.Rows(0).Item("MonedaDescripcion")), .MonedaDescripcion, tbl.Rows(0).Item("MonedaDescripcion"))
                    .NombreCliente = If(IsDBNull(tbl.Rows(0).Item("NombreCliente")), .NombreCliente, tbl.Rows(0).Item("NombreCliente"))
                    .NumeroContrato = If(IsDBNull(tbl.Rows(0).Item("NumeroContrato")), .NumeroContrato, tbl.Rows(0).Item("NumeroContrato"))
                    .SucursalContrato = If(IsDBNull(tbl.Rows(0).Item("SucursalContrato")), .SucursalContrato, tbl.Rows(0).Item("SucursalContrato"))
                    .Fecha = If(IsDBNull(tbl.Rows(0).Item("Fecha")), .Fecha, tbl.Rows(0).Item("Fecha"))
                    .Hora = If(IsDBNull(tbl.Rows(0).Item("Hora")), .Hora, tbl.Rows(0).Item("Hora"))
                    .NombreDepositante = If(IsDBNull(tbl.Rows(0).Item("NombreDepositante")), .NombreDepositante, tbl.Rows(0).Item("NombreDepositante"))
                    .AliasDepositante = If(IsDBNull(tbl.Rows(0).Item("AliasDepositante")), .AliasDepositante, tbl.Rows(0).Item("AliasDepositante"))
                    .EmpleadoId = If(IsDBNull(tbl.Rows(0).Item("EmpleadoId")), .EmpleadoId, tbl.Rows(0).Item("EmpleadoId"))
                    .CLABEDepositante = If(IsDBNull(tbl.Rows(0).Item("CLABEDepositante")), .CLABEDepositante, tbl.Rows(0).Item("CLABEDepositante"))
                    .CorreoDepositante = If(IsDBNull(tbl.Rows(0).Item("CorreoDepositante")), .CorreoDepositante, tbl.Rows(0).Item("CorreoDepositante"))
                    .MontoDepositado = If(IsDBNull(tbl.Rows(0).Item("MontoDepositado")), .MontoDepositado, tbl.Rows(0).Item("MontoDepositado"))
                    .CLABEContrato = If(IsDBNull(tbl.Rows(0).Item("CLABEContrato")), .CLABEContrato, tbl.Rows(0).Item("CLABEContrato"))
                    .Empresa = If(IsDBNull(tbl.Rows(0).Item("Empresa")), .Empresa, tbl.Rows(0).Item("Empresa"))
                    .MontoRecibido = If(IsDBNull(tbl.Rows(0).Item("MontoRecibido")), .MontoRecibido, tbl.Rows(0).Item("MontoRecibido"))
                    .BancoReceptor = If(IsDBNull(tbl.Rows(0).Item("BancoReceptor")), .BancoReceptor, tbl.Rows(0).Item("BancoReceptor"))
                End With
            End If

            'Detail
            tbl = SqlHelper.ExecuteDatatable(String.Format("Select * From {0} Where Num_Doc={1} And Num_Doc>0", Me.DetailTableName, Id), Me.ConnectionString)
            ' Detail columns FolioSeries and FolioNumber go into the properties Serie and Folio.
            ' Because the names differ, the reflective mapper cannot be used for details.
            Dim oEntityDet As SinfCore.EntityObjects.CLS_PrivemexDepositosDETInfo = Nothing
            Dim lstDet As New List(Of SinfCore.EntityObjects.CLS_PrivemexDepositosDETInfo)
            If tbl IsNot Nothing AndAlso tbl.Rows.Count > 0 Then
                For Each rwDet As DataRow In tbl.Rows
                    oEntityDet = New SinfCore.EntityObjects.CLS_PrivemexDepositosDETInfo
                    With oEntityDet
                        .UUID = If(IsDBNull(rwDet.Item("UUID")), .UUID, rwDet.Item("UUID"))
                        .Serie = If(IsDBNull(rwDet.Item("FolioSeries")), .Serie, rwDet.Item("FolioSeries"))
                        .Folio = If(IsDBNull(rwDet.Item("FolioNumber")), .Folio, rwDet.Item("FolioNumber"))
                        .InvoiceDate = If(IsDBNull(rwDet.Item("InvoiceDate")), .InvoiceDate, rwDet.Item("InvoiceDate"))
                        .Moneda = If(IsDBNull(rwDet.Item("Moneda")), .Moneda, rwDet.Item("Moneda"))
                        .Paridad = If(IsDBNull(rwDet.Item("Paridad")), .Paridad, rwDet.Item("Paridad"))
                        .Subtotal = If(IsDBNull(rwDet.Item("Subtotal")), .Subtotal, rwDet.Item("Subtotal"))
                        .Total = If(IsDBNull(rwDet.Item("Total")), .Total, rwDet.Item("Total"))
                        .ImpSaldoAnt = If(IsDBNull(rwDet.Item("ImpSaldoAnt")), .ImpSaldoAnt, rwDet.Item("ImpSaldoAnt"))
                        .ImpPagado = If(IsDBNull(rwDet.Item("ImpPagado")), .ImpPagado, rwDet.Item("ImpPagado"))
                        .SaldoActual = If(IsDBNull(rwDet.Item("SaldoActual")), .SaldoActual, rwDet.Item("SaldoActual"))
                    End With
                    lstDet.Add(oEntityDet)
                Next
            End If
            ' Detalle is always assigned a list, possibly empty, so callers can iterate it without
            ' a null check.
            oEntity.Detalle = lstDet

            'Return
            Return oEntity
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_PrivemexDepositosDAL.GetEntityObjectWithDetails: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Saves a header with all its detail rows in one call to InsertinBook. Unlike Insert, every
    ''' listed field is sent, including Nothing values and default dates. The field names and types
    ''' here must stay the same as in UpdateWithDetails and as the columns read by
    ''' GetEntityObjectWithDetails. This method has no Try block, so a failure from InsertinBook
    ''' reaches the caller without a prefix.
    ''' </summary>
    Public Function InsertWithDetails(ByVal PrivemexDepositosInfo As SinfCore.EntityObjects.CLS_PrivemexDepositosInfo) As Integer
        If PrivemexDepositosInfo Is Nothing Then Throw New Exception("No recibí el parametro PrivemexDepositosInfo")
        'Obtengo los Encabezados
        Dim lstHdr As New List(Of CLS_FieldValues)
        With PrivemexDepositosInfo
            lstHdr.Add(New CLS_FieldValues("ClaveLiquidacion", .ClaveLiquidacion, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("ClaveMoneda", .ClaveMoneda, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("MonedaDescripcion", .MonedaDescripcion, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("NombreCliente", .NombreCliente, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("NumeroContrato", .NumeroContrato, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("SucursalContrato", .SucursalContrato, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("Fecha", .Fecha, FieldType.DateTime))
            lstHdr.Add(New CLS_FieldValues("Hora", .Hora, FieldType.DateTime))
            lstHdr.Add(New CLS_FieldValues("NombreDepositante", .NombreDepositante, FieldType.String))
            ' AliasDepositante is sent as Numeric. It is the key that the queries below join to
            ' ClientId in the depositantes table.
            lstHdr.Add(New CLS_FieldValues("AliasDepositante", .AliasDepositante, FieldType.Numeric))
            lstHdr.Add(New CLS_FieldValues("EmpleadoId", .EmpleadoId, FieldType.Numeric))
            lstHdr.Add(New CLS_FieldValues("CLABEDepositante", .CLABEDepositante, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("CorreoDepositante", .CorreoDepositante, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("MontoDepositado", .MontoDepositado, FieldType.Numeric))
            lstHdr.Add(New CLS_FieldValues("CLABEContrato", .CLABEContrato, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("Empresa", .Empresa, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("MontoRecibido", .MontoRecibido, FieldType.Numeric))
            lstHdr.Add(New CLS_FieldValues("BancoReceptor", .BancoReceptor, FieldType.String))

            ' Saldado is the settled flag. GetDepositosWithRFC and GetDepositosDetail treat a null
            ' or zero value here as unsettled.
            lstHdr.Add(New CLS_FieldValues("Saldado", .Saldado, FieldType.Bool))
        End With

        'Obtengo los Detalles
        Dim lstDet As New List(Of List(Of CLS_FieldValues))
        ' Detalle must not be Nothing; For Each over Nothing throws NullReferenceException. An
        ' empty list inserts the header alone.
        For Each Detalle In PrivemexDepositosInfo.Detalle
            Dim lstDetail As New List(Of CLS_FieldValues)
            With Detalle
                lstDetail.Add(New CLS_FieldValues("UUID", .UUID, FieldType.String))
                ' Serie and Folio are written to the FolioSeries and FolioNumber columns, which
                ' mirrors the read path.
                lstDetail.Add(New CLS_FieldValues("FolioSeries", .Serie, FieldType.String))
                lstDetail.Add(New CLS_FieldValues("FolioNumber", .Folio, FieldType.String))
                lstDetail.Add(New CLS_FieldValues("InvoiceDate", .InvoiceDate, FieldType.DateTime))
                lstDetail.Add(New CLS_FieldValues("Moneda", .Moneda, FieldType.String))
                lstDetail.Add(New CLS_FieldValues("Paridad", .Paridad, FieldType.Numeric))
                lstDetail.Add(New CLS_FieldValues("Subtotal", .Subtotal, FieldType.Numeric))
                lstDetail.Add(New CLS_FieldValues("Total", .Total, FieldType.Numeric))
                lstDetail.Add(New CLS_FieldValues("ImpSaldoAnt", .ImpSaldoAnt, FieldType.Numeric))
                lstDetail.Add(New CLS_FieldValues("ImpPagado", .ImpPagado, FieldType.Numeric))
                lstDetail.Add(New CLS_FieldValues("SaldoActual", .SaldoActual, FieldType.Numeric))
            End With
            lstDet.Add(lstDetail)
        Next
        Return InsertinBook(BookName, lstHdr, lstDet, Me.ConnectionString)
    End Function

    ''' <summary>
    ''' Same header and detail lists as InsertWithDetails, sent to UpdateinBook together with the
    ''' existing document number in PrivemexDepositosInfo.Id. Any change to the field list must be
    ''' made in both methods.
    ''' </summary>
    Public Function UpdateWithDetails(ByVal PrivemexDepositosInfo As SinfCore.EntityObjects.CLS_PrivemexDepositosInfo) As Integer
        If PrivemexDepositosInfo Is Nothing Then Throw New Exception("No recibí el parametro PrivemexDepositosInfo")
        'Obtengo los Encabezados
        Dim lstHdr As New List(Of CLS_FieldValues)
        With PrivemexDepositosInfo
            lstHdr.Add(New CLS_FieldValues("ClaveLiquidacion", .ClaveLiquidacion, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("ClaveMoneda", .ClaveMoneda, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("MonedaDescripcion", .MonedaDescripcion, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("NombreCliente", .NombreCliente, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("NumeroContrato", .NumeroContrato, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("SucursalContrato", .SucursalContrato, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("Fecha", .Fecha, FieldType.DateTime))
            lstHdr.Add(New CLS_FieldValues("Hora", .Hora, FieldType.DateTime))
            lstHdr.Add(New CLS_FieldValues("NombreDepositante", .NombreDepositante, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("AliasDepositante", .AliasDepositante, FieldType.Numeric))
            lstHdr.Add(New CLS_FieldValues("EmpleadoId", .EmpleadoId, FieldType.Numeric))
            lstHdr.Add(New CLS_FieldValues("CLABEDepositante", .CLABEDepositante, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("CorreoDepositante", .CorreoDepositante, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("MontoDepositado", .MontoDepositado, FieldType.Numeric))
            lstHdr.Add(New CLS_FieldValues("CLABEContrato", .CLABEContrato, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("Empresa", .Empresa, FieldType.String))
            lstHdr.Add(New CLS_FieldValues("MontoRecibido", .MontoRecibido, FieldType.Numeric))
            lstHdr.Add(New CLS_FieldValues("BancoReceptor", .BancoReceptor, FieldType.String))

            lstHdr.Add(New CLS_FieldValues("Saldado", .Saldado, FieldType.Bool))
        End With

        'Obtengo los Detalles
        Dim lstDet As New List(Of List(Of CLS_FieldValues))
        For Each Detalle In PrivemexDepositosInfo.Detalle
            Dim lstDetail As New List(Of CLS_FieldValues)
            With Detalle
                lstDetail.Add(New CLS_FieldValues("UUID", .UUID, FieldType.String))
                lstDetail.Add(New CLS_FieldValues("FolioSeries", .Serie, FieldType.String))
                lstDetail.Add(New CLS_FieldValues("FolioNumber", .Folio, FieldType.String))
                lstDetail.Add(New CLS_FieldValues("InvoiceDate", .InvoiceDate, FieldType.DateTime))
                lstDetail.Add(New CLS_FieldValues("Moneda", .Moneda, FieldType.String))
                lstDetail.Add(New CLS_FieldValues("Paridad", .Paridad, FieldType.Numeric))
                lstDetail.Add(New CLS_FieldValues("Subtotal", .Subtotal, FieldType.Numeric))
                lstDetail.Add(New CLS_FieldValues("Total", .Total, FieldType.Numeric))
                lstDetail.Add(New CLS_FieldValues("ImpSaldoAnt", .ImpSaldoAnt, FieldType.Numeric))
                lstDetail.Add(New CLS_FieldValues("ImpPagado", .ImpPagado, FieldType.Numeric))
                lstDetail.Add(New CLS_FieldValues("SaldoActual", .SaldoActual, FieldType.Numeric))
            End With
            lstDet.Add(lstDetail)
        Next
        Return UpdateinBook(BookName, lstHdr, lstDet, PrivemexDepositosInfo.Id, Me.ConnectionString)
    End Function

    ''' <summary>
    ''' Duplicate check: it returns True when a header already has the same date, time to the
    ''' second, both CLABEs, both amounts and receiving bank. The two CLABEs, the bank and Fecha
    ''' must be filled in. Hora is not validated, so an unset Hora is compared as midnight.
    ''' </summary>
    Public Function Exists(ByVal EntityObject As SinfCore.EntityObjects.CLS_PrivemexDepositosInfo) As Boolean
        Try
            If EntityObject IsNot Nothing Then
                With EntityObject
                    ' Blank or whitespace-only CLABEs or bank, or a Fecha still at Date.MinValue,
                    ' make the check meaningless, so it throws instead of querying. The outer
                    ' catch then prefixes the message with "Exists:".
                    If .CLABEDepositante Is Nothing OrElse String.IsNullOrEmpty(.CLABEDepositante.Trim) OrElse .CLABEContrato Is Nothing OrElse String.IsNullOrEmpty(.CLABEContrato.Trim) OrElse .BancoReceptor Is Nothing OrElse String.IsNullOrEmpty(.BancoReceptor.Trim) OrElse .Fecha = Date.MinValue Then
                        Throw New Exception("No se ha podido verificar si el depósito ya existe en la base de datos.")
                    End If
                End With
                Dim Strquery As String = String.Empty
                'Obtener la información
                Strquery &= String.Format("if exists( {0}", vbNewLine)
                Strquery &= String.Format("select NUM_DOC from {0} {1}", Me.HeaderTableName, vbNewLine)
                ' CONVERT style 111 gives yyyy/mm/dd and style 108 gives hh:mi:ss. These match the
                ' .NET formats on the right, so only the date part of Fecha and the time part of
                ' Hora are compared, whatever else the stored values hold.
                Strquery &= String.Format("where CONVERT(varchar,Fecha,111) = '{0}' and CONVERT(varchar,Hora,108)  = '{1}' and {2}", EntityObject.Fecha.ToString("yyyy/MM/dd"), EntityObject.Hora.ToString("HH:mm:ss"), vbNewLine)
                ' Each string value is trimmed and its single quotes are doubled before being
                ' embedded. For example, a bank value of "O'Reilly " becomes 'O''Reilly'.
                Strquery &= String.Format("CLABEDepositante = '{0}' and CLABEContrato = '{1}' and {2}", EntityObject.CLABEDepositante.Trim.Replace("'", "''"), EntityObject.CLABEContrato.Trim.Replace("'", "''"), vbNewLine)
                Strquery &= String.Format("MontoDepositado = {0} and MontoRecibido = {1} and BancoReceptor = '{2}') {3}", EntityObject.MontoDepositado, EntityObject.MontoRecibido, EntityObject.BancoReceptor.Trim.Replace("'", "''"), vbNewLine)
                ' The IF EXISTS ... ELSE batch always yields exactly one bit, so ExecuteScalar
                ' returns 1 or 0 for CBool.
                Strquery &= String.Format("select cast(1 as bit) as [Exists] else select cast(0 as bit) as [Exists]")

                Return CBool(SqlHelper.ExecuteScalar(Strquery, Me.ConnectionString))
            Else : Throw New Exception("No se recibieron los parámetros correctos.")
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("Exists: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Lists deposit headers with the columns renamed for display, such as NUM_DOC as Folio. A
    ''' non-empty CLABE filters by CLABEDepositante. GetEmptyTable returns the same columns with no
    ''' rows, for example to bind a grid before any data is loaded.
    ''' </summary>
    Public Function GetDepositos(Optional ByVal CLABE As String = Nothing, Optional ByVal GetEmptyTable As Boolean = False) As DataTable
        Try
            Dim whr As String = String.Empty
            ' whr starts with "and" because it is appended after the fixed NUM_DOC>0 condition.
            If CLABE IsNot Nothing AndAlso Not String.IsNullOrEmpty(CLABE) Then whr = String.Format("and CLABEDepositante = '{0}'", CLABE.Replace("'", "''"))
            Dim Top0 As String = String.Empty
            ' The leading space matters: with the flag set, "select{2}" becomes "select Top 0
            ' NUM_DOC ...".
            If GetEmptyTable Then Top0 = " Top 0"
            Dim tbl As DataTable = Nothing

            tbl = SqlHelper.ExecuteDatatable(String.Format("select{2} NUM_DOC as Folio, NombreDepositante, CLABEDepositante as CLABE, NumeroContrato, Fecha, Hora, ClaveMoneda, MontoDepositado, MontoRecibido from {0} where NUM_DOC>0 {1}", _
                Me.HeaderTableName, _
                whr, _
                Top0), Me.ConnectionString)
            tbl.TableName = BookName
            Return tbl
        Catch ex As Exception
            Throw New Exception(String.Format("GetDepositos: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Same listing as GetDepositos plus the depositor's RFC, limited to unsettled deposits
    ''' (Saldado null or 0). Each call looks up the ePrivemexDepositantes header table name again
    ''' through CLS_MAESTRA.
    ''' </summary>
    Public Function GetDepositosWithRFC(Optional ByVal CLABE As String = Nothing, Optional ByVal GetEmptyTable As Boolean = False) As DataTable
        Try
            ' Uses the instance's connection string, so the depositantes table is resolved on the
            ' same database as this book.
            Dim lookTableName As String = (New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}).GetHeaderTableName("ePrivemexDepositantes")
            Dim whr As String = String.Empty
            If CLABE IsNot Nothing AndAlso Not String.IsNullOrEmpty(CLABE) Then whr = String.Format("and CLABEDepositante = '{0}'", CLABE.Replace("'", "''"))
            Dim Top0 As String = String.Empty
            If GetEmptyTable Then Top0 = " Top 0"
            Dim tbl As DataTable = Nothing

            ' RFC comes from the depositantes row whose ClientId equals the deposit's
            ' AliasDepositante.
            tbl = SqlHelper.ExecuteDatatable(String.Format("select{2} DP.NUM_DOC as Folio, DP.NombreDepositante, DT.RFC,DP.CLABEDepositante as CLABE, DP.NumeroContrato, DP.Fecha, DP.Hora, DP.ClaveMoneda, DP.MontoDepositado, DP.MontoRecibido " & vbCrLf & _
                "                from {0} DP LEFT OUTER JOIN {3} DT ON DP.AliasDepositante = DT.ClientId                " & vbCrLf & _
                "                where DT.NUM_DOC > 0 AND DP.NUM_DOC > 0 AND isNull(DP.Saldado, 0) = 0 {1}", _
                Me.HeaderTableName, _
                whr, _
                Top0, _
                lookTableName), Me.ConnectionString)
            tbl.TableName = BookName
            Return tbl
        Catch ex As Exception
            Throw New Exception(String.Format("GetDepositos: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Returns the related invoice rows of unsettled deposits. IdDeposito carries the same NUM_DOC
    ''' that the GetDepositos tables show as Folio, so the two tables can be linked by those
    ''' columns.
    ''' </summary>
    Public Function GetDepositosDetail() As DataTable
        Try
            Dim lookTableName As String = (New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}).GetHeaderTableName("ePrivemexDepositantes")
            Dim tbl As DataTable = Nothing
            ' The depositantes join adds no selected column. Distinct collapses the identical rows
            ' it produces when several depositantes share one ClientId.
            tbl = SqlHelper.ExecuteDatatable(String.Format("select Distinct DPDET.NUM_DOC As [IdDeposito], DPDET.UUID, DPDET.FolioSeries as [Serie], DPDET.FolioNumber as [Folio], DPDET.InvoiceDate As [FechaFactura], DPDET.Moneda, DPDET.Paridad, DPDET.Subtotal, DPDET.Total ,DPDET.ImpSaldoAnt, DPDET.ImpPagado, DPDET.SaldoActual " & vbCrLf & _
                "                from {1} DPDET LEFT OUTER JOIN  {0} DP On DPDET.NUM_DOC = DP.NUM_DOC" & vbCrLf & _
                vbTab & vbTab & vbTab & vbTab & "   LEFT OUTER JOIN {2} DT ON DP.AliasDepositante = DT.ClientId" & vbCrLf & _
                "                Where IsNull(DP.Saldado, 0) = 0", _
                Me.HeaderTableName, _
                Me.DetailTableName, _
                lookTableName), Me.ConnectionString)
            ' Fixed table name that lets this result be told apart from the deposit headers, whose
            ' table is named after the book.
            tbl.TableName = "DocRelacionados"
            Return tbl
        Catch ex As Exception
            Throw New Exception(String.Format("GetDepositosDetail: {0}", ex.Message))
        End Try
    End Function
End Class
End Namespace
