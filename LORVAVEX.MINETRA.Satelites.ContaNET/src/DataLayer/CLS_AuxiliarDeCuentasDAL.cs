/*
 * Reads one period's rows from the header table of the AuxiliarDeCuentas book. The connection
 * string is taken from GLOBAL.CONFIG.SystemConnectionString when it is set, and otherwise stays
 * null until a caller assigns ConnectionString.
 */
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.PROCNASA;
using LORVAVEX.PROCNASA.DataAccess;
using System;
using System.Data;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer
{
    internal class CLS_AuxiliarDeCuentasDAL
    {
        public const string BookName = "AuxiliarDeCuentas";
        private string m_ConnectionString;

        public CLS_AuxiliarDeCuentasDAL()
        {
            if ((GLOBAL.CONFIG != null) && !string.IsNullOrEmpty(GLOBAL.CONFIG.SystemConnectionString))
            {
                this.m_ConnectionString = GLOBAL.CONFIG.SystemConnectionString;
            }
        }

        public string ConnectionString
        {
            get { return this.m_ConnectionString; }
            set { this.m_ConnectionString = value; }
        }

        public DataTable GetSimpleHelpTable(string Mes,int Anio)
        {
            try
            {
                string tableName = Functions.GetHeaderTableName(BookName);
                string sql = "SELECT * FROM " + tableName;
                // Mes is parsed with Convert.ToInt32. A value of "03" is written as 3, a null Mes
                // becomes 0, and a non-numeric month throws FormatException before any query runs.
                sql += " WHERE (MesPeriodo=" + Convert.ToInt32(Mes) + " AND AnioPeriodo =" + Anio + " AND num_doc > 0) ";
                return SqlHelper.ExecuteDatatable(sql, this.m_ConnectionString);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

    }
}
