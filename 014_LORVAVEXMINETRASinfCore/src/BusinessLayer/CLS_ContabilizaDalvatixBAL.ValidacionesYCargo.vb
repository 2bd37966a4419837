' Validates each invoice row's withheld ISR, withheld IVA and tip against the configured ledger
' accounts, makes sure an adjustment account exists, and builds the debit ("cargo") lines of the
' accounting voucher for an invoice. The two withholding checks add up the invoice's concept lines
' from obtenConceptosFactura, write the sum back into the invoice row, and mark the row as not
' importable, with a message, when the matching account field is blank. The tip check reports
' through its return value instead of the row. The two cargo builders read the class fields
' idCaptura_PolizaCxC, versPoliza and FacturasAPolizasDolaresAsientoComplementaria, and each call
' adds its amount to the shared running totals TotalCargos or TotalCreditos. insertaMovto_Cargo
' appends a DataRow to ePoliza_Dataset, while InsertaCargo returns a CLS_PolizaInfo object.
Imports eFacturasCore.Core.common
Imports eFacturasCore.Fiscal
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.PROCNASA


Namespace BusinessLayer
Partial Public Class CLS_ContabilizaDalvatixBAL


#Region "Funciones"

    ''' <summary>
    ''' Requires the invoice row to have NUM_DOC, RetencionISR, EstatusImportacion and Mensaje
    ''' columns. For example, concept amounts of 10.5, DBNull and 4.5 store 15 in RetencionISR.
    ''' </summary>
    Private Function Valida_ISR(ByVal RowFactura As System.Data.DataRow) As String
        Try
            Dim retencionISR As Double = 0
            Dim rowsConceptos() As DataRow = obtenConceptosFactura(RowFactura("NUM_DOC"))
            If Not rowsConceptos Is Nothing AndAlso rowsConceptos.Length > 0 Then
                For Each rowConcepto In rowsConceptos
                    ' A DBNull detail amount counts as zero, and a null or empty concept array
                    ' leaves the sum at 0.
                    retencionISR += IIf(IsDBNull(rowConcepto("IsrRetImporteDET")) = True, 0, rowConcepto("IsrRetImporteDET"))
                Next
            End If

            ' The sum is written even when it is zero, but only a nonzero sum leads to the account
            ' check.
            RowFactura("RetencionISR") = retencionISR
            If retencionISR <> 0 Then
                If cuenta_ISR Is Nothing OrElse cuenta_ISR = "" Then
                    RowFactura("EstatusImportacion") = False
                    ' The text is concatenated onto whatever Mensaje already holds, so several
                    ' validations can add to the same row.
                    RowFactura("Mensaje") = RowFactura("Mensaje") & "La Factura tiene ISR, no está configurada la cuenta de ISR en el book 'eConfigGral'."
                End If
            End If

            ' Always returns an empty string when no exception occurs, because the outcome is
            ' recorded on the row itself.
            Return ""
        Catch ex As Exception
            ' The method name is put in front of the message so the caller can tell which
            ' validation failed.
            Throw New Exception(String.Format("Valida_ISR: {0}", ex.Message))
        End Try
    End Function

#Region "Propina"

    ''' <summary>
    ''' Follows the same steps as Valida_ISR, but sums IvaRetImporteDET into RetencionIVA and checks
    ''' cuenta_IVARetenido.
    ''' </summary>
    Protected Function Valida_IVARetenido(ByVal RowFactura As System.Data.DataRow) As String
        Try
            Dim retencionIVA As Double = 0
            Dim rowsConceptos() As DataRow = obtenConceptosFactura(RowFactura("NUM_DOC"))
            If Not rowsConceptos Is Nothing AndAlso rowsConceptos.Length > 0 Then
                For Each rowConcepto In rowsConceptos
                    retencionIVA += IIf(IsDBNull(rowConcepto("IvaRetImporteDET")) = True, 0, rowConcepto("IvaRetImporteDET"))
                Next
            End If

            RowFactura("RetencionIVA") = retencionIVA
            If retencionIVA <> 0 Then
                If cuenta_IVARetenido Is Nothing OrElse cuenta_IVARetenido = "" Then
                    RowFactura("EstatusImportacion") = False
                    RowFactura("Mensaje") = RowFactura("Mensaje") & "La Factura tiene IVA Retenido, no está configurada la cuenta de IVA Retenido en el book 'eConfigGral'."
                End If
            End If

            Return ""
        Catch ex As Exception
            Throw New Exception(String.Format("Valida_IVARetenido: {0}", ex.Message))
        End Try
    End Function


    ''' <summary>
    ''' Does not change the row. It returns the error text only when a Propina column exists, its
    ''' value is nonzero and cuenta_Propina is blank. A missing column or a DBNull tip gives "".
    ''' </summary>
    Private Function Valida_PropinaFront(ByVal RowFactura As System.Data.DataRow) As String
        Try
            Dim Propina As Double = 0
            If RowFactura.Table.Columns.Contains("Propina") Then
                Propina = IIf(IsDBNull(RowFactura("Propina")) = True, 0, RowFactura("Propina"))
                If Propina <> 0 Then
                    If cuenta_Propina Is Nothing OrElse cuenta_Propina = "" Then
                        Return "La Factura tiene Propina, no está configurada la cuenta de Propina en el book 'eConfigGral'."
                    End If
                End If
            End If

            Return ""
        Catch ex As Exception
            Throw New Exception(String.Format("Valida_PropinaFront: {0}", ex.Message))
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Runs only while cuenta_Ajuste is blank. Once the field is set, later calls do nothing.
    ''' </summary>
    Private Function Valida_CuentaAjuste() As String
        Try
            If cuenta_Ajuste Is Nothing OrElse cuenta_Ajuste = "" Then
                Dim cuentaContableBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
                ' The ledger accounts are verified before the configuration row points at one of
                ' them.
                cuentaContableBAL.VerifyCuentasContables()
                ' Loads the eConfigGral rows with num_doc > 0. If no row matches, Rows(0) throws
                ' and the error is wrapped below.
                Dim dsCfg As New CLS_BookDataset("eConfigGral", "num_doc > 0")
                ' A fixed account key is written into the first configuration row.
                dsCfg.HeaderTable.Rows(0)("CveCtaAjuste") = "6300000002"
                dsCfg.Update()
                ' The field is read back from the saved row, so the cached value matches what was
                ' stored.
                cuenta_Ajuste = dsCfg.HeaderTable.Rows(0)("CveCtaAjuste")
            End If

            Return ""
        Catch ex As Exception
            Throw New Exception(String.Format("Valida_CuentaAjuste: {0}", ex.Message))
        End Try
    End Function


    ''' <summary>
    ''' TipoMovto "F" books the invoice total and "D" books the discount. StatusFactura "C" marks a
    ''' cancellation, which moves the amount from Cargo to Credito.
    ''' </summary>
    Private Sub insertaMovto_Cargo(ByVal TipoMovto As String, ByVal StatusFactura As String, ByVal rowFactura As System.Data.DataRow, ByVal CveCtaContable As String, ByVal nextPolizaFolio As Integer)
        Try
            Dim rowPoliza As System.Data.DataRow
            rowPoliza = ePoliza_Dataset.HeaderTable.NewRow()
            rowPoliza("CveBusqueda1") = "FAC"
            rowPoliza("CveBusqueda2") = "FAC"
            ' Cancelled invoices are tagged "CAN" in both search keys instead of "FAC".
            If StatusFactura = "C" Then
                rowPoliza("CveBusqueda1") = "CAN"
                rowPoliza("CveBusqueda2") = "CAN"
            End If
            rowPoliza("Estatus") = "P"
            rowPoliza("CveCtaContable") = CveCtaContable
            rowPoliza("CveDepartamento") = "50"
            rowPoliza("EstatusDet") = 0
            rowPoliza("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)
            ' These assignments run in order, so the discount text replaces the invoice text, and
            ' the cancellation text replaces both. Every reference is limited to 150 characters.
            If TipoMovto = "F" Then rowPoliza("ReferenciaMovto") = Funciones.StringLimit("FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150)
            If TipoMovto = "D" Then rowPoliza("ReferenciaMovto") = Funciones.StringLimit("DESCUENTO FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial"), 150)
            If StatusFactura = "C" Then rowPoliza("ReferenciaMovto") = Funciones.StringLimit("CANCELA FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial"), 150)
            rowPoliza("FechaDocumento") = rowFactura("InvoiceDate")
            rowPoliza("FolioPoliza") = nextPolizaFolio
            rowPoliza("NumPoliza") = rowFactura("FolioNumber")
            rowPoliza("SerieReferencia") = rowFactura("FolioSerie")
            rowPoliza("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza("NumMovimiento") = 1
            Dim total As Double = 0
            total = rowFactura("TotalAPagar")
            Dim mon As String = IIf(IsDBNull(rowFactura("Moneda")) = True, "", rowFactura("Moneda"))
            ' A null Paridad goes through IIf as 1 before it becomes a Double.
            Dim Par As Double = IIf(IsDBNull(rowFactura("Paridad")) = True, 1, rowFactura("Paridad"))
            ' Conversion happens only when the flag is "S" and the currency is USD. For example,
            ' TotalAPagar 2000 with Paridad 20 gives 100. A null Paridad leaves the total
            ' unchanged.
            If FacturasAPolizasDolaresAsientoComplementaria = "S" Then
                If mon = "USD" Then
                    total = total / Par
                End If
            End If
            rowPoliza("Moneda") = mon
            rowPoliza("Paridad") = Par
            ' A normal invoice becomes a debit and a cancellation becomes a credit. Discount lines
            ' use Descuento without currency conversion, and the matching running total grows by
            ' the same amount.
            If StatusFactura <> "C" Then
                If TipoMovto = "F" Then rowPoliza("Cargo") = total
                If TipoMovto = "D" Then rowPoliza("Cargo") = rowFactura("Descuento")
                rowPoliza("Credito") = 0
                If TipoMovto = "F" Then TotalCargos = TotalCargos + total
                If TipoMovto = "D" Then TotalCargos = TotalCargos + rowFactura("Descuento")
            Else
                rowPoliza("Cargo") = 0
                If TipoMovto = "F" Then rowPoliza("Credito") = total
                If TipoMovto = "D" Then rowPoliza("Credito") = rowFactura("Descuento")
                If TipoMovto = "F" Then TotalCreditos = TotalCreditos + total
                If TipoMovto = "D" Then TotalCreditos = TotalCreditos + rowFactura("Descuento")
            End If
            ' Only invoice-total lines get a reference number and movement type. Discount lines
            ' leave these columns unset.
            If TipoMovto = "F" Then rowPoliza("NumReferencia") = rowFactura("FolioNumber")
            If TipoMovto = "F" Then rowPoliza("TipoMovimiento") = "F"
            rowPoliza("ReferPoliza") = ""
            ' Month and year come from InvoiceDate here, even for cancellations.
            rowPoliza("MesProceso") = Month(rowFactura("InvoiceDate"))
            rowPoliza("AnioProceso") = Year(rowFactura("InvoiceDate"))
            rowPoliza("RFCxml") = rowFactura("RFC").ToString.Trim()
            rowPoliza("UUIDxml") = rowFactura("UUID").ToString.Trim()
            ' MontoXML receives the converted invoice total for "D" lines as well, not the
            ' discount.
            rowPoliza("MontoXML") = total
            rowPoliza("versPoliza") = versPoliza
            ' The row is only added to the in-memory header table here. The running totals were
            ' updated above.
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)
            Exit Sub
        Catch ex As Exception
            Throw New Exception(String.Format("insertaMovto_Cargo: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Inserta en un objeto de tipo (CLS_PolizaInfo) los Datos para el Cargo del objeto (CLS_PolizaInfo)
    ''' </summary>
    ''' <param name="rowFactura"></param>
    ''' <returns>Regresa un objeto de tipo (CLS_PolizaInfo)</returns>
    Private Function InsertaCargo(ByVal TipoMovto As String, ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal CveCtaContable As String _
                                  , Optional ByVal CveDepartamentoContable As String = "", Optional ByVal ConceptoServicio As String = "" _
                                  , Optional ByVal FHAFacturaOriginalRefact As DateTime = Nothing) As CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo

        ' Unlike insertaMovto_Cargo, this builds a detached object, leaves FolioPoliza at 0, and
        ' uses the cancellation date for the voucher date on cancelled invoices.
        Try

            'CREAR UN NUEVO OBJETO DE POLIZASINFO EN EL CUAL SE INGRESARA LOS DATOS PARA LAS POLIZAS
            Dim Objeto_Polizas As New CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo

            'INSERTA LOS REGISTROS PARA EL CARGO
            With Objeto_Polizas
                .CveBusqueda1 = "FAC"
                .CveBusqueda2 = "FAC"
                .Estatus = "P"
                .CveCtaContable = CveCtaContable
                ' A blank or whitespace-only department falls back to "50".
                .CveDepartamento = If(Not String.IsNullOrWhiteSpace(CveDepartamentoContable), CveDepartamentoContable, "50")
                .EstatusDet = 0
                .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)
                ' The type code is trimmed and upper-cased before matching. Any code other than F
                ' or D leaves the reference, the reference number and the amount column unset.
                Select Case TipoMovto.Trim.ToUpper
                    Case "F"
                        .ReferenciaMovto = Funciones.StringLimit("FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & rowFactura.Item("NombreComercial"), 150)
                        .NumReferencia = rowFactura.Item("FolioNumber")
                        .TipoMovimiento = "F"
                    Case "D"
                        Objeto_Polizas.ReferenciaMovto = Funciones.StringLimit("DESCUENTO FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & rowFactura.Item("NombreComercial"), 150)
                End Select


                .FechaPoliza = rowFactura.Item("InvoiceDate")
                ' The comparison ignores case. A cancellation replaces the reference text and
                ' takes FechaPoliza from CancelledOn, which later sets MesProceso and AnioProceso.
                If String.Compare(StatusFactura, "C", True) = 0 Then
                    .CveBusqueda1 = "CAN"
                    .CveBusqueda2 = "CAN"
                    .ReferenciaMovto = Funciones.StringLimit("CANCELA FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & rowFactura.Item("NombreComercial"), 150)
                    .FechaPoliza = rowFactura.Item("CancelledOn")
                End If

                .FechaMovto = Now
                ' A DateTime parameter left as Nothing equals DateTime.MinValue, so the default
                ' falls back to InvoiceDate.
                .FechaDocumento = If(FHAFacturaOriginalRefact = Nothing, rowFactura.Item("InvoiceDate"), FHAFacturaOriginalRefact)
                .FolioPoliza = 0
                .NumPoliza = rowFactura.Item("FolioNumber")
                .SerieReferencia = rowFactura.Item("FolioSerie").ToString.Trim()
                .IdCapturaContable = idCaptura_PolizaCxC
                .NumMovimiento = 1
                .CopaConceptoServicio = If(Not String.IsNullOrWhiteSpace(ConceptoServicio), ConceptoServicio, "")

                Dim total As Double = 0
                total = rowFactura.Item("TotalAPagar")
                Dim mon As String = IIf(IsDBNull(rowFactura.Item("Moneda")) = True, "", rowFactura.Item("Moneda"))
                Dim Par As Double = IIf(IsDBNull(rowFactura.Item("Paridad")) = True, 1, rowFactura.Item("Paridad"))

                ' With the flag "S", only USD totals are divided. Otherwise, any currency other
                ' than MXN (including an empty one) is rounded through its foreign amount. For
                ' example, 1000 at Paridad 20.5 gives 48.78, then 999.99. Math.Round uses banker's
                ' rounding at exact midpoints.
                If FacturasAPolizasDolaresAsientoComplementaria = "S" Then
                    If mon = "USD" Then total /= Par
                ElseIf Not (mon = "MXN") Then
                    total = Math.Round(total / Par, 2)
                    total = total * Par
                End If

                .Moneda = mon
                .Paridad = Par

                ' The opposite column is zeroed first, then the debit or credit and its running
                ' total get the same amount.
                If String.Compare(StatusFactura, "C", True) <> 0 Then
                    Objeto_Polizas.Credito = 0
                    Select Case TipoMovto.Trim.ToUpper
                        Case "F"
                            .Cargo = total
                            TotalCargos += total
                        Case "D"
                            .Cargo = rowFactura.Item("Descuento")
                            TotalCargos += rowFactura.Item("Descuento")
                    End Select
                Else
                    Objeto_Polizas.Cargo = 0
                    Select Case TipoMovto.Trim.ToUpper
                        Case "F"
                            .Credito = total
                            TotalCreditos += total

                        Case "D"
                            .Credito = rowFactura.Item("Descuento")
                            TotalCreditos += rowFactura.Item("Descuento")
                    End Select
                End If

                .ReferPoliza = ""
                .RFCxml = rowFactura.Item("RFC").ToString.Trim()
                .UUIDxml = rowFactura.Item("UUID").ToString.Trim()
                ' MontoXML receives the adjusted total, which can differ from TotalAPagar after
                ' the conversion above.
                .MontoXML = total
                .versPoliza = versPoliza
                .MesProceso = .FechaPoliza.Month
                .AnioProceso = .FechaPoliza.Year
                ' The id is looked up with the same trimmed UUID that is stored in UUIDxml.
                .IdGuardata = GetIdGuardataComprobante(rowFactura.Item("UUID").ToString.Trim())
            End With

            Return Objeto_Polizas

        Catch ex As Exception
            Throw New Exception(String.Format("inserta_Cargo: {0}", ex.Message))
        End Try

    End Function


#End Region


End Class

End Namespace
