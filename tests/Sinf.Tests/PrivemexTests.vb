Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf
Imports LORVAVEX.MINETRA.Sinf
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects

''' <summary>Privemex bank jobs of Sinf: the depositors' registration (ADEP) and the deposits related to payments (MRDP).</summary>
Public Class PrivemexTests

    Private Shared Function Folios(t As DataTable) As Integer()
        Return t.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("num_doc"))).ToArray()
    End Function

    ''' <summary>
    ''' Chains the whole registration path: a new client starts in the unregistered list
    ''' (GetTableClients(0)). The screen then processes a bank answer that names the client by
    ''' folio. Afterwards the client must be stored as a depositor under the answer's id and appear
    ''' only in list 1.
    ''' </summary>
    <Fact>
    Public Sub Depositors_TheBanksAnswerToTheFileSent_StoresTheDepositorsAndTheirClientsCountAsRegistered()
        Database.SignIn()
        ' The structure setup must report 0 before the test relies on the books it prepares.
        Assert.Equal(0, New CLS_ChkSINFbal().ExecuteAssemblyBookStructure())
        ' "D" plus 11 upper-case hex characters of a new GUID gives a 12-character RFC unique to
        ' this run, so the RFC asserted at the end can only come from this client.
        Dim rfc = "D" & Guid.NewGuid().ToString("N").Substring(0, 11).ToUpper()
        Dim cliente = Insert("eClient", "RFC", rfc, "RazonSocial", "ACME SA", "Email", "pagos@acme.mx")
        Dim dep As New CLS_PrivemexDepositantesBAL()
        ' Its folio must already be among the unregistered clients, so the later move to list 1 is
        ' caused by processing the answer.
        Dim clientes = dep.GetTableClients(0)
        Assert.Contains(cliente, Folios(clientes))

        ' As xSIP100010 leaves it: the tracking row of the file sent, and the file's answer in the bank's salida folder.
        Dim bal As New CLS_PrivemexRespuestasBAL()
        ' The file name is unique per run. Save returns the id, which is stored back into info so
        ' the screen and GetEntityRow address the same tracking row.
        Dim info As New CLS_PrivemexRespuestasInfo With {.NombreArchivo = "ADEP" & Guid.NewGuid().ToString("N").Substring(0, 8), .ExtensionArchivo = "txt"}
        info.Id = bal.Save(info)
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "privemex_" & Guid.NewGuid().ToString("N"))
        ' The folder path matches the configuration handed to the screen (CMDirectorio = dir,
        ' CMRefBancaria = "REF"), so the answer is found under dir\REF\altadepositantes\salida.
        Dim salida = IO.Directory.CreateDirectory(IO.Path.Combine(dir, "REF", "altadepositantes", "salida")).FullName
        ' Random.Next excludes its upper bound, so the id falls in 100000..999998; it ties the
        ' answer row and the depositors to this run.
        Dim responseId = New Random().Next(100000, 999999)
        ' One valid element in a finished answer, whose depositor alias is the client's folio.
        ' That alias is how the stored depositor is later expected to carry the client's id and
        ' RFC, which the XML itself does not contain.
        IO.File.WriteAllText(IO.Path.Combine(salida, info.NombreArchivo & ".xml"),
            "<HubResponse><HubResult id=""" & responseId & """ estado=""terminado"" codigo=""0"" /><Stats totalElementos=""1"" elementosValidos=""1"" />" &
            "<ProcessUnit code=""0"" mensaje=""Alta correcta""><Depositante nomPersona=""ACME SA"" alias=""" & cliente & """ email=""pagos@acme.mx"" clabe=""133180000000000017"" /></ProcessUnit></HubResponse>")
        Try
            Using f As New xSIP110010 With {.ResponseInfo = info, .SelectedClients = clientes, .FullFileName = IO.Path.Combine(dir, info.NombreArchivo & ".txt"),
                                              .ConfigGralInfo = New CLS_GeneralConfigInfo With {.CMDirectorio = dir, .CMRefBancaria = "REF", .CMResponseWaitTime = 10}}
                ' The dialog runs modally; its outcome is read afterwards through ErrorMessage and
                ' WasProcessed.
                f.ShowDialog()
                Assert.Null(f.ErrorMessage)
                Assert.True(f.WasProcessed)
            End Using
        Finally
            ' Runs even when an assert above fails, and deletes the temporary tree recursively.
            IO.Directory.Delete(dir, True)
        End Try

        ' What the answer page shows: the answer row (added to its table by the screen) and its depositors.
        Dim row = bal.GetEntityRow(info)
        row.Table.Rows.Add(row)
        ' Values are compared as strings so column types don't matter; note the state is expected
        ' upper-cased although the file says "terminado".
        Assert.Equal({CStr(responseId), "TERMINADO", "1"}, {CStr(row("ResponseId")), CStr(row("Estado")), CStr(row("Validos"))})
        Dim d = Assert.Single(dep.GetDepositantes(responseId).Rows.Cast(Of DataRow))
        Assert.Equal({CStr(cliente), rfc, "133180000000000017", "0", "Alta correcta"}, {CStr(d("ClientId")), CStr(d("RFC")), CStr(d("CLABE")), CStr(d("Codigo")), CStr(d("Mensaje"))})
        ' Processing moves the client: it must leave the unregistered list and appear in list 1.
        Assert.DoesNotContain(cliente, Folios(dep.GetTableClients(0)))
        Assert.Contains(cliente, Folios(dep.GetTableClients(1)))
    End Sub

    ''' <summary>
    ''' Saves three deposits under one CLABE: an open one of a registered depositor, a settled one
    ''' of that same depositor, and one whose alias has no depositor row. Only the first may come
    ''' back, carrying the RFC from the depositors book.
    ''' </summary>
    <Fact>
    Public Sub Deposits_ToRelateWithPayments_AreTheOpenOnesOfRegisteredDepositorsWithTheirRFC()
        Database.SignIn()
        Assert.Equal(0, New CLS_ChkSINFbal().ExecuteAssemblyBookStructure())
        Dim cliente = New Random().Next(100000, 999999)
        ' Registers the random alias as a depositor with a known RFC; cliente + 1 below is left
        ' unregistered.
        Insert(CLS_PrivemexDepositantesBAL.BookName, "ClientId", CStr(cliente), "RFC", "AAA010101AAA", "ResponseId", 1)
        ' 18 hex characters of a GUID, so GetDepositosWithRFC(clabe) sees only this run's
        ' deposits.
        Dim clabe = Guid.NewGuid().ToString("N").Substring(0, 18)
        Dim bal As New CLS_PrivemexDepositosBAL()
        ' Save returns the folio, which the query must return as the row's Folio.
        Dim abierto = bal.Save(New CLS_PrivemexDepositosInfo With {.NombreDepositante = "ACME SA", .AliasDepositante = cliente, .CLABEDepositante = clabe,
            .Fecha = #3/15/2024#, .Hora = #3/15/2024 10:20:30 AM#, .MontoDepositado = 1500.5, .MontoRecibido = 1500.5, .Saldado = "0"})
        bal.Save(New CLS_PrivemexDepositosInfo With {.NombreDepositante = "ACME SA", .AliasDepositante = cliente, .CLABEDepositante = clabe,
            .Fecha = #3/16/2024#, .Hora = #3/16/2024#, .MontoDepositado = 10, .MontoRecibido = 10, .Saldado = "1"})
        ' The alias has no depositor row and Saldado is left unset; whichever filter applies, this
        ' row must not be returned.
        bal.Save(New CLS_PrivemexDepositosInfo With {.NombreDepositante = "SIN ALTA", .AliasDepositante = cliente + 1, .CLABEDepositante = clabe,
            .Fecha = #3/16/2024#, .Hora = #3/16/2024#, .MontoDepositado = 20, .MontoRecibido = 20})

        Dim r = Assert.Single(bal.GetDepositosWithRFC(clabe).Rows.Cast(Of DataRow))
        Assert.Equal({CStr(abierto), "AAA010101AAA", "1500.5"}, {CStr(r("Folio")), CStr(r("RFC")), CStr(r("MontoDepositado"))})
    End Sub
End Class
