' Defines the eTAB17 book, a list of documents to pay, and writes, reads, filters, updates and
' deletes its rows. GetBookStructure builds the book definition from GetTemplateFieldCollection.
' GrabaDoctosGenerar turns each row of a caller's table into a new header row marked "N". For each
' row it gets the payment key from obtenTipoDoctoDePago, that key's description from
' obtenDescripTipoDocto, and the search key from the shared CveBusqueda field. CveBusqueda is
' instance state: obtenTipoDoctoDePago may write it and the caller reads it straight afterwards,
' so one instance must not serve two callers at once. CambiaStatusDoctosPago switches a document
' between unselected "N" and another status, and the two filtered readers split rows on SelPag17 =
' 'S' or 'N'.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer
Imports LORVAVEX.EVRERA.[GLOBAL]
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.EVRERA.DataAccess


Namespace BusinessLayer
Public Class CLS_GenDoctosPagoBAL
    ''' <summary>
    ''' Used as the book name, the header table name, the template description and the dataset name,
    ''' so changing it points every method here at a different book.
    ''' </summary>
    Public Const BookName As String = "eTAB17"
    Private Const TemplateVersion As String = "3.7.1.0"
    'Esta varaiable contendrá la CveBus que se obtiene de dtTAB20 cuando se va a 
    'realizar una póliza AUTOMATICA de cheque
    Public CveBusqueda As String = "CHE"

    ''' <summary>
    ''' The name and table values come from the BookName constant and are not queried; only the
    ''' field list is built by another method. Any failure is rethrown wrapped, so BookStruct is
    ''' returned only when construction succeeded.
    ''' </summary>
    Public Function GetBookStructure(ByVal AssemblyName As String) As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
        Dim BookStruct As CLS_BookStructure = Nothing
        Try
            'Obtengo la información del libro de la Base de datos.
            Dim bookInfo As New CLS_BookInfo
            bookInfo.Description = BookName
            bookInfo.HeaderTableName = BookName
            bookInfo.Name = BookName

            'Obtengo la definición del Template de la BD.
            Dim template As New CLS_Template
            template.Description = BookName
            template.Fields = GetTemplateFieldCollection()

            'Creo la instancia del Book Structure
            BookStruct = New CLS_BookStructure(AssemblyName, bookInfo, "Book para la captura:  eTAB17.", template)

        Catch ex As Exception
            ' The message is prefixed, as in "GetBookStructure: <original message>", and the
            ' original exception is kept as the inner exception.
            Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
        End Try
        Return BookStruct
    End Function

    ''' <summary>
    ''' Builds the 25 header fields of the template in screen order. Each field sits at X = 5, and Y
    ''' grows by 20 from 5 to 485, giving (485 - 5) / 20 + 1 = 25 slots. Each FieldName must match a
    ''' column name that GrabaDoctosGenerar writes or that the book table holds. Adding a field
    ''' means a new Y of 505, an Add call, and a matching column in the book.
    ''' </summary>
    Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
        Dim templateFieldCol As New CLS_Template_Field_Collection

        ' A new CLS_Template_Fields instance is created before each field is filled, so each Add
        ' receives a separate object rather than one shared object edited again.
        Dim templateField As New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 5
            .Description = "CveCon17"
            .FieldName = "CveCon17"
            ' Field types used in this list are CLAVE, NUMERO, FECHA and TEXTO.
            .FieldType = "CLAVE"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            ' "E"c is a Char literal, and every field in this list is placed in the same section.
            .SectionType = "E"c
            .TabIndex = 5
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 25
            .Description = "NumFol17"
            .FieldName = "NumFol17"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 10
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 45
            .Description = "NumPol17"
            .FieldName = "NumPol17"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 15
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 65
            .Description = "NumRes17"
            .FieldName = "NumRes17"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 20
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 85
            .Description = "CveBus17"
            .FieldName = "CveBus17"
            .FieldType = "CLAVE"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 105
            .Description = "FhaMov17"
            .FieldName = "FhaMov17"
            .FieldType = "FECHA"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 125
            .Description = "FhaDoc17"
            .FieldName = "FhaDoc17"
            .FieldType = "FECHA"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 145
            .Description = "RefMov17"
            .FieldName = "RefMov17"
            .FieldType = "TEXTO"
            .Hide = False
            ' Free-text fields get Length 200; key, number and date fields mostly use 50.
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 165
            .Description = "SelPag17"
            .FieldName = "SelPag17"
            .FieldType = "CLAVE"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 185
            .Description = "DesCon17"
            .FieldName = "DesCon17"
            .FieldType = "TEXTO"
            .Hide = False
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 205
            .Description = "FhaCor17"
            .FieldName = "FhaCor17"
            .FieldType = "FECHA"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 225
            .Description = "MontoOriginal"
            .FieldName = "MontoOriginal"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 245
            .Description = "Monto17"
            .FieldName = "Monto17"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 265
            .Description = "IVAoriginal"
            .FieldName = "IVAoriginal"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 285
            .Description = "IVAacreditable"
            .FieldName = "IVAacreditable"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)


        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 305
            .Description = "IdSupplier"
            .FieldName = "IdSupplier"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 325
            .Description = "RFCSupplier"
            .FieldName = "RFCSupplier"
            .FieldType = "TEXTO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 345
            .Description = "CveTipoDocto"
            .FieldName = "CveTipoDocto"
            .FieldType = "TEXTO"
            .Hide = False
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 365
            .Description = "DescripTipoDocto"
            .FieldName = "DescripTipoDocto"
            .FieldType = "TEXTO"
            .Hide = False
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)


        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 385
            .Description = "RetIVA"
            .FieldName = "RetIVA"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 405
            .Description = "RetISR"
            .FieldName = "RetISR"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)


        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 425
            .Description = "Ret4Fletes"
            .FieldName = "Ret4Fletes"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 445
            .Description = "RetIVAxArren"
            .FieldName = "RetIVAxArren"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 465
            .Description = "RetISRxArren"
            .FieldName = "RetISRxArren"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 200
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)


        templateField = New CLS_Template_Fields
        With templateField
            .Coord_X = 5
            .Coord_Y = 485
            .Description = "IdChequera17"
            .FieldName = "IdChequera17"
            .FieldType = "NUMERO"
            .Hide = False
            .Length = 50
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"c
            .TabIndex = 25
            .Width = 112
        End With
        templateFieldCol.Add(templateField)

        Return templateFieldCol
    End Function

    ''' <summary>
    ''' Each input row becomes one new eTAB17 header row, and all rows are written in a single
    ''' Update after the loop. The input table must have the columns CveCtaContable, FolioPoliza,
    ''' NumPoliza, NumReferencia, FechaPoliza, FechaDocumento, ReferenciaMovto, Descripcion,
    ''' Credito, SALDO_PENDIENTE, IVA_Factura, SALDOIVA_Factura, INV_IdSupplier and RFCSupplier. A
    ''' missing column makes the DataRow indexer throw. An empty table adds nothing, still calls
    ''' Update and returns True.
    ''' </summary>
    Public Function GrabaDoctosGenerar(ByVal dtPolizasGenerarDoctos As DataTable, ByVal FhaCorte As Date) As Boolean

        Dim bookDataSet As CLS_BookDataset
        Try
            ' The new rows are added to this dataset's HeaderTable and persisted only through its
            ' Update.
            bookDataSet = New CLS_BookDataset(BookName, "num_doc > 0")
            For Each dr As DataRow In dtPolizasGenerarDoctos.Rows
                Dim newRow As DataRow = bookDataSet.HeaderTable.NewRow
                ' Values are stored as trimmed strings, and the header table converts them to each
                ' column's type when they are assigned.
                newRow("CveCon17") = dr("CveCtaContable").ToString.Trim
                newRow("NumFol17") = dr("FolioPoliza").ToString.Trim
                newRow("NumPol17") = dr("NumPoliza").ToString.Trim

                newRow("NumRes17") = dr("NumReferencia").ToString.Trim
                newRow("FhaMov17") = dr("FechaPoliza").ToString.Trim

                ' FhaDoc17 is set from FechaDocumento first. The If below then writes
                ' FechaDocumentoDiasCredito over it when the input has that column, so the
                ' credit-day date wins when present.
                newRow("FhaDoc17") = dr("FechaDocumento").ToString.Trim
                If dtPolizasGenerarDoctos.Columns.Contains("FechaDocumentoDiasCredito") Then
                    newRow("FhaDoc17") = dr("FechaDocumentoDiasCredito").ToString.Trim
                Else
                    newRow("FhaDoc17") = dr("FechaDocumento").ToString.Trim
                End If

                newRow("RefMov17") = dr("ReferenciaMovto").ToString.Trim
                ' Every new row starts unselected, so it shows up in
                ' GetDocumentosTab17_NoSeleccionados until CambiaStatusDoctosPago changes it.
                newRow("SelPag17") = "N"
                newRow("DesCon17") = dr("Descripcion").ToString.Trim
                ' All rows written in one call share the same cut-off date.
                newRow("FhaCor17") = FhaCorte

                newRow("MontoOriginal") = dr("Credito").ToString.Trim

                ' "MONTO17" reaches the "Monto17" column because DataTable column lookup falls
                ' back to a case-insensitive match. The pending balance goes here, while the
                ' original credit goes to MontoOriginal.
                newRow("MONTO17") = dr("SALDO_PENDIENTE").ToString.Trim

                ' IIf evaluates both branches, which works here because ToString on DBNull returns
                ' an empty string. For example, a DBNull IVA_Factura stores 0, and 16.5 stores
                ' "16.5".
                newRow("IVAoriginal") = IIf(IsDBNull(dr("IVA_Factura")), 0, dr("IVA_Factura").ToString.Trim)

                newRow("IVAacreditable") = dr("SALDOIVA_Factura").ToString.Trim

                ' A row without a supplier id is stored with IdSupplier 0, not null.
                If IsDBNull(dr("INV_IdSupplier")) Then
                    newRow("IdSupplier") = 0
                Else
                    newRow("IdSupplier") = dr("INV_IdSupplier").ToString.Trim
                End If
                newRow("RFCSupplier") = dr("RFCSupplier").ToString.Trim

                'FORMA DE PAGO
                Dim CveCtaContable As String = dr("CveCtaContable").ToString.Trim
                CveBusqueda = "CHE"
                ' Returns the supplier's payment key or the default cheque account from cxpTab97.
                ' It can return Nothing when the supplier is not found and cxpTab97 has no rows,
                ' and it throws when the cheque configuration is missing, which aborts the whole
                ' batch.
                Dim cveTipoDocto As String = obtenTipoDoctoDePago(CveCtaContable)
                newRow("CveTipoDocto") = cveTipoDocto

                ' The same key is looked up among the chequeras. When it is not found, the
                ' placeholder text from obtenDescripTipoDocto is stored as the description.
                newRow("DescripTipoDocto") = obtenDescripTipoDocto(cveTipoDocto)

                ' CveBusqueda is read only after obtenTipoDoctoDePago, which may overwrite it from
                ' cxpTab20. It is reset to "CHE" before each row's lookup, so a row whose lookup
                ' leaves it untouched gets "CHE".
                newRow("CveBus17") = CveBusqueda

                ' Rows are held only in memory until the loop ends, so an exception on any row
                ' skips the Update and this call writes none of its rows.
                bookDataSet.HeaderTable.Rows.Add(newRow)
            Next
            'Actualiza la información obtenida a la tabla...
            bookDataSet.Update()

            'Regreso TRUE Si todo el proceso do de manera exitosa
            Return True

        Catch ex As Exception
            ' Rethrows to the caller, and the Update above is not reached.
            Throw ex
        End Try

    End Function


    ''' <summary>
    ''' Returns every eTAB17 document from the data layer, whatever its SelPag17 value.
    ''' </summary>
    Public Function GetDocumentosTab17() As DataTable
        Return CLS_GenDoctosPagoDAL.GetDocumentosTab17()
    End Function

    ''' <summary>
    ''' Clone copies only the columns, so the result has the same schema and holds only rows whose
    ''' SelPag17 is 'S'. When nothing matches, an empty table with those columns is returned.
    ''' </summary>
    Public Function GetDocumentosTab17_Seleccionados() As DataTable
        Try
            Dim dtTab17 As DataTable = CLS_GenDoctosPagoDAL.GetDocumentosTab17()

            Dim dtDocumentosAPagar As DataTable = dtTab17.Clone
            Dim drTab17() As DataRow = dtTab17.Select("SelPag17 ='S'")
            If Not drTab17 Is Nothing AndAlso drTab17.Count > 0 Then
                For Each drTab17row As DataRow In drTab17
                    ' ImportRow copies the row's values into the cloned table, because a row
                    ' already owned by dtTab17 cannot be added to another table.
                    dtDocumentosAPagar.ImportRow(drTab17row)
                Next
            End If

            Return dtDocumentosAPagar

        Catch ex As Exception
            Throw New Exception(String.Format("GetDocumentosTab17_Seleccionados: {0}", ex.Message), ex)
        End Try
    End Function

    ''' <summary>
    ''' Mirror of the selected reader with 'N'. Rows whose SelPag17 is null or any other value
    ''' appear in neither result.
    ''' </summary>
    Public Function GetDocumentosTab17_NoSeleccionados() As DataTable
        Try
            Dim dtTab17 As DataTable = CLS_GenDoctosPagoDAL.GetDocumentosTab17()

            Dim dtDocumentosAPagar As DataTable = dtTab17.Clone
            Dim drTab17() As DataRow = dtTab17.Select("SelPag17 ='N'")
            If Not drTab17 Is Nothing AndAlso drTab17.Count > 0 Then
                For Each drTab17row As DataRow In drTab17
                    dtDocumentosAPagar.ImportRow(drTab17row)
                Next
            End If

            Return dtDocumentosAPagar

        Catch ex As Exception
            Throw New Exception(String.Format("GetDocumentosTab17_NoSeleccionados: {0}", ex.Message), ex)
        End Try
    End Function


    ''' <summary>
    ''' Deletes eTAB17 documents through the data layer and returns its integer result.
    ''' </summary>
    Public Function BorraDocumentosTab17() As Integer
        Return CLS_GenDoctosPagoDAL.BorraDocumentosTab17()
    End Function

    ''' <summary>
    ''' Loads the book definition by name, opens a document and positions it on Num_Doc. When a
    ''' header row exists, it sets SelPag17 on the first one and saves. A Num_Doc with no header row
    ''' changes nothing, yet the method still returns True. StatusNuevo is stored as given, so only
    ''' "S" and "N" are recognised by the filtered readers above.
    ''' </summary>
    Public Function CambiaStatusDoctosPago(ByVal Num_Doc As Integer, ByVal StatusNuevo As String) As Boolean
        Dim bookInfo As CLS_BookInfo
        Dim bookBAL As CLS_Book
        Try
            bookBAL = New CLS_Book
            bookInfo = bookBAL.GetBook(BookName)
            Dim bookDoc As New CLS_Book_Document(bookInfo)

            With bookDoc

                bookDoc.SetNumDocto(Num_Doc)

                If bookDoc.dtEnc.Rows.Count > 0 Then
                    .dtEnc.Rows(0)("SelPag17") = StatusNuevo
                    .Save()
                End If
            End With
            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Deletes a single document by Id through the data layer and returns its integer result.
    ''' </summary>
    Public Function BorraUnDocumentoTab17(ByVal Id As Integer) As Integer
        Return CLS_GenDoctosPagoDAL.BorraUnDocumentoTab17(Id)
    End Function
    ''' <summary>
    ''' Returns the table structure that the data layer provides for eTAB17.
    ''' </summary>
    Public Function GetEstructuraTab17() As DataTable
        Return CLS_GenDoctosPagoDAL.GetEstructuraTab17()
    End Function


    ''' <summary>
    ''' Gets the payment key for a supplier's ledger account, with three outcomes. If the supplier
    ''' has no payment method, the key is the CveCon97 of the first cxpTab97 row. If it has one,
    ''' that method is returned as is, and a matching cxpTab20 row also sets CveBusqueda. If no
    ''' supplier matches, the key is again the cxpTab97 account. Single quotes in values are doubled
    ''' before being placed in the SQL, so O'Neil becomes 'O''Neil'.
    ''' </summary>
    Public Function obtenTipoDoctoDePago(ByVal CveCtaContable As String) As String
        Try
            Dim HeaderTableProv As String = Functions.GetHeaderTableName("eSupplier")
            ' Only active documents (num_doc > 0) are searched, and when several suppliers share
            ' the account only the first returned row is used.
            Dim drPro As DataTable = SqlHelper.ExecuteDatatable("SELECT * FROM " & HeaderTableProv & " WHERE CveCtaContable='" & Replace(CveCtaContable, "'", "''") & "' AND num_doc>0", CONFIG.SystemConnectionString)

            If Not drPro Is Nothing AndAlso drPro.Rows.Count > 0 Then
                Dim CveFormaPago As String = drPro.Rows(0)("cxpFormaPago").ToString.Trim

                'Si esta vacia la forma de pago asigna la forma de pago de cheques
                If String.IsNullOrEmpty(CveFormaPago) Then

                    'Obtiene el cve contable de la cuenta de Cheques
                    Dim dtChequeras As DataTable = Nothing
                    Dim HeaderTableCHK As String = Functions.GetHeaderTableName("cxpTab97")
                    ' There is no ORDER BY, so with several cheque configurations whichever row
                    ' comes back first supplies the account.
                    dtChequeras = SqlHelper.ExecuteDatatable("SELECT * FROM " & HeaderTableCHK & " WHERE num_doc>0", CONFIG.SystemConnectionString)
                    If Not dtChequeras Is Nothing Then
                        If dtChequeras.Rows.Count > 0 Then
                            Dim CveConChk As String = dtChequeras.Rows(0)("CveCon97").ToString.Trim
                            If String.IsNullOrEmpty(CveConChk) Then
                                ' An empty CveCon97 is treated as missing configuration and stops
                                ' the process instead of returning an empty key.
                                Throw New Exception("Falta configurar la Cuenta de Pago Default en book: dtTab97, configuración de Cheques.")
                            Else
                                Return CveConChk
                            End If
                        Else
                            Throw New Exception("No existe la Configuración de Cheques, No se pudo obtener Chequera Default.")
                        End If
                    Else
                        Throw New Exception("No existe Book dtTab97")
                    End If

                Else 'Pero si esta capturada la forma de pago, obtiene la cuenta CONTABLE...

                    Dim drTab20 As DataTable = Nothing
                    Dim HeaderTable20 As String = Functions.GetHeaderTableName("cxpTab20")
                    ' Looks up the payment method's own row by matching CveCon20 against the
                    ' supplier's cxpFormaPago.
                    drTab20 = SqlHelper.ExecuteDatatable("SELECT * FROM " & HeaderTable20 & " WHERE num_doc>0 and CveCon20= '" & Replace(CveFormaPago, "'", "''") & "'", CONFIG.SystemConnectionString)

                    If Not drTab20 Is Nothing AndAlso drTab20.Rows.Count > 0 Then
                        Dim CveBusqDefault As String = ""
                        ' This is the only place that changes CveBusqueda. An empty CveBusqDefault
                        ' also overwrites it, so that row gets "" in CveBus17 instead of "CHE".
                        CveBusqDefault = drTab20.Rows(0)("CveBusqDefault").ToString.Trim
                        CveBusqueda = CveBusqDefault
                    End If
                    ' The supplier's payment method is returned even when cxpTab20 has no match,
                    ' and CveBusqueda then keeps its earlier value.
                    Return CveFormaPago
                End If
            Else
                ' Supplier not found. Unlike the empty-payment-method branch, finding no cheque
                ' configuration here does not throw; execution falls through to Return Nothing.
                Dim drTab97 As DataTable = Nothing
                Dim HeaderTableCHK As String = Functions.GetHeaderTableName("cxpTab97")
                drTab97 = SqlHelper.ExecuteDatatable("SELECT * FROM " & HeaderTableCHK & " WHERE num_doc>0", CONFIG.SystemConnectionString)

                If Not drTab97 Is Nothing AndAlso drTab97.Rows.Count > 0 Then
                    Dim ctaCheques As String = drTab97.Rows(0)("CveCon97").ToString.Trim

                    If String.IsNullOrEmpty(ctaCheques) = True Then
                        Throw New Exception("Falta configurar la Cuenta de Pago Default en book: dtTab97, configuración de Cheques.")
                    Else
                        Return ctaCheques
                    End If
                End If
            End If

            ' Reached only when no supplier matched and cxpTab97 returned no rows or Nothing.
            Return Nothing

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Returns an Object: the chequera's NomBan20 when the key is found, otherwise a fixed
    ''' placeholder string. A lookup exception is rethrown to the caller.
    ''' </summary>
    Public Function obtenDescripTipoDocto(ByVal CveTipoDocto As String) As Object
        Try
            Dim BAL As New CLS_ChequerasBAL
            Dim ChequeraInfo As New CLS_ChequeraInfo

            ChequeraInfo = BAL.GetChequeraInfo(CveTipoDocto)
            If ChequeraInfo Is Nothing Then
                ' This text is stored as DescripTipoDocto by GrabaDoctosGenerar, so the row is
                ' still saved when no description is found.
                Return "<Descripción de FORMA DE PAGO no encontrada (book Chequeras)>"
            Else
                Return ChequeraInfo.NomBan20
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
End Namespace
