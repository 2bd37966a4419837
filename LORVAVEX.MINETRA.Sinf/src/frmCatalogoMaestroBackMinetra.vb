' Rebuilds the master catalog table from the account and department books, then closes the form.
' When the form first appears, it runs the level-filling step, and only if that succeeds does it
' empty the catalog table and regenerate it. Account types 1 to 3 get one row each with department
' "50". Every other account gets one row for each level-8 department. A progress panel is updated
' and DoEvents is called after each account so the window stays responsive during the loop.
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.PresentationLayer
Imports LORVAVEX.MINETRA.Sinf.frmENTRADASALIDA
Imports FirebirdSql.Data.FirebirdClient
Imports LORVAVEX.MINETRA.Sinf.Classes
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA

Public Class frmCatalogoMaestroBackMinetra
    'INICIALIZA MANDAR A BACKOFFICE EN SILENCIO (SIN PREGUNTAR NADA)
    Public Property prop_silencioso As Boolean = False

#Region "FORM PROPS"

    Private Sub frmCatalogoMaestro_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            ' Arms the one-time run that the Activated/Shown handler consumes.
            primera = True
        Catch ex As Exception
            MessageBox.Show("frmCatalogoMaestro_Load: " & ex.Message)
        End Try
    End Sub
    Dim primera As Boolean = False
    ''' <summary>
    ''' Both Activated and Shown are handled, so the flag is cleared before any work. Activation
    ''' raised again by message boxes or DoEvents then cannot start a second run. The form closes
    ''' whether generation succeeded or not.
    ''' </summary>
    Private Sub frmCatalogoMaestro_Activated(sender As Object, e As EventArgs) Handles Me.Activated, Me.Shown
        Try
            If primera Then
                primera = False

                If (CLS_MenuOption.ExecuteFillLevelColumns(prop_silencioso)) Then
                    If GenerarCatalogoMaestro() AndAlso Not prop_silencioso Then
                        MessageBox.Show("Proceso terminado con éxito.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If

                Me.Close()


            End If

        Catch ex As Exception
            MessageBox.Show("frmCatalogoMaestro_Activated: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True once every account has been processed, and False when the account table is
    ''' empty or an exception is caught.
    ''' </summary>
    Public Function GenerarCatalogoMaestro() As Boolean
        Dim response As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book
        Try
            Dim bookInfoCta As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            bookInfoCta = response.GetBook("eCuentaContable")
            If bookInfoCta Is Nothing Then
                MessageBox.Show("No existe book: [eCuentaContable]", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' In a Boolean function Nothing converts to False, so the caller shows no success
                ' message.
                Return Nothing
            End If
            Dim tableNameCta As String = bookInfoCta.HeaderTableName
            Dim dtCuentasNS As DataTable = Nothing
            dtCuentasNS = SqlHelper.ExecuteDatatable("SELECT * FROM " & tableNameCta & " WHERE num_doc > 0", CONFIG.SystemConnectionString)


            Dim bookInfoDepto As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            bookInfoDepto = response.GetBook("eDepartamentoContable")
            Dim tableNameDepto As String = bookInfoDepto.HeaderTableName
            Dim dtDeptos As DataTable = Nothing
            ' Only departments with NivelSum 8 are used to expand accounts that are not type 1 to
            ' 3.
            dtDeptos = SqlHelper.ExecuteDatatable("SELECT * FROM " & tableNameDepto & " WHERE NivelSum=8 AND num_doc > 0", CONFIG.SystemConnectionString)

            Dim bookInfoCatMaestro As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            bookInfoCatMaestro = response.GetBook("CatalogoMaestro")
            Dim tableNameCatMaestro As String = bookInfoCatMaestro.HeaderTableName

            If dtCuentasNS IsNot Nothing AndAlso dtCuentasNS.Rows.Count > 0 Then
                Me.Panel1.Visible = True
                Me.ProgressBar1.Value = 0
                Me.ProgressBar1.Maximum = dtCuentasNS.Rows.Count

                ' Procesa Todos los Registros
                Application.DoEvents()

                ' The truncate runs only after accounts were found, so an empty account table
                ' leaves the existing catalog untouched. Each successful run replaces the whole
                ' catalog.
                SqlHelper.ExecuteNonQuery("TRUNCATE TABLE " & tableNameCatMaestro & ";", CONFIG.SystemConnectionString)

                For Each rowCuenta As DataRow In dtCuentasNS.Rows
                    Dim tipoCuenta As String = rowCuenta("TipoCuenta").ToString.Trim
                    Dim tipoNum As Double = 0
                    ' A non-numeric TipoCuenta fails to parse and stays 0. For example, "2" gives
                    ' a single row with department 50, while "4" or "" gives one row per level-8
                    ' department.
                    Double.TryParse(tipoCuenta, tipoNum)
                    If (tipoNum = 1 Or tipoNum = 2 Or tipoNum = 3) Then
                        insertaCuenta(tableNameCatMaestro, rowCuenta, "50")
                    Else
                        For Each rowDepto As DataRow In dtDeptos.Rows
                            insertaCuenta(tableNameCatMaestro, rowCuenta, rowDepto("CveCtaContable").ToString.Trim)
                        Next
                    End If

                    ' The bar advances once per account, not per inserted row, which matches its
                    ' Maximum of the account count.
                    Me.ProgressBar1.Value += 1
                    Me.lblInfo1.Text = "Obtener información Cuenta... #" & Me.ProgressBar1.Value & " de " & dtCuentasNS.Rows.Count
                    Application.DoEvents()
                Next
            Else
                MessageBox.Show("El Catálogo de Cuentas está vacío.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If

            Return True

        Catch ex As Exception
            MessageBox.Show("GenerarCatalogoMaestro: " & ex.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Inserts one catalog row. The department key is padded to two characters and appended to the
    ''' account key, so account "1101" with department "5" becomes "110105". A failed insert shows a
    ''' message and returns, and the caller's loop continues with the next row.
    ''' </summary>
    Private Sub insertaCuenta(ByVal tableNameCatMaestro As String, ByVal rowCuenta As DataRow, ByVal CveDepto As String)
        Try
            Dim cveCuentaDepto As String = ""
            ' Only one-character keys are padded; "50" or "12" stay as they are.
            If Len(CveDepto) = 1 Then CveDepto = "0" & CveDepto.ToString.Trim
            cveCuentaDepto = rowCuenta("CveCtaContable").ToString.Trim & CveDepto.ToString.Trim

            Dim sqlStr As String = ""
            sqlStr += "INSERT INTO " & tableNameCatMaestro
            sqlStr += " (num_doc, Cuenta, CuentaDepto, Descripcion, cta1, cta2, cta3, cta4, cta5, cta6, cta7, cta8, Tipo, Depto, Nivel)"
            sqlStr += " VALUES "
            sqlStr += "(1,'" & Funciones.sqlEscape(rowCuenta("CveCtaContable").ToString) & "','" & Funciones.sqlEscape(cveCuentaDepto) & "','" & Funciones.sqlEscape(rowCuenta("Descripcion").ToString) & "','"
            sqlStr += Funciones.sqlEscape(rowCuenta("TextoNivel1").ToString) & "','" & Funciones.sqlEscape(rowCuenta("TextoNivel2").ToString) & "','"
            sqlStr += Funciones.sqlEscape(rowCuenta("TextoNivel3").ToString) & "','" & Funciones.sqlEscape(rowCuenta("TextoNivel4").ToString) & "','"
            sqlStr += Funciones.sqlEscape(rowCuenta("TextoNivel5").ToString) & "','" & Funciones.sqlEscape(rowCuenta("TextoNivel6").ToString) & "','"
            sqlStr += Funciones.sqlEscape(rowCuenta("TextoNivel7").ToString) & "','" & Funciones.sqlEscape(rowCuenta("TextoNivel8").ToString) & "','"
            ' CveDepto and NivelSum are written without quotes, so they go in as numeric literals,
            ' and "05" is stored as 5 in Depto. num_doc is always 1.
            sqlStr += Funciones.sqlEscape(rowCuenta("TipoCuenta").ToString) & "'," & CveDepto & "," & rowCuenta("NivelSum").ToString & ");"
            SqlHelper.ExecuteNonQuery(sqlStr, CONFIG.SystemConnectionString)

        Catch ex As Exception
            MessageBox.Show("Inserta cuenta en Catálogo Maestro: " & ex.Message)
        End Try
    End Sub

#End Region

End Class
