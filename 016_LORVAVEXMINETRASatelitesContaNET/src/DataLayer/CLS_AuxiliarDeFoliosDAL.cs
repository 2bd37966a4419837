/*
 * Reads and refreshes the ContaNET_AuxFolios book for one month and year. The constructor takes
 * the connection string from the global configuration when one is present, and every query runs
 * against ConnectionString, so a caller may replace it first. GetSimpleHelpTable returns all
 * columns, and GetSimpleHelpTable4Report returns a fixed set of columns renamed for display.
 * UpdateAuxFolNumPolDate hands the refresh to a stored procedure, passing the month through
 * EscapeSqlText.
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
    public class CLS_AuxiliarDeFoliosDAL
    {
        #region Constantes
            public const string BookName = "ContaNET_AuxFolios";
        #endregion

        #region Propiedades
            public string ConnectionString { get; set; }
        #endregion

        #region Constructor
            public CLS_AuxiliarDeFoliosDAL()
            {
                if (LORVAVEX.PROCNASA.GLOBAL.CONFIG != null)
                {
                    if (!string.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString))
                    {
                        ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString;
                    }
                }
            }

        #endregion

        #region Metodos

            public DataTable GetSimpleHelpTable(string Mes, int Anio)
            {
                try
                {
                    string strTablaHeader = Functions.GetHeaderTableName(BookName);
                    string strSqlDT = "SELECT * FROM " + strTablaHeader;
                    // Mes goes through int.Parse, so "07" becomes MesPeriodo=7, and a non-numeric
                    // month throws FormatException before the database is touched.
                    strSqlDT = strSqlDT + " WHERE (MesPeriodo=" + int.Parse(Mes).ToString() + " AND AnioPeriodo =" + Anio.ToString() + " AND num_doc > 0) ";

                    DataTable dtResult = SqlHelper.ExecuteDatatable(strSqlDT, this.ConnectionString);
                    return dtResult;
                }
                catch (Exception Ex) { throw Ex; }
            }

            public bool UpdateAuxFolNumPolDate(string Mes, int Anio)
            {
                try
                {
                    bool blnResultado = false;
                    string strSQL = "EXEC sp_INTERFAZ_ContabilidadElectronicaUpdAuxFolios";
                    // The arguments go year first, then month, both as quoted text. The month is
                    // not parsed here, so "07" is sent as '07'.
                    strSQL = strSQL + " '"+ Anio.ToString() + "' , '" + EscapeSqlText(Mes) + "'";
                    DataTable dtAuxCtas = SqlHelper.ExecuteDatatable(strSQL, this.ConnectionString);
                    // Success means only that the procedure returned at least one row; an empty or
                    // null result gives false without an exception.
                    if (dtAuxCtas != null && dtAuxCtas.Rows.Count > 0)
                    {
                        blnResultado = true;
                    }
                    return blnResultado;
                }
                catch (Exception Ex) { throw Ex; }
            }

            public DataTable GetSimpleHelpTable4Report(string Mes, int Anio)
            {
                try
                {
                    string strTablaHeader = Functions.GetHeaderTableName(BookName);
                    // Year and month are cast to int, and each column gets a display alias, for
                    // example NumUnIdenPol is shown as Folio Poliza.
                    string strSqlDT = "SELECT VersionDocumentoSAT [Version Documento], RFCcontribuyente[RFC Contribuyente], cast(AnioPeriodo as int)[Año],cast(MesPeriodo as int) [Mes],NumUnIdenPol [Folio Poliza],Fecha[Fecha],UUID_CFDI[UUID],CompNalRFC[RFC],CompNalMontoTotal[Monto Total] FROM " + strTablaHeader;
                    strSqlDT = strSqlDT + " WHERE (MesPeriodo=" + int.Parse(Mes).ToString() + " AND AnioPeriodo =" + Anio.ToString() + " AND num_doc > 0) ";

                    DataTable dtResult = SqlHelper.ExecuteDatatable(strSqlDT, this.ConnectionString);
                    return dtResult;
                }
                catch (Exception Ex) { throw Ex; }
            }

            private static string EscapeSqlText(string Value)
            {
                // Null or empty input yields an empty string. Otherwise each single quote is
                // doubled, so a'b becomes a''b.
                return string.IsNullOrEmpty(Value) ? string.Empty : Value.Replace("'", "''");
            }

        #endregion


    }
}
