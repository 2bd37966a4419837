' Lets the user choose an accounting account by number, check it against the chart of accounts,
' and list its related records in the grid. Typing in the account box accepts digits only, and F4
' or a double-click opens a lookup that can fill the box. On Validating, CveCuentaTextEdit_Valida
' accepts the account only if it exists and has level 8, and clears the box otherwise. An
' accepted, non-empty account is turned into a filter for a CLS_BookDataset whose header table is
' bound to the grid. Status messages are set when the box gains focus and cleared when it loses
' focus.
Imports System.ComponentModel
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf
Imports LORVAVEX.MINETRA.CoreFoundation.MinetraException

Public Class xSIC120010

    Dim CuentaBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
    Dim CuentaInfo As New CLS_CuentaContableInfo
    Dim GeneralConfig As New CLS_ConfigGralBAL
    Dim GeneralInfo As New CLS_GeneralConfigInfo

    ''' <summary>
    ''' Puts the form's Name in the bar caption; any error is shown in a message box, not rethrown.
    ''' </summary>
    Private Sub xSIC120010_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            'Init
            FormNameBarStaticItem.Caption = Me.Name

        Catch ex As Exception
            MessageBox.Show("xSIC120010_Load: " & ex.Message)

        End Try
    End Sub

    Private Sub SaveBarButtonItem_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles SaveBarButtonItem.ItemClick

        Try


        Catch ex As Exception
            MessageBox.Show("SaveBarButtonItem_ItemClick: " & ex.Message)

        End Try
    End Sub

    Private Sub CveCuentaTextBox_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles CveCuentaTextBox.DoubleClick
        Cuentas_Help(sender)
    End Sub

    Private Sub CveCuentaTextBox_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles CveCuentaTextBox.GotFocus
        SetProgramMessage("<F4> Ayuda de Catálogo de Cuentas")
    End Sub

    ''' <summary>
    ''' F4 opens the same lookup as a double-click.
    ''' </summary>
    Private Sub CveCuentaTextBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles CveCuentaTextBox.KeyDown
        If e.KeyCode = Keys.F4 Then Cuentas_Help(sender)
    End Sub

    ''' <summary>
    ''' Drops any character that is neither a control character nor a digit, so Backspace still
    ''' edits while letters never reach the box.
    ''' </summary>
    Private Sub CveCuentaTextBox_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles CveCuentaTextBox.KeyPress

        If Not Char.IsControl(e.KeyChar) _
                AndAlso Not Char.IsNumber(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub

    Private Sub CveCuentaTextBox_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles CveCuentaTextBox.Leave
        SetProgramMessage("")
    End Sub

    ''' <summary>
    ''' sender is late-bound, so its Text and Tag are resolved at run time. The current text goes to
    ''' the lookup together with the help table, a title, and field/caption pairs for four columns.
    ''' </summary>
    Private Sub Cuentas_Help(ByVal sender As Object)

        Dim DesignRow As DataRow

        Try

            SetProgramMessage("Obteniendo la ayuda de Cuentas.")

            DesignRow = PROCNASA.Funciones.ayudaF4x_(New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL().GetSimpleHelpTable(), _
                                                     sender.Text, _
                                                     "Ayuda de Catálogo de Cuentas", _
                                                     "CveCtaContable", "Cuenta Contable", _
                                                     "Descripcion", "Descripcion", _
                                                     "TipoCuenta", "Tipo", _
                                                     "NivelSum", "Nivel")
            ' Nothing means no row was returned, and the box is left as it was.
            If Not DesignRow Is Nothing Then

                ' Text gets the trimmed key as a string, while Tag keeps the row's raw value.
                sender.Text = DesignRow("CveCtaContable").ToString().Trim()
                sender.Tag = DesignRow("CveCtaContable")


            End If

        Catch ex As Exception
            MessageBox.Show("Cuentas_Help: " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Setting Cancel keeps focus in the box until a valid account is entered.
    ''' </summary>
    Private Sub CveCuentaTextBox_Validating(ByVal sender As Object, ByVal e As CancelEventArgs) Handles CveCuentaTextBox.Validating
        If Not CveCuentaTextEdit_Valida() Then
            e.Cancel = True
            Return
        End If

        ' A rejected account has already returned above, and an empty box has nothing to load.
        If String.IsNullOrEmpty(CveCuentaTextBox.Text) Then Return

        Dim Capitulos As CLS_BookDataset
        ' The string converts implicitly to Integer, so "0105" gives 105 and the filter below
        ' becomes "CveCuenta=105 AND num_doc > 0".
        Dim CveCta As Integer = CveCuentaTextBox.Text


        Capitulos = New CLS_BookDataset("eRelacCuentaDeptos", "CveCuenta=" & CveCta & " AND num_doc > 0")

        ' The grid is rebound after every successful validation.
        GridControl.DataSource = Capitulos.HeaderTable


    End Sub

    ''' <summary>
    ''' Returns True for an empty box or a level-8 account in the catalog. On an exception it shows
    ''' the message and ends without Return, so the Boolean default False makes Validating cancel.
    ''' </summary>
    Private Function CveCuentaTextEdit_Valida() As Boolean

        Dim CveCta As String

        Try
            CveCta = ""
            If Not String.IsNullOrEmpty(CveCuentaTextBox.Text) Then

                CveCta = CveCuentaTextBox.Text.ToString().Trim

                Dim CuentaBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
                Dim CuentaInfo As New CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CuentaContableInfo

                ' The lookup uses the trimmed text, and Nothing means the account is not in the
                ' catalog.
                CuentaInfo = CuentaBAL.GetCuentaInfo(CveCta)

                If CuentaInfo Is Nothing Then

                    MessageBox.Show("Cuenta contable no existe en el Catálogo, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    CveCuentaTextBox.Text = ""
                    Return False

                ElseIf Not CuentaInfo Is Nothing Then
                    ' Only NivelSum 8 passes, so an account with NivelSum 6 is rejected and the
                    ' box is cleared.
                    If Not CuentaInfo.NivelSum = 8 Then
                        MessageBox.Show("Cuenta seleccionada no es de Nivel 8, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        CveCuentaTextBox.Text = ""
                        Return False
                    End If

                End If

        End If

            Return True

        Catch ex As Exception
            MessageBox.Show("CveCuentaTextEdit_Valida: " & ex.Message)

        End Try

    End Function

End Class
