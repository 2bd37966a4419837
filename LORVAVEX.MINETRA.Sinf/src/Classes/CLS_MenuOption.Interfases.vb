' Provides the actions behind menu options for accounting, inventory and ContaNet work; most of
' them open a modal form inside a Try/Catch that reports any exception in a message box prefixed
' with the method name. Two methods change data themselves. One copies a purchase order's header
' and detail rows into a new warehouse-entry document, saves it, and then flags the order as
' processed. The other offers to create a client's ledger account when the client has none
' configured. The methods share no fields; each builds its own book objects and forms from
' scratch.
Imports System.Data.SqlClient

Imports LORVAVEX.MINETRA.WinForms.Common
Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.WinForms.eBook

Namespace Classes
    Partial Public Class CLS_MenuOption
        Inherits BaseMenuOptions

        ''' <summary>
        ''' Crear una entrada de almacen a partir de una orden de compra
        ''' </summary>
        ''' <param name="Num_Book"></param>
        ''' <param name="Num_Doc"></param>
        ''' <returns></returns>
        Private Function Execute_OrdenDeCompraAlAlmacen(Num_Book As Integer, Num_Doc As Integer) As Boolean
            ' No path assigns a return value, so the caller always receives False, even after a
            ' successful copy; outcomes reach the user only through message boxes.
            Try

                ' A Num_Doc of zero or less skips all work without any message.
                If Num_Doc > 0 Then

                    Dim vBookOC As String = "DocumentoGeneralOC"
                    ' Both books are resolved before the user is prompted, so a missing book stops
                    ' the process before any document is read or written.
                    Dim bkDOC As CLS_BookInfo = (New CLS_Book).GetBook(vBookOC)
                    If bkDOC Is Nothing Then
                        MessageBox.Show("No existe el book: [" & vBookOC & "] para Ordenes de Compra.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Function
                    End If

                    '** Entrada a Almacen Siguiente
                    Dim vBookINV As String = "INV_DocumentoGeneral"
                    Dim bkINV As CLS_BookInfo = (New CLS_Book).GetBook(vBookINV)
                    If bkINV Is Nothing Then
                        MessageBox.Show("No existe el book: [" & vBookINV & "] para Inventarios.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Function
                    End If

                    Dim vMsg1 As String = "Este Documento se grabará ya en el Almacén."
                    ' The prompt offers only an OK button, so it works as a notice before the copy
                    ' starts rather than as a yes/no choice.
                    If MessageBox.Show(vMsg1, "", MessageBoxButtons.OK, MessageBoxIcon.Question) = Windows.Forms.DialogResult.OK Then

                        '** Obteniendo Datos de la Orden de Compra
                        Dim bdOC As New CLS_Book_Document(bkDOC)
                        ' The row-count check that follows relies on this call having filled dtEnc
                        ' with the order's header for Num_Doc.
                        bdOC.SetNumDocto(Num_Doc)

                        ' When the order has no header row, nothing is written and the user is
                        ' told the order doesn't exist.
                        If bdOC IsNot Nothing AndAlso bdOC.dtEnc.Rows.Count > 0 Then

                            '** Agregando Documento de Entrada de Almacen
                            Dim bdINV As New CLS_Book_Document(bkINV)
                            ' Each header row is copied column by column into a new entry row;
                            ' columns not listed keep the new row's defaults. A column name
                            ' missing from either table throws, and the outer Catch reports it.
                            For Each dRow As DataRow In bdOC.dtEnc.Rows
                                Dim newRowOC As DataRow = bdINV.dtEnc.NewRow()
                                newRowOC("ClaveProveedor") = dRow("ClaveProveedor")
                                newRowOC("NombreProveedor") = dRow("NombreProveedor")
                                newRowOC("ClaveDepartamen") = dRow("ClaveDepartamen")
                                newRowOC("NombreDepartame") = dRow("NombreDepartame")
                                newRowOC("Factura") = dRow("Factura")
                                newRowOC("Almacen") = dRow("Almacen")
                                newRowOC("Observaciones1") = dRow("Observaciones1")
                                ' The order number is appended to the trimmed remarks so the entry
                                ' points back to its order, e.g. "Urgente " with Num_Doc 57
                                ' becomes "Urgente #OC:57".
                                newRowOC("Observaciones2") = dRow("Observaciones2").ToString.Trim & " #OC:" & Num_Doc ''** OJO COLOCAR LA OC
                                newRowOC("TipodeIVA") = dRow("TipodeIVA")
                                newRowOC("TipoDescuento") = dRow("TipoDescuento")
                                newRowOC("Estatus") = dRow("Estatus")
                                newRowOC("FechaDocumento") = dRow("FechaDocumento")
                                newRowOC("DocDevolucion") = dRow("DocDevolucion")
                                newRowOC("DocumentoEntrad") = dRow("DocumentoEntrad")
                                newRowOC("Descuento") = dRow("Descuento")
                                newRowOC("PorImpuestos") = dRow("PorImpuestos")
                                newRowOC("TotalSubTotal") = dRow("TotalSubTotal")
                                newRowOC("TotalDescuentos") = dRow("TotalDescuentos")
                                newRowOC("TotalImpuestos") = dRow("TotalImpuestos")
                                newRowOC("TotalGeneral") = dRow("TotalGeneral")
                                newRowOC("RetIVA") = dRow("RetIVA")
                                newRowOC("RetISR") = dRow("RetISR")
                                newRowOC("RetFlete") = dRow("RetFlete")
                                newRowOC("RetIVAxArren") = dRow("RetIVAxArren")
                                newRowOC("RetISRxArren") = dRow("RetISRxArren")
                                newRowOC("GranTotal") = dRow("GranTotal")
                                newRowOC("TipodeDocumento") = dRow("TipodeDocumento")
                                newRowOC("Documento") = dRow("Documento")
                                newRowOC("REF1") = dRow("REF1")
                                newRowOC("REF2") = dRow("REF2")
                                bdINV.dtEnc.Rows.Add(newRowOC)
                            Next dRow

                            '** Agregando Detalles del Documento de Entrada de Almacen
                            For Each dRow As DataRow In bdOC.dtDet.Rows
                                Dim newRowOCDet As DataRow = bdINV.dtDet.NewRow
                                newRowOCDet("Codigo") = dRow("Codigo")
                                newRowOCDet("Descripcion") = dRow("Descripcion")
                                newRowOCDet("Cantidad") = dRow("Cantidad")
                                newRowOCDet("PrecioUnitario") = dRow("PrecioUnitario")
                                newRowOCDet("SubTotal") = dRow("SubTotal")
                                newRowOCDet("RefDet1") = dRow("RefDet1")
                                newRowOCDet("PorcIVA") = dRow("PorcIVA")
                                newRowOCDet("ValorIVA") = dRow("ValorIVA")
                                newRowOCDet("PorcIEPS") = dRow("PorcIEPS")
                                newRowOCDet("ValorIEPS") = dRow("ValorIEPS")
                                bdINV.dtDet.Rows.Add(newRowOCDet)
                            Next dRow

                            ' The entry is saved before the order is flagged. If Save throws, the
                            ' order stays unflagged; if Update throws after a successful Save, the
                            ' entry exists while the order is not marked processed.
                            bdINV.Save()
                            ' Only the first header row receives the "S" flag in ProcesadaAlm.
                            bdOC.dtEnc.Rows(0)("ProcesadaAlm") = "S"  ''** Actualizando estatus de la Orden de Compra
                            bdOC.Update()
                            MessageBox.Show("Proceso finalizado con éxito.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

                        Else
                            MessageBox.Show("No existe OrdenDeCompra.?; proceso no llevado a cabo", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If

                    End If
                End If
            Catch ex As Exception
                ' Any failure in lookup, copying or saving ends here, and the function still
                ' returns False.
                MessageBox.Show("Execute_OrdenDeCompraAlAlmacen: " & ex.Message)
            End Try

        End Function

        ''' <summary>
        ''' Declared without a return type, so it returns Object: True once the verification
        ''' finishes, Nothing when the user declines or an error occurs.
        ''' </summary>
        Private Function Execute_ChkCONTANET()

            Try
                ' Declared outside the inner Try so the Finally block can dispose the progress
                ' form however the work ends.
                Dim xWait As LORVAVEX.MINETRA.WinForms.xFrmProgress = Nothing

                Try

                    Try

                        Dim vMsg1 As String = "Con este proceso verificará la estructura de las tablas que usa el Módulo CONTANET. El proceso puede tardar un par de minutos. ¿Confirma que desea ejecutar el proceso de verificación de tablas?"
                        If MessageBox.Show(vMsg1, "Pregunta", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then

                            Dim Cont As New LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer.CLS_ContaNET
                            ' The application's startup folder is handed to the ContaNet object
                            ' before the structure check runs.
                            Cont.ApplicationPath = Application.StartupPath

                            ' The progress form is bound to Cont.ProgressTable and shown modeless
                            ' before the long ExecuteAssemblyBookStructure call, so the user can
                            ' watch the check while it runs.
                            xWait = New LORVAVEX.MINETRA.WinForms.xFrmProgress(Cont.ProgressTable)
                            xWait.Show()
                            Cont.ExecuteAssemblyBookStructure()
                            vMsg1 = "Proceso de verificación terminado correctamente."
                            MessageBox.Show(vMsg1, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            ' Returning from inside the Try still runs the Finally block, so the
                            ' progress form is disposed before the caller gets True.
                            Return True

                        End If

                    Catch ex As Exception
                        MessageBox.Show(String.Format("Execute_ChkCONTANET: {0}", ex.Message))
                    End Try

                Finally
                    If xWait IsNot Nothing Then
                        xWait.Dispose()
                    End If
                End Try
            Catch ex As Exception
                ' Errors from the work itself are caught by the inner handler, so this outer
                ' handler only sees exceptions raised in the Finally block.
                MessageBox.Show("Execute_ChkCONTANET: " & ex.Message)
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Opens the ContaNet general-configuration book in its editing form, pointed at the
        ''' existing configuration record when there is one; the result is always Nothing.
        ''' </summary>
        Private Function Execute_GeneralConfigContaNet()
            Try
                ' Id stays 0 when no configuration entity exists or its Id isn't positive; in that
                ' case DocumentNumber is not set and the form keeps its default.
                Dim Id As Integer = 0
                Dim CntConfig As LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer.CLS_GeneralConfigEntity = New LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer.CLS_GeneralConfigBAL().GetEntityObject()
                If (CntConfig IsNot Nothing) Then
                    If CntConfig.Id > 0 Then
                        Id = CntConfig.Id
                    End If
                End If

                Dim NumBook As Integer
                ' A book id of zero or less is treated as "book not found".
                NumBook = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book().GetId("ContaNET_ConfigGral")
                If NumBook > 0 Then

                    Dim XFrmEdoCta As New xEBC110014
                    XFrmEdoCta.BookId = NumBook
                    If Id > 0 Then
                        XFrmEdoCta.DocumentNumber = Id
                    End If

                    XFrmEdoCta.OnlyOneDocument = True
                    XFrmEdoCta.WindowState = FormWindowState.Normal
                    XFrmEdoCta.ShowDialog()
                    ' The form reference is cleared only after ShowDialog returns, that is, after
                    ' the user closes the modal form.
                    XFrmEdoCta = Nothing

                Else
                    MessageBox.Show(String.Format("No fue posible encontrar el book {0}", "eDepartamentoContable"))
                    ' Exit Try leaves the block and falls through to Return Nothing.
                    Exit Try
                End If

            Catch ex As Exception
                MessageBox.Show("Execute_GeneralConfigContaNet: " & ex.Message)
            End Try

            Return Nothing
        End Function
        ''' <summary>
        ''' Generacion de archivos XML de Contabilidad Electronica
        ''' </summary>
        ''' <returns></returns>
        Private Function Execute_GeneraXmlContabilidadElectronica(ByVal ContaNetSINFminetra As Boolean)
            ' Returns True whenever no exception occurs, including when ContaNet is inactive and
            ' only a message is shown; Nothing on an exception.
            Try

                Dim Satellite As LORVAVEX.MINETRA.CoreFoundation.CHK_NET.EntityObjects.CLS_SatelliteInfo = New LORVAVEX.MINETRA.CoreFoundation.Chk_Net.BusinessLayer.CLS_SatelliteBAL().GetSatellite("ContaNet")
                ' The ContaNet satellite must both exist and be marked active; otherwise no form
                ' opens.
                If ((Satellite IsNot Nothing) AndAlso Satellite.IsActive) Then

                    Dim Certificados As DataTable = New LORVAVEX.MINETRA.Satelites.Dalvatix.CLS_CertificadoBAL().GetCertificadosTable()
                    ' If at least one certificate exists, the XML form opens. If none exist, the
                    ' Dalvatix form xFEC230011 opens instead.
                    If ((Certificados IsNot Nothing) AndAlso (Certificados.Rows.Count > 0)) Then

                        ' The ContaNetSINFminetra flag reaches only this XML form; the certificate
                        ' form opened in the other branch does not receive it.
                        Dim frmX As New Sinf.Forms.xSIC130011()
                        frmX.ContaNet_SINFminetra = ContaNetSINFminetra
                        frmX.ShowDialog()

                    Else

                        Dim frmX As New LORVAVEX.MINETRA.Satelites.Dalvatix.eFacturasWinForms.xFEC230011()
                        frmX.ShowDialog()
                    End If

                Else
                    MessageBox.Show("Se requiere que ContaNet este instalado para ejecutar este proceso.", "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                Return True

            Catch ex As Exception
                MessageBox.Show("Execute_GeneraXmlContabilidadElectronica: " & ex.Message)
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Generacion de archivos XML de Contabilidad Electronica version 2
        ''' </summary>
        ''' <returns></returns>
        Private Function Execute_GeneraXmlContabilidadElectronica2(ByVal ContaNetSINFminetra As Boolean)
            ' Unlike the first version, this one checks neither the ContaNet satellite nor the
            ' certificates before opening the form; it returns True after the form closes and
            ' Nothing on an exception.
            Try

                Dim frmX As New frmContabilidadElectronicaXML2()
                frmX.ContaNet_SINFminetra = ContaNetSINFminetra
                frmX.ShowDialog()

                Return True

            Catch ex As Exception
                MessageBox.Show("Execute_GeneraXmlContabilidadElectronica: " & ex.Message)
            End Try

            Return Nothing
        End Function
        ''' <summary>
        ''' Interfases de Dalvatix a Polizas ContaNet
        ''' </summary>
        ''' <returns></returns>
        Private Function Execute_AldeviaInterfaseFacturacionPolizas()
            ' Opens the form modally and always returns Nothing, whether or not an exception was
            ' reported.
            Try

                Dim frm As New frmIntrfsDalvatixPolizasALDEVIA
                frm.ShowDialog()

            Catch ex As Exception
                MessageBox.Show("Execute_AldeviaInterfaseFacturacionPolizas: " & ex.Message)
            End Try
            Return Nothing
        End Function


        ''' <summary>
        ''' Same pattern as the method above: a modal form, errors shown in a message box, and
        ''' Nothing returned.
        ''' </summary>
        Private Function Execute_ProcesoToXls()
            Try

                Dim frm As New frmProcesoXLS()
                frm.ShowDialog()

            Catch ex As Exception
                MessageBox.Show("Execute_ProcesoToXls: " & ex.Message)
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Interfases de Dalvatix a Polizas ContaNet
        ''' </summary>
        Private Sub Execute_SoldeniaInterfaseFacturacionPolizas()
            ' Opens the form modally; any exception while creating or showing it is reported and
            ' swallowed.
            Try

                Dim frm As New frmIntrfsDalvatixPolizasSOLDENIA
                frm.ShowDialog()

            Catch ex As Exception
                MessageBox.Show("Execute_SoldeniaInterfaseFacturacionPolizas: " & ex.Message)
            End Try

        End Sub

        Private Sub Execute_BravorioImportacionPoliza()
            Try

                ' Creating the form and showing it modally are the whole action; failures only
                ' produce a message.
                Dim frm As New frmImportaPolizasBravorio
                frm.ShowDialog()

            Catch ex As Exception
                MessageBox.Show("Execute_BravorioImportacionPoliza: " & ex.Message)
            End Try

        End Sub
        ''' <summary>
        ''' Interfases para Importar Presupuestos Plan/Real
        ''' </summary>
        Private Sub Execute_ImportaTxtLayoutPlan()
            Try

                ' Opens the import form for plan budgets; unlike the real-balance import below, no
                ' process id is passed.
                Dim frm As New frmSubeLayoutTXTPresupuesto()
                frm.ShowDialog()

            Catch ex As Exception
                MessageBox.Show("Execute_ImportaTxtLayoutPlan: " & ex.Message)
            End Try
        End Sub

        Private Sub Execute_ImportaTxtLayoutReal(ByVal idProcesoImportacion As Integer)
            Try

                Dim frm As New frmSubeLayoutTXTBalanza()
                ' The import-process id is set before ShowDialog so the form already has it when
                ' it loads.
                frm.prop_NumProcesoImportacion = idProcesoImportacion
                frm.ShowDialog()

            Catch ex As Exception
                MessageBox.Show("Execute_ImportaTxtLayoutReal: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Realiza la Alta de la Cuenta Contable de un Cliente
        ''' </summary>
        ''' <param name="Num_Doc">Numero de Documento del Cliente</param>
        ''' <returns></returns>
        Private Function Execute_SOLBENO_CuentaContableAutomático(TipoAlta As String, Num_Doc As Integer) As Boolean
            ' Every explicit Return gives False, and the paths that fall through also end with the
            ' default False, so the result never signals success; outcomes are reported only
            ' through message boxes.
            Try

                ' If the ledger-account book doesn't exist, the method returns False without
                ' telling the user.
                If New CLS_Book().GetBook("eCuentaContable") Is Nothing Then
                    Return False
                End If

                Dim vBook As String = ""
                Dim vBookDoc As String = ""
                Dim vRazon As String = ""
                Dim vNombre As String = ""
                Dim vCveTipoCuenta As String = "N"
                Dim vCveCuentaPadre As String = ""
                Dim vMsg1 As String = ""

                Dim vMsg As String

                Dim bk As CLS_BookInfo
                Dim BD As CLS_Book_Document
                ' Only "C" is accepted. It selects the client book, the name and company-name
                ' fields, account type "C" and parent account "105.01"; any other value shows a
                ' message and returns False.
                Select Case TipoAlta
                    Case "C"
                        vBook = "Cliente"
                        vBookDoc = "eClient"
                        vNombre = "NombreComercial"
                        vRazon = "RazonSocial"
                        vCveTipoCuenta = "C"
                        vCveCuentaPadre = "105.01"
                    Case Else
                        MessageBox.Show("Tipo de alta debe ser CLIENTE.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return False
                End Select

                bk = New CLS_Book().GetBook(vBookDoc)
                If bk Is Nothing Then
                    MessageBox.Show("No existe el Book de: " & vBook)
                    Return False
                End If

                BD = New CLS_Book_Document(bk)
                BD.SetNumDocto(Num_Doc)
                ' The not-found message is built ahead of time and used only when the client's
                ' header has no rows.
                vMsg = String.Format("No existe el {0} con el número de documento (NUM_DOC) igual a <{1}>", vBook, Num_Doc)

                If BD.dtEnc.Rows.Count > 0 Then
                    ' ToUpper makes the comparison case-insensitive, so "True" and "true" both
                    ' pass; any other value, empty included, skips the process without a message.
                    If BD.dtEnc.Rows(0)("ValidaCtaContable").ToString.ToUpper = "TRUE" Then
                        ' The account setup is offered only when the main, foreign-currency and
                        ' complementary account fields are all blank after trimming; if any of
                        ' them is filled, nothing happens.
                        If BD.dtEnc.Rows(0)("CveCtaContable").ToString.Trim = "" And _
                            BD.dtEnc.Rows(0)("CtaMonedaExtran").ToString.Trim = "" And _
                            BD.dtEnc.Rows(0)("CtaComplementar").ToString.Trim = "" Then

                            vMsg1 = String.Format("SOLBENO: No se configuró Cuenta Contable asignada a este {0} , se le asistirá en el proceso de Alta de Cuenta Contable en el Catálogo.", vBook)
                            If MessageBox.Show(vMsg1, "", MessageBoxButtons.OK, MessageBoxIcon.Question) = Windows.Forms.DialogResult.OK Then

                                Dim XFrm As New frmCtaMayorAltaAutomatica
                                XFrm.TipoDeAlta = TipoAlta
                                XFrm.ShowDialog()

                                ' The dialog's DialogResult is read after it closes; anything
                                ' other than OK ends with the "not carried out" message.
                                If XFrm.DialogResult = Windows.Forms.DialogResult.OK Then
                                    'Inicio del proceso de Alta de Cuenta Contable
                                    Dim CtaMayorSelected As CLS_CuentaContableInfo = XFrm.CtaMayorSeleccionadaInfo
                                    Dim CuentaBAL As New CLS_CuentaContableBAL()

                                    ' The helper table of ledger accounts keyed by CveCtaContable
                                    ' is loaded before any of the creation calls below run.
                                    CuentaBAL.HelperDataTable = CuentaBAL.GetCuentasContablesExt("CveCtaContable", "")
                                    ' The filter picks out the client's own document, e.g. Num_Doc
                                    ' 42 gives "num_doc>0 and num_doc = 42".
                                    Dim BD1 As New CLS_BookDataset(vBookDoc, String.Format("num_doc>0 and num_doc = {0}", Num_Doc))
                                    Dim Mensaje As String = ""
                                    'Verificando si se eligio "Moneda Extranjera" por que existen dos cuentas contables para Darla de alta
                                    If (CtaMayorSelected.Descripcion = "Moneda Extranjera") Then
                                        Dim CtaMoned As New CLS_CuentaContableInfo()
                                        CtaMoned = CtaMayorSelected

                                        Dim CtaMonedComp As New CLS_CuentaContableInfo()
                                        ' The complementary key is the selected key plus 1000000,
                                        ' computed as a number and turned back into text, e.g.
                                        ' 1050100 gives "2050100"; a key that can't be read as a
                                        ' number throws and is caught below.
                                        Dim CveCtaComp As String = CtaMoned.CveCtaContable + 1000000 'Complemento automatico de Moneda Extranjera
                                        CtaMonedComp = CuentaBAL.GetCuentaInfo(CveCtaComp)

                                        ' The complementary account is created only if the
                                        ' dollar-account call returned a non-Nothing message;
                                        ' Mensaje then holds the result of the second call.
                                        Mensaje = CuentaBAL.SOLBENO_AltaCuenta_Automatica_Dolares(BD1, CtaMoned, Num_Doc, vNombre, vRazon, vCveTipoCuenta)
                                        If Mensaje IsNot Nothing Then
                                            Mensaje = CuentaBAL.SOLBENO_AltaCuenta_Automatica_CtaComplementaria(BD1, CtaMonedComp, Num_Doc, vNombre, vRazon, vCveTipoCuenta)
                                        End If
                                    Else
                                        ' Otherwise a single account is created under parent
                                        ' "105.01", using the selected major account.
                                        Mensaje = CuentaBAL.AltaCuenta_Automatica(BD1, CtaMayorSelected, Num_Doc, vNombre, vRazon, vCveTipoCuenta, vCveCuentaPadre)
                                    End If

                                    ' Nothing means the account couldn't be created, "-1" means
                                    ' the client already has one, and any other value means the
                                    ' account was created.
                                    If Mensaje IsNot Nothing Then
                                        If Mensaje = "-1" Then
                                            MessageBox.Show(String.Format("El {0} ya tiene cuenta contable.", vBook), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                        Else
                                            MessageBox.Show("Proceso de Alta efectuada correctamente.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                        End If

                                    Else
                                        MessageBox.Show("La Cuenta no pudo ser dada de alta; favor de dar de alta manual en el Catálogo de Cuentas.")
                                    End If

                                Else
                                    MessageBox.Show("No se llevó a cabo el Proceso.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                End If
                            Else
                                MessageBox.Show("Proceso fué cancelado.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            End If

                        End If

                        Return False
                    End If
                Else
                    MessageBox.Show(vMsg, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If

            Catch ex As Exception
                ' Any exception from the lookups, forms or account creation ends here, and the
                ' function then returns the default False.
                MessageBox.Show("Execute_CuentaContableAutomático: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Shared, so it can be called without an instance. It returns True once the form closes
        ''' and False only when an exception is reported.
        ''' </summary>
        Public Shared Function Execute_SOLBENO_CuentaContable_ClientesProductosProveed(TipoAlta As String) As Boolean
            Try
                Dim frm As New frmClientesCtaAltaAutomatica_SOLBENO()
                frm.TipoDeAlta = TipoAlta
                frm.ShowDialog()
                Return True

            Catch ex As Exception
                MessageBox.Show("Execute_CuentaContable_ClientesProductos: " & ex.Message)
            End Try
            Return False
        End Function

    End Class
End Namespace
