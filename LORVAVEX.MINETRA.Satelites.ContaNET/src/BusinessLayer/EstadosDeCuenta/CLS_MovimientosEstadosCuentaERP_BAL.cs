/*
 * Imports spreadsheet files of bank statement movements into bulk-loaded books and describes the
 * form template for the movements book. A caller first runs CreateFileTable, adds paths with
 * AddFile and sets CallBack, then calls Import. Import walks the file table and hands each file
 * not yet imported to ImportFile, with IndexFile naming that file's row. ImportFile reads the
 * workbook and looks at the first sheet's column count to pick the target book and row mapper
 * (CreateDataRow or CreateDataRowPT), then commits. Progress, messages and the final status go out
 * as CallBack events.
 */
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.Bulk;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer.EstadosDeCuenta;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.Bulk;
using LORVAVEX.PROCNASA.BackgroundTask;
using System;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta
{
    /// <summary>
    /// Holds state across calls: dtFiles lists the queued files, IndexFile points at the one being
    /// imported, and CallBack receives every event.
    /// </summary>
    public class CLS_MovimientosEstadosCuentaERP_BAL
    {
        /// <summary>
        /// Used as the template Version in GetBookStructure.
        /// </summary>
        public const string TemplateVersion = "1.0.0.0";
        /// <summary>
        /// Serves as the book name, the template description and the bulk book key for the
        /// 20-column import path.
        /// </summary>
        public const string BookName = "MovimientosEstadosCuentaERP";
        private CLS_MovimientosEstadosCuentaERP_DAL MovimientosEstadosCuentaERPDAL;
        public string ConnectionString { get; set; }
        /// <summary>
        /// Null until the caller assigns it. Import uses it inside its loop and again in its catch
        /// block, so it must be set before Import runs.
        /// </summary>
        public CLS_BackgroundCallBack CallBack = null;
        /// <summary>
        /// Set by Import to the dtFiles row index before each ImportFile call. ImportFile tags its
        /// events with it and marks that row imported, then resets it to 0 when it ends normally.
        /// </summary>
        public int IndexFile = 0;
        /// <summary>
        /// Stays null until CreateFileTable runs, and AddFile and Import both read it.
        /// </summary>
        public DataTable dtFiles = null;
        
        /// <summary>
        /// Only the data-layer object is created here; dtFiles and CallBack still have to be set up
        /// by the caller.
        /// </summary>
        public CLS_MovimientosEstadosCuentaERP_BAL()
        {
            MovimientosEstadosCuentaERPDAL = new CLS_MovimientosEstadosCuentaERP_DAL();
        }

        #region Book

        #region Plantilla

        /// <summary>
        /// Pairs the book header with a template whose fields come from GetTemplateFields, under
        /// the given assembly name.
        /// </summary>
        public CLS_BookStructure GetBookStructure(string AssemblyName)
        {
            try
            {
                //Declaramos el libro
                CLS_BookInfo book = new CLS_BookInfo()
                {
                    Name = CLS_MovimientosEstadosCuentaERP_BAL.BookName,
                    Description = "Almacena los movimientos estados de cuenta ERP",
                    IsForModule = true,
                    Status = CLS_BookInfo.eStatus.Completar
                };

                //Declaramos la plantilla
                CLS_Template template = new CLS_Template()
                {
                    Version = CLS_MovimientosEstadosCuentaERP_BAL.TemplateVersion,
                    Description = CLS_MovimientosEstadosCuentaERP_BAL.BookName,
                    Fields = GetTemplateFields()
                };


                //Armamos la estructura del libro
                return new CLS_BookStructure(AssemblyName, book, "Book para Movimientos de Estados de Cuenta ERP", template);
            }
            catch (Exception ex)
            {
                // Only the message is carried into the new exception, with a "GetBookStructure:"
                // prefix; no inner exception is attached.
                throw new Exception(string.Format("GetBookStructure: {0}", ex.Message));
            }
        }

        /// <summary>
        /// Builds a new collection of 20 fields on each call. The first ten sit at X=5 and the next
        /// nine at X=300, with Y rising by 25 from 5. MontoFactura sits alone at X=600. TabIndex
        /// rises by 4 per field, from 0 to 76. The field names are the column names that
        /// CreateDataRow writes.
        /// </summary>
        public CLS_Template_Field_Collection GetTemplateFields()
        {
            CLS_Template_Field_Collection Fields = new CLS_Template_Field_Collection();
            
            // COLUMNA 1
            Fields.Add(new CLS_Template_Fields
            {
                SectionType = char.Parse("E"),
                FieldType = "TEXTO",
                FieldName = "BancoOrigen",
                Description = "Banco Origen",
                Coord_X = 5,
                Coord_Y = 5,
                isMandatory = true,
                Length = 200,
                BaseField = 1,
                Width = 112,
                TabIndex = 0
            });
            // NUMERO fields other than CCI have no Length set.
            Fields.Add(new CLS_Template_Fields
            {
                SectionType = char.Parse("E"),
                FieldType = "NUMERO",
                FieldName = "NumeroCuentaOrigen",
                Description = "Número de Cuenta Origen",
                Coord_X = 5,
                Coord_Y = 30,
                isMandatory = true,
                BaseField = 2,
                Width = 112,
                TabIndex = 4
            });
            // Not mandatory, and CreateDataRow sets it only when the spreadsheet cell is
            // non-blank.
            Fields.Add(new CLS_Template_Fields
            {
                SectionType = char.Parse("E"),
                FieldType = "TEXTO",
                FieldName = "BancoDestino",
                Description = "Banco Destino",
                Coord_X = 5,
                Coord_Y = 55,
                Length = 200,
                isMandatory = false,
                BaseField = 1,
                Width = 112,
                TabIndex = 8
            });
            Fields.Add(new CLS_Template_Fields
            {
                SectionType = char.Parse("E"),
                FieldType = "NUMERO",
                FieldName = "NumeroCuentaDestino",
                Description = "Número de Cuenta Destino",
                Coord_X = 5,
                Coord_Y = 80,
                isMandatory = false,
                BaseField = 2,
                Width = 112,
                TabIndex = 12
            });
            Fields.Add(new CLS_Template_Fields
            {
                SectionType = char.Parse("E"),
                FieldType = "TEXTO",
                FieldName = "CLABEDestino",
                Description = "CLABE Destino",
                Coord_X = 5,
                Coord_Y = 105,
                Length = 50,
                isMandatory = false,
                BaseField = 2,
                Width = 112,
                TabIndex = 16
            });
            // Mandatory, but CreateDataRow skips a blank cell, so the value can still be left
            // unset.
            Fields.Add(new CLS_Template_Fields
            {
                SectionType = char.Parse("E"),
                FieldType = "NUMERO",
                FieldName = "Importe",
                Description = "Importe",
                Coord_X = 5,
                Coord_Y = 130,
                isMandatory = true,
                BaseField = 3,
                Width = 112,
                TabIndex = 20
            });
            Fields.Add(new CLS_Template_Fields
            {
                SectionType = char.Parse("E"),
                FieldType = "TEXTO",
                FieldName = "Moneda",
                Description = "Moneda",
                Coord_X = 5,
                Coord_Y = 155,
                Length = 10,
                isMandatory = true,
                BaseField = 4,
                Width = 112,
                TabIndex = 24
            });
            Fields.Add(new CLS_Template_Fields
            {
                SectionType = char.Parse("E"),
                FieldType = "NUMERO",
                FieldName = "TipoCambio",
                Description = "Tipo de Cambio",
                Coord_X = 5,
                Coord_Y = 180,
                isMandatory = false,
                BaseField = 4,
                Width = 112,
                TabIndex = 28
            });
            // The one FECHA field. CreateDataRow converts the cell with Convert.ToDateTime before
            // storing it.
            Fields.Add(new CLS_Template_Fields
            {
                SectionType = char.Parse("E"),
                FieldType = "FECHA",
                FieldName = "FechaMovimientoBanco",
                Description = "Fecha del Movimiento",
                Coord_X = 5,
                Coord_Y = 205,
                isMandatory = true,
                BaseField = 4,
                Width = 112,
                TabIndex = 32
            });
            // Has the largest length in the template, 4000.
            Fields.Add(new CLS_Template_Fields
            {
                SectionType = char.Parse("E"),
                FieldType = "TEXTO",
                FieldName = "Texto",
                Description = "Texto",
                Coord_X = 5,
                Coord_Y = 230,
                Length = 4000,
                isMandatory = true,
                BaseField = 4,
                Width = 112,
                TabIndex = 36
            });

            // COLUMNA 2
            Fields.Add(new CLS_Template_Fields
            {
                SectionType = char.Parse("E"),
                FieldType = "TEXTO",
                FieldName = "TipoMovimiento",
                Description = "Tipo de Movimiento",
                Coord_X = 300,
                Coord_Y = 5,
                Length = 20,
                isMandatory = false,
                BaseField = 4,
                Width = 112,
                TabIndex = 40
            });
            // Layout order is not spreadsheet order: this is the twelfth field here, but
            // CreateDataRow reads it from column 15.
            Fields.Add(new CLS_Template_Fields
            {
                SectionType = char.Parse("E"),
                FieldType = "TEXTO",
                FieldName = "Agrupados",
                Description = "Agrupados",
                Coord_X = 300,
                Coord_Y = 30,
                Length = 20,
                isMandatory = false,
                BaseField = 4,
                Width = 112,
                TabIndex = 44
            });
            Fields.Add(new CLS_Template_Fields
            {
                SectionType = char.Parse("E"),
                FieldType = "TEXTO",
                FieldName = "NumeroCheque",
                Description = "Numero de Cheque",
                Coord_X = 300,
                Coord_Y = 55,
                isMandatory = false,
                BaseField = 4,
                Width = 112,
                TabIndex = 48
            });
            Fields.Add(new CLS_Template_Fields
            {
                SectionType = char.Parse("E"),
                FieldType = "TEXTO",
                FieldName = "ReferenciaBancaria",
                Description = "Referencia Bancaria",
                Coord_X = 300,
                Coord_Y = 80,
                Length = 200,
                isMandatory = false,
                BaseField = 4,
                Width = 112,
                TabIndex = 52
            });
            // The only NUMERO field with a Length, 20.
            Fields.Add(new CLS_Template_Fields
            {
                SectionType = char.Parse("E"),
                FieldType = "NUMERO",
                FieldName = "CCI",
                Description = "CCI",
                Coord_X = 300,
                Coord_Y = 105,
                Length = 20,
                isMandatory = false,
                BaseField = 4,
                Width = 112,
                TabIndex = 56
            });
            Fields.Add(new CLS_Template_Fields
            {
                SectionType = char.Parse("E"),
                FieldType = "TEXTO",
                FieldName = "DescripcionCCI",
                Description = "Descripción CCI",
                Coord_X = 300,
                Coord_Y = 130,
                Length = 200,
                isMandatory = false,
                BaseField = 4,
                Width = 112,
                TabIndex = 60
            });
            Fields.Add(new CLS_Template_Fields
            {
                SectionType = char.Parse("E"),
                FieldType = "TEXTO",
                FieldName = "Referencia",
                Description = "Referencia ERP",
                Coord_X = 300,
                Coord_Y = 155,
                Length = 100,
                isMandatory = false,
                BaseField = 4,
                Width = 112,
                TabIndex = 64
            });
            // Declared as TEXTO, not FECHA. CreateDataRow stores a ten-character yyyy-MM-dd string
            // here, which fits within Length 30.
            Fields.Add(new CLS_Template_Fields
            {
                SectionType = char.Parse("E"),
                FieldType = "TEXTO",
                FieldName = "FechaFactura",
                Description = "Fecha Factura",
                Coord_X = 300,
                Coord_Y = 180,
                Length = 30,
                isMandatory = false,
                BaseField = 4,
                Width = 112,
                TabIndex = 68
            });
            Fields.Add(new CLS_Template_Fields
            {
                SectionType = char.Parse("E"),
                FieldType = "TEXTO",
                FieldName = "UUID",
                Description = "UUID",
                Coord_X = 300,
                Coord_Y = 205,
                Length = 40,
                isMandatory = false,
                BaseField = 4,
                Width = 112,
                TabIndex = 72
            });
            // The twentieth field, placed in a third column by itself.
            Fields.Add(new CLS_Template_Fields
            {
                SectionType = char.Parse("E"),
                FieldType = "NUMERO",
                FieldName = "MontoFactura",
                Description = "Monto Factura",
                Coord_X = 600,
                Coord_Y = 5,
                isMandatory = false,
                BaseField = 4,
                Width = 112,
                TabIndex = 76
            });

            return Fields;
        }

        /// <summary>
        /// Replaces any earlier table, so every queued file is dropped. Call it once before AddFile
        /// and Import.
        /// </summary>
        public void CreateFileTable()
        {
            try
            {
                this.dtFiles = new DataTable();
                // The column order matters: AddFile builds its rows positionally in exactly this
                // order.
                dtFiles.Columns.Add("Fila", typeof(int));
                dtFiles.Columns.Add("No", typeof(int));
                dtFiles.Columns.Add("FileName", typeof(string));
                dtFiles.Columns.Add("FullFileName", typeof(string));
                dtFiles.Columns.Add("Description", typeof(string));
                dtFiles.Columns.Add("Status", typeof(int));
                dtFiles.Columns.Add("Message", typeof(string));
                dtFiles.Columns.Add("Imported", typeof(bool));
            }
            catch (Exception ex)
            {
                // A failure here surfaces with the prefix "LoadData:".
                throw new Exception(string.Format("LoadData: {0}", ex.Message));
            }
        }

        /// <summary>
        /// Queues a file by full path, or re-queues it if it is already listed. A null FileName
        /// matches no row, and then FileInfo throws.
        /// </summary>
        public void AddFile(string FileName)
        {

            // Single quotes are doubled for DataTable.Select filter syntax. For example,
            // O'Brien.xlsx becomes the filter literal 'O''Brien.xlsx'.
            DataRow[] rows = this.dtFiles.Select(string.Format("FullFileName = '{0}' ", FileName?.Replace("'", "''")));
            // For a path already listed, only the first match is reset. Setting Imported back to
            // false makes the next Import process that file again.
            if (rows != null && rows.Length > 0)
            {
                rows[0]["Status"] = 0;
                rows[0]["Message"] = string.Empty;
                rows[0]["Imported"] = false;
                return;
            }

            // Fila is one more than the current row count, so the first file gets 1 and the third
            // gets 3. No is always 1, and Status starts at 0.
            this.dtFiles.Rows.Add(new object[] {
                this.dtFiles.Rows.Count + 1,          // fila
                1,          // NO                    
                new FileInfo(FileName).Name,
                FileName,
                "Importación",
                0,
                string.Empty,
                false
            });
        }

        /// <summary>
        /// Stops at the first file that throws; the files after it are not attempted, and an ERROR
        /// event goes out instead of FINISHED.
        /// </summary>
        public void Import()
        {
            try
            {
                for (int i = 0; i < this.dtFiles.Rows.Count; i++)
                {
                    // Skips files already marked imported, so calling Import again only retries
                    // the files that were not marked.
                    if (!Convert.ToBoolean(this.dtFiles.Rows[i]["Imported"]))
                    {
                        IndexFile = i;
                        ImportFile(this.dtFiles.Rows[i]["FullFileName"].ToString());
                    }
                }

                // Fired even when some files were left unmarked because they had an empty sheet or
                // an unexpected column count.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "FINISHED", MssgGral = "Proceso Finalizado Correctamente" });
            }
            catch (Exception ex)
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "ERROR", MssgError = "Import: " + ex.Message });
            }
        }

        /// <summary>
        /// Imports one workbook, reading only its first table. The 20-or-more-column and 19-column
        /// cases go to different books, and any other width only posts a message.
        /// </summary>
        private void ImportFile(string FileName)
        {
            try
            {
                // A new instance per file. It reads the workbook and, in the 19-column path,
                // deletes the earlier records.
                CLS_PapelTrabajoERP_BAL PapelTrabajoERPBAL = new CLS_PapelTrabajoERP_BAL();


                // The splash is hidden only when the dataset comes back with at least one table.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = "Obteniendo Información" });

                DataSet dtSet = PapelTrabajoERPBAL.GetExcelDataSet(FileName, "");
                if (dtSet != null && dtSet.Tables.Count > 0)
                {

                    CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "HIDESPLASH" });

                    // Validar información
                    if (dtSet.Tables[0].Rows != null && dtSet.Tables[0].Rows.Count > 0)
                    {

                        // A new bulk object per file, so rows staged for one file are never
                        // committed with another file's rows.
                        BulkBAL objBulkBAL = new BulkBAL();

                        // Column count picks the target. For example, 22 columns go here and only
                        // the first 20 are read, 19 columns go to the PapelTrabajoERP path, and 18
                        // columns fall to the else branch.
                        if (dtSet.Tables[0].Columns.Count >= 20)
                        {

                            // actualizar estructura
                            objBulkBAL.Insert(BookName, 1);

                            // Used only to make new rows whose column names CreateDataRow fills
                            // in; the same book name keys Insert, GetStructure and _AddRow.
                            DataTable dtBook = objBulkBAL.GetStructure(BookName, 1);


                            int c = 0;
                            foreach (DataRow row in dtSet.Tables[0].Rows)
                            {
                                // Integer percentage of rows processed. With 3 rows the events
                                // carry 33, 66 and then 100, so the last row always reports 100.
                                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "PROGRESS", IntValue = IndexFile, Obj = ((c + 1) * 100) / dtSet.Tables[0].Rows.Count });
                                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "MESSAGE", IntValue = IndexFile, StrValue = string.Format("Importando {0} de {1}", c + 1, dtSet.Tables[0].Rows.Count) });

                                objBulkBAL._AddRow(CreateDataRow(dtBook, row), BookName);

                                // Pauses 50 ms when c is 0, 500, 1000 and so on. That includes the
                                // first row, so 1200 rows give three pauses, 150 ms in total.
                                if (c % 500 == 0)
                                    Thread.Sleep(50);

                                // The success message is posted only once, on the last row.
                                if (c + 1 == dtSet.Tables[0].Rows.Count)
                                    CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "MESSAGE", IntValue = IndexFile, StrValue = "Importado Correctamente" });

                                c++;
                            }

                            // Runs only after every row is built; a row that throws, such as one
                            // with an unparsable date, means Commit is never reached.
                            objBulkBAL.Commit();

                            // Set only after Commit, so a later Import skips this file.
                            dtFiles.Rows[IndexFile]["Imported"] = true;
                        }
                        else if (dtSet.Tables[0].Columns.Count == 19)
                        {

                            // actualizar estructura
                            objBulkBAL.Insert("PapelTrabajoERP", 1);

                            // The literal "PapelTrabajoERP" is repeated in Insert, GetStructure,
                            // _AddRow and the Find calls below, so a rename has to change every
                            // one.
                            DataTable dtBook = objBulkBAL.GetStructure("PapelTrabajoERP", 1);

                            int c = 0;
                            foreach (DataRow row in dtSet.Tables[0].Rows)
                            {
                                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "PROGRESS", IntValue = IndexFile, Obj = ((c + 1) * 100) / dtSet.Tables[0].Rows.Count });

                                // In this path the pause comes before the MESSAGE event; in the
                                // other path it comes after _AddRow.
                                if (c % 500 == 0) Thread.Sleep(50);

                                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "MESSAGE", IntValue = IndexFile, StrValue = string.Format("Importando {0} de {1}", c + 1, dtSet.Tables[0].Rows.Count) });

                                objBulkBAL._AddRow(CreateDataRowPT(dtBook, row), "PapelTrabajoERP");

                                if (c + 1 == dtSet.Tables[0].Rows.Count)
                                    CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "MESSAGE", IntValue = IndexFile, StrValue = "Importado Correctamente" });

                                c++;
                            }

                            // elimina papel de trabajo existente 
                            {

                                // For each Tipo in the rows just staged (values as stored), take the
                                // earliest and latest FechaPago. This runs after every row has
                                // been added, so the range covers the whole file. A Tipo whose
                                // FechaPago values are all empty gives a null Min/Max, and
                                // Convert.ToDateTime(null) turns that into DateTime.MinValue.
                                var temp = from r in objBulkBAL.Books.Find(x => x.BookName == "PapelTrabajoERP").Data.AsEnumerable()
                                           group r by r.Field<string>("Tipo") into t
                                           select new { typeValue = t.Key.ToString(), minDate = Convert.ToDateTime(t.Min(d => d.Field<DateTime?>("FechaPago"))), maxDate = Convert.ToDateTime(t.Max(d => d.Field<DateTime?>("FechaPago"))) };

                                // The new rows take the book's folios from the first staged
                                // row's NUM_DOC on, above every record already stored.
                                int firstNewDoc = Convert.ToInt32(objBulkBAL.Books.Find(x => x.BookName == "PapelTrabajoERP").Data.Rows[0]["NUM_DOC"]);

                                // The commit comes before the deletes, so a failure leaves the
                                // earlier records stored.
                                objBulkBAL.Commit();

                                // temp is a deferred query. It runs here for the length check and
                                // again for the foreach, both times after Commit, over the book's
                                // Data as it stands at that point.
                                if (temp != null && temp.ToArray().Length > 0)
                                {

                                    // Earlier working-paper records for each Tipo in its min..max
                                    // payment-date range are removed after the commit, so the new
                                    // upload replaces them. Example: Tipo "A" with payments on 2
                                    // and 9 of a month deletes that Tipo's records from the 2nd to
                                    // the 9th, inclusive per the yyyy-MM-dd strings passed. Only
                                    // records numbered below firstNewDoc go, not the freshly
                                    // imported ones.
                                    foreach (var st in temp.ToArray())
                                        PapelTrabajoERPBAL.DeleteByDateBeforeUpload(CallBack, st.typeValue, st.minDate.ToString("yyyy-MM-dd"), st.maxDate.ToString("yyyy-MM-dd"), firstNewDoc);
                                }

                                // Set only after both the commit and every delete have finished.
                                // If a delete throws, the row stays unmarked even though its rows
                                // were committed.
                                dtFiles.Rows[IndexFile]["Imported"] = true;
                            }
                        }
                        else
                        {
                            // No exception is raised: the row stays unmarked, Import moves on to
                            // the next file, and FINISHED still fires at the end.
                            CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "MESSAGE", IntValue = IndexFile, StrValue = "El archivo no cumple con el número de columnas" });

                        }

                    }
                }

                // Reached only when no exception occurs; Import assigns a new value before the
                // next file anyway.
                IndexFile = 0;
            }
            catch (Exception ex)
            {
                // Import's own catch adds its prefix too, so the event text reads "Import: Import:
                // <message>".
                throw new Exception(string.Format("Import: {0}", ex.Message));
            }
        }

        #endregion

        #region Bulk

        /// <summary>
        /// Maps spreadsheet columns 0 to 19 by position; any further columns are ignored. A DataRow
        /// cell holds DBNull.Value rather than null, so the bare null checks let empty cells
        /// through as DBNull. Columns that also test IsNullOrWhiteSpace are left at their default
        /// when the cell is blank.
        /// </summary>
        private DataRow CreateDataRow(DataTable dtBulk, DataRow row)
        {
            try
            {
                DataRow newRow = dtBulk.NewRow();

                if (row[0] != null) newRow["BancoOrigen"] = row[0];
                if (row[1] != null) newRow["NumeroCuentaOrigen"] = row[1];
                if (row[2] != null && !string.IsNullOrWhiteSpace(row[2].ToString())) newRow["BancoDestino"] = row[2];
                if (row[3] != null && !string.IsNullOrWhiteSpace(row[3].ToString())) newRow["NumeroCuentaDestino"] = row[3];
                if (row[4] != null) newRow["CLABEDestino"] = row[4];
                if (row[5] != null && !string.IsNullOrWhiteSpace(row[5].ToString())) newRow["Importe"] = row[5];
                if (row[6] != null) newRow["Moneda"] = row[6];
                if (row[7] != null && !string.IsNullOrWhiteSpace(row[7].ToString())) newRow["TipoCambio"] = row[7];
                // Convert.ToDateTime parses text with the current culture, and a cell that is
                // already a DateTime passes through. Unlike CreateDataRowPT there is no en-US
                // retry, so unparsable text throws.
                if (row[8] != null && !string.IsNullOrWhiteSpace(row[8].ToString())) newRow["FechaMovimientoBanco"] = Convert.ToDateTime(row[8]);
                if (row[9] != null) newRow["Texto"] = row[9];
                if (row[10] != null) newRow["TipoMovimiento"] = row[10];
                if (row[11] != null && !string.IsNullOrWhiteSpace(row[11].ToString())) newRow["NumeroCheque"] = row[11];
                if (row[12] != null) newRow["ReferenciaBancaria"] = row[12];
                if (row[13] != null && !string.IsNullOrWhiteSpace(row[13].ToString())) newRow["CCI"] = row[13];
                if (row[14] != null) newRow["DescripcionCCI"] = row[14];
                // Column 15 feeds Agrupados; it sits between DescripcionCCI and Referencia in the
                // spreadsheet.
                if (row[15] != null) newRow["Agrupados"] = row[15];
                if (row[16] != null) newRow["Referencia"] = row[16];
                // Stored as yyyy-MM-dd text, not as a date value.
                if (row[17] != null && !string.IsNullOrWhiteSpace(row[17].ToString())) newRow["FechaFactura"] = Convert.ToDateTime(row[17]).ToString("yyyy-MM-dd");
                if (row[18] != null && !string.IsNullOrWhiteSpace(row[18].ToString())) newRow["UUID"] = row[18];
                if (row[19] != null && !string.IsNullOrWhiteSpace(row[19].ToString())) newRow["MontoFactura"] = row[19];

                return newRow;
            }
            catch (Exception ex)
            {
                // Conversion errors surface with the prefix "CreateDataSource:".
                throw new Exception(string.Format("CreateDataSource: {0}", ex.Message));
            }
        }

        /// <summary>
        /// Maps the 19 working-paper columns by position. Text is trimmed except for Version and
        /// Tipo. Dates become yyyy-MM-dd strings, and amounts become doubles.
        /// </summary>
        private DataRow CreateDataRowPT(DataTable dtBulk, DataRow row)
        {
            try
            {
                DataRow newRow = dtBulk.NewRow();

                // Stored as read, with no trimming or conversion.
                if (row[0] != null) newRow["Version"] = row[0];
                // Tipo is stored untrimmed here and grouped untrimmed for the delete step.
                // A blank cell is stored as empty text, so every row has a group key.
                if (row[1] != null) newRow["Tipo"] = Convert.ToString(row[1]);
                // Convert.ToString turns a DBNull cell into an empty string, so blank text cells
                // are stored as "" rather than DBNull.
                if (row[2] != null) newRow["CuentaOrigen"] = Convert.ToString(row[2]).Trim();
                if (row[3] != null) newRow["ReferenciaERP"] = row[3].ToString().Trim();
                if (row[4] != null) newRow["ClaveAgrupador"] = Convert.ToString(row[4]).Trim();
                if (row[5] != null) newRow["UUDFactura"] = Convert.ToString(row[5]).Trim();
                // Blank or whitespace cells leave FechaFacturacion unset.
                if (row[6] != null && !string.IsNullOrWhiteSpace(Convert.ToString(row[6])))
                {
                    DateTime date;
                    try
                    {
                        date = Convert.ToDateTime(row[6]);
                    }
                    catch (Exception)
                    {
                        // Text that the current culture rejects is retried with en-US
                        // month/day/year rules. If that fails too, the exception reaches the outer
                        // catch.
                        date = DateTime.Parse(row[6].ToString(), new CultureInfo("en-US", true));
                    }

                    // Stores a ten-character yyyy-MM-dd string whatever culture was used to parse
                    // it.
                    newRow["FechaFacturacion"] = date.ToString("yyyy-MM-dd");
                }

                if (row[7] != null && !string.IsNullOrWhiteSpace(Convert.ToString(row[7])))
                {
                    DateTime date;
                    try
                    {
                        date = Convert.ToDateTime(row[7]);
                    }
                    catch (Exception)
                    {
                        date = DateTime.Parse(row[7].ToString(), new CultureInfo("en-US", true));
                    }
                    // This value is what ImportFile groups by Tipo to find the date range whose
                    // earlier records are deleted.
                    newRow["FechaPago"] = date.ToString("yyyy-MM-dd");
                }

                if (row[8] != null) newRow["Clave"] = Convert.ToString(row[8]).Trim();
                if (row[9] != null) newRow["RFC"] = Convert.ToString(row[9]).Trim();
                if (row[10] != null) newRow["RazonSocial"] = Convert.ToString(row[10]).Trim();
                if (row[11] != null) newRow["Concepto"] = Convert.ToString(row[11]).Trim();
                // TryParse uses the current culture and leaves temp at 0 on failure. So a blank or
                // non-numeric cell such as "abc" stores 0, and "1234.5" stores 1234.5 under a
                // culture that uses a dot for decimals.
                if (row[12] != null) { double temp; Double.TryParse(Convert.ToString(row[12]), out temp); newRow["Importe"] = temp; }
                if (row[13] != null) newRow["MonedaPago"] = Convert.ToString(row[13]).Trim();
                // Same rule as Importe: an unparsable value becomes 0.
                if (row[14] != null) { double temp; Double.TryParse(Convert.ToString(row[14]), out temp); newRow["TipoCambioPago"] = temp; }
                if (row[15] != null) { double temp; Double.TryParse(Convert.ToString(row[15]), out temp); newRow["MontoPagoBanco"] = temp; }

                // Uses the same two-step date parsing as FechaFacturacion and FechaPago.
                if (row[16] != null && !string.IsNullOrWhiteSpace(Convert.ToString(row[16])))
                {
                    DateTime date;
                    try
                    {
                        date = Convert.ToDateTime(row[16]);
                    }
                    catch (Exception)
                    {
                        date = DateTime.Parse(row[16].ToString(), new CultureInfo("en-US", true));
                    }

                    newRow["FechaPagoBanco"] = date.ToString("yyyy-MM-dd");
                }

                if (row[17] != null) newRow["Referencia"] = Convert.ToString(row[17]).Trim();
                // The last mapped column, index 18, which gives 19 columns in all, matching the
                // column check in ImportFile.
                if (row[18] != null) newRow["Marca"] = Convert.ToString(row[18]).Trim();

                return newRow;
            }
            catch (Exception ex)
            {
                // Any failure while mapping, including a date that fails both parses, surfaces
                // with the prefix "CreateDataRowPT:".
                throw new Exception(string.Format("CreateDataRowPT: {0}", ex.Message));
            }
        }

        #endregion

        #endregion
    }
}
