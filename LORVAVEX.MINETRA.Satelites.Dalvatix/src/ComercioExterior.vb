' Written from the callers: the foreign-trade complement (CCE) of an operation, kept in three books
' (complement -> goods -> specific descriptions, each row linked to its parent's NUM_DOC by OperacionId).
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

Namespace EntityObjects.Complementos
    ''' <summary>
    ''' Holds the address shared by Emisor, Receptor and Destinatario. Every field starts as an
    ''' empty string, so a new object never hands Nothing to InsertCCE2. When read back, Dom fills
    ''' it from the columns named after each field plus a suffix.
    ''' </summary>
    Public Class CLS_Domicilio
        Public Property Calle As String = ""
        Public Property NumeroExterior As String = ""
        Public Property NumeroInterior As String = ""
        Public Property Colonia As String = ""
        Public Property Localidad As String = ""
        Public Property Referencia As String = ""
        Public Property Municipio As String = ""
        Public Property Estado As String = ""
        Public Property Pais As String = ""
        Public Property CodigoPostal As String = ""
    End Class

    ''' <summary>
    ''' Domicilio is created along with the object, so InsertCCE2 can read Emisor.Domicilio without
    ''' a null check. When a complement row is read, Dom(r, "Emisor") replaces it.
    ''' </summary>
    Public Class CLS_Emisor
        Public Property Curp As String = ""
        Public Property Domicilio As New CLS_Domicilio
    End Class

    ''' <summary>
    ''' Stored in the PropietarioNumRegIdTrib and ResidenciaFiscal columns. ResidenciaFiscal has no
    ''' prefix and holds at most 5 characters.
    ''' </summary>
    Public Class CLS_Propietario
        Public Property NumRegIdTrib As String = ""
        Public Property ResidenciaFiscal As String = ""
    End Class

    Public Class CLS_Receptor
        Public Property Curp As String = ""
        Public Property NumRegIdTrib As String = ""
        Public Property Domicilio As New CLS_Domicilio
    End Class

    ''' <summary>
    ''' The Destinatario address uses an empty suffix, so its columns are the bare names Calle, Pais
    ''' and so on. Rfc is limited to 13 characters.
    ''' </summary>
    Public Class CLS_Destinatario
        Public Property NumRegIdTrib As String = ""
        Public Property Rfc As String = ""
        Public Property Curp As String = ""
        Public Property Nombre As String = ""
        Public Property Domicilio As New CLS_Domicilio
    End Class

    ''' <summary>
    ''' Id is the NUM_DOC of the stored row, and 0 on a new object. InsertCCE2 writes a description
    ''' only when its Marca is not blank.
    ''' </summary>
    Public Class CLS_DescripcionEspecifica
        Public Property Id As Integer
        Public Property Marca As String = ""
        Public Property Modelo As String = ""
        Public Property SubModelo As String = ""
        Public Property NumeroSerie As String = ""
    End Class

    ''' <summary>
    ''' Id is the NUM_DOC of the goods row. On saving, an existing good is found by NoIdentificacion
    ''' within its complement. The Decimal amounts default to 0.
    ''' </summary>
    Public Class CLS_Mercancia
        Public Property Id As Integer
        Public Property NoIdentificacion As String = ""
        Public Property FraccionArancelaria As String = ""
        Public Property CantidadAduana As Decimal
        Public Property UnidadAduana As String = ""
        Public Property ValorUnitarioAduana As Decimal
        Public Property ValorDolares As Decimal
        Public Property DescripcionesEspecificas As New List(Of CLS_DescripcionEspecifica)
    End Class

    Public Class CLS_ComercioExteriorInfo
        Public Property Id As Integer
        ''' <summary>
        ''' The "1.1" default applies only to new objects. A complement read from a row takes the
        ''' stored text instead, even when that text is empty.
        ''' </summary>
        Public Property Version As String = "1.1"
        Public Property MotivoTraslado As String = ""
        Public Property TipoOperacion As String = ""
        Public Property ClaveDePedimento As String = ""
        Public Property CertificadoOrigen As Integer?
        Public Property NumCertificadoOrigen As String = ""
        Public Property NumeroExportadorConfiable As String = ""
        Public Property Incoterm As String = ""
        Public Property Subdivision As Integer?
        Public Property Observaciones As String = ""
        Public Property TipoCambioUSD As Decimal
        Public Property TotalUSD As Decimal
        Public Property Emisor As New CLS_Emisor
        Public Property Propietario As New CLS_Propietario
        Public Property Receptor As New CLS_Receptor
        Public Property Destinatario As New CLS_Destinatario
        Public Property Mercancias As New List(Of CLS_Mercancia)
    End Class
End Namespace

Namespace BusinessLayer.Complementos
    ''' <summary>
    ''' BookName is the book InsertCCE2 inserts or updates the complement row in. Its NUM_DOC
    ''' becomes the OperacionId of the goods.
    ''' </summary>
    Public Class CLS_ComercioExteriorBAL
        Public Const BookName As String = "eFact_ComercioExterior"
        ''' <summary>The three books of the complement (name:kind[:length] fields, N number, T text).</summary>
        Public Shared Function GetBookStructures(AssemblyName As String) As List(Of CLS_BookStructure)
            ' Builds the ten address fields with a suffix as 100-character text. For example,
            ' dom("Emisor") gives "CalleEmisor:T:100 NumeroExteriorEmisor:T:100 ..." and dom("")
            ' gives "Calle:T:100 ...". These names must match what InsertCCE2 writes and Dom
            ' reads.
            Dim dom = Function(s As String) String.Join(" ", {"Calle", "NumeroExterior", "NumeroInterior", "Colonia", "Localidad", "Referencia", "Municipio", "Estado", "Pais", "CodigoPostal"}.Select(Function(f) f & s & ":T:100"))
            ' The field lists are separated by spaces, so a field spec must contain no space. Each
            ' book has an OperacionId:N field that carries the parent row's NUM_DOC.
            Return New List(Of CLS_BookStructure) From {
                MOD_BookRows.BookStructure(AssemblyName, BookName, "Complemento de comercio exterior", "OperacionId:N OperacionBookId:N Version:T:5 MotivoTraslado:T:5 TipoOperacion:T:5 ClaveDePedimento:T:5 CertificadoOrigen:N " &
                    "NumCertificadoOrigen:T:50 NumeroExportadorConfiable:T:50 Incoterm:T:5 Subdivision:N Observaciones:T:300 TipoCambioUSD:N TotalUSD:N EmisorCurp:T:20 PropietarioNumRegIdTrib:T:40 " &
                    "ResidenciaFiscal:T:5 ReceptorCurp:T:20 ReceptorNumRegIdTrib:T:40 DestinatarioNumRegIdTrib:T:40 Rfc:T:13 DestinatarioCurp:T:20 Nombre:T:300 " & dom("Emisor") & " " & dom("Receptor") & " " & dom("")),
                MOD_BookRows.BookStructure(AssemblyName, CLS_MercanciaBAL.BookName, "Mercancías del comercio exterior", "OperacionId:N NoIdentificacion:T:100 FraccionArancelaria:T:20 CantidadAduana:N UnidadAduana:T:5 ValorUnitarioAduana:N ValorDolares:N"),
                MOD_BookRows.BookStructure(AssemblyName, CLS_DescripcionEspecificaBAL.BookName, "Descripciones específicas de las mercancías", "OperacionId:N Marca:T:35 Modelo:T:80 SubModelo:T:50 NumeroSerie:T:40")}
        End Function
    End Class
    Public Class CLS_MercanciaBAL
        Public Const BookName As String = "eFact_CCEMercancias"
    End Class
    Public Class CLS_DescripcionEspecificaBAL
        Public Const BookName As String = "eFact_CCEDescripciones"
    End Class
End Namespace

Namespace DataLayer.Complementos
    Public Class CLS_ComercioExteriorDAO
        Inherits CLS_BaseDataObject

        ''' <summary>
        ''' When the book has no configured table, this returns an empty row collection, so callers
        ''' get empty lists rather than a query error. The where text is inserted as raw SQL, so
        ''' values must go through names and values. ORDER BY NUM_DOC puts the lowest number first,
        ''' which is the element InsertCCE2 reuses at index 0.
        ''' </summary>
        Private Function Rows(book As String, where As String, names As String(), values As Object()) As DataRowCollection
            Dim t As String = Functions.GetHeaderTableName(book, ConnectionString)
            If String.IsNullOrEmpty(t) Then Return New DataTable().Rows
            Return ExecuteDatatable("SELECT * FROM [" & t & "] WHERE NUM_DOC > 0 AND " & where & " ORDER BY NUM_DOC", names, values).Rows
        End Function

        ''' <summary>
        ''' A missing column gives "" instead of an error. A DBNull value also becomes "" through
        ''' ToString, and text is trimmed.
        ''' </summary>
        Private Shared Function S(r As DataRow, c As String) As String
            Return If(r.Table.Columns.Contains(c), r(c).ToString().Trim(), "")
        End Function

        ''' <summary>
        ''' Gives 0 for a missing column or a null value. Any other value goes through CDec.
        ''' </summary>
        Private Shared Function D(r As DataRow, c As String) As Decimal
            Return If(r.Table.Columns.Contains(c) AndAlso Not IsDBNull(r(c)), CDec(r(c)), 0D)
        End Function

        ''' <summary>
        ''' Returns Nothing, not 0, when the column is missing or null, so an unset value stays
        ''' unset.
        ''' </summary>
        Private Shared Function I(r As DataRow, c As String) As Integer?
            If Not r.Table.Columns.Contains(c) OrElse IsDBNull(r(c)) Then Return Nothing
            Return CInt(r(c))
        End Function

        ''' <summary>
        ''' The suffix is appended to each field name. For example, suffix "Receptor" reads
        ''' CalleReceptor through CodigoPostalReceptor, and "" reads Calle through CodigoPostal.
        ''' </summary>
        Private Shared Function Dom(r As DataRow, suffix As String) As EntityObjects.Complementos.CLS_Domicilio
            Return New EntityObjects.Complementos.CLS_Domicilio With {.Calle = S(r, "Calle" & suffix), .NumeroExterior = S(r, "NumeroExterior" & suffix), .NumeroInterior = S(r, "NumeroInterior" & suffix),
                .Colonia = S(r, "Colonia" & suffix), .Localidad = S(r, "Localidad" & suffix), .Referencia = S(r, "Referencia" & suffix), .Municipio = S(r, "Municipio" & suffix),
                .Estado = S(r, "Estado" & suffix), .Pais = S(r, "Pais" & suffix), .CodigoPostal = S(r, "CodigoPostal" & suffix)}
        End Function

        ''' <summary>
        ''' Runs one more query per good to load the descriptions whose OperacionId equals that
        ''' good's NUM_DOC.
        ''' </summary>
        Private Function Mercancias(where As String, names As String(), values As Object()) As List(Of EntityObjects.Complementos.CLS_Mercancia)
            Dim l As New List(Of EntityObjects.Complementos.CLS_Mercancia)
            For Each r As DataRow In Rows(BusinessLayer.Complementos.CLS_MercanciaBAL.BookName, where, names, values)
                Dim m As New EntityObjects.Complementos.CLS_Mercancia With {.Id = CInt(r("NUM_DOC")), .NoIdentificacion = S(r, "NoIdentificacion"), .FraccionArancelaria = S(r, "FraccionArancelaria"),
                    .CantidadAduana = D(r, "CantidadAduana"), .UnidadAduana = S(r, "UnidadAduana"), .ValorUnitarioAduana = D(r, "ValorUnitarioAduana"), .ValorDolares = D(r, "ValorDolares")}
                For Each x As DataRow In Rows(BusinessLayer.Complementos.CLS_DescripcionEspecificaBAL.BookName, "OperacionId = @m", {"@m"}, {m.Id})
                    m.DescripcionesEspecificas.Add(New EntityObjects.Complementos.CLS_DescripcionEspecifica With {.Id = CInt(x("NUM_DOC")), .Marca = S(x, "Marca"), .Modelo = S(x, "Modelo"), .SubModelo = S(x, "SubModelo"), .NumeroSerie = S(x, "NumeroSerie")})
                Next
                l.Add(m)
            Next
            Return l
        End Function

        ''' <summary>
        ''' Each complement loads its goods, and each good loads its descriptions. Reading one
        ''' complement with 3 goods therefore runs 1 + 1 + 3 = 5 queries.
        ''' </summary>
        Private Function Complementos(where As String, names As String(), values As Object()) As List(Of EntityObjects.Complementos.CLS_ComercioExteriorInfo)
            Dim l As New List(Of EntityObjects.Complementos.CLS_ComercioExteriorInfo)
            For Each r As DataRow In Rows(BusinessLayer.Complementos.CLS_ComercioExteriorBAL.BookName, where, names, values)
                Dim c As New EntityObjects.Complementos.CLS_ComercioExteriorInfo With {.Id = CInt(r("NUM_DOC")), .Version = S(r, "Version"), .MotivoTraslado = S(r, "MotivoTraslado"),
                    .TipoOperacion = S(r, "TipoOperacion"), .ClaveDePedimento = S(r, "ClaveDePedimento"), .CertificadoOrigen = I(r, "CertificadoOrigen"), .NumCertificadoOrigen = S(r, "NumCertificadoOrigen"),
                    .NumeroExportadorConfiable = S(r, "NumeroExportadorConfiable"), .Incoterm = S(r, "Incoterm"), .Subdivision = I(r, "Subdivision"), .Observaciones = S(r, "Observaciones"),
                    .TipoCambioUSD = D(r, "TipoCambioUSD"), .TotalUSD = D(r, "TotalUSD")}
                ' These assignments replace the default Domicilio objects with ones built from the
                ' row.
                c.Emisor.Curp = S(r, "EmisorCurp") : c.Emisor.Domicilio = Dom(r, "Emisor")
                c.Propietario.NumRegIdTrib = S(r, "PropietarioNumRegIdTrib") : c.Propietario.ResidenciaFiscal = S(r, "ResidenciaFiscal")
                c.Receptor.Curp = S(r, "ReceptorCurp") : c.Receptor.NumRegIdTrib = S(r, "ReceptorNumRegIdTrib") : c.Receptor.Domicilio = Dom(r, "Receptor")
                c.Destinatario.NumRegIdTrib = S(r, "DestinatarioNumRegIdTrib") : c.Destinatario.Rfc = S(r, "Rfc") : c.Destinatario.Curp = S(r, "DestinatarioCurp")
                c.Destinatario.Nombre = S(r, "Nombre") : c.Destinatario.Domicilio = Dom(r, "")
                ' Goods are linked by OperacionId equal to this complement's NUM_DOC, not to the
                ' operation.
                c.Mercancias = Mercancias("OperacionId = @c", {"@c"}, {c.Id})
                l.Add(c)
            Next
            Return l
        End Function

        ''' <summary>The complements stored for the operation (book, number).</summary>
        Public Function GetComplementoByOperationId(OperationBookId As Integer, OperationId As Integer) As List(Of EntityObjects.Complementos.CLS_ComercioExteriorInfo)
            ' Matches the OperacionBookId and OperacionId that InsertCCE2 writes from the
            ' operation's BookId and Id.
            Return Complementos("OperacionBookId = @b AND OperacionId = @o", {"@b", "@o"}, {OperationBookId, OperationId})
        End Function

        ''' <summary>The complements an interface stored under its own operation id.</summary>
        Public Function GetComplementoByGenericId(OperationId As Integer) As List(Of EntityObjects.Complementos.CLS_ComercioExteriorInfo)
            ' Filters on OperacionId alone, so rows of any OperacionBookId with that number are
            ' returned.
            Return Complementos("OperacionId = @o", {"@o"}, {OperationId})
        End Function

        ''' <summary>The goods of complement ComercioExteriorId with that NoIdentificacion.</summary>
        Public Function GetComplementoByOperationId2(NoIdentificacion As String, ComercioExteriorId As Integer) As List(Of EntityObjects.Complementos.CLS_Mercancia)
            ' InsertCCE2 uses this to choose between updating and inserting a good. Each good
            ' returned also carries its descriptions, loaded by the extra query in Mercancias.
            Return Mercancias("NoIdentificacion = @n AND OperacionId = @c", {"@n", "@c"}, {NoIdentificacion, ComercioExteriorId})
        End Function
    End Class
End Namespace
