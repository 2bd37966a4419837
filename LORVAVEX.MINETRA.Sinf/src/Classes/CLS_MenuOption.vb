' Takes the option key held in OptionKeys and runs the matching accounting, payables, import,
' closing or reporting action, reading any extra arguments from ParameterList. The key is trimmed
' and upper-cased once, then one Select Case sends control to an Execute_/Exec_ routine or a
' message box. Parameters are matched by position and count, not by name. When the count is wrong,
' a branch falls back to empty strings and zeros, stops with a message, or ends the process. Any
' exception inside the dispatch shows its message and stack trace, and then the process ends.
Imports LORVAVEX.MINETRA.WinForms.Common
Imports LORVAVEX.MINETRA.WinForms.Compania

Namespace Classes

    Partial Public Class CLS_MenuOption
        Inherits BaseMenuOptions
        ''' <summary>
        ''' Runs one action per call, chosen by OptionKeys. Each branch reads its own arguments from
        ''' ParameterList by position. Because the typed locals are filled by implicit conversion, a
        ''' parameter that cannot convert, such as "abc" going into an Integer, throws and lands in
        ''' the Catch below.
        ''' </summary>
        Public Overrides Sub PerformOption()
            Try
                ' Trimming and upper-casing make the match ignore case and outer spaces, so "
                ' cierres " reaches the CIERRES branch. Keys that differ only by inner spacing,
                ' such as "CIERRES APERTURA", still have to match exactly.
                Select Case Me.OptionKeys.Trim.ToUpper
                    ' These retired keys, and several later ones, only show a notice and return
                    ' normally without doing anything else.
                    Case "CONFIGDEPTO"
                        MessageBox.Show("Opción ya no disponible.")
                    Case "CONFIGCVEBUSQUEDA"
                        MessageBox.Show("Opción ya no disponible.")
                    Case "CATALOGOCUENTAS"
                        MessageBox.Show("Opción ya no disponible.")

                    Case "CONFIG" : ExecuteConfigGral()
                    Case "ASISTENTE" : ExecuteAsistente()
                    Case "CHK_CXC" : ExecuteChk_CxC()
                    Case "FILLLEVEL" : ExecuteFillLevelColumns(False)

                    ' F | C | M O D U L O  C O N T A B I L I D A D
                    Case "APERTURA" : Execute_PolizaApertura()
                    Case "INTERFASE" : Execute_IntefaseDalvatixPolizas()
                    Case "INTERFASE_PEND_CONT" : Execute_IntefaseDalvatixPolizas_Pend_Cont()
                    Case "INTERFASE_VALIDANET" : Execute_IntefaseValidanetPolizas()

                    Case "PAGOS_CXC" : Execute_PagosPolizasCxC()
                    Case "PAGOS_CXC_SEMAFORO"
                        Dim iCveClte As String = ""
                        Dim iNumFactura As Integer = 0
                        Dim iSaldoF As Double = 0.0
                        ' Needs exactly three parameters in order: client account key, invoice
                        ' number, invoice balance. Any other count shows the expected layout and
                        ' returns before the call.
                        If Me.ParameterList.Count = 3 Then
                            iCveClte = Me.ParameterList(0)
                            iNumFactura = Me.ParameterList(1)
                            iSaldoF = Me.ParameterList(2)
                        Else
                            MessageBox.Show("Parámetros: CveCtaCliente, NumFactura, SaldoFactura; favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Exit Sub
                        End If

                        Execute_PagosPolizasCxC_Semaforo(iCveClte, iNumFactura, iSaldoF)

                    Case "CIERRESALDOS"
                        MessageBox.Show("Opción ya no disponible.")

                    ' All four keys share one branch. The key itself is not passed on, so each of
                    ' them calls Execute_Cierres with the same argument.
                    Case "CIERRES", "CIERRES APERTURA", "CIERRES CIERRE", "CIERRES RECALCULO"
                        Dim iMes As String = ""
                        ' The month parameter is optional. With zero or with two or more
                        ' parameters, an empty string is passed.
                        If Me.ParameterList.Count = 1 Then
                            iMes = Me.ParameterList(0)
                        End If
                        Execute_Cierres(iMes)

                    Case "CIERRE_PRUEBA"
                        ' Takes no parameters. It always passes the fixed arguments 2 and 2013 to
                        ' the balance business layer, then reports completion.
                        Dim oBALSaldos As New LORVAVEX.MINETRA.SinfCore.BusinessLayer.CLS_SaldoBAL()
                        oBALSaldos.CierreMensualSaldosIniciales(2, 2013)
                        MessageBox.Show("Terminado...", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    Case "CONTA_AUTOMATICA"
                        Dim oBALContaFact As New LORVAVEX.MINETRA.SinfCore.BusinessLayer.CLS_ContabilizaDalvatixBAL()

                    Case "PA"
                        Dim iCveCtaContable As String = ""
                        Dim iIndice As Integer = 0
                        ' The account key and index are used only when exactly two parameters
                        ' arrive. Otherwise the call gets "" and 0.
                        If Me.ParameterList.Count = 2 Then
                            iCveCtaContable = Me.ParameterList(0)
                            iIndice = Me.ParameterList(1)
                        End If
                        ' After the call, the End on the next line terminates the whole process,
                        ' so this key works as a one-shot launch and not as a menu action that
                        ' returns.
                        Execute_CuentaContableAutomático(iCveCtaContable, iIndice)
                        End
                    ' PB and PC call the same routine and differ only by the letter code passed.
                    ' PROC#2 calls it again with "PROV".
                    Case "PB" : Execute_CuentaContable_ClientesProductosProveed("C")
                    Case "PC" : Execute_CuentaContable_ClientesProductosProveed("P")
                    Case "PD"
                        Dim iCveCta As String = ""
                        Dim iId As Integer = 0
                        ' One parameter supplies only the account key, with the id left at 0. Two
                        ' parameters supply both. Any other count passes "" and 0.
                        If Me.ParameterList.Count = 1 Then
                            iCveCta = Me.ParameterList(0)
                        End If

                        If Me.ParameterList.Count = 2 Then
                            iCveCta = Me.ParameterList(0)
                            iId = Me.ParameterList(1)
                        End If
                        Execute_CatalogoDeCuentas(iCveCta, iId)

                    Case "PE"
                        Dim iCveCtaCliente As String = ""
                        Dim iNumFactura As String = ""
                        Dim iSaldoFactura As String = ""
                        Dim iFechaPago As Date = Nothing
                        Dim iHacerEstandar As Boolean = False

                        ' The first three parameters are read with no count check, so at least
                        ' three must be supplied. Fewer makes the indexed read throw into the
                        ' Catch.
                        iCveCtaCliente = Me.ParameterList(0)
                        iNumFactura = Me.ParameterList(1)
                        iSaldoFactura = Me.ParameterList(2)

                        ' With exactly three parameters the payment date becomes today:
                        ' ToShortDateString turns Now into a date string, which converts back to a
                        ' Date at midnight, and the standard flag becomes True. With four or more,
                        ' the fourth parameter converts to the date and the flag stays False.
                        If Me.ParameterList.Count < 4 Then
                            iFechaPago = Now.ToShortDateString
                            iHacerEstandar = True
                        Else
                            iFechaPago = Me.ParameterList(3)
                        End If
                        Execute_PagosAFactura(iCveCtaCliente, iNumFactura, iSaldoFactura, iFechaPago, iHacerEstandar)
                    Case "PF" : MessageBox.Show("Opción ya no disponible.")
                    Case "PG" : Execute_ReporteFacturasVencidas45Dias()
                    Case "PH"
                        Dim iIdCatalogoCtasMinetra As Integer = 0
                        Dim iCveCtaCliente As String = ""
                        ' Only the numeric id is passed to Execute_DeleteCtaContable. With one
                        ' parameter, or any count other than two, the id stays 0.
                        If Me.ParameterList.Count = 1 Then
                            iCveCtaCliente = Me.ParameterList.Item(0)
                        End If

                        If Me.ParameterList.Count = 2 Then
                            iCveCtaCliente = Me.ParameterList.Item(0)
                            iIdCatalogoCtasMinetra = Me.ParameterList.Item(1)
                        End If
                        Execute_DeleteCtaContable(iIdCatalogoCtasMinetra)
                        End
                    Case "PI" : MessageBox.Show("Opción ya no disponible.")

                    Case "REPORTE"
                        Execute_ReporteMinetra()

                    Case "EDOSCTA"
                        Execute_EstadosCta()

                    Case "ADEP"
                        Execute_AltaDepositante()

                    Case "MRDP"
                        Execute_RelacionarDepositosPagos()

                        ' F | C | M O D U L O   I N T E G R A L E S 
                    Case "CHK_CXP"
                        ExecuteChk_CxP()
                    Case "CXP#2"
                        Execute_ConfigImportaPolizas()
                    Case "CXP#3"
                        Dim iIdCfg As Integer = 0
                        If Me.ParameterList.Count = 1 Then
                            iIdCfg = Me.ParameterList(0)
                        End If
                        Execute_ImportaPolizas(iIdCfg)

                    Case "1251" : Execute_GenDoctosParaPago(False)
                    Case "1252" : Execute_SeleccDoctosParaPago(False)
                    Case "1253" : Execute_ReportDoctosParaPago()
                    Case "1254" : Execute_GeneracCheques()
                    Case "CXP#4"
                        ' Three parameters give a fourth argument of 0, and four pass all of them
                        ' through. In both cases GoTo ParamsOk jumps past the fallback call below.
                        If Me.ParameterList.Count = 3 Then
                            Execute_EmisionCrearCheques(Me.ParameterList(0), Me.ParameterList(1), Me.ParameterList(2), 0)
                            GoTo ParamsOk
                        ElseIf Me.ParameterList.Count = 4 Then
                            Execute_EmisionCrearCheques(Me.ParameterList(0), Me.ParameterList(1), Me.ParameterList(2), Me.ParameterList(3))
                            GoTo ParamsOk
                        End If
                        ' Reached only when the count is neither 3 nor 4. The routine then gets
                        ' zero, empty-string and 0.0 defaults.
                        Execute_EmisionCrearCheques(0, "", 0.0, 0)

' Jump target for the parameter-count paths in CXP#4 and CXP#9. It sits at the end of the CXP#4
' branch, so control leaves the Select after it.
ParamsOk:
                    Case "CXP#5" : Execute_ImpresionContabilizaCheques(False)
                    Case "CXP#6" : Execute_ChequesEnTransito()
                    Case "CXP#7" : Execute_ConsecutivoCheques()
                    Case "CXP#8" : Execute_CancelacionCheques()
                    Case "DIOT" : Execute_ChequesMarcaDIOT()
                    Case "GENDIOT" : Execute_GeneraArchivoDIOT()
                    Case "PROC#1"
                    Case "PROC#2" : Execute_CuentaContable_ClientesProductosProveed("PROV")
                    Case "POLIZACONTPAQ" : Execute_GeneraPolizaContpaq()
                    Case "CXP_MNGR" : Execute_ProveedoresManager()
                    Case "CXP#9"
                        ' One parameter is forwarded as-is. The jump then skips the fallback call,
                        ' which otherwise passes 0.
                        If Me.ParameterList.Count = 1 Then
                            Execute_RecepcionDocto(Me.ParameterList(0))
                            GoTo ParamsOk
                        End If
                        Execute_RecepcionDocto(0)

                    Case "CHK_SINF" : ExecuteChk_SINF()
                    Case "SINF#0" : Exec_ImportaSINFDOSaMINETRA()
                    Case "SINF#1" : Exec_ImportaPolizaDiariaFront()
                    Case "SINF#2" : Exec_ImportaPolizaDiariaAyB()
                    Case "SINF_FRONTPMO" : Exec_ImportaPolizaDiariaFrontPMO()
                    Case "SINF_AYBPMO" : Exec_ImportaPolizaDiariaAybPMO()
                    Case "SINF_CXCFRONT" : Exec_ImportaPolizaCXCFRONT()
                    Case "SINF_CXCAYB" : Exec_ImportaPolizaCXCAYB()
                    Case "SINF_NOMINA" : Exec_ImportaPolizaNOMINA()
                    Case "SINF_ALME" : Exec_ImportaPolizaAlmacenEnt()
                    Case "SINF_ALMS" : Exec_ImportaPolizaAlmacenSal()
                    Case "SINF_ALME#2" : Exec_ImportaPolizaAlmacenEnt2()
                    Case "SINF_ALMS#2" : Exec_ImportaPolizaAlmacenSal2()
                    Case "SINF_ALMEFECHA" : Exec_ImportaPolizaAlmacen_EntFecha()
                    Case "SINF_ALMSFECHA" : Exec_ImportaPolizaAlmacen_SalFecha()
                    Case "SINF#3" : Execute_ConfigImportaPolizas()
                    Case "SINF#4"
                        ' SINF#4 calls the same importer as CXP#3. SINF#4V2 has the same parameter
                        ' handling but calls Execute_ImportaPolizas2. With any count other than
                        ' one, the configuration id is 0.
                        Dim iIdCfg As Integer = 0
                        If Me.ParameterList.Count = 1 Then
                            iIdCfg = Me.ParameterList(0)
                        End If
                        Execute_ImportaPolizas(iIdCfg)
                    Case "SINF#4V2"
                        Dim iIdCfg As Integer = 0
                        If Me.ParameterList.Count = 1 Then
                            iIdCfg = Me.ParameterList(0)
                        End If
                        Execute_ImportaPolizas2(iIdCfg)
                    Case "SINF#5"
                        Dim iCveBuscar As String = ""
                        ' SINF#5 exports and SINF#6 imports the budget spreadsheet. Both take an
                        ' optional single search key and default to "".
                        If Me.ParameterList.Count = 1 Then
                            iCveBuscar = Me.ParameterList(0)
                        End If
                        Execute_ExportarXLSpresupuesto(iCveBuscar)

                    Case "SINF#6"
                        Dim iCveBuscar As String = ""
                        If Me.ParameterList.Count = 1 Then
                            iCveBuscar = Me.ParameterList(0)
                        End If
                        Execute_ImportarXLSpresupuesto(iCveBuscar)

                    Case "SINF#7"
                        Execute_CapturaEstadisticas()

                    Case "PANTALLAPOLIZAS"
                        Dim iIdCapturaPolizas As Integer = 0
                        Dim iGrupoValue As String = ""
                        ' Both the configuration id and the group value are required. A wrong
                        ' count shows a message and returns without opening the form.
                        If Me.ParameterList.Count = 2 Then
                            iIdCapturaPolizas = Me.ParameterList(0)
                            iGrupoValue = Me.ParameterList(1)
                        Else
                            MessageBox.Show("No recibí parámetros idCapturaPolizas y FolioPoliza")
                            Exit Sub
                        End If
                        Dim oPoliza As LORVAVEX.MINETRA.WinForms.eBook.xEBC790010 = New LORVAVEX.MINETRA.WinForms.eBook.xEBC790010
                        oPoliza.ConfigurationId = iIdCapturaPolizas
                        ' CInt throws on a group value that is not numeric, which goes to the
                        ' Catch and ends the process.
                        oPoliza.GrupoValue = CInt(iGrupoValue)
                        ' ShowDialog is modal, so PerformOption does not return until the user
                        ' closes the form.
                        oPoliza.ShowDialog()

                    Case "EF_CIERRE" : Execute_EF_PrepararInformacion()
                    Case "EF_CIERRE_MULTIPLE" : Execute_EF_PrepararInformacion_MultiEmpresa()
                    Case "EF_CATMAESTR" : Execute_EF_GenerarCatalogoMaestroBackOfficeMINETRA()
                    Case "EF_X" : MessageBox.Show("Favor de Configurar aquí su Tablero.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Case "EF_CIERRE_COMPLETO"
                        Dim fileEmpresasJson As String = ""
                        ' The path of the company JSON file is optional here and in
                        ' CONSOLIDA_EMPRESA. Without exactly one parameter, each routine gets "".
                        If Me.ParameterList.Count = 1 Then
                            fileEmpresasJson = Me.ParameterList.Item(0)
                        End If
                        Execute_EF_Cierre_Completo(fileEmpresasJson)

                    Case "CONSOLIDA_EMPRESA"
                        Dim fileEmpresasJson As String = ""
                        If Me.ParameterList.Count = 1 Then
                            fileEmpresasJson = Me.ParameterList.Item(0)
                        End If
                        Execute_ConsolidaEmpresa(fileEmpresasJson)

                    Case "CONSOLIDA_PRESUPUESTO"
                        Execute_ConsolidaPresupuesto()

                    Case "GENERA_OC"
                        Dim iNumBook As Integer = 0
                        Dim iNumDoc As Integer = 0
                        ' GENERA_OC and OC_ALMACEN both need exactly two parameters, book number
                        ' then document number. A wrong count returns after the message and does
                        ' not end the process.
                        If Me.ParameterList.Count = 2 Then
                            iNumBook = Me.ParameterList(0)
                            iNumDoc = Me.ParameterList(1)
                        Else
                            MessageBox.Show("No recibí parámetros NUM_BOOK y NUM_DOC")
                            Exit Sub
                        End If
                        Execute_GeneraOrdenDeCompra(iNumBook, iNumDoc)
                    Case "OC_ALMACEN"
                        Dim iNumBook As Integer = 0
                        Dim iNumDoc As Integer = 0
                        If Me.ParameterList.Count = 2 Then
                            iNumBook = Me.ParameterList(0)
                            iNumDoc = Me.ParameterList(1)
                        Else
                            MessageBox.Show("No recibí parámetros NUM_BOOK y NUM_DOC")
                            Exit Sub
                        End If
                        Execute_OrdenDeCompraAlAlmacen(iNumBook, iNumDoc)

                    Case "NATURA"
                        Exec_ImportaPolizaDiariaAyBNATURA()

                    Case "OPERA"
                        Exec_ImportaPolizaDiariaTXTOPERA()

                    Case "GENERAXML"
                        ' GENERAXML and GENERAXML2 pass True to their generators. GENERAXMLSAT
                        ' further down passes False.
                        Execute_GeneraXmlContabilidadElectronica(True)

                    Case "GENERAXML2"
                        Execute_GeneraXmlContabilidadElectronica2(True)

                    Case "CHK_CONTANET"
                        Execute_ChkCONTANET()
                    Case "CONFIGCONTANET"
                        Execute_GeneralConfigContaNet()
                    Case "LAYOUTXLS"
                        MessageBox.Show("Esta operación se cambio se movio a contanet, Favor de cambiar las rutas de acceso a contanet.exe")
                    Case "GENERAXMLSAT"
                        MessageBox.Show("Esta operación se cambio se movio a contanet, Favor de cambiar las rutas de acceso a contanet.exe")
                        ' Unlike LAYOUTXLS, this branch keeps going after the relocation notice
                        ' and runs the generator with False.
                        Execute_GeneraXmlContabilidadElectronica(False)

                    Case "COPA_INTFACT"
                        Execute_AldeviaInterfaseFacturacionPolizas()

                    Case "COPA_INTPAGO"

                    Case "SOLDENIA_INTFACT"
                        Execute_SoldeniaInterfaseFacturacionPolizas()

                    Case "QR_EXCEL"
                        Execute_ProcesoToXls()

                    Case "BRAVORIO_TXT"
                        Execute_BravorioImportacionPoliza()

                    Case "TXTLAYOUTPLAN"
                        Execute_ImportaTxtLayoutPlan()

                    Case "TXTLAYOUTREAL"
                        Dim iNumCfgImport As Integer = 0
                        ' The import configuration number defaults to 0 unless exactly one
                        ' parameter is given. The TEST key below always uses 1.
                        If Me.ParameterList.Count = 1 Then
                            iNumCfgImport = Me.ParameterList(0)
                        End If

                        Execute_ImportaTxtLayoutReal(iNumCfgImport)
                    Case "SOLBENO_PA"
                        Dim iCveCtaContable As String = ""
                        Dim iIndice As Integer = 0
                        ' Same parameter handling as PA: exactly two parameters or "" and 0. The
                        ' call is followed by End, which terminates the process.
                        If Me.ParameterList.Count = 2 Then
                            iCveCtaContable = Me.ParameterList(0)
                            iIndice = Me.ParameterList(1)
                        End If
                        Execute_SOLBENO_CuentaContableAutomático(iCveCtaContable, iIndice)
                        End
                    Case "SOLBENO_PB" : Execute_SOLBENO_CuentaContable_ClientesProductosProveed("C")
                    Case "CONSOLIDANASA" : ConsolidaLORVAVEX()

                    Case "SINFECUA_CXPFACT"
                        Dim iIdCxP_Doctos As Integer = 0
                        ' Each SINFECUA_ branch takes one optional document id. Without exactly
                        ' one parameter, 0 is passed to its accounting-entry routine.
                        If Me.ParameterList.Count = 1 Then
                            iIdCxP_Doctos = Me.ParameterList.Item(0)
                        End If
                        Execute_CxpRegistroDeFacturasAsientoContable(iIdCxP_Doctos)
                    Case "SINFECUA_CXCRETEN"
                        Dim iIdCxC_Doctos As Integer = 0
                        If Me.ParameterList.Count = 1 Then
                            iIdCxC_Doctos = Me.ParameterList.Item(0)
                        End If
                        Execute_CxcRegistroDeRetencionesAsientoContable(iIdCxC_Doctos)

                    Case "SINFECUA_CXPNOTAS"
                        Dim iIdCxP_Doctos As Integer = 0
                        If Me.ParameterList.Count = 1 Then
                            iIdCxP_Doctos = Me.ParameterList.Item(0)
                        End If
                        Execute_CxpRegistroDeNotasCreditoAsientoContable(iIdCxP_Doctos)

                    Case "SINFECUA_CXCANTICIPOS"
                        Dim iIdCxCDoctos As Integer = 0
                        If Me.ParameterList.Count = 1 Then
                            iIdCxCDoctos = Me.ParameterList.Item(0)
                        End If
                        Execute_CxcAnticiposClientesAsientoContable(iIdCxCDoctos)

                    Case "SINFECUA_CXPANTICIPOS"
                        Dim iIdCxPDoctos As Integer = 0
                        If Me.ParameterList.Count = 1 Then
                            iIdCxPDoctos = Me.ParameterList.Item(0)
                        End If
                        Execute_CxpAnticiposClientesAsientoContable(iIdCxPDoctos)

                    Case "ECUA_INTFACT"
                        Execute_EcuadorInterfaseFacturacionPolizas()

                    Case "ECUA_CONCILIA"
                        Execute_EcuadorConciliacionBancaria()

                    Case "CADE"
                        ' Passes Nothing as the argument to the company menu handler.
                        PerformMenuCompaniaClick(Nothing)
                    Case "CG"
                        Execute_ConfigGeneral()
                    Case "PRUEBAS"
                        Execute_Pruebas()
                    Case "SINF_P"
                        ' At this point the normalized key is always "SINF_P", so that literal
                        ' value is what PerformParamSinf receives.
                        PerformParamSinf(Me.OptionKeys.Trim.ToUpper)

                    Case "TEST"
                        Execute_ImportaTxtLayoutReal(1)

                    Case "EECPC"
                        Dim iCveCtaContable As String = ""
                        Dim iemails As String = ""
                        ' Both values are required. Each is split on commas, so "A,B" becomes two
                        ' account keys, and a value without commas becomes a one-element array.
                        If Me.ParameterList.Count = 2 Then
                            iCveCtaContable = Me.ParameterList.Item(0)
                            iemails = Me.ParameterList.Item(1)
                        Else
                            MessageBox.Show("Parámetros: CveCtaContable, email; favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Exit Sub
                        End If

                        SendEstadosDeCuentaPorEmail(iCveCtaContable.Split(","c), iemails.Split(","c))

                    Case "CHKAUTO"
                        ChkAuto()

                    Case "SEMANOTAFACTURA"
                        Dim iserieFactura As String = ""
                        Dim iIdPreFactura As String = ""
                        ' Needs the invoice series and the pre-invoice id. Unlike most branches, a
                        ' wrong count here ends the whole process after the message instead of
                        ' returning.
                        If Me.ParameterList.Count = 2 Then
                            iserieFactura = Me.ParameterList.Item(0)
                            iIdPreFactura = Me.ParameterList.Item(1)
                        Else
                            MessageBox.Show("Parámetros a recibir [SerieFactura] y [IdPreFactura=] , favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            End
                        End If

                        Perform_SemaforoNotasFactura(iserieFactura, iIdPreFactura)

                    Case Else
                        ' Any key not listed above, including an empty one, only shows this
                        ' notice.
                        MessageBox.Show("SINF.EXE Opción seleccionada no existe.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End Select

            Catch ex As Exception
                ' Every exception from any branch is shown with its message and stack trace, and
                ' the End that follows terminates the process, so no error reaches the caller.
                MessageBox.Show("CheckAndPerformAppParams :" & ex.Message & vbNewLine & ex.StackTrace)
                End
            End Try
        End Sub

    End Class

End Namespace
