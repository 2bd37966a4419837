' Reads and writes cancellation records of the eFactCancelacion book: a header table keyed by
' NUM_DOC, and a detail table linked to it through the same NUM_DOC. The constructor resolves both
' table names once from the configured connection. Read methods build SQL text and turn each
' header row into a CLS_FacturasCancelacion_Info by matching column names to property names
' through reflection. They then run one detail query per header to fill Details. Writes go the
' other way: GetFieldValues flattens an object into CLS_FieldValues entries, and the shared book
' functions insert or update them, while some reports return raw DataTables and choose between an
' inline query and a stored procedure based on the configured license serial.
Imports System.Collections.Generic
Imports System.Reflection
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess

Namespace DataLayer
''' <summary>
''' Holds the connection string and the resolved table names as instance state. An instance built
''' where no system connection string exists has empty names, and its guarded readers throw.
''' </summary>
Public Class CLS_FacturasCancelacion_DAL
    ''' <summary>
    ''' Book key used to look up the header and detail table names, and passed as the book
    ''' identifier to InsertinBook and UpdateinBook. Changing it points every query and write at
    ''' another book.
    ''' </summary>
    Public Const BookName As String = "eFactCancelacion"
    Public Property ConnectionString As String

    ''' <summary>
    ''' Filled by the constructor and formatted directly into every header query. The guarded
    ''' readers throw when it is Nothing or empty. As a public field, callers may also set it
    ''' themselves.
    ''' </summary>
    Public HeaderTableName As String
    ''' <summary>
    ''' Detail table formatted into every detail query. It is never checked for emptiness before
    ''' use, unlike the header name.
    ''' </summary>
    Public DetailTableName As String
    ''' <summary>
    ''' Created only when a system connection string exists, with that same connection string. In
    ''' the constructor it resolves the two table names.
    ''' </summary>
    Public MaestraDAL As CLS_MAESTRA

    Private path As String = String.Empty

    ''' <summary>
    ''' Takes the connection string and both table names from global configuration at construction.
    ''' They stay fixed for the instance's lifetime unless callers overwrite the public members.
    ''' </summary>
    Public Sub New()
        ' Si el proyecto está asociado a la empresa la carga los datos necesarios para la conexión a la Base de Datos 
        If Not String.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
            Me.ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString

            ' MaestraDAL shares this instance's connection string, so the table-name lookups hit
            ' the same database as the later queries.
            Me.MaestraDAL = New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            ' Consulto los nombres de las tablas del Book
            Me.HeaderTableName = Me.MaestraDAL.GetHeaderTableName(BookName)
            Me.DetailTableName = Me.MaestraDAL.GetDetailTableName(BookName)
        End If
    End Sub

#Region "DataEntity from/to DataRow"

    ''' <summary>
    ''' Loads one cancellation by NUM_DOC: first the header row, then every detail row with the same
    ''' NUM_DOC. Returns Nothing when no header matches, which includes any Id of zero or below
    ''' because of the NUM_DOC &gt; 0 condition.
    ''' </summary>
    Public Function GetEntityObject(ByVal Id As Integer) As CLS_FacturasCancelacion_Info
        Try
            'Si hay tabla cabezera
            If Not String.IsNullOrEmpty(Me.HeaderTableName) Then

                ' Id is an Integer, so formatting it into the text yields only digits. top 1 keeps
                ' a single row even if NUM_DOC were repeated.
                Dim cmdText As String = String.Format("Select top 1 * from {0} where NUM_DOC > 0 and NUM_DOC = {1}", Me.HeaderTableName, Id)
                Dim dtMaster As DataTable = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)
                If dtMaster IsNot Nothing AndAlso dtMaster.Rows.Count > 0 Then
                    Dim entityObj As CLS_FacturasCancelacion_Info = GetEntityObject(dtMaster.Rows(0))
                    ' Details is assigned only when at least one detail row exists. Otherwise it
                    ' keeps whatever value the entity's own construction gives it, so callers
                    ' should not assume an empty list.
                    If entityObj IsNot Nothing Then 'Trae el detalle
                        cmdText = String.Format("select * from {0} where NUM_DOC = {1}", Me.DetailTableName, Id)
                        Dim drDetails As DataTable = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)
                        If drDetails IsNot Nothing AndAlso drDetails.Rows.Count > 0 Then
                            entityObj.Details = New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)
                            For Each dr As DataRow In drDetails.Rows
                                entityObj.Details.Add(GetEntityObjectDetails(dr))
                            Next
                        End If
                    End If
                    Return entityObj
                End If
            Else
                ' Caught by the handler below and rethrown with a 'GetEntityObject: ' prefix, so
                ' callers see the method name before this text.
                Throw New Exception(String.Format("No se ha cargado el nombre de la tabla encabezado del book <{0}>", BookName))
            End If
            ' Reached when the header query returns Nothing or no rows.
            Return Nothing
        Catch ex As Exception
            ' Every failure, including the missing-table message above, is replaced by a new
            ' Exception carrying only the prefixed message. The original exception is not attached
            ' as inner exception.
            Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Loads every header row with NUM_DOC above zero, each with its details. Returns Nothing
    ''' rather than an empty list when no such rows exist, so callers must test for Nothing before
    ''' iterating.
    ''' </summary>
    Public Function GetEntityObjects() As List(Of CLS_FacturasCancelacion_Info)
        Try
            'Si hay tabla cabezera
            If Not String.IsNullOrEmpty(Me.HeaderTableName) Then

                Dim cmdText As String = String.Format("Select * from {0} where NUM_DOC >0", Me.HeaderTableName)
                Dim dtMaster As DataTable = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)
                If dtMaster IsNot Nothing AndAlso dtMaster.Rows.Count > 0 Then
                    Dim entityList As List(Of CLS_FacturasCancelacion_Info) = New List(Of CLS_FacturasCancelacion_Info)

                    For Each dr As DataRow In dtMaster.Rows
                        'Carga la entidad maestra
                        Dim entityObj As CLS_FacturasCancelacion_Info = GetEntityObject(dr)

                        If entityObj IsNot Nothing Then 'Trae el detalle
                            ' The detail lookup uses entityObj.Id, which GetEntityObject(DataRow)
                            ' took from NUM_DOC. With three headers, this method issues four
                            ' queries in total: one for the headers and three for details.
                            cmdText = String.Format("select * from {0} where NUM_DOC = {1}", Me.DetailTableName, entityObj.Id)
                            Dim dtDetails As DataTable = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)
                            If dtDetails IsNot Nothing AndAlso dtDetails.Rows.Count > 0 Then
                                entityObj.Details = New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)
                                For Each dtr As DataRow In dtDetails.Rows
                                    entityObj.Details.Add(GetEntityObjectDetails(dtr))
                                Next
                            End If
                        End If

                        ' GetEntityObject(DataRow) returns Nothing only for a Nothing row, and
                        ' rows from a DataTable are never Nothing. Each header row therefore
                        ' contributes exactly one list entry.
                        entityList.Add(entityObj)
                    Next

                    Return entityList
                End If
            Else
                Throw New Exception(String.Format("No se ha cargado el nombre de la tabla encabezado del book <{0}>", BookName))
            End If
            Return Nothing
        Catch ex As Exception
            Throw New Exception(String.Format("GetEntityObjects: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Same as the parameterless overload but restricted to one Tipo. The list is created before
    ''' the query, yet Nothing is still returned when no row matches.
    ''' </summary>
    Public Function GetEntityObjects(ByVal Tipo As CLS_FacturasCancelacion_Info.eTipoCancelacion) As List(Of CLS_FacturasCancelacion_Info)
        Try
            'Si hay tabla cabezera
            If Not String.IsNullOrEmpty(Me.HeaderTableName) Then
                Dim EntityList As List(Of CLS_FacturasCancelacion_Info) = New List(Of CLS_FacturasCancelacion_Info)
                ' CInt turns the enum into its underlying number, so the SQL compares the stored
                ' integer column against that number.
                Dim cmdText As String = String.Format("Select * from {0} where NUM_DOC>0 and Tipo = {1}", Me.HeaderTableName, CInt(Tipo))
                Dim dtMaster As DataTable = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)
                If dtMaster IsNot Nothing AndAlso dtMaster.Rows.Count > 0 Then


                    For Each dr As DataRow In dtMaster.Rows
                        Dim entityObj As CLS_FacturasCancelacion_Info = GetEntityObject(dr)
                        If entityObj IsNot Nothing Then 'Trae el detalle
                            cmdText = String.Format("select * from {0} where NUM_DOC = {1}", Me.DetailTableName, entityObj.Id)
                            Dim drDetails As DataTable = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)
                            If drDetails IsNot Nothing AndAlso drDetails.Rows.Count > 0 Then
                                entityObj.Details = New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)
                                For Each drr As DataRow In drDetails.Rows
                                    entityObj.Details.Add(GetEntityObjectDetails(drr))
                                Next
                            End If
                        End If
                        EntityList.Add(entityObj)
                    Next
                    Return EntityList
                End If
            Else
                Throw New Exception(String.Format("No se ha cargado el nombre de la tabla encabezado del book <{0}>", BookName))
            End If
            ' Reached when no row matches. The empty list created above is discarded and Nothing
            ' is returned.
            Return Nothing
        Catch ex As Exception
            Throw New Exception(String.Format("GetEntityObjects: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Filters headers by Tipo and EstatusCancelacion, both compared by integer value, and
    ''' optionally by the age of the request. Each header is returned with its details, or Nothing
    ''' when none match.
    ''' </summary>
    Public Function GetEntityObjects(ByVal Tipo As CLS_FacturasCancelacion_Info.eTipoCancelacion, ByVal EstatusCancelacion As CLS_ComprobanteInfo.eEstatusCancelacion, Optional Horas As Integer = 0) As List(Of CLS_FacturasCancelacion_Info)
        Try
            'Si hay tabla cabezera
            If Not String.IsNullOrEmpty(Me.HeaderTableName) Then
                Dim EntityList As List(Of CLS_FacturasCancelacion_Info) = New List(Of CLS_FacturasCancelacion_Info)
                Dim where As String = String.Empty
                ' Horas of zero or below adds no time condition. With Horas = 24, only requests
                ' whose FechaSolicitud is at least 24 hours before the database server's current
                ' time are kept; getdate uses the server clock, not this machine's.
                If Horas > 0 Then
                    where = String.Format("and FechaSolicitud <= DATEADD(hh,-{0},getdate())", Horas)
                End If
                ' Placeholder {3} is either empty or the fragment above, which starts with 'and'.
                ' The text is valid SQL in both cases.
                Dim cmdText As String = String.Format("Select * from {0} where NUM_DOC>0 and Tipo = {1} and EstatusCancelacion = {2} {3}", Me.HeaderTableName, CInt(Tipo), CInt(EstatusCancelacion), where)
                Dim dtMaster As DataTable = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)
                If dtMaster IsNot Nothing AndAlso dtMaster.Rows.Count > 0 Then
                    For Each dr As DataRow In dtMaster.Rows
                        Dim entityObj As CLS_FacturasCancelacion_Info = GetEntityObject(dr)
                        If entityObj IsNot Nothing Then 'Trae el detalle
                            cmdText = String.Format("select * from {0} where NUM_DOC = {1}", Me.DetailTableName, entityObj.Id)
                            Dim drDetails As DataTable = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)
                            If drDetails IsNot Nothing AndAlso drDetails.Rows.Count > 0 Then
                                entityObj.Details = New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)
                                For Each drr As DataRow In drDetails.Rows
                                    entityObj.Details.Add(GetEntityObjectDetails(drr))
                                Next
                            End If
                        End If
                        EntityList.Add(entityObj)
                    Next
                    Return EntityList
                End If
            Else
                Throw New Exception(String.Format("No se ha cargado el nombre de la tabla encabezado del book <{0}>", BookName))
            End If
            Return Nothing
        Catch ex As Exception
            Throw New Exception(String.Format("GetEntityObjects: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Maps a header row onto a new CLS_FacturasCancelacion_Info by reflection. NUM_DOC goes to Id,
    ''' then each public property whose name matches a column receives that column's value.
    ''' Properties without a matching column, and columns holding DBNull, keep their default value.
    ''' </summary>
    Public Function GetEntityObject(ByVal EntityRow As DataRow) As CLS_FacturasCancelacion_Info
        Try
            If EntityRow Is Nothing Then Return Nothing

            Dim EntityObject As New CLS_FacturasCancelacion_Info
            Dim objType As Type = EntityObject.GetType

            ' GetProperties with no flags returns only public properties, so only those can be
            ' filled from columns.
            Dim props As System.Reflection.PropertyInfo() = objType.GetProperties
            'LLave primaria 
            If EntityRow.Table.Columns.Contains("NUM_DOC") AndAlso Not IsDBNull(EntityRow("NUM_DOC")) Then
                EntityObject.Id = EntityRow("NUM_DOC")
            End If

            For Each prop As System.Reflection.PropertyInfo In props
                ' DataColumnCollection.Contains matches names case-insensitively, so a column
                ' spelled in different casing still fills the property.
                If EntityRow.Table.Columns.Contains(prop.Name) AndAlso Not IsDBNull(EntityRow(prop.Name)) Then
                    ' CTypeDynamic applies Visual Basic conversion rules at run time, so a column
                    ' whose type differs from the property's is converted rather than rejected. A
                    ' value that cannot be converted raises an exception, which is rethrown with
                    ' the method prefix.
                    Dim value = CTypeDynamic(EntityRow(prop.Name), prop.PropertyType)
                    prop.SetValue(EntityObject, value, Nothing)
                End If
            Next

            Return EntityObject
        Catch ex As Exception
            Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Detail-row counterpart of the header mapper, with the key taken from idDet instead of
    ''' NUM_DOC. Its error text reuses the 'GetEntityObject:' prefix, so a message alone does not
    ''' tell header mapping from detail mapping.
    ''' </summary>
    Public Function GetEntityObjectDetails(ByVal EntityRow As DataRow) As CLS_FacturasCancelacion_Info.DetailsInfo
        Try
            If EntityRow Is Nothing Then Return Nothing

            Dim EntityObject As New CLS_FacturasCancelacion_Info.DetailsInfo
            Dim objType As Type = EntityObject.GetType

            Dim props As System.Reflection.PropertyInfo() = objType.GetProperties

            'LLave primaria 
            If EntityRow.Table.Columns.Contains("idDet") AndAlso Not IsDBNull(EntityRow("idDet")) Then
                EntityObject.Id = EntityRow("idDet")
            End If

            For Each prop As System.Reflection.PropertyInfo In props
                If EntityRow.Table.Columns.Contains(prop.Name) AndAlso Not IsDBNull(EntityRow(prop.Name)) Then
                    Dim value = CTypeDynamic(EntityRow(prop.Name), prop.PropertyType)
                    prop.SetValue(EntityObject, value, Nothing)
                End If
            Next

            Return EntityObject
        Catch ex As Exception
            Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
        End Try
    End Function

#End Region


#Region "DataEntity from/to DB"

    ''' <summary>
    ''' Writes a new cancellation: the header values and, when present, one value list per detail go
    ''' to InsertinBook with the book name. Details that are Nothing or empty pass Nothing, not an
    ''' empty list. The Integer returned is whatever InsertinBook returns, and a Nothing argument
    ''' throws.
    ''' </summary>
    Public Function Insert(EntityObject As CLS_FacturasCancelacion_Info) As Integer
        Try
            If EntityObject IsNot Nothing Then
                'Detalle
                Dim detailsList As List(Of List(Of CLS_FieldValues)) = Nothing
                If EntityObject.Details IsNot Nothing AndAlso EntityObject.Details.Count > 0 Then
                    detailsList = New List(Of List(Of CLS_FieldValues))
                    For Each item As CLS_FacturasCancelacion_Info.DetailsInfo In EntityObject.Details
                        ' Each detail goes through the same GetFieldValues as the header, so its
                        ' Id and any Details property are left out too.
                        detailsList.Add(GetFieldValues(item))
                    Next
                End If
                'insert a base de datos
                Return Functions.InsertinBook(Me.BookName, GetFieldValues(EntityObject), detailsList, Me.ConnectionString)
            Else
                Throw New Exception("No se recibió el parámetro correcto")
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("Insert: {0}", ex.Message)
            ' The message is printed to the console before being rethrown. Update and
            ' UpdateEstatusCancelacion do the same.
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Same flattening as Insert, but UpdateinBook also receives EntityObject.Id to identify the
    ''' record. GetFieldValues leaves Id out of the value list, so the key travels only through this
    ''' argument. Properties holding Nothing, and dates before 1753, are not in the list handed on.
    ''' </summary>
    Public Function Update(EntityObject As CLS_FacturasCancelacion_Info) As Integer
        Try
            If EntityObject IsNot Nothing Then
                'Detalle
                Dim detailsList As List(Of List(Of CLS_FieldValues)) = Nothing
                If EntityObject.Details IsNot Nothing AndAlso EntityObject.Details.Count > 0 Then
                    detailsList = New List(Of List(Of CLS_FieldValues))
                    For Each item As CLS_FacturasCancelacion_Info.DetailsInfo In EntityObject.Details
                        detailsList.Add(GetFieldValues(item))
                    Next
                End If

                Return Functions.UpdateinBook(Me.BookName, GetFieldValues(EntityObject), detailsList, EntityObject.Id, Me.ConnectionString)
            Else
                Throw New Exception("No se recibió el parámetro correcto")
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("Update: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Turns any object's public properties into name/value/type entries for the book writers. The
    ''' parameter has no declared type, so members such as Length and Substring on propValue are
    ''' bound late at run time. Properties whose value is Nothing are skipped entirely.
    ''' </summary>
    Public Function GetFieldValues(ByVal EntityObject) As List(Of CLS_FieldValues)
        Try
            Dim lst As New List(Of CLS_FieldValues)
            ' 1753-01-01 is the lowest value the SQL Server datetime type accepts. An unset Date,
            ' which defaults to DateTime.MinValue, falls below it.
            Dim minDate As DateTime = New DateTime(1753, 1, 1)
            Dim objType As Type = EntityObject.GetType()

            Dim props = objType.GetProperties

            ' The name checks below are exact and case-sensitive, so only properties spelled
            ' exactly Id and Details are excluded.
            For Each prop As PropertyInfo In props
                If prop.Name = "Id" Then Continue For ' No insertamos la primary key

                If prop.Name = "Details" Then Continue For ' Los detalles se manejan por separado

                ' Obtenemos el valor de la propiedad
                Dim propValue = prop.GetValue(EntityObject)
                ' The field type comes from the runtime value, not the declared property type. A
                ' Nothing value, including an empty Nullable, is skipped before its type is
                ' needed.
                If propValue IsNot Nothing Then
                    ' Obtenemos el tipo de la propiedad
                    Dim oType As Type = propValue.GetType

                    ' Texto is the starting value, so any type not listed below, such as Guid or
                    ' Byte, is sent tagged as text.
                    Dim pType As FieldType = FieldType.Texto
                    If oType Is GetType(String) Then
                        pType = FieldType.Texto
                    ElseIf oType Is GetType(Integer) OrElse oType Is GetType(Short) OrElse oType Is GetType(Long) OrElse oType Is GetType(Single) OrElse oType Is GetType(Double) OrElse oType Is GetType(Decimal) Then
                        pType = FieldType.Numero
                    ElseIf oType.IsEnum Then
                        pType = FieldType.Numero
                        ' Enums are stored as their Int32 value. GetEntityObject converts the
                        ' number back through CTypeDynamic when the row is read.
                        propValue = Convert.ToInt32(propValue)
                    ElseIf oType Is GetType(Boolean) Then
                        pType = FieldType.SINO
                    ElseIf oType Is GetType(DateTime) Then
                        pType = FieldType.Fecha
                    End If

                    Select Case pType
                        Case FieldType.Texto
                            ' Strings longer than 1000 characters are cut to their first 998. A
                            ' 1500-character value is stored as 998 characters, while one of
                            ' exactly 1000 is kept whole.
                            If Not String.IsNullOrEmpty(propValue) AndAlso propValue.Length > 1000 Then
                                propValue = propValue.Substring(0, 998)
                            End If
                        Case FieldType.Fecha
                            ' Dates before 1753-01-01, such as an unset Date, are left out of the
                            ' list instead of being sent.
                            If propValue < minDate Then
                                Continue For
                            End If
                    End Select

                    ' Lo agregamos a la lista
                    lst.Add(New CLS_FieldValues(prop.Name, propValue, pType))
                End If
            Next

            Return lst
        Catch ex As Exception
            Throw New Exception(String.Format("GetFieldValues: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Updates only the status fields of a cancellation header, found by Id or, when Id is not
    ''' positive, by UUID. Returns the UpdateinBook result, or 0 when no record could be identified.
    ''' </summary>
    Public Function UpdateEstatusCancelacion(CancelacionInfo As CLS_FacturasCancelacion_Info) As Integer
        Dim r As Integer

        Try
            If CancelacionInfo IsNot Nothing Then
                ' At least one identifier is required. With Id 0 and a blank UUID the method
                ' throws, and the handler wraps that with an 'Update:' prefix.
                If CancelacionInfo.Id <= 0 AndAlso String.IsNullOrWhiteSpace(CancelacionInfo.UUID) Then
                    Throw New Exception("No se recibieron los parámetros correctos. Se requiere el Id o el UUID")
                End If

                If CancelacionInfo.Id <= 0 AndAlso Not String.IsNullOrWhiteSpace(CancelacionInfo.UUID) Then
                    ' SqlText doubles any single quotes so the UUID stays inside its literal. top
                    ' 1 keeps one key even if the UUID appears more than once.
                    Dim cmdText As String = String.Format("select top 1 NUM_DOC from {0} where NUM_DOC>0 and {1} = '{2}'", Me.HeaderTableName, "UUID", SqlText(CancelacionInfo.UUID))
                    ' The NUM_DOC found is written back into the caller's object, so after this
                    ' call CancelacionInfo.Id holds the key that was found.
                    CancelacionInfo.Id = SqlHelper.ExecuteScalar(cmdText, Me.ConnectionString)
                End If

                ' If the UUID lookup yields no positive key, nothing is written and r stays 0.
                If CancelacionInfo.Id > 0 Then
                    'llena colección de valores
                    Dim lst As New List(Of CLS_FieldValues)
                    Dim minDate As DateTime = New DateTime(1753, 1, 1)

                    With CancelacionInfo
                        ' EstatusCancelacion is stored as its integer value. MotivoCancelacion and
                        ' Estatus are added every time, even when Nothing, whereas GetFieldValues
                        ' skips Nothing values.
                        lst.Add(New CLS_FieldValues("EstatusCancelacion", CType(.EstatusCancelacion, Integer), FieldType.Numero))
                        ' FechaCancelacion is sent only from 1753-01-01 onward, so an unset date
                        ' leaves that field out of the update.
                        If Not (.FechaCancelacion < minDate) Then
                            lst.Add(New CLS_FieldValues("FechaCancelacion", .FechaCancelacion, FieldType.Fecha))
                        End If
                        lst.Add(New CLS_FieldValues("MotivoCancelacion", .MotivoCancelacion, FieldType.Texto))
                        lst.Add(New CLS_FieldValues("Estatus", .Estatus, FieldType.Texto))
                    End With

                    'Actualiza
                    r = Functions.UpdateinBook(Me.BookName, lst, Nothing, CancelacionInfo.Id, Me.ConnectionString)
                End If
            Else
                Throw New Exception("No se recibió el parámetro correcto")
            End If

        Catch ex As Exception
            ' Failures here carry the 'Update:' prefix, the same as Update, so the message alone
            ' does not show which of the two failed.
            Dim msg As String = String.Format("Update: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try

        Return r
    End Function

    ''' <summary>
    ''' Returns pending cancellations of one Tipo as a raw DataTable, optionally only those with the
    ''' EnProceso status. Both data paths end with the same column-name normalization, so callers
    ''' see the same keys.
    ''' </summary>
    Public Function GetCancelacionesPendientes(Tipo As CLS_FacturasCancelacion_Info.eTipoCancelacion, Optional LoadOnlyInProcess As Boolean = False) As DataTable
        Try
            Dim dt As DataTable

            ' This is an exact string match on the configured serial. Any other serial, including
            ' an empty one, takes the stored-procedure path.
            If (LORVAVEX.PROCNASA.GLOBAL.CONFIG.LicenseSerial = "TIM9-1120-96J4-0000") Then
                Dim where As String = String.Empty

                ' With LoadOnlyInProcess, the filter compares against the integer value of
                ' EnProceso. Without it, every status is returned.
                If LoadOnlyInProcess Then where = String.Format(" and EstatusCancelacion = {0}", CInt(CLS_ComprobanteInfo.eEstatusCancelacion.EnProceso))

                ' The explicit column list with isnull makes Total, EstatusCancelacion and the
                ' four id columns come back as 0 instead of DBNull.
                Dim cmdText As String =
                    "select " +
                    "NUM_DOC,Tipo,EmailEmisor,EmailReceptor,FechaEmision,FolioSerie,FolioNumber,TipoComprobante,RFCEmisor,RFCReceptor," +
                    "UUID,isnull(Total,0) as Total,FechaSolicitud,FechaCancelacion,isnull(EstatusCancelacion,0) as EstatusCancelacion," +
                    "isnull(OperacionId,0) as OperacionId,isnull(OperacionBookId,0) as OperacionBookId,isnull(ComprobanteId,0) as ComprobanteId,isnull(ComprobanteBookId,0) as ComprobanteBookId, " +
                    "EmisorRazonSocial, ReceptorRazonSocial, Estatus, UsuarioEstatus "

                ' Tipo is formatted as its integer. The optional filter starts with a space so it
                ' can follow directly.
                cmdText &= String.Format("from {0} where NUM_DOC>0 and Tipo = {1}{2}", Me.HeaderTableName, CInt(Tipo), where)
                dt = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)
            Else
                Dim ht As New Hashtable
                ' The parameter names must match the procedure's. @UUIDS is sent empty here,
                ' whereas GetCancelaciones fills it and zeroes the other two.
                ht.Add("@TIPO", CInt(Tipo))
                ht.Add("@ONLYINPROCESS", If(LoadOnlyInProcess, 1, 0))
                ht.Add("@UUIDS", "")

                dt = SqlHelper.GetTableFromStoredProcedure("usp_RPT_CANCELANET_CANCELACIONESPENDIENTES", ht, Me.ConnectionString)
            End If

            If dt IsNot Nothing AndAlso dt.Columns.Count > 0 Then
                For Each col As DataColumn In dt.Columns
                    ' Uppercasing and trimming trailing spaces give both branches the same column
                    ' keys. For example, 'EmailEmisor ' becomes 'EMAILEMISOR', so callers can
                    ' index columns one way whichever branch ran.
                    col.ColumnName = col.ColumnName.ToUpper.TrimEnd
                Next
            End If

            Return dt

        Catch ex As Exception
            Throw New Exception(String.Format("GetCancelacionesPendientes: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Obtiene las Cancelaciones cuya fecha de solicitud esté entre las fechas recibidas, de acuerdo al RFC de la compañia
    ''' </summary>
    ''' <param name="dInicio"></param>
    ''' <param name="dFinal"></param>
    ''' <returns></returns>
    ''' <remarks>ES EJECUTADO DESDE CancelaFÁCIL</remarks>
    Public Function GetComprobantesByRangeDate(ByVal dInicio As Date, ByVal dFinal As Date, ByVal tipoComprobante As Integer) As List(Of CLS_FacturasCancelacion_Info)
        ' Reads the company RFC, then returns headers, with details, whose FechaSolicitud falls in
        ' the day range and whose status is not EnProceso. Returns Nothing when nothing matches.
        Try
            'Si hay tabla cabezera
            If Not String.IsNullOrEmpty(Me.HeaderTableName) Then
                ' A new company business object is created on each call. Its GetCompaniaInfo
                ' result supplies the RFC that scopes the query.
                Dim companiaDal As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL
                Dim compania As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CompaniaInfo = companiaDal.GetCompaniaInfo()

                ' tipoComprobante 0 filters on RFCEmisor, and any other value filters on
                ' RFCReceptor. The RFC is escaped before being quoted.
                Dim strPropertyRFC As String = String.Format("{0}='{1}'", IIf(tipoComprobante = 0, "RFCEmisor", "RFCReceptor"), SqlText(compania.Rfc))

                ' Holds the integer value of EnProceso, which fills placeholder {5} in the <>
                ' condition.
                Dim strStatusNOTEqualTo As Integer = CType(CLS_ComprobanteInfo.eEstatusCancelacion.EnProceso, Integer)
                ' Both bounds pass through dateadd/datediff, which cuts them to midnight (the
                ' upper one to the midnight after dFinal), so the 00:00:01 and 23:59:59 time parts
                ' have no effect. With dInicio on day 1 and dFinal on day 5, FechaSolicitud is
                ' matched from day 1 00:00:00 up to, but not including, day 6 00:00:00. Rows whose
                ' status equals the EnProceso value are left out.
                Dim cmdText As String = String.Format("Select * from {0} where NUM_DOC>0 AND EstatusCancelacion <> {5} AND {1} AND {2} >= dateadd(dd, datediff(dd, 0, '{3}'), 0) and {2} < dateadd(dd, datediff(dd, 0, '{4}') + 1, 0)", Me.HeaderTableName, strPropertyRFC, "FechaSolicitud", dInicio.ToString("yyyy-MM-dd 00:00:01"), dFinal.ToString("yyyy-MM-dd 23:59:59"), strStatusNOTEqualTo)
                ' The final SQL text is written to FacturasCancelacionRangoFecha.txt in the
                ' process's current directory before it runs, so the text is on disk even if
                ' execution fails.
                LORVAVEX.PROCNASA.BusinessLayer.CLS_FileAccess.WriteTextFile(IO.Path.Combine(Environment.CurrentDirectory, "FacturasCancelacionRangoFecha.txt"), cmdText.ToString())
                Dim dt As DataTable = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)
                ' No matching rows returns Nothing, as with the other list readers.
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    Dim EntityList As List(Of CLS_FacturasCancelacion_Info) = New List(Of CLS_FacturasCancelacion_Info)
                    For Each dr As DataRow In dt.Rows
                        Dim entityObj As CLS_FacturasCancelacion_Info = GetEntityObject(dr)
                        If entityObj IsNot Nothing Then 'Trae el detalle
                            cmdText = String.Format("select * from {0} where NUM_DOC = {1}", Me.DetailTableName, entityObj.Id)
                            ' Each detail query is written to a second file in the same directory,
                            ' once per header row.
                            LORVAVEX.PROCNASA.BusinessLayer.CLS_FileAccess.WriteTextFile(IO.Path.Combine(Environment.CurrentDirectory, "FacturasCancelacionRangoFechaDetalle.txt"), cmdText.ToString())
                            Dim drDetails As DataTable = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)
                            If drDetails IsNot Nothing AndAlso drDetails.Rows.Count > 0 Then
                                entityObj.Details = New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)
                                For Each drr As DataRow In drDetails.Rows
                                    entityObj.Details.Add(GetEntityObjectDetails(drr))
                                Next
                            End If
                        End If
                        EntityList.Add(entityObj)
                    Next
                    Return EntityList
                End If
            Else
                Throw New Exception(String.Format("No se ha cargado el nombre de la tabla encabezado del book <{0}>", BookName))
            End If
            Return Nothing
        Catch ex As Exception
            Throw New Exception(String.Format("GetComprobantesByRangeDate: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Uses the same RFC choice and whole-day bounds as GetComprobantesByRangeDate, but on
    ''' FechaEmision, with no status filter and no details. The DataTable from SqlHelper is returned
    ''' as is, and its error prefix reads 'GetComprobantesByRangeDate'.
    ''' </summary>
    Public Function GetComprobantesByDate(ByVal dInicio As Date, ByVal dFinal As Date, ByVal tipoComprobante As Integer) As DataTable
        Try
            'Si hay tabla cabezera
            If Not String.IsNullOrEmpty(Me.HeaderTableName) Then
                Dim companiaDal As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL
                Dim compania As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CompaniaInfo = companiaDal.GetCompaniaInfo()

                Dim strPropertyRFC As String = String.Format("{0}='{1}'", IIf(tipoComprobante = 0, "RFCEmisor", "RFCReceptor"), SqlText(compania.Rfc))

                ' As in the range method, dateadd/datediff discard the time parts. dInicio on day
                ' 1 and dFinal on day 5 match FechaEmision from day 1 00:00 up to, but not
                ' including, day 6 00:00.
                Dim cmdText As String = String.Format("Select * from {0} where NUM_DOC>0 AND {1} AND {2} >= dateadd(dd, datediff(dd, 0, '{3}'), 0) and {2} < dateadd(dd, datediff(dd, 0, '{4}') + 1, 0)", Me.HeaderTableName, strPropertyRFC, "FechaEmision", dInicio.ToString("yyyy-MM-dd 00:00:01"), dFinal.ToString("yyyy-MM-dd 23:59:59"))
                Dim dt As DataTable = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)
                Return dt
            Else
                Throw New Exception(String.Format("No se ha cargado el nombre de la tabla encabezado del book <{0}>", BookName))
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("GetComprobantesByRangeDate: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Obtiene el ábmito de fechas del último rango consultado seg+un lo programado
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>ES EJECUTADO DESDE CancelaFÁCIL - Automatizador</remarks>
    Public Function GetLastVerify() As String
        ' Returns the ultimaconsulta value from the first row of the eFact_ConfigPAC header table
        ' as text, using the database's current date when the column is null. Returns Nothing when
        ' the table has no rows. The table name comes from a new CLS_MAESTRA on each call, while
        ' the query runs on this instance's connection string.
        Try
            Dim dal As New CLS_MAESTRA

            Dim cmdText As String = String.Format("select isnull(ultimaconsulta, GETDATE()) from {0}", dal.GetHeaderTableName("eFact_ConfigPAC"))
            Dim dt = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' ToString on a date value formats it with the current culture, so callers parsing
                ' it back must use the same culture.
                Return dt.Rows(0).Item(0).ToString
            End If

            Return Nothing
        Catch ex As Exception
            ' The error message carries the 'GetCancelacionesPendientes' prefix, followed by the
            ' path field and the configured project code and name.
            Throw New Exception(String.Format("GetCancelacionesPendientes: {0} - {1} -- {2} - {3}", ex.Message, path, LORVAVEX.PROCNASA.GLOBAL.CONFIG.ProjectCode, LORVAVEX.PROCNASA.GLOBAL.CONFIG.ProjectName))
        End Try
    End Function


    ''' <summary>
    ''' Returns pending cancellations of one Tipo whose matching observation row has Observaciones1
    ''' in the given list, as a raw DataTable. A Nothing list, an empty list, or one whose entries
    ''' are all blank returns Nothing.
    ''' </summary>
    Public Function GetCancelacionesPendientesPorClasificacion(Tipo As CLS_FacturasCancelacion_Info.eTipoCancelacion, Clasificaciones As List(Of String), Optional LoadOnlyInProcess As Boolean = False) As DataTable
        Try
            If Clasificaciones Is Nothing OrElse Not Clasificaciones.Count > 0 Then Return Nothing

            Dim strClasificaciones As String = String.Empty
            For Each c In Clasificaciones
                ' Blank entries are skipped, and commas go only between kept items, so ['A', ' ',
                ' 'B'] becomes 'A','B'. Each kept value is quoted and has its single quotes
                ' doubled.
                If Not String.IsNullOrWhiteSpace(strClasificaciones) AndAlso Not String.IsNullOrWhiteSpace(c) Then strClasificaciones &= ","
                If Not String.IsNullOrWhiteSpace(c) Then strClasificaciones &= String.Format("'{0}'", SqlText(c))
            Next

            If Not String.IsNullOrWhiteSpace(strClasificaciones) Then
                ' Both table names are looked up fresh here rather than taken from
                ' HeaderTableName, and each missing one throws its own message.
                Dim dal As New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
                Dim tablaCancelaciones = dal.GetHeaderTableName(BookName)
                Dim tablaObservaciones = dal.GetHeaderTableName("gMaestraObservaciones")

                If String.IsNullOrWhiteSpace(tablaCancelaciones) Then
                    Throw New Exception(String.Format("No se ha cargado el noombre de la tabla encabezado del Book <{0}>", BookName))
                End If
                If String.IsNullOrWhiteSpace(tablaObservaciones) Then
                    Throw New Exception(String.Format("No se ha cargado el noombre de la tabla encabezado del Book <{0}>", "gMaestraObservaciones"))
                End If

                Dim where As String = String.Empty

                If LoadOnlyInProcess Then where = String.Format(" and EstatusCancelacion = {0}", CInt(CLS_ComprobanteInfo.eEstatusCancelacion.EnProceso))

                Dim cmdText As String =
                    "select " +
                    "can.NUM_DOC,can.Tipo,can.EmailEmisor,can.EmailReceptor,can.FechaEmision,can.FolioSerie,can.FolioNumber,can.TipoComprobante,can.RFCEmisor,can.RFCReceptor," +
                    "can.UUID,isnull(can.Total,0) as Total,can.FechaSolicitud,can.FechaCancelacion,isnull(can.EstatusCancelacion,0) as EstatusCancelacion," +
                    "isnull(can.OperacionId,0) as OperacionId,isnull(can.OperacionBookId,0) as OperacionBookId,isnull(can.ComprobanteId,0) as ComprobanteId,isnull(can.ComprobanteBookId,0) as ComprobanteBookId "

                ' The WHERE clause tests com.Observaciones1, so header rows with no matching
                ' observation row drop out. A UUID with several matching observation rows yields
                ' one result row per match.
                cmdText &= String.Format("from {0} as can left outer join {1} as com on com.NUM_DOC>0 and can.UUID = com.UUID ", tablaCancelaciones, tablaObservaciones)
                ' Column names in this result keep their SQL casing, since no uppercasing step
                ' follows here, unlike GetCancelacionesPendientes.
                cmdText &= String.Format("where can.NUM_DOC>0 and can.Tipo = {0} and com.Observaciones1 in ({1}){2}", CInt(Tipo), strClasificaciones, where)

                Return SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)
            End If

            Return Nothing
        Catch ex As Exception
            Throw New Exception(String.Format("GetCancelacionesPendientesPorClasificacion: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Returns the headers whose UUID is in the list, as a DataTable with uppercased column names,
    ''' choosing its data path by license serial like GetCancelacionesPendientes. A Nothing or empty
    ''' list throws.
    ''' </summary>
    Public Function GetCancelaciones(ListUUID As List(Of String)) As DataTable
        Try
            If ListUUID Is Nothing OrElse Not ListUUID.Count > 0 Then Throw New Exception("No se recibieron los parámetros correctos. Falta la lista de UUIDs.")

            Dim strUuids As String = String.Empty
            ' Every entry is quoted and escaped, blanks included. ['A','B'] gives 'A','B', and a
            ' Nothing entry adds the empty literal ''.
            For Each uuId As String In ListUUID
                If Not String.IsNullOrWhiteSpace(strUuids) Then
                    strUuids &= ","
                End If
                strUuids &= String.Format("'{0}'", SqlText(uuId))
            Next

            Dim dt As DataTable

            If (LORVAVEX.PROCNASA.GLOBAL.CONFIG.LicenseSerial = "TIM9-1120-96J4-0000") Then

                Dim cmdText As String =
                    "select " +
                    "NUM_DOC,Tipo,EmailEmisor,EmailReceptor,FechaEmision,FolioSerie,FolioNumber,TipoComprobante,RFCEmisor,RFCReceptor," +
                    "UUID,isnull(Total,0) as Total,FechaSolicitud,FechaCancelacion,isnull(EstatusCancelacion,0) as EstatusCancelacion," +
                    "isnull(OperacionId,0) as OperacionId,isnull(OperacionBookId,0) as OperacionBookId,isnull(ComprobanteId,0) as ComprobanteId,isnull(ComprobanteBookId,0) as ComprobanteBookId, " +
                    "EmisorRazonSocial, ReceptorRazonSocial, Estatus, UsuarioEstatus "

                cmdText &= String.Format("from {0} where NUM_DOC>0 and UUID in ({1})", Me.HeaderTableName, strUuids)
                dt = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)
            Else
                Dim ht As New Hashtable
                ' @TIPO and @ONLYINPROCESS are 0, and the UUIDs travel in @UUIDS as the single
                ' comma-separated string of quoted values built above.
                ht.Add("@TIPO", 0)
                ht.Add("@ONLYINPROCESS", 0)
                ht.Add("@UUIDS", strUuids)

                dt = SqlHelper.GetTableFromStoredProcedure("usp_RPT_CANCELANET_CANCELACIONESPENDIENTES", ht, Me.ConnectionString)
            End If

            If dt IsNot Nothing AndAlso dt.Columns.Count > 0 Then
                For Each col As DataColumn In dt.Columns
                    col.ColumnName = col.ColumnName.ToUpper.TrimEnd
                Next
            End If

            Return dt

        Catch ex As Exception
            Throw New Exception(String.Format("GetCancelaciones: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Obtiene las facturas de Venta pendientes de cancelar qaue no tienen RFCEmisor almacenado
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCancelacionesPorResponderSinRFCEmisor() As List(Of CLS_FacturasCancelacion_Info)
        ' Returns headers with Tipo 1 whose RFCEmisor is null or empty, each with its details, or
        ' Nothing when none exist.
        Try
            Dim cmdText As String =
                "select " +
                "NUM_DOC,Tipo,EmailEmisor,EmailReceptor,FechaEmision,FolioSerie,FolioNumber,TipoComprobante,RFCEmisor,RFCReceptor," +
                "UUID,isnull(Total,0) as Total,FechaSolicitud,FechaCancelacion,isnull(EstatusCancelacion,0) as EstatusCancelacion," +
                "isnull(OperacionId,0) as OperacionId,isnull(OperacionBookId,0) as OperacionBookId,isnull(ComprobanteId,0) as ComprobanteId,isnull(ComprobanteBookId,0) as ComprobanteBookId, " +
                "Estatus, UsuarioEstatus "

            ' Tipo is the literal 1 here, not a parameter. isnull(RFCEmisor,'')='' treats null and
            ' empty the same.
            cmdText &= String.Format("from {0} where NUM_DOC>0 and Tipo = {1} and isnull(RFCEmisor,'')='' ", Me.HeaderTableName, 1)

            Dim dt = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                Dim lst As New List(Of CLS_FacturasCancelacion_Info)

                For Each dr As DataRow In dt.Rows
                    Dim entityObj As CLS_FacturasCancelacion_Info = GetEntityObject(dr)

                    If entityObj IsNot Nothing Then 'Trae el detalle
                        cmdText = String.Format("select * from {0} where NUM_DOC = {1}", Me.DetailTableName, entityObj.Id)
                        Dim drDetails As DataTable = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)

                        If drDetails IsNot Nothing AndAlso drDetails.Rows.Count > 0 Then
                            entityObj.Details = New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)

                            For Each drr As DataRow In drDetails.Rows
                                entityObj.Details.Add(GetEntityObjectDetails(drr))
                            Next
                        End If
                    End If

                    lst.Add(entityObj)
                Next

                Return lst
            End If

            Return Nothing

        Catch ex As Exception
            Throw New Exception(String.Format("GetCancelacionesPorResponderSinRFCEmisor: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Obtiene las facturas de Venta pendientes de cancelar que son "En Proceso" y no tienen RFCEmisor almacenado
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCancelacionesPorResponderSinRFCEmisorConEstatusEnProceso() As List(Of CLS_FacturasCancelacion_Info)
        ' Same as GetCancelacionesPorResponderSinRFCEmisor, with EstatusCancelacion = 6 added to
        ' the filter.
        Try
            Dim cmdText As String =
                "select " +
                "NUM_DOC,Tipo,EmailEmisor,EmailReceptor,FechaEmision,FolioSerie,FolioNumber,TipoComprobante,RFCEmisor,RFCReceptor," +
                "UUID,isnull(Total,0) as Total,FechaSolicitud,FechaCancelacion,isnull(EstatusCancelacion,0) as EstatusCancelacion," +
                "isnull(OperacionId,0) as OperacionId,isnull(OperacionBookId,0) as OperacionBookId,isnull(ComprobanteId,0) as ComprobanteId,isnull(ComprobanteBookId,0) as ComprobanteBookId, " +
                "Estatus, UsuarioEstatus "

            ' 6 and 1 are literal integers compared with the stored status and type columns.
            cmdText &= String.Format("from {0} where NUM_DOC>0 and EstatusCancelacion = 6 and Tipo = {1} and isnull(RFCEmisor,'')='' ", Me.HeaderTableName, 1)

            Dim dt = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                Dim lst As New List(Of CLS_FacturasCancelacion_Info)

                For Each dr As DataRow In dt.Rows
                    Dim entityObj As CLS_FacturasCancelacion_Info = GetEntityObject(dr)

                    If entityObj IsNot Nothing Then 'Trae el detalle
                        cmdText = String.Format("select * from {0} where NUM_DOC = {1}", Me.DetailTableName, entityObj.Id)
                        Dim drDetails As DataTable = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)

                        If drDetails IsNot Nothing AndAlso drDetails.Rows.Count > 0 Then
                            entityObj.Details = New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)

                            For Each drr As DataRow In drDetails.Rows
                                entityObj.Details.Add(GetEntityObjectDetails(drr))
                            Next
                        End If
                    End If

                    lst.Add(entityObj)
                Next

                Return lst
            End If

            Return Nothing

        Catch ex As Exception
            Throw New Exception(String.Format("GetCancelacionesPorResponderSinRFCEmisorConEstatusEnProceso: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Obtiene las facturas de Venta pendientes de cancelar que son "En Proceso" sin Serie y Folio y No tienen RFCEmisor almacenado
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCancelacionesPorResponderSinSerieYFolioConEstatusEnProceso() As List(Of CLS_FacturasCancelacion_Info)
        ' Returns Tipo 1 headers with EstatusCancelacion 6 whose FolioSerie and FolioNumber are
        ' both null or empty, each with its details. RFCEmisor takes no part in this filter.
        ' FechaSolicitudCancelacion is also selected and is copied only if the entity has a
        ' property of that name.
        Try
            Dim cmdText As String =
                "select " +
                "NUM_DOC,Tipo,EmailEmisor,EmailReceptor,FechaEmision,FolioSerie,FolioNumber,TipoComprobante,RFCEmisor,RFCReceptor," +
                "UUID,isnull(Total,0) as Total,FechaSolicitud,FechaCancelacion,FechaSolicitudCancelacion,isnull(EstatusCancelacion,0) as EstatusCancelacion," +
                "isnull(OperacionId,0) as OperacionId,isnull(OperacionBookId,0) as OperacionBookId,isnull(ComprobanteId,0) as ComprobanteId,isnull(ComprobanteBookId,0) as ComprobanteBookId, " +
                "Estatus, UsuarioEstatus "

            ' Both folio columns must be blank. A row with a series but no number, or the reverse,
            ' is excluded.
            cmdText &= String.Format("from {0} where NUM_DOC>0 and EstatusCancelacion = 6 and Tipo = {1} and (isnull(FolioSerie,'')='' and isnull(FolioNumber,'')='') ", Me.HeaderTableName, 1)

            Dim dt = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                Dim lst As New List(Of CLS_FacturasCancelacion_Info)

                For Each dr As DataRow In dt.Rows
                    Dim entityObj As CLS_FacturasCancelacion_Info = GetEntityObject(dr)

                    If entityObj IsNot Nothing Then 'Trae el detalle
                        cmdText = String.Format("select * from {0} where NUM_DOC = {1}", Me.DetailTableName, entityObj.Id)
                        Dim drDetails As DataTable = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)

                        If drDetails IsNot Nothing AndAlso drDetails.Rows.Count > 0 Then
                            entityObj.Details = New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)

                            For Each drr As DataRow In drDetails.Rows
                                entityObj.Details.Add(GetEntityObjectDetails(drr))
                            Next
                        End If
                    End If

                    lst.Add(entityObj)
                Next

                Return lst
            End If

            Return Nothing

        Catch ex As Exception
            Throw New Exception(String.Format("GetCancelacionesPorResponderSinSerieYFolioConEstatusEnProceso: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Returns the listed detail columns for every detail row whose NUM_DOC is in Ids, as a raw
    ''' DataTable.
    ''' </summary>
    Public Function GetCancelacionesDetails(ByVal Ids As List(Of Integer)) As DataTable
        Try
            Dim strCancelacionIds As String = String.Empty

            If Ids IsNot Nothing AndAlso Ids.Count > 0 Then
                ' Ids [5, 9] give the text 5,9. Integers need no quoting or escaping.
                For Each Id As Integer In Ids
                    If Not String.IsNullOrWhiteSpace(strCancelacionIds) Then
                        strCancelacionIds &= ","
                    End If
                    strCancelacionIds &= Id
                Next
            End If

            ' A Nothing or empty Ids list becomes 'in (0)', so the query still runs and returns
            ' rows only for details whose NUM_DOC is 0.
            Dim cmdText As String = String.Format("select NUM_DOC,Usuario_,FolioSerie_,FolioNumber_,UUID_,FechaConsulta_,PSECFDI_ from {0} where NUM_DOC in ({1})", Me.DetailTableName, If(String.IsNullOrWhiteSpace(strCancelacionIds), 0, strCancelacionIds))
            Dim dt = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)

            Return dt

        Catch ex As Exception
            Throw New Exception(String.Format("GetCancelacionesDetails: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Tells whether any header with NUM_DOC above zero has this UUID. The CASE/EXISTS query yields
    ''' one row holding 1 or 0, which CBool turns into True or False.
    ''' </summary>
    Public Function ExisteComprobante(UUID As String) As Boolean
        Try
            Dim cmdText As String = String.Format("select case when exists(select top 1 NUM_DOC from {0} where NUM_DOC>0 and UUID = '{1}') then 1 else 0 end as [Exists]", Me.HeaderTableName, SqlText(UUID))
            Return CBool(SqlHelper.ExecuteScalar(cmdText, Me.ConnectionString))
        Catch ex As Exception
            Throw New Exception(String.Format("ExisteComprobante: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Loads one header by UUID together with its details, or Nothing when none match. With
    ''' duplicate UUIDs, top 1 without ORDER BY returns one of them, with no fixed choice.
    ''' </summary>
    Public Function GetCancelacionInfo(ByVal UUID As String) As CLS_FacturasCancelacion_Info
        Try
            'Si hay tabla cabezera
            If Not String.IsNullOrEmpty(Me.HeaderTableName) Then

                Dim cmdText As String = String.Format("Select top 1 * from {0} where NUM_DOC > 0 and UUID = '{1}'", Me.HeaderTableName, SqlText(UUID))
                Dim dtMaster As DataTable = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)
                If dtMaster IsNot Nothing AndAlso dtMaster.Rows.Count > 0 Then
                    Dim entityObj As CLS_FacturasCancelacion_Info = GetEntityObject(dtMaster.Rows(0))
                    If entityObj IsNot Nothing Then 'Trae el detalle
                        cmdText = String.Format("select * from {0} where NUM_DOC = {1}", Me.DetailTableName, entityObj.Id)
                        Dim drDetails As DataTable = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)
                        If drDetails IsNot Nothing AndAlso drDetails.Rows.Count > 0 Then
                            entityObj.Details = New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)
                            For Each dr As DataRow In drDetails.Rows
                                entityObj.Details.Add(GetEntityObjectDetails(dr))
                            Next
                        End If
                    End If
                    Return entityObj
                End If
            Else
                Throw New Exception(String.Format("No se ha cargado el nombre de la tabla encabezado del book <{0}>", BookName))
            End If
            Return Nothing
        Catch ex As Exception
            Throw New Exception(String.Format("GetCancelacionInfo: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Returns headers of one Tipo and status whose UUID is in the list, each with its details, or
    ''' Nothing when none match. The header-table check runs before the list check, so an unloaded
    ''' table name is reported even when the list is also empty.
    ''' </summary>
    Public Function GetCancelacionesInfo(ByVal ListUUID As List(Of String), ByVal Tipo As CLS_FacturasCancelacion_Info.eTipoCancelacion, ByVal EstatusCancelacion As CLS_ComprobanteInfo.eEstatusCancelacion) As List(Of CLS_FacturasCancelacion_Info)
        Try
            'Si hay tabla cabezera
            If Not String.IsNullOrEmpty(Me.HeaderTableName) Then
                If ListUUID Is Nothing OrElse Not ListUUID.Count > 0 Then Throw New Exception("No se recibieron los parámetros correctos. Falta la lista de UUIDs.")

                Dim strUuids As String = String.Empty
                For Each uuId As String In ListUUID
                    If Not String.IsNullOrWhiteSpace(strUuids) Then
                        strUuids &= ","
                    End If
                    strUuids &= String.Format("'{0}'", SqlText(uuId))
                Next

                ' Tipo and status are compared by integer value. The UUID list is the quoted,
                ' escaped text built above.
                Dim cmdText As String = String.Format("Select * from {0} where NUM_DOC > 0 and Tipo = {1} and EstatusCancelacion = {2} and UUID in ({3})", Me.HeaderTableName, CInt(Tipo), CInt(EstatusCancelacion), strUuids)
                Dim dtMaster As DataTable = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)
                If dtMaster IsNot Nothing AndAlso dtMaster.Rows.Count > 0 Then
                    Dim EntityList As List(Of CLS_FacturasCancelacion_Info) = New List(Of CLS_FacturasCancelacion_Info)
                    For Each dr As DataRow In dtMaster.Rows
                        Dim entityObj As CLS_FacturasCancelacion_Info = GetEntityObject(dr)
                        If entityObj IsNot Nothing Then 'Trae el detalle
                            cmdText = String.Format("select * from {0} where NUM_DOC = {1}", Me.DetailTableName, entityObj.Id)
                            Dim drDetails As DataTable = SqlHelper.ExecuteDatatable(cmdText, Me.ConnectionString)
                            If drDetails IsNot Nothing AndAlso drDetails.Rows.Count > 0 Then
                                entityObj.Details = New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)
                                For Each drr As DataRow In drDetails.Rows
                                    entityObj.Details.Add(GetEntityObjectDetails(drr))
                                Next
                            End If
                        End If
                        EntityList.Add(entityObj)
                    Next
                    Return EntityList
                End If
            Else
                Throw New Exception(String.Format("No se ha cargado el nombre de la tabla encabezado del book <{0}>", BookName))
            End If
            Return Nothing
        Catch ex As Exception
            Throw New Exception(String.Format("GetCancelacionesInfo: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Runs the procedure script held in the project resources, switching CREATE PROCEDURE to ALTER
    ''' PROCEDURE when SP_CancelaNet_CancelacionesPendientes already exists. This lets a repeated
    ''' call update the procedure instead of failing. Returns the ExecuteNonQuery result.
    ''' </summary>
    Public Function CreateStoredProcedureCancelacionesPendientes() As Integer
        Try
            Dim cmdText As String = My.Resources.SP_CancelaNet_CancelacionesPendientes.ToString()
            If SqlHelper.StoreProcedureExists("SP_CancelaNet_CancelacionesPendientes") Then
                ' Replace is case-sensitive and changes every occurrence. A script that spells the
                ' keywords in other casing would stay a CREATE.
                cmdText = cmdText.Replace("CREATE PROCEDURE", "ALTER PROCEDURE")
            End If

            Return SqlHelper.ExecuteNonQuery(cmdText, Me.ConnectionString)

        Catch ex As Exception
            Throw New Exception(String.Format("CreateStoredProcedureCancelacionesPendientes: {0}", ex.Message))
        End Try
    End Function

#End Region

    ' Escapa las comillas simples de un valor que va dentro de un literal SQL
    Private Shared Function SqlText(ByVal value As String) As String
        ' Nothing passes through as Nothing. Callers that format it into '{0}' end up with the
        ' empty literal ''.
        If value Is Nothing Then Return Nothing
        ' Each single quote is doubled, so ab'c becomes ab''c and the value stays inside one SQL
        ' string literal.
        Return value.Replace("'", "''")
    End Function

End Class
End Namespace
