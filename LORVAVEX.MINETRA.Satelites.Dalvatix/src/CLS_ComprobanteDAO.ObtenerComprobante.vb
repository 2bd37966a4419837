' Reads stored comprobante records from the database and maps them into CLS_ComprobanteInfo
' objects. GetComprobante(DataRow) is the single mapper that every lookup ends in. The lookups by
' series and operation, series and folio, UUID and control number first read dbconf_bloq joined to
' dbmaestra to find the active blocks whose des_bloq starts with eFact_Cfds. They then build one
' UNION ALL query over each block's tab_enc table, using GetComprobanteFieldList(False) and the
' same filter, and map the first returned row. GetComprobanteByBookIdNum_Doc instead reads a
' single dbENC table chosen by the book id, and the overload taking a CLS_ComprobanteInfo relies
' on GetComprobanteAsTable.
Imports System.Text
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.Core.Utils
Imports System.Xml.Serialization
Imports LORVAVEX.MINETRA.Core
Imports LORVAVEX.SAT

Partial Public Class CLS_ComprobanteDAO
    Inherits CLS_BaseDataObject


    ''' <summary>
    ''' Every column read without a Columns.Contains check must exist in the row's table, or the
    ''' indexer throws. Only FechaActualizacionSAT, EstatusSAT, EstatusRelacion, Sucursal and
    ''' LugarExpedicion may be absent. When an IsDBNull-guarded column is null, the property keeps
    ''' its default. Text columns go through ToString, which turns DBNull into an empty string.
    ''' </summary>
    Public Function GetComprobante(ByVal Row As DataRow) As CLS_ComprobanteInfo
        Try
            Dim Info As New CLS_ComprobanteInfo
            ' num_doc is the record key. Every lookup below filters on num_doc > 0, so mapped rows
            ' carry a positive Id.
            Info.Id = Row("num_doc")
            If Not IsDBNull(Row("cve_bloq")) Then
                Info.ComprobanteBookId = Row("cve_bloq")
            End If
            Info.Version = Row("version").ToString()
            Info.FolioApprovalNumber = Row("FolioApprovalNumber")
            Info.FolioApprovalYear = Row("FolioApprovalYear")
            Info.FolioSeries = Row("FolioSeries").ToString()
            If Not IsDBNull(Row("FolioNumber")) Then
                Info.FolioNumber = Row("FolioNumber")
            End If
            Info.CertificateSerialNumber = Row("CertificateSerialNumber").ToString()
            Info.OriginalString = Row("OriginalString").ToString()
            Info.DigitalSeal = Row("DigitalSeal").ToString()
            Info.CFDXML = Row("CFDXML").ToString().Trim()
            ' After trimming, one leading '?' is removed, so "?<x/>" becomes "<x/>". Only a single
            ' character is dropped, so "??<x/>" still keeps one '?'.
            If Info.CFDXML.StartsWith("?") Then Info.CFDXML = Info.CFDXML.Remove(0, 1)
            Info.InvoiceDate = Row("InvoiceDate")
            Info.CreatedOn = Row("fha_alta")
            Info.OperationType = Row("OperationType")
            Info.SerieId = Row("SerieId")
            If Not IsDBNull(Row("OperationBookId")) Then
                Info.OperationBookId = Row("OperationBookId")
            End If
            Info.OperationId = Row("OperationId")
            If Not IsDBNull(Row("IsSent")) Then Info.IsSent = Row("IsSent")
            Info.Email = Row("Email").ToString()
            Info.IsCancelled = Row("IsCancelled")
            ' IIf evaluates both branches, but each is only a column read. A DBNull column
            ' therefore assigns Nothing to CancelledOn.
            Info.CancelledOn = IIf(Not IsDBNull(Row("CancelledOn")), Row("CancelledOn"), Nothing)
            If Not IsDBNull(Row("IsCancelledSAT")) Then Info.isCancelledSAT = Row("IsCancelledSAT")
            ' The date is copied only when it is non-null, parses as a date and is strictly later
            ' than 1900-01-01. A stored 1900-01-01 therefore leaves CancelledOnSAT at its default.
            If Not IsDBNull(Row("CancelledOnSAT")) AndAlso IsDate(Row("CancelledOnSAT")) AndAlso Row("CancelledOnSAT") > CDate("1900-01-01") Then
                Info.CancelledOnSAT = Row("CancelledOnSAT")
            End If
            ' A null flag becomes False. CBool converts the Object that IIf returns.
            Info.IsProgramado = CBool(IIf(Not IsDBNull(Row("IsProgramado")), Row("IsProgramado"), False))
            Info.IsPaid = CBool(IIf(Not IsDBNull(Row("IsPaid")), Row("IsPaid"), False))
            ' Follows the same rule as CancelledOnSAT: null, non-date or not-after-1900-01-01
            ' values leave PaidOn unset.
            If Not IsDBNull(Row("PaidOn")) AndAlso IsDate(Row("PaidOn")) AndAlso Row("PaidOn") > CDate("1900-01-01") Then
                Info.PaidOn = Row("PaidOn")
            End If
            '### INFO DE TABLA MAESTRA (dbmaestra)
            Info.NumeroControl = Row("NoControl").ToString()
            ' These columns come from the dbmaestra fields that GetComprobanteFieldList selects. A
            ' DBNull value maps to an empty string.
            Info.ReceptorRfc = Row("ReceptorRfc").ToString()
            Info.ReceptorName = Row("ReceptorName").ToString()
            Info.SubTotal = Row("SubTotal")
            Info.Iva = Row("IVA")
            If Not IsDBNull(Row("IvaRetenido")) Then
                Info.IvaRetenido = Row("IvaRetenido")
            End If
            If Not IsDBNull(Row("IsrRetenido")) Then
                Info.IsrRetenido = Row("IsrRetenido")
            End If
            Info.Total = Row("Total")
            ' The stored UUID is trimmed here. GetComprobanteByUUID compares the caller's value
            ' untrimmed against the column.
            Info.UUID = Row("UUID").ToString().Trim()
            If Not IsDBNull(Row("FechaTimbrado")) Then
                Info.FechaTimbrado = Row("FechaTimbrado")
            End If
            Info.EmisorClave = Row("EmisorClave").ToString().Trim()
            Info.EmisorRFC = Row("EmisorRFC").ToString().Trim()
            Info.EmisorName = Row("EmisorName").ToString().Trim()
            ' Currency normalisation: an empty or null value, or exactly "PESOS", becomes "MXN".
            ' Any other value, e.g. "USD", is kept unchanged.
            Info.Moneda = IIf(String.IsNullOrEmpty(Row("Moneda").ToString) OrElse (Row("Moneda").ToString = "PESOS"), "MXN", Row("Moneda").ToString())
            If Not IsDBNull(Row("Paridad")) Then
                Info.Paridad = Row("Paridad")
            End If
            If Not IsDBNull(Row("Departamento")) Then
                Info.Departamento = Row("Departamento")
            End If
            '### INFO DE GUARDATA
            If Not IsDBNull(Row("IsInGuardata")) Then
                Info.IsInGuardata = Row("IsInGuardata")
            End If
            If Not IsDBNull(Row("IsValid")) Then
                Info.IsValid = Row("IsValid")
            End If
            If Not IsDBNull(Row("IsCancelledInGuardata")) Then
                Info.IsCancelledInGuardata = Row("IsCancelledInGuardata")
            End If
            If Not IsDBNull(Row("PDFFile")) Then
                Info.PDFFile = Row("PDFFile")
            End If

            If Not IsDBNull(Row("ClaveCliente")) Then
                Info.ClaveCliente = Row("ClaveCliente")
            End If
            If Not IsDBNull(Row("AcuseCancelado")) Then
                Info.AcuseCancelado = Row("AcuseCancelado")
            End If
            If Not IsDBNull(Row("PSECFDI")) Then
                Info.PSECFDI = Row("PSECFDI").ToString()
            End If
            If Not IsDBNull(Row("TotalEnLetras")) Then
                Info.TotalEnLetras = Row("TotalEnLetras").ToString()
            End If
            If Not IsDBNull(Row("CertificadoSAT")) Then
                Info.CertificadoSAT = Row("CertificadoSAT").ToString()
            End If
            If Not IsDBNull(Row("TimbreDigital")) Then
                Info.TimbreDigital = Row("TimbreDigital").ToString()
            End If


            ' These five columns are checked with Columns.Contains first. A row whose table lacks
            ' them still maps, and those properties keep their defaults.
            If Row.Table.Columns.Contains("FechaActualizacionSAT") Then
                If (Not IsDBNull(Row("FechaActualizacionSAT"))) Then
                    Info.FechaActualizacionSAT = Row("FechaActualizacionSAT")
                End If
            End If
            If Row.Table.Columns.Contains("EstatusSAT") Then
                If (Not IsDBNull(Row("EstatusSAT"))) Then
                    Info.EstatusSAT = Row("EstatusSAT")
                End If
            End If
            If Row.Table.Columns.Contains("EstatusRelacion") Then
                If (Not IsDBNull(Row("EstatusRelacion"))) Then
                    Info.EstatusRelacion = Row("EstatusRelacion")
                End If
            End If
            If Row.Table.Columns.Contains("Sucursal") Then
                If (Not IsDBNull(Row("Sucursal"))) Then
                    Info.Sucursal = Row("Sucursal")
                End If
            End If
            If Row.Table.Columns.Contains("LugarExpedicion") Then
                If (Not IsDBNull(Row("LugarExpedicion"))) Then
                    Info.LugarExpedicion = Row("LugarExpedicion")
                End If
            End If
            If Not IsDBNull(Row("EstadoPagado")) Then
                Info.EstadoPagado = Row("EstadoPagado")
            End If
            If Not IsDBNull(Row("EstatusCancelacion")) Then
                ' The stored number is cast to eEstatusCancelacion. CType does not check that the
                ' number is a defined member of the enum.
                Info.EstatusCancelacion = CType(Row("EstatusCancelacion"), CLS_ComprobanteInfo.eEstatusCancelacion)
            End If
            If Not IsDBNull(Row("PSECFDICAN")) Then
                Info.PSECFDICAN = Row("PSECFDICAN")
            End If
            If Not IsDBNull(Row("FolioCancelacion")) Then
                Info.FolioCancelacion = Row("FolioCancelacion")
            End If
            If Not IsDBNull(Row("IDCliente")) Then
                Info.IDCliente = Row("IDCliente")
            End If

            If Not IsDBNull(Row("AgrupacionId")) Then
                Info.AgrupacionId = Row("AgrupacionId")
            End If


            If Not IsDBNull(Row("NoDeOrden")) Then
                Info.NumeroOrden = Row("NoDeOrden")
            End If

            If Not IsDBNull(Row("NoRemision")) Then
                Info.NumeroRemision = Row("NoRemision")
            End If


            Return Info
        Catch ex As Exception
            ' Any mapping failure, such as a missing column or an invalid cast, propagates to the
            ' caller. The lookups below wrap it with their own method name.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when GetComprobanteAsTable yields no rows. Otherwise it maps row 0 and
    ''' overwrites ComprobanteBookId with the caller's value, so the result reports the book the
    ''' caller asked for even if cve_bloq was null or different.
    ''' </summary>
    Public Function GetComprobante(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As CLS_ComprobanteInfo
        Dim Info As CLS_ComprobanteInfo = Nothing
        Try
            Dim Source As DataTable = GetComprobanteAsTable(ComprobanteInfo)
            If Not Source Is Nothing AndAlso Source.Rows.Count > 0 Then
                Dim Row As DataRow = Source.Rows(0)
                Info = GetComprobante(Row)
                Info.ComprobanteBookId = ComprobanteInfo.ComprobanteBookId
            End If
            Return Info
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Searches every active eFact_Cfds block for a record with the given series and operation id.
    ''' A null SerieName or an OperationId of zero or less throws. If no block has a table or no
    ''' record matches, the result is Nothing.
    ''' </summary>
    Public Function GetComprobante(ByVal SerieName As String, ByVal OperationId As Integer) As CLS_ComprobanteInfo
        Dim Info As CLS_ComprobanteInfo = Nothing
        Try
            If Not (SerieName Is Nothing OrElse OperationId <= 0) Then
                ' The left outer join returns blocks with no dbmaestra entry with a null tab_enc.
                ' The loop skips those blocks.
                Dim SQL As String = "select b.des_bloq, m.tab_enc from dbconf_bloq b left outer join dbmaestra m on (b.cve_bloq = m.cve_bloq) where b.des_bloq like 'eFact_Cfds%' and b.estatus = 'A' order by b.cve_bloq desc"
                Dim Data As DataTable = SqlHelper.ExecuteDatatable(SQL, CLS_BaseDataObject.ConnectionString, 90)
                Dim UnionQuery As New StringBuilder
                If Not Data Is Nothing AndAlso Data.Rows.Count > 0 Then
                    For Each Row As DataRow In Data.Rows
                        If Not String.IsNullOrEmpty(Row("tab_enc").ToString()) Then
                            ' "union all" is written before each subquery except the first, by
                            ' checking whether the builder already has text.
                            If Not String.IsNullOrEmpty(UnionQuery.ToString().Trim()) Then UnionQuery.AppendLine("union all ")
                            ' For example, SerieName "A'B" and OperationId 42 produce "where
                            ' IsNull(FolioSeries,'') = 'A''B' and OperationId = '42' and num_doc >
                            ' 0". The IsNull means an empty SerieName matches rows whose series is
                            ' null.
                            UnionQuery.AppendLine(String.Format("select {0} from {1} where IsNull({2},'') = '{3}' and {4} = '{5}' and num_doc > 0", _
                                GetComprobanteFieldList(False),
                                Row("tab_enc").ToString().Trim(),
                                "FolioSeries",
                                SerieName.Replace("'", "''"),
                                "OperationId",
                                OperationId))
                        End If
                    Next
                End If
                ' When no block supplied a table name the builder is empty. No second query runs
                ' and Info stays Nothing.
                If Not String.IsNullOrEmpty(UnionQuery.ToString().Trim()) Then
                    Dim Source As DataTable = SqlHelper.ExecuteDatatable(UnionQuery.ToString(), CLS_BaseDataObject.ConnectionString, 90)
                    If Not Source Is Nothing AndAlso Source.Rows.Count > 0 Then
                        ' The combined query has no ORDER BY. Rows(0) is whichever matching row
                        ' the server returns first.
                        Info = GetComprobante(Source.Rows(0))
                    End If
                End If
            Else
                ' This throw happens inside the Try, so the Catch below rewraps it. The caller
                ' sees "CLS_ComprobanteDAO.GetComprobante: No recibí los parámetros necesarios
                ' para ejecutar esta función".
                Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función")
            End If
        Catch ex As Exception
            ' Only the message survives. The new Exception carries neither the original type nor
            ' an inner exception.
            Dim Msg As String = String.Format("CLS_ComprobanteDAO.GetComprobante: {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
        Return Info
    End Function

    ''' <summary>
    ''' Reads one record directly from the dbENC table for the given book. BookId must consist only
    ''' of digits and must be greater than zero, and Num_Doc must not be Nothing. Otherwise a
    ''' wrapped exception is thrown.
    ''' </summary>
    Public Function GetComprobanteByBookIdNum_Doc(ByVal Num_Doc As String, ByVal BookId As String) As CLS_ComprobanteInfo
        Dim Info As CLS_ComprobanteInfo = Nothing
        Try
            ' OrElse short-circuits, so the late-bound BookId <= 0 comparison runs only after the
            ' regex has confirmed digits. "0" and "000" are rejected.
            If Not (Num_Doc Is Nothing OrElse BookId Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(BookId, "\A[0-9]+\z") OrElse BookId <= 0) Then
                ' For example, BookId "12" and Num_Doc "500" query "select * from dbENC12 where
                ' num_doc = '500' and num_doc > 0". Using select * returns every column of that
                ' table to the mapper.
                Dim SQL As String = String.Format("select * from dbENC{0} where {1} = '{2}' and {1} > 0", BookId, "num_doc", Num_Doc.Replace("'", "''"))
                Dim Data As DataTable = SqlHelper.ExecuteDatatable(SQL, CLS_BaseDataObject.ConnectionString, 90)
                If Not Data Is Nothing AndAlso Data.Rows.Count > 0 Then
                    Info = GetComprobante(Data.Rows(0))
                End If
            Else
                Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función")
            End If
        Catch ex As Exception
            Dim Msg As String = String.Format("CLS_ComprobanteDAO.GetComprobante: {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
        Return Info
    End Function

    ''' <summary>
    ''' Works like the two-argument overload, but limits the search to the newest MesesConsulta
    ''' active blocks. It also excludes blocks whose des_bloq sorts after the current month's name.
    ''' </summary>
    Public Function GetComprobante(ByVal SerieName As String, ByVal OperationId As Integer, ByVal MesesConsulta As Integer) As CLS_ComprobanteInfo
        Dim Info As CLS_ComprobanteInfo = Nothing
        Try
            If Not (SerieName Is Nothing OrElse OperationId <= 0) Then
                'Optimo de consulta
                Dim Info_Folio As String = String.Format("eFact_Cfds{0}{1}", Now.Year.ToString("0000"), Now.Month.ToString("00"))
                ' MesesConsulta goes straight into top(). A value of 0 returns no blocks, so Info
                ' stays Nothing.
                Dim SQL As String = String.Format("select top({0}) b.des_bloq, m.tab_enc from dbconf_bloq b left outer join dbmaestra m on (b.cve_bloq = m.cve_bloq) where b.des_bloq <= '{1}' and b.des_bloq like 'eFact_Cfds%' and b.estatus = 'A' order by b.cve_bloq desc", MesesConsulta, Info_Folio)
                Dim Data As DataTable = SqlHelper.ExecuteDatatable(SQL, CLS_BaseDataObject.ConnectionString, 90)
                Dim UnionQuery As New StringBuilder
                If Not Data Is Nothing AndAlso Data.Rows.Count > 0 Then
                    For Each Row As DataRow In Data.Rows
                        If Not String.IsNullOrEmpty(Row("tab_enc").ToString()) Then
                            If Not String.IsNullOrEmpty(UnionQuery.ToString().Trim()) Then UnionQuery.AppendLine("union all ")
                            ' Unlike the two-argument overload, FolioSeries is compared without
                            ' IsNull. A row with a null series never matches, even when SerieName
                            ' is empty.
                            UnionQuery.AppendLine(String.Format("select {0} from {1} where {2} = '{3}' and {4} = '{5}' and num_doc > 0", _
                                GetComprobanteFieldList(False),
                                Row("tab_enc").ToString().Trim(),
                                "FolioSeries",
                                SerieName.Replace("'", "''"),
                                "OperationId",
                                OperationId))
                        End If
                    Next
                End If
                If Not String.IsNullOrEmpty(UnionQuery.ToString().Trim()) Then
                    Dim Source As DataTable = SqlHelper.ExecuteDatatable(UnionQuery.ToString(), CLS_BaseDataObject.ConnectionString, 90)
                    If Not Source Is Nothing AndAlso Source.Rows.Count > 0 Then
                        Info = GetComprobante(Source.Rows(0))
                    End If
                End If

            Else
                Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función")
            End If
        Catch ex As Exception
            Dim Msg As String = String.Format("CLS_ComprobanteDAO.GetComprobante: {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
        Return Info
    End Function

    ''' <summary>
    ''' Finds a record by series and folio number across every active eFact_Cfds block. Only
    ''' SerieName is required to be non-null. This overload and the two below pass no third argument
    ''' to ExecuteDatatable.
    ''' </summary>
    Public Function GetComprobanteBySerieFolio(ByVal SerieName As String, ByVal FolioNumber As String) As CLS_ComprobanteInfo
        Dim Info As CLS_ComprobanteInfo = Nothing
        Try
            If Not (SerieName Is Nothing) Then
                Dim SQL As String = "select b.des_bloq, m.tab_enc from dbconf_bloq b left outer join dbmaestra m on (b.cve_bloq = m.cve_bloq) where b.des_bloq like 'eFact_Cfds%' and b.estatus = 'A' order by b.cve_bloq desc"
                Dim Data As DataTable = SqlHelper.ExecuteDatatable(SQL, CLS_BaseDataObject.ConnectionString)
                Dim UnionQuery As New StringBuilder
                If Not Data Is Nothing AndAlso Data.Rows.Count > 0 Then
                    For Each Row As DataRow In Data.Rows
                        If Not String.IsNullOrEmpty(Row("tab_enc").ToString()) Then
                            If Not String.IsNullOrEmpty(UnionQuery.ToString().Trim()) Then UnionQuery.AppendLine("union all ")
                            ' The folio is compared as text after converting null to 0. For
                            ' example, SerieName "F" and FolioNumber "0" match rows with series F
                            ' and a null or zero FolioNumber.
                            UnionQuery.AppendLine(String.Format("select {0} from {1} where isnull({2}, '') = '{3}' and convert(nvarchar(50),isnull({4},0)) = '{5}' and num_doc > 0", _
                                GetComprobanteFieldList(False),
                                Row("tab_enc").ToString().Trim(),
                                "FolioSeries",
                                SerieName.Replace("'", "''"),
                                "FolioNumber",
                                Replace(FolioNumber, "'", "''")))
                        End If
                    Next
                End If
                If Not String.IsNullOrEmpty(UnionQuery.ToString().Trim()) Then
                    Dim Source As DataTable = SqlHelper.ExecuteDatatable(UnionQuery.ToString(), CLS_BaseDataObject.ConnectionString)
                    If Not Source Is Nothing AndAlso Source.Rows.Count > 0 Then
                        Info = GetComprobante(Source.Rows(0))
                    End If
                End If
            Else
                Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función")
            End If
        Catch ex As Exception
            Dim Msg As String = String.Format("CLS_ComprobanteDAO.GetComprobanteBySerieFolio: {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
        Return Info
    End Function

    ''' <summary>
    ''' Looks up a record by UUID across every active eFact_Cfds block. The match is exact on the
    ''' column value, with only quotes doubled in the input.
    ''' </summary>
    Public Function GetComprobanteByUUID(ByVal UUID As String) As CLS_ComprobanteInfo
        Dim Info As CLS_ComprobanteInfo = Nothing
        Try
            If Not (UUID Is Nothing) Then
                Dim SQL As String = "select b.des_bloq, m.tab_enc from dbconf_bloq b left outer join dbmaestra m on (b.cve_bloq = m.cve_bloq) where b.des_bloq like 'eFact_Cfds%' and b.estatus = 'A' order by b.cve_bloq desc"
                Dim Data As DataTable = SqlHelper.ExecuteDatatable(SQL, CLS_BaseDataObject.ConnectionString)
                Dim UnionQuery As New StringBuilder
                If Not Data Is Nothing AndAlso Data.Rows.Count > 0 Then
                    For Each Row As DataRow In Data.Rows
                        If Not String.IsNullOrEmpty(Row("tab_enc").ToString()) Then
                            If Not String.IsNullOrEmpty(UnionQuery.ToString().Trim()) Then UnionQuery.AppendLine("union all ")
                            UnionQuery.AppendLine(String.Format("select {0} from {1} where {2} = '{3}' and num_doc > 0", _
                                GetComprobanteFieldList(False),
                                Row("tab_enc").ToString().Trim(),
                                "UUID",
                                UUID.Replace("'", "''")))
                        End If
                    Next
                End If
                If Not String.IsNullOrEmpty(UnionQuery.ToString().Trim()) Then
                    Dim Source As DataTable = SqlHelper.ExecuteDatatable(UnionQuery.ToString(), CLS_BaseDataObject.ConnectionString)
                    If Not Source Is Nothing AndAlso Source.Rows.Count > 0 Then
                        Info = GetComprobante(Source.Rows(0))
                    End If
                End If
            Else
                Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función")
            End If
        Catch ex As Exception
            Dim Msg As String = String.Format("CLS_ComprobanteDAO.GetComprobanteByUUID: {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
        Return Info
    End Function

    ''' <summary>
    ''' Finds a non-cancelled record by control number and series. Only NoControl is checked for
    ''' Nothing. A null SerieName fails at the Trim call, and the Catch below rewraps that error.
    ''' </summary>
    Public Function GetComprobanteByNoControl(ByVal SerieName As String, ByVal NoControl As String) As CLS_ComprobanteInfo
        Dim Info As CLS_ComprobanteInfo = Nothing
        Try
            If Not (NoControl Is Nothing) Then
                Dim SQL As String = "select b.des_bloq, m.tab_enc from dbconf_bloq b left outer join dbmaestra m on (b.cve_bloq = m.cve_bloq) where b.des_bloq like 'eFact_Cfds%' and b.estatus = 'A' order by b.cve_bloq desc"
                Dim Data As DataTable = SqlHelper.ExecuteDatatable(SQL, CLS_BaseDataObject.ConnectionString)
                Dim UnionQuery As New StringBuilder
                If Not Data Is Nothing AndAlso Data.Rows.Count > 0 Then
                    For Each Row As DataRow In Data.Rows
                        If Not String.IsNullOrEmpty(Row("tab_enc").ToString()) Then
                            If Not String.IsNullOrEmpty(UnionQuery.ToString().Trim()) Then UnionQuery.AppendLine("union all ")
                            ' The iscancelled = 0 filter excludes cancelled records. SerieName is
                            ' trimmed before comparison, so " A " matches series "A".
                            UnionQuery.AppendLine(String.Format("select {0} from {1} where {2} = '{3}' and {4} = '{5}' and num_doc > 0 and iscancelled = 0", _
                                GetComprobanteFieldList(False),
                                Row("tab_enc").ToString().Trim(),
                                "NoControl",
                                NoControl.Replace("'", "''"),
                                "FolioSeries", SerieName.Trim.Replace("'", "''")))
                        End If
                    Next
                End If
                ' With no candidate tables, or no non-cancelled match, the method returns Nothing
                ' rather than throwing.
                If Not String.IsNullOrEmpty(UnionQuery.ToString().Trim()) Then
                    Dim Source As DataTable = SqlHelper.ExecuteDatatable(UnionQuery.ToString(), CLS_BaseDataObject.ConnectionString)
                    If Not Source Is Nothing AndAlso Source.Rows.Count > 0 Then
                        Info = GetComprobante(Source.Rows(0))
                    End If
                End If
            Else
                Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función")
            End If
        Catch ex As Exception
            Dim Msg As String = String.Format("CLS_ComprobanteDAO.GetComprobanteByNoControl: {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
        Return Info
    End Function

End Class
