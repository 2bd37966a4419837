' Written from the callers: addendas (book eFact_Addendas: per customer RFC and document type, a template whose
' {Field} marks are filled from the stamped CFDI) and their merge into the CFDI's XML.
Imports System.Xml

''' <summary>
''' One row of eFact_Addendas. Id comes from the row's NUM_DOC, Addenda holds the template text
''' until ParseAddendaXml replaces it with the filled XML, and AddendaXml is set only by that
''' method.
''' </summary>
Public Class CLS_AddendaInfo
    Public Property Id As Integer
    Public Property Rfc As String = ""
    Public Property TipoComprobante As Integer
    Public Property IsAddendaGeneral As Boolean
    Public Property AddendaComplemento As Integer
    Public Property AddendaType As String = ""
    Public Property Addenda As String = ""
    Public Property AddendaXml As XmlDocument
End Class

Public Class CLS_AddendaBAL
    Inherits CLS_BaseDataObject
    Public Const BookName As String = "eFact_Addendas"

    ''' <summary>The addendas of the filter's RFC (and its document type and general flag when set).</summary>
    Public Function FindBy(ByVal Filter As CLS_AddendaInfo) As List(Of CLS_AddendaInfo)
        ' With no header table for the book, the result is an empty list rather than an error.
        Dim table As String = GetHeaderTableName(BookName, ConnectionString)
        If String.IsNullOrEmpty(table) Then Return New List(Of CLS_AddendaInfo)
        ' Rows with NUM_DOC of 0 or less are never returned, and the RFC is always a condition.
        Dim sql As String = "SELECT * FROM [" & table & "] WHERE NUM_DOC > 0 AND Rfc = @r"
        ' A TipoComprobante of 0 means any type. IsAddendaGeneral narrows the result only when
        ' True, so False returns general and specific rows alike.
        If Filter.TipoComprobante > 0 Then sql &= " AND TipoComprobante = @t"
        If Filter.IsAddendaGeneral Then sql &= " AND IsAddendaGeneral = 1"
        Return ExecuteDatatable(sql, {"@r", "@t"}, {Filter.Rfc, Filter.TipoComprobante}).Rows.Cast(Of DataRow).Select(Function(r) New CLS_AddendaInfo With {
            .Id = CInt(r("NUM_DOC")), .Rfc = Field(r, "Rfc"), .TipoComprobante = CInt(Val(Field(r, "TipoComprobante"))), .IsAddendaGeneral = Val(Field(r, "IsAddendaGeneral")) <> 0,
            .AddendaComplemento = CInt(Val(Field(r, "AddendaComplemento"))), .AddendaType = Field(r, "AddendaType"), .Addenda = Field(r, "Addenda")}).ToList()
    End Function

    ''' <summary>
    ''' A column the table lacks and a null value both read as an empty string, which Val in FindBy
    ''' turns into 0.
    ''' </summary>
    Private Shared Function Field(r As DataRow, name As String) As String
        Return If(r.Table.Columns.Contains(name) AndAlso Not IsDBNull(r(name)), CStr(r(name)), "")
    End Function

    ''' <summary>Appends the addenda's XML as cfdi:Addenda of the stamped CFDI (outside the seal).</summary>
    Public Overridable Sub MergeCfdAndAddenda(ByVal CfdInfo As CFDLib.Entities.CfdEntity, ByVal Addenda As CLS_AddendaInfo)
        ' A blank template leaves the CFDI untouched; otherwise the text must be a single XML
        ' element, because XElement.Parse throws on anything else.
        If String.IsNullOrWhiteSpace(Addenda.Addenda) Then Exit Sub
        Dim doc = XDocument.Parse(CfdInfo.CFDXML)
        ' The Addenda element takes the root's namespace, so under a cfdi-prefixed root it
        ' serializes as cfdi:Addenda.
        Dim cfdi As XNamespace = doc.Root.Name.Namespace
        doc.Root.Add(New XElement(cfdi + "Addenda", XElement.Parse(Addenda.Addenda)))
        ' The declaration is written by hand because the root element's ToString leaves it out.
        CfdInfo.CFDXML = "<?xml version=""1.0"" encoding=""UTF-8""?>" & doc.Root.ToString(SaveOptions.DisableFormatting)
    End Sub

    ''' <summary>Fills the template's {Field} marks from the CFDI (table Header) and repeats its DETAILS node per line.</summary>
    Public Overridable Sub ParseAddendaXml(ByVal CfdInfo As CFDLib.Entities.CfdEntity, ByVal OperacionInfo As CLS_OperacionInfo, ByVal AddendaInfo As CLS_AddendaInfo)
        ' Order matters: Header marks are filled across the whole template first, including inside
        ' DETAILS nodes, so a mark named like a Header column takes the header value there. Only
        ' the marks left are filled per line by ParseXmlTable.
        Dim ds = GetDataForAddenda(CfdInfo, OperacionInfo, AddendaInfo)
        Dim doc As New XmlDocument
        doc.LoadXml(AddendaInfo.Addenda)
        PaserXmlChilds(doc.DocumentElement, ds)
        ParseXmlTable(doc.DocumentElement, ds, "DETAILS", "Details")
        AddendaInfo.AddendaXml = doc
        ' Addenda is overwritten with the filled XML, which is the text MergeCfdAndAddenda parses.
        AddendaInfo.Addenda = doc.OuterXml
    End Sub

    ''' <summary>Header (CFDI attributes, Emisor*/Receptor* fields, UUID and the operation's order data), Orders, Details (the
    ''' concepts), Details_CodeGrouped (lines summed by NoIdentificacion) and AddendaDetail (the concepts again).</summary>
    Protected Function GetDataForAddenda(ByVal CfdInfo As CFDLib.Entities.CfdEntity, ByVal OperacionInfo As CLS_OperacionInfo, ByVal AddendaInfo As CLS_AddendaInfo) As DataSet
        Dim root = XDocument.Parse(CfdInfo.CFDXML).Root
        Dim ds As New DataSet
        Dim h = ds.Tables.Add("Header")
        Dim values As New Dictionary(Of String, String)
        ' Header keys are the root attributes by local name, then the Emisor and Receptor
        ' attributes prefixed with the element name (Receptor's Rfc becomes ReceptorRfc); a later
        ' key of the same name overwrites an earlier one.
        For Each a In root.Attributes().Where(Function(x) Not x.IsNamespaceDeclaration) : values(a.Name.LocalName) = a.Value : Next
        For Each e In root.Elements().Where(Function(x) x.Name.LocalName = "Emisor" OrElse x.Name.LocalName = "Receptor")
            For Each a In e.Attributes() : values(e.Name.LocalName & a.Name.LocalName) = a.Value : Next
        Next
        values("UUID") = CfdInfo.TimbreFiscalDigital.UUID
        values("NumeroOrden") = OperacionInfo.NumeroOrden : values("NumeroRemision") = OperacionInfo.NumeroRemision : values("NumeroControl") = OperacionInfo.NumeroControl
        AddRow(h, values)
        AddRow(ds.Tables.Add("Orders"), New Dictionary(Of String, String) From {{"NumeroOrden", OperacionInfo.NumeroOrden}})
        Dim conceptos = root.Descendants().Where(Function(x) x.Name.LocalName = "Concepto").ToList()
        ' Details and AddendaDetail are built by the same loop, so they hold the same rows; Linea
        ' numbers the concepts from 1 in document order.
        For Each t In {"Details", "AddendaDetail"}
            Dim dt = ds.Tables.Add(t)
            Dim n As Integer = 0
            For Each c In conceptos
                n += 1
                Dim v = c.Attributes().ToDictionary(Function(a) a.Name.LocalName, Function(a) a.Value)
                v("Linea") = CStr(n)
                AddRow(dt, v)
            Next
        Next
        Dim g = ds.Tables.Add("Details_CodeGrouped")
        ' Concepts that share a NoIdentificacion form one row. Two lines with Cantidad 2 and 3.5
        ' and Importe 100 and 50.5 give Cantidad 5.5 and Importe 150.50, and Val reads a missing
        ' attribute as 0.
        For Each grp In conceptos.GroupBy(Function(c) CStr(c.@NoIdentificacion))
            AddRow(g, New Dictionary(Of String, String) From {{"NoIdentificacion", grp.Key}, {"Descripcion", grp.First().@Descripcion},
                {"Cantidad", grp.Sum(Function(c) Val(c.@Cantidad)).ToString(Globalization.CultureInfo.InvariantCulture)},
                {"Importe", grp.Sum(Function(c) Val(c.@Importe)).ToString("0.00", Globalization.CultureInfo.InvariantCulture)}})
        Next
        Return ds
    End Function

    Private Shared Sub AddRow(dt As DataTable, values As Dictionary(Of String, String))
        ' Columns are added as keys first appear, so a table's columns are the union of its rows'
        ' keys. A row lacking a key keeps DBNull there, which Replace writes as an empty string.
        For Each k In values.Keys.Where(Function(x) Not dt.Columns.Contains(x)) : dt.Columns.Add(k) : Next
        Dim r = dt.NewRow()
        For Each kv In values : r(kv.Key) = kv.Value : Next
        dt.Rows.Add(r)
    End Sub

    Private Shared Sub Fill(node As XmlNode, row As DataRow)
        If row Is Nothing Then Exit Sub
        For Each a As XmlAttribute In If(node.Attributes, Enumerable.Empty(Of XmlAttribute)())
            a.Value = Replace(a.Value, row)
        Next
        For Each c As XmlNode In node.ChildNodes
            ' Only text nodes and elements are visited, so marks inside CDATA sections or comments
            ' stay as they are.
            If c.NodeType = XmlNodeType.Text Then c.Value = Replace(c.Value, row) Else If c.NodeType = XmlNodeType.Element Then Fill(c, row)
        Next
    End Sub

    Private Shared Function Replace(text As String, row As DataRow) As String
        For Each col As DataColumn In row.Table.Columns
            ' Each column name is tried as a {Name} mark, and a mark with no matching column is
            ' left in the output. With a Header Total of 116.00, Total="{Total}" becomes
            ' Total="116.00".
            text = text.Replace("{" & col.ColumnName & "}", CStr(If(IsDBNull(row(col)), "", row(col))))
        Next
        Return text
    End Function

    ''' <summary>Fills the {Field} marks of the root and its children from the first Header row.</summary>
    Protected Sub PaserXmlChilds(ByVal Raiz As XmlNode, ByVal FacturaDS As DataSet)
        Dim h = FacturaDS.Tables("Header")
        Fill(Raiz, If(h.Rows.Count > 0, h.Rows(0), Nothing))
    End Sub

    ''' <summary>Each element named NodeName is a row template: it is replaced by one filled copy per row of the table.</summary>
    Protected Sub ParseXmlTable(ByVal Raiz As XmlNode, ByVal FacturaDS As DataSet, ByVal NodeName As String, ByVal TableName As String)
        Dim dt = FacturaDS.Tables(TableName)
        ' Without the table, the DETAILS templates stay in the document unfilled.
        If dt Is Nothing Then Exit Sub
        ' The // search covers the whole document, not only the part below Raiz, and the matches
        ' are copied into a list before any node is inserted or removed. Copies go in before the
        ' template in row order, then the template is removed, so an empty table removes the
        ' DETAILS node entirely.
        For Each tpl In Raiz.SelectNodes("//" & NodeName).Cast(Of XmlNode).ToList()
            For Each r As DataRow In dt.Rows
                Dim copy = tpl.CloneNode(True)
                Fill(copy, r)
                tpl.ParentNode.InsertBefore(copy, tpl)
            Next
            tpl.ParentNode.RemoveChild(tpl)
        Next
    End Sub
End Class
