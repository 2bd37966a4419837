' Builds accounting voucher lines for invoices and checks, before posting, that an invoice's
' client and products point at usable ledger accounts. InsertaCreditoDevengarOrden returns one
' CLS_PolizaInfo line per invoice or discount. It adds each amount to the class-level TotalCargos
' or TotalCreditos. Inserta_Ajuste and insertaMovto_Ajuste read those running totals afterwards to
' produce a single balancing line on an adjustment account, so they must be called after every
' other line of the same voucher has been built. The validation functions return an empty string
' on success or a readable message, and the obten* functions delegate lookups to
' CLS_ContabilizaDalvatixDAL.
Imports System.Data
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.DefaultBooks
Namespace BusinessLayer
Partial Public Class CLS_ContabilizaDalvatixBAL


    ''' <summary>
    ''' Returns the balancing line as a CLS_PolizaInfo without storing it anywhere; the caller
    ''' decides where it goes. Search keys, department and fixed header values are the same as the
    ''' ones insertaMovto_Ajuste writes into a DataRow.
    ''' </summary>
    Public Function Inserta_Ajuste(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal cuenta_Ajuste As String, ByVal FhaPoliza As Date) As Object
        Try
            Dim elem As New CLS_PolizaInfo
            With elem
                .CveBusqueda1 = "FAC"
                .CveBusqueda2 = "FAC"
                .Estatus = "P"
                .CveCtaContable = cuenta_Ajuste
                .CveDepartamento = "50"
                .EstatusDet = 0
                .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_Ajuste)

                ' The reference text is cut to 150 characters by Funciones.StringLimit, so a long
                ' trade name is truncated rather than causing an error.
                .ReferenciaMovto = Funciones.StringLimit("AJUSTE FRONT FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150, Nothing)

                .FechaPoliza = FhaPoliza


                .FechaMovto = Now
                .FechaDocumento = rowFactura("InvoiceDate")

                ' For a cancelled invoice the voucher date becomes the invoice's CancelledOn
                ' value, replacing the FhaPoliza argument. MesProceso and AnioProceso are set
                ' later from FechaPoliza, so they follow this override.
                If StatusFactura = "C" Then
                    .CveBusqueda1 = "CAN"
                    .CveBusqueda2 = "CAN"
                    .FechaPoliza = rowFactura("CancelledOn")
                End If

                .FolioPoliza = 0
                .NumPoliza = rowFactura("FolioNumber")
                .IdCapturaContable = idCaptura_PolizaCxC
                .NumMovimiento = 1


                ' Rounding writes back into the shared class totals, not just local copies, so
                ' later readers see the two-decimal values.
                TotalCargos = Math.Round(TotalCargos, 2)
                TotalCreditos = Math.Round(TotalCreditos, 2)

                ' Puts the difference on whichever side is smaller so the voucher balances.
                ' Example: charges 1000.00 and credits 999.97 give Credito 0.03 and Cargo 0. Equal
                ' totals fall into the Else branch and give Cargo 0 and Credito 0.
                If TotalCargos > TotalCreditos Then
                    .Cargo = 0
                    .Credito = TotalCargos - TotalCreditos
                Else
                    .Cargo = TotalCreditos - TotalCargos
                    .Credito = 0
                End If

                .Cargo = Math.Round(.Cargo, 2)
                .Credito = Math.Round(.Credito, 2)
                .NumReferencia = 0
                .ReferPoliza = ""
                .versPoliza = versPoliza
                .MesProceso = .FechaPoliza.Month
                .AnioProceso = .FechaPoliza.Year
            End With
            Return elem
        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception carrying only the inner message, so the
            ' original exception type is not preserved for callers.
            Throw New Exception("inserta_PropinaFront: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' DataRow counterpart of Inserta_Ajuste: appends the balancing line straight to
    ''' ePoliza_Dataset.HeaderTable. It takes the voucher folio from nextPolizaFolio instead of 0.
    ''' Unlike Inserta_Ajuste, FechaPoliza stays FhaPoliza even for cancelled invoices.
    ''' </summary>
    Public Sub insertaMovto_Ajuste(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal cuenta_Ajuste As String, ByVal nextPolizaFolio As Integer, ByVal FhaPoliza As Date)
        Try

            Dim row As DataRow
            row = ePoliza_Dataset.HeaderTable.NewRow

            ' Search keys default to FAC and switch to CAN only when StatusFactura is exactly "C";
            ' the comparison is case-sensitive here, unlike in InsertaCreditoDevengarOrden.
            row("CveBusqueda1") = "FAC"
            row("CveBusqueda2") = "FAC"

            If StatusFactura = "C" Then
                row("CveBusqueda1") = "CAN"
                row("CveBusqueda2") = "CAN"
            End If

            row("Estatus") = "P"
            row("CveCtaContable") = cuenta_Ajuste
            row("CveDepartamento") = "50"
            row("EstatusDet") = 0
            row("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_Ajuste)

            row("ReferenciaMovto") = Funciones.StringLimit("AJUSTE FRONT FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150, Nothing)

            row("FechaPoliza") = FhaPoliza
            row("FechaMovto") = Now
            row("FechaDocumento") = rowFactura("InvoiceDate")

            row("FolioPoliza") = nextPolizaFolio
            row("NumPoliza") = rowFactura("FolioNumber")
            row("IdCapturaContable") = idCaptura_PolizaCxC
            row("NumMovimiento") = 1

            ' Same balancing rule as Inserta_Ajuste. Here the difference is written as computed,
            ' without a second rounding of the result.
            TotalCargos = Math.Round(TotalCargos, 2)
            TotalCreditos = Math.Round(TotalCreditos, 2)

            If TotalCargos > TotalCreditos Then
                row("Cargo") = 0
                row("Credito") = TotalCargos - TotalCreditos
            Else
                row("Cargo") = TotalCreditos - TotalCargos
                row("Credito") = 0
            End If

            row("NumReferencia") = 0
            row("ReferPoliza") = ""
            ' Process month and year come from the invoice date rather than from FechaPoliza, so a
            ' voucher dated FhaPoliza in another month is still filed under the invoice's month.
            row("MesProceso") = Month(rowFactura("InvoiceDate"))
            row("AnioProceso") = Year(rowFactura("InvoiceDate"))
            row("versPoliza") = versPoliza

            ' The row is added only after every column is filled, so an exception earlier leaves
            ' HeaderTable without a partial row.
            ePoliza_Dataset.HeaderTable.Rows.Add(row)
        Catch ex As Exception
            Throw New Exception("insertaMovto_Ajuste: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one income line for an invoice: TipoMovto "F" uses the invoice total, "D" uses its
    ''' discount. For any other TipoMovto no reference text is set and neither amount nor running
    ''' total is touched. Department defaults to "50" and the service concept defaults to empty when
    ''' blank arguments are passed.
    ''' </summary>
    Private Function InsertaCreditoDevengarOrden(ByVal TipoMovto As String, ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal CveCtaContable As String, Optional ByVal CveDepartamentoContable As String = "", Optional ByVal ConceptoServicio As String = "") As CLS_PolizaInfo
        Try
            Dim elem As New CLS_PolizaInfo
            With elem

                'poliza de ingresos facturados

                .CveBusqueda1 = "FAC"
                .CveBusqueda2 = "FAC"
                .Estatus = "P"
                .CveCtaContable = CveCtaContable
                .CveDepartamento = If(String.IsNullOrWhiteSpace(CveDepartamentoContable), "50", CveDepartamentoContable)
                .EstatusDet = 0
                .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)

                Select Case TipoMovto.Trim.ToUpper
                    Case "F"
                        .ReferenciaMovto = Funciones.StringLimit("FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150, Nothing)
                        .NumReferencia = rowFactura("FolioNumber")
                        .TipoMovimiento = "F"

                    Case "D"
                        elem.ReferenciaMovto = Funciones.StringLimit("DESCUENTO FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial"), 150, Nothing)
                End Select

                .FechaPoliza = rowFactura("InvoiceDate")
                ' Cancellation check ignores case, so "c" and "C" both switch to CAN keys, a
                ' CANCELA reference and the CancelledOn date.
                If String.Compare(StatusFactura, "C", True) = 0 Then
                    .CveBusqueda1 = "CAN"
                    .CveBusqueda2 = "CAN"
                    .ReferenciaMovto = Funciones.StringLimit("CANCELA FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial"), 150, Nothing)
                    .FechaPoliza = rowFactura("CancelledOn")
                End If
                .FechaMovto = Now
                .FechaDocumento = rowFactura("InvoiceDate")
                .FolioPoliza = 0
                .NumPoliza = rowFactura("FolioNumber")
                .SerieReferencia = rowFactura("FolioSerie").ToString.Trim
                .IdCapturaContable = idCaptura_PolizaCxC
                .NumMovimiento = 1

                .CopaConceptoServicio = If(String.IsNullOrWhiteSpace(ConceptoServicio), "", ConceptoServicio)

                'end poliza de ingresos facturados

                Dim MontoPoliza As Double = 0
                ' TotalAPagar and the rate are read without a DBNull check for the total, so a
                ' null total fails the Double conversion and is reported through the Catch.
                MontoPoliza = rowFactura("TotalAPagar")
                Dim TMoneda As String = IIf(IsDBNull(rowFactura("Moneda")) = True, "", rowFactura("Moneda"))
                ' A null rate counts as 1, as in InsertaCargo.
                Dim TParidad As Double = IIf(IsDBNull(rowFactura("Paridad")) = True, 1, rowFactura("Paridad"))
                ' With the complementary-dollar setting "S", USD totals are converted into dollars
                ' by dividing by the rate. Example: 1850.00 at 18.5 gives 100.00.
                If FacturasAPolizasDolaresAsientoComplementaria = "S" Then
                    If TMoneda = "USD" Then
                        MontoPoliza = MontoPoliza / TParidad
                    End If
                Else
                    ' Otherwise any non-MXN amount, including one with an empty currency, is
                    ' snapped to a value whose foreign amount has two decimals. Example: 1000 at
                    ' 18.3 gives 54.6448, rounded to 54.64, times 18.3 gives 999.912. The final
                    ' rounding makes that 999.91. With a null rate of 1 the amount is unchanged.
                    If Not TMoneda = "MXN" Then
                        MontoPoliza = Math.Round(MontoPoliza / TParidad, 2)
                        MontoPoliza = MontoPoliza * TParidad
                    End If
                End If
                MontoPoliza = Math.Round(MontoPoliza, 2)

                .Moneda = TMoneda
                .Paridad = TParidad

                ' Normal invoices post to Credito and grow TotalCreditos. Cancelled ones reverse
                ' the side, posting to Cargo and growing TotalCargos, which the adjustment methods
                ' later balance against.
                If String.Compare(StatusFactura, "C", True) <> 0 Then
                    .Cargo = 0
                    Select Case TipoMovto.Trim.ToUpper
                        Case "F"
                            .Credito = MontoPoliza
                            TotalCreditos += MontoPoliza
                        Case "D"
                            ' The line shows the discount rounded to two decimals, but the running
                            ' total receives the unrounded Descuento. Any difference only
                            ' disappears when the adjustment methods round the totals.
                            .Credito = Math.Round(rowFactura("Descuento"), 2)
                            TotalCreditos += rowFactura("Descuento")
                    End Select
                Else
                    .Credito = 0
                    Select Case TipoMovto.Trim.ToUpper
                        Case "F"
                            .Cargo = MontoPoliza
                            TotalCargos += MontoPoliza
                        Case "D"
                            .Cargo = Math.Round(rowFactura("Descuento"), 2)
                            TotalCargos += rowFactura("Descuento")
                    End Select
                End If
                .ReferPoliza = ""

                .RFCxml = rowFactura("RFC").ToString.Trim
                .UUIDxml = rowFactura("UUID").ToString.Trim
                ' MontoXML receives the invoice-based MontoPoliza even for a discount line, whose
                ' posted amount is the discount.
                .MontoXML = MontoPoliza

                .versPoliza = versPoliza
                .MesProceso = .FechaPoliza.Month
                .AnioProceso = .FechaPoliza.Year
            End With
            Return elem
        Catch ex As Exception
            Throw New Exception(String.Format("inserta_Cargo: {0}", ex.Message))
        End Try

    End Function


    ''' <summary>
    ''' Returns True when the configured license serial equals one fixed value or the project code
    ''' equals one fixed number. Otherwise, and on any exception while reading the configuration, it
    ''' returns False.
    ''' </summary>
    Private Function ProcesoAldevia() As Boolean
        Try
            Dim Str_Serail As String = [GLOBAL].CONFIG.LicenseCode
            If [GLOBAL].CONFIG.LicenseSerial = "XXXX-XXXX-0000-0001" Or [GLOBAL].CONFIG.ProjectCode = 94646 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when the invoice's client has a ledger account at level 8, or a message
    ''' describing the problem. The result is typed Object but every path returns a String.
    ''' </summary>
    Private Function Valida_CuentaCliente(ByVal rowFactura As System.Data.DataRow) As Object
        Try
            Dim CveCtaContable As String = ""
            Dim rfc As String = rowFactura("RFC")
            ' A null IDCliente counts as 0, which selects the lookup by RFC alone. Any other value
            ' narrows the lookup to that RFC and client id.
            Dim IDCliente As Integer = If(IsDBNull(rowFactura("IDCliente")), 0, CInt(rowFactura("IDCliente")))
            Dim rowsClientes As DataRow()

            If IDCliente = 0 Then
                rowsClientes = obtenCliente(rfc)
            Else
                rowsClientes = obtenCliente(rfc, IDCliente)
            End If
            If Not IsNothing(rowsClientes) AndAlso rowsClientes.Length > 0 Then
                ' Only the first matching client row is used when several share the same RFC.
                CveCtaContable = rowsClientes(0).Item("CveCtaContable").ToString.Trim
            Else
                'agregar el Cliente en el catalogo de clientes

                Dim ctall As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.DefaultBooks.Client

                ' An unknown client is saved into the client catalog from the invoice's address
                ' fields, with DBNull turned into empty strings. CveCtaContable stays empty in
                ' this branch, so the call still returns the not-configured message below.
                Dim elementc As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.DefaultBooks.CLS_ClientInfo
                With elementc

                    .RFC = If(IsDBNull(rowFactura("RFC")), "", rowFactura("RFC"))
                    .RazonSocial = If(IsDBNull(rowFactura("RazonSocial")), "", rowFactura("RazonSocial"))
                    .NombreComercial = If(IsDBNull(rowFactura("NombreComercial")), "", rowFactura("NombreComercial"))
                    .Calle = If(IsDBNull(rowFactura("Calle")), "", rowFactura("Calle"))
                    .NoExterior = If(IsDBNull(rowFactura("NoExterior")), "", rowFactura("NoExterior"))
                    .NoInterior = If(IsDBNull(rowFactura("NoInterior")), "", rowFactura("NoInterior"))
                    .Colonia = If(IsDBNull(rowFactura("Colonia")), "", rowFactura("Colonia"))
                    .Localidad = If(IsDBNull(rowFactura("Localidad")), "", rowFactura("Localidad"))
                    .Municipio = If(IsDBNull(rowFactura("Municipio")), "", rowFactura("Municipio"))
                    .Estado = If(IsDBNull(rowFactura("Estado")), "", rowFactura("Estado"))
                    .Pais = If(IsDBNull(rowFactura("Pais")), "", rowFactura("Pais"))
                    .CodigoPostal = If(IsDBNull(rowFactura("CodigoPostal")), "", rowFactura("CodigoPostal"))
                    .Email = If(IsDBNull(rowFactura("Email")), "", rowFactura("Email"))
                    ctall.Save(elementc)

                End With

            End If

            If CveCtaContable = "" Then
                Return "RFC no tiene configurado CveCtaContable en el Catálogo de Clientes"
            Else
                Dim rowsCtas As DataRow() = obtenCuenta(CveCtaContable)
                If Not IsNothing(rowsCtas) AndAlso rowsCtas.Length > 0 Then
                    ' NivelSum is read as text and converted to Double; a non-numeric value throws
                    ' and is rewrapped with the method name.
                    Dim NivelSum As Double = rowsCtas(0).Item("NivelSum").ToString.Trim
                    If NivelSum = 8 Then
                        Return ""
                    Else
                        Return "CveCtaContable configurada en este cliente, no es de Nivel 8 en el Catalogo de Cuentas"
                    End If
                Else
                    Return "CveCtaContable configurada en este cliente, no existe en el Catalogo de Cuentas"
                End If
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("Valida_CuentaCliente: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Checks every concept line of an invoice and returns the message for the first product that
    ''' fails, or "" when all pass. An invoice with no concept rows is reported as an error rather
    ''' than passing.
    ''' </summary>
    Private Function valida_ConceptosFactura(ByVal idEncabezadoFactura) As String
        Dim Nivel As Double = 0

        Dim CveCtaContable As String = ""
        Try
            Dim rowsConceptos As DataRow() = obtenConceptosFactura(idEncabezadoFactura)
            If Not IsNothing(rowsConceptos) AndAlso rowsConceptos.Length > 0 Then
                For Each rowCon As DataRow In rowsConceptos
                    Dim cveProducto As String = rowCon.Item("ClaveProducto").ToString()
                    Dim rowsProd As DataRow() = obtenProducto(cveProducto)
                    If Not IsNothing(rowsProd) AndAlso rowsProd.Length > 0 Then
                        CveCtaContable = rowsProd(0).Item("CveCtaContable").ToString.Trim
                    End If
                Next

                For Each rowCon As DataRow In rowsConceptos
                    'leer la cuenta contable de la tabla de conceptos
                    Dim cveProducto As String = rowCon.Item("ClaveProducto").ToString()
                    ' The account is cleared for each concept, so a product with no catalog row is
                    ' reported as missing an account instead of inheriting the previous product's
                    ' value.
                    CveCtaContable = ""
                    Dim rowsProd As DataRow() = obtenProducto(cveProducto.Trim())
                    If Not IsNothing(rowsProd) AndAlso rowsProd.Length > 0 Then
                        CveCtaContable = rowsProd(0).Item("CveCtaContable").ToString.Trim
                    End If

                    If CveCtaContable = "" Then
                        Return "Producto:" & cveProducto & " no tiene configurado CveCtaContable en el Catálogo de Productos"
                    Else
                        Dim rowsCtas As DataRow() = obtenCuenta(CveCtaContable)
                        If Not IsNothing(rowsCtas) AndAlso rowsCtas.Length > 0 Then
                            ' A product passes only when its account exists in the account catalog
                            ' and its NivelSum equals 8; the first failure ends the loop with its
                            ' message.
                            Nivel = rowsCtas(0).Item("NivelSum").ToString.Trim
                            If Nivel = 8 Then
                                Continue For
                            Else
                                Return "CveCtaContable configurada en Producto:" & cveProducto & ", no es de Nivel 8 en el Catalogo de Cuentas"
                            End If
                        Else
                            Return "CveCtaContable " & CveCtaContable & " configurada en Producto:" & cveProducto & ", no existe en el Catalogo de Cuentas"
                        End If
                    End If
                Next
            Else
                Return "Factura no tiene Conceptos"
            End If

            Return ""
        Catch ex As Exception
            Throw New Exception(String.Format("Valida_ConceptosFactura: {0}", ex.Message))
        End Try
    End Function


    ''' <summary>
    ''' This lookup and the ones below are thin pass-throughs to CLS_ContabilizaDalvatixDAL that let
    ''' exceptions propagate. The invoice and concept lookups also pass PreFacturaBookId_ to select
    ''' the book.
    ''' </summary>
    Private Function obtenFacturaDalvatix(ByVal FolioFactura As String) As DataRow
        Try
            Return CLS_ContabilizaDalvatixDAL.obtenFacturaDalvatix(FolioFactura, PreFacturaBookId_)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Function obtenFacturaCanceladaDalvatix(ByVal FolioFactura As String) As DataRow
        Try
            Return CLS_ContabilizaDalvatixDAL.obtenFacturaCanceladaDalvatix(FolioFactura, PreFacturaBookId_)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the voucher rows already holding this folio and series, which lets a caller detect
    ''' an invoice that was posted before.
    ''' </summary>
    Private Function Existe_FacturaEnPolizas(ByVal FolioFactura As String, SerieFactura As String) As DataRow()
        Try
            Return CLS_ContabilizaDalvatixDAL.ExisteFacturaEnPolizas(FolioFactura, SerieFactura)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Function Existe_CancelacionDeFacturaEnPolizas(ByVal FolioFactura As String, SerieFactura As String) As DataRow()
        Try
            Return CLS_ContabilizaDalvatixDAL.Existe_CancelacionDeFacturaEnPolizas(FolioFactura, SerieFactura)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Function obtenCliente(ByVal rfcFactura As String) As DataRow()
        Try
            Return CLS_ContabilizaDalvatixDAL.obtenCliente(rfcFactura)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Function obtenCuenta(ByVal CveCtaContable As String) As DataRow()
        Try
            Return CLS_ContabilizaDalvatixDAL.obtenCuenta(CveCtaContable)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function obtenConceptosFactura(ByVal idEncabezadoFactura As Integer) As DataRow()
        Try
            Return CLS_ContabilizaDalvatixDAL.obtenConceptosFactura(idEncabezadoFactura, PreFacturaBookId_)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function obtenProducto(ByVal cveProducto As String) As DataRow()
        Try
            Return CLS_ContabilizaDalvatixDAL.obtenProducto(cveProducto)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Function obtenCveCtaContable(ByVal rowFactura As DataRow) As String
        Try
            Return CLS_ContabilizaDalvatixDAL.obtenCveCtaContable(rowFactura)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Overload used by Valida_CuentaCliente when the invoice carries a nonzero IDCliente, so the
    ''' match is by RFC and client id together.
    ''' </summary>
    Private Function obtenCliente(ByVal rfcFactura As String, ByVal IDCliente As Integer) As DataRow()
        Try
            Return CLS_ContabilizaDalvatixDAL.obtenCliente(rfcFactura, IDCliente)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


End Class
End Namespace
