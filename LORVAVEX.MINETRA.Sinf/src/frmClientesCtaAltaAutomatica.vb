''' <summary>
''' Form that passes a selected major account (CtaMayorSeleccionada) and an account-creation type
''' (TipoDeAlta) to its embedded control and lets the user save, preview, export or search through
''' that control. A caller sets both properties before the form loads. The Load handler copies them
''' into the control and then calls LoadControl. Every toolbar handler simply forwards to the
''' control.
''' </summary>
Public Class frmClientesCtaAltaAutomatica

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Read only by the Load handler, so a value set after the form has loaded never reaches the
    ''' control.
    ''' </summary>
    Dim m_CtaMayorSeleccionada As String

    Public Property CtaMayorSeleccionada() As String
        Get
            Return m_CtaMayorSeleccionada
        End Get
        Set(ByVal value As String)
            m_CtaMayorSeleccionada = value
        End Set
    End Property

    Dim m_TipoDeAlta As String

    Public Property TipoDeAlta() As String
        Get
            Return m_TipoDeAlta
        End Get
        Set(ByVal value As String)
            m_TipoDeAlta = value
        End Set
    End Property

    Private Sub btnAceptar_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAceptar.ItemClick
        Try
            ' Any exception from Save is caught and shown as an information message instead of
            ' propagating.
            Me.CtrL_ClientesCtaAltaAutomatica1.Save()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub frmClientesCtaAltaAutomatica_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The load work runs only when bStart and bEnableEvents are both true, and both are
        ' cleared before it starts.
        If bStart Then
            bStart = False
            If bEnableEvents Then
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor
                FormNameBarStaticItem.Caption = Me.Name
                Try
                    With Me.CtrL_ClientesCtaAltaAutomatica1
                        ' Both values must be copied before LoadControl so the control loads with
                        ' them.
                        .CtaMayorSeleccionada = Me.m_CtaMayorSeleccionada
                        .TipoDeAlta = Me.m_TipoDeAlta
                        .LoadControl()
                    End With
                Catch ex As Exception
                    MessageBox.Show(ex.Message)
                Finally
                    ' This runs even when LoadControl throws.
                    Me.Cursor = Cursors.Default
                    SetProgramMessage("")
                End Try
            End If
        End If
    End Sub

    Private Sub PreviewBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles PreviewBarButtonItem.ItemClick
        ' Preview, export and search do no error handling of their own here.
        Me.CtrL_ClientesCtaAltaAutomatica1.Preview()
    End Sub

    Private Sub Export2ExcelBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles Export2ExcelBarButtonItem.ItemClick
        Me.CtrL_ClientesCtaAltaAutomatica1.Export2Excel()
    End Sub

    Private Sub SearcchBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles SearcchBarButtonItem.ItemClick
        Me.CtrL_ClientesCtaAltaAutomatica1.Search()
    End Sub
End Class
