''' <summary>
''' A form that hosts a single embedded control and passes its work to it. The caller sets
''' CtaMayorSeleccionada and TipoDeAlta before the form loads, and on the first Load those values
''' are copied into the control, which then loads itself. After that, the Aceptar, preview, Excel
''' export and search toolbar items each call the matching method on the control.
''' </summary>
Public Class frmClientesCtaAltaAutomatica_SOLBENO
    ''' <summary>
    ''' Only read during Load, so changing it after the form has loaded does not reach the embedded
    ''' control.
    ''' </summary>
    Private m_CtaMayorSeleccionada As String
    Private m_TipoDeAlta As String
    Property CtaMayorSeleccionada As String
        Get
            Return m_CtaMayorSeleccionada
        End Get
        Set(value As String)
            m_CtaMayorSeleccionada = value
        End Set
    End Property

    Property TipoDeAlta As String
        Get
            Return m_TipoDeAlta
        End Get
        Set(value As String)
            m_TipoDeAlta = value
        End Set
    End Property

    Private Sub btnAceptar_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAceptar.ItemClick
        Try
            ' A failed save is reported in an information message box, and the form stays open.
            CtrL_ClientesCtaAltaAutomatica1.Save_SOLBENO()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally

        End Try

    End Sub

    Private Sub frmClientesCtaAltaAutomatica_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Both flags must be True on entry, and both are cleared here, so the control is loaded at
        ' most once.
        If bStart Then
            bStart = False
            If bEnableEvents Then
                bEnableEvents = False
                Cursor = Cursors.WaitCursor
                FormNameBarStaticItem.Caption = Name
                Try
                    With CtrL_ClientesCtaAltaAutomatica1
                        ' Copied before LoadControl_SOLBENO so the load runs with the values the
                        ' caller set.
                        .CtaMayorSeleccionada = m_CtaMayorSeleccionada
                        .TipoDeAlta = m_TipoDeAlta
                        .LoadControl_SOLBENO()

                    End With
                Catch ex As Exception
                    MessageBox.Show(ex.Message)

                Finally
                    ' Runs whether or not loading threw, so the wait cursor is always reset.
                    Cursor = Cursors.Default
                    SetProgramMessage("")
                End Try


            End If
        End If

    End Sub

    Private Sub PreviewBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles PreviewBarButtonItem.ItemClick
        CtrL_ClientesCtaAltaAutomatica1.Preview()
    End Sub

    Private Sub Export2ExcelBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles Export2ExcelBarButtonItem.ItemClick
        CtrL_ClientesCtaAltaAutomatica1.Export2Excel()
    End Sub

    Private Sub SearcchBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles SearcchBarButtonItem.ItemClick
        CtrL_ClientesCtaAltaAutomatica1.Search()
    End Sub

End Class
