' Builds the eBook definition for the payment-document book eTAB17 and fills that book from
' accounting entries. GetBookStructure wraps the field layout from GetTemplateFieldCollection into
' a book structure. GrabaDoctosGenerar turns each input row into a new header row. It uses
' obtenTipoDoctoDePago and obtenDescripTipoDocto to choose the payment form, its description and a
' search key, then saves all rows in one Update. New rows start with SelPag17 set to "N";
' CambiaStatusDoctosPago changes that flag per document, and the Seleccionados and NoSeleccionados
' readers split the stored rows by it. The CveBusqueda field carries the search key from the
' lookup back to the row being built, so the lookup must run before the field is read.
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace BusinessLayer
Public Class CLS_GenDoctosPagoBAL
    Const TemplateVersion As String = "3.7.1.0"
    ''' <summary>
    ''' One name serves as book name, header table name and description in GetBookStructure, as the
    ''' dataset name in GrabaDoctosGenerar and as the GetBook key in CambiaStatusDoctosPago, so
    ''' changing it retargets all of them.
    ''' </summary>
    Public Const BookName As String = "eTAB17"

    ''' <summary>
    ''' Instance state. obtenTipoDoctoDePago overwrites it when a checkbook matches, and
    ''' GrabaDoctosGenerar sets it back to "CHE" before each row's lookup.
    ''' </summary>
    Public CveBusqueda As String = "CHE"

    ''' <summary>
    ''' Assembles book info and a template whose fields come from GetTemplateFieldCollection, then
    ''' hands both to the book structure with AssemblyName and a caption. Any failure is rethrown
    ''' wrapped, with the method name as a message prefix, so a normal return always carries a
    ''' constructed structure.
    ''' </summary>
    Public Function GetBookStructure(AssemblyName As String) As eBook.BusinessLayer.CLS_BookStructure
        Dim bs As eBook.BusinessLayer.CLS_BookStructure = Nothing
        Try

            'Obtiene la definicion del libro (Metadata)
            Dim bi As New CLS_BookInfo
            With bi
                .Description = BookName
                .HeaderTableName = BookName
                .Name = BookName
            End With


            Dim t As New CLS_Template

            With t
                .Description = BookName
                .Fields = GetTemplateFieldCollection()
            End With

            bs = New eBook.BusinessLayer.CLS_BookStructure(AssemblyName, bi, String.Format("Book para la captura:  {0}.", BookName), t)

        Catch ex As Exception
            Dim exMessage As String
            exMessage = String.Format("GetBookStructure: {0}", ex.Message)
            Throw New Exception(exMessage, ex)
        End Try
        Return bs
    End Function
    ''' <summary>
    ''' Returns 25 field definitions laid out in a single column at X=5, with Y rising by 20 from 5
    ''' to 485. Every field is visible, editable, 112 wide and in section "E". Lengths are 50 except
    ''' for the free-text fields and the retention amounts, which get 200. GrabaDoctosGenerar writes
    ''' into columns with these same names, so renaming a field here means renaming it there too.
    ''' </summary>
    Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
        Dim fields As New CLS_Template_Field_Collection


        Dim field As New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 5
            .Description = "CveCon17"
            .FieldName = "CveCon17"
            .FieldType = "CLAVE"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            ' TabIndex climbs 5, 10, 15, 20 for the first four fields; every field from CveBus17
            ' on shares 25, so among those the value gives no distinct order.
            .TabIndex = 5
            .Width = 112
        End With
        fields.Add(field)

        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 25
            .Description = "NumFol17"
            .FieldName = "NumFol17"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 10
            .Width = 112
        End With
        fields.Add(field)

        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 45
            .Description = "NumPol17"
            .FieldName = "NumPol17"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 15
            .Width = 112
        End With
        fields.Add(field)

        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 65
            .Description = "NumRes17"
            .FieldName = "NumRes17"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 20
            .Width = 112
        End With
        fields.Add(field)

        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 85
            .Description = "CveBus17"
            .FieldName = "CveBus17"
            .FieldType = "CLAVE"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)


        ' FhaMov17 and FhaDoc17 are typed FECHA, but GrabaDoctosGenerar fills them with trimmed
        ' text taken from the input row.
        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 105
            .Description = "FhaMov17"
            .FieldName = "FhaMov17"
            .FieldType = "FECHA"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)

        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 125
            .Description = "FhaDoc17"
            .FieldName = "FhaDoc17"
            .FieldType = "FECHA"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)

        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 145
            .Description = "RefMov17"
            .FieldName = "RefMov17"
            .FieldType = "TEXTO"
            .Hide = False
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)


        ' Holds "S" or "N": GrabaDoctosGenerar writes "N", and the two filtered readers select on
        ' exactly these values.
        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 165
            .Description = "SelPag17"
            .FieldName = "SelPag17"
            .FieldType = "CLAVE"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)

        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 185
            .Description = "DesCon17"
            .FieldName = "DesCon17"
            .FieldType = "TEXTO"
            .Hide = False
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)

        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 205
            .Description = "FhaCor17"
            .FieldName = "FhaCor17"
            .FieldType = "FECHA"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)

        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 225
            .Description = "MontoOriginal"
            .FieldName = "MontoOriginal"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)

        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 245
            .Description = "Monto17"
            .FieldName = "Monto17"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)

        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 265
            .Description = "IVAoriginal"
            .FieldName = "IVAoriginal"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)

        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 285
            .Description = "IVAacreditable"
            .FieldName = "IVAacreditable"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)

        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 305
            .Description = "IdSupplier"
            .FieldName = "IdSupplier"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)


        ' RFCSupplier, the five retention fields and IdChequera17 are defined here, but
        ' GrabaDoctosGenerar assigns none of them.
        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 325
            .Description = "RFCSupplier"
            .FieldName = "RFCSupplier"
            .FieldType = "TEXTO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)


        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 345
            .Description = "CveTipoDocto"
            .FieldName = "CveTipoDocto"
            .FieldType = "TEXTO"
            .Hide = False
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)

        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 365
            .Description = "DescripTipoDocto"
            .FieldName = "DescripTipoDocto"
            .FieldType = "TEXTO"
            .Hide = False
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)
        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 385
            .Description = "RetIVA"
            .FieldName = "RetIVA"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)

        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 405
            .Description = "RetISR"
            .FieldName = "RetISR"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)
        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 425
            .Description = "Ret4Fletes"
            .FieldName = "Ret4Fletes"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)
        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 445
            .Description = "RetIVAxArren"
            .FieldName = "RetIVAxArren"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)
        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 465
            .Description = "RetISRxArren"
            .FieldName = "RetISRxArren"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)

        field = New CLS_Template_Fields

        With field
            .Coord_X = 5
            .Coord_Y = 485
            .Description = "IdChequera17"
            .FieldName = "IdChequera17"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 25
            .Width = 112
        End With
        fields.Add(field)


        Return fields
    End Function
    ''' <summary>
    ''' Expects the columns CveCtaContable, FolioPoliza, NumPoliza, NumReferencia, FechaPoliza,
    ''' FechaDocumento, ReferenciaMovto, Descripcion, Credito, SALDO_PENDIENTE, IVA_Factura,
    ''' SALDOIVA_Factura and INV_IdSupplier; a missing one throws when its row is read. An empty
    ''' input table adds nothing, but Update still runs and the method returns True. Any exception,
    ''' including one from the payment-form lookup of a single row, leaves the loop before Update,
    ''' so this call saves none of its rows.
    ''' </summary>
    Public Function GrabaDoctosGenerar(dtPolizasGenerarDoctos As DataTable, FhaCorte As Date) As Boolean

        Dim Exitoso As Boolean = False

        Try

            ' Opens the eTAB17 book with the filter num_doc > 0; new rows wait in its header table
            ' in memory until Update.
            Dim tab17 As CLS_BookDataset = New CLS_BookDataset(BookName, "num_doc > 0")

            For Each dRow As DataRow In dtPolizasGenerarDoctos.Rows

                Dim DR_Tab17 As DataRow = tab17.HeaderTable.NewRow

                DR_Tab17("CveCon17") = dRow("CveCtaContable").ToString.Trim
                DR_Tab17("NumFol17") = dRow("FolioPoliza").ToString.Trim
                DR_Tab17("NumPol17") = dRow("NumPoliza").ToString.Trim
                DR_Tab17("NumRes17") = dRow("NumReferencia").ToString.Trim
                DR_Tab17("FhaMov17") = dRow("FechaPoliza").ToString.Trim
                DR_Tab17("FhaDoc17") = dRow("FechaDocumento").ToString.Trim
                ' FhaDoc17 was just written from FechaDocumento and is overwritten here. When the
                ' input has the optional FechaDocumentoDiasCredito column, that column's value
                ' wins for every row of the table.
                If dtPolizasGenerarDoctos.Columns.Contains("FechaDocumentoDiasCredito") Then
                    DR_Tab17("FhaDoc17") = dRow("FechaDocumentoDiasCredito").ToString.Trim
                Else
                    DR_Tab17("FhaDoc17") = dRow("FechaDocumento").ToString.Trim
                End If

                DR_Tab17("RefMov17") = dRow("ReferenciaMovto").ToString.Trim
                ' Every new document starts unselected, so it shows in
                ' GetDocumentosTab17_NoSeleccionados until CambiaStatusDoctosPago sets the flag to
                ' "S".
                DR_Tab17("SelPag17") = "N"
                DR_Tab17("DesCon17") = dRow("Descripcion").ToString.Trim
                ' All rows written by one call share the same cutoff date.
                DR_Tab17("FhaCor17") = FhaCorte

                DR_Tab17("MontoOriginal") = dRow("Credito").ToString.Trim
                ' MONTO17 reaches the Monto17 column because a DataRow lookup by column name falls
                ' back to a case-insensitive match.
                DR_Tab17("MONTO17") = dRow("SALDO_PENDIENTE").ToString.Trim
                ' A null IVA_Factura becomes 0, and other values are stored as trimmed text. Null
                ' Credito, SALDO_PENDIENTE or SALDOIVA_Factura are not special-cased and arrive as
                ' empty strings, since DBNull converts to an empty string.
                DR_Tab17("IVAoriginal") = IIf(IsDBNull(dRow("IVA_Factura")), 0, dRow("IVA_Factura").ToString.Trim)
                DR_Tab17("IVAacreditable") = dRow("SALDOIVA_Factura").ToString.Trim

                ' A row with no supplier gets IdSupplier 0 rather than null.
                If IsDBNull(dRow("INV_IdSupplier")) Then
                    DR_Tab17("IdSupplier") = 0
                Else
                    DR_Tab17("IdSupplier") = dRow("INV_IdSupplier").ToString.Trim
                End If
                Dim NumCtaContable As String = dRow("CveCtaContable").ToString.Trim
                CveBusqueda = "CHE"
                ' Each call runs two queries, so the lookup costs two round trips per input row
                ' with no caching between rows that share an account. The returned key is used
                ' both as CveTipoDocto and as the input for its description.
                Dim CveTipoDocto As String = obtenTipoDoctoDePago(NumCtaContable)
                DR_Tab17("CveTipoDocto") = CveTipoDocto
                DR_Tab17("DescripTipoDocto") = obtenDescripTipoDocto(CveTipoDocto)
                ' CveBusqueda is read only after obtenTipoDoctoDePago has run for this row,
                ' because that call may overwrite it. When the lookup takes a path that doesn't
                ' set it, the row gets "CHE".
                DR_Tab17("CveBus17") = CveBusqueda

                tab17.HeaderTable.Rows.Add(DR_Tab17)

            Next
            ' Persists every row added in the loop in a single call; nothing is written before
            ' this point.
            tab17.Update()
            Return True
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Passes the data-layer result through unchanged; unlike the filtered readers, it adds no
    ''' error wrapping.
    ''' </summary>
    Public Function GetDocumentosTab17() As DataTable
        Return CLS_GenDoctosPagoDAL.GetDocumentosTab17()
    End Function
    ''' <summary>
    ''' Reads all stored documents and copies those whose SelPag17 is "S" into a table with the same
    ''' schema, using Clone and ImportRow. Rows whose flag is neither "S" nor "N", or is null,
    ''' appear in neither this list nor the NoSeleccionados list. Errors are rethrown with the
    ''' method name prefixed, including the failure at Clone when the data layer returns Nothing.
    ''' </summary>
    Public Function GetDocumentosTab17_Seleccionados() As DataTable
        Try
            Dim dtTodos As DataTable = Nothing
            dtTodos = CLS_GenDoctosPagoDAL.GetDocumentosTab17()
            Dim dtSels As DataTable = dtTodos.Clone
            Dim Selecs() As DataRow = dtTodos.Select("SelPag17 ='S'")
            ' DataTable.Select returns an empty array rather than Nothing when no row matches, so
            ' a result with no selected rows still yields an empty table with the full schema.
            If Not Selecs Is Nothing Then
                If Selecs.Count > 0 Then
                    For Each row As DataRow In Selecs
                        dtSels.ImportRow(row)
                    Next
                End If
            End If
            Return dtSels
        Catch ex As Exception
            Dim exMessage As String = String.Format("GetDocumentosTab17_Seleccionados: {0}", ex.Message)
            Throw New Exception(exMessage, ex)
        End Try
    End Function
    ''' <summary>
    ''' Works like the selected variant, but keeps rows whose SelPag17 is "N", which includes every
    ''' row freshly written by GrabaDoctosGenerar.
    ''' </summary>
    Public Function GetDocumentosTab17_NoSeleccionados() As DataTable
        Try
            Dim dtTodos As DataTable = Nothing
            dtTodos = CLS_GenDoctosPagoDAL.GetDocumentosTab17()
            Dim dtSels As DataTable = dtTodos.Clone
            Dim Selecs() As DataRow = dtTodos.Select("SelPag17 ='N'")
            If Not Selecs Is Nothing Then
                If Selecs.Count > 0 Then
                    For Each row As DataRow In Selecs
                        dtSels.ImportRow(row)
                    Next
                End If
            End If
            Return dtSels
        Catch ex As Exception
            Dim exMessage As String = String.Format("GetDocumentosTab17_NoSeleccionados: {0}", ex.Message)
            Throw New Exception(exMessage, ex)
        End Try
    End Function
    Public Function BorraDocumentosTab17() As Integer
        Return CLS_GenDoctosPagoDAL.BorraDocumentosTab17
    End Function
    ''' <summary>
    ''' Loads the eTAB17 document numbered Num_Doc through the eBook layer, writes StatusNuevo into
    ''' SelPag17 of its first header row and saves. StatusNuevo isn't checked, and only "S" or "N"
    ''' make the document appear in one of the two filtered readers. When no header row is loaded,
    ''' nothing is saved but the method still returns True, so True doesn't confirm a change.
    ''' </summary>
    Public Function CambiaStatusDoctosPago(ByVal Num_Doc As Integer, ByVal StatusNuevo As String) As Boolean
        Try

            Dim bl As New eBook.BusinessLayer.CLS_Book
            Dim bi As eBook.EntityObjects.CLS_BookInfo = bl.GetBook(BookName)
            Dim d_TipoCambio As New eBook.BusinessLayer.CLS_Book_Document(bi)
            d_TipoCambio.SetNumDocto(Num_Doc)
            If d_TipoCambio.dtEnc.Rows.Count > 0 Then
                d_TipoCambio.dtEnc.Rows(0)("SelPag17") = StatusNuevo
                d_TipoCambio.Save()
            End If
            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function BorraUnDocumentoTab17(ByVal Id As Integer) As Integer
        Return CLS_GenDoctosPagoDAL.BorraUnDocumentoTab17(Id)
    End Function
    Public Function GetEstructuraTab17() As DataTable
        Return CLS_GenDoctosPagoDAL.GetEstructuraTab17
    End Function

    ''' <summary>
    ''' Chooses the payment form for an account along three paths. When a supplier in eSupplier has
    ''' this account and a non-empty cxpFormaPago, that value is returned. If cxpTab20 also has a
    ''' row whose CveCon20 equals it, CveBusqueda is set to that row's CveBusqDefault. When the
    ''' supplier's cxpFormaPago is empty, or no supplier matches, the CveCon97 of the first cxpTab97
    ''' row is returned instead, and CveBusqueda is left alone. Every error propagates to the
    ''' caller.
    ''' </summary>
    Public Function obtenTipoDoctoDePago(CveCtaContable As String) As String
        Try
            ' Se intenta obtener un valor para la Cuenta de Pago (CveCon17 ==> CveCon97) desde el libro de Proveedores, con la cuenta contable.
            Dim dt As DataTable
            ' The header table names are resolved at run time from the book names, so each query
            ' follows whatever table its book maps to.
            Dim NomTab20 As String = eBOOK.DataLayer.Functions.GetHeaderTableName("eSupplier")
            ' Single quotes in the account are doubled so the value stays inside its SQL literal.
            ' When several suppliers match, only the first row returned is used; the query has no
            ' ORDER BY.
            Dim SQL As String = "SELECT * FROM " & NomTab20 & " WHERE CveCtaContable='" & Replace(CveCtaContable, "'", "''") & "' AND num_doc>0"
            dt = Procnasa.dataaccess.Sqlhelper.ExecuteDatatable(SQL, procnasa.Global.Config.SystemConnectionstring)
            Dim CveCon97 As String
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then

                CveCon97 = dt(0)("cxpFormaPago").ToString.Trim

                ' Fallback for a supplier with an empty payment form: here a missing cxpTab97
                ' result, an empty one, or an empty CveCon97 each throws.
                If String.IsNullOrEmpty(CveCon97) Then
                    ' Si no se ha podido obtener un valor para la Cuenta de Pago, entonces se tomaría el valor por default, de Chequeras: dtTab97.
                    Dim dtTab97 As DataTable = Nothing
                    Dim NomTab97 As String = eBOOK.DataLayer.Functions.GetHeaderTableName("cxpTab97")

                    Dim SQL97 As String = "SELECT * FROM " & NomTab97 & " WHERE num_doc>0"
                    dtTab97 = Procnasa.dataaccess.Sqlhelper.ExecuteDatatable(SQL97, procnasa.Global.Config.SystemConnectionstring)

                    If Not dtTab97 Is Nothing Then
                        If dtTab97.Rows.Count > 0 Then
                            Dim CveTipoDocto2 As String = dtTab97.Rows(0)("CveCon97").ToString.Trim
                            If String.IsNullOrEmpty(CveTipoDocto2) Then
                                Throw New Exception("Falta configurar la Cuenta de Pago Default en book: dtTab97, configuración de Cheques.")
                            Else
                                ' Se regresa la Cuenta de Pago por Default
                                Return CveTipoDocto2
                            End If
                        Else
                            Throw New Exception("No existe la Configuración de Cheques, No se pudo obtener Chequera Default.")
                        End If
                    Else
                        Throw New Exception("No existe Book dtTab97")
                    End If
                Else

                    ' Se tiene un valor para la Cuenta de Pago: CveCon97, se regresa ese valor como CveTipoDocto (Forma de Pago).

                    ' Obtiene la Cve Busqueda Default desde el libro de Chequeras: dtTab20
                    Dim dtTab20 As DataTable = Nothing
                    Dim NomTab20_7 As String = eBOOK.DataLayer.Functions.GetHeaderTableName("cxpTab20")
                    ' For example, with cxpFormaPago "X1" and a cxpTab20 row whose CveCon20 is
                    ' "X1" and CveBusqDefault is "Y2", the method returns "X1" and the caller's
                    ' row gets CveBus17 "Y2". With no such cxpTab20 row it still returns "X1", and
                    ' the row keeps "CHE".
                    Dim SQL_1 As String = "SELECT * FROM " & NomTab20_7 & " WHERE num_doc>0 and CveCon20= '" & Replace(CveCon97, "'", "''") & "'"

                    dtTab20 = Procnasa.dataaccess.Sqlhelper.ExecuteDatatable(SQL_1, procnasa.Global.Config.SystemConnectionstring)
                    If Not dtTab20 Is Nothing AndAlso dtTab20.Rows.Count > 0 Then
                        ' This is the only path that changes CveBusqueda, and it takes the default
                        ' from the first matching checkbook row.
                        CveBusqueda = dtTab20(0)("CveBusqDefault").ToString.Trim
                    End If
                    Return CveCon97
                End If
            Else
                ' Fallback when no supplier matches: unlike the branch above, an absent or empty
                ' cxpTab97 result doesn't throw. Control falls through to return Nothing, and only
                ' an empty CveCon97 throws.
                Dim dtTab97 As DataTable = Nothing
                Dim NomTab97 As String = eBOOK.DataLayer.Functions.GetHeaderTableName("cxpTab97")
                Dim SQL97 As String = "SELECT * FROM " & NomTab97 & " WHERE num_doc>0"
                dtTab97 = Procnasa.dataaccess.Sqlhelper.ExecuteDatatable(SQL97, procnasa.Global.Config.SystemConnectionstring)
                If Not dtTab97 Is Nothing AndAlso dtTab97.Rows.Count > 0 Then
                    Dim CveTipoDocto2 As String = dtTab97.Rows(0)("CveCon97").ToString.Trim
                    If String.IsNullOrEmpty(CveTipoDocto2) Then
                        Throw New Exception("Falta configurar la Cuenta de Pago Default en book: dtTab97, configuración de Cheques.")
                    Else
                        ' Se regresa la Cuenta de Pago por Default
                        Return CveTipoDocto2
                    End If
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
        ' Reached only from the no-supplier branch when cxpTab97 yields no row.
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up the checkbook whose key is the given payment form and returns its NomBan20. When no
    ''' checkbook is found, it returns a fixed placeholder text instead of Nothing, so an unknown
    ''' form shows up as readable text in DescripTipoDocto.
    ''' </summary>
    Public Function obtenDescripTipoDocto(CveTipoDocto As String) As Object
        Try
            Dim oCHEQ_BAL As New CLS_ChequerasBAL
            Dim chequera As New EntityObjects.CLS_ChequeraInfo

            chequera = oCHEQ_BAL.GetChequeraInfo(CveTipoDocto)

            If Not chequera Is Nothing Then
                Return chequera.NomBan20
            Else
                Return "<Descripción de FORMA DE PAGO no encontrada (book Chequeras)>"
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
End Namespace
