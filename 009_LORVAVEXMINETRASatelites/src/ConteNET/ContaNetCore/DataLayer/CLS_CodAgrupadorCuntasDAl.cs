/*
 * Lists the distinct SAT grouping codes with their account names from the
 * ContaNET_CodAgrupCuentasSAT book, for use as a help table. The header table name comes from
 * CLS_MAESTRA. When that name is empty, the method returns null rather than throwing.
 */
using System;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.PROCNASA.DataAccess;
using System.Data;
using System.Text;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer
{
    internal class CLS_CodAgrupadorCuntasDAl
    {
        public const string BookName = "ContaNET_CodAgrupCuentasSAT";

        private string m_ConnectionString;

        public string ConnectionString
        {
            get
            {
                return m_ConnectionString;
            }
            set
            {
                m_ConnectionString = value;
            }
        }
        public CLS_CodAgrupadorCuntasDAl()
        {
            ConnectionString = (PROCNASA.GLOBAL.CONFIG != null && !String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString)) ? PROCNASA.GLOBAL.CONFIG.SystemConnectionString : "";
        }
        public DataTable GetSimpleHelpTable()
        {
            try
            {
                CLS_MAESTRA postBook = new CLS_MAESTRA();
                String strTBLHeaderName = postBook.GetHeaderTableName(BookName);
                if (!String.IsNullOrEmpty(strTBLHeaderName))
                {
                    StringBuilder query = new StringBuilder();

                    // DISTINCT collapses rows that repeat the same code and name pair.
                    query.AppendLine("select distinct CodigoAgrupadorSAT, NombreCuentaSAT ");
                    query.AppendLine(String.Format("From {0} where num_doc > 0", strTBLHeaderName));

                    DataTable dt = SqlHelper.ExecuteDatatable(query.ToString(), m_ConnectionString);
                    return dt;
                }
            }
            catch (Exception e)
            {
                // Only the message of the original exception is carried over.
                throw new Exception(e.Message);
            }
            // Reached only when no header table name was found.
            return null;
        }
    }
}
