' Turns one invoice row into accounting entry lines: a charge to a given account, an IVA credit
' line and one credit line per invoice concept. There are two styles. The functions return a
' CLS_PolizaInfo for the caller to collect. The subs append a row straight to
' ePoliza_Dataset.HeaderTable, using a policy folio the caller passes in. Every builder adds its
' amount to the class-wide running totals TotalCargos and TotalCreditos, and reads the shared
' idCaptura_PolizaCxC and versPoliza fields, so the caller can compare the totals after all lines
' for an invoice are built. A cancelled invoice (status "C") moves each amount from the credit
' side to the charge side and uses the cancellation date as the entry date.
Imports System.Data
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreBase
Imports LORVAVEX.MINETRA.Globales
Imports LORVAVEX.MINETRA.Globales.Logica
Imports LORVAVEX.MINETRA.LogicalLayer
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.BaseObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.DataLayer


Namespace BusinessLayer
Partial Public Class CLS_ContabilizaDalvatixBAL

    ''' <summary>
    ''' Builds the charge line for an invoice against CveCtaContable and returns it without adding
    ''' it to any table. FolioPoliza is left at 0. FHAFacturaOriginalRefact, when given, replaces
    ''' the invoice date as the document date.
    ''' </summary>
    Private Function InsertaCargoCtaBaja(ByVal TipoMovto As String, ByVal StatusFactura As String,
                                          ByVal rowFactura As DataRow, ByVal CveCtaContable As String,
                                          Optional ByVal CveDepartamentoContable As String = "",
                                          Optional ByVal ConceptoServicio As String = "",
                                          Optional ByVal FHAFacturaOriginalRefact As Date = Nothing) As CLS_PolizaInfo
        Try
            Dim datablaRow As New CLS_PolizaInfo
            With datablaRow
                .CveBusqueda1 = "FAC"
                .CveBusqueda2 = "FAC"
                .Estatus = "P"
                .CveCtaContable = CveCtaContable
                ' A blank or whitespace department falls back to department "50", the same fixed
                ' department the IVA builders use.
                .CveDepartamento = If(Not String.IsNullOrWhiteSpace(CveDepartamentoContable),
                                   CveDepartamentoContable, "50")
                .EstatusDet = 0
                .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)

                Dim Importe As Double
                Dim monedaObra As String
                Dim paridadFactura As Double

                ' "F" sets the reference, NumReferencia and TipoMovimiento. "D" sets only a
                ' discount reference. Any other value leaves all three unset, unless the
                ' cancellation branch below sets the reference.
                Select Case TipoMovto.Trim.ToUpper
                    Case "F"   'Es detalle de factura
                        .ReferenciaMovto = Funciones.StringLimit(("FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & rowFactura.Item("NombreComercial")), 150)
                        .NumReferencia = rowFactura.Item("FolioNumber")
                        .TipoMovimiento = "F"
                    Case "D"  'Es el movimiento del importe del Descuento
                        datablaRow.ReferenciaMovto = Funciones.StringLimit(("DESCUENTO FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & rowFactura.Item("NombreComercial")), 150)

                End Select

                .FechaPoliza = rowFactura.Item("InvoiceDate")
                ' This comparison ignores case, so "c" also counts as cancelled. The other
                ' builders here test StatusFactura = "C" case-sensitively.
                If String.Compare(StatusFactura, "C", True) = 0 Then
                    .CveBusqueda1 = "CAN"
                    .CveBusqueda2 = "CAN"
                    .ReferenciaMovto = Funciones.StringLimit(("CANCELA FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & rowFactura.Item("NombreComercial")), 150)
                    .FechaPoliza = rowFactura.Item("CancelledOn")
                End If

                .FechaMovto = Now
                ' An omitted optional Date is Nothing, which equals Date.MinValue. So the document
                ' date falls back to InvoiceDate unless a real date is passed.
                .FechaDocumento = If(FHAFacturaOriginalRefact = Nothing, rowFactura.Item("InvoiceDate"), FHAFacturaOriginalRefact)
                .FolioPoliza = 0
                .NumPoliza = rowFactura.Item("FolioNumber")
                .SerieReferencia = rowFactura.Item("FolioSerie").ToString.Trim

                .IdCapturaContable = idCaptura_PolizaCxC
                .NumMovimiento = 1
                .CopaConceptoServicio = If(Not String.IsNullOrWhiteSpace(ConceptoServicio),
                                      ConceptoServicio, "")

                Importe = Nothing
                '------------------------ INICIA Registro de Factura En Dolares-----------------------------
                Importe = rowFactura("TotalAPagar")

                ' A DBNull currency becomes "" and a DBNull exchange rate becomes 1. The blank
                ' currency is then handled by the branches below like any currency other than
                ' "MXN".
                monedaObra = IIf(IsDBNull(rowFactura.Item("Moneda")), "", rowFactura.Item("Moneda"))
                paridadFactura = IIf(IsDBNull(rowFactura.Item("Paridad")), 1, rowFactura.Item("Paridad"))
                ' With the complementary-entry setting at "S", only USD invoices are divided by
                ' the rate, with no rounding. For example, 1000 / 20 = 50. Amounts in every other
                ' currency pass through unchanged.
                If FacturasAPolizasDolaresAsientoComplementaria = "S" Then
                    'SE REGISTRA la factura solo en las polizas de DES tal y como se hace con las facturas en Pesos 
                    If monedaObra = "USD" Then
                        Importe = Importe / paridadFactura
                    End If
                Else
                    If Not monedaObra = "MXN" Then
                        ' The amount is reduced to the foreign total rounded to cents, then
                        ' converted back. For example, with total 1000 and rate 17.35: 1000 /
                        ' 17.35 ≈ 57.636, which rounds to 57.64, and 57.64 × 17.35 = 1000.054.
                        ' With rate 1 the net effect is rounding to cents, so 1000.456 becomes
                        ' 1000.46.
                        Importe = Math.Round(Importe / paridadFactura, 2)    'Divide el Total entre el tipo de cambio
                        Importe = Importe * paridadFactura                    'y despues se multiplica por el tipo de cambio
                    End If
                End If

                .Moneda = monedaObra
                .Paridad = paridadFactura
                '------------------------ TERMINA Registro de Factura En Dolares-----------------------------

                '------------------ COMIENZAN LAS CANCELACIONES ------------------
                If String.Compare(StatusFactura, "C", True) = 0 Then
                    ' Cargo is assigned only inside this cancellation block, and TotalCargos only
                    ' grows here. For a non-cancelled invoice this method changes neither. The "D"
                    ' case charges the raw Descuento column, which the currency adjustment above
                    ' does not touch.
                    datablaRow.Credito = Nothing
                    Select Case TipoMovto.Trim.ToUpper
                        Case "F"   'Es detalle de factura
                            .Cargo = Importe
                            TotalCargos += Importe
                        Case "D"  'Es el movimiento del importe del Descuento
                            .Cargo = rowFactura.Item("Descuento")
                            TotalCargos += rowFactura.Item("Descuento")
                    End Select
                End If
                '------------------ TERMINAN LAS CANCELACIONES ------------------

                .ReferPoliza = ""
                ' RFC and UUID are trimmed copies from the invoice row. MontoXML receives the
                ' currency-adjusted amount, not the raw TotalAPagar.
                .RFCxml = rowFactura.Item("RFC").ToString.Trim
                .UUIDxml = rowFactura.Item("UUID").ToString.Trim
                .MontoXML = Importe

                .versPoliza = versPoliza

                ' The period is taken from FechaPoliza after the cancellation override, so a
                ' cancelled invoice lands in the month and year of CancelledOn.
                .MesProceso = .FechaPoliza.Month
                .AnioProceso = .FechaPoliza.Year
                ' The GetIdGuardataComprobante lookup is keyed by the trimmed UUID.
                .IdGuardata = GetIdGuardataComprobante(rowFactura.Item("UUID").ToString.Trim)
            End With

            Return datablaRow

        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception whose message is prefixed with the
            ' method tag. Only the message text of the inner error is carried over.
            Throw New Exception(String.Format("inserta_Cargo: {0}", ex.Message))
        End Try

    End Function

    ''' <summary>
    ''' Builds the IVA line as a HeaderTable row and adds it to the dataset immediately. It takes
    ''' the policy folio from nextPolizaFolio and uses fixed movement number 2.
    ''' </summary>
    Private Sub insertaMovto_IVA(ByVal StatusFactura As String,
                                 ByVal rowFactura As DataRow,
                                 ByVal CveCtaIVA As String,
                                 ByVal nextPolizaFolio As Integer)
        Try

            Dim datablaRow As DataRow = Me.ePoliza_Dataset.HeaderTable.NewRow
            datablaRow.Item("CveBusqueda1") = "FAC"
            datablaRow.Item("CveBusqueda2") = "FAC"
            datablaRow.Item("SerieReferencia") = rowFactura.Item("FolioSerie")
            ' The cancellation keys are set after the defaults, so they override "FAC" only when
            ' the status is exactly "C".
            If StatusFactura = "C" Then
                datablaRow.Item("CveBusqueda1") = "CAN"
                datablaRow.Item("CveBusqueda2") = "CAN"
            End If
            datablaRow.Item("Estatus") = "P"
            datablaRow.Item("CveCtaContable") = CveCtaIVA
            datablaRow.Item("CveDepartamento") = "50"
            datablaRow.Item("EstatusDet") = 0
            datablaRow.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIVA)

            ' The reference concatenates series and folio number with no separator, followed by "
            ' IVA". StringLimit caps the text at 150 characters.
            datablaRow.Item("ReferenciaMovto") = Funciones.StringLimit(("FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & "IVA"), 150)
            If StatusFactura = "C" Then
                datablaRow.Item("ReferenciaMovto") = Funciones.StringLimit(("CANCELA FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & "IVA"), 150)
            End If

            datablaRow.Item("FechaPoliza") = rowFactura.Item("InvoiceDate")
            If StatusFactura = "C" Then
                datablaRow.Item("FechaPoliza") = rowFactura.Item("CancelledOn")
            End If

            datablaRow.Item("FechaMovto") = Now
            ' This is the caller's folio, whereas the CLS_PolizaInfo builders leave FolioPoliza at
            ' 0.
            datablaRow.Item("FolioPoliza") = nextPolizaFolio
            datablaRow.Item("NumPoliza") = rowFactura.Item("FolioNumber")

            datablaRow.Item("IdCapturaContable") = idCaptura_PolizaCxC
            datablaRow.Item("NumMovimiento") = 2
            datablaRow.Item("Cargo") = 0
            datablaRow.Item("Credito") = rowFactura.Item("IVACalculado")
            ' The credit is booked first and undone below on cancellation. For an IVA of 160,
            ' TotalCreditos gains 160 and loses it again (net 0), and TotalCargos gains 160.
            TotalCreditos += rowFactura.Item("IVACalculado")

            If StatusFactura = "C" Then
                datablaRow.Item("Cargo") = rowFactura.Item("IVACalculado")
                datablaRow.Item("Credito") = 0
                TotalCargos += rowFactura.Item("IVACalculado")
                TotalCreditos -= rowFactura.Item("IVACalculado")
            End If

            datablaRow.Item("NumReferencia") = 0
            datablaRow.Item("ReferPoliza") = ""
            ' Month and year come from InvoiceDate even for a cancelled invoice. Inserta_IVA
            ' instead derives them from FechaPoliza.
            datablaRow.Item("MesProceso") = Month(rowFactura.Item("InvoiceDate"))
            datablaRow.Item("AnioProceso") = Year(rowFactura.Item("InvoiceDate"))
            datablaRow.Item("versPoliza") = versPoliza

            ' The row is added to HeaderTable only after every column is set. A failure earlier
            ' leaves the table unchanged, but any total already adjusted stays adjusted.
            Me.ePoliza_Dataset.HeaderTable.Rows.Add(datablaRow)

        Catch ex As Exception
            Throw New Exception(String.Format("insertaMovto_IVA: {0}", ex.Message))
        End Try

    End Sub

    ''' <summary>
    ''' Returns the IVA line as a CLS_PolizaInfo instead of adding a row. The line has movement
    ''' number 2, FolioPoliza 0 and department "50". Unlike insertaMovto_IVA, it trims the series in
    ''' both SerieReferencia and the reference text.
    ''' </summary>
    Private Function Inserta_IVA(ByVal StatusFactura As String,
                                 ByVal rowFactura As DataRow,
                                 ByVal CveCtaIVA As String)
        Try
            Dim datablaRow As New CLS_PolizaInfo

            With datablaRow
                .CveBusqueda1 = "FAC"
                .CveBusqueda2 = "FAC"
                .SerieReferencia = rowFactura.Item("FolioSerie").ToString.Trim

                .FechaPoliza = rowFactura.Item("InvoiceDate")
                .Estatus = "P"
                .CveCtaContable = CveCtaIVA
                .CveDepartamento = "50"
                .EstatusDet = 0
                .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIVA)

                .ReferenciaMovto = Funciones.StringLimit(("FAC/" & rowFactura.Item("FolioSerie").ToString.Trim & rowFactura.Item("FolioNumber") & " " & "IVA"), 150)

                .FechaMovto = Now
                .FolioPoliza = 0
                .NumPoliza = rowFactura.Item("FolioNumber")

                .IdCapturaContable = idCaptura_PolizaCxC
                .NumMovimiento = 2
                .Cargo = 0
                ' The credit defaults to IVACalculado and is added to TotalCreditos before the
                ' status is checked. The cancellation block then reverses this.
                .Credito = rowFactura.Item("IVACalculado")
                TotalCreditos += rowFactura.Item("IVACalculado")
                .NumReferencia = 0
                .ReferPoliza = ""
                .versPoliza = versPoliza

                ' For status "C", the keys, reference, date and sides are overwritten together.
                ' The charge becomes IVACalculado and the credit 0, and that amount moves from
                ' TotalCreditos to TotalCargos.
                If StatusFactura = "C" Then
                    .CveBusqueda1 = "CAN"
                    .CveBusqueda2 = "CAN"
                    .ReferenciaMovto = Funciones.StringLimit(("CANCELA FAC/" & rowFactura.Item("FolioSerie").ToString.Trim & rowFactura.Item("FolioNumber") & " " & "IVA"), 150)
                    .FechaPoliza = rowFactura.Item("CancelledOn")
                    .Cargo = rowFactura.Item("IVACalculado")
                    .Credito = 0
                    TotalCargos += rowFactura.Item("IVACalculado")
                    TotalCreditos -= rowFactura.Item("IVACalculado")
                End If

                ' The period is read after the cancellation override, so it follows CancelledOn
                ' for cancelled invoices.
                .MesProceso = .FechaPoliza.Month
                .AnioProceso = .FechaPoliza.Year

            End With

            Return datablaRow

        Catch ex As Exception
            Throw New Exception(String.Format("inserta_IVA: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Builds one credit line for a single invoice concept, with the account, department and
    ''' description taken from the product catalogue. numMovto lets the caller number several
    ''' concept lines in sequence.
    ''' </summary>
    Private Function Inserta_Concepto(ByVal StatusFactura As String,
                                       ByVal rowFactura As DataRow,
                                       ByVal rowConcepto As DataRow,
                                       ByVal numMovto As Integer,
                                       Optional ByVal CveConceptoServicio As String = "")
        Try
            Dim datablaRow As New CLS_PolizaInfo

            Dim cpoClave As String = rowConcepto.Item("ClaveProducto")
            ' The product is looked up by the concept's ClaveProducto, and only the first matching
            ' row, prodRow(0), is used.
            Dim prodRow() As DataRow = obtenProducto(cpoClave)

            If Not prodRow Is Nothing Then
                With datablaRow
                    .CveBusqueda1 = "FAC"
                    .CveBusqueda2 = "FAC"
                    .Estatus = "P"
                    .CveCtaContable = prodRow(0).Item("CveCtaContable").ToString.Trim
                    .CveDepartamento = prodRow(0).Item("CveDeptoContable").ToString.Trim
                    ' When a service concept key is given, the department comes from the product's
                    ' Departamento column instead of CveDeptoContable. The key is also stored in
                    ' CopaConceptoServicio.
                    If Not String.IsNullOrWhiteSpace(CveConceptoServicio) Then
                        .CveDepartamento = prodRow(0).Item("Departamento").ToString.Trim
                    End If
                    .EstatusDet = 0
                    .SerieReferencia = rowFactura.Item("FolioSerie")
                    .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(prodRow(0).Item("CveCtaContable").ToString.Trim)
                    .ReferenciaMovto = Funciones.StringLimit(("FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & cpoClave & "/" & prodRow(0).Item("Descripcion").ToString.Trim), 150)
                    .FechaPoliza = rowFactura.Item("InvoiceDate")
                    .FechaMovto = Now
                    .FolioPoliza = 0
                    .NumPoliza = rowFactura.Item("FolioNumber")
                    .IdCapturaContable = idCaptura_PolizaCxC
                    .NumMovimiento = numMovto
                    .CopaConceptoServicio = If(Not String.IsNullOrWhiteSpace(CveConceptoServicio),
                                          CveConceptoServicio, "")
                    .Cargo = 0
                    .Credito = rowConcepto.Item("Importe")
                    ' The concept's Importe is credited and added to TotalCreditos. On
                    ' cancellation, the block below moves it to the charge side and TotalCargos.
                    TotalCreditos += rowConcepto.Item("Importe")

                    If StatusFactura = "C" Then
                        .CveBusqueda1 = "CAN"
                        .CveBusqueda2 = "CAN"
                        .ReferenciaMovto = Funciones.StringLimit(("CANCELA FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & cpoClave & "/" & prodRow(0).Item("Descripcion").ToString.Trim), 150)
                        .FechaPoliza = rowFactura.Item("CancelledOn")
                        .Cargo = rowConcepto.Item("Importe")
                        .Credito = 0
                        TotalCargos += rowConcepto.Item("Importe")
                        TotalCreditos -= rowConcepto.Item("Importe")
                    End If

                    ' NumReferencia here is the invoice folio number, while insertaMovto_Concepto
                    ' writes 0.
                    .NumReferencia = rowFactura.Item("FolioNumber")
                    .ReferPoliza = ""
                    .MesProceso = .FechaPoliza.Month
                    .AnioProceso = .FechaPoliza.Year
                    .versPoliza = versPoliza
                End With

            Else
                ' This exception is raised inside the Try, so the caller receives it wrapped with
                ' the "inserta_Concepto:" prefix.
                Throw New Exception(String.Format("No se encontró el producto con clave {0} en el catálogo de productos", cpoClave))
            End If

            Return datablaRow
        Catch ex As Exception
            Throw New Exception(String.Format("inserta_Concepto:  {0}", ex.Message))
        End Try

    End Function

    ''' <summary>
    ''' Row-based counterpart of Inserta_Concepto. It appends the concept line to HeaderTable using
    ''' the caller's folio and movement number. It always takes the department from
    ''' CveDeptoContable.
    ''' </summary>
    Private Sub insertaMovto_Concepto(ByVal StatusFactura As String,
                                      ByVal rowFactura As DataRow,
                                      ByVal rowConcepto As DataRow,
                                      ByVal nextPolizaFolio As Integer,
                                      ByVal numMovto As Integer)
        Try
            Dim cpoClave As String = rowConcepto.Item("ClaveProducto")
            Dim prodRow() As DataRow = obtenProducto(cpoClave)

            ' When the product lookup returns Nothing, this sub adds no row, changes no totals and
            ' raises no error. Inserta_Concepto throws in the same case.
            If Not prodRow Is Nothing Then
                Dim datablaRow As DataRow = Me.ePoliza_Dataset.HeaderTable.NewRow
                datablaRow.Item("CveBusqueda1") = "FAC"
                datablaRow.Item("CveBusqueda2") = "FAC"
                If StatusFactura = "C" Then
                    datablaRow.Item("CveBusqueda1") = "CAN"
                    datablaRow.Item("CveBusqueda2") = "CAN"
                End If
                datablaRow.Item("Estatus") = "P"
                datablaRow.Item("CveCtaContable") = prodRow(0).Item("CveCtaContable").ToString.Trim
                datablaRow.Item("CveDepartamento") = prodRow(0).Item("CveDeptoContable").ToString.Trim
                datablaRow.Item("EstatusDet") = 0
                datablaRow.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(prodRow(0).Item("CveCtaContable").ToString.Trim)
                datablaRow.Item("ReferenciaMovto") = Funciones.StringLimit(("FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & cpoClave & "/" & prodRow(0).Item("Descripcion").ToString.Trim), 150)
                If StatusFactura = "C" Then
                    datablaRow.Item("ReferenciaMovto") = Funciones.StringLimit(("CANCELA FAC/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & cpoClave & "/" & prodRow(0).Item("Descripcion").ToString.Trim), 150)
                End If

                datablaRow.Item("FechaPoliza") = rowFactura.Item("InvoiceDate")
                If StatusFactura = "C" Then
                    datablaRow.Item("FechaPoliza") = rowFactura.Item("CancelledOn")
                End If
                datablaRow.Item("FechaMovto") = Now
                datablaRow.Item("FolioPoliza") = nextPolizaFolio
                datablaRow.Item("NumPoliza") = rowFactura.Item("FolioNumber")
                datablaRow.Item("IdCapturaContable") = idCaptura_PolizaCxC
                ' The caller supplies numMovto. The charge and IVA lines use fixed numbers 1 and
                ' 2, so callers typically number concept lines from 3.
                datablaRow.Item("NumMovimiento") = numMovto
                datablaRow.Item("Cargo") = 0
                datablaRow.Item("Credito") = rowConcepto.Item("Importe")
                ' As in the IVA row, the credit total is raised first and then lowered again on
                ' cancellation. The net effect of a cancellation is to add Importe to TotalCargos
                ' only.
                TotalCreditos += rowConcepto.Item("Importe")
                If StatusFactura = "C" Then
                    datablaRow.Item("Cargo") = rowConcepto.Item("Importe")
                    datablaRow.Item("Credito") = 0
                    TotalCargos += rowConcepto.Item("Importe")
                    TotalCreditos -= rowConcepto.Item("Importe")
                End If
                datablaRow.Item("NumReferencia") = 0
                datablaRow.Item("ReferPoliza") = ""
                ' The period comes from InvoiceDate regardless of cancellation, matching
                ' insertaMovto_IVA rather than the CLS_PolizaInfo builders.
                datablaRow.Item("MesProceso") = Month(rowFactura.Item("InvoiceDate"))
                datablaRow.Item("AnioProceso") = Year(rowFactura.Item("InvoiceDate"))
                datablaRow.Item("versPoliza") = versPoliza

                Me.ePoliza_Dataset.HeaderTable.Rows.Add(datablaRow)
            End If
        Catch ex As Exception
            ' The message is rewrapped with this method's tag, as in the other builders.
            Throw New Exception(String.Format("insertaMovto_Concepto: {0}", ex.Message))
        End Try
    End Sub

End Class
End Namespace
