using System;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using System.Reflection;
using LORVAVEX.PROCNASA;
using LORVAVEX.PROCNASA.DataAccess;
using static LORVAVEX.PROCNASA.GLOBAL;
using LORVAVEX.MINETRA.CoreFoundation.Chk_Net.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.CHK_NET.EntityObjects;
using LORVAVEX.PROCNASA.Language;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer
{
    /// <summary>
    /// CLASE:          CLS_Fixes_DAL
    /// DESCRIPCION:    Acceso a Datos para el mantenimiento de la aplicación (Fix).
    /// </summary>
    public class CLS_Fixes_DAL
    {
        /// <summary>
        /// Método constructor de la clase.
        /// </summary>
        public CLS_Fixes_DAL()
        { }

        /// <summary>
        /// Método encargado de crear o corregir l opción de menú en la extensión MinetraXML.
        /// </summary>
        /// <param name="defaultWinFormsDLL">Nombre de la librería que contiene el formulario a ligar</param>
        /// <param name="assemblyName">Nombre de la librería que contiene el satélite</param>
        public void MenuOptionFixes(string defaultWinFormsDLL, string assemblyName)
        {
            // Runs the menu script only when the recorded satellite version is lower than the
            // calling assembly's version.
            try
            {
                //Creación del objeto para validad la versión del ensamblado.
                CLS_SatelliteBAL _SatelliteBAL = new CLS_SatelliteBAL();
                CLS_SatelliteInfo _SatelliteInfo = null;
                
                try
                {
                    _SatelliteInfo = _SatelliteBAL.GetSatellite(assemblyName);
                }
                catch
                { }

                //Enviamos la version del satélite (aquí porque en este método es donde aún existe el ensamblado a modificar).
                Version _satVersion = string.IsNullOrWhiteSpace(_SatelliteInfo?.Version) ? new Version("0.0.0.0") : new Version(_SatelliteInfo.Version);
                // GetCallingAssembly gives the direct caller, so calling this through another
                // wrapper assembly changes which version is compared.
                Version _baseVersion = string.IsNullOrWhiteSpace(Assembly.GetCallingAssembly().GetName().Version?.ToString()) ? new Version("1.0.0.0") : new Version(Assembly.GetCallingAssembly().GetName().Version.ToString());

                //Ejecución del parche.
                if (_satVersion < _baseVersion)
                {
                    // Placeholders are swapped in as plain text, so the names must not contain
                    // quotes.
                    String _query = Properties.Resources.src_MenuOptionsFixes
                    .Replace("@DefaultWinFormsDLL", defaultWinFormsDLL)
                    .Replace("@m_AssemblyName", assemblyName);

                    SqlHelper.ExecuteNonQuery(_query, CONFIG.EstuderConnectionString);
                }
            }
            catch (Exception ex)
            {
                throw new Exception("MenuOptionFixes: " + ex.Message);
            }
        }

        private DataTable GetSatelliteVersion()
        {
            try
            {

                StringBuilder _versionQuery = new StringBuilder();
                _versionQuery.AppendLine("DECLARE @VERSION NVARCHAR(30)");
                _versionQuery.AppendLine("SELECT @VERSION = Version FROM dbSatellites WHERE ProgramCode = 'ContaNET'");
                _versionQuery.AppendLine("SELECT @VERSION AS VERSION");

                return SqlHelper.ExecuteDatatable(_versionQuery.ToString(), CONFIG.SystemConnectionString);

            }
            catch (Exception ex)
            {
                throw new Exception("GetSatelliteVersion: " + ex.Message);
            }
        }

        public void FixColumnsLength()
        {
            try
            {
                // Widens a column to nvarchar(n) only when it is currently shorter, so rerunning
                // does nothing; for example, OPCION00 at 50 becomes 100.
                string _fixColumnText = "if exists(select * from information_schema.columns where table_name = '{0}' and column_name = '{1}' and character_maximum_length < {2})" + Environment.NewLine +
                    "alter table [{0}] alter column [{1}] nvarchar({2});" + Environment.NewLine;

                StringBuilder _query = new StringBuilder();
                _query.AppendFormat(_fixColumnText, "dbNIVMEN00", "OPCION00", 100);
                _query.AppendFormat(_fixColumnText, "dbDBFILE01", "DESCCT01", 100);
                _query.AppendFormat(_fixColumnText, "dbRibbonConfiguration", "Description", 100);

                SqlHelper.ExecuteDatatable(_query.ToString(), CONFIG.EstuderConnectionString);
            }
            catch (Exception ex)
            {
                throw new Exception("FixColumnsLength: " + ex.Message);
            }
        }
    }
}
