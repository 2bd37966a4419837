/*
 * Reads and refreshes the ContaNET_AuxFolios book for a month and year. The book's header table
 * name comes from Functions.GetHeaderTableName. GetSimpleHelpTable returns all columns for the
 * period, and GetSimpleHelpTable4Report returns a fixed set of report columns for the same filter.
 * UpdateAuxFolNumPolDate runs a stored procedure for the period instead of building a query. Each
 * method uses ConnectionString, which the constructor fills from GLOBAL.CONFIG when it is set.
 */
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.PROCNASA;
using LORVAVEX.PROCNASA.DataAccess;
using System;
using System.Data;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer
{
    public class CLS_AuxiliarDeFoliosDAL
    {
        public const string BookName = "ContaNET_AuxFolios";
        public string ConnectionString { get; set; }
        public CLS_AuxiliarDeFoliosDAL()
        {
            if (GLOBAL.CONFIG != null && !String.IsNullOrEmpty(GLOBAL.CONFIG.SystemConnectionString))
                ConnectionString = GLOBAL.CONFIG.SystemConnectionString;
        }
        #region metodos

        public DataTable GetSimpleHelpTable(string Mes, int Anio)
        {
            try
            {
                int mesPeriodo;
                // A month that does not parse leaves mesPeriodo at 0, so only MesPeriodo=0 rows
                // would match.
                int.TryParse(Mes, out mesPeriodo);
                String mBookHeaderName = Functions.GetHeaderTableName(BookName);
                String strQuery = "SELECT * FROM " + mBookHeaderName;
                strQuery = strQuery + " WHERE (MesPeriodo=" + mesPeriodo + " AND AnioPeriodo =" + Anio + " AND num_doc > 0) ";
                DataTable dt = SqlHelper.ExecuteDatatable(strQuery, ConnectionString);
                return dt;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public bool UpdateAuxFolNumPolDate(string Mes, int Anio)
        {
            try
            {
                bool result = false;
                string qry = "EXEC sp_INTERFAZ_ContabilidadElectronicaUpdAuxFolios";
                // Year goes first and month second, both as quoted literals. Single quotes in the
                // month are doubled so it stays one literal, and a null month is sent as an empty
                // string.
                qry = qry + " \'" + Anio + "\' , \'" + (Mes ?? String.Empty).Replace("'", "''") + "\'";
                DataTable dt = SqlHelper.ExecuteDatatable(qry, ConnectionString);
                // Success is judged only by the procedure returning at least one row; a null or
                // empty table gives false.
                if (dt != null && dt.Rows.Count > 0)
                {
                    result = true;
                }
                return result;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public DataTable GetSimpleHelpTable4Report(string Mes, int Anio)
        {
            try
            {
                int mesPeriodo;
                // Same month parsing as GetSimpleHelpTable: unparseable input becomes 0.
                int.TryParse(Mes, out mesPeriodo);
                String mBookHeaderName = Functions.GetHeaderTableName(BookName);
                // Columns get display aliases for a report, and year and month are cast to int in
                // the result set.
                String strQuery = "SELECT VersionDocumentoSAT [Version Documento], RFCcontribuyente[RFC Contribuyente], cast(AnioPeriodo as int)[Año],cast(MesPeriodo as int) [Mes],NumUnIdenPol [Folio Poliza],Fecha[Fecha],UUID_CFDI[UUID],CompNalRFC[RFC],CompNalMontoTotal[Monto Total] FROM " + mBookHeaderName;
                strQuery = strQuery + " WHERE (MesPeriodo=" + mesPeriodo + " AND AnioPeriodo =" + Anio + " AND num_doc > 0) ";
                DataTable dt = SqlHelper.ExecuteDatatable(strQuery, ConnectionString);
                return dt;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        #endregion metodos
    }
}
