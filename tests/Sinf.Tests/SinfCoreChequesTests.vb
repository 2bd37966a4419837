Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>The cheque jobs of SinfCore as Sinf calls them, on the database the installers (CHK_SINF, CHK_CXC, CHK_CXP) leave.</summary>
Public Class SinfCoreChequesTests

    Private Shared Function Table(sql As String) As DataTable
        Return SqlHelper.ExecuteDatatable(sql, LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString)
    End Function

    Private Shared Function Header(book As String) As String
        Return LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(book)
    End Function

    Private Shared Sub Install()
        Database.SignIn()
        Call New CLS_ChkSINFbal().ExecuteAssemblyBookStructure()
        Call New CLS_ChkCxCBAL().ExecuteAssemblyBookStructure()
        Call New CLS_ChkCxP_BAL().ExecuteAssemblyBookStructure()
    End Sub

    Private Shared Sub Insert(book As String, ParamArray pairs() As Object)
        Dim f As New List(Of CLS_FieldValues)
        For i = 0 To pairs.Length - 1 Step 2
            f.Add(New CLS_FieldValues(CStr(pairs(i)), pairs(i + 1)))
        Next
        LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(book, f, Nothing, LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString)
    End Sub

    ''' <summary>A supplier paid from a new checkbook (last cheque 100) with one unpaid invoice of 1,160: {supplier account, bank account}.</summary>
    Private Shared Function Proveedor(factura As Integer) As String()
        Dim n = New Random().Next(100000, 999999)
        Dim cuenta = "201" & n, banco = "102" & n
        Insert("eCuentaContable", "CveCtaContable", cuenta, "Descripcion", "PROVEEDOR " & n, "NivelSum", 8, "TipoCuenta", "2", "CategoriaCuenta", "C")
        Insert("eCuentaContable", "CveCtaContable", banco, "Descripcion", "BANCO " & n, "NivelSum", 8, "TipoCuenta", "1", "CategoriaCuenta", "B")
        Insert("cxpTab20", "CveCon20", banco, "NomBan20", "BANCO " & n, "NumCta20", "0001" & n, "FolChe20", 100, "CveBusqDefault", "CHE", "esTransferencia", "0")
        Insert("eSupplier", "CveCtaContable", cuenta, "RazonSocial", "PROVEEDOR " & n, "cxpFormaPago", banco)
        Insert("ePoliza", "CveCtaContable", cuenta, "NumReferencia", factura, "Cargo", 0, "Credito", 1160, "FechaPoliza", #3/10/2024#,
               "FechaDocumento", #3/1/2024#, "NumPoliza", 1, "FolioPoliza", 9001, "ReferenciaMovto", "FACTURA " & factura)
        Return {cuenta, banco}
    End Function

    <Fact>
    Public Sub DocumentsToPay_SelectedOnes_BecomeACheque_ThatIsPosted()
        Install()
        Dim p = Proveedor(77)
        Dim cuenta = p(0), banco = p(1)
        Dim bal As New CLS_GenDoctosPagoBAL()
        Call bal.BorraDocumentosTab17()
        ' 1251: the unpaid invoices up to the cut date become documents to pay.
        Dim facturas = New CLS_PolizasCHEQUESbal().GetFacturasPorPagar(cuenta, "3", "2024", #3/31/2024#)
        Assert.True(bal.GrabaDoctosGenerar(facturas, #3/31/2024#))
        Dim doc = Assert.Single(bal.GetDocumentosTab17().Rows.Cast(Of DataRow)())
        Assert.Equal({banco, "CHE", "N"}, {doc("CveTipoDocto").ToString, doc("CveBus17").ToString, doc("SelPag17").ToString})
        ' 1252: selected for payment; 1254: the cheque is generated.
        bal.CambiaStatusDoctosPago(CInt(doc("num_doc")), "S")
        Assert.True(New CLS_GeneracChequesBAL().GeneracionCheques())
        Assert.Equal(0, bal.GetDocumentosTab17().Rows.Count)
        Dim cheque = Assert.Single(Table("SELECT * FROM " & Header("cxpDB00PT18") & " WHERE CveBen18 = '" & cuenta & "' AND num_doc > 0").Rows.Cast(Of DataRow)())
        Assert.Equal({1160.0, 77.0}, {CDbl(cheque("Import18")), CDbl(cheque("NumFactura"))})
        Dim folio = CInt(cheque("num_doc"))
        Dim lineas = Table("SELECT CveCon14, SalCar14, SalCre14, NumRes14 FROM " & Header("cxpDB00PO14") & " WHERE Folio14 = " & folio & " AND num_doc > 0 ORDER BY SalCar14").Rows.Cast(Of DataRow)()
        Assert.Equal({banco & ":0:1160:77", cuenta & ":1160:0:77"}, lineas.Select(Function(r) String.Join(":", r(0), CDbl(r(1)), CDbl(r(2)), CDbl(r(3)))).ToArray())

        ' CXP#5: the cheque is posted as a journal entry in the process period.
        Dim mes = CInt(Table("SELECT NumeroValue FROM dbProjectVariable WHERE Name = 'MesProceso'").Rows(0)(0))
        Dim anio = CInt(Table("SELECT NumeroValue FROM dbProjectVariable WHERE Name = 'AnioProceso'").Rows(0)(0))
        Dim poliza = New CLS_ImprimeContabilizChequeBAL().ContabilizaCheque(folio, 101, New Date(anio, mes, 5), False)
        Assert.True(poliza > 0)
        Dim asiento = Table("SELECT CveCtaContable, Cargo, Credito FROM ePoliza WHERE FolioPoliza = " & poliza & " AND num_doc > 0 ORDER BY Cargo").Rows.Cast(Of DataRow)()
        Assert.Equal({banco & ":0:1160", cuenta & ":1160:0"}, asiento.Select(Function(r) String.Join(":", r(0), CDbl(r(1)), CDbl(r(2)))).ToArray())
        Dim posted = Table("SELECT NumCheque, FolioPoliza FROM " & Header("cxpDB00PT18") & " WHERE num_doc = " & folio).Rows(0)
        Assert.Equal({101.0, CDbl(poliza)}, {CDbl(posted(0)), CDbl(posted(1))})
    End Sub

End Class
