/*
 * Keeps a log of generated files in the ContaNET_Bitacora book, keyed by TipoArchivo, Anio and
 * Mes. PushBitacora inserts one entry through Functions.InsertinBook. YaFueGenerada and
 * UltimaFechaDeGeneracion read the log for one file type and period, and AlterFieldArchivo widens
 * the Archivo column to nvarchar(MAX). Each of the last three first asks CLS_MAESTRA for the
 * book's header table name and throws when it is empty. After that check, the SQL they run names
 * BookName itself as the table.
 */
using LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer;
using LORVAVEX.PROCNASA;
using LORVAVEX.PROCNASA.DataAccess;
using System;
using System.Collections.Generic;
using System.Text;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer
{
    public class CLS_BitacoraGeneracionDAL
    {
        public static String BookName = "ContaNET_Bitacora";

        public String ConnectionString { get; set; }

        public CLS_BitacoraGeneracionDAL()
        {
            if ((GLOBAL.CONFIG != null) && !string.IsNullOrEmpty(GLOBAL.CONFIG.SystemConnectionString))
            {
                ConnectionString = GLOBAL.CONFIG.SystemConnectionString;
            }
        }

        /// <summary>
        /// Every value is sent as a string tagged with a FieldType. The method returns true
        /// whenever the insert does not throw, whatever InsertinBook returns. A null argument
        /// throws instead of returning false.
        /// </summary>
        public bool PushBitacora(CLS_BitacoraGeneracionInfo BitacoraGeneralInfo)
        {
            if (BitacoraGeneralInfo != null)
            {
                List<CLS_FieldValues> Fields = new List<CLS_FieldValues>();
                Fields.Add(new CLS_FieldValues("Anio", BitacoraGeneralInfo.Anio.ToString(), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUMERICO));
                Fields.Add(new CLS_FieldValues("Archivo", BitacoraGeneralInfo.Archivo.ToString(), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Ninguno));
                Fields.Add(new CLS_FieldValues("Fecha", BitacoraGeneralInfo.Fecha.ToString(), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.DateHour));
                Fields.Add(new CLS_FieldValues("Mes", BitacoraGeneralInfo.Mes.ToString(), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUMERICO));
                // The enum is stored as its numeric value so that it matches the numeric
                // comparisons in YaFueGenerada and UltimaFechaDeGeneracion.
                Fields.Add(new CLS_FieldValues("TipoArchivo", ((int)BitacoraGeneralInfo.TipoArchivo).ToString(), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUMERICO));
                int num = Functions.InsertinBook(BookName, Fields, null);
                return true;
            }
            throw new Exception("No recibi la información de la bitacora que se desea regisrar.");
        }

        /// <summary>
        /// The SQL is an IF EXISTS batch that selects 1 or 0. For example, with TipoArchivo value 2
        /// and Mes 5 it returns true only if some row has TipoArchivo = 2, that Anio, and Mes = 5.
        /// </summary>
        public bool YaFueGenerada(CLS_BitacoraGeneracionInfo.eTipoArchivo TipoArchivo, int Anio, int Mes)
        {
            CLS_MAESTRA cLSMaestra = new CLS_MAESTRA();
            var wTable = cLSMaestra.GetHeaderTableName(BookName);
            if (!string.IsNullOrEmpty(wTable))
            {
                StringBuilder sb = new StringBuilder();
                // TipoArchivo is formatted by its number, not its enum name, so it compares
                // against the numeric TipoArchivo values.
                sb.AppendLine(string.Format("if exists(select num_doc from {0} where {1} = {2} and {3} = {4} and {5} = {6})", BookName, "TipoArchivo", (int)TipoArchivo, "Anio", Anio, "Mes", Mes));
                sb.AppendLine("select 1;");
                sb.AppendLine("else");
                sb.AppendLine("select 0;");

                var a = SqlHelper.ExecuteScalar(sb.ToString(), this.ConnectionString);
                // A null scalar, or any value other than 1, is treated as not generated.
                return a != null && Convert.ToInt32(a) == 1;
            }
            else
            { throw new Exception(string.Format("No fue posible encontrar la tabla de encabezado de book {0}", BookName)); }
        }

        /// <summary>
        /// Returns the latest Fecha logged for the type and period. When no row matches, MAX yields
        /// SQL NULL, which arrives as DBNull.Value and is returned as null.
        /// </summary>
        public DateTime? UltimaFechaDeGeneracion(CLS_BitacoraGeneracionInfo.eTipoArchivo TipoArchivo, int Anio, int Mes)
        {
            CLS_MAESTRA cLSMaestra = new CLS_MAESTRA();
            var wTable = cLSMaestra.GetHeaderTableName(BookName);
            if (!string.IsNullOrEmpty(wTable))
            {
                StringBuilder sb = new StringBuilder();
                // Placeholder {7} is the last argument, "Fecha", so the query is select max(Fecha)
                // and the filter uses the same numeric TipoArchivo as YaFueGenerada.
                sb.AppendLine(string.Format("select max({7}) from {0} where {1} = {2} and {3} = {4} and {5} = {6}", BookName, "TipoArchivo", (int)TipoArchivo, "Anio", Anio, "Mes", Mes, "Fecha"));
                var a = SqlHelper.ExecuteScalar(sb.ToString(), this.ConnectionString);
                return a != null && a != DBNull.Value ? (DateTime?)Convert.ToDateTime(a) : null;
            }
            else
            { throw new Exception(string.Format("No fue posible encontrar la tabla de encabezado de book {0}", BookName)); }
        }

        /// <summary>
        /// Validates if Archivo field is long enough and change it to Max if not.
        /// </summary>
        /// <returns></returns>
        public Boolean AlterFieldArchivo()
        {
            CLS_MAESTRA cLSMaestra = new CLS_MAESTRA();
            var wTable = cLSMaestra.GetHeaderTableName(BookName);
            if (!string.IsNullOrEmpty(wTable))
            {
                StringBuilder sb = new StringBuilder();
                // The columns are looked up in information_schema by table_name equal to BookName.
                // An nvarchar(MAX) column reports a length of -1, which falls outside 1 to 4000,
                // so once the column is widened, later calls alter nothing. The method returns
                // true in both cases.
                sb.AppendLine(string.Format("if exists(select character_maximum_length from information_schema.columns where table_name = '{0}' and column_name = 'Archivo' and character_maximum_length between 1 and 4000) alter table {0} alter column Archivo nvarchar(MAX); ", BookName));
                var a = SqlHelper.ExecuteScalar(sb.ToString(), this.ConnectionString);
                return true;
            }
            else
            { throw new Exception(string.Format("No fue posible encontrar la tabla de encabezado de book {0}", BookName)); }
        }
    }
}
