' Marks an invoice entity as a test copy by prefixing its issuer and receiver text fields. It also
' builds partial-construction-services complement entities for an operation from one of two
' sources: a generic book dataset filtered by operation id, or a data-access object that returns
' stored complement rows. Both getters return Nothing when the id is not positive or no data is
' found. Any failure is rethrown as a plain Exception that carries only the original message.
' ReplaceValuesTest changes the entity it is given in place, so the caller sees the marked values
' in the same object it passed.
Imports CORE5
Imports System.Transactions
Imports System.Collections.Generic
Imports LORVAVEX.PTI.MTI
Imports LORVAVEX.DAO
Imports LORVAVEX.PTI.PAC
Imports LORVAVEX.MINETRA.Satelites
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.Common
Imports LORVAVEX.MINETRA.CoreFoundation.ReportManagement
Imports LORVAVEX.MINETRA.CoreFoundation.SecurityManagement
Imports System.Xml.Serialization
Imports System.Drawing
Imports System.Linq
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Partial Public Class CLS_OperacionBAL
#Region "Methods"
    ''' <summary>
    ''' Each non-blank field gets "_PRUEBA_" plus five spaces in front of it, so a Nombre of "Obra
    ''' Norte" becomes "_PRUEBA_     Obra Norte". Blank or whitespace-only fields are left as they
    ''' are. Calling the method twice adds the prefix twice. Only the address objects are checked
    ''' for Nothing. Emisor, Receptor and each string field are dereferenced through ToString, so if
    ''' any of them is Nothing a NullReferenceException is thrown.
    ''' </summary>
    Public Sub ReplaceValuesTest(ByVal mLorvavexComprobante As CFDLib.Entities.ComprobanteEntity)
        With mLorvavexComprobante
            ' Trim is used only for the emptiness test; the stored value keeps its original
            ' spacing behind the prefix.
            If Not String.IsNullOrEmpty(.Emisor.Nombre.ToString().Trim()) Then
                .Emisor.Nombre = "_PRUEBA_     " + .Emisor.Nombre
            End If
            ' Addresses are optional on the entity, so the whole block is skipped when the fiscal
            ' address is Nothing.
            If .Emisor.DomicilioFiscal IsNot Nothing Then
                If Not String.IsNullOrEmpty(.Emisor.DomicilioFiscal.Calle.ToString().Trim()) Then
                    .Emisor.DomicilioFiscal.Calle = "_PRUEBA_     " + .Emisor.DomicilioFiscal.Calle
                End If
                If Not String.IsNullOrEmpty(.Emisor.DomicilioFiscal.NoExterior.ToString().Trim()) Then
                    .Emisor.DomicilioFiscal.NoExterior = "_PRUEBA_     " + .Emisor.DomicilioFiscal.NoExterior
                End If
                If Not String.IsNullOrEmpty(.Emisor.DomicilioFiscal.NoInterior.ToString().Trim()) Then
                    .Emisor.DomicilioFiscal.NoInterior = "_PRUEBA_     " + .Emisor.DomicilioFiscal.NoInterior
                End If
                If Not String.IsNullOrEmpty(.Emisor.DomicilioFiscal.Colonia.ToString().Trim()) Then
                    .Emisor.DomicilioFiscal.Colonia = "_PRUEBA_     " + .Emisor.DomicilioFiscal.Colonia
                End If
                If Not String.IsNullOrEmpty(.Emisor.DomicilioFiscal.Referencia.ToString().Trim()) Then
                    .Emisor.DomicilioFiscal.Referencia = "_PRUEBA_     " + .Emisor.DomicilioFiscal.Referencia
                End If
            End If
            ' The issued-at location is handled like the fiscal address and covers the same five
            ' fields; locality, municipality and state are not marked here.
            If .Emisor.ExpedidoEn IsNot Nothing Then
                If Not String.IsNullOrEmpty(.Emisor.ExpedidoEn.Calle.ToString().Trim()) Then
                    .Emisor.ExpedidoEn.Calle = "_PRUEBA_     " + .Emisor.ExpedidoEn.Calle
                End If
                If Not String.IsNullOrEmpty(.Emisor.ExpedidoEn.NoExterior.ToString().Trim()) Then
                    .Emisor.ExpedidoEn.NoExterior = "_PRUEBA_     " + .Emisor.ExpedidoEn.NoExterior
                End If
                If Not String.IsNullOrEmpty(.Emisor.ExpedidoEn.NoInterior.ToString().Trim()) Then
                    .Emisor.ExpedidoEn.NoInterior = "_PRUEBA_     " + .Emisor.ExpedidoEn.NoInterior
                End If
                If Not String.IsNullOrEmpty(.Emisor.ExpedidoEn.Colonia.ToString().Trim()) Then
                    .Emisor.ExpedidoEn.Colonia = "_PRUEBA_     " + .Emisor.ExpedidoEn.Colonia
                End If
                If Not String.IsNullOrEmpty(.Emisor.ExpedidoEn.Referencia.ToString().Trim()) Then
                    .Emisor.ExpedidoEn.Referencia = "_PRUEBA_     " + .Emisor.ExpedidoEn.Referencia
                End If
            End If
            If Not String.IsNullOrEmpty(.Receptor.Nombre.ToString().Trim()) Then
                .Receptor.Nombre = "_PRUEBA_     " + .Receptor.Nombre
            End If
            ' The receiver's e-mail is marked too, while on the issuer side only the name and
            ' address fields are touched.
            If Not String.IsNullOrEmpty(.Receptor.Email.ToString().Trim()) Then
                .Receptor.Email = "_PRUEBA_     " + .Receptor.Email
            End If
            ' The receiver address is the only block that also marks Localidad, Municipio and
            ' Estado.
            If .Receptor.Domicilio IsNot Nothing Then
                If Not String.IsNullOrEmpty(.Receptor.Domicilio.Calle.ToString().Trim()) Then
                    .Receptor.Domicilio.Calle = "_PRUEBA_     " + .Receptor.Domicilio.Calle
                End If
                If Not String.IsNullOrEmpty(.Receptor.Domicilio.NoExterior.ToString().Trim()) Then
                    .Receptor.Domicilio.NoExterior = "_PRUEBA_     " + .Receptor.Domicilio.NoExterior
                End If
                If Not String.IsNullOrEmpty(.Receptor.Domicilio.NoInterior.ToString().Trim()) Then
                    .Receptor.Domicilio.NoInterior = "_PRUEBA_     " + .Receptor.Domicilio.NoInterior
                End If
                If Not String.IsNullOrEmpty(.Receptor.Domicilio.Colonia.ToString().Trim()) Then
                    .Receptor.Domicilio.Colonia = "_PRUEBA_     " + .Receptor.Domicilio.Colonia
                End If
                If Not String.IsNullOrEmpty(.Receptor.Domicilio.Localidad.ToString().Trim()) Then
                    .Receptor.Domicilio.Localidad = "_PRUEBA_     " + .Receptor.Domicilio.Localidad
                End If
                If Not String.IsNullOrEmpty(.Receptor.Domicilio.Referencia.ToString().Trim()) Then
                    .Receptor.Domicilio.Referencia = "_PRUEBA_     " + .Receptor.Domicilio.Referencia
                End If
                If Not String.IsNullOrEmpty(.Receptor.Domicilio.Municipio.ToString().Trim()) Then
                    .Receptor.Domicilio.Municipio = "_PRUEBA_     " + .Receptor.Domicilio.Municipio
                End If
                If Not String.IsNullOrEmpty(.Receptor.Domicilio.Estado.ToString().Trim()) Then
                    .Receptor.Domicilio.Estado = "_PRUEBA_     " + .Receptor.Domicilio.Estado
                End If
            End If
        End With
    End Sub
    ''' <summary>
    ''' Finds the book registered under CLS_ServiciosParcialesBAL.BookName and loads its data
    ''' filtered to this operation. Only the first header row is mapped, into a single entity with a
    ''' new Inmueble. Returns Nothing when the id is zero or negative, when the book is not found or
    ''' has Id 0, or when no header row matches.
    ''' </summary>
    Public Function GetComplementoServiciosParcialesConstruccion(ByVal OperationId As Integer) As CFDLib.Entities.Servicios_parciales_construccion.CLS_ServiciosParcialesEntity
        Try
            If OperationId > 0 Then
                Dim ServiciosParciales As New CFDLib.Entities.Servicios_parciales_construccion.CLS_ServiciosParcialesEntity
                Dim SpBook As CLS_BookInfo = New CLS_Book().GetBook(BusinessLayer.Complementos.CLS_ServiciosParcialesBAL.BookName)
                If SpBook IsNot Nothing AndAlso SpBook.Id > 0 Then
                    ' The filter is a text expression; for OperationId 42 it reads "OperacionId =
                    ' 42". Because the id is an Integer, the expression contains only digits after
                    ' the equals sign.
                    Dim book As CLS_BookDataset = New CLS_BookDataset(SpBook.Id, String.Format("OperacionId = {0}", OperationId.ToString()))
                    If book IsNot Nothing AndAlso
                       book.HeaderTable IsNot Nothing AndAlso
                       book.HeaderTable.Rows.Count > 0 Then
                        With ServiciosParciales
                            ' Cells are converted with ToString, so a DBNull cell becomes an empty
                            ' string instead of failing. A missing column name throws, and that
                            ' error is rewrapped by the Catch below.
                            .Version = book.HeaderTable.Rows(0)("Version").ToString()
                            .NumPerLicoAut = book.HeaderTable.Rows(0)("NumPerLicoAut").ToString()
                            .Inmueble = New CFDLib.Entities.Servicios_parciales_construccion.CLS_Inmueble()
                            .Inmueble.Calle = book.HeaderTable.Rows(0)("Calle").ToString()
                            .Inmueble.CodigoPostal = book.HeaderTable.Rows(0)("CodigoPostal").ToString()
                            .Inmueble.Colonia = book.HeaderTable.Rows(0)("Colonia").ToString()
                            .Inmueble.Estado = book.HeaderTable.Rows(0)("Estado").ToString()
                            .Inmueble.Localidad = book.HeaderTable.Rows(0)("Localidad").ToString()
                            .Inmueble.Municipio = book.HeaderTable.Rows(0)("Municipio").ToString()
                            .Inmueble.NoInterior = book.HeaderTable.Rows(0)("NoInterior").ToString()
                            .Inmueble.Referencia = book.HeaderTable.Rows(0)("Referencia").ToString()
                            .Inmueble.NoExterior = book.HeaderTable.Rows(0)("NoExterior").ToString()
                        End With
                        ' Header rows after the first are ignored, even when the filter matches
                        ' several.
                        Return ServiciosParciales
                    End If
                End If
            End If
        Catch ex As Exception
            ' Callers receive a plain Exception with the original message; the inner exception is
            ' not attached.
            Throw New Exception(ex.Message)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Loads stored complement rows through the DAO, passing the book id first and the operation id
    ''' second. Each row becomes one CLS_ServiciosParcialesEntity, kept in the order the DAO returns
    ''' them. Returns Nothing rather than an empty list when the id is not positive or the DAO
    ''' yields Nothing or zero rows, so callers must check for Nothing.
    ''' </summary>
    Public Function GetComplementoServiciosParciales(ByVal OperationId As Integer, ByVal OperationBookId As Integer) As List(Of CFDLib.Entities.Servicios_parciales_construccion.CLS_ServiciosParcialesEntity)
        Try
            If OperationId > 0 Then
                ' The DAO takes this class's ConnectionString, so that property must be set before
                ' this method is called.
                Dim dataoperation As New DataLayer.Complementos.CLS_ServiciosPacialesDAO() With {.ConnectionString = ConnectionString}
                Dim ServiciosParcialesDB As List(Of EntityObjects.Complementos.CLS_ServiciosParcialesInfo) = dataoperation.GetComplementoByOperationId(OperationBookId, OperationId)
                If ServiciosParcialesDB IsNot Nothing AndAlso ServiciosParcialesDB.Count > 0 Then
                    Dim ListSp As New List(Of CFDLib.Entities.Servicios_parciales_construccion.CLS_ServiciosParcialesEntity)
                    ' Every row gets its own new entity and Inmueble, so three rows give a
                    ' three-item list whose entries share no objects.
                    For Each SPDB As EntityObjects.Complementos.CLS_ServiciosParcialesInfo In ServiciosParcialesDB
                        Dim Sp As CFDLib.Entities.Servicios_parciales_construccion.CLS_ServiciosParcialesEntity = New CFDLib.Entities.Servicios_parciales_construccion.CLS_ServiciosParcialesEntity()
                        Sp.Version = SPDB.Version
                        Sp.NumPerLicoAut = SPDB.NumPerLicoAut
                        Sp.Inmueble = New CFDLib.Entities.Servicios_parciales_construccion.CLS_Inmueble()
                        Sp.Inmueble.Calle = SPDB.Calle
                        Sp.Inmueble.NoExterior = SPDB.NoExterior
                        Sp.Inmueble.NoInterior = SPDB.NoInterior
                        Sp.Inmueble.CodigoPostal = SPDB.CodigoPostal
                        Sp.Inmueble.Colonia = SPDB.Colonia
                        Sp.Inmueble.Estado = SPDB.Estado
                        Sp.Inmueble.Localidad = SPDB.Localidad
                        Sp.Inmueble.Municipio = SPDB.Municipio
                        Sp.Inmueble.Referencia = SPDB.Referencia
                        ListSp.Add(Sp)
                    Next
                    Return ListSp
                End If
            End If
        Catch ex As Exception
            ' The method name is added to the front of the message, so a failure reading "timeout"
            ' surfaces as "GetComplementoServiciosParciales: timeout".
            Throw New Exception("GetComplementoServiciosParciales: " & ex.Message)
        End Try
        ' Reached when the id guard fails or the DAO returned no rows.
        Return Nothing
    End Function
#End Region
End Class
