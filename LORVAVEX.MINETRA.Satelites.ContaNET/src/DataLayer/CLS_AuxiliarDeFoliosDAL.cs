/*
 * Reads and maintains the ContaNET_AuxFolios book for one month and year. GetSimpleHelpTable
 * returns every column, and GetSimpleHelpTable4Report returns a smaller set of columns under
 * display aliases. Both resolve the header table through Functions.GetHeaderTableName and keep
 * only rows with num_doc > 0. UpdateAuxFolNumPolDate runs a stored procedure for the same period.
 * ConnectionString is null unless GLOBAL.CONFIG supplies a value or a caller sets it.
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
            if ((GLOBAL.CONFIG != null) && !string.IsNullOrEmpty(GLOBAL.CONFIG.SystemConnectionString))
            {
                ConnectionString = GLOBAL.CONFIG.SystemConnectionString;
            }
        }


        public DataTable GetSimpleHelpTable(string Mes, int Anio)
        {
            try
            {
                string tableName = Functions.GetHeaderTableName(BookName);
                string sql = "SELECT * FROM " + tableName;
                sql += " WHERE (MesPeriodo=" + Convert.ToInt32(Mes) + " AND AnioPeriodo =" + Anio + " AND num_doc > 0) ";
                return SqlHelper.ExecuteDatatable(sql, this.ConnectionString);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }




        /// <summary>
        /// Returns true only when the stored procedure returns at least one row. An empty result
        /// set or a null table gives false, and exceptions from the procedure propagate.
        /// </summary>
        public bool UpdateAuxFolNumPolDate(string Mes, int Anio)
        {
            try
            {
                bool result = false;

                string sql = "EXEC sp_INTERFAZ_ContabilidadElectronicaUpdAuxFolios";
                // The year is passed first and the month second, both as quoted literals. Single
                // quotes in Mes are doubled, so "0'1" reaches the procedure as one literal.
                sql += " '" + Anio + "' , '" + (Mes ?? "").Replace("'", "''") + "'";
                DataTable dt = SqlHelper.ExecuteDatatable(sql, ConnectionString);

                if(dt != null  && dt.Rows.Count > 0) {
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
                string tableName = Functions.GetHeaderTableName(BookName);
                // AnioPeriodo and MesPeriodo are cast to int, so the report shows 5 rather than a
                // padded text value such as "05".
                string sql = "SELECT VersionDocumentoSAT [Version Documento], RFCcontribuyente[RFC Contribuyente], cast(AnioPeriodo as int)[Año],cast(MesPeriodo as int) [Mes],NumUnIdenPol [Folio Poliza],Fecha[Fecha],UUID_CFDI[UUID],CompNalRFC[RFC],CompNalMontoTotal[Monto Total] FROM " + tableName;
                sql += " WHERE (MesPeriodo=" + Convert.ToInt32(Mes) + " AND AnioPeriodo =" + Anio + " AND num_doc > 0) ";
                return SqlHelper.ExecuteDatatable(sql, ConnectionString);
            }

            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
