Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Dalvatix
Imports LORVAVEX.MINETRA.Satelites.Dalvatix
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>Issuing a CFDI 3.3: the Dalvatix books, a CSD certificate, a series and an operation with one line, as the
''' program sets them up, then stamping. No folios can be bought (the licence service refuses), so stamping must stop.</summary>
Public Class DalvatixStampingTests

    ''' <summary>Installs the books, the issuer, a certificate valid today and series <paramref name="serie"/>.</summary>
    Friend Shared Function Setup(serie As String) As CLS_SerieInfo
        Database.SignIn()
        ' The site's own encryption secret (lorvavex.sys ships it empty); the licence service's credentials are encrypted with it.
        If LORVAVEX.PROCNASA.[GLOBAL].CONFIG.EncryptionKey = "" Then LORVAVEX.PROCNASA.[GLOBAL].CONFIG.EncryptionKey = "secreto-de-prueba"
        Call New AssemblyStructures.CLS_eFacturacion().ExecuteAssemblyBookStructure()
        Dim company As New CLS_CompaniaBAL
        Call New CLS_Book().VerifyBookStruct(company.GetCompanyInfoBookStructure("Dalvatix"))
        If company.GetCompaniaInfo() Is Nothing Then
            LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook("eFact_CompanyInfo", New List(Of CLS_FieldValues) From {
                New CLS_FieldValues("RazonSocial", "EMPRESA DE PRUEBA"), New CLS_FieldValues("Rfc", "AAA010101AAA"), New CLS_FieldValues("CodigoPostal", "64000"),
                New CLS_FieldValues("RegimenFiscal", "601")}, Nothing, Cs())
        End If
        Dim certBal As New CLS_CertificadoBAL With {.ConnectionString = Cs()}
        If certBal.GetCertificadoActivo(Now) Is Nothing Then
            Using rsa As RSA = RSA.Create(2048)
                ' Mono has no CertificateRequest: Mono.Security builds the self-signed certificate.
                Dim b As New Mono.Security.X509.X509CertificateBuilder(3) With {.SerialNumber = {1, 2, 3, 4}, .IssuerName = "CN=EMPRESA DE PRUEBA",
                    .SubjectName = "CN=EMPRESA DE PRUEBA", .NotBefore = Date.Today.AddDays(-1), .NotAfter = Date.Today.AddYears(2), .SubjectPublicKey = rsa, .Hash = "SHA256"}
                Dim x509 As New X509Certificate2(b.Sign(rsa))
                Dim keyFile = IO.Path.Combine(IO.Path.GetTempPath(), "csd_prueba.key.xml")
                IO.File.WriteAllText(keyFile, rsa.ToXmlString(True))
                Call New CLS_CertificadoDAO With {.ConnectionString = Cs()}.Insert(New CLS_CertificadoInfo With {
                    .SerialNumber = "30001000000400002434", .ValidFrom = x509.NotBefore, .ValidTo = x509.NotAfter, .Active = True,
                    .Data = Convert.ToBase64String(x509.RawData), .PrivateKeyLength = 2048, .ResultKeyFile = keyFile,
                    .CetificateFileBytes = x509.RawData, .KeyFileBytes = Text.Encoding.UTF8.GetBytes(rsa.ToXmlString(True))})
            End Using
        End If
        Dim serieBal As New CLS_SerieBAL With {.ConnectionString = Cs()}
        Dim s = serieBal.GetSeriesBySerie(serie)
        If s Is Nothing Then
            s = New CLS_SerieInfo With {.Serie = serie, .Rfc = "AAA010101AAA", .FirstFolio = 1, .LastFolio = 100, .NextFolio = 1}
            serieBal.Save(s, True)
        End If
        StoreGeneralConfig(Sub(r)
                               r("CFDVersion") = CLS_GeneralConfigInfo.eCFDVersion.v33 : r("PSECFDI") = CLS_GeneralConfigInfo.ePSECFDI.Edicom
                               r("CFDIEnProduccion") = 0 : r("UserName") = ""
                           End Sub)
        Return s
    End Function

    ''' <summary>Changes the stored general configuration (its first document in eFact_GralConfig, written as the setup wizard writes it;
    ''' added when none is stored) and reloads it as the program's options do.</summary>
    Friend Shared Sub StoreGeneralConfig(change As Action(Of DataRow))
        Dim doc As New CLS_Book_Document("eFact_GralConfig", Cs())
        doc.SetNumDocto(If(New CLS_GeneralConfigBAL With {.ConnectionString = Cs()}.LoadGeneralConfiguracion()?.Id, 0))
        If doc.dtEnc.Rows.Count = 0 Then doc.dtEnc.Rows.Add(doc.dtEnc.NewRow())
        change(doc.dtEnc.Rows(0))
        doc.Save()
        MOD_General.gGeneralConfig = New CLS_GeneralConfigBAL With {.ConnectionString = Cs()}.LoadGeneralConfiguracion()
    End Sub

    Friend Shared Function NewOperacion(s As CLS_SerieInfo) As CLS_OperacionInfo
        Dim o As New CLS_OperacionInfo With {.FolioSerie = s.Serie, .Serie = s, .BookId = s.BookId, .FormaPago = "01", .MetodoPago = "PUE", .Moneda = "MXN", .UsoCFDI = "G03",
            .NumeroControl = "NC-" & Guid.NewGuid().ToString("N").Substring(0, 8)}
        o.ExpedidoEn.CodigoPostal = "64000"
        o.Receptor.Rfc = "XAXX010101000" : o.Receptor.RazonSocial = "PUBLICO EN GENERAL"
        o.Detalle.Add(New CLS_OperacionDetalleInfo With {.Cantidad = 2, .ClaveUnidad = "H87", .ClaveProdServ = "01010101", .Descripcion = "Artículo", .ValorUnitario = 50, .Importe = 100,
            .IvaPorciento = 16, .IvaImporte = 16})
        o.Subtotal = 100 : o.TotalIva = 16 : o.GranTotal = 116
        o.Id = New CLS_OperacionBAL With {.ConnectionString = Cs()}.Save(s, o)
        Return o
    End Function

    <Fact>
    Public Sub Stamping_IsRefusedWithoutPurchasedFolios_AndNothingIsIssued()
        Dim s = Setup("DVTA")
        Dim o = NewOperacion(s)
        Assert.True(o.Id > 0)

        Dim ex = Assert.ThrowsAny(Of Exception)(Function() New CLS_OperacionBAL With {.ConnectionString = Cs()}.CreateCfdWithLorvavexLibrary2(o))

        ' The folio pool is checked (and counted) before the CFDI is built: with no purchasable folios it refuses.
        Assert.Contains("folios", ex.Message)
        Assert.Equal(1, New CLS_SerieBAL With {.ConnectionString = Cs()}.GetSeriesBySerie("DVTA").NextFolio)
        Dim stored = New CLS_OperacionBAL With {.ConnectionString = Cs()}.GetOperacion(s, o.Id)
        Assert.False(stored.IsGenerated)
        Assert.True(String.IsNullOrEmpty(stored.UUID))
    End Sub

End Class

''' <summary>xFEC640110's database buttons: create the interface tables, and add the CFDI 3.3 columns an older database lacks.</summary>
Public Class DalvatixInterfaseDatabaseTests

    <Fact>
    Public Sub CreateDatabaseTables_MakesTheInterfaceTablesWithTheCfdi33Columns()
        Database.SignIn()
        Assert.True(BusinessLayer.Interfase.CLS_InterfaseGenericSQLBAL.CreateDatabaseTables(Cs()))
        Dim cols = SqlHelper.ExecuteDatatable("SELECT TOP 0 * FROM FacturaEncabezado", Cs()).Columns
        Assert.True(cols.Contains("UsoCFDI") AndAlso cols.Contains("TipoRelacion"))
        Assert.True(SqlHelper.ExecuteDatatable("SELECT TOP 0 * FROM FacturaDetalle", Cs()).Columns.Count > 1)
    End Sub

End Class
