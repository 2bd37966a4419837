' Builds the accounting entries (póliza lines) for a credit note and for its cancellation. Each
' builder takes the credit-note row, an account or concept, and the póliza folio chosen by the
' caller. Every builder fills the same fields: search keys "FAC" or "CAN", status "P", department,
' reference text, dates, movement number and a debit or credit amount. The receivable line
' (movement 1) is credited and the IVA line (movement 2) and the per-concept sales lines are
' debited; a StatusNotaCredito of "C" swaps every side. Some builders return CLS_PolizaInfo
' objects while others append rows to the shared ePoliza_Dataset.HeaderTable, and helpers query
' the data layer or resolve an ID from a UUID.
Option Strict Off

Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.PROCNASA


Namespace BusinessLayer

    Partial Public Class CLS_ContabilizaDalvatixBAL


        ''' <summary>
        ''' Returns a List of CLS_PolizaInfo for the credit note's receivable side, each with
        ''' NumMovimiento 1 and the caller's folio. It asks CLS_ComprobanteBAL for the documents
        ''' related to the note by CVE_BLOQ and NUM_DOC. With more than one related row it emits one
        ''' entry per row using that row's Monto; otherwise it emits a single entry for TotalAPagar.
        ''' The return type is undeclared, so under Option Strict Off it is Object and callers
        ''' receive the list late-bound.
        ''' </summary>
        Private Function inserta_NotaAbono(ByVal TipoMovto As String, _
                                           ByVal StatusNotaCredito As String, _
                                           ByVal rowFactura As DataRow, _
                                           ByVal CveCtaContable As String, _
                                           ByVal nextPolizaFolio As Integer)
            Dim RegistroPoliza As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo
            Dim Rpolizas As List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo)
            Try
                RegistroPoliza = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo
                Rpolizas = New List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo)

                Dim complementoPagoBL As Dalvatix.CLS_ComprobanteBAL = New Dalvatix.CLS_ComprobanteBAL()

                Dim complementosPagosRelacionados As DataTable = New DataTable()


                ' CVE_BLOQ and NUM_DOC must hold values CInt can convert; a DBNull or non-numeric
                ' value throws here and is reported through the catch below.
                complementosPagosRelacionados = complementoPagoBL.GetDocumentoRelacionTable(CInt(rowFactura("CVE_BLOQ")), CInt(rowFactura("NUM_DOC")))

                ' A related table with exactly one row, with no rows or that is Nothing takes the
                ' single-entry path, so the split happens only for two or more related documents.
                ' Example: two related rows with Monto 60 and 56 give two entries, credit 60 and
                ' credit 56, instead of one entry of 116.
                If Not complementosPagosRelacionados Is Nothing AndAlso complementosPagosRelacionados.Rows.Count > 1 Then


                    For Each complementoPago As DataRow In complementosPagosRelacionados.Rows

                        ' A fresh object per iteration is required: reusing one instance would add
                        ' the same reference repeatedly, and every list item would end up with the
                        ' last row's values.
                        RegistroPoliza = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo

                        With RegistroPoliza
                            .CveBusqueda1 = "FAC"
                            .CveBusqueda2 = "FAC"
                            ' Only a status of exactly "C" marks a cancelled note; any other
                            ' value, including empty, builds the active-note entry.
                            If (StatusNotaCredito = "C") Then
                                .CveBusqueda1 = "CAN"
                                .CveBusqueda2 = "CAN"
                            End If
                            .Estatus = "P"
                            .CveCtaContable = CveCtaContable
                            .CveDepartamento = "50"
                            .EstatusDet = "0"
                            .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)
                            ' Combines the note's series and number, the customer trade name and
                            ' the related document's series and number. For example, note "NC" 15
                            ' and related document "A" 7 give "NOTA/NC15 <name> Factura:   A7",
                            ' which is then passed to Funciones.StringLimit with 150.
                            .ReferenciaMovto = Funciones.StringLimit("NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial") & " Factura:   " & complementoPago("FolioSeries") & complementoPago("FolioNumber"), 150, Nothing)

                            If (StatusNotaCredito = "C") Then
                                ' The cancelled text has no space before the trade name and a
                                ' single space after "Factura:".
                                .ReferenciaMovto = Funciones.StringLimit("CANCELA NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial") & " Factura: " & complementoPago("FolioSeries") & complementoPago("FolioNumber"), 150, Nothing)
                            End If

                            .FechaPoliza = rowFactura("InvoiceDate")
                            If (StatusNotaCredito = "C") Then
                                ' Cancelled entries are dated on CancelledOn, but MesProceso and
                                ' AnioProceso below still come from InvoiceDate. A note cancelled
                                ' in a later month therefore keeps the invoice's processing
                                ' period.
                                .FechaPoliza = rowFactura("CancelledOn")
                            End If
                            ' FechaMovto records when the entry is built, not a document date.
                            .FechaMovto = Now
                            .FechaDocumento = rowFactura("InvoiceDate")
                            .FolioPoliza = nextPolizaFolio
                            .NumPoliza = rowFactura("FolioNumber")
                            .SerieReferencia = rowFactura("FolioSerie")
                            ' Every builder in this file stamps the class-level
                            ' idCaptura_PolizaCxC as the capture ID.
                            .IdCapturaContable = idCaptura_PolizaCxC
                            .NumMovimiento = 1
                            ' An active note credits the related amount; a cancellation debits the
                            ' same amount to reverse it.
                            If (StatusNotaCredito <> "C") Then
                                .Cargo = 0.00
                                .Credito = complementoPago("Monto")
                            Else
                                'Nota Cancelada: Disminiye igual (Haber)
                                .Cargo = complementoPago("Monto")
                                .Credito = 0.00
                            End If
                            ' In this branch the reference number is the related document's
                            ' FolioNumber, while UUIDxml stays the credit note's own UUID.
                            .NumReferencia = complementoPago("FolioNumber")
                            .ReferPoliza = ""
                            .MesProceso = Month(rowFactura("InvoiceDate"))
                            .AnioProceso = Year(rowFactura("InvoiceDate"))

                            .UUIDxml = rowFactura("UUID").ToString.Trim()

                        End With

                        Rpolizas.Add(RegistroPoliza)
                    Next
                Else
                    ' The single-entry path fills the object created before the query and uses the
                    ' note's TotalAPagar as the amount.
                    With RegistroPoliza
                        .CveBusqueda1 = "FAC"
                        .CveBusqueda2 = "FAC"
                        If (StatusNotaCredito = "C") Then
                            .CveBusqueda1 = "CAN"
                            .CveBusqueda2 = "CAN"
                        End If
                        .Estatus = "P"
                        .CveCtaContable = CveCtaContable
                        .CveDepartamento = "50"
                        .EstatusDet = "0"
                        .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)
                        .ReferenciaMovto = Funciones.StringLimit("NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150, Nothing)

                        If (StatusNotaCredito = "C") Then
                            .ReferenciaMovto = Funciones.StringLimit("CANCELA NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial"), 150, Nothing)
                        End If

                        .FechaPoliza = rowFactura("InvoiceDate")
                        If (StatusNotaCredito = "C") Then
                            .FechaPoliza = rowFactura("CancelledOn")
                        End If
                        .FechaMovto = Now
                        .FechaDocumento = rowFactura("InvoiceDate")
                        .FolioPoliza = nextPolizaFolio
                        .NumPoliza = rowFactura("FolioNumber")
                        .SerieReferencia = rowFactura("FolioSerie")
                        .IdCapturaContable = idCaptura_PolizaCxC
                        .NumMovimiento = 1
                        If (StatusNotaCredito <> "C") Then
                            .Cargo = 0.00
                            .Credito = rowFactura("TotalAPagar")
                        Else
                            'Nota Cancelada: Disminiye igual (Haber)
                            .Cargo = rowFactura("TotalAPagar")
                            .Credito = 0.00
                        End If

                        'SE MODIFICA ESTA PARTE PARA  BUSCAR  EL NUMERO DE REFERENCIA CON UUIDCFDIRELACIONADO
                        If Not IsDBNull(rowFactura("UUIDCFDIRelacionado")) Then
                            Dim conmentarioBL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Dalvatix.CLS_ComprobanteBAL
                            .NumReferencia = conmentarioBL.GetFolioxUUID(rowFactura("UUIDCFDIRelacionado").ToString.Trim)
                        Else
                            .NumReferencia = rowFactura("FolioNumber")
                        End If

                        .ReferPoliza = ""
                        .MesProceso = Month(rowFactura("InvoiceDate"))
                        .AnioProceso = Year(rowFactura("InvoiceDate"))

                        .UUIDxml = rowFactura("UUID").ToString.Trim()

                    End With

                    Rpolizas.Add(RegistroPoliza)

                End If

                Return Rpolizas
            Catch ex As Exception
                ' Any failure is rethrown as a plain Exception that carries only the prefixed
                ' message text, so the original exception type is not kept.
                Throw New Exception(String.Format("insertaMovto_NotaAbono:     {0}", ex.Message))
            End Try
        End Function


        ''' <summary>
        ''' Appends the IVA line (NumMovimiento 2) straight to the shared
        ''' ePoliza_Dataset.HeaderTable instead of returning it. Rows.Add is the last step, so a
        ''' failure in any assignment leaves the table unchanged.
        ''' </summary>
        Private Sub insertaMovto_NotaIVA(ByVal StatusNotaCredito As String, _
                                     ByVal rowFactura As DataRow, _
                                     ByVal CveCtaIVA As String, _
                                     ByVal nextPolizaFolio As Integer)
            Try
                ' NewRow gives a row with the table's schema that stays detached until Rows.Add
                ' below.
                Dim rowHeader As DataRow = ePoliza_Dataset.HeaderTable.NewRow

                With rowHeader
                    rowHeader("CveBusqueda1") = "FAC"
                    rowHeader("CveBusqueda2") = "FAC"
                    If (StatusNotaCredito = "C") Then
                        rowHeader("CveBusqueda1") = "CAN"
                        rowHeader("CveBusqueda2") = "CAN"
                    End If
                    rowHeader("Estatus") = "P"
                    rowHeader("CveCtaContable") = CveCtaIVA
                    rowHeader("CveDepartamento") = "50"
                    rowHeader("EstatusDet") = 0
                    rowHeader("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIVA)
                    rowHeader("ReferenciaMovto") = Funciones.StringLimit("NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & "IVA", 150, Nothing)
                    If (StatusNotaCredito = "C") Then
                        rowHeader("ReferenciaMovto") = Funciones.StringLimit("CANCELA NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & "IVA", 150, Nothing)
                    End If
                    rowHeader("FechaPoliza") = rowFactura("InvoiceDate")
                    If (StatusNotaCredito = "C") Then
                        rowHeader("FechaPoliza") = rowFactura("CancelledOn")
                    End If
                    rowHeader("FechaMovto") = Now
                    rowHeader("FolioPoliza") = nextPolizaFolio
                    rowHeader("NumPoliza") = rowFactura("FolioNumber")
                    rowHeader("IdCapturaContable") = idCaptura_PolizaCxC
                    rowHeader("NumMovimiento") = 2 ' NumMovimiento
                    ' An active note debits IVACalculado and a cancellation credits it, mirroring
                    ' the receivable line. Example: TotalAPagar 116 with IVACalculado 16 and one
                    ' concept Importe 100 gives a credit of 116 against debits of 16 and 100,
                    ' which balance; a cancellation swaps all three.
                    rowHeader("Cargo") = rowFactura("IVACalculado")
                    rowHeader("Credito") = 0

                    If (StatusNotaCredito = "C") Then
                        rowHeader("Cargo") = 0
                        rowHeader("Credito") = rowFactura("IVACalculado")
                    End If

                    ' NumReferencia is fixed at 0 for IVA lines. Unlike the receivable entry, this
                    ' row sets no FechaDocumento, SerieReferencia or UUIDxml.
                    rowHeader("NumReferencia") = 0
                    rowHeader("ReferPoliza") = ""
                    rowHeader("MesProceso") = Month(rowFactura("InvoiceDate"))
                    rowHeader("AnioProceso") = Year(rowFactura("InvoiceDate"))
                End With

                ePoliza_Dataset.HeaderTable.Rows.Add(rowHeader)
            Catch ex As Exception
                Throw New Exception(String.Format("insertaMovto_NotaIVA: {0}", ex.Message))
            End Try
        End Sub


        ''' <summary>
        ''' Appends one sales line for a credit-note concept to HeaderTable, taking the account and
        ''' department from the product catalog rather than from a parameter. The caller supplies
        ''' numMovto, since movements 1 and 2 are used by the receivable and IVA lines.
        ''' </summary>
        Private Sub insertaMovto_NotaConcepto(ByVal StatusNotaCredito As String, _
                                      ByVal rowFactura As DataRow, _
                                      ByVal rowConcepto As DataRow, _
                                      ByVal nextPolizaFolio As Integer, _
                                      ByVal numMovto As Integer)

            Try
                'Pasar por codigo procucto para localizar la cuenta de ventas en el poroducto
                Dim cveCodigoProducto As String = rowConcepto("ClaveProducto")

                ' Only the first product row is used. If obtenProducto returns no rows, indexing
                ' rowsProducto(0) throws, and the error surfaces through the catch with this
                ' method's prefix.
                Dim rowsProducto As DataRow() = obtenProducto(cveCodigoProducto)

                Dim rowHeader As DataRow = ePoliza_Dataset.HeaderTable.NewRow

                With rowHeader
                    rowHeader("CveBusqueda1") = "FAC"
                    rowHeader("CveBusqueda2") = "FAC"
                    If (StatusNotaCredito = "C") Then
                        rowHeader("CveBusqueda1") = "CAN"
                        rowHeader("CveBusqueda2") = "CAN"
                    End If
                    rowHeader("Estatus") = "P"
                    ' The account comes from the product, and its description is looked up from
                    ' that same trimmed key.
                    rowHeader("CveCtaContable") = rowsProducto(0).Item("CveCtaContable").ToString.Trim()

                    ' An empty or blank CveDeptoContable falls back to department "01". IIf
                    ' evaluates both arguments, so both ToString calls always run.
                    rowHeader("CveDepartamento") = IIf(String.IsNullOrEmpty(rowsProducto(0).Item("CveDeptoContable").ToString.Trim()), "01", rowsProducto(0).Item("CveDeptoContable").ToString.Trim())

                    rowHeader("EstatusDet") = 0
                    rowHeader("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(rowsProducto(0).Item("CveCtaContable").ToString.Trim())
                    ' For example, note "NC" 15 with product key "P1" gives "NOTA/NC15 P1/<product
                    ' description>".
                    rowHeader("ReferenciaMovto") = Funciones.StringLimit("NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & cveCodigoProducto & "/" & rowsProducto(0).Item("Descripcion").ToString.Trim(), 150, Nothing)

                    If (StatusNotaCredito = "C") Then
                        rowHeader("ReferenciaMovto") = Funciones.StringLimit("CANCELA NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & cveCodigoProducto & "/" & rowsProducto(0).Item("Descripcion").ToString.Trim(), 150, Nothing)
                    End If

                    rowHeader("FechaPoliza") = rowFactura("InvoiceDate")
                    If (StatusNotaCredito = "C") Then
                        rowHeader("FechaPoliza") = rowFactura("CancelledOn")
                    End If
                    rowHeader("FechaMovto") = Now
                    rowHeader("FolioPoliza") = nextPolizaFolio
                    rowHeader("NumPoliza") = rowFactura("FolioNumber")
                    rowHeader("IdCapturaContable") = idCaptura_PolizaCxC
                    rowHeader("NumMovimiento") = numMovto
                    ' An active note debits the concept Importe; a cancellation credits it.
                    rowHeader("Cargo") = rowConcepto("Importe")
                    rowHeader("Credito") = 0

                    If (StatusNotaCredito = "C") Then
                        rowHeader("Cargo") = 0
                        rowHeader("Credito") = rowConcepto("Importe")
                    End If

                    rowHeader("NumReferencia") = 0
                    rowHeader("ReferPoliza") = ""
                    rowHeader("MesProceso") = Month(rowFactura("InvoiceDate"))
                    rowHeader("AnioProceso") = Year(rowFactura("InvoiceDate"))
                End With

                ePoliza_Dataset.HeaderTable.Rows.Add(rowHeader)

            Catch ex As Exception
                Throw New Exception(String.Format("insertaMovto_NotaConcepto: {0}", ex.Message))
            End Try
        End Sub

        ''' <summary>
        ''' Builds the same IVA entry as insertaMovto_NotaIVA, with NumMovimiento 2 and the same
        ''' debit/credit swap, but returns it as a CLS_PolizaInfo for the caller to collect instead
        ''' of adding it to the dataset. Its return type is undeclared, so it is Object under Option
        ''' Strict Off.
        ''' </summary>
        Private Function inserta_NotaIVA(ByVal StatusNotaCredito As String, _
                                         ByVal rowFactura As DataRow, _
                                         ByVal CveCtaIVA As String, _
                                         ByVal nextPolizaFolio As Integer)
            Try
                Dim RegistroPoliza = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo

                With RegistroPoliza
                    .CveBusqueda1 = "FAC"
                    .CveBusqueda2 = "FAC"
                    If (StatusNotaCredito = "C") Then
                        .CveBusqueda1 = "CAN"
                        .CveBusqueda2 = "CAN"
                    End If
                    .Estatus = "P"
                    .CveCtaContable = CveCtaIVA
                    .CveDepartamento = "50"
                    .EstatusDet = "0"
                    .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIVA)
                    .ReferenciaMovto = Funciones.StringLimit("NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & "IVA", 150, Nothing)

                    If (StatusNotaCredito = "C") Then
                        .ReferenciaMovto = Funciones.StringLimit("CANCELA NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & "IVA", 150, Nothing)
                    End If

                    .FechaPoliza = rowFactura("InvoiceDate")
                    If (StatusNotaCredito = "C") Then
                        .FechaPoliza = rowFactura("CancelledOn")
                    End If
                    .FechaMovto = Now
                    .FolioPoliza = nextPolizaFolio
                    .NumPoliza = rowFactura("FolioNumber")
                    .IdCapturaContable = idCaptura_PolizaCxC
                    .NumMovimiento = 2 ' NumMovimiento
                    .Cargo = rowFactura("IVACalculado")
                    .Credito = 0.00
                    If (StatusNotaCredito = "C") Then
                        .Cargo = 0.00
                        .Credito = rowFactura("IVACalculado")
                    End If
                    .NumReferencia = 0
                    .ReferPoliza = ""
                    .MesProceso = Month(rowFactura("InvoiceDate"))
                    .AnioProceso = Year(rowFactura("InvoiceDate"))

                End With

                Return RegistroPoliza

            Catch ex As Exception
                ' Errors here carry the same prefix text as those from insertaMovto_NotaIVA.
                Throw New Exception(String.Format("insertaMovto_NotaIVA: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Passes the folio and series straight to CLS_ContabilizaDalvatixDAL and returns its
        ''' DataRow array unchanged; exceptions are rethrown as they arrive.
        ''' </summary>
        Private Function Existe_NotaDeCreditoEnPolizas(ByVal FolioFactura As String, ByVal SerieFacrura As String) As DataRow()
            Try
                Return DataLayer.CLS_ContabilizaDalvatixDAL.Existe_NotaDeCreditoEnPolizas(FolioFactura, SerieFacrura)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' The cancellation counterpart of the check above, also a direct pass-through to the data
        ''' layer.
        ''' </summary>
        Private Function Existe_NotaDeCreditoCanceladaEnPolizas(ByVal FolioFactura As String, ByVal SerieFacrura As String) As DataRow()
            Try
                Return DataLayer.CLS_ContabilizaDalvatixDAL.Existe_NotaDeCreditoCanceladaEnPolizas(FolioFactura, SerieFacrura)

            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Resolves an ID for a UUID through CLS_ContabilidadElectronicaSINFbal. It fetches the
        ''' project ID, then the connection string for that project, and calls IdGudardata with the
        ''' UUID and that string. It returns 0 when the project ID is 0, when the connection string
        ''' is empty, or when any call throws.
        ''' </summary>
        Private Function GetIdGuardataComprobante(UUID As String) As Integer
            Try
                Dim idProject As Integer = 0
                Dim connectionStringGuardata As String = ""

                Dim BusinessEinvoice As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_ContabilidadElectronicaSINFbal

                ' The locals were set to 0 and empty just above, so both lookups always run, and
                ' the connection string is requested even when the project ID came back 0.
                If idProject = 0 Then
                    idProject = BusinessEinvoice.GetIdGuardataProject()
                End If

                If connectionStringGuardata = "" Then
                    connectionStringGuardata = BusinessEinvoice.GetStringConexionGuardata(idProject)
                End If

                If idProject = 0 Then
                    Return 0
                ElseIf connectionStringGuardata = "" Then
                    Return 0
                End If

                Return BusinessEinvoice.IdGudardata(UUID, connectionStringGuardata)
            Catch
                Return 0
            End Try
        End Function
    End Class
End Namespace
