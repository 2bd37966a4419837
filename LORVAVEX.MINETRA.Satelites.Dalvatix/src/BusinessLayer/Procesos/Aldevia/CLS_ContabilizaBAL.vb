' Turns one invoice row into accounting-entry objects for a receivables posting.
' ContabilizaPFCxC_ALDEVIAPOLIZA_AUX takes the series, number, amount and customer name from
' whichever columns the row carries. It loads the invoice's detail lines and prorates each line to
' the amount being posted. For each line it asks the two private builders for a matching pair: one
' entry on the pending-collections account and one on the product's income account. Department,
' service concept and income account come from book lookups first, and fall back to fixed tables
' keyed by the invoice series. The posting date is kept in FechaPoliza_, and the capture id and
' process month and year are inherited state, so the builders only fill complete entries once the
' main method has set those values.
Imports CFDLib
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.ResourceObjects
Imports LorvavexOCR
Imports LorvavexPdfReader
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Procesos


Namespace BusinessLayer.Procesos.Aldevia
    ''' <summary>
    ''' Extends the base CLS_ContabilizaBAL with invoice header values (DepartamentoFactura,
    ''' ServicioFactura, TotalAPagar) that the methods of one instance share between calls.
    ''' </summary>
    Public Class CLS_ContabilizaBAL
        Inherits Procesos.CLS_ContabilizaBAL
        ''' <summary>
        ''' Posting date saved by ContabilizaPFCxC_ALDEVIAPOLIZA_AUX and copied into every entry
        ''' that the two builders create; it holds Date's default until that method runs.
        ''' </summary>
        Private FechaPoliza_ As Date
        ''' <summary>
        ''' Starts the shared header values empty and at zero, the same values ObtenInfoFACTURA
        ''' clears them to before it reads a header.
        ''' </summary>
        Public Sub New()
            DepartamentoFactura = ""
            ServicioFactura = ""
            TotalAPagar = 0
        End Sub
        ''' <summary>
        ''' Department key read from the invoice header's Departamento field; ObtenDeptoContable
        ''' translates it into an accounting department.
        ''' </summary>
        Public Property DepartamentoFactura As String
        ''' <summary>
        ''' Service concept read from the header's Observaciones3 field; the posting method treats a
        ''' blank value or a single dot as missing.
        ''' </summary>
        Public Property ServicioFactura As String
        ''' <summary>
        ''' Divisor used to prorate detail lines. It is set by the constructor, by the
        ''' CLS_Book_Document overload of ObtenInfoFACTURA, or by a caller; a value of zero makes
        ''' the Double division yield Infinity or NaN rather than throw.
        ''' </summary>
        Public Property TotalAPagar As Double

        ''' <summary>
        ''' Maps an operational department key to its accounting department through book 217,
        ''' filtering on CveDepto and returning the first row's CveDepartamento trimmed. No match,
        ''' or no header table, returns an empty string, which callers take as the signal to use the
        ''' series default.
        ''' </summary>
        Public Function ObtenDeptoContable(ClaveDeptoOperacion As String) As String
            Dim DeptoContable = ""
            Try
                ' The key goes through ValorFiltro before it enters the filter text, so a quote in
                ' it cannot end the literal early.
                Dim DeptoSAT As New CLS_BookDataset(217, String.Format("CveDepto = '{0}'", ValorFiltro(ClaveDeptoOperacion)))

                If Not DeptoSAT.HeaderTable Is Nothing AndAlso DeptoSAT.HeaderTable.Rows.Count > 0 Then
                    DeptoContable = DeptoSAT.HeaderTable.Rows(0)("CveDepartamento").ToString.Trim
                End If

                Return DeptoContable
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Prepares a value for a quoted filter literal: Nothing becomes an empty string and each
        ''' single quote is doubled, so O'Neil becomes O''Neil.
        ''' </summary>
        Private Shared Function ValorFiltro(Valor As String) As String
            Return If(Valor, "").Replace("'", "''")
        End Function

        ''' <summary>
        ''' Overloads the base ObtenInfoFACTURA to read header data from a document that is already
        ''' loaded. It clears the three header properties first, so values from an earlier invoice
        ''' never carry over, then fills them from the first header row and returns the detail table
        ''' as is.
        ''' </summary>
        Public Overloads Function ObtenInfoFACTURA(FacturaBookDocument As CLS_Book_Document) As DataTable
            DepartamentoFactura = ""
            ServicioFactura = ""
            TotalAPagar = 0

            Try

                ' Only the first header row is read; without a header the properties stay cleared
                ' and the detail table is still returned.
                If Not FacturaBookDocument.dtEnc Is Nothing AndAlso FacturaBookDocument.dtEnc.Rows.Count > 0 Then
                    DepartamentoFactura = FacturaBookDocument.dtEnc.Rows(0)("Departamento").ToString.Trim
                    ServicioFactura = FacturaBookDocument.dtEnc.Rows(0)("Observaciones3").ToString.Trim
                    ' CDbl on a DBNull TotalAPagar throws, so a header without a total fails here
                    ' instead of leaving zero.
                    TotalAPagar = CDbl(FacturaBookDocument.dtEnc.Rows(0)("TotalAPagar"))
                End If

                Return FacturaBookDocument.dtDet
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Default accounting department keyed by invoice series, used when the lookups return
        ''' nothing; for example LAB gives 03, while EXT and CU share 05. Any other series returns
        ''' an empty string. The Trim test and the Select see different forms of the value, so a
        ''' series with surrounding spaces passes the test but matches no case. A Nothing series
        ''' throws on ToString.
        ''' </summary>
        Public Function ObtenDeptoVacio(SerieReferencia As String) As String
            Dim Departamento As String = ""

            Try
                'Categoria para eProduct en Aldevia
                If SerieReferencia.ToString.Trim <> "" Then
                    Select Case SerieReferencia
                        Case "PS" 'SERVICIOS
                            Departamento = "04"
                        Case "EXT" 'EXTEMPORANEO
                            Departamento = "05"
                        Case "CU" 'CUOTAS
                            Departamento = "05"
                        Case "LAB" 'LABORATORIO
                            Departamento = "03"
                        Case "G" 'GESTIONES
                            Departamento = "02"
                        Case "ORD" 'ORDINARIA
                            Departamento = "02"
                    End Select
                End If

                Return Departamento
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Default service concept by series, built the same way as ObtenDeptoVacio; EXT and ORD
        ''' both map to AD001, and an unlisted series returns an empty string.
        ''' </summary>
        Public Function ObtenServicioVacio(SerieReferencia As String) As String
            Dim Servicio As String = ""

            Try
                'Categoria para eProduct en Aldevia
                If SerieReferencia.ToString.Trim <> "" Then

                    Select Case SerieReferencia
                        Case "PS" 'SERVICIOS
                            Servicio = "INV004"
                        Case "EXT" 'EXTEMPORANEO
                            Servicio = "AD001"
                        Case "CU" 'CUOTAS
                            Servicio = "CAP008"
                        Case "LAB" 'LABORATORIO
                            Servicio = "JU018"
                        Case "G" 'GESTIONES
                            Servicio = "AD009"
                        Case "ORD" 'ORDINARIA
                            Servicio = "AD001"
                    End Select
                End If

                Return Servicio
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Builds the entries for one invoice row. Each detail line adds exactly two CLS_PolizaInfo
        ''' items in order, the pending-collections side first and then the income side. The two
        ''' carry the same amount and sit on opposite sides, so the list balances line by line. An
        ''' invoice without detail rows throws, so the method never returns an empty list.
        ''' </summary>
        Public Function ContabilizaPFCxC_ALDEVIAPOLIZA_AUX(ePoliza_DatasetPxP As CLS_BookDataset, FechaPoliza As Date, nextFolioPxP As Integer, rowFactura As System.Data.DataRow, Estatus As String, EsCancelacion As Boolean, Optional frmGenPoliza As Boolean = False) As List(Of CLS_PolizaInfo)
            Try
                Dim ListaPolizaInfoFac As New List(Of CLS_PolizaInfo)
                ' The general receivables configuration is loaded once per instance; an Id of zero
                ' or less counts as not loaded.
                If ConfigGralCxCInfo Is Nothing OrElse ConfigGralCxCInfo.Id <= 0 Then CargaConfiguracionGeneralCxC()

                CargaMesAñoProceso()

                ' Fetched before any entry is built, because both builders copy IdCapturaContable
                ' into every entry.
                IdCapturaContable = ObtenIdCapturaDePoliza()
                Dim SerieFactura As String = String.Empty
                Dim NumFactura As Integer
                Dim ImporteFactura As Double = 0
                Dim ReceptorName As String = String.Empty

                ' Stored in the field because the private builders read the date from FechaPoliza_
                ' instead of taking it as a parameter.
                FechaPoliza_ = FechaPoliza

                ' With a Nothing row, the series and name stay empty and the number and amount
                ' stay zero, and the invoice lookup below runs with those values.
                If Not rowFactura Is Nothing Then

                    ' The series comes from the first of FolioSeries, FolioSerie and
                    ' SerieReferencia that exists and is not DBNull. Otherwise it is an empty
                    ' string, which makes every series-based default below return empty.
                    SerieFactura = If(rowFactura.Table.Columns.Contains("FolioSeries") AndAlso Not IsDBNull(rowFactura("FolioSeries")),
                          rowFactura("FolioSeries"),
                          If(rowFactura.Table.Columns.Contains("FolioSerie") AndAlso Not IsDBNull(rowFactura("FolioSerie")),
                             rowFactura("FolioSerie"),
                             If(rowFactura.Table.Columns.Contains("SerieReferencia") AndAlso Not IsDBNull(rowFactura("SerieReferencia")),
                                rowFactura("SerieReferencia"),
                                "")))

                    ' The number prefers FolioNumber, then NumReferencia. The last fallback is an
                    ' empty string, which cannot convert to Integer, so a row without either value
                    ' throws an InvalidCastException here.
                    NumFactura = If(rowFactura.Table.Columns.Contains("FolioNumber") AndAlso Not IsDBNull(rowFactura("FolioNumber")),
                             rowFactura("FolioNumber"),
                             If(rowFactura.Table.Columns.Contains("NumReferencia") AndAlso Not IsDBNull(rowFactura("NumReferencia")),
                                rowFactura("NumReferencia"),
                                ""))

                    ' When both Saldo and TotalAPagar exist, Saldo wins. Without either, the
                    ' amount comes from Cargo, else from Credito, else from Abono.
                    ImporteFactura = If(rowFactura.Table.Columns.Contains("Saldo") AndAlso Not IsDBNull(rowFactura("Saldo")),
                                        rowFactura("Saldo"),
                                        If(rowFactura.Table.Columns.Contains("TotalAPagar") AndAlso Not IsDBNull(rowFactura("TotalAPagar")),
                                           rowFactura("TotalAPagar"),
                                           If(rowFactura.Table.Columns.Contains("Cargo") OrElse rowFactura.Table.Columns.Contains("Abono"),
                                                If(rowFactura.Table.Columns.Contains("Cargo") AndAlso Not IsDBNull(rowFactura("Cargo")),
                                                   rowFactura("Cargo"),
                                                   If(rowFactura.Table.Columns.Contains("Credito") AndAlso Not IsDBNull(rowFactura("Credito")),
                                                      rowFactura("Credito"),
                                                      If(rowFactura.Table.Columns.Contains("Abono"), rowFactura("Abono"), ""))),
                                              "")))

                    ' The name comes from ReceptorName, then ReferPoliza. After those, a
                    ' NombreComercial column with a value wins, otherwise RazonSocial is read, and
                    ' a table without a NombreComercial column gives an empty name.
                    ReceptorName = If(rowFactura.Table.Columns.Contains("ReceptorName") AndAlso Not IsDBNull(rowFactura("ReceptorName")),
                         rowFactura("ReceptorName"),
                         If(rowFactura.Table.Columns.Contains("ReferPoliza") AndAlso Not IsDBNull(rowFactura("ReferPoliza")),
                         rowFactura("ReferPoliza"),
                             If(rowFactura.Table.Columns.Contains("NombreComercial") AndAlso Not IsDBNull("NombreComercial"),
                                If(rowFactura.Table.Columns.Contains("NombreComercial") AndAlso Not IsDBNull(rowFactura("NombreComercial")),
                                                                   rowFactura("NombreComercial"),
                                                                   rowFactura("RazonSocial")),
                                "")))
                End If


                '----aldevia
                ObtenInfoFACTURA(SerieFactura, NumFactura)
                ' The department comes from this instance's DepartamentoFactura through book 217,
                ' with the series table as the fallback when the lookup returns empty.
                Dim DeptoContable As String = ObtenDeptoContable(DepartamentoFactura)
                'SI EL DEPTO QUE REGRESA ES VACIO... SE DEBE OBTNER UN VALOR POR DEFAULT DE ACUERDO A LA SERIE DE LA FACTURA
                If DeptoContable.ToString.Trim = "" Then DeptoContable = ObtenDeptoVacio(SerieFactura)

                ' A service of a single dot counts as empty, like a blank one, and gets the series
                ' default.
                Dim ServicioCve = ServicioFactura
                'SI EL SERVICIO ES VACIO... SE DEBE OBTNER UN VALOR POR DEFAULT DE ACUERDO A LA SERIE DE LA FACTURA
                If ServicioCve.ToString.Trim = "" Or ServicioCve.ToString.Trim = "." Then ServicioCve = ObtenServicioVacio(SerieFactura)

                '-----
                'Depende si se cancela o se aplica el pago...
                Dim ImportePago As Double = ImporteFactura
                '--------------------------------------------

                ObtenInfoFACTURA(SerieFactura, NumFactura)
                DeptoContable = ObtenDeptoContable(DepartamentoFactura)
                'SI EL DEPTO QUE REGRESA ES VACIO... SE DEBE OBTNER UN VALOR POR DEFAULT DE ACUERDO A LA SERIE DE LA FACTURA
                If DeptoContable.ToString.Trim = "" Then DeptoContable = ObtenDeptoVacio(SerieFactura)

                ServicioCve = ServicioFactura
                'SI EL SERVICIO ES VACIO... SE DEBE OBTNER UN VALOR POR DEFAULT DE ACUERDO A LA SERIE DE LA FACTURA
                If ServicioCve.ToString.Trim = "" Or ServicioCve.ToString.Trim = "." Then ServicioCve = ObtenServicioVacio(SerieFactura)

                ' Read once per invoice; it throws when the configuration book has no header,
                ' which stops the posting before any entry is built.
                Dim CtaFacturasPendientesDeCobro = ObtenCtaFctPendCobro()

                Dim FacturaBookDocument As CLS_Book_Document = Nothing

                FacturaBookDocument = (ObtenInfoFACTURA(SerieFactura, NumFactura))
                ' A document whose detail table is missing or has zero rows ends in the exception
                ' after the If block.
                Dim detFac = FacturaBookDocument.dtDet

                If Not detFac Is Nothing AndAlso detFac.Rows.Count > 0 Then

                    'Aplica factor para obtenr cada importe del detalle según el importe final con IVA
                    Dim FactorCosteoImporte As Double = ImportePago / TotalAPagar

                    ' For each detail line, the product key becomes the service concept and the
                    ' product's eProduct record supplies the department and income account. A
                    ' blank department, service or account falls back to the series tables.
                    For Each rowDet As DataRow In detFac.Rows

                        ' Line amount scaled by ImportePago / TotalAPagar. For example,
                        ' ImportePago 580 against TotalAPagar 1160 gives 0.5, so an Importe of
                        ' 1000 posts 500, and a DBNull Importe posts 0. The value is held as
                        ' Decimal and converted back to Double for the builders.
                        Dim totalCanti As Decimal = If(IsDBNull(rowDet("Importe")), 0, rowDet("Importe") * FactorCosteoImporte)
                        Dim CveProd = rowDet("ClaveProducto").ToString.Trim
                        CLS_ContabilizaBAL.ObtenProducto(CveProd)
                        'Agregar descripcion del producto como concepto de servicio
                        ServicioCve = CveProd
                        ' Department from the product's Departamento field in eProduct; empty when
                        ' the product is not found there.
                        DeptoContable = ObtenDepartamento_eProduct(CveProd)
                        Dim UnicodeCxC As New CLS_BookDataset("eProduct", String.Format("Clave = '{0}'", ValorFiltro(CveProd)))
                        ' Rows(0) expects the product to exist in eProduct; a key without a record
                        ' throws here.
                        Dim CtaProducto As String = UnicodeCxC.HeaderTable.Rows(0).Item("CveCtaContable")
                        Dim DeptoProductoCxC As String = UnicodeCxC.HeaderTable.Rows(0).Item("CveDepto")
                        ' The income account starts as the product's own CveCtaContable; the
                        ' series table applies only when that is blank.
                        Dim CtaIngresos = CtaProducto

                        'SI EL DEPTO QUE REGRESA ES VACIO... SE DEBE OBTNER UN VALOR POR DEFAULT DE ACUERDO A LA SERIE DE LA FACTURA
                        If DeptoContable.ToString.Trim = "" Then DeptoContable = ObtenDeptoVacio(SerieFactura)


                        'SI EL SERVICIO ES VACIO... SE DEBE OBTNER UN VALOR POR DEFAULT DE ACUERDO A LA SERIE DE LA FACTURA
                        If ServicioCve.ToString.Trim = "" Or ServicioCve.ToString.Trim = "." Then ServicioCve = ObtenServicioVacio(SerieFactura)

                        'Element InsertaPagoFacturaCxC_CargoFACTURASPDTESCOBRO
                        If CtaIngresos.ToString.Trim = "" Then CtaIngresos = ObtenCtaIngresosVacio(SerieFactura)
                        ' Pending-collections side for this line. The invoice number is passed
                        ' both as the reference and as the header number, and the builder swaps
                        ' the header number for 0 when frmGenPoliza is True.
                        ListaPolizaInfoFac.Add(InsertaPagoFacturaCxC_CargoFACTURASPDTESCOBRO(CtaFacturasPendientesDeCobro, NumFactura, Convert.ToDouble(totalCanti), NumFactura, SerieFactura, DeptoContable, ServicioCve, EsCancelacion, Estatus, ReceptorName, frmGenPoliza))
                        'Element InsertaPagoFacturaCxC_CreditoINGRESOCUOTAS
                        If CtaIngresos.ToString.Trim = "" Then CtaIngresos = ObtenCtaIngresosVacio(SerieFactura)
                        ' Income side with the same amount and keys, on the opposite side to the
                        ' entry just added; for example, Estatus F with 500 gives Cargo 500 above
                        ' and Credito 500 here.
                        ListaPolizaInfoFac.Add(InsertaPagoFacturaCxC_CreditoINGRESOCUOTAS(CtaIngresos, NumFactura, Convert.ToDouble(totalCanti), NumFactura, SerieFactura, DeptoContable, ServicioCve, EsCancelacion, Estatus, ReceptorName, frmGenPoliza))

                    Next

                Else
                    ' Raised when the invoice has no detail lines, so no list without entries is
                    ' ever returned.
                    Throw New Exception("Factura no tiene productos")
                End If

                '----- fin aldevia -------

                Return ListaPolizaInfoFac
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Reads the pending-collections account from document 1 of the ConfigCOPAContabiliz book.
        ''' A missing header throws with a message naming the field to configure; a header with an
        ''' empty CuentaFctPendCb returns an empty string without error.
        ''' </summary>
        Public Function ObtenCtaFctPendCobro() As String
            Dim CuentaContableCliente As String = ""
            Try
                Dim ConfigCOPAcontabiliz As New CLS_Book_Document((New CLS_Book).GetBook("ConfigCOPAContabiliz"))
                ' Only document number 1 is consulted, so this setting is a single record.
                ConfigCOPAcontabiliz.SetNumDocto(1)

                If Not ConfigCOPAcontabiliz.dtEnc Is Nothing AndAlso ConfigCOPAcontabiliz.dtEnc.Rows.Count > 0 Then
                    CuentaContableCliente = ConfigCOPAcontabiliz.dtEnc.Rows(0)("CuentaFctPendCb").ToString.Trim
                Else
                    Throw New Exception("Configurar <CuentaFctPendCb> en book: 'configCOPAcontabiliz'")
                End If

                Return CuentaContableCliente
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Looks up the product by Clave in eProduct and returns its Departamento trimmed, or an
        ''' empty string when there is no header row.
        ''' </summary>
        Public Function ObtenDepartamento_eProduct(CveConceptoServicio As String) As String
            Dim Departamento = ""
            Try

                'OBTIENE DEPTO DE EPRODUCT
                Dim BookServicio As New CLS_BookDataset("eProduct", String.Format("Clave = '{0}'", ValorFiltro(CveConceptoServicio)))

                If Not BookServicio.HeaderTable Is Nothing AndAlso BookServicio.HeaderTable.Rows.Count > 0 Then
                    Departamento = BookServicio.HeaderTable.Rows(0)("Departamento").ToString.Trim
                End If

                Return Departamento

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Default income account by series for products without their own account. CU and ORD both
        ''' give 414001, an unlisted or empty series gives an empty string, and Nothing throws on
        ''' ToString. Because it is Shared, it uses no instance state.
        ''' </summary>
        Public Shared Function ObtenCtaIngresosVacio(SerieReferencia As String) As String
            Dim CtaIngresos = ""

            Try
                'Categoria para eProduct en Aldevia
                If SerieReferencia.ToString.Trim <> "" Then
                    Select Case SerieReferencia
                        Case "PS" 'SERVICIOS
                            CtaIngresos = "417001"
                        Case "EXT" 'EXTEMPORANEO
                            CtaIngresos = "412001"
                        Case "CU" 'CUOTAS
                            CtaIngresos = "414001"
                        Case "LAB" 'LABORATORIO
                            CtaIngresos = "415001"
                        Case "G" 'GESTIONES
                            CtaIngresos = "430001"
                        Case "ORD" 'ORDINARIA
                            CtaIngresos = "414001"
                    End Select
                End If

                Return CtaIngresos
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Builds the entry on the pending-collections account for one detail line. Estatus selects
        ''' the search keys, the reference text and the side. An empty Estatus is stored as P in
        ''' Estatus and TipoMovimiento, yet it yields PAGO rather than PAGO_AUX. The side rules test
        ''' the raw parameter, so an empty Estatus posts like F, not like P.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_CargoFACTURASPDTESCOBRO(CuentaFacturasPendientesDeCobro As String, NumFactura As Integer, CantidadAbonar As Double, NumFacturaEncPol As Integer, SerieFactura As String, CveDepartamentoContable As String, CveConceptoServicio As String, Optional EsCancelacion As Boolean = False, Optional Estatus As String = "", Optional ReceptorName As String = "", Optional frmGenPoliza As Boolean = False) As CLS_PolizaInfo
            Try

                Dim PolizaInfo As New CLS_PolizaInfo
                Dim tipoCve = String.Empty

                ' Search key rules: empty gives PAGO, F gives FAC_AUX, and P gives PAGO_AUX. Any
                ' other status, such as C, leaves the key empty, and a cancellation replaces both
                ' keys just below.
                If String.IsNullOrWhiteSpace(Estatus) Then
                    tipoCve = "PAGO"
                Else
                    Select Case Estatus
                        Case "F"
                            tipoCve = "FAC_AUX"
                        Case "P"
                            tipoCve = "PAGO_AUX"
                    End Select
                End If

                With PolizaInfo
                    .CveBusqueda1 = tipoCve
                    .CveBusqueda2 = tipoCve
                    If EsCancelacion Then
                        .CveBusqueda1 = If(Not String.IsNullOrWhiteSpace(Estatus), "CAN_AUX", "CAN")
                        .CveBusqueda2 = If(Not String.IsNullOrWhiteSpace(Estatus), "CAN_AUX", "CAN")
                    End If
                    .Estatus = If(String.IsNullOrWhiteSpace(Estatus), "P", Estatus)
                    .CveCtaContable = CuentaFacturasPendientesDeCobro
                    .EstatusDet = 0

                    'Si no es cancelacion... entonces concatena  "Nombre del Cliente"
                    If Not String.IsNullOrWhiteSpace(Estatus) AndAlso Estatus = "F" Then
                        ' Example: series A, number 123 and receptor ACME give FAC/A123 ACME. Any
                        ' other status gets the generic text, which carries the account instead of
                        ' the customer name.
                        .ReferenciaMovto = "FAC/" & SerieFactura & NumFactura & " " & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, "")
                        'SE AGREGO ESTATUS PARA DETECTAR DE DONDE LLEGA DESDE QUE FORMULARIO, EN AMBOS FORMULARIOS SE PUEDE SOLICITAR CANCELACION DE UNA FACTURA 
                    Else
                        .ReferenciaMovto = "FACTURAS PDTES. DE COBRO/" & SerieFactura & NumFactura & " #Cuenta Cliente: " & CuentaFacturasPendientesDeCobro
                    End If
                    ' When Estatus is "C" the final reference is "CANCELA FAC/". On other
                    ' cancellations it is "CANCELA PAG/" when Estatus is "P", and "CANCELA FAC/" for
                    ' any other value.
                    If Not String.IsNullOrWhiteSpace(Estatus) AndAlso Estatus = "C" Then
                        ' Cancellation texts join the receptor name with no separator, as in
                        ' CANCELA FAC/A123ACME.
                        .ReferenciaMovto = "CANCELA FAC/" & SerieFactura & NumFactura & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, "")
                    ElseIf EsCancelacion Then
                        .ReferenciaMovto = If(Estatus = "P", "CANCELA PAG/" & SerieFactura & NumFactura & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, ""), "CANCELA FAC/" & SerieFactura & NumFactura & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, ""))
                    End If

                    Dim CtaBL As New DefaultBooks.CLS_CuentaContableBAL
                    ' The account description comes from the chart-of-accounts lookup on the
                    ' account just assigned.
                    Dim CtaInfo = CtaBL.GetCuentaInfo(.CveCtaContable)

                    .DescripCuenta = CtaInfo.Descripcion
                    .SerieReferencia = SerieFactura
                    ' An empty department becomes 50, and Nothing also equals an empty string in a
                    ' Visual Basic comparison. A value made only of spaces is kept as it is.
                    .CveDepartamento = IIf(CveDepartamentoContable = "", "50", CveDepartamentoContable)

                    .CopaConceptoServicio = CveConceptoServicio

                    .FechaPoliza = FechaPoliza_
                    ' The movement timestamp is the local clock at build time, separate from the
                    ' posting date.
                    .FechaMovto = Now
                    .FolioPoliza = 0
                    ' With frmGenPoliza the header number stays 0; otherwise it carries the
                    ' invoice number.
                    .NumPoliza = If(frmGenPoliza, 0, NumFacturaEncPol)

                    .IdCapturaContable = IdCapturaContable
                    ' Every entry from both builders carries movement number 1.
                    .NumMovimiento = 1
                    ' Side selection on the pending-collections account. On cancellation, "P"
                    ' posts a charge and any other status posts a credit. A negative amount is
                    ' flipped to positive and follows the same choice, so -150 with Estatus "F"
                    ' gives Credito 150. Otherwise only "P" posts a credit.
                    If EsCancelacion Then
                        If Estatus = "P" Then 'CALZADA
                            .Credito = 0.0
                            .Cargo = CantidadAbonar

                        Else ' FACTORAJE
                            .Cargo = 0.0
                            .Credito = CantidadAbonar

                        End If
                    ElseIf CantidadAbonar < 0 Then
                        If Estatus = "P" Then 'CALZADA
                            .Credito = 0.0
                            .Cargo = CantidadAbonar * (-1)
                        Else ' FACTORAJE
                            .Cargo = 0.0
                            .Credito = CantidadAbonar * (-1)
                        End If
                    Else
                        If Estatus = "P" Then
                            .Credito = CantidadAbonar
                            .Cargo = 0.0

                        Else
                            .Cargo = CantidadAbonar
                            .Credito = 0.0
                        End If

                    End If
                    ' NumReferencia repeats the invoice number and TipoMovimiento the defaulted
                    ' status; ReferPoliza is always blank here.
                    .NumReferencia = NumFactura
                    .TipoMovimiento = If(String.IsNullOrWhiteSpace(Estatus), "P", Estatus)
                    .ReferPoliza = ""
                    ' Process month and year are inherited values, read as they stand after the
                    ' main method's CargaMesAñoProceso call.
                    .MesProceso = MesProceso
                    .AnioProceso = AnioProceso
                End With


                Return PolizaInfo

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Income-side counterpart of the charge builder. It shares the same search keys, status,
        ''' department default, dates and numbering. It posts to the product or series income
        ''' account, uses its own generic reference, and takes the opposite side for every status
        ''' and sign.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_CreditoINGRESOCUOTAS(CuentaIngresosAldevia As String, NumFactura As Integer, CantidadAbonar As Double, NumFacturaEncPol As Integer, SerieFactura As String, CveDepartamentoContable As String, CveConceptoServicio As String, Optional EsCancelacion As Boolean = False, Optional Estatus As String = "", Optional ReceptorName As String = "", Optional frmGenPoliza As Boolean = False) As CLS_PolizaInfo
            Try

                Dim PolizaInfo As New CLS_PolizaInfo
                Dim tipoCve = String.Empty

                If String.IsNullOrWhiteSpace(Estatus) Then
                    tipoCve = "PAGO"
                Else
                    Select Case Estatus
                        Case "F"
                            tipoCve = "FAC_AUX"
                        Case "P"
                            tipoCve = "PAGO_AUX"
                    End Select
                End If

                With PolizaInfo
                    .CveBusqueda1 = tipoCve
                    .CveBusqueda2 = tipoCve
                    If EsCancelacion Then
                        .CveBusqueda1 = If(Not String.IsNullOrWhiteSpace(Estatus), "CAN_AUX", "CAN")
                        .CveBusqueda2 = If(Not String.IsNullOrWhiteSpace(Estatus), "CAN_AUX", "CAN")
                    End If
                    .Estatus = If(String.IsNullOrWhiteSpace(Estatus), "P", Estatus)
                    .CveCtaContable = CuentaIngresosAldevia
                    .EstatusDet = 0

                    'Si no es cancelacion... entonces concatena  "Nombre del Cliente"
                    If Not String.IsNullOrWhiteSpace(Estatus) AndAlso Estatus = "F" Then
                        .ReferenciaMovto = "FAC/" & SerieFactura & NumFactura & " " & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, "")
                        'SE AGREGO ESTATUS PARA DETECTAR DE DONDE LLEGA DESDE QUE FORMULARIO, EN AMBOS FORMULARIOS SE PUEDE SOLICITAR CANCELACION DE UNA FACTURA 
                    Else
                        ' Unlike the charge side, this generic reference carries no account and no
                        ' customer name, as in INGRESO CUOTAS FACTURA/A123.
                        .ReferenciaMovto = "INGRESO CUOTAS FACTURA/" & SerieFactura & NumFactura
                    End If
                    ' Same rule as the charge side. For status "C" and for cancellations this
                    ' block decides the final reference text.
                    If Not String.IsNullOrWhiteSpace(Estatus) AndAlso Estatus = "C" Then
                        .ReferenciaMovto = "CANCELA FAC/" & SerieFactura & NumFactura & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, "")
                    ElseIf EsCancelacion Then
                        .ReferenciaMovto = If(Estatus = "P", "CANCELA PAG/" & SerieFactura & NumFactura & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, ""), "CANCELA FAC/" & SerieFactura & NumFactura & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, ""))
                    End If

                    Dim CtaBL As New DefaultBooks.CLS_CuentaContableBAL
                    Dim CtaInfo = CtaBL.GetCuentaInfo(.CveCtaContable)

                    .DescripCuenta = CtaInfo.Descripcion
                    .SerieReferencia = SerieFactura
                    ' Same department default of 50 as the charge side, so both entries of a pair
                    ' share a department.
                    .CveDepartamento = IIf(CveDepartamentoContable = "", "50", CveDepartamentoContable)

                    .CopaConceptoServicio = CveConceptoServicio

                    .FechaPoliza = FechaPoliza_
                    .FechaMovto = Now
                    .FolioPoliza = 0
                    .NumPoliza = If(frmGenPoliza, 0, NumFacturaEncPol)

                    .IdCapturaContable = IdCapturaContable
                    .NumMovimiento = 1

                    ' Side selection mirrors the charge builder. On cancellation, P posts a credit
                    ' and any other status a charge. A negative amount is made positive, with P on
                    ' credit and others on charge. Otherwise P posts a charge and others a credit.
                    ' An empty Estatus fails the P test and follows the non-P branches.
                    If EsCancelacion Then
                        If Estatus = "P" Then 'CALZADA
                            .Credito = CantidadAbonar
                            .Cargo = 0.0

                        Else ' FACTORAJE
                            .Cargo = CantidadAbonar
                            .Credito = 0.0
                        End If
                    ElseIf CantidadAbonar < 0 Then
                        If Estatus = "P" Then 'CALZADA
                            .Credito = CantidadAbonar * (-1)
                            .Cargo = 0.0
                        Else ' FACTORAJE
                            .Cargo = CantidadAbonar * (-1)
                            .Credito = 0.0
                        End If

                    Else
                        If Estatus = "P" Then 'CALZADA
                            .Credito = 0.0
                            .Cargo = CantidadAbonar

                        Else ' FACTORAJE
                            .Cargo = 0.0
                            .Credito = CantidadAbonar
                        End If
                    End If
                    .NumReferencia = NumFactura
                    .TipoMovimiento = If(String.IsNullOrWhiteSpace(Estatus), "P", Estatus)
                    .ReferPoliza = ""
                    .MesProceso = MesProceso
                    .AnioProceso = AnioProceso
                End With


                Return PolizaInfo

            Catch ex As Exception
                Throw ex
            End Try
        End Function


    End Class
End Namespace
