' Builds and saves an accounting voucher (póliza) in the ePoliza book for a customer payment
' applied to one or more receivable invoices. It also lists a customer account's ePoliza entries
' that still carry a pending balance. ContabilizaPagoCxC first loads the capture id, the process
' month and year, and the general configuration. It then checks the configured, customer and
' product accounts, gets the next folio, and adds rows to an in-memory CLS_BookDataset through the
' InsertaPagoFacturaCxC_* helpers. All rows are written with one Update at the end. The helpers
' read instance fields that ContabilizaPagoCxC sets first (ePoliza_Dataset, nextFolio,
' fechaPoliza_, idCaptura_PolizaCxC), and a cancellation mirrors every row by swapping Cargo and
' Credito.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks

Namespace BusinessLayer
''' <summary>
''' One instance holds the state of one payment run. ContabilizaPagoCxC rebuilds the dataset, folio
''' and date on every call, so consecutive calls on the same instance each start from fresh rows.
''' </summary>
Public Class CLS_ContabilizaPagoCxC_DorlaTixBAL

    ''' <summary>
    ''' Filled from CONFIG.SystemConnectionString by the constructor. It is used for project
    ''' variables, general configuration, the voucher dataset and the folio lookup. The direct
    ''' SqlHelper queries in this class read CONFIG.SystemConnectionString themselves instead of
    ''' this property.
    ''' </summary>
    Private m_ConnectionString As String
    Public Property ConnectionString() As String
        Get
            Return m_ConnectionString
        End Get
        Set(ByVal value As String)
            m_ConnectionString = value
        End Set
    End Property
    ''' <summary>
    ''' Passed only to obtenSiguienteFolioPoliza to choose the folio sequence. It stays 0 unless the
    ''' caller sets it. The rows themselves are stamped with idCaptura_PolizaCxC, not with this
    ''' value.
    ''' </summary>
    Private m_idCapturaContable As Integer
    Public Property idCapturaContable() As Integer
        Get
            Return m_idCapturaContable
        End Get
        Set(ByVal Value As Integer)
            m_idCapturaContable = Value
        End Set
    End Property

    ''' <summary>
    ''' Loaded on each ContabilizaPagoCxC call. It supplies the IVA accounts, the
    ''' AfectaIVAenPagosCxC flag and the exchange utility/loss account read during validation and
    ''' row building.
    ''' </summary>
    Private ConfigGralInfo As CLS_GeneralConfigInfo


    ''' <summary>
    ''' Created with the filter "1 &gt; 2", which matches no rows, so it starts empty and holds only
    ''' the rows this run adds before its Update.
    ''' </summary>
    Private ePoliza_Dataset As CLS_BookDataset
    ''' <summary>
    ''' Set by obtenIdCapturaDePoliza and copied into IdCapturaContable on every voucher row. If the
    ''' lookup returns Nothing, it keeps its previous value, which is 0 on a new instance.
    ''' </summary>
    Private idCaptura_PolizaCxC As Integer = 0
    ''' <summary>
    ''' Folio of the voucher being built. It is written into FolioPoliza of every row and returned
    ''' by ContabilizaPagoCxC. 0 means no folio was obtained.
    ''' </summary>
    Private nextFolio As Integer = 0

    ''' <summary>
    ''' These default to the current month and year at construction and are replaced by
    ''' cargaVariableGlobales. validaMesAnioProceso compares against them. The row helpers declare
    ''' locals with the same names, so the values they store come from fechaPoliza_ and not from
    ''' these fields.
    ''' </summary>
    Private MesProceso As Integer = Now.Month
    Private AnioProceso As Integer = Now.Year
    ''' <summary>
    ''' Program and section keys under which cargaVariableGlobales looks up the MesProceso and
    ''' AnioProceso project variables.
    ''' </summary>
    Private Const ProgramName As String = "Polizas"
    Private Const SectionName As String = "Polizas"
    ''' <summary>
    ''' Voucher date for the current run, copied from the FechaPoliza argument. The bank, customer,
    ''' IVA and other fixed-account rows use it as FechaPoliza, and every row derives MesProceso and
    ''' AnioProceso from it.
    ''' </summary>
    Private fechaPoliza_ As Date
    Private dtID_CaptCont As DataTable

    ''' <summary>
    ''' ConnectionString is set only when CONFIG exists and has a non-empty system connection
    ''' string; otherwise it stays Nothing until the caller assigns it.
    ''' </summary>
    Public Sub New()
        If CONFIG IsNot Nothing Then
            If Not String.IsNullOrEmpty(CONFIG.SystemConnectionString) Then
                Me.ConnectionString = CONFIG.SystemConnectionString.ToString
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the MesProceso and AnioProceso project variables through CLS_ProjectVariableBAL and
    ''' stores their NumeroValue into the fields. It must run before validaMesAnioProceso, which
    ''' compares the voucher date with them.
    ''' </summary>
    Private Sub cargaVariableGlobales()
        Try
            Dim bal As New CLS_ProjectVariableBAL
            bal.ConnectionString = ConnectionString
            Dim varInfo As CLS_ProjectVariableInfo
            varInfo = bal.GetProjectVariable(ProgramName, SectionName, "MesProceso")
            MesProceso = varInfo.NumeroValue
            varInfo = bal.GetProjectVariable(ProgramName, SectionName, "AnioProceso")
            AnioProceso = varInfo.NumeroValue
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Returns the ePoliza rows posted to one customer account whose pending balance is more than 1
    ''' in either direction, ordered by numReferencia. The pending balance is computed per row by
    ''' the database function FNT_SEMAFOROSALDOCXCFACTURA from the account and reference number. For
    ''' example, rows with SALDO_PENDIENTE 0.50 and -0.80 are dropped, while rows with 1.50 and -3
    ''' are kept. The schema matches the query's column list, and the result is empty when nothing
    ''' is pending.
    ''' </summary>
    Public Function GetFacturasPorCobrar_NoSaldadas(cxcCuentaCliente As String) As DataTable
        Try
            ' FechaDcto is text in SQL Server style 106. It comes from FechaDocumento for rows
            ' with a positive Cargo and from FechaPoliza otherwise. ReferenciaMovto gets a
            ' '**USD** ' prefix for USD rows. Moneda and Paridad default to MXN and 1. Single
            ' quotes in the account are doubled before being placed in the literal.
            Dim dtEfacturas As DataTable = SqlHelper.ExecuteDatatable("SELECT numReferencia" +
                                                                        ", Cargo" +
                                                                        ", Credito" +
                                                                        ",idCapturaContable" +
                                                                        ", CASE WHEN Cargo > 0 THEN convert(varchar,FechaDocumento,106) ELSE convert(varchar,FechaPoliza,106) END AS FechaDcto," +
                                                                        " CASE WHEN Moneda='USD' THEN '**USD** ' ELSE '' END + ReferenciaMovto AS ReferenciaMovto, " +
                                                                        " CveCtaContable" +
                                                                        ", NumPoliza, FechaDocumento," +
                                                                        " DBO.FNT_SEMAFOROSALDOCXCFACTURA(CVECTACONTABLE, NumReferencia) AS SALDO_PENDIENTE" +
                                                                        " ,isnull(SerieReferencia,'') as SerieReferencia" +
                                                                        " ,ISNULL(Moneda,'MXN') as Moneda, ISNULL(Paridad,1) as Paridad" +
                                                                        " FROM ePoliza" +
                                                                        " WHERE(CveCtaContable = '" + Replace(cxcCuentaCliente, "'", "''") + "')" +
                                                                        " And num_Doc > 0" +
                                                                        " Order by numReferencia", CONFIG.SystemConnectionString)


            ' Clone copies only the columns, so dtVtas has the query's schema and no rows until
            ' ImportRow adds the selected ones.
            Dim dtVtas As DataTable = dtEfacturas.Clone
            ' Balances from -1 to 1 inclusive count as settled and are left out. The second
            ' argument sorts the selected rows by numReferencia.
            Dim rowsPendientes As DataRow() = dtEfacturas.Select("SALDO_PENDIENTE > 1 OR SALDO_PENDIENTE < -1", "numReferencia")
            If rowsPendientes IsNot Nothing AndAlso rowsPendientes.Count > 0 Then
                For Each row As DataRow In rowsPendientes
                    dtVtas.ImportRow(row)
                Next
            End If
            Return dtVtas

        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Builds and saves the full payment voucher and returns its folio. The HeaderTable of
    ''' eFacturasPagar_DataSet must hold at least one row, each with NumReferencia, SerieReferencia,
    ''' Credito and UUIDxml. The first row also supplies the payment currency and rate, the invoice
    ''' used to find the customer, and the NumPoliza stamped on every row. When EsCancelacion is
    ''' True, every row swaps Cargo and Credito and uses CAN keys. The fixed-account rows are dated
    ''' today, and the product income rows take the invoice's CancelledOn.
    ''' </summary>
    Public Function ContabilizaPagoCxC(ByVal RFCcliente As String,
                                       ByVal CveCtaCliente As String,
                                       ByVal MontoPagoTotal As Double,
                                       ByVal CveCtaBanco As String,
                                       ByVal FechaPoliza As Date,
                                       ByVal eFacturasPagar_DataSet As CLS_BookDataset,
                                       Optional EsCancelacion As Boolean = False) As Integer
        ' Collects validation messages. Every earlier non-empty value is thrown at once, so it is
        ' empty when the product loop starts appending missing-account messages to it.
        Dim msgError As String

        Try

            ' The capture id must be loaded before any row is built, because every helper copies
            ' idCaptura_PolizaCxC. The process period must be loaded before the date check, which
            ' compares against it.
            obtenIdCapturaDePoliza()
            cargaVariableGlobales()
            ' An empty result means the voucher date is in or after the process period. Any other
            ' text is the error message and stops the run before anything is written.
            msgError = validaMesAnioProceso(FechaPoliza)
            If msgError <> "" Then
                Throw New Exception(msgError)
            End If
            'Fecha de la Póliza
            fechaPoliza_ = FechaPoliza

            'Obten General Config 
            Dim balAux As New CLS_ConfigGralBAL
            balAux.ConnectionString = ConnectionString
            ' Loaded here and not in the constructor, so each run sees the current configuration.
            ConfigGralInfo = balAux.GetEntityObject()

            'Obten la Moneda del Pago con que se pagaron las facturas
            Dim gsMonedaPagoCliente As String
            Dim gnParidadPagoCliente As Double
            ' Currency and exchange rate of the payment come from the first invoice row and
            ' default to MXN and 1 when null. They drive the currency branches for every invoice
            ' in the loops below.
            gsMonedaPagoCliente = IIf(IsDBNull(eFacturasPagar_DataSet.HeaderTable.Rows(0)("Moneda")), "MXN", eFacturasPagar_DataSet.HeaderTable.Rows(0)("Moneda"))
            gnParidadPagoCliente = IIf(IsDBNull(eFacturasPagar_DataSet.HeaderTable.Rows(0)("Paridad")), 1, eFacturasPagar_DataSet.HeaderTable.Rows(0)("Paridad"))

            'Obten la cuenta complementaria en Bancos para moneda extranjera
            Dim ComplementariaBUS As String = ""
            ' Reads SOLBENOCtaBancosCom from the first active eConfigGral row. Rows(0) throws
            ' IndexOutOfRangeException when there is no active row. An empty value stops the run,
            ' so ComplementariaBUS is non-empty from here on.
            ComplementariaBUS = SqlHelper.ExecuteDatatable("SELECT * FROM eConfigGral WHERE num_Doc>0", CONFIG.SystemConnectionString).Rows(0)("SOLBENOCtaBancosCom").ToString.Trim
            If String.IsNullOrEmpty(ComplementariaBUS) Then
                msgError = "Falta configurar en el book 'eConfigGral', cual será la cuenta SOLBENO CveCtaBancos_ComplementariaMExt."
                Throw New Exception(msgError)
            End If

            ' Its validators return an empty string when an account passes and a message
            ' otherwise; each message is thrown immediately.
            Dim balAux2 As New CLS_ContabilizaDalvatix_DorlaTixBAL
            'Validaciones Cuentas Busqueda Preliminares
            msgError = balAux2.valida_CuentasGeneralComplementaria(ComplementariaBUS)
            If msgError <> "" Then
                Throw New Exception(msgError)
            End If

            'Validar si la Empresa 'Afecta IVA' en pagos de Clientes
            If ConfigGralInfo.AfectaIVAenPagosCxC <> "S" Then
                msgError = "Debe configurar [Afecta IVA en pagos recibidos CXC] en eConfigGral."
                Throw New Exception(msgError)
            End If
            If String.IsNullOrEmpty(ConfigGralInfo.CveCtaIva16) Then
                msgError = "No está configurada la cuenta de IVA16 en eConfigGral."
                Throw New Exception(msgError)
            End If

            If String.IsNullOrEmpty(ConfigGralInfo.CveCtaIvaTrasladado16) Then
                msgError = "No está configurada la cuenta de CveCtaIvaTrasladado16 CXC en eConfigGral."
                Throw New Exception(msgError)
            End If


            Dim RegEfc As DataRow
            Dim NumFacturaEfc As Integer
            Dim Serie As String

            ' The first invoice row identifies the customer. Its series gives the invoice book id,
            ' and the invoice's nombreComercial is later matched together with the RFC. If the
            ' invoice is not found, nombreComercialCliente stays empty and the lookup needs a
            ' client with an empty nombreComercial.
            NumFacturaEfc = eFacturasPagar_DataSet.HeaderTable.Rows(0)("NumReferencia")
            Serie = eFacturasPagar_DataSet.HeaderTable.Rows(0)("SerieReferencia")
            Dim BookId As Integer
            ' Returns 0 when the series has no active folio book, and that 0 is passed on
            ' unchanged to obtenFacturaDalvatix.
            BookId = obtenBookIdPreFactura(Serie)
            RegEfc = CLS_ContabilizaDalvatixDAL.obtenFacturaDalvatix(NumFacturaEfc, BookId)
            Dim nombreComercialCliente As String = ""
            If RegEfc IsNot Nothing Then
                nombreComercialCliente = RegEfc("nombreComercial").ToString.Trim
            End If

            Dim dtClientes As DataTable = Nothing
            Dim ctaContableCliente As String = ""
            Dim CtaCliente_Extranjera As String = ""
            Dim cveCtaCliente_Complementar As String = ""
            ' RFC and nombreComercial both take part in the match, with quotes doubled. Only the
            ' first active match is used. From it come the customer's main, foreign-currency and
            ' complementary accounts.
            dtClientes = SqlHelper.ExecuteDatatable("SELECT * FROM eClient WHERE RFC='" + Replace(RFCcliente, "'", "''") + "' AND nombreComercial='" + Replace(nombreComercialCliente, "'", "''") + "' AND num_Doc > 0", CONFIG.SystemConnectionString)
            If dtClientes IsNot Nothing AndAlso dtClientes.Rows.Count > 0 Then
                ctaContableCliente = dtClientes.Rows(0)("CveCtaContable").ToString.Trim
                CtaCliente_Extranjera = dtClientes.Rows(0)("CtaMonedaExtran").ToString.Trim
                cveCtaCliente_Complementar = dtClientes.Rows(0)("CtaComplementar").ToString.Trim
            Else
                msgError = "RFC de Cliente no existe en el catálogo de Clientes."
                Throw New Exception(msgError)
            End If

            'Validaciones Cuentas Dolares Cliente
            If Not String.IsNullOrEmpty(ctaContableCliente) Then
                msgError = balAux2.valida_CuentasDolaresCliente(ctaContableCliente)
                If msgError <> "" Then
                    Throw New Exception(msgError)
                End If
            End If
            If Not String.IsNullOrEmpty(CtaCliente_Extranjera) Then
                msgError = balAux2.valida_CuentasDolaresCliente(CtaCliente_Extranjera)
                If msgError <> "" Then
                    Throw New Exception(msgError)
                End If
            End If
            If Not String.IsNullOrEmpty(cveCtaCliente_Complementar) Then
                msgError = balAux2.valida_CuentasDolaresCliente(cveCtaCliente_Complementar)
                If msgError <> "" Then
                    Throw New Exception(msgError)
                End If
            End If


            'Validaciones para cada Factura en el Book 
            For Each rowFactura In eFacturasPagar_DataSet.HeaderTable.Rows
                'Obtiene Factura 
                Dim numReferencia As Integer = rowFactura("NumReferencia")
                ' First pass, validation only: each invoice is re-read through its own series'
                ' book, and nothing is added to the voucher.
                Dim serieFactura As String = rowFactura("SerieReferencia")
                Dim preFactura_bookid As Integer = obtenBookIdPreFactura(serieFactura)
                Dim regFactura As DataRow = CLS_ContabilizaDalvatixDAL.obtenFacturaDalvatix(numReferencia, preFactura_bookid)
                ' A foreign-currency invoice paid in MXN needs the utility/loss account, because
                ' the posting loop books the exchange difference to it.
                Dim gsMonedaFact As String = IIf(IsDBNull(regFactura("Moneda")), "MXN", regFactura("Moneda"))
                If gsMonedaFact <> "MXN" And gsMonedaPagoCliente = "MXN" AndAlso ConfigGralInfo.CveCtaUtilidadPerdidaDolares = "" Then
                    msgError = "La Factura tiene Moneda Dólares, pero Cuenta Utilidad/Perdida no está en el book 'eConfigGral'"
                    Throw New Exception(msgError)
                End If
                'Partidas de la Factura
                Dim dtConceptos As DataRow() = CLS_ContabilizaDalvatixDAL.obtenConceptosFactura(regFactura("num_Doc"), preFactura_bookid)
                'Recorre Partidas de la Factura / busca las Cuentas de IngresoCobrado y/o IngresoDevengado 
                If dtConceptos IsNot Nothing AndAlso dtConceptos.Length > 0 Then
                    ' Every non-excluded concept must have a product with an income-accrued
                    ' account, a department and an income-collected account. Messages are appended
                    ' without separators across all invoices and thrown together after the loop.
                    ' dtProductos(0) requires the product lookup to return at least one row.
                    For Each rowConcepto In dtConceptos
                        Dim excluirDelCFD As Boolean = False
                        If Not IsDBNull(rowConcepto("ExcluirDelCFD")) Then
                            ' The column value is trimmed and converted with VB string-to-Boolean
                            ' rules; DBNull leaves the concept included.
                            excluirDelCFD = rowConcepto("ExcluirDelCFD").ToString.Trim
                        End If
                        If Not excluirDelCFD Then 'Si la partida es una ya generada de otro Producto, NO buscamos la cta de Ingreso Devengado o Cobrado..
                            Dim conceptoSKU As String = rowConcepto("ClaveProducto")
                            Dim dtProductos As DataRow() = CLS_ContabilizaDalvatixDAL.obtenProducto(conceptoSKU)
                            Dim cveCtaProducto As String = dtProductos(0)("CveCtaContable").ToString.Trim 'Cuenta IngresoDevengado en las Ventas PDV
                            Dim productoCveDepto As String = dtProductos(0)("CveDeptoContable").ToString.Trim
                            Dim prodCveCtaEfectivo As String = dtProductos(0)("CveCtaEfectivam").ToString.Trim
                            If String.IsNullOrEmpty(cveCtaProducto) Then
                                msgError &= "Producto (" + conceptoSKU + "), no tiene CveCtaContable_IngresoDevengado."
                            End If
                            If String.IsNullOrEmpty(productoCveDepto) Then
                                msgError &= "Producto (" + conceptoSKU + "), no tiene CveDepartamento."
                            End If
                            If String.IsNullOrEmpty(prodCveCtaEfectivo) Then
                                msgError &= "Producto (" + conceptoSKU + "), no tiene CveCtaContable_IngresoCobrado."
                            End If
                        End If
                    Next
                End If
            Next

            ' All missing product accounts from every invoice are reported in one exception,
            ' before the dataset or folio is touched.
            If msgError <> "" Then
                Throw New Exception(msgError)
            End If


            ' Rows are only staged in memory until the Update at the end, so a failure in the loop
            ' below leaves this dataset unsaved.
            ePoliza_Dataset = New CLS_BookDataset("ePoliza", "1 > 2", "", ConnectionString)
            'Obten Siguiente Folio de Póliza
            Dim balPoliza As New CLS_ImportaPolizaBAL
            balPoliza.ConnectionString = ConnectionString
            ' The folio is chosen from the voucher date's year and month and the caller's
            ' idCapturaContable. A result of 0 aborts before any row is added.
            nextFolio = balPoliza.obtenSiguienteFolioPoliza(Year(FechaPoliza), Month(FechaPoliza), idCapturaContable)
            If nextFolio = 0 Then
                Throw New Exception("No se pudo obtener siguiente Folio de Póliza a utilizar")
            End If


            'Graba Partida de Efectivo 
            Dim NumFacturaEncPol As Integer = eFacturasPagar_DataSet.HeaderTable.Rows(0)("NumReferencia")
            ' A single bank row for the whole payment, in the payment's currency and rate. The
            ' first invoice number goes in as NumPoliza; the helper takes it as a String, which VB
            ' converts implicitly.
            InsertaPagoFacturaCxC_CargoBANCO(CveCtaBanco, MontoPagoTotal, NumFacturaEncPol, EsCancelacion,
                                             gsMonedaPagoCliente, gnParidadPagoCliente) 'Moneda y Paridad del Pago del Cliente 

            'Inserta Partidas por cada Factura saldada
            For Each rowFactura In eFacturasPagar_DataSet.HeaderTable.Rows
                ' Second pass builds the rows for each invoice. The invoice and its concepts are
                ' fetched again because the validation pass kept nothing. cantidad_Factura is
                ' reset per invoice and reused by the percentage step below.
                Dim cantidad_Factura As Double = 0
                Dim numRefFactura As Integer = rowFactura("NumReferencia")
                Dim serieFactura As String = rowFactura("SerieReferencia")
                Dim preFactura_bookid As Integer = obtenBookIdPreFactura(serieFactura)
                Dim regFactura As DataRow = CLS_ContabilizaDalvatixDAL.obtenFacturaDalvatix(numRefFactura, preFactura_bookid)
                Dim dtConceptos As DataRow() = CLS_ContabilizaDalvatixDAL.obtenConceptosFactura(regFactura("num_Doc"), preFactura_bookid)
                'Obten la Moneda de la Factura y su Paridad/TipoDeCambio
                Dim gsMonedaFact As String
                Dim gnParidadFact As Double
                gsMonedaFact = IIf(IsDBNull(regFactura("Moneda")), "MXN", regFactura("Moneda"))
                gnParidadFact = IIf(IsDBNull(regFactura("Paridad")), 1, regFactura("Paridad"))
                'Actualiza la info del cliente desde "eClient"
                RFCcliente = RegEfc("RFC").ToString.Trim
                nombreComercialCliente = RegEfc("nombreComercial").ToString.Trim
                dtClientes = SqlHelper.ExecuteDatatable("SELECT * FROM eClient WHERE RFC='" + Replace(RFCcliente, "'", "''") + "' AND nombreComercial='" + Replace(nombreComercialCliente, "'", "''") + "' AND num_Doc > 0", CONFIG.SystemConnectionString)
                If dtClientes IsNot Nothing AndAlso dtClientes.Rows.Count > 0 Then
                    ctaContableCliente = dtClientes.Rows(0)("CveCtaContable").ToString.Trim
                    CtaCliente_Extranjera = dtClientes.Rows(0)("CtaMonedaExtran").ToString.Trim
                    cveCtaCliente_Complementar = dtClientes.Rows(0)("CtaComplementar").ToString.Trim
                End If


                'Pago y Factura en Dólares: revaluación en la cuenta complementaria de Bancos
                If gsMonedaPagoCliente <> "MXN" And gsMonedaFact <> "MXN" And ComplementariaBUS <> "" Then

                    Dim mnyRevaluacionMXN As Double = 0
                    Dim mnyCantidadUSDRevaluada_Historico As Double = IIf(IsDBNull(rowFactura("Credito")), 0, rowFactura("Credito")) 'Dólares recibidos del Cliente para Pagar...
                    mnyRevaluacionMXN = mnyCantidadUSDRevaluada_Historico * gnParidadFact - mnyCantidadUSDRevaluada_Historico
                    InsertaPagoFacturaCxC_CargoBANCO(ComplementariaBUS, mnyRevaluacionMXN, NumFacturaEncPol, EsCancelacion,
                                       gsMonedaPagoCliente, gnParidadFact)
                End If


                'Factura en MXN: MXN = (Monto a Pagar de Factura)
                If gsMonedaFact = "MXN" Then
                    cantidad_Factura = IIf(IsDBNull(rowFactura("Credito")), 0, rowFactura("Credito"))
                    InsertaPagoFacturaCxC_CreditoCLIENTE(rowFactura("UUIDxml").ToString.Trim, ctaContableCliente,
                                                     numRefFactura, cantidad_Factura,
                                                     NumFacturaEncPol, serieFactura, "MXN", 1, EsCancelacion)
                End If

                'Factura en moneda extranjera: Crédito a la cuenta del cliente en moneda extranjera
                Dim cantCVECTACLIENTE_EXTRANJERA As Double = 0
                ' A foreign invoice credits the customer's foreign-currency account with the row's
                ' Credito. Both branches give the same amount. The row carries the invoice
                ' currency and the payment's rate.
                If gsMonedaFact <> "MXN" Then
                    If gsMonedaPagoCliente <> "MXN" Then
                        cantCVECTACLIENTE_EXTRANJERA = IIf(IsDBNull(rowFactura("Credito")), 0, rowFactura("Credito"))
                    Else
                        cantCVECTACLIENTE_EXTRANJERA = IIf(IsDBNull(rowFactura("Credito")), 0, rowFactura("Credito"))
                    End If
                    InsertaPagoFacturaCxC_CreditoCLIENTE(rowFactura("UUIDxml").ToString.Trim, CtaCliente_Extranjera,
                                                     numRefFactura, cantCVECTACLIENTE_EXTRANJERA,
                                                     NumFacturaEncPol, serieFactura,
                                                     gsMonedaFact, gnParidadPagoCliente, EsCancelacion)
                End If


                'Factura en moneda extranjera: Crédito a la cuenta complementaria del cliente
                Dim cantCVECTACLIENTE_COMPLEMENTARIA As Double = 0
                ' The complementary account receives the MXN value above the foreign amount. With
                ' a foreign payment, Credito 100 at invoice rate 17.5 gives 1650, and
                ' cantidad_Factura is 100. With an MXN payment, cantidad_Factura becomes 100 *
                ' 17.5 = 1750 and the complement is 1750 - 100 = 1650.
                If gsMonedaFact <> "MXN" Then
                    If gsMonedaPagoCliente <> "MXN" Then
                        cantidad_Factura = IIf(IsDBNull(rowFactura("Credito")), 0, rowFactura("Credito"))
                        Dim mnyCantidadUSD As Double = IIf(IsDBNull(rowFactura("Credito")), 0, rowFactura("Credito"))
                        cantCVECTACLIENTE_COMPLEMENTARIA = mnyCantidadUSD * gnParidadFact - mnyCantidadUSD
                    Else
                        'Pago en MXN
                        cantidad_Factura = IIf(IsDBNull(rowFactura("Credito")), 0, rowFactura("Credito")) * gnParidadFact
                        cantCVECTACLIENTE_COMPLEMENTARIA = cantidad_Factura - cantCVECTACLIENTE_EXTRANJERA
                    End If
                    InsertaPagoFacturaCxC_CreditoCLIENTE(rowFactura("UUIDxml").ToString.Trim, cveCtaCliente_Complementar,
                                                     numRefFactura, cantCVECTACLIENTE_COMPLEMENTARIA,
                                                     NumFacturaEncPol, serieFactura,
                                                     gsMonedaFact, gnParidadFact, EsCancelacion)
                End If

                'Porcentaje pagado del Total a Pagar de la Factura
                Dim porPrecioTotalAPagarFacturaCliente As Double = 0

                If gsMonedaFact = "MXN" Then
                    cantidad_Factura = cantidad_Factura
                    Dim cantidad_SaldoPartidaTotal As Double = regFactura("TotalAPagar")
                    ' Percentage of the invoice covered by this payment, rounded to 2 decimals.
                    ' For example, 580 paid on a TotalAPagar of 1160 gives 50.00. For an MXN
                    ' invoice, cantidad_Factura is set on the MXN-invoice path above.
                    ' TotalAPagar is expected to be nonzero, because Double division by zero
                    ' yields Infinity or NaN instead of throwing.
                    porPrecioTotalAPagarFacturaCliente = (cantidad_Factura * 100) / cantidad_SaldoPartidaTotal
                    porPrecioTotalAPagarFacturaCliente = Math.Round(porPrecioTotalAPagarFacturaCliente, 2)
                ElseIf gsMonedaPagoCliente <> "MXN" Then
                    cantidad_Factura = cantidad_Factura
                    Dim cantidad_SaldoPartidaTotal As Double = regFactura("TotalAPagar") / gnParidadFact
                    porPrecioTotalAPagarFacturaCliente = (cantidad_Factura * 100) / cantidad_SaldoPartidaTotal
                    porPrecioTotalAPagarFacturaCliente = Math.Round(porPrecioTotalAPagarFacturaCliente, 2)
                Else 'Pago en MXN de Factura en moneda extranjera
                    ' For an MXN payment of a foreign invoice, the MXN cantidad_Factura from the
                    ' complement step is divided back by the invoice rate. For example, 1750 /
                    ' 17.5 = 100 against 3500 / 17.5 = 200 gives 50.00 percent.
                    cantidad_Factura = cantidad_Factura / gnParidadFact
                    Dim cantidad_SaldoPartidaTotal As Double = regFactura("TotalAPagar") / gnParidadFact
                    porPrecioTotalAPagarFacturaCliente = (cantidad_Factura * 100) / cantidad_SaldoPartidaTotal
                    porPrecioTotalAPagarFacturaCliente = Math.Round(porPrecioTotalAPagarFacturaCliente, 2)
                End If


                'IVA CARGO = IVA X TRASLADAR
                'IVA CREDITO = IVA TRASLADADO
                If ConfigGralInfo.AfectaIVAenPagosCxC = "S" Then
                    Dim porcentIVAaPagar As Double = 0
                    porcentIVAaPagar = CDbl(IIf(IsDBNull(regFactura("IVACalculado")), 0, regFactura("IVACalculado"))) * porPrecioTotalAPagarFacturaCliente / 100
                    porcentIVAaPagar = Math.Round(porcentIVAaPagar, 2)
                    InsertaPagoFacturaCxC_CargoIVAxTrasladar(ctaContableCliente, numRefFactura,
                                                             porcentIVAaPagar,
                                                             ConfigGralInfo.CveCtaIva16, NumFacturaEncPol, EsCancelacion)
                    InsertaPagoFacturaCxC_CreditoIVAtrasladado(ctaContableCliente, numRefFactura,
                                                               porcentIVAaPagar, ConfigGralInfo.CveCtaIvaTrasladado16, NumFacturaEncPol, serieFactura, EsCancelacion)
                End If


                If Not dtConceptos Is Nothing AndAlso dtConceptos.Length > 0 Then
                    ' Concept rows are numbered from 8 upward, one number per included concept.
                    ' The accrued and collected rows of a concept share that number.
                    Dim numMovto As Integer = 8
                    For Each rowConcepto In dtConceptos
                        Dim excluirDelCFD As Boolean = False
                        If Not IsDBNull(rowConcepto("ExcluirDelCFD")) Then
                            excluirDelCFD = rowConcepto("ExcluirDelCFD").ToString.Trim
                        End If
                        If Not excluirDelCFD Then 'Si la partida es una ya generada de otro Producto, NO buscamos la cta de Ingreso Devengado o Cobrado..
                            ' Passed as text because the two income helpers test for "C" instead
                            ' of taking EsCancelacion.
                            Dim StatusFac As String = "F" 'Activa
                            If EsCancelacion Then
                                StatusFac = "C" 'Cancelada
                            End If
                            'Importe proporcional de la partida según el porcentaje pagado
                            Dim mny_ImporteDescontadoDesdeSaldoPartida As Double = 0
                            ' Each concept moves its Importe times the paid percentage, rounded to
                            ' 2 decimals. For example, Importe 1000 at 50.00 percent gives 500.00,
                            ' debited to the accrued account and credited to the collected
                            ' account.
                            mny_ImporteDescontadoDesdeSaldoPartida = CDbl(IIf(IsDBNull(rowConcepto("Importe")), 0, rowConcepto("Importe"))) * porPrecioTotalAPagarFacturaCliente / 100
                            mny_ImporteDescontadoDesdeSaldoPartida = Math.Round(mny_ImporteDescontadoDesdeSaldoPartida, 2)
                            InsertaPagoFacturaCxC_CargoIngresoDevengado(StatusFac,
                                                                     mny_ImporteDescontadoDesdeSaldoPartida,
                                                                     regFactura, rowConcepto,
                                                                     nextFolio, numMovto, NumFacturaEncPol)
                            InsertaPagoFacturaCxC_CreditoIngresoCobrado(StatusFac,
                                                                        mny_ImporteDescontadoDesdeSaldoPartida,
                                                                        regFactura, rowConcepto,
                                                                        nextFolio, numMovto, NumFacturaEncPol)
                            numMovto += 1
                        End If
                    Next
                End If

                ' For a foreign invoice paid in MXN, the difference between Credito at the payment
                ' rate and the total credited to the customer goes to the utility/loss account.
                ' For example, Credito 100 at payment rate 18 gives 1800, and 100 + 1650 was
                ' credited, so 50 is posted as Credito there. A negative result is posted as a
                ' negative Credito.
                If gsMonedaFact <> "MXN" And gsMonedaPagoCliente = "MXN" Then ' Si Pagamos Pesos MXN Y La Factura fue en Dólares

                    Dim mnyCantidadMXN_Historico As Double = IIf(IsDBNull(rowFactura("Credito")), 0, rowFactura("Credito")) * gnParidadPagoCliente
                    Dim mnyTotalAbonadoCliente As Double = cantCVECTACLIENTE_EXTRANJERA + cantCVECTACLIENTE_COMPLEMENTARIA
                    Dim mnyUtilidadPerdida As Double = mnyCantidadMXN_Historico - mnyTotalAbonadoCliente
                    'Inserta Partida : UTILIDAD/PERDIDA CAMBIARIA
                    InsertaPagoFacturaCxC_UtilidadPerdidaCambiaria(ConfigGralInfo.CveCtaUtilidadPerdidaDolares, numRefFactura, mnyUtilidadPerdida, NumFacturaEncPol, serieFactura, EsCancelacion)

                End If

            Next

            'GRABA Poliza: Al ya tener las Partidas asignadas al Dataset
            ePoliza_Dataset.Update()
            ' Rows added to ePoliza_Dataset reach the database only through the Update above; the
            ' folio returned is the one stamped on all of them.
            Return nextFolio

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Adds the debit row for a bank account: the amount goes to Cargo, or to Credito when
    ''' cancelling. NumReferencia is 0 and NumMovimiento is 1. Moneda and Paridad come from the
    ''' caller, so the same helper serves both the payment row and the complementary revaluation
    ''' row.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CargoBANCO(CveCtaBanco As String, MontoPagoTotal As Double, NumFacturaEncPol As String, EsCancelacion As Boolean, Moneda_delPago As String, Paridad_delPago As Double) As Boolean
        Try
            Dim row As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            row("CveBusqueda1") = "PAGO"
            row("CveBusqueda2") = "PAGO"
            If EsCancelacion Then
                row("CveBusqueda1") = "CAN"
                row("CveBusqueda2") = "CAN"
            End If
            row("Estatus") = "P"
            row("CveCtaContable") = CveCtaBanco
            row("CveDepartamento") = "50"
            row("EstatusDet") = 0
            ' The description is looked up per row from the account key, so each row carries its
            ' account's current name.
            row("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaBanco)
            row("ReferenciaMovto") = "BANCO PAGO DE CLIENTE CXC"
            If EsCancelacion Then
                row("ReferenciaMovto") = "CANC BANCO PAGO DE CLIENTE CXC"
            End If


            row("FechaPoliza") = fechaPoliza_
            ' A cancellation is dated today, but MesProceso and AnioProceso below still come from
            ' fechaPoliza_, so the period can differ from the row's FechaPoliza.
            If EsCancelacion Then
                row("FechaPoliza") = Now.Date
            End If
            row("FechaMovto") = Now
            row("FolioPoliza") = nextFolio
            row("NumPoliza") = NumFacturaEncPol
            row("IdCapturaContable") = Me.idCaptura_PolizaCxC
            row("NumMovimiento") = 1
            'Aplica Para Facturas PDV Masivas y CXC en Dolares
            row("Moneda") = Moneda_delPago
            row("Paridad") = Paridad_delPago

            row("Cargo") = MontoPagoTotal
            row("Credito") = 0
            If EsCancelacion Then
                row("Cargo") = 0
                row("Credito") = MontoPagoTotal
            End If


            row("NumReferencia") = 0

            row("ReferPoliza") = ""
            ' These locals hide the class fields of the same names, so the stored period always
            ' follows the voucher date.
            Dim MesProceso As Integer = Month(fechaPoliza_)
            Dim AnioProceso As Integer = Year(fechaPoliza_)
            row("MesProceso") = MesProceso
            row("AnioProceso") = AnioProceso
            ePoliza_Dataset.HeaderTable.Rows.Add(row)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Adds a credit row on a customer account for one invoice; a cancellation moves the amount to
    ''' Cargo. It carries the invoice number, series, currency, rate, TipoMovimiento "P" and the
    ''' invoice's UUIDxml, and the reference text combines series, number and account.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CreditoCLIENTE(UUIDxml As String, CveCtaCliente As String, NumFactura As Integer, CantidadAbonar As Double, NumFacturaEncPol As Integer, SerieFactura As String, Moneda As String, Paridad As Double, Optional EsCancelacion As Boolean = False) As Boolean
        Try
            Dim row As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            row("CveBusqueda1") = "PAGO"
            row("CveBusqueda2") = "PAGO"
            If EsCancelacion Then
                row("CveBusqueda1") = "CAN"
                row("CveBusqueda2") = "CAN"
            End If
            row("Estatus") = "P"
            row("CveCtaContable") = CveCtaCliente
            row("CveDepartamento") = "50"
            row("EstatusDet") = 0
            row("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaCliente)
            row("ReferenciaMovto") = "PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura & " #Cuenta Cliente:: " & CveCtaCliente

            If EsCancelacion Then
                row("ReferenciaMovto") = "CANC PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura & " #Cuenta Cliente:: " & CveCtaCliente
            End If
            row("FechaPoliza") = fechaPoliza_
            If EsCancelacion Then
                row("FechaPoliza") = Now.Date
            End If
            row("FechaMovto") = Now
            row("FolioPoliza") = nextFolio
            row("NumPoliza") = NumFacturaEncPol
            row("IdCapturaContable") = Me.idCaptura_PolizaCxC
            row("NumMovimiento") = 1
            row("Cargo") = 0
            row("Credito") = CantidadAbonar
            If EsCancelacion Then
                row("Cargo") = CantidadAbonar
                row("Credito") = 0
            End If
            'Aplica Para Facturas PDV Masivas y CXC en Dolares
            row("Moneda") = Moneda
            row("Paridad") = Paridad
            row("NumReferencia") = NumFactura
            row("SerieReferencia") = SerieFactura
            row("TipoMovimiento") = "P"
            row("ReferPoliza") = ""
            Dim MesProceso As Integer = Month(fechaPoliza_)
            Dim AnioProceso As Integer = Year(fechaPoliza_)
            row("MesProceso") = MesProceso
            row("AnioProceso") = AnioProceso
            row("UUIDxml") = UUIDxml.ToString
            ePoliza_Dataset.HeaderTable.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Adds the IVA debit row for one invoice, with the amount in Cargo or in Credito when
    ''' cancelling. Unlike the customer rows, it sets no Moneda, Paridad or SerieReferencia, and its
    ''' NumMovimiento is 0.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CargoIVAxTrasladar(CveCtaCliente As String, NumFactura As Integer, CantidadIvaTrasladado As Double, CveCtaIVAxTrasladar As String, NumFacturaEncPol As Integer, Optional EsCancelacion As Boolean = False) As Boolean
        Try
            Dim row As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            row("CveBusqueda1") = "PAGO"
            row("CveBusqueda2") = "PAGO"
            If EsCancelacion Then
                row("CveBusqueda1") = "CAN"
                row("CveBusqueda2") = "CAN"
            End If
            row("Estatus") = "P"
            row("CveCtaContable") = CveCtaIVAxTrasladar
            row("CveDepartamento") = "50"
            row("EstatusDet") = 0
            row("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIVAxTrasladar)
            row("ReferenciaMovto") = "IVA X Trasladar [REF#" & NumFactura & " Cta. Cliente: " & CveCtaCliente & "]"

            If EsCancelacion Then
                row("ReferenciaMovto") = "CANC IVA X Trasladar [REF#" & NumFactura & " Cta. Cliente: " & CveCtaCliente & "]"
            End If
            row("FechaPoliza") = fechaPoliza_
            If EsCancelacion Then
                row("FechaPoliza") = Now.Date
            End If
            row("FechaMovto") = Now
            row("FolioPoliza") = nextFolio
            row("NumPoliza") = NumFacturaEncPol
            row("IdCapturaContable") = Me.idCaptura_PolizaCxC
            row("NumMovimiento") = 0
            row("Cargo") = CantidadIvaTrasladado
            row("Credito") = 0
            If EsCancelacion Then
                row("Cargo") = 0
                row("Credito") = CantidadIvaTrasladado
            End If

            row("NumReferencia") = NumFactura

            row("ReferPoliza") = ""
            Dim MesProceso As Integer = Month(fechaPoliza_)
            Dim AnioProceso As Integer = Year(fechaPoliza_)
            row("MesProceso") = MesProceso
            row("AnioProceso") = AnioProceso
            ePoliza_Dataset.HeaderTable.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Adds the matching IVA credit row on the transferred-IVA account. It uses the same amount as
    ''' the debit row, so the two cancel each other in the voucher. SerieReferencia defaults to an
    ''' empty string.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CreditoIVAtrasladado(CveCtaCliente As String, NumFactura As Integer, CantidadIvaTrasladado As Double, CveCtaIvaTrasladado As String, NumFacturaEncPol As Integer, Optional SerieFactura As String = "", Optional EsCancelacion As Boolean = False) As Boolean
        Try
            Dim row As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            row("CveBusqueda1") = "PAGO"
            row("CveBusqueda2") = "PAGO"
            If EsCancelacion Then
                row("CveBusqueda1") = "CAN"
                row("CveBusqueda2") = "CAN"
            End If
            row("Estatus") = "P"
            row("CveCtaContable") = CveCtaIvaTrasladado
            row("CveDepartamento") = "50"
            row("EstatusDet") = 0
            row("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIvaTrasladado)
            row("ReferenciaMovto") = "IVA Trasladado [REF#" & NumFactura & " Cta. Cliente: " & CveCtaCliente & "]"
            If EsCancelacion Then
                row("ReferenciaMovto") = "CANC IVA Trasladado [REF#" & NumFactura & " Cta. Cliente: " & CveCtaCliente & "]"
            End If

            row("FechaPoliza") = fechaPoliza_
            If EsCancelacion Then
                row("FechaPoliza") = Now.Date
            End If
            row("FechaMovto") = Now
            row("FolioPoliza") = nextFolio
            row("NumPoliza") = NumFacturaEncPol
            row("IdCapturaContable") = Me.idCaptura_PolizaCxC

            row("NumMovimiento") = 0
            row("Cargo") = 0
            row("Credito") = CantidadIvaTrasladado
            If EsCancelacion Then
                row("Cargo") = CantidadIvaTrasladado
                row("Credito") = 0
            End If

            row("NumReferencia") = NumFactura
            row("SerieReferencia") = SerieFactura
            row("ReferPoliza") = ""
            Dim MesProceso As Integer = Month(fechaPoliza_)
            Dim AnioProceso As Integer = Year(fechaPoliza_)
            row("MesProceso") = MesProceso
            row("AnioProceso") = AnioProceso
            ePoliza_Dataset.HeaderTable.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds a credit row on the given account for one invoice, like the customer credit row but
    ''' without Moneda, Paridad or UUIDxml; a cancellation moves the amount to Cargo.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_ComplementariaDolares(CveCtaContableComplementariaDolares As String, NumFactura As Integer, CantidadComplementaria As Double, NumFacturaEncPol As Integer, SerieFactura As String, Optional EsCancelacion As Boolean = False) As Boolean
        Try
            Dim row As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            row("CveBusqueda1") = "PAGO"
            row("CveBusqueda2") = "PAGO"
            If EsCancelacion Then
                row("CveBusqueda1") = "CAN"
                row("CveBusqueda2") = "CAN"
            End If
            row("Estatus") = "P"
            row("CveCtaContable") = CveCtaContableComplementariaDolares
            row("CveDepartamento") = "50"
            row("EstatusDet") = 0
            row("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableComplementariaDolares)
            row("ReferenciaMovto") = "PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura
            If EsCancelacion Then
                row("ReferenciaMovto") = "CANC PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura
            End If
            row("FechaPoliza") = fechaPoliza_
            If EsCancelacion Then
                row("FechaPoliza") = Now.Date
            End If
            row("FechaMovto") = Now
            row("FolioPoliza") = nextFolio
            row("NumPoliza") = NumFacturaEncPol
            row("IdCapturaContable") = Me.idCaptura_PolizaCxC
            row("NumMovimiento") = 1
            row("Cargo") = 0
            row("Credito") = CantidadComplementaria
            If EsCancelacion Then
                row("Cargo") = CantidadComplementaria
                row("Credito") = 0
            End If

            row("NumReferencia") = NumFactura
            row("SerieReferencia") = SerieFactura
            row("TipoMovimiento") = "P"
            row("ReferPoliza") = ""
            Dim MesProceso As Integer = Month(fechaPoliza_)
            Dim AnioProceso As Integer = Year(fechaPoliza_)
            row("MesProceso") = MesProceso
            row("AnioProceso") = AnioProceso
            ePoliza_Dataset.HeaderTable.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Adds the exchange utility/loss row as a Credito, which is negative when the result is a
    ''' loss; a cancellation moves it to Cargo. It uses TipoMovimiento "P" and the invoice number
    ''' and series. On cancellation, the reference text is the plain CANC PAGO text.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_UtilidadPerdidaCambiaria(CveCtaContableUtilidadPerdidaCambiaria As String, NumFactura As Integer, CantidadUtilidadPerdida As Double, NumFacturaEncPol As Integer, SerieFactura As String, Optional EsCancelacion As Boolean = False) As Boolean
        Try
            Dim row As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            row("CveBusqueda1") = "PAGO"
            row("CveBusqueda2") = "PAGO"
            If EsCancelacion Then
                row("CveBusqueda1") = "CAN"
                row("CveBusqueda2") = "CAN"
            End If
            row("Estatus") = "P"
            row("CveCtaContable") = CveCtaContableUtilidadPerdidaCambiaria
            row("CveDepartamento") = "50"
            row("EstatusDet") = 0
            row("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableUtilidadPerdidaCambiaria)
            row("ReferenciaMovto") = "UTILIDAD/PERDIDA CAMBIARIA PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura
            If EsCancelacion Then
                row("ReferenciaMovto") = "CANC PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura
            End If
            row("FechaPoliza") = fechaPoliza_
            If EsCancelacion Then
                row("FechaPoliza") = Now.Date
            End If
            row("FechaMovto") = Now
            row("FolioPoliza") = nextFolio
            row("NumPoliza") = NumFacturaEncPol
            row("IdCapturaContable") = Me.idCaptura_PolizaCxC

            row("NumMovimiento") = 1
            row("Cargo") = 0
            row("Credito") = CantidadUtilidadPerdida
            If EsCancelacion Then
                row("Cargo") = CantidadUtilidadPerdida
                row("Credito") = 0
            End If


            row("NumReferencia") = NumFactura
            row("SerieReferencia") = SerieFactura
            row("TipoMovimiento") = "P"
            row("ReferPoliza") = ""
            Dim MesProceso As Integer = Month(fechaPoliza_)
            Dim AnioProceso As Integer = Year(fechaPoliza_)
            row("MesProceso") = MesProceso
            row("AnioProceso") = AnioProceso
            ePoliza_Dataset.HeaderTable.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Debits the product's CveCtaContable with the concept's share, using the product's own
    ''' department instead of the fixed department on the other rows. FechaPoliza comes from the
    ''' invoice's InvoiceDate, or from CancelledOn when the status is "C". The period fields still
    ''' follow fechaPoliza_. The reference text is passed through StringLimit with 150.
    ''' </summary>
    Private Sub InsertaPagoFacturaCxC_CargoIngresoDevengado(StatusFactura As String, cantidadPartida As Double, rowFactura As DataRow, rowConcepto As DataRow, nextPolizaFolio As Integer, numMovto As Integer, NumFacturaEncPol As Integer)
        Try
            'Obten Datos del Producto - Familia, Cuenta...
            Dim conceptoSKU As String = rowConcepto("ClaveProducto")
            Dim dtProducto As DataRow() = CLS_ContabilizaDalvatixDAL.obtenProducto(conceptoSKU)
            Dim cveCtaProducto As String = dtProducto(0)("CveCtaContable").ToString.Trim 'Cuenta IngresoDevengado en las Ventas PDV
            Dim productoCveDepto As String = dtProducto(0)("CveDeptoContable").ToString.Trim
            Dim row As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            row("CveBusqueda1") = "PAGO"
            row("CveBusqueda2") = "PAGO"
            If StatusFactura = "C" Then
                row("CveBusqueda1") = "CAN"
                row("CveBusqueda2") = "CAN"
            End If
            row("Estatus") = "P"
            row("CveCtaContable") = cveCtaProducto
            row("CveDepartamento") = productoCveDepto
            row("EstatusDet") = 0
            row("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cveCtaProducto)
            row("ReferenciaMovto") = StringLimit("FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & conceptoSKU & "/" & dtProducto(0)("Descripcion").ToString.Trim, 150, Nothing)
            If StatusFactura = "C" Then
                row("ReferenciaMovto") = StringLimit("CANCELA FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & conceptoSKU & "/" & dtProducto(0)("Descripcion").ToString.Trim, 150, Nothing)
            End If
            row("FechaPoliza") = rowFactura("InvoiceDate")
            If StatusFactura = "C" Then
                row("FechaPoliza") = rowFactura("CancelledOn")
            End If
            row("FechaMovto") = Now
            row("FolioPoliza") = nextPolizaFolio
            row("NumPoliza") = NumFacturaEncPol
            row("IdCapturaContable") = Me.idCaptura_PolizaCxC
            row("NumMovimiento") = numMovto
            row("Cargo") = cantidadPartida
            row("Credito") = 0
            If StatusFactura = "C" Then
                row("Cargo") = 0
                row("Credito") = cantidadPartida
            End If

            row("NumReferencia") = 0

            row("ReferPoliza") = ""
            Dim MesProceso As Integer = Month(fechaPoliza_)
            Dim AnioProceso As Integer = Year(fechaPoliza_)
            row("MesProceso") = MesProceso
            row("AnioProceso") = AnioProceso
            ePoliza_Dataset.HeaderTable.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Credits the product's CveCtaEfectivam with the same amount that
    ''' InsertaPagoFacturaCxC_CargoIngresoDevengado debits, under the same movement number. Each
    ''' concept therefore nets to zero across the two rows. Dates, status handling and reference
    ''' text match the accrued-income row.
    ''' </summary>
    Private Sub InsertaPagoFacturaCxC_CreditoIngresoCobrado(StatusFactura As String, cantidadPartida As Double, rowFactura As DataRow, rowConcepto As DataRow, nextPolizaFolio As Integer, numMovto As Integer, NumFacturaEncPol As Integer)
        Try
            'Obten Datos del Producto - Familia, Cuenta...
            Dim conceptoSKU As String = rowConcepto("ClaveProducto")
            Dim dtProducto As DataRow() = CLS_ContabilizaDalvatixDAL.obtenProducto(conceptoSKU)
            Dim cveCtaProducto As String = dtProducto(0)("CveCtaEfectivam").ToString.Trim 'Cuenta IngresoCobrado del Producto
            Dim productoCveDepto As String = dtProducto(0)("CveDeptoContable").ToString.Trim
            Dim row As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            row("CveBusqueda1") = "PAGO"
            row("CveBusqueda2") = "PAGO"
            If StatusFactura = "C" Then
                row("CveBusqueda1") = "CAN"
                row("CveBusqueda2") = "CAN"
            End If
            row("Estatus") = "P"
            row("CveCtaContable") = cveCtaProducto
            row("CveDepartamento") = productoCveDepto
            row("EstatusDet") = 0
            row("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cveCtaProducto)
            row("ReferenciaMovto") = StringLimit("FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & conceptoSKU & "/" & dtProducto(0)("Descripcion").ToString.Trim, 150, Nothing)
            If StatusFactura = "C" Then
                row("ReferenciaMovto") = StringLimit("CANCELA FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & conceptoSKU & "/" & dtProducto(0)("Descripcion").ToString.Trim, 150, Nothing)
            End If
            row("FechaPoliza") = rowFactura("InvoiceDate")
            If StatusFactura = "C" Then
                row("FechaPoliza") = rowFactura("CancelledOn")
            End If
            row("FechaMovto") = Now
            row("FolioPoliza") = nextPolizaFolio
            row("NumPoliza") = NumFacturaEncPol
            row("IdCapturaContable") = Me.idCaptura_PolizaCxC
            row("NumMovimiento") = numMovto
            row("Cargo") = 0
            row("Credito") = cantidadPartida
            If StatusFactura = "C" Then
                row("Cargo") = cantidadPartida
                row("Credito") = 0
            End If

            row("NumReferencia") = 0

            row("ReferPoliza") = ""
            Dim MesProceso As Integer = Month(fechaPoliza_)
            Dim AnioProceso As Integer = Year(fechaPoliza_)
            row("MesProceso") = MesProceso
            row("AnioProceso") = AnioProceso
            ePoliza_Dataset.HeaderTable.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Builds a debit row on the given account with the caller's currency and rate, laid out like
    ''' the bank row: NumReferencia 0, NumMovimiento 1, and the amount moved to Credito when
    ''' cancelling.
    ''' </summary>
    Private Function InsertaPagoFacturaCxC_CuentaPuente(CveCtaPuente_Complementaria As String, MontoCantidadCuentaPuente As Double, NumFacturaEncPol As String, EsCancelacion As Boolean, Moneda As String, Paridad As Double) As Boolean
        Try
            Dim row As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            row("CveBusqueda1") = "PAGO"
            row("CveBusqueda2") = "PAGO"
            If EsCancelacion = True Then
                row("CveBusqueda1") = "CAN"
                row("CveBusqueda2") = "CAN"
            End If
            row("Estatus") = "P"
            row("CveCtaContable") = CveCtaPuente_Complementaria
            row("CveDepartamento") = "50"
            row("EstatusDet") = 0
            row("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaPuente_Complementaria)
            row("ReferenciaMovto") = "PAGO DE CLIENTE CXC PUENTE"
            If EsCancelacion = True Then
                row("ReferenciaMovto") = "CANC PAGO DE CLIENTE CXC PUENTE"
            End If
            row("FechaPoliza") = fechaPoliza_
            If EsCancelacion = True Then
                row("FechaPoliza") = Now.Date
            End If
            row("FechaMovto") = Now
            row("FolioPoliza") = nextFolio
            row("NumPoliza") = NumFacturaEncPol
            row("IdCapturaContable") = Me.idCaptura_PolizaCxC
            row("NumMovimiento") = 1
            'Aplica Para Facturas PDV Masivas y CXC en Dolares
            row("Moneda") = Moneda
            row("Paridad") = Paridad
            row("Cargo") = MontoCantidadCuentaPuente
            row("Credito") = 0
            If EsCancelacion = True Then
                row("Cargo") = 0
                row("Credito") = MontoCantidadCuentaPuente
            End If
            row("NumReferencia") = 0
            row("ReferPoliza") = ""
            Dim MesProceso As Integer = Month(fechaPoliza_)
            Dim AnioProceso As Integer = Year(fechaPoliza_)
            row("MesProceso") = MesProceso
            row("AnioProceso") = AnioProceso
            ePoliza_Dataset.HeaderTable.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Reads the "PolizaCxC" capture configuration from the ePoliza book and keeps its Id for
    ''' IdCapturaContable on every row. A Nothing result leaves the field unchanged.
    ''' </summary>
    Private Sub obtenIdCapturaDePoliza()
        Try
            Dim varInfo As New CLS_PolicyConfigInfo
            Dim varBAL As New CLS_PolizaBAL("ePoliza")
            varInfo = varBAL.GetCapturaPolizaCxC_CxP("PolizaCxC")
            If varInfo IsNot Nothing Then
                idCaptura_PolizaCxC = varInfo.Id
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string when the voucher date falls in the process period or later, and a
    ''' message otherwise. With a process period of month 6 of a year Y, month 7 of Y passes, month
    ''' 5 of Y fails and month 1 of Y+1 passes. Month 8 of Y-1 fails: its month is larger, but its
    ''' year is smaller.
    ''' </summary>
    Private Function validaMesAnioProceso(FechaPoliza As Date) As String
        Try

            Dim MesProg As Integer = Month(FechaPoliza)
            Dim AnioProg As Integer = Year(FechaPoliza)
            If MesProg <> MesProceso Or AnioProg <> AnioProceso Then
                If (MesProg > MesProceso And AnioProg >= AnioProceso) Or AnioProg > AnioProceso Then
                    Return ""
                Else
                    Return "Fecha de Póliza no debe ser Anterior al Periodo Mes y Anio Proceso del Sistema ( Mes: " + MesProceso.ToString + " y Anio: " + AnioProceso.ToString + " )."
                End If
            Else
                Return ""
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Finds the folio book for an invoice series. It reads the header table of book eFact_Folios
    ''' and returns BookId from the first row whose Series matches with OperationType 1 and Active
    ''' 1. It returns 0 when the book or a matching row is missing.
    ''' </summary>
    Private Function obtenBookIdPreFactura(serieFactura As Object) As Integer
        Try
            Dim bookinfo As CLS_BookInfo
            bookinfo = New CLS_Book().GetBook("eFact_Folios")
            If bookinfo Is Nothing Then
                Return 0
            End If
            Dim dtfolios As DataTable = Nothing
            dtfolios = SqlHelper.ExecuteDatatable("SELECT BookId FROM " + bookinfo.HeaderTableName + " WHERE Series='" & Replace(CStr(serieFactura), "'", "''") & "'" + " AND OperationType=1 AND Active = 1 AND num_doc > 0", CONFIG.SystemConnectionString)
            If dtfolios IsNot Nothing AndAlso dtfolios.Rows.Count > 0 Then
                Dim colFolioActual As Integer = 0
                ' Column index 0 selects BookId, the only column queried; the same variable then
                ' holds the result.
                colFolioActual = dtfolios.Rows(0)(colFolioActual)
                Return colFolioActual
            Else
                Return 0
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class

End Namespace
