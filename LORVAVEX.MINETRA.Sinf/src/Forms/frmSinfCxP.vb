' Plain screens of Sinf's payables and cheque options, written from
' the options that open them (CLS_MenuOption) and the SinfCore routines they run.
Imports DevExpress.XtraEditors
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

''' <summary>Documents to pay (eTAB17): GENERAR takes the unpaid supplier invoices of an account up to a cut date,
''' SELECCIONAR marks them for payment, REPORTE lists them.</summary>
Public Class frmDoctosParaPago
    Inherits frmSinfProceso
    ''' <summary>
    ''' Modo decides at Load which buttons exist and what is listed. Any value other than GENERAR or
    ''' SELECCIONAR behaves as REPORTE.
    ''' </summary>
    Public Property Modo As String = "REPORTE"
    Private ReadOnly Cuenta As TextEdit = AgregaEditor(Of TextEdit)("Cuenta proveedor")
    Private ReadOnly Corte As DateEdit = AgregaEditor(Of DateEdit)("Fecha de corte")
    ''' <summary>
    ''' One BAL instance serves every button for the life of the form.
    ''' </summary>
    Private ReadOnly Bal As New CLS_GenDoctosPagoBAL()

    Public Sub New()
        MyBase.New("Documentos para pago")
        Corte.DateTime = Today
    End Sub

    ''' <summary>
    ''' The buttons are added at Load instead of in the constructor because they depend on Modo,
    ''' which the caller sets after construction.
    ''' </summary>
    Private Sub frmDoctosParaPago_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = "Documentos para pago: " & Modo
        Select Case Modo
            Case "GENERAR"
                ' Invoices are read for the trimmed supplier account. The cut date is passed both
                ' as month and year text and as a date.
                AgregaBoton("Cargar facturas", Sub() Muestra(New CLS_PolizasCHEQUESbal().GetFacturasPorPagar(Cuenta.Text.Trim, Corte.DateTime.Month.ToString, Corte.DateTime.Year.ToString, Corte.DateTime)))
                AgregaBoton("Generar documentos", Sub()
                                                      ' All rows currently in the grid are saved as
                                                      ' documents for the cut date, and the grid then
                                                      ' shows the eTAB17 documents.
                                                      Bal.GrabaDoctosGenerar(Tabla, Corte.DateTime)
                                                      Muestra(Bal.GetDocumentosTab17())
                                                  End Sub)
            Case "SELECCIONAR"
                AgregaBoton("Por pagar", Sub() Muestra(Bal.GetDocumentosTab17_NoSeleccionados()))
                AgregaBoton("Seleccionados", Sub() Muestra(Bal.GetDocumentosTab17_Seleccionados()))
                AgregaBoton("Seleccionar / quitar", AddressOf Marca)
                ' SELECCIONAR opens on the documents not yet selected.
                Muestra(Bal.GetDocumentosTab17_NoSeleccionados())
            Case Else
                Muestra(Bal.GetDocumentosTab17())
        End Select
    End Sub

    Private Sub Marca()
        Dim r = View.GetFocusedDataRow()
        If r Is Nothing Then Throw New Exception("Elija un documento.")
        ' The status toggles: "S" becomes "N", and any other value becomes "S".
        Dim status = If(r("SelPag17").ToString = "S", "N", "S")
        Bal.CambiaStatusDoctosPago(CInt(r("num_doc")), status)
        ' The grid then shows the list the document just left. A newly selected one goes back to
        ' the unselected list, and a removed one goes back to the selected list.
        Muestra(If(status = "S", Bal.GetDocumentosTab17_NoSeleccionados(), Bal.GetDocumentosTab17_Seleccionados()))
    End Sub
End Class

''' <summary>Printing and posting of cheques (book cxpDB00pt18): the focused cheque is printed with the cheque report
''' and posted as a journal entry.</summary>
Public Class xSIP140010
    Inherits frmSinfProceso
    Private ReadOnly Fecha As DateEdit = AgregaEditor(Of DateEdit)("Fecha póliza")

    Public Sub New()
        MyBase.New("Impresión y contabilización de cheques")
        Fecha.DateTime = Today
        ' The rows must carry NumCheque, IdChequera18, CveBan18 and num_doc, which the other
        ' buttons read.
        AgregaBoton("Cargar", Sub() Muestra(New CLS_DB00pt18BAL().GetChequesTransferenciasTable()))
        AgregaBoton("Imprimir", Sub()
                                    Dim r = Fila()
                                    ' One cheque is printed by passing its NumCheque as both start
                                    ' and end of the range.
                                    ImprimeChequePoliza(CInt(r("NumCheque")), CInt(r("NumCheque")), r("IdChequera18").ToString, r("CveBan18").ToString)
                                End Sub)
        AgregaBoton("Contabilizar", Sub()
                                        Dim r = Fila()
                                        ' As CLS_MenuOption's supplier advance does: the checkbook's next number, which a cheque (not a transfer) then uses up.
                                        Dim chequeras As New CLS_ChequerasBAL()
                                        ' The checkbook is looked up by the row's bank key and
                                        ' checkbook id to get its last used folio and whether it
                                        ' issues transfers.
                                        Dim info = chequeras.GetChequeraInfo(r("CveBan18").ToString, CInt(r("IdChequera18")))
                                        ' The next number is last folio + 1, so a checkbook at 150
                                        ' posts the cheque as 151. That number is passed for
                                        ' transfers too.
                                        Dim folio = New CLS_ImprimeContabilizChequeBAL().ContabilizaCheque(CInt(r("num_doc")), info.FolChe20 + 1, Fecha.DateTime, info.esTransferencia)
                                        ' The stored folio advances only after the posting returns
                                        ' and only for cheques, so a transfer leaves 150 in place.
                                        ' A posting that throws leaves the folio unchanged.
                                        If Not info.esTransferencia Then chequeras.GrabaFolioCheque(info.FolChe20 + 1, info.CveCon20, info.Id)
                                        MessageBox.Show("Póliza del cheque: " & folio, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    End Sub)
    End Sub

    ''' <summary>
    ''' Shared guard of the Imprimir and Contabilizar buttons. It throws when no row is focused.
    ''' </summary>
    Private Function Fila() As DataRow
        Dim r = View.GetFocusedDataRow()
        If r Is Nothing Then Throw New Exception("Elija un cheque.")
        Return r
    End Function

    ''' <summary>Prints cheques ChequeInicial..ChequeFinal of a checkbook with the report "cxpCheque1".</summary>
    Public Sub ImprimeChequePoliza(ByVal ChequeInicial As Integer, ByVal ChequeFinal As Integer, ByVal idChequera As String, ByVal CveChequera As String)
        ' The cheque layout is the installed report named "cxpCheque1". A missing report stops
        ' printing with an exception.
        Dim rpi = New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL().GetReport("cxpCheque1")
        If rpi Is Nothing Then Throw New Exception("No existe el reporte cxpCheque1.")
        ' The report receives start cheque, end cheque and checkbook id, in this order.
        Dim prm As New ArrayList From {ChequeInicial, ChequeFinal, idChequera}
        Call New LORVAVEX.MINETRA.WinForms.eBook.CLS_Report().PerformReport(rpi.Id, prm, 0)
    End Sub
End Class

''' <summary>Cheques in transit / bank reconciliation: posted cheques of all checkbooks; the focused one is marked as cashed.</summary>
Public Class frmChequesConciliac
    Inherits frmSinfProceso
    Private ReadOnly Bal As New CLS_ImprimeContabilizChequeBAL()

    Public Sub New()
        MyBase.New("Cheques en tránsito")
        ' Cargar and Load fill the grid with the same list of posted cheques from all checkbooks.
        AgregaBoton("Cargar", Sub() Muestra(Bal.GetChequesContabilizadosTodasLasChequeras()))
        AgregaBoton("Marcar cobrado", Sub() Marca("S"))
        AgregaBoton("Marcar en tránsito", Sub() Marca("N"))
    End Sub

    Private Sub frmChequesConciliac_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Muestra(Bal.GetChequesContabilizadosTodasLasChequeras())
    End Sub

    Private Sub Marca(ByVal status As String)
        Dim r = View.GetFocusedDataRow()
        If r Is Nothing Then Throw New Exception("Elija un cheque.")
        ' "S" marks the cheque as cashed and "N" as in transit, matching the two buttons.
        Bal.CambiaStatusCheque_EfectivamenteCobradoTransito(CInt(r("num_doc")), status)
        ' The whole list is reloaded so the grid shows the new status.
        Muestra(Bal.GetChequesContabilizadosTodasLasChequeras())
    End Sub
End Class

''' <summary>DIOT file: the cashed cheques not yet reported up to the month's end, as the installed DIOT report (cxpRerporteDIOT) selects them,
''' written one line per cheque (pipe separated: supplier's RFC, amount) and marked as reported.</summary>
Public Class frmGeneraArchivoDIOT
    Inherits frmSinfProceso
    Private ReadOnly Bal As New CLS_ImprimeContabilizChequeBAL()
    Private ReadOnly MesEdit As SpinEdit = AgregaEditor(Of SpinEdit)("Mes", 60)
    Private ReadOnly AnioEdit As SpinEdit = AgregaEditor(Of SpinEdit)("Año", 80)

    Public Sub New()
        MyBase.New("Genera archivo DIOT")
        MesEdit.DecimalPlaces = 0 : AnioEdit.DecimalPlaces = 0 : AnioEdit.ThousandsSeparator = False
        MesEdit.Value = Today.Month : AnioEdit.Value = Today.Year
        AgregaBoton("Cargar", Sub() Muestra(Cheques()))
        AgregaBoton("Generar archivo", AddressOf Genera)
    End Sub

    Private Function Cheques() As DataTable
        ' The report's only parameter is the month's last day. It is computed as the first of the
        ' chosen month, plus one month, minus one day, which gives the right day for months of 28
        ' to 31 days.
        Return LORVAVEX.MINETRA.WinForms.eBook.CLS_Report.GetData(New CLS_ReportBAL().GetReport("cxpRerporteDIOT"), {New Date(CInt(AnioEdit.Value), CInt(MesEdit.Value), 1).AddMonths(1).AddDays(-1)})
    End Function

    Private Sub Genera()
        ' The report is run again before writing, so the file and the cheques marked below come
        ' from the same current data.
        Muestra(Cheques())
        Using d As New SaveFileDialog With {.Filter = "Texto (*.txt)|*.txt", .FileName = String.Format("DIOT{0}{1:00}.txt", AnioEdit.Value, MesEdit.Value)}
            If d.ShowDialog(Me) <> DialogResult.OK Then Return
            ' c returns "" for a column the report result lacks, instead of throwing.
            Dim c = Function(r As DataRow, n As String) If(r.Table.Columns.Contains(n), Convert.ToString(r(n)), "")
            ' Each line is "04|85|" plus the RFC, four empty fields and the amount. For example,
            ' RFC R and amount A give "04|85|R|||||A".
            IO.File.WriteAllLines(d.FileName, Tabla.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", "04", "85", c(r, "RFCSupplier"), "", "", "", "", c(r, "Import18"))))
            ' Each written cheque is marked as reported for the chosen month and year, but only
            ' after the file has been written. A cancelled save dialog returns before this, so
            ' nothing is marked.
            For Each r As DataRow In Tabla.Rows
                Bal.Cheque_ReportadoDIOT(CInt(r("num_doc")), CInt(MesEdit.Value), CInt(AnioEdit.Value))
            Next
        End Using
        MessageBox.Show("Archivo DIOT generado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
End Class

''' <summary>Bank deposits (Privemex) with the client's RFC: the chosen deposit is related to its client's open invoices
''' and posted as their payment into the bank account.</summary>
Public Class frmRelacionDepositos
    Inherits frmSinfProceso
    Private ReadOnly Banco As TextEdit = AgregaEditor(Of TextEdit)("Cuenta banco")
    Private ReadOnly Fecha As DateEdit = AgregaEditor(Of DateEdit)("Fecha")
    ''' <summary>
    ''' Facturas sets this and a successful Contabiliza clears it, so every posting needs Facturas
    ''' to be run first.
    ''' </summary>
    Private Deposito As SinfCore.EntityObjects.CLS_PrivemexDepositosInfo
    ''' <summary>
    ''' The client's account key, taken from the depositor when Facturas runs. It is used for the
    ''' invoice list and the posting.
    ''' </summary>
    Private Cliente As String = ""

    Public Sub New()
        MyBase.New("Relación Depósitos")
        AgregaBoton("Cargar", Sub() Muestra(New CLS_PrivemexDepositosBAL().GetDepositosWithRFC()))
        AgregaBoton("Facturas del cliente", AddressOf Facturas)
        AgregaBoton("Contabilizar pago", AddressOf Contabiliza)
    End Sub

    ''' <summary>The focused deposit and the open invoices of its client (the depositor's alias is the client's num_doc).</summary>
    Private Sub Facturas()
        Dim r = View.GetFocusedDataRow()
        ' The Folio column is checked so the button only works while the grid lists deposits, not
        ' invoices.
        If r Is Nothing OrElse Not r.Table.Columns.Contains("Folio") Then Throw New Exception("Elija un depósito.")
        Deposito = New CLS_PrivemexDepositosBAL().GetEntityObjectWithDetails(CInt(r("Folio")))
        ' The depositor's alias is read as the client's num_doc. CInt requires it to be numeric.
        Dim c = New CoreFoundation.eBook.BusinessLayer.DefaultBooks.Client().GetClient("", CInt(Deposito.AliasDepositante))
        If c Is Nothing OrElse c.CveCtaContable = "" Then Throw New Exception("El cliente del depósito no tiene cuenta contable.")
        ' The payment date defaults to the deposit's date and can be edited before posting.
        Cliente = c.CveCtaContable : Fecha.DateTime = Deposito.Fecha
        Muestra(New CLS_ContabilizaPagoCxCbal().GetFacturasPorCobrar_NoSaldadas(Cliente))
    End Sub

    ''' <summary>What is left of the deposit pays the chosen invoices in turn, each up to its balance; the deposit keeps
    ''' them as its detail and is settled when nothing is left.</summary>
    Private Sub Contabiliza()
        If Deposito Is Nothing Then Throw New Exception("Elija un depósito y las facturas que paga.")
        ' resto is the received amount minus what earlier detail lines already paid. For example,
        ' 1000 received and 300 already applied leave 700.
        Dim resto = Deposito.MontoRecibido - Deposito.Detalle.Sum(Function(d) d.ImpPagado), polizas As New List(Of Integer)
        ' Only the grid's selected rows are paid, taken in the order GetSelectedRows returns them.
        For Each f In View.GetSelectedRows().Select(Function(h) View.GetDataRow(h))
            ' With 700 left and balances of 500 and 400, the first invoice gets 500 and the second
            ' gets 200.
            Dim saldo = CDbl(f("SALDO_PENDIENTE")), pago = Math.Min(resto, saldo)
            ' Rows are skipped once nothing is left or when an invoice has no positive balance.
            If pago <= 0 Then Continue For
            ' VAT is taken on the part actually paid, the same way as in the single-payment
            ' screen.
            Dim iva = frmPagosPolizasCxC.IvaPagado(CStr(f("SerieReferencia")), CStr(f("numReferencia")), pago) ' as PAGOS_CXC posts it
            ' Each invoice gets its own posting, passed an empty UUID. The returned entry numbers
            ' are collected for the message.
            polizas.Add(New CLS_ContabilizaPagoCxCbal().ContabilizaPagoCxC("", Cliente, CInt(f("numReferencia")), Banco.Text.Trim, pago, iva, Fecha.DateTime))
            ' The detail line records the invoice's balance before and after this payment, so a
            ' later run starts from the deposit's reduced remainder.
            Deposito.Detalle.Add(New SinfCore.EntityObjects.CLS_PrivemexDepositosDETInfo With {.Serie = CStr(f("SerieReferencia")), .Folio = CStr(f("numReferencia")),
                .InvoiceDate = CDate(f("FechaDocumento")), .Moneda = CStr(f("Moneda")), .Paridad = CDbl(f("Paridad")), .ImpSaldoAnt = saldo, .ImpPagado = pago, .SaldoActual = saldo - pago})
            resto -= pago
        Next
        ' When no invoice received money, nothing has been posted and the deposit is not saved.
        If polizas.Count = 0 Then Throw New Exception("Elija las facturas con saldo que paga el depósito.")
        ' "1" marks the deposit as fully used; any remainder keeps it "0" for later postings.
        Deposito.Saldado = If(resto <= 0, "1", "0")
        Call New CLS_PrivemexDepositosBAL().SaveWithDetails(Deposito)
        ' Clearing the deposit forces Facturas to reload it, with its saved detail, before another
        ' posting.
        Deposito = Nothing
        MessageBox.Show("Pago contabilizado, póliza(s): " & String.Join(", ", polizas), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Muestra(New CLS_PrivemexDepositosBAL().GetDepositosWithRFC())
    End Sub
End Class

''' <summary>Withholdings of the cheque line being captured (IVA, ISR, 4% freight, IVA and ISR on leases).</summary>
Public Class frmChequesRetenciones
    Inherits frmSinfProceso
    ''' <summary>
    ''' The array order fixes which field each property reads: 0 IVA, 1 ISR, 2 freight, 3 lease IVA,
    ''' 4 lease ISR.
    ''' </summary>
    Private ReadOnly Campos() As SpinEdit = {AgregaEditor(Of SpinEdit)("Ret. IVA", 90), AgregaEditor(Of SpinEdit)("Ret. ISR", 90), AgregaEditor(Of SpinEdit)("Ret. 4% fletes", 90),
                                            AgregaEditor(Of SpinEdit)("Ret. IVA arrend.", 90), AgregaEditor(Of SpinEdit)("Ret. ISR arrend.", 90)}
    Public Sub New()
        MyBase.New("Retenciones")
        Grid.Visible = False
        Size = New Size(560, 180)
        ' Aceptar only closes with OK. The caller reads the values through the properties
        ' afterwards.
        AgregaBoton("Aceptar", Sub() DialogResult = DialogResult.OK)
        AgregaBoton("Cancelar", Sub() DialogResult = DialogResult.Cancel)
    End Sub
    Public Property RetIVA As Double
        Get
            ' SpinEdit.Value is Decimal and widens to the Double result.
            Return Campos(0).Value
        End Get
        Set(value As Double)
            ' The Double is converted to Decimal for the editor. The other four properties follow
            ' the same pattern on their own slots.
            Campos(0).Value = CDec(value)
        End Set
    End Property
    Public Property RetISR As Double
        Get
            Return Campos(1).Value
        End Get
        Set(value As Double)
            Campos(1).Value = CDec(value)
        End Set
    End Property
    Public Property Ret4Fletes As Double
        Get
            Return Campos(2).Value
        End Get
        Set(value As Double)
            Campos(2).Value = CDec(value)
        End Set
    End Property
    Public Property RetIVAxArren As Double
        Get
            Return Campos(3).Value
        End Get
        Set(value As Double)
            Campos(3).Value = CDec(value)
        End Set
    End Property
    Public Property RetISRxArren As Double
        Get
            Return Campos(4).Value
        End Get
        Set(value As Double)
            Campos(4).Value = CDec(value)
        End Set
    End Property
End Class

''' <summary>Transfer data of the cheque (date, kind, destination bank and account).</summary>
Public Class frmChequesTransferencia
    Inherits frmSinfProceso
    ''' <summary>
    ''' If set before showing, this pre-fills the editors. Aceptar replaces it with a new object
    ''' that the caller reads after OK.
    ''' </summary>
    Public Property TransferenciaInfo As SinfCore.EntityObjects.CLS_TransferenciaInfo
    Private ReadOnly Fecha As DateEdit = AgregaEditor(Of DateEdit)("Fecha")
    Private ReadOnly Tipo As TextEdit = AgregaEditor(Of TextEdit)("Tipo", 60)
    Private ReadOnly BancoNal As TextEdit = AgregaEditor(Of TextEdit)("Banco nacional")
    Private ReadOnly BancoExt As TextEdit = AgregaEditor(Of TextEdit)("Banco extranjero")
    Private ReadOnly Cuenta As TextEdit = AgregaEditor(Of TextEdit)("Cuenta destino")

    Public Sub New()
        MyBase.New("Transferencia")
        Grid.Visible = False
        Size = New Size(700, 200)
        Fecha.DateTime = Today
        AgregaBoton("Aceptar", AddressOf Acepta)
        AgregaBoton("Cancelar", Sub() DialogResult = DialogResult.Cancel)
    End Sub

    Private Sub frmChequesTransferencia_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If TransferenciaInfo Is Nothing Then Return
        ' Date.MinValue counts as no date, so the editor keeps today's date.
        If TransferenciaInfo.FechaTransaccion > Date.MinValue Then Fecha.DateTime = TransferenciaInfo.FechaTransaccion
        Tipo.Text = TransferenciaInfo.TipoTransferencia : BancoNal.Text = TransferenciaInfo.BancoDestinoNacional
        BancoExt.Text = TransferenciaInfo.BancoDestinoExtanjero : Cuenta.Text = TransferenciaInfo.CuentaDestino
    End Sub

    Private Sub Acepta()
        ' A new object is built, so only the fields edited here are carried. EsTransferencia is
        ' set to "S" every time.
        TransferenciaInfo = New SinfCore.EntityObjects.CLS_TransferenciaInfo With {.EsTransferencia = "S", .FechaTransaccion = Fecha.DateTime,
            .TipoTransferencia = Tipo.Text.Trim, .BancoDestinoNacional = BancoNal.Text.Trim, .BancoDestinoExtanjero = BancoExt.Text.Trim, .CuentaDestino = Cuenta.Text.Trim}
        DialogResult = DialogResult.OK
    End Sub
End Class

''' <summary>Preview of the cheque's journal entry (its cxpDB00pt18 document) and its posting on a date.</summary>
Public Class frmChequesPrePoliza
    Inherits frmSinfProceso
    ''' <summary>
    ''' The cheque's document number in the cxpDB00pt18 book. The caller sets it before showing, and
    ''' Load opens that document.
    ''' </summary>
    Public Property IdChequeFolioRelacion As Integer
    Public Property CveBusqueda As String = ""
    Public Property NumPoliza As String = ""
    Public Property Referencia As String = ""
    Public Property CoceptoDet As String = ""
    ''' <summary>
    ''' Only when this is True is CoceptoDet passed to the posting; otherwise an empty concept is
    ''' sent.
    ''' </summary>
    Public Property UsaConceptoDet As Boolean
    Public Property NumReferencia As String = ""
    Public Property ClaveFlujo As String = ""
    Private ReadOnly Fecha As DateEdit = AgregaEditor(Of DateEdit)("Fecha póliza")
    Private Doc As CLS_Book_Document

    Public Sub New()
        MyBase.New("Pre-póliza del cheque")
        Fecha.DateTime = Today
        AgregaBoton("Contabilizar", AddressOf Contabiliza)
        AgregaBoton("Cerrar", Sub() Close())
    End Sub

    Private Sub frmChequesPrePoliza_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Doc = New CLS_Book_Document("cxpDB00pt18")
        Doc.SetNumDocto(IdChequeFolioRelacion)
        ' The detail lines are shown when the document has any; otherwise its header rows are
        ' shown.
        Muestra(If(Doc.dtDet IsNot Nothing AndAlso Doc.dtDet.Rows.Count > 0, Doc.dtDet, Doc.dtEnc))
        ' The caller's entry number, reference, key and flow key are only displayed here.
        Estado.Text = String.Format("Póliza {0}  Referencia {1}  Clave {2}  Flujo {3}", NumPoliza, Referencia, CveBusqueda, ClaveFlujo)
    End Sub

    Private Sub Contabiliza()
        ' An empty header means no document exists with that number, so nothing is posted.
        If Doc.dtEnc.Rows.Count = 0 Then Throw New Exception("No existe el cheque " & IdChequeFolioRelacion)
        Dim enc = Doc.dtEnc.Rows(0)
        ' The cheque number is read with Val, and a missing column gives 0.
        Dim numCheque = If(enc.Table.Columns.Contains("NumCheque"), CInt(Val(enc("NumCheque").ToString)), 0)
        ' The cheque counts as a transfer only when its header has EsTransferencia equal to "S".
        Dim esTrans = enc.Table.Columns.Contains("EsTransferencia") AndAlso enc("EsTransferencia").ToString = "S"
        Dim folio = New CLS_ImprimeContabilizChequeBAL().ContabilizaCheque(IdChequeFolioRelacion, numCheque, Fecha.DateTime, esTrans, If(UsaConceptoDet, CoceptoDet, ""))
        MessageBox.Show("Póliza generada. Folio: " & folio, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' The form closes only after a successful posting; an exception leaves it open.
        Close()
    End Sub
End Class
