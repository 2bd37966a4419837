' Shows a DataTable in a DevExpress grid and offers ribbon actions to close, preview, toggle the
' find panel, and export. Both export buttons ask for a path and pass it to ExportToExceltoPdf,
' which adjusts the view's print options, chooses an exporter from the file extension, then opens
' the result. Callers must fill the grid through SetDataSource.
Imports DevExpress.XtraBars
Imports DevExpress.XtraPrinting
Imports DevExpress.Utils
Imports System.IO
Imports System.Environment


Public Class xSIM110010

    Private Sub xSIM110010_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            FormNameBarStaticItem.Caption = Me.Name
        Catch ex As Exception
            MessageBox.Show("xSIM110010_Load: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Binds the table directly as the grid's source, replacing any earlier one.
    ''' </summary>
    Public Sub SetDataSource(ByVal dt As DataTable)
        Me.GridControl.DataSource = dt
    End Sub

#Region "RibbonBarButtonItem"

    ''' <summary>
    ''' Only closes the form; nothing is written here.
    ''' </summary>
    Private Sub SaveBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles SaveBarButtonItem.ItemClick
        Me.Close()
    End Sub

    Private Sub VistaPreviaBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles VistaPreviaBarButtonItem.ItemClick
        Me.GridControl.ShowPrintPreview()
    End Sub

    Private Sub BuscarBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BuscarBarButtonItem.ItemClick
        ' Toggles the find panel by flipping AlwaysVisible against its current visibility.
        If Me.GridView.IsFindPanelVisible Then
            Me.GridView.OptionsFind.AlwaysVisible = False
        Else
            Me.GridView.OptionsFind.AlwaysVisible = True
        End If
    End Sub

    Private Sub ExportarExcelBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ExportarExcelBarButtonItem.ItemClick
        Using oSFD As New SaveFileDialog
            oSFD.Filter = "Exel (2010) (.xlsx)|*.xlsx"
            ' Any dialog result other than Cancel proceeds to export.
            If oSFD.ShowDialog <> DialogResult.Cancel Then
                ExportToExceltoPdf(oSFD.FileName, Me.GridView, Me.GridControl, True)
            End If
        End Using
    End Sub

    Private Sub ExportarPDFBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ExportarPDFBarButtonItem.ItemClick
        Using oSFD As New SaveFileDialog
            oSFD.Filter = "PDF (.pdf)|*.pdf"
            If oSFD.ShowDialog <> DialogResult.Cancel Then
                ' Uses the same helper; the ".pdf" extension from the filter selects the PDF
                ' branch.
                ExportToExceltoPdf(oSFD.FileName, Me.GridView, Me.GridControl, True)
            End If
        End Using
    End Sub

#End Region

#Region "Funciones Generales"

    Private Sub ExportToExceltoPdf(FileName As String, DataView As DevExpress.XtraGrid.Views.Grid.GridView, GridC As DevExpress.XtraGrid.GridControl, AutoSize As Boolean)
        ' Extension keeps the dot, e.g. "report.xlsx" gives ".xlsx"; the Select Case compares it
        ' exactly, so ".PDF" matches no branch and nothing is exported.
        Dim FileExtension As String = (New FileInfo(FileName)).Extension
        ' These settings stay on the view, so they also shape any later print preview.
        DataView.OptionsPrint.PrintFooter = False
        DataView.OptionsPrint.UsePrintStyles = False
        DataView.OptionsPrint.AutoWidth = AutoSize
        DataView.OptionsPrint.ExpandAllDetails = True
        DataView.OptionsPrint.ExpandAllGroups = True
        DataView.OptionsBehavior.AutoPopulateColumns = True
        DataView.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Flat
        DataView.BestFitColumns()
        ' Text mode writes cells as their displayed text; only the xlsx branch uses these options.
        Dim options As XlsxExportOptions = New XlsxExportOptions(TextExportMode.Text)
        options.ExportMode = XlsxExportMode.SingleFile

        Select Case FileExtension
            Case ".xls" : GridC.ExportToXls(FileName)
            Case ".xlsx" : GridC.ExportToXlsx(FileName, options)
            Case ".pdf" : GridC.ExportToPdf(FileName)
        End Select

        ' The file's existence is the only success check after export.
        If System.IO.File.Exists(FileName) Then
            Try
                ' Opens the file with the program the system associates with its extension.
                Process.Start(FileName)
            Catch
                MessageBox.Show("El archivo no se pudo abrir." + Environment.NewLine + Environment.NewLine + "Path: " + FileName, "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Else
            MessageBox.Show("El archivo no se pudo guardar." + Environment.NewLine + Environment.NewLine + "Path: " + FileName, "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' Reached only when the file exists.
        MessageBox.Show("Exportación Terminada", "Exportación", MessageBoxButtons.OK)
    End Sub

#End Region

End Class
