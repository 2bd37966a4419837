' frmChequesEmision02's designer only declares its controls; this builds them (positions and captions as in
' frmChequesEmision03.designer.vb, the other version of the form) plus 02's own posting-date panel, and joins Load.
Imports System.Drawing

Partial Class frmChequesEmision02

    ''' <summary>
    ''' InitializeComponent runs before the Load handler is attached, so every control already
    ''' exists when the handler runs.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler Me.Load, AddressOf frmChequesEmisionLOAD
    End Sub

    ''' <summary>
    ''' Labels use bold Tahoma 8.25; title adds an underline, as used for the section headings.
    ''' </summary>
    Private Shared Function Lbl(text As String, x As Integer, y As Integer, Optional title As Boolean = False) As Label
        Return New Label With {.AutoSize = True, .Text = text, .Location = New Point(x, y),
            .Font = New Font("Tahoma", 8.25!, If(title, FontStyle.Bold Or FontStyle.Underline, FontStyle.Bold))}
    End Function

    ''' <summary>
    ''' Text boxes have a fixed height of 21; ro is used for display-only fields such as the
    ''' description boxes.
    ''' </summary>
    Private Shared Function Txt(x As Integer, y As Integer, w As Integer, Optional ro As Boolean = False) As TextBox
        Return New TextBox With {.Location = New Point(x, y), .Size = New Size(w, 21), .ReadOnly = ro}
    End Function

    ''' <summary>
    ''' Buttons sit at x=1 in the 43-wide side panels and are stacked by y.
    ''' </summary>
    Private Shared Function Btn(y As Integer, img As Image, Optional text As String = "") As Button
        Return New Button With {.Location = New Point(1, y), .Size = New Size(39, 34), .Image = img, .Text = text, .UseVisualStyleBackColor = True}
    End Function

    ''' <summary>
    ''' With index left at -1, VisibleIndex is not set; a non-empty fmt such as "c2" gives numeric
    ''' two-decimal currency display.
    ''' </summary>
    Private Shared Function Col(caption As String, field As String, Optional index As Integer = -1, Optional fmt As String = "") As DevExpress.XtraGrid.Columns.GridColumn
        Dim c As New DevExpress.XtraGrid.Columns.GridColumn With {.Caption = caption, .FieldName = field, .Name = field}
        If index >= 0 Then c.VisibleIndex = index
        If fmt <> "" Then c.DisplayFormat.FormatString = fmt : c.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
        Return c
    End Function

    Private Sub InitializeComponent()
        Dim Bar = Function(caption As String, id As Integer) New DevExpress.XtraBars.BarButtonItem With {.Caption = caption, .Id = id}
        btnGuardar = Bar("Guardar Documento Emitido (No Contabilizar)", 15)
        GuardaryContabilizarBarButtonItem = Bar("Guardar Documento Emitido (Contabilizar)", 16)
        PolizaBarButtonItem = Bar("Ver Pre-Póliza", 17)
        TransferenciaBarButtonItem = Bar("Transferencias SAT", 18)
        RibbonPageGroup1 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        RibbonPage1 = New DevExpress.XtraBars.Ribbon.RibbonPage With {.Text = "Opciones"}
        RibbonControl.Items.AddRange(New DevExpress.XtraBars.BarItem() {btnGuardar, GuardaryContabilizarBarButtonItem, PolizaBarButtonItem, TransferenciaBarButtonItem})
        For Each item In New DevExpress.XtraBars.BarItem() {btnGuardar, GuardaryContabilizarBarButtonItem, PolizaBarButtonItem, TransferenciaBarButtonItem}
            RibbonPageGroup1.ItemLinks.Add(item)
        Next
        RibbonPage1.Groups.Add(RibbonPageGroup1)
        RibbonControl.Pages.Add(RibbonPage1)

        ' Header
        Label12 = Lbl("Sección Encabezado :", 11, 0, True) : ChequeraLabel = Lbl("Tipo Documento :", 11, 23)
        Label1 = Lbl("Folio Pendientes :", 11, 44) : LabelPolizaNumCheque = Lbl("Póliza/ Núm. Cheq:", 11, 66)
        Label3 = Lbl("Cve. Busqueda :", 11, 90) : Label8 = Lbl("Referencia :", 11, 114)
        Label5 = Lbl("Leyenda :", 11, 140) : Label4 = Lbl("Monto Cheque :", 11, 164)
        ChequeraTextBox = Txt(122, 18, 146) : DescripTipoDoctoTextBox = Txt(274, 18, 371, True)
        FolioChequePrevioTextBox = Txt(122, 40, 146, True) : PolizaChequeTextBox = Txt(122, 63, 146)
        CveBusqueda1TextBox = Txt(122, 87, 146) : ReferenciaTextBox = Txt(122, 111, 523)
        LeyendaTextBox = Txt(122, 136, 523) : MontoChequeTextBox = Txt(122, 160, 146)
        chkImprimirLeyenda = New DevExpress.XtraEditors.CheckEdit With {.Location = New Point(651, 137), .Size = New Size(75, 19)}
        chkImprimirLeyenda.Properties.Caption = "Impresa"
        Panel1 = New Panel With {.BorderStyle = BorderStyle.FixedSingle, .Dock = DockStyle.Top, .Height = 190}
        Panel1.Controls.AddRange(New Control() {Label12, ChequeraLabel, Label1, LabelPolizaNumCheque, Label3, Label8, Label5, Label4,
            ChequeraTextBox, DescripTipoDoctoTextBox, FolioChequePrevioTextBox, PolizaChequeTextBox, CveBusqueda1TextBox,
            ReferenciaTextBox, LeyendaTextBox, MontoChequeTextBox, chkImprimirLeyenda})

        ' Detail entry
        Label13 = Lbl("Sección Detalle :", 11, 2, True) : Label7 = Lbl("Cuenta Benefic :", 11, 21)
        Label9 = Lbl("Factura a Pagar :", 11, 44) : Label11 = Lbl("Cantidad a Pagar :", 11, 67)
        Label6 = Lbl("IVA Acreeditable :", 11, 92) : ConceptoDetLabel = Lbl("Concepto:", 11, 115)
        Label14 = Lbl("Registros del Detalle :", 11, 165, True)
        Label10 = Lbl("Id Proveed :", 288, 21) : LabelRFCproveedor = Lbl("RFC Proveed :", 288, 48)
        SaldoPendienteLabel = Lbl("", 283, 70) : SaldoIVALabel = Lbl("", 283, 93)
        SaldoPendienteLabel.ForeColor = Color.Navy : SaldoIVALabel.ForeColor = Color.Navy
        CveCuentaTextBox = Txt(122, 17, 146) : IdProveedTextBox = Txt(378, 18, 35, True)
        DescripCuentaTextBox = Txt(419, 18, 226, True) : RFCProveedorTextBox = Txt(378, 44, 267)
        FacturaTextBox = Txt(122, 41, 146) : CantidadPagoTextBox = Txt(122, 64, 146)
        IVAacreeditableTextBox = Txt(122, 88, 146) : ConceptoDetTextBox = Txt(122, 112, 523)
        btnAceptt = Btn(3, My.Resources.Resources.add_24) : btnClear = Btn(37, My.Resources.Resources._new)
        btnRetenciones_ = Btn(74, Nothing, "Ret.") : btnRetenciones_.Visible = False
        Panel3 = New Panel With {.BorderStyle = BorderStyle.FixedSingle, .Dock = DockStyle.Right, .Width = 43}
        Panel3.Controls.AddRange(New Control() {btnAceptt, btnClear, btnRetenciones_})
        Panel2 = New Panel With {.BorderStyle = BorderStyle.FixedSingle, .Dock = DockStyle.Top, .Height = 182}
        Panel2.Controls.AddRange(New Control() {Label13, Label7, Label9, Label11, Label6, ConceptoDetLabel, Label14, Label10, LabelRFCproveedor,
            SaldoPendienteLabel, SaldoIVALabel, CveCuentaTextBox, IdProveedTextBox, DescripCuentaTextBox, RFCProveedorTextBox,
            FacturaTextBox, CantidadPagoTextBox, IVAacreeditableTextBox, ConceptoDetTextBox, Panel3})

        ' Detail grid
        GridControl = New DevExpress.XtraGrid.GridControl With {.Dock = DockStyle.Fill}
        GridView = New DevExpress.XtraGrid.Views.Grid.GridView With {.GroupPanelText = "Arrastre la columna por la que desea agrupar."}
        GridView.OptionsView.ShowFooter = True
        GridView.OptionsView.ShowGroupPanel = False
        GridColumn8 = Col("Num_Doc", "NUM_DOC") : GridColumn1 = Col("CuentaBenef.", "CveBen18", 0)
        GridColumn2 = Col("Descripción", "DesBen18", 1) : ConceptoDetGridColumn = Col("Concepto", "ConceptoDet", 2)
        GridColumn3 = Col("#Factura", "NumFactura", 3) : GridColumn4 = Col("$Cant.Pagar", "CantPagarProv", 4, "c2")
        GridColumn5 = Col("$IVAacreeditable", "IVAacreditable", 5, "c2")
        GridView.Columns.AddRange(New DevExpress.XtraGrid.Columns.GridColumn() {GridColumn8, GridColumn1, ConceptoDetGridColumn, GridColumn2, GridColumn3, GridColumn4, GridColumn5})
        GridControl.MainView = GridView
        btnEdit = Btn(3, My.Resources.Resources.draw_24) : btnDelete = Btn(37, My.Resources.Resources.close_24_hot)
        Panel5 = New Panel With {.BorderStyle = BorderStyle.FixedSingle, .Dock = DockStyle.Right, .Width = 43}
        Panel5.Controls.AddRange(New Control() {btnEdit, btnDelete})
        Panel4 = New Panel With {.BorderStyle = BorderStyle.FixedSingle, .Dock = DockStyle.Fill}
        Panel4.Controls.AddRange(New Control() {GridControl, Panel5})

        ' Posting date asked by "Guardar (Contabilizar)"
        FechaPolizaLabelControl = New DevExpress.XtraEditors.LabelControl With {.Text = "Fecha de Póliza :", .Location = New Point(12, 16)}
        FechaPolizaDateEdit = New DevExpress.XtraEditors.DateEdit With {.Location = New Point(110, 12), .Size = New Size(120, 21)}
        FechaPolizaDateEdit.EditValue = Today
        AceptaFechaPolizaSimpleButton = New DevExpress.XtraEditors.SimpleButton With {.Text = "Aceptar", .Location = New Point(40, 44), .Size = New Size(80, 25)}
        CancelaFechaPolizaSimpleButton = New DevExpress.XtraEditors.SimpleButton With {.Text = "Cancelar", .Location = New Point(130, 44), .Size = New Size(80, 25)}
        FechaPolizaPanelControl = New DevExpress.XtraEditors.PanelControl With {.Size = New Size(250, 80), .Location = New Point(267, 200), .Visible = False}
        FechaPolizaPanelControl.Controls.AddRange(New Control() {FechaPolizaLabelControl, FechaPolizaDateEdit, AceptaFechaPolizaSimpleButton, CancelaFechaPolizaSimpleButton})

        ClientPanel.Controls.AddRange(New Control() {FechaPolizaPanelControl, Panel4, Panel2, Panel1})
        ClientSize = New Size(785, 654)
        Name = "frmChequesEmision02"
        Text = "frmChequesEmision02"
    End Sub
End Class
