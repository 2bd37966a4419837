Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.DataLayer

''' <summary>The trial balance of GENERAXML / GENERAXML2 (the SAT file BN), read as the forms read it.</summary>
Public Class SatBalanzaTests

    ''' <summary>
    ''' Inserts an account whose description is its own key, at NivelSum 8, with the given type;
    ''' category defaults to "N" and parent to empty unless a collective sub-account is being made.
    ''' </summary>
    Private Shared Sub Cuenta(cve As String, tipo As String, Optional categoria As String = "N", Optional padre As String = "")
        LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook("eCuentaContable", New List(Of CLS_FieldValues) From {
            New CLS_FieldValues("CveCtaContable", cve), New CLS_FieldValues("Descripcion", cve), New CLS_FieldValues("NivelSum", 8),
            New CLS_FieldValues("TipoCuenta", tipo), New CLS_FieldValues("CategoriaCuenta", categoria), New CLS_FieldValues("CveCuentaPadre", padre)})
    End Sub

    ''' <summary>
    ''' Every entry is dated to year 2041, so rows of earlier runs share that year; the assertions
    ''' filter by the run's key k for that reason.
    ''' </summary>
    Private Shared Sub Partida(cve As String, mes As Integer, depto As String, cargo As Double, credito As Double)
        LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook("ePoliza", New List(Of CLS_FieldValues) From {
            New CLS_FieldValues("AnioProceso", 2041), New CLS_FieldValues("MesProceso", mes),
            New CLS_FieldValues("CveCtaContable", cve), New CLS_FieldValues("CveDepartamento", depto), New CLS_FieldValues("Cargo", cargo), New CLS_FieldValues("Credito", credito)})
    End Sub

    ' Per account of every department (@DEPTO 0): opening balance from the months before, the month's charges and credits,
    ' closing balance by the account's nature (type 1 debit, 4 credit); with "S" a collective account goes into its parent.
    <Fact>
    Public Sub TrialBalanceHoldsEachAccountsBalancesOfTheMonth()
        Database.SignIn()
        Call New CLS_ChkSINFbal().ExecuteAssemblyBookStructure()
        ' Six hex characters make this run's account keys unique.
        Dim k = Guid.NewGuid().ToString("N").Substring(0, 6)
        ' 105-k-1 is a collective ("C") child of 105-k and holds the only movement of that pair.
        Cuenta("110-" & k, "1") : Cuenta("410-" & k, "4") : Cuenta("105-" & k, "1") : Cuenta("105-" & k & "-1", "1", "C", "105-" & k)
        ' Worked balance for month 2 of 110-k: 1000 charged in month 1 becomes the opening
        ' balance, 1160 is charged in month 2, so closing = 1000 + 1160 = 2160.
        Partida("110-" & k, 1, "50", 1000, 0)
        Partida("110-" & k, 2, "50", 1160, 0)
        ' 410-k is type 4, so its 1160 credit yields a closing balance of +1160 rather than a
        ' negative one.
        Partida("410-" & k, 2, "10", 0, 1160)
        Partida("105-" & k & "-1", 2, "10", 300, 0)

        ' Keeps this run's rows and renders each as
        ' Cuenta:TipoCuenta:SaldoInicial:Cargos:Abonos:SaldoFinal, sorted so the result doesn't
        ' depend on row order.
        Dim lineas = Function(dt As DataTable) dt.Rows.Cast(Of DataRow)().Where(Function(r) r("Cuenta").ToString().Contains(k)).
            Select(Function(r) String.Join(":", r("Cuenta"), r("TipoCuenta"), CDbl(r("SaldoInicial")), CDbl(r("Cargos")), CDbl(r("Abonos")), CDbl(r("SaldoFinal")))).OrderBy(Function(s) s).ToArray()
        Assert.Equal({"105-" & k & "-1:1:0:300:0:300", "110-" & k & ":1:1000:1160:0:2160", "410-" & k & ":4:0:0:1160:1160"}, lineas(New CLS_SaldoDAL().BalanzaDeComprobacionAgrupSAT(2, 2041)))
        ' With "S" the child's 300 is reported under its parent 105-k, and no line remains for
        ' 105-k-1.
        Assert.Equal({"105-" & k & ":1:0:300:0:300", "110-" & k & ":1:1000:1160:0:2160", "410-" & k & ":4:0:0:1160:1160"}, lineas(New CLS_SaldoDAL().BalanzaDeComprobacionAgrupSAT(2, 2041, "S")))
    End Sub
End Class
