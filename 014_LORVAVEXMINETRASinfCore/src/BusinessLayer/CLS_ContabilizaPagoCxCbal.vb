' Turns a customer payment against receivable invoices into journal-entry lines (ePoliza rows) and
' saves them under a new poliza folio. Each posting method runs the same preamble
' (obtenIdCapturaDePoliza, cargaVariableGlobales, validaMesAnioProceso, configuration load) and
' then calls private Inserta builders. These either append rows to the shared ePoliza_Dataset or
' return CLS_PolizaInfo objects, and the method ends with ePoliza_Dataset.Update or
' PolizaBAL.Save. The builders read fields set by that preamble (fechaPoliza_, nextFolio,
' idCaptura_PolizaCxC), so they must run after it within the same posting. Configuration flags add
' IVA, exchange-difference and order-account lines. GetFacturasPorCobrar_NoSaldadas separately
' lists a client account's still-open movements.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.SinfCore.DataLayer

Namespace BusinessLayer
''' <summary>
''' Instances keep per-posting state in private fields (folio, poliza date, capture id,
''' configuration, row buffer), so one instance should finish one posting call before starting
''' another. Each posting method reloads the capture id, the process period and the poliza date at
''' its start, and does not rely on values left by a previous call.
''' </summary>
Public Class CLS_ContabilizaPagoCxCbal

    ''' <summary>
    ''' Passed to the configuration, folio and project-variable helpers and to each new
    ''' ePoliza_Dataset. GetFacturasPorCobrar_NoSaldadas ignores it and reads the global system
    ''' connection string directly.
    ''' </summary>
    Private m_ConnectionString As String
    ''' <summary>
    ''' Used only as the third argument to obtenSiguienteFolioPoliza when a folio is requested. The
    ''' IdCapturaContable column of every generated row takes idCaptura_PolizaCxC instead, so the
    ''' two ids can differ and setting this property does not change what the rows carry.
    ''' </summary>
    Private m_idCapturaContable As Integer

    Public Property ConnectionString() As String
        Get
            Return m_ConnectionString
        End Get
        Set(ByVal Value As String)
            m_ConnectionString = Value
        End Set
    End Property

    Public Property idCapturaContable() As Integer
        Get
            Return m_idCapturaContable
        End Get
        Set(ByVal Value As Integer)
            m_idCapturaContable = Value
        End Set
    End Property

    ''' <summary>
    ''' When True, the DataTable row builders (except the ten-argument exchange-difference one)
    ''' stamp both FechaMovto and FechaPoliza with fechaPoliza_, which replaces today's date even on
    ''' cancellations. In that case validaMesAnioProceso also accepts dates before the process
    ''' period. The CLS_PolizaInfo builders used by the list overload never read it.
    ''' </summary>
    Public Property FechaContabilizacionLORVAVEX As Boolean = False

    ''' <summary>
    ''' Takes the global system connection string when the global configuration exists and has a
    ''' non-empty one. Otherwise ConnectionString stays Nothing until the caller assigns it, and
    ''' every helper created later receives that value.
    ''' </summary>
    Public Sub New()
        If Not PROCNASA.GLOBAL.CONFIG Is Nothing AndAlso Not String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
            Me.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString.ToString
        End If
    End Sub

#Region "Variables Globales"

    ''' <summary>
    ''' Reloaded from CLS_ConfigGralBAL near the start of each posting method. Its flags, compared
    ''' against "S", decide which optional lines are written, and its account keys fill those lines.
    ''' The UUID overload reads a local copy and leaves this field as it was.
    ''' </summary>
    Private ConfigGralInfo As EntityObjects.Sinf.CLS_GeneralConfigInfo
    ''' <summary>
    ''' Buffer of new ePoliza rows. Each DataTable-based posting method replaces it with an empty
    ''' dataset, the builders append to its HeaderTable, and a single Update writes them at the end.
    ''' On a new instance the field is Nothing, so a DataTable builder can only run after a posting
    ''' method has created the dataset.
    ''' </summary>
    Private ePoliza_Dataset As BusinessLayer.CLS_BookDataset
    ''' <summary>
    ''' Id of the "PolizaCxC" capture configuration, copied into IdCapturaContable on every row. It
    ''' starts at 0 and keeps its previous value when the lookup returns Nothing.
    ''' </summary>
    Private idCaptura_PolizaCxC As Integer = 0
    ''' <summary>
    ''' Folio obtained from obtenSiguienteFolioPoliza for the poliza being built. Every builder
    ''' copies it into FolioPoliza, and the DataTable posting methods return it.
    ''' </summary>
    Private nextFolio As Integer = 0
    ''' <summary>
    ''' Both period fields default to the current month and year when the instance is created.
    ''' cargaVariableGlobales then overwrites them with the stored process period before any date is
    ''' validated.
    ''' </summary>
    Private MesProceso As Integer = Now.Month
    Private AnioProceso As Integer = Now.Year
    Private Const ProgramName As String = "Polizas"
    Private Const SectionName As String = "Polizas"
    ''' <summary>
    ''' Used only by the list-based ContabilizaPagoCxC overload to save CLS_PolizaInfo entries. The
    ''' DataTable paths save through ePoliza_Dataset instead.
    ''' </summary>
    Private PolizaBAL As BusinessLayer.DefaultBooks.CLS_PolizaBAL = New BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza")
    ''' <summary>
    ''' Compared with the configuration's CxCContabilizaCtasOrden value. Only a value equal to "S"
    ''' triggers the order-account block of the posting methods.
    ''' </summary>
    Private CxCContabilizaOrdenPoliza As String = "S"
    ''' <summary>
    ''' Poliza date of the current posting, set only after validation succeeds. The builders derive
    ''' FechaPoliza, MesProceso and AnioProceso from it.
    ''' </summary>
    Private fechaPoliza_ As Date
    Private dtID_CaptCont As DataTable

    ''' <summary>
    ''' Reads the MesProceso and AnioProceso project variables under the "Polizas" program and
    ''' section and stores their NumeroValue in the period fields. It must run before
    ''' validaMesAnioProceso, which compares the poliza date against these fields. Any exception
    ''' from the lookups propagates, so the posting stops before a folio is requested or a row is
    ''' built.
    ''' </summary>
    Private Sub cargaVariableGlobales()
        Try
            Dim Proj As New BusinessLayer.InternalBooks.CLS_ProjectVariableBAL
            Proj.ConnectionString = Me.ConnectionString
            Dim VarInfo As EntityObjects.InternalBooks.CLS_ProjectVariableInfo
            VarInfo = Proj.GetProjectVariable(ProgramName, SectionName, "MesProceso")
            MesProceso = VarInfo.NumeroValue

            VarInfo = Proj.GetProjectVariable(ProgramName, SectionName, "AnioProceso")
            AnioProceso = VarInfo.NumeroValue
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region


#Region "Metodo para Pagos  NO Saldadas"

    ''' <summary>
    ''' Returns the ePoliza movements of one client account that still carry an open balance. The
    ''' SQL selects the account's document rows (num_Doc &gt; 0), and the database function
    ''' FNT_SEMAFOROSALDOCXCFACTURA computes SALDO_PENDIENTE per account and reference. The
    ''' filtering on that balance then happens in memory. The result has the query's columns and is
    ''' empty when no row qualifies.
    ''' </summary>
    Public Function GetFacturasPorCobrar_NoSaldadas(ByVal cxcCuentaCliente As String) As DataTable
        Try

            Dim strSql As String = ""

            strSql = "SELECT numReferencia, Cargo, Credito,idCapturaContable,"
            ' FechaDcto uses the document date for charge rows (Cargo > 0) and the poliza date for
            ' all others. Both are formatted with SQL Server style 106, which gives day,
            ' abbreviated month and year.
            strSql += " CASE WHEN Cargo > 0 THEN convert(varchar,FechaDocumento,106) ELSE convert(varchar,FechaPoliza,106) END AS FechaDcto,"
            ' Rows whose Moneda is 'USD' get a visible **USD** prefix on ReferenciaMovto. A NULL
            ' Moneda does not satisfy the comparison, so those rows get no prefix.
            strSql += " CASE WHEN Moneda='USD' THEN '**USD** ' ELSE '' END + ReferenciaMovto AS ReferenciaMovto, "
            strSql += " CveCtaContable, NumPoliza, FechaDocumento,"
            strSql += " DBO.FNT_SEMAFOROSALDOCXCFACTURA(CVECTACONTABLE, NumReferencia) AS SALDO_PENDIENTE"
            strSql += " ,isnull(SerieReferencia,'') as SerieReferencia"
            ' A missing currency defaults to MXN and a missing rate to 1 in the result, so callers
            ' can multiply by Paridad without null checks.
            strSql += " ,ISNULL(Moneda,'MXN') as Moneda, ISNULL(Paridad,1) as Paridad"
            strSql += " FROM ePoliza"
            ' Single quotes in the account key are doubled, so that a key such as O'B stays inside
            ' one string literal.
            strSql += " WHERE(CveCtaContable = '" + Replace(cxcCuentaCliente, "'", "''") + "')"
            strSql += " And num_Doc > 0"
            strSql += " Order by numReferencia"

            ' Runs against the global system connection string, not Me.ConnectionString, so the
            ' property set on this instance has no effect on this query.
            Dim DtMovimientos As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSql, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            ' Clone copies only the columns, which gives an empty table with the same schema to
            ' receive the selected rows.
            Dim DtMovimientos_NO_Saldadas As DataTable = DtMovimientos.Clone()

            ' Balances within one unit either side of zero count as settled: a SALDO_PENDIENTE of
            ' 0.75 or -1 is dropped, while 1.5 or -3 is kept. Select also returns the rows sorted
            ' by numReferencia.
            Dim DatMovNOSaldadas As DataRow() = DtMovimientos.Select("SALDO_PENDIENTE > 1 OR SALDO_PENDIENTE < -1", "numReferencia")

            If Not DatMovNOSaldadas Is Nothing AndAlso DatMovNOSaldadas.Count > 0 Then
                For Each dr As DataRow In DatMovNOSaldadas
                    ' ImportRow copies each selected row with its values into the new table, and
                    ' the source rows stay in DtMovimientos.
                    DtMovimientos_NO_Saldadas.ImportRow(dr)
                Next
            End If

            Return DtMovimientos_NO_Saldadas

        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region "Metodo para Pagos Parciales"

    ''' <summary>
    ''' Posts one payment that may cover several invoices, given as rows of
    ''' eFacturasPagar_DataSet.HeaderTable, and returns the poliza folio. After the preamble it
    ''' fetches a folio and writes the bank charge. It then adds, per invoice row, a client credit
    ''' plus optional IVA and exchange-difference lines, then the optional order-account block, and
    ''' calls Update once. HeaderTable needs at least one row and the columns read below. Rows(0)
    ''' supplies the rate, the poliza number and the series.
    ''' </summary>
    Public Function ContabilizaPagoCxC(ByVal CveCtaCliente As String, ByVal MontoPagoTotal As Double, ByVal Moneda As String, ByVal CveCtaBanco As String, ByVal FechaPoliza As Date, ByVal eFacturasPagar_DataSet As BusinessLayer.CLS_BookDataset, Optional ByVal EsCancelacion As Boolean = False) As Integer
        Dim msg As String = ""
        ' Movement 1 belongs to the bank charge, so numbering of the later lines starts at 2. It
        ' grows by one for each client credit and each order-account line.
        Dim NumMovimiento As Integer = 2

        Try

            ' The order matters: the capture id and the process period are loaded before
            ' validation. fechaPoliza_ is set only after the date passes, so the builders never
            ' run with a rejected date.
            obtenIdCapturaDePoliza()
            cargaVariableGlobales()
            msg = validaMesAnioProceso(FechaPoliza)
            If msg <> "" Then
                Throw New Exception(msg)
            End If

            fechaPoliza_ = FechaPoliza
            Dim CtaConfigBal As New CLS_ConfigGralBAL
            CtaConfigBal.ConnectionString = Me.ConnectionString
            Me.ConfigGralInfo = CtaConfigBal.GetEntityObject()
            Dim pEquivMnLoc As Double = 0.0
            ' The rate comes from the first invoice row only and is applied to the whole payment.
            ' An empty Paridad becomes 0, which turns a non-MXN payment amount into 0 in the
            ' conversion below.
            If String.IsNullOrEmpty(eFacturasPagar_DataSet.HeaderTable.Rows(0)("Paridad").ToString.Trim) Then
                pEquivMnLoc = 0.0
            Else
                ' Paridad is converted implicitly to Double. A non-numeric value raises a cast
                ' error before any row is built.
                pEquivMnLoc = eFacturasPagar_DataSet.HeaderTable.Rows(0)("Paridad")
            End If
            '-------------------------------------------------
            'Se valida si la Configuración utiliza complementaria en las facturas que emitió en Dolares, pero que se pago en US con TC de DIARIO, es decir, la factura no era pesos sino dolares, por eso tiene complementaria.
            '-------------------------------------------------
            If Me.ConfigGralInfo.FacturasAPolizasDolaresAsientoComplementaria = "S" Then
                ' For a non-MXN payment with complementary entries enabled, both the complementary
                ' account and the gain/loss account must be configured before any row is written.
                ' An empty value for either aborts the posting with a message.
                If String.Compare(Moneda, "MXN", True) <> 0 Then
                    If Me.ConfigGralInfo.CveCtaDolaresComplementariaClientes = "" Then
                        msg = "La Factura tiene Moneda Dólares, y se configuró asiento contable pero Cuenta Complementaria no está en el book 'eConfigGral'"
                        Throw New Exception(msg)
                    End If
                    If Me.ConfigGralInfo.CveCtaUtilidadPerdidaDolares = "" Then
                        msg = "La Factura tiene Moneda Dólares, y se configuró asiento contable pero Cuenta Utilidad/Perdida no está en el book 'eConfigGral'"
                        Throw New Exception(msg)
                    End If
                End If
            End If
            '-----------------------------------------------------
            ePoliza_Dataset = New BusinessLayer.CLS_BookDataset("ePoliza", "1 > 2", , Me.ConnectionString)

            Dim ImportaPolizaBal As New CLS_ImportaPolizaBAL
            ImportaPolizaBal.ConnectionString = Me.ConnectionString
            ' The folio is requested for the year and month of FechaPoliza. A result of 0 aborts
            ' before anything is added to the dataset.
            nextFolio = ImportaPolizaBal.obtenSiguienteFolioPoliza(Year(FechaPoliza), Month(FechaPoliza), Me.idCapturaContable)
            If nextFolio = 0 Then Throw New Exception("No se pudo obtener siguiente Folio de Póliza a utilizar")

            ' The first invoice's number becomes NumPoliza on every line of this poliza. It is
            ' assigned to a String without a DBNull check, so the first row must carry a
            ' NumReferencia.
            Dim NumFactura As String = eFacturasPagar_DataSet.HeaderTable.Rows(0)("NumReferencia")
            Dim SerieFactura As String = eFacturasPagar_DataSet.HeaderTable.Rows(0)("SerieReferencia").ToString.Trim
            Dim ContaAldeviaObj As New CLS_ContabilizaPagoCxC_ALDEVIAbal
            Dim strDepartamentoContCop As String = ""
            Dim strClaveConceptoSerCop As String = ""
            Dim strCopaConceptoSer As String = ""
            Dim strCopaDepartamento As String = ""

            ' The concept and department lookup runs only when the dataset has a CopaConceptoSer
            ' column and ProcesoAldevia returns True.
            If eFacturasPagar_DataSet.HeaderTable.Columns.Contains("CopaConceptoSer") Then
                'Caso Particular ALDEVIA
                If ProcesoAldevia() Then
                    ' The first invoice's department and service are looked up here. An empty
                    ' department, or a service that is empty or ".", falls back to a per-series
                    ' default. These values go on the bank charge and also seed
                    ' strCopaConceptoSer, which the order-account lines use later.
                    ContaAldeviaObj.obtenInfoFACTURA(SerieFactura, NumFactura)
                    strDepartamentoContCop = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoContableCOPA(ContaAldeviaObj._DepartamentoFactura)
                    If strDepartamentoContCop.ToString.Trim = "" Then strDepartamentoContCop = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoVacioCOPA(SerieFactura)

                    strCopaDepartamento = strDepartamentoContCop
                    strClaveConceptoSerCop = ContaAldeviaObj._ServicioFactura
                    If strClaveConceptoSerCop.ToString.Trim = "" Or strClaveConceptoSerCop.ToString.Trim = "." Then strClaveConceptoSerCop = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenServicioVacioCOPA(SerieFactura)
                    strCopaConceptoSer = strClaveConceptoSerCop

                End If
            End If

            If String.Compare(Moneda, "MXN", True) <> 0 Then
                ' The payment is converted to local currency with the first row's Paridad: 100
                ' paid in USD at 17.5 becomes 1750. An MXN payment is left as is, and the
                ' comparison ignores case, so "mxn" also counts as local.
                MontoPagoTotal = MontoPagoTotal * pEquivMnLoc
            End If

            'Cargo BANCO
            Call InsertaPagoFacturaCxC_CargoBANCO(CveCtaBanco, MontoPagoTotal, NumFactura, EsCancelacion, strClaveConceptoSerCop, strDepartamentoContCop)
            ' Starting amount for the complementary-line calculation. The first non-MXN row in
            ' that branch consumes it and sets it to 0, so later rows compute their difference
            ' from 0.
            Dim MontoPagoRestante As Double = MontoPagoTotal

            'Crédito CLIENTE
            For Each drCxCNotas As DataRow In eFacturasPagar_DataSet.HeaderTable.Rows
                ' SerieReferencia and NumReferencia are converted straight to String, so both must
                ' be non-null in every row.
                Dim SerieReferencia As String = drCxCNotas("SerieReferencia")
                Dim NumReferencia As String = drCxCNotas("NumReferencia")
                ' A DBNull credit counts as 0. IIf evaluates both of its branches, so the Credito
                ' column is read in either case.
                Dim Acredito As Double = IIf(IsDBNull(drCxCNotas("Credito")), 0, drCxCNotas("Credito"))

                Dim Moneda__ = drCxCNotas("Moneda").ToString.Trim()
                ' MontoXML is read without a DBNull check, so every row needs a value there, even
                ' for MXN invoices.
                Dim MontoDolaresEnXML As Decimal = drCxCNotas("MontoXML")
                Dim MontoDolResta As Decimal = CType(Acredito, Decimal)
                If Not String.IsNullOrEmpty(Moneda__) Then
                    If String.Compare(Moneda__, "MXN", True) <> 0 Then
                        ' Non-MXN credits are converted with the row's MontoXML, not with the
                        ' payment's Paridad: a credit of 100 with MontoXML 17 becomes 1700. An
                        ' empty Moneda leaves the credit unconverted.
                        MontoDolResta = MontoDolResta * MontoDolaresEnXML
                    End If
                End If
                'Caso Particular ALDEVIA
                If eFacturasPagar_DataSet.HeaderTable.Columns.Contains("CopaConceptoSer") Then
                    If ProcesoAldevia() Then
                        ' The per-row lookup repeats the first invoice's logic for this row's
                        ' series and number. It overwrites the department and the service passed
                        ' to this row's client credit, while strCopaConceptoSer keeps the first
                        ' invoice's value.
                        ContaAldeviaObj.obtenInfoFACTURA(SerieReferencia, NumReferencia)
                        strDepartamentoContCop = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoContableCOPA(ContaAldeviaObj._DepartamentoFactura)
                        If strDepartamentoContCop.ToString.Trim = "" Then strDepartamentoContCop = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoVacioCOPA(SerieReferencia)

                        strClaveConceptoSerCop = ContaAldeviaObj._ServicioFactura
                        If strClaveConceptoSerCop.ToString.Trim = "" Or strClaveConceptoSerCop.ToString.Trim = "." Then strClaveConceptoSerCop = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenServicioVacioCOPA(SerieReferencia)

                    End If
                End If
                ' The client credit takes the current movement number. The counter is advanced
                ' right after, so the next row and the order-account block continue the sequence.
                InsertaPagoFacturaCxC_CreditoCLIENTE(drCxCNotas("UUIDxml").ToString.Trim, drCxCNotas("CveCtaContable").ToString.Trim, NumReferencia, CDbl(MontoDolResta), NumFactura, SerieReferencia, Moneda__, pEquivMnLoc, EsCancelacion, strClaveConceptoSerCop, strDepartamentoContCop, NumMovimiento)
                NumMovimiento = NumMovimiento + 1


                If Me.ConfigGralInfo.AfectaIVAenChequesCxP = "S" Then
                    Dim MontoIVAxTrasladar As Double = 0

                    If MontoIVAxTrasladar > 0 Then
                        Call InsertaPagoFacturaCxC_CargoIVAxTrasladar(CveCtaCliente, NumReferencia, MontoIVAxTrasladar, Me.ConfigGralInfo.CveCtaIva16, NumFactura, EsCancelacion)
                        Call InsertaPagoFacturaCxC_CreditoIVAtrasladado(CveCtaCliente, NumReferencia, MontoIVAxTrasladar, Me.ConfigGralInfo.CveCtaIvaTrasladado16, NumFactura, , EsCancelacion)
                    End If
                End If

                If Me.ConfigGralInfo.AfectaIVAenPagosCxC = "S" Then
                    Dim negocio As New CLS_ContabilizaDalvatixDAL

                    Dim dImporteFacturaMonLocal As Double = 0
                    ' IVA on the payment is the invoice's IVA scaled by the share paid. With an
                    ' invoice total of 1160, IVA of 160 and a row credit of 580, the ratio is 580
                    ' / 1160 = 0.5, which gives 80 of IVA. The code takes dImporteFacturaMonLocal,
                    ' after the ObtenIvaFactura call, as the invoice total.
                    Dim MontoIvaPorcentaje As Double = negocio.ObtenIvaFactura(SerieReferencia, NumReferencia, dImporteFacturaMonLocal)
                    Dim IvaPorcentajeDivision As Double = CDbl(MontoDolResta) / dImporteFacturaMonLocal
                    Dim MontoIVAxTrasladar As Double = MontoIvaPorcentaje * IvaPorcentajeDivision

                    ' No IVA lines are written when the computed amount is 0 or negative.
                    ' Otherwise the pair charges CveCtaIva16 and credits CveCtaIvaTrasladado16 for
                    ' the same amount.
                    If MontoIVAxTrasladar > 0 Then
                        Call InsertaPagoFacturaCxC_CargoIVAxTrasladar(CveCtaCliente, NumReferencia, MontoIVAxTrasladar, Me.ConfigGralInfo.CveCtaIva16, NumFactura, EsCancelacion)
                        Call InsertaPagoFacturaCxC_CreditoIVAtrasladado(CveCtaCliente, NumReferencia, MontoIVAxTrasladar, Me.ConfigGralInfo.CveCtaIvaTrasladado16, NumFactura, SerieReferencia, EsCancelacion)
                    End If
                End If

                ' Exactly one exchange treatment applies per row. It is the complementary pair
                ' when FacturasAPolizasDolaresAsientoComplementaria is "S", and otherwise the
                ' gain/loss check in the Else branch.
                If Me.ConfigGralInfo.FacturasAPolizasDolaresAsientoComplementaria = "S" Then
                    If Not String.IsNullOrEmpty(Moneda__) Then
                        ' This branch tests the payment currency Moneda, while the outer check
                        ' only requires the row's Moneda__ to be non-empty.
                        If String.Compare(Moneda, "MXN", True) <> 0 Then
                            'Llenar Diferencia (para liquidar complementaria en dólares) - EN DÓLARES
                            Dim Diferencia As Double = MontoPagoRestante - CDbl(MontoDolResta) - (CDbl(MontoDolResta) * (pEquivMnLoc - CDbl(MontoDolaresEnXML)))
                            MontoPagoRestante = 0 ' the complementary line takes up what is left of the payment
                            ' Worked case: remaining 1750, row credit 1700, Paridad 17.5 and
                            ' MontoXML 17 give 1750 - 1700 - 1700 × 0.5 = -800 for the
                            ' complementary line. The gain/loss line below gets 1700 × 0.5 = 850.
                            Call InsertaPagoFacturaCxC_ComplementariaDolares(Me.ConfigGralInfo.CveCtaDolaresComplementariaClientes, NumReferencia, Diferencia, NumFactura, SerieReferencia, EsCancelacion)
                            'Diferencia de Utilidad Perdida
                            'Aquí se obtiene el Tipo de Cambio (Diario o de la Fecha de Pago) y se compara contra el de la Factura Original
                            Dim UtilidadPerdida As Double = CDbl(MontoDolResta) * (pEquivMnLoc - CDbl(MontoDolaresEnXML))
                            ' The six-argument overload credits the whole signed amount to the
                            ' single configured gain/loss account, so a negative difference is
                            ' stored as a negative credit.
                            Call InsertaPagoFacturaCxC_UtilidadPerdidaCambiaria(Me.ConfigGralInfo.CveCtaUtilidadPerdidaDolares, NumReferencia, UtilidadPerdida, NumFactura, SerieReferencia, EsCancelacion)
                        End If
                    End If
                Else
                    If Not String.IsNullOrEmpty(Moneda__) Then
                        If String.Compare(Moneda__, "MXN", True) <> 0 Then
                            ' Without complementary entries, an exchange difference is booked only
                            ' when the payment rate and the row's MontoXML differ by more than
                            ' 0.05. For example, 17.5 against 17 qualifies, while 17.02 against 17
                            ' does not.
                            If Math.Abs(pEquivMnLoc - CDbl(MontoDolaresEnXML)) > 0.05 Then
                                'Aquí se obtiene el Tipo de Cambio (Diario o de la Fecha de Pago) y se compara contra el de la Factura Original
                                Dim MontoDolaresXTC As Decimal = CDec(Acredito * pEquivMnLoc)
                                ' PerdidaUtil is the credit at the payment rate minus the credit
                                ' at the invoice rate: 100 × 17.5 - 100 × 17 = 50, a gain. The
                                ' ten-argument builder picks the gain or the loss account from the
                                ' sign.
                                Dim PerdidaUtil As Decimal = MontoDolaresXTC - MontoDolResta
                                Call InsertaPagoFacturaCxC_UtilidadPerdidaCambiaria(Me.ConfigGralInfo.CveCtaUtilidadUSD, Me.ConfigGralInfo.CveCtaPerdidaUSD, NumReferencia, PerdidaUtil, NumFactura, SerieReferencia, Moneda__, pEquivMnLoc, drCxCNotas("UUIDxml").ToString.Trim, EsCancelacion)
                            End If
                        End If
                    End If
                End If
            Next

            'Caso Particular, Genera Póliza CTA Orden del Devengar y Reversión en CxC
            If Me.ConfigGralInfo.CxCContabilizaCtasOrden = CxCContabilizaOrdenPoliza Then
                ' When CxCContabilizaCtasOrden equals "S", this block adds lines in the following
                ' order. First a charge to CtaDevengarOrden for the full converted payment, then
                ' one ingress credit per invoice concept, then a charge to CtaBancoOrden and a
                ' credit to CtaClienteOrden. Each line gets its own movement number.
                With Me.ConfigGralInfo
                    ' If CtaDevengarOrden is DBNull the posting aborts before Update, so none of
                    ' the rows built so far are written.
                    If Not IsDBNull(.CtaDevengarOrden) Then

                        'Llenar Cargo Cta DEVENGAR
                        Call InsertaPagoFacturaCxC_CargoCtaDevengarOrden(.CtaDevengarOrden, MontoPagoTotal, NumFactura, SerieFactura, EsCancelacion, strCopaConceptoSer, NumMovimiento)
                        NumMovimiento = NumMovimiento + 1
                        'Llenar Cargo INGRESO ORDEN  (Sin Iva ni retenciones)
                        Dim CompBal As New BusinessLayer.Dalvatix.CLS_ComprobanteBAL
                        ' Both helper objects are created once per posting. ContabilizaDalvatixBal
                        ' is reloaded for each row with that row's OperBookId before the row's
                        ' concepts are read.
                        Dim ContabilizaDalvatixBal As New CLS_ContabilizaDalvatixBAL
                        For Each drCxCNotas As DataRow In eFacturasPagar_DataSet.HeaderTable.Rows
                            ' Every invoice row must carry both CveBusqueda1 and CveBusqueda2,
                            ' used as OperBookId and IdComprobante. A row missing either aborts
                            ' the whole posting.
                            If Not IsDBNull(drCxCNotas("CveBusqueda1")) And Not IsDBNull(drCxCNotas("CveBusqueda2")) Then
                                'llenar Crédito Ingreso ORDEN
                                Dim SerieFactura__ As String = drCxCNotas("SerieReferencia")
                                Dim NumFactura__ As String = drCxCNotas("NumReferencia")
                                Dim Acredito__ As Double = IIf(IsDBNull(drCxCNotas("Credito")), 0, drCxCNotas("Credito"))

                                Dim Moneda__ = drCxCNotas("Moneda").ToString.Trim()
                                Dim MontoDolaresEnXML__ As Decimal = drCxCNotas("MontoXML")
                                ' Both keys are converted to Integer, so non-numeric values in
                                ' these columns abort the posting with a cast error.
                                Dim OperBookId As Integer = drCxCNotas("CveBusqueda1")
                                Dim IdComprobante As Integer = drCxCNotas("CveBusqueda2")
                                Dim MontoDolResta__ As Decimal = CType(Acredito__, Decimal)
                                If Not String.IsNullOrEmpty(Moneda__) Then
                                    If String.Compare(Moneda__, "MXN", True) <> 0 Then
                                        ' Same conversion as the client credit above: Credito
                                        ' times MontoXML for non-MXN rows.
                                        MontoDolResta__ = MontoDolResta__ * MontoDolaresEnXML__
                                    End If
                                End If

                                ContabilizaDalvatixBal.cargaVariableGlobales(OperBookId)
                                ' Each concept line of the voucher receives the row's full
                                ' converted amount, not a share of it. Two concepts on a row of
                                ' 1000 produce two ingress credits of 1000, and a voucher without
                                ' concepts adds no ingress line.
                                Dim drConceptos As DataRow() = ContabilizaDalvatixBal.obtenConceptosFactura(IdComprobante)
                                If drConceptos IsNot Nothing AndAlso drConceptos.Length > 0 Then
                                    For Each drConcepto As DataRow In drConceptos
                                        If eFacturasPagar_DataSet.HeaderTable.Columns.Contains("CopaConceptoSer") Then
                                            ' When the header has a CopaConceptoSer column, the
                                            ' department and service come from the product key
                                            ' instead of the invoice. An empty department, or a
                                            ' key that is empty or ".", falls back to the series
                                            ' defaults. This path does not check ProcesoAldevia.
                                            Dim ClaveProducto As String = drConcepto("ClaveProducto").ToString.Trim
                                            ContaAldeviaObj.ObtenInfo_eProductCOPA(ClaveProducto)
                                            strDepartamentoContCop = ContaAldeviaObj.ObtenDepartamento_eProductCOPA(ClaveProducto)
                                            If strDepartamentoContCop.ToString.Trim = "" Then strDepartamentoContCop = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoVacioCOPA(SerieFactura__)
                                            strClaveConceptoSerCop = ClaveProducto
                                            If strClaveConceptoSerCop.ToString.Trim = "" Or strClaveConceptoSerCop.ToString.Trim = "." Then strClaveConceptoSerCop = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenServicioVacioCOPA(SerieFactura__)
                                        End If

                                        'Crédito CLIENTE/Ing x Cuota Adelanto 
                                        Call InsertaPagoFacturaCxC_CreditoIngresoORDEN(drCxCNotas("UUIDxml").ToString.Trim, drConcepto("ClaveProducto").ToString.Trim, NumFactura__, CDbl(MontoDolResta__), NumFactura, SerieFactura__, Moneda__, pEquivMnLoc, EsCancelacion, OperBookId, strClaveConceptoSerCop, strDepartamentoContCop, NumMovimiento)
                                        ' The counter moves once per concept line, so the bank and
                                        ' client order lines that follow take the next numbers
                                        ' after the last concept.
                                        NumMovimiento = NumMovimiento + 1
                                    Next
                                End If

                            Else
                                Throw New Exception("ContabilizaPagoCxC: No se logro capturar los ingresos a la poliza de la cuenta por devengar.")
                            End If
                        Next

                        'Llenar Cargo Cta BANCO  (Monto Total del Pago)
                        Call InsertaPagoFacturaCxC_CargoBANCO(.CtaBancoOrden, MontoPagoTotal, NumFactura, EsCancelacion, strCopaConceptoSer, , NumMovimiento)
                        ' The order bank charge and client credit use the full converted payment
                        ' and the first invoice's number. The client credit is written with an
                        ' empty UUID and currency.
                        NumMovimiento = NumMovimiento + 1
                        'Llenar Crédito CLIENTE (Monto Total del Pago)
                        Call InsertaPagoFacturaCxC_CreditoCLIENTE("", .CtaClienteOrden, NumFactura, MontoPagoTotal, NumFactura, SerieFactura, "", pEquivMnLoc, EsCancelacion, strCopaConceptoSer, , NumMovimiento)
                    Else
                        Throw New Exception("ContabilizaPagoCxC: No se encontró una cuenta por devengar, favor de declarar el la configuracion general del sinf.")
                    End If
                End With

            End If

            ' All rows built above are written in this single Update call. No ePoliza row of this
            ' posting is written before it, so an exception anywhere earlier leaves none of them
            ' saved.
            ePoliza_Dataset.Update()
            ' The returned folio is the one requested at the start, and every row written carries
            ' it.
            Return nextFolio

        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' List-based variant: builds CLS_PolizaInfo objects instead of DataTable rows and hands them
    ''' to PolizaBAL.Save, returning its string result. It neither requests a folio nor creates
    ''' ePoliza_Dataset. FolioPoliza on each entry therefore takes whatever nextFolio already holds
    ''' on this instance, which is 0 on a new one. Entries get the fixed movement numbers of the
    ''' entity builders, and no order-account lines are produced.
    ''' </summary>
    Public Function ContabilizaPagoCxC(ByVal CveCtaCliente As String, ByVal MontoPagoTotal As Double, ByVal Moneda As String, ByVal CveCtaBanco As String, ByVal FechaPoliza As Date, ByVal ListaPolizaDetalles As List(Of EntityObjects.DefaultBooks.CLS_PolizaInfo), Optional ByVal EsCancelacion As Boolean = False) As String
        Try
            Dim ListaPolPagoCxcFact_INFO As New List(Of EntityObjects.DefaultBooks.CLS_PolizaInfo)
            Dim msg As String = ""
            Dim pEquivMnLoc As Double = 0
            Dim NumFactura As String = ""
            obtenIdCapturaDePoliza()
            cargaVariableGlobales()
            msg = validaMesAnioProceso(FechaPoliza)
            If msg <> "" Then
                Throw New Exception(msg)
            End If
            fechaPoliza_ = FechaPoliza
            Dim CtaConfigBal As New CLS_ConfigGralBAL
            CtaConfigBal.ConnectionString = Me.ConnectionString
            Me.ConfigGralInfo = CtaConfigBal.GetEntityObject()

            'Agregar Cargo a Banco
            Dim MontoPagoOriginal As Double = MontoPagoTotal
            ' One bank charge is added per detail, each for the whole payment converted with that
            ' detail's Paridad. For example, 100 USD over details at 17 and 18 gives charges of
            ' 1700 and 1800. For an MXN payment, each detail gets the original amount unchanged.
            For Each PolizaFact_INFO As EntityObjects.DefaultBooks.CLS_PolizaInfo In ListaPolizaDetalles

                If String.IsNullOrEmpty(PolizaFact_INFO.Paridad.ToString.Trim) Then
                    pEquivMnLoc = 0.0
                Else
                    pEquivMnLoc = PolizaFact_INFO.Paridad
                End If
                '-------------------------------------------------
                'Se valida si la Configuración utiliza complementaria en las facturas que emitió en Dolares, pero que se pago en US con TC de DIARIO, es decir, la factura no era pesos sino dolares, por eso tiene complementaria.
                '-------------------------------------------------
                If Me.ConfigGralInfo.FacturasAPolizasDolaresAsientoComplementaria = "S" Then
                    If String.Compare(Moneda, "MXN", True) <> 0 Then
                        If Me.ConfigGralInfo.CveCtaDolaresComplementariaClientes = "" Then
                            msg = "La Factura tiene Moneda Dólares, y se configuró asiento contable pero Cuenta Complementaria no está en el book 'eConfigGral'"
                            Throw New Exception(msg)
                        End If
                        If Me.ConfigGralInfo.CveCtaUtilidadPerdidaDolares = "" Then
                            msg = "La Factura tiene Moneda Dólares, y se configuró asiento contable pero Cuenta Utilidad/Perdida no está en el book 'eConfigGral'"
                            Throw New Exception(msg)
                        End If
                    End If
                End If
                '-----------------------------------------------------
                NumFactura = PolizaFact_INFO.NumReferencia
                If String.Compare(Moneda, "MXN", True) <> 0 Then
                    MontoPagoTotal = MontoPagoOriginal * pEquivMnLoc
                End If
                ' Each bank charge takes the current detail's number as NumPoliza, unlike the
                ' credits below.
                ListaPolPagoCxcFact_INFO.Add(InsertaPagoFacturaCxC_CargoBANCOEntityObject(CveCtaBanco, MontoPagoTotal, NumFactura, EsCancelacion))
            Next

            'Agregar Credito CLIENTE
            For Each PolizaFact_INFO As EntityObjects.DefaultBooks.CLS_PolizaInfo In ListaPolizaDetalles
                ' NumFactura was overwritten on each pass of the first loop, so it now holds the
                ' last detail's number. That number becomes NumPoliza on every credit, IVA and
                ' exchange line.
                Dim SerieFactura As String = PolizaFact_INFO.SerieReferencia
                Dim NumReferencia As String = PolizaFact_INFO.NumReferencia

                Dim Acredito As Double = IIf(IsDBNull(PolizaFact_INFO.Credito), 0, PolizaFact_INFO.Credito)
                Dim Moneda__ As String = PolizaFact_INFO.Moneda.ToString.Trim
                Dim pMontoXML As Decimal = PolizaFact_INFO.MontoXML
                Dim pMntCreditoCliente As Decimal = Acredito

                If Not String.IsNullOrEmpty(Moneda__) Then
                    If String.Compare(Moneda__, "MXN", True) <> 0 Then
                        ' Non-MXN credits are multiplied by the detail's MontoXML, as in the
                        ' DataTable version.
                        pMntCreditoCliente = pMntCreditoCliente * pMontoXML
                    End If
                End If

                ListaPolPagoCxcFact_INFO.Add(InsertaPagoFacturaCxC_CreditoCLIENTEEntityObject(PolizaFact_INFO.UUIDxml.ToString.Trim, PolizaFact_INFO.CveCtaContable.ToString.Trim, NumReferencia, CDbl(pMntCreditoCliente), NumFactura, SerieFactura, Moneda__, pEquivMnLoc, EsCancelacion))

                If Me.ConfigGralInfo.AfectaIVAenChequesCxP = "S" Then
                    Dim MontoIVAxTrasladar As Double = 0
                    If MontoIVAxTrasladar > 0 Then
                        ListaPolPagoCxcFact_INFO.Add(InsertaPagoFacturaCxC_CargoIVAxTrasladarEntityObject(CveCtaCliente, NumReferencia, MontoIVAxTrasladar, Me.ConfigGralInfo.CveCtaIva16, NumFactura, EsCancelacion))
                        ListaPolPagoCxcFact_INFO.Add(InsertaPagoFacturaCxC_CreditoIVAtrasladadoEntityObject(CveCtaCliente, NumReferencia, MontoIVAxTrasladar, Me.ConfigGralInfo.CveCtaIvaTrasladado16, NumFactura, , EsCancelacion))
                    End If
                End If

                If Me.ConfigGralInfo.AfectaIVAenPagosCxC = "S" Then
                    Dim negocio As New CLS_ContabilizaDalvatixDAL

                    Dim dImporteFacturaMonLocal As Double = 0
                    ' Same proportional IVA as the DataTable version, computed from this detail's
                    ' converted credit.
                    Dim MontoIvaPorcentaje As Double = negocio.ObtenIvaFactura(SerieFactura, NumReferencia, dImporteFacturaMonLocal)
                    Dim IvaPorcentajeDivision As Double = CDbl(pMntCreditoCliente) / dImporteFacturaMonLocal
                    Dim MontoIVAxTrasladar As Double = MontoIvaPorcentaje * IvaPorcentajeDivision

                    If MontoIVAxTrasladar > 0 Then
                        ListaPolPagoCxcFact_INFO.Add(InsertaPagoFacturaCxC_CargoIVAxTrasladarEntityObject(CveCtaCliente, NumReferencia, MontoIVAxTrasladar, Me.ConfigGralInfo.CveCtaIva16, NumFactura, EsCancelacion))
                        ListaPolPagoCxcFact_INFO.Add(InsertaPagoFacturaCxC_CreditoIVAtrasladadoEntityObject(CveCtaCliente, NumReferencia, MontoIVAxTrasladar, Me.ConfigGralInfo.CveCtaIvaTrasladado16, NumFactura, SerieFactura, EsCancelacion))
                    End If
                End If

                If Me.ConfigGralInfo.FacturasAPolizasDolaresAsientoComplementaria = "S" Then
                    If Not String.IsNullOrEmpty(Moneda__) Then
                        If String.Compare(Moneda, "MXN", True) <> 0 Then
                            'Llenar Diferencia (para liquidar complementaria en dólares) - EN DÓLARES
                            Dim Diferencia As Double = MontoPagoTotal - CDbl(pMntCreditoCliente) - (CDbl(pMntCreditoCliente) * (pEquivMnLoc - CDbl(pMontoXML)))
                            ' Here the difference starts from MontoPagoTotal, which after the
                            ' first loop holds the payment converted with the last detail's
                            ' Paridad. It is not reset between details, so every detail computes
                            ' from that same amount.
                            ListaPolPagoCxcFact_INFO.Add(InsertaPagoFacturaCxC_ComplementariaDolaresEntityObject(Me.ConfigGralInfo.CveCtaDolaresComplementariaClientes, NumReferencia, Diferencia, NumFactura, SerieFactura, EsCancelacion))
                            'Diferencia de Utilidad Perdida
                            'Aquí se obtiene el Tipo de Cambio (Diario o de la Fecha de Pago) y se compara contra el de la Factura Original
                            Dim UtilidadPerdida As Double = CDbl(pMntCreditoCliente) * (pEquivMnLoc - CDbl(pMontoXML))
                            ListaPolPagoCxcFact_INFO.Add(InsertaPagoFacturaCxC_UtilidadPerdidaCambiariaEntityObject(Me.ConfigGralInfo.CveCtaUtilidadPerdidaDolares, NumReferencia, UtilidadPerdida, NumFactura, SerieFactura, EsCancelacion))
                        End If
                    End If
                Else
                    If Not String.IsNullOrEmpty(Moneda__) Then
                        If String.Compare(Moneda__, "MXN", True) <> 0 Then
                            ' Same 0.05 threshold and the same gain/loss sign rule as the
                            ' DataTable version.
                            If Math.Abs(pEquivMnLoc - CDbl(pMontoXML)) > 0.05 Then
                                'Aquí se obtiene el Tipo de Cambio (Diario o de la Fecha de Pago) y se compara contra el de la Factura Original
                                Dim MontoDolaresXTC As Decimal = CDec(Acredito * pEquivMnLoc)
                                Dim PerdidaUtil As Decimal = MontoDolaresXTC - pMntCreditoCliente
                                ListaPolPagoCxcFact_INFO.Add(InsertaPagoFacturaCxC_UtilidadPerdidaCambiariaEntityObject(Me.ConfigGralInfo.CveCtaUtilidadUSD, Me.ConfigGralInfo.CveCtaPerdidaUSD, NumReferencia, PerdidaUtil, NumFactura, SerieFactura, Moneda__, pEquivMnLoc, PolizaFact_INFO.UUIDxml.ToString.Trim, EsCancelacion))
                            End If
                        End If
                    End If
                End If

            Next

            ' Save receives the entries in insertion order: all bank charges first, then each
            ' detail's credit followed by its extra lines.
            Return PolizaBAL.Save(ListaPolPagoCxcFact_INFO, Nothing)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region "Metodo para Pagos Parciales Multifactura"

    ''' <summary>
    ''' Multi-payment variant: each element of MontoPagoTotal is one payment, paired by index with
    ''' Moneda, CveCtaBanco and eFacturasPagar_DataSet. Those lists therefore need at least as many
    ''' elements as MontoPagoTotal. All payments share one folio and one ePoliza_Dataset, saved by a
    ''' single Update. NumPoliza on every line is the first dataset's first invoice number.
    ''' </summary>
    Public Function ContabilizaPagoCxCMulti(ByVal CveCtaCliente As String, ByVal MontoPagoTotal As List(Of Double), ByVal Moneda As List(Of String), ByVal CveCtaBanco As List(Of String), ByVal FechaPoliza As Date, ByVal eFacturasPagar_DataSet As List(Of BusinessLayer.CLS_BookDataset), Optional ByVal EsCancelacion As Boolean = False) As Integer
        Dim msg As String = ""
        ' The counter is not reset between payments, so the credits of a later payment continue
        ' after the last number used by the previous one.
        Dim nMovimiento As Integer = 2
        Try
            Dim cont As Integer = 0
            Dim secFact As Integer = 0
            Dim numFact As Integer
            Dim msgUpdate As String = String.Empty
            obtenIdCapturaDePoliza()
            cargaVariableGlobales()
            msg = validaMesAnioProceso(FechaPoliza)
            If msg <> "" Then
                Throw New Exception(msg)
            End If

            fechaPoliza_ = FechaPoliza

            Dim CtaConfigBal As New CLS_ConfigGralBAL
            CtaConfigBal.ConnectionString = Me.ConnectionString
            Me.ConfigGralInfo = CtaConfigBal.GetEntityObject()

            ePoliza_Dataset = New BusinessLayer.CLS_BookDataset("ePoliza", "1 > 2", , Me.ConnectionString)
            For Each Montos As Double In MontoPagoTotal
                Dim pEquivMnLoc As Double = 0.0
                ' Each payment uses the Paridad of the first row of its own dataset.
                If String.IsNullOrEmpty(eFacturasPagar_DataSet(secFact).HeaderTable.Rows(0)("Paridad").ToString.Trim) Then
                    pEquivMnLoc = 0.0
                Else
                    pEquivMnLoc = eFacturasPagar_DataSet(secFact).HeaderTable.Rows(0)("Paridad")
                End If
                '-------------------------------------------------
                'Se valida si la Configuración utiliza complementaria en las facturas que emitió en Dolares, pero que se pago en US con TC de DIARIO, es decir, la factura no era pesos sino dolares, por eso tiene complementaria.
                '-------------------------------------------------
                If Me.ConfigGralInfo.FacturasAPolizasDolaresAsientoComplementaria = "S" Then
                    If String.Compare(Moneda(secFact), "MXN", True) <> 0 Then
                        If Me.ConfigGralInfo.CveCtaDolaresComplementariaClientes = "" Then
                            msg = "La Factura tiene Moneda Dólares, y se configuró asiento contable pero Cuenta Complementaria no está en el book 'eConfigGral'"
                            Throw New Exception(msg)
                        End If
                        If Me.ConfigGralInfo.CveCtaUtilidadPerdidaDolares = "" Then
                            msg = "La Factura tiene Moneda Dólares, y se configuró asiento contable pero Cuenta Utilidad/Perdida no está en el book 'eConfigGral'"
                            Throw New Exception(msg)
                        End If
                    End If
                End If
                '-----------------------------------------------------

                If cont = 0 Then
                    ' The cont flag makes the folio request happen only for the first payment;
                    ' later payments reuse the same nextFolio.
                    Dim ImportaPolizaBal As New CLS_ImportaPolizaBAL
                    ImportaPolizaBal.ConnectionString = Me.ConnectionString
                    nextFolio = ImportaPolizaBal.obtenSiguienteFolioPoliza(Year(FechaPoliza), Month(FechaPoliza), Me.idCapturaContable)
                    If nextFolio = 0 Then Throw New Exception("No se pudo obtener siguiente Folio de Póliza a utilizar")
                    cont += 1
                End If

                ' Taken from the first dataset on every pass and converted with CInt, so its
                ' NumReferencia must be numeric. The series below also comes from the first
                ' dataset.
                numFact = CInt(eFacturasPagar_DataSet(0).HeaderTable.Rows(0)("NumReferencia"))
                Dim serieFact As String = eFacturasPagar_DataSet(0).HeaderTable.Rows(0)("SerieReferencia").ToString.Trim

                If String.Compare(Moneda(secFact), "MXN", True) <> 0 Then
                    ' Montos is the loop's own copy of the element. Multiplying it converts this
                    ' payment for the lines below without changing the caller's list.
                    Montos *= pEquivMnLoc
                End If
                Dim ContaAldeviaObj As New CLS_ContabilizaPagoCxC_ALDEVIAbal
                Dim strDepartamentoContCop As String = ""
                Dim strClaveConceptoSerCop As String = ""
                Dim strCopaConceptoSer As String = ""
                ' The header-column check always looks at the first dataset, while the rows
                ' iterated below come from the dataset at secFact.
                If eFacturasPagar_DataSet(0).HeaderTable.Columns.Contains("CopaConceptoSer") Then
                    'Caso Particular ALDEVIA
                    If ProcesoAldevia() Then
                        ContaAldeviaObj.obtenInfoFACTURA(serieFact, CStr(numFact))
                        strDepartamentoContCop = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoContableCOPA(ContaAldeviaObj._DepartamentoFactura)
                        If strDepartamentoContCop.ToString.Trim = "" Then strDepartamentoContCop = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoVacioCOPA(serieFact)

                        strClaveConceptoSerCop = ContaAldeviaObj._ServicioFactura
                        If strClaveConceptoSerCop.ToString.Trim = "" Or strClaveConceptoSerCop.ToString.Trim = "." Then strClaveConceptoSerCop = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenServicioVacioCOPA(serieFact)
                        strCopaConceptoSer = strClaveConceptoSerCop
                    End If
                End If
                ' The builder maps movement 0 to 1, so each payment's bank charge is movement 1
                ' while the credits keep the running counter.
                Call InsertaPagoFacturaCxC_CargoBANCO(CveCtaBanco(secFact), Montos, CStr(numFact), EsCancelacion, strClaveConceptoSerCop, , 0)
                ' The remaining amount restarts at each payment's converted total. Within one
                ' payment, only the first non-MXN row in the complementary branch computes its
                ' difference from it.
                Dim MontoPagoRestante As Double = Montos

                For Each drCxCNotas As DataRow In eFacturasPagar_DataSet(secFact).HeaderTable.Rows
                    Dim SerieFactura As String = drCxCNotas("SerieReferencia")
                    ' Each row's NumReferencia is read into an Integer here, so a non-numeric
                    ' invoice number fails in this variant.
                    Dim NumFactura As Integer = drCxCNotas("NumReferencia")
                    Dim Acredito As Double = IIf(IsDBNull(drCxCNotas("Credito")), 0, drCxCNotas("Credito"))

                    Dim Moneda__ = drCxCNotas("Moneda").ToString.Trim()
                    Dim MontoDolaresEnXML As Decimal = drCxCNotas("MontoXML")
                    Dim MontoDolResta As Decimal = CDec(Acredito)
                    ' Here non-MXN credits are converted with the payment's Paridad rather than
                    ' MontoXML, and there is no empty check. A blank Moneda also differs from
                    ' "MXN" and is converted.
                    If String.Compare(Moneda__, "MXN", True) <> 0 Then
                        MontoDolResta = CDec(MontoDolResta * pEquivMnLoc)
                    End If

                    If eFacturasPagar_DataSet(0).HeaderTable.Columns.Contains("CopaConceptoSer") Then
                        'Caso Particular ALDEVIA
                        If ProcesoAldevia() Then
                            ContaAldeviaObj.obtenInfoFACTURA(SerieFactura, CStr(NumFactura))
                            strDepartamentoContCop = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoContableCOPA(ContaAldeviaObj._DepartamentoFactura)
                            If strDepartamentoContCop.ToString.Trim = "" Then strDepartamentoContCop = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoVacioCOPA(SerieFactura)

                            strClaveConceptoSerCop = ContaAldeviaObj._ServicioFactura
                            If strClaveConceptoSerCop.ToString.Trim = "" Or strClaveConceptoSerCop.ToString.Trim = "." Then strClaveConceptoSerCop = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenServicioVacioCOPA(SerieFactura)
                        End If
                    End If

                    ' No department is passed, so the client credit falls back to department "50"
                    ' even when the lookup above produced one.
                    Call InsertaPagoFacturaCxC_CreditoCLIENTE(drCxCNotas("UUIDxml").ToString.Trim, drCxCNotas("CveCtaContable").ToString.Trim, CStr(NumFactura), CDbl(MontoDolResta), CStr(numFact), SerieFactura, Moneda__, pEquivMnLoc, EsCancelacion, strClaveConceptoSerCop, , nMovimiento)
                    nMovimiento += 1

                    ' Only AfectaIVAenPagosCxC is honoured in this variant. The IVA share is
                    ' computed as in the single-payment method.
                    If Me.ConfigGralInfo.AfectaIVAenPagosCxC = "S" Then

                        Dim negocio As New CLS_ContabilizaDalvatixDAL

                        Dim dImporteFacturaMonLocal As Double = 0
                        Dim MontoIvaPorcentaje As Double = negocio.ObtenIvaFactura(SerieFactura, CStr(NumFactura), dImporteFacturaMonLocal)
                        Dim IvaPorcentajeDivision As Double = CDbl(MontoDolResta) / dImporteFacturaMonLocal
                        Dim MontoIVAxTrasladar As Double = MontoIvaPorcentaje * IvaPorcentajeDivision

                        If MontoIVAxTrasladar > 0 Then
                            Call InsertaPagoFacturaCxC_CargoIVAxTrasladar(CveCtaCliente, CStr(NumFactura), MontoIVAxTrasladar, Me.ConfigGralInfo.CveCtaIva16, CStr(numFact), EsCancelacion)
                            Call InsertaPagoFacturaCxC_CreditoIVAtrasladado(CveCtaCliente, CStr(NumFactura), MontoIVAxTrasladar, Me.ConfigGralInfo.CveCtaIvaTrasladado16, CStr(numFact), SerieFactura, EsCancelacion)
                        End If
                    End If

                    If Me.ConfigGralInfo.FacturasAPolizasDolaresAsientoComplementaria = "S" Then
                        ' The complementary branch tests this payment's currency from the Moneda
                        ' list, not the row's currency.
                        If String.Compare(Moneda(secFact), "MXN", True) <> 0 Then
                            'Llenar Diferencia (para liquidar complementaria en dólares) - EN DÓLARES
                            Dim Diferencia As Double = MontoPagoRestante - CDbl(MontoDolResta) - (CDbl(MontoDolResta) * (pEquivMnLoc - CDbl(MontoDolaresEnXML)))
                            MontoPagoRestante = 0 ' the complementary line takes up what is left of the payment
                            Call InsertaPagoFacturaCxC_ComplementariaDolares(Me.ConfigGralInfo.CveCtaDolaresComplementariaClientes, CStr(NumFactura), Diferencia, CStr(numFact), SerieFactura, EsCancelacion)
                            'Diferencia de Utilidad Perdida
                            'Aquí se obtiene el Tipo de Cambio (Diario o de la Fecha de Pago) y se compara contra el de la Factura Original
                            Dim UtilidadPerdida As Double = CDbl(MontoDolResta) * (pEquivMnLoc - CDbl(MontoDolaresEnXML))
                            Call InsertaPagoFacturaCxC_UtilidadPerdidaCambiaria(Me.ConfigGralInfo.CveCtaUtilidadPerdidaDolares, CStr(NumFactura), UtilidadPerdida, CStr(numFact), SerieFactura, EsCancelacion)
                        End If
                    Else
                        If String.Compare(Moneda__, "MXN", True) <> 0 Then
                            ' Same 0.05 threshold and the same sign-based account choice as the
                            ' single-payment method.
                            If Math.Abs(pEquivMnLoc - CDbl(MontoDolaresEnXML)) > 0.05 Then
                                'Aquí se obtiene el Tipo de Cambio (Diario o de la Fecha de Pago) y se compara contra el de la Factura Original
                                Dim MontoDolaresXTC As Decimal = CDec(Acredito * pEquivMnLoc)
                                Dim PerdidaUtil As Decimal = MontoDolaresXTC - MontoDolResta
                                Call InsertaPagoFacturaCxC_UtilidadPerdidaCambiaria(Me.ConfigGralInfo.CveCtaUtilidadUSD, Me.ConfigGralInfo.CveCtaPerdidaUSD, CStr(NumFactura), PerdidaUtil, CStr(numFact), SerieFactura, Moneda__, pEquivMnLoc, drCxCNotas("UUIDxml").ToString.Trim, EsCancelacion)
                            End If
                        End If
                    End If
                Next

                'Caso Particular, Genera Póliza CTA Orden del Devengar y Reversión en CxC
                If Me.ConfigGralInfo.CxCContabilizaCtasOrden = CxCContabilizaOrdenPoliza Then
                    ' The order-account block runs once per payment. It uses that payment's
                    ' converted amount Montos together with the first dataset's invoice number and
                    ' series.
                    With Me.ConfigGralInfo
                        If Not IsDBNull(.CtaDevengarOrden) Then

                            'Llenar Cargo Cta DEVENGAR
                            Call InsertaPagoFacturaCxC_CargoCtaDevengarOrden(.CtaDevengarOrden, Montos, CStr(numFact), serieFact, EsCancelacion, strCopaConceptoSer, nMovimiento)
                            nMovimiento += 1
                            'Llenar Cargo INGRESO ORDEN  (Sin Iva ni retenciones)
                            Dim CompBal As New BusinessLayer.Dalvatix.CLS_ComprobanteBAL
                            Dim ContabilizaDalvatixBal As New CLS_ContabilizaDalvatixBAL
                            For Each drCxCNotas As DataRow In eFacturasPagar_DataSet(secFact).HeaderTable.Rows
                                If Not IsDBNull(drCxCNotas("CveBusqueda1")) And Not IsDBNull(drCxCNotas("CveBusqueda2")) Then
                                    'llenar Crédito Ingreso ORDEN
                                    Dim SerieFactura__ As String = drCxCNotas("SerieReferencia")
                                    Dim NumFactura__ As String = drCxCNotas("NumReferencia")
                                    Dim Acredito__ As Double = IIf(IsDBNull(drCxCNotas("Credito")), 0, drCxCNotas("Credito"))

                                    Dim Moneda__ = drCxCNotas("Moneda").ToString.Trim()
                                    Dim MontoDolaresEnXML__ As Decimal = drCxCNotas("MontoXML")
                                    Dim OperBookId As Integer = drCxCNotas("CveBusqueda1")
                                    Dim IdComprobante As Integer = drCxCNotas("CveBusqueda2")
                                    Dim MontoDolResta__ As Decimal = CType(Acredito__, Decimal)
                                    If Not String.IsNullOrEmpty(Moneda__) Then
                                        If String.Compare(Moneda__, "MXN", True) <> 0 Then
                                            MontoDolResta__ = MontoDolResta__ * MontoDolaresEnXML__
                                        End If
                                    End If

                                    ContabilizaDalvatixBal.cargaVariableGlobales(OperBookId)
                                    Dim drConceptos As DataRow() = ContabilizaDalvatixBal.obtenConceptosFactura(IdComprobante)
                                    If drConceptos IsNot Nothing AndAlso drConceptos.Length > 0 Then
                                        For Each drConcepto As DataRow In drConceptos
                                            If eFacturasPagar_DataSet(0).HeaderTable.Columns.Contains("CopaConceptoSer") Then
                                                Dim ClaveProducto As String = drConcepto("ClaveProducto").ToString.Trim
                                                ' In this variant only the service key is taken from
                                                ' the product. No department is passed to the
                                                ' ingress credit, which then uses the product's
                                                ' department or "50".
                                                strClaveConceptoSerCop = ClaveProducto
                                                If strClaveConceptoSerCop.ToString.Trim = "" Or strClaveConceptoSerCop.ToString.Trim = "." Then strClaveConceptoSerCop = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenServicioVacioCOPA(SerieFactura__)
                                            End If

                                            'Crédito CLIENTE/Ing x Cuota Adelanto 
                                            Call InsertaPagoFacturaCxC_CreditoIngresoORDEN(drCxCNotas("UUIDxml").ToString.Trim, drConcepto("ClaveProducto").ToString.Trim, NumFactura__, CDbl(MontoDolResta__), CStr(numFact), SerieFactura__, Moneda__, pEquivMnLoc, EsCancelacion, OperBookId, strClaveConceptoSerCop, , nMovimiento)
                                            nMovimiento += 1
                                        Next
                                    End If

                                Else
                                    Throw New Exception("ContabilizaPagoCxC: No se logro capturar los ingresos a la poliza de la cuenta por devengar.")
                                End If
                            Next

                            'Llenar Cargo Cta BANCO  (Monto Total del Pago)
                            Call InsertaPagoFacturaCxC_CargoBANCO(.CtaBancoOrden, Montos, CStr(numFact), EsCancelacion, strCopaConceptoSer, , nMovimiento)
                            nMovimiento += 1
                            'Llenar Crédito CLIENTE (Monto Total del Pago)
                            Call InsertaPagoFacturaCxC_CreditoCLIENTE("", .CtaClienteOrden, CStr(numFact), Montos, CStr(numFact), serieFact, "", pEquivMnLoc, EsCancelacion, strCopaConceptoSer, , nMovimiento)
                        Else
                            Throw New Exception("ContabilizaPagoCxC: No se encontró una cuenta por devengar, favor de declarar el la configuracion general del sinf.")
                        End If
                    End With

                End If

                ' Advancing secFact pairs the next amount with the next dataset, currency and bank
                ' account.
                secFact += 1

            Next
            ' Update runs once after every payment has been processed, so an exception on any
            ' payment leaves the rows of all payments unwritten.
            ePoliza_Dataset.Update()

            Return nextFolio

        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region "Metodo para los cobros parciales"

    ''' <summary>
    ''' Simpler single-payment variant with the same preamble, folio and bank-charge-then-credits
    ''' flow as ContabilizaPagoCxC. It has no service/department lookups, no movement counter and no
    ''' order-account block. The bank and client lines therefore all get movement 1.
    ''' </summary>
    Public Function ContabilizaPagoCxC_Nuevo(ByVal CveCtaCliente As String, ByVal MontoPagoTotal As Double, ByVal Moneda As String, ByVal CveCtaBanco As String, ByVal FechaPoliza As Date, ByVal eFacturasPagar_DataSet As BusinessLayer.CLS_BookDataset, Optional ByVal EsCancelacion As Boolean = False) As Integer
        Dim msg As String = ""

        Try

            obtenIdCapturaDePoliza()
            cargaVariableGlobales()
            msg = validaMesAnioProceso(FechaPoliza)
            If msg <> "" Then
                Throw New Exception(msg)
            End If
            fechaPoliza_ = FechaPoliza
            Dim CtaConfigBal As New CLS_ConfigGralBAL
            CtaConfigBal.ConnectionString = Me.ConnectionString
            Me.ConfigGralInfo = CtaConfigBal.GetEntityObject()
            Dim pEquivMnLoc As Double = 0.0
            If String.IsNullOrEmpty(eFacturasPagar_DataSet.HeaderTable.Rows(0)("Paridad").ToString.Trim) Then
                pEquivMnLoc = 0.0
            Else
                pEquivMnLoc = eFacturasPagar_DataSet.HeaderTable.Rows(0)("Paridad")
            End If
            '-------------------------------------------------
            'Se valida si la Configuración utiliza complementaria en las facturas que emitió en Dolares, pero que se pago en US con TC de DIARIO, es decir, la factura no era pesos sino dolares, por eso tiene complementaria.
            '-------------------------------------------------
            If Me.ConfigGralInfo.FacturasAPolizasDolaresAsientoComplementaria = "S" Then
                If String.Compare(Moneda, "MXN", True) <> 0 Then
                    If Me.ConfigGralInfo.CveCtaDolaresComplementariaClientes = "" Then
                        msg = "La Factura tiene Moneda Dólares, y se configuró asiento contable pero Cuenta Complementaria no está en el book 'eConfigGral'"
                        Throw New Exception(msg)
                    End If
                    If Me.ConfigGralInfo.CveCtaUtilidadPerdidaDolares = "" Then
                        msg = "La Factura tiene Moneda Dólares, y se configuró asiento contable pero Cuenta Utilidad/Perdida no está en el book 'eConfigGral'"
                        Throw New Exception(msg)
                    End If
                End If
            End If
            '-----------------------------------------------------

            ePoliza_Dataset = New BusinessLayer.CLS_BookDataset("ePoliza", "1 > 2", , Me.ConnectionString)

            Dim ImportaPolizaBal As New CLS_ImportaPolizaBAL
            ImportaPolizaBal.ConnectionString = Me.ConnectionString
            nextFolio = ImportaPolizaBal.obtenSiguienteFolioPoliza(Year(FechaPoliza), Month(FechaPoliza), Me.idCapturaContable)
            If nextFolio = 0 Then Throw New Exception("No se pudo obtener siguiente Folio de Póliza a utilizar")

            ' The first row's invoice number is NumPoliza for every line. Its series is not read
            ' here.
            Dim NumFactura As String = eFacturasPagar_DataSet.HeaderTable.Rows(0)("NumReferencia")

            'Cargo BANCO
            If String.Compare(Moneda, "MXN", True) <> 0 Then
                MontoPagoTotal = MontoPagoTotal * pEquivMnLoc
            End If

            Call InsertaPagoFacturaCxC_CargoBANCO(CveCtaBanco, MontoPagoTotal, NumFactura, EsCancelacion)
            Dim MontoPagoRestante As Double = MontoPagoTotal

            ' Each row adds a client credit plus optional IVA and exchange lines. The
            ' complementary branch is governed by the payment currency Moneda.
            For Each rowFacturas As DataRow In eFacturasPagar_DataSet.HeaderTable.Rows
                Dim SerieFactura As String = rowFacturas("SerieReferencia")
                Dim NumReferencia As String = rowFacturas("NumReferencia")
                Dim Acredito As Double = IIf(IsDBNull(rowFacturas("Credito")), 0, rowFacturas("Credito"))
                Dim Moneda__ = rowFacturas("Moneda").ToString.Trim()

                Dim MontoDolaresEnXML As Decimal = rowFacturas("MontoXML")
                Dim MontoDolResta As Decimal = CType(Acredito, Decimal)

                If Not String.IsNullOrEmpty(Moneda__) Then
                    If String.Compare(Moneda__, "MXN", True) <> 0 Then
                        MontoDolResta = MontoDolResta * MontoDolaresEnXML
                    End If
                End If
                InsertaPagoFacturaCxC_CreditoCLIENTE(rowFacturas("UUIDxml").ToString.Trim, rowFacturas("CveCtaContable").ToString.Trim, NumReferencia, CDbl(MontoDolResta), NumFactura, SerieFactura, Moneda__, pEquivMnLoc, EsCancelacion)

                If Me.ConfigGralInfo.AfectaIVAenChequesCxP = "S" Then
                    Dim MontoIVAxTrasladar As Double = 0
                    If MontoIVAxTrasladar > 0 Then
                        Call InsertaPagoFacturaCxC_CargoIVAxTrasladar(CveCtaCliente, NumReferencia, MontoIVAxTrasladar, Me.ConfigGralInfo.CveCtaIva16, NumFactura, EsCancelacion)
                        Call InsertaPagoFacturaCxC_CreditoIVAtrasladado(CveCtaCliente, NumReferencia, MontoIVAxTrasladar, Me.ConfigGralInfo.CveCtaIvaTrasladado16, NumFactura, , EsCancelacion)
                    End If
                End If

                If Me.ConfigGralInfo.AfectaIVAenPagosCxC = "S" Then
                    Dim negocio As New CLS_ContabilizaDalvatixDAL

                    Dim dImporteFacturaMonLocal As Double = 0
                    Dim MontoIvaPorcentaje As Double = negocio.ObtenIvaFactura(SerieFactura, NumReferencia, dImporteFacturaMonLocal)
                    Dim IvaPorcentajeDivision As Double = CDbl(MontoDolResta) / dImporteFacturaMonLocal
                    Dim MontoIVAxTrasladar As Double = MontoIvaPorcentaje * IvaPorcentajeDivision

                    If MontoIVAxTrasladar > 0 Then
                        Call InsertaPagoFacturaCxC_CargoIVAxTrasladar(CveCtaCliente, NumReferencia, MontoIVAxTrasladar, Me.ConfigGralInfo.CveCtaIva16, NumFactura, EsCancelacion)
                        Call InsertaPagoFacturaCxC_CreditoIVAtrasladado(CveCtaCliente, NumReferencia, MontoIVAxTrasladar, Me.ConfigGralInfo.CveCtaIvaTrasladado16, NumFactura, SerieFactura, EsCancelacion)
                    End If
                End If

                If Me.ConfigGralInfo.FacturasAPolizasDolaresAsientoComplementaria = "S" Then
                    If Not String.IsNullOrEmpty(Moneda__) Then
                        If String.Compare(Moneda, "MXN", True) <> 0 Then
                            'Llenar Diferencia (para liquidar complementaria en dólares) - EN DÓLARES
                            Dim Diferencia As Double = MontoPagoRestante - CDbl(MontoDolResta) - (CDbl(MontoDolResta) * (pEquivMnLoc - CDbl(MontoDolaresEnXML)))
                            MontoPagoRestante = 0 ' the complementary line takes up what is left of the payment
                            Call InsertaPagoFacturaCxC_ComplementariaDolares(Me.ConfigGralInfo.CveCtaDolaresComplementariaClientes, NumReferencia, Diferencia, NumFactura, SerieFactura, EsCancelacion)
                            'Diferencia de Utilidad Perdida
                            'Aquí se obtiene el Tipo de Cambio (Diario o de la Fecha de Pago) y se compara contra el de la Factura Original
                            Dim UtilidadPerdida As Double = CDbl(MontoDolResta) * (pEquivMnLoc - CDbl(MontoDolaresEnXML))
                            Call InsertaPagoFacturaCxC_UtilidadPerdidaCambiaria(Me.ConfigGralInfo.CveCtaUtilidadPerdidaDolares, NumReferencia, UtilidadPerdida, NumFactura, SerieFactura, EsCancelacion)
                        End If
                    End If
                Else
                    If Not String.IsNullOrEmpty(Moneda__) Then
                        If String.Compare(Moneda__, "MXN", True) <> 0 Then
                            If Math.Abs(pEquivMnLoc - CDbl(MontoDolaresEnXML)) > 0.05 Then
                                'Aquí se obtiene el Tipo de Cambio (Diario o de la Fecha de Pago) y se compara contra el de la Factura Original
                                Dim MontoDolaresXTC As Decimal = CDbl(Acredito * pEquivMnLoc)
                                Dim PerdidaUtil As Decimal = MontoDolaresXTC - MontoDolResta
                                Call InsertaPagoFacturaCxC_UtilidadPerdidaCambiaria(Me.ConfigGralInfo.CveCtaUtilidadUSD, Me.ConfigGralInfo.CveCtaPerdidaUSD, NumReferencia, PerdidaUtil, NumFactura, SerieFactura, Moneda__, pEquivMnLoc, rowFacturas("UUIDxml").ToString.Trim, EsCancelacion)
                            End If
                        End If
                    End If
                End If
            Next

            ePoliza_Dataset.Update()
            Return nextFolio
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Single-invoice variant with caller-supplied amounts. It writes a bank charge and a client
    ''' credit for CantidadAbonar, plus an IVA charge and credit for CantidadIvaTrasladado when
    ''' AfectaIVAenChequesCxP is "S", all as a non-cancellation. The configuration is read into a
    ''' local variable, and the client credit carries an empty series and currency and a rate of 0.
    ''' </summary>
    Public Function ContabilizaPagoCxC(ByVal UUID As String, ByVal CveCtaCliente As String, ByVal NumFactura As Integer, ByVal CveCtaBanco As String, ByVal CantidadAbonar As Double, ByVal CantidadIvaTrasladado As Double, ByVal FechaPoliza As Date) As Integer
        Try
            obtenIdCapturaDePoliza()
            cargaVariableGlobales()
            Dim msg As String = validaMesAnioProceso(FechaPoliza)
            If msg <> "" Then
                Throw New Exception(msg)
            End If
            fechaPoliza_ = FechaPoliza
            Dim CtaConfigBal As New CLS_ConfigGralBAL
            CtaConfigBal.ConnectionString = Me.ConnectionString
            Dim ConfigGralInfo As EntityObjects.Sinf.CLS_GeneralConfigInfo = CtaConfigBal.GetEntityObject()
            ePoliza_Dataset = New BusinessLayer.CLS_BookDataset("ePoliza", "1 > 2", , Me.ConnectionString)

            Dim ImportaPolizaBal As New CLS_ImportaPolizaBAL
            ImportaPolizaBal.ConnectionString = Me.ConnectionString
            nextFolio = ImportaPolizaBal.obtenSiguienteFolioPoliza(Year(FechaPoliza), Month(FechaPoliza), Me.idCapturaContable)

            ' The invoice number also serves as NumPoliza. The Integer is converted implicitly
            ' wherever a builder expects a String.
            Dim NumReferencia As Integer = NumFactura
            'Cargo BANCO
            Call InsertaPagoFacturaCxC_CargoBANCO(CveCtaBanco, CantidadAbonar, NumReferencia, False)
            'Crédito CLIENTE
            Call InsertaPagoFacturaCxC_CreditoCLIENTE(UUID.ToString.Trim, CveCtaCliente, CStr(NumFactura), CantidadAbonar, NumReferencia, "", "", 0)

            ' This IVA pair uses the given amount without a positivity check, so a
            ' CantidadIvaTrasladado of 0 still produces two zero-amount lines.
            If ConfigGralInfo.AfectaIVAenChequesCxP = "S" Then
                Call InsertaPagoFacturaCxC_CargoIVAxTrasladar(CveCtaCliente, CStr(NumFactura), CantidadIvaTrasladado, ConfigGralInfo.CveCtaIva16, CStr(NumReferencia), False)
                Call InsertaPagoFacturaCxC_CreditoIVAtrasladado(CveCtaCliente, CStr(NumFactura), CantidadIvaTrasladado, ConfigGralInfo.CveCtaIvaTrasladado16, CStr(NumReferencia), , False)
            End If
            ePoliza_Dataset.Update()

            Return nextFolio

        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region "Asientos Contables"

    ''' <summary>
    ''' Appends the bank-side line of a payment to ePoliza_Dataset. A normal payment is a charge to
    ''' the bank account, and a negative amount flips to a credit of its absolute value (-500 gives
    ''' Credito 500). A cancellation credits the amount as given, without that sign check. The row
    ''' is tagged PAGO or CAN in both search keys and takes folio, capture id and period from
    ''' instance fields.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CargoBANCO(ByVal CveCtaBanco As String, ByVal MontoPagoTotal As Double, ByVal NumFacturaEncPol As String, Optional ByVal EsCancelacion As Boolean = False, Optional ByVal ConceptoServicio As String = "", Optional ByVal CveDepartamentoContable As String = "", Optional NumMovimiento As Integer = 0) As Boolean
        Try
            Dim ePoliza_Info As New EntityObjects.DefaultBooks.CLS_PolizaInfo
            Dim nRow As DataRow
            nRow = ePoliza_Dataset.HeaderTable.NewRow()
            nRow.Item("CveBusqueda1") = "PAGO"
            nRow.Item("CveBusqueda2") = "PAGO"
            If EsCancelacion Then
                nRow.Item("CveBusqueda1") = "CAN"
                nRow.Item("CveBusqueda2") = "CAN"
            End If
            nRow.Item("Estatus") = "P"
            nRow.Item("CveCtaContable") = CveCtaBanco
            ' A blank department, including Nothing or only spaces, falls back to "50".
            nRow.Item("CveDepartamento") = If(Not String.IsNullOrWhiteSpace(CveDepartamentoContable), CveDepartamentoContable, "50")
            nRow.Item("EstatusDet") = 0
            nRow.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaBanco)
            nRow.Item("ReferenciaMovto") = "BANCO PAGO DE CLIENTE CXC"
            If EsCancelacion Then nRow.Item("ReferenciaMovto") = "CANC BANCO PAGO DE CLIENTE CXC"
            nRow.Item("FechaPoliza") = fechaPoliza_
            ' A cancellation dates the poliza to today unless FechaContabilizacionLORVAVEX
            ' restores fechaPoliza_ just below.
            If EsCancelacion Then nRow.Item("FechaPoliza") = Now.Date
            ' FechaMovto takes the current date and time, not just the date, unless the override
            ' below applies.
            nRow.Item("FechaMovto") = Now
            If FechaContabilizacionLORVAVEX Then
                nRow.Item("FechaMovto") = fechaPoliza_
                nRow.Item("FechaPoliza") = fechaPoliza_
            End If
            nRow.Item("FolioPoliza") = nextFolio
            nRow.Item("NumPoliza") = NumFacturaEncPol
            nRow.Item("IdCapturaContable") = Me.idCaptura_PolizaCxC
            ' Movement numbers of 0 or below become 1, which is how callers that omit the argument
            ' get movement 1.
            nRow.Item("NumMovimiento") = If(NumMovimiento > 0, NumMovimiento, 1)
            ' CopaConceptoSer is set only when a service key is given; otherwise the column keeps
            ' its default value.
            If Not String.IsNullOrWhiteSpace(ConceptoServicio) Then nRow.Item("CopaConceptoSer") = ConceptoServicio
            If EsCancelacion Then
                nRow.Item("Cargo") = 0
                nRow.Item("Credito") = MontoPagoTotal
            Else
                If MontoPagoTotal < 0 Then
                    nRow.Item("Cargo") = 0
                    nRow.Item("Credito") = MontoPagoTotal * -1
                Else
                    nRow.Item("Cargo") = MontoPagoTotal
                    nRow.Item("Credito") = 0
                End If
            End If
            ' The bank line carries no invoice reference: NumReferencia is 0 and no series or UUID
            ' is set.
            nRow.Item("NumReferencia") = 0
            nRow.Item("ReferPoliza") = ""
            ' MesProceso and AnioProceso follow fechaPoliza_, even when FechaPoliza above was
            ' replaced by today's date for a cancellation.
            Dim Month As Integer = Microsoft.VisualBasic.Month(Me.fechaPoliza_)
            Dim Year As Integer = Microsoft.VisualBasic.Year(Me.fechaPoliza_)
            nRow.Item("MesProceso") = Month
            nRow.Item("AnioProceso") = Year
            Me.ePoliza_Dataset.HeaderTable.Rows.Add(nRow)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Entity copy of the bank charge with a fixed department "50" and movement 1;
    ''' FechaContabilizacionLORVAVEX is not consulted.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CargoBANCOEntityObject(ByVal CveCtaBanco As String, ByVal MontoPagoTotal As Double, ByVal NumFacturaEncPol As String, Optional ByVal EsCancelacion As Boolean = False) As EntityObjects.DefaultBooks.CLS_PolizaInfo
        Try
            Dim ePoliza_Info As New EntityObjects.DefaultBooks.CLS_PolizaInfo
            With ePoliza_Info
                'Inserta Cargo BANCO  (Monto Total del Pago)
                .CveBusqueda1 = "PAGO"
                .CveBusqueda2 = "PAGO"
                If EsCancelacion Then
                    .CveBusqueda1 = "CAN"
                    .CveBusqueda2 = "CAN"
                End If
                .Estatus = "P"
                .CveCtaContable = CveCtaBanco
                .CveDepartamento = "50"
                .EstatusDet = 0
                .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaBanco)
                .ReferenciaMovto = "BANCO PAGO DE CLIENTE CXC"
                If EsCancelacion Then .ReferenciaMovto = "CANC BANCO PAGO DE CLIENTE CXC"
                .FechaPoliza = fechaPoliza_
                If EsCancelacion Then .FechaPoliza = Now.Date
                .FechaMovto = Now
                .FolioPoliza = nextFolio
                .NumPoliza = NumFacturaEncPol
                .IdCapturaContable = Me.idCaptura_PolizaCxC
                .NumMovimiento = 1
                If EsCancelacion Then
                    .Cargo = 0
                    .Credito = MontoPagoTotal
                Else
                    If MontoPagoTotal < 0 Then
                        .Cargo = 0
                        .Credito = MontoPagoTotal * -1
                    Else
                        .Cargo = MontoPagoTotal
                        .Credito = 0
                    End If
                End If
                .NumReferencia = 0
                .ReferPoliza = ""
                Dim Month As Integer = Microsoft.VisualBasic.Month(Me.fechaPoliza_)
                Dim Year As Integer = Microsoft.VisualBasic.Year(Me.fechaPoliza_)
                .MesProceso = Month
                .AnioProceso = Year
            End With
            Return ePoliza_Info
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Appends the client-side line for one invoice. Normally it is a credit of CantidadAbonar; a
    ''' negative amount becomes a charge of its absolute value, and a cancellation becomes a charge
    ''' of the amount as given. It also records currency, rate, invoice series and number, UUID and
    ''' TipoMovimiento "P". The department, movement and date rules are the same as in the bank
    ''' builder.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CreditoCLIENTE(ByVal UUIDxml As String, ByVal CveCtaCliente As String, ByVal NumFactura As String, ByVal CantidadAbonar As Double, ByVal NumFacturaEncPol As String, ByVal SerieFactura As String, ByVal Moneda As String, ByVal Paridad As Double, Optional ByVal EsCancelacion As Boolean = False, Optional ByVal ConceptoServicio As String = "", Optional ByVal CveDepartamentoContable As String = "", Optional NumMovimiento As Integer = 0) As Boolean
        Try
            Dim nRow As DataRow
            nRow = ePoliza_Dataset.HeaderTable.NewRow()
            nRow.Item("CveBusqueda1") = "PAGO"
            nRow.Item("CveBusqueda2") = "PAGO"
            If EsCancelacion Then
                nRow.Item("CveBusqueda1") = "CAN"
                nRow.Item("CveBusqueda2") = "CAN"
            End If
            nRow.Item("Estatus") = "P"
            nRow.Item("CveCtaContable") = CveCtaCliente
            nRow.Item("CveDepartamento") = If(Not String.IsNullOrWhiteSpace(CveDepartamentoContable), CveDepartamentoContable, "50")
            nRow.Item("EstatusDet") = 0
            nRow.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaCliente)
            ' The reference text joins series and number without a separator. Series "A" and
            ' number "123" give "PAGO DE CLIENTE A FACTURA/A123 #Cuenta Cliente:: " followed by
            ' the account.
            nRow.Item("ReferenciaMovto") = "PAGO DE CLIENTE A FACTURA/" + SerieFactura + NumFactura + " #Cuenta Cliente:: " + CveCtaCliente
            If EsCancelacion Then nRow.Item("ReferenciaMovto") = "CANC PAGO DE CLIENTE A FACTURA/" + SerieFactura + NumFactura + " #Cuenta Cliente:: " + CveCtaCliente
            nRow.Item("FechaPoliza") = fechaPoliza_
            If EsCancelacion Then nRow.Item("FechaPoliza") = Now.Date
            nRow.Item("FechaMovto") = Now
            If FechaContabilizacionLORVAVEX Then
                nRow.Item("FechaMovto") = fechaPoliza_
                nRow.Item("FechaPoliza") = fechaPoliza_
            End If
            nRow.Item("FolioPoliza") = nextFolio
            nRow.Item("NumPoliza") = NumFacturaEncPol
            nRow.Item("IdCapturaContable") = Me.idCaptura_PolizaCxC
            nRow.Item("NumMovimiento") = If(NumMovimiento > 0, NumMovimiento, 1)
            If Not String.IsNullOrWhiteSpace(ConceptoServicio) Then nRow.Item("CopaConceptoSer") = ConceptoServicio
            If EsCancelacion Then
                nRow.Item("Cargo") = CantidadAbonar
                nRow.Item("Credito") = 0
            Else
                If CantidadAbonar < 0 Then
                    nRow.Item("Cargo") = CantidadAbonar * -1
                    nRow.Item("Credito") = 0
                Else
                    nRow.Item("Cargo") = 0
                    nRow.Item("Credito") = CantidadAbonar
                End If
            End If

            ' Currency and rate are stored as given. The UUID overload passes an empty currency
            ' and a rate of 0.
            nRow.Item("Moneda") = Moneda
            nRow.Item("Paridad") = Paridad

            nRow.Item("NumReferencia") = NumFactura
            nRow.Item("SerieReferencia") = SerieFactura
            nRow.Item("TipoMovimiento") = "P"
            nRow.Item("ReferPoliza") = ""
            Dim Month As Integer = Microsoft.VisualBasic.Month(Me.fechaPoliza_)
            Dim Year As Integer = Microsoft.VisualBasic.Year(Me.fechaPoliza_)
            nRow.Item("MesProceso") = Month
            nRow.Item("AnioProceso") = Year
            ' ToString is called on UUIDxml, so it must not be Nothing. Callers without a UUID
            ' pass an empty string.
            nRow.Item("UUIDxml") = UUIDxml.ToString()
            Me.ePoliza_Dataset.HeaderTable.Rows.Add(nRow)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Entity copy of the client credit with a fixed department "50", movement 1, no concept and no
    ''' FechaContabilizacionLORVAVEX override.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CreditoCLIENTEEntityObject(ByVal UUIDxml As String, ByVal CveCtaCliente As String, ByVal NumFactura As String, ByVal CantidadAbonar As Double, ByVal NumFacturaEncPol As String, ByVal SerieFactura As String, ByVal Moneda As String, ByVal Paridad As Double, Optional ByVal EsCancelacion As Boolean = False) As EntityObjects.DefaultBooks.CLS_PolizaInfo
        Try
            Dim ePoliza_Info As New EntityObjects.DefaultBooks.CLS_PolizaInfo
            With ePoliza_Info
                'Inserta Crédito CLIENTE     (Monto Total del Pago)
                .CveBusqueda1 = "PAGO"
                .CveBusqueda2 = "PAGO"
                If EsCancelacion Then
                    .CveBusqueda1 = "CAN"
                    .CveBusqueda2 = "CAN"
                End If
                .Estatus = "P"
                .CveCtaContable = CveCtaCliente
                .CveDepartamento = "50"
                .EstatusDet = 0
                .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaCliente)
                .ReferenciaMovto = "PAGO DE CLIENTE A FACTURA/" + SerieFactura + NumFactura + " #Cuenta Cliente:: " + CveCtaCliente
                If EsCancelacion Then .ReferenciaMovto = "CANC PAGO DE CLIENTE A FACTURA/" + SerieFactura + NumFactura + " #Cuenta Cliente:: " + CveCtaCliente
                .FechaPoliza = fechaPoliza_
                If EsCancelacion Then .FechaPoliza = Now.Date
                .FechaMovto = Now
                .FolioPoliza = nextFolio
                .NumPoliza = NumFacturaEncPol
                .IdCapturaContable = Me.idCaptura_PolizaCxC
                .NumMovimiento = 1
                If EsCancelacion Then
                    .Cargo = CantidadAbonar
                    .Credito = 0
                Else
                    If CantidadAbonar < 0 Then
                        .Cargo = CantidadAbonar * -1
                        .Credito = 0
                    Else
                        .Cargo = 0
                        .Credito = CantidadAbonar
                    End If
                End If

                .Moneda = Moneda
                .Paridad = Paridad

                .NumReferencia = NumFactura
                .SerieReferencia = SerieFactura
                .TipoMovimiento = "P"
                .ReferPoliza = ""
                Dim Month As Integer = Microsoft.VisualBasic.Month(Me.fechaPoliza_)
                Dim Year As Integer = Microsoft.VisualBasic.Year(Me.fechaPoliza_)
                .MesProceso = Month
                .AnioProceso = Year
                .UUIDxml = UUIDxml.ToString()
            End With
            Return ePoliza_Info
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Appends a charge of CantidadIvaTrasladado to the IVA account, or a credit of it on
    ''' cancellation, with department "50" and movement 0. The amount is written as given with no
    ''' sign handling, and the client account appears only in the reference text.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CargoIVAxTrasladar(ByVal CveCtaCliente As String, ByVal NumFactura As String, ByVal CantidadIvaTrasladado As Double, ByVal CveCtaIVAxTrasladar As String, ByVal NumFacturaEncPol As String, Optional ByVal EsCancelacion As Boolean = False) As Boolean
        Dim nRow As DataRow
        Try

            nRow = ePoliza_Dataset.HeaderTable.NewRow()
            nRow.Item("CveBusqueda1") = "PAGO"
            nRow.Item("CveBusqueda2") = "PAGO"
            If EsCancelacion Then
                nRow.Item("CveBusqueda1") = "CAN"
                nRow.Item("CveBusqueda2") = "CAN"
            End If
            nRow.Item("Estatus") = "P"
            nRow.Item("CveCtaContable") = CveCtaIVAxTrasladar
            nRow.Item("CveDepartamento") = "50"
            nRow.Item("EstatusDet") = 0
            nRow.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIVAxTrasladar)
            nRow.Item("ReferenciaMovto") = "IVA X Trasladar [REF#" & NumFactura & " Cta. Cliente: " & CveCtaCliente & "]"
            If EsCancelacion Then nRow.Item("ReferenciaMovto") = "CANC IVA X Trasladar [REF#" & NumFactura & " Cta. Cliente: " & CveCtaCliente & "]"
            nRow.Item("FechaPoliza") = fechaPoliza_
            If EsCancelacion Then nRow.Item("FechaPoliza") = Now.Date
            nRow.Item("FechaMovto") = Now
            If FechaContabilizacionLORVAVEX Then
                nRow.Item("FechaMovto") = fechaPoliza_
                nRow.Item("FechaPoliza") = fechaPoliza_
            End If
            nRow.Item("FolioPoliza") = nextFolio
            nRow.Item("NumPoliza") = NumFacturaEncPol
            nRow.Item("IdCapturaContable") = Me.idCaptura_PolizaCxC
            nRow.Item("NumMovimiento") = 0
            nRow.Item("Cargo") = CantidadIvaTrasladado
            nRow.Item("Credito") = 0
            If EsCancelacion Then
                nRow.Item("Cargo") = 0
                nRow.Item("Credito") = CantidadIvaTrasladado
            End If
            nRow.Item("NumReferencia") = NumFactura
            nRow.Item("ReferPoliza") = ""
            Dim Month As Integer = Microsoft.VisualBasic.Month(Me.fechaPoliza_)
            Dim Year As Integer = Microsoft.VisualBasic.Year(Me.fechaPoliza_)
            nRow.Item("MesProceso") = Month
            nRow.Item("AnioProceso") = Year
            Me.ePoliza_Dataset.HeaderTable.Rows.Add(nRow)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Entity counterpart of the IVA charge builder. It ignores FechaContabilizacionLORVAVEX, so a
    ''' cancellation is dated today.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CargoIVAxTrasladarEntityObject(ByVal CveCtaCliente As String, ByVal NumFactura As String, ByVal CantidadIvaTrasladado As Double, ByVal CveCtaIVAxTrasladar As String, ByVal NumFacturaEncPol As String, Optional ByVal EsCancelacion As Boolean = False) As EntityObjects.DefaultBooks.CLS_PolizaInfo
        Try
            Dim ePoliza_Info As New EntityObjects.DefaultBooks.CLS_PolizaInfo
            With ePoliza_Info
                .CveBusqueda1 = "PAGO"
                .CveBusqueda2 = "PAGO"
                If EsCancelacion Then
                    .CveBusqueda1 = "CAN"
                    .CveBusqueda2 = "CAN"
                End If
                .Estatus = "P"
                .CveCtaContable = CveCtaIVAxTrasladar
                .CveDepartamento = "50"
                .EstatusDet = 0
                .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIVAxTrasladar)
                .ReferenciaMovto = "IVA X Trasladar [REF#" & NumFactura & " Cta. Cliente: " & CveCtaCliente & "]"
                If EsCancelacion Then .ReferenciaMovto = "CANC IVA X Trasladar [REF#" & NumFactura & " Cta. Cliente: " & CveCtaCliente & "]"
                .FechaPoliza = fechaPoliza_
                If EsCancelacion Then .FechaPoliza = Now.Date
                .FechaMovto = Now
                .FolioPoliza = nextFolio
                .NumPoliza = NumFacturaEncPol
                .IdCapturaContable = Me.idCaptura_PolizaCxC
                .NumMovimiento = 0
                .Cargo = CantidadIvaTrasladado
                .Credito = 0
                If EsCancelacion Then
                    .Cargo = 0
                    .Credito = CantidadIvaTrasladado
                End If
                .NumReferencia = NumFactura
                .ReferPoliza = ""
                Dim Month As Integer = Microsoft.VisualBasic.Month(Me.fechaPoliza_)
                Dim Year As Integer = Microsoft.VisualBasic.Year(Me.fechaPoliza_)
                .MesProceso = Month
                .AnioProceso = Year
            End With
            Return ePoliza_Info
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Mirror of the IVA charge: credits the transferred-IVA account, or charges it on
    ''' cancellation, and also stores the invoice series when one is given. The movement stays 0 and
    ''' the amount is not sign-checked.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CreditoIVAtrasladado(ByVal CveCtaCliente As String, ByVal NumFactura As String, ByVal CantidadIvaTrasladado As Double, ByVal CveCtaIvaTrasladado As String, ByVal NumFacturaEncPol As String, Optional ByVal SerieFactura As String = "", Optional ByVal EsCancelacion As Boolean = False) As Boolean
        Try

            Dim nRow As DataRow
            nRow = ePoliza_Dataset.HeaderTable.NewRow()
            nRow.Item("CveBusqueda1") = "PAGO"
            nRow.Item("CveBusqueda2") = "PAGO"
            If EsCancelacion Then
                nRow.Item("CveBusqueda1") = "CAN"
                nRow.Item("CveBusqueda2") = "CAN"
            End If
            nRow.Item("Estatus") = "P"
            nRow.Item("CveCtaContable") = CveCtaIvaTrasladado
            nRow.Item("CveDepartamento") = "50"
            nRow.Item("EstatusDet") = 0
            nRow.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIvaTrasladado)
            nRow.Item("ReferenciaMovto") = "IVA Trasladado [REF#" & NumFactura & " Cta. Cliente: " & CveCtaCliente & "]"
            nRow.Item("FechaPoliza") = fechaPoliza_
            ' The override block below still replaces FechaPoliza for a cancellation when
            ' FechaContabilizacionLORVAVEX is set.
            If EsCancelacion Then
                nRow.Item("ReferenciaMovto") = "CANC IVA Trasladado [REF#" & NumFactura & " Cta. Cliente: " & CveCtaCliente & "]"
                nRow.Item("FechaPoliza") = Now.Date
            End If

            nRow.Item("FechaMovto") = Now
            If FechaContabilizacionLORVAVEX Then
                nRow.Item("FechaMovto") = fechaPoliza_
                nRow.Item("FechaPoliza") = fechaPoliza_
            End If

            nRow.Item("FolioPoliza") = nextFolio
            nRow.Item("NumPoliza") = NumFacturaEncPol
            nRow.Item("IdCapturaContable") = Me.idCaptura_PolizaCxC
            nRow.Item("NumMovimiento") = 0
            nRow.Item("Cargo") = 0
            nRow.Item("Credito") = CantidadIvaTrasladado
            If EsCancelacion Then
                nRow.Item("Cargo") = CantidadIvaTrasladado
                nRow.Item("Credito") = 0
            End If
            nRow.Item("NumReferencia") = NumFactura
            nRow.Item("SerieReferencia") = SerieFactura
            nRow.Item("ReferPoliza") = ""
            Dim Month As Integer = Microsoft.VisualBasic.Month(Me.fechaPoliza_)
            Dim Year As Integer = Microsoft.VisualBasic.Year(Me.fechaPoliza_)
            nRow.Item("MesProceso") = Month
            nRow.Item("AnioProceso") = Year
            Me.ePoliza_Dataset.HeaderTable.Rows.Add(nRow)


        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Entity counterpart of the transferred-IVA credit, without the FechaContabilizacionLORVAVEX
    ''' override.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CreditoIVAtrasladadoEntityObject(ByVal CveCtaCliente As String, ByVal NumFactura As String, ByVal CantidadIvaTrasladado As Double, ByVal CveCtaIvaTrasladado As String, ByVal NumFacturaEncPol As String, Optional ByVal SerieFactura As String = "", Optional ByVal EsCancelacion As Boolean = False) As EntityObjects.DefaultBooks.CLS_PolizaInfo
        Try

            Dim ePoliza_Info As New EntityObjects.DefaultBooks.CLS_PolizaInfo
            With ePoliza_Info
                .CveBusqueda1 = "PAGO"
                .CveBusqueda2 = "PAGO"
                If EsCancelacion Then
                    .CveBusqueda1 = "CAN"
                    .CveBusqueda2 = "CAN"
                End If
                .Estatus = "P"
                .CveCtaContable = CveCtaIvaTrasladado
                .CveDepartamento = "50"
                .EstatusDet = 0
                .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIvaTrasladado)
                .ReferenciaMovto = "IVA Trasladado [REF#" & NumFactura & " Cta. Cliente: " & CveCtaCliente & "]"
                If EsCancelacion Then .ReferenciaMovto = "CANC IVA Trasladado [REF#" & NumFactura & " Cta. Cliente: " & CveCtaCliente & "]"
                .FechaPoliza = fechaPoliza_
                If EsCancelacion Then .FechaPoliza = Now.Date
                .FechaMovto = Now
                .FolioPoliza = nextFolio
                .NumPoliza = NumFacturaEncPol
                .IdCapturaContable = Me.idCaptura_PolizaCxC
                .NumMovimiento = 0
                .Cargo = 0
                .Credito = CantidadIvaTrasladado
                If EsCancelacion Then
                    .Cargo = CantidadIvaTrasladado
                    .Credito = 0
                End If
                .NumReferencia = NumFactura
                .SerieReferencia = SerieFactura
                .ReferPoliza = ""
                Dim Month As Integer = Microsoft.VisualBasic.Month(Me.fechaPoliza_)
                Dim Year As Integer = Microsoft.VisualBasic.Year(Me.fechaPoliza_)
                .MesProceso = Month
                .AnioProceso = Year
            End With
            Return ePoliza_Info
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Appends the complementary-account line: a credit of CantidadComplementaria, or a charge on
    ''' cancellation. The amount keeps its sign, so the -800 of the worked case in
    ''' ContabilizaPagoCxC is stored as a credit of -800.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_ComplementariaDolares(ByVal CveCtaContableComplementariaDolares As String, ByVal NumFactura As String, ByVal CantidadComplementaria As Double, ByVal NumFacturaEncPol As String, ByVal SerieFactura As String, Optional ByVal EsCancelacion As Boolean = False) As Boolean
        Try

            Dim nRow As DataRow
            nRow = ePoliza_Dataset.HeaderTable.NewRow()
            nRow.Item("CveBusqueda1") = "PAGO"
            nRow.Item("CveBusqueda2") = "PAGO"
            If EsCancelacion Then
                nRow.Item("CveBusqueda1") = "CAN"
                nRow.Item("CveBusqueda2") = "CAN"
            End If
            nRow.Item("Estatus") = "P"
            nRow.Item("CveCtaContable") = CveCtaContableComplementariaDolares
            nRow.Item("CveDepartamento") = "50"
            nRow.Item("EstatusDet") = 0
            nRow.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableComplementariaDolares)
            nRow.Item("ReferenciaMovto") = "PAGO DE CLIENTE A FACTURA/" + SerieFactura + NumFactura
            If EsCancelacion Then nRow.Item("ReferenciaMovto") = "CANC PAGO DE CLIENTE A FACTURA/" + SerieFactura + NumFactura
            nRow.Item("FechaPoliza") = fechaPoliza_
            If EsCancelacion Then nRow.Item("FechaPoliza") = Now.Date
            nRow.Item("FechaMovto") = Now
            If FechaContabilizacionLORVAVEX Then
                nRow.Item("FechaMovto") = fechaPoliza_
                nRow.Item("FechaPoliza") = fechaPoliza_
            End If
            nRow.Item("FolioPoliza") = nextFolio
            nRow.Item("NumPoliza") = NumFacturaEncPol
            nRow.Item("IdCapturaContable") = Me.idCaptura_PolizaCxC
            ' The movement is fixed at 1 rather than taken from the caller's running counter.
            nRow.Item("NumMovimiento") = 1
            nRow.Item("Cargo") = 0
            nRow.Item("Credito") = CantidadComplementaria
            If EsCancelacion Then
                nRow.Item("Cargo") = CantidadComplementaria
                nRow.Item("Credito") = 0
            End If
            nRow.Item("NumReferencia") = NumFactura
            nRow.Item("SerieReferencia") = SerieFactura
            nRow.Item("TipoMovimiento") = "P"
            nRow.Item("ReferPoliza") = ""
            Dim Month As Integer = Microsoft.VisualBasic.Month(Me.fechaPoliza_)
            Dim Year As Integer = Microsoft.VisualBasic.Year(Me.fechaPoliza_)
            nRow.Item("MesProceso") = Month
            nRow.Item("AnioProceso") = Year
            Me.ePoliza_Dataset.HeaderTable.Rows.Add(nRow)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Entity counterpart of the complementary line, used by the list overload. Its dates ignore
    ''' FechaContabilizacionLORVAVEX.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_ComplementariaDolaresEntityObject(ByVal CveCtaContableComplementariaDolares As String, ByVal NumFactura As String, ByVal CantidadComplementaria As Double, ByVal NumFacturaEncPol As String, ByVal SerieFactura As String, Optional ByVal EsCancelacion As Boolean = False) As EntityObjects.DefaultBooks.CLS_PolizaInfo
        Try

            Dim ePoliza_Info As New EntityObjects.DefaultBooks.CLS_PolizaInfo
            With ePoliza_Info
                .CveBusqueda1 = "PAGO"
                .CveBusqueda2 = "PAGO"
                If EsCancelacion Then
                    .CveBusqueda1 = "CAN"
                    .CveBusqueda2 = "CAN"
                End If
                .Estatus = "P"
                .CveCtaContable = CveCtaContableComplementariaDolares
                .CveDepartamento = "50"
                .EstatusDet = 0
                .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableComplementariaDolares)
                .ReferenciaMovto = "PAGO DE CLIENTE A FACTURA/" + SerieFactura + NumFactura
                If EsCancelacion Then .ReferenciaMovto = "CANC PAGO DE CLIENTE A FACTURA/" + SerieFactura + NumFactura
                .FechaPoliza = fechaPoliza_
                If EsCancelacion Then .FechaPoliza = Now.Date
                .FechaMovto = Now
                .FolioPoliza = nextFolio
                .NumPoliza = NumFacturaEncPol
                .IdCapturaContable = Me.idCaptura_PolizaCxC
                .NumMovimiento = 1
                .Cargo = 0
                .Credito = CantidadComplementaria
                If EsCancelacion Then
                    .Cargo = CantidadComplementaria
                    .Credito = 0
                End If
                .NumReferencia = NumFactura
                .SerieReferencia = SerieFactura
                .TipoMovimiento = "P"
                .ReferPoliza = ""
                Dim Month As Integer = Microsoft.VisualBasic.Month(Me.fechaPoliza_)
                Dim Year As Integer = Microsoft.VisualBasic.Year(Me.fechaPoliza_)
                .MesProceso = Month
                .AnioProceso = Year
            End With
            Return ePoliza_Info
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Writes an exchange difference and picks the account by sign. A positive amount credits the
    ''' gain account; zero or a negative amount charges the loss account; both use the absolute
    ''' value, and cancellation swaps charge and credit. For example, 50 credits the gain account
    ''' 50, -30 charges the loss account 30, and a cancelled -30 credits the loss account 30.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_UtilidadPerdidaCambiaria(ByVal CveCtaContableUtilidadCambiaria As String, ByVal CveCtaContablePerdidaCambiaria As String, ByVal NumFactura As String, ByVal CantidadUtilidadPerdida As Double, ByVal NumFacturaEncPol As String, ByVal SerieFactura As String, ByVal Moneda As String, ByVal TipoCambio As Decimal, ByVal UUID As String, Optional ByVal EsCancelacion As Boolean = False) As Boolean
        Try
            Dim nRow As DataRow
            nRow = ePoliza_Dataset.HeaderTable.NewRow()
            nRow.Item("CveBusqueda1") = "PAGO"
            nRow.Item("CveBusqueda2") = "PAGO"
            If EsCancelacion Then
                nRow.Item("CveBusqueda1") = "CAN"
                nRow.Item("CveBusqueda2") = "CAN"
            End If
            nRow.Item("Estatus") = "P"

            nRow.Item("CveDepartamento") = "50"
            nRow.Item("EstatusDet") = 0
            ' Unlike the other DataTable builders, this one does not consult
            ' FechaContabilizacionLORVAVEX, so a cancellation keeps today's date.
            nRow.Item("FechaPoliza") = fechaPoliza_
            If EsCancelacion Then nRow.Item("FechaPoliza") = Now.Date
            nRow.Item("FechaMovto") = Now
            ' A difference of exactly 0 takes the loss branch and writes a zero-amount charge.
            If CantidadUtilidadPerdida > 0 Then
                'Utilidad en Cambio
                nRow.Item("CveCtaContable") = CveCtaContableUtilidadCambiaria
                nRow.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableUtilidadCambiaria)
                nRow.Item("ReferenciaMovto") = "UTILIDAD CAMBIARA DEL PAGO A FACTURA/" + SerieFactura + NumFactura
                If EsCancelacion Then nRow.Item("ReferenciaMovto") = "CANC UTILIDAD CAMBIARA DEL PAGO A FACTURA/" + SerieFactura + NumFactura
                nRow.Item("Cargo") = 0
                nRow.Item("Credito") = Math.Abs(CantidadUtilidadPerdida)
                If EsCancelacion Then
                    nRow.Item("Cargo") = Math.Abs(CantidadUtilidadPerdida)
                    nRow.Item("Credito") = 0
                End If
            Else
                'Pérdida en Cambio
                nRow.Item("CveCtaContable") = CveCtaContablePerdidaCambiaria
                nRow.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContablePerdidaCambiaria)
                nRow.Item("ReferenciaMovto") = "PÉRDIDA CAMBIARA DEL PAGO A FACTURA/" + SerieFactura + NumFactura
                If EsCancelacion Then nRow.Item("ReferenciaMovto") = "CANC PÉRDIDA CAMBIARA DEL PAGO A FACTURA/" + SerieFactura + NumFactura
                nRow.Item("Cargo") = Math.Abs(CantidadUtilidadPerdida)
                nRow.Item("Credito") = 0
                If EsCancelacion Then
                    nRow.Item("Cargo") = 0
                    nRow.Item("Credito") = Math.Abs(CantidadUtilidadPerdida)
                End If
            End If
            nRow.Item("FolioPoliza") = nextFolio
            nRow.Item("NumPoliza") = NumFacturaEncPol
            nRow.Item("IdCapturaContable") = Me.idCaptura_PolizaCxC
            nRow.Item("NumMovimiento") = 1
            nRow.Item("NumReferencia") = NumFactura
            nRow.Item("SerieReferencia") = SerieFactura
            nRow.Item("TipoMovimiento") = "P"
            nRow.Item("ReferPoliza") = ""
            nRow.Item("Moneda") = Moneda
            ' TipoCambio is declared Decimal, so the Double rate that callers pass is converted on
            ' the way in.
            nRow.Item("Paridad") = TipoCambio
            nRow.Item("UUIDxml") = UUID
            Dim Month As Integer = Microsoft.VisualBasic.Month(Me.fechaPoliza_)
            Dim Year As Integer = Microsoft.VisualBasic.Year(Me.fechaPoliza_)
            nRow.Item("MesProceso") = Month
            nRow.Item("AnioProceso") = Year
            Me.ePoliza_Dataset.HeaderTable.Rows.Add(nRow)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Entity counterpart of the sign-based gain/loss builder, with the same account choice and the
    ''' same swap on cancellation.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_UtilidadPerdidaCambiariaEntityObject(ByVal CveCtaContableUtilidadCambiaria As String, ByVal CveCtaContablePerdidaCambiaria As String, ByVal NumFactura As String, ByVal CantidadUtilidadPerdida As Double, ByVal NumFacturaEncPol As String, ByVal SerieFactura As String, ByVal Moneda As String, ByVal TipoCambio As Decimal, ByVal UUID As String, Optional ByVal EsCancelacion As Boolean = False) As EntityObjects.DefaultBooks.CLS_PolizaInfo
        Try
            Dim ePoliza_Info As New EntityObjects.DefaultBooks.CLS_PolizaInfo
            With ePoliza_Info
                .CveBusqueda1 = "PAGO"
                .CveBusqueda2 = "PAGO"
                If EsCancelacion Then
                    .CveBusqueda1 = "CAN"
                    .CveBusqueda2 = "CAN"
                End If
                .Estatus = "P"
                .CveDepartamento = "50"
                .EstatusDet = 0
                .FechaPoliza = fechaPoliza_
                If EsCancelacion Then .FechaPoliza = Now.Date
                .FechaMovto = Now
                If CantidadUtilidadPerdida > 0 Then
                    'Utilidad en Cambio
                    .CveCtaContable = CveCtaContableUtilidadCambiaria
                    .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableUtilidadCambiaria)
                    .ReferenciaMovto = "UTILIDAD CAMBIARA DEL PAGO A FACTURA/" + SerieFactura + NumFactura
                    If EsCancelacion Then .ReferenciaMovto = "CANC UTILIDAD CAMBIARA DEL PAGO A FACTURA/" + SerieFactura + NumFactura
                    .Cargo = 0
                    .Credito = Math.Abs(CantidadUtilidadPerdida)
                    If EsCancelacion Then
                        .Cargo = Math.Abs(CantidadUtilidadPerdida)
                        .Credito = 0
                    End If
                Else
                    'Pérdida en Cambio
                    .CveCtaContable = CveCtaContablePerdidaCambiaria
                    .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContablePerdidaCambiaria)
                    .ReferenciaMovto = "PÉRDIDA CAMBIARA DEL PAGO A FACTURA/" + SerieFactura + NumFactura
                    If EsCancelacion Then .ReferenciaMovto = "CANC PÉRDIDA CAMBIARA DEL PAGO A FACTURA/" + SerieFactura + NumFactura
                    .Cargo = Math.Abs(CantidadUtilidadPerdida)
                    .Credito = 0
                    If EsCancelacion Then
                        .Cargo = 0
                        .Credito = Math.Abs(CantidadUtilidadPerdida)
                    End If
                End If
                .FolioPoliza = nextFolio
                .NumPoliza = NumFacturaEncPol
                .IdCapturaContable = Me.idCaptura_PolizaCxC
                .NumMovimiento = 1
                .NumReferencia = NumFactura
                .SerieReferencia = SerieFactura
                .TipoMovimiento = "P"
                .ReferPoliza = ""
                .Moneda = Moneda
                .Paridad = TipoCambio
                .UUIDxml = UUID
                Dim Month As Integer = Microsoft.VisualBasic.Month(Me.fechaPoliza_)
                Dim Year As Integer = Microsoft.VisualBasic.Year(Me.fechaPoliza_)
                .MesProceso = Month
                .AnioProceso = Year
            End With
            Return ePoliza_Info
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Single-account exchange-difference line: credits the signed amount to the given account at
    ''' movement 1, or charges it on cancellation. There is no sign handling, so a negative amount
    ''' stays negative in the Credito column.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_UtilidadPerdidaCambiaria(ByVal CveCtaContableUtilidadPerdidaCambiaria As String, ByVal NumFactura As String, ByVal CantidadUtilidadPerdida As Double, ByVal NumFacturaEncPol As String, ByVal SerieFactura As String, Optional ByVal EsCancelacion As Boolean = False) As Boolean
        Try
            Dim nRow As DataRow
            nRow = ePoliza_Dataset.HeaderTable.NewRow()
            nRow.Item("CveBusqueda1") = "PAGO"
            nRow.Item("CveBusqueda2") = "PAGO"
            If EsCancelacion Then
                nRow.Item("CveBusqueda1") = "CAN"
                nRow.Item("CveBusqueda2") = "CAN"
            End If
            nRow.Item("Estatus") = "P"
            nRow.Item("CveCtaContable") = CveCtaContableUtilidadPerdidaCambiaria
            nRow.Item("CveDepartamento") = "50"
            nRow.Item("EstatusDet") = 0
            nRow.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableUtilidadPerdidaCambiaria)
            nRow.Item("ReferenciaMovto") = "PAGO DE CLIENTE A FACTURA/" + SerieFactura + NumFactura
            If EsCancelacion Then nRow.Item("ReferenciaMovto") = "CANC PAGO DE CLIENTE A FACTURA/" + SerieFactura + NumFactura
            nRow.Item("FechaPoliza") = fechaPoliza_
            If EsCancelacion Then nRow.Item("FechaPoliza") = Now.Date
            nRow.Item("FechaMovto") = Now
            If FechaContabilizacionLORVAVEX Then
                nRow.Item("FechaMovto") = fechaPoliza_
                nRow.Item("FechaPoliza") = fechaPoliza_
            End If
            nRow.Item("FolioPoliza") = nextFolio
            nRow.Item("NumPoliza") = NumFacturaEncPol
            nRow.Item("IdCapturaContable") = Me.idCaptura_PolizaCxC
            nRow.Item("NumMovimiento") = 1
            nRow.Item("Cargo") = 0
            nRow.Item("Credito") = CantidadUtilidadPerdida
            If EsCancelacion Then
                nRow.Item("Cargo") = CantidadUtilidadPerdida
                nRow.Item("Credito") = 0
            End If
            nRow.Item("NumReferencia") = NumFactura
            nRow.Item("SerieReferencia") = SerieFactura
            nRow.Item("TipoMovimiento") = "P"
            nRow.Item("ReferPoliza") = ""
            Dim Month As Integer = Microsoft.VisualBasic.Month(Me.fechaPoliza_)
            Dim Year As Integer = Microsoft.VisualBasic.Year(Me.fechaPoliza_)
            nRow.Item("MesProceso") = Month
            nRow.Item("AnioProceso") = Year
            Me.ePoliza_Dataset.HeaderTable.Rows.Add(nRow)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Entity counterpart of the single-account gain/loss line, used by the list overload.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_UtilidadPerdidaCambiariaEntityObject(ByVal CveCtaContableUtilidadPerdidaCambiaria As String, ByVal NumFactura As String, ByVal CantidadUtilidadPerdida As Double, ByVal NumFacturaEncPol As String, ByVal SerieFactura As String, Optional ByVal EsCancelacion As Boolean = False) As EntityObjects.DefaultBooks.CLS_PolizaInfo
        Try
            Dim ePoliza_Info As New EntityObjects.DefaultBooks.CLS_PolizaInfo
            With ePoliza_Info
                .CveBusqueda1 = "PAGO"
                .CveBusqueda2 = "PAGO"
                If EsCancelacion Then
                    .CveBusqueda1 = "CAN"
                    .CveBusqueda2 = "CAN"
                End If
                .Estatus = "P"
                .CveCtaContable = CveCtaContableUtilidadPerdidaCambiaria
                .CveDepartamento = "50"
                .EstatusDet = 0
                .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableUtilidadPerdidaCambiaria)
                .ReferenciaMovto = "PAGO DE CLIENTE A FACTURA/" + SerieFactura + NumFactura
                If EsCancelacion Then .ReferenciaMovto = "CANC PAGO DE CLIENTE A FACTURA/" + SerieFactura + NumFactura
                .FechaPoliza = fechaPoliza_
                If EsCancelacion Then .FechaPoliza = Now.Date
                .FechaMovto = Now
                .FolioPoliza = nextFolio
                .NumPoliza = NumFacturaEncPol
                .IdCapturaContable = Me.idCaptura_PolizaCxC
                .NumMovimiento = 1
                .Cargo = 0
                .Credito = CantidadUtilidadPerdida
                If EsCancelacion Then
                    .Cargo = CantidadUtilidadPerdida
                    .Credito = 0
                End If
                .NumReferencia = NumFactura
                .SerieReferencia = SerieFactura
                .TipoMovimiento = "P"
                .ReferPoliza = ""
                Dim Month As Integer = Microsoft.VisualBasic.Month(Me.fechaPoliza_)
                Dim Year As Integer = Microsoft.VisualBasic.Year(Me.fechaPoliza_)
                .MesProceso = Month
                .AnioProceso = Year
            End With
            Return ePoliza_Info
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Appends the order-account charge to the CtaDevengarOrden account for the full payment, with
    ''' the same sign and cancellation rules as the bank charge. Unlike the bank line, it records
    ''' the poliza's invoice number and series as its reference and uses department "50".
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CargoCtaDevengarOrden(ByVal CveCtaDevengar As String, ByVal MontoPagoTotal As Double, ByVal NumFacturaEncPol As String, ByVal SerieFacturaEncPol As String, Optional ByVal EsCancelacion As Boolean = False, Optional ByVal ConceptoServicio As String = "", Optional NumMovimiento As Integer = 0) As Boolean
        Try
            Dim ePoliza_Info As New EntityObjects.DefaultBooks.CLS_PolizaInfo

            Dim nRow As DataRow
            nRow = ePoliza_Dataset.HeaderTable.NewRow()
            nRow.Item("CveBusqueda1") = "PAGO"
            nRow.Item("CveBusqueda2") = "PAGO"
            If EsCancelacion Then
                nRow.Item("CveBusqueda1") = "CAN"
                nRow.Item("CveBusqueda2") = "CAN"
            End If
            nRow.Item("Estatus") = "P"
            nRow.Item("CveCtaContable") = CveCtaDevengar
            nRow.Item("CveDepartamento") = "50"
            nRow.Item("EstatusDet") = 0
            nRow.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaDevengar)
            nRow.Item("ReferenciaMovto") = "ORDEN CTA. DEVENGAR CXC/ #Cuenta Devengar:: " + CveCtaDevengar
            If EsCancelacion Then nRow.Item("ReferenciaMovto") = "CANC ORDEN CTA. DEVENGAR CXC #Cuenta Devengar:: " + CveCtaDevengar
            nRow.Item("FechaPoliza") = fechaPoliza_
            If EsCancelacion Then nRow.Item("FechaPoliza") = Now.Date
            nRow.Item("FechaMovto") = Now
            If FechaContabilizacionLORVAVEX Then
                nRow.Item("FechaMovto") = fechaPoliza_
                nRow.Item("FechaPoliza") = fechaPoliza_
            End If
            nRow.Item("FolioPoliza") = nextFolio
            nRow.Item("NumPoliza") = NumFacturaEncPol
            nRow.Item("IdCapturaContable") = Me.idCaptura_PolizaCxC
            nRow.Item("NumMovimiento") = If(NumMovimiento > 0, NumMovimiento, 1)
            If Not String.IsNullOrWhiteSpace(ConceptoServicio) Then nRow.Item("CopaConceptoSer") = ConceptoServicio
            If EsCancelacion Then
                nRow.Item("Cargo") = 0
                nRow.Item("Credito") = MontoPagoTotal
            Else
                If MontoPagoTotal < 0 Then
                    nRow.Item("Cargo") = 0
                    nRow.Item("Credito") = MontoPagoTotal * -1
                Else
                    nRow.Item("Cargo") = MontoPagoTotal
                    nRow.Item("Credito") = 0
                End If
            End If
            nRow.Item("NumReferencia") = NumFacturaEncPol
            nRow.Item("SerieReferencia") = SerieFacturaEncPol
            nRow.Item("ReferPoliza") = ""
            Dim Month As Integer = Microsoft.VisualBasic.Month(Me.fechaPoliza_)
            Dim Year As Integer = Microsoft.VisualBasic.Year(Me.fechaPoliza_)
            nRow.Item("MesProceso") = Month
            nRow.Item("AnioProceso") = Year
            Me.ePoliza_Dataset.HeaderTable.Rows.Add(nRow)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Credits the memo ingress account derived from the product's account. A new
    ''' CLS_ContabilizaDalvatixBAL is loaded for OperBookId on every call.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CreditoIngresoORDEN(ByVal UUIDxml As String, ByVal CveCtaProd As String, ByVal NumFactura As String, ByVal CantidadAbonar As Double, ByVal NumFacturaEncPol As String, ByVal SerieFactura As String, ByVal Moneda As String, ByVal Paridad As Double, Optional ByVal EsCancelacion As Boolean = False, Optional OperBookId As Integer = 0, Optional ByVal ConceptoServicio As String = "", Optional ByVal CveDepartamentoContable As String = "", Optional NumMovimiento As Integer = 0) As Boolean
        Dim CveCtaProd__ As String = String.Empty


        Try
            Dim nRow As DataRow
            CveCtaProd__ = CveCtaProd
            nRow = ePoliza_Dataset.HeaderTable.NewRow()

            Dim ImportaConfig As New CLS_ContabilizaDalvatixBAL
            ImportaConfig.cargaVariableGlobales(OperBookId)
            Dim FiltroProd As String = CveCtaProd__
            Dim drProd As DataRow()
            ' The product key passed in is the filter for obtenProducto, and the first matching
            ' row supplies the account and the department. A key with no matching product makes
            ' drProd(0) fail, which aborts the posting.
            drProd = ImportaConfig.obtenProducto(FiltroProd)
            CveCtaProd__ = drProd(0).Item("CveCtaContable").ToString.Trim
            If Not String.IsNullOrWhiteSpace(CveCtaProd__) Then
                ' The first character of the product's account is replaced with 7, so an account
                ' of 4010101 becomes 7010101. An empty account stays empty.
                CveCtaProd__ = String.Format("7{0}", CveCtaProd__.Substring(1, CveCtaProd__.Length - 1))
            End If

            nRow.Item("CveBusqueda1") = "PAGO"
            nRow.Item("CveBusqueda2") = "PAGO"
            If EsCancelacion Then
                nRow.Item("CveBusqueda1") = "CAN"
                nRow.Item("CveBusqueda2") = "CAN"
            End If
            nRow.Item("Estatus") = "P"
            nRow.Item("CveCtaContable") = CveCtaProd__
            ' Department priority: the argument when not blank, then the product's
            ' CveDeptoContable when it is neither DBNull nor blank, then "50". AndAlso keeps
            ' IsNullOrWhiteSpace from being called on a DBNull value.
            nRow.Item("CveDepartamento") = If(Not String.IsNullOrWhiteSpace(CveDepartamentoContable), CveDepartamentoContable, If(Not IsDBNull(drProd(0).Item("CveDeptoContable")) AndAlso Not String.IsNullOrWhiteSpace(drProd(0).Item("CveDeptoContable")), drProd(0).Item("CveDeptoContable").ToString.Trim, "50"))
            nRow.Item("EstatusDet") = 0
            nRow.Item("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaProd__)
            nRow.Item("ReferenciaMovto") = "INGRESO CTA. ORDEN CXC FACTURA/" + SerieFactura + NumFactura + " #Cuenta Prod:: " + CveCtaProd__
            If EsCancelacion Then nRow.Item("ReferenciaMovto") = "CANC INGRESO CTA. ORDEN CXC FACTURA/" + SerieFactura + NumFactura + " #Cuenta Prod:: " + CveCtaProd__
            nRow.Item("FechaPoliza") = fechaPoliza_
            If EsCancelacion Then nRow.Item("FechaPoliza") = Now.Date
            nRow.Item("FechaMovto") = Now
            If FechaContabilizacionLORVAVEX Then
                nRow.Item("FechaMovto") = fechaPoliza_
                nRow.Item("FechaPoliza") = fechaPoliza_
            End If
            nRow.Item("FolioPoliza") = nextFolio
            nRow.Item("NumPoliza") = NumFacturaEncPol
            nRow.Item("IdCapturaContable") = Me.idCaptura_PolizaCxC
            nRow.Item("NumMovimiento") = If(NumMovimiento > 0, NumMovimiento, 1)
            If Not String.IsNullOrWhiteSpace(ConceptoServicio) Then nRow.Item("CopaConceptoSer") = ConceptoServicio
            ' The sign rules match the client credit: a credit normally, a charge of the absolute
            ' value when the amount is negative, and a charge of the amount as given on
            ' cancellation.
            If EsCancelacion Then
                nRow.Item("Cargo") = CantidadAbonar
                nRow.Item("Credito") = 0
            Else
                If CantidadAbonar < 0 Then
                    nRow.Item("Cargo") = CantidadAbonar * -1
                    nRow.Item("Credito") = 0
                Else
                    nRow.Item("Cargo") = 0
                    nRow.Item("Credito") = CantidadAbonar
                End If
            End If

            nRow.Item("Moneda") = Moneda
            nRow.Item("Paridad") = Paridad

            nRow.Item("NumReferencia") = NumFactura
            nRow.Item("SerieReferencia") = SerieFactura
            nRow.Item("TipoMovimiento") = "P"
            nRow.Item("ReferPoliza") = ""
            Dim Month As Integer = Microsoft.VisualBasic.Month(Me.fechaPoliza_)
            Dim Year As Integer = Microsoft.VisualBasic.Year(Me.fechaPoliza_)
            nRow.Item("MesProceso") = Month
            nRow.Item("AnioProceso") = Year
            nRow.Item("UUIDxml") = UUIDxml.ToString()
            Me.ePoliza_Dataset.HeaderTable.Rows.Add(nRow)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region "Metodos UTILS"

    ''' <summary>
    ''' Returns True when the licence serial equals one fixed value or the project code equals one
    ''' fixed number. Or evaluates both comparisons. Any exception while reading the global
    ''' configuration yields False, so the lookups this flag guards are skipped.
    ''' </summary>
    Private Function ProcesoAldevia() As Boolean
        Try
            Dim criptedCode As String = PROCNASA.GLOBAL.CONFIG.LicenseCode
            Dim criptedSerialNumber As String = PROCNASA.GLOBAL.CONFIG.LicenseSerial
            If criptedSerialNumber = "COPA-RMEX-0000-0001" Or
                 PROCNASA.GLOBAL.CONFIG.ProjectCode = 94646 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the "PolizaCxC" capture configuration and stores its Id in idCaptura_PolizaCxC.
    ''' When the lookup returns Nothing, the field keeps its previous value, which is 0 on a new
    ''' instance, and rows are still written with that id.
    ''' </summary>
    Private Sub obtenIdCapturaDePoliza()
        Try
            Dim PolicyInfo As New EntityObjects.InternalBooks.CLS_PolicyConfigInfo
            Dim PolizaBal As New BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza")

            PolicyInfo = PolizaBal.GetCapturaPolizaCxC_CxP("PolizaCxC")

            If Not PolicyInfo Is Nothing Then
                idCaptura_PolizaCxC = PolicyInfo.Id
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string when FechaPoliza falls in or after the process period, and an error
    ''' message when it falls before. With process month 5: month 5 or 7 of the same year passes,
    ''' and month 2 of the next year passes through the later-year test. Month 3 of the same year
    ''' and month 12 of the previous year are rejected.
    ''' </summary>
    Private Function validaMesAnioProceso(ByVal FechaPoliza As Date) As String
        Try
            Dim fechaPoliza__ As DateTime = FechaPoliza
            Dim month__ As Integer = Microsoft.VisualBasic.Month(fechaPoliza__)
            Dim year__ As Integer = Microsoft.VisualBasic.Year(fechaPoliza__)

            If month__ <> MesProceso Or year__ <> AnioProceso Then
                ' And binds tighter than OrElse, so the test reads (later month and same-or-later
                ' year) OrElse later year.
                If month__ > MesProceso And
                    year__ >= AnioProceso OrElse year__ > AnioProceso Then
                    Return ""
                Else
                    ' With FechaContabilizacionLORVAVEX set, an earlier date is not rejected and
                    ' the method falls through to return an empty string.
                    If FechaContabilizacionLORVAVEX = False Then
                        Return "Fecha de Póliza no debe ser Anterior al Periodo Mes y Anio Proceso del Sistema ( Mes: " & MesProceso & " y Anio: " & AnioProceso & " )."
                    End If
                End If
            End If
            ' Also reached when the date falls exactly in the process month and year.
            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

End Class
End Namespace
