' Converts the chart of accounts, the trial balance and the journal entries of a period into lists
' of entity objects, reading DataTables from data-layer and business-layer classes and mapping
' their columns one row at a time. Every method throws an exception whose message begins with
' "AVISO" when its main source table has no rows, and rows whose TipoCuenta is "8" are left out of
' the catalog and balance lists. The catalog methods report accounts lacking a grouping code
' through a ByRef message, and the balance methods round amounts to two decimals. The
' journal-entry method groups rows by folio and attaches CFDI complements, cheques and transfers
' looked up through further business classes and the ConexionGuardata connection string.
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
Imports LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.ProcLorvavex.ThreadFramework.BusinessLayer

Namespace BusinessLayer
''' <summary>
''' Stateless apart from m_SaldoDAL; each call builds its result from fresh queries, so the methods
''' can be called in any order.
''' </summary>
Public Class CLS_ContabilidadElectronicaBAL
    ''' <summary>
    ''' Shared by both balance methods; the catalog and journal-entry methods create their own
    ''' business objects per call instead.
    ''' </summary>
    Private m_SaldoDAL As New CLS_SaldoDAL

    ''' <summary>
    ''' Mensaje is overwritten, not appended to: it receives one line per account lacking a grouping
    ''' code, or an empty string when every account has one.
    ''' </summary>
    Public Function GetCatalogoContabilidadElectronica(ByRef Mensaje As String) As List(Of CLS_CtasEntity)
        Dim cuentabal As New CLS_CuentaContableBAL
        Dim lista As DataTable = cuentabal.GetSimpleHelpTable

        ' An empty catalog raises an exception rather than returning an empty list, so callers
        ' must catch it to carry on.
        If lista.Rows.Count = 0 Then
            Throw New Exception("AVISO: Catálogo de Cuentas en el periodo seleccionado, no tiene registros. Se continuará con los siguientes Archivos.")
        Else
            Dim resultado As New List(Of CLS_CtasEntity)
            Dim resultadoadio As CLS_CtasEntity
            Dim errores As New System.Text.StringBuilder

            For Each row As DataRow In lista.Rows
                ' Type "8" rows are skipped before any checks run, so they are never reported in
                ' Mensaje either.
                If row("TipoCuenta").ToString.Trim <> "8" Then
                    resultadoadio = New CLS_CtasEntity

                    With resultadoadio
                        .CodAgrup = row("CodAgrupacionSAT").ToString.Trim
                        .NumCta = row("CveCtaContable").ToString.Trim
                        .Desc = row("Descripcion").ToString.Trim
                        ' CInt throws if NivelSum is blank or not numeric, which aborts the whole
                        ' catalog rather than skipping that row.
                        .Nivel = CInt(row("NivelSum").ToString.Trim)

                        ' Types "1", "5" and "6" give "D" and every other value, blank included,
                        ' gives "A"; for example "5" gives "D" and "2" gives "A".
                        Select Case row("TipoCuenta").ToString.Trim.ToUpper
                            Case "1", "5", "6"
                                .Natur = "D"
                            Case Else
                                .Natur = "A"
                        End Select

                        ' An account without a grouping code is still added to the result; it is
                        ' only listed in the message.
                        If String.IsNullOrEmpty(.CodAgrup) Then
                            errores.AppendLine(String.Format("La cuenta [{0}]-[{1}] no tiene código agrupador.", .NumCta, .Desc))
                        End If

                    End With

                    resultado.Add(resultadoadio)
                End If
            Next
            Mensaje = errores.ToString
            Return resultado
        End If
    End Function

    ''' <summary>
    ''' Same mapping as GetCatalogoContabilidadElectronica, but over the accounts returned by
    ''' GetCuentasNivelX(Nivel); a change to one mapping must be copied to the other.
    ''' </summary>
    Public Function GetCatalogoContabilidadElectronicaNivelX(ByRef Mensaje As String, ByVal Nivel As Integer) As List(Of CLS_CtasEntity)
        Dim cuentabal As New CLS_CuentaContableBAL
        Dim lista As DataTable = cuentabal.GetCuentasNivelX(Nivel)

        If lista.Rows.Count = 0 Then
            Throw New Exception("AVISO: Catálogo de Cuentas en el periodo y nivel seleccionado, no tiene registros. Se continuará con los siguientes Archivos.")
        Else
            Dim resultado As New List(Of CLS_CtasEntity)
            Dim resultadoadio As CLS_CtasEntity
            Dim errores As New System.Text.StringBuilder

            For Each row As DataRow In lista.Rows
                If row("TipoCuenta").ToString.Trim <> "8" Then
                    resultadoadio = New CLS_CtasEntity

                    With resultadoadio
                        .CodAgrup = row("CodAgrupacionSAT").ToString.Trim
                        .NumCta = row("CveCtaContable").ToString.Trim
                        .Desc = row("Descripcion").ToString.Trim
                        .Nivel = CInt(row("NivelSum").ToString.Trim)

                        Select Case row("TipoCuenta").ToString.Trim.ToUpper
                            Case "1", "5", "6"
                                .Natur = "D"
                            Case Else
                                .Natur = "A"
                        End Select

                        If String.IsNullOrEmpty(.CodAgrup) Then
                            errores.AppendLine(String.Format("La cuenta [{0}]-[{1}] no tiene código agrupador.", .NumCta, .Desc))
                        End If

                    End With

                    resultado.Add(resultadoadio)
                End If
            Next
            Mensaje = errores.ToString
            Return resultado
        End If
    End Function

    ''' <summary>
    ''' The DAL receives Mes before Anio, the reverse of this method's own parameter order.
    ''' </summary>
    Public Function GetBalanzaContabilidadElectronica(ByVal Anio As Integer, ByVal Mes As Integer) As List(Of CLS_BCECuentasEntity)
        Dim lista As DataTable = m_SaldoDAL.BalanzaDeComprobacionAgrupSAT(Mes, Anio)

        If lista.Rows.Count = 0 Then
            Throw New Exception("AVISO: Balanza de Comprobación en el periodo seleccionado, no tiene registros. Se continuará con los siguientes Archivos.")
        Else
            Dim resultado As New List(Of CLS_BCECuentasEntity)
            Dim resultadoadio As CLS_BCECuentasEntity

            ' row is untyped here, so row("...") and the Math.Round overloads are resolved by late
            ' binding at run time.
            For Each row In lista.Rows
                ' Case-insensitive comparison with "8", which for a digit gives the same result as
                ' the plain inequality used in the catalog methods.
                If String.Compare(row("TipoCuenta").ToString.Trim, "8", True) <> 0 Then
                    resultadoadio = New CLS_BCECuentasEntity

                    With resultadoadio
                        .NumCta = row("Cuenta").ToString.Trim

                        ' Only SaldoFinal is guarded against DBNull; a null SaldoInicial, Cargos
                        ' or Abonos makes Math.Round fail. Two-digit rounding is half-to-even by
                        ' default, so the decimal 2.345 becomes 2.34 and 2.355 becomes 2.36.
                        .SaldoIni = Math.Round(row("SaldoInicial"), 2)

                        .Debe = Math.Round(row("Cargos"), 2)
                        .Haber = Math.Round(row("Abonos"), 2)

                        ' A null final balance becomes 0 before rounding.
                        .SaldoFin = Math.Round(IIf(IsDBNull(row("SaldoFinal")), 0, row("SaldoFinal")), 2)
                    End With

                    resultado.Add(resultadoadio)
                End If
            Next

            Return resultado
        End If

    End Function

    ''' <summary>
    ''' Unlike GetBalanzaContabilidadElectronica, the DAL can signal a failure by returning a table
    ''' with an "Error" column. In that case no rows are mapped, the text goes to Resultado and an
    ''' empty list is returned. Otherwise Resultado keeps whatever value the caller passed in.
    ''' </summary>
    Public Function GetBalanzaContabilidadElectronicaxNivel(ByVal Anio As Integer, ByVal Mes As Integer, ByVal Nivel As Integer, ByRef Resultado As String) As List(Of CLS_BCECuentasEntity)
        Dim lista As DataTable = m_SaldoDAL.BalanzaDeComprobacionAgrupxNivSAT(Mes, Anio, Nivel)

        If lista.Rows.Count = 0 Then
            Throw New Exception("AVISO: Balanza de Comprobación en el periodo seleccionado, no tiene registros. Se continuará con los siguientes Archivos.")
        Else
            Dim listaResultado As New List(Of CLS_BCECuentasEntity)
            Dim resultadoadio As CLS_BCECuentasEntity

            If Not lista.Columns.Contains("Error") Then
                For Each row In lista.Rows
                    If String.Compare(row("TipoCuenta").ToString.Trim, "8", True) <> 0 Then
                        resultadoadio = New CLS_BCECuentasEntity

                        With resultadoadio
                            .NumCta = row("Cuenta").ToString.Trim

                            .SaldoIni = Math.Round(row("SaldoInicial"), 2)

                            .Debe = Math.Round(row("Cargos"), 2)
                            .Haber = Math.Round(row("Abonos"), 2)

                            .SaldoFin = Math.Round(IIf(IsDBNull(row("SaldoFinal")), 0, row("SaldoFinal")), 2)
                        End With
                        listaResultado.Add(resultadoadio)
                    End If
                Next
            Else
                ' The row-count check above guarantees that row 0 exists here.
                Resultado = lista.Rows(0)("Error").ToString.Trim
            End If
            Return listaResultado
        End If
    End Function

    ''' <summary>
    ''' For each folio, builds one journal entry with one transaction per matching row. It then adds
    ''' CFDI complements from the row's UUID or XML group, plus a cheque or a transfer when the
    ''' row's account is the bank account of that folio. Mensaje is never assigned.
    ''' </summary>
    Public Function GetPolizasContabilidadElectronica(ByVal Anio As Integer, ByVal Mes As Integer, ByVal ConexionGuardata As String, ByRef Mensaje As String) As List(Of CLS_PLZ_PolizaEntity)
        ' Fully qualified because this class has the same name as the satellite business class it
        ' calls.
        Dim bal As New Satelites.ConteNET.ContaNetCore.BusinessLayer.CLS_ContabilidadElectronicaBAL
        Dim tablafolios As DataTable = bal.ObtenerFoliosPolizas(Mes, Anio)
        Dim tablapolizas As DataTable = bal.ObtenerPolizas(Mes, Anio)

        ' Only the journal-entry table is tested; if the folio table is empty or Nothing, an empty
        ' list is returned without an exception.
        If tablapolizas.Rows.Count = 0 Then
            Throw New Exception("AVISO: Pólizas contables en el periodo seleccionado, no tiene registros. Se continuará con los siguientes Archivos.")
        Else
            Dim balBan18pt As New CLS_DB00pt18BAL
            ' The cheque and transfer table is loaded once for the whole period and then filtered
            ' per folio.
            Dim tabla18pt As DataTable = balBan18pt.GetChequesTransferenciasTable()
            Dim resultado As New List(Of CLS_PLZ_PolizaEntity)
            Dim adiopol As CLS_PLZ_PolizaEntity

            If tablafolios IsNot Nothing AndAlso tablafolios.Rows.Count > 0 Then
                For Each rowfolios As DataRow In tablafolios.Rows
                    Dim folio As String = rowfolios("FolioPoliza")
                    ' The folio is inserted unquoted, so the filter compares numbers; folio "15"
                    ' gives "FolioPoliza=15".
                    Dim rows As DataRow() = tablapolizas.Select("FolioPoliza=" & folio)
                    Dim rows18 As DataRow() = Nothing
                    rows18 = tabla18pt.Select("FolioPoliza=" & folio)

                    adiopol = New CLS_PLZ_PolizaEntity
                    adiopol.Transaccion = New List(Of CLS_PLZ_Transaccion)
                    adiopol.NumUnidenPol = folio
                    ' Header fields come from the first matching row, so every folio listed must
                    ' have at least one row in tablapolizas.
                    adiopol.Fecha = CDate(rows(0)("FechaPoliza").ToString.Trim)
                    ' The two values are joined with no separator, so "123" and "ABC" give
                    ' "123ABC".
                    adiopol.Concepto = rows(0)("NumPoliza").ToString.Trim & rows(0)("ReferPoliza").ToString.Trim
                    ' The entry is added before its transactions are filled; later additions still
                    ' show in the result because the list holds the same object.
                    resultado.Add(adiopol)

                    For Each row In rows
                        Dim transaccion As New CLS_PLZ_Transaccion
                        transaccion.NumCta = row("CveCtaContable").ToString.Trim
                        transaccion.DesCta = row("DescripCuenta").ToString.Trim
                        ' An empty reference is replaced by "." so the transaction concept is
                        ' never blank.
                        transaccion.Concepto = IIf(row("ReferenciaMovto").ToString.Trim = "", ".", row("ReferenciaMovto").ToString.Trim)
                        ' CDec on the trimmed text throws if Cargo or Credito is empty.
                        transaccion.Debe = CDec(row("Cargo").ToString.Trim)
                        transaccion.Haber = CDec(row("Credito").ToString.Trim)

                        adiopol.Transaccion.Add(transaccion)
                        'Obteniendo Pólizas CompNal
                        Dim UUIDXML As String = String.Empty
                        ' Both DBNull and the text "0" mean there is no UUID.
                        If Not IsDBNull(row("UUIDxml")) AndAlso row("UUIDxml").ToString <> "0" Then
                            UUIDXML = row("UUIDxml").ToString.Trim
                        End If

                        ' Starts as "0", the same value the later > "0" test treats as having no
                        ' group.
                        Dim idGrupoXMLs As String = "0"
                        If Not IsDBNull(row("IdGrupoXMLs")) AndAlso row("IdGrupoXMLs").ToString <> "0" Then
                            idGrupoXMLs = row("IdGrupoXMLs").ToString.Trim
                        End If

                        If Not String.IsNullOrEmpty(UUIDXML) OrElse Not String.IsNullOrEmpty(idGrupoXMLs) Then
                            'Si Encontró UUID ó Grupo de XML's
                            If Not String.IsNullOrEmpty(UUIDXML) Then
                                transaccion.CompNal = New List(Of CLS_PLZ_CompNal)

                                Dim compNal As New CLS_PLZ_CompNal
                                compNal.RFC = row("RFCxml").ToString.Trim
                                ' A blank amount is taken as 0 instead of failing the conversion.
                                compNal.MontoTotal = CDec(If(String.IsNullOrEmpty(row("MontoXML").ToString.Trim), 0, row("MontoXML").ToString.Trim))
                                compNal.UUID_CFDI = row("UUIDxml").ToString.Trim
                                compNal.Moneda = "MXN"
                                compNal.TipCambio = CDec("1")

                                ' When the row has a UUID but no RFC, the first gMaestra header
                                ' with that UUID supplies the total, currency, exchange rate and
                                ' RFC. Single quotes are doubled so the UUID stays a valid filter
                                ' literal.
                                If Not String.IsNullOrEmpty(compNal.UUID_CFDI) AndAlso String.IsNullOrEmpty(compNal.RFC) Then
                                    Dim readerTemp As New CLS_BookDataset("gMaestra", String.Format("UUID = '{0}'", compNal.UUID_CFDI.Replace("'", "''")), "", ConexionGuardata)
                                    If readerTemp.HeaderTable IsNot Nothing AndAlso readerTemp.HeaderTable.Rows.Count > 0 Then
                                        If Not IsDBNull(readerTemp.HeaderTable.Rows(0)("Total")) Then
                                            compNal.MontoTotal = readerTemp.HeaderTable.Rows(0)("Total")
                                        End If
                                        compNal.Moneda = readerTemp.HeaderTable.Rows(0)("Moneda").ToString.Trim
                                        If Not IsDBNull(readerTemp.HeaderTable.Rows(0)("TipoCambio")) Then
                                            compNal.TipCambio = readerTemp.HeaderTable.Rows(0)("TipoCambio")
                                        End If
                                        ' Origen "CLIENTES" or "RECIBOS DE NÓMINA" takes the
                                        ' receiver's RFC; any other origin takes the issuer's RFC.
                                        Select Case readerTemp.HeaderTable.Rows(0)("Origen").ToString.Trim.ToUpper
                                            Case "CLIENTES", "RECIBOS DE NÓMINA"
                                                compNal.RFC = readerTemp.HeaderTable.Rows(0)("RFCReceptor").ToString.Trim
                                            Case Else
                                                compNal.RFC = readerTemp.HeaderTable.Rows(0)("RFCEmisor").ToString.Trim
                                        End Select
                                    End If
                                End If
                                transaccion.CompNal.Add(compNal)
                            End If

                            ' This is a string comparison, not a numeric one: "12" passes because
                            ' its first character sorts after "0".
                            If idGrupoXMLs > "0" Then
                                Dim domb As New DefaultBooks.CLS_ContabilidadElectronicaSINFbal
                                Dim datosBlueXmlsTable As DataTable = domb.GetIdsXMLsAgrupados(idGrupoXMLs, ConexionGuardata)
                                If datosBlueXmlsTable IsNot Nothing AndAlso datosBlueXmlsTable.Rows.Count > 0 Then
                                    ' A new list replaces any complement added from the UUID
                                    ' branch, so when the group query returns rows, the grouped
                                    ' XMLs are the only complements kept.
                                    transaccion.CompNal = New List(Of CLS_PLZ_CompNal)
                                    For Each rowxml As DataRow In datosBlueXmlsTable.Rows
                                        Dim compNal1 As New CLS_PLZ_CompNal
                                        compNal1.RFC = rowxml("RFC").ToString.Trim
                                        ' CDec throws on an empty Monto, unlike the single-UUID
                                        ' branch, which maps a blank amount to 0.
                                        compNal1.MontoTotal = CDec(rowxml("Monto").ToString.Trim)
                                        compNal1.UUID_CFDI = rowxml("UUID").ToString.Trim
                                        compNal1.Moneda = "MXN"
                                        compNal1.TipCambio = CDec("1")
                                        transaccion.CompNal.Add(compNal1)
                                    Next
                                End If


                            End If
                        End If
                        ' Only the first cheque or transfer row of the folio is used, and only on
                        ' the transaction whose account equals its CveBan18.
                        If rows18 IsNot Nothing AndAlso rows18.Count > 0 Then
                            If rows18(0)("CveBan18") = row("CveCtaContable").ToString.Trim Then
                                ' Any EsTransferencia value other than "S" is treated as a cheque.
                                If rows18(0)("EsTransferencia").ToString.Trim <> "S" Then
                                    Dim chequeraBal As New CLS_ChequerasBAL
                                    Dim chequeraInfo As CLS_ChequeraInfo = chequeraBal.GetChequeraInfo(rows18(0)("CveBan18").ToString.Trim)
                                    Dim bancoOri As String = ""
                                    ' An Id of 0 or less counts as not found, which leaves the
                                    ' origin account empty; the SAT bank code below follows the
                                    ' same rule.
                                    If chequeraInfo IsNot Nothing AndAlso chequeraInfo.Id > 0 Then
                                        bancoOri = chequeraInfo.NumCta20
                                    End If
                                    Dim ctabal As New CLS_CuentaContableBAL
                                    Dim ctainfo As CLS_CuentaContableInfo = ctabal.GetCuentaInfo(rows18(0)("CveBan18").ToString.Trim)
                                    Dim bancoOriSAT As String = ""
                                    If ctainfo IsNot Nothing AndAlso ctainfo.Id > 0 Then
                                        bancoOriSAT = ctainfo.CodigoBancoSAT
                                    End If

                                    transaccion.Cheque = New List(Of CLS_PLZ_Cheque)
                                    Dim cheque As New CLS_PLZ_Cheque
                                    cheque.Num = rows18(0)("NumPol18").ToString.Trim
                                    cheque.BanEmisNal = bancoOriSAT
                                    cheque.BanEmisExt = ""
                                    cheque.CtaOri = bancoOri
                                    ' The cheque date comes from the journal row's FechaPoliza,
                                    ' while a transfer uses FechaTransaccion from the cheque and
                                    ' transfer table.
                                    cheque.Fecha = CDate(row("FechaPoliza").ToString.Trim)
                                    cheque.Benef = rows18(0)("DesBen18").ToString.Trim
                                    cheque.RFC = rows18(0)("RFCSupplier").ToString.Trim
                                    cheque.Monto = CDec(rows18(0)("Import18").ToString.Trim)
                                    cheque.Moneda = "MXN"
                                    cheque.TipCamb = CDec("1")
                                    transaccion.Cheque.Add(cheque)
                                End If
                            End If
                        End If

                        ' The same match as above is repeated for transfers. The Continue For for
                        ' non-transfers only skips building the transfer, because nothing follows
                        ' this block in the loop.
                        If rows18 IsNot Nothing AndAlso rows18.Count > 0 Then
                            If rows18(0)("CveBan18") = row("CveCtaContable").ToString.Trim Then
                                If rows18(0)("EsTransferencia").ToString.Trim <> "S" Then
                                    Continue For
                                End If
                                Dim chequeraBal As New CLS_ChequerasBAL
                                Dim chequeraInfo As CLS_ChequeraInfo = chequeraBal.GetChequeraInfo(rows18(0)("CveBan18").ToString.Trim)
                                Dim bancoOri As String = ""
                                If chequeraInfo IsNot Nothing AndAlso chequeraInfo.Id > 0 Then
                                    bancoOri = chequeraInfo.NumCta20
                                End If
                                Dim ctabal As New CLS_CuentaContableBAL
                                Dim ctainfo As CLS_CuentaContableInfo = ctabal.GetCuentaInfo(rows18(0)("CveBan18").ToString.Trim)
                                Dim bancoOriSAT As String = ""
                                If ctainfo IsNot Nothing AndAlso ctainfo.Id > 0 Then
                                    bancoOriSAT = ctainfo.CodigoBancoSAT
                                End If

                                transaccion.Transferencia = New List(Of CLS_PLZ_Transferencia)
                                Dim transf As New CLS_PLZ_Transferencia
                                transf.CtaOri = bancoOri
                                transf.BancoOriNal = bancoOriSAT
                                transf.BancoOriExt = ""
                                ' Destination account and banks are copied straight from the
                                ' cheque and transfer row, without lookups.
                                transf.CtaDest = rows18(0)("CtaDest").ToString.Trim
                                transf.BancoDestNal = rows18(0)("BancoDestNal").ToString.Trim
                                transf.BancoDestExt = rows18(0)("BancoDestExt").ToString.Trim
                                transf.Fecha = CDate(rows18(0)("FechaTransaccion").ToString.Trim)
                                transf.Benef = rows18(0)("DesBen18").ToString.Trim
                                transf.RFC = rows18(0)("RFCSupplier").ToString.Trim
                                transf.Monto = CDec(rows18(0)("Import18").ToString.Trim)
                                transf.Moneda = "MXN"
                                transf.TipoCamb = CDec("1")
                                transaccion.Transferencia.Add(transf)
                            End If
                        End If
                    Next
                Next
            End If

            ' Entries are returned in the order of tablafolios, each holding its transactions in
            ' the order returned by Select.
            Return resultado
        End If
    End Function

End Class

End Namespace
