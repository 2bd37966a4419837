' Lists checks in a date range and lets the user cancel one check together with its poliza. Load
' reads the process month and year from project variables, restores the saved grid layout, and
' shows the cancel button only when Cancelar is True. The query button binds the result table to
' the grid. The cancel button validates the single checked row against the process month and year,
' then calls the business layer. Closing saves the grid layout under the same form-name key used
' at load.
Imports System.Windows

Imports DevExpress

Imports LORVAVEX.MINETRA.WinForms.Common
Imports LORVAVEX.MINETRA.WinForms.Common.Classes.CLS_xtraGridControl

Public Class frmChequesConsecutivoCancelac
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

#Region " Variables Privadas "
    ''' <summary>
    ''' One business-layer instance is shared by the query and both cancel calls.
    ''' </summary>
    Dim ImprimeContabilizaChequeBAL As New SinfCore.BusinessLayer.CLS_ImprimeContabilizChequeBAL
    ''' <summary>
    ''' Holds the last query result bound to the grid. It is reset to Nothing after a cancellation.
    ''' </summary>
    Dim dt_00PT18 As DataTable = Nothing
    ''' <summary>
    ''' Created on the first non-empty query, and only when Cancelar is True. Otherwise it stays
    ''' Nothing and the cancel handler reports that nothing is selected.
    ''' </summary>
    Dim TempGridCheckMarksSelection As WinForms.Common.GridCheckMarksSelection
    ''' <summary>
    ''' Program and section keys used to look up MesProceso and AnioProceso.
    ''' </summary>
    Private ProgramName As String = "Polizas"
    Private SectionName As String = "Polizas"
    ''' <summary>
    ''' Both stay 0 if loading the project variables fails.
    ''' </summary>
    Dim MesProceso As Integer = 0, AnioProceso As Integer = 0
#End Region

    Private m_Cancelar As Boolean

    ''' <summary>
    ''' Must be set before the form loads, because Load reads it to show or hide the cancel button.
    ''' </summary>
    Public Property Cancelar() As Boolean
        Get
            Return m_Cancelar
        End Get
        Set
            m_Cancelar = Value
        End Set
    End Property

#Region " Private Methods "

    Private Sub frmChequesConsecutivoCancelac_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        SetProgramMessage("Guardando los cambios en el layout...")
        With New WinForms.Common.Classes.CLS_xtraGridControl
            ' The form's Name is the key, matching RestoreDevexpressLayout in Load.
            .SaveDevexpressLayout(Name, GridView)
        End With
        SetProgramMessage("")
    End Sub

    Private Sub frmChequesConsecutivoCancelacLOAD(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            FormNameBarStaticItem.Caption = Text

            If Cancelar Then
                'Hacer Visible y Habilitar el Boton de Cancelar.
                btnCancelar.Enabled = True
                btnCancelar.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
            Else
                'Hacer Invisible y Deshabilitar el Boton de Cancelar.
                btnCancelar.Enabled = False
                btnCancelar.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            End If

            'Recuperacion del Mes y Anio del Proceso para este Programa.
            With New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ProjectVariableBAL
                ' CInt rounds the numeric value to the nearest integer rather than truncating it.
                MesProceso = CInt(.GetProjectVariable(ProgramName, SectionName, "MesProceso").NumeroValue)
                AnioProceso = CInt(.GetProjectVariable(ProgramName, SectionName, "AnioProceso").NumeroValue)
            End With

            SetProgramMessage("Cargando el layout de configuracion de columnas...")
            With New WinForms.Common.Classes.CLS_xtraGridControl
                .RestoreDevexpressLayout(Name, GridView)
            End With
            SetProgramMessage("")
        Catch exc As Exception
            MessageBox.Show("frmChequesConsecutivoCancelac_Load: " & exc.Message)
        End Try
    End Sub

    Private Sub btnConsultar_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnConsultar.ItemClick
        Cursor = Cursors.WaitCursor
        Try
            ' Only the date parts are compared, so times of day are ignored and equal dates are
            ' accepted.
            If FhaInicialDateTimePicker.Value.Date > FhaFinalDateTimePicker.Value.Date Then
                MessageBox.Show("Fecha Final debe ser mayor o igual a Fecha Inicial.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            dt_00PT18 = ImprimeContabilizaChequeBAL.GetChequesConsecutivo_Contabilizados_Cancelados(FhaInicialDateTimePicker.Value.Date, FhaFinalDateTimePicker.Value.Date)

            ' On an empty result the grid keeps whatever was bound before.
            If dt_00PT18 Is Nothing OrElse dt_00PT18.Rows.Count = 0 Then
                MessageBox.Show("No existen Cheques en ese rango de Fechas.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Built once and reused for later queries, since it stays attached to the same
            ' GridView.
            If TempGridCheckMarksSelection Is Nothing And Cancelar Then
                'Inicializa el manejo de Check en el Grid.
                TempGridCheckMarksSelection = New WinForms.Common.GridCheckMarksSelection(GridView)
            End If

            GridControl.DataSource = dt_00PT18

        Catch exc As Exception
            MessageBox.Show("btnAceptar_ItemClick: " & exc.Message)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnCancelar_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnCancelar.ItemClick
        Cursor = Cursors.WaitCursor
        Try
            ' A missing selection object and zero marked rows both end in the "nothing selected"
            ' message.
            If (Not TempGridCheckMarksSelection Is Nothing) AndAlso (TempGridCheckMarksSelection.SelectedCount > 0) Then
                ' Because more than one mark is rejected here, the loops below run exactly once.
                If TempGridCheckMarksSelection.SelectedCount > 1 Then
                    MessageBox.Show("Solo es posible seleccionar un Cheque a la vez, para Cancelarlo." & vbCrLf & "No se llevó a cabo el Proceso.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                For i = 0 To TempGridCheckMarksSelection.SelectedCount - 1
                    ' A row whose States18 column is "CANCE" is treated as already cancelled and
                    ' stops the process.
                    If CStr(TryCast(TempGridCheckMarksSelection.GetSelectedRow(i), DataRowView)("States18")) = "CANCE" Then
                        MessageBox.Show("El Cheque seleccionado ya está Cancelado." & vbCrLf & "No se llevó a cabo el Proceso.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub
                    End If
                Next

                If MessageBox.Show("Se Cancelará el Cheque Seleccionado, así como su Póliza. ¿Desea continuar?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                    Dim x_NumDoc As String, x_FolioPoliza As Long, FechaCheque As Date, Mes As Integer, Anio As Integer
                    For i = 0 To TempGridCheckMarksSelection.SelectedCount - 1
                        x_NumDoc = CStr(TryCast(TempGridCheckMarksSelection.GetSelectedRow(i), DataRowView)("Num_Doc"))
                        x_FolioPoliza = CLng(TryCast(TempGridCheckMarksSelection.GetSelectedRow(i), DataRowView)("FolioPoliza"))
                        ' The check's month and year are taken from FechaCheque and compared with
                        ' the process period.
                        FechaCheque = CDate(TryCast(TempGridCheckMarksSelection.GetSelectedRow(i), DataRowView)("FechaCheque"))
                        Mes = FechaCheque.Month
                        Anio = FechaCheque.Year
                        If Mes <> MesProceso Or Anio <> AnioProceso Then
                            MessageBox.Show("El Cheque seleccionado para Cancelar, pertenece a otro Mes y Anio," & vbCrLf & _
                                            "que el Mes Proceso y Anio Proceso del Sistema." & vbCrLf & _
                                            "(MesSistema = " & MesProceso & " y AnioSistema= " & AnioProceso & ").", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            ' Only checks after the process period may go ahead with confirmation.
                            ' For example, with process month 5 of year N, a check in month 6 of N
                            ' or month 1 of N+1 prompts to continue, while a check in month 4 of N
                            ' is refused.
                            If ((Mes > MesProceso And Anio >= AnioProceso) Or (Anio > AnioProceso)) Then 'Para perzonalizar mensaje.
                                'Preguntar si si desea practicar la Cancelación del Cheque en este Mes.
                                If MessageBox.Show("¿Desea continuar con la Cancelación del Cheque?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Information) <> Windows.Forms.DialogResult.Yes Then
                                    MessageBox.Show("Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    Exit Sub
                                End If
                            Else 'Mensaje Default.
                                MessageBox.Show("Proceso no llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                Exit Sub
                            End If
                        End If
                        ' AndAlso attempts the poliza cancellation only when the check
                        ' cancellation returns True. The success message needs both calls to
                        ' succeed, and no message appears if either returns False.
                        If ImprimeContabilizaChequeBAL.CancelaCheque(CInt(x_NumDoc)) AndAlso _
                            ImprimeContabilizaChequeBAL.CancelaPolizaDeCheques(x_FolioPoliza) Then
                            MessageBox.Show("El Cheque fué Cancelado con éxito.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    Next
                    ' The grid is emptied after the process, so the user must query again to see
                    ' the updated states. ClearSelection drops the stale check marks.
                    dt_00PT18 = Nothing
                    GridControl.DataSource = dt_00PT18
                    TempGridCheckMarksSelection.ClearSelection()
                Else
                    MessageBox.Show("No se llevó a cabo el Proceso.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Else
                MessageBox.Show("No ha seleccionado ningún Cheque, para Cancelar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch exc As Exception
            MessageBox.Show("btnCancelar_ItemClick: " & exc.Message)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

#End Region

End Class
