Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA.DataAccess

Namespace DataLayer
Public Class CLS_ContabilizaDalvatixDAL

    ''' <summary>
    ''' Runs a parameterized query on a new connection and returns the filled table. Fill opens and
    ''' closes the connection itself, and the Using blocks dispose the connection, command and
    ''' adapter even when the query throws. An SqlParameter can belong to only one command, so
    ''' callers build new parameter objects for every call.
    ''' </summary>
    Private Shared Function EjecutaConsulta(ByVal commandText As String, ByVal ParamArray parametros As SqlParameter()) As DataTable
        Dim tabla As New DataTable()
        ' Every helper in this class reads the same database, the one named by the system
        ' connection string.
        Using conexion As New SqlConnection(PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Using comando As New SqlCommand(commandText, conexion)
                comando.Parameters.AddRange(parametros)
                Using adaptador As New SqlDataAdapter(comando)
                    adaptador.Fill(tabla)
                End Using
            End Using
        End Using
        Return tabla
    End Function

    ''' <summary>
    ''' Finds the first header row of the folio in the header table of book PreFacturaBookId that
    ''' has isGenerated = 1 and num_doc &gt; 0. Returns Nothing when no row matches. The folio is
    ''' written into the SQL text rather than bound as a parameter.
    ''' </summary>
    Public Shared Function obtenFacturaDalvatix(ByVal FolioFactura As String, ByVal PreFacturaBookId As Integer) As DataRow
        Try

            Dim commandText As String = ""
            Dim myResult As DataTable = Nothing
            Dim myDataRow As DataRow = Nothing

            'Se obtiene el nombre de la tabla del catalogo de facturas
            Dim mybookId As Integer = PreFacturaBookId

            ' The table name comes from the book definition, so the query works for any book whose
            ' header table has FolioNumber, isGenerated and num_doc columns.
            Dim book As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = (New CoreFoundation.eBook.BusinessLayer.CLS_Book).GetBook(mybookId)

            Dim HeaderTableName As String = ""
            If book IsNot Nothing Then
                HeaderTableName = book.HeaderTableName
            End If

            commandText = "SELECT * FROM " & HeaderTableName
            ' Single quotes in the folio are doubled, so a folio A'1 becomes the literal 'A''1'
            ' and stays inside the string.
            commandText &= " WHERE FolioNumber = '" & Replace(FolioFactura, "'", "''") & "'"
            commandText &= " AND isGenerated = 1 AND num_doc>0"

            ' SqlHelper gets the finished text, with no parameters.
            myResult = SqlHelper.ExecuteDatatable(commandText, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            If myResult IsNot Nothing AndAlso myResult.Rows.Count > 0 Then
                ' Only the first match is kept; when several rows share the folio, the database's
                ' row order decides which one is used.
                myDataRow = myResult.Rows(0)
            End If

            Return myDataRow

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Returns the IVA amount of invoice SerieFactura-FolioFactura and writes its TotalAPagar to
    ''' TotalFactura. The series leads to the book through the efact_Folios table, and the book
    ''' leads to the header row through obtenFacturaDalvatix. Each missing step raises an exception
    ''' with its own message, and TotalFactura is left unchanged in those cases.
    ''' </summary>
    Public Function ObtenIvaFactura(ByVal SerieFactura As String, ByVal FolioFactura As String, ByRef TotalFactura As Double) As Double


        Dim bdm As CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA = New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
        ' efact_Folios is a book name; this call turns it into the physical header table that maps
        ' series to books.
        Dim tabla_folios As String = bdm.GetHeaderTableName("efact_Folios")

        If Not String.IsNullOrEmpty(tabla_folios) Then

            ' Only active folio rows with num_doc > 0 are matched against the series, with quotes
            ' doubled as in obtenFacturaDalvatix.
            Dim cmd As String = String.Format("select BookId from {0} where Series = '{1}' and Active = 1 and num_doc > 0", tabla_folios, Replace(SerieFactura, "'", "''"))
            Dim bookId As Integer = SqlHelper.ExecuteScalar(cmd, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            ' A bookId of 0 or less is treated as no book for the series.
            If bookId > 0 Then

                Dim row As DataRow = obtenFacturaDalvatix(FolioFactura, bookId)
                If row IsNot Nothing Then

                    Dim ivaDocumento As Double = 0

                    ' TOT_IvaImporteDET takes precedence over IvaCalculado, and a column that is
                    ' missing or DBNull falls through to the next. With TOT_IvaImporteDET = 16.00
                    ' and IvaCalculado = 15.99 the result is 16.00. With TOT_IvaImporteDET null it
                    ' is 15.99, and with both null it stays 0.
                    If row.Table.Columns.Contains("TOT_IvaImporteDET") AndAlso Not IsDBNull(row.Item("TOT_IvaImporteDET")) Then
                        ivaDocumento = row.Item("TOT_IvaImporteDET")
                    ElseIf row.Table.Columns.Contains("IvaCalculado") AndAlso Not IsDBNull(row.Item("IvaCalculado")) Then
                        ivaDocumento = row.Item("IvaCalculado")
                    End If

                    ' TotalAPagar is read with no DBNull check, so the header row is expected to
                    ' hold a value there.
                    TotalFactura = row.Item("TotalAPagar")

                    Return ivaDocumento

                Else
                    Throw New Exception(String.Format("No se encontraron los datos del documento [{0}-{1}].", SerieFactura, FolioFactura))
                End If

            Else
                Throw New Exception(String.Format("No se encontró el book de prefacturas de la serie [{0}].", SerieFactura))
            End If

        Else
            Throw New Exception(String.Format("No fue posible encontrar la tabla de encabezado del book [{0}].", tabla_folios))
        End If

    End Function

    Public Shared Function obtenFacturaCanceladaDalvatix(ByVal FolioFactura As String, ByVal PreFacturaBookId As Integer) As DataRow
        Try

            Dim commandText As String = ""
            Dim myResult As DataTable = Nothing
            Dim myDataRow As DataRow = Nothing

            'Se obtiene el nombre de la tabla del catalogo de facturas
            Dim mybookId As Integer = PreFacturaBookId

            Dim book As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = (New CoreFoundation.eBook.BusinessLayer.CLS_Book).GetBook(mybookId)

            Dim HeaderTableName As String = ""
            If book IsNot Nothing Then
                HeaderTableName = book.HeaderTableName
            End If

            commandText = "SELECT * FROM " & HeaderTableName
            commandText &= " WHERE FolioNumber = @Folio"
            commandText &= " AND isGenerated = 1 and isCancelled = 1 AND num_doc>0 "

            myResult = EjecutaConsulta(commandText, New SqlParameter("@Folio", FolioFactura))

            If myResult IsNot Nothing AndAlso myResult.Rows.Count > 0 Then
                ' Returns the first matching row, or Nothing.
                myDataRow = myResult.Rows(0)
            End If

            Return myDataRow

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Returns every ePoliza row that references the folio and series with TipoMovimiento F and
    ''' CveBusqueda1 FAC, or Nothing when there is none. Callers can use Is Nothing as the test for
    ''' absence.
    ''' </summary>
    Public Shared Function ExisteFacturaEnPolizas(ByVal FolioFactura As String, ByVal SerieFactura As String) As DataRow()
        Try

            Dim commandText As String = ""
            Dim myResult As DataTable = Nothing
            Dim myDataRowArr As DataRow() = Nothing

            commandText = "SELECT * FROM ePoliza"
            commandText += " WHERE NumReferencia=@Folio AND SerieReferencia = @Serie AND TipoMovimiento = 'F' AND CveBusqueda1 = 'FAC'"
            commandText += " AND num_doc>0"

            myResult = EjecutaConsulta(commandText, New SqlParameter("@Folio", FolioFactura), New SqlParameter("@Serie", SerieFactura))

            If myResult IsNot Nothing AndAlso myResult.Rows.Count > 0 Then
                ' Select() with no filter copies all rows of the table into an array.
                myDataRowArr = myResult.Select()
            End If

            Return myDataRowArr

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Public Shared Function Existe_CancelacionDeFacturaEnPolizas(ByVal FolioFactura As String, Optional ByVal SerieFactura As String = "") As DataRow()
        Try

            Dim commandText As String = ""
            Dim myResult As DataTable = Nothing
            Dim myDataRowArr As DataRow() = Nothing

            commandText = "SELECT * FROM ePoliza"
            commandText += " WHERE NumReferencia=@Folio AND SerieReferencia =@Serie AND TipoMovimiento = 'F' AND CveBusqueda1 = 'CAN'"
            commandText += " AND num_doc>0"

            myResult = EjecutaConsulta(commandText, New SqlParameter("@Folio", FolioFactura), New SqlParameter("@Serie", SerieFactura))

            If myResult IsNot Nothing AndAlso myResult.Rows.Count > 0 Then
                myDataRowArr = myResult.Select()
            End If

            Return myDataRowArr

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Unlike the invoice lookups, this matches the folio against NumPoliza rather than
    ''' NumReferencia and has no TipoMovimiento filter. The series is trimmed before binding, so "
    ''' A" matches SerieReferencia 'A'.
    ''' </summary>
    Public Shared Function Existe_NotaDeCreditoEnPolizas(ByVal FolioFactura As String, ByVal SerieFacrura As String) As DataRow()
        Try

            Dim commandText As String = ""
            Dim myResult As DataTable = Nothing
            Dim myDataRowArr As DataRow() = Nothing

            commandText = "SELECT * FROM ePoliza"
            commandText += " WHERE NumPoliza=@Folio AND CveBusqueda1 = 'FAC' and SerieReferencia = @Serie"
            commandText += " AND num_doc>0"

            myResult = EjecutaConsulta(commandText, New SqlParameter("@Folio", FolioFactura), New SqlParameter("@Serie", SerieFacrura.Trim))

            If myResult IsNot Nothing AndAlso myResult.Rows.Count > 0 Then
                myDataRowArr = myResult.Select()
            End If

            Return myDataRowArr

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Same as Existe_NotaDeCreditoEnPolizas, but for rows keyed CAN. A Nothing Serie throws on
    ''' Trim before any query runs.
    ''' </summary>
    Public Shared Function Existe_NotaDeCreditoCanceladaEnPolizas(ByVal FolioFactura As String, ByVal Serie As String) As DataRow()
        Try

            Dim commandText As String = ""
            Dim myResult As DataTable = Nothing
            Dim myDataRowArr As DataRow() = Nothing

            commandText = "SELECT * FROM ePoliza"
            commandText += " WHERE NumPoliza=@Folio AND CveBusqueda1 = 'CAN' and SerieReferencia = @Serie"
            commandText += " AND num_doc>0"

            myResult = EjecutaConsulta(commandText, New SqlParameter("@Folio", FolioFactura), New SqlParameter("@Serie", Serie.Trim))

            If myResult IsNot Nothing AndAlso myResult.Rows.Count > 0 Then
                myDataRowArr = myResult.Select()
            End If

            Return myDataRowArr

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Looks up clients by RFC in the header table of the eClient book. Every client sharing the
    ''' RFC is returned, in the order the database gives.
    ''' </summary>
    Public Shared Function obtenCliente(ByVal rfcFactura As String) As DataRow()
        Try

            Dim commandText As String = ""
            Dim myResult As DataTable = Nothing
            Dim myDataRowArr As DataRow() = Nothing

            'Se obtiene el nombre de la tabla del catalogo de clientes
            Dim book As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = (New CoreFoundation.eBook.BusinessLayer.CLS_Book).GetBook("eClient")
            Dim HeaderTableName As String = ""
            ' Unlike the folio lookups, book is used without a Nothing check, so an unknown
            ' eClient book ends in a NullReferenceException, which the Catch rethrows.
            HeaderTableName = book.HeaderTableName

            commandText = "SELECT * FROM " & HeaderTableName
            commandText &= " WHERE RFC = '" & Replace(rfcFactura, "'", "''") & "'"
            commandText &= " AND num_doc>0"

            myResult = SqlHelper.ExecuteDatatable(commandText, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            If myResult IsNot Nothing AndAlso myResult.Rows.Count > 0 Then
                myDataRowArr = myResult.Select()
            End If

            Return myDataRowArr

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Returns the eCuentaContable rows whose CveCtaContable equals the given key, or Nothing.
    ''' </summary>
    Public Shared Function obtenCuenta(ByVal CveCtaContable As String) As DataRow()
        Try

            Dim commandText As String = ""
            Dim myResult As DataTable = Nothing
            Dim myDataRowArr As DataRow() = Nothing

            commandText = "SELECT * FROM eCuentaContable"
            commandText += " WHERE CveCtaContable = '" & Replace(CveCtaContable, "'", "''") & "'"
            commandText += " AND num_doc>0"

            myResult = SqlHelper.ExecuteDatatable(commandText, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            If myResult IsNot Nothing AndAlso myResult.Rows.Count > 0 Then
                myDataRowArr = myResult.Select()
            End If

            Return myDataRowArr

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Reads eDepartamentoContable, comparing the given key with that table's CveCtaContable
    ''' column.
    ''' </summary>
    Public Shared Function obtenDepto(ByVal CveDeptoContable As String) As DataRow()
        Try

            Dim commandText As String = ""
            Dim myResult As DataTable = Nothing
            Dim myDataRowArr As DataRow() = Nothing

            commandText = "SELECT * FROM eDepartamentoContable"
            commandText += " WHERE CveCtaContable = '" & Replace(CveDeptoContable, "'", "''") & "'"
            commandText += " AND num_doc>0"

            myResult = SqlHelper.ExecuteDatatable(commandText, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            If myResult IsNot Nothing AndAlso myResult.Rows.Count > 0 Then
                myDataRowArr = myResult.Select()
            End If

            Return myDataRowArr

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Returns the detail rows of one invoice from the book's detail table, matched on NUM_DOC =
    ''' idEncabezadoFactura; for example, 42 selects the rows with NUM_DOC = 42. Returns Nothing
    ''' when there are none.
    ''' </summary>
    Public Shared Function obtenConceptosFactura(ByVal idEncabezadoFactura As Integer, ByVal PreFacturaBookId As Integer) As DataRow()
        Try

            Dim commandText As String = ""
            Dim myResult As DataTable = Nothing
            Dim myDataRowArr As DataRow() = Nothing

            'Se obtiene el nombre de la tabla del catalogo de facturas
            Dim mybookId As Integer = PreFacturaBookId
            Dim book As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = (New CoreFoundation.eBook.BusinessLayer.CLS_Book).GetBook(mybookId)

            Dim DetailTableName As String = ""
            If book IsNot Nothing Then
                DetailTableName = book.DetailTableName
            End If

            commandText = "SELECT * FROM " & DetailTableName
            commandText += " WHERE NUM_DOC > 0"
            ' The id is an Integer, so it is appended as a bare number without quotes.
            commandText += " AND NUM_DOC = " & idEncabezadoFactura
            ' ISNULL makes a missing flag count as 0, so rows with ExcluirDelCFD null or 0 are
            ' kept and rows with any other value are dropped.
            commandText += " AND ISNULL([ExcluirDelCFD],0) = 0"

            myResult = SqlHelper.ExecuteDatatable(commandText, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            If myResult IsNot Nothing AndAlso myResult.Rows.Count > 0 Then
                myDataRowArr = myResult.Select()
            End If

            Return myDataRowArr

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Looks up products by Clave in the header table of the eProduct book; like obtenCliente, it
    ''' uses the book without a Nothing check.
    ''' </summary>
    Public Shared Function obtenProducto(ByVal cveProducto As String) As DataRow()
        Try

            Dim commandText As String = ""
            Dim myResult As DataTable = Nothing
            Dim myDataRowArr As DataRow() = Nothing

            'Se obtiene el nombre de la tabla del catalogo de productos
            Dim book As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = (New CoreFoundation.eBook.BusinessLayer.CLS_Book).GetBook("eProduct")
            Dim HeaderTableName As String = ""
            HeaderTableName = book.HeaderTableName

            commandText = "SELECT * FROM " & HeaderTableName
            commandText &= " WHERE Clave = '" & Replace(cveProducto, "'", "''") & "'"
            commandText &= " AND num_doc>0"

            myResult = SqlHelper.ExecuteDatatable(commandText, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            If myResult IsNot Nothing AndAlso myResult.Rows.Count > 0 Then
                myDataRowArr = myResult.Select()
            End If

            Return myDataRowArr

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Resolves the account key of an invoice's client and returns the first client row's
    ''' CveCtaContable, trimmed. With a non-zero IDCliente the client is searched by RFC and
    ''' num_doc; otherwise by RFC alone. For example, IDCliente 7 and RFC X query RFC = 'X' and
    ''' num_doc = 7.
    ''' </summary>
    Public Shared Function obtenCveCtaContable(ByVal rowFactura As DataRow) As String
        Try

            Dim cveCtaContable As String = ""
            ' A DBNull IDCliente becomes 0, so it takes the RFC-only branch.
            Dim IDCliente As Integer = If(IsDBNull(rowFactura("IDCliente")), 0, CInt(rowFactura("IDCliente")))
            Dim rfcFactura As String = rowFactura("RFC")
            Dim rowClienteArr As DataRow()

            If IDCliente = 0 Then
                rowClienteArr = CLS_ContabilizaDalvatixDAL.obtenCliente(rfcFactura)
            Else
                rowClienteArr = CLS_ContabilizaDalvatixDAL.obtenCliente(rfcFactura, IDCliente)
            End If

            ' Both obtenCliente overloads return Nothing rather than an empty array, so this check
            ' turns an unknown client into an exception that names the RFC.
            If rowClienteArr Is Nothing Then
                Throw New Exception(String.Format("No se encontró el cliente [{0}].", rfcFactura))
            End If

            ' When several clients share the RFC in the RFC-only branch, the first row returned
            ' decides the account.
            cveCtaContable = rowClienteArr(0)("CveCtaContable").ToString.Trim

            Return cveCtaContable

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Overload of obtenCliente that narrows the RFC match to rows whose num_doc equals IDCliente.
    ''' </summary>
    Public Shared Function obtenCliente(ByVal rfcFactura As String, ByVal IDCliente As Integer) As DataRow()
        Try

            Dim commandText As String = ""
            Dim myResult As DataTable = Nothing
            Dim myDataRowArr As DataRow() = Nothing

            'Se obtiene el nombre de la tabla del catalogo de clientes
            Dim book As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = (New CoreFoundation.eBook.BusinessLayer.CLS_Book).GetBook("eClient")
            Dim HeaderTableName As String = ""
            HeaderTableName = book.HeaderTableName

            commandText = "SELECT * FROM " & HeaderTableName
            commandText &= " WHERE RFC = '" & Replace(rfcFactura, "'", "''") & "'"
            commandText &= " AND num_doc>0 and num_doc=" & IDCliente

            myResult = SqlHelper.ExecuteDatatable(commandText, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            If myResult IsNot Nothing AndAlso myResult.Rows.Count > 0 Then
                myDataRowArr = myResult.Select()
            End If

            Return myDataRowArr

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Sets one column of the header row with NUM_DOC = Num_doc in the header table of book
    ''' PreFacturaBookId. Campo and Valor go into the SQL text as given, so Valor must already be a
    ''' SQL literal. For example, Campo isCancelled with Valor 1 gives update T set isCancelled = 1
    ''' WHERE NUM_DOC = 42, while a text value must carry its own quotes, as in 'X'.
    ''' </summary>
    Public Shared Function SetFacturaByNumDoc(ByVal Num_doc As Integer, ByVal PreFacturaBookId As Integer, ByVal Campo As String, ByVal Valor As String) As DataRow()
        Try

            Dim commandText As String = ""
            Dim myResult As DataTable = Nothing
            Dim myDataRowArr As DataRow() = Nothing

            'Se obtiene el nombre de la tabla del catalogo de facturas

            Dim mybookId As Integer = PreFacturaBookId
            Dim book As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = (New CoreFoundation.eBook.BusinessLayer.CLS_Book).GetBook(mybookId)

            Dim HeaderTableName As String = ""
            If book IsNot Nothing Then
                HeaderTableName = book.HeaderTableName
            End If

            commandText = "update " & HeaderTableName
            commandText = commandText & " set " & Campo & " = " & Valor
            commandText &= " WHERE NUM_DOC = " & Num_doc.ToString

            ' The statement runs through ExecuteDatatable, and any rows it hands back are returned
            ' as an array, as in the lookups.
            myResult = SqlHelper.ExecuteDatatable(commandText, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            If myResult IsNot Nothing AndAlso myResult.Rows.Count > 0 Then
                myDataRowArr = myResult.Select()
            End If

            Return myDataRowArr

        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Class
End Namespace
