' Builds the movement lines of an accounting entry for one invoice: one line per product concept,
' plus lines for lodging tax, local transferred tax and local withheld tax. The concept and
' lodging-tax builders add a DataRow to ePoliza_Dataset.HeaderTable. The three Inserta_ functions
' instead return a CLS_PolizaInfo and leave storing it to the caller. Every builder also updates
' the class fields TotalCargos and TotalCreditos, so those hold the sum over every call made so
' far, and a repeated call counts the amount again. A StatusFactura of "C" turns a line into its
' cancelling counterpart, with CAN search keys and the amount moved to the opposite side.
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.MinetraCore.BusinessLayer
Imports System.Data.OleDb
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.PROCNASA
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

Namespace BusinessLayer
    Partial Public Class CLS_ContabilizaDalvatixBAL

        ''' <summary>
        ''' Adds one movement for a single invoice concept, taking account and department from the
        ''' first catalog row that obtenProducto returns for ClaveProducto. When that call returns
        ''' Nothing, the concept is skipped: no row is added and the totals stay unchanged. An empty
        ''' array fails at index 0 and comes back as the wrapped exception.
        ''' </summary>
        Private Sub insertaMovto_Concepto(StatusFactura As String, rowFactura As DataRow, rowConcepto As DataRow,
                                          nextPolizaFolio As Integer, numMovto As Integer)
            Try
                Dim prodClave As String = rowConcepto("ClaveProducto")
                Dim row_CatProducto() As DataRow = obtenProducto(prodClave)

                If row_CatProducto IsNot Nothing Then
                    ' The row is created against the HeaderTable schema, so every column name
                    ' assigned below must exist there, or the assignment throws.
                    Dim newRow As DataRow = ePoliza_Dataset.HeaderTable.NewRow

                    newRow("CveBusqueda1") = "FAC"
                    newRow("CveBusqueda2") = "FAC"
                    ' A cancelled invoice keeps the same layout but changes four things: CAN keys,
                    ' a CANCELA prefix in the reference, the cancellation date as entry date, and
                    ' the amount as a charge.
                    If (StatusFactura = "C") Then
                        newRow("CveBusqueda1") = "CAN"
                        newRow("CveBusqueda2") = "CAN"
                    End If
                    newRow("Estatus") = "P"
                    newRow("CveCtaContable") = row_CatProducto(0).Item("CveCtaContable").ToString.Trim
                    newRow("CveDepartamento") = row_CatProducto(0).Item("CveDeptoContable").ToString.Trim
                    newRow("EstatusDet") = 0
                    newRow("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(row_CatProducto(0).Item("CveCtaContable").ToString.Trim)
                    ' For example, series A, number 123 and key P01 give "FAC/A123 P01/" followed
                    ' by the catalog description, which is then passed to Funciones.StringLimit
                    ' with 150.
                    newRow("ReferenciaMovto") =
                        Funciones.StringLimit("FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " &
                                    prodClave & "/" & row_CatProducto(0).Item("Descripcion").ToString.Trim, 150, Nothing)
                    If (StatusFactura = "C") Then
                        newRow("ReferenciaMovto") =
                            Funciones.StringLimit("CANCELA FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " &
                                        prodClave & "/" & row_CatProducto(0).Item("Descripcion").ToString.Trim, 150, Nothing)
                    End If
                    ' FechaPoliza follows CancelledOn for "C", but MesProceso and AnioProceso
                    ' further down still come from InvoiceDate.
                    newRow("FechaPoliza") = rowFactura("InvoiceDate")
                    If (StatusFactura = "C") Then
                        newRow("FechaPoliza") = rowFactura("CancelledOn")
                    End If

                    newRow("FechaMovto") = Now
                    newRow("FolioPoliza") = nextPolizaFolio
                    newRow("NumPoliza") = rowFactura("FolioNumber")

                    ' IdCapturaContable, versPoliza and the totals are class fields, so they must
                    ' already be set when this runs for the line to carry the right values.
                    newRow("IdCapturaContable") = idCaptura_PolizaCxC

                    newRow("NumMovimiento") = numMovto
                    newRow("Cargo") = 0
                    newRow("Credito") = rowConcepto("Importe")
                    ' TotalCreditos is raised first and undone below for "C". For an Importe of
                    ' 500 on a cancelled invoice, the net change is TotalCargos +500 and
                    ' TotalCreditos 0.
                    TotalCreditos += rowConcepto("Importe")

                    If StatusFactura = "C" Then
                        newRow("Cargo") = rowConcepto("Importe")
                        newRow("Credito") = 0

                        TotalCargos += rowConcepto("Importe")
                        TotalCreditos -= rowConcepto("Importe")
                    End If

                    newRow("NumReferencia") = 0
                    newRow("ReferPoliza") = ""

                    newRow("MesProceso") = Month(rowFactura("InvoiceDate"))
                    newRow("AnioProceso") = Year(rowFactura("InvoiceDate"))

                    newRow("versPoliza") = versPoliza
                    ' The row only becomes part of the table here, after every column has been
                    ' filled.
                    ePoliza_Dataset.HeaderTable.Rows.Add(newRow)
                End If
            Catch ex As Exception
                ' Only the message survives, prefixed with the method name; the original exception
                ' is not kept as inner exception, so its stack trace is lost.
                Throw New Exception(String.Format("insertaMovto_Concepto: {0}", ex.Message))
            End Try
        End Sub


        ''' <summary>
        ''' Builds the lodging-tax movement as a CLS_PolizaInfo without adding it anywhere, and
        ''' returns it as Object because no return type is declared. FolioPoliza stays 0 and
        ''' NumMovimiento 1, leaving placement and numbering to the caller, while the totals are
        ''' already updated whether or not the caller keeps the result.
        ''' </summary>
        Public Function Inserta_ISH(StatusFactura As String, rowFactura As DataRow, ByVal cuenta_ISH As String, ByVal FhaPoliza As DateTime)
            Try
                Dim Polizainfo As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo
                With Polizainfo
                    .CveBusqueda1 = "FAC"
                    .CveBusqueda2 = "FAC"
                    .Estatus = "P"
                    .CveCtaContable = cuenta_ISH
                    .CveDepartamento = "50"
                    .EstatusDet = 0
                    .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_ISH)
                    .ReferenciaMovto =
                        Funciones.StringLimit("IMPUESTO SOBRE HOSPEDAJE  FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " &
                                    rowFactura("NombreComercial"), 150, Nothing)
                    .FechaPoliza = FhaPoliza
                    .FechaMovto = Now
                    .FechaDocumento = rowFactura("InvoiceDate")
                    .FolioPoliza = 0
                    .NumPoliza = rowFactura("FolioNumber")
                    .IdCapturaContable = idCaptura_PolizaCxC
                    .NumMovimiento = 1
                    .Cargo = 0
                    ' The line holds the amount rounded to two decimals, so 10.456 becomes 10.46,
                    ' while the totals below receive the value exactly as read from the row.
                    .Credito = Math.Round(rowFactura("ISHimporte"), 2)
                    TotalCreditos += rowFactura("ISHimporte")
                    If (StatusFactura = "C") Then
                        .CveBusqueda1 = "CAN"
                        .CveBusqueda2 = "CAN"
                        .Cargo = Math.Round(rowFactura("ISHimporte"), 2)
                        .Credito = 0
                        ' Together with the earlier addition, a cancellation leaves TotalCreditos
                        ' where it was and adds the amount to TotalCargos.
                        TotalCargos += rowFactura("ISHimporte")
                        TotalCreditos -= rowFactura("ISHimporte")
                        .FechaPoliza = rowFactura("CancelledOn")
                    End If
                    .NumReferencia = 0
                    .ReferPoliza = ""
                    .versPoliza = versPoliza
                    ' Must stay after the cancellation block: read earlier, the period would come
                    ' from FhaPoliza even for a cancelled invoice instead of from CancelledOn.
                    .MesProceso = .FechaPoliza.Month
                    .AnioProceso = .FechaPoliza.Year

                End With

                Return Polizainfo
            Catch ex As Exception
                Throw New Exception("inserta_ISH: " & ex.Message)
            End Try
        End Function


        ''' <summary>
        ''' Writes the same lodging-tax movement as Inserta_ISH, but directly as a DataRow in
        ''' HeaderTable with the caller's folio. Unlike Inserta_ISH, the amount is stored unrounded.
        ''' FechaPoliza also stays FhaPoliza even for "C", and MesProceso and AnioProceso come from
        ''' InvoiceDate.
        ''' </summary>
        Public Sub insertaMovto_ISH(StatusFactura As String, rowFactura As DataRow, ByVal cuenta_ISH As String,
                                  nextPolizaFolio As Integer, ByVal FhaPoliza As DateTime)
            Try
                Dim newRow As DataRow = ePoliza_Dataset.HeaderTable.NewRow

                newRow("CveBusqueda1") = "FAC"
                newRow("CveBusqueda2") = "FAC"
                If (StatusFactura = "C") Then
                    newRow("CveBusqueda1") = "CAN"
                    newRow("CveBusqueda2") = "CAN"
                End If
                newRow("Estatus") = "P"
                newRow("CveCtaContable") = cuenta_ISH
                newRow("CveDepartamento") = "50"
                newRow("EstatusDet") = 0
                newRow("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_ISH)
                newRow("ReferenciaMovto") =
                    Funciones.StringLimit("IMPUESTO SOBRE HOSPEDAJE  FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " &
                                rowFactura("NombreComercial"), 150, Nothing)
                newRow("FechaPoliza") = FhaPoliza
                newRow("FechaMovto") = Now
                ' The concept rows leave FechaDocumento unset; only this tax row fills it from
                ' InvoiceDate.
                newRow("FechaDocumento") = rowFactura("InvoiceDate")
                newRow("FolioPoliza") = nextPolizaFolio
                newRow("NumPoliza") = rowFactura("FolioNumber")
                newRow("IdCapturaContable") = idCaptura_PolizaCxC
                ' Always movement 1, whatever number the concept rows of the same entry carry.
                newRow("NumMovimiento") = 1
                newRow("Cargo") = 0
                newRow("Credito") = rowFactura("ISHimporte")
                ' For "C" the net effect is that TotalCargos grows by the amount and TotalCreditos
                ' ends unchanged.
                TotalCreditos += rowFactura("ISHimporte")
                If StatusFactura = "C" Then
                    newRow("Cargo") = rowFactura("ISHimporte")
                    newRow("Credito") = 0
                    TotalCargos += rowFactura("ISHimporte")
                    TotalCreditos -= rowFactura("ISHimporte")
                End If
                newRow("NumReferencia") = 0
                newRow("ReferPoliza") = ""
                newRow("MesProceso") = Month(rowFactura("InvoiceDate"))
                newRow("AnioProceso") = Year(rowFactura("InvoiceDate"))
                newRow("versPoliza") = versPoliza

                ePoliza_Dataset.HeaderTable.Rows.Add(newRow)
            Catch ex As Exception
                Throw New Exception(String.Format("insertaMovto_ISH: {0}", ex.Message))

            End Try
        End Sub


        ''' <summary>
        ''' Builds the local transferred-tax movement from ImpLocTrasladoImporte in the same way as
        ''' Inserta_ISH. It is returned as a CLS_PolizaInfo with folio 0 and movement 1, credited
        ''' for a normal invoice and charged on cancellation.
        ''' </summary>
        Public Function Inserta_ImpDerecho(StatusFactura As String, rowFactura As DataRow, ByVal cuenta_ImpDerecho As String, ByVal FhaPoliza As DateTime)
            Try
                Dim Polizainfo As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo
                With Polizainfo
                    .CveBusqueda1 = "FAC"
                    .CveBusqueda2 = "FAC"
                    .Estatus = "P"
                    .CveCtaContable = cuenta_ImpDerecho
                    .CveDepartamento = "50"
                    .EstatusDet = 0
                    .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_ImpDerecho)
                    .ReferenciaMovto =
                        Funciones.StringLimit("IMPUESTO LOCAL DERECHO  FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " &
                                    rowFactura("NombreComercial"), 150, Nothing)
                    .FechaPoliza = FhaPoliza
                    .FechaMovto = Now
                    .FechaDocumento = rowFactura("InvoiceDate")
                    .FolioPoliza = 0
                    .NumPoliza = rowFactura("FolioNumber")
                    .IdCapturaContable = idCaptura_PolizaCxC
                    .NumMovimiento = 1
                    .Cargo = 0
                    .Credito = Math.Round(rowFactura("ImpLocTrasladoImporte"), 2)
                    ' As in Inserta_ISH, the entry holds the rounded amount while the totals take
                    ' the raw one. A cancellation brings TotalCreditos back to its prior value.
                    TotalCreditos += rowFactura("ImpLocTrasladoImporte")
                    .NumReferencia = 0
                    .ReferPoliza = ""
                    ' Unlike in Inserta_ISH, the reference fields and version are set before the
                    ' cancellation block, which does not touch them, so the order here has no
                    ' effect.
                    .versPoliza = versPoliza

                    If (StatusFactura = "C") Then
                        .CveBusqueda1 = "CAN"
                        .CveBusqueda2 = "CAN"
                        .Cargo = Math.Round(rowFactura("ImpLocTrasladoImporte"), 2)
                        .Credito = 0
                        TotalCargos += rowFactura("ImpLocTrasladoImporte")
                        TotalCreditos -= rowFactura("ImpLocTrasladoImporte")
                        .FechaPoliza = rowFactura("CancelledOn")
                    End If

                    ' Read after the cancellation block, so the period follows CancelledOn for "C"
                    ' and FhaPoliza otherwise.
                    .MesProceso = .FechaPoliza.Month
                    .AnioProceso = .FechaPoliza.Year
                End With

                Return Polizainfo
            Catch ex As Exception
                Throw New Exception("inserta_ImpDerecho:    " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Withheld local tax runs the opposite way from the other taxes: a normal invoice charges
        ''' the rounded ImpLocRetenidoImporte and a cancellation credits it. Unlike the other
        ''' builders, the totals here receive only rounded values.
        ''' </summary>
        Public Function Inserta_ImpLocRet(StatusFactura As String, rowFactura As DataRow, ByVal cuenta_ImpLocRet As String, ByVal FhaPoliza As DateTime)
            Try
                Dim Polizainfo As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo
                With Polizainfo
                    .CveBusqueda1 = "FAC"
                    .CveBusqueda2 = "FAC"
                    .Estatus = "P"
                    .CveCtaContable = cuenta_ImpLocRet
                    .CveDepartamento = "50"
                    .EstatusDet = 0
                    .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_ImpLocRet)
                    .ReferenciaMovto =
                        Funciones.StringLimit("IMPUESTO LOCAL RETENIDO  FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " &
                                    rowFactura("NombreComercial"), 150, Nothing)
                    .FechaPoliza = FhaPoliza
                    .FechaMovto = Now
                    .FechaDocumento = rowFactura("InvoiceDate")
                    .FolioPoliza = 0
                    .NumPoliza = rowFactura("FolioNumber")
                    .IdCapturaContable = idCaptura_PolizaCxC
                    .NumMovimiento = 1
                    .Cargo = Math.Round(rowFactura("ImpLocRetenidoImporte"), 2)
                    .Credito = 0
                    ' For ImpLocRetenidoImporte 12.345 cancelled, TotalCargos adds the rounded
                    ' 12.35, then subtracts the same 12.35. TotalCreditos adds 12.35.
                    TotalCargos += Math.Round(rowFactura("ImpLocRetenidoImporte"), 2)
                    .NumReferencia = 0
                    .ReferPoliza = ""
                    .versPoliza = versPoliza

                    If (StatusFactura = "C") Then
                        .CveBusqueda1 = "CAN"
                        .CveBusqueda2 = "CAN"
                        .Cargo = 0
                        .Credito = Math.Round(rowFactura("ImpLocRetenidoImporte"), 2)
                        TotalCargos -= Math.Round(rowFactura("ImpLocRetenidoImporte"), 2)
                        TotalCreditos += Math.Round(rowFactura("ImpLocRetenidoImporte"), 2)
                        ' The period set below is taken from this date, so a cancelled withholding
                        ' is booked in the month of CancelledOn.
                        .FechaPoliza = rowFactura("CancelledOn")
                    End If

                    .MesProceso = .FechaPoliza.Month
                    .AnioProceso = .FechaPoliza.Year
                End With

                Return Polizainfo
            Catch ex As Exception
                Throw New Exception("inserta_ImpDerecho:    " & ex.Message)
            End Try
        End Function


    End Class
End Namespace
