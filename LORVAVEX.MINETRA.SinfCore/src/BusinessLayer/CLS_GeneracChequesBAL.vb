' Turns payment documents into issued cheques. For each selected document it writes or refreshes a
' cheque header in cxpDB00PT18, saves its detail lines in cxpDB00pt18_det, posts the balancing
' voucher movements in cxpDB00PO14 and then deletes the document from the pending table. Two entry
' paths feed the same loop, BarreRegistros: GeneracionCheques reads every pending document, while
' each EmisionCheque overload first builds a single in-memory document row from captured values
' with RegistroTAB17. Both paths call LoadTab97 and load the general configuration before the
' loop, because the header and movement writers read the flow account, cheque legend, print flag
' and configuration from instance fields rather than from parameters. When a voucher folio is
' passed in, the header also takes the next cheque number from its chequebook and records its own
' number in a session variable keyed by that folio.
Imports System.Data
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

Namespace BusinessLayer
    Public Class CLS_GeneracChequesBAL

        Private ConfigGralBAL As New CLS_ConfigGralBAL
        ''' <summary>
        ''' Filled from ConfigGralBAL only inside GeneracionCheques and the EmisionCheque overloads.
        ''' BarreRegistros reads AfectaIVAenChequesCxP and the two VAT accounts from it, so on a
        ''' fresh instance where neither entry point has run yet, it is still Nothing when
        ''' BarreRegistros reaches the VAT test.
        ''' </summary>
        Private ConfigGralInfo As CLS_GeneralConfigInfo
        Private GenDoctosPagoBAL As New CLS_GenDoctosPagoBAL
        ''' <summary>
        ''' Flow account stamped on the cheque header (CveFlu18) and on the credit movement
        ''' (CveFlujo). Being public, it can be set by a caller before issuing. LoadTab97 keeps any
        ''' nonzero value and falls back to the global table only while it is 0, and once loaded it
        ''' stays on the instance for later calls.
        ''' </summary>
        Public CveCtaFlujo As Integer = 0
        ''' <summary>
        ''' Legend text and its print flag are copied onto the header by InsertaDB00PT18 and
        ''' ActualizaDB00PT18. GeneracionCheques leaves the legend as read from the global table and
        ''' the flag empty. The EmisionCheque overloads overwrite both with captured values after
        ''' LoadTab97.
        ''' </summary>
        Private LeyendaCheque As String = ""
        Private ImprimeLeyenda_SN As String = ""


        ''' <summary>
        ''' Issues cheques for the pending documents marked for payment. It returns True on success.
        ''' Every failure, including an empty pending list or a list with no selected row, surfaces
        ''' as an exception instead of False. LoadTab97 and the configuration load run first because
        ''' BarreRegistros and the insert methods read the fields they fill.
        ''' </summary>
        Public Function GeneracionCheques() As Boolean
            Dim dtTAB17 As DataTable = Nothing
            Try
                Call Me.LoadTab97()

                ConfigGralInfo = ConfigGralBAL.GetEntityObject
                ' The whole pending table, not only the selected rows, is later handed to
                ' BarreRegistros, which applies its own selection test row by row.
                dtTAB17 = GenDoctosPagoBAL.GetDocumentosTab17()
                If (Not dtTAB17 Is Nothing AndAlso dtTAB17.Rows.Count > 0) Then
                    Dim rowsSelectedTab17() As DataRow
                    ' This filter compares SelPag17 exactly with 'S', while BarreRegistros trims
                    ' the value before comparing. The result here only decides whether the
                    ' 'nothing selected' error is raised.
                    rowsSelectedTab17 = dtTAB17.Select("SelPag17 ='S'")
                    If (Not rowsSelectedTab17 Is Nothing AndAlso rowsSelectedTab17.Length = 0) Then
                        Throw New Exception("No existen movimientos Seleccionados a Generar.")

                    End If
                    Call BarreRegistros(dtTAB17)
                Else
                    Throw New Exception("No existen movimientos a Generar.")
                End If
                Return True
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Processes each row whose trimmed SelPag17 is 'S', in table order. For each one it runs
        ''' the header insert or update, the detail save, one credit movement, one charge per detail
        ''' line plus the optional VAT pair, and then deletion of the pending document.
        ''' FolioChequeTmp 0 means a new header. Any other value names an existing header to
        ''' refresh, whose temporary voucher is deleted before new movements are posted. A failure
        ''' in any step is rethrown at once, stopping the loop at that document.
        ''' </summary>
        Public Sub BarreRegistros(ByVal dtTAB17 As DataTable, Optional ByVal FolioChequeTmp As Integer = 0, Optional ByVal ChequeDet_DataSet As CLS_BookDataset = Nothing, Optional TransferenciaInfo As CLS_TransferenciaInfo = Nothing, Optional ByVal FolioPolizaParametro As String = "", Optional ByVal UUIDxml As String = "")
            Try
                ' Remembers whether the caller supplied a detail dataset. ChequeDet_DataSet itself
                ' is replaced by a built dataset inside the loop and could no longer tell the two
                ' cases apart.
                Dim DetalleRecibido As Boolean = ChequeDet_DataSet IsNot Nothing
                For Each rowTAB17 As System.Data.DataRow In dtTAB17.Rows
                    If rowTAB17.Item("SelPag17").ToString.Trim = "S" Then
                        ' Without a detail from the caller, each document builds its own detail line.
                        If Not DetalleRecibido Then ChequeDet_DataSet = Nothing
                        Dim Num_Doc_Encabezado As Integer = 0
                        ' Example: GeneracionCheques passes no folio, so every document gets a
                        ' fresh header from InsertaDB00PT18. EmisionCheque with FolioChequeTmp
                        ' "37" instead rewrites header 37 and clears its temporary voucher.
                        If FolioChequeTmp = 0 Then
                            Num_Doc_Encabezado = InsertaDB00PT18(rowTAB17, TransferenciaInfo, FolioPolizaParametro)
                        Else
                            Num_Doc_Encabezado = FolioChequeTmp
                            ActualizaDB00PT18(Num_Doc_Encabezado, rowTAB17, TransferenciaInfo, FolioPolizaParametro)
                            'Se borra la poliza temporal 17.
                            CLS_ImprimeContabilizChequeDAL.BorraPolizaTemporal(Num_Doc_Encabezado)
                        End If

                        'Datos del detalle del Cheque.
                        If ChequeDet_DataSet Is Nothing Then
                            ' Built detail is one line that mirrors the document. It charges the
                            ' whole Monto17 to the beneficiary account, sets every withholding to
                            ' 0 and links to the header through Folio18. Example: a document for
                            ' 1000 with IVAacreditable 160 yields a detail line with CantPagarProv
                            ' 1000 and IVAacreditable 160.
                            ChequeDet_DataSet = New CLS_BookDataset("cxpDB00pt18_det", "1>2")
                            Dim myrow As DataRow
                            myrow = ChequeDet_DataSet.HeaderTable.NewRow
                            myrow("CveBen18") = rowTAB17("CveCon17").ToString.Trim
                            myrow("DesBen18") = rowTAB17("DesCon17").ToString.Trim
                            myrow("IdSupplier") = rowTAB17("IdSupplier").ToString.Trim
                            myrow("RFCSupplier") = rowTAB17("RFCSupplier").ToString.Trim
                            myrow("NumFactura") = rowTAB17("NumRes17").ToString.Trim
                            myrow("CantPagarProv") = rowTAB17("Monto17").ToString.Trim
                            myrow("IVAacreditable") = rowTAB17("IVAacreditable").ToString.Trim
                            myrow("RetIVA") = 0
                            myrow("RetISR") = 0
                            myrow("Ret4Fletes") = 0
                            myrow("RetIVAxArren") = 0
                            myrow("RetISRxArren") = 0
                            myrow("Folio18") = Num_Doc_Encabezado
                            ChequeDet_DataSet.HeaderTable.Rows.Add(myrow)
                            ChequeDet_DataSet.Update()
                        Else
                            ' For a caller-supplied detail, every current row is restamped with
                            ' this header number before saving, so detail lines prepared before
                            ' the header existed end up linked to it. Rows marked deleted fall
                            ' outside the CurrentRows filter and are left alone.
                            Dim rows() As DataRow = ChequeDet_DataSet.HeaderTable.Select("", "", DataViewRowState.CurrentRows)
                            For i As Integer = 0 To rows.Length - 1
                                rows(i).Item("Folio18") = Num_Doc_Encabezado
                            Next
                            ChequeDet_DataSet.Update()
                        End If

                        'Se inserta CREDITO.
                        InsertaDB00PO14_Credito(rowTAB17, Num_Doc_Encabezado, UUIDxml)

                        'Se inserta CARGO.
                        Dim rowsDetalle() As DataRow = ChequeDet_DataSet.HeaderTable.Select("", "", DataViewRowState.CurrentRows)
                        ' The credit line carries the full document amount, while each charge
                        ' carries its detail line's CantPagarProv. The voucher therefore balances
                        ' only when the detail amounts add up to Monto17. With the built detail
                        ' this always holds: 1000 is credited to the bank account and 1000 is
                        ' charged to the beneficiary.
                        For Each rowDetalle As DataRow In rowsDetalle
                            InsertaDB00PO14_Cargo(rowTAB17, rowDetalle, Num_Doc_Encabezado, UUIDxml)

                            ''Se inserta el Iva Acreditable y la contrapartida en caso de que se especifique en el catalogo de generales.
                            If ConfigGralInfo.AfectaIVAenChequesCxP = "S" AndAlso Val(rowDetalle("IVAacreditable").ToString.Trim) <> 0 Then
                                ' The VAT pair nets to zero on the voucher. With IVAacreditable
                                ' 160, the pending VAT account is credited 160 and the creditable
                                ' VAT account is charged 160. The test compares the numeric value,
                                ' so any zero amount skips the pair.
                                InsertaDB00PO14_IVAxAcreditar(rowTAB17, rowDetalle, Num_Doc_Encabezado, ConfigGralInfo.CveCtaIvaXacreeditar, UUIDxml)
                                InsertaDB00PO14_IVAacreditable(rowTAB17, rowDetalle, Num_Doc_Encabezado, ConfigGralInfo.CveCtaIvaAcreeditable, UUIDxml)
                            End If
                        Next

                        Dim Num_Doc As Integer = 0
                        ' num_doc converts implicitly from its trimmed text to Integer. The
                        ' deletion comes last, so a document leaves the pending table only after
                        ' its header, detail and movements were written without an exception.
                        Num_Doc = rowTAB17("num_doc").ToString.Trim
                        'Se borra el registro de la tabla de Issued.
                        GenDoctosPagoBAL.BorraUnDocumentoTab17(Num_Doc)


                    End If

                Next

            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Creates a cheque header from one pending document and returns the number assigned to it.
        ''' Both the charge total and the amount take Monto17, with a zero credit total, and status
        ''' 'C' and Fcheque18 'F' are written unconditionally. Legend, print flag and flow account
        ''' come from instance fields, so they reflect whatever LoadTab97 or the EmisionCheque
        ''' overloads last stored.
        ''' </summary>
        Public Function InsertaDB00PT18(ByVal rowTAB17 As DataRow, Optional ByVal TransferenciaInfo As CLS_TransferenciaInfo = Nothing, Optional ByVal FolioPolizaParametro As String = "") As Integer
            Try
                'Datos del encabezado del Cheque.
                Dim dtsPT18 As New CLS_BookDataset("cxpDB00PT18", "1 > 2")
                Dim rowPT18 As DataRow = dtsPT18.HeaderTable.NewRow
                rowPT18("NumPol18") = rowTAB17("NumPol17").ToString.Trim
                rowPT18("CveBu118") = rowTAB17("CveBus17").ToString.Trim
                rowPT18("CveBu218") = rowTAB17("CveBus17").ToString.Trim
                rowPT18("TotCar18") = rowTAB17("Monto17").ToString.Trim
                rowPT18("TotCre18") = "0"
                rowPT18("Status18") = "C" 'Cargada another status The most common used are "M"odified, "C"omplete, "I"ncomplete, "G"enerated, "S"uspended, "N"ot required.
                rowPT18("Fcheque18") = "F"
                rowPT18("CveBen18") = rowTAB17("CveCon17").ToString.Trim
                rowPT18("DesBen18") = rowTAB17("DesCon17").ToString.Trim
                rowPT18("Leyend18") = LeyendaCheque
                rowPT18("Leyend_SN") = ImprimeLeyenda_SN
                rowPT18("CveBan18") = rowTAB17("CveTipoDocto").ToString.Trim
                rowPT18("CveFlu18") = CveCtaFlujo
                rowPT18("Import18") = rowTAB17("Monto17").ToString.Trim
                rowPT18("Refere18") = rowTAB17("RefMov17").ToString.Trim
                rowPT18("NumFactura") = rowTAB17("NumRes17").ToString.Trim
                ' MontoOriginal, IVAOriginal and IdChequera17 fall back to 0 when the pending row
                ' holds DBNull. Otherwise their trimmed text is assigned.
                rowPT18("MontoOriginal") = IIf(IsDBNull(rowTAB17("MontoOriginal")), 0, rowTAB17("MontoOriginal").ToString.Trim)
                rowPT18("IVAOriginal") = IIf(IsDBNull(rowTAB17("IVAOriginal")), 0, rowTAB17("IVAOriginal").ToString.Trim)
                rowPT18("IVAacreditable") = rowTAB17("IVAacreditable").ToString.Trim
                rowPT18("IdSupplier") = rowTAB17("IdSupplier").ToString.Trim
                rowPT18("RFCSupplier") = rowTAB17("RFCSupplier").ToString.Trim
                rowPT18("DescripCveBan") = rowTAB17("DescripTipoDocto").ToString.Trim
                rowPT18("IdChequera18") = IIf(IsDBNull(rowTAB17("IdChequera17")), 0, rowTAB17("IdChequera17").ToString.Trim)

                Dim ChequeraBAL As New CLS_ChequerasBAL
                Dim ChequeraInfo As New CLS_ChequeraInfo

                ' An IdChequera18 of 0, whether stored or produced by the DBNull fallback,
                ' triggers a chequebook lookup by the bank account in CveTipoDocto. When no
                ' chequebook is found, the header keeps 0.
                If rowPT18("IdChequera18") = 0 Then
                    ChequeraInfo = ChequeraBAL.GetChequeraInfo(rowTAB17("CveTipoDocto").ToString.Trim)
                    If (Not ChequeraInfo Is Nothing) Then
                        rowPT18("IdChequera18") = ChequeraInfo.Id
                    End If
                End If

                ' Transfer data is optional. An empty TipoTransferencia is stored as "DEFA".
                If (Not TransferenciaInfo Is Nothing) Then
                    With TransferenciaInfo
                        rowPT18("EsTransferencia") = .EsTransferencia
                        rowPT18("BancoDestExt") = .BancoDestinoExtanjero
                        rowPT18("BancoDestNal") = .BancoDestinoNacional
                        rowPT18("CtaDest") = .CuentaDestino
                        rowPT18("FechaTransaccion") = .FechaTransaccion
                        rowPT18("TipoTransferencia") = IIf(.TipoTransferencia = "", "DEFA", .TipoTransferencia)
                    End With
                End If

                'Obtener datos del proveedor para colocar los datos bancarios de la transferencia electronica.
                Dim SupplierTableName As String = GetHeaderTableName("eSupplier")
                ' Looks up the supplier by its accounting account CveCon17, doubling single quotes
                ' so the value stays inside the SQL string literal. Only the first matching row is
                ' used. Its SAT bank fields replace BancoDestExt, BancoDestNal and CtaDest,
                ' including values just copied from TransferenciaInfo. Each IsDBNull test receives
                ' text from ToString, which is never DBNull, so the trimmed text is always taken
                ' and a DBNull field becomes an empty string.
                Dim dtSupplier As DataTable = SqlHelper.ExecuteDatatable("SELECT * FROM " & SupplierTableName & " WHERE CveCtaContable='" & rowTAB17("CveCon17").ToString.Trim.Replace("'", "''") & "' AND num_doc>0", CONFIG.SystemConnectionString)
                If (Not dtSupplier Is Nothing AndAlso dtSupplier.Rows.Count > 0) Then
                    rowPT18("BancoDestExt") = IIf(IsDBNull(dtSupplier(0).Item("BancoDestExtranjeroSAT").ToString.Trim), "", dtSupplier(0).Item("BancoDestExtranjeroSAT").ToString.Trim)
                    rowPT18("BancoDestNal") = IIf(IsDBNull(dtSupplier(0).Item("BancoDestNalSAT").ToString.Trim), "", dtSupplier(0).Item("BancoDestNalSAT").ToString.Trim)
                    rowPT18("CtaDest") = IIf(IsDBNull(dtSupplier(0).Item("CtaDestSAT").ToString.Trim), "", dtSupplier(0).Item("CtaDestSAT").ToString.Trim)
                End If

                'Se agrega el folio de poliza directamente en el cheque para asegurarse que quedará ligado a la poliza.
                If Not String.IsNullOrEmpty(FolioPolizaParametro) AndAlso IsNumeric(FolioPolizaParametro) AndAlso Convert.ToDouble(FolioPolizaParametro) > 0 Then
                    If Len(FolioPolizaParametro) = 9 Then
                        rowPT18("States18") = "CONTA"
                    End If

                    rowPT18("FolioPoliza") = FolioPolizaParametro
                    rowPT18("EfecCobrado") = "N"
                    'Se toma el id de la chequera para incrementar el folio del documento con el consecutivo del cheque.
                    ChequeraInfo = ChequeraBAL.GetChequeraInfo(rowTAB17("CveTipoDocto").ToString.Trim, CInt(rowPT18("IdChequera18")))
                    Dim numCheque As Integer = ChequeraInfo.FolChe20 + 1
                    rowPT18("NumCheque") = numCheque
                    ChequeraBAL.GrabaFolioCheque(numCheque, ChequeraInfo.NumCta20, ChequeraInfo.Id)
                End If

                dtsPT18.HeaderTable.Rows.Add(rowPT18)
                dtsPT18.Update()

                Dim Num_Doc_Encabezado As Integer = 0
                ' The number is read through GetLastAssignedDocumentNumber only after Update has
                ' written the row. This value is what BarreRegistros stamps on the detail lines
                ' and on every movement.
                Num_Doc_Encabezado = New CLS_Book().GetLastAssignedDocumentNumber("cxpDB00PT18")

                'Si hay poliza asociada a la póliza, se actualiza este campo con el consecutivo para que en el reporte pueda mostrarse el código de barras HUB.
                If Not String.IsNullOrEmpty(FolioPolizaParametro) AndAlso IsNumeric(FolioPolizaParametro) AndAlso Convert.ToDouble(FolioPolizaParametro) > 0 AndAlso Len(FolioPolizaParametro) < 9 Then
                    Dim var As CLS_SESS_VARS = New CLS_SESS_VARS(FolioPolizaParametro)
                    var.putVar("ID_PT18_FIELD", Num_Doc_Encabezado)
                End If

                Return Num_Doc_Encabezado
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Posts the credit side of the cheque to the bank account held in CveTipoDocto for the
        ''' full Monto17. It is the only movement here that carries the flow account. Its document
        ''' date is the current time rather than the pending document's FhaDoc17. RefMov14 joins the
        ''' beneficiary description and the invoice, for example "&lt;description&gt; Fact: 1520".
        ''' </summary>
        Public Sub InsertaDB00PO14_Credito(ByVal rowTAB17 As DataRow, ByVal Num_Doc_Encabezado As Integer, Optional ByVal UUIDxml As String = "")
            Try
                'Se inserta CREDITO.
                Dim dtsPO14 As New CLS_BookDataset("cxpDB00PO14", "1 > 2")
                Dim rowPO14 As DataRow = dtsPO14.HeaderTable.NewRow
                rowPO14("NumPol14") = rowTAB17("NumPol17").ToString.Trim
                rowPO14("CveBu114") = rowTAB17("CveBus17").ToString.Trim
                rowPO14("CveBu214") = rowTAB17("CveBus17").ToString.Trim
                ' NumMov14 "0", NumDep14 "50" and isEditable14 "N" are fixed for every movement
                ' generated from a document. Generated lines are therefore marked non-editable,
                ' unlike InsertaDB00PO14_MovtoAdicional, which writes "S".
                rowPO14("NumMov14") = "0"
                rowPO14("CveCon14") = rowTAB17("CveTipoDocto").ToString.Trim  'Se coloca la cve de banco que esta en tab20.
                rowPO14("DescripCuenta14") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(rowTAB17("CveTipoDocto").ToString.Trim)
                rowPO14("isEditable14") = "N"
                rowPO14("NumDep14") = "50"
                rowPO14("SalCar14") = "0"
                rowPO14("SalCre14") = rowTAB17("Monto17").ToString.Trim
                rowPO14("RefMov14") = rowTAB17("DesCon17").ToString.Trim & " Fact: " & rowTAB17("NumRes17").ToString.Trim
                rowPO14("FhaMov14") = Now
                rowPO14("FhaDoc14") = Now
                rowPO14("NumRes14") = rowTAB17("NumRes17").ToString.Trim
                rowPO14("CveFlujo") = CveCtaFlujo
                rowPO14("IdSupplier") = rowTAB17("IdSupplier").ToString.Trim
                rowPO14("ReferPoliza14") = rowTAB17("RefMov17").ToString.Trim
                rowPO14("Folio14") = Num_Doc_Encabezado
                rowPO14("UUIDxml") = UUIDxml
                dtsPO14.HeaderTable.Rows.Add(rowPO14)
                dtsPO14.Update()
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
        ''' <summary>
        ''' Posts one charge to the detail line's beneficiary account CveBen18 for its
        ''' CantPagarProv. Invoice, supplier and description come from the detail line, so a
        ''' caller-supplied detail with several lines spreads one cheque over several accounts or
        ''' invoices. The voucher number, search key, reference and document date still come from
        ''' the pending row.
        ''' </summary>
        Public Sub InsertaDB00PO14_Cargo(ByVal rowTAB17 As DataRow, ByVal rowDetalle As DataRow, ByVal Num_Doc_Encabezado As Integer, Optional ByVal UUIDxml As String = "")
            Try
                'Se inserta CARGO.
                Dim dtsPO14 As New CLS_BookDataset("cxpDB00PO14", "1 > 2")
                Dim rowPO14 As DataRow = dtsPO14.HeaderTable.NewRow
                rowPO14("NumPol14") = rowTAB17("NumPol17").ToString.Trim
                rowPO14("CveBu114") = rowTAB17("CveBus17").ToString.Trim
                rowPO14("CveBu214") = rowTAB17("CveBus17").ToString.Trim
                rowPO14("NumMov14") = "0"
                rowPO14("CveCon14") = rowDetalle("CveBen18").ToString.Trim
                rowPO14("DescripCuenta14") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(rowDetalle("CveBen18").ToString.Trim)
                rowPO14("isEditable14") = "N"
                rowPO14("NumDep14") = "50"
                rowPO14("SalCar14") = rowDetalle("CantPagarProv").ToString.Trim
                rowPO14("SalCre14") = "0"
                rowPO14("RefMov14") = rowDetalle("DesBen18").ToString.Trim & " Fact: " & rowDetalle("numfactura").ToString.Trim
                rowPO14("FhaMov14") = Now
                ' FhaDoc17 is passed as text. For rows built by RegistroTAB17 it holds the time
                ' the row was created.
                rowPO14("FhaDoc14") = rowTAB17("FhaDoc17").ToString.Trim
                rowPO14("NumRes14") = rowDetalle("numfactura").ToString.Trim
                rowPO14("IdSupplier") = rowDetalle("IdSupplier").ToString.Trim
                rowPO14("ReferPoliza14") = rowTAB17("RefMov17").ToString.Trim
                rowPO14("Folio14") = Num_Doc_Encabezado
                rowPO14("UUIDxml") = UUIDxml
                dtsPO14.HeaderTable.Rows.Add(rowPO14)
                dtsPO14.Update()
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Credits the pending-VAT account passed in for the detail line's IVAacreditable.
        ''' BarreRegistros always calls it together with InsertaDB00PO14_IVAacreditable for the same
        ''' detail line. Unlike the credit and charge lines, it sets neither FhaDoc14 nor CveFlujo.
        ''' </summary>
        Public Sub InsertaDB00PO14_IVAxAcreditar(ByVal rowTAB17 As DataRow, ByVal rowDetalle As DataRow, ByVal Num_Doc_Encabezado As Integer, ByVal CtaIvaXacreditar As String, Optional ByVal UUIDxml As String = "")
            Try
                'Se inserta el Iva X Acreditar.
                Dim dtsPO14 As New CLS_BookDataset("cxpDB00PO14", "1 > 2")
                Dim rowPO14 As DataRow = dtsPO14.HeaderTable.NewRow
                rowPO14("NumPol14") = rowTAB17("NumPol17").ToString.Trim
                rowPO14("CveBu114") = rowTAB17("CveBus17").ToString.Trim
                rowPO14("CveBu214") = rowTAB17("CveBus17").ToString.Trim
                rowPO14("NumMov14") = "0"
                rowPO14("CveCon14") = CtaIvaXacreditar
                rowPO14("DescripCuenta14") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CtaIvaXacreditar)
                rowPO14("isEditable14") = "N"
                rowPO14("NumDep14") = "50"
                rowPO14("SalCar14") = "0"
                rowPO14("SalCre14") = rowDetalle("IVAacreditable").ToString.Trim
                rowPO14("RefMov14") = rowDetalle("DesBen18").ToString.Trim & " Fact: " & rowDetalle("numfactura").ToString.Trim
                rowPO14("FhaMov14") = Now
                rowPO14("ReferPoliza14") = rowTAB17("RefMov17").ToString.Trim
                rowPO14("IdSupplier") = rowDetalle("IdSupplier").ToString.Trim
                rowPO14("NumRes14") = rowDetalle("numFactura").ToString.Trim
                rowPO14("Folio14") = Num_Doc_Encabezado
                rowPO14("UUIDxml") = UUIDxml
                dtsPO14.HeaderTable.Rows.Add(rowPO14)
                dtsPO14.Update()
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Charges the creditable VAT account for the same IVAacreditable amount that the companion
        ''' method credits, built from the same detail line and header number. The two methods
        ''' differ only in account and in which side holds the amount.
        ''' </summary>
        Public Sub InsertaDB00PO14_IVAacreditable(ByVal rowTAB17 As DataRow, ByVal rowDetalle As DataRow, ByVal Num_Doc_Encabezado As Integer, ByVal CtaIvaAcreditable As String, Optional ByVal UUIDxml As String = "")
            Try
                'Se inserta el Iva Acreditable.
                Dim dtsPO14 As New CLS_BookDataset("cxpDB00PO14", "1 > 2")
                Dim rowPO14 As DataRow = dtsPO14.HeaderTable.NewRow
                rowPO14("NumPol14") = rowTAB17("NumPol17").ToString.Trim
                rowPO14("CveBu114") = rowTAB17("CveBus17").ToString.Trim
                rowPO14("CveBu214") = rowTAB17("CveBus17").ToString.Trim
                rowPO14("NumMov14") = "0"
                rowPO14("CveCon14") = CtaIvaAcreditable
                rowPO14("DescripCuenta14") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CtaIvaAcreditable)
                rowPO14("isEditable14") = "N"
                rowPO14("NumDep14") = "50"
                rowPO14("SalCar14") = rowDetalle("IVAacreditable").ToString.Trim
                rowPO14("SalCre14") = "0"
                rowPO14("RefMov14") = rowDetalle("DesBen18").ToString.Trim & " Fact: " & rowDetalle("numfactura").ToString.Trim
                rowPO14("FhaMov14") = Now
                rowPO14("ReferPoliza14") = rowTAB17("RefMov17").ToString.Trim
                rowPO14("IdSupplier") = rowDetalle("IdSupplier").ToString.Trim
                rowPO14("NumRes14") = rowDetalle("numFactura").ToString.Trim
                rowPO14("Folio14") = Num_Doc_Encabezado
                rowPO14("UUIDxml") = UUIDxml
                dtsPO14.HeaderTable.Rows.Add(rowPO14)
                dtsPO14.Update()
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Copies a caller-prepared movement row, whose columns already use the PO14 names, into a
        ''' new movement linked to the given header. Account, description, amounts, department and
        ''' service key come from the caller. The movement is marked editable with "S", invoice and
        ''' supplier are set to "0", the voucher reference is emptied and both dates take the
        ''' current time.
        ''' </summary>
        Public Sub InsertaDB00PO14_MovtoAdicional(ByVal rowMovto As DataRow, ByVal Num_Doc_Encabezado As Integer)
            'Se inserta registro cargo.
            Try
                Dim dtsPO14 As New CLS_BookDataset("cxpDB00PO14", "1 > 2")
                Dim rowPO14 As DataRow = dtsPO14.HeaderTable.NewRow
                rowPO14("NumPol14") = rowMovto("NumPol14").ToString.Trim
                rowPO14("CveBu114") = rowMovto("CveBu114").ToString.Trim
                rowPO14("CveBu214") = rowMovto("CveBu214").ToString.Trim
                rowPO14("NumMov14") = "0"
                rowPO14("CveCon14") = rowMovto("cvecon14").ToString.Trim
                rowPO14("DescripCuenta14") = rowMovto("descripCuenta14").ToString.Trim
                rowPO14("isEditable14") = "S"
                rowPO14("NumDep14") = rowMovto("NumDep14").ToString.Trim
                rowPO14("SalCar14") = rowMovto("SalCar14").ToString.Trim
                rowPO14("SalCre14") = rowMovto("SalCre14").ToString.Trim
                rowPO14("RefMov14") = rowMovto("refmov14").ToString.Trim
                rowPO14("FhaMov14") = Now
                rowPO14("FhaDoc14") = Now
                rowPO14("NumRes14") = "0"
                rowPO14("IdSupplier") = "0"
                rowPO14("ReferPoliza14") = ""
                rowPO14("CveServicio14") = rowMovto("CveServicio14").ToString.Trim
                rowPO14("Folio14") = Num_Doc_Encabezado
                dtsPO14.HeaderTable.Rows.Add(rowPO14)
                dtsPO14.Update()
            Catch ex As Exception
                Throw ex
            End Try

        End Sub

        ''' <summary>
        ''' Reads the global settings table and uses its first row with num_doc above 0. The flow
        ''' account is taken only while CveCtaFlujo is still 0, and a null or empty CveFlu97 leaves
        ''' it at 0. When the query returns no rows, both the flow account and the legend keep their
        ''' previous values.
        ''' </summary>
        Private Sub LoadTab97()
            Try

                Dim dtTAB97 As DataTable = Nothing
                Dim LoadedCtaFlujo As Boolean = False

                'Datos de la tabla global.
                Dim TableName As String = GetHeaderTableName("cxpTab97") 'Nombre de la tabla
                dtTAB97 = SqlHelper.ExecuteDatatable("SELECT * FROM " & TableName & " WHERE num_doc>0", CONFIG.SystemConnectionString)
                ' A nonzero CveCtaFlujo counts as already chosen, whether a caller set it or an
                ' earlier call loaded it, and it is left unchanged here.
                If CveCtaFlujo <> 0 Then LoadedCtaFlujo = True

                If (Not dtTAB97 Is Nothing AndAlso dtTAB97.Rows.Count > 0) Then
                    If Not LoadedCtaFlujo Then
                        If (IsDBNull(dtTAB97.Rows(0).Item("CveFlu97")) Or String.IsNullOrEmpty(dtTAB97.Rows(0).Item("CveFlu97").ToString())) Then
                            CveCtaFlujo = 0
                        Else
                            ' The column value converts implicitly to Integer. Example: CveFlu97
                            ' holding 1102 gives CveCtaFlujo 1102.
                            CveCtaFlujo = dtTAB97.Rows(0).Item("CveFlu97")
                        End If
                    End If

                    ' The legend is overwritten on every call that finds a row. The EmisionCheque
                    ' overloads replace it right after, so this value reaches a header only
                    ' through GeneracionCheques.
                    LeyendaCheque = dtTAB97.Rows(0).Item("Leyenda97").ToString().Trim()
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        'Reliza la transaccion de emisión de cheque para los documentos aprobados para pago.
        Public Function EmisionCheque(ByVal CtaChequera As String, ByVal IdChequera As String, ByVal FolioChequeTmp As String, ByVal NumPoliza As String, ByVal CtaBeneficiario As String, ByVal CveBusqueda As String, ByVal LeyendaCapt As String, _
                                      ByVal NumFactura As Int64, ByVal Cantidad As Double, ByVal IVAacreditable As Double, _
                                      ByVal Referencia As String, ByVal IdSupplier As Integer, ByVal RFCSupplier As String, ByVal DescripCuenta As String, ByVal DescripTipoDocto As String, ByVal ChequeDet_dataset As CLS_BookDataset, ByVal ImprimeLeyenda As String) As Boolean
            ' Issues one cheque from captured values instead of the pending table. The global
            ' settings load first, and then the captured legend and print flag overwrite what
            ' LoadTab97 set. The one-row document from RegistroTAB17 goes through BarreRegistros
            ' with no transfer data, voucher folio or UUID. FolioChequeTmp is converted with CInt:
            ' "0" creates a new header, another number refreshes that header, and non-numeric text
            ' raises a conversion error.
            Try
                Call Me.LoadTab97()
                LeyendaCheque = LeyendaCapt
                ImprimeLeyenda_SN = ImprimeLeyenda
                ConfigGralInfo = ConfigGralBAL.GetEntityObject
                Dim dtTAB17 As DataTable = Me.RegistroTAB17(NumPoliza, CtaBeneficiario, CveBusqueda, NumFactura, Cantidad, IVAacreditable, Referencia, IdSupplier, RFCSupplier, DescripCuenta, DescripTipoDocto, CtaChequera, IdChequera)
                Call BarreRegistros(dtTAB17, CInt(FolioChequeTmp), ChequeDet_dataset)
                Return True

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Same flow as the shorter overload, but it also forwards transfer data, the voucher folio
        ''' and the invoice UUID to BarreRegistros. That method passes them on to the header writer
        ''' and to every movement. With a positive folio, the header is linked to that voucher and
        ''' draws a cheque number from its chequebook.
        ''' </summary>
        Public Function EmisionCheque(ByVal CtaChequera As String, ByVal IdChequera As String, ByVal FolioChequeTmp As String, ByVal NumPoliza As String, _
                                      ByVal CtaBeneficiario As String, ByVal CveBusqueda As String, ByVal LeyendaCapt As String, _
                                      ByVal NumFactura As Int64, ByVal Cantidad As Double, ByVal IVAacreditable As Double, _
                                      ByVal Referencia As String, ByVal IdSupplier As Integer, ByVal RFCSupplier As String, ByVal DescripCuenta As String, ByVal DescripTipoDocto As String, _
                                      ByVal ChequeDet_dataset As CLS_BookDataset, ByVal ImprimeLeyenda As String, _
                                      ByVal TransferenciaInfo As CLS_TransferenciaInfo, ByVal FolioPolizaParametro As String, Optional ByVal UUIDxml As String = "") As Boolean
            Try
                Call Me.LoadTab97()
                LeyendaCheque = LeyendaCapt
                ImprimeLeyenda_SN = ImprimeLeyenda
                ConfigGralInfo = ConfigGralBAL.GetEntityObject
                Dim dtTAB17 As DataTable = Me.RegistroTAB17(NumPoliza, CtaBeneficiario, CveBusqueda, NumFactura, Cantidad, IVAacreditable, Referencia, IdSupplier, RFCSupplier, DescripCuenta, DescripTipoDocto, CtaChequera, IdChequera)
                Call BarreRegistros(dtTAB17, CInt(FolioChequeTmp), ChequeDet_dataset, TransferenciaInfo, FolioPolizaParametro, UUIDxml)
                Return True
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Builds an in-memory pending-document table with a single row, using the schema from
        ''' GetEstructuraTab17. The row is only added to the table, not saved. Parameters are
        ''' untyped, so each value is converted by the DataRow column it is assigned to. The
        ''' chequebook account goes into CveTipoDocto, which the header and the credit movement use
        ''' as the bank account, and every date is the current time.
        ''' </summary>
        Public Function RegistroTAB17(ByVal NumPoliza, ByVal CtaBeneficiario, ByVal CveBusqueda, ByVal NumFactura, ByVal Cantidad, ByVal IVAacreditable, ByVal Referencia, ByVal IdSupplier, ByVal RFCSupplier, ByVal DescripCuenta, ByVal DescripTipoDocto, ByVal CtaChequera, ByVal IdChequera) As DataTable
            Dim ObjCLS_GenDoctosPagoBAL As New CLS_GenDoctosPagoBAL
            Try
                Dim NewTab17 As DataTable = ObjCLS_GenDoctosPagoBAL.GetEstructuraTab17
                Dim NewRowTab17 As DataRow
                NewRowTab17 = NewTab17.NewRow
                ' This 0 is what BarreRegistros later passes to BorraUnDocumentoTab17 for this
                ' row.
                NewRowTab17("num_doc") = 0
                NewRowTab17("CveCon17") = CtaBeneficiario
                NewRowTab17("NumPol17") = NumPoliza
                NewRowTab17("NumRes17") = NumFactura
                NewRowTab17("CveBus17") = CveBusqueda
                NewRowTab17("FhaMov17") = Now
                NewRowTab17("FhaDoc17") = Now
                NewRowTab17("MONTO17") = Cantidad
                NewRowTab17("RefMov17") = Referencia
                ' Marked 'S' so the trimmed selection test in BarreRegistros processes it.
                NewRowTab17("SelPag17") = "S"
                NewRowTab17("DesCon17") = DescripCuenta
                NewRowTab17("FhaCor17") = Now
                NewRowTab17("IVAacreditable") = IVAacreditable
                NewRowTab17("IdSupplier") = IdSupplier
                NewRowTab17("RFCSupplier") = RFCSupplier
                NewRowTab17("CveTipoDocto") = CtaChequera
                NewRowTab17("DescripTipoDocto") = DescripTipoDocto
                NewRowTab17("IdChequera17") = IdChequera
                NewTab17.Rows.Add(NewRowTab17)
                Return NewTab17
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Refreshes an existing cheque header, loaded through CLS_Book_Document by its number,
        ''' with the data of the pending row, and then saves it. Fields are assigned in place on the
        ''' first loaded header row. The function returns Nothing in every case. Transfer data is
        ''' written as in InsertaDB00PT18, and with no supplier lookup after it, the transfer values
        ''' are what the saved header keeps.
        ''' </summary>
        Public Function ActualizaDB00PT18(ByVal Num_Doc_Encabezado As Integer, ByVal rowTAB17 As DataRow, Optional ByVal TransferenciaInfo As CLS_TransferenciaInfo = Nothing, Optional ByVal FolioPolizaParametro As String = "")
            Try
                Dim Book As New CLS_Book
                Dim Book_Info As New CLS_BookInfo
                Book_Info = Book.GetBook("cxpDB00PT18")
                Dim Book_Document As New CLS_Book_Document(Book_Info)
                Call Book_Document.SetNumDocto(Num_Doc_Encabezado)

                Book_Document.dtEnc.Rows(0)("NumPol18") = rowTAB17("NumPol17").ToString.Trim
                Book_Document.dtEnc.Rows(0)("CveBu118") = rowTAB17("CveBus17").ToString.Trim
                Book_Document.dtEnc.Rows(0)("CveBu218") = rowTAB17("CveBus17").ToString.Trim
                Book_Document.dtEnc.Rows(0)("TotCar18") = rowTAB17("Monto17").ToString.Trim
                Book_Document.dtEnc.Rows(0)("TotCre18") = "0"
                Book_Document.dtEnc.Rows(0)("Status18") = "C" 'Cargada another status The most common used are "M"odified, "C"omplete, "I"ncomplete, "G"enerated, "S"uspended, "N"ot required.
                Book_Document.dtEnc.Rows(0)("Fcheque18") = "F"
                Book_Document.dtEnc.Rows(0)("CveBen18") = rowTAB17("CveCon17").ToString.Trim
                Book_Document.dtEnc.Rows(0)("DesBen18") = rowTAB17("DesCon17").ToString.Trim
                Book_Document.dtEnc.Rows(0)("Leyend18") = LeyendaCheque
                Book_Document.dtEnc.Rows(0)("Leyend_SN") = ImprimeLeyenda_SN
                Book_Document.dtEnc.Rows(0)("CveBan18") = rowTAB17("CveTipoDocto").ToString.Trim
                Book_Document.dtEnc.Rows(0)("CveFlu18") = CveCtaFlujo
                Book_Document.dtEnc.Rows(0)("Import18") = rowTAB17("Monto17").ToString.Trim
                Book_Document.dtEnc.Rows(0)("Refere18") = rowTAB17("RefMov17").ToString.Trim
                Book_Document.dtEnc.Rows(0)("NumFactura") = rowTAB17("NumRes17").ToString.Trim
                Book_Document.dtEnc.Rows(0)("IVAacreditable") = rowTAB17("IVAacreditable").ToString.Trim
                Book_Document.dtEnc.Rows(0)("IdSupplier") = rowTAB17("IdSupplier").ToString.Trim
                Book_Document.dtEnc.Rows(0)("RFCSupplier") = rowTAB17("RFCSupplier").ToString.Trim
                Book_Document.dtEnc.Rows(0)("DescripCveBan") = rowTAB17("DescripTipoDocto").ToString.Trim
                ' Unlike the insert, IdChequera17 is copied as text with no fallback lookup.
                ' MontoOriginal, IVAOriginal and supplier bank data are left as they were, and a
                ' header already linked to the voucher folio keeps its cheque number.
                Book_Document.dtEnc.Rows(0)("IdChequera18") = rowTAB17("IdChequera17").ToString.Trim

                If (Not TransferenciaInfo Is Nothing) Then
                    With TransferenciaInfo
                        Book_Document.dtEnc.Rows(0)("EsTransferencia") = .EsTransferencia
                        Book_Document.dtEnc.Rows(0)("BancoDestExt") = .BancoDestinoExtanjero
                        Book_Document.dtEnc.Rows(0)("BancoDestNal") = .BancoDestinoNacional
                        Book_Document.dtEnc.Rows(0)("CtaDest") = .CuentaDestino
                        Book_Document.dtEnc.Rows(0)("FechaTransaccion") = .FechaTransaccion
                        Book_Document.dtEnc.Rows(0)("TipoTransferencia") = IIf(.TipoTransferencia = "", "DEFA", .TipoTransferencia)
                    End With
                End If

                If Not String.IsNullOrEmpty(FolioPolizaParametro) AndAlso IsNumeric(FolioPolizaParametro) Then
                    Dim idPoliza As Double = Convert.ToDouble(FolioPolizaParametro)
                    ' A new cheque number is drawn only when the folio is positive and differs
                    ' numerically from the stored FolioPoliza. Example: with 4521 stored, passing
                    ' "4522" relinks the header to that folio, resets EfecCobrado to "N", sets
                    ' NumCheque to FolChe20 + 1 and saves that value as the chequebook folio.
                    If idPoliza > 0 AndAlso Val(Book_Document.dtEnc.Rows(0)("FolioPoliza").ToString) <> idPoliza Then
                        If Len(FolioPolizaParametro) = 9 Then
                            Book_Document.dtEnc.Rows(0)("States18") = "CONTA"
                        End If
                        Book_Document.dtEnc.Rows(0)("FolioPoliza") = FolioPolizaParametro
                        Book_Document.dtEnc.Rows(0)("EfecCobrado") = "N"
                        Dim ChequeraBAL As New CLS_ChequerasBAL
                        Dim ChequeraInfo As CLS_ChequeraInfo = ChequeraBAL.GetChequeraInfo(rowTAB17("CveTipoDocto").ToString.Trim, CInt(Book_Document.dtEnc.Rows(0)("IdChequera18")))
                        Dim numCheque As Integer = ChequeraInfo.FolChe20 + 1
                        Book_Document.dtEnc.Rows(0)("NumCheque") = numCheque
                        ChequeraBAL.GrabaFolioCheque(numCheque, ChequeraInfo.NumCta20, ChequeraInfo.Id)
                    End If
                End If
                ' Save runs before the session variable is written. The session step tests the
                ' folio again on its own, so it also runs when the folio matched the stored one
                ' and no new cheque number was drawn.
                Book_Document.Save()

                If Not String.IsNullOrEmpty(FolioPolizaParametro) AndAlso IsNumeric(FolioPolizaParametro) AndAlso Convert.ToDouble(FolioPolizaParametro) > 0 AndAlso Len(FolioPolizaParametro) < 9 Then
                    Dim var As CLS_SESS_VARS = New CLS_SESS_VARS(FolioPolizaParametro)
                    var.putVar("ID_PT18_FIELD", Num_Doc_Encabezado)
                End If

                Return Nothing

            Catch ex As Exception
                Throw ex
            End Try
        End Function
    End Class
End Namespace
