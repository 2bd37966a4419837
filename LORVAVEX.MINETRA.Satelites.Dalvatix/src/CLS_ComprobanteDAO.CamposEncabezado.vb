' Brings a book's invoice header table and its field template in line with one fixed list of
' invoice columns. CheckFields first resolves the book's document key from dbCONF_BLOQ, reads the
' header table's current schema and asks the server for its version. It then walks the column list
' in a fixed order. Each column missing from the schema is appended to a single comma-separated
' ALTER TABLE ADD list, and most columns are also registered in the template through
' CheckFieldinTemplate with a running sort order. After that one ALTER, it widens a short Email
' column, converts a non-text FolioNumber to nvarchar(50) after dropping the folio indexes, and
' finally creates any of those indexes that are missing.
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Enumeradores
Imports LORVAVEX.EVRERA.DataAccess
Imports LORVAVEX.EVRERA.GLOBAL

Partial Public Class CLS_ComprobanteDAO
    Inherits CLS_BaseDataObject


#Region " Check fields in header table "
    ''' <summary>
    ''' Does nothing beyond its initial reads unless the book resolves to a document key above zero
    ''' and its header schema has columns. Every SQL statement is built by string formatting from
    ''' BookName or the resolved table name. Any exception from the lookups, template registrations
    ''' or DDL reaches the caller through the outer Catch.
    ''' </summary>
    Public Function CheckFields(ByVal BookName As String) As Integer
        ' Collects column definitions for one ALTER TABLE ... ADD. It starts empty, so the first
        ' missing column goes in without a leading comma. For example, if Version and FolioNumber
        ' are both missing the result is "[Version] varchar(10), [FolioNumber] int".
        Dim missingFields As String = ""
        Try
            ' Single quotes in the book name are doubled before it is placed in the literal, and a
            ' Nothing name becomes an empty string. Only rows with estatus 'A' match. A Nothing
            ' scalar becomes 0 under CInt, and the guard further down treats that as no configured
            ' book.
            Dim cveDoc As Integer = CInt(SqlHelper.ExecuteScalar(String.Format("select CVE_DOC from dbCONF_BLOQ where (des_bloq='{0}')and(estatus='A');", If(BookName, "").Replace("'", "''")), ConnectionString))
            ' The schema is read once, before any change. Every Contains test below, and the Email
            ' and FolioNumber steps after the ALTER, use this snapshot rather than the table as
            ' altered in this call. A column added now is therefore first seen by the next call.
            Dim DT As DataTable = GetHeaderTableSchema(BookName)
            Dim strSQL As String = "select CAST(SERVERPROPERTY('productversion') AS VARCHAR)"
            ' Fallback version string, kept if the server query below throws, so the type choice
            ' still has a value to test.
            Dim CurrentSQLVersion As String = "9.01"
            Try
                ' Runs on the system connection, not the book's ConnectionString. The empty Catch
                ' keeps a failed version query from stopping the schema check; the fallback above
                ' is used instead.
                CurrentSQLVersion = SqlHelper.ExecuteScalar(strSQL, CONFIG.SystemConnectionString, 999)
            Catch ex As Exception

            End Try

            ' Picks between the legacy text type and nvarchar(MAX) for the large text columns
            ' below. The flag changes only the SQL definition string, never the template
            ' registration.
            Dim isVersionLowerThan2005 As Boolean = SQLIsLowerThan2005(CurrentSQLVersion)

            ' Both conditions matter: the document key goes into every template registration, and
            ' the schema snapshot decides which columns are missing.
            If DT IsNot Nothing AndAlso DT.Columns.Count > 0 AndAlso cveDoc > 0 Then
                ' Each registered field gets the current value and then it is incremented. Blocks
                ' that register nothing still increment it, which leaves gaps. For example,
                ' ReceptorResponse gets 31, IsProgramado and IsPaid use up 32 and 33 without
                ' template entries, and PaidOn gets 34.
                Dim intSortOrder As Integer = 0

                ' Every block below follows the same steps. It sets the name, SQL definition and
                ' description, appends the definition when the snapshot lacks the column, and
                ' registers the field in the template with a field type and a length. Version is
                ' registered at sort order 0.
                Dim colName As String = "Version"
                Dim colSQLName As String = String.Format("[{0}] varchar(10)", colName)
                Dim colDesc As String = "Versión de CFD."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' Uses the short CheckFieldinTemplate form: sort order, type, name, document key,
                ' description, length. Here Version is registered as text of length 10, matching
                ' its varchar(10) column.
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 10)
                intSortOrder += 1

                colName = "FolioSeries"
                colSQLName = String.Format("[{0}] varchar(50)", colName)
                colDesc = "Serie asignada al folio utilizado."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' FolioSeries uses the longer CheckFieldinTemplate form, which repeats the column
                ' name and passes extra arguments ending in the key "1". FolioNumber,
                ' ReceptorName, SubTotal and Total use the same form with keys "2" to "5", in that
                ' order.
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, colName, cveDoc, colDesc, 10, 112, True, , "1")
                intSortOrder += 1

                colName = "FolioNumber"
                ' FolioNumber is added as int when absent. The conversion step after the ALTER
                ' changes any non-text FolioNumber to nvarchar(50), but it reads the snapshot, so
                ' a freshly added int column is only converted on the next call.
                colSQLName = String.Format("[{0}] int", colName)
                colDesc = "Número de folio."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' Registered as a number with length 0, like the other numeric and date fields;
                ' the template length is set separately from the SQL column size.
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, colName, cveDoc, colDesc, 0, 112, , , "2")
                intSortOrder += 1

                colName = "FolioApprovalNumber"
                colSQLName = String.Format("[{0}] int", colName)
                colDesc = "Número de aprobación de SAT para el folio utilizado."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' FolioApprovalNumber and FolioApprovalYear both become plain int columns and
                ' numeric template fields at sort orders 3 and 4.
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "FolioApprovalYear"
                colSQLName = String.Format("[{0}] int", colName)
                colDesc = "Año de aprobación de SAT para el folio utilizado."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "CertificateSerialNumber"
                colSQLName = String.Format("[{0}] varchar(50)", colName)
                colDesc = "Número de serie del certificado utilizado."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' The SQL column is varchar(50), but the template length passed is 20; the two
                ' sizes are set independently in each block.
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 20)
                intSortOrder += 1

                colName = "OriginalString"
                ' Older servers get text, others nvarchar(MAX). The same switch is repeated for
                ' CFDXML, Aduana, AcuseCancelado, TotalEnLetras, CertificadoSAT, TimbreDigital,
                ' ValInterna and Listanegra.
                If isVersionLowerThan2005 Then
                    colSQLName = String.Format("[{0}] text", colName)
                Else
                    colSQLName = String.Format("[{0}] nvarchar(MAX)", colName)
                End If
                colDesc = "Cadena original."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' Registered with length 8000 whichever type the SQL column gets.
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 8000)
                intSortOrder += 1

                colName = "DigitalSeal"
                ' DigitalSeal has a fixed varchar(8000) definition that does not depend on the
                ' server version flag.
                colSQLName = String.Format("[{0}] varchar(8000)", colName)
                colDesc = "Sello digital generado."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 8000)
                intSortOrder += 1

                colName = "CFDXML"
                If isVersionLowerThan2005 Then
                    colSQLName = String.Format("[{0}] text", colName)
                Else
                    colSQLName = String.Format("[{0}] nvarchar(MAX)", colName)
                End If
                colDesc = "Representación XML del comprobante fiscal digital."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 8000)
                intSortOrder += 1

                colName = "InvoiceDate"
                ' A new datetime column; it is registered with FieldType.Fecha and length 0, as
                ' are CancelledOn, PaidOn, FechaTimbrado and CancelledOnSAT.
                colSQLName = String.Format("[{0}] datetime", colName)
                colDesc = "La fecha de facturación."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Fecha, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "OperationType"
                colSQLName = String.Format("[{0}] int", colName)
                colDesc = "El tipo de operación que se utilizó para generar este CFD."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "SerieId"
                colSQLName = String.Format("[{0}] int", colName)
                colDesc = "El id de la serie utilizada para generar este CFD."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "OperationBookId"
                colSQLName = String.Format("[{0}] int", colName)
                colDesc = "Id del book donde se almaceno la operacion correspondiente al comprobante."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "OperationId"
                colSQLName = String.Format("[{0}] int", colName)
                colDesc = "El id de la operación que genera este CFD."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "IsSent"
                ' A bit column with default(0) added by ALTER TABLE ADD without WITH VALUES is
                ' nullable. Existing rows get NULL, and the default applies only to later inserts.
                ' The same holds for every bit column added here.
                colSQLName = String.Format("[{0}] bit default(0)", colName)
                colDesc = "Indica si el CFD se ha enviado al receptor."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' The bit flags IsSent, IsCancelled and IsCancelledSAT are registered as
                ' FieldType.SINO.
                CheckFieldinTemplate(intSortOrder, FieldType.SINO, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "Email"
                ' A new Email column is created at 500 characters straight away. An existing
                ' narrower one is handled by the separate widening step after the ALTER.
                colSQLName = String.Format("[{0}] varchar(500)", colName)
                colDesc = "Indica el Email del receptor a utilizar para enviar el CFD por email."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 120)
                intSortOrder += 1

                colName = "IsCancelled"
                colSQLName = String.Format("[{0}] bit default(0)", colName)
                colDesc = "Indica si el CFD ha sido cancelado."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.SINO, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "CancelledOn"
                colSQLName = String.Format("[{0}] datetime ", colName)
                colDesc = "Indica la fecha de cancelación del CFD."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Fecha, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "ReceptorRFC"
                colSQLName = String.Format("[{0}] varchar(20)", colName)
                colDesc = "RFC de la empresa a quien se le hizo la factura."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 20)
                intSortOrder += 1

                colName = "ReceptorName"
                colSQLName = String.Format("[{0}] varchar(200)", colName)
                colDesc = "Razón social de la empresa a quien se le hizo la factura."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' ReceptorName uses the longer registration form with length 200, the extra value
                ' 400 and key "3".
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, colName, cveDoc, colDesc, 200, 400, , , "3")
                intSortOrder += 1

                colName = "SubTotal"
                colSQLName = String.Format("[{0}] float", colName)
                colDesc = "Subtotal de la factura."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' SubTotal and Total are float columns registered through the longer form with
                ' keys "4" and "5".
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, colName, cveDoc, colDesc, 0, 112, True, 0, "4")
                intSortOrder += 1

                colName = "Descuento"
                colSQLName = String.Format("[{0}] float", colName)
                colDesc = "Descuento de la factura."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' Descuento, TasaIVA, IVA, IvaRetenido and IsrRetenido are plain float columns
                ' registered as numeric fields at sort orders 21 to 25.
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "TasaIVA"
                colSQLName = String.Format("[{0}] float", colName)
                colDesc = "Tasa de IVA de la Factura."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "IVA"
                colSQLName = String.Format("[{0}] float", colName)
                colDesc = "IVA de la factura."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "IvaRetenido"
                colSQLName = String.Format("[{0}] float", colName)
                colDesc = "IVA retenido de la factura."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "IsrRetenido"
                colSQLName = String.Format("[{0}] float", colName)
                colDesc = "ISR retenido de la factura."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "Total"
                colSQLName = String.Format("[{0}] float", colName)
                colDesc = "Total de la factura."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, colName, cveDoc, colDesc, 0, 112, True, 0, "5")
                intSortOrder += 1


                colName = "SatReport"
                colSQLName = String.Format("[{0}] nvarchar(250)", colName)
                colDesc = "Representa el registro para el archivo mensual SAT"
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' Registered as FieldType.Numero with length 0 while its SQL column is
                ' nvarchar(250); the two are not derived from each other.
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "Pedimento"
                colSQLName = String.Format("[{0}] nvarchar(4000)", colName)
                colDesc = "Informacion de pedimento de Aduana"
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 1000)
                intSortOrder += 1

                colName = "FhaPedimento"
                ' Stored as nvarchar(1000), not datetime, and registered as text with length 1000.
                colSQLName = String.Format("[{0}] nvarchar(1000)", colName)
                colDesc = "Fecha del Pendiento aduanal"
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 1000)
                intSortOrder += 1

                colName = "Aduana"
                If isVersionLowerThan2005 Then
                    colSQLName = String.Format("[{0}] text", colName)
                Else
                    colSQLName = String.Format("[{0}] nvarchar(MAX)", colName)
                End If
                colDesc = "Nombre de la Aduana"
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 1000)
                intSortOrder += 1

                colName = "ReceptorResponse"
                colSQLName = String.Format("[{0}] nvarchar(4000)", colName)
                colDesc = "Respuesta obtenida por el receptor al enviar la factura."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' ReceptorResponse is the last field registered before the two table-only flags
                ' that follow, taking sort order 31.
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 4000)
                intSortOrder += 1

                colName = "IsProgramado"
                ' IsProgramado gets a table column only, with no template registration, but it
                ' still uses up sort order 32.
                colSQLName = String.Format("[{0}] bit default(0)", colName)
                colDesc = "Indica si el CFD ha sido programado para Pagado."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                intSortOrder += 1

                colName = "IsPaid"
                ' IsPaid also gets a table column only, using up sort order 33.
                colSQLName = String.Format("[{0}] bit default(0)", colName)
                colDesc = "Indica si el CFD ha sido Pagado."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                intSortOrder += 1

                colName = "PaidOn"
                colSQLName = String.Format("[{0}] datetime ", colName)
                colDesc = "Indica la fecha de programacion o pago del documento."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' PaidOn is registered at sort order 34 because the two blocks above consumed 32
                ' and 33.
                CheckFieldinTemplate(intSortOrder, FieldType.Fecha, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "UUID"
                colSQLName = String.Format("[{0}] nvarchar(500)", colName)
                colDesc = "Folio asignado por el SAT para este comprobante fiscal digital."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' UUID is nvarchar(500) with a matching template length of 500, at sort order 35.
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 500)
                intSortOrder += 1

                colName = "FechaTimbrado"
                colSQLName = String.Format("[{0}] datetime", colName)
                colDesc = "La fecha y hora exácta en la cual se generó el timbre fiscal digital de esta factura."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Fecha, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                'Referencia del [ERP]
                colName = "NoControl"
                ' NoControl, NoDeOrden and NoRemision share nvarchar(50) columns and template
                ' length 50, at sort orders 37, 38 and 39.
                colSQLName = String.Format("[{0}] nvarchar(50)", colName)
                colDesc = "Referencia o control interno del [ERP] origen."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 50)
                intSortOrder += 1

                colName = "NoDeOrden"
                colSQLName = String.Format("[{0}] nvarchar(50)", colName)
                colDesc = "Numero de Orden del Documento."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 50)
                intSortOrder += 1

                colName = "NoRemision"
                colSQLName = String.Format("[{0}] nvarchar(50)", colName)
                colDesc = "Numero de Remision del Documento."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 50)
                intSortOrder += 1


                colName = "EmisorClave"
                colSQLName = String.Format("[{0}] nvarchar(50)", colName)
                colDesc = "Indica la clave interna del emisor que genera este comprobante."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' EmisorClave and EmisorRFC share nvarchar(50) and length 50; EmisorName follows
                ' with 500.
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 50)
                intSortOrder += 1

                colName = "EmisorRFC"
                colSQLName = String.Format("[{0}] nvarchar(50)", colName)
                colDesc = "Indica el RFC del emisor de este comprobante."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 50)
                intSortOrder += 1

                colName = "EmisorName"
                colSQLName = String.Format("[{0}] nvarchar(500)", colName)
                colDesc = "Indica el Nombre del emisor del comprobante"
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 500)
                intSortOrder += 1

                colName = "SendToHub"
                ' SendToHub, codeProject, Moneda and Paridad are added to the table only. They
                ' take sort orders 43 to 46 without template entries, so IsCancelledSAT lands on
                ' 47. SendToHub and codeProject are also columns of the V3 index built at the end.
                colSQLName = String.Format("[{0}] bit default(0)", colName)
                colDesc = "Indica si el CFD ha sido enviado al concentrado (Si se tiene configurado)"
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                intSortOrder += 1

                colName = "codeProject"
                colSQLName = String.Format("[{0}] nvarchar(50)", colName)
                colDesc = "Indica la clave del proyecto del cual fue importado por medio de la configuración del Concentrador."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                intSortOrder += 1

                colName = "Moneda"
                colSQLName = String.Format("[{0}] nvarchar(50)", colName)
                colDesc = "Indica el nombre de la moneda con la que se va a pagar el comprobante."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                intSortOrder += 1

                colName = "Paridad"
                colSQLName = String.Format("[{0}] float", colName)
                colDesc = "Valor de la moneda con que se paga el comprobante."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                intSortOrder += 1

                colName = "IsCancelledSAT"
                colSQLName = String.Format("[{0}] bit default(0)", colName)
                colDesc = "Indica si el CFDi ha sido cancelado en el SAT."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' Registered at sort order 47, after the four table-only columns above.
                CheckFieldinTemplate(intSortOrder, FieldType.SINO, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "CancelledOnSAT"
                colSQLName = String.Format("[{0}] datetime ", colName)
                colDesc = "Indica la fecha de cancelación del CFDi."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Fecha, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "ClaveCliente"
                colSQLName = String.Format("[{0}] nvarchar(50)", colName)
                colDesc = "Indica la clave interna del Cliente al que se le genera este comprobante."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 50)
                intSortOrder += 1

                colName = "IsInGuardata"
                colSQLName = String.Format("[{0}] bit default(0)", colName)
                colDesc = "Indica si la factura se envio a guardata"
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' This bit column is registered as a text field of length 50.
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 50)
                intSortOrder += 1

                colName = "IsValid"
                colSQLName = String.Format("[{0}] bit default(0)", colName)
                colDesc = "Indica si el comprobante es valido"
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' IsValid, IsCancelledInGuardata and EstatusRelacion are bit columns registered as
                ' numeric fields of length 50.
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 50)
                intSortOrder += 1

                colName = "IsCancelledInGuardata"
                colSQLName = String.Format("[{0}] bit default(0)", colName)
                colDesc = "Indica si el comprobante esta cancelado en guardata"
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 50)
                intSortOrder += 1

                'agrega campo de departamento
                colName = "Departamento"
                colSQLName = String.Format("[{0}] nvarchar(50)", colName)
                colDesc = "Indica la clave interna del Departamento al que se le genera este comprobante."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 50)
                intSortOrder += 1


                colName = "PDFFile"
                colSQLName = String.Format("[{0}] nvarchar(2000)", colName)
                colDesc = "Se guarda el pdf Generado al ser enviado por correo la primera vez"
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 2000)
                intSortOrder += 1

                colName = "AcuseCancelado"
                If isVersionLowerThan2005 Then
                    colSQLName = String.Format("[{0}] text", colName)
                Else
                    colSQLName = String.Format("[{0}] nvarchar(MAX)", colName)
                End If
                colDesc = "Guarda el Acuse de Cancelación"
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' AcuseCancelado, TotalEnLetras, CertificadoSAT, TimbreDigital, ValInterna and
                ' Listanegra all get text or nvarchar(MAX) by the version flag and template length
                ' 4000.
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 4000)
                intSortOrder += 1

                colName = "PSECFDI"
                colSQLName = String.Format("[{0}] float", colName)
                colDesc = "Guarda el PAC con que se timbró"
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' PSECFDI is a float column, while PSECFDICAN further down is int; both register
                ' as numeric with length 0.
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "TotalEnLetras"
                If isVersionLowerThan2005 Then
                    colSQLName = String.Format("[{0}] text", colName)
                Else
                    colSQLName = String.Format("[{0}] nvarchar(MAX)", colName)
                End If
                colDesc = "Representa el total del comprobante expresado en letras."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 4000)
                intSortOrder += 1

                colName = "CertificadoSAT"
                If isVersionLowerThan2005 Then
                    colSQLName = String.Format("[{0}] text", colName)
                Else
                    colSQLName = String.Format("[{0}] nvarchar(MAX)", colName)
                End If
                colDesc = "Representa el Certificado SAT."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 4000)
                intSortOrder += 1

                colName = "TimbreDigital"
                If isVersionLowerThan2005 Then
                    colSQLName = String.Format("[{0}] text", colName)
                Else
                    colSQLName = String.Format("[{0}] nvarchar(MAX)", colName)
                End If
                colDesc = "Representa el timbre digital."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 4000)
                intSortOrder += 1

                colName = "ValInterna"
                If isVersionLowerThan2005 Then
                    colSQLName = String.Format("[{0}] text", colName)
                Else
                    colSQLName = String.Format("[{0}] nvarchar(MAX)", colName)
                End If
                colDesc = "Representa validacion interna en validanet"
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 4000)
                intSortOrder += 1

                colName = "FechaActualizacionSAT"
                If isVersionLowerThan2005 Then
                    ' Both branches give datetime, so the version flag does not change this
                    ' column.
                    colSQLName = String.Format("[{0}] datetime", colName)
                Else
                    colSQLName = String.Format("[{0}] datetime", colName)
                End If
                colDesc = "Representa la ultima fecha que se actualizo el estatus contra el SAT."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Fecha, colName, cveDoc, colDesc, 400)
                intSortOrder += 1

                colName = "EstatusSAT"
                If isVersionLowerThan2005 Then
                    ' Both branches give nvarchar(50). This is the only field registered with
                    ' FieldType.Clave.
                    colSQLName = String.Format("[{0}] nvarchar(50)", colName)
                Else
                    colSQLName = String.Format("[{0}] nvarchar(50)", colName)
                End If
                colDesc = "Representa el estatus contra el SAT."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Clave, colName, cveDoc, colDesc, 50)
                intSortOrder += 1

                colName = "Listanegra"
                If isVersionLowerThan2005 Then
                    colSQLName = String.Format("[{0}] text", colName)
                Else
                    colSQLName = String.Format("[{0}] nvarchar(MAX)", colName)
                End If
                colDesc = "Representa estatus lista negra en validanet"
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Texto, colName, cveDoc, colDesc, 4000)
                intSortOrder += 1

                colName = "EstatusRelacion"
                colSQLName = String.Format("[{0}] bit default(0)", colName)
                colDesc = "Indica si el comprobante esta Relacionado con algun documento"
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 50)
                intSortOrder += 1

                colName = "Sucursal"
                ' Sucursal is text on older servers and nvarchar(200) otherwise; LugarExpedicion
                ' follows the same switch with nvarchar(500).
                If isVersionLowerThan2005 Then
                    colSQLName = String.Format("[{0}] text", colName)
                Else
                    colSQLName = String.Format("[{0}] nvarchar(200)", colName)
                End If
                colDesc = "Indica la sucursal del comprobante"
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 50)
                intSortOrder += 1

                colName = "LugarExpedicion"
                If isVersionLowerThan2005 Then
                    colSQLName = String.Format("[{0}] text", colName)
                Else
                    colSQLName = String.Format("[{0}] nvarchar(500)", colName)
                End If
                colDesc = "Indica el lugar de expedioción del comprobante"
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 50)
                intSortOrder += 1


                colName = "EstadoPagado"
                colSQLName = String.Format("[{0}] int", colName)
                colDesc = "Estatus del comprobante pagado."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' EstadoPagado through AgrupacionId are int columns registered as numeric fields
                ' with length 0.
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "EstatusCancelacion"
                colSQLName = String.Format("[{0}] int", colName)
                colDesc = "Estatus de cancelación del comprobante."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "PSECFDICAN"
                colSQLName = String.Format("[{0}] int", colName)
                colDesc = "PAC con el que fue cancelaco el comprobante."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "FolioCancelacion"
                colSQLName = String.Format("[{0}] int", colName)
                colDesc = "Numero de folio consumido al cancelar un comprobante"
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "IDCliente"
                colSQLName = String.Format("[{0}] int", colName)
                colDesc = "Folio del cliente."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 0)
                intSortOrder += 1

                colName = "AgrupacionId"
                colSQLName = String.Format("[{0}] int", colName)
                colDesc = "Id de la agrupación."
                If Not DT.Columns.Contains(colName) Then
                    missingFields &= IIf(missingFields.Trim = "", colSQLName, ", " & colSQLName)
                End If
                ' AgrupacionId is the last block, so no increment follows it.
                CheckFieldinTemplate(intSortOrder, FieldType.Numero, colName, cveDoc, colDesc, 0)

                ' The helper receives this object's connection string, so the table name is
                ' resolved against the same database the ALTER and index statements run on.
                Dim oHeaderX As New CLS_MAESTRA With {.ConnectionString = ConnectionString}

                ' Used unbracketed in ALTER TABLE and DROP INDEX, and bracketed under [dbo] in
                ' CREATE INDEX.
                Dim tableName As String = oHeaderX.GetHeaderTableName(BookName)

                ' One ALTER adds every missing column together, so a single statement either adds
                ' them all or fails; with nothing missing, no statement runs. It runs before the
                ' index step, so FolioSeries, FolioNumber, InvoiceDate, OperationBookId,
                ' OperationId, codeProject and SendToHub exist before the indexes reference them.
                If missingFields.Trim <> "" Then
                    strSQL = String.Format("alter table {0} add {1}", tableName, missingFields)

                    SqlHelper.ExecuteNonQuery(strSQL, ConnectionString, 9999)
                End If

                Dim sb As New StringBuilder

                ' Runs only when the snapshot already contained Email, meaning the column existed
                ' before this call.
                If DT.Columns.Contains("Email") Then
                    ''Se requiere alterar la longitud de la columna sólo si existe y su longitud es menor a 500
                    sb = New StringBuilder
                    ' Worked case: an existing Email of length 120 passes 120 < 500 and 120 > 0,
                    ' so it is widened to nvarchar(500). A length of 500 or more is left alone.
                    ' The > 0 test excludes the -1 that INFORMATION_SCHEMA reports for MAX types,
                    ' so an nvarchar(MAX) Email is not shrunk.
                    sb.AppendLine(String.Format("if exists(select column_name from information_schema.columns where table_name = '{0}' and column_name = 'Email' and character_Maximum_length < 500 and character_Maximum_length > 0)", tableName))
                    sb.AppendLine(String.Format("alter table {0} alter column email nvarchar(500)", tableName))
                    SqlHelper.ExecuteNonQuery(sb.ToString, ConnectionString, 9999)
                End If

                ' The script is skipped when the snapshot already reports FolioNumber as a String
                ' column. The script itself then checks the server data_type against 'nvarchar',
                ' so an int FolioNumber is converted but an nvarchar one is not touched again.
                If DT.Columns.Contains("FolioNumber") AndAlso Not GetType(String).Equals(DT.Columns("FolioNumber").DataType) Then

                    ' SQL Server refuses ALTER COLUMN on a column that is part of an index, so the
                    ' three folio indexes are dropped first and rebuilt by the block after this
                    ' one. The sysindexes lookup is by name only, which works because each index
                    ' name embeds the table name.
                    strSQL = String.Format("if ((select top 1 data_type from INFORMATION_SCHEMA.COLUMNS where (table_name='{0}')and(column_name='{1}'))<>'nvarchar') " &
                                           "begin " &
                                           "     IF EXISTS (SELECT name FROM sysindexes WHERE name = 'idx_{0}_Serie_Folio') " &
                                           "drop index {0}.[idx_{0}_Serie_Folio];" &
                                           "     IF EXISTS (SELECT name FROM sysindexes WHERE name = 'idx_{0}_Serie_Folio_V2') " &
                                           "drop index {0}.[idx_{0}_Serie_Folio_V2];" &
                                           "     IF EXISTS (SELECT name FROM sysindexes WHERE name = 'idx_{0}_Serie_Folio_V3') " &
                                           "drop index {0}.[idx_{0}_Serie_Folio_V3];" &
                                           "     ALTER TABLE {0} ALTER COLUMN {1} nvarchar(50); " &
                                           "end", tableName, "FolioNumber")

                    SqlHelper.ExecuteNonQuery(strSQL, ConnectionString, 9999)

                End If

                ' Runs on every call that gets this far, whether or not anything changed. Each IF
                ' NOT EXISTS guards only the CREATE that follows it, so existing indexes are kept
                ' and missing ones are built, including those just dropped for the FolioNumber
                ' conversion.
                sb = New StringBuilder
                sb.AppendLine(String.Format("IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'idx_{0}_Serie_Folio')", tableName))
                ' Base index on series and folio number, the pair the other two indexes also lead
                ' with.
                sb.AppendLine(String.Format("create index [idx_{0}_Serie_Folio] ON [dbo].[{0}] ([{1}], [{2}])", tableName, "FolioSeries", "FolioNumber"))

                sb.AppendLine(String.Format("IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'idx_{0}_Serie_Folio_V2')", tableName))
                ' Seven column arguments are passed but the pattern stops at {6}. The V2 index
                ' therefore covers FolioSeries, FolioNumber, num_doc, InvoiceDate, OperationBookId
                ' and OperationId. num_doc is not among the columns checked above, so the table
                ' must already have it.
                sb.AppendLine(String.Format("create index [idx_{0}_Serie_Folio_V2] ON [dbo].[{0}] ([{1}], [{2}],[{3}],[{4}],[{5}],[{6}])", tableName, "FolioSeries", "FolioNumber", "num_doc", "InvoiceDate", "OperationBookId", "OperationId", "IsSent"))

                sb.AppendLine(String.Format("IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'idx_{0}_Serie_Folio_V3')", tableName))
                ' V3 extends the same leading columns with IsSent, codeProject and SendToHub,
                ' using nine placeholders for nine column arguments.
                sb.AppendLine(String.Format("create index [idx_{0}_Serie_Folio_V3] ON [dbo].[{0}] ([{1}], [{2}],[{3}],[{4}],[{5}],[{6}],[{7}],[{8}],[{9}])", tableName, "FolioSeries", "FolioNumber", "num_doc", "InvoiceDate", "OperationBookId", "OperationId", "IsSent", "codeProject", "SendToHub"))

                ' All three guarded creates are sent as one batch.
                SqlHelper.ExecuteNonQuery(sb.ToString, ConnectionString, 9999)
            End If
        Catch ex As Exception
            ' Throw ex passes the same exception to the caller, with its stack trace restarting at
            ' this line.
            Throw ex
        End Try

    End Function
#End Region

End Class
