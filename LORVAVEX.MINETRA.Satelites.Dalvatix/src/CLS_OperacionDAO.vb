' Saves the first CCE complement entry of an operation as a three-level tree of book rows: one
' complement row, one row per good, and one row per specific description of each good. At each
' level an existing row is looked up first; if found it is updated, otherwise a new row is
' inserted, all through the shared InsertinBook and UpdateinBook functions. The row id from each
' level becomes the OperacionId link written into the level below, so a parent must be saved
' before its children. The class also exposes a shared book name for operation records.
Imports System.Data.Common
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eDATA
Imports LORVAVEX.MINETRA.CoreFoundation.Totals


Partial Public Class CLS_OperacionDAO
    Inherits LORVAVEX.MINETRA.CoreFoundation.CLS_BaseDataObject


#Region "Members"
    ''' <summary>
    ''' Book name for operation records, returned by BookName; being Shared, one value serves every
    ''' instance.
    ''' </summary>
    Private Shared _BookName As String = "Operacion"
#End Region

#Region "Properties" 

    Public Shared ReadOnly Property BookName() As String
        Get
            Return _BookName
        End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Writes OperacionInfo.CCE(0), its goods and their descriptions, updating rows that already
    ''' exist. CCE must hold at least one entry, and Emisor, Propietario, Receptor and Destinatario
    ''' (with their Domicilio) must be set, because each is dereferenced without a check.
    ''' </summary>
    Public Overridable Function InsertCCE2(ByVal OperacionInfo As CLS_OperacionInfo) As Boolean
        Try
            Dim lComercioExteriorDAO As New LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer.Complementos.CLS_ComercioExteriorDAO
            Dim lComercioExteriorException As Long = 0
            Dim ListaComercioExterior As List(Of LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects.Complementos.CLS_ComercioExteriorInfo)
            ' Looks up a complement already stored for this operation by book id and operation id.
            ' Only the first match is used, and lComercioExteriorException staying 0 means none
            ' exists.
            ListaComercioExterior = lComercioExteriorDAO.GetComplementoByOperationId(OperacionInfo.BookId, OperacionInfo.Id)
            If ListaComercioExterior.Count > 0 Then
                lComercioExteriorException = ListaComercioExterior(0).Id
            End If


            ' Field names are column names in the complement book and are filled from the first
            ' CCE entry. CertificadoOrigen and Subdivision are read through .Value, so they must
            ' hold a value.
            Dim lstFields As New List(Of CLS_FieldValues)
            With OperacionInfo
                lstFields.Add(New CLS_FieldValues("OperacionId", .Id))
                lstFields.Add(New CLS_FieldValues("OperacionBookId", .BookId))
                lstFields.Add(New CLS_FieldValues("Version", .CCE(0).Version))
                lstFields.Add(New CLS_FieldValues("MotivoTraslado", .CCE(0).MotivoTraslado))
                lstFields.Add(New CLS_FieldValues("TipoOperacion", .CCE(0).TipoOperacion))
                lstFields.Add(New CLS_FieldValues("ClaveDePedimento", .CCE(0).ClaveDePedimento))
                lstFields.Add(New CLS_FieldValues("CertificadoOrigen", .CCE(0).CertificadoOrigen.Value))
                lstFields.Add(New CLS_FieldValues("NumCertificadoOrigen", .CCE(0).NumCertificadoOrigen))
                lstFields.Add(New CLS_FieldValues("NumeroExportadorConfiable", .CCE(0).NumeroExportadorConfiable))
                lstFields.Add(New CLS_FieldValues("Incoterm", .CCE(0).Incoterm))
                lstFields.Add(New CLS_FieldValues("Subdivision", .CCE(0).Subdivision.Value))
                lstFields.Add(New CLS_FieldValues("Observaciones", .CCE(0).Observaciones))
                lstFields.Add(New CLS_FieldValues("TipoCambioUSD", .CCE(0).TipoCambioUSD))
                lstFields.Add(New CLS_FieldValues("TotalUSD", .CCE(0).TotalUSD))


                ' The Emisor, Propietario, Receptor and Destinatario data are flattened into this
                ' one row. Emisor and Receptor address columns carry a role suffix, while
                ' Destinatario address columns have none.
                lstFields.Add(New CLS_FieldValues("EmisorCurp", .CCE(0).Emisor.Curp))

                lstFields.Add(New CLS_FieldValues("CalleEmisor", .CCE(0).Emisor.Domicilio.Calle))
                lstFields.Add(New CLS_FieldValues("NumeroExteriorEmisor", .CCE(0).Emisor.Domicilio.NumeroExterior))
                lstFields.Add(New CLS_FieldValues("NumeroInteriorEmisor", .CCE(0).Emisor.Domicilio.NumeroInterior))
                lstFields.Add(New CLS_FieldValues("ColoniaEmisor", .CCE(0).Emisor.Domicilio.Colonia))
                lstFields.Add(New CLS_FieldValues("LocalidadEmisor", .CCE(0).Emisor.Domicilio.Localidad))
                lstFields.Add(New CLS_FieldValues("ReferenciaEmisor", .CCE(0).Emisor.Domicilio.Referencia))
                lstFields.Add(New CLS_FieldValues("MunicipioEmisor", .CCE(0).Emisor.Domicilio.Municipio))
                lstFields.Add(New CLS_FieldValues("EstadoEmisor", .CCE(0).Emisor.Domicilio.Estado))
                lstFields.Add(New CLS_FieldValues("PaisEmisor", .CCE(0).Emisor.Domicilio.Pais))
                lstFields.Add(New CLS_FieldValues("CodigoPostalEmisor", .CCE(0).Emisor.Domicilio.CodigoPostal))

                lstFields.Add(New CLS_FieldValues("PropietarioNumRegIdTrib", .CCE(0).Propietario.NumRegIdTrib))
                lstFields.Add(New CLS_FieldValues("ResidenciaFiscal", .CCE(0).Propietario.ResidenciaFiscal))

                lstFields.Add(New CLS_FieldValues("ReceptorCurp", .CCE(0).Receptor.Curp))
                lstFields.Add(New CLS_FieldValues("ReceptorNumRegIdTrib", .CCE(0).Receptor.NumRegIdTrib))

                lstFields.Add(New CLS_FieldValues("CalleReceptor", .CCE(0).Receptor.Domicilio.Calle))
                lstFields.Add(New CLS_FieldValues("NumeroExteriorReceptor", .CCE(0).Receptor.Domicilio.NumeroExterior))
                lstFields.Add(New CLS_FieldValues("NumeroInteriorReceptor", .CCE(0).Receptor.Domicilio.NumeroInterior))
                lstFields.Add(New CLS_FieldValues("ColoniaReceptor", .CCE(0).Receptor.Domicilio.Colonia))
                lstFields.Add(New CLS_FieldValues("LocalidadReceptor", .CCE(0).Receptor.Domicilio.Localidad))
                lstFields.Add(New CLS_FieldValues("ReferenciaReceptor", .CCE(0).Receptor.Domicilio.Referencia))
                lstFields.Add(New CLS_FieldValues("MunicipioReceptor", .CCE(0).Receptor.Domicilio.Municipio))
                lstFields.Add(New CLS_FieldValues("EstadoReceptor", .CCE(0).Receptor.Domicilio.Estado))
                lstFields.Add(New CLS_FieldValues("PaisReceptor", .CCE(0).Receptor.Domicilio.Pais))
                lstFields.Add(New CLS_FieldValues("CodigoPostalReceptor", .CCE(0).Receptor.Domicilio.CodigoPostal))

                lstFields.Add(New CLS_FieldValues("DestinatarioNumRegIdTrib", .CCE(0).Destinatario.NumRegIdTrib))
                lstFields.Add(New CLS_FieldValues("Rfc", .CCE(0).Destinatario.Rfc))
                lstFields.Add(New CLS_FieldValues("DestinatarioCurp", .CCE(0).Destinatario.Curp))

                lstFields.Add(New CLS_FieldValues("Nombre", .CCE(0).Destinatario.Nombre))
                lstFields.Add(New CLS_FieldValues("Calle", .CCE(0).Destinatario.Domicilio.Calle))
                lstFields.Add(New CLS_FieldValues("NumeroExterior", .CCE(0).Destinatario.Domicilio.NumeroExterior))
                lstFields.Add(New CLS_FieldValues("NumeroInterior", .CCE(0).Destinatario.Domicilio.NumeroInterior))
                lstFields.Add(New CLS_FieldValues("Colonia", .CCE(0).Destinatario.Domicilio.Colonia))
                lstFields.Add(New CLS_FieldValues("Localidad", .CCE(0).Destinatario.Domicilio.Localidad))
                lstFields.Add(New CLS_FieldValues("Referencia", .CCE(0).Destinatario.Domicilio.Referencia))
                lstFields.Add(New CLS_FieldValues("Municipio", .CCE(0).Destinatario.Domicilio.Municipio))
                lstFields.Add(New CLS_FieldValues("Estado", .CCE(0).Destinatario.Domicilio.Estado))
                lstFields.Add(New CLS_FieldValues("Pais", .CCE(0).Destinatario.Domicilio.Pais))
                lstFields.Add(New CLS_FieldValues("CodigoPostal", .CCE(0).Destinatario.Domicilio.CodigoPostal))

            End With

            ' Either branch leaves lIdComercioExterior holding the complement row id. For example,
            ' an existing row 57 is updated in place and 57 is kept; with no existing row, the id
            ' returned by InsertinBook (say 120) is used. The Long id is narrowed to Integer here.
            Dim lIdComercioExterior As Integer = 0
            If lComercioExteriorException > 0 Then
                lIdComercioExterior = lComercioExteriorException
                LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Complementos.CLS_ComercioExteriorBAL.BookName, lstFields, Nothing, lComercioExteriorException)
            Else
                lIdComercioExterior = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Complementos.CLS_ComercioExteriorBAL.BookName, lstFields, Nothing)
            End If

            ' Each good is linked to the complement row, not to the operation, so its OperacionId
            ' column receives lIdComercioExterior (57 or 120 in the example above).
            For Each lMercanciaItem In OperacionInfo.CCE(0).Mercancias
                lstFields = New List(Of CLS_FieldValues)
                With lMercanciaItem
                    lstFields.Add(New CLS_FieldValues("OperacionId", lIdComercioExterior))
                    lstFields.Add(New CLS_FieldValues("NoIdentificacion", .NoIdentificacion))
                    lstFields.Add(New CLS_FieldValues("FraccionArancelaria", .FraccionArancelaria))
                    lstFields.Add(New CLS_FieldValues("CantidadAduana", .CantidadAduana))
                    lstFields.Add(New CLS_FieldValues("UnidadAduana", .UnidadAduana))
                    lstFields.Add(New CLS_FieldValues("ValorUnitarioAduana", .ValorUnitarioAduana))
                    lstFields.Add(New CLS_FieldValues("ValorDolares", .ValorDolares))
                End With

                Dim lObjectData As New LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer.Complementos.CLS_ComercioExteriorDAO
                Dim listaException As List(Of LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects.Complementos.CLS_Mercancia)
                ' A good is matched to a stored row by its NoIdentificacion under this complement
                ' id, and the first match is the one updated.
                listaException = lObjectData.GetComplementoByOperationId2(lMercanciaItem.NoIdentificacion, lIdComercioExterior)

                ' Mercancia ends up as the goods row id (for example, 300), which becomes the
                ' OperacionId of that good's descriptions.
                Dim Mercancia As Integer = 0
                If listaException.Count > 0 Then
                    Mercancia = listaException(0).Id
                    LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Complementos.CLS_MercanciaBAL.BookName, lstFields, Nothing, listaException(0).Id)
                Else
                    Mercancia = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Complementos.CLS_MercanciaBAL.BookName, lstFields, Nothing)
                End If


                For Each lDescripcion In lMercanciaItem.DescripcionesEspecificas
                    ' Descriptions whose Marca is Nothing or only whitespace are skipped entirely
                    ' and never written.
                    If Not lDescripcion.Marca Is Nothing AndAlso lDescripcion.Marca.Trim <> "" Then
                        lstFields = New List(Of CLS_FieldValues)
                        With lDescripcion
                            ' Null Modelo, SubModelo and NumeroSerie values are replaced with
                            ' empty strings on the caller's description objects themselves, so the
                            ' change is still visible after the call returns.
                            If .Modelo Is Nothing Then .Modelo = ""
                            If .SubModelo Is Nothing Then .SubModelo = ""
                            If .NumeroSerie Is Nothing Then .NumeroSerie = ""

                            lstFields.Add(New CLS_FieldValues("OperacionId", Mercancia))
                            lstFields.Add(New CLS_FieldValues("Marca", .Marca))
                            lstFields.Add(New CLS_FieldValues("Modelo", .Modelo))
                            lstFields.Add(New CLS_FieldValues("SubModelo", .SubModelo))
                            lstFields.Add(New CLS_FieldValues("NumeroSerie", .NumeroSerie))
                        End With
                        ' Descriptions are inserted only when the complement row was newly
                        ' inserted in this call. When an existing complement was found this branch
                        ' is empty, so on a re-save stored descriptions are neither updated nor
                        ' added to, even though their goods rows are updated.
                        If lComercioExteriorException > 0 Then
                        Else
                            LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Complementos.CLS_DescripcionEspecificaBAL.BookName, lstFields, Nothing)
                        End If
                    End If

                Next

            Next

            ' Reached only after every level has been written; the method has no path that returns
            ' False.
            Return True
        Catch eEx As Exception
            ' Any failure from the lookups or the book writes is passed on to the caller instead
            ' of being turned into a False result.
            Throw eEx
        End Try
    End Function

#End Region

End Class
