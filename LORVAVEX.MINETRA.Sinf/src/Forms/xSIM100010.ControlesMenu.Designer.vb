Namespace Forms
Partial Class xSIM100010
    Inherits LORVAVEX.MINETRA.WinForms.MinetraMainMenuRibbonMDIForm


    Friend WithEvents RibbonPage1 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroup1 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RibbonPageGroup2 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RibbonPageGroup3 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RibbonPageGroup4 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents ConfigInicialBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents CatalogoClientesBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents AsignaCuenClientesBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents AsignaCuentaProductosBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents CatalogodeCuentasBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ImportaciónPólizadeAperturaBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents CapturadePólizaBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem1 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem2 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ImportarFacturasaPólizasBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem4 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem5 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem6 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem8 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem3 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem7 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem9 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem10 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem11 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPage2 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPage3 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents ConfigGralCxCBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents LlenaColumnasNivelBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents InterfaseValidanetSinfBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents FacturasNoPagadasBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents EstadoCuentaClientesBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents CHKCxPBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ConfigImportaDoc_PolizaBButtonItm As DevExpress.XtraBars.BarButtonItem

    Friend WithEvents GenerarDocxPagarBButtonItm As DevExpress.XtraBars.BarButtonItem

    Friend WithEvents SelectDocxPagoBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ImpreContaChequesBButtonItm As DevExpress.XtraBars.BarButtonItem
End Class
End Namespace
