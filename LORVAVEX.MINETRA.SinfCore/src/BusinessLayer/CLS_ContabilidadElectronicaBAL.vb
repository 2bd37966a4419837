' Builds the in-memory lists behind the SAT electronic accounting output: the account catalog, the
' trial balance and the journal entries (pólizas). Each public method pulls a DataTable from a
' business or data-layer class, throws when that table has no rows, drops rows whose TipoCuenta is
' "8", and maps each remaining row to an entity. The póliza method joins three tables by
' FolioPoliza (the folio list, the entry detail and the system-issued checks and transfers). For
' each transaction line it then attaches CFDI receipts, a check or a transfer. The only shared
' state is m_SaldoDAL, created in the constructor and used by the two balance methods.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
Imports LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects

Namespace BusinessLayer
Public Class CLS_ContabilidadElectronicaBAL

    ''' <summary>
    ''' Used only by the two balance methods; it is created once in the constructor, so every
    ''' instance built with New has it ready.
    ''' </summary>
    Private m_SaldoDAL As CLS_SaldoDAL

    ''' <summary>
    ''' Constructor normal.
    ''' </summary>
    Public Sub New()
        m_SaldoDAL = New CLS_SaldoDAL
    End Sub

    ''' <summary>
    ''' Regresa Catalogo de Cuentas para el XML de Contabilidad Electronica
    ''' del SAT
    ''' </summary>
    Public Function GetCatalogoContabilidadElectronica(ByRef Mensaje As String) As List(Of CLS_CtasEntity)
        ' A fresh catalog business object is created on each call, so no state carries over
        ' between calls.
        Dim CatalogoCtasBAL As New CLS_CuentaContableBAL
        Dim dt As DataTable

        'Obtenemos Catalogo de Cuentas..
        dt = CatalogoCtasBAL.GetSimpleHelpTable

        ' An empty catalog raises an exception rather than returning an empty list; the message
        ' text says processing continues with the next files.
        If dt.Rows.Count = 0 Then
            Throw New Exception("AVISO: Catálogo de Cuentas en el periodo seleccionado, no tiene registros. Se continuará con los siguientes Archivos.")
        End If

        'Del DT, pasamos los datos al Objeto
        Dim Resultado As New List(Of CLS_CtasEntity)
        ' Holds one line per account that has no grouping code; those accounts are still added to
        ' the result, so a missing code is reported, not fatal.
        Dim sbMensajeCtasSinAgrupador As New Text.StringBuilder

        For Each Fila As DataRow In dt.Rows
            ' Rows of type "8" (memo accounts, per the comment below) are excluded. The comparison
            ' trims the value first.
            If Fila("TipoCuenta").ToString.Trim <> "8" Then
                'tipo 8 Cuentas de Orden
                Dim oBCE As New CLS_CtasEntity

                With oBCE
                    .CodAgrup = Fila("CodAgrupacionSAT").ToString.Trim
                    .NumCta = Fila("CveCtaContable").ToString.Trim
                    .Desc = Fila("Descripcion").ToString.Trim
                    .Nivel = Fila("NivelSum").ToString.Trim
                    ' Types 1, 5 and 6 get nature "D"; every other value, including a blank one,
                    ' gets "A". For example, " 5 " trims to "5" and gives "D", while "2" gives
                    ' "A". ToUpper has no effect on digits.
                    Select Case Fila("TipoCuenta").ToString.Trim.ToUpper
                        Case "1", "5", "6"
                            .Natur = "D"
                        Case Else
                            .Natur = "A"
                    End Select
                    ' ToString on a DBNull cell yields an empty string, so a null grouping code is
                    ' reported here as well.
                    If String.IsNullOrEmpty(.CodAgrup) Then
                        sbMensajeCtasSinAgrupador.AppendLine(String.Format("La cuenta [{0}]-[{1}] no tiene código agrupador.", .NumCta, .Desc))
                    End If

                End With

                Resultado.Add(oBCE)
            End If
        Next

        ' Mensaje is always overwritten. It ends up empty when every kept account has a grouping
        ' code.
        Mensaje = sbMensajeCtasSinAgrupador.ToString

        Return Resultado

    End Function
    ''' <summary>
    ''' Same mapping, filter and messages as GetCatalogoContabilidadElectronica, but the source rows
    ''' come from GetCuentasNivelX for the given level, so a change to one method's mapping likely
    ''' belongs in both.
    ''' </summary>
    Public Function GetCatalogoContabilidadElectronicaNivelX(ByRef Mensaje As String, ByVal Nivel As Integer) As List(Of CLS_CtasEntity)
        Dim CatalogoCtasBAL As New CLS_CuentaContableBAL
        Dim dt As DataTable

        'Obtenemos Catalogo de Cuentas..
        dt = CatalogoCtasBAL.GetCuentasNivelX(Nivel)

        ' The empty check runs before filtering, so a table holding only type "8" rows passes it
        ' and yields an empty list.
        If dt.Rows.Count = 0 Then
            Throw New Exception("AVISO: Catálogo de Cuentas en el periodo y nivel seleccionado, no tiene registros. Se continuará con los siguientes Archivos.")
        End If

        'Del DT, pasamos los datos al Objeto
        Dim Resultado As New List(Of CLS_CtasEntity)
        Dim sbMensajeCtasSinAgrupador As New Text.StringBuilder

        For Each Fila As DataRow In dt.Rows
            If Fila("TipoCuenta").ToString.Trim <> "8" Then
                'tipo 8 Cuentas de Orden
                Dim oBCE As New CLS_CtasEntity

                With oBCE
                    .CodAgrup = Fila("CodAgrupacionSAT").ToString.Trim
                    .NumCta = Fila("CveCtaContable").ToString.Trim
                    .Desc = Fila("Descripcion").ToString.Trim
                    .Nivel = Fila("NivelSum").ToString.Trim
                    Select Case Fila("TipoCuenta").ToString.Trim.ToUpper
                        Case "1", "5", "6"
                            .Natur = "D"
                        Case Else
                            .Natur = "A"
                    End Select
                    If String.IsNullOrEmpty(.CodAgrup) Then
                        sbMensajeCtasSinAgrupador.AppendLine(String.Format("La cuenta [{0}]-[{1}] no tiene código agrupador.", .NumCta, .Desc))
                    End If

                End With

                Resultado.Add(oBCE)
            End If
        Next

        Mensaje = sbMensajeCtasSinAgrupador.ToString

        Return Resultado

    End Function

    ''' <summary>
    ''' Regresa la Balanza de Comprobación agrupada por código SAT, 
    ''' para el reporte de Contabilidad Electrónica.
    ''' </summary>
    ''' <param name="Anio">Año a consultar</param>
    ''' <param name="Mes">Mes a consultar</param>
    ''' <returns>Lista de Objetos BCEnt</returns>
    Public Function GetBalanzaContabilidadElectronica(ByVal Anio As Integer, ByVal Mes As Integer) As List(Of CLS_BCECuentasEntity)
        ' The DAL call below takes Mes before Anio, the reverse of this method's parameter order.
        Dim dt As DataTable

        'Obtenemos las cuentas.
        dt = m_SaldoDAL.BalanzaDeComprobacionAgrupSAT(Mes, Anio)

        If dt.Rows.Count = 0 Then
            Throw New Exception("AVISO: Balanza de Comprobación en el periodo seleccionado, no tiene registros. Se continuará con los siguientes Archivos.")
        End If

        'Del DT, pasamos los datos al Objeto CLS_BCECuentasEntity.
        Dim Resultado As New List(Of CLS_BCECuentasEntity)

        ' Fila has no declared type, so it is inferred as Object. Column access and the Math.Round
        ' calls are therefore resolved through late binding.
        For Each Fila In dt.Rows
            ' Case-insensitive comparison; type "8" rows are skipped, as in the catalog methods.
            If String.Compare(Fila("TipoCuenta").ToString.Trim(), "8", True) <> 0 Then
                Dim oBCE As New CLS_BCECuentasEntity

                oBCE.NumCta = Fila("Cuenta").ToString.Trim
                ' Amounts are rounded to two decimals with Math.Round's default to-even midpoint
                ' rule, so 10.125 becomes 10.12. Only SaldoFinal is guarded against DBNull; the
                ' other three columns are read as numbers directly.
                oBCE.SaldoIni = Math.Round(Fila("SaldoInicial"), 2)
                oBCE.Debe = Math.Round(Fila("Cargos"), 2)
                ' On the next statement a null SaldoFinal becomes 0. IIf evaluates both branches,
                ' which is harmless here because reading a DBNull cell does not throw.
                oBCE.Haber = Math.Round(Fila("Abonos"), 2)
                'se presentaron casos en que el saldo final estaba en nulo
                oBCE.SaldoFin = Math.Round(IIf(IsDBNull(Fila("SaldoFinal")), 0, Fila("SaldoFinal")), 2)

                Resultado.Add(oBCE)
            End If
        Next

        Return Resultado

    End Function

    ''' <summary>
    ''' Same as GetBalanzaContabilidadElectronica plus a level filter. Resultado is assigned only
    ''' when the returned table carries an "Error" column; otherwise it keeps whatever value the
    ''' caller passed in.
    ''' </summary>
    Public Function GetBalanzaContabilidadElectronicaxNivel(ByVal Anio As Integer, ByVal Mes As Integer, ByVal Nivel As Integer, ByRef Resultado As String) As List(Of CLS_BCECuentasEntity)
        Dim dt As DataTable

        'Obtenemos las cuentas.
        dt = m_SaldoDAL.BalanzaDeComprobacionAgrupxNivSAT(Mes, Anio, Nivel)

        ' This check runs before the Error check, so an error result must contain at least one row
        ' to reach the Error branch rather than this exception.
        If dt.Rows.Count = 0 Then
            Throw New Exception("AVISO: Balanza de Comprobación en el periodo seleccionado, no tiene registros. Se continuará con los siguientes Archivos.")
        End If

        'Del DT, pasamos los datos al Objeto CLS_BCECuentasEntity.
        Dim ResultadoList As New List(Of CLS_BCECuentasEntity)

        ' An "Error" column marks a failure reported by the data layer. In that case no rows are
        ' mapped and an empty list is returned.
        If dt.Columns.Contains("Error") = False Then
            For Each Fila In dt.Rows
                If String.Compare(Fila("TipoCuenta").ToString.Trim(), "8", True) <> 0 Then
                    Dim oBCE As New CLS_BCECuentasEntity

                    oBCE.NumCta = Fila("Cuenta").ToString.Trim
                    oBCE.SaldoIni = Math.Round(Fila("SaldoInicial"), 2)
                    oBCE.Debe = Math.Round(Fila("Cargos"), 2)
                    oBCE.Haber = Math.Round(Fila("Abonos"), 2)
                    'se presentaron casos en que el saldo final estaba en nulo
                    oBCE.SaldoFin = Math.Round(IIf(IsDBNull(Fila("SaldoFinal")), 0, Fila("SaldoFinal")), 2)

                    ResultadoList.Add(oBCE)
                End If
            Next
        Else
            ' Only the first row's Error text is passed back.
            Resultado = dt.Rows(0)("Error").ToString.Trim
        End If


        Return ResultadoList



    End Function

    ''' <summary>
    ''' Regresa las Pólizas para el reporte de Contabilidad Electrónica.
    ''' </summary>
    ''' <param name="Anio">Año a consultar</param>
    ''' <param name="Mes">Mes a consultar</param>
    ''' <param name="Mensaje">Información del proceso</param>
    ''' <returns>Lista de Objetos PlzEnt</returns>
    ''' <remarks>Debido a cambio de Normativa SAT, la clasificación de los tipos de póliza solo es Diario (1)</remarks>
    Public Function GetPolizasContabilidadElectronica(ByVal Anio As Integer, ByVal Mes As Integer, ByVal ConexionGuardata As String, ByRef Mensaje As String) As List(Of CLS_PLZ_PolizaEntity)
        ' Fully qualified with Global because this class shares the name
        ' CLS_ContabilidadElectronicaBAL; the unqualified name would resolve to this class itself.
        Dim PlzBAL As New Global.LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.CLS_ContabilidadElectronicaBAL

        'Obtenemos la lista de Polizas.
        'Obtenemos la lista de Folios de polizas.
        Dim dtFoliosPolizas As DataTable = PlzBAL.ObtenerFoliosPolizas(Mes, Anio)
        'Obtenemos el detalle de las polizas..
        '15/feb/2019 CAMBIOS NORMATIVA SAT
        Dim dtPolizas As DataTable = PlzBAL.ObtenerPolizas(Mes, Anio)

        ' Only the detail table is checked. If the folio table is Nothing or empty, the method
        ' returns an empty list without an exception.
        If dtPolizas.Rows.Count = 0 Then
            Throw New Exception("AVISO: Pólizas contables en el periodo seleccionado, no tiene registros. Se continuará con los siguientes Archivos.")
        End If

        'SIN-052 - cheques
        Dim ChequesBAL_DB00pt18 As New CLS_DB00pt18BAL
        'dt de Cheques emitidos por el Sistema
        Dim dtChequesEmitidosSistema As DataTable = ChequesBAL_DB00pt18.GetChequesTransferenciasTable

        'Armamos la lista de Pólizas
        Dim lstPlz As New List(Of CLS_PLZ_PolizaEntity)
        ' Each folio produces one póliza. Its lines are the detail rows that share that folio.
        If Not dtFoliosPolizas Is Nothing AndAlso dtFoliosPolizas.Rows.Count > 0 Then
            'Recorremos cada folio para sacar el detalle..
            For Each filaFoliosPolizas As DataRow In dtFoliosPolizas.Rows
                ' The folio is embedded unquoted in the Select filter expressions below, so they
                ' compare it as a number literal. A DBNull folio would fail the conversion to
                ' String here.
                Dim folio As String = filaFoliosPolizas("FolioPoliza")
                'Seleccionamos las transacciones de esa póliza
                'Obtenemos la cabecera..
                Dim dtTemp() As DataRow = dtPolizas.Select("FolioPoliza=" & folio)
                'SIN-052 - Buscamos si tiene cheques/transferencias
                Dim dtChequesTransTemp() As DataRow = Nothing
                'Buscamos si la póliza deriva de un cheque emitido por el sistema
                dtChequesTransTemp = dtChequesEmitidosSistema.Select("FolioPoliza=" & folio)

                ' The header fields below read dtTemp(0), so every folio in the folio list must
                ' have at least one detail row. The date and concept come from the first matching
                ' row.
                Dim oPlz As New CLS_PLZ_PolizaEntity
                oPlz.Transaccion = New List(Of CLS_PLZ_Transaccion)
                oPlz.NumUnidenPol = folio
                oPlz.Fecha = dtTemp(0)("FechaPoliza").ToString.Trim
                ' NumPoliza and ReferPoliza are joined with no separator: "15" and "NOMINA" give
                ' "15NOMINA".
                oPlz.Concepto = dtTemp(0)("NumPoliza").ToString.Trim & dtTemp(0)("ReferPoliza").ToString.Trim
                ' The póliza is added before its lines are filled. The list holds the same object,
                ' so lines added afterward appear in the result.
                lstPlz.Add(oPlz)
                'Recorremos las transacciones..
                For Each fila As DataRow In dtTemp
                    Dim oTrans As New CLS_PLZ_Transaccion
                    oTrans.NumCta = fila("CveCtaContable").ToString.Trim
                    oTrans.DesCta = fila("DescripCuenta").ToString.Trim
                    ' An empty movement reference is replaced with ".", so a transaction concept
                    ' is never empty.
                    oTrans.Concepto = IIf(fila("ReferenciaMovto").ToString.Trim = "", ".", fila("ReferenciaMovto").ToString.Trim)
                    oTrans.Debe = fila("Cargo").ToString.Trim
                    oTrans.Haber = fila("Credito").ToString.Trim

                    oPlz.Transaccion.Add(oTrans)
                    '15/feb/2019 CAMBIOS NORMATIVA SAT
                    'Agregamos el Objeto de la Factura del SAT
                    Dim UUIDCFDI As String = String.Empty
                    ' A null UUID or the value "0" both mean the line has no single invoice.
                    If Not IsDBNull(fila("UUIDxml")) AndAlso fila("UUIDxml").ToString <> "0" Then
                        UUIDCFDI = fila("UUIDxml").ToString.Trim
                    End If


                    '26/03/2021 : Para envío en paquete Anual de factura agrupadas...
                    Dim Grupoxmls As String = "0"
                    ' Grupoxmls stays "0" unless the line belongs to an invoice group.
                    If Not IsDBNull(fila("IdGrupoXMLs")) AndAlso fila("IdGrupoXMLs").ToString <> "0" Then
                        Grupoxmls = fila("IdGrupoXMLs").ToString.Trim
                    End If


                    ' Grupoxmls is never empty, so this outer test always passes; the inner tests
                    ' on UUIDCFDI and Grupoxmls decide what is attached.
                    If Not String.IsNullOrEmpty(UUIDCFDI) OrElse Not String.IsNullOrEmpty(Grupoxmls) Then
                        If Not String.IsNullOrEmpty(UUIDCFDI) Then
                            oTrans.CompNal = New List(Of CLS_PLZ_CompNal)
                            Dim oPLZCompNal As New CLS_PLZ_CompNal
                            oPLZCompNal.RFC = fila("RFCxml").ToString.Trim
                            ' An empty MontoXML becomes 0. Moneda and TipCambio start as "MXN" and
                            ' "1" and change only through the invoice lookup below.
                            oPLZCompNal.MontoTotal = If(String.IsNullOrEmpty(fila("MontoXML").ToString.Trim), 0, fila("MontoXML").ToString.Trim)
                            oPLZCompNal.UUID_CFDI = fila("UUIDxml").ToString.Trim
                            oPLZCompNal.Moneda = "MXN"
                            oPLZCompNal.TipCambio = "1"
                            ' The invoice is looked up in gMaestra only when the row has a UUID
                            ' but no RFC. Single quotes are doubled so the UUID stays a valid
                            ' string literal in the filter. If no invoice is found, the RFC stays
                            ' empty and the defaults remain.
                            If Not String.IsNullOrEmpty(oPLZCompNal.UUID_CFDI) AndAlso String.IsNullOrEmpty(oPLZCompNal.RFC) Then
                                Dim BookFactura As New CLS_BookDataset("gMaestra", $"UUID = '{oPLZCompNal.UUID_CFDI.Replace("'", "''")}'", "", ConexionGuardata)
                                If Not BookFactura.HeaderTable Is Nothing AndAlso BookFactura.HeaderTable.Rows.Count > 0 Then
                                    If Not IsDBNull(BookFactura.HeaderTable.Rows(0)("Total")) Then
                                        oPLZCompNal.MontoTotal = BookFactura.HeaderTable.Rows(0)("Total")
                                    End If
                                    oPLZCompNal.Moneda = BookFactura.HeaderTable.Rows(0)("Moneda").ToString.Trim
                                    If Not IsDBNull(BookFactura.HeaderTable.Rows(0)("TipoCambio")) Then
                                        oPLZCompNal.TipCambio = BookFactura.HeaderTable.Rows(0)("TipoCambio")
                                    End If
                                    ' For "CLIENTES" and "RECIBOS DE NÓMINA" the receiver's RFC is
                                    ' used; every other origin uses the issuer's RFC.
                                    Select Case BookFactura.HeaderTable.Rows(0)("Origen").ToString.Trim.ToUpper
                                        Case "CLIENTES", "RECIBOS DE NÓMINA"
                                            oPLZCompNal.RFC = BookFactura.HeaderTable.Rows(0)("RFCReceptor").ToString.Trim
                                        Case Else
                                            oPLZCompNal.RFC = BookFactura.HeaderTable.Rows(0)("RFCEmisor").ToString.Trim
                                    End Select
                                End If

                            End If
                            oTrans.CompNal.Add(oPLZCompNal)
                        End If
                        ' This is a string comparison: "12" or "7" pass, and "0" does not.
                        If Grupoxmls > "0" Then
                            Dim dt = (New CLS_ContabilidadElectronicaSINFbal).GetIdsXMLsAgrupados(Grupoxmls, ConexionGuardata)
                            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                                ' A non-empty group replaces the CompNal list, discarding any
                                ' single-UUID receipt built just above for the same line. An empty
                                ' or Nothing group result leaves that receipt in place.
                                oTrans.CompNal = New List(Of CLS_PLZ_CompNal)
                                For Each fila2 As DataRow In dt.Rows
                                    Dim oPLZCompNal As New CLS_PLZ_CompNal
                                    oPLZCompNal.RFC = fila2("RFC").ToString.Trim
                                    ' Group receipts take their RFC, amount and UUID from the
                                    ' grouped rows, and always use "MXN" with an exchange rate of
                                    ' "1".
                                    oPLZCompNal.MontoTotal = fila2("Monto").ToString.Trim
                                    oPLZCompNal.UUID_CFDI = fila2("UUID").ToString.Trim
                                    oPLZCompNal.Moneda = "MXN"
                                    oPLZCompNal.TipCambio = "1"
                                    oTrans.CompNal.Add(oPLZCompNal)
                                Next
                            End If
                        End If
                    End If

                    'Agregamos el Obejto de Cheque asociado.
                    If Not dtChequesTransTemp Is Nothing AndAlso dtChequesTransTemp.Count > 0 AndAlso dtChequesTransTemp(0)("CveBan18") = fila("CveCtaContable").ToString.Trim AndAlso dtChequesTransTemp(0)("EsTransferencia").ToString.Trim <> "S" Then
                        ' The check is attached only when the folio's first check/transfer row has
                        ' CveBan18 equal to this line's account and is not marked "S" as a
                        ' transfer. Only the bank line of the póliza receives it, and only the
                        ' first such row is considered.
                        Dim ChequeraBAL2 As New CLS_ChequerasBAL()
                        Dim oChequera As CLS_ChequeraInfo = ChequeraBAL2.GetChequeraInfo(dtChequesTransTemp(0)("CveBan18").ToString.Trim)
                        Dim NumCtaBanco As String = ""
                        'método libro diario
                        '****************************************************************
                        If Not oChequera Is Nothing AndAlso oChequera.Id > 0 Then
                            NumCtaBanco = oChequera.NumCta20
                        End If
                        '****************************************************************
                        'BUSINESS
                        Dim ctaContableInfo As CLS_CuentaContableInfo = New CLS_CuentaContableBAL().GetCuentaInfo(dtChequesTransTemp(0)("CveBan18").ToString.Trim)
                        Dim CodigoBancoSAT As String = ""
                        ' The bank code comes from the accounting account with the same key. An
                        ' account that is not found, or has Id 0 or below, leaves it empty.
                        If Not ctaContableInfo Is Nothing AndAlso ctaContableInfo.Id > 0 Then
                            CodigoBancoSAT = ctaContableInfo.CodigoBancoSAT
                        End If
                        'BUSINESS
                        oTrans.Cheque = New List(Of CLS_PLZ_Cheque)
                        Dim oCheque As New CLS_PLZ_Cheque
                        ' The check number is taken from the NumPol18 column.
                        oCheque.Num = dtChequesTransTemp(0)("NumPol18").ToString.Trim
                        oCheque.BanEmisNal = CodigoBancoSAT
                        'por el momento solo nacional
                        oCheque.BanEmisExt = ""

                        oCheque.CtaOri = NumCtaBanco
                        ' The check date is the póliza date, while a transfer uses
                        ' FechaTransaccion from the check/transfer row.
                        oCheque.Fecha = fila("FechaPoliza").ToString.Trim
                        oCheque.Benef = dtChequesTransTemp(0)("DesBen18").ToString.Trim
                        oCheque.RFC = dtChequesTransTemp(0)("RFCSupplier").ToString.Trim
                        oCheque.Monto = dtChequesTransTemp(0)("Import18").ToString.Trim
                        oCheque.Moneda = "MXN"
                        oCheque.TipCamb = "1"
                        oTrans.Cheque.Add(oCheque)
                    End If

                    'Agregamos el objeto de Transferencia asociado.
                    If Not dtChequesTransTemp Is Nothing AndAlso dtChequesTransTemp.Count > 0 AndAlso dtChequesTransTemp(0)("CveBan18") = fila("CveCtaContable").ToString.Trim AndAlso dtChequesTransTemp(0)("EsTransferencia").ToString.Trim = "S" Then

                        ' This mirrors the check branch but requires EsTransferencia = "S". The
                        ' two branches are mutually exclusive, so a line gets at most one of check
                        ' or transfer.
                        Dim ChequeraBAL2 As New CLS_ChequerasBAL()
                        Dim oChequera As CLS_ChequeraInfo = ChequeraBAL2.GetChequeraInfo(dtChequesTransTemp(0)("CveBan18").ToString.Trim)
                        Dim NumCtaBanco As String = ""
                        'método libro diario
                        '****************************************************************
                        If Not oChequera Is Nothing AndAlso oChequera.Id > 0 Then
                            NumCtaBanco = oChequera.NumCta20
                        End If
                        '****************************************************************
                        'BUSINESS
                        Dim ctaContableInfo As CLS_CuentaContableInfo = New CLS_CuentaContableBAL().GetCuentaInfo(dtChequesTransTemp(0)("CveBan18").ToString.Trim)
                        Dim CodigoBancoSAT As String = ""
                        If Not ctaContableInfo Is Nothing AndAlso ctaContableInfo.Id > 0 Then
                            CodigoBancoSAT = ctaContableInfo.CodigoBancoSAT
                        End If
                        'BUSINESS

                        oTrans.Transferencia = New List(Of CLS_PLZ_Transferencia)
                        Dim oTransferencia As New CLS_PLZ_Transferencia
                        oTransferencia.CtaOri = NumCtaBanco
                        oTransferencia.BancoOriNal = CodigoBancoSAT
                        'por el momento solo nacional
                        oTransferencia.BancoOriExt = ""

                        ' Destination account and banks come straight from the check/transfer row,
                        ' while the origin is resolved through the checkbook and accounting
                        ' account as in the check branch.
                        oTransferencia.CtaDest = dtChequesTransTemp(0)("CtaDest").ToString.Trim
                        oTransferencia.BancoDestNal = dtChequesTransTemp(0)("BancoDestNal").ToString.Trim
                        oTransferencia.BancoDestExt = dtChequesTransTemp(0)("BancoDestExt").ToString.Trim

                        oTransferencia.Fecha = dtChequesTransTemp(0)("FechaTransaccion").ToString.Trim
                        oTransferencia.Benef = dtChequesTransTemp(0)("DesBen18").ToString.Trim
                        oTransferencia.RFC = dtChequesTransTemp(0)("RFCSupplier").ToString.Trim
                        oTransferencia.Monto = dtChequesTransTemp(0)("Import18").ToString.Trim
                        ' Like checks, transfers are always sent as "MXN" with an exchange rate of
                        ' "1".
                        oTransferencia.Moneda = "MXN"
                        oTransferencia.TipoCamb = "1"
                        oTrans.Transferencia.Add(oTransferencia)
                    End If


                Next
            Next
        End If

        'Regresamos la Lista de Polizas
        Return lstPlz

    End Function


End Class
End Namespace
