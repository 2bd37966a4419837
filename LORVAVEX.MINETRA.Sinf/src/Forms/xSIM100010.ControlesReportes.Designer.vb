Namespace Forms
Partial Class xSIM100010
    Inherits LORVAVEX.MINETRA.WinForms.MinetraMainMenuRibbonMDIForm

    Friend WithEvents ChequesEnTransitoBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ConsecutivoChequesBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents CancelacionChequesBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents MarcaChequesDIOTBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents GenraArchivoDIOTBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents AltaCatalogoCuentasBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents GeneraArchivoCONTPAQBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ProveedoresManagerBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem26 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem27 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPageGroup5 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RibbonPageGroup6 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RibbonPageGroup7 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RibbonPageGroup8 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RibbonPageGroup9 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents PopupMenu1 As DevExpress.XtraBars.PopupMenu
    Friend WithEvents ConfigImportDoc_PolizasBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ImportacionDoc_PolizaBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ImportDoc_PolizaV2BButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ExportarPresupuestoBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ImportarPresupuestoBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents CapturaEstadisticaBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents InformacionEstadosFinancierosBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PreparaInfoMultiBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents LlenaColmunaAuxiliarNivelesCatalogoCuentasBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents CierreCompletoBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents EnviaInfoConsolidadosBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ConsolidaPresupuestoBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents CHKCONTANETBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ConfigGralContanetBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents InterfaseFact_PolizaALDEVIABButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents InterfaseFac_PolizaADDSABButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ProcesarXLS_DALLATIABButtonItm As DevExpress.XtraBars.BarButtonItem
End Class
End Namespace
