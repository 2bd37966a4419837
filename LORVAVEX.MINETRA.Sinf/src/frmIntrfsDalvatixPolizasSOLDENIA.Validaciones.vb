' Loads the data and checks the configuration needed to build accounting entries from invoices,
' then adds movement rows to the entry dataset one at a time. The account and department
' catalogues are read into form-level tables. The account table must be loaded first, because
' ValidaConfigGral checks each configured tax, discount and tip account against it for level 8.
' Cancelled invoices for the chosen series and date range are read into dtFacturas, and
' InsertMovimientoPoliza appends one debit or credit row per call to ePoliza_Dataset. Failures are
' caught here and shown in a message box, and some are also recorded in HasAnError or
' MovimientoFallido.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.BusinessLayer
Imports LORVAVEX.PROCNASA.Library
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.SinfCore
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf
Imports LORVAVEX.PROCNASA.GLOBAL

Partial Public Class frmIntrfsDalvatixPolizasSOLDENIA
    Inherits WinForms.eBookGeneralRibbonForm



    ''' <summary>
    ''' Returns the cancelled invoices of the series selected in SerieFacturas whose cancellation
    ''' day falls between FhaInicial and FhaFinal. It returns Nothing when the book is not found or
    ''' any step throws. The loaded book is kept in bookPrefacturas and the result in dtFacturas.
    ''' </summary>
    Private Function carga_dtFacturasCanceladas() As DataTable
        carga_dtFacturasCanceladas = Nothing
        Try
            Dim serie As String
            Dim Prefactura_idBook As Integer
            Dim sSQL As String

            Prefactura_idBook = CInt(Me.SerieFacturas.SelectedValue)
            ' The selected value is the book id, and the book's HeaderTableName names the table
            ' the query reads.
            bookPrefacturas = CType(New CoreFoundation.eBook.BusinessLayer.CLS_Book().GetBook(Prefactura_idBook), CoreFoundation.eBook.EntityObjects.CLS_BookInfo)


            If Not bookPrefacturas Is Nothing Then
                serie = bookPrefacturas.HeaderTableName

                sSQL = "SELECT * FROM " & serie

                sSQL = sSQL & " WHERE isGenerated = 1 and isCancelled = 1 AND num_doc > 0 "


                ' The dateadd/datediff pair cuts CancelledOn to midnight so both bounds compare
                ' whole days. With FhaFinal on the 31st, an invoice cancelled on the 31st at 18:00
                ' becomes the 31st at 00:00 and is still included; the bounds are written as
                ' MM/dd/yyyy literals.
                sSQL = sSQL & " AND (dateadd(dd, datediff(dd, 0, CancelledOn ), 0) >=  '" & Format(Me.FhaInicial.DateTime.Date, "MM/dd/yyyy") & "'"
                sSQL = sSQL & " AND dateadd(dd, datediff(dd, 0, CancelledOn ), 0) <=  '" & Format(Me.FhaFinal.DateTime.Date, "MM/dd/yyyy") & "')"

                ' The payment-method filter applies only when filtering is switched on with "S"
                ' and a key is set. Single quotes in the key are doubled so it stays inside its
                ' SQL literal.
                If ConfigInfo.FiltraFacturasAPolizas = "S" AndAlso ConfigInfo.CveFiltroFacturasAPolizas <> "" Then
                    sSQL = sSQL & " AND MetodoDePago = '" & Replace(ConfigInfo.CveFiltroFacturasAPolizas, "'", "''") & "'"
                End If

                ' Rows come back with the earliest cancellation first.
                sSQL = sSQL & " ORDER BY CancelledOn"

                dtFacturas = SqlHelper.ExecuteDatatable(sSQL, CONFIG.SystemConnectionString)

                carga_dtFacturasCanceladas = dtFacturas
            End If

        Catch ex As Exception
            MessageBox.Show("carga_dtFacturas: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Copies the VAT, discount, ISH and tip account keys from ConfigInfo into the form fields and
    ''' checks each against the account catalogue, stopping with a message at the first failure.
    ''' Only the 16% VAT account is required. VB compares Nothing as equal to "", so an unset key
    ''' fails the first test too. The other accounts are checked only when set, and any exception
    ''' returns the False set above.
    ''' </summary>
    Private Function ValidaConfigGral() As Boolean
        ValidaConfigGral = False
        Try
            If Not ConfigInfo Is Nothing Then
                cuenta_IVA16 = ConfigInfo.CveCtaIva16
                cuenta_IVA11 = ConfigInfo.CveCtaIva11
                cuenta_Desctos = ConfigInfo.CveCtaDescuento
                cuenta_ISH = ConfigInfo.CveCtaISH
                cuenta_Propina = ConfigInfo.CveCtaPropinaFront

                If cuenta_IVA16 = "" Then
                    MessageBox.Show("Falta configurar en el book 'eConfigGral', cual será la Cuenta Contable para Iva 16%.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                ElseIf cuenta_IVA16 <> "" Then
                    If Not validaExisteCuentaNivel8(cuenta_IVA16) Then
                        MessageBox.Show("Cuenta Contable [" & cuenta_IVA16 & "] para Iva 16% configurada en el book 'eConfigGral', no existe o no es de nivel 8.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return False
                    End If
                End If


                If cuenta_IVA11 <> "" Then
                    If Not validaExisteCuentaNivel8(cuenta_IVA11) Then
                        MessageBox.Show("Cuenta Contable para Iva 11% configurada en el book 'eConfigGral', no existe o no es de nivel 8.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return False
                    End If
                End If

                If cuenta_Desctos <> "" Then
                    If Not validaExisteCuentaNivel8(cuenta_Desctos) Then
                        MessageBox.Show("Cuenta Contable para Desctos. configurada en el book 'eConfigGral', no existe o no es de nivel 8.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return False
                    End If
                End If

                If cuenta_ISH IsNot Nothing Then
                    If cuenta_ISH <> "" Then
                        If Not validaExisteCuentaNivel8(cuenta_ISH) Then
                            MessageBox.Show("Cuenta Contable para ISH configurada en el book 'eConfigGral', no existe o no es de nivel 8.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Return False
                        End If
                    End If
                End If

                If cuenta_Propina IsNot Nothing Then
                    If cuenta_Propina <> "" Then
                        If Not validaExisteCuentaNivel8(cuenta_Propina) Then
                            MessageBox.Show("Cuenta Contable para Propina configurada en el book 'eConfigGral', no existe o no es de nivel 8.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Return False
                        End If
                    End If
                End If
            Else
                MessageBox.Show("No está configurado en el book 'eConfigGral', cual será la Cuenta Contable para Iva 16%.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If

            Return True


        Catch ex As Exception
            MessageBox.Show("carga_dtcxcConfigGral: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Always returns True; the body makes no check.
    ''' </summary>
    Private Function ValidaConfiguracionPolizaEspacial() As Boolean
        Try
            Return True
        Catch ex As Exception
            MessageBox.Show("ValidaConfiguracionPolizaEspacial: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' True only when the key is in dt_CatalogoCuentas and the first matching row has NivelSum
    ''' equal to 8 after trimming, so " 8 " passes and "7" fails. A missing key gives False. An
    ''' exception, such as an unparsable NivelSum or an unloaded catalogue, shows a message and
    ''' returns the Boolean default False.
    ''' </summary>
    Private Function validaExisteCuentaNivel8(CveCtaContable As String) As Boolean
        Try
            Dim rows() As DataRow

            ' Doubling single quotes keeps the key inside the DataTable filter literal.
            rows = dt_CatalogoCuentas.Select("CveCtaContable = '" & Replace(CveCtaContable, "'", "''") & "'")

            If Not rows Is Nothing AndAlso rows.Length > 0 Then
                If CDbl(rows(0)("NivelSum").ToString.Trim) = 8.0 Then
                Else
                    Return False
                End If
            Else
                Return False
            End If

            Return True
        Catch ex As Exception
            MessageBox.Show("carga_dtcxcConfigGral: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads every account with num_doc &gt; 0 into dt_CatalogoCuentas, the table
    ''' validaExisteCuentaNivel8 searches. On failure, HasAnError goes up by one and the field is
    ''' not reassigned.
    ''' </summary>
    Private Sub carga_dtCatalogoCuentas()
        Try
            Dim sqlString As String = ""

            sqlString = "SELECT * FROM eCuentaContable "
            sqlString = sqlString & " WHERE num_doc > 0 "

            dt_CatalogoCuentas = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sqlString, CONFIG.SystemConnectionString)

        Catch ex As Exception
            MessageBox.Show("carga_dtCatalogoCuentas: " & ex.Message)
            HasAnError += 1
        End Try
    End Sub

    ''' <summary>
    ''' Loads departments with num_doc &gt; 0 into dt_CatalogoDeptos in the same way, also adding
    ''' one to HasAnError on failure.
    ''' </summary>
    Private Sub carga_dtCatalogoDeptos()
        Try
            Dim sqlString As String = ""

            sqlString = "SELECT * FROM eDepartamentoContable "
            sqlString = sqlString & " WHERE num_doc > 0 "

            dt_CatalogoDeptos = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sqlString, CONFIG.SystemConnectionString)

        Catch ex As Exception
            MessageBox.Show("carga_dtCatalogoDeptos: " & ex.Message)
            HasAnError += 1
        End Try
    End Sub

    ''' <summary>Set when a movement of the entry being built could not be added; the caller then rejects the entry.</summary>
    Private MovimientoFallido As Boolean

    ''' <summary>
    ''' Adds one movement row to the entry header table. A zero amount adds nothing, so no empty
    ''' lines are written, while negative amounts pass through. Tipo picks the column: Cargo with
    ''' 116.0 gives Cargo 116 and Credito 0, Abono gives the reverse, and any other value gives 0 in
    ''' both.
    ''' </summary>
    Private Sub InsertMovimientoPoliza(Tipo As TipoMovimiento, ClaveBusqueda As String, FolioPoliza As Integer, FechaPoliza As Date, CuentaContable As String, Departamento As String, Descripcion As String, Importe As Double, FolioSerie As String, FolioNumber As String, Optional Rfc As String = "", Optional UUID As String = "", Optional TotalFactura As Double = 0)
        Try
            If Importe <> 0 Then
                Dim Row As DataRow = ePoliza_Dataset.HeaderTable.NewRow()

                Row("Estatus") = "P"
                ' Both search keys receive the same value.
                Row("CveBusqueda1") = ClaveBusqueda
                Row("CveBusqueda2") = ClaveBusqueda
                Row("SerieReferencia") = FolioSerie
                Row("CveCtaContable") = CuentaContable
                Row("CveDepartamento") = Departamento
                Row("EstatusDet") = 0
                ' The account description is looked up once per row through the import business
                ' layer.
                Row("DescripCuenta") = SinfCore.BusinessLayer.CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CuentaContable)
                Row("FechaPoliza") = FechaPoliza
                Row("ReferenciaMovto") = Descripcion
                Row("FechaPoliza") = FechaPoliza
                ' FechaMovto records when the row was built, while FechaPoliza and FechaDocumento
                ' carry the entry date.
                Row("FechaMovto") = Now
                Row("FechaDocumento") = FechaPoliza
                Row("FolioPoliza") = FolioPoliza
                ' The folio number is used both as the entry number here and as the movement
                ' reference below.
                Row("NumPoliza") = FolioNumber
                Row("IdCapturaContable") = idCaptura_PolizaCxC
                ' This method gives every row NumMovimiento 1.
                Row("NumMovimiento") = 1
                Row("Cargo") = IIf(Tipo = TipoMovimiento.Cargo, Importe, 0)
                Row("Credito") = IIf(Tipo = TipoMovimiento.Abono, Importe, 0)
                Row("NumReferencia") = FolioNumber
                Row("TipoMovimiento") = ""
                Row("ReferPoliza") = ""
                ' The period comes from the entry date, so an entry dated 15 March goes to month 3
                ' of that year.
                Row("MesProceso") = Month(FechaPoliza)
                Row("AnioProceso") = Year(FechaPoliza)
                Row("versPoliza") = versPoliza
                Row("RFCxml") = Rfc
                Row("UUIDxml") = UUID
                Row("MontoXML") = TotalFactura

                ' ePoliza_Dataset must be set before this call. If anything above throws, the row
                ' is not added, a message is shown and MovimientoFallido is set, so the caller
                ' rejects the whole entry.
                ePoliza_Dataset.HeaderTable.Rows.Add(Row)
            End If
        Catch ex As Exception
            MessageBox.Show("InsertMovimientoPoliza: " & ex.Message)
            ' The flag is only set here; nothing in this method clears it.
            MovimientoFallido = True
        End Try
    End Sub
End Class
