' Written from the callers (CLS_BasicReportsBAL): the SQL of the basic invoicing reports over the issued CFDI
' books (eFact_Cfds*), the procedures of the validation/import receipts, and the cube layouts shipped in the assembly.
Imports LORVAVEX.PROCNASA.DataAccess

Namespace DataLayer
    Public Class CLS_BasicReportsDAO
        Inherits CLS_BaseDataObject

        ''' <summary>The issued CFDIs of every CFDI book as one derived table c.</summary>
        Private Shared Function Cfds() As String
            ' Cfds is Shared, so it makes a fresh DAO to run the lookup. Every report script calls
            ' Cfds, so building any script runs this query against the database.
            Dim dao As New CLS_BasicReportsDAO
            Dim t = dao.ExecuteDatatable("SELECT m.TAB_ENC FROM dbCONF_BLOQ b INNER JOIN dbMAESTRA m ON b.CVE_BLOQ = m.CVE_BLOQ WHERE b.DES_BLOQ LIKE 'eFact_Cfds%' AND b.ESTATUS = 'A'")
            ' Each active book adds one SELECT with the same fourteen columns in the same order,
            ' as UNION ALL requires. For example, tables A and B give "(SELECT … FROM [A] WHERE
            ' NUM_DOC > 0 UNION ALL SELECT … FROM [B] WHERE NUM_DOC > 0) c".
            Dim parts = t.AsEnumerable().Select(Function(r) "SELECT NUM_DOC, FolioSeries, FolioNumber, InvoiceDate, ReceptorRFC, ReceptorName, SubTotal, IVA, Total, Moneda, UUID, IsCancelled, OperationId, OperationBookId FROM [" & r(0).ToString().Trim() & "] WHERE NUM_DOC > 0").ToList()
            ' With no active book the derived table would be an empty "()" and the SQL would not
            ' parse. So no script can be built, and the caller gets this exception instead.
            If parts.Count = 0 Then Throw New Exception("No existe ningún book de CFDIs (eFact_Cfds).")
            Return "(" & String.Join(" UNION ALL ", parts) & ") c"
        End Function

        Private Shared ReadOnly Periodo As String = " WHERE c.InvoiceDate >= @PINITIALDATE AND c.InvoiceDate <= @PFINALDATE"

        Public Shared Function GetBasicReportInvoicesConsecutiveScript() As String
            ' This script has its own parameter names, @FECHAINICIAL and @FECHAFINAL, not the
            ' Periodo ones. It keeps cancelled invoices and orders by series and number, so the
            ' folio sequence reads without gaps from cancellations.
            Return "SELECT c.FolioSeries AS Serie, c.FolioNumber AS Folio, c.InvoiceDate AS Fecha, c.ReceptorRFC, c.ReceptorName, c.Total, c.IsCancelled AS Cancelada, c.UUID FROM " & Cfds() &
                " WHERE c.InvoiceDate >= @FECHAINICIAL AND c.InvoiceDate <= @FECHAFINAL ORDER BY c.FolioSeries, c.FolioNumber"
        End Function

        Public Shared Function GetBasicReportScript() As String
            Return "SELECT c.FolioSeries AS Serie, c.FolioNumber AS Folio, c.InvoiceDate AS Fecha, c.ReceptorRFC, c.ReceptorName, c.SubTotal, c.IVA, c.Total, c.Moneda, c.IsCancelled AS Cancelada, c.UUID FROM " & Cfds() & Periodo & " ORDER BY c.InvoiceDate"
        End Function

        Public Shared Function GetBasicReportByClientScript() As String
            ' Only non-cancelled invoices of the one receptor bound to @PRFCCLIENTE, inside the
            ' period.
            Return "SELECT c.ReceptorRFC, c.ReceptorName, c.FolioSeries AS Serie, c.FolioNumber AS Folio, c.InvoiceDate AS Fecha, c.SubTotal, c.IVA, c.Total, c.UUID FROM " & Cfds() & Periodo &
                " AND c.ReceptorRFC = @PRFCCLIENTE AND c.IsCancelled = 0 ORDER BY c.InvoiceDate"
        End Function

        Public Shared Function GetBasicReportByClienteMayorScript() As String
            ' Groups by RFC and name together, so one RFC stored under two different names yields
            ' two rows. The biggest total comes first.
            Return "SELECT c.ReceptorRFC, c.ReceptorName, COUNT(*) AS Facturas, SUM(c.SubTotal) AS SubTotal, SUM(c.IVA) AS IVA, SUM(c.Total) AS Total FROM " & Cfds() & Periodo &
                " AND c.IsCancelled = 0 GROUP BY c.ReceptorRFC, c.ReceptorName ORDER BY SUM(c.Total) DESC"
        End Function

        ''' <summary>Lines of the operations behind the invoices (detail tables of the series' operation books), summed by client and product.</summary>
        Public Shared Function GetBasicReportProdByClientScript() As String
            Dim dao As New CLS_BasicReportsDAO
            ' Only books whose description matches the pattern, are active and have a detail table
            ' take part.
            Dim t = dao.ExecuteDatatable("SELECT b.CVE_BLOQ, m.TAB_DET FROM dbCONF_BLOQ b INNER JOIN dbMAESTRA m ON b.CVE_BLOQ = m.CVE_BLOQ WHERE b.DES_BLOQ LIKE 'eFact_S%09' AND b.ESTATUS = 'A' AND m.TAB_DET IS NOT NULL")
            ' Each detail table is tagged with its own CVE_BLOQ as BookId. Lines of different
            ' books that share a NUM_DOC stay apart in the join below.
            Dim lines = t.AsEnumerable().Select(Function(r) "SELECT " & CInt(r(0)) & " AS BookId, NUM_DOC, Identificacion, Descripcion, Cantidad, Importe FROM [" & r(1).ToString().Trim() & "]").ToList()
            ' With no matching book, a single placeholder row keeps the INNER JOIN valid SQL. It
            ' matches only invoices whose OperationBookId and OperationId are both 0.
            If lines.Count = 0 Then lines.Add("SELECT 0 AS BookId, 0 AS NUM_DOC, '' AS Identificacion, '' AS Descripcion, 0 AS Cantidad, 0 AS Importe")
            ' Each invoice joins to the lines of its operation: book through OperationBookId,
            ' document through OperationId. The period filter applies after the join, and
            ' quantities and amounts are summed per client and product.
            Return "SELECT c.ReceptorRFC, c.ReceptorName, d.Identificacion, d.Descripcion, SUM(d.Cantidad) AS Cantidad, SUM(d.Importe) AS Importe FROM " & Cfds() &
                " INNER JOIN (" & String.Join(" UNION ALL ", lines) & ") d ON d.BookId = c.OperationBookId AND d.NUM_DOC = c.OperationId" & Periodo &
                " AND c.IsCancelled = 0 GROUP BY c.ReceptorRFC, c.ReceptorName, d.Identificacion, d.Descripcion ORDER BY c.ReceptorName, d.Descripcion"
        End Function

        ''' <summary>Source of the invoice cubes: the active invoices with year and month.</summary>
        Public Shared Function GetBasicReportCFDsActvs() As String
            ' YEAR and MONTH give the cubes their grouping keys; Mes runs 1 to 12. Cancelled
            ' invoices are excluded.
            Return "SELECT c.FolioSeries AS Serie, c.FolioNumber AS Folio, c.InvoiceDate AS Fecha, YEAR(c.InvoiceDate) AS Anio, MONTH(c.InvoiceDate) AS Mes, c.ReceptorRFC, c.ReceptorName, c.SubTotal, c.IVA, c.Total FROM " & Cfds() & Periodo & " AND c.IsCancelled = 0"
        End Function

        ''' <summary>Creates a procedure over the received-CFDI book unless it exists; body gets the book's table as @t.</summary>
        Private Shared Sub VerifyProcedure(name As String, params As String, body As String, paramDecl As String, paramPass As String)
            ' The check is by name only, so an existing procedure keeps its old body even if the
            ' text built here changes. The procedure has to be dropped for a new body to take
            ' effect.
            If SqlHelper.StoreProcedureExists(name) Then Exit Sub
            ' The created procedure looks up the table of the active eFact_ReceivedCFD book each
            ' time it runs, not when it is created. The body's quotes are doubled so it fits in
            ' the N'…' literal. "#t" becomes QUOTENAME(@t), and paramPass forwards the procedure's
            ' parameters to sp_executesql under the short names in paramDecl. Creation uses the
            ' system connection string, not the instance's.
            SqlHelper.ExecuteNonQuery("CREATE PROCEDURE " & name & " " & params & " AS" & vbCrLf & "BEGIN" & vbCrLf &
                " DECLARE @t sysname, @sql nvarchar(max)" & vbCrLf &
                " SELECT TOP 1 @t = m.TAB_ENC FROM dbCONF_BLOQ b INNER JOIN dbMAESTRA m ON b.CVE_BLOQ = m.CVE_BLOQ WHERE b.DES_BLOQ = 'eFact_ReceivedCFD' AND b.ESTATUS = 'A'" & vbCrLf &
                " SET @sql = N'" & body.Replace("'", "''") & "'" & vbCrLf &
                " SET @sql = REPLACE(@sql, N'#t', QUOTENAME(@t))" & vbCrLf &
                " EXEC sp_executesql @sql, N'" & paramDecl & "', " & paramPass & vbCrLf & "END", LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString)
        End Sub

        ''' <summary>Validation receipt: the received CFDI of that issuer and UUID, and whether certificate, subtotal and VAT agree.</summary>
        Public Shared Sub VerifiySPGetResultFile()
            ' Each check is an exact equality, for example a stored SubTotal of 100.00 against
            ' @SUBTOTAL 100.000001 gives 'NO COINCIDE' at six decimals. A NULL stored value also
            ' falls to 'NO COINCIDE', since NULL = x is not true.
            VerifyProcedure("SP_Fctrk_GetResultFile", "@RFCEMISOR varchar(13), @UUID varchar(40), @CERTIFICADO varchar(20), @SUBTOTAL decimal(18,6), @IVA decimal(18,6)",
                "SELECT EmisorRFC, EmisorName, ReceptorRFC, ReceptorName, FolioSeries, FolioNumber, InvoiceDate, FechaTimbrado, UUID, CertificateSerialNumber, SubTotal, IVA, Total, " &
                "CASE WHEN CertificateSerialNumber = @c THEN 'OK' ELSE 'NO COINCIDE' END AS Certificado, CASE WHEN SubTotal = @s THEN 'OK' ELSE 'NO COINCIDE' END AS ValidaSubTotal, " &
                "CASE WHEN IVA = @i THEN 'OK' ELSE 'NO COINCIDE' END AS ValidaIva FROM #t WHERE NUM_DOC > 0 AND EmisorRFC = @r AND UUID = @u",
                "@r varchar(13), @u varchar(40), @c varchar(20), @s decimal(18,6), @i decimal(18,6)", "@r = @RFCEMISOR, @u = @UUID, @c = @CERTIFICADO, @s = @SUBTOTAL, @i = @IVA")
        End Sub

        ''' <summary>Import receipt: the received CFDI of that issuer and UUID as it was stored.</summary>
        Public Shared Sub VerifiySPGetImportResult()
            ' Same lookup by issuer RFC and UUID as the validation receipt, with no comparisons.
            ' FHA_ALTA is returned as FechaImportacion.
            VerifyProcedure("SP_Fctrk_GetImportResult", "@RFCEMISOR varchar(13), @UUID varchar(40)",
                "SELECT EmisorRFC, EmisorName, ReceptorRFC, ReceptorName, FolioSeries, FolioNumber, InvoiceDate, FechaTimbrado, UUID, SubTotal, IVA, Total, FHA_ALTA AS FechaImportacion FROM #t WHERE NUM_DOC > 0 AND EmisorRFC = @r AND UUID = @u",
                "@r varchar(13), @u varchar(40)", "@r = @RFCEMISOR, @u = @UUID")
        End Sub

        Public Function VerifyGetCFDIProcedure() As Boolean
            VerifiySPGetResultFile()
            ' Reports whether the procedure exists after the create attempt, whether it was just
            ' made or was already there.
            Return SqlHelper.StoreProcedureExists("SP_Fctrk_GetResultFile")
        End Function

        Public Function VerifyGetCFDIRecibidoProcedure() As Boolean
            VerifiySPGetImportResult()
            Return SqlHelper.StoreProcedureExists("SP_Fctrk_GetImportResult")
        End Function
    End Class

    Public Class CLS_ReflectionDAO
        ''' <summary>The bytes of a file embedded in this assembly (Layouts), found by its file name.</summary>
        Public Shared Function LoadEmbeddedFileResource(fileName As String) As Byte()
            Dim asm = GetType(CLS_ReflectionDAO).Assembly
            ' Manifest resource names carry a namespace prefix, so the file is matched by suffix,
            ' ignoring case. The first match wins, so "a.xml" would also match a resource ending
            ' in "data.xml".
            Dim name = asm.GetManifestResourceNames().FirstOrDefault(Function(n) n.EndsWith(fileName, StringComparison.OrdinalIgnoreCase))
            If name Is Nothing Then Throw New Exception("No existe el recurso " & fileName)
            ' The whole resource is copied into memory, and the Using block disposes both streams.
            Using s = asm.GetManifestResourceStream(name), ms As New IO.MemoryStream()
                s.CopyTo(ms)
                Return ms.ToArray()
            End Using
        End Function
    End Class
End Namespace
