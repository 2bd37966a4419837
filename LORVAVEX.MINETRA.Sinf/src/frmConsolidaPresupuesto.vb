' Lets the user pick a consolidating company and a fiscal year, then rebuilds that company's
' budget rows for the year by summing the budget rows of every company linked to it in the
' "EmpresasConsolida" book. On load the form fills the company, year and month combos. The button
' click reads the selected company key and year, finds the member companies, asks for
' confirmation, deletes the parent's rows for the year, merges the members' rows in memory by
' account and department, then writes and commits. SqlHelper.CHKConnections is set before the
' delete so the Catch block can roll back. The month combo is filled but never read by the
' consolidation.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.WindowsComponents
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.Comun
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

Public Class frmConsolidaPresupuesto

    ' Variables para BD Contable
    Dim AccountSystemBAL As New CLS_AccountingSystemBAL
    ''' <summary>
    ''' Receives the consolidating-company rows loaded by loadComboEmpresas and stays bound as the
    ''' data source of EmpresaComboBox.
    ''' </summary>
    Dim dtAccountSystems As DataTable = Nothing

    ''' <summary>
    ''' Load
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub frmConsolidaPresupuesto_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any failure while filling the combos is shown in a message box and the form stays open,
        ' possibly with empty combos.
        Try
            ' Copies the window title into the status bar caption.
            Me.FormNameBarStaticItem.Caption = Me.Text
            ' Cargar combos
            Call loadComboEmpresas()

            ' Both help tables come from the business layer. Their column names must match the
            ' DisplayMember and ValueMember strings set below, or the combos will show wrong or
            ' empty values.
            Dim dtAnio As DataTable = (New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_AniosBAL).GetSimpleHelpTable
            Dim dtMes As DataTable = (New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.InternalBooks.CLS_MesesBAL).GetSimpleHelpTable


            Me.AnioCmb.DataSource = dtAnio
            Me.AnioCmb.DisplayMember = "NumeroAnio"
            Me.AnioCmb.ValueMember = "NumeroAnio"
            ' Preselects the current year by its display text. If the years table has no row for
            ' it, the combo may have no matching selection, and the click handler then reads
            ' whatever SelectedValue is left.
            Me.AnioCmb.Text = Now.Year

            Me.MesCmb.DataSource = dtMes
            Me.MesCmb.DisplayMember = "NombreMes"
            Me.MesCmb.ValueMember = "NumeroMes"

        Catch ex As Exception
            MessageBox.Show("frmConsolidaPresupuesto_Load: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Activated
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub frmConsolidaEmpresa_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated

    End Sub

    ''' <summary>
    ''' ItemClick
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnConsolidaEmpresa_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnConsolidaEmpresa.ItemClick
        ' cursor: reloj de arena
        Me.Cursor = Cursors.WaitCursor

        ' Every early exit and failure in this block ends in the Finally, which puts the cursor
        ' back to normal.
        Try
            ' sistema contable consolidador
            Dim claveSinf As String = Me.EmpresaComboBox.SelectedValue
            ' SelectedValue is converted implicitly to Integer. It feeds both the DELETE and the
            ' per-member SELECT, so both work on the same year.
            Dim CveAnioEjer As Integer = Me.AnioCmb.SelectedValue

            ' Obtiene objeto de la empresa consolidadora
            Dim myAccountSystemBAL = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_AccountingSystemBAL
            Dim myAccountSystemInfo As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_AccountingSystemInfo = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_AccountingSystemInfo
            ' Replaces the empty object created just above. A Nothing result is handled later,
            ' after the member lookup, with its own message.
            myAccountSystemInfo = myAccountSystemBAL.GetEntityObjects(claveSinf)

            ' Obtiene todas las empresas que deben consolidar
            Dim bookBAL = New CoreFoundation.eBOOK.BusinessLayer.CLS_Book
            Dim bookdtSistemasAConsolidar As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            Dim bookDefinition As String = "EmpresasConsolida"
            ' Looks the consolidation book up by its definition name. Nothing here leads to the
            ' early return below, before any transaction is started.
            bookdtSistemasAConsolidar = bookBAL.GetBook(bookDefinition)

            ' obtiene sistemas contables cuya bandera es "True" y se relacionan con esta empresa
            Dim dtSistemasAConsolidar As DataTable = Nothing
            If bookdtSistemasAConsolidar IsNot Nothing Then
                ' Picks the members whose column named after the parent's key holds 'True'. For
                ' key ABC the filter reads WHERE ABC='True' AND num_doc>0, so each consolidating
                ' company needs its own flag column in that book's header table.
                dtSistemasAConsolidar = SqlHelper.ExecuteDatatable("SELECT * FROM " + bookdtSistemasAConsolidar.HeaderTableName + " WHERE " + claveSinf + "='True' AND num_doc>0", CONFIG.SystemConnectionString)
            Else
                ' No se encontró book "EmpresasConsolida"
                MessageBox.Show("No se encontró book de Consolidación: " + bookDefinition + ". No se llevó a cabo proceso.")
                Return
            End If


            ' Zero matching members skips the confirmation and ends with the configuration message
            ' below.
            If dtSistemasAConsolidar IsNot Nothing AndAlso dtSistemasAConsolidar.Rows.Count > 0 Then
                ' Encontró empresa que debe consolidar

                If myAccountSystemInfo IsNot Nothing Then

                    Dim msgConsoliden As String = "Se consolidará la información de Presupuesto de todas las Empresas que conformen esta Consolidación [" + claveSinf + "]. ¿Desea continuar?"
                    Dim buttons As MessageBoxButtons = MessageBoxButtons.YesNo
                    Dim result As DialogResult
                    result = MessageBox.Show(msgConsoliden, "", buttons, MessageBoxIcon.Information)
                    If result = Windows.Forms.DialogResult.Yes Then
                        'Eliminar todos los registros con el mismo año 
                        Dim idBookPresupuestos As Integer = myAccountSystemInfo.IdBookPresupuestos
                        Dim bookPresupuestosInfo As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
                        ' Loads the parent's budget book by the id stored on its accounting-system
                        ' record. Its header table name is the DELETE target.
                        bookPresupuestosInfo = bookBAL.GetBook(idBookPresupuestos)

                        ' The parent's rows for the year are removed before the totals are built.
                        ' The parent's own figures are therefore replaced, not added to. This runs
                        ' only after the user confirms, inside one transaction with the writes
                        ' below, so a failure leaves the parent's rows as they were.
                        Dim zCHKConnections As New LORVAVEX.PROCNASA.Clases.CLS_CHKConnections
                        ' Starts the connections and the transaction. Assigning the object to
                        ' SqlHelper.CHKConnections makes it visible to the Catch block, which
                        ' rolls back through that same property.
                        zCHKConnections.StartConnectionsAndTransactions()
                        SqlHelper.CHKConnections = zCHKConnections
                        ' The filter is limited to the selected year and num_doc>0, so other years
                        ' in the parent's book are untouched.
                        SqlHelper.ExecuteNonQuery("DELETE FROM " + bookPresupuestosInfo.HeaderTableName + " WHERE CVEANIOEJER=" & CveAnioEjer & " AND num_doc>0", CONFIG.SystemConnectionString)

                        ' 2. Inserta información
                        Dim bdBOOKPRESUP As CLS_BookDataset = Nothing
                        ' Creates the dataset that gets written back at the end. The condition 1>2
                        ' is false for every row, so no stored rows match it, and the totals are
                        ' built only from the members' rows below.
                        bdBOOKPRESUP = New CLS_BookDataset(idBookPresupuestos, "1>2")

                        ' Each member row names a company by its ClaveSINF, trimmed before lookup.
                        For Each rAUXDEP As DataRow In dtSistemasAConsolidar.Rows
                            Dim cveSistemaConsn As String = rAUXDEP("ClaveSINF").ToString.Trim

                            ' Se inicializa objeto y se obtiene Sistema Contable a Consolidar
                            Dim consolidasAccountSystemInfo = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_AccountingSystemInfo
                            consolidasAccountSystemInfo = myAccountSystemBAL.GetEntityObjects(cveSistemaConsn)
                            ' An unknown member key throws. The Catch then rolls back, so the
                            ' parent's deleted rows come back and nothing is saved.
                            If consolidasAccountSystemInfo Is Nothing Then Throw New Exception("No encontró Sistema Contable clave: " + cveSistemaConsn + ".")

                            Dim consolidasIdBookPresupuestos As Integer = consolidasAccountSystemInfo.IdBookPresupuestos

                            Dim bookConsolidadoInfo As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
                            ' Each member's budget book is found through that member's own
                            ' IdBookPresupuestos, so members can keep their budgets in different
                            ' tables.
                            bookConsolidadoInfo = bookBAL.GetBook(consolidasIdBookPresupuestos)



                            ' 1. obtiene las cuentas, cuándo, descripción del presupuesto
                            Dim dtsaldos As DataTable = Nothing
                            ' Reads every budget row of the member for the same year. Rows with
                            ' num_doc of 0 or less are left out, as in the DELETE.
                            dtsaldos = SqlHelper.ExecuteDatatable("SELECT * FROM " + bookConsolidadoInfo.HeaderTableName + " WHERE CveAnioEjer=" & CveAnioEjer & " AND num_doc>0", CONFIG.SystemConnectionString)

                            ' CveCtaContable and CveDepartamento are assigned to String without a
                            ' null check, so a DBNull in either column raises an exception, and
                            ' the whole run is rolled back.
                            For Each rPRESUP As DataRow In dtsaldos.Rows
                                Dim cveCta As String = rPRESUP("CveCtaContable")

                                Dim cveadepto As String = rPRESUP("CveDepartamento")

                                ' Si encuentra la misma cuenta entonces suma saldos
                                Dim foundRows As DataRow() = bdBOOKPRESUP.HeaderTable.Select("CveCtaContable = '" + cveCta.Replace("'", "''") + "' AND CveDepartamento = '" + cveadepto.Replace("'", "''") + "'")
                                If (Not foundRows Is Nothing) AndAlso foundRows.Length > 0 Then
                                    ' IIf evaluates both branches, and a blank source cell counts
                                    ' as 0. Otherwise the trimmed text is added through late
                                    ' binding to the running total. A total of 100 plus a source
                                    ' value of " 50 " gives 150. Saldo00 is not accumulated on
                                    ' merge.
                                    foundRows(0)("Saldo01") = foundRows(0)("Saldo01") + IIf(rPRESUP("Saldo01").ToString.Trim = "", 0, rPRESUP("Saldo01").ToString.Trim)
                                    foundRows(0)("Saldo02") = foundRows(0)("Saldo02") + IIf(rPRESUP("Saldo02").ToString.Trim = "", 0, rPRESUP("Saldo02").ToString.Trim)
                                    foundRows(0)("Saldo03") = foundRows(0)("Saldo03") + IIf(rPRESUP("Saldo03").ToString.Trim = "", 0, rPRESUP("Saldo03").ToString.Trim)
                                    foundRows(0)("Saldo04") = foundRows(0)("Saldo04") + IIf(rPRESUP("Saldo04").ToString.Trim = "", 0, rPRESUP("Saldo04").ToString.Trim)
                                    foundRows(0)("Saldo05") = foundRows(0)("Saldo05") + IIf(rPRESUP("Saldo05").ToString.Trim = "", 0, rPRESUP("Saldo05").ToString.Trim)
                                    foundRows(0)("Saldo06") = foundRows(0)("Saldo06") + IIf(rPRESUP("Saldo06").ToString.Trim = "", 0, rPRESUP("Saldo06").ToString.Trim)
                                    foundRows(0)("Saldo07") = foundRows(0)("Saldo07") + IIf(rPRESUP("Saldo07").ToString.Trim = "", 0, rPRESUP("Saldo07").ToString.Trim)
                                    foundRows(0)("Saldo08") = foundRows(0)("Saldo08") + IIf(rPRESUP("Saldo08").ToString.Trim = "", 0, rPRESUP("Saldo08").ToString.Trim)
                                    foundRows(0)("Saldo09") = foundRows(0)("Saldo09") + IIf(rPRESUP("Saldo09").ToString.Trim = "", 0, rPRESUP("Saldo09").ToString.Trim)
                                    foundRows(0)("Saldo10") = foundRows(0)("Saldo10") + IIf(rPRESUP("Saldo10").ToString.Trim = "", 0, rPRESUP("Saldo10").ToString.Trim)
                                    foundRows(0)("Saldo11") = foundRows(0)("Saldo11") + IIf(rPRESUP("Saldo11").ToString.Trim = "", 0, rPRESUP("Saldo11").ToString.Trim)
                                    foundRows(0)("Saldo12") = foundRows(0)("Saldo12") + IIf(rPRESUP("Saldo12").ToString.Trim = "", 0, rPRESUP("Saldo12").ToString.Trim)

                                Else
                                    ' Da de alta la cuenta
                                    Dim rPRESUPSaldos As DataRow = bdBOOKPRESUP.HeaderTable.NewRow
                                    ' Sets CveAnioEjer from the selected year. The next line
                                    ' overwrites it with the source row's year, which is the same
                                    ' value because of the WHERE filter on the SELECT.
                                    rPRESUPSaldos("CveAnioEjer") = CveAnioEjer

                                    rPRESUPSaldos("CveAnioEjer") = rPRESUP("CveAnioEjer").ToString.Trim
                                    ' Every consolidated row is written with TipoInfo "1",
                                    ' whatever the source row held.
                                    rPRESUPSaldos("TipoInfo") = "1"
                                    rPRESUPSaldos("CveCtaContable") = rPRESUP("CveCtaContable").ToString.Trim
                                    ' Descriptions come from the first member row seen for the
                                    ' pair. Later members with the same pair only add to the
                                    ' amounts and don't change the text.
                                    rPRESUPSaldos("DescripCuenta") = rPRESUP("DescripCuenta").ToString.Trim

                                    rPRESUPSaldos("CveDepartamento") = rPRESUP("CveDepartamento").ToString.Trim
                                    rPRESUPSaldos("DescripDepto") = rPRESUP("DescripDepto").ToString.Trim

                                    ' The opening column Saldo00 always starts at 0 and only
                                    ' Saldo01 to Saldo12 are copied, so any opening amount in the
                                    ' members is not carried into the totals.
                                    rPRESUPSaldos("Saldo00") = 0
                                    rPRESUPSaldos("Saldo01") = IIf(rPRESUP("Saldo01").ToString.Trim = "", 0, rPRESUP("Saldo01").ToString.Trim)
                                    rPRESUPSaldos("Saldo02") = IIf(rPRESUP("Saldo02").ToString.Trim = "", 0, rPRESUP("Saldo02").ToString.Trim)
                                    rPRESUPSaldos("Saldo03") = IIf(rPRESUP("Saldo03").ToString.Trim = "", 0, rPRESUP("Saldo03").ToString.Trim)
                                    rPRESUPSaldos("Saldo04") = IIf(rPRESUP("Saldo04").ToString.Trim = "", 0, rPRESUP("Saldo04").ToString.Trim)
                                    rPRESUPSaldos("Saldo05") = IIf(rPRESUP("Saldo05").ToString.Trim = "", 0, rPRESUP("Saldo05").ToString.Trim)
                                    rPRESUPSaldos("Saldo06") = IIf(rPRESUP("Saldo06").ToString.Trim = "", 0, rPRESUP("Saldo06").ToString.Trim)
                                    rPRESUPSaldos("Saldo07") = IIf(rPRESUP("Saldo07").ToString.Trim = "", 0, rPRESUP("Saldo07").ToString.Trim)
                                    rPRESUPSaldos("Saldo08") = IIf(rPRESUP("Saldo08").ToString.Trim = "", 0, rPRESUP("Saldo08").ToString.Trim)
                                    rPRESUPSaldos("Saldo09") = IIf(rPRESUP("Saldo09").ToString.Trim = "", 0, rPRESUP("Saldo09").ToString.Trim)
                                    rPRESUPSaldos("Saldo10") = IIf(rPRESUP("Saldo10").ToString.Trim = "", 0, rPRESUP("Saldo10").ToString.Trim)
                                    rPRESUPSaldos("Saldo11") = IIf(rPRESUP("Saldo11").ToString.Trim = "", 0, rPRESUP("Saldo11").ToString.Trim)
                                    rPRESUPSaldos("Saldo12") = IIf(rPRESUP("Saldo12").ToString.Trim = "", 0, rPRESUP("Saldo12").ToString.Trim)


                                    ' A row added here is what later rows for the same pair find
                                    ' through Select and add to.
                                    bdBOOKPRESUP.HeaderTable.Rows.Add(rPRESUPSaldos)
                                End If
                            Next
                        Next

                        ' 2. Actualiza el database
                        bdBOOKPRESUP.Update()
                        ' The commit runs only after Update succeeds. If Update throws, the Catch
                        ' rolls back the DELETE as well.
                        zCHKConnections.CloseWithCommit()

                        MessageBox.Show("Proceso de Consolidación terminado con éxito.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ' Closes and disposes the form after a successful run, so each
                        ' consolidation needs the form to be opened again.
                        Me.Close()
                        Me.Dispose()

                    Else
                        ' Answering No ends the run before any transaction is started, so nothing
                        ' needs to be undone.
                        MessageBox.Show("Proceso no fué llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return
                    End If

                Else
                    ' Reached when the selected key has no accounting-system record. No
                    ' transaction has been opened yet at this point.
                    MessageBox.Show("No encontró Sistema Contable clave: " + claveSinf + ". No se llevó a cabo proceso.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

            Else
                MessageBox.Show("No se encontró la configuración de esta Empresa [ " + claveSinf + " ] en el book de Consolidación: [" + bookDefinition + "].", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            Return

        Catch ex As Exception
            ' The property is checked first because a failure before the transaction starts, such
            ' as a bad query on the consolidation book, may leave it unset by this run.
            If SqlHelper.CHKConnections IsNot Nothing Then SqlHelper.CHKConnections.CloseWithRollBack()
            MessageBox.Show("AVISO: " + ex.Message + " No se guardó ninguna información.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Cursor = Cursors.Default
            Return
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Carga combo empresas
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub loadComboEmpresas()
        Try
            Dim query As String = ""
            ' Only companies marked 'S' as consolidators with num_Doc>0 are offered. Clave is the
            ' value later used as the column name in the member query.
            query = "SELECT * FROM eAccountingSystem WHERE EsEmpresaConsolidadora='S' AND num_Doc>0"
            dtAccountSystems = SqlHelper.ExecuteDatatable(query, CONFIG.SystemConnectionString)

            ' Binding the table fills the combo. If the query fails, the message is shown and the
            ' combo stays empty, so SelectedValue in the click handler will be Nothing.
            Me.EmpresaComboBox.DataSource = dtAccountSystems
            Me.EmpresaComboBox.DisplayMember = "Nombre"
            Me.EmpresaComboBox.ValueMember = "Clave"
        Catch ex As Exception
            MessageBox.Show("loadComboEmpresas: " + ex.Message)
        End Try
    End Sub

    Private Sub EmpresaComboBox_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles EmpresaComboBox.SelectedValueChanged

    End Sub
End Class
