' Maps a generic SQL interface record onto an invoice operation and then stores the data that
' hangs off that operation. SetValuesToOperation fills a CLS_OperacionInfo in place. Along the way
' it resolves a bank account for "PUE" payments, merges the receptor email with the configured
' default mail, and turns related-document entries into UUIDs. Once the operation has an Id and
' BookId, AddDocumentosRelacion saves one relation row per related UUID, and
' AddAditionalFieldsToOperacion copies user columns outside the fixed field lists into the book
' document. For that copy, GetAdditionalFields finds the extra columns and
' VerifyPrefacturaStructure extends the template before the document is built. The remaining
' helpers read interface tables by date range, choose a company configuration by RFC, pick an
' addenda and link a used-vehicle complement, sharing the lazily created m_InterfaseDAO and the
' global gGeneralConfig and gSystemConfig settings.
Imports System.Collections.Specialized
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer.Interfaces
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects.Complementos
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer.Complementos
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Complementos
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.GLOBAL
Imports CFDLib.v3._3.vbCFD

Namespace BusinessLayer.Interfase


    Partial Public Class CLS_InterfaseGenericSQLBAL
        Implements IDalvatixGenericSQLInterfase



#Region "AccessProperty"
        ''' <summary>
        ''' Plain accessor over the m_conv field: it does no validation and stores the DataTable
        ''' reference exactly as given.
        ''' </summary>
        Public Property conv() As DataTable
            Get
                Return m_conv
            End Get
            Set(ByVal Value As DataTable)
                m_conv = Value
            End Set
        End Property

#End Region


        ''' <summary>
        ''' Overwrites OperationInfo field by field from the interface record. The order matters:
        ''' Receptor must be assigned before the email merge, and TipoRelacionCFDIRelacionado before
        ''' the UUID resolution that may later clear it.
        ''' </summary>
        Public Sub SetValuesToOperation(ByVal SQLOperacionInfo As CLS_InterfaseGenericOperationInfo, ByVal OperationInfo As CLS_OperacionInfo) Implements IDalvatixGenericSQLInterfase.SetValuesToOperation
            OperationInfo.FolioSerie = SQLOperacionInfo.FolioSerie
            OperationInfo.FolioNumber = SQLOperacionInfo.FolioNumber
            ' InvoiceDate and FechaFactura both receive the same interface date.
            OperationInfo.InvoiceDate = SQLOperacionInfo.FechaFactura
            OperationInfo.FechaFactura = SQLOperacionInfo.FechaFactura
            OperationInfo.FormaPago = SQLOperacionInfo.FormaPago
            OperationInfo.CondicionesPago = SQLOperacionInfo.CondicionesPago
            OperationInfo.MetodoPago = SQLOperacionInfo.MetodoPago
            ' Only an exact "PUE" method looks up a payment account and may set GenPago; for any
            ' other method CveCtaContablePago and GenPago keep whatever they already held.
            If OperationInfo.MetodoPago = "PUE" Then
                OperationInfo.CveCtaContablePago = gGeneralConfig.CuentaPagoDefault
                ' A configured default account shorter than 10 characters is treated as unusable.
                ' For example, "1020" (length 4) falls through to the lookup by the description
                ' "banco".
                If String.IsNullOrEmpty(OperationInfo.CveCtaContablePago) OrElse OperationInfo.CveCtaContablePago.Length < 10 Then
                    ' The DAO is created on first need and kept in the field, so later calls on
                    ' the same instance reuse it.
                    If m_InterfaseDAO Is Nothing Then m_InterfaseDAO = New CLS_GenericSQLInterfaseDAO
                    OperationInfo.CveCtaContablePago = m_InterfaseDAO.GetCuentaByDescripcion("banco")
                End If
                ' GenPago is only ever switched to True here, never to False, so it is set only
                ' when an account was actually found.
                If Not String.IsNullOrEmpty(OperationInfo.CveCtaContablePago) Then OperationInfo.GenPago = True
            End If
            OperationInfo.MotivoDescuento = SQLOperacionInfo.MotivoDescuento
            OperationInfo.Moneda = SQLOperacionInfo.Moneda
            OperationInfo.Paridad = SQLOperacionInfo.Paridad
            OperationInfo.NumeroOrden = SQLOperacionInfo.NumeroOrden
            OperationInfo.NumeroControl = SQLOperacionInfo.NumeroControl
            OperationInfo.NumeroRemision = SQLOperacionInfo.NumeroRemision
            OperationInfo.ExpedidoEn = SQLOperacionInfo.Sucursal
            OperationInfo.Receptor = SQLOperacionInfo.Receptor
            OperationInfo.EntregarA = SQLOperacionInfo.EntregarA
            OperationInfo.Impresiones = SQLOperacionInfo.Impresiones
            OperationInfo.Subtotal = SQLOperacionInfo.Subtotal
            OperationInfo.DescuentoPorciento = SQLOperacionInfo.DescuentoPorciento
            OperationInfo.DescuentoImporte = SQLOperacionInfo.DescuentoImporte
            OperationInfo.IvaRetenido = SQLOperacionInfo.IvaRetenido
            OperationInfo.IsrRetenido = SQLOperacionInfo.IsrRetenido

            OperationInfo.IepsImporte = SQLOperacionInfo.IepsImporte
            OperationInfo.IepsPorciento = SQLOperacionInfo.IepsPorciento
            OperationInfo.TasaIva = SQLOperacionInfo.TasaIva
            OperationInfo.TotalIva = SQLOperacionInfo.TotalIva
            OperationInfo.TotalImporte = SQLOperacionInfo.TotalImporte
            OperationInfo.ISHPorciento = SQLOperacionInfo.ISHPorciento
            OperationInfo.ISHImporte = SQLOperacionInfo.ISHImporte

            OperationInfo.Observaciones1 = SQLOperacionInfo.Observaciones1
            OperationInfo.Observaciones2 = SQLOperacionInfo.Observaciones2
            OperationInfo.Observaciones3 = SQLOperacionInfo.Observaciones3
            OperationInfo.Observaciones4 = SQLOperacionInfo.Observaciones4
            OperationInfo.Observaciones5 = SQLOperacionInfo.Observaciones5
            OperationInfo.Observaciones6 = SQLOperacionInfo.Observaciones6
            OperationInfo.Observaciones7 = SQLOperacionInfo.Observaciones7
            OperationInfo.Observaciones8 = SQLOperacionInfo.Observaciones8
            OperationInfo.Observaciones9 = SQLOperacionInfo.Observaciones9
            OperationInfo.Observaciones10 = SQLOperacionInfo.Observaciones10
            OperationInfo.Observaciones11 = SQLOperacionInfo.Observaciones11
            OperationInfo.Observaciones12 = SQLOperacionInfo.Observaciones12
            OperationInfo.Observaciones13 = SQLOperacionInfo.Observaciones13
            OperationInfo.Observaciones14 = SQLOperacionInfo.Observaciones14
            OperationInfo.Observaciones15 = SQLOperacionInfo.Observaciones15
            OperationInfo.Observaciones16 = SQLOperacionInfo.Observaciones16
            OperationInfo.Observaciones17 = SQLOperacionInfo.Observaciones17
            OperationInfo.Observaciones18 = SQLOperacionInfo.Observaciones18
            OperationInfo.Observaciones19 = SQLOperacionInfo.Observaciones19
            OperationInfo.Observaciones20 = SQLOperacionInfo.Observaciones20
            OperationInfo.Observaciones21 = SQLOperacionInfo.Observaciones21
            OperationInfo.Observaciones22 = SQLOperacionInfo.Observaciones22
            OperationInfo.Observaciones23 = SQLOperacionInfo.Observaciones23
            OperationInfo.Observaciones24 = SQLOperacionInfo.Observaciones24
            OperationInfo.Observaciones25 = SQLOperacionInfo.Observaciones25
            OperationInfo.ExtraNumerico1 = SQLOperacionInfo.ExtraNumerico1
            OperationInfo.ExtraNumerico2 = SQLOperacionInfo.ExtraNumerico2
            OperationInfo.ExtraNumerico3 = SQLOperacionInfo.ExtraNumerico3
            OperationInfo.ExtraNumerico4 = SQLOperacionInfo.ExtraNumerico4
            OperationInfo.ExtraNumerico5 = SQLOperacionInfo.ExtraNumerico5
            OperationInfo.ExtraNumerico6 = SQLOperacionInfo.ExtraNumerico6
            OperationInfo.ExtraNumerico7 = SQLOperacionInfo.ExtraNumerico7
            OperationInfo.ExtraNumerico8 = SQLOperacionInfo.ExtraNumerico8
            OperationInfo.ExtraNumerico9 = SQLOperacionInfo.ExtraNumerico9
            OperationInfo.ExtraNumerico10 = SQLOperacionInfo.ExtraNumerico10
            OperationInfo.PDFFile = SQLOperacionInfo.PDFFile
            OperationInfo.Detalle = SQLOperacionInfo.Detalle
            OperationInfo.TipoComprobante = SQLOperacionInfo.TipoComprobante
            ' Appends one tax entry built from the IVA rate and total. Calling this method twice
            ' on the same OperationInfo therefore leaves two entries in Impuestos.
            Dim th As New CLS_ImpuestoInfo
            th.Tasa = SQLOperacionInfo.TasaIva
            th.Importe = SQLOperacionInfo.TotalIva
            OperationInfo.Impuestos.Add(th)
            'Colocado el 28 sep 20
            OperationInfo.NumCtaPago = SQLOperacionInfo.NumCtaPago
            OperationInfo.SerieFolioFiscalOriginal = SQLOperacionInfo.SerieFolioFiscalOriginal
            OperationInfo.FolioFiscalOriginal = SQLOperacionInfo.FolioFiscalOriginal
            OperationInfo.MontoFolioFiscalOriginal = SQLOperacionInfo.MontoFolioFiscalOriginal
            OperationInfo.FechaFolioFiscalOriginal = SQLOperacionInfo.FechaFolioFiscalOriginal
            ' SQLOperacionInfo.Serie must be set, because its BookId is read directly.
            OperationInfo.BookId = SQLOperacionInfo.Serie.BookId
            OperationInfo.Complemento = SQLOperacionInfo.Complemento
            ' Resets the cancellation policy folio to 0 for every mapped operation.
            OperationInfo.cxcFolioPolizaCanc = 0

            'Colocado el 17 nov 20
            OperationInfo.CCE = SQLOperacionInfo.CCE


            If String.IsNullOrEmpty(OperationInfo.Receptor.Email) Then
                OperationInfo.Receptor.Email = If(Not String.IsNullOrEmpty(gSystemConfig.DefaultMail), gSystemConfig.DefaultMail, String.Empty)
            Else
                If String.Compare(OperationInfo.Receptor.Email, gSystemConfig.DefaultMail) <> 0 Then
                    OperationInfo.Receptor.Email = String.Format("{0}{1}",
                                                                 OperationInfo.Receptor.Email,
                                                                 If(Not String.IsNullOrEmpty(gSystemConfig.DefaultMail), String.Format(";{0}", gSystemConfig.DefaultMail), String.Empty))
                End If
            End If

            OperationInfo.Version = SQLOperacionInfo.Version
            OperationInfo.UsoCFDI = SQLOperacionInfo.UsoCFDI
            OperationInfo.NumRegIdTrib = SQLOperacionInfo.NumRegIdTrib
            OperationInfo.ResidenciaFiscal = SQLOperacionInfo.ResidenciaFiscal
            OperationInfo.TipoRelacionCFDIRelacionado = SQLOperacionInfo.TipoRelacionCFDIRelacionado

            ' Related documents are resolved only when both the relation type and the raw
            ' comma-separated list are non-empty; otherwise OperationInfo.UUIDCFDIRelacionado
            ' keeps its previous value.
            If (Not String.IsNullOrEmpty(OperationInfo.TipoRelacionCFDIRelacionado) AndAlso Not String.IsNullOrEmpty(SQLOperacionInfo.UUIDCFDIRelacionado)) Then
                If SQLOperacionInfo.UUIDCFDIRelacionado IsNot Nothing Then
                    Dim lstUuids As New List(Of String)
                    Dim uuidCFDI As String
                    ' Entries are split on commas and not trimmed, so a space after a comma counts
                    ' toward an entry's length.
                    lstUuids = SQLOperacionInfo.UUIDCFDIRelacionado.Split(",").ToList()
                    uuidCFDI = ""
                    For Each uuid As String In lstUuids
                        ' An entry shorter than 36 characters (the length of a hyphenated GUID
                        ' string) is treated as a control number and looked up. Entries of 36 or
                        ' more characters are taken as UUIDs unchanged.
                        If uuid.Length < 36 Then
                            ' Each short entry creates its own DAO and queries the series book ids
                            ' again before searching, so every such entry costs two queries.
                            Dim opdao As New CLS_OperacionDAO With {.ConnectionString = Config.SystemConnectionString}
                            Dim seriesBBId As List(Of Integer) = opdao.GetSeriesBookId()
                            Dim uuidEncontrado As String = opdao.GetUUIDByNoControl(uuid, seriesBBId)
                            ' A control number that finds no UUID is dropped silently, so the
                            ' output list can be shorter than the input list.
                            If Not String.IsNullOrEmpty(uuidEncontrado) Then
                                ' Builds the list without a leading comma: the first hit gives
                                ' "u1", the second gives "u1,u2".
                                uuidCFDI += If(uuidCFDI = "", uuidEncontrado, String.Format(",{0}", uuidEncontrado))
                            Else

                            End If
                        Else
                            uuidCFDI += If(uuidCFDI = "", uuid, String.Format(",{0}", uuid))
                        End If
                    Next
                    ' Replaces the related UUID list with the resolved one, which is empty if
                    ' every entry was dropped.
                    OperationInfo.UUIDCFDIRelacionado = uuidCFDI
                End If
            End If

            ' Without any UUID the relation type is cleared. VB's string equality treats Nothing
            ' as equal to String.Empty, so an unset list clears it as well.
            If OperationInfo.UUIDCFDIRelacionado = String.Empty Then
                OperationInfo.TipoRelacionCFDIRelacionado = String.Empty
            End If

            OperationInfo.IDCliente = SQLOperacionInfo.IDCliente
            OperationInfo.ImpuestosLocales = SQLOperacionInfo.ImpuestosLocales

        End Sub

        ''' <summary>
        ''' Saves one CLS_DocumentoRelacionInfo per related UUID, pairing the UUIDs and the amounts
        ''' by position. It needs OperationInfo.Id, BookId and the resolved UUID list from
        ''' SetValuesToOperation. For example, "u1,u2" with "100.00,50.00" stores u1 with 100.00 and
        ''' u2 with 50.00.
        ''' </summary>
        Public Sub AddDocumentosRelacion(ByVal OperationInfo As CLS_OperacionInfo, ByVal MontoCFDisRelacionados As String)

            Try
                Dim dao As New CLS_DocumentoRelacionBAL
                Dim bal As New CLS_ComprobanteBAL
                Dim cfdis As New List(Of CLS_DocumentoRelacionInfo)
                If Not String.IsNullOrEmpty(OperationInfo.UUIDCFDIRelacionado) And Not String.IsNullOrEmpty(MontoCFDisRelacionados) Then
                    Dim ListUUID As List(Of String) = OperationInfo.UUIDCFDIRelacionado.Split(",").ToList()
                    ' Amounts are split on commas as well, so a single amount may not itself
                    ' contain a comma.
                    Dim ListMontosRel As List(Of String) = MontoCFDisRelacionados.Split(",").ToList()
                    ' Split never returns Nothing and always yields at least one item, so in
                    ' practice this test reduces to the two counts being equal.
                    If ListUUID IsNot Nothing AndAlso ListMontosRel IsNot Nothing AndAlso ListUUID.Count >= 1 AndAlso ListMontosRel.Count >= 1 AndAlso ListUUID.Count = ListMontosRel.Count Then
                        Dim index As Integer = 0
                        For Each uuid As String In ListUUID
                            Dim doc As New CLS_DocumentoRelacionInfo
                            ' The UUID is trimmed for the lookup, and every copied value,
                            ' including UUID, comes from the stored comprobante rather than from
                            ' the input string.
                            Dim cfdi As CLS_ComprobanteInfo = bal.GetComprobanteByUUID(uuid.Trim())

                            doc.ComprobanteBookId = cfdi.ComprobanteBookId
                            doc.ComprobanteId = cfdi.Id
                            doc.FechaTimbrado = cfdi.FechaTimbrado
                            doc.FolioNumber = cfdi.FolioNumber
                            doc.FolioSeries = cfdi.FolioSeries
                            doc.InvoiceDate = cfdi.InvoiceDate
                            doc.IVA = cfdi.Iva
                            doc.Moneda = cfdi.Moneda
                            doc.OperationBookId = OperationInfo.BookId
                            doc.OperationId = OperationInfo.Id
                            doc.Paridad = cfdi.Paridad
                            doc.ReceptorName = cfdi.ReceptorName
                            doc.ReceptorRFC = cfdi.ReceptorRfc
                            doc.SubTotal = cfdi.SubTotal
                            doc.Total = cfdi.Total
                            doc.UUID = cfdi.UUID
                            doc.TipoRelacion = OperationInfo.TipoRelacionCFDIRelacionado
                            ' The amount is stored as the raw, untrimmed text found at the same
                            ' position.
                            doc.Monto = ListMontosRel(index)
                            ' Each row is saved as soon as it is built. If a later UUID fails, the
                            ' rows already saved stay saved; the loop does not undo them.
                            dao.Save(doc)
                            index += 1
                        Next
                    Else
                        Throw New Exception("Verifique que la candidad de CFDIsRelacionados sea igual a la cantidad MontoCFDIsRelacionados.")
                    End If
                Else
                    Throw New Exception("Verifique los campos CFDIsRelacionados y/o MontoCFDIsRelacionados tengan datos.")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_InterfaseGenericSQLBAL.AddDocumentosRelacion: {0}",
                                                  ex.Message)
                Throw New Exception(msg)
            End Try

        End Sub

        ''' <summary>
        ''' Delegates table creation to the DAO and returns its result unchanged.
        ''' </summary>
        Public Shared Function CreateDatabaseTables(ByVal ConnString As String) As Boolean
            Return CLS_GenericSQLInterfaseDAO.CreateDatabaseTables(ConnString)
        End Function

        ''' <summary>
        ''' Delegates the structure check to the DAO and returns its result unchanged.
        ''' </summary>
        Public Shared Function VerifyDatabaseTables33(ConnString As String) As Boolean

            Return CLS_GenericSQLInterfaseDAO.VerifyDatabaseTables33(ConnString)

        End Function

        ''' <summary>
        ''' Persists interface columns that are not fixed fields into the operation's book document.
        ''' It must run after the operation is saved, because it uses OperationInfo.BookId and Id.
        ''' Only missing arguments raise an error; a missing header or detail table makes it return
        ''' without doing anything.
        ''' </summary>
        Protected Sub AddAditionalFieldsToOperacion(ByVal GenericOperation As CLS_InterfaseGenericOperationInfo,
                                                    ByVal OperationInfo As CLS_OperacionInfo)

            Try
                If GenericOperation IsNot Nothing AndAlso OperationInfo IsNot Nothing Then
                    If GenericOperation.dtFacturaEncabezado IsNot Nothing AndAlso GenericOperation.dtFacturaDetalle IsNot Nothing Then
                        ' The fixed names come from the string constants declared in the nested
                        ' Header and Detail types, read by reflection.
                        Dim FixedHeaderFields As StringCollection = CLS_Reflection.GetConstantValueStringCollection(GetType(CLS_InterfaseGenericOperationInfo.FieldName.Header), True, True)
                        Dim FixedDetailFields As StringCollection = CLS_Reflection.GetConstantValueStringCollection(GetType(CLS_InterfaseGenericOperationInfo.FieldName.Detail), True, True)
                        Dim AdditionalHeaderFields As StringCollection = GetAdditionalFields(GenericOperation.dtFacturaEncabezado, FixedHeaderFields)
                        Dim AdditionalDetailFields As StringCollection = GetAdditionalFields(GenericOperation.dtFacturaDetalle, FixedDetailFields)
                        ' The book is loaded and the template touched only when at least one extra
                        ' header or detail column exists.
                        If (AdditionalHeaderFields IsNot Nothing AndAlso AdditionalHeaderFields.Count > 0) OrElse (AdditionalDetailFields IsNot Nothing AndAlso AdditionalDetailFields.Count > 0) Then
                            Dim Book As CLS_BookInfo = (New CLS_Book).GetBook(OperationInfo.BookId)
                            ' The template is extended before CLS_Book_Document is constructed, so
                            ' that the document's tables can hold the new columns.
                            VerifyPrefacturaStructure(Book, GenericOperation, AdditionalHeaderFields, AdditionalDetailFields)
                            Dim BookDocument As New CLS_Book_Document(Book)
                            BookDocument.SetNumDocto(OperationInfo.Id)
                            ' Only the first header row is copied. A failure on any single field,
                            ' such as a missing column or a type mismatch, is swallowed and leaves
                            ' that field unchanged.
                            For Each fieldName As String In AdditionalHeaderFields
                                Try
                                    BookDocument.dtEnc.Rows(0)(fieldName) = GenericOperation.dtFacturaEncabezado.Rows(0)(fieldName)
                                Catch ex As Exception
                                End Try
                            Next
                            ' Detail rows are matched by index against the book document's rows.
                            ' Extra source rows are ignored, and a missing source row only causes
                            ' swallowed per-field errors.
                            For rowIndex As Integer = 0 To BookDocument.dtDet.Rows.Count - 1
                                For Each fieldName As String In AdditionalDetailFields
                                    Try
                                        BookDocument.dtDet.Rows(rowIndex)(fieldName) = GenericOperation.dtFacturaDetalle.Rows(rowIndex)(fieldName)
                                    Catch ex As Exception
                                    End Try
                                Next
                            Next
                            ' The document is saved once, after all header and detail values are
                            ' set.
                            BookDocument.Save()
                        End If
                    End If
                Else
                    Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función.")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_InterfaseGenericSQLBAL.AddAditionalFieldsToOperacion: {0}",
                                                  ex.Message)
                Throw New Exception(msg)
            End Try

        End Sub

        ''' <summary>
        ''' Regresa una colleccion con los nombres de los campos integrados por el usuario que no
        ''' existen dentro de la estructura del book
        ''' </summary>
        Protected Function GetAdditionalFields(ByVal dtSource As DataTable,
                                               ByVal FixedFieldCollection As StringCollection) As StringCollection

            ' Matching lowercases each column name before the check, so the fixed collection must
            ' hold lower-case names. StringCollection.Contains is case-sensitive.
            Try
                If dtSource IsNot Nothing AndAlso FixedFieldCollection IsNot Nothing Then
                    Dim AdditionalFieldCollection As New StringCollection
                    For Each column As DataColumn In dtSource.Columns
                        ' The added name keeps its original casing. For example, "Folio" matches
                        ' "folio" and is skipped, while "Campo1" is returned as "Campo1".
                        If Not FixedFieldCollection.Contains(column.ColumnName.ToLower()) Then
                            AdditionalFieldCollection.Add(column.ColumnName)
                        End If
                    Next
                    ' A table with no unmatched columns yields an empty collection, not Nothing.
                    Return AdditionalFieldCollection
                Else
                    Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función.")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_InterfaseGenericSQLBAL.GetAdditionalFields: {0}",
                                                  ex.Message)
                Throw New Exception(msg)
            End Try

        End Function

        ''' <summary>
        ''' Adds a hidden template field of length 200 for each extra column the template lacks:
        ''' header columns go to the Cabecera section and detail columns to Detalle. The book
        ''' structure is re-verified only when something was added.
        ''' </summary>
        Protected Sub VerifyPrefacturaStructure(ByVal Book As CLS_BookInfo,
                                                ByVal GenericOperation As CLS_InterfaseGenericOperationInfo,
                                                ByVal AdditionalHeaderFields As StringCollection,
                                                ByVal AdditionalDetailFields As StringCollection)

            Try
                If Book IsNot Nothing AndAlso GenericOperation IsNot Nothing Then
                    Dim Template As New CLS_Template(Book.TemplateId)
                    Dim StructureChanged As Boolean = False
                    If AdditionalHeaderFields IsNot Nothing AndAlso AdditionalHeaderFields.Count > 0 Then
                        For Each fieldName As String In AdditionalHeaderFields
                            ' The column must also exist in the source table, since its DataColumn
                            ' supplies the field configuration.
                            If Not Template.Fields.Contains(fieldName) AndAlso GenericOperation.dtFacturaEncabezado.Columns.Contains(fieldName) Then
                                Dim currentColumn As DataColumn = GenericOperation.dtFacturaEncabezado.Columns(fieldName)
                                Dim interfaceTemplateField As CLS_Template_Fields = CLS_Template_Fields.GetFieldConfiguration(currentColumn, CoreFoundation.eBook.BusinessLayer.Mod_Enums.eSectionType.Cabecera, 0)
                                interfaceTemplateField.Length = 200
                                interfaceTemplateField.Hide = True
                                Template.Fields.Add(interfaceTemplateField)
                                StructureChanged = True
                            End If
                        Next
                    End If
                    If AdditionalDetailFields IsNot Nothing AndAlso AdditionalDetailFields.Count > 0 Then
                        For Each fieldName As String In AdditionalDetailFields
                            If Not Template.Fields.Contains(fieldName) AndAlso GenericOperation.dtFacturaDetalle.Columns.Contains(fieldName) Then
                                Dim currentColumn As DataColumn = GenericOperation.dtFacturaDetalle.Columns(fieldName)
                                Dim interfaceTemplateField As CLS_Template_Fields = CLS_Template_Fields.GetFieldConfiguration(currentColumn, CoreFoundation.eBook.BusinessLayer.Mod_Enums.eSectionType.Detalle, 0)
                                interfaceTemplateField.Length = 200
                                interfaceTemplateField.Hide = True
                                Template.Fields.Add(interfaceTemplateField)
                                StructureChanged = True
                            End If
                        Next
                    End If
                    ' VerifyBookStruct runs with ForceChange set to False and only when the
                    ' template actually gained a field.
                    If StructureChanged Then
                        Dim ForceChange As Boolean = False
                        Dim cbook As New CLS_Book
                        cbook.VerifyBookStruct(Book, Template, ForceChange)
                    End If
                Else
                    Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función.")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_InterfaseGenericSQLBAL.VerifyPrefacturaStructure: {0}",
                                                  ex.Message)
                Throw New Exception(msg)
            End Try

        End Sub

        ''' <summary>
        ''' Returns the interface rows between the two dates using a DAO bound to this instance's
        ''' GenericSQLConnectionString. VerifyInterfaseConnection runs first, so any failure there
        ''' stops the query.
        ''' </summary>
        Public Function GetRecordsFromInterfazTable(ByVal FechaInicial As Date,
                                                    ByVal FechaFinal As Date) As DataTable

            Try
                VerifyInterfaseConnection()
                Dim adao As New CLS_InterfaseDAO
                adao.ConnectionString = Me.GenericSQLConnectionString
                Return adao.GetRecordsFromInterfazTable(FechaInicial, FechaFinal)
            Catch ex As Exception
                ' Rethrowing with Throw ex restarts the stack trace at this method.
                Throw ex
            End Try

        End Function
        ''' <summary>
        ''' Same flow as GetRecordsFromInterfazTable, but reads the payments interface table.
        ''' </summary>
        Public Function GetRecordsFromInterfazPagoTable(ByVal FechaInicial As Date,
                                                    ByVal FechaFinal As Date) As DataTable

            Try
                VerifyInterfaseConnection()
                Dim adao As New CLS_InterfaseDAO
                adao.ConnectionString = Me.GenericSQLConnectionString
                Return adao.GetRecordsFromInterfazPagoTable(FechaInicial, FechaFinal)
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Picks the configuration whose company RFC matches the row's "RFC" column, returning the
        ''' first match or Nothing when none matches. A missing row or list returns gSystemConfig
        ''' instead.
        ''' </summary>
        Protected Function GetCompanyDalvatixDatabase(ByVal row As DataRow,
                                                      ByVal ProjectList As List(Of CLS_ConfiguracionInfo)) As CLS_ConfiguracionInfo
            Dim Configuracion As CLS_ConfiguracionInfo = Nothing
            Try
                If row IsNot Nothing AndAlso ProjectList IsNot Nothing Then
                    Dim rfc As String = row("RFC").ToString()
                    ' Spaces and hyphens are removed from the row value only. For example,
                    ' "ABC-123 456" becomes "ABC123456", so configured RfcCompany values must be
                    ' stored without those characters.
                    rfc = Replace(rfc, " ", "")
                    rfc = Replace(rfc, "-", "")
                    For Each projectInfo As CLS_ConfiguracionInfo In ProjectList
                        ' The comparison is exact and case-sensitive after trimming both sides.
                        If rfc.Trim = projectInfo.RfcCompany.Trim Then
                            Configuracion = projectInfo
                            Exit For
                        End If
                    Next
                Else
                    Configuracion = gSystemConfig
                End If
            Catch ex As Exception
                ' Any failure here, such as the row lacking an RFC column, is reported as a
                ' missing issuer RFC, with the original exception kept as the inner exception.
                Throw New Exception("No se indico RFC [Emisor] para esta Operacion", ex)
            End Try

            Return Configuracion
        End Function

        ''' <summary>
        ''' Finds the addenda for the receptor's RFC. A single match is used whatever its
        ''' comprobante type. With several matches, the first whose type equals the operation's type
        ''' is used, and if none does the result is Nothing.
        ''' </summary>
        Protected Function GetAddendaToOperacion(ByVal OperacionInfo As CLS_OperacionInfo) As CLS_AddendaInfo
            Dim addendaSelect As CLS_AddendaInfo = Nothing
            Dim Addendafilter As New CLS_AddendaInfo
            Addendafilter.Rfc = OperacionInfo.Receptor.Rfc
            Dim addendabal As New CLS_AddendaBAL
            Dim addendas As List(Of CLS_AddendaInfo) = addendabal.FindBy(Addendafilter)
            If addendas IsNot Nothing AndAlso addendas.Count >= 1 Then
                If addendas.Count > 1 Then
                    For Each adden As CLS_AddendaInfo In addendas
                        If adden.TipoComprobante = OperacionInfo.TipoComprobante.Id Then
                            addendaSelect = adden
                            Exit For
                        End If
                    Next
                Else
                    addendaSelect = addendas(0)
                End If
            Else
                ' Only when the RFC search finds nothing does it fall back to the general addenda
                ' of the default company for the operation's comprobante type.
                Dim compbal As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL
                Dim defaultComp As CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CompaniaInfo = compbal.GetCompaniaInfo()
                ' The same filter object is reused, so Rfc is overwritten and the type and
                ' general-flag criteria are added to it.
                Addendafilter.Rfc = defaultComp.Rfc
                Addendafilter.TipoComprobante = OperacionInfo.TipoComprobante.Id
                Addendafilter.IsAddendaGeneral = True
                addendas = addendabal.FindBy(Addendafilter)
                If addendas IsNot Nothing AndAlso addendas.Count > 0 Then
                    addendaSelect = addendas(0)
                Else
                    addendaSelect = Nothing
                End If
            End If

            Return addendaSelect
        End Function

        ''' <summary>
        ''' Writes the operation Id into the used-vehicle complement and updates that record;
        ''' nothing happens when there is no complement or no vehicle. The function has no Return
        ''' statement, so VB returns the default 0 whenever it does not throw.
        ''' </summary>
        Protected Function SetRelationOperationWithComplemento(ByVal m_GenericOperationInfo As CLS_InterfaseGenericOperationInfo,
                                                               ByVal OperacionInfo As CLS_OperacionInfo) As Integer
            Try
                If OperacionInfo.Complemento IsNot Nothing Then
                    If OperacionInfo.Complemento.VehiculoUsado IsNot Nothing Then
                        Dim vhbal As New CLS_VehiculosUsadosDAO
                        OperacionInfo.Complemento.VehiculoUsado.OperacionId = OperacionInfo.Id
                        vhbal.Update(OperacionInfo.Complemento.VehiculoUsado)
                    End If
                End If
            Catch ex As Exception
                Throw ex
            End Try

        End Function

    End Class
End Namespace
