/*
 * Bulk-loads rows into the header table of the ContaNET_NewPolizasSAT book, numbering them from
 * the fol_act counter in dbconf_bloq. It also stages identifier pairs in TemporalPolizas, finds
 * existing header rows by period or by a join with that staging table, deletes rows by NUM_DOC and
 * manages the IX_NUMDOC index. The constructor sets ConnectionString and HeaderTableName, which
 * the other methods share. Both import methods buffer up to 10,000 rows and hand each batch to
 * InsertBulk, which writes it in one transaction and then clears the buffer so it can be refilled.
 * CreateTableTemporal must run before ImportBulkPolizaTemporal and the parameterless
 * GetPolizasExistentes.
 */
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.PROCNASA.BackgroundTask;
using LORVAVEX.PROCNASA.DataAccess;
using static LORVAVEX.PROCNASA.GLOBAL;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Threading;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer
{
    /// <summary>
    /// Each method that reaches the database reads ConnectionString, and the header-table queries
    /// also read HeaderTableName; the row buffers live only inside each import call.
    /// </summary>
    internal class CLS_ContabilidadPolizasSATDAL
    {
        public string ConnectionString { get; set; }
        /// <summary>
        /// The import, delete, index and staging-table methods call FireEvent on this without a
        /// null check, so it must be assigned before them; otherwise the NullReferenceException
        /// surfaces wrapped in that method's own exception.
        /// </summary>
        public CLS_BackgroundCallBack CallBack { get; set; } = null;
        /// <summary>
        /// Used both to look up the header table and as the des_bloq key of the folio counter in
        /// dbconf_bloq.
        /// </summary>
        public const string BookName = "ContaNET_NewPolizasSAT";
        public CLS_MAESTRA MaestraDAL;

        /// <summary>
        /// Resolved once in the constructor and stays null when no connection string was available;
        /// Delete, the period queries and the index methods splice it into their SQL text.
        /// </summary>
        private string HeaderTableName;

        /// <summary>
        /// ConnectionString is still null when this runs, so it is taken from the global
        /// configuration; MaestraDAL and HeaderTableName are set only when that value is non-empty,
        /// and assigning ConnectionString later does not recompute HeaderTableName.
        /// </summary>
        public CLS_ContabilidadPolizasSATDAL()
        {
            if (string.IsNullOrEmpty(this.ConnectionString))
            {
                if (!string.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString))
                {
                    this.ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString;
                }
            }

            if (!string.IsNullOrEmpty(this.ConnectionString))
            {
                MaestraDAL = new CLS_MAESTRA();
                this.HeaderTableName = this.MaestraDAL.GetHeaderTableName(BookName);
            }
        }

        /// <summary>
        /// Numbers and stamps each row of the first table, copies it into a buffer shaped like the
        /// header table, and bulk-inserts the buffer every 10,000 rows and at the last row; returns
        /// the number of input rows processed. Example: with fol_act at 500 and 3 rows, NUM_DOC
        /// becomes 500, 501 and 502, and the flush on the third row advances fol_act by 3 to 503,
        /// where the next batch starts.
        /// </summary>
        public int ImportBulkERP(DataSet TablaTemporal)
        {
            try
            {

                // Adds the control columns to the caller's table itself; the input must not
                // already contain any of them, or DataColumnCollection.Add throws
                // DuplicateNameException.
                this.AddColumnsControl(TablaTemporal.Tables[0]);

                int folio = 0;
                // First number for this batch; the counter in dbconf_bloq is only advanced at
                // flush time, by the batch's row count.
                folio = this.GetFolioOnly(BookName);

                // Empty table with the header table's columns; ImportRow copies values by column
                // name, so input columns the header table lacks are dropped. If the schema lookup
                // fails this is null, and the first ImportRow throws.
                var dt = this.GetTableSchema(BookName,"1");

                CoreFoundation.eBOOK.BusinessLayer.CLS_Book book = new CoreFoundation.eBOOK.BusinessLayer.CLS_Book();
                // Supplies the book Id written to CVE_BLOQ on every row.
                CoreFoundation.eBook.EntityObjects.CLS_BookInfo book_info = book.GetBook(BookName);

                int contador = 0;
                int totalRegistros = 10000; //Total de resgistros por lote que se enviarÃ¡ a la base 

                int ContadorRegistrosProcesados = 0;

                // The progress text shows the count processed before this row, so it starts at 0.
                foreach (DataRow Row in TablaTemporal.Tables[0].Rows)
                {

                    this.CallBack.FireEvent(new CLS_BackgroundResponseInfo
                    {
                        StepCustom = "SHOWSPLASH",
                        MssgGral = "Por favor espere...",
                        MssgDet = string.Format("Importando Polizas: {0} de {1}", ContadorRegistrosProcesados, TablaTemporal.Tables[0].Rows.Count)
                    });



                    // Always true at this point, because contador is reset to 0 as soon as it
                    // reaches totalRegistros; every input row is therefore copied.
                    if (contador < totalRegistros)
                    {
                        Row["CVE_BLOQ"] = book_info.Id;
                        // Written as text in this format into the DateTime column that
                        // AddColumnsControl created.
                        Row["FHA_ALTA"] = DateTime.Now.ToString("yyyy-MM-dd H:mm:ss");
                        Row["USUARIO"] = gUsuario.Iniciales;
                        Row["NUMDOCPADRE"] = 0;
                        Row["BLQPADRE"] = 0;
                        Row["CONT_ENC"] = 1;
                        // folio is the counter value read at the start of the batch, so the rows
                        // in a batch get consecutive numbers.
                        Row["NUM_DOC"] = (folio + contador);

                        // Empty text in these columns becomes null before ImportRow, so the
                        // destination never receives an empty string; TransfMonto, Moneda and
                        // TipCamb get the defaults 0, MXN and 1 instead.
                        if (Row["ChequeFecha"].ToString() == "") { Row["ChequeFecha"] = null; }
                        if (Row["MetFecha"].ToString() == "") { Row["MetFecha"] = null; }
                        if (Row["Creditos"].ToString() == "") { Row["Creditos"] = null; }
                        if (Row["Cargos"].ToString() == "") { Row["Cargos"] = null; }
                        if (Row["CompNalMontoTotal"].ToString() == "") { Row["CompNalMontoTotal"] = null; }
                        if (Row["CFD_CBB_NumFol"].ToString() == "") { Row["CFD_CBB_NumFol"] = null; }
                        if (Row["CompNalOtrMontoTotal"].ToString() == "") { Row["CompNalOtrMontoTotal"] = null; }
                        if (Row["CompExtMontoTotal"].ToString() == "") { Row["CompExtMontoTotal"] = null; }
                        if (Row["ChequeMonto"].ToString() == "") { Row["ChequeMonto"] = null; }
                        if (Row["MetMonto"].ToString() == "") { Row["MetMonto"] = null; }
                        if (Row["TransfFecha"].ToString() == "") { Row["TransfFecha"] = null; }
                        if (Row["TransfMonto"].ToString() == "") { Row["TransfMonto"] = 0; }
                        if (Row["Moneda"].ToString() == "") { Row["Moneda"] = "MXN"; }
                        if (Row["TipCamb"].ToString() == "") { Row["TipCamb"] = 1; }


                        dt.ImportRow(Row);
                        Thread.Sleep(1);
                        contador++;
                    }

                    // Flushes when the buffer holds 10,000 rows or when this is the last input
                    // row, that is, when the processed count plus this row equals the total.
                    // Example: with 25,000 rows, flushes happen after rows 10,000, 20,000 and
                    // 25,000.
                    if (contador == totalRegistros || TablaTemporal.Tables[0].Rows.Count == ContadorRegistrosProcesados + 1)
                    {
                        // folio now holds the batch size: GetFolio adds it to fol_act, and the
                        // re-read gives the first number of the next batch.
                        folio = contador;

                        this.GetFolio(BookName, folio);
                        folio = this.GetFolioOnly(BookName);

                        this.CallBack.FireEvent(new CLS_BackgroundResponseInfo
                        {
                            StepCustom = "SHOWSPLASH",
                            MssgGral = "Por favor espere...",
                            MssgDet = string.Format("Guardando Polizas")
                        });

                        // fol_act has already been advanced when this insert runs; InsertBulk
                        // clears dt's rows after committing, so the same buffer is refilled for
                        // the next batch.
                        this.InsertBulk(ref dt, dt, this.HeaderTableName);
                        contador = 0;
                    }
                    ContadorRegistrosProcesados++;
                }
                // With an empty first table the loop is skipped and 0 is returned, after only the
                // initial folio read.
                return ContadorRegistrosProcesados;
            }
            catch (Exception ex)
            {
                // Only the message is kept; a failure from InsertBulk arrives here with its own
                // prefixes inside this one.
                throw new Exception(string.Format("SaveResults: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Copies only the NumUnIdenPol and NumUnIdenParti values of each row into a two-column
        /// buffer and bulk-inserts it into TemporalPolizas in batches of 10,000, with the same
        /// flush rule as ImportBulkERP; returns the number of rows processed. TemporalPolizas must
        /// already exist.
        /// </summary>
        public int ImportBulkPolizaTemporal(DataTable TablaTemporal)
        {
            try
            {
                DataTable dt = new DataTable();

                // Untyped, that is string, columns; ImportRow fills them by name from each input
                // row.
                dt.Columns.Add("NumUnIdenPol");
                dt.Columns.Add("NumUnIdenParti");

                int contador = 0;
                int totalRegistros = 10000; //Total de resgistros por lote que se enviarÃ¡ a la base 

                int ContadorRegistrosProcesados = 0;

                foreach (DataRow Row in TablaTemporal.Rows)
                {

                    this.CallBack.FireEvent(new CLS_BackgroundResponseInfo
                    {
                        StepCustom = "SHOWSPLASH",
                        MssgGral = "Por favor espere...",
                        MssgDet = string.Format("Polizas Temporales: {0} de {1}", ContadorRegistrosProcesados, TablaTemporal.Rows.Count)
                    });

                    if (contador < totalRegistros)
                    {
                        dt.ImportRow(Row);
                        Thread.Sleep(1);
                        contador++;
                    }

                    if (contador == totalRegistros || TablaTemporal.Rows.Count == ContadorRegistrosProcesados + 1)
                    {

                        this.CallBack.FireEvent(new CLS_BackgroundResponseInfo
                        {
                            StepCustom = "SHOWSPLASH",
                            MssgGral = "Por favor espere...",
                            MssgDet = string.Format("Guardando Polizas")
                        });

                        // The buffer is also passed as the schema, so InsertBulk maps exactly
                        // these two columns.
                        this.InsertBulk(ref dt, dt, "TemporalPolizas");
                        contador = 0;
                    }
                    ContadorRegistrosProcesados++;

                }
                return ContadorRegistrosProcesados;
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("SaveResults: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Writes every row of dt into the table named by the parameter, which hides the class
        /// constant, as one SqlBulkCopy batch inside one transaction. Each column of schema is
        /// mapped to the destination column of the same name, and dt's rows are cleared afterwards.
        /// Always returns an empty string; a failure surfaces as an exception prefixed
        /// "InsertBulk:" twice, because both catches wrap it.
        /// </summary>
        private string InsertBulk(ref DataTable dt, DataTable schema, string BookName)
        {
            try
            {
                using (var sqlConnection = new SqlConnection(this.ConnectionString))
                {
                    sqlConnection.Open();
                    using (var transaction = sqlConnection.BeginTransaction())
                    {
                        using (var bulkCopy = new SqlBulkCopy(sqlConnection, SqlBulkCopyOptions.Default, transaction))
                        {
                            bulkCopy.DestinationTableName = BookName;
                            // The whole table goes to the server in a single batch.
                            bulkCopy.BatchSize = dt.Rows.Count;
                            // SqlBulkCopy.BulkCopyTimeout is in seconds.
                            bulkCopy.BulkCopyTimeout = 9999;

                            foreach (DataColumn column in schema.Columns)
                            {
                                bulkCopy.ColumnMappings.Add(column.ColumnName, column.ColumnName);
                                // Adds each schema column that dt lacks, with the schema's type,
                                // so every mapping has a source column; existing rows hold DBNull
                                // in it. When schema is dt itself nothing is added.
                                if (!dt.Columns.Contains(column.ColumnName))
                                {
                                    dt.Columns.Add(column.ColumnName, column.DataType);
                                }
                            }
                            try
                            {
                                bulkCopy.WriteToServer(dt);
                                transaction.Commit();
                            }
                            catch (Exception ex)
                            {
                                // Rolling back undoes any partial write, so the destination gets
                                // all of the batch or none of it.
                                transaction.Rollback();
                                throw new Exception(string.Format("InsertBulk: {0}", ex.Message));
                            }
                            bulkCopy.Close();
                        }
                    }
                    sqlConnection.Close();
                }
                // Only the rows are removed; columns added above stay on the caller's table.
                dt.Clear();
                return string.Empty;
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("InsertBulk: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Adds eleven typed control columns. ImportBulkERP assigns seven of them, while CVE_ENC,
        /// FHA_CAMBIO, ULTIMOUSR and ACTUALIZADO stay DBNull.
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
        /// Reads fol_act from the first active (estatus 'A') dbconf_bloq row whose des_bloq
        /// matches, without changing it. Quotes are doubled because the name is spliced into the
        /// SQL text, and a null name is treated as empty.
        /// </summary>
        public int GetFolioOnly(string BookName)
        {
            string bookName = (BookName ?? string.Empty).Replace("'", "''");
            return Convert.ToInt32(
                        LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(
                            "begin tran declare @fol as int SELECT TOP 1 @fol = fol_act FROM dbconf_bloq where des_bloq = '" + bookName + "' and estatus = 'A' \r\n" +
                            "                   select @fol commit tran"
                            , ConnectionString, 999)
                        );
        }
        /// <summary>
        /// Returns the current fol_act and, in the same transaction, adds numdoc to it, which
        /// reserves numdoc numbers; the update applies to every active matching row. Example:
        /// fol_act 500 with numdoc 3 returns 500 and leaves 503. ImportBulkERP ignores the return
        /// value and re-reads the counter with GetFolioOnly.
        /// </summary>
        public int GetFolio(string BookName, int numdoc)
        {
            string bookName = (BookName ?? string.Empty).Replace("'", "''");
            return Convert.ToInt32(
                        LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(
                            "begin tran declare @fol as int SELECT TOP 1 @fol = fol_act FROM dbconf_bloq where des_bloq = '" + bookName + "' and estatus = 'A' \r\n" +
                            "                   update dbconf_bloq set fol_act = (fol_act + " + numdoc.ToString() + ") where des_bloq = '" + bookName + "' and estatus = 'A' select @fol commit tran"
                            , ConnectionString, 999)
                        );
        }
        /// <summary>
        /// Returns an empty table carrying the columns of the chosen table: tipo "1" picks the
        /// book's header table, "2" its detail table, and any other value treats Book as the table
        /// name itself. Returns null when the name resolves empty or when anything throws, since
        /// all errors are swallowed.
        /// </summary>
        public DataTable GetTableSchema(string Book, string tipo)
        {
            try
            {
                CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA gMaestra = new CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA();
                gMaestra.ConnectionString = ConnectionString;
                string TableSchema = "";

                switch (tipo)
                {
                    case "1":
                        TableSchema = gMaestra.GetHeaderTableName(Book);
                        break;
                    case "2":
                        TableSchema = gMaestra.GetDetailTableName(Book);
                        break;
                    case "3":
                        TableSchema = Book;
                        break;
                    default:
                        TableSchema = Book;
                        break;
                }

                if (!string.IsNullOrEmpty(TableSchema))
                {
                    // WHERE 1=0 matches no row, so only the column structure comes back.
                    return SqlHelper.ExecuteDatatable(string.Format("SELECT * FROM {0} WHERE 1=0 ", TableSchema), ConnectionString, 0);
                }
            }
            catch (Exception)
            {
            }
            return null;
        }
        /// <summary>
        /// Deletes the header rows whose NUM_DOC equals each input row's NUM_DOC, one statement per
        /// row with no transaction spanning the loop, so rows deleted before a failure stay
        /// deleted.
        /// </summary>
        public void Delete(DataTable TablaTemporal)
        {
            try
            {

                // Starts at 1 because the message names the row currently being deleted.
                int ContadorRegistrosProcesados = 1;

                foreach (DataRow Row in TablaTemporal.Rows)
                {
                    this.CallBack.FireEvent(new CLS_BackgroundResponseInfo
                    {
                        StepCustom = "SHOWSPLASH",
                        MssgGral = string.Format("Eliminando Poliza {0} de {1}", ContadorRegistrosProcesados, TablaTemporal.Rows.Count),
                        MssgDet = string.Format("{0}", Row["NUM_DOC"].ToString())
                    });

                    // NUM_DOC is parsed to int before it goes into the SQL text; a non-numeric
                    // value throws and ends the loop.
                    SqlHelper.ExecuteScalar(string.Format("DELETE FROM {0} WHERE {1}={2};", HeaderTableName, "NUM_DOC", Convert.ToInt32(Row["NUM_DOC"].ToString())), ConnectionString);

                    ContadorRegistrosProcesados++;
                }
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("Delete: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Returns the identifier pair and NUM_DOC of header rows whose MESPERIODO equals mes and
        /// ANIOPERIODO equals anio (format slots {3} and {4}); the table is empty when none match.
        /// </summary>
        public DataTable GetPolizasExistentes(int mes, int anio)
        {
            try
            {
                SqlConnection connection = new SqlConnection(this.ConnectionString);

                DataTable dt = new DataTable();

                dt = SqlHelper.ExecuteDatatable(
                    string.Format("SELECT NumUnIdenPol,NumUnIdenParti,NUM_DOC FROM {0} WHERE  {1}={3} and {2}={4};",
                    HeaderTableName,
                    "MESPERIODO",
                    "ANIOPERIODO",
                    mes,
                    anio), this.ConnectionString, 7200);

                connection.Dispose();
                connection.Close();

                return dt;
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("GetPolizasExistentes: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Returns header rows whose NumUnIdenPol and NumUnIdenParti both match a row in
        /// TemporalPolizas, so that table must exist and be loaded first. A header row that matches
        /// several staged rows appears once per match.
        /// </summary>
        public DataTable GetPolizasExistentes()
        {
            try
            {
                SqlConnection connection = new SqlConnection(this.ConnectionString);

                DataTable dt = new DataTable();

                dt = SqlHelper.ExecuteDatatable(
                    string.Format("SELECT PolData.NUM_DOC,PolData.NumUnIdenPol,PolData.NumUnIdenParti FROM {0} PolData join TemporalPolizas TempPol on PolData.NumUnIdenPol = TempPol.NumUnIdenPol and PolData.NumUnIdenParti=TempPol.NumUnIdenParti;",
                    HeaderTableName), this.ConnectionString, 7200);

                connection.Dispose();
                connection.Close();

                return dt;
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("GetPolizasExistentes: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Single-row table with the lowest NUM_DOC of the period, or no rows when the period has
        /// none.
        /// </summary>
        public DataTable GetFirstNum(int mes, int anio)
        {
            try
            {
                SqlConnection connection = new SqlConnection(this.ConnectionString);

                DataTable dt = new DataTable();

                dt = SqlHelper.ExecuteDatatable(
                    string.Format("SELECT top 1 NUM_DOC FROM {0} WHERE {1}={3} and {2}={4} order by NUM_DOC asc;",
                    HeaderTableName,
                    "MESPERIODO",
                    "ANIOPERIODO",
                    mes,
                    anio), this.ConnectionString, 7200);

                connection.Dispose();
                connection.Close();

                return dt;
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("GetFirstNum: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Same query in descending order, giving the highest NUM_DOC of the period.
        /// </summary>
        public DataTable GetLastNum(int mes, int anio)
        {
            try
            {
                SqlConnection connection = new SqlConnection(this.ConnectionString);

                DataTable dt = new DataTable();

                dt = SqlHelper.ExecuteDatatable(
                    string.Format("SELECT top 1 NUM_DOC FROM {0} WHERE {1}={3} and {2}={4} order by NUM_DOC desc;",
                    HeaderTableName,
                    "MESPERIODO",
                    "ANIOPERIODO",
                    mes,
                    anio), this.ConnectionString, 7200);

                connection.Dispose();
                connection.Close();

                return dt;
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("GetLastNum: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Creates the nonclustered IX_NUMDOC on NUM_DOC only when the header table has no index of
        /// that name, so repeated calls change nothing.
        /// </summary>
        public void CreateIndex()
        {
            try
            {
                this.CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = "Verificando Datos",
                    MssgDet = "Creando Indices"
                });

                string indices = string.Format("IF NOT EXISTS(SELECT * FROM sys.indexes WHERE name = 'IX_NUMDOC' AND object_id = OBJECT_ID('[dbo].[{0}]')) begin CREATE NONCLUSTERED INDEX IX_NUMDOC on {0} (NUM_DOC);end", HeaderTableName);
                SqlHelper.ExecuteScalar(indices, ConnectionString,7200);
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("CreateIndex: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Drops IX_NUMDOC if present; a missing index is not an error.
        /// </summary>
        public void DeleteIndex()
        {
            try
            {
                this.CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = "Verificando Datos",
                    MssgDet = "Eliminando Indices"
                });

                string indices = string.Format("IF EXISTS(SELECT * FROM sys.indexes  WHERE name = 'IX_NUMDOC' AND object_id = OBJECT_ID('[dbo].[{0}]')) begin DROP INDEX [IX_NUMDOC] ON [dbo].[{0}];end", HeaderTableName);
                SqlHelper.ExecuteScalar(indices, ConnectionString, 7200);
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("DeleteIndex: {0}", ex.Message));
            }
        }
        /// <summary>
        /// REBUILD brings a disabled IX_NUMDOC back into use and refreshes it; nothing happens when
        /// the index is absent.
        /// </summary>
        public void EnableIndex()
        {
            try
            {
                this.CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = "Verificando Datos",
                    MssgDet = "Eliminando Indices"
                });

                string indices = string.Format("IF EXISTS(SELECT * FROM sys.indexes  WHERE name = 'IX_NUMDOC' AND object_id = OBJECT_ID('[dbo].[{0}]')) begin ALTER INDEX [IX_NUMDOC] ON [dbo].[{0}] REBUILD;end", HeaderTableName);
                SqlHelper.ExecuteScalar(indices, ConnectionString, 7200);
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("EnableIndex: {0}", ex.Message));
            }
        }
        /// <summary>
        /// DISABLE keeps the index definition, but SQL Server stops maintaining the index until
        /// EnableIndex rebuilds it; nothing happens when it is absent.
        /// </summary>
        public void DisableIndex()
        {
            try
            {
                this.CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = "Verificando Datos",
                    MssgDet = "Eliminando Indices"
                });

                string indices = string.Format("IF EXISTS(SELECT * FROM sys.indexes  WHERE name = 'IX_NUMDOC' AND object_id = OBJECT_ID('[dbo].[{0}]')) begin ALTER INDEX [IX_NUMDOC] ON [dbo].[{0}] DISABLE;end", HeaderTableName);
                SqlHelper.ExecuteScalar(indices, ConnectionString, 7200);
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("DisableIndex: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Creates dbo.TemporalPolizas with two NVARCHAR(MAX) columns only if it is missing; an
        /// existing table keeps its rows.
        /// </summary>
        public void CreateTableTemporal()
        {
            try
            {
                this.CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = "Verificando Datos",
                    MssgDet = "Creando Tablas Temporales"
                });

                string Table = string.Format("IF OBJECT_ID(N'dbo.TemporalPolizas', N'U') IS NULL BEGIN Create Table TemporalPolizas (NumUnIdenPol NVARCHAR(MAX), NumUnIdenParti NVARCHAR(MAX)) END");
                SqlHelper.ExecuteNonQuery(Table, ConnectionString, 7200);
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("CreateTableTemporal: {0}", ex.Message));
            }
        }
        /// <summary>
        /// Removes the staging table with all its pairs; the join in GetPolizasExistentes() then
        /// fails until CreateTableTemporal runs again.
        /// </summary>
        public void DropTableTemporal()
        {
            try
            {
                this.CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = "Verificando Datos",
                    MssgDet = "Eliminando Tablas Temporales"
                });

                string Table = string.Format("IF OBJECT_ID(N'dbo.TemporalPolizas', N'U') IS NOT NULL BEGIN DROP Table TemporalPolizas END");
                SqlHelper.ExecuteNonQuery(Table, ConnectionString, 7200);
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("CreateTableTemporal: {0}", ex.Message));
            }
        }
    }
}
