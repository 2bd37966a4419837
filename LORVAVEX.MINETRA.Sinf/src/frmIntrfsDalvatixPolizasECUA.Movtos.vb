' Checks each invoice detail line against the product, family, account and department catalogs,
' then builds accounting entry rows for invoices and their cancellations in
' ePoliza_Dataset.HeaderTable. valida_ConceptosFactura works out each line's account and
' department and writes them into ObservacionesDet9 and ObservacionesDet10 of that detail row.
' insertaMovto_Concepto later reads those same columns, so an invoice must pass validation before
' its concept movements are inserted. The insertaMovto_ methods share one pattern: status "C"
' changes the search keys to "CAN" and swaps charge and credit, and each one takes MesProceso and
' AnioProceso from the form-level fechaPoliza_. Two ribbon handlers open account catalog
' maintenance and then enable the invoice and process buttons.
Imports LORVAVEX.PROCNASA.Server
Imports LORVAVEX.PROCNASA.LanguagePack
Imports DevExpress.XtraEditors
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.MetodosComunes
Imports LORVAVEX.PROCNASA.DataLayer
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraGrid.Columns
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports DevExpress.Data
Imports DevExpress.XtraGrid
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Views.Layout
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Navigation
Imports LORVAVEX.PROCNASA.GLOBAL
Imports DevExpress.XtraWizard
Imports LORVAVEX.MINETRA.Sinf.Classes
Partial Public Class frmIntrfsDalvatixPolizasECUA
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    ''' <summary>
    ''' Family or group catalog, searched by Clave equal to a product's Agrupacion1 to supply a
    ''' fallback account from CveIng36. It must be filled before valida_ConceptosFactura runs; a
    ''' Select on Nothing raises an exception, which that function turns into a rejection message.
    ''' </summary>
    Private dt_GruposAlmacen As DataTable

    ''' <summary>
    ''' Set to True when a product line has no account in either the product or the family catalog.
    ''' This file never sets it back to False.
    ''' </summary>
    Private lMsjeCveCtaProductosVacia As Boolean
    ''' <summary>
    ''' Set to True when no department can be found from the product or from ecFactura. Like the
    ''' account flag, this file only ever sets it to True.
    ''' </summary>
    Private lMsjeCveDeptoProductosVacio As Boolean


    ''' <summary>
    ''' Returns "" when every detail line of the invoice passes. Otherwise it returns the message
    ''' for the first failing line and checks no further lines. An invoice with no detail rows fails
    ''' with "Factura no tiene Conceptos". After an exception the message is shown and also
    ''' returned, so the invoice is rejected.
    ''' </summary>
    Private Function valida_ConceptosFactura(idEncabezadoFactura) As String
        Dim msjeError As String = ""
        Dim CveCtaContable_ As String = ""
        Dim DeptoContable_ As String = ""
        Dim Familia_1 As String = ""

        Try
            'Busca factura en su detalle para tener conceptos
            Dim arr_facturasDet() As DataRow = dtFacturasDetalles.Select("Num_Doc = " & idEncabezadoFactura)
            If arr_facturasDet IsNot Nothing AndAlso arr_facturasDet.Length > 0 Then
                For Each rowFacturaDet As DataRow In arr_facturasDet

                    'Toma dato de clave de producto
                    Dim claveProducto_ As String = rowFacturaDet("ClaveProducto").ToString.Trim

                    'Busca producto en Catalogo de Productos
                    Dim array_productos() As DataRow = dt_Productos.Select(String.Format("Clave = '{0}'", claveProducto_))
                    ' Only the first matching product row is used. A line whose product is not in
                    ' the catalog ends validation for the whole invoice.
                    If array_productos IsNot Nothing AndAlso array_productos.Length > 0 Then
                        CveCtaContable_ = array_productos(0)("CveCtaContable").ToString.Trim
                        DeptoContable_ = array_productos(0)("CveDeptoContable").ToString.Trim
                        ' Agrupacion1 holds the family key, used only when the product itself has
                        ' no account.
                        Familia_1 = array_productos(0)("Agrupacion1").ToString.Trim
                    Else
                        Dim descripcion_ As String = rowFacturaDet("Descripcion").ToString.Trim
                        msjeError = "Producto ClaveProducto:[" & claveProducto_ & "] " & descripcion_ & " no existe en el Catálogo de Productos"
                        Return msjeError
                    End If


                    'Valida que CveCtaContable venga del Catalogo de Productos || si esta vacia busca en la Familia y la extrae
                    If CveCtaContable_ = "" Then
                        ' Fallback account. For example, a product with an empty CveCtaContable
                        ' and Agrupacion1 "X" looks up Clave = 'X' in dt_GruposAlmacen and takes
                        ' that row's CveIng36. A product whose account is set never reaches this
                        ' lookup.
                        Dim array_grupoAlmacen() As DataRow = dt_GruposAlmacen.Select(String.Format("Clave = '{0}'", Familia_1))
                        If array_grupoAlmacen IsNot Nothing AndAlso array_grupoAlmacen.Length > 0 Then
                            CveCtaContable_ = array_grupoAlmacen(0)("CveIng36").ToString.Trim
                        Else
                            Dim descripcion_ As String = rowFacturaDet("Descripcion").ToString.Trim
                            msjeError = "Producto ClaveProducto:[" & claveProducto_ & "] " & descripcion_ & ", Familia:[" & Familia_1 & "] no existe en el Catálogo de Familias"
                            Return msjeError
                        End If
                    End If

                    ' Reached when the product had no account and the family row's CveIng36 was
                    ' also empty. The flag records the reason so it can be checked after the call.
                    If CveCtaContable_ = "" Then
                        lMsjeCveCtaProductosVacia = True

                        msjeError = "Producto ClaveProducto:[" & claveProducto_ & "], Familia:[" & Familia_1 & "], no tiene configurado CveCtaContable en el Catálogo de Productos ni en Catalogo de Grupos/Familias"
                        Return msjeError
                    End If


                    '------------------------------------------------------------------------------------------------------
                    'Valida que CveCta obtenida de Productos o Grupo de Almacen sea Nivel 8
                    Dim arrayCuentas() As DataRow = dt_CatalogoCuentas.Select("CveCtaContable = '" & CveCtaContable_ & "'")
                    ' The resolved account must exist in dt_CatalogoCuentas. Its NivelSum must
                    ' also equal 8, compared through VB's implicit conversion of the trimmed text
                    ' to a number.
                    If arrayCuentas IsNot Nothing AndAlso arrayCuentas.Length > 0 Then
                        If arrayCuentas(0)("NivelSum").ToString.Trim <> 8 Then
                            msjeError = "CveCtaContable configurada en Producto:[" & claveProducto_ & "], no es de Nivel 8 en el Catalogo de Cuentas"
                            Return msjeError
                        End If
                    Else
                        msjeError = "CveCtaContable configurada en Producto:[" & claveProducto_ & "], no existe en el Catalogo de Cuentas"
                        Return msjeError
                    End If


                    'Si CveDeptoContable esta vacia la obtiene de la factura
                    If DeptoContable_ = "" Then
                        ' Department fallback for lines whose product has no CveDeptoContable. It
                        ' takes the header's FolioNumber and uses it to read DeptoContable from
                        ' ecFactura.
                        Dim arr_facturas() As DataRow = dtFacturas.Select("num_Doc=" & idEncabezadoFactura)
                        Dim numFactura As Long = arr_facturas(0)("FolioNumber")

                        If arr_facturas IsNot Nothing AndAlso arr_facturas.Length > 0 Then
                            ' Runs one database query for each detail line that needs this
                            ' fallback. The folio goes into the SQL as a bare number matched
                            ' against Folio.
                            Dim dtDeptoContable As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("SELECT DeptoContable FROM ecFactura WHERE Folio=" & numFactura, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                            If dtDeptoContable IsNot Nothing AndAlso dtDeptoContable.Rows.Count > 0 Then
                                DeptoContable_ = dtDeptoContable.Rows(0)("DeptoContable").ToString.Trim
                            Else
                                msjeError = "Factura:[" & numFactura & "] no localiza en ecFactura, para obtener su Departamento Contable, en base al Tipo de Seguro"
                                Return msjeError
                            End If
                        End If
                    End If

                    ' Reached when both the product catalog and ecFactura gave an empty
                    ' department.
                    If DeptoContable_ = "" Then
                        lMsjeCveDeptoProductosVacio = True

                        msjeError = "Producto:[" & claveProducto_ & "] no tiene configurado CveDeptoContable en el Catálogo de Productos; y en su PreFacturaEc campo DeptoContable esta VACIO."
                        Return msjeError
                    End If

                    '----------------------------------------------------------------------------------------------------------
                    'Valida que CveDeptoContable sea Nivel 8
                    Dim arrayDepto() As DataRow = dt_CatalogoDeptos.Select("CveCtaContable = '" & DeptoContable_ & "'")
                    ' Departments are checked against dt_CatalogoDeptos, whose key column is also
                    ' named CveCtaContable. As with accounts, a department must exist and be at
                    ' NivelSum 8.
                    If arrayDepto IsNot Nothing AndAlso arrayDepto.Length > 0 Then
                        If arrayDepto(0)("NivelSum").ToString.Trim <> 8 Then
                            msjeError = "CveDeptoContable configurada en Producto:[" & claveProducto_ & "], no es de Nivel 8 en el Catalogo de Productos"
                            Return msjeError
                        End If
                    Else
                        msjeError = "CveDeptoContable configurada en Producto:[" & claveProducto_ & "], no existe en el Catalogo de Productos"
                        Return msjeError
                    End If
                    '----------------------------------------------------------------------------------------------------------
                    'Valida que la CveDeptoContable NO esta configurado el 50
                    If DeptoContable_ = "50" Then
                        msjeError = "CveDeptoContable configurada en Producto:[" & claveProducto_ & "], es el Departamento 50 de Balance"
                        Return msjeError
                    End If

                    'Si todo OK
                    rowFacturaDet.Item("ObservacionesDet9") = CveCtaContable_
                    ' These two values are the hand-off to insertaMovto_Concepto, which reads them
                    ' as ObservacionesDET9 and ObservacionesDET10. DataTable column lookup ignores
                    ' case when only one column matches the name.
                    rowFacturaDet.Item("ObservacionesDet10") = DeptoContable_
                Next
            Else
                msjeError = "Factura no tiene Conceptos"
                Return msjeError
            End If


            '--------------------------------------------------------------------
            'OK 
            msjeError = ""

        Catch ex As Exception
            MessageBox.Show("validaConceptosFactura: " & ex.Message)
            msjeError = "validaConceptosFactura: " & ex.Message
        End Try

        Return msjeError
    End Function

    ''' <summary>
    ''' Adds movement number 1 of the entry: the charge side for the invoice total (TipoMovto "F")
    ''' or for its discount ("D"). On a normal invoice the amount goes to Cargo; on a cancellation
    ''' ("C") the same amount goes to Credito. If an exception occurs, a message is shown and no row
    ''' is added.
    ''' </summary>
    Private Sub insertaMovto_Cargo(TipoMovto As String, StatusFactura As String, rowFactura As DataRow, CveCtaContable As String,
                                        nextPolizaFolio As Integer)
        Try

            Dim rowPoliza As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            ' Search keys default to FAC and are replaced by CAN for cancellations, so both kinds
            ' of entry can be told apart by these columns.
            rowPoliza("CveBusqueda1") = "FAC"
            rowPoliza("CveBusqueda2") = "FAC"
            rowPoliza("SerieReferencia") = SerieFacturas.Text

            If StatusFactura = "C" Then
                rowPoliza("CveBusqueda1") = "CAN"
                rowPoliza("CveBusqueda2") = "CAN"
            End If

            rowPoliza("Estatus") = "P"
            rowPoliza("CveCtaContable") = CveCtaContable
            ' The charge side is always booked to department "50", whatever department the concept
            ' lines use.
            rowPoliza("CveDepartamento") = "50"
            rowPoliza("EstatusDet") = 0
            rowPoliza("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)

            ' The reference text depends on TipoMovto. For a cancellation, the later assignment
            ' overwrites it for both "F" and "D".
            If TipoMovto = "F" Then
                rowPoliza("ReferenciaMovto") = "FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial")
            End If
            If TipoMovto = "D" Then
                rowPoliza("ReferenciaMovto") = "DESCUENTO FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial")
            End If

            If StatusFactura = "C" Then
                rowPoliza("ReferenciaMovto") = "CANCELA FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial")
            End If

            ' A cancellation is dated at CancelledOn. FechaDocumento stays at InvoiceDate, so the
            ' original document date is kept.
            rowPoliza("FechaPoliza") = rowFactura("InvoiceDate")
            If StatusFactura = "C" Then
                rowPoliza("FechaPoliza") = rowFactura("CancelledOn")
            End If

            rowPoliza("FechaMovto") = Now
            rowPoliza("FechaDocumento") = rowFactura("InvoiceDate")
            rowPoliza("FolioPoliza") = nextPolizaFolio
            rowPoliza("NumPoliza") = rowFactura("FolioNumber")

            rowPoliza("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza("NumMovimiento") = 1

            ' GranTotal is preferred when the column exists and holds a non-zero value. A null or
            ' zero value falls back to TotalAPagar. Examples: GranTotal DBNull and TotalAPagar
            ' 1160 gives 1160; GranTotal 1200 gives 1200.
            Dim TotalAPagarFactura As Double = 0.0
            If dtFacturas.Columns.Contains("GranTotal") Then
                TotalAPagarFactura = IIf(IsDBNull(rowFactura("GranTotal")), 0, rowFactura("GranTotal"))
                If TotalAPagarFactura = 0.0 Then
                    TotalAPagarFactura = rowFactura("TotalAPagar")
                End If
            Else
                TotalAPagarFactura = rowFactura("TotalAPagar")
            End If

            ' Example: TipoMovto "F" with a total of 1160 gives Cargo 1160 and Credito 0, or Cargo
            ' 0 and Credito 1160 when cancelled. "D" uses Descuento in the same way.
            If StatusFactura <> "C" Then
                If TipoMovto = "F" Then
                    rowPoliza("Cargo") = TotalAPagarFactura
                End If
                If TipoMovto = "D" Then
                    rowPoliza("Cargo") = rowFactura("Descuento")
                End If
                rowPoliza("Credito") = 0
            Else
                rowPoliza("Cargo") = 0
                If TipoMovto = "F" Then
                    rowPoliza("Credito") = TotalAPagarFactura
                End If
                If TipoMovto = "D" Then
                    rowPoliza("Credito") = rowFactura("Descuento")
                End If
            End If

            ' NumReferencia and TipoMovimiento are filled only for "F". A discount row leaves them
            ' at the table defaults.
            If TipoMovto = "F" Then
                rowPoliza("NumReferencia") = rowFactura("FolioNumber")
            End If

            If TipoMovto = "F" Then
                rowPoliza("TipoMovimiento") = "F"
            End If

            rowPoliza("ReferPoliza") = ""
            ' The accounting period comes from the form-level fechaPoliza_, not from the invoice
            ' or cancellation date. An invoice dated in one month is booked in whatever month
            ' fechaPoliza_ falls in.
            Dim MesProceso As Integer = Month(fechaPoliza_)
            Dim AnioProceso As Integer = Year(fechaPoliza_)

            rowPoliza("MesProceso") = MesProceso
            rowPoliza("AnioProceso") = AnioProceso
            rowPoliza("versPoliza") = versPoliza

            ' RFCxml and UUIDxml link the row to the electronic invoice. MontoXML always carries
            ' the invoice total, even when the row books the discount.
            rowPoliza("RFCxml") = rowFactura("RFC").ToString.Trim
            rowPoliza("UUIDxml") = rowFactura("UUID").ToString.Trim
            rowPoliza("MontoXML") = TotalAPagarFactura


            ' The row joins the table only after every field has been set. An exception earlier
            ' leaves HeaderTable unchanged.
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)

        Catch ex As Exception
            MessageBox.Show("insertaMovto_Cargo: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds movement number 2, the tax side. On a normal invoice IVACalculado goes to Credito; on a
    ''' cancellation it goes to Cargo, the reverse of the charge side.
    ''' </summary>
    Private Sub insertaMovto_IVA(StatusFactura As String, rowFactura As DataRow, CveCtaIVA As String, nextPolizaFolio As Integer)
        Try

            Dim rowPoliza As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            rowPoliza("CveBusqueda1") = "FAC"
            rowPoliza("CveBusqueda2") = "FAC"

            If StatusFactura = "C" Then
                rowPoliza("CveBusqueda1") = "CAN"
                rowPoliza("CveBusqueda2") = "CAN"
            End If

            rowPoliza("Estatus") = "P"
            ' An empty account argument falls back to the form-level cuenta_IVA16. The fallback
            ' value is also used for the account description.
            If CveCtaIVA = "" Then
                CveCtaIVA = cuenta_IVA16
            End If
            rowPoliza("CveCtaContable") = CveCtaIVA
            rowPoliza("CveDepartamento") = "50"
            rowPoliza("EstatusDet") = 0
            rowPoliza("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIVA)
            rowPoliza("ReferenciaMovto") = "FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & "IVA"
            If StatusFactura = "C" Then
                rowPoliza("ReferenciaMovto") = "CANCELA FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & "IVA"
            End If
            rowPoliza("FechaPoliza") = rowFactura("InvoiceDate")
            ' Like the charge side, a cancellation is dated at CancelledOn.
            If StatusFactura = "C" Then
                rowPoliza("FechaPoliza") = rowFactura("CancelledOn")
            End If
            rowPoliza("FechaMovto") = Now
            rowPoliza("FolioPoliza") = nextPolizaFolio
            rowPoliza("NumPoliza") = rowFactura("FolioNumber")

            rowPoliza("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza("NumMovimiento") = 2
            ' Example: IVACalculado 160 gives Cargo 0 and Credito 160, or Cargo 160 and Credito 0
            ' when the invoice is cancelled.
            rowPoliza("Cargo") = 0
            rowPoliza("Credito") = rowFactura("IVACalculado")
            If StatusFactura = "C" Then
                rowPoliza("Cargo") = rowFactura("IVACalculado")
                rowPoliza("Credito") = 0
            End If

            rowPoliza("NumReferencia") = 0


            rowPoliza("ReferPoliza") = ""
            Dim MesProceso As Integer = Month(fechaPoliza_)
            Dim AnioProceso As Integer = Year(fechaPoliza_)

            rowPoliza("MesProceso") = MesProceso
            rowPoliza("AnioProceso") = AnioProceso
            rowPoliza("versPoliza") = versPoliza

            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)

        Catch ex As Exception
            MessageBox.Show("insertaMovto_IVA: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one credit movement for a single detail line. The caller supplies numMovto, and the
    ''' account and department come from the columns that valida_ConceptosFactura filled.
    ''' </summary>
    Private Sub insertaMovto_Concepto(StatusFactura As String, rowFactura As DataRow, rowConcepto As DataRow,
                                       nextPolizaFolio As Integer, numMovto As Integer)
        Try

            Dim claveProducto_ As String = rowConcepto("ClaveProducto")

            ' The product is looked up again only for its description. Indexing the first match
            ' further down depends on validation having already confirmed that the product exists.
            Dim array_productos() As DataRow = dt_Productos.Select("Clave = '" & claveProducto_ & "'")

            Dim rowPoliza As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            rowPoliza("CveBusqueda1") = "FAC"
            rowPoliza("CveBusqueda2") = "FAC"

            If StatusFactura = "C" Then
                rowPoliza("CveBusqueda1") = "CAN"
                rowPoliza("CveBusqueda2") = "CAN"
            End If

            rowPoliza("Estatus") = "P"
            ' If validation has not run on this invoice, these columns hold whatever was there
            ' before and are copied unchecked.
            rowPoliza("CveCtaContable") = rowConcepto("ObservacionesDET9").ToString.Trim
            rowPoliza("CveDepartamento") = rowConcepto("ObservacionesDET10").ToString.Trim
            rowPoliza("EstatusDet") = 0
            rowPoliza("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(rowConcepto("ObservacionesDET9").ToString.Trim)
            rowPoliza("ReferenciaMovto") = "FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & claveProducto_ & "/" & array_productos(0)("Descripcion").ToString.Trim
            If StatusFactura = "C" Then
                rowPoliza("ReferenciaMovto") = "CANCELA FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & claveProducto_ & "/" & array_productos(0)("Descripcion").ToString.Trim
            End If
            rowPoliza("FechaPoliza") = rowFactura("InvoiceDate")
            If StatusFactura = "C" Then
                rowPoliza("FechaPoliza") = rowFactura("CancelledOn")
            End If
            rowPoliza("FechaMovto") = Now
            rowPoliza("FolioPoliza") = nextPolizaFolio
            rowPoliza("NumPoliza") = rowFactura("FolioNumber")

            rowPoliza("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza("NumMovimiento") = numMovto

            ' Example: a line with Importe 1000 gives Cargo 0 and Credito 1000. On a cancelled
            ' invoice it gives Cargo 1000 and Credito 0, mirroring insertaMovto_Cargo.
            rowPoliza("Cargo") = 0
            rowPoliza("Credito") = rowConcepto("Importe")
            If StatusFactura = "C" Then
                rowPoliza("Cargo") = rowConcepto("Importe")
                rowPoliza("Credito") = 0
            End If

            rowPoliza("NumReferencia") = 0


            rowPoliza("ReferPoliza") = ""
            Dim MesProceso As Integer = Month(fechaPoliza_)
            Dim AnioProceso As Integer = Year(fechaPoliza_)

            rowPoliza("MesProceso") = MesProceso
            rowPoliza("AnioProceso") = AnioProceso
            rowPoliza("versPoliza") = versPoliza

            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)

        Catch ex As Exception
            MessageBox.Show("insertaMovto_Concepto: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the lodging tax movement, crediting ISHimporte to the given account, or charging it on
    ''' a cancellation. Unlike the charge, tax and concept rows, FechaPoliza comes from the
    ''' FhaPoliza argument even for cancellations.
    ''' </summary>
    Public Sub insertaMovto_ISH(StatusFactura As String, rowFactura As DataRow, cuenta_ISH As String, nextPolizaFolio As Integer, FhaPoliza As Date)
        Try

            Dim rowPoliza As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            rowPoliza("CveBusqueda1") = "FAC"
            rowPoliza("CveBusqueda2") = "FAC"

            If StatusFactura = "C" Then
                rowPoliza("CveBusqueda1") = "CAN"
                rowPoliza("CveBusqueda2") = "CAN"
            End If

            rowPoliza("Estatus") = "P"
            rowPoliza("CveCtaContable") = cuenta_ISH
            rowPoliza("CveDepartamento") = "50"
            rowPoliza("EstatusDet") = 0
            rowPoliza("ReferenciaMovto") = "IMPUESTO SOBRE HOSPEDAJE  FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial")
            rowPoliza("FechaPoliza") = FhaPoliza
            rowPoliza("FechaMovto") = Now
            rowPoliza("FechaDocumento") = rowFactura("InvoiceDate")
            rowPoliza("FolioPoliza") = nextPolizaFolio
            rowPoliza("NumPoliza") = rowFactura("FolioNumber")

            rowPoliza("IdCapturaContable") = idCaptura_PolizaCxC
            ' NumMovimiento is fixed at 1 here, the same number insertaMovto_Cargo uses.
            rowPoliza("NumMovimiento") = 1
            rowPoliza("Cargo") = 0
            rowPoliza("Credito") = rowFactura("ISHimporte")

            ' Example: ISHimporte 30 gives Cargo 0 and Credito 30, or Cargo 30 and Credito 0 when
            ' the invoice is cancelled.
            If StatusFactura = "C" Then
                rowPoliza("Cargo") = rowFactura("ISHimporte")
                rowPoliza("Credito") = 0
            End If

            rowPoliza("NumReferencia") = 0


            rowPoliza("ReferPoliza") = ""
            ' As in the other movements, the period comes from fechaPoliza_, not from FhaPoliza.
            Dim MesProceso As Integer = Month(fechaPoliza_)
            Dim AnioProceso As Integer = Year(fechaPoliza_)

            rowPoliza("MesProceso") = MesProceso
            rowPoliza("AnioProceso") = AnioProceso
            rowPoliza("versPoliza") = versPoliza

            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)


        Catch ex As Exception
            MessageBox.Show("insertaMovto_ISH: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the tip movement, crediting Propina to the given account, or charging it on a
    ''' cancellation. Like the lodging tax row, it is dated by the FhaPoliza argument and numbered
    ''' as movement 1.
    ''' </summary>
    Public Sub insertaMovto_PropinaFront(StatusFactura As String, rowFactura As DataRow, cuenta_Propina As String, nextPolizaFolio As Integer, FhaPoliza As Date)
        Try

            Dim rowPoliza As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            rowPoliza("CveBusqueda1") = "FAC"
            rowPoliza("CveBusqueda2") = "FAC"

            If StatusFactura = "C" Then
                rowPoliza("CveBusqueda1") = "CAN"
                rowPoliza("CveBusqueda2") = "CAN"
            End If

            rowPoliza("Estatus") = "P"
            rowPoliza("CveCtaContable") = cuenta_Propina
            rowPoliza("CveDepartamento") = "50"
            rowPoliza("EstatusDet") = 0
            rowPoliza("ReferenciaMovto") = "PROPINA FRONT FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial")
            rowPoliza("FechaPoliza") = FhaPoliza
            rowPoliza("FechaMovto") = Now
            rowPoliza("FechaDocumento") = rowFactura("InvoiceDate")
            rowPoliza("FolioPoliza") = nextPolizaFolio
            rowPoliza("NumPoliza") = rowFactura("FolioNumber")

            rowPoliza("IdCapturaContable") = idCaptura_PolizaCxC
            rowPoliza("NumMovimiento") = 1
            rowPoliza("Cargo") = 0
            rowPoliza("Credito") = rowFactura("Propina")

            ' Cancellation swaps the tip amount from Credito to Cargo, matching the reversal used
            ' by the other movements.
            If StatusFactura = "C" Then
                rowPoliza("Cargo") = rowFactura("Propina")
                rowPoliza("Credito") = 0
            End If

            rowPoliza("NumReferencia") = 0


            rowPoliza("ReferPoliza") = ""
            Dim MesProceso As Integer = Month(fechaPoliza_)
            Dim AnioProceso As Integer = Year(fechaPoliza_)

            rowPoliza("MesProceso") = MesProceso
            rowPoliza("AnioProceso") = AnioProceso
            rowPoliza("versPoliza") = versPoliza

            ePoliza_Dataset.HeaderTable.Rows.Add(rowPoliza)


        Catch ex As Exception
            MessageBox.Show("insertaMovto_PropinaFront: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens client account maintenance with option "C". The invoice view, cancellation view and
    ''' process buttons are enabled only if that call returns without an exception.
    ''' </summary>
    Private Sub btnAltaCuentaClientes_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAltaCuentaClientes.ItemClick
        Try
            CLS_MenuOption.Execute_CuentaContable_ClientesProductosProveed("C")

            btnViewInvoices.Enabled = True
            btnViewCancelInvoices.Enabled = True
            btnProcess.Enabled = True

        Catch ex As Exception
            MessageBox.Show("btnAltaCuentaClientes_ItemClick: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the client handler but with option "P" for product accounts, which
    ''' valida_ConceptosFactura depends on. The buttons are enabled only if the call succeeds.
    ''' </summary>
    Private Sub btnAltaCuentaProductos_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAltaCuentaProductos.ItemClick
        Try
            CLS_MenuOption.Execute_CuentaContable_ClientesProductosProveed("P")

            btnViewInvoices.Enabled = True
            btnViewCancelInvoices.Enabled = True
            btnProcess.Enabled = True

        Catch ex As Exception
            MessageBox.Show("btnAltaCuentaProductos_ItemClick: " & ex.Message)
        End Try
    End Sub

End Class
