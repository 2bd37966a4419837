/*
 * Reads the rows of the AuxiliarDeCuentas book for one accounting period. The constructor copies
 * the system connection string from the global configuration when one is configured. Otherwise the
 * field stays null until a caller sets ConnectionString. GetSimpleHelpTable resolves the book's
 * header table and runs a single SELECT for the given month and year against that connection.
 */
using System;
using System.Data;
using LORVAVEX.PROCNASA.DataAccess;
using LORVAVEX.PROCNASA;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.EntityLayer;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer
{
    internal class CLS_AuxiliarDeCuentasDAL
    {
        #region Constantes
            public const string BookName = "AuxiliarDeCuentas";
        #endregion

        #region Variables
            private string m_ConnectionString;
        #endregion

        #region Constructor


            public CLS_AuxiliarDeCuentasDAL()
            {
                if (LORVAVEX.PROCNASA.GLOBAL.CONFIG != null)
                {
                    if (!string.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString))
                    {
                        m_ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString;
                    }
                }
            }
        #endregion

        #region Propiedades

            public string ConnectionString
            {
                get { return m_ConnectionString; }
                set { m_ConnectionString = value; }
            }

        #endregion

        #region Metodos


            public DataTable GetSimpleHelpTable(string Mes, int Anio)
            {
                try
                {
                    string strTablaHeader = Functions.GetHeaderTableName(BookName);
                    string strSqlDT = "SELECT * FROM " + strTablaHeader;
                    // Mes must parse as an integer, so "07" is written as MesPeriodo=7, and a
                    // non-numeric month throws FormatException before any query runs. Rows whose
                    // num_doc is zero or less are left out of the result.
                    strSqlDT = strSqlDT + " WHERE (MesPeriodo=" + int.Parse(Mes).ToString() + " AND AnioPeriodo =" + Anio.ToString() + " AND num_doc > 0) ";

                    DataTable dtResult = SqlHelper.ExecuteDatatable(strSqlDT, this.m_ConnectionString);
                    return dtResult;
                }
                catch (Exception Ex) { throw Ex; }
            }


        #endregion
    }
}
