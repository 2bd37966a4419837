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
    ''' <summary>The CFDIs a list shows: pending to send (CCA) the unsent ones, cancelled (CCC) the cancelled ones.</summary>
    Private Shared ReadOnly Filters As New Dictionary(Of String, String) From {{"xFEC510010", "(IsSent IS NULL OR IsSent = 0)"}, {"xFEC550010", "IsCancelled = 1"}}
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
        If Filters.ContainsKey(Name) Then Filter = Filters(Name)
        MyBase.OnLoad(e)
    End Sub
End Class

Public Class xFEC220012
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

    Protected Overrides Sub OnLoad(e As EventArgs)
        ' The client's invoices: this month's CFDIs whose receiver is RFCClient (the book screen's filter takes no parameters,
        ' so the RFC is looked up by parameter and the filter names the documents found).
        Dim table = New CLS_Book().GetBook("eFact_Cfds" & Today.ToString("yyyyMM"))?.HeaderTableName
        Dim docs = If(table Is Nothing, New DataTable(), New CoreFoundation.CLS_BaseDataObject().ExecuteDatatable("SELECT NUM_DOC FROM [" & table & "] WHERE ReceptorRfc = @r", {"@r"}, {RFCClient}))
        Filter = "NUM_DOC IN (" & String.Join(",", docs.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r(0))).Concat({Integer.MinValue})) & ")"
        MyBase.OnLoad(e)
    End Sub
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

''' <summary>New certificate (CSD): its .cer and .key files and the key's password. Serial number and validity come from the
''' certificate; the key is kept as the RSA key file its readers restore (KeyConfigFile, with the certificate's expiry).</summary>
Public Class xFEC230011
    Inherits xFECDialog
    Private ReadOnly m_Cer As New TextBox, m_Key As New TextBox, m_Password As New TextBox With {.UseSystemPasswordChar = True}

    Public Sub New()
        MyBase.New("xFEC230011", "Certificado de sello digital")
        ClientSize = New Size(480, 300)
        AddRow("Certificado (.cer)", Picker(m_Cer, "Certificado (*.cer)|*.cer"))
        AddRow("Llave privada (.key)", Picker(m_Key, "Llave privada (*.key)|*.key"))
        AddRow("Contraseña de la llave", m_Password)
    End Sub

    ''' <summary>The file's box with a button that picks the file.</summary>
    Private Shared Function Picker(ByVal box As TextBox, ByVal filter As String) As Control
        Dim pick As New Button With {.Text = "...", .Dock = DockStyle.Right, .Width = 40}
        AddHandler pick.Click, Sub()
                                   Using d As New OpenFileDialog With {.Filter = filter}
                                       If d.ShowDialog() = DialogResult.OK Then box.Text = d.FileName
                                   End Using
                               End Sub
        box.Dock = DockStyle.Fill
        Dim p As New Panel With {.Height = box.Height}
        p.Controls.AddRange({box, pick})
        Return p
    End Function

    Protected Overrides Function Accept() As Boolean
        Try
            Dim cer = IO.File.ReadAllBytes(m_Cer.Text), key = IO.File.ReadAllBytes(m_Key.Text), keyFile = IO.Path.GetTempFileName()
            Dim x509 As New Security.Cryptography.X509Certificates.X509Certificate2(cer)
            Using rsa = PrivateKey(key, m_Password.Text)
                IO.File.WriteAllText(keyFile, rsa.ToXmlString(True).Replace("</RSAKeyValue>", "<NotAfter>" & x509.NotAfter.ToString("s") & "</NotAfter></RSAKeyValue>"))
                ' The SAT's certificate number is the serial number read as text.
                Call New CLS_CertificadoDAO().Insert(New CLS_CertificadoInfo With {.SerialNumber = System.Text.Encoding.ASCII.GetString(Enumerable.Reverse(x509.GetSerialNumber()).ToArray()),
                    .ValidFrom = x509.NotBefore, .ValidTo = x509.NotAfter, .Active = True, .Data = Convert.ToBase64String(cer), .Password = m_Password.Text,
                    .PrivateKeyLength = rsa.KeySize, .ResultKeyFile = keyFile, .CetificateFileBytes = cer, .KeyFileBytes = key})
            End Using
            IO.File.Delete(keyFile)
            Return True
        Catch ex As Exception
            MessageBox.Show("xFEC230011: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>The RSA key of a SAT .key file: PKCS#8 encrypted with PBES2 (PBKDF2 with HMAC-SHA1, Triple DES in CBC).</summary>
    Private Shared Function PrivateKey(ByVal key As Byte(), ByVal password As String) As Security.Cryptography.RSACryptoServiceProvider
        Dim info = Der(Der(key)(0))                 ' algorithm, encrypted data
        Dim pbes2 = Der(Der(info(0))(1))            ' key derivation, encryption scheme
        Dim kdf = Der(Der(pbes2(0))(1))             ' salt, iteration count
        Dim plain As Byte()
        Using kdfBytes As New Security.Cryptography.Rfc2898DeriveBytes(password, kdf(0), kdf(1).Aggregate(0, Function(a, b) a * 256 + b)), des = Security.Cryptography.TripleDES.Create()
            plain = des.CreateDecryptor(kdfBytes.GetBytes(24), Der(pbes2(1))(1)).TransformFinalBlock(info(1), 0, info(1).Length)
        End Using
        ' PrivateKeyInfo's RSAPrivateKey: version, modulus, exponent, d, p, q, dp, dq, inverse q (leading zeros dropped, then padded to size).
        Dim n = Der(Der(Der(Der(plain)(0))(2))(0)).Select(Function(x) x.SkipWhile(Function(b) b = 0).ToArray()).ToList()
        Dim size = n(1).Length, half = (size + 1) \ 2
        Dim fit = Function(x As Byte(), l As Integer) New Byte(l - x.Length - 1) {}.Concat(x).ToArray()
        Dim rsa As New Security.Cryptography.RSACryptoServiceProvider
        rsa.ImportParameters(New Security.Cryptography.RSAParameters With {.Modulus = n(1), .Exponent = n(2), .D = fit(n(3), size), .P = fit(n(4), half),
                             .Q = fit(n(5), half), .DP = fit(n(6), half), .DQ = fit(n(7), half), .InverseQ = fit(n(8), half)})
        Return rsa
    End Function

    ''' <summary>The contents of each DER element of the bytes.</summary>
    Private Shared Function Der(ByVal b As Byte()) As List(Of Byte())
        Dim l As New List(Of Byte()), p As Integer = 0
        While p < b.Length
            Dim n As Integer = b(p + 1) : p += 2
            If n > 127 Then
                Dim k = n - 128 : n = 0
                For i = 1 To k : n = n * 256 + b(p) : p += 1 : Next
            End If
            l.Add(b.Skip(p).Take(n).ToArray()) : p += n
        End While
        Return l
    End Function
End Class

''' <summary>New folio series: saved with its operation book (eFact_S&lt;serie&gt;09), which new operations (CA) open.</summary>
Public Class xFEC240011
    Inherits xFECDialog
    Private ReadOnly m_Serie As New TextBox, m_Tipo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "Descripcion", .ValueMember = "Id"}
    Private ReadOnly m_First As New NumericUpDown With {.Minimum = 1, .Maximum = Integer.MaxValue}, m_Last As New NumericUpDown With {.Minimum = 1, .Maximum = Integer.MaxValue}

    Public Sub New()
        Me.New("xFEC240011")
    End Sub
    Protected Sub New(ByVal formName As String)
        MyBase.New(formName, "Serie de folios")
        ClientSize = New Size(480, 330)
        AddRow("Serie", m_Serie) : AddRow("Tipo de comprobante", m_Tipo) : AddRow("Folio inicial", m_First) : AddRow("Folio final", m_Last)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        m_Tipo.DataSource = New CLS_TipoComprobanteDAO().GetTiposComprobante()
    End Sub

    Protected Overrides Function Accept() As Boolean
        Try
            Call New CLS_SerieBAL().Save(New CLS_SerieInfo With {.Serie = m_Serie.Text.Trim(), .OperationType = CInt(If(m_Tipo.SelectedValue, 0)),
                .Rfc = If(New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL().GetCompaniaInfo()?.Rfc, ""),
                .FirstFolio = CInt(m_First.Value), .LastFolio = CInt(m_Last.Value), .NextFolio = CInt(m_First.Value)}, True)
            Return True
        Catch ex As Exception
            MessageBox.Show(Name & ": " & ex.Message)
            Return False
        End Try
    End Function
End Class
Public Class xFEC240012
    Inherits xFEC240011
    Public Sub New()
        MyBase.New("xFEC240012")
    End Sub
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
