''' <summary>
''' Hosts CtrL_PolizaApertura1 and forwards its two ribbon buttons to that control's Excel template
''' and Excel import routines, catching any exception in each handler and showing it in a message
''' box instead of letting it escape.
''' </summary>
Public Class frmPolizaApertura
    Private Sub frmPolizaApertura_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            FormNameBarStaticItem.Caption = Me.Name + "v#1"
        Catch ex As Exception
            ' A load failure is reported, and then the form is torn down rather than left open.
            MessageBox.Show("frmPolizaApertura_Load: " + ex.Message)
            Me.Dispose()
            Me.Close()
        End Try
    End Sub
    Private Sub btnFormatoExcel_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFormatoExcel.ItemClick
        Try
            CtrL_PolizaApertura1.FormatoExcel()
        Catch ex As Exception
            MessageBox.Show("btnFormatoExcel_ItemClick: " + ex.Message)
        End Try
    End Sub
    Private Sub btnExcelImportar_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnImportarExcel.ItemClick
        Try
            CtrL_PolizaApertura1.btnExcelImportar()
        Catch ex As Exception
            MessageBox.Show("btnProcess_ItemClick: " + ex.Message)
        End Try
    End Sub

End Class
