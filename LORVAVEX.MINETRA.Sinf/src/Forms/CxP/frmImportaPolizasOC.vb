' Loads accounting entry lines for a chosen year, month, UUID and project into a grid, flags rows
' that lack an account, totals debits against credits, and lets the user post them. Data loading
' and posting run on worker threads through Callback.RunMethod. Their progress comes back as
' events that CallBack_GralCallBack dispatches on the StepCustom string. The LOADGRIDCONTROL step
' fills dtPolizas, which both the totals and the posting button depend on. Load restores the grid
' layout and creates Callback before any background call, and closing saves the layout again.
Imports System.Threading
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports LORVAVEX.MINETRA.Sinf.Forms
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.WinForms.Common
Imports LORVAVEX.MINETRA.WinForms.Common.Classes
Imports LORVAVEX.EVRERA
Imports LORVAVEX.EVRERA.BackgroundTask
Imports LORVAVEX.EVRERA.Controls
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Namespace Forms.CxP
Public Class frmImportaPolizasOC

#Region " PROPIEDADES PRIVADAS "

    ''' <summary>
    ''' Created in Load; every background call and every FireEvent goes through this one instance,
    ''' so it must exist before any RunMethod.
    ''' </summary>
    Private Callback As CLS_BackgroundCallBack
    Private Splash As CTRL_LoadingSplash
    Private TempGridCheckMarksSelection As GridCheckBoxRowSelector

#End Region
#Region " Business and Datos "
    Private PartidasBAL As New CLS_PolizasPartidasBAL
    Private ImportaPolizaBAL As New CLS_ImportaPolizaBAL
    Private ConfigImportaPolizaInfo As New CLS_ConfigImportaPolizaInfo
    ''' <summary>
    ''' Stays Nothing until the first LOADGRIDCONTROL response; it is the same table bound to the
    ''' grid, so grid edits show up here.
    ''' </summary>
    Private dtPolizas As DataTable
#End Region
#Region " Propiedades Públicas "
    ''' <summary>
    ''' Set by the caller before the form is shown; Load reads them to pick the title and decide
    ''' whether to load data at once.
    ''' </summary>
    Public Property NewConexion As String
    Public Property UUID As String
    Public Property ProjectId As Integer
    Public Property ProjectKey As String
    Public Property FolioPoliza As Integer
    Public Property ModoContabilizar As Boolean
    Public Property SESSION_ID As Integer
#End Region
#Region " Form Event "
    'Cargar datos al Formulario 
    Private Sub frmImportaPolizasOC_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Cargar nombre de la forma en el label Static
        FormNameBarStaticItem.Caption = Me.Name
        'Cargar Configuracion del grid
        RestoreLayout()
        ' ModoContabilizar false with folio 0 is a read-only preview, true with folio 0 is posting
        ' mode, and false with a folio is viewing an existing entry; true with a folio keeps the
        ' default title.
        If Not ModoContabilizar And FolioPoliza = 0 Then
            BarButtonItemContabilizar.Enabled = False
            Me.Text = "Ver Pre-Poliza."
        Else
            If ModoContabilizar And FolioPoliza = 0 Then
                Me.Text = "Contabilizar."
            Else
                If Not ModoContabilizar And FolioPoliza > 0 Then
                    Me.Text = "Ver Poliza."
                End If
            End If
        End If
        Me.Callback = New CLS_BackgroundCallBack
        AddHandler Me.Callback.GralCallBack, AddressOf CallBack_GralCallBack
        Me.Splash = New CTRL_LoadingSplash(Me, CTRL_LoadingSplash.eLoadingType.Spinners, DevExpress.Utils.HorzAlignment.Default)

        ' Defaults the year filter to the current year, which LoadDataSource reads back.
        Me.AnioSpinEdit.Text = Now.Year

        ' Auto-loads only with a non-empty UUID, a positive project and no folio, or whenever a
        ' folio exists; otherwise the grid stays empty until Buscar is pressed.
        If Not String.IsNullOrEmpty(Me.UUID) And Me.ProjectId > 0 And Me.FolioPoliza = 0 Then
            Me.Callback.RunMethod(New Thread(Sub() LoadDataSource()))
            TextEditUUID.Text = Me.UUID
        Else
            If Me.FolioPoliza > 0 Then
                Me.Callback.RunMethod(New Thread(Sub() LoadDataSource()))
                TextEditUUID.Text = Me.UUID
                ' An existing folio is already posted, so posting is disabled even when
                ' ModoContabilizar is true.
                BarButtonItemContabilizar.Enabled = False
            End If
        End If
    End Sub
#End Region
#Region " Barra de Herramientas "
    Private Sub BarButtonItemContabilizar_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItemContabilizar.ItemClick
        Try
            Dim dr() As DataRow
            ' Nothing has been loaded yet, so there is nothing to post.
            If dtPolizas Is Nothing Then Exit Sub
            ' A CUENTA of '0' marks a row without an account; any such row blocks posting, e.g.
            ' three rows report "3 registros".
            dr = dtPolizas.Select("CUENTA='0'")
            If Not dr.Length > 0 Then
                If MessageBox.Show("Contabilizar la factura seleccionada. ¿Desea continuar?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                    ' Disabled before the thread starts so a second click cannot launch another
                    ' posting; nothing in this form enables it again.
                    BarButtonItemContabilizar.Enabled = False
                    Me.Callback.RunMethod(New Thread(Sub() Me.GenerarPoliza(Me.Callback, dtPolizas, ProjectId, ProjectKey)))
                Else
                    MessageBox.Show("Contabilidad cancelado", "Contabilizar.")
                End If
            Else
                MessageBox.Show("No se puede contabilizar " & vbNewLine & "se encontaron " & dr.Length & " registros sin cuenta contable.", "Contabilizar.")
            End If

        Catch ex As Exception
            Throw New Exception(String.Format("BarButtonItemContabilizar_ItemClick:  {0}", ex.Message))
        End Try
    End Sub
#End Region
#Region " Botones / Botones de Barra / Toolbar / StatusBar / CheckedList Controls"
    Private Sub SimpleButtonBuscar_Click(sender As Object, e As EventArgs) Handles SimpleButtonBuscar.Click
        Try
            Me.Callback.RunMethod(New Thread(Sub() LoadDataSource()))
        Catch ex As Exception
            Throw New Exception(String.Format("SimpleButtonBuscar_Click: {0}", ex.Message))
        End Try
    End Sub
#End Region
#Region " Eventos Forma  "
    Private Sub frmImportaPolizasOC_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        'Guardar configuracion del grid
        SaveLayout()
    End Sub
#End Region
#Region " CallBacks "

    'Evento que recibe todos los callback de los métodos pasados como parámetro     
    Private Sub CallBack_GralCallBack(ByVal sender As Object, ByVal e As CLS_BackgroundResponse)
        Try
            Select Case e.Response.StepCustom
                Case "LOAD"
                    Me.Cursor = Cursors.WaitCursor
                    bEnableEvents = True
                Case "SHOWSPLASH"
                    If Not Me.Splash.Visible Then Me.Splash.Show()
                    Me.Splash.SetCaption(e.Response.MssgGral)
                    Me.Splash.SetDescription(e.Response.MssgDet)
                Case "ERROR" ' Error
                    If Me.Splash.Visible Then Me.Splash.Hide()
                    Me.Cursor = Cursors.Default
                    bEnableEvents = False
                    MessageBox.Show(e.Response.MssgError, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Case "FINISHED"
                    If Me.Splash.Visible Then Me.Splash.Hide()
                    Me.Cursor = Cursors.Default
                    bEnableEvents = False
                    If Not String.IsNullOrEmpty(e.Response.MssgGral) Then
                        ' The summary message is shown only when the worker supplied a caption in
                        ' MssgGral.
                        MessageBox.Show(e.Response.MssgDet, e.Response.MssgGral, MessageBoxButtons.OK)
                    End If

                Case "LOADGRIDCONTROL"
                    ' The grid and dtPolizas share one table, and dtPolizas must be assigned
                    ' before CalcularDiferencia, which reads the field.
                    GridControlPolizas.DataSource = e.Response.TableValue
                    Me.dtPolizas = e.Response.TableValue
                    GridControlPolizas.RefreshDataSource()
                    GridViewPolizas.BestFitColumns()
                    ValidateCtaContable(e.Response.TableValue)
                    CalcularDiferencia()
                Case "CXPPOLIZA"
                    ' Stores the folio returned by posting so later loads pass it to
                    ' LoadDataSource.
                    FolioPoliza = e.Response.IntValue
                    TextEditcxpFolioPoliza.Text = e.Response.IntValue
                Case "CIERRE"
                    ' Shows the text returned for the CIERRE step in a modal dialog.
                    Dim frm As New frmCierreValidacResult
                    frm.msjeValidacion = e.Response.StrValue
                    frm.ShowDialog()
                Case Else

            End Select
        Catch ex As Exception
            MessageBox.Show(String.Format("CallBack_GralCallBack: {0}", ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region
#Region " CRUD Actions "

    ''' <summary>
    ''' Runs on a worker thread; results reach the grid only through the LOADGRIDCONTROL callback
    ''' fired inside the business layer.
    ''' </summary>
    Private Sub LoadDataSource()
        Try
            Dim xAnio As Integer = Me.AnioSpinEdit.EditValue
            Dim xMes As String = Me.MesComboBoxEdit.SelectedItem.ToString
            ' The month is the 1-based position of the selected item, so the third entry gives 3;
            ' with no selection, ToString on Nothing throws and is reported as ERROR.
            Dim xMesIndex As Integer = Me.MesComboBoxEdit.Properties.Items.IndexOf(xMes) + 1
            PartidasBAL.LoadDataSource(Me.Callback, xAnio, xMesIndex, Me.UUID, Me.ProjectId, Me.ProjectKey, FolioPoliza)
        Catch ex As Exception
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "ERROR", .MssgError = String.Format("LoadDataSource: {0}", ex.Message)})
        Finally
            ' FINISHED is fired even after ERROR, so the splash is hidden and the cursor restored
            ' in every case.
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "FINISHED"})
        End Try
    End Sub

    ''' <summary>
    ''' Takes its inputs as arguments captured by the thread lambda, but reports errors through the
    ''' form's own Callback field.
    ''' </summary>
    Private Sub GenerarPoliza(ByVal Callback1 As CLS_BackgroundCallBack, ByVal dtPolizas1 As DataTable, ByVal ProjectId1 As Integer, ByVal ProjectKey1 As String)
        Try
            Dim oPartidasBAL As New CLS_PolizasPartidasBAL
            oPartidasBAL.GenerarPoliza(Callback1, dtPolizas1, ProjectId1, ProjectKey1, SESSION_ID)
        Catch ex As Exception
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "ERROR", .MssgError = String.Format("GenerarPoliza: {0}", ex.Message)})
        Finally
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "FINISHED"})
        End Try
    End Sub
#End Region
#Region " Layout "
    Private Sub SaveLayout()
        ' Save and restore both derive the layout key from the form name, so they read and write
        ' the same stored layout.
        Dim LayoutName As String = CLS_xtraGridControl.GetLayoutName(Me.Name, Nothing)
        Dim gLayout As New CLS_xtraGridControl
        gLayout.SaveDevexpressLayout(LayoutName, Me.GridViewPolizas)
    End Sub

    Private Sub RestoreLayout()
        Dim LayoutName As String = CLS_xtraGridControl.GetLayoutName(Me.Name, Nothing)
        Dim gLayout As New CLS_xtraGridControl
        gLayout.RestoreDevexpressLayout(LayoutName, Me.GridViewPolizas)
    End Sub
#End Region
#Region " Funciones Internas "

    ''' <summary>
    ''' Shows the warning label with the count of rows whose CUENTA is '0', or hides it when there
    ''' are none.
    ''' </summary>
    Private Sub ValidateCtaContable(ByVal Dt_tmp As DataTable)
        Dim dr() As DataRow
        dr = Dt_tmp.Select("CUENTA='0'")

        If dr.Length > 0 Then
            Me.LayoutControlItemMensaje.Visibility = DevExpress.XtraLayout.Utils.LayoutVisibility.Always
            Me.LabelControlMensaje.Text = String.Format("Se encontaron {0} registros sin cuenta contable.", dr.Length)
        Else
            Me.LayoutControlItemMensaje.Visibility = DevExpress.XtraLayout.Utils.LayoutVisibility.Never
        End If

    End Sub


    ''' <summary>
    ''' Sums CARGOS and CREDITOS over all rows and shows debits minus credits; e.g. debits 100 and
    ''' 50 with credit 120 give 150, 120 and 30.
    ''' </summary>
    Private Sub CalcularDiferencia()
        Dim Cargo As Decimal = 0
        Dim Credito As Decimal = 0
        Dim diferencia As Decimal = 0
        For Each drt As DataRow In dtPolizas.Rows
            ' DBNull and empty cells convert to an empty string and are skipped; non-numeric text
            ' fails the implicit Decimal conversion and the callback handler's catch reports it.
            If Not String.IsNullOrEmpty(drt("CREDITOS").ToString) Then
                Credito = Decimal.Add(Credito, drt("CREDITOS").ToString)
            End If
            If Not String.IsNullOrEmpty(drt("CARGOS").ToString) Then
                Cargo = Decimal.Add(Cargo, drt("CARGOS").ToString)
            End If
        Next
        diferencia = Decimal.Subtract(Cargo, Credito)
        Me.SpinEditCredito.Value = Credito
        Me.SpinEditCargo.Value = Cargo
        Me.SpinEditDiferencia.Value = diferencia
    End Sub

#End Region
End Class
End Namespace
