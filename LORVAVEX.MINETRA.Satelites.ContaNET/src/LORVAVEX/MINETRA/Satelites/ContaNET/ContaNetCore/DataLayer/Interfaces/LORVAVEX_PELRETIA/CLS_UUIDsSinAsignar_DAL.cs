/*
 * Reads, inserts and updates records of the book named by BookName, and fetches one raw row by
 * UUID from the table that Functions.GetHeaderTableName resolves for "gMaestraSAT".
 * GetEntityObject, Insert and Update each first resolve the book's physical table through
 * CLS_MAESTRA. When that name is null or empty they do nothing and return null or 0.
 * GetEntityObject(int) selects by NUM_DOC and hands the first row to the private row mapper.
 * Insert and Update build the same ordered list of fifteen CLS_FieldValues and pass it, with
 * BookName, to Functions.InsertinBook or UpdateinBook.
 */
using System;
using System.Collections.Generic;
using System.Data;
using LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.EntityLayer.Interfaces.LORVAVEX_PELRETIA;
using LORVAVEX.PROCNASA.DataAccess;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using static LORVAVEX.PROCNASA.GLOBAL;
using LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer.Interfaces.LORVAVEX_PELRETIA {
    public class CLS_UUIDsSinAsignar_DAL {
        /// <summary>
        /// Key used both to resolve the header table and by InsertinBook/UpdateinBook, so changing
        /// it points all three book methods at another book.
        /// </summary>
        public const string BookName = "ContanetAMR_UUIDsSob";

        public string ConnectionString { get; set; }
        /// <summary>
        /// Overwritten by each call to GetEntityObject(int), Insert and Update;
        /// GetEntityObjectByUUIDInAuditaNET declares its own local of the same name and leaves this
        /// field untouched.
        /// </summary>
        string HeaderTableName = string.Empty;

        /// <summary>
        /// The global connection string is copied only when non-empty; otherwise ConnectionString
        /// stays null until the caller sets it, which must happen before any method runs.
        /// </summary>
        public CLS_UUIDsSinAsignar_DAL() {
            if (!string.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString))
                ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString;
        }

        public CLS_UUIDsSinAsignar_Info GetEntityObject(int Id) {
            CLS_MAESTRA MaestraLogic = new CLS_MAESTRA { ConnectionString = ConnectionString };
            HeaderTableName = MaestraLogic.GetHeaderTableName(BookName);
            if (!string.IsNullOrEmpty(HeaderTableName)) {
                // Id is an int, so it is interpolated as a number; if several rows share the
                // NUM_DOC, only the first returned row is mapped.
                var dt = SqlHelper.ExecuteDatatable($"SELECT * FROM {HeaderTableName} WHERE NUM_DOC = {Id};", ConnectionString);
                if (dt != null && dt.Rows.Count > 0) {
                    return GetEntityObject(dt.Rows[0]);
                }
            }
            return null;
        }
        /// <summary>
        /// Every listed column must exist in the row's table or the indexer throws; a DBNull column
        /// leaves that property at its default. The single string given to ArgumentNullException
        /// becomes its parameter name, not its message.
        /// </summary>
        CLS_UUIDsSinAsignar_Info GetEntityObject(DataRow row) {
            if (row != null) {
                CLS_UUIDsSinAsignar_Info UUIDsSinAsignar = new CLS_UUIDsSinAsignar_Info();
                // NUM_DOC maps to Id, the same value Update later passes as the record key.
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
            throw new ArgumentNullException("El Valor del registro especificado está vacio.");
        }
        public int Insert(CLS_UUIDsSinAsignar_Info UUIDsSinAsignar) {
            try {
                if (UUIDsSinAsignar != null) {
                    List<CLS_FieldValues> HeadFields = new List<CLS_FieldValues>();
                    // Numeric and date values go through ToString() with the current culture, so a
                    // total of 1234.5 is sent as "1234,5" where the decimal separator is a comma.
                    // Text values are passed as they are, including null.
                    HeadFields.Add(new CLS_FieldValues("AnioPeriodo", UUIDsSinAsignar.AnioPeriodo.ToString().Trim(), ModEnums.FieldType.Numeric));
                    HeadFields.Add(new CLS_FieldValues("MesPeriodo", UUIDsSinAsignar.MesPeriodo, ModEnums.FieldType.Text));
                    HeadFields.Add(new CLS_FieldValues("NumUnIdenPol", UUIDsSinAsignar.NumUnIdenPol, ModEnums.FieldType.Text));
                    HeadFields.Add(new CLS_FieldValues("NumUnIdenParti", UUIDsSinAsignar.NumUnIdenParti, ModEnums.FieldType.Text));
                    HeadFields.Add(new CLS_FieldValues("AnioPoliza", UUIDsSinAsignar.AnioPoliza.ToString().Trim(), ModEnums.FieldType.Numeric));
                    HeadFields.Add(new CLS_FieldValues("MesPoliza", UUIDsSinAsignar.MesPoliza, ModEnums.FieldType.Text));
                    HeadFields.Add(new CLS_FieldValues("Fecha", UUIDsSinAsignar.Fecha.ToString().Trim(), ModEnums.FieldType.Date));
                    HeadFields.Add(new CLS_FieldValues("UUID_CFDI", UUIDsSinAsignar.UUID_CFDI, ModEnums.FieldType.Text));
                    HeadFields.Add(new CLS_FieldValues("CompNalRFC", UUIDsSinAsignar.CompNalRFC, ModEnums.FieldType.Text));
                    HeadFields.Add(new CLS_FieldValues("CompNalMontoTot", UUIDsSinAsignar.CompNalMontoTot.ToString().Trim(), ModEnums.FieldType.Numeric));
                    HeadFields.Add(new CLS_FieldValues("Serie", UUIDsSinAsignar.Serie, ModEnums.FieldType.Text));
                    HeadFields.Add(new CLS_FieldValues("Folio", UUIDsSinAsignar.Folio, ModEnums.FieldType.Text));
                    HeadFields.Add(new CLS_FieldValues("OrigenDoc", UUIDsSinAsignar.OrigenDoc, ModEnums.FieldType.Text));
                    HeadFields.Add(new CLS_FieldValues("TipoDoc", UUIDsSinAsignar.TipoDoc, ModEnums.FieldType.Text));
                    HeadFields.Add(new CLS_FieldValues("OrigenInfo", UUIDsSinAsignar.OrigenInfo, ModEnums.FieldType.Text));

                    // The resolved table name is only tested for existence here; InsertinBook
                    // receives BookName, not the table name.
                    CLS_MAESTRA MaestraLogic = new CLS_MAESTRA { ConnectionString = ConnectionString };
                    HeaderTableName = MaestraLogic.GetHeaderTableName(BookName);
                    if (!string.IsNullOrEmpty(HeaderTableName))
                        return Functions.InsertinBook(BookName, HeadFields, null, ConnectionString);
                }
            }
            catch (Exception ex) {
                // Callers receive a plain Exception carrying only the original message; the
                // original exception type is not kept.
                throw new Exception(ex.Message);
            }
            return 0;
            
        }

        public DataRow GetEntityObjectByUUIDInAuditaNET(string UUID)
        {
            try
            {
                // Unlike the other methods, this lookup goes through Functions rather than
                // CLS_MAESTRA and does not check the name for empty before building the query.
                string HeaderTableName = Functions.GetHeaderTableName("gMaestraSAT");
                // Doubling each single quote keeps the value inside the SQL literal, so O'x
                // becomes O''x. A null UUID interpolates as an empty string, so the query compares
                // UUIDSAT with ''.
                string SafeUUID = UUID?.Replace("'", "''");
                // TOP 1 with NUM_DOC > 0 returns at most one row whose NUM_DOC is positive; the
                // row is returned unmapped, so callers read its columns directly.
                DataTable dt = SqlHelper.ExecuteDatatable($"SELECT TOP 1 * FROM {HeaderTableName} WHERE (UUIDSAT = '{SafeUUID}') AND (NUM_DOC > 0)", ConnectionString);
                if (dt is null || dt.Rows.Count <= 0)
                    return null;
                return dt.Rows[0];
            }
            catch (Exception ex)
            {
                // Rethrowing with throw ex keeps the exception object but restarts its stack trace
                // at this line.
                throw ex;
            }
        }

        /// <summary>
        /// Builds the same fifteen fields in the same order as Insert, so a column added to one
        /// should be added to the other.
        /// </summary>
        public int Update(CLS_UUIDsSinAsignar_Info UUIDsSinAsignar) {
            try {
                if (UUIDsSinAsignar != null) {
                    List<CLS_FieldValues> HeadFields = new List<CLS_FieldValues>();
                    HeadFields.Add(new CLS_FieldValues("AnioPeriodo", UUIDsSinAsignar.AnioPeriodo.ToString().Trim(), ModEnums.FieldType.Numeric));
                    HeadFields.Add(new CLS_FieldValues("MesPeriodo", UUIDsSinAsignar.MesPeriodo, ModEnums.FieldType.Text));
                    HeadFields.Add(new CLS_FieldValues("NumUnIdenPol", UUIDsSinAsignar.NumUnIdenPol, ModEnums.FieldType.Text));
                    HeadFields.Add(new CLS_FieldValues("NumUnIdenParti", UUIDsSinAsignar.NumUnIdenParti, ModEnums.FieldType.Text));
                    HeadFields.Add(new CLS_FieldValues("AnioPoliza", UUIDsSinAsignar.AnioPoliza.ToString().Trim(), ModEnums.FieldType.Numeric));
                    HeadFields.Add(new CLS_FieldValues("MesPoliza", UUIDsSinAsignar.MesPoliza, ModEnums.FieldType.Text));
                    HeadFields.Add(new CLS_FieldValues("Fecha", UUIDsSinAsignar.Fecha.ToString().Trim(), ModEnums.FieldType.Date));
                    HeadFields.Add(new CLS_FieldValues("UUID_CFDI", UUIDsSinAsignar.UUID_CFDI, ModEnums.FieldType.Text));
                    HeadFields.Add(new CLS_FieldValues("CompNalRFC", UUIDsSinAsignar.CompNalRFC, ModEnums.FieldType.Text));
                    HeadFields.Add(new CLS_FieldValues("CompNalMontoTot", UUIDsSinAsignar.CompNalMontoTot.ToString().Trim(), ModEnums.FieldType.Numeric));
                    HeadFields.Add(new CLS_FieldValues("Serie", UUIDsSinAsignar.Serie, ModEnums.FieldType.Text));
                    HeadFields.Add(new CLS_FieldValues("Folio", UUIDsSinAsignar.Folio, ModEnums.FieldType.Text));
                    HeadFields.Add(new CLS_FieldValues("OrigenDoc", UUIDsSinAsignar.OrigenDoc, ModEnums.FieldType.Text));
                    HeadFields.Add(new CLS_FieldValues("TipoDoc", UUIDsSinAsignar.TipoDoc, ModEnums.FieldType.Text));
                    HeadFields.Add(new CLS_FieldValues("OrigenInfo", UUIDsSinAsignar.OrigenInfo, ModEnums.FieldType.Text));

                    CLS_MAESTRA MaestraLogic = new CLS_MAESTRA { ConnectionString = ConnectionString };
                    HeaderTableName = MaestraLogic.GetHeaderTableName(BookName);
                    if (!string.IsNullOrEmpty(HeaderTableName))
                        return Functions.UpdateinBook(BookName, HeadFields, null, UUIDsSinAsignar.Id, ConnectionString);
                }
            }
            catch (Exception ex) {
                // As in Insert, the caught exception is replaced by a new Exception holding only
                // its message.
                throw new Exception(ex.Message);
            }
            // Reached when the argument is null or the header table name is empty.
            return 0;
            
        }

    }
}
