Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects

''' <summary>
''' xUnit facts that run SinfCore's business objects against a real database; every fact except the
''' template check signs in first and installs the books it touches.
''' </summary>
Public Class SinfCoreTests

    <Fact>
    Public Sub PrivemexAnswer_IsReadWithItsRejectedDepositorsAndStored()
        Database.SignIn()
        Dim bal As New CLS_PrivemexRespuestasBAL()
        ' Both the responses book and the depositors book are verified before reading, so the
        ' tables that Save and the lookups use exist.
        Call New CLS_Book().VerifyBookStruct(bal.GetBookStructure("SinfCore"))
        Call New CLS_Book().VerifyBookStruct(New CLS_PrivemexDepositantesBAL().GetBookStructure("SinfCore"))
        ' A GUID in the name keeps runs apart; the Finally block deletes the file whatever the
        ' assertions do.
        Dim xml = IO.Path.Combine(IO.Path.GetTempPath(), "privemex_" & Guid.NewGuid().ToString("N") & ".xml")
        IO.File.WriteAllText(xml,
            "<HubResponse><HubResult id=""4711"" estado=""terminado"" codigo=""3"" />" &
            "<Params><Param name=""fileNameNoExtension"" Value=""ALTA_0101"" /><Param name=""fileExtension"" Value=""txt"" /><Param name=""Contrato"" Value=""ignored"" /></Params>" &
            "<Stats elementosConError=""1"" elementosInvalidos=""0"" elementosProcesados=""2"" elementosValidos=""1"" totalElementos=""2"" />" &
            "<ProcessUnit code=""12"" mensaje=""CLABE inválida""><Depositante nomPersona=""ACME SA"" alias=""15"" email=""pagos@acme.mx"" clabe=""012180001234567891"" /></ProcessUnit>" &
            "</HubResponse>")
        Try
            Dim info As CLS_PrivemexRespuestasInfo = bal.GetEntityObject(xml)
            ' The hub's estado "terminado" is expected upper-cased; the file name and extension
            ' come from the Params entries.
            Assert.Equal({"TERMINADO", "ALTA_0101", "txt"}, {info.Estado, info.NombreArchivo, info.ExtensionArchivo})
            ' The Contrato parameter in the file is expected to stay unread.
            Assert.Null(info.Contrato)
            ' Expected in order: HubResult id 4711, codigo 3, totalElementos 2,
            ' elementosProcesados 2, elementosValidos 1 and elementosConError 1.
            Assert.Equal({4711, 3, 2, 2, 1, 1}, {info.ResponseId, info.Codigo, info.Total, info.Procesados, info.Validos, info.ConError})
            Dim d = Assert.Single(info.Depositantes)
            Assert.Equal({"ACME SA", "pagos@acme.mx", "012180001234567891", "CLABE inválida"}, {d.Nombre, d.Correo, d.CLABE, d.Mensaje})
            ' The depositor's alias 15 becomes its ClientId and the ProcessUnit code 12 its
            ' Codigo, and it carries the response's id 4711.
            Assert.Equal({15, 12, 4711}, {d.ClientId, d.Codigo, d.ResponseId})

            ' Save returns the new row id, which is then compared with the row found by response
            ' id.
            info.Id = bal.Save(info)
            Assert.True(info.Id > 0)
            Dim stored = bal.GetEntityObjectByResponseId(4711)
            Assert.Equal({info.Id, 1}, {stored.Id, stored.ConError})
            Assert.Equal("ALTA_0101", stored.NombreArchivo)

            Dim finished As New CLS_PrivemexRespuestasInfo With {.Estado = "TERMINADO", .NombreArchivo = "OTRO"}
            ' Given an object whose Estado is already TERMINADO, the reader returns that same
            ' instance without filling it: NombreArchivo stays OTRO and ResponseId stays 0.
            Assert.Same(finished, bal.GetEntityObject(xml, finished))
            Assert.Equal({"OTRO", "0"}, {finished.NombreArchivo, finished.ResponseId.ToString()})
        Finally
            IO.File.Delete(xml)
        End Try
    End Sub

    <Fact>
    Public Sub PrivemexDeposit_IsStoredAndFoundAgainAsADuplicate()
        Database.SignIn()
        Call New CLS_Book().VerifyBookStruct(New CLS_PrivemexDepositosBAL().GetBookStructure("SinfCore"))
        Dim bal As New CLS_PrivemexDepositosBAL()
        Dim dep As New CLS_PrivemexDepositosInfo With {.NombreDepositante = "ACME SA", .CLABEDepositante = "012180001234567891",
            .CLABEContrato = "133180000000000017", .BancoReceptor = "PRIVEMEX", .Fecha = #3/15/2024#, .Hora = #3/15/2024 10:20:30 AM#,
            .MontoDepositado = 1500.5D, .MontoRecibido = 1500.5D}

        ' Exists compares the amounts too: after saving, the same deposit is found, but once
        ' MontoRecibido changes from 1500.5 to 1500 it no longer counts as a duplicate.
        Assert.False(bal.Exists(dep))
        Assert.True(bal.Save(dep) > 0)
        Assert.True(bal.Exists(dep))
        dep.MontoRecibido = 1500D
        Assert.False(bal.Exists(dep))
        ' GetDepositos filters by the depositor's CLABE, and an unknown CLABE gives an empty
        ' table.
        Dim rows = bal.GetDepositos("012180001234567891").Rows
        Assert.Equal("ACME SA", Assert.Single(rows.Cast(Of DataRow)())("NombreDepositante"))
        Assert.Equal(0, bal.GetDepositos("999").Rows.Count)

        ' A blank contract CLABE makes Exists throw instead of answering, with a message
        ' containing "No se ha podido verificar".
        dep.CLABEContrato = " "
        Assert.Contains("No se ha podido verificar", Assert.ThrowsAny(Of Exception)(Function() bal.Exists(dep)).Message)
    End Sub

    <Fact>
    Public Sub ChkSinf_InstallsItsBooksAndScripts_AndASecondRunChangesNothing()
        Database.SignIn()
        ' The installer is expected to return 0; a second run must return 0 again and leave the
        ' dbCONF_BLOQ row count unchanged.
        Assert.Equal(0, New CLS_ChkSINFbal().ExecuteAssemblyBookStructure())
        Dim cs = LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString
        Dim books = CInt(LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM dbCONF_BLOQ", cs))
        Assert.Equal(0, New CLS_ChkSINFbal().ExecuteAssemblyBookStructure())

        Assert.Equal(books, CInt(LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM dbCONF_BLOQ", cs)))
        Dim book As New CLS_Book()
        For Each name In {"ePoliza", "Meses", "cxpDB00po14", "sinfPolizaNomina"}
            Assert.True(book.GetBookId(name) > 0, name)
        Next
        Assert.Equal(12, CInt(LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM Meses WHERE NUM_DOC > 0", cs)))
        ' After installation the receivables semaphore function must be callable; for reference
        ' '105-99' with argument 1 it yields 0.
        Assert.Equal(0D, CDec(LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar("SELECT dbo.FNT_SEMAFOROSALDOCXCFACTURA('105-99', 1)", cs)))
    End Sub

    <Fact>
    Public Sub SubirDatosPHR_Template_GivesEachFieldAPlaceOfItsOwn()
        Dim campos = CLS_SubirDatosPHRbal.GetTemplateFieldCollection()
        ' Fields are grouped by "X,Y", and any position held by more than one field is reported
        ' with their names joined by "/", so a failure names the clashing fields.
        Assert.Empty(campos.GroupBy(Function(c) c.Coord_X & "," & c.Coord_Y).Where(Function(g) g.Count() > 1).Select(Function(g) String.Join("/", g.Select(Function(c) c.FieldName))))
    End Sub

    <Fact>
    Public Sub MainBalanceQuery_ListsTwoEqualEntriesOfAnAccountAsTwoMovements()
        Database.SignIn()
        ' The installer's result is not checked here; it runs so that the eSaldo and ePoliza books
        ' exist.
        Call New CLS_ChkSINFbal().ExecuteAssemblyBookStructure()
        Dim cuenta = Database.Cuenta("103")
        ' A balance of 70 in Saldo02 for 2001, then two identical debits of 10 dated 9 March 2001
        ' on the same account and department.
        Insert("eSaldo", "CveAnioEjer", 2001, "TipoInfo", 1, "CveCtaContable", cuenta, "CveDepartamento", "50", "Saldo02", 70)
        For i = 1 To 2
            Insert("ePoliza", "CveCtaContable", cuenta, "CveDepartamento", "50", "Cargo", 10, "Credito", 0, "FechaPoliza", #3/9/2001#, "MesProceso", 3, "AnioProceso", 2001)
        Next
        Dim t As New DataTable
        Using cn As New SqlClient.SqlConnection(Cs()), cmd As New SqlClient.SqlCommand(New LORVAVEX.MINETRA.SinfCore.DataLayer.CLS_BasicCxCReportDAL().GetSaldosQueryPrincipalScript(), cn)
            cmd.Parameters.AddWithValue("@MES", 3) : cmd.Parameters.AddWithValue("@YEAR", 2001)
            Call New SqlClient.SqlDataAdapter(cmd).Fill(t)
        End Using
        ' With @MES 3 and @YEAR 2001 the account must show two rows of 70 + 10 = 80 each: the
        ' equal entries are not merged into one, and the second is not accumulated to 90.
        Assert.Equal({"80", "80"}, t.Select("CVECTACONTABLE = '" & cuenta & "'").Select(Function(r) CDbl(r("SALDODIARIO")).ToString()).ToArray())
    End Sub

End Class
