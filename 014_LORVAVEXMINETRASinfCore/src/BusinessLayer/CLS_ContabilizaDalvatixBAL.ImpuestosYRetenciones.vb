' Builds the journal-entry lines that post an invoice's taxes and withholdings: lodging tax, local
' "derecho" tax, withheld ISR and withheld IVA. Each tax has a function that fills a
' CLS_PolizaInfo entity and returns it, and the first three also have a Sub that writes the same
' data as a new row in ePoliza_Dataset.HeaderTable. Both paths read amounts from the invoice
' DataRow and update the class-level TotalCargos and TotalCreditos, so calling both for one
' invoice counts its amount twice in those totals. A status of "C" turns the posting into its
' reversal under the CAN keys, with debit and credit swapped.
Imports MinetraCore.v5._1._0._38
Imports MinetraCore.v5._1._0._38.DataServices
Imports MinetraCore.v5._1._0._38.EntityControl
Imports MinetraData.v5._1._0._38.DataAccessLayer
Imports MinetraData.v5._1._0._38
Imports MinetraLogic.v5._1._0._38

Imports System.Data.SqlClient

Imports LORVAVEX.MINETRA.CoreFoundation.ArCore.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports Procnasa.v5._1._0._38
Imports LORVAVEX.MINETRA.CoreFoundation.arCore
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.arCore.BusinessLayer
Imports Procnasa.FacturaElectronica.TimbradoBAL

Namespace BusinessLayer
	Partial Public Class CLS_ContabilizaDalvatixBAL

#Region "CONTABILIZA IMPUESTO SOBRE HOSPEDAJE"

		''' <summary>
		''' Returns the lodging-tax movement as an entity; it is typed only as Object because no
		''' return type is declared. The tax is posted as a credit, and for a cancelled invoice as a
		''' debit dated on the cancellation.
		''' </summary>
		Public Function Inserta_ISH(StatusFactura As String, rowFactura As DataRow, cuenta_ISH As String, FhaPoliza As Date)
			Try
				Dim poliza As New CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo


				With poliza
					.CveBusqueda1 = "FAC"
					.CveBusqueda2 = "FAC"
					.Estatus = "P"
					.CveCtaContable = cuenta_ISH
					.CveDepartamento = "50"
					.EstatusDet = 0
					.DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_ISH)
					' The reference joins serie, folio number and trade name behind a fixed label,
					' then passes the result to StringLimit with a limit of 150.
					.ReferenciaMovto = Procnasa.Funciones.StringLimit("IMPUESTO SOBRE HOSPEDAJE  FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150, Nothing)

					.FechaPoliza = FhaPoliza
					.FechaMovto = Now
					.FechaDocumento = CDate(rowFactura("InvoiceDate"))
					' The entity leaves FolioPoliza at 0, while the row-based Sub receives its
					' folio from the caller.
					.FolioPoliza = 0
					.NumPoliza = rowFactura("FolioNumber")
					.IdCapturaContable = idCaptura_PolizaCxC
					.NumMovimiento = 1
					.Cargo = 0
					.Credito = rowFactura("ISHimporte")

					' The credit is added to the running total before the status check, so the
					' cancel branch below must take it back out.
					TotalCreditos += rowFactura("ISHimporte")

					' Worked example for ISHimporte = 50 and status "C": TotalCreditos goes +50
					' then -50, for a net of 0, and TotalCargos goes +50, so the reversal lands
					' only on the debit side.
					If StatusFactura = "C" Then
						.CveBusqueda1 = "CAN"
						.CveBusqueda2 = "CAN"
						.Cargo = rowFactura("ISHimporte")
						.Credito = 0

						TotalCargos += rowFactura("ISHimporte")
						TotalCreditos -= rowFactura("ISHimporte")
						' A cancelled invoice must have a CancelledOn value, or CDate fails and
						' the catch rethrows. This replaces FhaPoliza, so the period set below
						' follows the cancellation date.
						.FechaPoliza = CDate(rowFactura("CancelledOn"))
					End If
					.NumReferencia = 0
					.ReferPoliza = ""
					.versPoliza = versPoliza

					' The period is taken from FechaPoliza after the cancel branch, so it is
					' either FhaPoliza or the cancellation date.
					.MesProceso = .FechaPoliza.Month
					.AnioProceso = .FechaPoliza.Year
				End With

				Return poliza


			Catch ex As Exception
				' Only the message is kept, prefixed with the method name; the original exception
				' is not attached as InnerException, so its type and stack are lost.
				Throw New Exception("inserta_ISH: " & ex.Message)
			End Try
		End Function

		''' <summary>
		''' Same lodging-tax movement as Inserta_ISH, written directly as a new row in the shared
		''' ePoliza_Dataset header table under the folio the caller supplies.
		''' </summary>
		Sub insertaMovto_ISH(StatusFactura As String, rowFactura As DataRow, cuenta_ISH As String, nextPolizaFolio As Integer, FhaPoliza As Date)
			Try
				Dim newRow As DataRow
				newRow = ePoliza_Dataset.HeaderTable.NewRow
				newRow("CveBusqueda1") = "FAC"
				newRow("CveBusqueda2") = "FAC"
				' The search keys are switched to CAN here, before the amounts are set; the debit
				' and credit swap happens further down.
				If StatusFactura = "C" Then
					newRow("CveBusqueda1") = "CAN"
					newRow("CveBusqueda2") = "CAN"
				End If
				newRow("Estatus") = "P"
				newRow("CveCtaContable") = cuenta_ISH
				newRow("CveDepartamento") = "50"
				newRow("EstatusDet") = 0
				newRow("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_ISH)
				newRow("ReferenciaMovto") = Procnasa.Funciones.StringLimit("IMPUESTO SOBRE HOSPEDAJE  FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150, Nothing)

				newRow("FechaPoliza") = FhaPoliza
				newRow("FechaMovto") = Now
				newRow("FechaDocumento") = rowFactura("InvoiceDate")
				' The caller owns folio numbering; this row simply stores the value it receives.
				newRow("FolioPoliza") = nextPolizaFolio
				newRow("NumPoliza") = rowFactura("FolioNumber")
				newRow("IdCapturaContable") = idCaptura_PolizaCxC
				newRow("NumMovimiento") = 1
				newRow("Cargo") = 0
				newRow("Credito") = rowFactura("ISHimporte")

				TotalCreditos += rowFactura("ISHimporte")

				' For ISHimporte = 50 and status "C", the row ends with Cargo 50 and Credito 0,
				' and the totals move exactly as in Inserta_ISH.
				If StatusFactura = "C" Then
					newRow("Cargo") = rowFactura("ISHimporte")
					newRow("Credito") = 0

					TotalCargos += rowFactura("ISHimporte")
					TotalCreditos -= rowFactura("ISHimporte")
				End If
				newRow("NumReferencia") = 0
				newRow("ReferPoliza") = ""

				' Here the period comes from the invoice date, and FechaPoliza stays FhaPoliza
				' even for a cancelled invoice, unlike the entity path, which uses CancelledOn.
				newRow("MesProceso") = DateAndTime.Month(CDate(rowFactura("InvoiceDate")))
				newRow("AnioProceso") = DateAndTime.Year(CDate(rowFactura("InvoiceDate")))
				newRow("versPoliza") = versPoliza
				' The row is only added to the in-memory table; nothing in this method writes it
				' to the database.
				ePoliza_Dataset.HeaderTable.Rows.Add(newRow)

			Catch ex As Exception
				Throw New Exception("insertaMovto_ISH: " & ex.Message)
			End Try
		End Sub
#End Region

#Region "CONTABILIZA IMPUESTO DERECHO"
		''' <summary>
		''' Local "derecho" tax, read from ImpLocTrasladoImporte. It follows the same credit-side
		''' pattern as the lodging tax, so cancelling moves the amount to the debit side.
		''' </summary>
		Function Inserta_ImpDerecho(StatusFactura As String, rowFactura As DataRow, cuenta_ImpDerecho As String, FhaPoliza As Date)
			Try
				Dim poliza As New CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo

				With poliza
					.CveBusqueda1 = "FAC"
					.CveBusqueda2 = "FAC"
					.Estatus = "P"
					.CveCtaContable = cuenta_ImpDerecho
					.CveDepartamento = "50"
					.EstatusDet = 0
					.DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_ImpDerecho)
					.ReferenciaMovto = Procnasa.Funciones.StringLimit("IMPUESTO LOCAL DERECHO  FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150, Nothing)

					.FechaPoliza = FhaPoliza
					.FechaMovto = Now
					.FechaDocumento = CDate(rowFactura("InvoiceDate"))
					.FolioPoliza = 0
					.NumPoliza = rowFactura("FolioNumber")
					.IdCapturaContable = idCaptura_PolizaCxC
					.NumMovimiento = 1
					.Cargo = 0
					.Credito = rowFactura("ImpLocTrasladoImporte")
					TotalCreditos += rowFactura("ImpLocTrasladoImporte")

					.NumReferencia = 0
					.ReferPoliza = ""
					.versPoliza = versPoliza


					' The branch runs after NumReferencia, ReferPoliza and versPoliza are set, but
					' it touches none of them, so the result matches the lodging-tax order.
					If StatusFactura = "C" Then
						.CveBusqueda1 = "CAN"
						.CveBusqueda2 = "CAN"
						.Cargo = rowFactura("ImpLocTrasladoImporte")
						.Credito = 0

						TotalCargos += rowFactura("ImpLocTrasladoImporte")
						TotalCreditos -= rowFactura("ImpLocTrasladoImporte")
						.FechaPoliza = CDate(rowFactura("CancelledOn"))
					End If

					' With status "C", these take the month and year of CancelledOn, since
					' FechaPoliza was replaced just above.
					.MesProceso = .FechaPoliza.Month
					.AnioProceso = .FechaPoliza.Year
				End With

				Return poliza

			Catch ex As Exception
				Throw New Exception("inserta_ImpDerecho:    " & ex.Message)
			End Try
		End Function

		''' <summary>
		''' Row-based twin of Inserta_ImpDerecho: the folio comes from the caller and the period
		''' from InvoiceDate.
		''' </summary>
		Sub insertaMovto_ImpDerecho(StatusFactura As String, rowFactura As DataRow, cuenta_ImpDerecho As String, nextPolizaFolio As Integer, FhaPoliza As Date)
			Try
				Dim newRow As DataRow
				newRow = ePoliza_Dataset.HeaderTable.NewRow
				newRow("CveBusqueda1") = "FAC"
				newRow("CveBusqueda2") = "FAC"
				If StatusFactura = "C" Then
					newRow("CveBusqueda1") = "CAN"
					newRow("CveBusqueda2") = "CAN"
				End If
				newRow("Estatus") = "P"
				newRow("CveCtaContable") = cuenta_ImpDerecho
				newRow("CveDepartamento") = "50"
				newRow("EstatusDet") = 0
				newRow("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_ImpDerecho)
				newRow("ReferenciaMovto") = Procnasa.Funciones.StringLimit("IMPUESTO LOCAL DERECHO  FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150, Nothing)

				newRow("FechaPoliza") = FhaPoliza
				newRow("FechaMovto") = Now
				newRow("FechaDocumento") = rowFactura("InvoiceDate")
				newRow("FolioPoliza") = nextPolizaFolio
				newRow("NumPoliza") = rowFactura("FolioNumber")
				newRow("IdCapturaContable") = idCaptura_PolizaCxC
				newRow("NumMovimiento") = 1
				newRow("Cargo") = 0
				newRow("Credito") = rowFactura("ImpLocTrasladoImporte")
				TotalCreditos += rowFactura("ImpLocTrasladoImporte")

				If StatusFactura = "C" Then
					newRow("Cargo") = rowFactura("ImpLocTrasladoImporte")
					newRow("Credito") = 0

					TotalCargos += rowFactura("ImpLocTrasladoImporte")
					TotalCreditos -= rowFactura("ImpLocTrasladoImporte")
				End If
				newRow("NumReferencia") = 0
				newRow("ReferPoliza") = ""

				' The period comes from InvoiceDate whatever the status, as in the lodging-tax
				' row.
				newRow("MesProceso") = DateAndTime.Month(CDate(rowFactura("InvoiceDate")))
				newRow("AnioProceso") = DateAndTime.Year(CDate(rowFactura("InvoiceDate")))
				newRow("versPoliza") = versPoliza
				ePoliza_Dataset.HeaderTable.Rows.Add(newRow)

			Catch ex As Exception
				Throw New Exception("insertaMovto_ImpDerecho: " & ex.Message)
			End Try
		End Sub

#End Region

#Region "CONTABILIZA IMPUESTO SOBRE RENTA"
		''' <summary>
		''' Withheld ISR works the opposite way to the two taxes above: the invoice posts
		''' RetencionISR as a debit, and a cancellation moves it to the credit side.
		''' </summary>
		Function Inserta_ISR(StatusFactura As String, rowFactura As DataRow, cuenta_ISR As String, FhaPoliza As Date)
			Try
				Dim poliza As New CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo

				With poliza
					.CveBusqueda1 = "FAC"
					.CveBusqueda2 = "FAC"
					.Estatus = "P"
					.CveCtaContable = cuenta_ISR
					.CveDepartamento = "50"
					.EstatusDet = 0
					.DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_ISR)
					.ReferenciaMovto = Procnasa.Funciones.StringLimit("IMPUESTO SOBRE RENTA  FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150, Nothing)

					.FechaPoliza = FhaPoliza
					.FechaMovto = Now
					.FechaDocumento = CDate(rowFactura("InvoiceDate"))
					.FolioPoliza = 0
					.NumPoliza = rowFactura("FolioNumber")
					.IdCapturaContable = idCaptura_PolizaCxC
					.NumMovimiento = 1
					' Worked example for RetencionISR = 10 and status "C": TotalCargos goes +10
					' then -10, for a net of 0, and TotalCreditos goes +10, leaving Cargo 0 and
					' Credito 10.
					.Cargo = rowFactura("RetencionISR")
					.Credito = 0

					TotalCargos += rowFactura("RetencionISR")
					' The keys, sides and FechaPoliza are all replaced inside the branch, so an
					' invoice that is not cancelled keeps the FAC keys and FhaPoliza.
					If StatusFactura = "C" Then
						.CveBusqueda1 = "CAN"
						.CveBusqueda2 = "CAN"
						.Cargo = 0
						.Credito = rowFactura("RetencionISR")

						TotalCargos -= rowFactura("RetencionISR")
						TotalCreditos += rowFactura("RetencionISR")
						.FechaPoliza = CDate(rowFactura("CancelledOn"))
					End If
					.NumReferencia = 0
					.ReferPoliza = ""
					.versPoliza = versPoliza

					.MesProceso = .FechaPoliza.Month
					.AnioProceso = .FechaPoliza.Year
				End With

				Return poliza
			Catch ex As Exception
				Throw New Exception("inserta_ISH: " & ex.Message)
			End Try
		End Function

		''' <summary>
		''' Row-based twin of Inserta_ISR, with a debit on the invoice and a credit on cancellation.
		''' The folio comes from the caller and the period from InvoiceDate.
		''' </summary>
		Sub insertaMovto_ISR(StatusFactura As String, rowFactura As DataRow, cuenta_ISR As String, nextPolizaFolio As Integer, FhaPoliza As Date)
			Try
				Dim newRow As DataRow
				newRow = ePoliza_Dataset.HeaderTable.NewRow
				newRow("CveBusqueda1") = "FAC"
				newRow("CveBusqueda2") = "FAC"
				If StatusFactura = "C" Then
					newRow("CveBusqueda1") = "CAN"
					newRow("CveBusqueda2") = "CAN"
				End If
				newRow("Estatus") = "P"
				newRow("CveCtaContable") = cuenta_ISR
				newRow("CveDepartamento") = "50"
				newRow("EstatusDet") = 0
				newRow("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_ISR)
				newRow("ReferenciaMovto") = Procnasa.Funciones.StringLimit("IMPUESTO SOBRE RENTA  FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150, Nothing)

				newRow("FechaPoliza") = FhaPoliza
				newRow("FechaMovto") = Now
				newRow("FechaDocumento") = rowFactura("InvoiceDate")
				newRow("FolioPoliza") = nextPolizaFolio
				newRow("NumPoliza") = rowFactura("FolioNumber")
				newRow("IdCapturaContable") = idCaptura_PolizaCxC
				newRow("NumMovimiento") = 1
				newRow("Cargo") = rowFactura("RetencionISR")
				newRow("Credito") = 0

				TotalCargos += rowFactura("RetencionISR")
				' The cancel branch reverses only the amounts. The CAN keys were set earlier, and
				' FechaPoliza keeps FhaPoliza.
				If StatusFactura = "C" Then
					newRow("Cargo") = 0
					newRow("Credito") = rowFactura("RetencionISR")

					TotalCargos -= rowFactura("RetencionISR")
					TotalCreditos += rowFactura("RetencionISR")
				End If
				newRow("NumReferencia") = 0
				newRow("ReferPoliza") = ""

				newRow("MesProceso") = DateAndTime.Month(CDate(rowFactura("InvoiceDate")))
				newRow("AnioProceso") = DateAndTime.Year(CDate(rowFactura("InvoiceDate")))
				newRow("versPoliza") = versPoliza
				ePoliza_Dataset.HeaderTable.Rows.Add(newRow)

			Catch ex As Exception
				Throw New Exception("insertaMovto_ISR: " & ex.Message)
			End Try
		End Sub
#End Region

#Region "CONTABILIZA IVARetenido"
		''' <summary>
		''' Withheld IVA, built as an entity only, with the same debit-then-reversal pattern as ISR.
		''' FolioPoliza on the result is still set to 0, not to the FolioPoliza argument.
		''' </summary>
		Function Inserta_IVARetenido(StatusFactura As String, rowFactura As DataRow, cuenta_IVARetenido As String, FhaPoliza As Date, FolioPoliza As Long)
			Try
				Dim poliza As New CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo

				With poliza
					.CveBusqueda1 = "FAC"
					.CveBusqueda2 = "FAC"
					.Estatus = "P"
					.CveCtaContable = cuenta_IVARetenido
					.CveDepartamento = "50"
					.EstatusDet = 0
					.DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_IVARetenido)
					.ReferenciaMovto = Procnasa.Funciones.StringLimit("IVA RETENIDO FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150, Nothing)

					.FechaPoliza = FhaPoliza
					.FechaMovto = Now
					.FechaDocumento = CDate(rowFactura("InvoiceDate"))
					.FolioPoliza = 0
					.NumPoliza = rowFactura("FolioNumber")
					.IdCapturaContable = idCaptura_PolizaCxC
					.NumMovimiento = 1
					' RetencionIVA starts on the debit side, so for an amount of 16 and status
					' "C", TotalCargos nets to 0 and TotalCreditos grows by 16.
					.Cargo = rowFactura("RetencionIVA")
					.Credito = 0

					TotalCargos += rowFactura("RetencionIVA")
					' A cancelled invoice again needs CancelledOn, which redates the entry and,
					' through the lines below, its period.
					If StatusFactura = "C" Then
						.CveBusqueda1 = "CAN"
						.CveBusqueda2 = "CAN"
						.Cargo = 0
						.Credito = rowFactura("RetencionIVA")

						TotalCargos -= rowFactura("RetencionIVA")
						TotalCreditos += rowFactura("RetencionIVA")
						.FechaPoliza = CDate(rowFactura("CancelledOn"))
					End If
					.NumReferencia = 0
					.ReferPoliza = ""
					.versPoliza = versPoliza

					' Month and year are computed last, so they reflect any cancellation redating.
					.MesProceso = .FechaPoliza.Month
					.AnioProceso = .FechaPoliza.Year
				End With

				Return poliza
			Catch ex As Exception
				Throw New Exception("inserta_IVARetenido: " & ex.Message)
			End Try
		End Function
#End Region

	End Class

End Namespace
