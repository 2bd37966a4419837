' The user controls that Sinf's forms place, written from those forms.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks

''' <summary>Clients (C), products (P) or suppliers (PROV) without an account: the checked ones get a sub-account of
''' the chosen major account on Save.</summary>
Public Class CTRL_ClientesCtaAltaAutomatica
    Inherits UserControl
    ''' <summary>
    ''' TipoDeAlta is read by LoadControl, so it must be set before that call: "P" means products,
    ''' "PROV" means suppliers, and any other value means clients.
    ''' </summary>
    Public Property TipoDeAlta As String
    Public Property CtaMayorSeleccionada As String
    Public Property SaveButton As DevExpress.XtraBars.BarButtonItem
    Private ReadOnly Grid As New GridControl With {.Dock = DockStyle.Fill}
    Private ReadOnly View As New Views.Grid.GridView
    Private ReadOnly Mayor As New ComboBoxEdit With {.Dock = DockStyle.Top}
    Private Datos As CLS_BookDataset
    Private Libro() As String

    Public Sub New()
        ' The grid is added before the Top-docked combo, so the combo takes the top strip and the
        ' grid fills the rest.
        Grid.MainView = View
        Controls.Add(Grid)
        Controls.Add(Mayor)
    End Sub

    Public Sub LoadControl()
        Select Case TipoDeAlta
            ' Libro holds four entries: the book opened by CLS_BookDataset, then two columns that
            ' are read from each row and passed to AltaCuenta_Automatica (the first also labels
            ' rejections), then the type code passed along with them.
            Case "P" : Libro = {"eProduct", "Name", "Description", "P"}
            Case "PROV" : Libro = {"eSupplier", "NombreComercial", "RazonSocial", "PROV"}
            Case Else : Libro = {"eClient", "NombreComercial", "RazonSocial", "C"}
        End Select
        Mayor.Properties.Items.Clear()
        ' The major-account choices are the level-1 accounts, trimmed.
        For Each r As DataRow In New CLS_CuentaContableBAL().GetCuentasNivelX(1).Rows
            Mayor.Properties.Items.Add(r("CveCtaContable").ToString.Trim)
        Next
        If Not String.IsNullOrEmpty(CtaMayorSeleccionada) Then Mayor.Text = CtaMayorSeleccionada
        Search()
    End Sub

    Public Sub LoadControl_SOLBENO()
        LoadControl()
    End Sub

    Public Sub Search()
        ' Only documents with num_doc greater than 0 and no CveCtaContable are listed, so a record
        ' that gets an account drops out on the next Search.
        Datos = New CLS_BookDataset(Libro(0), "num_doc > 0 AND (CveCtaContable IS NULL OR CveCtaContable = '')")
        ' Alta is an extra Boolean column that holds the user's check marks; it is added only if
        ' the book lacks it.
        If Not Datos.HeaderTable.Columns.Contains("Alta") Then Datos.HeaderTable.Columns.Add("Alta", GetType(Boolean))
        Grid.DataSource = Datos.HeaderTable
        View.PopulateColumns()
    End Sub

    Public Sub Save()
        Save("")
    End Sub

    ''' <summary>SOLBENO: client accounts hang from 105.01.</summary>
    Public Sub Save_SOLBENO()
        Save("105.01")
    End Sub

    Private Sub Save(ByVal padre As String)
        If Datos Is Nothing Then Return
        ' Deleted rows and rows whose Alta is DBNull or False are ignored.
        Dim marcados = Datos.HeaderTable.Rows.Cast(Of DataRow).Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(r("Alta")) AndAlso CBool(r("Alta"))).ToList()
        If marcados.Count = 0 Then Return
        Dim bal As New CLS_CuentaContableBAL()
        ' An empty or null combo text is trimmed to "", and a lookup result of Nothing stops Save
        ' with an exception before any account is created.
        Dim mayorInfo = bal.GetCuentaInfo(If(Mayor.Text, "").Trim)
        If mayorInfo Is Nothing Then Throw New Exception("Elija la cuenta de mayor.")
        Dim rechazos As New List(Of String)
        For Each r In marcados
            ' Each checked document is loaded again by its num_doc into its own dataset before the
            ' account is created.
            Dim ds As New CLS_BookDataset(Libro(0), String.Format("num_doc = {0}", CInt(r("num_doc"))))
            Dim msg = bal.AltaCuenta_Automatica(ds, mayorInfo, CInt(r("num_doc")), r(Libro(1)).ToString, r(Libro(2)).ToString, Libro(3), padre)
            ' A Nothing result counts as a rejection.
            If msg Is Nothing Then rechazos.Add(String.Format("{0}: la cuenta no pudo ser dada de alta.", r(Libro(1))))
        Next
        ' With 5 checked and 2 rejected, the message reads "Cuentas dadas de alta: 3" followed by
        ' the two rejection lines.
        MessageBox.Show(String.Join(vbCrLf, rechazos.Prepend(String.Format("Cuentas dadas de alta: {0}", marcados.Count - rechazos.Count))), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' The search runs again so that records which now have accounts leave the grid.
        Search()
    End Sub

    Public Sub Preview()
        Grid.ShowPrintPreview()
    End Sub

    Public Sub Export2Excel()
        LORVAVEX.PROCNASA.BusinessLayer.CLS_Excel.ExportAndOpenExcelFile(Grid)
    End Sub
End Class

''' <summary>Opening entry import: an Excel file with #CuentaCliente, #Factura, Fecha Factura and Monto Factura,
''' handed to frmPolizaAperturaProcesar.</summary>
Public Class CTRL_PolizaApertura
    Inherits UserControl
    ''' <summary>
    ''' The field is WithEvents so that the Handles clause below can attach the button click.
    ''' </summary>
    Public WithEvents ImportacionXLSButtonEdit As New ButtonEdit With {.Dock = DockStyle.Top}

    Public Sub New()
        Controls.Add(ImportacionXLSButtonEdit)
        Controls.Add(New Label With {.Text = "Archivo de Excel con las facturas de la póliza de apertura:", .Dock = DockStyle.Top})
    End Sub

    Private Sub ImportacionXLSButtonEdit_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles ImportacionXLSButtonEdit.ButtonClick
        Using d As New OpenFileDialog With {.Filter = "Excel (*.xls;*.xlsx)|*.xls;*.xlsx"}
            If d.ShowDialog(Me) = DialogResult.OK Then ImportacionXLSButtonEdit.Text = d.FileName
        End Using
    End Sub

    Public Sub FormatoExcel()
        Call New SinfCore.BusinessLayer.CLS_ImportaPolizaAperturaBAL().AbreFormatoExcelPolizaApertura()
    End Sub

    Public Sub btnExcelImportar()
        ' With no file chosen, the dialog opens once; if the text is still empty afterwards, the
        ' method returns without importing.
        If String.IsNullOrEmpty(ImportacionXLSButtonEdit.Text) Then ImportacionXLSButtonEdit_ButtonClick(Nothing, Nothing)
        If String.IsNullOrEmpty(ImportacionXLSButtonEdit.Text) Then Return
        Dim ds = LORVAVEX.PROCNASA.BusinessLayer.CLS_Excel.GetExcelData(ImportacionXLSButtonEdit.Text)
        If ds Is Nothing OrElse ds.Tables.Count = 0 Then Throw New Exception("El archivo no tiene información.")
        Dim dt = ds.Tables(0)
        ' A Mensaje column is ensured on the first sheet's table before that table is handed to
        ' frmPolizaAperturaProcesar.
        If Not dt.Columns.Contains("Mensaje") Then dt.Columns.Add("Mensaje")
        Using frm As New frmPolizaAperturaProcesar With {.dtFacturasImportar = dt}
            frm.ShowDialog(Me)
        End Using
    End Sub
End Class

''' <summary>A waiting panel over a form: caption and description of the running step.</summary>
Public Class CTRL_LoadingSplash
    Public Enum eLoadingType
        Spinners
    End Enum
    ''' <summary>
    ''' The panel starts hidden and is shown only by Show.
    ''' </summary>
    Private ReadOnly Panel As New Panel With {.Size = New Size(320, 70), .BorderStyle = BorderStyle.FixedSingle, .Visible = False}
    Private ReadOnly Caption As New Label With {.Dock = DockStyle.Top, .Font = New Font(SystemFonts.DefaultFont, FontStyle.Bold)}
    Private ReadOnly Description As New Label With {.Dock = DockStyle.Fill}

    Public Sub New(ByVal owner As Control, ByVal type As eLoadingType, ByVal alignment As DevExpress.Utils.HorzAlignment)
        ' Description, docked Fill, is added before Caption, docked Top, so the caption takes the
        ' top strip and the description fills the rest.
        Panel.Controls.Add(Description)
        Panel.Controls.Add(Caption)
        owner.Controls.Add(Panel)
        ' The panel is centred once, at construction, and clamped at 0; an owner of 800 by 600
        ' places it at (240, 265), and later resizes do not move it.
        Panel.Location = New Point(Math.Max(0, (owner.ClientSize.Width - Panel.Width) \ 2), Math.Max(0, (owner.ClientSize.Height - Panel.Height) \ 2))
    End Sub

    Public ReadOnly Property Visible As Boolean
        Get
            Return Panel.Visible
        End Get
    End Property
    Public Sub Show()
        ' Refresh repaints the panel at once instead of waiting for the next paint message.
        Panel.Visible = True : Panel.BringToFront() : Panel.Refresh()
    End Sub
    Public Sub Hide()
        Panel.Visible = False
    End Sub
    Public Sub SetCaption(ByVal text As String)
        Caption.Text = text : Panel.Refresh()
    End Sub
    Public Sub SetDescription(ByVal text As String)
        Description.Text = text : Panel.Refresh()
    End Sub
End Class
