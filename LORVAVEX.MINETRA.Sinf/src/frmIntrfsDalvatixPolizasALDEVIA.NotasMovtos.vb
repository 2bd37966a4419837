' Builds the journal-entry rows for a credit note and appends them to ePoliza_Dataset.HeaderTable:
' one tax row and one row per concept line. A status of "C" turns each row into a cancellation. It
' switches the search keys to CAN, prefixes the reference with "CANCELA", dates the entry from
' CancelledOn and moves the amount from Cargo to Credito. Both methods share the form-level
' fechaPoliza_, idCaptura_PolizaCxC and the folio passed in by the caller, so rows for one note
' land under the same FolioPoliza.
Imports System.Data
Imports System.Data.SqlClient
Imports CFDLib
Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.Sinf
Imports SpreadsheetGear

Partial Public Class frmIntrfsDalvatixPolizasALDEVIA
    Inherits eBookGeneralRibbonForm

    ''' <summary>
    ''' Writes the tax row, always as movement number 2 in department "50"; an empty account key
    ''' falls back to cuenta_IVA16.
    ''' </summary>
    Private Sub insertaMovto_NotaIVA(StatusNotaCredito As String, rowFactura As DataRow, CveCtaIVA As String, nextPolizaFolio As Integer)
        Try
            Dim rowMovto As DataRow

            rowMovto = ePoliza_Dataset.HeaderTable.NewRow()

            rowMovto("CveBusqueda1") = "FAC"
            rowMovto("CveBusqueda2") = "FAC"

            ' Only the exact value "C" means cancellation; any other status, including empty,
            ' keeps the FAC keys.
            If StatusNotaCredito = "C" Then
                rowMovto("CveBusqueda1") = "CAN"
                rowMovto("CveBusqueda2") = "CAN"

            End If
            rowMovto("Estatus") = "P"

            If CveCtaIVA = "" Then
                CveCtaIVA = cuenta_IVA16
            End If

            rowMovto("CveCtaContable") = CveCtaIVA
            rowMovto("CveDepartamento") = "50"
            rowMovto("EstatusDet") = 0
            ' Serie and number are concatenated with no separator, e.g. serie "A" and number 15
            ' give "NOTA/A15 IVA".
            rowMovto("ReferenciaMovto") = "NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & "IVA"
            If StatusNotaCredito = "C" Then
                rowMovto("ReferenciaMovto") = "CANCELA NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & "IVA"
            End If

            rowMovto("FechaPoliza") = rowFactura("InvoiceDate")
            If StatusNotaCredito = "C" Then
                rowMovto("FechaPoliza") = rowFactura("CancelledOn")
            End If

            rowMovto("FechaMovto") = Now
            rowMovto("FolioPoliza") = nextPolizaFolio
            rowMovto("NumPoliza") = rowFactura("FolioNumber")
            rowMovto("IdCapturaContable") = idCaptura_PolizaCxC
            rowMovto("NumMovimiento") = 2
            rowMovto("Cargo") = rowFactura("IVACalculado")
            rowMovto("Credito") = 0
            ' The cancellation posts the same IVACalculado on the opposite side, so it offsets the
            ' original charge.
            If StatusNotaCredito = "C" Then
                rowMovto("Cargo") = 0
                rowMovto("Credito") = rowFactura("IVACalculado")
            End If
            rowMovto("NumReferencia") = 0
            rowMovto("ReferPoliza") = ""

            ' Month and year come from fechaPoliza_, not from the row's FechaPoliza, so a
            ' cancellation dated by CancelledOn still books in that processing period.
            Dim Mes As Integer = DateAndTime.Month(fechaPoliza_)
            Dim Año As Integer = DateAndTime.Year(fechaPoliza_)
            rowMovto("MesProceso") = Mes
            rowMovto("AnioProceso") = Año
            ePoliza_Dataset.HeaderTable.Rows.Add(rowMovto)
        Catch ex As Exception
            MessageBox.Show("insertaMovto_NotaIVA: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one row per concept; the caller supplies numMovto so concept movements stay distinct
    ''' from the tax row's fixed 2.
    ''' </summary>
    Private Sub insertaMovto_NotaConcepto(StatusNotaCredito As String, rowFactura As DataRow, rowConcepto As DataRow, nextPolizaFolio As Integer, numMovto As Integer)
        Try
            Dim claveProducto As String = rowConcepto("ClaveProducto")
            Dim FilasEncontradas() As DataRow
            ' Single quotes are doubled so a key such as O'X still forms a valid Select filter.
            FilasEncontradas = dt_Productos.Select("Clave = '" & Replace(claveProducto, "'", "''") & "'")
            Dim rowMovto As DataRow
            rowMovto = ePoliza_Dataset.HeaderTable.NewRow()
            rowMovto("CveBusqueda1") = "FAC"
            rowMovto("CveBusqueda2") = "FAC"
            If StatusNotaCredito = "C" Then
                rowMovto("CveBusqueda1") = "CAN"
                rowMovto("CveBusqueda2") = "CAN"
            End If
            rowMovto("Estatus") = "P"
            ' Only the first matching product is used; if none matches, indexing throws, the catch
            ' shows it, and this concept gets no row.
            rowMovto("CveCtaContable") = FilasEncontradas(0)("CveCtaContable").ToString.Trim
            rowMovto("CveDepartamento") = FilasEncontradas(0)("CveDeptoContable").ToString.Trim
            rowMovto("EstatusDet") = 0
            rowMovto("ReferenciaMovto") = "NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & claveProducto & "/" & FilasEncontradas(0)("Descripcion").ToString.Trim
            If StatusNotaCredito = "C" Then
                rowMovto("ReferenciaMovto") = "CANCELA NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & claveProducto & "/" & FilasEncontradas(0)("Descripcion").ToString.Trim
            End If
            rowMovto("FechaPoliza") = rowFactura("InvoiceDate")
            If StatusNotaCredito = "C" Then
                rowMovto("FechaPoliza") = rowFactura("CancelledOn")
            End If
            rowMovto("FechaMovto") = Now
            rowMovto("FolioPoliza") = nextPolizaFolio
            rowMovto("NumPoliza") = rowFactura("FolioNumber")
            rowMovto("IdCapturaContable") = idCaptura_PolizaCxC
            rowMovto("NumMovimiento") = numMovto

            ' Concept Importe is charged, or credited instead on cancellation, mirroring the tax
            ' row.
            rowMovto("Cargo") = rowConcepto("Importe")
            rowMovto("Credito") = 0
            If StatusNotaCredito = "C" Then
                rowMovto("Cargo") = 0
                rowMovto("Credito") = rowConcepto("Importe")
            End If
            rowMovto("NumReferencia") = 0
            rowMovto("ReferPoliza") = ""

            Dim Mes As Integer = DateAndTime.Month(fechaPoliza_)
            Dim Año As Integer = DateAndTime.Year(fechaPoliza_)
            rowMovto("MesProceso") = Mes
            rowMovto("AnioProceso") = Año
            ePoliza_Dataset.HeaderTable.Rows.Add(rowMovto)
        Catch ex As Exception
            MessageBox.Show("insertaMovto_NotaConcepto: " & ex.Message)
        End Try
    End Sub
End Class
