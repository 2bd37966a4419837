Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.Data

Public Class DalvatixTests

    <Fact>
    Public Sub AddGenericRowG_CopiesTheRowAndNumbersItFromOne()
        Dim dt As New DataTable()
        dt.Columns.Add("NUM_DOC", GetType(Integer))
        dt.Columns.Add("NOMBRE", GetType(String))
        dt.Rows.Add(7, "uno")
        dt.Rows.Add(9, "dos")

        ' Copying row 1 (NUM_DOC 9, "dos") must give NOMBRE "dos" and NUM_DOC 2.
        Dim copy = New CLS_gMaestraDAL().AddGenericRowG(dt, 1)

        Assert.Equal("dos", copy("NOMBRE"))
        Assert.Equal(2, copy("NUM_DOC"))
        ' The table still holds two rows, so the copy is returned but not added to dt.
        Assert.Equal(2, dt.Rows.Count)
    End Sub

    <Fact>
    Public Sub EstatusCobranza_BookIsCreatedAndDefaultsInstalledOnce()
        Database.SignIn()
        Dim bal As New CLS_EstatusCobranzaBAL()
        Call New CLS_Book().VerifyBookStruct(bal.GetEstatusCobranzaBookStructure("Dalvatix"))

        bal.InstallDefaultValues()
        ' Running the install twice must still leave exactly the three names below, in this order.
        bal.InstallDefaultValues()

        Dim names = New CLS_EstatusCobranzaDAL().GetentityObject().Select(Function(x) x.Name).ToList()
        Assert.Equal({"En curso", "Pendiente", "Terminada"}, names)
    End Sub

    <Fact>
    Public Sub CycleReports_MadeAgainForAnotherCycle_ReadThatCycle()
        DalvatixStampingTests.Setup("DCIC")
        Dim bal As New BusinessLayer.CLS_BasicReportsBAL()
        Dim reportes As New Dictionary(Of String, Func(Of Integer, Integer)) From {
            {BusinessLayer.CLS_BasicReportsBAL.ReporteCicloFirmasRecibidas, AddressOf bal.ReporteBaseFirmasDeFacturasRecibidas},
            {BusinessLayer.CLS_BasicReportsBAL.ReporteCicloFirmasGenerales, AddressOf bal.ReporteBaseFirmasDeFacturasRecibidasGenerales},
            {BusinessLayer.CLS_BasicReportsBAL.ReporteCicloFirmasFirmadas, AddressOf bal.ReporteBaseFirmasDeFacturasRecibidasFirmadas},
            {BusinessLayer.CLS_BasicReportsBAL.ReporteCicloFirmasPorFirmar, AddressOf bal.ReporteBaseFirmasDeFacturasRecibidasPorRealizar}}
        For Each r In reportes
            ' Making a report for cycle 901 and then 902 must return the same id both times, so
            ' the report is rebuilt rather than added.
            Dim id = r.Value(901)
            Assert.Equal(id, r.Value(902))
            Dim sql = New CLS_ReportBAL().GetReport(r.Key).SQLStatement.ToUpper()
            ' The stored SQL must name only cycle 902. The failure message carries the report key
            ' and its SQL.
            Assert.True(sql.Contains("= 902") AndAlso Not sql.Contains("901"), r.Key & ": " & sql)
        Next
    End Sub

    <Fact>
    Public Sub BranchFilterOfAUser_SavedAgain_ReplacesTheStoredOne()
        DalvatixStampingTests.Setup("DSUC")
        Dim dao As New CLS_SucursalDAO()
        ' A fresh user name per run keeps its filter apart from those of earlier runs.
        Dim usuario = "U" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim primero = dao.GetFilterByUser(usuario, New List(Of String) From {"Centro", "Norte"})
        ' The second save for the user returns the same filter id as the first.
        Assert.Equal(primero, dao.GetFilterByUser(usuario, New List(Of String) From {"Sur"}))
        ' Only "Sur" remains, so the earlier values were replaced. The LIKE pattern expects the
        ' user name followed by a space in the description.
        Assert.Equal({"Sur"}, Database.Tabla("SELECT d.DefValue FROM dbTemplateFilters f JOIN dbTemplateFilters_Detail d ON d.FilterId = f.Id WHERE f.FilterDescription LIKE '%" & usuario & " %'"))
    End Sub

End Class
