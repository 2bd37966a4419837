/*
 * Holds only the eMetodoPago book name and a connection string taken from GLOBAL.CONFIG, falling
 * back to an empty string.
 */
namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer
{
    using LORVAVEX.PROCNASA;

    public class CLS_MetodoPago_DAL
    {
        public string ConnectionString { get; set; }
        public const string BookName = "eMetodoPago";

        public CLS_MetodoPago_DAL()
        {
            ConnectionString = GLOBAL.CONFIG != null && !string.IsNullOrEmpty(GLOBAL.CONFIG.SystemConnectionString) ? GLOBAL.CONFIG.SystemConnectionString : "";
        }
    }
}
