' The CFDI library's CFDI 3.3 generator (written from its callers): builds the XML from the entities, forms the
' cadena original, seals it with the CSD key (RSA-SHA256) and has a PAC (the stand-in in stubs/Pac) stamp it.
Imports System.Globalization
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports CFDLib.Entities
Imports CFDLib.Entities.Cfd33

Public Class CFD33
    ''' <summary>
    ''' NsCfdi is the namespace of every element ToXml builds except the payments complement, which
    ''' uses NsPago. The root declares the cfdi prefix for the first and the pago10 prefix for the
    ''' second.
    ''' </summary>
    Private Shared ReadOnly NsCfdi As XNamespace = "http://www.sat.gob.mx/cfd/3"
    Private Shared ReadOnly NsPago As XNamespace = "http://www.sat.gob.mx/Pagos"
    ''' <summary>
    ''' Decimals is instance state: GeneraFacturaEx overwrites it from the configuration and Format
    ''' reads it. A later call on the same instance with no configuration keeps the previous count.
    ''' </summary>
    Private Decimals As Integer = 2

    ''' <summary>Builds and seals the CFDI: XML written to xmlPath, the key is the RSA key file (XML form) of the certificate.</summary>
    Public Function GeneraFacturaEx(ByVal Certificado As CertificadoEntity, ByVal Folios As FoliosEntity, ByVal Comprobante As Comprobante, ByVal KeyFile As String,
                                    ByVal XmlPath As String, ByVal Configuracion As ConfiguracionEntity, ByVal Produccion As Boolean) As CfdEntity
        If Certificado Is Nothing OrElse String.IsNullOrEmpty(Certificado.Data) Then Throw New Exception("No hay certificado de sello digital activo.")
        ' A certificate whose ValidTo is Date.MinValue counts as having no end date, so only
        ' ValidFrom is checked. Otherwise a Fecha after ValidTo, even by one second, is rejected.
        If Comprobante.Fecha < Certificado.ValidFrom OrElse (Certificado.ValidTo > Date.MinValue AndAlso Comprobante.Fecha > Certificado.ValidTo) Then Throw New Exception("El certificado no está vigente en la fecha del comprobante.")
        ' This must run before ToXml, because Format reads Decimals while the attributes are
        ' written.
        If Configuracion IsNot Nothing Then Decimals = Configuracion.CantidadDecimalesEnCFD
        ' Writes the folio series into the caller's own Comprobante when it has none, so the
        ' caller sees the change after this returns.
        If String.IsNullOrEmpty(Comprobante.Serie) AndAlso Folios IsNot Nothing Then Comprobante.Serie = Folios.Serie
        Dim doc = ToXml(Comprobante)
        Dim root = doc.Root
        ' NoCertificado is set before the cadena original is formed, so it is part of the signed
        ' text. Sello and Certificado are added afterwards, and CadenaOriginal skips them.
        root.SetAttributeValue("NoCertificado", Certificado.SerialNumber)
        Dim cadena = CadenaOriginal(root)
        Dim sello As String = ""
        ' When the configuration has SellarComprobante set to False, no key is read and Sello is
        ' written as an empty attribute.
        If Configuracion Is Nothing OrElse Configuracion.SellarComprobante Then
            Using rsa As RSA = RSA.Create()
                rsa.FromXmlString(IO.File.ReadAllText(KeyFile))
                ' The signature covers the UTF-8 bytes of the cadena, hashed with SHA-256 and
                ' padded with PKCS #1 v1.5, then Base64-encoded.
                sello = Convert.ToBase64String(rsa.SignData(Encoding.UTF8.GetBytes(cadena), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))
            End Using
        End If
        root.SetAttributeValue("Sello", sello)
        root.SetAttributeValue("Certificado", Certificado.Data)
        Dim xml = Text(doc)
        ' Encoding.UTF8 makes File.WriteAllText write a byte order mark before the declaration. An
        ' empty XmlPath skips the file, and the XML is only returned.
        If Not String.IsNullOrEmpty(XmlPath) Then IO.File.WriteAllText(XmlPath, xml, Encoding.UTF8)
        Return New CfdEntity With {.Serie = If(Comprobante.Serie, ""), .Folio = Comprobante.Folio, .Fecha = Comprobante.Fecha, .NoCertificado = Certificado.SerialNumber,
            .Sello = sello, .CadenaOriginal = cadena, .CFDXML = xml, .ApprovalNumber = If(Folios Is Nothing, 0, Folios.ApprovalNumber), .ApprovalYear = If(Folios Is Nothing, 0, Folios.ApprovalYear)}
    End Function

    ''' <summary>The cadena original: every attribute value of the document in order (no Sello/Certificado), "||a|b|…||".</summary>
    Public Shared Function CadenaOriginal(ByVal root As XElement) As String
        ' Walks the root and its descendants in document order, taking each element's attributes
        ' in order. Namespace declarations and any attribute in a namespace are dropped. Runs of
        ' spaces, tabs and line breaks in a value collapse to one space and the ends are trimmed,
        ' so "  A  B" becomes "A B".
        Dim vals = root.DescendantsAndSelf().SelectMany(Function(e) e.Attributes()).
            Where(Function(a) Not a.IsNamespaceDeclaration AndAlso a.Name.NamespaceName = "" AndAlso a.Name.LocalName <> "Sello" AndAlso a.Name.LocalName <> "Certificado").
            Select(Function(a) String.Join(" ", a.Value.Split({" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)))
        ' For the values 3.3 and ABC the result is "||3.3|ABC||"; with no attributes at all it is
        ' "||||".
        Return "||" & String.Join("|", vals) & "||"
    End Function

    Private Shared Function Text(ByVal doc As XDocument) As String
        ' XElement.ToString leaves out the XML declaration, so it is prefixed by hand.
        ' DisableFormatting keeps the text free of added indentation.
        Return "<?xml version=""1.0"" encoding=""UTF-8""?>" & doc.Root.ToString(SaveOptions.DisableFormatting)
    End Function

    Private Function ToXml(ByVal c As Comprobante) As XDocument
        Dim root = Element(NsCfdi, "Comprobante", c)
        root.Add(New XAttribute(XNamespace.Xmlns + "cfdi", NsCfdi.NamespaceName))
        If c.Complemento IsNot Nothing AndAlso c.Complemento.RecepcionPagos IsNot Nothing Then root.Add(New XAttribute(XNamespace.Xmlns + "pago10", NsPago.NamespaceName))
        Return New XDocument(root)
    End Function

    ''' <summary>One element per entity: scalar properties become attributes (unset ones left out), objects and lists child elements.</summary>
    Private Function Element(ByVal ns As XNamespace, ByVal name As String, ByVal o As Object) As XElement
        Dim e As New XElement(ns + name)
        Dim children As New List(Of XElement)
        For Each p As PropertyInfo In o.GetType().GetProperties()
            Dim v = p.GetValue(o, Nothing)
            If v Is Nothing Then Continue For
            ' Strings and value types become attributes. TasaOCuota always gets six decimals
            ' whatever Decimals holds, so 0.16 is written "0.160000". Any value that formats to an
            ' empty string, such as an Integer 0, is left out.
            If TypeOf v Is String OrElse v.GetType().IsValueType Then
                Dim s = If(p.Name = "TasaOCuota", CDec(v).ToString("0.000000", CultureInfo.InvariantCulture), Format(v))
                If s <> "" Then e.SetAttributeValue(p.Name, s)
            ElseIf TypeOf v Is IList Then
                Dim items = CType(v, IList).Cast(Of Object)().ToList()
                ' An empty list yields no element at all, not even an empty wrapper.
                If items.Count = 0 Then Continue For
                Dim itemNs = If(ns = NsCfdi, NsCfdi, NsPago)
                Dim itemName = ItemNames(p.Name)
                Dim els = items.Select(Function(i) Element(itemNs, itemName, i)).ToList()
                ' Items of Documentos and Pagos go straight under the current element. Any other
                ' list is wrapped in an element named after the property, so two Conceptos items
                ' become a Conceptos element holding two Concepto elements. Item elements use the
                ' cfdi namespace only when the parent does, otherwise pago.
                If p.Name = "Documentos" OrElse p.Name = "Pagos" Then children.AddRange(els) Else children.Add(New XElement(itemNs + p.Name, els))
            ElseIf TypeOf v Is Complementos.RecepcionPagos.CLS_RecepcionPagos Then
                ' A payments complement object becomes a pago-namespace Pagos element whatever its
                ' property is called. Its own lists then take the pago namespace through the rule
                ' above.
                children.Add(Element(NsPago, "Pagos", v))
            Else
                children.Add(Element(ns, p.Name, v))
            End If
        Next
        e.Add(children)
        Return e
    End Function

    Private Shared Function ItemNames(ByVal listName As String) As String
        Select Case listName
            Case "Conceptos" : Return "Concepto"
            Case "Traslados" : Return "Traslado"
            Case "Retenciones" : Return "Retencion"
            Case "Pagos" : Return "Pago"
            Case "Documentos" : Return "DoctoRelacionado"
            ' Any list name not listed above produces items named Impuestos.
            Case Else : Return "Impuestos"
        End Select
    End Function

    Private Function Format(ByVal v As Object) As String
        If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
        ' Decimal and Double values are rounded to Decimals places with Math.Round's default
        ' to-even rule, then padded to that many digits. With Decimals 2, 2.345 becomes "2.34" and
        ' 5 becomes "5.00". A count of 0 or less falls back to 2.
        If TypeOf v Is Decimal OrElse TypeOf v Is Double Then Return Math.Round(CDec(v), If(Decimals > 0, Decimals, 2)).ToString("0." & New String("0"c, If(Decimals > 0, Decimals, 2)), CultureInfo.InvariantCulture)
        ' Only an Integer zero is blanked, which drops the attribute; zero in another integer type
        ' is still written.
        If TypeOf v Is Integer AndAlso CInt(v) = 0 Then Return ""
        Return Convert.ToString(v, CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>Stamping through the PAC of the configuration; every provider goes to the PAC stand-in with the caller's credentials.</summary>
    Private Function Stamp(ByVal cfd As CfdEntity, ByVal user As String, ByVal password As String) As CfdEntity
        If cfd Is Nothing OrElse String.IsNullOrEmpty(cfd.CFDXML) Then Throw New Exception("No hay comprobante generado que timbrar.")
        cfd.CFDXML = Pac.PacService.Stamp(cfd.CFDXML, user, password)
        ' First throws if the stamped XML has no TimbreFiscalDigital element, and Date.Parse
        ' throws if that element lacks FechaTimbrado.
        Dim tfd = XDocument.Parse(cfd.CFDXML).Descendants(XNamespace.Get("http://www.sat.gob.mx/TimbreFiscalDigital") + "TimbreFiscalDigital").First()
        cfd.TimbreFiscalDigital = New TimbreFiscalDigitalEntity With {.UUID = tfd.@UUID, .FechaTimbrado = Date.Parse(tfd.@FechaTimbrado, CultureInfo.InvariantCulture),
            .noCertificadoSAT = tfd.@NoCertificadoSAT, .SelloSAT = tfd.@SelloSAT}
        Return cfd
    End Function

    ''' <summary>
    ''' The public certify methods differ only in which user and password they hand to Stamp.
    ''' </summary>
    Public Function CertifyInvoiceWithEdicom(c As Comprobante, cfd As CfdEntity, cfg As ConfiguracionEntity, user As String, password As String, produccion As Boolean, licenseCode As String, projectCode As String) As CfdEntity
        Return Stamp(cfd, user, password)
    End Function
    Public Function CertifyInvoiceWithEcodexEx(c As Comprobante, cfd As CfdEntity, cfg As ConfiguracionEntity, user As String, password As String, produccion As Boolean, licenseCode As String, projectCode As String) As CfdEntity
        Return Stamp(cfd, user, password)
    End Function
    Public Function CertifyInvoiceWithKonesh(c As Comprobante, cfd As CfdEntity, cfg As ConfiguracionEntity, user As String, password As String, produccion As Boolean, licenseCode As String, projectCode As String) As CfdEntity
        ' Whenever a configuration is passed, its own user and password replace the caller's, even
        ' when they are empty.
        Return Stamp(cfd, If(cfg Is Nothing, user, cfg.Konesh_usuario), If(cfg Is Nothing, password, cfg.Konesh_password))
    End Function
    Public Function CertifyInvoiceWithSolucionFactible(c As Comprobante, cfd As CfdEntity, cfg As ConfiguracionEntity, user As String, password As String, produccion As Boolean, licenseCode As String, projectCode As String) As CfdEntity
        ' Uses the configuration's user and password only when UsuarioPAC is not empty. In Visual
        ' Basic a Nothing string equals "", so a Nothing UsuarioPAC also keeps the caller's
        ' credentials.
        Return Stamp(cfd, If(cfg Is Nothing OrElse cfg.UsuarioPAC = "", user, cfg.UsuarioPAC), If(cfg Is Nothing OrElse cfg.UsuarioPAC = "", password, cfg.PasswordPAC))
    End Function
    Public Function CertifyInvoiceWithComercioDigitalHTML(c As Comprobante, cfd As CfdEntity, cfg As ConfiguracionEntity, user As String, password As String, produccion As Boolean, licenseCode As String, projectCode As String) As CfdEntity
        Return Stamp(cfd, user, password)
    End Function
    Public Function CertifyInvoiceWithInvoiceOne(c As Comprobante, cfd As CfdEntity, cfg As ConfiguracionEntity, user As String, password As String, produccion As Boolean, licenseCode As String, projectCode As String) As CfdEntity
        Return Stamp(cfd, user, password)
    End Function
End Class
