/*
 * Keeps a log of generated files in the ContaNET_Bitacora book, keyed by file type, year and
 * month. PushBitacora adds one log row through Functions.InsertinBook. YaFueGenerada and
 * UltimaFechaDeGeneracion query that log to tell whether a file was already generated and when it
 * was last generated. AlterFieldArchivo widens the Archivo column. The query methods look up the
 * header table name only to check that it exists, and throw if it is empty. Their SQL names the
 * table by BookName itself.
 */
using LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer;
using System;
using System.Collections.Generic;
using System.Text;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer
{
    public class CLS_BitacoraGeneracionDAL
    {
        /// <summary>
        /// Static, so the same name is shared by every instance and used by every insert and query
        /// here.
        /// </summary>
        public static String BookName = "ContaNET_Bitacora";
        public string ConnectionString { get; set; }
        public CLS_BitacoraGeneracionDAL()
        {
            if (PROCNASA.GLOBAL.CONFIG != null && !String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString))
                ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString;
        }

        public bool PushBitacora(CLS_BitacoraGeneracionInfo BitacoraGeneralInfo)
        {
            if (BitacoraGeneralInfo != null)
            {
                List<CLS_FieldValues> fieldsValues = new List<CLS_FieldValues>();
                // Every value is passed as text with a type tag that tells InsertinBook how to
                // treat it.
                fieldsValues.Add(new CLS_FieldValues("Anio", BitacoraGeneralInfo.Anio.ToString(), ModEnums.FieldType.Numeric));
                fieldsValues.Add(new CLS_FieldValues("Archivo", BitacoraGeneralInfo.Archivo.ToString(), ModEnums.FieldType.String));
                fieldsValues.Add(new CLS_FieldValues("Fecha", BitacoraGeneralInfo.Fecha.ToString(), ModEnums.FieldType.Date));
                fieldsValues.Add(new CLS_FieldValues("Mes", BitacoraGeneralInfo.Mes.ToString(), ModEnums.FieldType.Numeric));
                fieldsValues.Add(new CLS_FieldValues("TipoArchivo", BitacoraGeneralInfo.TipoArchivo.ToString(), ModEnums.FieldType.Numeric));

                // The method returns true whenever the insert call comes back without throwing; a
                // null info object raises an exception instead.
                int InsertResult = Functions.InsertinBook(BookName, fieldsValues, null);
                return true;
            }
            else
                throw new Exception("No recibi la información de la bitacora que se desea regisrar.");
        }

        public bool YaFueGenerada(CLS_BitacoraGeneracionInfo.eTipoArchivo TipoArchivo, int Anio, int Mes)
        {
            CLS_MAESTRA postBook = new CLS_MAESTRA();
            String strTBLHeaderName = postBook.GetHeaderTableName(BookName);
            if (!String.IsNullOrEmpty(strTBLHeaderName))
            {
                StringBuilder query = new StringBuilder();
                // TipoArchivo is cast to int, so the comparison uses the enum's number.
                query.AppendLine(String.Format("if exists(select num_doc from {0} where {1} = {2} and {3} = {4} and {5} = {6})", BookName, "TipoArchivo", (int)TipoArchivo, "Anio", Anio, "Mes", Mes));
                // The T-SQL batch yields a single 1 or 0, so ExecuteScalar reads one value; a null
                // response counts as not generated.
                query.AppendLine("select 1;");
                query.AppendLine("else");
                query.AppendLine("select 0;");
                object response = PROCNASA.DataAccess.SqlHelper.ExecuteScalar(query.ToString(), ConnectionString);
                return response != null && Convert.ToInt32(response) == 1;
            }
            else
                throw new Exception(String.Format("No fue posible encontrar la tabla de encabezado de book {0}", BookName));
        }

        public DateTime? UltimaFechaDeGeneracion(CLS_BitacoraGeneracionInfo.eTipoArchivo TipoArchivo, int Anio, int Mes)
        {
            CLS_MAESTRA postBook = new CLS_MAESTRA();
            String strTBLHeaderName = postBook.GetHeaderTableName(BookName);
            if (!String.IsNullOrEmpty(strTBLHeaderName))
            {
                StringBuilder query = new StringBuilder();
                // Placeholder {7} is Fecha, so this returns the latest Fecha among log rows for
                // that type, year and month. When there are no such rows, MAX gives NULL, which
                // arrives as DBNull.
                query.AppendLine(String.Format("select max({7}) from {0} where {1} = {2} and {3} = {4} and {5} = {6}", BookName, "TipoArchivo", (int)TipoArchivo, "Anio", Anio, "Mes", Mes, "Fecha"));
                object response = PROCNASA.DataAccess.SqlHelper.ExecuteScalar(query.ToString(), ConnectionString);
                // Both null and DBNull map to a null result, meaning never generated.
                if (response != null && response != DBNull.Value)
                    return Convert.ToDateTime(response);
                else
                    return null;
            }
            else
                throw new Exception(String.Format("No fue posible encontrar la tabla de encabezado de book {0}", BookName));
        }

        public bool AlterFieldArchivo()
        {
            CLS_MAESTRA postBook = new CLS_MAESTRA();
            String strTBLHeaderName = postBook.GetHeaderTableName(BookName);
            if (!String.IsNullOrEmpty(strTBLHeaderName))
            {
                StringBuilder query = new StringBuilder();
                // The column is widened to nvarchar(MAX) only when its declared length is between
                // 1 and 4000. A MAX column reports -1 in information_schema, so running this again
                // does nothing.
                query.AppendLine(String.Format("if exists(select character_maximum_length from information_schema.columns where table_name = '{0}' and column_name = 'Archivo' and character_maximum_length between 1 and 4000) alter table {0} alter column Archivo nvarchar(MAX); ", BookName));
                PROCNASA.DataAccess.SqlHelper.ExecuteScalar(query.ToString(), ConnectionString);
                // Returns true whether or not the ALTER ran.
                return true;
            }
            else
                throw new Exception(String.Format("No fue posible encontrar la tabla de encabezado de book {0}", BookName));
        }
    }
}
