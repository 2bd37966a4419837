/*
 * Reads the header rows of the AuxiliarDeCuentas book for one month and year. The constructor
 * copies the system connection string from GLOBAL.CONFIG when one is set; otherwise
 * ConnectionString stays null until a caller assigns it. GetSimpleHelpTable gets the table name
 * from Functions.GetHeaderTableName and returns every column of the rows for that period whose
 * num_doc is above zero.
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
            if (GLOBAL.CONFIG != null && !string.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString))
            {
                m_ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString;
            }
        }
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
        public DataTable GetSimpleHelpTable(string Mes, int Anio)
        {
            try
            {
                int mesPeriodo;
                // A month that does not parse, including null, leaves mesPeriodo at 0, so the
                // query then matches MesPeriodo=0; "07" becomes 7.
                int.TryParse(Mes, out mesPeriodo);
                String mBookHeaderName = Functions.GetHeaderTableName(BookName);
                String strQuery = "SELECT * FROM " + mBookHeaderName;
                strQuery = strQuery + " WHERE (MesPeriodo=" + mesPeriodo + " AND AnioPeriodo =" + Anio + " AND num_doc > 0) ";
                DataTable dt = SqlHelper.ExecuteDatatable(strQuery, m_ConnectionString);
                return dt;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
