' The members that frmIntrfsDalvatixPolizasALDEVIA's parts use and none of them declares (its sibling
' forms ECUA and SOLDENIA hold the same members for themselves): the pending-only flag, the CxC policy
' configuration and the journal lines of an invoice.
Partial Class frmIntrfsDalvatixPolizasALDEVIA
    Private m_lPend_Conta_Mostrar As Boolean
    Private PolicyConfigInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_PolicyConfigInfo
    Private cxc_PolicyConfigBAL As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL

    ''' <summary>One journal line of invoice rowFactura (cancelled when StatusFactura is "C": charge and credit swap).</summary>
    Private Sub insertaMovto(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal CveCtaContable As String, ByVal nextPolizaFolio As Integer,
                             ByVal referencia As String, ByVal cargo As Double, ByVal credito As Double, ByVal fecha As Date,
                             Optional ByVal depto As String = "50", Optional ByVal tipoMovto As String = "")
        Dim cancela = StatusFactura = "C"
        Dim r As DataRow = ePoliza_Dataset.HeaderTable.NewRow
        r("CveBusqueda1") = If(cancela, "CAN", "FAC")
        r("CveBusqueda2") = If(cancela, "CAN", "FAC")
        r("Estatus") = "P"
        r("CveCtaContable") = CveCtaContable
        r("CveDepartamento") = depto
        r("EstatusDet") = 0
        r("DescripCuenta") = LORVAVEX.MINETRA.SinfCore.BusinessLayer.CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)
        r("ReferenciaMovto") = If(cancela, "CANCELA ", "") & referencia & rowFactura("FolioSerie").ToString & rowFactura("FolioNumber").ToString & " " & rowFactura("NombreComercial").ToString
        r("FechaPoliza") = fecha
        r("FechaMovto") = Now
        r("FechaDocumento") = rowFactura("InvoiceDate")
        r("FolioPoliza") = nextPolizaFolio
        r("NumPoliza") = rowFactura("FolioNumber")
        r("IdCapturaContable") = idCaptura_PolizaCxC
        r("NumMovimiento") = 1
        r("Cargo") = If(cancela, credito, cargo)
        r("Credito") = If(cancela, cargo, credito)
        r("NumReferencia") = rowFactura("FolioNumber")
        If tipoMovto <> "" Then r("TipoMovimiento") = tipoMovto
        r("ReferPoliza") = ""
        r("MesProceso") = fechaPoliza_.Month
        r("AnioProceso") = fechaPoliza_.Year
        ePoliza_Dataset.HeaderTable.Rows.Add(r)
    End Sub

    Private Function FechaFactura(ByVal StatusFactura As String, ByVal rowFactura As DataRow) As Date
        Return CDate(If(StatusFactura = "C", rowFactura("CancelledOn"), rowFactura("InvoiceDate")))
    End Function

    Private Function TotalFactura(ByVal rowFactura As DataRow) As Double
        Dim t = If(dtFacturas.Columns.Contains("GranTotal") AndAlso Not IsDBNull(rowFactura("GranTotal")), CDbl(rowFactura("GranTotal")), 0.0)
        Return If(t <> 0, t, CDbl(rowFactura("TotalAPagar")))
    End Function

    ''' <summary>Charge to the client for the invoice total (TipoMovto "F") or for its discount ("D").</summary>
    Private Sub insertaMovto_Cargo(ByVal TipoMovto As String, ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal CveCtaContable As String, ByVal nextPolizaFolio As Integer)
        Dim importe = If(TipoMovto = "D", CDbl(rowFactura("Descuento")), TotalFactura(rowFactura))
        insertaMovto(StatusFactura, rowFactura, CveCtaContable, nextPolizaFolio, If(TipoMovto = "D", "DESCUENTO FAC/", "FAC/"), importe, 0, FechaFactura(StatusFactura, rowFactura), tipoMovto:=If(TipoMovto = "F", "F", ""))
    End Sub

    ''' <summary>Credit of the invoice's VAT to the VAT account.</summary>
    Private Sub insertaMovto_IVA(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal CveCtaIVA As String, ByVal nextPolizaFolio As Integer)
        insertaMovto(StatusFactura, rowFactura, CveCtaIVA, nextPolizaFolio, "IVA FAC/", 0, CDbl(rowFactura("IVACalculado")), FechaFactura(StatusFactura, rowFactura))
    End Sub

    ''' <summary>Credit of one product line (importe) to the income account, in the product's department and service.</summary>
    Private Sub insertaMovto_Credito(ByVal TipoMovto As String, ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal CveCtaContable As String, ByVal nextPolizaFolio As Integer,
                                     ByVal importe As Double, ByVal departamento As String, ByVal servicio As String)
        insertaMovto(StatusFactura, rowFactura, CveCtaContable, nextPolizaFolio, servicio & " FAC/", 0, importe, FechaFactura(StatusFactura, rowFactura), departamento)
    End Sub

    ''' <summary>Lodging tax of a credit note: "Cargo" charges it, "Abono" credits it back.</summary>
    Private Sub insertaMovto_ISH(ByVal Movto As String, ByVal rowFactura As DataRow, ByVal cuenta_ISH As String, ByVal nextPolizaFolio As Integer, ByVal FhaPoliza As Date)
        Dim importe = CDbl(rowFactura("ISHimporte"))
        insertaMovto("F", rowFactura, cuenta_ISH, nextPolizaFolio, "IMPUESTO SOBRE HOSPEDAJE NOTA/", If(Movto = "Cargo", importe, 0), If(Movto = "Cargo", 0, importe), FhaPoliza)
    End Sub
End Class
