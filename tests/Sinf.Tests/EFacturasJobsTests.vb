Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.eFacturasWinForms

''' <summary>The eFacturas jobs as an outside caller starts them (CLS_Execute.ExecuteOption): the certificate (AD) and series (AE)
''' screens, and the CFDI lists of a client (CCB2), pending to send (CCA) and cancelled (CCC).</summary>
Public Class EFacturasJobsTests

    ''' <summary>Runs the option; each window it opens is handed to <paramref name="alAbrir"/> (whose failure is raised once the option ends).</summary>
    Private Shared Function Ejecuta(args As String, alAbrir As Action(Of Form)) As Object
        Dim fallo As Exception = Nothing
        Using d As New Dialogos
            d.AlAbrir = Sub(f)
                            Try
                                alAbrir?.Invoke(f)
                            Catch ex As Exception
                                fallo = If(fallo, ex)
                            End Try
                        End Sub
            Dim r = New CLS_Execute().ExecuteOption("", "ADMIN ADMIN " & args, AppDomain.CurrentDomain.BaseDirectory)
            If fallo IsNot Nothing Then Throw fallo
            Return r
        End Using
    End Function

    ''' <summary>Types the values into the dialog's boxes in order and accepts it.</summary>
    Private Shared Sub Llena(f As Form, ParamArray valores() As String)
        Dim cajas = Controles(f).OfType(Of TextBox)().ToList()
        For i = 0 To valores.Length - 1
            cajas(i).Text = valores(i)
        Next
        Controles(f).OfType(Of Button)().First(Function(b) b.Text = "Aceptar").PerformClick()
    End Sub

    <Fact>
    Public Sub Certificate_OfOpensslFiles_IsStoredWithItsSerialValidityAndKey()
        DalvatixStampingTests.Setup("H20A")
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "csd_" & Guid.NewGuid().ToString("N"))).FullName
        Dim serial = "30001000000500" & New Random().Next(100000, 999999)
        ' Valid from 15/12/2026 to 05/12/2028 (openssl ca sets the dates; its database and serial files first).
        File.WriteAllText(Path.Combine(dir, "ca.cnf"), "[ca]" & vbLf & "default_ca=c" & vbLf & "[c]" & vbLf & "database=i" & vbLf & "new_certs_dir=." & vbLf & "serial=s" & vbLf & "default_md=sha256" & vbLf & "policy=p" & vbLf & "[p]" & vbLf)
        File.WriteAllText(Path.Combine(dir, "i"), "")
        File.WriteAllText(Path.Combine(dir, "s"), String.Concat(serial.Select(Function(c) Hex(AscW(c)))) & vbLf)
        For Each cmd In {"genrsa -out k.pem 2048", "req -new -key k.pem -subj /CN=EMPRESA/x500UniqueIdentifier=AAA010101AAA -out c.csr",
                         "ca -batch -selfsign -config ca.cnf -keyfile k.pem -in c.csr -startdate 20261215000000Z -enddate 20281205000000Z -preserveDN -out c.pem",
                         "x509 -in c.pem -outform DER -out c.cer", "pkcs8 -topk8 -in k.pem -v2 des3 -v2prf hmacWithSHA1 -passout pass:clave123 -outform DER -out k.key"}
            Using p = Process.Start(New ProcessStartInfo("openssl", cmd) With {.WorkingDirectory = dir, .UseShellExecute = False})
                p.WaitForExit()
            End Using
        Next
        ' In the culture Sinf runs in (MyApplication_Startup).
        Dim cultura = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-MX")
        Try
            Assert.True(Ejecuta("AD", Sub(f) Llena(f, Path.Combine(dir, "c.cer"), Path.Combine(dir, "k.key"), "clave123")).OK)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cultura
        End Try

        Dim cert = New CLS_CertificadoDAO().GetCertificadoBySerial(serial)
        Dim x509 As New X509Certificate2(Path.Combine(dir, "c.cer"))
        Assert.Equal({x509.NotBefore, x509.NotAfter}, {cert.ValidFrom, cert.ValidTo})
        Assert.Equal(Convert.ToBase64String(x509.RawData), cert.Data)
        ' The key restored from the database seals what the certificate verifies, and carries the certificate's expiry.
        Dim keyFile = New CLS_CertificadoBAL With {.TempPath = dir}.RestoreCertificadoFileFromDb(cert)
        Dim fb As New Cryptography.Components.FirebirdCryptography With {.PrivateKeySize = cert.PrivateKeyLength}
        Dim sello = Convert.FromBase64String(fb.EncryptDataSHA1("||cadena original||", keyFile))
        Assert.True(DirectCast(x509.PublicKey.Key, Security.Cryptography.RSACryptoServiceProvider).VerifyData(Text.Encoding.UTF8.GetBytes("||cadena original||"), "SHA1", sello))
        Assert.Equal(x509.NotAfter, fb.GetDateOfExpiry(keyFile))
        ' Once taken out of use (Active off) it is no longer the active certificate on a date it covers.
        LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery("UPDATE " & New CLS_Book().GetBook(CLS_CertificadoDAO.BookName).HeaderTableName & " SET Active = 0 WHERE NUM_DOC = " & cert.Id, Cs())
        Assert.NotEqual(serial, New CLS_CertificadoBAL().GetCertificadoActivo(x509.NotBefore.AddHours(1))?.SerialNumber)
    End Sub

    <Fact>
    Public Sub Series_AreSavedWithTheirBook_AndNewOperationOpensIt()
        DalvatixStampingTests.Setup("H20B")
        ' An invoice document type (the types other tests install when there is none come first, as they make them).
        If New CLS_TipoComprobanteBAL().GetTiposComprobante().Count = 0 Then
            Insert("eFact_OperType", "CFDType", "1", "CFDdirection", "0", "TypeDescription", "Factura")
            Insert("eFact_OperType", "CFDType", "2", "CFDdirection", "0", "TypeDescription", "Nota de crédito")
        End If
        Dim tipo = Insert("eFact_OperType", "CFDType", "1", "CFDdirection", "0", "TypeDescription", "Factura H20", "Descripcion", "Factura H20", "TipoOperacion", CInt(CFDLib.TipoOperacion.Factura))
        Dim series = {"S" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper(), "S" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper()}
        For Each s In series
            Assert.True(Ejecuta("AE", Sub(f)
                                          Controles(f).OfType(Of ComboBox)().Single().SelectedValue = tipo
                                          Llena(f, s)
                                      End Sub).OK)
        Next
        For Each s In series
            Dim info = New CLS_SerieBAL().GetSeriesBySerie(s)
            Assert.Equal("eFact_S" & s & "09", New CLS_Book().GetBookName(info.BookId))
            ' A pre-invoice of the series, which CA (an invoice series of CFDI 3.3) asks for and opens in the series' book.
            Dim prefactura = DalvatixStampingTests.NewOperacion(info).Id
            Dim libros As New List(Of String)
            Ejecuta("CA", Sub(f)
                              If TypeOf f Is FC210010 Then
                                  Dim cbo = CType(f, FC210010).cboSerie
                                  cbo.SelectedItem = cbo.Items.Cast(Of CLS_SerieInfo)().Single(Function(x) x.Serie = s)
                                  Llena(f)
                              ElseIf TypeOf f Is xFEC590010 Then
                                  Controles(f).OfType(Of NumericUpDown)().Single().Value = prefactura
                                  Llena(f)
                              ElseIf TypeOf f Is LORVAVEX.MINETRA.WinForms.eBook.xEBC110014 Then
                                  Dim b = CType(f, LORVAVEX.MINETRA.WinForms.eBook.xEBC110014)
                                  libros.Add(b.BookId & "/" & b.DocumentNumber)
                              End If
                          End Sub)
            Assert.Equal({info.BookId & "/" & prefactura}, libros)
        Next
    End Sub

    <Fact>
    Public Sub CfdiLists_ShowTheClientsTheUnsentAndTheCancelled()
        DalvatixStampingTests.Setup("H20C")
        Dim rfc = "H" & Guid.NewGuid().ToString("N").Substring(0, 11).ToUpper()
        ' Two of each kind: the client's (unsent), another client's sent, another client's cancelled (sent).
        Dim uuid = Function(receptor As String, sent As Boolean, cancelled As Boolean)
                       Dim u = Guid.NewGuid().ToString().ToUpper()
                       Call New CLS_ComprobanteBAL With {.ConnectionString = Cs()}.Save(New CLS_ComprobanteInfo With {.FolioSeries = "H20C", .FolioNumber = "1", .UUID = u,
                           .ReceptorRfc = receptor, .Total = 116, .InvoiceDate = Now, .Version = "3.3", .IsSent = sent, .IsCancelled = cancelled})
                       Return u
                   End Function
        Dim cliente = {uuid(rfc, False, False), uuid(rfc, False, False)}
        Dim enviados = {uuid("XAXX010101000", True, False), uuid("XAXX010101000", True, False)}
        Dim cancelados = {uuid("XAXX010101000", True, True), uuid("XAXX010101000", True, True)}
        Dim uuids = Function(f As Form) Controles(f).OfType(Of DataGridView)().Single().Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(CType(r.DataBoundItem, DataRowView)("UUID"))).ToList()

        ' CCB2 shows its screen without waiting for it.
        Assert.True(Ejecuta("CCB2 " & rfc, Nothing).OK)
        Using f = Application.OpenForms.OfType(Of xFEC570010)().Single()
            Assert.Equal(cliente.OrderBy(Function(u) u), uuids(f).OrderBy(Function(u) u))
        End Using
        Dim pendientes As List(Of String) = Nothing, cancelada As List(Of String) = Nothing
        Ejecuta("CCA", Sub(f) pendientes = uuids(f))
        Ejecuta("CCC", Sub(f) cancelada = uuids(f))
        Assert.All(cliente, Sub(u) Assert.Contains(u, pendientes))
        Assert.Empty(pendientes.Intersect(enviados.Concat(cancelados)))
        Assert.All(cancelados, Sub(u) Assert.Contains(u, cancelada))
        Assert.Empty(cancelada.Intersect(cliente.Concat(enviados)))
    End Sub
End Class
