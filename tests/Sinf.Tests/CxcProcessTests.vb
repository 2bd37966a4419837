Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.Sinf.Classes
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer

''' <summary>CxC jobs run as a user runs them: the trial balance report (REPORTE), CHKAUTO, the deposits related to payments (MRDP), the wizard.</summary>
Public Class CxcProcessTests

    ''' <summary>
    ''' Called first by every test in this class: sign-in comes before the SINF and then the CxC
    ''' structure calls.
    ''' </summary>
    Private Shared Sub Install()
        Database.SignIn()
        Call New CLS_ChkSINFbal().ExecuteAssemblyBookStructure()
        Call New CLS_ChkCxCBAL().ExecuteAssemblyBookStructure()
    End Sub

    ''' <summary>
    ''' Takes the first GridControl among the form's controls and casts its DataSource with
    ''' DirectCast, so it throws if the form has no grid or the grid is not bound to a DataTable.
    ''' </summary>
    Private Shared Function Grid(f As Form) As DataTable
        Return DirectCast(Controles(f).OfType(Of DevExpress.XtraGrid.GridControl)().First().DataSource, DataTable)
    End Function

    ''' <summary>
    ''' Inserts one journal row dated the first of the given month, for both the entry and the
    ''' document date. The tests pass "F" for invoice charges and leave tipo empty for the payments
    ''' against them, which share the invoice's ref.
    ''' </summary>
    Private Shared Sub Linea(cta As String, anio As Integer, mes As Integer, cargo As Double, credito As Double, Optional ref As Integer = 1, Optional tipo As String = "")
        Insert("ePoliza", "CveCtaContable", cta, "AnioProceso", anio, "MesProceso", mes, "FechaPoliza", New Date(anio, mes, 1), "FechaDocumento", New Date(anio, mes, 1),
               "NumReferencia", ref, "Cargo", cargo, "Credito", credito, "TipoMovimiento", tipo)
    End Sub

    <Fact>
    Public Sub TrialBalance_FromTheReportsScreen_GivesTheMonthsAmountsForTheYearAndMonthAnswered()
        Install()
        Dim cta = Cuenta("BZ")
        ' As the month close leaves it: the balance at the end of April and May and May's movements.
        Insert("eSaldo", "CveCtaContable", cta, "CveAnioEjer", 2031, "TipoInfo", 1, "Saldo04", 1000, "MovMes05", 450, "Saldo05", 1450)
        ' Each prompt form dequeues one answer in turn, so the month prompt must come before the
        ' year prompt. A third prompt would make Dequeue throw on the empty queue.
        Dim respuestas As New Queue(Of String)({"5", "2031"})
        Dim balanza As DataTable = Nothing
        ' The callback sees every form the job opens: the report list, the result screen, and any
        ' other form, which is treated as a prompt.
        Dialogos.Ejecuta("REPORTE", Sub(f)
                                        If TypeOf f Is LORVAVEX.MINETRA.Sinf.frmReportes Then
                                            Dim v = DirectCast(Controles(f).OfType(Of DevExpress.XtraGrid.GridControl)().First().MainView, DevExpress.XtraGrid.Views.Grid.GridView)
                                            ' Focuses the grid row whose Name is
                                            ' cxcBalanzaDeComprobacion before Ejecutar runs the
                                            ' focused report.
                                            v.FocusedRowHandle = Grid(f).Rows.IndexOf(Grid(f).Select("Name = 'cxcBalanzaDeComprobacion'")(0))
                                            Pulsa(f, "Ejecutar")
                                        ElseIf TypeOf f Is LORVAVEX.MINETRA.WinForms.eBook.xEBCScreenBase Then
                                            balanza = Grid(f)
                                        Else
                                            Controles(f).OfType(Of TextBox)().First().Text = respuestas.Dequeue()
                                            f.AcceptButton.PerformClick()
                                        End If
                                    End Sub)
        ' balanza stays Nothing unless the result screen opened, in which case this line fails
        ' rather than the assertion.
        Dim r = balanza.Select("CveCtaContable = '" & cta & "'")(0)
        Assert.Equal({1000.0, 450, 1450}, {CDbl(r("SaldoInicial")), CDbl(r("Movimientos")), CDbl(r("SaldoFinal"))})
    End Sub

    <Fact>
    Public Sub ChkAuto_CountsTheOpenInvoicesOfTheClientsAccounts()
        Install()
        ' Counts before and after rather than expecting an absolute value, because the database
        ' may already hold open invoices. n reads the integer after the message's last colon.
        Dim antes = Dialogos.Ejecuta("CHKAUTO", Nothing).Single()
        Dim cta = Cuenta("105")
        ' "C" plus 11 upper-case hex characters gives a 12-character RFC that differs on each run.
        Insert("eClient", "RFC", "C" & Guid.NewGuid().ToString("N").Substring(0, 11).ToUpper(), "RazonSocial", "Cliente CHKAUTO", "CveCtaContable", cta)
        ' Ref 1 (1160) has no payment and stays open. Ref 2 (580 less 200) leaves 380 open. Ref 3
        ' (300 charged in May, 300 credited in June) is settled. That is why the count rises by 2.
        Linea(cta, 2031, 5, 1160, 0, 1, "F")
        Linea(cta, 2031, 5, 580, 0, 2, "F")
        Linea(cta, 2031, 5, 0, 200, 2)
        Linea(cta, 2031, 5, 300, 0, 3, "F")
        Linea(cta, 2031, 6, 0, 300, 3)
        Dim n = Function(m As String) CInt(m.Substring(m.LastIndexOf(":"c) + 1))
        Assert.Equal(n(antes) + 2, n(Dialogos.Ejecuta("CHKAUTO", Nothing).Single()))
    End Sub

    <Fact>
    Public Sub Wizard_WithoutTheInvoicingBooks_NextAndBackSkipTheProductsAndInvoicingPages()
        Install()
        Dim vistas As New List(Of String)
        ' The invoicing configuration book (eFact_GralConfig) is left out for this run, as in a database without Dalvatix.
        Scalar("UPDATE dbCONF_BLOQ SET ESTATUS = 'T' WHERE DES_BLOQ = 'eFact_GralConfig' AND ESTATUS = 'A'")
        Try
            Dialogos.Ejecuta("ASISTENTE", Sub(f)
                                              Dim w = Controles(f).OfType(Of DevExpress.XtraWizard.WizardControl)().Single()
                                              ' Buttons are found by the wizard's own NextText and
                                              ' PreviousText, not by fixed captions.
                                              Dim boton = Function(t As String) Controles(w).OfType(Of Button)().First(Function(b) b.Text = t)
                                              ' Three Next clicks and one Back are expected to
                                              ' visit pages 1, 2, 3 and then 2 again.
                                              For i = 1 To 3
                                                  boton(w.NextText).PerformClick()
                                                  vistas.Add(w.SelectedPage.Name)
                                              Next
                                              boton(w.PreviousText).PerformClick()
                                              vistas.Add(w.SelectedPage.Name)
                                          End Sub)
        Finally
            Scalar("UPDATE dbCONF_BLOQ SET ESTATUS = 'A' WHERE DES_BLOQ = 'eFact_GralConfig' AND ESTATUS = 'T'")
        End Try
        Assert.Equal({"WizardPage1", "WizardPage2", "WizardPage3", "WizardPage2"}, vistas)
    End Sub

    <Fact>
    Public Sub DepositRelation_PaysTheChosenOpenInvoicesOfTheDepositorsClientAndSettlesTheDeposit()
        Install()
        ' cta, ingresos and iva start empty and are handed to Factura. The later queries use cta
        ' as the client account and iva as the VAT account. The RFC is "M" plus 11 hex characters.
        Dim cta = "", ingresos = "", iva = "", banco = Cuenta("102"), rfc = "M" & Guid.NewGuid().ToString("N").Substring(0, 11).ToUpper()
        ' The first invoice is a stamped one of 116 (16 of VAT), posted as INTERFASE posts it; the second a manual entry.
        Dim fa = SinfCorePostingTests.Factura("MRD", cta, ingresos, iva)
        ' Posting the stamped invoice must answer with a message starting "<SI>".
        Assert.StartsWith("<SI>", New CLS_ContabilizaDalvatixBAL().ContabilizaFactura(fa.Folio.ToString(), fa.BookId))
        Dim cliente = Insert("eClient", "RFC", rfc, "RazonSocial", "Cliente MRDP", "CveCtaContable", cta)
        ' Ties the depositor record to the new client's id and RFC, so the deposit can be matched
        ' to that client's invoices.
        Insert(CLS_PrivemexDepositantesBAL.BookName, "ClientId", CStr(cliente), "RFC", rfc, "ResponseId", 1)
        ' A manual invoice of 800, reference 900, in the current month.
        Linea(cta, Today.Year, Today.Month, 800, 0, 900, "F")
        Dim clabe = Guid.NewGuid().ToString("N").Substring(0, 18), bal As New CLS_PrivemexDepositosBAL()
        ' 616 = 116 (the stamped invoice paid in full) + 500 toward the 800 one, which leaves 300
        ' open on reference 900.
        Dim dep = bal.Save(New LORVAVEX.MINETRA.SinfCore.EntityObjects.CLS_PrivemexDepositosInfo With {.NombreDepositante = "Cliente MRDP", .AliasDepositante = cliente, .CLABEDepositante = clabe,
            .Fecha = Today, .Hora = Now, .MontoDepositado = 616, .MontoRecibido = 616, .Saldado = "0"})
        ' The VAT switch is saved, set to 'S' for the run, and written back afterwards.
        Dim antes = Tabla("SELECT AfectaIVAenChequesCxP FROM eConfigGral WHERE num_doc > 0")(0)
        Scalar("UPDATE eConfigGral SET AfectaIVAenChequesCxP = 'S' WHERE num_doc > 0")
        Dim mensajes = Dialogos.Ejecuta("MRDP", Sub(f)
                                                    Dim v = DirectCast(Controles(f).OfType(Of DevExpress.XtraGrid.GridControl)().First().MainView, DevExpress.XtraGrid.Views.Grid.GridView)
                                                    Try
                                                        ' The bank account goes in the first TextEdit.
                                                        ' Cargar loads its deposits, and the row whose Folio
                                                        ' is the saved deposit is focused.
                                                        Controles(f).OfType(Of DevExpress.XtraEditors.TextEdit)().First().Text = banco
                                                        Pulsa(f, "Cargar")
                                                        v.FocusedRowHandle = Grid(f).Rows.IndexOf(Grid(f).Select("Folio = " & dep)(0))
                                                        Pulsa(f, "Facturas del cliente")
                                                        ' Selects the first two rows of the client's
                                                        ' invoices, that is, both invoices.
                                                        v.SelectRow(0) : v.SelectRow(1)
                                                        Pulsa(f, "Contabilizar pago")
                                                    Finally
                                                        ' Closing the form in Finally lets Ejecuta return
                                                        ' even if a step throws.
                                                        f.Close()
                                                    End Try
                                                End Sub)
        Scalar("UPDATE eConfigGral SET AfectaIVAenChequesCxP = '" & antes & "' WHERE num_doc > 0")
        Assert.StartsWith("Pago contabilizado", mensajes.Single())
        ' Only reference 900 should still be open, with 800 − 500 = 300 pending. The stamped
        ' invoice no longer appears.
        Dim saldos = New CLS_ContabilizaPagoCxCbal().GetFacturasPorCobrar_NoSaldadas(cta)
        Assert.Equal({"900:300"}, saldos.Select("Cargo > 0").Select(Function(r) r("numReferencia").ToString() & ":" & CDbl(r("SALDO_PENDIENTE"))).ToArray())
        ' The bank account is charged the whole deposit, 616.
        Assert.Equal(616.0, CDbl(Scalar("SELECT SUM(Cargo) FROM ePoliza WHERE num_doc > 0 AND CveCtaContable = '" & banco & "'")))
        ' The stamped invoice's VAT, paid in full, is charged to the VAT account.
        Assert.Equal(16.0, CDbl(Scalar("SELECT SUM(Cargo) FROM ePoliza WHERE num_doc > 0 AND CveCtaContable = '" & iva & "'")))
        ' The settled deposit no longer appears among the deposits for its CLABE.
        Assert.Empty(bal.GetDepositosWithRFC(clabe).Rows)
        ' Each detail row reads folio:previous balance:paid:current balance, giving 116:116:0 for
        ' the stamped invoice and 800:500:300 for the manual one.
        Assert.Equal({fa.Folio & ":116:116:0", "900:800:500:300"}, bal.GetEntityObjectWithDetails(dep).Detalle.Select(Function(d) String.Join(":", d.Folio, d.ImpSaldoAnt, d.ImpPagado, d.SaldoActual)).ToArray())
    End Sub

    <Fact>
    Public Sub JournalSave_ChangesOnlyTheRowsItRead_NotAnotherRowOfTheSameNumber()
        Install()
        ' Random.Next excludes its upper bound, so the folio lies in 100000..999998.
        Dim cheque = Cuenta("102"), otra = Cuenta("601"), folio = New Random().Next(100000, 999999)
        Dim n = Insert("ePoliza", "CveCtaContable", cheque, "FolioPoliza", folio, "Credito", 500)
        ' A row of another entry with the same number, as two saves at the same time can leave it.
        Scalar("INSERT INTO ePoliza (NUM_DOC, CveCtaContable, FolioPoliza, Cargo) VALUES (" & n & ", '" & otra & "', " & (folio + 1) & ", 75)")
        ' Cancelling the cheque entry must report success.
        Assert.True(New CLS_ImprimeContabilizChequeBAL().CancelaPolizaDeCheques(folio))
        Dim t = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("SELECT NUM_DOC, CveCtaContable, FolioPoliza FROM ePoliza WHERE CveCtaContable IN ('" & cheque & "', '" & otra & "') ORDER BY Cargo", Cs())
        ' Only the row that was read is changed: its NUM_DOC becomes −n, while the other row keeps
        ' n and its own folio.
        Assert.Equal({-n & ":" & cheque & ":" & folio, n & ":" & otra & ":" & (folio + 1)}, t.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r(0)) & ":" & CStr(r(1)) & ":" & CInt(r(2))).ToArray())
    End Sub
End Class
