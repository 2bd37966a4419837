' Written from the callers: the received CFDIs (book eFact_ReceivedCFD, columns as the comprobante books).
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace DataLayer
    ''' <summary>
    ''' Reads and stores received CFDIs with the same column list and row mapping as
    ''' CLS_ComprobanteDAO, so a received row comes back as an ordinary CLS_ComprobanteInfo; every
    ''' query here skips rows whose NUM_DOC is not above zero.
    ''' </summary>
    Public Class CLS_ReceivedComprobanteDAO
        Inherits CLS_BaseDataObject

        Public Const BookName As String = "eFact_ReceivedCFD"

        ''' <summary>
        ''' Selects the filter of GetReceivedData: Importados keeps every row of the day, and
        ''' Errores keeps only the rows that carry a message.
        ''' </summary>
        Public Enum TipoReporteRecibidos
            Errores
            Importados
        End Enum

        ''' <summary>
        ''' Looks up the physical table of the book on each call, using this instance's
        ''' ConnectionString.
        ''' </summary>
        Private Function Table() As String
            Return Functions.GetHeaderTableName(BookName, ConnectionString)
        End Function

        ''' <summary>
        ''' Adds the caller's condition to NUM_DOC &gt; 0 with its parameter names and values, and
        ''' orders by NUM_DOC descending, so when several rows match, the one with the highest
        ''' NUM_DOC is returned; no match gives Nothing.
        ''' </summary>
        Friend Function Find(where As String, names As String(), values As Object()) As CLS_ComprobanteInfo
            Dim cdao As New CLS_ComprobanteDAO With {.ConnectionString = ConnectionString}
            Dim dt = ExecuteDatatable("SELECT " & cdao.GetComprobanteFieldList(True) & " FROM [" & Table() & "] WHERE NUM_DOC > 0 AND " & where & " ORDER BY NUM_DOC DESC", names, values)
            Return If(dt.Rows.Count > 0, cdao.GetComprobante(dt.Rows(0)), Nothing)
        End Function

        Private Function Value(column As String, UUID As String) As String
            ' A query that finds no row gives an empty string, and any NUL characters are stripped
            ' from the value read.
            Return CStr(If(ExecuteScalar("SELECT " & column & " FROM [" & Table() & "] WHERE NUM_DOC > 0 AND UUID = @u", {"@u"}, {UUID}), "")).Replace(ChrW(0), "")
        End Function

        Public Function GetComprobante(ComprobanteId As Integer) As CLS_ComprobanteInfo
            Return Find("NUM_DOC = @n", {"@n"}, {ComprobanteId})
        End Function

        Public Function GetComprobante(UUID As String) As CLS_ComprobanteInfo
            Return Find("UUID = @u", {"@u"}, {UUID})
        End Function

        ''' <summary>By UUID when one is given, else by issuer RFC, series and folio.</summary>
        Public Function GetComprobante(UUID As String, EmisorRFC As String, Serie As String, Folio As String) As CLS_ComprobanteInfo
            If Not String.IsNullOrWhiteSpace(UUID) Then Return GetComprobante(UUID.Trim())
            ' A Serie of Nothing is searched as empty text, and the folio goes through Val, so
            ' "00123" matches FolioNumber 123 and an empty or non-numeric folio searches for 0.
            Return Find("EmisorRFC = @r AND FolioSeries = @s AND FolioNumber = @f", {"@r", "@s", "@f"}, {EmisorRFC, If(Serie, ""), Val(Folio)})
        End Function

        Public Function GetXml(UUID As String) As String
            Return Value("CFDXML", UUID)
        End Function

        Public Function GetXmlAcuseCancelado(UUID As String) As String
            Return Value("AcuseCancelado", UUID)
        End Function

        Public Function ExisteComprobante(UUID As String) As Boolean
            Return CInt(ExecuteScalar("SELECT COUNT(*) FROM [" & Table() & "] WHERE NUM_DOC > 0 AND UUID = @u", {"@u"}, {UUID})) > 0
        End Function

        ''' <summary>True when every UUID of the list is stored.</summary>
        Public Function ExisteListaComprobante(UUIDList As List(Of String)) As Boolean
            ' A Nothing list gives False but an empty list gives True; each UUID costs one COUNT
            ' query, and checking stops at the first UUID that is not stored.
            Return UUIDList IsNot Nothing AndAlso UUIDList.All(Function(u) ExisteComprobante(u))
        End Function

        ''' <summary>The received CFDIs neither cancelled nor paid yet.</summary>
        Public Function GetPendingCFD() As DataTable
            ' A NULL flag counts as not set, and the oldest invoice date comes first.
            Return ExecuteDatatable("SELECT NUM_DOC, FHA_ALTA, EmisorRFC, EmisorName, FolioSeries, FolioNumber, UUID, InvoiceDate, SubTotal, IVA, Total, Moneda, Paridad FROM [" & Table() &
                "] WHERE NUM_DOC > 0 AND (IsCancelled IS NULL OR IsCancelled = 0) AND (IsPaid IS NULL OR IsPaid = 0) ORDER BY InvoiceDate")
        End Function

        ''' <summary>Stores a CBB (printed, bar-coded) invoice with the columns of a CFDI book; returns its NUM_DOC.</summary>
        Public Function InsertCBB(ComprobanteInfo As CLS_ComprobanteInfo) As Integer
            Dim f = CLS_ComprobanteDAO.Values(ComprobanteInfo)
            ' FHA_ALTA is the local time of the call, and USUARIO is Nothing when no global user
            ' is set.
            f.AddRange({New CLS_FieldValues("FHA_ALTA", Now), New CLS_FieldValues("USUARIO", LORVAVEX.PROCNASA.GLOBAL.gUsuario?.Iniciales), New CLS_FieldValues("Sucursal", ComprobanteInfo.Sucursal)})
            Return Functions.InsertinBook(BookName, f, Nothing, ConnectionString)
        End Function

        Public Function GetComprobanteCBB(ComprobanteInfo As CLS_ComprobanteInfo) As CLS_ComprobanteInfo
            ' Matches only rows whose Version column holds the literal CBB, using the issuer RFC,
            ' series and folio number of the given object.
            Return Find("Version = 'CBB' AND EmisorRFC = @r AND FolioSeries = @s AND FolioNumber = @f", {"@r", "@s", "@f"}, {ComprobanteInfo.EmisorRFC, ComprobanteInfo.FolioSeries, ComprobanteInfo.FolioNumber})
        End Function

        Public Function UpdateReferencia(uuid As String, docsap As String, referencia As String) As Boolean
            ' Delegates to CLS_ComprobanteDAO on the same connection and gives True when the count
            ' it returns is above zero.
            Return New CLS_ComprobanteDAO With {.ConnectionString = ConnectionString}.UpdateReferencia(uuid, docsap, referencia) > 0
        End Function

        ''' <summary>The CFDIs received on the date (Importados) or those of the date whose import left a message (Errores).</summary>
        Public Shared Function GetReceivedData(Fecha As Date, tipoReporte As TipoReporteRecibidos, ConnectionString As String) As DataTable
            Dim dao As New CLS_ReceivedComprobanteDAO With {.ConnectionString = ConnectionString}
            ' The range runs from midnight of Fecha up to, but not including, the next midnight,
            ' so a Fecha at 14:30 still returns the whole day; Errores also keeps only rows whose
            ' Mensaje is neither NULL nor empty.
            Return dao.ExecuteDatatable("SELECT FHA_ALTA AS Fecha, InvoiceDate AS FechaComprobante, EmisorRFC AS RFC, EmisorName AS RazonSocial, FolioSeries AS Serie, FolioNumber AS Folio, UUID, Total, Mensaje FROM [" &
                dao.Table() & "] WHERE NUM_DOC > 0 AND FHA_ALTA >= @d AND FHA_ALTA < @n" & If(tipoReporte = TipoReporteRecibidos.Errores, " AND Mensaje IS NOT NULL AND Mensaje <> ''", ""), {"@d", "@n"}, {Fecha.Date, Fecha.Date.AddDays(1)})
        End Function
    End Class
End Namespace
