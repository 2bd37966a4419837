' The Execute_* routines that CLS_MenuOption's dispatchers and
' Sinf's forms call, written from their keys, the ribbon captions and the forms beside them.
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.WinForms.Common
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.Sinf.Forms

Namespace Classes
    Partial Public Class CLS_MenuOption
        Inherits BaseMenuOptions

#Region " Helpers "
        ''' <summary>
        ''' When the owning form is an MDI container, frm becomes a child of it and Show returns at
        ''' once, so the menu call ends while the form stays open inside the main window. Otherwise
        ''' frm is shown modally and disposed when the user closes it. Every caller in this class
        ''' passes a new form and keeps no reference to it.
        ''' </summary>
        Private Sub Muestra(ByVal frm As Form)
            If Me.ParentForm IsNot Nothing AndAlso Me.ParentForm.IsMdiContainer Then
                frm.MdiParent = Me.ParentForm
                frm.Show()
            Else
                ' Disposal belongs only to the modal branch, because ShowDialog blocks until the
                ' form closes. The MDI branch returns while the form is still open, so it must not
                ' dispose the form.
                Using frm
                    frm.ShowDialog()
                End Using
            End If
        End Sub

        ''' <summary>Opens a book's capture screen on its document (the first one when numDoc is 0).</summary>
        Private Shared Sub AbreBook(ByVal bookName As String, Optional ByVal numDoc As Integer = 0)
            ' An unknown book name shows an information message and stops before any capture
            ' screen is created.
            Dim bk As CLS_BookInfo = New CLS_Book().GetBook(bookName)
            If bk Is Nothing Then
                MessageBox.Show(String.Format("No existe el book: [{0}].", bookName), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' When numDoc is 0, the lowest positive num_doc in the book's header table is used.
            ' For example, documents 0, 3 and 7 open on 3. An empty table or a NULL result leaves
            ' numDoc at 0.
            If numDoc = 0 Then
                Dim t = Consulta(String.Format("SELECT MIN(num_doc) FROM [{0}] WHERE num_doc > 0", bk.HeaderTableName))
                If t.Rows.Count > 0 AndAlso Not IsDBNull(t.Rows(0)(0)) Then numDoc = CInt(t.Rows(0)(0))
            End If
            ' OnlyOneDocument is True only when a document number was given or found. With no
            ' positive num_doc, the screen opens with DocumentNumber 0 and OnlyOneDocument False.
            Using frm As New LORVAVEX.MINETRA.WinForms.eBook.xEBC110014 With {.BookId = bk.Id, .DocumentNumber = numDoc, .OnlyOneDocument = numDoc > 0}
                frm.ShowDialog()
            End Using
        End Sub

        ''' <summary>Runs an installer (book structures, menus) with its progress window.</summary>
        Private Shared Function Instala(ByVal chk As CLS_AssemblyStructure, ByVal modulo As String, Optional ByVal despues As Action = Nothing) As Boolean
            Dim msg = String.Format("Con este proceso verificará la estructura de las tablas que usa el Módulo {0}. ¿Confirma que desea ejecutar el proceso de verificación de tablas?", modulo)
            ' Any answer but Yes returns False before the progress window opens or any structure
            ' is touched.
            If MessageBox.Show(msg, "Pregunta", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return False
            ' The progress window is bound to the installer's ProgressTable and stays open while
            ' the structure check and then the optional despues step run. Both finish before it is
            ' disposed and before the success message appears.
            Using xWait As New LORVAVEX.MINETRA.WinForms.xFrmProgress(chk.ProgressTable)
                xWait.Show()
                ' If this call or despues throws, the exception leaves through the Using block.
                ' The progress window is still disposed, but the success message and the True
                ' result are skipped.
                chk.ExecuteAssemblyBookStructure()
                If despues IsNot Nothing Then despues()
            End Using
            MessageBox.Show("Proceso de verificación terminado correctamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return True
        End Function
#End Region

#Region " Configuración e instalación "
        ''' <summary>
        ''' CLS_ConfigGralBAL inserts its default records before AbreBook looks up MIN(num_doc). Any
        ''' document those records add can then be the one that opens.
        ''' </summary>
        Private Sub ExecuteConfigGral()
            Dim bal As New CLS_ConfigGralBAL()
            bal.InsertaRegistrosDefault()
            AbreBook(CLS_ConfigGralBAL.BookName)
        End Sub

        Private Sub ExecuteAsistente()
            Muestra(New frmAsistente())
        End Sub

        Private Sub ExecuteChk_CxC()
            Dim chk As New CLS_ChkCxCBAL()
            ' The menu and ribbon checks run as Instala's despues step. They run only after the
            ' user confirms and after the book structures are verified, inside the same progress
            ' window.
            Instala(chk, "CxC", Sub()
                                    chk.VerifyCxCMenu()
                                    chk.VerifyCxCRibbon()
                                End Sub)
        End Sub

        Private Sub ExecuteChk_CxP()
            Dim chk As New CLS_ChkCxP_BAL()
            Instala(chk, "CxP", Sub()
                                    chk.VerifyCxPMenu()
                                    chk.VerifyCxPRibbon()
                                End Sub)
        End Sub

        Private Sub ExecuteChk_SINF()
            ' No despues step is passed for SINF, so only the book structures are verified.
            Instala(New CLS_ChkSINFbal(), "SINF")
        End Sub

        ''' <summary>CG: the program's general configuration (its one eConfigGral document).</summary>
        Private Sub Execute_ConfigGeneral()
            AbreBook(CoreFoundation.eBook.DataLayer.Sinf.CLS_GeneralConfigDAL.BookName)
        End Sub

        Private Sub Execute_ConfigImportaPolizas()
            AbreBook(SinfCore.DataLayer.CLS_ConfigImportaPolizaDAL.BookName)
        End Sub

#End Region

#Region " Contabilidad "
        Private Sub Execute_IntefaseDalvatixPolizas()
            Muestra(New frmIntrfsDalvatixPolizas())
        End Sub

        Private Sub Execute_IntefaseValidanetPolizas()
            Muestra(New frmIntrfsValidanetPolizas())
        End Sub

        Private Sub Execute_PagosPolizasCxC()
            Muestra(New frmPagosPolizasCxC())
        End Sub

        Private Sub Execute_PagosPolizasCxC_Semaforo(ByVal CveCtaCliente As String, ByVal NumFactura As Integer, ByVal SaldoFactura As Double)
            ' The invoice key, number and balance go straight into the payment form, which is
            ' always modal here rather than routed through Muestra.
            Using frm As New frmPagosPolizasCxC With {.CveCtaCliente = CveCtaCliente, .NumFactura = NumFactura, .Monto = SaldoFactura}
                frm.ShowDialog()
            End Using
        End Sub

        Private Sub Execute_PagosAFactura(ByVal CveCtaCliente As String, ByVal NumFactura As String, ByVal SaldoFactura As String, ByVal FechaPago As Date, ByVal HacerEstandar As Boolean)
            ' NumFactura and SaldoFactura arrive as text and pass through Val, which reads only a
            ' leading number. For example, "123abc" gives invoice 123 and "" gives 0. CInt then
            ' rounds the invoice value to an integer.
            Using frm As New frmPagosPolizasCxC With {.CveCtaCliente = CveCtaCliente, .NumFactura = CInt(Val(NumFactura)), .Monto = Val(SaldoFactura), .FechaPago = FechaPago}
                frm.ShowDialog()
            End Using
        End Sub

        ''' <summary>CIERRES APERTURA / CIERRE / RECALCULO: the word after CIERRES names the month process (on the command
        ''' line, as the menus send it, it comes as the one parameter); a number there is the month.</summary>
        Private Sub Execute_Cierres(ByVal Mes As String)
            ' Replace removes every "CIERRES" from the option keys. For example, keys "Cierres
            ' Apertura" leave "APERTURA". Bare "CIERRES" leaves "", and Mes then decides:
            ' "recalculo" becomes process RECALCULO, while "5" keeps "" so the form runs CIERRE
            ' for month 5.
            Dim proceso = Me.OptionKeys.Trim.ToUpper.Replace("CIERRES", "").Trim
            If proceso = "" AndAlso Not IsNumeric(Mes) Then proceso = Mes.Trim.ToUpper
            Using frm As New frmCierres With {.Proceso = If(proceso = "", "CIERRE", proceso)}
                ' Mes sets the month only when it is numeric. Text in Mes was already used as the
                ' process name, and the form keeps its own month.
                If IsNumeric(Mes) Then frm.Mes = CInt(Mes)
                frm.ShowDialog()
            End Using
        End Sub

        Private Sub Execute_ImportaPolizas(ByVal IdCfg As Integer)
            ' Both import entries open the same form on configuration IdCfg. The second one also
            ' sets DesdeArchivo.
            Muestra(New frmImportaPolizas With {.IdProceso = IdCfg})
        End Sub

        Private Sub Execute_ImportaPolizas2(ByVal IdCfg As Integer)
            Muestra(New frmImportaPolizas With {.IdProceso = IdCfg, .DesdeArchivo = True})
        End Sub

        Private Sub Execute_GeneraPolizaContpaq()
            Muestra(New frmGeneraPolizaContpaq())
        End Sub
#End Region

#Region " Catálogo de cuentas "
        ''' <summary>Gives the client (C), product (P) or supplier (PROV) document Num_Doc an account of its own under the major account the user picks.</summary>
        Private Function Execute_CuentaContableAutomático(ByVal TipoAlta As String, ByVal Num_Doc As Integer) As Boolean
            ' Each libro array holds, in order: the display name, the book name, the two header
            ' columns whose values are passed to AltaCuenta_Automatica, and the type code passed
            ' on. Index 4 always equals TipoAlta.
            Dim libro() As String
            Select Case TipoAlta
                Case "C" : libro = {"Cliente", "eClient", "NombreComercial", "RazonSocial", "C"}
                Case "P" : libro = {"Producto", "eProduct", "Name", "Description", "P"}
                Case "PROV" : libro = {"Proveedor", "eSupplier", "NombreComercial", "RazonSocial", "PROV"}
                Case Else
                    MessageBox.Show("Tipo de alta debe ser C, P o PROV.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
            End Select
            ' The checks run in order: valid type, book exists, document exists, no account yet.
            ' Each failure shows a message and returns False before the major-account dialog
            ' opens.
            Dim bk = New CLS_Book().GetBook(libro(1))
            If bk Is Nothing Then
                MessageBox.Show("No existe el Book de: " & libro(0))
                Return False
            End If
            Dim BD As New CLS_Book_Document(bk)
            BD.SetNumDocto(Num_Doc)
            ' After SetNumDocto, an empty dtEnc means no document with that Num_Doc.
            If BD.dtEnc.Rows.Count = 0 Then
                MessageBox.Show(String.Format("No existe el {0} con el número de documento (NUM_DOC) igual a <{1}>", libro(0), Num_Doc), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            ' An existing account is detected only when the header has a CveCtaContable column. A
            ' blank or whitespace-only key counts as no account.
            If BD.dtEnc.Columns.Contains("CveCtaContable") AndAlso BD.dtEnc.Rows(0)("CveCtaContable").ToString.Trim <> "" Then
                MessageBox.Show(String.Format("El {0} ya tiene cuenta contable.", libro(0)), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            Using XFrm As New frmCtaMayorAltaAutomatica With {.TipoDeAlta = TipoAlta}
                If XFrm.ShowDialog() <> DialogResult.OK Then
                    MessageBox.Show("No se llevó a cabo el Proceso.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If
                Dim CuentaBAL As New CLS_CuentaContableBAL()
                ' The account helper table is filled before the alta runs. The document is then
                ' reopened as a CLS_BookDataset filtered on num_doc, and the num_doc>0 term makes
                ' a Num_Doc of 0 or below match nothing.
                CuentaBAL.HelperDataTable = CuentaBAL.GetCuentasContablesExt("CveCtaContable", "")
                Dim BD1 As New CLS_BookDataset(libro(1), String.Format("num_doc>0 and num_doc = {0}", Num_Doc))
                Dim Mensaje = CuentaBAL.AltaCuenta_Automatica(BD1, XFrm.CtaMayorSeleccionadaInfo, Num_Doc, BD.dtEnc.Rows(0)(libro(2)).ToString, BD.dtEnc.Rows(0)(libro(3)).ToString, libro(4))
                ' Nothing is the only failure signal. Any returned text, even empty, counts as
                ' success and returns True.
                If Mensaje Is Nothing Then
                    MessageBox.Show("La Cuenta no pudo ser dada de alta; favor de dar de alta manual en el Catálogo de Cuentas.")
                    Return False
                End If
                MessageBox.Show("Proceso de Alta efectuada correctamente.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return True
            End Using
        End Function

        Private Sub Execute_CatalogoDeCuentas(ByVal CveCta As String, ByVal Id As Integer)
            ' An account key without an Id is resolved through GetCuentaInfo. An unknown key
            ' leaves Id at 0 and falls through to the tree browser.
            If Id = 0 AndAlso CveCta <> "" Then
                Dim info = New CLS_CuentaContableBAL().GetCuentaInfo(CveCta)
                If info IsNot Nothing Then Id = info.Id
            End If
            If Id > 0 Then
                ' The account Id is passed to AbreBook as the num_doc, so that one document opens
                ' directly.
                AbreBook("eCuentaContable", Id)
            Else
                Using frm As New LORVAVEX.MINETRA.WinForms.eBook.xEBC670010
                    ' The tree browser opens on the configuration returned by
                    ' GetOrCreateCuentaContableTreeConfig, with no account preselected.
                    frm.TreeStructCfg = New CLS_CuentaContableBAL().GetOrCreateCuentaContableTreeConfig()
                    frm.ShowDialog()
                End Using
            End If
        End Sub

        ''' <summary>PH: removes account document Id from the chart of accounts unless journal lines use it.</summary>
        Private Sub Execute_DeleteCtaContable(ByVal Id As Integer)
            ' A missing eCuentaContable book yields Nothing through ?. and gets the same message
            ' as a non-positive Id.
            Dim tabla = New CLS_Book().GetBook("eCuentaContable")?.HeaderTableName
            If Id <= 0 OrElse String.IsNullOrEmpty(tabla) Then
                MessageBox.Show("No recibí la cuenta a borrar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' The account key is read first, because the journal check below matches rows by
            ' CveCtaContable, not by num_doc. A num_doc with no row ends without any message.
            Dim cta = Consulta(String.Format("SELECT CveCtaContable FROM [{0}] WHERE num_doc = @p0", tabla), Id)
            If cta.Rows.Count = 0 Then Return
            Dim poliza = New CLS_Book().GetBook("ePoliza")
            ' The delete is refused while ePoliza's header table has any row carrying that key. If
            ' the ePoliza book is missing, this check is skipped and the delete goes ahead.
            If poliza IsNot Nothing AndAlso Consulta(String.Format("SELECT COUNT(*) FROM [{0}] WHERE CveCtaContable = @p0", poliza.HeaderTableName), cta.Rows(0)(0)).Rows(0)(0) > 0 Then
                MessageBox.Show("La cuenta tiene movimientos en pólizas; no se borró.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' The row is removed by num_doc, and no confirmation is shown afterward.
            Consulta(String.Format("DELETE FROM [{0}] WHERE num_doc = @p0", tabla), Id)
        End Sub
#End Region

#Region " CxC "
        Private Sub Execute_ReporteFacturasVencidas45Dias()
            ' The CxC semaphore configuration supplies the report's configuration id. Without one,
            ' the report receives 0.
            Dim cfg = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_SemaphoreConfigBAL().GetEntityObject("CxC")
            Using frm As New LORVAVEX.MINETRA.WinForms.eBook.Forms.xEBC920010 With {.idConfigSemaforo = If(cfg Is Nothing, 0, cfg.Id)}
                frm.ShowDialog()
            End Using
        End Sub

        Private Sub Execute_ReporteMinetra()
            Muestra(New frmReportes())
        End Sub

        Private Sub Execute_EstadosCta()
            Muestra(New frmEstadosCta())
        End Sub

        Private Sub SendEstadosDeCuentaPorEmail(ByVal CveCtaContable() As String, ByVal emails() As String)
            ' The account keys and addresses are handed to the statements form as arrays, in the
            ' order the caller passed them.
            Using frm As New frmEstadosCta With {.Cuentas = CveCtaContable, .Correos = emails}
                frm.ShowDialog()
            End Using
        End Sub

        Private Sub Execute_AltaDepositante()
            ' TipoDeAlta is the character 'D' here, unlike the string codes used by the account
            ' alta above.
            Using frm As New xSIP100010 With {.TipoDeAlta = "D"c}
                frm.ShowDialog()
            End Using
        End Sub

        Private Sub Execute_RelacionarDepositosPagos()
            Muestra(New frmRelacionDepositos())
        End Sub

        Private Sub ChkAuto()
            ' The invoices (charges) with a balance pending on the accounts of the clients.
            Dim n = 0
            ' Only clients with a positive NUM_DOC and a non-empty account key count. Distinct
            ' keeps two clients that share an account from having its invoices counted twice.
            For Each cta In New Client().GetSimpleHelpTable().Select("NUM_DOC > 0 AND CveCtaContable <> ''").Select(Function(r) CStr(r("CveCtaContable"))).Distinct()
                ' Each account adds its pending rows with Cargo > 0. For example, accounts with 3
                ' and 2 such rows report 5.
                n += New CLS_ContabilizaPagoCxCbal().GetFacturasPorCobrar_NoSaldadas(cta).Select("Cargo > 0").Length
            Next
            MessageBox.Show(String.Format("Facturas por cobrar sin saldar: {0}", n), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Sub

        Private Sub Perform_SemaforoNotasFactura(ByVal SerieFactura As String, ByVal IdPreFactura As String)
            Dim bal As New CLS_ContabilizaDalvatixBAL()
            ' The series is read through the system connection string, and its BookId names the
            ' book passed to the credit-note step. A missing series or book stops with a message.
            Dim serie = New LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.CLS_SerieBAL With {.ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString}.GetSeriesBySerie(SerieFactura)
            Dim bk = If(serie Is Nothing, Nothing, New CLS_Book().GetBook(serie.BookId))
            If bk Is Nothing Then
                MessageBox.Show(String.Format("No existe el book de la serie [{0}].", SerieFactura), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' "=" signs are stripped from IdPreFactura before Val. For example, "=123" becomes
            ' 123, and text with no leading number becomes 0. The result r is shown exactly as
            ' returned.
            Dim r = bal.ContabilizaNotaDeCredito(CInt(Val(IdPreFactura.Replace("=", ""))), bk.Id)
            MessageBox.Show("Nota de crédito contabilizada: " & r, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Sub
#End Region

#Region " CxP y cheques "
        Private Sub Execute_GenDoctosParaPago(ByVal silencioso As Boolean)
            ' The three document-payment entries open the same form and differ only in Modo:
            ' GENERAR, SELECCIONAR or REPORTE.
            Muestra(New frmDoctosParaPago With {.Modo = "GENERAR"})
        End Sub

        Private Sub Execute_SeleccDoctosParaPago(ByVal silencioso As Boolean)
            Muestra(New frmDoctosParaPago With {.Modo = "SELECCIONAR"})
        End Sub

        Private Sub Execute_ReportDoctosParaPago()
            Muestra(New frmDoctosParaPago With {.Modo = "REPORTE"})
        End Sub

        Private Sub Execute_GeneracCheques()
            Try
                ' Any exception from cheque generation becomes a message prefixed with the routine
                ' name instead of propagating. On success, the result is converted to text and
                ' appended to the message.
                Dim r = New CLS_GeneracChequesBAL().GeneracionCheques()
                MessageBox.Show("Generación de cheques terminada. " & Convert.ToString(r), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show("Execute_GeneracCheques: " & ex.Message)
            End Try
        End Sub

        Private Sub Execute_EmisionCrearCheques(ByVal IdChequera As Integer, ByVal CveChequera As String, ByVal Cantidad As Double, ByVal FolioPoliza As Integer)
            ' The poliza folio is handed to the form as text.
            Using frm As New frmChequesEmision02 With {.IdChequera = IdChequera, .CveChequera = CveChequera, .FolioPolizaParametro = FolioPoliza.ToString}
                frm.ShowDialog()
            End Using
        End Sub

        Private Sub Execute_ImpresionContabilizaCheques(ByVal silencioso As Boolean)
            Muestra(New xSIP140010())
        End Sub

        Private Sub Execute_ChequesEnTransito()
            Muestra(New frmChequesConciliac())
        End Sub

        Private Sub Execute_ConsecutivoCheques()
            ' Consecutive numbering and cancellation share one form, and Cancelar selects between
            ' them.
            Muestra(New frmChequesConsecutivoCancelac With {.Cancelar = False})
        End Sub

        Private Sub Execute_CancelacionCheques()
            Muestra(New frmChequesConsecutivoCancelac With {.Cancelar = True})
        End Sub

        Private Sub Execute_ChequesMarcaDIOT()
            Muestra(New frmChequesMarcaDIOT())
        End Sub

        Private Sub Execute_GeneraArchivoDIOT()
            Muestra(New frmGeneraArchivoDIOT())
        End Sub

        Private Sub Execute_ProveedoresManager()
            ' The suppliers book opens on its lowest positive document through AbreBook's lookup.
            AbreBook("eSupplier")
        End Sub

        Private Sub Execute_RecepcionDocto(ByVal NumDoc As Integer)
            Using frm As New LORVAVEX.MINETRA.Sinf.Forms.CxP.frmImportaPolizasOC()
                ' The document number is set as FolioPoliza before the form is shown modally.
                frm.FolioPoliza = NumDoc
                frm.ShowDialog()
            End Using
        End Sub
#End Region

    End Class
End Namespace
