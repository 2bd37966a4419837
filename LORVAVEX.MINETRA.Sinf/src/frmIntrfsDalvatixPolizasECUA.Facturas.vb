' Turns pre-invoice rows into journal-entry movements in ePoliza_Dataset.HeaderTable, either as
' invoices ("F") or as cancellations ("C"). The batch loop checks each document in turn: its
' receivable account, whether an entry already exists, its period, the accounts needed for
' discount, ISH and tip, and its concepts. Only then does it reserve a folio for the year and
' month of the shared fechaPoliza_ and call the movement helpers, which all tag their rows with
' that folio. It then requires debits to equal credits, rolling the rows back if they do not, and
' otherwise writes the folio back to the pre-invoice document. Each row's result is left in
' EstatusImportacion and Mensaje.
#Region "Imports"
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
#End Region

Partial Public Class frmIntrfsDalvatixPolizasECUA
	Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

#Region "Variables y Objetos"
	''' <summary>
	''' Product catalog searched by Clave; it must be loaded before insertaMovto_NotaConcepto runs,
	''' because the first matching row supplies the account, department and description, and with no
	''' match rowsProducto(0) throws.
	''' </summary>
	Dim dt_Productos As DataTable


#End Region


#Region "Generamos Movimientos de Polizas"

	''' <summary>
	''' Appends one movement for a concept line, built from the product's account. Status "C"
	''' switches the tags to CAN, the reference text to CANCELA NOTA, the date to CancelledOn and
	''' the amount from debit to credit. Status "F" keeps FAC, InvoiceDate and a debit.
	''' </summary>
	Private Sub insertaMovto_NotaConcepto(ByVal StatusNotaCredito As String, ByVal rowFactura As DataRow, ByVal rowConcepto As DataRow, ByVal nextPolizaFolio As Integer, ByVal numMovto As Integer)
		'Modificado 23 Sep 2014
		Try

			Dim cveProducto As String = rowConcepto("ClaveProducto")

			Dim rowsProducto As DataRow() = dt_Productos.Select("Clave = '" & cveProducto & "'")

			Dim new_Movto As DataRow
			new_Movto = ePoliza_Dataset.HeaderTable.NewRow

			new_Movto("CveBusqueda1") = "FAC"
			new_Movto("CveBusqueda2") = "FAC"
			If StatusNotaCredito = "C" Then
				new_Movto("CveBusqueda1") = "CAN"
				new_Movto("CveBusqueda2") = "CAN"
			End If
			new_Movto("Estatus") = "P"

			' Only the first product row with this key is used, even if several match.
			new_Movto("CveCtaContable") = rowsProducto(0)("CveCtaContable").ToString.Trim


			new_Movto("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(rowsProducto(0)("CveCtaContable").ToString.Trim)
			new_Movto("CveDepartamento") = rowsProducto(0)("CveDeptoContable").ToString.Trim
			new_Movto("EstatusDet") = 0
			new_Movto("ReferenciaMovto") = "NOTA/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & cveProducto & "/" & rowsProducto(0)("Descripcion").ToString.Trim
			If StatusNotaCredito = "C" Then
				new_Movto("ReferenciaMovto") = "CANCELA NOTA/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & cveProducto & "/" & rowsProducto(0)("Descripcion").ToString.Trim
			End If


			' FechaPoliza follows the document date, while MesProceso and AnioProceso below come
			' from the shared fechaPoliza_, so the caller must set fechaPoliza_ first.
			new_Movto("FechaPoliza") = rowFactura.Item("InvoiceDate")
			If StatusNotaCredito = "C" Then
				new_Movto("FechaPoliza") = rowFactura.Item("CancelledOn")
			End If

			new_Movto("FechaMovto") = Now
			new_Movto("FolioPoliza") = nextPolizaFolio
			new_Movto("NumPoliza") = rowFactura.Item("FolioNumber")
			new_Movto("IdCapturaContable") = idCaptura_PolizaCxC
			new_Movto("NumMovimiento") = numMovto
			' Example: Importe 500 gives Cargo 500 and Credito 0 normally, or Cargo 0 and Credito
			' 500 for a cancellation.
			new_Movto("Cargo") = rowConcepto("Importe")
			new_Movto("Credito") = 0
			If StatusNotaCredito = "C" Then
				new_Movto("Cargo") = 0
				new_Movto("Credito") = rowConcepto("Importe")
			End If

			new_Movto("NumReferencia") = 0
			new_Movto("ReferPoliza") = ""
			Dim nmes As Integer = Month(fechaPoliza_)
			Dim nanio As Integer = Year(fechaPoliza_)
			new_Movto("MesProceso") = nmes
			new_Movto("AnioProceso") = nanio
			new_Movto("versPoliza") = versPoliza

			' The row is added only after every field is set, so an exception earlier leaves
			' HeaderTable unchanged.
			ePoliza_Dataset.HeaderTable.Rows.Add(new_Movto)

		Catch ex As Exception
			' Errors are shown and swallowed; the caller is not told that the movement is missing.
			MessageBox.Show("insertaMovto_NotaConcepto: " & ex.Message)
		End Try
	End Sub


	''' <summary>
	''' Processes a batch of documents, "F" for invoices and "C" for cancellations. Every rejection
	''' sets EstatusImportacion to False, adds a reason to Mensaje and moves to the next row with
	''' Continue For, so one bad document does not stop the others.
	''' </summary>
	Private Sub CicloPrincipal_Facturas(ByVal StatusFactura As String, ByVal RowsCiclo As DataRow())
		Try

			Dim i As Integer = 1
			For Each row_ As DataRow In RowsCiclo

				' The position comes from Array.IndexOf, so skipped documents still count toward
				' the "n of m" shown.
				MyBase.SetProgramMessage(String.Format("Procesando factura {0} de {1}...", Array.IndexOf(RowsCiclo, row_) + 1, RowsCiclo.Length))
				Application.DoEvents()

				' The book is loaded once, from the first row's BookId, and reused for every later
				' row and later batch while it stays set.
				If Book_PreFacturas Is Nothing Then
					Dim nIdBook_PreFacturas As Integer = row_("BookId")
					Book_PreFacturas = (New CLS_Book).GetBook(nIdBook_PreFacturas)
				End If

				Dim cveCtaCxC_Header As String = ""

				Dim cveCtaContable_Document As String = row_("CveCtaContable").ToString.Trim

				' An account stored on the document wins unless it is blank or "0".
				If cveCtaContable_Document.ToString.Trim <> "" And cveCtaContable_Document.ToString.Trim <> "0" Then
					cveCtaCxC_Header = cveCtaContable_Document
				End If

				'_ Si no esta configurada, le preguntamos al RFC
				If cveCtaCxC_Header.ToString.Trim = "" Then

					Dim RFC As String = row_("RFC")
					' Fallback: the first client whose RFC matches supplies the receivable
					' account.
					Dim rowsClientes As DataRow() = dt_eClient.Select("RFC = '" & RFC & "'")
					If rowsClientes IsNot Nothing AndAlso rowsClientes.Length > 0 Then
						cveCtaCxC_Header = rowsClientes(0)("CveCtaContable").ToString.Trim
					Else
						row_("EstatusImportacion") = False
						row_("Mensaje") = "RFC [" & RFC & "] no existe en el Catálogo de Clientes"
						Continue For
						'_Se requiere que sea RFC, porque es el unico dato en eConfigFiscal de SINT
					End If

					' The client exists but has no account; the flag lets other code report this
					' case separately.
					If cveCtaCxC_Header = "" Then
						row_("EstatusImportacion") = False
						row_("Mensaje") = "RFC no tiene configurado CveCtaContable en el Catálogo de Clientes"
						lMsjeCveCtaClienteVacia = True
						Continue For
					End If

				End If


				If StatusFactura = "F" Then

					Dim folioPolizaFactura As String = row_("cxcFolioPoliza").ToString.Trim

					' A stored folio that compares greater than "0" as a string, such as "15",
					' marks the invoice as already posted.
					If folioPolizaFactura > "0" Then
						row_("EstatusImportacion") = False
						row_("Mensaje") = row_("Mensaje") & "Factura ya existe en la Póliza: " & folioPolizaFactura
						Continue For
					End If

					Dim folio As String = row_("FolioNumber")
					' Second duplicate check, against movements already in HeaderTable: same
					' account, NumReferencia equal to the invoice folio, type F, tag FAC.
					Dim rowsPoliza As DataRow() = ePoliza_Dataset.HeaderTable.Select("CveCtaContable = '" & cveCtaCxC_Header & "' AND NumReferencia=" & folio & " AND TipoMovimiento = 'F' AND CveBusqueda1 = 'FAC'")
					If rowsPoliza IsNot Nothing AndAlso rowsPoliza.Length > 0 Then

						Dim numPoliza As String = rowsPoliza(0)("NumPoliza").ToString.Trim
						Dim MesPoliza As String = rowsPoliza(0)("MesProceso").ToString.Trim
						Dim folioP As String = rowsPoliza(0)("FolioPoliza").ToString.Trim
						row_("EstatusImportacion") = False
						row_("Mensaje") = row_("Mensaje") & "Factura ya existe en la Póliza: " & numPoliza & " en el Mes: " & MesPoliza & " Folio: " & folioP

						folioPolizaFactura = row_("cxcFolioPoliza").ToString.Trim
						' When a match is found, its folio is copied to the document only if the
						' document's field is still empty or "0", which keeps later runs from
						' finding it again.
						If String.IsNullOrEmpty(folioPolizaFactura) Or folioPolizaFactura = "0" Then
							Dim _DOC As New CLS_Book_Document(Book_PreFacturas)
							_DOC.SetNumDocto(row_("Num_Doc"))
							If _DOC.dtEnc.Rows.Count > 0 Then
								_DOC.dtEnc.Rows(0)("cxcFolioPoliza") = folioP
								_DOC.Save()
							End If
							row_("cxcFolioPoliza") = folioP

						End If

						Continue For
					End If

					Dim fechaInvoice_ As Date = row_("InvoiceDate")
					Dim mesInvoice As Integer = Month(fechaInvoice_)
					Dim anioInvoice As Integer = Year(fechaInvoice_)
					' Period rule. With process month 5, an invoice from month 7 of the same year,
					' or from any month of a later year, moves fechaPoliza_ to the invoice date.
					' Month 4 of the same year is rejected. Month 5 itself gives the first of
					' month 5 at 12:00.
					If mesInvoice <> MesProceso Or anioInvoice <> AnioProceso Then

						If (mesInvoice > MesProceso And anioInvoice >= AnioProceso) Or (anioInvoice > AnioProceso) Then
							fechaPoliza_ = fechaInvoice_
						Else
							row_("EstatusImportacion") = False
							row_("Mensaje") = row_("Mensaje") & "Fecha de la Factura es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" & MesProceso & " y Anio: " & AnioProceso & " )"
							Continue For
						End If
					Else
						fechaPoliza_ = New Date(AnioProceso, MesProceso, 1, 12, 0, 0)
					End If

				End If


				If StatusFactura = "C" Then

					Dim folioPolizaFactura As String = row_("cxcFolioPolizaCanc").ToString.Trim

					' Same string test as for invoices, applied to the cancellation folio field.
					If folioPolizaFactura > "0" Then
						row_("EstatusImportacion") = False
						row_("Mensaje") = row_("Mensaje") & "Cancelación ya existe en la Póliza: " & folioPolizaFactura
						Continue For
					End If

					Dim folio As String = row_("FolioNumber")
					' Unlike the invoice check, this one does not filter on TipoMovimiento; any
					' CAN movement with this account and reference counts.
					Dim rowsPoliza As DataRow() = ePoliza_Dataset.HeaderTable.Select("CveCtaContable = '" & cveCtaCxC_Header & "' AND NumReferencia=" & folio & " AND CveBusqueda1 = 'CAN'")
					If rowsPoliza IsNot Nothing AndAlso rowsPoliza.Length > 0 Then

						Dim numPoliza As String = rowsPoliza(0)("NumPoliza").ToString.Trim
						Dim MesPoliza As String = rowsPoliza(0)("MesProceso").ToString.Trim
						Dim folioP As String = rowsPoliza(0)("FolioPoliza").ToString.Trim
						row_("EstatusImportacion") = False
						row_("Mensaje") = row_("Mensaje") & "Cancelación ya existe en la Póliza: " & numPoliza & " en el Mes: " & MesPoliza & " Folio: " & folioP

						folioPolizaFactura = row_("cxcFolioPolizaCanc").ToString.Trim
						If String.IsNullOrEmpty(folioPolizaFactura) Or folioPolizaFactura = "0" Then
							Dim _DOC As New CLS_Book_Document(Book_PreFacturas)
							_DOC.SetNumDocto(row_("Num_Doc"))
							If _DOC.dtEnc.Rows.Count > 0 Then
								_DOC.dtEnc.Rows(0)("cxcFolioPolizaCanc") = folioP
								_DOC.Save()
							End If
							row_("cxcFolioPolizaCanc") = folioP

						End If

						Continue For
					End If

					' The cancellation date follows the same period rule as the invoice date
					' above.
					Dim fechaCancelledOn As Date = row_("CancelledOn")
					Dim mesCancelledOn As Integer = Month(fechaCancelledOn)
					Dim anioCancelledOn As Integer = Year(fechaCancelledOn)
					If mesCancelledOn <> MesProceso Or anioCancelledOn <> AnioProceso Then

						If (mesCancelledOn > MesProceso And anioCancelledOn >= AnioProceso) Or (anioCancelledOn > AnioProceso) Then
							fechaPoliza_ = fechaCancelledOn
						Else
							row_("EstatusImportacion") = False
							row_("Mensaje") = "Fecha de la Cancelación es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" & MesProceso & " y Anio: " & AnioProceso & " )"
							Continue For
						End If
					Else
						fechaPoliza_ = New Date(AnioProceso, MesProceso, 1, 12, 0, 0)
					End If

				End If

				Dim facturaConDescuento As Double = 0
				' A null discount counts as 0; any non-zero discount needs cuenta_Desctos
				' configured.
				facturaConDescuento = IIf(IsDBNull(row_("Descuento")) = True, 0, row_("Descuento"))
				If facturaConDescuento <> 0 Then
					If cuenta_Desctos = "" Then
						row_("EstatusImportacion") = False
						row_("Mensaje") = row_("Mensaje") & "La Factura tiene Descuento, no está configurada la cuenta de Descuentos en el book 'eConfigGral'."
						Continue For
					End If
				End If

				Dim facturaconISH As Double = 0
				facturaconISH = IIf(IsDBNull(row_("ISHimporte")) = True, 0, row_("ISHimporte"))
				If facturaconISH <> 0 Then
					If cuenta_ISH Is Nothing OrElse cuenta_ISH = "" Then
						row_("EstatusImportacion") = False
						row_("Mensaje") = row_("Mensaje") & "La Factura tiene Impuesto Sobre Hospedaje, no está configurada la cuenta de ISH en el book 'eConfigGral'."
						Continue For
					End If
				End If

				Dim facturaconPropina As Double = 0
				' Tips are checked only when the invoice table has a Propina column; otherwise
				' facturaconPropina stays 0 and no tip movement is made.
				If dtFacturas.Columns.Contains("Propina") Then
					facturaconPropina = IIf(IsDBNull(row_("Propina")) = True, 0, row_("Propina"))
					If facturaconPropina <> 0 Then
						If cuenta_Propina Is Nothing OrElse cuenta_Propina = "" Then
							row_("EstatusImportacion") = False
							row_("Mensaje") = row_("Mensaje") & "La Factura tiene Propina, no está configurada la cuenta de Propina en el book 'eConfigGral'."
							Continue For
						End If
					End If
				End If

				'_ Validamos que la cuenta exista en Catalogo de Cuentas y que sea de nivel 8
				Dim rowsCuenta As DataRow() = dt_CatalogoCuentas.Select("CveCtaContable = '" & cveCtaCxC_Header & "'")
				If rowsCuenta IsNot Nothing AndAlso rowsCuenta.Length > 0 Then
					' The receivable account must exist in the chart of accounts with NivelSum
					' exactly 8.
					Dim nivelCta As Double = rowsCuenta(0)("NivelSum").ToString.Trim
					If nivelCta = 8 Then
						'_ Todo bien...
					Else
						row_("EstatusImportacion") = False
						row_("Mensaje") = row_("Mensaje") & "CveCtaContable [" & cveCtaCxC_Header & "] configurada en este cliente o marcada en Pre-Factura, no es de Nivel 8 en el Catalogo de Cuentas"
						Continue For
					End If
				Else
					row_("EstatusImportacion") = False
					row_("Mensaje") = row_("Mensaje") & "CveCtaContable [" & cveCtaCxC_Header & "] configurada en este cliente o marcada en Pre-Factura, no existe en el Catalogo de Cuentas"
					Continue For
				End If

				'_Validamos que la Factura pueda armarse...
				Dim msjeErrConceptos As String = ""
				' An empty string from valida_ConceptosFactura means every concept can be turned
				' into a movement.
				msjeErrConceptos = valida_ConceptosFactura(row_("num_Doc"))
				If msjeErrConceptos <> "" Then
					row_("EstatusImportacion") = False
					row_("Mensaje") = row_("Mensaje") & "msjeErrConceptos: " & msjeErrConceptos
					Continue For
				End If


				'_Obtenemos el siguiente Folio de la Poliza...
				Dim nextPolizaFolio As Integer = 0
				Dim oMatricula_SINF As New CLS_ImportaPolizaBAL
				' The folio is reserved for the year and month of fechaPoliza_, which the period
				' checks above have just set.
				nextPolizaFolio = oMatricula_SINF.obtenSiguienteFolioPoliza(Year(fechaPoliza_), Month(fechaPoliza_), nextPolizaFolio)


				'_Generamos Cargo...
				insertaMovto_Cargo("F", StatusFactura, row_, cveCtaCxC_Header, nextPolizaFolio)


				'--Movimiento IVA
				Dim ivaCalculado As Double = 0
				' IVA is posted only when positive. numIVA 16 selects cuenta_IVA16, and any other
				' value selects cuenta_IVA11.
				ivaCalculado = row_("IVACalculado").ToString.Trim
				If ivaCalculado > 0 Then
					insertaMovto_IVA(StatusFactura, row_, IIf(row_("numIVA") = 16, cuenta_IVA16, cuenta_IVA11), nextPolizaFolio)
				End If


				'-- Conceptos Factura. Una opcion
				Dim rowsConceptosPorFactura As DataRow() = dtFacturasDetalles.Select("Num_Doc = " & row_("num_Doc"))
				If rowsConceptosPorFactura IsNot Nothing AndAlso rowsConceptosPorFactura.Length > 0 Then

					' Concept movements are numbered from 3 and advance only for concepts that are
					' included. Example: three concepts with the second excluded get numbers 3 and
					' 4.
					Dim idxMovto As Integer = 3

					For Each rowConcepto As DataRow In rowsConceptosPorFactura

						'_Validamos 
						Dim ExcluirDelCFD As Integer = Val(rowConcepto("ExcluirDelCFD").ToString.Trim)
						If ExcluirDelCFD = 1 Then
							Continue For
						End If

						insertaMovto_Concepto(StatusFactura, row_, rowConcepto, nextPolizaFolio, idxMovto)
						idxMovto += 1
					Next

				End If


				If facturaConDescuento <> 0 Then
					' The discount reuses the charge routine with kind "D" and the discount
					' account.
					insertaMovto_Cargo("D", StatusFactura, row_, cuenta_Desctos, nextPolizaFolio)
				End If

				If facturaconISH <> 0 Then
					If StatusFactura = "F" Then
						' The ISH and tip helpers receive the document date as text: InvoiceDate
						' for invoices, CancelledOn for cancellations.
						insertaMovto_ISH(StatusFactura, row_, cuenta_ISH, nextPolizaFolio, row_("InvoiceDate").ToString.Trim)
					End If
					If StatusFactura = "C" Then
						insertaMovto_ISH(StatusFactura, row_, cuenta_ISH, nextPolizaFolio, row_("CancelledOn").ToString.Trim)
					End If


				End If

				If facturaconPropina <> 0 Then
					If StatusFactura = "F" Then
						insertaMovto_PropinaFront(StatusFactura, row_, cuenta_Propina, nextPolizaFolio, row_("InvoiceDate").ToString.Trim)
					End If
					If StatusFactura = "C" Then
						insertaMovto_PropinaFront(StatusFactura, row_, cuenta_Propina, nextPolizaFolio, row_("CancelledOn").ToString.Trim)
					End If

				End If


#Region "Validamos antes de Salir si todos los Movtos suman Cargos = Creditos..."
				' Gathers every movement carrying this folio in the entry's month and year, from
				' all the helpers above.
				Dim rowsPolizaGeneradosCiclo As DataRow() = ePoliza_Dataset.HeaderTable.Select("FolioPoliza=" & nextPolizaFolio & " AND MesProceso=" & Month(fechaPoliza_) & " AND AnioProceso=" & Year(fechaPoliza_))

				Dim sumaCargos As Double = 0
				Dim sumaCredit As Double = 0
				For k As Integer = 0 To rowsPolizaGeneradosCiclo.Length - 1
					sumaCargos += IIf(IsDBNull(rowsPolizaGeneradosCiclo(k)("cargo")) = True, 0, rowsPolizaGeneradosCiclo(k)("cargo"))
					sumaCredit += IIf(IsDBNull(rowsPolizaGeneradosCiclo(k)("credito")) = True, 0, rowsPolizaGeneradosCiclo(k)("credito"))
				Next

				' Both sums are rounded to cents before comparing. Example: debits 1160.004 and
				' credits 1160.00 both round to 1160.00 and count as balanced.
				If Math.Round(sumaCargos, 2) <> Math.Round(sumaCredit, 2) Then
					' On imbalance, DescuentaFolio is called on the series for the entry's year
					' and month, since this folio's movements are about to be removed.
					Dim poliza_Serie As String = oMatricula_SINF.ObtenSerieMatricula(Year(fechaPoliza_), Month(fechaPoliza_))
					Dim oMatr As New CLS_MatriculaBAL
					oMatr.DescuentaFolio(poliza_Serie)

					For k As Integer = 0 To rowsPolizaGeneradosCiclo.Length - 1
						' These rows were added in this pass, so Delete removes them from the
						' table.
						rowsPolizaGeneradosCiclo(k).Delete()
					Next

					'_Bitacora
					Dim oLog As New CLS_Bitacora
					Dim infoLog As New CLS_Bitacora_Info
					infoLog.LogDate = Now
					infoLog.LogType = 99
					infoLog.Message = "pólizaDescuadrada: " & row_("FolioSerie").ToString.Trim & "-" & row_("FolioNumber").ToString.Trim & " Cargos:$" & Math.Round(sumaCargos, 2) & " Créditos:$" & Math.Round(sumaCredit, 2)
					CLS_Bitacora.Save(infoLog)

					row_("EstatusImportacion") = False
					row_("Mensaje") = row_("Mensaje") & "pólizaDescuadrada: " & row_("FolioSerie").ToString.Trim & "-" & row_("FolioNumber").ToString.Trim & " Cargos:$" & Math.Round(sumaCargos, 2) & " Créditos:$" & Math.Round(sumaCredit, 2)
				Else
					If StatusFactura = "F" Then

						' On success the folio is written to the document header and to the batch
						' row, so the already-posted test at the start rejects this document in
						' later runs.
						Dim _DOC As New CLS_Book_Document(Book_PreFacturas)
						_DOC.SetNumDocto(row_("Num_Doc"))
						If _DOC.dtEnc.Rows.Count > 0 Then
							_DOC.dtEnc.Rows(0)("cxcFolioPoliza") = nextPolizaFolio
							_DOC.Save()
						End If
						row_("cxcFolioPoliza") = nextPolizaFolio

					End If

					If StatusFactura = "C" Then

						Dim _DOC As New CLS_Book_Document(Book_PreFacturas)
						_DOC.SetNumDocto(row_("Num_Doc"))
						If _DOC.dtEnc.Rows.Count > 0 Then
							_DOC.dtEnc.Rows(0)("cxcFolioPolizaCanc") = nextPolizaFolio
							_DOC.Save()
						End If
						row_("cxcFolioPolizaCanc") = nextPolizaFolio

					End If

					'_Generamos Saldos de Pacientes
					saldoPacientesEcuador(row_("FolioNumber"))

					row_("EstatusImportacion") = True
					' Success overwrites any earlier text in Mensaje.
					row_("Mensaje") = "<SI> Importada Folio: " & nextPolizaFolio


					Application.DoEvents()

					' The counter advances only on success; the progress message uses the
					' document's position in the batch.
					i += 1

				End If
#End Region

			Next

		Catch ex As Exception
			' An exception here ends the rest of the batch and is counted in HasAnError. Movements
			' already added for the current document are not rolled back.
			MessageBox.Show("CicloPrincipal_Facturas:" & ex.Message)
			HasAnError += 1
		End Try
	End Sub


#End Region


End Class
