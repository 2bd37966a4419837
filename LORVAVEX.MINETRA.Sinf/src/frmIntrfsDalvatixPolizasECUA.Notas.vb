#Region "Imports"

Imports System.Data.Common

Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.Sinf.LogicLayer

Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports LORVAVEX.MINETRA.CoreFoundation.Comprobantes
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks

#End Region


Partial Public Class frmIntrfsDalvatixPolizasECUA
	Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

#Region "Declaraciones"

    ''' <summary>
    ''' Client catalogue searched by RFC to find the client's CveCtaContable; the first matching row
    ''' wins.
    ''' </summary>
    Dim dt_eClient As DataTable

    ''' <summary>
    ''' Its HeaderTable gets every movement row built here, and the main loop also queries it to
    ''' spot notes already imported and to total a folio's charges and credits.
    ''' </summary>
    Dim ePoliza_Dataset As CLS_BookDataset
    ''' <summary>
    ''' Stamped into IdCapturaContable on every movement row these methods create.
    ''' </summary>
    Dim idCaptura_PolizaCxC As Integer
    ''' <summary>
    ''' Set True when a note is rejected because its client has no CveCtaContable; nothing in these
    ''' methods resets it.
    ''' </summary>
    Dim lMsjeCveCtaClienteVacia As Boolean
    ''' <summary>
    ''' Copied unchanged into the versPoliza column of every inserted movement row.
    ''' </summary>
    Dim versPoliza As String
    ''' <summary>
    ''' Journal date for the note being processed, set per note by the period check. The insert
    ''' methods take MesProceso and AnioProceso from it, so it must be assigned before they are
    ''' called.
    ''' </summary>
    Dim fechaPoliza_ As Date
#End Region


#Region "Ciclos"


    ''' <summary>
    ''' For each note row, sets EstatusImportacion and Mensaje to record its outcome.
    ''' StatusNotaCredito "F" imports issued notes dated by InvoiceDate; "C" imports cancellations
    ''' dated by CancelledOn, with the entry's signs reversed.
    ''' </summary>
    Private Sub CicloPrincipal_Notas(ByVal StatusNotaCredito As String, ByVal RowsCiclo() As DataRow)

        Dim CveCtaEcuaContable As String = ""

        Try

            Dim t As Integer = 0
            For Each ddRow As DataRow In RowsCiclo

                ' t only advances after a successful import at the end of the loop; the progress
                ' message shows the note's position in the batch.
                SetProgramMessage($"Procesando nota de credito {Array.IndexOf(RowsCiclo, ddRow) + 1} de {RowsCiclo.Length}...")
                ' Lets the form repaint the progress message and stay responsive during a long
                ' batch.
                Application.DoEvents()

                'VALIDACION para verificar si ya esta IMPORTADA ... por modo de lOperacion ( C- nota cancelada ) ( F - nota facturada )
                If StatusNotaCredito = "F" Then

                    ' The filter uses NumReferencia without quotes, so FolioNumber must be numeric
                    ' text. The client line written by insertaMovto_NotaAbono is the only row here
                    ' carrying NumReferencia = folio, TipoMovimiento 'D' and CveBusqueda1 'FAC',
                    ' so a match means this note already has an entry.
                    Dim noFact As String = ddRow.Item("FolioNumber")
                    Dim filtro As String = "NumReferencia=" & noFact & " AND TipoMovimiento = 'D'"
                    filtro = filtro + " AND CveBusqueda1 = 'FAC'"
                    Dim dt As DataRow() = ePoliza_Dataset.HeaderTable.Select(filtro)

                    If dt IsNot Nothing AndAlso dt.Length > 0 Then
                        Dim Num_poliza As String = dt(0)("NumPoliza").ToString.Trim()
                        Dim Mes_Poliza As String = dt(0)("MesProceso").ToString.Trim()
                        Dim Folio_Poliza As String = dt(0)("FolioPoliza").ToString.Trim()

                        ' The note is marked as not imported even when the existing folio is only
                        ' being written back to the document below.
                        ddRow.Item("EstatusImportacion") = False
                        ddRow.Item("Mensaje") = "Nota de Crédito ya existe en la Póliza: " + Num_poliza + " en el Mes: " + Mes_Poliza + " Folio: " + Folio_Poliza

                        Dim folPoliza As String = ddRow.Item("cxcFolioPoliza").ToString.Trim()
                        ' An empty or "0" cxcFolioPoliza means the document was never linked to a
                        ' folio, so it is linked to the existing entry instead of getting a new
                        ' one.
                        Dim blNotExists_FolioPoliza As Boolean = String.IsNullOrEmpty(folPoliza) Or folPoliza = "0"
                        If Not blNotExists_FolioPoliza Then
                            Continue For
                        End If

                        '+ Intenta establecer el No. de Póliza + Ciclo Principal
                        Dim objfac As New CLS_Book_Document(Book_PreFacturas)
                        ' Loads the pre-invoice by Num_Doc; the folio is written and saved only
                        ' when a header row was found.
                        objfac.SetNumDocto(ddRow.Item("Num_Doc"))


                        If objfac.dtEnc.Rows.Count > 0 Then
                            objfac.dtEnc.Rows(0)("cxcFolioPoliza") = Folio_Poliza
                            objfac.Save()
                        End If


                        ddRow.Item("cxcFolioPoliza") = Folio_Poliza

                        Continue For

                    End If

                    ' CDate on a null InvoiceDate throws, and the outer Catch then ends the whole
                    ' remaining batch.
                    Dim fechaMovto As Date = CDate(ddRow.Item("InvoiceDate"))

                    'Validar que el mes de la fechaMovto, sea igual al mes en el Sistema, (MesProceso, AnioProceso)
                    'VALIDACION periodo esta OK
                    Dim oMes As Int32 = Month(fechaMovto)
                    Dim oAnio As Int32 = Year(fechaMovto)

                    ' Example with process month 5: a note in month 5 of the process year is dated
                    ' the 1st of month 5 at noon. Month 7 of the same year, or any month of a
                    ' later year, keeps the note's own date. Month 3 of the same year is rejected.
                    If oMes = MesProceso And oAnio = AnioProceso Then

                        fechaPoliza_ = New Date(AnioProceso, MesProceso, 1, 12, 0, 0)

                    Else

                        'Fecha de Cancelación en el Siguiente Periodo
                        If (oMes > MesProceso And oAnio >= AnioProceso) Or (oAnio > AnioProceso) Then

                            fechaPoliza_ = fechaMovto

                        Else

                            ' Notes from a period before the process month and year can't be
                            ' posted and are skipped.
                            ddRow.Item("EstatusImportacion") = False
                            ddRow.Item("Mensaje") = "Fecha de la Factura es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" & MesProceso & " y Anio: " & AnioProceso & " )"
                            Continue For

                        End If


                    End If


                End If

                'VALIDACION NOTAS DE CANCELACION
                If StatusNotaCredito = "C" Then

                    ' This is a string comparison: an empty value or "0" passes, while values such
                    ' as "1" or "25" sort after "0", so the cancellation counts as already posted.
                    Dim tmp_Poliza As String = ddRow.Item("cxcFolioPolizaCanc").ToString.Trim()
                    If tmp_Poliza > "0" Then
                        ddRow.Item("EstatusImportacion") = False
                        ddRow.Item("Mensaje") = "Cancelación ya existe en la Póliza: " + tmp_Poliza
                        Continue For
                    End If

                    Dim NotaFolio As String = ddRow.Item("FolioNumber")
                    ' Same duplicate test as for issued notes, but against the 'CAN' client line
                    ' that a cancellation writes.
                    Dim filtro As String = "NumReferencia=" & NotaFolio & " AND CveBusqueda1 = 'CAN'" & " AND TipoMovimiento = 'D'"

                    Dim dt As DataRow() = ePoliza_Dataset.HeaderTable.Select(filtro)

                    If dt IsNot Nothing AndAlso dt.Length > 0 Then

                        Dim Num_poliza As String = dt(0)("NumPoliza").ToString.Trim()
                        Dim Mes_Poliza As String = dt(0)("MesProceso").ToString.Trim()
                        Dim Folio_Poliza As String = dt(0)("FolioPoliza").ToString.Trim()

                        ddRow.Item("EstatusImportacion") = False
                        ddRow.Item("Mensaje") = "Cancelación ya existe en la Póliza: " + Num_poliza + " en el Mes: " + Mes_Poliza + " Folio: " + Folio_Poliza

                        Dim blNotExists_FolioPoliza As Boolean = String.IsNullOrEmpty(tmp_Poliza) Or tmp_Poliza = "0"
                        If Not blNotExists_FolioPoliza Then
                            Continue For
                        End If

                        '+ Intenta establecer el No. de Póliza + Ciclo Princiapal
                        Dim objfac As New CLS_Book_Document(Book_PreFacturas)
                        objfac.SetNumDocto(ddRow.Item("Num_Doc"))

                        If objfac.dtEnc.Rows.Count > 0 Then
                            objfac.dtEnc.Rows(0)("cxcFolioPolizaCanc") = Folio_Poliza
                            objfac.Save()
                        End If

                        ddRow.Item("cxcFolioPolizaCanc") = Folio_Poliza

                        Continue For

                    End If

                    ' Cancellations follow the same period rules, using the cancellation date
                    ' instead of the invoice date.
                    Dim fechaMovto As Date = CDate(ddRow.Item("CancelledOn"))

                    'Validar que el mes de la fechaMovto, sea igual al mes en el Sistema, (MesProceso, AnioProceso)
                    'VALIDACION periodo esta OK
                    Dim oMes As Int32 = Month(fechaMovto)
                    Dim oAnio As Int32 = Year(fechaMovto)

                    If oMes = MesProceso And oAnio = AnioProceso Then

                        fechaPoliza_ = New Date(AnioProceso, MesProceso, 1, 12, 0, 0)

                    Else

                        'Fecha de Cancelación en el Siguiente Periodo
                        If (oMes > MesProceso And oAnio >= AnioProceso) Or (oAnio > AnioProceso) Then

                            fechaPoliza_ = fechaMovto

                        Else

                            ddRow.Item("EstatusImportacion") = False
                            ddRow.Item("Mensaje") = "Fecha de la Cancelación es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" & MesProceso & " y Anio: " & AnioProceso & " )"
                            Continue For

                        End If


                    End If


                End If

                'VALIDACION otros impuestos
                Dim blnIsh As Double = 0
                ' IIf evaluates both arguments, and a null ISH amount counts as 0. Any nonzero
                ' amount, negative included, requires cuenta_ISH to be configured.
                blnIsh = IIf(IsDBNull(ddRow.Item("ISHimporte")), 0, ddRow.Item("ISHimporte"))

                If blnIsh <> 0 Then
                    If cuenta_ISH = "" Then
                        ddRow.Item("EstatusImportacion") = False
                        ddRow.Item("Mensaje") = "La Factura tiene Impuesto Sobre Hospedaje, no está configurada la cuenta de ISH en el book 'eConfigGral'."
                        Continue For
                    End If

                End If

                '+++Cuenta de Cliente
                Dim RFC_Cliente As String = ddRow.Item("RFC")

                CveCtaEcuaContable = ""

                Dim dr_eClient As DataRow()
                ' The RFC is quoted inside the filter text; when no row matches, the account stays
                ' empty and the note is rejected below.
                dr_eClient = dt_eClient.Select("RFC = '" + RFC_Cliente + "'")

                If Not dr_eClient Is Nothing Then
                    If dr_eClient.Length > 0 Then
                        CveCtaEcuaContable = dr_eClient(0)("CveCtaContable").ToString.Trim
                    End If
                End If

                If CveCtaEcuaContable = "" Then
                    ddRow.Item("EstatusImportacion") = False
                    ddRow.Item("Mensaje") = "RFC no tiene configurado CveCtaContable en el Catálogo de Clientes"
                    lMsjeCveCtaClienteVacia = True
                    Continue For
                Else
                    'VALIDAR que la cuenta contable configurada en el cliente, ESTE dada de ALTA en el catalogo.
                    'si no esta dada de alta en el catalogo, manda un msje de error y brinca al siguiente.
                    Dim dr_CatalogoCuentas As DataRow()
                    dr_CatalogoCuentas = dt_CatalogoCuentas.Select("CveCtaContable = '" + CveCtaEcuaContable + "'")

                    If dr_CatalogoCuentas IsNot Nothing AndAlso dr_CatalogoCuentas.Length > 0 Then

                        ' NivelSum is converted through its text to a number; only accounts at
                        ' level 8 are accepted for the client line.
                        Dim nivel As Double = dr_CatalogoCuentas(0)("NivelSum").ToString.Trim

                        If nivel <> 8 Then
                            ddRow.Item("EstatusImportacion") = False
                            ddRow.Item("Mensaje") = "CveCtaContable configurada en este cliente, no es de Nivel 8 en el Catalogo de Cuentas"
                            Continue For
                        End If

                    Else
                        ddRow.Item("EstatusImportacion") = False
                        ddRow.Item("Mensaje") = "CveCtaContable configurada en este cliente, no existe en el Catalogo de Cuentas"
                        Continue For
                    End If
                End If


                Dim msjeErrConceptos As String = ""
                ' A non-empty result holds the concept error text, and the note is rejected with
                ' it.
                msjeErrConceptos = valida_ConceptosFactura(ddRow.Item("num_Doc"))

                If msjeErrConceptos <> "" Then
                    ddRow.Item("EstatusImportacion") = False
                    ddRow.Item("Mensaje") = "msjeErrConceptos: " + msjeErrConceptos
                    Continue For
                End If


                '+FOLIO DE POLIZA
                Dim NextPolizafolio As Integer = 0
                Dim ofiscT As New CLS_ImportaPolizaBAL
                ' Reserves the next folio for the year and month of fechaPoliza_, which can be a
                ' later period than the process month.
                NextPolizafolio = ofiscT.obtenSiguienteFolioPoliza(Year(fechaPoliza_), Month(fechaPoliza_), 0)

                '+MOVTOS DE POLIZA
                insertaMovto_NotaAbono("F", StatusNotaCredito, ddRow, CveCtaEcuaContable, NextPolizafolio)
                ' Adds movement 1 (client) and movement 2 (IVA). numIVA 16 picks cuenta_IVA16; any
                ' other value picks cuenta_IVA11.
                insertaMovto_NotaIVA(StatusNotaCredito, ddRow, IIf(ddRow.Item("numIVA") = 16, cuenta_IVA16, cuenta_IVA11), NextPolizafolio)


                Dim drDetalles() As DataRow = dtFacturasDetalles.Select("Num_Doc = " & ddRow.Item("num_Doc"))

                If Not drDetalles Is Nothing Then
                    If drDetalles.Length > 0 Then
                        ' The counter starts at 3 because the client and IVA lines already use
                        ' NumMovimiento 1 and 2. It rises by one per detail row of the document.
                        Dim conta As Integer = 3
                        For Each drDetalle As DataRow In drDetalles
                            insertaMovto_NotaConcepto(StatusNotaCredito, ddRow, drDetalle, NextPolizafolio, conta)
                            conta += 1
                        Next

                    End If
                End If


                '+++ ISH (credito)
                If blnIsh <> 0 Then

                    If StatusNotaCredito = "F" Then
                        ' The ISH line uses the note's real document date, not fechaPoliza_, and
                        ' is a charge for issued notes and a credit for cancellations.
                        insertaMovto_ISH("Cargo", ddRow, cuenta_ISH, NextPolizafolio, CDate(ddRow.Item("InvoiceDate").ToString.Trim))
                    End If

                    If StatusNotaCredito = "C" Then
                        insertaMovto_ISH("Abono", ddRow, cuenta_ISH, NextPolizafolio, CDate(ddRow.Item("CancelledOn").ToString.Trim))
                    End If

                End If

                'VALIDACION poliza cuadrada --|

                Dim dr_Poliza_part As DataRow() = ePoliza_Dataset.HeaderTable.Select("FolioPoliza=" & NextPolizafolio & " AND MesProceso=" & Month(fechaPoliza_) & " AND AnioProceso=" & Year(fechaPoliza_))

                ' The sum covers every row carrying this folio in this period. Null amounts count as 0.
                Dim oCargos As Double = 0.0
                ' These totals include rows already in the table with the same folio and period,
                ' not only the rows added for this note.
                Dim oAbonos As Double = 0.0

                ' Each total is rounded to 2 decimals before they are compared. For example,
                ' 116.004 against 116.001 becomes 116.00 against 116.00 and counts as balanced,
                ' while 116.00 against 100.00 triggers the rollback.
                For i As Integer = 0 To dr_Poliza_part.Length - 1
                    oCargos += IIf(IsDBNull(dr_Poliza_part(i)("cargo")), 0, dr_Poliza_part(i)("cargo"))
                    oAbonos += IIf(IsDBNull(dr_Poliza_part(i)("credito")), 0, dr_Poliza_part(i)("credito"))
                Next i

                'Validar si la Póliza cuadra
                If Math.Round(oCargos, 2) <> Math.Round(oAbonos, 2) Then

                    'obtenSerie y Matricula
                    Dim nomSerie As String = ofiscT.ObtenSerieMatricula(CStr(Year(fechaPoliza_)), CStr(Month(fechaPoliza_)))
                    Dim matricBZ As New CLS_MatriculaBAL
                    ' Hands the reserved folio back to the series so the sequence has no gap left
                    ' by the rejected note.
                    matricBZ.DescuentaFolio(nomSerie)

                    '-|Restar el Folio en ePoliza_Header y ePoliza_Det
                    For i As Integer = 0 To dr_Poliza_part.Length - 1
                        ' Removes every row of the unbalanced folio so no partial entry stays
                        ' behind; DataRow.Delete drops rows still in the Added state from the
                        ' table outright.
                        dr_Poliza_part(i).Delete()
                    Next i

                    '+BITACORA
                    Dim bz As New CLS_Bitacora
                    Dim cLog As New CLS_Bitacora_Info
                    cLog.LogDate = Now
                    cLog.LogType = 99
                    cLog.Message = "pólizaDescuadrada: " & ddRow.Item("FolioSerie").ToString.Trim & "-" & ddRow.Item("FolioNumber").ToString.Trim & " Cargos:$" & Math.Round(oCargos, 2) & " Créditos:$" & Math.Round(oAbonos, 2)

                    CLS_Bitacora.Save(cLog)

                    ddRow.Item("EstatusImportacion") = False
                    ' The imbalance text is appended to whatever Mensaje already held, and the
                    ' same text goes to the log record above.
                    ddRow.Item("Mensaje") = ddRow.Item("Mensaje") & "pólizaDescuadrada: " & ddRow.Item("FolioSerie").ToString.Trim & "-" & ddRow.Item("FolioNumber").ToString.Trim & " Cargos:$" & Math.Round(oCargos, 2) & " Créditos:$" & Math.Round(oAbonos, 2)

                    Continue For

                End If


                ' Writing the folio onto the pre-invoice sets cxcFolioPoliza for issued notes or
                ' cxcFolioPolizaCanc for cancellations, which the duplicate checks read on later
                ' runs.
                If StatusNotaCredito = "F" Then

                    Dim objfac As New CLS_Book_Document(Book_PreFacturas)
                    objfac.SetNumDocto(ddRow.Item("Num_Doc"))

                    If objfac.dtEnc.Rows.Count > 0 Then
                        objfac.dtEnc.Rows(0)("cxcFolioPoliza") = NextPolizafolio
                        objfac.Save()
                    End If

                    ddRow.Item("cxcFolioPoliza") = NextPolizafolio

                End If


                If StatusNotaCredito = "C" Then

                    Dim objfac As New CLS_Book_Document(Book_PreFacturas)
                    objfac.SetNumDocto(ddRow.Item("Num_Doc"))

                    If objfac.dtEnc.Rows.Count > 0 Then
                        objfac.dtEnc.Rows(0)("cxcFolioPolizaCanc") = NextPolizafolio
                        objfac.Save()
                    End If

                    ddRow.Item("cxcFolioPolizaCanc") = NextPolizafolio

                End If


                ' Reached only when every check passed and the entry balanced.
                ddRow.Item("EstatusImportacion") = True
                ddRow.Item("Mensaje") = "<SI> Importada Folio: " & NextPolizafolio
                t += 1

                Application.DoEvents()

            Next

        Catch ex As Exception
            ' The Try wraps the whole loop, so one exception stops all remaining notes; rows
            ' already processed keep their status and message.
            MessageBox.Show("CicloPrincipal_Notas:" + ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Builds movement 1, the client account line. Its NumReferencia, TipoMovimiento and
    ''' CveBusqueda1 values are what the main loop's duplicate filters search for.
    ''' </summary>
    Private Sub insertaMovto_NotaAbono(ByVal TipoMovto As String, ByVal StatusNotaCredito As String,
                                       ByVal rowFactura As DataRow, ByVal CveCtaContable As String, ByVal nextPolizaFolio As Integer)


        Try

            Dim polizaRowNew As DataRow = ePoliza_Dataset.HeaderTable.NewRow()
            polizaRowNew("CveBusqueda1") = "FAC"
            polizaRowNew("CveBusqueda2") = "FAC"
            ' Both search keys switch to "CAN" only for cancellations; any other status keeps
            ' "FAC".
            If StatusNotaCredito = "C" Then polizaRowNew("CveBusqueda1") = "CAN" : polizaRowNew("CveBusqueda2") = "CAN"
            polizaRowNew("Estatus") = "P" '"Activo"
            polizaRowNew("CveCtaContable") = CveCtaContable
            polizaRowNew("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)

            polizaRowNew("CveDepartamento") = "50"
            polizaRowNew("EstatusDet") = 0 '"No Afectada"

            ' The reference joins series, folio and trade name; for cancellations no space
            ' separates the folio from the name.
            polizaRowNew("ReferenciaMovto") = "NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial")
            If StatusNotaCredito = "C" Then polizaRowNew("ReferenciaMovto") = "CANCELA NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial")

            polizaRowNew("FechaPoliza") = rowFactura("InvoiceDate")
            If StatusNotaCredito = "C" Then polizaRowNew("FechaPoliza") = rowFactura("CancelledOn")

            polizaRowNew("FechaMovto") = Now
            ' FechaDocumento is always the invoice date, even when FechaPoliza holds the
            ' cancellation date.
            polizaRowNew("FechaDocumento") = rowFactura("InvoiceDate")
            polizaRowNew("FolioPoliza") = nextPolizaFolio
            polizaRowNew("NumPoliza") = rowFactura("FolioNumber")
            polizaRowNew("IdCapturaContable") = idCaptura_PolizaCxC
            polizaRowNew("NumMovimiento") = 1

            Dim TotalAPagar As Double = 0.0
            ' Whether to use GranTotal is decided from the columns of dtFacturas, not from the
            ' table that rowFactura belongs to.
            If dtFacturas.Columns.Contains("GranTotal") Then
                TotalAPagar = CDbl(rowFactura("GranTotal"))
            Else
                TotalAPagar = CDbl(rowFactura("TotalAPagar"))
            End If

            ' An issued note credits the client for the full total, and a cancellation charges it
            ' back, the reverse of the IVA line's signs.
            If StatusNotaCredito <> "C" Then
                polizaRowNew("Cargo") = 0
                polizaRowNew("Credito") = TotalAPagar
            Else
                polizaRowNew("Cargo") = TotalAPagar
                polizaRowNew("Credito") = 0
            End If

            ' FolioNumber as NumReferencia, together with TipoMovimiento 'D', makes this line the
            ' marker the duplicate check finds.
            polizaRowNew("NumReferencia") = rowFactura("FolioNumber")
            polizaRowNew("TipoMovimiento") = "D"
            polizaRowNew("ReferPoliza") = ""

            'PeriodoProcesoNota
            Dim KMonthPoliza As Integer = Month(fechaPoliza_)
            ' The period comes from fechaPoliza_, so it matches the folio reserved in the main
            ' loop even when FechaPoliza holds a different day.
            Dim KYearPoliza As Integer = Year(fechaPoliza_)
            polizaRowNew("MesProceso") = KMonthPoliza
            polizaRowNew("AnioProceso") = KYearPoliza

            'Validar si la plantilla de polizas actualiza la tabla de Polizas
            ' mientras la version del book Poliza SI realize el Update de la tabla Captura Pólizas
            Dim accCode_versPoliza As String = versPoliza
            polizaRowNew("versPoliza") = accCode_versPoliza

            ' The row is added only after every column is set, so an exception earlier adds
            ' nothing. The balance check in the main loop then totals the folio without it.
            ePoliza_Dataset.HeaderTable.Rows.Add(polizaRowNew)

        Catch ex As Exception
            ' The error is shown and the method returns normally, so the main loop goes on with
            ' this note's remaining lines.
            MessageBox.Show("insertaMovto_NotaAbono: " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds movement 2, the IVA line, with signs opposite to the client line: a charge for issued
    ''' notes and a credit for cancellations.
    ''' </summary>
    Private Sub insertaMovto_NotaIVA(ByVal StatusNotaCredito As String, ByVal rowFactura As DataRow, ByVal CveCtaIVA As String, ByVal nextPolizaFolio As Integer)

        Try
            Dim polizaRowNew As DataRow = ePoliza_Dataset.HeaderTable.NewRow()
            polizaRowNew("CveBusqueda1") = "FAC"
            polizaRowNew("CveBusqueda2") = "FAC"
            If StatusNotaCredito = "C" Then polizaRowNew("CveBusqueda1") = "CAN" : polizaRowNew("CveBusqueda2") = "CAN"
            polizaRowNew("Estatus") = "P" '"Activo"
            ' An empty IVA account falls back to the 16% IVA account.
            If CveCtaIVA = "" Then CveCtaIVA = cuenta_IVA16
            polizaRowNew("CveCtaContable") = CveCtaIVA
            polizaRowNew("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIVA)
            polizaRowNew("CveDepartamento") = "50"
            polizaRowNew("EstatusDet") = 0 '"No Afectada"

            polizaRowNew("ReferenciaMovto") = "NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & "IVA"
            If StatusNotaCredito = "C" Then polizaRowNew("ReferenciaMovto") = "CANCELA NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & "IVA"

            polizaRowNew("FechaPoliza") = rowFactura("InvoiceDate")
            If StatusNotaCredito = "C" Then polizaRowNew("FechaPoliza") = rowFactura("CancelledOn")

            polizaRowNew("FechaMovto") = Now
            polizaRowNew("FolioPoliza") = nextPolizaFolio
            polizaRowNew("NumPoliza") = rowFactura("FolioNumber")
            polizaRowNew("IdCapturaContable") = idCaptura_PolizaCxC
            polizaRowNew("NumMovimiento") = 2
            polizaRowNew("Cargo") = rowFactura("IVACalculado")
            polizaRowNew("Credito") = 0
            If StatusNotaCredito = "C" Then
                polizaRowNew("Cargo") = 0
                polizaRowNew("Credito") = rowFactura("IVACalculado")
            End If
            ' NumReferencia 0 and no TipoMovimiento keep this line out of the duplicate filters,
            ' which match only the client line.
            polizaRowNew("NumReferencia") = 0
            polizaRowNew("ReferPoliza") = ""

            'PeriodoProcesoNota
            Dim KMonthPoliza As Integer = Month(fechaPoliza_)
            Dim KYearPoliza As Integer = Year(fechaPoliza_)
            polizaRowNew("MesProceso") = KMonthPoliza
            polizaRowNew("AnioProceso") = KYearPoliza

            'Validar si la plantilla de polizas actualiza la tabla de Polizas
            ' mientras la version del book Poliza SI realize el Update de la tabla Captura Pólizas
            Dim accCode_versPoliza As String = versPoliza
            ' The version value is written on each row so it travels with the movement in the
            ' dataset.
            polizaRowNew("versPoliza") = accCode_versPoliza

            ePoliza_Dataset.HeaderTable.Rows.Add(polizaRowNew)

        Catch ex As Exception
            MessageBox.Show("insertaMovto_NotaIVA: " + ex.Message)
        End Try

    End Sub


#End Region


End Class
