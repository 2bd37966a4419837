/*
 * Resolves, at construction, the connection string and the header table name for the
 * ContaNET_CuentasIngreso book, and exposes both along with the CLS_MAESTRA instance used to look
 * the name up.
 */
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer;
using static LORVAVEX.PROCNASA.GLOBAL;
using System;
using System.Data.SqlClient;
namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer
{
    public class CLS_CuentasIngreso_DAL
    {
        public const string BookName = "ContaNET_CuentasIngreso";
        public CLS_MAESTRA MaestraDAL;
        private string m_ConnectionString;
        public string ConnectionString
        {
            get { return m_ConnectionString; }
            set { m_ConnectionString = value; }
        }
        public string HeaderTableName = String.Empty;
        public CLS_CuentasIngreso_DAL()
        {
            // A non-empty CONFIG.SystemConnectionString always replaces the field; when that
            // setting is empty, ConnectionString stays null, MaestraDAL stays null and
            // HeaderTableName stays String.Empty.
            if (!String.IsNullOrEmpty(CONFIG.SystemConnectionString))
            {
                this.ConnectionString = CONFIG.SystemConnectionString;
            }
            if (!String.IsNullOrEmpty(this.ConnectionString))
            {
                this.MaestraDAL = new CLS_MAESTRA();
                this.HeaderTableName = this.MaestraDAL.GetHeaderTableName(BookName);
            }
        }
    }
}
