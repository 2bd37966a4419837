Imports System.ComponentModel
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.WinForms.Common
Imports DevExpress.XtraEditors
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects

Public Class frmChequesMarcaDIOT

    Private ImprimeContabilizaChequeBAL As New CLS_ImprimeContabilizChequeBAL
    Private dt_00PT18 As DataTable = Nothing  ' DataTable que contendra todos los Cheques de la Chequera Indicada en el Tipo de Documento.

    Private ChequerasBAL As New CLS_ChequerasBAL
    Private ChequeraInfo As New CLS_ChequeraInfo
    Private TempGridCheckMarksSelection As GridCheckMarksSelection  'Objeto cGridCheckMarksSelection que contiene los cheques de la chequeara seleccionados.

    Private MesDIOT As Integer = 0
    Private AnioDIOT As Integer = 0

    Private Sub frmChequesMarcaDIOT_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Try
            ' La clase base Form usa la propiedad FormName para comunicarse con el Formulario.
            FormNameBarStaticItem.Caption = Me.Text
        Catch ex As Exception
            MessageBox.Show("frmChequesMarcaDIOT_Load: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the grid from the document type text and the cut-off date with its time dropped. It
    ''' runs only from ChequeraTextBox_Validating, so changing only the date does not reload the
    ''' list.
    ''' </summary>
    Private Sub ObtenerChequesDeChequera()  ' Obtiene todos los cheques de una determinada Chequera de los ultimos 12 Meses. Se debe Marcar y Contabilizar, antes de hacer esto.
        Try
            ' Se Obtienen el DataTable que contendra todos los Cheques de la Chequea que se Proceso, y funge como "fuente de datos" para la pantalla.

            dt_00PT18 = ImprimeContabilizaChequeBAL.GetChequesContabilizados_NoReportadosDIOT_EfectCobrados(ChequeraTextBox.Text, FhaCorteDateTimePicker.Value.Date)

            ' El procedimiento anterior obtiene todos los cheques que se han marcado como contabilizados, y que aun no tienen su "fecha_DIOT" asginada en la tabla de "POLIZAS_PAGO_cls"

            If dt_00PT18 Is Nothing OrElse dt_00PT18.Rows.Count = 0 Then
                If TempGridCheckMarksSelection IsNot Nothing Then TempGridCheckMarksSelection.ClearSelection()
                GridControl.DataSource = dt_00PT18
                MessageBox.Show("Tipo de Documentos seleccionado, no tiene Documentos Contabilizados pendientes por Marcar como Reportados DIOT.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' The selection helper is created once per form and reused on each reload, so it stays
            ' bound to the same GridView.
            If TempGridCheckMarksSelection Is Nothing Then
                ' La Primera vez, creamos y configuramos el objeto "CheckMarksSelection".
                TempGridCheckMarksSelection = New GridCheckMarksSelection(GridView)
            End If

            ' --------------------------------------------------------------------------------------------------------------------------------------------
            ' Indicamos la Fuente de Datos del Grid.
            ' --------------------------------------------------------------------------------------------------------------------------------------------
            GridControl.DataSource = dt_00PT18

        Catch ex As Exception
            MessageBox.Show("ObtenerChequesDeChequera: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Needs a loaded table, at least one ticked row and a Yes to the prompt. Each ticked document
    ''' is then updated by its own call.
    ''' </summary>
    Private Sub btnAceptar_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnGuardar.ItemClick
        Try
            ' --------------------------------------------------------------------------------------------------------
            ' Aceptar los Documenots Marcados y contabilizados, y se guarda su "Fecha de Reporte DIOT"
            ' en la Tabla de "POLIZAS_PAGO_cls", en el Periodo y Año Indicado por el Usuario en la pantalla.
            ' --------------------------------------------------------------------------------------------------------

            ' --------------------------------------------------------
            ' Validación: El Tipo de Documento debe estar seleccionado
            ' --------------------------------------------------------
            If dt_00PT18 Is Nothing Then
                MessageBox.Show("No hay registros a seleccionar. No se llevó a cabo el Proceso.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            'Indica que se esta procesando la solicitud
            Cursor = Cursors.WaitCursor


            'Se Itera con todas los Cheques/Docs. que se obtuvieron.
            If TempGridCheckMarksSelection IsNot Nothing AndAlso TempGridCheckMarksSelection.SelectedCount > 0 Then

                ' Preguntar si desea guardar los Documentos seleccionados.
                If MessageBox.Show("Se guardarán los Documentos Seleccionados, en el Periodo elegido para el Reporte de DIOT. ¿Desea continuar?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then

                    ' These conversions rely on the Validating checks. If a box was never visited,
                    ' its checks have not run, and an empty or bad value makes CInt throw into the
                    ' Catch below.
                    MesDIOT = CInt(MesTextBox.Text)
                    AnioDIOT = CInt(AnioTextBox.Text)

                    ' i is a position within the ticked set, not a grid row handle.
                    For i As Int32 = 0 To TempGridCheckMarksSelection.SelectedCount - 1

                        ' A value in Num_Doc that is not an integer makes CInt throw and ends the
                        ' loop. Documents already updated in earlier passes stay marked.
                        Dim num_doc As String = CStr(TryCast(TempGridCheckMarksSelection.GetSelectedRow(i), DataRowView)("Num_Doc"))

                        ImprimeContabilizaChequeBAL.Cheque_ReportadoDIOT(CInt(num_doc), MesDIOT, AnioDIOT)

                    Next

                    MessageBox.Show("Proceso terminado con éxito.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    ' Limpiamos estructuras y campos.
                    dt_00PT18 = Nothing
                    GridControl.DataSource = dt_00PT18
                    TempGridCheckMarksSelection.ClearSelection()

                    ChequeraTextBox.Text = ""

                Else

                    MessageBox.Show("No se llevó a cabo el Proceso.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

                End If
            Else
                MessageBox.Show("No ha seleccionado ningún Documento.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            'Indica que se TERMINO de procesar la solicitud
            Cursor = Cursors.Default

        Catch ex As Exception
            MessageBox.Show("btnAceptar_ItemClick: " & ex.Message)
            ' The Default cursor on the normal path is skipped when an exception is thrown, so it
            ' is restored here too.
            Cursor = Cursors.Default
        End Try


    End Sub

    '------------------------------ Metodos para Ayuda en TextBox. ------------------------------ ' 
    Private Sub ChequeraTextBox_DoubleClick(sender As System.Object, e As System.EventArgs) Handles ChequeraTextBox.DoubleClick
        ' Mostrar Ayuda con Doble click
        Chequeras_Help(sender)
    End Sub
    ''' <summary>
    ''' The hint is shown only while the box has focus and is cleared again in the Leave handler.
    ''' </summary>
    Private Sub ChequeraTextBox_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles ChequeraTextBox.GotFocus
        ' Mostrar el siguiente mensaje en Consola.
        SetProgramMessage("<F4> Ayuda de Tipos de Documentos")
    End Sub
    Private Sub ChequeraTextBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles ChequeraTextBox.KeyDown
        ' Mostrar Modal de Ayuda con <F4>
        If e.KeyCode = Keys.F4 Then
            Chequeras_Help(sender)
        End If
    End Sub
    Private Sub ChequeraTextBox_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles ChequeraTextBox.Leave
        ' Limpiar mensaje en Consola.
        SetProgramMessage("")
    End Sub
    '------------------------------------------------------------------------------------------------------------------------------------------------------ '


    Private Sub Chequeras_Help(ByVal sender As Object)
        Try
            ' Mostrar mensaje en Consola.
            SetProgramMessage("Obteniendo la ayuda de Tipos de Documentos.")
            ' Returns the chosen row, or Nothing if no row was chosen, in which case the box is
            ' left as it was.
            Dim dr As DataRow = PROCNASA.Funciones.ayudaF4x_(New CLS_ChequerasBAL().GetSimpleHelpTable, "", "Ayuda de Tipos de Documentos", "CveCon20", "Cuenta Contable", "NomBan20", "Descripción", "NumCta20", "Descripción Larga", "", "")

            ' sender is late-bound, so callers must pass a control that has Text and Tag. Text
            ' gets the trimmed key and Tag the raw value.
            If dr IsNot Nothing Then
                ' Asignar la Chequera en el TextBox.
                sender.Text = dr("CveCon20").ToString.Trim
                sender.Tag = dr("CveCon20")

            End If

        Catch ex As Exception
            MessageBox.Show("Chequeras_Help: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' An empty box passes without loading anything. An unknown key clears the box and cancels,
    ''' which keeps focus here.
    ''' </summary>
    Private Sub ChequeraTextBox_Validating(ByVal sender As Object, ByVal e As CancelEventArgs) Handles ChequeraTextBox.Validating
        Dim ClaveChequera As String = ""

        If Not String.IsNullOrEmpty(ChequeraTextBox.Text) Then
            ClaveChequera = ChequeraTextBox.Text.ToString.Trim
            ' Buscar la Chequera en la Tabla "cheq_06".
            ChequeraInfo = ChequerasBAL.GetChequeraInfo(ClaveChequera)

            If ChequeraInfo Is Nothing Then
                MessageBox.Show("Tipo de Documentos no existe en el Catálogo, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ChequeraTextBox.Text = ""
                e.Cancel = True
                Return
            Else
                ' Obtiene todos los docs. de Contabilizados, y que no tienen fecha Reporte DIOT.
                ObtenerChequesDeChequera()
            End If
        End If

    End Sub

    Private Sub MesTextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MesTextBox.KeyPress
        ' Control keys pass through, so pasted text is not filtered here. That is why Validating
        ' still checks IsNumeric.
        If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsNumber(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub

    Private Sub MesTextBox_Validating(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MesTextBox.Validating

        ' Cancelling keeps focus in the box, so once entered, the user cannot leave it until it
        ' holds a valid month.
        If MesTextBox.Text.Trim = "" Then
            MessageBox.Show("Debe capturar Mes donde se guardarán los Cheques para Reportar en DIOT.")
            e.Cancel = True
            Exit Sub
        End If

        If IsNumeric(MesTextBox.Text) = False Then
            MessageBox.Show("Campo Mes no es númerico, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            e.Cancel = True
            Exit Sub
        End If

        ' The trimmed text is converted to a number for these comparisons, so "07" passes and "13"
        ' fails. IsNumeric above makes sure the conversion succeeds.
        If MesTextBox.Text.Trim < 1 Or MesTextBox.Text.Trim > 12 Then
            MessageBox.Show("Campo Mes fuera de rango, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            e.Cancel = True
        End If

    End Sub

    Private Sub AnioTextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles AnioTextBox.KeyPress
        If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsNumber(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub

    Private Sub AnioTextBox_Validating(ByVal sender As Object, ByVal e As CancelEventArgs) Handles AnioTextBox.Validating

        If AnioTextBox.Text.Trim = "" Then
            MessageBox.Show("Debe capturar Anio donde se guardarán los Cheques para Reportar en DIOT.")
            e.Cancel = True
            Exit Sub
        End If

        If IsNumeric(AnioTextBox.Text) = False Then
            MessageBox.Show("Campo Anio no es númerico, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            e.Cancel = True
            Exit Sub
        End If

        ' Only the length is checked: the string "4" is compared as the number 4, so "2024" passes
        ' and "24" fails. The value of the year is not range-checked.
        If AnioTextBox.Text.Trim.Length <> "4" Then
            MessageBox.Show("Campo Anio no es de 04 dígitos, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            e.Cancel = True
            Exit Sub
        End If

    End Sub
End Class
