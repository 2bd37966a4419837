Imports System.IO
Imports ClosedXML.Excel
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer

''' <summary>Dalvatix's other jobs: cancelling an issued CFDI, importing received CFDIs, the SAT blacklist, addendas and the
''' country/state catalogues, each through the program's own classes on the shared database.</summary>
Public Class DalvatixJobsTests

    Private Shared Function Cs() As String
        Return DalvatixStampingTests.Cs()
    End Function

    ''' <summary>An issued CFDI record as the program writes it after stamping (CLS_ComprobanteBAL.Save).</summary>
    Private Shared Function Issued(s As CLS_SerieInfo) As CLS_ComprobanteInfo
        Dim o = DalvatixStampingTests.NewOperacion(s)
        Dim c As New CLS_ComprobanteInfo With {.FolioSeries = s.Serie, .FolioNumber = "7", .SerieId = s.Id, .OperationId = o.Id, .OperationBookId = s.BookId,
            .UUID = Guid.NewGuid().ToString().ToUpper(), .EmisorRFC = "AAA010101AAA", .ReceptorRfc = "XAXX010101000", .Total = 116, .InvoiceDate = Now, .Version = "3.3"}
        Call New CLS_ComprobanteBAL With {.ConnectionString = Cs()}.Save(c)
        Return c
    End Function

    <Fact>
    Public Sub CancelaComprobante_InTestMode_CancelsOnlyLocallyAndSaysSo()
        Dim s = DalvatixStampingTests.Setup("DCAN")
        Dim c = Issued(s)
        Dim bal As New CLS_ComprobanteBAL With {.ConnectionString = Cs()}

        Dim ex = Assert.ThrowsAny(Of Exception)(Function() bal.CancelaComprobante(c))

        Assert.Contains("modo Prueba", ex.Message)
        Dim stored = bal.GetComprobante(c.UUID)
        Assert.True(stored.IsCancelled)
        Assert.False(stored.isCancelledSAT)
        Assert.True(New CLS_OperacionBAL With {.ConnectionString = Cs()}.GetOperacion(s, c.OperationId).IsCancelled)
    End Sub

    <Fact>
    Public Sub ImportCFD_KeepsEachReceivedCfdiOnceAndFilesItInTheImportedFolder()
        Database.SignIn()
        Dim uuid = Guid.NewGuid().ToString().ToUpper()
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "recibidos_" & uuid)).FullName
        File.WriteAllText(Path.Combine(dir, "f1.xml"), "<?xml version=""1.0"" encoding=""UTF-8""?><cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/3"" Version=""3.3"" Total=""116"">" &
            "<cfdi:Emisor Rfc=""BBB010101BBB""/><cfdi:Receptor Rfc=""AAA010101AAA""/><cfdi:Complemento><tfd:TimbreFiscalDigital xmlns:tfd=""http://www.sat.gob.mx/TimbreFiscalDigital"" UUID=""" & uuid & """/></cfdi:Complemento></cfdi:Comprobante>")
        Dim imported = Path.Combine(dir, "Importados")
        Dim bal As New BusinessLayer.Interfaces.CLS_ImportCFDBAL(CLS_ComprobanteInfo.eCFDDirection.FacturasRecibidas, imported) With {.TempPath = dir}

        bal.LoadFilesFromDirectory(dir)
        Dim row = bal.ImportCFDXMLTable.Rows(0)

        Assert.Equal(uuid, row("UUID"))
        Assert.True(bal.ImportCFD("f1.xml", "3.3", row, "1", False, Nothing))
        Assert.False(bal.ImportCFD("f1.xml", "3.3", row, "1", False, Nothing))
        Assert.Equal(1, BusinessLayer.Interfaces.CLS_ImportCFDBAL.GetImportCFDXMLTableByUUID(uuid).Rows.Count)
        Assert.True(File.Exists(Path.Combine(imported, "f1.xml")))
    End Sub

    ''' <summary>The five lists as the SAT publishes them (RFC, name) in the ListasSAT folder beside the program (SatListasUrl's default).</summary>
    Private Shared Function WriteSatLists() As String
        Dim dir = Directory.CreateDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ListasSAT")).FullName
        Dim lists = {"globalIncumplidos", "globalNoLocalizados", "globalPresuntos", "globalDefinitivos", "globalDesvirtuaron"}
        For i = 0 To 4
            Using wb As New XLWorkbook()
                Dim ws = wb.AddWorksheet("Hoja1")
                ws.Cell(1, 1).Value = "RFC" : ws.Cell(1, 2).Value = "RAZON SOCIAL"
                ws.Cell(2, 1).Value = "LIS00000" & i & "AA" & i : ws.Cell(2, 2).Value = "CONTRIBUYENTE " & i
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
        Call New CLS_Book().VerifyBookStruct(bal.GetBookStructure("Dalvatix"))
        WriteSatLists()

        Assert.Equal(1, bal.Save())
        Assert.Equal(1, bal.Save())

        Assert.Equal({"LIS000001AA1"}, bal.GetListanegra(2).Select(Function(x) x.RFC))
        Assert.Equal(2, bal.GetListanegra(4).Count)
        Assert.Equal(2, bal.RFCExists("LIS000001AA1"))
        Assert.Equal(0, bal.RFCExists("AAA010101AAA"))
    End Sub

    <Fact>
    Public Sub ListaNegra_Save_FailsWhenAListIsMissing_AndInsertsNoneOfTheOthers()
        Database.SignIn()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-MX")
        Dim bal As New CLS_ListanegraBAL
        Call New CLS_Book().VerifyBookStruct(bal.GetBookStructure("Dalvatix"))
        Dim hidden = Path.Combine(WriteSatLists(), "globalDesvirtuaron.xlsx")
        File.Move(hidden, hidden & ".bak")
        Try
            Dim ex = Assert.ThrowsAny(Of Exception)(Function() bal.Save())
            Assert.StartsWith("CLS_ListanegraBAL.Save:", ex.Message)
            Assert.Equal(0, bal.RFCExists("LIS000000AA0"))
        Finally
            File.Move(hidden & ".bak", hidden)
        End Try
    End Sub

    <Fact>
    Public Sub Addenda_ConfiguredForTheRfc_IsFilledAndMergedIntoTheCfdi()
        Dim s = DalvatixStampingTests.Setup("DADD")
        Dim o = DalvatixStampingTests.NewOperacion(s)
        Dim cfd As New CFDLib.Entities.CfdEntity With {.CFDXML = "<?xml version=""1.0"" encoding=""UTF-8""?><cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/3"" Version=""3.3"" Serie=""DADD"" Folio=""9"" Total=""116"">" &
            "<cfdi:Emisor Rfc=""AAA010101AAA""/><cfdi:Receptor Rfc=""XAXX010101000""/><cfdi:Conceptos><cfdi:Concepto Cantidad=""2"" Descripcion=""Artículo"" Importe=""100""/></cfdi:Conceptos></cfdi:Comprobante>"}
        Dim addenda As New CLS_AddendaInfo With {.Rfc = "XAXX010101000", .Addenda = "<Pedido Folio=""{Folio}"" Total=""{Total}""/>"}

        Call New CLS_OperacionBAL With {.ConnectionString = Cs()}.GetAddendaToCfd(cfd, o, addenda)

        Dim root = XDocument.Parse(cfd.CFDXML).Root
        Dim pedido = root.Element(root.Name.Namespace + "Addenda").Element("Pedido")
        Assert.Equal("9", pedido.Attribute("Folio").Value)
        Assert.Equal("116", pedido.Attribute("Total").Value)
    End Sub

    <Fact>
    Public Sub Paises_AreSeededOnceFromTheirWorkbook()
        Database.SignIn()
        Dim bal As New CLS_Pais_BAL
        Call New CLS_Book().VerifyBookStruct(bal.GetBookStructure("Dalvatix"))

        bal.InsertarRegistrosDefault()
        Dim n = bal.GetSimpleHelpTable().Rows.Count
        bal.InsertarRegistrosDefault()

        Assert.True(n > 0)
        Assert.Equal(n, bal.GetSimpleHelpTable().Rows.Count)
        Assert.True(bal.ExisteCodigoPais("MEX"))
    End Sub

End Class
