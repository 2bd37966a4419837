/*
 * Describes a currency book named by BookName, with a code field and a description field. It fills
 * the book with default currencies from an embedded spreadsheet and reads currencies back for
 * lookups. It also loads a currency catalog spreadsheet, downloading it when possible and
 * otherwise using the embedded copy. GetBookStructure builds the book definition from
 * GetFieldCollection. The lookup methods query through the data-layer object created in the
 * constructor, so ConnectionString must be set before GetSimpleHelpTable or ExisteCodigoMoneda is
 * called.
 */
using System;
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects;
using LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.EVRERA.DataAccess;
using System.IO;
using DevExpress.XtraEditors;
using System.Data;
using LORVAVEX.EVRERA.GLOBAL;
using LORVAVEX.EVRERA.BusinessLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties;
using System.Net;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer

{
    public class CLS_Moneda_BAL
    {
        #region Propiedades
        /// <summary>
        /// Created once in the constructor and never replaced; its only use here is holding the
        /// connection string that ConnectionString reads and writes.
        /// </summary>
        private DataLayer.CLS_Moneda_DAL m_MonedaDAL;

        /// <summary>
        /// Passes straight through to the data-layer object, which stores the value;
        /// GetSimpleHelpTable runs its query with it.
        /// </summary>
        public string ConnectionString
        {
            get
            {
                return this.m_MonedaDAL.ConnectionString;
            }

            set
            {
                this.m_MonedaDAL.ConnectionString = value;
            }
        }

        /// <summary>
        /// This one name is used as the book name, the template description, the dataset key and
        /// the key for resolving the header table, so changing it points every method at different
        /// storage.
        /// </summary>
        public string BookName = "eMoneda";
        /// <summary>
        /// Version del Template
        /// </summary>
        public const string TemplateVersion = "4.1.7.1";
        #endregion

        #region Constructor
        public CLS_Moneda_BAL()
        {
            m_MonedaDAL = new DataLayer.CLS_Moneda_DAL();            
        }
        #endregion

        #region Metodos
        /// <summary>
        /// Returns a new collection on each call with two mandatory fields in section 'E': Codigo
        /// (type CLAVE, length 4) and Moneda (type TEXTO, length 100). Their FieldName values must
        /// match the column names that InsertarRegistrosDefault and GetSimpleHelpTable use.
        /// </summary>
        public static CLS_Template_Field_Collection GetFieldCollection()
        {
            try
            {

                CLS_Template_Field_Collection Campos = new CLS_Template_Field_Collection();

                CLS_Template_Fields NewField;

                NewField = new CLS_Template_Fields()

                {
                    BaseField = 1,
                    Coord_X = 5,
                    Coord_Y = 5,
                    Description = "Código",
                    Documentation = "Código de la moneda",
                    FieldName = "Codigo",
                    FieldType = "CLAVE",
                    isMandatory = true,
                    Length = 4,
                    Letter = "",
                    Read_Only = false,
                    SectionType = 'E',
                    TabIndex = 0
                };
                Campos.Add(NewField);

                NewField = new CLS_Template_Fields()
                {
                    BaseField = 2,
                    Coord_X = 5,
                    Coord_Y = 25,
                    Description = "Moneda",
                    Documentation = "Descripción de la moneda",
                    FieldName = "Moneda",
                    FieldType = "TEXTO",
                    isMandatory = true,
                    Length = 100,
                    Letter = "",
                    Read_Only = false,
                    SectionType = 'E',
                    TabIndex = 4

                };
                Campos.Add(NewField);


                return Campos;

            }
            catch (Exception ex)
            {
                // Only the message text is carried into the new exception, prefixed with the
                // method name.
                string error = "CLS_Moneda_BAL.GetFieldCollection: " + ex.Message;
                Console.WriteLine(error);
                throw new Exception(error);
            }
        }

        /// <summary>
        /// LastUser is read from gUsuario.Login, so a current user must be set before this runs;
        /// the initial and current folio numbers both start at 1.
        /// </summary>
        public CLS_BookStructure GetBookStructure(string AssamblyName)
        {
            try
            {
                string BookDescription = "Book para almacenar los tipos de moneda";

                CLS_BookInfo CurrentBookInfo = new CLS_BookInfo()
                {
                    ActualFolio = 1,
                    InitialFolio = 1,
                    LastUser = gUsuario.Login,
                    Name = BookName,
                    Description = "Monedas",
                    Status = CLS_BookInfo.eStatus.Open
                };

                CLS_Template CurrentTemplate = new CLS_Template()
                {

                    Description = BookName,
                    Fields = GetFieldCollection(),
                    Version = TemplateVersion
                };
                return new CLS_BookStructure(AssamblyName, CurrentBookInfo, BookDescription, CurrentTemplate);
            }
            catch (Exception ex)
            {
                string error = string.Format("CLS_Moneda_BAL: {0}", ex.Message);
                Console.Write(error);
                throw new Exception(error);
            }
        }

        public void InsertarRegistrosDefault()
        {
            try
            {
                // Opens the book's data restricted to rows with num_doc greater than zero.
                CLS_BookDataset CurrentDataset = new CLS_BookDataset(BookName, "num_doc > 0");

                if (CurrentDataset != null)
                {


                    // Creates a Temp folder under the current working directory when it does not
                    // exist yet, so that WriteFile has a place to write.
                    string MiCarpeta = Path.Combine(Environment.CurrentDirectory, "Temp");
                    string FileName = "Monedas.xls";

                    if (!Directory.Exists(MiCarpeta))
                    {
                        Directory.CreateDirectory(MiCarpeta);
                    }
                    string FilePath = Path.Combine(MiCarpeta, FileName);
                    // Writes the embedded spreadsheet to disk because the Excel reader takes a
                    // file path.
                    CLS_FileAccess.WriteFile(FilePath, Resources.Monedas);

                    DataSet TablaDatos = CLS_Excel.GetExcelData(FilePath);
                    // Only the first sheet of the workbook is imported.
                    DataTable TablaPager = TablaDatos.Tables[0];

                    if (TablaPager != null)
                    {



                        // Rows are imported only into an empty header table, so calling this again
                        // does not duplicate currencies; if even one row already exists, the whole
                        // spreadsheet is skipped.
                        if (CurrentDataset.HeaderTable.Rows.Count == 0)
                        {

                            foreach (DataRow dr1 in TablaPager.Rows)
                            {
                                // Columns are mapped by position, not by header: the first cell
                                // becomes Codigo and the second becomes Moneda, both converted to
                                // text.
                                DataRow NewRow = CurrentDataset.HeaderTable.NewRow();

                                //Datos importados del Excel
                                NewRow["Codigo"] = dr1[0].ToString();
                                NewRow["Moneda"] = dr1[1].ToString();
                                CurrentDataset.HeaderTable.Rows.Add(NewRow);
                            }

                            // Saves the added rows back to storage in one call after the loop
                            // ends.
                            CurrentDataset.Update();
                        }
                    }


                    //Eliminación del archivo temporal

                    try
                    {
                        // A failed delete is ignored, so a leftover temp file does not fail the
                        // seeding that already happened.
                        File.Delete(FilePath);
                    }
                    catch (Exception)
                    {                        
                    }

                }



            }
            catch(Exception Error)
            {
                throw Error;
            }
        }

        public DataTable GetSimpleHelpTable()
        {

            CLS_MAESTRA BookMaster = new CLS_MAESTRA();

            // Resolves the physical header table for the book name through the master class.
            string TableName = BookMaster.GetHeaderTableName(BookName);

            // With a resolved table name T, the statement is select Codigo,Moneda from T where
            // NUM_DOC > 0;
            string Query =  string.Format("select {0},{1} from {2} where {3} > 0;",
                                          "Codigo",
                                          "Moneda",
                                          TableName,
                                          "NUM_DOC");
            

            return SqlHelper.ExecuteDatatable(Query, ConnectionString);
        }

        public bool ExisteCodigoMoneda(string codigo)
        {
            // Loads the whole help table again on every check, then filters it in memory.
            DataTable Tabla = GetSimpleHelpTable();

            // Single quotes are doubled for the filter syntax, so O'X becomes Codigo = 'O''X'. A
            // null code makes string.Format insert an empty string, so only empty codes can match.
            DataRow[] ResultRow = Tabla.Select(string.Format("{0} = '{1}'", "Codigo", codigo?.Replace("'", "''")),
                                                   "",
                                                   DataViewRowState.CurrentRows);

            // True when at least one row has the given code.
            return ResultRow != null && ResultRow.Length > 0;


        }

        /// <summary>
        /// Returns the first sheet of the currency catalog with cleaned column names, reading
        /// either the downloaded workbook or the embedded one.
        /// </summary>
        public DataTable GetData()
        {



            // para obtener el nombre del archivo
            string Scategorias = "https://www.catalogs.example/catalogosSAT/";
            string extraeCategorias = "MonedasV1.xlsx";
            // The download goes into the current working directory under the remote file's name.
            string Cbtearchivo_respaldo = Path.Combine(Environment.CurrentDirectory, extraeCategorias);
            string SFilePath1 = string.Format("{0}{1}", Scategorias, extraeCategorias);


            WebClient wbclient = new WebClient();
            bool from_Internet = false;
            try
            {
                // Any download error is swallowed, and the bundled spreadsheet is used instead.
                // Each source writes to its own file, and the code below reads whichever was
                // written.
                wbclient.DownloadFile(new Uri(SFilePath1), Cbtearchivo_respaldo);
                // Set only after DownloadFile returns without throwing; this flag later chooses
                // the reader that matches the file format.
                from_Internet = true;
            }
            catch (Exception)
            {
            }

            if (!from_Internet)
            {
                // The fallback file gets a .xls extension to match the embedded workbook's format
                // and the reader used for it.
                Cbtearchivo_respaldo = Path.ChangeExtension(Cbtearchivo_respaldo, ".xls");
                CLS_FileAccess.WriteFile(Cbtearchivo_respaldo, LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.Properties.Resources.Monedas);
            }


            // tranforma excel a objeto 
            DataSet Detalle = from_Internet ? CLS_Excel.GetExcelDataXLSX(Cbtearchivo_respaldo) : CLS_Excel.GetExcelData(Cbtearchivo_respaldo);


            // elimina excel deespues de leerlos
            if (File.Exists(Cbtearchivo_respaldo))
                File.Delete(Cbtearchivo_respaldo);


            // Column names are passed through RemoveSpecialCharacters so that callers get the
            // simplified names whichever source was read.
            foreach(DataColumn column in Detalle.Tables[0].Columns)
            {
                column.ColumnName = EVRERA.Funciones.RemoveSpecialCharacters(column.ColumnName);
            }

            // retorna catalogo detalle
            return Detalle.Tables[0];
        }
        #endregion

    }
}
