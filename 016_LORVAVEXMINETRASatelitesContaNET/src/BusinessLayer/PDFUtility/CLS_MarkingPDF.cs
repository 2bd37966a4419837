/*
 * Matches rows of a financial report to positions in bank statement PDFs, then writes mark text
 * and row highlights into copies of those PDFs. A caller first shapes the report with ConvertData
 * and fills the file table with LoadFiles or GetEstadosCuentaExcel, and loads templates and mark
 * settings. Find then walks the file table and hands each file's matching rows to FindDataTable.
 * FindDataTable extracts page text, locates each field value, narrows the hits through
 * ValidateSearches and EvaluateSearches, and adds them to the shared PDFSearchResults list.
 * Resolve copies order, page and mark text from those results back into the report and mark
 * settings, and MarkPDF draws the marks. Progress and errors travel through CallBack events, so
 * CallBack must be set before any method that fires them.
 */
#region Using

using LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer.PDFUtility;
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer.PDFUtility.BancoAmericaCentral;
using LORVAVEX.PROCNASA.BackgroundTask;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using DevExpress.Pdf;
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer.EstadosDeCuenta;

#endregion

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer.PDFUtility
{
    /// <summary>
    /// Proporciona el API para realizar las operaciones de la pantalla de Marcado de PDF.
    /// </summary>
    public class CLS_MarkingPDF
    {
        #region Variables Locales

        /// <summary>
        /// Backing store of dtFiles, holding one row per PDF to search. CreateTableFiles and
        /// CreateTableFilesExcel replace it; GetEstadosCuentaExcel reads its row count, so one of
        /// them must run first. Find iterates it.
        /// </summary>
        private DataTable _dtFiles;
        /// <summary>
        /// Text of every page of the PDF being searched, where index 0 holds page 1. FindDataTable
        /// rebuilds it for each document and SearchTextByPage scans it, so SearchTextByPage only
        /// gives correct pages while the same document is loaded.
        /// </summary>
        public List<string> TextPagesPDF;

        #endregion

        #region Propiedades

        /// <summary>
        /// Muestra lista de PDFs a buscar.
        /// </summary>
        public List<string> ListFiles { set; get; }
        /// <summary>
        /// Muestra resultados de las busquedas en los PDFs.
        /// </summary>
        public List<CLS_PDFSearchResult_Info> PDFSearchResults { set; get; }
        /// <summary>
        /// Muestra resultados del DataTable
        /// </summary>
        public Dictionary<String, List<CLS_PDFSearchResult_Info>> SearchResults { set; get; }
        /// <summary>
        /// Muestra el control de Eventos desde BackGroundWorker
        /// </summary>
        public CLS_BackgroundCallBack CallBack { set; get; }
        /// <summary>
        /// Muestra los campos en los Templates de Busqueda.
        /// </summary>
        public List<CLS_PDFUtility.Field> Fields { set; get; }
        /// <summary>
        /// Muestra el nombre del campo clave o llave.
        /// </summary>
        public string keyFieldName { set; get; }
        /// <summary>
        /// Muestra si la busqueda es por fila o por campo.
        /// </summary>
        public bool isRow { set; get; }
        /// <summary>
        /// Muestra el nombre de la columna que contiene el Identificador.
        /// </summary>
        public string IdentifierColumnName { set; get; }
        /// <summary>
        /// Muestra el nombre de la columna de la cuenta bancaria.
        /// </summary>
        public string AccountNumberColumnName { set; get; }

        /// <summary>
        /// Propiedad que contiene los archivos encontrados de acuerdo a los datos del reporte
        /// </summary>
        public DataTable dtFiles
        {
            get { return _dtFiles; }
            set { _dtFiles = value; }
        }

        /// <summary>
        /// Propiedad que contiene los datos del Reporte.
        /// </summary>
        public DataTable dtReport { set; get; }

        /// <summary>
        /// Propiedad que contiene los registros duplicados encontrados
        /// </summary>
        public DataTable dtDuplicates { set; get; }

        /// <summary>
        /// Muestra la configuración del PDFs de las marcas.
        /// </summary>
        public CLS_MarkingConfiguration MarkingConfigurationsInfo { set; get; }
        /// <summary>
        /// Muestra la configuracion del PDF de busqueda.
        /// </summary>
        public CLS_PDFUtility.TemplatesPDFInfo TemplatesPDFInfo { set; get; }

        #endregion

        #region Eventos de Inicializacion

        /// <summary>
        /// Constructor de la clase CLS_MarkingPDF.
        /// </summary>
        public CLS_MarkingPDF()
        {

        }

        #endregion

        #region Metodos

        /// <summary>
        /// Returns a new DataSet: a copy of the first table with working columns added, plus a copy
        /// of the second table, joined again by the first relation. The input must have at least
        /// two tables and one relation; any failure is rethrown with a "ConvertData: " prefix and
        /// the original exception type is lost.
        /// </summary>
        public DataSet ConvertData(DataSet ds)
        {
            try
            {
                // The reader is taken from the original table so its rows can be loaded into the
                // clone, whose schema has more columns; Load matches columns by name, and added
                // columns get their defaults or auto-increment values.
                var reader = ds.Tables[0].CreateDataReader();
                var dt = ds.Tables[0].Clone();
                // No is numbered 1, 2, 3 in load order. Later code uses No both as the key of a
                // result (Id) and as No - 1 to index report rows, so rows must not be reordered or
                // removed after loading.
                dt.Columns.Add(new DataColumn()
                {
                    ColumnName = "No",
                    AutoIncrement = true,
                    AutoIncrementSeed = 1,
                    AutoIncrementStep = 1,
                    DataType = typeof(int),
                    Unique = true
                });

                dt.Columns["No"].SetOrdinal(0);

                // No now sits at ordinal 0, so an existing Marca column is at ordinal 1 or later,
                // and the condition adds the column only when IndexOf returns -1.
                if (dt.Columns.IndexOf("Marca") <= 0)
                {
                    dt.Columns.Add("Marca", typeof(string));
                }

                // Encontrado starts false for every loaded row; Resolve sets it to true for rows
                // matched in a PDF, and SortByColumn filters on it.
                dt.Columns.Add(new DataColumn()
                {
                    ColumnName = "Encontrado",
                    DataType = typeof(bool),
                    DefaultValue = false
                });
                // OrdenDeBusqueda, Pagina and MarcaEnPDF stay empty until Resolve and SortByColumn
                // fill them from the search results.
                dt.Columns.Add("OrdenDeBusqueda", typeof(int));
                dt.Columns.Add("Pagina", typeof(int));
                dt.Columns.Add("MarcaEnPDF", typeof(string));
                dt.Load(reader);
                var newDs = new DataSet();
                newDs.Tables.Add(dt);
                // A copy of the detail table is added, because a DataTable can only belong to one
                // DataSet.
                newDs.Tables.Add(ds.Tables[1].Copy());
                // The relation is rebuilt by the column names of the first parent and first child
                // column of the original relation. Passing false creates no constraints, so detail
                // rows without a parent row do not make the add fail.
                newDs.Relations.Add(new DataRelation("Detalles", newDs.Tables[0].Columns[ds.Relations[0].ParentColumns[0].ColumnName], newDs.Tables[1].Columns[ds.Relations[0].ChildColumns[0].ColumnName], false));

                return newDs;
            }
            catch (Exception ex)
            {
                throw new Exception("ConvertData: " + ex.Message);
            }
        }

        /// <summary>
        /// Single-table version that also puts a Seleccion flag at ordinal 0 and No at ordinal 1.
        /// Find keeps only rows whose Seleccion is true, and Resolve's CompletarNumeracion mode
        /// selects "Seleccion = true", so the UI is expected to set this flag before searching.
        /// </summary>
        public DataTable ConvertData(DataTable dt)
        {
            try
            {
                var reader = dt.CreateDataReader();

                var schema = dt.Clone();
                schema.Columns.Add(new DataColumn()
                {
                    ColumnName = "Seleccion",
                    DefaultValue = false,
                    DataType = typeof(bool)
                });

                schema.Columns.Add(new DataColumn()
                {
                    ColumnName = "No",
                    AutoIncrement = true,
                    AutoIncrementSeed = 1,
                    AutoIncrementStep = 1,
                    DataType = typeof(int),
                    Unique = true
                });

                // Seleccion is placed first and No second; a Marca column that already exists
                // therefore sits at ordinal 2 or later, and the check below adds Marca only when
                // it is absent.
                schema.Columns["Seleccion"].SetOrdinal(0);
                schema.Columns["No"].SetOrdinal(1);

                if (schema.Columns.IndexOf("Marca") <= 0)
                {
                    schema.Columns.Add("Marca", typeof(string));
                }

                schema.Columns.Add(new DataColumn()
                {
                    ColumnName = "Encontrado",
                    DataType = typeof(bool),
                    DefaultValue = false
                });
                schema.Columns.Add("OrdenDeBusqueda", typeof(int));
                schema.Columns.Add("Pagina", typeof(int));
                schema.Columns.Add("MarcaEnPDF", typeof(string));
                // Loaded rows get Seleccion false, Encontrado false, and consecutive No values
                // starting at 1.
                schema.Load(reader);

                return schema;
            }
            catch (Exception ex)
            {
                throw new Exception("ConvertData: " + ex.Message);
            }
        }

        /// <summary>
        /// Inicializa la Tabla de Archivos.
        /// </summary>
        /// <returns>DataTable.</returns>
        private DataTable CreateTableFiles()
        {
            // The ten columns are filled by position in LoadFiles' Rows.Add calls, so their order
            // must match the argument order there.
            _dtFiles = new DataTable();
            _dtFiles.Columns.Add("AccountNumber", typeof(string));
            _dtFiles.Columns.Add("Banco", typeof(string));
            _dtFiles.Columns.Add("Year", typeof(string));
            _dtFiles.Columns.Add("Month", typeof(string));
            _dtFiles.Columns.Add("MonthName", typeof(string));
            _dtFiles.Columns.Add("FilePath", typeof(string));
            _dtFiles.Columns.Add("FileName", typeof(string));
            _dtFiles.Columns.Add("SearchTemplate", typeof(string));
            _dtFiles.Columns.Add("FileAlterPath", typeof(string));
            _dtFiles.Columns.Add("FolderMarkedPDF", typeof(string));
            return _dtFiles;
        }

        /// <summary>
        /// Inicializa la Tabla de Archivos Excel.
        /// </summary>
        /// <returns></returns>
        public DataTable CreateTableFilesExcel()
        {
            // Six columns for the spreadsheet flow. GetEstadosCuentaExcel passes five values by
            // position, so FolderMarkedPDF stays DBNull until MarkPDF writes it.
            _dtFiles = new DataTable();
            _dtFiles.Columns.Add("AccountNumber", typeof(string));
            _dtFiles.Columns.Add("FilePath", typeof(string));
            _dtFiles.Columns.Add("FileName", typeof(string));
            _dtFiles.Columns.Add("SearchTemplate", typeof(string));
            _dtFiles.Columns.Add("FileAlterPath", typeof(string));
            _dtFiles.Columns.Add("FolderMarkedPDF", typeof(string));
            return _dtFiles;
        }

        /// <summary>
        /// Identifica las cuentas distintas del DataTable del Reporte y las agrega a la Tabla de Archivos.
        /// </summary>
        /// <param name="dtReport">DataTable con la informacion del Reporte</param>
        /// <param name="column">Columna que contiene el numero de cuenta</param>
        public void GetEstadosCuentaExcel(DataTable dtReport, string column)
        {
            try
            {
                // Clears earlier rows so a repeated call does not add the same account twice; it
                // needs _dtFiles to have been created.
                if (_dtFiles.Rows.Count > 0)
                {
                    _dtFiles.Rows.Clear();
                }

                // Distinct on the anonymous type compares by account number. Field<string> returns
                // null for DBNull, and those rows are skipped.
                foreach (var x in (dtReport.AsEnumerable().Select(x => new { NumeroCuenta = x.Field<string>(column) }).Distinct().ToArray()))
                {
                    if (x.NumeroCuenta == null)
                    {
                        continue;
                    }
                    // Values go in by position: AccountNumber, then empty FilePath, FileName,
                    // SearchTemplate and FileAlterPath. Find skips a row until its FilePath and
                    // SearchTemplate are filled.
                    _dtFiles.Rows.Add(x.NumeroCuenta.ToString(), "", "", "", "");
                }
            }
            catch (Exception ex)
            {
                throw new Exception("GetEstadosCuentaExcel: " + ex.Message);
            }
        }

        /// <summary>
        /// Carga las marcas del archivo de configuración.
        /// </summary>
        /// <returns>DataTable con los datos de las Marcas</returns>
        public DataTable LoadMarkingConfig()
        {
            try
            {
                //Carga inicial de marcas
                MarkingConfigurationsInfo = CLS_PDFUtility.LoadConfig<CLS_MarkingConfiguration>(CLS_MarkingConfiguration.FileNameConfig);
                DataTable tabla = new DataTable();
                tabla.Columns.Add("Id", typeof(int));
                tabla.Columns.Add("Name", typeof(string));
                tabla.Columns.Add("Imagen", typeof(byte[]));
                // A missing or unreadable configuration yields a table with the three columns and
                // no rows.
                if (MarkingConfigurationsInfo != null)
                {
                    foreach (CLS_MarkingConfiguration_Info item in MarkingConfigurationsInfo.Configurations)
                    {
                        // Imagen holds a file path whose bytes are read here; a missing image file
                        // throws and the whole load fails with a "LoadMarkingConfig: " prefix.
                        tabla.Rows.Add(item.Id, item.Name, File.ReadAllBytes(item.Imagen));
                    }
                }

                return tabla;
            }
            catch (Exception ex)
            {
                throw new Exception("LoadMarkingConfig: " + ex.Message);
            }
        }

        /// <summary>
        /// Carga los Templates del archivo de configuración.
        /// </summary>
        /// <returns>List con los nombres de los Templates</returns>
        public List<string> LoadTemplates()
        {
            try
            {
                // Replaces TemplatesPDFInfo, which Find and MarkPDF later search by template name.
                TemplatesPDFInfo = CLS_PDFUtility.LoadConfig<CLS_PDFUtility.TemplatesPDFInfo>(CLS_PDFUtility.FileNameConfigTemplate);
                List<string> templatesNames = new List<string>();

                // If the configuration cannot be loaded, an empty instance takes its place so
                // TemplatesPDFInfo is not left null, and the returned list is empty.
                if (TemplatesPDFInfo == null)
                {
                    TemplatesPDFInfo = new CLS_PDFUtility.TemplatesPDFInfo();
                }
                else
                {
                    foreach (var item in TemplatesPDFInfo.Templates)
                    {
                        templatesNames.Add(item.TemplateName);
                    }
                }

                return templatesNames;
            }
            catch (Exception ex)
            {
                throw new Exception("LoadTemplates: " + ex.Message);
            }
        }
        /// <summary>
        /// Carga los Templates del archivo de configuración de busquedas en excel.
        /// </summary>
        /// <returns></returns>
        public List<string> LoadTemplatesPDF()
        {
            try
            {   
                // Same steps as LoadTemplates but reads the spreadsheet search template file, and
                // also replaces TemplatesPDFInfo, so whichever of the two runs last decides which
                // templates Find can use.
                TemplatesPDFInfo = CLS_PDFUtility.LoadConfig<CLS_PDFUtility.TemplatesPDFInfo>(CLS_PDFUtility.FileNameConfigTemplateExcel);
                List<string> templatesNames = new List<string>();

                if (TemplatesPDFInfo == null)
                {
                    TemplatesPDFInfo = new CLS_PDFUtility.TemplatesPDFInfo();
                }
                else
                {
                    foreach (var item in TemplatesPDFInfo.Templates)
                    {
                        templatesNames.Add(item.TemplateName);
                    }
                }

                return templatesNames;
            }
            catch (Exception ex)
            {
                throw new Exception("LoadTemplates: " + ex.Message);
            }
        }

        /// <summary>
        /// Busca los estados de cuenta para cada registro del DataTable
        /// </summary>
        /// <param name="dtReport">DataTable con la informacion del Reporte</param>
        /// <returns>DataTable con los estados encontrados</returns>
        public DataTable LoadFiles(DataTable dtReport)
        {
            try
            {
                
                // Discards any earlier file table and creates the ten-column version.
                CreateTableFiles();

                // One group per account, month ("MM") and year ("yyyy"), so every movement of one
                // account in one month leads to a single statement PDF. FechaMovimientoBanco must
                // hold a date in every row, because Field<DateTime> throws on DBNull. The query is
                // deferred and runs in the foreach below.
                var FilesToSearch = dtReport.AsEnumerable()
                    .GroupBy(row => new { CuentaOrigen = (row.Field<string>("CuentaOrigen")), Mes = row.Field<DateTime>("FechaMovimientoBanco").ToString("MM"), Anio = (row.Field<DateTime>("FechaMovimientoBanco").ToString("yyyy")) })
                    .Select(g => new { NumeroCuenta = g.Key.CuentaOrigen, g.Key.Mes, g.Key.Anio });


                if (FilesToSearch != null)
                {


                    // A single data-access object serves all groups. When its connection string is
                    // blank, no lookup is made and rows are added without a file.
                    CLS_ExternalAccountStatements_BAL _cls_externalAccountStatements = new CLS_ExternalAccountStatements_BAL();
                    foreach (var file in FilesToSearch)
                    {
                        if (!String.IsNullOrWhiteSpace(_cls_externalAccountStatements.ConnectionString))
                        {                            
                            // The first row of the account info supplies the account number,
                            // company, bank and bank name. If the account is unknown and no row
                            // comes back, Rows[0] throws and the whole load fails with a
                            // "LoadFiles: " prefix.
                            DataTable dtInfoBanco = _cls_externalAccountStatements.GetInfoAccountNumber(file.NumeroCuenta);
                            
                            // Month and year come from the grouping keys; the year string is
                            // converted to int, and the month is passed as the two-digit string,
                            // for example "03".
                            string filePath = _cls_externalAccountStatements.GetFile(Convert.ToString(dtInfoBanco.Rows[0]["NumeroCuenta"]), dtInfoBanco.Rows[0]["Empresa"].ToString(), dtInfoBanco.Rows[0]["Banco"].ToString(), file.Mes, Convert.ToInt32(file.Anio));
                            
                            // FileName is set only when GetFile returned a path and the file
                            // exists on disk; otherwise it stays "". StartConfiguration counts
                            // those empty names to report missing statements.
                            _dtFiles.Rows.Add(file.NumeroCuenta, dtInfoBanco.Rows[0]["NombreBanco"], file.Anio, file.Mes, CLS_ExternalAccountStatements_BAL.GetMonthName(Convert.ToInt32(file.Mes)), filePath, !string.IsNullOrWhiteSpace(filePath) && File.Exists(filePath) ? new FileInfo(filePath).Name : "", "", "");
                        }
                        else
                        {
                            // Without a connection string the bank name, path and file name are
                            // empty. Find skips rows with a blank FilePath, so these accounts are
                            // searched only if a path is supplied later.
                            _dtFiles.Rows.Add(file.NumeroCuenta, "", file.Anio, file.Mes, CLS_ExternalAccountStatements_BAL.GetMonthName(Convert.ToInt32(file.Mes)), "", "", "", "");
                        }
                    }
                }

                return _dtFiles;
            }
            catch (Exception ex)
            {
                throw new Exception("LoadFiles: " + ex.Message);
            }
        }

        /// <summary>
        /// Codifica y decodifica caracteres especiales 
        /// </summary>
        /// <param name="sText">Texto a codificar o decodificar</param>
        /// <param name="sCodepageIn">Pagina de códigos origen</param>
        /// <param name="sCodepageOut">Página de códigos destino</param>
        /// <returns></returns>
        public string ConvertTextTo(string sText, string sCodepageIn = "ISO-8859-8", string sCodepageOut = "ISO-8859-8")
        {
            // Turns sText into UTF-8 bytes, converts them from sCodepageIn to sCodepageOut, and
            // decodes the result as ISO-8859-1. A blank input or any encoding error gives "".
            // FindDataTable calls it with UTF-8 as the source and the template's encoding as the
            // target.
            string sResult = string.Empty;
            try
            {
                if (!string.IsNullOrWhiteSpace(sText))
                {
                    // Example with a target of ISO-8859-1: "ñ" becomes the UTF-8 bytes C3 B1,
                    // Encoding.Convert decodes them as UTF-8 and re-encodes them as the single
                    // byte F1, and decoding F1 as ISO-8859-1 gives "ñ" again.
                    sResult = Encoding.GetEncoding("ISO-8859-1").GetString(Encoding.Convert(Encoding.GetEncoding(sCodepageIn), Encoding.GetEncoding(sCodepageOut), Encoding.UTF8.GetBytes(sText)));
                }
            }
            catch (Exception)
            {
                sResult = "";
            }
            return sResult;
        }

        #region Proceso de Busqueda

        /// <summary>
        /// Inicia las configuraciones necesarias para dar paso a el proceso de busqueda, busqueda y marcado de PDF.
        /// </summary>
        /// <param name="dtReport">DataTable con la informacion del Reporte</param>
        public void StartConfiguration(DataTable dtReport)
        {
            // Runs the setup steps in order and reports each to the UI: splash, converted report
            // (SETDATASOURCE), mark list (SETMARKS), then CONFIGCOMPLETED. Errors are not thrown
            // but sent as an ERROR event, which itself needs CallBack to be set.
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = "Iniciado configuraciones" });

                // The converted table replaces only the local parameter; the caller receives it
                // through the SETDATASOURCE event, and LoadFiles groups this converted table.
                dtReport = ConvertData(dtReport);
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SETDATASOURCE", TableValue = dtReport });

                dtFiles = LoadFiles(dtReport);

                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SETMARKS", TableValue = LoadMarkingConfig() });
                // BoolValue is true when at least one statement row has an empty FileName, meaning
                // its PDF was not found. Rows where FileName is DBNull would not match this
                // filter.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "CONFIGCOMPLETED", BoolValue = dtFiles.Select("FileName = '' ").Length >= 1 });
            }
            catch (Exception ex)
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "ERROR", MssgError = ex.Message });
            }
        }

        /// <summary>
        /// Realiza las busquedas en los PDF.
        /// </summary>
        /// <param name="dtReport">DataTable con la informacion del Reporte</param>
        public void Find(DataTable dtReport)
        {
            // Searches every file row against the report rows of the same account, month and year
            // that have Seleccion set. dtReport must already have the columns added by
            // ConvertData(DataTable), because No and Seleccion are read here and in FindDataTable.
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento..." });

                string message = "Busqueda finalizada" + Environment.NewLine + Environment.NewLine + "Clic en Aplicar Marcas para generar los PDF con las Marcas.";
                // Results of earlier searches are dropped; this list is the one Resolve and
                // MarkPDF read afterwards.
                PDFSearchResults = new List<CLS_PDFSearchResult_Info>();
                // An empty copy of the report schema. FindDataTable adds to it the rows that
                // produced more than one hit, and it goes back to the UI with FINISHEDSEARCH.
                dtDuplicates = dtReport.Clone();
                // Counts only files that were actually searched; it feeds the "Archivo x de y"
                // text, whose total counts all file rows.
                int i = 0;
                foreach (DataRow iRow in _dtFiles.Rows)
                {
                    // The file row's SearchTemplate must name a loaded template. When none
                    // matches, idTemplate is null, the later idTemplate.Fields access throws, and
                    // the search ends with an ERROR event.
                    var idTemplate = TemplatesPDFInfo.Templates.Find(x => x.TemplateName == Convert.ToString(iRow["SearchTemplate"]));

                    SearchResults = new Dictionary<string, List<CLS_PDFSearchResult_Info>>();

                    var _file = Convert.ToString(iRow["FilePath"]);
                    var AccountNumber = Convert.ToString(iRow["AccountNumber"]);

                    // Deferred query; Count() and CopyToDataTable each enumerate it again. Both
                    // the month and the year of the movement date must equal the file row's
                    // values, after converting the stored strings to int.
                    var LookUpTable = dtReport.AsEnumerable().Where(row => row.Field<DateTime>("FechaMovimientoBanco").Month == Convert.ToInt32(iRow["Month"])
                                                            && row.Field<DateTime>("FechaMovimientoBanco").Year == Convert.ToInt32(iRow["Year"])
                                                            && row.Field<bool>("Seleccion")
                                                            && row.Field<string>("CuentaOrigen") == AccountNumber);

                    // Files without a path, or without selected report rows for that account and
                    // month, are skipped without any event.
                    if (LookUpTable != null && !string.IsNullOrWhiteSpace(_file) && LookUpTable.Count() > 0)
                    {
                        // The copy keeps each row's No, which FindDataTable stores as the result
                        // Id so it can be traced back to the report.
                        var LookUpTableNoFilter = LookUpTable.CopyToDataTable();

                        CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgGral = string.Format("Archivo {0} de {1}", i + 1, _dtFiles.Rows.Count) });
                        // Only template fields marked Selected are searched; keyFieldName and
                        // isRow come from the class properties.
                        var _PDFSearchResults = FindDataTable(LookUpTableNoFilter, idTemplate.Fields.FindAll(x => x.Selected), idTemplate.Encoding, keyFieldName, isRow, _file);

                        PDFSearchResults.AddRange(_PDFSearchResults);
                        i++;
                    }
                }

                // If no file produced a result, the closing message says the movements were not
                // found.
                if (PDFSearchResults == null || PDFSearchResults.Count <= 0)
                {
                    message = "Los Movimientos no fueron encontrados en los Estados de cuenta.";
                }

                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "FINISHEDSEARCH", TableValue = dtDuplicates, MssgGral = message });

            }
            catch (Exception ex)
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "ERROR", MssgError = "Find: " + ex.Message });
            }
        }

        /// <summary>
        /// Realiza las busquedas en los PDF con columna pasada por el usuario.
        /// </summary>
        /// <param name="dtReport">DataTable con la informacion del Reporte</param>
        public void Find(DataTable dtReport, string columnaExcel)
        {
            // Spreadsheet-flow search: report rows are matched to a file only by the value in
            // columnaExcel equal to the file row's AccountNumber, with no date or Seleccion
            // filter. k counts the searched files for the progress text.
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento..." });

                string message = "Busqueda finalizada.";
                PDFSearchResults = new List<CLS_PDFSearchResult_Info>();
                int i = 0;
                int j = 0;
                dtDuplicates = dtReport.Clone();
                int k = 0;
                foreach (DataRow iRow in _dtFiles.Rows)
                {
                    var idTemplate = TemplatesPDFInfo.Templates.Find(x => x.TemplateName == Convert.ToString(iRow["SearchTemplate"]));

                    SearchResults = new Dictionary<string, List<CLS_PDFSearchResult_Info>>();

                    var _file = Convert.ToString(iRow["FilePath"]);
                    var AccountNumber = Convert.ToString(iRow["AccountNumber"]);

                    // Field<string> requires columnaExcel to hold string values; a column of
                    // another type throws a cast error and ends the search with an ERROR event.
                    var LookUpTable = dtReport.AsEnumerable().Where(row => row.Field<string>(columnaExcel) == AccountNumber);

                    if (LookUpTable != null && !string.IsNullOrWhiteSpace(_file) && LookUpTable.Count() > 0)
                    {
                        var LookUpTableNoFilter = LookUpTable.CopyToDataTable();

                        CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgGral = string.Format("Archivo {0} de {1}", k + 1, _dtFiles.Rows.Count) });
                        if (!String.IsNullOrWhiteSpace(IdentifierColumnName))
                        {


                            // Number of distinct identifier values among this file's rows; with an
                            // identifier column set, FindDataTable searches only the first row of
                            // each run of the same identifier.
                            int cuenta = LookUpTableNoFilter.AsEnumerable().Select(r => r[IdentifierColumnName]).Distinct().Count();
                            j += cuenta;
                        }

                        var _PDFSearchResults = FindDataTable(LookUpTableNoFilter, idTemplate.Fields.FindAll(x => x.Selected), idTemplate.Encoding, keyFieldName, isRow, _file);
                        // i totals the hits of all files, including ambiguous ones.
                        i += _PDFSearchResults.Count;
                        PDFSearchResults.AddRange(_PDFSearchResults);
                        k++;
                    }
                }

                if (PDFSearchResults == null || PDFSearchResults.Count <= 0)
                {
                    message = "Los Movimientos no fueron encontrados en los Estados de cuenta.";
                }

                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "FINISHEDSEARCH", TableValue = dtDuplicates, MssgGral = message });

            }
            catch (Exception ex)
            {
                // In this overload the error text travels in MssgGral rather than MssgError.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "ERROR", MssgGral = "Find: " + ex.Message });
            }
        }

        /// <summary>
        /// Realiza la busqueda de los datos de un DataTable en un PDF.
        /// </summary>
        /// <param name="files">Ruta del Archivo a Buscar</param>
        /// <param name="AccountNumber">Numero de la cuenta a Buscar</param>
        /// <param name="dt">Datos del Reporte</param>
        public void FindDataTable(string files, string AccountNumber, DataTable dt)
        {
            // Searches one PDF for the rows of dt with the class's Fields, keyFieldName and isRow,
            // and without re-encoding the values. PDFSearchResults is replaced, not added to, so
            // earlier results are lost.
            try
            {
                PDFSearchResults = new List<CLS_PDFSearchResult_Info>();
                PDFSearchResults.AddRange(FindDataTable(dt, Fields, null, keyFieldName, isRow, files));

                DataTable dtFilter = new DataTable();

                if (PDFSearchResults != null && PDFSearchResults.Count > 0)
                {
                    // Ids of rows that have at least one hit marked as not valid, which happens
                    // when a row matched more than one place.
                    List<int> DifIds =
                        PDFSearchResults.Where(
                            w => !w.ItIsValid).Select(x => x.Id).Distinct().ToList();

                    if (DifIds != null && DifIds.Count > 0)
                    {
                        // Builds a filter such as "No in (3,7)" for Ids 3 and 7 and copies those
                        // rows.
                        dtFilter = dt.Select("No in (" + string.Join(",", DifIds) + ")").CopyToDataTable();
                    }
                }
            }
            catch (Exception ex)
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "ERROR", MssgError = "FindDataTable: " + ex.Message });
            }
        }

        /// <summary>
        /// Realiza la busqueda de los datos de un DataTable en un PDF.
        /// </summary>
        /// <param name="LookUpTable">DataTable con los datos a buscar.</param>
        /// <param name="Fields">Columnas contenidas en el DataTable</param>
        /// <param name="strEncoding">Codificación de los datos.</param>
        /// <param name="keyFieldName">Nombre de la llave.</param>
        /// <param name="isRow">Si la busqueda es por fila o por campo.</param>
        /// <param name="filePath">Ruta del PDF.</param>
        /// <returns>Resultado de la Busqueda</returns>
        public List<CLS_PDFSearchResult_Info> FindDataTable(DataTable LookUpTable, List<CLS_PDFUtility.Field> Fields, string strEncoding, string keyFieldName, bool isRow, string filePath)
        {
            // Searches one PDF for every row of LookUpTable and returns one result per remaining
            // hit. Per row, each selected field value is formatted, optionally re-encoded, looked
            // up first in the file's saved results and otherwise searched page by page; the
            // collected hits are then narrowed by ValidateSearches. Any error is rethrown with a
            // "SearchData: " prefix.
            try
            {
                // Set when a selected field of the current row is empty; that row is skipped and
                // the flag cleared.
                bool isEmpty = false;
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgDet = "Obteniendo información" });

                // File name without its extension, used as the key of the saved results. Only
                // ".pdf" and ".PDF" are removed, so "Estado.PDF" becomes "Estado" while a
                // mixed-case ".Pdf" stays.
                string iFile = new FileInfo(filePath).Name.Replace(".pdf", "").Replace(".PDF", "");
                List<CLS_PDFSearchResult_Info> _PDFSearchResults = new List<CLS_PDFSearchResult_Info>();
                // Progress counter of processed rows. It advances for searched rows and for
                // skipped repeats of an identifier, but not for rows skipped because a field is
                // empty.
                int ItKey = 0;

                using (PdfDocumentProcessor documentProcessor = new PdfDocumentProcessor())
                {
                    PdfTextSearchParameters pdfParams = new PdfTextSearchParameters();
                    pdfParams.CaseSensitive = false;
                    pdfParams.WholeWords = true;

                    documentProcessor.LoadDocument(filePath);

                    // Hits saved from earlier runs on a file of the same name; values found there
                    // are not searched again, and new hits are added and saved at the end.
                    ResultsInfo ResultsFile = ResultsInfo.LoadConfig(iFile);

                    TextPagesPDF = new List<string>();

                    // GetPageText takes a 1-based page number, so list index i holds page i + 1;
                    // SearchTextByPage relies on this.
                    for (int i = 0; i < documentProcessor.Document.Pages.Count; i++)
                    {
                        TextPagesPDF.Add(documentProcessor.GetPageText(i + 1));
                    }




                    // Identifier of the last row handled. With an identifier column set, only the
                    // first row of a run of consecutive rows with the same identifier is searched:
                    // for identifiers A, A, B, A the first, third and fourth rows are searched.
                    String keyRef = "";

                    foreach (DataRow item in LookUpTable.Rows)
                    {
                        try
                        {

                            CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgDet = string.Format("Buscando {0} de {1}", ItKey + 1, LookUpTable.Rows.Count) });
                            // First marks the grid row (No - 1 as a zero-based index) as not
                            // found; it is marked again below once hits are known.
                            CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "MARKROW", IntValue = Convert.ToInt32(item["No"]) - 1, BoolValue = false });
                            List<CLS_PDFSearchResult_Info> Names = new List<CLS_PDFSearchResult_Info>();

                            if (!string.IsNullOrWhiteSpace(IdentifierColumnName))
                            {
                                if (keyRef == item[IdentifierColumnName].ToString())
                                {
                                    ItKey++;
                                    continue;
                                }
                                else keyRef = item[IdentifierColumnName].ToString();
                            }



                            foreach (var ifiled in Fields)
                            {
                                // An empty field ends the loop for this row; DBNull turns into ""
                                // through Convert.ToString, so it is caught by the second test.
                                if (item[ifiled.Name] == null || (Convert.ToString(item[ifiled.Name]) == ""))
                                {
                                    isEmpty = true;
                                    break;
                                }

                                else
                                {
                                    // The raw value is formatted as the field's format and type
                                    // say, so it matches the text as printed in the PDF.
                                    string Word = CLS_PDFUtility.GetFormat(Convert.ToString(item[ifiled.Name]), ifiled.Format, ifiled.Type);


                                    if (!string.IsNullOrWhiteSpace(strEncoding))
                                    {
                                        // Only when the template has an encoding; a failed
                                        // conversion gives "", and an empty Word would then be
                                        // searched.
                                        Word = ConvertTextTo(Word, Encoding.UTF8.HeaderName, strEncoding);

                                    }


                                    // Saved hits are matched by value only, so a hit saved under
                                    // another field with the same text is reused with that field's
                                    // FieldName.
                                    List<CLS_PDFSearchResult_Info> results = ResultsFile.Results.FindAll(x => (x.Value == Convert.ToString(Word)));
                                    if (results != null && results.Count > 0)
                                    {
                                        Names.AddRange(results);
                                    }


                                    else
                                    {

                                        // No saved hit: the pages are searched, and the new hits,
                                        // even none, go into the saved results for later rows.
                                        results = SearchTextByPage(documentProcessor, Word, ifiled.Name);
                                        Names.AddRange(results);
                                        ResultsFile.Results.AddRange(results);
                                    }
                                }
                            }

                            if (isEmpty)
                            {
                                isEmpty = false;
                                continue;
                            }

                            // Keeps only the hits that ValidateSearches accepts for this row.
                            Names = ValidateSearches(Names, documentProcessor, Fields, keyFieldName);

                            if (Names != null && Names.Count > 0)
                            {
                                foreach (CLS_PDFSearchResult_Info info in Names)
                                {
                                    // One result per remaining hit, tied to the row's No and
                                    // identifier. ItIsValid is true only when exactly one hit
                                    // remains; for example two hits both get ItIsValid false, and
                                    // the row is copied to dtDuplicates.
                                    _PDFSearchResults.Add(new CLS_PDFSearchResult_Info
                                    {
                                        Id = Convert.ToInt32(item["No"]),
                                        Key = (!string.IsNullOrWhiteSpace(IdentifierColumnName) ? Convert.ToString(item[IdentifierColumnName]) : string.Empty),
                                        Page = info.Page,
                                        Top = info.Top,
                                        Left = info.Left,
                                        Value = info.Value,
                                        Height = info.Height,
                                        Width = info.Width,
                                        ItIsValid = (Names.Count <= 1),
                                        File = filePath
                                    });
                                    // Fired once per hit; the grid row turns found only when its
                                    // hit is unique.
                                    CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "MARKROW", IntValue = Convert.ToInt32(item["No"]) - 1, BoolValue = (Names.Count <= 1) });
                                }

                                if (Names.Count > 1)
                                {
                                    // Added once per ambiguous row. ItemArray fits because
                                    // dtDuplicates is cloned from the same report schema that
                                    // LookUpTable was copied from.
                                    dtDuplicates.Rows.Add(item.ItemArray);
                                }
                            }

                            ItKey++;
                        }
                        catch (Exception ex)
                        {
                            // The message is written to the console and rethrown as a new plain
                            // Exception, so the outer handler reports "SearchData: " plus the
                            // original message.
                            Console.WriteLine(ex.Message);
                            throw (new Exception(ex.Message));
                        }
                    }

                    // Order numbers starting at 1 are given only when every result of this file is
                    // unique; otherwise Order is left as is until Resolve numbers the valid ones.
                    if (_PDFSearchResults.FindAll(x => !x.ItIsValid).Count == 0)
                    {
                        int NumberOrder = 1;
                        SortResults(_PDFSearchResults, ref NumberOrder);
                    }

                    // Saves every hit known for this file, old and new, under the file name key.
                    ResultsInfo.SaveConfig(new ResultsInfo { Results = ResultsFile.Results }, iFile);
                    documentProcessor.CloseDocument();
                }
                return _PDFSearchResults;
            }
            catch (Exception ex)
            {
                throw new Exception("SearchData: " + ex.Message);
            }
        }

        /// <summary>
        /// Finds the positions of text in the loaded PDF. Pages whose extracted text contains it
        /// are copied into a temporary PDF, a viewer control searches that smaller file for
        /// rectangles, and each hit's page is mapped back to the original page number. TextPagesPDF
        /// must hold the pages of documentProcessor.
        /// </summary>
        private List<CLS_PDFSearchResult_Info> SearchTextByPage(PdfDocumentProcessor documentProcessor, string text, string FieldName = "")
        {
            try
            {
                // Temporary files go under ContaNetConfig\Processed\Temp in the current directory,
                // which is created when missing.
                var TempPath = Path.Combine(Environment.CurrentDirectory, "ContaNetConfig", "Processed", "Temp");
                if (!Directory.Exists(TempPath))
                    Directory.CreateDirectory(TempPath);

                // The name uses a timestamp to the second with a 12-hour hour ("hh"); an existing
                // file of that name is deleted first.
                string filePath = Path.Combine(TempPath, "TempPDF_" + DateTime.Now.ToString("yyyyMMddhhmmss") + ".pdf");
                if (File.Exists(filePath)) File.Delete(filePath);


                List<int> PagesApplyToPdf = new List<int>();
                List<CLS_PDFSearchResult_Info> _PDFSearchResults = new List<CLS_PDFSearchResult_Info>();
                using (PdfDocumentProcessor pdfApply = new PdfDocumentProcessor())
                {
                    pdfApply.CreateEmptyDocument(filePath);

                    // Index of the last page added, so a page with several matches is copied only
                    // once.
                    int isTopPage = -1;
                    for (int i = 0; i < TextPagesPDF.Count; i++)
                    {
                        try
                        {
                            string Temp = TextPagesPDF[i];
                            int index = 0;


                            // Steps through the page text, starting each search just past the
                            // previous match. Example: text "12" in "ab12cd12" is found at 2, then
                            // from 4 at 6, then from 8 with a count of 0 gives -1 and the loop
                            // stops; the page is added once. The loop runs while IndexOf returns a
                            // position greater than 0.
                            do
                            {
                                index = (index > 0 ? index + text.Length : index);
                                index = Temp.IndexOf(text, index, Temp.Length - index, StringComparison.InvariantCultureIgnoreCase);

                                if (index > 0 && isTopPage != i)
                                {
                                    isTopPage = i;
                                    // The page text list is 0-based, so the page searched is
                                    // Pages[i] and its number is recorded as i + 1.
                                    pdfApply.Document.Pages.Add(documentProcessor.Document.Pages[i]);
                                    // PagesApplyToPdf[k] is the original page number of temporary
                                    // page k + 1.
                                    PagesApplyToPdf.Add(i + 1);
                                }
                            } while (index > 0);
                            index = 0;
                        }
                        catch (Exception ex)
                        {
                            throw new Exception("SearchTextByPage: " + ex.Message);
                        }

                    }
                }

                // Each FindText call returns the next occurrence, and the loop goes on while the
                // status is Found. Example: if pages 3 and 7 held the text, PagesApplyToPdf is [3,
                // 7], and a hit on temporary page 2 is stored as page 7.
                using (DevExpress.XtraPdfViewer.PdfViewer viewer = new DevExpress.XtraPdfViewer.PdfViewer())
                {
                    viewer.LoadDocument(filePath);
                    _PDFSearchResults = new List<CLS_PDFSearchResult_Info>();


                    PdfTextSearchResults textSearchResults = null;

                    // Busca cada ocurrencia del texto en el documento y guarda su posición.
                    do
                    {
                        textSearchResults = viewer.FindText(text);
                        if (textSearchResults.Status == PdfTextSearchStatus.Found)
                        {
                            // Only the first rectangle of a hit is kept, so a value split over
                            // several rectangles is located by its first part.
                            _PDFSearchResults.Add(new CLS_PDFSearchResult_Info
                            {
                                FieldName = FieldName,
                                Value = text,
                                Page = PagesApplyToPdf[textSearchResults.PageNumber - 1],
                                Top = textSearchResults.Rectangles[0].Top,
                                Left = textSearchResults.Rectangles[0].Left,
                                Width = textSearchResults.Rectangles[0].Width,
                                Height = textSearchResults.Rectangles[0].Height
                            });
                        }
                    } while (textSearchResults.Status == PdfTextSearchStatus.Found);
                }

                // A failed delete is ignored; the next run uses a new name from the timestamp.
                try
                {
                    File.Delete(filePath);
                }
                catch
                { }

                return _PDFSearchResults;
            }
            catch (Exception ex)
            {
                throw new Exception("SearchTextByPage: " + ex.Message);
            }
        }

        /// <summary>
        /// Realiza la busqueda de un texto dentro de un PDF.
        /// </summary>
        /// <param name="documentProcessor"></param>
        /// <param name="text"></param>
        /// <param name="FieldName"></param>
        /// <returns></returns>
        private List<CLS_PDFSearchResult_Info> SearchText(PdfDocumentProcessor documentProcessor, string text, string FieldName = "")
        {
            // Same search loop run straight on the loaded document, so page numbers come from
            // FindText without any mapping.
            try
            {
                List<CLS_PDFSearchResult_Info> _PDFSearchResults = new List<CLS_PDFSearchResult_Info>();
                PdfTextSearchResults textSearchResults = null;

                // Busca cada ocurrencia del texto en el documento y guarda su posición.
                do
                {
                    textSearchResults = documentProcessor.FindText(text);
                    if (textSearchResults.Status == PdfTextSearchStatus.Found)
                    {
                        _PDFSearchResults.Add(new CLS_PDFSearchResult_Info
                        {
                            FieldName = FieldName,
                            Value = text,
                            Page = textSearchResults.PageNumber,
                            Top = textSearchResults.Rectangles[0].Top,
                            Left = textSearchResults.Rectangles[0].Left,
                            Width = textSearchResults.Rectangles[0].Width,
                            Height = textSearchResults.Rectangles[0].Height
                        });
                    }
                } while (textSearchResults.Status == PdfTextSearchStatus.Found);

                return _PDFSearchResults;
            }
            catch (Exception ex)
            {
                throw new Exception("SearchText: " + ex.Message);
            }
        }

        /// <summary>
        /// Obtiene una lista con todos los textos encontrados en un archivo PDF.
        /// </summary>
        /// <param name="filePath">Ruta del archivo PDF.</param>
        /// <returns>Lista con los textos Obtenidos.</returns>
        private List<Tuple<string, PdfOrientedRectangle>> GetAllWords(string filePath)
        {
            // Lists every word segment of a PDF with its rectangle, pairing Segments[i] with
            // Rectangles[i] for each word returned by NextWord until it returns null.
            try
            {
                List<Tuple<string, PdfOrientedRectangle>> listWords = new List<Tuple<string, PdfOrientedRectangle>>();
                using (PdfDocumentProcessor documentProcessor = new PdfDocumentProcessor())
                {
                    documentProcessor.LoadDocument(filePath);
                    // The first PdfPageWord object.
                    PdfPageWord word = documentProcessor.NextWord();
                    while (word != null)
                    {
                        for (int i = 0; i < word.Rectangles.Count; i++)
                        {
                            int pageNumber = word.PageNumber;
                            PdfOrientedRectangle rect = word.Rectangles[i];
                            listWords.Add(new Tuple<string, PdfOrientedRectangle>((word.Segments[i]).Text, rect));
                        }
                        // The next PdfPageWord object.
                        word = documentProcessor.NextWord();
                    }
                }
                return listWords;
            }
            catch (Exception ex)
            {
                throw new Exception("GetAllWords: " + ex.Message);
            }
        }

        /// <summary>
        /// Valida los resultados, obteniendo los datos importantes.
        /// </summary>
        /// <param name="results">Resultados obtenidos de la busqueda del PDF.</param>
        /// <param name="documentProcessor"></param>
        /// <param name="Fields"> Lista de campos a buscar dentro del PDF </param>
        /// <param name="keyFieldName">Nombre de la llave.</param>
        /// <returns>Lista de registros validos luego de aplicar el filtro.</returns>
        private List<CLS_PDFSearchResult_Info> ValidateSearches(List<CLS_PDFSearchResult_Info> results, PdfDocumentProcessor documentProcessor, List<CLS_PDFUtility.Field> Fields, string keyFieldName)
        {
            // Narrows one row's hits to the lines that match the row. With several fields, hits of
            // different values on the same page and same Top are paired, and other rules apply
            // when no such pair exists. The kept lines are then filtered to the key field, unless
            // it is blank or "Solo Fila", and checked again by EvaluateSearches when more than one
            // hit remains. An empty list means the row was not found.
            try
            {
                // Distinct (Top, Page) lines of all hits. With a single field this stays as is, so
                // every hit is kept before the key field filter.
                var PageRange = results.GroupBy(x => new { Top = x.Top, Page = x.Page }).Select(g => g.Key).ToList();

                List<CLS_PDFSearchResult_Info> _tempresult = new List<CLS_PDFSearchResult_Info>();
                if (Fields.Count > 1)
                {
                    // Each distinct value with its number of hits, ordered from the rarest, so the
                    // least ambiguous value drives the pairing below.
                    var valuesList = results.Select(x => x.Value).Distinct().ToList();

                    var listCountByList = new List<Tuple<string, int>>();
                    foreach (var iValue in valuesList)
                    {
                        listCountByList.Add(new Tuple<string, int>(iValue, results.Count(x => x.Value == iValue)));
                    }

                    listCountByList = listCountByList.OrderBy(x => x.Item2).ToList();

                    if (listCountByList != null && listCountByList.Count > 1)
                    {
                        // Example: reference hit at (page 2, Top 500), amount hits at (2, 500) and
                        // (3, 300). Reference is rarest; it pairs with the amount at (2, 500) and
                        // both are added. The reverse pair is skipped because the reference at (2,
                        // 500) is already listed, leaving the single line (500, page 2).
                        foreach (var iValue in listCountByList)
                        {
                            foreach (CLS_PDFSearchResult_Info iresult in results.FindAll(x => x.Value == iValue.Item1))
                            {
                                foreach (CLS_PDFSearchResult_Info iResultAux in results.FindAll(x =>
                                    x.Top == iresult.Top && x.Page == iresult.Page && x.Value != iValue.Item1))
                                {
                                    // A pair is added only if the other value's hit at that line
                                    // is not already listed, so each pair enters once.
                                    if (_tempresult.Find(x => x.Top == iResultAux.Top && x.Value == iResultAux.Value && x.Page == iResultAux.Page) == null)
                                    {
                                        _tempresult.Add(iresult);
                                        _tempresult.Add(iResultAux);
                                    }
                                }
                            }
                        }

                        PageRange = _tempresult.GroupBy(x => new { Top = x.Top, Page = x.Page }).Select(g => g.Key).ToList();
                    }

                    // Sorted by page and, within a page, by descending Top; the neighbour checks
                    // below depend on this order.
                    results = SortResults(results);
                    var NumberOrder = 0;
                    List<CLS_PDFSearchResult_Info> auxResult = new List<CLS_PDFSearchResult_Info>();
                    // No line held two different values at exactly the same Top, so looser rules
                    // follow.
                    if (PageRange == null || PageRange.Count == 0)
                    {
                        _tempresult = new List<CLS_PDFSearchResult_Info>();
                        if (listCountByList != null && listCountByList.Count > 1)
                        {
                            foreach (var iValue in listCountByList)
                            {
                                // NumberOrder lets this loop act only on the first, rarest value.
                                if (NumberOrder <= 0)
                                {
                                    foreach (
                                        CLS_PDFSearchResult_Info iresult in results.FindAll(x => x.Value == iValue.Item1)
                                    )
                                    {
                                        // A hit of the rarest value is kept when the same page
                                        // also has a hit of another value at or above its Top and
                                        // one at or below it.
                                        CLS_PDFSearchResult_Info
                                            nextItem = results.Find(x => x.Top >= iresult.Top && x.Page == iresult.Page
                                            && x.Value != iValue.Item1),
                                            prevItem = results.Find(x => x.Top <= iresult.Top && x.Page == iresult.Page
                                            && x.Value != iValue.Item1);
                                        if (nextItem != null && prevItem != null)
                                        {
                                            _tempresult.Add(iresult);
                                        }
                                    }
                                    NumberOrder++;
                                }
                            }

                            PageRange = _tempresult.GroupBy(x => new { Top = x.Top, Page = x.Page }).Select(g => g.Key).ToList();
                        }

                        if (listCountByList != null && listCountByList.Count > 1)
                        {
                            NumberOrder = 0;
                            // NumberOrder grows by one for each visited hit in every branch, so it
                            // equals the hit's index in the sorted list.
                            foreach (var iresult in results)
                            {

                                if (iresult.Value != listCountByList[0].Item1) { NumberOrder++; }

                                else if (auxResult.Find(x => x.Page == iresult.Page && x.Top == iresult.Top) != null)
                                {
                                    NumberOrder++;

                                }
                                else
                                {
                                    // First hit in the list: kept when the next hit has another
                                    // value and the one after it has the same value again.
                                    if (NumberOrder == 0)
                                    {
                                        var itemNext = results.ElementAtOrDefault(NumberOrder + 1);
                                        var itemNext2 = results.ElementAtOrDefault(NumberOrder + 2);
                                        if (itemNext != null && itemNext2 != null)
                                        {
                                            if (itemNext.Value != iresult.Value && itemNext2.Value == iresult.Value)
                                            {
                                                _tempresult.Add(iresult);
                                            }
                                        }

                                    }
                                    else
                                    {
                                        var itemPre = results.ElementAtOrDefault(NumberOrder - 1);
                                        var itemNext = results.ElementAtOrDefault(NumberOrder + 1);
                                        if (itemPre != null && itemNext != null)
                                        {
                                            // Otherwise the previous hit must hold another value
                                            // on an adjacent page, and the condition below
                                            // compares their Tops with fixed limits. Example with
                                            // a first-page crop box height of 792: previous Top 80
                                            // (below 100) and current Top 700 (above 642) keep the
                                            // hit.
                                            if (itemPre.Value != iresult.Value && Math.Abs(itemPre.Page - iresult.Page) == 1)
                                            {
                                                if (itemPre.Top < 100 && iresult.Top > (documentProcessor.Document.Pages[0].CropBox.Height - 150))
                                                {
                                                    _tempresult.Add(iresult);
                                                }
                                            }
                                        }

                                    }
                                    NumberOrder++;
                                }

                            }

                            // Lines from both rules above, since _tempresult is not cleared
                            // between them.
                            PageRange = _tempresult.GroupBy(x => new { Top = x.Top, Page = x.Page }).Select(g => g.Key).ToList();
                        }
                    }
                }

                List<CLS_PDFSearchResult_Info> Listit = new List<CLS_PDFSearchResult_Info>();

                if (PageRange != null && PageRange.Count > 0)
                {
                    foreach (var item in PageRange)
                    {
                        // Every hit lying on a kept line, whatever its value.
                        Listit.AddRange(results.Select(x => x).Where(g => g.Top == item.Top && g.Page == item.Page).ToList());
                    }

                    results = Listit;

                    // Blank and "Solo Fila" both mean no key field: all values are kept, and
                    // EvaluateSearches runs in row mode.
                    if (!string.IsNullOrWhiteSpace(keyFieldName) && keyFieldName != "Solo Fila")
                    {
                        results = results.FindAll(x => x.FieldName == keyFieldName);
                    }

                    if (results.Count > 1)
                    {
                        // More than one hit is still ambiguous, so each is checked against the PDF
                        // text around it.
                        results = EvaluateSearches(documentProcessor, results, string.IsNullOrWhiteSpace(keyFieldName) || keyFieldName == "Solo Fila");
                    }

                    return results;
                }
                return new List<CLS_PDFSearchResult_Info>();
            }
            catch (Exception ex)
            {
                throw new Exception("ValidateSearches: " + ex.Message);
            }
        }

        /// <summary>
        /// Ordena los resultados por página y, dentro de cada página, de arriba hacia abajo.
        /// </summary>
        /// <param name="PDFSearchResultInfp">Resultados a ordenar.</param>
        /// <returns>Lista de resultados ordenados.</returns>
        private List<CLS_PDFSearchResult_Info> SortResults(List<CLS_PDFSearchResult_Info> PDFSearchResultInfp)
        {
            try
            {
                // Sorted by page and then Top; the loop below regroups each page with the highest
                // Top first.
                List<CLS_PDFSearchResult_Info> aux = PDFSearchResultInfp.OrderBy(l => l.Page).ThenBy(l => l.Top).ToList();

                int Start = 0;
                int End = 0;
                if (aux != null && aux.Count > 0)
                {
                    // With an empty list Start and End stay 0; the loop then runs once for page 0,
                    // finds nothing, and an empty list is returned.
                    Start = aux.Min(x => x.Page);
                    End = aux.Max(x => x.Page);
                }

                List<CLS_PDFSearchResult_Info> sorted = new List<CLS_PDFSearchResult_Info>();
                while (Start <= End)
                {
                    // Descending Top puts higher hits first, which reads top to bottom when Top
                    // grows upward from the page bottom, as the CropBox.Height - Top conversion in
                    // DrawRow and DrawString assumes.
                    foreach (CLS_PDFSearchResult_Info item in aux.FindAll(x => x.Page == Start).OrderByDescending(g => g.Top))
                    {
                        sorted.Add(item);
                    }
                    Start++;
                }

                return sorted;
            }
            catch (Exception ex)
            {
                throw new Exception("SortResults: " + ex.Message);
            }
        }


        /// <summary>
        /// Realiza la revalidación de los resultados.
        /// </summary>
        /// <param name="DocumentProcessor">DocumentProcessor del PDF.</param>
        /// <param name="SearchResults">Resultados del PDF.</param>
        /// <param name="ItsRow">Indica si la busqueda es por campo o por fila.</param>
        /// <returns>Lista de los resultados revalidados.</returns>
        private List<CLS_PDFSearchResult_Info> EvaluateSearches(PdfDocumentProcessor DocumentProcessor, List<CLS_PDFSearchResult_Info> SearchResults, bool ItsRow)
        {
            // Checks each hit against the text actually printed at its position, then keeps
            // same-line pairs when several values remain, and in row mode keeps one hit per line
            // that holds two or more hits.
            try
            {
                //Quitar los que no correspondan al tamaño de la sección que se creo.
                List<CLS_PDFSearchResult_Info> ReSearchResults = new List<CLS_PDFSearchResult_Info>();

                foreach (var result in SearchResults)
                {
                    // The box spans the hit's width plus 2 units on each side, at the hit's Top
                    // minus its Height.
                    PdfDocumentPosition startPosition = new PdfDocumentPosition(result.Page, new PdfPoint(result.Left - 2, result.Top - result.Height));
                    PdfDocumentPosition endPosition = new PdfDocumentPosition(result.Page, new PdfPoint(result.Left + result.Width + 2, result.Top - result.Height));
                    var text = DocumentProcessor.GetText(startPosition, endPosition).Replace("\n", "").Replace("\r", "").Replace("@", "");
                    // A hit is kept only if the text read there has the same length as the value.
                    // For example, if "1500" is read around the value "150", the lengths 4 and 3
                    // differ and the hit is dropped.
                    if (text.Length == result.Value.Length)
                    {
                        ReSearchResults.Add(result);
                    }
                }

                //Validar resultados duplicados
                List<CLS_PDFSearchResult_Info> DuplicatedResults = new List<CLS_PDFSearchResult_Info>();

                var valuesList = ReSearchResults.Select(x => x.Value).Distinct().ToList();
                // With several values, only hits paired on the same page and Top with a hit of
                // another value survive; when no pair exists, the length-checked list is returned
                // unchanged.
                if (valuesList != null && valuesList.Count > 1)
                {
                    foreach (var iValue in valuesList)
                    {
                        foreach (
                            CLS_PDFSearchResult_Info iresult in ReSearchResults.FindAll(x => x.Value == iValue)
                        )
                        {
                            foreach (CLS_PDFSearchResult_Info iResultAux in ReSearchResults.FindAll(x =>
                                x.Top == iresult.Top && x.Page == iresult.Page && x.Value != iValue))
                            {
                                if (DuplicatedResults.Find(x => x.Top == iResultAux.Top && x.Value == iResultAux.Value && x.Page == iResultAux.Page) == null)
                                {
                                    DuplicatedResults.Add(iresult);
                                    DuplicatedResults.Add(iResultAux);
                                }
                            }
                        }
                    }

                    if (DuplicatedResults == null || DuplicatedResults.Count == 0)
                    {
                        return ReSearchResults;
                    }
                    else
                    {
                        ReSearchResults = DuplicatedResults;
                    }
                }

                // Row mode: if any line holds more than one hit, the list becomes one hit per such
                // line, the first found; with no such line it stays as it was.
                if (ItsRow)
                {
                    var _tempresult = ReSearchResults;

                    if (_tempresult != null && _tempresult.Count > 0)
                    {
                        foreach (var item in _tempresult)
                        {
                            var PageRange = _tempresult.GroupBy(x => new { Top = x.Top, Page = x.Page }).Where(g => g.Count() > 1).Select(g => g.Key).ToList();
                            if (PageRange != null && PageRange.Count > 0)
                            {
                                ReSearchResults = new List<CLS_PDFSearchResult_Info>();
                                foreach (var validItem in PageRange)
                                {
                                    var Result = _tempresult.FindAll(x => x.Page == validItem.Page && x.Top == validItem.Top);
                                    ReSearchResults.Add(Result[0]);
                                }
                            }
                        }
                    }
                }

                return ReSearchResults;


            }
            catch (Exception ex)
            {
                throw new Exception("EvaluateSearches: " + ex.Message);
            }
        }

        private void SortResults(List<CLS_PDFSearchResult_Info> _PDFSearchResults, ref int NumberOrder)
        {
            try
            {
                // Numbers only the valid results, writing Order into the same objects the caller
                // holds, so PDFSearchResults sees the new values.
                var _FilteredPDFSearchResults = _PDFSearchResults.FindAll(x => x.ItIsValid);

                if (_FilteredPDFSearchResults != null && _FilteredPDFSearchResults.Count > 0)
                {
                    List<CLS_PDFSearchResult_Info> aux = _FilteredPDFSearchResults.OrderBy(l => l.Page).ThenBy(l => l.Top).ToList();

                    // Example with NumberOrder 1 and valid hits (page 1, Top 700), (page 1, Top
                    // 300), (page 3, Top 500): they get orders 1, 2 and 3, and NumberOrder ends at
                    // 4 for the next file.
                    int Start = aux.Min(x => x.Page);
                    int End = aux.Max(x => x.Page);
                    while (Start <= End)
                    {
                        foreach (CLS_PDFSearchResult_Info item in _FilteredPDFSearchResults.FindAll(x => x.Page == Start).OrderByDescending(g => g.Top))
                        {
                            item.Order = NumberOrder;
                            NumberOrder++;
                        }
                        Start++;
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception("SortResults: " + ex.Message);
            }
        }

        #endregion

        #region Resolucion de Marcas



        /// <summary>
        /// Writes the search outcome into the report and into the mark settings. Valid hits are
        /// numbered per file, the matching report rows get Encontrado, OrdenDeBusqueda and Pagina,
        /// and the mark text is built as the marking type says. Mark settings are found by Id equal
        /// to the report row's No, so each found row needs a setting with that Id. Failures are
        /// rethrown with a "Resolve: " prefix.
        /// </summary>
        public void Resolve(DataTable dtReport, DataTable dtConlicts, List<CLS_MarkingConfiguration_Info> ListMarkingConfigurationInfo, CLS_PDFUtility.PDFTypeMarking typeMarking, CLS_PDFUtility.PDFSortType typeSport, string FieldName)
        {
            try
            {
                // An empty or missing report leaves everything unchanged.
                if (dtReport == null || dtReport.Rows.Count <= 0)
                {
                    return;
                }

                var PDFsFinds = PDFSearchResults.Where(w => w.ItIsValid).Select(x => x.File).Distinct().ToList();
                // Shared across files, so numbering continues from one PDF to the next unless the
                // sort type restarts it.
                int NumberToSort = 1;

                if (PDFsFinds != null && PDFsFinds.Count > 0)
                {
                    foreach (var file in PDFsFinds)
                    {
                        if (typeSport == CLS_PDFUtility.PDFSortType.ReiniciarNumeracionPorArchivo)
                        {
                            NumberToSort = 1;
                        }


                        List<CLS_PDFSearchResult_Info> ResultToSort = PDFSearchResults.FindAll(x => x.ItIsValid && x.File == file);

                        SortResults(ResultToSort, ref NumberToSort);

                        foreach (var item in ResultToSort)
                        {
                            DataRow[] Rows = null;

                            if (!string.IsNullOrWhiteSpace(IdentifierColumnName))
                            {

                                // With an identifier column, every report row with the hit's
                                // identifier is updated, which covers the repeated rows
                                // FindDataTable skipped. Single quotes are doubled to keep the
                                // filter valid.
                                Rows = dtReport.Select("[" + IdentifierColumnName + "] = '" + (item.Key ?? string.Empty).Replace("'", "''") + "'");
                            }
                            else
                            {
                                // Without an identifier, the row is found by its No, which equals
                                // the hit's Id.
                                Rows = dtReport.Select(string.Format("No = {0}", item.Id));
                            }

                            foreach (DataRow ValidIndex in Rows)
                            {
                                ValidIndex["Encontrado"] = true;
                                ValidIndex["OrdenDeBusqueda"] = item.Order;
                                ValidIndex["Pagina"] = item.Page;
                                if (typeMarking == CLS_PDFUtility.PDFTypeMarking.NumeracionPorOrdenBusqueda)
                                {
                                    var index = ListMarkingConfigurationInfo.FindIndex(x => x.Id == item.Id);
                                    // Mark text is the setting's prefix followed by the order, for
                                    // example prefix "M-" and order 3 give "M-3". A missing
                                    // setting makes FindIndex return -1, and indexing with it
                                    // throws.
                                    var markResult = string.Format("{0}{1}", ListMarkingConfigurationInfo[index].Prefix, item.Order);
                                    ValidIndex["MarcaEnPDF"] = markResult;
                                    ListMarkingConfigurationInfo[index].Text = markResult;
                                }
                                if (typeMarking == CLS_PDFUtility.PDFTypeMarking.Manual)
                                {
                                    // Manual marking copies the row's Marca text to both the
                                    // report and the setting.
                                    ValidIndex["MarcaEnPDF"] = Convert.ToString(ValidIndex["Marca"]);
                                    ListMarkingConfigurationInfo.Find(x => x.Id == item.Id).Text = Convert.ToString(ValidIndex["Marca"]);
                                }
                            }
                        }
                    }

                    // Numbering by value runs after every file has been processed, so it can use
                    // the OrdenDeBusqueda values written above.
                    if (typeMarking == CLS_PDFUtility.PDFTypeMarking.NumeracionPorValor)
                    {
                        var uniqueValues = new List<int>();
                        var auxUniqueValuesList = new List<string>();
                        DataTable dt = null;

                        // CompletarNumeracion: distinct FieldName values of the selected rows, in
                        // first-seen order, numbered across the whole selection at once.
                        if (typeSport == CLS_PDFUtility.PDFSortType.CompletarNumeracion)
                        {
                            dt = dtReport.Select("Seleccion = true").CopyToDataTable();

                            if (dt != null && dt.Rows.Count > 0)
                            {
                                foreach (DataRow irow in dt.Rows)
                                {
                                    var value = Convert.ToString(irow[FieldName]);
                                    if (!auxUniqueValuesList.Exists(x => x == value))
                                    {
                                        auxUniqueValuesList.Add(value);
                                    }
                                }
                            }
                            else
                            {
                                dt = dtConlicts;
                                foreach (DataRow irow in dt.Rows)
                                {
                                    if (!auxUniqueValuesList.Exists(x => x == Convert.ToString(irow[FieldName])))
                                    {
                                        auxUniqueValuesList.Add(Convert.ToString(irow[FieldName]));
                                    }
                                }
                            }
                            SortByColumn(dtReport, dt, ListMarkingConfigurationInfo, FieldName, auxUniqueValuesList);
                        }
                        else
                        {
                            // Other sort types: the rows of each file's valid hits are numbered
                            // separately, so each value's count starts again at 1 in every file.
                            var _files = new Dictionary<string, List<string>>();
                            foreach (
                                var file in PDFsFinds
                            )
                            {
                                uniqueValues = PDFSearchResults.Where(x => x.ItIsValid && x.File == file).Select(x => x.Id).Distinct().ToList();

                                var aux = PDFSearchResults.FindAll(s => s.ItIsValid && s.File == file);

                                // The filter lists this file's row numbers, for example "No in
                                // (2,5,9)".
                                dt = dtReport.Select("No in (" + string.Join(",", uniqueValues) + ")").CopyToDataTable();

                                var uniqueValuesList = new List<string>();

                                foreach (DataRow irow in dt.Rows)
                                {
                                    if (!uniqueValuesList.Exists(x => x == Convert.ToString(irow[FieldName])))
                                    {
                                        uniqueValuesList.Add(Convert.ToString(irow[FieldName]));
                                    }
                                }

                                SortByColumn(dtReport, dt, ListMarkingConfigurationInfo, FieldName, uniqueValuesList);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception("Resolve: " + ex.Message);
            }
        }


        /// <summary>
        /// For each value, numbers its found rows in search order and writes "value n" into the
        /// report's MarkEnPDF and the matching mark setting. Report rows are reached through No -
        /// 1, so No must still equal row position + 1.
        /// </summary>
        private void SortByColumn(DataTable dtReport, DataTable dtSelected, List<CLS_MarkingConfiguration_Info> ListMarkingConfigurationInfo, string FieldName, List<string> uniqueValues)
        {
            try
            {
                foreach (string value in uniqueValues)
                {
                    // Single quotes in the value are doubled so the DataTable filter expression
                    // stays valid. A value whose rows all have Encontrado = false matches no row
                    // and is skipped.
                    var selectedRows = dtSelected.Select(FieldName + "= '" + (value ?? string.Empty).Replace("'", "''") + "' AND ENCONTRADO = 1 ");
                    if (selectedRows.Length == 0)
                    {
                        continue;
                    }
                    var selected = selectedRows.CopyToDataTable();
                    Dictionary<int, int> dicIndex = new Dictionary<int, int>();
                    // Example: value "A" with rows whose OrdenDeBusqueda is 5, 2 and 9 gives "A 1"
                    // for order 2, "A 2" for order 5 and "A 3" for order 9. ToTable(true) also
                    // drops rows that are exact copies.
                    selected.DefaultView.Sort = "OrdenDeBusqueda ASC";
                    DataTable sortedDT = selected.DefaultView.ToTable(true);
                    int m = 1;
                    foreach (DataRow irow in sortedDT.Rows)
                    {
                        int Index = Convert.ToInt32(irow["No"]);
                        var markResult = string.Format("{0} {1}", Convert.ToString(dtReport.Rows[Convert.ToInt32(irow["No"]) - 1][FieldName]), m);
                        dtReport.Rows[Index - 1]["MarcaEnPDF"] = markResult;
                        // A row with no mark setting of the same Id makes Find return null, and
                        // setting Text then throws.
                        ListMarkingConfigurationInfo.Find(x => x.Id == Index).Text = markResult;
                        m++;
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception("SortByColumn: " + ex.Message);

            }
        }

        #endregion


        #region Proceso de Marcado

        /// <summary>
        /// Marca el PDF en todas sus páginas.
        /// </summary>
        /// <param name="FolderPath">Ruta de la carpeta que contendra los PDF's marcados.</param>
        /// <param name="dtFiles">Datos de los PDF's marcados.</param>
        /// <param name="ListMarkingConfigurationInfo">Configuración para marcar el PDF.</param>
        /// <param name="SaveOnlyMarks">Para indicar si el PDF creado solo contendra marcas o todo el PDF.</param>
        /// <param name="SaveFirstPage">Para indicar si el PDF creado contendra la primera pagina o no.</param>
        public void MarkPDF(string FolderPath, DataTable dtFiles, List<CLS_MarkingConfiguration_Info> ListMarkingConfigurationInfo, bool SaveOnlyMarks = false, bool SaveFirstPage = false)
        {
            // Marks every file row that has a path: the marked copy is written to the temporary
            // folder, copied to FolderPath under the same FileName, and the row gets the new path
            // and folder. The end is reported as FINISHED, and errors as an ERROR event.
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = "Obteniendo información" });

                int k = 0;
                foreach (DataRow row in dtFiles.Rows)
                {
                    if (PDFSearchResults != null && PDFSearchResults.Count > 0 && !string.IsNullOrWhiteSpace(Convert.ToString(row["FilePath"])))
                    {
                        string ipath = Path.Combine(FolderPath, row["FileName"].ToString());

                        // The template supplies the horizontal mark position; a file row whose
                        // SearchTemplate matches no template ends the run with an ERROR event.
                        var idTemplate = TemplatesPDFInfo.Templates.Find(x => x.TemplateName == Convert.ToString(row["SearchTemplate"]));

                        // Ids of valid hits across all files; it only decides whether any valid
                        // hit exists at all, while the inner MarkPDF picks this file's hits.
                        var _file = PDFSearchResults.Where(w => w.ItIsValid).Select(x => x.Id).Distinct().ToList();

                        CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgGral = string.Format("Archivo {0} de {1}", k + 1, dtFiles.Rows.Count) });

                        // Intermediate file in the results temp folder; only an existing file is
                        // copied, so a file row that was not marked keeps its old paths.
                        string newfile = ResultsInfo.PathFileNameTmp + "\\" + row["FileName"].ToString();
                        if (_file != null && _file.Count > 0)
                        {
                            MarkPDF(CallBack, ListMarkingConfigurationInfo, row["FilePath"].ToString(), newfile, idTemplate.LeftPositionPDF, SaveOnlyMarks, SaveFirstPage);
                        }

                        if (File.Exists(newfile))
                        {


                            CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgDet = "Guardado PDF... " });

                            // Overwrites any earlier marked copy in FolderPath.
                            File.Copy(newfile, ipath, true);
                            row["FileAlterPath"] = ipath;
                            row["FolderMarkedPDF"] = FolderPath;
                            try
                            {
                                // A failed delete of the temporary copy is ignored.
                                File.Delete(newfile);
                            }
                            catch
                            { }
                        }
                    }
                    k++;
                }

                // The same table with FileAlterPath and FolderMarkedPDF filled in is stored back
                // in dtFiles.
                this.dtFiles = dtFiles;
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "FINISHED", MssgGral = "Proceso Finalizado Correctamente" });

            }
            catch (Exception ex)
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "ERROR", MssgError = "MarkPDF: " + ex.Message });
            }
        }

        /// <summary>
        /// Marca el PDF en todas sus páginas.
        /// </summary>
        /// <param name="PathFile">Ruta del PDF.</param>
        /// <param name="newPDFFileName">Ruta del PDF que se creara nuevo.</param>
        /// <param name="ListMarkingConfigurationInfo">Configuración para marcar el PDF.</param>
        /// <param name="PositionX">Posición de la marca en X.</param>
        /// <param name="SaveOnlyMarks">Para indicar si el PDF creado solo contendra marcas o todo el PDF.</param>
        /// <param name="SaveFirstPage">Para indicar si el PDF creado contendra la primera pagina o no.</param>
        public void MarkPDF(string PathFile, string newPDFFileName, List<CLS_MarkingConfiguration_Info> ListMarkingConfigurationInfo, float PositionX, bool SaveOnlyMarks = false, bool SaveFirstPage = false)
        {
            try
            {
                // Marks a single PDF into newPDFFileName when any valid hit exists, without
                // touching the file table, and reports FINISHED or an ERROR event.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = "Obteniendo información" });

                if (PDFSearchResults != null && PDFSearchResults.Count > 0)
                {
                    var _file = PDFSearchResults.Where(w => w.ItIsValid).Select(x => x.Id).Distinct().ToList();

                    if (_file != null && _file.Count > 0)
                    {
                        MarkPDF(CallBack, ListMarkingConfigurationInfo, PathFile, newPDFFileName, PositionX, SaveOnlyMarks, SaveFirstPage);
                    }
                }

                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "FINISHED", MssgGral = "Proceso Finalizado Correctamente" });

            }
            catch (Exception ex)
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "ERROR", MssgError = "MarkPDF: " + ex.Message });
            }
        }

        /// <summary>
        /// Marca el PDF en todas sus páginas.
        /// </summary>
        /// <param name="CallBack">Muestra el control de Eventos desde BackGroundWorker</param>
        /// <param name="ConfigMarkPDF">Muestra la configuración del PDFs de las marcas.</param>
        /// <param name="FilePath">Ruta del PDF.</param>
        /// <param name="PathDestinationFile">Ruta para guardar el PDF.</param>
        /// <param name="PositionX">Posición de la marca en X.</param>
        /// <param name="SaveOnlyMarks">Para indicar si el PDF creado solo contendra marcas o todo el PDF.</param>
        /// <param name="SaveFirstPage">Para indicar si el PDF creado contendra la primera pagina o no.</param>
        public void MarkPDF(CLS_BackgroundCallBack CallBack, List<CLS_MarkingConfiguration_Info> ConfigMarkPDF, string FilePath, string PathDestinationFile, float PositionX, bool SaveOnlyMarks = false, bool SaveFirstPage = false)
        {
            // Loads the PDF, draws each valid hit of this file on its page, optionally keeps only
            // the marked pages, and saves to PathDestinationFile. The file is saved even when it
            // has no valid hits of its own. Errors are rethrown with a "MarkPDF: " prefix.
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgDet = "Obteniendo información" });
                using (PdfDocumentProcessor documentProcessor = new PdfDocumentProcessor())
                {
                    documentProcessor.LoadDocument(FilePath);
                    int i = 1;
                    // Hits are matched to the file by the exact path string stored when the file
                    // was searched.
                    List<CLS_PDFSearchResult_Info> PDFSearchResultsInfo = PDFSearchResults.FindAll(x => x.ItIsValid && x.File == FilePath);
                    foreach (CLS_PDFSearchResult_Info item in PDFSearchResultsInfo)
                    {
                        try
                        {
                            // Setting whose Id equals the hit's report row No; when none exists,
                            // config is null and the next line throws.
                            CLS_MarkingConfiguration_Info config = ConfigMarkPDF.Find(x => x.Id == item.Id);

                            // The template's X position is written into the shared setting and
                            // used when the mark position is PosicionPDF.
                            config.Mark.LeftPositionPDF = PositionX;
                            if (PDFSearchResultsInfo != null && PDFSearchResultsInfo.Count > 0)
                            {
                                float top = float.Parse(item.Top.ToString());
                                float left = float.Parse(item.Left.ToString());
                                float width = float.Parse(item.Width.ToString());
                                float height = float.Parse(item.Height.ToString());
                                // Page numbers are 1-based, while Pages is indexed from 0.
                                PdfPage pdfDocumentPage = documentProcessor.Document.Pages[item.Page - 1];

                                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgDet = String.Format("Escribiendo Marcas: {0} de {1}", i, PDFSearchResultsInfo.Count) });
                                using (PdfGraphics gr = documentProcessor.CreateGraphics())
                                {
                                    if (config.Row != null)
                                    {
                                        // Row drawing runs only when a background or line color is
                                        // set; DrawRow itself draws the line only for an underline
                                        // style.
                                        if (config.Row.BackgroundColor != 0 || config.Row.ColorLine != 0)
                                        {
                                            DrawRow(gr, pdfDocumentPage, config.Row, left, top, width, height);
                                        }
                                    }

                                    if (config.Mark != null)
                                    {
                                        DrawString(gr, pdfDocumentPage, config.Mark, config.Text, left, top, width, height);
                                    }

                                    // Graphics are added at 72 units per inch horizontally and
                                    // vertically, so drawing units equal PDF points.
                                    gr.AddToPageForeground(pdfDocumentPage, 72, 72);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            throw new Exception(ex.Message);
                        }

                        i++;
                    }

                    if (SaveOnlyMarks)
                    {
                        // Pages with a valid hit for this file, plus page 1 when SaveFirstPage is
                        // set.
                        List<int> PagesToKeep = PDFSearchResults.FindAll(x => x.ItIsValid && x.File == FilePath).Select(w => w.Page).Distinct().OrderByDescending(o => o).ToList();

                        if (SaveFirstPage && !PagesToKeep.Contains(1))
                        {
                            PagesToKeep.Add(1);
                        }

                        // Pages are deleted from last to first so removing one does not renumber
                        // the pages still to check; for 5 pages keeping 2 and 4, pages 5, 3 and 1
                        // are deleted in that order.
                        for (int j = documentProcessor.Document.Pages.Count; j > 0; j--)
                        {
                            if (!PagesToKeep.Contains(j))
                            {
                                documentProcessor.DeletePage(j);
                            }
                        }
                    }

                    documentProcessor.SaveDocument(PathDestinationFile);
                    documentProcessor.CloseDocument();

                }
            }
            catch (Exception ex)
            {
                throw new Exception("MarkPDF: " + ex.Message);
            }
        }

        /// <summary>
        /// Este procedimiento Dibuja una parte del PDF.
        /// </summary>
        /// <param name="Graphics">Parametros necesarios para Dibujar.</param>
        /// <param name="Page">Página del PDF.</param>
        /// <param name="RowStyle">Muestra el tipo de Marca.</param>
        /// <param name="PositionX">Posicion X de la Marca.</param>
        /// <param name="PositionY">Posicion Y de la Marca.</param>
        /// <param name="Width">Ancho de la Marca.</param>
        /// <param name="Height">Alto de la Marca.</param>
        public void DrawRow(PdfGraphics Graphics, PdfPage Page, RowStyle RowStyle, float PositionX, float PositionY, float Width, float Height)
        {
            // Draws a band across the page at the hit's line and, for an underline style, a 1-unit
            // line below it. PositionY is the hit's Top, turned into a drawing Y by subtracting it
            // from the crop box height.
            try
            {
                RectangleF RectangleFInfo = new RectangleF();
                // The band starts at X 50 and is 100 narrower than the page, leaving 50 on each
                // side; a 612-wide page gives a 512-wide band.
                double rectWidth = Page.CropBox.Width - 100;

                //Color de fondo
                if (RowStyle.BackgroundColor != 0)
                {
                    SolidBrush fillBackground = new SolidBrush(Color.FromArgb(RowStyle.BackgroundColor));
                    if (RowStyle.BackgroundColor != Color.Transparent.ToArgb())
                    {
                        if (RowStyle.BackgroundColor != Color.White.ToArgb())
                        {
                            // Colors other than white and transparent are redrawn with alpha 120
                            // out of 255, so the text under the band stays readable.
                            fillBackground = new SolidBrush(Color.FromArgb(120, Color.FromArgb(RowStyle.BackgroundColor)));
                        }
                    }

                    // Example: crop box height 792 and Top 700 put the band at Y 92 with the hit's
                    // height.
                    RectangleFInfo = new RectangleF(new PointF(50, (float)Page.CropBox.Height - PositionY), new SizeF((float)rectWidth, Height));
                    Graphics.FillRectangle(fillBackground, RectangleFInfo);
                }

                //Color de linea debajo de la fila
                if (RowStyle.TextStyle == FontStyle.Underline)
                {
                    SolidBrush ColorLine = new SolidBrush(Color.FromArgb(RowStyle.ColorLine));
                    // The line sits one hit height lower: Top 700 and Height 10 give Y 792 - 690 =
                    // 102.
                    PositionY -= Height;

                    RectangleFInfo = new RectangleF(new PointF(50, (float)Page.CropBox.Height - PositionY), new SizeF((float)rectWidth, 1));
                    Graphics.FillRectangle(ColorLine, RectangleFInfo);
                }
            }
            catch (Exception ex)
            {
                throw new Exception("DrawRow: " + ex.Message);
            }
        }

        /// <summary>
        /// Este procedimiento agrega texto a una pagina del PDF.
        /// </summary>
        /// <param name="Graphics">Parametros necesarios para agregar texto.</param>
        /// <param name="Page">Página del PDF.</param>
        /// <param name="MarkStyle">Estilo de la Marca.</param>
        /// <param name="Text">Texto a concatenar en el PDF.</param>
        /// <param name="PositionX">Posicion X de la Marca.</param>
        /// <param name="PositionY">Posicion Y de la Marca.</param>
        /// <param name="Width">Ancho de la Marca.</param>
        /// <param name="Height">Alto de la Marca.</param>
        public void DrawString(PdfGraphics Graphics, PdfPage Page, MarkStyle MarkStyle, string Text, float PositionX, float PositionY, float Width, float Height)
        {
            try
            {
                PointF pointInfo = new PointF();
                // Font size is taken in pixels.
                Font fontAplicar = new Font(MarkStyle.TextFont, MarkStyle.TextSize, MarkStyle.TextStyle, GraphicsUnit.Pixel);
                // Row marks ignore the hit's X and width and use the same 50-unit margins as
                // DrawRow.
                if (MarkStyle.isRow)
                {
                    PositionX = 50;
                    Width = (float)Page.CropBox.Width - 100;
                }

                switch (MarkStyle.Position)
                {
                    case CLS_PDFUtility.Posicion.Arriba:
                        // Above: Y = height - (Top + Height), for example 792 - (700 + 10) = 82.
                        var aux = PositionY + Height;
                        pointInfo = new PointF(PositionX, ((float)Page.CropBox.Height - aux));
                        break;
                    case CLS_PDFUtility.Posicion.Izquierda:
                        // Left: the text is measured with the WinForms text renderer and its width
                        // is subtracted from X, so the text ends where the hit starts.
                        Size sizeText = System.Windows.Forms.TextRenderer.MeasureText(Text, fontAplicar);
                        pointInfo = new PointF((float)(PositionX - (double)sizeText.Width), (float)Page.CropBox.Height - PositionY);
                        break;
                    case CLS_PDFUtility.Posicion.Derecha:
                        pointInfo = new PointF((float)(PositionX + Width), (float)Page.CropBox.Height - PositionY);
                        break;
                    case CLS_PDFUtility.Posicion.Abajo:
                        // Below: Y = height - (Top - Height), for example 792 - (700 - 10) = 102.
                        var aux2 = PositionY - Height;
                        pointInfo = new PointF(PositionX, ((float)Page.CropBox.Height - aux2));
                        break;
                    case CLS_PDFUtility.Posicion.PosicionPDF:
                        // Fixed X taken from the template through LeftPositionPDF, set by MarkPDF
                        // before drawing.
                        pointInfo = new PointF(MarkStyle.LeftPositionPDF, (float)Page.CropBox.Height - PositionY);
                        break;
                    // Any other position leaves the point at (0, 0).
                    default:
                        break;
                }

                SolidBrush fillText = new SolidBrush(Color.FromArgb(MarkStyle.TextColor));
                Graphics.DrawString(Text, fontAplicar, fillText, pointInfo);

                //Estilo marca
                if (MarkStyle.BackgroundColor != 0)
                {
                    // The background box is filled after the text is drawn, so it lies over the
                    // text; colors other than white and transparent get alpha 120.
                    SolidBrush fillBackground = new SolidBrush(Color.FromArgb(MarkStyle.BackgroundColor));
                    if (MarkStyle.BackgroundColor != Color.Transparent.ToArgb())
                    {
                        if (MarkStyle.BackgroundColor != Color.White.ToArgb())
                        {
                            fillBackground = new SolidBrush(Color.FromArgb(120, Color.FromArgb(MarkStyle.BackgroundColor)));
                        }
                    }

                    Size sizeText = System.Windows.Forms.TextRenderer.MeasureText(Text, fontAplicar);
                    // The box starts at the text's drawing point and has the measured text size.
                    RectangleF rectF2 = new RectangleF((PointF)pointInfo, (SizeF)sizeText);
                    Graphics.FillRectangle(fillBackground, rectF2);
                }
            }
            catch (Exception ex)
            {
                throw new Exception("DrawString: " + ex.Message);
            }
        }
        #endregion

        #endregion
    }
}
