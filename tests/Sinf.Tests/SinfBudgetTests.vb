Imports System.Reflection
Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>Sinf's budgets (SINF#5/#6, TXTLAYOUTPLAN, their consolidation), purchase orders, CONSOLIDANASA, SINF_P and a menu entry, run as a user runs them.</summary>
Public Class SinfBudgetTests

    ''' <summary>
    ''' Unlike the other test files, the result of the structure setup is not checked here.
    ''' </summary>
    Private Shared Sub Install()
        Database.SignIn()
        Call New CLS_ChkSINFbal().ExecuteAssemblyBookStructure()
    End Sub

    ''' <summary>A book the user defines, with header (E) and detail (D) fields of the given types.</summary>
    Private Shared Sub Libro(nombre As String, ParamArray campos() As String)
        ' Each spec is "Section:Name:Type": the first character of part 0 becomes SectionType,
        ' part 1 is both field name and description, and part 2 is the type. Every field gets
        ' length 100; a spec with fewer than three parts throws.
        Dim t As New CLS_Template With {.Description = nombre}
        For Each c In campos
            Dim p = c.Split(":"c)
            t.Fields.Add(New CLS_Template_Fields With {.FieldName = p(1), .Description = p(1), .FieldType = p(2), .Length = 100, .SectionType = CChar(p(0))})
        Next
        Call New CLS_Book().VerifyBookStruct(New CLS_BookStructure("Sinf.Tests", New CLS_BookInfo With {.Name = nombre, .Description = nombre}, nombre, t))
    End Sub

    ''' <summary>
    ''' The installer must point SINF's IdBookPresupuestos at ePresupuesto, and form SINF#5 must
    ''' load that book's rows for a chosen year.
    ''' </summary>
    <Fact>
    Public Sub BudgetExport_SINF5_ReadsTheBudgetBookTheSinfInstallerRecords()
        Database.SignIn()
        Dim sistemas As New CLS_AccountingSystemBAL
        Dim sinf = sistemas.GetEntityObjects("SINF")
        ' In a single-line If both statements after Then run only when the record exists.
        ' Resetting the id to 0 makes the final assert prove that Install sets it, not an earlier
        ' run.
        If sinf IsNot Nothing Then sinf.IdBookPresupuestos = 0 : sistemas.Save(sinf)
        Install()
        ' Seeding from a GUID hash avoids equal seeds in quick succession. Years 1900..1949 keep
        ' this run's budget rows apart from TXTLAYOUTPLAN's 1950..1999.
        Dim anio = New Random(Guid.NewGuid().GetHashCode()).Next(1900, 1950)
        Dim a = Cuenta("4"), b = Cuenta("5")
        Insert("ePresupuesto", "CveAnioEjer", anio, "TipoInfo", 1, "CveCtaContable", a, "CveDepartamento", "50", "Saldo01", 100)
        Insert("ePresupuesto", "CveAnioEjer", anio, "TipoInfo", 1, "CveCtaContable", b, "CveDepartamento", "50", "Saldo01", 40)
        Dim filas As String() = Nothing
        Dim mensajes = Dialogos.Ejecuta("SINF#5", Sub(f)
                                                 DirectCast(Campo(f, "AnioEdit"), DevExpress.XtraEditors.SpinEdit).Value = anio
                                                 Pulsa(f, "Cargar")
                                                 ' If the grid's source is not a DataTable, filas
                                                 ' becomes empty, so the assert below fails on
                                                 ' content instead of a null reference.
                                                 filas = If(TryCast(DirectCast(Campo(f, "Grid"), DevExpress.XtraGrid.GridControl).DataSource, DataTable)?.Rows.Cast(Of DataRow)().Select(Function(r) r("CveCtaContable").ToString()).ToArray(), {})
                                             End Sub, "SINF")
        Assert.Empty(mensajes)
        ' Ordering by (x = b) puts False first: the grid's {b, a} gets keys {True, False} and
        ' becomes {a, b}, so grid order is irrelevant.
        Assert.Equal({a, b}, filas.OrderBy(Function(x) x = b).ToArray())
        Assert.Equal(New CLS_Book().GetBookId("ePresupuesto"), CInt(Scalar("SELECT IdBookPresupuestos FROM dbAccountingSystem WHERE Clave = 'SINF'")))
    End Sub

    <Fact>
    Public Sub BudgetConsolidation_AddsTheMembersBudgetsAsNumbers()
        Install()
        ' Two member companies PRESA and PRESB and their consolidator PRESC, each with its own budget book.
        Dim libros As New CLS_Book, sistemas As New CLS_AccountingSystemBAL
        For Each clave In {"PRESA", "PRESB", "PRESC"}
            ' Each company gets its own budget book by naming the budget book per company before
            ' building its structure.
            libros.VerifyBookStruct(New CLS_PresupuestoBAL With {.BookName = "ePresupuesto" & clave}.GetBookStructure("Sinf.Tests"))
            ' Reuses an existing accounting-system record or creates one; only PRESC is flagged
            ' "S" as consolidator.
            Dim s = If(sistemas.GetEntityObjects(clave), New CLS_AccountingSystemInfo With {.Clave = clave, .Nombre = clave})
            s.IdBookPresupuestos = libros.GetBookId("ePresupuesto" & clave)
            s.EsEmpresaConsolidadora = If(clave = "PRESC", "S", "N")
            sistemas.Save(s)
        Next
        Dim empresas = New CLS_EmpresasConsolidaBAL().GetBookStructure("Sinf.Tests")
        ' Adds a header column named after the consolidator; the member rows inserted below put
        ' "True" in it.
        empresas.Template.Fields.Add(New CLS_Template_Fields With {.FieldName = "PRESC", .FieldType = "TEXTO", .Length = 5, .Description = "PRESC", .SectionType = "E"})
        libros.VerifyBookStruct(empresas)
        For Each clave In {"PRESA", "PRESB"}
            ' Inserts a member only when no live row (num_doc > 0) exists, so repeated runs don't
            ' duplicate members.
            If Scalar("SELECT COUNT(*) FROM EmpresasConsolida WHERE ClaveSINF = '" & clave & "' AND num_doc > 0") = 0 Then Insert("EmpresasConsolida", "ClaveSINF", clave, "Nombre", clave, "PRESC", "True")
        Next
        Dim cta = Cuenta("4")
        ' Worked sum: Saldo01 100 + 40 = 140 and Saldo12 7 + 3 = 10, hence the expected "140:10"
        ' in PRESC's book.
        Insert("ePresupuestoPRESA", "CveAnioEjer", Today.Year, "TipoInfo", 1, "CveCtaContable", cta, "CveDepartamento", "50", "Saldo01", 100, "Saldo12", 7)
        Insert("ePresupuestoPRESB", "CveAnioEjer", Today.Year, "TipoInfo", 1, "CveCtaContable", cta, "CveDepartamento", "50", "Saldo01", 40, "Saldo12", 3)
        Dim mensajes As List(Of String)
        Try
            mensajes = Dialogos.Ejecuta("CONSOLIDA_PRESUPUESTO", Sub(f)
                                                                ' Picks the consolidator before clicking, as a user
                                                                ' would.
                                                                DirectCast(Miembro(f, "EmpresaComboBox"), ComboBox).SelectedValue = "PRESC"
                                                                DirectCast(Miembro(f, "btnConsolidaEmpresa"), DevExpress.XtraBars.BarButtonItem).PerformClick()
                                                            End Sub)
        Finally
            ' PRESC stops being a consolidator, so the other tests' consolidator list stays theirs.
            Dim presc = sistemas.GetEntityObjects("PRESC")
            presc.EsEmpresaConsolidadora = "N"
            sistemas.Save(presc)
        End Try
        Assert.Equal("Proceso de Consolidación terminado con éxito.", mensajes.Last())
        Assert.Equal({"140:10"}, Tabla("SELECT Saldo01, Saldo12 FROM ePresupuestoPRESC WHERE CveCtaContable = '" & cta & "' AND num_doc > 0"))
    End Sub

    ''' <summary>
    ''' A requisition runs through GENERA_OC into a purchase order, then through OC_ALMACEN into an
    ''' inventory entry. Each step is traced by the Observaciones2 tag it leaves and checked by
    ''' totals and numbered lines.
    ''' </summary>
    <Fact>
    Public Sub PurchaseOrders_GENERA_OC_ThenOC_ALMACEN_WriteNewDocumentsWithTheirNumberedLines()
        Install()
        ' Detail fields shared by all three books, so line data can pass from book to book.
        Dim lineas = {"D:Codigo:TEXTO", "D:Descripcion:TEXTO", "D:PrecioUnitario:NUMERO", "D:SubTotal:NUMERO", "D:PorcIVA:NUMERO", "D:ValorIVA:NUMERO", "D:PorcIEPS:NUMERO", "D:ValorIEPS:NUMERO"}
        Libro("sc_DocumentoGeneral", {"E:ClaveDepartamen:TEXTO", "E:NombreDepartame:TEXTO", "E:Autorizada:TEXTO", "E:ProcesadaOC:TEXTO", "D:docProveedor:NUMERO", "D:CantAutorizada:NUMERO"}.Concat(lineas).ToArray())
        Dim encabezado = {"E:ClaveDepartamen:TEXTO", "E:NombreDepartame:TEXTO", "E:ClaveProveedor:TEXTO", "E:NombreProveedor:TEXTO", "E:Observaciones1:TEXTO", "E:Observaciones2:TEXTO",
            "E:TipoDeDocumento:TEXTO", "E:Documento:NUMERO", "E:Estatus:TEXTO", "E:REF1:NUMERO", "E:REF2:NUMERO", "E:TipodeIVA:NUMERO", "E:TipoDescuento:NUMERO", "E:Descuento:NUMERO",
            "E:Factura:TEXTO", "E:Almacen:TEXTO", "E:FechaDocumento:FECHA", "E:DocDevolucion:TEXTO", "E:DocumentoEntrad:TEXTO", "E:PorImpuestos:NUMERO", "E:TotalSubTotal:NUMERO",
            "E:TotalDescuentos:NUMERO", "E:TotalImpuestos:NUMERO", "E:IEPS:NUMERO", "E:TotalGeneral:NUMERO", "E:RetIVA:NUMERO", "E:RetISR:NUMERO", "E:RetFlete:NUMERO",
            "E:RetIVAxArren:NUMERO", "E:RetISRxArren:NUMERO", "E:GranTotal:NUMERO", "D:Cantidad:NUMERO", "D:RefDet1:TEXTO"}.Concat(lineas).ToArray()
        ' The purchase-order book has everything the inventory book has, plus the ProcesadaAlm
        ' header flag.
        Libro("DocumentoGeneralOC", encabezado.Concat({"E:ProcesadaAlm:TEXTO"}).ToArray())
        Libro("INV_DocumentoGeneral", encabezado)
        ' Builds one detail line: SubTotal = quantity × price and ValorIVA = SubTotal × 0.16 at
        ' 16% IVA, with no IEPS.
        Dim linea = Function(codigo As String, cantidad As Integer, precio As Double) New List(Of CLS_FieldValues) From {
            New CLS_FieldValues("Codigo", codigo), New CLS_FieldValues("Descripcion", "Artículo " & codigo), New CLS_FieldValues("CantAutorizada", cantidad),
            New CLS_FieldValues("PrecioUnitario", precio), New CLS_FieldValues("SubTotal", cantidad * precio), New CLS_FieldValues("PorcIVA", 16),
            New CLS_FieldValues("ValorIVA", cantidad * precio * 0.16), New CLS_FieldValues("PorcIEPS", 0), New CLS_FieldValues("ValorIEPS", 0)}
        ' An authorized ("S") requisition of department 50 with two lines; the returned value is
        ' its document number.
        Dim req = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook("sc_DocumentoGeneral",
            New List(Of CLS_FieldValues) From {New CLS_FieldValues("ClaveDepartamen", "50"), New CLS_FieldValues("NombreDepartame", "GENERAL"), New CLS_FieldValues("Autorizada", "S")},
            New List(Of List(Of CLS_FieldValues)) From {linea("TOR-1", 3, 10), linea("TUE-2", 2, 5)}, Cs())
        ' The process receives the book id and document number as string parameters.
        Dim mensajes = Dialogos.Ejecuta("GENERA_OC", Nothing, New CLS_Book().GetBookId("sc_DocumentoGeneral").ToString(), req.ToString())
        Assert.Equal("Proceso terminado correctamente.", mensajes.Last())
        ' The new order is found through the "#REQ:<requisition>" tag in Observaciones2.
        Dim oc = CInt(Scalar("SELECT NUM_DOC FROM " & New CLS_Book().GetBook("DocumentoGeneralOC").HeaderTableName & " WHERE Observaciones2 = '#REQ:" & req & "'"))
        ' Worked totals: 3 × 10 + 2 × 5 = 40 subtotal, and 40 × 1.16 = 46.4 grand total.
        Assert.Equal({"40:46.4"}, Tabla("SELECT TotalSubTotal, GranTotal FROM " & New CLS_Book().GetBook("DocumentoGeneralOC").HeaderTableName & " WHERE NUM_DOC = " & oc))
        ' Lines are numbered from 1 in requisition order, and Cantidad takes the authorized
        ' quantity.
        Assert.Equal({"1:TOR-1:3", "2:TUE-2:2"}, Tabla("SELECT NUM_REN, Codigo, Cantidad FROM " & New CLS_Book().GetBook("DocumentoGeneralOC").DetailTableName & " WHERE NUM_DOC = " & oc & " ORDER BY NUM_REN"))

        mensajes = Dialogos.Ejecuta("OC_ALMACEN", Nothing, New CLS_Book().GetBookId("DocumentoGeneralOC").ToString(), oc.ToString())
        Assert.Equal("Proceso finalizado con éxito.", mensajes.Last())
        Dim inv = New CLS_Book().GetBook("INV_DocumentoGeneral")
        ' The inventory entry carries both origins in one tag, "#REQ:<req> #OC:<oc>".
        Dim entrada = CInt(Scalar("SELECT NUM_DOC FROM " & inv.HeaderTableName & " WHERE Observaciones2 = '#REQ:" & req & " #OC:" & oc & "'"))
        ' SubTotal per line is 3 × 10 = 30 and 2 × 5 = 10.
        Assert.Equal({"1:TOR-1:30", "2:TUE-2:10"}, Tabla("SELECT NUM_REN, Codigo, SubTotal FROM " & inv.DetailTableName & " WHERE NUM_DOC = " & entrada & " ORDER BY NUM_REN"))
    End Sub

    <Fact>
    Public Sub ProjectConsolidation_CONSOLIDANASA_ShowsTheLicenceRefusal()
        Install()
        ' The account count taken before the run proves the refused consolidation wrote nothing.
        Dim cuentas = Scalar("SELECT COUNT(*) FROM eCuentaContable")
        Dim mensajes = Dialogos.Ejecuta("CONSOLIDANASA", Sub(f)
                                                    DirectCast(Campo(f, "Proyectos"), DevExpress.XtraEditors.TextEdit).Text = "1, 2"
                                                    DirectCast(Campo(f, "Destino"), DevExpress.XtraEditors.TextEdit).Text = "3"
                                                    Pulsa(f, "Consolidar")
                                                End Sub)
        Assert.Contains(mensajes, Function(m) m.Contains("El servicio de licencias rechazó la solicitud."))
        Assert.Equal(cuentas, Scalar("SELECT COUNT(*) FROM eCuentaContable"))
    End Sub

    <Fact>
    Public Sub Parameters_SINF_P_ListsTheOptionsWithTheParametersTheyRead()
        Database.SignIn()
        Dim lista As DataTable = Nothing
        ' Single throws unless the form holds exactly one grid, whose source is the parameter
        ' list.
        Dialogos.Ejecuta("SINF_P", Sub(f) lista = DirectCast(Controles(f).OfType(Of DevExpress.XtraGrid.GridControl)().Single().DataSource, DataTable))
        ' ToDictionary throws on a repeated Parameter, so each option must appear once.
        Dim claves = lista.Rows.Cast(Of DataRow)().ToDictionary(Function(r) r("Parameter").ToString(), Function(r) r("Description").ToString())
        Assert.Equal(116, claves.Count)
        Assert.Contains("NUM_BOOK NUM_DOC", claves("GENERA_OC"))
        Assert.Contains("ClaveSistemaContable", claves("SINF#5"))
        Assert.True(claves.ContainsKey("CHK_SINF") AndAlso claves.ContainsKey("CIERRES RECALCULO") AndAlso claves.ContainsKey("SINF_P"))
    End Sub

    <Fact>
    Public Sub BudgetPlanLayout_TXTLAYOUTPLAN_WritesIntoSinfsBudgetBook()
        Install()
        ' Years 1950..1999 don't overlap SINF#5's range, so neither test reads the other's budget
        ' rows.
        Dim anio = New Random(Guid.NewGuid().GetHashCode()).Next(1950, 2000)
        Dim a = Cuenta("4"), b = Cuenta("5")
        Dim archivo = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".txt")
        ' A pipe-separated file with a header row naming the target columns, followed by two data
        ' rows.
        IO.File.WriteAllLines(archivo, {"TipoInfo|CveCtaContable|CveDepartamento|Saldo01|Saldo02", "1|" & a & "|50|100|25", "1|" & b & "|50|40|5"})
        Dim mensajes = Dialogos.Ejecuta("TXTLAYOUTPLAN", Sub(f)
                                                    ' The callback may be handed other forms; only the
                                                    ' budget import form is driven.
                                                    If Not TypeOf f Is LORVAVEX.MINETRA.Sinf.frmImportaXLSpresupuesto Then Return
                                                    DirectCast(Campo(f, "Sistema"), DevExpress.XtraEditors.TextEdit).Text = "SINF"
                                                    DirectCast(Campo(f, "AnioEdit"), DevExpress.XtraEditors.SpinEdit).Value = anio
                                                    ' The file is read by frmSinfProceso's private
                                                    ' shared LeeArchivo, and its result is loaded
                                                    ' through the private instance method Muestra.
                                                    ' Invoking Muestra on f works only because the
                                                    ' import form is a frmSinfProceso.
                                                    Dim lee = GetType(LORVAVEX.MINETRA.Sinf.frmSinfProceso).GetMethod("LeeArchivo", BindingFlags.NonPublic Or BindingFlags.Static)
                                                    GetType(LORVAVEX.MINETRA.Sinf.frmSinfProceso).GetMethod("Muestra", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {lee.Invoke(Nothing, {archivo})})
                                                    Pulsa(f, "Importar")
                                                End Sub)
        IO.File.Delete(archivo)
        Assert.Equal("Presupuesto importado: 2 renglones.", mensajes.Single())
        ' Worked: each data row lands in ePresupuesto for the year: a with 100 and 25, b with 40
        ' and 5.
        Assert.Equal({a & ":100:25", b & ":40:5"}, Tabla("SELECT CveCtaContable, Saldo01, Saldo02 FROM ePresupuesto WHERE CveAnioEjer = " & anio & " AND num_doc > 0 ORDER BY CveCtaContable"))
    End Sub

    <Fact>
    Public Sub MainMenu_ConfiguracionGralContaNet_OpensTheContaNetSettings()
        Install()
        ' ContaNET's books as CHK_CONTANET makes them, and its general configuration (RFC) when there is none yet.
        For Each s In New LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer.CLS_ContaNET().GetDefaultBookStruct().Where(Function(x) x IsNot Nothing)
            Call New CLS_Book().VerifyBookStruct(s, False)
        Next
        Dim configuracion = New CLS_Book().GetBook("ContaNET_ConfigGral").HeaderTableName
        ' Gives the configuration book one document when it has none, so the menu has something to
        ' open.
        If CInt(Scalar("SELECT COUNT(*) FROM " & configuracion & " WHERE num_doc > 0")) = 0 Then Insert("ContaNET_ConfigGral", "RFCcliente", "AAA010101AAA")
        Dim abierta As Form = Nothing
        ' AlAbrir records whichever form the click opens; no message may be shown meanwhile.
        Using menu As New LORVAVEX.MINETRA.Sinf.Forms.xSIM100010, d As New Dialogos With {.AlAbrir = Sub(f) abierta = f}
            DirectCast(Miembro(menu, "ConfigGralContanetBButtonItm"), DevExpress.XtraBars.BarButtonItem).PerformClick()
            Assert.Empty(d.Mensajes)
        End Using
        Assert.IsType(Of LORVAVEX.MINETRA.WinForms.eBook.xEBC110014)(abierta)
        ' The opened form must show the configuration book at its lowest live document number.
        Assert.Equal({New CLS_Book().GetBookId("ContaNET_ConfigGral"), CInt(Scalar("SELECT MIN(NUM_DOC) FROM " & configuracion & " WHERE num_doc > 0"))}, {CInt(Miembro(abierta, "BookId")), CInt(Miembro(abierta, "DocumentNumber"))})
    End Sub

End Class
