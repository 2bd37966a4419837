' Turns customer payments on receivable invoices into journal-entry lines in the ePoliza book, and
' lists the invoices of a customer account that still carry a balance. Each posting method runs
' the same setup in a fixed order: it reads the capture id, loads the process month and year,
' checks the entry date against them, then reads the general configuration, opens an empty ePoliza
' book and reserves a folio. The private Inserta* builders then add one row each, using the shared
' fields fechaPoliza_, nextFolio and idCaptura_PolizaCxC from that setup. The caller saves all
' rows with one Update and returns the folio. One overload instead collects CLS_PolizaInfo
' entities and hands the whole list to CLS_PolizaBAL.Save.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace BusinessLayer

    ''' <summary>
    ''' Each posting call overwrites the fields below (fechaPoliza_, ConfigGralInfo,
    ''' ePoliza_Dataset, nextFolio, the process period), so two calls running at once on one
    ''' instance would mix their lines and dates.
    ''' </summary>
    Public Class CLS_ContabilizaPagoCxCbal

        Private m_ConnectionString As String
        Private m_idCapturaContable As Integer
        ''' <summary>
        ''' Handed to every business object created here. The constructor fills it from the global
        ''' config and a caller may replace it. GetFacturasPorCobrar_NoSaldadas does not read it; it
        ''' uses the global SystemConnectionString directly.
        ''' </summary>
        Public Property ConnectionString As String
            Get
                Return m_ConnectionString
            End Get
            Set(ByVal Value As String)
                m_ConnectionString = Value
            End Set
        End Property

        ''' <summary>
        ''' Caller-supplied id passed to obtenSiguienteFolioPoliza when the folio is reserved. It is
        ''' separate from idCaptura_PolizaCxC, which the rows store in IdCapturaContable. Left unset
        ''' it stays 0 and is sent as 0.
        ''' </summary>
        Public Property idCapturaContable() As Integer
            Get
                Return m_idCapturaContable
            End Get
            Set(ByVal Value As Integer)
                m_idCapturaContable = Value
            End Set
        End Property

        ''' <summary>
        ''' When True, validaMesAnioProceso accepts dates before the process period, and the DataRow
        ''' builders that check it write fechaPoliza_ as both FechaPoliza and FechaMovto,
        ''' cancellations included. The two-account gain/loss builder and all entity builders do not
        ''' read it.
        ''' </summary>
        Public Property FechaContabilizacionLORVAVEX As Boolean = False

        ''' <summary>
        ''' ConnectionString stays Nothing when there is no global config or its
        ''' SystemConnectionString is null or empty, so in that case the caller has to set it before
        ''' posting.
        ''' </summary>
        Public Sub New()
            If PROCNASA.GLOBAL.CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
                Me.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString.ToString()
            End If
        End Sub

        ''' <summary>
        ''' Reloaded by most posting methods on each call. Its "S" flags choose the IVA,
        ''' foreign-currency and memorandum-account branches, and its account keys name the accounts
        ''' the extra lines go to.
        ''' </summary>
        Private ConfigGralInfo As Sinf.CLS_GeneralConfigInfo
        ''' <summary>
        ''' Collects the new rows of one entry. Each DataRow posting method replaces it before any
        ''' builder runs, and nothing reaches the database until its Update call at the end.
        ''' </summary>
        Private ePoliza_Dataset As CoreFoundation.eBook.BusinessLayer.CLS_BookDataset
        ''' <summary>
        ''' Written to IdCapturaContable on every line. obtenIdCapturaDePoliza sets it, and it keeps
        ''' its earlier value, 0 on a fresh instance, when no capture configuration is found.
        ''' </summary>
        Private idCaptura_PolizaCxC As Integer = 0
        ''' <summary>
        ''' Folio of the entry being built, copied to FolioPoliza on every line. The DataRow posting
        ''' methods throw when the folio lookup returns 0.
        ''' </summary>
        Private nextFolio As Integer = 0
        ''' <summary>
        ''' Start as the month and year at construction time; cargaVariableGlobales replaces both
        ''' with the stored process period before validaMesAnioProceso compares against them.
        ''' </summary>
        Private MesProceso As Integer = Now.Month
        Private AnioProceso As Integer = Now.Year
        ''' <summary>
        ''' Program and section keys under which the process month and year are kept as project
        ''' variables.
        ''' </summary>
        Private Const ProgramName As String = "Polizas"
        Private Const SectionName As String = "Polizas"
        ''' <summary>
        ''' Entry date stored by each posting method before any builder runs. Every line takes
        ''' MesProceso and AnioProceso from this date, even a cancellation line whose FechaPoliza is
        ''' today.
        ''' </summary>
        Private fechaPoliza_ As Date
        Private dtID_CaptCont As DataTable

        ''' <summary>
        ''' Used only by the entity overload of ContabilizaPagoCxC, which saves its whole list of
        ''' CLS_PolizaInfo through this object.
        ''' </summary>
        Private PolizaBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza")
        ''' <summary>
        ''' ConfigGralInfo.CxCContabilizaCtasOrden has to equal this value for the
        ''' memorandum-account lines of a payment to be posted.
        ''' </summary>
        Private CxCContabilizaOrdenPoliza As String = "S"

        ''' <summary>
        ''' Has to run before validaMesAnioProceso, because that check reads MesProceso and
        ''' AnioProceso. A failure in either lookup is rethrown and ends the posting before any row
        ''' is built or folio reserved.
        ''' </summary>
        Private Sub cargaVariableGlobales()
            Try
                Dim projectBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ProjectVariableBAL() With {.ConnectionString = Me.ConnectionString}
                Dim varInfo As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ProjectVariableInfo

                ' Both lookups use the same program and section keys and differ only in the
                ' variable name; the NumeroValue of each is kept as the integer month and year.
                varInfo = projectBAL.GetProjectVariable(ProgramName, SectionName, "MesProceso")
                MesProceso = varInfo.NumeroValue

                varInfo = projectBAL.GetProjectVariable(ProgramName, SectionName, "AnioProceso")
                AnioProceso = varInfo.NumeroValue
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Returns the ePoliza lines of one account whose pending balance is above 1 or below -1,
        ''' sorted by numReferencia, in a table with the same columns as the query result. The
        ''' balance comes from the database function FNT_SEMAFOROSALDOCXCFACTURA, called with the
        ''' account and the line's reference, so lines sharing a reference are tested with the same
        ''' arguments.
        ''' </summary>
        Public Function GetFacturasPorCobrar_NoSaldadas(ByVal cxcCuentaCliente As String) As DataTable
            Try
                'DECLARAMOS LA TABLA DONDE SE GUARDAN LOS REGISTROS DONDE EL SALDO PENDIENTE DE LA PARTIDA ES MAYOR A CERO
                Dim dtResuladoPartidas As DataTable
                ' Single quotes in the account key are doubled before it is spliced into the SQL
                ' text, so O'X is sent as O''X inside the literal. Style 106 formats a date as
                ' day, abbreviated month and year. Charges show FechaDocumento, other lines
                ' FechaPoliza. USD lines get a marker prefix in ReferenciaMovto. Missing series,
                ' currency and rate come back as an empty string, MXN and 1. Only lines with
                ' num_Doc above 0 are read.
                Dim drResultadoPartidas() As DataRow

                'OBTENEMOS LOS REGISTROS DE LA CTA CONTABLE ENVIADA, SOLO ES DE SALIDA LA REFERENCIA, CARGO, CREDITO Y EL CALCULO DE LA FECHA DE DOCUMENTO DEPENDIENDO SI ES UN ASIENTO O UNA 'FACTURA'
                'LOS CARGOS SON FACTURAS DE CLIENTE
                'LOS CREDITOS SON ASIENTOS DE DIARIO, PAGOS, DEPOSITOS                
                dtResuladoPartidas = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("SELECT numReferencia, Cargo, Credito,idCapturaContable," & _
                                    " CASE WHEN Cargo > 0 THEN convert(varchar,FechaDocumento,106) ELSE convert(varchar,FechaPoliza,106) END AS FechaDcto," & _
                                    " CASE WHEN Moneda='USD' THEN '**USD** ' ELSE '' END + ReferenciaMovto AS ReferenciaMovto, " & _
                                    " CveCtaContable, NumPoliza, FechaDocumento," & _
                                    " DBO.FNT_SEMAFOROSALDOCXCFACTURA(CVECTACONTABLE, NumReferencia) AS SALDO_PENDIENTE" & _
                                    " ,isnull(SerieReferencia,'') as SerieReferencia" & _
                                    " ,ISNULL(Moneda,'MXN') as Moneda, ISNULL(Paridad,1) as Paridad" & _
                                    " FROM ePoliza" & _
                                    " WHERE(CveCtaContable = '" & Replace(cxcCuentaCliente, "'", "''") & "')" & _
                                    " And num_Doc > 0" & _
                                    " Order by numReferencia", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                'LE COPIAMOSLA ESTRUCTURA EXACTA DE LA TABLA ORIGINAL
                Dim dtPartidasSaldo As DataTable = dtResuladoPartidas.Clone

                'OBTENEMOS SOLO LOS REGISTROS CON SALDO PENDIENTE, POR REFERENCIA Y POSITIVAMENTE DEBEMOS DE VALIDAR CON LA CANTIDAD DE 1 Y NO PUROS "0"
                'YA QUE SI HAY PAGOS TOTALES O MAL APLICADOS, SUPER DEPOSITOS REGRESA '-0.0' LO CUAL DESEAMOS NO CONTABILIZAR
                drResultadoPartidas = dtResuladoPartidas.Select("SALDO_PENDIENTE > 1 OR SALDO_PENDIENTE < -1", "numReferencia")

                'VALIDAMOS LOS REGISTROS NO MENOR A CERO PARA PODER GENERAR EL ASIENTO
                If Not drResultadoPartidas Is Nothing AndAlso drResultadoPartidas.Count > 0 Then
                    ' Example of the filter above: balances of 0.40 and 1.00 are left out, while
                    ' 1.01 and -5.00 are kept. ImportRow copies each selected row, values
                    ' included, into the clone and leaves the query table as it was.
                    For Each drResultadoPartida As DataRow In drResultadoPartidas
                        dtPartidasSaldo.ImportRow(drResultadoPartida)
                    Next
                End If

                ' With no matching line the result is the empty clone with the query's columns,
                ' never Nothing.
                GetFacturasPorCobrar_NoSaldadas = dtPartidasSaldo

            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Posts one payment that may cover several invoices, one per row of
        ''' eFacturasPagar_DataSet.HeaderTable, and returns the folio of the new entry. The table
        ''' needs at least one row and the columns Paridad, NumReferencia, SerieReferencia, Credito,
        ''' Moneda, MontoXML, UUIDxml and CveCtaContable. It also needs CveBusqueda1 and
        ''' CveBusqueda2 when memorandum accounts are on. The first row supplies the rate, number
        ''' and series for the whole entry. With EsCancelacion every builder swaps the sides and
        ''' marks the lines CAN.
        ''' </summary>
        Public Function ContabilizaPagoCxC(ByVal CveCtaCliente As String, ByVal MontoPagoTotal As Double,
                                    ByVal Moneda As String, ByVal CveCtaBanco As String, ByVal FechaPoliza As Date,
                                    ByVal eFacturasPagar_DataSet As CoreFoundation.eBook.BusinessLayer.CLS_BookDataset,
                                    Optional ByVal EsCancelacion As Boolean = False) As Integer

            ' Starts at 2 because the bank line added first takes number 1 by the builder's
            ' default; each customer and memorandum line then takes the next number.
            Dim NumMovimiento As Integer = 2
            Try

                ' The order is fixed: the capture id and process period are loaded before the date
                ' check, and the check runs before the config, book or folio are touched, so a
                ' rejected date reserves no folio.
                Me.obtenIdCapturaDePoliza()
                Me.cargaVariableGlobales()

                Dim msgException As String = Me.validaMesAnioProceso(FechaPoliza)
                If msgException <> "" Then
                    Throw New Exception(msgException)
                End If

                ' fechaPoliza_ has to be set before any builder runs, because each builder copies
                ' it into FechaPoliza, MesProceso and AnioProceso.
                fechaPoliza_ = FechaPoliza
                Dim configGralBal As New CLS_ConfigGralBAL() With {.ConnectionString = Me.ConnectionString}
                ' The configuration is read again on every call, so a changed flag or account
                ' takes effect on the next posting.
                ConfigGralInfo = configGralBal.GetEntityObject()

                Dim NumFactura As String
                Dim SerieFactura As String
                Dim Paridad As Double = 0.0

                ' The rate is read once, from the first invoice row, and used for every row of
                ' this payment. A blank value gives 0, which makes a foreign payment total convert
                ' to 0 below.
                If String.IsNullOrEmpty(eFacturasPagar_DataSet.HeaderTable.Rows(0)("Paridad").ToString.Trim) Then
                    Paridad = 0D
                Else
                    Paridad = CDbl(eFacturasPagar_DataSet.HeaderTable.Rows(0)("Paridad"))
                End If

                'SE DEBE VALIDAR QUE SI TIENE CONFIGURADO, CONTABILIZAR EL PAGO PARA APLICARLO A CUENTAS DE DOLARES
                'SI TIENE DECLARADA LA CUENTA COMPLEMENTARIA PARA DOLARES Y TAMBIEN DEBE LA CUENTA
                If ConfigGralInfo.FacturasAPolizasDolaresAsientoComplementaria = "S" AndAlso String.Compare(Moneda, "MXN", True) <> 0 Then
                    ' These checks run only when complementary mode is on and the payment currency
                    ' is not MXN, compared without regard to case. An empty account key stops the
                    ' posting before any row is built or folio reserved.
                    If ConfigGralInfo.CveCtaDolaresComplementariaClientes = "" Then
                        msgException = "La Factura tiene Moneda Dólares, y se configuró asiento contable pero Cuenta Complementaria no está en el book 'eConfigGral'"
                        Throw New Exception(msgException)
                    End If

                    If ConfigGralInfo.CveCtaUtilidadPerdidaDolares = "" Then
                        msgException = "La Factura tiene Moneda Dólares, y se configuró asiento contable pero Cuenta Utilidad/Perdida no está en el book 'eConfigGral'"
                        Throw New Exception(msgException)
                    End If
                End If


                'se crea la instancia al Cls_BookDataset, ya que tanto si es en multimoneda genera el RefDocSaldo y sino tambien lo genera
                'en duro
                ePoliza_Dataset = New CoreFoundation.eBook.BusinessLayer.CLS_BookDataset("ePoliza",
                                    "1 > 2", "", ConnectionString)


                ' The book was just opened with the condition 1 > 2, which no row meets, so it
                ' holds only the lines this call adds. The folio is requested for the year and
                ' month of FechaPoliza and the idCapturaContable property.
                Dim ImportaPolizaBal As New CLS_ImportaPolizaBAL() With {.ConnectionString = Me.ConnectionString}
                nextFolio = ImportaPolizaBal.obtenSiguienteFolioPoliza(Year(FechaPoliza), Month(FechaPoliza), idCapturaContable)

                If nextFolio = 0 Then
                    Throw New Exception("No se pudo obtener siguiente Folio de Póliza a utilizar")
                End If

                ' NumFactura and SerieFactura come from the first invoice row. NumFactura becomes
                ' NumPoliza of every line of the entry, and SerieFactura labels the memorandum
                ' lines further down.
                NumFactura = eFacturasPagar_DataSet.HeaderTable.Rows(0)("NumReferencia")
                SerieFactura = eFacturasPagar_DataSet.HeaderTable.Rows(0)("SerieReferencia").ToString().Trim()

                Dim bolAldevia As New CLS_ContabilizaPagoCxC_ALDEVIAbal
                Dim DeptoContable As String = ""
                Dim ConcepServ As String = ""
                Dim strCopaConceptoSer As String = ""
                ' COPA concept and department are filled only when the column exists and
                ' ProcesoAldevia is True. A blank or "." service and a blank department fall back
                ' to values looked up by series. These first-invoice values label the bank line.
                If eFacturasPagar_DataSet.HeaderTable.Columns.Contains("CopaConceptoSer") Then
                    If (ProcesoAldevia()) Then
                        ' obtenInfoFACTURA loads _DepartamentoFactura and _ServicioFactura on the
                        ' bolAldevia instance, which are read right after. The same instance is
                        ' reloaded for each invoice row in the loop below.
                        Call bolAldevia.obtenInfoFACTURA(SerieFactura, NumFactura)
                        DeptoContable = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoContableCOPA(bolAldevia._DepartamentoFactura)
                        If DeptoContable.ToString.Trim = "" Then
                            DeptoContable = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoVacioCOPA(SerieFactura)
                        End If
                        ConcepServ = bolAldevia._ServicioFactura
                        If ConcepServ.ToString.Trim = "" Or ConcepServ.ToString.Trim = "." Then
                            ConcepServ = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenServicioVacioCOPA(SerieFactura)
                        End If
                        strCopaConceptoSer = ConcepServ
                    End If
                End If

                If String.Compare(Moneda, "MXN", True) <> 0 Then
                    ' Example: a payment of 1,000 at Paridad 17.50 becomes 17,500. MontoPagoTotal
                    ' is ByVal, so only this local copy changes. From here on it is in MXN, and
                    ' the memorandum lines below reuse it.
                    MontoPagoTotal = MontoPagoTotal * Paridad
                End If

                ' Bank charge for the whole converted payment, labelled with the first invoice's
                ' COPA service and department. A negative total is turned into a credit by the
                ' builder.
                InsertaPagoFacturaCxC_CargoBANCO(CveCtaBanco, MontoPagoTotal, NumFactura,
                                                 EsCancelacion, ConcepServ, DeptoContable)
                ' Running remainder for the complementary-account lines. It starts at the
                ' converted total and is set to 0 by the first row that posts a complementary
                ' line.
                Dim MontoPagoRestante As Double = MontoPagoTotal
                'recorremos todos los renglones del dataset de facturasxPagar para hacer los cargos y creditos
                For Each dataRowItem In eFacturasPagar_DataSet.HeaderTable.Rows
                    'SE CAPTURAN LAS VARIABLES ORIGINALES EN DÓLARES DE LA PARTIDA A GENERAR
                    Dim SerieFactura_ As String = dataRowItem("SerieReferencia")
                    ' SerieReferencia, NumReferencia and MontoXML are converted without a DBNull
                    ' check, so every row must carry them. Only Credito falls back to 0 when it is
                    ' DBNull.
                    Dim NumFactura_ As String = dataRowItem("NumReferencia")
                    Dim CantidadAbonar As Double = IIf(IsDBNull(dataRowItem("Credito")), 0, dataRowItem("Credito"))
                    Dim Moneda_ As String = dataRowItem("Moneda").ToString.Trim
                    Dim MontoXML As Decimal = dataRowItem("MontoXML")

                    'SE CONVIERTE LA CANTIDAD ABONAR EN DESCUENTO PARCIAL O TOTAL DEL SALDO PENDIENTE A PAGAR.
                    Dim CantidadAbonar_ As Decimal = CantidadAbonar
                    'SE CONVIERTE A MXN LA CANTIDAD POR PARIDAD DE LA POLIZA PARA FACTURAS EN DOLARES AFECTANDO ASI SALDOS PENDIENTES
                    'CON LO QUE FUE LA PARIDAD DEL PAGO PARA EFECTOS DE CALCULO UN MULTIPLICADOR YA QUE CANTIDADABONARCXC DEBE REGRESAR EN MXN.
                    If Not String.IsNullOrEmpty(Moneda_) AndAlso String.Compare(Moneda_, "MXN", True) <> 0 Then
                        ' A foreign row's credit is valued at that row's own MontoXML rate, not at
                        ' the payment Paridad: 400 at 17.00 gives 6,800. A row with an empty
                        ' currency keeps its face amount, as an MXN row does.
                        CantidadAbonar_ = CantidadAbonar_ * MontoXML
                    End If


                    ' The COPA lookup is repeated per row and replaces DeptoContable and
                    ' ConcepServ. When ProcesoAldevia is False they keep their earlier values, so
                    ' the row's lines get the values set before the loop.
                    If eFacturasPagar_DataSet.HeaderTable.Columns.Contains("CopaConceptoSer") Then
                        If (ProcesoAldevia()) Then
                            Call bolAldevia.obtenInfoFACTURA(SerieFactura_, NumFactura_)
                            DeptoContable = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoContableCOPA(bolAldevia._DepartamentoFactura)
                            If DeptoContable.ToString.Trim = "" Then
                                DeptoContable = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoVacioCOPA(SerieFactura_)
                            End If
                            ConcepServ = bolAldevia._ServicioFactura
                            If ConcepServ.ToString.Trim = "" Or ConcepServ.ToString.Trim = "." Then
                                ConcepServ = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenServicioVacioCOPA(SerieFactura_)
                            End If
                        End If
                    End If

                    'primeramente se aplica el credito a cliente
                    'se envia la cantidad abonar de la cuenta de cliente de dolares a pesos mxp
                    'para que haga los ajustes correctamente

                    InsertaPagoFacturaCxC_CreditoCLIENTE(dataRowItem("UUIDxml").ToString.Trim(), dataRowItem("CveCtaContable").ToString.Trim(),
                                                         NumFactura_, CantidadAbonar_, NumFactura,
                                                         SerieFactura_, Moneda_, Paridad, EsCancelacion, ConcepServ, DeptoContable, NumMovimiento)
                    ' Only the customer and memorandum lines take the running number. The IVA
                    ' builders write 0, and the complementary and gain/loss builders write 1,
                    ' whatever this counter holds.
                    NumMovimiento += 1

                    'SE AFECTA COMO CARGO EL IVA TRASLADADO AL CLIENTE
                    'VALIDAR QUE HAYA IVA A TRASLADAR

                    If Me.ConfigGralInfo.AfectaIVAenChequesCxP = "S" Then
                        Dim CantidadIvaTrasladado As Double = 0.0
                        If CantidadIvaTrasladado > 0.0 Then
                            InsertaPagoFacturaCxC_CargoIVAxTrasladar(CveCtaCliente, NumFactura_, CantidadIvaTrasladado, ConfigGralInfo.CveCtaIva16, NumFactura, EsCancelacion)
                            InsertaPagoFacturaCxC_CreditoIVAtrasladado(CveCtaCliente, NumFactura_, CantidadIvaTrasladado, ConfigGralInfo.CveCtaIvaTrasladado16, NumFactura, "", EsCancelacion)
                        End If
                    End If

                    If ConfigGralInfo.AfectaIVAenPagosCxC = "S" Then
                        ' Splits the invoice IVA in proportion to the part of its subtotal this
                        ' payment covers, using the SubTotalFactura value held after
                        ' ObtenIvaFactura returns. Example: subtotal 10,000, IVA 1,600 and a
                        ' payment of 5,000 give 0.5 and 800.
                        Dim contaDalvatixDal As New DataLayer.CLS_ContabilizaDalvatixDAL()

                        'Calculamos la cantidad proporcional de iva a trasladar de la parte del iva completo, ya que no tiene iva por partida.
                        'Obtenemos el porcentaje del subtotal de la factura total
                        Dim SubTotalFactura As Double = 0.0

                        'aqui se obtiene el total de iva a trasladar, osea el iva total de la factura
                        Dim MontoIvaFactura As Double = contaDalvatixDal.ObtenIvaFactura(SerieFactura_, NumFactura_, SubTotalFactura)

                        'SE CALCULA EL DECIMAL DE LA PARCIDAD DENTRO DEL SUBTOTAL CALCULADO EN SUBTOTAL SIN IVA Y IEPS/2
                        Dim ImporteDecimalSubtotal As Double = CantidadAbonar_ / SubTotalFactura

                        'SE CALCULA EL MONTO DE IVA PROPORCIONAL POR PARTIDA CORRESPONDIENTE AL IVA PROPORCIONAL QUE SE IMPORTO
                        Dim MontoIEPSsobreIVA As Double = MontoIvaFactura * ImporteDecimalSubtotal

                        ' A zero or negative proportional amount adds no IVA lines. CveCtaCliente
                        ' appears only in the reference text of the pair; the amounts go to
                        ' CveCtaIva16 as a charge and CveCtaIvaTrasladado16 as a credit.
                        If MontoIEPSsobreIVA > 0.0 Then
                            InsertaPagoFacturaCxC_CargoIVAxTrasladar(CveCtaCliente, NumFactura_, MontoIEPSsobreIVA, ConfigGralInfo.CveCtaIva16, NumFactura, EsCancelacion)
                            InsertaPagoFacturaCxC_CreditoIVAtrasladado(CveCtaCliente, NumFactura_, MontoIEPSsobreIVA, ConfigGralInfo.CveCtaIvaTrasladado16, NumFactura, SerieFactura_, EsCancelacion)
                        End If

                    End If

                    If ConfigGralInfo.FacturasAPolizasDolaresAsientoComplementaria = "S" Then
                        ' The row's own currency only has to be non-empty; whether the row counts
                        ' as foreign here is decided by the header Moneda. Each row starts from
                        ' what earlier rows left of the converted MontoPagoTotal.
                        ' Example: total 17,500, credit 400 at MontoXML 17.00 gives
                        ' CantidadAbonar_ 6,800, and Paridad 17.50 gives 17,500 - 6,800 - 400 ×
                        ' 0.50 = 10,500. The complementary line takes up all that is left, so a
                        ' next row starts from 0 and its line gives back what its credit takes.
                        If Not String.IsNullOrEmpty(Moneda_) AndAlso String.Compare(Moneda, "MXN", True) <> 0 Then
                            'A CANTIDAD PAGADO HAY QUE IRSELE RESTANDO EL CONTRAVALOR DE LO PAGADO, DIFERENCIA A FAVOR EN DOLARES DEL AJUSTE DEL SALDO A LA PARIDAD
                            Dim CantidadComplementaria As Double = MontoPagoRestante - CantidadAbonar_ - (CantidadAbonar * (Paridad - MontoXML))
                            MontoPagoRestante = 0
                            'CUENTA COMPLEMENTARIA AFECTADA EN DOLARES
                            InsertaPagoFacturaCxC_ComplementariaDolares(ConfigGralInfo.CveCtaDolaresComplementariaClientes,
                                                                        NumFactura_, CantidadComplementaria,
                                                                        NumFactura, SerieFactura_, EsCancelacion)

                            'The premise is that the exchange rate at any time will decrease the payment that is made to the lender, 
                            'decreasing the value of the loan and generating a GAIN when the value of the loan is adjusted.
                            Dim CantidadUtilidadPerdida As Double = CantidadAbonar * (Paridad - MontoXML)
                            ' The gain or loss is CantidadAbonar × (Paridad - MontoXML); with the
                            ' numbers above, 400 × 0.50 = 200. This overload writes the signed
                            ' amount to the single configured account, as a credit, or as a charge
                            ' when cancelling.
                            InsertaPagoFacturaCxC_UtilidadPerdidaCambiaria(ConfigGralInfo.CveCtaUtilidadPerdidaDolares,
                                                                           NumFactura_, CantidadUtilidadPerdida,
                                                                           NumFactura, SerieFactura_, EsCancelacion)

                        End If
                    Else 'VA A SER UN ASIENTO DE UTILIDAD O DE PERDIDA DIRECTO

                        ' Direct mode posts only a gain or loss line, with no complementary line.
                        ' It does so only for foreign rows whose MontoXML differs from Paridad by
                        ' more than 0.05. At Paridad 17.50 and MontoXML 17.00 the amount is 400 ×
                        ' 17.50 - 6,800 = 200. A MontoXML of 17.46 posts nothing.
                        If Not String.IsNullOrEmpty(Moneda_) AndAlso String.Compare(Moneda_, "MXN", True) <> 0 AndAlso Math.Abs(Paridad - MontoXML) > 0.05 Then
                            'SE CALCULA LA UTILIDAD PERDIDA
                            Dim CantidadUtilidadPerdida As Decimal = CDec(CantidadAbonar * Paridad) - CantidadAbonar_
                            ' This overload chooses between CveCtaUtilidadUSD and CveCtaPerdidaUSD
                            ' from the sign of the amount, and stores the row currency, Paridad
                            ' and the invoice UUID on the line.
                            InsertaPagoFacturaCxC_UtilidadPerdidaCambiaria(ConfigGralInfo.CveCtaUtilidadUSD, ConfigGralInfo.CveCtaPerdidaUSD, NumFactura_, CantidadUtilidadPerdida, NumFactura, SerieFactura_, Moneda_, Paridad, dataRowItem("UUIDxml").ToString.Trim, EsCancelacion)

                        End If
                    End If
                Next

                ' Inicio: Parte de la Contabilización del pago desde Cta Devengar de Orden.
                Dim dalvatixBal As CLS_ContabilizaDalvatixBAL
                Dim facturaBal As CoreFoundation.eBook.BusinessLayer.Dalvatix.CLS_ComprobanteBAL

                ' The memorandum part adds a charge to the accrual account and one income credit
                ' per product concept of each invoice row. It then adds a memorandum bank charge
                ' and a memorandum customer credit, all numbered after the customer lines.
                If Me.ConfigGralInfo.CxCContabilizaCtasOrden = Me.CxCContabilizaOrdenPoliza Then
                    With Me.ConfigGralInfo
                        ' Only a DBNull value takes the error branch below; any other value,
                        ' Nothing or an empty string included, goes on as the account key.
                        If Not IsDBNull(.CtaDevengarOrden) Then
                            ' The accrual charge takes the converted MontoPagoTotal, with the
                            ' first invoice's number and series as its reference.
                            InsertaPagoFacturaCxC_CargoCtaDevengarOrden(.CtaDevengarOrden, MontoPagoTotal, NumFactura, SerieFactura, EsCancelacion, strCopaConceptoSer, NumMovimiento)
                            NumMovimiento += 1

                            facturaBal = New CoreFoundation.eBook.BusinessLayer.Dalvatix.CLS_ComprobanteBAL()
                            ' One CLS_ContabilizaDalvatixBAL serves all rows. Its
                            ' cargaVariableGlobales is called again with each row's FacturaID
                            ' before that row's concepts are read.
                            dalvatixBal = New CLS_ContabilizaDalvatixBAL

                            For Each dataRowItem In eFacturasPagar_DataSet.HeaderTable.Rows
                                ' Every invoice row must carry both CveBusqueda1 and CveBusqueda2.
                                ' A missing one throws, and since Update has not run, none of the
                                ' lines already added to the book are saved.
                                If Not IsDBNull(dataRowItem("CveBusqueda1")) And Not IsDBNull(dataRowItem("CveBusqueda2")) Then 'VERIFICAR SI EL CAMPO NO ES DEFINIDO.
                                    'SE CAPTURAN LAS VARIABLES ORIGINALES EN DÓLARES DE LA PARTIDA A GENERAR
                                    Dim SerieFactura_ As String = dataRowItem("SerieReferencia")
                                    Dim NumFactura_ As String = dataRowItem("NumReferencia")
                                    Dim CantidadAbonar As Double = IIf(IsDBNull(dataRowItem("Credito")), 0, dataRowItem("Credito"))
                                    Dim Moneda_ As String = dataRowItem("Moneda").ToString.Trim
                                    Dim MontoXML As Decimal = dataRowItem("MontoXML")

                                    Dim dtProductDetails As DataRow()

                                    ' CveBusqueda1 loads the Dalvatix context and CveBusqueda2
                                    ' selects the concept whose product lines are fetched. Both
                                    ' must convert to Integer.
                                    Dim FacturaID As Integer = dataRowItem("CveBusqueda1")
                                    Dim CveConceptoID As Integer = dataRowItem("CveBusqueda2")

                                    'SE CONVIERTE LA CANTIDAD ABONAR EN DESCUENTO PARCIAL O TOTAL DEL SALDO PENDIENTE A PAGAR.
                                    Dim CantidadAbonar_ As Decimal = CantidadAbonar
                                    'SE CONVIERTE A MXN LA CANTIDAD POR PARIDAD DE LA POLIZA PARA FACTURAS EN DOLARES AFECTANDO ASI SALDOS PENDIENTES
                                    'CON LO QUE FUE LA PARIDAD DEL PAGO PARA EFECTOS DE CALCULO UN MULTIPLICADOR YA QUE CANTIDADABONARCXC DEBE REGRESAR EN MXN.
                                    If Not String.IsNullOrEmpty(Moneda_) AndAlso String.Compare(Moneda_, "MXN", True) <> 0 Then
                                        CantidadAbonar_ = CantidadAbonar_ * MontoXML
                                    End If

                                    dalvatixBal.cargaVariableGlobales(FacturaID)
                                    dtProductDetails = dalvatixBal.obtenConceptosFactura(CveConceptoID)

                                    ' An invoice row with no product lines adds no income credit
                                    ' and raises no error. Each product line is credited with the
                                    ' whole CantidadAbonar_ of its invoice row.
                                    If Not dtProductDetails Is Nothing AndAlso dtProductDetails.Length > 0 Then
                                        For Each drProductDetail As DataRow In dtProductDetails
                                            ' For COPA the department comes from the product
                                            ' record, falling back to the series default. The
                                            ' service label is the product key itself, with the
                                            ' same blank-or-dot fallback used for invoices.
                                            If eFacturasPagar_DataSet.HeaderTable.Columns.Contains("CopaConceptoSer") Then
                                                Dim ClaveProducto As String = drProductDetail("ClaveProducto").ToString.Trim
                                                bolAldevia.ObtenInfo_eProductCOPA(ClaveProducto)
                                                DeptoContable = bolAldevia.ObtenDepartamento_eProductCOPA(ClaveProducto)
                                                If DeptoContable.ToString.Trim = "" Then
                                                    DeptoContable = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoVacioCOPA(SerieFactura_)
                                                End If
                                                ConcepServ = ClaveProducto
                                                If ConcepServ.ToString.Trim = "" Or ConcepServ.ToString.Trim = "." Then
                                                    ConcepServ = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenServicioVacioCOPA(SerieFactura_)
                                                End If
                                            End If
                                            ' The product key is passed as CveCtaProd. The builder
                                            ' looks up that product's account and replaces its
                                            ' first digit to reach the memorandum account.
                                            InsertaPagoFacturaCxC_CreditoIngresoORDEN(dataRowItem("UUIDxml").ToString.Trim(),
                                                                                      drProductDetail("ClaveProducto").ToString.Trim(),
                                                                                      NumFactura_, CantidadAbonar_, NumFactura,
                                                                                      SerieFactura_, Moneda_, Paridad, EsCancelacion, FacturaID,
                                                                                      ConcepServ, DeptoContable, NumMovimiento)

                                            NumMovimiento += 1

                                        Next
                                    End If

                                Else
                                    Throw New Exception("ContabilizaPagoCxC: No se logro capturar los ingresos a la poliza de la cuenta por devengar.")
                                End If
                            Next

                            ' The closing memorandum pair repeats the converted total: a charge to
                            ' CtaBancoOrden and a credit to CtaClienteOrden, both with the first
                            ' invoice's COPA service and an empty department, so "50" applies.
                            InsertaPagoFacturaCxC_CargoBANCO(.CtaBancoOrden, MontoPagoTotal, NumFactura, EsCancelacion, strCopaConceptoSer, "", NumMovimiento)
                            NumMovimiento += 1
                            ' This credit carries no UUID or currency. The first invoice's number
                            ' serves both as its reference and as NumPoliza.
                            InsertaPagoFacturaCxC_CreditoCLIENTE("", .CtaClienteOrden, NumFactura, MontoPagoTotal, NumFactura, SerieFactura, "", Paridad, EsCancelacion, strCopaConceptoSer, "", NumMovimiento)
                        Else
                            ' With the memorandum part enabled, a DBNull accrual account aborts
                            ' the posting before Update, so no line of this entry is saved.
                            Throw New Exception("ContabilizaPagoCxC: No se encontró una cuenta por devengar, favor de declarar el la configuracion general del sinf.")
                        End If
                    End With
                End If
                ' Fin: Parte de la Contabilización del pago desde Cta Devengar de Orden.

                ePoliza_Dataset.Update()

                ' The folio is returned only after Update has saved every row. A failure in Update
                ' is rethrown and no folio comes back.
                ContabilizaPagoCxC = nextFolio

            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' This overload builds CLS_PolizaInfo objects instead of DataRows, and ePoliza_Dataset is
        ''' never touched. All entities use NumMovimiento 1 or 0 and department "50", and
        ''' FechaContabilizacionLORVAVEX is not applied.
        ''' </summary>
        Public Function ContabilizaPagoCxC(ByVal CveCtaCliente As String, ByVal MontoPagoTotal As Double,
                                    ByVal Moneda As String, ByVal CveCtaBanco As String, ByVal FechaPoliza As Date,
                                    ByVal ListaPolizaDetalles As List(Of DefaultBooks.CLS_PolizaInfo),
                                    Optional ByVal EsCancelacion As Boolean = False) As String


            Try

                ' Entities are collected in posting order: the bank line first, then for each
                ' detail the customer credit, any IVA pair, and the complementary or gain/loss
                ' lines.
                Dim PolizaDetalles As New List(Of DefaultBooks.CLS_PolizaInfo)
                Dim NumFactura As String = ""
                Dim Paridad As Double = 0.0

                Me.obtenIdCapturaDePoliza()
                Me.cargaVariableGlobales()

                Dim msgException As String = Me.validaMesAnioProceso(FechaPoliza)
                If msgException <> "" Then
                    Throw New Exception(msgException)
                End If

                fechaPoliza_ = FechaPoliza
                Dim configGralBal As New CLS_ConfigGralBAL() With {.ConnectionString = Me.ConnectionString}
                ConfigGralInfo = configGralBal.GetEntityObject()

                ' One bank line is added after the first pass. After it, Paridad holds the last
                ' detail's value, and that value is used for every line of the second pass.
                For Each PolizaDetalle In ListaPolizaDetalles
                    If String.IsNullOrEmpty(PolizaDetalle.Paridad.ToString.Trim) Then
                        Paridad = 0D
                    Else
                        Paridad = CDbl(PolizaDetalle.Paridad)
                    End If

                    'SE DEBE VALIDAR QUE SI TIENE CONFIGURADO, CONTABILIZAR EL PAGO PARA APLICARLO A CUENTAS DE DOLARES
                    'SI TIENE DECLARADA LA CUENTA COMPLEMENTARIA PARA DOLARES Y TAMBIEN DEBE LA CUENTA
                    If ConfigGralInfo.FacturasAPolizasDolaresAsientoComplementaria = "S" AndAlso String.Compare(Moneda, "MXN", True) <> 0 Then
                        ' The check depends only on the header Moneda and the config, so it gives
                        ' the same result for every detail. An empty list skips it entirely.
                        If ConfigGralInfo.CveCtaDolaresComplementariaClientes = "" Then
                            msgException = "La Factura tiene Moneda Dólares, y se configuró asiento contable pero Cuenta Complementaria no está en el book 'eConfigGral'"
                            Throw New Exception(msgException)
                        End If

                        If ConfigGralInfo.CveCtaUtilidadPerdidaDolares = "" Then
                            msgException = "La Factura tiene Moneda Dólares, y se configuró asiento contable pero Cuenta Utilidad/Perdida no está en el book 'eConfigGral'"
                            Throw New Exception(msgException)
                        End If
                    End If


                    ' NumFactura ends as the last detail's NumReferencia and becomes NumPoliza of
                    ' every entity, while the DataRow overloads take the first row's number.
                    NumFactura = PolizaDetalle.NumReferencia

                Next

                ' With an empty list no bank entity is built, the second loop does nothing, and
                ' Save receives an empty list.
                If ListaPolizaDetalles.Count > 0 Then
                    If String.Compare(Moneda, "MXN", True) <> 0 Then
                        MontoPagoTotal = MontoPagoTotal * Paridad
                    End If

                    PolizaDetalles.Add(InsertaPagoFacturaCxC_CargoBANCOEntityObject(CveCtaBanco, MontoPagoTotal, NumFactura, EsCancelacion))
                End If
                ' Remainder for the complementary entities, starting at the converted bank amount;
                ' with an empty list it is never read.
                Dim MontoPagoRestante As Double = MontoPagoTotal


                For Each PolizaDetalle In ListaPolizaDetalles
                    Dim SerieFactura As String = PolizaDetalle.SerieReferencia
                    Dim NumFacturaEncPol As String = PolizaDetalle.NumReferencia
                    ' The IsDBNull test is True only when the property itself holds DBNull;
                    ' otherwise Credito is used as given.
                    Dim CantidadAbonar As Double = IIf(IsDBNull(PolizaDetalle.Credito), 0, PolizaDetalle.Credito)
                    Dim Moneda_ As String = PolizaDetalle.Moneda.ToString.Trim
                    Dim MontoXML As Decimal = PolizaDetalle.MontoXML
                    Dim CantidadAbonar_ As Decimal = CantidadAbonar

                    ' Same valuation as the DataRow overloads: a foreign detail's credit at its
                    ' own MontoXML rate, e.g. 400 at 17.00 gives 6,800.
                    If Not String.IsNullOrEmpty(Moneda_) AndAlso String.Compare(Moneda_, "MXN", True) <> 0 Then
                        CantidadAbonar_ = (CantidadAbonar_ * MontoXML)
                    End If

                    ' The customer entity gets no COPA values, the fixed NumMovimiento 1 and
                    ' department "50", unlike the DataRow overload's running number.
                    PolizaDetalles.Add(InsertaPagoFacturaCxC_CreditoCLIENTEEntityObject(PolizaDetalle.UUIDxml.ToString().Trim(),
                                                                                        PolizaDetalle.CveCtaContable.ToString.Trim(), NumFacturaEncPol, CantidadAbonar_,
                                                                                        NumFactura, SerieFactura, Moneda_, Paridad, EsCancelacion))

                    If Me.ConfigGralInfo.AfectaIVAenChequesCxP = "S" Then
                        Dim CantidadIvaTrasladado As Double = 0.0
                        If CantidadIvaTrasladado > 0.0 Then
                            PolizaDetalles.Add(InsertaPagoFacturaCxC_CargoIVAxTrasladarEntityObject(CveCtaCliente, NumFacturaEncPol, CantidadIvaTrasladado, ConfigGralInfo.CveCtaIva16, NumFactura,
                                                EsCancelacion))
                            PolizaDetalles.Add(InsertaPagoFacturaCxC_CreditoIVAtrasladadoEntityObject(CveCtaCliente, NumFacturaEncPol, CantidadIvaTrasladado, ConfigGralInfo.CveCtaIvaTrasladado16, NumFactura, "", EsCancelacion))
                        End If
                    End If

                    If ConfigGralInfo.AfectaIVAenPagosCxC = "S" Then
                        ' Same proportional IVA split as the DataRow overload, with the detail's
                        ' series and number used for the lookup. The pair is returned as entities
                        ' and added to the list.
                        Dim contaDalvatixDal As New DataLayer.CLS_ContabilizaDalvatixDAL()

                        'Calculamos la cantidad proporcional de iva a trasladar de la parte del iva completo, ya que no tiene iva por partida.
                        'Obtenemos el porcentaje del subtotal de la factura total
                        Dim SubTotalFactura As Double = 0.0

                        'aqui se obtiene el total de iva a trasladar, osea el iva total de la factura
                        Dim MontoIvaFactura As Double = contaDalvatixDal.ObtenIvaFactura(SerieFactura, NumFacturaEncPol, SubTotalFactura)

                        'SE CALCULA EL DECIMAL DE LA PARCIDAD DENTRO DEL SUBTOTAL CALCULADO EN SUBTOTAL SIN IVA Y IEPS/2
                        Dim ImporteDecimalSubtotal As Double = CantidadAbonar_ / SubTotalFactura

                        'SE CALCULA EL MONTO DE IVA PROPORCIONAL POR PARTIDA CORRESPONDIENTE AL IVA PROPORCIONAL QUE SE IMPORTO
                        Dim MontoIEPSsobreIVA As Double = MontoIvaFactura * ImporteDecimalSubtotal

                        If MontoIEPSsobreIVA > 0.0 Then
                            PolizaDetalles.Add(InsertaPagoFacturaCxC_CargoIVAxTrasladarEntityObject(CveCtaCliente, NumFacturaEncPol, MontoIEPSsobreIVA, ConfigGralInfo.CveCtaIva16, NumFactura, EsCancelacion))
                            PolizaDetalles.Add(InsertaPagoFacturaCxC_CreditoIVAtrasladadoEntityObject(CveCtaCliente, NumFacturaEncPol, MontoIEPSsobreIVA, ConfigGralInfo.CveCtaIvaTrasladado16, NumFactura, SerieFactura, EsCancelacion))
                        End If
                    End If

                    If ConfigGralInfo.FacturasAPolizasDolaresAsientoComplementaria = "S" Then
                        ' The formula matches the DataRow overload: what earlier rows left of the
                        ' converted MontoPagoTotal minus the credit minus the rate-difference term.
                        If Not String.IsNullOrEmpty(Moneda_) AndAlso String.Compare(Moneda, "MXN", True) <> 0 Then
                            'SE CALCULA EL SALDO RESTARIO PARA GENERAR LA CUENTA COMPLEMENTARIA EN DÓLARES
                            Dim CantidadComplementaria As Double = MontoPagoRestante - CantidadAbonar_ - (CantidadAbonar * (Paridad - MontoXML))
                            MontoPagoRestante = 0

                            ' Once an earlier detail has zeroed the remainder,
                            ' CantidadComplementaria for a later detail is negative. The entity
                            ' builder stores it as a signed credit.
                            PolizaDetalles.Add(InsertaPagoFacturaCxC_ComplementariaDolaresEntityObject(ConfigGralInfo.CveCtaDolaresComplementariaClientes, NumFacturaEncPol,
                                                                        CantidadComplementaria, NumFactura, SerieFactura, EsCancelacion))

                            'The premise is that the exchange rate at any time will decrease the payment that is made to the lender, 
                            'decreasing the value of the loan and generating a GAIN when the value of the loan is adjusted.
                            Dim CantidadUtilidadPerdida As Double = CantidadAbonar * (Paridad - MontoXML)
                            ' The single-account entity stores the signed gain or loss as a
                            ' credit, or as a charge on cancellation.
                            PolizaDetalles.Add(InsertaPagoFacturaCxC_UtilidadPerdidaCambiariaEntityObject(ConfigGralInfo.CveCtaUtilidadPerdidaDolares, NumFacturaEncPol,
                                                                           CantidadUtilidadPerdida, NumFactura, SerieFactura, EsCancelacion))

                        End If
                    Else 'VA A SER UN ASIENTO DE UTILIDAD O DE PERDIDA DIRECTO

                        ' Direct mode works as in the DataRow overload: only foreign details whose
                        ' MontoXML differs from Paridad by more than 0.05 get a gain or loss
                        ' entity.
                        If Not String.IsNullOrEmpty(Moneda_) AndAlso String.Compare(Moneda_, "MXN", True) <> 0 AndAlso Math.Abs(Paridad - MontoXML) > 0.05 Then
                            'SE CALCULA LA UTILIDAD PERDIDA AL PRECIO ORIGINAL AL CAMBIO DE VALOR COTIZADO VS MONTO DE COBRO Y SE AJUSTA.
                            Dim CantidadUtilidadPerdida As Decimal = CDec(CantidadAbonar * Paridad) - CantidadAbonar_
                            PolizaDetalles.Add(InsertaPagoFacturaCxC_UtilidadPerdidaCambiariaEntityObject(ConfigGralInfo.CveCtaUtilidadUSD, ConfigGralInfo.CveCtaPerdidaUSD, NumFacturaEncPol,
                                                                                                          CantidadUtilidadPerdida, NumFactura, SerieFactura, Moneda_,
                                                                                                          Paridad, PolizaDetalle.UUIDxml.ToString().Trim, EsCancelacion))
                        End If

                    End If
                Next

                ' Save receives all entities at once, and its string result is returned in place
                ' of a folio number. FolioPoliza on each entity holds whatever nextFolio held,
                ' because this overload reserves no folio itself.
                ContabilizaPagoCxC = PolizaBAL.Save(PolizaDetalles, Nothing)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Same flow as the first DataRow overload, without COPA labels, memorandum lines or
        ''' running numbers. Every line keeps its builder's default number and department "50". The
        ''' input table needs the same columns and at least one row.
        ''' </summary>
        Public Function ContabilizaPagoCxC_Nuevo(ByVal CveCtaCliente As String, ByVal MontoPagoTotal As Double, ByVal Moneda As String, ByVal CveCtaBanco As String, ByVal FechaPoliza As Date, ByVal eFacturasPagar_DataSet As CoreFoundation.eBook.BusinessLayer.CLS_BookDataset, Optional ByVal EsCancelacion As Boolean = False) As Integer

            ' NumFactura stays the first row's number, while SerieFactura is overwritten by each
            ' row. After the loop it holds the last row's series.
            Dim NumFactura As String
            Dim SerieFactura As String

            Try

                Me.obtenIdCapturaDePoliza()
                Me.cargaVariableGlobales()

                Dim msgException As String = Me.validaMesAnioProceso(FechaPoliza)
                If msgException <> "" Then
                    Throw New Exception(msgException)
                End If

                fechaPoliza_ = FechaPoliza
                Dim configGralBal As New CLS_ConfigGralBAL() With {.ConnectionString = Me.ConnectionString}
                ConfigGralInfo = configGralBal.GetEntityObject()

                Dim Paridad As Double = 0.0
                If String.IsNullOrEmpty(eFacturasPagar_DataSet.HeaderTable.Rows(0)("Paridad").ToString.Trim) Then
                    Paridad = 0D
                Else
                    Paridad = CDbl(eFacturasPagar_DataSet.HeaderTable.Rows(0)("Paridad"))
                End If

                'SE DEBE VALIDAR QUE SI TIENE CONFIGURADO, CONTABILIZAR EL PAGO PARA APLICARLO A CUENTAS DE DOLARES
                'SI TIENE DECLARADA LA CUENTA COMPLEMENTARIA PARA DOLARES Y TAMBIEN DEBE LA CUENTA
                If ConfigGralInfo.FacturasAPolizasDolaresAsientoComplementaria = "S" AndAlso String.Compare(Moneda, "MXN", True) <> 0 Then
                    If ConfigGralInfo.CveCtaDolaresComplementariaClientes = "" Then
                        msgException = "La Factura tiene Moneda Dólares, y se configuró asiento contable pero Cuenta Complementaria no está en el book 'eConfigGral'"
                        Throw New Exception(msgException)
                    End If

                    If ConfigGralInfo.CveCtaUtilidadPerdidaDolares = "" Then
                        msgException = "La Factura tiene Moneda Dólares, y se configuró asiento contable pero Cuenta Utilidad/Perdida no está en el book 'eConfigGral'"
                        Throw New Exception(msgException)
                    End If
                End If

                ' The book is opened with the condition 1 > 2, which no row meets, so it collects
                ' only this entry's lines.
                ePoliza_Dataset = New CoreFoundation.eBook.BusinessLayer.CLS_BookDataset("ePoliza", "1 > 2", "", ConnectionString)

                ' The connection string is assigned before obtenSiguienteFolioPoliza is called;
                ' the folio comes from the year and month of FechaPoliza.
                Dim ImportaPolizaBal As New CLS_ImportaPolizaBAL
                ImportaPolizaBal.ConnectionString = Me.ConnectionString
                nextFolio = ImportaPolizaBal.obtenSiguienteFolioPoliza(Year(FechaPoliza), Month(FechaPoliza), idCapturaContable)

                If nextFolio = 0 Then
                    Throw New Exception("No se pudo obtener siguiente Folio de Póliza a utilizar")
                End If

                ' The first row's number becomes NumPoliza of every line.
                NumFactura = eFacturasPagar_DataSet.HeaderTable.Rows(0)("NumReferencia")

                If String.Compare(Moneda, "MXN", True) <> 0 Then
                    MontoPagoTotal = MontoPagoTotal * Paridad
                End If

                ' The bank line takes the converted total with number 1, department "50" and no
                ' COPA service.
                InsertaPagoFacturaCxC_CargoBANCO(CveCtaBanco, MontoPagoTotal, NumFactura, EsCancelacion)
                Dim MontoPagoRestante As Double = MontoPagoTotal

                'recorremos todos los renglones del dataset de facturasxPagar para hacer los cargos y creditos
                For Each dataRowItem In eFacturasPagar_DataSet.HeaderTable.Rows
                    'SE CAPTURAN LAS VARIABLES ORIGINALES EN DÓLARES DE LA PARTIDA A GENERAR
                    SerieFactura = dataRowItem("SerieReferencia")
                    ' NumReferencia and MontoXML are converted without a DBNull check, so each row
                    ' must carry them; Credito falls back to 0.
                    Dim NumFactura_ As String = dataRowItem("NumReferencia")
                    Dim CantidadAbonar As Double = IIf(IsDBNull(dataRowItem("Credito")), 0, dataRowItem("Credito"))
                    Dim Moneda_ As String = dataRowItem("Moneda").ToString.Trim
                    Dim MontoXML As Decimal = dataRowItem("MontoXML")

                    'SE CONVIERTE LA CANTIDAD ABONAR EN DESCUENTO PARCIAL O TOTAL DEL SALDO PENDIENTE A PAGAR.
                    Dim CantidadAbonar_ As Decimal = CantidadAbonar
                    'SE CONVIERTE A MXN LA CANTIDAD POR PARIDAD DE LA POLIZA PARA FACTURAS EN DOLARES AFECTANDO ASI SALDOS PENDIENTES
                    'CON LO QUE FUE LA PARIDAD DEL PAGO PARA EFECTOS DE CALCULO UN MULTIPLICADOR YA QUE CANTIDADABONARCXC DEBE REGRESAR EN MXN.
                    If Not String.IsNullOrEmpty(Moneda_) AndAlso String.Compare(Moneda_, "MXN", True) <> 0 Then
                        ' A foreign row is valued at its MontoXML rate, as in the first overload:
                        ' 400 at 17.00 gives 6,800.
                        CantidadAbonar_ = CantidadAbonar_ * MontoXML
                    End If

                    'primeramente se aplica el credito a cliente
                    'se envia la cantidad abonar de la cuenta de cliente de dolares a pesos mxp
                    'para que haga los ajustes correctamente

                    InsertaPagoFacturaCxC_CreditoCLIENTE(dataRowItem("UUIDxml").ToString.Trim(), dataRowItem("CveCtaContable").ToString.Trim(), NumFactura_, CantidadAbonar_, NumFactura, SerieFactura, Moneda_, Paridad, EsCancelacion)

                    'SE AFECTA COMO CARGO EL IVA TRASLADADO AL CLIENTE
                    'VALIDAR QUE HAYA IVA A TRASLADAR

                    If Me.ConfigGralInfo.AfectaIVAenChequesCxP = "S" Then
                        Dim CantidadIvaTrasladado As Double = 0.0
                        If CantidadIvaTrasladado > 0.0 Then
                            InsertaPagoFacturaCxC_CargoIVAxTrasladar(CveCtaCliente, NumFactura_, CantidadIvaTrasladado, ConfigGralInfo.CveCtaIva16, NumFactura, EsCancelacion)
                            InsertaPagoFacturaCxC_CreditoIVAtrasladado(CveCtaCliente, NumFactura_, CantidadIvaTrasladado, ConfigGralInfo.CveCtaIvaTrasladado16, NumFactura, "", EsCancelacion)
                        End If
                    End If

                    ' The IVA lookup uses this row's series, held in SerieFactura, and number.
                    If ConfigGralInfo.AfectaIVAenPagosCxC = "S" Then
                        Dim contaDalvatixDal As New DataLayer.CLS_ContabilizaDalvatixDAL()

                        'Calculamos la cantidad proporcional de iva a trasladar de la parte del iva completo, ya que no tiene iva por partida.
                        'Obtenemos el porcentaje del subtotal de la factura total
                        Dim SubTotalFactura As Double = 0.0

                        'aqui se obtiene el total de iva a trasladar, osea el iva total de la factura
                        Dim MontoIvaFactura As Double = contaDalvatixDal.ObtenIvaFactura(SerieFactura, NumFactura_, SubTotalFactura)

                        'SE CALCULA EL DECIMAL DE LA PARCIDAD DENTRO DEL SUBTOTAL CALCULADO EN SUBTOTAL SIN IVA Y IEPS/2
                        Dim ImporteDecimalSubtotal As Double = CantidadAbonar_ / SubTotalFactura

                        'SE CALCULA EL MONTO DE IVA PROPORCIONAL POR PARTIDA CORRESPONDIENTE AL IVA PROPORCIONAL QUE SE IMPORTO
                        Dim MontoIEPSsobreIVA As Double = MontoIvaFactura * ImporteDecimalSubtotal

                        If MontoIEPSsobreIVA > 0.0 Then
                            InsertaPagoFacturaCxC_CargoIVAxTrasladar(CveCtaCliente, NumFactura_, MontoIEPSsobreIVA, ConfigGralInfo.CveCtaIva16, NumFactura, EsCancelacion)
                            InsertaPagoFacturaCxC_CreditoIVAtrasladado(CveCtaCliente, NumFactura_, MontoIEPSsobreIVA, ConfigGralInfo.CveCtaIvaTrasladado16, NumFactura, SerieFactura, EsCancelacion)
                        End If

                    End If

                    If ConfigGralInfo.FacturasAPolizasDolaresAsientoComplementaria = "S" Then
                        ' Here the rate-difference term uses the converted CantidadAbonar_ rather
                        ' than the face credit. With 400 at MontoXML 17.00 and Paridad 17.50 the
                        ' term is 6,800 × 0.50 = 3,400, and the complementary line gets 17,500 -
                        ' 6,800 - 3,400 = 7,300.
                        If Not String.IsNullOrEmpty(Moneda_) AndAlso String.Compare(Moneda, "MXN", True) <> 0 Then

                            'SE CALCULA EL SALDO RESTARIO PARA GENERAR LA CUENTA COMPLEMENTARIA EN DÓLARES
                            Dim CantidadComplementaria As Double = MontoPagoRestante - CantidadAbonar_ - (CantidadAbonar_ * (Paridad - MontoXML))
                            MontoPagoRestante = 0
                            'CUENTA COMPLEMENTARIA AFECTADA EN DÓLARES
                            InsertaPagoFacturaCxC_ComplementariaDolares(ConfigGralInfo.CveCtaDolaresComplementariaClientes, NumFactura_, CantidadComplementaria, NumFactura, SerieFactura, EsCancelacion)

                            'The premise is that the exchange rate at any time will decrease the payment that is made to the lender, 
                            'decreasing the value of the loan and generating a GAIN when the value of the loan is adjusted.
                            Dim CantidadUtilidadPerdida As Double = CantidadAbonar_ * (Paridad - MontoXML)
                            ' With the same numbers the single-account gain or loss line receives
                            ' 6,800 × 0.50 = 3,400.
                            InsertaPagoFacturaCxC_UtilidadPerdidaCambiaria(ConfigGralInfo.CveCtaUtilidadPerdidaDolares, NumFactura_, CantidadUtilidadPerdida, NumFactura, SerieFactura, EsCancelacion)

                        End If
                    Else 'VA A SER UN ASIENTO DE UTILIDAD O DE PERDIDA DIRECTO

                        ' Direct mode posts a two-account gain or loss only when the row is
                        ' foreign and MontoXML differs from Paridad by more than 0.05.
                        If Not String.IsNullOrEmpty(Moneda_) AndAlso String.Compare(Moneda_, "MXN", True) <> 0 AndAlso Math.Abs(Paridad - MontoXML) > 0.05 Then
                            'SE CALCULA LA UTILIDAD PERDIDA AL PRECIO ORIGINAL AL CAMBIO DE VALOR COTIZADO VS MONTO DE COBRO Y SE AJUSTA.
                            Dim CantidadUtilidadPerdida As Decimal = CDec(CantidadAbonar * Paridad) - CantidadAbonar_
                            InsertaPagoFacturaCxC_UtilidadPerdidaCambiaria(ConfigGralInfo.CveCtaUtilidadUSD, ConfigGralInfo.CveCtaPerdidaUSD, NumFactura_, CantidadUtilidadPerdida, NumFactura,
                                                                            SerieFactura, Moneda_, Paridad, dataRowItem("UUIDxml").ToString.Trim, EsCancelacion)

                        End If

                    End If
                Next

                ePoliza_Dataset.Update()

                ' The folio is returned after Update has saved all rows of the entry.
                ContabilizaPagoCxC_Nuevo = nextFolio

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        'Monto Total de Pago, Moneda y Cuenta de Banco pueden cambiar para cada factura pagada por parte del cliente
        Public Function ContabilizaPagoCxCMulti(ByVal CveCtaCliente As String, ByVal MontoPagoTotal As List(Of Double), ByVal Moneda As List(Of String), ByVal CveCtaBanco As List(Of String), ByVal FechaPoliza As Date, ByVal eFacturasPagar_DataSet As List(Of CoreFoundation.eBook.BusinessLayer.CLS_BookDataset), Optional ByVal EsCancelacion As Boolean = False) As Integer
            ' Posts several payments into one entry. Payment i uses MontoPagoTotal(i), Moneda(i),
            ' CveCtaBanco(i) and the invoice table eFacturasPagar_DataSet(i), so those lists need
            ' at least as many items as MontoPagoTotal. NumMovimiento runs across all payments,
            ' starting at 2.
            Dim NumMovimiento As Integer = 2
            Try
                ' cont_pol makes the folio request happen once, on the first payment. cont_dt is
                ' the index of the current payment in the parallel lists and grows at the end of
                ' each payment.
                Dim cont_pol As Integer = 0
                Dim cont_dt As Integer = 0
                Dim _CveDepartamentoContable = String.Empty

                Me.obtenIdCapturaDePoliza()
                Me.cargaVariableGlobales()

                Dim msgException As String = Me.validaMesAnioProceso(FechaPoliza)
                If msgException <> "" Then
                    Throw New Exception(msgException)
                End If

                fechaPoliza_ = FechaPoliza
                Dim configGralBal As New CLS_ConfigGralBAL() With {.ConnectionString = Me.ConnectionString}
                ConfigGralInfo = configGralBal.GetEntityObject()

                'se crea la instancia al Cls_BookDataset, ya que tanto si es en multimoneda genera el RefDocSaldo y sino tambien lo genera
                'en duro
                ePoliza_Dataset = New CoreFoundation.eBook.BusinessLayer.CLS_BookDataset("ePoliza", "1 > 2", "", ConnectionString)


                'recorremos todos los renglones del dataset de facturasxPagar para hacer los cargos y creditos
                For Each dataRowItem In MontoPagoTotal

                    'recibe la paridad desde la admon de cuentas por pagar
                    Dim Paridad As Double = 0.0

                    ' Each payment reads its rate from the first row of its own invoice table. A
                    ' blank value gives 0.
                    If String.IsNullOrEmpty(eFacturasPagar_DataSet.Item(cont_dt).HeaderTable.Rows(0)("Paridad").ToString.Trim) Then
                        Paridad = 0D
                    Else
                        Paridad = CDbl(eFacturasPagar_DataSet(cont_dt).HeaderTable.Rows(0)("Paridad"))
                    End If

                    'SE DEBE VALIDAR QUE SI TIENE CONFIGURADO, CONTABILIZAR EL PAGO PARA APLICARLO A CUENTAS DE DOLARES
                    'SI TIENE DECLARADA LA CUENTA COMPLEMENTARIA PARA DOLARES Y TAMBIEN DEBE LA CUENTA
                    If ConfigGralInfo.FacturasAPolizasDolaresAsientoComplementaria = "S" AndAlso String.Compare(Moneda(cont_dt), "MXN", True) <> 0 Then
                        If ConfigGralInfo.CveCtaDolaresComplementariaClientes = "" Then
                            msgException = "La Factura tiene Moneda Dólares, y se configuró asiento contable pero Cuenta Complementaria no está en el book 'eConfigGral'"
                            Throw New Exception(msgException)
                        End If

                        If ConfigGralInfo.CveCtaUtilidadPerdidaDolares = "" Then
                            msgException = "La Factura tiene Moneda Dólares, y se configuró asiento contable pero Cuenta Utilidad/Perdida no está en el book 'eConfigGral'"
                            Throw New Exception(msgException)
                        End If
                    End If


                    ' Only the first payment reserves a folio, so all payments share one folio and
                    ' one Update.
                    If cont_pol = 0 Then
                        Dim ImportaPolizaBal As New CLS_ImportaPolizaBAL() With {.ConnectionString = Me.ConnectionString}
                        nextFolio = ImportaPolizaBal.obtenSiguienteFolioPoliza(Year(FechaPoliza), Month(FechaPoliza), idCapturaContable)

                        If nextFolio = 0 Then
                            Throw New Exception("No se pudo obtener siguiente Folio de Póliza a utilizar")
                        End If

                        cont_pol = cont_pol + 1
                    End If

                    ' Number and series come from the first table for every payment, so all lines
                    ' of all payments carry the first invoice of the first payment as NumPoliza.
                    ' NumFactura is an Integer here, so NumReferencia must convert to a whole
                    ' number.
                    Dim NumFactura As Integer = eFacturasPagar_DataSet(0).HeaderTable.Rows(0)("NumReferencia")
                    Dim SerieFactura As String = eFacturasPagar_DataSet(0).HeaderTable.Rows(0)("SerieReferencia").ToString().Trim

                    If String.Compare(Moneda(cont_dt), "MXN", True) <> 0 Then
                        ' Assigning to the For Each variable changes only this local copy of the
                        ' payment amount, not the list item. The converted value feeds the bank
                        ' line, the remainder and the memorandum lines of this payment.
                        dataRowItem = dataRowItem * Paridad
                    End If

                    Dim CveDeptoContable As String

                    Dim bolAldevia As New CLS_ContabilizaPagoCxC_ALDEVIAbal

                    CveDeptoContable = ""
                    Dim ConcepServ As String = ""
                    Dim strCopaConceptoSer As String = ""
                    ' The COPA column test is made on the first table for every payment, and its
                    ' lookups fill CveDeptoContable and ConcepServ for the bank line.
                    If eFacturasPagar_DataSet(0).HeaderTable.Columns.Contains("CopaConceptoSer") Then
                        If (ProcesoAldevia()) Then
                            Call bolAldevia.obtenInfoFACTURA(SerieFactura, NumFactura)
                            CveDeptoContable = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoContableCOPA(bolAldevia._DepartamentoFactura)
                            If CveDeptoContable.ToString.Trim = "" Then
                                CveDeptoContable = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoVacioCOPA(SerieFactura)
                            End If
                            ConcepServ = bolAldevia._ServicioFactura
                            If ConcepServ.ToString.Trim = "" Or ConcepServ.ToString.Trim = "." Then
                                ConcepServ = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenServicioVacioCOPA(SerieFactura)
                            End If
                            strCopaConceptoSer = ConcepServ
                        End If
                    End If

                    ' The bank line uses this payment's own bank account and the COPA service. It
                    ' gets number 1 and department "50" for every payment.
                    InsertaPagoFacturaCxC_CargoBANCO(CveCtaBanco(cont_dt), dataRowItem, NumFactura,
                                                     EsCancelacion, ConcepServ)
                    ' The remainder restarts at each payment's converted amount, so the first
                    ' foreign row of each payment gets its own complementary amount.
                    Dim MontoPagoRestante As Double = dataRowItem
                    'recorremos todos los renglones del dataset de facturasxPagar para hacer los cargos y creditos
                    For Each dataRowItem2 In eFacturasPagar_DataSet(cont_dt).HeaderTable.Rows
                        'SE CAPTURAN LAS VARIABLES ORIGINALES EN DÓLARES DE LA PARTIDA A GENERAR
                        Dim SerieFactura_ As String = dataRowItem2("SerieReferencia")
                        ' NumReferencia is converted to Integer here too, and SerieReferencia and
                        ' MontoXML must not be DBNull.
                        Dim NumFactura_ As Integer = dataRowItem2("NumReferencia")
                        Dim CantidadAbonar As Double = IIf(IsDBNull(dataRowItem2("Credito")), 0, dataRowItem2("Credito"))
                        Dim Moneda_ As String = dataRowItem2("Moneda").ToString.Trim
                        Dim MontoXML As Decimal = dataRowItem2("MontoXML")

                        'SE CONVIERTE LA CANTIDAD ABONAR EN DESCUENTO PARCIAL O TOTAL DEL SALDO PENDIENTE A PAGAR.
                        Dim CantidadAbonar_ As Decimal = CantidadAbonar
                        'SE CONVIERTE A MXN LA CANTIDAD POR PARIDAD DE LA POLIZA PARA FACTURAS EN DOLARES AFECTANDO ASI SALDOS PENDIENTES
                        'CON LO QUE FUE LA PARIDAD DEL PAGO PARA EFECTOS DE CALCULO UN MULTIPLICADOR YA QUE CANTIDADABONARCXC DEBE REGRESAR EN MXN.
                        If String.Compare(Moneda_, "MXN", True) <> 0 Then
                            ' Here any row whose currency is not MXN, a blank one included, is
                            ' valued at the payment's Paridad instead of its MontoXML: 400 at
                            ' 17.50 gives 7,000.
                            CantidadAbonar_ = CantidadAbonar_ * Paridad
                        End If

                        ' Per-row COPA lookup as in the single-payment overload. The customer line
                        ' below is passed ConcepServ and an empty department, so its department
                        ' becomes "50".
                        If eFacturasPagar_DataSet(0).HeaderTable.Columns.Contains("CopaConceptoSer") Then
                            If (ProcesoAldevia()) Then
                                Call bolAldevia.obtenInfoFACTURA(SerieFactura_, NumFactura_)
                                CveDeptoContable = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoContableCOPA(bolAldevia._DepartamentoFactura)
                                If CveDeptoContable.ToString.Trim = "" Then
                                    CveDeptoContable = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenDeptoVacioCOPA(SerieFactura_)
                                End If
                                ConcepServ = bolAldevia._ServicioFactura
                                If ConcepServ.ToString.Trim = "" Or ConcepServ.ToString.Trim = "." Then
                                    ConcepServ = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenServicioVacioCOPA(SerieFactura_)
                                End If
                            End If
                        End If

                        'primeramente se aplica el credito a cliente
                        'se envia la cantidad abonar de la cuenta de cliente de dolares a pesos mxp
                        'para que haga los ajustes correctamente
                        InsertaPagoFacturaCxC_CreditoCLIENTE(dataRowItem2("UUIDxml").ToString.Trim(),
                                dataRowItem2("CveCtaContable").ToString.Trim(), NumFactura_, CantidadAbonar_, NumFactura, SerieFactura_,
                                Moneda_, Paridad, EsCancelacion, ConcepServ, "", NumMovimiento)
                        ' The counter keeps growing across payments, so numbers stay distinct
                        ' within the shared folio.
                        NumMovimiento += 1

                        ' Only the IVA-on-payment split is applied in this method. Its ratio uses
                        ' the Paridad-valued CantidadAbonar_ from above.
                        If Me.ConfigGralInfo.AfectaIVAenPagosCxC = "S" Then
                            Dim contaDalvatixDal As New DataLayer.CLS_ContabilizaDalvatixDAL()

                            'Calculamos la cantidad proporcional de iva a trasladar de la parte del iva completo, ya que no tiene iva por partida.
                            'Obtenemos el porcentaje del subtotal de la factura total
                            Dim SubTotalFactura As Double = 0.0

                            'aqui se obtiene el total de iva a trasladar, osea el iva total de la factura
                            Dim MontoIvaFactura As Double = contaDalvatixDal.ObtenIvaFactura(SerieFactura_, NumFactura_, SubTotalFactura)

                            'SE CALCULA EL DECIMAL DE LA PARCIDAD DENTRO DEL SUBTOTAL CALCULADO EN SUBTOTAL SIN IVA Y IEPS/2
                            Dim ImporteDecimalSubtotal As Double = CantidadAbonar_ / SubTotalFactura

                            'SE CALCULA EL MONTO DE IVA PROPORCIONAL POR PARTIDA CORRESPONDIENTE AL IVA PROPORCIONAL QUE SE IMPORTO
                            Dim MontoIEPSsobreIVA As Double = MontoIvaFactura * ImporteDecimalSubtotal

                            If MontoIEPSsobreIVA > 0.0 Then
                                InsertaPagoFacturaCxC_CargoIVAxTrasladar(CveCtaCliente, NumFactura_, MontoIEPSsobreIVA, ConfigGralInfo.CveCtaIva16, NumFactura, EsCancelacion)
                                InsertaPagoFacturaCxC_CreditoIVAtrasladado(CveCtaCliente, NumFactura_, MontoIEPSsobreIVA, ConfigGralInfo.CveCtaIvaTrasladado16, NumFactura, SerieFactura_, EsCancelacion)
                            End If

                        End If

                        If ConfigGralInfo.FacturasAPolizasDolaresAsientoComplementaria = "S" Then
                            ' The foreign test uses this payment's Moneda(cont_dt). Each row
                            ' starts from what earlier rows left of the converted payment: 17,500 -
                            ' 7,000 - 400 × 0.50 = 10,300 for the first.
                            If String.Compare(Moneda(cont_dt), "MXN", True) <> 0 Then

                                'SE CALCULA EL SALDO RESTARIO PARA GENERAR LA CUENTA COMPLEMENTARIA EN DÓLARES
                                Dim CantidadComplementaria As Double = MontoPagoRestante - CantidadAbonar_ - (CantidadAbonar * (Paridad - MontoXML))
                                MontoPagoRestante = 0
                                'CUENTA COMPLEMENTARIA AFECTADA EN DÓLARES CXC
                                InsertaPagoFacturaCxC_ComplementariaDolares(ConfigGralInfo.CveCtaDolaresComplementariaClientes, NumFactura_,
                                        CantidadComplementaria, NumFactura, SerieFactura_, EsCancelacion)

                                'The premise is that the exchange rate at any time will decrease the payment that is made to the lender, 
                                'decreasing the value of the loan and generating a GAIN when the value of the loan is adjusted.
                                Dim CantidadUtilidadPerdida As Double = CantidadAbonar * (Paridad - MontoXML)
                                ' The single-account line receives Credito × (Paridad - MontoXML):
                                ' 400 × 0.50 = 200.
                                InsertaPagoFacturaCxC_UtilidadPerdidaCambiaria(ConfigGralInfo.CveCtaUtilidadPerdidaDolares, NumFactura_, CantidadUtilidadPerdida, NumFactura, SerieFactura_, EsCancelacion)

                            End If
                        Else 'VA A SER UN ASIENTO DE UTILIDAD O DE PERDIDA DIRECTO

                            ' Direct mode has no empty-currency test here, so a row with a blank
                            ' currency counts as foreign when its rate differs by more than 0.05.
                            If String.Compare(Moneda_, "MXN", True) <> 0 AndAlso Math.Abs(Paridad - MontoXML) > 0.05 Then

                                'SE CALCULA LA UTILIDAD PERDIDA
                                Dim CantidadUtilidadPerdida As Decimal = CDec(CantidadAbonar * Paridad) - CantidadAbonar_
                                InsertaPagoFacturaCxC_UtilidadPerdidaCambiaria(ConfigGralInfo.CveCtaUtilidadUSD, ConfigGralInfo.CveCtaPerdidaUSD, NumFactura_, CantidadUtilidadPerdida,
                                    NumFactura, SerieFactura_, Moneda_, Paridad, dataRowItem2("UUIDxml").ToString.Trim,
                                                                               EsCancelacion)

                            End If
                        End If
                    Next

                    ' Inicio: Parte de la Contabilización del pago desde Cta Devengar de Orden.
                    Dim dalvatixBal As CLS_ContabilizaDalvatixBAL
                    Dim facturaBal As CoreFoundation.eBook.BusinessLayer.Dalvatix.CLS_ComprobanteBAL

                    ' The memorandum part runs once per payment, with that payment's converted
                    ' amount and its own invoice table.
                    If Me.ConfigGralInfo.CxCContabilizaCtasOrden = Me.CxCContabilizaOrdenPoliza Then
                        With Me.ConfigGralInfo
                            If Not IsDBNull(.CtaDevengarOrden) Then
                                ' The accrual charge takes this payment's converted amount, with
                                ' the first invoice's number and series as reference.
                                InsertaPagoFacturaCxC_CargoCtaDevengarOrden(.CtaDevengarOrden, dataRowItem, NumFactura, SerieFactura, EsCancelacion, strCopaConceptoSer, NumMovimiento)
                                NumMovimiento += 1

                                facturaBal = New CoreFoundation.eBook.BusinessLayer.Dalvatix.CLS_ComprobanteBAL()
                                dalvatixBal = New CLS_ContabilizaDalvatixBAL

                                For Each dataRowItem2 In eFacturasPagar_DataSet(cont_dt).HeaderTable.Rows
                                    ' Each row of this payment's table must carry CveBusqueda1 and
                                    ' CveBusqueda2, or the whole entry is abandoned before Update.
                                    If Not IsDBNull(dataRowItem2("CveBusqueda1")) And Not IsDBNull(dataRowItem2("CveBusqueda2")) Then 'VERIFICAR SI EL CAMPO NO ES DEFINIDO.
                                        'SE CAPTURAN LAS VARIABLES ORIGINALES EN DÓLARES DE LA PARTIDA A GENERAR
                                        Dim SerieFactura_ As String = dataRowItem2("SerieReferencia")
                                        Dim NumFactura_ As String = dataRowItem2("NumReferencia")
                                        Dim CantidadAbonar As Double = IIf(IsDBNull(dataRowItem2("Credito")), 0, dataRowItem2("Credito"))
                                        Dim Moneda_ As String = dataRowItem2("Moneda").ToString.Trim
                                        Dim MontoXML As Decimal = dataRowItem2("MontoXML")

                                        Dim dtProductDetails As DataRow()

                                        Dim FacturaID As Integer = dataRowItem2("CveBusqueda1")
                                        Dim CveConceptoID As Integer = dataRowItem2("CveBusqueda2")


                                        'SE CONVIERTE LA CANTIDAD ABONAR EN DESCUENTO PARCIAL O TOTAL DEL SALDO PENDIENTE A PAGAR.
                                        Dim CantidadAbonar_ As Decimal = CantidadAbonar
                                        'SE CONVIERTE A MXN LA CANTIDAD POR PARIDAD DE LA POLIZA PARA FACTURAS EN DOLARES AFECTANDO ASI SALDOS PENDIENTES
                                        'CON LO QUE FUE LA PARIDAD DEL PAGO PARA EFECTOS DE CALCULO UN MULTIPLICADOR YA QUE CANTIDADABONARCXC DEBE REGRESAR EN MXN.
                                        If Not String.IsNullOrEmpty(Moneda_) AndAlso String.Compare(Moneda_, "MXN", True) <> 0 Then
                                            ' Income credits are valued at MontoXML, unlike the
                                            ' customer credits above, which use the payment's
                                            ' Paridad.
                                            CantidadAbonar_ = CantidadAbonar_ * MontoXML
                                        End If

                                        dalvatixBal.cargaVariableGlobales(FacturaID)
                                        dtProductDetails = dalvatixBal.obtenConceptosFactura(CveConceptoID)

                                        If Not dtProductDetails Is Nothing AndAlso dtProductDetails.Length > 0 Then
                                            For Each drProductDetail As DataRow In dtProductDetails
                                                ' Only the service label is taken from the product
                                                ' key here. The department is passed empty, so the
                                                ' builder falls back to the product's department or
                                                ' "50".
                                                If eFacturasPagar_DataSet(0).HeaderTable.Columns.Contains("CopaConceptoSer") Then
                                                    ConcepServ = drProductDetail("ClaveProducto").ToString.Trim
                                                    If ConcepServ.ToString.Trim = "" Or ConcepServ.ToString.Trim = "." Then
                                                        ConcepServ = CLS_ContabilizaPagoCxC_ALDEVIAbal.ObtenServicioVacioCOPA(SerieFactura_)
                                                    End If
                                                End If
                                                InsertaPagoFacturaCxC_CreditoIngresoORDEN(dataRowItem2("UUIDxml").ToString.Trim(),
                                                                          drProductDetail("ClaveProducto").ToString.Trim(),
                                                                          NumFactura_, CantidadAbonar_, NumFactura, SerieFactura_,
                                                                          Moneda_, Paridad, EsCancelacion, FacturaID, ConcepServ, "", NumMovimiento)

                                                NumMovimiento += 1
                                            Next
                                        End If

                                    Else
                                        Throw New Exception("ContabilizaPagoCxC: No se logro capturar los ingresos a la poliza de la cuenta por devengar.")
                                    End If
                                Next

                                ' The closing memorandum pair for this payment uses its converted
                                ' amount, and only the last line of the pair leaves the counter
                                ' unchanged.
                                InsertaPagoFacturaCxC_CargoBANCO(.CtaBancoOrden, dataRowItem, NumFactura, EsCancelacion, strCopaConceptoSer, "", NumMovimiento)
                                NumMovimiento += 1
                                InsertaPagoFacturaCxC_CreditoCLIENTE("", .CtaClienteOrden, NumFactura, dataRowItem, NumFactura, SerieFactura, "", Paridad, EsCancelacion, strCopaConceptoSer, "", NumMovimiento)
                            Else
                                Throw New Exception("ContabilizaPagoCxC: No se encontró una cuenta por devengar, favor de declarar el la configuracion general del sinf.")
                            End If
                        End With
                    End If
                    ' Fin: Parte de la Contabilización del pago desde Cta Devengar de Orden.

                    cont_dt = cont_dt + 1
                Next

                ePoliza_Dataset.Update()

                ' All payments are saved by the single Update above, and the shared folio is
                ' returned.
                ContabilizaPagoCxCMulti = nextFolio

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Posts a payment for one invoice without currency handling: a bank charge and a customer
        ''' credit for CantidadAbonar. When AfectaIVAenChequesCxP is "S" it also adds an IVA pair
        ''' for CantidadIvaTrasladado. It returns the folio.
        ''' </summary>
        Public Function ContabilizaPagoCxC(ByVal UUID As String, ByVal CveCtaCliente As String, ByVal NumFactura As Integer, ByVal CveCtaBanco As String, ByVal CantidadAbonar As Double, ByVal CantidadIvaTrasladado As Double, ByVal FechaPoliza As Date) As Integer

            Dim NumFacturaEncPol As Integer
            Try
                Me.obtenIdCapturaDePoliza()
                Me.cargaVariableGlobales()

                Dim msgException As String = Me.validaMesAnioProceso(FechaPoliza)
                If msgException <> "" Then
                    Throw New Exception(msgException)
                End If

                fechaPoliza_ = FechaPoliza
                Dim configGralBal As New CLS_ConfigGralBAL() With {.ConnectionString = Me.ConnectionString}
                ' A local config object is used, and the ConfigGralInfo field keeps whatever an
                ' earlier call loaded.
                Dim configInfo As Sinf.CLS_GeneralConfigInfo = configGralBal.GetEntityObject()


                'se crea la instancia al Cls_BookDataset, ya que tanto si es en multimoneda genera el RefDocSaldo y sino tambien lo genera
                'en duro
                ePoliza_Dataset = New CoreFoundation.eBook.BusinessLayer.CLS_BookDataset("ePoliza", "1 > 2", "", ConnectionString)


                Dim ImportaPolizaBal As New CLS_ImportaPolizaBAL() With {.ConnectionString = Me.ConnectionString}

                nextFolio = ImportaPolizaBal.obtenSiguienteFolioPoliza(Year(FechaPoliza), Month(FechaPoliza), idCapturaContable)

                If nextFolio = 0 Then
                    Throw New Exception("No se pudo obtener siguiente Folio de Póliza a utilizar")
                End If

                ' The invoice number is also NumPoliza of every line of this entry.
                NumFacturaEncPol = NumFactura

                ' The bank line gets the builder defaults: number 1, department "50", no COPA
                ' service, and no cancellation.
                InsertaPagoFacturaCxC_CargoBANCO(CveCtaBanco, CantidadAbonar, NumFacturaEncPol)
                'se envia la cantidad abonar de la cuenta de cliente de dolares a pesos mxp
                'para que haga los ajustes correctamente
                InsertaPagoFacturaCxC_CreditoCLIENTE(UUID.ToString().Trim(), CveCtaCliente, NumFactura, CantidadAbonar, NumFacturaEncPol, "", "", 0)
                'SE AFECTA COMO CARGO EL IVA TRASLADADO AL CLIENTE
                If configInfo.AfectaIVAenChequesCxP = "S" Then
                    ' There is no amount check here, so a zero CantidadIvaTrasladado still adds
                    ' two lines with zero amounts.
                    InsertaPagoFacturaCxC_CargoIVAxTrasladar(CveCtaCliente, NumFactura, CantidadIvaTrasladado, configInfo.CveCtaIva16, NumFacturaEncPol)
                    InsertaPagoFacturaCxC_CreditoIVAtrasladado(CveCtaCliente, NumFactura, CantidadIvaTrasladado, configInfo.CveCtaIvaTrasladado16, NumFacturaEncPol)
                End If

                ePoliza_Dataset.Update()

                ' The folio is returned after Update has saved the lines.
                ContabilizaPagoCxC = nextFolio

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Adds one bank line to ePoliza_Dataset, so the book has to be open and fechaPoliza_,
        ''' nextFolio and idCaptura_PolizaCxC set by the calling posting method. A positive total is
        ''' a charge and a negative one a credit of its absolute value: -500 gives Credito 500. On
        ''' cancellation the total goes to Credito as given, with no sign test.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_CargoBANCO(ByVal CveCtaBanco As String,
                                                          ByVal MontoPagoTotal As Double,
                                                          ByVal NumFacturaEncPol As String,
                                                          Optional EsCancelacion As Boolean = False,
                                                          Optional ByVal ConceptoServicio As String = "",
                                                          Optional CveDepartamentoContable As String = "",
                                                          Optional NumMovimiento As Integer = 0) As Boolean
            Try
                Dim polizaInfo As New DefaultBooks.CLS_PolizaInfo

                Dim rowCargoBanco As DataRow
                rowCargoBanco = ePoliza_Dataset.HeaderTable.NewRow()
                rowCargoBanco("CveBusqueda1") = "PAGO"
                rowCargoBanco("CveBusqueda2") = "PAGO"
                ' Every builder in this class marks its line PAGO in both search keys, or CAN on a
                ' cancellation.
                If EsCancelacion Then
                    rowCargoBanco("CveBusqueda1") = "CAN"
                    rowCargoBanco("CveBusqueda2") = "CAN"
                End If
                rowCargoBanco("Estatus") = "P"
                rowCargoBanco("CveCtaContable") = CveCtaBanco
                ' A blank or whitespace department falls back to "50".
                rowCargoBanco("CveDepartamento") =
                    If(Not String.IsNullOrWhiteSpace(CveDepartamentoContable),
                       CveDepartamentoContable,
                       "50")
                rowCargoBanco("EstatusDet") = 0
                ' The account description is looked up for each line from the account key.
                rowCargoBanco("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaBanco)
                rowCargoBanco("ReferenciaMovto") = "BANCO PAGO DE CLIENTE CXC"
                If EsCancelacion Then
                    rowCargoBanco("ReferenciaMovto") = "CANC BANCO PAGO DE CLIENTE CXC"
                End If
                rowCargoBanco("FechaPoliza") = fechaPoliza_
                ' A cancellation is dated today, while MesProceso and AnioProceso below still come
                ' from fechaPoliza_.
                If EsCancelacion Then
                    rowCargoBanco("FechaPoliza") = Now.Date
                End If
                rowCargoBanco("FechaMovto") = Now

                ' Runs after the cancellation branch, so with the flag set a cancellation line
                ' also takes fechaPoliza_ for both dates.
                If FechaContabilizacionLORVAVEX Then
                    rowCargoBanco("FechaMovto") = fechaPoliza_
                    rowCargoBanco("FechaPoliza") = fechaPoliza_
                End If

                rowCargoBanco("FolioPoliza") = nextFolio
                ' NumPoliza takes the invoice number chosen by the caller, while NumReferencia is
                ' fixed at 0 below, so the bank line is not tied to a single invoice's reference.
                rowCargoBanco("NumPoliza") = NumFacturaEncPol
                rowCargoBanco("IdCapturaContable") = idCaptura_PolizaCxC
                'SE APLICA UNA REFERENCIA POR CADA MONEDA DE DOLARES QUE ABONA A LA FACTURA/CXP/CLIENTE
                'ya que esta es la referencia que liga el pago a la parte de eConcilBanco

                rowCargoBanco("NumMovimiento") = If(NumMovimiento > 0, NumMovimiento, 1)
                ' A NumMovimiento of 0 or less becomes 1. CopaConceptoSer is written only for a
                ' non-blank service and otherwise left unset.
                If Not String.IsNullOrWhiteSpace(ConceptoServicio) Then
                    rowCargoBanco("CopaConceptoSer") = ConceptoServicio
                End If

                ' The sign test applies only outside cancellations. A negative total passed with
                ' EsCancelacion goes to Credito still negative.
                If EsCancelacion Then
                    rowCargoBanco("Cargo") = 0
                    rowCargoBanco("Credito") = MontoPagoTotal
                Else
                    If MontoPagoTotal < 0 Then
                        rowCargoBanco("Cargo") = 0
                        rowCargoBanco("Credito") = MontoPagoTotal * (-1)
                    Else
                        rowCargoBanco("Cargo") = MontoPagoTotal
                        rowCargoBanco("Credito") = 0
                    End If
                End If
                rowCargoBanco("NumReferencia") = 0
                rowCargoBanco("ReferPoliza") = ""

                ' The line's period columns come from fechaPoliza_, not from the row's
                ' FechaPoliza.
                Dim nmes As Integer = Month(fechaPoliza_)
                Dim nanio As Integer = Year(fechaPoliza_)
                rowCargoBanco("MesProceso") = nmes
                rowCargoBanco("AnioProceso") = nanio

                ' The row is only added to the in-memory table; the caller's Update saves it.
                ePoliza_Dataset.HeaderTable.Rows.Add(rowCargoBanco)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' This is the entity form of the bank line. NumMovimiento is always 1, the department is
        ''' always "50", and the dates ignore FechaContabilizacionLORVAVEX.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_CargoBANCOEntityObject(ByVal CveCtaBanco As String, ByVal MontoPagoTotal As Double,
            ByVal NumFacturaEncPol As String, Optional EsCancelacion As Boolean = False) As DefaultBooks.CLS_PolizaInfo
            ' The entity carries the same values as the DataRow bank line except for the fixed
            ' numbering, department and dates; nothing is added to ePoliza_Dataset.
            Try
                Dim polizaInfo As New DefaultBooks.CLS_PolizaInfo
                With polizaInfo
                    .CveBusqueda1 = "PAGO"
                    .CveBusqueda2 = "PAGO"
                    If EsCancelacion Then
                        .CveBusqueda1 = "CAN"
                        .CveBusqueda2 = "CAN"
                    End If
                    .Estatus = "P"
                    .CveCtaContable = CveCtaBanco
                    .CveDepartamento = "50"
                    .EstatusDet = "0"
                    .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaBanco)
                    .ReferenciaMovto = "BANCO PAGO DE CLIENTE CXC"
                    If EsCancelacion Then
                        .ReferenciaMovto = "CANC BANCO PAGO DE CLIENTE CXC"
                    End If
                    .FechaPoliza = fechaPoliza_
                    If EsCancelacion Then
                        .FechaPoliza = Now.Date
                    End If
                    .FechaMovto = Now
                    .FolioPoliza = nextFolio
                    .NumPoliza = NumFacturaEncPol
                    .IdCapturaContable = idCaptura_PolizaCxC
                    'SE APLICA UNA REFERENCIA POR CADA MONEDA DE DOLARES QUE ABONA A LA FACTURA/CXP/CLIENTE
                    'ya que esta es la referencia que liga el pago a la parte de eConcilBanco
                    .NumMovimiento = 1
                    ' Same sign rules as the DataRow bank line: positive is a charge, negative a
                    ' credit of its absolute value, cancellation a credit as given.
                    If EsCancelacion Then
                        .Cargo = 0
                        .Credito = MontoPagoTotal
                    Else
                        If MontoPagoTotal < 0 Then
                            .Cargo = 0
                            .Credito = MontoPagoTotal * (-1)
                        Else
                            .Cargo = MontoPagoTotal
                            .Credito = 0
                        End If
                    End If
                    .NumReferencia = "0"
                    .ReferPoliza = ""

                    Dim nmes As Integer = Month(fechaPoliza_)
                    Dim nanio As Integer = Year(fechaPoliza_)
                    .MesProceso = nmes
                    .AnioProceso = nanio
                End With

                ' The entity is only returned; the entity overload adds it to its list.
                Return polizaInfo

            Catch ex As Exception
                Throw ex
            End Try
        End Function


        ''' <summary>
        ''' Adds the customer credit for one invoice. Sign handling mirrors the bank line: a
        ''' positive amount is a credit, a negative one a charge of its absolute value, and a
        ''' cancellation puts the amount in Cargo as given. Example: 6,800 gives Credito 6,800; -150
        ''' gives Cargo 150.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_CreditoCLIENTE(ByVal UUIDxml As String, ByVal CveCtaCliente As String, ByVal NumFactura As String, ByVal CantidadAbonar As Double, ByVal NumFacturaEncPol As String, ByVal SerieFactura As String, ByVal Moneda As String, ByVal Paridad As Double, Optional ByVal EsCancelacion As Boolean = False, Optional ByVal ConceptoServicio As String = "", Optional CveDepartamentoContable As String = "", Optional NumMovimiento As Integer = 0) As Boolean

            'CANTIDAD ABONADA A LA FACTURA CXC
            'POLIZA DE EGRESO
            Try

                Dim rowAbonaCxC As DataRow
                rowAbonaCxC = ePoliza_Dataset.HeaderTable.NewRow()
                rowAbonaCxC("CveBusqueda1") = "PAGO"
                rowAbonaCxC("CveBusqueda2") = "PAGO"
                If EsCancelacion Then
                    rowAbonaCxC("CveBusqueda1") = "CAN"
                    rowAbonaCxC("CveBusqueda2") = "CAN"
                End If
                rowAbonaCxC("Estatus") = "P"
                rowAbonaCxC("CveCtaContable") = CveCtaCliente
                rowAbonaCxC("CveDepartamento") =
                    If(Not String.IsNullOrWhiteSpace(CveDepartamentoContable),
                       CveDepartamentoContable,
                       "50")
                rowAbonaCxC("EstatusDet") = 0
                rowAbonaCxC("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaCliente)

                ' The reference joins the series and number with no separator, so series A and
                ' number 120 read A120, followed by the customer account.
                rowAbonaCxC("ReferenciaMovto") = "PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura &
                                                 " #Cuenta Cliente:: " & CveCtaCliente
                If EsCancelacion Then
                    rowAbonaCxC("ReferenciaMovto") = "CANC PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura &
                    " #Cuenta Cliente:: " & CveCtaCliente
                End If
                rowAbonaCxC("FechaPoliza") = fechaPoliza_
                If EsCancelacion Then
                    rowAbonaCxC("FechaPoliza") = Now.Date
                End If
                rowAbonaCxC("FechaMovto") = Now
                ' With FechaContabilizacionLORVAVEX set, both dates take fechaPoliza_. This runs
                ' after the cancellation branch, so it also overrides today's date on a
                ' cancellation.
                If FechaContabilizacionLORVAVEX Then
                    rowAbonaCxC("FechaMovto") = fechaPoliza_
                    rowAbonaCxC("FechaPoliza") = fechaPoliza_
                End If

                rowAbonaCxC("FolioPoliza") = nextFolio
                rowAbonaCxC("NumPoliza") = NumFacturaEncPol
                rowAbonaCxC("IdCapturaContable") = idCaptura_PolizaCxC
                ' A NumMovimiento of 0 or less becomes 1, so callers that pass none get 1.
                rowAbonaCxC("NumMovimiento") = If(NumMovimiento > 0, NumMovimiento, 1)
                'SE APLICA UNA REFERENCIA POR CADA MONEDA DE DOLARES QUE ABONA A LA FACTURA/CXP/CLIENTE
                'ya que esta es la referencia que liga el pago a la parte de eConcilBanco

                If Not String.IsNullOrWhiteSpace(ConceptoServicio) Then
                    ' The service label is stored only when it is not blank.
                    rowAbonaCxC("CopaConceptoSer") = ConceptoServicio
                End If

                ' On cancellation the amount moves to Cargo without a sign test, so the cancelling
                ' line mirrors the original credit.
                If EsCancelacion Then
                    rowAbonaCxC("Cargo") = CantidadAbonar
                    rowAbonaCxC("Credito") = 0
                Else
                    If CantidadAbonar < 0 Then
                        rowAbonaCxC("Cargo") = CantidadAbonar * (-1)
                        rowAbonaCxC("Credito") = 0
                    Else
                        rowAbonaCxC("Cargo") = 0
                        rowAbonaCxC("Credito") = CantidadAbonar
                    End If
                End If
                ' Moneda and Paridad record the row's currency and the payment rate. The amount
                ' columns hold what the caller passed, which the posting methods here have already
                ' valued in MXN for foreign rows.
                rowAbonaCxC("Moneda") = Moneda
                rowAbonaCxC("Paridad") = Paridad
                rowAbonaCxC("NumReferencia") = NumFactura
                rowAbonaCxC("SerieReferencia") = SerieFactura
                ' TipoMovimiento "P" is set on customer, complementary, gain/loss and income
                ' lines; the bank, accrual and IVA builders leave it unset.
                rowAbonaCxC("TipoMovimiento") = "P"
                rowAbonaCxC("ReferPoliza") = ""

                Dim nmes As Integer = Month(fechaPoliza_)
                Dim nanio As Integer = Year(fechaPoliza_)
                rowAbonaCxC("MesProceso") = nmes
                rowAbonaCxC("AnioProceso") = nanio

                ' Callers pass the invoice row's UUIDxml; the memorandum customer credit passes an
                ' empty string.
                rowAbonaCxC("UUIDxml") = UUIDxml.ToString
                ePoliza_Dataset.HeaderTable.Rows.Add(rowAbonaCxC)

            Catch ex As Exception
                Throw ex
            End Try

        End Function


        ''' <summary>
        ''' Entity form of the customer credit with the same sign rules. It has a fixed
        ''' NumMovimiento 1, department "50", no COPA service, and no FechaContabilizacionLORVAVEX
        ''' override.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_CreditoCLIENTEEntityObject(ByVal UUIDxml As String, ByVal CveCtaCliente As String, ByVal NumFactura As String, ByVal CantidadAbonar As Double, ByVal NumFacturaEncPol As String, ByVal SerieFactura As String, ByVal Moneda As String, ByVal Paridad As Double, Optional ByVal EsCancelacion As Boolean = False) As DefaultBooks.CLS_PolizaInfo
            Try
                Dim PolizaInfo As New DefaultBooks.CLS_PolizaInfo
                With PolizaInfo
                    .CveBusqueda1 = "PAGO"
                    .CveBusqueda2 = "PAGO"
                    If EsCancelacion Then
                        .CveBusqueda1 = "CAN"
                        .CveBusqueda2 = "CAN"
                    End If
                    .Estatus = "P"
                    .CveCtaContable = CveCtaCliente
                    .CveDepartamento = "50"
                    .EstatusDet = "0"
                    .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaCliente)
                    .ReferenciaMovto = "PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura &
                                                     " #Cuenta Cliente:: " & CveCtaCliente
                    If EsCancelacion Then
                        .ReferenciaMovto = "CANC PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura &
                        " #Cuenta Cliente:: " & CveCtaCliente
                    End If
                    .FechaPoliza = fechaPoliza_
                    If EsCancelacion Then
                        .FechaPoliza = Now.Date
                    End If
                    .FechaMovto = Now
                    .FolioPoliza = nextFolio
                    .NumPoliza = NumFacturaEncPol
                    .IdCapturaContable = idCaptura_PolizaCxC
                    'SE APLICA UNA REFERENCIA POR CADA MONEDA DE DOLARES QUE ABONA A LA FACTURA/CXP/CLIENTE
                    'ya que esta es la referencia que liga el pago a la parte de eConcilBanco
                    .NumMovimiento = 1
                    If EsCancelacion Then
                        .Cargo = CantidadAbonar
                        .Credito = 0
                    Else
                        ' A negative amount outside a cancellation becomes a charge of its
                        ' absolute value, as in the DataRow builder.
                        If CantidadAbonar < 0 Then
                            .Cargo = CantidadAbonar * (-1)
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

                    Dim nmes As Integer = Month(fechaPoliza_)
                    Dim nanio As Integer = Year(fechaPoliza_)
                    .MesProceso = nmes
                    .AnioProceso = nanio

                    .UUIDxml = UUIDxml.ToString
                End With

                Return PolizaInfo

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Adds the charge to the IVA-to-transfer account for one invoice. Unlike the bank and
        ''' customer builders it has no sign test: the amount goes to Cargo as given, or to Credito
        ''' on cancellation, with NumMovimiento 0 and department "50". No series is stored.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_CargoIVAxTrasladar(ByVal CveCtaCliente As String, ByVal NumFactura As String, ByVal CantidadIvaTrasladado As Double, ByVal CveCtaIVAxTrasladar As String, ByVal NumFacturaEncPol As String, Optional EsCancelacion As Boolean = False) As Boolean
            Try
                Dim rowCargoIVAtrasladar As DataRow

                rowCargoIVAtrasladar = ePoliza_Dataset.HeaderTable.NewRow()
                rowCargoIVAtrasladar("CveBusqueda1") = "PAGO"
                rowCargoIVAtrasladar("CveBusqueda2") = "PAGO"
                If EsCancelacion Then
                    rowCargoIVAtrasladar("CveBusqueda1") = "CAN"
                    rowCargoIVAtrasladar("CveBusqueda2") = "CAN"
                End If
                rowCargoIVAtrasladar("Estatus") = "P"
                rowCargoIVAtrasladar("CveCtaContable") = CveCtaIVAxTrasladar
                rowCargoIVAtrasladar("CveDepartamento") = "50"
                rowCargoIVAtrasladar("EstatusDet") = 0
                rowCargoIVAtrasladar("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIVAxTrasladar)
                ' The reference text carries the invoice number and the customer account, which is
                ' the only use of CveCtaCliente here.
                rowCargoIVAtrasladar("ReferenciaMovto") = "IVA X Trasladar [REF#" & NumFactura & " Cta. Cliente: " &
                                                          CveCtaCliente & "]"
                If EsCancelacion Then
                    rowCargoIVAtrasladar("ReferenciaMovto") = "CANC IVA X Trasladar [REF#" & NumFactura & " Cta. Cliente: " &
                                                          CveCtaCliente & "]"
                End If
                rowCargoIVAtrasladar("FechaPoliza") = fechaPoliza_
                If EsCancelacion Then
                    rowCargoIVAtrasladar("FechaPoliza") = Now.Date
                End If
                rowCargoIVAtrasladar("FechaMovto") = Now
                If FechaContabilizacionLORVAVEX Then
                    rowCargoIVAtrasladar("FechaMovto") = fechaPoliza_
                    rowCargoIVAtrasladar("FechaPoliza") = fechaPoliza_
                End If

                rowCargoIVAtrasladar("FolioPoliza") = nextFolio
                rowCargoIVAtrasladar("NumPoliza") = NumFacturaEncPol
                rowCargoIVAtrasladar("IdCapturaContable") = idCaptura_PolizaCxC
                ' Both IVA lines of a pair use number 0 and do not take part in the running
                ' numbering.
                rowCargoIVAtrasladar("NumMovimiento") = 0
                ' The amount is taken as given, so a negative value becomes a negative charge.
                rowCargoIVAtrasladar("Cargo") = CantidadIvaTrasladado
                rowCargoIVAtrasladar("Credito") = 0
                If EsCancelacion Then
                    rowCargoIVAtrasladar("Cargo") = 0
                    rowCargoIVAtrasladar("Credito") = CantidadIvaTrasladado
                End If
                rowCargoIVAtrasladar("NumReferencia") = NumFactura
                rowCargoIVAtrasladar("ReferPoliza") = ""

                Dim nmes As Integer = Month(fechaPoliza_)
                Dim nanio As Integer = Year(fechaPoliza_)
                rowCargoIVAtrasladar("MesProceso") = nmes
                rowCargoIVAtrasladar("AnioProceso") = nanio

                ePoliza_Dataset.HeaderTable.Rows.Add(rowCargoIVAtrasladar)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Entity form of the IVA charge, with the same values and no FechaContabilizacionLORVAVEX
        ''' override.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_CargoIVAxTrasladarEntityObject(ByVal CveCtaCliente As String,
            ByVal NumFactura As String, ByVal CantidadIvaTrasladado As Double, ByVal CveCtaIVAxTrasladar As String,
            ByVal NumFacturaEncPol As String, Optional EsCancelacion As Boolean = False) As DefaultBooks.CLS_PolizaInfo
            Try
                Dim PolizaInfo As New DefaultBooks.CLS_PolizaInfo
                With PolizaInfo
                    .CveBusqueda1 = "PAGO"
                    .CveBusqueda2 = "PAGO"
                    If EsCancelacion Then
                        .CveBusqueda1 = "CAN"
                        .CveBusqueda2 = "CAN"
                    End If
                    .Estatus = "P"
                    .CveCtaContable = CveCtaIVAxTrasladar
                    .CveDepartamento = "50"
                    .EstatusDet = "0"
                    .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIVAxTrasladar)
                    .ReferenciaMovto = "IVA X Trasladar [REF#" & NumFactura & " Cta. Cliente: " &
                                                          CveCtaCliente & "]"
                    If EsCancelacion Then
                        .ReferenciaMovto = "CANC IVA X Trasladar [REF#" & NumFactura & " Cta. Cliente: " &
                                                          CveCtaCliente & "]"
                    End If
                    .FechaPoliza = fechaPoliza_
                    If EsCancelacion Then
                        .FechaPoliza = Now.Date
                    End If
                    .FechaMovto = Now
                    .FolioPoliza = nextFolio
                    .NumPoliza = NumFacturaEncPol
                    .IdCapturaContable = idCaptura_PolizaCxC
                    .NumMovimiento = 0
                    .Cargo = CantidadIvaTrasladado
                    .Credito = 0
                    If EsCancelacion Then
                        .Cargo = 0
                        .Credito = CantidadIvaTrasladado
                    End If
                    .NumReferencia = NumFactura
                    .ReferPoliza = ""

                    Dim nmes As Integer = Month(fechaPoliza_)
                    Dim nanio As Integer = Year(fechaPoliza_)
                    .MesProceso = nmes
                    .AnioProceso = nanio
                End With

                Return PolizaInfo

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Counterpart of the IVA charge: the same amount as a credit, or a charge on cancellation,
        ''' so each pair with equal amounts nets to zero. SerieFactura defaults to an empty string.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_CreditoIVAtrasladado(ByVal CveCtaCliente As String, ByVal NumFactura As String, ByVal CantidadIvaTrasladado As Double, ByVal CveCtaIvaTrasladado As String, ByVal NumFacturaEncPol As String, Optional ByVal SerieFactura As String = "", Optional EsCancelacion As Boolean = False) As Boolean
            Try
                Dim rowCreditoIVAtrasladado As DataRow

                rowCreditoIVAtrasladado = ePoliza_Dataset.HeaderTable.NewRow()
                rowCreditoIVAtrasladado("CveBusqueda1") = "PAGO"
                rowCreditoIVAtrasladado("CveBusqueda2") = "PAGO"
                If EsCancelacion Then
                    rowCreditoIVAtrasladado("CveBusqueda1") = "CAN"
                    rowCreditoIVAtrasladado("CveBusqueda2") = "CAN"
                End If
                rowCreditoIVAtrasladado("Estatus") = "P"
                rowCreditoIVAtrasladado("CveCtaContable") = CveCtaIvaTrasladado
                rowCreditoIVAtrasladado("CveDepartamento") = "50"
                rowCreditoIVAtrasladado("EstatusDet") = 0
                rowCreditoIVAtrasladado("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIvaTrasladado)
                rowCreditoIVAtrasladado("ReferenciaMovto") = "IVA Trasladado [REF#" & NumFactura & " Cta. Cliente: " &
                                                         CveCtaCliente & "]"
                If EsCancelacion Then
                    rowCreditoIVAtrasladado("ReferenciaMovto") = "CANC IVA Trasladado [REF#" & NumFactura & " Cta. Cliente: " &
                                                         CveCtaCliente & "]"
                End If
                rowCreditoIVAtrasladado("FechaPoliza") = fechaPoliza_
                If EsCancelacion Then
                    rowCreditoIVAtrasladado("FechaPoliza") = Now.Date
                End If
                rowCreditoIVAtrasladado("FechaMovto") = Now
                If FechaContabilizacionLORVAVEX Then
                    rowCreditoIVAtrasladado("FechaMovto") = fechaPoliza_
                    rowCreditoIVAtrasladado("FechaPoliza") = fechaPoliza_
                End If

                rowCreditoIVAtrasladado("FolioPoliza") = nextFolio
                rowCreditoIVAtrasladado("NumPoliza") = NumFacturaEncPol
                rowCreditoIVAtrasladado("IdCapturaContable") = idCaptura_PolizaCxC
                rowCreditoIVAtrasladado("NumMovimiento") = 0
                ' Sides are the reverse of the IVA charge line, with no sign test.
                rowCreditoIVAtrasladado("Cargo") = 0
                rowCreditoIVAtrasladado("Credito") = CantidadIvaTrasladado
                If EsCancelacion Then
                    rowCreditoIVAtrasladado("Cargo") = CantidadIvaTrasladado
                    rowCreditoIVAtrasladado("Credito") = 0
                End If
                rowCreditoIVAtrasladado("NumReferencia") = NumFactura
                ' Unlike the IVA charge, this line stores the series in SerieReferencia.
                rowCreditoIVAtrasladado("SerieReferencia") = SerieFactura
                rowCreditoIVAtrasladado("ReferPoliza") = ""

                Dim nmes As Integer = Month(fechaPoliza_)
                Dim nanio As Integer = Year(fechaPoliza_)
                rowCreditoIVAtrasladado("MesProceso") = nmes
                rowCreditoIVAtrasladado("AnioProceso") = nanio

                ePoliza_Dataset.HeaderTable.Rows.Add(rowCreditoIVAtrasladado)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Entity form of the IVA credit, with the same values and no FechaContabilizacionLORVAVEX
        ''' override.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_CreditoIVAtrasladadoEntityObject(ByVal CveCtaCliente As String, ByVal NumFactura As String, ByVal CantidadIvaTrasladado As Double, ByVal CveCtaIvaTrasladado As String, ByVal NumFacturaEncPol As String, Optional ByVal SerieFactura As String = "", Optional EsCancelacion As Boolean = False) As DefaultBooks.CLS_PolizaInfo
            Try
                Dim PolizaInfo As New DefaultBooks.CLS_PolizaInfo
                With PolizaInfo
                    .CveBusqueda1 = "PAGO"
                    .CveBusqueda2 = "PAGO"
                    If EsCancelacion Then
                        .CveBusqueda1 = "CAN"
                        .CveBusqueda2 = "CAN"
                    End If
                    .Estatus = "P"
                    .CveCtaContable = CveCtaIvaTrasladado
                    .CveDepartamento = "50"
                    .EstatusDet = "0"
                    .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIvaTrasladado)
                    .ReferenciaMovto = "IVA Trasladado [REF#" & NumFactura & " Cta. Cliente: " &
                                                         CveCtaCliente & "]"
                    If EsCancelacion Then
                        .ReferenciaMovto = "CANC IVA Trasladado [REF#" & NumFactura & " Cta. Cliente: " &
                                                         CveCtaCliente & "]"
                    End If
                    .FechaPoliza = fechaPoliza_
                    If EsCancelacion Then
                        .FechaPoliza = Now.Date
                    End If
                    .FechaMovto = Now
                    .FolioPoliza = nextFolio
                    .NumPoliza = NumFacturaEncPol
                    .IdCapturaContable = idCaptura_PolizaCxC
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

                    Dim nmes As Integer = Month(fechaPoliza_)
                    Dim nanio As Integer = Year(fechaPoliza_)
                    .MesProceso = nmes
                    .AnioProceso = nanio
                End With

                Return PolizaInfo

            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Adds the complementary foreign-currency line. The amount keeps its sign: a positive
        ''' value is a credit, and a negative one, as on rows after the remainder is zeroed, becomes
        ''' a negative credit rather than a charge. Cancellation moves it to Cargo. NumMovimiento is
        ''' fixed at 1.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_ComplementariaDolares(ByVal CveCtaContableComplementariaDolares As String, ByVal NumFactura As String, ByVal CantidadComplementaria As Double, ByVal NumFacturaEncPol As String, ByVal SerieFactura As String, Optional EsCancelacion As Boolean = False) As Boolean
            Try
                Dim rowComplementariaDolares As DataRow

                rowComplementariaDolares = ePoliza_Dataset.HeaderTable.NewRow()
                rowComplementariaDolares("CveBusqueda1") = "PAGO"
                rowComplementariaDolares("CveBusqueda2") = "PAGO"
                If EsCancelacion Then
                    rowComplementariaDolares("CveBusqueda1") = "CAN"
                    rowComplementariaDolares("CveBusqueda2") = "CAN"
                End If
                rowComplementariaDolares("Estatus") = "P"
                rowComplementariaDolares("CveCtaContable") = CveCtaContableComplementariaDolares
                rowComplementariaDolares("CveDepartamento") = "50"
                rowComplementariaDolares("EstatusDet") = 0
                rowComplementariaDolares("DescripCuenta") =
                    CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableComplementariaDolares)
                ' The reference carries series and number but, unlike the customer line, no
                ' account.
                rowComplementariaDolares("ReferenciaMovto") = "PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura
                If EsCancelacion Then
                    rowComplementariaDolares("ReferenciaMovto") = "CANC PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura
                End If
                rowComplementariaDolares("FechaPoliza") = fechaPoliza_
                If EsCancelacion Then
                    rowComplementariaDolares("FechaPoliza") = Now.Date
                End If
                rowComplementariaDolares("FechaMovto") = Now
                If FechaContabilizacionLORVAVEX Then
                    rowComplementariaDolares("FechaMovto") = fechaPoliza_
                    rowComplementariaDolares("FechaPoliza") = fechaPoliza_
                End If

                rowComplementariaDolares("FolioPoliza") = nextFolio
                rowComplementariaDolares("NumPoliza") = NumFacturaEncPol
                rowComplementariaDolares("IdCapturaContable") = idCaptura_PolizaCxC
                ' The line number is fixed at 1 whatever the caller's running counter holds.
                rowComplementariaDolares("NumMovimiento") = 1

                rowComplementariaDolares("Cargo") = 0
                ' No sign test: 10,500 is credited as 10,500 and -6,600 as -6,600.
                rowComplementariaDolares("Credito") = CantidadComplementaria
                If EsCancelacion Then
                    rowComplementariaDolares("Cargo") = CantidadComplementaria
                    rowComplementariaDolares("Credito") = 0
                End If

                rowComplementariaDolares("NumReferencia") = NumFactura
                rowComplementariaDolares("SerieReferencia") = SerieFactura

                rowComplementariaDolares("TipoMovimiento") = "P"
                rowComplementariaDolares("ReferPoliza") = ""

                Dim nmes As Integer = Month(fechaPoliza_)
                Dim nanio As Integer = Year(fechaPoliza_)
                rowComplementariaDolares("MesProceso") = nmes
                rowComplementariaDolares("AnioProceso") = nanio

                ePoliza_Dataset.HeaderTable.Rows.Add(rowComplementariaDolares)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Entity form of the complementary line, with the same signed amount and no
        ''' FechaContabilizacionLORVAVEX override.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_ComplementariaDolaresEntityObject(ByVal CveCtaContableComplementariaDolares As String, ByVal NumFactura As String, ByVal CantidadComplementaria As Double, ByVal NumFacturaEncPol As String, ByVal SerieFactura As String, Optional EsCancelacion As Boolean = False) As DefaultBooks.CLS_PolizaInfo
            Try
                Dim PolizaInfo As New DefaultBooks.CLS_PolizaInfo
                With PolizaInfo
                    .CveBusqueda1 = "PAGO"
                    .CveBusqueda2 = "PAGO"
                    If EsCancelacion Then
                        .CveBusqueda1 = "CAN"
                        .CveBusqueda2 = "CAN"
                    End If
                    .Estatus = "P"
                    .CveCtaContable = CveCtaContableComplementariaDolares
                    .CveDepartamento = "50"
                    .EstatusDet = "0"
                    .DescripCuenta =
                        CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableComplementariaDolares)
                    .ReferenciaMovto = "PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura
                    If EsCancelacion Then
                        .ReferenciaMovto = "CANC PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura
                    End If
                    .FechaPoliza = fechaPoliza_
                    If EsCancelacion Then
                        .FechaPoliza = Now.Date
                    End If
                    .FechaMovto = Now
                    .FolioPoliza = nextFolio
                    .NumPoliza = NumFacturaEncPol
                    .IdCapturaContable = idCaptura_PolizaCxC
                    'SE APLICA UNA REFERENCIA POR CADA MONEDA DE DOLARES QUE ABONA A LA FACTURA/CXP/CLIENTE
                    'ya que esta es la referencia que liga el pago a la parte de eConcilBanco
                    'SIEMPRE VA EN 01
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

                    Dim nmes As Integer = Month(fechaPoliza_)
                    Dim nanio As Integer = Year(fechaPoliza_)
                    .MesProceso = nmes
                    .AnioProceso = nanio
                End With

                Return PolizaInfo
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' This builder picks the gain or loss account from the sign of the amount and records
        ''' Moneda, Paridad and UUIDxml. It does not apply FechaContabilizacionLORVAVEX, so the
        ''' dates stay fechaPoliza_, or today on a cancellation, and Now.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_UtilidadPerdidaCambiaria(ByVal CveCtaContableUtilidadCambiaria As String, ByVal CveCtaContablePerdidaCambiaria As String, ByVal NumFactura As String, ByVal CantidadUtilidadPerdida As Double, ByVal NumFacturaEncPol As String, ByVal SerieFactura As String, ByVal Moneda As String, ByVal TipoCambio As Decimal, ByVal UUID As String, Optional EsCancelacion As Boolean = False) As Boolean

            ' Department "50" and number 1 are fixed; the account, description, reference and
            ' sides depend on the amount's sign.
            Try
                Dim rowUtilidadPerdidaCambiaria As DataRow

                rowUtilidadPerdidaCambiaria = ePoliza_Dataset.HeaderTable.NewRow()
                rowUtilidadPerdidaCambiaria("CveBusqueda1") = "PAGO"
                rowUtilidadPerdidaCambiaria("CveBusqueda2") = "PAGO"
                If EsCancelacion Then
                    rowUtilidadPerdidaCambiaria("CveBusqueda1") = "CAN"
                    rowUtilidadPerdidaCambiaria("CveBusqueda2") = "CAN"
                End If
                rowUtilidadPerdidaCambiaria("Estatus") = "P"
                rowUtilidadPerdidaCambiaria("CveDepartamento") = "50"
                rowUtilidadPerdidaCambiaria("EstatusDet") = 0
                rowUtilidadPerdidaCambiaria("FechaPoliza") = fechaPoliza_
                If EsCancelacion Then
                    rowUtilidadPerdidaCambiaria("FechaPoliza") = Now.Date
                End If
                rowUtilidadPerdidaCambiaria("FechaMovto") = Now

                ' A positive amount goes to the utility account as a credit, e.g. 200 gives
                ' Credito 200. Zero or negative goes to the loss account as a charge, e.g. -120
                ' gives Cargo 120. Cancellation swaps the sides within whichever account was
                ' chosen.
                If CantidadUtilidadPerdida > 0 Then
                    rowUtilidadPerdidaCambiaria("CveCtaContable") = CveCtaContableUtilidadCambiaria
                    rowUtilidadPerdidaCambiaria("DescripCuenta") =
                        CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableUtilidadCambiaria)
                    rowUtilidadPerdidaCambiaria("ReferenciaMovto") = "UTILIDAD CAMBIARA DEL PAGO A FACTURA/" &
                                                                     SerieFactura & NumFactura
                    If EsCancelacion Then
                        rowUtilidadPerdidaCambiaria("ReferenciaMovto") = "CANC UTILIDAD CAMBIARA DEL PAGO A FACTURA/" &
                                                                     SerieFactura & NumFactura
                    End If

                    rowUtilidadPerdidaCambiaria("Cargo") = 0
                    ' Math.Abs makes both branches write a positive amount, so the chosen account
                    ' carries the sign.
                    rowUtilidadPerdidaCambiaria("Credito") = Math.Abs(CantidadUtilidadPerdida)
                    If EsCancelacion Then
                        rowUtilidadPerdidaCambiaria("Cargo") = Math.Abs(CantidadUtilidadPerdida)
                        rowUtilidadPerdidaCambiaria("Credito") = 0
                    End If
                Else
                    rowUtilidadPerdidaCambiaria("CveCtaContable") = CveCtaContablePerdidaCambiaria
                    rowUtilidadPerdidaCambiaria("DescripCuenta") =
                        CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContablePerdidaCambiaria)
                    rowUtilidadPerdidaCambiaria("ReferenciaMovto") = "PÉRDIDA CAMBIARA DEL PAGO A FACTURA/" &
                                                                     SerieFactura & NumFactura
                    If EsCancelacion Then
                        rowUtilidadPerdidaCambiaria("ReferenciaMovto") = "CANC PÉRDIDA CAMBIARA DEL PAGO A FACTURA/" &
                                                                     SerieFactura & NumFactura
                    End If
                    rowUtilidadPerdidaCambiaria("Cargo") = Math.Abs(CantidadUtilidadPerdida)
                    rowUtilidadPerdidaCambiaria("Credito") = 0
                    If EsCancelacion Then
                        rowUtilidadPerdidaCambiaria("Cargo") = 0
                        rowUtilidadPerdidaCambiaria("Credito") = Math.Abs(CantidadUtilidadPerdida)
                    End If
                End If
                rowUtilidadPerdidaCambiaria("FolioPoliza") = nextFolio
                rowUtilidadPerdidaCambiaria("NumPoliza") = NumFacturaEncPol
                rowUtilidadPerdidaCambiaria("IdCapturaContable") = idCaptura_PolizaCxC
                ' The line number is fixed at 1.
                rowUtilidadPerdidaCambiaria("NumMovimiento") = 1

                rowUtilidadPerdidaCambiaria("NumReferencia") = NumFactura
                rowUtilidadPerdidaCambiaria("SerieReferencia") = SerieFactura

                rowUtilidadPerdidaCambiaria("TipoMovimiento") = "P"
                rowUtilidadPerdidaCambiaria("ReferPoliza") = ""
                rowUtilidadPerdidaCambiaria("Moneda") = Moneda
                ' TipoCambio is Decimal, so the Double Paridad passed by callers is converted on
                ' the way in.
                rowUtilidadPerdidaCambiaria("Paridad") = TipoCambio
                rowUtilidadPerdidaCambiaria("UUIDxml") = UUID
                Dim nmes As Integer = Month(fechaPoliza_)
                Dim nanio As Integer = Year(fechaPoliza_)
                rowUtilidadPerdidaCambiaria("MesProceso") = nmes
                rowUtilidadPerdidaCambiaria("AnioProceso") = nanio

                ePoliza_Dataset.HeaderTable.Rows.Add(rowUtilidadPerdidaCambiaria)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Entity form of the two-account gain or loss line, with the same account choice and
        ''' sides, fixed NumMovimiento 1, department "50", and no FechaContabilizacionLORVAVEX
        ''' override.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_UtilidadPerdidaCambiariaEntityObject(ByVal CveCtaContableUtilidadCambiaria As String, ByVal CveCtaContablePerdidaCambiaria As String, ByVal NumFactura As String, ByVal CantidadUtilidadPerdida As Double, ByVal NumFacturaEncPol As String, ByVal SerieFactura As String, ByVal Moneda As String, ByVal TipoCambio As Decimal, ByVal UUID As String, Optional EsCancelacion As Boolean = False) As DefaultBooks.CLS_PolizaInfo

            Try
                Dim PolizaInfo As New DefaultBooks.CLS_PolizaInfo
                With PolizaInfo
                    .CveBusqueda1 = "PAGO"
                    .CveBusqueda2 = "PAGO"
                    If EsCancelacion Then
                        .CveBusqueda1 = "CAN"
                        .CveBusqueda2 = "CAN"
                    End If
                    .Estatus = "P"
                    .CveDepartamento = "50"
                    .EstatusDet = "0"
                    .FechaPoliza = fechaPoliza_
                    If EsCancelacion Then
                        .FechaPoliza = Now.Date
                    End If
                    .FechaMovto = Now

                    ' A zero amount takes the loss branch and yields zero on both sides.
                    If CantidadUtilidadPerdida > 0 Then
                        .CveCtaContable = CveCtaContableUtilidadCambiaria
                        .DescripCuenta =
                            CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableUtilidadCambiaria)
                        .ReferenciaMovto = "UTILIDAD CAMBIARA DEL PAGO A FACTURA/" &
                                                                         SerieFactura & NumFactura
                        If EsCancelacion Then
                            .ReferenciaMovto = "CANC UTILIDAD CAMBIARA DEL PAGO A FACTURA/" &
                                                                         SerieFactura & NumFactura
                        End If

                        .Cargo = 0
                        .Credito = Math.Abs(CantidadUtilidadPerdida)
                        If EsCancelacion Then
                            .Cargo = Math.Abs(CantidadUtilidadPerdida)
                            .Credito = 0
                        End If
                    Else
                        .CveCtaContable = CveCtaContablePerdidaCambiaria
                        .DescripCuenta =
                            CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContablePerdidaCambiaria)
                        .ReferenciaMovto = "PÉRDIDA CAMBIARA DEL PAGO A FACTURA/" &
                                                                         SerieFactura & NumFactura
                        If EsCancelacion Then
                            .ReferenciaMovto = "CANC PÉRDIDA CAMBIARA DEL PAGO A FACTURA/" &
                                                                         SerieFactura & NumFactura
                        End If
                        .Cargo = Math.Abs(CantidadUtilidadPerdida)
                        .Credito = 0
                        If EsCancelacion Then
                            .Cargo = 0
                            .Credito = Math.Abs(CantidadUtilidadPerdida)
                        End If
                    End If
                    .FolioPoliza = nextFolio
                    .NumPoliza = NumFacturaEncPol
                    .IdCapturaContable = idCaptura_PolizaCxC
                    .NumMovimiento = 1

                    .NumReferencia = NumFactura
                    .SerieReferencia = SerieFactura

                    .TipoMovimiento = "P"
                    .ReferPoliza = ""
                    .Moneda = Moneda
                    .Paridad = TipoCambio
                    .UUIDxml = UUID
                    Dim nmes As Integer = Month(fechaPoliza_)
                    Dim nanio As Integer = Year(fechaPoliza_)
                    .MesProceso = nmes
                    .AnioProceso = nanio
                End With

                Return PolizaInfo
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Single-account gain or loss line used in complementary mode. The signed amount is
        ''' written as Credito, so -120 is stored as a credit of -120, not a charge; cancellation
        ''' moves it to Cargo. Unlike the two-account overload it checks
        ''' FechaContabilizacionLORVAVEX and stores no currency, rate or UUID.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_UtilidadPerdidaCambiaria(ByVal CveCtaContableUtilidadPerdidaCambiaria As String, ByVal NumFactura As String, ByVal CantidadUtilidadPerdida As Double, ByVal NumFacturaEncPol As String, ByVal SerieFactura As String, Optional EsCancelacion As Boolean = False) As Boolean
            Try
                Dim rowUtilidadPerdidaCambiaria As DataRow

                rowUtilidadPerdidaCambiaria = ePoliza_Dataset.HeaderTable.NewRow()
                rowUtilidadPerdidaCambiaria("CveBusqueda1") = "PAGO"
                rowUtilidadPerdidaCambiaria("CveBusqueda2") = "PAGO"
                If EsCancelacion Then
                    rowUtilidadPerdidaCambiaria("CveBusqueda1") = "CAN"
                    rowUtilidadPerdidaCambiaria("CveBusqueda2") = "CAN"
                End If
                rowUtilidadPerdidaCambiaria("Estatus") = "P"
                rowUtilidadPerdidaCambiaria("CveCtaContable") = CveCtaContableUtilidadPerdidaCambiaria
                rowUtilidadPerdidaCambiaria("CveDepartamento") = "50"
                rowUtilidadPerdidaCambiaria("EstatusDet") = 0
                rowUtilidadPerdidaCambiaria("DescripCuenta") =
                    CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableUtilidadPerdidaCambiaria)
                rowUtilidadPerdidaCambiaria("ReferenciaMovto") = "PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura
                If EsCancelacion Then
                    rowUtilidadPerdidaCambiaria("ReferenciaMovto") = "CANC PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura
                End If
                rowUtilidadPerdidaCambiaria("FechaPoliza") = fechaPoliza_
                If EsCancelacion Then
                    rowUtilidadPerdidaCambiaria("FechaPoliza") = Now.Date
                End If
                rowUtilidadPerdidaCambiaria("FechaMovto") = Now
                If FechaContabilizacionLORVAVEX Then
                    rowUtilidadPerdidaCambiaria("FechaMovto") = fechaPoliza_
                    rowUtilidadPerdidaCambiaria("FechaPoliza") = fechaPoliza_
                End If
                rowUtilidadPerdidaCambiaria("FolioPoliza") = nextFolio
                rowUtilidadPerdidaCambiaria("NumPoliza") = NumFacturaEncPol
                rowUtilidadPerdidaCambiaria("IdCapturaContable") = idCaptura_PolizaCxC
                rowUtilidadPerdidaCambiaria("NumMovimiento") = 1
                rowUtilidadPerdidaCambiaria("Cargo") = 0
                ' No sign test and no Math.Abs: the account always takes the amount exactly as
                ' computed by the caller.
                rowUtilidadPerdidaCambiaria("Credito") = CantidadUtilidadPerdida
                If EsCancelacion Then
                    rowUtilidadPerdidaCambiaria("Cargo") = CantidadUtilidadPerdida
                    rowUtilidadPerdidaCambiaria("Credito") = 0
                End If
                rowUtilidadPerdidaCambiaria("NumReferencia") = NumFactura
                rowUtilidadPerdidaCambiaria("SerieReferencia") = SerieFactura

                rowUtilidadPerdidaCambiaria("TipoMovimiento") = "P"
                rowUtilidadPerdidaCambiaria("ReferPoliza") = ""
                Dim nmes As Integer = Month(fechaPoliza_)
                Dim nanio As Integer = Year(fechaPoliza_)
                rowUtilidadPerdidaCambiaria("MesProceso") = nmes
                rowUtilidadPerdidaCambiaria("AnioProceso") = nanio

                ePoliza_Dataset.HeaderTable.Rows.Add(rowUtilidadPerdidaCambiaria)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Entity form of the single-account gain or loss line, with the same signed credit and no
        ''' FechaContabilizacionLORVAVEX override.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_UtilidadPerdidaCambiariaEntityObject(ByVal CveCtaContableUtilidadPerdidaCambiaria As String, ByVal NumFactura As String, ByVal CantidadUtilidadPerdida As Double, ByVal NumFacturaEncPol As String, ByVal SerieFactura As String, Optional EsCancelacion As Boolean = False) As DefaultBooks.CLS_PolizaInfo
            Try
                Dim PolizaInfo As New DefaultBooks.CLS_PolizaInfo
                With PolizaInfo
                    .CveBusqueda1 = "PAGO"
                    .CveBusqueda2 = "PAGO"
                    If EsCancelacion Then
                        .CveBusqueda1 = "CAN"
                        .CveBusqueda2 = "CAN"
                    End If
                    .Estatus = "P"
                    .CveCtaContable = CveCtaContableUtilidadPerdidaCambiaria
                    .CveDepartamento = "50"
                    .EstatusDet = "0"
                    .DescripCuenta =
                        CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableUtilidadPerdidaCambiaria)
                    .ReferenciaMovto = "PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura
                    If EsCancelacion Then
                        .ReferenciaMovto = "CANC PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura
                    End If
                    .FechaPoliza = fechaPoliza_
                    If EsCancelacion Then
                        .FechaPoliza = Now.Date
                    End If
                    .FechaMovto = Now
                    .FolioPoliza = nextFolio
                    .NumPoliza = NumFacturaEncPol
                    .IdCapturaContable = idCaptura_PolizaCxC
                    .NumMovimiento = 1
                    .Cargo = 0
                    ' The signed amount is stored as Credito, as in the DataRow builder.
                    .Credito = CantidadUtilidadPerdida
                    If EsCancelacion Then
                        .Cargo = CantidadUtilidadPerdida
                        .Credito = 0
                    End If
                    .NumReferencia = NumFactura
                    .SerieReferencia = SerieFactura

                    .TipoMovimiento = "P"
                    .ReferPoliza = ""
                    Dim nmes As Integer = Month(fechaPoliza_)
                    Dim nanio As Integer = Year(fechaPoliza_)
                    .MesProceso = nmes
                    .AnioProceso = nanio

                End With

                Return PolizaInfo
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Adds the accrual-account charge of the memorandum part. Amount handling matches the bank
        ''' line: positive is a charge, negative a credit of its absolute value, cancellation a
        ''' credit as given. Unlike the bank line it stores the invoice number and series as its
        ''' reference.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_CargoCtaDevengarOrden(
            ByVal CveCtaDevengar As String, ByVal MontoPagoTotal As Double, ByVal NumFacturaEncPol As String,
            ByVal SerieFacturaEncPol As String, Optional EsCancelacion As Boolean = False, Optional ByVal ConceptoServicio As String = "",
            Optional NumMovimiento As Integer = 0) As Boolean

            Try
                Dim polizaInfo As New DefaultBooks.CLS_PolizaInfo

                Dim rowCargoBanco As DataRow
                rowCargoBanco = ePoliza_Dataset.HeaderTable.NewRow()
                rowCargoBanco("CveBusqueda1") = "PAGO"
                rowCargoBanco("CveBusqueda2") = "PAGO"
                If EsCancelacion Then
                    rowCargoBanco("CveBusqueda1") = "CAN"
                    rowCargoBanco("CveBusqueda2") = "CAN"
                End If
                rowCargoBanco("Estatus") = "P"
                rowCargoBanco("CveCtaContable") = CveCtaDevengar
                ' The department is always "50" here; there is no department parameter.
                rowCargoBanco("CveDepartamento") = "50"
                rowCargoBanco("EstatusDet") = 0
                rowCargoBanco("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaDevengar)
                rowCargoBanco("ReferenciaMovto") = "ORDEN CTA. DEVENGAR CXC/ #Cuenta Devengar:: " & CveCtaDevengar
                If EsCancelacion Then
                    rowCargoBanco("ReferenciaMovto") = "CANC ORDEN CTA. DEVENGAR CXC #Cuenta Devengar:: " & CveCtaDevengar
                End If
                rowCargoBanco("FechaPoliza") = fechaPoliza_
                If EsCancelacion Then
                    rowCargoBanco("FechaPoliza") = Now.Date
                End If
                rowCargoBanco("FechaMovto") = Now
                If FechaContabilizacionLORVAVEX Then
                    rowCargoBanco("FechaMovto") = fechaPoliza_
                    rowCargoBanco("FechaPoliza") = fechaPoliza_
                End If

                rowCargoBanco("FolioPoliza") = nextFolio
                rowCargoBanco("NumPoliza") = NumFacturaEncPol
                rowCargoBanco("IdCapturaContable") = idCaptura_PolizaCxC
                rowCargoBanco("NumMovimiento") = If(NumMovimiento > 0, NumMovimiento, 1)
                If Not String.IsNullOrWhiteSpace(ConceptoServicio) Then
                    rowCargoBanco("CopaConceptoSer") = ConceptoServicio
                End If

                If EsCancelacion Then
                    rowCargoBanco("Cargo") = 0
                    rowCargoBanco("Credito") = MontoPagoTotal
                Else
                    If MontoPagoTotal < 0 Then
                        rowCargoBanco("Cargo") = 0
                        rowCargoBanco("Credito") = MontoPagoTotal * (-1)
                    Else
                        rowCargoBanco("Cargo") = MontoPagoTotal
                        rowCargoBanco("Credito") = 0
                    End If
                End If

                ' NumReferencia and SerieReferencia both take the first invoice's values passed by
                ' the caller.
                rowCargoBanco("NumReferencia") = NumFacturaEncPol
                rowCargoBanco("SerieReferencia") = SerieFacturaEncPol
                rowCargoBanco("ReferPoliza") = ""

                Dim nmes As Integer = Month(fechaPoliza_)
                Dim nanio As Integer = Year(fechaPoliza_)
                rowCargoBanco("MesProceso") = nmes
                rowCargoBanco("AnioProceso") = nanio

                ePoliza_Dataset.HeaderTable.Rows.Add(rowCargoBanco)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Adds one memorandum income credit for a product concept. OperBookId loads a Dalvatix
        ''' context and the product named by CveCtaProd is looked up in it. The first returned row
        ''' supplies the account and department, so the lookup must return at least one row. Amount
        ''' sides follow the customer credit rules.
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_CreditoIngresoORDEN(ByVal UUIDxml As String, ByVal CveCtaProd As String, ByVal NumFactura As String, ByVal CantidadAbonar As Double, ByVal NumFacturaEncPol As String, ByVal SerieFactura As String, ByVal Moneda As String, ByVal Paridad As Double, Optional ByVal EsCancelacion As Boolean = False, Optional ByVal OperBookId As Integer = 0, Optional ByVal ConceptoServicio As String = "", Optional CveDepartamentoContable As String = "", Optional NumMovimiento As Integer = 0) As Boolean

            'CANTIDAD ABONADA A LA FACTURA CXC
            'POLIZA DE EGRESO
            Try
                Dim rowAbonaCxC As DataRow
                Dim CveCtaProducto As String = String.Empty

                rowAbonaCxC = ePoliza_Dataset.HeaderTable.NewRow()

                ' A new CLS_ContabilizaDalvatixBAL is loaded with OperBookId on every call, so
                ' this setup repeats once per product line.
                Dim DalvatixBal As New CLS_ContabilizaDalvatixBAL
                ' A new CLS_ContabilizaDalvatixBAL is loaded here for each line, separate from the
                ' instance the caller used to list the concepts.
                DalvatixBal.cargaVariableGlobales(OperBookId)

                Dim CveConcepto As String = CveCtaProd
                Dim rowsProducto = DalvatixBal.obtenProducto(CveConcepto)
                ' Only the first product row is read, and its account key is trimmed.
                CveCtaProducto = rowsProducto(0)("CveCtaContable").ToString.Trim

                If (Not String.IsNullOrWhiteSpace(CveCtaProducto)) Then
                    ' The first character of the product account is replaced with 7: 4010001
                    ' becomes 7010001, and a one-character key such as 4 becomes 7. A blank key
                    ' stays blank, and the line is then written with a blank account.
                    CveCtaProducto = String.Format("7{0}", CveCtaProducto.Substring(1, CveCtaProducto.Length - 1))
                End If
                rowAbonaCxC("CveBusqueda1") = "PAGO"
                rowAbonaCxC("CveBusqueda2") = "PAGO"
                If EsCancelacion Then
                    rowAbonaCxC("CveBusqueda1") = "CAN"
                    rowAbonaCxC("CveBusqueda2") = "CAN"
                End If
                rowAbonaCxC("Estatus") = "P"
                rowAbonaCxC("CveCtaContable") = CveCtaProducto
                ' The department comes from the parameter when it is not blank. Otherwise it is
                ' the product's CveDeptoContable when that is neither DBNull nor blank. Otherwise
                ' it is "50".
                rowAbonaCxC("CveDepartamento") =
                    If(Not String.IsNullOrWhiteSpace(CveDepartamentoContable),
                       CveDepartamentoContable,
                       If(Not IsDBNull(rowsProducto(0)("CveDeptoContable")) AndAlso Not String.IsNullOrWhiteSpace(rowsProducto(0)("CveDeptoContable")),
                          rowsProducto(0)("CveDeptoContable").ToString.Trim,
                          "50"))
                rowAbonaCxC("EstatusDet") = 0
                rowAbonaCxC("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaProducto)

                rowAbonaCxC("ReferenciaMovto") = "INGRESO CTA. ORDEN CXC FACTURA/" & SerieFactura & NumFactura &
                                                 " #Cuenta Prod:: " & CveCtaProducto
                If EsCancelacion Then
                    rowAbonaCxC("ReferenciaMovto") = "CANC INGRESO CTA. ORDEN CXC FACTURA/" & SerieFactura & NumFactura &
                     " #Cuenta Prod:: " & CveCtaProducto
                End If
                rowAbonaCxC("FechaPoliza") = fechaPoliza_
                If EsCancelacion Then
                    rowAbonaCxC("FechaPoliza") = Now.Date
                End If
                rowAbonaCxC("FechaMovto") = Now
                If FechaContabilizacionLORVAVEX Then
                    rowAbonaCxC("FechaMovto") = fechaPoliza_
                    rowAbonaCxC("FechaPoliza") = fechaPoliza_
                End If

                rowAbonaCxC("FolioPoliza") = nextFolio
                rowAbonaCxC("NumPoliza") = NumFacturaEncPol
                rowAbonaCxC("IdCapturaContable") = idCaptura_PolizaCxC
                ' A NumMovimiento of 0 or less becomes 1.
                rowAbonaCxC("NumMovimiento") = If(NumMovimiento > 0, NumMovimiento, 1)

                If Not String.IsNullOrWhiteSpace(ConceptoServicio) Then
                    rowAbonaCxC("CopaConceptoSer") = ConceptoServicio
                End If

                ' As with the customer credit: positive is a credit, negative a charge of its
                ' absolute value, cancellation a charge as given.
                If EsCancelacion Then
                    rowAbonaCxC("Cargo") = CantidadAbonar
                    rowAbonaCxC("Credito") = 0
                Else
                    If CantidadAbonar < 0 Then
                        rowAbonaCxC("Cargo") = CantidadAbonar * (-1)
                        rowAbonaCxC("Credito") = 0
                    Else
                        rowAbonaCxC("Cargo") = 0
                        rowAbonaCxC("Credito") = CantidadAbonar
                    End If
                End If
                rowAbonaCxC("Moneda") = Moneda
                rowAbonaCxC("Paridad") = Paridad
                rowAbonaCxC("NumReferencia") = NumFactura
                rowAbonaCxC("SerieReferencia") = SerieFactura
                rowAbonaCxC("TipoMovimiento") = "P"
                rowAbonaCxC("ReferPoliza") = ""

                Dim nmes As Integer = Month(fechaPoliza_)
                Dim nanio As Integer = Year(fechaPoliza_)
                rowAbonaCxC("MesProceso") = nmes
                rowAbonaCxC("AnioProceso") = nanio

                rowAbonaCxC("UUIDxml") = UUIDxml.ToString

                ePoliza_Dataset.HeaderTable.Rows.Add(rowAbonaCxC)

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Decides whether the COPA labelling runs by comparing the configured license serial and
        ''' project code with fixed values. Either match is enough.
        ''' </summary>
        Private Function ProcesoAldevia() As Boolean
            Dim LICENCIA As String = ""
            Try
                LICENCIA = PROCNASA.GLOBAL.CONFIG.LicenseCode
                ' Both sides of Or are evaluated. Any exception, such as a missing global config,
                ' returns False, so the COPA branches are skipped instead of failing the posting.
                If PROCNASA.GLOBAL.CONFIG.LicenseSerial = "COPA-RMEX-0000-0001" Or PROCNASA.GLOBAL.CONFIG.ProjectCode = 94646 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Reads the capture configuration named PolizaCxC through a new CLS_PolizaBAL and keeps
        ''' its Id for the IdCapturaContable column.
        ''' </summary>
        Private Sub obtenIdCapturaDePoliza()
            Try
                Dim polizaBal As CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL
                Dim capturaPolizaInfo As New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_PolicyConfigInfo()
                polizaBal = New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza")
                ' The lookup result replaces the object created on the declaration line.
                capturaPolizaInfo = polizaBal.GetCapturaPolizaCxC_CxP("PolizaCxC")

                ' When nothing is found the field keeps its earlier value, 0 on a fresh instance,
                ' and no error is raised.
                If Not capturaPolizaInfo Is Nothing Then
                    idCaptura_PolizaCxC = capturaPolizaInfo.Id
                End If

            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Returns an empty string when the entry date may be posted and an error text otherwise. A
        ''' date in the process period or any later one passes. With MesProceso 6: month 7 of the
        ''' same year passes, and month 3 of the next year passes because the year alone is later.
        ''' Month 5 of the same year is rejected, and so is month 8 of the previous year.
        ''' </summary>
        Private Function validaMesAnioProceso(ByVal FechaPoliza As Date) As String
            Try

                Dim nmesFechaPoliza As Integer = Month(FechaPoliza)
                Dim nanioFechaPoliza As Integer = Year(FechaPoliza)

                ' A date in the process month and year skips all tests and returns an empty
                ' string.
                If nmesFechaPoliza <> MesProceso Or nanioFechaPoliza <> AnioProceso Then
                    ' And binds tighter than Or, so this reads (later month and same-or-later
                    ' year) or later year.
                    If nmesFechaPoliza > MesProceso And nanioFechaPoliza >= AnioProceso Or (nanioFechaPoliza > AnioProceso) Then
                        validaMesAnioProceso = ""
                        Exit Function
                    Else
                        ' When FechaContabilizacionLORVAVEX is True, an earlier period is not
                        ' rejected. This branch is empty, so control falls through to the
                        ' empty-string result below.
                        If Me.FechaContabilizacionLORVAVEX = True Then

                        Else
                            ' The message quotes the stored process month and year, so a caller
                            ' can show why the date was refused.
                            validaMesAnioProceso = "Fecha de Póliza no debe ser Anterior al Periodo Mes y Anio Proceso del Sistema ( Mes: " & MesProceso & " y Anio: " & AnioProceso & " )."
                            Exit Function
                        End If
                    End If
                End If

                ' Reached for a date in the process period, or for an earlier one when
                ' FechaContabilizacionLORVAVEX is True.
                validaMesAnioProceso = ""
                Exit Function

            Catch ex As Exception
                Throw ex
            End Try
        End Function
    End Class
End Namespace
