' Turns a batch of invoice or cancellation rows into journal entries inside the shared
' ePoliza_Dataset header table. For each row it first resolves the customer ledger account, from
' the prefactura or else from the client catalog. It then rejects rows that are already posted,
' fall outside the process period, lack a required configured account, or use an account that is
' not level 8. Rows that pass get the next folio and a set of debit and credit lines. If those
' lines do not balance, they are deleted, the folio is returned and the case is logged; otherwise
' the folio is written back to the prefactura document and to the row. Form state must be filled
' before the call: dt_eClient, dt_CatalogoCuentas, dtFacturas, MesProceso, AnioProceso, cuenta_ISH
' and cuenta_Propina.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Partial Public Class frmIntrfsDalvatixPolizasSOLDENIA
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm


#Region "Metodos"

#Region "Poliza Especial"
    ''' <summary>
    ''' Processes every row in RowsCiclo and reports each result on the row itself:
    ''' EstatusImportacion is set to True or False, and Mensaje explains why. StatusFactura "F"
    ''' posts invoices and "C" posts cancellations with the debit and credit sides mirrored. Only
    ''' those two values have their own duplicate and period checks. Any rejection uses Continue
    ''' For, so one bad row never stops the batch; only an exception does.
    ''' </summary>
    Private Sub CicloPrincipal_FacturasPolizaEspecial(ByVal StatusFactura As String,
                                                      ByVal RowsCiclo() As DataRow)
        ' The counter advances only when an entry balances and is recorded; the progress message
        ' shows the row's position in the batch.
        Dim iteraLenght As Integer = 1

        ' The Try wraps the whole loop, so an exception on any row ends processing of all
        ' remaining rows, not just that one.
        Try
            ' The special-entry configuration is loaded once per call with key "F". Both invoices
            ' and cancellations take their income, discount, IEPS and IVA accounts from this one
            ' object.
            ConfiguracionPolizaSoldeniaBAL = New SinfCore.BusinessLayer.CLS_ConfiguracionPolizaExpecialBAL()
            ConfiguracionPolizaSoldeniaInfo = ConfiguracionPolizaSoldeniaBAL.GetEntityObject("F")

            ' Rows are DataRows of the caller's table, so the status and message written here are
            ' visible to the caller after the loop.
            For Each r_eBook_Facturas As DataRow In RowsCiclo

                ' Array.IndexOf scans the array for the current row, so the number shown is its
                ' 1-based position. For example, the third of ten rows shows "3 de 10".
                SetProgramMessage(String.Format("Procesando factura {0} de {1}...", Array.IndexOf(RowsCiclo, r_eBook_Facturas) + 1, RowsCiclo.Length))
                ' DoEvents lets the form repaint the progress message while this loop runs on the
                ' UI thread.
                Application.DoEvents()

                'Prefactura -> BOOK
                If bookPrefacturas Is Nothing Then
                    ' The book is loaded from the first processed row's BookId and cached in a
                    ' form field. Every later row, and later calls, reuse that book as long as the
                    ' field is not reset.
                    Dim bookId As Integer = r_eBook_Facturas("BookId")
                    bookPrefacturas = New CoreFoundation.eBOOK.BusinessLayer.CLS_Book().GetBook(bookId)
                End If

                'Sección que va dentro del Ciclo del Libro
                'Inicio Cuenta Contable del cliente Prefactura
                Dim cveCtaContable As String = ""
                ' Calling ToString on a DBNull yields an empty string, so a null account here
                ' counts the same as a blank one.
                Dim cveCtaContablePrefactura As String = r_eBook_Facturas("CveCtaContable").ToString().Trim

                ' An account marked on the prefactura takes priority over the client catalog. A
                ' blank value or the literal "0" means no account was marked.
                If cveCtaContablePrefactura.ToString.Trim <> "" And cveCtaContablePrefactura.ToString.Trim <> "0" Then
                    cveCtaContable = cveCtaContablePrefactura
                End If

                'Inicio Cuenta Contable del cliente LibCom
                If cveCtaContable.ToString.Trim = "" Then
                    ' Reached only when the prefactura gave no usable account; the client catalog
                    ' is then searched by customer key.
                    Dim Claveclientei As String = r_eBook_Facturas("ClaveCliente")

                    ' The key is placed inside single quotes in the filter expression, and only
                    ' the first match is used.
                    Dim filaEclient() As DataRow = dt_eClient.Select("ClaveCliente = '" & Claveclientei & "'")

                    If filaEclient IsNot Nothing AndAlso filaEclient.Length > 0 Then
                        ' A missing client rejects the row. A client found with a blank account is
                        ' rejected just below, with a different message.
                        cveCtaContable = filaEclient(0)("CveCtaContable").ToString().Trim
                    Else
                        r_eBook_Facturas("EstatusImportacion") = False
                        r_eBook_Facturas("Mensaje") = "Cliente [" & Claveclientei & "] no existe en el Catálogo de Clientes"
                        Continue For
                    End If

                    If cveCtaContable = "" Then
                        r_eBook_Facturas("EstatusImportacion") = False
                        r_eBook_Facturas("Mensaje") = "RFC no tiene configurado CveCtaContable en el Catálogo de Clientes"
                        ' This form-level flag stays set after the loop so that other code can
                        ' know that at least one client lacked an account.
                        lMsjeCveCtaClienteVacia = True
                        Continue For
                    End If

                End If

                ' Invoice branch. It runs a duplicate check against the prefactura folio and the
                ' dataset, then checks the invoice date against the process period.
                If StatusFactura = "F" Then

                    Dim folioPolizaValor As String = r_eBook_Facturas("cxcFolioPoliza").ToString().Trim

                    ' Compared as strings: empty text and "0" pass as not yet posted, while a
                    ' folio such as "12" sorts after "0" and rejects the row as already posted.
                    If folioPolizaValor > "0" Then
                        r_eBook_Facturas("EstatusImportacion") = False
                        r_eBook_Facturas("Mensaje") = r_eBook_Facturas("Mensaje") & "Factura ya existe en la Póliza: " & folioPolizaValor
                        Continue For
                    Else
                        Dim folio As String = r_eBook_Facturas("FolioNumber")

                        ' Looks for an invoice entry already in the dataset with the same customer
                        ' account and reference number. NumReferencia is compared without quotes,
                        ' so FolioNumber must be numeric text for the filter to parse.
                        Dim dr_Headerr_Folio() As DataRow = ePoliza_Dataset.HeaderTable.Select("CveCtaContable = '" & cveCtaContable & "' AND NumReferencia=" & folio & " AND TipoMovimiento = 'F' AND CveBusqueda1 = 'FAC'")

                        If dr_Headerr_Folio IsNot Nothing Then
                            If dr_Headerr_Folio.Length > 0 Then
                                ' The existing entry's number, month and folio go into the
                                ' rejection message. The folio is also used to repair the
                                ' prefactura link below.
                                Dim numpolizaExistente As String = dr_Headerr_Folio(0)("NumPoliza").ToString().Trim
                                Dim mesFactura As String = dr_Headerr_Folio(0)("MesProceso").ToString().Trim
                                Dim foliopolizaExistente As String = dr_Headerr_Folio(0)("FolioPoliza").ToString().Trim

                                r_eBook_Facturas("EstatusImportacion") = False
                                r_eBook_Facturas("Mensaje") = r_eBook_Facturas("Mensaje") & "Factura ya existe en la Póliza: " & numpolizaExistente & " en el Mes: " & mesFactura & " Folio: " & foliopolizaExistente

                                ' The folio is re-read from the row and, when still empty or "0",
                                ' the prefactura is linked to the entry that already exists. A
                                ' later run then stops at the earlier string check instead of
                                ' searching the dataset again.
                                folioPolizaValor = r_eBook_Facturas("cxcFolioPoliza").ToString().Trim

                                If String.IsNullOrEmpty(folioPolizaValor) Or folioPolizaValor = "0" Then

                                    ' Opens the prefactura document in the cached book.
                                    ' SetNumDocto loads the header into dtEnc, and Save persists
                                    ' the updated folio.
                                    Dim bookDocumentPrefacturas As New CoreFoundation.eBook.BusinessLayer.CLS_Book_Document(bookPrefacturas,
                                                                                                                            _DalvatixConnectionString)

                                    bookDocumentPrefacturas.SetNumDocto(r_eBook_Facturas("NUM_DOC"))

                                    If bookDocumentPrefacturas.dtEnc.Rows.Count > 0 Then
                                        bookDocumentPrefacturas.dtEnc.Rows(0)("cxcFolioPoliza") = foliopolizaExistente
                                        bookDocumentPrefacturas.Save()
                                    End If

                                    r_eBook_Facturas("cxcFolioPoliza") = foliopolizaExistente

                                    'Hasta aquí la corrección del Folio en la Prefactura
                                End If

                                ' A duplicate is always rejected, whether or not the prefactura
                                ' link was repaired.
                                Continue For
                            End If
                        End If

                        ' The invoice date becomes the entry date when it is not earlier than the
                        ' process period. For example, with process month 5: month 5 or 7 of the
                        ' same year passes, month 2 of a later year passes, and month 3 of the
                        ' same year is rejected.
                        Dim fechaFactura As Date = r_eBook_Facturas("InvoiceDate")
                        Dim mesFac As Integer = Month(fechaFactura)
                        Dim anioFac As Integer = Year(fechaFactura)
                        If mesFac = MesProceso And anioFac = AnioProceso Then

                            ' fechaPoliza_ is a form field; it picks the year and month used for
                            ' the folio and for each movement below.
                            fechaPoliza_ = fechaFactura
                        ElseIf anioFac > AnioProceso Then

                            fechaPoliza_ = fechaFactura
                        ElseIf anioFac >= AnioProceso AndAlso
                            mesFac > MesProceso Then

                            fechaPoliza_ = fechaFactura
                        Else
                            r_eBook_Facturas("EstatusImportacion") = False
                            r_eBook_Facturas("Mensaje") = r_eBook_Facturas("Mensaje") &
                                                    "Fecha de la Factura es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" &
                                                    MesProceso & " y Anio: " & AnioProceso & " )"

                            Continue For
                        End If

                    End If
                End If

                'Después con la cveCtacontable y el folio de factura(consecutivoPoliza) se busca si ya esta registrada en la Póliza
                'Para sacar Cancelacion del cliente
                If StatusFactura = "C" Then
                    ' Cancellation branch. It mirrors the invoice branch but uses
                    ' cxcFolioPolizaCanc, the 'CAN' search key and the cancellation date.
                    Dim folioPolizaValor As String = r_eBook_Facturas("cxcFolioPolizaCanc").ToString().Trim

                    If folioPolizaValor > "0" Then
                        r_eBook_Facturas("EstatusImportacion") = False
                        r_eBook_Facturas("Mensaje") = r_eBook_Facturas("Mensaje") &
                                                  "Cancelación ya existe en la Póliza: " & folioPolizaValor
                        Continue For
                    Else
                        Dim folio As String = r_eBook_Facturas("FolioNumber")

                        ' Unlike the invoice search, this filter has no TipoMovimiento condition;
                        ' only the account, the reference and 'CAN' are matched.
                        Dim dr_Header_Folio() As DataRow = ePoliza_Dataset.HeaderTable.Select("CveCtaContable = '" & cveCtaContable & "' AND NumReferencia=" & folio & " AND CveBusqueda1 = 'CAN'")

                        If dr_Header_Folio IsNot Nothing Then
                            If dr_Header_Folio.Length > 0 Then
                                Dim numpolizaExistente As String = dr_Header_Folio(0)("NumPoliza").ToString().Trim
                                Dim mesFactura As String = dr_Header_Folio(0)("MesProceso").ToString().Trim
                                Dim foliopolizaExistente As String = dr_Header_Folio(0)("FolioPoliza").ToString().Trim

                                r_eBook_Facturas("EstatusImportacion") = False
                                r_eBook_Facturas("Mensaje") = r_eBook_Facturas("Mensaje") &
                                         "Cancelación ya existe en la Póliza: " & numpolizaExistente & " en el Mes: " & mesFactura & " Folio: " & foliopolizaExistente

                                ' Uses the value read before the search. That value is already
                                ' known to be empty or "0" at this point, so the prefactura link
                                ' is repaired whenever a duplicate is found.
                                If String.IsNullOrEmpty(folioPolizaValor) Or folioPolizaValor = "0" Then
                                    'Prefactura -> Book
                                    Dim bookDocumentPrefacturas As New CoreFoundation.eBook.BusinessLayer.CLS_Book_Document(bookPrefacturas,
                                                                                                                        _DalvatixConnectionString)

                                    bookDocumentPrefacturas.SetNumDocto(r_eBook_Facturas("NUM_DOC"))

                                    If bookDocumentPrefacturas.dtEnc.Rows.Count > 0 Then
                                        bookDocumentPrefacturas.dtEnc.Rows(0)("cxcFolioPolizaCanc") = foliopolizaExistente
                                        bookDocumentPrefacturas.Save()
                                    End If
                                    r_eBook_Facturas("cxcFolioPolizaCanc") = foliopolizaExistente
                                End If
                                'Hasta aquí la corrección del Folio en la Prefactura
                                Continue For
                            End If
                        End If

                        ' Same period rule as for invoices, applied to CancelledOn.
                        Dim fechaCancelacion As Date = r_eBook_Facturas("CancelledOn")
                        Dim mesCan As Integer = Month(fechaCancelacion)
                        Dim anioCan As Integer = Year(fechaCancelacion)
                        If mesCan = MesProceso And anioCan = AnioProceso Then

                            fechaPoliza_ = fechaCancelacion
                        ElseIf anioCan > AnioProceso Then

                            fechaPoliza_ = fechaCancelacion
                        ElseIf anioCan >= AnioProceso AndAlso
                            mesCan > MesProceso Then

                            fechaPoliza_ = fechaCancelacion
                        Else
                            r_eBook_Facturas("EstatusImportacion") = False
                            ' This message replaces any text already in Mensaje, while the invoice
                            ' version appends to it.
                            r_eBook_Facturas("Mensaje") =
                                "Fecha de la Cancelación es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" &
                                MesProceso & " y Anio: " & AnioProceso & " )"

                            Continue For
                        End If
                    End If
                End If

                ' para descuento valid ansi
                If CDbl(IIf(IsDBNull(r_eBook_Facturas("Descuento")), 0, r_eBook_Facturas("Descuento"))) <> 0 _
                    AndAlso ConfiguracionPolizaSoldeniaInfo.CuentaDescuentoPlazaGravado_cargo = "" Then

                    r_eBook_Facturas("EstatusImportacion") = False
                    r_eBook_Facturas("Mensaje") = r_eBook_Facturas("Mensaje") &
                            "La Factura tiene Descuento, no está configurada la cuenta de Descuentos en el book 'eConfigGral'."
                    Continue For
                End If

                ' Hotel tax and tip lines are posted to form-level accounts, so a non-zero amount
                ' with no account configured rejects the row before any line is inserted.
                If CDbl(IIf(IsDBNull(r_eBook_Facturas("ISHimporte")), 0, r_eBook_Facturas("ISHimporte"))) <> 0 Then
                    If cuenta_ISH Is Nothing OrElse cuenta_ISH = "" Then
                        r_eBook_Facturas("EstatusImportacion") = False
                        r_eBook_Facturas("Mensaje") = r_eBook_Facturas("Mensaje") &
                                "La Factura tiene Impuesto Sobre Hospedaje, no está configurada la cuenta de ISH en el book 'eConfigGral'."
                        Continue For
                    End If
                End If
                ' Propina is optional in the source table. The same column check guards both
                ' inserts below, so tables without it post no tip line at all.
                If dtFacturas.Columns.Contains("Propina") Then
                    If CDbl(IIf(IsDBNull(r_eBook_Facturas("Propina")), 0, r_eBook_Facturas("Propina"))) <> 0 Then
                        If cuenta_Propina Is Nothing OrElse cuenta_Propina = "" Then
                            r_eBook_Facturas("EstatusImportacion") = False
                            r_eBook_Facturas("Mensaje") = r_eBook_Facturas("Mensaje") &
                                        "La Factura tiene Propina, no está configurada la cuenta de Propina en el book 'eConfigGral'."
                            Continue For
                        End If
                    End If
                End If


                ' The customer account must exist in the chart of accounts with NivelSum 8. Any
                ' other level, or no match, rejects the row.
                Dim dr_CatalogoCuentas() As DataRow = dt_CatalogoCuentas.Select("CveCtaContable = '" & cveCtaContable & "'")
                If dr_CatalogoCuentas IsNot Nothing AndAlso dr_CatalogoCuentas.Length > 0 Then
                    ' The trimmed text is compared with the number 8, so "8" and " 8 " both pass.
                    If dr_CatalogoCuentas(0)("NivelSum").ToString().Trim = 8 Then
                    Else
                        r_eBook_Facturas("EstatusImportacion") = False
                        r_eBook_Facturas("Mensaje") = r_eBook_Facturas("Mensaje") &
                                "CveCtaContable [" & cveCtaContable & "] configurada en este cliente o marcada en Pre-Factura, no es de Nivel 8 en el Catalogo de Cuentas"
                        Continue For
                    End If
                Else
                    r_eBook_Facturas("EstatusImportacion") = False
                    r_eBook_Facturas("Mensaje") = r_eBook_Facturas("Mensaje") &
                            "CveCtaContable [" & cveCtaContable & "] configurada en este cliente o marcada en Pre-Factura, no existe en el Catalogo de Cuentas"
                    Continue For
                End If

                ' The flag is reset before this row's movements and read by the balance check, so
                ' a failed movement from an earlier row cannot discard this one.
                MovimientoFallido = False
                Dim foliop As Integer = 0
                Dim _bll As New SinfCore.BusinessLayer.CLS_ImportaPolizaBAL

                ' The folio is reserved before any line is written. If the entry is later found
                ' unbalanced, it is handed back through DescuentaFolio so the sequence does not
                ' skip a number.
                foliop = _bll.obtenSiguienteFolioPoliza(Year(fechaPoliza_), Month(fechaPoliza_), 0)
                ' The header row count before the inserts marks where this row's movements begin.
                ' The balance check uses it to ignore older rows that share the same folio.
                Dim filaInicial As Integer = ePoliza_Dataset.HeaderTable.Rows.Count

                ' Any status other than "C" posts the invoice side.
                If StatusFactura <> "C" Then

                    ' The debit lines carry TotalAPagar and Descuento. The credit lines carry
                    ' Gravable0, Gravable10+Gravable15, IepsImporte, IvaCalculado, ISHimporte and
                    ' Propina. For example,
                    ' Gravable10+Gravable15 = 1000, IVA 160, Descuento 100 and TotalAPagar 1060
                    ' give debits 1160 and credits 1160. The check further down compares exactly
                    ' these sums.
                    InsertMovimientoPoliza(TipoMovimiento.Cargo, "FAC", foliop, fechaPoliza_, cveCtaContable, "50", "FAC/" & r_eBook_Facturas("FolioSerie").ToString() & r_eBook_Facturas("FolioNumber").ToString() & " " & r_eBook_Facturas("NombreComercial").ToString(), Val(r_eBook_Facturas("TotalAPagar")), r_eBook_Facturas("FolioSerie").ToString(), r_eBook_Facturas("FolioNumber").ToString(), r_eBook_Facturas("RFC").ToString(), r_eBook_Facturas("UUID").ToString, Val(r_eBook_Facturas("TotalAPagar")))

                    ' Every movement carries the same series, number, RFC, UUID and TotalAPagar,
                    ' so all lines of one entry can be traced back to the same invoice.
                    InsertMovimientoPoliza(TipoMovimiento.Abono, "FAC", foliop, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaIngresoExento_credito, ConfiguracionPolizaSoldeniaInfo.DeptoIngresoExento_credito, "FAC/" & r_eBook_Facturas("FolioSerie").ToString() & r_eBook_Facturas("FolioNumber").ToString() & " " & r_eBook_Facturas("NombreComercial").ToString(), Val(r_eBook_Facturas("Gravable0")), r_eBook_Facturas("FolioSerie").ToString(), r_eBook_Facturas("FolioNumber").ToString(), r_eBook_Facturas("RFC").ToString(), r_eBook_Facturas("UUID").ToString, Val(r_eBook_Facturas("TotalAPagar")))

                    ' The 10 and 15 taxed bases are posted together as a single credit to the
                    ' taxed income account.
                    InsertMovimientoPoliza(TipoMovimiento.Abono, "FAC", foliop, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaIngresoGravado_credito, ConfiguracionPolizaSoldeniaInfo.DeptoIngresoGravado_credito, "FAC/" & r_eBook_Facturas("FolioSerie").ToString() & r_eBook_Facturas("FolioNumber").ToString() & " " & r_eBook_Facturas("NombreComercial").ToString(), Val(r_eBook_Facturas("Gravable10")) + Val(r_eBook_Facturas("Gravable15")), r_eBook_Facturas("FolioSerie").ToString(), r_eBook_Facturas("FolioNumber").ToString(), r_eBook_Facturas("RFC").ToString(), r_eBook_Facturas("UUID").ToString, Val(r_eBook_Facturas("TotalAPagar")))

                    'para descuento
                    InsertMovimientoPoliza(TipoMovimiento.Cargo, "FAC", foliop, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaDescuentoPlazaExento_cargo, ConfiguracionPolizaSoldeniaInfo.DeptoDescuentoPlazaExento_cargo, "DESCUENTO FAC/" & r_eBook_Facturas("FolioSerie").ToString() & r_eBook_Facturas("FolioNumber").ToString() & " " & r_eBook_Facturas("NombreComercial").ToString(), 0.0, r_eBook_Facturas("FolioSerie").ToString(), r_eBook_Facturas("FolioNumber").ToString(), r_eBook_Facturas("RFC").ToString(), r_eBook_Facturas("UUID").ToString, Val(r_eBook_Facturas("TotalAPagar")))

                    ' Only the taxed discount account receives Descuento; the exempt discount line
                    ' above is always posted with 0.0.
                    InsertMovimientoPoliza(TipoMovimiento.Cargo, "FAC", foliop, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaDescuentoPlazaGravado_cargo, ConfiguracionPolizaSoldeniaInfo.DeptoDescuentoPlazaGravado_cargo, "DESCUENTO FAC/" & r_eBook_Facturas("FolioSerie").ToString() & r_eBook_Facturas("FolioNumber").ToString() & " " & r_eBook_Facturas("NombreComercial").ToString(), Val(r_eBook_Facturas("Descuento")), r_eBook_Facturas("FolioSerie").ToString(), r_eBook_Facturas("FolioNumber").ToString(), r_eBook_Facturas("RFC").ToString(), r_eBook_Facturas("UUID").ToString, Val(r_eBook_Facturas("TotalAPagar")))

                    'IEPS
                    InsertMovimientoPoliza(TipoMovimiento.Abono, "FAC", foliop, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaIEPS_credito, ConfiguracionPolizaSoldeniaInfo.DeptoIEPS_credito, "FAC/" & r_eBook_Facturas("FolioSerie").ToString() & r_eBook_Facturas("FolioNumber").ToString() & " " & r_eBook_Facturas("NombreComercial").ToString(), Val(r_eBook_Facturas("IepsImporte")), r_eBook_Facturas("FolioSerie").ToString(), r_eBook_Facturas("FolioNumber").ToString(), r_eBook_Facturas("RFC").ToString(), r_eBook_Facturas("UUID").ToString, Val(r_eBook_Facturas("TotalAPagar")))

                    'IVA 
                    InsertMovimientoPoliza(TipoMovimiento.Abono, "FAC", foliop, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaIVA_credito, ConfiguracionPolizaSoldeniaInfo.DeptoIVA_credito, "FAC/" & r_eBook_Facturas("FolioSerie").ToString() & r_eBook_Facturas("FolioNumber").ToString() & " " & r_eBook_Facturas("NombreComercial").ToString(), Val(r_eBook_Facturas("IvaCalculado")), r_eBook_Facturas("FolioSerie").ToString(), r_eBook_Facturas("FolioNumber").ToString(), r_eBook_Facturas("RFC").ToString(), r_eBook_Facturas("UUID").ToString, Val(r_eBook_Facturas("TotalAPagar")))

                    'ISH y Propina
                    InsertMovimientoPoliza(TipoMovimiento.Abono, "FAC", foliop, fechaPoliza_, cuenta_ISH, "50", "IMPUESTO SOBRE HOSPEDAJE FAC/" & r_eBook_Facturas("FolioSerie").ToString() & r_eBook_Facturas("FolioNumber").ToString() & " " & r_eBook_Facturas("NombreComercial").ToString(), CDbl(IIf(IsDBNull(r_eBook_Facturas("ISHimporte")), 0, r_eBook_Facturas("ISHimporte"))), r_eBook_Facturas("FolioSerie").ToString(), r_eBook_Facturas("FolioNumber").ToString(), r_eBook_Facturas("RFC").ToString(), r_eBook_Facturas("UUID").ToString, Val(r_eBook_Facturas("TotalAPagar")))
                    ' A null tip is posted as 0, so with the column present a tip line is always
                    ' inserted, even with amount 0.
                    If dtFacturas.Columns.Contains("Propina") Then InsertMovimientoPoliza(TipoMovimiento.Abono, "FAC", foliop, fechaPoliza_, cuenta_Propina, "50", "PROPINA FRONT FAC/" & r_eBook_Facturas("FolioSerie").ToString() & r_eBook_Facturas("FolioNumber").ToString() & " " & r_eBook_Facturas("NombreComercial").ToString(), CDbl(IIf(IsDBNull(r_eBook_Facturas("Propina")), 0, r_eBook_Facturas("Propina"))), r_eBook_Facturas("FolioSerie").ToString(), r_eBook_Facturas("FolioNumber").ToString(), r_eBook_Facturas("RFC").ToString(), r_eBook_Facturas("UUID").ToString, Val(r_eBook_Facturas("TotalAPagar")))

                Else
                    'Para las cancelaciones
                    InsertMovimientoPoliza(TipoMovimiento.Abono, "CAN", foliop, fechaPoliza_, cveCtaContable, "50", "CANCELA FAC/" & r_eBook_Facturas("FolioSerie").ToString() & r_eBook_Facturas("FolioNumber").ToString() & " " & r_eBook_Facturas("NombreComercial").ToString(), Val(r_eBook_Facturas("TotalAPagar")), r_eBook_Facturas("FolioSerie").ToString(), r_eBook_Facturas("FolioNumber").ToString(), r_eBook_Facturas("RFC").ToString(), r_eBook_Facturas("UUID").ToString, Val(r_eBook_Facturas("TotalAPagar")))

                    ' Mirrors the invoice lines with the sides reversed: the customer receives the
                    ' credit, and income, IEPS, IVA, hotel tax and tip are debited. For the
                    ' invoice example in the earlier comment, the debits and the credits both
                    ' total 1160 again.
                    InsertMovimientoPoliza(TipoMovimiento.Cargo, "CAN", foliop, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaIngresoExento_cargo, ConfiguracionPolizaSoldeniaInfo.DeptoIngresoExento_cargo, "CANCELA FAC/" & r_eBook_Facturas("FolioSerie").ToString() & r_eBook_Facturas("FolioNumber").ToString() & " " & r_eBook_Facturas("NombreComercial").ToString(), Val(r_eBook_Facturas("Gravable0")), r_eBook_Facturas("FolioSerie").ToString(), r_eBook_Facturas("FolioNumber").ToString(), r_eBook_Facturas("RFC").ToString(), r_eBook_Facturas("UUID").ToString, Val(r_eBook_Facturas("TotalAPagar")))

                    InsertMovimientoPoliza(TipoMovimiento.Cargo, "CAN", foliop, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaIngresoGravado_cargo, ConfiguracionPolizaSoldeniaInfo.DeptoIngresoGravado_cargo, "CANCELA FAC/" & r_eBook_Facturas("FolioSerie").ToString() & r_eBook_Facturas("FolioNumber").ToString() & " " & r_eBook_Facturas("NombreComercial").ToString(), Val(r_eBook_Facturas("Gravable10")) + Val(r_eBook_Facturas("Gravable15")), r_eBook_Facturas("FolioSerie").ToString(), r_eBook_Facturas("FolioNumber").ToString(), r_eBook_Facturas("RFC").ToString(), r_eBook_Facturas("UUID").ToString, Val(r_eBook_Facturas("TotalAPagar")))

                    InsertMovimientoPoliza(TipoMovimiento.Abono, "CAN", foliop, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaDescuentoPlazaExento_credito, ConfiguracionPolizaSoldeniaInfo.DeptoDescuentoPlazaExento_credito, "CANCELA DESCUENTO FAC/" & r_eBook_Facturas("FolioSerie").ToString() & r_eBook_Facturas("FolioNumber").ToString() & " " & r_eBook_Facturas("NombreComercial").ToString(), 0.0, r_eBook_Facturas("FolioSerie").ToString(), r_eBook_Facturas("FolioNumber").ToString(), r_eBook_Facturas("RFC").ToString(), r_eBook_Facturas("UUID").ToString, Val(r_eBook_Facturas("TotalAPagar")))

                    ' Descuento is credited back to the taxed discount credit account. The
                    ' discount check above only tested the debit account, not this one.
                    InsertMovimientoPoliza(TipoMovimiento.Abono, "CAN", foliop, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaDescuentoPlazaGravado_credito, ConfiguracionPolizaSoldeniaInfo.DeptoDescuentoPlazaGravado_credito, "CANCELA DESCUENTO FAC/" & r_eBook_Facturas("FolioSerie").ToString() & r_eBook_Facturas("FolioNumber").ToString() & " " & r_eBook_Facturas("NombreComercial").ToString(), Val(r_eBook_Facturas("Descuento")), r_eBook_Facturas("FolioSerie").ToString(), r_eBook_Facturas("FolioNumber").ToString(), r_eBook_Facturas("RFC").ToString(), r_eBook_Facturas("UUID").ToString, Val(r_eBook_Facturas("TotalAPagar")))

                    InsertMovimientoPoliza(TipoMovimiento.Cargo, "CAN", foliop, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaIEPS_cargo, ConfiguracionPolizaSoldeniaInfo.DeptoIEPS_cargo, "CANCELA FAC/" & r_eBook_Facturas("FolioSerie").ToString() & r_eBook_Facturas("FolioNumber").ToString() & " " & r_eBook_Facturas("NombreComercial").ToString(), Val(r_eBook_Facturas("IepsImporte")), r_eBook_Facturas("FolioSerie").ToString(), r_eBook_Facturas("FolioNumber").ToString(), r_eBook_Facturas("RFC").ToString(), r_eBook_Facturas("UUID").ToString, Val(r_eBook_Facturas("TotalAPagar")))

                    InsertMovimientoPoliza(TipoMovimiento.Cargo, "CAN", foliop, fechaPoliza_, ConfiguracionPolizaSoldeniaInfo.CuentaIVA_cargo, ConfiguracionPolizaSoldeniaInfo.DeptoIVA_cargo, "CANCELA FAC/" & r_eBook_Facturas("FolioSerie").ToString() & r_eBook_Facturas("FolioNumber").ToString() & " " & r_eBook_Facturas("NombreComercial").ToString(), Val(r_eBook_Facturas("IvaCalculado")), r_eBook_Facturas("FolioSerie").ToString(), r_eBook_Facturas("FolioNumber").ToString(), r_eBook_Facturas("RFC").ToString(), r_eBook_Facturas("UUID").ToString, Val(r_eBook_Facturas("TotalAPagar")))

                    InsertMovimientoPoliza(TipoMovimiento.Cargo, "CAN", foliop, fechaPoliza_, cuenta_ISH, "50", "CANCELA IMPUESTO SOBRE HOSPEDAJE FAC/" & r_eBook_Facturas("FolioSerie").ToString() & r_eBook_Facturas("FolioNumber").ToString() & " " & r_eBook_Facturas("NombreComercial").ToString(), CDbl(IIf(IsDBNull(r_eBook_Facturas("ISHimporte")), 0, r_eBook_Facturas("ISHimporte"))), r_eBook_Facturas("FolioSerie").ToString(), r_eBook_Facturas("FolioNumber").ToString(), r_eBook_Facturas("RFC").ToString(), r_eBook_Facturas("UUID").ToString, Val(r_eBook_Facturas("TotalAPagar")))
                    ' Uses the same column guard and null-as-zero rule as the invoice tip line.
                    If dtFacturas.Columns.Contains("Propina") Then InsertMovimientoPoliza(TipoMovimiento.Cargo, "CAN", foliop, fechaPoliza_, cuenta_Propina, "50", "CANCELA PROPINA FRONT FAC/" & r_eBook_Facturas("FolioSerie").ToString() & r_eBook_Facturas("FolioNumber").ToString() & " " & r_eBook_Facturas("NombreComercial").ToString(), CDbl(IIf(IsDBNull(r_eBook_Facturas("Propina")), 0, r_eBook_Facturas("Propina"))), r_eBook_Facturas("FolioSerie").ToString(), r_eBook_Facturas("FolioNumber").ToString(), r_eBook_Facturas("RFC").ToString(), r_eBook_Facturas("UUID").ToString, Val(r_eBook_Facturas("TotalAPagar")))
                End If


                'Validar que las polizas importadas no estén descuadradas, el objetivo es que no hay facturas que cuadren los cargos con los abonos
                '-------------------------------------------------------------------------------
                'Validar que la poliza esté cuadrada que la suma de cargos = la suma de abonos
                '-------------------------------------------------------------------------------
                Dim dr_DetailPoliza() As DataRow
                ' This selects the header rows carrying foliop that were inserted for this row only.
                ' Rows already in the dataset with the same folio are left out of the sums.
                dr_DetailPoliza = ePoliza_Dataset.HeaderTable.Select("FolioPoliza=" & foliop)
                dr_DetailPoliza = Array.FindAll(dr_DetailPoliza, Function(fila) ePoliza_Dataset.HeaderTable.Rows.IndexOf(fila) >= filaInicial)

                ' Running totals of this row's movements only; null cargo or credito values count
                ' as 0.
                Dim SumCargos As Double = 0.0
                Dim SumAbonos As Double = 0.0

                ' Both sums are rounded to two decimals before comparing, so floating-point
                ' residue below a cent does not make an entry unbalanced.
                For Each Move As DataRow In dr_DetailPoliza
                    SumCargos += IIf(IsDBNull(Move("cargo")), 0, Move("cargo"))
                    SumAbonos += IIf(IsDBNull(Move("credito")), 0, Move("credito"))
                Next

                'Si está Descuadrada Borra la Poliza del DataSet
                If MovimientoFallido OrElse Math.Round(SumCargos, 2) <> Math.Round(SumAbonos, 2) Then
                    'Recupera la matricula, para el costo (serieMatricula)
                    Dim serieMatricula As String = _bll.ObtenSerieMatricula(Year(fechaPoliza_), Month(fechaPoliza_))
                    'Descuenta en 1 el Folio Consecutivo anterior
                    Call New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_MatriculaBAL().DescuentaFolio(serieMatricula)
                    ' Rollback of an unbalanced entry or a failed movement: every line inserted
                    ' for this row is deleted, after the reserved folio was returned above.
                    Dim kIndex As Integer
                    For kIndex = 0 To dr_DetailPoliza.Length - 1
                        dr_DetailPoliza(kIndex).Delete()
                    Next
                    ' The same text appended to the row's Mensaje is saved to the bitacora, so the
                    ' rejection stays recorded after the form closes.
                    Dim _bllBitacora As New CoreFoundation.eBook.BusinessLayer.CLS_Bitacora
                    Dim oBitacora As New CoreFoundation.eBook.EntityObjects.CLS_Bitacora_Info
                    oBitacora.LogDate = Now
                    oBitacora.LogType = 99
                    oBitacora.Message = "pólizaDescuadrada: " & r_eBook_Facturas("FolioSerie").ToString.Trim & "-" & r_eBook_Facturas("FolioNumber").ToString.Trim & " Cargos:$" & Math.Round(SumCargos, 2) & " Créditos:$" & Math.Round(SumAbonos, 2)
                    CLS_Bitacora.Save(oBitacora)

                    ' The row keeps its cxcFolioPoliza or cxcFolioPolizaCanc value, so it can be
                    ' retried on a later run.
                    r_eBook_Facturas("EstatusImportacion") = False
                    r_eBook_Facturas("Mensaje") = r_eBook_Facturas("Mensaje") &
                      "pólizaDescuadrada: " & r_eBook_Facturas("FolioSerie").ToString.Trim & "-" & r_eBook_Facturas("FolioNumber").ToString.Trim & " Cargos:$" & Math.Round(SumCargos, 2) & " Créditos:$" & Math.Round(SumAbonos, 2)
                Else
                    ' Success path: the new folio is saved into the prefactura header and copied
                    ' onto the row. A rerun then rejects this invoice at the first string check.
                    If StatusFactura = "F" Then
                        Dim bookDocumentPrefacturas As New CoreFoundation.eBook.BusinessLayer.CLS_Book_Document(bookPrefacturas,
                                                                                                                             _DalvatixConnectionString)

                        bookDocumentPrefacturas.SetNumDocto(r_eBook_Facturas("NUM_DOC"))

                        If bookDocumentPrefacturas.dtEnc.Rows.Count > 0 Then
                            bookDocumentPrefacturas.dtEnc.Rows(0)("cxcFolioPoliza") = foliop
                            bookDocumentPrefacturas.Save()
                        End If

                        r_eBook_Facturas("cxcFolioPoliza") = foliop
                    End If

                    ' Cancellations store their folio in cxcFolioPolizaCanc, so an invoice and its
                    ' cancellation can each be linked to a different entry.
                    If StatusFactura = "C" Then
                        Dim bookDocumentPrefacturas As New CoreFoundation.eBook.BusinessLayer.CLS_Book_Document(bookPrefacturas,
                                                                                        _DalvatixConnectionString)

                        bookDocumentPrefacturas.SetNumDocto(r_eBook_Facturas("NUM_DOC"))

                        If bookDocumentPrefacturas.dtEnc.Rows.Count > 0 Then
                            bookDocumentPrefacturas.dtEnc.Rows(0)("cxcFolioPolizaCanc") = foliop
                            bookDocumentPrefacturas.Save()
                        End If
                        r_eBook_Facturas("cxcFolioPolizaCanc") = foliop
                    End If

                    ' On success the message is replaced, not appended, so any earlier text on the
                    ' row is discarded.
                    r_eBook_Facturas("EstatusImportacion") = True
                    r_eBook_Facturas("Mensaje") = "<SI> Importada Folio: " & foliop
                    Application.DoEvents()
                    iteraLenght += 1
                End If
            Next
        Catch ex As Exception
            ' The error is shown once, and HasAnError is incremented so that later code can tell
            ' the batch did not finish.
            MessageBox.Show("CicloPrincipal_Facturas:" + ex.Message)
            HasAnError += 1
        End Try

    End Sub

#End Region

#End Region

End Class
