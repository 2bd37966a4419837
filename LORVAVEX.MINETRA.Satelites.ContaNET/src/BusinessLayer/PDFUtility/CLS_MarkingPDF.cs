/*
 * Locates the rows of a movement report inside per-account monthly PDFs and stamps a mark beside
 * each hit. StartConfiguration adds working columns to the report and builds the file table, one
 * row per account and month, which Find walks. FindDataTable keeps each PDF's page text in
 * TextPagesPDF for SearchTextByPage, and ValidateSearches and EvaluateSearches narrow the hits for
 * each row. Hits gather in PDFSearchResults with an ItIsValid flag. Resolve numbers the valid ones
 * and writes them back to the report, and MarkPDF draws them through DrawRow and DrawString.
 * Progress goes out through CallBack events, and TemplatesPDFInfo must be loaded before Find or
 * MarkPDF run.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using DevExpress.Pdf;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.PDFUtility;
using LORVAVEX.PROCNASA.BackgroundTask;
using System.Drawing;
using static LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.PDFUtility.CLS_PDFUtility;
using Size = System.Drawing.Size;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.PDFUtility
{
    /// <summary>
    /// CLS_MarkingPDF
    /// </summary>
    public class CLS_MarkingPDF
    {
        #region Variables

        /// <summary>
        /// Backing table for dtFiles. CreateTableFiles and CreateTableFilesExcel replace it with a
        /// fresh schema, and LoadFiles and GetEstadosCuentaExcel fill it. Both Find overloads walk
        /// its rows, one per PDF to search, reading FilePath, AccountNumber and SearchTemplate; the
        /// report overload also reads Year and Month.
        /// </summary>
        private DataTable _dtFiles;

        /// <summary>
        /// Text of each page of the PDF that FindDataTable is searching, with index 0 holding page
        /// 1. FindDataTable rebuilds it for each file before any row is searched. SearchTextByPage
        /// reads it to decide which pages to copy, so that method only gives correct pages while
        /// this list matches the loaded document.
        /// </summary>
        public List<string> TextPagesPDF;
        #endregion

        #region Propiedades y Metodos
        /// <summary>
        /// List
        /// </summary>
        public List<string> ListFiles { get; set; }
        /// <summary>
        /// List
        /// </summary>
        public List<CLS_PDFSearchResult_Info> PDFSearchResults { get; set; }
        /// <summary>
        /// Diccionary
        /// </summary>
        public Dictionary<string, List<CLS_PDFSearchResult_Info>> SearchResults { get; set; }
        /// <summary>
        /// CallBack
        /// </summary>
        public CLS_BackgroundCallBack CallBack { get; set; }
        /// <summary>
        /// List
        /// </summary>
        public List<CLS_PDFUtility.Field> Fields { get; set; }
        /// <summary>
        /// string
        /// </summary>
        public string keyFieldName { get; set; }
        /// <summary>
        /// bool
        /// </summary>
        public bool isRow { get; set; }
        /// <summary>
        /// string
        /// </summary>
        public string IdentifierColumnName { get; set; }
        /// <summary>
        /// string
        /// </summary>
        public string AccountNumberColumnName { get; set; }
        /// <summary>
        /// DataTable
        /// </summary>
        public DataTable dtFiles {
            // Reads and writes the same table as _dtFiles, so assigning dtFiles, as
            // StartConfiguration and MarkPDF do, changes the rows that Find walks.
            get { return _dtFiles; }
            set { _dtFiles = value; }
        }
        /// <summary>
        /// DataTable
        /// </summary>
        public DataTable dtReport { get; set; }
        /// <summary>
        /// DataTable
        /// </summary>
        public DataTable dtDuplicates { get; set; }
        /// <summary>
        /// CLS_MarkingConfiguration
        /// </summary>
        public CLS_MarkingConfiguration MarkingConfigurationsInfo { get; set; }
        /// <summary>
        /// TemplatesPDFInfo
        /// </summary>
        public CLS_PDFUtility.TemplatesPDFInfo TemplatesPDFInfo { get; set; }
        #endregion

        #region Constructor
        /// <summary>
        /// Constructor CLS_MarkingPDF
        /// </summary>
        public CLS_MarkingPDF() { }
        #endregion

        #region Methods
              

        /// <summary>
        /// Metodo que convierte un DataSet con relacion a un DataTable
        /// </summary>
        /// <param name="ds"></param>
        /// <returns></returns>
        public DataSet ConvertData(DataSet ds)
        {
            // Rebuilds the parent table of a two-table set with the working columns the search
            // needs, then reattaches the child table. The reader is taken from the original table
            // before the clone gains columns. Load matches reader columns by name, so the added
            // columns start with their defaults: Encontrado is false, No counts 1, 2, 3 in load
            // order, and the rest are DBNull.
            try
            {
                DataTableReader reader = ds.Tables[0].CreateDataReader();
                DataTable table = ds.Tables[0].Clone();
                // No becomes each row's identity for the whole search. FindDataTable stores it as
                // the result Id, MARKROW events send No - 1 as the grid row index, and
                // SortByColumn uses No - 1 to index dtReport.Rows, so rows must keep their load
                // order from here on.
                table.Columns.Add(new DataColumn() { ColumnName = "No", AutoIncrement = true, AutoIncrementSeed = 1, AutoIncrementStep = 1, Unique = true, DataType = typeof(Int32) });
                table.Columns["No"].SetOrdinal(0);
                // IndexOf returns -1 when the source has no Marca column, and the column is then
                // added. Resolve reads Marca as the mark text when marking is manual.
                if (table.Columns.IndexOf("Marca") <= 0) { table.Columns.Add("Marca", typeof(string)); }
                // Encontrado, OrdenDeBusqueda, Pagina and MarcaEnPDF are the outputs that Resolve
                // and SortByColumn write for each found row.
                table.Columns.Add(new DataColumn() { ColumnName = "Encontrado", DataType = typeof(bool), DefaultValue = false });
                table.Columns.Add("OrdenDeBusqueda", typeof(int));
                table.Columns.Add("Pagina", typeof(int));
                table.Columns.Add("MarcaEnPDF", typeof(string));
                table.Load(reader);
                DataSet retData = new DataSet();
                retData.Tables.Add(table);
                retData.Tables.Add(ds.Tables[1]);
                // The relation is rebuilt by column name from the source set's first relation.
                // Passing false creates no unique or foreign-key constraints, so child rows
                // without a matching parent do not make the add fail.
                retData.Relations.Add(new DataRelation("Detalles", retData.Tables[0].Columns[ds.Relations[0].ParentColumns[0].ColumnName], retData.Tables[1].Columns[ds.Relations[0].ChildColumns[0].ColumnName], false));
                return retData;
            }
            catch (Exception exc)
            {
                throw new Exception("ConvertData: " + exc.Message);
            }
        }

        /// <summary>
        /// Metodo que convierte un DataTable a lo esperado
        /// </summary>
        /// <param name="dt"></param>
        /// <returns></returns>
        public DataTable ConvertData(DataTable dt)
        {
            // Builds the same column layout as the DataSet overload, plus Seleccion at position 0
            // and No at position 1. Seleccion defaults to false, and the report overload of Find
            // searches only rows whose Seleccion is true, so rows stay out of the search until
            // they are set as selected.
            try
            {
                DataTableReader reader = dt.CreateDataReader();
                DataTable table = dt.Clone();
                table.Columns.Add(new DataColumn() { ColumnName = "Seleccion", DefaultValue = false, DataType = typeof(bool) });
                table.Columns.Add(new DataColumn() { ColumnName = "No", AutoIncrement = true, AutoIncrementSeed = 1, AutoIncrementStep = 1, Unique = true, DataType = typeof(Int32) });
                
                table.Columns["Seleccion"].SetOrdinal(0);
                table.Columns["No"].SetOrdinal(1);

                if (table.Columns.IndexOf("Marca") <= 0) { table.Columns.Add("Marca", typeof(string)); }
                table.Columns.Add(new DataColumn() { ColumnName = "Encontrado", DataType = typeof(bool), DefaultValue = false });
                table.Columns.Add("OrdenDeBusqueda", typeof(int));
                table.Columns.Add("Pagina", typeof(int));
                table.Columns.Add("MarcaEnPDF", typeof(string));

                table.Load(reader);
                return table;
            }
            catch (Exception exc)
            {
                throw new Exception("ConvertData: " + exc.Message);
            }
        }
        /// <summary>
        /// Metodo para generar la tabla base de los archivos
        /// </summary>
        /// <returns></returns>
        private DataTable CreateTableFiles()
        {
            // Column order is what the positional Rows.Add calls in LoadFiles depend on: account,
            // bank name, year, month, month name, file path, file name, template, marked copy
            // path, then marked folder. LoadFiles passes nine values, so FolderMarkedPDF stays
            // DBNull until MarkPDF writes it.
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
        /// Metodo para generar la tabla base de los archivos
        /// </summary>
        /// <returns></returns>
        public DataTable CreateTableFilesExcel()
        {
            // Six-column variant for the account-only flow. GetEstadosCuentaExcel adds five values
            // per row, the account followed by four empty strings, so FolderMarkedPDF stays
            // DBNull. Because this also replaces _dtFiles, whichever create method ran last
            // decides the schema that Find and MarkPDF see.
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
        /// Metodo que extrae los estados de cuenta en excel
        /// </summary>
        /// <param name="dtReport"></param>
        /// <param name="column"></param>
        public void GetEstadosCuentaExcel(DataTable dtReport, string column)
        {
            try
            {
                // _dtFiles must already exist, so CreateTableFilesExcel has to run before this
                // method. Existing rows are cleared so that a second call does not append a second
                // copy of each account.
                if (_dtFiles.Rows.Count > 0)
                    _dtFiles.Rows.Clear();

                // Distinct on the anonymous type compares NumeroCuenta by value, so each account
                // appears once: column values A, B, A give two rows, A and B. A null account makes
                // ToString throw, and the catch rethrows with the method name.
                foreach (var item in dtReport.AsEnumerable().Select(x => new { NumeroCuenta = x.Field<string>(column) }).Distinct().ToArray())
                {
                    _dtFiles.Rows.Add(
                        item.NumeroCuenta.ToString(),
                        "",
                        "",
                        "",
                        ""
                    );
                }
            }
            catch (Exception exc)
            {
                throw new Exception("GetEstadosCuentaExcel: " + exc.Message);
            }
        }
        /// <summary>
        /// Metodo que se encarga de traer todo la informacion de configuracion de la marca
        /// </summary>
        /// <returns></returns>
        public DataTable LoadMarkingConfig()
        {
            try
            {
                /* Carga la tabla con los datos */
                MarkingConfigurationsInfo = CLS_PDFUtility.LoadConfig<CLS_MarkingConfiguration>(CLS_MarkingConfiguration.FileNameConfig);
                // Builds the table of available marks, with one row per configuration holding its
                // id, its name and the bytes of its image file. When no configuration loads
                // (null), the table is returned with its columns and no rows.
                DataTable dt = new DataTable();
                dt.Columns.Add("Id", typeof(int));
                dt.Columns.Add("Name", typeof(string));
                dt.Columns.Add("Imagen", typeof(byte[]));
                if (MarkingConfigurationsInfo != null)
                {
                    foreach (var Config in MarkingConfigurationsInfo.Configurations)
                    {
                        // Imagen holds a file path that ReadAllBytes loads whole. A missing or
                        // unreadable image makes the entire load fail through the catch instead of
                        // skipping that entry.
                        dt.Rows.Add(Config.Id,
                                    Config.Name,
                                    File.ReadAllBytes(Config.Imagen)
                                    );
                    }
                }

                return dt;
            }
            catch (Exception exc)
            {
                throw new Exception("LoadMarkingConfig: " + exc.Message);
            }
        }

        /// <summary>
        /// Metodo que se encarga de traer todo la informacion de la configuracion de plantillas
        /// </summary>
        /// <returns></returns>
        public List<string> LoadTemplates()
        {
            try
            {
                // TemplatesPDFInfo is shared state: Find and MarkPDF look up each file row's
                // template in it, so this method has to run before either of them.
                TemplatesPDFInfo = CLS_PDFUtility.LoadConfig<CLS_PDFUtility.TemplatesPDFInfo>(CLS_PDFUtility.FileNameConfigTemplate);
                List<string> Templates = new List<string>();
                if (TemplatesPDFInfo == null)
                {
                    // With no template configuration, an empty object is kept so the property is
                    // not null, and the returned name list is empty.
                    TemplatesPDFInfo = new TemplatesPDFInfo();
                }
                else
                {
                    foreach (CLS_PDFUtility.TemplatePDFInfo iTemplate in TemplatesPDFInfo.Templates)
                        Templates.Add(iTemplate.TemplateName);
                }

                return Templates;
            }
            catch (Exception exc)
            {
                throw new Exception("LoadTemplates: " + exc.Message);
            }
        }


        /// <summary>
        /// Metodo que de lista los archivos PDF que existen segun las plantillas que se han creado
        /// </summary>
        /// <param name="dtReport"></param>
        public DataTable LoadFiles(DataTable dtReport)
        {
            try
            {
                // Starts from a fresh file table on each call, so earlier file rows and any
                // marked-copy paths recorded in them are discarded.
                CreateTableFiles();

                // Forms one group per source account and month and year of FechaMovimientoBanco,
                // keeping month and year as two- and four-digit strings. Three movements of one
                // account, two in one month and one in the next, give two groups and so two file
                // rows. A DBNull date makes Field<DateTime> throw.
                var Groups = from row in dtReport.AsEnumerable()
                             group row by new
                             {
                                 CuentaOrigen = row.Field<string>("CuentaOrigen"),
                                 Mes = row.Field<DateTime>("FechaMovimientoBanco").ToString("MM"), // month
                                 Anio = row.Field<DateTime>("FechaMovimientoBanco").ToString("yyyy"),// year
                             }
                             into g
                             select new
                             {
                                 NumeroCuenta = g.Key.CuentaOrigen,
                                 Mes = g.Key.Mes,
                                 Anio = g.Key.Anio
                             };

                if (Groups != null)
                {
                    // One data-access object serves every group. Its ConnectionString decides, for
                    // each group, whether the file is looked up or a row is added with only the
                    // account and the period.
                    CLS_ExternalAccountStatements_BAL ostatementsExternalBAL = new CLS_ExternalAccountStatements_BAL();
                    foreach (var Group in Groups)
                    {
                        if (!string.IsNullOrWhiteSpace(ostatementsExternalBAL.ConnectionString))
                        {
                            // Only the first row of the account lookup is used. When the lookup
                            // returns no rows, Rows[0] throws and the whole load fails through the
                            // catch.
                            DataTable dtAccountInfo = ostatementsExternalBAL.GetInfoAccountNumber(Group.NumeroCuenta);
                            string FilePath = ostatementsExternalBAL.GetFile(Convert.ToString(dtAccountInfo.Rows[0]["NumeroCuenta"]), dtAccountInfo.Rows[0]["Empresa"].ToString(), dtAccountInfo.Rows[0]["Banco"].ToString(), Group.Mes, Convert.ToInt32(Group.Anio));
                            // The month goes to GetFile as the two-digit string and the year as an
                            // integer. FileName is filled only when the returned path exists on
                            // disk. StartConfiguration counts rows with an empty FileName to
                            // report missing files, while Find checks only that FilePath is not
                            // blank.
                            _dtFiles.Rows.Add(
                                Group.NumeroCuenta,
                                dtAccountInfo.Rows[0]["NombreBanco"],
                                Group.Anio,
                                Group.Mes,
                                CLS_ExternalAccountStatements_BAL.GetMonthName(Convert.ToInt32(Group.Mes)),
                                FilePath,
                                !string.IsNullOrWhiteSpace(FilePath) && File.Exists(FilePath) ? new FileInfo(FilePath).Name : "",
                                "",
                                ""
                            );

                        }
                        else
                        {
                            // Without a connection string the row carries no bank, path or file
                            // name, so Find skips it and StartConfiguration counts it as missing.
                            _dtFiles.Rows.Add(
                                Group.NumeroCuenta,
                                "",
                                Group.Anio,
                                Group.Mes,
                                CLS_ExternalAccountStatements_BAL.GetMonthName(Convert.ToInt32(Group.Mes)),
                                "",
                                "",
                                "",
                                ""
                            );
                        }
                    }
                }

                return _dtFiles;
            }
            catch (Exception exc)
            {
                throw new Exception("LoadFiles: " + exc.Message);
            }
        }

        /// <summary>
        /// Metodo que convierte el texto a otra codificacion
        /// </summary>
        /// <param name="sText"></param>
        /// <param name="sCodepageIn"></param>
        /// <param name="sCodepageOut"></param>
        /// <returns></returns>
        public string ConvertTextTo(string sText, string sCodepageIn = "ISO-8859-8", string sCodepageOut = "ISO-8859-8")
        {
            // Turns the text into UTF-8 bytes, converts those bytes from sCodepageIn to
            // sCodepageOut, and reads the result back as ISO-8859-1, one character per byte.
            // FindDataTable passes UTF-8 as the input. For example, 'ñ' is C3 B1 in UTF-8;
            // converted to ISO-8859-1 it becomes the single byte F1, which reads back as 'ñ'.
            string sStr = string.Empty;
            try
            {
                // Blank input skips the conversion and returns an empty string.
                if (!string.IsNullOrWhiteSpace(sText))
                {
                    Encoding aCharsetOut = Encoding.GetEncoding(sCodepageOut);
                    Encoding aCharsetIn = Encoding.GetEncoding(sCodepageIn);
                    byte[] aBytesIn = Encoding.UTF8.GetBytes(sText);
                    byte[] aBytesOut = Encoding.Convert(aCharsetIn, aCharsetOut, aBytesIn);
                    sStr = Encoding.GetEncoding("ISO-8859-1").GetString(aBytesOut);
                }
            }
            catch (Exception)
            {
                // Any failure, such as an unknown code page name, also returns an empty string
                // instead of throwing, and FindDataTable then searches for that empty value.
                sStr = "";
            }
            return sStr;
        }

        /// <summary>
        /// Metodo que inicia las configuraciones de la marca de contenido
        /// </summary>
        /// <param name="dtReport"></param>
        public void StartConfiguration(DataTable dtReport)
        {
            try
            {
                // Runs set-up in a fixed order, announcing each step through CallBack: splash,
                // SETDATASOURCE with the converted report, file lookup, SETMARKS with the mark
                // list, then CONFIGCOMPLETED. CallBack must be set beforehand, because the catch
                // also reports through it.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = "Iniciado configuraciones" });

                // The converted table exists only in this local and in the SETDATASOURCE event, so
                // the caller has to keep that table. The file lookup below reads CuentaOrigen and
                // FechaMovimientoBanco from it.
                dtReport = ConvertData(dtReport);
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SETDATASOURCE", TableValue = dtReport });

                // Replaces the shared file table that Find walks later.
                dtFiles = LoadFiles(dtReport);

                DataTable dtMarkingConfig = LoadMarkingConfig();
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SETMARKS", TableValue = dtMarkingConfig });

                // BoolValue is true when at least one file row has an empty FileName, meaning that
                // no file was found on disk for some account and month.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "CONFIGCOMPLETED", BoolValue = dtFiles.Select("FileName = '' ").Length >= 1 /* Hay archivos que no existen */ });
            }
            catch (Exception exc)
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "ERROR", MssgError = exc.Message });
            }
        }

        /// <summary>
        /// Metodo que inicia la busqueda
        /// </summary>
        public void Find(DataTable dtReport)
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento..." });

                string MessageResult = "Busqueda finalizada" + Environment.NewLine + Environment.NewLine + "Clic en Aplicar Marcas para generar los PDF con las Marcas.";

                // Resets the results of any earlier search. PDFSearchResults is what Resolve and
                // MarkPDF read afterwards.
                PDFSearchResults = new List<CLS_PDFSearchResult_Info>();
                // dtDuplicates takes the report's schema so that FindDataTable can copy into it,
                // through ItemArray, each report row that ended with more than one hit. It is sent
                // back with FINISHEDSEARCH.
                dtDuplicates = dtReport.Clone();

                int iFile = 0;
                foreach (DataRow iRow in _dtFiles.Rows)
                {
                    // The template is found by the row's SearchTemplate name. LoadFiles leaves
                    // that column empty, so a template name has to be in place by now, and
                    // LoadTemplates must already have run.
                    CLS_PDFUtility.TemplatePDFInfo TemplatePDFInfo = TemplatesPDFInfo.Templates.Find(x => x.TemplateName == Convert.ToString(iRow["SearchTemplate"]));
                    SearchResults = new Dictionary<string, List<CLS_PDFSearchResult_Info>>();
                    string FilePath = Convert.ToString(iRow["FilePath"]);
                    string AccountNumber = Convert.ToString(iRow["AccountNumber"]);
        
                    // A report row belongs to this file when its movement date falls in the row's
                    // month and year (Month '03' converts to 3), it is selected, and its
                    // CuentaOrigen equals the file's account. The query is deferred, so Count and
                    // CopyToDataTable each run it again.
                    var foundRows = dtReport.AsEnumerable().Where(row => { return row.Field<DateTime>("FechaMovimientoBanco").Month == Convert.ToInt32(iRow["Month"]) && row.Field<DateTime>("FechaMovimientoBanco").Year == Convert.ToInt32(iRow["Year"]) && row.Field<bool>("Seleccion") == true && row.Field<string>("CuentaOrigen") == AccountNumber; });
                    // Files with no path, or with no matching selected rows, are skipped without
                    // any event.
                    if (foundRows != null && !string.IsNullOrWhiteSpace(FilePath) && foundRows.Count() > 0)
                    {
                        // CopyToDataTable keeps the No column, so every result can still be traced
                        // back to its report row.
                        DataTable LookUpTable = foundRows.CopyToDataTable();
                        CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = string.Format("Archivo {0} de {1}", iFile + 1, _dtFiles.Rows.Count) });

                        // Only template fields flagged Selected are searched, using the template's
                        // encoding and the shared keyFieldName and isRow settings. TemplatePDFInfo
                        // is null when no template has the row's name, and reading its Fields then
                        // ends the whole search through the catch.
                        List<CLS_PDFSearchResult_Info> retList = FindDataTable(LookUpTable, TemplatePDFInfo.Fields.FindAll(x => x.Selected == true), TemplatePDFInfo.Encoding, keyFieldName, isRow, FilePath);
                        PDFSearchResults.AddRange(retList);

                        // iFile advances only for files that were searched, so the splash shows
                        // 'Archivo n de total' with n counting searched files against all file
                        // rows.
                        iFile++;
                    }
                }

                // PDFSearchResults was created above, so the not-found message appears when no
                // file yielded any hit.
                if (PDFSearchResults == null || PDFSearchResults.Count <= 0)
                {
                    MessageResult = "Los Movimientos no fueron encontrados en los Estados de cuenta.";
                }

                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "FINISHEDSEARCH", TableValue = dtDuplicates, MssgGral = MessageResult });
            }
            catch (Exception exc)
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "ERROR", MssgError = "Find: " + exc.Message });
            }
        }

        /// <summary>
        /// Metodo que inicia la busqueda apartir de un archivo de excel
        /// </summary>
        public void Find(DataTable dtReport, string columnaExcel)
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento..." });

                String MessageResult = "Busqueda finalizada.";

                PDFSearchResults = new List<CLS_PDFSearchResult_Info>();

                int PaginasEncontradas = 0;
                int ValoresEncontrados = 0;
                dtDuplicates = dtReport.Clone();
                int iFile = 0;
                foreach (DataRow iRow in _dtFiles.Rows)
                {
                    CLS_PDFUtility.TemplatePDFInfo TemplatePDFInfo = TemplatesPDFInfo.Templates.Find(x => x.TemplateName == Convert.ToString(iRow["SearchTemplate"]));
                    SearchResults = new Dictionary<string, List<CLS_PDFSearchResult_Info>>();
                    string FilePath = Convert.ToString(iRow["FilePath"]);
                    string AccountNumber = Convert.ToString(iRow["AccountNumber"]);

                    // Account-only matching: a report row belongs to a file when its columnaExcel
                    // value equals the file's AccountNumber. There is no date or Seleccion filter,
                    // so each file row built by GetEstadosCuentaExcel gathers all rows of its
                    // account.
                    var foundRows = dtReport.AsEnumerable().Where(row => { return row.Field<string>(columnaExcel) == AccountNumber; });
                    if (foundRows != null && !string.IsNullOrWhiteSpace(FilePath) && foundRows.Count() > 0)
                    {
                        DataTable LookUpTable = foundRows.CopyToDataTable();
                        CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = string.Format("Archivo {0} de {1}", iFile + 1, _dtFiles.Rows.Count) });

                        // Counts distinct identifier values when IdentifierColumnName is set, and
                        // rows otherwise; identifier values 7, 7, 9 add 2. PaginasEncontradas
                        // below adds the number of hits returned.
                        ValoresEncontrados += !string.IsNullOrWhiteSpace(IdentifierColumnName) ? LookUpTable.AsEnumerable().Select(r => r[IdentifierColumnName]).Distinct().Count() : LookUpTable.Rows.Count;

                        List<CLS_PDFSearchResult_Info> retList = FindDataTable(LookUpTable, TemplatePDFInfo.Fields.FindAll(x => x.Selected == true), TemplatePDFInfo.Encoding, keyFieldName, isRow, FilePath);
                        PaginasEncontradas += retList.Count;

                        PDFSearchResults.AddRange(retList);
                    }

                    // iFile advances for every file row here, including skipped ones, so the
                    // splash numbering follows the row position.
                    iFile++;
                }

                if (PDFSearchResults == null || PDFSearchResults.Count <= 0)
                {
                    MessageResult = "Los Movimientos no fueron encontrados en los Estados de cuenta.";
                }

                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "FINISHEDSEARCH", TableValue = dtDuplicates, MssgGral = MessageResult });
            }
            catch (Exception exc)
            {
                // This overload reports the failure text in MssgGral, while the other methods put
                // it in MssgError.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "ERROR", MssgGral = "Find: " + exc.Message });
            }
        }

        /// <summary>
        /// Metodo que inicia la busqueda de un archivo seleccionado en excel
        /// </summary>
        public void FindDataTable (string files, string AccountNumber, DataTable dt)
        {
            try
            {
                PDFSearchResults = new List<CLS_PDFSearchResult_Info>();
                // Searches one given file with the shared Fields list and no encoding conversion,
                // and the results replace any earlier ones in PDFSearchResults.
                PDFSearchResults.AddRange(FindDataTable(dt, Fields, null, keyFieldName, isRow, files));

                DataTable retDt = new DataTable();
                if (PDFSearchResults != null && PDFSearchResults.Count > 0)
                {
                    // Collects the Ids of rows whose search ended with more than one hit, since
                    // FindDataTable flags every hit of such a row as not valid.
                    List<int> Invalids = PDFSearchResults.Where(w => w.ItIsValid == false).Select(x => x.Id).Distinct().ToList();

                    if (Invalids != null && Invalids.Count > 0)
                    {
                        // The Ids become a DataTable filter: Invalids 3 and 8 give 'No in (3,8)',
                        // which selects those report rows by their No value.
                        retDt = dt.Select("No in (" + string.Join(",", Invalids) + ")").CopyToDataTable();
                    }
                }
            }
            catch (Exception exc)
            {
                // CallBack has to be set for this catch, and the search itself also fires splash
                // events through it.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "ERROR", MssgError = "FindDataTable: " + exc.Message });
            }
        }

        /// <summary>
        /// Metodo que inicia la busqueda de los registros en el documento
        /// </summary>
        /// <returns></returns>
        public List<CLS_PDFSearchResult_Info> FindDataTable(DataTable LookUpTable, List<CLS_PDFUtility.Field> Fields, string strEncoding, string keyFieldName, bool isRow, string filePath)
        {
            // Searches one PDF for every row of LookUpTable and returns one result per surviving
            // hit. All page texts are read first for SearchTextByPage. Each row's field values are
            // formatted, re-encoded when needed, and looked up in a per-file cache of earlier
            // hits; values not in the cache are searched in the PDF. The hits are then narrowed by
            // ValidateSearches. A row keeps ItIsValid only when exactly one hit survives, and rows
            // with more hits are copied to dtDuplicates.
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgDet = "Obteniendo información" });
                // The cache key is the file name without its .pdf or .PDF extension, so
                // 'cuenta.PDF' gives 'cuenta'. Replace removes every occurrence, not only the
                // ending.
                string sFile = new FileInfo(filePath).Name.Replace(".pdf", "").Replace(".PDF", "");
                List<CLS_PDFSearchResult_Info> MatchingResults = new List<CLS_PDFSearchResult_Info>();
                using (PdfDocumentProcessor documentProcessor = new PdfDocumentProcessor())
                {
                    PdfTextSearchParameters parameters = new PdfTextSearchParameters();
                    parameters.CaseSensitive = false;
                    parameters.WholeWords = true;
                    documentProcessor.LoadDocument(filePath);
                    int i = 0;
                    // Loads the hits stored for this file name by earlier searches. Values already
                    // present are taken from here without searching the PDF. New hits are appended
                    // and saved once the loop ends, so a later search of the same file can skip
                    // the scan for those values.
                    ResultsInfo ResultsConfigInfo = ResultsInfo.LoadConfig(sFile);

                    TextPagesPDF = new List<string>();
                    // GetPageText is 1-based while the list is 0-based, so page p + 1 lands at
                    // index p. This has to finish before the row loop, because SearchTextByPage
                    // reads the list.
                    for (int p = 0; p < documentProcessor.Document.Pages.Count; p++)
                    {
                        TextPagesPDF.Add(documentProcessor.GetPageText(p + 1));
                    }

                    // Holds the identifier of the previous row, so consecutive rows with the same
                    // identifier are searched only once. Only neighbours are skipped: identifiers
                    // A, A, B, A lead to three searches for four rows.
                    string KeyCoincidence = "";

                    foreach (DataRow iRow in LookUpTable.Rows)
                    {
                        try
                        {
                            CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgDet = string.Format("Buscando {0} de {1}", i + 1, LookUpTable.Rows.Count) });
                            // Clears the row's found state in the grid before it is searched. No -
                            // 1 is the 0-based grid index of the report row.
                            CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "MARKROW", IntValue = Convert.ToInt32(iRow["No"]) - 1, BoolValue = false });
                            List<CLS_PDFSearchResult_Info> epr = new List<CLS_PDFSearchResult_Info>();

                            if (!string.IsNullOrWhiteSpace(IdentifierColumnName))
                            {
                                // Skipped rows still advance i, so the 'Buscando n de total'
                                // counter stays in step with the row position.
                                if (KeyCoincidence == iRow[IdentifierColumnName].ToString()) { i++; continue; }
                                KeyCoincidence = iRow[IdentifierColumnName].ToString();
                            }

                            foreach (var iField in Fields)
                            {
                                // The search term is the field value passed through GetFormat with
                                // the field's Format and Type.
                                string word = CLS_PDFUtility.GetFormat((Convert.ToString(iRow[iField.Name])), iField.Format, iField.Type);
                                if (!string.IsNullOrWhiteSpace(strEncoding))
                                {
                                    // When the template has an encoding, the term is converted
                                    // from UTF-8 to that code page through ConvertTextTo;
                                    // otherwise it is searched as formatted.
                                    word = ConvertTextTo(word, System.Text.Encoding.UTF8.HeaderName, strEncoding);
                                }

                                // A cache hit is any stored result with the same Value, whichever
                                // field first found it. A cached hit therefore keeps that field's
                                // FieldName, which the keyFieldName filter in ValidateSearches
                                // reads.
                                var ret = ResultsConfigInfo.Results.FindAll(x => x.Value == Convert.ToString(word));
                                if (ret != null && ret.Count > 0) { epr.AddRange(ret); }
                                else
                                {
                                    ret = SearchTextByPage(documentProcessor, word, iField.Name);
                                    // Only hits that were found are stored, so a term with no hit
                                    // is searched in the PDF again every time it comes up.
                                    epr.AddRange(ret); ResultsConfigInfo.Results.AddRange(ret);
                                }
                            }

                            // Hits from all fields of the row are narrowed together, because
                            // ValidateSearches looks for several values lying on the same line.
                            epr = ValidateSearches(epr, documentProcessor, Fields, keyFieldName);
                            if (epr != null && epr.Count > 0)
                            {
                                foreach (CLS_PDFSearchResult_Info item in epr)
                                {
                                    // Every surviving hit becomes a result tied to the report row
                                    // by Id (its No) and Key (the identifier value, or empty).
                                    // ItIsValid is true only when exactly one hit survived, so two
                                    // hits for a row give two results, both not valid.
                                    MatchingResults.Add(new CLS_PDFSearchResult_Info()
                                    {
                                        Id = Convert.ToInt32(iRow["No"]),
                                        Key = !string.IsNullOrWhiteSpace(IdentifierColumnName) ? Convert.ToString(iRow[IdentifierColumnName]) : string.Empty,
                                        Page = item.Page,
                                        Top = item.Top,
                                        Left = item.Left,
                                        Value = item.Value,
                                        Height = item.Height,
                                        Width = item.Width,
                                        ItIsValid = epr.Count <= 1,
                                        File = filePath
                                    });

                                    // The grid row is shown as found only when the row had a
                                    // single hit. This event fires once for each hit.
                                    CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "MARKROW", IntValue = Convert.ToInt32(iRow["No"]) - 1, BoolValue = epr.Count <= 1 });
                                }

                                if (epr.Count > 1)
                                {
                                    // A row with several hits is copied once into dtDuplicates,
                                    // which Find creates with the report's schema before this
                                    // method runs.
                                    dtDuplicates.Rows.Add(iRow.ItemArray);
                                }
                            }

                            i++;
                           
                        }
                        catch (Exception ex)
                        {
                            Console.WriteLine(ex.Message);
                            // A failure on any row stops the whole file: the exception is rethrown
                            // with its message, the outer catch adds its prefix, and the save of
                            // the hit cache below is skipped.
                            throw new Exception(ex.Message);
                        }
                    }

                    // Provisional order numbers, starting at 1 for this file, are given only when
                    // no result in the file is ambiguous. Resolve later renumbers the valid
                    // results across files.
                    if (MatchingResults.FindAll(x => x.ItIsValid == false).Count == 0)
                    {
                        int NumberOrder = 1;
                        SortResults(MatchingResults, ref NumberOrder);
                    }

                    // Guarda los resultados en caso de error
                    ResultsInfo.SaveConfig(new ResultsInfo() { Results = ResultsConfigInfo.Results }, sFile);

                    documentProcessor.CloseDocument();
                }
                return MatchingResults;
            }
            catch (Exception exc)
            {
                throw new Exception("SearchData: " + exc.Message);
            }
        }

        /// <summary>
        /// Metodo que busca valores en una data page apartir de un string
        /// </summary>
        /// <returns></returns>
        private List<CLS_PDFSearchResult_Info> SearchTextByPage(PdfDocumentProcessor documentProcessor, string text, string FieldName = "")
        {
            // Copies only the pages whose text contains the value into a temporary PDF and runs
            // FindText there. Pages maps a page of the temporary file back to its page number in
            // the source document.
            try
            {
                // The temporary file lives under ContaNetConfig\Processed\Temp in the working
                // directory, and the folder is created on first use. Its name carries a timestamp
                // to the second, and a leftover file with that name is deleted before the empty
                // document is created in its place.
                string TempFolder = System.IO.Path.Combine(Environment.CurrentDirectory, "ContaNetConfig", "Processed", "Temp");
                if (!Directory.Exists(TempFolder)) Directory.CreateDirectory(TempFolder);
                string strTempPDF = System.IO.Path.Combine(TempFolder, "TempPDF_" + DateTime.Now.ToString("yyyyMMddhhmmss") + ".pdf");

                if (File.Exists(strTempPDF))
                {
                    File.Delete(strTempPDF);
                }

                List<int> Pages = new List<int>();
                List<CLS_PDFSearchResult_Info> Searchs = new List<CLS_PDFSearchResult_Info>();
                using (PdfDocumentProcessor newDocumentProcessor = new PdfDocumentProcessor())
                {
                    newDocumentProcessor.CreateEmptyDocument(strTempPDF);
                    // iLastPage stops a page from being copied twice when the value occurs several
                    // times on it. Pages gains the 1-based source page number in the same order as
                    // the copies are added.
                    int iLastPage = -1;
                    for (int i = 0; i < TextPagesPDF.Count; i++)
                    {
                        try
                        {
                            string num = TextPagesPDF[i];

                            int nIdx = 0;
                            while (true)
                            {
                                // After a match, the search resumes just past it: a 5-character
                                // value found at index 12 is looked for again from index 17. The
                                // comparison ignores case using the invariant culture.
                                nIdx = (nIdx > 0) ? +nIdx + text.Length : nIdx;
                                nIdx = num.IndexOf(text, nIdx, (num.Length - nIdx), StringComparison.InvariantCultureIgnoreCase);
                                // The scan of a page ends when IndexOf returns no positive index.
                                // An empty value therefore copies no pages, because IndexOf of an
                                // empty string from index 0 returns 0.
                                if (nIdx > 0)
                                {
                                    if (iLastPage != i)
                                    {
                                        iLastPage = i;
                                        newDocumentProcessor.Document.Pages.Add(documentProcessor.Document.Pages[i]);
                                        Pages.Add(i + 1);
                                    }
                                }
                                else 
                                {
                                     break;
                                }
                            }

                            nIdx = 0;
                        }
                        catch (Exception exc)
                        {
                            throw new Exception("SearchTextByPage: " + exc.Message);
                        }
                    }
                }

                // Se buscan los resultados en la nueva pagina del PDF temporal creada anteriormente
                using (PdfDocumentProcessor newDocumentProcessor = new PdfDocumentProcessor())
                {
                    // The temporary file is loaded only after the first processor's using block
                    // has ended, so the copied pages are read back from disk.
                    newDocumentProcessor.LoadDocument(strTempPDF);
                    Searchs = new List<CLS_PDFSearchResult_Info>();
                    PdfTextSearchResults searchResults = null;
                    do
                    {
                        // Each FindText call on the same processor moves on from the previous
                        // match, so the loop collects every hit and stops at the first status
                        // other than Found.
                        searchResults = newDocumentProcessor.FindText(text);
                        if (searchResults.Status == PdfTextSearchStatus.Found)
                        {
                            // Pages maps each temporary page back to its source page: if source
                            // pages 3 and 7 were copied, a hit on temporary page 2 gets Page 7.
                            // Only the first rectangle of a match is kept, so a match split over
                            // several rectangles is positioned by its first part.
                            Searchs.Add(new CLS_PDFSearchResult_Info()
                            {
                                FieldName = FieldName,
                                Value = text,
                                Page = Pages[searchResults.PageNumber - 1],
                                Top = searchResults.Rectangles[0].Top,
                                Left = searchResults.Rectangles[0].Left,
                                Width = searchResults.Rectangles[0].Width,
                                Height = searchResults.Rectangles[0].Height
                            });
                        }
                        
                    } while (searchResults.Status == PdfTextSearchStatus.Found);
                }


                try
                {
                    // A temporary file that cannot be deleted is left in place without raising an
                    // error.
                    File.Delete(strTempPDF);
                }
                catch { }

                return Searchs;
            }
            catch (Exception exc)
            {
                throw new Exception("SearchTextByPage: " + exc.Message);
            }
        }

        /// <summary>
        /// Metodo que busca valores apartir de un string
        /// </summary>
        /// <returns></returns>
        private List<CLS_PDFSearchResult_Info> SearchText(PdfDocumentProcessor documentProcessor, string text, string FieldName = "")
        {
            try
            {
                // Collects hits the same way as SearchTextByPage but on the full document, so page
                // numbers come straight from the search results with no remapping.
                List<CLS_PDFSearchResult_Info> Searchs = new List<CLS_PDFSearchResult_Info>();
                PdfTextSearchResults searchResults = null;
                do
                {
                    searchResults = documentProcessor.FindText(text);
                    if (searchResults.Status == PdfTextSearchStatus.Found)
                    {
                        Searchs.Add(new CLS_PDFSearchResult_Info()
                        {
                            FieldName = FieldName,
                            Value = text,
                            Page = searchResults.PageNumber,
                            Top = searchResults.Rectangles[0].Top,
                            Left = searchResults.Rectangles[0].Left,
                            Width = searchResults.Rectangles[0].Width,
                            Height = searchResults.Rectangles[0].Height
                        });
                    }
                } while (searchResults.Status == PdfTextSearchStatus.Found);

                return Searchs;
            }
            catch (Exception exc)
            {
                throw new Exception("SearchText: " + exc.Message);
            }
        }

        /// <summary>
        /// Metodo que obtiene todas las palabras del documento
        /// </summary>
        /// <returns></returns>
        private List<Tuple<string, PdfOrientedRectangle>> GetAllWords(string filePath)
        {
            try
            {
                // Walks the document word by word with NextWord and records each segment's text
                // together with its rectangle. The tuples carry no page number, so words from all
                // pages share one list.
                List<Tuple<string, PdfOrientedRectangle>> words = new List<Tuple<string, PdfOrientedRectangle>>();
                using (PdfDocumentProcessor documentProcessor = new PdfDocumentProcessor())
                {
                    documentProcessor.LoadDocument(filePath);
                    PdfPageWord word = documentProcessor.NextWord();
                    while (word != null)
                    {
                        for (int i = 0; i < word.Rectangles.Count; i++)
                        {
                            int pageNumber = word.PageNumber;
                            PdfOrientedRectangle _wordRectangle = word.Rectangles[i];
                            words.Add(new Tuple<string, PdfOrientedRectangle>(word.Segments[i].Text, _wordRectangle));
                        }
                        word = documentProcessor.NextWord();
                    }
                }
                return words;
            }
            catch (Exception exc)
            {
                throw new Exception("GetAllWords: " + exc.Message);
            }
        }

        /// <summary>
        /// Metodo que valida las busquedas y sus resultados
        /// </summary>
        /// <param name="results"></param>
        /// <param name="documentProcessor"></param>
        /// <param name="Fields"></param>
        /// <param name="keyFieldName"></param>
        /// <returns></returns>
        private List<CLS_PDFSearchResult_Info> ValidateSearches(List<CLS_PDFSearchResult_Info> results, PdfDocumentProcessor documentProcessor, List<CLS_PDFUtility.Field> Fields, string keyFieldName)
        {
            // Narrows all hits of one report row to the positions that are taken as its line. A
            // position is a (Top, Page) pair, so hits of different values on the same line share
            // one position. With several fields, lines holding two different values are chosen
            // first. Failing that, hits of the rarest value are chosen when they lie between other
            // values on a page, or sit at the top of a page just after another value at the bottom
            // of the previous page. The hits at the chosen positions are then filtered by
            // keyFieldName and checked by EvaluateSearches.
            try
            {
                // Se filtran los resultados y se seleccionan los unicos por posicion y pagina
                var filterResults = results.GroupBy(x => new { x.Top, x.Page }).Select(x => x.Key).ToList();

                List<CLS_PDFSearchResult_Info> epResult = new List<CLS_PDFSearchResult_Info>();

                // Agrupa los resultados y selecciona por el numero de veces que se repite
                if (Fields.Count > 1)
                {
                    // Counts hits per distinct value, rarest first: a date found 3 times and an
                    // amount found once give [(amount, 1), (date, 3)]. With a single field, the
                    // starting candidates are simply every distinct position among the hits.
                    var listUniqueByValue = results.Select(x => x.Value).Distinct().ToList();
                    var listCountByList = new List<Tuple<string, int>>();
                    foreach (var iValue in listUniqueByValue)
                    {
                        listCountByList.Add(new Tuple<string, int>(iValue, results.Count(x => x.Value == iValue)));
                    }
                    listCountByList = listCountByList.OrderBy(x => x.Item2).ToList();
                    if (listCountByList != null && listCountByList.Count > 1)
                    {
                        foreach (var iValue in listCountByList)
                        {
                            var finding = results.FindAll(x => x.Value == iValue.Item1);
                            foreach (var iresult in finding)
                            {
                                // Pairs each hit with every hit of another value at the same page
                                // and Top, that is, on the same text line. The Find check skips a
                                // partner that is already stored, so when the loop later reaches
                                // the other value the same pair is not added twice. For example,
                                // an amount at (page 2, Top 400) and dates at (2, 400), (2, 600)
                                // and (3, 100) keep only the pair at (2, 400). The candidates then
                                // become the shared-line positions, or none when no two values
                                // share a line.
                                foreach (var iResultAux in results.FindAll(x => x.Top == iresult.Top && x.Page == iresult.Page && x.Value != iValue.Item1))
                                {
                                    if (epResult.Find(x => x.Top == iResultAux.Top && x.Value == iResultAux.Value && x.Page == iResultAux.Page) == null)
                                    {
                                        epResult.Add(iresult);
                                        epResult.Add(iResultAux);
                                    }
                                }
                            }
                        }

                        // Se seleccionan los unicos registros
                        filterResults = epResult.GroupBy(x => new { x.Top, x.Page }).Select(x => x.Key).ToList();
                    }

                    // Hits are reordered by page ascending and Top descending, the order the
                    // neighbour checks below work with.
                    results = SortResults(results);

                    int ix = 0;
                    List<CLS_PDFSearchResult_Info> epReviewed = new List<CLS_PDFSearchResult_Info>();
                    // This fallback runs when several values were found but none share a line, or
                    // when there are no hits at all. With a single value, the starting candidates
                    // are kept.
                    if (filterResults == null || filterResults.Count == 0)
                    {
                        epResult = new List<CLS_PDFSearchResult_Info>();
                        if (listCountByList != null && listCountByList.Count > 1)
                        {
                            foreach (var iValue in listCountByList)
                            {
                                // Only the first entry, the rarest value, is tested, because ix
                                // limits this loop to one pass.
                                if (ix <= 0)
                                {
                                    var finding = results.FindAll(x => x.Value == iValue.Item1);
                                    foreach (var iresult in finding)
                                    {
                                        // A rarest-value hit is kept when the same page has
                                        // another value at or above it and another at or below it,
                                        // so it sits between them vertically. In PDF coordinates a
                                        // larger Top is higher on the page.
                                        var ElementBefore = results.Find(x => x.Top >= iresult.Top && x.Page == iresult.Page && x.Value != iValue.Item1);
                                        var ElementAfter = results.Find(x => x.Top <= iresult.Top && x.Page == iresult.Page && x.Value != iValue.Item1);
                                        if (ElementBefore != null && ElementAfter != null)
                                        {
                                            epResult.Add(iresult);
                                        }
                                    }
                                    ix++;
                                }
                            }

                            // Se seleccionan los unicos registros
                            filterResults = epResult.GroupBy(x => new { x.Top, x.Page }).Select(x => x.Key).ToList();
                        }

                        // The second test runs with epResult still holding the between-values hits
                        // from the first test, so the final candidates are the positions from both
                        // tests combined. Here ix is each hit's index in the sorted list.
                        if (listCountByList != null && listCountByList.Count > 1)
                        {
                            ix = 0;
                            foreach (var iresult in results)
                            {
                                if (iresult.Value != listCountByList[0].Item1) { ix++; continue; }
                                if (epReviewed.Find(x => x.Page == iresult.Page && x.Top == iresult.Top) != null) { ix++; continue; }

                                // At index 0, the hit is kept when the next entry has a different
                                // value and the entry after that has the same value as this hit.
                                if (ix == 0)
                                {
                                    var ElementAfter = results.ElementAtOrDefault(ix + 1);
                                    var ElementAfter2 = results.ElementAtOrDefault(ix + 2);
                                    if (ElementAfter == null) { ix++; continue; }
                                    if (ElementAfter.Value == iresult.Value) { ix++; continue; }

                                    if (ElementAfter2 == null || ElementAfter2.Value != iresult.Value) { ix++; continue; }

                                    epResult.Add(iresult);
                                }
                                else
                                {
                                    var ElementBefore = results.ElementAtOrDefault(ix - 1);
                                    var ElementAfter = results.ElementAtOrDefault(ix + 1);
                                    if (ElementBefore == null || ElementAfter == null) { ix++; continue; }
                                    // Elsewhere, the hit is kept when the previous entry has
                                    // another value on the adjacent page and lies near its bottom
                                    // (Top below 100), while this hit lies near the top of its own
                                    // page (Top above the first page's CropBox height minus 150).
                                    // With a height of 792, a previous hit at (page 4, Top 80) and
                                    // this one at (page 5, Top 700) qualify, as a line split over
                                    // a page break.
                                    if (ElementBefore.Value == iresult.Value || Math.Abs(ElementBefore.Page - iresult.Page) != 1) { ix++; continue; }

                                    if (ElementBefore.Top < 100 && iresult.Top > documentProcessor.Document.Pages[0].CropBox.Height - 150)
                                    {
                                        epResult.Add(iresult);
                                    }
                                }
                                ix++;
                            }
                            // Se seleccionan los unicos registros
                            filterResults = epResult.GroupBy(x => new { x.Top, x.Page }).Select(x => x.Key).ToList();
                        }
                    }
                }

                List<CLS_PDFSearchResult_Info> results1 = new List<CLS_PDFSearchResult_Info>();
                if (filterResults != null && filterResults.Count > 0)
                {
                    foreach (var item in filterResults)
                    {
                        // All hits at each candidate position are gathered, so a shared line
                        // contributes every value found on it.
                        results1.AddRange(results.AsEnumerable().Select(x => x).Where(g => g.Top == item.Top && g.Page == item.Page).ToList());
                    }

                    results = results1;
                    // A real key field limits the result to hits of that field. 'Solo Fila' or an
                    // empty name keeps all fields and tells EvaluateSearches to collapse each
                    // shared line to one hit.
                    if (!string.IsNullOrWhiteSpace(keyFieldName) && keyFieldName != "Solo Fila")
                    {
                        results = results.FindAll(x => x.FieldName == keyFieldName);
                    }
                    // Text checks run only when more than one hit is left. A single hit is
                    // returned as it is, and FindDataTable treats it as a unique match.
                    if (results.Count > 1)
                        results = EvaluateSearches(documentProcessor, results, string.IsNullOrWhiteSpace(keyFieldName) || keyFieldName == "Solo Fila");

                    return results;
                }

                // No candidate positions give an empty list, which leaves the row unmarked.
                return new List<CLS_PDFSearchResult_Info>();
            }
            catch (Exception exc)
            {
                throw new Exception("ValidateSearches: " + exc.Message);
            }
        }

        /// <summary>
        /// Metodo que ordena los resultados
        /// </summary>
        /// <param name="PDFSearchResultInfp"></param>
        /// <returns></returns>
        private List<CLS_PDFSearchResult_Info> SortResults(List<CLS_PDFSearchResult_Info> PDFSearchResultInfp)
        {
            try
            {
                if (PDFSearchResultInfp == null || PDFSearchResultInfp.Count == 0)
                    return new List<CLS_PDFSearchResult_Info>();

                // Orders hits by page ascending and, within a page, by Top descending, which puts
                // the top of the page first in PDF coordinates. Hits (1, 300), (1, 700) and (2,
                // 500) come out as (1, 700), (1, 300), (2, 500). A null or empty input gives an
                // empty list.
                List<CLS_PDFSearchResult_Info> PDFSearchResult = PDFSearchResultInfp.OrderBy(x => x.Page).ThenBy(l => l.Top).ToList();

                int iMinPage = PDFSearchResult.Min(x => x.Page);
                int iMaxPage = PDFSearchResult.Max(x => x.Page);

                List<CLS_PDFSearchResult_Info> Result = new List<CLS_PDFSearchResult_Info>();
                // Pages from the lowest to the highest hit page are visited in turn, and pages
                // without hits add nothing.
                for (int i = iMinPage; i <= iMaxPage; i++)
                {
                    PDFSearchResult.FindAll(x => x.Page == i).OrderByDescending(g => g.Top);
                    foreach (CLS_PDFSearchResult_Info iResult in PDFSearchResult.FindAll(x => x.Page == i).OrderByDescending(g => g.Top))
                    {
                        Result.Add(iResult);
                    }
                }

                return Result;
            }
            catch (Exception exc)
            {
                throw new Exception("SortResults: " + exc.Message);
            }
        }

        /// <summary>
        /// Metodo que evalua si los resultados que se optienen son correctos
        /// </summary>
        /// <param name="DocumentProcessor"></param>
        /// <param name="SearchResults"></param>
        /// <param name="ItsRow"></param>
        /// <returns></returns>
        private List<CLS_PDFSearchResult_Info> EvaluateSearches(PdfDocumentProcessor DocumentProcessor, List<CLS_PDFSearchResult_Info> SearchResults, bool ItsRow)
        {
            // Reads the text along a line at Top - Height, from 2 units left of the hit to 2 units
            // right of its end, after removing line breaks and '@'. The hit is kept only when that
            // text has the same length as the value.
            try
            {
                List<CLS_PDFSearchResult_Info> ret = new List<CLS_PDFSearchResult_Info>();
                foreach (var iresult in SearchResults)
                {
                    PdfDocumentPosition startPos = new PdfDocumentPosition(iresult.Page, new PdfPoint(iresult.Left - 2, iresult.Top - iresult.Height));
                    PdfDocumentPosition endPos = new PdfDocumentPosition(iresult.Page, new PdfPoint(iresult.Left + iresult.Width + 2, iresult.Top - iresult.Height));

                    string text = DocumentProcessor.GetText(startPos, endPos).Replace("\n", "").Replace("\r", "").Replace("@", "");
                    // When the extracted text includes characters next to the match, the lengths
                    // differ and the hit is dropped. For example, the value '1,250.00' (8
                    // characters) read inside '11,250.00' gives 9 characters.
                    if (text.Length == iresult.Value.Length ) { ret.Add(iresult); }
                    
                }

                List<CLS_PDFSearchResult_Info> encon = new List<CLS_PDFSearchResult_Info>();
                // With more than one distinct value left, the same-line pairing used in
                // ValidateSearches is repeated. If no pair exists, the length-checked hits are
                // returned at once, skipping the row collapse below.
                var arduplicated = ret.Select(x => x.Value).Distinct().ToList();
                if(arduplicated != null && arduplicated.Count > 1)
                {
                    foreach (var item in arduplicated)
                    {
                        var f = ret.FindAll(x => x.Value == item);
                        foreach (var iresult in f)
                        {
                            foreach (var iResultAux in ret.FindAll(x => x.Top == iresult.Top && x.Page == iresult.Page && x.Value != item))
                            {
                                if (encon.Find(x => x.Top == iResultAux.Top && x.Value == iResultAux.Value && x.Page == iResultAux.Page) == null)
                                {
                                    encon.Add(iresult);
                                    encon.Add(iResultAux);
                                }
                            }
                        }
                    }

                    if (encon == null || encon.Count == 0) { return ret; }
                    ret = encon;
                }
                
                if (ItsRow)
                {
                    List<CLS_PDFSearchResult_Info> rowResults = ret;
                    if (rowResults != null && rowResults.Count > 0)
                    {
                        foreach (var rowResult in rowResults)
                        {
                            // In row mode, every position holding more than one hit is reduced to
                            // its first hit, so a line matched by both amount and date counts
                            // once. Hits at (2, 400) for amount and date plus a lone date at (3,
                            // 100) become one hit at (2, 400). If no position has several hits,
                            // ret is left unchanged.
                            var SearchResultsOrd = rowResults.GroupBy(x => new { x.Top, x.Page }).Where(g => g.Count() > 1).Select(g => g.Key).ToList();
                            if (SearchResultsOrd != null && SearchResultsOrd.Count > 0)
                            {
                                ret = new List<CLS_PDFSearchResult_Info>();
                                foreach (var validItem in SearchResultsOrd)
                                {
                                    var valid = rowResults.FindAll(x => x.Page == validItem.Page && x.Top == validItem.Top);
                                    ret.Add(valid[0]);
                                }
                            }
                        }
                    }
                }

                return ret;
            }
            catch (Exception exc)
            {
                throw new Exception("EvaluateSearches: " + exc.Message);
            }
        }

        /// <summary>
        /// Metodo que ordena el resultado de la busqueda por pagina y posicion
        /// </summary>
        /// <param name="_PDFSearchResults"></param>
        /// <param name="NumberOrder"></param>
        private void SortResults(List<CLS_PDFSearchResult_Info> _PDFSearchResults, ref int NumberOrder)
        {
            try
            {
                // Numbers only the valid results, in page order and from top to bottom within a
                // page. Order is written on the same objects held in PDFSearchResults, because
                // they are class instances and FindAll returns references. NumberOrder keeps
                // advancing so numbering can continue into the next file: starting at 5 with three
                // hits gives orders 5, 6 and 7 and leaves NumberOrder at 8.
                List<CLS_PDFSearchResult_Info> ValidPDFSearchResult = _PDFSearchResults.FindAll(x => x.ItIsValid == true);
                if (ValidPDFSearchResult != null && ValidPDFSearchResult.Count > 0)
                {
                    List<CLS_PDFSearchResult_Info> PDFSearchResult = ValidPDFSearchResult.OrderBy(x => x.Page).ThenBy(l => l.Top).ToList();

                    int iMinPage = PDFSearchResult.Min(x => x.Page);
                    int iMaxPage = PDFSearchResult.Max(x => x.Page);

                    for (int i = iMinPage; i <= iMaxPage; i++)
                    {
                        PDFSearchResult.FindAll(x => x.Page == i).OrderByDescending(g => g.Top);

                        foreach (CLS_PDFSearchResult_Info iResult in PDFSearchResult.FindAll(x => x.Page == i).OrderByDescending(g => g.Top))
                        {
                            iResult.Order = NumberOrder;
                            NumberOrder++;
                        }
                    }
                }

            }
            catch (Exception exc)
            {
                throw new Exception("SortResults: " + exc.Message);
            }
        }

        /// <summary>
        /// Metodo para resolver la busqueda
        /// </summary>
        public void Resolve(DataTable dtReport, DataTable dtConlicts, List<CLS_MarkingConfiguration_Info> ListMarkingConfigurationInfo, PDFTypeMarking typeMarking, PDFSortType typeSport, string FieldName)
        {
            try
            {
                // An empty report leaves PDFSearchResults and the marks untouched.
                if (dtReport == null || dtReport.Rows.Count <= 0)
                {
                    return;
                }

                // Files are handled in the order their first valid hit appears in
                // PDFSearchResults, which must come from an earlier Find run.
                List<string> ListFilesObtained = PDFSearchResults.Where(w => w.ItIsValid == true).Select(x => x.File).Distinct().ToList();

                int iNum = 1;
                if (ListFilesObtained != null && ListFilesObtained.Count > 0)
                {
                    foreach (string file in ListFilesObtained)
                    {
                        // Numbering continues across files unless it restarts for each file. File
                        // A with 3 hits and file B with 2 hits get 1 to 3 and 4 to 5, or 1 to 3
                        // and 1 to 2 when restarting.
                        if (typeSport == PDFSortType.ReiniciarNumeracionPorArchivo) { iNum = 1; }
                        var forSort = PDFSearchResults.FindAll(x => x.ItIsValid == true && x.File == file);
                        SortResults(forSort, ref iNum);

                        foreach (CLS_PDFSearchResult_Info item in forSort)
                        {
                            DataRow[] rows = null;
                            if (!string.IsNullOrWhiteSpace(IdentifierColumnName))
                            {
                                // With an identifier column, every report row sharing the hit's
                                // key gets the same order and page. The key is quoted with single
                                // quotes doubled for the filter expression. Without one, the row
                                // is found by No, which equals the result Id.
                                rows = dtReport.Select("[" + IdentifierColumnName + "] = '" + (item.Key ?? string.Empty).Replace("'", "''") + "'");
                            }
                            else
                            {
                                rows = dtReport.Select(string.Format("No = {0}", item.Id));
                            }

                            foreach (DataRow row in rows)
                            {
                                row["Encontrado"] = true;
                                row["OrdenDeBusqueda"] = item.Order;
                                row["Pagina"] = item.Page;
                                if (typeMarking == PDFTypeMarking.NumeracionPorOrdenBusqueda)
                                {
                                    // Agregar a la lista el string pág X
                                    int Index = ListMarkingConfigurationInfo.FindIndex(x => x.Id == item.Id);
                                    // Index comes from FindIndex by report row number. When no
                                    // entry matches it is -1, and indexing the list then throws. A
                                    // prefix 'P-' with order 4 gives the mark 'P-4'.
                                    var Text = string.Format("{0}{1}", ListMarkingConfigurationInfo[Index].Prefix, item.Order);
                                    row["MarcaEnPDF"] = Text;
                                    ListMarkingConfigurationInfo[Index].Text = Text;
                                }
                                if (typeMarking == PDFTypeMarking.Manual)
                                {
                                    // Manual marking copies the row's Marca text into both the
                                    // report and the mark configuration.
                                    row["MarcaEnPDF"] = Convert.ToString(row["Marca"]);
                                    ListMarkingConfigurationInfo.Find(x => x.Id == item.Id).Text = Convert.ToString(row["Marca"]);
                                }
                            }
                            
                        }
                    }

                    // Value numbering runs after the orders above are set. Through SortByColumn it
                    // replaces each found row's mark with '<value> <n>', numbered separately for
                    // each distinct FieldName value.
                    if (typeMarking == PDFTypeMarking.NumeracionPorValor)
                    {
                        List<string> uniqueValues = new List<string>();
                        DataTable dt = null;
                        if (typeSport == PDFSortType.EnviarAlFinal)
                        {
                            // With EnviarAlFinal, the distinct FieldName values of all selected
                            // rows are gathered in first-seen order and numbered together across
                            // files. CopyToDataTable throws when no row is selected.
                            dt = dtReport.Select("Seleccion = true").CopyToDataTable();
                            if (dt != null && dt.Rows.Count > 0)
                            {
                                foreach (DataRow irow in dt.Rows)
                                {
                                    string value = Convert.ToString(irow[FieldName]);
                                    if (!uniqueValues.Exists(x => x == value))
                                    { uniqueValues.Add(value); }
                                }
                            }
                            else
                            {
                                dt = dtConlicts;
                                foreach (DataRow irow in dt.Rows)
                                {
                                    if (!uniqueValues.Exists(x => x == Convert.ToString(irow[FieldName])))
                                    { uniqueValues.Add(Convert.ToString(irow[FieldName])); }
                                }
                            }
                            
                        }
                        else
                        {
                            foreach (string file in ListFilesObtained)
                            {
                                // Otherwise each file numbers its own rows: the report rows whose
                                // No matches a valid hit in that file are selected, and their
                                // distinct FieldName values are numbered within that file.
                                var UnValores = PDFSearchResults.Where(w => w.ItIsValid == true && w.File == file).Select(x => x.Id).Distinct().ToList();
                                PDFSearchResults.FindAll(x => x.ItIsValid == true && x.File == file);
                                dt = dtReport.Select("No in (" + string.Join(",", UnValores) + ")").CopyToDataTable();
                                List<string> value = new List<string>();
                                foreach (DataRow irow in dt.Rows)
                                {
                                    if(!value.Exists(x => x == Convert.ToString(irow[FieldName])))
                                    { value.Add(Convert.ToString(irow[FieldName])); }
                                }
                                SortByColumn(dtReport, dt, ListMarkingConfigurationInfo, FieldName, value);
                            }
                        }

                        // uniqueValues is filled only on the EnviarAlFinal path. On the per-file
                        // path it is empty, so this call numbers nothing.
                        SortByColumn(dtReport, dt, ListMarkingConfigurationInfo, FieldName, uniqueValues);
                    }
                }
            }
            catch (Exception exc)
            {
                throw new Exception("Resolve: " + exc.Message);
            }
        }

        /// <summary>
        /// Metodo que ordena el resultado de la busqueda por una coumna en especifico
        /// </summary>
        /// <param name="dtReport"></param>
        /// <param name="dtSelected"></param>
        /// <param name="ListMarkingConfigurationInfo"></param>
        /// <param name="FieldName"></param>
        /// <param name="uniqueValues"></param>
        private void SortByColumn(DataTable dtReport, DataTable dtSelected, List<CLS_MarkingConfiguration_Info> ListMarkingConfigurationInfo, string FieldName, List<string> uniqueValues) {
            try
            {
                // For each value, the found rows (ENCONTRADO = 1) that have that value are sorted
                // by OrdenDeBusqueda and numbered from 1. Rows No 4 and 9 with value 'X' and
                // orders 2 and 7 get 'X 1' and 'X 2'. A value with no found row makes
                // CopyToDataTable throw, and the whole call fails.
                foreach(string iUniqueValue in uniqueValues)
                {
                    DataTable SearchResults = dtSelected.Select(FieldName + "= '" + (iUniqueValue ?? string.Empty).Replace("'", "''") + "' AND ENCONTRADO = 1 ").CopyToDataTable();
                    SearchResults.DefaultView.Sort = "OrdenDeBusqueda ASC";
                    DataTable distinctValues = SearchResults.DefaultView.ToTable(true, new string[] { });

                    int NumMark = 1;
                    foreach (DataRow row in distinctValues.Rows)
                    {
                        // No minus 1 indexes dtReport.Rows directly, which works only while the
                        // report keeps the order ConvertData loaded it in. The mark configuration
                        // entry whose Id equals No must exist.
                        int IndexRow = Convert.ToInt32(row["No"]);
                        var Text = string.Format("{0} {1}", Convert.ToString(dtReport.Rows[Convert.ToInt32(row["No"]) - 1][FieldName]), NumMark);
                        dtReport.Rows[IndexRow - 1]["MarcaEnPDF"] = Text;
                        ListMarkingConfigurationInfo.Find(x => x.Id == IndexRow).Text = Text;

                        NumMark++;
                    }

                }
            }
            catch (Exception exc)
            {
                throw new Exception("SortByColumn: " + exc.Message);
            }
        }


        /// <summary>
        /// Metodo que marca el documento PDF
        /// </summary>
        public void MarkPDF(string FolderPath, DataTable dtFiles, List<CLS_MarkingConfiguration_Info> ListMarkingConfigurationInfo, bool SaveOnlyMarks = false, bool SaveFirstPage = false)
        {
            try
            {
                // Marks each file row that has a path into a temporary file under
                // ResultsInfo.PathFileNameTmp. The result is then copied into FolderPath under the
                // original file name, and the row records where it went. dtFiles here is the
                // parameter, which is stored back into the shared table at the end.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = "Obteniendo información" });

                int iFile = 0;
                foreach (DataRow row in dtFiles.Rows)
                {
                    if (PDFSearchResults != null && PDFSearchResults.Count > 0 && !string.IsNullOrWhiteSpace(Convert.ToString(row["FilePath"])))
                    {
                        string PathDestinationFile = System.IO.Path.Combine(FolderPath, row["FileName"].ToString());

                        CLS_PDFUtility.TemplatePDFInfo TemplatePDFInfo = TemplatesPDFInfo.Templates.Find(x => x.TemplateName == Convert.ToString(row["SearchTemplate"]));
                        // The valid-id check covers all files, not only this row's file, so a file
                        // is sent to marking whenever any file has a valid hit.
                        var dt = PDFSearchResults.Where(w => w.ItIsValid == true).Select(x => x.Id).Distinct().ToList();

                        CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = string.Format("Archivo {0} de {1}", iFile + 1, dtFiles.Rows.Count) });

                        // The temporary path is joined with a backslash; the marked copy is
                        // written there first and then copied to the destination.
                        string finalFileName = ResultsInfo.PathFileNameTmp + "\\" + row["FileName"].ToString();

                        if (dt != null && dt.Count > 0)
                        {
                            MarkPDF(CallBack, ListMarkingConfigurationInfo, row["FilePath"].ToString(), finalFileName, TemplatePDFInfo.LeftPositionPDF, SaveOnlyMarks, SaveFirstPage);
                        }
                        // Only a file that marking actually wrote is copied, overwriting any
                        // existing copy, and recorded in FileAlterPath and FolderMarkedPDF. A
                        // temporary file that cannot be deleted is left behind.
                        if (System.IO.File.Exists(finalFileName))
                        {
                            CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgDet = "Guardado PDF... " });
                            System.IO.File.Copy(finalFileName, PathDestinationFile, true);

                            row["FileAlterPath"] = PathDestinationFile;
                            row["FolderMarkedPDF"] = FolderPath;

                            try { File.Delete(finalFileName); } catch { }
                        }
                    }

                    iFile++;
                }

                // Stores the caller's table as the shared file table, so the recorded paths are
                // visible through dtFiles afterwards.
                this.dtFiles = dtFiles;

                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "FINISHED", MssgGral = "Proceso Finalizado Correctamente" });
            }
            catch (Exception exc)
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "ERROR", MssgError = "MarkPDF: " + exc.Message });
            }
        }

        /// <summary>
        /// Metodo que marca un archivo en especifico
        /// </summary>
        public void MarkPDF(string PathFile, string newPDFFileName, List<CLS_MarkingConfiguration_Info> ListMarkingConfigurationInfo, float PositionX, bool SaveOnlyMarks = false, bool SaveFirstPage = false)
        {
            try
            {
                // Marks one file straight to newPDFFileName with the given left position, and only
                // when PDFSearchResults holds at least one valid hit. FINISHED is fired in either
                // case.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = "Obteniendo información" });

                if (PDFSearchResults != null && PDFSearchResults.Count > 0)
                {
                    var dt = PDFSearchResults.Where(w => w.ItIsValid == true).Select(x => x.Id).Distinct().ToList();

                    if (dt != null && dt.Count > 0)
                    {
                        MarkPDF(CallBack, ListMarkingConfigurationInfo, PathFile, newPDFFileName, PositionX, SaveOnlyMarks, SaveFirstPage);
                    }
                }
                
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "FINISHED", MssgGral = "Proceso Finalizado Correctamente" });
            }
            catch (Exception exc)
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "ERROR", MssgError = "MarkPDF: " + exc.Message });
            }
        }

        /// <summary>
        /// Metodo generico de marcar el PDF
        /// </summary>
        public void MarkPDF(CLS_BackgroundCallBack CallBack, List<CLS_MarkingConfiguration_Info> ConfigMarkPDF, string FilePath, string PathDestinationFile, float PositionX, bool SaveOnlyMarks = false, bool SaveFirstPage = false)
        {
            try
            {
                // Draws the mark for every valid hit whose File equals FilePath exactly, then
                // saves the result to PathDestinationFile, leaving the source file as it was.
                // Events here go through the CallBack parameter, not the property.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgDet = "Obteniendo información" });

                using (PdfDocumentProcessor processor = new PdfDocumentProcessor())
                {
                    processor.LoadDocument(FilePath);

                    int i = 1;

                    var dt = PDFSearchResults.FindAll(x => x.ItIsValid == true && x.File == FilePath);
                    foreach (var item in dt)
                    {
                        try
                        {
                            // The mark configuration is found by the hit's Id, which is the report
                            // row number. Mark.LeftPositionPDF is overwritten with PositionX,
                            // which DrawString uses for the PosicionPDF placement. A missing entry
                            // throws and stops marking of the file.
                            CLS_MarkingConfiguration_Info MarkingConfigDetailInfo = ConfigMarkPDF.Find(x => x.Id == item.Id);
                            MarkingConfigDetailInfo.Mark.LeftPositionPDF = PositionX;
                            if (dt != null && dt.Count > 0)
                            {
                                float iTop = float.Parse(item.Top.ToString());
                                float iLeft = float.Parse(item.Left.ToString());
                                float iWidth = float.Parse(item.Width.ToString());
                                float iHeight = float.Parse(item.Height.ToString());

                                // Page numbers in the results are 1-based, while the page
                                // collection is 0-based.
                                PdfPage page = processor.Document.Pages[item.Page - 1];

                                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "SHOWSPLASH", MssgDet = String.Format("Escribiendo Marcas: {0} de {1}", i, dt.Count) });

                                // Each hit gets its own graphics object, added to the page
                                // foreground at 72 by 72 DPI. One drawing unit is then one PDF
                                // point, so the hit coordinates can be used directly.
                                using (PdfGraphics graphics = processor.CreateGraphics())
                                {
                                    if (MarkingConfigDetailInfo.Row != null)
                                    {
                                        // A row band or underline is drawn only when a background
                                        // or line color is set; an ARGB value of 0 means no color.
                                        if (MarkingConfigDetailInfo.Row.BackgroundColor != 0 || MarkingConfigDetailInfo.Row.ColorLine != 0)
                                        {
                                            DrawRow(graphics, page, MarkingConfigDetailInfo.Row, iLeft, iTop, iWidth, iHeight);
                                        }
                                    }

                                    if (MarkingConfigDetailInfo.Mark != null)
                                    {
                                        // The text comes from the configuration entry that Resolve
                                        // filled in for this row.
                                        DrawString(graphics, page, MarkingConfigDetailInfo.Mark, MarkingConfigDetailInfo.Text, iLeft, iTop, iWidth, iHeight);
                                    }

                                    graphics.AddToPageForeground(page, 72, 72);
                                }
                            }
                        }
                        catch (Exception exc)
                        {
                            throw new Exception(exc.Message);
                        }
                        i++;
                    }

                    // Guarda solo las paginas con marcas
                    if (SaveOnlyMarks)
                    {
                        // Keeps only the pages with valid hits for this file, plus page 1 when
                        // SaveFirstPage is set. Pages are deleted from the last to the first, so
                        // the numbers of the pages still to be checked do not shift. With 5 pages,
                        // hits on pages 2 and 4, and SaveFirstPage set, page 5 and then page 3 are
                        // deleted.
                        List<int> CustomPages = PDFSearchResults.Where(w => w.ItIsValid == true && w.File == FilePath).Select(x => x.Page).Distinct().OrderByDescending(o => o).ToList();

                        if (SaveFirstPage && !CustomPages.Contains(1))
                            CustomPages.Add(1);
                        
                        for (int t = processor.Document.Pages.Count; t > 0; t--)
                        {
                            if (!CustomPages.Contains(t))
                                processor.DeletePage(t);
                        }
                    }

                    processor.SaveDocument(PathDestinationFile);
                    processor.CloseDocument();
                }
            }
            catch (Exception exc)
            {
                throw new Exception("MarkPDF: " + exc.Message);
            }
        }

        /// <summary>
        /// Metodo que modifica el estilo de la Fila en el PDF
        /// </summary>
        /// <param name="Graphics"></param>
        /// <param name="Page"></param>
        /// <param name="RowStyle"></param>
        /// <param name="PositionX"></param>
        /// <param name="PositionY"></param>
        /// <param name="Width"></param>
        /// <param name="Height"></param>
        public void DrawRow(PdfGraphics Graphics, PdfPage Page, RowStyle RowStyle, float PositionX, float PositionY, float Width, float Height)
        {
            try
            {
                RectangleF rec = new RectangleF();

                // The band spans the page width minus 50 units on each side. PDF Top is measured
                // from the bottom while the graphics y runs from the top, so y = CropBox.Height -
                // Top. With a height of 792 and a Top of 500, the band starts at y 292 and is as
                // tall as the hit.
                double PageWidth = (Page.CropBox.Width - 100);

                if (RowStyle.BackgroundColor != 0)
                {
                    // Colors other than transparent and white get alpha 120 of 255, about 47%
                    // opacity, so the band tints the row text beneath it. White and transparent
                    // are used as given.
                    SolidBrush sb = new SolidBrush(Color.FromArgb(RowStyle.BackgroundColor));
                    if (RowStyle.BackgroundColor != Color.Transparent.ToArgb())
                    {
                        if (RowStyle.BackgroundColor != Color.White.ToArgb())
                        {
                            sb = new SolidBrush(Color.FromArgb(120, Color.FromArgb(RowStyle.BackgroundColor)));
                        }
                    }

                    rec = new RectangleF(new PointF(50, (float)(Page.CropBox.Height - (float)PositionY)), new SizeF((float)PageWidth, Height));
                    Graphics.FillRectangle(sb, rec);
                }

                // Only Underline draws anything: a 1-unit line at the hit's bottom edge, Top -
                // Height. For example, Top 500 and Height 10 give y 302 on a 792-unit page.
                switch (RowStyle.TextStyle)
                {
                    case System.Drawing.FontStyle.Underline:
                        SolidBrush BottomL = new SolidBrush(Color.FromArgb(RowStyle.ColorLine));
                        PositionY = (PositionY - Height);
                        rec = new RectangleF(new PointF(50, (float)(Page.CropBox.Height - (float)PositionY)), new SizeF((float)PageWidth, 1));
                        Graphics.FillRectangle(BottomL, rec);
                        break;
                }
            }
            catch(Exception exc)
            {
                throw new Exception("DrawRow: " + exc.Message);
            }
        }

        /// <summary>
        /// Metodo que modifica la cadena de texto en el PDF
        /// </summary>
        /// <param name="Graphics"></param>
        /// <param name="Page"></param>
        /// <param name="MarkStyle"></param>
        /// <param name="Text"></param>
        /// <param name="PositionX"></param>
        /// <param name="PositionY"></param>
        /// <param name="Width"></param>
        /// <param name="Height"></param>
        public void DrawString(PdfGraphics Graphics, PdfPage Page, MarkStyle MarkStyle, string Text, float PositionX, float PositionY, float Width, float Height)
        {
            try
            {
                PointF point = new PointF();
                // The font size is in pixels, and TextRenderer measures text with this font both
                // for left placement and for the background box.
                Font font = new Font(MarkStyle.TextFont, MarkStyle.TextSize, MarkStyle.TextStyle, GraphicsUnit.Pixel);

                // Row marks ignore the hit's horizontal extent and use the band's margins instead.
                // Right placement then lands at the page's right margin, and left placement ends
                // at x 50.
                if (MarkStyle.isRow)
                {
                    PositionX = 50;
                    Width = (float)Page.CropBox.Width - 100;
                }

                // Each position turns the hit's bottom-up Top into a top-down y. With a page
                // height of 792, Top 500 and Height 10, Arriba gives y 282 (one hit height higher)
                // and Abajo gives y 302. Izquierda puts the text's right end at the hit's left
                // edge, Derecha starts at the hit's right end, and PosicionPDF uses the template's
                // left position. Any other value leaves the point at 0, 0.
                switch (MarkStyle.Position)
                {
                    case CLS_PDFUtility.Posicion.Arriba:
                        float newPositionY = PositionY + Height;
                        point = new PointF(PositionX, (float)(Page.CropBox.Height - newPositionY));
                        break;
                    case CLS_PDFUtility.Posicion.Izquierda:
                        Size sizeI = TextRenderer.MeasureText(Text, font);
                        point = new PointF(PositionX - sizeI.Width, (float)(Page.CropBox.Height - PositionY));
                        break;
                    case CLS_PDFUtility.Posicion.Derecha:
                        point = new PointF(PositionX + Width, (float)(Page.CropBox.Height - PositionY));
                        break;
                    case CLS_PDFUtility.Posicion.Abajo:
                        float iPositionY = PositionY - Height;
                        point = new PointF(PositionX, (float)(Page.CropBox.Height - iPositionY));
                        break;
                    case CLS_PDFUtility.Posicion.PosicionPDF:
                        point = new PointF(MarkStyle.LeftPositionPDF, (float)(Page.CropBox.Height - PositionY));
                        break;
                }

                SolidBrush sb = new SolidBrush(Color.FromArgb(MarkStyle.TextColor));
                Graphics.DrawString(Text, font, sb, point);

                // The background box is sized by MeasureText at the text's point and filled after
                // the text, using the same alpha 120 rule as DrawRow.
                if (MarkStyle.BackgroundColor != 0)
                {
                    SolidBrush sbBack = new SolidBrush(Color.FromArgb(MarkStyle.BackgroundColor));
                    if (MarkStyle.BackgroundColor != Color.Transparent.ToArgb())
                    {
                        if (MarkStyle.BackgroundColor != Color.White.ToArgb())
                        {
                            sbBack = new SolidBrush(Color.FromArgb(120, Color.FromArgb(MarkStyle.BackgroundColor)));
                        }
                    }

                    Size sizeT = TextRenderer.MeasureText(Text, font);
                    RectangleF rec = new RectangleF(point, sizeT);
                    Graphics.FillRectangle(sbBack, rec);
                }
            }
            catch(Exception exc)
            {
                throw new Exception("DrawString: " + exc.Message);
            }
        }
        #endregion
    }
}
