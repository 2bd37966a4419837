' Turns a saved supplier credit note or a saved customer retention record into an accounting entry
' (póliza) in the ePoliza table, then stamps the source record with the folio and period used.
' Each Execute_ routine loads one document from a book and checks that its date fits both the open
' process period and any period already recorded. It then picks a new folio or reuses the existing
' one, and builds rows through small insert helpers that all add to one shared target dataset. The
' helpers read the class fields MesProceso and AnioProceso, so those fields must hold the
' document's period before any helper runs. Re-running on a record that already has a folio
' deletes that folio's rows and writes them again.
Imports System.Windows.Forms
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports DevExpress.XtraSplashScreen
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.WinForms.Common
Imports SpreadsheetGear

Namespace Classes
Partial Public Class CLS_MenuOption
    Inherits BaseMenuOptions

    ''' <summary>
    ''' Shared by both Execute_ routines and all the insert helpers. The fields are first loaded
    ''' with the system's process period, then overwritten with the document's month and year, which
    ''' every ePoliza row then receives.
    ''' </summary>
    Private MesProceso As Integer, AnioProceso As Integer
    ''' <summary>
    ''' Program and section keys passed, together with "MesProceso" or "AnioProceso", to
    ''' GetProjectVariable to read the process period.
    ''' </summary>
    Private ProgramName As String = "Polizas"
    Private SectionName As String = "Polizas"

    ''' <summary>
    ''' Builds the entry for credit note IdNumDoc of book cxpRecepcionNotaCred: one debit to the
    ''' supplier account for the total, one credit to the IVA account for the tax, and one credit
    ''' per detail line. Each validation failure shows a message and returns before anything is
    ''' written; any exception is caught at the end and shown with the routine's name.
    ''' </summary>
    Private Sub Execute_CxpRegistroDeNotasCreditoAsientoContable(IdNumDoc As Integer)
        Dim ePoliza_Dataset As CLS_BookDataset = Nothing
        Dim NextFolio As Integer = 0
        Try
            MessageBox.Show("Se registrará el Asiento Contable.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)

            Dim BookBAL As New CLS_Book
            Dim objBook As New CLS_BookInfo
            objBook = BookBAL.GetBook("cxpRecepcionNotaCred")
            If objBook Is Nothing Then
                MessageBox.Show("No se pudo cargar el book [cxpRecepcionNotaCred]. No se grabó la información contable.", "", MessageBoxButtons.OK)
                Exit Sub
            End If

            Dim book As New CLS_Book_Document(objBook)
            book.SetNumDocto(IdNumDoc)
            If book Is Nothing Then
                MessageBox.Show("No se pudo cargar el registro (#" & IdNumDoc & ") del book [cxpRecepcionNotaCred]. No se grabó la información contable.", "", MessageBoxButtons.OK)
                Exit Sub
            End If

            ' Header row 0 drives the whole entry, so past this check Rows(0) can be read freely.
            If book.dtEnc.Rows.Count = 0 Then
                MessageBox.Show("No se existe el registro (#" & IdNumDoc & ") del book [cxpRecepcionNotaCred]. No se grabó la información contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            ' Without detail lines no entry is built, so the loop below always adds at least one
            ' expense row.
            If book.dtDet.Rows.Count = 0 Then
                MessageBox.Show("No se capturaron detalles en la Captura de la Nota de Crédito. No se grabó la información contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' FechaFactura is both the entry date and the source of the accounting period; a null
            ' value there fails the conversion and lands in the Catch.
            Dim FacturaFecha As Date = book.dtEnc.Rows(0)("FechaFactura")

            ' MesPoliza and AnioPoliza hold the period of an entry saved earlier; null reads as 0,
            ' meaning no entry exists yet.
            Dim MesPolIniciada As Integer = 0, AnioPolIniciada As Integer = 0
            If IsDBNull(book.dtEnc.Rows(0)("MesPoliza")) Then
                MesPolIniciada = 0
            Else
                MesPolIniciada = book.dtEnc.Rows(0)("MesPoliza")
            End If
            If IsDBNull(book.dtEnc.Rows(0)("AnioPoliza")) Then
                AnioPolIniciada = 0
            Else
                AnioPolIniciada = book.dtEnc.Rows(0)("AnioPoliza")
            End If
            ' Once an entry exists, the document date must stay in that same month and year.
            ' Example: a stored month 4 with the date moved to month 5 is refused, while a date
            ' still in month 4 proceeds. This also keeps the later DELETE pointed at the period
            ' the old rows were saved in.
            If (MesPolIniciada > 0 And AnioPolIniciada > 0) _
                And ((MesPolIniciada <> Month(FacturaFecha)) Or (AnioPolIniciada <> Year(FacturaFecha))) Then
                MessageBox.Show("Fecha de NotaCredito/Póliza no puede ya moverse de Periodo contable ya grabado ( Mes: " & MesPolIniciada & " y Anio: " & AnioPolIniciada & " ).No se grabó la información Contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Reads the open process period; each NumeroValue is assigned to an Integer field.
            Dim ProjectVariables_BAL As New CLS_ProjectVariableBAL
            Dim objVariableInfo As CLS_ProjectVariableInfo
            objVariableInfo = ProjectVariables_BAL.GetProjectVariable(ProgramName, SectionName, "MesProceso")
            MesProceso = objVariableInfo.NumeroValue
            objVariableInfo = ProjectVariables_BAL.GetProjectVariable(ProgramName, SectionName, "AnioProceso")
            AnioProceso = objVariableInfo.NumeroValue
            Dim Mes_Factura As Integer = Month(FacturaFecha)
            Dim Anio_Factura As Integer = Year(FacturaFecha)
            ' Rejects a document dated before the process period and accepts the same or any later
            ' period. Example with process month 5 of year Y: month 3 of Y differs and is later in
            ' neither month nor year, so it is refused. Month 5 of Y passes as equal, and month 7
            ' of Y or month 1 of Y+1 pass as later.
            If ((Mes_Factura <> MesProceso) Or (Anio_Factura <> AnioProceso)) _
                And Not ((((Mes_Factura > MesProceso) And Anio_Factura >= AnioProceso)) Or (Anio_Factura > AnioProceso)) _
                Then
                MessageBox.Show("Fecha de NotaCRredito/Póliza no debe ser Anterior al Periodo Mes y Anio Proceso del Sistema ( Mes: " & MesProceso & " y Anio: " & AnioProceso & " )." & vbCrLf & "No se grabó la información Contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            ' From here the fields carry the document's period, not the system's; the folio
            ' lookup, the DELETE and every helper use these values.
            AnioProceso = Anio_Factura
            MesProceso = Mes_Factura

            Dim PolizaFolio As Integer = 0
            If IsDBNull(book.dtEnc.Rows(0)("FolioPoliza")) Then
                PolizaFolio = 0
            Else
                PolizaFolio = book.dtEnc.Rows(0)("FolioPoliza")
            End If
            ' No folio yet: ask for the next one in this period; a returned 0 is treated as
            ' failure and stops before any write.
            If PolizaFolio = 0 Then
                NextFolio = New SinfCore.BusinessLayer.CLS_ImportaPolizaBAL().obtenSiguienteFolioPoliza(AnioProceso, MesProceso, 0)
                If NextFolio = 0 Then
                    MessageBox.Show("No se pudo obtener siguiente Folio de Póliza a utilizar; no se grabó la información Contable.", "Aviso", MessageBoxButtons.OK)
                    Exit Sub
                End If
            Else
                ' A folio already exists: reuse it and delete its earlier ePoliza rows for the
                ' same period, so the rows added below replace them instead of being added twice.
                NextFolio = PolizaFolio
                SqlHelper.ExecuteNonQuery("DELETE FROM ePoliza WHERE FolioPoliza = " & NextFolio & " AND MesProceso = " & MesProceso & " AND AnioProceso = " & AnioProceso, CONFIG.SystemConnectionString)
            End If

            ' The filter "1 > 2" is never true, so no existing ePoliza rows are selected; the
            ' dataset holds only the rows the helpers add, and Update writes just those.
            ePoliza_Dataset = New CLS_BookDataset("ePoliza", "1 > 2")

            ' Header values are converted directly; a null Total, NumFactura or IVA fails its
            ' conversion and is reported by the Catch.
            Dim CteCodigo As String = book.dtEnc.Rows(0)("CuentaProveedor").ToString.Trim
            Dim Total As Double = book.dtEnc.Rows(0)("Total")
            Dim Factura As Integer = book.dtEnc.Rows(0)("NumFactura")
            Dim Descrpcn As String = book.dtEnc.Rows(0)("Descripcion").ToString.Trim
            ' Debit side: the supplier account is charged with the note's Total. The entry
            ' balances only when Total equals IVA plus the sum of the detail Valor amounts, and
            ' nothing here compares them. Example: Total 116, IVA 16 and one detail of 100 give
            ' 116 debit and 116 credit.
            insertaNotaMovto_Cargo(CteCodigo, Total, Factura, Descrpcn, FacturaFecha, ePoliza_Dataset, NextFolio)

            ' The IVA account key is fixed in code rather than read from the book or a project
            ' variable.
            Dim CveCtaContableIVA As String = "101050101000"

            Dim IVAImporte As Double = book.dtEnc.Rows(0)("IVA")
            insertaNotaMovto_IVA(CveCtaContableIVA, CteCodigo, IVAImporte, Factura, FacturaFecha, ePoliza_Dataset, NextFolio)

            ' One credit row per detail line, each with its own expense account, description and
            ' department.
            For Each rFCR As DataRow In book.dtDet.Rows
                Dim Cuenta As String = rFCR("CuentaGastos").ToString.Trim
                Dim Descripcion As String = rFCR("DescripcionCta").ToString.Trim
                Dim CveDepto As String = rFCR("DeptoGasto").ToString.Trim
                Dim valor As Double = rFCR("Valor")
                insertaNotaMovto_Concepto(Cuenta, Descripcion, CveDepto, valor, Factura, FacturaFecha, ePoliza_Dataset, NextFolio)
            Next

            ' Rows are written to ePoliza before the source record is stamped; if Update throws,
            ' the record keeps its old folio and period.
            ePoliza_Dataset.Update()
            If book.dtEnc.Rows.Count > 0 Then
                ' Storing folio, month and year on the record is what lets a later run reuse the
                ' folio and enforce the period lock above.
                book.dtEnc.Rows(0)("FolioPoliza") = NextFolio
                book.dtEnc.Rows(0)("MesPoliza") = MesProceso
                book.dtEnc.Rows(0)("AnioPoliza") = AnioProceso
                book.Save()
            End If

            MessageBox.Show("Asiento contable registrado correctamente. Folio: " & NextFolio, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            ' Any exception, including those rethrown by the helpers, ends here as a message;
            ' nothing propagates to the caller.
            MessageBox.Show("Execute_CxpRegistroDeNotasCreditoAsientoContable: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the supplier debit row, movement number 1, to the pending dataset; nothing reaches the
    ''' database until the caller runs Update. The row's period comes from the class fields, not
    ''' from the date argument.
    ''' </summary>
    Private Sub insertaNotaMovto_Cargo(ByVal CveCtaContableProveedor As String, ByVal valorFactura As Double, ByVal numFactura As Integer, ByVal descripcionProveed As String, ByVal fechaFactura As Date, ByVal ePoliza_Dataset As CLS_BookDataset, ByVal nextFolio As Integer)
        Try
            Dim row As DataRow = ePoliza_Dataset.HeaderTable.NewRow()
            row.Item("CveBusqueda1") = "NOTAPROV"
            row.Item("CveBusqueda2") = "NOTAPROV"
            row.Item("CveCtaContable") = CveCtaContableProveedor
            row.Item("DescripCuenta") = descripcionProveed
            row.Item("CveDepartamento") = "50"
            row.Item("EstatusDet") = 0
            ' The reference joins the invoice number and the supplier description, e.g. invoice 57
            ' gives "NOTA/57 " followed by the description.
            row.Item("ReferenciaMovto") = "NOTA/" & numFactura & " " & descripcionProveed
            row.Item("FechaPoliza") = fechaFactura
            row.Item("FechaMovto") = Now
            row.Item("FechaDocumento") = fechaFactura
            row.Item("FolioPoliza") = nextFolio
            row.Item("NumPoliza") = numFactura
            row.Item("IdCapturaContable") = 1
            row.Item("NumMovimiento") = 1
            row.Item("Cargo") = valorFactura
            row.Item("Credito") = 0
            row.Item("NumReferencia") = numFactura
            row.Item("ReferPoliza") = ""
            row.Item("MesProceso") = MesProceso
            row.Item("AnioProceso") = AnioProceso
            ePoliza_Dataset.HeaderTable.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Adds the IVA row, movement number 2, crediting valorIVA; the supplier account appears only
    ''' inside the reference text.
    ''' </summary>
    Private Sub insertaNotaMovto_IVA(ByVal CveCtaContableIVA As String, ByVal CveCtaContableProveedor As String, ByVal valorIVA As Double, ByVal numFactura As Integer, ByVal fechaFactura As Date, ByVal ePoliza_Dataset As CLS_BookDataset, ByVal nextFolio As Integer)
        Try
            Dim row As DataRow = ePoliza_Dataset.HeaderTable.NewRow()
            row.Item("CveBusqueda1") = "NOTAPROV"
            row.Item("CveBusqueda2") = "NOTAPROV"
            row.Item("Estatus") = "P"
            row.Item("CveCtaContable") = CveCtaContableIVA
            row.Item("DescripCuenta") = "IVA ACREEDITABLE"
            row.Item("CveDepartamento") = "50"
            row.Item("EstatusDet") = 0
            row.Item("ReferenciaMovto") = "NOTA/" & numFactura & " IVA ProveedorCta: " & CveCtaContableProveedor
            row.Item("FechaPoliza") = fechaFactura
            row.Item("FechaMovto") = Now
            row.Item("FolioPoliza") = nextFolio
            row.Item("NumPoliza") = numFactura
            row.Item("IdCapturaContable") = 1
            row.Item("NumMovimiento") = 2
            row.Item("Cargo") = 0
            row.Item("Credito") = valorIVA
            row.Item("NumReferencia") = numFactura
            row.Item("ReferPoliza") = ""
            row.Item("MesProceso") = MesProceso
            row.Item("AnioProceso") = AnioProceso
            ePoliza_Dataset.HeaderTable.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Adds one expense row per call. Every such row gets movement number 0, so rows of one entry
    ''' are told apart by account and reference, not by that number.
    ''' </summary>
    Private Sub insertaNotaMovto_Concepto(ByVal CveCtaContableGasto As String, ByVal DescripCuentaGasto As String, ByVal DeptoGasto As String, ByVal ValorGasto As Double, ByVal numFactura As Integer, ByVal fechaFactura As Date, ByVal ePoliza_Dataset As CLS_BookDataset, ByVal nextFolio As Integer)
        Try
            Dim row As DataRow = ePoliza_Dataset.HeaderTable.NewRow()
            row.Item("CveBusqueda1") = "NOTAPROV"
            row.Item("CveBusqueda2") = "NOTAPROV"
            row.Item("Estatus") = "P"
            row.Item("CveCtaContable") = CveCtaContableGasto
            row.Item("DescripCuenta") = DescripCuentaGasto
            row.Item("CveDepartamento") = DeptoGasto
            row.Item("EstatusDet") = 0
            row.Item("ReferenciaMovto") = "NOTA/" & numFactura & " " & CveCtaContableGasto & "/" & DescripCuentaGasto
            row.Item("FechaPoliza") = fechaFactura
            row.Item("FechaMovto") = Now
            row.Item("FolioPoliza") = nextFolio
            row.Item("NumPoliza") = numFactura
            row.Item("IdCapturaContable") = 1
            row.Item("NumMovimiento") = 0
            row.Item("Cargo") = 0
            row.Item("Credito") = ValorGasto
            row.Item("NumReferencia") = numFactura
            row.Item("ReferPoliza") = ""
            row.Item("MesProceso") = MesProceso
            row.Item("AnioProceso") = AnioProceso
            ePoliza_Dataset.HeaderTable.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


#Region "Execute_CxcRegistroDeRetencionesAsientoContable"

    ''' <summary>
    ''' Builds the entry for retention record IdNumDoc of book RecepcionDeRetencionCXC: a credit to
    ''' the customer account for the total retained, and a debit for each of up to two retention
    ''' codes present. The flow, folio handling and period rules match the credit-note routine.
    ''' </summary>
    Private Sub Execute_CxcRegistroDeRetencionesAsientoContable(IdNumDoc As Integer)
        Dim ePoliza_Dataset As CLS_BookDataset = Nothing
        Dim NextFolio As Integer = 0
        Try
            MessageBox.Show("Se registrará el Asiento Contable.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)

            Dim BookBAL As New CLS_Book
            Dim objBook As New CLS_BookInfo
            objBook = BookBAL.GetBook("RecepcionDeRetencionCXC")
            If objBook Is Nothing Then
                MessageBox.Show("No se pudo cargar el book [RecepcionDeRetencionCXC]. No se grabó la información contable.", "", MessageBoxButtons.OK)
                Exit Sub
            End If

            Dim book As New CLS_Book_Document(objBook)
            book.SetNumDocto(IdNumDoc)
            If book Is Nothing Then
                MessageBox.Show("No se pudo cargar el registro (#" & IdNumDoc & ") del book [RecepcionDeRetencionCXC]. No se grabó la información contable.", "", MessageBoxButtons.OK)
                Exit Sub
            End If

            If book.dtEnc.Rows.Count = 0 Then
                MessageBox.Show("No se existe el registro (#" & IdNumDoc & ") del book [RecepcionDeRetencionCXC]. No se grabó la información contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Each retention code is optional; an empty code skips both the account lookup and its
            ' debit row. Every present code is resolved before the folio step, so a code with no
            ' account stops the run before old rows are deleted.
            Dim cveRetencion1 As String = book.dtEnc.Rows(0)("CodRetencion1").ToString.Trim
            Dim CveCtaContableRetencion1 As String = ""
            Dim ImporteRetencion1 As Double = 0
            If Not String.IsNullOrEmpty(cveRetencion1) Then
                CveCtaContableRetencion1 = obtenerCuentaRetencionCXC(cveRetencion1)
                If CveCtaContableRetencion1.ToString.Trim = "" Then
                    MessageBox.Show("Código de Retención[" & cveRetencion1 & "], no tiene cuenta contable CXC configurada en book[TablaRetencion]. NO se grabó la información contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
                ' The amount is read as trimmed text and converted implicitly to Double; text that
                ' cannot convert throws and is reported by the Catch.
                ImporteRetencion1 = book.dtEnc.Rows(0)("MontoRetencion1").ToString.Trim
            End If

            Dim cveRetencion2 As String = book.dtEnc.Rows(0)("CodRetencion2").ToString.Trim
            Dim CveCtaContableRetencion2 As String = ""
            Dim ImporteRetencion2 As Double = 0
            If Not String.IsNullOrEmpty(cveRetencion2) Then
                CveCtaContableRetencion2 = obtenerCuentaRetencionCXC(cveRetencion2)
                If CveCtaContableRetencion2.ToString.Trim = "" Then
                    MessageBox.Show("Código de Retención[" & cveRetencion2 & "], no tiene cuenta contable CXC configurada en book[TablaRetencion]. NO se grabó la información contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
                ImporteRetencion2 = book.dtEnc.Rows(0)("MontoRetencion2").ToString.Trim
            End If

            ' The retention date sets both the entry date and the period checked below.
            Dim FechaRetencion As Date = book.dtEnc.Rows(0)("FechaRetencion")

            Dim MesPolIniciada As Integer = 0, AnioPolIniciada As Integer = 0
            If IsDBNull(book.dtEnc.Rows(0)("MesPoliza")) Then
                MesPolIniciada = 0
            Else
                MesPolIniciada = book.dtEnc.Rows(0)("MesPoliza")
            End If
            If IsDBNull(book.dtEnc.Rows(0)("AnioPoliza")) Then
                AnioPolIniciada = 0
            Else
                AnioPolIniciada = book.dtEnc.Rows(0)("AnioPoliza")
            End If
            ' Same lock as in the credit-note routine: a record with a saved period cannot move to
            ' another month or year.
            If (MesPolIniciada > 0 And AnioPolIniciada > 0) _
                And ((MesPolIniciada <> Month(FechaRetencion)) Or (AnioPolIniciada <> Year(FechaRetencion))) Then
                MessageBox.Show("Fecha de Retención/Póliza no puede ya moverse de Periodo contable ya grabado ( Mes: " & MesPolIniciada & " y Anio: " & AnioPolIniciada & " ).No se grabó la información Contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If


            Dim ProjectVariables_BAL As New CLS_ProjectVariableBAL
            Dim objVariableInfo As CLS_ProjectVariableInfo
            objVariableInfo = ProjectVariables_BAL.GetProjectVariable(ProgramName, SectionName, "MesProceso")
            MesProceso = objVariableInfo.NumeroValue
            objVariableInfo = ProjectVariables_BAL.GetProjectVariable(ProgramName, SectionName, "AnioProceso")
            AnioProceso = objVariableInfo.NumeroValue
            Dim Mes_Factura As Integer = Month(FechaRetencion)
            Dim Anio_Factura As Integer = Year(FechaRetencion)
            ' Same rule as the credit-note check: with process month 5 of year Y, month 4 of Y is
            ' refused, while month 5 or later of Y, or any later year, is accepted.
            If ((Mes_Factura <> MesProceso) Or (Anio_Factura <> AnioProceso)) _
                And Not ((((Mes_Factura > MesProceso) And Anio_Factura >= AnioProceso)) Or (Anio_Factura > AnioProceso)) _
                Then
                MessageBox.Show("Fecha de Factura/Póliza no debe ser Anterior al Periodo Mes y Anio Proceso del Sistema ( Mes: " & MesProceso & " y Anio: " & AnioProceso & " )." & vbCrLf & "No se grabó la información Contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            ' The helpers below stamp these document-period values on each row.
            AnioProceso = Anio_Factura
            MesProceso = Mes_Factura

            Dim PolizaFolio As Integer = 0
            If IsDBNull(book.dtEnc.Rows(0)("FolioPoliza")) Then
                PolizaFolio = 0
            Else
                PolizaFolio = book.dtEnc.Rows(0)("FolioPoliza")
            End If
            ' A missing folio is requested for this period, and 0 means failure; an existing folio
            ' is reused after its old rows are deleted.
            If PolizaFolio = 0 Then
                NextFolio = New SinfCore.BusinessLayer.CLS_ImportaPolizaBAL().obtenSiguienteFolioPoliza(AnioProceso, MesProceso, 0)
                If NextFolio = 0 Then
                    MessageBox.Show("No se pudo obtener siguiente Folio de Póliza a utilizar; no se grabó la información Contable.", "Aviso", MessageBoxButtons.OK)
                    Exit Sub
                End If
            Else
                NextFolio = PolizaFolio
                SqlHelper.ExecuteNonQuery("DELETE FROM ePoliza WHERE FolioPoliza = " & NextFolio & " AND MesProceso = " & MesProceso & " AND AnioProceso = " & AnioProceso, CONFIG.SystemConnectionString)
            End If

            ePoliza_Dataset = New CLS_BookDataset("ePoliza", "1 > 2")

            ' A null total retained becomes 0, so the customer credit row is still added, with
            ' amount 0.
            Dim ImporteRetencion As Double = 0
            If IsDBNull(book.dtEnc.Rows(0)("TOTALRETENCIN")) Then
                ImporteRetencion = 0
            Else
                ImporteRetencion = book.dtEnc.Rows(0)("TOTALRETENCIN")
            End If

            Dim CveCliente As String = book.dtEnc.Rows(0)("CveCtaContable").ToString.Trim
            Dim Factura As Integer = book.dtEnc.Rows(0)("NumFactura")
            Dim Descrpcn As String = book.dtEnc.Rows(0)("Descripcion").ToString.Trim
            ' Credit side: the customer account takes the whole retained total. Debits match it
            ' only if TOTALRETENCIN equals the retention amounts of the codes present; e.g. a
            ' total of 10 with amounts 6 and 4 balances.
            insertaCredito_RetencionCXC(CveCliente, ImporteRetencion, Factura, Descrpcn, FechaRetencion, ePoliza_Dataset, NextFolio)

            If Not String.IsNullOrEmpty(cveRetencion1) Then
                insertaCargo_RetencionCXC(CveCtaContableRetencion1, CveCliente, ImporteRetencion1, Factura, FechaRetencion, ePoliza_Dataset, NextFolio)
            End If

            If Not String.IsNullOrEmpty(cveRetencion2) Then
                insertaCargo_RetencionCXC(CveCtaContableRetencion2, CveCliente, ImporteRetencion2, Factura, FechaRetencion, ePoliza_Dataset, NextFolio)
            End If

            ' As in the credit-note routine, entry rows are written first and the record is
            ' stamped afterwards, so a failed Update leaves the record unchanged.
            ePoliza_Dataset.Update()
            If book.dtEnc.Rows.Count > 0 Then
                book.dtEnc.Rows(0)("FolioPoliza") = NextFolio
                book.dtEnc.Rows(0)("MesPoliza") = MesProceso
                book.dtEnc.Rows(0)("AnioPoliza") = AnioProceso
                book.Save()
            End If

            MessageBox.Show("Asiento contable registrado correctamente. Folio: " & NextFolio, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            ' Any exception from the lookups, conversions, helpers or saves ends here as a
            ' message.
            MessageBox.Show("Execute_CxcRegistroDeRetencionesAsientoContable: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the customer credit row, movement number 1, and also sets FechaDocumento to the
    ''' retention date.
    ''' </summary>
    Private Sub insertaCredito_RetencionCXC(ByVal CveCtaContableCliente As String, ByVal valorRetencion As Double, ByVal numFactura As Integer, ByVal descripcionCliente As String, ByVal FechaRetencion As Date, ByVal ePoliza_Dataset As CLS_BookDataset, ByVal nextFolio As Integer)
        Try
            Dim row As DataRow = ePoliza_Dataset.HeaderTable.NewRow()
            row.Item("CveBusqueda1") = "RETCXC"
            row.Item("CveBusqueda2") = "RETCXC"
            row.Item("CveCtaContable") = CveCtaContableCliente
            row.Item("DescripCuenta") = descripcionCliente
            row.Item("CveDepartamento") = "50"
            row.Item("EstatusDet") = 0
            row.Item("ReferenciaMovto") = "RETENCION CXC FAC/" & numFactura & " " & descripcionCliente
            row.Item("FechaPoliza") = FechaRetencion
            row.Item("FechaMovto") = Now
            row.Item("FechaDocumento") = FechaRetencion
            row.Item("FolioPoliza") = nextFolio
            row.Item("NumPoliza") = numFactura
            row.Item("IdCapturaContable") = 1
            row.Item("NumMovimiento") = 1
            row.Item("Cargo") = 0
            row.Item("Credito") = valorRetencion
            row.Item("NumReferencia") = numFactura
            row.Item("ReferPoliza") = ""
            row.Item("MesProceso") = MesProceso
            row.Item("AnioProceso") = AnioProceso
            ePoliza_Dataset.HeaderTable.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Adds one retention debit row with movement number 2; when both codes are present, both rows
    ''' share that number.
    ''' </summary>
    Private Sub insertaCargo_RetencionCXC(ByVal CveCtaContableRetencionCXC As String, ByVal CveCtaContableCliente As String, ByVal valorRetencion As Double, ByVal numFactura As Integer, ByVal FechaRetencion As Date, ByVal ePoliza_Dataset As CLS_BookDataset, ByVal nextFolio As Integer)
        Try
            Dim row As DataRow = ePoliza_Dataset.HeaderTable.NewRow()
            row.Item("CveBusqueda1") = "RETCXC"
            row.Item("CveBusqueda2") = "RETCXC"
            row.Item("Estatus") = "P"
            row.Item("CveCtaContable") = CveCtaContableRetencionCXC
            ' The account description is looked up from the account key instead of being passed in
            ' by the caller.
            row.Item("DescripCuenta") = SinfCore.BusinessLayer.CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableRetencionCXC)
            row.Item("CveDepartamento") = "50"
            row.Item("EstatusDet") = 0
            row.Item("ReferenciaMovto") = "FAC/" & numFactura & " RETENCION CXC ClienteCta: " & CveCtaContableCliente
            row.Item("FechaPoliza") = FechaRetencion
            row.Item("FechaMovto") = Now
            row.Item("FolioPoliza") = nextFolio
            row.Item("NumPoliza") = numFactura
            row.Item("IdCapturaContable") = 1
            row.Item("NumMovimiento") = 2
            row.Item("Cargo") = valorRetencion
            row.Item("Credito") = 0
            row.Item("NumReferencia") = numFactura
            row.Item("ReferPoliza") = ""
            row.Item("MesProceso") = MesProceso
            row.Item("AnioProceso") = AnioProceso
            ePoliza_Dataset.HeaderTable.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

End Class
End Namespace
