/*
 * Holds the eMetodoPago book name and a connection string. The constructor takes the connection
 * string from the global configuration, or sets it empty when no configuration or connection
 * string is present.
 */
using LORVAVEX.PROCNASA.DataAccess;
using LORVAVEX.PROCNASA;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.EntityLayer;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer
{
    public class CLS_MetodoPago_DAL
    {
        #region Constantes
            public const string BookName = "eMetodoPago";
        #endregion

        #region Constructor
            public CLS_MetodoPago_DAL()
            {
                this.ConnectionString = (LORVAVEX.PROCNASA.GLOBAL.CONFIG!=null && !string.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString) ? LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString : "");
            }
        #endregion
        #region Propiedades
            /// <summary>
            /// Settable, so callers can point the instance at another database after construction.
            /// </summary>
            public string ConnectionString { get; set; }
        #endregion

    }
}
