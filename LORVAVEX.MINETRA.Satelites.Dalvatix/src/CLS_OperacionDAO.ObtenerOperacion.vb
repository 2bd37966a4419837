' Reads one operation's header row from a table chosen per book and maps it into a new
' CLS_OperacionInfo, then attaches its detail lines. The table name is resolved from the series'
' BookId through CLS_MAESTRA, using the same connection string as this DAO. The query selects by
' document number, and only the first returned row is read. Serie, FolioSerie, BookId and
' TipoComprobante are copied from the caller's object rather than from the row. GetOperacionDetail
' runs last and receives the nearly complete result; when no row matches, Nothing is returned and
' no detail is loaded.
Imports System.Data.SqlClient
Imports Oracle.ManagedDataAccess.Client
Imports Oracle.ManagedDataAccess.Types
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports System.Runtime.CompilerServices
Imports LORVAVEX.MODELO.eFacturasCore.Core.DataAccess

Partial Public Class CLS_OperacionDAO
    Inherits CLS_BaseDataObject

#Region "Metodos de Accesso a Datos"

#Region "Obtener"
    ''' <summary>
    ''' Returns a new object and never fills the OperacionInfo argument; the argument supplies the
    ''' lookup key (Id), the book (Serie.BookId) and the copied identity fields.
    ''' </summary>
    Public Function GetOperacion(ByVal TipoInfo As CLS_TipoComprobanteInfo, ByVal OperacionInfo As CLS_OperacionInfo) As CLS_OperacionInfo
        Try
            Dim _Resultado As CLS_OperacionInfo = Nothing
            Dim _SQLCmd As String = ""

            'Obtener los datos del Header.
            Dim _R As DataRow = Nothing
            ' CLS_MAESTRA gets this DAO's ConnectionString, so the header table name is looked up
            ' in the same database that the query below runs against.
            Dim _Maestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim _TableName As String = _Maestra.GetHeaderTableName(OperacionInfo.Serie.BookId)

            ' The num_doc>0 filter means an Id of 0 or below never matches. For example, Id = 0
            ' returns no rows, so the method returns Nothing.
            _SQLCmd = String.Format("select * from {0} where (num_doc>0)and(num_doc={1})", _TableName, OperacionInfo.Id)
            Dim _DT As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(_SQLCmd, ConnectionString)

            ' A null table or an empty one skips all mapping, and the function returns the Nothing
            ' it started with.
            If _DT IsNot Nothing AndAlso _DT.Rows.Count > 0 Then
                ' If more than one row shares num_doc, only the first one the query returns is
                ' mapped.
                _R = _DT.Rows(0)
                _Resultado = New CLS_OperacionInfo
                ' num_doc and fha_alta are assigned without a DBNull check, so a null in either
                ' column raises a conversion error that propagates to the caller.
                _Resultado.Id = _R("num_doc")
                _Resultado.FechaFactura = _R("fha_alta")
                ' ToString turns a DBNull into an empty string, so null text columns map to ""
                ' instead of failing.
                _Resultado.FormaPago = _R("FormaDePago").ToString
                _Resultado.CondicionesPago = _R("CondicionesPago").ToString
                _Resultado.MotivoDescuento = _R("MotivoDescuento").ToString '30/Ene/2018
                _Resultado.MetodoPago = _R("MetodoDePago").ToString
                _Resultado.Moneda = _R("Moneda").ToString.Trim
                ' IIf evaluates both branches, which is harmless here because reading the column
                ' has no side effect. A null Paridad becomes 0.
                _Resultado.Paridad = IIf(Not IsDBNull(_R("Paridad")), _R("Paridad"), 0)

                ' ExpedidoEn is written into directly, so the new CLS_OperacionInfo must already
                ' hold an ExpedidoEn object. These address values keep any padding because they
                ' are not trimmed, unlike the Receptor fields below.
                _Resultado.ExpedidoEn.Nombre = _R("ExpedidoEn").ToString
                _Resultado.ExpedidoEn.Calle = _R("ExpCalle").ToString
                _Resultado.ExpedidoEn.NoExterior = _R("ExpNoExterior").ToString
                _Resultado.ExpedidoEn.NoInterior = _R("ExpNoInterior").ToString
                _Resultado.ExpedidoEn.Referencia = _R("ExpReferencia").ToString
                _Resultado.ExpedidoEn.Colonia = _R("ExpColonia").ToString
                _Resultado.ExpedidoEn.Localidad = _R("ExpLocalidad").ToString
                _Resultado.ExpedidoEn.Municipio = _R("ExpMunicipio").ToString
                _Resultado.ExpedidoEn.Estado = _R("ExpEstado").ToString
                _Resultado.ExpedidoEn.Pais = _R("ExpPais").ToString
                _Resultado.ExpedidoEn.CodigoPostal = _R("ExpCodigoPostal").ToString
                _Resultado.ExpedidoEn.LugarExpedicion = _R("ExpLugarExpedicion").ToString

                ' Receptor and DomicilioFical are also filled in place, and every value is trimmed
                ' of surrounding blanks.
                _Resultado.Receptor.ClaveCliente = _R("ClaveCliente").ToString.Trim
                _Resultado.Receptor.Rfc = _R("RFC").ToString.Trim
                _Resultado.Receptor.NombreComercial = _R("NombreComercial").ToString.Trim
                _Resultado.Receptor.RazonSocial = _R("RazonSocial").ToString.Trim

                _Resultado.Receptor.DomicilioFical.Calle = _R("Calle").ToString.Trim
                _Resultado.Receptor.DomicilioFical.noExterior = _R("noExterior").ToString.Trim
                _Resultado.Receptor.DomicilioFical.noInterior = _R("noInterior").ToString.Trim
                _Resultado.Receptor.DomicilioFical.Referencia = _R("Referencia").ToString.Trim
                _Resultado.Receptor.DomicilioFical.Colonia = _R("Colonia").ToString.Trim
                _Resultado.Receptor.DomicilioFical.Localidad = _R("Localidad").ToString.Trim
                _Resultado.Receptor.DomicilioFical.Municipio = _R("Municipio").ToString.Trim
                _Resultado.Receptor.DomicilioFical.Estado = _R("Estado").ToString.Trim
                _Resultado.Receptor.DomicilioFical.Pais = _R("Pais").ToString.Trim
                _Resultado.Receptor.DomicilioFical.CodigoPostal = _R("CodigoPostal").ToString.Trim

                _Resultado.Receptor.Email = _R("Email").ToString.Trim '18 Enero 2018

                ' Each amount falls back to 0 when its column is null. For example, a NULL
                ' RetencionISR gives IsrRetenido = 0.
                _Resultado.Subtotal = IIf(Not IsDBNull(_R("TOT_importe")), _R("TOT_importe"), 0)
                _Resultado.DescuentoImporte = IIf(Not IsDBNull(_R("Descuento")), _R("Descuento"), 0)
                _Resultado.TasaIva = IIf(Not IsDBNull(_R("numIVA")), _R("numIVA"), 0)
                _Resultado.TotalIva = IIf(Not IsDBNull(_R("IvaCalculado")), _R("IvaCalculado"), 0)
                _Resultado.TotalImporte = IIf(Not IsDBNull(_R("TotalAPagar")), _R("TotalAPagar"), 0)
                _Resultado.IvaRetenido = IIf(Not IsDBNull(_R("RetencionIVA")), _R("RetencionIVA"), 0)
                _Resultado.IsrRetenido = IIf(Not IsDBNull(_R("RetencionISR")), _R("RetencionISR"), 0)

                ' Optional columns are assigned only when they are non-null. Otherwise the
                ' property keeps the default it had in the freshly created CLS_OperacionInfo.
                If Not IsDBNull(_R("ISHPorciento")) Then
                    _Resultado.ISHPorciento = _R("ISHPorciento")
                End If
                If Not IsDBNull(_R("ImpLocRetenidoDesc")) Then
                    _Resultado.ImpLocRetenidoDescripcion = _R("ImpLocRetenidoDesc")
                End If
                If Not IsDBNull(_R("ImpLocRetenidoTasa")) Then
                    _Resultado.ImpLocRetenidoTasa = _R("ImpLocRetenidoTasa")
                End If
                If Not IsDBNull(_R("ImpLocRetenidoImporte")) Then
                    _Resultado.ImpLocRetenidoImporte = _R("ImpLocRetenidoImporte")
                End If
                If Not IsDBNull(_R("ImpLocTrasladoDesc")) Then
                    _Resultado.ImpLocTrasladoDescripcion = _R("ImpLocTrasladoDesc")
                End If
                If Not IsDBNull(_R("ImpLocTrasladoTasa")) Then
                    _Resultado.ImpLocTrasladoTasa = _R("ImpLocTrasladoTasa")
                End If
                If Not IsDBNull(_R("ImpLocTrasladoImporte")) Then
                    _Resultado.ImpLocTrasladoImporte = _R("ImpLocTrasladoImporte")
                End If

                ' A null IsGenerated is read as False.
                _Resultado.IsGenerated = IIf(Not IsDBNull(_R("IsGenerated")), _R("IsGenerated"), False)
                ' These four values come from the input object, not the row, so the result carries
                ' the caller's series and folio even though the row supplies the other values.
                _Resultado.Serie = OperacionInfo.Serie
                _Resultado.FolioSerie = OperacionInfo.FolioSerie
                _Resultado.BookId = OperacionInfo.Serie.BookId
                _Resultado.TipoComprobante = OperacionInfo.TipoComprobante

                _Resultado.NumCtaPago = _R("NumCtaPago").ToString.Trim '27/04/2018
                'Antes se proporcionaban ambos valores en serieFolioFiscal
                _Resultado.FolioFiscalOriginal = _R("FolioFiscalOrig").ToString.Trim
                ' The original folio and its series are read from separate columns, and each is
                ' trimmed.
                _Resultado.SerieFolioFiscalOriginal = _R("SerieFolioFiscalOrig").ToString.Trim

                If Not IsDBNull(_R("FechaFolioFiscalOrig")) Then
                    _Resultado.FechaFolioFiscalOriginal = _R("FechaFolioFiscalOrig")
                End If
                If Not IsDBNull(_R("MontoFolioFiscalOrig")) Then
                    _Resultado.MontoFolioFiscalOriginal = _R("MontoFolioFiscalOrig")
                End If
                'Agregado 23 de abril de 2018
                If Not IsDBNull(_R("Departamento")) Then
                    _Resultado.Departamento = _R("Departamento")
                End If
                If Not IsDBNull(_R("CveCtaContable")) Then
                    _Resultado.CveCtaContable = _R("CveCtaContable")
                End If
                'CFDI 3.3 04/10/2018
                If Not IsDBNull(_R("TipoRelacionCFDIRelacionado")) Then
                    _Resultado.TipoRelacionCFDIRelacionado = _R("TipoRelacionCFDIRelacionado")
                End If
                If Not IsDBNull(_R("UUIDCFDIRelacionado")) Then
                    _Resultado.UUIDCFDIRelacionado = _R("UUIDCFDIRelacionado")
                End If
                If Not IsDBNull(_R("ResidenciaFiscal")) Then
                    _Resultado.ResidenciaFiscal = _R("ResidenciaFiscal")
                End If
                If Not IsDBNull(_R("NumRegIdTrib")) Then
                    _Resultado.NumRegIdTrib = _R("NumRegIdTrib")
                End If

                If Not IsDBNull(_R("UsoCFDI")) Then
                    _Resultado.UsoCFDI = _R("UsoCFDI")
                End If

                ' UUID and the cxc policy folios map null to an empty string rather than being
                ' skipped.
                _Resultado.UUID = _R("UUID").ToString.Trim

                _Resultado.cxcFolioPoliza = _R("cxcFolioPoliza").ToString.Trim

                _Resultado.cxcFolioPolizaCanc = _R("cxcFolioPolizaCanc").ToString.Trim

                '03 enero 2023
                _Resultado.CveCtaContablePago = _R("CveCtaContablePago").ToString.Trim

                If Not IsDBNull(_R("Propina")) Then
                    _Resultado.Propina = _R("Propina")
                End If
                ' IsCancelled is tested as trimmed text instead of with IsDBNull, so null, empty
                ' and whitespace-only values all leave the property untouched. Any other text is
                ' assigned as a string and converted implicitly to the property's type.
                If Not String.IsNullOrEmpty(_R("IsCancelled").ToString.Trim) Then
                    _Resultado.IsCancelled = _R("IsCancelled").ToString.Trim
                End If
                If Not IsDBNull(_R("IDCliente")) Then
                    _Resultado.IDCliente = _R("IDCliente")
                End If

                If Not IsDBNull(_R("ImpSanAmbientalPorciento")) Then
                    _Resultado.ImpSanAmbientalPorciento = _R("ImpSanAmbientalPorciento")
                End If
                If Not IsDBNull(_R("ImpSanAmbientalImporte")) Then
                    _Resultado.ImpSanAmbientalImporte = _R("ImpSanAmbientalImporte")
                End If
                If Not IsDBNull(_R("ImpuestosLocales")) Then
                    ' CStr converts the column value to a string before it is assigned.
                    _Resultado.ImpuestosLocales = CStr(_R("ImpuestosLocales"))
                End If
                ' Detail is loaded only after the header is populated, because GetOperacionDetail
                ' receives _Resultado together with TipoInfo.
                _Resultado.Detalle = GetOperacionDetail(TipoInfo, _Resultado)
            End If
            Return _Resultado
        Catch ex As Exception
            ' Any failure is passed on to the caller, including a column missing from the header
            ' table, which the DataRow indexer reports as an exception.
            Throw ex
        End Try
    End Function

#End Region 'Obtener

#End Region 'Metodos de Accesso a Datos

End Class
