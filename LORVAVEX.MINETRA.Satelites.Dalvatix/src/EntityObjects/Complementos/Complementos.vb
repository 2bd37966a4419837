' Written from the callers: the CFDI complements an operation may carry, each kept in books of its own (rows
' linked to the operation by OperacionId/OperacionBookId, or to their parent row's NUM_DOC by OperacionId).
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

''' <summary>Reads and writes objects as book rows: a column fills the property of the same name (NUM_DOC the Id);
''' the book is made from the type's simple properties on first write.</summary>
Public Module MOD_BookRows
    ''' <summary>
    ''' Only writable members of a value type or String take part, and Id is left out; so lists and
    ''' nested objects such as Parte or Impuestos are never read or written as columns, and the
    ''' read-only InformacionTercero is skipped; enums and Nullable types count as value types and
    ''' are included.
    ''' </summary>
    Private Function Props(t As Type) As IEnumerable(Of Reflection.PropertyInfo)
        Return t.GetProperties().Where(Function(p) p.CanWrite AndAlso p.Name <> "Id" AndAlso (p.PropertyType.IsValueType OrElse p.PropertyType Is GetType(String)))
    End Function

    ''' <summary>
    ''' Reads every row of the book that passes NUM_DOC &gt; 0 and the caller's condition, ascending
    ''' by NUM_DOC; the condition is placed into the query text as given, while its values go as
    ''' parameters.
    ''' </summary>
    Public Function ReadRows(Of T As New)(cs As String, book As String, where As String, names As String(), values As Object()) As List(Of T)
        Dim l As New List(Of T)
        Dim table As String = DataLayer.Functions.GetHeaderTableName(book, cs)
        ' A book not made yet, as before its first WriteRow, has no table name, so this gives an
        ' empty list without running a query.
        If String.IsNullOrEmpty(table) Then Return l
        For Each r As DataRow In New CLS_BaseDataObject With {.ConnectionString = cs}.ExecuteDatatable("SELECT * FROM [" & table & "] WHERE NUM_DOC > 0 AND " & where & " ORDER BY NUM_DOC", names, values).Rows
            Dim o As New T
            ' NUM_DOC goes into Id when T has that property; types without Id are filled from the
            ' other columns only.
            GetType(T).GetProperty("Id")?.SetValue(o, CInt(r("NUM_DOC")), Nothing)
            For Each p In Props(GetType(T))
                ' Columns missing from the row or holding DBNull leave the property at its
                ' initializer value; the others are converted with CTypeDynamic to the property
                ' type, with Nullable(Of X) converted to X, so a 1 stored by WriteRow for a
                ' Boolean comes back True.
                If r.Table.Columns.Contains(p.Name) AndAlso Not IsDBNull(r(p.Name)) Then p.SetValue(o, CTypeDynamic(r(p.Name), If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)), Nothing)
            Next
            l.Add(o)
        Next
        Return l
    End Function

    ''' <summary>A book whose header fields are given as "name:kind[:length]" (N number, F date, T text).</summary>
    Public Function BookStructure(assembly As String, book As String, description As String, fields As String) As CLS_BookStructure
        ' Each space-separated spec needs at least a name and a kind: "Total:N" gives a NUMERO
        ' field of length 0, "Nombre:T:80" a TEXTO field of length 80, and any kind other than N
        ' or F becomes TEXTO; a spec without a colon fails on the missing kind.
        Dim tpl As New CLS_Template With {.Description = description}
        For Each spec In fields.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim p = spec.Split(":"c)
            tpl.Fields.Add(New CLS_Template_Fields With {.FieldName = p(0), .Description = p(0), .SectionType = "E"c, .Length = If(p.Length > 2, CInt(p(2)), 0),
                .FieldType = If(p(1) = "N", "NUMERO", If(p(1) = "F", "FECHA", "TEXTO"))})
        Next
        ' The assembly name given is also used as the book's ModuleName.
        Return New CLS_BookStructure(assembly, New CLS_BookInfo With {.Name = book, .Description = description, .IsInternalBook = True, .IsForModule = True, .ModuleName = assembly}, description, tpl)
    End Function

    ''' <summary>Inserts the object as a row of the book (made when missing) with the extra fields; returns its NUM_DOC.</summary>
    Public Function WriteRow(cs As String, book As String, o As Object, ParamArray extra() As Object) As Integer
        Dim bk As New CLS_Book With {.ConnectionString = cs}
        ' Booleans are written as 1 or 0; every other value goes exactly as the property returns
        ' it.
        Dim f = Props(o.GetType()).Select(Function(p) New CLS_FieldValues(p.Name, If(p.PropertyType Is GetType(Boolean), If(CBool(p.GetValue(o, Nothing)), 1, 0), p.GetValue(o, Nothing)))).ToList()
        ' Extra holds name and value in turn, so its length must be even; for example
        ' ("OperacionId", 5, "OperacionBookId", 2) adds two fields.
        For i As Integer = 0 To extra.Length - 1 Step 2
            f.Add(New CLS_FieldValues(CStr(extra(i)), extra(i + 1)))
        Next
        ' The book is made only when it is missing, and from this first object's fields, so fields
        ' that later writes carry are not added here.
        If Not bk.ChkifBookExists(book) Then
            Dim tpl As New CLS_Template With {.Description = book}
            For Each v In f
                ' Every field gets length 250, and its kind comes from the runtime value: String
                ' gives TEXTO, Date gives FECHA, and anything else, including a Nothing value and
                ' the 1 or 0 of a Boolean, gives NUMERO.
                tpl.Fields.Add(New CLS_Template_Fields With {.FieldName = v.FieldName, .Description = v.FieldName, .SectionType = "E"c, .Length = 250,
                    .FieldType = If(TypeOf v.FieldValue Is String, "TEXTO", If(TypeOf v.FieldValue Is Date, "FECHA", "NUMERO"))})
            Next
            bk.VerifyBookStruct(New CLS_BookStructure(My.Resources.AssemblyName, New CLS_BookInfo With {.Name = book, .Description = book, .IsInternalBook = True, .IsForModule = True}, book, tpl))
        End If
        ' Id is not among the fields, so the book assigns the NUM_DOC returned here.
        Return DataLayer.Functions.InsertinBook(book, f, Nothing, cs)
    End Function
End Module

Namespace EntityObjects.Complementos
    ''' <summary>
    ''' The complement classes match their book's columns by property name, since ReadRows and
    ''' WriteRow map them that way; Version starts at the value set in each class.
    ''' </summary>
    Public Class CLS_ServiciosParcialesInfo
        Public Property Id As Integer
        Public Property Version As String = "1.0"
        Public Property NumPerLicoAut As String = ""
        Public Property Calle As String = ""
        Public Property NoExterior As String = ""
        Public Property NoInterior As String = ""
        Public Property Colonia As String = ""
        Public Property Localidad As String = ""
        Public Property Referencia As String = ""
        Public Property Municipio As String = ""
        Public Property Estado As String = ""
        Public Property CodigoPostal As String = ""
    End Class

    Public Class CLS_VentaVehiculosInfo
        Public Property Id As Integer
        Public Property Version As String = "1.1"
        Public Property ClaveVehicular As String = ""
        Public Property NIV As String = ""
        Public Property Aduana As String = ""
        Public Property AduanaNumero As String = ""
        Public Property AduanaFecha As Date
    End Class

    Public Class CLS_INEContabilidadInfo
        Public Property Id As Integer
        Public Property IdContabilidad As Integer
    End Class
    Public Class CLS_INEEntidadInfo
        Public Property Id As Integer
        Public Property ClaveEntidad As String = ""
        Public Property Ambito As String = ""
        ''' <summary>
        ''' Contabilidad and Entidad are lists, so ReadRows leaves them as created and CLS_INEDAO
        ''' fills them from their own books.
        ''' </summary>
        Public Property Contabilidad As New List(Of CLS_INEContabilidadInfo)
    End Class
    Public Class CLS_INEInfo
        Public Property Id As Integer
        Public Property Version As String = "1.1"
        Public Property TipoProceso As String = ""
        Public Property TipoComite As String = ""
        Public Property IdContabilidad As Integer
        Public Property Entidad As New List(Of CLS_INEEntidadInfo)
    End Class

    Public Class CLS_LeyendaInfo
        Public Property Id As Integer
        Public Property Version As String = "1.0"
        Public Property DisposicionFiscal As String = ""
        Public Property Norma As String = ""
        Public Property TextoLeyenda As String = ""
    End Class
    ''' <summary>
    ''' Has no Id of its own; CLS_LeyendasFiscalesDAO builds it from the leyenda rows.
    ''' </summary>
    Public Class CLS_LeyendasFiscalesInfo
        Public Property Version As String = "1.0"
        Public Property Leyendas As New List(Of CLS_LeyendaInfo)
    End Class

    Public Class CLS_AduanaInfo
        Public Property Id As Integer
        Public Property Aduana As String = ""
        Public Property Fecha As Date
        Public Property Numero As String = ""
    End Class
    Public Class CLS_ImpuestoTerceroInfo
        Public Property Id As Integer
        ''' <summary>R retention, T transfer.</summary>
        Public Property Tipo As String = ""
        Public Property Impuesto As String = ""
        Public Property Tasa As Decimal
        Public Property Importe As Decimal
    End Class
    Public Class CLS_ParteInfo
        Public Property Id As Integer
        Public Property Cantidad As Decimal
        Public Property Unidad As String = ""
        Public Property NoIdentificacion As String = ""
        Public Property Descripcion As String = ""
        Public Property ValorUnitario As Decimal
        Public Property Importe As Decimal
        Public Property InformacionAduanera As New List(Of CLS_AduanaInfo)
    End Class
    Public Class CLS_CuentaPredialInfo
        Public Property NumeroPredial As String = ""
    End Class
    Public Class CLS_ImpuestosTerceroInfo
        ''' <summary>
        ''' Retenciones and Traslados have no initializer; CLS_PorCuentadeTercerosDAO sets both when
        ''' it reads a complement.
        ''' </summary>
        Public Property Retenciones As List(Of CLS_ImpuestoTerceroInfo)
        Public Property Traslados As List(Of CLS_ImpuestoTerceroInfo)
    End Class
    Public Class CLS_PorCuentadeTercerosInfo
        Public Property Id As Integer
        Public Property Version As String = "1.1"
        Public Property RFC As String = ""
        Public Property Nombre As String = ""
        Public Property Calle As String = ""
        Public Property NoExterior As String = ""
        Public Property NoInterior As String = ""
        Public Property Colonia As String = ""
        Public Property Localidad As String = ""
        Public Property Referencia As String = ""
        Public Property Municipio As String = ""
        Public Property Estado As String = ""
        Public Property Pais As String = ""
        Public Property CodigoPostal As String = ""
        Public Property NumeroPredial As String = ""
        ''' <summary>
        ''' Returns the object itself; because it is read-only, it is not among the properties that
        ''' ReadRows and WriteRow map.
        ''' </summary>
        Public ReadOnly Property InformacionTercero As CLS_PorCuentadeTercerosInfo
            Get
                Return Me
            End Get
        End Property
        Public Property Aduana As CLS_AduanaInfo
        ''' <summary>
        ''' CuentaPredial, Impuestos and Parte start as new empty objects, while Aduana starts as
        ''' Nothing.
        ''' </summary>
        Public Property CuentaPredial As New CLS_CuentaPredialInfo
        Public Property Impuestos As New CLS_ImpuestosTerceroInfo
        Public Property Parte As New List(Of CLS_ParteInfo)
    End Class
End Namespace

Namespace DataLayer.Complementos
    Public Class CLS_ServiciosPacialesDAO
        Inherits CLS_BaseDataObject
        Public Function GetComplementoByOperationId(OperationBookId As Integer, OperationId As Integer) As List(Of EntityObjects.Complementos.CLS_ServiciosParcialesInfo)
            ' Rows are matched on the OperacionBookId and OperacionId columns, which are not
            ' properties of the info class and so are not filled on it; an operation with no rows
            ' gives an empty list.
            Return ReadRows(Of EntityObjects.Complementos.CLS_ServiciosParcialesInfo)(ConnectionString, BusinessLayer.Complementos.CLS_ServiciosParcialesBAL.BookName, "OperacionBookId = @b AND OperacionId = @o", {"@b", "@o"}, {OperationBookId, OperationId})
        End Function
    End Class

    Public Class CLS_VentaVehiculosDAO
        Inherits CLS_BaseDataObject
        Public Const BookName As String = "eFact_VentaVehiculos"
        Public Function GetComplementoByOperationId(OperationBookId As Integer, OperationId As Integer) As EntityObjects.Complementos.CLS_VentaVehiculosInfo
            ' Returns the first row by NUM_DOC, or Nothing when the operation has none.
            Return ReadRows(Of EntityObjects.Complementos.CLS_VentaVehiculosInfo)(ConnectionString, BookName, "OperacionBookId = @b AND OperacionId = @o", {"@b", "@o"}, {OperationBookId, OperationId}).FirstOrDefault()
        End Function
    End Class

    ''' <summary>INE complement: books eFact_INE (per operation), eFact_INEEntidad (per complement), eFact_INEContabilidad (per entity).</summary>
    Public Class CLS_INEDAO
        Inherits CLS_BaseDataObject
        ''' <summary>
        ''' Reads three levels: an entity row's OperacionId holds its complement's NUM_DOC, and an
        ''' accounting row's OperacionId holds its entity's NUM_DOC; this costs one query for each
        ''' complement and one for each entity.
        ''' </summary>
        Public Function GetComplementoByOperationId(OperationBookId As Integer, OperationId As Integer) As List(Of EntityObjects.Complementos.CLS_INEInfo)
            Dim l = ReadRows(Of EntityObjects.Complementos.CLS_INEInfo)(ConnectionString, "eFact_INE", "OperacionBookId = @b AND OperacionId = @o", {"@b", "@o"}, {OperationBookId, OperationId})
            For Each c In l
                c.Entidad = ReadRows(Of EntityObjects.Complementos.CLS_INEEntidadInfo)(ConnectionString, "eFact_INEEntidad", "OperacionId = @p", {"@p"}, {c.Id})
                For Each e In c.Entidad
                    e.Contabilidad = ReadRows(Of EntityObjects.Complementos.CLS_INEContabilidadInfo)(ConnectionString, "eFact_INEContabilidad", "OperacionId = @p", {"@p"}, {e.Id})
                Next
            Next
            Return l
        End Function
    End Class

    Public Class CLS_LeyendasFiscalesDAO
        Inherits CLS_BaseDataObject
        Public Function GetComplementsByOperacionId(OperationBookId As Integer, OperationId As Integer) As EntityObjects.Complementos.CLS_LeyendasFiscalesInfo
            Dim l = ReadRows(Of EntityObjects.Complementos.CLS_LeyendaInfo)(ConnectionString, "eFact_LeyendasFiscales", "OperacionBookId = @b AND OperacionId = @o", {"@b", "@o"}, {OperationBookId, OperationId})
            ' Nothing when the operation has no leyenda; otherwise Version comes from the first
            ' leyenda row and all the rows become the list.
            Return If(l.Count = 0, Nothing, New EntityObjects.Complementos.CLS_LeyendasFiscalesInfo With {.Version = l(0).Version, .Leyendas = l})
        End Function
    End Class

    ''' <summary>Third-party payment complement of one line: book eFact_PagoTerceros, with its taxes and parts in
    ''' eFact_PagoTercerosImpuestos / eFact_PagoTercerosPartes (customs data of a part in eFact_PagoTercerosAduanas).</summary>
    Public Class CLS_PorCuentadeTercerosDAO
        Inherits CLS_BaseDataObject
        Public Function GetComplementByConceptId(OperationBookId As Integer, OperationId As Integer, ConceptoId As Integer) As EntityObjects.Complementos.CLS_PorCuentadeTercerosInfo
            ' Only the first matching row by NUM_DOC is used, and Nothing is returned when there
            ' is none.
            Dim c = ReadRows(Of EntityObjects.Complementos.CLS_PorCuentadeTercerosInfo)(ConnectionString, "eFact_PagoTerceros", "OperacionBookId = @b AND OperacionId = @o AND ConceptoId = @c", {"@b", "@o", "@c"}, {OperationBookId, OperationId, ConceptoId}).FirstOrDefault()
            If c Is Nothing Then Return Nothing
            ' NumeroPredial is read as a flat column and copied into the nested CuentaPredial,
            ' which ReadRows cannot fill.
            c.CuentaPredial.NumeroPredial = c.NumeroPredial
            ' A customs row with ParteId 0 belongs to the complement itself; the rows of a part
            ' carry that part's NUM_DOC in ParteId, as the loop below reads them.
            c.Aduana = ReadRows(Of EntityObjects.Complementos.CLS_AduanaInfo)(ConnectionString, "eFact_PagoTercerosAduanas", "OperacionId = @p AND ParteId = 0", {"@p"}, {c.Id}).FirstOrDefault()
            Dim taxes = ReadRows(Of EntityObjects.Complementos.CLS_ImpuestoTerceroInfo)(ConnectionString, "eFact_PagoTercerosImpuestos", "OperacionId = @p", {"@p"}, {c.Id})
            ' Tax rows are split by Tipo, so a row whose Tipo is neither R nor T ends up in
            ' neither list.
            c.Impuestos.Retenciones = taxes.Where(Function(x) x.Tipo = "R").ToList()
            c.Impuestos.Traslados = taxes.Where(Function(x) x.Tipo = "T").ToList()
            c.Parte = ReadRows(Of EntityObjects.Complementos.CLS_ParteInfo)(ConnectionString, "eFact_PagoTercerosPartes", "OperacionId = @p", {"@p"}, {c.Id})
            For Each p In c.Parte
                p.InformacionAduanera = ReadRows(Of EntityObjects.Complementos.CLS_AduanaInfo)(ConnectionString, "eFact_PagoTercerosAduanas", "OperacionId = @p AND ParteId = @t", {"@p", "@t"}, {c.Id, p.Id})
            Next
            Return c
        End Function
    End Class

    ''' <summary>Used-vehicle complement an interface brings (book eFact_VehiculosUsados).</summary>
    Public Class CLS_VehiculosUsadosDAO
        Inherits CLS_BaseDataObject
        Public Const BookName As String = "eFact_VehiculosUsados"
        Public Function GetComplementoByGenericId(OperationId As Integer) As EntityObjects.Complementos.CLS_VehiculoUsadoInfo
            ' Matches on OperacionId alone, which CLS_VehiculoUsadoInfo writes as an ordinary
            ' property column.
            Return ReadRows(Of EntityObjects.Complementos.CLS_VehiculoUsadoInfo)(ConnectionString, BookName, "OperacionId = @o", {"@o"}, {OperationId}).FirstOrDefault()
        End Function
        ''' <summary>Stores the complement under its operation (replacing the one stored).</summary>
        Public Function Update(info As EntityObjects.Complementos.CLS_VehiculoUsadoInfo) As Integer
            Dim t = DataLayer.Functions.GetHeaderTableName(BookName, ConnectionString)
            ' The delete runs only when the book's table already exists; otherwise WriteRow makes
            ' the book; every row of the operation is removed before the new one is written.
            If Not String.IsNullOrEmpty(t) Then ExecuteNonQuery("DELETE FROM [" & t & "] WHERE OperacionId = @o", {"@o"}, {info.OperacionId})
            ' Returns the new NUM_DOC without updating info.Id.
            Return WriteRow(ConnectionString, BookName, info)
        End Function
    End Class
End Namespace

Namespace EntityObjects.Complementos
    Public Class CLS_VehiculoUsadoInfo
        Public Property Id As Integer
        ''' <summary>
        ''' OperacionId is a mapped property, so WriteRow stores it and CLS_VehiculosUsadosDAO can
        ''' filter on it.
        ''' </summary>
        Public Property OperacionId As Integer
        Public Property Version As String = "1.0"
        Public Property MontoAdquisicion As Decimal
        Public Property MontoEnajenacion As Decimal
        Public Property ClaveVehicular As String = ""
        Public Property Marca As String = ""
        Public Property Tipo As String = ""
        Public Property Modelo As String = ""
        Public Property NumeroMotor As String = ""
        Public Property NumeroSerie As String = ""
        Public Property NIV As String = ""
        Public Property Valor As Decimal
    End Class
End Namespace

Namespace BusinessLayer.Complementos
    Public Class CLS_ServiciosParcialesBAL
        ''' <summary>
        ''' The book name read by CLS_ServiciosPacialesDAO.
        ''' </summary>
        Public Const BookName As String = "eFact_ServiciosParciales"
    End Class

    ''' <summary>The CFDIs an operation relates (book eFact_DocumentoRelacion).</summary>
    Public Class CLS_DocumentoRelacionBAL
        ''' <summary>
        ''' Starts empty and is passed unchanged to ReadRows and WriteRow, so it must be set before
        ''' either method runs.
        ''' </summary>
        Public Property ConnectionString As String = ""
        Public Const BookName As String = "eFact_DocumentoRelacion"
        Public Function GetDocumentoRelacionTable(OperationBookId As Integer, OperationId As Integer) As List(Of CLS_DocumentoRelacionInfo)
            ' Unlike the complement books, this one is filtered on OperationBookId and
            ' OperationId, which are properties of CLS_DocumentoRelacionInfo, so Save writes them
            ' and reads fill them.
            Return ReadRows(Of CLS_DocumentoRelacionInfo)(ConnectionString, BookName, "OperationBookId = @b AND OperationId = @o", {"@b", "@o"}, {OperationBookId, OperationId})
        End Function
        Public Function Save(info As CLS_DocumentoRelacionInfo) As Integer
            ' Stores the new NUM_DOC in info.Id as well as returning it; saving the same object
            ' again adds another row, because Id is never written.
            info.Id = WriteRow(ConnectionString, BookName, info)
            Return info.Id
        End Function
    End Class
End Namespace

Public Class CLS_DocumentoRelacionInfo
    Public Property Id As Integer
    Public Property OperationBookId As Integer
    Public Property OperationId As Integer
    Public Property ComprobanteBookId As Integer
    Public Property ComprobanteId As Integer
    Public Property UUID As String = ""
    Public Property FolioSeries As String = ""
    Public Property FolioNumber As Integer
    Public Property InvoiceDate As Date
    Public Property FechaTimbrado As Date
    Public Property ReceptorRFC As String = ""
    Public Property ReceptorName As String = ""
    Public Property Moneda As String = ""
    Public Property Paridad As Double
    Public Property SubTotal As Double
    Public Property IVA As Double
    Public Property Total As Double
    Public Property TipoRelacion As String = ""
    ''' <summary>
    ''' Monto is Decimal, while the other amounts are Double.
    ''' </summary>
    Public Property Monto As Decimal
End Class

''' <summary>Notaries' complement books (rows keyed by OperationId).</summary>
Public Class CLS_DescInmueblesBAL
    ''' <summary>
    ''' Each book name is a public, writable field rather than a constant, so a caller may change it
    ''' on an instance.
    ''' </summary>
    Public m_BookName As String = "eFact_NotDescInmuebles"
End Class
Public Class CLS_DatosOperacionBAL
    Public m_BookName As String = "eFact_NotDatosOperacion"
End Class
Public Class CLS_DatosNotarioBAL
    Public m_BookName As String = "eFact_NotDatosNotario"
End Class
Public Class CLS_DatosAdquirientesBAL
    Public m_BookName As String = "eFact_NotDatosAdquirientes"
End Class
Public Class CLS_DatosEnajenantesBAL
    Public m_BookName As String = "eFact_NotDatosEnajenantes"
End Class
