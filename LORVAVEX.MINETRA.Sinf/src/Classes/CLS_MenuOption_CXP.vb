' Posts the journal entry for a captured supplier invoice into the ePoliza table. The entry method
' loads the invoice header and detail rows, checks the withholding accounts and the periods, and
' picks a voucher folio. It then calls the row helpers, and each helper appends one debit or
' credit line to a shared in-memory dataset; nothing is written until that dataset is updated. The
' helpers stamp every line with the class-level MesProceso and AnioProceso, so the entry method
' must set those to the invoice's month and year before calling them. After saving, the folio and
' period are written back to the invoice so a later run reuses them.
Imports System.Data
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore
Imports LORVAVEX.MINETRA.SinfCore.Common
Imports LORVAVEX.MINETRA.SinfCore.ComprobantesFiscales
Imports LORVAVEX.MINETRA.SinfCore.BusinessEntities
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.WinForms.Common

Namespace Classes
Partial Public Class CLS_MenuOption
    Inherits BaseMenuOptions


    ''' <summary>
    ''' Builds and saves the entry for invoice IdNumDoc. Each validation failure shows a message and
    ''' exits before anything is written. Exceptions are caught and shown here, not rethrown, so the
    ''' caller gets no signal of success or failure.
    ''' </summary>
    Private Sub Execute_CxpRegistroDeFacturasAsientoContable(IdNumDoc As Integer)
        Dim ePoliza_Dataset As CLS_BookDataset = Nothing
        Dim nextFolio As Integer = 0
        Dim _beanBook As CLS_BookInfo
        Dim _cls_Book As CLS_Book_Document
        Try
            MessageBox.Show("Se registrará el Asiento Contable.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)

            Dim _book As New CLS_Book
            _beanBook = New CLS_BookInfo

            _beanBook = _book.GetBook("RecepcionDeFacturasCXP")

            If _beanBook Is Nothing Then
                MessageBox.Show("No se pudo cargar el book [RecepcionDeFacturasCXP]. No se grabó la información contable.", "", MessageBoxButtons.OK)
                Exit Sub
            End If

            ' Loading by document number fills dtEnc with the invoice header and dtDet with its
            ' concept lines. From here on, only Rows(0) of dtEnc is read.
            _cls_Book = New CLS_Book_Document(_beanBook)
            _cls_Book.SetNumDocto(IdNumDoc)

            If _cls_Book Is Nothing Then
                MessageBox.Show("No se pudo cargar el registro (#" & IdNumDoc & ") del book [RecepcionDeFacturasCXP]. No se grabó la información contable.", "", MessageBoxButtons.OK)
                Exit Sub
            End If

            If _cls_Book.dtEnc.Rows.Count = 0 Then
                MessageBox.Show("No se existe el registro (#" & IdNumDoc & ") del book [RecepcionDeFacturasCXP]. No se grabó la información contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            If _cls_Book.dtDet.Rows.Count = 0 Then
                MessageBox.Show("No se capturaron detalles en la Captura de la Factura. No se grabó la información contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Each non-empty withholding code must map to a configured account before any line is
            ' built, so a missing account stops the posting before any withholding is half-posted.
            ' An empty code means no withholding and skips both the lookup and the later pair of
            ' lines.
            Dim _codigoRetencion As String = _cls_Book.dtEnc.Rows(0)("CodRetencion").ToString.Trim
            Dim _cuentaRetencion As String = ""
            If Not String.IsNullOrEmpty(_codigoRetencion) Then
                _cuentaRetencion = obtenerCuentaRetencionCXP(_codigoRetencion)
                If _cuentaRetencion.ToString.Trim = "" Then
                    MessageBox.Show("Código de Retención[" & _codigoRetencion & "], no tiene cuenta contable configurada CXP en book[TablaRetencion]. NO se grabó la información contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
            End If

            Dim _codigoRetencion2 As String = _cls_Book.dtEnc.Rows(0)("CodRetencion2").ToString.Trim
            Dim _cuentaRetencion2 As String = ""
            If Not String.IsNullOrEmpty(_codigoRetencion2) Then
                _cuentaRetencion2 = obtenerCuentaRetencionCXP(_codigoRetencion2)
                If _cuentaRetencion2.ToString.Trim = "" Then
                    MessageBox.Show("Código de Retención[" & _codigoRetencion2 & "], no tiene cuenta contable configurada CXP en book[TablaRetencion]. NO se grabó la información contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
            End If


            ' The invoice date decides the entry's period. Its month and year are compared with
            ' the stored posting period and with the system's process period.
            Dim _fechaFactura As Date = _cls_Book.dtEnc.Rows(0)("FechaFactura")


            Dim _mesPoliza, _anioPoliza As Integer
            _mesPoliza = 0
            _anioPoliza = 0
            If IsDBNull(_cls_Book.dtEnc.Rows(0)("MesPoliza")) Then
                _mesPoliza = 0
            Else
                _mesPoliza = _cls_Book.dtEnc.Rows(0)("MesPoliza")
            End If
            If IsDBNull(_cls_Book.dtEnc.Rows(0)("AnioPoliza")) Then
                _anioPoliza = 0
            Else
                _anioPoliza = _cls_Book.dtEnc.Rows(0)("AnioPoliza")
            End If

            ' A stored MesPoliza/AnioPoliza means the invoice was posted before. Its date may
            ' still change within that month, but it may not move to another period, because
            ' reposting deletes and rewrites lines by folio and period. A zero or null in either
            ' field skips this check.
            If _mesPoliza > 0 And _anioPoliza > 0 Then
                If _mesPoliza <> Month(_fechaFactura) Or _anioPoliza <> Year(_fechaFactura) Then
                    MessageBox.Show("Fecha de Factura/Póliza no puede ya moverse de Periodo contable ya grabado ( Mes: " & _mesPoliza & " y Anio: " & _anioPoliza & " ).No se grabó la información Contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
            End If


            '       VALIDACIÓN  mes AMARRADO AL PERIODO DE PROCESO DE LA EMPRESA
            Dim busProjVar As New CLS_ProjectVariableBAL
            Dim bean As CLS_ProjectVariableInfo
            ' The process period is reloaded from the project variables on each call, so the
            ' override made further down does not carry into the next posting's check.
            bean = busProjVar.GetProjectVariable(ProgramName, SectionName, "MesProceso")
            MesProceso = bean.NumeroValue
            bean = busProjVar.GetProjectVariable(ProgramName, SectionName, "AnioProceso")
            AnioProceso = bean.NumeroValue
            Dim mesFacPoliza As Integer = Month(_fechaFactura)
            Dim anioFacPoliza As Integer = Year(_fechaFactura)
            ' Dates before the process period are rejected and later ones pass. With process month
            ' 5 of year Y, month 5 of Y passes the outer test, and month 7 of Y and month 2 of Y+1
            ' pass the inner one. Month 3 of Y and month 8 of Y-1 are rejected.
            If (mesFacPoliza <> MesProceso Or anioFacPoliza <> AnioProceso) Then
                If (Not ((mesFacPoliza > MesProceso And anioFacPoliza >= AnioProceso) Or (anioFacPoliza > AnioProceso))) Then
                    MessageBox.Show("Fecha de Factura/Póliza no debe ser Anterior al Periodo Mes y Anio Proceso del Sistema ( Mes: " & MesProceso & " y Anio: " & AnioProceso & " )." & vbCrLf & "No se grabó la información Contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
            End If
            ' From here the class-level process period holds the invoice's period, so the folio
            ' lookup, every helper row and the delete below all use it. These assignments must
            ' stay before those calls.
            AnioProceso = anioFacPoliza 'para poder grabar polizas de periodo mayor al periodo proceso
            MesProceso = mesFacPoliza   'para poder grabar polizas de periodo mayor al periodo proceso

            Dim _folioPoliza As Integer = 0
            If IsDBNull(_cls_Book.dtEnc.Rows(0)("FolioPoliza")) Then
                _folioPoliza = 0
            Else
                _folioPoliza = _cls_Book.dtEnc.Rows(0)("FolioPoliza")
            End If
            ' A zero or null folio means a first posting, so a new folio is taken for the
            ' invoice's period. A result of 0 from that lookup is treated as failure.
            If _folioPoliza = 0 Then
                'Obteniendo el nextFolio del periodo
                nextFolio = (New CLS_ImportaPolizaBAL).obtenSiguienteFolioPoliza(AnioProceso, MesProceso, 0)
                If nextFolio = 0 Then
                    MessageBox.Show("No se pudo obtener siguiente Folio de Póliza a utilizar; no se grabó la información Contable.", "Aviso", MessageBoxButtons.OK)
                    Exit Sub
                End If
            Else
                nextFolio = _folioPoliza
                ' A voucher number already on the invoice is reused, and its earlier lines are
                ' deleted so that reposting replaces them instead of doubling them. The delete
                ' runs on its own call, after every new line is built and just before they are saved.
            End If

            ' The filter 1 > 2 is false for every row, so the dataset holds only the lines added
            ' below.
            ePoliza_Dataset = New CLS_BookDataset("ePoliza", "1 > 2")

            ' TipoFactura chooses the layout of the entry. SERV, AF and AD credit the supplier for
            ' Total, debit IVA and debit each detail line's expense account, while INSU uses a
            ' fixed in-transit account in place of the detail lines. Any other type builds no
            ' lines, yet the steps below still run, save the folio and report success.
            Dim tipoFactura = _cls_Book.dtEnc.Rows(0)("TipoFactura").ToString.Trim
            If (tipoFactura = "SERV") Or (tipoFactura = "AF") Or (tipoFactura = "AD") Then

                'GASTOS
                'VENTAS
                Dim _cveCtaContable = _cls_Book.dtEnc.Rows(0)("CuentaProveedor").ToString.Trim
                Dim _valorFactura As Double = _cls_Book.dtEnc.Rows(0)("Total")
                Dim _numFactura As Integer = _cls_Book.dtEnc.Rows(0)("NumFactura")
                Dim _descripcionProveed = _cls_Book.dtEnc.Rows(0)("Descripcion").ToString.Trim

                ' With Total 1160, IVA 160 and details of 600 and 400, this credit of 1160 is
                ' matched by debits of 160 + 600 + 400. The entry balances only when the details
                ' add up to Total minus IVA.
                insertaMovtoServ_Credito(_cveCtaContable, _valorFactura, _numFactura, _descripcionProveed, _fechaFactura, ePoliza_Dataset, nextFolio)

                Dim _cveCtaContableImpuesto = "101050101000"
                Dim _valorIVA As Double = _cls_Book.dtEnc.Rows(0)("IVA")
                insertaMovtoServ_IVA(_cveCtaContableImpuesto, _cveCtaContable, _valorIVA, _numFactura, _fechaFactura, ePoliza_Dataset, nextFolio)

                ' Each detail row becomes one debit line, carrying its own account, description
                ' and department.
                For Each drCpto As System.Data.DataRow In _cls_Book.dtDet.Rows
                    Dim _cveCtaContableGasto As String = drCpto("CuentaGastos").ToString.Trim
                    Dim _descripCuentaGasto As String = drCpto("DescripcionCta").ToString.Trim
                    Dim _deptoGasto As String = drCpto("DeptoGasto").ToString.Trim
                    Dim _valor As Double = drCpto("Valor")

                    insertaMovtoServ_Concepto(_cveCtaContableGasto, _descripCuentaGasto, _deptoGasto, _valor, _numFactura, _fechaFactura, ePoliza_Dataset, nextFolio)

                Next
                ' Each withholding adds a pair of lines: a debit to the supplier account and a
                ' credit to the withholding account, both for the same amount. The entry stays
                ' balanced, and the supplier's net credit drops, e.g. Total 1160 with
                ' MontoRetencion1 100 leaves a net of 1060.
                If Not String.IsNullOrEmpty(_codigoRetencion) Then
                    Dim _valorRetencion As Double = _cls_Book.dtEnc.Rows(0)("MontoRetencion1").ToString.Trim
                    insertaCargoServ_Retencion(_cveCtaContable, _valorRetencion, _numFactura, _descripcionProveed, _fechaFactura, ePoliza_Dataset, nextFolio)
                    insertaCreditoServ_Retencion(_cuentaRetencion, _cveCtaContable, _valorRetencion, _numFactura, _fechaFactura, ePoliza_Dataset, nextFolio)
                End If
                ' The second withholding repeats the same pair with its own account and amount.
                If Not String.IsNullOrEmpty(_codigoRetencion2) Then
                    Dim _valorRetencion2 As Double = _cls_Book.dtEnc.Rows(0)("MontoRetencion2").ToString.Trim
                    insertaCargoServ_Retencion(_cveCtaContable, _valorRetencion2, _numFactura, _descripcionProveed, _fechaFactura, ePoliza_Dataset, nextFolio)
                    insertaCreditoServ_Retencion(_cuentaRetencion2, _cveCtaContable, _valorRetencion2, _numFactura, _fechaFactura, ePoliza_Dataset, nextFolio)
                End If

            End If

            If (tipoFactura = "INSU") Then
                'ActivoFijo/Suministros.
                Dim _cveCtaContable = _cls_Book.dtEnc.Rows(0)("CuentaProveedor").ToString.Trim
                Dim _valorFactura As Double = _cls_Book.dtEnc.Rows(0)("Total")
                Dim _numFactura As Integer = _cls_Book.dtEnc.Rows(0)("NumFactura")
                Dim _descripcionProveed = _cls_Book.dtEnc.Rows(0)("Descripcion").ToString.Trim

                ' For INSU the supplier credit is matched by a debit of the full Total to the
                ' fixed in-transit account and by a debit of IVA. The IVA is then credited back to
                ' that same in-transit account.
                insertaMovtoServ_Credito(_cveCtaContable, _valorFactura, _numFactura, _descripcionProveed, _fechaFactura, ePoliza_Dataset, nextFolio)

                Dim _cveCtaContableGasto = "101030103100"
                Dim _descripCuentaGasto = "101030103100/MERCANCIA EN TRANSITO/Prov:" & _cveCtaContable & " FACT:" & _numFactura
                Dim _deptoGasto = "50"
                Dim _valorGasto As Double = _valorFactura

                insertaMovtoServ_Concepto(_cveCtaContableGasto, _descripCuentaGasto, _deptoGasto, _valorGasto, _numFactura, _fechaFactura, ePoliza_Dataset, nextFolio)

                'IMPUESTO
                Dim _cveCtaContableImpuesto = "101050101000"
                ' With Total 1160 and IVA 160, credits of 1160 + 160 equal debits of 1160 + 160,
                ' and the in-transit account nets 1000.
                Dim _valorIVA As Double = _cls_Book.dtEnc.Rows(0)("IVA")
                insertaMovtoServ_IVA(_cveCtaContableImpuesto, _cveCtaContable, _valorIVA, _numFactura, _fechaFactura, ePoliza_Dataset, nextFolio)

                'IVA en Trancito
                insertaMovtoServ_Credito(_cveCtaContableGasto, _valorIVA, _numFactura, "101030103100/IVA EN TRANSITO/Prov:" & _cveCtaContable & "FACT:" & _numFactura, _fechaFactura, ePoliza_Dataset, nextFolio)

                ' Withholdings post exactly as they do for the service types.
                If Not String.IsNullOrEmpty(_codigoRetencion) Then
                    Dim _valorRetencion As Double = _cls_Book.dtEnc.Rows(0)("MontoRetencion1").ToString.Trim
                    insertaCargoServ_Retencion(_cveCtaContable, _valorRetencion, _numFactura, _descripcionProveed, _fechaFactura, ePoliza_Dataset, nextFolio)
                    insertaCreditoServ_Retencion(_cuentaRetencion, _cveCtaContable, _valorRetencion, _numFactura, _fechaFactura, ePoliza_Dataset, nextFolio)
                End If

                If Not String.IsNullOrEmpty(_codigoRetencion2) Then
                    Dim _valorRetencion2 As Double = _cls_Book.dtEnc.Rows(0)("MontoRetencion2").ToString.Trim
                    insertaCargoServ_Retencion(_cveCtaContable, _valorRetencion2, _numFactura, _descripcionProveed, _fechaFactura, ePoliza_Dataset, nextFolio)
                    insertaCreditoServ_Retencion(_cuentaRetencion2, _cveCtaContable, _valorRetencion2, _numFactura, _fechaFactura, ePoliza_Dataset, nextFolio)
                End If

            End If

            ' The earlier posting's lines are removed by folio and period. The period check above
            ' keeps a stored period equal to the invoice period now held in
            ' MesProceso/AnioProceso, so when a period was stored, this delete hits the earlier
            ' lines.
            If _folioPoliza <> 0 Then
                SqlHelper.ExecuteNonQuery("DELETE FROM ePoliza WHERE FolioPoliza = " & nextFolio & " AND MesProceso = " & MesProceso & " AND AnioProceso = " & AnioProceso, CONFIG.SystemConnectionString)
            End If
            ' Update writes every row the helpers added; until here, the delete just above is the
            ' only write from this posting.
            ePoliza_Dataset.Update()

            ' Storing the folio and period on the invoice sends the next run into the reuse branch
            ' and turns on the period lock checked earlier.
            If _cls_Book.dtEnc.Rows.Count > 0 Then
                _cls_Book.dtEnc.Rows(0)("FolioPoliza") = nextFolio
                _cls_Book.dtEnc.Rows(0)("MesPoliza") = MesProceso
                _cls_Book.dtEnc.Rows(0)("AnioPoliza") = AnioProceso
                _cls_Book.Save()
            End If
            MessageBox.Show("Asiento contable registrado correctamente. Folio: " & nextFolio, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Execute_CxpRegistroDeFacturasAsientoContable: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Appends the supplier credit line (NumMovimiento 1) for the given amount. The row is only
    ''' added to the dataset's HeaderTable, and the caller's Update saves it. It also serves for the
    ''' INSU in-transit IVA credit, where description text is passed in place of the supplier
    ''' description.
    ''' </summary>
    Private Sub insertaMovtoServ_Credito(CveCtaContableProveedor As String, valorFactura As Double, numFactura As Integer, descripcionProveed As String, fechaFactura As Date, ePoliza_Dataset As CLS_BookDataset, nextFolio As Integer)
        Try
            Dim dr As System.Data.DataRow = ePoliza_Dataset.HeaderTable.NewRow
            dr("CveBusqueda1") = "FACPROV"
            dr("CveBusqueda2") = "FACPROV"
            dr("CveCtaContable") = CveCtaContableProveedor
            dr("DescripCuenta") = descripcionProveed
            dr("CveDepartamento") = "50"
            dr("EstatusDet") = 0
            ' The reference joins the invoice number and the description, e.g. invoice 45 with
            ' text X gives "FAC/45 X".
            dr("ReferenciaMovto") = "FAC/" & numFactura & " " & descripcionProveed
            dr("FechaPoliza") = fechaFactura
            ' FechaMovto records the moment of posting, while FechaPoliza and FechaDocumento carry
            ' the invoice date.
            dr("FechaMovto") = Date.Now
            dr("FechaDocumento") = fechaFactura
            dr("FolioPoliza") = nextFolio
            dr("NumPoliza") = numFactura
            dr("IdCapturaContable") = 1
            dr("NumMovimiento") = 1
            dr("Cargo") = 0
            dr("Credito") = valorFactura
            dr("NumReferencia") = numFactura
            dr("ReferPoliza") = ""

            ' The period comes from the class-level fields set by the caller, not from
            ' fechaFactura.
            dr("MesProceso") = MesProceso
            dr("AnioProceso") = AnioProceso

            ePoliza_Dataset.HeaderTable.Rows.Add(dr)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Appends the IVA debit line (NumMovimiento 2) on the given tax account, and the supplier
    ''' account appears only in the reference text. A zero IVA still yields a line, with both
    ''' amounts zero.
    ''' </summary>
    Private Sub insertaMovtoServ_IVA(CveCtaContableIVA As String, CveCtaContableProveedor As String, valorIVA As Double, numFactura As Integer, fechaFactura As Date, ePoliza_Dataset As CLS_BookDataset, nextFolio As Integer)
        Try
            Dim dr As System.Data.DataRow = ePoliza_Dataset.HeaderTable.NewRow
            dr("CveBusqueda1") = "FACPROV"
            dr("CveBusqueda2") = "FACPROV"
            dr("Estatus") = "P"
            dr("CveCtaContable") = CveCtaContableIVA
            dr("DescripCuenta") = "IVA ACREEDITABLE"
            dr("CveDepartamento") = "50"
            dr("EstatusDet") = 0
            dr("ReferenciaMovto") = "FAC/" & numFactura & " IVA ProveedorCta: " & CveCtaContableProveedor
            dr("FechaPoliza") = fechaFactura
            dr("FechaMovto") = Date.Now
            dr("FolioPoliza") = nextFolio
            dr("NumPoliza") = numFactura
            dr("IdCapturaContable") = 1
            dr("NumMovimiento") = 2
            dr("Cargo") = valorIVA
            dr("Credito") = 0
            dr("NumReferencia") = numFactura
            dr("ReferPoliza") = ""
            dr("MesProceso") = MesProceso
            dr("AnioProceso") = AnioProceso

            ePoliza_Dataset.HeaderTable.Rows.Add(dr)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Appends one debit line (NumMovimiento 0) per expense concept. The department comes from the
    ''' caller rather than the fixed 50 used by the other helpers, and the reference repeats the
    ''' account and description.
    ''' </summary>
    Private Sub insertaMovtoServ_Concepto(CveCtaContableGasto As String, DescripCuentaGasto As String, DeptoGasto As String, ValorGasto As Double, numFactura As Integer, fechaFactura As Date, ePoliza_Dataset As CLS_BookDataset, nextFolio As Integer)
        Try
            Dim dr As System.Data.DataRow = ePoliza_Dataset.HeaderTable.NewRow
            dr("CveBusqueda1") = "FACPROV"
            dr("CveBusqueda2") = "FACPROV"
            dr("Estatus") = "P"
            dr("CveCtaContable") = CveCtaContableGasto
            dr("DescripCuenta") = DescripCuentaGasto
            dr("CveDepartamento") = DeptoGasto
            dr("EstatusDet") = 0
            dr("ReferenciaMovto") = "FAC/" & numFactura & " " & CveCtaContableGasto & "/" & DescripCuentaGasto
            dr("FechaPoliza") = fechaFactura
            dr("FechaMovto") = Date.Now
            dr("FolioPoliza") = nextFolio
            dr("NumPoliza") = numFactura
            dr("IdCapturaContable") = 1
            dr("NumMovimiento") = 0
            dr("Cargo") = ValorGasto
            dr("Credito") = 0
            dr("NumReferencia") = numFactura
            dr("ReferPoliza") = ""
            dr("MesProceso") = MesProceso
            dr("AnioProceso") = AnioProceso

            ePoliza_Dataset.HeaderTable.Rows.Add(dr)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Appends the debit that lowers the amount owed to the supplier by the withheld value. It
    ''' mirrors the supplier credit row except for the swapped amount columns and the RETENCION
    ''' prefix in the reference.
    ''' </summary>
    Private Sub insertaCargoServ_Retencion(CveCtaContableProveedor As String, valorRetencion As Double, numFactura As Integer, descripcionProveed As String, fechaFactura As Date, ePoliza_Dataset As CLS_BookDataset, nextFolio As Integer)
        Try
            Dim dr As System.Data.DataRow = ePoliza_Dataset.HeaderTable.NewRow
            dr("CveBusqueda1") = "FACPROV"
            dr("CveBusqueda2") = "FACPROV"
            dr("CveCtaContable") = CveCtaContableProveedor
            dr("DescripCuenta") = descripcionProveed
            dr("CveDepartamento") = "50"
            dr("EstatusDet") = 0
            dr("ReferenciaMovto") = "RETENCION FAC/" & numFactura & " " & descripcionProveed
            dr("FechaPoliza") = fechaFactura
            dr("FechaMovto") = Date.Now
            dr("FechaDocumento") = fechaFactura
            dr("FolioPoliza") = nextFolio
            dr("NumPoliza") = numFactura
            dr("IdCapturaContable") = 1
            dr("NumMovimiento") = 1

            dr("Cargo") = valorRetencion
            dr("Credito") = 0

            dr("NumReferencia") = numFactura
            dr("ReferPoliza") = ""
            dr("MesProceso") = MesProceso
            dr("AnioProceso") = AnioProceso

            ePoliza_Dataset.HeaderTable.Rows.Add(dr)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Appends the credit to the withholding account. Its description is looked up from that
    ''' account through CLS_ImportaPolizaBAL rather than passed in.
    ''' </summary>
    Private Sub insertaCreditoServ_Retencion(CveCtaContableRetencion As String, CveCtaContableProveedor As String, valorRetencion As Double, numFactura As Integer, fechaFactura As Date, ePoliza_Dataset As CLS_BookDataset, nextFolio As Integer)
        Try
            Dim dr As System.Data.DataRow = ePoliza_Dataset.HeaderTable.NewRow
            dr("CveBusqueda1") = "FACPROV"
            dr("CveBusqueda2") = "FACPROV"
            dr("Estatus") = "P"
            dr("CveCtaContable") = CveCtaContableRetencion
            dr("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableRetencion)
            dr("CveDepartamento") = "50"
            dr("EstatusDet") = 0
            dr("ReferenciaMovto") = "FAC/" & numFactura & " RETENCION ProveedorCta: " & CveCtaContableProveedor
            dr("FechaPoliza") = fechaFactura
            dr("FechaMovto") = Date.Now
            dr("FolioPoliza") = nextFolio
            dr("NumPoliza") = numFactura
            dr("IdCapturaContable") = 1
            dr("NumMovimiento") = 2

            dr("Cargo") = 0
            dr("Credito") = valorRetencion

            dr("NumReferencia") = numFactura
            dr("ReferPoliza") = ""
            dr("MesProceso") = MesProceso
            dr("AnioProceso") = AnioProceso

            ePoliza_Dataset.HeaderTable.Rows.Add(dr)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Returns the CXP retention account for a withholding code, or an empty string when no row
    ''' matches. Callers treat the empty string as "not configured". After an exception the message
    ''' is shown and the exception is passed on to the caller.
    ''' </summary>
    Private Function obtenerCuentaRetencionCXP(CodigoRetencion As String) As String
        ' The result stays empty when the query returns no table or no rows.
        Dim cveCtaRetenCXP As String = ""
        Dim _cls_Book As CLS_Book = Nothing
        Dim _beanBook As CLS_BookInfo
        Dim drEnc As DataTable = Nothing
        Try
            _cls_Book = New CLS_Book
            ' The withholding table's name is read from the TablaRetencion book definition rather
            ' than written into the query.
            _beanBook = _cls_Book.GetBook("TablaRetencion")
            ' Single quotes in the code are doubled so the value stays one SQL string literal,
            ' e.g. A'B becomes 'A''B'. Only rows with num_doc above zero count, and the first
            ' matching row is used.
            drEnc = SqlHelper.ExecuteDatatable("SELECT CveCtaRetenCXP FROM " & _beanBook.HeaderTableName _
                                               & " WHERE Codigo = '" & Replace(CodigoRetencion, "'", "''") & "'" _
                                               & " AND num_doc>0" _
                                               , CONFIG.SystemConnectionString)

            If (Not drEnc Is Nothing) Then
                If drEnc.Rows.Count > 0 Then
                    cveCtaRetenCXP = drEnc.Rows(0)("CveCtaRetenCXP").ToString.Trim
                End If
            End If
            Return cveCtaRetenCXP

        Catch ex As Exception
            ' The message is shown here, and the rethrown exception is shown again by the caller's
            ' own catch.
            MessageBox.Show("obtenerCuentaRetencionCXP: " & ex.Message)
            Throw
        End Try
    End Function
End Class


End Namespace
