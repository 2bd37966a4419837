/*
 * Prepares report tables for matching against a PDF, runs the search and marking steps through a
 * new CLS_PDFProcessor each time, and reports progress to a background callback. ConvertData adds
 * bookkeeping columns: a 1-based auto-increment "No" placed first, "Marca" if absent, found and
 * modified flags, search order, page and mark text. Search and FindDataTable pass the table with
 * Fields, keyFieldName and isRow to the processor, keep its PDFSearchResults, and fire a
 * FINISHEDSEARCH event carrying the rows whose results are not valid. MarkPDF relies on the
 * PDFSearchResults left by an earlier search on the same instance.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer.PDFUtility;
using LORVAVEX.PROCNASA.BackgroundTask;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer.PDFUtility
{
    public  class CLS_PDF
    {
        #region Atributos
        /// <summary>
        /// Table that Search sends to the processor and then filters by "No", so it needs the
        /// columns ConvertData adds.
        /// </summary>
        public DataTable DTReport { get; set; }
        public CLS_BackgroundCallBack CallBack { get; set; }
        public List<CLS_PDFUtility.Field> Fields { get; set; }
        public string keyFieldName { get; set; }
        public bool isRow { get; set; }
        /// <summary>
        /// Set by Search and FindDataTable and read by MarkPDF, so a search must run first on the
        /// same instance for marking to do anything.
        /// </summary>
        public List<CLS_PDFSearchResult_Info> PDFSearchResults;
        #endregion

        #region Metodos

        #region Constructor

        public CLS_PDF() { }
        #endregion              


        #region Public Functions

        public DataSet ConvertData(DataSet ds)
        {
            try
            {
                
                // "No" is the key that Search and FindDataTable later filter on ("No in (...)") to
                // map result Ids back to report rows.
                ds.Tables[0].Columns.Add(new DataColumn() { ColumnName = "No" , AutoIncrement=true, AutoIncrementSeed=1, AutoIncrementStep=1,DataType= typeof(int), Unique=true });
                ds.Tables[0].Columns["No"].SetOrdinal(0);
                // IndexOf returns -1 when the column is missing; since "No" now holds ordinal 0,
                // "<= 0" is true only when "Marca" is absent.
                if (ds.Tables[0].Columns.IndexOf("Marca") <= 0)
                {
                    ds.Tables[0].Columns.Add("Marca",typeof(string));
                }
                ds.Tables[0].Columns.Add(new DataColumn() { ColumnName = "Encontrado", DataType = typeof(bool),DefaultValue=false });
                ds.Tables[0].Columns.Add(new DataColumn() { ColumnName = "Modificado", DataType = typeof(bool), DefaultValue = false });
                ds.Tables[0].Columns.Add("OrdenDeBusqueda", typeof(int));
                ds.Tables[0].Columns.Add("Pagina", typeof(int));
                ds.Tables[0].Columns.Add("MarcaEnPDF", typeof(string));

                return ds;
            }
            catch (System.Exception ex) { throw new System.Exception("ConvertData: " + ex.Message); }
        }

        /// <summary>
        /// Unlike the DataSet overload, this builds a new table and leaves the input's schema
        /// unchanged; errors are rethrown with a "ConvertData: " prefix.
        /// </summary>
        public DataTable ConvertData(DataTable dt)
        {
            try
            {
                DataTableReader reader= dt.CreateDataReader();
               
                // Clone copies only the schema, so the extra columns exist before Load and loaded
                // rows take No values 1, 2, 3 in reader order, with both flags defaulting to
                // false.
                DataTable result = dt.Clone();
                result.Columns.Add(new DataColumn() { ColumnName = "No", AutoIncrement = true, AutoIncrementSeed = 1, AutoIncrementStep = 1, DataType = typeof(int), Unique = true });
                result.Columns["No"].SetOrdinal(0);
                if (result.Columns.IndexOf("Marca") <= 0)
                {
                    result.Columns.Add("Marca", typeof(string));
                }
                result.Columns.Add(new DataColumn() { ColumnName = "Encontrado", DataType = typeof(bool), DefaultValue = false });
                result.Columns.Add(new DataColumn() { ColumnName = "Modificado", DataType = typeof(bool), DefaultValue = false });
                result.Columns.Add("OrdenDeBusqueda", typeof(int));
                result.Columns.Add("Pagina", typeof(int));
                result.Columns.Add("MarcaEnPDF", typeof(string));
                result.Load(reader);
                return result;
            }
            catch (System.Exception ex) { throw new System.Exception("ConvertData: " + ex.Message); }
        }


        public void Search(string file)
        {

            try
            {
                CLS_PDFProcessor pdfProcessor = new CLS_PDFProcessor();
                // The callback is passed as an argument here, whereas FindDataTable sets it as a
                // property on the processor.
                DataTable b= pdfProcessor.SearchData(CallBack, DTReport, Fields, keyFieldName, isRow, file);
                
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "UPDATEDATA",TableValue=b});
                PDFSearchResults = pdfProcessor.PDFSearchResults;
               
                DataTable matches = new DataTable();
                if (PDFSearchResults != null && PDFSearchResults.Count > 0)
                {
                    // Distinct Ids of results that are not valid; for example, invalid Ids 3, 3
                    // and 7 produce the filter "No in (3,7)".
                    List<int> indeciesOfNotGood = PDFSearchResults.Where(w => !w.ItIsValid).Select(x => x.Id).Distinct().ToList();
                    if (indeciesOfNotGood != null && indeciesOfNotGood.Count > 0)
                    {
                        // CopyToDataTable copies the selected rows into a new table; when there
                        // are no invalid Ids, matches stays an empty DataTable.
                        matches = (from myRow in DTReport.Select("No in (" + string.Join(",", indeciesOfNotGood) + ")")
                                   select myRow).CopyToDataTable();
                    }
                }
                string Message = string.Format("Proceso finalizado.{0}{1} movimientos no encontradas",
                    System.Environment.NewLine, PDFSearchResults.FindAll(x => !x.ItIsValid).Count);
                // Listeners receive the unmatched rows in TableValue together with a fixed success
                // message.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "FINISHEDSEARCH", TableValue = matches, MssgGral = "Proceso Finalizado Correctamente" });
            }
            catch (System.Exception ex) { CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "ERROR", MssgError = "Search: " + ex.Message }); }
        }

        /// <summary>
        /// Unlike Search, this searches the given table instead of DTReport and sends no UPDATEDATA
        /// event before finishing.
        /// </summary>
        public void FindDataTable(string PathFile, DataTable dt)
        {
           
            try
            {
                CLS_PDFProcessor pdfProcessor = new CLS_PDFProcessor { CallBack = CallBack };
                pdfProcessor.FindDataTable(dt ,Fields, keyFieldName, isRow, PathFile);
                PDFSearchResults = pdfProcessor.PDFSearchResults;
                DataTable matches = new DataTable();
                string textoMensaje = "Busqueda finalizada";
                if (PDFSearchResults != null && PDFSearchResults.Count > 0)
                {
                    List<int> indeciesOfNotGood = PDFSearchResults.Where(w => !w.ItIsValid).Select(x => x.Id).Distinct().ToList();
                    if (indeciesOfNotGood != null && indeciesOfNotGood.Count > 0)
                    {
                        // The general message is cleared once any result is not valid, so
                        // "Busqueda finalizada" is sent only when every result is valid or there
                        // are none.
                        textoMensaje = "";
                        matches = (from myRow in dt.Select("No in (" + string.Join(",", indeciesOfNotGood) + ")")
                                   select myRow).CopyToDataTable();
                    }
                }
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "FINISHEDSEARCH", TableValue = matches, MssgGral = textoMensaje });
            }
            catch (System.Exception ex) { CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "ERROR", MssgError = "FindDataTable: " + ex.Message }); }
        }

        public void MarkPDF(string PathFile,string newPDFFileName, List<CLS_MarkingConfiguration_Info> ListMarkingConfigurationInfo)
        {
            
            try
            {
                
                // Without results from an earlier search, or with no valid result among them, the
                // method returns without creating a processor or firing any event.
                if (PDFSearchResults != null && PDFSearchResults.Count > 0)
                {
                    List<int> indeciesOfGood = PDFSearchResults.Where(w => w.ItIsValid).Select(x => x.Id).Distinct().ToList();
                    if (indeciesOfGood != null && indeciesOfGood.Count > 0)
                    {

                        // The processor receives the full result list, including entries that are
                        // not valid, and not just the valid Ids counted above.
                        CLS_PDFProcessor pdfProcessor = new CLS_PDFProcessor { PDFSearchResults = PDFSearchResults };
                        pdfProcessor.MarkPDF(CallBack, ListMarkingConfigurationInfo, PathFile,newPDFFileName);
                    }
                }
            }
            catch (System.Exception ex) { CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "ERROR", MssgError = "MarkPDF: " + ex.Message }); }
        }


        #endregion

        #endregion

    }
}
