' Builds and saves one accounting entry (póliza) in the ePoliza book for a customer payment that
' covers one or more invoices, and lists a customer account's entries that still carry an open
' balance. ContabilizaPagoCxC runs the whole flow: it loads the capture id and the process period,
' checks configuration, client accounts and product accounts, asks for the next folio, and then
' calls the private Inserta methods. Each of those methods adds one row to the shared in-memory
' ePoliza_Dataset. Rows reach the database only through the single Update call at the end. The
' Inserta methods read the shared fields fechaPoliza_, nextFolio and idCaptura_PolizaCxC, so those
' fields must be set before any row is built.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.ContaNet
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.eFacturas
Imports LORVAVEX.MINETRA.SinfCore.DataLayer

Namespace BusinessLayer

    ''' <summary>
    ''' One instance holds state for one payment at a time: the period, folio, capture id, date and
    ''' row buffer all live in fields that each ContabilizaPagoCxC call overwrites.
    ''' </summary>
    Public Class CLS_ContabilizaPagoCxC_DorlaTixBAL

#Region " Atributos "


        ''' <summary>
        ''' Set by the constructor from CONFIG when a connection string is present, and passed on to
        ''' the project-variable, configuration, folio and ePoliza dataset objects; the direct
        ''' SqlHelper queries in this class use CONFIG.SystemConnectionString instead.
        ''' </summary>
        Private m_ConnectionString As String
        ''' <summary>
        ''' Nothing in this class assigns it, so it keeps its default of 0 unless the caller sets
        ''' idCapturaContable. Its only use is as an argument when the next folio is requested; the
        ''' rows themselves use idCaptura_PolizaCxC.
        ''' </summary>
        Private m_idCapturaContable As Integer

#End Region 'Atributos


#Region " Constructores "

        Sub New()
            ' Stays 0 unless obtenIdCapturaDePoliza finds a CxC capture configuration, and every
            ' posted row copies whatever value is here at that time.
            Me.idCaptura_PolizaCxC = 0
            Me.nextFolio = 0 'se le asigna un valor no realista como bandera de control
            ' The current month and year are only fallbacks: ContabilizaPagoCxC calls
            ' cargaVariableGlobales, which replaces both with the stored process period before the
            ' posting date is checked.
            Me.MesProceso = Now.Month
            Me.AnioProceso = Now.Year

            ' All three conditions are needed, so a missing CONFIG or an empty connection string
            ' leaves ConnectionString as Nothing instead of raising an error in the constructor.
            If (CONFIG IsNot Nothing AndAlso CONFIG.SystemConnectionString IsNot Nothing AndAlso CONFIG.SystemConnectionString <> "") Then
                Me.ConnectionString = CONFIG.SystemConnectionString.ToString
            End If
        End Sub

#End Region 'Constructores


#Region " Propiedades "

        ''' <summary>
        ''' Passed to the helper business objects and to the ePoliza dataset; set it before calling
        ''' ContabilizaPagoCxC when CONFIG does not supply one.
        ''' </summary>
        Public Property ConnectionString() As String
            Get
                Return m_ConnectionString
            End Get
            Set(ByVal value As String)
                m_ConnectionString = value
            End Set
        End Property

        Public Property idCapturaContable() As Integer
            Get
                Return m_idCapturaContable
            End Get
            Set(ByVal value As Integer)
                m_idCapturaContable = value
            End Set
        End Property

#End Region 'Propiedades


#Region " Variables Globales "

        ''' <summary>
        ''' Reloaded from eConfigGral on each ContabilizaPagoCxC call and read for the IVA accounts,
        ''' the IVA flag and the exchange gain/loss account.
        ''' </summary>
        Private ConfigGralInfo As CoreFoundation.eBook.EntityObjects.Sinf.CLS_GeneralConfigInfo
        ''' <summary>
        ''' Created empty at step 4 of ContabilizaPagoCxC. Every Inserta method appends to its
        ''' HeaderTable, so none of them may run before it exists, and a new call replaces it, which
        ''' drops rows left from an earlier call that failed.
        ''' </summary>
        Private ePoliza_Dataset As CoreFoundation.eBook.BusinessLayer.CLS_BookDataset
        ''' <summary>
        ''' The CxC capture id written to the IdCapturaContable column of every row built in this
        ''' class.
        ''' </summary>
        Private idCaptura_PolizaCxC As Integer
        ''' <summary>
        ''' Folio of the póliza being built. It is 0 until the folio service answers, and it is the
        ''' value ContabilizaPagoCxC returns.
        ''' </summary>
        Private nextFolio As Integer
        ''' <summary>
        ''' Process period month and year. validaMesAnioProceso compares the posting date against
        ''' them.
        ''' </summary>
        Private MesProceso As Integer
        Private AnioProceso As Integer
        ''' <summary>
        ''' Program and section keys used to look up the MesProceso and AnioProceso project
        ''' variables.
        ''' </summary>
        Private Const ProgramName As String = "Polizas"
        Private Const SectionName As String = "Polizas"

        ''' <summary>
        ''' Posting date set by ContabilizaPagoCxC after it passes the period check. Every row takes
        ''' its MesProceso and AnioProceso from it, even when a cancellation row's FechaPoliza is
        ''' today or comes from the invoice.
        ''' </summary>
        Private fechaPoliza_ As DateTime
        Private dtID_CaptCont As DataTable

#End Region


#Region " Metodos "

        ''' <summary>
        ''' Replaces the constructor's current-month defaults with the MesProceso and AnioProceso
        ''' project variables stored under program and section "Polizas". It must run before
        ''' validaMesAnioProceso, or the check would use the calendar month.
        ''' </summary>
        Private Sub cargaVariableGlobales()
            Try
                ' Gets the same connection string as this instance, so the period is read from the
                ' same database the folio and configuration come from.
                Dim projectVariableBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ProjectVariableBAL
                projectVariableBAL.ConnectionString = Me.ConnectionString
                Dim projectVariableInfo As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ProjectVariableInfo

                'MesProceso
                projectVariableInfo = projectVariableBAL.GetProjectVariable(ProgramName, SectionName, "MesProceso")
                ' NumeroValue is converted to Integer on assignment, so the stored variable must
                ' hold a whole month number.
                Me.MesProceso = projectVariableInfo.NumeroValue
                'AnioProceso
                projectVariableInfo = projectVariableBAL.GetProjectVariable(ProgramName, SectionName, "AnioProceso")
                Me.AnioProceso = projectVariableInfo.NumeroValue
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Returns the entries of one customer account whose pending balance is more than 1 or less
        ''' than -1, sorted by numReferencia. The query reads all active rows of the account, and
        ''' the balance is then filtered in memory on the SALDO_PENDIENTE column the query computes.
        ''' </summary>
        Public Function GetFacturasPorCobrar_NoSaldadas(cxcCuentaCliente As String) As DataTable
            Try
                Dim sqlQuery As String = ""

                sqlQuery = "SELECT numReferencia, Cargo, Credito,idCapturaContable,"
                ' Style 106 gives the date as day, month abbreviation and four-digit year. Debit
                ' rows (Cargo > 0) show the document date and all other rows show the posting
                ' date.
                sqlQuery &= " CASE WHEN Cargo > 0 THEN convert(varchar,FechaDocumento,106) ELSE convert(varchar,FechaPoliza,106) END AS FechaDcto,"
                ' Foreign-currency rows are marked by putting the text "**USD** " in front of
                ' their reference.
                sqlQuery &= " CASE WHEN Moneda='USD' THEN '**USD** ' ELSE '' END + ReferenciaMovto AS ReferenciaMovto, "
                sqlQuery &= " CveCtaContable, NumPoliza, FechaDocumento,"
                ' SALDO_PENDIENTE is the value DBO.FNT_SEMAFOROSALDOCXCFACTURA returns for the
                ' row's account and reference number. The in-memory filter below works only on
                ' this column.
                sqlQuery &= " DBO.FNT_SEMAFOROSALDOCXCFACTURA(CVECTACONTABLE, NumReferencia) AS SALDO_PENDIENTE"
                sqlQuery &= " ,isnull(SerieReferencia,'') as SerieReferencia"
                ' Rows with no currency count as MXN at parity 1. This matches the defaults
                ' ContabilizaPagoCxC uses when it reads Moneda and Paridad.
                sqlQuery &= " ,ISNULL(Moneda,'MXN') as Moneda, ISNULL(Paridad,1) as Paridad"
                sqlQuery &= " FROM ePoliza"

                ' Single quotes in the account key are doubled, so a key containing an apostrophe
                ' stays inside the string literal.
                sqlQuery &= " WHERE(CveCtaContable = '" & Replace(cxcCuentaCliente, "'", "''") & "')"
                ' num_Doc > 0 is the row filter this class uses in every direct query on
                ' eConfigGral, eClient, the folio book and ePoliza.
                sqlQuery &= " And num_Doc > 0"
                sqlQuery &= " Order by numReferencia"
                Dim res As DataTable = SqlHelper.ExecuteDatatable(sqlQuery, CONFIG.SystemConnectionString)

                Dim resFiltrado As DataTable
                ' Clone copies only the columns, so resFiltrado starts empty with the same schema
                ' and receives just the rows that pass the balance test.
                resFiltrado = res.Clone
                ' The test keeps rows outside the band from -1 to 1. A balance of 0.5 or exactly 1
                ' is dropped as settled, while 1.5 or -3 is kept.
                Dim res_row As DataRow() = res.Select("SALDO_PENDIENTE > 1 OR SALDO_PENDIENTE < -1", "numReferencia")
                ' When no row passes, the empty clone is returned rather than Nothing, so callers
                ' can always read Rows.Count.
                If res_row IsNot Nothing AndAlso res_row.Count > 0 Then
                    For Each dRow As DataRow In res_row
                        resFiltrado.ImportRow(dRow)
                    Next
                End If

                Return resFiltrado

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Builds one póliza for a payment of MontoPagoTotal into CveCtaBanco, covering the
        ''' invoices in the HeaderTable of eFacturasPagar_DataSet. Each invoice row must have
        ''' NumReferencia, SerieReferencia, Credito (the amount paid) and UUIDxml. The first row
        ''' also supplies the currency and parity of the payment. Every validation runs before the
        ''' folio is requested and before any row is added, so a failed check throws with a message
        ''' and writes nothing. EsCancelacion swaps debits and credits and marks the rows as
        ''' cancellations. Returns the new folio.
        ''' </summary>
        Public Function ContabilizaPagoCxC(ByVal RFCcliente As String, ByVal CveCtaCliente As String, ByVal MontoPagoTotal As Double, ByVal CveCtaBanco As String, ByVal FechaPoliza As DateTime, ByVal eFacturasPagar_DataSet As CoreFoundation.eBook.BusinessLayer.CLS_BookDataset, Optional EsCancelacion As Boolean = False) As Integer
            Dim sqlQuery As String = ""

            Try

                '0. Obtiene el Id de captura de la póliza de CxC
                obtenIdCapturaDePoliza()

                '1. Valida el periodo de proceso
                cargaVariableGlobales()
                ' An empty string means the date passed. Any other text is the error message,
                ' which is thrown as is.
                Dim resFecha As String = validaMesAnioProceso(FechaPoliza)
                If resFecha <> "" Then
                    Throw New Exception(resFecha)
                End If
                ' Saved only after the period check, so the Inserta methods never see a date that
                ' failed it.
                fechaPoliza_ = FechaPoliza

                Dim configGralBAL As New CLS_ConfigGralBAL With {.ConnectionString = Me.ConnectionString}
                ' The eConfigGral settings are loaded once here. All of the checks and amount
                ' calculations below read this same object.
                Me.ConfigGralInfo = configGralBAL.GetEntityObject



                '2.-Configuraciones
                Dim MonedaFacPago As String
                ' The payment's currency and parity come from the first invoice row in the
                ' dataset. A null currency counts as MXN and a null parity counts as 1.
                MonedaFacPago = IIf(IsDBNull(eFacturasPagar_DataSet.HeaderTable.Rows(0)("Moneda")), "MXN", eFacturasPagar_DataSet.HeaderTable.Rows(0)("Moneda"))
                Dim ParidadFacPago As Double
                ParidadFacPago = IIf(IsDBNull(eFacturasPagar_DataSet.HeaderTable.Rows(0)("Paridad")), 1, eFacturasPagar_DataSet.HeaderTable.Rows(0)("Paridad"))
                'Obtener Cuenta Bancaria Complementaria
                Dim strCtaBanco_Complementaria As String = ""
                Dim dta_eConfigGral As DataTable
                ' Only the first active eConfigGral row is read, so the complementary bank account
                ' must be set on that row.
                sqlQuery = "SELECT * FROM eConfigGral WHERE num_Doc>0"
                dta_eConfigGral = SqlHelper.ExecuteDatatable(sqlQuery, CONFIG.SystemConnectionString)
                ' The trimmed value of SOLBENOCtaBancosCom is the account for the bank's
                ' foreign-currency difference. It is required even when every currency involved is
                ' MXN.
                strCtaBanco_Complementaria = dta_eConfigGral.Rows(0)("SOLBENOCtaBancosCom").ToString.Trim
                If String.IsNullOrEmpty(strCtaBanco_Complementaria) Then
                    Dim resultado_Err As String
                    resultado_Err = "Falta configurar en el book 'eConfigGral', cual será la cuenta SOLBENO CveCtaBancos_ComplementariaMExt."

                    Throw New Exception(resultado_Err)
                End If
                '-----------------------------
                'Validar si todos los elementos estan okas
                Dim resultado_ As String
                ' This object is used only for its account checks. An empty string from one of
                ' these checks means the account passed.
                Dim cltTemp As New CLS_ContabilizaDalvatix_DorlaTixBAL
                resultado_ = cltTemp.valida_CuentasGeneralComplementaria(strCtaBanco_Complementaria)
                If resultado_ <> "" Then
                    Throw New Exception(resultado_)
                End If

                'Validar si Afecta IVA en pagos recibidos CXC
                If ConfigGralInfo.AfectaIVAenPagosCxC <> "S" Then
                    Dim resultado_Err As String
                    resultado_Err = "Debe configurar [Afecta IVA en pagos recibidos CXC] en eConfigGral."

                    Throw New Exception(resultado_Err)
                End If

                'Validar que tenga configurado el book de Configuracion General la cuenta de IVA y Cuenta de IVA Trasladado16 
                If String.IsNullOrEmpty(ConfigGralInfo.CveCtaIva16) Then
                    Dim ResultadoError As String
                    ResultadoError = "No está configurada la cuenta de IVA16 en eConfigGral."
                    Throw New Exception(ResultadoError)
                End If
                If String.IsNullOrEmpty(ConfigGralInfo.CveCtaIvaTrasladado16) Then
                    Dim ResultadoError As String
                    ResultadoError = "No está configurada la cuenta de CveCtaIvaTrasladado16 CXC en eConfigGral."
                    Throw New Exception(ResultadoError)
                End If

                'Obtenemos la primera factura a pagar
                Dim eFacNumRef As Integer
                Dim FacSerieRef As String
                Dim idBookPreFac As Integer
                Dim datarowF As DataRow
                Dim nComercial_Cliente As String
                ' The first invoice row is also used to find the client's trade name, and later to
                ' give its reference number to the whole póliza.
                eFacNumRef = eFacturasPagar_DataSet.HeaderTable.Rows(0)("NumReferencia")

                FacSerieRef = eFacturasPagar_DataSet.HeaderTable.Rows(0)("SerieReferencia")
                ' The series picks the invoice book. If no active book matches, 0 comes back and
                ' is passed on unchanged.
                idBookPreFac = obtenBookIdPreFactura(FacSerieRef)
                datarowF = CLS_ContabilizaDalvatixDAL.obtenFacturaDalvatix(eFacNumRef, idBookPreFac)

                nComercial_Cliente = ""
                ' If the invoice is not found, the trade name stays empty and the client query
                ' below then looks for an empty nombreComercial.
                If datarowF IsNot Nothing Then
                    nComercial_Cliente = datarowF.Item("nombreComercial").ToString.Trim
                End If
                Dim dtaCLient As DataTable = Nothing
                Dim CveCtaCliente_Complementaria As String = ""
                Dim CtaMonedaExtran_Cliente As String = ""
                Dim CtaComplementar_Cliente As String = ""

                ' The client must match both the RFC passed in and the trade name on the first
                ' invoice. The quotes in both values are doubled the same way as in the other
                ' queries.
                sqlQuery = "SELECT * FROM eClient WHERE RFC='" & Replace(RFCcliente, "'", "''") & "' AND nombreComercial='" & Replace(nComercial_Cliente, "'", "''") & "' AND num_Doc > 0"
                dtaCLient = SqlHelper.ExecuteDatatable(sqlQuery, CONFIG.SystemConnectionString)
                If Not (dtaCLient Is Nothing) AndAlso dtaCLient.Rows.Count > 0 Then
                    ' These are the three client accounts the credit rows use: CveCtaContable for
                    ' MXN invoices, CtaMonedaExtran for the foreign-currency amount, and
                    ' CtaComplementar for its MXN difference.
                    CveCtaCliente_Complementaria = dtaCLient.Rows(0)("CveCtaContable").ToString.Trim
                    CtaMonedaExtran_Cliente = dtaCLient.Rows(0)("CtaMonedaExtran").ToString.Trim
                    CtaComplementar_Cliente = dtaCLient.Rows(0)("CtaComplementar").ToString.Trim
                Else
                    Dim resultado_Err As String
                    resultado_Err = "RFC de Cliente no existe en el catálogo de Clientes."

                    Throw New Exception(resultado_Err)
                End If


                '3. Validar la existencia de las Cuentas Contables del cliente
                Dim sRes_Fun As String
                ' Empty client accounts are not checked here. An empty key is only a problem
                ' later, when an invoice in that currency is credited to it.
                If Not String.IsNullOrEmpty(CveCtaCliente_Complementaria) Then
                    sRes_Fun = cltTemp.valida_CuentasDolaresCliente(CveCtaCliente_Complementaria)
                    If sRes_Fun <> "" Then
                        Throw New Exception(sRes_Fun)
                    End If
                End If
                If Not String.IsNullOrEmpty(CtaMonedaExtran_Cliente) Then
                    sRes_Fun = cltTemp.valida_CuentasDolaresCliente(CtaMonedaExtran_Cliente)
                    If sRes_Fun <> "" Then
                        Throw New Exception(sRes_Fun)
                    End If
                End If
                If Not String.IsNullOrEmpty(CtaComplementar_Cliente) Then
                    sRes_Fun = cltTemp.valida_CuentasDolaresCliente(CtaComplementar_Cliente)
                    If sRes_Fun <> "" Then
                        Throw New Exception(sRes_Fun)
                    End If
                End If

                '-----------------------------------------------------------
                'Validar si todos los conceptos de las facturas, sin ExcluirCFD, tienen cuentas de Ingreso/Efectivo

                'Obtener todas las facturas a pagar y sus conceptos para validar sus cuentas
                Dim temp_res As String
                ' First pass over the invoices. It only validates, and it runs in full before the
                ' second pass that builds rows.
                For Each rowTemp In eFacturasPagar_DataSet.HeaderTable.Rows
                    '1.- Obtener el numero de factura a pagar del renglon
                    Dim eFacNumRef_pagar As Integer = rowTemp("NumReferencia")
                    ' The series is read once per invoice because invoices in one payment can come
                    ' from different folio books.
                    Dim FacSerieRef_pagar As String = rowTemp("SerieReferencia")
                    Dim idBookPreFac_pagar As Integer
                    idBookPreFac_pagar = obtenBookIdPreFactura(FacSerieRef_pagar)
                    Dim rowFactPagar As DataRow = CLS_ContabilizaDalvatixDAL.obtenFacturaDalvatix(eFacNumRef_pagar, idBookPreFac_pagar)

                    'Validar Moneda
                    Dim MonedaDet_Doc As String = IIf(IsDBNull(rowFactPagar("Moneda")), "MXN", rowFactPagar("Moneda"))
                    ' A foreign-currency invoice paid in MXN will later produce an exchange
                    ' gain/loss row, so the account for that row has to exist before anything is
                    ' built.
                    If MonedaDet_Doc <> "MXN" And MonedaFacPago = "MXN" Then
                        If ConfigGralInfo.CveCtaUtilidadPerdidaDolares = "" Then
                            temp_res = "La Factura tiene Moneda Dólares, pero Cuenta Utilidad/Perdida no está en el book 'eConfigGral'"
                            Throw New Exception(temp_res)
                        End If
                    End If

                    '2.- Buscar todos los conceptos que pertenecen a la factura encontrada en CFD
                    Dim rowArray_Items_CFD As DataRow() = CLS_ContabilizaDalvatixDAL.obtenConceptosFactura(rowFactPagar.Item("num_Doc"), idBookPreFac_pagar)
                    '3.- Validar si tienen las cuentas configuradas todos los productos
                    If rowArray_Items_CFD IsNot Nothing AndAlso rowArray_Items_CFD.Length > 0 Then
                        ' temp_res gathers every missing product account across all invoices, so
                        ' one error lists every gap instead of stopping at the first one.
                        For Each dtRow_Item As DataRow In rowArray_Items_CFD
                            'evaluamos si el producto es excluible del CFD
                            Dim esExcluible As Boolean = False
                            If Not IsDBNull(dtRow_Item("ExcluirDelCFD")) Then
                                ' The trimmed text is converted to Boolean, so the column must
                                ' hold text Visual Basic can convert, such as True, False or a
                                ' number.
                                esExcluible = dtRow_Item("ExcluirDelCFD").ToString.Trim
                            End If
                            ' Concepts marked ExcluirDelCFD are skipped both here and in the
                            ' posting loop, so they need no accounts.
                            If esExcluible = False Then
                                'Buscamos si existe el concepto de venta en catalogo de productos/Servicios
                                Dim clave_Producto As String = dtRow_Item("ClaveProducto")
                                Dim rowProducto As DataRow()
                                rowProducto = CLS_ContabilizaDalvatixDAL.obtenProducto(clave_Producto)
                                ' rowProducto(0) is read without checking the count, so every
                                ' non-excluded concept's ClaveProducto must be found in the
                                ' product catalog.
                                Dim CveCtaContableIngresoDevengado As String = rowProducto(0)("CveCtaContable").ToString.Trim
                                Dim CveDeptoContable As String = rowProducto(0)("CveDeptoContable").ToString.Trim
                                Dim CveCtaContableIngresoCobrado As String = rowProducto(0)("CveCtaEfectivam").ToString.Trim
                                If String.IsNullOrEmpty(CveCtaContableIngresoDevengado) Then
                                    ' The accrued-income account gets the debit row, the
                                    ' department goes on both income rows, and CveCtaEfectivam
                                    ' gets the collected-income credit. All three must be set.
                                    temp_res &= "Producto (" & clave_Producto & ")" & ", no tiene CveCtaContable_IngresoDevengado."
                                End If
                                If String.IsNullOrEmpty(CveDeptoContable) Then
                                    temp_res &= "Producto (" & clave_Producto & ")" & ", no tiene CveDepartamento."
                                End If
                                If String.IsNullOrEmpty(CveCtaContableIngresoCobrado) Then
                                    temp_res &= "Producto (" & clave_Producto & ")" & ", no tiene CveCtaContable_IngresoCobrado."
                                End If
                            End If

                        Next
                    End If

                Next
                ' temp_res starts as Nothing and in Visual Basic Nothing compares equal to "", so
                ' this throws only when at least one message was added.
                If temp_res <> "" Then
                    Throw New Exception(temp_res)
                End If
                '------------------------------------------------------------------------------

                '4. Se obtiene el siguiente folio del book de Poliza
                Me.ePoliza_Dataset = New CoreFoundation.eBook.BusinessLayer.CLS_BookDataset("ePoliza", "1 > 2", "", Me.ConnectionString)
                Dim importaPolizaBal As New CLS_ImportaPolizaBAL With {.ConnectionString = Me.ConnectionString}
                ' The folio depends on the year and month of the posting date and on the
                ' idCapturaContable property, not on idCaptura_PolizaCxC.
                Me.nextFolio = importaPolizaBal.obtenSiguienteFolioPoliza(Year(FechaPoliza), Month(FechaPoliza), Me.idCapturaContable)
                ' The constructor left nextFolio at 0, so 0 here means the folio service returned
                ' nothing usable.
                If Me.nextFolio = 0 Then ''bandera para ver si pudo leer el siguiente Folio
                    Throw New Exception("No se pudo obtener siguiente Folio de Póliza a utilizar")
                End If

                ' The first invoice's reference number becomes the NumPoliza of every row in this
                ' póliza.
                Dim numFacturaEncPol As Integer = eFacturasPagar_DataSet.HeaderTable.Rows(0)("NumReferencia")

                ' The bank debit for the full payment is added once, in the payment's currency and
                ' parity, before any invoice credit.
                InsertaPagoFacturaCxC_CargoBANCO(CveCtaBanco, MontoPagoTotal, numFacturaEncPol, EsCancelacion, MonedaFacPago, ParidadFacPago)

                '------------------------------------------------------------------------------
                ''5. Obtener Todos los Pagos hechos a cuenta de las Facturas que se estan contabilizando.
                For Each rowPagos As Object In eFacturasPagar_DataSet.HeaderTable.Rows
                    ' Monto_Complementaria carries the amount each invoice counts as paid. The
                    ' branches below set it, and the percentage step reads it back, so keep the
                    ' order of these blocks.
                    Dim Monto_Complementaria As Double = 0.0

                    Dim numFacturaxPagar As Integer = rowPagos("NumReferencia") 'Obtener la clave de la Factura a Pagar del DataSet
                    Dim SerieFacturaxPagar As String = rowPagos("SerieReferencia") 'Obtener la clave de la Serie de la Factura a Pagar del DataSet
                    ' The book id is looked up again for each invoice, because the first pass kept
                    ' no results.
                    Dim id_Bookk_Facxp As Integer = obtenBookIdPreFactura(SerieFacturaxPagar)

                    ''6. Obtiene los Datos de la Factura
                    Dim rowFacturaF As DataRow = CLS_ContabilizaDalvatixDAL.obtenFacturaDalvatix(numFacturaxPagar, id_Bookk_Facxp)
                    Dim rowsConceptosFacturaF As DataRow() = CLS_ContabilizaDalvatixDAL.obtenConceptosFactura(rowFacturaF.Item("num_Doc"), id_Bookk_Facxp)

                    'Obtenemos del row de Facturas la moneda que paga
                    Dim MonedaFacxPag As String = IIf(IsDBNull(rowFacturaF("Moneda")), "MXN", rowFacturaF("Moneda"))
                    ' The invoice's own parity is used to convert the paid amount to MXN. The
                    ' payment's parity is used for the client's foreign-currency credit and for
                    ' the exchange gain/loss.
                    Dim ParidadFacxPag As Double = IIf(IsDBNull(rowFacturaF("Paridad")), 1, rowFacturaF("Paridad"))
                    ''-Obtener el RFC y Nombre Comercial del cliente
                    RFCcliente = datarowF.Item("RFC").ToString.Trim
                    nComercial_Cliente = datarowF.Item("nombreComercial").ToString.Trim
                    ''-Seleccionar las cuentas que se requieren en los abonos
                    sqlQuery = "SELECT * FROM eClient WHERE RFC='" & Replace(RFCcliente, "'", "''") & "' AND nombreComercial='" & Replace(nComercial_Cliente, "'", "''") & "' AND num_Doc > 0"
                    dtaCLient = SqlHelper.ExecuteDatatable(sqlQuery, CONFIG.SystemConnectionString)
                    If Not (dtaCLient Is Nothing) AndAlso dtaCLient.Rows.Count > 0 Then
                        CveCtaCliente_Complementaria = dtaCLient.Rows(0)("CveCtaContable").ToString.Trim
                        CtaMonedaExtran_Cliente = dtaCLient.Rows(0)("CtaMonedaExtran").ToString.Trim
                        CtaComplementar_Cliente = dtaCLient.Rows(0)("CtaComplementar").ToString.Trim
                    End If

                    ''Procesar la Moneda extranjera en la cuenta complementaria del Banco
                    If MonedaFacPago <> "MXN" And MonedaFacxPag <> "MXN" And strCtaBanco_Complementaria <> "" Then
                        Dim Monto_BancoComplementaria As Double = 0.0
                        Dim MontoAbono As Double = IIf(IsDBNull(rowPagos("Credito")), 0, rowPagos("Credito"))
                        Dim MontoComplementaria As Double = 0.0
                        MontoComplementaria = MontoAbono * ParidadFacxPag
                        ' Example: Credito 100 at parity 17 gives 1700 - 100 = 1600, which is
                        ' debited to the complementary bank account so that the bank debit plus
                        ' this row equals the MXN value.
                        Monto_BancoComplementaria = MontoComplementaria - MontoAbono
                        ''- Insertar la partida para la cuenta complementaria del Banco en su moneda.
                        InsertaPagoFacturaCxC_CargoBANCO(strCtaBanco_Complementaria, Monto_BancoComplementaria, numFacturaEncPol, EsCancelacion, MonedaFacPago, ParidadFacxPag)
                    End If

                    ' Every MXN invoice, whatever the payment currency, credits the client with
                    ' Credito at parity 1, and the percentage step reads that amount from
                    ' Monto_Complementaria.
                    If MonedaFacxPag = "MXN" Then
                        ''- Ventas en Pesos.
                        Monto_Complementaria = IIf(IsDBNull(rowPagos("Credito")), 0, rowPagos("Credito"))

                        ' Each invoice credit records the invoice's UUIDxml, number and series,
                        ' which tie the payment row to the invoice it settles.
                        InsertaPagoFacturaCxC_CreditoCLIENTE(rowPagos("UUIDxml").ToString.Trim, CveCtaCliente_Complementaria, numFacturaxPagar, Monto_Complementaria, numFacturaEncPol, SerieFacturaxPagar, "MXN", 1, EsCancelacion)

                    End If

                    ''-Ventas en Moneda Extranjera que se estan pagando
                    Dim Cantidad_Complementaria As Double = 0.0
                    ' Both branches read the same Credito, so the foreign-currency credit is the
                    ' paid amount in the invoice's currency whatever the payment currency is.
                    If MonedaFacxPag <> "MXN" Then
                        If MonedaFacPago <> "MXN" Then
                            Cantidad_Complementaria = IIf(IsDBNull(rowPagos("Credito")), 0.0, rowPagos("Credito"))
                        Else
                            Cantidad_Complementaria = IIf(IsDBNull(rowPagos("Credito")), 0.0, rowPagos("Credito"))
                        End If
                        '-Inserta la partida para la cuenta del cliente en Moneda Extranjera.
                        InsertaPagoFacturaCxC_CreditoCLIENTE(rowPagos("UUIDxml").ToString.Trim, CtaMonedaExtran_Cliente, numFacturaxPagar, Cantidad_Complementaria, numFacturaEncPol, SerieFacturaxPagar, MonedaFacxPag, ParidadFacPago, EsCancelacion)
                    End If

                    ''-Partida complementaria de reconversion a MXN
                    Dim Monto_Complementaria_MXN As Double = 0.0
                    ' This row holds the MXN difference of a foreign-currency invoice in the
                    ' client's CtaComplementar account.
                    If MonedaFacxPag <> "MXN" Then
                        If MonedaFacPago <> "MXN" Then
                            Monto_Complementaria = IIf(IsDBNull(rowPagos("Credito")), 0, rowPagos("Credito"))
                            Dim Cantidad_MontoCliente As Double = IIf(IsDBNull(rowPagos("Credito")), 0, rowPagos("Credito"))

                            Dim Monto_Etapa_MontoaPagarReal As Double = 0.0
                            ' Example, USD payment: Credito 100 at invoice parity 17 gives 1700 -
                            ' 100 = 1600 for the complementary credit. Monto_Complementaria stays
                            ' at 100, so the percentage below is measured in dollars.
                            Monto_Etapa_MontoaPagarReal = Cantidad_MontoCliente * ParidadFacxPag
                            Monto_Complementaria_MXN = Monto_Etapa_MontoaPagarReal - Cantidad_MontoCliente
                        Else
                            ' Example, MXN payment: Credito 100 at invoice parity 17 gives
                            ' Monto_Complementaria 1700. With Cantidad_Complementaria 100 the
                            ' complementary credit is 1600. The percentage step then divides 1700
                            ' back down to 100.
                            Monto_Complementaria = IIf(IsDBNull(rowPagos("Credito")), 0, rowPagos("Credito")) * ParidadFacxPag
                            Monto_Complementaria_MXN = Monto_Complementaria - Cantidad_Complementaria
                        End If
                        InsertaPagoFacturaCxC_CreditoCLIENTE(rowPagos("UUIDxml").ToString.Trim, CtaComplementar_Cliente, numFacturaxPagar, Monto_Complementaria_MXN, numFacturaEncPol, SerieFacturaxPagar, MonedaFacxPag, ParidadFacxPag, EsCancelacion)
                    End If

                    'Calcular Porcentaje de Factura que se está pagando
                    Dim porcentajePagadoCLIENT As Double = 0.0
                    ' The percentage of the invoice paid scales IVA and every concept line. It is
                    ' rounded to two decimals, so the later amounts use the rounded figure.
                    If MonedaFacxPag = "MXN" Then
                        Monto_Complementaria = Monto_Complementaria
                        Dim TotalFactura As Double = rowFacturaF.Item("TotalAPagar")

                        ' Example: Credito 580 on an invoice with TotalAPagar 1160 gives 50. A
                        ' TotalAPagar of 0 makes the Double division give infinity or NaN instead
                        ' of an error.
                        porcentajePagadoCLIENT = ((Monto_Complementaria) * 100) / TotalFactura
                        porcentajePagadoCLIENT = Math.Round(porcentajePagadoCLIENT, 2)
                    Else
                        If MonedaFacPago <> "MXN" Then
                            Monto_Complementaria = Monto_Complementaria
                            'Convertimos a dolares el Monto de la Factura
                            Dim TotalFactura As Double = rowFacturaF("TotalAPagar") / ParidadFacxPag
                            ' TotalAPagar is divided by the invoice parity to put both sides in
                            ' the invoice's currency. Example: 3400 / 17 = 200, and 100 paid gives
                            ' 50.
                            porcentajePagadoCLIENT = ((Monto_Complementaria) * 100) / TotalFactura
                            porcentajePagadoCLIENT = Math.Round(porcentajePagadoCLIENT, 2)
                        Else
                            ' This undoes the parity applied earlier in the reconversion block, so
                            ' paid amount and total are both in the invoice's currency: 1700 / 17
                            ' = 100 against 200 gives 50.
                            Monto_Complementaria = Monto_Complementaria / ParidadFacxPag
                            Dim TotalFactura As Double = rowFacturaF("TotalAPagar") / ParidadFacxPag
                            porcentajePagadoCLIENT = ((Monto_Complementaria) * 100) / TotalFactura
                            porcentajePagadoCLIENT = Math.Round(porcentajePagadoCLIENT, 2)

                        End If
                    End If

                    'Se afecta el IVA proporcional a lo pagado
                    If ConfigGralInfo.AfectaIVAenPagosCxC = "S" Then
                        Dim CantidadIvaTrasladado As Double = 0.0
                        Dim ivaCalculado As Double = IIf(IsDBNull(rowFacturaF("IVACalculado")), 0, rowFacturaF("IVACalculado"))
                        ' Example: IVACalculado 160 at 50 gives 80, rounded to cents. The same
                        ' amount is debited to CveCtaIva16 and credited to CveCtaIvaTrasladado16.
                        CantidadIvaTrasladado = ivaCalculado * porcentajePagadoCLIENT / 100
                        CantidadIvaTrasladado = Math.Round(CantidadIvaTrasladado, 2)

                        'Cargar la cuenta de IVA por Trasladar
                        InsertaPagoFacturaCxC_CargoIVAxTrasladar(CveCtaCliente_Complementaria, numFacturaxPagar, CantidadIvaTrasladado, ConfigGralInfo.CveCtaIva16, numFacturaEncPol, EsCancelacion)
                        'Abonar a la cuenta de IVA Trasladado
                        InsertaPagoFacturaCxC_CreditoIVAtrasladado(CveCtaCliente_Complementaria, numFacturaxPagar, CantidadIvaTrasladado, ConfigGralInfo.CveCtaIvaTrasladado16, numFacturaEncPol, SerieFacturaxPagar, EsCancelacion)

                    End If

                    ''Número de movimiento
                    If rowsConceptosFacturaF IsNot Nothing AndAlso rowsConceptosFacturaF.Length > 0 Then
                        ' Concept rows are numbered from 8 for each invoice, because the variable
                        ' is declared inside the invoice loop. The debit and credit rows of one
                        ' concept share the number.
                        Dim numMovimientosDetPol As Integer = 8
                        For Each rowConcepto As DataRow In rowsConceptosFacturaF
                            'evaluamos si el producto es excluible del CFD
                            Dim esExcluible As Boolean = False
                            ' This repeats the exclusion test from validation, so only the
                            ' concepts whose accounts were checked get rows.
                            If Not IsDBNull(rowConcepto("ExcluirDelCFD")) Then
                                esExcluible = rowConcepto("ExcluirDelCFD").ToString.Trim
                            End If
                            If Not esExcluible Then
                                'Validar si el movimiento es de cancelacion
                                Dim StatusFactura As String = "F"
                                ' On cancellation the status is "C". The income rows then swap
                                ' sides and take the invoice's CancelledOn date.
                                If EsCancelacion Then
                                    StatusFactura = "C"
                                End If
                                Dim Cantidad_Complementaria_IVA As Double = 0
                                ' A null Importe counts as 0, so that concept still gets a pair of
                                ' zero-amount rows.
                                Dim cantidadPartida As Double = IIf(IsDBNull(rowConcepto("Importe")), 0, rowConcepto("Importe"))

                                ''- Sacar operaciones de Porcentajes
                                Cantidad_Complementaria_IVA = cantidadPartida * porcentajePagadoCLIENT / 100
                                ' Example: Importe 1000 at 50 gives 500, debited to accrued income
                                ' and credited to collected income.
                                Cantidad_Complementaria_IVA = Math.Round(Cantidad_Complementaria_IVA, 2)

                                ''- Insertar en ePoliza la partida de Ingreso Devengado por el Producto o Servicio.
                                InsertaPagoFacturaCxC_CargoIngresoDevengado(StatusFactura, Cantidad_Complementaria_IVA, rowFacturaF, rowConcepto, Me.nextFolio, numMovimientosDetPol, numFacturaEncPol)

                                ''- Insertar en ePoliza la partida de Ingreso Cobrado (Contrapartida) por el Producto o Servicio.
                                InsertaPagoFacturaCxC_CreditoIngresoCobrado(StatusFactura, Cantidad_Complementaria_IVA, rowFacturaF, rowConcepto, Me.nextFolio, numMovimientosDetPol, numFacturaEncPol)

                                ' The counter moves on only for posted concepts, so skipped
                                ' concepts leave no gaps in the numbering.
                                numMovimientosDetPol += 1
                            End If
                        Next
                    End If

                    ''- Utilidad/Perdida cambiaria
                    If MonedaFacxPag <> "MXN" And MonedaFacPago = "MXN" Then
                        ''- Valor principal por la paridad
                        Dim Valor_x_Paridad As Double = IIf(IsDBNull(rowPagos("Credito")), 0, rowPagos("Credito")) * ParidadFacPago

                        'Suma de las Dos Partidas
                        Dim SumdelasDosPartidas As Double = Cantidad_Complementaria + Monto_Complementaria_MXN
                        ' Example: Credito 100 at payment parity 18 gives 1800, against 100 + 1600
                        ' from the two client credits, so 100 is credited to the gain/loss
                        ' account. At parity 16 the result is -100, which is posted as a negative
                        ' credit.
                        Dim UtilidadPerdidaCambiaria As Double = Valor_x_Paridad - SumdelasDosPartidas
                        InsertaPagoFacturaCxC_UtilidadPerdidaCambiaria(ConfigGralInfo.CveCtaUtilidadPerdidaDolares, numFacturaxPagar, UtilidadPerdidaCambiaria, numFacturaEncPol, SerieFacturaxPagar, EsCancelacion)

                    End If


                Next

                '------------------------------------------------------------------------------
                ''7. Procesar los Movimientos Acumulados en la Tabla de Memoria ePoliza_Dataset

                Me.ePoliza_Dataset.Update()

                'Regresa el Folio de la Poliza creada
                Return Me.nextFolio

            Catch ex As Exception
                ' A failure at any point before Update leaves the rows only in ePoliza_Dataset,
                ' and the next call replaces that dataset.
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Adds the bank debit row. On cancellation the same amount becomes a credit dated today.
        ''' NumFacturaEncPol is declared as a String here, so the Integer the caller passes is
        ''' converted implicitly.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_CargoBANCO(ByVal CveCtaBanco As String, ByVal MontoPagoTotal As Double, ByVal NumFacturaEncPol As String, EsCancelacion As Boolean, ByVal Moneda_delPago As String, ByVal Paridad_delPago As Double) As Boolean
            Try
                Dim rowHeader As DataRow
                rowHeader = Me.ePoliza_Dataset.HeaderTable.NewRow
                rowHeader("CveBusqueda1") = "PAGO"
                rowHeader("CveBusqueda2") = "PAGO"

                ' Both search keys become "CAN" on cancellation. Every Inserta method in this
                ' class uses this same rule, so cancellation rows can be told apart from payment
                ' rows.
                If EsCancelacion Then
                    rowHeader("CveBusqueda1") = "CAN"
                    rowHeader("CveBusqueda2") = "CAN"
                End If

                rowHeader("Estatus") = "P"

                'Cuenta Bancaria a cargar con el Pago
                rowHeader("CveCtaContable") = CveCtaBanco
                ' Department "50" is fixed for the bank, client, IVA and bridge rows. Only the
                ' income rows take their department from the product catalog.
                rowHeader("CveDepartamento") = "50"
                rowHeader("EstatusDet") = 0
                ' The account description is looked up from the account key at the time the row is
                ' built.
                rowHeader("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaBanco)

                rowHeader("ReferenciaMovto") = "BANCO PAGO DE CLIENTE CXC"
                If EsCancelacion Then
                    rowHeader("ReferenciaMovto") = "CANC BANCO PAGO DE CLIENTE CXC"
                End If

                ' Cancellation rows are dated today, but MesProceso and AnioProceso below still
                ' come from fechaPoliza_, so the row stays in the original period.
                rowHeader("FechaPoliza") = fechaPoliza_
                If EsCancelacion Then
                    rowHeader("FechaPoliza") = Now.Date
                End If
                ' FechaMovto records when the row was built, with the time included.
                rowHeader("FechaMovto") = Now
                rowHeader("FolioPoliza") = Me.nextFolio
                ' The póliza number is the first invoice's reference, so every row of one payment
                ' shares it and the folio.
                rowHeader("NumPoliza") = NumFacturaEncPol
                rowHeader("IdCapturaContable") = Me.idCaptura_PolizaCxC
                ' NumMovimiento is 1 for the bank, client, complementary and gain/loss rows, 0 for
                ' the IVA rows, and 8 or higher for the income rows.
                rowHeader("NumMovimiento") = 1

                ''- Se registra el Monto en la moneda del pago.
                rowHeader("Moneda") = Moneda_delPago
                ' Only the bank, client and bridge rows set Moneda and Paridad. The IVA, income,
                ' complementary and gain/loss rows leave both columns unset.
                rowHeader("Paridad") = Paridad_delPago

                ' Cargo is the debit and Credito the credit. A normal payment debits the bank, and
                ' a cancellation reverses it.
                rowHeader("Cargo") = MontoPagoTotal
                rowHeader("Credito") = 0

                If EsCancelacion Then
                    rowHeader("Cargo") = 0
                    rowHeader("Credito") = MontoPagoTotal
                End If

                ' Reference 0 leaves the bank row unlinked to any invoice. Only the client, IVA,
                ' complementary and gain/loss rows carry the invoice number.
                rowHeader("NumReferencia") = 0
                rowHeader("ReferPoliza") = ""
                Dim mesInt_ As Integer = Month(fechaPoliza_)
                Dim anio_ As Integer = Year(fechaPoliza_)
                rowHeader("MesProceso") = mesInt_
                rowHeader("AnioProceso") = anio_
                ' The row is only added to the in-memory table. Nothing goes to the database until
                ' ePoliza_Dataset.Update runs.
                Me.ePoliza_Dataset.HeaderTable.Rows.Add(rowHeader)


            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Adds a credit to a client account for one invoice, in the currency and parity given. On
        ''' cancellation it becomes a debit. The description includes the series and number of the
        ''' invoice and the account key.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_CreditoCLIENTE(ByVal UUIDxml As String, ByVal CveCtaCliente As String, ByVal NumFactura As Integer, ByVal CantidadAbonar As Double, ByVal NumFacturaEncPol As Integer, ByVal SerieFactura As String, ByVal Moneda As String, ByVal Paridad As Double, Optional EsCancelacion As Boolean = False) As Boolean
            Try
                Dim rowHeader As DataRow
                rowHeader = Me.ePoliza_Dataset.HeaderTable.NewRow
                rowHeader("CveBusqueda1") = "PAGO"
                rowHeader("CveBusqueda2") = "PAGO"

                If EsCancelacion Then
                    rowHeader("CveBusqueda1") = "CAN"
                    rowHeader("CveBusqueda2") = "CAN"
                End If

                rowHeader("Estatus") = "P"
                rowHeader("CveCtaContable") = CveCtaCliente
                rowHeader("CveDepartamento") = "50"
                rowHeader("EstatusDet") = 0
                rowHeader("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaCliente)
                ' The series and number are joined with no separator. For example, series A and
                ' number 15 give "FACTURA/A15".
                rowHeader("ReferenciaMovto") = "PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura & " #Cuenta Cliente:: " & CveCtaCliente
                If EsCancelacion Then
                    rowHeader("ReferenciaMovto") = "CANC PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura & " #Cuenta Cliente:: " & CveCtaCliente
                End If

                rowHeader("FechaPoliza") = fechaPoliza_
                If EsCancelacion Then
                    rowHeader("FechaPoliza") = Now.Date
                End If

                rowHeader("FechaMovto") = Now
                rowHeader("FolioPoliza") = Me.nextFolio
                rowHeader("NumPoliza") = NumFacturaEncPol
                rowHeader("IdCapturaContable") = Me.idCaptura_PolizaCxC
                rowHeader("NumMovimiento") = 1

                rowHeader("Cargo") = 0
                ' Normal payments reduce the client's receivable with a credit, and cancellations
                ' restore it with a debit of the same amount.
                rowHeader("Credito") = CantidadAbonar
                If EsCancelacion Then
                    rowHeader("Cargo") = CantidadAbonar
                    rowHeader("Credito") = 0
                End If

                rowHeader("Moneda") = Moneda
                rowHeader("Paridad") = Paridad
                ' NumReferencia and SerieReferencia identify the invoice being paid, together with
                ' TipoMovimiento "P".
                rowHeader("NumReferencia") = NumFactura
                rowHeader("SerieReferencia") = SerieFactura
                rowHeader("TipoMovimiento") = "P"
                rowHeader("ReferPoliza") = ""
                Dim mesInt_ As Integer = Month(fechaPoliza_)
                Dim anio_ As Integer = Year(fechaPoliza_)
                rowHeader("MesProceso") = mesInt_
                rowHeader("AnioProceso") = anio_
                ' The UUIDxml string from the invoice row is stored unchanged on the client
                ' credit.
                rowHeader("UUIDxml") = UUIDxml.ToString
                Me.ePoliza_Dataset.HeaderTable.Rows.Add(rowHeader)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Adds the debit of proportional IVA to the account passed in (CveCtaIva16 from the
        ''' caller). On cancellation it becomes a credit. The client account only appears in the
        ''' description text.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_CargoIVAxTrasladar(ByVal CveCtaCliente As String, ByVal NumFactura As Integer, ByVal CantidadIvaTrasladado As Double, ByVal CveCtaIVAxTrasladar As String, ByVal NumFacturaEncPol As Integer, Optional EsCancelacion As Boolean = False) As Boolean
            Try
                Dim rowHeader As DataRow
                rowHeader = Me.ePoliza_Dataset.HeaderTable.NewRow
                rowHeader("CveBusqueda1") = "PAGO"
                rowHeader("CveBusqueda2") = "PAGO"

                If EsCancelacion Then
                    rowHeader("CveBusqueda1") = "CAN"
                    rowHeader("CveBusqueda2") = "CAN"
                End If

                rowHeader("Estatus") = "P"
                ' The row posts to the IVA account. CveCtaCliente goes only into ReferenciaMovto.
                rowHeader("CveCtaContable") = CveCtaIVAxTrasladar
                rowHeader("CveDepartamento") = "50"
                rowHeader("EstatusDet") = 0
                rowHeader("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIVAxTrasladar)
                rowHeader("ReferenciaMovto") = "IVA X Trasladar [REF#" & NumFactura & " Cta. Cliente: " & CveCtaCliente & "]"
                If EsCancelacion Then
                    rowHeader("ReferenciaMovto") = "CANC IVA X Trasladar [REF#" & NumFactura & " Cta. Cliente: " & CveCtaCliente & "]"
                End If
                rowHeader("FechaPoliza") = fechaPoliza_
                If EsCancelacion Then
                    rowHeader("FechaPoliza") = Now.Date
                End If
                rowHeader("FechaMovto") = Now
                rowHeader("FolioPoliza") = Me.nextFolio
                rowHeader("NumPoliza") = NumFacturaEncPol
                rowHeader("IdCapturaContable") = Me.idCaptura_PolizaCxC
                ' Both IVA rows use NumMovimiento 0, which sets them apart from the client rows
                ' (1) and the income rows (8 and up).
                rowHeader("NumMovimiento") = 0

                ' The amount is already rounded to cents by the caller, so this row and its IVA
                ' credit carry the same figure.
                rowHeader("Cargo") = CantidadIvaTrasladado
                rowHeader("Credito") = 0
                If EsCancelacion Then
                    rowHeader("Cargo") = 0
                    rowHeader("Credito") = CantidadIvaTrasladado
                End If

                rowHeader("NumReferencia") = NumFactura
                rowHeader("ReferPoliza") = ""
                Dim mesInt_ As Integer = Month(fechaPoliza_)
                Dim anio_ As Integer = Year(fechaPoliza_)
                rowHeader("MesProceso") = mesInt_
                rowHeader("AnioProceso") = anio_

                Me.ePoliza_Dataset.HeaderTable.Rows.Add(rowHeader)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Adds the matching credit of proportional IVA to the transferred-IVA account. It uses the
        ''' same amount and reference as the debit row, and also stores the invoice series.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_CreditoIVAtrasladado(ByVal CveCtaCliente As String, ByVal NumFactura As Integer, ByVal CantidadIvaTrasladado As Double, ByVal CveCtaIvaTrasladado As String, ByVal NumFacturaEncPol As Integer, Optional ByVal SerieFactura As String = "", Optional EsCancelacion As Boolean = False) As Boolean
            Try
                Dim rowHeader As DataRow
                rowHeader = Me.ePoliza_Dataset.HeaderTable.NewRow
                rowHeader("CveBusqueda1") = "PAGO"
                rowHeader("CveBusqueda2") = "PAGO"

                If EsCancelacion Then
                    rowHeader("CveBusqueda1") = "CAN"
                    rowHeader("CveBusqueda2") = "CAN"
                End If

                rowHeader("Estatus") = "P"
                ' This is the account that receives the IVA. The client account is again used only
                ' in the description.
                rowHeader("CveCtaContable") = CveCtaIvaTrasladado
                rowHeader("CveDepartamento") = "50"
                rowHeader("EstatusDet") = 0
                rowHeader("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIvaTrasladado)
                rowHeader("ReferenciaMovto") = "IVA Trasladado [REF#" & NumFactura & " Cta. Cliente: " & CveCtaCliente & "]"
                If EsCancelacion Then
                    rowHeader("ReferenciaMovto") = "CANC IVA Trasladado [REF#" & NumFactura & " Cta. Cliente: " & CveCtaCliente & "]"
                End If
                rowHeader("FechaPoliza") = fechaPoliza_
                If EsCancelacion Then
                    rowHeader("FechaPoliza") = Now.Date
                End If
                rowHeader("FechaMovto") = Now
                rowHeader("FolioPoliza") = Me.nextFolio
                rowHeader("NumPoliza") = NumFacturaEncPol
                rowHeader("IdCapturaContable") = Me.idCaptura_PolizaCxC
                rowHeader("NumMovimiento") = 0

                rowHeader("Cargo") = 0
                ' Normal payments credit transferred IVA, and cancellations debit it, which
                ' reverses the row.
                rowHeader("Credito") = CantidadIvaTrasladado
                If EsCancelacion Then
                    rowHeader("Cargo") = CantidadIvaTrasladado
                    rowHeader("Credito") = 0
                End If
                rowHeader("NumReferencia") = NumFactura
                ' The series defaults to "" when the caller leaves it out, so the column is never
                ' left null by this method.
                rowHeader("SerieReferencia") = SerieFactura
                rowHeader("ReferPoliza") = ""
                Dim mesInt_ As Integer = Month(fechaPoliza_)
                Dim anio_ As Integer = Year(fechaPoliza_)
                rowHeader("MesProceso") = mesInt_
                rowHeader("AnioProceso") = anio_

                Me.ePoliza_Dataset.HeaderTable.Rows.Add(rowHeader)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Adds a credit, or a debit on cancellation, of a given amount to a complementary dollar
        ''' account for one invoice, in the same layout as the client credit but without currency or
        ''' UUIDxml.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_ComplementariaDolares(ByVal CveCtaContableComplementariaDolares As String, ByVal NumFactura As Integer, ByVal CantidadComplementaria As Double, ByVal NumFacturaEncPol As Integer, ByVal SerieFactura As String, Optional EsCancelacion As Boolean = False) As Boolean
            Try
                Dim rowHeader As DataRow
                rowHeader = Me.ePoliza_Dataset.HeaderTable.NewRow
                rowHeader("CveBusqueda1") = "PAGO"
                rowHeader("CveBusqueda2") = "PAGO"

                If EsCancelacion Then
                    rowHeader("CveBusqueda1") = "CAN"
                    rowHeader("CveBusqueda2") = "CAN"
                End If

                rowHeader("Estatus") = "P"
                rowHeader("CveCtaContable") = CveCtaContableComplementariaDolares
                rowHeader("CveDepartamento") = "50"
                rowHeader("EstatusDet") = 0
                rowHeader("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableComplementariaDolares)
                ' Unlike the client credit, the description leaves out the account key.
                rowHeader("ReferenciaMovto") = "PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura
                If EsCancelacion Then
                    rowHeader("ReferenciaMovto") = "CANC PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura
                End If
                rowHeader("FechaPoliza") = fechaPoliza_
                If EsCancelacion Then
                    rowHeader("FechaPoliza") = Now.Date
                End If
                rowHeader("FechaMovto") = Now
                rowHeader("FolioPoliza") = Me.nextFolio
                rowHeader("NumPoliza") = NumFacturaEncPol
                rowHeader("IdCapturaContable") = Me.idCaptura_PolizaCxC
                rowHeader("NumMovimiento") = 1

                rowHeader("Cargo") = 0
                ' The amount is posted exactly as given, with no parity applied here.
                rowHeader("Credito") = CantidadComplementaria
                If EsCancelacion Then
                    rowHeader("Cargo") = CantidadComplementaria
                    rowHeader("Credito") = 0
                End If

                rowHeader("NumReferencia") = NumFactura
                rowHeader("SerieReferencia") = SerieFactura
                rowHeader("TipoMovimiento") = "P"
                rowHeader("ReferPoliza") = ""
                Dim mesInt_ As Integer = Month(fechaPoliza_)
                Dim anio_ As Integer = Year(fechaPoliza_)
                rowHeader("MesProceso") = mesInt_
                rowHeader("AnioProceso") = anio_

                Me.ePoliza_Dataset.HeaderTable.Rows.Add(rowHeader)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Adds the exchange gain/loss row for one invoice. A positive amount is a credit and a
        ''' negative amount is a credit below zero. On cancellation the amount moves to the debit
        ''' side.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_UtilidadPerdidaCambiaria(ByVal CveCtaContableUtilidadPerdidaCambiaria As String, ByVal NumFactura As Integer, ByVal CantidadUtilidadPerdida As Double, ByVal NumFacturaEncPol As Integer, ByVal SerieFactura As String, Optional EsCancelacion As Boolean = False) As Boolean
            Try
                Dim rowHeader As DataRow
                rowHeader = Me.ePoliza_Dataset.HeaderTable.NewRow
                rowHeader("CveBusqueda1") = "PAGO"
                rowHeader("CveBusqueda2") = "PAGO"

                If EsCancelacion Then
                    rowHeader("CveBusqueda1") = "CAN"
                    rowHeader("CveBusqueda2") = "CAN"
                End If

                rowHeader("Estatus") = "P"
                ' The caller passes CveCtaUtilidadPerdidaDolares, which validation requires
                ' whenever a foreign-currency invoice is paid in MXN.
                rowHeader("CveCtaContable") = CveCtaContableUtilidadPerdidaCambiaria
                rowHeader("CveDepartamento") = "50"
                rowHeader("EstatusDet") = 0
                rowHeader("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableUtilidadPerdidaCambiaria)
                rowHeader("ReferenciaMovto") = "UTILIDAD/PERDIDA CAMBIARIA PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura
                If EsCancelacion Then
                    rowHeader("ReferenciaMovto") = "CANC PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura
                End If

                rowHeader("FechaPoliza") = fechaPoliza_
                If EsCancelacion Then
                    rowHeader("FechaPoliza") = Now.Date
                End If
                rowHeader("FechaMovto") = Now
                rowHeader("FolioPoliza") = Me.nextFolio
                rowHeader("NumPoliza") = NumFacturaEncPol
                rowHeader("IdCapturaContable") = Me.idCaptura_PolizaCxC
                rowHeader("NumMovimiento") = 1


                ' Example: a gain of 100 gives Credito 100. On cancellation the same row gives
                ' Cargo 100 and Credito 0.
                rowHeader("Cargo") = 0
                rowHeader("Credito") = CantidadUtilidadPerdida
                If EsCancelacion Then
                    rowHeader("Cargo") = CantidadUtilidadPerdida
                    rowHeader("Credito") = 0
                End If

                rowHeader("NumReferencia") = NumFactura
                rowHeader("SerieReferencia") = SerieFactura
                rowHeader("TipoMovimiento") = "P"
                rowHeader("ReferPoliza") = ""
                Dim mesInt_ As Integer = Month(fechaPoliza_)
                Dim anio_ As Integer = Year(fechaPoliza_)
                rowHeader("MesProceso") = mesInt_
                rowHeader("AnioProceso") = anio_

                Me.ePoliza_Dataset.HeaderTable.Rows.Add(rowHeader)
            Catch ex As Exception
                Throw ex
            End Try
        End Function


        ''' <summary>
        ''' Adds the accrued-income debit for one invoice concept. On cancellation it becomes a
        ''' credit. The account and department come from the concept's product, and the date comes
        ''' from the invoice.
        ''' </summary>
        Private Sub InsertaPagoFacturaCxC_CargoIngresoDevengado(ByVal StatusFactura As String, ByVal cantidadPartida As Double, ByVal rowFactura As DataRow, ByVal rowConcepto As DataRow, ByVal nextPolizaFolio As Integer, ByVal numMovto As Integer, ByVal NumFacturaEncPol As Integer)
            Try
                Dim clave_Producto As String = rowConcepto("ClaveProducto")
                Dim rowProducto As DataRow()
                ' The product is read again here, so a catalog change made after validation would
                ' be picked up at this point.
                rowProducto = CLS_ContabilizaDalvatixDAL.obtenProducto(clave_Producto)
                Dim CveCtaContableIngresoDevengado As String = rowProducto(0)("CveCtaContable").ToString.Trim
                Dim CveDeptoContable As String = rowProducto(0)("CveDeptoContable").ToString.Trim

                Dim rowHeader As DataRow
                rowHeader = Me.ePoliza_Dataset.HeaderTable.NewRow
                rowHeader("CveBusqueda1") = "PAGO"
                rowHeader("CveBusqueda2") = "PAGO"

                If StatusFactura = "C" Then
                    rowHeader("CveBusqueda1") = "CAN"
                    rowHeader("CveBusqueda2") = "CAN"
                End If

                rowHeader("Estatus") = "P"
                rowHeader("CveCtaContable") = CveCtaContableIngresoDevengado
                ' The department comes from the product catalog, while the bank, client and IVA
                ' rows use a fixed "50".
                rowHeader("CveDepartamento") = CveDeptoContable
                rowHeader("EstatusDet") = 0
                rowHeader("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableIngresoDevengado)

                ' The description joins invoice series, folio number, product key and product
                ' description, and is passed to Funciones.StringLimit with 150.
                rowHeader("ReferenciaMovto") = Funciones.StringLimit("FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & clave_Producto & "/" & rowProducto(0)("Descripcion").ToString.Trim, 150, Nothing)
                If StatusFactura = "C" Then
                    rowHeader("ReferenciaMovto") = Funciones.StringLimit("CANCELA FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & clave_Producto & "/" & rowProducto(0)("Descripcion").ToString.Trim, 150, Nothing)
                End If

                ' The row date is the invoice date, or CancelledOn for a cancellation, rather than
                ' the payment date.
                rowHeader("FechaPoliza") = rowFactura("InvoiceDate")
                If StatusFactura = "C" Then
                    rowHeader("FechaPoliza") = rowFactura("CancelledOn")
                End If
                rowHeader("FechaMovto") = Now
                rowHeader("FolioPoliza") = nextPolizaFolio
                rowHeader("NumPoliza") = NumFacturaEncPol
                rowHeader("IdCapturaContable") = Me.idCaptura_PolizaCxC
                ' The caller numbers each concept from 8 upward, and this debit shares its number
                ' with the matching collected-income credit.
                rowHeader("NumMovimiento") = numMovto


                ' The amount is the concept's Importe times the paid percentage, already rounded
                ' by the caller.
                rowHeader("Cargo") = cantidadPartida
                rowHeader("Credito") = 0
                If StatusFactura = "C" Then
                    rowHeader("Cargo") = 0
                    rowHeader("Credito") = cantidadPartida
                End If

                rowHeader("NumReferencia") = 0
                rowHeader("ReferPoliza") = ""
                ' The period columns follow the payment date even though FechaPoliza follows the
                ' invoice.
                Dim mesInt_ As Integer = Month(fechaPoliza_)
                Dim anio_ As Integer = Year(fechaPoliza_)
                rowHeader("MesProceso") = mesInt_
                rowHeader("AnioProceso") = anio_

                Me.ePoliza_Dataset.HeaderTable.Rows.Add(rowHeader)
            Catch ex As Exception
                Throw ex
            End Try

        End Sub

        ''' <summary>
        ''' Adds the collected-income credit for one invoice concept. On cancellation it becomes a
        ''' debit. It mirrors the accrued-income row with the same amount, description, date and
        ''' movement number.
        ''' </summary>
        Private Sub InsertaPagoFacturaCxC_CreditoIngresoCobrado(ByVal StatusFactura As String, ByVal cantidadPartida As Double, ByVal rowFactura As DataRow, ByVal rowConcepto As DataRow, ByVal nextPolizaFolio As Integer, ByVal numMovto As Integer, ByVal NumFacturaEncPol As Integer)
            Try
                Dim clave_Producto As String = rowConcepto("ClaveProducto")
                Dim rowProducto As DataRow()
                rowProducto = CLS_ContabilizaDalvatixDAL.obtenProducto(clave_Producto)
                ' CveCtaEfectivam is the collected-income account that validation required for
                ' every non-excluded product.
                Dim CveCtaContableIngresoCobrado As String = rowProducto(0)("CveCtaEfectivam").ToString.Trim
                Dim CveDeptoContable As String = rowProducto(0)("CveDeptoContable").ToString.Trim


                Dim rowHeader As DataRow
                rowHeader = Me.ePoliza_Dataset.HeaderTable.NewRow
                rowHeader("CveBusqueda1") = "PAGO"
                rowHeader("CveBusqueda2") = "PAGO"

                If StatusFactura = "C" Then
                    rowHeader("CveBusqueda1") = "CAN"
                    rowHeader("CveBusqueda2") = "CAN"
                End If

                rowHeader("Estatus") = "P"
                ' Changing this account without the one in the accrued-income row leaves the two
                ' income rows of the concept on different accounts.
                rowHeader("CveCtaContable") = CveCtaContableIngresoCobrado
                rowHeader("CveDepartamento") = CveDeptoContable
                rowHeader("EstatusDet") = 0
                rowHeader("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableIngresoCobrado)


                rowHeader("ReferenciaMovto") = Funciones.StringLimit("FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & clave_Producto & "/" & rowProducto(0)("Descripcion").ToString.Trim, 150, Nothing)
                If StatusFactura = "C" Then
                    rowHeader("ReferenciaMovto") = Funciones.StringLimit("CANCELA FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & clave_Producto & "/" & rowProducto(0)("Descripcion").ToString.Trim, 150, Nothing)
                End If

                ' The dates match the accrued-income row, so both sides of a concept land on the
                ' same day.
                rowHeader("FechaPoliza") = rowFactura("InvoiceDate")
                If StatusFactura = "C" Then
                    rowHeader("FechaPoliza") = rowFactura("CancelledOn")
                End If
                rowHeader("FechaMovto") = Now
                rowHeader("FolioPoliza") = nextPolizaFolio
                rowHeader("NumPoliza") = NumFacturaEncPol
                rowHeader("IdCapturaContable") = Me.idCaptura_PolizaCxC
                rowHeader("NumMovimiento") = numMovto

                rowHeader("Cargo") = 0
                ' This is the opposite side of the accrued-income row: the same amount on the
                ' credit side.
                rowHeader("Credito") = cantidadPartida
                If StatusFactura = "C" Then
                    rowHeader("Cargo") = cantidadPartida
                    rowHeader("Credito") = 0
                End If

                rowHeader("NumReferencia") = 0
                rowHeader("ReferPoliza") = ""
                ' As in the debit row, MesProceso and AnioProceso come from the payment date.
                Dim mesInt_ As Integer = Month(fechaPoliza_)
                Dim anio_ As Integer = Year(fechaPoliza_)
                rowHeader("MesProceso") = mesInt_
                rowHeader("AnioProceso") = anio_

                Me.ePoliza_Dataset.HeaderTable.Rows.Add(rowHeader)
            Catch ex As Exception
                Throw ex
            End Try

        End Sub

        ''' <summary>
        ''' Adds a debit, or a credit on cancellation, to a bridge account, in the given currency
        ''' and parity. NumFacturaEncPol is typed as String, as in the bank row.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_CuentaPuente(ByVal CveCtaPuente_Complementaria As String, ByVal MontoCantidadCuentaPuente As Double, ByVal NumFacturaEncPol As String, EsCancelacion As Boolean, ByVal Moneda As String, ByVal Paridad As Double) As Boolean
            Try
                Dim rowHeader As DataRow
                rowHeader = Me.ePoliza_Dataset.HeaderTable.NewRow
                rowHeader("CveBusqueda1") = "PAGO"
                rowHeader("CveBusqueda2") = "PAGO"

                If EsCancelacion Then
                    rowHeader("CveBusqueda1") = "CAN"
                    rowHeader("CveBusqueda2") = "CAN"
                End If

                rowHeader("Estatus") = "P"

                ' This row is built like the bank debit and differs in its account and
                ' description.
                rowHeader("CveCtaContable") = CveCtaPuente_Complementaria
                rowHeader("CveDepartamento") = "50"
                rowHeader("EstatusDet") = 0
                rowHeader("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaPuente_Complementaria)
                rowHeader("ReferenciaMovto") = "PAGO DE CLIENTE CXC PUENTE"
                If EsCancelacion Then
                    rowHeader("ReferenciaMovto") = "CANC PAGO DE CLIENTE CXC PUENTE"
                End If
                rowHeader("FechaPoliza") = fechaPoliza_
                If EsCancelacion Then
                    rowHeader("FechaPoliza") = Now.Date
                End If
                rowHeader("FechaMovto") = Now
                rowHeader("FolioPoliza") = Me.nextFolio
                rowHeader("NumPoliza") = NumFacturaEncPol
                rowHeader("IdCapturaContable") = Me.idCaptura_PolizaCxC
                rowHeader("NumMovimiento") = 1

                ' Moneda and Paridad are set from the arguments, the same as in the bank and
                ' client rows.
                rowHeader("Moneda") = Moneda
                rowHeader("Paridad") = Paridad

                rowHeader("Cargo") = MontoCantidadCuentaPuente
                rowHeader("Credito") = 0
                If EsCancelacion Then
                    rowHeader("Cargo") = 0
                    rowHeader("Credito") = MontoCantidadCuentaPuente
                End If

                rowHeader("NumReferencia") = 0
                rowHeader("ReferPoliza") = ""
                Dim mesInt_ As Integer = Month(fechaPoliza_)
                Dim anio_ As Integer = Year(fechaPoliza_)
                rowHeader("MesProceso") = mesInt_
                rowHeader("AnioProceso") = anio_

                Me.ePoliza_Dataset.HeaderTable.Rows.Add(rowHeader)


            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Obtiene el Id de captura configurado para las pólizas de CxC.
        ''' </summary>
        Private Sub obtenIdCapturaDePoliza()
            ' Looks up the CxC capture configuration and copies its Id to idCaptura_PolizaCxC.
            ' When nothing is found, the field keeps its earlier value, which is 0 on a new
            ' instance.
            Try
                Dim clsIdCaptura As New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_PolicyConfigInfo
                ''- Obtener la clave de Captura de la Poliza de CxC
                Dim idCapturaPolizaBal As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza")
                ' The key "PolizaCxC" picks the CxC capture configuration used for payment
                ' entries.
                clsIdCaptura = idCapturaPolizaBal.GetCapturaPolizaCxC_CxP("PolizaCxC")
                ''- Validar clave de Captura
                If clsIdCaptura IsNot Nothing Then
                    Me.idCaptura_PolizaCxC = clsIdCaptura.Id
                End If

            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Returns an empty string when the date is in the process period or later, and an error
        ''' message when it is earlier.
        ''' </summary>
        Private Function validaMesAnioProceso(ByVal FechaPoliza As DateTime) As String
            Try
                Dim mesInt As Integer = Month(FechaPoliza)
                Dim anio As Integer = Year(FechaPoliza)

                ' A date in the same month and year as the process period passes at once.
                If mesInt <> MesProceso Or anio <> AnioProceso Then
                    ' And binds tighter than Or, so this reads (later month And same or later
                    ' year) Or later year. With process month 5, month 7 of the same year passes,
                    ' month 3 fails, and month 2 of the next year passes because the year is
                    ' greater.
                    If mesInt > MesProceso And anio >= AnioProceso Or anio > AnioProceso Then
                        ''- Fecha de Poliza mayor que mes y anio de Proceso.
                        Return ""
                    Else
                        ' The message shows the stored process month and year, so the user can see
                        ' which period the date must not fall before.
                        Return "Fecha de Póliza no debe ser Anterior al Periodo Mes y Anio Proceso del Sistema ( Mes: " & MesProceso & " y Anio: " & AnioProceso & " )."
                    End If
                Else
                    'No hay problema si lo que quieren es pasar una poliza del mismo mes del Proceso
                    Return ""
                End If

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Retorna el Id del Book de Facturas de Ingreso del Emisor
        ''' </summary>
        ''' <param name="serieFactura"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function obtenBookIdPreFactura(ByVal serieFactura As Object) As Integer
            ' Finds the active issuing book for a series in the eFact_Folios book's header table
            ' and returns its BookId. It returns 0 when the series has no active match.
            Try
                'Obtenemos el Id del book por ser un proceso interno del sistema
                'que requiere encontrar el siguiente folio
                Dim Ebook As Minetra.CoreFoundation.eBook.EntityObjects.CLS_BookInfo = New Minetra.CoreFoundation.eBook.BusinessLayer.CLS_Book().GetBook("eFact_Folios")
                ' Returns 0 when the eFact_Folios book is missing. Callers pass that 0 straight to
                ' obtenFacturaDalvatix.
                If Ebook Is Nothing Then
                    Return 0
                End If

                Dim dtBooks_res As DataTable = Nothing
                Dim sqlQuery As String = ""
                ' The table name comes from the book definition, and only the series value comes
                ' from the caller.
                sqlQuery = "SELECT BookId FROM " & Ebook.HeaderTableName
                sqlQuery &= " WHERE Series='" & Replace(CStr(serieFactura), "'", "''") & "'"
                ' OperationType 1, Active 1 and num_doc > 0 narrow the search to active records.
                ' If more than one record matches, the first row returned wins.
                sqlQuery &= " AND OperationType=1 AND Active = 1 AND num_doc > 0"
                dtBooks_res = SqlHelper.ExecuteDatatable(sqlQuery, CONFIG.SystemConnectionString)
                If dtBooks_res IsNot Nothing AndAlso dtBooks_res.Rows.Count > 0 Then
                    Dim bolIDxFactu As Integer = 0
                    ' The first column of the first row is the BookId, converted to Integer.
                    bolIDxFactu = dtBooks_res.Rows(0)(0)
                    Return bolIDxFactu
                End If

                ' 0 marks a series with no active book. The callers pass it on to the invoice
                ' lookup without checking it.
                Return 0

            Catch ex As Exception
                Throw ex
            End Try
        End Function

#End Region

    End Class


End Namespace
