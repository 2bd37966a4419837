' Builds the accounting entry lines (pólizas) for one invoice row: a charge line for the invoice
' total or discount, a VAT line, and one credit line per product concept. Three builders return a
' CLS_PolizaInfo for the caller to collect, while insertaMovto_IVA appends its line straight to
' ePoliza_Dataset.HeaderTable. Every builder adds to the class-level TotalCargos and
' TotalCreditos, so those running sums reflect all lines built since the caller last reset them.
' When the invoice status is "C", the search keys become "CAN", the reference gets a "CANCELA"
' prefix, the posting date becomes CancelledOn, and credits turn into charges.
Imports LORVAVEX.MINETRA.CoreFoundation

Namespace BusinessLayer
Partial Public Class CLS_ContabilizaDalvatixBAL

    Private Function InsertaCargoCtaBaja _
        (ByVal TipoMovto As String, _
         ByVal StatusFactura As String, ByVal rowFactura As DataRow, _
         ByVal CveCtaContable As String,
         Optional ByVal CveDepartamentoContable As String = "",
         Optional ByVal ConceptoServicio As String = "",
         Optional ByVal FHAFacturaOriginalRefact As Date = Nothing) As eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo

        Try

            Dim NewPoliza As New eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo
            With NewPoliza
                .CveBusqueda1 = "FAC"
                .CveBusqueda2 = "FAC"
                .Estatus = "P"
                .CveCtaContable = CveCtaContable
                ' A blank or whitespace department falls back to department "50", the same fixed
                ' department that the VAT lines use.
                .CveDepartamento = If(String.IsNullOrWhiteSpace(CveDepartamentoContable), "50", CveDepartamentoContable)
                .EstatusDet = 0
                .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)

                ' Only "F" and "D" are handled, after trimming and upper-casing. Any other value
                ' leaves ReferenciaMovto unset unless the cancel block below fills it.
                ' NumReferencia and TipoMovimiento are set only for "F".
                Select Case TipoMovto.Trim.ToUpper
                    Case "F"
                        .ReferenciaMovto = LORVAVEX.PROCNASA.Funciones.StringLimit("FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150, Nothing)
                        .NumReferencia = rowFactura("FolioNumber")
                        .TipoMovimiento = "F"
                    Case "D"
                        NewPoliza.ReferenciaMovto = LORVAVEX.PROCNASA.Funciones.StringLimit("DESCUENTO FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial"), 150, Nothing)
                End Select
                .FechaPoliza = rowFactura("InvoiceDate")

                ' The comparison ignores case, so "c" also counts as cancelled. This block runs
                ' after the type switch, so its reference and CancelledOn date replace the ones
                ' set above.
                If String.Compare(StatusFactura, "C", True) = 0 Then
                    .CveBusqueda1 = "CAN"
                    .CveBusqueda2 = "CAN"
                    .ReferenciaMovto = LORVAVEX.PROCNASA.Funciones.StringLimit("CANCELA FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial"), 150, Nothing)
                    .FechaPoliza = rowFactura("CancelledOn")
                End If

                .FechaMovto = Now
                ' An omitted FHAFacturaOriginalRefact is the default Date, so the document date
                ' stays the invoice date unless an original invoice date is supplied for a
                ' re-invoice.
                .FechaDocumento = CType(If(FHAFacturaOriginalRefact = Nothing, rowFactura("InvoiceDate"), FHAFacturaOriginalRefact), Date)
                .FolioPoliza = 0
                .NumPoliza = rowFactura("FolioNumber")

                .SerieReferencia = rowFactura("FolioSerie").ToString.Trim

                .IdCapturaContable = idCaptura_PolizaCxC
                .NumMovimiento = 1
                .CopaConceptoServicio = If(String.IsNullOrWhiteSpace(ConceptoServicio), "", ConceptoServicio)

                Dim Monto As Double = 0
                Monto = rowFactura("TotalAPagar")
                ' A null currency becomes "" and a null exchange rate becomes 1, so the division
                ' below never sees DBNull.
                Dim Moneda As String = CType(IIf(IsDBNull(rowFactura("Moneda")), "", rowFactura("Moneda")), String)
                Dim Paridad As Double = CType(IIf(IsDBNull(rowFactura("Paridad")), 1, rowFactura("Paridad")), Double)

                ' With the complementary-dollar setting "S", a USD total is divided by the rate
                ' into dollars. For example, 1730 at 17.30 gives 100.00. Other currencies keep the
                ' local amount.
                If FacturasAPolizasDolaresAsientoComplementaria = "S" Then
                    If Moneda = "USD" Then
                        Monto = Monto / Paridad
                    End If
                Else
                    ' Any currency other than "MXN", including a blank one, is rounded in the
                    ' foreign unit and converted back. For example, 1000 at 17.3 gives 57.80, then
                    ' 57.80 × 17.3 = 999.94.
                    If Moneda <> "MXN" Then
                        Monto = Math.Round(Monto / Paridad, 2)
                        Monto *= Paridad
                    End If
                End If
                Monto = Math.Round(Monto, 2)
                .Moneda = Moneda
                .Paridad = Paridad


                ' Cargo and the running total are assigned only for a cancelled invoice. For any
                ' other status this method sets neither Cargo nor Credito.
                If String.Compare(StatusFactura, "C", True) = 0 Then
                    NewPoliza.Credito = 0
                    Select Case TipoMovto.Trim.ToUpper
                        Case "F"
                            .Cargo = Monto
                            TotalCargos += Monto
                        Case "D"
                            ' The line carries the discount rounded to two decimals, but
                            ' TotalCargos adds the unrounded value, so totals can differ from the
                            ' sum of lines by fractions of a cent.
                            .Cargo = Math.Round(rowFactura("Descuento"), 2)
                            TotalCargos += rowFactura("Descuento")
                    End Select
                End If

                .ReferPoliza = ""
                .RFCxml = rowFactura("RFC").ToString.Trim
                .UUIDxml = rowFactura("UUID").ToString.Trim
                ' MontoXML keeps the converted, rounded total even for a "D" line, whose Cargo
                ' holds the discount instead.
                .MontoXML = Monto
                .versPoliza = versPoliza
                ' The period comes from FechaPoliza after any cancel override, so a cancelled
                ' invoice is filed in the month of CancelledOn.
                .MesProceso = .FechaPoliza.Month
                .AnioProceso = .FechaPoliza.Year
                .IdGuardata = GetIdGuardataComprobante(rowFactura("UUID").ToString.Trim)

            End With

            Return NewPoliza

        Catch ex As Exception
            ' Only the message is carried into the new exception, prefixed with the method name so
            ' the caller can tell which builder failed.
            Throw New Exception(String.Format("inserta_Cargo: {0}", ex.Message))
        End Try

    End Function

    ''' <summary>
    ''' Writes VAT as movement 2 directly into HeaderTable under the caller's folio, instead of
    ''' returning an object as Inserta_IVA does.
    ''' </summary>
    Private Sub insertaMovto_IVA(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal CveCtaIVA As String, ByVal nextPolizaFolio As Integer)

        Try

            Dim rowPoliza As DataRow = Me.ePoliza_Dataset.HeaderTable.NewRow
            rowPoliza("CveBusqueda1") = "FAC"
            rowPoliza("CveBusqueda2") = "FAC"
            rowPoliza("SerieReferencia") = rowFactura("FolioSerie")

            If StatusFactura = "C" Then
                rowPoliza("CveBusqueda1") = "CAN"
                rowPoliza("CveBusqueda2") = "CAN"
            End If
            rowPoliza("Estatus") = "P"
            rowPoliza("CveCtaContable") = CveCtaIVA
            rowPoliza("CveDepartamento") = "50"
            rowPoliza("EstatusDet") = 0
            rowPoliza("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIVA)
            rowPoliza("ReferenciaMovto") = LORVAVEX.PROCNASA.Funciones.StringLimit("FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & "IVA", 150, Nothing)

            If StatusFactura = "C" Then
                rowPoliza("ReferenciaMovto") = LORVAVEX.PROCNASA.Funciones.StringLimit("CANCELA FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & "IVA", 150, Nothing)
            End If
            rowPoliza("FechaPoliza") = rowFactura("InvoiceDate")

            If StatusFactura = "C" Then
                rowPoliza("FechaPoliza") = rowFactura("CancelledOn")
            End If

            rowPoliza("FechaMovto") = Now
            rowPoliza("FolioPoliza") = nextPolizaFolio
            rowPoliza("NumPoliza") = rowFactura("FolioNumber")
            rowPoliza("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza("NumMovimiento") = 2
            rowPoliza("Cargo") = 0
            ' The credit is first added to TotalCreditos unconditionally. A cancellation then
            ' moves it to the charge side, so the net effect is +IVA on charges and 0 on credits.
            rowPoliza("Credito") = rowFactura("IVACalculado")
            TotalCreditos += rowFactura("IVACalculado")
            If StatusFactura = "C" Then
                rowPoliza("Cargo") = rowFactura("IVACalculado")
                rowPoliza("Credito") = 0
                TotalCargos += rowFactura("IVACalculado")
                TotalCreditos -= rowFactura("IVACalculado")
            End If
            rowPoliza("NumReferencia") = 0
            rowPoliza("ReferPoliza") = ""
            ' The period uses InvoiceDate even for a cancelled invoice, unlike FechaPoliza above,
            ' which switches to CancelledOn.
            rowPoliza("MesProceso") = DateAndTime.Month(rowFactura("InvoiceDate"))
            rowPoliza("AnioProceso") = DateAndTime.Year(rowFactura("InvoiceDate"))
            rowPoliza("versPoliza") = versPoliza
            Me.ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)

        Catch ex As Exception
            Throw New Exception(String.Format("insertaMovto_IVA: {0}", ex.Message))
        End Try

    End Sub


    ''' <summary>
    ''' Returns a CLS_PolizaInfo typed as Object for VAT movement 2 with folio 0. It mirrors
    ''' insertaMovto_IVA's amounts and totals, but it does not touch the dataset.
    ''' </summary>
    Private Function Inserta_IVA _
        (ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal CveCtaIVA As String) As Object

        Try

            Dim NewPoliza As New eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo
            With NewPoliza
                .CveBusqueda1 = "FAC"
                .CveBusqueda2 = "FAC"
                .SerieReferencia = rowFactura("FolioSerie").ToString.Trim
                .FechaPoliza = rowFactura("InvoiceDate")
                .Estatus = "P"
                .CveCtaContable = CveCtaIVA
                .CveDepartamento = "50"
                .EstatusDet = 0
                .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIVA)
                .ReferenciaMovto = LORVAVEX.PROCNASA.Funciones.StringLimit("FAC/" + rowFactura("FolioSerie").ToString.Trim & rowFactura("FolioNumber") & " " & "IVA", 150, Nothing)
                .FechaMovto = Now
                .FolioPoliza = 0
                .NumPoliza = rowFactura("FolioNumber")
                .IdCapturaContable = idCaptura_PolizaCxC
                .NumMovimiento = 2
                .Cargo = 0
                ' The line amount is rounded to two decimals, while the running totals take the
                ' unrounded IVACalculado.
                .Credito = Math.Round(rowFactura("IVACalculado"), 2)
                TotalCreditos += rowFactura("IVACalculado")
                .NumReferencia = 0
                .ReferPoliza = ""
                .versPoliza = versPoliza
                If StatusFactura = "C" Then
                    .CveBusqueda1 = "CAN"
                    .CveBusqueda2 = "CAN"
                    .ReferenciaMovto = LORVAVEX.PROCNASA.Funciones.StringLimit("CANCELA FAC/" + rowFactura("FolioSerie").ToString.Trim & rowFactura("FolioNumber") & " " & "IVA", 150, Nothing)
                    .FechaPoliza = rowFactura("CancelledOn")
                    .Cargo = Math.Round(rowFactura("IVACalculado"), 2)
                    .Credito = 0
                    TotalCargos += rowFactura("IVACalculado")
                    TotalCreditos -= rowFactura("IVACalculado")
                End If
                ' Set after the cancel block, so a cancelled VAT line is filed in the month and
                ' year of CancelledOn.
                .MesProceso = .FechaPoliza.Month
                .AnioProceso = .FechaPoliza.Year
            End With

            Return NewPoliza

        Catch ex As Exception
            Throw New Exception(String.Format("inserta_IVA: {0}", ex.Message))
        End Try

    End Function

    ''' <summary>
    ''' Builds one credit line per invoice concept, with account and department taken from the
    ''' product catalog. numMovto is supplied by the caller so concepts can follow the charge and
    ''' VAT movements.
    ''' </summary>
    Private Function Inserta_Concepto _
        (ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal rowConcepto As DataRow, ByVal numMovto As Integer, _
            Optional ByVal CveConceptoServicio As String = "") As Object

        Try

            Dim NewPoliza As New eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo

            Dim CveProducto As String = rowConcepto("ClaveProducto")
            ' Only the first returned row is read. A Nothing result raises the catalog error
            ' below, and an empty array fails at rt(0), so both reach the caller wrapped by the
            ' Catch.
            Dim rt() As DataRow = obtenProducto(CveProducto)
            If rt IsNot Nothing Then
                With NewPoliza
                    .CveBusqueda1 = "FAC"
                    .CveBusqueda2 = "FAC"
                    .Estatus = "P"
                    .CveCtaContable = rt(0)("CveCtaContable").ToString.Trim
                    .CveDepartamento = rt(0)("CveDeptoContable").ToString.Trim
                    ' Passing a service concept switches the department from the product's
                    ' accounting department to its Departamento column.
                    If Not String.IsNullOrWhiteSpace(CveConceptoServicio) Then
                        .CveDepartamento = rt(0)("Departamento").ToString().Trim()
                    End If
                    .EstatusDet = 0
                    ' SerieReferencia is left at its default when the series is null. The
                    ' reference text below still concatenates the raw column.
                    If Not IsDBNull(rowFactura("FolioSerie")) Then
                        .SerieReferencia = rowFactura("FolioSerie")
                    End If

                    .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(rt(0)("CveCtaContable").ToString.Trim)
                    .ReferenciaMovto = LORVAVEX.PROCNASA.Funciones.StringLimit("FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & CveProducto & "/" & rt(0)("Descripcion").ToString.Trim, 150, Nothing)
                    .FechaPoliza = rowFactura("InvoiceDate")
                    .FechaMovto = Now
                    .FolioPoliza = 0
                    .NumPoliza = rowFactura("FolioNumber")
                    .IdCapturaContable = idCaptura_PolizaCxC
                    .NumMovimiento = numMovto
                    .CopaConceptoServicio = If(String.IsNullOrWhiteSpace(CveConceptoServicio), "", CveConceptoServicio)
                    .Cargo = 0
                    ' Each concept is credited its own Importe. A cancellation reverses it to a
                    ' charge with the same net effect on the totals as the VAT builders.
                    .Credito = Math.Round(rowConcepto("Importe"), 2)
                    TotalCreditos += rowConcepto("Importe")
                    If StatusFactura = "C" Then
                        .CveBusqueda1 = "CAN"
                        .CveBusqueda2 = "CAN"
                        .ReferenciaMovto = LORVAVEX.PROCNASA.Funciones.StringLimit("CANCELA FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & CveProducto & "/" & rt(0)("Descripcion").ToString.Trim, 150, Nothing)
                        .FechaPoliza = rowFactura("CancelledOn")
                        .Cargo = Math.Round(rowConcepto("Importe"), 2)
                        .Credito = 0
                        TotalCargos += rowConcepto("Importe")
                        TotalCreditos -= rowConcepto("Importe")
                    End If
                    ' Unlike the VAT lines, which use 0, concept lines reference the invoice folio
                    ' number.
                    .NumReferencia = rowFactura("FolioNumber")
                    .ReferPoliza = ""
                    .MesProceso = .FechaPoliza.Month
                    .AnioProceso = .FechaPoliza.Year
                    .versPoliza = versPoliza
                End With
            Else
                ' Raised inside the Try, so the caller receives this text prefixed with
                ' "inserta_Concepto:".
                Throw New Exception(String.Format("No se encontró el producto con clave {0} en el catálogo de productos", CveProducto))
            End If

            Return NewPoliza

        Catch ex As Exception
            Throw New Exception(String.Format("inserta_Concepto:  {0}", ex.Message))
        End Try

    End Function

End Class
End Namespace
