' Turns pending payment documents (rows shaped like the Tab17 table) into checks, each made of a
' header in cxpDB00PT18, detail rows in cxpDB00pt18_det and balanced accounting lines in
' cxpDB00PO14. GeneracionCheques processes the stored Tab17 rows, and EmisionCheque first builds
' one in-memory Tab17 row from captured values; both then hand the table to BarreRegistros. Both
' entry points call LoadTab97 and reload ConfigGralInfo before anything else, because the header
' and IVA steps read the class fields those calls fill. For each selected row, BarreRegistros
' writes or rewrites the header, then the details, then a bank credit line, one charge line per
' detail and optional IVA lines, and finally deletes the processed Tab17 document.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.Dataset
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf
Imports LORVAVEX.MINETRA.SinfCore.DataLayer

Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.ConstantNames
Imports LORVAVEX.MINETRA.CoreFoundation.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Namespace BusinessLayer
Public Class CLS_GeneracChequesBAL
    Dim ConfigGralBAL As New BusinessLayer.CLS_ConfigGralBAL
    ''' <summary>
    ''' Nothing until GeneracionCheques or EmisionCheque loads it, yet BarreRegistros reads its IVA
    ''' flag and IVA account keys. Load it before calling BarreRegistros directly.
    ''' </summary>
    Dim ConfigGralInfo As CLS_GeneralConfigInfo

    Dim GenDoctosPagoBAL As New CLS_GenDoctosPagoBAL
    ''' <summary>
    ''' Flow account written to CveFlu18 in both header paths. LoadTab97 sets it from CveFlu97 and
    ''' leaves it at 0 when that value is null or empty.
    ''' </summary>
    Dim CveCtaFlujo As Integer = 0
    ''' <summary>
    ''' Check legend written to Leyend18. LoadTab97 fills it from Leyenda97, and EmisionCheque then
    ''' replaces it with the captured text.
    ''' </summary>
    Dim LeyendaCheque As String = ""
    ''' <summary>
    ''' Only EmisionCheque assigns this, so GeneracionCheques writes whatever value the instance
    ''' already holds (empty on a fresh instance) into Leyend_SN.
    ''' </summary>
    Dim ImprimeLeyenda_SN As String = ""
    ''' <summary>
    ''' Batch entry point. It loads defaults and configuration, reads the stored Tab17 documents and
    ''' refuses to proceed unless at least one exists and at least one is marked SelPag17 = 'S'. It
    ''' returns True only when every selected row was processed; any failure is rethrown.
    ''' </summary>
    Public Function GeneracionCheques() As Boolean
        Dim dtTAB17 As DataTable = Nothing
        Try

            '****** OBTENER VALORES POR DEFAULT PARA GENERAR CHEQUES DE TABLA TAB97 *****'
            LoadTab97()
            ' Must run before BarreRegistros, which reads AfectaIVAenChequesCxP and the two IVA
            ' account keys from this object.
            ConfigGralInfo = ConfigGralBAL.GetEntityObject()

            dtTAB17 = GenDoctosPagoBAL.GetDocumentosTab17()

            If dtTAB17 IsNot Nothing AndAlso dtTAB17.Rows.Count > 0 Then

                ' DataTable.Select returns an empty array, not Nothing, when no row matches. So in
                ' practice the Length check decides whether the "nothing selected" error is
                ' raised.
                Dim rowsTab17() As DataRow = dtTAB17.Select("SelPag17 ='S'")
                If rowsTab17 IsNot Nothing AndAlso rowsTab17.Length = 0 Then
                    Throw New Exception("No existen movimientos Seleccionados a Generar.")
                End If
                ' The whole table is passed, and BarreRegistros filters on SelPag17 again row by
                ' row. With FolioChequeTmp left at 0, every selected row gets its own new header.
                BarreRegistros(dtTAB17)

            Else
                Throw New Exception("No existen movimientos a Generar.")
            End If
            Return True
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Main loop. Each row whose trimmed SelPag17 is "S" produces or updates one check header, its
    ''' detail rows, one bank credit line, one charge line per detail, and two IVA lines per detail
    ''' when enabled. The Tab17 document is then deleted. A nonzero FolioChequeTmp means every
    ''' selected row targets that existing header instead of inserting a new one. A passed
    ''' ChequeDet_DataSet supplies ready-made detail rows in place of the one generated from the
    ''' Tab17 row.
    ''' </summary>
    Public Sub BarreRegistros(ByVal dtTAB17 As DataTable, Optional ByVal FolioChequeTmp As Integer = 0, Optional ByVal ChequeDet_DataSet As CLS_BookDataset = Nothing, Optional ByVal TransferenciaInfo As CLS_TransferenciaInfo = Nothing, Optional ByVal FolioPolizaParametro As String = "", Optional ByVal UUIDxml As String = "")
        Try
            ' Captured once, before the loop, so the caller's detail dataset can be told apart
            ' from one this method creates for a previous row.
            Dim DetalleRecibido As Boolean = ChequeDet_DataSet IsNot Nothing

            For Each rowTAB17 As DataRow In dtTAB17.Rows
                If rowTAB17("SelPag17").ToString.Trim = "S" Then
                    ' Without a caller-supplied dataset, the variable is cleared for each row.
                    ' That forces a fresh one-row detail built from the current Tab17 row, instead
                    ' of reusing the previous row's details.
                    If Not DetalleRecibido Then ChequeDet_DataSet = Nothing
                    Dim FOLIO18 As Integer = 0
                    ' A FolioChequeTmp of 0 inserts a new header and uses the number
                    ' InsertaDB00PT18 returns. Any other value updates that header and deletes its
                    ' temporary policy, so the accounting lines below are generated again from
                    ' scratch.
                    If FolioChequeTmp = 0 Then
                        '   'INSERTA ENCABEZADO DEL MOVIMIENTO A DB00PT18
                        FOLIO18 = InsertaDB00PT18(rowTAB17, TransferenciaInfo, FolioPolizaParametro)

                    Else
                        FOLIO18 = FolioChequeTmp
                        ActualizaDB00PT18(FOLIO18, rowTAB17, TransferenciaInfo, FolioPolizaParametro)
                        'BORRA POLIZA TEMPORAL PARA GENERARLA DE NUEVO 
                        CLS_ImprimeContabilizChequeDAL.BorraPolizaTemporal(FOLIO18)
                    End If

                    'INSERTA DETALLE DEL CHEQUE ESPECIFICO DE CADA FACTURA.
                    If IsNothing(ChequeDet_DataSet) Then

                        ' The condition 1>2 is never true, so no stored detail rows are loaded.
                        ' The dataset only carries the single row added here into cxpDB00pt18_det
                        ' on Update.
                        ChequeDet_DataSet = New CLS_BookDataset("cxpDB00pt18_det", "1>2")
                        '****   INSERTA DETALLE DEL CHEQUE ( cxpDB00PT18_Det )
                        Dim row_ChequeDet As DataRow
                        row_ChequeDet = ChequeDet_DataSet.HeaderTable.NewRow
                        ' The beneficiary, supplier, invoice, amount and IVA come straight from
                        ' the Tab17 row. The five retention columns are fixed at zero for details
                        ' generated this way.
                        row_ChequeDet("CveBen18") = rowTAB17("CveCon17").ToString.Trim
                        row_ChequeDet("DesBen18") = rowTAB17("DesCon17").ToString.Trim
                        row_ChequeDet("IdSupplier") = rowTAB17("IdSupplier").ToString.Trim
                        row_ChequeDet("RFCSupplier") = rowTAB17("RFCSupplier").ToString.Trim

                        row_ChequeDet("NumFactura") = rowTAB17("NumRes17").ToString.Trim
                        row_ChequeDet("CantPagarProv") = rowTAB17("Monto17").ToString.Trim
                        row_ChequeDet("IVAacreditable") = rowTAB17("IVAacreditable").ToString.Trim
                        'INSERTA EN CERO RETENCIONES DE IVA E ISR en DETALLE DE CHEQUE.
                        row_ChequeDet("RetIVA") = 0
                        row_ChequeDet("RetISR") = 0
                        row_ChequeDet("Ret4Fletes") = 0
                        row_ChequeDet("RetIVAxArren") = 0
                        row_ChequeDet("RetISRxArren") = 0

                        ' Folio18 ties the detail to the header number obtained above. It is set
                        ' before Update so the stored row is linked from the start.
                        row_ChequeDet("Folio18") = FOLIO18
                        ChequeDet_DataSet.HeaderTable.Rows.Add(row_ChequeDet)
                        ChequeDet_DataSet.Update()
                    Else
                        ' CurrentRows covers added, modified and unchanged rows but not deleted
                        ' ones. So every live detail supplied by the caller is restamped with this
                        ' header's folio before being saved.
                        Dim rowsChequeDet_DataSet() As DataRow = ChequeDet_DataSet.HeaderTable.Select("", "", DataViewRowState.CurrentRows)
                        For Each rowChequeDet_DataSet As DataRow In rowsChequeDet_DataSet
                            rowChequeDet_DataSet("Folio18") = FOLIO18
                        Next
                        ChequeDet_DataSet.Update()
                    End If

                    ''------ INSERTA PRIMER REGISTRO EN cxpDB00PO14 CORRESPONDIENTE A CREDITO DEL CHEQUE
                    InsertaDB00PO14_Credito(rowTAB17, FOLIO18, UUIDxml)

                    ' Rows are read back from the detail dataset, so a caller-supplied dataset
                    ' with several invoices produces one charge line, and possibly one IVA pair,
                    ' per invoice. For example, a detail with CantPagarProv 1000 yields a 1000
                    ' charge against the 1000 bank credit.
                    Dim rowsChequeDet_DataSet2() As DataRow = ChequeDet_DataSet.HeaderTable.Select("", "", DataViewRowState.CurrentRows)
                    For Each rowChequeDet_DataSet2 As DataRow In rowsChequeDet_DataSet2
                        '***  INSERTA EN LINEAS DE DETALLE (cxpDB00PO14) LOS CARGOS DEL CHEQUE
                        InsertaDB00PO14_Cargo(rowTAB17, rowChequeDet_DataSet2, FOLIO18, UUIDxml)
                        ' ALTA DE CUENTAS DE IVA X ACREDITAR Y ACREDITABLE
                        'BARRER EL DETALLE DEL CHEQUE( cxpDB00PT18_Det )   SI EL IVA es diferente de cero.

                        '************************  configuracion Gral de CxP *************************

                        If ConfigGralInfo.AfectaIVAenChequesCxP = "S" Then
                            ' This is a text comparison. A value stored as "0" skips the IVA
                            ' lines, but a value whose text reads "0.00" differs from "0", so both
                            ' IVA lines are written with that amount.
                            If rowChequeDet_DataSet2("IVAacreditable").ToString.Trim <> "0" Then

                                ''DAR DE ALTA CUENTA DE IVA X ACREDITAR
                                InsertaDB00PO14_IVAxAcreditar(rowTAB17, rowChequeDet_DataSet2, FOLIO18, ConfigGralInfo.CveCtaIvaXacreeditar, UUIDxml)

                                ''DAR DE ALTA CUENTA DE IVA ACREDITABLE
                                InsertaDB00PO14_IVAacreditable(rowTAB17, rowChequeDet_DataSet2, FOLIO18, ConfigGralInfo.CveCtaIvaAcreeditable, UUIDxml)


                            End If
                        End If
                    Next

                    'BORRA EL REGISTRO PROCESADO DE TAB17( cxpManualPagoPT17 )
                    Dim Num_Doc As Integer = 0
                    ' The implicit conversion needs numeric text in num_doc. Rows built by
                    ' RegistroTAB17 carry 0, so for EmisionCheque the delete is requested with
                    ' document number 0.
                    Num_Doc = rowTAB17("num_doc").ToString.Trim
                    GenDoctosPagoBAL.BorraUnDocumentoTab17(Num_Doc)
                End If
            Next

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Builds and stores one cxpDB00PT18 header from a Tab17 row and returns the header number the
    ''' book reports as last assigned. It also picks a default checkbook, applies transfer and
    ''' supplier bank data, and, when a positive numeric policy folio is given, assigns the next
    ''' check number and links the header to that folio.
    ''' </summary>
    Public Function InsertaDB00PT18(ByVal rowTAB17 As DataRow, Optional ByVal TransferenciaInfo As CLS_TransferenciaInfo = Nothing, Optional ByVal FolioPolizaParametro As String = "") As Integer
        Try

            Dim ChequeHeader_DataSet As New CLS_BookDataset("cxpDB00PT18", "1 > 2")
            '****   INSERTA ENCABEZADO DEL CHEQUE ( cxpDB00PT18 )
            Dim row_ChequeHeader As DataRow
            row_ChequeHeader = ChequeHeader_DataSet.HeaderTable.NewRow
            ' The same search key CveBus17 fills both CveBu118 and CveBu218.
            row_ChequeHeader("NumPol18") = rowTAB17("NumPol17").ToString.Trim
            row_ChequeHeader("CveBu118") = rowTAB17("CveBus17").ToString.Trim
            row_ChequeHeader("CveBu218") = rowTAB17("CveBus17").ToString.Trim
            ' The full Monto17 is recorded as total charge and as check amount (Import18), with
            ' the total credit fixed at "0".
            row_ChequeHeader("TotCar18") = rowTAB17("Monto17").ToString.Trim
            row_ChequeHeader("TotCre18") = "0"
            row_ChequeHeader("Status18") = "C"
            row_ChequeHeader("Fcheque18") = "F"
            row_ChequeHeader("CveBen18") = rowTAB17("CveCon17").ToString.Trim
            row_ChequeHeader("DesBen18") = rowTAB17("DesCon17").ToString.Trim
            row_ChequeHeader("Leyend18") = LeyendaCheque
            row_ChequeHeader("Leyend_SN") = ImprimeLeyenda_SN

            row_ChequeHeader("CveBan18") = rowTAB17("CveTipoDocto").ToString.Trim
            row_ChequeHeader("CveFlu18") = CveCtaFlujo
            row_ChequeHeader("Import18") = rowTAB17("Monto17").ToString.Trim
            row_ChequeHeader("Refere18") = rowTAB17("RefMov17").ToString.Trim

            row_ChequeHeader("NumFactura") = rowTAB17("NumRes17").ToString.Trim

            ' IIf evaluates both branches before choosing. A DBNull MontoOriginal or IVAOriginal
            ' becomes 0, and any other value is stored as its trimmed text.
            row_ChequeHeader("MontoOriginal") = IIf(IsDBNull(rowTAB17("MontoOriginal")) = True, 0, rowTAB17("MontoOriginal").ToString.Trim)
            row_ChequeHeader("IVAOriginal") = IIf(IsDBNull(rowTAB17("IVAOriginal")) = True, 0, rowTAB17("IVAOriginal").ToString.Trim)

            row_ChequeHeader("IVAacreditable") = rowTAB17("IVAacreditable").ToString.Trim
            row_ChequeHeader("IdSupplier") = rowTAB17("IdSupplier").ToString.Trim
            row_ChequeHeader("RFCSupplier") = rowTAB17("RFCSupplier").ToString.Trim
            row_ChequeHeader("DescripCveBan") = rowTAB17("DescripTipoDocto").ToString.Trim

            row_ChequeHeader("IdChequera18") = IIf(IsDBNull(rowTAB17("IdChequera17")) = True, 0, rowTAB17("IdChequera17").ToString.Trim)

            Dim ChequeraBAL As New CLS_ChequerasBAL
            Dim ChequeraInfo As New CLS_ChequeraInfo

            'En caso de importacion de CFDl de ingresos sin indicar cuenta 
            'se tomara la cuenta predeterminada
            If (row_ChequeHeader("IdChequera18") = 0) Then
                ChequeraInfo = ChequeraBAL.GetChequeraInfo(rowTAB17("CveTipoDocto").ToString.Trim())
                If (ChequeraInfo IsNot Nothing) Then
                    row_ChequeHeader("IdChequera18") = ChequeraInfo.Id
                End If
            End If

            'Transferencia
            If (TransferenciaInfo IsNot Nothing) Then
                Dim TransferenciaInfoTmp = TransferenciaInfo
                row_ChequeHeader("EsTransferencia") = TransferenciaInfoTmp.EsTransferencia
                row_ChequeHeader("BancoDestExt") = TransferenciaInfoTmp.BancoDestinoExtanjero
                row_ChequeHeader("BancoDestNal") = TransferenciaInfoTmp.BancoDestinoNacional
                row_ChequeHeader("CtaDest") = TransferenciaInfoTmp.CuentaDestino
                row_ChequeHeader("FechaTransaccion") = TransferenciaInfoTmp.FechaTransaccion
                row_ChequeHeader("TipoTransferencia") = If(TransferenciaInfoTmp.TipoTransferencia = "", "DEFA", TransferenciaInfoTmp.TipoTransferencia)
                TransferenciaInfoTmp = Nothing
            End If

            ' Reads the supplier record whose CveCtaContable equals the beneficiary account, with
            ' single quotes doubled for the SQL literal. Because this runs after the transfer
            ' block, a found supplier overwrites BancoDestExt, BancoDestNal and CtaDest taken from
            ' TransferenciaInfo.
            Dim HeaderTableName As String = GetHeaderTableName("eSupplier")
            Dim strSQLBuq As String
            strSQLBuq = "SELECT * FROM " + _
                        HeaderTableName + _
                        " WHERE CveCtaContable='" + rowTAB17("CveCon17").ToString.Trim.Replace("'", "''") + "'" + _
                        " AND num_doc>0"
            'Buscar clave 
            Dim dtResultado As DataTable
            dtResultado = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSQLBuq, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            If dtResultado IsNot Nothing AndAlso dtResultado.Rows.Count > 0 Then
                ' IsDBNull is applied to the result of ToString, which is a string and never
                ' DBNull. The stored value is therefore always the trimmed text, and a DBNull
                ' column becomes an empty string.
                row_ChequeHeader("BancoDestExt") = IIf(IsDBNull(dtResultado(0)("BancoDestExtranjeroSAT").ToString.Trim), "", dtResultado(0)("BancoDestExtranjeroSAT").ToString.Trim)
                row_ChequeHeader("BancoDestNal") = IIf(IsDBNull(dtResultado(0)("BancoDestNalSAT").ToString.Trim), "", dtResultado(0)("BancoDestNalSAT").ToString.Trim)
                row_ChequeHeader("CtaDest") = IIf(IsDBNull(dtResultado(0)("CtaDestSAT").ToString.Trim), "", dtResultado(0)("CtaDestSAT").ToString.Trim)
            Else

            End If
            'FolioPolizaParametro
            If Not String.IsNullOrEmpty(FolioPolizaParametro) AndAlso IsNumeric(FolioPolizaParametro) AndAlso Convert.ToDouble(FolioPolizaParametro) > 0 Then
                If Len(FolioPolizaParametro) = 9 Then
                    row_ChequeHeader("States18") = "CONTA"
                End If

                row_ChequeHeader("FolioPoliza") = FolioPolizaParametro
                row_ChequeHeader("EfecCobrado") = "N"

                ChequeraInfo = ChequeraBAL.GetChequeraInfo(rowTAB17("CveTipoDocto").ToString.Trim(), row_ChequeHeader("IdChequera18"))
                ' The next check number is the checkbook's FolChe20 plus one, for example 41
                ' becoming 42. It is saved back with GrabaFolioCheque before the header itself is
                ' stored.
                Dim NumCheque As Integer = ChequeraInfo.FolChe20 + 1
                row_ChequeHeader("NumCheque") = NumCheque
                ChequeraBAL.GrabaFolioCheque(NumCheque, ChequeraInfo.NumCta20, ChequeraInfo.Id)

            End If

            ChequeHeader_DataSet.HeaderTable.Rows.Add(row_ChequeHeader)
            ChequeHeader_DataSet.Update()

            '------ OBTIENE EL NUMERO DE FOLIO DEL CHEQUE ----
            Dim Num_Doc_Encabezado As Integer = 0
            ' The header number is read back right after Update, from the book's last assigned
            ' number for cxpDB00PT18, rather than from the inserted row.
            Dim clienteBook2 As CLS_Book = New CLS_Book()
            Num_Doc_Encabezado = clienteBook2.GetLastAssignedDocumentNumber("cxpDB00PT18")
            ' Only for positive numeric folios shorter than 9 characters. The new header number is
            ' stored as ID_PT18_FIELD in the session variables keyed by that folio.
            If Not String.IsNullOrEmpty(FolioPolizaParametro) AndAlso IsNumeric(FolioPolizaParametro) AndAlso Convert.ToDouble(FolioPolizaParametro) > 0 AndAlso Len(FolioPolizaParametro) < 9 Then
                Dim clss As CLS_SESS_VARS = New CLS_SESS_VARS(FolioPolizaParametro)
                clss.putVar("ID_PT18_FIELD", Num_Doc_Encabezado)
            End If

            Return Num_Doc_Encabezado

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Writes the bank side of the check: one cxpDB00PO14 line against the bank account in
    ''' CveTipoDocto. It credits the whole Monto17 with a zero charge and links to the header
    ''' through Folio14.
    ''' </summary>
    Public Sub InsertaDB00PO14_Credito(ByVal rowTAB17 As DataRow, ByVal Num_Doc_Encabezado As Integer, Optional ByVal UUIDxml As String = "")
        Try
            '****   INSERTA SEGUNDO REGISTROS EN cxpDB00PO14 CORRESPONDIENTE A BANCOS
            Dim DetalleCheque2_DataSet As New CLS_BookDataset("cxpDB00PO14", "1 > 2")
            Dim row_Detaill As DataRow
            row_Detaill = DetalleCheque2_DataSet.HeaderTable.NewRow
            row_Detaill("NumPol14") = rowTAB17("NumPol17").ToString.Trim
            row_Detaill("CveBu114") = rowTAB17("CveBus17").ToString.Trim
            row_Detaill("CveBu214") = rowTAB17("CveBus17").ToString.Trim
            ' The movement number "0", non-editable flag "N" and NumDep14 "50" are the same
            ' constants used by all four generated line types.
            row_Detaill("NumMov14") = "0"
            row_Detaill("CveCon14") = rowTAB17("CveTipoDocto").ToString.Trim
            row_Detaill("DescripCuenta14") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(rowTAB17("CveTipoDocto").ToString.Trim)
            row_Detaill("isEditable14") = "N"
            row_Detaill("NumDep14") = "50"
            row_Detaill("SalCar14") = "0"
            row_Detaill("SalCre14") = rowTAB17("Monto17").ToString.Trim
            ' The reference joins the beneficiary description and invoice as "<DesCon17> Fact:
            ' <NumRes17>". For example, "PAPELERIA Fact: 1520".
            row_Detaill("RefMov14") = rowTAB17("DesCon17").ToString.Trim + " Fact: " + rowTAB17("NumRes17").ToString.Trim
            ' Both the movement date and document date are the current time, unlike the charge
            ' line, which takes its document date from the Tab17 row.
            row_Detaill("FhaMov14") = Now
            row_Detaill("FhaDoc14") = Now
            row_Detaill("NumRes14") = rowTAB17("NumRes17").ToString.Trim
            row_Detaill("IdSupplier") = rowTAB17("IdSupplier").ToString.Trim
            row_Detaill("ReferPoliza14") = rowTAB17("RefMov17").ToString.Trim
            row_Detaill("Folio14") = Num_Doc_Encabezado
            row_Detaill("UUIDxml") = UUIDxml
            DetalleCheque2_DataSet.HeaderTable.Rows.Add(row_Detaill)
            DetalleCheque2_DataSet.Update()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Writes the charge side for one detail row. It charges CantPagarProv to the beneficiary
    ''' account CveBen18 and takes the invoice and supplier from the detail, not from the Tab17 row.
    ''' </summary>
    Public Sub InsertaDB00PO14_Cargo(ByVal rowTAB17 As DataRow, ByVal rowDetalle As DataRow, ByVal Num_Doc_Encabezado As Integer, Optional ByVal UUIDxml As String = "")
        Try
            '****   INSERTA PRIMER REGISTROS EN cxpDB00PO14 CORRESPONDIENTE A CREDITO DEL CHEQUE
            Dim DetalleCheque2_DataSet As New CLS_BookDataset("cxpDB00PO14", "1 > 2")

            Dim row_Detaill As DataRow
            row_Detaill = DetalleCheque2_DataSet.HeaderTable.NewRow
            row_Detaill("NumPol14") = rowTAB17("NumPol17").ToString.Trim
            row_Detaill("CveBu114") = rowTAB17("CveBus17").ToString.Trim
            row_Detaill("CveBu214") = rowTAB17("CveBus17").ToString.Trim
            row_Detaill("NumMov14") = "0"
            row_Detaill("CveCon14") = rowDetalle("CveBen18").ToString.Trim
            row_Detaill("DescripCuenta14") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(rowDetalle("CveBen18").ToString.Trim)
            row_Detaill("isEditable14") = "N"
            row_Detaill("NumDep14") = "50"
            row_Detaill("SalCar14") = rowDetalle("CantPagarProv").ToString.Trim
            row_Detaill("SalCre14") = "0"
            row_Detaill("RefMov14") = rowDetalle("DesBen18").ToString.Trim + " Fact: " + rowDetalle("numfactura").ToString.Trim
            row_Detaill("FhaMov14") = Now
            ' FhaDoc17 is passed as text, so the column receives whatever that text converts to.
            ' RegistroTAB17 rows carry the moment they were built.
            row_Detaill("FhaDoc14") = rowTAB17("FhaDoc17").ToString.Trim
            row_Detaill("NumRes14") = rowDetalle("numfactura").ToString.Trim
            row_Detaill("IdSupplier") = rowDetalle("IdSupplier").ToString.Trim
            row_Detaill("ReferPoliza14") = rowTAB17("RefMov17").ToString.Trim
            row_Detaill("Folio14") = Num_Doc_Encabezado
            row_Detaill("UUIDxml") = UUIDxml
            DetalleCheque2_DataSet.HeaderTable.Rows.Add(row_Detaill)
            DetalleCheque2_DataSet.Update()

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Credits the IVA-pending account passed in with the detail's IVAacreditable amount. Unlike
    ''' the bank and charge lines, this line leaves FhaDoc14 unset.
    ''' </summary>
    Public Sub InsertaDB00PO14_IVAxAcreditar(ByVal rowTAB17 As DataRow, ByVal rowDetalle As DataRow, ByVal Num_Doc_Encabezado As Integer, ByVal CtaIvaXacreditar As String, Optional ByVal UUIDxml As String = "")
        Try
            '****   INSERTA TERCER  REGISTROS EN cxpDB00PO14 CORRESPONDIENTE A IVA X ACREDITAR CHEQUE
            Dim DetalleCheque2_DataSet As New CLS_BookDataset("cxpDB00PO14", "1 > 2")

            Dim row_Detaill As DataRow
            row_Detaill = DetalleCheque2_DataSet.HeaderTable.NewRow
            row_Detaill("NumPol14") = rowTAB17("NumPol17").ToString.Trim
            row_Detaill("CveBu114") = rowTAB17("CveBus17").ToString.Trim
            row_Detaill("CveBu214") = rowTAB17("CveBus17").ToString.Trim
            row_Detaill("NumMov14") = "0"
            row_Detaill("CveCon14") = CtaIvaXacreditar
            row_Detaill("DescripCuenta14") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CtaIvaXacreditar)
            row_Detaill("isEditable14") = "N"
            row_Detaill("NumDep14") = "50"
            row_Detaill("SalCar14") = "0"
            row_Detaill("SalCre14") = rowDetalle("IVAacreditable").ToString.Trim
            row_Detaill("RefMov14") = rowDetalle("DesBen18").ToString.Trim + " Fact: " + rowDetalle("numfactura").ToString.Trim
            row_Detaill("FhaMov14") = Now
            row_Detaill("ReferPoliza14") = rowTAB17("RefMov17").ToString.Trim
            row_Detaill("IdSupplier") = rowDetalle("IdSupplier").ToString.Trim
            row_Detaill("NumRes14") = rowDetalle("numFactura").ToString.Trim
            row_Detaill("Folio14") = Num_Doc_Encabezado
            row_Detaill("UUIDxml") = UUIDxml
            DetalleCheque2_DataSet.HeaderTable.Rows.Add(row_Detaill)
            DetalleCheque2_DataSet.Update()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of InsertaDB00PO14_IVAxAcreditar. It charges the creditable IVA account with the same
    ''' amount, so the two lines offset each other.
    ''' </summary>
    Public Sub InsertaDB00PO14_IVAacreditable(ByVal rowTAB17 As DataRow, ByVal rowDetalle As DataRow, ByVal Num_Doc_Encabezado As Integer, ByVal CtaIvaAcreditable As String, Optional ByVal UUIDxml As String = "")
        Try
            'INSERTA CUARTO REGISTROS EN cxpDB00PO14 CORRESPONDIENTE A IVA ACREDITABLE DEL CHEQUE
            Dim DetalleCheque2_DataSet As New CLS_BookDataset("cxpDB00PO14", "1 > 2")

            Dim row_Detaill As DataRow
            row_Detaill = DetalleCheque2_DataSet.HeaderTable.NewRow
            row_Detaill("NumPol14") = rowTAB17("NumPol17").ToString.Trim
            row_Detaill("CveBu114") = rowTAB17("CveBus17").ToString.Trim
            row_Detaill("CveBu214") = rowTAB17("CveBus17").ToString.Trim
            row_Detaill("NumMov14") = "0"
            row_Detaill("CveCon14") = CtaIvaAcreditable
            row_Detaill("DescripCuenta14") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CtaIvaAcreditable)
            row_Detaill("isEditable14") = "N"
            row_Detaill("NumDep14") = "50"
            row_Detaill("SalCar14") = rowDetalle("IVAacreditable").ToString.Trim  ' Importe del Iva acred.  
            row_Detaill("SalCre14") = "0"
            row_Detaill("RefMov14") = rowDetalle("DesBen18").ToString.Trim + " Fact: " + rowDetalle("numfactura").ToString.Trim
            row_Detaill("FhaMov14") = Now
            row_Detaill("ReferPoliza14") = rowTAB17("RefMov17").ToString.Trim
            row_Detaill("IdSupplier") = rowDetalle("IdSupplier").ToString.Trim
            row_Detaill("NumRes14") = rowDetalle("numFactura").ToString.Trim
            row_Detaill("Folio14") = Num_Doc_Encabezado
            row_Detaill("UUIDxml") = UUIDxml
            DetalleCheque2_DataSet.HeaderTable.Rows.Add(row_Detaill)
            DetalleCheque2_DataSet.Update()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Copies a caller-built movement row, with the same column names as cxpDB00PO14, into a new
    ''' line under the given header. It is marked editable ("S"). The invoice, supplier and policy
    ''' reference are blanked to "0", "0" and "" instead of being copied, and no UUIDxml is written.
    ''' </summary>
    Public Sub InsertaDB00PO14_MovtoAdicional(ByVal rowMovto As DataRow, ByVal Num_Doc_Encabezado As Integer)
        Try
            '****   INSERTA SEGUNDO REGISTROS EN cxpDB00PO14 CORRESPONDIENTE A BANCOS
            Dim DetalleCheque2_DataSet As New CLS_BookDataset("cxpDB00PO14", "1 > 2")

            Dim row_Detaill As DataRow
            row_Detaill = DetalleCheque2_DataSet.HeaderTable.NewRow
            row_Detaill("NumPol14") = rowMovto("NumPol14").ToString.Trim
            row_Detaill("CveBu114") = rowMovto("CveBu114").ToString.Trim
            row_Detaill("CveBu214") = rowMovto("CveBu214").ToString.Trim
            row_Detaill("NumMov14") = "0"
            row_Detaill("CveCon14") = rowMovto("cvecon14").ToString.Trim
            row_Detaill("DescripCuenta14") = rowMovto("descripCuenta14").ToString.Trim
            row_Detaill("isEditable14") = "S"
            row_Detaill("NumDep14") = rowMovto("NumDep14").ToString.Trim
            row_Detaill("SalCar14") = rowMovto("SalCar14").ToString.Trim
            row_Detaill("SalCre14") = rowMovto("SalCre14").ToString.Trim
            row_Detaill("RefMov14") = rowMovto("refmov14").ToString.Trim
            row_Detaill("FhaMov14") = Now
            row_Detaill("FhaDoc14") = Now
            row_Detaill("NumRes14") = "0"
            row_Detaill("IdSupplier") = "0"
            row_Detaill("ReferPoliza14") = ""
            row_Detaill("CveServicio14") = rowMovto("CveServicio14").ToString.Trim
            row_Detaill("Folio14") = Num_Doc_Encabezado
            DetalleCheque2_DataSet.HeaderTable.Rows.Add(row_Detaill)
            DetalleCheque2_DataSet.Update()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Loads check defaults from the first cxpTab97 row with num_doc &gt; 0. When no such row
    ''' exists, CveCtaFlujo and LeyendaCheque keep the values already held by this instance.
    ''' </summary>
    Private Sub LoadTab97()
        Try

            Dim dt As DataTable = Nothing
            Dim HeaderTableName As String = GetHeaderTableName("cxpTab97")
            Dim strQuery As String = "SELECT * FROM " + _
                                     HeaderTableName + _
                                     " WHERE num_doc>0"
            dt = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strQuery, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                'seleccionar cuenta de flujo y leyenda de cheque 

                If IsDBNull(dt.Rows(0)("CveFlu97")) Then
                    CveCtaFlujo = 0
                Else
                    If String.IsNullOrEmpty(dt.Rows(0)("CveFlu97")) Then
                        CveCtaFlujo = 0
                    Else
                        CveCtaFlujo = dt.Rows(0)("CveFlu97")
                    End If
                End If

                ' Overwrites the legend each time defaults load. EmisionCheque relies on this
                ' running before it assigns the captured legend.
                LeyendaCheque = dt.Rows(0)("Leyenda97").ToString.Trim
            Else
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Single-check entry point. It loads defaults, applies the captured legend and print flag over
    ''' them, wraps the captured values in a one-row Tab17 table and processes it. FolioChequeTmp is
    ''' converted implicitly to Integer: "0" creates a new header and any other number updates that
    ''' header.
    ''' </summary>
    Public Function EmisionCheque(ByVal CtaChequera As String, ByVal IdChequera As String, ByVal FolioChequeTmp As String, ByVal NumPoliza As String, ByVal CtaBeneficiario As String, ByVal CveBusqueda As String, ByVal LeyendaCapt As String, ByVal NumFactura As Int64, ByVal Cantidad As Double, ByVal IVAacreditable As Double, ByVal Referencia As String, ByVal IdSupplier As Integer, ByVal RFCSupplier As String, ByVal DescripCuenta As String, ByVal DescripTipoDocto As String, ByVal ChequeDet_dataset As CLS_BookDataset, ByVal ImprimeLeyenda As String) As Boolean
        Try

            '****** OBTENER VALORES POR DEFAULT PARA GENERAR CHEQUES DE TABLA TAB97 *****'
            LoadTab97()
            ' Assigned after LoadTab97 so the captured legend replaces the Leyenda97 default
            ' instead of being overwritten by it.
            LeyendaCheque = LeyendaCapt
            ImprimeLeyenda_SN = ImprimeLeyenda
            ConfigGralInfo = ConfigGralBAL.GetEntityObject()

            '*** 1. Insertar Registro en Tabla Auxiliar cxpTablaAuxiliarGeneraPT18
            Dim dtTAB17 As DataTable = RegistroTAB17(NumPoliza, CtaBeneficiario, CveBusqueda, NumFactura, Cantidad, IVAacreditable, Referencia, IdSupplier, RFCSupplier, DescripCuenta, DescripTipoDocto, CtaChequera, IdChequera)

            BarreRegistros(dtTAB17, FolioChequeTmp, ChequeDet_dataset)
            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Same flow as the shorter overload, plus transfer data, a policy folio (which drives check
    ''' numbering and the session link in InsertaDB00PT18) and the CFDI UUID stamped on every
    ''' accounting line.
    ''' </summary>
    Public Function EmisionCheque(ByVal CtaChequera As String, ByVal IdChequera As String, ByVal FolioChequeTmp As String, ByVal NumPoliza As String, ByVal CtaBeneficiario As String, ByVal CveBusqueda As String, ByVal LeyendaCapt As String, ByVal NumFactura As Int64, ByVal Cantidad As Double, ByVal IVAacreditable As Double, ByVal Referencia As String, ByVal IdSupplier As Integer, ByVal RFCSupplier As String, ByVal DescripCuenta As String, ByVal DescripTipoDocto As String, ByVal ChequeDet_dataset As CLS_BookDataset, ByVal ImprimeLeyenda As String, ByVal TransferenciaInfo As CLS_TransferenciaInfo, ByVal FolioPolizaParametro As String, Optional ByVal UUIDxml As String = "") As Boolean
        Try

            '****** OBTENER VALORES POR DEFAULT PARA GENERAR CHEQUES DE TABLA TAB97 *****'
            LoadTab97()
            LeyendaCheque = LeyendaCapt
            ImprimeLeyenda_SN = ImprimeLeyenda
            ConfigGralInfo = ConfigGralBAL.GetEntityObject()

            '*** 1. Insertar Registro en Tabla Auxiliar cxpTablaAuxiliarGeneraPT18
            Dim dtTAB17 As DataTable = RegistroTAB17(NumPoliza, CtaBeneficiario, CveBusqueda, NumFactura, Cantidad, IVAacreditable, Referencia, IdSupplier, RFCSupplier, DescripCuenta, DescripTipoDocto, CtaChequera, IdChequera)

            BarreRegistros(dtTAB17, FolioChequeTmp, ChequeDet_dataset, TransferenciaInfo, FolioPolizaParametro, UUIDxml)
            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds an in-memory Tab17-shaped table holding one row marked SelPag17 = "S", so
    ''' BarreRegistros will process it. Nothing here stores the row in the database. The untyped
    ''' parameters are Object and are converted by the column types when assigned.
    ''' </summary>
    Public Function RegistroTAB17(ByVal NumPoliza, ByVal CtaBeneficiario, ByVal CveBusqueda, ByVal NumFactura, ByVal Cantidad, ByVal IVAacreditable, ByVal Referencia, ByVal IdSupplier, ByVal RFCSupplier, ByVal DescripCuenta, ByVal DescripTipoDocto, ByVal CtaChequera, ByVal IdChequera) As DataTable
        Dim DoctosPagoBAL As New CLS_GenDoctosPagoBAL()
        Try
            Dim dtTAB17 As DataTable = Nothing
            dtTAB17 = DoctosPagoBAL.GetEstructuraTab17()

            Dim row17 As DataRow
            row17 = dtTAB17.NewRow
            ' num_doc 0 marks a row that never came from the stored table. BarreRegistros still
            ' passes it to BorraUnDocumentoTab17.
            row17("num_doc") = 0
            row17("CveCon17") = CtaBeneficiario
            row17("NumPol17") = NumPoliza
            row17("NumRes17") = NumFactura
            row17("CveBus17") = CveBusqueda
            row17("FhaMov17") = Now
            row17("FhaDoc17") = Now
            row17("MONTO17") = Cantidad
            row17("RefMov17") = Referencia
            row17("SelPag17") = "S"
            row17("DesCon17") = DescripCuenta
            row17("FhaCor17") = Now
            row17("IVAacreditable") = IVAacreditable
            row17("IdSupplier") = IdSupplier
            row17("RFCSupplier") = RFCSupplier
            ' The captured bank account goes into CveTipoDocto, which later becomes the header's
            ' CveBan18 and the credit line's account.
            row17("CveTipoDocto") = CtaChequera
            row17("DescripTipoDocto") = DescripTipoDocto
            row17("IdChequera17") = IdChequera
            dtTAB17.Rows.Add(row17)

            Return dtTAB17
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Rewrites an existing cxpDB00PT18 header with the same fields the insert sets from the Tab17
    ''' row and the legend and flow fields, plus transfer data when given, then saves it. It does
    ''' not redo the MontoOriginal/IVAOriginal columns, the default checkbook lookup, the supplier
    ''' bank lookup or check numbering, and it always returns Nothing.
    ''' </summary>
    Public Function ActualizaDB00PT18(ByVal Num_Doc_Encabezado As Integer, ByVal rowTAB17 As DataRow, Optional ByVal TransferenciaInfo As CLS_TransferenciaInfo = Nothing, Optional ByVal FolioPolizaParametro As String = "")
        Try

            Dim bookBAL As New CLS_Book()
            Dim bookInfo As New CLS_BookInfo()
            bookInfo = bookBAL.GetBook("cxpDB00PT18")
            Dim book_Documento As New CLS_Book_Document(bookInfo)
            ' dtEnc.Rows(0) is used below as the header for this number, so the document must
            ' exist for Num_Doc_Encabezado.
            book_Documento.SetNumDocto(Num_Doc_Encabezado)

            book_Documento.dtEnc.Rows(0)("NumPol18") = rowTAB17("NumPol17").ToString.Trim
            book_Documento.dtEnc.Rows(0)("CveBu118") = rowTAB17("CveBus17").ToString.Trim
            book_Documento.dtEnc.Rows(0)("CveBu218") = rowTAB17("CveBus17").ToString.Trim
            book_Documento.dtEnc.Rows(0)("TotCar18") = rowTAB17("Monto17").ToString.Trim
            book_Documento.dtEnc.Rows(0)("TotCre18") = "0"
            book_Documento.dtEnc.Rows(0)("Status18") = "C"
            book_Documento.dtEnc.Rows(0)("Fcheque18") = "F"
            book_Documento.dtEnc.Rows(0)("CveBen18") = rowTAB17("CveCon17").ToString.Trim
            book_Documento.dtEnc.Rows(0)("DesBen18") = rowTAB17("DesCon17").ToString.Trim
            book_Documento.dtEnc.Rows(0)("Leyend18") = LeyendaCheque
            book_Documento.dtEnc.Rows(0)("Leyend_SN") = ImprimeLeyenda_SN

            book_Documento.dtEnc.Rows(0)("CveBan18") = rowTAB17("CveTipoDocto").ToString.Trim
            book_Documento.dtEnc.Rows(0)("CveFlu18") = CveCtaFlujo
            book_Documento.dtEnc.Rows(0)("Import18") = rowTAB17("Monto17").ToString.Trim
            book_Documento.dtEnc.Rows(0)("Refere18") = rowTAB17("RefMov17").ToString.Trim
            book_Documento.dtEnc.Rows(0)("NumFactura") = rowTAB17("NumRes17").ToString.Trim
            book_Documento.dtEnc.Rows(0)("IVAacreditable") = rowTAB17("IVAacreditable").ToString.Trim
            book_Documento.dtEnc.Rows(0)("IdSupplier") = rowTAB17("IdSupplier").ToString.Trim
            book_Documento.dtEnc.Rows(0)("RFCSupplier") = rowTAB17("RFCSupplier").ToString.Trim
            book_Documento.dtEnc.Rows(0)("DescripCveBan") = rowTAB17("DescripTipoDocto").ToString.Trim
            ' Copied as trimmed text without the DBNull-to-0 or default checkbook handling the
            ' insert path applies.
            book_Documento.dtEnc.Rows(0)("IdChequera18") = rowTAB17("IdChequera17").ToString.Trim

            If (TransferenciaInfo IsNot Nothing) Then
                Dim TransferenciaInfoTmp = TransferenciaInfo
                book_Documento.dtEnc.Rows(0)("EsTransferencia") = TransferenciaInfoTmp.EsTransferencia
                book_Documento.dtEnc.Rows(0)("BancoDestExt") = TransferenciaInfoTmp.BancoDestinoExtanjero
                book_Documento.dtEnc.Rows(0)("BancoDestNal") = TransferenciaInfoTmp.BancoDestinoNacional
                book_Documento.dtEnc.Rows(0)("CtaDest") = TransferenciaInfoTmp.CuentaDestino
                book_Documento.dtEnc.Rows(0)("FechaTransaccion") = TransferenciaInfoTmp.FechaTransaccion
                book_Documento.dtEnc.Rows(0)("TipoTransferencia") = If(TransferenciaInfoTmp.TipoTransferencia = "", "DEFA", TransferenciaInfoTmp.TipoTransferencia)
                TransferenciaInfoTmp = Nothing
            End If

            If Not String.IsNullOrEmpty(FolioPolizaParametro) AndAlso IsNumeric(FolioPolizaParametro) AndAlso Convert.ToDouble(FolioPolizaParametro) > 0 Then
            End If
            book_Documento.Save()

        Catch ex As Exception
            Throw ex
        End Try
        Return Nothing
    End Function


End Class
End Namespace
