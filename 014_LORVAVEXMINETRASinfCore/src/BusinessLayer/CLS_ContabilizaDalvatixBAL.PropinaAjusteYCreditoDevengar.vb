' Builds accounting movements for invoices: tip, balancing adjustment and invoice or discount
' credit lines. It also provides a license check and a client account validation. Each movement is
' produced either as a CLS_PolizaInfo entity or as a new row appended to
' ePoliza_Dataset.HeaderTable. All the amount-producing methods except the adjustment ones add to
' the shared TotalCargos and TotalCreditos running totals. A cancelled invoice (status "C")
' switches the search keys to "CAN" and moves the amount from credit to charge, and the adjustment
' methods read the totals to post the difference, so they belong after the other movements of the
' same poliza.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math

Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.Funciones

Namespace BusinessLayer
Partial Public Class CLS_ContabilizaDalvatixBAL

    'Validar que no sea menor a 090720151700

#Region "[PROPINA / AJUSTE]"

    ''' <summary>
    ''' Returns a CLS_PolizaInfo for one invoice's tip, declared without a type so it comes back as
    ''' Object, with FolioPoliza left at 0. Posts Propina as a credit, or as a charge when the
    ''' invoice is cancelled, and updates the shared running totals either way.
    ''' </summary>
    Public Function Inserta_PropinaFront(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal cuenta_Propina As String, ByVal FhaPoliza As Date)
        Try
            Dim EntPoliza As New CLS_PolizaInfo
            With EntPoliza
                .CveBusqueda1 = "FAC"
                .CveBusqueda2 = "FAC"
                .Estatus = "P"   '' PENDIENTE
                .CveCtaContable = cuenta_Propina
                .CveDepartamento = "50"  ''Obtener de subfamilia
                .EstatusDet = 0 ''CERO SIGNIFICA CAPTURADO
                .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_Propina)
                ' StringLimit cuts the reference to 150 characters; folio serie and number are
                ' joined with no separator between them.
                .ReferenciaMovto = StringLimit("PROPINA FRONT FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150)
                .FechaPoliza = FhaPoliza
                .FechaMovto = Now
                .FechaDocumento = rowFactura("InvoiceDate")
                .FolioPoliza = 0
                .NumPoliza = rowFactura("FolioNumber")
                .IdCapturaContable = idCaptura_PolizaCxC
                .NumMovimiento = 1
                .Cargo = 0
                .Credito = rowFactura("Propina")
                ' The credit is counted before the status check and the cancel branch subtracts it
                ' again, so a cancelled tip of 50 leaves TotalCreditos unchanged and raises
                ' TotalCargos by 50.
                TotalCreditos = TotalCreditos + rowFactura("Propina")

                ' The comparison is exact, so only an upper-case "C" counts as cancelled here,
                ' unlike InsertaCreditoDevengarOrden, which ignores case.
                If StatusFactura = "C" Then
                    .CveBusqueda1 = "CAN"
                    .CveBusqueda2 = "CAN"

                    .Cargo = rowFactura("Propina")
                    .Credito = 0

                    TotalCargos = TotalCargos + rowFactura("Propina")
                    TotalCreditos = TotalCreditos - rowFactura("Propina")

                    ' A cancellation dates the movement on CancelledOn instead of FhaPoliza, and
                    ' the process month and year below follow that date.
                    .FechaPoliza = rowFactura("CancelledOn") 'cambiar a la hora de cancelada
                End If

                .NumReferencia = 0
                .ReferPoliza = ""
                .versPoliza = versPoliza
                ' Read after the cancel branch so the process period matches the final
                ' FechaPoliza.
                .MesProceso = .FechaPoliza.Month
                .AnioProceso = .FechaPoliza.Year
            End With

            Return EntPoliza

        Catch ex As Exception
            Throw New Exception("inserta_PropinaFront:" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same tip movement as Inserta_PropinaFront, but written straight into
    ''' ePoliza_Dataset.HeaderTable with the caller's folio instead of being returned as an entity.
    ''' </summary>
    Public Sub insertaMovto_PropinaFront(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal cuenta_Propina As String, ByVal nextPolizaFolio As Integer, ByVal FhaPoliza As Date)
        Try
            Dim newRowMovto As DataRow = Me.ePoliza_Dataset.HeaderTable.NewRow

            newRowMovto("CveBusqueda1") = "FAC"
            newRowMovto("CveBusqueda2") = "FAC"
            If StatusFactura = "C" Then
                newRowMovto("CveBusqueda1") = "CAN"
                newRowMovto("CveBusqueda2") = "CAN"
            End If

            newRowMovto("Estatus") = "P"   '' PENIDENTE
            newRowMovto("CveCtaContable") = cuenta_Propina
            newRowMovto("CveDepartamento") = "50" ''Obtener de Subfamilia
            newRowMovto("EstatusDet") = 0 ''COMO TODO SE GUARDA PASAN A TEMPORAL

            newRowMovto("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_Propina)
            newRowMovto("ReferenciaMovto") = StringLimit("PROPINA FRONT FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150)

            ' In this row variant FechaPoliza stays FhaPoliza even for a cancelled invoice; there
            ' is no CancelledOn override.
            newRowMovto("FechaPoliza") = FhaPoliza
            newRowMovto("FechaMovto") = Now
            newRowMovto("FechaDocumento") = rowFactura("InvoiceDate")
            newRowMovto("FolioPoliza") = nextPolizaFolio
            newRowMovto("NumPoliza") = rowFactura("FolioNumber")
            newRowMovto("IdCapturaContable") = idCaptura_PolizaCxC
            newRowMovto("NumMovimiento") = 1

            newRowMovto("Cargo") = 0
            newRowMovto("Credito") = rowFactura("Propina")

            TotalCreditos = TotalCreditos + rowFactura("Propina")

            If StatusFactura = "C" Then
                newRowMovto("Cargo") = rowFactura("Propina")
                newRowMovto("Credito") = 0

                TotalCargos = TotalCargos + rowFactura("Propina")
                TotalCreditos = TotalCreditos - rowFactura("Propina")
            End If

            newRowMovto("NumReferencia") = 0
            newRowMovto("ReferPoliza") = ""

            ' The process month and year come from InvoiceDate, not from FechaPoliza.
            newRowMovto("MesProceso") = Month(rowFactura("InvoiceDate"))
            newRowMovto("AnioProceso") = Year(rowFactura("InvoiceDate"))

            newRowMovto("versPoliza") = versPoliza

            ' Appending is the last step, so a failed column assignment above adds no row, though
            ' the running totals may already have changed.
            Me.ePoliza_Dataset.HeaderTable.Rows.Add(newRowMovto)

        Catch ex As Exception
            Throw New Exception("insertaMovto_PropinaFront: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the balancing movement for an invoice's poliza from the shared TotalCargos and
    ''' TotalCreditos, which must already hold every other movement. It does not add its own amount
    ''' to the totals.
    ''' </summary>
    Public Function Inserta_Ajuste(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal cuenta_Ajuste As String, ByVal FhaPoliza As Date)
        Try
            Dim EntPoliza As New CLS_PolizaInfo
            With EntPoliza
                .CveBusqueda1 = "FAC"
                .CveBusqueda2 = "FAC"
                .Estatus = "P"   '' PENDIENTE
                .CveCtaContable = cuenta_Ajuste
                .CveDepartamento = "50"  ''Obtener de subfamilia
                .EstatusDet = 0 ''CERO SIGNIFICA CAPTURADO
                .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_Ajuste)
                .ReferenciaMovto = StringLimit("AJUSTE FRONT FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150)
                .FechaPoliza = FhaPoliza
                .FechaMovto = Now
                .FechaDocumento = rowFactura("InvoiceDate")

                If StatusFactura = "C" Then
                    .CveBusqueda1 = "CAN"
                    .CveBusqueda2 = "CAN"

                    .FechaPoliza = rowFactura("CancelledOn") 'cambiar a la hora de cancelada
                End If

                .FolioPoliza = 0
                .NumPoliza = rowFactura("FolioNumber")
                .IdCapturaContable = idCaptura_PolizaCxC
                .NumMovimiento = 1

                ' Posts the difference on the lighter side: charges 100 and credits 80 give a
                ' credit of 20, while charges 80 and credits 100 give a charge of 20. Equal totals
                ' fall to the else branch and yield zero on both sides.
                If TotalCargos > TotalCreditos Then
                    .Cargo = 0
                    .Credito = TotalCargos - TotalCreditos
                Else
                    .Cargo = TotalCreditos - TotalCargos
                    .Credito = 0
                End If

                .NumReferencia = 0
                .ReferPoliza = ""
                .versPoliza = versPoliza
                .MesProceso = .FechaPoliza.Month
                .AnioProceso = .FechaPoliza.Year
            End With

            Return EntPoliza

        Catch ex As Exception
            Throw New Exception("inserta_PropinaFront: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Row-table counterpart of Inserta_Ajuste, appended to ePoliza_Dataset.HeaderTable with the
    ''' caller's folio; FechaPoliza is not moved to CancelledOn here.
    ''' </summary>
    Public Sub insertaMovto_Ajuste(ByVal StatusFactura As String, ByVal rowFactura As DataRow, ByVal cuenta_Ajuste As String, ByVal nextPolizaFolio As Integer, ByVal FhaPoliza As Date)
        Try
            Dim newRowMovto As DataRow = Me.ePoliza_Dataset.HeaderTable.NewRow

            newRowMovto("CveBusqueda1") = "FAC"
            newRowMovto("CveBusqueda2") = "FAC"
            If StatusFactura = "C" Then
                newRowMovto("CveBusqueda1") = "CAN"
                newRowMovto("CveBusqueda2") = "CAN"
            End If

            newRowMovto("Estatus") = "P"   '' PENIDENTE
            newRowMovto("CveCtaContable") = cuenta_Ajuste
            newRowMovto("CveDepartamento") = "50" ''Obtener de Subfamilia
            newRowMovto("EstatusDet") = 0 ''COMO TODO SE GUARDA PASAN A TEMPORAL

            newRowMovto("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(cuenta_Ajuste)
            newRowMovto("ReferenciaMovto") = StringLimit("AJUSTE FRONT FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150)

            newRowMovto("FechaPoliza") = FhaPoliza
            newRowMovto("FechaMovto") = Now
            newRowMovto("FechaDocumento") = rowFactura("InvoiceDate")
            newRowMovto("FolioPoliza") = nextPolizaFolio
            newRowMovto("NumPoliza") = rowFactura("FolioNumber")
            newRowMovto("IdCapturaContable") = idCaptura_PolizaCxC
            newRowMovto("NumMovimiento") = 1

            ' The totals are read at call time, so a movement added after this row is not covered
            ' by its balance.
            If TotalCargos > TotalCreditos Then
                newRowMovto("Cargo") = 0
                newRowMovto("Credito") = TotalCargos - TotalCreditos
            Else
                newRowMovto("Cargo") = TotalCreditos - TotalCargos
                newRowMovto("Credito") = 0
            End If

            newRowMovto("NumReferencia") = 0
            newRowMovto("ReferPoliza") = ""

            newRowMovto("MesProceso") = Month(rowFactura("InvoiceDate"))
            newRowMovto("AnioProceso") = Year(rowFactura("InvoiceDate"))

            newRowMovto("versPoliza") = versPoliza

            Me.ePoliza_Dataset.HeaderTable.Rows.Add(newRowMovto)

        Catch ex As Exception
            Throw New Exception("insertaMovto_Ajuste: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "[CREDITO DEVENGAR]"

    ''' <summary>
    ''' Builds the invoice credit (TipoMovto "F") or discount credit ("D") movement for the CxC
    ''' poliza and adds its amount to the running totals. Any other TipoMovto leaves the reference
    ''' and amount unset.
    ''' </summary>
    Private Function InsertaCreditoDevengarOrden(ByVal TipoMovto As String,
                            ByVal StatusFactura As String,
                            ByVal rowFactura As DataRow,
                            ByVal CveCtaContable As String,
                            Optional ByVal CveDepartamentoContable As String = "",
                            Optional ByVal ConceptoServicio As String = "") As CLS_PolizaInfo
        Try
            '---------------------------------------------
            'Inserta Credito de Factura, Credito de Descuento
            Dim EntPoliza As New CLS_PolizaInfo
            With EntPoliza
                Dim TotalXML As Double
                Dim logCamTras As String
                Dim logParidad As Double

                .CveBusqueda1 = "FAC"
                .CveBusqueda2 = "FAC"

                .Estatus = "P"   '' PENDIENTE
                .CveCtaContable = CveCtaContable
                ' A blank or whitespace department falls back to "50".
                .CveDepartamento = If(Not String.IsNullOrWhiteSpace(CveDepartamentoContable), CveDepartamentoContable, "50")  ''Obtener de subfamilia
                .EstatusDet = 0 ''CERO SIGNIFICA CAPTURADO

                .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)
                ' TipoMovto is trimmed and upper-cased, so " f" counts as "F". Only "F" sets
                ' NumReferencia and TipoMovimiento; a "D" movement keeps their defaults.
                Select Case TipoMovto.Trim.ToUpper
                    Case "F"
                        .ReferenciaMovto = StringLimit("FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150)
                        .NumReferencia = rowFactura("FolioNumber") '' PARA QUE FORMA B2B SEA APLICABLE
                        .TipoMovimiento = "F"

                    Case "D"
                        ' The discount and cancel references put no space before NombreComercial,
                        ' unlike the "F" reference.
                        .ReferenciaMovto = StringLimit("DESCUENTO FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial"), 150)
                End Select

                ' Unlike the tip methods, the poliza date comes from the invoice rather than a
                ' caller argument, and a cancellation replaces it with CancelledOn.
                .FechaPoliza = rowFactura("InvoiceDate")
                If String.Compare(StatusFactura, "C", True) = 0 Then
                    .CveBusqueda1 = "CAN"
                    .CveBusqueda2 = "CAN"

                    ' The cancel reference overwrites whichever "F" or "D" reference was set
                    ' above.
                    .ReferenciaMovto = StringLimit("CANCELA FAC/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial"), 150)
                    .FechaPoliza = rowFactura("CancelledOn") 'cambiar a la hora de cancelada
                End If

                .FechaMovto = Now
                .FechaDocumento = rowFactura("InvoiceDate")
                .FolioPoliza = 0
                .NumPoliza = rowFactura("FolioNumber")
                .SerieReferencia = rowFactura("FolioSerie").ToString.Trim
                .IdCapturaContable = idCaptura_PolizaCxC
                .NumMovimiento = 1
                .CopaConceptoServicio = If(Not String.IsNullOrWhiteSpace(ConceptoServicio), ConceptoServicio, "")

                TotalXML = 0
                TotalXML = rowFactura("TotalAPagar")
                ' A null currency becomes an empty string and a null rate becomes 1, which keeps
                ' the divisions below defined.
                logCamTras = IIf(IsDBNull(rowFactura("Moneda")), "", rowFactura("Moneda"))
                logParidad = IIf(IsDBNull(rowFactura("Paridad")), 1, rowFactura("Paridad"))

                ' When this class-wide setting is "S", USD totals are converted by dividing by the
                ' rate without rounding, e.g. 1000 at 17.3 becomes 57.8034…; other currencies stay
                ' as they are.
                If FacturasAPolizasDolaresAsientoComplementaria = "S" Then

                    If logCamTras = "USD" Then
                        TotalXML = TotalXML / logParidad
                    End If

                Else

                    ' Otherwise any total whose currency is not "MXN", including an empty one, is
                    ' rounded in the foreign currency and converted back: 1000 at 17.3 gives
                    ' 57.80, then 999.94. With a rate of 1 this only rounds to two decimals.
                    If logCamTras <> "MXN" Then
                        '''PROCESO ACTUAL

                        TotalXML = Round(TotalXML / logParidad, 2)
                        TotalXML = TotalXML * logParidad

                    End If

                End If

                .Moneda = logCamTras
                .Paridad = logParidad

                ' Not cancelled means a credit and cancelled means a charge. "F" uses the
                ' converted TotalXML, while "D" uses the raw Descuento column with no currency
                ' handling.
                If String.Compare(StatusFactura, "C", True) <> 0 Then
                    .Cargo = 0
                    Select Case TipoMovto.Trim.ToUpper
                        Case "F"
                            .Credito = TotalXML
                            TotalCreditos = TotalCreditos + TotalXML

                        Case "D"
                            .Credito = rowFactura("Descuento")
                            TotalCreditos = TotalCreditos + rowFactura("Descuento")
                    End Select
                Else
                    .Credito = 0
                    Select Case TipoMovto.Trim.ToUpper
                        Case "F"
                            .Cargo = TotalXML
                            TotalCargos = TotalCargos + TotalXML

                        Case "D"
                            .Cargo = rowFactura("Descuento")
                            TotalCargos = TotalCargos + rowFactura("Descuento")
                    End Select
                End If

                .ReferPoliza = ""
                .RFCxml = rowFactura("RFC").ToString.Trim
                .UUIDxml = rowFactura("UUID").ToString.Trim
                ' MontoXML carries the converted invoice total even on a "D" movement, whose
                ' amount is the discount.
                .MontoXML = TotalXML
                .versPoliza = versPoliza
                .MesProceso = .FechaPoliza.Month
                .AnioProceso = .FechaPoliza.Year
            End With

            Return EntPoliza

        Catch ex As Exception
            Throw New Exception(String.Format("inserta_Cargo: {0}", ex.Message))
        End Try
    End Function

#End Region

#Region "PROCESO ALDEVIA"

    ''' <summary>
    ''' Returns True when the license serial equals a fixed value or the project code equals a fixed
    ''' number. Any exception while reading the configuration yields False.
    ''' </summary>
    Private Function ProcesoAldevia() As Boolean
        Try
            Dim logcliente, NumSerieCliente As String

            logcliente = [GLOBAL].CONFIG.LicenseCode
            NumSerieCliente = [GLOBAL].CONFIG.LicenseSerial

            If NumSerieCliente = "COPA-RMEX-0000-0001" Or [GLOBAL].CONFIG.ProjectCode = 94646 Then
                ProcesoAldevia = True
            Else
                ProcesoAldevia = False
            End If

        Catch ex As Exception
            ProcesoAldevia = False
        End Try

    End Function

#End Region

#Region "[VALIDACION Y CONFIGURACION DEL CLIENTE]"

    ''' <summary>
    ''' Returns an error message, or an empty string when the invoice's client has a usable account.
    ''' It finds the client, registers it if absent, then checks that the account exists in the
    ''' chart of accounts with NivelSum 8.
    ''' </summary>
    Private Function Valida_CuentaCliente(ByVal rowFactura As DataRow)
        Try
            Dim logCveCtaContable As String
            Dim logRFC As String
            Dim logIDClienteFTO As Integer
            Dim rowCte As DataRow()
            Dim rowCta As DataRow()

            logCveCtaContable = ""
            logRFC = rowFactura("RFC")
            ' A null or zero IDCliente selects the lookup by RFC alone; otherwise the lookup uses
            ' both RFC and ID.
            logIDClienteFTO = If(IsDBNull(rowFactura("IDCliente")), 0, CInt(rowFactura("IDCliente")))

            ''Obtenemos el Cliente por su RFC
            If logIDClienteFTO = 0 Then
                rowCte = Me.obtenCliente(logRFC) '04/Jun/2019
            Else
                rowCte = Me.obtenCliente(logRFC, logIDClienteFTO)   '04/Jun/2019
            End If

            ''¿Se encontro al Cliente
            '' --- NO - Registramos al Cliente en el Catalogo de ContaNet
            '' --- SI - Tomamos su CveCtaContable
            If (Not rowCte Is Nothing) AndAlso rowCte.Length > 0 Then
                ' Takes the trimmed account of the first matching client row.
                logCveCtaContable = rowCte(0)("CveCtaContable").ToString.Trim
            Else
                ' Registering copies the invoice's client data, with each null field replaced by
                ' an empty string. logCveCtaContable stays empty on this path, so the call still
                ' returns the missing-account message below.
                Dim bCliente As New Client '04/Jun/2019
                Dim ecliente As New CLS_ClientInfo

                ecliente.RFC = If(IsDBNull(rowFactura("RFC")), "", rowFactura("RFC"))
                ecliente.RazonSocial = If(IsDBNull(rowFactura("RazonSocial")), "", rowFactura("RazonSocial"))
                ecliente.NombreComercial = If(IsDBNull(rowFactura("NombreComercial")), "", rowFactura("NombreComercial"))
                ecliente.Calle = If(IsDBNull(rowFactura("Calle")), "", rowFactura("Calle"))
                ecliente.NoExterior = If(IsDBNull(rowFactura("NoExterior")), "", rowFactura("NoExterior"))
                ecliente.NoInterior = If(IsDBNull(rowFactura("NoInterior")), "", rowFactura("NoInterior"))
                ecliente.Colonia = If(IsDBNull(rowFactura("Colonia")), "", rowFactura("Colonia"))
                ecliente.Localidad = If(IsDBNull(rowFactura("Localidad")), "", rowFactura("Localidad"))
                ecliente.Municipio = If(IsDBNull(rowFactura("Municipio")), "", rowFactura("Municipio"))
                ecliente.Estado = If(IsDBNull(rowFactura("Estado")), "", rowFactura("Estado"))
                ecliente.Pais = If(IsDBNull(rowFactura("Pais")), "", rowFactura("Pais"))
                ecliente.CodigoPostal = If(IsDBNull(rowFactura("CodigoPostal")), "", rowFactura("CodigoPostal"))
                ecliente.Email = If(IsDBNull(rowFactura("Email")), "", rowFactura("Email"))

                bCliente.Save(ecliente) '04/Jun/2019
            End If

            If logCveCtaContable = "" Then
                Return "RFC no tiene configurado CveCtaContable en el Catálogo de Clientes"
            End If

            ''Validamos que la Cuenta configurada en Cliente sea un NIVEL 8
            rowCta = obtenCuenta(logCveCtaContable) '04/Jun/2019
            If Not rowCta Is Nothing AndAlso rowCta.Length > 0 Then
                Dim lognivelsum As String = rowCta(0)("NivelSum").ToString.Trim
                ' NivelSum must convert to a number; a non-numeric value throws, and the catch
                ' rethrows it prefixed with the method name.
                If CType(lognivelsum, Double) <> 8 Then
                    Return "CveCtaContable configurada en este cliente, no es de Nivel 8 en el Catalogo de Cuentas"
                End If
            Else
                Return "CveCtaContable configurada en este cliente, no existe en el Catalogo de Cuentas"
            End If

            ''Si no hay Errores, regresamos cadena vacia
            Return ""

        Catch ex As Exception
            Throw New Exception(String.Format("Valida_CuentaCliente: {0}", ex.Message))
        End Try
    End Function

#End Region

End Class

End Namespace
