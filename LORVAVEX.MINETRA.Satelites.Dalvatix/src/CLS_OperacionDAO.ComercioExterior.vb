' Saves an operation's foreign-trade complement as three levels of book records: one header row,
' one row per good, and one row per specific description of each good. Each level is added and
' updated before the next, because a child row stores its parent's NUM_DOC, read back after the
' parent's Update, rather than the operation id. All three levels share the BookDataset field,
' which is replaced at each step.
#Region "Imports"

Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects.Complementos
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Complementos

#End Region

Partial Public Class CLS_OperacionDAO
    Inherits CLS_BaseDataObject

#Region "Atributos"

    ''' <summary>
    ''' Reassigned for every book and parent key inside InsertCCE, so after a call it refers to
    ''' whichever dataset was written last.
    ''' </summary>
    Private BookDataset As CLS_BookDataset


#End Region

#Region "Métodos"

    ''' <summary>
    ''' Either returns True after the header, every good and every description have been updated, or
    ''' lets the exception reach the caller.
    ''' </summary>
    Public Overridable Function InsertCCE(ByVal OperacionInfo As CLS_OperacionInfo) As Boolean
        Dim _Resultado As Boolean = False

        Try
            ' Loads the header book filtered by the operation id, so the Select after Update on
            ' the same filter finds the row added here.
            BookDataset = New CLS_BookDataset(CLS_ComercioExteriorBAL.BookName, String.Format("OperacionID = {0}", OperacionInfo.Id))
            Dim mRow As DataRow = BookDataset.HeaderTable.NewRow()

            mRow("OperacionId") = OperacionInfo.Id

            ' Only the first CCE entry is read. Its emitter, receiver and recipient address fields
            ' are flattened into this one header row, so CCE needs at least one item, and Emisor,
            ' Receptor, Destinatario and Domicilio must not be Nothing.
            mRow("Version") = OperacionInfo.CCE.Item(0).Version
            mRow("TipoOperacion") = OperacionInfo.CCE.Item(0).TipoOperacion
            mRow("ClaveDePedimento") = OperacionInfo.CCE.Item(0).ClaveDePedimento
            mRow("CertificadoOrigen") = OperacionInfo.CCE.Item(0).CertificadoOrigen
            mRow("NumCertificadoOrigen") = OperacionInfo.CCE.Item(0).NumCertificadoOrigen
            mRow("NumeroExportadorConfiable") = OperacionInfo.CCE.Item(0).NumeroExportadorConfiable
            mRow("Incoterm") = OperacionInfo.CCE.Item(0).Incoterm
            mRow("Subdivision") = OperacionInfo.CCE.Item(0).Subdivision
            mRow("Observaciones") = OperacionInfo.CCE.Item(0).Observaciones
            mRow("TipoCambioUSD") = OperacionInfo.CCE.Item(0).TipoCambioUSD
            mRow("TotalUSD") = OperacionInfo.CCE.Item(0).TotalUSD
            mRow("EmisorCurp") = OperacionInfo.CCE.Item(0).Emisor.Curp
            mRow("ReceptorCurp") = OperacionInfo.CCE.Item(0).Receptor.Curp
            mRow("ReceptorNumRegIdTrib") = OperacionInfo.CCE.Item(0).Receptor.NumRegIdTrib
            mRow("DestinatarioNumRegIdTrib") = OperacionInfo.CCE.Item(0).Destinatario.NumRegIdTrib
            mRow("Rfc") = OperacionInfo.CCE.Item(0).Destinatario.Rfc
            mRow("DestinatarioCurp") = OperacionInfo.CCE.Item(0).Destinatario.Curp
            mRow("Nombre") = OperacionInfo.CCE.Item(0).Destinatario.Nombre
            mRow("Calle") = OperacionInfo.CCE.Item(0).Destinatario.Domicilio.Calle
            mRow("NumeroExterior") = OperacionInfo.CCE.Item(0).Destinatario.Domicilio.NumeroExterior
            mRow("NumeroInterior") = OperacionInfo.CCE.Item(0).Destinatario.Domicilio.NumeroInterior
            mRow("Colonia") = OperacionInfo.CCE.Item(0).Destinatario.Domicilio.Colonia
            mRow("Localidad") = OperacionInfo.CCE.Item(0).Destinatario.Domicilio.Localidad
            mRow("Referencia") = OperacionInfo.CCE.Item(0).Destinatario.Domicilio.Referencia
            mRow("Municipio") = OperacionInfo.CCE.Item(0).Destinatario.Domicilio.Municipio
            mRow("Estado") = OperacionInfo.CCE.Item(0).Destinatario.Domicilio.Estado
            mRow("Pais") = OperacionInfo.CCE.Item(0).Destinatario.Domicilio.Pais
            mRow("CodigoPostal") = OperacionInfo.CCE.Item(0).Destinatario.Domicilio.CodigoPostal

            BookDataset.HeaderTable.Rows.Add(mRow)
            ' Update runs before the Select below, because the NUM_DOC read there becomes the key
            ' for every good.
            BookDataset.Update()


            Dim rowsC As DataRow() = BookDataset.HeaderTable.Select("OperacionID = " & OperacionInfo.Id)
            ' rowsC(0) is taken as this operation's header. If the filter matches no row, the
            ' indexing throws and the insert stops.
            Dim numDocCCE As Integer = CInt(rowsC(0)("NUM_DOC"))
            Dim cont As Integer = 0

            'INSERTAR LAS MERCANCIAS ASOCIADAS A ESA OPERACION
            For Each obj As CLS_Mercancia In OperacionInfo.CCE.Item(0).Mercancias
                ' Each good reloads the goods book filtered by the header's NUM_DOC. That NUM_DOC
                ' is stored in the good's OperacionId column, which links the good to its header.
                BookDataset = New CLS_BookDataset(CLS_MercanciaBAL.BookName, String.Format("OperacionID = {0}", numDocCCE))

                Dim row As DataRow = BookDataset.HeaderTable.NewRow()

                row("OperacionId") = numDocCCE

                row("NoIdentificacion") = obj.NoIdentificacion
                row("FraccionArancelaria") = obj.FraccionArancelaria
                row("CantidadAduana") = obj.CantidadAduana
                row("UnidadAduana") = obj.UnidadAduana
                row("ValorUnitarioAduana") = obj.ValorUnitarioAduana
                row("ValorDolares") = obj.ValorDolares

                BookDataset.HeaderTable.Rows.Add(row)
                BookDataset.Update()

                Dim rowsM As DataRow() = BookDataset.HeaderTable.Select("OperacionID = " & numDocCCE)
                ' cont counts the goods already inserted, so the second good reads rowsM(1). This
                ' expects the selected rows to be exactly this header's goods, in insertion order.
                Dim numDocMerca As Integer = CInt(rowsM(cont)("NUM_DOC"))

                'INSERTAR LAS LIBROS DE LAS MANCIAS ASOCIAS (ADUANA)
                For Each dato As CLS_DescripcionEspecifica In obj.DescripcionesEspecificas
                    ' Descriptions are keyed by the good's NUM_DOC in the same way, and each one
                    ' is updated on its own. A good with no descriptions skips this loop.
                    BookDataset = New CLS_BookDataset(CLS_DescripcionEspecificaBAL.BookName, String.Format("OperacionID = {0}", numDocMerca))

                    Dim newRow As DataRow = BookDataset.HeaderTable.NewRow()

                    newRow("OperacionId") = numDocMerca
                    newRow("Marca") = dato.Marca
                    newRow("Modelo") = dato.Modelo
                    newRow("SubModelo") = dato.SubModelo
                    newRow("NumeroSerie") = dato.NumeroSerie

                    BookDataset.HeaderTable.Rows.Add(newRow)
                    BookDataset.Update()
                Next

                ' Advances only after the good and all of its descriptions are written, keeping
                ' the index in step with the next good's row.
                cont += 1

            Next

            ' Reached only after every level has been updated. A failure partway through leaves
            ' the earlier updates in place, because nothing here undoes them.
            _Resultado = True

        Catch ex As Exception
            Throw ex
        End Try

        Return _Resultado
    End Function

#End Region

End Class
