/*
 * Loads accounting policy rows into the header table of the ContaNET_NewPolizasSAT book through
 * SqlBulkCopy, and runs the queries around such a load. ImportBulkERP stamps each row with control
 * columns and a NUM_DOC drawn from the book's folio counter in dbconf_bloq, then writes the rows
 * in blocks of 10,000. ImportBulkPolizaTemporal sends key pairs the same way into TemporalPolizas,
 * which CreateTableTemporal must create first. The argument-free GetPolizasExistentes joins the
 * header table to TemporalPolizas and returns the NUM_DOC column that Delete reads. The header
 * table name is resolved once in the constructor, and every reporting method needs CallBack set
 * beforehand.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.PROCNASA.BackgroundTask;
using LORVAVEX.PROCNASA.DataAccess;
using static LORVAVEX.PROCNASA.GLOBAL;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer
{
    internal class CLS_ContabilidadPolizasSATDAL
    {
        #region Variables

        /// <summary>
        /// Book key used to look up the header table name, the CLS_Book entry and the dbconf_bloq
        /// folio row, where it is matched against des_bloq.
        /// </summary>
        public const string BookName = "ContaNET_NewPolizasSAT";
        /// <summary>
        /// Created only when a connection string is available at construction; otherwise it stays
        /// null.
        /// </summary>
        public CLS_MAESTRA MaestraDAL;
        /// <summary>
        /// Resolved once in the constructor and then spliced into the SQL of Delete, the existence
        /// and numbering queries and the index methods. It stays null when no connection string was
        /// found at that time.
        /// </summary>
        private string HeaderTableName;
        /// <summary>
        /// Assigning this after construction changes where queries run, but it does not re-resolve
        /// HeaderTableName or MaestraDAL.
        /// </summary>
        public string ConnectionString { get; set; }
        /// <summary>
        /// Receives SHOWSPLASH progress events. The importing, deleting, index and temporary-table
        /// methods call it without a null check, so it must be set before any of them runs.
        /// </summary>
        public CLS_BackgroundCallBack CallBack { get; set; }

        #endregion Variables

        #region Constructor

        public CLS_ContabilidadPolizasSATDAL()
        {
            // Nothing has assigned ConnectionString yet at this point, so this copies the global
            // system connection string whenever one is configured.
            if (String.IsNullOrEmpty(ConnectionString) && !String.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString))
            {
                ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString;
            }

            if (!String.IsNullOrEmpty(ConnectionString))
            {
                MaestraDAL = new CLS_MAESTRA();
                HeaderTableName = MaestraDAL.GetHeaderTableName(BookName);
            }
        }

        #endregion Constructor
        /// <summary>
        /// Returns the number of rows read from the first table of the DataSet. Rows are stamped in
        /// place, copied into an empty header-table schema and flushed every 10,000 rows. Each
        /// flush first reserves that many folios in dbconf_bloq. Earlier blocks stay committed if a
        /// later one fails. An empty table returns 0 without touching the folio counter or the
        /// table.
        /// </summary>
        public int ImportBulkERP(DataSet TablaTemporal)
        {
            try
            {
                // Adds the control columns to the caller's table. DataColumnCollection.Add throws
                // on a name that already exists, so the same table can pass through this method
                // only once.
                AddColumnsControl(TablaTemporal.Tables[0]);
                // Current counter value; the first row of the first block gets exactly this
                // NUM_DOC.
                int Folio = GetFolioOnly(BookName);
                // Type "1" yields the header table's columns with no rows. If the lookup fails
                // this is null, the first ImportRow then throws, and the error surfaces as a
                // SaveResults error.
                DataTable schema = GetTableSchema(BookName, "1");
                CLS_Book myBook = new CLS_Book();
                // book.Id is stamped into CVE_BLOQ of every row.
                CLS_BookInfo book = myBook.GetBook(BookName);
                int cont = 0;
                int TamanioBloque = 10000;
                int cont2 = 0;
                foreach (DataRow dr in TablaTemporal.Tables[0].Rows)
                {
                    // Fires once per row. cont2 is zero-based, so the first message reads 0 de N
                    // and the last reads N-1 de N.
                    CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Por favor espere...", MssgDet = String.Format("Importando Polizas: {0} de {1}", cont2, TablaTemporal.Tables[0].Rows.Count) });
                    // cont is reset to 0 whenever it reaches TamanioBloque, so every row takes
                    // this branch and is imported.
                    if (cont < TamanioBloque)
                    {
                        dr["CVE_BLOQ"] = book.Id;
                        dr["FHA_ALTA"] = DateTime.Now.ToString("yyyy-MM-dd H:mm:ss");
                        dr["USUARIO"] = LORVAVEX.PROCNASA.GLOBAL.gUsuario.Iniciales;
                        dr["NUMDOCPADRE"] = 0;
                        dr["BLQPADRE"] = 0;
                        dr["CONT_ENC"] = 1;
                        // Folio plus the position within the current block: with a counter of 500,
                        // three rows get 500, 501 and 502.
                        dr["NUM_DOC"] = Folio + cont;


                        // Empty cells become DBNull so dates and amounts are stored as database
                        // nulls instead of failing conversion. TransfMonto, Moneda and TipCamb
                        // instead get the defaults 0, MXN and 1.
                        if (dr["ChequeFecha"].ToString() == "")
                            dr["ChequeFecha"] = DBNull.Value;
                        if (dr["MetFecha"].ToString() == "")
                            dr["MetFecha"] = DBNull.Value;
                        if (dr["Creditos"].ToString() == "")
                            dr["Creditos"] = DBNull.Value;
                        if (dr["Cargos"].ToString() == "")
                            dr["Cargos"] = DBNull.Value;
                        if (dr["CompNalMontoTotal"].ToString() == "")
                            dr["CompNalMontoTotal"] = DBNull.Value;
                        if (dr["CFD_CBB_NumFol"].ToString() == "")
                            dr["CFD_CBB_NumFol"] = DBNull.Value;
                        if (dr["CompNalOtrMontoTotal"].ToString() == "")
                            dr["CompNalOtrMontoTotal"] = DBNull.Value;
                        if (dr["CompExtMontoTotal"].ToString() == "")
                            dr["CompExtMontoTotal"] = DBNull.Value;

                        if (dr["ChequeMonto"].ToString() == "")
                            dr["ChequeMonto"] = DBNull.Value;

                        if (dr["MetMonto"].ToString() == "")
                            dr["MetMonto"] = DBNull.Value;

                        if (dr["TransfFecha"].ToString() == "")
                            dr["TransfFecha"] = DBNull.Value;

                        if (dr["TransfMonto"].ToString() == "")
                            dr["TransfMonto"] = 0;
                        if (dr["Moneda"].ToString() == "")
                            dr["Moneda"] = "MXN";
                        if (dr["TipCamb"].ToString() == "")
                            dr["TipCamb"] = 1;
                        // ImportRow copies the stamped row into schema, matching columns by name,
                        // so source columns that the header table lacks are left behind.
                        schema.ImportRow(dr);
                        // Pauses at least one millisecond per row, so a full block of 10,000 rows
                        // spends at least ten seconds here.
                        System.Threading.Thread.Sleep(1);
                        cont++;
                    }
                    // Flushes when a block is full or on the last row. For example, 25,000 rows
                    // flush after rows 10,000, 20,000 and 25,000, and the last block holds 5,000
                    // rows.
                    if (cont == TamanioBloque || TablaTemporal.Tables[0].Rows.Count == cont2 + 1)
                    {
                        // Advances the counter by the rows in this block and re-reads it, so the
                        // next block continues after them: a counter of 500 with 3 rows leaves it
                        // at 503. The counter moves before InsertBulk runs, so a failed insert
                        // still leaves those numbers consumed.
                        Folio = cont;
                        GetFolio(BookName, Folio);
                        Folio = GetFolioOnly(BookName);
                        CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Por favor espere...", MssgDet = String.Format("Guardando Polizas") });
                        // schema is both the source and the mapping template. InsertBulk clears
                        // its rows after the commit, so the next block starts from an empty table
                        // with the same columns.
                        InsertBulk(ref schema, schema, HeaderTableName);
                        cont = 0;
                    }
                    cont2++;
                }
                // cont2 counts every row read, including those of the final partial block.
                return cont2;
            }
            catch (Exception ex)
            {
                // Callers receive a plain Exception whose message starts with SaveResults:.
                throw new Exception(String.Format("SaveResults: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Copies only NumUnIdenPol and NumUnIdenParti from each row into the TemporalPolizas table
        /// in 10,000-row blocks and returns the number of rows read. The table must already exist,
        /// as CreateTableTemporal creates it, and each block commits on its own.
        /// </summary>
        public int ImportBulkPolizaTemporal(DataTable TablaTemporal)
        {
            try
            {
                DataTable schema = new DataTable();
                // Columns added by name only are string columns. ImportRow fills them by name and
                // ignores every other source column.
                schema.Columns.Add("NumUnIdenPol");
                schema.Columns.Add("NumUnIdenParti");
                int cont = 0;
                int TamanioBloque = 10000;
                int cont2 = 0;
                foreach (DataRow dr in TablaTemporal.Rows)
                {
                    CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Por favor espere...", MssgDet = String.Format("Polizas Temporales: {0} de {1}", cont2, TablaTemporal.Rows.Count) });
                    if (cont < TamanioBloque)
                    {
                        schema.ImportRow(dr);
                        System.Threading.Thread.Sleep(1);
                        cont++;
                    }
                    if (cont == TamanioBloque || TablaTemporal.Rows.Count == cont2 + 1)
                    {
                        CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Por favor espere...", MssgDet = String.Format("Guardando Polizas") });
                        // Flushing with the same table as source and template also clears it for
                        // the next block.
                        InsertBulk(ref schema, schema, "TemporalPolizas");
                        cont = 0;
                    }
                    cont2++;
                }
                return cont2;
            }
            catch (Exception ex)
            {
                throw new Exception(String.Format("SaveResults: {0}", ex.Message));
            }
        }

        /// <summary>
        /// Writes every row of dt to the table named by the third argument inside one transaction,
        /// mapping each schema column to the destination column of the same name. Rows are cleared
        /// from dt only after a successful commit, and the return value is always an empty string.
        /// Any failure rolls back this block and throws.
        /// </summary>
        private string InsertBulk(ref DataTable dt, DataTable schema, string BookName)
        {
            try
            {
                using (SqlConnection sqlConn = new SqlConnection(ConnectionString))
                {
                    sqlConn.Open();
                    using (SqlTransaction trans = sqlConn.BeginTransaction())
                    {
                        using (SqlBulkCopy copy = new SqlBulkCopy(sqlConn, SqlBulkCopyOptions.Default, trans))
                        {
                            copy.DestinationTableName = BookName;
                            // One batch for the whole block, so 10,000 rows reach the server in a
                            // single batch.
                            copy.BatchSize = dt.Rows.Count;
                            // BulkCopyTimeout is in seconds, so a block may run for about 2.8
                            // hours before timing out.
                            copy.BulkCopyTimeout = 9999;
                            foreach (DataColumn column in schema.Columns)
                            {
                                copy.ColumnMappings.Add(column.ColumnName, column.ColumnName);
                                // Makes sure the mapped source column exists in dt; an added
                                // column carries only nulls.
                                if (!dt.Columns.Contains(column.ColumnName))
                                    dt.Columns.Add(column.ColumnName, column.DataType);
                            }
                            try
                            {
                                copy.WriteToServer(dt);
                                trans.Commit();
                            }
                            catch (Exception ex)
                            {
                                // The rollback undoes only this block. The outer catch wraps the
                                // message again, so callers see InsertBulk: InsertBulk: followed
                                // by the cause.
                                trans.Rollback();
                                throw new Exception(String.Format("InsertBulk: {0}", ex.Message));
                            }
                            copy.Close();
                        }
                    }
                    sqlConn.Close();
                }
                // Empties the caller's table so the same instance can collect the next block.
                dt.Clear();
                return string.Empty;
            }
            catch (Exception ex)
            {
                throw new Exception(String.Format("InsertBulk: {0}", ex.Message));
            }
        }

        /// <summary>
        /// These are header-table columns absent from the imported data. ImportBulkERP fills
        /// CVE_BLOQ, FHA_ALTA, USUARIO, NUMDOCPADRE, BLQPADRE, CONT_ENC and NUM_DOC and leaves the
        /// other four null.
        /// </summary>
        private void AddColumnsControl(DataTable dt)
        {
            dt.Columns.Add("CVE_ENC", typeof(int));
            dt.Columns.Add("CVE_BLOQ", typeof(int));
            dt.Columns.Add("FHA_ALTA", typeof(DateTime));
            dt.Columns.Add("FHA_CAMBIO", typeof(DateTime));
            dt.Columns.Add("USUARIO", typeof(string));
            dt.Columns.Add("ULTIMOUSR", typeof(string));
            dt.Columns.Add("ACTUALIZADO", typeof(bool));
            dt.Columns.Add("NUMDOCPADRE", typeof(int));
            dt.Columns.Add("BLQPADRE", typeof(int));
            dt.Columns.Add("CONT_ENC", typeof(int));
            dt.Columns.Add("NUM_DOC", typeof(int));
        }

        /// <summary>
        /// Reads the book's active folio counter without changing it. If no active dbconf_bloq row
        /// matches, the query returns NULL, ExecuteScalar yields DBNull and the int cast throws
        /// InvalidCastException.
        /// </summary>
        public int GetFolioOnly(string BookName)
        {
            string SP = "";
            SP = "begin tran declare @fol as int SELECT TOP 1 @fol = fol_act FROM dbconf_bloq where des_bloq = @BookName and estatus = 'A' \r\n                   select @fol commit tran";
            using (SqlConnection sqlConn = new SqlConnection(ConnectionString))
            using (SqlCommand cmd = new SqlCommand(SP, sqlConn) { CommandTimeout = 999 })
            {
                cmd.Parameters.AddWithValue("@BookName", BookName ?? string.Empty);
                sqlConn.Open();
                return (int)cmd.ExecuteScalar();
            }
        }
        /// <summary>
        /// Reserves numdoc folios in one transaction and returns the counter as it was before the
        /// increase: with fol_act at 500 and numdoc 3, it returns 500 and leaves 503.
        /// </summary>
        public int GetFolio(string BookName, int numdoc)
        {
            string SP = "";
            // numdoc is an int spliced into the text, so only its digits and sign reach the SQL; a
            // negative value lowers the counter.
            SP = "begin tran declare @fol as int SELECT TOP 1 @fol = fol_act FROM dbconf_bloq where des_bloq = @BookName and estatus = 'A' \r\n                   update dbconf_bloq set fol_act = (fol_act + " + numdoc + ") where des_bloq = @BookName and estatus = 'A' select @fol commit tran";
            using (SqlConnection sqlConn = new SqlConnection(ConnectionString))
            using (SqlCommand cmd = new SqlCommand(SP, sqlConn) { CommandTimeout = 999 })
            {
                cmd.Parameters.AddWithValue("@BookName", BookName ?? string.Empty);
                sqlConn.Open();
                return (int)cmd.ExecuteScalar();
            }
        }

        /// <summary>
        /// Returns an empty DataTable holding the columns of the chosen table. Tipo "1" selects the
        /// book's header table and "2" its detail table; any other value uses Book itself as the
        /// table name. Returns null when the name resolves empty or when anything throws, since the
        /// catch swallows the error.
        /// </summary>
        public DataTable GetTableSchema(string Book, string tipo)
        {
            try
            {

                CLS_MAESTRA myBook = new CLS_MAESTRA() { ConnectionString = ConnectionString };
                string TableBD = "";
                switch (tipo)
                {
                    case "1":
                        TableBD = myBook.GetHeaderTableName(Book);
                        break;
                    case "2":
                        TableBD = myBook.GetDetailTableName(Book);
                        break;
                    case "3":
                        TableBD = Book;
                        break;
                    default:
                        TableBD = Book;
                        break;
                }
                if (!string.IsNullOrEmpty(TableBD))
                {
                    // WHERE 1=0 matches no row, so only the column definitions come back.
                    string strQuery = string.Format("SELECT * FROM {0} WHERE 1=0 ", TableBD);
                    DataTable dtbTableSchema = SqlHelper.ExecuteDatatable(strQuery, ConnectionString, 0);
                    return dtbTableSchema;
                }
            }
            catch (Exception)
            {

            }
            return null;
        }

        /// <summary>
        /// Runs one DELETE per row, removing every header-table record whose NUM_DOC equals that
        /// row's NUM_DOC. There is no shared transaction: rows deleted before a failure stay
        /// deleted, and a NUM_DOC that is not an integer throws before its statement runs.
        /// </summary>
        public void Delete(DataTable TablaTemporal)
        {
            try
            {
                int cont = 1;
                foreach (DataRow dr in TablaTemporal.Rows)
                {
                    CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = String.Format("Eliminando Poliza {0} de {1}", cont, TablaTemporal.Rows.Count), MssgDet = String.Format("{0}", dr["NUM_DOC"].ToString()) });

                    string strQuery = string.Format("DELETE FROM {0} WHERE {1}={2};",
                       HeaderTableName, "NUM_DOC", Convert.ToInt32(dr["NUM_DOC"].ToString()));
                    SqlHelper.ExecuteScalar(strQuery, ConnectionString);

                    cont++;
                }

            }
            catch (Exception ex)
            {
                throw new Exception(String.Format("Delete: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Returns NumUnIdenPol, NumUnIdenParti and NUM_DOC of the header rows in the given period.
        /// mes goes into MESPERIODO through placeholder {3} and anio into ANIOPERIODO through {4},
        /// so mes 3 produces MESPERIODO=3.
        /// </summary>
        public DataTable GetPolizasExistentes(int mes, int anio)
        {
            try
            {
                SqlConnection conSQLServer = new SqlConnection(ConnectionString);
                DataTable dtb = new DataTable();
                string strQuery = string.Format("SELECT NumUnIdenPol,NumUnIdenParti,NUM_DOC FROM {0} WHERE  {1}={3} and {2}={4};",
                   HeaderTableName, "MESPERIODO", "ANIOPERIODO",mes,anio);
                dtb = SqlHelper.ExecuteDatatable(strQuery, ConnectionString, 7200);
                conSQLServer.Dispose();
                conSQLServer.Close();
                return dtb;
            }
            catch (Exception ex)
            {
                throw new Exception(String.Format("GetPolizasExistentes: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Returns NUM_DOC and the key pair of header rows whose NumUnIdenPol and NumUnIdenParti
        /// both match a row of TemporalPolizas, so the temporary table must exist and be filled
        /// first. A header row that matches several temporary rows appears once per match.
        /// </summary>
        public DataTable GetPolizasExistentes()
        {
            try
            {
                SqlConnection conSQLServer = new SqlConnection(ConnectionString);
                DataTable dtb = new DataTable();
                string strQuery = string.Format("SELECT PolData.NUM_DOC,PolData.NumUnIdenPol,PolData.NumUnIdenParti FROM {0} PolData join TemporalPolizas TempPol on PolData.NumUnIdenPol = TempPol.NumUnIdenPol and PolData.NumUnIdenParti=TempPol.NumUnIdenParti;",
                    HeaderTableName);
                dtb = SqlHelper.ExecuteDatatable(strQuery, ConnectionString, 7200);
                conSQLServer.Dispose();
                conSQLServer.Close();
                return dtb;
            }
            catch (Exception ex)
            {
                throw new Exception(String.Format("GetPolizasExistentes: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Returns a table with at most one row: the smallest NUM_DOC of the period, or no rows
        /// when the period is empty.
        /// </summary>
        public DataTable GetFirstNum(int mes, int anio)
        {
            try
            {
                SqlConnection conSQLServer = new SqlConnection(ConnectionString);
                DataTable dtb = new DataTable();
                string strQuery = string.Format("SELECT top 1 NUM_DOC FROM {0} WHERE {1}={3} and {2}={4} order by NUM_DOC asc;",
                   HeaderTableName, "MESPERIODO", "ANIOPERIODO", mes, anio);
                dtb = SqlHelper.ExecuteDatatable(strQuery, ConnectionString, 7200);
                conSQLServer.Dispose();
                conSQLServer.Close();
                return dtb;
            }
            catch (Exception ex)
            {
                throw new Exception(String.Format("GetFirstNum: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Same as GetFirstNum but sorted descending, so the single row holds the largest NUM_DOC.
        /// </summary>
        public DataTable GetLastNum(int mes, int anio)
        {
            try
            {
                SqlConnection conSQLServer = new SqlConnection(ConnectionString);
                DataTable dtb = new DataTable();
                string strQuery = string.Format("SELECT top 1 NUM_DOC FROM {0} WHERE {1}={3} and {2}={4} order by NUM_DOC desc;",
                   HeaderTableName, "MESPERIODO", "ANIOPERIODO", mes, anio);
                dtb = SqlHelper.ExecuteDatatable(strQuery, ConnectionString, 7200);
                conSQLServer.Dispose();
                conSQLServer.Close();
                return dtb;
            }
            catch (Exception ex)
            {
                throw new Exception(String.Format("GetLastNum: {0}", ex.Message));
            }
        }

        /// <summary>
        /// Creates the nonclustered index IX_NUMDOC on NUM_DOC only when the header table lacks it,
        /// so repeated calls do nothing. The existence check looks the table up in the dbo schema.
        /// </summary>
        public void CreateIndex()
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Verificando Datos", MssgDet = "Creando Indices" });
                string strQuery = string.Format("IF NOT EXISTS(SELECT * FROM sys.indexes WHERE name = 'IX_NUMDOC' AND object_id = OBJECT_ID('[dbo].[{0}]')) begin CREATE NONCLUSTERED INDEX IX_NUMDOC on {0} (NUM_DOC);end",
                HeaderTableName);
                SqlHelper.ExecuteScalar(strQuery, ConnectionString, 7200);

            }
            catch (Exception ex)
            {
                throw new Exception(String.Format("CreateIndex: {0}", ex.Message));
            }
        }

        /// <summary>
        /// Drops IX_NUMDOC when present and does nothing otherwise.
        /// </summary>
        public void DeleteIndex()
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Verificando Datos", MssgDet = "Eliminando Indices" });
                string strQuery = string.Format("IF EXISTS(SELECT * FROM sys.indexes  WHERE name = 'IX_NUMDOC' AND object_id = OBJECT_ID('[dbo].[{0}]')) begin DROP INDEX [IX_NUMDOC] ON [dbo].[{0}];end",
                HeaderTableName);
                SqlHelper.ExecuteScalar(strQuery, ConnectionString, 7200);

            }
            catch (Exception ex)
            {
                throw new Exception(String.Format("DeleteIndex: {0}", ex.Message));
            }
        }

        /// <summary>
        /// In SQL Server, rebuilding a disabled index re-enables it, so this reverses DisableIndex;
        /// an index that is already enabled is simply rebuilt.
        /// </summary>
        public void EnableIndex()
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Verificando Datos", MssgDet = "Eliminando Indices" });
                string strQuery = string.Format("IF EXISTS(SELECT * FROM sys.indexes  WHERE name = 'IX_NUMDOC' AND object_id = OBJECT_ID('[dbo].[{0}]')) begin ALTER INDEX [IX_NUMDOC] ON [dbo].[{0}] REBUILD;end",
                HeaderTableName);
                SqlHelper.ExecuteScalar(strQuery, ConnectionString, 7200);

            }
            catch (Exception ex)
            {
                throw new Exception(String.Format("EnableIndex: {0}", ex.Message));
            }
        }


        /// <summary>
        /// Disables IX_NUMDOC when present. A disabled nonclustered index is no longer maintained
        /// or used by queries until EnableIndex rebuilds it.
        /// </summary>
        public void DisableIndex()
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Verificando Datos", MssgDet = "Eliminando Indices" });
                string strQuery = string.Format("IF EXISTS(SELECT * FROM sys.indexes  WHERE name = 'IX_NUMDOC' AND object_id = OBJECT_ID('[dbo].[{0}]')) begin ALTER INDEX [IX_NUMDOC] ON [dbo].[{0}] DISABLE;end",
                HeaderTableName);
                SqlHelper.ExecuteScalar(strQuery, ConnectionString, 7200);

            }
            catch (Exception ex)
            {
                throw new Exception(String.Format("DisableIndex: {0}", ex.Message));
            }
        }


        /// <summary>
        /// Creates TemporalPolizas with two NVARCHAR(MAX) key columns only when it does not exist
        /// yet, so rows left from an earlier run are kept.
        /// </summary>
        public void CreateTableTemporal()
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Verificando Datos", MssgDet = "Creando Tablas Temporales" });
                string strQuery = "IF OBJECT_ID(N'dbo.TemporalPolizas', N'U') IS NULL BEGIN Create Table TemporalPolizas (NumUnIdenPol NVARCHAR(MAX), NumUnIdenParti NVARCHAR(MAX)) END";
                SqlHelper.ExecuteNonQuery(strQuery, ConnectionString, 7200);

            }
            catch (Exception ex)
            {
                throw new Exception(String.Format("CreateTableTemporal: {0}", ex.Message));
            }
        }

        /// <summary>
        /// Drops TemporalPolizas if it exists, removing its rows together with the table.
        /// </summary>
        public void DropTableTemporal()
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Verificando Datos", MssgDet = "Eliminando Tablas Temporales" });
                string strQuery = string.Format("IF OBJECT_ID(N'dbo.TemporalPolizas', N'U') IS NOT NULL BEGIN DROP Table TemporalPolizas END");
                SqlHelper.ExecuteNonQuery(strQuery, ConnectionString, 7200);

            }
            catch (Exception ex)
            {
                throw new Exception(String.Format("CreateTableTemporal: {0}", ex.Message));
            }
        }

    }
}
