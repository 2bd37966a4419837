/*
 * Keeps the records of one eBook book whose header table is looked up from BookName. Each record
 * ties a CFDI UUID to a fiscal period (MesPeriodo/AnioPeriodo) and, once assigned, to
 * NumUnIdenPol, NumUnIdenParti and a póliza period (MesPoliza/AnioPoliza). Entity reads and Save
 * go through the data-layer object. The query, assign, unassign and delete methods build SQL text
 * against the header table and run it through SqlHelper on CONFIG.SystemConnectionString.
 * OrigenInfo values such as 'CopiaUUID', 'AsignacionMultiple', 'Pelretia' or text starting with
 * 'Actualizacion' decide which rows each query touches, and every SELECT built here requires
 * NUM_DOC > 0. The remaining methods check that books exist, call reporting stored procedures and
 * describe the book's template fields.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using CoreInfo = LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer.Interfaces.LORVAVEX_PELRETIA;
using CoreData = LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer.Interfaces.LORVAVEX_PELRETIA;
using CoreFoundation = LORVAVEX.MINETRA.CoreFoundation;
using CoreFoundationEntities = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects;
using CoreFoundationBAL = LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer;
using CoreFoundationBOOKBAL = LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer;
using static LORVAVEX.PROCNASA.GLOBAL;
using LORVAVEX.PROCNASA.DataAccess;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer.Interfaces.LORVAVEX_PELRETIA
{
    public class CLS_UUIDsSinAsignar_BAL
    {
        /// <summary>
        /// The header-table lookup, the book-existence check and GetBookStructure all key on this
        /// name, so changing it points every query at a different table.
        /// </summary>
        public const string BookName = "ContanetAMR_UUIDsSob";
        #region Campos
        /// <summary>
        /// Serves GetEntityObject, Save, the entity read in DesAsignarFolioPoliza and the AuditaNET
        /// lookup, and it is the only member the ConnectionString property reaches.
        /// </summary>
        CoreData.CLS_UUIDsSinAsignar_DAL UUIDsSinAsignar_DAL = new CoreData.CLS_UUIDsSinAsignar_DAL();
        /// <summary>
        /// Stamped as the version of the template built in GetBookStructure.
        /// </summary>
        string TemplateVersion = "1.0.0.0";

        #endregion

        #region Propiedades


        /// <summary>
        /// Forwards to the data-layer object only; the SQL-building methods below run on
        /// CONFIG.SystemConnectionString, so setting this value does not change where they read or
        /// write.
        /// </summary>
        public String ConnectionString
        {
            get { return UUIDsSinAsignar_DAL.ConnectionString; }
            set { UUIDsSinAsignar_DAL.ConnectionString = value; }
        } 
        #endregion

        /// <summary>
        /// Returns null both when the data layer finds nothing and when it hands back an object
        /// whose Id is zero or negative, so callers need only one null check.
        /// </summary>
        public CoreInfo.CLS_UUIDsSinAsignar_Info GetEntityObject(Int32 Id)
        {
            try
            {
                CoreInfo.CLS_UUIDsSinAsignar_Info info = UUIDsSinAsignar_DAL.GetEntityObject(Id);
                if ((!(info == null)) && info.Id > 0)
                    return info;
                else
                    return null;
            }
            catch (System.Exception exc)
            {
                // Throws a new Exception that carries only the original message; the inner
                // exception and its type are not attached.
                throw new System.Exception(exc.Message);
            }
        }

        #region Methods.

        /// <summary>
        /// Id 0 means a new record and goes to Insert; any other Id, negative ones included, goes
        /// to Update. A null argument returns 0 without touching the database, and otherwise the
        /// result is whatever the data layer's Insert or Update returns.
        /// </summary>
        public Int32 Save(CoreInfo.CLS_UUIDsSinAsignar_Info UUIDsSinAsignar_Info)
        {
            try
            {
                if (UUIDsSinAsignar_Info != null)
                {
                    if (UUIDsSinAsignar_Info.Id == 0)
                    {
                        return UUIDsSinAsignar_DAL.Insert(UUIDsSinAsignar_Info);
                    }
                    else
                    {
                        return UUIDsSinAsignar_DAL.Update(UUIDsSinAsignar_Info);
                    }
                }
                else
                    return 0;
            }
            catch (Exception exc)
            {
                throw new Exception(exc.Message);
            }
        }

        /// <summary>
        /// Lists rows of a fiscal period and leaves out copies ('CopiaUUID'), multiple-assignment
        /// rows ('AsignacionMultiple') and any row whose OrigenInfo starts with the 13 characters
        /// 'Actualizacion'. ISNULL turns a missing OrigenInfo into '', so rows with no origin are
        /// kept. AnioPoliza and MesPoliza are cast to nvarchar and come back as text.
        /// </summary>
        public DataTable GetSimpleHelpTableUUIDSA(string Mes, int Anio)
        {
            try
            {
                // GetHeaderTableName resolves BookName to the book's header table, whose name is
                // then concatenated into the SQL as it is.
                string table = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName);
                string sqlSelect = @"SELECT NUM_DOC,USUARIO,MesPeriodo,NumUnIdenPol,UUID_CFDI,CompNalRFC,Fecha,AnioPeriodo,CompNalMontoTot,Serie,Folio,OrigenDoc,TipoDoc,OrigenInfo,NumUnIdenParti,Cast(AnioPoliza as nvarchar(400)) as AnioPoliza,Cast(MesPoliza as nvarchar(400)) as MesPoliza FROM " + table;
                // Mes goes through SqlNumber, so '03' becomes 3. A non-numeric month becomes NULL,
                // and MESPERIODO=NULL matches no row under standard SQL null comparison, which
                // gives an empty table.
                sqlSelect += @" WHERE (MESPERIODO=" + SqlNumber(Mes) + @" AND ANIOPERIODO =" + Anio.ToString() + @" AND isnull(OrigenInfo,'') != 'CopiaUUID' and SUBSTRING(isnull([OrigenInfo],''),1,13) != 'Actualizacion' AND isnull(OrigenInfo,'') != 'AsignacionMultiple' AND num_doc > 0) ";
                DataTable dtable = SqlHelper.ExecuteDatatable(sqlSelect, CONFIG.SystemConnectionString);
                return dtable;
            }
            catch (System.Exception exc)
            {
                throw exc;
            }
        }
        /// <summary>
        /// Filters on the póliza period rather than the fiscal period and keeps only rows with a
        /// non-empty NumUnIdenPol, that is, rows already assigned. No OrigenInfo filter applies
        /// here, so copies and multiple assignments are included.
        /// </summary>
        public DataTable GetSimpleHelpTableUUIDAsig(string Mes, int Anio)
        {
            try
            {
                string table = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName);
                string sqlSelect = @"SELECT * FROM " + table;
                sqlSelect += @" WHERE (MESPOLIZA=" + SqlNumber(Mes) + @" AND  ANIOPOLIZA =" + Anio.ToString() + @" AND ISNULL(NumUnIdenPol,'')<>'' AND num_doc > 0) ";
                DataTable result = SqlHelper.ExecuteDatatable(sqlSelect, CONFIG.SystemConnectionString);
                return result;
            }
            catch (Exception exc)
            {
                throw exc;
            }
        }

        /// <summary>
        /// Narrower than GetSimpleHelpTableUUIDAsig: it returns only 'AsignacionMultiple' rows of
        /// the póliza period that carry both NumUnIdenPol and NumUnIdenParti.
        /// </summary>
        public DataTable GetTableUUIDAsigManualMultp(string Mes, int Anio)
        {
            try
            {
                string table = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName);
                string sqlSelect = @"SELECT * FROM " + table;
                sqlSelect += @" WHERE (MESPOLIZA=" + SqlNumber(Mes) + @" AND  ANIOPOLIZA =" + Anio.ToString() + @" AND isnull(OrigenInfo,'') = 'AsignacionMultiple' AND ISNULL(NumUnIdenPol,'')<>'' AND ISNULL(NumUnIdenParti,'')<>'' AND num_doc > 0) ";
                DataTable result = SqlHelper.ExecuteDatatable(sqlSelect, CONFIG.SystemConnectionString);
                return result;
            }
            catch (Exception exc)
            {
                throw exc;
            }
        }
        /// <summary>
        /// The period filter is added only when both anio and mes are positive; with either left at
        /// 0, the check covers every period. Returns false without querying when the table name is
        /// empty. A call that passes only a UUID binds to the one-parameter overload below, because
        /// C# prefers the candidate that needs no default arguments.
        /// </summary>
        public bool ExistsComprobanteById(string UUID, int anio=0, int mes = 0)
        {
            try
            {
                string sqlWhere = string.Empty;
                string tableEx = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName);
                
                if (!string.IsNullOrEmpty(tableEx))
                {
                    if (anio > 0 && mes > 0)
                        sqlWhere = string.Format("AND MESPERIODO={0} AND ANIOPERIODO={1}", mes, anio );


                    // Selecting TOP 1 NUM_DOC is enough because only the presence of a row
                    // matters.
                    DataTable dtable = SqlHelper.ExecuteDatatable(
                        string.Format("SELECT TOP 1 NUM_DOC FROM {0} WHERE (UUID_CFDI = '{1}') " + sqlWhere + " AND (NUM_DOC > 0)",
                            tableEx,
                            SqlText(UUID)), CONFIG.SystemConnectionString);
                    if (dtable != null && dtable.Rows.Count > 0)
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
            }
            catch (System.Exception exc)
            {
                throw exc;
            }
            // Reached only when the header table name is empty.
            return false;
        }
        /// <summary>
        /// Unlike GetSimpleHelpTableUUIDSA, this returns every column and keeps a single origin
        /// instead of excluding several.
        /// </summary>
        public DataTable GetSimpleHelpTableUUIDSAPelretia(string Mes, int Anio)
        {
            try
            {
                string table = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName);
                string sqlSelect = @"SELECT * FROM " + table;
                // Only rows loaded from Pelretia, by fiscal period.
                sqlSelect += @" WHERE (MESPERIODO=" + SqlNumber(Mes) + @" AND ANIOPERIODO =" + Anio.ToString() + @" AND isnull(OrigenInfo,'') = 'Pelretia' AND num_doc > 0) ";
                DataTable result = SqlHelper.ExecuteDatatable(sqlSelect, CONFIG.SystemConnectionString);
                return result;
            }
            catch (System.Exception exc)
            {
                throw exc;
            }
        }

        /// <summary>
        /// True when a row of the póliza period links this UUID to exactly this NumUnIdenPol and
        /// NumUnIdenParti. All three values are compared as quoted text literals after their quotes
        /// are doubled.
        /// </summary>
        public bool GetUUIDAsignado2FolioPoliza(string Mes, int Anio, string UUID, string FolioPoliza, string FolioPartida)
        {
            try
            {
                string table = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName);
                string sqlSelect = @"SELECT * FROM " + table;
                sqlSelect += @" WHERE (MESPOLIZA=" + SqlNumber(Mes) + @" AND  ANIOPOLIZA =" + Anio.ToString() + @" AND UUID_CFDI='" + SqlText(UUID) + "' AND NumUnIdenPol='" + SqlText(FolioPoliza) + "' AND NumUnIdenParti='" + SqlText(FolioPartida) + "' AND num_doc > 0) ";
                DataTable result = SqlHelper.ExecuteDatatable(sqlSelect, CONFIG.SystemConnectionString);
                if (result != null && result.Rows.Count > 0)
                    return true;
                else
                    return false;
            }
            catch (Exception exc)
            {
                throw exc;
            }
        }
        /// <summary>
        /// Writes both folios and the póliza period onto the row whose Num_doc equals Id and
        /// returns the affected-row count, so 0 means no row had that Num_doc. All five values are
        /// Int32 and are formatted straight into the statement.
        /// </summary>
        public int AsignarFolioPoliza(Int32 Id, Int32 FolioPoliza, Int32 FolioPartida, Int32 MesPoliza, Int32 AnioPoliza)
        {
            try
            {
                string table = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName);
                int rows = SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} set NumUnIdenPol={1}, NumUnIdenParti={2}, MesPoliza={3}, AnioPoliza={4} where Num_doc={5}", table, FolioPoliza, FolioPartida, MesPoliza, AnioPoliza, Id), CONFIG.SystemConnectionString);
                return rows;
            }
            catch (Exception exc)
            {
                throw exc;
            }
        }
        /// <summary>
        /// Clears one row's assignment: the folios become empty, MesPoliza becomes '' and
        /// AnioPoliza becomes NULL. When DeleteMulti is set, it also removes the
        /// 'AsignacionMultiple' rows that share the row's UUID in the given póliza period. That
        /// DELETE is added only if the entity is found and both Mes and Anio are supplied, so with
        /// the defaults Mes='' and Anio=0 only the UPDATE runs, even though DeleteMulti defaults to
        /// true.
        /// </summary>
        public int DesAsignarFolioPoliza(Int32 Id, Boolean DeleteMulti = true, string Mes = "", int Anio = 0)
        {
            try
            {
                string table = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName);
                string sqlExe = string.Format("UPDATE {0} set NumUnIdenPol='',NumUnIdenParti='',AnioPoliza=NULL,MesPoliza=''  where Num_doc={1};", table, Id);

                if (DeleteMulti)
                {
                    // The UUID is read before the command runs because the DELETE is keyed on that
                    // UUID, not on Id.
                    CoreInfo.CLS_UUIDsSinAsignar_Info info = UUIDsSinAsignar_DAL.GetEntityObject(Id);
                    if(info!=null && info.Id>0 && !string.IsNullOrWhiteSpace(Mes) && Anio>0)
                    {
                        // Appended to the same command text, so the UPDATE and the DELETE go out
                        // in one ExecuteNonQuery call, and the count returned is what SqlHelper
                        // reports for that batch.
                        sqlExe += string.Format(" DELETE FROM {0} WHERE UUID_CFDI='{1}' AND AnioPoliza={2} AND MesPoliza={3}  AND OrigenInfo='AsignacionMultiple'", table, SqlText(info.UUID_CFDI), Anio, SqlNumber(Mes));
                    }
                }
                int rows = SqlHelper.ExecuteNonQuery(sqlExe, CONFIG.SystemConnectionString);
                return rows;
            }
            catch (Exception exc)
            {
                throw exc;
            }
        }
        /// <summary>
        /// Deletes 'CopiaUUID' rows of a póliza period, optionally narrowed by folio and partida. A
        /// blank folio or partida drops that condition instead of matching blanks, so leaving both
        /// blank deletes every copy in the period.
        /// </summary>
        public int EliminarCopiaUUID2FolioPoliza(string FolioPoliza, string FolioPartida, string Mes, int Anio)
        {
            try
            {
                string sqlWhere = string.Empty;
                if (!string.IsNullOrWhiteSpace(FolioPoliza))
                    sqlWhere = string.Format(" NumUnIdenPol = {0} AND ", SqlNumber(FolioPoliza));

                if (!string.IsNullOrWhiteSpace(FolioPartida))
                    sqlWhere += string.Format(" NumUnIdenParti = {0} AND ", SqlNumber(FolioPartida));

                string table = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName);
                int rows = SqlHelper.ExecuteNonQuery(
                    String.Format("delete from {0} where {1} MESPOLIZA=" + SqlNumber(Mes) + @" AND  ANIOPOLIZA =" + Anio.ToString() + @" AND OrigenInfo='CopiaUUID'", table, sqlWhere)
                    , CONFIG.SystemConnectionString);
                return rows;
            }
            catch (Exception exc)
            {
                throw exc;
            }
        }
        /// <summary>
        /// Removes only the row whose NUM_DOC equals ID, whatever its origin or assignment, and
        /// returns the affected-row count.
        /// </summary>
        public int EliminarUUID2FolioPolizaById(Int32 ID)
        {
            try
            {
                string table = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName);
                int rows = SqlHelper.ExecuteNonQuery(
                    String.Format("delete from {0} WHERE NUM_DOC = {1};", table, ID)
                    , CONFIG.SystemConnectionString);
                return rows;
            }
            catch (Exception exc)
            {
                throw exc;
            }
        }
        /// <summary>
        /// Returns at most one row for the UUID, from any period; unlike GetEntityObject, the table
        /// from SqlHelper is handed back as it is rather than turned into null when nothing
        /// matches.
        /// </summary>
        public DataTable GetComprobanteById(string UUID)
        {
            try
            {
                string table = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName);
                DataTable dtable = SqlHelper.ExecuteDatatable(string.Format("SELECT TOP 1 * FROM {0} WHERE (UUID_CFDI = '{1}') AND (NUM_DOC > 0)",table, SqlText(UUID)), CONFIG.SystemConnectionString);
                return dtable;
            }
            catch (System.Exception exc)
            {
                throw exc;
            }
        }

        /// <summary>
        /// Same check as the overload above, with no period condition at all.
        /// </summary>
        public bool ExistsComprobanteById(string UUID)
        {
            try
            {
                string tableEx = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName);
                if (!string.IsNullOrEmpty(tableEx))
                {
                    DataTable dtable = SqlHelper.ExecuteDatatable(
                        string.Format("SELECT TOP 1 NUM_DOC FROM {0} WHERE (UUID_CFDI = '{1}') AND (NUM_DOC > 0)",
                            tableEx,
                            SqlText(UUID)), CONFIG.SystemConnectionString);
                    if (dtable != null && dtable.Rows.Count > 0)
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
            }
            catch (System.Exception exc)
            {
                throw exc;
            }
            return false;
        }

        /// <summary>
        /// Doubles each single quote so the value can sit inside a '...' literal, so ab'c becomes
        /// ab''c. Null becomes an empty string, so a null UUID searches for ''.
        /// </summary>
        private static string SqlText(string value)
        {
            return value == null ? string.Empty : value.Replace("'", "''");
        }

        /// <summary>
        /// Emits either the parsed integer in invariant form or the literal NULL.
        /// NumberStyles.Integer allows surrounding spaces and a leading sign, so ' 03 ' becomes 3
        /// and '-1' stays -1, while '', '3.0', text, or a number beyond the long range all become
        /// NULL.
        /// </summary>
        private static string SqlNumber(string value)
        {
            long number;
            return long.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out number)
                ? number.ToString(CultureInfo.InvariantCulture)
                : "NULL";
        }
        #endregion

        #region Book Methods.
        /// <summary>
        /// True when the eBook book named BookName exists, as reported by ChkifBookExists;
        /// exceptions are rethrown.
        /// </summary>
        public bool CheckIfBookUUIDSinasignar()
        {
            try
            {
                bool result = true;
                CoreFoundationBOOKBAL.CLS_Book b_BOOk = new CoreFoundationBOOKBAL.CLS_Book();
                if (!b_BOOk.ChkifBookExists(BookName))
                    result = false;

                return result;
            }
            catch (System.Exception exc)
            {
                throw exc;
            }
        }

        /// <summary>
        /// Same existence check, made for the separate 'gMaestraSAT' book.
        /// </summary>
        public bool CheckIfBookgMaestraSAT()
        {
            try
            {
                bool result = true;
                CoreFoundationBOOKBAL.CLS_Book b_BOOk = new CoreFoundationBOOKBAL.CLS_Book();
                if (!b_BOOk.ChkifBookExists("gMaestraSAT"))
                    result = false;

                return result;
            }
            catch (System.Exception exc)
            {
                throw exc;
            }
        }

        /// <summary>
        /// Método que indica si hay UUIDs sin asignar de Pelretia.
        /// </summary>
        public bool LoadUUIDsSinAsignarfromPELRETIA(string Mes, String Anio)
        {
            try
            {
                // Only the row count matters: the procedure's rows are discarded, and the method
                // returns true when at least one comes back. Anio arrives as a string here, while
                // the other methods take an int year.
                bool result = false;
                Hashtable parameters = new Hashtable();
                parameters.Add("@ANIO", Anio);
                parameters.Add("@MES", Mes);
                DataTable dtable = SqlHelper.GetTableFromStoredProcedure("usp_RPT_CONTANET_INTERFAZINSYSTNASA_GETUUIDSSINASIGNAR", parameters, CONFIG.SystemConnectionString);
                if (dtable != null && dtable.Rows.Count > 0)
                {
                    result = true;
                }
                return result;
            }
            catch (System.Exception exc)
            {
                throw exc;
            }
        }

        /// <summary>
        /// Método que obtiene la comparación de contabilidad electrónica
        /// entre AuditaNET y ContaNET.
        /// </summary>
        public DataTable GetSimpleHelpAuditaNETvsContaNET(string Mes, int Anio)
        {
            try
            {
                // The int year goes in as @Ejercicio and the month string as @Periodo, and the
                // resulting table is returned with no row-count check.
                Hashtable parameters = new Hashtable();
                parameters.Add("@Ejercicio", Anio);
                parameters.Add("@Periodo", Mes);

                DataTable result = SqlHelper.GetTableFromStoredProcedure("sp_INTERFAZ_ContabilidadElectronicaAuditaNETvsContaNET", parameters, CONFIG.SystemConnectionString);
                return result;
            }
            catch (System.Exception exc)
            {
                throw exc;
            }
        }

        /// <summary>
        /// Passes positional arguments in the order Anio, Mes, Origen, TipoComprobante,
        /// DesgloseImpuestos. The first four are quoted literals, the int year included, and
        /// DesgloseImpuestos is inlined as a bare number. Returns null rather than an empty table
        /// when the procedure yields no rows, so callers must check for null.
        /// </summary>
        public DataTable GetExecStoredProcedure(int Anio, string Mes, string Origen, string TipoComprobante, int DesgloseImpuestos = 0)
        {
            try
            {
                DataTable result = null;
                DataTable dtable = SqlHelper.ExecuteDatatable("EXEC " + "SP_RPT_REPORTECOMPROBANTES_GMAESTRASAT_2EXCEL" + string.Format(" '{0}','{1}','{2}','{3}',{4}", Anio, SqlText(Mes), SqlText(Origen), SqlText(TipoComprobante), DesgloseImpuestos), CONFIG.SystemConnectionString);

                if (dtable != null && dtable.Rows.Count > 0)
                {
                    result = dtable;
                }
                return result;
            }
            catch (System.Exception exc)
            {
                throw exc;
            }
        }

        /// <summary>
        /// Delegates straight to the data layer, without the try/rethrow wrapper the other methods
        /// use.
        /// </summary>
        public DataRow GetEntityObjectByUUIDInAuditaNET(string UUID)
        {
            return UUIDsSinAsignar_DAL.GetEntityObjectByUUIDInAuditaNET(UUID);
        }       
        #endregion

        #region eBook.Config.
        /// <summary>
        /// Assembles what the eBook layer needs to define the book. That is a book marked
        /// IsForModule under BookName, plus one template named after the book, with fields from
        /// GetTemplateFieldCollection and TemplateVersion as its version. Any failure is rethrown
        /// with 'GetBookStructure:' in front of the message.
        /// </summary>
        public CoreFoundationBAL.CLS_BookStructure GetBookStructure(string AssemblyName)
        {
            try
            {
                //Book.
                CoreFoundationEntities.CLS_BookInfo BookInfo = new CoreFoundationEntities.CLS_BookInfo();
                BookInfo.Description = "Book de UUIDs sin asignar y asignados.";
                BookInfo.IsForModule = true;
                BookInfo.Name = BookName;
                //Detail Template.
                CoreFoundationBAL.CLS_Template SalesTemplate = new CoreFoundationBAL.CLS_Template();
                SalesTemplate.Description = BookName;
                SalesTemplate.Fields = this.GetTemplateFieldCollection();
                SalesTemplate.Version = TemplateVersion;

                return new CoreFoundationBAL.CLS_BookStructure(AssemblyName, BookInfo, "UUIDsSinAsignar", SalesTemplate);
            }
            catch (Exception exc)
            {
                throw new Exception(String.Format("GetBookStructure:  {0}", exc.Message));
            }
        }
        #region Detalle.
        /// <summary>
        /// Each entry is a comma-separated spec: field name, caption, type, length, base field,
        /// mandatory ('Si') and section ('E' or 'D'). The spec is split on commas, so a caption
        /// containing a comma would shift every later column of that entry.
        /// </summary>
        public CoreFoundationBOOKBAL.CLS_Template_Field_Collection GetTemplateFieldCollection()
        {
            CoreFoundationBOOKBAL.CLS_Template_Field_Collection CLS_Template_Field_Collection = new CoreFoundationBOOKBAL.CLS_Template_Field_Collection();

            List<String> FieldsInfo = new List<String>();
            FieldsInfo.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "AnioPeriodo", "Año Periodo", "Numero", "0", "0", "Si", "E"));
            FieldsInfo.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "MesPeriodo", "Mes Periodo", "Texto", "50", "0", "Si", "E"));
            FieldsInfo.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "NumUnIdenPol", "Num único de ident póliza.", "Texto", "50", "0", "No", "E"));
            FieldsInfo.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "NumUnIdenParti", "Num único de ident partida póliza.", "Texto", "50", "0", "No", "E"));
            FieldsInfo.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "AnioPoliza", "Año de la Póliza.", "Numero", "0", "0", "No", "E"));
            FieldsInfo.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "MesPoliza", "Mes de la Póliza", "Texto", "50", "0", "No", "E"));
            FieldsInfo.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "Fecha", "Fecha Comp.", "Fecha", "0", "0", "Si", "E"));
            FieldsInfo.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "UUID_CFDI", "UUID a Asignar", "Texto", "50", "0", "Si", "E"));
            FieldsInfo.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "CompNalRFC", "RFC Comp.", "Texto", "16", "0", "Si", "E"));
            FieldsInfo.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "CompNalMontoTot", "Monto Total Comp.", "Numero", "0", "0", "Si", "E"));
            FieldsInfo.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "Serie", "Serie Comp.", "Texto", "50", "0", "No", "E"));
            FieldsInfo.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "Folio", "Folio Comp", "Texto", "50", "0", "No", "E"));
            FieldsInfo.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "OrigenDoc", "Origen Comp.", "Texto", "50", "0", "No", "E"));
            FieldsInfo.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "TipoDoc", "Tipo Comp.", "Texto", "50", "0", "No", "E"));
            FieldsInfo.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "OrigenInfo", "Origen de la información.", "Texto", "50", "0", "No", "E"));
            // Coordenadas, de inicio.
            int CoordY = 5;
            int Spacing = 20;
            int TabIndex = 0;
            int Increment = 5;
            //Recorriendo el Array.
            foreach (String row in FieldsInfo)
            {
                CoreFoundationBAL.CLS_Template_Fields TemplateFieldsInfo = new CoreFoundationBAL.CLS_Template_Fields();
                //Parseando el String.
                string[] RowInfo = row.Split(Convert.ToChar(","));
                //Agregando propiedades.
                CoordY = CoordY + Spacing;
                TabIndex = TabIndex + Increment;
                TemplateFieldsInfo.Coord_X = 5;
                TemplateFieldsInfo.Coord_Y = CoordY;
                TemplateFieldsInfo.TabIndex = TabIndex;
                TemplateFieldsInfo.Hide = false;
                TemplateFieldsInfo.isMandatory = RowInfo[5] == "Si";
                TemplateFieldsInfo.FieldName = RowInfo[0];
                TemplateFieldsInfo.Description = RowInfo[1];
                // A type outside this switch leaves FieldType as the new object holds it; 'Numero'
                // also sets Letter to an empty string.
                switch (RowInfo[2])
                {
                    case "Texto": TemplateFieldsInfo.FieldType = "TEXTO"; break;
                    case "Clave": TemplateFieldsInfo.FieldType = "CLAVE"; break;
                    case "Numero":
                        {
                            TemplateFieldsInfo.FieldType = "NUMERO";
                            TemplateFieldsInfo.Letter = "";
                        } break;
                    case "Fecha": TemplateFieldsInfo.FieldType = "FECHA"; break;
                    case "Archivo": TemplateFieldsInfo.FieldType = "ARCHIVO"; break;
                    case "SINO": TemplateFieldsInfo.FieldType = "SINO"; break;
                }
                // Length and BaseField are set only when the spec value is not "0", so a 0 keeps
                // the object's default.
                if (RowInfo[3] != "0")
                {
                    TemplateFieldsInfo.Length = Convert.ToInt32(RowInfo[3]);
                }
                if (RowInfo[4] != "0")
                {
                    TemplateFieldsInfo.BaseField = Convert.ToInt32(RowInfo[4]);
                }



                // Width is the spec length clamped to the range 112 to 500: lengths 50, 16 or 0
                // give 112, 300 stays 300 and 800 becomes 500.
                TemplateFieldsInfo.Width = Convert.ToInt32(RowInfo[3]) > 112
                                        ? Convert.ToInt32(RowInfo[3]) > 500
                                            ? 500
                                            : Convert.ToInt32(RowInfo[3])
                                        : 112;
                TemplateFieldsInfo.Read_Only = false;
                TemplateFieldsInfo.DefaultValue = "";

                // Both known sections set ActualizaChecka; any other section letter leaves
                // SectionType and ActualizaChecka untouched.
                if (RowInfo[6] == "E")
                {
                    TemplateFieldsInfo.SectionType = 'E';
                    TemplateFieldsInfo.ActualizaChecka = true;
                }
                else if (RowInfo[6] == "D")
                {
                    TemplateFieldsInfo.SectionType = 'D';
                    TemplateFieldsInfo.ActualizaChecka = true;
                }

                //Añadiendo Información.
                CLS_Template_Field_Collection.Add(TemplateFieldsInfo);
            }
            return CLS_Template_Field_Collection;
        }
        #endregion
        #endregion
    }
}
