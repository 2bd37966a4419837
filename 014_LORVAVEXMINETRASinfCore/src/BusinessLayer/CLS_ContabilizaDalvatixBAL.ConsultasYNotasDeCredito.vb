' Posts credit notes and their cancellations as accounting entries. Both public entry points load
' the book's variables and configuration, fetch the note's header row, and hand it to
' ContabilizaNota with status "F" for an issued note or "C" for a cancelled one. ContabilizaNota
' rejects notes that are already posted or dated before the process period, and checks the
' customer account and each concept's product account. It then takes the next entry folio for the
' note's month and fills the shared ePoliza_Dataset with a customer movement, an IVA movement and
' one movement per concept before saving. Finally it writes the folio back to the prefactura's
' cxcFolioPoliza or cxcFolioPolizaCanc field; the validation and posting routines report a
' business failure as a non-empty message and success as an empty string.
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation
Imports AccessData = LORVAVEX.MINETRA.SinfCore.DataLayer.CLS_ContabilizaDalvatixDAL
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer.CLS_ImportaDatosBAL
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.CLS_DocumentoDAL

Namespace BusinessLayer
    Partial Public Class CLS_ContabilizaDalvatixBAL

        ''' <summary>
        ''' Valida que cada Concepto de Prefactura tenga una Cuenta Contable en el Catalogo de Productos
        ''' </summary>
        ''' <param name="idEncabezadoFactura"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function valida_ConceptosFactura(ByVal idEncabezadoFactura) As String

            ' Returns the first problem found as a message, or an empty string when every concept
            ' passes. ContabilizaNota treats any non-empty result as a reason to stop before
            ' anything is posted.
            valida_ConceptosFactura = ""

            Dim cveCuentaContable As String = ""
            Dim rowsProducto() As DataRow

            Try

                Dim ConceptosRow() As DataRow
                ' idEncabezadoFactura arrives untyped. ContabilizaNota passes the note's num_Doc,
                ' which obtenConceptosFactura takes as an Integer.
                ConceptosRow = obtenConceptosFactura(idEncabezadoFactura)
                ' A null or empty concept list is itself a failure, reported by the Else branch as
                ' "Factura no tiene Conceptos".
                If Not ConceptosRow Is Nothing AndAlso ConceptosRow.Length > 0 Then

                    For Each conceptoRw As DataRow In ConceptosRow

                        Dim cveProducto As String = conceptoRw("ClaveProducto").ToString()

                        rowsProducto = obtenProducto(cveProducto)
                        If Not rowsProducto Is Nothing AndAlso rowsProducto.Length > 0 Then

                            cveCuentaContable = rowsProducto(0)("CveCtaContable").ToString().Trim()

                        Else

                        End If

                    Next

                    ' Concepts are checked in order and the first failure ends the function. With
                    ' three concepts where the second has no account key, the third is never
                    ' looked up.
                    For Each conceptoRw As DataRow In ConceptosRow

                        Dim cveProducto As String = conceptoRw("ClaveProducto").ToString()

                        ' Reset for each concept so that a key left from an earlier product cannot
                        ' let a product with no catalog row pass the empty check below.
                        cveCuentaContable = ""

                        ' The key is trimmed for the lookup, but the untrimmed key is the one
                        ' quoted in the messages.
                        rowsProducto = obtenProducto(cveProducto.Trim())
                        If Not rowsProducto Is Nothing AndAlso rowsProducto.Length > 0 Then

                            ' Only the first matching product row is used; a blank CveCtaContable
                            ' is treated the same as a missing product.
                            cveCuentaContable = rowsProducto(0)("CveCtaContable").ToString().Trim()

                        Else

                        End If

                        If cveCuentaContable = "" Then
                            valida_ConceptosFactura = "Producto:" & cveProducto & " no tiene configurado CveCtaContable en el Catálogo de Productos"
                            Exit Function
                        Else
                            Dim rowsCuenta() As DataRow
                            rowsCuenta = obtenCuenta(cveCuentaContable)
                            If Not rowsCuenta Is Nothing AndAlso rowsCuenta.Length > 0 Then
                                ' Only the first account row's level is read.
                                Dim nivelSum As String = rowsCuenta(0)("NivelSum").ToString().Trim()
                                ' NivelSum is text compared with the number 8, so VB converts the
                                ' text to a number: "8" passes and "7" returns the message below.
                                ' An empty value cannot be converted, so it throws and ends in the
                                ' exception wrapper.
                                If nivelSum <> 8 Then
                                    valida_ConceptosFactura = "CveCtaContable configurada en Producto:" & cveProducto & ", no es de Nivel 8 en el Catalogo de Cuentas"
                                    Exit Function
                                End If
                            Else
                                ' Reached when the product names an account key that the account
                                ' catalog does not return.
                                valida_ConceptosFactura = "CveCtaContable " & cveCuentaContable & " configurada en Producto:" & cveProducto & ", no existe en el Catalogo de Cuentas"
                                Exit Function
                            End If

                        End If

                    Next

                Else
                    valida_ConceptosFactura = "Factura no tiene Conceptos"
                    Exit Function
                End If

                ' Reached only when every concept passed all three checks.
                valida_ConceptosFactura = ""

            Catch ex As Exception
                ' The method name is prefixed to the message so that the caller's own wrapper
                ' shows where the failure happened.
                Throw New Exception(String.Format("Valida_ConceptosFactura: {0}", ex.Message))
            End Try

        End Function


        ''' <summary>
        ''' Looks up the note's header row by folio within the book held in PreFacturaBookId_. Both
        ''' entry points run cargaVariableGlobales before calling this.
        ''' </summary>
        Private Function obtenFacturaDalvatix(ByVal FolioFactura As String) As DataRow
            Try

                obtenFacturaDalvatix = AccessData.obtenFacturaDalvatix(FolioFactura, PreFacturaBookId_)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Same lookup as obtenFacturaDalvatix, but through the data layer query for cancelled
        ''' notes. Its row must carry CancelledOn for the cancellation date check.
        ''' </summary>
        Private Function obtenFacturaCanceladaDalvatix(ByVal FolioFactura As String) As DataRow
            Try

                obtenFacturaCanceladaDalvatix = AccessData.obtenFacturaCanceladaDalvatix(FolioFactura, PreFacturaBookId_)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Passes the folio and series to the data layer and returns its matching rows unchanged.
        ''' </summary>
        Private Function Existe_FacturaEnPolizas(ByVal FolioFactura As String, ByVal SerieFactura As String) As DataRow()
            Try

                Existe_FacturaEnPolizas = AccessData.ExisteFacturaEnPolizas(FolioFactura, SerieFactura)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Passes the folio and series to the data layer's cancellation lookup and returns its rows
        ''' unchanged.
        ''' </summary>
        Private Function Existe_CancelacionDeFacturaEnPolizas(ByVal FolioFactura As String, ByVal SerieFactura As String) As DataRow()
            Try

                Existe_CancelacionDeFacturaEnPolizas = AccessData.Existe_CancelacionDeFacturaEnPolizas(FolioFactura, SerieFactura)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Customer lookup by RFC alone; an overload below also takes IDCliente.
        ''' </summary>
        Private Function obtenCliente(ByVal rfcFactura As String) As DataRow()
            Try

                obtenCliente = AccessData.obtenCliente(rfcFactura)

            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Used by valida_ConceptosFactura to confirm the account exists and to read its NivelSum.
        ''' </summary>
        Private Function obtenCuenta(ByVal CveCtaContable As String) As DataRow()
            Try

                obtenCuenta = AccessData.obtenCuenta(CveCtaContable)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Public, and scoped to the book in PreFacturaBookId_. It is called both to validate the
        ''' concepts and to post one movement per concept.
        ''' </summary>
        Public Function obtenConceptosFactura(ByVal idEncabezadoFactura As Integer) As DataRow()
            Try

                obtenConceptosFactura = AccessData.obtenConceptosFactura(idEncabezadoFactura, PreFacturaBookId_)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Public product catalog lookup; valida_ConceptosFactura reads CveCtaContable from the
        ''' first row it returns.
        ''' </summary>
        Public Function obtenProducto(ByVal cveProducto As String) As DataRow()
            Try

                obtenProducto = AccessData.obtenProducto(cveProducto)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' The data layer derives the customer's account key from the header row. ContabilizaNota
        ''' uses this key for the customer movement.
        ''' </summary>
        Private Function obtenCveCtaContable(ByVal rowFactura As DataRow) As String
            Try

                obtenCveCtaContable = AccessData.obtenCveCtaContable(rowFactura)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Overload that narrows the customer lookup by IDCliente as well as RFC.
        ''' </summary>
        Private Function obtenCliente(ByVal rfcFactura As String, ByVal IDCliente As Integer) As DataRow()
            Try

                obtenCliente = AccessData.obtenCliente(rfcFactura, IDCliente)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Writes Valor into the column named by Campo for document Num_doc in the given book.
        ''' ContabilizaNota uses it to record the entry folio, passing an Integer that VB converts
        ''' to String.
        ''' </summary>
        Private Function SetFacturaByNumDoc(ByVal Num_doc As Integer, ByVal PreFacturaBookId As Integer, ByVal Campo As String, ByVal Valor As String) As DataRow()
            Try

                SetFacturaByNumDoc = AccessData.SetFacturaByNumDoc(Num_doc, PreFacturaBookId, Campo, Valor)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Contabiliza Nota de Credito de Dalvatix
        ''' </summary>
        ''' <param name="NumNotaCredito"></param>
        ''' <param name="PreFacturaBookId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ContabilizaNotaDeCredito(ByVal NumNotaCredito As Integer, ByVal PreFacturaBookId As Integer) As String

            ' An empty string is the success baseline; any message from the steps below is
            ' returned as it is.
            ContabilizaNotaDeCredito = ""

            Try

                ' Runs before anything else so that the book-level variables read by the later
                ' lookups belong to PreFacturaBookId.
                cargaVariableGlobales(PreFacturaBookId)

                ' A non-empty result is a configuration problem, and it stops the run before the
                ' note is read.
                ContabilizaNotaDeCredito = carga_dtcxcConfigGral()  ''LLENA VARIABLES REQUIERIDAS PARA CONTABILIZAR FACTURA
                If ContabilizaNotaDeCredito <> "" Then
                    Return ContabilizaNotaDeCredito
                End If

                Dim rowFacturaNota As DataRow = Nothing

                'obtener
                rowFacturaNota = obtenFacturaDalvatix(NumNotaCredito)
                ' Status "F" routes ContabilizaNota through the duplicate check for issued notes.
                ' NumNotaCredito is an Integer passed to a String parameter.
                ContabilizaNotaDeCredito = ContabilizaNota("F", rowFacturaNota)

                Return ContabilizaNotaDeCredito

            Catch ex As Exception
                ' The exception is rethrown without change, so ContabilizaNota's prefixed message
                ' reaches the caller.
                Throw ex
            End Try

        End Function


        ''' <summary>
        ''' Contabiliza Cancelacion de NotaCredito de Dalvatix
        ''' </summary>
        ''' <param name="NumNotaCredito"></param>
        ''' <param name="PreFacturaBookId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ContabilizaNotaCancelacion(ByVal NumNotaCredito As Integer, ByVal PreFacturaBookId As Integer) As String

            ' Mirrors ContabilizaNotaDeCredito but reads the note through the cancelled-note query
            ' and posts it with status "C".
            ContabilizaNotaCancelacion = ""

            Try

                ' Loads the book variables first, as the issued-note path does.
                cargaVariableGlobales(PreFacturaBookId)

                ' A configuration message stops the run before the cancelled note is read.
                ContabilizaNotaCancelacion = carga_dtcxcConfigGral()  ''LLENA VARIABLES REQUIERIDAS PARA CONTABILIZAR FACTURA
                If ContabilizaNotaCancelacion <> "" Then
                    Return ContabilizaNotaCancelacion
                End If

                Dim rowFacturaNota As DataRow = Nothing

                'obtener
                rowFacturaNota = obtenFacturaCanceladaDalvatix(NumNotaCredito)
                ' Status "C" makes every movement a reversal and records the folio in
                ' cxcFolioPolizaCanc.
                ContabilizaNotaCancelacion = ContabilizaNota("C", rowFacturaNota)

                Return ContabilizaNotaCancelacion

            Catch ex As Exception
                Throw ex
            End Try

        End Function


        ''' <summary>
        ''' Public, so it can be called with any row. The caller must already have loaded the state
        ''' that the entry points load, because this code reads cuenta_IVA16, cuenta_IVA11,
        ''' idCaptura_PolizaCxC and Book_PreFacturas without setting them.
        ''' </summary>
        Public Function ContabilizaNota(ByVal StatusNotaCredito As String, ByVal RowFactura As DataRow) As String
            Try
                'Status de Nota
                '"F": Nota de Credito Autorizada en Finkok
                '"C": Cancelada

                If StatusNotaCredito = "F" Then  ''NOTA
                    ' Issued note: stops if entries already exist for its folio and series, or if
                    ' its InvoiceDate falls before the process period.
                    ContabilizaNota = ValidaExiste_NotaEnPolizas(RowFactura)
                    If ContabilizaNota <> "" Then
                        Return ContabilizaNota
                    End If
                End If

                If StatusNotaCredito = "C" Then   'Cancelada y contabiliza Cancelacion en la misma Poliza de Nota si existe, o la pone en posterior Poliza
                    ' Cancellation: stops if a cancellation folio is already recorded, if entries
                    ' exist, or if CancelledOn is before the process period. A status other than
                    ' "F" or "C" skips both duplicate checks.
                    ContabilizaNota = ValidaExiste_CancelacionDeNotaEnPolizas(RowFactura)
                    If ContabilizaNota <> "" Then
                        Return ContabilizaNota
                    End If
                End If

                ''validaciones
                ContabilizaNota = Valida_CuentaCliente(RowFactura)
                ' The customer account check runs only after the duplicate checks, so an already
                ' posted note reports the duplicate even if its account is also wrong.
                If ContabilizaNota <> "" Then
                    Return ContabilizaNota
                End If

                ' Every concept's product must map to an existing level 8 account before any row
                ' is built.
                ContabilizaNota = valida_ConceptosFactura(RowFactura("num_Doc"))
                If ContabilizaNota <> "" Then
                    Return ContabilizaNota
                End If

                ' The condition 1 > 2 is always false, so as a filter it selects no rows. Only the
                ' movements added below are in the dataset when Update runs.
                ePoliza_Dataset = New CLS_BookDataset("ePoliza", "1 > 2")

                Dim pnewImporta As New CLS_ImportaPolizaBAL
                Dim nextPolizaFolio As Integer

                ' The folio period comes from InvoiceDate for both statuses. A cancellation is
                ' therefore numbered in the note's month, even though its rows carry CancelledOn
                ' as FechaPoliza.
                Dim izMes As Integer = Month(RowFactura("InvoiceDate"))
                Dim izAnio As Integer = Year(RowFactura("InvoiceDate"))

                nextPolizaFolio = pnewImporta.obtenSiguienteFolioPoliza(izAnio, izMes, 0)

                ' A zero folio is treated as failure. It is checked before any row is added, so
                ' nothing is written.
                If nextPolizaFolio = 0 Then
                    Return "No se pudo obtener siguiente Folio de Póliza a utilizar"
                End If


                ' Customer account key derived from the header row; it is used only for the
                ' customer movement.
                Dim CveCtaContable As String = obtenCveCtaContable(RowFactura)

                ' First the customer movement: one row per related invoice, or one row for the
                ' whole note. Then the IVA movement goes to cuenta_IVA16 when numIVA is 16, and to
                ' cuenta_IVA11 for any other value, such as 11 or 0.
                insertaMovto_NotaAbono("F", StatusNotaCredito, RowFactura, CveCtaContable, nextPolizaFolio)

                ''IVA
                insertaMovto_NotaIVA(StatusNotaCredito, RowFactura, IIf(RowFactura("numIVA") = 16, cuenta_IVA16, cuenta_IVA11), nextPolizaFolio)

                ''Conceptos
                Dim ConceptosRow() As DataRow
                ' The concepts are read again with the same key that valida_ConceptosFactura used.
                ConceptosRow = obtenConceptosFactura(RowFactura("num_Doc"))

                ' A null or empty list adds no concept rows; the validation above already returns
                ' a message in that case.
                If Not ConceptosRow Is Nothing Then
                    If ConceptosRow.Length > 0 Then

                        ' The customer rows use NumMovimiento 1 and concept numbering starts at 3.
                        ' Three concepts are numbered 3, 4 and 5.
                        Dim count As Integer = 3
                        For Each conceptoRw As DataRow In ConceptosRow
                            '#insert
                            insertaMovto_NotaConcepto(StatusNotaCredito, RowFactura, conceptoRw, nextPolizaFolio, count)
                            ' Incremented after each insert so that each concept gets its own
                            ' movement number.
                            count = count + 1
                        Next

                    End If
                End If

                '############UPDATE

                'FINALIZADO

                ePoliza_Dataset.Update()

                'ACTUALIZA CAMPO cxcFolioPoliza
                If StatusNotaCredito = "F" Then
                    ' Runs only after Update returns, so if saving throws, no folio is recorded on
                    ' the prefactura. The in-memory row is updated too, so the caller sees the
                    ' folio.
                    SetFacturaByNumDoc(RowFactura("Num_Doc"), Book_PreFacturas.Id, "cxcFolioPoliza", nextPolizaFolio)
                    RowFactura("cxcFolioPoliza") = nextPolizaFolio
                End If

                'ACTUALIZA CAMPO cxcFolioPolizaCanc
                If StatusNotaCredito = "C" Then
                    ' cxcFolioPolizaCanc is the first thing
                    ' ValidaExiste_CancelacionDeNotaEnPolizas checks, so setting it blocks a
                    ' second posting of the same cancellation.
                    SetFacturaByNumDoc(RowFactura("Num_Doc"), Book_PreFacturas.Id, "cxcFolioPolizaCanc", nextPolizaFolio)
                    RowFactura("cxcFolioPolizaCanc") = nextPolizaFolio
                End If


                ' For folio 125 this returns "<SI> Importada Folio: 125". Only this success result
                ' carries the "<SI>" prefix; validation messages do not.
                ContabilizaNota = "<SI> Importada Folio: " & nextPolizaFolio

            Catch ex As Exception
                ' Every failure, including one from the data layer or from Update, reaches the
                ' caller as a single exception prefixed with this method's name.
                Throw New Exception(String.Format("ContabilizaNota: {0}", ex.Message))
            End Try

        End Function

        ''' <summary>
        ''' Valida que la Nota de Credito no haya sido previamente contabilizada
        ''' </summary>
        ''' <param name="RowFactura"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ValidaExiste_NotaEnPolizas(ByVal RowFactura As DataRow) As String

            ' An empty result lets ContabilizaNota go on to the other validations.
            ValidaExiste_NotaEnPolizas = ""

            Try

                ' Both values are assigned to String; a DBNull in either column fails that
                ' conversion and ends in the wrapper below.
                Dim FolioFac As String = RowFactura("FolioNumber")
                Dim SerieFac As String = RowFactura("FolioSerie")

                Dim rowsNotaExiste() As DataRow
                ' Any returned row means entries already exist for this folio and series, and the
                ' note is reported as a duplicate.
                rowsNotaExiste = Existe_NotaDeCreditoEnPolizas(FolioFac, SerieFac)

                If Not rowsNotaExiste Is Nothing Then
                    If rowsNotaExiste.Length > 0 Then

                        ' The message quotes only the first existing row, even when several match.
                        Dim FolioPoliza As String = rowsNotaExiste(0)("NumPoliza").ToString().Trim()
                        Dim MesPoliza As String = rowsNotaExiste(0)("MesProceso").ToString().Trim()
                        Dim FolioPolizaCxC As String = rowsNotaExiste(0)("FolioPoliza").ToString().Trim()

                        ValidaExiste_NotaEnPolizas = "Nota de Crédito ya existe en la Póliza: " & FolioPoliza & " en el Mes: " & MesPoliza & " Folio: " & FolioPolizaCxC

                        'ACTUALIZA CAMPO cxcFolioPoliza
                        Dim cxcFolioPoliza As String

                        ' When the note is already posted but the prefactura has no folio
                        ' recorded, the folio is copied from the existing entry. This keeps the
                        ' prefactura in step with the entries.
                        cxcFolioPoliza = RowFactura("cxcFolioPoliza").ToString().Trim()

                        ' Only a blank cxcFolioPoliza is filled, so an existing value is never
                        ' overwritten. The duplicate message is returned either way.
                        If String.IsNullOrEmpty(cxcFolioPoliza) Then
                            ' The prefactura is loaded by its document number, then changed and
                            ' saved. If no header row comes back, only the in-memory row gets the
                            ' folio.
                            Dim pBook_Document As New CLS_Book_Document(Book_PreFacturas)
                            pBook_Document.SetNumDocto(RowFactura("Num_Doc"))
                            If pBook_Document.dtEnc.Rows.Count > 0 Then
                                pBook_Document.dtEnc.Rows(0).Item("cxcFolioPoliza") = FolioPolizaCxC
                                pBook_Document.Save() ''ACTUALIZAR PREFACTURA CON POLIZA
                            End If
                            RowFactura("cxcFolioPoliza") = FolioPolizaCxC
                        End If

                        Return ValidaExiste_NotaEnPolizas
                    End If
                End If

                'Fechas de la Factura debe de ser igual o mayor al MES,ANIO Proceso del Sistema
                '** Si Fechas de Factura es de otro periodo, entonces no la Importa
                Dim fechaNC As DateTime = RowFactura("InvoiceDate")
                Dim MesNC As Integer = Month(fechaNC)
                Dim AnioNC As Integer = Year(fechaNC)
                ' The cutoff is the first day of the process period. With MesProceso 5, a note
                ' dated in month 4 of the same year is rejected, while any date in month 5 or
                ' later passes.
                If fechaNC < New DateTime(AnioProceso, MesProceso, 1) Then
                    ValidaExiste_NotaEnPolizas = "Fecha de la Nota de Crédito es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" & MesProceso & " y Anio: " & AnioProceso & " )"
                    Return ValidaExiste_NotaEnPolizas
                End If


                ' The note is not posted yet and its date is in or after the process period.
                Return ValidaExiste_NotaEnPolizas

            Catch ex As Exception
                ' Adds the method name to the message, in the same way as the other validations.
                Throw New Exception(String.Format("ValidaExiste_NotaEnPolizas: {0}", ex.Message))
            End Try

        End Function


        ''' <summary>
        ''' Valida que la Cancelacion de Nota de Credito no haya sido previamente contabilizada 
        ''' </summary>
        ''' <param name="RowFactura"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ValidaExiste_CancelacionDeNotaEnPolizas(ByVal RowFactura As DataRow) As String

            ' An empty result lets the cancellation continue to the account and concept checks.
            ValidaExiste_CancelacionDeNotaEnPolizas = ""

            Try
                Dim pCxCFolioPolizaCanc As String
                ' Checked before any lookup: a folio already recorded on the prefactura is enough
                ' to reject the cancellation.
                pCxCFolioPolizaCanc = RowFactura("cxcFolioPolizaCanc").ToString().Trim()
                ' This is a text comparison. "125" sorts after "0" and is rejected, while an empty
                ' value or "0" itself goes on to the entries lookup.
                If pCxCFolioPolizaCanc > "0" Then
                    ValidaExiste_CancelacionDeNotaEnPolizas = "Cancelación ya existe en la Póliza: " & pCxCFolioPolizaCanc
                    Return ValidaExiste_CancelacionDeNotaEnPolizas
                End If


                Dim FolioFac As String = RowFactura("FolioNumber")
                Dim SerieFac As String = RowFactura("FolioSerie")

                Dim rowsNotaExiste() As DataRow
                ' Returned rows are existing cancellation entries for this folio and series.
                rowsNotaExiste = Existe_NotaDeCreditoCanceladaEnPolizas(FolioFac, SerieFac)

                If Not rowsNotaExiste Is Nothing Then
                    If rowsNotaExiste.Length > 0 Then

                        Dim FolioPoliza As String = rowsNotaExiste(0)("NumPoliza").ToString().Trim()
                        Dim MesPoliza As String = rowsNotaExiste(0)("MesProceso").ToString().Trim()
                        Dim FolioPolizaCxC As String = rowsNotaExiste(0)("FolioPoliza").ToString().Trim()

                        ' The message quotes the first existing entry's NumPoliza, month and
                        ' FolioPoliza.
                        ValidaExiste_CancelacionDeNotaEnPolizas = "Cancelación ya existe en la Póliza: " & FolioPoliza & " en el Mes: " & MesPoliza & " Folio: " & FolioPolizaCxC

                        'ACTUALIZA CAMPO cxcFolioPolizaCanc
                        If String.IsNullOrEmpty(pCxCFolioPolizaCanc) Then
                            ' Reached only when the recorded value was empty. A stored "0" passed
                            ' the earlier check, but it is not replaced here.
                            Dim pBook_Document As New CLS_Book_Document(Book_PreFacturas)
                            pBook_Document.SetNumDocto(RowFactura("Num_Doc"))
                            If pBook_Document.dtEnc.Rows.Count > 0 Then
                                pBook_Document.dtEnc.Rows(0).Item("cxcFolioPolizaCanc") = FolioPolizaCxC
                                pBook_Document.Save() ''ACTUALIZAR PREFACTURA CON POLIZA
                            End If
                            ' The in-memory row is set even when the prefactura document was not
                            ' found.
                            RowFactura("cxcFolioPolizaCanc") = FolioPolizaCxC
                        End If

                        Return ValidaExiste_CancelacionDeNotaEnPolizas
                    End If
                End If

                'Fechas de la Cancelacion debe de ser igual o mayor al MES,ANIO Proceso del Sistema
                '** Si Fechas de la Cancelacion es de otro periodo, entonces no la Importa
                Dim fechaCancFac As DateTime = RowFactura("CancelledOn")
                Dim MesCancFac As Integer = Month(fechaCancFac)
                Dim AnioCancFac As Integer = Year(fechaCancFac)
                ' Same cutoff as for issued notes, but applied to CancelledOn. A DBNull there
                ' fails the DateTime conversion above and ends in the wrapper.
                If fechaCancFac < New DateTime(AnioProceso, MesProceso, 1) Then
                    ValidaExiste_CancelacionDeNotaEnPolizas = "Fecha de la Cancelación es de otro periodo a Mes y Anio Proceso del Sistema ( Mes:" & MesProceso & " y Anio: " & AnioProceso & " )"
                    Return ValidaExiste_CancelacionDeNotaEnPolizas
                End If

                ' Not yet cancelled in the entries, and the cancellation date is in or after the
                ' process period.
                Return ValidaExiste_CancelacionDeNotaEnPolizas

            Catch ex As Exception
                Throw New Exception(String.Format("ValidaExiste_CancelacionDeNotaEnPolizas: {0}", ex.Message))
            End Try

        End Function



        ''' <summary>
        ''' InsertaMovimiento de Cargo de Cliente por Nota de Credito
        ''' </summary>
        ''' <param name="TipoMovto">F:Factura, EF:Enajenacion de Activo Fijo</param>
        ''' <param name="StatusNotaCredito">F, C</param>
        ''' <param name="rowFactura"></param>
        ''' <param name="CveCtaContable"></param>
        ''' <remarks></remarks>
        Private Sub insertaMovto_NotaAbono(ByVal TipoMovto As String, ByVal StatusNotaCredito As String, _
                                            ByVal rowFactura As DataRow, ByVal CveCtaContable As String, ByVal nextPolizaFolio As Integer)

            ' Adds the customer rows to ePoliza_Dataset.HeaderTable without saving them.
            ' ContabilizaNota saves them later together with the IVA and concept rows.
            Try

                'dalvatix
                Dim dalvatixBAL As New eBook.BusinessLayer.Dalvatix.CLS_ComprobanteBAL
                Dim dtDocRelation As New DataTable
                ' Fetches the documents that this note relates to, by its CVE_BLOQ and NUM_DOC.
                dtDocRelation = dalvatixBAL.GetDocumentoRelacionTable(rowFactura("CVE_BLOQ"), rowFactura("NUM_DOC"))

                Dim newRowPoliza As DataRow

                ' More than one relation splits the movement. With related invoices of 300 and
                ' 200, two rows are added for 300 and 200, each pointing to its own invoice. Zero
                ' or one relation, or a null table, goes to the single-row branch, which uses
                ' TotalAPagar.
                If Not dtDocRelation Is Nothing AndAlso dtDocRelation.Rows.Count > 1 Then '' NOTA DE CREDITO APLICADA A 2 o mas FACTURAS

                    For Each row As DataRow In dtDocRelation.Rows

                        newRowPoliza = ePoliza_Dataset.HeaderTable.NewRow()

                        ' The lookup keys default to "FAC" and are replaced with "CAN" for a
                        ' cancellation.
                        newRowPoliza("CveBusqueda1") = "FAC"   'Cve de la Tabla
                        newRowPoliza("CveBusqueda2") = "FAC"   'Cve de la Tabla 

                        If StatusNotaCredito = "C" Then
                            newRowPoliza("CveBusqueda1") = "CAN"   'Cve de la Tabla
                            newRowPoliza("CveBusqueda2") = "CAN"   'Cve de la Tabla 
                        End If

                        newRowPoliza("Estatus") = "P" 'Estatus de la Poliza b base a Parametros Generales

                        newRowPoliza("CveCtaContable") = CveCtaContable  'Cve Cuenta Contable de Clientes

                        newRowPoliza("CveDepartamento") = "50"   'Cve de Departamento por Omisión

                        newRowPoliza("EstatusDet") = 0   'Estatus del Detalle para saber si esta listo para contabilizar y actualizar saldos
                        ' The account description is stored on each row next to its key.
                        newRowPoliza("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)

                        'ReferenciaMovto
                        newRowPoliza("ReferenciaMovto") = LORVAVEX.PROCNASA.Funciones.StringLimit("NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & _
                                                                               rowFactura("NombreComercial") & _
                                                                               " Factura: " & row("FolioSeries") & row("FolioNumber") _
                                                                               , 150, Nothing)
                        ' The cancellation reference replaces the issued-note text, still with the
                        ' related invoice's series and number.
                        If StatusNotaCredito = "C" Then   'CANC
                            newRowPoliza("ReferenciaMovto") = LORVAVEX.PROCNASA.Funciones.StringLimit("CANCELA NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial") & _
                                                                                               " Factura: " & row("FolioSeries") & row("FolioNumber"), 150, Nothing)
                        End If

                        ' A cancellation is dated on its CancelledOn, while FechaDocumento below
                        ' keeps the note's InvoiceDate.
                        newRowPoliza("FechaPoliza") = rowFactura("InvoiceDate")   'Fecha de Contabilizacion para afectacion de Saldos
                        If StatusNotaCredito = "C" Then
                            newRowPoliza("FechaPoliza") = rowFactura("CancelledOn")  'Fecha de Cancelacion
                        End If
                        ' FechaMovto is the time of posting, not a document date.
                        newRowPoliza("FechaMovto") = Now()
                        newRowPoliza("FechaDocumento") = rowFactura("InvoiceDate")
                        ' Every row of the note shares the folio taken in ContabilizaNota.
                        newRowPoliza("FolioPoliza") = nextPolizaFolio 'folio automatico a partir de Mes del Periodo

                        ' NumPoliza and SerieReferencia carry the note's own folio and series. The
                        ' duplicate checks look these up through the entry lookups.
                        newRowPoliza("NumPoliza") = rowFactura("FolioNumber")   'Numero de la Poliza es el Numero de Factura para Ventas
                        newRowPoliza("SerieReferencia") = rowFactura("FolioSerie")

                        newRowPoliza("IdCapturaContable") = idCaptura_PolizaCxC  'cve de La poliza de Cobros
                        ' Every row that this branch adds gets NumMovimiento 1, so split rows
                        ' share the same number.
                        newRowPoliza("NumMovimiento") = 1

                        ' An issued note credits the customer with each invoice's share. A
                        ' cancellation reverses it with a charge of the same amount.
                        If StatusNotaCredito <> "C" Then
                            newRowPoliza("Cargo") = 0
                            newRowPoliza("Credito") = row("Monto")
                        Else
                            newRowPoliza("Cargo") = row("Monto")
                            newRowPoliza("Credito") = 0
                        End If

                        ' In the split case, each row points to the invoice that the relation row
                        ' names.
                        newRowPoliza("NumReferencia") = row("FolioNumber")   'NoFact
                        newRowPoliza("ReferPoliza") = ""

                        ' The period columns come from InvoiceDate even for a cancellation, which
                        ' matches the folio period taken in ContabilizaNota.
                        newRowPoliza("MesProceso") = Month(rowFactura("InvoiceDate"))  ''Mes del Estado de cuenta
                        newRowPoliza("AnioProceso") = Year(rowFactura("InvoiceDate"))  ''Anio del Estado de Cuenta

                        ' UUIDxml links each row to the note's CFDI.
                        newRowPoliza("UUIDxml") = rowFactura("UUID").ToString().Trim  'UUID del PreCFDI Importado

                        ' The row is only added in memory; it is stored when ContabilizaNota calls
                        ' Update.
                        ePoliza_Dataset.HeaderTable.Rows.Add(newRowPoliza)

                    Next

                Else

                    ' Single-row case: one movement for the whole note, whose amount is
                    ' TotalAPagar.
                    newRowPoliza = ePoliza_Dataset.HeaderTable.NewRow()

                    newRowPoliza("CveBusqueda1") = "FAC"   'Cve de la Tabla
                    newRowPoliza("CveBusqueda2") = "FAC"   'Cve de la Tabla 

                    If StatusNotaCredito = "C" Then
                        newRowPoliza("CveBusqueda1") = "CAN"   'Cve de la Tabla
                        newRowPoliza("CveBusqueda2") = "CAN"   'Cve de la Tabla 
                    End If

                    newRowPoliza("Estatus") = "P" 'Estatus de la Poliza b base a Parametros Generales

                    newRowPoliza("CveCtaContable") = CveCtaContable  'Cve Cuenta Contable de Clientes

                    newRowPoliza("CveDepartamento") = "50"   'Cve de Departamento por Omisión

                    newRowPoliza("EstatusDet") = 0   'Estatus del Detalle para saber si esta listo para contabilizar y actualizar saldos
                    newRowPoliza("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)

                    'ReferenciaMovto
                    newRowPoliza("ReferenciaMovto") = LORVAVEX.PROCNASA.Funciones.StringLimit("NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & _
                                                                           rowFactura("NombreComercial") _
                                                                           , 150, Nothing)
                    If StatusNotaCredito = "C" Then   'CANC
                        newRowPoliza("ReferenciaMovto") = LORVAVEX.PROCNASA.Funciones.StringLimit("CANCELA NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial"), 150, Nothing)
                    End If

                    newRowPoliza("FechaPoliza") = rowFactura("InvoiceDate")   'Fecha de Contabilizacion para afectacion de Saldos
                    If StatusNotaCredito = "C" Then
                        newRowPoliza("FechaPoliza") = rowFactura("CancelledOn")  'Fecha de Cancelacion
                    End If
                    newRowPoliza("FechaMovto") = Now()
                    newRowPoliza("FechaDocumento") = rowFactura("InvoiceDate")
                    newRowPoliza("FolioPoliza") = nextPolizaFolio 'folio automatico a partir de Mes del Periodo

                    newRowPoliza("NumPoliza") = rowFactura("FolioNumber")   'Numero de la Poliza es el Numero de Factura para Ventas
                    newRowPoliza("SerieReferencia") = rowFactura("FolioSerie")

                    newRowPoliza("IdCapturaContable") = idCaptura_PolizaCxC  'cve de La poliza de Cobros
                    newRowPoliza("NumMovimiento") = 1

                    If StatusNotaCredito <> "C" Then
                        newRowPoliza("Cargo") = 0
                        ' The issued-note path credits the full TotalAPagar, and the cancellation
                        ' path charges it back.
                        newRowPoliza("Credito") = rowFactura("TotalAPagar")
                    Else
                        newRowPoliza("Cargo") = rowFactura("TotalAPagar")
                        newRowPoliza("Credito") = 0
                    End If

                    ' When the note names a related CFDI, the row references that invoice's folio
                    ' instead of the note's own folio.
                    If Not IsDBNull(rowFactura("UUIDCFDIRelacionado")) Then
                        ''buscar Factura y Serie de Nota de Credito
                        Dim dalvatixBAL1 As New eBook.BusinessLayer.Dalvatix.CLS_ComprobanteBAL
                        ' Resolves the related UUID to its folio. An empty or null answer falls
                        ' back to the note's FolioNumber.
                        Dim noFactura As String = dalvatixBAL1.GetFolioxUUID(rowFactura("UUIDCFDIRelacionado").ToString().Trim)
                        If Not String.IsNullOrEmpty(noFactura) Then
                            newRowPoliza("NumReferencia") = noFactura   'NoFact
                        Else
                            newRowPoliza("NumReferencia") = rowFactura("FolioNumber")  'Folio de Nota de Credito es el mismo que el de la Factura
                        End If
                    Else
                        newRowPoliza("NumReferencia") = rowFactura("FolioNumber")  'Folio de Nota de Credito es el mismo que el de la Factura
                    End If

                    newRowPoliza("ReferPoliza") = ""

                    newRowPoliza("MesProceso") = Month(rowFactura("InvoiceDate"))  ''Mes del Estado de cuenta
                    newRowPoliza("AnioProceso") = Year(rowFactura("InvoiceDate"))  ''Anio del Estado de Cuenta

                    ' Same UUID link as in the split branch.
                    newRowPoliza("UUIDxml") = rowFactura("UUID").ToString().Trim  'UUID del PreCFDI Importado


                    ' Added to the same table as the split rows, and saved later by
                    ' ContabilizaNota.
                    ePoliza_Dataset.HeaderTable.Rows.Add(newRowPoliza)

                End If


            Catch ex As Exception
                ' The method name is added to the message, so ContabilizaNota's wrapper shows
                ' which insert failed.
                Throw New Exception(String.Format("insertaMovto_NotaAbono: {0}", ex.Message))
            End Try

        End Sub

    End Class
End Namespace
