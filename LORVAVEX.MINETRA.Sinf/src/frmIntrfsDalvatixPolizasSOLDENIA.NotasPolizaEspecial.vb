' Posts each sale document row passed in as an accounting voucher ("póliza"), for invoices (status
' "F") or their cancellations (status "C"). The form must already hold ePoliza_Dataset,
' dt_eClient, dt_CatalogoCuentas, cuenta_ISH, MesProceso and AnioProceso before the cycle runs.
' For each row it checks that the document has not already been posted, that its date is not in an
' earlier period, and that the client's ledger account exists at level 8. It then takes the next
' folio and inserts the movements through InsertMovimientoPoliza. It keeps the voucher only if
' charges equal credits, writing the new folio back to the prefactura book; otherwise it rolls the
' voucher back and logs it. Each row's outcome lands in its own EstatusImportacion and Mensaje
' columns. A separate ribbon handler opens client account maintenance and re-enables the
' processing buttons.
Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.WinForms.LookUpV2
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports DevExpress.XtraBars
Imports DevExpress.XtraPrinting
Imports System.Security.Cryptography
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Columns
Imports LORVAVEX.MINETRA.eFacturasCore.Business
Imports LORVAVEX.MINETRA.eFacturasCore.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Partial Public Class frmIntrfsDalvatixPolizasSOLDENIA
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

#Region "Constantes para multitempresa"
#End Region

    ''' <summary>
    ''' StatusNotaCredito selects the branch: "F" posts an invoice, "C" posts its cancellation, and
    ''' any other value skips both duplicate and date checks, so fechaPoliza_ keeps whatever it last
    ''' held. RowsCiclo rows are updated in place.
    ''' </summary>
    Private Sub CicloPrincipal_NotasPolizaEspecial(ByVal StatusNotaCredito As String, ByVal RowsCiclo() As DataRow)
        ' Incremented once per row whose voucher balanced and was kept.
        Dim a As Integer = 0
        Dim CveCtaContable As String = ""

        ' One handler wraps the whole loop, so an exception on any row stops the remaining rows;
        ' rows already handled keep their status and their HeaderTable movements.
        Try

            SplashScreenManager1.SetWaitFormDescription("Cargando la configuración de póliza para notas...")
            ConfiguracionPolizaSoldeniaBAL = New LORVAVEX.MINETRA.SinfCore.BusinessLayer.CLS_ConfiguracionPolizaExpecialBAL()
            ' The "N" configuration supplies every account and department pair used for the
            ' movements below, except the client account and the ISH account.
            ConfiguracionPolizaSoldeniaInfo = ConfiguracionPolizaSoldeniaBAL.GetEntityObject("N")

            For Each contador As DataRow In RowsCiclo
                ' Array.IndexOf gives the zero-based position of the current row, so the third of
                ' ten rows shows "3 de 10".
                SplashScreenManager1.SetWaitFormDescription(String.Format("Procesando nota de credito {0} de {1}...", Array.IndexOf(RowsCiclo, contador) + 1, RowsCiclo.Length))
                Me.SetProgramMessage(String.Format("Procesando nota de credito {0} de {1}...", Array.IndexOf(RowsCiclo, contador) + 1, RowsCiclo.Length))
                ' Lets the wait form and status text repaint between rows while the loop holds the
                ' UI thread.
                Windows.Forms.Application.DoEvents()

                'PRIMERO LLENAR VALORES OBLIGATORIOS, CORRESPONDIENTES AL CLIENTE ( COMO CUENTA CONTABLE Y DEPARTAMENTO )

                'SEGUNDO REVISAR LA CONFIGURACIÓN PARA POLIZAS ESPECIALES
                If StatusNotaCredito = "F" Then
                    'VALIDAMOS FACTURA EN PREFACTURAS Y EN CASO POSITIVO ASIGNAMOS SU NUMERO DE POLIZA
                    Dim FolioPoliza As String = contador("cxcFolioPoliza").ToString.Trim
                    ' The folio is compared as text, so "12" sorts after "0" and counts as already
                    ' posted, while an empty value does not.
                    If FolioPoliza > "0" Then
                        contador("EstatusImportacion") = False
                        ' Appends to any existing message instead of replacing it, unlike the
                        ' duplicate-voucher branch below.
                        contador("Mensaje") = contador("Mensaje") & "Factura ya existe en la Póliza: " & FolioPoliza
                        Continue For
                    End If
                    'VALIDAMOS FACTURA EN PÓLIZAS POR SU NUMERO DE REFERENCIA Y TIPO DE MOVIMIENTO
                    Dim Referencia As String = contador("FolioNumber").ToString
                    ' The reference is placed unquoted in the filter, so it is compared as a
                    ' number against debit-type headers with search key FAC.
                    Dim PolizaConReferencia() As DataRow = ePoliza_Dataset.HeaderTable.Select("NumReferencia=" & Referencia & " AND TipoMovimiento = 'D' AND CveBusqueda1 = 'FAC'")
                    ' A match means a voucher already exists for this invoice even though the
                    ' prefactura holds no folio. The row is rejected, and the existing folio is
                    ' copied back so later runs stop at the cheaper check above.
                    If PolizaConReferencia IsNot Nothing AndAlso PolizaConReferencia.Length > 0 Then
                        Dim NumPoliza As String = PolizaConReferencia(0)("NumPoliza").ToString.Trim
                        Dim Mes As String = PolizaConReferencia(0)("MesProceso").ToString.Trim
                        Dim Folio As String = PolizaConReferencia(0)("FolioPoliza").ToString.Trim

                        contador("EstatusImportacion") = False
                        ' Overwrites Mensaje, dropping any earlier text for this row.
                        contador("Mensaje") = "Nota de Crédito ya existe en la Póliza: " & NumPoliza & " en el Mes: " & Mes & " Folio: " & Folio
                        'PRIMERO VALIDAR HA PREFACTURA, *** GARANTIZAR CLIENTE VALIDO ***, ENSEGUIDA CONSTRUIR COMPONENTES RELAVANTES SI SON NECESARIOS

                        FolioPoliza = contador("cxcFolioPoliza").ToString.Trim
                        ' The check above let this row through, so the folio here is empty, "0",
                        ' or some other text sorting at or below "0". Only the first two cases are
                        ' back-filled.
                        If String.IsNullOrEmpty(FolioPoliza) Or FolioPoliza = "0" Then
                            ' Loads the prefactura book by the row's NUM_DOC and stores the found
                            ' folio in its header, when a header row exists, before saving.
                            Dim book_Prefactura As New CLS_Book_Document(bookPrefacturas, _DalvatixConnectionString)

                            book_Prefactura.SetNumDocto(contador("NUM_DOC"))

                            If book_Prefactura.dtEnc.Rows.Count > 0 Then
                                book_Prefactura.dtEnc.Rows(0)("cxcFolioPoliza") = Folio
                                book_Prefactura.Save()
                            End If

                            ' Keeps the grid row in step with the book even when no header row was
                            ' found.
                            contador("cxcFolioPoliza") = Folio

                        End If
                        Continue For
                    End If

                    ' A DBNull InvoiceDate cannot convert to Date, so such a row raises an
                    ' exception that ends the whole loop through the outer handler.
                    Dim dtFactura As Date = contador("InvoiceDate")
                    Dim mesF As Integer = Month(dtFactura)
                    Dim anioF As Integer = Year(dtFactura)
                    ' Accepts the process period or any later one. With process month 3, an
                    ' invoice in month 3 or 5 of the same year, or in any month of a later year,
                    ' sets fechaPoliza_, while month 2 of the same year is rejected.
                    If mesF = MesProceso And anioF = AnioProceso Then
                        ' fechaPoliza_ is a form field that fixes the folio period, the movement
                        ' dates and the balance query for this row.
                        fechaPoliza_ = dtFactura
                    ElseIf anioF > AnioProceso OrElse anioF >= AnioProceso AndAlso mesF > MesProceso Then
                        fechaPoliza_ = dtFactura
                    Else
                        contador("EstatusImportacion") = False
                        contador("Mensaje") = contador("Mensaje") & _
                        "Fecha de la Factura es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" & MesProceso & " y Anio: " & AnioProceso & " )"
                        Continue For
                    End If
                End If
                If StatusNotaCredito = "C" Then
                    'VALIDAMOS FACTURA EN PREFACTURAS Y EN CASO POSITIVO ASIGNAMOS SU NUMERO DE POLIZA
                    Dim FolioPoliza As String = contador("cxcFolioPolizaCanc").ToString.Trim
                    ' Same text comparison as for invoices, but on the cancellation folio column.
                    If FolioPoliza > "0" Then
                        contador("EstatusImportacion") = False
                        contador("Mensaje") = "Cancelación ya existe en la Póliza: " & FolioPoliza
                        Continue For
                    End If
                    'VALIDAR QUE NO EXISTA EL DOCUMENTO EN PÓLIZAS
                    Dim Referencia As String = contador("FolioNumber").ToString
                    ' Looks for a debit-type header with search key CAN carrying this document
                    ' number, so an invoice voucher (FAC) for the same number does not block the
                    ' cancellation.
                    Dim PolizaConReferencia() As DataRow = ePoliza_Dataset.HeaderTable.Select("NumReferencia=" & Referencia & " AND CveBusqueda1 = 'CAN' AND TipoMovimiento = 'D'")
                    If PolizaConReferencia IsNot Nothing AndAlso PolizaConReferencia.Length > 0 Then
                        Dim NumPoliza As String = PolizaConReferencia(0)("NumPoliza").ToString.Trim
                        Dim Mes As String = PolizaConReferencia(0)("MesProceso").ToString.Trim
                        Dim Folio As String = PolizaConReferencia(0)("FolioPoliza").ToString.Trim

                        contador("EstatusImportacion") = False
                        contador("Mensaje") = "Cancelación ya existe en la Póliza: " & NumPoliza & " en el Mes: " & Mes & " Folio: " & Folio

                        'PRIMERO VALIDAR HA PREFACTURA, *** GARANTIZAR CLIENTE VALIDO ***, ENSEGUIDA CONSTRUIR COMPONENTES RELAVANTES SI SON NECESARIOS
                        If String.IsNullOrEmpty(FolioPoliza) Or FolioPoliza = "0" Then
                            Dim book_Prefactura As New CLS_Book_Document(bookPrefacturas, _DalvatixConnectionString)

                            book_Prefactura.SetNumDocto(contador("NUM_DOC"))

                            If book_Prefactura.dtEnc.Rows.Count > 0 Then
                                ' Only the cancellation folio column is written, so the invoice
                                ' folio stays as it was.
                                book_Prefactura.dtEnc.Rows(0)("cxcFolioPolizaCanc") = Folio
                                book_Prefactura.Save()
                            End If

                            contador("cxcFolioPolizaCanc") = Folio

                        End If
                        Continue For
                    End If
                    ' Dates the cancellation voucher by CancelledOn, not by the invoice date,
                    ' using the same period rule as for invoices.
                    Dim dtFechaCancelacion As Date = contador("CancelledOn")
                    Dim mesF As Integer = Month(dtFechaCancelacion)
                    Dim anioF As Integer = Year(dtFechaCancelacion)
                    If mesF = MesProceso And anioF = AnioProceso Then
                        fechaPoliza_ = dtFechaCancelacion
                    ElseIf anioF > AnioProceso OrElse anioF >= AnioProceso AndAlso mesF > MesProceso Then
                        fechaPoliza_ = dtFechaCancelacion
                    Else
                        contador("EstatusImportacion") = False
                        contador("Mensaje") = "Fecha de la Cancelación es de otro periodo a Mes y Anio Proceso del Sistema " _
                        & "( Mes:" & MesProceso & " y Anio: " & AnioProceso & " )"
                        Continue For
                    End If
                End If

                ' A DBNull hospitality-tax amount counts as zero. Only a nonzero amount requires
                ' cuenta_ISH, so invoices without the tax pass even when the account is not
                ' configured.
                If CDbl(IIf(IsDBNull(contador("ISHimporte")) = True, 0, contador("ISHimporte"))) <> 0 Then
                    If cuenta_ISH = "" Then
                        contador("EstatusImportacion") = False
                        contador("Mensaje") = "La Factura tiene Impuesto Sobre Hospedaje, no está configurada la cuenta de ISH en el book 'eConfigGral'."
                        Continue For
                    End If
                End If

                Dim dtRows_cliente As DataRow()
                Dim cliente As String = contador("ClaveCliente").ToString
                ' Reset for each row so a previous client's account cannot carry over when this
                ' client is not found.
                CveCtaContable = ""
                ' The client key is quoted in the filter and only the first match is used.
                dtRows_cliente = dt_eClient.Select("ClaveCliente = '" & cliente & "'")
                If dtRows_cliente IsNot Nothing AndAlso dtRows_cliente.Length > 0 Then
                    CveCtaContable = dtRows_cliente(0)("CveCtaContable").ToString.Trim
                End If

                ' The row gets no Continue For here, but the Else below is skipped, so nothing is
                ' posted. The form-level flag records that at least one client lacked an account.
                If CveCtaContable = "" Then
                    contador("EstatusImportacion") = False
                    contador("Mensaje") = String.Format("Cliente [{0}] no tiene configurado CveCtaContable en el Catálogo de Clientes", cliente)
                    lMsjeCveCtaClienteVacia = True
                Else
                    'VALIDAMOS QUE CVECTACONTABLE EXISTA EN EL CATALOGO DE CUENTAS Y QUE SEA DE NIVEL 8
                    Dim dtRows_CatalogoCuentas As DataRow()
                    dtRows_CatalogoCuentas = dt_CatalogoCuentas.Select("CveCtaContable = '" & CveCtaContable & "'")
                    If dtRows_CatalogoCuentas IsNot Nothing AndAlso dtRows_CatalogoCuentas.Length > 0 Then
                        ' The trimmed text is compared to the integer 8 by late conversion. "8"
                        ' passes, any other number rejects the row, and a non-numeric value raises
                        ' an exception that stops the loop.
                        If dtRows_CatalogoCuentas(0)("NivelSum").ToString.Trim <> 8 Then
                            contador("EstatusImportacion") = False
                            contador("Mensaje") = "[Cuenta Contable] configurada en este cliente, no es de Nivel 8 en el Catalogo de Cuentas"
                            Continue For
                        End If
                    Else
                        contador("EstatusImportacion") = False
                        contador("Mensaje") = "[Cuenta Contable] configurada en este cliente, no existe en el Catalogo de Cuentas"
                        Continue For
                    End If

                    'CONSTRUIR POLIZA ENCABEZADO
                    MovimientoFallido = False
                    ' An integer distinct from the text FolioPoliza used in the status checks
                    ' above, and the one written back to the books on success.
                    Dim FolioPoliza As Integer = 0
                    Dim bookPolizas As LORVAVEX.MINETRA.SinfCore.BusinessLayer.CLS_ImportaPolizaBAL = New LORVAVEX.MINETRA.SinfCore.BusinessLayer.CLS_ImportaPolizaBAL
                    ' The folio is taken for the year and month of fechaPoliza_, so a later-period
                    ' document gets a folio from its own period.
                    FolioPoliza = bookPolizas.obtenSiguienteFolioPoliza(Year(fechaPoliza_), Month(fechaPoliza_), 0)

                    'SI  ES FACTURA NUEVA O NOTA DE CREDITO
                    If StatusNotaCredito <> "C" Then
                        'EL ENCABEZADO DE LA POLIZA LLEVA ABONO A CLIENTES
                        InsertMovimientoPoliza(TipoMovimiento.Abono, "FAC", FolioPoliza, fechaPoliza_, CveCtaContable, "50", _
                                               String.Format("FAC/{0}{1} {2}", contador("FolioSerie").ToString, _
                                               contador("FolioNumber").ToString, contador("NombreComercial").ToString), _
                                               Val(contador("TotalAPagar")), contador("FolioSerie").ToString, contador("FolioNumber").ToString, _
                                               contador("RFC").ToString, contador("UUID").ToString, Val(contador("TotalAPagar")))

                        ' For any status other than "C", the client account is credited with
                        ' TotalAPagar. Exempt income (Gravable0), taxed income (Gravable10 plus
                        ' Gravable15), IEPS, ISH and IVA are charged, and the taxed discount is
                        ' credited with Descuento. The voucher balances when TotalAPagar plus
                        ' Descuento equals the sum of charges. For example, Gravable10 100, IVA
                        ' 16, everything else 0 and TotalAPagar 116 gives 116 on both sides.
                        InsertMovimientoPoliza(TipoMovimiento.Cargo, "FAC", FolioPoliza, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaIngresoExento_cargo, ConfiguracionPolizaSoldeniaInfo.DeptoIngresoExento_cargo, _
                                               String.Format("FAC/{0}{1} {2}", contador("FolioSerie").ToString, _
                                               contador("FolioNumber").ToString, contador("NombreComercial").ToString), _
                                               Val(contador("Gravable0")), contador("FolioSerie").ToString, contador("FolioNumber").ToString, _
                                               contador("RFC").ToString, contador("UUID").ToString, Val(contador("TotalAPagar")))

                        InsertMovimientoPoliza(TipoMovimiento.Cargo, "FAC", FolioPoliza, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaIngresoGravado_cargo, ConfiguracionPolizaSoldeniaInfo.DeptoIngresoGravado_cargo, _
                                               String.Format("FAC/{0}{1} {2}", contador("FolioSerie").ToString, _
                                               contador("FolioNumber").ToString, contador("NombreComercial").ToString), _
                                               Val(contador("Gravable10")) + Val(contador("Gravable15")), contador("FolioSerie").ToString, contador("FolioNumber").ToString, _
                                               contador("RFC").ToString, contador("UUID").ToString, Val(contador("TotalAPagar")))

                        'CREDITOS AL INGRESO -----------------------------------V
                        InsertMovimientoPoliza(TipoMovimiento.Abono, "FAC", FolioPoliza, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaDescuentoPlazaExento_credito, ConfiguracionPolizaSoldeniaInfo.DeptoDescuentoPlazaExento_credito, _
                                               String.Format("DESCUENTO FAC/{0}{1} {2}", contador("FolioSerie").ToString, _
                                               contador("FolioNumber").ToString, contador("NombreComercial").ToString), _
                                               0, contador("FolioSerie").ToString, contador("FolioNumber").ToString, _
                                               contador("RFC").ToString, contador("UUID").ToString, Val(contador("TotalAPagar")))
                        'y las de 138
                        InsertMovimientoPoliza(TipoMovimiento.Abono, "FAC", FolioPoliza, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaDescuentoPlazaGravado_credito, ConfiguracionPolizaSoldeniaInfo.DeptoDescuentoPlazaGravado_credito, _
                                               String.Format("DESCUENTO FAC/{0}{1} {2}", contador("FolioSerie").ToString, _
                                               contador("FolioNumber").ToString, contador("NombreComercial").ToString), _
                                               Val(contador("Descuento")), contador("FolioSerie").ToString, contador("FolioNumber").ToString, _
                                               contador("RFC").ToString, contador("UUID").ToString, Val(contador("TotalAPagar")))

                        'CARGOS---------------------------------------------------V
                        InsertMovimientoPoliza(TipoMovimiento.Cargo, "FAC", FolioPoliza, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaIEPS_cargo, ConfiguracionPolizaSoldeniaInfo.DeptoIEPS_cargo, _
                                               String.Format("FAC/{0}{1} {2}", contador("FolioSerie").ToString, _
                                               contador("FolioNumber").ToString, contador("NombreComercial").ToString), _
                                               Val(contador("IepsImporte")), contador("FolioSerie").ToString, contador("FolioNumber").ToString, _
                                               contador("RFC").ToString, contador("UUID").ToString, Val(contador("TotalAPagar")))


                        ' The ISH account comes from the form field cuenta_ISH rather than the "N"
                        ' configuration, and it uses department "50" like the client line.
                        InsertMovimientoPoliza(TipoMovimiento.Cargo, "FAC", FolioPoliza, fechaPoliza_, cuenta_ISH, "50", _
                                               String.Format("IMPUESTO SOBRE HOSPEDAJE FAC/{0}{1} {2}", contador("FolioSerie").ToString, _
                                               contador("FolioNumber").ToString, contador("NombreComercial").ToString), _
                                               CDbl(IIf(IsDBNull(contador("ISHimporte")), 0, contador("ISHimporte"))), contador("FolioSerie").ToString, contador("FolioNumber").ToString, _
                                               contador("RFC").ToString, contador("UUID").ToString, Val(contador("TotalAPagar")))

                        InsertMovimientoPoliza(TipoMovimiento.Cargo, "FAC", FolioPoliza, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaIVA_cargo, ConfiguracionPolizaSoldeniaInfo.DeptoIVA_cargo, _
                                               String.Format("FAC/{0}{1} {2}", contador("FolioSerie").ToString, _
                                               contador("FolioNumber").ToString, contador("NombreComercial").ToString), _
                                               Val(contador("IvaCalculado")), contador("FolioSerie").ToString, contador("FolioNumber").ToString, _
                                               contador("RFC").ToString, contador("UUID").ToString, Val(contador("TotalAPagar")))
                    Else 'SI LA FACTURA ES CANCELADA
                        'LLENAR NOTA  DE CREDITO CON  SUS CARGOS
                        'LA CUENTA DE CXC ABONA  A SUS MISMAS LINEAS EN EL CARGO TENIA CARGOS, QUEDAN CANCELADOS


                        'EL ENCABEZADO DE LA POLIZA QUEDA CARGO A CXC PARA ANULAR LO DE LA FACTURA CON SU ABONO RESPECTIVO
                        InsertMovimientoPoliza(TipoMovimiento.Cargo, "CAN", FolioPoliza, fechaPoliza_, CveCtaContable, "50", _
                                               String.Format("CANCELA FAC/{0}{1} {2}", contador("FolioSerie").ToString, _
                                               contador("FolioNumber").ToString, contador("NombreComercial").ToString), _
                                               Val(contador("TotalAPagar")), contador("FolioSerie").ToString, contador("FolioNumber").ToString, _
                                               contador("RFC").ToString, contador("UUID").ToString, Val(contador("TotalAPagar")))


                        'CARGOS AL INGRESO-------------------V  IGUAL
                        InsertMovimientoPoliza(TipoMovimiento.Abono, "CAN", FolioPoliza, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaIngresoExento_credito, ConfiguracionPolizaSoldeniaInfo.DeptoIngresoExento_credito, _
                                                String.Format("CANCELA FAC/{0}{1} {2}", contador("FolioSerie").ToString, _
                                                contador("FolioNumber").ToString, contador("NombreComercial").ToString), _
                                                Val(contador("Gravable0")), contador("FolioSerie").ToString, contador("FolioNumber").ToString, _
                                                contador("RFC").ToString, contador("UUID").ToString, Val(contador("TotalAPagar")))

                        'y las de 138 EN EL HABER DE LAS NOTA DE CREDITO(es cargo de 138 y 115 de INC registradas en factura para contrarrestrar)
                        InsertMovimientoPoliza(TipoMovimiento.Abono, "CAN", FolioPoliza, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaIngresoGravado_credito, ConfiguracionPolizaSoldeniaInfo.DeptoIngresoGravado_credito, _
                                                String.Format("CANCELA FAC/{0}{1} {2}", contador("FolioSerie").ToString, _
                                                contador("FolioNumber").ToString, contador("NombreComercial").ToString), _
                                                Val(contador("Gravable10")) + Val(contador("Gravable15")), contador("FolioSerie").ToString, contador("FolioNumber").ToString, _
                                                contador("RFC").ToString, contador("UUID").ToString, Val(contador("TotalAPagar")))

                        'CARGOS AL INGRESO-------------------V
                        InsertMovimientoPoliza(TipoMovimiento.Cargo, "CAN", FolioPoliza, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaDescuentoPlazaExento_cargo, ConfiguracionPolizaSoldeniaInfo.DeptoDescuentoPlazaExento_cargo, _
                                                String.Format("CANCELA DESCUENTO FAC/{0}{1} {2}", contador("FolioSerie").ToString, _
                                                contador("FolioNumber").ToString, contador("NombreComercial").ToString), _
                                                0, contador("FolioSerie").ToString, contador("FolioNumber").ToString, _
                                                contador("RFC").ToString, contador("UUID").ToString, Val(contador("TotalAPagar")))
                        'y las de 138
                        InsertMovimientoPoliza(TipoMovimiento.Cargo, "CAN", FolioPoliza, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaDescuentoPlazaGravado_cargo, ConfiguracionPolizaSoldeniaInfo.DeptoDescuentoPlazaGravado_cargo, _
                                                String.Format("CANCELA DESCUENTO FAC/{0}{1} {2}", contador("FolioSerie").ToString, _
                                                contador("FolioNumber").ToString, contador("NombreComercial").ToString), _
                                                Val(contador("Descuento")), contador("FolioSerie").ToString, contador("FolioNumber").ToString, _
                                                contador("RFC").ToString, contador("UUID").ToString, Val(contador("TotalAPagar")))

                        ' In the "C" branch every account takes the opposite side of the invoice
                        ' voucher. The client account is charged TotalAPagar and Descuento is
                        ' charged, while income, IEPS, IVA and ISH are credited, so the same
                        ' amounts that balanced the invoice balance its cancellation.
                        InsertMovimientoPoliza(TipoMovimiento.Abono, "CAN", FolioPoliza, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaIEPS_credito, ConfiguracionPolizaSoldeniaInfo.DeptoIEPS_credito, _
                                               String.Format("CANCELA FAC/{0}{1} {2}", contador("FolioSerie").ToString, _
                                               contador("FolioNumber").ToString, contador("NombreComercial").ToString), _
                                               Val(contador("IepsImporte")), contador("FolioSerie").ToString, contador("FolioNumber").ToString, _
                                               contador("RFC").ToString, contador("UUID").ToString, Val(contador("TotalAPagar")))

                        InsertMovimientoPoliza(TipoMovimiento.Abono, "CAN", FolioPoliza, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaIVA_credito, ConfiguracionPolizaSoldeniaInfo.DeptoIVA_credito, _
                                               String.Format("CANCELA FAC/{0}{1} {2}", contador("FolioSerie").ToString, _
                                               contador("FolioNumber").ToString, contador("NombreComercial").ToString), _
                                               Val(contador("IvaCalculado")), contador("FolioSerie").ToString, contador("FolioNumber").ToString, _
                                               contador("RFC").ToString, contador("UUID").ToString, Val(contador("TotalAPagar")))

                        InsertMovimientoPoliza(TipoMovimiento.Abono, "CAN", FolioPoliza, fechaPoliza_, cuenta_ISH, "50", _
                                               String.Format("CANCELA IMPUESTO SOBRE HOSPEDAJE FAC/{0}{1} {2}", contador("FolioSerie").ToString, _
                                               contador("FolioNumber").ToString, contador("NombreComercial").ToString), _
                                               CDbl(IIf(IsDBNull(contador("ISHimporte")), 0, contador("ISHimporte"))), contador("FolioSerie").ToString, contador("FolioNumber").ToString, _
                                               contador("RFC").ToString, contador("UUID").ToString, Val(contador("TotalAPagar")))

                    End If
                    ' Sums the cargo and credito columns of every HeaderTable row with this folio
                    ' and period, so the check covers all the movements the inserts above left
                    ' there for this voucher.
                    Dim rowsMovimientosF As DataRow() = ePoliza_Dataset.HeaderTable.Select("FolioPoliza=" & FolioPoliza & " AND MesProceso=" & Month(fechaPoliza_) & " AND AnioProceso=" & Year(fechaPoliza_))
                    Dim SumacargosE As Double = 0
                    Dim SumaAbonosE As Double = 0
                    For m As Integer = 0 To rowsMovimientosF.Length - 1 Step 1
                        ' DBNull amounts count as zero. IIf returns Object, which is added to the
                        ' Double through late binding.
                        SumacargosE += IIf(IsDBNull(rowsMovimientosF(m)("cargo")) = True, 0, rowsMovimientosF(m)("cargo"))
                        SumaAbonosE += IIf(IsDBNull(rowsMovimientosF(m)("credito")) = True, 0, rowsMovimientosF(m)("credito"))
                    Next
                    ' Both sides are rounded to cents before comparing, so differences below half
                    ' a cent do not reject the voucher. A failed insert rejects it regardless of
                    ' the totals.
                    If MovimientoFallido OrElse Math.Round(SumacargosE, 2) <> Math.Round(SumaAbonosE, 2) Then
                        ' The series is derived from the voucher's own year and month, and its
                        ' folio is handed back through DescuentaFolio before the movement rows are
                        ' removed.
                        Dim SerieMatricula__ As String = bookPolizas.ObtenSerieMatricula(Year(fechaPoliza_), Month(fechaPoliza_))
                        Dim MatriculaBAL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_MatriculaBAL
                        MatriculaBAL.DescuentaFolio(SerieMatricula__)

                        For m As Integer = 0 To rowsMovimientosF.Length - 1 Step 1
                            ' Select returned a separate array, so deleting rows while iterating
                            ' over it does not skip any of them.
                            rowsMovimientosF(m).Delete()
                        Next
                        Dim bitacoraBAL As New CLS_Bitacora
                        Dim bitacoraInfo As New CLS_Bitacora_Info
                        bitacoraInfo.LogDate = Now
                        bitacoraInfo.LogType = 99
                        ' The log entry records the document and both rounded totals, for example
                        ' "pólizaDescuadrada: A-15 Cargos:$116 Créditos:$100".
                        bitacoraInfo.Message = "pólizaDescuadrada: " & contador("FolioSerie").ToString.Trim & "-" & contador("FolioNumber").ToString.Trim & " Cargos:$" & Math.Round(SumacargosE, 2) & " Créditos:$" & Math.Round(SumaAbonosE, 2)
                        bitacoraBAL.Save(bitacoraInfo)

                        contador("EstatusImportacion") = False
                        ' Appends the same text to the row's message so the grid shows why it was
                        ' rejected.
                        contador("Mensaje") = contador("Mensaje") & "pólizaDescuadrada: " & contador("FolioSerie").ToString.Trim & "-" & contador("FolioNumber").ToString.Trim & " Cargos:$" & Math.Round(SumacargosE, 2) & " Créditos:$" & Math.Round(SumaAbonosE, 2)

                    Else
                        'Actualizar book de prefacturas
                        If StatusNotaCredito = "F" Then
                            Dim book_Prefactura As New CLS_Book_Document(bookPrefacturas, _DalvatixConnectionString)
                            book_Prefactura.SetNumDocto(contador("Num_Doc"))

                            If book_Prefactura.dtEnc.Rows.Count > 0 Then
                                book_Prefactura.dtEnc.Rows(0)("cxcFolioPoliza") = FolioPoliza
                                book_Prefactura.Save()
                            End If

                            contador("cxcFolioPoliza") = FolioPoliza
                        End If
                        ' Same write-back for cancellations, into the cancellation folio column
                        ' that the "C" duplicate check reads.
                        If StatusNotaCredito = "C" Then
                            Dim book_Prefactura As New CLS_Book_Document(bookPrefacturas, _DalvatixConnectionString)
                            book_Prefactura.SetNumDocto(contador("Num_Doc"))

                            If book_Prefactura.dtEnc.Rows.Count > 0 Then
                                book_Prefactura.dtEnc.Rows(0)("cxcFolioPolizaCanc") = FolioPoliza
                                book_Prefactura.Save()
                            End If

                            contador("cxcFolioPolizaCanc") = FolioPoliza
                        End If
                        ' A row with a status other than "F" or "C" still reaches this point, but
                        ' no prefactura folio is written for it.
                        contador("EstatusImportacion") = True
                        contador("Mensaje") = "<SI> Importada Folio: " & FolioPoliza

                        a += 1
                        Windows.Forms.Application.DoEvents()
                    End If
                End If
            Next contador

        Catch ex As Exception
            ' The message names the routine so the failing step can be located. Rows after the
            ' failing one are left unprocessed.
            System.Windows.Forms.MessageBox.Show("CicloPrincipal_Notas:" & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Runs the client ledger-account maintenance option with "C", then enables the view and
    ''' process buttons; if the option throws, the buttons stay as they were.
    ''' </summary>
    Private Sub btnAltaCuentaClientes_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAltaCuentaClientes.ItemClick
        Try
            LORVAVEX.MINETRA.Sinf.Classes.CLS_MenuOption.Execute_CuentaContable_ClientesProductosProveed("C")

            Me.btnViewInvoices.Enabled = True
            Me.btnViewCancelInvoices.Enabled = True
            Me.btnProcess.Enabled = True
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show("btnAltaCuentaClientes_ItemClick: " & ex.Message)
        End Try
    End Sub

End Class
