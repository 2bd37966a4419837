' Posts customer-receivable payments as journal rows in the ePoliza book, adding every row to one
' CLS_BookDataset and persisting them with a single Update. ContabilizaPagoCxC_ALDEVIA checks the
' posting date against the process month and year and draws a folio. It then adds one bank line
' and, for each invoice, a customer line plus a pending-collection line and an income line per
' product, prorated by the share being paid; it finally hands the invoice to
' ContabilizaPFCxC_ALDEVIAPOLIZA_AUX for a second set of lines under their own folio.
' ContabilizaPagoCxC posts one invoice with a bank line, a customer line and two optional IVA
' lines. The Inserta helpers read nextFolio, fechaPoliza_, MesProceso, AnioProceso and
' idCaptura_PolizaCxC from the instance, and obtenInfoFACTURA and ObtenInfo_eProductCOPA refill
' the public underscore fields, so each must run before the rows that depend on it are built.
#Region " Imports "
Imports System
Imports Microsoft.VisualBasic
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_GeneralBpro
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf
Imports System.Data.SqlClient
#End Region

Namespace BusinessLayer
    ''' <summary>
    ''' Contabiliza el Pago de una Factura en CxC (al CLIENTE)
    ''' </summary>
    Public Class CLS_ContabilizaPagoCxC_ALDEVIAbal

#Region " Miembros "

        ''' <summary>
        ''' Filled by the constructor and handed to the BAL objects; the SqlHelper lookups below use
        ''' GLOBAL.CONFIG.SystemConnectionString directly rather than this value.
        ''' </summary>
        Dim m_ConnectionString As String
        ''' <summary>
        ''' Passed to obtenSiguienteFolioPoliza for the payment folio in ContabilizaPagoCxC_ALDEVIA;
        ''' the rows themselves are stamped with idCaptura_PolizaCxC instead. It stays 0 unless a
        ''' caller sets the property.
        ''' </summary>
        Dim m_idCapturaContable As Integer
        ''' <summary>
        ''' Shared target of every Inserta helper. The posting methods create it empty, while
        ''' ContabilizaPFCxC_ALDEVIAPOLIZA_AUX replaces it with the dataset the caller passes in, so
        ''' rows land wherever this points at the moment of the call.
        ''' </summary>
        Dim ePoliza_Dataset As CLS_BookDataset
        ''' <summary>
        ''' Set by obtenIdCapturaDePoliza and written to IdCapturaContable on each row; it also
        ''' selects the folio series for the auxiliary entries. It keeps its previous value,
        ''' initially 0, when no configuration is found.
        ''' </summary>
        Dim idCaptura_PolizaCxC As Integer = 0
        ''' <summary>
        ''' Folio written into FolioPoliza on every row added; the posting methods and the auxiliary
        ''' method both reassign it, so its value at the moment an Inserta helper runs decides the
        ''' row's folio.
        ''' </summary>
        Dim nextFolio As Integer = 0
        ''' <summary>
        ''' The process month and year start as the current month and year, but
        ''' cargaVariableGlobales overwrites both from project variables before any validation or
        ''' row building.
        ''' </summary>
        Dim MesProceso As Integer = Now.Month
        Dim AnioProceso As Integer = Now.Year
        ''' <summary>
        ''' Keys for the project-variable lookup in cargaVariableGlobales; both the section and the
        ''' program are "Polizas".
        ''' </summary>
        Private Const ProgramName As String = "Polizas"
        Private Const SectionName As String = "Polizas"
        'NUEVOS
        Private fechaPoliza_ As DateTime
        ''' <summary>
        ''' Per-invoice values written by obtenInfoFACTURA, which clears them first, so they always
        ''' describe the most recently looked-up invoice and are blank or 0 when that lookup finds
        ''' no header row.
        ''' </summary>
        Public _DepartamentoFactura As String = ""
        Public _ServicioFactura As String = ""
        ''' <summary>
        ''' Product values written by ObtenInfo_eProductCOPA, which clears them before its query, so
        ''' an unknown product leaves them empty and the callers fall back to the series mapping.
        ''' </summary>
        Public _CveCtaContableIngresos As String = ""
        Public _CveDepartamentoIngresos As String = ""
        ''' <summary>
        ''' The invoice total from the folio header; the posting loops divide the amount being paid
        ''' by it to get the fraction applied to each product amount.
        ''' </summary>
        Public _TotalAPagar As Double = 0
#End Region
#Region " Propiedades "
        Public Property ConnectionString() As String
            Get
                Return m_ConnectionString
            End Get
            Set(ByVal Value As String)
                m_ConnectionString = Value
            End Set
        End Property

        ''' <summary>
        ''' Capture id used only when drawing the payment folio in ContabilizaPagoCxC_ALDEVIA;
        ''' callers set it before posting, otherwise 0 is passed.
        ''' </summary>
        Public Property idCapturaContable() As Integer
            Get
                Return m_idCapturaContable
            End Get
            Set(ByVal Value As Integer)
                m_idCapturaContable = Value
            End Set
        End Property

#End Region

#Region " Constructores "
        ''' <summary>
        ''' Copies the system connection string only when GLOBAL.CONFIG exists and its string is
        ''' non-empty; otherwise ConnectionString stays Nothing until a caller assigns it.
        ''' </summary>
        Public Sub New()
            If Not GLOBAL.CONFIG Is Nothing Then
                If Not String.IsNullOrEmpty(GLOBAL.CONFIG.SystemConnectionString) Then
                    Me.ConnectionString = GLOBAL.CONFIG.SystemConnectionString.ToString
                End If
            End If
        End Sub

        ''' <summary>
        ''' Loads the process month and year from two numeric project variables. Any failure,
        ''' including a missing variable, propagates to the caller, so the posting methods abort
        ''' before building rows.
        ''' </summary>
        Private Sub cargaVariableGlobales()
            Try
                Dim vBal As New CLS_ProjectVariableBAL
                vBal.ConnectionString = Me.ConnectionString
                Dim vInfo As CLS_ProjectVariableInfo
                vInfo = vBal.GetProjectVariable(SectionName, ProgramName, "MesProceso")
                ' CInt turns the stored numeric value into the month; the year is read the same
                ' way just below.
                MesProceso = CInt(vInfo.NumeroValue)
                vInfo = vBal.GetProjectVariable(SectionName, ProgramName, "AnioProceso")
                AnioProceso = CInt(vInfo.NumeroValue)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Returns the ePoliza rows of one customer account whose pending balance, as computed by
        ''' the database function, lies outside the range from -1 to 1. For example balances of 0.50
        ''' and -0.80 are dropped while 1.01 and -3 are kept.
        ''' </summary>
        Public Function GetFacturasPorCobrar_NoSaldadas(ByVal cxcCuentaCliente As String) As DataTable
            Try
                Dim sSQL As String
                ' numReferencia joins series and number: series "PS" with number 1234 gives
                ' "PS1234", with ltrim removing the padding that str adds. FechaDcto shows the
                ' document date for charge rows and the posting date otherwise, in style 106 (day,
                ' month abbreviation, year).
                sSQL = "SELECT isnull(ltrim(SerieReferencia),'') + ltrim(str(numReferencia)) as numReferencia, Cargo, Credito," &
                       " CASE WHEN Cargo > 0 THEN convert(varchar,FechaDocumento,106) ELSE convert(varchar,FechaPoliza,106) END AS FechaDcto," &
                       " ReferenciaMovto, CveCtaContable, NumPoliza, FechaDocumento," &
                       " DBO.FNT_SEMAFOROSALDOCXCFACTURA(CVECTACONTABLE, NumReferencia) AS SALDO_PENDIENTE"
                sSQL += " FROM ePoliza"
                ' SqlTexto doubles single quotes so the account key stays inside the string
                ' literal.
                sSQL += " WHERE(CveCtaContable = '" & SqlTexto(cxcCuentaCliente) & "')"
                ' Like every query here, only rows whose num_Doc is greater than zero are
                ' considered.
                sSQL += " And num_Doc > 0"
                ' The order applies to the concatenated text column, so "PS10" sorts before "PS9".
                sSQL += " Order by numReferencia"

                Dim dtX As DataTable = SqlHelper.ExecuteDatatable(sSQL, GLOBAL.CONFIG.SystemConnectionString)
                ' Clone copies only the columns, so the result keeps the full schema even when no
                ' row qualifies.
                Dim dtP As DataTable = dtX.Clone()
                ' The balance filter runs in memory on the returned rows, sorted again by the text
                ' numReferencia.
                Dim SALDO_PENDIENTEs() As DataRow = dtX.Select("SALDO_PENDIENTE > 1 OR SALDO_PENDIENTE < -1", "numReferencia")
                ' DataTable.Select returns an empty array rather than Nothing when nothing
                ' matches, so this branch just skips the copy.
                If SALDO_PENDIENTEs IsNot Nothing AndAlso SALDO_PENDIENTEs.Count > 0 Then
                    For Each SALDO_PENDIENTEVacio As DataRow In SALDO_PENDIENTEs
                        dtP.ImportRow(SALDO_PENDIENTEVacio)
                    Next
                End If

                ' Always a table, possibly without rows; callers never receive Nothing from this
                ' method.
                Return dtP

            Catch ex As Exception
                Throw ex
            End Try
        End Function

#Region "Contabiliza Pago de FACTURA en CxC - AL CLIENTE"
        ''' <summary>
        ''' Posts one payment covering the invoices in eFacturasPagar_DataSet.HeaderTable, whose
        ''' rows need NumReferencia, SerieReferencia, Credito, UUIDxml and CveCtaContable. Row 0
        ''' supplies the bank line's reference, and every customer, pending and income line carries
        ''' that first invoice number as NumPoliza. It returns the folio left in nextFolio after the
        ''' loop.
        ''' </summary>
        Public Function ContabilizaPagoCxC_ALDEVIA(ByVal CveCtaCliente As String,
                                             ByVal MontoPagoTotal As Double,
                                             ByVal CveCtaBanco As String,
                                             ByVal FechaPoliza As DateTime,
                                             ByVal eFacturasPagar_DataSet As CLS_BookDataset,
                                             Optional ByVal EsCancelacion As Boolean = False) As Integer
            Try
                ' The capture id and process period must be loaded before validation, because
                ' validaMesAnioProceso compares against MesProceso and AnioProceso; skipping this
                ' would compare against the constructor defaults.
                obtenIdCapturaDePoliza()
                cargaVariableGlobales()

                ' An empty string means the date is in the process period; any other text becomes
                ' the exception message, e.g. a posting date in month 5 while the process month is
                ' 4.
                Dim isMesAnioValido As String = validaMesAnioProceso(FechaPoliza)
                If isMesAnioValido <> "" Then
                    Throw New Exception(isMesAnioValido)
                End If
                'NUEVO
                Me.fechaPoliza_ = FechaPoliza

                ' Obtenemos configGeneral
                Dim RowGL As CLS_GeneralConfigInfo
                Dim configGeneralBAL As CLS_ConfigGralBAL = New CLS_ConfigGralBAL
                configGeneralBAL.ConnectionString = Me.ConnectionString
                RowGL = configGeneralBAL.GetEntityObject

                ' A fresh empty dataset is built on each call; the filter "1 > 2" matches no row,
                ' so only the rows added below are written by the final Update.
                ePoliza_Dataset = New CLS_BookDataset("ePoliza", "1 > 2", , Me.ConnectionString)
                Dim importaPolizaBAL As New CLS_ImportaPolizaBAL
                importaPolizaBAL.ConnectionString = Me.ConnectionString


                ' The folio is drawn for the year and month of FechaPoliza, which after validation
                ' equal the process period, under the caller-supplied idCapturaContable.
                nextFolio = importaPolizaBAL.obtenSiguienteFolioPoliza(Year(FechaPoliza), Month(FechaPoliza), idCapturaContable)

                ' A zero folio is treated as failure; nothing has been added to the dataset yet,
                ' so aborting here leaves no partial entry.
                If nextFolio = 0 Then
                    Throw New Exception("No se pudo obtener siguiente Folio de Póliza a utilizar")
                End If


                'Recupera la info del eFact_Folio y valida datos de DEPARTAMENTO Y SERVICIO UTILIZADO EN:
                ' ENCABEZADO DE POLIZA - CUENTA CLIENTE
                Dim NumeroFactura As Integer = eFacturasPagar_DataSet.HeaderTable.Rows(0)("NumReferencia")
                ' Row 0 must exist; an empty header table fails when reading its number, before
                ' any row is built.
                Dim SerieFactura As String = eFacturasPagar_DataSet.HeaderTable.Rows(0)("SerieReferencia").ToString.Trim
                ' Called for its side effects: it sets _DepartamentoFactura, _ServicioFactura and
                ' _TotalAPagar for the bank line; the returned detail table is not needed here.
                obtenInfoFACTURA(SerieFactura, NumeroFactura)

                ' Department resolution order: the invoice's operational department mapped through
                ' dbENC217, then the fixed per-series fallback, and finally "50" inside the
                ' Inserta helper when the result is still exactly empty.
                Dim CveDeptCxC As String = ObtenDeptoContableCOPA(Me._DepartamentoFactura) ' DATOS ENCABEZADO - CLIENTE
                If CveDeptCxC.ToString.Trim = "" Then
                    CveDeptCxC = ObtenDeptoVacioCOPA(SerieFactura)
                End If
                Dim ConceptoServicio_Aldevia As String = Me._ServicioFactura
                ' A service of "." is treated the same as a blank one and replaced by the
                ' per-series fallback.
                If ConceptoServicio_Aldevia.ToString.Trim = "" Or ConceptoServicio_Aldevia.ToString.Trim = "." Then
                    ConceptoServicio_Aldevia = ObtenServicioVacioCOPA(SerieFactura)
                End If

                'AQUI - - 1ER MOVIMIENTO
                ' - -ABONO - - AL - - BANCO
                ' - -Datos del Encabezado - - -  SOLO 1 RENGLON
                InsertaPagoFacturaCxC_CargoBANCO(CveCtaBanco, MontoPagoTotal, NumeroFactura,
                                                 SerieFactura, CveDeptCxC, ConceptoServicio_Aldevia, EsCancelacion)


                'AQUI - -2DO MOVIMIENTO
                ' - - CARGO - - - -AL - CLIENTE
                '- - Datos del Detalle : toma info de la factura con Dataset eFacturasPagar_DataSet
                Dim folioPago As Integer = nextFolio
                ' Snapshots of the payment folio and date used by the bank line, taken before the
                ' loop so every invoice's customer and product lines can be stamped with the same
                ' values.
                Dim fechaPago As DateTime = fechaPoliza_
                ' Each header row is one invoice being paid; the rows are read late-bound by
                ' column name, so a missing column fails at run time for that invoice.
                For Each row2 As Object In eFacturasPagar_DataSet.HeaderTable.Rows
                    nextFolio = folioPago
                    fechaPoliza_ = fechaPago
                    ' The invoice number is converted implicitly to Integer, so a DBNull
                    ' NumReferencia throws and aborts the whole payment before Update.
                    Dim NumeroFactura2 As Integer = row2("NumReferencia")
                    'aldevia
                    Dim Saldo As Double = row2("Credito")     '-- DE ESTA MANERA LO TOMA EL SP DE LA DIRECTA IMPORTADOR
                    ' The trimmed series is what the fallback mappings and the folio lookups
                    ' compare against.
                    Dim SerieFactura2 As String = row2("SerieReferencia").ToString.Trim

                    'NUEVO PROCESO 
                    'Aqui obtiene datos (depto y servicio) por cada factura para integrara en el insert(EncPoliza Cxc)
                    obtenInfoFACTURA(SerieFactura2, NumeroFactura2)

                    ' Department and service are resolved again for each invoice, so the customer
                    ' line of each invoice gets its own values rather than those of the first
                    ' invoice.
                    CveDeptCxC = ObtenDeptoContableCOPA(Me._DepartamentoFactura) ' DATOS ENCABEZADO - CLIENTE
                    If CveDeptCxC.ToString.Trim = "" Then
                        CveDeptCxC = ObtenDeptoVacioCOPA(SerieFactura2)
                    End If
                    ConceptoServicio_Aldevia = Me._ServicioFactura
                    If ConceptoServicio_Aldevia.ToString.Trim = "" Or ConceptoServicio_Aldevia.ToString.Trim = "." Then
                        ConceptoServicio_Aldevia = ObtenServicioVacioCOPA(SerieFactura2)
                    End If

                    ' Adds the customer line for this invoice with its Credito as the amount;
                    ' NumReferencia is this invoice, while NumPoliza is the first invoice of the
                    ' payment.
                    InsertaPagoFacturaCxC_CreditoCLIENTE(row2(("UUIDxml")), row2("CveCtaContable").ToString.Trim, NumeroFactura2,
                                                         Saldo, NumeroFactura, SerieFactura2, CveDeptCxC, ConceptoServicio_Aldevia, EsCancelacion)

                    'aldevia
                    ' Obtenemos Cuenta de almacenado en Book de Config
                    Dim ctaFacturasPendientesDeCobro As String = ObtenCtaFctPendCobroCOPA()

                    'Se recupera la base opara poder afectar a las demas cuentas
                    Dim dt_eFactDet As DataTable = Me.obtenInfoFACTURA(SerieFactura2, NumeroFactura2)
                    ' obtenInfoFACTURA is called again to get the product rows, and it refreshes
                    ' _TotalAPagar for this invoice. Nothing means no sales folio book matched the
                    ' series; an empty table means no header or no products, and both lead to the
                    ' exception in the Else branch.
                    If Not dt_eFactDet Is Nothing AndAlso dt_eFactDet.Rows.Count > 0 Then
                        Dim _factorPorcenPagoDeFactura As Double
                        ' The fraction of the invoice being paid: a Credito of 500 against a
                        ' TotalAPagar of 2000 gives 0.25, so a product with Importe 800 posts 200
                        ' on each of the next two lines.
                        _factorPorcenPagoDeFactura = Saldo / _TotalAPagar
                        'AQUI --3ER MOVIMIENTO DE OPERACION FACTURAS PDTES DE COBRO
                        'PRIMERO SE AFECTA LA CUENTA DE FACTURAS PENDIENTES CON LA CANTIDAD DE LA INFORMACION DE PAGO
                        For Each row3 As Object In dt_eFactDet.Rows
                            ' A DBNull Importe counts as 0; otherwise the product amount is scaled
                            ' by the fraction and kept as Decimal without rounding.
                            Dim ImporteTemp1 As Decimal = If(IsDBNull(row3("Importe")), 0, row3("Importe") * _factorPorcenPagoDeFactura)
                            Dim ClaveProducto As String = row3("ClaveProducto").ToString.Trim
                            ' Refreshes _CveCtaContableIngresos for this product; an unknown
                            ' product leaves it empty so the series fallback applies.
                            Call ObtenInfo_eProductCOPA(ClaveProducto)

                            ' On product lines the service concept is the product key itself, not
                            ' the invoice's service.
                            ConceptoServicio_Aldevia = ClaveProducto
                            'aldevia
                            CveDeptCxC = Me.ObtenDepartamento_eProductCOPA(ClaveProducto)  '-- DATOS DEL DETALLE
                            Dim ctaIngresosCuota As String = Me._CveCtaContableIngresos

                            If CveDeptCxC.ToString.Trim = "" Then
                                CveDeptCxC = ObtenDeptoVacioCOPA(SerieFactura2)
                            End If
                            If ConceptoServicio_Aldevia.ToString.Trim = "" Or ConceptoServicio_Aldevia.ToString.Trim = "." Then
                                ConceptoServicio_Aldevia = ObtenServicioVacioCOPA(SerieFactura2)
                            End If
                            ' The income account falls back to the fixed per-series account when
                            ' the product has none.
                            If ctaIngresosCuota.ToString.Trim = "" Then
                                ctaIngresosCuota = ObtenCtaIngresosVacioCOPA(SerieFactura2)
                            End If

                            ' No Estatus is passed, so the helper uses its default branch:
                            ' CveBusqueda "PAGO" and the amount as a Cargo, or as a Credito for
                            ' cancellations and negative amounts.
                            InsertaPagoFacturaCxC_CargoFACTURASPDTESCOBRO(ctaFacturasPendientesDeCobro, NumeroFactura2,
                                                  CDbl(ImporteTemp1), NumeroFactura, SerieFactura2, CveDeptCxC, ConceptoServicio_Aldevia, EsCancelacion)

                            ' CUARTO MOVIMIENTO
                            ' - CREDITO - INGRESOS XCUOTAS - NO DEBERIA DE IMPACTAR ENCABEZADO

                            If ctaIngresosCuota.ToString.Trim = "" Then
                                ctaIngresosCuota = ObtenCtaIngresosVacioCOPA(SerieFactura2)
                            End If

                            ' The matching income line puts the same amount on the opposite
                            ' column, so each product adds one balanced debit and credit pair.
                            InsertaPagoFacturaCxC_CreditoINGRESOCUOTAS(ctaIngresosCuota, NumeroFactura2, CDbl(ImporteTemp1),
                                                NumeroFactura, SerieFactura2, CveDeptCxC, ConceptoServicio_Aldevia, EsCancelacion)

                        Next
                        'FIN DEL ForEach (Detalle del Des-Glose) - - - -- - - - -- - - - -- - - - -- - - - -- - - - -- - - - -- - - - -- - - - -- - - - -

                        '   OBTIENE SIGUIENTE FOLIO DE POLIZA DE APARTADO DE BOOK EA NO SE PUEDE USAR EL MISMO FOLIO
                        Dim _nextFolioPxP As Integer = 0
                        ' A separate folio is drawn for the auxiliary entries under
                        ' idCaptura_PolizaCxC; fechaPoliza_ still holds the payment date at this
                        ' point, so it is drawn for the payment period.
                        _nextFolioPxP = importaPolizaBAL.obtenSiguienteFolioPoliza(Year(fechaPoliza_), Month(fechaPoliza_), idCaptura_PolizaCxC)

                        ' The auxiliary rows go into the same ePoliza_Dataset, so the single
                        ' Update after the loop writes the payment lines and every auxiliary entry
                        ' together. The call also assigns Me.nextFolio and Me.fechaPoliza_ (to
                        ' Now). Both are reset to the payment values at the start of each pass,
                        ' so only the folio returned at the end carries the value set here.
                        Me.ContabilizaPFCxC_ALDEVIAPOLIZA_AUX(ePoliza_Dataset, Now(), _nextFolioPxP, row2, "P", EsCancelacion)
                    Else
                        ' Thrown when the invoice has no product rows. All rows so far exist only
                        ' in memory, and Update has not run, so the whole payment is discarded.
                        Throw New Exception("Factura no tiene productos")
                    End If

                Next
                'FIN DEL ForEach (Encabezado de la Poliza) - - - -- - - - -- - - - -- - - - -- - - - -- - - - -- - - - -- - - - -- - - - -- - - - -

                ePoliza_Dataset.Update()
                ' This is whatever nextFolio holds after the loop. Each pass through
                ' ContabilizaPFCxC_ALDEVIAPOLIZA_AUX reassigns it, so with one or more invoices
                ' it is the last folio drawn there.
                Return nextFolio
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Adds a pending-collection line and an income line per product for one invoice row into
        ''' the caller's dataset, tagged by Estatus ("F", "P", "C" or blank), under the folio and
        ''' date passed in. It never calls Update, so the caller persists the rows, and it does not
        ''' check the posting period.
        ''' </summary>
        Public Sub ContabilizaPFCxC_ALDEVIAPOLIZA_AUX(ByVal ePoliza_DatasetPxP As CLS_BookDataset,
                                             ByVal FechaPoliza As DateTime,
                                             ByVal nextFolioPxP As Integer,
                                             ByVal rowFactura As DataRow, ByVal Estatus As String, ByVal EsCancelacion As Boolean, Optional frmGenPoliza As Boolean = False)
            Try
                ' From here on the instance's dataset is the caller's object, so the Inserta
                ' helpers append straight into it.
                Me.ePoliza_Dataset = ePoliza_DatasetPxP
                Me.nextFolio = nextFolioPxP
                ' The capture id and process period are reloaded because every row is stamped with
                ' them.
                obtenIdCapturaDePoliza()
                cargaVariableGlobales()

                Me.fechaPoliza_ = FechaPoliza

                ' Obtenemos configGeneral
                Dim RowGL As CLS_GeneralConfigInfo
                Dim configGeneralBAL As CLS_ConfigGralBAL = New CLS_ConfigGralBAL
                configGeneralBAL.ConnectionString = Me.ConnectionString
                RowGL = configGeneralBAL.GetEntityObject


                'Recupera la info del eFact_Folio y valida datos de DEPARTAMENTO Y SERVICIO UTILIZADO EN:
                ' ENCABEZADO DE POLIZA - CUENTA CLIENTE
                Dim NumeroFactura As Integer
                ' When rowFactura is Nothing the series stays empty and the number stays 0, and
                ' those are what reach the invoice lookup.
                Dim SerieFactura As String = String.Empty
                Dim SaldoFactura As Double = 0

                'aldevia
                Dim ReceptorName As String = String.Empty

                If Not rowFactura Is Nothing Then
                    ' Accepts rows from different tables: the series is taken from FolioSeries,
                    ' then FolioSerie, then SerieReferencia, whichever column exists and is not
                    ' null, else "". A payment row from ContabilizaPagoCxC_ALDEVIA supplies
                    ' SerieReferencia.
                    SerieFactura = CStr(If(rowFactura.Table.Columns.Contains("FolioSeries") AndAlso Not IsDBNull(rowFactura.Item("FolioSeries")), rowFactura.Item("FolioSeries"),
                                    If(rowFactura.Table.Columns.Contains("FolioSerie") AndAlso Not IsDBNull(rowFactura.Item("FolioSerie")), rowFactura.Item("FolioSerie"),
                                    If(rowFactura.Table.Columns.Contains("SerieReferencia") AndAlso Not IsDBNull(rowFactura.Item("SerieReferencia")), rowFactura.Item("SerieReferencia"), ""))))
                    ' The number comes from FolioNumber, then NumReferencia; when neither is
                    ' usable the fallback is "", and CInt of "" throws InvalidCastException.
                    NumeroFactura = CInt(If(rowFactura.Table.Columns.Contains("FolioNumber") AndAlso Not IsDBNull(rowFactura.Item("FolioNumber")), rowFactura.Item("FolioNumber"),
                                            If(rowFactura.Table.Columns.Contains("NumReferencia") AndAlso Not IsDBNull(rowFactura.Item("NumReferencia")), rowFactura.Item("NumReferencia"), "")))

                    ' The balance is taken from Saldo, then TotalAPagar. Otherwise it is Cargo
                    ' when not null, else Credito, else Abono. When TotalAPagar is used, the factor
                    ' computed below is 1, so full product amounts are posted.
                    SaldoFactura = CDbl(If(rowFactura.Table.Columns.Contains("Saldo") AndAlso Not IsDBNull(rowFactura.Item("Saldo")), rowFactura.Item("Saldo"),
                                           If(rowFactura.Table.Columns.Contains("TotalAPagar") AndAlso Not IsDBNull(rowFactura.Item("TotalAPagar")), rowFactura.Item("TotalAPagar"),
                                           If(rowFactura.Table.Columns.Contains("Cargo") OrElse rowFactura.Table.Columns.Contains("Abono"), If(rowFactura.Table.Columns.Contains("Cargo") AndAlso Not IsDBNull(rowFactura.Item("Cargo")), rowFactura.Item("Cargo"),
                                           If(rowFactura.Table.Columns.Contains("Credito") AndAlso Not IsDBNull(rowFactura.Item("Credito")), rowFactura.Item("Credito"), If(rowFactura.Table.Columns.Contains("Abono"), rowFactura.Item("Abono"), ""))), ""))))

                    ' The name used only in the line descriptions comes from ReceptorName, then
                    ' ReferPoliza, then NombreComercial, else it is empty.
                    ReceptorName = CStr(If(rowFactura.Table.Columns.Contains("ReceptorName") AndAlso Not IsDBNull(rowFactura.Item("ReceptorName")), rowFactura.Item("ReceptorName"),
                                      If(rowFactura.Table.Columns.Contains("ReferPoliza") AndAlso Not IsDBNull(rowFactura.Item("ReferPoliza")), rowFactura.Item("ReferPoliza"),
                                      If(rowFactura.Table.Columns.Contains("NombreComercial") AndAlso Not IsDBNull(rowFactura.Item("NombreComercial")), If(rowFactura.Table.Columns.Contains("NombreComercial") AndAlso Not IsDBNull(rowFactura.Item("NombreComercial")), rowFactura.Item("NombreComercial"), rowFactura.Item("RazonSocial")), ""))))
                End If

                ' Fills _TotalAPagar and the invoice department and service for this invoice; the
                ' prorating below depends on that total.
                obtenInfoFACTURA(SerieFactura, NumeroFactura)
                Dim CveDeptCxC As String = ObtenDeptoContableCOPA(Me._DepartamentoFactura) ' DATOS ENCABEZADO - CLIENTE

                If CveDeptCxC.ToString.Trim = "" Then
                    CveDeptCxC = ObtenDeptoVacioCOPA(SerieFactura)
                End If
                Dim ConceptoServicio_Aldevia As String = Me._ServicioFactura
                If ConceptoServicio_Aldevia.ToString.Trim = "" Or ConceptoServicio_Aldevia.ToString.Trim = "." Then
                    ConceptoServicio_Aldevia = ObtenServicioVacioCOPA(SerieFactura)
                End If
                ' Saldo is the amount this auxiliary entry prorates across the invoice's products.
                Dim Saldo As Double = SaldoFactura
                'aldevia

                obtenInfoFACTURA(SerieFactura, NumeroFactura)
                CveDeptCxC = ObtenDeptoContableCOPA(Me._DepartamentoFactura) ' DATOS ENCABEZADO - CLIENTE

                If CveDeptCxC.ToString.Trim = "" Then
                    CveDeptCxC = ObtenDeptoVacioCOPA(SerieFactura)
                End If
                ConceptoServicio_Aldevia = Me._ServicioFactura
                If ConceptoServicio_Aldevia.ToString.Trim = "" Or ConceptoServicio_Aldevia.ToString.Trim = "." Then
                    ConceptoServicio_Aldevia = ObtenServicioVacioCOPA(SerieFactura)
                End If

                ' Obtenemos Cuenta de almacenado en Book de Config
                Dim ctaFacturasPendientesDeCobro As String = ObtenCtaFctPendCobroCOPA()

                'Se recupera la base opara poder afectar a las demas cuentas
                Dim dt_eFactDet As DataTable = Me.obtenInfoFACTURA(SerieFactura, NumeroFactura)
                ' Nothing or no product rows leads to the exception below, as in the payment
                ' method.
                If Not dt_eFactDet Is Nothing AndAlso dt_eFactDet.Rows.Count > 0 Then
                    Dim _factorPorcenPagoDeFactura As Double
                    ' With Saldo 300 and a total of 1200 the fraction is 0.25, so a product
                    ' Importe of 400 posts 100 on each of the two lines.
                    _factorPorcenPagoDeFactura = Saldo / _TotalAPagar
                    'AQUI --3ER MOVIMIENTO DE OPERACION FACTURAS PDTES DE COBRO
                    'PRIMERO SE AFECTA LA CUENTA DE FACTURAS PENDIENTES CON LA CANTIDAD DE LA INFORMACION DE PAGO
                    For Each row3 As Object In dt_eFactDet.Rows
                        Dim ImporteTemp1 As Decimal = If(IsDBNull(row3("Importe")), 0, row3("Importe") * _factorPorcenPagoDeFactura)
                        Dim ClaveProducto As String = row3("ClaveProducto").ToString.Trim
                        ' Loads the product's income account, which is empty when the product key
                        ' is not in eProduct.
                        Call ObtenInfo_eProductCOPA(ClaveProducto)

                        ConceptoServicio_Aldevia = ClaveProducto
                        'aldevia
                        CveDeptCxC = Me.ObtenDepartamento_eProductCOPA(ClaveProducto)  '-- DATOS DEL DETALLE
                        Dim ctaIngresosCuota As String = Me._CveCtaContableIngresos
                        If CveDeptCxC.ToString.Trim = "" Then
                            CveDeptCxC = ObtenDeptoVacioCOPA(SerieFactura)
                        End If
                        If ConceptoServicio_Aldevia.ToString.Trim = "" Or ConceptoServicio_Aldevia.ToString.Trim = "." Then
                            ConceptoServicio_Aldevia = ObtenServicioVacioCOPA(SerieFactura)
                        End If
                        If ctaIngresosCuota.ToString.Trim = "" Then
                            ctaIngresosCuota = ObtenCtaIngresosVacioCOPA(SerieFactura)
                        End If

                        'aldevia
                        InsertaPagoFacturaCxC_CargoFACTURASPDTESCOBRO(ctaFacturasPendientesDeCobro, NumeroFactura, CDbl(ImporteTemp1),
                                                  NumeroFactura, SerieFactura, CveDeptCxC, ConceptoServicio_Aldevia, EsCancelacion, Estatus, ReceptorName, frmGenPoliza)

                        ' CUARTO MOVIMIENTO
                        ' - CREDITO - INGRESOS XCUOTAS - NO DEBERIA DE IMPACTAR ENCABEZADO
                        If ctaIngresosCuota.ToString.Trim = "" Then
                            ctaIngresosCuota = ObtenCtaIngresosVacioCOPA(SerieFactura)
                        End If
                        ' Estatus is passed here, so both helpers use their auxiliary branch: for
                        ' "P" the Cargo and Credito columns are swapped relative to the payment
                        ' lines, so the pending account is credited and income debited.
                        ' frmGenPoliza makes NumPoliza 0 on both rows.
                        InsertaPagoFacturaCxC_CreditoINGRESOCUOTAS(ctaIngresosCuota, NumeroFactura, CDbl(ImporteTemp1),
                                            NumeroFactura, SerieFactura, CveDeptCxC, ConceptoServicio_Aldevia, EsCancelacion, Estatus, ReceptorName, frmGenPoliza)
                    Next
                    ' FIN DEL ForEach (Detalle del Des-Glose) - - - -- - - - -- - - - -- - - - -- - - - -- - - - -- - - - -- - - - -- - - - -- - - - -

                Else
                    ' Thrown before any row is added for this invoice.
                    Throw New Exception("Factura no tiene productos")
                End If

            Catch ex As Exception
                ' Rows added for earlier products stay in the caller's dataset when a later step
                ' throws, because this method does not remove them.
                Throw ex
            End Try


        End Sub
#End Region

        ''' <summary>
        ''' Contabiliza el Pago de una Factura en CxC (al CLIENTE)
        ''' </summary>
        Public Function ContabilizaPagoCxC(ByVal UUID As String,
                                             ByVal CveCtaCliente As String,
                                             ByVal NumFactura As Integer,
                                             ByVal CveCtaBanco As String,
                                             ByVal CantidadAbonar As Double,
                                             ByVal CantidadIvaTrasladado As Double,
                                             ByVal FechaPoliza As DateTime) As Integer
            Try
                ' Same order as the multi-invoice method: the capture id and process period must
                ' be loaded before the date is validated.
                obtenIdCapturaDePoliza()
                cargaVariableGlobales()
                ' An empty result means the posting date falls in the process month and year.
                Dim isMesAnioValido As String = validaMesAnioProceso(FechaPoliza)
                If isMesAnioValido <> "" Then
                    Throw New Exception(isMesAnioValido)
                End If
                Me.fechaPoliza_ = FechaPoliza
                ' Obtenemos configGeneral
                Dim RowGL As CLS_GeneralConfigInfo
                Dim configGeneralBAL As CLS_ConfigGralBAL = New CLS_ConfigGralBAL
                configGeneralBAL.ConnectionString = Me.ConnectionString
                RowGL = configGeneralBAL.GetEntityObject

                ' An empty dataset that receives only the two to four rows built below.
                ePoliza_Dataset = New CLS_BookDataset("ePoliza", "1 > 2", , Me.ConnectionString)
                Dim importaPolizaBAL As New CLS_ImportaPolizaBAL
                importaPolizaBAL.ConnectionString = Me.ConnectionString

                ' The folio is drawn from the loaded process year and month with capture id 0, not
                ' from idCapturaContable.
                nextFolio = importaPolizaBAL.obtenSiguienteFolioPoliza(AnioProceso, MesProceso, 0)

                'AQUI - -PRIMER MOVIMIENTO
                ' - - ABONO - - AL - - BANCO
                ' - -Datos del Detalle - - - -- - - - - -- - - - - -- - - - - -- - - - - -- - - - - -- - - - - -- - - - - -- - - - - -- - - - - - - -
                Dim _numReferencia As Integer = NumFactura
                ' Bank line with empty series, department and service, so the helper stamps
                ' department "50". The customer line follows, and the two IVA lines are added only
                ' when AfectaIVAenChequesCxP is "S".
                InsertaPagoFacturaCxC_CargoBANCO(CveCtaBanco, CantidadAbonar, _numReferencia, "", "", "")

                'AQUI --SEGUNDO MOVIMIENTO
                ' - - ABONO - - AL - - CLIENTE
                '- - Datos del Detalle
                InsertaPagoFacturaCxC_CreditoCLIENTE(UUID, CveCtaCliente, NumFactura,
                                                         CantidadAbonar, _numReferencia, "", "", "")

                'obtenemos info de Empresa donde el Book de Config general
                If RowGL.AfectaIVAenChequesCxP = "S" Then

                    'AQUI --TERCER MOVIMIENTO
                    ' - - - CARGO - - - IVA X TRASLADAR - - - - -
                    InsertaPagoFacturaCxC_CargoIVAxTrasladar(CveCtaCliente, NumFactura, CantidadIvaTrasladado,
                                                                 RowGL.CveCtaIva16, _numReferencia)

                    'AQUI --CUARTO MOVIMIENTO
                    ' - - - CREDITO - - - IVA
                    InsertaPagoFacturaCxC_CreditoIVAtrasladado(CveCtaCliente, NumFactura, CantidadIvaTrasladado, RowGL.CveCtaIvaTrasladado16, _numReferencia)
                End If

                ' A single Update writes all the rows; if any helper throws first, nothing from
                ' this call is persisted.
                ePoliza_Dataset.Update()
                ' The folio drawn at the start; nothing in this method reassigns it.
                Return nextFolio
            Catch ex As Exception
                Throw ex
            End Try
        End Function


        ''' <summary>
        ''' AQUI --PRIMER MOVIMIENTO
        ''' ABONO AL BANCO
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_CargoBANCO(ByVal CveCtaBanco As String, ByVal MontoPagoTotal As Double, ByVal NumFacturaEncPol As String,
                                                          ByVal Serie_EncPol As String, ByVal CveDepartamentoContable As String, ByVal CveConceptoServicio As String, Optional ByVal EsCancelacion As Boolean = False) As Boolean

            ' Builds the bank row of a payment and appends it to ePoliza_Dataset.HeaderTable; it
            ' is persisted only when the caller runs Update.
            Try
                ' - - Datos del DETALLE
                Dim row_Ins As DataRow = ePoliza_Dataset.HeaderTable.NewRow
                ' Search keys are "PAGO" for a payment and become "CAN" when the call is a
                ' cancellation.
                row_Ins("CveBusqueda1") = "PAGO" 'ALDEVIA2020
                row_Ins("CveBusqueda2") = "PAGO" ' ALDEVIA2020

                If EsCancelacion Then
                    row_Ins("CveBusqueda1") = "CAN" 'ALDEVIA2020
                    row_Ins("CveBusqueda2") = "CAN" ' ALDEVIA2020
                End If

                row_Ins("Estatus") = "P" 'ALDEVIA2020
                row_Ins("CveCtaContable") = CveCtaBanco
                row_Ins("EstatusDet") = 0
                ' The description ends with series and number, e.g. series "PS" with number "1234"
                ' gives ".../PS1234".
                row_Ins("ReferenciaMovto") = "BANCO PAGO DE CLIENTE CXC FACTURA/" & Serie_EncPol & NumFacturaEncPol
                row_Ins("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaBanco)
                row_Ins("SerieReferencia") = Serie_EncPol ' 'ALDEVIA 2020
                ' Only an exactly empty department is replaced by "50"; a department of spaces is
                ' stored as given.
                row_Ins("CveDepartamento") = IIf(CveDepartamentoContable = "", "50", CveDepartamentoContable) ' 'ALDEVIA 2020

                row_Ins("CopaConceptoSer") = CveConceptoServicio 'ALDEVIA 2020

                row_Ins("FechaPoliza") = fechaPoliza_
                row_Ins("FechaMovto") = Now

                ' The row takes the folio and date held by the instance at the time of the call.
                row_Ins("FolioPoliza") = nextFolio
                row_Ins("NumPoliza") = NumFacturaEncPol ' ALDEVIA 2020
                row_Ins("IdCapturaContable") = idCaptura_PolizaCxC
                row_Ins("NumMovimiento") = 1

                ' Column choice: a cancellation puts the amount as given in Credito; otherwise a
                ' negative amount goes to Credito with its sign removed (-250 gives Credito 250)
                ' and a positive one to Cargo. This is the opposite of the customer line, so the
                ' pair balances.
                If EsCancelacion Then
                    row_Ins("Cargo") = 0
                    row_Ins("Credito") = MontoPagoTotal
                Else
                    If MontoPagoTotal < 0 Then
                        row_Ins("Cargo") = 0
                        row_Ins("Credito") = (MontoPagoTotal * -1)
                    Else
                        row_Ins("Cargo") = MontoPagoTotal
                        row_Ins("Credito") = 0
                    End If
                End If
                ' The bank line references the invoice passed in, which in
                ' ContabilizaPagoCxC_ALDEVIA is the first invoice of the payment.
                row_Ins("NumReferencia") = NumFacturaEncPol ' 'ALDEVIA 2020
                ' The row is stamped with the process period loaded by cargaVariableGlobales, not
                ' the period of FechaPoliza.
                row_Ins("ReferPoliza") = ""
                row_Ins("MesProceso") = MesProceso
                row_Ins("AnioProceso") = AnioProceso

                ' Appended only in memory; the caller's Update writes it.
                ePoliza_Dataset.HeaderTable.Rows.Add(row_Ins)


            Catch ex As Exception
                Throw ex
            End Try

        End Function


        ''' <summary>
        ''' AQUI --SEGUNDO MOVIMIENTO
        ''' ABONO AL CLIENTE
        ''' </summary>
        'aldevia
        Private Function InsertaPagoFacturaCxC_CreditoCLIENTE(ByVal UUIDxml As String, ByVal CveCtaCliente As String, ByVal NumFactura As Integer, ByVal CantidadAbonar As Double, ByVal NumFacturaEncPol As Integer, ByVal SerieFactura As String, ByVal CveDepartamentoContable As String, ByVal CveConceptoServicio As String, Optional ByVal EsCancelacion As Boolean = False) As Boolean

            ' Builds the customer row, mirroring the bank row with the columns reversed: a payment
            ' of 500 gives Credito 500 here against Cargo 500 on the bank row.
            Try
                ' - - Datos del DETALLE
                Dim row_Ins As DataRow = ePoliza_Dataset.HeaderTable.NewRow
                row_Ins("CveBusqueda1") = "PAGO" ' ALDEVIAN2020
                row_Ins("CveBusqueda2") = "PAGO" ' ALDEVIAN2020

                ' A cancellation switches both search keys to "CAN".
                If EsCancelacion Then
                    row_Ins("CveBusqueda1") = "CAN" ' COPARMENX2020
                    row_Ins("CveBusqueda2") = "CAN" ' COPARMENX2020
                End If

                row_Ins("Estatus") = "P" 'ALDEVIA2020
                row_Ins("CveCtaContable") = CveCtaCliente
                row_Ins("EstatusDet") = 0
                ' The description carries series, invoice number and the customer account.
                row_Ins("ReferenciaMovto") = "PAGO DE CLIENTE A FACTURA/" & SerieFactura & NumFactura & " #Cuenta Cliente: " & CveCtaCliente
                row_Ins("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaCliente)
                row_Ins("SerieReferencia") = SerieFactura ' 'ALDEVIA 2020
                ' As on the bank row, only an exactly empty department becomes "50".
                row_Ins("CveDepartamento") = IIf(CveDepartamentoContable = "", "50", CveDepartamentoContable) ' 'ALDEVIA 2020

                row_Ins("CopaConceptoSer") = CveConceptoServicio 'ALDEVIA 2020

                row_Ins("FechaPoliza") = fechaPoliza_
                row_Ins("FechaMovto") = Now
                row_Ins("FolioPoliza") = nextFolio
                row_Ins("NumPoliza") = NumFacturaEncPol ' ALDEVIA 2020
                row_Ins("IdCapturaContable") = idCaptura_PolizaCxC
                row_Ins("NumMovimiento") = 1
                ' Cancellation puts the amount in Cargo; otherwise a negative amount goes to Cargo
                ' with its sign removed and a positive one to Credito.
                If EsCancelacion Then
                    row_Ins("Cargo") = CantidadAbonar
                    row_Ins("Credito") = 0
                Else
                    If CantidadAbonar < 0 Then
                        row_Ins("Cargo") = (CantidadAbonar * -1)
                        row_Ins("Credito") = 0
                    Else
                        row_Ins("Cargo") = 0
                        row_Ins("Credito") = CantidadAbonar
                    End If
                End If
                row_Ins("NumReferencia") = NumFactura
                ' TipoMovimiento is set to "P" on this row, which the bank row leaves unset.
                row_Ins("TipoMovimiento") = "P"
                row_Ins("ReferPoliza") = ""
                row_Ins("MesProceso") = MesProceso
                row_Ins("AnioProceso") = AnioProceso
                ' A Nothing UUID makes ToString throw, so callers must pass a value.
                row_Ins("UUIDxml") = UUIDxml.ToString() 'ALDEVIA2020
                ePoliza_Dataset.HeaderTable.Rows.Add(row_Ins)

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        Private Function InsertaPagoFacturaCxC_CargoFACTURASPDTESCOBRO(ByVal CuentaFacturasPendientesDeCobro As String, ByVal NumFactura As Integer, ByVal CantidadAbonar As Double,
                                             ByVal NumFacturaEncPol As Integer, ByVal SerieFactura As String, ByVal CveDepartamentoContable As String,
                                             ByVal CveConceptoServicio As String, Optional ByVal EsCancelacion As Boolean = False, Optional ByVal Estatus As String = "",
                                             Optional ByVal ReceptorName As String = "", Optional ByVal frmGenPoliza As Boolean = False)
            ' Builds the pending-collection row. A blank Estatus means a payment line; "F", "P"
            ' and "C" mark auxiliary lines, and they change the search keys, the description and
            ' which column receives the amount.
            Try
                ' - - Datos del DETALLE
                Dim row_Ins As DataRow = ePoliza_Dataset.HeaderTable.NewRow
                Dim CveBusqueda As String = String.Empty

                ' Blank gives "PAGO", "F" gives "FAC_AUX" and "P" gives "PAGO_AUX"; any other
                ' value, such as "C", leaves the keys empty.
                If String.IsNullOrWhiteSpace(Estatus) Then
                    CveBusqueda = "PAGO"
                Else
                    Select Case Estatus
                        Case "F"
                            CveBusqueda = "FAC_AUX"
                        Case "P"
                            CveBusqueda = "PAGO_AUX"
                    End Select
                End If

                row_Ins("CveBusqueda1") = CveBusqueda
                row_Ins("CveBusqueda2") = CveBusqueda

                ' A cancellation overrides the keys with "CAN_AUX" for auxiliary lines and "CAN"
                ' for payment lines.
                If EsCancelacion Then
                    row_Ins("CveBusqueda1") = If(Not String.IsNullOrWhiteSpace(Estatus), "CAN_AUX", "CAN")
                    row_Ins("CveBusqueda2") = If(Not String.IsNullOrWhiteSpace(Estatus), "CAN_AUX", "CAN")
                End If

                ' A blank Estatus is stored as "P", so payment lines and "P" auxiliary lines share
                ' the same Estatus.
                row_Ins("Estatus") = If(String.IsNullOrWhiteSpace(Estatus), "P", Estatus)

                'aldevia
                row_Ins("CveCtaContable") = CuentaFacturasPendientesDeCobro
                row_Ins("EstatusDet") = 0

                ' Description precedence: "F" gives "FAC/" plus series, number, a space and the
                ' name; other values get the pending-collection text. Then "C", or any
                ' cancellation, replaces it with "CANCELA FAC/" or, for "P", "CANCELA PAG/", with
                ' the name appended without a space.
                If Not String.IsNullOrWhiteSpace(Estatus) AndAlso Estatus = "F" Then
                    row_Ins("ReferenciaMovto") = "FAC/" & SerieFactura & NumFactura & " " & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, "")
                Else
                    row_Ins("ReferenciaMovto") = "FACTURAS PDTES. DE COBRO/" & SerieFactura & NumFactura & " #Cuenta Cliente: " & CuentaFacturasPendientesDeCobro
                End If
                If Not String.IsNullOrWhiteSpace(Estatus) AndAlso Estatus = "C" Then
                    row_Ins("ReferenciaMovto") = "CANCELA FAC/" & SerieFactura & NumFactura & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, "")
                ElseIf EsCancelacion Then
                    row_Ins("ReferenciaMovto") = If(Estatus = "P", "CANCELA PAG/" & SerieFactura & NumFactura & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, ""), "CANCELA FAC/" & SerieFactura & NumFactura & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, ""))
                End If

                row_Ins("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CuentaFacturasPendientesDeCobro)
                row_Ins("SerieReferencia") = SerieFactura ' 'ALDEVIA 2020
                row_Ins("CveDepartamento") = IIf(CveDepartamentoContable = "", "50", CveDepartamentoContable) ' 'ALDEVIA 2020
                row_Ins("CopaConceptoSer") = CveConceptoServicio 'ALDEVIA 2020

                row_Ins("FechaPoliza") = fechaPoliza_
                row_Ins("FechaMovto") = Now
                row_Ins("FolioPoliza") = nextFolio
                ' When frmGenPoliza is set, NumPoliza is 0 instead of the referenced invoice
                ' number.
                row_Ins("NumPoliza") = If(frmGenPoliza, 0, NumFacturaEncPol) ' ALDEVIA 2020
                row_Ins("IdCapturaContable") = idCaptura_PolizaCxC
                row_Ins("NumMovimiento") = 1
                ' The column is chosen by Estatus: blank, "F" and "C" use the normal orientation
                ' and "P" swaps it. An amount of 200 gives Cargo 200 when blank and Credito 200
                ' for "P"; a cancellation or a negative amount flips each of these.
                If EsCancelacion Then
                    row_Ins(If(String.IsNullOrWhiteSpace(Estatus), "Cargo", If(Estatus = "P", "Credito", "Cargo"))) = 0
                    row_Ins(If(String.IsNullOrWhiteSpace(Estatus), "Credito", If(Estatus = "P", "Cargo", "Credito"))) = CantidadAbonar
                Else
                    If CantidadAbonar < 0 Then
                        row_Ins(If(String.IsNullOrWhiteSpace(Estatus), "Cargo", If(Estatus = "P", "Credito", "Cargo"))) = 0
                        row_Ins(If(String.IsNullOrWhiteSpace(Estatus), "Credito", If(Estatus = "P", "Cargo", "Credito"))) = (CantidadAbonar * -1)
                    Else
                        row_Ins(If(String.IsNullOrWhiteSpace(Estatus), "Cargo", If(Estatus = "P", "Credito", "Cargo"))) = CantidadAbonar
                        row_Ins(If(String.IsNullOrWhiteSpace(Estatus), "Credito", If(Estatus = "P", "Cargo", "Credito"))) = 0
                    End If
                End If

                row_Ins("NumReferencia") = NumFactura
                ' TipoMovimiento mirrors Estatus, with blank stored as "P".
                row_Ins("TipoMovimiento") = If(String.IsNullOrWhiteSpace(Estatus), "P", Estatus)
                row_Ins("ReferPoliza") = ""
                row_Ins("MesProceso") = MesProceso
                row_Ins("AnioProceso") = AnioProceso
                ePoliza_Dataset.HeaderTable.Rows.Add(row_Ins)

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        Private Function InsertaPagoFacturaCxC_CreditoINGRESOCUOTAS(ByVal CuentaIngresosAldevia As String, ByVal NumFactura As Integer, ByVal CantidadAbonar As Double,
                                             ByVal NumFacturaEncPol As Integer, ByVal SerieFactura As String, ByVal CveDepartamentoContable As String,
                                             ByVal CveConceptoServicio As String, Optional ByVal EsCancelacion As Boolean = False, Optional ByVal Estatus As String = "",
                                             Optional ByVal ReceptorName As String = "", Optional ByVal frmGenPoliza As Boolean = False)

            ' Builds the income row, the counterpart of the pending-collection row; for the same
            ' Estatus and amount it always fills the opposite column, so each product pair
            ' balances.
            Try
                ' - - Datos del DETALLE
                Dim row_Ins As DataRow = ePoliza_Dataset.HeaderTable.NewRow
                Dim CveBusqueda As String = String.Empty

                ' The same search-key rules as the pending-collection row: "PAGO", "FAC_AUX" or
                ' "PAGO_AUX", and empty for any other Estatus.
                If String.IsNullOrWhiteSpace(Estatus) Then
                    CveBusqueda = "PAGO"
                Else
                    Select Case Estatus
                        Case "F"
                            CveBusqueda = "FAC_AUX"
                        Case "P"
                            CveBusqueda = "PAGO_AUX"
                    End Select
                End If

                row_Ins("CveBusqueda1") = CveBusqueda
                row_Ins("CveBusqueda2") = CveBusqueda

                If EsCancelacion Then
                    row_Ins("CveBusqueda1") = If(Not String.IsNullOrWhiteSpace(Estatus), "CAN_AUX", "CAN")
                    row_Ins("CveBusqueda2") = If(Not String.IsNullOrWhiteSpace(Estatus), "CAN_AUX", "CAN")
                End If

                row_Ins("Estatus") = If(String.IsNullOrWhiteSpace(Estatus), "P", Estatus)
                'aldevia
                row_Ins("CveCtaContable") = CuentaIngresosAldevia
                row_Ins("EstatusDet") = 0

                ' "F" gives the invoice text with the name; otherwise "INGRESO CUOTAS FACTURA/"
                ' with series and number. A "C" status or a cancellation then overrides it exactly
                ' as on the pending row.
                If Not String.IsNullOrWhiteSpace(Estatus) AndAlso Estatus = "F" Then
                    row_Ins("ReferenciaMovto") = "FAC/" & SerieFactura & NumFactura & " " & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, "")
                Else
                    row_Ins("ReferenciaMovto") = "INGRESO CUOTAS FACTURA/" & SerieFactura & NumFactura
                End If
                If Not String.IsNullOrWhiteSpace(Estatus) AndAlso Estatus = "C" Then
                    row_Ins("ReferenciaMovto") = "CANCELA FAC/" & SerieFactura & NumFactura & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, "")
                ElseIf EsCancelacion Then
                    row_Ins("ReferenciaMovto") = If(Estatus = "P", "CANCELA PAG/" & SerieFactura & NumFactura & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, ""), "CANCELA FAC/" & SerieFactura & NumFactura & If(Not String.IsNullOrWhiteSpace(ReceptorName), ReceptorName, ""))
                End If

                row_Ins("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CuentaIngresosAldevia)
                row_Ins("SerieReferencia") = SerieFactura ' 'ALDEVIA 2020
                row_Ins("CveDepartamento") = IIf(CveDepartamentoContable = "", "50", CveDepartamentoContable) ' 'ALDEVIA 2020
                row_Ins("CopaConceptoSer") = CveConceptoServicio 'ALDEVIA 2020

                row_Ins("FechaPoliza") = fechaPoliza_
                row_Ins("FechaMovto") = Now
                row_Ins("FolioPoliza") = nextFolio
                ' As on the pending row, frmGenPoliza sets NumPoliza to 0.
                row_Ins("NumPoliza") = If(frmGenPoliza, 0, NumFacturaEncPol) ' ALDEVIA 2020
                row_Ins("IdCapturaContable") = idCaptura_PolizaCxC
                row_Ins("NumMovimiento") = 1
                ' Opposite of the pending row: an amount of 200 gives Credito 200 when Estatus is
                ' blank and Cargo 200 for "P"; a cancellation or a negative amount flips each of
                ' these.
                If EsCancelacion Then
                    row_Ins(If(String.IsNullOrWhiteSpace(Estatus), "Cargo", If(Estatus = "P", "Credito", "Cargo"))) = CantidadAbonar
                    row_Ins(If(String.IsNullOrWhiteSpace(Estatus), "Credito", If(Estatus = "P", "Cargo", "Credito"))) = 0
                Else
                    If CantidadAbonar < 0 Then
                        row_Ins(If(String.IsNullOrWhiteSpace(Estatus), "Cargo", If(Estatus = "P", "Credito", "Cargo"))) = (CantidadAbonar * -1)
                        row_Ins(If(String.IsNullOrWhiteSpace(Estatus), "Credito", If(Estatus = "P", "Cargo", "Credito"))) = 0
                    Else
                        row_Ins(If(String.IsNullOrWhiteSpace(Estatus), "Cargo", If(Estatus = "P", "Credito", "Cargo"))) = 0
                        row_Ins(If(String.IsNullOrWhiteSpace(Estatus), "Credito", If(Estatus = "P", "Cargo", "Credito"))) = CantidadAbonar
                    End If
                End If
                row_Ins("NumReferencia") = NumFactura
                row_Ins("TipoMovimiento") = If(String.IsNullOrWhiteSpace(Estatus), "P", Estatus)
                row_Ins("ReferPoliza") = ""
                row_Ins("MesProceso") = MesProceso
                row_Ins("AnioProceso") = AnioProceso
                ePoliza_Dataset.HeaderTable.Rows.Add(row_Ins)

            Catch ex As Exception
                Throw ex
            End Try

        End Function


        ''' <summary>
        ''' AQUI --TERCER MOVIMIENTO
        ''' CARGO IVA X TRASLADAR
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_CargoIVAxTrasladar(ByVal CveCtaCliente As String, ByVal NumFactura As Integer, ByVal CantidadIvaTrasladado As Double,
                                                                  ByVal CveCtaIVAxTrasladar As String, ByVal NumFacturaEncPol As Integer) As Boolean
            ' Debit half of the IVA pair in ContabilizaPagoCxC. It uses a fixed department "50",
            ' NumMovimiento 0 and NumReferencia 0, and the amount is placed as given, with no sign
            ' or cancellation handling.
            Try
                ' - - Datos del DETALLE
                Dim row_Ins As DataRow = ePoliza_Dataset.HeaderTable.NewRow
                row_Ins("CveBusqueda1") = "PAGO"   'ALDEVIA 2020
                row_Ins("CveBusqueda2") = "PAGO"   'ALDEVIA 2020
                row_Ins("Estatus") = "P"   'ALDEVIA 2020
                row_Ins("CveCtaContable") = CveCtaIVAxTrasladar
                row_Ins("CveDepartamento") = "50" 'ALDEVIA 2020
                row_Ins("EstatusDet") = 0
                ' The description carries the invoice number and customer account, since
                ' NumReferencia is stored as 0.
                row_Ins("ReferenciaMovto") = "IVA X Trasladar [REF#" & NumFactura & " Cta. Cliente: " & CveCtaCliente & "]"
                row_Ins("FechaPoliza") = fechaPoliza_
                row_Ins("FechaMovto") = Now
                row_Ins("FolioPoliza") = nextFolio
                row_Ins("NumPoliza") = NumFacturaEncPol ' ALDEVIA 2020
                row_Ins("IdCapturaContable") = idCaptura_PolizaCxC
                row_Ins("NumMovimiento") = 0
                row_Ins("Cargo") = CantidadIvaTrasladado
                row_Ins("Credito") = 0
                row_Ins("NumReferencia") = 0 ' ALDEVIA 2020
                row_Ins("ReferPoliza") = ""
                row_Ins("MesProceso") = MesProceso
                row_Ins("AnioProceso") = AnioProceso
                ePoliza_Dataset.HeaderTable.Rows.Add(row_Ins)

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' AQUI --CUARTO MOVIMIENTO
        ''' CREDITO IVA
        ''' </summary>
        Private Function InsertaPagoFacturaCxC_CreditoIVAtrasladado(ByVal CveCtaCliente As String, ByVal NumFactura As Integer, ByVal CantidadIvaTrasladado As Double,
                                                                    ByVal CveCtaIvaTrasladado As String, ByVal NumFacturaEncPol As Integer) As Boolean
            ' Credit half of the IVA pair; with the same amount as the debit row, the two lines
            ' balance.
            Try
                ' - - Datos del DETALLE
                Dim row_Ins As DataRow = ePoliza_Dataset.HeaderTable.NewRow
                row_Ins("CveBusqueda1") = "PAGO"
                row_Ins("CveBusqueda2") = "PAGO"
                row_Ins("Estatus") = "P"
                row_Ins("CveCtaContable") = CveCtaIvaTrasladado
                row_Ins("CveDepartamento") = "50" 'ALDEVIA 2020
                row_Ins("EstatusDet") = 0
                row_Ins("ReferenciaMovto") = "IVA Trasladado [REF#" & NumFactura & " Cta. Cliente: " & CveCtaCliente & "]"
                row_Ins("FechaPoliza") = fechaPoliza_
                row_Ins("FechaMovto") = Now
                row_Ins("FolioPoliza") = nextFolio
                row_Ins("NumPoliza") = NumFacturaEncPol ' ALDEVIA 2020
                row_Ins("IdCapturaContable") = idCaptura_PolizaCxC
                row_Ins("NumMovimiento") = 0
                row_Ins("Cargo") = 0
                row_Ins("Credito") = CantidadIvaTrasladado
                row_Ins("NumReferencia") = 0 ' ALDEVIA 2020
                row_Ins("ReferPoliza") = ""
                row_Ins("MesProceso") = MesProceso
                row_Ins("AnioProceso") = AnioProceso
                ePoliza_Dataset.HeaderTable.Rows.Add(row_Ins)

            Catch ex As Exception
                Throw ex
            End Try

        End Function

#Region " Utilery's "
        Private Sub obtenIdCapturaDePoliza()
            ' Reads the capture configuration named "PolizaCxC"; when none is returned,
            ' idCaptura_PolizaCxC keeps its previous value, which is 0 on a new instance.
            Try
                'Obtenemos el ID del Contabilización del Book de Polizas ...
                Dim rowCapCont As New CLS_PolicyConfigInfo()
                Dim polizaBAL As New CLS_PolizaBAL("ePoliza")
                rowCapCont = polizaBAL.GetCapturaPolizaCxC_CxP("PolizaCxC")
                If Not rowCapCont Is Nothing Then
                    idCaptura_PolizaCxC = rowCapCont.Id
                End If
            Catch ex As Exception
                Throw ex
            End Try

        End Sub
        Private Function validaMesAnioProceso(ByVal FechaPoliza As DateTime) As String
            ' Returns "" when both the month and the year of FechaPoliza match the process period,
            ' otherwise the message that callers throw; a matching month in a different year also
            ' fails.
            Try
                Dim MesPoliza As Integer = Month(FechaPoliza)
                Dim AnioPoliza As Integer = Year(FechaPoliza)
                If (Not MesPoliza = MesProceso) Or (Not AnioPoliza = AnioProceso) Then
                    Return "Fecha de Póliza es de otro Periodo a Mes y Anio Proceso del Sistema ( Mes: " & MesProceso & " y Anio: " & AnioProceso & " )"
                End If
                Return ""
            Catch ex As Exception
                Throw ex

            End Try
        End Function

        ''' <summary>
        ''' Escapa las comillas simples de un valor de texto usado en una consulta
        ''' </summary>
        Private Shared Function SqlTexto(ByVal valor As String) As String
            ' Nothing becomes "", and each single quote is doubled, e.g. a'b becomes a''b, so the
            ' value can sit inside a quoted SQL literal.
            If valor Is Nothing Then
                Return ""
            End If
            Return valor.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Obtiene cuenta que se utiliza para Afectar Fact Pdtes de  Cobro Creada por EA
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ''' aldevia
        Public Shared Function ObtenCtaFctPendCobroCOPA() As String
            ' Reads the pending-collection account from the first returned row of the
            ' configCOPAcontabiliz book table; without an ORDER BY that row is whichever the
            ' server returns first. An empty table throws so no payment is posted without this
            ' account.
            Dim cveNew As String = ""
            Try

                Dim dt As DataTable = Nothing
                Dim bk As CLS_Book = New CLS_Book()
                Dim tablename As String = bk.GetBook("configCOPAcontabiliz").HeaderTableName
                dt = SqlHelper.ExecuteDatatable(String.Concat("SELECT * FROM " & tablename) & " WHERE num_doc>0", GLOBAL.CONFIG.SystemConnectionString)

                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    cveNew = dt.Rows(0)("CuentaFctPendCb").ToString.Trim()
                Else
                    Throw New Exception("Configurar <CuentaFctPendCb> en book: 'configCOPAcontabiliz'")
                End If
                Return cveNew
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Shared Function ObtenDeptoContableCOPA(ByVal ClaveDeptoOperacion As String) As String
            ' Maps an operational department to its accounting department through dbENC217,
            ' returning "" when no active row matches, which sends callers to the per-series
            ' fallback.
            Dim cveNew As String = ""
            Try

                Dim dt As DataTable = Nothing
                dt = SqlHelper.ExecuteDatatable(String.Concat("SELECT * FROM dbENC217") & " WHERE CveDepto = '" & SqlTexto(ClaveDeptoOperacion) & "'" & " AND num_doc>0", GLOBAL.CONFIG.SystemConnectionString)

                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    cveNew = dt.Rows(0)("CveDepartamento").ToString.Trim()
                End If
                Return cveNew
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function obtenInfoFACTURA(ByVal SerieFactura As String, ByVal NumFactura As String) As DataTable
            ' Resets the invoice fields, finds the sales folio book for the series in eFact_Folios
            ' (OperationType 1), reads the invoice header there by number and series, then returns
            ' that book's detail rows for the header's num_doc.
            Dim _numdoc As Integer = 0
            Me._DepartamentoFactura = ""
            Me._ServicioFactura = ""
            Me._TotalAPagar = 0
            Try
                'Valida el archivo del eFactura_folios que sea Factura de Venta y que sea la información relacionada
                'a la empresa
                Dim query As String = ""
                Dim dt As DataTable = Nothing
                Dim bk As CLS_Book = New CLS_Book()

                Dim dtf As CLS_BookInfo = bk.GetBook("eFact_Folios")
                Dim tablenameFol As String = dtf.HeaderTableName
                Dim _eFactBook As Integer = 0
                query = "SELECT * " & "FROM " & tablenameFol
                ' Only the first matching folio definition is used; a BookId of 0 or none at all
                ' leads to the Nothing return at the end.
                query = query & " WHERE Series = '" & SqlTexto(SerieFactura) & "' AND OperationType = 1 AND num_doc>0"

                dt = SqlHelper.ExecuteDatatable(query, GLOBAL.CONFIG.SystemConnectionString)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    _eFactBook = dt.Rows(0)("BookId")
                End If

                'Si es mayor a 0 significa que encotro los datos correctos en la información del eFact_folio
                'Siguiente paso es obtener información
                If _eFactBook > 0 Then
                    dtf = bk.GetBook(_eFactBook)
                    tablenameFol = dtf.HeaderTableName
                    query = "SELECT * " & "FROM " & tablenameFol
                    ' NumFactura arrives as String, so integer callers are converted implicitly
                    ' and FolioNumber is compared as quoted text.
                    query = query & " WHERE FolioNumber= '" & SqlTexto(NumFactura) & "' AND FolioSerie='" & SqlTexto(SerieFactura) & "' AND num_doc>0"
                    dt = SqlHelper.ExecuteDatatable(query, GLOBAL.CONFIG.SystemConnectionString)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        'Aqui obtiene deptartamento y servicio utilizado
                        Me._DepartamentoFactura = dt.Rows(0)("Departamento").ToString.Trim()
                        Me._ServicioFactura = dt.Rows(0)("Observaciones3").ToString.Trim()
                        ' A DBNull TotalAPagar fails the conversion to Double and aborts the
                        ' posting.
                        Me._TotalAPagar = dt.Rows(0)("TotalAPagar")

                        _numdoc = dt.Rows(0)("num_doc")
                    End If
                    'obtener el detalle
                    Dim tablenameFolDet As String = dtf.DetailTableName
                    query = "SELECT * " & "FROM " & tablenameFolDet
                    ' When no header matched, _numdoc stays 0 and the condition num_Doc=0 with
                    ' num_doc>0 returns an empty table, which callers treat as an invoice without
                    ' products.
                    query = query & " WHERE num_Doc=" & _numdoc & " AND num_doc>0"
                    Return SqlHelper.ExecuteDatatable(query, GLOBAL.CONFIG.SystemConnectionString)

                End If

            Catch ex As Exception
                Throw ex
            End Try
            Return Nothing
        End Function

        Public Sub ObtenInfo_eProductCOPA(ByVal CveConceptoServicio As String)
            ' Clears the income account and department first, so a product that is not found
            ' leaves both empty instead of keeping the previous product's values.
            Me._CveCtaContableIngresos = ""
            Me._CveDepartamentoIngresos = ""
            Try
                Dim bk As CLS_Book = New CLS_Book()
                Dim tablename As String = bk.GetBook("eProduct").HeaderTableName
                Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Concat("SELECT * FROM " & tablename) & " WHERE Clave = '" & SqlTexto(CveConceptoServicio) & "'" & " AND num_doc>0", GLOBAL.CONFIG.SystemConnectionString)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    Me._CveCtaContableIngresos = dt.Rows(0)("CveCtaContable").ToString()
                    Me._CveDepartamentoIngresos = dt.Rows(0)("CveDepto").ToString()
                End If


            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        Public Function ObtenDepartamento_eProductCOPA(ByVal CveConceptoServicio As String) As String
            ' A separate lookup that reads the Departamento column, not the CveDepto column loaded
            ' by ObtenInfo_eProductCOPA; "" when the product is missing.
            Dim cveNew As String = ""
            Try
                Dim bk As CLS_Book = New CLS_Book()
                Dim tablename As String = bk.GetBook("eProduct").HeaderTableName
                Dim dt As DataTable = SqlHelper.ExecuteDatatable("SELECT * FROM " & tablename & " WHERE Clave = '" & SqlTexto(CveConceptoServicio) & "'" & " AND num_doc>0", GLOBAL.CONFIG.SystemConnectionString)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    cveNew = dt.Rows(0)("Departamento").ToString.Trim()
                End If
                Return cveNew
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Shared Function ObtenDeptoVacioCOPA(ByVal SerieReferencia As String) As String
            ' Fixed fallback department for each known series; matching is exact, case-sensitive
            ' and on the untrimmed value, and any other series, or a blank one, gives "".
            Dim cveNew As String = ""
            Try
                If SerieReferencia.ToString.Trim <> "" Then
                    'DEPARTAMENTO VACIO
                    Select Case SerieReferencia
                        Case "PS"
                            cveNew = "04"
                        Case "EXT"
                            cveNew = "05"
                        Case "CU"
                            cveNew = "05"
                        Case "LAB"
                            cveNew = "03"
                        Case "G"
                            cveNew = "02"
                        Case "ORD"
                            cveNew = "02"
                        Case Else
                            cveNew = ""
                    End Select
                End If
                Return cveNew
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Fixed fallback service key for each known series under the same matching rules; "EXT"
        ''' and "ORD" share a key, and unknown or blank series give "".
        ''' </summary>
        Public Shared Function ObtenServicioVacioCOPA(ByVal SerieReferencia As String) As String
            Dim cveNew As String = ""
            Try
                If SerieReferencia.ToString.Trim <> "" Then
                    Select Case SerieReferencia
                        Case "PS"
                            cveNew = "INV004"
                        Case "EXT"
                            cveNew = "AD001"
                        Case "CU"
                            cveNew = "CAP008"
                        Case "LAB"
                            cveNew = "JU018"
                        Case "G"
                            cveNew = "AD009"
                        Case "ORD"
                            cveNew = "AD001"
                        Case Else
                            cveNew = ""

                    End Select
                End If
                Return cveNew
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Fixed fallback income account for each known series; "CU" and "ORD" share one account,
        ''' and unknown or blank series give "".
        ''' </summary>
        Public Shared Function ObtenCtaIngresosVacioCOPA(ByVal SerieReferencia As String) As String
            Dim cveNew As String = ""
            Try
                If SerieReferencia.ToString.Trim <> "" Then
                    Select Case SerieReferencia
                        Case "PS"
                            cveNew = "417001"
                        Case "EXT"
                            cveNew = "412001"
                        Case "CU"
                            cveNew = "414001"
                        Case "LAB"
                            cveNew = "415001"
                        Case "G"
                            cveNew = "430001"
                        Case "ORD"
                            cveNew = "414001"
                        Case Else
                            cveNew = ""

                    End Select
                End If
                Return cveNew
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Returns the ePoliza rows for one series; a NumeroFactura of 0 or less returns every
        ''' number in that series. Declared without a return type, so callers receive an Object
        ''' holding the DataTable.
        ''' </summary>
        Public Function GetFacturasEnPolizas(ByVal SerieFactura As String, ByVal NumeroFactura As Integer)
            Dim query As String = ""
            Try
                Dim bk As CLS_Book = New CLS_Book()
                Dim sTablaCxCfacts As String = bk.GetBook("ePoliza").HeaderTableName

                ' numReferencia is built as series plus number, the same way as in
                ' GetFacturasPorCobrar_NoSaldadas.
                query = String.Concat("SELECT isnull(ltrim(SerieReferencia),'') + ltrim(str(numReferencia)) as numReferencia, ")
                query += String.Concat(" convert(varchar,FechaDocumento,106) as FechaDocumento, Cargo, Credito, FolioPoliza, CveCtaContable")
                query += " FROM " & sTablaCxCfacts
                query += " WHERE SerieReferencia= '" & SqlTexto(SerieFactura) & "' "

                If NumeroFactura > 0 Then
                    query += " AND NumReferencia=" & NumeroFactura
                End If

                query += " AND num_doc>0"

                Return SqlHelper.ExecuteDatatable(query, GLOBAL.CONFIG.SystemConnectionString)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

#End Region

#End Region

    End Class

End Namespace
