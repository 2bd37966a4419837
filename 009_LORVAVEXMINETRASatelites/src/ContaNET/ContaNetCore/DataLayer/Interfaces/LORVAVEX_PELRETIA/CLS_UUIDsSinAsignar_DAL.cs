/*
 * Maps rows of a bookkeeping table to CLS_UUIDsSinAsignar_Info objects and back. Each read or
 * write first resolves the physical table behind the book name "ContanetAMR_UUIDsSob" through
 * CLS_MAESTRA and stores it in the shared HeaderTableName field. When that lookup returns null or
 * empty, the method does nothing and returns null or 0. Reads run raw SQL through
 * SqlHelper.ExecuteDatatable and convert the first row with the private GetEntityObject(DataRow).
 * Writes build one list of fifteen CLS_FieldValues and hand it to Functions.InsertinBook or
 * UpdateinBook. A separate lookup searches the "gMaestraSAT" book by UUID and returns the raw row.
 */
using System;
using System.Collections.Generic;
using System.Data;
using LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums;
using LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.EntityLayer.Interfaces.LORVAVEX_PELRETIA;
using LORVAVEX.PROCNASA.DataAccess;
using static LORVAVEX.PROCNASA.GLOBAL;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.DataLayer.Interfaces.LORVAVEX_PELRETIA
{
    public class CLS_UUIDsSinAsignar_DAL
    {
        /// <summary>
        /// This book key is passed both to GetHeaderTableName and to InsertinBook/UpdateinBook, so
        /// changing it moves every method in this class to a different table at once.
        /// </summary>
        public const string BookName = "ContanetAMR_UUIDsSob";

        /// <summary>
        /// La cadena de conexión SQL utilizada para acceder a la base de datos
        /// </summary>
        public string ConnectionString { get; set; }
        /// <summary>
        /// El nombre de la tabla en la que está guardada la información
        /// </summary>
        string HeaderTableName = string.Empty;

        /// <summary>
        /// Constructor de la clase.
        /// </summary>
        public CLS_UUIDsSinAsignar_DAL()
        {
            // The connection string is copied only when the configured value is non-empty.
            // Otherwise ConnectionString stays null until the caller assigns it, and it must be
            // set before any query runs.
            if (!string.IsNullOrEmpty(CONFIG.SystemConnectionString))
                ConnectionString = CONFIG.SystemConnectionString;
        }

        /// <summary>
        /// Devuelve un objeto de tipo UUIDsSinAsignar
        /// </summary>
        /// <param name="Id">El identificador único del objeto.</param>
        /// <returns></returns>
        public CLS_UUIDsSinAsignar_Info GetEntityObject(int Id)
        {
            // Each call creates a new CLS_MAESTRA and looks the table name up again.
            // HeaderTableName is overwritten every time, so it always reflects the most recent
            // lookup made by this instance.
            CLS_MAESTRA MaestraDataAccess = new CLS_MAESTRA() { ConnectionString = ConnectionString };
            HeaderTableName = MaestraDataAccess.GetHeaderTableName(BookName);

            if (!string.IsNullOrEmpty(HeaderTableName))
            {
                // The table name is inserted as returned, and Id is formatted as an integer. For
                // example, Id 42 gives "SELECT * FROM <table> WHERE NUM_DOC = 42;".
                string query = string.Format("SELECT * FROM {0} WHERE NUM_DOC = {1};",
                    HeaderTableName, Id);
                DataTable _data = SqlHelper.ExecuteDatatable(query, ConnectionString);
                // Only the first matching row is converted. A null table or zero rows falls
                // through to the final return null.
                if (_data != null && _data.Rows.Count > 0)
                    return GetEntityObject(_data.Rows[0]);
            }
            return null;
        }

        /// <summary>
        /// Devuelve el contenido de la fila en un objeto UUIDsSinAsignar
        /// </summary>
        /// <param name="row">La fila a devolver</param>
        /// <returns></returns>
        private CLS_UUIDsSinAsignar_Info GetEntityObject(DataRow row)
        {
            // The public overload checks for rows before calling this method, so the throw branch
            // is reached only if a null row is passed in some other way.
            if (row != null)
            {
                CLS_UUIDsSinAsignar_Info UUIDsSinAsignar = new CLS_UUIDsSinAsignar_Info();

                // Each column is tested against DBNull, and a database null leaves the property at
                // its default. Every named column must exist in the result, because the DataRow
                // indexer throws for an unknown column name.
                if (row["NUM_DOC"] != DBNull.Value)
                    UUIDsSinAsignar.Id = Convert.ToInt32(row["NUM_DOC"]);
                if (row["AnioPeriodo"] != DBNull.Value)
                    UUIDsSinAsignar.AnioPeriodo = Convert.ToDouble(row["AnioPeriodo"]);
                if (row["MesPeriodo"] != DBNull.Value)
                    UUIDsSinAsignar.MesPeriodo = row["MesPeriodo"].ToString();
                if (row["NumUnIdenPol"] != DBNull.Value)
                    UUIDsSinAsignar.NumUnIdenPol = row["NumUnIdenPol"].ToString();
                if (row["NumUnIdenParti"] != DBNull.Value)
                    UUIDsSinAsignar.NumUnIdenParti = row["NumUnIdenParti"].ToString();
                if (row["AnioPoliza"] != DBNull.Value)
                    UUIDsSinAsignar.AnioPoliza = Convert.ToDouble(row["AnioPoliza"]);
                if (row["MesPoliza"] != DBNull.Value)
                    UUIDsSinAsignar.MesPoliza = row["MesPoliza"].ToString();
                if (row["Fecha"] != DBNull.Value)
                    UUIDsSinAsignar.Fecha = Convert.ToDateTime(row["Fecha"]);
                if (row["UUID_CFDI"] != DBNull.Value)
                    UUIDsSinAsignar.UUID_CFDI = row["UUID_CFDI"].ToString();
                if (row["CompNalRFC"] != DBNull.Value)
                    UUIDsSinAsignar.CompNalRFC = row["CompNalRFC"].ToString();
                if (row["CompNalMontoTot"] != DBNull.Value)
                    UUIDsSinAsignar.CompNalMontoTot = Convert.ToDouble(row["CompNalMontoTot"]);
                if (row["Serie"] != DBNull.Value)
                    UUIDsSinAsignar.Serie = row["Serie"].ToString();
                if (row["Folio"] != DBNull.Value)
                    UUIDsSinAsignar.Folio = row["Folio"].ToString();
                if (row["OrigenDoc"] != DBNull.Value)
                    UUIDsSinAsignar.OrigenDoc = row["OrigenDoc"].ToString();
                if (row["TipoDoc"] != DBNull.Value)
                    UUIDsSinAsignar.TipoDoc = row["TipoDoc"].ToString();
                if (row["OrigenInfo"] != DBNull.Value)
                    UUIDsSinAsignar.OrigenInfo = row["OrigenInfo"].ToString();

                return UUIDsSinAsignar;
            }
            else
            {
                throw new ArgumentNullException("El Valor del registro especificado está vacio.");
            }
        }

        /// <summary>
        /// Inserta un objeto de tipo UUIDsSinAsignar en la base de datos y devuelve su identificador único
        /// </summary>
        /// <param name="UUIDsSinAsignar">El objeto UUIDsSinAsignar que se va a insertar</param>
        /// <returns></returns>
        public int Insert(CLS_UUIDsSinAsignar_Info UUIDsSinAsignar)
        {
            try
            {
                if (UUIDsSinAsignar != null)
                {
                    // NUM_DOC is not in this list, and column names and types must match the
                    // book's table. Numeric values and the date are turned into text with
                    // ToString(), which uses the current culture's formatting.
                    List<CLS_FieldValues> _fields = new List<CLS_FieldValues>();
                    _fields.Add(new CLS_FieldValues("AnioPeriodo", UUIDsSinAsignar.AnioPeriodo.ToString().Trim(), FieldType.ftNumeric));
                    _fields.Add(new CLS_FieldValues("MesPeriodo", UUIDsSinAsignar.MesPeriodo, FieldType.ftAlpha));
                    _fields.Add(new CLS_FieldValues("NumUnIdenPol", UUIDsSinAsignar.NumUnIdenPol, FieldType.ftAlpha));
                    _fields.Add(new CLS_FieldValues("NumUnIdenParti", UUIDsSinAsignar.NumUnIdenParti, FieldType.ftAlpha));
                    _fields.Add(new CLS_FieldValues("AnioPoliza", UUIDsSinAsignar.AnioPoliza.ToString().Trim(), FieldType.ftNumeric));
                    _fields.Add(new CLS_FieldValues("MesPoliza", UUIDsSinAsignar.MesPoliza, FieldType.ftAlpha));
                    _fields.Add(new CLS_FieldValues("Fecha", UUIDsSinAsignar.Fecha.ToString().Trim(), FieldType.ftDate));
                    _fields.Add(new CLS_FieldValues("UUID_CFDI", UUIDsSinAsignar.UUID_CFDI, FieldType.ftAlpha));
                    _fields.Add(new CLS_FieldValues("CompNalRFC", UUIDsSinAsignar.CompNalRFC, FieldType.ftAlpha));
                    _fields.Add(new CLS_FieldValues("CompNalMontoTot", UUIDsSinAsignar.CompNalMontoTot.ToString().Trim(), FieldType.ftNumeric));
                    _fields.Add(new CLS_FieldValues("Serie", UUIDsSinAsignar.Serie, FieldType.ftAlpha));
                    _fields.Add(new CLS_FieldValues("Folio", UUIDsSinAsignar.Folio, FieldType.ftAlpha));
                    _fields.Add(new CLS_FieldValues("OrigenDoc", UUIDsSinAsignar.OrigenDoc, FieldType.ftAlpha));
                    _fields.Add(new CLS_FieldValues("TipoDoc", UUIDsSinAsignar.TipoDoc, FieldType.ftAlpha));
                    _fields.Add(new CLS_FieldValues("OrigenInfo", UUIDsSinAsignar.OrigenInfo, FieldType.ftAlpha));
                    // The table lookup comes after the field list is built and serves only as an
                    // existence check. InsertinBook receives BookName, not the resolved table
                    // name.
                    CLS_MAESTRA MaestraDataAccess = new CLS_MAESTRA() { ConnectionString = ConnectionString };
                    HeaderTableName = MaestraDataAccess.GetHeaderTableName(BookName);
                    if (!string.IsNullOrEmpty(HeaderTableName))
                    {
                        // The return value of InsertinBook is passed straight back to the caller
                        // as this method's result.
                        return Functions.InsertinBook(BookName, _fields, null, ConnectionString);
                    }
                }
            }
            catch (Exception ex)
            {
                // Callers receive a plain Exception that carries only the original message. The
                // original exception type and inner exception are not kept.
                throw new Exception(ex.Message);
            }
            // A return of 0 means either that the argument was null or that no table name was
            // found for the book. No database write happened in either case.
            return 0;
        }

        /// <summary>
        /// Se actualiza un registro de tipo UUIDsSinAsignar en la base de datos de acuerdo al identiticador único
        /// </summary>
        /// <param name="UUIDsSinAsignar">El objeto UUIDsSinAsignar que se actualiza</param>
        /// <returns></returns>
        public int Update(CLS_UUIDsSinAsignar_Info UUIDsSinAsignar)
        {
            try
            {
                if (UUIDsSinAsignar != null)
                {
                    List<CLS_FieldValues> _fields = new List<CLS_FieldValues>();
                    // All fifteen columns are sent on every update. Any property left unset on the
                    // object overwrites the stored value with its default, for example an empty
                    // Serie or 0 for CompNalMontoTot.
                    _fields.Add(new CLS_FieldValues("AnioPeriodo", UUIDsSinAsignar.AnioPeriodo.ToString().Trim(), FieldType.ftNumeric));
                    _fields.Add(new CLS_FieldValues("MesPeriodo", UUIDsSinAsignar.MesPeriodo, FieldType.ftAlpha));
                    _fields.Add(new CLS_FieldValues("NumUnIdenPol", UUIDsSinAsignar.NumUnIdenPol, FieldType.ftAlpha));
                    _fields.Add(new CLS_FieldValues("NumUnIdenParti", UUIDsSinAsignar.NumUnIdenParti, FieldType.ftAlpha));
                    _fields.Add(new CLS_FieldValues("AnioPoliza", UUIDsSinAsignar.AnioPoliza.ToString().Trim(), FieldType.ftNumeric));
                    _fields.Add(new CLS_FieldValues("MesPoliza", UUIDsSinAsignar.MesPoliza, FieldType.ftAlpha));
                    _fields.Add(new CLS_FieldValues("Fecha", UUIDsSinAsignar.Fecha.ToString().Trim(), FieldType.ftDate));
                    _fields.Add(new CLS_FieldValues("UUID_CFDI", UUIDsSinAsignar.UUID_CFDI, FieldType.ftAlpha));
                    _fields.Add(new CLS_FieldValues("CompNalRFC", UUIDsSinAsignar.CompNalRFC, FieldType.ftAlpha));
                    _fields.Add(new CLS_FieldValues("CompNalMontoTot", UUIDsSinAsignar.CompNalMontoTot.ToString().Trim(), FieldType.ftNumeric));
                    _fields.Add(new CLS_FieldValues("Serie", UUIDsSinAsignar.Serie, FieldType.ftAlpha));
                    _fields.Add(new CLS_FieldValues("Folio", UUIDsSinAsignar.Folio, FieldType.ftAlpha));
                    _fields.Add(new CLS_FieldValues("OrigenDoc", UUIDsSinAsignar.OrigenDoc, FieldType.ftAlpha));
                    _fields.Add(new CLS_FieldValues("TipoDoc", UUIDsSinAsignar.TipoDoc, FieldType.ftAlpha));
                    _fields.Add(new CLS_FieldValues("OrigenInfo", UUIDsSinAsignar.OrigenInfo, FieldType.ftAlpha));
                    CLS_MAESTRA MaestraDataAccess = new CLS_MAESTRA() { ConnectionString = ConnectionString };
                    HeaderTableName = MaestraDataAccess.GetHeaderTableName(BookName);
                    if (!string.IsNullOrEmpty(HeaderTableName))
                    {
                        // The row to update is chosen by UUIDsSinAsignar.Id, which GetEntityObject
                        // fills from NUM_DOC. An object with Id 0 targets whatever row the book
                        // identifies by 0.
                        return Functions.UpdateinBook(BookName, _fields, null, UUIDsSinAsignar.Id, ConnectionString);
                    }
                }
            }
            catch (Exception ex)
            {
                // As in Insert, the rethrown exception keeps only the message text of the
                // original.
                throw new Exception(ex.Message);
            }
            // A return of 0 means no update was attempted, because the argument was null or no
            // table name was found.
            return 0;

        }

        /// <summary>
        /// Devuelve un objeto DataRow de AuditaNET
        /// </summary>
        /// <param name="UUID"></param>
        /// <returns></returns>
        public DataRow GetEntityObjectByUUIDInAuditaNET(string UUID)
        {
            try
            {
                // This method resolves its table through Functions.GetHeaderTableName instead of
                // CLS_MAESTRA, and it leaves the shared HeaderTableName field untouched.
                string _headernamereceipts = Functions.GetHeaderTableName("gMaestraSAT");
                // Single quotes in the UUID are doubled before formatting, so O'X becomes 'O''X',
                // and a null UUID becomes an empty string. TOP 1 without an ORDER BY means that,
                // when several rows with NUM_DOC above zero match, which one comes back is not
                // fixed.
                string _query = string.Format("SELECT TOP 1 * FROM {0} WHERE (UUIDSAT = '{1}') AND (NUM_DOC > 0)",
                    _headernamereceipts, (UUID ?? string.Empty).Replace("'", "''"));
                DataTable _result = SqlHelper.ExecuteDatatable(_query, ConnectionString);
                // The caller receives the raw DataRow, not a mapped entity. A null return means
                // either no match or a null result table.
                if (_result != null && _result.Rows.Count > 0)
                    return _result.Rows[0];
                else
                    return null;
            }
            catch (Exception ex)
            {
                // Rethrowing with "throw ex" keeps the exception's type and message, but its stack
                // trace restarts at this line.
                throw ex;
            }
        }

    }
}
