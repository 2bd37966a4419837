' Status changes for comprobante records are saved here, and a column list is built for reading
' them back. Most update methods copy chosen properties of a CLS_ComprobanteInfo into a list of
' CLS_FieldValues (column name, value, field type). They pass that list to Functions.UpdateinBook
' with the record's ComprobanteBookId, its Id and the shared ConnectionString. UpdateReferencia
' instead resolves a table name through CLS_MAESTRA and runs a hand-built UPDATE through
' SqlHelper. A private helper formats one pipe-delimited text line per comprobante, and
' GetComprobanteFieldList returns the comma-separated columns used in SELECT statements.
Imports System.Text
Imports System.ServiceModel
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.BusinessLayer
Imports System.Collections.Generic
Imports System.Drawing
Imports ClosedXML.Excel
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer



Partial Public Class CLS_ComprobanteDAO

    Inherits CLS_BaseDataObject


#Region "ActualizaStatus"
    ''' <summary>
    ''' Actualizaciòn de Datos
    ''' Cancelaciones, timbraediii
    ''' </summary>
    '''<param name="ComprobanteInfo"></param>
    '''<remarks></remarks>
    Public Function UpdateStatusComprobante(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Integer

        ' Writes the cancellation flags, SAT status, PDF path and cancellation details of one
        ' comprobante. It returns whatever UpdateinBook returns for that record.
        Try

            ' Only columns added to this list are written, so a field skipped by one of the
            ' conditions below keeps the value already stored.
            Dim hTableValues As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)
            Dim existValue As Integer = 0

            With ComprobanteInfo

                ' IIf turns each Boolean into 1 or 0 before it is tagged as typeBoolean; the same
                ' pattern is used for every flag in this file.
                hTableValues.Add(New CLS_FieldValues("IsCancelled", IIf(.IsCancelled, 1, 0), ModEnums.FieldType.typeBoolean))
                ' CancelledOn is sent only when IsCancelled is true, so setting IsCancelled back
                ' to false leaves the earlier cancellation date in the row.
                If (.IsCancelled) Then
                    hTableValues.Add(New CLS_FieldValues("CancelledOn", .CancelledOn, ModEnums.FieldType.typeDatetime))
                End If
                hTableValues.Add(New CLS_FieldValues("IsCancelledSAT", IIf(.isCancelledSAT, 1, 0), ModEnums.FieldType.typeBoolean))

                If (.isCancelledSAT) Then
                    hTableValues.Add(New CLS_FieldValues("CancelledOnSAT", .CancelledOnSAT, ModEnums.FieldType.typeDatetime))
                End If

                hTableValues.Add(New CLS_FieldValues("IsCancelledInGuardata", IIf(.IsCancelledInGuardata, 1, 0), ModEnums.FieldType.typeBoolean))
                hTableValues.Add(New CLS_FieldValues("SendToHub", IIf(.SendToHub, 1, 0), ModEnums.FieldType.typeBoolean))

                hTableValues.Add(New CLS_FieldValues("PDFFile", .PDFFile, ModEnums.FieldType.typeString))

                ' FechaActualizacionSAT is always stamped with the local Now of this call,
                ' whatever the info object holds in its own FechaActualizacionSAT.
                hTableValues.Add(New CLS_FieldValues("FechaActualizacionSAT", Now, ModEnums.FieldType.typeDatetime))
                hTableValues.Add(New CLS_FieldValues("EstatusSAT", .EstatusSAT, ModEnums.FieldType.typeNumeric))

                hTableValues.Add(New CLS_FieldValues("EstatusCancelacion", .EstatusCancelacion, ModEnums.FieldType.typeBoolean))

                ' Zero or negative PSECFDICAN values are not written, so they can never overwrite
                ' a stored positive value.
                If .PSECFDICAN > 0 Then
                    hTableValues.Add(New CLS_FieldValues("PSECFDICAN", .PSECFDICAN, ModEnums.FieldType.typeBoolean))
                End If
                ' A Nothing, empty or blank folio is skipped, so an existing FolioCancelacion is
                ' never cleared by this method.
                If Not String.IsNullOrWhiteSpace(.FolioCancelacion) Then
                    hTableValues.Add(New CLS_FieldValues("FolioCancelacion", .FolioCancelacion, ModEnums.FieldType.typeString))
                End If


            End With

            ' Nothing goes in the third argument; the record is identified by ComprobanteBookId
            ' plus Id, and the integer result is returned unchanged.
            existValue = Functions.UpdateinBook(ComprobanteInfo.ComprobanteBookId, _
                                                                               hTableValues, _
                                                                                Nothing, _
                                                                                ComprobanteInfo.Id, _
                                                                                ConnectionString)


            Return existValue

        Catch ex As Exception
            Throw ex
        End Try

    End Function


    ''' <summary>
    ''' Records the initial SAT state of a comprobante by copying its current FechaActualizacionSAT
    ''' and EstatusSAT into separate initial columns.
    ''' </summary>
    Public Function UpdateStatusIni(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Integer
        Try

            Dim hTableValues As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)
            Dim existValue As Integer = 0

            With ComprobanteInfo

                ' Source and target names differ: FechaActualizacionSAT goes to FhaInicialXML and
                ' EstatusSAT goes to EstatusIniSAT. UpdateStatusComprobante never writes these two
                ' columns.
                hTableValues.Add(New CLS_FieldValues("FhaInicialXML", .FechaActualizacionSAT, ModEnums.FieldType.typeDatetime))
                hTableValues.Add(New CLS_FieldValues("EstatusIniSAT", .EstatusSAT, ModEnums.FieldType.typeNumeric))

            End With

            existValue = Functions.UpdateinBook(ComprobanteInfo.ComprobanteBookId,
                                                                               hTableValues,
                                                                                Nothing,
                                                                                ComprobanteInfo.Id,
                                                                                ConnectionString)


            Return existValue
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Sets DocSAP and referencia on every row whose uuid matches, in the table that CLS_MAESTRA
    ''' maps to eFact_ReceivedCFD. It returns what SqlHelper.ExecuteNonQuery returns.
    ''' </summary>
    Public Function UpdateReferencia(uuid As String, docsap As String, referencia As String) As Integer
        Try
            Dim bdMaestra As CLS_MAESTRA = New CLS_MAESTRA() With {.ConnectionString = ConnectionString}
            Dim bookName As String = bdMaestra.GetHeaderTableName("eFact_ReceivedCFD")
            ' Each value is turned from Nothing into an empty string and has its single quotes
            ' doubled, so a referencia of AB'C is written as 'AB''C'. The table name from
            ' GetHeaderTableName is inserted as returned.
            Dim sql As String = String.Format("update {0} set DocSAP = '{1}', referencia = '{2}' where uuid = '{3}'", bookName, If(docsap, String.Empty).Replace("'", "''"), If(referencia, String.Empty).Replace("'", "''"), If(uuid, String.Empty).Replace("'", "''"))
            Return SqlHelper.ExecuteNonQuery(sql, ConnectionString)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Actualizamos un comprobante en base a la respuesta de cancelación de la Aplicación RELIC
    ''' </summary>
    ''' <param name="ComprobanteInfo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateStatusCanceladoOnSATCFDI(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Integer
        ' 1753-01-01 is the earliest value of the SQL Server datetime type. A CancelledOnSAT
        ' before it, such as an unset Date (0001-01-01), is not sent.
        Dim fechaNula As Date = New Date(1753, 1, 1)
        Try
            Dim hTableValues As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)
            Dim existValue As Integer = 0

            With ComprobanteInfo

                ' Only the SAT cancellation fields, AcuseCancelado and the cancellation details
                ' are written here; IsCancelled, PDFFile and EstatusSAT stay untouched.
                hTableValues.Add(New CLS_FieldValues("IsCancelledSAT", IIf(.isCancelledSAT, 1, 0), ModEnums.FieldType.typeBoolean))
                hTableValues.Add(New CLS_FieldValues("IsCancelledInGuardata", IIf(.IsCancelledInGuardata, 1, 0), ModEnums.FieldType.typeBoolean))

                If .CancelledOnSAT >= fechaNula Then
                    hTableValues.Add(New CLS_FieldValues("CancelledOnSAT", .CancelledOnSAT, ModEnums.FieldType.typeDatetime))
                End If

                ' AcuseCancelado is written on every call, so a Nothing acknowledgment on the info
                ' object is passed straight to UpdateinBook.
                hTableValues.Add(New CLS_FieldValues("AcuseCancelado", .AcuseCancelado, ModEnums.FieldType.typeString))
                hTableValues.Add(New CLS_FieldValues("EstatusCancelacion", .EstatusCancelacion, ModEnums.FieldType.typeBoolean))

                If .PSECFDICAN > 0 Then
                    hTableValues.Add(New CLS_FieldValues("PSECFDICAN", .PSECFDICAN, ModEnums.FieldType.typeBoolean))
                End If
                If Not String.IsNullOrWhiteSpace(.FolioCancelacion) Then
                    hTableValues.Add(New CLS_FieldValues("FolioCancelacion", .FolioCancelacion, ModEnums.FieldType.typeString))
                End If

            End With

            existValue = Functions.UpdateinBook(ComprobanteInfo.ComprobanteBookId, _
                                                                               hTableValues, _
                                                                                Nothing, _
                                                                                ComprobanteInfo.Id, _
                                                                                ConnectionString)


            Return existValue

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Alias
    ''' </summary>
    ''' <param name="ComprobanteInfo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateStatusPagado(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Integer

        ' IsProgramado, IsPaid and PaidOn are always written together, so PaidOn is stored even
        ' when IsPaid is false.
        Try

            Dim hTableValues As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)
            Dim existValue As Integer = 0

            With ComprobanteInfo
                hTableValues.Add(New CLS_FieldValues("IsProgramado", IIf(.IsProgramado, 1, 0), ModEnums.FieldType.typeBoolean))
                hTableValues.Add(New CLS_FieldValues("IsPaid", IIf(.IsPaid, 1, 0), ModEnums.FieldType.typeBoolean))
                hTableValues.Add(New CLS_FieldValues("PaidOn", .PaidOn, ModEnums.FieldType.typeDatetime))
            End With
            existValue = Functions.UpdateinBook(ComprobanteInfo.ComprobanteBookId, _
                                                hTableValues, _
                                                Nothing, _
                                                ComprobanteInfo.Id, _
                                                ConnectionString)
            Return existValue
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Crear linea de detalle
    ''' </summary>
    ''' <param name="ComprobanteInfo"></param>
    ''' <remarks></remarks>
    Private Function UpdateMonthlyReportRow(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Object
        ' Builds a line that starts and ends with "|", with receptor RFC, series, folio, approval,
        ' date, total, IVA and cancellation flag between the bars.
        Dim row As StringBuilder = New StringBuilder
        Try
            With ComprobanteInfo
                row.Append("|")
                row.Append(.ReceptorRfc)
                row.Append("|")
                row.Append(.FolioSeries)
                row.Append("|")
                row.Append(.FolioNumber.ToString)
                row.Append("|")
                ' Approval year and approval number are joined with no separator, so year 7 and
                ' number 123 give 7123 in the same field.
                row.Append(.FolioApprovalYear.ToString)
                row.Append(.FolioApprovalNumber.ToString)
                row.Append("|")
                ' Date parts are zero-padded by hand into dd/MM/yyyy HH:mm:ss; day 5, month 3 and
                ' hour 9 become 05/03/ and 09:.
                row.Append(.InvoiceDate.Day.ToString.PadLeft(2, "0"c))
                row.Append("/")
                row.Append(.InvoiceDate.Month.ToString.PadLeft(2, "0"c))
                row.Append("/")
                row.Append(.InvoiceDate.Year.ToString.PadLeft(4, "0"c))
                row.Append(" ")
                row.Append(.InvoiceDate.Hour.ToString.PadLeft(2, "0"c))
                row.Append(":")
                row.Append(.InvoiceDate.Minute.ToString.PadLeft(2, "0"c))
                row.Append(":")
                row.Append(.InvoiceDate.Second.ToString.PadLeft(2, "0"c))
                row.Append("|")
                ' N2 adds group separators, which are then removed; under a culture with comma
                ' grouping, 1234.5 formats as 1,234.50 and ends up as 1234.50.
                row.Append(.Total.ToString("N2").Replace(",", ""))
                row.Append("|")
                row.Append(.Iva.ToString("N2").Replace(",", ""))
                row.Append("|")
                ' Boolean.ToString writes True or False, not 1 or 0 as the update methods store.
                row.Append(.IsCancelled.ToString)
                row.Append("|")
            End With
            Return row.ToString()
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Each appended line after the first begins with a comma, so the whole string can follow
    ''' SELECT directly; line breaks from AppendLine are harmless inside SQL.
    ''' </summary>
    Public Function GetComprobanteFieldList(Optional recibidas As Boolean = False) As String
        Dim sqlFields As StringBuilder = New StringBuilder()
        sqlFields.AppendLine(String.Format("cve_bloq, {0}, {1}, {2} ", "num_doc", "version", "FolioApprovalNumber"))
        sqlFields.AppendLine(String.Format(",{0}, {1}, {2} ", "FolioApprovalYear", "FolioSeries", "FolioNumber"))
        sqlFields.AppendLine(String.Format(",{0}, {1}, {2} ", "CertificateSerialNumber", "OriginalString", "DigitalSeal"))
        sqlFields.AppendLine(String.Format(",{0}, {1}, {2} ", "CFDXML", "InvoiceDate", "fha_alta"))
        sqlFields.AppendLine(String.Format(",{0}, {1}, {2} ", "OperationType", "SerieId", "OperationBookId"))
        sqlFields.AppendLine(String.Format(",{0}, {1}, {2} ", "OperationId", "IsSent", "Email"))
        sqlFields.AppendLine(String.Format(",{0}, {1}, {2} ", "IsCancelled", "CancelledOn", "ReceptorRFC"))
        sqlFields.AppendLine(String.Format(",{0}, {1}, {2} ", "ReceptorName", "SubTotal", "IVA"))
        sqlFields.AppendLine(String.Format(",{0}, {1}, {2} ", "Descuento", "IvaRetenido", "IsrRetenido"))
        sqlFields.AppendLine(String.Format(",{0}, {1} ", "IsCancelledSAT", "CancelledOnSAT"))
        sqlFields.AppendLine(String.Format(",{0}, {1}, {2} ", "Total", "NoControl", "EmisorClave"))
        sqlFields.AppendLine(String.Format(",{0}, {1} ", "Moneda", "Paridad"))
        sqlFields.AppendLine(String.Format(",{0}, {1}, {2} ", "IsProgramado", "IsPaid", "UUID"))
        sqlFields.AppendLine(String.Format(",{0} ", "PaidOn"))
        ' The bracketed [FHA_ALTA] is emitted literally next to the formatted fields, so it is not
        ' affected by the String.Format placeholders.
        sqlFields.AppendLine(String.Format(",{0}, {1}, {2}, [FHA_ALTA] ", "FechaTimbrado", "EmisorRFC", "EmisorName"))
        sqlFields.AppendLine(String.Format(",{0}, {1}, {2}", "IsValid", "Departamento", "IsInGuardata"))
        sqlFields.AppendLine(String.Format(",{0}", "IsCancelledInGuardata"))
        sqlFields.AppendLine(String.Format(",{0}", "PDFFile"))
        sqlFields.AppendLine(String.Format(",{0}", "ClaveCliente"))
        sqlFields.AppendLine(String.Format(",{0}", "AcuseCancelado"))
        sqlFields.AppendLine(String.Format(",{0}", "PSECFDI"))
        sqlFields.AppendLine(String.Format(",{0}", "TotalEnLetras"))
        sqlFields.AppendLine(String.Format(",{0}", "CertificadoSAT"))
        sqlFields.AppendLine(String.Format(",{0}", "TimbreDigital"))
        ' For received comprobantes three columns are inserted between TimbreDigital and
        ' EstatusRelacion. Any code reading results by position must allow for every later column
        ' moving three places.
        If (recibidas) Then
            sqlFields.AppendLine(String.Format(",{0}", "FechaActualizacionSAT"))  'primer cancelados
            sqlFields.AppendLine(String.Format(",{0}", "EstatusSAT"))             'primer cancelados
            sqlFields.AppendLine(String.Format(",{0}", "Sucursal"))             'primer cancelados
        End If
        sqlFields.AppendLine(String.Format(",{0}", "EstatusRelacion"))
        sqlFields.AppendLine(String.Format(",{0}", "LugarExpedicion"))
        sqlFields.AppendLine(String.Format(",{0}", "EstadoPagado"))           'nvo
        sqlFields.AppendLine(String.Format(",{0}", "EstatusCancelacion"))      'seg cancelados
        sqlFields.AppendLine(String.Format(",{0}", "PSECFDICAN"))               'seg cancelados
        sqlFields.AppendLine(String.Format(",{0}", "FolioCancelacion"))          'seg cancelados 
        sqlFields.AppendLine(String.Format(",{0}", "IDCliente"))                  'sat
        sqlFields.AppendLine(String.Format(",{0}", "AgrupacionId"))               'sat
        sqlFields.AppendLine(String.Format(",{0}", "NoDeOrden"))               'sat
        sqlFields.AppendLine(String.Format(",{0}", "NoRemision"))               'sat
        Return sqlFields.ToString()
    End Function


#End Region


End Class
