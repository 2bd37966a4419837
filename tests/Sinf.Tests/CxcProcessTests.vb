Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.Sinf.Classes
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer

''' <summary>CxC jobs run as a user runs them: the trial balance report (REPORTE), CHKAUTO, the deposits related to payments (MRDP), the wizard.</summary>
Public Class CxcProcessTests

    Private Shared Sub Install()
        Database.SignIn()
        Call New CLS_ChkSINFbal().ExecuteAssemblyBookStructure()
        Call New CLS_ChkCxCBAL().ExecuteAssemblyBookStructure()
    End Sub

    Private Shared Sub Pulsa(f As Form, boton As String)
        Controles(f).OfType(Of Button)().First(Function(b) b.Text = boton).PerformClick()
    End Sub

    Private Shared Function Grid(f As Form) As DataTable
        Return DirectCast(Controles(f).OfType(Of DevExpress.XtraGrid.GridControl)().First().DataSource, DataTable)
    End Function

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
        Dim respuestas As New Queue(Of String)({"5", "2031"})
        Dim balanza As DataTable = Nothing
        Dialogos.Ejecuta("REPORTE", Sub(f)
                                        If TypeOf f Is LORVAVEX.MINETRA.Sinf.frmReportes Then
                                            Dim v = DirectCast(Controles(f).OfType(Of DevExpress.XtraGrid.GridControl)().First().MainView, DevExpress.XtraGrid.Views.Grid.GridView)
                                            v.FocusedRowHandle = Grid(f).Rows.IndexOf(Grid(f).Select("Name = 'cxcBalanzaDeComprobacion'")(0))
                                            Pulsa(f, "Ejecutar")
                                        ElseIf TypeOf f Is LORVAVEX.MINETRA.WinForms.eBook.xEBCScreenBase Then
                                            balanza = Grid(f)
                                        Else
                                            Controles(f).OfType(Of TextBox)().First().Text = respuestas.Dequeue()
                                            f.AcceptButton.PerformClick()
                                        End If
                                    End Sub)
        Dim r = balanza.Select("CveCtaContable = '" & cta & "'")(0)
        Assert.Equal({1000.0, 450, 1450}, {CDbl(r("SaldoInicial")), CDbl(r("Movimientos")), CDbl(r("SaldoFinal"))})
    End Sub
End Class
