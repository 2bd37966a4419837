' Routes clicks on ribbon buttons in two menu groups of the main MDI form to one dispatcher. Each
' ItemClick handler ignores its sender and event arguments and passes a single fixed option code
' string to ExecuteOption. The handlers share no state and need no particular call order. All of
' the button-to-option mapping lives in these literals, and each method is bound to exactly one
' ribbon item. The compiler checks the Handles wiring but cannot check the codes, so a mistyped
' literal still compiles.
Imports LORVAVEX.MINETRA.ContaNet
Imports DevExpress.XtraEditors
Imports LORVAVEX.MINETRA.Sinf2.Business
Imports LORVAVEX.MINETRA.Core
Imports DevExpress.XtraEditors.Controls
Imports MinetraData.Database
Imports LORVAVEX.MINETRA.Sinf.Business
Imports LORVAVEX.MINETRA.Account
Imports LORVAVEX.MINETRA.Core.Reports
Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.Sinf.Kernel
Imports LORVAVEX.MINETRA.FiscalDocuments
Imports LORVAVEX.MINETRA.FiscalDocuments.FE


Namespace Forms
    Partial Public Class xSIM100010
        Inherits LORVAVEX.MINETRA.WinForms.MinetraMainMenuRibbonMDIForm
#Region "Menu Cuentas por pagar"


        ''' <summary>
        ''' The Handles clause is the only thing that connects this method to the ribbon item's
        ''' ItemClick event. If the item field is renamed or removed, this clause must change with
        ''' it or the class will not compile. The method name itself carries no meaning for the
        ''' wiring.
        ''' </summary>
        Private Sub InterfaseValidanetSinfBButtonItm_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles InterfaseValidanetSinfBButtonItm.ItemClick
            ' The code is handed over as a literal, with no lookup or check here. A typo therefore
            ' produces whatever ExecuteOption does with a code it does not expect.
            Call ExecuteOption("INTERFASE_VALIDANET")
        End Sub

        Private Sub FacturasNoPagadasBButtonItm_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles FacturasNoPagadasBButtonItm.ItemClick

            ' Call is optional in Visual Basic. Handlers further down that omit it behave the same
            ' way.
            Call ExecuteOption("PG")
        End Sub

        Private Sub EstadoCuentaClientesBButtonItm_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles EstadoCuentaClientesBButtonItm.ItemClick
            ' Neither sender nor e is read by any handler in this file, so the same option code is
            ' requested however the item was activated.
            Call ExecuteOption("EDOSCTA")
        End Sub

        Private Sub CHKCxPBButtonItm_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles CHKCxPBButtonItm.ItemClick
            ' Each handler requests exactly one option. Two buttons that should open the same
            ' option would each need their own handler carrying the same literal.
            Call ExecuteOption("CHK_CXP")
        End Sub

        Private Sub ConfigImportaDoc_PolizaBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ConfigImportaDoc_PolizaBButtonItm.ItemClick
            ' The CXP# codes used in this group (#2, #5, #6, #7, #8) are written by hand rather
            ' than computed. A new item needs its own literal chosen to avoid clashing with these.
            Call ExecuteOption("CXP#2")
        End Sub
        Private Sub GenerarDocxPagarBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles GenerarDocxPagarBButtonItm.ItemClick

            ' Although it looks numeric, this code is passed as a string literal, like the named
            ' codes. No number conversion happens in this handler.
            Call ExecuteOption("1251")

        End Sub

        Private Sub SelectDocxPagoBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles SelectDocxPagoBButtonItm.ItemClick
            ' This literal differs from the previous handler's only in its last digit. When
            ' editing either one, keep them distinct, or both buttons will request the same
            ' option.
            Call ExecuteOption("1252")
        End Sub
        Private Sub ImpreContaChequesBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ImpreContaChequesBButtonItm.ItemClick
            ' The blank lines after the calls in several handlers have no effect. Each handler
            ' ends as soon as ExecuteOption returns.
            Call ExecuteOption("CXP#5")

        End Sub
        Private Sub ChequesEnTransitoBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChequesEnTransitoBButtonItm.ItemClick
            Call ExecuteOption("CXP#6")

        End Sub
        Private Sub ConsecutivoChequesBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ConsecutivoChequesBButtonItm.ItemClick
            Call ExecuteOption("CXP#7")

        End Sub
        Private Sub CancelacionChequesBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles CancelacionChequesBButtonItm.ItemClick
            Call ExecuteOption("CXP#8")

        End Sub
        Private Sub MarcaChequesDIOTBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles MarcaChequesDIOTBButtonItm.ItemClick
            ' This code and the one in the next handler are separate options. Neither handler
            ' checks whether the other has run, so the user can click them in any order.
            Call ExecuteOption("DIOT")
        End Sub
        Private Sub GenraArchivoDIOTBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles GenraArchivoDIOTBButtonItm.ItemClick
            Call ExecuteOption("GENDIOT")
        End Sub
        Private Sub AltaCatalogoCuentasBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles AltaCatalogoCuentasBButtonItm.ItemClick
            ' Because the call is synchronous, the ribbon click handler does not return until
            ' ExecuteOption returns. Any long work started for this code runs on the UI thread
            ' unless the dispatcher moves it elsewhere.
            Call ExecuteOption("PROC#2")
        End Sub
        Private Sub GeneraArchivoCONTPAQBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles GeneraArchivoCONTPAQBButtonItm.ItemClick
            Call ExecuteOption("POLIZACONTPAQ")
        End Sub

        Private Sub ProveedoresManagerBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ProveedoresManagerBButtonItm.ItemClick
            ' The same pattern applies: one item, one literal, no arguments besides the code.
            Call ExecuteOption("CXP_MNGR")
        End Sub

        ''' <summary>
        ''' The designer-generated name gives no hint of this item's purpose. The literal passed
        ''' below is the only link to the option it opens, so keep the pair together when
        ''' reorganising the ribbon.
        ''' </summary>
        Private Sub BarButtonItem26_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem26.ItemClick
            Call ExecuteOption("CHK_SINF")
        End Sub

        ''' <summary>
        ''' This item also keeps its generic designer name. Its code belongs to the SINF# family
        ''' that continues in the next region.
        ''' </summary>
        Private Sub BarButtonItem27_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem27.ItemClick
            Call ExecuteOption("SINF#0")
        End Sub

#End Region '---> Menu Cuentas por pagar

#Region "Menu Presentación Reportes"

        ''' <summary>
        ''' The second group follows the same one-line dispatch pattern. Moving a handler between
        ''' regions changes nothing at run time, since #Region only affects editor folding.
        ''' </summary>
        Private Sub ConfigImportDoc_PolizasBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ConfigImportDoc_PolizasBButtonItm.ItemClick
            Call ExecuteOption("SINF#3")
        End Sub

        Private Sub ImportacionDoc_PolizaBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ImportacionDoc_PolizaBButtonItm.ItemClick
            ' This code and SINF#4V2 in the next handler are distinct literals on distinct
            ' buttons. Both options stay reachable side by side, and removing one button leaves
            ' the other working.
            Call ExecuteOption("SINF#4")
        End Sub

        Private Sub ImportDoc_PolizaV2BButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ImportDoc_PolizaV2BButtonItm.ItemClick
            ' A suffix on an existing code produces a separate option string. To ExecuteOption it
            ' is just another value, with no relation to SINF#4 implied by this code.
            Call ExecuteOption("SINF#4V2")
        End Sub

        Private Sub ExportarPresupuestoBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ExportarPresupuestoBButtonItm.ItemClick
            Call ExecuteOption("SINF#5")
        End Sub

        Private Sub ImportarPresupuestoBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ImportarPresupuestoBButtonItm.ItemClick
            Call ExecuteOption("SINF#6")
        End Sub

        Private Sub CapturaEstadisticaBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles CapturaEstadisticaBButtonItm.ItemClick
            Call ExecuteOption("SINF#7")
        End Sub

        Private Sub InformacionEstadosFinancierosBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles InformacionEstadosFinancierosBButtonItm.ItemClick
            ' From here the Call keyword is dropped. The behaviour is unchanged: if ExecuteOption
            ' returns a value, it is discarded in both forms.
            ExecuteOption("EF_CIERRE")
        End Sub

        Private Sub PreparaInfoMultiBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles PreparaInfoMultiBButtonItm.ItemClick
            ' This code extends the previous handler's literal with a suffix. Each is still a
            ' whole, separate string, so matching one does not match the other.
            ExecuteOption("EF_CIERRE_MULTIPLE")
        End Sub

        Private Sub LlenaColmunaAuxiliarNivelesCatalogoCuentasBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles LlenaColmunaAuxiliarNivelesCatalogoCuentasBButtonItm.ItemClick
            ExecuteOption("EF_CATMAESTR")
        End Sub

        Private Sub CierreCompletoBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles CierreCompletoBButtonItm.ItemClick
            ' This is another code sharing the EF_CIERRE prefix. Any grouping by prefix would have
            ' to be done by the receiver, because nothing here treats the codes as related.
            ExecuteOption("EF_CIERRE_COMPLETO")
        End Sub

        Private Sub EnviaInfoConsolidadosBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles EnviaInfoConsolidadosBButtonItm.ItemClick
            ExecuteOption("CONSOLIDA_EMPRESA")
        End Sub

        Private Sub ConsolidaPresupuestoBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ConsolidaPresupuestoBButtonItm.ItemClick
            ExecuteOption("CONSOLIDA_PRESUPUESTO")
        End Sub

        Private Sub CHKCONTANETBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles CHKCONTANETBButtonItm.ItemClick
            ' Call reappears for the rest of the region. Mixed use is purely stylistic.
            Call ExecuteOption("CHK_CONTANET")
        End Sub

        Private Sub ConfigGralContanetBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ConfigGralContanetBButtonItm.ItemClick
            Call ExecuteOption("CONFIGCONTANET")
        End Sub
        Private Sub InterfaseFact_PolizaALDEVIABButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles InterfaseFact_PolizaALDEVIABButtonItm.ItemClick

            ' The handler's name and its option code share no common text. When searching for
            ' which button opens an option, search by the literal rather than by the method name.
            Call ExecuteOption("COPA_INTFACT")
        End Sub
        Private Sub InterfaseFac_PolizaADDSABButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles InterfaseFac_PolizaADDSABButtonItm.ItemClick
            Call ExecuteOption("SOLDENIA_INTFACT")
        End Sub
        Private Sub ProcesarXLS_DALLATIABButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ProcesarXLS_DALLATIABButtonItm.ItemClick
            Call ExecuteOption("QR_EXCEL")
        End Sub
        Private Sub ImportarPolizarDEMARBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ImportarPolizarDEMARBButtonItm.ItemClick
            Call ExecuteOption("BRAVORIO_TXT")
        End Sub
        Private Sub ImportarLayoutPresupuestoCARONEBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ImportarLayoutPresupuestoCARONEBButtonItm.ItemClick
            ' This code and the one in the next handler differ only in their final word. Swapping
            ' them would silently exchange what the two buttons do.
            Call ExecuteOption("TXTLAYOUTPLAN")
        End Sub
        Private Sub ImportarLayoutBalanzaCARONEBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ImportarLayoutBalanzaCARONEBButtonItm.ItemClick
            Call ExecuteOption("TXTLAYOUTREAL")
        End Sub
        Private Sub AltaAutoCatalogoCuentasGSMBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles AltaAutoCatalogoCuentasGSMBButtonItm.ItemClick
            Call ExecuteOption("SOLBENO_PB")
        End Sub
        Private Sub CapturaCompaniaBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles CapturaCompaniaBButtonItm.ItemClick
            Call ExecuteOption("CADE")
        End Sub
        Private Sub ConfigGralBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ConfigGralBButtonItm.ItemClick
            ' This is a short two-letter code. Like the others, it is passed unchanged.
            Call ExecuteOption("CG")
        End Sub
        Private Sub InterfaseFac_PolizaEcuadorBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles InterfaseFac_PolizaEcuadorBButtonItm.ItemClick
            ' This code and the one in the next handler share a prefix but are separate options
            ' with separate buttons.
            Call ExecuteOption("ECUA_INTFACT")
        End Sub
        Private Sub ConciliacionBancariaEcuadorBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ConciliacionBancariaEcuadorBButtonItm.ItemClick
            Call ExecuteOption("ECUA_CONCILIA")
        End Sub
        Private Sub ParametrosUsoBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ParametrosUsoBarButtonItem.ItemClick
            ' The item names in the last two handlers end in BarButtonItem rather than BButtonItm.
            ' Handles works from the declared field name, so the suffix convention has no effect.
            Call ExecuteOption("SINF_P")
        End Sub

        Private Sub RelacionDepositosBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles RelacionDepositosBarButtonItem.ItemClick
            ' This is the final handler of the second group. Adding another option means declaring
            ' the ribbon item, adding a handler with a matching Handles clause, and choosing a new
            ' code literal.
            Call ExecuteOption("MRDP")
        End Sub


#End Region '--->  Menu Presentación Reportes


    End Class

End Namespace
