' Copies one company's accounting entries for the month before its process month into the entry
' book of each company marked as one of its consolidators, then records the month that was sent.
' On load the form fills the company, year and month lists and reads the company's process month
' and year from the project variables book. The year and month lists only show that period and
' cannot be edited. The button handler does all copying inside one transaction held on SqlHelper's
' shared connection object, and commits at the end or rolls back in its catch. When a caller sets
' prop_claveSistemaContable before showing the form, the first activation selects that company,
' runs the consolidation with no Yes/No question and closes the form.
Imports DevExpress.XtraBars
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer

Public Class frmConsolidaEmpresa
    Inherits WinForms.eBookGeneralRibbonForm

#Region " Codigo generado por el Diseñador de Windows Forms "

#End Region

#Region "variables"

    ''' <summary>
    ''' Company key set by the caller; when non-empty it switches the form to unattended mode in
    ''' both the activation handler and the button handler.
    ''' </summary>
    Private claveSistemaContable As String
    Private AccountSystemBAL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_AccountingSystemBAL
    Private dtAccountSystems As DataTable = Nothing
    ''' <summary>
    ''' Stays True while the company list is being data-bound in Load, so the SelectedValueChanged
    ''' events raised by binding are ignored until the lists are ready.
    ''' </summary>
    Private primera As Boolean = True
    ''' <summary>
    ''' Defaults to the current month and year; obtieneMesAnioProceso overwrites them from the
    ''' project variables book. The consolidation uses the month before this pair.
    ''' </summary>
    Private MesProceso As Integer = Now.Month
    Private AnioProceso As Integer = Now.Year
    Const ProgramName As String = "MINETRA"
    ''' <summary>
    ''' Holds the selected company key, used as the section when searching the project variables.
    ''' </summary>
    Private SectionName As String = ""
    ''' <summary>
    ''' Set only at the end of a successful Load, and cleared on first use, so the unattended run
    ''' happens once even though the handler listens to both Activated and Shown.
    ''' </summary>
    Private lActivate As Boolean = False

#End Region

#Region "Properties"

    Public Property prop_claveSistemaContable() As String
        Get
            Return Me.claveSistemaContable
        End Get
        Set(ByVal Value As String)
            Me.claveSistemaContable = Value
        End Set
    End Property

#End Region

#Region "Main Menu BarItemClick Handlers"
    ''' <summary>
    ''' Clearing primera before calling the change handler directly means the first company's
    ''' process period is loaded and shown once the year and month lists already have their data
    ''' sources.
    ''' </summary>
    Private Sub frmConsolidaEmpresa_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            FormNameBarStaticItem.Caption = Me.Text

            loadComboEmpresas()

            Dim objAnios As New CLS_AniosBAL()
            Dim objMeses As New CLS_MesesBAL()

            Dim dtAnios As DataTable = objAnios.GetSimpleHelpTable()
            Dim dtMeses As DataTable = objMeses.GetSimpleHelpTable()

            AnioCmb.DataSource = dtAnios
            AnioCmb.DisplayMember = "NumeroAnio"
            AnioCmb.ValueMember = "NumeroAnio"

            MesCmb.DataSource = dtMeses
            MesCmb.DisplayMember = "NombreMes"
            MesCmb.ValueMember = "NumeroMes"


            ' Shows the current year until the change handler below replaces it with the stored
            ' process year.
            AnioCmb.Text = Now.Year
            AnioCmb.Enabled = False
            MesCmb.Enabled = False

            primera = False
            SectionName = EmpresaComboBox.SelectedValue
            EmpresaComboBox_SelectedValueChanged(sender, e)

            lActivate = True
        Catch ex As Exception
            MessageBox.Show("frmConsolidaEmpresa_Load: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' An exception in the unattended run is shown in a message box here. Because lActivate is
    ''' already False, the run is not retried on a later activation.
    ''' </summary>
    Private Sub frmConsolidaEmpresa_Activated(sender As Object, e As EventArgs) Handles Me.Activated, Me.Shown
        Try
            If Me.lActivate = True Then
                Me.lActivate = False
                If Not String.IsNullOrEmpty(Me.prop_claveSistemaContable) Then
                    Me.EmpresaComboBox.Enabled = False
                    ' The list is disabled so the user cannot switch to another company while the
                    ' preset company is processed.
                    Me.EmpresaComboBox.SelectedValue = Me.prop_claveSistemaContable
                    EmpresaComboBox_SelectedValueChanged(sender, e)

                    ' Nothing is passed for sender and event arguments; the button handler reads
                    ' neither.
                    btnConsolidaEmpresa_ItemClick(Nothing, Nothing)

                    Me.Close()
                    Me.Dispose()
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("frmConsolidaEmpresa_Activated: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Flow: read the company's consolidation row, confirm, work out the previous month, load the
    ''' company's entries for it, then for each consolidator mark its earlier copies and insert new
    ''' ones, and finally stamp the consolidation row. Every early exit sits inside the Try, so
    ''' Finally still restores the cursor.
    ''' </summary>
    Private Sub btnConsolidaEmpresa_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnConsolidaEmpresa.ItemClick
        Me.Cursor = Cursors.WaitCursor

        Dim sSQL As String = ""

        Try
            Dim sEmpresa As String = CType(EmpresaComboBox.SelectedValue, String)
            ' Quotes are doubled so a quote in the key cannot end the SQL string literal in the
            ' queries built below.
            Dim sEmpresaSql As String = Replace(sEmpresa, "'", "''")

            Dim sEmpresaConsolida As String = ""

            Dim bookBal As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book
            Dim infoBook As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo

            Dim Bookname As String = "EmpresasConsolida"
            infoBook = bookBal.GetBook(Bookname)

            Dim dtEmpresasAConsolidar As DataTable = Nothing
            If Not infoBook Is Nothing Then
                ' Reads this company's row in the consolidation book. Its columns whose value is
                ' True name the companies that receive the copy.
                sSQL = "SELECT * FROM " & infoBook.HeaderTableName & " WHERE ClaveSINF='" & sEmpresaSql & "' AND num_doc>0"
                dtEmpresasAConsolidar = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sSQL, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Else
                MessageBox.Show("No se encontró book de Consolidación: " & Bookname & ". No se llevó a cabo proceso.")
                Exit Sub
            End If

            If Not dtEmpresasAConsolidar Is Nothing AndAlso dtEmpresasAConsolidar.Rows.Count > 0 Then
                Dim sPregunta As String = "Se enviará la información de la Empresa [ " & sEmpresa & " ]; a los Consolidados que le correspondan. ¿Desea continuar?"
                Dim opcds As MessageBoxButtons = MessageBoxButtons.YesNo

                ' In unattended mode the prompt becomes a plain notice with an OK button. The test
                ' below uses Or, which evaluates both sides, so the box is still shown there, and
                ' the non-empty key lets the run go on even though OK is not Yes.
                If Not String.IsNullOrEmpty(Me.prop_claveSistemaContable) Then
                    sPregunta = "Se enviará la información de la Empresa [ " & sEmpresa & " ]; a los Consolidados que le correspondan."
                    opcds = MessageBoxButtons.OK
                End If

                Dim objBALSist As New CLS_AccountingSystemBAL
                Dim objInfoEmpresa As New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_AccountingSystemInfo

                objInfoEmpresa = objBALSist.GetEntityObjects(sEmpresa)
                If Not objInfoEmpresa Is Nothing Then
                    'procede a obtener la información a enviar.

                    If MessageBox.Show(sPregunta, "", opcds, MessageBoxIcon.Information) = Windows.Forms.DialogResult.Yes Or Me.prop_claveSistemaContable <> "" Then
                        ' Steps back one month, wrapping at January. For example, month 7 gives
                        ' month 6 of the same year, and month 1 gives month 12 of the year before.
                        Dim iMesAct As Integer = MesProceso - 1
                        Dim iAnioAct As Integer = AnioProceso
                        If MesProceso = 1 Then
                            iMesAct = 12
                            iAnioAct = AnioProceso - 1
                        End If

                        Dim dtPolizas As DataTable = Nothing
                        Dim iBookPolizas As Integer = objInfoEmpresa.IdBookPolizas

                        Dim bookInfoDetail As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
                        bookInfoDetail = bookBal.GetBook(iBookPolizas)
                        ' The company's own entry book is found by the id held in its accounting
                        ' system record. All of its live entries for that month are read, ordered
                        ' by folio so that rows sharing a folio are next to each other for the
                        ' loop below.
                        sSQL = "SELECT * FROM " & bookInfoDetail.HeaderTableName

                        'Aquí me brinco para tomar todos los documentos. Los que existen y Los que se generaron en su proceso particular.
                        sSQL = sSQL & " WHERE MESPROCESO=" & iMesAct & " AND ANIOPROCESO=" & iAnioAct & " AND num_doc>0"
                        sSQL = sSQL & " ORDER BY FOLIOPOLIZA"
                        dtPolizas = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sSQL, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                        ' DataColumnCollection.Remove throws if either column is missing. That
                        ' aborts the run through the catch block before the transaction starts.
                        dtPolizas.Columns.Remove("Cve_enc")
                        dtPolizas.Columns.Remove("Actualizado")

                        ' From here on every command runs inside one transaction, so a failure
                        ' leaves the earlier copies as they were.
                        Dim zCHKConnections As New LORVAVEX.PROCNASA.Clases.CLS_CHKConnections
                        zCHKConnections.StartConnectionsAndTransactions()
                        LORVAVEX.PROCNASA.DataAccess.SqlHelper.CHKConnections = zCHKConnections

                        For Each col As DataColumn In dtEmpresasAConsolidar.Columns
                            ' Only the first configuration row is read. A Boolean column converts
                            ' to the text True, so each checked column name is taken as the key of
                            ' a consolidating company.
                            If dtEmpresasAConsolidar.Rows(0).Item(col.ColumnName).ToString.Trim = "True" Then

                                'Crea polizas a importar consolidadora.
                                sEmpresaConsolida = col.ColumnName.ToString.Trim

                                Dim objInfoSistemaConsolidado As New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_AccountingSystemInfo
                                ' If this key has no accounting system record, the next line
                                ' throws and the catch rolls back everything done in the
                                ' transaction.
                                objInfoSistemaConsolidado = objBALSist.GetEntityObjects(sEmpresaConsolida)

                                Dim iBookPolizasConsolidadora As Integer = objInfoSistemaConsolidado.IdBookPolizas
                                Dim bookInfoHeaderConsolida As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
                                bookInfoHeaderConsolida = bookBal.GetBook(iBookPolizasConsolidadora)

                                'Se valida si se purgan las polizas a enviar por cada proceso.
                                sSQL = "DELETE FROM " & bookInfoHeaderConsolida.HeaderTableName & " WHERE MESPROCESO=" & iMesAct & " AND ANIOPROCESO=" & iAnioAct & " AND CveEmpresa='" & sEmpresaSql & "' AND num_doc>0"
                                ' Instead of deleting, this negates num_doc on the copies this
                                ' company sent earlier for the same period. Every query in this
                                ' form filters on num_doc>0, so those rows drop out and re-running
                                ' the same month does not add duplicates.
                                sSQL = "UPDATE " & bookInfoHeaderConsolida.HeaderTableName & " SET num_doc=(num_doc*-1) WHERE MESPROCESO=" & iMesAct & " AND ANIOPROCESO=" & iAnioAct & " AND CveEmpresa='" & sEmpresaSql & "' AND num_doc>0"
                                ' This runs through the shared connection object installed above,
                                ' so it is undone if a later step fails.
                                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(sSQL, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                                Dim sFolioPoliza As String = ""

                                'Obtiene FolioPoliza.
                                Dim vAnio As String = Mid(iAnioAct, 3, 2)
                                ' The year keeps its last two digits and the month is zero-padded
                                ' to two. For example, a year ending in 23 and month 4 give 2304.
                                Dim vMes As String = Mid(iMesAct, 1, 2)
                                If Len(vMes) = 1 Then
                                    vMes = "0" + iMesAct.ToString.Trim
                                End If


                                Dim sFolio As String = vAnio.ToString.Trim + vMes.ToString.Trim

                                Dim v1 As Integer = objInfoEmpresa.Id
                                Dim vConsolidadora As String = v1.ToString.Trim


                                ' The company id is padded to five digits. With the example above
                                ' and id 17, the folio becomes 230400017.
                                sFolioPoliza = sFolio + vConsolidadora.PadLeft(5, "0")


                                Dim dsInsertFields As CoreFoundation.eBook.BusinessLayer.CLS_BookDataset = Nothing

                                ' The filter 1>2 matches no row. The book's header table acts as a
                                ' container whose new rows are written by Update after the loop.
                                dsInsertFields = New CoreFoundation.eBook.BusinessLayer.CLS_BookDataset(iBookPolizasConsolidadora, "1>2")

                                Dim FolioCtl As Integer = 0

                                Dim dRowDet As DataRow
                                For Each dRowDet In dtPolizas.Rows

                                    ' FolioCtl starts at 0. Because rows are ordered by folio, a
                                    ' new folio is requested from the consolidator's entry
                                    ' numbering each time the source folio changes, so all
                                    ' movements of one source entry share one new folio.
                                    If FolioCtl <> dRowDet("FolioPoliza") Then
                                        Dim objPol As New LORVAVEX.MINETRA.SinfCore.BusinessLayer.CLS_ImportaPolizaBAL
                                        sFolioPoliza = objPol.obtenSiguienteFolioPoliza(CInt(dRowDet.Item("AnioProceso")), CInt(dRowDet.Item("MesProceso")), objInfoSistemaConsolidado.IdCapturaContable)
                                        FolioCtl = dRowDet("FolioPoliza")
                                    End If


                                    Dim row As DataRow = dsInsertFields.HeaderTable.NewRow

                                    row.Item("FolioPoliza") = sFolioPoliza
                                    ' The source folio is kept next to the new one, so each copy
                                    ' can be traced back to the entry it came from.
                                    row.Item("FolioPolizaOriginal") = dRowDet.Item("FolioPoliza")
                                    ' CveEmpresa is set to the selected company key, so the marking
                                    ' step above finds these copies on a later run.
                                    row.Item("CveEmpresa") = sEmpresa
                                    row.Item("MesProceso") = dRowDet.Item("MesProceso")
                                    row.Item("AnioProceso") = dRowDet.Item("AnioProceso")

                                    ' The copy belongs to the consolidator's capture id, which is
                                    ' the same one used to draw its folio above.
                                    row.Item("IdCapturaContable") = objInfoSistemaConsolidado.IdCapturaContable

                                    row.Item("CveBusqueda1") = dRowDet.Item("CveBusqueda1")
                                    row.Item("CveBusqueda2") = dRowDet.Item("CveBusqueda2")
                                    row.Item("Estatus") = dRowDet.Item("Estatus")

                                    row.Item("CveCtaContable") = dRowDet.Item("CveCtaContable")
                                    row.Item("CveDepartamento") = dRowDet.Item("CveDepartamento")
                                    row.Item("SerieReferencia") = dRowDet.Item("SerieReferencia")

                                    row.Item("EstatusDet") = dRowDet.Item("EstatusDet")

                                    row.Item("TipoMovimiento") = dRowDet.Item("TipoMovimiento")
                                    row.Item("CveFlujo") = dRowDet.Item("CveFlujo")
                                    row.Item("RFCxml") = dRowDet.Item("RFCxml")
                                    row.Item("versPoliza") = dRowDet.Item("versPoliza")

                                    row.Item("Moneda") = dRowDet.Item("Moneda")
                                    row.Item("DescripCuenta") = dRowDet.Item("DescripCuenta")
                                    row.Item("ReferenciaMovto") = dRowDet.Item("ReferenciaMovto")
                                    row.Item("ReferPoliza") = dRowDet.Item("ReferPoliza")
                                    row.Item("UUIDxml") = dRowDet.Item("UUIDxml")

                                    row.Item("FechaPoliza") = dRowDet.Item("FechaPoliza")
                                    row.Item("FechaMovto") = dRowDet.Item("FechaMovto")
                                    row.Item("FechaDocumento") = dRowDet.Item("FechaDocumento")
                                    row.Item("NumPoliza") = dRowDet.Item("NumPoliza")
                                    row.Item("NumMovimiento") = dRowDet.Item("NumMovimiento")


                                    row.Item("Cargo") = dRowDet.Item("Cargo")
                                    row.Item("Credito") = dRowDet.Item("Credito")

                                    row.Item("NumReferencia") = dRowDet.Item("NumReferencia")

                                    row.Item("MesSinfExport") = dRowDet.Item("MesSinfExport")
                                    row.Item("IdProcesoImportacion") = dRowDet.Item("IdProcesoImportacion")
                                    row.Item("Paridad") = dRowDet.Item("Paridad")

                                    dsInsertFields.HeaderTable.Rows.Add(row)

                                Next
                                ' The rows are written once per consolidating company. If a later
                                ' company fails, the rollback below also undoes the companies
                                ' already written.
                                dsInsertFields.Update()
                            End If
                        Next

                        ' MonthName follows the current culture, so the stored upper-case month
                        ' name depends on the machine's language settings.
                        Dim sMesNombre As String = MonthName(iMesAct).ToUpper
                        ' Records the month number, month name and year just sent on this
                        ' company's consolidation row. This runs once after all consolidators have
                        ' been written and before the commit.
                        sSQL = "UPDATE " & infoBook.HeaderTableName & " SET ConsolidaMesNum=" & iMesAct & ", ConsolidaMesEnv='" & sMesNombre & "', ConsolidaAnioEn=" & iAnioAct
                        sSQL = sSQL & " WHERE ClaveSINF='" & sEmpresaSql & "' AND num_doc>0"
                        LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(sSQL, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                        ' Commits every negation, insert and update made since the transaction
                        ' started. Nothing done after it is rolled back.
                        zCHKConnections.CloseWithCommit()

                        MessageBox.Show("Proceso de Consolidación terminado con éxito.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

                        Me.Close()
                        Me.Dispose()

                    Else
                        MessageBox.Show("Proceso no fué llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub
                    End If

                Else
                    MessageBox.Show("No encontró Sistema Contable clave: " & sEmpresa & ". No se llevó a cabo proceso.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

            Else
                MessageBox.Show("No se encontró la configuración de esta Empresa [ " & sEmpresa & " ] en el book de Consolidación: [" & Bookname & "].", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If


        Catch ex As Exception
            ' SqlHelper.CHKConnections is shared state. When it is set, the rollback discards
            ' every change made in the current transaction, which matches the message shown to the
            ' user.
            If LORVAVEX.PROCNASA.DataAccess.SqlHelper.CHKConnections IsNot Nothing Then LORVAVEX.PROCNASA.DataAccess.SqlHelper.CHKConnections.CloseWithRollBack()
            MessageBox.Show("AVISO: " & ex.Message & " No se guardó ninguna información.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Cursor = Cursors.Default
        Finally
            Me.Cursor = Cursors.Default
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Binding the data source raises SelectedValueChanged, and primera ignores those events. The
    ''' company key comes from Clave and is the value the rest of the form reads.
    ''' </summary>
    Private Sub loadComboEmpresas()
        Try
            dtAccountSystems = AccountSystemBAL.GetSimpleHelpTable()
            EmpresaComboBox.DataSource = dtAccountSystems
            EmpresaComboBox.DisplayMember = "Nombre"
            EmpresaComboBox.ValueMember = "Clave"
        Catch ex As Exception
            MessageBox.Show("loadComboEmpresas: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the period to the current month and year first, so a company with no stored variables
    ''' shows today's period rather than the previous company's.
    ''' </summary>
    Private Sub obtieneMesAnioProceso()
        Try
            MesProceso = Now.Month
            AnioProceso = Now.Year
            Dim statusbookEnc As String = New CoreFoundation.eBOOK.BusinessLayer.CLS_Book().GetBook("iProjectVariables").HeaderTableName
            ' Only rows with num_doc greater than zero are read. The filters below then match
            ' program MINETRA, the company key as section, and the variable name.
            Dim dtProyVar As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("Select * FROM " & statusbookEnc & " WHERE num_doc >0", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            If Not dtProyVar Is Nothing AndAlso dtProyVar.Rows.Count > 0 Then
                ' Only the first matching row is used. IIf evaluates both branches, and CInt turns
                ' the stored number into the month.
                Dim rows As DataRow() = dtProyVar.Select("ProgramName='" & ProgramName & "' AND Sectionname='" & SectionName & "' AND Variablename='" & "MesProceso" & "'")
                If rows IsNot Nothing AndAlso rows.Length > 0 Then
                    ' When the value is NULL, or no matching row exists, the current month and
                    ' year defaults stay in place.
                    MesProceso = CInt(IIf(IsDBNull(rows(0)("NumeroValue")), Me.MesProceso, rows(0)("NumeroValue")))
                End If

                Dim rows2 As DataRow() = dtProyVar.Select("ProgramName='" & ProgramName & "' AND Sectionname='" & SectionName & "' AND Variablename='" & "AnioProceso" & "'")
                If rows2 IsNot Nothing AndAlso rows2.Length > 0 Then
                    ' The year lookup works like the month lookup, and each falls back on its own
                    ' when its row is missing.
                    AnioProceso = CInt(IIf(IsDBNull(rows2(0)("NumeroValue")), Me.AnioProceso, rows2(0)("NumeroValue")))
                End If
            End If

        Catch ex As Exception
            MessageBox.Show("obtieneMesAnioProceso:" & ex.Message)
        End Try
    End Sub

    Private Sub EmpresaComboBox_SelectedValueChanged(sender As Object, e As EventArgs) Handles EmpresaComboBox.SelectedValueChanged
        Try
            ' Does nothing until Load has finished binding the lists.
            If primera = False Then
                SectionName = EmpresaComboBox.SelectedValue
                obtieneMesAnioProceso()

                AnioCmb.Text = AnioProceso
                ' This assumes the month table lists months 1 to 12 in order from index 0. A
                ' stored month above 12 throws here, and the catch reports it. The list shows the
                ' process month itself, while the consolidation sends the month before it.
                MesCmb.SelectedIndex = MesProceso - 1
            End If
        Catch ex As Exception
            MessageBox.Show("EmpresaComboBox_SelectedValueChanged:" & ex.Message)
        End Try

    End Sub
End Class
