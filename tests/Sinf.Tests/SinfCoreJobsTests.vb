Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>SinfCore's jobs as Sinf calls them, each on the database the installers (CHK_SINF, CHK_CXC) leave.</summary>
Public Class SinfCoreJobsTests

    ''' <summary>
    ''' Unlike the cheque tests, this class installs only SINF and CxC. It also requires the SINF
    ''' installer to return 0.
    ''' </summary>
    Private Shared Sub Install()
        Database.SignIn()
        Assert.Equal(0, New CLS_ChkSINFbal().ExecuteAssemblyBookStructure())
        Call New CLS_ChkCxCBAL().ExecuteAssemblyBookStructure()
    End Sub

    ''' <summary>A journal line in ePoliza, as a posting writes it.</summary>
    Private Shared Sub Partida(cuenta As String, referencia As Integer, cargo As Double, credito As Double, Optional fecha As Date = #3/10/2024#)
        ' Writes one ePoliza line through InsertinBook with a fixed document date, NumPoliza 1 and
        ' movement reference "F-" plus the reference number. The optional date lets the month
        ' close place lines in January and February 2025.
        LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook("ePoliza", New List(Of CLS_FieldValues) From {
            New CLS_FieldValues("CveCtaContable", cuenta), New CLS_FieldValues("NumReferencia", referencia), New CLS_FieldValues("Cargo", cargo),
            New CLS_FieldValues("Credito", credito), New CLS_FieldValues("FechaPoliza", fecha), New CLS_FieldValues("FechaDocumento", #3/1/2024#),
            New CLS_FieldValues("NumPoliza", 1), New CLS_FieldValues("ReferenciaMovto", "F-" & referencia)}, Nothing, Cs())
    End Sub

    <Fact>
    Public Sub ChkCxC_And_ChkCxP_InstallRibbonPagesReportsAndSemaphore_Once()
        Install()
        Call New CLS_ChkCxP_BAL().ExecuteAssemblyBookStructure()
        ' The ribbon count after one full install is the baseline. Running both installers again
        ' must leave it unchanged.
        Dim ribbon = CInt(Scalar("SELECT COUNT(*) FROM dbRIBBON"))
        Call New CLS_ChkCxCBAL().ExecuteAssemblyBookStructure()
        Call New CLS_ChkCxP_BAL().ExecuteAssemblyBookStructure()

        Assert.Equal(ribbon, CInt(Scalar("SELECT COUNT(*) FROM dbRIBBON")))
        For Each page In {"CxC", "CxP", "Capturar Pagos a Facturas", "Importar Documentos a Pólizas"}
            Assert.True(CInt(Scalar("SELECT COUNT(*) FROM dbRIBBON WHERE Descripcion = '" & page & "'")) > 0, page)
        Next
        For Each report In {"cxcBalanzaDeComprobacion", "cxpCheque1", "cxcAntiguedadDeSaldosResumido", "cxcSemaforoFacturasNoPagadasTODAS"}
            Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM dbREPORTS WHERE Name = '" & report & "'")))
        Next
        Assert.True(New CLS_Book().GetBookId("cxpDB00po14") > 0)

        ' An older menu that lacks one option of the CxC (CxP) ribbon: the ribbon still gets its other buttons.
        For Each c In {({"CxC", "Semáforo de Facturas VENCIDAS", "Antiguedad de Saldos Historial"}), ({"CxP", "Manager Proveedores", "Antiguedad de Saldos Historial."})}
            Dim verify As Action = If(c(0) = "CxC", Sub() Call New CLS_ChkCxCBAL().VerifyCxCRibbon(), Sub() Call New CLS_ChkCxP_BAL().VerifyCxPRibbon())
            ' Appending " (antes)" makes the option no longer match its own name, which imitates
            ' an older menu that lacks it.
            Scalar("UPDATE dbDBFILE01 SET DESCCT01 = DESCCT01 + N' (antes)' WHERE DESCCT01 = N'" & c(1) & "'")
            ' Deleting the program's ribbon rows makes the verify call rebuild them from nothing.
            Scalar("DELETE FROM dbRIBBON WHERE ProgramCode = '" & c(0) & "'")
            Try
                verify()
                Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM dbRIBBON WHERE ProgramCode = '" & c(0) & "' AND Descripcion = '" & c(2) & "'")))
            Finally
                Scalar("UPDATE dbDBFILE01 SET DESCCT01 = N'" & c(1) & "' WHERE DESCCT01 = N'" & c(1) & " (antes)'")
                Scalar("DELETE FROM dbRIBBON WHERE ProgramCode = '" & c(0) & "'")
                verify()
            End Try
        Next
        Assert.Equal(ribbon, CInt(Scalar("SELECT COUNT(*) FROM dbRIBBON")))
    End Sub

    <Fact>
    Public Sub Semaphore_DefaultConfigIsTheInstalledOne_NotASecond()
        Install()
        Dim cfg = New CLS_SemaphoreBAL().GetSemaphoreConfig()
        Assert.NotNull(cfg)
        ' GetOrCreateSemaphoreDefaultConfig must return the installed config's Id, and
        ' dbSemaphoreConfig must still hold exactly one row.
        Assert.Equal(cfg.Id, New CLS_SemaphoreBAL().GetOrCreateSemaphoreDefaultConfig().Id)
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM dbSemaphoreConfig")))
    End Sub

    <Fact>
    Public Sub Alert_ShowsTheProcessMonthAndYear()
        Install()
        Assert.True(New CLS_AlertasBAL().UpdateProcessMonth())
        Dim a = New CLS_AlertasConfigBAL().GetEntityObject(CLS_AlertasBAL.TituloAlerta)
        Dim mes = CInt(Scalar("SELECT NumeroValue FROM dbProjectVariable WHERE Name = 'MesProceso'"))
        Dim anio = CInt(Scalar("SELECT NumeroValue FROM dbProjectVariable WHERE Name = 'AnioProceso'"))
        ' The alert's value is the Spanish month name of the process month, then " de ", then the
        ' process year.
        Assert.Equal(LORVAVEX.PROCNASA.BusinessLayer.CLS_DateTime.GetMonthName_ESMX(mes) & " de " & anio, a.Valor)
        Assert.True(a.Activo)
    End Sub

    <Fact>
    Public Sub Receipts_ListTheInvoicesOfAClientWithABalanceLeft()
        Install()
        ' A random suffix keeps this client account apart from other runs.
        Dim cuenta = "105-" & Guid.NewGuid().ToString("N").Substring(0, 6)
        ' Invoice 501 is 1,000 charged and 400 credited, leaving 600. Invoice 502 is 300 charged
        ' and 299.50 credited, leaving 0.50.
        Partida(cuenta, 501, 1000, 0)
        Partida(cuenta, 501, 0, 400)
        Partida(cuenta, 502, 300, 0)
        Partida(cuenta, 502, 0, 299.5)

        ' Both lines of invoice 501 carry its balance of 600; invoice 502's 0.50 left is within the peso tolerance.
        Dim rows = New CLS_ContabilizaPagoCxCbal().GetFacturasPorCobrar_NoSaldadas(cuenta).Rows.Cast(Of DataRow)()
        Assert.Equal({"501:1000:0:600", "501:0:400:600"}, rows.Select(Function(r) String.Join(":", CDbl(r("numReferencia")), CDbl(r("Cargo")), CDbl(r("Credito")), CDbl(r("SALDO_PENDIENTE")))).ToArray())
    End Sub

    <Fact>
    Public Sub Consolidation_IsRefusedByTheLicenceService()
        Install()
        ' Any exception passes, as long as its message mentions the licence service.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() New CLS_ConsolidaLorvavexBAL().VerificationProject("7"))
        Assert.Contains("servicio de licencias", ex.Message)
    End Sub

    <Fact>
    Public Sub PostingAnotherProjectsPurchaseLines_IsRefusedByTheLicenceService()
        Install()
        ' CXP#9 (frmImportaPolizasOC): the project of the lines is looked up through the licence service first.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Call New CLS_PolizasPartidasBAL().GenerarPoliza(New LORVAVEX.PROCNASA.BackgroundTask.CLS_BackgroundCallBack(), New DataTable, 7, "RFTR", 1))
        Assert.Contains("servicio de licencias", ex.Message)
    End Sub

    <Fact>
    Public Sub MonthClose_CarriesTheClosingBalanceIntoTheNextMonth()
        Install()
        ' The random account is created as account type 1, so the close has an account to carry.
        Dim cuenta = "110-" & Guid.NewGuid().ToString("N").Substring(0, 6)
        LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook("eCuentaContable", New List(Of CLS_FieldValues) From {
            New CLS_FieldValues("CveCtaContable", cuenta), New CLS_FieldValues("Descripcion", "Bancos"), New CLS_FieldValues("NivelSum", 8), New CLS_FieldValues("TipoCuenta", "1")}, Nothing, Cs())
        ' January nets 1,000 − 400 = 600, and February adds a 50 charge.
        Partida(cuenta, 601, 1000, 0, #1/10/2025#)
        Partida(cuenta, 602, 0, 400, #1/20/2025#)
        Partida(cuenta, 603, 50, 0, #2/5/2025#)

        ' The closes run in month order, so February starts from January's carried balance.
        Assert.True(New CLS_SaldoBAL().CierreMensualSaldosIniciales(1, 2025))
        Assert.True(New CLS_SaldoBAL().CierreMensualSaldosIniciales(2, 2025))

        Dim t = SqlHelper.ExecuteDatatable("SELECT Saldo01, MovMes01, Saldo02, MovMes02 FROM eSaldo WHERE CveCtaContable = '" & cuenta & "' AND CveAnioEjer = 2025 AND TipoInfo = 1 AND NUM_DOC > 0", Cs())
        Dim r = Assert.Single(t.Rows.Cast(Of DataRow)())
        ' January closes at a balance of 600 with 600 of movement. February closes at 600 + 50 =
        ' 650 with 50 of movement.
        Assert.Equal({600.0, 600.0, 650.0, 50.0}, {CDbl(r(0)), CDbl(r(1)), CDbl(r(2)), CDbl(r(3))})
        ' A December close from the Cierres screen gives no result account, so it writes no balance row without an account.
        Assert.True(New CLS_SaldoBAL().CierreMensualSaldosIniciales(12, 2025))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM eSaldo WHERE ISNULL(CveCtaContable, '') = ''")))
    End Sub

End Class
