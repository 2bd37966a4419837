Imports System.IO
Imports ClosedXML.Excel
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer

''' <summary>Dalvatix's other jobs: cancelling an issued CFDI, importing received CFDIs, the SAT blacklist, addendas and the
''' country/state catalogues, each through the program's own classes on the shared database.</summary>
Public Class DalvatixJobsTests

    ''' <summary>An issued CFDI record as the program writes it after stamping (CLS_ComprobanteBAL.Save).</summary>
    Private Shared Function Issued(s As CLS_SerieInfo) As CLS_ComprobanteInfo
        ' The CFDI record needs a real operation behind it, because later tests read the
        ' operation's header row through OperationId and OperationBookId.
        Dim o = DalvatixStampingTests.NewOperacion(s)
        ' FolioNumber is always "7", so two records on one series share series and folio. Only the
        ' fresh upper-case GUID in UUID tells them apart, and the tests read each record back by
        ' that UUID.
        Dim c As New CLS_ComprobanteInfo With {.FolioSeries = s.Serie, .FolioNumber = "7", .SerieId = s.Id, .OperationId = o.Id, .OperationBookId = s.BookId,
            .UUID = Guid.NewGuid().ToString().ToUpper(), .EmisorRFC = "AAA010101AAA", .ReceptorRfc = "XAXX010101000", .Total = 116, .InvoiceDate = Now, .Version = "3.3"}
        ' The caller gets back the same object that was saved, so it can pass it straight on to
        ' the cancellation and mail calls.
        Call New CLS_ComprobanteBAL With {.ConnectionString = Cs()}.Save(c)
        Return c
    End Function

    <Fact>
    Public Sub CancelaComprobante_InTestMode_CancelsOnlyLocallyAndSaysSo()
        ' Setup leaves CFDIEnProduccion at 0 and UserName empty, which is the test mode this case
        ' depends on.
        Dim s = DalvatixStampingTests.Setup("DCAN")
        Dim c = Issued(s)
        Dim bal As New CLS_ComprobanteBAL With {.ConnectionString = Cs()}

        ' The call is expected to throw, yet the asserts below show that the record and its
        ' operation were still marked cancelled. The exception only carries the notice for the
        ' caller.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() bal.CancelaComprobante(c))

        Assert.Contains("modo Prueba", ex.Message)
        ' The CFDI is re-read by UUID instead of trusting c, so the flags checked are the ones
        ' stored in the database.
        Dim stored = bal.GetComprobante(c.UUID)
        Assert.True(stored.IsCancelled)
        Assert.False(stored.isCancelledSAT)
        ' The operation is found by its series and OperationId and must be cancelled too, while
        ' the CFDI's SAT flag above stays false.
        Assert.True(New CLS_OperacionBAL With {.ConnectionString = Cs()}.GetOperacion(s, c.OperationId).IsCancelled)
    End Sub

    ''' <summary>In production the PAC cancels (its acuse is kept), the operation is flagged cancelled at SAT and the folio's reservation is freed;
    ''' without PAC credentials the cancellation stays local and the caller is told to cancel at SAT by hand.</summary>
    <Fact>
    Public Sub CancelaComprobante_InProduction_CancelsAtThePacAndFreesTheFolio()
        Dim s = DalvatixStampingTests.Setup("DCPR")
        Dim bal As New CLS_ComprobanteBAL With {.ConnectionString = Cs()}
        ' A reservation is keyed by series, folio number and issuer RFC. Delete returning False
        ' later is read as no reservation being left to remove.
        Dim control As New BusinessLayer.Interfaces.CLS_InvoiceControlBAL With {.ConnectionString = Cs()}
        ' Production mode is switched on before Issued runs. StoreGeneralConfig also reloads the
        ' global configuration, so the existing BAL sees the change.
        DalvatixStampingTests.StoreGeneralConfig(Sub(r) r("CFDIEnProduccion") = 1)
        Dim c = Issued(s)
        ' CInt("7") gives 7, the folio number the reservation is keyed on.
        control.Insert(c.FolioSeries, CInt(c.FolioNumber), c.EmisorRFC)

        ' A non-empty UserName is what the production path takes as PAC credentials. With it the
        ' cancellation is expected to return 1 instead of throwing.
        DalvatixStampingTests.StoreGeneralConfig(Sub(r) r("UserName") = "usuario-pac")
        Assert.Equal(1, bal.CancelaComprobante(c))

        Dim stored = bal.GetComprobante(c.UUID)
        Assert.True(stored.IsCancelled AndAlso stored.isCancelledSAT)
        Assert.Contains(c.UUID, stored.AcuseCancelado)
        ' The header table is named by the series' book, and the operation's row is found by
        ' NUM_DOC equal to OperationId. Its IsCancelledOnSAT must read 1.
        Assert.Equal(1, CInt(LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar("SELECT IsCancelledOnSAT FROM " & New CLS_Book().GetBook(s.BookId).HeaderTableName & " WHERE NUM_DOC = " & c.OperationId, Cs())))
        Assert.False(control.Delete(c.FolioSeries, CInt(c.FolioNumber), c.EmisorRFC))

        ' An invoice whose operation is no longer found is still recorded as cancelled at SAT and frees its folio.
        Dim c3 = Issued(s)
        ' This is folio 7 again, as with c. The reservation is inserted anew because cancelling c
        ' removed the earlier one.
        control.Insert(c3.FolioSeries, CInt(c3.FolioNumber), c3.EmisorRFC)
        ' Removing the operation's header row leaves the CFDI with no operation, so cancellation
        ' must still succeed and free the folio.
        LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery("DELETE FROM " & New CLS_Book().GetBook(s.BookId).HeaderTableName & " WHERE NUM_DOC = " & c3.OperationId, Cs())
        Assert.Equal(1, bal.CancelaComprobante(c3))
        Assert.True(bal.GetComprobante(c3.UUID).isCancelledSAT)
        Assert.False(control.Delete(c3.FolioSeries, CInt(c3.FolioNumber), c3.EmisorRFC))

        ' With UserName cleared, the next cancellation takes the local-only path even though
        ' production mode is still on.
        DalvatixStampingTests.StoreGeneralConfig(Sub(r) r("UserName") = "")
        Dim c2 = Issued(s)
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() bal.CancelaComprobante(c2))
        Assert.Contains("cancelar manualmente", ex.Message)
        Assert.True(bal.GetComprobante(c2.UUID).IsCancelled)
        Assert.False(bal.GetComprobante(c2.UUID).isCancelledSAT)
        ' The general configuration is shared database state, so production mode is switched back
        ' off for the tests that follow.
        DalvatixStampingTests.StoreGeneralConfig(Sub(r) r("CFDIEnProduccion") = 0)
    End Sub

    ''' <summary>A cancellation awaiting the customer's answer is recorded once per CFDI; each new request adds a detail to it.</summary>
    <Fact>
    Public Sub RegistrarCancelacionPendiente_KeepsOneRequestPerCfdiWithADetailPerAttempt()
        Dim s = DalvatixStampingTests.Setup("DSOL")
        Dim c = Issued(s)
        ' The status is set on the CFDI before it is registered. The request type checked below
        ' must then be RespuestaPendienteDeCliente.
        c.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.EnProceso
        Dim o As New CLS_OperacionInfo With {.Id = c.OperationId, .BookId = c.OperationBookId}
        Dim bal As New CLS_ComprobanteBAL With {.ConnectionString = Cs()}

        ' Two identical calls should give one request for the UUID holding two details, not two
        ' requests.
        For i = 1 To 2
            ' The status info names Edicom as PAC, and each stored detail must carry that choice
            ' as its PSECFDI_ value.
            bal.RegistrarCancelacionPendiente(c, "emisor@example.com", "cliente@example.com", "I", o, New CFDLib.Bussines.FacturaHandler.CfdiStatusInfo With {.PAC = "Edicom"}, s, 7)
        Next

        ' Only one request comes back for the UUID, holding the receiver's address and both
        ' attempts as details.
        Dim r = New CLS_FacturasCancelacion_BAL().GetCancelacionInfo(c.UUID)
        Assert.Equal(CInt(CLS_FacturasCancelacion_Info.eTipoCancelacion.RespuestaPendienteDeCliente), r.Tipo)
        Assert.Equal("cliente@example.com", r.EmailReceptor)
        Assert.Equal(2, r.Details.Count)
        ' Both sides are compared as integers: the enum value of ePSECFDI.Edicom against each
        ' detail's stored field.
        Assert.All(r.Details, Sub(d) Assert.Equal(CInt(LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo.ePSECFDI.Edicom), d.PSECFDI_))
    End Sub

    ''' <summary>An invoice with a payment receipt in force that names it can't be cancelled; once the receipt is cancelled it can. SAT knows
    ''' no CFDI that its PAC never stamped.</summary>
    <Fact>
    Public Sub EsCancelable_IsFalseWhileAPaymentReceiptOfTheInvoiceIsInForce()
        Dim s = DalvatixStampingTests.Setup("DPAG")
        Dim factura = Issued(s)
        ' The second record becomes the payment receipt only through the XML set on it next. It
        ' shares folio 7 with the invoice and differs by UUID.
        Dim pago = Issued(s)
        ' The minimal CFDI holds just a payment complement with one related document, whose
        ' IdDocumento is the invoice's UUID. That reference is what ties the receipt to the
        ' invoice.
        pago.CFDXML = "<cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/3""><cfdi:Complemento><pago10:Pagos xmlns:pago10=""http://www.sat.gob.mx/Pagos""><pago10:Pago><pago10:DoctoRelacionado IdDocumento=""" &
            factura.UUID & """/></pago10:Pago></pago10:Pagos></cfdi:Complemento></cfdi:Comprobante>"
        Dim bal As New CLS_ComprobanteBAL With {.ConnectionString = Cs()}
        ' Saving again with the XML is what lets the UUID lookup below find the receipt.
        bal.Save(pago)
        Dim cancelacion As New CLS_CancelacionCFDI With {.ConnectionString = Cs()}

        ' The lookup by the invoice's UUID must yield exactly one row, whose PUUID is the
        ' receipt's UUID.
        Assert.Equal({pago.UUID}, New BusinessLayer.Complementos.CLS_RecepcionPagosBAL With {.ConnectionString = Cs()}.GetComprobantesByUUID(factura.UUID).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PUUID"))))
        ' While that receipt is in force the invoice is not cancellable.
        Assert.False(cancelacion.EsCancelable(factura))
        ' The receipt is cancelled in test mode, which throws as in the first test but still marks
        ' it cancelled. After that the invoice becomes cancellable.
        Assert.ThrowsAny(Of Exception)(Function() bal.CancelaComprobante(pago))
        Assert.True(cancelacion.EsCancelable(factura))
        ' Asked with both RFCs, total 116 and the UUID of a CFDI no PAC ever stamped, the status
        ' query must answer the text "NO ENCONTRADO".
        Assert.Equal("NO ENCONTRADO", bal.EstatusAnteSAT(factura.EmisorRFC, factura.ReceptorRfc, 116, factura.UUID))
    End Sub

    ''' <summary>PrintAndSendByMail mails the CFDI's XML to its address through the configured SMTP server and marks it sent.</summary>
    <Fact>
    Public Sub CreateOperacionPago_InASeriesGiven_TakesThatSeriesFolio()
        Dim s = DalvatixStampingTests.Setup("DPGS")
        ' The series' next folio is set to 37 and saved, so the payment operation created in that
        ' series must take folio 37.
        s.NextFolio = 37 : Call New CLS_SerieBAL With {.ConnectionString = Cs()}.Save(s, False)
        Dim o = New BusinessLayer.Complementos.CLS_RecepcionPagosBAL With {.ConnectionString = Cs()}.CreateOperacionPago("64000", "XAXX010101000", "PUBLICO", "", "", "", SeriePago:="DPGS")
        ' The tuple compares series and folio in one assert: ("DPGS", 37).
        Assert.Equal(("DPGS", 37), (o.FolioSerie, o.FolioNumber))
    End Sub

    <Fact>
    Public Sub PrintAndSendByMail_MailsTheXmlToTheCustomerAndMarksItSent()
        Dim s = DalvatixStampingTests.Setup("DMAI")
        Dim c = Issued(s)
        ' Email and CFDXML are set on c only after Issued saved it, and c itself is what
        ' PrintAndSendByMail receives.
        c.Email = "cliente@example.com"
        ' Serie DMAI and Folio 7 are what the mail is expected to show joined as "DMAI7".
        c.CFDXML = "<?xml version=""1.0""?><cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/3"" Serie=""DMAI"" Folio=""7""/>"
        ' Four levels up from the test output directory is taken as the repository root, where the
        ' SMTP sink stub is built.
        Dim root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        ' Each run gets its own folder named by the UUID, so the single-file check below sees only
        ' this run's mail.
        Dim mail = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "mail_" & c.UUID)).FullName
        ' Next(20000) gives 0 to 19999, so the port falls between 20000 and 39999.
        Dim port = 20000 + New Random().Next(20000)
        Dim cfgBal As New LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer.CLS_ClientConfiguration
        Dim cfg = cfgBal.GetConfig()
        ' The client configuration is pointed at the local sink on that port with SSL off, and
        ' saved so the mail code reads it.
        cfg.SmtpServer = "127.0.0.1" : cfg.SmtpPort = port : cfg.SmtpLogin = "facturas@empresa.example" : cfg.SmtpPass = "clave" : cfg.SmtpSSL = False
        cfgBal.Save(cfg)
        ' The sink runs under mono with the port and mail folder as arguments. It is started
        ' directly, not through the shell.
        Using sink = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(root, "stubs", "Smtp", "bin", "Debug", "SmtpSink.exe") & """ " & port & " """ & mail & """") With {.UseShellExecute = False})
            Try
                ' The 1.5 s pause gives the sink time to start listening; nothing else checks that
                ' it is ready.
                Threading.Thread.Sleep(1500)
                Call New CLS_ComprobanteBAL With {.ConnectionString = Cs()}.PrintAndSendByMail(c, False, True)
            Finally
                ' Kill sits in Finally so the sink stops even when sending throws, leaving no
                ' process holding the port.
                sink.Kill()
            End Try
        End Using

        ' Single fails unless exactly one .eml file was written.
        Dim eml = File.ReadAllText(Directory.GetFiles(mail, "*.eml").Single())
        Assert.Contains("cliente@example.com", eml)
        Assert.Contains("DMAI7", eml)
        Assert.True(New CLS_ComprobanteBAL With {.ConnectionString = Cs()}.GetComprobante(c.UUID).IsSent)
    End Sub

    <Fact>
    Public Sub ImportCFD_KeepsEachReceivedCfdiOnceAndFilesItInTheImportedFolder()
        Database.SignIn()
        Dim uuid = Guid.NewGuid().ToString().ToUpper()
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "recibidos_" & uuid)).FullName
        ' The minimal received CFDI 3.3 carries the fresh GUID as the UUID of its
        ' TimbreFiscalDigital, which is how its row is matched below.
        File.WriteAllText(Path.Combine(dir, "f1.xml"), "<?xml version=""1.0"" encoding=""UTF-8""?><cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/3"" Version=""3.3"" Total=""116"">" &
            "<cfdi:Emisor Rfc=""BBB010101BBB""/><cfdi:Receptor Rfc=""AAA010101AAA""/><cfdi:Complemento><tfd:TimbreFiscalDigital xmlns:tfd=""http://www.sat.gob.mx/TimbreFiscalDigital"" UUID=""" & uuid & """/></cfdi:Complemento></cfdi:Comprobante>")
        Dim imported = Path.Combine(dir, "Importados")
        ' Imported files are moved into the Importados subfolder, and TempPath points at the same
        ' folder the XML is read from.
        Dim bal As New BusinessLayer.Interfaces.CLS_ImportCFDBAL(CLS_ComprobanteInfo.eCFDDirection.FacturasRecibidas, imported) With {.TempPath = dir}

        ' With only f1.xml in the folder, the first row of ImportCFDXMLTable is its row.
        bal.LoadFilesFromDirectory(dir)
        Dim row = bal.ImportCFDXMLTable.Rows(0)

        Assert.Equal(uuid, row("UUID"))
        ' The first import of the row returns True and the second returns False. The UUID lookup
        ' then still finds a single stored row.
        Assert.True(bal.ImportCFD("f1.xml", "3.3", row, "1", False, Nothing))
        Assert.False(bal.ImportCFD("f1.xml", "3.3", row, "1", False, Nothing))
        Assert.Equal(1, BusinessLayer.Interfaces.CLS_ImportCFDBAL.GetImportCFDXMLTableByUUID(uuid).Rows.Count)
        ' Once imported, the XML is found in the Importados folder.
        Assert.True(File.Exists(Path.Combine(imported, "f1.xml")))
    End Sub

    ''' <summary>A received printed (CBB) invoice is kept once and the accounting window's "Cargar" lists it while unpaid.</summary>
    <Fact>
    Public Sub GetPendingCFD_ListsTheReceivedInvoiceNotYetPaid()
        DalvatixStampingTests.Setup("DREC")
        ' Next(100000, 999999) gives 100000 to 999998, so reruns on the same database rarely
        ' collide with earlier records of this issuer.
        Dim folio = New Random().Next(100000, 999999)
        Dim bal As New CLS_ReceivedComprobanteBAL
        Dim c As New CLS_ComprobanteInfo With {.EmisorRFC = "PRO010101AAA", .EmisorName = "PROVEEDOR", .ReceptorRfc = "AAA010101AAA", .FolioSeries = "R", .FolioNumber = folio,
            .InvoiceDate = Now, .SubTotal = 100, .IVA = 16, .Total = 116, .Moneda = "MXN", .Paridad = 1}

        ' The first save returns a positive value. Saving the same record again returns -100,
        ' taken here as the duplicate being refused.
        Assert.True(bal.SaveComprobanteCBB(c) > 0)
        Assert.Equal(-100, bal.SaveComprobanteCBB(c))

        ' The unpaid invoice must appear exactly once among the pending rows, matched by folio and
        ' issuer RFC.
        Assert.Single(bal.GetPendingCFD().Rows.Cast(Of DataRow).Where(Function(r) CInt(r("FolioNumber")) = folio AndAlso CStr(r("EmisorRFC")) = "PRO010101AAA"))
    End Sub

    ''' <summary>The five lists as the SAT publishes them (RFC, name) in the ListasSAT folder beside the program (SatListasUrl's default).</summary>
    Private Shared Function WriteSatLists() As String
        ' The workbooks go into ListasSAT under the test's base directory, where the blacklist's
        ' Save reads them.
        Dim dir = Directory.CreateDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ListasSAT")).FullName
        Dim lists = {"globalIncumplidos", "globalNoLocalizados", "globalPresuntos", "globalDefinitivos", "globalDesvirtuaron"}
        For i = 0 To 4
            Using wb As New XLWorkbook()
                Dim ws = wb.AddWorksheet("Hoja1")
                ws.Cell(1, 1).Value = "RFC" : ws.Cell(1, 2).Value = "RAZON SOCIAL"
                ' The RFC is "LIS00000" & i & "AA" & i, so i = 0 gives LIS000000AA0 and i = 1
                ' gives LIS000001AA1.
                ws.Cell(2, 1).Value = "LIS00000" & i & "AA" & i : ws.Cell(2, 2).Value = "CONTRIBUYENTE " & i
                ' Both statements after Then belong to the If. File i = 3 (globalDefinitivos) gets
                ' a second row repeating LIS000001AA1, so that RFC is in two lists.
                If i = 3 Then ws.Cell(3, 1).Value = "LIS000001AA1" : ws.Cell(3, 2).Value = "CONTRIBUYENTE 1"
                wb.SaveAs(Path.Combine(dir, lists(i) & ".xlsx"))
            End Using
        Next
        Return dir
    End Function

    <Fact>
    Public Sub ListaNegra_Save_LoadsTheFiveSatListsAndRFCExistsFindsThem()
        Database.SignIn()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-MX")
        Dim bal As New CLS_ListanegraBAL
        ' The blacklist's book structure is verified first so its tables exist before Save writes
        ' to them.
        Call New CLS_Book().VerifyBookStruct(bal.GetBookStructure("Dalvatix"))
        WriteSatLists()

        Assert.Equal(1, bal.Save())
        ' A second load returns 1 again, and the counts below show it replaced the rows rather
        ' than adding copies.
        Assert.Equal(1, bal.Save())

        ' List 2 returns only LIS000001AA1, the row of file i = 1, and list 4 holds the two rows
        ' of file i = 3. List number n therefore maps to file i = n - 1.
        Assert.Equal({"LIS000001AA1"}, bal.GetListanegra(2).Select(Function(x) x.RFC))
        Assert.Equal(2, bal.GetListanegra(4).Count)
        ' LIS000001AA1 gives 2, matching its rows in lists 2 and 4; an RFC in no list gives 0.
        Assert.Equal(2, bal.RFCExists("LIS000001AA1"))
        Assert.Equal(0, bal.RFCExists("AAA010101AAA"))
    End Sub

    <Fact>
    Public Sub ListaNegra_Save_FailsWhenAListIsMissing_AndInsertsNoneOfTheOthers()
        Database.SignIn()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-MX")
        Dim bal As New CLS_ListanegraBAL
        Call New CLS_Book().VerifyBookStruct(bal.GetBookStructure("Dalvatix"))
        ' All five files are written, then the fifth is renamed so Save finds it missing.
        Dim hidden = Path.Combine(WriteSatLists(), "globalDesvirtuaron.xlsx")
        File.Move(hidden, hidden & ".bak")
        Try
            Dim ex = Assert.ThrowsAny(Of Exception)(Function() bal.Save())
            Assert.StartsWith("CLS_ListanegraBAL.Save:", ex.Message)
            ' The first list's RFC is absent, so a failed Save keeps no row even from the files it
            ' could read.
            Assert.Equal(0, bal.RFCExists("LIS000000AA0"))
        Finally
            ' The file is restored in Finally so other tests find all five lists.
            File.Move(hidden & ".bak", hidden)
        End Try
    End Sub

    <Fact>
    Public Sub Addenda_ConfiguredForTheRfc_IsFilledAndMergedIntoTheCfdi()
        Dim s = DalvatixStampingTests.Setup("DADD")
        Dim o = DalvatixStampingTests.NewOperacion(s)
        Dim cfd As New CFDLib.Entities.CfdEntity With {.CFDXML = "<?xml version=""1.0"" encoding=""UTF-8""?><cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/3"" Version=""3.3"" Serie=""DADD"" Folio=""9"" Total=""116"">" &
            "<cfdi:Emisor Rfc=""AAA010101AAA""/><cfdi:Receptor Rfc=""XAXX010101000""/><cfdi:Conceptos><cfdi:Concepto Cantidad=""2"" Descripcion=""Artículo"" Importe=""100""/></cfdi:Conceptos></cfdi:Comprobante>"}
        ' The template holds {Folio} and {Total} placeholders and is configured for XAXX010101000,
        ' the same RFC as the CFDI's Receptor.
        Dim addenda As New CLS_AddendaInfo With {.Rfc = "XAXX010101000", .Addenda = "<Pedido Folio=""{Folio}"" Total=""{Total}""/>"}

        ' The addenda is merged into cfd.CFDXML itself, which is re-parsed below.
        Call New CLS_OperacionBAL With {.ConnectionString = Cs()}.GetAddendaToCfd(cfd, o, addenda)

        Dim root = XDocument.Parse(cfd.CFDXML).Root
        ' Addenda is looked up in the cfdi namespace of the root, while Pedido is looked up with
        ' no namespace.
        Dim pedido = root.Element(root.Name.Namespace + "Addenda").Element("Pedido")
        ' Folio 9 appears only in the CFDI's XML, not in the operation, so the placeholder is
        ' filled from the CFDI.
        Assert.Equal("9", pedido.Attribute("Folio").Value)
        Assert.Equal("116", pedido.Attribute("Total").Value)
    End Sub

    <Fact>
    Public Sub PaisesYEstados_AreSeededOnceFromTheirWorkbooks()
        Database.SignIn()
        Dim bal As New CLS_Pais_BAL
        ' Both catalogue books are verified before seeding so their tables exist.
        Call New CLS_Book().VerifyBookStruct(bal.GetBookStructure("Dalvatix"))
        Dim estados As New CLS_Estado_BAL
        Call New CLS_Book().VerifyBookStruct(estados.GetBookStructure("Dalvatix"))

        ' Each seeding runs twice, with the row count taken in between. Equal counts afterwards
        ' show the second run adds nothing.
        bal.InsertarRegistrosDefault()
        Dim n = bal.GetSimpleHelpTable().Rows.Count
        bal.InsertarRegistrosDefault()
        estados.InsertarRegistrosDefault()
        Dim m = estados.GetSimpleHelpTable().Rows.Count
        estados.InsertarRegistrosDefault()

        Assert.True(n > 0)
        Assert.Equal(n, bal.GetSimpleHelpTable().Rows.Count)
        ' MEX and NLE are codes the seeded catalogues must contain.
        Assert.True(bal.ExisteCodigoPais("MEX"))
        Assert.True(m > 0)
        Assert.Equal(m, estados.GetSimpleHelpTable().Rows.Count)
        Assert.True(estados.ExisteClaveEstado("NLE"))
    End Sub

End Class
