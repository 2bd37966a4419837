' Posts credit notes (status "F") and their cancellations (status "C") as accounting vouchers
' (pólizas). Each public entry point loads the class-level globals and the configuration table,
' fetches the document row and hands it to ContabilizaNota. ContabilizaNota runs validations in a
' fixed order, takes the next voucher folio for the invoice month, and fills the shared
' ePoliza_Dataset with the credit row, the IVA row and one row per concept. It then saves that
' dataset and writes the folio back onto the document. The helpers return "" on success or a
' message to stop, and rethrow failures with their own method name as a prefix.
#Region "Imports"
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Dalvatix
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
#End Region

Namespace BusinessLayer
    Partial Public Class CLS_ContabilizaDalvatixBAL
#Region "Declaraciones"
#End Region

#Region "Metodos"
        ''' <summary>
        ''' Delegates to the data layer to set column Campo to Valor on the document Num_doc in book
        ''' PreFacturaBookId. ContabilizaNota uses it to record the voucher folio on the source
        ''' document.
        ''' </summary>
        Private Function SetFacturaByNumDoc(ByVal Num_doc As Integer, ByVal PreFacturaBookId As Integer, ByVal Campo As String, ByVal Valor As String) As DataRow()
            Try
                Return CLS_ContabilizaDalvatixDAL.SetFacturaByNumDoc(Num_doc, PreFacturaBookId, Campo, Valor)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Posts a credit note and returns the text produced by the steps below: a configuration
        ''' error, a validation message, or the "&lt;SI&gt; Importada Folio" success text.
        ''' cargaVariableGlobales has to run first, because its comment says the values it loads are
        ''' used by the other methods.
        ''' </summary>
        Public Function ContabilizaNotaDeCredito(ByVal NumNotaCredito As Integer, ByVal PreFacturaBookId As Integer) As String
            Dim Retorno As String
            Dim DatosDalvatix_DatatableString As String = ""

            Try
                Call cargaVariableGlobales(PreFacturaBookId)             '>>Cargamos variables globales para su utilización en los demas métodos

                DatosDalvatix_DatatableString = carga_dtcxcConfigGral()  '>>Invocamos carga de datatable' con la configuración de Dalvatix
                ' A non-empty string from the configuration loader is an error message. It is
                ' returned as the result, and no voucher is built.
                If DatosDalvatix_DatatableString <> "" Then              '>>Si trajo error el retorno entonces salimos con el error de la carga del Datatable
                    Retorno = DatosDalvatix_DatatableString
                    Return Retorno
                End If

                Dim RowFactura As DataRow = Nothing
                RowFactura = obtenFacturaDalvatix(NumNotaCredito)        '>>Datos de la Factura
                ' "F" makes ContabilizaNota check cxcFolioPoliza and the existing vouchers for
                ' this note, and later write the new folio into cxcFolioPoliza.
                Retorno = ContabilizaNota("F", RowFactura)
                Return Retorno
            Catch ex As Exception
                Throw ex
            End Try
            Return Retorno
        End Function

        ''' <summary>
        ''' Same sequence as ContabilizaNotaCredito, but it fetches the cancelled document and
        ''' passes "C". The duplicate check and the folio write-back then use cxcFolioPolizaCanc and
        ''' CancelledOn.
        ''' </summary>
        Public Function ContabilizaNotaCancelacion(ByVal NumNotaCredito As Integer, ByVal PreFacturaBookId As Integer) As String
            Dim Retorno As String
            Dim DatosDalvatix_DatatableString As String = ""

            Try
                Call cargaVariableGlobales(PreFacturaBookId)                   '>>Cargamos variables globales para su utilización en los demas métodos

                DatosDalvatix_DatatableString = carga_dtcxcConfigGral()        '>>Invocamos carga de datatable' con la configuración de Dalvatix
                If DatosDalvatix_DatatableString <> "" Then                    '>>Si trajo error el Retorno entonces salimos con el error de la carga del Datatable
                    Retorno = DatosDalvatix_DatatableString
                    Return Retorno
                End If

                Dim RowFactura As DataRow = Nothing
                RowFactura = obtenFacturaCanceladaDalvatix(NumNotaCredito)     '>>Datos de la Factura
                Retorno = ContabilizaNota("C", RowFactura)
                Return Retorno
            Catch ex As Exception
                Throw ex
            End Try
            Return Retorno
        End Function

        ''' <summary>
        ''' Validations run in this order: duplicate posting, customer account, then configured
        ''' concepts. The first non-empty message is returned before anything is written. A status
        ''' other than "F" or "C" skips both duplicate checks, and the rows below still take the
        ''' credit-side amounts because they only test for "C".
        ''' </summary>
        Public Function ContabilizaNota(ByVal StatusNotaCredito As String, ByVal RowFactura As DataRow) As String

            Dim Retorno As String
            Try
                If StatusNotaCredito = "F" Then
                    'Validamos si la NOTA DE CREDITO ya fue contabilizada
                    Retorno = ValidaExiste_NotaEnPolizas(RowFactura)
                    If Retorno <> "" Then Return Retorno
                End If

                If StatusNotaCredito = "C" Then
                    'Validamos si la CANCELACION DE NOTA DE CREDITO ya fue contabilizada
                    Retorno = ValidaExiste_CancelacionDeNotaEnPolizas(RowFactura)
                    If Retorno <> "" Then Return Retorno
                End If

                'Validar cuenta contable del cliente
                Retorno = Valida_CuentaCliente(RowFactura)
                If Retorno <> "" Then Return Retorno

                '>>Validamos Conceptos en Configuración de Conceptos en AdminWeb
                Retorno = valida_ConceptosFactura(RowFactura("num_Doc"))
                If Retorno <> "" Then Return Retorno

                ' The condition "1 > 2" is never true, so no existing rows are selected. The
                ' dataset holds only the rows added below, and Update then stores just those.
                ePoliza_Dataset = New CLS_BookDataset("ePoliza", "1 > 2")      '>> Creamos objecto de Polizas
                Dim ImportaPolizaBALObj As New CLS_ImportaPolizaBAL()

                ' The folio sequence is picked by the month and year of InvoiceDate even for a
                ' cancellation. For example, a note invoiced in month 3 and cancelled in month 5
                ' still draws its folio from month 3's sequence.
                Dim mesPago As Integer = Month(RowFactura("InvoiceDate"))
                Dim anioPago As Integer = Year(RowFactura("InvoiceDate"))   '>> Año de Proceso
                Dim nextPolizaFolio As Integer = ImportaPolizaBALObj.obtenSiguienteFolioPoliza(anioPago, mesPago, 0)
                ' A zero folio means none could be obtained. The method stops before any row is
                ' added, so nothing is saved.
                If nextPolizaFolio = 0 Then
                    Retorno = "No se pudo obtener siguiente Folio de Póliza a utilizar"
                    Return Retorno
                End If

                Dim CveCtaContable As String = obtenCveCtaContable(RowFactura)

                ' Adds the credit-side rows, all numbered as movement 1. This is why the concept
                ' numbering below starts at 3.
                insertaMovto_NotaAbono("F", StatusNotaCredito, RowFactura, CveCtaContable, nextPolizaFolio)               '>>Movimiento abono que registra cta_CxP_Proveedores
                ' numIVA equal to 16 selects cuenta_IVA16. Any other value, including 0, selects
                ' cuenta_IVA11.
                insertaMovto_NotaIVA(StatusNotaCredito, RowFactura, IIf(RowFactura("numIVA") = 16, cuenta_IVA16, cuenta_IVA11), nextPolizaFolio) '>>Inserta registro para la cuenta de IVA si la factura tiene IVA
                '>>Insertamos Movimientos de Conceptos de Factura
                Dim RowsFactFact() As DataRow = obtenConceptosFactura(RowFactura("num_Doc"))
                If RowsFactFact IsNot Nothing AndAlso RowsFactFact.Length > 0 Then
                    ' Concept movements are numbered in the order returned, starting at 3. For
                    ' example, three concepts become movements 3, 4 and 5.
                    Dim NumMovimiento As Integer = 3
                    For Each rowFactFact As DataRow In RowsFactFact
                        insertaMovto_NotaConcepto(StatusNotaCredito, RowFactura, rowFactFact, nextPolizaFolio, NumMovimiento)
                        NumMovimiento = NumMovimiento + 1
                    Next
                End If
                ' All rows added above are saved in one call. If any earlier step throws, this
                ' line is never reached and the folio is not written back below.
                ePoliza_Dataset.Update()

                If StatusNotaCredito = "F" Then

                    ' The folio is saved on the stored document and also set on the in-memory row.
                    ' A later duplicate check on the same row then sees that the note is already
                    ' posted.
                    Call SetFacturaByNumDoc(RowFactura("Num_Doc"), Book_PreFacturas.Id, "cxcFolioPoliza", nextPolizaFolio)
                    RowFactura("cxcFolioPoliza") = nextPolizaFolio
                End If

                If StatusNotaCredito = "C" Then

                    Call SetFacturaByNumDoc(RowFactura("Num_Doc"), Book_PreFacturas.Id, "cxcFolioPolizaCanc", nextPolizaFolio)
                    RowFactura("cxcFolioPolizaCanc") = nextPolizaFolio
                End If

                '>>Exito al Importar
                Retorno = "<SI> Importada Folio: " & nextPolizaFolio

                Return Retorno
            Catch ex As Exception
                '>>Programamos formato de Error para registos que no se pudieron importar por error en desarrollo
                Throw New Exception(String.Format("ContabilizaNota: {0}", ex.Message))
            End Try
            Return Retorno

        End Function

        ''' <summary>
        ''' Returns "" only when no voucher already holds this note and InvoiceDate is not before
        ''' the first day of the processing month. When a voucher is found, the method returns its
        ''' details and also fills in a blank cxcFolioPoliza.
        ''' </summary>
        Private Function ValidaExiste_NotaEnPolizas(ByVal RowFactura As DataRow) As String
            Dim Retorno As String = ""
            Try
                ' Both values are assigned to String, so a DBNull in either column throws here.
                ' The error is rethrown with this method's prefix.
                Dim folioNumber As String = RowFactura("FolioNumber")
                Dim folioSerie As String = RowFactura("FolioSerie")

                Dim RowsFact() As DataRow = Existe_NotaDeCreditoEnPolizas(folioNumber, folioSerie)
                If RowsFact IsNot Nothing AndAlso RowsFact.Length > 0 Then
                    Dim NumPoliza As String = RowsFact(0)("NumPoliza").ToString.Trim
                    Dim MesProceso As String = RowsFact(0)("MesProceso").ToString.Trim()
                    Dim FolioPoliza As String = RowsFact(0)("FolioPoliza").ToString.Trim()

                    Retorno = "Nota de Crédito ya existe en la Póliza: " & NumPoliza & " en el Mes: " & MesProceso & " Folio: " & FolioPoliza

                    ' The back-fill runs only when the column is blank, so a folio already
                    ' recorded is never overwritten. Both the stored document and the in-memory
                    ' row get the folio found in the existing voucher.
                    If String.IsNullOrEmpty(RowFactura("cxcFolioPoliza").ToString.Trim()) Then
                        Dim BookDocument = New CLS_Book_Document(Me.Book_PreFacturas)
                        BookDocument.SetNumDocto(RowFactura("Num_Doc"))
                        If BookDocument.dtEnc.Rows.Count > 0 Then
                            BookDocument.dtEnc.Rows(0)("cxcFolioPoliza") = FolioPoliza
                            BookDocument.Save()
                        End If
                        RowFactura("cxcFolioPoliza") = FolioPoliza
                    End If


                    Return Retorno
                End If
                'Validamos que Fecha de Factura sea dentro del Año Mes que estamos procesando
                Dim Fecha_pDate As Date = RowFactura("InvoiceDate")
                Dim mesFact As Integer = Month(Fecha_pDate)
                Dim AnioFact As Integer = Year(Fecha_pDate)
                Const msgFechaRango As String = "Fecha de la Nota de Crédito es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:{0} y Anio: {1} )"
                ' Only dates before the period are rejected; later months pass. For example, with
                ' MesProceso 4 a note dated in month 3 is refused, while one dated in month 4 or 5
                ' is accepted.
                If (Fecha_pDate < New Date(AnioProceso, MesProceso, 1)) Then
                    Retorno = String.Format(msgFechaRango, MesProceso, AnioProceso)
                    Return Retorno
                End If


                Return Retorno
            Catch ex As Exception
                Throw New Exception(String.Format("ValidaExiste_NotaEnPolizas: {0}", ex.Message))
            End Try
            Return Retorno
        End Function

        ''' <summary>
        ''' Mirrors ValidaExiste_NotaEnPolizas for cancellations. It first trusts
        ''' cxcFolioPolizaCanc, then searches the vouchers, and checks CancelledOn instead of
        ''' InvoiceDate.
        ''' </summary>
        Private Function ValidaExiste_CancelacionDeNotaEnPolizas(ByVal RowFactura As DataRow) As String
            Dim Retorno As String = ""
            Try
                'Validamos que si ya tiene aplicada el folio a cxcFolioPolizaCanc
                Dim FolioPoliza As String = RowFactura("cxcFolioPolizaCanc").ToString.Trim()
                ' This is a string comparison, not a numeric one. An empty value or "0" is treated
                ' as not yet posted, while "7" or "12" count as posted because their first
                ' character sorts after "0".
                If FolioPoliza > "0" Then
                    Retorno = "Cancelación ya existe en la Póliza: " & FolioPoliza
                    Return Retorno
                End If

                Dim FolioNumber As String = RowFactura("FolioNumber")
                Dim FolioSerie As String = RowFactura("FolioSerie")

                Dim RowsFact() As DataRow = Existe_NotaDeCreditoCanceladaEnPolizas(FolioNumber, FolioSerie)
                If RowsFact IsNot Nothing AndAlso RowsFact.Length > 0 Then
                    Dim NumPoliza As String = RowsFact(0)("NumPoliza").ToString.Trim
                    Dim MesProceso As String = RowsFact(0)("MesProceso").ToString.Trim()
                    Dim FolioPolizaExistente As String = RowsFact(0)("FolioPoliza").ToString.Trim()

                    Retorno = "Cancelación ya existe en la Póliza: " & NumPoliza & " en el Mes: " & MesProceso & " Folio: " & FolioPolizaExistente

                    ' FolioPoliza here is empty, "0" or another value that sorts at or below "0".
                    ' Only the empty case is back-filled, so a stored "0" is left unchanged.
                    If String.IsNullOrEmpty(FolioPoliza) Then
                        Dim BookDocument = New CLS_Book_Document(Me.Book_PreFacturas)
                        BookDocument.SetNumDocto(RowFactura("Num_Doc"))
                        If BookDocument.dtEnc.Rows.Count > 0 Then
                            BookDocument.dtEnc.Rows(0)("cxcFolioPolizaCanc") = FolioPolizaExistente
                            BookDocument.Save()
                        End If
                        RowFactura("cxcFolioPolizaCanc") = FolioPolizaExistente
                    End If

                    Return Retorno
                End If

                'Validamos que Fecha de Cancelacion sea dentro del Año Mes que estamos procesando
                Dim Fecha_pDate As Date = RowFactura("CancelledOn")
                Dim mesFact As Integer = Month(Fecha_pDate)
                Dim AnioFact As Integer = Year(Fecha_pDate)

                Const msgFechaRango As String = "Fecha de la Cancelación es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:{0} y Anio: {1} )"
                ' Same lower-bound-only period rule as for notes, applied to the cancellation
                ' date.
                If (Fecha_pDate < New Date(AnioProceso, MesProceso, 1)) Then
                    Retorno = String.Format(msgFechaRango, MesProceso, AnioProceso)
                    Return Retorno
                End If

                Return Retorno
            Catch ex As Exception
                Throw New Exception(String.Format("ValidaExiste_CancelacionDeNotaEnPolizas: {0}", ex.Message))
            End Try
            Return Retorno
        End Function

        ''' <summary>
        ''' Builds the credit-side voucher rows. If the note has related invoices, it adds one row
        ''' per invoice carrying that invoice's Monto. Otherwise it adds a single row carrying the
        ''' note's TotalAPagar. Every row shares nextPolizaFolio and movement number 1. A note posts
        ''' a credit, and a cancellation reverses it as a charge.
        ''' </summary>
        Private Sub insertaMovto_NotaAbono(ByVal TipoMovto As String, ByVal StatusNotaCredito As String, ByVal rowFactura As DataRow, ByVal CveCtaContable As String, ByVal nextPolizaFolio As Integer)
            Try
                Dim facturasRelacionadas As New CLS_ComprobanteBAL()

                Dim DtFacturas As DataTable = New DataTable()
                ' The empty table created on the previous line is replaced by the related-document
                ' lookup, keyed by CVE_BLOQ and NUM_DOC.
                DtFacturas = facturasRelacionadas.GetDocumentoRelacionTable(rowFactura("CVE_BLOQ"), rowFactura("NUM_DOC"))

                If DtFacturas IsNot Nothing AndAlso DtFacturas.Rows.Count > 0 Then
                    For Each rowFactura2 As DataRow In DtFacturas.Rows
                        Dim rowNew As DataRow = ePoliza_Dataset.HeaderTable.NewRow()

                        ' "FAC" is the default search key and is overwritten with "CAN" for a
                        ' cancellation.
                        rowNew("CveBusqueda1") = "FAC"
                        rowNew("CveBusqueda2") = "FAC"
                        If StatusNotaCredito = "C" Then
                            '>>>Encabezado Póliza Cancelación
                            rowNew("CveBusqueda1") = "CAN"
                            rowNew("CveBusqueda2") = "CAN"
                        End If
                        rowNew("Estatus") = "P"
                        rowNew("CveCtaContable") = CveCtaContable
                        rowNew("CveDepartamento") = "50"
                        rowNew("EstatusDet") = 0
                        rowNew("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)

                        rowNew("ReferenciaMovto") = LORVAVEX.PROCNASA.Funciones.StringLimit("NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial") & " Factura: " & rowFactura2("FolioSeries") & rowFactura2("FolioNumber"), 150, Nothing)
                        If StatusNotaCredito = "C" Then
                            '>>>Encabezado Póliza Cancelación
                            rowNew("ReferenciaMovto") = LORVAVEX.PROCNASA.Funciones.StringLimit("CANCELA NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial") & " Factura: " & rowFactura2("FolioSeries") & rowFactura2("FolioNumber"), 150, Nothing)
                        End If

                        ' For a cancellation the voucher date is CancelledOn, while FechaDocumento
                        ' below always stays InvoiceDate.
                        rowNew("FechaPoliza") = rowFactura("InvoiceDate")
                        If StatusNotaCredito = "C" Then
                            '>>>Encabezado Póliza Cancelación
                            rowNew("FechaPoliza") = rowFactura("CancelledOn")
                        End If

                        ' FechaMovto records when the row was built, not any document date.
                        rowNew("FechaMovto") = Now
                        rowNew("FechaDocumento") = rowFactura("InvoiceDate")
                        rowNew("FolioPoliza") = nextPolizaFolio
                        rowNew("NumPoliza") = rowFactura("FolioNumber")
                        ' NumPoliza comes from the note, while the serie and number references
                        ' come from the related invoice. Note that the related table uses the
                        ' column names FolioSeries and FolioNumber.
                        rowNew("SerieReferencia") = rowFactura2("FolioSeries")
                        rowNew("IdCapturaContable") = idCaptura_PolizaCxC
                        rowNew("NumMovimiento") = 1

                        'Cambio cuando es Cancelación CxC
                        If StatusNotaCredito <> "C" Then
                            rowNew("Cargo") = 0
                            ' Math.Round with two decimals uses the default to-even rule at
                            ' midpoints. For example, a Decimal 10.125 becomes 10.12.
                            rowNew("Credito") = Math.Round(rowFactura2("Monto"), 2)
                        Else
                            rowNew("Cargo") = Math.Round(rowFactura2("Monto"), 2)
                            rowNew("Credito") = 0
                        End If

                        rowNew("NumReferencia") = rowFactura2("FolioNumber")
                        rowNew("ReferPoliza") = ""
                        ' The period columns follow InvoiceDate even when FechaPoliza is the
                        ' cancellation date.
                        rowNew("MesProceso") = Month(rowFactura("InvoiceDate"))
                        rowNew("AnioProceso") = Year(rowFactura("InvoiceDate"))

                        rowNew("UUIDxml") = rowFactura("UUID").ToString.Trim()
                        ePoliza_Dataset.HeaderTable.Rows.Add(rowNew)
                    Next

                Else
                    ' No related invoices were found, so a single row carries the note's full
                    ' TotalAPagar.
                    Dim rowNew As DataRow = ePoliza_Dataset.HeaderTable.NewRow()

                    rowNew("CveBusqueda1") = "FAC"
                    rowNew("CveBusqueda2") = "FAC"

                    If StatusNotaCredito = "C" Then
                        '>>>Encabezado Póliza Cancelación
                        rowNew("CveBusqueda1") = "CAN"
                        rowNew("CveBusqueda2") = "CAN"
                    End If
                    rowNew("Estatus") = "P"
                    rowNew("CveCtaContable") = CveCtaContable
                    rowNew("CveDepartamento") = "50"
                    rowNew("EstatusDet") = 0
                    rowNew("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)
                    rowNew("ReferenciaMovto") = LORVAVEX.PROCNASA.Funciones.StringLimit("NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150, Nothing)

                    If StatusNotaCredito = "C" Then
                        '>>>Encabezado Póliza Cancelación
                        rowNew("ReferenciaMovto") = LORVAVEX.PROCNASA.Funciones.StringLimit("CANCELA NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial"), 150, Nothing)
                    End If

                    rowNew("FechaPoliza") = rowFactura("InvoiceDate")
                    If StatusNotaCredito = "C" Then
                        '>>>Encabezado Póliza Cancelación
                        rowNew("FechaPoliza") = rowFactura("CancelledOn")
                    End If

                    rowNew("FechaMovto") = Now
                    rowNew("FechaDocumento") = rowFactura("InvoiceDate")
                    rowNew("FolioPoliza") = nextPolizaFolio
                    rowNew("NumPoliza") = rowFactura("FolioNumber")
                    rowNew("SerieReferencia") = rowFactura("FolioSerie")
                    rowNew("IdCapturaContable") = idCaptura_PolizaCxC
                    rowNew("NumMovimiento") = 1

                    'Cambio cuando es Cancelación CxC
                    If StatusNotaCredito <> "C" Then
                        rowNew("Cargo") = 0
                        rowNew("Credito") = Math.Round(rowFactura("TotalAPagar"), 2)
                    Else
                        rowNew("Cargo") = Math.Round(rowFactura("TotalAPagar"), 2)
                        rowNew("Credito") = 0
                    End If

                    Dim FolioNumber As String

                    ' NumReferencia prefers the folio of the invoice whose UUID is in
                    ' UUIDCFDIRelacionado. It falls back to the note's own FolioNumber when that
                    ' column is DBNull or the lookup returns an empty folio.
                    If IsDBNull(rowFactura("UUIDCFDIRelacionado")) = False Then
                        Dim factura = New CLS_ComprobanteBAL()
                        FolioNumber = factura.GetFolioxUUID(rowFactura("UUIDCFDIRelacionado").ToString.Trim())
                        If Not String.IsNullOrEmpty(FolioNumber) Then
                            rowNew("NumReferencia") = FolioNumber
                        Else
                            rowNew("NumReferencia") = rowFactura("FolioNumber")
                        End If
                    Else
                        rowNew("NumReferencia") = rowFactura("FolioNumber")
                    End If
                    rowNew("ReferPoliza") = ""
                    rowNew("MesProceso") = Month(rowFactura("InvoiceDate"))
                    rowNew("AnioProceso") = Year(rowFactura("InvoiceDate"))
                    rowNew("UUIDxml") = rowFactura("UUID").ToString.Trim()
                    ePoliza_Dataset.HeaderTable.Rows.Add(rowNew)
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("insertaMovto_NotaAbono: {0}", ex.Message))
            End Try

        End Sub
#End Region
    End Class
End Namespace
