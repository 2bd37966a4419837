/*
 * Bulk-loads rows into the header table resolved for the ContaNET_NewPolizasSAT book, numbers them
 * from a folio counter kept in dbconf_bloq, and runs queries, deletes and index upkeep on that
 * table. The constructor resolves HeaderTableName once, and most methods build their SQL against
 * it. CallBack must be set before any method that reports progress. ImportBulkERP stamps control
 * columns, takes NUM_DOC values from the folio counter and sends rows through InsertBulk in
 * batches of up to 10,000. Header rows matching a list of keys are found through a TemporalPolizas
 * table, in this order: CreateTableTemporal, ImportBulkPolizaTemporal, the parameterless
 * GetPolizasExistentes, then DropTableTemporal.
 */
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer;
using LORVAVEX.PROCNASA.BackgroundTask;
using LORVAVEX.PROCNASA.DataAccess;
using static LORVAVEX.PROCNASA.GLOBAL;
using System;
using System.Data;
using System.Data.SqlClient;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer
{
    class CLS_ContabilidadPolizasSATDAL
    {
        /// <summary>
        /// Book name passed to the folio queries, to GetTableSchema and to the header-table lookup;
        /// the folio queries match it against des_bloq in dbconf_bloq.
        /// </summary>
        public const string BookName = "ContaNET_NewPolizasSAT";
        public CLS_MAESTRA MaestraDAL;
        /// <summary>
        /// Set only in the constructor, so setting ConnectionString later does not refresh it; it
        /// stays null when no connection string was available at construction.
        /// </summary>
        string HeaderTableName;    
        public string ConnectionString { get; set; }
        public CLS_BackgroundCallBack CallBack { get; set; }
        /// <summary>
        /// ConnectionString is still null here, so the fallback to CONFIG.SystemConnectionString is
        /// taken whenever that setting is non-empty; with neither available, MaestraDAL and
        /// HeaderTableName stay null.
        /// </summary>
        public CLS_ContabilidadPolizasSATDAL()
        {
            if (String.IsNullOrEmpty(this.ConnectionString) && !String.IsNullOrEmpty(CONFIG.SystemConnectionString))
            {
                this.ConnectionString = CONFIG.SystemConnectionString;
            }
            if (!String.IsNullOrEmpty(this.ConnectionString))
            {
                MaestraDAL = new CLS_MAESTRA();
                HeaderTableName = MaestraDAL.GetHeaderTableName(BookName);
            }
        }
        /// <summary>
        /// Imports every row of the first table of TablaTemporal into the header table and returns
        /// the number of rows processed; an empty table returns 0, writes nothing and leaves the
        /// folio unchanged. The input table must not already hold the control columns, because
        /// adding an existing column name throws, so the same DataSet cannot be imported twice. Any
        /// failure is rethrown with a "SaveResults: " prefix, carrying only the original message.
        /// </summary>
        public int ImportBulkERP(DataSet TablaTemporal)
        {
            try {                             
                AddColumnsControl(TablaTemporal.Tables[0]);
                // Current folio: rows of the batch take NUM_DOC values from it upward, and the
                // counter itself is advanced only when the batch is flushed.
                int NumDoc = GetFolioOnly(BookName);
                // Empty table with the header table's columns. ImportRow copies by column name, so
                // input columns it lacks are dropped and its columns missing from the input stay
                // null. A null schema makes the first row fail.
                var tabla = GetTableSchema(BookName, "1");
                LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book cBook = new LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book();
                CLS_BookInfo Book = cBook.GetBook(BookName);
                int facsincom = 0;
                // Batch size. facsincom counts rows in the current batch and is reset to 0 at
                // every flush, so the check below is true every time it is reached.
                int total = 10000;
                int actuales = 0;
                foreach (DataRow dt in TablaTemporal.Tables[0].Rows) {
                    // One progress event per row; the count shown is the number of rows finished,
                    // not counting the current one.
                    CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Por favor espere...", MssgDet = string.Format("Importando Polizas: {0} de {1}", (actuales), (TablaTemporal.Tables[0].Rows.Count)) });
                    if (facsincom < total) {
                        // "" tests below convert DBNull as well, since DBNull.ToString() is empty.
                        // Empty cells are set to DBNull.Value, except that TransfMonto, Moneda and
                        // TipCamb get defaults of 0, "MXN" and
                        // 1.
                        dt["CVE_BLOQ"] = Book.Id;
                        // Current local time at one-second resolution; the row converts the text
                        // to the DateTime type given to this column in AddColumnsControl.
                        dt["FHA_ALTA"] = System.DateTime.Now.ToString("yyyy-MM-dd H:mm:ss");
                        dt["USUARIO"] = LORVAVEX.PROCNASA.GLOBAL.gUsuario.Iniciales;
                        dt["NUMDOCPADRE"] = 0;
                        dt["BLQPADRE"] = 0;
                        dt["CONT_ENC"] = 1;
                        // Example: with fol_act at 500, the first three rows get 500, 501 and 502;
                        // the next batch starts from the counter re-read after the flush.
                        dt["NUM_DOC"] = NumDoc + facsincom;
                        
                        if (dt["ChequeFecha"].ToString() == "") { dt["ChequeFecha"] = DBNull.Value; }
                        if (dt["MetFecha"].ToString() == "") { dt["MetFecha"] = DBNull.Value; }
                        if (dt["Creditos"].ToString() == "") { dt["Creditos"] = DBNull.Value; }
                        if (dt["Cargos"].ToString() == "") { dt["Cargos"] = DBNull.Value; }
                        if (dt["CompNalMontoTotal"].ToString() == "") { dt["CompNalMontoTotal"] = DBNull.Value; }
                        if (dt["CFD_CBB_NumFol"].ToString() == "") { dt["CFD_CBB_NumFol"] = DBNull.Value; }
                        if (dt["CompNalOtrMontoTotal"].ToString() == "") { dt["CompNalOtrMontoTotal"] = DBNull.Value; }
                        if (dt["CompExtMontoTotal"].ToString() == "") { dt["CompExtMontoTotal"] = DBNull.Value; }
                        if (dt["ChequeMonto"].ToString() == "") { dt["ChequeMonto"] = DBNull.Value; }
                        if (dt["MetMonto"].ToString() == "") { dt["MetMonto"] = DBNull.Value; }
                        if (dt["TransfFecha"].ToString() == "") { dt["TransfFecha"] = DBNull.Value; }
                        if (dt["TransfMonto"].ToString() == "") { dt["TransfMonto"] = 0; }
                        if (dt["Moneda"].ToString() == "") { dt["Moneda"] = "MXN"; }
                        if (dt["TipCamb"].ToString() == "") { dt["TipCamb"] = 1; }                        
                        tabla.ImportRow(dt);
                        // Pauses at least one millisecond per row, so a full batch of 10,000 rows
                        // spends at least ten seconds here.
                        System.Threading.Thread.Sleep(1);
                        facsincom++;
                    }
                    // Flushes when the batch reaches 10,000 rows or on the last input row.
                    // Example: 25,000 rows give batches of 10,000, 10,000 and 5,000.
                    if (facsincom == total || TablaTemporal.Tables[0].Rows.Count == actuales + 1) {
                        // GetFolio adds the batch size to fol_act, and the new value is then
                        // re-read for the next batch: fol_act 500 and a batch of 3 leave 503. The
                        // counter is advanced before the rows are written, so it stays advanced
                        // even if InsertBulk throws.
                        NumDoc = facsincom;
                        GetFolio(BookName, NumDoc);
                        NumDoc = GetFolioOnly(BookName);                        
                        CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Por favor espere...", MssgDet = string.Format("Guardando Polizas" ) });
                        // The same table serves as source and schema, so no columns are added;
                        // InsertBulk clears its rows on success, so the next batch starts empty.
                        InsertBulk(ref tabla, tabla, HeaderTableName);
                        facsincom = 0;
                    }
                    actuales++;
                }                  
                // Number of input rows processed; when no exception occurs this equals the number
                // of rows written.
                return actuales;
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("SaveResults: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Copies the NumUnIdenPol and NumUnIdenParti values of each input row into TemporalPolizas
        /// in batches of up to 10,000 and returns the row count. The table must already exist, so
        /// CreateTableTemporal has to run first; other input columns are dropped by ImportRow.
        /// </summary>
        public int ImportBulkPolizaTemporal(DataTable TablaTemporal)
        {
            try
            {
                // Untyped columns default to string and carry the names used by TemporalPolizas;
                // an input row lacking one of them leaves it null.
                DataTable dt = new DataTable();
                dt.Columns.Add("NumUnIdenPol");
                dt.Columns.Add("NumUnIdenParti");
                int facsincom = 0;
                int total = 10000;
                int actuales = 0;
                foreach (DataRow item in TablaTemporal.Rows)
                {
                    CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Por favor espere...", MssgDet = string.Format("Polizas Temporales: {0} de {1}", (actuales), (TablaTemporal.Rows.Count)) });
                    if (facsincom < total)
                    {
                        dt.ImportRow(item);
                        System.Threading.Thread.Sleep(1);
                        facsincom++;
                    }
                    // Same flush rule as ImportBulkERP, a full batch or the last row, but no folio
                    // is drawn or assigned here.
                    if (facsincom == total || TablaTemporal.Rows.Count==actuales+1)
                    {
                        CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Por favor espere...", MssgDet = string.Format("Guardando Polizas") });
                        // dt also serves as the schema, so only these two columns are mapped;
                        // InsertBulk empties it afterward for the next batch.
                        InsertBulk(ref dt, dt, "TemporalPolizas");
                        facsincom = 0;
                    }
                    actuales++;
                }
                return actuales;
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("SaveResults: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Writes all rows of dt into the table named by the third parameter inside one
        /// transaction, and clears dt on success. Each schema column is mapped to the destination
        /// column of the same name, and a schema column missing from dt is added to dt so the
        /// mapping has a source. Returns an empty string on success; a failure is rolled back and
        /// rethrown, and the outer handler adds a second "InsertBulk: " prefix.
        /// </summary>
        string InsertBulk(ref DataTable dt, DataTable schema, string BookName)
        {
            try
            {
                using (SqlConnection connection = new SqlConnection(this.ConnectionString))
                {
                    connection.Open();
                    using (SqlTransaction transaccion = connection.BeginTransaction())
                    {                        
                        using (SqlBulkCopy bulkCopy = new SqlBulkCopy(connection, SqlBulkCopyOptions.Default, transaccion))
                        {
                            bulkCopy.DestinationTableName = BookName;
                            // All rows go in one batch, and with the external transaction a
                            // failure rolls back every row of the call.
                            bulkCopy.BatchSize = dt.Rows.Count;
                            // Timeout in seconds, about 2.8 hours.
                            bulkCopy.BulkCopyTimeout = 9999;
                            foreach (DataColumn item in schema.Columns)
                            {
                                bulkCopy.ColumnMappings.Add(item.ColumnName, item.ColumnName);
                                if (!dt.Columns.Contains(item.ColumnName))
                                {
                                    dt.Columns.Add(item.ColumnName, item.DataType);
                                }
                            }
                            try
                            {
                                bulkCopy.WriteToServer(dt);
                                transaccion.Commit();
                            }
                            catch (Exception ex)
                            {
                                transaccion.Rollback();
                                throw new Exception(string.Format("InsertBulk: {0}", ex.Message));
                            }
                            bulkCopy.Close();
                        }
                    }
                    connection.Close();
                }
                // dt is the caller's table object, so clearing its rows empties the batch table
                // the caller reuses; its columns, including any added above, remain.
                dt.Clear();
                return string.Empty;
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("InsertBulk: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Adds the control columns with their types; DataColumnCollection.Add throws if any of
        /// these names already exists. ImportBulkERP leaves CVE_ENC, FHA_CAMBIO, ULTIMOUSR and
        /// ACTUALIZADO null.
        /// </summary>
        void AddColumnsControl(DataTable dt)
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
        /// Returns the current fol_act of an active dbconf_bloq row for BookName without changing
        /// it. With no such row the query returns NULL, and converting DBNull to int throws.
        /// </summary>
        public int GetFolioOnly(string BookName)
        {
            string query = "begin tran declare @fol as int SELECT TOP 1 @fol = fol_act FROM dbconf_bloq where des_bloq = @BookName and estatus = 'A' \r\n                   select @fol commit tran";
            using (SqlConnection connection = new SqlConnection(ConnectionString))
            using (SqlCommand command = new SqlCommand(query, connection))
            {
                command.CommandTimeout = 999;
                command.Parameters.AddWithValue("@BookName", (object)BookName ?? DBNull.Value);
                connection.Open();
                return Convert.ToInt32(command.ExecuteScalar());
            }
        }
        /// <summary>
        /// Reads fol_act and adds numdoc to it in one transaction, returning the value read before
        /// the update: fol_act 500 and numdoc 3 return 500 and leave 503. The update changes every
        /// active row with that des_bloq, while the read takes one row.
        /// </summary>
        public int GetFolio(string BookName, int numdoc)
        {
            string query = "begin tran declare @fol as int SELECT TOP 1 @fol = fol_act FROM dbconf_bloq where des_bloq = @BookName and estatus = 'A' \r\n                   update dbconf_bloq set fol_act = (fol_act + " + numdoc.ToString() + ") where des_bloq = @BookName and estatus = 'A' select @fol commit tran";
            using (SqlConnection connection = new SqlConnection(ConnectionString))
            using (SqlCommand command = new SqlCommand(query, connection))
            {
                command.CommandTimeout = 999;
                command.Parameters.AddWithValue("@BookName", (object)BookName ?? DBNull.Value);
                connection.Open();
                return Convert.ToInt32(command.ExecuteScalar());
            }
        }
        /// <summary>
        /// Returns an empty table carrying the columns of the chosen table, since WHERE 1=0 matches
        /// no row. tipo "1" uses the header table resolved for Book, "2" the detail table, and any
        /// other value uses Book itself as the table name. Any exception, or an empty resolved
        /// name, yields null.
        /// </summary>
        public DataTable GetTableSchema(string Book, string tipo)
        {
            try {
                var book = new CLS_MAESTRA()
                {
                    ConnectionString = ConnectionString
                };
                string tabla = "";
                switch (tipo) {
                    case "1":                        
                        tabla = book.GetHeaderTableName(Book);
                        break;
                    case "2":
                        tabla = book.GetDetailTableName(Book);
                        break;
                    case "3":
                        tabla = Book;
                        break;
                    default:
                        tabla = Book;
                        break;
                }
                if (!string.IsNullOrEmpty(tabla)) {
                    return SqlHelper.ExecuteDatatable(string.Format("SELECT * FROM {0} WHERE 1=0 ", tabla), ConnectionString, 0);
                }                
            } catch (Exception) {
                
            }
            return null;
        }        
        /// <summary>
        /// Deletes header rows one NUM_DOC at a time, with one statement per input row. NUM_DOC
        /// must parse as an integer; a failure stops the loop and the earlier deletes stay done,
        /// since no transaction spans them.
        /// </summary>
        public void Delete(DataTable TablaTemporal)
        {
            try
            {
                int actual=1;
                foreach (DataRow dr in TablaTemporal.Rows)
                {
                    CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = string.Format("Eliminando Poliza {0} de {1}",actual,TablaTemporal.Rows.Count), MssgDet = string.Format("{0}", dr["NUM_DOC"].ToString()) });
                    SqlHelper.ExecuteScalar(string.Format("DELETE FROM {0} WHERE {1}={2};", HeaderTableName, "NUM_DOC", Convert.ToInt32(dr["NUM_DOC"].ToString())), ConnectionString);
                    actual++;
                }
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("Delete: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Returns the key columns and NUM_DOC of header rows whose MESPERIODO equals mes and
        /// ANIOPERIODO equals anio; placeholders {3} and {4} carry mes and anio.
        /// </summary>
        public DataTable GetPolizasExistentes(int mes,int anio)
        {
            try
            {
                SqlConnection con = new SqlConnection(ConnectionString);
                DataTable dt = new DataTable();
                dt = SqlHelper.ExecuteDatatable(string.Format("SELECT NumUnIdenPol,NumUnIdenParti,NUM_DOC FROM {0} WHERE  {1}={3} and {2}={4};", HeaderTableName, "MESPERIODO", "ANIOPERIODO",mes,anio), ConnectionString, 7200);
                con.Dispose();
                con.Close();
                return dt;
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("GetPolizasExistentes: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Returns header rows whose NumUnIdenPol and NumUnIdenParti pair matches a row of
        /// TemporalPolizas, so it depends on that table having been filled by
        /// ImportBulkPolizaTemporal. A key pair that appears several times in TemporalPolizas
        /// returns the header row that many times.
        /// </summary>
        public DataTable GetPolizasExistentes()
        {
            try
            {
                SqlConnection con = new SqlConnection(ConnectionString);
                DataTable dt = new DataTable();
                dt = SqlHelper.ExecuteDatatable(string.Format("SELECT PolData.NUM_DOC,PolData.NumUnIdenPol,PolData.NumUnIdenParti FROM {0} PolData join TemporalPolizas TempPol on PolData.NumUnIdenPol = TempPol.NumUnIdenPol and PolData.NumUnIdenParti=TempPol.NumUnIdenParti;", HeaderTableName), ConnectionString, 7200);
                con.Dispose();
                con.Close();
                return dt;
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("GetPolizasExistentes: {0}", ex.Message));
            }
        }
        /// <summary>
        /// One-row table holding the lowest NUM_DOC of the period, or no rows when the period has
        /// none.
        /// </summary>
        public DataTable GetFirstNum(int mes, int anio)
        {
            try
            {
                SqlConnection con = new SqlConnection(ConnectionString);
                DataTable dt = new DataTable();
                dt = SqlHelper.ExecuteDatatable(string.Format("SELECT top 1 NUM_DOC FROM {0} WHERE {1}={3} and {2}={4} order by NUM_DOC asc;", HeaderTableName, "MESPERIODO", "ANIOPERIODO", mes, anio), ConnectionString, 7200);
                con.Dispose();
                con.Close();
                return dt;
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("GetFirstNum: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Same as GetFirstNum, but returns the highest NUM_DOC of the period.
        /// </summary>
        public DataTable GetLastNum(int mes, int anio)
        {
            try
            {
                SqlConnection con = new SqlConnection(ConnectionString);
                DataTable dt = new DataTable();
                dt = SqlHelper.ExecuteDatatable(string.Format("SELECT top 1 NUM_DOC FROM {0} WHERE {1}={3} and {2}={4} order by NUM_DOC desc;", HeaderTableName, "MESPERIODO", "ANIOPERIODO", mes, anio), ConnectionString, 7200);
                con.Dispose();
                con.Close();
                return dt;
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("GetLastNum: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Creates the nonclustered IX_NUMDOC index on NUM_DOC only if sys.indexes has no index of
        /// that name on the dbo table. A disabled index is still listed there, so this call does
        /// not bring one back.
        /// </summary>
        public void CreateIndex()
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Verificando Datos", MssgDet = "Creando Indices" });
                string query = "";
                query = string.Format("IF NOT EXISTS(SELECT * FROM sys.indexes WHERE name = 'IX_NUMDOC' AND object_id = OBJECT_ID('[dbo].[{0}]')) begin CREATE NONCLUSTERED INDEX IX_NUMDOC on {0} (NUM_DOC);end", HeaderTableName);
                SqlHelper.ExecuteScalar(query, this.ConnectionString,7200);                
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("CreateIndex: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Drops IX_NUMDOC when present; a repeat call does nothing.
        /// </summary>
        public void DeleteIndex()
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Verificando Datos", MssgDet = "Eliminando Indices" });
                string query = "";
                query = string.Format("IF EXISTS(SELECT * FROM sys.indexes  WHERE name = 'IX_NUMDOC' AND object_id = OBJECT_ID('[dbo].[{0}]')) begin DROP INDEX [IX_NUMDOC] ON [dbo].[{0}];end", HeaderTableName);
                SqlHelper.ExecuteScalar(query, this.ConnectionString,7200);                
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("DeleteIndex: {0}", ex.Message));
            }
        }
        /// <summary>
        /// REBUILD re-enables an index left disabled by DisableIndex and builds it over the rows
        /// inserted in the meantime.
        /// </summary>
        public void EnableIndex()
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Verificando Datos", MssgDet = "Eliminando Indices" });
                string query = "";
                query = string.Format("IF EXISTS(SELECT * FROM sys.indexes  WHERE name = 'IX_NUMDOC' AND object_id = OBJECT_ID('[dbo].[{0}]')) begin ALTER INDEX [IX_NUMDOC] ON [dbo].[{0}] REBUILD;end", HeaderTableName);
                SqlHelper.ExecuteScalar(query, this.ConnectionString,7200);                
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("EnableIndex: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Disables IX_NUMDOC when it exists; SQL Server then stops maintaining it, and queries
        /// stop using it until EnableIndex rebuilds it. Its definition remains, so CreateIndex will
        /// not replace it.
        /// </summary>
        public void DisableIndex()
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Verificando Datos", MssgDet = "Eliminando Indices" });
                string query = "";
                query = string.Format("IF EXISTS(SELECT * FROM sys.indexes  WHERE name = 'IX_NUMDOC' AND object_id = OBJECT_ID('[dbo].[{0}]')) begin ALTER INDEX [IX_NUMDOC] ON [dbo].[{0}] DISABLE;end", HeaderTableName);
                SqlHelper.ExecuteScalar(query, this.ConnectionString,7200);                
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("DisableIndex: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Creates dbo.TemporalPolizas with two NVARCHAR(MAX) key columns only when it is absent;
        /// an existing table keeps its rows, and the join in GetPolizasExistentes still sees them.
        /// </summary>
        public void CreateTableTemporal()
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Verificando Datos", MssgDet = "Creando Tablas Temporales" });
                string query = "";
                query = "IF OBJECT_ID(N'dbo.TemporalPolizas', N'U') IS NULL BEGIN Create Table TemporalPolizas (NumUnIdenPol NVARCHAR(MAX), NumUnIdenParti NVARCHAR(MAX)) END";
                SqlHelper.ExecuteNonQuery(query,this.ConnectionString,7200);
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("CreateTableTemporal: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Drops TemporalPolizas when present, so the next CreateTableTemporal starts with an empty
        /// table.
        /// </summary>
        public void DropTableTemporal()
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Verificando Datos", MssgDet = "Eliminando Tablas Temporales" });
                string query = "";
                query = string.Format("IF OBJECT_ID(N'dbo.TemporalPolizas', N'U') IS NOT NULL BEGIN DROP Table TemporalPolizas END");
                SqlHelper.ExecuteNonQuery(query, this.ConnectionString,7200);
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("CreateTableTemporal: {0}", ex.Message));
            }
        }        
    }    
}
