/*
 * Supplies the list of SAT grouping codes and account names from the ContaNET_CodAgrupCuentasSAT
 * book. The constructor takes the global connection string, or an empty one when none is
 * configured. GetSimpleHelpTable resolves the book's header table and returns its distinct pairs
 * of code and name.
 */
using System;
using System.Data;
using System.Text;
using LORVAVEX.PROCNASA;
using LORVAVEX.PROCNASA.DataAccess;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.EntityLayer;


namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer
{
    internal class CLS_CodAgrupadorCuntasDAl
    {
        #region Constantes
            public const string BookName = "ContaNET_CodAgrupCuentasSAT";

        #endregion
        #region Variables
            private string m_ConnectionString;
        #endregion
        #region Propiedades
            public string ConnectionString
            {
                get { return m_ConnectionString; }
                set { m_ConnectionString = value; }
            }
        #endregion
        #region Constructor
            public CLS_CodAgrupadorCuntasDAl()
            {
                this.ConnectionString = (LORVAVEX.PROCNASA.GLOBAL.CONFIG != null && !string.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString) ? LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString : "");
            }
        #endregion

        #region Metodos
        public DataTable GetSimpleHelpTable()
            {
                try
                {
                    CLS_MAESTRA objMaestra = new CLS_MAESTRA();
                    string strTablaHeader = objMaestra.GetHeaderTableName(BookName);
                    if (!string.IsNullOrEmpty(strTablaHeader))
                    {
                        StringBuilder qry = new StringBuilder();
                        // DISTINCT collapses repeated pairs, so a code stored on several rows
                        // appears once for each distinct name it carries.
                        qry.AppendLine("select distinct CodigoAgrupadorSAT, NombreCuentaSAT ");
                        // Rows whose num_doc is zero or less are left out.
                        qry.AppendLine(string.Format("From {0} where num_doc > 0", strTablaHeader));

                        DataTable dtResult = SqlHelper.ExecuteDatatable(qry.ToString(), m_ConnectionString);
                        return dtResult;
                    }
                }
                catch (Exception Ex) { throw new Exception(Ex.Message); }

                // Reached when the header table name is empty, so callers get null instead of an
                // empty table and must check for it.
                return null;
            }
        #endregion
    }
}
