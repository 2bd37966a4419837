' Reads the complements stored for one operation through DAO objects and copies them into the
' CFDLib complement entities used to build an invoice: foreign trade, INE, third-party payment and
' fiscal legends. Each method builds its own DAO from the class's ConnectionString, does nothing
' when OperationId is not positive, and returns Nothing when the DAO yields no data. The methods
' share no state beyond ConnectionString and can be called in any order. Any exception, including
' the method's own validation errors, is rethrown as a new Exception whose message is prefixed
' with the method name; only the original message is kept.
Imports CFDLib.Entities
Imports CFDLib.Enumerations
Imports CFDLib.Tools.SerializacionTool
Imports CFDLib.Tools.CadenasXML
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer.Complementos
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects
Imports System.Transactions
Imports CFDLib.Utilities
Imports CFDLib.Entities.Complementos
Imports CFDLib.Entities.INEConstruccion
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects.Complementos
Imports CFDLib.Entities.ComercioExteriorConstruccion
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.Interfaces
Imports System.Math
Imports System.Linq
Imports CFDLib.Entities.Complementos.PagoTerceros

Partial Public Class CLS_OperacionBAL

#Region "Complementos"

    ''' <summary>
    ''' Builds one CFDLib foreign trade entity per row returned by the DAO, copying the header,
    ''' issuer, owner, receiver, recipient and goods field by field into new objects. It returns
    ''' Nothing when OperationId is zero or negative, or when the DAO returns Nothing or an empty
    ''' list, so callers must test for Nothing rather than for an empty list.
    ''' </summary>
    Public Function GetComplementoComercioExterior(OperationId As Integer, OperationBookId As Integer) As List(Of CFDLib.Entities.ComercioExteriorConstruccion.CLS_ComercioExteriorEntity)
        Try
            If OperationId > 0 Then
                Dim _cls = New CLS_ComercioExteriorDAO() With {.ConnectionString = ConnectionString}
                ' The DAO takes the book id first and the operation id second, the reverse of this
                ' method's own parameter order.
                Dim _lsData = _cls.GetComplementoByOperationId(OperationBookId, OperationId)
                If _lsData IsNot Nothing AndAlso _lsData.Count > 0 Then
                    Dim _liscflsType = New List(Of CFDLib.Entities.ComercioExteriorConstruccion.CLS_ComercioExteriorEntity)
                    For Each itm In _lsData
                        Dim _itm = New CFDLib.Entities.ComercioExteriorConstruccion.CLS_ComercioExteriorEntity


                        _itm.Version = itm.Version
                        _itm.MotivoTraslado = itm.MotivoTraslado
                        _itm.TipoOperacion = itm.TipoOperacion
                        _itm.ClaveDePedimento = itm.ClaveDePedimento
                        ' Nullable columns are guarded with IsDBNull; when the stored value is
                        ' DBNull the target property keeps whatever value the new entity starts
                        ' with.
                        If Not IsDBNull(itm.CertificadoOrigen) Then
                            _itm.CertificadoOrigen = itm.CertificadoOrigen
                        End If
                        _itm.NumCertificadoOrigen = itm.NumCertificadoOrigen
                        _itm.NumeroExportadorConfiable = itm.NumeroExportadorConfiable
                        _itm.Incoterm = itm.Incoterm
                        If Not IsDBNull(itm.Subdivision) Then
                            _itm.Subdivision = itm.Subdivision
                        End If
                        _itm.Observaciones = itm.Observaciones
                        If Not IsDBNull(itm.TipoCambioUSD) Then
                            _itm.TipoCambioUSD = itm.TipoCambioUSD
                        End If
                        If Not IsDBNull(itm.TotalUSD) Then
                            _itm.TotalUSD = itm.TotalUSD
                        End If

                        ' The nested objects are always created, even when the source carries no
                        ' data for them. The source's Emisor, Receptor, Propietario, Destinatario
                        ' and their Domicilio must not be Nothing, or the access throws and is
                        ' rethrown through the Catch below.
                        _itm.Emisor = New CFDLib.Entities.ComercioExteriorConstruccion.CLS_Emisor()


                        ' From the source issuer only the Curp and the address are copied here.
                        _itm.Emisor.Curp = itm.Emisor.Curp
                        _itm.Emisor.Domicilio = New CFDLib.Entities.ComercioExteriorConstruccion.CLS_Domicilio()
                        _itm.Emisor.Domicilio.Calle = itm.Emisor.Domicilio.Calle
                        _itm.Emisor.Domicilio.NumeroExterior = itm.Emisor.Domicilio.NumeroExterior
                        _itm.Emisor.Domicilio.NumeroInterior = itm.Emisor.Domicilio.NumeroInterior
                        _itm.Emisor.Domicilio.Colonia = itm.Emisor.Domicilio.Colonia
                        _itm.Emisor.Domicilio.Localidad = itm.Emisor.Domicilio.Localidad
                        _itm.Emisor.Domicilio.Referencia = itm.Emisor.Domicilio.Referencia
                        _itm.Emisor.Domicilio.Municipio = itm.Emisor.Domicilio.Municipio
                        _itm.Emisor.Domicilio.Estado = itm.Emisor.Domicilio.Estado
                        _itm.Emisor.Domicilio.Pais = itm.Emisor.Domicilio.Pais
                        _itm.Emisor.Domicilio.CodigoPostal = itm.Emisor.Domicilio.CodigoPostal

                        _itm.Propietario = New CFDLib.Entities.ComercioExteriorConstruccion.CLS_Propietario()
                        ' The source field is named NumRegIdTrib, but on the CFDLib owner it is
                        ' stored in PropietarioNumRegIdTrib.
                        _itm.Propietario.PropietarioNumRegIdTrib = itm.Propietario.NumRegIdTrib
                        _itm.Propietario.ResidenciaFiscal = itm.Propietario.ResidenciaFiscal

                        _itm.Receptor = New CFDLib.Entities.ComercioExteriorConstruccion.CLS_Receptor()
                        _itm.Receptor.Curp = itm.Receptor.Curp
                        _itm.Receptor.NumRegIdTrib = itm.Receptor.NumRegIdTrib
                        _itm.Receptor.Domicilio = New CFDLib.Entities.ComercioExteriorConstruccion.CLS_Domicilio()
                        _itm.Receptor.Domicilio.Calle = itm.Receptor.Domicilio.Calle
                        _itm.Receptor.Domicilio.NumeroExterior = itm.Receptor.Domicilio.NumeroExterior
                        _itm.Receptor.Domicilio.NumeroInterior = itm.Receptor.Domicilio.NumeroInterior
                        _itm.Receptor.Domicilio.Colonia = itm.Receptor.Domicilio.Colonia
                        _itm.Receptor.Domicilio.Localidad = itm.Receptor.Domicilio.Localidad
                        _itm.Receptor.Domicilio.Referencia = itm.Receptor.Domicilio.Referencia
                        _itm.Receptor.Domicilio.Municipio = itm.Receptor.Domicilio.Municipio
                        _itm.Receptor.Domicilio.Estado = itm.Receptor.Domicilio.Estado
                        _itm.Receptor.Domicilio.Pais = itm.Receptor.Domicilio.Pais
                        _itm.Receptor.Domicilio.CodigoPostal = itm.Receptor.Domicilio.CodigoPostal


                        _itm.Destinatario = New CFDLib.Entities.ComercioExteriorConstruccion.CLS_Destinatario()

                        _itm.Destinatario.NumRegIdTrib = itm.Destinatario.NumRegIdTrib
                        _itm.Destinatario.Rfc = itm.Destinatario.Rfc
                        _itm.Destinatario.Curp = itm.Destinatario.Curp
                        _itm.Destinatario.Nombre = itm.Destinatario.Nombre
                        _itm.Destinatario.Domicilio = New CFDLib.Entities.ComercioExteriorConstruccion.CLS_Domicilio()
                        _itm.Destinatario.Domicilio.Calle = itm.Destinatario.Domicilio.Calle
                        _itm.Destinatario.Domicilio.NumeroExterior = itm.Destinatario.Domicilio.NumeroExterior
                        _itm.Destinatario.Domicilio.NumeroInterior = itm.Destinatario.Domicilio.NumeroInterior
                        _itm.Destinatario.Domicilio.Colonia = itm.Destinatario.Domicilio.Colonia
                        _itm.Destinatario.Domicilio.Localidad = itm.Destinatario.Domicilio.Localidad
                        _itm.Destinatario.Domicilio.Referencia = itm.Destinatario.Domicilio.Referencia
                        _itm.Destinatario.Domicilio.Municipio = itm.Destinatario.Domicilio.Municipio
                        _itm.Destinatario.Domicilio.Estado = itm.Destinatario.Domicilio.Estado
                        _itm.Destinatario.Domicilio.Pais = itm.Destinatario.Domicilio.Pais
                        _itm.Destinatario.Domicilio.CodigoPostal = itm.Destinatario.Domicilio.CodigoPostal

                        ' The goods list is always assigned, so a row without goods yields an
                        ' empty list. The loop requires itm.Mercancias to be non-Nothing.
                        _itm.Mercancias = New List(Of CFDLib.Entities.ComercioExteriorConstruccion.CLS_Mercancia)
                        For Each itmMercancias In itm.Mercancias
                            Dim _itmMercancias = New CFDLib.Entities.ComercioExteriorConstruccion.CLS_Mercancia()
                            _itmMercancias.NoIdentificacion = itmMercancias.NoIdentificacion
                            _itmMercancias.FraccionArancelaria = itmMercancias.FraccionArancelaria
                            ' The same DBNull rule applies to the customs quantity, the unit value
                            ' and the dollar value of each good.
                            If Not IsDBNull(itmMercancias.CantidadAduana) Then
                                _itmMercancias.CantidadAduana = itmMercancias.CantidadAduana
                            End If
                            _itmMercancias.UnidadAduana = itmMercancias.UnidadAduana
                            If Not IsDBNull(itmMercancias.ValorUnitarioAduana) Then
                                _itmMercancias.ValorUnitarioAduana = itmMercancias.ValorUnitarioAduana
                            End If
                            If Not IsDBNull(itmMercancias.ValorDolares) Then
                                _itmMercancias.ValorDolares = itmMercancias.ValorDolares
                            End If
                            _itmMercancias.DescripcionesEspecificas = New List(Of CFDLib.Entities.ComercioExteriorConstruccion.CLS_DescripcionEspecifica)
                            ' Each good's specific descriptions (brand, model, submodel, serial
                            ' number) are copied into a new list in source order. The source list
                            ' must not be Nothing.
                            For Each itmDescEspecificas In itmMercancias.DescripcionesEspecificas
                                Dim _itmdesc = New CFDLib.Entities.ComercioExteriorConstruccion.CLS_DescripcionEspecifica()
                                _itmdesc.Marca = itmDescEspecificas.Marca
                                _itmdesc.Modelo = itmDescEspecificas.Modelo
                                _itmdesc.SubModelo = itmDescEspecificas.SubModelo
                                _itmdesc.NumeroSerie = itmDescEspecificas.NumeroSerie
                                _itmMercancias.DescripcionesEspecificas.Add(_itmdesc)
                            Next
                            _itm.Mercancias.Add(_itmMercancias)
                        Next

                        _liscflsType.Add(_itm)
                    Next
                    ' Reached only when at least one row was mapped; the list has exactly as many
                    ' entities as the DAO returned.
                    Return _liscflsType
                End If
            End If

        Catch ex As Exception
            ' The new exception carries only the prefixed message. The original exception type,
            ' inner exception and stack trace are not attached.
            Throw New Exception("GetComplementoComercioExterior: " + ex.Message)
        End Try

        ' Reached when OperationId is not positive or when no rows were found.
        Return Nothing
    End Function
    ''' <summary>
    ''' Maps each INE row from the DAO into a CLS_INEEntity with its entities and, within each
    ''' entity, its accounting ids. Although the result list is created before the checks, the
    ''' method still returns Nothing, not an empty list, when OperationId is not positive or the DAO
    ''' returns no rows.
    ''' </summary>
    Public Function GetComplementoINE(OperationId As Integer, OperationBookId As Integer) As List(Of CLS_INEEntity)
        Try

            Dim _liscflsType As New List(Of CLS_INEEntity)
            If OperationId > 0 Then
                Dim _cls = New CLS_INEDAO() With {.ConnectionString = ConnectionString}
                Dim _lsData = _cls.GetComplementoByOperationId(OperationBookId, OperationId)
                If _lsData IsNot Nothing AndAlso _lsData.Count > 0 Then


                    For Each itm In _lsData
                        Dim _itm = New CLS_INEEntity

                        _itm.Version = itm.Version
                        _itm.TipoProceso = itm.TipoProceso
                        _itm.TipoComite = itm.TipoComite
                        ' IdContabilidad is copied only when it is not DBNull, both on the header
                        ' here and on each accounting entry below.
                        If Not IsDBNull(itm.IdContabilidad) Then
                            _itm.IdContabilidad = itm.IdContabilidad
                        End If

                        _itm.Entidad = New List(Of CFDLib.Entities.INEConstruccion.CLS_Entidad)
                        ' The source's Entidad list and each entity's Contabilidad list must not
                        ' be Nothing; the target lists are always created, so an entity without
                        ' accounting ids gets an empty list.
                        For Each itmEntidad In itm.Entidad
                            Dim _itmEntidad = New CFDLib.Entities.INEConstruccion.CLS_Entidad
                            _itmEntidad.ClaveEntidad = itmEntidad.ClaveEntidad
                            _itmEntidad.Ambito = itmEntidad.Ambito

                            _itmEntidad.Contabilidad = New List(Of CFDLib.Entities.INEConstruccion.CLS_Contabilidad)
                            For Each itmContabilidad In itmEntidad.Contabilidad
                                Dim _itmContabilidad = New CFDLib.Entities.INEConstruccion.CLS_Contabilidad
                                If Not IsDBNull(itmContabilidad.IdContabilidad) Then
                                    _itmContabilidad.IdContabilidad = itmContabilidad.IdContabilidad
                                End If

                                ' An accounting entry is added even when its id was DBNull,
                                ' leaving it with its starting value.
                                _itmEntidad.Contabilidad.Add(_itmContabilidad)
                            Next

                            _itm.Entidad.Add(_itmEntidad)
                        Next

                        _liscflsType.Add(_itm)
                    Next
                    Return _liscflsType
                End If
            End If

        Catch ex As Exception
            Throw New Exception("GetComplementoINE: " + ex.Message)
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Returns a single third-party payment complement for one concept of the operation, or Nothing
    ''' when OperationId is not positive or the DAO finds nothing for that concept. Unlike the two
    ''' methods above, this one takes the book id first, and it passes all three ids to the DAO in
    ''' the same order.
    ''' </summary>
    Public Function GetComplementoPagoTercero(OperationBookId As Integer, OperationId As Integer, ConceptoId As Integer) As CLS_PorCuentadeTerceros
        Try
            If OperationId > 0 Then
                Dim _cls = New CLS_PorCuentadeTercerosDAO() With {.ConnectionString = ConnectionString}
                Dim _objData = _cls.GetComplementByConceptId(OperationBookId, OperationId, ConceptoId)
                If _objData IsNot Nothing Then
                    Dim _complemento = New CFDLib.Entities.Complementos.PagoTerceros.CLS_PorCuentadeTerceros()
                    _complemento.Version = _objData.Version
                    _complemento.RFC = _objData.RFC
                    _complemento.Nombre = _objData.Nombre
                    ' The third party's fiscal address is created only when InformacionTercero
                    ' exists and its Calle is non-empty after trimming. A blank street therefore
                    ' drops the whole address, even if the other address fields have values.
                    If _objData.InformacionTercero IsNot Nothing AndAlso Not String.IsNullOrEmpty(_objData.InformacionTercero.Calle.ToString.Trim()) Then
                        _complemento.InformacionFiscalTercero = New CFDLib.Entities.Complementos.PagoTerceros.CLS_InformacionFiscalTercero()
                        _complemento.InformacionFiscalTercero.Calle = _objData.InformacionTercero.Calle
                        _complemento.InformacionFiscalTercero.CodigoPostal = _objData.InformacionTercero.CodigoPostal
                        _complemento.InformacionFiscalTercero.Colonia = _objData.InformacionTercero.Colonia
                        _complemento.InformacionFiscalTercero.Estado = _objData.InformacionTercero.Estado
                        _complemento.InformacionFiscalTercero.Localidad = _objData.InformacionTercero.Localidad
                        _complemento.InformacionFiscalTercero.Municipio = _objData.InformacionTercero.Municipio
                        _complemento.InformacionFiscalTercero.NoExterior = _objData.InformacionTercero.NoExterior
                        _complemento.InformacionFiscalTercero.NoInterior = _objData.InformacionTercero.NoInterior
                        _complemento.InformacionFiscalTercero.Pais = _objData.InformacionTercero.Pais
                        _complemento.InformacionFiscalTercero.Referencia = _objData.InformacionTercero.Referencia
                    End If

                    ' The header customs data is copied as a single object whenever the source
                    ' provides one, without checking its fields.
                    If _objData.Aduana IsNot Nothing Then
                        _complemento.InformacionAduanera = New CFDLib.Entities.Complementos.PagoTerceros.CLS_InformacionAduanera()
                        _complemento.InformacionAduanera.Aduana = _objData.Aduana.Aduana
                        _complemento.InformacionAduanera.Fecha = _objData.Aduana.Fecha
                        _complemento.InformacionAduanera.Numero = _objData.Aduana.Numero
                    End If

                    ' Taxes are mandatory. A missing Impuestos, or one where both Retenciones and
                    ' Traslados are Nothing, throws. The throw is caught by this method's own
                    ' Catch, so the caller sees the message prefixed with
                    ' "GetComplementoPagoTercero: ". Empty lists pass this check. For example,
                    ' Retenciones with zero items and Traslados as Nothing produce an Impuestos
                    ' object with neither list set.
                    If _objData.Impuestos Is Nothing OrElse (_objData.Impuestos.Retenciones Is Nothing AndAlso _objData.Impuestos.Traslados Is Nothing) Then
                        Throw New Exception("Los Impuestos son obligatorios para los complementos por pago de terceros.")
                    Else
                        _complemento.Impuestos = New CFDLib.Entities.Complementos.PagoTerceros.CLS_Impuestos
                    End If

                    If _objData.Impuestos.Retenciones IsNot Nothing AndAlso _objData.Impuestos.Retenciones.Count > 0 Then
                        _complemento.Impuestos.Retenciones = New List(Of CFDLib.Entities.Complementos.PagoTerceros.CLS_Retencion)
                        For Each itm In _objData.Impuestos.Retenciones
                            Dim _retenc = New CFDLib.Entities.Complementos.PagoTerceros.CLS_Retencion()
                            _retenc.Importe = itm.Importe
                            ' The retention tax is classified by its trimmed, upper-cased text: "
                            ' iva " becomes IVA, and any other value, such as "isr" or "IEPS",
                            ' becomes ISR. IIf evaluates both branches and returns Object, which
                            ' is converted on assignment.
                            _retenc.Impuesto = IIf(itm.Impuesto.ToString.Trim.ToUpper.Equals("IVA"), enumImpuestoRetencion.IVA, enumImpuestoRetencion.ISR)
                            _complemento.Impuestos.Retenciones.Add(_retenc)
                        Next
                    End If
                    If _objData.Impuestos.Traslados IsNot Nothing AndAlso _objData.Impuestos.Traslados.Count > 0 Then
                        _complemento.Impuestos.Traslados = New List(Of CFDLib.Entities.Complementos.PagoTerceros.CLS_Traslado)
                        For Each itm In _objData.Impuestos.Traslados
                            Dim _trasl = New CFDLib.Entities.Complementos.PagoTerceros.CLS_Traslado()
                            _trasl.Importe = itm.Importe
                            ' Transferred taxes are only upper-cased, not trimmed, and keep their
                            ' text form, unlike retentions, which are mapped to an enumeration.
                            _trasl.Impuesto = itm.Impuesto.ToUpper
                            _trasl.Tasa = itm.Tasa
                            _complemento.Impuestos.Traslados.Add(_trasl)
                        Next
                    End If

                    ' The property tax account is set only when the number is neither DBNull nor
                    ' an empty string. The DBNull test comes first so that IsNullOrEmpty is never
                    ' evaluated against DBNull.
                    If _objData.CuentaPredial IsNot Nothing AndAlso Not IsDBNull(_objData.CuentaPredial.NumeroPredial) AndAlso Not String.IsNullOrEmpty(_objData.CuentaPredial.NumeroPredial) Then
                        _complemento.CuentaPredial = New CFDLib.Entities.Complementos.PagoTerceros.CLS_CuentaPredial()
                        _complemento.CuentaPredial.Numero = _objData.CuentaPredial.NumeroPredial
                    End If

                    ' Each part is copied with its quantities and amounts, and its own list of
                    ' customs entries is created only when the source list has at least one item.
                    ' Otherwise it is left unset rather than empty.
                    If _objData.Parte IsNot Nothing AndAlso _objData.Parte.Count > 0 Then
                        _complemento.Parte = New List(Of CFDLib.Entities.Complementos.PagoTerceros.CLS_Parte)
                        For Each itm In _objData.Parte
                            Dim _itm = New CFDLib.Entities.Complementos.PagoTerceros.CLS_Parte()
                            With _itm
                                .Cantidad = itm.Cantidad
                                .Descripcion = itm.Descripcion
                                .Importe = itm.Importe
                                .NoIdentificacion = itm.NoIdentificacion
                                .Unidad = itm.Unidad
                                .ValorUnitario = itm.ValorUnitario
                            End With
                            If itm.InformacionAduanera IsNot Nothing AndAlso itm.InformacionAduanera.Count > 0 Then
                                _itm.InformacionAduanera = New List(Of CFDLib.Entities.Complementos.PagoTerceros.CLS_InformacionAduanera)
                                For Each itmIn In itm.InformacionAduanera
                                    Dim _itmin = New CFDLib.Entities.Complementos.PagoTerceros.CLS_InformacionAduanera()
                                    With _itmin
                                        .Aduana = itmIn.Aduana
                                        .Fecha = itmIn.Fecha
                                        .Numero = itmIn.Numero
                                    End With
                                    _itm.InformacionAduanera.Add(_itmin)
                                Next
                            End If
                            _complemento.Parte.Add(_itm)
                        Next
                    End If
                    ' Optional sections whose source data was missing stay unset on the returned
                    ' complement. Only Impuestos is guaranteed to exist.
                    Return _complemento
                End If
            End If
        Catch ex As Exception
            ' Validation failures and data access errors both end here and are indistinguishable
            ' to the caller except by message.
            Throw New Exception("GetComplementoPagoTercero: " + ex.Message)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns one fiscal legends complement holding every legend stored for the operation. It
    ''' returns Nothing when OperationId is not positive, the DAO returns Nothing, or the DAO result
    ''' has no legends.
    ''' </summary>
    Public Function GetComplementoLeyendasFiscales(OperationBookId As Integer, OperationId As Integer) As CFDLib.Entities.Complementos.CLS_LeyendasFiscales
        Try
            If OperationId > 0 Then
                Dim _cls = New CLS_LeyendasFiscalesDAO() With {.ConnectionString = ConnectionString}
                Dim _lsData = _cls.GetComplementsByOperacionId(OperationBookId, OperationId)
                If _lsData IsNot Nothing AndAlso _lsData.Leyendas IsNot Nothing AndAlso _lsData.Leyendas.Count > 0 Then

                    Dim _itm = New CFDLib.Entities.Complementos.CLS_LeyendasFiscales()
                    _itm.Version = _lsData.Version
                    _itm.Leyendas = New List(Of CFDLib.Entities.Complementos.CLS_Leyenda)

                    For Each itm In _lsData.Leyendas
                        Dim _fis = New CFDLib.Entities.Complementos.CLS_Leyenda()
                        ' Each of the three legend fields is trimmed before being stored. A field
                        ' that is Nothing, empty or only whitespace is left unset. For example, a
                        ' Norma of "  " stays unset, while " NOM-1 " is stored as "NOM-1".
                        If itm.DisposicionFiscal IsNot Nothing AndAlso Not String.IsNullOrEmpty(itm.DisposicionFiscal.Trim) Then
                            _fis.disposicionFiscal = itm.DisposicionFiscal.Trim
                        End If
                        If itm.Norma IsNot Nothing AndAlso Not String.IsNullOrEmpty(itm.Norma.Trim) Then
                            _fis.norma = itm.Norma.Trim
                        End If
                        If itm.TextoLeyenda IsNot Nothing AndAlso Not String.IsNullOrEmpty(itm.TextoLeyenda.Trim) Then
                            _fis.textoLeyenda = itm.TextoLeyenda.Trim
                        End If
                        ' A legend is added even when all three fields were blank, so the count of
                        ' legends always matches the source.
                        _itm.Leyendas.Add(_fis)
                    Next


                    Return _itm
                End If
            End If

        Catch ex As Exception
            ' As in the other methods, only the prefixed message of the original exception
            ' survives.
            Throw New Exception("GetComplementoLeyendasFiscales: " + ex.Message)
        End Try

        Return Nothing
    End Function

#End Region

End Class
