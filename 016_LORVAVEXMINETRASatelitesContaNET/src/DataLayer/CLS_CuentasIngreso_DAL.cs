using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects;
using LORVAVEX.PROCNASA.DataAccess;
using static LORVAVEX.PROCNASA.GLOBAL;
using System.Data.SqlClient;
using LORVAVEX.PROCNASA.Language;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer
{
    /// <summary>
    /// CLASE:              CLS_CUENTAS_INGRESO_DAL
    /// DESCRIPCIÓN:        Métodos de la capa de acceso a datos de la librería BusinessLayer
    /// </summary>
    public class CLS_CuentasIngreso_DAL
    {
        #region Constantes

        /// <summary>
        /// Constante que contiene el nombre del Libro
        /// </summary>
        public const string BookName = "ContaNET_CuentasIngreso";

        #endregion

        #region Atributos

        /// <summary>
        /// Capa de datos de la Maestra de libros
        /// </summary>
        public CLS_MAESTRA MaestraDAL;

        /// <summary>
        /// Set from CONFIG.SystemConnectionString in the constructor when that value is not empty.
        /// </summary>
        private string m_ConnectionString;
        /// <summary>
        /// Encargado de guardar la configuración actual de la conexión 
        /// </summary>
        public string ConnectionString
        {
            get { return m_ConnectionString; }
            set { m_ConnectionString = value; }
        }
        /// <summary>
        /// Encargado de guardar el nombre de la tabla interna del Libro
        /// </summary>
        public string HeaderTableName = string.Empty;

        #endregion
        #region Métodos
        /// <summary>
        /// Método Constructor de la clase
        /// </summary>
        public CLS_CuentasIngreso_DAL()
        {
            //Crea la conexión de ContaNET 
            if (!string.IsNullOrEmpty(CONFIG.SystemConnectionString))
            {
                // When the system connection is empty, ConnectionString stays null and MaestraDAL
                // and HeaderTableName keep their defaults.
                this.ConnectionString = CONFIG.SystemConnectionString;
            }

            //Si existe la conexión de la base de datos de ContaNET
            if (!string.IsNullOrEmpty(this.ConnectionString))
            {
                //Crea la capa de datos para la Maestra
                this.MaestraDAL = new CLS_MAESTRA();
                //Obtiene la tabla interna de la Maestra dependiendo del nombre del Libro
                this.HeaderTableName = this.MaestraDAL.GetHeaderTableName(BookName);
            }
        }
        #endregion
    }
}
