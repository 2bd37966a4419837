Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects

Namespace DataLayer
''' <summary>
''' Reads, inserts and updates receipt-document header records for the book named by BookName. Each
''' operation comes in two overloads: one uses the system connection string from [GLOBAL].CONFIG,
''' and the other takes a caller-supplied connection string (writes only). The reads map a table row
''' onto a CLS_RecepcionDoctoInfo. The writes flatten that object into a list of CLS_FieldValues and
''' hand it to the eBOOK layer, which does the actual SQL.
''' </summary>
Public Class CLS_RecepcionDoctoDAL
    'Identificación del Libro e Insert(s) de BD.
    Public Const BookName As String = "CXP_RecepcionDocto"
    ''' <summary>
    ''' These table, binding and subset names are fixed strings; the two GetEntityObject overloads
    ''' resolve the header table at run time from BookName instead of reading HeaderTableName, so
    ''' editing this constant does not change what they query.
    ''' </summary>
    Public Const HeaderTableName As String = "CXP_RecepcionDoctoENC"
    Public Const DetailTableName As String = "CXP_RecepcionDoctoDET"
    Public Const BindingName As String = "Binding-CXP_RecepcionDocto"
    Public Const SubSetName As String = "SubSet-CXP_RecepcionDocto"

    ''' <summary>
    ''' Looks up one header row by its document number and copies its columns into a new
    ''' CLS_RecepcionDoctoInfo. When no row matches, it still returns a new object rather than
    ''' Nothing, with none of its properties set from the table, so callers must inspect the
    ''' returned values to tell a hit from a miss. For example, Num_Doc = 42 produces the query text
    ''' "Select * from &lt;resolved table&gt; where num_doc = 42".
    ''' </summary>
    Public Function GetEntityObject(ByVal Num_Doc As Integer) As CLS_RecepcionDoctoInfo
        Try
            ' The physical header table name is asked of the eBOOK layer on every call, keyed by
            ' BookName and the system connection, so the query follows whatever table the book is
            ' mapped to.
            Dim _HeaderTableName As String = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, [GLOBAL].CONFIG.SystemConnectionString)
            ' Num_Doc is an Integer, so the text placed into the WHERE clause can only be an
            ' optional minus sign followed by digits.
            Dim sqlstring As String = String.Format("Select * from {0} where num_doc = {1}", _HeaderTableName, Num_Doc)
            Dim dt As DataTable = Nothing
            dt = SqlHelper.ExecuteDatatable(sqlstring, [GLOBAL].CONFIG.SystemConnectionString)
            Dim ret As New CLS_RecepcionDoctoInfo()
            ' Mapping runs only when the query returned a table with at least one row; an empty
            ' result skips every assignment below and falls through to return the untouched
            ' object.
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                ' Only row 0 is read. IIf evaluates both of its branches before choosing, which is
                ' harmless here because each branch is a plain value. A DBNull num_doc becomes 0
                ' before CInt converts it.
                ret.Id = CInt(IIf(IsDBNull(dt.Rows(0)("num_doc")), 0, dt.Rows(0)("num_doc")))
                ret.IdProveedor = CInt(IIf(IsDBNull(dt.Rows(0)("IdProveedor")), 0, dt.Rows(0)("IdProveedor")))
                ' Text columns that are DBNull become an empty string, so after loading, an empty
                ' OrdenCompra, TipoDocto, RutaArchivo or ArchivoRecibido can mean either a stored
                ' empty value or a NULL column.
                ret.OrdenCompra = CStr(IIf(IsDBNull(dt.Rows(0)("OrdenCompra")), "", dt.Rows(0)("OrdenCompra")))
                ret.TipoDocto = CStr(IIf(IsDBNull(dt.Rows(0)("TipoDocto")), "", dt.Rows(0)("TipoDocto")))
                ret.RutaArchivo = CStr(IIf(IsDBNull(dt.Rows(0)("RutaArchivo")), "", dt.Rows(0)("RutaArchivo")))
                ret.ArchivoRecibido = CStr(IIf(IsDBNull(dt.Rows(0)("ArchivoRecibido")), "", dt.Rows(0)("ArchivoRecibido")))
                ' A NULL FechaRecepcion is replaced by Date.Today, the day the read happens, so
                ' the loaded date cannot be told apart from a receipt that really was recorded
                ' today; FechaFactura below follows the same rule.
                ret.FechaRecepcion = CDate(IIf(IsDBNull(dt.Rows(0)("FechaRecepcion")), Date.Today, dt.Rows(0)("FechaRecepcion")))
                ret.FechaFactura = CDate(IIf(IsDBNull(dt.Rows(0)("FechaFactura")), Date.Today, dt.Rows(0)("FechaFactura")))
                ' Amount columns are converted with CDbl, and a NULL becomes 0. This applies to
                ' every tax, discount and total field from here to the end of the block, so a
                ' stored NULL and a stored zero load identically.
                ret.ImpuestoIVA = CDbl(IIf(IsDBNull(dt.Rows(0)("ImpuestoIVA")), 0, dt.Rows(0)("ImpuestoIVA")))
                ret.ImpuestoIEPS = CDbl(IIf(IsDBNull(dt.Rows(0)("ImpuestoIEPS")), 0, dt.Rows(0)("ImpuestoIEPS")))
                ret.ImpuestoISH = CDbl(IIf(IsDBNull(dt.Rows(0)("ImpuestoISH")), 0, dt.Rows(0)("ImpuestoISH")))
                ret.Descuento = CDbl(IIf(IsDBNull(dt.Rows(0)("Descuento")), 0, dt.Rows(0)("Descuento")))
                ret.Subtotal = CDbl(IIf(IsDBNull(dt.Rows(0)("Subtotal")), 0, dt.Rows(0)("Subtotal")))
                ret.TotalGeneral = CDbl(IIf(IsDBNull(dt.Rows(0)("TotalGeneral")), 0, dt.Rows(0)("TotalGeneral")))
                ret.GranTotal = CDbl(IIf(IsDBNull(dt.Rows(0)("GranTotal")), 0, dt.Rows(0)("GranTotal")))
                ' The columns ending in OC are the second set of discount, subtotal, totals,
                ' retention and tax amounts kept on the header; they are mapped with the same
                ' NULL-to-zero rule as the fields above.
                ret.DescuentoOC = CDbl(IIf(IsDBNull(dt.Rows(0)("DescuentoOC")), 0, dt.Rows(0)("DescuentoOC")))
                ret.SubtotalOC = CDbl(IIf(IsDBNull(dt.Rows(0)("SubtotalOC")), 0, dt.Rows(0)("SubtotalOC")))
                ret.TotalGeneralOC = CDbl(IIf(IsDBNull(dt.Rows(0)("TotalGeneralOC")), 0, dt.Rows(0)("TotalGeneralOC")))
                ret.GranTotalOC = CDbl(IIf(IsDBNull(dt.Rows(0)("GranTotalOC")), 0, dt.Rows(0)("GranTotalOC")))
                ret.RetFleteOC = CDbl(IIf(IsDBNull(dt.Rows(0)("RetFleteOC")), 0, dt.Rows(0)("RetFleteOC")))
                ret.RetIVAOC = CDbl(IIf(IsDBNull(dt.Rows(0)("RetIVAOC")), 0, dt.Rows(0)("RetIVAOC")))
                ret.RetISROC = CDbl(IIf(IsDBNull(dt.Rows(0)("RetISROC")), 0, dt.Rows(0)("RetISROC")))
                ret.RetISRxArrenOC = CDbl(IIf(IsDBNull(dt.Rows(0)("RetISRxArrenOC")), 0, dt.Rows(0)("RetISRxArrenOC")))
                ret.RetIVAxArrenOC = CDbl(IIf(IsDBNull(dt.Rows(0)("RetIVAxArrenOC")), 0, dt.Rows(0)("RetIVAxArrenOC")))
                ret.ImpuestoIVAOC = CDbl(IIf(IsDBNull(dt.Rows(0)("ImpuestoIVAOC")), 0, dt.Rows(0)("ImpuestoIVAOC")))
                ret.ImpuestoIEPSOC = CDbl(IIf(IsDBNull(dt.Rows(0)("ImpuestoIEPSOC")), 0, dt.Rows(0)("ImpuestoIEPSOC")))
            End If
            ' Reached for both found and not-found cases; only an exception leaves the method by
            ' another path.
            Return ret
        Catch ex As Exception
            ' The error message is written to the console before rethrowing, so it appears in
            ' console output even if the caller later swallows the exception.
            Console.WriteLine(String.Format("CLS_RecepcionDoctoDAL.GetEntityObject: {0}", ex.Message))
            ' The rethrown exception is a new plain Exception carrying only the class-and-method
            ' prefix and the original message; the original exception type and stack trace are not
            ' attached, so callers cannot catch on the underlying data-access exception type.
            Throw New Exception(String.Format("CLS_RecepcionDoctoDAL.GetEntityObject: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Returns the first header row matching a caller-written SQL condition. Filtro is inserted
    ''' verbatim after "num_doc &gt; 0 and", so it must be a complete, non-empty boolean expression
    ''' in the database's SQL dialect. With Filtro = "IdProveedor = 7" the query becomes "Select *
    ''' from &lt;resolved table&gt; where num_doc &gt; 0 and  IdProveedor = 7". An empty Filtro
    ''' leaves the statement ending in "and", which the database rejects; that failure surfaces
    ''' through the Catch below.
    ''' </summary>
    Public Function GetEntityObject(ByVal Filtro As String) As CLS_RecepcionDoctoInfo
        Try
            Dim _HeaderTableName As String = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, [GLOBAL].CONFIG.SystemConnectionString)
            ' The fixed num_doc > 0 term always applies, so rows whose num_doc is zero or negative
            ' are never returned by this overload, whatever Filtro says.
            Dim sqlstring As String = String.Format("Select * from {0} where num_doc > 0 and  {1}", _HeaderTableName, Filtro)

            Dim dt As DataTable = Nothing
            dt = SqlHelper.ExecuteDatatable(sqlstring, [GLOBAL].CONFIG.SystemConnectionString)
            Dim ret As New CLS_RecepcionDoctoInfo()
            ' If several rows satisfy the filter, only the first row in the order the database
            ' returns is mapped; the rest are ignored. The column-to-property mapping below
            ' duplicates the Num_Doc overload line for line, so a new column has to be added to
            ' both.
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                ret.Id = CInt(IIf(IsDBNull(dt.Rows(0)("num_doc")), 0, dt.Rows(0)("num_doc")))
                ret.IdProveedor = CInt(IIf(IsDBNull(dt.Rows(0)("IdProveedor")), 0, dt.Rows(0)("IdProveedor")))
                ret.OrdenCompra = CStr(IIf(IsDBNull(dt.Rows(0)("OrdenCompra")), "", dt.Rows(0)("OrdenCompra")))
                ret.TipoDocto = CStr(IIf(IsDBNull(dt.Rows(0)("TipoDocto")), "", dt.Rows(0)("TipoDocto")))
                ret.RutaArchivo = CStr(IIf(IsDBNull(dt.Rows(0)("RutaArchivo")), "", dt.Rows(0)("RutaArchivo")))
                ret.ArchivoRecibido = CStr(IIf(IsDBNull(dt.Rows(0)("ArchivoRecibido")), "", dt.Rows(0)("ArchivoRecibido")))
                ret.FechaRecepcion = CDate(IIf(IsDBNull(dt.Rows(0)("FechaRecepcion")), Date.Today, dt.Rows(0)("FechaRecepcion")))
                ret.FechaFactura = CDate(IIf(IsDBNull(dt.Rows(0)("FechaFactura")), Date.Today, dt.Rows(0)("FechaFactura")))
                ret.ImpuestoIVA = CDbl(IIf(IsDBNull(dt.Rows(0)("ImpuestoIVA")), 0, dt.Rows(0)("ImpuestoIVA")))
                ret.ImpuestoIEPS = CDbl(IIf(IsDBNull(dt.Rows(0)("ImpuestoIEPS")), 0, dt.Rows(0)("ImpuestoIEPS")))
                ret.ImpuestoISH = CDbl(IIf(IsDBNull(dt.Rows(0)("ImpuestoISH")), 0, dt.Rows(0)("ImpuestoISH")))
                ret.Descuento = CDbl(IIf(IsDBNull(dt.Rows(0)("Descuento")), 0, dt.Rows(0)("Descuento")))
                ret.Subtotal = CDbl(IIf(IsDBNull(dt.Rows(0)("Subtotal")), 0, dt.Rows(0)("Subtotal")))
                ret.TotalGeneral = CDbl(IIf(IsDBNull(dt.Rows(0)("TotalGeneral")), 0, dt.Rows(0)("TotalGeneral")))
                ret.GranTotal = CDbl(IIf(IsDBNull(dt.Rows(0)("GranTotal")), 0, dt.Rows(0)("GranTotal")))
                ret.DescuentoOC = CDbl(IIf(IsDBNull(dt.Rows(0)("DescuentoOC")), 0, dt.Rows(0)("DescuentoOC")))
                ret.SubtotalOC = CDbl(IIf(IsDBNull(dt.Rows(0)("SubtotalOC")), 0, dt.Rows(0)("SubtotalOC")))
                ret.TotalGeneralOC = CDbl(IIf(IsDBNull(dt.Rows(0)("TotalGeneralOC")), 0, dt.Rows(0)("TotalGeneralOC")))
                ret.GranTotalOC = CDbl(IIf(IsDBNull(dt.Rows(0)("GranTotalOC")), 0, dt.Rows(0)("GranTotalOC")))
                ret.RetFleteOC = CDbl(IIf(IsDBNull(dt.Rows(0)("RetFleteOC")), 0, dt.Rows(0)("RetFleteOC")))
                ret.RetIVAOC = CDbl(IIf(IsDBNull(dt.Rows(0)("RetIVAOC")), 0, dt.Rows(0)("RetIVAOC")))
                ret.RetISROC = CDbl(IIf(IsDBNull(dt.Rows(0)("RetISROC")), 0, dt.Rows(0)("RetISROC")))
                ret.RetISRxArrenOC = CDbl(IIf(IsDBNull(dt.Rows(0)("RetISRxArrenOC")), 0, dt.Rows(0)("RetISRxArrenOC")))
                ret.RetIVAxArrenOC = CDbl(IIf(IsDBNull(dt.Rows(0)("RetIVAxArrenOC")), 0, dt.Rows(0)("RetIVAxArrenOC")))
                ret.ImpuestoIVAOC = CDbl(IIf(IsDBNull(dt.Rows(0)("ImpuestoIVAOC")), 0, dt.Rows(0)("ImpuestoIVAOC")))
                ret.ImpuestoIEPSOC = CDbl(IIf(IsDBNull(dt.Rows(0)("ImpuestoIEPSOC")), 0, dt.Rows(0)("ImpuestoIEPSOC")))

            End If
            ' As in the other overload, a miss returns a default object rather than Nothing.
            Return ret
        Catch ex As Exception
            ' The logged and rethrown text uses the same prefix as the Num_Doc overload, so the
            ' message alone does not show which overload failed.
            Console.WriteLine(String.Format("CLS_RecepcionDoctoDAL.GetEntityObject: {0}", ex.Message))
            Throw New Exception(String.Format("CLS_RecepcionDoctoDAL.GetEntityObject: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Creates a new header record through the eBOOK layer using the system connection, and returns
    ''' whatever Integer InsertinBook returns. The object's Id is not part of the field list, so any
    ''' document number already set on EntityObject is not sent by this method.
    ''' </summary>
    Public Function Insert(ByVal EntityObject As CLS_RecepcionDoctoInfo) As Integer
        Try
            ' A Nothing argument raises an exception inside the Try, so the local Catch rewraps it
            ' and the caller sees the message prefixed with "CLS_RecepcionDoctoDAL.Insert: ".
            If Not EntityObject Is Nothing Then
                With EntityObject
                    Dim values As New List(Of CLS_FieldValues)()
                    ' This inner With names the same object as the outer one, so every leading-dot
                    ' member below refers to EntityObject.
                    With EntityObject
                        'Encabezado
                        values.Add(New CLS_FieldValues("IdProveedor", CStr(.IdProveedor), ModEnums.FieldType.eFTInteger))
                        values.Add(New CLS_FieldValues("OrdenCompra", .OrdenCompra, ModEnums.FieldType.eFTInteger))
                        ' CStr on a Date whose time part is midnight yields only the date portion,
                        ' and for other times both date and time, so the text sent for
                        ' FechaRecepcion and FechaFactura depends on whether a time of day was
                        ' set.
                        values.Add(New CLS_FieldValues("FechaRecepcion", CStr(.FechaRecepcion), ModEnums.FieldType.eFTDate))
                        values.Add(New CLS_FieldValues("FechaFactura", CStr(.FechaFactura), ModEnums.FieldType.eFTDate))
                        ' String properties are passed without conversion, so a Nothing property
                        ' reaches CLS_FieldValues as Nothing rather than as an empty string.
                        values.Add(New CLS_FieldValues("TipoDocto", .TipoDocto, ModEnums.FieldType.eFTString))
                        values.Add(New CLS_FieldValues("RutaArchivo", .RutaArchivo, ModEnums.FieldType.eFTString))
                        values.Add(New CLS_FieldValues("ArchivoRecibido", .ArchivoRecibido, ModEnums.FieldType.eFTString))
                        ' From here on, every amount is tagged eFTCurrency, including the
                        ' OC-suffixed amounts, and each is sent as its CStr text.
                        values.Add(New CLS_FieldValues("ImpuestoIVA", CStr(.ImpuestoIVA), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("ImpuestoIEPS", CStr(.ImpuestoIEPS), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("ImpuestoISH", CStr(.ImpuestoISH), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("Descuento", CStr(.Descuento), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("Subtotal", CStr(.Subtotal), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("TotalGeneral", CStr(.TotalGeneral), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("GranTotal", CStr(.GranTotal), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("DescuentoOC", CStr(.DescuentoOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("SubtotalOC", CStr(.SubtotalOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("TotalGeneralOC", CStr(.TotalGeneralOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("GranTotalOC", CStr(.GranTotalOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("RetFleteOC", CStr(.RetFleteOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("RetISROC", CStr(.RetISROC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("RetISRxArrenOC", CStr(.RetISRxArrenOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("RetIVAOC", CStr(.RetIVAOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("RetIVAxArrenOC", CStr(.RetIVAxArrenOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("ImpuestoIVAOC", CStr(.ImpuestoIVAOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("ImpuestoIEPSOC", CStr(.ImpuestoIEPSOC), ModEnums.FieldType.eFTCurrency))

                    End With
                    ' Nothing is passed as the third argument of InsertinBook, so only this header
                    ' list is handed to the book in this call. The result is returned directly,
                    ' with no check here on its value.
                    Return LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(BookName, values, Nothing, [GLOBAL].CONFIG.SystemConnectionString)
                End With
            Else
                Throw New Exception("No recibí el parámetro de Recepción de Documento.")
            End If
        Catch ex As Exception
            ' The Nothing-argument exception thrown above is caught here too, so it is logged to
            ' the console before being rethrown.
            Console.WriteLine(String.Format("CLS_RecepcionDoctoDAL.Insert: {0}", ex.Message))
            Throw New Exception(String.Format("CLS_RecepcionDoctoDAL.Insert: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Same field list and flow as the single-argument Insert, but writes through ConnString, so a
    ''' caller can target a different database or enlist a specific connection target. The two field
    ''' lists must be kept in step when columns change.
    ''' </summary>
    Public Function Insert(ByVal EntityObject As CLS_RecepcionDoctoInfo, ByVal ConnString As String) As Integer
        Try
            If Not EntityObject Is Nothing Then
                With EntityObject
                    Dim values As New List(Of CLS_FieldValues)()
                    With EntityObject
                        'Encabezado
                        values.Add(New CLS_FieldValues("IdProveedor", CStr(.IdProveedor), ModEnums.FieldType.eFTInteger))
                        values.Add(New CLS_FieldValues("OrdenCompra", .OrdenCompra, ModEnums.FieldType.eFTInteger))
                        values.Add(New CLS_FieldValues("FechaRecepcion", CStr(.FechaRecepcion), ModEnums.FieldType.eFTDate))
                        values.Add(New CLS_FieldValues("FechaFactura", CStr(.FechaFactura), ModEnums.FieldType.eFTDate))
                        values.Add(New CLS_FieldValues("TipoDocto", .TipoDocto, ModEnums.FieldType.eFTString))
                        values.Add(New CLS_FieldValues("RutaArchivo", .RutaArchivo, ModEnums.FieldType.eFTString))
                        values.Add(New CLS_FieldValues("ArchivoRecibido", .ArchivoRecibido, ModEnums.FieldType.eFTString))
                        values.Add(New CLS_FieldValues("ImpuestoIVA", CStr(.ImpuestoIVA), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("ImpuestoIEPS", CStr(.ImpuestoIEPS), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("ImpuestoISH", CStr(.ImpuestoISH), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("Descuento", CStr(.Descuento), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("Subtotal", CStr(.Subtotal), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("TotalGeneral", CStr(.TotalGeneral), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("GranTotal", CStr(.GranTotal), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("DescuentoOC", CStr(.DescuentoOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("SubtotalOC", CStr(.SubtotalOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("TotalGeneralOC", CStr(.TotalGeneralOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("GranTotalOC", CStr(.GranTotalOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("RetFleteOC", CStr(.RetFleteOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("RetISROC", CStr(.RetISROC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("RetISRxArrenOC", CStr(.RetISRxArrenOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("RetIVAOC", CStr(.RetIVAOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("RetIVAxArrenOC", CStr(.RetIVAxArrenOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("ImpuestoIVAOC", CStr(.ImpuestoIVAOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("ImpuestoIEPSOC", CStr(.ImpuestoIEPSOC), ModEnums.FieldType.eFTCurrency))

                    End With
                    ' The only difference from the system-connection overload is the connection
                    ' string passed to InsertinBook.
                    Return LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(BookName, values, Nothing, ConnString)
                End With
            Else
                Throw New Exception("No recibí el parámetro de Recepción de Documento.")
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("CLS_RecepcionDoctoDAL.Insert: {0}", ex.Message))
            Throw New Exception(String.Format("CLS_RecepcionDoctoDAL.Insert: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Rewrites an existing header record identified by EntityObject.Id, using the system
    ''' connection, and returns UpdateinBook's Integer result. Unlike Insert, the field list starts
    ''' with num_doc taken from Id, and Id is also passed separately as the record key.
    ''' </summary>
    Public Function Update(ByVal EntityObject As CLS_RecepcionDoctoInfo) As Integer
        Try
            If Not EntityObject Is Nothing Then
                With EntityObject
                    Dim values As New List(Of CLS_FieldValues)()
                    With EntityObject
                        'Encabezado
                        values.Add(New CLS_FieldValues("num_doc", CStr(.Id), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("IdProveedor", CStr(.IdProveedor), ModEnums.FieldType.eFTInteger))
                        values.Add(New CLS_FieldValues("OrdenCompra", .OrdenCompra, ModEnums.FieldType.eFTInteger))
                        ' In this overload FechaFactura is added before FechaRecepcion, the
                        ' reverse of the other three writers; any code that depends on list
                        ' position rather than field name would see a different order here.
                        values.Add(New CLS_FieldValues("FechaFactura", CStr(.FechaFactura), ModEnums.FieldType.eFTDate))
                        values.Add(New CLS_FieldValues("FechaRecepcion", CStr(.FechaRecepcion), ModEnums.FieldType.eFTDate))
                        values.Add(New CLS_FieldValues("TipoDocto", .TipoDocto, ModEnums.FieldType.eFTString))
                        values.Add(New CLS_FieldValues("RutaArchivo", .RutaArchivo, ModEnums.FieldType.eFTString))
                        values.Add(New CLS_FieldValues("ArchivoRecibido", .ArchivoRecibido, ModEnums.FieldType.eFTString))
                        ' The amount fields follow with the same CStr conversion and eFTCurrency
                        ' tag as in Insert, so the same culture-dependent number formatting
                        ' applies.
                        values.Add(New CLS_FieldValues("ImpuestoIVA", CStr(.ImpuestoIVA), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("ImpuestoIEPS", CStr(.ImpuestoIEPS), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("ImpuestoISH", CStr(.ImpuestoISH), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("Descuento", CStr(.Descuento), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("Subtotal", CStr(.Subtotal), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("TotalGeneral", CStr(.TotalGeneral), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("GranTotal", CStr(.GranTotal), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("DescuentoOC", CStr(.DescuentoOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("SubtotalOC", CStr(.SubtotalOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("TotalGeneralOC", CStr(.TotalGeneralOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("GranTotalOC", CStr(.GranTotalOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("RetFleteOC", CStr(.RetFleteOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("RetISROC", CStr(.RetISROC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("RetISRxArrenOC", CStr(.RetISRxArrenOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("RetIVAOC", CStr(.RetIVAOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("RetIVAxArrenOC", CStr(.RetIVAxArrenOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("ImpuestoIVAOC", CStr(.ImpuestoIVAOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("ImpuestoIEPSOC", CStr(.ImpuestoIEPSOC), ModEnums.FieldType.eFTCurrency))

                    End With
                    ' Id is widened to Long with CLng for the key parameter; an Integer always
                    ' fits, so this conversion cannot overflow.
                    Return LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(BookName, values, Nothing, CLng(.Id), [GLOBAL].CONFIG.SystemConnectionString)
                End With
            Else
                ' A Nothing argument is rejected before any field is read, because building the
                ' list needs EntityObject.Id.
                Throw New Exception("No recibí el parámetro de Recepción de Documento.")
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("CLS_RecepcionDoctoDAL.Insert: {0}", ex.Message))
            Throw New Exception(String.Format("CLS_RecepcionDoctoDAL.Insert: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Same fields and flow as the single-argument Update, writing through ConnString instead of
    ''' the system connection; its FechaRecepcion and FechaFactura entries are in Insert's order
    ''' rather than that overload's.
    ''' </summary>
    Public Function Update(ByVal EntityObject As CLS_RecepcionDoctoInfo, ByVal ConnString As String) As Integer
        Try
            If Not EntityObject Is Nothing Then
                With EntityObject
                    Dim values As New List(Of CLS_FieldValues)()
                    With EntityObject
                        'Encabezado
                        values.Add(New CLS_FieldValues("num_doc", CStr(.Id), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("IdProveedor", CStr(.IdProveedor), ModEnums.FieldType.eFTInteger))
                        values.Add(New CLS_FieldValues("OrdenCompra", .OrdenCompra, ModEnums.FieldType.eFTInteger))
                        values.Add(New CLS_FieldValues("FechaRecepcion", CStr(.FechaRecepcion), ModEnums.FieldType.eFTDate))
                        values.Add(New CLS_FieldValues("FechaFactura", CStr(.FechaFactura), ModEnums.FieldType.eFTDate))
                        values.Add(New CLS_FieldValues("TipoDocto", .TipoDocto, ModEnums.FieldType.eFTString))
                        values.Add(New CLS_FieldValues("RutaArchivo", .RutaArchivo, ModEnums.FieldType.eFTString))
                        values.Add(New CLS_FieldValues("ArchivoRecibido", .ArchivoRecibido, ModEnums.FieldType.eFTString))
                        values.Add(New CLS_FieldValues("ImpuestoIVA", CStr(.ImpuestoIVA), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("ImpuestoIEPS", CStr(.ImpuestoIEPS), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("ImpuestoISH", CStr(.ImpuestoISH), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("Descuento", CStr(.Descuento), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("Subtotal", CStr(.Subtotal), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("TotalGeneral", CStr(.TotalGeneral), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("GranTotal", CStr(.GranTotal), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("DescuentoOC", CStr(.DescuentoOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("SubtotalOC", CStr(.SubtotalOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("TotalGeneralOC", CStr(.TotalGeneralOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("GranTotalOC", CStr(.GranTotalOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("RetFleteOC", CStr(.RetFleteOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("RetISROC", CStr(.RetISROC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("RetISRxArrenOC", CStr(.RetISRxArrenOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("RetIVAOC", CStr(.RetIVAOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("RetIVAxArrenOC", CStr(.RetIVAxArrenOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("ImpuestoIVAOC", CStr(.ImpuestoIVAOC), ModEnums.FieldType.eFTCurrency))
                        values.Add(New CLS_FieldValues("ImpuestoIEPSOC", CStr(.ImpuestoIEPSOC), ModEnums.FieldType.eFTCurrency))

                    End With
                    ' UpdateinBook receives the caller's connection string and the Id widened to
                    ' Long; its Integer result is returned unchanged.
                    Return LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(BookName, values, Nothing, CLng(.Id), ConnString)
                End With
            Else
                ' The same rejection of a Nothing argument as the other overload, raised inside
                ' the Try so it is logged and rewrapped by the Catch below.
                Throw New Exception("No recibí el parámetro de Recepción de Documento.")
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("CLS_RecepcionDoctoDAL.Insert: {0}", ex.Message))
            Throw New Exception(String.Format("CLS_RecepcionDoctoDAL.Insert: {0}", ex.Message))
        End Try
    End Function

End Class
End Namespace
