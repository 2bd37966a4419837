/*
 * Bundles eight DataTable results, named for invoices, ContaNET journals and matches between them
 * in each direction. None is created here, so each is null until a caller assigns it.
 */
using System.Data;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer
{
    public class CLS_PolizasvsFacturas_Info
    {
        public DataTable Facturas { get; set; }
        public DataTable PolizasContaNET { get; set; }
        public DataTable PolizavsFactura { get; set; }
        public DataTable FacturavsPoliza { get; set; }
        public DataTable PolizasvsFacturas { get; set; }
        public DataTable FacturasvsPolizas { get; set; }
        public DataTable PolizasvsFacturas100 { get; set; }
        public DataTable PolizassinFacturas { get; set; }
    }
}
