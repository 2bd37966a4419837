Imports System.Reflection
Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Sinf.Classes
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>The posting variants of SinfCore (ALDEVIA), run as Sinf runs them.</summary>
Public Class SinfCoreVariantsTests

    Private Shared Function Cs() As String
        Return LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString
    End Function

    Private Shared Function Insert(book As String, ParamArray values As Object()) As Integer
        Dim f As New List(Of CLS_FieldValues)
        For i = 0 To values.Length - 1 Step 2
            f.Add(New CLS_FieldValues(CStr(values(i)), values(i + 1)))
        Next
        Return LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(book, f, Nothing, Cs())
    End Function

    Private Shared Function Cuenta(prefijo As String) As String
        Dim c = prefijo & "-" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Insert("eCuentaContable", "CveCtaContable", c, "Descripcion", "Cuenta " & c, "NivelSum", 8, "TipoCuenta", "1")
        Return c
    End Function

    ''' <summary>A book of the site's own (no installer makes it) with text fields, emptied; its table is <paramref name="tabla"/>.</summary>
    Private Shared Sub LibroPropio(nombre As String, tabla As String, ParamArray campos() As String)
        Dim c As New CLS_Template_Field_Collection
        c.AddRange(campos.Select(Function(x, i) New CLS_Template_Fields With {.FieldName = x, .FieldType = "TEXTO", .Length = 50, .Description = x, .SectionType = "E", .TabIndex = i + 1}))
        Call New CLS_Book().VerifyBookStruct(New CLS_BookStructure("Sinf.Tests", New CLS_BookInfo With {.Name = nombre, .HeaderTableName = tabla, .Description = nombre}, "",
                                                                   New CLS_Template With {.Description = nombre, .Fields = c}))
        SqlHelper.ExecuteNonQuery("DELETE FROM [" & tabla & "]", Cs())
    End Sub

    ''' <summary>Runs a Sinf option as the main window does: message boxes are answered (and their text kept), the
    ''' option's own window is handed to <paramref name="alAbrir"/> once it shows, then closed.</summary>
    Private Shared Function Ejecuta(clave As String, alAbrir As Action(Of Form)) As List(Of String)
        Dim mensajes As New List(Of String), vistos As New HashSet(Of Form)
        Using reloj As New Timer With {.Interval = 100}
            AddHandler reloj.Tick, Sub()
                                       For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible AndAlso x.Modal AndAlso vistos.Add(x)).ToList()
                                           Dim texto = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                           If texto IsNot Nothing Then
                                               mensajes.Add(CStr(texto.GetValue(f)))
                                               f.DialogResult = DialogResult.OK
                                           Else
                                               f.BeginInvoke(Sub()
                                                                 alAbrir(f)
                                                                 f.Close()
                                                             End Sub)
                                           End If
                                       Next
                                   End Sub
            reloj.Start()
            Call New CLS_MenuOption(clave).PerformOption()
        End Using
        Return mensajes
    End Function

    Private Shared Function Ctl(f As Form, nombre As String) As Object
        Return f.GetType().GetProperty(nombre, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(f)
    End Function

    <Fact>
    Public Sub AldeviaInvoice_FromCOPA_INTFACT_ChargesTheClient_AndPassesTheIncomeThroughPendingCollection()
        Dim s = DalvatixStampingTests.Setup("ALD")
        Assert.Equal(0, New CLS_ChkSINFbal().ExecuteAssemblyBookStructure())
        Call New CLS_ChkCxCBAL().ExecuteAssemblyBookStructure()
        Dim cliente = Cuenta("105"), iva = Cuenta("208"), pendientes = Cuenta("107"), ingresos = Cuenta("401")
        SqlHelper.ExecuteNonQuery("DELETE FROM eConfigGral", Cs())
        Insert("eConfigGral", "CveCtaIva16", iva, "CveCtaIva11", iva)
        Dim rfc = "A" & Guid.NewGuid().ToString("N").Substring(0, 11).ToUpper()
        Insert("eClient", "RFC", rfc, "RazonSocial", "CLIENTE " & rfc, "CveCtaContable", cliente)
        Dim prod = "P" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Insert("eProduct", "Code", prod, "Clave", prod, "Descripcion", "Cuota", "CveCtaContable", ingresos, "CveDepto", "07", "Departamento", "07")
        ' The Dalvatix series and document types as Sinf reads them, and the ALDEVIA site's own configuration books.
        LibroPropio("eFact_OperType", "eFact_OperType", "CFDType", "CFDdirection", "TypeDescription")
        Insert("eFact_OperType", "CFDType", "1", "CFDdirection", "0", "TypeDescription", "Factura")
        LibroPropio("eFact_Folios", "eFact_Folios", "Series", "OperationType", "BookId", "Active")
        Insert("eFact_Folios", "Series", s.Serie, "OperationType", "1", "BookId", s.BookId.ToString(), "Active", "1")
        LibroPropio("configCOPAcontabiliz", "configCOPAcontabiliz", "CuentaFctPendCb")
        Insert("configCOPAcontabiliz", "CuentaFctPendCb", pendientes)
        LibroPropio("DeptosCOPA", "dbENC217", "CveDepto", "CveDepartamento")
        ' The site's journal carries the service of each line (the ALDEVIA posting writes it).
        Dim diario = New CLS_Book().GetBook("ePoliza")
        Dim plantilla As New CLS_Template(diario.TemplateId)
        If Not plantilla.Fields.Any(Function(x) x.FieldName = "CopaConceptoSer") Then
            plantilla.Fields.Add(New CLS_Template_Fields With {.FieldName = "CopaConceptoSer", .FieldType = "TEXTO", .Length = 50, .Description = "Servicio", .SectionType = "E", .TabIndex = plantilla.Fields.Count + 1})
            Call New CLS_Book().VerifyBookStruct(diario, plantilla)
        End If

        ' A stamped invoice of 100 + 16% VAT inside the process month.
        Dim vars As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ProjectVariableBAL With {.ConnectionString = Cs()}
        Dim fecha = New Date(CInt(vars.GetProjectVariable("Polizas", "Polizas", "AnioProceso").NumeroValue), CInt(vars.GetProjectVariable("Polizas", "Polizas", "MesProceso").NumeroValue), 15)
        Dim o = DalvatixStampingTests.NewOperacion(s)
        Dim book = New CLS_Book().GetBook(s.BookId)
        Dim folio = CInt(SqlHelper.ExecuteScalar("SELECT COALESCE(MAX(FolioNumber), 0) + 1 FROM [" & book.HeaderTableName & "]", Cs()))
        SqlHelper.ExecuteNonQuery(String.Format("UPDATE [{0}] SET IsGenerated = 1, IsCancelled = 0, TotalAPagar = 116, IvaCalculado = 16, numIVA = 16, Descuento = 0, ISHImporte = 0, Propina = 0, FolioNumber = {1}, FolioSerie = '{2}', RFC = '{3}', NombreComercial = 'CLIENTE', InvoiceDate = '{4:yyyy-MM-dd}' WHERE NUM_DOC = {5}",
            book.HeaderTableName, folio, s.Serie, rfc, fecha, o.Id), Cs())
        SqlHelper.ExecuteNonQuery(String.Format("UPDATE [{0}] SET ClaveProducto = '{1}' WHERE NUM_DOC = {2}", book.DetailTableName, prod, o.Id), Cs())

        ' COPA_INTFACT: the day's invoices (or cancellations) of the series shown, then processed; the grid row of the invoice.
        Dim procesa = Function(boton As String) As DataRow
                          Dim filas As DataTable = Nothing
                          Dim mensajes = Ejecuta("COPA_INTFACT", Sub(f)
                                                                     DirectCast(Ctl(f, "FhaInicial"), DevExpress.XtraEditors.DateEdit).DateTime = fecha
                                                                     DirectCast(Ctl(f, "FhaFinal"), DevExpress.XtraEditors.DateEdit).DateTime = fecha
                                                                     Dim series = DirectCast(Ctl(f, "SerieFacturas"), ComboBox)
                                                                     series.SelectedIndex = series.Items.Cast(Of DataRowView)().ToList().FindIndex(Function(r) r("Series").ToString() = s.Serie)
                                                                     DirectCast(Ctl(f, boton), DevExpress.XtraBars.BarItem).PerformClick()
                                                                     DirectCast(Ctl(f, "btnProcess"), DevExpress.XtraBars.BarItem).PerformClick()
                                                                     filas = DirectCast(DirectCast(Ctl(f, "GridControl1"), DevExpress.XtraGrid.GridControl).DataSource, DataTable)
                                                                 End Sub)
                          Dim fila = filas.Rows.Cast(Of DataRow)().Single(Function(r) CInt(r("FolioNumber")) = folio)
                          Assert.True(fila("Mensaje").ToString().StartsWith("<SI> Importada Folio: "), String.Join(" | ", mensajes) & " / " & fila("Mensaje").ToString())
                          Return fila
                      End Function
        ' Lines of the invoice on its accounts: key:account:debit:credit, P in the entry <paramref name="poliza"/>, A in its auxiliary.
        Dim lineas = Function(poliza As Integer, claves As String)
                         Dim t = SqlHelper.ExecuteDatatable(String.Format("SELECT CveCtaContable, Cargo, Credito, CveBusqueda1, FolioPoliza, ReferenciaMovto FROM ePoliza WHERE NumReferencia = {0} AND CveCtaContable IN ('{1}', '{2}', '{3}', '{4}') AND CveBusqueda1 IN ({5}) AND num_doc > 0",
                                                                          folio, cliente, iva, pendientes, ingresos, claves), Cs())
                         Assert.All(t.Rows.Cast(Of DataRow)(), Sub(r) Assert.Equal(r(3).ToString().StartsWith("CAN"), r(5).ToString().StartsWith("CANCELA")))
                         Return t.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(":", r(3), r(0), CDbl(r(1)), CDbl(r(2)), If(CInt(r(4)) = poliza, "P", "A"))).OrderBy(Function(x) x).ToArray()
                     End Function

        Dim emitida = CInt(procesa("btnViewInvoices")("cxcFolioPoliza"))
        Assert.Equal(emitida.ToString(), SqlHelper.ExecuteScalar("SELECT cxcFolioPoliza FROM [" & book.HeaderTableName & "] WHERE NUM_DOC = " & o.Id, Cs()).ToString())
        ' The invoice's entry: client charged 116, VAT credited 16, 100 credited to pending collection; its auxiliary entry
        ' (a folio of its own) moves the 100 from pending collection to the product's income account.
        Assert.Equal({"FAC:" & cliente & ":116:0:P", "FAC:" & iva & ":0:16:P", "FAC:" & pendientes & ":0:100:P",
                      "FAC_AUX:" & ingresos & ":0:100:A", "FAC_AUX:" & pendientes & ":100:0:A"}.OrderBy(Function(x) x).ToArray(), lineas(emitida, "'FAC', 'FAC_AUX'"))

        ' Cancelled the same day: the cancellation reverses both entries; the invoice is not posted again.
        SqlHelper.ExecuteNonQuery(String.Format("UPDATE [{0}] SET IsCancelled = 1, CancelledOn = '{1:yyyy-MM-dd}' WHERE NUM_DOC = {2}", book.HeaderTableName, fecha, o.Id), Cs())
        Dim cancelada = CInt(procesa("btnViewCancelInvoices")("cxcFolioPolizaCanc"))
        Assert.Equal({"CAN:" & cliente & ":0:116:P", "CAN:" & iva & ":16:0:P", "CAN:" & pendientes & ":100:0:P",
                      "CAN_AUX:" & ingresos & ":100:0:A", "CAN_AUX:" & pendientes & ":0:100:A"}.OrderBy(Function(x) x).ToArray(), lineas(cancelada, "'CAN', 'CAN_AUX'"))
        Assert.Equal(5, lineas(emitida, "'FAC', 'FAC_AUX'").Length)
    End Sub

End Class
