' Turns pending invoice rows, or their cancellations, into accounting entries (pólizas) in
' ePoliza_Dataset, and checks the concept lines of an invoice against the product and account
' catalogs. CicloPrincipal_Facturas takes each row through a fixed order of steps. It checks the
' customer account, the period, the configured accounts and the catalog level. It then writes the
' charge, IVA and product credit lines under a new folio and adds an auxiliary entry under a
' second folio. It keeps the result only if charges equal credits. The methods share form-level
' state: Book_PreFacturas, dtFacturasDetalles, fechaPoliza_, the catalog tables and the configured
' account codes. Each row's result is written back into its own EstatusImportacion and Mensaje
' columns.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.DataUtilities
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.WinForms.Utilities
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports DevExpress.XtraEditors
Imports LORVAVEX.MINETRA.eFacturasWinForms.BusinessLayer

Partial Public Class frmIntrfsDalvatixPolizasALDEVIA
   Inherits eBookGeneralRibbonForm

   ''' <summary>
   ''' StatusFactura "F" posts invoices and "C" posts their cancellations. A row that fails a check
   ''' gets EstatusImportacion False and a reason in Mensaje, and the loop moves to the next row. A
   ''' row that posts and balances is stamped with its folio.
   ''' </summary>
   Private Sub CicloPrincipal_Facturas(ByVal StatusFactura As String, ByVal RowsCiclo() As DataRow)
      Try

         ' ct advances only after an entry is written; the progress message shows the row's
         ' position in the batch.
         Dim ct = 1
         For Each dr As DataRow In RowsCiclo
            ' Array.IndexOf finds the row's position by searching the array, so the count shown is
            ' 1-based.
            SetProgramMessage(String.Format("Procesando factura {0} de {1}...", Array.IndexOf(RowsCiclo, dr) + 1, RowsCiclo.Length))
            ' Lets the form repaint and show the progress message during a long batch.
            System.Windows.Forms.Application.DoEvents()

            ' The book is loaded from the first row's BookId, and again, with its detail rows, for a
            ' row of another series: the pending list gathers the invoices of every series.
            If Book_PreFacturas Is Nothing OrElse (dr.Table.Columns.Contains("BookId") AndAlso Book_PreFacturas.Id <> CInt(dr("BookId"))) Then
               Dim idbook = CInt(dr("BookId"))
               Book_PreFacturas = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book().GetBook(idbook)
               carga_dtFacturasDetalles(idbook)
            End If
            Dim cveCtaCte = ""
            Dim cctacte = dr("CveCtaContable").ToString.Trim
            ' The row's own account is used unless it is blank or "0"; in either of those cases
            ' the customer catalog is searched by RFC.
            If Not cctacte.ToString.Trim = "" And Not cctacte.ToString.Trim = "0" Then
               cveCtaCte = cctacte
            End If
            If cveCtaCte.ToString.Trim = "" Then
               Dim rfc As String = dr("RFC")
               ' Only the first customer row that matches the RFC is used.
               Dim rcf = dt_eClient.Select("RFC = '" & rfc & "'")
               If Not rcf Is Nothing AndAlso rcf.Length > 0 Then
                  cveCtaCte = rcf(0).Item("CveCtaContable").ToString.Trim
               Else
                  dr("EstatusImportacion") = False
                  dr("Mensaje") = "RFC [" & rfc & "] no existe en el Catálogo de Clientes"
                  Continue For
               End If
               If cveCtaCte = "" Then
                  dr("EstatusImportacion") = False
                  dr("Mensaje") = "RFC no tiene configurado CveCtaContable en el Catálogo de Clientes"
                  ' Raises a form-level flag in addition to the per-row message.
                  lMsjeCveCtaClienteVacia = True
                  Continue For
               End If

            End If

            ' An invoice that already has a folio is skipped. Otherwise its date sets
            ' fechaPoliza_, which later chooses the folio sequence and the period filters.
            If StatusFactura = "F" Then
               Dim cxcFolioPoliza As String = dr("cxcFolioPoliza").ToString.Trim
               ' This compares strings, not numbers: "12" > "0" is true, while an empty string or
               ' "0" is not, so only those two values let the invoice continue.
               If cxcFolioPoliza > "0" Then
                  dr("EstatusImportacion") = False
                  dr("Mensaje") = dr("Mensaje") & "Factura ya existe en la Póliza: " & cxcFolioPoliza
                  Continue For
               Else
                  Dim fechaFactura As Date = CDate(dr("InvoiceDate"))
                  Dim mesFacturaOrig As Integer = DateAndTime.Month(fechaFactura)
                  Dim anioFacturaOrig As Integer = DateAndTime.Year(fechaFactura)
                  If Not mesFacturaOrig = MesProceso Or Not anioFacturaOrig = AnioProceso Then
                     ' This accepts only a period after the process period. Take a process period
                     ' of month 5 of year Y. An invoice in month 7 of Y passes the first clause,
                     ' and one in month 2 of Y+1 passes the second. Month 7 of Y-1 fails both and
                     ' is rejected.
                     If (mesFacturaOrig > MesProceso And anioFacturaOrig >= AnioProceso) Or anioFacturaOrig > AnioProceso Then
                        'primer condición
                        fechaPoliza_ = fechaFactura
                     Else
                        dr("EstatusImportacion") = False
                        dr("Mensaje") = dr("Mensaje") & "Fecha de la Factura es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" & MesProceso & " y Anio: " & AnioProceso & " )"
                        Continue For
                     End If
                  Else
                     ' An invoice in the process period is dated on the first day of that month at
                     ' noon, not on its own day.
                     fechaPoliza_ = New Date(AnioProceso, MesProceso, 1, 12, 0, 0)
                  End If
               End If
            End If

            If StatusFactura = "C" Then
               Dim cxcFolioPolizaCanc As String = dr("cxcFolioPolizaCanc").ToString.Trim
               ' Same string comparison as for invoices, applied to the cancellation folio.
               If cxcFolioPolizaCanc > "0" Then
                  dr("EstatusImportacion") = False
                  dr("Mensaje") = dr("Mensaje") & "Cancelación ya existe en la Póliza: " & cxcFolioPolizaCanc
                  Continue For
               Else
                  ' A row with no cancellation date is skipped silently, and its status and
                  ' message are left as they were.
                  If IsDBNull(dr("CancelledOn")) Then
                     Continue For
                  End If

                  Dim fechaCancela As Date = CDate(dr("CancelledOn"))
                  Dim mesFacturaOrig As Integer = DateAndTime.Month(fechaCancela)
                  Dim anioFacturaOrig As Integer = DateAndTime.Year(fechaCancela)
                  If Not mesFacturaOrig = MesProceso Or Not anioFacturaOrig = AnioProceso Then
                     If (mesFacturaOrig > MesProceso And anioFacturaOrig >= AnioProceso) Or anioFacturaOrig > AnioProceso Then
                        'segunda condición
                        fechaPoliza_ = fechaCancela
                     Else
                        dr("EstatusImportacion") = False
                        ' Unlike the other checks, this message replaces Mensaje instead of
                        ' appending to it.
                        dr("Mensaje") = "Fecha de la Cancelación es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" & MesProceso & " y Anio: " & AnioProceso & " )"
                        Continue For
                     End If
                  Else
                     fechaPoliza_ = New Date(AnioProceso, MesProceso, 1, 12, 0, 0)
                  End If
               End If
            End If

            ' A null discount counts as zero, and only a nonzero amount needs the discount
            ' account.
            Dim DocDiscount = CDbl(IIf(IsDBNull(dr("Descuento")), 0, dr("Descuento")))
            If DocDiscount <> 0 Then
               If cuenta_Desctos = "" Then
                  dr("EstatusImportacion") = False
                  dr("Mensaje") = dr("Mensaje") & "La Factura tiene Descuento, no está configurada la cuenta de Descuentos en el book 'eConfigGral'."
                  Continue For
               End If
            End If
            ' Same rule for the lodging tax amount: it needs cuenta_ISH only when it is nonzero.
            Dim impISH = CDbl(IIf(IsDBNull(dr("ISHimporte")), 0, dr("ISHimporte")))
            If impISH <> 0.0 Then
               If cuenta_ISH Is Nothing OrElse cuenta_ISH = "" Then
                  dr("EstatusImportacion") = False
                  dr("Mensaje") = dr("Mensaje") & "La Factura tiene Impuesto Sobre Hospedaje, no está configurada la cuenta de ISH en el book 'eConfigGral'."
                  Continue For
               End If
            End If
            ' The tip check runs only when the invoice table has a Propina column.
            If dtFacturas.Columns.Contains("Propina") Then
               Dim impPropina = CDbl(IIf(IsDBNull(dr("Propina")), 0, dr("Propina")))
               If impPropina <> 0.0 Then
                  If cuenta_Propina Is Nothing OrElse cuenta_Propina = "" Then
                     dr("EstatusImportacion") = False
                     dr("Mensaje") = dr("Mensaje") & "La Factura tiene Propina, no está configurada la cuenta de Propina en el book 'eConfigGral'."
                     Continue For
                  End If
               End If
            End If

            ' The customer's account must exist in the chart of accounts and its NivelSum must
            ' equal 8. Otherwise nothing is posted for this row.
            Dim rowsCC() As DataRow = dt_CatalogoCuentas.Select("CveCtaContable = '" & cveCtaCte & "'")
            If Not rowsCC Is Nothing AndAlso rowsCC.Length > 0 Then
               Dim nivelSum = rowsCC(0)("NivelSum").ToString.Trim
               If CDbl(nivelSum) <> 8 Then
                  dr("EstatusImportacion") = False
                  dr("Mensaje") = dr("Mensaje") & "CveCtaContable configurada en este cliente, no es de Nivel 8 en el Catalogo de Cuentas"
                  Continue For
               End If
            Else
               dr("EstatusImportacion") = False
               dr("Mensaje") = dr("Mensaje") & "CveCtaContable configurada en este cliente, no existe en el Catalogo de Cuentas"
               Continue For
            End If

            Dim folioPoliza As Integer = 0
            Dim clsPoliza As New CLS_ImportaPolizaBAL()
            ' The folio is the next one for the year and month of fechaPoliza_ and the
            ' idCaptura_PolizaCxC capture type, so the date rules above decide the sequence.
            folioPoliza = clsPoliza.obtenSiguienteFolioPoliza(DateAndTime.Year(fechaPoliza_), DateAndTime.Month(fechaPoliza_), idCaptura_PolizaCxC)
            ' The charge line goes in first. Every later line of this invoice shares this folio,
            ' which the balance check filters on.
            insertaMovto_Cargo("F", StatusFactura, dr, cveCtaCte, folioPoliza)

            '@ impuesto
            If CDbl(dr("IVACalculado").ToString.Trim) > 0 Then
               ' numIVA 16 selects cuenta_IVA16 and any other value selects cuenta_IVA11. IIf
               ' evaluates both accounts before choosing.
               insertaMovto_IVA(StatusFactura, dr,
                                IIf(dr("numIVA") = 16, cuenta_IVA16, cuenta_IVA11),
                                folioPoliza)
            End If

            Dim cuentaPagarProveedorLocal = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenCtaFctPendCobroCOPA
            Dim FactNumFact = CInt(dr("FolioNumber"))
            Dim FactSerieFact = dr("FolioSerie").ToString.Trim
            Dim Bal_ContabilizaFact As New CLS_ContabilizaPagoCxC_ALDEVIAbal
            ' Product lines are read by series and folio number from the invoicing data, not from
            ' dtFacturasDetalles.
            Dim dataTableProds = Bal_ContabilizaFact.obtenInfoFACTURA(FactSerieFact, FactNumFact)
            If Not dataTableProds Is Nothing AndAlso dataTableProds.Rows.Count > 0 Then
               For Each drProd In dataTableProds.Rows
                  Dim importeProd = CDbl(IIf(IsDBNull(drProd("Importe")), 0, drProd("Importe")))

                  Dim clave = drProd("ClaveProducto").ToString.Trim
                  Dim departamento_CCosto = Bal_ContabilizaFact.ObtenDepartamento_eProductCOPA(clave)
                  Dim servicio As String = clave
                  Dim departamento As String = departamento_CCosto
                  ' A product with no department takes the default department for the invoice
                  ' series.
                  If departamento.ToString.Trim = "" Then
                     departamento = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoVacioCOPA(FactSerieFact)
                  End If
                  ' A blank product key, or one that is just ".", takes the default service for
                  ' the series.
                  If servicio.ToString.Trim = "" Or servicio.ToString.Trim = "." Then
                     servicio = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenServicioVacioCOPA(FactSerieFact)
                  End If

                  ' Each product line becomes one credit to the same account, so the credits add
                  ' up to the sum of the product amounts.
                  insertaMovto_Credito("F", StatusFactura, dr, cuentaPagarProveedorLocal, folioPoliza, importeProd, departamento, servicio)
               Next
            Else
               ' The charge and IVA rows already added for this invoice are marked deleted, the
               ' folio is handed back, and the loop moves on to the next invoice.
               For Each drDel As DataRow In ePoliza_Dataset.HeaderTable.Select("FolioPoliza=" & folioPoliza & " AND MesProceso=" & DateAndTime.Month(fechaPoliza_) & " AND AnioProceso=" & DateAndTime.Year(fechaPoliza_))
                  drDel.Delete()
               Next
               Dim DataMatriculaProd As New CLS_MatriculaBAL
               ' Only one folio is handed back here, because the auxiliary folio has not been
               ' requested yet.
               DataMatriculaProd.DescuentaFolio(clsPoliza.ObtenSerieMatricula(CStr(DateAndTime.Year(fechaPoliza_)), CStr(DateAndTime.Month(fechaPoliza_))))
               dr("EstatusImportacion") = False
               dr("Mensaje") = dr("Mensaje") & "Factura no tiene productos"
               Continue For
            End If

            ' The system accounting settings for "SINF" supply the capture id the auxiliary
            ' posting uses.
            Dim bko As CLS_AccountingSystemInfo = (New CLS_AccountingSystemBAL With {.ConnectionString = CONFIG.SystemConnectionString}).GetEntityObjects("SINF")
            Dim cfo As New CLS_ContabilizaPagoCxC_ALDEVIAbal
            cfo.ConnectionString = CONFIG.SystemConnectionString
            cfo.idCapturaContable = bko.IdCapturaContable
            Dim folioPolizaAux As Integer = 0
            ' The auxiliary entry takes the next folio in the same sequence, right after the main
            ' folio.
            folioPolizaAux = clsPoliza.obtenSiguienteFolioPoliza(DateAndTime.Year(fechaPoliza_), DateAndTime.Month(fechaPoliza_), idCaptura_PolizaCxC)
            ' The sixth argument is 0 for invoices and 1 for cancellations.
            cfo.ContabilizaPFCxC_ALDEVIAPOLIZA_AUX(ePoliza_Dataset,
                                                    Now,
                                                    folioPolizaAux,
                                                    dr,
                                                    StatusFactura,
                                                    If(StatusFactura = "F", 0, 1),
                                                    False)

            ' Only rows with the main folio in this entry's period are summed. The auxiliary
            ' entry written under folioPolizaAux is not part of this balance check.
            Dim rowsPoliza() As DataRow = ePoliza_Dataset.HeaderTable.Select("FolioPoliza=" & folioPoliza & " AND MesProceso=" & DateAndTime.Month(fechaPoliza_) & " AND AnioProceso=" & DateAndTime.Year(fechaPoliza_))
            ' Null charge or credit cells count as zero in the totals.
            Dim totCargos As Double = 0
            Dim totAbonos As Double = 0
            Dim cx As Integer
            For cx = 0 To rowsPoliza.Length - 1
               totCargos += CDbl(IIf(IsDBNull(rowsPoliza(cx)("cargo")), 0, rowsPoliza(cx)("cargo")))
               totAbonos += CDbl(IIf(IsDBNull(rowsPoliza(cx)("credito")), 0, rowsPoliza(cx)("credito")))
            Next

            ' Rounding to cents first keeps tiny floating-point remainders from failing the check:
            ' 1160.004 and 1160.0 both round to 1160.00 and are treated as equal.
            If Math.Round(totCargos, 2) <> Math.Round(totAbonos, 2) Then
               Dim SerieMatricula As String = clsPoliza.ObtenSerieMatricula(CStr(DateAndTime.Year(fechaPoliza_)), CStr(DateAndTime.Month(fechaPoliza_)))

               Dim DataMatricula As New CLS_MatriculaBAL
               ' When the entry does not balance, both folios are handed back, the rows of the main
               ' and auxiliary entries are marked deleted, and the case is logged with LogType 99.
               ' The invoice is not stamped, so a later run can retry it.
               DataMatricula.DescuentaFolio(SerieMatricula)
               ' Called twice because two folios, the main one and the auxiliary one, were taken
               ' from the same series.
               DataMatricula.DescuentaFolio(SerieMatricula)

               For cx = 0 To rowsPoliza.Length - 1
                  rowsPoliza(cx).Delete()
               Next
               ' The auxiliary rows are chosen by folio alone, with no month or year filter.
               For Each drAux As DataRow In ePoliza_Dataset.HeaderTable.Select("FolioPoliza=" & folioPolizaAux)
                  drAux.Delete()
               Next

               Dim clsBitacora As New CLS_Bitacora
               Dim bitacora As New CLS_Bitacora_Info
               bitacora.LogDate = Now
               bitacora.LogType = 99
               bitacora.Message = "pólizaDescuadrada: " & dr("FolioSerie").ToString.Trim & "-" & dr("FolioNumber").ToString.Trim &
                  " Cargos:$" & Math.Round(totCargos, 2) &
                  " Créditos:$" & Math.Round(totAbonos, 2)
               CLS_Bitacora.Save(bitacora)

               dr("EstatusImportacion") = False
               dr("Mensaje") = dr("Mensaje") & "pólizaDescuadrada: " & dr("FolioSerie").ToString.Trim & "-" & dr("FolioNumber").ToString.Trim &
                  " Cargos:$" & Math.Round(totCargos, 2) &
                  " Créditos:$" & Math.Round(totAbonos, 2)
            Else
               ' On success the folio is saved into the book document's header, so a later run
               ' sees cxcFolioPoliza above "0" and skips the invoice. The grid row gets the same
               ' value.
               If StatusFactura = "F" Then
                  Dim docPreFactura As New CLS_Book_Document(Book_PreFacturas)
                  docPreFactura.SetNumDocto(CInt(dr("Num_Doc")))
                  If docPreFactura.dtEnc.Rows.Count > 0 Then
                     docPreFactura.dtEnc.Rows(0).Item("cxcFolioPoliza") = folioPoliza
                     docPreFactura.Save()
                  End If
                  ' The grid row is updated even when no header row was found for Num_Doc.
                  dr("cxcFolioPoliza") = folioPoliza
               End If
               If StatusFactura = "C" Then
                  Dim docPreFactura As New CLS_Book_Document(Book_PreFacturas)
                  docPreFactura.SetNumDocto(CInt(dr("Num_Doc")))
                  If docPreFactura.dtEnc.Rows.Count > 0 Then
                     docPreFactura.dtEnc.Rows(0).Item("cxcFolioPolizaCanc") = folioPoliza
                     docPreFactura.Save()
                  End If
                  dr("cxcFolioPolizaCanc") = folioPoliza
               End If
               ' The message is overwritten, not appended to, so any earlier text in Mensaje is
               ' replaced.
               dr("EstatusImportacion") = True
               dr("Mensaje") = "<SI> Importada Folio: " & folioPoliza
               Application.DoEvents()
               ct += 1
            End If

         Next
      Catch ex As Exception
         ' An exception stops the whole batch, not just the current row. Rows already posted stay
         ' posted, and HasAnError counts the failure.
         MessageBox.Show("CicloPrincipal_Facturas:" & ex.Message)
         HasAnError += 1
      End Try
   End Sub

   ''' <summary>
   ''' Returns an empty string when every concept line of document idEncabezadoFactura passes, or
   ''' the message for the first line that fails. The lines are read from dtFacturasDetalles, which
   ''' must already hold the current book's details.
   ''' </summary>
   Private Function valida_ConceptosFactura(ByVal idEncabezadoFactura) As String
      Dim Mensaje As String = ""
      Dim cveCtaContableProd As String = ""
      Try
         ' The document number is joined into the filter unquoted, so it is compared as a number.
         Dim rowsss() As DataRow = dtFacturasDetalles.Select("Num_Doc = " & idEncabezadoFactura)
         If Not rowsss Is Nothing AndAlso rowsss.Length > 0 Then
            For Each rowss In rowsss
               Dim cveProducto As String = rowss.Item("ClaveProducto").ToString.Trim
               Dim rowsProd() As DataRow = dt_Productos.Select(String.Format("Clave = '{0}'", cveProducto))
               ' Only the first matching product row is used. Its account must be set, exist in
               ' the catalog and have NivelSum 8, the same rule applied to customer accounts.
               If Not rowsProd Is Nothing AndAlso rowsProd.Length > 0 Then
                  cveCtaContableProd = rowsProd(0).Item("CveCtaContable").ToString.Trim
               Else
                  Mensaje = "Producto:" & cveProducto & " no existe en el Catálogo de Productos"
                  ' Exit Try skips the reset below, so this message is what the function returns.
                  Exit Try
               End If
               If cveCtaContableProd = "" Then
                  ' Sets the form-level flag that the customer-account check also uses for empty
                  ' accounts.
                  lMsjeCveCtaProductosVacia = True
                  Mensaje = "Producto:" & cveProducto & " no tiene configurado CveCtaContable en el Catálogo de Productos"
                  Exit Try
               End If

               Dim rowsCC() As DataRow = dt_CatalogoCuentas.Select("CveCtaContable = '" & cveCtaContableProd & "'")
               If Not rowsCC Is Nothing AndAlso rowsCC.Length > 0 Then
                  Dim nivelSum = rowsCC(0)("NivelSum").ToString.Trim
                  If CDbl(nivelSum) <> 8 Then
                     Mensaje = "CveCtaContable configurada en Producto:" & cveProducto & ", no es de Nivel 8 en el Catalogo de Cuentas"
                     Exit Try
                  End If
               Else
                  Mensaje = "CveCtaContable configurada en Producto:" & cveProducto & ", no existe en el Catalogo de Cuentas"
                  Exit Try
               End If
            Next
         Else
            ' A document with no detail lines fails, just as the posting loop rejects an invoice
            ' with no products.
            Mensaje = "Factura no tiene Conceptos"
            Exit Try
         End If

         ' Reached only when every line passed, so the result is an empty string.
         Mensaje = ""
      Catch ex As Exception
         MessageBox.Show("validaConceptosFactura: " & ex.Message)
         Mensaje = "validaConceptosFactura: " & ex.Message
      End Try
      ' After an exception the returned text starts with the method name and is never empty, so
      ' callers treat it as a failure.
      Return Mensaje
   End Function


End Class
