/*
 * Holds the connection string and header table name for the ContaNET_CuentasIngreso book. The
 * constructor takes the global system connection string when one is configured, and only then asks
 * CLS_MAESTRA for the header table name; otherwise HeaderTableName stays empty.
 */
using System;
using System.Data.SqlClient;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.PROCNASA.DataAccess;
using static LORVAVEX.PROCNASA.GLOBAL;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer
{
    public class CLS_CuentasIngreso_DAL
    {
    

        public const string BookName = "ContaNET_CuentasIngreso";
        public CLS_MAESTRA MaestraDAL;
        private string m_ConnectionString;
        public string ConnectionString { get { return m_ConnectionString; } set { m_ConnectionString = value; } }
        public string HeaderTableName = String.Empty;

        public CLS_CuentasIngreso_DAL()
        {
            if (!String.IsNullOrEmpty(CONFIG.SystemConnectionString)) ConnectionString = CONFIG.SystemConnectionString;

            if (!String.IsNullOrEmpty(ConnectionString))
            {
                MaestraDAL = new CLS_MAESTRA();
                HeaderTableName = MaestraDAL.GetHeaderTableName(BookName);
            }
        }
    }
}
