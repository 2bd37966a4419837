/*
 * Prepares data access for the eBook book MovimientosEstadosCuentaERP. When
 * CONFIG.SystemConnectionString is non-empty, the constructor copies it and has CLS_MAESTRA
 * resolve the book's header table name; otherwise ConnectionString, MaestraDAL and HeaderTableName
 * stay null. The class defines no methods beyond the constructor.
 */
using LORVAVEX.PROCNASA.DataAccess;
using static LORVAVEX.PROCNASA.GLOBAL;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.EstadosDeCuenta;
using LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer.EstadosDeCuenta
{
    public class CLS_MovimientosEstadosCuentaERP_DAL
    {
        #region Constructor

        public CLS_MovimientosEstadosCuentaERP_DAL()
        {
            #region Variables

            if (!string.IsNullOrEmpty(CONFIG.SystemConnectionString))
            {
                ConnectionString = CONFIG.SystemConnectionString;
                MaestraDAL = new CLS_MAESTRA();
                HeaderTableName = MaestraDAL.GetHeaderTableName(BookName);
            }
            #endregion

        }
        #endregion

        #region Propiedades

        public const string BookName = "MovimientosEstadosCuentaERP";
        public CLS_MAESTRA MaestraDAL;
        public string HeaderTableName;
        public string ConnectionString { get; set; }
        #endregion

    }
}
