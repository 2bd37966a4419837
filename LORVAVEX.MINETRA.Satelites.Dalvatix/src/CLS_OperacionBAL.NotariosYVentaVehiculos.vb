' Builds two invoice complement entities for one operation from stored data. The notary complement
' is assembled from five separate books, each filtered by the operation id. They are read in a
' fixed order: property descriptions, operation data, notary data, acquirers and transferors. If
' any of them has no rows, the whole method returns Nothing, so a partly filled entity is never
' handed out. The acquirer and transferor sections switch between a single-person node and a list
' of co-owners according to how many rows the book holds. The vehicle sale complement comes from
' one DAO call, is copied field by field into the entity, and any error is rethrown under the
' method name.
Imports CFDLib.Entities.NotariosPublicosEntity
Imports CFDLib.Entities.Complementos
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer.Complementos
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects.Complementos

Partial Public Class CLS_OperacionBAL

    ''' <summary>
    ''' Returns a filled NotariosPublicosEntity, or Nothing when the id is not positive, the
    ''' property description book does not exist, or any of the five sections has no rows. A DBNull
    ''' column is skipped and leaves that field at its default. Non-null values go through CStr,
    ''' CDec, CInt or CDate, which throw if the stored value cannot be converted.
    ''' </summary>
    Public Function GetComplementoNotarios(OperationId As Integer) As NotariosPublicosEntity
        ' A zero or negative id falls straight through to the final Return Nothing without
        ' touching the database.
        If OperationId > 0 Then
            Dim m_eBook As CLS_Book = New CLS_Book() With {.ConnectionString = Me.ConnectionString}
            ' Only the property description book is checked for existence; the other four books
            ' are opened below without this guard.
            If m_eBook.ChkifBookExists(New CLS_DescInmueblesBAL().m_BookName) Then
                ' info and complemento point at the same object, so everything set through
                ' complemento is what info returns at the end.
                Dim info As New NotariosPublicosEntity(), complemento = info
                ' Version is fixed at "1.0" here rather than read from storage.
                complemento.Version = "1.0"
                ' The filter is a plain concatenation of the integer id, so an OperationId of 42
                ' gives "OperationId = 42".
                Dim eBk_DescInmuebles As CLS_BookDataset = New CLS_BookDataset((New CLS_DescInmueblesBAL).m_BookName, "OperationId = " & OperationId)
                ' Every row becomes one DescInmueble in table order, so three stored properties
                ' produce a list of three.
                If eBk_DescInmuebles IsNot Nothing AndAlso eBk_DescInmuebles.HeaderTable IsNot Nothing AndAlso eBk_DescInmuebles.HeaderTable.Rows.Count > 0 Then
                    complemento.DescInmuebles = New List(Of DescInmueble)
                    For Each drRow As DataRow In eBk_DescInmuebles.HeaderTable.Rows
                        ' descInmueble and inmueble are the same instance. Clearing inmueble below
                        ' only drops the second reference, and descInmueble is the one added to
                        ' the list.
                        Dim descInmueble As New DescInmueble(), inmueble = descInmueble
                        If Not IsDBNull(drRow("Calle")) Then inmueble.Calle = CStr(drRow("Calle"))
                        If Not IsDBNull(drRow("CodigoPostal")) Then inmueble.CodigoPostal = CStr(drRow("CodigoPostal"))
                        If Not IsDBNull(drRow("Colonia")) Then inmueble.Colonia = CStr(drRow("Colonia"))
                        If Not IsDBNull(drRow("Estado")) Then inmueble.Estado = CStr(drRow("Estado"))
                        If Not IsDBNull(drRow("Localidad")) Then inmueble.Localidad = CStr(drRow("Localidad"))
                        If Not IsDBNull(drRow("Municipio")) Then inmueble.Municipio = CStr(drRow("Municipio"))
                        If Not IsDBNull(drRow("NoExterior")) Then inmueble.NoExterior = CStr(drRow("NoExterior"))
                        If Not IsDBNull(drRow("NoInterior")) Then inmueble.NoInterior = CStr(drRow("NoInterior"))
                        If Not IsDBNull(drRow("Pais")) Then inmueble.Pais = CStr(drRow("Pais"))
                        If Not IsDBNull(drRow("Referencia")) Then inmueble.Referencia = CStr(drRow("Referencia"))
                        If Not IsDBNull(drRow("TipoInmueble")) Then inmueble.TipoInmueble = CStr(drRow("TipoInmueble"))
                        inmueble = Nothing

                        complemento.DescInmuebles.Add(descInmueble)
                    Next
                Else
                    'El Nodo Desc Inmueble ES obligatorio
                    Return Nothing
                End If

                ' Only the first row of the operation data is read; any further rows for the same
                ' id are ignored.
                Dim eBk_DatosOperacion As CLS_BookDataset = New CLS_BookDataset((New CLS_DatosOperacionBAL).m_BookName, "OperationId = " & OperationId)
                If eBk_DatosOperacion IsNot Nothing AndAlso eBk_DatosOperacion.HeaderTable IsNot Nothing AndAlso eBk_DatosOperacion.HeaderTable.Rows.Count > 0 Then
                    complemento.DatosOeracion = New DatosOperacion()
                    If Not IsDBNull(eBk_DatosOperacion.HeaderTable.Rows(0)("FechaInstNotarial")) Then complemento.DatosOeracion.FechaInstNotarial = CDate(eBk_DatosOperacion.HeaderTable.Rows(0)("FechaInstNotarial"))
                    If Not IsDBNull(eBk_DatosOperacion.HeaderTable.Rows(0)("IVA")) Then complemento.DatosOeracion.IVA = CDec(eBk_DatosOperacion.HeaderTable.Rows(0)("IVA"))
                    ' Amounts are converted to Decimal and the instrument number to Integer, each
                    ' only when its column is not DBNull.
                    If Not IsDBNull(eBk_DatosOperacion.HeaderTable.Rows(0)("MontoOperacion")) Then complemento.DatosOeracion.MontoOperacion = CDec(eBk_DatosOperacion.HeaderTable.Rows(0)("MontoOperacion"))
                    If Not IsDBNull(eBk_DatosOperacion.HeaderTable.Rows(0)("NumInstrumentoNotarial")) Then complemento.DatosOeracion.NumInstrumentoNotarial = CInt(eBk_DatosOperacion.HeaderTable.Rows(0)("NumInstrumentoNotarial"))
                    If Not IsDBNull(eBk_DatosOperacion.HeaderTable.Rows(0)("Subtotal")) Then complemento.DatosOeracion.Subtotal = CDec(eBk_DatosOperacion.HeaderTable.Rows(0)("Subtotal"))
                Else
                    'El Nodo Datos Operacion ES obligatorio
                    Return Nothing
                End If

                ' Like the operation data, the notary section takes row 0 only.
                Dim m_eBkDatosNot As CLS_BookDataset = New CLS_BookDataset((New CLS_DatosNotarioBAL).m_BookName, "OperationId = " & OperationId)
                If m_eBkDatosNot IsNot Nothing AndAlso m_eBkDatosNot.HeaderTable IsNot Nothing AndAlso m_eBkDatosNot.HeaderTable.Rows.Count > 0 Then

                    complemento.DatosNotario = New DatosNotario()
                    If Not IsDBNull(m_eBkDatosNot.HeaderTable.Rows(0)("Adscripcion")) Then complemento.DatosNotario.Adscripcion = CStr(m_eBkDatosNot.HeaderTable.Rows(0)("Adscripcion"))
                    If Not IsDBNull(m_eBkDatosNot.HeaderTable.Rows(0)("CURP")) Then complemento.DatosNotario.CURP = CStr(m_eBkDatosNot.HeaderTable.Rows(0)("CURP"))
                    If Not IsDBNull(m_eBkDatosNot.HeaderTable.Rows(0)("EntidadFederativa")) Then complemento.DatosNotario.EntidadFederativa = CStr(m_eBkDatosNot.HeaderTable.Rows(0)("EntidadFederativa"))
                    If Not IsDBNull(m_eBkDatosNot.HeaderTable.Rows(0)("NumNotaria")) Then complemento.DatosNotario.NumNotaria = CInt(m_eBkDatosNot.HeaderTable.Rows(0)("NumNotaria"))
                Else
                    'El Nodo Datos Notario ES obligatorio
                    Return Nothing
                End If

                Dim eBk_DatosAdquirientes As CLS_BookDataset = New CLS_BookDataset((New CLS_DatosAdquirientesBAL).m_BookName, "operationId = " & OperationId)

                ' An empty acquirer book ends the method with Nothing in the Else branch below,
                ' exactly as the other sections do.
                If eBk_DatosAdquirientes IsNot Nothing AndAlso eBk_DatosAdquirientes.HeaderTable IsNot Nothing AndAlso eBk_DatosAdquirientes.HeaderTable.Rows.Count > 0 Then
                    ' Solo esta declarado 1 rows y cuenta con copropiedad es S o  puede ser que no y cuenta con mas de un registro en la tabla de adquirientes
                    complemento.DatosAdquiriente = New DatosAdquirientee()
                    ' The co-ownership flag is always taken from the first row, even when several
                    ' acquirer rows exist.
                    If Not IsDBNull(eBk_DatosAdquirientes.HeaderTable.Rows(0)("CoproSocConyugalE")) Then complemento.DatosAdquiriente.CoproSocConyugalE = CStr(eBk_DatosAdquirientes.HeaderTable.Rows(0)("CoproSocConyugalE"))
                    ' Row count alone picks the shape, and the flag read above does not influence
                    ' the choice. Two or more rows fill DatosAdquirientesCopSC with every row,
                    ' including the first. Exactly one row fills DatosUnAdquiriente. For example,
                    ' two rows at 50 and 50 percent give a two-item list, while one row gives a
                    ' single acquirer.
                    If eBk_DatosAdquirientes.HeaderTable.Rows.Count > 1 Then ' Se acaba de confirmar que se debe de llenar como copropiedededes
                        complemento.DatosAdquiriente.DatosAdquirientesCopSC = New List(Of DatosAdquirientesCopSC)
                        For Each drRow As DataRow In eBk_DatosAdquirientes.HeaderTable.Rows
                            Dim adquirienteCopSC As New DatosAdquirientesCopSC(), adquiriente = adquirienteCopSC
                            If Not IsDBNull(drRow("ApellidoMaterno")) Then adquiriente.ApellidoMaterno = CStr(drRow("ApellidoMaterno"))
                            If Not IsDBNull(drRow("ApellidoPaterno")) Then adquiriente.ApellidoPaterno = CStr(drRow("ApellidoPaterno"))
                            If Not IsDBNull(drRow("CURP")) Then adquiriente.CURP = CStr(drRow("CURP"))
                            If Not IsDBNull(drRow("Nombre")) Then adquiriente.Nombre = CStr(drRow("Nombre"))
                            ' Porcentaje is read only in this multi-row branch; the
                            ' single-acquirer branch below sets no percentage.
                            If Not IsDBNull(drRow("Porcentaje")) Then adquiriente.Porcentaje = CDec(drRow("Porcentaje"))
                            If Not IsDBNull(drRow("RFC")) Then adquiriente.RFC = CStr(drRow("RFC"))
                            adquiriente = Nothing
                            complemento.DatosAdquiriente.DatosAdquirientesCopSC.Add(adquirienteCopSC)
                        Next

                    ElseIf eBk_DatosAdquirientes.HeaderTable.Rows.Count = 1 Then  ' Debe llenar el adquiriente, no preguntamos si tiene o no coprpiedad
                        ' This branch runs only with exactly one row, so row 0 is that acquirer.
                        complemento.DatosAdquiriente.DatosUnAdquiriente = New DatosUnAdquiriente
                        If Not IsDBNull(eBk_DatosAdquirientes.HeaderTable.Rows(0)("ApellidoMaterno")) Then complemento.DatosAdquiriente.DatosUnAdquiriente.ApellidoMaterno = CStr(eBk_DatosAdquirientes.HeaderTable.Rows(0)("ApellidoMaterno"))
                        If Not IsDBNull(eBk_DatosAdquirientes.HeaderTable.Rows(0)("ApellidoPaterno")) Then complemento.DatosAdquiriente.DatosUnAdquiriente.ApellidoPaterno = CStr(eBk_DatosAdquirientes.HeaderTable.Rows(0)("ApellidoPaterno"))
                        If Not IsDBNull(eBk_DatosAdquirientes.HeaderTable.Rows(0)("CURP")) Then complemento.DatosAdquiriente.DatosUnAdquiriente.CURP = CStr(eBk_DatosAdquirientes.HeaderTable.Rows(0)("CURP"))
                        If Not IsDBNull(eBk_DatosAdquirientes.HeaderTable.Rows(0)("Nombre")) Then complemento.DatosAdquiriente.DatosUnAdquiriente.Nombre = CStr(eBk_DatosAdquirientes.HeaderTable.Rows(0)("Nombre"))
                        If Not IsDBNull(eBk_DatosAdquirientes.HeaderTable.Rows(0)("RFC")) Then complemento.DatosAdquiriente.DatosUnAdquiriente.RFC = CStr(eBk_DatosAdquirientes.HeaderTable.Rows(0)("RFC"))
                    End If

                Else
                    ' With no acquirer rows the complement is incomplete, so nothing is returned.
                    Return Nothing
                End If

                ' Transferors follow the same rules as acquirers: the flag comes from row 0, two
                ' or more rows give a list, and one row gives a single node.
                Dim eBk_DatosEnajenante As CLS_BookDataset = New CLS_BookDataset((New CLS_DatosEnajenantesBAL).m_BookName, "operationId = " & OperationId)

                If eBk_DatosEnajenante IsNot Nothing AndAlso eBk_DatosEnajenante.HeaderTable IsNot Nothing AndAlso eBk_DatosEnajenante.HeaderTable.Rows.Count > 0 Then

                    complemento.DatosEnajenante = New DatosEnajenante
                    If Not IsDBNull(eBk_DatosEnajenante.HeaderTable.Rows(0)("CoproSocConyugalE")) Then complemento.DatosEnajenante.CoproSocConyugalE = CStr(eBk_DatosEnajenante.HeaderTable.Rows(0)("CoproSocConyugalE"))

                    If eBk_DatosEnajenante.HeaderTable.Rows.Count > 1 Then
                        complemento.DatosEnajenante.DatosEnajenanteCopSC = New List(Of DatosEnajenanteCopSC)
                        For Each drRow As DataRow In eBk_DatosEnajenante.HeaderTable.Rows
                            ' The local is named adquiriente but holds the transferor entry. It
                            ' aliases enajenanteCopSC, which is the object added to the list.
                            Dim enajenanteCopSC As New DatosEnajenanteCopSC, adquiriente = enajenanteCopSC
                            If Not IsDBNull(drRow("ApellidoMaterno")) Then adquiriente.ApellidoMaterno = CStr(drRow("ApellidoMaterno"))
                            If Not IsDBNull(drRow("ApellidoPaterno")) Then adquiriente.ApellidoPaterno = CStr(drRow("ApellidoPaterno"))
                            If Not IsDBNull(drRow("CURP")) Then adquiriente.CURP = CStr(drRow("CURP"))
                            If Not IsDBNull(drRow("Nombre")) Then adquiriente.Nombre = CStr(drRow("Nombre"))
                            If Not IsDBNull(drRow("Porcentaje")) Then adquiriente.Porcentaje = CDec(drRow("Porcentaje"))
                            If Not IsDBNull(drRow("RFC")) Then adquiriente.RFC = CStr(drRow("RFC"))
                            adquiriente = Nothing
                            complemento.DatosEnajenante.DatosEnajenanteCopSC.Add(enajenanteCopSC)
                        Next

                    ElseIf eBk_DatosEnajenante.HeaderTable.Rows.Count = 1 Then
                        ' As with acquirers, the single-transferor node is filled from row 0 and
                        ' carries no percentage.
                        complemento.DatosEnajenante.DatosUnEnajenante = New DatosUnEnajenante

                        If Not IsDBNull(eBk_DatosEnajenante.HeaderTable.Rows(0)("ApellidoMaterno")) Then complemento.DatosEnajenante.DatosUnEnajenante.ApellidoMaterno = CStr(eBk_DatosEnajenante.HeaderTable.Rows(0)("ApellidoMaterno"))
                        If Not IsDBNull(eBk_DatosEnajenante.HeaderTable.Rows(0)("ApellidoPaterno")) Then complemento.DatosEnajenante.DatosUnEnajenante.ApellidoPaterno = CStr(eBk_DatosEnajenante.HeaderTable.Rows(0)("ApellidoPaterno"))
                        If Not IsDBNull(eBk_DatosEnajenante.HeaderTable.Rows(0)("CURP")) Then complemento.DatosEnajenante.DatosUnEnajenante.CURP = CStr(eBk_DatosEnajenante.HeaderTable.Rows(0)("CURP"))
                        If Not IsDBNull(eBk_DatosEnajenante.HeaderTable.Rows(0)("Nombre")) Then complemento.DatosEnajenante.DatosUnEnajenante.Nombre = CStr(eBk_DatosEnajenante.HeaderTable.Rows(0)("Nombre"))
                        If Not IsDBNull(eBk_DatosEnajenante.HeaderTable.Rows(0)("RFC")) Then complemento.DatosEnajenante.DatosUnEnajenante.RFC = CStr(eBk_DatosEnajenante.HeaderTable.Rows(0)("RFC"))
                    End If
                Else
                    'El nodo DatosEnajenante es obligatorio
                    Return Nothing
                End If
                ' Clearing complemento does not affect info, which still holds the fully built
                ' entity.
                complemento = Nothing
                Return info
            End If
        End If
        ' Reached when the id is not positive or the property description book is missing.
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the vehicle sale complement for the operation, or Nothing when the id is not
    ''' positive or the DAO finds no record.
    ''' </summary>
    Public Function GetComplementoVentaVehiculos(OperationId As Integer, OperationBookId As Integer) As VentaVehiculosEntity
        Try
            If OperationId > 0 Then
                ' The DAO is given the same connection string as this instance.
                Dim m_Dao As CLS_VentaVehiculosDAO = New CLS_VentaVehiculosDAO() With {.ConnectionString = Me.ConnectionString}
                ' The book id is passed first and the operation id second. OperationBookId is
                ' passed on without a check of its own.
                Dim m_ventaVehiculos As CLS_VentaVehiculosInfo = m_Dao.GetComplementoByOperationId(OperationBookId, OperationId)

                If m_ventaVehiculos IsNot Nothing Then
                    ' Fields are copied one to one from the DAO result, with no conversion or
                    ' validation here.
                    Dim m_info As New VentaVehiculosEntity() With {
                        .Version = m_ventaVehiculos.Version,
                        .ClaveVehicular = m_ventaVehiculos.ClaveVehicular,
                        .NIV = m_ventaVehiculos.NIV,
                        .AduanaNumero = m_ventaVehiculos.AduanaNumero,
                        .AduanaFecha = m_ventaVehiculos.AduanaFecha,
                        .Aduana = m_ventaVehiculos.Aduana
                    }
                    Return m_info
                End If
            End If
        Catch ex As Exception
            ' Any failure, including one inside the DAO, is rethrown as a plain Exception whose
            ' message is prefixed with the method name. Only the message text is carried over, not
            ' the original exception type or stack.
            Throw New Exception("GetComplementoVentaVehiculos: " & ex.Message)
        End Try
        ' Reached when OperationId is not positive or no record was found.
        Return Nothing
    End Function
End Class
