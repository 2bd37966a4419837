namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")]
    [System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    public class Resources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resources() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("LORVAVEX.MINETRA.Satelites.ContaNET.Core.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        public static byte[] _1__CatalogoCuentas_ArchivoEjemplo__1_2 {
            get {
                object obj = ResourceManager.GetObject("_1__CatalogoCuentas_ArchivoEjemplo__1_2", resourceCulture);
                return ((byte[])(obj));
            }
        }
        
        public static byte[] _2__BalanzaComprobación_ArchivoEjemplo__1_2 {
            get {
                object obj = ResourceManager.GetObject("_2__BalanzaComprobación_ArchivoEjemplo__1_2", resourceCulture);
                return ((byte[])(obj));
            }
        }
        
        public static byte[] _3___PolizasContables_ArchivoEjemplo__1_2 {
            get {
                object obj = ResourceManager.GetObject("_3___PolizasContables_ArchivoEjemplo__1_2", resourceCulture);
                return ((byte[])(obj));
            }
        }
        
        public static byte[] _3___PolizasContables_ArchivoEjemplo__1_3 {
            get {
                object obj = ResourceManager.GetObject("_3___PolizasContables_ArchivoEjemplo__1_3", resourceCulture);
                return ((byte[])(obj));
            }
        }
        
        public static byte[] _3_polizascontablesarchivoejemplo1 {
            get {
                object obj = ResourceManager.GetObject("_3_polizascontablesarchivoejemplo1", resourceCulture);
                return ((byte[])(obj));
            }
        }
        
        public static string AuditaNet_GetFacturas {
            get {
                return ResourceManager.GetString("AuditaNet_GetFacturas", resourceCulture);
            }
        }
        
        public static string AuditaNet_GetFacturasAnioMes {
            get {
                return ResourceManager.GetString("AuditaNet_GetFacturasAnioMes", resourceCulture);
            }
        }
        
        public static string AuditaNet_GetFacturasUUID {
            get {
                return ResourceManager.GetString("AuditaNet_GetFacturasUUID", resourceCulture);
            }
        }
        
        public static System.Drawing.Bitmap Cabinet_2_Check {
            get {
                object obj = ResourceManager.GetObject("Cabinet_2_Check", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static byte[] Catalogo_Sat_Abr_2019 {
            get {
                object obj = ResourceManager.GetObject("Catalogo_Sat_Abr_2019", resourceCulture);
                return ((byte[])(obj));
            }
        }
        
        public static byte[] Catalogo_Sat_Dic_2014 {
            get {
                object obj = ResourceManager.GetObject("Catalogo_Sat_Dic_2014", resourceCulture);
                return ((byte[])(obj));
            }
        }
        
        public static System.Drawing.Bitmap CheckBox2_32x32 {
            get {
                object obj = ResourceManager.GetObject("CheckBox2_32x32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static System.Drawing.Bitmap CN_02 {
            get {
                object obj = ResourceManager.GetObject("CN_02", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static byte[] CodigoAgrupadorV1 {
            get {
                object obj = ResourceManager.GetObject("CodigoAgrupadorV1", resourceCulture);
                return ((byte[])(obj));
            }
        }
        
        public static System.Drawing.Bitmap Column2_32x32 {
            get {
                object obj = ResourceManager.GetObject("Column2_32x32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static byte[] CompaniesDalnolio {
            get {
                object obj = ResourceManager.GetObject("CompaniesDalnolio", resourceCulture);
                return ((byte[])(obj));
            }
        }
        
        public static System.Drawing.Bitmap ContaNet_background {
            get {
                object obj = ResourceManager.GetObject("ContaNet_background", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static string ContaNET_Get_Polizas_Facturas {
            get {
                return ResourceManager.GetString("ContaNET_Get_Polizas_Facturas", resourceCulture);
            }
        }
        
        public static string ContaNet_GetPolizas {
            get {
                return ResourceManager.GetString("ContaNet_GetPolizas", resourceCulture);
            }
        }
        
        public static string ContaNet_GetPolizasAnioMes {
            get {
                return ResourceManager.GetString("ContaNet_GetPolizasAnioMes", resourceCulture);
            }
        }
        
        public static string ContaNet_GetPolizasUUID {
            get {
                return ResourceManager.GetString("ContaNet_GetPolizasUUID", resourceCulture);
            }
        }
        
        public static System.Drawing.Bitmap Customization_32x32 {
            get {
                object obj = ResourceManager.GetObject("Customization_32x32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static System.Drawing.Bitmap Data_3_Information_1 {
            get {
                object obj = ResourceManager.GetObject("Data_3_Information_1", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static System.Drawing.Bitmap Data_3_List_4 {
            get {
                object obj = ResourceManager.GetObject("Data_3_List_4", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static System.Drawing.Bitmap Data_3_Table_2 {
            get {
                object obj = ResourceManager.GetObject("Data_3_Table_2", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static System.Drawing.Bitmap Database_32x32 {
            get {
                object obj = ResourceManager.GetObject("Database_32x32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static System.Drawing.Bitmap Drive_USB_Connected {
            get {
                object obj = ResourceManager.GetObject("Drive_USB_Connected", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static System.Drawing.Bitmap ExportToXML_32x32 {
            get {
                object obj = ResourceManager.GetObject("ExportToXML_32x32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static System.Drawing.Bitmap File_Documents_Check {
            get {
                object obj = ResourceManager.GetObject("File_Documents_Check", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static System.Drawing.Bitmap File_Documents_New {
            get {
                object obj = ResourceManager.GetObject("File_Documents_New", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static System.Drawing.Bitmap File_Documents_Search {
            get {
                object obj = ResourceManager.GetObject("File_Documents_Search", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static System.Drawing.Bitmap File_Sharing {
            get {
                object obj = ResourceManager.GetObject("File_Sharing", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static System.Drawing.Bitmap Financial_32x32 {
            get {
                object obj = ResourceManager.GetObject("Financial_32x32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static byte[] FormatoBalanzaComprobación_ArchivoEjemplo_ {
            get {
                object obj = ResourceManager.GetObject("FormatoBalanzaComprobación_ArchivoEjemplo_", resourceCulture);
                return ((byte[])(obj));
            }
        }
        
        public static byte[] FormatoCatalogoCuentas_ArchivoEjemplo_ {
            get {
                object obj = ResourceManager.GetObject("FormatoCatalogoCuentas_ArchivoEjemplo_", resourceCulture);
                return ((byte[])(obj));
            }
        }
        
        public static byte[] FormatoPolizasContables_ArchivoEjemplo_ {
            get {
                object obj = ResourceManager.GetObject("FormatoPolizasContables_ArchivoEjemplo_", resourceCulture);
                return ((byte[])(obj));
            }
        }
        
        public static byte[] MetodoPago {
            get {
                object obj = ResourceManager.GetObject("MetodoPago", resourceCulture);
                return ((byte[])(obj));
            }
        }
        
        public static byte[] MetodoPagoV1 {
            get {
                object obj = ResourceManager.GetObject("MetodoPagoV1", resourceCulture);
                return ((byte[])(obj));
            }
        }
        
        public static byte[] Monedas {
            get {
                object obj = ResourceManager.GetObject("Monedas", resourceCulture);
                return ((byte[])(obj));
            }
        }
        
        public static byte[] MonedasV1 {
            get {
                object obj = ResourceManager.GetObject("MonedasV1", resourceCulture);
                return ((byte[])(obj));
            }
        }
        
        public static System.Drawing.Bitmap LORVAVEX_Background {
            get {
                object obj = ResourceManager.GetObject("LORVAVEX_Background", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static System.Drawing.Bitmap pic_balance {
            get {
                object obj = ResourceManager.GetObject("pic_balance", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static System.Drawing.Bitmap Properties_32x32 {
            get {
                object obj = ResourceManager.GetObject("Properties_32x32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static System.Drawing.Bitmap Report_Search {
            get {
                object obj = ResourceManager.GetObject("Report_Search", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static string scr_ConciliacionContabilidadvsSAT {
            get {
                return ResourceManager.GetString("scr_ConciliacionContabilidadvsSAT", resourceCulture);
            }
        }
        
        public static string scr_ReporteConciliacionMovimientosBancarios {
            get {
                return ResourceManager.GetString("scr_ReporteConciliacionMovimientosBancarios", resourceCulture);
            }
        }
        
        public static string scr_ReportePapelesTrabajo {
            get {
                return ResourceManager.GetString("scr_ReportePapelesTrabajo", resourceCulture);
            }
        }
        
        public static System.Drawing.Bitmap Shipping_2 {
            get {
                object obj = ResourceManager.GetObject("Shipping_2", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static string SP_ContaNET_Auditoria_ContaNETVsAuditaNET_N {
            get {
                return ResourceManager.GetString("SP_ContaNET_Auditoria_ContaNETVsAuditaNET_N", resourceCulture);
            }
        }
        
        public static string SP_ContaNET_Auditoria_VsAuditaNET {
            get {
                return ResourceManager.GetString("SP_ContaNET_Auditoria_VsAuditaNET", resourceCulture);
            }
        }
        
        public static string sp_ContaNET_ContabilidadElectronicaBalanza {
            get {
                return ResourceManager.GetString("sp_ContaNET_ContabilidadElectronicaBalanza", resourceCulture);
            }
        }
        
        public static string sp_ContaNET_ContabilidadElectronicaCatalogo {
            get {
                return ResourceManager.GetString("sp_ContaNET_ContabilidadElectronicaCatalogo", resourceCulture);
            }
        }
        
        public static string sp_ContaNET_ContabilidadElectronicaPolizas {
            get {
                return ResourceManager.GetString("sp_ContaNET_ContabilidadElectronicaPolizas", resourceCulture);
            }
        }
        
        public static string SP_ContaNET_getPolizabyNumUnIdenPol {
            get {
                return ResourceManager.GetString("SP_ContaNET_getPolizabyNumUnIdenPol", resourceCulture);
            }
        }
        
        public static string SP_Historico_Facturas_NoContabilizadas_Detalles {
            get {
                return ResourceManager.GetString("SP_Historico_Facturas_NoContabilizadas_Detalles", resourceCulture);
            }
        }
        
        public static string SP_Historico_Facturas_NoContabilizadas_Resumen {
            get {
                return ResourceManager.GetString("SP_Historico_Facturas_NoContabilizadas_Resumen", resourceCulture);
            }
        }
        
        public static string sp_INTERFAZ_ContabilidadElectronicaAuditaNETvsContaNET {
            get {
                return ResourceManager.GetString("sp_INTERFAZ_ContabilidadElectronicaAuditaNETvsContaNET", resourceCulture);
            }
        }
        
        public static string sp_INTERFAZ_ContabilidadElectronicaAuxCuentas {
            get {
                return ResourceManager.GetString("sp_INTERFAZ_ContabilidadElectronicaAuxCuentas", resourceCulture);
            }
        }
        
        public static string sp_INTERFAZ_ContabilidadElectronicaAuxFolios {
            get {
                return ResourceManager.GetString("sp_INTERFAZ_ContabilidadElectronicaAuxFolios", resourceCulture);
            }
        }
        
        public static string sp_INTERFAZ_ContabilidadElectronicaBalanza {
            get {
                return ResourceManager.GetString("sp_INTERFAZ_ContabilidadElectronicaBalanza", resourceCulture);
            }
        }
        
        public static string sp_INTERFAZ_ContabilidadElectronicaBalanza_Afectables {
            get {
                return ResourceManager.GetString("sp_INTERFAZ_ContabilidadElectronicaBalanza_Afectables", resourceCulture);
            }
        }
        
        public static string sp_INTERFAZ_ContabilidadElectronicaBalanza_PRESENTACION_GARMETRA_RESORTS {
            get {
                return ResourceManager.GetString("sp_INTERFAZ_ContabilidadElectronicaBalanza_PRESENTACION_GARMETRA_RESORTS", resourceCulture);
            }
        }
        
        public static string sp_INTERFAZ_ContabilidadElectronicaCatalogo {
            get {
                return ResourceManager.GetString("sp_INTERFAZ_ContabilidadElectronicaCatalogo", resourceCulture);
            }
        }
        
        public static string sp_INTERFAZ_ContabilidadElectronicaCatalogoCtasEnBalanza {
            get {
                return ResourceManager.GetString("sp_INTERFAZ_ContabilidadElectronicaCatalogoCtasEnBalanza", resourceCulture);
            }
        }
        
        public static string sp_INTERFAZ_ContabilidadElectronicaGetUUIDsSinAsignar {
            get {
                return ResourceManager.GetString("sp_INTERFAZ_ContabilidadElectronicaGetUUIDsSinAsignar", resourceCulture);
            }
        }
        
        public static string sp_INTERFAZ_ContabilidadElectronicaPolizas {
            get {
                return ResourceManager.GetString("sp_INTERFAZ_ContabilidadElectronicaPolizas", resourceCulture);
            }
        }
        
        public static string SP_RPT_REPORTECOMPROBANTES_GMAESTRASAT_2EXCEL {
            get {
                return ResourceManager.GetString("SP_RPT_REPORTECOMPROBANTES_GMAESTRASAT_2EXCEL", resourceCulture);
            }
        }
        
        public static System.Drawing.Bitmap SpreadSheet_Add {
            get {
                object obj = ResourceManager.GetObject("SpreadSheet_Add", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static string src_MenuOptionsFixes {
            get {
                return ResourceManager.GetString("src_MenuOptionsFixes", resourceCulture);
            }
        }
        
        public static System.Drawing.Bitmap SubtotalsPivotTable_32x32 {
            get {
                object obj = ResourceManager.GetObject("SubtotalsPivotTable_32x32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static System.Drawing.Bitmap SwitchTimeScalesTo_32x32 {
            get {
                object obj = ResourceManager.GetObject("SwitchTimeScalesTo_32x32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        public static System.Drawing.Bitmap ViewMergedData_32x32 {
            get {
                object obj = ResourceManager.GetObject("ViewMergedData_32x32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
    }
}
