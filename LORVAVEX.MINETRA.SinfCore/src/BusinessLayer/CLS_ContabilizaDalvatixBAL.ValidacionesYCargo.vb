' Checks that each tax, tip and adjustment amount on an invoice row has a configured ledger
' account, and builds the debit or credit entry that posts the invoice total or discount to an
' accounting policy. The validators read the invoice DataRow, treat DBNull amounts as zero, and
' rely on account fields such as cuenta_ISH and cuenta_ISR set elsewhere in the class. Most return
' a message, with "" meaning passed. The ISR and retained-VAT checks instead write totals, status
' and message back into the row. Both entry builders take part in the running TotalCargos and
' TotalCreditos fields, so each must run exactly once per movement for those sums to match the
' entries produced.
Imports MinetraLogic
Imports System
Imports System.Data
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.Contable.BusinessLogic
Imports System.Linq
Imports LORVAVEX.PROCNASA

Namespace BusinessLayer


    Partial Public Class CLS_ContabilizaDalvatixBAL

#Region "Declaraciones"

        '***Definicion de Variables a Usar para Contabilizacion de las Facturas

#End Region
        ''' <summary>
        ''' Validacion de existencia de cuenta e Importe ISH
        ''' </summary>
        ''' <param name="RowFactura"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function Valida_ISH(RowFactura As DataRow) As String
            ' Returns "" when the row passes and a message when it does not; any failure, such as
            ' a missing column or a non-numeric value, is rethrown with the method name as prefix.
            Try
                ' Only a nonzero test is made, so negative amounts also require the account; for
                ' example ISHimporte -15 with an empty cuenta_ISH yields the message, while 0 or
                ' DBNull passes even if the account is missing.
                If CDbl(IIf(IsDBNull(RowFactura.Item("ISHimporte")), 0, RowFactura.Item("ISHimporte"))) <> 0 Then
                    If cuenta_ISH Is Nothing OrElse cuenta_ISH = "" Then
                        Return "La Factura tiene Impuesto Sobre Hospedaje, no está configurada la cuenta de ISH en el book 'eConfigGral'."
                    End If
                End If
                Return ""

            Catch ex As Exception
                Throw New Exception(String.Format("Valida_ISH: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Validacion de existencia de cuenta e Importe Impuesto Por Derecho
        ''' </summary>
        ''' <param name="RowFactura"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function Valida_ImpDerecho(RowFactura As DataRow) As String
            Try
                ' Same rule as the ISH check, applied to the ImpLocTrasladoImporte column and the
                ' cuenta_ImpDerecho account.
                If CDbl(IIf(IsDBNull(RowFactura.Item("ImpLocTrasladoImporte")), 0, RowFactura.Item("ImpLocTrasladoImporte"))) <> 0 Then
                    If cuenta_ImpDerecho Is Nothing OrElse cuenta_ImpDerecho = "" Then
                        Return "La Factura tiene Impuesto Local Derecho, no está configurada la cuenta en el book 'eConfigGral'."
                    End If
                End If
                Return ""

            Catch ex As Exception
                Throw New Exception(String.Format("Valida_ImpDerecho: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Validacion de existencia de cuenta e Importe de Ret. Imp. Impto. Local
        ''' </summary>
        ''' <param name="RowFactura"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function Valida_RetLocal(RowFactura As DataRow) As String
            Try
                ' Same rule applied to the retained local tax column ImpLocRetenidoImporte and the
                ' cuenta_ImpRetlocal account.
                If CDbl(IIf(IsDBNull(RowFactura.Item("ImpLocRetenidoImporte")), 0, RowFactura.Item("ImpLocRetenidoImporte"))) <> 0 Then
                    If cuenta_ImpRetlocal Is Nothing OrElse cuenta_ImpRetlocal = "" Then
                        Return "La Factura tiene Impuesto Local retenido, no está configurada la cuenta en el book 'eConfigGral'."
                    End If
                End If
                Return ""

            Catch ex As Exception
                Throw New Exception(String.Format("Valida_ImpDerecho: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Unlike the header-column checks, the retained ISR total is recalculated from the
        ''' invoice's concept lines, and problems are recorded on the row rather than returned.
        ''' </summary>
        Private Function Valida_ISR(RowFactura As DataRow) As String
            Try
                Dim TotalISR As Double = 0

                ' Concept lines are looked up by NUM_DOC; a DBNull or non-integer NUM_DOC makes
                ' CInt throw, which surfaces through the Catch.
                Dim rowsConcepto() As DataRow = obtenConceptosFactura(CInt(RowFactura.Item("NUM_DOC")))

                If Not rowsConcepto Is Nothing AndAlso rowsConcepto.Length > 0 Then
                    For Each RowDetFac As DataRow In rowsConcepto
                        ' IIf yields an Object added by late binding; DBNull lines count as zero,
                        ' so lines of 10.5, DBNull and 4.5 give TotalISR = 15.
                        TotalISR += IIf(IsDBNull(RowDetFac.Item("IsrRetImporteDET")), 0, RowDetFac.Item("IsrRetImporteDET"))
                    Next
                End If

                ' Written even when the total is zero, so any earlier RetencionISR value is
                ' overwritten on every call.
                RowFactura.Item("RetencionISR") = TotalISR
                If TotalISR <> 0 Then
                    ' A missing account sets EstatusImportacion to False and appends to Mensaje,
                    ' so several failed checks accumulate their texts on the same row.
                    If cuenta_ISR Is Nothing OrElse cuenta_ISR = "" Then
                        RowFactura.Item("EstatusImportacion") = False
                        RowFactura.Item("Mensaje") = RowFactura.Item("Mensaje") & "La Factura tiene ISR, no está configurada la cuenta de ISR en el book 'eConfigGral'."
                    End If

                End If
                ' The return value is always "", so a caller must inspect EstatusImportacion and
                ' Mensaje on the row to detect this failure.
                Return ""

            Catch ex As Exception
                Throw New Exception(String.Format("Valida_ISR: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Mirrors the ISR check for retained VAT, summing IvaRetImporteDET into RetencionIVA and
        ''' flagging the row when cuenta_IVARetenido is blank.
        ''' </summary>
        Protected Function Valida_IVARetenido(RowFactura As DataRow) As String
            Try
                Dim TotalIVARetenido As Double = 0

                Dim rowsConcepto() As DataRow = obtenConceptosFactura(CInt(RowFactura.Item("NUM_DOC")))

                If Not rowsConcepto Is Nothing AndAlso rowsConcepto.Length > 0 Then
                    For Each RowDetFac As DataRow In rowsConcepto
                        TotalIVARetenido += IIf(IsDBNull(RowDetFac.Item("IvaRetImporteDET")), 0, RowDetFac.Item("IvaRetImporteDET"))
                    Next
                End If

                RowFactura.Item("RetencionIVA") = TotalIVARetenido
                If TotalIVARetenido <> 0 Then
                    If cuenta_IVARetenido Is Nothing OrElse cuenta_IVARetenido = "" Then
                        RowFactura.Item("EstatusImportacion") = False
                        RowFactura.Item("Mensaje") = RowFactura.Item("Mensaje") & "La Factura tiene IVA Retenido, no está configurada la cuenta de IVA Retenido en el book 'eConfigGral'."
                    End If

                End If
                Return ""

            Catch ex As Exception
                Throw New Exception(String.Format("Valida_IVARetenido: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Valida cuenta e Importe Propina, cuenta se definira en el libro de configuración cuando se tenga.
        ''' </summary>
        ''' <param name="RowFactura"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function Valida_PropinaFront(RowFactura As DataRow) As String
            Try

                ' Columns.Contains comes first and AndAlso short-circuits, so tables without a
                ' Propina column pass without Item("Propina") ever being read.
                If RowFactura.Table.Columns.Contains("Propina") AndAlso CDbl(IIf(IsDBNull(RowFactura.Item("Propina")), 0, RowFactura.Item("Propina"))) <> 0 Then
                    If cuenta_Propina Is Nothing OrElse cuenta_Propina = "" Then
                        Return "La Factura tiene Propina, no está configurada la cuenta de Propina en el book 'eConfigGral'."
                    End If
                End If

                Return ""

            Catch ex As Exception
                Throw New Exception(String.Format("Valida_PropinaFront: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Instead of reporting a missing adjustment account, it writes a fixed account key into
        ''' the general configuration and caches it; it always returns "".
        ''' </summary>
        Private Function Valida_CuentaAjuste() As String
            Try
                If cuenta_Ajuste Is Nothing OrElse cuenta_Ajuste = "" Then
                    Dim CuentaBAL As New eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
                    ' Runs before the configuration row is touched, and only while cuenta_Ajuste
                    ' is still blank.
                    CuentaBAL.VerifyCuentasContables()

                    ' Loads the eConfigGral rows with num_doc > 0; if none exist, Rows(0) throws
                    ' and the error is rethrown with the method prefix.
                    Dim DatasetTmp As New eBook.BusinessLayer.CLS_BookDataset("eConfigGral", "num_doc > 0")
                    DatasetTmp.HeaderTable.Rows(0).Item("CveCtaAjuste") = "6300000002"
                    ' Update runs before the value is read back, so the cached account comes from
                    ' the row that was just written.
                    DatasetTmp.Update()

                    ' Caching the key in the field means later calls on the same instance skip the
                    ' whole block.
                    cuenta_Ajuste = DatasetTmp.HeaderTable.Rows(0).Item("CveCtaAjuste")
                End If
                Return ""

            Catch ex As Exception
                Throw New Exception(String.Format("Valida_CuentaAjuste: {0}", ex.Message))
            End Try
        End Function

#Region "Insercion de Movimiento a Poliza"

        ''' <summary>
        ''' Inserta un nueva Linea en el Libro eAPolizas, Ligando la Factura (XML) 
        ''' contra una cuenta contable y Departamento. Es usado para todos
        ''' los Cargos que se tienen que Contabilizar.
        ''' </summary>
        ''' <param name="TipoMovto">Determina si es un movimiento de Factura (F) o Descuento (D)</param>
        ''' <param name="rowFactura">Informacion de la Factura en Proceso</param>
        ''' <param name="CveCtaContable">Cuenta Contable al que se le cargara toda la Factura o Descuento</param>
        ''' <remarks></remarks>
        Private Sub insertaMovto_Cargo(TipoMovto As String, StatusFactura As String, rowFactura As DataRow, CveCtaContable As String, ByVal nextPolizaFolio As Integer)
            Try
                ' The row takes the header table's schema but is only added to the table at the
                ' end, after every field is set.
                Dim rowPoliza As DataRow = ePoliza_Dataset.HeaderTable.NewRow()
                rowPoliza.Item("CveBusqueda1") = "FAC"
                rowPoliza.Item("CveBusqueda2") = "FAC"

                ' Cancellation is tested case-sensitively here as "C", and it replaces the FAC
                ' search keys with CAN.
                If StatusFactura = "C" Then
                    rowPoliza.Item("CveBusqueda1") = "CAN"
                    rowPoliza.Item("CveBusqueda2") = "CAN"
                End If

                rowPoliza.Item("Estatus") = "P"
                rowPoliza.Item("CveCtaContable") = CveCtaContable
                ' The department is always "50" in this builder; InsertaCargo lets the caller
                ' choose it.
                rowPoliza.Item("CveDepartamento") = "50"
                rowPoliza.Item("EstatusDet") = 0
                rowPoliza.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)

                ' The F reference puts a space before NombreComercial; the discount and
                ' cancellation references do not. All are cut to 150 characters.
                If TipoMovto = "F" Then
                    rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & rowFactura.Item("NombreComercial"), 150, Nothing)
                End If

                If TipoMovto = "D" Then
                    rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("DESCUENTO FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & rowFactura.Item("NombreComercial"), 150, Nothing)
                End If

                ' Checked after the type-specific references, so a cancelled invoice always gets
                ' the CANCELA reference, whatever TipoMovto is.
                If StatusFactura = "C" Then
                    rowPoliza.Item("ReferenciaMovto") = Funciones.StringLimit("CANCELA FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & rowFactura.Item("NombreComercial"), 150, Nothing)
                End If

                rowPoliza.Item("FechaDocumento") = rowFactura.Item("InvoiceDate")
                ' The folio comes from the caller here, whereas InsertaCargo always sets 0.
                rowPoliza.Item("FolioPoliza") = nextPolizaFolio
                rowPoliza.Item("NumPoliza") = rowFactura.Item("FolioNumber")
                rowPoliza.Item("SerieReferencia") = rowFactura.Item("FolioSerie")
                rowPoliza.Item("IdCapturaContable") = idCaptura_PolizaCxC
                rowPoliza.Item("NumMovimiento") = 1


                'Hay que validar si este movimiento es del Descuento, los Asientos Complementarios no se Realizaran, ya que-
                'está calculado el Descuento con la Misma conversión que la Factura.
                Dim FacTotal As Double = 0
                ' CDbl throws on a DBNull TotalAPagar, which is rethrown through the Catch.
                FacTotal = CDbl(rowFactura.Item("TotalAPagar"))
                Dim Moneda As String = IIf(IsDBNull(rowFactura.Item("Moneda")), "", rowFactura.Item("Moneda"))
                ' A missing Paridad defaults to 1, so the division below leaves the amount
                ' unchanged.
                Dim Paridad As Double = CDbl(IIf(IsDBNull(rowFactura.Item("Paridad")), 1, rowFactura.Item("Paridad")))

                'Importes en Dolares, sólo si se solicitó realizar SIN asiento complementario...
                If FacturasAPolizasDolaresAsientoComplementaria = "S" Then
                    If Moneda = "USD" Then
                        FacTotal = FacTotal / Paridad
                    End If
                End If
                rowPoliza.Item("Moneda") = Moneda
                rowPoliza.Item("Paridad") = Paridad

                'Si la Factura NO esta Cancelada Cargara todos los Movimientos, de lo contrario, Abonara.
                If StatusFactura <> "C" Then
                    If TipoMovto = "F" Then
                        rowPoliza.Item("Cargo") = FacTotal
                    End If
                    If TipoMovto = "D" Then
                        ' The discount is taken raw from Descuento with no currency conversion, as
                        ' the comment above explains.
                        rowPoliza.Item("Cargo") = rowFactura.Item("Descuento")
                    End If

                    rowPoliza.Item("Credito") = 0

                    If TipoMovto = "F" Then
                        TotalCargos = TotalCargos + FacTotal
                    End If
                    If TipoMovto = "D" Then
                        TotalCargos = TotalCargos + rowFactura.Item("Descuento")
                    End If

                Else
                    rowPoliza.Item("Cargo") = 0

                    If TipoMovto = "F" Then
                        rowPoliza.Item("Credito") = FacTotal
                    End If

                    If TipoMovto = "D" Then
                        rowPoliza.Item("Credito") = rowFactura.Item("Descuento")
                    End If


                    If TipoMovto = "F" Then
                        TotalCreditos = TotalCreditos + FacTotal
                    End If
                    If TipoMovto = "D" Then
                        TotalCreditos = TotalCreditos + rowFactura.Item("Descuento")
                    End If

                End If

                ' NumReferencia and TipoMovimiento are set only for F movements; discount rows
                ' keep the table's defaults for these columns.
                If TipoMovto = "F" Then
                    rowPoliza.Item("NumReferencia") = rowFactura.Item("FolioNumber")
                End If

                If TipoMovto = "F" Then
                    rowPoliza.Item("TipoMovimiento") = "F"
                End If
                rowPoliza.Item("ReferPoliza") = ""
                ' The process month and year come from InvoiceDate even for cancellations, unlike
                ' InsertaCargo, which uses the cancellation date.
                rowPoliza.Item("MesProceso") = Month(rowFactura.Item("InvoiceDate"))
                rowPoliza.Item("AnioProceso") = Year(rowFactura.Item("InvoiceDate"))
                rowPoliza.Item("RFCxml") = rowFactura.Item("RFC").ToString.Trim
                rowPoliza.Item("UUIDxml") = rowFactura.Item("UUID").ToString.Trim
                ' MontoXML holds the invoice total for discount movements too, not the discount
                ' amount.
                rowPoliza.Item("MontoXML") = FacTotal
                rowPoliza.Item("versPoliza") = versPoliza

                ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)


            Catch ex As Exception
                Throw New Exception(String.Format("insertaMovto_Cargo: {0}", ex.Message))
            End Try
        End Sub

        ''' <summary>
        ''' Crea una nueva Linea para el Libro eAPolizas, Ligando la Factura (XML) 
        ''' contra una cuenta contable y Departamento. Es usado para todos
        ''' los Cargos que se tienen que Contabilizar.
        ''' </summary>
        ''' <param name="TipoMovto">Determina si es un movimiento de Factura (F) o Descuento (D)</param>
        ''' <param name="rowFactura">Informacion de la Factura en Proceso</param>
        ''' <param name="CveCtaContable">Cuenta Contable al que se le cargara toda la Factura o Descuento</param>
        ''' <remarks></remarks>
        Private Function InsertaCargo(TipoMovto As String, StatusFactura As String, rowFactura As DataRow, CveCtaContable As String, Optional CveDepartamentoContable As String = "",
                                      Optional ConceptoServicio As String = "", Optional FHAFacturaOriginalRefact As Date = Nothing) As eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo
            ' Builds and returns a CLS_PolizaInfo without adding it anywhere, yet it has already
            ' updated TotalCargos or TotalCreditos by the time it returns.
            Try
                Dim rowPoliza As New eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo
                With rowPoliza
                    .CveBusqueda1 = "FAC"
                    .CveBusqueda2 = "FAC"
                    .Estatus = "P"
                    .CveCtaContable = CveCtaContable
                    ' A blank or whitespace department falls back to "50".
                    .CveDepartamento = If(String.IsNullOrWhiteSpace(CveDepartamentoContable), "50", CveDepartamentoContable)
                    .EstatusDet = 0
                    .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)

                    ' TipoMovto is trimmed and upper-cased, so " f" counts as F; any other value
                    ' sets no reference, number or movement type here.
                    Select Case TipoMovto.Trim.ToUpper
                        Case Is = "F"
                            .ReferenciaMovto = Funciones.StringLimit("FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & rowFactura.Item("NombreComercial"), 150, Nothing)
                            .NumReferencia = rowFactura.Item("FolioNumber")
                            .TipoMovimiento = "F"
                        Case Is = "D"
                            rowPoliza.ReferenciaMovto = Funciones.StringLimit("DESCUENTO FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & rowFactura.Item("NombreComercial"), 150, Nothing)
                    End Select

                    .FechaPoliza = rowFactura.Item("InvoiceDate")
                    ' The comparison ignores case; a cancellation overrides the search keys and
                    ' reference, and it dates the policy on CancelledOn instead of InvoiceDate.
                    If String.Compare(StatusFactura, "C", True) = 0 Then
                        .CveBusqueda1 = "CAN"
                        .CveBusqueda2 = "CAN"
                        .ReferenciaMovto = Funciones.StringLimit("CANCELA FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & rowFactura.Item("NombreComercial"), 150, Nothing)
                        .FechaPoliza = rowFactura.Item("CancelledOn")
                    End If

                    .FechaMovto = Now
                    ' An omitted date parameter is Nothing, which equals midnight of the minimum
                    ' date written by this literal, so FechaDocumento falls back to InvoiceDate
                    ' unless an original invoice date is passed.
                    .FechaDocumento = If(FHAFacturaOriginalRefact = #12:00:00 AM#, rowFactura.Item("InvoiceDate"), FHAFacturaOriginalRefact)
                    .FolioPoliza = 0
                    .NumPoliza = rowFactura.Item("FolioNumber")
                    .SerieReferencia = rowFactura.Item("FolioSerie").ToString.Trim
                    .IdCapturaContable = idCaptura_PolizaCxC
                    .NumMovimiento = 1

                    ' Whitespace-only concept text is stored as an empty string.
                    If Not String.IsNullOrWhiteSpace(ConceptoServicio) Then
                        .CopaConceptoServicio = ConceptoServicio
                    Else
                        .CopaConceptoServicio = ""
                    End If


                    'Hay que validar si este movimiento es del Descuento, los Asientos Complementarios no se Realizaran, ya que-
                    'está calculado el Descuento con la Misma conversión que la Factura.
                    Dim FacTotal As Double = 0
                    FacTotal = rowFactura.Item("TotalAPagar")
                    Dim Moneda As String = IIf(IsDBNull(rowFactura.Item("Moneda")), "", rowFactura.Item("Moneda"))
                    Dim Paridad As Double = CDbl(IIf(IsDBNull(rowFactura.Item("Paridad")), 1, rowFactura.Item("Paridad")))

                    ' With the flag "S", only USD totals are divided by Paridad; with any other
                    ' flag value the pesos branch below runs.
                    If Me.FacturasAPolizasDolaresAsientoComplementaria = "S" Then 'Importes en Dolares, sólo si se solicitó realizar SIN asiento complementario...
                        If Moneda = "USD" Then
                            FacTotal = FacTotal / Paridad
                        End If
                    Else
                        ' Any currency other than MXN, including a missing one stored as "", is
                        ' converted to two-decimal foreign units and back, e.g. 1000 at Paridad
                        ' 17.3 gives 57.80, then 999.94.
                        If Moneda <> "MXN" Then 'Importes en Pesos, para todas las demás monedas en el asiento complementario...
                            FacTotal = Math.Round(FacTotal / Paridad, 2)
                            FacTotal = FacTotal * Paridad
                        End If
                    End If

                    .Moneda = Moneda
                    .Paridad = Paridad

                    ' Applied in every branch; Math.Round defaults to banker's rounding, so exact
                    ' midpoints go to the even cent.
                    FacTotal = Math.Round(FacTotal, 2)

                    'Si la Factura NO esta Cancelada Cargara todos los Movimientos, de lo contrario, Abonara.
                    If String.Compare(StatusFactura, "C", True) <> 0 Then
                        rowPoliza.Credito = 0

                        Select Case TipoMovto.Trim.ToUpper
                            Case Is = "F"
                                .Cargo = FacTotal
                                TotalCargos += FacTotal
                            Case Is = "D"
                                ' The entry gets the rounded discount, but the unrounded Descuento
                                ' is added to TotalCargos, so the running total can differ from
                                ' the sum of entries by fractions of a cent.
                                .Cargo = Math.Round(rowFactura.Item("Descuento"), 2)
                                TotalCargos = TotalCargos + rowFactura.Item("Descuento")
                        End Select
                    Else
                        rowPoliza.Cargo = 0
                        Select Case TipoMovto.Trim.ToUpper
                            Case Is = "F"
                                .Credito = FacTotal
                                TotalCreditos += FacTotal
                            Case Is = "D"
                                ' Same split on the credit side: the entry is rounded and
                                ' TotalCreditos receives the raw discount.
                                .Credito = Math.Round(rowFactura.Item("Descuento"), 2)
                                TotalCreditos = TotalCreditos + rowFactura.Item("Descuento")
                        End Select
                    End If

                    .ReferPoliza = ""

                    .RFCxml = rowFactura.Item("RFC").ToString.Trim
                    .UUIDxml = rowFactura.Item("UUID").ToString.Trim
                    .MontoXML = FacTotal
                    .versPoliza = versPoliza

                    ' Derived from FechaPoliza after the cancellation override, so cancelled
                    ' entries fall in the month and year of CancelledOn.
                    .MesProceso = .FechaPoliza.Month
                    .AnioProceso = .FechaPoliza.Year


                    ' The comprobante id is looked up by the trimmed UUID, the same value stored
                    ' in UUIDxml.
                    .IdGuardata = GetIdGuardataComprobante(rowFactura.Item("UUID").ToString.Trim)

                End With
                Return rowPoliza

            Catch ex As Exception
                ' All failures, including missing columns or DBNull dates, are rethrown with this
                ' prefix and the original message.
                Throw New Exception(String.Format("inserta_Cargo: {0}", ex.Message))
            End Try
        End Function

#End Region

    End Class

End Namespace
