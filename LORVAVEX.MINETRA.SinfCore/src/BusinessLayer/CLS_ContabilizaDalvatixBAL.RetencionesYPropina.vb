' Builds single accounting-entry lines for one invoice row, each posted to an account key the
' caller supplies: the local duty (ImpLocTrasladoImporte), income-tax withholding (RetencionISR),
' VAT withholding (RetencionIVA) and front-desk tip (Propina). The insertaMovto_ methods append a
' DataRow straight into ePoliza_Dataset.HeaderTable under the folio passed in. The Inserta_
' methods fill and return a CLS_PolizaInfo whose folio is 0. Each method also updates the
' class-level TotalCargos and TotalCreditos so they match the side the line is written on. Each
' reads idCaptura_PolizaCxC and versPoliza, so those must be set before any call. A status of "C"
' marks a cancellation: the search keys become CAN and debit and credit swap.
Imports LORVAVEX.MINETRA.CoreLogic
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.eFacturas.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.eFacturas.BusinessLayer

Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook

Namespace BusinessLayer

    Partial Public Class CLS_ContabilizaDalvatixBAL

#Region "Polizas"

        ''' <summary>
        ''' Appends one credit line for the invoice's ImpLocTrasladoImporte to HeaderTable under
        ''' folio nextPolizaFolio. A cancelled invoice gets the same amount as a debit instead.
        ''' </summary>
        Public Sub insertaMovto_ImpDerecho(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal cuenta_ImpDerecho As String, ByVal nextPolizaFolio As Integer, FhaPoliza As Date)

            Try

                Dim row As DataRow = ePoliza_Dataset.HeaderTable.NewRow

                ' Search keys start as FAC and switch to CAN only when StatusFactura equals "C".
                ' Any other status, including an empty one, posts as a normal invoice.
                row("CveBusqueda1") = "FAC"
                row("CveBusqueda2") = "FAC"

                If StatusFactura = "C" Then
                    row("CveBusqueda1") = "CAN"
                    row("CveBusqueda2") = "CAN"
                End If

                row("Estatus") = "P"
                row("CveCtaContable") = cuenta_ImpDerecho
                row("CveDepartamento") = "50"
                row("EstatusDet") = 0

                row("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_ImpDerecho)

                row("ReferenciaMovto") = PROCNASA.Funciones.StringLimit("IMPUESTO LOCAL DERECHO  FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150, Nothing)
                row("FechaPoliza") = FhaPoliza
                ' FechaMovto records the clock time when the line is built, while FechaDocumento
                ' keeps the invoice date.
                row("FechaMovto") = Now
                row("FechaDocumento") = rowFactura("InvoiceDate")

                ' Unlike the Inserta_ methods, which leave FolioPoliza at 0, this row takes its
                ' folio from the caller, so nextPolizaFolio must already be the folio of the entry
                ' being built.
                row("FolioPoliza") = nextPolizaFolio

                row("NumPoliza") = rowFactura("FolioNumber")

                ' idCaptura_PolizaCxC is class state set by an earlier step, and every line
                ' written here is tied to that capture.
                row("IdCapturaContable") = idCaptura_PolizaCxC


                row("NumMovimiento") = 1

                ' The amount is written unrounded, unlike the Inserta_ methods, so the row and the
                ' totals carry whatever precision the invoice column has.
                row("Cargo") = 0
                row("Credito") = rowFactura("ImpLocTrasladoImporte")

                ' The credit is counted before the status check; the cancel branch below reverses
                ' it, so the running totals end up matching the side actually written.
                TotalCreditos = TotalCreditos + rowFactura("ImpLocTrasladoImporte")


                ' Example: ImpLocTrasladoImporte 80.00 with status C gives TotalCreditos +80 then
                ' -80 (net 0) and TotalCargos +80, which matches a row with Cargo 80 and Credito
                ' 0.
                If StatusFactura = "C" Then

                    row("Cargo") = rowFactura("ImpLocTrasladoImporte")
                    row("Credito") = 0

                    TotalCargos = TotalCargos + rowFactura("ImpLocTrasladoImporte")
                    TotalCreditos = TotalCreditos - rowFactura("ImpLocTrasladoImporte")


                End If

                row("NumReferencia") = 0
                row("ReferPoliza") = ""

                ' The period month and year come from InvoiceDate even for cancellations, whereas
                ' the Inserta_ methods take them from FechaPoliza. An invoice of March cancelled
                ' in May is filed here under month 3.
                row("MesProceso") = Month(rowFactura("InvoiceDate"))
                row("AnioProceso") = Year(rowFactura("InvoiceDate"))

                row("versPoliza") = Me.versPoliza

                ' The row joins the table only after every column is set, so a failure in any
                ' assignment above leaves HeaderTable unchanged.
                ePoliza_Dataset.HeaderTable.Rows.Add(row)

            Catch ex As Exception
                ' Only the message is kept, prefixed with the method name. The original exception
                ' is not attached, so callers see a plain Exception.
                Throw New Exception("insertaMovto_ImpDerecho: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Builds, without adding it to any table, a debit line for the invoice's RetencionISR
        ''' rounded to two decimals. The line is returned as an Object holding a CLS_PolizaInfo. A
        ''' cancellation turns it into a credit dated on CancelledOn.
        ''' </summary>
        Public Function Inserta_ISR(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal cuenta_ISR As String, FhaPoliza As Date) As Object

            Try

                Dim row As New CLS_PolizaInfo

                With row

                    .CveBusqueda1 = "FAC"
                    .CveBusqueda2 = "FAC"
                    .Estatus = "P"
                    .CveCtaContable = cuenta_ISR
                    .CveDepartamento = "50"
                    .EstatusDet = 0
                    .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_ISR)
                    .ReferenciaMovto = PROCNASA.Funciones.StringLimit("IMPUESTO SOBRE RENTA  FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150, Nothing)
                    .FechaPoliza = FhaPoliza
                    .FechaMovto = Now
                    .FechaDocumento = rowFactura("InvoiceDate")

                    ' The returned object carries folio 0 and no folio of its own.
                    .FolioPoliza = 0

                    .NumPoliza = rowFactura("FolioNumber")

                    .IdCapturaContable = idCaptura_PolizaCxC

                    .NumMovimiento = 1

                    ' Math.Round with two digits rounds half to even, so 10.125 becomes 10.12 and
                    ' 10.375 becomes 10.38. The same rounded value feeds both the line and the
                    ' totals, which keeps them equal.
                    .Cargo = Math.Round(rowFactura("RetencionISR"), 2)
                    .Credito = 0

                    TotalCargos = TotalCargos + Math.Round(rowFactura("RetencionISR"), 2)

                    ' Cancellation moves the rounded amount from Cargo to Credito. Example:
                    ' RetencionISR 150.004 rounds to 150.00, TotalCargos nets to 0 and
                    ' TotalCreditos gains 150.00.
                    If StatusFactura = "C" Then

                        .CveBusqueda1 = "CAN"
                        .CveBusqueda2 = "CAN"

                        .Cargo = 0
                        .Credito = Math.Round(rowFactura("RetencionISR"), 2)

                        TotalCargos = TotalCargos - Math.Round(rowFactura("RetencionISR"), 2)
                        TotalCreditos = TotalCreditos + Math.Round(rowFactura("RetencionISR"), 2)

                        ' For cancellations the entry date becomes the invoice's CancelledOn value
                        ' in place of FhaPoliza. A DBNull there cannot convert to Date, so the
                        ' assignment throws and the method fails.
                        .FechaPoliza = rowFactura("CancelledOn")

                    End If


                    .NumReferencia = 0
                    .ReferPoliza = ""

                    .versPoliza = Me.versPoliza

                    ' Month and year are read after the cancel branch, so they follow CancelledOn
                    ' for cancellations and FhaPoliza otherwise.
                    .MesProceso = .FechaPoliza.Month
                    .AnioProceso = .FechaPoliza.Year

                End With

                ' Callers receive Object and must treat it as CLS_PolizaInfo to reach the fields.
                Return row

            Catch ex As Exception
                Throw New Exception("inserta_ISH: " & ex.Message)
            End Try

        End Function

        ''' <summary>
        ''' Same layout as insertaMovto_ImpDerecho, but on the debit side. RetencionISR is posted
        ''' unrounded as Cargo and moves to Credito on cancellation, while the date stays FhaPoliza
        ''' and the period stays that of InvoiceDate.
        ''' </summary>
        Public Sub insertaMovto_ISR(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal cuenta_ISR As String, ByVal nextPolizaFolio As Integer, FhaPoliza As Date)

            Try

                Dim row As DataRow = ePoliza_Dataset.HeaderTable.NewRow

                row("CveBusqueda1") = "FAC"
                row("CveBusqueda2") = "FAC"

                If StatusFactura = "C" Then
                    row("CveBusqueda1") = "CAN"
                    row("CveBusqueda2") = "CAN"
                End If

                row("Estatus") = "P"
                row("CveCtaContable") = cuenta_ISR
                row("CveDepartamento") = "50"
                row("EstatusDet") = 0

                row("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_ISR)

                row("ReferenciaMovto") = PROCNASA.Funciones.StringLimit("IMPUESTO SOBRE RENTA  FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150, Nothing)
                row("FechaPoliza") = FhaPoliza
                row("FechaMovto") = Now
                row("FechaDocumento") = rowFactura("InvoiceDate")

                row("FolioPoliza") = nextPolizaFolio

                row("NumPoliza") = rowFactura("FolioNumber")

                row("IdCapturaContable") = idCaptura_PolizaCxC


                row("NumMovimiento") = 1

                row("Cargo") = rowFactura("RetencionISR")
                row("Credito") = 0

                TotalCargos = TotalCargos + rowFactura("RetencionISR")

                ' Example: RetencionISR 150.00 with status C gives TotalCargos +150 then -150 (net
                ' 0) and TotalCreditos +150, matching a row with Credito 150.
                If StatusFactura = "C" Then

                    row("Cargo") = 0
                    row("Credito") = rowFactura("RetencionISR")

                    TotalCargos = TotalCargos - rowFactura("RetencionISR")
                    TotalCreditos = TotalCreditos + rowFactura("RetencionISR")


                End If

                row("NumReferencia") = 0
                row("ReferPoliza") = ""

                row("MesProceso") = Month(rowFactura("InvoiceDate"))
                row("AnioProceso") = Year(rowFactura("InvoiceDate"))

                row("versPoliza") = Me.versPoliza

                ePoliza_Dataset.HeaderTable.Rows.Add(row)

            Catch ex As Exception
                Throw New Exception("insertaMovto_ISR: " & ex.Message)

            End Try

        End Sub

        ''' <summary>
        ''' Debit line for RetencionIVA, built and returned the same way as Inserta_ISR. It uses the
        ''' same two-decimal rounding, the same cancellation swap and the same CancelledOn dating,
        ''' and the returned object's folio is 0.
        ''' </summary>
        Public Function Inserta_IVARetenido(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal cuenta_IVARetenido As String, FhaPoliza As Date, FolioPoliza As Long) As Object

            Try

                Dim row As New CLS_PolizaInfo

                With row

                    .CveBusqueda1 = "FAC"
                    .CveBusqueda2 = "FAC"

                    .Estatus = "P"
                    .CveCtaContable = cuenta_IVARetenido
                    .CveDepartamento = "50"
                    .EstatusDet = 0
                    .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_IVARetenido)
                    .ReferenciaMovto = PROCNASA.Funciones.StringLimit("IVA RETENIDO FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150, Nothing)
                    .FechaPoliza = FhaPoliza
                    .FechaMovto = Now
                    .FechaDocumento = rowFactura("InvoiceDate")

                    .FolioPoliza = 0

                    .NumPoliza = rowFactura("FolioNumber")

                    .IdCapturaContable = idCaptura_PolizaCxC 'Ya se obtuvo al grabar la captura

                    .NumMovimiento = 1

                    .Cargo = Math.Round(rowFactura("RetencionIVA"), 2)
                    .Credito = 0

                    TotalCargos = TotalCargos + Math.Round(rowFactura("RetencionIVA"), 2)

                    ' Cancellation reverses the debit already counted: RetencionIVA 30.00 leaves
                    ' TotalCargos net 0 and adds 30.00 to TotalCreditos.
                    If StatusFactura = "C" Then

                        .CveBusqueda1 = "CAN"
                        .CveBusqueda2 = "CAN"

                        .Cargo = 0
                        .Credito = Math.Round(rowFactura("RetencionIVA"), 2)

                        TotalCargos = TotalCargos - Math.Round(rowFactura("RetencionIVA"), 2)
                        TotalCreditos = TotalCreditos + Math.Round(rowFactura("RetencionIVA"), 2)

                        .FechaPoliza = rowFactura("CancelledOn")

                    End If


                    .NumReferencia = 0
                    .ReferPoliza = ""

                    .versPoliza = Me.versPoliza

                    ' The period follows FechaPoliza as it stands after the cancel branch, so a
                    ' cancelled line lands in the month of CancelledOn.
                    .MesProceso = .FechaPoliza.Month
                    .AnioProceso = .FechaPoliza.Year

                End With

                Return row

            Catch ex As Exception
                Throw New Exception("inserta_IVARetenido: " & ex.Message)
            End Try

        End Function

        ''' <summary>
        ''' Credit line for the Propina amount, rounded to two decimals and returned without being
        ''' added to any table. On cancellation it becomes a debit dated on CancelledOn, with month
        ''' and year following that date.
        ''' </summary>
        Public Function Inserta_PropinaFront(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal cuenta_Propina As String, FhaPoliza As Date) As Object 'Propina de Restaurantes

            Try

                Dim row As New CLS_PolizaInfo

                With row

                    .CveBusqueda1 = "FAC"
                    .CveBusqueda2 = "FAC"

                    .Estatus = "P"
                    .CveCtaContable = cuenta_Propina
                    .CveDepartamento = "50"
                    .EstatusDet = 0
                    .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_Propina)
                    .ReferenciaMovto = PROCNASA.Funciones.StringLimit("PROPINA FRONT FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150, Nothing)
                    .FechaPoliza = FhaPoliza
                    .FechaMovto = Now
                    .FechaDocumento = rowFactura("InvoiceDate")

                    .FolioPoliza = 0

                    .NumPoliza = rowFactura("FolioNumber")

                    .IdCapturaContable = idCaptura_PolizaCxC  'Ya se obtuvo al grabar la captura

                    .NumMovimiento = 1

                    .Cargo = 0
                    .Credito = Math.Round(rowFactura("Propina"), 2)

                    TotalCreditos = TotalCreditos + Math.Round(rowFactura("Propina"), 2)

                    ' Here the normal side is credit, so cancellation adds to TotalCargos and
                    ' removes from TotalCreditos, the reverse of the withholding methods. Propina
                    ' 45.50 ends as TotalCargos +45.50 with TotalCreditos net 0.
                    If StatusFactura = "C" Then

                        .CveBusqueda1 = "CAN"
                        .CveBusqueda2 = "CAN"

                        .Cargo = Math.Round(rowFactura("Propina"), 2)
                        .Credito = 0

                        TotalCargos = TotalCargos + Math.Round(rowFactura("Propina"), 2)
                        TotalCreditos = TotalCreditos - Math.Round(rowFactura("Propina"), 2)

                        .FechaPoliza = rowFactura("CancelledOn")


                    End If


                    .NumReferencia = 0
                    .ReferPoliza = ""

                    .versPoliza = Me.versPoliza

                    .MesProceso = .FechaPoliza.Month
                    .AnioProceso = .FechaPoliza.Year

                End With

                Return row

            Catch ex As Exception
                Throw New Exception("inserta_PropinaFront:" & ex.Message)

            End Try


        End Function

        ''' <summary>
        ''' Appends an unrounded Propina credit row to HeaderTable under the caller's folio.
        ''' Cancellation moves the amount to Cargo, while the date stays FhaPoliza and the period
        ''' stays that of InvoiceDate.
        ''' </summary>
        Public Sub insertaMovto_PropinaFront(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal cuenta_Propina As String, ByVal nextPolizaFolio As Integer, FhaPoliza As Date) 'Propina Front

            Try

                Dim row As DataRow = ePoliza_Dataset.HeaderTable.NewRow

                row("CveBusqueda1") = "FAC"
                row("CveBusqueda2") = "FAC"

                If StatusFactura = "C" Then
                    row("CveBusqueda1") = "CAN"
                    row("CveBusqueda2") = "CAN"
                End If

                row("Estatus") = "P"
                row("CveCtaContable") = cuenta_Propina
                row("CveDepartamento") = "50"
                row("EstatusDet") = 0

                row("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_Propina)

                row("ReferenciaMovto") = PROCNASA.Funciones.StringLimit("PROPINA FRONT FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150, Nothing)
                row("FechaPoliza") = FhaPoliza
                row("FechaMovto") = Now
                row("FechaDocumento") = rowFactura("InvoiceDate")

                row("FolioPoliza") = nextPolizaFolio

                row("NumPoliza") = rowFactura("FolioNumber")

                row("IdCapturaContable") = idCaptura_PolizaCxC


                row("NumMovimiento") = 1

                row("Cargo") = 0
                row("Credito") = rowFactura("Propina")

                ' Counted before the status check, like the other insertaMovto_ methods, so the
                ' cancel branch must subtract it again to keep TotalCreditos in step with the row.
                TotalCreditos = TotalCreditos + rowFactura("Propina")

                If StatusFactura = "C" Then

                    row("Cargo") = rowFactura("Propina")
                    row("Credito") = 0

                    TotalCargos = TotalCargos + rowFactura("Propina")
                    TotalCreditos = TotalCreditos - rowFactura("Propina")


                End If

                row("NumReferencia") = 0
                row("ReferPoliza") = ""

                ' As in the other insertaMovto_ methods, the period comes from InvoiceDate
                ' whatever the status.
                row("MesProceso") = Month(rowFactura("InvoiceDate"))
                row("AnioProceso") = Year(rowFactura("InvoiceDate"))

                row("versPoliza") = Me.versPoliza

                ePoliza_Dataset.HeaderTable.Rows.Add(row)

            Catch ex As Exception
                Throw New Exception("insertaMovto_PropinaFront: " & ex.Message)
            End Try

        End Sub

#End Region


    End Class

End Namespace
