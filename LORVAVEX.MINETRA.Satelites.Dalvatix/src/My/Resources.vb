' Written from the callers: the library's resources (no .resx exists), each in its plainest working form.
Namespace My.Resources
    ''' <summary>
    ''' Values are built in code on every read: text comes from literals, spreadsheets are generated
    ''' with ClosedXML, and bitmaps are created new. Callers therefore get a fresh value each time
    ''' and may change or dispose it.
    ''' </summary>
    Friend Module Resources
        Friend ReadOnly Property AssemblyName As String
            Get
                Return "LORVAVEX.MINETRA.Satelites.Dalvatix"
            End Get
        End Property

        ''' <summary>Loads SAT's list of CSD seals (a '|' separated file at @@FilePath) into SATSellos.</summary>
        Friend ReadOnly Property CertfSATBulkInsert As String
            Get
                ' The table is created only when it is absent, so repeated loads add to the
                ' existing rows. '@@FilePath' sits inside a quoted literal, so the caller must
                ' replace it in the text with a path the SQL Server can read. FIRSTROW = 2 skips
                ' the file's header line.
                Return "IF OBJECT_ID('SATSellos') IS NULL CREATE TABLE SATSellos (no_serie varchar(20), fec_inicial_cert datetime, fec_final_cert datetime, rfc varchar(13), edo_certificado varchar(1));" & vbCrLf &
                       "BULK INSERT SATSellos FROM '@@FilePath' WITH (FIELDTERMINATOR = '|', ROWTERMINATOR = '\n', FIRSTROW = 2);"
            End Get
        End Property

        ''' <summary>SAT catalogue c_Estado (Clave, Descripcion) as a spreadsheet.</summary>
        Friend ReadOnly Property Estados As Byte()
            Get
                ' Rows are split on ';' and columns on '|', and the first row becomes the header.
                ' For example, Clave and Descripcion go to A1:B1 and AGU and Aguascalientes go to
                ' A2:B2, giving 33 rows for the 32 entries.
                Return Sheet("Clave|Descripcion;AGU|Aguascalientes;BCN|Baja California;BCS|Baja California Sur;CAM|Campeche;CHP|Chiapas;CHH|Chihuahua;COA|Coahuila;COL|Colima;DIF|Ciudad de México;DUR|Durango;GUA|Guanajuato;GRO|Guerrero;HID|Hidalgo;JAL|Jalisco;MEX|Estado de México;MIC|Michoacán;MOR|Morelos;NAY|Nayarit;NLE|Nuevo León;OAX|Oaxaca;PUE|Puebla;QUE|Querétaro;ROO|Quintana Roo;SLP|San Luis Potosí;SIN|Sinaloa;SON|Sonora;TAB|Tabasco;TAM|Tamaulipas;TLA|Tlaxcala;VER|Veracruz;YUC|Yucatán;ZAC|Zacatecas")
            End Get
        End Property

        ''' <summary>SAT catalogue c_Pais (Clave, Descripcion) as a spreadsheet: North America and the main trade partners.</summary>
        Friend ReadOnly Property Paises As Byte()
            Get
                ' Same layout as Estados: a header plus 20 entries, 21 rows in all.
                Return Sheet("Clave|Descripcion;MEX|México;USA|Estados Unidos;CAN|Canadá;GTM|Guatemala;BLZ|Belice;CHN|China;JPN|Japón;KOR|Corea del Sur;DEU|Alemania;ESP|España;FRA|Francia;ITA|Italia;GBR|Reino Unido;BRA|Brasil;ARG|Argentina;CHL|Chile;COL|Colombia;PER|Perú;ECU|Ecuador;ZZZ|Otro")
            End Get
        End Property

        ''' <summary>Pending cancellation requests of book eFactCancelacion (columns as CLS_FacturasCancelacion_DAL.GetCancelacionesPendientes reads them).</summary>
        Friend ReadOnly Property SP_CancelaNet_CancelacionesPendientes As String
            Get
                ' At run time the procedure finds the active eFactCancelacion header table, quotes
                ' its name with QUOTENAME and passes the three arguments to sp_executesql as
                ' parameters. ONLYINPROCESS 0 returns every status, and any other value returns
                ' only EstatusCancelacion 1. An empty UUIDS turns its filter off; otherwise a row
                ' passes when its UUID appears anywhere in the UUIDS text, such as a
                ' comma-separated list. ISNULL turns null numeric columns into 0.
                Return "CREATE PROCEDURE usp_RPT_CANCELANET_CANCELACIONESPENDIENTES @TIPO int, @ONLYINPROCESS int, @UUIDS varchar(max) AS" & vbCrLf &
                    "BEGIN" & vbCrLf &
                    " DECLARE @tabla sysname, @sql nvarchar(max)" & vbCrLf &
                    " SELECT TOP 1 @tabla = m.TAB_ENC FROM dbCONF_BLOQ b INNER JOIN dbMAESTRA m ON b.CVE_BLOQ = m.CVE_BLOQ WHERE b.DES_BLOQ = 'eFactCancelacion' AND b.ESTATUS = 'A'" & vbCrLf &
                    " SET @sql = N'SELECT NUM_DOC,Tipo,EmailEmisor,EmailReceptor,FechaEmision,FolioSerie,FolioNumber,TipoComprobante,RFCEmisor,RFCReceptor,UUID,ISNULL(Total,0) AS Total,FechaSolicitud,FechaCancelacion,ISNULL(EstatusCancelacion,0) AS EstatusCancelacion,ISNULL(OperacionId,0) AS OperacionId,ISNULL(OperacionBookId,0) AS OperacionBookId,ISNULL(ComprobanteId,0) AS ComprobanteId,ISNULL(ComprobanteBookId,0) AS ComprobanteBookId,EmisorRazonSocial,ReceptorRazonSocial,Estatus,UsuarioEstatus FROM ' + QUOTENAME(@tabla) +" & vbCrLf &
                    "  N' WHERE NUM_DOC > 0 AND Tipo = @t AND (@p = 0 OR EstatusCancelacion = 1) AND (@u = '''' OR CHARINDEX(UUID, @u) > 0)'" & vbCrLf &
                    " EXEC sp_executesql @sql, N'@t int, @p int, @u varchar(max)', @t = @TIPO, @p = @ONLYINPROCESS, @u = @UUIDS" & vbCrLf &
                    "END"
            End Get
        End Property

        ''' <summary>Button icons (blank placeholders).</summary>
        Friend ReadOnly Property PDF As Drawing.Bitmap
            Get
                ' A new 16 by 16 bitmap is made on each read, and disposing it is up to the
                ' caller.
                Return New Drawing.Bitmap(16, 16)
            End Get
        End Property
        Friend ReadOnly Property ExportXML As Drawing.Bitmap
            Get
                Return New Drawing.Bitmap(16, 16)
            End Get
        End Property
        Friend ReadOnly Property Bitacora As Drawing.Bitmap
            Get
                Return New Drawing.Bitmap(16, 16)
            End Get
        End Property

        ''' <summary>Crystal templates of the basic invoicing reports (the Crystal stand-in reads a title line).</summary>
        Private Function Rpt(name As String) As Byte()
            ' Gives the UTF-8 bytes of one line, "Title: " plus the name followed by CR LF; the
            ' report properties below differ only in the name they pass.
            Return Text.Encoding.UTF8.GetBytes("Title: " & name & vbCrLf)
        End Function
        Friend ReadOnly Property Rpt_Fctrk_ConsecutivoFacturas05 As Byte()
            Get
                Return Rpt("Consecutivo de facturas")
            End Get
        End Property
        Friend ReadOnly Property Rpt_Fctrk_CFDsListado As Byte()
            Get
                Return Rpt("Listado de facturas")
            End Get
        End Property
        Friend ReadOnly Property Rpt_Fctrk_CFDsByClient As Byte()
            Get
                Return Rpt("Facturas por cliente")
            End Get
        End Property
        Friend ReadOnly Property Rpt_Fctrk_ProdByClient As Byte()
            Get
                Return Rpt("Productos por cliente")
            End Get
        End Property
        Friend ReadOnly Property Rpt_Fctrk_CFDsByClientMayor As Byte()
            Get
                Return Rpt("Clientes mayores")
            End Get
        End Property
        Friend ReadOnly Property Rpt_Fctrk_GetResultFile_v1_4 As Byte()
            Get
                Return Rpt("Acuse de validación")
            End Get
        End Property
        Friend ReadOnly Property Rpt_Fctrk_GetImportResult_v1_0 As Byte()
            Get
                Return Rpt("Acuse de CFD importados")
            End Get
        End Property

        ' Signature-cycle reports over the received CFDIs (#… = book tables, @CICLO/@IdCiclo = the cycle; a signature row of
        ' iFirmaDelDocumento is IdCiclo, IdDocumento, IdGrupo, IdUsuario, Fecha).
        Private Const FirmaCols As String = "SELECT r.NUM_DOC AS IdDocumento, r.EmisorRFC, r.EmisorName, r.FolioSeries, r.FolioNumber, r.InvoiceDate, r.Total, r.UUID"
        Private Const Mes As String = " WHERE r.NUM_DOC > 0 AND YEAR(r.InvoiceDate) = @ANIO AND MONTH(r.InvoiceDate) = @MES"
        Friend ReadOnly Property FirmasDeFacturasRecibidas As String
            Get
                ' Returns one row per received document of the month. Firmas counts that
                ' document's signatures in the cycle, and FirmasRequeridas counts the cycle's
                ' signing groups, the same value on every row. This query binds @IdCiclo where the
                ' others use @CICLO. The LEFT JOIN keeps documents without an operation type,
                ' whose TipoOperacion is then null.
                Return FirmaCols & ", o.Descripcion AS TipoOperacion, (SELECT COUNT(*) FROM #FirmasDelDocumento f WHERE f.IdCiclo = @IdCiclo AND f.IdDocumento = r.NUM_DOC) AS Firmas," &
                    " (SELECT COUNT(*) FROM #GruposFirmantes g WHERE g.CicloId = @IdCiclo) AS FirmasRequeridas FROM #ComprobantesRecibidos r LEFT JOIN #TiposDeOperacion o ON o.NUM_DOC = r.OperationType" & Mes
            End Get
        End Property
        Friend ReadOnly Property FirmasDeFacturasGenerales As String
            Get
                ' The inner join gives one row per signature, and documents without signatures
                ' drop out. The group is left-joined, so a signature whose group is not found
                ' keeps a null Grupo.
                Return FirmaCols & ", g.Nombre AS Grupo, f.IdUsuario, f.Fecha AS FechaFirma FROM #ComprobantesRecibidos r INNER JOIN #FirmasDelDocumento f ON f.IdDocumento = r.NUM_DOC AND f.IdCiclo = @CICLO" &
                    " LEFT JOIN #GruposFirmantes g ON g.NUM_DOC = f.IdGrupo" & Mes
            End Get
        End Property
        Friend ReadOnly Property FirmasDeFacturasFirmadas As String
            Get
                ' Lists only signatures made by users whose Iniciales equal @INICIALES.
                Return FirmaCols & ", f.Fecha AS FechaFirma FROM #ComprobantesRecibidos r INNER JOIN #FirmasDelDocumento f ON f.IdDocumento = r.NUM_DOC AND f.IdCiclo = @CICLO" &
                    " INNER JOIN #UsuariosFirmantes u ON u.IdUsuario = f.IdUsuario" & Mes & " AND u.Iniciales = @INICIALES"
            End Get
        End Property
        Friend ReadOnly Property FirmasDeFacturasPorFirmar As String
            Get
                ' Pairs each document of the month with every group of the @INICIALES user in
                ' cycle @CICLO, and keeps the pairs that group has not yet signed. A document
                ' pending for two of the user's groups appears twice.
                Return FirmaCols & ", g.Nombre AS Grupo FROM #ComprobantesRecibidos r CROSS JOIN #UsuariosFirmantes u INNER JOIN #GruposFirmantes g ON g.NUM_DOC = u.IdGrupo" &
                    " INNER JOIN #Ciclos ci ON ci.NUM_DOC = g.CicloId AND ci.NUM_DOC = @CICLO" & Mes & " AND u.Iniciales = @INICIALES" &
                    " AND NOT EXISTS (SELECT 1 FROM #FirmasDelDocumento f WHERE f.IdCiclo = @CICLO AND f.IdDocumento = r.NUM_DOC AND f.IdGrupo = g.NUM_DOC)"
            End Get
        End Property

        Private Function Sheet(rows As String) As Byte()
            ' ToArray copies the bytes before the Using block disposes the workbook and the
            ' stream.
            Using wb As New ClosedXML.Excel.XLWorkbook(), ms As New IO.MemoryStream()
                Dim ws = wb.Worksheets.Add("Hoja1")
                Dim r As Integer = 1
                For Each line In rows.Split(";"c)
                    ' Every row needs a '|', since a row without one has no c(1) and throws.
                    Dim c = line.Split("|"c)
                    ws.Cell(r, 1).Value = c(0) : ws.Cell(r, 2).Value = c(1)
                    r += 1
                Next
                wb.SaveAs(ms)
                Return ms.ToArray()
            End Using
        End Function
    End Module
End Namespace
