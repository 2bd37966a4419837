' Stand-ins for the eFacturas screens that CLS_Execute, xFEC580010 and Sinf open and that no copy holds: each in its
' plainest working form, a ribbon form over the book of what it shows (the framework's book screen) or a small dialog
' holding what its caller hands it and reads back.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer
Imports LORVAVEX.MINETRA.WinForms.eBook

''' <summary>The rows of the book each screen shows (found by name when the form loads).</summary>
Public MustInherit Class xFECBookScreen
    Inherits xEBC110014
    Private Shared ReadOnly BookNames As New Dictionary(Of String, String) From {
        {"xFEC220012", "eFact_EmailCfg"},
        {"xFEC230011", "eFact_Certificates"},
        {"xFEC240011", "eFact_Folios"},
        {"xFEC240012", "eFact_Folios"},
        {"xFEC260010", "eFact_FoliosControl"},
        {"xFEC790010", "eFact_FoliosControl"},
        {"xFEC530011", "eFact_PrintRules"},
        {"xFEC710010", "eFact_PrintRules"},
        {"xFEC700010", "eFact_Addendas"},
        {"xFEC670011", "eFact_GralConfig"},
        {"xFEC800010", "eFact_FacturasFijas"},
        {"xFEC810010", "eFact_FacturasFijas"},
        {"xFEC840010", "eFact_EmailCfg"},
        {"xFEC760010", "eProduct"},
        {"xFER130010", "eFact_Restricciones"},
        {"xFEC540011", "eFact_Cfds"},
        {"xFEC510010", "eFact_Cfds"},
        {"xFEC550010", "eFact_Cfds"},
        {"xFEC560010", "eFact_Cfds"},
        {"xFEC840011", "eFact_FacturasFijas"}, {"xFEC500110", "eFact_Cfds"}, {"xFEC570010", "eFact_Cfds"}}
    Public Property ViewOperation As String = ""
    Public Property ViewSeries As String = ""

    Protected Sub New()
        Name = Me.GetType().Name
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        If BookId = 0 Then
            Try
                ' The issued CFDIs are kept in a book per month (eFact_CfdsYYYYMM): these screens show this month's.
                BookId = New CLS_Book().GetId(If(BookNames(Name) = "eFact_Cfds", "eFact_Cfds" & Today.ToString("yyyyMM"), BookNames(Name)))
            Catch ex As Exception
                MessageBox.Show(String.Format("{0}: {1}", Name, ex.Message))
            End Try
        End If
        MyBase.OnLoad(e)
    End Sub
End Class

Public Class xFEC220012
    Inherits xFECBookScreen
End Class
Public Class xFEC230011
    Inherits xFECBookScreen
End Class
Public Class xFEC240011
    Inherits xFECBookScreen
End Class
Public Class xFEC240012
    Inherits xFECBookScreen
End Class
Public Class xFEC260010
    Inherits xFECBookScreen
End Class
Public Class xFEC790010
    Inherits xFECBookScreen
End Class
Public Class xFEC530011
    Inherits xFECBookScreen
End Class
Public Class xFEC710010
    Inherits xFECBookScreen
End Class
Public Class xFEC700010
    Inherits xFECBookScreen
End Class
Public Class xFEC670011
    Inherits xFECBookScreen
End Class
Public Class xFEC800010
    Inherits xFECBookScreen
End Class
Public Class xFEC810010
    Inherits xFECBookScreen
End Class
Public Class xFEC840010
    Inherits xFECBookScreen
End Class
Public Class xFEC760010
    Inherits xFECBookScreen
End Class
Public Class xFER130010
    Inherits xFECBookScreen
End Class
Public Class xFEC540011
    Inherits xFECBookScreen
End Class
Public Class xFEC510010
    Inherits xFECBookScreen
End Class
Public Class xFEC550010
    Inherits xFECBookScreen
End Class
Public Class xFEC560010
    Inherits xFECBookScreen
End Class
Public Class xFEC500110
    Inherits xFECBookScreen
    Public Property Pedido As Integer
End Class
Public Class xFEC570010
    Inherits xFECBookScreen
    Public Property RFCClient As String = ""
End Class
''' <summary>The payment document screen (CFDI Pago): the book document its caller names.</summary>
Public Class xFEC501011
    Inherits xEBC110014
End Class
Namespace Forms
    Public Class xFEC840011
        Inherits xFECBookScreen
    End Class
End Namespace

''' <summary>A small dialog: editors laid out in rows, Aceptar / Cancelar.</summary>
Public Class xFECDialog
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm
    Private ReadOnly m_Table As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .Padding = New Padding(12)}

    Public Sub New(ByVal formName As String, ByVal title As String)
        Name = formName : Text = title : ClientSize = New Size(480, 260)
        ClientPanel.Controls.Add(m_Table)
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36}
        Dim cancel As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel}
        Dim ok As New Button With {.Text = "Aceptar"}
        AddHandler ok.Click, Sub()
                                 If Accept() Then DialogResult = DialogResult.OK
                             End Sub
        buttons.Controls.AddRange({cancel, ok})
        ClientPanel.Controls.Add(buttons)
        CancelButton = cancel
    End Sub

    Protected Sub AddRow(ByVal caption As String, ByVal editor As Control)
        m_Table.Controls.Add(New Label With {.Text = caption, .AutoSize = True})
        editor.Width = 280
        m_Table.Controls.Add(editor)
    End Sub

    ''' <summary>Checks and takes the values; False keeps the dialog open.</summary>
    Protected Overridable Function Accept() As Boolean
        Return True
    End Function
End Class

''' <summary>New operation: the series to issue with; OperationBook is the book of the chosen series.</summary>
Public Class FC210010
    Inherits xFECDialog
    Public Property ViewOperation As String = ""
    Public Property ViewSeries As String = ""
    Public Property OperationBook As Integer
    Public ReadOnly cboSerie As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "Serie", .ValueMember = "Id"}

    Public Sub New()
        MyBase.New("FC210010", "Nueva operación")
        AddRow("Serie", cboSerie)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Try
            Dim series = New CLS_SerieBAL().GetSeries().Where(Function(s) s.Active AndAlso (ViewSeries = "" OrElse s.Serie = ViewSeries)).ToList()
            cboSerie.DataSource = series
        Catch ex As Exception
            MessageBox.Show("FC210010: " & ex.Message)
        End Try
    End Sub

    Protected Overrides Function Accept() As Boolean
        Dim serie = TryCast(cboSerie.SelectedItem, CLS_SerieInfo)
        If serie Is Nothing Then MessageBox.Show("Debe seleccionar una serie.") : Return False
        OperationBook = serie.BookId
        Return True
    End Function
End Class

''' <summary>Pre-invoice of a new invoice / credit note: the number of the pre-invoice to issue from.</summary>
Public Class xFEC590010
    Inherits xFECDialog
    Public Property OperationId As Integer
    Public Property SerieInfo As CLS_SerieInfo
    Public Property IdPrefactura As Double
    Private ReadOnly m_Id As New NumericUpDown With {.Maximum = Integer.MaxValue}

    Public Sub New()
        Me.New("xFEC590010", "Prefactura")
    End Sub
    Protected Sub New(ByVal formName As String, ByVal title As String)
        MyBase.New(formName, title)
        AddRow("Número de prefactura", m_Id)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        If SerieInfo IsNot Nothing Then Text &= " - serie " & SerieInfo.Serie
    End Sub

    Protected Overrides Function Accept() As Boolean
        IdPrefactura = CDbl(m_Id.Value)
        Return IdPrefactura > 0
    End Function
End Class

''' <summary>Invoice a transfer (traslado) is tied to.</summary>
Public Class xFEC590110
    Inherits xFEC590010
    Public Sub New()
        MyBase.New("xFEC590110", "Factura del traslado")
    End Sub
End Class

''' <summary>Shows a CFDI's XML.</summary>
Public Class xFEC750010
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm
    Public Sub New(ByVal comprobante As CLS_ComprobanteInfo)
        Name = "xFEC750010" : Text = "XML del comprobante"
        Dim content = If(comprobante?.CFDXML, "")
        Try
            content = XDocument.Parse(content).ToString()
        Catch
        End Try
        ClientPanel.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False,
                                                   .Dock = DockStyle.Fill, .Font = New Font(FontFamily.GenericMonospace, 9), .Text = content})
    End Sub
End Class
