#Region "'Imports"
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer


#End Region

Namespace DataLayer
Public Class CLS_ContabilizaDalvatixDAL

#Region "'Get"

#Region "'ObtenFacturaDalvatix"
    ''' <summary>
    ''' Método que obtiene la factura elegida
    ''' </summary>
    ''' <returns>Fila de DAtaTable con la informacion de la factura</returns>
    Shared Function obtenFacturaDalvatix(ByVal FolioFactura As String, ByVal PreFacturaBookId As Integer) As DataRow
        Try
            'Define el DataTable
            Dim tableData As DataTable = Nothing
            'Define el DataRow de retorno
            Dim returnRow As DataRow = Nothing

            ''Obtiene el DataTable
            Dim PFIntBookId As Integer = PreFacturaBookId
            Dim PFBookInfo As New CLS_BookInfo
            Dim PFBookDAL As New CLS_Book
            Dim PFHeaderTableName As String = ""

            PFBookInfo = PFBookDAL.GetBook(PFIntBookId)
            If PFBookInfo IsNot Nothing Then
                PFHeaderTableName = PFBookInfo.HeaderTableName
            End If


            'Obtiene el DataTable
            tableData = SqlHelper.ExecuteDatatable("SELECT * FROM " & PFHeaderTableName & " WHERE FolioNumber = '" + Replace(FolioFactura, "'", "''") + "' AND isGenerated = 1 AND num_doc>0", CONFIG.SystemConnectionString)
            'Obtiene el DataRow
            If Not tableData Is Nothing AndAlso tableData.Rows.Count > 0 Then
                ' The posting marks the row as the invoice screens' grids do.
                If Not tableData.Columns.Contains("EstatusImportacion") Then tableData.Columns.Add("EstatusImportacion", GetType(Boolean))
                If Not tableData.Columns.Contains("Mensaje") Then tableData.Columns.Add("Mensaje", GetType(String))
                returnRow = tableData.Rows(0)
            End If
            'Retorna
            Return returnRow

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Public Function ObtenIvaFactura(ByVal SerieFactura As String, ByVal FolioFactura As String, ByRef TotalFactura As Double) As Double
        Dim PreFacturaBook As New CLS_MAESTRA
        Dim PreFacturaTable As String = PreFacturaBook.GetHeaderTableName("efact_Folios")
        If Not String.IsNullOrEmpty(PreFacturaTable) Then
            Dim BookId As Integer = CInt(SqlHelper.ExecuteScalar(String.Format("select BookId from {0} where Series = '{1}' and Active = 1 and num_doc > 0", PreFacturaTable, Replace(SerieFactura, "'", "''")), CONFIG.SystemConnectionString))
            If BookId > 0 Then
                Dim preFactura As DataRow = obtenFacturaDalvatix(FolioFactura, BookId)
                If preFactura IsNot Nothing Then
                    Dim IVA As Double = 0
                    If preFactura.Table.Columns.Contains("TOT_IvaImporteDET") AndAlso Not IsDBNull(preFactura("TOT_IvaImporteDET")) Then
                        IVA = CDbl(preFactura("TOT_IvaImporteDET"))
                    ElseIf preFactura.Table.Columns.Contains("IvaCalculado") AndAlso Not IsDBNull(preFactura("IvaCalculado")) Then
                        IVA = CDbl(preFactura("IvaCalculado"))
                    End If
                    TotalFactura = CDbl(preFactura("TotalAPagar"))
                    Return IVA
                Else
                    Throw New Exception(String.Format("No se encontraron los datos del documento [{0}-{1}].", SerieFactura, FolioFactura))
                End If
            Else
                Throw New Exception(String.Format("No se encontró el book de prefacturas de la serie [{0}].", SerieFactura))
            End If
        Else
            Throw New Exception(String.Format("No fue posible encontrar la tabla de encabezado del book [{0}].", PreFacturaTable))
        End If
    End Function

#End Region

#Region "'ObtenFacturaCanceladaDalvatix"
    ''' <summary>
    ''' Método que obtiene la factura cancelada elegida
    ''' </summary>
    ''' <returns>Fila de DAtaTable con la informacion de la factura cancelada</returns>
    Shared Function obtenFacturaCanceladaDalvatix(ByVal FolioFactura As String, ByVal PreFacturaBookId As Integer) As DataRow
        Try
            'Define el DataTable
            Dim tableData As DataTable = Nothing
            'Define el DataRow de retorno
            Dim returnRow As DataRow = Nothing

            ''Obtiene el DataTable
            Dim PFIntBookId As Integer = PreFacturaBookId
            Dim PFBookInfo As New CLS_BookInfo
            Dim PFBookDAL As New CLS_Book
            Dim PFHeaderTableName As String = ""

            PFBookInfo = PFBookDAL.GetBook(PFIntBookId)
            If PFBookInfo IsNot Nothing Then
                PFHeaderTableName = PFBookInfo.HeaderTableName
            End If


            'Obtiene el DataTable
            tableData = SqlHelper.ExecuteDatatable("SELECT * FROM " & PFHeaderTableName & " WHERE FolioNumber = '" + Replace(FolioFactura, "'", "''") + "' AND isGenerated = 1 and isCancelled = 1 AND num_doc>0 ", CONFIG.SystemConnectionString)
            'Obtiene el DataRow
            If Not tableData Is Nothing AndAlso tableData.Rows.Count > 0 Then
                ' The posting marks the row as the invoice screens' grids do.
                If Not tableData.Columns.Contains("EstatusImportacion") Then tableData.Columns.Add("EstatusImportacion", GetType(Boolean))
                If Not tableData.Columns.Contains("Mensaje") Then tableData.Columns.Add("Mensaje", GetType(String))
                returnRow = tableData.Rows(0)
            End If
            'Retorna
            Return returnRow

        Catch ex As Exception
            Throw ex
        End Try

    End Function

#End Region


#Region "'Existe_FacturaEnPoliza"
    ''' <summary>
    ''' Método que ve si la factura está ya referenciada en una póliza
    ''' </summary>
    ''' <param name="FolioFactura">Indica el folio de factura</param>
    ''' <param name="SerieFactura">Indica la serie de factura</param>
    ''' <returns>Retorna un arreglo de filas (un DataRow) o vacío</returns>
    Shared Function ExisteFacturaEnPolizas(ByVal FolioFactura As String, ByVal SerieFactura As String) As DataRow()
        Try
            'Define el query a ejecutarse
            Dim Query As String = ""
            'Define el DataTable de respuesta
            Dim ReturnTable As DataTable = Nothing
            'Define el arreglo de DataRow de respuesta
            Dim ReturnArrayRow As DataRow() = Nothing

            'Crea query
            Query = "SELECT * FROM ePoliza"
            Query &= " WHERE NumReferencia='" & Replace(FolioFactura, "'", "''") & "' AND SerieReferencia = '" & Replace(SerieFactura, "'", "''") & "' AND TipoMovimiento = 'F' AND CveBusqueda1 = 'FAC'"
            Query &= " AND num_doc>0"
            'Ejecuta el query
            ReturnTable = SqlHelper.ExecuteDatatable(Query, CONFIG.SystemConnectionString)
            'Valida la respuesta
            If ReturnTable IsNot Nothing AndAlso ReturnTable.Rows.Count > 0 Then
                ReturnArrayRow = ReturnTable.Select
            End If
            'Retorna la respuesta
            Return ReturnArrayRow
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "'Existe_CancelacionDeFacturaEnPolizas"
    ''' <summary>
    ''' Método que ve si la factura está ya referenciada en una póliza
    ''' </summary>
    ''' <param name="FolioFactura">Indica el folio de factura</param>
    ''' <param name="SerieFactura">Indica la serie de factura</param>
    ''' <returns>Retorna un arreglo de filas (un DataRow) o vacío</returns>
    Shared Function Existe_CancelacionDeFacturaEnPolizas(ByVal FolioFactura As String, Optional SerieFactura As String = "") As DataRow()
        Try
            'Define el query a ejecutarse
            Dim Query As String = ""
            'Define el DataTable de respuesta
            Dim ReturnTable As DataTable = Nothing
            'Define el arreglo de DataRow de respuesta
            Dim ReturnArrayRow As DataRow() = Nothing

            'Crea query
            Query = "SELECT * FROM ePoliza"
            Query &= " WHERE NumReferencia='" & Replace(FolioFactura, "'", "''") & "' AND SerieReferencia ='" & Replace(SerieFactura, "'", "''") & "' AND TipoMovimiento = 'F' AND CveBusqueda1 = 'CAN'"
            Query &= " AND num_doc>0"
            'Ejecuta el query
            ReturnTable = SqlHelper.ExecuteDatatable(Query, CONFIG.SystemConnectionString)
            'Valida la respuesta
            If ReturnTable IsNot Nothing AndAlso ReturnTable.Rows.Count > 0 Then
                ReturnArrayRow = ReturnTable.Select
            End If
            'Retorna la respuesta
            Return ReturnArrayRow
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "'Existe_NotaDeCreditoEnPoliza"
    ''' <summary>
    ''' Método que ve si la Nota de credito está ya referenciada en una póliza
    ''' </summary>
    ''' <param name="FolioFactura">Indica el folio de factura</param>
    ''' <returns>Retorna un arreglo de filas (un DataRow) o vacío</returns>
    Shared Function Existe_NotaDeCreditoEnPolizas(ByVal FolioFactura As String, ByVal SerieFacrura As String) As DataRow()
        Try
            'Define el query a ejecutarse
            Dim Query As String = ""
            'Define el DataTable de respuesta
            Dim ReturnTable As DataTable = Nothing
            'Define el arreglo de DataRow de respuesta
            Dim ReturnArrayRow As DataRow() = Nothing

            'Crea query
            Query = "SELECT * FROM ePoliza"
            Query &= " WHERE NumPoliza='" & Replace(FolioFactura, "'", "''") & "' AND CveBusqueda1 = 'FAC' and SerieReferencia = '" & Replace(SerieFacrura.Trim, "'", "''") & "'"
            Query &= " AND num_doc>0"

            'Ejecuta el query
            ReturnTable = SqlHelper.ExecuteDatatable(Query, CONFIG.SystemConnectionString)
            'Valida la respuesta
            If ReturnTable IsNot Nothing AndAlso ReturnTable.Rows.Count > 0 Then
                ReturnArrayRow = ReturnTable.Select
            End If
            'Retorna la respuesta
            Return ReturnArrayRow
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "'Existe_NotaDeCreditoCanceladaEnPoliza"
    ''' <summary>
    ''' Método que ve si la Nota de credito cancelada está ya referenciada en una póliza
    ''' </summary>
    ''' <param name="FolioFactura">Indica el folio de factura</param>
    ''' <returns>Retorna un arreglo de filas (un DataRow) o vacío</returns>
    Shared Function Existe_NotaDeCreditoCanceladaEnPolizas(ByVal FolioFactura As String, ByVal Serie As String) As DataRow()
        Try
            'Define el query a ejecutarse
            Dim Query As String = ""
            'Define el DataTable de respuesta
            Dim ReturnTable As DataTable = Nothing
            'Define el arreglo de DataRow de respuesta
            Dim ReturnArrayRow As DataRow() = Nothing

            'Crea query
            Query = "SELECT * FROM ePoliza"
            Query &= " WHERE NumPoliza='" & Replace(FolioFactura, "'", "''") & "' AND CveBusqueda1 = 'CAN' and SerieReferencia = '" & Replace(Serie.Trim, "'", "''") & "'"
            Query &= " AND num_doc>0"

            'Ejecuta el query
            ReturnTable = SqlHelper.ExecuteDatatable(Query, CONFIG.SystemConnectionString)
            'Valida la respuesta
            If ReturnTable IsNot Nothing AndAlso ReturnTable.Rows.Count > 0 Then
                ReturnArrayRow = ReturnTable.Select
            End If
            'Retorna la respuesta
            Return ReturnArrayRow
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "'obtenCliente"
    ''' <summary>
    ''' Método que obtiene el cliente buscado
    ''' </summary>
    ''' <param name="rfcFactura">Indica el RFC a buscar</param>
    ''' <returns>Retorna un arreglo de filas (un DataRow) o vacío</returns>
    Shared Function obtenCliente(ByVal rfcFactura As String) As DataRow()
        Try
            'Define el DataTable
            Dim tableData As DataTable = Nothing
            'Define el arreglo de DataRow de retorno
            Dim returnArrayRow As DataRow() = Nothing

            'Obtiene el DataTable
            Dim bookinfo As CLS_BookInfo = New CLS_Book().GetBook("eClient")
            Dim tablename As String = ""
            tablename = bookinfo.HeaderTableName

            tableData = SqlHelper.ExecuteDatatable("SELECT * FROM " & tablename & " WHERE RFC = '" + Replace(rfcFactura, "'", "''") + "'" & " AND num_doc>0", CONFIG.SystemConnectionString)
            'Obtiene el DataRow
            If Not tableData Is Nothing AndAlso tableData.Rows.Count > 0 Then
                returnArrayRow = tableData.Select
            End If
            'Retorna
            Return returnArrayRow

        Catch ex As Exception
            Throw ex
        End Try

    End Function
#End Region

#Region "'obtenCuenta"
    ''' <summary>
    ''' Método que obtiene la cuenta elegida
    ''' </summary>
    ''' <param name="CveCtaContable">Indica la clave de Cuenta Contable</param>
    ''' <returns>Retorna un arreglo de filas (un DataRow) o vacío</returns>
    Shared Function obtenCuenta(ByVal CveCtaContable As String) As DataRow()
        Try
            'Define el DataTable
            Dim tableData As DataTable = Nothing
            'Define el arreglo de DataRow de retorno
            Dim returnArrayRow As DataRow() = Nothing

            'Obtiene el DataTable
            tableData = SqlHelper.ExecuteDatatable("SELECT * FROM eCuentaContable" & " WHERE CveCtaContable = '" + Replace(CveCtaContable, "'", "''") + "'" & " AND num_doc>0", CONFIG.SystemConnectionString)
            'Obtiene el DataRow
            If Not tableData Is Nothing AndAlso tableData.Rows.Count > 0 Then
                returnArrayRow = tableData.Select
            End If
            'Retorna
            Return returnArrayRow

        Catch ex As Exception
            Throw ex
        End Try

    End Function
#End Region

#Region "'obtenDepto"
    ''' <summary>
    ''' Método que obtiene el Depto elegido
    ''' </summary>
    ''' <param name="CveDeptoContable">Indica la clave de Depto Contable</param>
    ''' <returns>Retorna un arreglo de filas (un DataRow) o vacío</returns>
    Shared Function obtenDepto(ByVal CveDeptoContable As String) As DataRow()
        Try
            'Define el DataTable
            Dim tableData As DataTable = Nothing
            'Define el arreglo de DataRow de retorno
            Dim returnArrayRow As DataRow() = Nothing

            'Obtiene el DataTable
            tableData = SqlHelper.ExecuteDatatable("SELECT * FROM eDepartamentoContable" & " WHERE CveCtaContable = '" + Replace(CveDeptoContable, "'", "''") + "'" & " AND num_doc>0", CONFIG.SystemConnectionString)
            'Obtiene el DataRow
            If Not tableData Is Nothing AndAlso tableData.Rows.Count > 0 Then
                returnArrayRow = tableData.Select
            End If
            'Retorna
            Return returnArrayRow

        Catch ex As Exception
            Throw ex
        End Try

    End Function
#End Region


#Region "'obtenCuentaFlujo"
    ''' <summary>
    ''' Método que obtiene la cuenta de Flujo elegida
    ''' </summary>
    ''' <param name="CveFlujo">Indica la clave de Cuenta Contable</param>
    ''' <returns>Retorna un arreglo de filas (un DataRow) o vacío</returns>
    Shared Function obtenCuentaFlujo(ByVal CveFlujo As String) As DataRow()
        Try
            'Define el DataTable
            Dim tableData As DataTable = Nothing
            'Define el arreglo de DataRow de retorno
            Dim returnArrayRow As DataRow() = Nothing

            'Obtiene el DataTable
            Dim bookinfo As CLS_BookInfo = New CLS_Book().GetBook("eCuentaFlujo")
            Dim tablename As String = ""
            tablename = bookinfo.HeaderTableName

            tableData = SqlHelper.ExecuteDatatable("SELECT * FROM " & tablename & " WHERE CveCtaContable = '" + Replace(CveFlujo, "'", "''") & "'" & " AND num_doc > 0", CONFIG.SystemConnectionString)
            'Obtiene el DataRow
            If Not tableData Is Nothing AndAlso tableData.Rows.Count > 0 Then
                returnArrayRow = tableData.Select
            End If
            'Retorna
            Return returnArrayRow

        Catch ex As Exception
            Throw ex
        End Try

    End Function
#End Region

#Region "'obtenConceptosFactura"

    ''' <summary>
    ''' Método que obtiene los Conceptos de la factura
    ''' </summary>
    ''' <param name="idEncabezadoFactura">Indica el Id de la factura</param>
    ''' <returns>Retorna un arreglo de filas (un DataRow) o vacío donde cada fila indica un concepto</returns>
    Shared Function obtenConceptosFactura(ByVal idEncabezadoFactura As Integer, ByVal PreFacturaBookId As Integer) As DataRow()
        Try
            'Define el DataTable
            Dim tableData As DataTable = Nothing
            'Define el arreglo de DataRow de retorno
            Dim returnArrayRow As DataRow() = Nothing

            ''Obtiene el DataTable
            Dim PFIntBookId As Integer = PreFacturaBookId
            Dim PFBookInfo As New CLS_BookInfo
            Dim PFBookDAL As New CLS_Book
            Dim PFDetailTableName As String = ""

            PFBookInfo = PFBookDAL.GetBook(PFIntBookId)
            If PFBookInfo IsNot Nothing Then
                PFDetailTableName = PFBookInfo.DetailTableName
            End If

            tableData = SqlHelper.ExecuteDatatable("SELECT * FROM " & PFDetailTableName & " WHERE NUM_DOC > 0" & " AND NUM_DOC = " & CStr(idEncabezadoFactura) + " AND ISNULL([ExcluirDelCFD],0) = 0", CONFIG.SystemConnectionString)
            ' The lines' retained taxes, as the operation book names them.
            If Not tableData.Columns.Contains("IsrRetImporteDET") Then tableData.Columns.Add("IsrRetImporteDET", GetType(Decimal), "ISRRetImporte")
            If Not tableData.Columns.Contains("IvaRetImporteDET") Then tableData.Columns.Add("IvaRetImporteDET", GetType(Decimal), "IVARetImporte")
            'Obtiene el DataRow
            If Not tableData Is Nothing AndAlso tableData.Rows.Count > 0 Then
                returnArrayRow = tableData.Select
            End If
            'Retorna
            Return returnArrayRow

        Catch ex As Exception
            Throw ex
        End Try

    End Function

#End Region

#Region "'obtenProducto"
    ''' <summary>
    ''' Método que obtiene el Producto buscado
    ''' </summary>
    ''' <param name="cveProducto">Indica la clave de Producto a buscar</param>
    ''' <returns>Retorna un arreglo de filas (un DataRow) o vacío</returns>
    Shared Function obtenProducto(ByVal cveProducto As String) As DataRow()
        Try
            'Define el DataTable
            Dim tableData As DataTable = Nothing
            'Define el arreglo de DataRow de retorno
            Dim returnArrayRow As DataRow() = Nothing

            'Obtiene el DataTable
            Dim bookinfo As CLS_BookInfo = New CLS_Book().GetBook("eProduct")
            Dim tablename As String = ""
            tablename = bookinfo.HeaderTableName

            tableData = SqlHelper.ExecuteDatatable("SELECT * FROM " & tablename & " WHERE Clave = '" + Replace(cveProducto, "'", "''") + "'" & " AND num_doc>0", CONFIG.SystemConnectionString)
            'Obtiene el DataRow
            If Not tableData Is Nothing AndAlso tableData.Rows.Count > 0 Then
                returnArrayRow = tableData.Select
            End If
            'Retorna
            Return returnArrayRow

        Catch ex As Exception
            Throw ex
        End Try

    End Function
#End Region

#Region "obtenCveCtaContable"
    ''' <summary>
    ''' Obtiene la Cuenta Contable a partir de la factura
    ''' </summary>
    Shared Function obtenCveCtaContable(ByVal rowFactura As DataRow) As String
        Try
            Dim IDCliente As Integer = 0
            If Not IsDBNull(rowFactura("IDCliente")) Then IDCliente = CInt(rowFactura("IDCliente"))
            Dim RFC As String = CStr(rowFactura("RFC"))
            Dim rowsCliente As DataRow()
            If IDCliente = 0 Then
                rowsCliente = obtenCliente(RFC)
            Else
                rowsCliente = obtenCliente(RFC, IDCliente)
            End If

            If rowsCliente Is Nothing OrElse rowsCliente.Length = 0 Then
                Throw New Exception(String.Format("No se encontró el cliente [{0}] con id [{1}].", RFC, IDCliente))
            End If

            Return rowsCliente(0)("CveCtaContable").ToString.Trim()

        Catch ex As Exception
            Throw ex
        End Try

    End Function
#End Region

#Region "'obtenCliente"
    ''' <summary>
    ''' Método que obtiene el cliente buscado
    ''' </summary>
    ''' <param name="rfcFactura">Indica el RFC a buscar</param>
    ''' <returns>Retorna un arreglo de filas (un DataRow) o vacío</returns>
    Shared Function obtenCliente(ByVal rfcFactura As String, ByVal IDCliente As Integer) As DataRow()
        Try
            'Define el DataTable
            Dim tableData As DataTable = Nothing
            'Define el arreglo de DataRow de retorno
            Dim returnArrayRow As DataRow() = Nothing

            'Obtiene el DataTable
            Dim bookinfo As CLS_BookInfo = New CLS_Book().GetBook("eClient")
            Dim tablename As String = ""

            tablename = bookinfo.HeaderTableName

            tableData = SqlHelper.ExecuteDatatable("SELECT * FROM " & tablename & " WHERE RFC = '" + Replace(rfcFactura, "'", "''") + "'" & " AND num_doc>0 and num_doc=" & CStr(IDCliente), CONFIG.SystemConnectionString)
            'Obtiene el DataRow
            If Not tableData Is Nothing AndAlso tableData.Rows.Count > 0 Then
                returnArrayRow = tableData.Select
            End If
            'Retorna
            Return returnArrayRow

        Catch ex As Exception
            Throw ex
        End Try

    End Function
#End Region

#Region "'SetFacturaByNumDoc"

    ''' <summary>
    ''' Método que marca la factura como procesada
    ''' </summary>
    ''' <param name="Num_doc">Indica la Factura a marcar como procesada</param>
    ''' <returns>Retorna un arreglo de filas (un DataRow) o vacío</returns>
    Shared Function SetFacturaByNumDoc(Num_doc As Integer, ByVal PreFacturaBookId As Integer, ByVal Campo As String, ByVal Valor As String) As DataRow()
        Try
            'Define el query a ejecutarse
            Dim Query As String = ""
            'Define el DataTable de respuesta_True
            Dim ReturnTable As DataTable = Nothing
            'Define el arreglo de DataRow de respuesta_True
            Dim ReturnArrayRow As DataRow() = Nothing

            ''Obtiene el DataTable
            Dim PFIntBookId As Integer = PreFacturaBookId
            Dim PFBookInfo As New CLS_BookInfo
            Dim PFBookDAL As New CLS_Book
            Dim PFHeaderTableName As String = ""

            PFBookInfo = PFBookDAL.GetBook(PFIntBookId)
            If PFBookInfo IsNot Nothing Then
                PFHeaderTableName = PFBookInfo.HeaderTableName
            End If

            Query = "update " & PFHeaderTableName
            Query &= " set " & Campo & " = " & Valor
            Query &= " WHERE NUM_DOC = " & Num_doc.ToString
            'Ejecuta el query
            ReturnTable = SqlHelper.ExecuteDatatable(Query, CONFIG.SystemConnectionString)
            'Valida la respuesta
            If ReturnTable IsNot Nothing AndAlso ReturnTable.Rows.Count > 0 Then
                ReturnArrayRow = ReturnTable.Select
            End If
            'Retorna la respuesta
            Return ReturnArrayRow
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#End Region
End Class
End Namespace
