/*
 * Holds the eMoneda book name and a connection string taken from the global configuration at
 * construction. It falls back to an empty string when none is configured.
 */
using LORVAVEX.PROCNASA.DataAccess;
using LORVAVEX.PROCNASA;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.EntityLayer;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer
{
    public class CLS_Moneda_DAL
    {
        #region Constantes
            public const string BookName = "eMoneda";
        #endregion


        #region Constructor
            public CLS_Moneda_DAL()
            {
                this.ConnectionString = (LORVAVEX.PROCNASA.GLOBAL.CONFIG!=null && !string.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString) ? LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString : "");
            }
        #endregion
        #region Propiedades
            /// <summary>
            /// Can be replaced after construction to target another database.
            /// </summary>
            public string ConnectionString { get; set; }
        #endregion
    }
}
