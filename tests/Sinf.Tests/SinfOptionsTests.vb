Imports System.Reflection
Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Sinf.Classes
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>Sinf's options started as the main window starts them (CLS_MenuOption.PerformOption), their dialogs answered.</summary>
Public Class SinfOptionsTests

    ''' <summary>
    ''' Only the SINF structure installer runs here. The CxC book these tests read, such as the cxc
    ''' reports, is installed by the options themselves.
    ''' </summary>
    Private Shared Sub Install()
        Database.SignIn()
        Call New CLS_ChkSINFbal().ExecuteAssemblyBookStructure()
    End Sub

    ''' <summary>A new account that takes entries, with journal lines on the given dates (debit when positive).</summary>
    Private Shared Function Cuenta(ParamArray lineas() As KeyValuePair(Of Date, Double)) As String
        ' The code is "120-" followed by six hex characters of a Guid. This gives each test an
        ' account that has no earlier entries.
        Dim cta = "120-" & Guid.NewGuid().ToString("N").Substring(0, 6)
        ' NivelSum 8 and TipoCuenta "1" are written for every account made here, with the
        ' description "Caja".
        LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook("eCuentaContable", New List(Of CLS_FieldValues) From {
            New CLS_FieldValues("CveCtaContable", cta), New CLS_FieldValues("Descripcion", "Caja"), New CLS_FieldValues("NivelSum", 8), New CLS_FieldValues("TipoCuenta", "1")}, Nothing, Cs())
        For Each l In lineas
            ' The sign of a line's amount decides the column. A positive amount goes to Cargo and
            ' a negative amount to Credito. For example, -400 is written as Cargo 0 and Credito
            ' 400. Both the entry date and the document date take the line's date.
            LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook("ePoliza", New List(Of CLS_FieldValues) From {
                New CLS_FieldValues("CveCtaContable", cta), New CLS_FieldValues("NumReferencia", 1), New CLS_FieldValues("Cargo", Math.Max(l.Value, 0)),
                New CLS_FieldValues("Credito", Math.Max(-l.Value, 0)), New CLS_FieldValues("FechaPoliza", l.Key), New CLS_FieldValues("FechaDocumento", l.Key),
                New CLS_FieldValues("NumPoliza", 1), New CLS_FieldValues("ReferenciaMovto", "T")}, Nothing, Cs())
        Next
        Return cta
    End Function

    Private Shared Function Linea(fecha As Date, importe As Double) As KeyValuePair(Of Date, Double)
        Return New KeyValuePair(Of Date, Double)(fecha, importe)
    End Function

    Private Shared Function Saldo(cta As String, anio As Integer, campo As String) As Double
        ' The column name is spliced into the query, so campo selects which month's balance
        ' (Saldo00 to Saldo12) is read. Only TipoInfo 1 rows with a positive NUM_DOC are
        ' considered.
        Return CDbl(Scalar(String.Format("SELECT {0} FROM eSaldo WHERE CveCtaContable = '{1}' AND CveAnioEjer = {2} AND TipoInfo = 1 AND NUM_DOC > 0", campo, cta, anio)))
    End Function

    <Theory>
    <InlineData("CHK_SINF", "SELECT COUNT(*) FROM dbCONF_BLOQ WHERE DES_BLOQ = 'ePoliza'")>
    <InlineData("CHK_CXC", "SELECT COUNT(*) FROM dbRIBBON WHERE Descripcion = 'CxC'")>
    <InlineData("CHK_CXP", "SELECT COUNT(*) FROM dbCONF_BLOQ WHERE DES_BLOQ = 'cxpDB00po14'")>
    Public Sub Installers_AskThenCreateTheirBooksAndRibbon(clave As String, comprobacion As String)
        Database.SignIn()
        ' The installer is run without a callback. The last message it shows must report that
        ' verification ended well.
        Dim mensajes = Dialogos.Ejecuta(clave, Nothing)
        Assert.Equal("Proceso de verificación terminado correctamente.", mensajes.Last())
        ' Each check query counts something that only that installer creates: a book entry in
        ' dbCONF_BLOQ or a ribbon in dbRIBBON.
        Assert.True(CInt(Scalar(comprobacion)) > 0)
    End Sub

    <Fact>
    Public Sub MonthClose_FromTheRibbon_StoresTheMonthsBalance()
        Install()
        Dim anio = Today.Year
        ' January holds a debit of 1000 and a credit of 400, so the month's balance is 1000 - 400
        ' = 600.
        Dim cta = Cuenta(Linea(New Date(anio, 1, 10), 1000), Linea(New Date(anio, 1, 20), -400))
        ' The parameter "1" selects January as the month to close.
        Dim mensajes = Dialogos.Ejecuta("CIERRES CIERRE", Sub(f) Pulsa(f, "Ejecutar"), "1")
        Assert.Equal("Proceso terminado.", mensajes.Last())
        Assert.Equal(600.0, Saldo(cta, anio, "Saldo01"))
    End Sub

    <Fact>
    Public Sub Recalculation_AsTheMenusSendIt_CarriesTheBalanceToDecember()
        Install()
        Dim anio = Today.Year
        Dim cta = Cuenta(Linea(New Date(anio, 1, 10), 1000), Linea(New Date(anio, 2, 5), 50))
        ' The installed menus run "CIERRES RECALCULO" as the key CIERRES with the parameter RECALCULO.
        Dialogos.Ejecuta("CIERRES", Sub(f)
                               ' The form's title shows that RECALCULO reached it as the
                               ' parameter.
                               Assert.Equal("Cierres: RECALCULO", f.Text)
                               ' The form's first NumericUpDown is set to 1 before running.
                               Controles(f).OfType(Of NumericUpDown)().First().Value = 1
                               Pulsa(f, "Ejecutar")
                           End Sub, "RECALCULO")
        ' February adds 50 to January's 1000, which gives 1050. March to December have no lines,
        ' so 1050 carries through to Saldo12.
        Assert.Equal({1000.0, 1050.0, 1050.0}, {Saldo(cta, anio, "Saldo01"), Saldo(cta, anio, "Saldo02"), Saldo(cta, anio, "Saldo12")})
    End Sub

    <Fact>
    Public Sub YearOpening_CarriesLastDecemberIntoTheOpeningBalance()
        Install()
        Dim anio = Today.Year
        ' The only line is a 700 debit in December of last year.
        Dim cta = Cuenta(Linea(New Date(anio - 1, 12, 15), 700))
        Dialogos.Ejecuta("CIERRES APERTURA", Sub(f) Pulsa(f, "Ejecutar"))
        Assert.Equal(700.0, Saldo(cta, anio - 1, "Saldo12"))
        ' The opening balance of this year, Saldo00, must equal last year's December balance.
        Assert.Equal(700.0, Saldo(cta, anio, "Saldo00"))
    End Sub

    <Fact>
    Public Sub TrialClose_ClosesFebruary2013()
        Install()
        ' The trial close always works on February 2013. The account gets a line in that month so
        ' its balance can be checked.
        Dim cta = Cuenta(Linea(#2/5/2013#, 250))
        Assert.Equal({"Terminado..."}, Dialogos.Ejecuta("CIERRE_PRUEBA", Nothing))
        ' The only line, 250 on 5 February 2013, becomes the February balance.
        Assert.Equal(250.0, Saldo(cta, 2013, "Saldo02"))
    End Sub

    <Fact>
    Public Sub FillLevel_WritesEachAccountsAncestorsIntoItsLevelColumns()
        Install()
        ' The parent is a new account with description "Caja" and no journal lines.
        Dim padre = Cuenta()
        ' The child's code extends the parent's. The link between them comes from CveCuentaPadre,
        ' not from the code.
        Dim hija = padre & "-01"
        LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook("eCuentaContable", New List(Of CLS_FieldValues) From {
            New CLS_FieldValues("CveCtaContable", hija), New CLS_FieldValues("Descripcion", "Caja chica"), New CLS_FieldValues("TipoCuenta", "1"), New CLS_FieldValues("CveCuentaPadre", padre)}, Nothing, Cs())
        Assert.StartsWith("Columnas de nivel actualizadas", Dialogos.Ejecuta("FILLLEVEL", Nothing).Single())
        Dim t = SqlHelper.ExecuteDatatable("SELECT Nivel1, TextoNivel1, Nivel2, TextoNivel2, Nivel3 FROM eCuentaContable WHERE CveCtaContable = '" & hija & "'", Cs())
        ' Level 1 holds the parent and level 2 the child itself, each with its description. There
        ' is no third level, so Nivel3 reads as an empty string.
        Assert.Equal({padre, "Caja", hija, "Caja chica", ""}, t.Rows(0).ItemArray.Select(Function(v) v.ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub MainMenu_ConnectionButton_ShowsTheDatabaseWithoutThePassword()
        Install()
        ' As the program's start sets it.
        LORVAVEX.PROCNASA.[GLOBAL].CONFIG.CONN_STRING_BOOK = Cs()
        ' While the Dialogos instance is alive, it collects the messages shown so they can be read
        ' from d.Mensajes.
        Using menu As New LORVAVEX.MINETRA.Sinf.Forms.xSIM100010, d As New Dialogos
            DirectCast(Miembro(menu, "BarButtonItem3"), DevExpress.XtraBars.BarButtonItem).PerformClick()
            ' The single message is parsed as a connection string. DataSource is cut at the comma,
            ' which separates the host from a port.
            Dim cadena As New System.Data.SqlClient.SqlConnectionStringBuilder(d.Mensajes.Single())
            ' An empty Password shows that the message does not include the password.
            Assert.Equal({"127.0.0.1", "LORVAVEX", ""}, {cadena.DataSource.Split(","c)(0), cadena.InitialCatalog, cadena.Password})
        End Using
    End Sub

    <Fact>
    Public Sub GeneralConfig_StoresItsDefaultsAndOpensTheBook()
        Install()
        Dim abierto As String = Nothing
        ' The callback records the title of the book form that opens, which proves the option
        ' opened one.
        Dialogos.Ejecuta("CONFIG", Sub(f) abierto = f.Text)
        ' At least one live row in eConfigGral shows that the option stored its defaults.
        Assert.True(CInt(Scalar("SELECT COUNT(*) FROM eConfigGral WHERE NUM_DOC > 0")) > 0)
        Assert.NotNull(abierto)
    End Sub

    <Fact>
    Public Sub Reports_ListsTheInstalledReportsAndRunsTheFocusedOne()
        Install()
        Dim reportes As DataTable = Nothing, corrio As String = Nothing, avisos As List(Of String)
        Using d As New Dialogos
            ' The messages are kept so that a failed run can report them in the assertion's text.
            avisos = d.Mensajes
            ' AlAbrir runs for each form that opens. The reports list is answered first, and then
            ' the screen of the report it runs.
            d.AlAbrir = Sub(f)
                            If TypeOf f Is LORVAVEX.MINETRA.Sinf.frmReportes Then
                                Dim g = Controles(f).OfType(Of DevExpress.XtraGrid.GridControl)().First()
                                reportes = DirectCast(g.DataSource, DataTable)
                                ' One that Install makes: other tests may have saved reports of their own before it.
                                DirectCast(g.MainView, DevExpress.XtraGrid.Views.Grid.GridView).FocusedRowHandle = reportes.Rows.IndexOf(reportes.Select("Name = 'cxcAuxiliarDeCuentasAnual'")(0))
                                Pulsa(f, "Ejecutar")
                            ElseIf TypeOf f Is LORVAVEX.MINETRA.WinForms.eBook.xEBCScreenBase Then
                                corrio = f.Text
                            End If
                        End Sub
            ' The option is started the same way the main window starts it, inside the Using block
            ' so its messages are collected.
            Call New CLS_MenuOption("REPORTE").PerformOption()
        End Using
        Assert.Contains(reportes.Rows.Cast(Of DataRow)(), Function(r) r("Name").ToString() = "cxcBalanzaDeComprobacion")
        ' Reaching an xEBCScreenBase form shows that the focused report ran. If not, the collected
        ' messages explain why.
        Assert.True(corrio IsNot Nothing, String.Join(" | ", avisos))
    End Sub

    <Fact>
    Public Sub EcuadorClientAdvance_PostsTheBankDebitAndTheClientCreditInTheProcessPeriod()
        Install()
        ' The Ecuador books are the user's own (no installer makes them); this one holds what the posting reads.
        Dim campos As New CLS_Template_Field_Collection
        ' Each entry is "Name:TYPE" and becomes one header field (SectionType "E") of length 50.
        ' TabIndex follows the list order, starting at 1.
        campos.AddRange({"FechaPoliza:FECHA", "MesPoliza:NUMERO", "AnioPoliza:NUMERO", "FolioPoliza:NUMERO", "CveCtaCliente:CLAVE", "CveCtaBanco:CLAVE", "numRefer:NUMERO", "Descripcion:TEXTO", "MontoAnticipo:NUMERO"}.Select(
            Function(c, i) New CLS_Template_Fields With {.FieldName = c.Split(":"c)(0), .FieldType = c.Split(":"c)(1), .Length = 50, .Description = c.Split(":"c)(0), .SectionType = "E", .TabIndex = i + 1}))
        ' This creates the cxcAnticipos book holding the advance's date, period, folio, both
        ' accounts, a reference, a description and an amount.
        Call New CLS_Book().VerifyBookStruct(New CLS_BookStructure("Sinf.Tests", New CLS_BookInfo With {.Name = "cxcAnticipos", .HeaderTableName = "cxcAnticipos", .Description = "Anticipos de clientes"}, "",
                                                                   New CLS_Template With {.Description = "cxcAnticipos", .Fields = campos}))
        Dim cliente = Cuenta(), banco = Cuenta()
        ' The document number that InsertinBook returns is passed to the option. The folio the
        ' posting writes back is read through it.
        Dim doc = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook("cxcAnticipos", New List(Of CLS_FieldValues) From {
            New CLS_FieldValues("FechaPoliza", Today), New CLS_FieldValues("CveCtaCliente", cliente), New CLS_FieldValues("CveCtaBanco", banco),
            New CLS_FieldValues("numRefer", 77), New CLS_FieldValues("Descripcion", "Anticipo"), New CLS_FieldValues("MontoAnticipo", 500)}, Nothing, Cs())

        ' The option receives the document number as its parameter. Its last message must report
        ' that the entry was recorded.
        Dim aviso = Dialogos.Ejecuta("SINFECUA_CXCANTICIPOS", Nothing, doc.ToString()).Last()
        Assert.True(aviso.StartsWith("Asiento contable registrado correctamente"), aviso)
        Dim folio = CInt(Scalar("SELECT FolioPoliza FROM cxcAnticipos WHERE NUM_DOC = " & doc))
        ' Ordering by Cargo descending lists the bank's debit before the client's credit.
        Dim t = SqlHelper.ExecuteDatatable(String.Format("SELECT CveCtaContable, Cargo, Credito, FolioPoliza FROM ePoliza WHERE CveCtaContable IN ('{0}', '{1}') ORDER BY Cargo DESC", banco, cliente), Cs())
        ' The 500 advance debits the bank and credits the client, both under the folio written
        ' back to the document.
        Assert.Equal({banco & ":500:0:" & folio, cliente & ":0:500:" & folio}, t.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(":", r(0), CDbl(r(1)), CDbl(r(2)), CInt(r(3)))).ToArray())

        ' Reposting replaces its own entry only: last year's entry with the same folio stays.
        Dim otro = Today.AddYears(-1)
        ' This adds a bank line dated one year back, with the same folio and period fields for
        ' that year. Reposting must not remove it.
        LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook("ePoliza", New List(Of CLS_FieldValues) From {
            New CLS_FieldValues("CveCtaContable", banco), New CLS_FieldValues("Cargo", 7), New CLS_FieldValues("Credito", 0), New CLS_FieldValues("FolioPoliza", folio),
            New CLS_FieldValues("MesProceso", otro.Month), New CLS_FieldValues("AnioProceso", otro.Year), New CLS_FieldValues("FechaPoliza", otro)}, Nothing, Cs())
        aviso = Dialogos.Ejecuta("SINFECUA_CXCANTICIPOS", Nothing, doc.ToString()).Last()
        Assert.True(aviso.StartsWith("Asiento contable registrado correctamente"), aviso)
        t = SqlHelper.ExecuteDatatable(String.Format("SELECT CveCtaContable, Cargo, Credito, FolioPoliza FROM ePoliza WHERE CveCtaContable IN ('{0}', '{1}') ORDER BY Cargo DESC", banco, cliente), Cs())
        ' After reposting there is still one 500 pair. Last year's 7 debit, which shares the
        ' folio, sits between them in the Cargo ordering.
        Assert.Equal({banco & ":500:0:" & folio, banco & ":7:0:" & folio, cliente & ":0:500:" & folio}, t.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(":", r(0), CDbl(r(1)), CDbl(r(2)), CInt(r(3)))).ToArray())
    End Sub

End Class
