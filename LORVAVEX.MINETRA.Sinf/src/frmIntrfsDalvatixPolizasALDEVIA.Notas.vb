' Builds accounting entries (pólizas) for credit notes and their cancellations from pending
' documents across every folio series. load_FacturasPdtesContabilizar gathers the pending
' documents, and ValidaConfigGral and carga_dtCatalogoCuentas fill the account keys and account
' catalog that CicloPrincipal_Notas reads. For each row, CicloPrincipal_Notas runs its
' validations, takes a new folio and appends the client, IVA, concept and optional ISH lines to
' ePoliza_Dataset.HeaderTable, with insertaMovto_NotaAbono adding the client line. It then sums
' that folio's lines for the fechaPoliza_ period. A balanced entry stamps its folio back onto the
' source document, while an unbalanced one is deleted, its folio handed back and a log entry
' written.
Imports CFDLib
Imports DevExpress.XtraEditors
Imports DevExpress.XtraBars
Imports System.Data.SqlClient
Imports System.Math
Imports System.Data.Common
Imports System.Drawing
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports LORVAVEX.MINETRA.eFacturas.Catalogos
Imports LORVAVEX.MINETRA.eFacturas.BusinessLayer

Partial Public Class frmIntrfsDalvatixPolizasALDEVIA
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

#Region "Funciones Principales"

    ''' <summary>
    ''' Filled from ConfigInfo by ValidaConfigGral and empty until it runs; CicloPrincipal_Notas
    ''' reads the IVA keys to choose the tax account and cuenta_ISH to validate and post the lodging
    ''' tax line.
    ''' </summary>
    Private cuenta_IVA16 As String
    Private cuenta_IVA11 As String
    Private cuenta_Desctos As String
    Private cuenta_ISH As String
    Private cuenta_Propina As String

    ''' <summary>
    ''' Filled by carga_dtCatalogoCuentas; CicloPrincipal_Notas looks up each client account here to
    ''' check that it exists and sits at NivelSum 8.
    ''' </summary>
    Private dt_CatalogoCuentas As DataTable
    ''' <summary>
    ''' Written into IdCapturaContable of every client line that insertaMovto_NotaAbono adds.
    ''' </summary>
    Private idCaptura_PolizaCxC As Integer

    'FACTURAS DE CIERRE ANUAL
    ''' <summary>
    ''' Supplies the month and year written on every header row.
    ''' </summary>
    Private fechaPoliza_ As Date

    ''' <summary>
    ''' Returns the pending documents from every series table in one UNION query and also keeps them
    ''' in dtFacturasPdtesContabilizar. A row qualifies when it is generated and has no
    ''' cxcFolioPoliza, at any date. It also qualifies when it is cancelled in the given year and
    ''' month and has no cxcFolioPolizaCanc. On any exception a message is shown and Nothing is
    ''' returned.
    ''' </summary>
    Function load_FacturasPdtesContabilizar(ByVal AnioProceso As Integer, ByVal MesProceso As Integer) As DataTable
        Dim stSQL As String = ""
        Try

            ' dtSeries and ConfigInfo are loaded on the first call only and reused on later calls.
            If dtSeries Is Nothing Then
                Dim bookInfo As CoreFoundation.eBook.EntityObjects.CLS_BookInfo
                bookInfo = New CoreFoundation.eBOOK.BusinessLayer.CLS_Book().GetBook("eFact_Folios")
                dtSeries = CargaSeries(bookInfo.HeaderTableName)
            End If

            If ConfigInfo Is Nothing Then
                ConfigInfo = ConfigBAL.GetEntityObject()
            End If

            Dim cveSerie As String
            Dim bookId As Integer

            Dim strSeparador As String = "UNION"
            Dim rowCount As Integer
            Dim index As Integer = 1

            ' rowCount and index put UNION between branches but not after the last: with three
            ' series, branches 1 and 2 get a separator (3 > 1, 3 > 2) and branch 3 gets none (3 >
            ' 3 is false).
            rowCount = dtSeries.Rows.Count
            For Each Row As DataRow In dtSeries.Rows
                bookId = Row.Item("BookId")
                ' Each series row names a book by BookId, and that book's header table is the
                ' table this branch reads.
                cveSerie = New CoreFoundation.eBOOK.BusinessLayer.CLS_Book().GetBook(bookId).HeaderTableName

                ' Every branch selects the same columns in the same order, which UNION needs to
                ' combine them.
                stSQL = stSQL + "Select CVE_BLOQ as BookId, NUM_DOC,RFC,RazonSocial,NombreComercial,InvoiceDate,FolioSerie,FolioNumber,TOT_Importe, IVACalculado,TotalaPagar, Descuento, numIVA, ISHimporte, IsGenerated, IsCancelled, CancelledOn,cxcFolioPoliza,cxcFolioPolizaCanc, MetodoDePago, Observaciones10,Propina FROM " & cveSerie & " WHERE (isGenerated = 1 AND (cxcFolioPoliza='' " &
                " or cxcFolioPoliza is NULL)) or (isCancelled = 1 AND (cxcFolioPolizaCanc=''  or cxcFolioPolizaCanc is NULL) AND (year(CancelledOn) = " & AnioProceso & " AND MONTH(CancelledOn) = " & MesProceso & ")) "

                stSQL = stSQL & IIf(rowCount > index, vbCrLf & strSeparador & vbCrLf, "")
                index = index + 1
            Next

            dtFacturasPdtesContabilizar = SqlHelper.ExecuteDatatable(stSQL, CONFIG.SystemConnectionString)


            ' With filtering on and a key set, only rows whose MetodoDePago equals the key are
            ' returned, as a copy that shares the schema.
            If ConfigInfo.FiltraFacturasAPolizas = "S" Then
                'FILTRO POR DGII
                If ConfigInfo.CveFiltroFacturasAPolizas <> "" Then
                    stSQL = stSQL & " AND MetodoDePago = '" & ConfigInfo.CveFiltroFacturasAPolizas & "'"

                    Dim filteredFacturasDT As DataTable = dtFacturasPdtesContabilizar.Clone
                    'aplica filtro manualmente, porque por la logica de los querys que necesitamos es complicado
                    Dim foundRows As DataRow() = dtFacturasPdtesContabilizar.Select("MetodoDePago = '" & ConfigInfo.CveFiltroFacturasAPolizas.Replace("'", "''") & "'")

                    If (Not (foundRows) Is Nothing) AndAlso (foundRows.Count > 0) Then

                        For Each row As DataRow In foundRows
                            filteredFacturasDT.ImportRow(row)
                        Next
                    End If

                    If Not filteredFacturasDT Is Nothing Then
                        ' The returned table gains an empty Boolean EstatusImportacion column; on
                        ' this path only the filtered copy gets it.
                        filteredFacturasDT.Columns.Add("EstatusImportacion", GetType(Boolean))
                    End If

                    Return filteredFacturasDT
                End If
            End If

            ' On the unfiltered path the column is added to dtFacturasPdtesContabilizar itself,
            ' which is the table returned.
            If Not dtFacturasPdtesContabilizar Is Nothing Then dtFacturasPdtesContabilizar.Columns.Add("EstatusImportacion", GetType(Boolean))

            Return dtFacturasPdtesContabilizar
        Catch ex As Exception
            MessageBox.Show("load_FacturasPdtesContabilizar: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Copies the five account keys into fields and returns True only when ConfigInfo exists and
    ''' the IVA 16% key is non-empty; the other keys may stay empty here. After an exception it
    ''' shows a message and falls through to the Boolean default, False.
    ''' </summary>
    Private Function ValidaConfigGral() As Boolean
        Try
            If Not ConfigInfo Is Nothing Then

                cuenta_IVA16 = ConfigInfo.CveCtaIva16
                cuenta_IVA11 = ConfigInfo.CveCtaIva11
                cuenta_Desctos = ConfigInfo.CveCtaDescuento
                cuenta_ISH = ConfigInfo.CveCtaISH
                cuenta_Propina = ConfigInfo.CveCtaPropinaFront

                If cuenta_IVA16 = "" Then
                    System.Windows.Forms.MessageBox.Show("Falta configurar en el book 'eConfigGral', cual será la Cuenta Contable para Iva 16%.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If
            Else

                System.Windows.Forms.MessageBox.Show("No está configurado en el book 'eConfigGral', cual será la Cuenta Contable para Iva 16%.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If

            Return True

        Catch ex As Exception
            MessageBox.Show("carga_dtcxcConfigGral: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads every eCuentaContable row with num_doc &gt; 0 into dt_CatalogoCuentas; on failure it
    ''' shows a message, increments HasAnError and leaves dt_CatalogoCuentas unassigned by this
    ''' call.
    ''' </summary>
    Private Sub carga_dtCatalogoCuentas()
        Dim query As String = ""
        Try
            query = "SELECT * FROM eCuentaContable "
            query = query & " WHERE num_doc > 0 "

            dt_CatalogoCuentas = SqlHelper.ExecuteDatatable(query, CONFIG.SystemConnectionString)
        Catch ex As Exception
            MessageBox.Show("carga_dtCatalogoCuentas: " & ex.Message)
            HasAnError += 1
        End Try

    End Sub

    ''' <summary>
    ''' Posts one entry per row that passes every check, or sets EstatusImportacion and Mensaje on
    ''' the row and moves on. StatusNotaCredito "F" treats rows as issued notes dated by
    ''' InvoiceDate, and "C" treats them as cancellations dated by CancelledOn. Any other value
    ''' skips the duplicate and period checks and goes straight to the ISH, client and concept
    ''' validations. An exception stops the whole loop.
    ''' </summary>
    Private Sub CicloPrincipal_Notas(ByVal StatusNotaCredito As String, ByVal RowsCiclo As DataRow())
        '1.- Validacion del Documento: que no exista ya en las Polizas contables; si existe se marca con su folio y se salta
        '2.- Validacion del RFC: Buscar en el eClient si tiene configurado una Cve. de Cta. Contable para Clientes
        '3.- Validacion de los conceptos de la Nota
        '4.- Validacion de ISH (Impuesto Sobre Hospedaje): Si hay ISH valida que la Cta. Contable para ISH este configurada en el Book: eConfigGral-SINF
        '5.- Si hay ISH, agrega el movimiento contable de ISH (Cargo si es Nota y Abono si es Cancelacion)
        Dim lCveCtaCliente As String = ""
        Try

            Dim index As Integer

            For Each Row As DataRow In RowsCiclo

                ' Array.IndexOf gives the row's position for the "N of M" progress text; DoEvents
                ' lets the form repaint while the loop runs.
                SetProgramMessage(String.Format("Procesando nota de credito {0} de {1}...", Array.IndexOf(RowsCiclo, Row) + 1, RowsCiclo.Length))
                Application.DoEvents()

                'Checa que la Nota No exista: si ya existe la salta
                If StatusNotaCredito = "F" Then 'Nota de Credito
                    Dim NumFactura As String
                    NumFactura = Row("FolioNumber")

                    Dim rowsPoliza As DataRow()

                    'MOSTRAMOS MENSAJE SI YA SE IMPORTO  LA NOTA
                    rowsPoliza = ePoliza_Dataset.HeaderTable.Select("NumReferencia=" & NumFactura & " AND TipoMovimiento = 'D' AND CveBusqueda1 = 'FAC'")
                    If Not rowsPoliza Is Nothing AndAlso rowsPoliza.Length > 0 Then
                        Dim NumPoliza As String = rowsPoliza(0).Item("NumPoliza").ToString().Trim()
                        Dim MesProceso As String = rowsPoliza(0).Item("MesProceso").ToString().Trim()
                        Dim FolioPoliza As String = rowsPoliza(0).Item("FolioPoliza").ToString().Trim()
                        Row("Mensaje") = "Nota de Crédito ya existe en la Póliza: " & NumPoliza & " en el Mes: " & MesProceso & " Folio: " & FolioPoliza

                        Dim cxcFolioPoliza As String = Row("cxcFolioPoliza").ToString().Trim()

                        ' When the document carries no folio ("" or "0"), the existing entry's
                        ' folio is saved to the stored document and to this row, so the document
                        ' records the entry already made.
                        If String.IsNullOrEmpty(cxcFolioPoliza) Or cxcFolioPoliza = "0" Then


                            Dim DocumentObj As New CoreFoundation.eBook.BusinessLayer.CLS_Book_Document(Book_PreFacturas)
                            DocumentObj.SetNumDocto(Row("Num_Doc"))

                            If DocumentObj.dtEnc.Rows.Count > 0 Then
                                DocumentObj.dtEnc.Rows(0)("cxcFolioPoliza") = FolioPoliza
                                DocumentObj.Save()
                            End If

                            Row("cxcFolioPoliza") = FolioPoliza

                        End If
                        Continue For

                    Else
                        'VALIDA EL MES Y AÑO
                        Dim FechaFactura As Date
                        Dim MesFactura As Integer
                        Dim AnioFactura As Integer


                        FechaFactura = (Row("InvoiceDate"))
                        MesFactura = Month(FechaFactura)
                        AnioFactura = Year(FechaFactura)

                        ' The comparison uses the form's process period; the MesProceso string
                        ' declared in the branch above is out of scope here. A note dated in month
                        ' 3 is rejected while the process month is 2.
                        If MesFactura <> MesProceso Or AnioFactura <> AnioProceso Then
                            Row("EstatusImportacion") = False
                            Row("Mensaje") = "Fecha de la Factura es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" & MesProceso & " y Anio: " & AnioProceso & " )"

                            Continue For
                        End If

                    End If

                ElseIf StatusNotaCredito = "C" Then 'Nota de Cancelacion
                    Dim cxcFolioPolizaCanc As String = Row("cxcFolioPolizaCanc").ToString().Trim()

                    ' This is a string comparison, so any value sorting after "0", such as "15",
                    ' counts as already posted, while "" and "0" go on to the header search.
                    If cxcFolioPolizaCanc > "0" Then
                        Row("EstatusImportacion") = False
                        Row("Mensaje") = "Cancelación ya existe en la Póliza: " & cxcFolioPolizaCanc

                        Continue For
                    Else
                        'Valida que el Folio no exista en el encabezado de las polizas
                        Dim NumFactura As String
                        NumFactura = Row("FolioNumber")

                        Dim rowsPoliza As DataRow()
                        ' Same duplicate test as for notes, but against CAN lines written for
                        ' cancellations.
                        rowsPoliza = ePoliza_Dataset.HeaderTable.Select("NumReferencia=" & NumFactura & " AND CveBusqueda1 = 'CAN' AND TipoMovimiento = 'D'")
                        If Not rowsPoliza Is Nothing AndAlso rowsPoliza.Length > 0 Then
                            Dim NumPoliza As String = rowsPoliza(0).Item("NumPoliza").ToString().Trim()
                            Dim MesProceso As String = rowsPoliza(0).Item("MesProceso").ToString().Trim()
                            Dim FolioPoliza As String = rowsPoliza(0).Item("FolioPoliza").ToString().Trim()
                            Row("EstatusImportacion") = False
                            Row("Mensaje") = "Cancelación ya existe en la Póliza: " & NumPoliza & " en el Mes: " & MesProceso & " Folio: " & FolioPoliza

                            ' Only a document without a cancellation folio gets the existing
                            ' entry's folio written back; a non-empty value is left as is.
                            If String.IsNullOrEmpty(cxcFolioPolizaCanc) Or cxcFolioPolizaCanc = "0" Then
                                Dim DocumentObj As New CoreFoundation.eBook.BusinessLayer.CLS_Book_Document(Book_PreFacturas)
                                DocumentObj.SetNumDocto(Row("Num_Doc"))

                                If DocumentObj.dtEnc.Rows.Count > 0 Then
                                    DocumentObj.dtEnc.Rows(0)("cxcFolioPolizaCanc") = FolioPoliza
                                    DocumentObj.Save()
                                End If

                                Row("cxcFolioPolizaCanc") = FolioPoliza
                            End If
                            Continue For
                        Else
                            'VALIDA EL MES Y AÑO
                            Dim FechaFacturaCanceladas As Date
                            Dim MesFacturaCanceladas As Integer
                            Dim AnioFacturasCanceladas As Integer
                            ' Cancellations are checked against the period of CancelledOn, not of
                            ' InvoiceDate.
                            FechaFacturaCanceladas = (Row("CancelledOn"))
                            MesFacturaCanceladas = Month(FechaFacturaCanceladas)
                            AnioFacturasCanceladas = Year(FechaFacturaCanceladas)

                            If MesFacturaCanceladas <> MesProceso Or AnioFacturasCanceladas <> AnioProceso Then
                                Row("EstatusImportacion") = False
                                Row("Mensaje") = "Fecha de la Cancelación es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" & MesProceso & " y Anio: " & AnioProceso & " )"

                                Continue For
                            End If

                        End If
                    End If
                End If

                'Variable para ISH, cuando sea el caso
                Dim amtISH As Double
                ' A DBNull ISH amount counts as zero; any non-zero amount needs cuenta_ISH
                ' configured before anything is posted for the row.
                amtISH = 0.0
                'Obtiene el importe de ISH de la Nota
                amtISH = IIf(IsDBNull(Row("ISHimporte")), 0, Row("ISHimporte"))

                If amtISH <> 0 Then
                    'Valida que se encuentre configurada la Cta. Contable para el ISH, sino marca la row.EstatusImportacion=FALSO
                    If cuenta_ISH = "" Then
                        Row("EstatusImportacion") = False
                        Row("Mensaje") = "La Factura tiene Impuesto Sobre Hospedaje, no está configurada la cuenta de ISH en el book 'eConfigGral'."
                        Continue For
                    End If

                End If


                'DEFINE CVE CTA. DEL CLIENTE POR EL RFC
                Dim strRFC As String = Row("RFC")
                Dim rowsCliente As DataRow()

                lCveCtaCliente = ""
                ' The client account is the CveCtaContable of the first dt_eClient row whose RFC
                ' matches. No match or a blank key rejects the row and raises
                ' lMsjeCveCtaClienteVacia.
                rowsCliente = dt_eClient.Select("RFC = '" & strRFC & "'")
                If Not rowsCliente Is Nothing AndAlso rowsCliente.Count > 0 Then
                    lCveCtaCliente = rowsCliente(0).Item("CveCtaContable").ToString().Trim()
                End If

                If lCveCtaCliente = "" Then
                    Row("EstatusImportacion") = False
                    Row("Mensaje") = "RFC no tiene configurado CveCtaContable en el Catálogo de Clientes"
                    lMsjeCveCtaClienteVacia = True
                    Continue For

                End If


                'VALIDA QUE EXISTA LA CUENTA CONTABLE EN EL CATALOGO
                Dim foundRows() As DataRow
                ' The account must exist in the catalog at NivelSum 8. The value is converted from
                ' its trimmed text, so "8" passes and "7" is rejected.
                foundRows = dt_CatalogoCuentas.Select("CveCtaContable = '" & lCveCtaCliente & "'")

                If Not foundRows Is Nothing AndAlso foundRows.Length > 0 Then
                    Dim NivelSum As Double = foundRows(0).Item("NivelSum").ToString().Trim()

                    If NivelSum <> 8 Then
                        Row("EstatusImportacion") = False
                        Row("Mensaje") = "CveCtaContable configurada en este cliente, no es de Nivel 8 en el Catalogo de Cuentas"
                        Continue For
                    End If

                Else
                    Row("EstatusImportacion") = False
                    Row("Mensaje") = "CveCtaContable configurada en este cliente, no existe en el Catalogo de Cuentas"
                    Continue For

                End If

                'VALIDA LOS CONCEPTOS DE LA NOTA
                Dim StatusConceptos As String = ""
                ' valida_ConceptosFactura returns an empty string when the concepts pass; any
                ' other text is the reason and goes into Mensaje.
                StatusConceptos = valida_ConceptosFactura(Row("num_Doc"))
                If StatusConceptos <> "" Then
                    Row("EstatusImportacion") = False
                    Row("Mensaje") = "msjeErrConceptos: " & StatusConceptos
                    Continue For
                End If

                'Obtiene el Folio de las Polizas, para asignarlo a los movimientos y al Encabezado
                Dim clsPolizas As New LORVAVEX.MINETRA.SinfCore.BusinessLayer.CLS_ImportaPolizaBAL()
                Dim PolizaFolio As Integer = 0
                ' The folio is taken only after every validation has passed, and all lines of this
                ' entry carry it. If the entry ends unbalanced the folio is handed back through
                ' DescuentaFolio below.
                PolizaFolio = clsPolizas.obtenSiguienteFolioPoliza(AnioProceso, MesProceso, 0)


                insertaMovto_NotaAbono("F", StatusNotaCredito, Row, lCveCtaCliente, PolizaFolio)

                'Obtiene la Cta.Contable para IVA 
                Dim CveCtaIva As String = IIf(Row("numIVA") = 16, cuenta_IVA16, cuenta_IVA11)

                'Inserta linea de IVA en la Póliza de CxC por NotaCredito
                insertaMovto_NotaIVA(StatusNotaCredito, Row, CveCtaIva, PolizaFolio)

                'Obtener los renglones detalle de conceptos que tiene la Nota
                Dim RowsDetalle As DataRow()
                ' The concept lines come from the dtFacturasDetalles rows sharing this Num_Doc;
                ' the number passed to insertaMovto_NotaConcepto starts at 3 and rises by one per
                ' concept.
                RowsDetalle = dtFacturasDetalles.Select("Num_Doc = " & Row("num_Doc"))

                If Not RowsDetalle Is Nothing AndAlso RowsDetalle.Length > 0 Then

                    Dim index_concepto = 3
                    Dim RowDetalle As DataRow
                    For Each RowDetalle In RowsDetalle

                        insertaMovto_NotaConcepto(StatusNotaCredito, Row, RowDetalle, PolizaFolio, index_concepto)
                        index_concepto += 1

                    Next
                End If


                ' ISH is posted as a Cargo for a note, using InvoiceDate, and as an Abono for a
                ' cancellation, using CancelledOn, the side opposite to the client line in each
                ' case.
                If amtISH <> 0 Then
                    'INSERTA LA LINEA DEL IMPORTE DE ISHimporte
                    If StatusNotaCredito = "F" Then
                        insertaMovto_ISH("Cargo", Row, cuenta_ISH, PolizaFolio, Row("InvoiceDate").ToString().Trim())
                    End If
                    If StatusNotaCredito = "C" Then
                        insertaMovto_ISH("Abono", Row, cuenta_ISH, PolizaFolio, Row("CancelledOn").ToString().Trim())
                    End If
                End If

                'Valida si la Poliza quedo balanceada (Cargos y Abonos deben dar Cero en total)
                Dim RowsMovtosByFolio() As DataRow
                ' Every header row carrying this folio in this entry's period counts; entries of
                ' other periods with the same folio number are left out.
                RowsMovtosByFolio = ePoliza_Dataset.HeaderTable.Select("FolioPoliza=" & PolizaFolio & " AND MesProceso=" & DateAndTime.Month(fechaPoliza_) & " AND AnioProceso=" & DateAndTime.Year(fechaPoliza_))

                Dim SumCargos As Double = 0.0
                Dim SumCreditos As Double = 0.0
                For index = 0 To RowsMovtosByFolio.Length - 1

                    ' A DBNull amount adds zero to its sum.
                    SumCargos += IIf(IsDBNull(RowsMovtosByFolio(index).Item("cargo")), 0, RowsMovtosByFolio(index).Item("cargo"))
                    SumCreditos += IIf(IsDBNull(RowsMovtosByFolio(index).Item("credito")), 0, RowsMovtosByFolio(index).Item("credito"))

                Next index

                'Si la poliza quedo descuadrada, eliminarla y notificarlo al usuario
                Dim round_Cargos As Double = Math.Round(SumCargos, 2)
                ' Balance is tested on sums rounded to two decimals: cargos of 100.004 and
                ' créditos of 100.001 both round to 100.00 and count as balanced.
                Dim round_Creditos As Double = Math.Round(SumCreditos, 2)
                If round_Cargos <> round_Creditos Then
                    'Elimino la Póliza por estar descuadrada y restauro el Folio
                    Dim serie_Matricula As String = clsPolizas.ObtenSerieMatricula(AnioProceso, MesProceso)
                    Dim clsMatricula As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_MatriculaBAL()
                    ' The period's series is passed to DescuentaFolio, and every line gathered for
                    ' this folio and period is then deleted from HeaderTable.
                    clsMatricula.DescuentaFolio(serie_Matricula)

                    'BORRAR LOS MOVIMIENTOS DE LA POLIZA DESCUADRADA
                    For index = 0 To RowsMovtosByFolio.Length - 1
                        RowsMovtosByFolio(index).Delete()
                    Next

                    'REGISTRO EN LA BITACORA
                    Dim lBitacora As New CoreFoundation.eBook.BusinessLayer.CLS_Bitacora()
                    Dim newBitacora As New CoreFoundation.eBook.EntityObjects.CLS_Bitacora_Info
                    newBitacora.LogDate = Now
                    ' The log entry has LogType 99 and holds the document's serie-folio and both
                    ' rounded totals; the same text is appended to the row's Mensaje.
                    newBitacora.LogType = 99
                    newBitacora.Message = "pólizaDescuadrada: " & Row("FolioSerie").ToString().Trim() & "-" & Row("FolioNumber").ToString().Trim() & " Cargos:$" & Round(SumCargos, 2) & " Créditos:$" & Round(SumCreditos, 2)

                    lBitacora.Save(newBitacora)

                    'NOTIFICAR LA CANCELACION AL USUARIO PARA QUE LA IMPORTE MANUALMENTE
                    Row("EstatusImportacion") = False
                    Row("Mensaje") = Row("Mensaje") & "pólizaDescuadrada: " & Row("FolioSerie").ToString().Trim() & "-" & Row("FolioNumber").ToString().Trim() & " Cargos:$" & Round(SumCargos, 2) & " Créditos:$" & Round(SumCreditos, 2)
                Else
                    'Marcar el documento con el Folio de la Polizas Contable creada
                    If StatusNotaCredito = "F" Then

                        ' The new folio goes into cxcFolioPoliza for notes or cxcFolioPolizaCanc
                        ' for cancellations, both on the stored document and on this row. These
                        ' are the columns load_FacturasPdtesContabilizar tests for empty.
                        Dim DocumentObj As New CoreFoundation.eBook.BusinessLayer.CLS_Book_Document(Book_PreFacturas)
                        DocumentObj.SetNumDocto(Row("Num_Doc"))

                        If DocumentObj.dtEnc.Rows.Count > 0 Then
                            DocumentObj.dtEnc.Rows(0)("cxcFolioPoliza") = PolizaFolio
                            DocumentObj.Save()
                        End If

                        Row("cxcFolioPoliza") = PolizaFolio

                    End If
                    If StatusNotaCredito = "C" Then
                        Dim DocumentObj As New CoreFoundation.eBook.BusinessLayer.CLS_Book_Document(Book_PreFacturas)
                        DocumentObj.SetNumDocto(Row("Num_Doc"))

                        If DocumentObj.dtEnc.Rows.Count > 0 Then
                            DocumentObj.dtEnc.Rows(0)("cxcFolioPolizaCanc") = PolizaFolio
                            DocumentObj.Save()
                        End If

                        Row("cxcFolioPolizaCanc") = PolizaFolio

                    End If

                    ' A posted row ends with EstatusImportacion True and the folio in Mensaje.
                    Row("EstatusImportacion") = True
                    Row("Mensaje") = "<SI> Importada Folio: " & PolizaFolio
                    index += 1

                    Application.DoEvents()
                End If
            Next

        Catch ex As Exception
            ' Rows after the failing one keep whatever status they had before this call.
            MessageBox.Show("CicloPrincipal_Notas:" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the client line (NumMovimiento 1, TipoMovimiento D) of an entry to HeaderTable. A note
    ''' credits the client account with its total and a cancellation charges it, so a note totalling
    ''' 1160 gives Cargo 0 and Credito 1160.
    ''' </summary>
    Private Sub insertaMovto_NotaAbono(ByVal TipoMovto As String, ByVal StatusNotaCredito As String, ByVal rowFactura As DataRow, ByVal CveCtaContable As String, ByVal nextPolizaFolio As Integer)
        'Inserta el Header - Cuentas por Cobrar (FAC/CAN)
        Try
            Dim rowInsert As DataRow
            rowInsert = ePoliza_Dataset.HeaderTable.NewRow

            ' FAC or CAN in CveBusqueda1 is what the duplicate checks in CicloPrincipal_Notas
            ' search for.
            rowInsert.Item("CveBusqueda1") = "FAC" 'fac/can 
            rowInsert.Item("CveBusqueda2") = "FAC" 'serie/IVA 
            If StatusNotaCredito = "C" Then
                rowInsert.Item("CveBusqueda1") = "CAN" 'fac/can 
                rowInsert.Item("CveBusqueda2") = "CAN" 'serie/IVA 
            End If

            rowInsert.Item("Estatus") = "P"
            rowInsert.Item("CveCtaContable") = CveCtaContable
            rowInsert.Item("CveDepartamento") = "50"
            rowInsert.Item("EstatusDet") = 0 'Monedero = "Moneda Nacional"

            rowInsert.Item("ReferenciaMovto") = "NOTA/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & " " & rowFactura.Item("NombreComercial")
            If StatusNotaCredito = "C" Then
                rowInsert.Item("ReferenciaMovto") = "CANCELA NOTA/" & rowFactura.Item("FolioSerie") & rowFactura.Item("FolioNumber") & rowFactura.Item("NombreComercial")
            End If
            ' FechaPoliza is the invoice date for a note and the cancellation date for a
            ' cancellation; FechaDocumento stays the invoice date in both cases.
            rowInsert.Item("FechaPoliza") = rowFactura.Item("InvoiceDate")
            If StatusNotaCredito = "C" Then
                rowInsert.Item("FechaPoliza") = rowFactura.Item("CancelledOn")
            End If
            rowInsert.Item("FechaMovto") = Now
            rowInsert.Item("FechaDocumento") = rowFactura.Item("InvoiceDate")
            rowInsert.Item("FolioPoliza") = nextPolizaFolio
            rowInsert.Item("NumPoliza") = rowFactura.Item("FolioNumber")
            rowInsert.Item("IdCapturaContable") = idCaptura_PolizaCxC
            rowInsert.Item("NumMovimiento") = 1

            'Importe total de la Nota
            Dim TotalMovto As Double = 0.0
            ' The total is taken from GranTotal when dtFacturas has that column, otherwise from
            ' TotalAPagar.
            If dtFacturas.Columns.Contains("GranTotal") Then
                TotalMovto = CType(rowFactura.Item("GranTotal"), Double)
            Else
                TotalMovto = CType(rowFactura.Item("TotalAPagar"), Double)
            End If
            If StatusNotaCredito <> "C" Then
                rowInsert.Item("Cargo") = 0
                rowInsert.Item("Credito") = TotalMovto
            Else
                rowInsert.Item("Cargo") = TotalMovto
                rowInsert.Item("Credito") = 0
            End If
            rowInsert.Item("NumReferencia") = rowFactura.Item("FolioNumber")
            rowInsert.Item("TipoMovimiento") = "D" 'Cta.Clientes = "D"
            rowInsert.Item("ReferPoliza") = ""
            ' The period columns come from fechaPoliza_, the same values the balance check in
            ' CicloPrincipal_Notas filters on, so this line is counted in that check.
            Dim MesProceso As Integer = Month(fechaPoliza_)
            Dim AnioProceso As Integer = Year(fechaPoliza_)
            rowInsert.Item("MesProceso") = MesProceso
            rowInsert.Item("AnioProceso") = AnioProceso
            ' The line is only added to the in-memory table; this method writes nothing to the
            ' database.
            ePoliza_Dataset.HeaderTable.Rows.Add(rowInsert)

        Catch ex As Exception
            MessageBox.Show("insertaMovto_NotaAbono: " & ex.Message)
        End Try
    End Sub

#End Region

End Class
