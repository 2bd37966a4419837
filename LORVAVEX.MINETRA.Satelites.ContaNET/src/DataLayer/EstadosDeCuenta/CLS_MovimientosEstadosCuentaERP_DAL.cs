/*
 * Holds the connection string and header-table name for the "MovimientosEstadosCuentaERP" book.
 * The constructor takes both from global configuration and the CLS_MAESTRA lookup, the same way as
 * the bank-statement DAL, and leaves them null when the system connection string is empty.
 */
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.EstadosDeCuenta;
using LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.PROCNASA.DataAccess;
using static LORVAVEX.PROCNASA.GLOBAL;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer.EstadosDeCuenta
{
    /// <summary>
    /// Capa de data access de Movimientos Estados de cuenta
    /// </summary>
    public class CLS_MovimientosEstadosCuentaERP_DAL
    {
        #region (+) Constants

        /// <summary>
        /// Book key passed to the MAESTRA lookup to find this book's header table.
        /// </summary>
        public const string BookName = "MovimientosEstadosCuentaERP";

        #endregion

        #region (+) Vars

        public string ConnectionString { get; set; }
        public CLS_MAESTRA MaestraDAL;
        public string HeaderTableName;

        #endregion

        #region (+) Constructores 

        /// <summary>
        /// Constructor de la clase
        /// </summary>
        public CLS_MovimientosEstadosCuentaERP_DAL()
        {
            if (!string.IsNullOrEmpty(CONFIG.SystemConnectionString))
            {
                //Cadena de conexion
                ConnectionString = CONFIG.SystemConnectionString;

                //Maestra del book
                MaestraDAL = new CLS_MAESTRA();
                // Resolved once per instance; it stays null when configuration is missing, so
                // callers should check it before building queries.
                HeaderTableName = MaestraDAL.GetHeaderTableName(BookName);
            }
        }

        #endregion
    }
}
