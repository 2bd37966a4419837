Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.Satelites.Dalvatix
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.eFacturasWinForms

''' <summary>The eFacturas screens: CLS_Execute's options, the CFDIs of the central service (xFEC580010) and the interface
''' configuration (xFEC640110), each run through the form's own buttons; the dialogs they raise are closed as they open.</summary>
Public Class EFacturasFormsTests

    ''' <summary>Runs the action while a timer closes every dialog that opens, first handing it to <paramref name="look"/>;
    ''' returns the names of the dialogs closed.</summary>
    Private Shared Function ClosingDialogs(action As Action, Optional look As Action(Of Form) = Nothing) As List(Of String)
        ' Names go in as the timer finds the dialogs, so a test that compares this list with a
        ' one-item array checks both which dialog opened and that it was the only one.
        Dim seen As New List(Of String)
        ' A Windows Forms timer ticks on this thread's message loop, so it fires only while action
        ' is pumping messages, such as inside a ShowDialog; the Using stops it once action
        ' returns, so later windows are left alone.
        Using t As New Timer With {.Interval = 300}
            AddHandler t.Tick, Sub()
                                   ' Only modal forms are touched, so a screen opened with Show
                                   ' stays open for the test. ToList takes a snapshot because
                                   ' Close removes forms from Application.OpenForms during the
                                   ' loop.
                                   For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
                                       seen.Add(f.Name)
                                       ' look runs before Close so it can still read the dialog's
                                       ' grid or text boxes while they hold their data.
                                       look?.Invoke(f)
                                       f.Close()
                                   Next
                               End Sub
            t.Start()
            ' action runs synchronously: a modal dialog it opens blocks here until a tick closes
            ' it, and then action carries on.
            action()
        End Using
        ' An empty list means no modal window opened during action, which the tests use to assert
        ' that a step raised no message.
        Return seen
    End Function

    Private Shared Function Find(Of T As Control)(c As Control) As T
        ' Depth-first: c itself when it is a T, otherwise the first match among its children in
        ' Controls order, or Nothing when the tree has none.
        Return If(TryCast(c, T), c.Controls.Cast(Of Control)().Select(Function(x) Find(Of T)(x)).FirstOrDefault(Function(x) x IsNot Nothing))
    End Function

    Private Shared Function Grid(c As Control) As DataGridView
        Return Find(Of DataGridView)(c)
    End Function

    ''' <summary>Ticks the check mark of a grid row, as a click on its first cell does.</summary>
    Private Shared Sub Check(g As DataGridView, row As Integer)
        ' OnCellContentClick is protected, so it is invoked by reflection. This raises
        ' CellContentClick for column 0 of that row without any layout or mouse input, and the
        ' screen's own handler toggles the mark; calling it again on the same row would untick it.
        GetType(DataGridView).GetMethod("OnCellContentClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(g, {New DataGridViewCellEventArgs(0, row)})
    End Sub

    <Fact>
    Public Sub ExecuteOption_OpensTheScreenOfTheKey_AndRefusesAnUnknownKey()
        ' Every test here that runs an option starts from the shared stamping setup with series
        ' H6E.
        DalvatixStampingTests.Setup("H6E")
        ' Starts at -1 so that the later check of >= 0 proves the look callback really ran on the
        ' CCC dialog.
        Dim rows As Integer = -1
        Dim r As Object = Nothing
        ' The option key is the last token of the argument line: AD here, AE and CCC below, and ZZ
        ' at the end. r is declared as Object, so OK and Description are read late-bound.
        Dim seen = ClosingDialogs(Sub() r = New CLS_Execute().ExecuteOption("", "ADMIN ADMIN AD", AppDomain.CurrentDomain.BaseDirectory))
        Assert.True(r.OK)
        Assert.Equal({"xFEC230011"}, seen)
        ' Contains rather than Equal, because AE may open more than the series screen.
        Assert.Contains("xFEC240012", ClosingDialogs(Sub() r = New CLS_Execute().ExecuteOption("", "ADMIN ADMIN AE", AppDomain.CurrentDomain.BaseDirectory)))
        Assert.True(r.OK)
        ' The row count is read inside look, while the dialog is still open and its grid still
        ' bound.
        Assert.Equal({"xFEC550010"}, ClosingDialogs(Sub() r = New CLS_Execute().ExecuteOption("", "ADMIN ADMIN CCC", AppDomain.CurrentDomain.BaseDirectory),
                                                    Sub(f) rows = Grid(f).Rows.Count))
        Assert.True(rows >= 0)

        ' This call is not wrapped in ClosingDialogs: an unknown key must return without opening
        ' any modal window, otherwise the test would block here.
        r = New CLS_Execute().ExecuteOption("", "ADMIN ADMIN ZZ", AppDomain.CurrentDomain.BaseDirectory)
        Assert.False(r.OK)
        Assert.Equal("La opción especificada [ZZ] no existe", r.Description)
    End Sub

    ''' <summary>Two CFDIs of the company stamped today at the central service, and the same two issued here under one folio.</summary>
    Private Shared Function Cfdis() As String()
        ' The company's own RFC is used as Emisor so that the screen's RFC search at the central
        ' service finds both documents.
        Dim rfc = New CLS_CompaniaBAL().GetCompaniaInfo().Rfc
        ' A new empty temp folder for each call, so only the two CFDIs registered below exist at
        ' the central service.
        Pac.DalvatixCentral.Folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "central_" & Guid.NewGuid().ToString("N"))).FullName
        Dim uuids = {Guid.NewGuid().ToString().ToUpper(), Guid.NewGuid().ToString().ToUpper()}
        For Each u In uuids
            ' A minimal CFDI 3.3 with Emisor, Receptor and a stamp complement. FechaTimbrado is
            ' Now in sortable form, so it falls inside the yesterday-to-today range the test
            ' searches.
            Dim xml = "<?xml version=""1.0"" encoding=""UTF-8""?><cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/3"" Version=""3.3"" Serie=""H6D"" Folio=""5"" SubTotal=""100"" Total=""116"" TipoDeComprobante=""I"">" &
                "<cfdi:Emisor Rfc=""" & rfc & """ Nombre=""EMPRESA""/><cfdi:Receptor Rfc=""XAXX010101000"" Nombre=""PUBLICO""/><cfdi:Complemento><tfd:TimbreFiscalDigital xmlns:tfd=""http://www.sat.gob.mx/TimbreFiscalDigital"" UUID=""" & u & """ FechaTimbrado=""" & Now.ToString("s") & """/></cfdi:Complemento></cfdi:Comprobante>"
            Pac.DalvatixCentral.Register(xml)
            ' The same two documents are also saved locally, both under series H6D and folio 5.
            ' This gives one folio held twice for the duplicated-folio search.
            Call New CLS_ComprobanteBAL With {.ConnectionString = Cs()}.Save(New CLS_ComprobanteInfo With {.FolioSeries = "H6D", .FolioNumber = "5",
                .UUID = u, .EmisorRFC = rfc, .ReceptorRfc = "XAXX010101000", .Total = 116, .InvoiceDate = Now, .FechaTimbrado = Now, .Version = "3.3", .CFDXML = xml})
        Next
        Return uuids
    End Function

    <Fact>
    Public Sub CfdisXFechas_ListsDuplicatesShowsImportsAndExportsTheCompanysCfdis()
        DalvatixStampingTests.Setup("H6E")
        Dim uuids = Cfdis()
        Using f As New xFEC580010
            ' Show is modeless and returns at once; the empty list asserts that opening the screen
            ' raised no message.
            Assert.Empty(ClosingDialogs(AddressOf f.Show))
            ' The range runs from yesterday to today because the CFDIs were stamped with Now.
            Miembro(f, "InitialDateDateEdit").EditValue = Today.AddDays(-1)
            Miembro(f, "FinalDateDateEdit").EditValue = Today
            Dim g = Grid(Miembro(f, "GridControlInvoices"))

            ' Both sides are sorted before comparing, because the grid's row order is not fixed;
            ' the grid must list exactly the two registered UUIDs.
            Assert.Empty(ClosingDialogs(Sub() Miembro(f, "SearchSimpleButtonRFC").PerformClick()))
            Assert.Equal(uuids.OrderBy(Function(u) u), g.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(CType(r.DataBoundItem, DataRowView)("UUID"))).OrderBy(Function(u) u))

            Dim xml As String = ""
            ' The first row is marked before View XML, which opens xFEC750010; look copies its
            ' text box before the dialog is closed.
            Check(g, 0)
            Assert.Equal({"xFEC750010"}, ClosingDialogs(Sub() Miembro(f, "BarButtonItemVerXML").PerformClick(), Sub(v) xml = Find(Of TextBox)(v).Text))
            ' Passes when the XML contains either UUID, since the row order is not fixed.
            Assert.Contains(uuids, Function(u) xml.Contains(u))
            ' Both rows are now marked, so the import must store each UUID exactly once; any
            ' messages the import raises are closed and not checked.
            Check(g, 1)
            ClosingDialogs(Sub() Miembro(f, "ImportCFDIsBarButtonItem").PerformClick())
            Assert.All(uuids, Sub(u) Assert.Equal(1, BusinessLayer.Interfaces.CLS_ImportCFDBAL.GetImportCFDXMLTableByUUID(u).Rows.Count))

            ' Existing exports are listed first so that Except isolates the new file; Single fails
            ' if the export wrote none or more than one.
            Dim before = Directory.GetFiles(Path.GetTempPath(), "Export_*.xlsx")
            Assert.Empty(ClosingDialogs(Sub() Miembro(f, "Export2ExcelBarButtonItem").PerformClick()))
            Dim book = Directory.GetFiles(Path.GetTempPath(), "Export_*.xlsx").Except(before).Single()
            Using wb As New ClosedXML.Excel.XLWorkbook(book)
                ' Three used rows: the header plus the two CFDIs.
                Assert.Equal(3, wb.Worksheet(1).RangeUsed().RowCount())
            End Using

            Assert.Empty(ClosingDialogs(Sub() Miembro(f, "DuplicatedFoliosSimpleButton").PerformClick()))
            Dim dups = g.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CType(r.DataBoundItem, DataRowView)).ToList()
            ' Every row of the duplicate search must carry series H6D with folio 5, joined here as
            ' H6D5.
            Assert.All(dups, Sub(r) Assert.Equal("H6D5", CStr(r("Serie")) & CStr(r("Folio"))))
            ' The set of created UUIDs must be a subset of the listed ones, so both documents with
            ' the shared folio appear.
            Assert.Subset(dups.Select(Function(r) CStr(r("UUID"))).ToHashSet(), uuids.ToHashSet())
        End Using
    End Sub

    ''' <summary>Folios Dobles reads every monthly CFDI book: FA7 held twice in March 2019 is found though April's book comes after.</summary>
    <Fact>
    Public Sub FoliosDobles_FindsTheFolioHeldTwice_WithAnotherMonthsBookPresent()
        DalvatixStampingTests.Setup("H6E")
        ' UUIDs 0 and 1 go to March 2019 and UUID 2 to April.
        Dim uuids = Enumerable.Range(0, 3).Select(Function(i) Guid.NewGuid().ToString().ToUpper()).ToArray()
        For i = 0 To 2
            ' i = 0 or 1 gives 10 March 2019; i = 2 gives 10 April 2019.
            Dim d = New Date(2019, If(i < 2, 3, 4), 10)
            Call New CLS_ComprobanteBAL With {.ConnectionString = Cs()}.Save(New CLS_ComprobanteInfo With {.FolioSeries = "FA", .FolioNumber = "7",
                .UUID = uuids(i), .EmisorRFC = New CLS_CompaniaBAL().GetCompaniaInfo().Rfc, .Total = 116, .InvoiceDate = d, .FechaTimbrado = d, .Version = "3.3"})
        Next
        Using f As New xFEC580010
            Assert.Empty(ClosingDialogs(AddressOf f.Show))
            ' The March range leaves out the April document, so the expected rows are the first
            ' two UUIDs only.
            Miembro(f, "InitialDateDateEdit").EditValue = New Date(2019, 3, 1)
            Miembro(f, "FinalDateDateEdit").EditValue = New Date(2019, 3, 31)
            Assert.Empty(ClosingDialogs(Sub() Miembro(f, "DuplicatedFoliosSimpleButton").PerformClick()))
            Assert.Equal(uuids.Take(2).OrderBy(Function(u) u), Grid(Miembro(f, "GridControlInvoices")).Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(CType(r.DataBoundItem, DataRowView)("UUID"))).OrderBy(Function(u) u))
        End Using
    End Sub

    <Fact>
    Public Sub InterfaceConfiguration_CreatesAndVerifiesTheInterfaceDatabase_AndSaves()
        ' Signs in without the stamping setup; the global CONFIG supplies the server and
        ' credentials used below.
        Database.SignIn()
        Dim cfg = LORVAVEX.PROCNASA.[GLOBAL].CONFIG
        Using f As New xFEC640110
            ' Shown, then activated as a window manager does (Xvfb has none).
            Assert.Empty(ClosingDialogs(Sub()
                                            f.Show()
                                            ' The activation handler runs inside ClosingDialogs,
                                            ' so any message it raises would make the list
                                            ' non-empty.
                                            GetType(Form).GetMethod("OnActivated", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {EventArgs.Empty})
                                        End Sub))
            ' Switches to the generic SQL tab before its connection control is filled.
            Miembro(f, "GeneralXtraTabControl").SelectedTabPage = Miembro(f, "GenericSQLXtraTabPage")
            ' The interface connection points at the system database itself, so create and verify
            ' act on the same tables the SQL below reads.
            Miembro(f, "InterfaseCtrL_SQLDatabaseConnectionXtraUserControl").ConnectionInfo = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo With {
                .Server = cfg.Server, .Database = cfg.DbSystem, .UserName = cfg.Username, .Password = cfg.Password}
            Dim seen = ClosingDialogs(Sub()
                                          Miembro(f, "ValidateDatabaseSimpleButton").PerformClick()
                                          Miembro(f, "CreateDatabaseSimpleButton").PerformClick()
                                          ' The column is dropped between create and verify, so
                                          ' that verify has something to restore.
                                          LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery("ALTER TABLE FacturaDetalle DROP COLUMN ClaveUnidad", cfg.SystemConnectionString)
                                          Miembro(f, "VerifyCFDI33SimpleButton1").PerformClick()
                                      End Sub)
            ' Three messages in total across the three button clicks; the direct SQL raises none.
            Assert.Equal(3, seen.Count)
            ' TOP 0 returns only the table's columns, which is enough to see that verify added
            ' ClaveUnidad back.
            Assert.True(LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("SELECT TOP 0 * FROM FacturaDetalle", cfg.SystemConnectionString).Columns.Contains("ClaveUnidad"))

            Miembro(f, "SucursalPrefixTextEdit").Text = "H6"
            ClosingDialogs(Sub() Miembro(f, "SaveBarLargeButtonItem").PerformClick())
        End Using
        ' Read after the form is disposed, so the prefix comes from the stored interface
        ' configuration and not from the screen.
        Assert.Equal("H6", New CLS_ConfiguracionBAL().LoadConfiguracionInterfase().SucursalPrefix)
    End Sub
    ''' <summary>The installer leaves the books of CLS_Execute's screens; the general configuration saved on AAK's screen is the one AE
    ''' (series) reads.</summary>
    <Fact>
    Public Sub Installer_LeavesTheScreensBooks_AndSeriesOpenOnAFreshGeneralConfiguration()
        Database.SignIn()
        ' Runs the installer's book structure; each listed book must then exist, and the book name
        ' is passed as the failure message.
        Call New BusinessLayer.AssemblyStructures.CLS_eFacturacion().ExecuteAssemblyBookStructure()
        Dim bk As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Book
        Assert.All({"eFact_OperType", "eFact_Sucursales", "eFact_PrintRules", "eFact_ConfigPAC", "eFact_FacturasFijas", "eFact_Restricciones", "eFact_GralConfig", "eFact_Addendas"},
                   Sub(b) Assert.True(bk.ChkifBookExists(b), b))
        ' A fresh configuration: none stored before AAK saves one (the Dalvatix tests store theirs again in their Setup).
        LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery("DELETE FROM [" & bk.GetBook("eFact_GralConfig").HeaderTableName & "] WHERE NUM_DOC > 0", Cs())
        Dim r As Object = Nothing
        ' AAK must open only xFEC670011. look adds one new row to its book grid and saves it,
        ' storing a general configuration where none exists.
        Assert.Equal({"xFEC670011"}, ClosingDialogs(Sub() r = New CLS_Execute().ExecuteOption("", "ADMIN ADMIN AAK", AppDomain.CurrentDomain.BaseDirectory),
                                                    Sub(f)
                                                        Dim g = Find(Of LORVAVEX.MINETRA.WinForms.eBook.Controls.CTRL_BookGrid)(f)
                                                        g.Table.Rows.Add(g.Table.NewRow())
                                                        g.SaveBook()
                                                    End Sub))
        ' A fresh configuration saved that way reads back with CFDI33 as its version. Both sides
        ' are compared as integers.
        Assert.Equal(CInt(LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.eCFDVersion.CFDI33), CInt(New BusinessLayer.CLS_GeneralConfigBAL().LoadGeneralConfiguracion().CFDVersion))
        ' With that configuration stored, AE opens only the series screen and reports OK.
        Assert.Equal({"xFEC240012"}, ClosingDialogs(Sub() r = New CLS_Execute().ExecuteOption("", "ADMIN ADMIN AE", AppDomain.CurrentDomain.BaseDirectory)))
        Assert.True(r.OK)
    End Sub
End Class
