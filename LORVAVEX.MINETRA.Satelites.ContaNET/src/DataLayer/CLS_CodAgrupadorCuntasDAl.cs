/*
 * Lists the distinct pairs of CodigoAgrupadorSAT and NombreCuentaSAT from the header table of the
 * ContaNET_CodAgrupCuentasSAT book, skipping rows with num_doc <= 0. The connection string falls
 * back to an empty string when GLOBAL.CONFIG has none.
 */
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.PROCNASA;
using LORVAVEX.PROCNASA.DataAccess;
using System;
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
            get { return this.m_ConnectionString; }
            set { this.m_ConnectionString = value; }
        }
        public CLS_CodAgrupadorCuntasDAl()
        {
            this.ConnectionString = GLOBAL.CONFIG != null && !string.IsNullOrEmpty(GLOBAL.CONFIG.SystemConnectionString) ? GLOBAL.CONFIG.SystemConnectionString : "";
        }

        public DataTable GetSimpleHelpTable()
        {
            try
            {
                CLS_MAESTRA maestra = new CLS_MAESTRA();
                var tableName = maestra.GetHeaderTableName(BookName);
                // When CLS_MAESTRA finds no header table, the method returns null rather than an
                // empty table.
                if (!string.IsNullOrEmpty(tableName))
                {
                    StringBuilder strSentence = new StringBuilder();
                    strSentence.AppendLine("select distinct CodigoAgrupadorSAT, NombreCuentaSAT ");
                    strSentence.AppendLine(string.Format("From {0} where num_doc > 0", tableName));
                    return SqlHelper.ExecuteDatatable(strSentence.ToString(), m_ConnectionString);
                }
            }
            catch (Exception ex)
            {
                // The new exception keeps only the original message.
                throw new Exception(ex.Message);
            }
            return null;
        }
    }
}
