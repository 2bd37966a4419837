' Imports accounting data read from dBase (DBF) tables into the book tables of the database:
' account catalog, departments, account-department relation, search keys, balances, budgets,
' journal entries and a generated opening entry. One toolbar button runs, in a fixed order, each
' import whose check box is ticked. Each import reads its DBF files from the chosen folder (year
' files from an EJER plus year subfolder), asks for confirmation, and then replaces the existing
' rows. Most imports follow one pattern: open a CLS_BookDataset on the target table with a filter,
' mark the loaded rows deleted, add rows built from the DBF, call Update, then run a SQL delete of
' rows whose Num_Doc is below 1. Each import catches and reports its own exceptions, so one
' failure does not stop the imports after it.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.Sinf.Classes


''' <summary>
''' The import methods keep almost no state of their own; they read the folder, year, digit-count
''' and month text boxes and the check boxes directly at the moment they run.
''' </summary>
Public Class frmImportaSINF

    ''' <summary>
    ''' Shared by all imports: each import replaces it with a new dataset bound to its own table and
    ''' filter. AgregaAjusteApertura adds rows to whatever dataset it holds at that moment, so it
    ''' may only be called once GrabaPolizaDeApertura has created the ePoliza dataset.
    ''' </summary>
    Private BookImportar_Dataset As CLS_BookDataset

#Region "Metodos Eventos"

    ''' <summary>
    ''' Fills the defaults shown on opening: the source folder, initial month 1 and an empty final
    ''' month.
    ''' </summary>
    Private Sub frmImportaSINF_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try

            FormNameBarStaticItem.Caption = Me.Text
            ButtonEdit1.Text = "C:\SHE\SINFSAFI\Cyravan"
            TextEditPolizasMesIni.Text = "1"
            ' The final month starts empty; GrabaPolizas later overwrites it with the initial
            ' month before reading either value.
            TextEditPolizasMesFin.Text = ""

        Catch ex As Exception

            MessageBox.Show("frmImportaSINF_Load: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Runs the ticked imports in this order. The departments step, which writes departments with
    ''' NivelSum 8, runs before the relation step, which builds one column per level-8 account. Each
    ''' Graba method rechecks its own check box and catches its own errors, so this outer Catch only
    ''' sees exceptions raised outside them.
    ''' </summary>
    Private Sub btnImportarSINF_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnImportarSINF.ItemClick

        Try

            'Catálogo de cuentas.
            If Me.CheckBoxCuentas.Checked Then GrabaCatalogoCuentas()

            'Catalogo de departamentos            
            If Me.CheckBoxDeptos.Checked Then GrabaCatalogoDeptos()

            'Relación de Cuentas - Departamentos       
            If Me.CheckBoxRelacCuentaDepto.Checked Then GrabaRelacionCuentaDepto()

            'Claves de Busqueda
            If Me.CheckBoxCveBusqueda.Checked Then GrabaClavesBusqueda()

            'Saldos
            If Me.CheckBoxSaldos.Checked Then GrabaSaldos()

            'Presupuesto
            If Me.CheckBoxPresupuestos.Checked Then GrabaPresupuestos()

            'Pólizas
            If Me.CheckBoxPolizas.Checked Then GrabaPolizas()

            'Póliza de Apretura
            If Me.CheckBoxPolizaApertura.Checked Then GrabaPolizaDeApertura()


        Catch ex As Exception

            MessageBox.Show("btnImportarSINF_ItemClick: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Cancelling the folder dialog leaves the current folder text unchanged.
    ''' </summary>
    Private Sub ButtonEdit1_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles ButtonEdit1.ButtonClick

        If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
            ButtonEdit1.Text = FolderBrowserDialog1.SelectedPath
        End If

    End Sub

    ''' <summary>
    ''' Setting e.Cancel keeps focus in the box until the value passes. The three checks run
    ''' independently, so one bad entry can show more than one message.
    ''' </summary>
    Private Sub TextEditPolizasMesIni_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles TextEditPolizasMesIni.Validating

        If TextEditPolizasMesIni.Text.Trim = "" Then

            MessageBox.Show("Debe capturar MesInicial.")
            e.Cancel = True

        End If


        ' IsNumeric is False for blank text, so an empty box also shows this non-numeric message
        ' after the previous one.
        If Not (IsNumeric(TextEditPolizasMesIni.Text)) Then

            MessageBox.Show("Campo MesInicial no es númerico, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            e.Cancel = True

        End If


        ' AndAlso keeps non-numeric text away from the range test, where the comparison of text
        ' with a number would convert it. Once converted, "0" and "13" fail and "1" through "12"
        ' pass.
        If IsNumeric(TextEditPolizasMesIni.Text) AndAlso (TextEditPolizasMesIni.Text.Trim < 1 Or TextEditPolizasMesIni.Text.Trim > 12) Then

            MessageBox.Show("Campo MesInicial fuera de rango, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            e.Cancel = True

        End If


    End Sub

    ''' <summary>
    ''' Same three checks as for the initial month, applied to the final month box.
    ''' </summary>
    Private Sub TextEditPolizasMesFin_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles TextEditPolizasMesFin.Validating

        If TextEditPolizasMesFin.Text.Trim = "" Then

            MessageBox.Show("Debe capturar MesFinal.")
            e.Cancel = True

        End If


        If Not (IsNumeric(TextEditPolizasMesFin.Text)) Then

            MessageBox.Show("Campo MesFinal no es númerico, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            e.Cancel = True

        End If


        ' Example: "12" passes, while "15" is above 12 and cancels the focus change.
        If IsNumeric(TextEditPolizasMesFin.Text) AndAlso (TextEditPolizasMesFin.Text.Trim < 1 Or TextEditPolizasMesFin.Text.Trim > 12) Then

            MessageBox.Show("Campo MesFinal fuera de rango, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            e.Cancel = True

        End If


    End Sub

#End Region

#Region "Procesa Grabados"

    ''' <summary>
    ''' Replaces the account catalog with the accounts in tab01.dbf for the given year. The year and
    ''' the digit count must be filled, and the digit count must be numeric, before the file is
    ''' read.
    ''' </summary>
    Private Sub GrabaCatalogoCuentas()
        Dim Folder As String = ButtonEdit1.Text
        Dim DireccionTabla As String = "\tab01.dbf"
        Dim DataTableTabla As DataTable

        Try

            'Catálogo de Cuenta           

            If Me.CheckBoxCuentas.Checked = True Then

                Dim Anio As String = Me.TextEditCuentasAnio.Text
                If String.IsNullOrEmpty(Anio) Then

                    MessageBox.Show("Es necesario capturar el Anio del Catálogo de Cuentas para tomar tab01.DBF. Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub

                End If

                ' The digit count selects which tab01 rows are imported, so it must equal the
                ' length of a detail account key.
                Dim digitosCuentas As String = Me.TextEditDigitosCuentas.Text

                If String.IsNullOrEmpty(digitosCuentas) Then

                    MessageBox.Show("Es necesario capturar la cantidad de dígitos de las Cuentas para evitar registros dañados. Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub

                Else

                    If Not (IsNumeric(digitosCuentas)) Then

                        MessageBox.Show("La cantidad de dígitos de las Cuentas debe ser numérico. Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                        Exit Sub

                    End If

                End If

                'Revisión de existe archivo tab01.dbf
                Dim DirectorioTab01 As String = Folder & "\EJER" & Anio & DireccionTabla

                ' Example: with Anio "2024", the path is the chosen folder followed by
                ' \EJER2024\tab01.dbf.
                If System.IO.File.Exists(DirectorioTab01) = False Then

                    MessageBox.Show("No existe archivo: " & DirectorioTab01 & ". Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub

                End If

                If MessageBox.Show("Se subirá el Catalogo de Cuentas y se quitará el que tenga configurado Actualmente, ¿Desea continuar?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

                    ' Loads the current accounts whose num_doc is above 0; these are the rows that
                    ' get replaced.
                    BookImportar_Dataset = New CLS_BookDataset("eCuentaContable", "num_doc > 0")

                    ' The connection string is built from the full file path, while the query
                    ' names the table as the file name with its leading backslash.
                    Dim DbfConnection As String = DBF.DBFConnectionString(DirectorioTab01)
                    Dim SqlSelect As String = "select * from " & DireccionTabla

                    Dim FilaInicial As Integer = 0, FilaFinal As Integer = 0
                    DataTableTabla = DBF.ExecuteDataTable(DbfConnection, SqlSelect, FilaInicial, FilaFinal)

                    ' When the DBF read returns Nothing, the existing catalog is left untouched
                    ' and no message is shown.
                    If Not (DataTableTabla Is Nothing) Then

                        ' Marks every row the filter loaded as deleted before the new rows are
                        ' added, so the table ends up holding only the imported accounts.
                        For Each row In BookImportar_Dataset.HeaderTable.Rows
                            row.Delete()
                        Next

                        For Each row As DataRow In DataTableTabla.Rows

                            Dim Tipo As String = row("CveTin01").ToString.Trim
                            Dim Cuenta As String = row("CVECON01").ToString.Trim

                            ' Keeps only rows whose type is "1" and whose trimmed key length
                            ' equals the digit count, which VB compares as numbers. Example: with
                            ' digit count "6", "110101" is imported and "1101" is skipped.
                            If Tipo = "1" And Len(Cuenta) = digitosCuentas Then

                                Dim RowCuenta As DataRow = BookImportar_Dataset.HeaderTable.NewRow()
                                RowCuenta("CveCtaContable") = row("CVECON01").ToString.Trim
                                RowCuenta("Descripcion") = row("DESCON01").ToString.Trim
                                RowCuenta("TipoCuenta") = row("TIPINF01").ToString.Trim
                                RowCuenta("NivelSum") = row("NIVSUM01").ToString.Trim

                                ' Category defaults to "N". A special account becomes "C", and a
                                ' bank account becomes "B". The bank check runs second, so an
                                ' account flagged both ways ends as "B".
                                Dim CategoriaCuenta As String = "N"
                                Dim CuentaEspecial As String = row("CONESP01").ToString.Trim
                                Dim CuentaBanco As String = row("BANCO_01").ToString.Trim

                                If CuentaEspecial = "True" Then CategoriaCuenta = "C"
                                If CuentaBanco = "True" Then CategoriaCuenta = "B"

                                RowCuenta("CategoriaCuenta") = CategoriaCuenta

                                BookImportar_Dataset.HeaderTable.Rows.Add(RowCuenta)

                            End If

                        Next

                        ' Update writes the marked deletions and the added rows. The SQL delete
                        ' then removes rows with Num_Doc below 1, which the num_doc > 0 filter
                        ' never loaded.
                        BookImportar_Dataset.Update()
                        SqlHelper.ExecuteNonQuery("DELETE FROM eCuentaContable WHERE (Num_Doc < 1)", [GLOBAL].CONFIG.SystemConnectionString)

                        MessageBox.Show("Proceso CUENTAS finalizado con éxito.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

                        ' Rebuilds the level columns of the new catalog. A False result only
                        ' produces a warning; the imported accounts stay saved.
                        If CLS_MenuOption.ExecuteFillLevelColumns(False) = False Then

                            MessageBox.Show("Proceso no llevado a cabo, de reconstrucción de niveles de cuentas.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

                        End If

                    End If

                Else

                    MessageBox.Show("Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

                End If

            End If


        Catch ex As Exception

            MessageBox.Show("GrabaCatalogoCuentas: No se guardó información CUENTAS; " & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

        End Try

    End Sub

    ''' <summary>
    ''' Replaces the department catalog from tab05.dbf, which is read from the root of the chosen
    ''' folder rather than a year subfolder, so no year input is needed.
    ''' </summary>
    Private Sub GrabaCatalogoDeptos()

        Dim Folder As String = ButtonEdit1.Text
        Dim DireccionTabla As String = "\tab05.dbf"
        Dim DataTableTabla As DataTable

        Try

            If Me.CheckBoxDeptos.Checked = True Then

                If MessageBox.Show("Se subirá el Catalogo de Departamentos y se quitará el que tenga Actualmente, ¿Desea continuar?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

                    BookImportar_Dataset = New CLS_BookDataset("eDepartamentoContable", "num_doc > 0")

                    Dim DbfConnection As String = DBF.DBFConnectionString(Folder & DireccionTabla)
                    Dim SqlSelect As String = "select * from " & DireccionTabla

                    Dim FilaInicial As Integer = 0, FilaFinal As Integer = 0
                    DataTableTabla = DBF.ExecuteDataTable(DbfConnection, SqlSelect, FilaInicial, FilaFinal)


                    If Not (DataTableTabla Is Nothing) Then

                        ' Keeps the loaded row whose num_doc is 1 and marks every other one
                        ' deleted. Converting num_doc to Integer throws on a non-numeric value,
                        ' and the Catch then reports it.
                        For Each row In BookImportar_Dataset.HeaderTable.Rows
                            Dim NumDoc As Integer = row("num_doc").ToString.Trim
                            If Not (NumDoc = 1) Then
                                row.Delete()
                            End If
                        Next

                        For Each row As DataRow In DataTableTabla.Rows

                            Dim Cuenta As String = row("NUMDEP05").ToString.Trim

                            ' Department keys are padded to two characters, for example "7"
                            ' becomes "07" while "12" stays as is. This matches the two-digit
                            ' names used for the relation columns and the department codes in
                            ' balances and entries.
                            If Len(Cuenta) = 1 Then Cuenta = "0" & Cuenta

                            Dim RowCuenta As DataRow = BookImportar_Dataset.HeaderTable.NewRow()
                            RowCuenta("CveCtaContable") = Cuenta
                            RowCuenta("Descripcion") = row("DESDEP05").ToString.Trim
                            ' Every department is stored with type 1, summary level 8 and parent
                            ' 1, whatever the DBF holds.
                            RowCuenta("TipoCuenta") = 1
                            RowCuenta("NivelSum") = 8
                            RowCuenta("IdCuentaPadre") = 1

                            BookImportar_Dataset.HeaderTable.Rows.Add(RowCuenta)

                        Next

                        BookImportar_Dataset.Update()
                        ' Clears rows with Num_Doc below 1, as in the other imports.
                        SqlHelper.ExecuteNonQuery("DELETE FROM eDepartamentoContable WHERE (Num_Doc < 1)", [GLOBAL].CONFIG.SystemConnectionString)

                        MessageBox.Show("Proceso DEPARTAMENTOS finalizado con éxito.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

                    End If

                Else

                    MessageBox.Show("Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

                End If


            End If

        Catch ex As Exception

            MessageBox.Show("GrabaCatalogoDeptos: No se guardó información DEPTOS; " & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

        End Try

    End Sub

    ''' <summary>
    ''' Replaces the search-key catalog from tab08.dbf in the root of the chosen folder, copying
    ''' only the key and its description.
    ''' </summary>
    Private Sub GrabaClavesBusqueda()

        Dim Folder As String = ButtonEdit1.Text
        Dim DireccionTabla As String = "\tab08.dbf"
        Dim DataTableTabla As DataTable

        Try

            If Me.CheckBoxCveBusqueda.Checked = True Then

                If MessageBox.Show("Se subirá el Catalogo de Claves de Búsqueda y se quitará el que tenga Actualmente, ¿Desea continuar?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

                    BookImportar_Dataset = New CLS_BookDataset("eClaveBusqueda", "num_doc > 0")

                    Dim DbfConnection As String = DBF.DBFConnectionString(Folder & DireccionTabla)
                    Dim SqlSelect As String = "select * from " & DireccionTabla

                    Dim FilaInicial As Integer = 0, FilaFinal As Integer = 0
                    DataTableTabla = DBF.ExecuteDataTable(DbfConnection, SqlSelect, FilaInicial, FilaFinal)


                    If Not (DataTableTabla Is Nothing) Then

                        ' Marks every loaded search key deleted, so after Update the table holds
                        ' only the keys from the file.
                        For Each row In BookImportar_Dataset.HeaderTable.Rows
                            row.Delete()
                        Next

                        For Each row As DataRow In DataTableTabla.Rows

                            Dim RowCuenta As DataRow = BookImportar_Dataset.HeaderTable.NewRow()
                            RowCuenta("CVEBUSQUEDA") = row("CVEBUS08").ToString.Trim
                            RowCuenta("DESCRIPCION") = row("DESBUS08").ToString.Trim

                            BookImportar_Dataset.HeaderTable.Rows.Add(RowCuenta)

                        Next

                        BookImportar_Dataset.Update()
                        SqlHelper.ExecuteNonQuery("DELETE FROM eClaveBusqueda WHERE (Num_Doc < 1)", [GLOBAL].CONFIG.SystemConnectionString)

                        MessageBox.Show("Proceso CLAVES BÚSQUEDA finalizado con éxito.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

                    End If

                Else

                    MessageBox.Show("Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

                End If


            End If


        Catch ex As Exception

            MessageBox.Show("GrabaClavesBusqueda: No se guardó información; " & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the account-department relation. It builds a grid with one row per detail account
    ''' and one Boolean column per department, then hands the grid to
    ''' CuentaDeptosBal.SaveRelacionCuentaDepto. It needs the same year and digit-count inputs as
    ''' the account import.
    ''' </summary>
    Private Sub GrabaRelacionCuentaDepto()

        Dim Folder As String = ButtonEdit1.Text
        Dim DireccionTabla As String = "\tab01.dbf"

        ' Shows the wait cursor for the whole import; the Finally block restores it on every exit
        ' path, including the early Exit Sub returns.
        Me.Cursor = Cursors.WaitCursor
        Try

            If Me.CheckBoxRelacCuentaDepto.Checked = True Then

                Dim Anio As String = Me.TextEditCuentasAnio.Text
                If String.IsNullOrEmpty(Anio) Then

                    MessageBox.Show("Es necesario capturar el Anio del Catálogo de Cuentas para tomar tab01.DBF. Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub

                End If

                Dim digitosCuentas As String = Me.TextEditDigitosCuentas.Text

                If String.IsNullOrEmpty(digitosCuentas) Then

                    MessageBox.Show("Es necesario capturar la cantidad de dígitos de las Cuentas para evitar registros dañados. Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub

                Else

                    If Not (IsNumeric(digitosCuentas)) Then

                        MessageBox.Show("La cantidad de dígitos de las Cuentas debe ser numérico. Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                        Exit Sub

                    End If

                End If

                'Revisión de existe archivo tab01.dbf
                Dim DirectorioTab01 As String = Folder & "\EJER" & Anio & DireccionTabla

                If System.IO.File.Exists(DirectorioTab01) = False Then

                    MessageBox.Show("No existe archivo: " & DirectorioTab01 & ". Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub

                End If

                If MessageBox.Show("Se subirá la Relación de Cuentas - Departamentos y se quitará la configuración que tenga Actualmente, ¿Desea continuar?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

                    ' The grid starts with the account and description columns; the department
                    ' columns are added below.
                    Dim DtCuentaDepto As DataTable = New DataTable("CuentaDepto")
                    DtCuentaDepto.Columns.Add("Cuenta", GetType(String))
                    DtCuentaDepto.Columns.Add("Descripcion", GetType(String))

                    Dim SINFaccountingBal As New CLS_AccountingSystemBAL()
                    Dim SINFaccountingEntity As New CLS_AccountingSystemInfo()
                    ' Looks up the "SINF" accounting-system settings, which supply the department
                    ' catalog id and the book that receives the relation.
                    SINFaccountingEntity = SINFaccountingBal.GetEntityObjects("SINF")

                    Dim CuentaDeptosEntit As CLS_CatalogoConfigInfo = (New CLS_CatalogoConfigBAL).GetEntityObject(SINFaccountingEntity.IdCatalogoDeptos)
                    Dim CuentaDeptosBal As New CLS_CuentaContableBAL()

                    ' One Boolean column is added per level-8 account key of the department
                    ' catalog. The column names are those keys, such as "01" or "12", and the flag
                    ' loop below looks them up by those names.
                    Dim dt As DataTable = CuentaDeptosBal.GetCuentasNivel8(CuentaDeptosEntit.IdCatalog)
                    If dt IsNot Nothing Then

                        If dt.Rows.Count > 0 Then

                            For Each dr As DataRow In dt.Rows
                                DtCuentaDepto.Columns.Add(String.Format("{0}", dr("CveCtaContable").ToString.Trim), GetType(Boolean))
                            Next

                        End If

                    End If

                    ''termina de crear las columnas del datatable temporal
                    Dim DbfConnection As String = DBF.DBFConnectionString(DirectorioTab01)
                    Dim SqlSelect As String = "select * from " & DireccionTabla

                    Dim FilaInicial As Integer = 0, FilaFinal As Integer = 0
                    ' This read comes from the same tab01.dbf of the chosen year that the account
                    ' import uses.
                    Dim DataTableTabla As DataTable = DBF.ExecuteDataTable(DbfConnection, SqlSelect, FilaInicial, FilaFinal)

                    'Se borran las relaciones de cuentas - departamentos actuales.
                    If Not (DataTableTabla Is Nothing) Then

                        ' Both relation tables are emptied directly with SQL as soon as the file
                        ' is read, before any new relation is built or saved.
                        SqlHelper.ExecuteNonQuery("DELETE FROM eRelCuentaDepto", [GLOBAL].CONFIG.SystemConnectionString)
                        SqlHelper.ExecuteNonQuery("DELETE FROM eRelCuentaDepto_Det", [GLOBAL].CONFIG.SystemConnectionString)

                        For Each row As DataRow In DataTableTabla.Rows

                            Dim Tipo As String = row("CveTin01").ToString.Trim
                            Dim Cuenta As String = row("CVECON01").ToString.Trim

                            ' Uses the same type-and-length filter as the account import, so the
                            ' relation only covers the accounts that import would create.
                            If Tipo = "1" And Len(Cuenta) = digitosCuentas Then

                                ' A null CtaDep01 becomes an empty string, and the account is then
                                ' skipped entirely.
                                Dim CuentasDeptos As String = IIf(IsDBNull(row("CtaDep01")) = True, "", row("CtaDep01"))
                                If CuentasDeptos.ToString.Trim <> "" Then

                                    Dim RowCuentaDepto As DataRow = DtCuentaDepto.NewRow()
                                    RowCuentaDepto("CUENTA") = Cuenta
                                    RowCuentaDepto("DESCRIPCION") = row("DESCON01").ToString.Trim

                                    Dim x As Integer = 0


                                    ' Each character position is a department number. Example:
                                    ' "*.*" sets column "01" True, "02" False and "03" True.
                                    ' Position 10 maps to "10" with no padding.
                                    For x = 1 To CuentasDeptos.Length


                                        Dim numDepto As String = x

                                        If Len(numDepto) = 1 Then numDepto = "0" & numDepto

                                        If Mid(CuentasDeptos, x, 1) = "*" Then
                                            ' Positions with no matching department column are
                                            ' ignored, and columns not reached by the string stay
                                            ' null in that row.
                                            If DtCuentaDepto.Columns.Contains(numDepto) = True Then
                                                RowCuentaDepto(numDepto) = True
                                            End If
                                        Else
                                            If DtCuentaDepto.Columns.Contains(numDepto) = True Then
                                                RowCuentaDepto(numDepto) = False
                                            End If
                                        End If

                                    Next

                                    DtCuentaDepto.Rows.Add(RowCuentaDepto)

                                End If

                            End If

                        Next

                        ' Select with no filter returns every row of the grid as an array, which
                        ' is the form SaveRelacionCuentaDepto takes.
                        Dim rows() As DataRow = DtCuentaDepto.Select()

                        CuentaDeptosBal.SaveRelacionCuentaDepto(rows, SINFaccountingEntity.BookRelacionCuentaDepto)

                        MessageBox.Show("Proceso Relación CUENTA-DEPARTAMENTO finalizado con éxito.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

                    End If

                Else

                    MessageBox.Show("Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

                End If

            End If


        Catch ex As Exception

            MessageBox.Show("GrabaRelacionCuentaDepto: No se guardó información; " & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

        Finally

            Me.Cursor = Cursors.Default

        End Try

    End Sub

    ''' <summary>
    ''' Replaces the balances of one year from DBREAL10.dbf in that year's folder. Only balances
    ''' already stored for that year are loaded and marked deleted, so other years are untouched.
    ''' </summary>
    Private Sub GrabaSaldos()

        Dim Folder As String = ButtonEdit1.Text
        Dim DireccionTabla As String = "\DBREAL10.dbf"
        Dim DataTableTabla As DataTable

        Try

            'Saldos

            If Me.CheckBoxSaldos.Checked = True Then

                Dim Anio As String = Me.TextEditAnioSaldos.Text
                If String.IsNullOrEmpty(Anio) Then

                    MessageBox.Show("Es necesario capturar el Anio de los Saldos para tomar dbReal10.DBF. Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub

                End If

                'Revisión de existe archivo dbReal10.dbf
                Dim DirectorioTab01 As String = Folder & "\EJER" & Anio & DireccionTabla

                If System.IO.File.Exists(DirectorioTab01) = False Then

                    MessageBox.Show("No existe archivo: " & DirectorioTab01 & ". Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub

                End If

                If MessageBox.Show("Se subirán los Saldos del Anio Seleccionado y se quitarán los que tenga grabados de ese Anio, ¿Desea continuar?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

                    ' CInt(Anio) throws on a non-numeric year, and the Catch then reports the
                    ' error without changing anything.
                    BookImportar_Dataset = New CLS_BookDataset("eSaldo", "CveAnioEjer=" & CInt(Anio) & " AND num_doc > 0")

                    Dim DbfConnection As String = DBF.DBFConnectionString(DirectorioTab01)
                    Dim SqlSelect As String = "select * from " & DireccionTabla

                    Dim FilaInicial As Integer = 0, FilaFinal As Integer = 0
                    DataTableTabla = DBF.ExecuteDataTable(DbfConnection, SqlSelect, FilaInicial, FilaFinal)

                    If Not (DataTableTabla Is Nothing) Then

                        For Each row In BookImportar_Dataset.HeaderTable.Rows
                            row.Delete()
                        Next

                        For Each row As DataRow In DataTableTabla.Rows

                            Dim CveDepto As String = row("CVEDEP10").ToString.Trim()
                            ' Pads one-digit department codes to two characters, such as "3" to
                            ' "03", to match the department catalog keys.
                            If Len(CveDepto) = 1 Then CveDepto = "0" & CveDepto

                            ' Only rows of type "1" are imported; other types in the file are
                            ' skipped.
                            If row("CveTin10").ToString.Trim = "1" Then

                                Dim RowSaldo As DataRow = BookImportar_Dataset.HeaderTable.NewRow()
                                ' The year stored on each balance comes from the file's REFANO10
                                ' column, not from the year typed in the box.
                                RowSaldo("CVEANIOEJER") = row("REFANO10").ToString.Trim
                                RowSaldo("CVECTACONTABLE") = row("CVECON10").ToString.Trim
                                RowSaldo("CVEDEPARTAMENTO") = CveDepto
                                RowSaldo("TIPOINFO") = "1"
                                ' Fields SAL0010 through SAL1210 map in order onto SALDO00 through
                                ' SALDO12, one field per period.
                                RowSaldo("SALDO00") = row("SAL0010").ToString.Trim
                                RowSaldo("SALDO01") = row("SAL0110").ToString.Trim
                                RowSaldo("SALDO02") = row("SAL0210").ToString.Trim
                                RowSaldo("SALDO03") = row("SAL0310").ToString.Trim
                                RowSaldo("SALDO04") = row("SAL0410").ToString.Trim
                                RowSaldo("SALDO05") = row("SAL0510").ToString.Trim
                                RowSaldo("SALDO06") = row("SAL0610").ToString.Trim
                                RowSaldo("SALDO07") = row("SAL0710").ToString.Trim
                                RowSaldo("SALDO08") = row("SAL0810").ToString.Trim
                                RowSaldo("SALDO09") = row("SAL0910").ToString.Trim
                                RowSaldo("SALDO10") = row("SAL1010").ToString.Trim
                                RowSaldo("SALDO11") = row("SAL1110").ToString.Trim
                                RowSaldo("SALDO12") = row("SAL1210").ToString.Trim

                                BookImportar_Dataset.HeaderTable.Rows.Add(RowSaldo)

                            End If

                        Next

                        BookImportar_Dataset.Update()
                        SqlHelper.ExecuteNonQuery("DELETE FROM eSaldo WHERE (Num_Doc < 1)", [GLOBAL].CONFIG.SystemConnectionString)

                        MessageBox.Show("Proceso SALDOS finalizado con éxito.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

                    End If

                Else

                    MessageBox.Show("Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

                End If

            End If

        Catch ex As Exception

            MessageBox.Show("GrabaSaldos: No se guardó información; " & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

        End Try
    End Sub

    ''' <summary>
    ''' Replaces the budgets of one year from DBPRES11.dbf in that year's folder, using the same
    ''' column layout and type "1" filter as the balance import.
    ''' </summary>
    Private Sub GrabaPresupuestos()

        Dim Folder As String = ButtonEdit1.Text
        Dim DireccionTabla As String = "\DBPRES11.dbf"
        Dim DataTableTabla As DataTable

        Try

            'Presupuesto

            If Me.CheckBoxPresupuestos.Checked = True Then

                Dim Anio As String = Me.TextEditAnioPresupuesto.Text
                If String.IsNullOrEmpty(Anio) Then

                    MessageBox.Show("Es necesario capturar el Anio de los Presupuestos para tomar dbPres11.DBF. Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub

                End If

                'Revisión de existe archivo dbPres11.dbf
                Dim DirectorioTab01 As String = Folder & "\EJER" & Anio & DireccionTabla

                If System.IO.File.Exists(DirectorioTab01) = False Then

                    MessageBox.Show("No existe archivo: " & DirectorioTab01 & ". Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub

                End If

                If MessageBox.Show("Se subirán los Presupuestos del Anio Seleccionado y se quitarán los que tenga grabados de ese Anio, ¿Desea continuar?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

                    BookImportar_Dataset = New CLS_BookDataset("ePresupuesto", "CveAnioEjer=" & CInt(Anio) & " AND num_doc > 0")

                    Dim DbfConnection As String = DBF.DBFConnectionString(DirectorioTab01)
                    Dim SqlSelect As String = "select * from " & DireccionTabla

                    Dim FilaInicial As Integer = 0, FilaFinal As Integer = 0
                    DataTableTabla = DBF.ExecuteDataTable(DbfConnection, SqlSelect, FilaInicial, FilaFinal)

                    If Not (DataTableTabla Is Nothing) Then

                        For Each row In BookImportar_Dataset.HeaderTable.Rows
                            row.Delete()
                        Next

                        For Each row As DataRow In DataTableTabla.Rows

                            ' The budget file is read with the same department, type and amount
                            ' column names as DBREAL10.
                            Dim CveDepto As String = row("CVEDEP10").ToString.Trim()
                            If Len(CveDepto) = 1 Then CveDepto = "0" & CveDepto

                            If row("CveTin10").ToString.Trim = "1" Then

                                Dim RowSaldo As DataRow = BookImportar_Dataset.HeaderTable.NewRow()
                                ' Unlike the balance import, the stored year is the one typed in
                                ' the box.
                                RowSaldo("CVEANIOEJER") = Anio
                                RowSaldo("CVECTACONTABLE") = row("CVECON10").ToString.Trim
                                RowSaldo("CVEDEPARTAMENTO") = CveDepto
                                RowSaldo("SALDO00") = row("SAL0010").ToString.Trim
                                RowSaldo("SALDO01") = row("SAL0110").ToString.Trim
                                RowSaldo("SALDO02") = row("SAL0210").ToString.Trim
                                RowSaldo("SALDO03") = row("SAL0310").ToString.Trim
                                RowSaldo("SALDO04") = row("SAL0410").ToString.Trim
                                RowSaldo("SALDO05") = row("SAL0510").ToString.Trim
                                RowSaldo("SALDO06") = row("SAL0610").ToString.Trim
                                RowSaldo("SALDO07") = row("SAL0710").ToString.Trim
                                RowSaldo("SALDO08") = row("SAL0810").ToString.Trim
                                RowSaldo("SALDO09") = row("SAL0910").ToString.Trim
                                RowSaldo("SALDO10") = row("SAL1010").ToString.Trim
                                RowSaldo("SALDO11") = row("SAL1110").ToString.Trim
                                RowSaldo("SALDO12") = row("SAL1210").ToString.Trim

                                BookImportar_Dataset.HeaderTable.Rows.Add(RowSaldo)

                            End If

                        Next

                        BookImportar_Dataset.Update()
                        SqlHelper.ExecuteNonQuery("DELETE FROM ePresupuesto WHERE (Num_Doc < 1)", [GLOBAL].CONFIG.SystemConnectionString)

                        MessageBox.Show("Proceso PRESUPUESTOS finalizado con éxito.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

                    End If

                Else

                    MessageBox.Show("Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

                End If


            End If

        Catch ex As Exception

            MessageBox.Show("GrabaPresupuesto: No se guardó información; " & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

        End Try
    End Sub

    ''' <summary>
    ''' Imports journal entries month by month. Each month pairs a header file (DBmmPT18) with a
    ''' detail file (DBmmPO14), and a detail row is written for each detail with status "0", with
    ''' its header fields repeated on it. All months in the range are read first and saved with a
    ''' single Update at the end.
    ''' </summary>
    Private Sub GrabaPolizas()

        Dim Folder As String = ButtonEdit1.Text
        Dim DataTablePo14 As DataTable = Nothing
        Dim DataTablePt18 As DataTable = Nothing

        Dim CuentaPoliza As Integer = 0
        ' Supplies the folio reset, the next-folio lookup and the account description lookup used
        ' while building the rows.
        Dim Sinf As New CLS_ImportaPolizaBAL

        ' Copies the initial month into the final month before either is read, so the range
        ' checked and imported below is that single month.
        Me.TextEditPolizasMesFin.Text = TextEditPolizasMesIni.Text

        Try

            If Me.CheckBoxPolizas.Checked = True Then

                Dim Anio As String = Me.TextEditAnioPolizas.Text
                If String.IsNullOrEmpty(Anio) Then

                    MessageBox.Show("Es necesario capturar el Anio de las Pólizas para tomar DBFs PO14 y PT18. Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub

                End If

                Dim IniMes As String = Me.TextEditPolizasMesIni.Text
                Dim FinMes As String = Me.TextEditPolizasMesFin.Text

                If String.IsNullOrEmpty(IniMes) Or String.IsNullOrEmpty(FinMes) Then

                    MessageBox.Show("Es necesario capturar el rango de Meses de las Pólizas a subir. Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub

                Else

                    If IsNumeric(IniMes) = False Or IsNumeric(FinMes) = False Then

                        MessageBox.Show("El rango de meses de las Pólizas debe ser numérico. Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                        Exit Sub

                    Else

                        If IniMes > FinMes Then

                            MessageBox.Show("Mes Final debe ser mayor a mes incial. Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                            Exit Sub

                        End If

                    End If

                End If

                'Revisión de existe archivo PO14 y PT18                
                Dim DirectorioPolizas As String = Folder & "\EJER" & Anio

                ' Only the year folder is checked here. A missing monthly file is left to the DBF
                ' read, and a month whose tables come back as Nothing is skipped.
                If System.IO.Directory.Exists(DirectorioPolizas) = False Then

                    MessageBox.Show("No existe Directorio: " & DirectorioPolizas & ". Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub

                End If

                If MessageBox.Show("Se subirán las Pólizas del Periodo Seleccionado y se quitarán las que tenga grabadas de ese Periodo, ¿Desea continuar?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

                    ' Loads the stored entries of the chosen year whose process month is within
                    ' the range and whose num_doc is above 0.
                    BookImportar_Dataset = New CLS_BookDataset("ePoliza", "(MesProceso>=" & CInt(IniMes) & " AND MesProceso<=" & CInt(FinMes) & ") AND AnioProceso=" & CInt(Anio) & " AND num_doc > 0")

                    ' Every loaded entry in the range is marked deleted once, before any month is
                    ' read.
                    For Each row In BookImportar_Dataset.HeaderTable.Rows
                        row.Delete()
                    Next

                    For CicloMes As Integer = IniMes To FinMes

                        ' Month numbers are padded to two digits in the file names. Example: month
                        ' 3 gives DB03PT18 and DB03PO14, and month 11 gives DB11PT18.
                        Dim DireccionPt18 As String = IIf(CicloMes < 10, String.Format("DB0{0}PT18", CicloMes), String.Format("DB{0}PT18", CicloMes))
                        Dim DireccionPo14 As String = IIf(CicloMes < 10, String.Format("DB0{0}PO14", CicloMes), String.Format("DB{0}PO14", CicloMes))

                        Dim DbfConnection1 As String = DBF.DBFConnectionString(DirectorioPolizas & "\" & DireccionPt18 & ".DBF")
                        Dim SqlSelect1 As String = "select * from " & DireccionPt18 & ".DBF"

                        Dim FilaInicial1 As Integer = 0, FilaFinal1 As Integer = 0
                        DataTablePt18 = DBF.ExecuteDataTable(DbfConnection1, SqlSelect1, FilaInicial1, FilaFinal1)

                        Dim DbfConnection2 As String = DBF.DBFConnectionString(DirectorioPolizas & "\" & DireccionPo14 & ".DBF")
                        Dim SqlSelect2 As String = "select * from " & DireccionPo14 & ".DBF"

                        Dim FilaInicial2 As Integer = 0, FilaFinal2 As Integer = 0
                        DataTablePo14 = DBF.ExecuteDataTable(DbfConnection2, SqlSelect2, FilaInicial2, FilaFinal2)

                        ' Resets the folio counter for this year and month before new folios are
                        ' handed out below.
                        Sinf.ReiniciaFolioPoliza(CInt(Anio), CicloMes)

                        If Not (DataTablePt18 Is Nothing) And Not (DataTablePo14 Is Nothing) Then

                            ' The progress bar restarts for each month and counts header rows.
                            ' DoEvents lets the panel repaint during the long loop.
                            Panel1.Visible = True
                            ProgressBar1.Value = 0
                            ProgressBar1.Maximum = DataTablePt18.Rows.Count
                            Application.DoEvents()

                            For Each drPt18 As DataRow In DataTablePt18.Rows

                                Dim Folio18 As Integer = drPt18("Folio18")
                                ' Finds the detail rows whose fOLIO14 equals the header's folio.
                                Dim _FoliosEncontrados14() As DataRow = DataTablePo14.Select("fOLIO14=" & Folio18)

                                ' Takes one new folio per header, so every detail row of a header
                                ' shares the same FolioPoliza.
                                Dim CuentaPoliza2 As Integer = Sinf.obtenSiguienteFolioPoliza(CInt(Anio), CicloMes, 0)

                                For Each drPo14 As DataRow In _FoliosEncontrados14

                                    Dim RowCuentaDetalle As String = drPo14("NUMDEP14").ToString.Trim

                                    If Len(RowCuentaDetalle) = 1 Then RowCuentaDetalle = "0" & RowCuentaDetalle

                                    ' Only details with status "0" are copied, so a header whose
                                    ' details all have another status produces no rows, although
                                    ' its folio was still taken.
                                    If drPo14("STATUS14").ToString.Trim = "0" Then

                                        Dim RowPoliza As DataRow = BookImportar_Dataset.HeaderTable.NewRow()
                                        RowPoliza("CVEBUSQUEDA1") = drPt18("CVEBU118").ToString.Trim
                                        RowPoliza("CVEBUSQUEDA2") = drPt18("CVEBU218").ToString.Trim
                                        RowPoliza("NUMPOLIZA") = drPt18("NUMPOL18").ToString.Trim
                                        RowPoliza("FechaPOLIZA") = drPt18("FHAMOV18").ToString.Trim
                                        RowPoliza("ESTATUS") = drPt18("STATUS18").ToString.Trim
                                        RowPoliza("REFERPOLIZA") = drPt18("REFERE18").ToString.Trim
                                        RowPoliza("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(drPo14("CVECON14").ToString.Trim)
                                        RowPoliza("FolioPoliza") = CuentaPoliza2
                                        RowPoliza("idCapturaContable") = "1"
                                        RowPoliza("MesProceso") = CicloMes
                                        RowPoliza("AnioProceso") = Anio
                                        ' MesSinfExport keeps the header's folio number from the
                                        ' file rather than a month value.
                                        RowPoliza("MesSinfExport") = Folio18
                                        RowPoliza("ESTATUSDET") = drPo14("STATUS14").ToString.Trim
                                        RowPoliza("TIPOMOVIMIENTO") = drPo14("TPOPAG14").ToString.Trim
                                        RowPoliza("NUMMOVIMIENTO") = drPo14("NUMMOV14").ToString.Trim
                                        RowPoliza("CVECTACONTABLE") = drPo14("CVECON14").ToString.Trim
                                        RowPoliza("CVEDEPARTAMENTO") = RowCuentaDetalle
                                        RowPoliza("REFERENCIAMOVTO") = drPo14("REFMOV14").ToString.Trim
                                        RowPoliza("FECHADOCUMENTO") = drPo14("FHADOC14").ToString.Trim
                                        RowPoliza("NUMREFERENCIA") = drPo14("NUREES14").ToString.Trim

                                        RowPoliza("Cargo") = drPo14("SALCAR14").ToString.Trim
                                        RowPoliza("Credito") = drPo14("SALCRE14").ToString.Trim
                                        BookImportar_Dataset.HeaderTable.Rows.Add(RowPoliza)

                                    End If

                                Next

                                ProgressBar1.Value += 1
                                lblInfo1.Text = "Obtener información Póliza... #" & ProgressBar1.Value & " de " & DataTablePt18.Rows.Count
                                Application.DoEvents()

                            Next

                        End If

                    Next

                    ' After all months, the bar is set from the header count of the last month
                    ' read and is set to the full count once saving ends.
                    ProgressBar1.Value = DataTablePt18.Rows.Count / 2
                    lblInfo1.Text = "Grabando en book Minetra..."
                    Application.DoEvents()

                    ' Saves the deletions and all new rows at once, then removes rows with Num_Doc
                    ' below 1 with SQL.
                    BookImportar_Dataset.Update()
                    SqlHelper.ExecuteNonQuery("DELETE FROM ePoliza WHERE (Num_Doc < 1)", [GLOBAL].CONFIG.SystemConnectionString)

                    ProgressBar1.Value = DataTablePt18.Rows.Count
                    lblInfo1.Text = "Información grabada correctamente."
                    Application.DoEvents()

                    MessageBox.Show("Proceso PÓLIZAS finalizado con éxito.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Panel1.Visible = False

                Else

                    MessageBox.Show("Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

                End If


            End If

        Catch ex As Exception

            MessageBox.Show("GrabaPólizas: No se guardó información; " & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Panel1.Visible = False

        End Try
    End Sub

    ''' <summary>
    ''' Builds the opening entry in December of the chosen year from the following year's files. The
    ''' first entry posts each account's opening balance from DBREAL10.dbf. The second copies the
    ''' opening movements from DB01PO14.dbf and adds one adjustment row per account that cancels its
    ''' net movement. Both entries replace the December entries of that year.
    ''' </summary>
    Private Sub GrabaPolizaDeApertura()

        Me.Cursor = Cursors.WaitCursor

        Dim Folder As String = ButtonEdit1.Text
        Dim DireccionTabla2 As String = "\DBREAL10.dbf"
        Dim DataTableTabla2 As DataTable

        Dim DireccionTabla1 As String = "\DB01PO14.dbf"
        Dim DataTableTabla1 As DataTable

        Dim Sinf As New CLS_ImportaPolizaBAL

        Dim CuentaPoliza As Integer = 0


        Dim DebeTotal As Double = 0
        Dim HaberTotal As Double = 0

        Try

            If Me.CheckBoxPolizaApertura.Checked = True Then

                Dim AnioPolizaApertura As String = Me.TextEditPolizaAperturaAnio.Text
                If String.IsNullOrEmpty(AnioPolizaApertura) Then

                    MessageBox.Show("Es necesario capturar el Anio donde se ingresará la Póliza de Apertura. Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub

                End If

                'Revisión de existe archivo dbReal10.dbf
                Dim DirectorioTab01 As String = Folder & "\EJER" & AnioPolizaApertura + 1 & DireccionTabla2

                ' The year text plus 1 is added as a number before concatenation. Example: year
                ' "2023" reads DBREAL10.dbf and DB01PO14.dbf from the EJER2024 folder.
                If System.IO.File.Exists(DirectorioTab01) = False Then

                    MessageBox.Show("No existe archivo: " & DirectorioTab01 & ". Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub

                End If

                'Revisión de existe archivo DB01PO14.dbf
                Dim DirectorioPo14 As String = Folder & "\EJER" & AnioPolizaApertura + 1 & DireccionTabla1

                If System.IO.File.Exists(DirectorioPo14) = False Then

                    MessageBox.Show("No existe archivo: " & DirectorioPo14 & ". Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub

                End If

                ' Both entries are dated December 1 of the chosen year.
                Dim FechaApertura As Date = New Date(CType(AnioPolizaApertura, Integer), 12, 1)

                If MessageBox.Show("Se Ingresará la Póliza de Apertura en el Periodo Elegido y se quitarán las que tenga grabadas de ese Periodo, ¿Desea continuar?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

                    ' The selection takes the December entries of that year with num_doc above
                    ' zero. The deletes below mark all of them.
                    BookImportar_Dataset = New CLS_BookDataset("ePoliza", "MesProceso=12 AND AnioProceso=" & CInt(AnioPolizaApertura) & " AND num_doc > 0")

                    Dim DbfConnection2 As String = DBF.DBFConnectionString(DirectorioTab01)
                    Dim SqlSelect2 As String = "select * from " & DireccionTabla2

                    Dim FilaInicial2 As Integer = 0, FilaFinal2 As Integer = 0
                    DataTableTabla2 = DBF.ExecuteDataTable(DbfConnection2, SqlSelect2, FilaInicial2, FilaFinal2)

                    Dim DbfConnection1 As String = DBF.DBFConnectionString(DirectorioPo14)
                    Dim SqlSelect1 As String = "select * from " & DireccionTabla1

                    Dim FilaInicial1 As Integer = 0, FilaFinal1 As Integer = 0
                    DataTableTabla1 = DBF.ExecuteDataTable(DbfConnection1, SqlSelect1, FilaInicial1, FilaFinal1)

                    ' Keeps detail rows with an account above 0, status '1' and type 1, sorted by
                    ' account. The sort lets the grouping loop below detect an account change by
                    ' comparing with the previous row.
                    Dim _FoliosEncontrados14() As DataRow = DataTableTabla1.Select("CveCon14 > 0 AND STATUS14= '1' AND CVETIN14= 1", "CveCon14")
                    ' Clone copies only the column layout, so the selected rows are then imported
                    ' into an otherwise empty table.
                    Dim DtPolizasDeApertura As DataTable = DataTableTabla1.Clone()
                    Dim NumDDT As Integer
                    For NumDDT = 0 To _FoliosEncontrados14.Length - 1
                        DtPolizasDeApertura.ImportRow(_FoliosEncontrados14(NumDDT))
                    Next

                    If Not (DataTableTabla2 Is Nothing) And Not (DataTableTabla1 Is Nothing) Then

                        '******************************************
                        'Aquí se borra temporal de Pólizas de eBook.
                        '******************************************


                        For Each row In BookImportar_Dataset.HeaderTable.Rows
                            row.Delete()
                        Next

                        ' Resets the December folio counter of the chosen year, then takes the
                        ' folio shared by every row of the balance entry.
                        Sinf.ReiniciaFolioPoliza(CInt(AnioPolizaApertura), 12)

                        CuentaPoliza = Sinf.obtenSiguienteFolioPoliza(CInt(AnioPolizaApertura), 12, 0)

                        ' Each type "1" balance row with a nonzero SAL0010 becomes one line of the
                        ' first entry.
                        For Each row As DataRow In DataTableTabla2.Rows

                            Dim Tipo As String = row("CveTin10").ToString.Trim
                            Dim _Saldo00AnioAnterior As Double = IIf(IsDBNull(row("Sal0010")) = True, 0, row("Sal0010"))
                            ' The first digit of the account key decides the side on which the
                            ' balance is posted.
                            Dim Cuenta As String = Mid(row("CVECON10").ToString.Trim, 1, 1)
                            Dim CentroGrabar As String = row("CveDep10").ToString.Trim
                            If Len(CentroGrabar) = 1 Then CentroGrabar = "0" & CentroGrabar

                            If (Tipo = "1") Then

                                'Si es Tipo de Cuenta = 1, y existe un saldo diferente a 0.
                                If _Saldo00AnioAnterior <> 0 Then

                                    Dim RowPoliza As DataRow = BookImportar_Dataset.HeaderTable.NewRow()
                                    RowPoliza("CVEBUSQUEDA1") = "DIA"
                                    RowPoliza("CVEBUSQUEDA2") = "DIA"
                                    RowPoliza("NUMPOLIZA") = 0
                                    RowPoliza("FechaPOLIZA") = FechaApertura
                                    RowPoliza("ESTATUS") = ""
                                    RowPoliza("REFERPOLIZA") = "PÓLIZA DE APERTURA ***AUTOMÁTICA*** [DICIEMBRE_" & AnioPolizaApertura & "]"

                                    RowPoliza("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(row("CVECON10").ToString.Trim)
                                    RowPoliza("FolioPoliza") = CuentaPoliza
                                    RowPoliza("idCapturaContable") = "1"
                                    RowPoliza("MesProceso") = 12
                                    RowPoliza("AnioProceso") = AnioPolizaApertura
                                    RowPoliza("MesSinfExport") = 0
                                    RowPoliza("ESTATUSDET") = ""
                                    RowPoliza("TIPOMOVIMIENTO") = ""
                                    RowPoliza("NUMMOVIMIENTO") = 0
                                    RowPoliza("CVECTACONTABLE") = row("CVECON10").ToString.Trim
                                    RowPoliza("CVEDEPARTAMENTO") = CentroGrabar
                                    RowPoliza("REFERENCIAMOVTO") = "PÓLIZA DE APERTURA AUTOMÁTICA"

                                    ' For first digit 1, 5 or 6, a positive balance is a charge
                                    ' and a negative one a credit with its sign flipped. For 2, 3
                                    ' or 4 the sides are reversed. Example: account "2101" with
                                    ' -500 gets Cargo 500. Other first digits leave both amounts
                                    ' unset.
                                    Select Case Cuenta
                                        Case "1", "5", "6" 'Debe y se iguala el saldo inicial del cpto anterior.
                                            If _Saldo00AnioAnterior > 0 Then
                                                RowPoliza("Cargo") = _Saldo00AnioAnterior
                                            Else
                                                RowPoliza("Credito") = _Saldo00AnioAnterior * -1
                                            End If

                                        Case "2", "3", "4" 'Haber y se iguala el saldo inicial del cpto anterior.
                                            If _Saldo00AnioAnterior > 0 Then
                                                RowPoliza("Credito") = _Saldo00AnioAnterior
                                            Else
                                                RowPoliza("Cargo") = _Saldo00AnioAnterior * -1
                                            End If

                                    End Select

                                    BookImportar_Dataset.HeaderTable.Rows.Add(RowPoliza)

                                End If

                            End If

                        Next

                        'Póliza de ajuste: por cada cuenta se acumulan Debe y Haber y se genera el ajuste al cambiar de cuenta.
                        CuentaPoliza = Sinf.obtenSiguienteFolioPoliza(CInt(AnioPolizaApertura), 12, 0)
                        ' The first sorted row starts the first account group. When no row passed
                        ' the filter, Rows(0) throws and the Catch reports the error before
                        ' anything is saved.
                        Dim CuentaPrincipal As String = DtPolizasDeApertura.Rows(0)("CVECON14").ToString.Trim

                        For Each row As DataRow In DtPolizasDeApertura.Rows

                            Dim CTANew As String = row("CVECON14").ToString.Trim
                            Dim Tipo As String = row("CveTin14").ToString.Trim
                            Dim Estatus As String = row("Status14").ToString.Trim
                            Dim NumDepto As String = row("NumDep14").ToString.Trim

                            If Len(NumDepto) = 1 Then NumDepto = "0" & NumDepto

                            'Tipo de Cuenta = 1 y Status = 1.

                            If (Tipo = "1") AndAlso (Estatus = "1") Then

                                ' A new account closes the previous group: its adjustment row is
                                ' written, then the totals restart from the current row. Example:
                                ' account A with charge 100 and credit 30 followed by B gives an
                                ' adjustment for A with credit 70.
                                If CuentaPrincipal <> CTANew Then

                                    AgregaAjusteApertura(CuentaPrincipal, NumDepto, DebeTotal, HaberTotal, CuentaPoliza, FechaApertura, AnioPolizaApertura)

                                    'Reinicio de Variables globales

                                    DebeTotal = 0
                                    HaberTotal = 0

                                    DebeTotal += row("SALCAR14").ToString.Trim
                                    HaberTotal += row("SALCRE14").ToString.Trim

                                Else

                                    DebeTotal += row("SALCAR14").ToString.Trim
                                    HaberTotal += row("SALCRE14").ToString.Trim

                                End If

                                ' Besides feeding the totals, every selected row is also copied as
                                ' its own line of the second entry, under the same folio.
                                Dim RowPolizaSinf As DataRow = BookImportar_Dataset.HeaderTable.NewRow()
                                RowPolizaSinf("CVEBUSQUEDA1") = "DIA"
                                RowPolizaSinf("CVEBUSQUEDA2") = "DIA"
                                RowPolizaSinf("NUMPOLIZA") = 0
                                RowPolizaSinf("FechaPOLIZA") = FechaApertura
                                RowPolizaSinf("ESTATUS") = ""
                                RowPolizaSinf("REFERPOLIZA") = "PÓLIZA DE APERTURA ***AUTOMÁTICA*** [DICIEMBRE_" & AnioPolizaApertura & "]"
                                RowPolizaSinf("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(row("CVECON14").ToString.Trim)
                                RowPolizaSinf("FolioPoliza") = CuentaPoliza
                                RowPolizaSinf("idCapturaContable") = "1"
                                RowPolizaSinf("MesProceso") = 12
                                RowPolizaSinf("AnioProceso") = AnioPolizaApertura
                                RowPolizaSinf("MesSinfExport") = 0
                                RowPolizaSinf("ESTATUSDET") = ""
                                RowPolizaSinf("TIPOMOVIMIENTO") = ""
                                RowPolizaSinf("NUMMOVIMIENTO") = 0
                                RowPolizaSinf("CVECTACONTABLE") = row("CVECON14").ToString.Trim
                                RowPolizaSinf("CVEDEPARTAMENTO") = NumDepto
                                RowPolizaSinf("REFERENCIAMOVTO") = row("REFMOV14").ToString.Trim
                                RowPolizaSinf("FECHADOCUMENTO") = row("FHADOC14").ToString.Trim
                                RowPolizaSinf("NUMREFERENCIA") = row("NUREES14").ToString.Trim

                                RowPolizaSinf("Cargo") = row("SALCAR14").ToString.Trim
                                RowPolizaSinf("Credito") = row("SALCRE14").ToString.Trim
                                BookImportar_Dataset.HeaderTable.Rows.Add(RowPolizaSinf)


                            End If

                            ' Updated for every row, so the next row is compared with the account
                            ' just seen.
                            CuentaPrincipal = CTANew

                        Next

                        ' The last account has no following account, so its adjustment row is
                        ' written here, with the department of its last row.
                        Dim NumDeptoUltimo As String = DtPolizasDeApertura.Rows(DtPolizasDeApertura.Rows.Count - 1)("NumDep14").ToString.Trim
                        If Len(NumDeptoUltimo) = 1 Then NumDeptoUltimo = "0" & NumDeptoUltimo

                        AgregaAjusteApertura(CuentaPrincipal, NumDeptoUltimo, DebeTotal, HaberTotal, CuentaPoliza, FechaApertura, AnioPolizaApertura)

                        ' Saves the deletions, both generated entries and the adjustments in one
                        ' call, then removes rows with Num_Doc below 1 with SQL.
                        BookImportar_Dataset.Update()

                        SqlHelper.ExecuteNonQuery("DELETE FROM ePoliza WHERE (Num_Doc < 1)", [GLOBAL].CONFIG.SystemConnectionString)

                        MessageBox.Show("Proceso PÓLIZA DE APERTURA finalizado con éxito.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

                    End If

                Else

                    MessageBox.Show("Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

                End If

            End If

        Catch ex As Exception

            MessageBox.Show("GrabaPolizaDeApertura: No se guardó información; " & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

        Finally

            Me.Cursor = Cursors.Default

        End Try

    End Sub

    ''' <summary>Adds the adjustment row of one account to the opening entry.</summary>
    Private Sub AgregaAjusteApertura(CuentaPrincipal As String, NumDepto As String, DebeTotal As Double, HaberTotal As Double, CuentaPoliza As Integer, FechaApertura As Date, AnioPolizaApertura As String)

        ' Builds one adjustment line with the same header values as the other opening-entry lines.
        ' It is added to the shared dataset, which must already be the ePoliza dataset opened by
        ' GrabaPolizaDeApertura.
        Dim RowPoliza As DataRow = BookImportar_Dataset.HeaderTable.NewRow()
        RowPoliza("CVEBUSQUEDA1") = "DIA"
        RowPoliza("CVEBUSQUEDA2") = "DIA"
        RowPoliza("NUMPOLIZA") = 0
        RowPoliza("FechaPOLIZA") = FechaApertura
        RowPoliza("REFERPOLIZA") = "PÓLIZA DE APERTURA ***AUTOMÁTICA*** [DICIEMBRE_" & AnioPolizaApertura & "]"
        RowPoliza("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CuentaPrincipal)
        RowPoliza("FolioPoliza") = CuentaPoliza
        RowPoliza("idCapturaContable") = "1"
        RowPoliza("MesProceso") = 12
        RowPoliza("AnioProceso") = AnioPolizaApertura
        RowPoliza("MesSinfExport") = 0
        RowPoliza("NUMMOVIMIENTO") = 0
        RowPoliza("CVECTACONTABLE") = CuentaPrincipal
        RowPoliza("CVEDEPARTAMENTO") = NumDepto

        RowPoliza("REFERENCIAMOVTO") = "AJUSTE AUTOMÁTICO CUENTA: " & CuentaPrincipal
        RowPoliza("NUMREFERENCIA") = 0


        ' The adjustment posts the net on the opposite side so the account's lines cancel.
        ' Example: charges 100 and credits 30 give Ajuste 70, posted as Credito 70. Equal totals
        ' leave both amounts unset, yet the row is still added.
        Dim Ajuste As Double = DebeTotal - HaberTotal

        If DebeTotal > HaberTotal Then
            RowPoliza("Credito") = Math.Abs(Ajuste)
        End If

        If HaberTotal > DebeTotal Then
            RowPoliza("Cargo") = Math.Abs(Ajuste)
        End If


        BookImportar_Dataset.HeaderTable.Rows.Add(RowPoliza)

    End Sub

#End Region

End Class
