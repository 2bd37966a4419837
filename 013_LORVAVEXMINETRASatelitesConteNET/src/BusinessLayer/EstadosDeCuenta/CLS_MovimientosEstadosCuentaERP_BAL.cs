/*
 * Registers a statement-movement book template with twenty fields, then bulk-imports Excel files
 * queued in an in-memory file table, choosing the target book from each sheet's column count.
 * Callers build the table with CreateFileTable, queue paths with AddFile, set CallBack and then
 * run Import. Import walks the queued rows and calls ImportFile for each one not yet marked
 * imported. ImportFile reads the first sheet and converts each row with CreateDataRow (20 or more
 * columns) or CreateDataRowPT (exactly 19 columns). It stages the rows in a bulk buffer, commits
 * them and reports progress through CallBack events tagged with the file's table position.
 */
#region NameSpaces
using System;
using System.Linq;
using LORVAVEX.PROCNASA.BackgroundTask;
using System.IO;
using System.Data;
#endregion


namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta
{
    /// <summary>
    /// Several members depend on call order: dtFiles stays null until CreateFileTable runs, so
    /// AddFile and Import throw NullReferenceException before it. CallBack is dereferenced without
    /// a null check by Import and ImportFile.
    /// </summary>
    public class CLS_MovimientosEstadosCuentaERP_BAL
    {

        #region Constantes
        /// <summary>
        /// Copied into the template's Version by GetBookStructure.
        /// </summary>
        public const string TemplateVersion = "1.0.0.0";
        /// <summary>
        /// Used as the book name, the template description and the bulk book key for files with 20
        /// or more columns, so these must stay identical.
        /// </summary>
        public const string BookName = "MovimientosEstadosCuentaERP";
        #endregion

        #region Atributos
        private DataLayer.EstadosDeCuenta.CLS_MovimientosEstadosCuentaERP_DAL MovimientosEstadosCuentaERPDAL;
        #endregion

        #region Propiedades

        public string ConnectionString { get; set; }
        /// <summary>
        /// Receives every splash, progress, message, finish and error event raised during an
        /// import; it must be assigned before Import is called.
        /// </summary>
        public CLS_BackgroundCallBack CallBack;
        /// <summary>
        /// Import queue. Each row holds a file path and an Imported flag. ImportFile sets Imported
        /// to true only after a successful Commit, so failed or rejected files are tried again on
        /// the next Import.
        /// </summary>
        public DataTable dtFiles;

        /// <summary>
        /// Position in dtFiles of the file being imported. It is sent as IntValue in each event so
        /// the listener can tell which file the event belongs to, and ImportFile uses it to mark
        /// that row as imported.
        /// </summary>
        public int IndexFile = 0;

        #endregion

        #region Constructores
        public CLS_MovimientosEstadosCuentaERP_BAL()
        {
            MovimientosEstadosCuentaERPDAL = new DataLayer.EstadosDeCuenta.CLS_MovimientosEstadosCuentaERP_DAL();
        }
        #endregion

        #region Métodos

        /// <summary>
        /// Bundles the book description, a "Definition" status and the template from
        /// GetTemplateFields into a book structure for the given assembly. Nothing is stored; a new
        /// structure is built on every call.
        /// </summary>
        public CoreFoundation.eBook.BusinessLayer.CLS_BookStructure GetBookStructure(string AssemblyName)
        {

            try
            {
                // Llenar la información del Libro
                CoreFoundation.eBook.EntityObjects.CLS_BookInfo BookInfo = new CoreFoundation.eBook.EntityObjects.CLS_BookInfo();
                BookInfo.Name = BookName;
                BookInfo.Description = "Almacena los movimientos estados de cuenta ERP";
                BookInfo.IsForModule = true;
                BookInfo.Status = CoreFoundation.eBook.EntityObjects.CLS_BookInfo.eStatus.Definition;
                // Llenar la plantilla del libro
                CoreFoundation.eBook.BusinessLayer.CLS_Template template = new CoreFoundation.eBook.BusinessLayer.CLS_Template();

                template.Version = TemplateVersion;
                template.Description = BookName;
                template.Fields = GetTemplateFields();

                // Crear la estructura del libro 
                CoreFoundation.eBook.BusinessLayer.CLS_BookStructure BookStructure;
                BookStructure = new CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName,
                                                                                         BookInfo,
                                                                                         "Book para Movimientos de Estados de Cuenta ERP",
                                                                                         template);
                // Regresar los datos del Libro
                return BookStructure;
            }
            catch (Exception ex)
            {
                // Only the inner message survives, prefixed with the method name; the original
                // exception type and stack trace are lost.
                throw new Exception(string.Format("GetBookStructure: {0}", ex.Message)); ;
            }
        }

        /// <summary>
        /// Builds a new collection of twenty field definitions on each call, one per column that
        /// CreateDataRow fills. Each field gets a type, its mandatory flag, an optional Length and
        /// a screen position. The order here is not the order of the Excel columns; the mapping to
        /// sheet positions lives only in CreateDataRow.
        /// </summary>
        public CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection GetTemplateFields()
        {
            CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection Template = new CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection();


            // Fields are placed in three screen columns at X = 5, 300 and 600, with rows spaced 25
            // apart starting at Y = 5. TabIndex grows by 4 per field in the order the fields are
            // added, so 0, 4, 8 up to 76 for the twentieth field.
            CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields field = new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields();
            // Takes the first character of the literal, giving the char 'E'.
            field.SectionType = "E".ToCharArray()[0];
            field.FieldType = "TEXTO";
            field.FieldName = "BancoOrigen";
            field.Description = "Banco Origen";
            field.Coord_X = 5;
            field.Coord_Y = 5;
            field.isMandatory = true;
            field.Length = 200;
            field.BaseField = 1;
            field.Width = 112;
            field.TabIndex = 0;
            Template.Add(field);

            field = new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields();
            field.SectionType = "E".ToCharArray()[0];
            field.FieldType = "NUMERO";
            field.FieldName = "NumeroCuentaOrigen";
            field.Description = "Número de Cuenta Origen";
            field.Coord_X = 5;
            field.Coord_Y = 30;
            field.isMandatory = true;
            field.BaseField = 2;
            field.Width = 112;
            field.TabIndex = 4;
            Template.Add(field);

            field = new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields();
            field.SectionType = "E".ToCharArray()[0];
            field.FieldType = "TEXTO";
            field.FieldName = "BancoDestino";
            field.Description = "Banco Destino";
            field.Coord_X = 5;
            field.Coord_Y = 55;
            field.Length = 200;
            field.isMandatory = false;
            field.BaseField = 1;
            field.Width = 112;
            field.TabIndex = 8;
            Template.Add(field);

            field = new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields();
            field.SectionType = "E".ToCharArray()[0];
            field.FieldType = "NUMERO";
            field.FieldName = "NumeroCuentaDestino";
            field.Description = "Número de Cuenta Destino";
            field.Coord_X = 5;
            field.Coord_Y = 80;
            field.isMandatory = false;
            field.BaseField = 2;
            field.Width = 112;
            field.TabIndex = 12;
            Template.Add(field);

            field = new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields();
            field.SectionType = "E".ToCharArray()[0];
            field.FieldType = "TEXTO";
            field.FieldName = "CLABEDestino";
            field.Description = "CLABE Destino";
            field.Coord_X = 5;
            field.Coord_Y = 105;
            field.Length = 50;
            field.isMandatory = false;
            field.BaseField = 2;
            field.Width = 112;
            field.TabIndex = 16;
            Template.Add(field);

            field = new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields();
            field.SectionType = "E".ToCharArray()[0];
            field.FieldType = "NUMERO";
            field.FieldName = "Importe";
            field.Description = "Importe";
            field.Coord_X = 5;
            field.Coord_Y = 130;
            field.isMandatory = true;
            field.BaseField = 3;
            field.Width = 112;
            field.TabIndex = 20;
            Template.Add(field);

            field = new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields();
            field.SectionType = "E".ToCharArray()[0];
            field.FieldType = "TEXTO";
            field.FieldName = "Moneda";
            field.Description = "Moneda";
            field.Coord_X = 5;
            field.Coord_Y = 155;
            field.Length = 10;
            field.isMandatory = true;
            field.BaseField = 4;
            field.Width = 112;
            field.TabIndex = 24;
            Template.Add(field);

            field = new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields();
            field.SectionType = "E".ToCharArray()[0];
            field.FieldType = "NUMERO";
            field.FieldName = "TipoCambio";
            field.Description = "Tipo de Cambio";
            field.Coord_X = 5;
            field.Coord_Y = 180;
            field.isMandatory = false;
            field.BaseField = 4;
            field.Width = 112;
            field.TabIndex = 28;
            Template.Add(field);

            field = new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields();
            field.SectionType = "E".ToCharArray()[0];
            field.FieldType = "FECHA";
            field.FieldName = "FechaMovimientoBanco";
            field.Description = "Fecha del Movimiento";
            field.Coord_X = 5;
            field.Coord_Y = 205;
            field.isMandatory = true;
            field.BaseField = 4;
            field.Width = 112;
            field.TabIndex = 32;
            Template.Add(field);

            field = new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields();
            field.SectionType = "E".ToCharArray()[0];
            field.FieldType = "TEXTO";
            field.FieldName = "Texto";
            field.Description = "Texto";
            field.Coord_X = 5;
            field.Coord_Y = 130;
            // The widest field in the template; the other text fields allow between 10 and 200
            // characters.
            field.Length = 4000;
            field.isMandatory = true;
            field.BaseField = 4;
            field.Width = 112;
            field.TabIndex = 36;
            Template.Add(field);

            field = new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields();
            field.SectionType = "E".ToCharArray()[0];
            field.FieldType = "TEXTO";
            field.FieldName = "TipoMovimiento";
            field.Description = "Tipo de Movimiento";
            // First field of the second screen column; Y restarts at 5 for each column.
            field.Coord_X = 300;
            field.Coord_Y = 5;
            field.Length = 20;
            field.isMandatory = false;
            field.BaseField = 4;
            field.Width = 112;
            field.TabIndex = 40;
            Template.Add(field);

            field = new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields();
            field.SectionType = "E".ToCharArray()[0];
            field.FieldType = "TEXTO";
            field.FieldName = "Agrupados";
            field.Description = "Agrupados";
            field.Coord_X = 300;
            field.Coord_Y = 30;
            field.Length = 20;
            field.isMandatory = false;
            field.BaseField = 4;
            field.Width = 112;
            field.TabIndex = 44;
            Template.Add(field);


            field = new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields();
            field.SectionType = "E".ToCharArray()[0];
            field.FieldType = "TEXTO";
            field.FieldName = "NumeroCheque";
            field.Description = "Numero de Cheque";
            field.Coord_X = 300;
            field.Coord_Y = 55;
            field.isMandatory = false;
            field.BaseField = 4;
            field.Width = 112;
            field.TabIndex = 48;
            Template.Add(field);

            field = new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields();
            field.SectionType = "E".ToCharArray()[0];
            field.FieldType = "TEXTO";
            field.FieldName = "ReferenciaBancaria";
            field.Description = "Referencia Bancaria";
            field.Coord_X = 300;
            field.Coord_Y = 80;
            field.Length = 200;
            field.isMandatory = false;
            field.BaseField = 4;
            field.Width = 112;
            field.TabIndex = 52;
            Template.Add(field);

            field = new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields();
            field.SectionType = "E".ToCharArray()[0];
            field.FieldType = "NUMERO";
            field.FieldName = "CCI";
            field.Description = "CCI";
            field.Coord_X = 300;
            field.Coord_Y = 105;
            field.Length = 20;
            field.isMandatory = false;
            field.BaseField = 4;
            field.Width = 112;
            field.TabIndex = 56;
            Template.Add(field);

            field = new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields();
            field.SectionType = "E".ToCharArray()[0];
            field.FieldType = "TEXTO";
            field.FieldName = "DescripcionCCI";
            field.Description = "Descripción CCI";
            field.Coord_X = 300;
            field.Coord_Y = 130;
            field.Length = 200;
            field.isMandatory = false;
            field.BaseField = 4;
            field.Width = 112;
            field.TabIndex = 60;
            Template.Add(field);

            field = new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields();
            field.SectionType = "E".ToCharArray()[0];
            field.FieldType = "TEXTO";
            field.FieldName = "Referencia";
            field.Description = "Referencia ERP";
            field.Coord_X = 300;
            field.Coord_Y = 155;
            field.Length = 100;
            field.isMandatory = false;
            field.BaseField = 4;
            field.Width = 112;
            field.TabIndex = 64;
            Template.Add(field);

            field = new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields();
            field.SectionType = "E".ToCharArray()[0];
            field.FieldType = "TEXTO";
            field.FieldName = "FechaFactura";
            field.Description = "Fecha Factura";
            field.Coord_X = 300;
            field.Coord_Y = 180;
            field.Length = 30;
            field.isMandatory = false;
            field.BaseField = 4;
            field.Width = 112;
            field.TabIndex = 68;
            Template.Add(field);

            field = new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields();
            field.SectionType = "E".ToCharArray()[0];
            field.FieldType = "TEXTO";
            field.FieldName = "UUID";
            field.Description = "UUID";
            field.Coord_X = 300;
            field.Coord_Y = 205;
            field.Length = 40;
            field.isMandatory = false;
            field.BaseField = 4;
            field.Width = 112;
            field.TabIndex = 72;
            Template.Add(field);

            field = new CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields();
            field.SectionType = "E".ToCharArray()[0];
            field.FieldType = "NUMERO";
            field.FieldName = "MontoFactura";
            field.Description = "Monto Factura";
            // Only field in the third screen column, at X = 600.
            field.Coord_X = 600;
            field.Coord_Y = 5;
            field.isMandatory = false;
            field.BaseField = 4;
            field.Width = 112;
            field.TabIndex = 76;
            Template.Add(field);

            return Template;




            #endregion
        }

        /// <summary>
        /// Creates a new empty queue table. Calling it again discards every file queued so far,
        /// including their Imported flags.
        /// </summary>
        public void CreateFileTable()
        {
            try
            {
                dtFiles = new DataTable();
                // Column order matters: AddFile adds rows by position in this order, giving Fila,
                // No, FileName, FullFileName, Description, Status, Message and Imported.
                dtFiles.Columns.Add("Fila", typeof(int));
                dtFiles.Columns.Add("No", typeof(int));
                dtFiles.Columns.Add("FileName", typeof(string));
                dtFiles.Columns.Add("FullFileName", typeof(string));
                dtFiles.Columns.Add("Description", typeof(string));
                dtFiles.Columns.Add("Status", typeof(int));
                dtFiles.Columns.Add("Message", typeof(string));
                dtFiles.Columns.Add("Imported", typeof(Boolean));
            }
            catch (Exception ex)
            {
                // The prefix names a different method than this one, so error text from here reads
                // "LoadData: ...".
                throw new Exception("LoadData: " + ex.Message);
            }
        }


        /// <summary>
        /// Queues a file path once per full path. A path already in the table has Status, Message
        /// and Imported reset, so it is imported again on the next Import. A new path gets Fila =
        /// current row count + 1 (for example 3 when two rows exist), No = 1, the bare file name
        /// from FileInfo and the description "Importación". A null name is looked up as an empty
        /// string; if nothing matches, the FileInfo constructor throws ArgumentNullException.
        /// </summary>
        public void AddFile(String FileName)
        {
            // Single quotes are doubled so that a path containing an apostrophe stays one string
            // literal inside the DataTable filter expression.
            DataRow[] tmpRow = dtFiles.Select("FullFileName = '" + (FileName ?? string.Empty).Replace("'", "''") + "' ");
            // Only the first match is reset; because the path is already present, no duplicate row
            // is added.
            if (tmpRow != null && tmpRow.Length > 0)
            {
                tmpRow[0]["Status"] = 0;
                tmpRow[0]["Message"] = string.Empty;
                tmpRow[0]["Imported"] = false;
            }
            else
                dtFiles.Rows.Add(dtFiles.Rows.Count + 1, 1, new FileInfo(FileName).Name, FileName, "Importación", 0, string.Empty, false);
        }

        /// <summary>
        /// Imports the pending files in table order. The first exception stops the loop, so later
        /// files are not attempted. That failure is reported only as an ERROR event and is not
        /// rethrown to the caller.
        /// </summary>
        public void Import()
        {
            try
            {
                for (int i = 0; i < dtFiles.Rows.Count; i++)
                {
                    // Skips rows already marked imported, so running Import again only processes
                    // new, reset or previously failed files.
                    if (!Convert.ToBoolean(dtFiles.Rows[i]["Imported"]))
                    {
                        // Must be set before ImportFile runs, because ImportFile reads it for its
                        // events and for marking the row.
                        this.IndexFile = i;
                        this.ImportFile(dtFiles.Rows[i]["FullFileName"].ToString());
                    }
                }
                // Also fires when some files were rejected for their column count, because that
                // case raises a MESSAGE event rather than an exception.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "FINISHED", MssgGral = "Proceso Finalizado Correctamente" });
            }
            catch (Exception ex)
            {
                // ImportFile already prefixes its errors with "Import: ", so the text usually
                // reads "Import: Import: ...".
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "ERROR", MssgError = "Import: " + ex.Message });
            }
        }

        /// <summary>
        /// Reads one workbook and routes its first table to one of two layouts. Sheets with 20 or
        /// more columns go to the MovimientosEstadosCuentaERP book. Sheets with exactly 19 go to
        /// PapelTrabajoERP, followed by removal of the older PapelTrabajoERP records the new rows
        /// replace. Any other column count is rejected with a message. A null dataset, one with no
        /// tables, or an empty first sheet leaves the row unmarked and raises no message.
        /// </summary>
        private void ImportFile(String FileName)
        {
            try
            {
                // A new instance per file, used both to read the workbook and, in the 19-column
                // layout, to delete the replaced records.
                var papelTrabajoERPBAL = new CLS_PapelTrabajoERP_BAL();
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = "Obteniendo Información" });
                // Only Tables[0] is used below, so any further sheets in the returned set are
                // ignored.
                DataSet ds = papelTrabajoERPBAL.GetExcelDataSet(FileName, "");
                if (ds != null && ds.Tables.Count > 0)
                {
                    // The splash is hidden only on this path, once the dataset has at least one
                    // table.
                    CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "HIDESPLASH" });
                    if (ds.Tables[0].Rows != null && ds.Tables[0].Rows.Count > 0)
                    {
                        #region Layout MovimientosEstadosCuentaERP
                        Bulk.BulkBAL bulkBAL = new Bulk.BulkBAL();
                        // Columns are checked from widest to narrowest: 20 or more columns selects
                        // this layout, and exactly 19 selects the next. Columns past the twentieth
                        // are ignored by CreateDataRow.
                        if (ds.Tables[0].Columns.Count >= 20)
                        {
                            // The bulk book is prepared before GetStructure, and CreateDataRow
                            // writes by column name into that structure. The names it uses must
                            // therefore exist there, or the row indexer throws ArgumentException.
                            bulkBAL.Insert(CLS_MovimientosEstadosCuentaERP_BAL.BookName, 1);
                            DataTable dtBulk = bulkBAL.GetStructure(CLS_MovimientosEstadosCuentaERP_BAL.BookName, 1);
                            int i = 0;
                            foreach (DataRow row in ds.Tables[0].Rows)
                            {
                                // Integer percent of rows done. With 3 rows it reports 33, 66 and
                                // 100; with 1,000 rows the first row reports 0.
                                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "PROGRESS", IntValue = this.IndexFile, Obj = (((i + 1) * 100) / ds.Tables[0].Rows.Count) });
                                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "MESSAGE", IntValue = this.IndexFile, StrValue = string.Format("Importando {0} de {1}", i + 1, ds.Tables[0].Rows.Count) });
                                bulkBAL._AddRow(CreateDataRow(dtBulk, row), CLS_MovimientosEstadosCuentaERP_BAL.BookName);
                                // Pauses 50 ms on rows 0, 500, 1000 and so on, including before
                                // the second row is staged.
                                if (i % 500 == 0)
                                    System.Threading.Thread.Sleep(50);
                                // The completion message is sent on the last row, before Commit,
                                // so a Commit failure can follow an "Importado Correctamente"
                                // message.
                                if (i + 1 == ds.Tables[0].Rows.Count)
                                    CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "MESSAGE", IntValue = this.IndexFile, StrValue = "Importado Correctamente" });
                                i++;
                            }
                            // The file is marked imported only after Commit returns. If Commit
                            // throws, the flag stays false and the exception reaches Import.
                            bulkBAL.Commit();
                            dtFiles.Rows[this.IndexFile]["Imported"] = true;
                        }
                        else if (ds.Tables[0].Columns.Count == 19)
                        {
                            // Same stage, convert, commit sequence as the wider layout, but
                            // against the PapelTrabajoERP book using CreateDataRowPT.
                            bulkBAL.Insert("PapelTrabajoERP", 1);
                            DataTable dtBulk = bulkBAL.GetStructure("PapelTrabajoERP", 1);
                            int i = 0;
                            foreach (DataRow row in ds.Tables[0].Rows)
                            {
                                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "PROGRESS", IntValue = this.IndexFile, Obj = (((i + 1) * 100) / ds.Tables[0].Rows.Count) });
                                // Here the pause comes before the message for the row, unlike in
                                // the wider layout.
                                if (i % 500 == 0)
                                    System.Threading.Thread.Sleep(50);
                                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "MESSAGE", IntValue = this.IndexFile, StrValue = string.Format("Importando {0} de {1}", i + 1, ds.Tables[0].Rows.Count) });
                                bulkBAL._AddRow(CreateDataRowPT(dtBulk, row), "PapelTrabajoERP");
                                if (i + 1 == ds.Tables[0].Rows.Count)
                                    CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "MESSAGE", IntValue = this.IndexFile, StrValue = "Importado Correctamente" });
                                i++;
                            }
                            // Groups the buffered rows by Tipo as stored and takes the first and
                            // last FechaPago of each group. For example, type "A" rows paid on
                            // days 3, 9 and 5 give the range 3 to 9. A group with no payment dates
                            // converts to DateTime.MinValue. The groups are taken here, before
                            // Commit empties the buffer.
                            var result = bulkBAL.Books.Find(x => x.BookName == "PapelTrabajoERP").Data.AsEnumerable()
                                        .GroupBy(r => r.Field<String>("Tipo"))
                                        .Select(t => new
                                        {
                                            typeValue = t.Key.ToString(),
                                            minDate = Convert.ToDateTime(t.Min(d => d.Field<DateTime?>("FechaPago"))),
                                            maxDate = Convert.ToDateTime(t.Max(d => d.Field<DateTime?>("FechaPago")))
                                        }).ToArray();
                            // The new rows are numbered from the first staged row's NUM_DOC on,
                            // above every stored record.
                            int firstNewDoc = Convert.ToInt32(bulkBAL.Books.Find(x => x.BookName == "PapelTrabajoERP").Data.Rows[0]["NUM_DOC"]);
                            bulkBAL.Commit();
                            // After committing, every earlier PapelTrabajoERP record (numbered
                            // below firstNewDoc) of each Tipo whose payment date falls within this
                            // file's range is deleted. Re-importing a file therefore replaces those
                            // records instead of duplicating them, and a failed Commit leaves them
                            // stored.
                            if (result != null && result.ToArray().Length > 0)
                            {
                                // One delete call per distinct Tipo in the file, passing that
                                // type's payment range as yyyy-MM-dd strings and the first new
                                // NUM_DOC as the boundary.
                                foreach (var r in result.ToArray())
                                    papelTrabajoERPBAL.DeleteByDateBeforeUpload(CallBack, r.typeValue, r.minDate.ToString("yyyy-MM-dd"), r.maxDate.ToString("yyyy-MM-dd"), firstNewDoc);
                            }
                            // Set only after both the Commit and all deletes succeed; an exception
                            // in a delete leaves the file unmarked even though its rows are
                            // committed.
                            dtFiles.Rows[this.IndexFile]["Imported"] = true;
                        }
                        else
                        {
                            // A rejected file keeps Imported false and does not throw, so Import
                            // carries on with the next file and still reports FINISHED.
                            CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "MESSAGE", IntValue = this.IndexFile, StrValue = "El archivo no cumple con el número de columnas" });
                        }
                        #endregion
                    }
                }
                // Reached only when no exception occurs; Import sets IndexFile again before each
                // file anyway.
                this.IndexFile = 0;
            }
            catch (Exception ex)
            {
                // Wraps the inner message with an "Import: " prefix; the original exception type
                // and stack trace are dropped.
                throw new Exception("Import: " + ex.Message);
            }
        }


        /// <summary>
        /// Maps a sheet row to the MovimientosEstadosCuentaERP structure by column position, 0
        /// through 19. The caller guarantees at least 20 columns, so the indexes stay in range.
        /// </summary>
        private DataRow CreateDataRow(DataTable dtBulk, DataRow row)
        {
            try
            {
                DataRow newRow = dtBulk.NewRow();

                // A DataRow indexer returns DBNull.Value, not null, for an empty cell, so a bare
                // null test lets DBNull through and the target stays null. The added whitespace
                // tests skip blank cells, which would otherwise fail to convert into numeric or
                // date columns.
                if (row[0] != null) newRow["BancoOrigen"] = row[0];
                if (row[1] != null) newRow["NumeroCuentaOrigen"] = row[1];
                if (row[2] != null && !string.IsNullOrWhiteSpace(row[2].ToString())) newRow["BancoDestino"] = row[2];
                if (row[3] != null && !string.IsNullOrWhiteSpace(row[3].ToString())) newRow["NumeroCuentaDestino"] = row[3];
                if (row[4] != null) newRow["CLABEDestino"] = row[4];
                if (row[5] != null && !string.IsNullOrWhiteSpace(row[5].ToString())) newRow["Importe"] = row[5];
                if (row[6] != null) newRow["Moneda"] = row[6];
                if (row[7] != null && !string.IsNullOrWhiteSpace(row[7].ToString())) newRow["TipoCambio"] = row[7];
                // Convert.ToDateTime keeps a value Excel already gave as a date and parses text
                // with the current culture; unparsable text throws and aborts the whole file.
                if (row[8] != null && !string.IsNullOrWhiteSpace(row[8].ToString())) newRow["FechaMovimientoBanco"] = Convert.ToDateTime(row[8]);
                if (row[9] != null) newRow["Texto"] = row[9];
                if (row[10] != null) newRow["TipoMovimiento"] = row[10];

                if (row[11] != null && !string.IsNullOrWhiteSpace(row[11].ToString())) newRow["NumeroCheque"] = row[11];
                if (row[12] != null) newRow["ReferenciaBancaria"] = row[12];
                if (row[13] != null && !string.IsNullOrWhiteSpace(row[13].ToString())) newRow["CCI"] = row[13];
                if (row[14] != null) newRow["DescripcionCCI"] = row[14];
                if (row[15] != null) newRow["Agrupados"] = row[15];

                if (row[16] != null) newRow["Referencia"] = row[16];
                // Stored as a yyyy-MM-dd string, not a date, matching the TEXTO type this field
                // has in the template.
                if (row[17] != null && !string.IsNullOrWhiteSpace(row[17].ToString())) newRow["FechaFactura"] = Convert.ToDateTime(row[17]).ToString("yyyy-MM-dd");
                if (row[18] != null && !string.IsNullOrWhiteSpace(row[18].ToString())) newRow["UUID"] = row[18];
                if (row[19] != null && !string.IsNullOrWhiteSpace(row[19].ToString())) newRow["MontoFactura"] = row[19];

                return newRow;
            }
            catch (Exception ex)
            {
                // The prefix names a different method, so errors from this conversion read
                // "CreateDataSource: ...".
                throw new Exception("CreateDataSource: " + ex.Message);
            }
        }

        /// <summary>
        /// Maps a 19-column sheet row to the PapelTrabajoERP structure by position. Text is
        /// trimmed, dates are normalized to yyyy-MM-dd strings, and the three amount columns become
        /// doubles. A parse failure in a date fallback throws and stops the whole file.
        /// </summary>
        private DataRow CreateDataRowPT(DataTable dtBulk, DataRow row)
        {
            try
            {
                DataRow newRow = dtBulk.NewRow();

                if (row[0] != null) newRow["Version"] = row[0];
                // Convert.ToString turns an empty (DBNull) cell into an empty string, so rows with
                // no type group under "" in the date-range step of ImportFile.
                if (row[1] != null) newRow["Tipo"] = Convert.ToString(row[1]);
                if (row[2] != null) newRow["CuentaOrigen"] = Convert.ToString(row[2]).Trim();
                if (row[3] != null) newRow["ReferenciaERP"] = row[3].ToString().Trim();
                if (row[4] != null) newRow["ClaveAgrupador"] = Convert.ToString(row[4]).Trim();
                if (row[5] != null) newRow["UUDFactura"] = Convert.ToString(row[5]).Trim();
                // Each date is tried first with Convert.ToDateTime, which handles real date cells
                // and text in the current culture. If that throws, the text is parsed with the
                // en-US culture, so month/day ordered text is still accepted when the current
                // culture expects day/month.
                if (row[6] != null && !string.IsNullOrWhiteSpace(Convert.ToString(row[6])))
                {
                    DateTime tmpDate;
                    try
                    {
                        tmpDate = Convert.ToDateTime(row[6]);
                    }
                    catch (Exception)
                    {
                        tmpDate = DateTime.Parse(row[6].ToString(), new System.Globalization.CultureInfo("en-US", true));
                    }
                    newRow["FechaFacturacion"] = tmpDate.ToString("yyyy-MM-dd");
                }
                if (row[7] != null && !string.IsNullOrWhiteSpace(Convert.ToString(row[7])))
                {
                    DateTime tmpDate;
                    try
                    {
                        tmpDate = Convert.ToDateTime(row[7]);
                    }
                    catch (Exception)
                    {
                        tmpDate = DateTime.Parse(row[7].ToString(), new System.Globalization.CultureInfo("en-US", true));
                    }
                    // FechaPago, stored in this form, is the value whose minimum and maximum per
                    // Tipo set the date range of the delete in ImportFile.
                    newRow["FechaPago"] = tmpDate.ToString("yyyy-MM-dd");
                }
                if (row[8] != null) newRow["Clave"] = Convert.ToString(row[8]).Trim();
                if (row[9] != null) newRow["RFC"] = Convert.ToString(row[9]).Trim();
                if (row[10] != null) newRow["RazonSocial"] = Convert.ToString(row[10]).Trim();
                if (row[11] != null) newRow["Concepto"] = Convert.ToString(row[11]).Trim();
                if (row[12] != null)
                {
                    double tmpImporte;
                    // TryParse uses the current culture and leaves 0 when the text is blank or not
                    // a number, so an empty amount cell is stored as 0 rather than null.
                    double.TryParse(Convert.ToString(row[12]), out tmpImporte);
                    newRow["Importe"] = tmpImporte;
                }
                if (row[13] != null) newRow["MonedaPago"] = Convert.ToString(row[13]).Trim();
                if (row[14] != null)
                {
                    double tmpImporte;
                    double.TryParse(Convert.ToString(row[14]), out tmpImporte);
                    newRow["TipoCambioPago"] = tmpImporte;
                }
                if (row[15] != null)
                {
                    double tmpImporte;
                    double.TryParse(Convert.ToString(row[15]), out tmpImporte);
                    newRow["MontoPagoBanco"] = tmpImporte;
                }
                if (row[16] != null && !string.IsNullOrWhiteSpace(Convert.ToString(row[16])))
                {
                    DateTime tmpDate;
                    try
                    {
                        tmpDate = Convert.ToDateTime(row[16]);
                    }
                    catch (Exception)
                    {
                        tmpDate = DateTime.Parse(row[16].ToString(), new System.Globalization.CultureInfo("en-US", true));
                    }
                    newRow["FechaPagoBanco"] = tmpDate.ToString("yyyy-MM-dd");
                }
                if (row[17] != null) newRow["Referencia"] = Convert.ToString(row[17]).Trim();
                if (row[18] != null) newRow["Marca"] = Convert.ToString(row[18]).Trim();

                return newRow;
            }
            catch (Exception ex)
            {
                // Wraps only the message; ImportFile wraps it again, so the final error reads
                // "Import: Import: CreateDataRowPT: ...".
                throw new Exception("CreateDataRowPT: " + ex.Message);
            }
        }
    }
}
