' Plain screens of Sinf's accounting options, written from the
' options that open them (CLS_MenuOption) and the SinfCore routines they run.
Imports DevExpress.XtraEditors
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.Sinf.Classes

''' <summary>Month processes: CIERRE carries the month's final balances into the next month, RECALCULO redoes
''' that from the month to December, APERTURA carries December of the year before into the year.</summary>
Public Class frmCierres
    Inherits frmSinfProceso
    ''' <summary>
    ''' Ejecuta picks its months from Proceso: "APERTURA" and "RECALCULO" are handled apart, and any
    ''' other value runs as a single-month close. The caller sets it before the form is shown,
    ''' because Load copies it into the caption.
    ''' </summary>
    Public Property Proceso As String = "CIERRE"
    ''' <summary>
    ''' Load copies Mes into MesEdit once, so a value set after the form has loaded does not reach
    ''' the editor.
    ''' </summary>
    Public Property Mes As Integer = Today.Month
    Private ReadOnly MesEdit As SpinEdit = AgregaEditor(Of SpinEdit)("Mes", 60)
    Private ReadOnly AnioEdit As SpinEdit = AgregaEditor(Of SpinEdit)("Año", 80)

    Public Sub New()
        MyBase.New("Cierres")
        Grid.Visible = False
        ' Month and year are whole numbers, and the year is shown without a thousands separator so
        ' it reads as four plain digits.
        MesEdit.DecimalPlaces = 0 : AnioEdit.DecimalPlaces = 0 : AnioEdit.ThousandsSeparator = False
        AnioEdit.Value = Today.Year
        AgregaBoton("Ejecutar", AddressOf Ejecuta)
        Size = New Size(520, 200)
    End Sub

    ''' <summary>
    ''' Load runs after the caller has set Proceso and Mes on the new instance, so the caption and
    ''' the month editor show what was asked for.
    ''' </summary>
    Private Sub frmCierres_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = "Cierres: " & Proceso
        MesEdit.Value = Mes
    End Sub

    Private Sub Ejecuta()
        Dim bal As New SinfCore.BusinessLayer.CLS_SaldoBAL()
        Dim anio = CInt(AnioEdit.Value), mes = CInt(MesEdit.Value)
        Dim meses As IEnumerable(Of Integer)
        ' For RECALCULO with month 4, Range(4, 13 - 4) gives 4 through 12. APERTURA ignores the
        ' month editor and processes December of the year before the one entered. Any other value
        ' processes only the month entered.
        Select Case Proceso
            Case "APERTURA" : anio -= 1 : meses = {12}
            Case "RECALCULO" : meses = Enumerable.Range(mes, 13 - mes)
            Case Else : meses = {mes}
        End Select
        ' Months run in ascending order, because each close sets the next month's initial
        ' balances. The first month that fails throws and stops the loop, so the later months are
        ' left unprocessed.
        For Each m In meses
            ' The loop runs on the UI thread, so Refresh is needed to repaint the status label
            ' before each long call. Without it the label would only update at the end.
            Estado.Text = String.Format("{0} {1:00}/{2}…", Proceso, m, anio) : Estado.Refresh()
            If Not bal.CierreMensualSaldosIniciales(m, anio) Then Throw New Exception(String.Format("No se pudo procesar el mes {0}/{1}.", m, anio))
        Next
        Estado.Text = "Terminado."
        MessageBox.Show("Proceso terminado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
End Class

''' <summary>Journal import of a configured process (eConfigImportaPoliza): its temporary book's rows of a date,
''' or a layout file, posted through CLS_ImportaPolizaBAL.</summary>
Public Class frmImportaPolizas
    Inherits frmSinfProceso
    ''' <summary>
    ''' A value above zero names the import configuration directly. Zero makes Load list the
    ''' configured processes, so the user can pick one.
    ''' </summary>
    Public Property IdProceso As Integer
    ''' <summary>
    ''' True forces the layout-file path in Carga even when the configuration does not ask for a
    ''' layout.
    ''' </summary>
    Public Property DesdeArchivo As Boolean
    Private ReadOnly Fecha As DateEdit = AgregaEditor(Of DateEdit)("Fecha")
    ''' <summary>
    ''' Cfg is set once, at Load or on the first Carga, and reused by later loads and by
    ''' Contabiliza.
    ''' </summary>
    Private Cfg As SinfCore.EntityObjects.CLS_ConfigImportaPolizaInfo

    Public Sub New()
        MyBase.New("Importación de pólizas")
        Fecha.DateTime = Today
        AgregaBoton("Cargar", AddressOf Carga)
        AgregaBoton("Contabilizar", AddressOf Contabiliza)
    End Sub

    Private Sub frmImportaPolizas_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If IdProceso > 0 Then
            ' When GetEntityObject returns Nothing, Cfg stays Nothing, and Carga then takes the
            ' process from the focused grid row.
            Cfg = SinfCore.DataLayer.CLS_ConfigImportaPolizaDAL.GetEntityObject(IdProceso)
            If Cfg IsNot Nothing Then Text = "Importación de pólizas: " & Cfg.NombreProceso
        Else
            ' The grid holds the process list only until the first Carga replaces it with
            ' movements. The process must therefore be focused before Cargar is pressed.
            Muestra(SinfCore.DataLayer.CLS_ConfigImportaPolizaDAL.GetSimpleHelpTable())
            Estado.Text = "Elija el proceso de importación y pulse Cargar."
        End If
    End Sub

    Private Sub Carga()
        ' Only the first Carga reads the focused row. Once the grid shows movements, the chosen
        ' Cfg is kept.
        If Cfg Is Nothing Then
            Dim r = View.GetFocusedDataRow()
            If r Is Nothing Then Throw New Exception("Elija un proceso de importación.")
            Cfg = SinfCore.DataLayer.CLS_ConfigImportaPolizaDAL.GetEntityObject(CInt(r("NumProceso")))
            Text = "Importación de pólizas: " & Cfg.NombreProceso
        End If
        ' Rows come from a layout file when forced or configured. Otherwise they are the rows of
        ' the configuration's temporary book for the date in Fecha.
        If DesdeArchivo OrElse Cfg.ImportaLayoutXLS Then
            Dim f = EligeArchivo("Layout (*.xls;*.xlsx;*.txt;*.csv)|*.xls;*.xlsx;*.txt;*.csv")
            ' A cancelled dialog gives an empty name, which leaves the grid as it was.
            If f <> "" Then Muestra(LeeArchivo(f))
        Else
            Muestra(New CLS_ImportaPolizaBAL().GetRowsPolicyImport(Cfg.BookTemporal, Fecha.DateTime))
        End If
    End Sub

    Private Sub Contabiliza()
        ' Posting needs a chosen configuration and at least one loaded movement.
        If Cfg Is Nothing OrElse Tabla Is Nothing OrElse Tabla.Rows.Count = 0 Then Throw New Exception("No hay movimientos cargados.")
        Dim bal As New CLS_ImportaPolizaBAL()
        ' With no general configuration, ?. yields Nothing, and the If treats it as false. The
        ' equivalence mapping therefore only happens when IsCuentaEquivalencia is true, and it
        ' rewrites Tabla before posting.
        If New CLS_ConfigGralBAL().GetEntityObject()?.IsCuentaEquivalencia Then bal.SetCuentaEquivalenciaToPoliza(Tabla)
        Dim folio = bal.ContabilizaPoliza(Cfg, Tabla)
        ' A folio of zero or less marks a failed posting. The BAL's msjErr carries the reason,
        ' which is shown as the exception text.
        If folio <= 0 Then Throw New Exception(bal.msjErr)
        MessageBox.Show("Póliza generada. Folio: " & folio, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
End Class

''' <summary>CFDIs received through ValidaNet that are still pending, posted as INTERFASE posts them (in the book of their series).</summary>
Public Class frmIntrfsValidanetPolizas
    Inherits frmSinfProceso
    Public Sub New()
        MyBase.New("Interfase ValidaNet a Pólizas")
        ' The pending received CFDIs must carry FolioNumber and FolioSeries columns, which the
        ' posting lambda reads.
        AgregaBoton("Cargar", Sub() Muestra(New LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.CLS_ReceivedComprobanteBAL().GetPendingCFD()))
        ' Each row's book is the BookId of the series in its FolioSeries, looked up with a new
        ' CLS_SerieBAL per row. An unknown series makes ?. give Nothing, which If turns into book
        ' 0. Answers other than "<SI>" are listed per folio in the message.
        AgregaBoton("Contabilizar", Sub() MessageBox.Show(frmIntrfsDalvatixPolizas.Contabiliza(Tabla, Function(r) If(New LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.CLS_SerieBAL().GetSeriesBySerie(r("FolioSeries").ToString)?.BookId, 0)), Text, MessageBoxButtons.OK, MessageBoxIcon.Information))
    End Sub
End Class

''' <summary>Customer payments: the client's unpaid invoices (the one given, NumFactura, focused first); the focused one is paid into a bank account and posted.</summary>
Public Class frmPagosPolizasCxC
    Inherits frmSinfProceso
    ''' <summary>
    ''' CveCtaCliente, NumFactura, Monto and FechaPago are set by the caller before showing. Load
    ''' copies them into the editors and decides whether to load and focus an invoice.
    ''' </summary>
    Public Property CveCtaCliente As String = ""
    Public Property NumFactura As Integer
    Public Property Monto As Double
    Public Property FechaPago As Date = Today
    Private ReadOnly Cliente As TextEdit = AgregaEditor(Of TextEdit)("Cuenta cliente")
    Private ReadOnly Banco As TextEdit = AgregaEditor(Of TextEdit)("Cuenta banco")
    Private ReadOnly Importe As SpinEdit = AgregaEditor(Of SpinEdit)("Importe")
    Private ReadOnly Fecha As DateEdit = AgregaEditor(Of DateEdit)("Fecha")

    Public Sub New()
        MyBase.New("Pagos CxC a Pólizas")
        AgregaBoton("Cargar", AddressOf Carga)
        AgregaBoton("Contabilizar pago", AddressOf Contabiliza)
    End Sub

    Private Sub frmPagosPolizasCxC_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' SpinEdit.Value is Decimal, hence the CDec of the Double amount.
        Cliente.Text = CveCtaCliente : Importe.Value = CDec(Monto) : Fecha.DateTime = FechaPago
        ' Invoices load automatically only when a client account was given. With an empty account
        ' the grid stays empty until Cargar is pressed.
        If CveCtaCliente <> "" Then Carga()
        ' Tabla.Select finds the row whose numReferencia equals the invoice number. IndexOf turns
        ' it into a data-source index, and GetRowHandle maps that index to the grid's row handle
        ' so the invoice is focused.
        If NumFactura > 0 AndAlso Tabla IsNot Nothing Then View.FocusedRowHandle = View.GetRowHandle(Tabla.Rows.IndexOf(Tabla.Select("numReferencia = " & NumFactura).FirstOrDefault()))
    End Sub

    Private Sub Carga()
        ' The account is read from the Cliente editor, trimmed, rather than from CveCtaCliente, so
        ' the user's edits decide which invoices appear.
        Muestra(New CLS_ContabilizaPagoCxCbal().GetFacturasPorCobrar_NoSaldadas(Cliente.Text.Trim))
    End Sub

    Private Sub Contabiliza()
        Dim r = View.GetFocusedDataRow()
        If r Is Nothing Then Throw New Exception("Elija la factura a pagar.")
        ' col returns Nothing for a column the result lacks. Convert.ToString then gives "" and
        ' Val gives 0, instead of the row indexer throwing.
        Dim col = Function(n As String) If(r.Table.Columns.Contains(n), r(n), Nothing)
        ' Val reads the leading number of the text, so "123" gives 123 and a missing value gives
        ' 0.
        Dim factura = CInt(Val(Convert.ToString(col("numReferencia"))))
        ' The VAT share is taken on the amount typed in Importe, not on the invoice balance. An
        ' empty series gives 0 VAT.
        Dim iva = IvaPagado(Convert.ToString(col("SerieReferencia")), factura.ToString, CDbl(Importe.Value))
        Dim r2 = New CLS_ContabilizaPagoCxCbal().ContabilizaPagoCxC(Convert.ToString(col("UUID")), Cliente.Text.Trim, factura, Banco.Text.Trim, CDbl(Importe.Value), iva, Fecha.DateTime)
        MessageBox.Show("Pago contabilizado. " & Convert.ToString(r2), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' The list is reloaded after posting so the client's unpaid invoices reflect the new
        ' payment.
        Carga()
    End Sub

    ''' <summary>The VAT of a payment: the invoice's VAT (its Dalvatix document, when it has a series) in the share paid of its total.</summary>
    Friend Shared Function IvaPagado(serie As String, folio As String, pago As Double) As Double
        ' total starts at 0 and is passed into ObtenIvaFactura. Its value after that call is the
        ' divisor below.
        Dim total = 0.0
        ' The paid share is VAT × pago / total. For example, VAT 160 on a total of 1160 with a
        ' payment of 580 gives 160 × 580 / 1160 = 80. Shared so that frmRelacionDepositos computes
        ' VAT the same way.
        Return If(serie = "", 0, New SinfCore.DataLayer.CLS_ContabilizaDalvatixDAL().ObtenIvaFactura(serie, folio, total) * pago / total)
    End Function
End Class

''' <summary>Picks the major account under which an automatic account is opened.</summary>
Public Class frmCtaMayorAltaAutomatica
    Inherits frmSinfProceso
    Public Property TipoDeAlta As String = ""
    ''' <summary>
    ''' Filled only by Acepta, together with DialogResult.OK. The caller reads it after a modal
    ''' ShowDialog.
    ''' </summary>
    Public Property CtaMayorSeleccionadaInfo As CLS_CuentaContableInfo

    Public Sub New()
        MyBase.New("Cuenta de mayor para el alta automática")
        AgregaBoton("Aceptar", AddressOf Acepta)
        AgregaBoton("Cancelar", Sub() DialogResult = DialogResult.Cancel)
    End Sub

    Private Sub frmCtaMayorAltaAutomatica_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The choices are the level-1 accounts from GetCuentasNivelX(1).
        Muestra(New CLS_CuentaContableBAL().GetCuentasNivelX(1))
    End Sub

    Private Sub Acepta()
        Dim r = View.GetFocusedDataRow()
        If r Is Nothing Then Throw New Exception("Elija una cuenta de mayor.")
        ' The full account is reloaded by the key in the focused row's CveCtaContable, rather than
        ' built from the grid row.
        CtaMayorSeleccionadaInfo = New CLS_CuentaContableBAL().GetCuentaInfo(r("CveCtaContable").ToString)
        ' Setting DialogResult on a modal form closes it and returns OK to the caller.
        DialogResult = DialogResult.OK
    End Sub
End Class

''' <summary>Journal entries of a month written as a CONTPAQ import text file (P header line, M movement lines).</summary>
Public Class frmGeneraPolizaContpaq
    Inherits frmSinfProceso
    Private ReadOnly MesEdit As SpinEdit = AgregaEditor(Of SpinEdit)("Mes", 60)
    Private ReadOnly AnioEdit As SpinEdit = AgregaEditor(Of SpinEdit)("Año", 80)

    Public Sub New()
        MyBase.New("Genera archivo de pólizas CONTPAQ")
        MesEdit.DecimalPlaces = 0 : AnioEdit.DecimalPlaces = 0 : AnioEdit.ThousandsSeparator = False
        MesEdit.Value = Today.Month : AnioEdit.Value = Today.Year
        AgregaBoton("Cargar", AddressOf Carga)
        AgregaBoton("Generar archivo", AddressOf Genera)
    End Sub

    Private Sub Carga()
        ' Entries come from the header table of the "ePoliza" book, one row per movement.
        Dim bk = New CLS_Book().GetBook("ePoliza")
        If bk Is Nothing Then Throw New Exception("No existe el book de pólizas.")
        ' @p0 is the year and @p1 the month. Ordering by FolioPoliza keeps each entry's movements
        ' consecutive, which Genera relies on to write one P line per entry.
        Muestra(CLS_MenuOption.Consulta(String.Format("SELECT FolioPoliza, FechaPoliza, CveCtaContable, Cargo, Credito, ReferenciaMovto FROM [{0}] WHERE num_doc > 0 AND AnioProceso = @p0 AND MesProceso = @p1 ORDER BY FolioPoliza", bk.HeaderTableName), CInt(AnioEdit.Value), CInt(MesEdit.Value)))
    End Sub

    Private Sub Genera()
        ' Genera reloads first, so the file matches the editors even if Cargar was not pressed or
        ' the month was changed after loading.
        Carga()
        Using d As New SaveFileDialog With {.Filter = "Texto (*.txt)|*.txt", .FileName = String.Format("Polizas{0}{1:00}.txt", AnioEdit.Value, MesEdit.Value)}
            If d.ShowDialog(Me) <> DialogResult.OK Then Return
            ' folio holds the last entry written. A P line is emitted each time a row's
            ' FolioPoliza differs from it, which is once per entry given the sorted query.
            Dim sb As New Text.StringBuilder, folio = ""
            For Each r As DataRow In Tabla.Rows
                If r("FolioPoliza").ToString <> folio Then
                    folio = r("FolioPoliza").ToString
                    ' Header line: "P", the entry date as yyyyMMdd, the literal 3, then the folio.
                    sb.AppendLine(String.Format("P {0:yyyyMMdd} 3 {1}", CDate(r("FechaPoliza")), folio))
                End If
                ' Val of the text form gives 0 for an empty or null Cargo, and any non-zero value
                ' counts as a charge.
                Dim cargo = Val(r("Cargo").ToString)
                ' Movement line: account, reference, 0 for a charge or 1 for a credit, the amount
                ' with two decimals, then the reference again. For example, Cargo 0 and Credito
                ' 250.5 writes "1 250.50". A row with both at zero is written as a credit of 0.00.
                sb.AppendLine(String.Format("M {0} {1} {2} {3:0.00} {4}", r("CveCtaContable"), r("ReferenciaMovto"), If(cargo <> 0, 0, 1), If(cargo <> 0, cargo, Val(r("Credito").ToString)), r("ReferenciaMovto")))
            Next
            ' WriteAllText replaces any existing file with the same name.
            IO.File.WriteAllText(d.FileName, sb.ToString)
        End Using
        MessageBox.Show("Archivo generado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
End Class

''' <summary>Account statements of clients: their unpaid invoices; with e-mail addresses they are sent by SMTP.</summary>
Public Class frmEstadosCta
    Inherits frmSinfProceso
    ''' <summary>
    ''' When the caller fills Cuentas, Load shows the first account. If Correos is also filled, Load
    ''' sends every account's statement at once.
    ''' </summary>
    Public Property Cuentas As String() = {}
    Public Property Correos As String() = {}
    Private ReadOnly Cuenta As TextEdit = AgregaEditor(Of TextEdit)("Cuenta cliente")

    Public Sub New()
        MyBase.New("Estados de cuenta de clientes")
        AgregaBoton("Cargar", Sub() Muestra(New CLS_ContabilizaPagoCxCbal().GetFacturasPorCobrar_NoSaldadas(Cuenta.Text.Trim)))
        AgregaBoton("Enviar por correo", AddressOf Envia)
    End Sub

    Private Sub frmEstadosCta_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Cuentas.Length > 0 Then
            Cuenta.Text = Cuentas(0).Trim
            Muestra(New CLS_ContabilizaPagoCxCbal().GetFacturasPorCobrar_NoSaldadas(Cuenta.Text))
            Try
                ' A send failure at Load only raises a warning, so the form still opens showing
                ' the first account's invoices.
                If Correos.Length > 0 Then Envia()
            Catch ex As Exception
                MessageBox.Show("Enviar por correo: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If
    End Sub

    Private Sub Envia()
        ' Without preset addresses, Envia asks once. That single answer receives every account's
        ' statement in this run.
        Dim para = If(Correos.Length > 0, Correos, {InputBox("Correo del cliente:", Text)})
        ' The outgoing mail server is the one of MINETRA's general configuration, as Dalvatix sends its mail.
        Dim cfg = New CoreFoundation.Estuder.BusinessLayer.CLS_ClientConfiguration().GetConfig()
        ' Envia stops before building or sending anything when the general configuration has no
        ' SMTP server.
        If String.IsNullOrEmpty(cfg.SmtpServer) Then Throw New Exception("No se encontró el correo de salida en la configuración general de MINETRA (F5)")
        ' Each preset account gets its own message; without preset accounts, only the account in
        ' the editor does.
        For Each cta In If(Cuentas.Length > 0, Cuentas, {Cuenta.Text})
            ' Each account is queried again here, so the mail does not depend on what the grid
            ' currently shows.
            Dim dt = New CLS_ContabilizaPagoCxCbal().GetFacturasPorCobrar_NoSaldadas(cta.Trim)
            ' The body is comma-separated text: a header of the column names, then one line per
            ' invoice. Each value is written with Convert.ToString, so DBNull becomes empty.
            Dim sb As New Text.StringBuilder(String.Join(",", dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)) & vbCrLf)
            For Each r As DataRow In dt.Rows
                sb.AppendLine(String.Join(",", r.ItemArray.Select(Function(v) Convert.ToString(v))))
            Next
            ' The sender is the configured administrator address with the display name "Sinf".
            ' Recipients are trimmed, and blank ones are dropped before sending.
            Satelites.Dalvatix.CLS_Email.SendEmailMessage(cfg.SmtpServer, cfg.SmtpPort, cfg.SmtpLogin, cfg.SmtpPass, cfg.AdministratorEmail, "Sinf",
                para.Select(Function(x) x.Trim).Where(Function(x) x <> "").ToList(), "Estado de cuenta " & cta.Trim, sb.ToString, False, False, Nothing, cfg.SmtpSSL)
        Next
        Estado.Text = "Estados de cuenta enviados."
    End Sub
End Class

''' <summary>REPORTE: the system's reports (dbREPORTS); the focused one runs, asking for its questions.</summary>
Public Class frmReportes
    Inherits frmSinfProceso

    Public Sub New()
        MyBase.New("Reportes")
        AgregaBoton("Ejecutar", Sub()
                                    Dim r = View.GetFocusedDataRow()
                                    If r Is Nothing Then Throw New Exception("Elija un reporte.")
                                    ' The report runs by the Id of the focused row, and
                                    ' PerformReport asks for its questions.
                                    Call New LORVAVEX.MINETRA.WinForms.eBook.CLS_Report().PerformReport(CInt(r("Id")), 0)
                                End Sub)
        ' The list is filled in the constructor, so it is on screen as soon as the form opens,
        ' without a load button.
        Muestra(New CLS_ReportBAL().GetSimpleHelpTable())
    End Sub
End Class
