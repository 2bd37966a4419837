' Written from the callers: folio series (book eFact_Folios, folio ranges in its detail) and document types (book eFact_OperType).
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer

''' <summary>
''' One folio range of a series; GetSeries skips the Folios list and Save leaves it out, so ranges
''' never travel through those two methods.
''' </summary>
Public Class CLS_FoliosInfo
    Public Property ApprovalNumber As Integer
    Public Property ApprovalYear As Integer
    Public Property FirstFolio As Integer
    Public Property LastFolio As Integer
    Public Property SerialKey As String = ""
End Class

''' <summary>
''' Property names double as column names: GetSeries and Save map them by reflection, with Serie
''' stored in column Series, so renaming a property changes which column it reads and writes.
''' </summary>
Public Class CLS_SerieInfo
    ''' <summary>Document type of a series: the id of its row in eFact_OperType.</summary>
    Public Enum TypeCFD
        Ninguno = 0
    End Enum
    Public Property Id As Integer
    Public Property Serie As String = ""
    Public Property Rfc As String = ""
    Public Property OperationType As Integer
    Public Property BookId As Integer
    ''' <summary>
    ''' A series built in code starts at folio 1; GetSeries overwrites this only when the column
    ''' holds a non-null value.
    ''' </summary>
    Public Property NextFolio As Integer = 1
    Public Property FirstFolio As Integer
    Public Property LastFolio As Integer
    Public Property ApprovalNumber As Integer
    Public Property ApprovalYear As Integer
    Public Property SerialKey As String = ""
    Public Property Active As Boolean = True
    Public Property TimbraFactura As Boolean = True
    Public Property OmitirFactura As Boolean
    Public Property IsRetencion As Boolean
    Public Property Folios As New List(Of CLS_FoliosInfo)
End Class

Namespace DataLayer
Public Class CLS_SerieDAO
    Inherits CLS_BaseDataObject
    Public Const BookName As String = "eFact_Folios"

    Public Function GetSeries(Optional where As String = "", Optional values As Object() = Nothing) As List(Of CLS_SerieInfo)
        Dim table As String = GetHeaderTableName(BookName, ConnectionString)
        Dim l As New List(Of CLS_SerieInfo)
        Dim cols As String() = If(values Is Nothing, Nothing, {"@p"})
        ' Series is selected a second time as Serie so the reflection loop below finds a column
        ' for property Serie.
        For Each r As DataRow In ExecuteDatatable("SELECT *, Series AS Serie FROM [" & table & "] WHERE NUM_DOC > 0" & where & " ORDER BY NUM_DOC", cols, values).Rows
            Dim s As New CLS_SerieInfo With {.Id = CInt(r("NUM_DOC"))}
            For Each p In GetType(CLS_SerieInfo).GetProperties()
                ' Id, read-only and list properties, missing columns and DBNull cells keep their
                ' defaults; CTypeDynamic converts the rest, e.g. a stored 1 becomes True for
                ' Active.
                If p.Name <> "Id" AndAlso p.CanWrite AndAlso r.Table.Columns.Contains(p.Name) AndAlso Not IsDBNull(r(p.Name)) AndAlso p.PropertyType IsNot GetType(List(Of CLS_FoliosInfo)) Then p.SetValue(s, CTypeDynamic(r(p.Name), p.PropertyType), Nothing)
            Next
            l.Add(s)
        Next
        Return l
    End Function

    Public Function GetSerieBySerie(serie As String) As CLS_SerieInfo
        ' Nothing when no row matches; with duplicates the lowest NUM_DOC wins because of the
        ' ORDER BY.
        Return GetSeries(" AND Series = @p", {serie}).FirstOrDefault()
    End Function

    ''' <summary>The invoice (not retention) series; filter is a condition on the user-series book (alias us), e.g. us.AsignadoAUsuario='X'.</summary>
    Public Function GetSeriesComprobantes(Optional filter As String = "") As List(Of CLS_SerieInfo)
        ' A NULL IsRetencion counts as an invoice series.
        Dim w As String = " AND (IsRetencion IS NULL OR IsRetencion = 0)"
        ' filter is placed as-is inside the subquery, so it must refer to the user-series table
        ' through alias us.
        If filter <> "" Then w &= " AND Series IN (SELECT us.Serie FROM [" & GetHeaderTableName("eFact_UserSerie", ConnectionString) & "] us WHERE " & filter & ")"
        Return GetSeries(w)
    End Function
End Class
End Namespace

Namespace BusinessLayer
    Partial Public Class CLS_SerieBAL
        Public Property ConnectionString As String = ""
        Public Const TemplateVersion As String = "1.0.0.0"

        ''' <summary>
        ''' Each call builds a new DAO with the current ConnectionString, so changing the property
        ''' affects later calls.
        ''' </summary>
        Private Function Dao() As CLS_SerieDAO
            Return New CLS_SerieDAO With {.ConnectionString = ConnectionString}
        End Function

        Public Function GetSeries() As List(Of CLS_SerieInfo)
            Return Dao().GetSeries()
        End Function

        Public Function GetSeriesComprobantes() As List(Of CLS_SerieInfo)
            Return Dao().GetSeriesComprobantes()
        End Function

        ''' <summary>The series (the folio is not needed to tell series apart here).</summary>
        Public Function GetSeriesBySerieFolio(serie As String, folio As Integer) As CLS_SerieInfo
            ' folio is ignored; the result is the same as GetSeriesBySerie(serie).
            Return GetSeriesBySerie(serie)
        End Function

        Public Function GetSeriesBySerie(serie As String) As CLS_SerieInfo
            Return Dao().GetSerieBySerie(serie)
        End Function

        ''' <summary>SQL fragment (inside dynamic SQL, quotes doubled) that also admits the credit-note series: " or (tbl.FolioSeries in (...))".</summary>
        Public Function GetSeriesNotasCreditoQueryPart() As String
            ' Ids of the document types whose operation is a credit note; a series belongs to one
            ' through OperationType.
            Dim nc = New CLS_TipoComprobanteDAO With {.ConnectionString = ConnectionString}.GetTiposComprobante().Where(Function(t) t.TipoOperacion = CFDLib.TipoOperacion.NotaCredito).Select(Function(t) t.Id).ToList()
            ' Quotes are doubled for a string nested in dynamic SQL: series A gives ''A'', and an
            ' apostrophe in a name becomes four quotes.
            Dim series = GetSeries().Where(Function(x) nc.Contains(x.OperationType)).Select(Function(x) "''" & x.Serie.Replace("'", "''''") & "''").ToList()
            ' With series A and B this returns " or (tbl.FolioSeries in (''A'',''B''))"; with none
            ' it returns an empty string, so callers can append it unconditionally.
            Return If(series.Count = 0, "", " or (tbl.FolioSeries in (" & String.Join(",", series) & "))")
        End Function

        ''' <summary>Per series, the percentage of its folio range already used.</summary>
        Public Function GetPorcentajeFoliosConsumidos() As SortedList(Of String, Integer)
            Dim r As New SortedList(Of String, Integer)
            ' Only active series whose range has LastFolio > 0 and LastFolio >= FirstFolio are
            ' included, which keeps the divisor at 1 or more.
            For Each s In GetSeries().Where(Function(x) x.Active AndAlso x.LastFolio > 0 AndAlso x.LastFolio >= x.FirstFolio)
                ' FirstFolio 1, LastFolio 100, NextFolio 26 gives floor(25 * 100 / 100) = 25; a
                ' repeated series name overwrites the earlier entry.
                r(s.Serie) = CInt(Math.Floor((s.NextFolio - s.FirstFolio) * 100.0 / (s.LastFolio - s.FirstFolio + 1)))
            Next
            Return r
        End Function

        ''' <summary>Stores the series (a new one when Id is 0); with CreateBook its operation book eFact_S{Serie}09 is
        ''' made when missing and its fields checked. Returns the series' Id.</summary>
        Public Function Save(SerieInfo As CLS_SerieInfo, CreateBook As Boolean) As Integer
            If CreateBook Then
                ' Series A gives book eFact_SA09.
                Dim name As String = String.Format("eFact_S{0}09", SerieInfo.Serie)
                Dim bk As New CLS_Book With {.ConnectionString = ConnectionString}
                ' An existing book's id is reused; otherwise a new book is created. BookId must be
                ' set here, before the field list below is built, so that it is saved.
                SerieInfo.BookId = If(bk.ChkifBookExists(name), bk.GetBookId(name), MOD_Funciones.CreateBook(name, "Prefacturas de la serie " & SerieInfo.Serie, True, False, 0, ConnectionString))
                ' Fields are checked on both existing and new books.
                Call New CLS_OperacionDAO With {.ConnectionString = ConnectionString}.CheckFields(name)
            End If
            Dim f As New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)
            ' Every property except Id and Folios becomes a field value, so new properties are
            ' saved automatically.
            For Each p In GetType(CLS_SerieInfo).GetProperties().Where(Function(x) x.Name <> "Id" AndAlso x.Name <> "Folios")
                Dim v = p.GetValue(SerieInfo, Nothing)
                ' Serie is written to column Series and Booleans are written as 1 or 0, matching
                ' the NUMERO fields in GetSeriesBookStructure.
                f.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(If(p.Name = "Serie", "Series", p.Name), If(TypeOf v Is Boolean, If(CBool(v), 1, 0), v)))
            Next
            ' An Id above 0 updates that row; otherwise a row is inserted and the new id is
            ' written back to the caller's object.
            If SerieInfo.Id > 0 Then
                LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(CLS_SerieDAO.BookName, f, Nothing, SerieInfo.Id, ConnectionString)
            Else
                SerieInfo.Id = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(CLS_SerieDAO.BookName, f, Nothing, ConnectionString)
            End If
            Return SerieInfo.Id
        End Function

        Public Function GetSerie(id As Integer) As CLS_SerieInfo
            Return Dao().GetSeries(" AND NUM_DOC = @p", {id}).FirstOrDefault()
        End Function

        ''' <summary>The book of the folio series (header: one series; its fields are the members of CLS_SerieInfo).</summary>
        Public Function GetSeriesBookStructure(AssemblyName As String) As CLS_BookStructure
            ' TemplateVersion is stamped on the template, so it should change whenever the field
            ' list below changes.
            Dim book As New CLS_BookInfo With {.Name = CLS_SerieDAO.BookName, .Description = "Series y folios", .ModuleName = AssemblyName, .IsForModule = True}
            Dim tpl As New CLS_Template With {.Description = CLS_SerieDAO.BookName, .Version = TemplateVersion}
            Dim i As Integer = 0
            ' Each entry is "name|type|length". The 14 names are the saved properties of
            ' CLS_SerieInfo (with Serie stored as Series), and their order sets TabIndex 0 to 13.
            For Each f In {"Series|TEXTO|25", "Rfc|TEXTO|13", "OperationType|NUMERO|0", "BookId|NUMERO|0", "NextFolio|NUMERO|0", "FirstFolio|NUMERO|0", "LastFolio|NUMERO|0",
                           "ApprovalNumber|NUMERO|0", "ApprovalYear|NUMERO|0", "SerialKey|TEXTO|200", "Active|NUMERO|0", "TimbraFactura|NUMERO|0", "OmitirFactura|NUMERO|0", "IsRetencion|NUMERO|0"}
                Dim p = f.Split("|"c)
                tpl.Fields.Add(New CLS_Template_Fields With {.FieldName = p(0), .Description = p(0), .FieldType = p(1), .Length = CInt(p(2)), .SectionType = "E", .TabIndex = i})
                i += 1
            Next
            Return New CLS_BookStructure(AssemblyName, book, "Series de folios de los comprobantes", tpl)
        End Function
    End Class
End Namespace

Public Class CLS_TipoComprobanteDAO
    Inherits CLS_BaseDataObject
    Public Const BookName As String = "eFact_OperType"

    Public Function GetTiposComprobante() As List(Of CLS_TipoComprobanteInfo)
        Dim l As New List(Of CLS_TipoComprobanteInfo)
        Dim table As String = GetHeaderTableName(BookName, ConnectionString)
        ' When the book has no header table, the result is an empty list instead of a query error.
        If String.IsNullOrEmpty(table) Then Return l
        For Each r As DataRow In ExecuteDatatable("SELECT * FROM [" & table & "] WHERE NUM_DOC > 0 ORDER BY NUM_DOC").Rows
            Dim t As New CLS_TipoComprobanteInfo With {.Id = CInt(r("NUM_DOC"))}
            For Each p In GetType(CLS_TipoComprobanteInfo).GetProperties()
                ' Enum properties are read as Integer first and then converted to the enum type.
                If p.Name <> "Id" AndAlso r.Table.Columns.Contains(p.Name) AndAlso Not IsDBNull(r(p.Name)) Then p.SetValue(t, CTypeDynamic(If(p.PropertyType.IsEnum, CInt(r(p.Name)), r(p.Name)), p.PropertyType), Nothing)
            Next
            l.Add(t)
        Next
        Return l
    End Function

    ''' <summary>The document types of the filter's direction (CFDDirection).</summary>
    Public Function FindBy(filter As CLS_TipoComprobanteInfo) As List(Of CLS_TipoComprobanteInfo)
        ' A nonzero TipoOperacion in the filter also narrows the result to that operation; 0
        ' admits every operation of the direction.
        Return GetTiposComprobante().Where(Function(t) t.CFDDirection = filter.CFDDirection AndAlso (filter.TipoOperacion = 0 OrElse t.TipoOperacion = filter.TipoOperacion)).ToList()
    End Function
End Class
