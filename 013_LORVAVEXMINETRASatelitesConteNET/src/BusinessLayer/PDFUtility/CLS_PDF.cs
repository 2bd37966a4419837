/*
 * Adds numbering and tracking columns to a report table, then hands that table to CLS_PDFProcessor
 * to search a PDF file and later to mark the PDF, reporting each outcome through CallBack events
 * instead of return values. Callers set DTReport, Fields, keyFieldName, isRow and CallBack first.
 * Search or FindDataTable fills PDFSearchResults, and MarkPDF reads it, so marking does nothing
 * until a search has run. Results are linked back to rows through the "No" column, so the tables
 * searched must first pass through ConvertData.
 */
using System;
using System.Collections.Generic;
using System.Data;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.PDFUtility;
using static LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.PDFUtility.CLS_PDFUtility;
using LORVAVEX.PROCNASA.BackgroundTask;
using System.Linq;
using System.Collections.Concurrent;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.PDFUtility
{
    public class CLS_PDF
    {
        /// <summary>
        /// Source table for Search, and the table filtered by "No" to list unmatched rows, so it
        /// needs the columns ConvertData adds.
        /// </summary>
        public DataTable DTReport { get; set; }
        public CLS_BackgroundCallBack CallBack { get; set; }
        public List<Field> Fields { get; set; }
        /// <summary>
        /// Passed unchanged to the processor's search methods together with isRow and Fields.
        /// </summary>
        public string keyFieldName { get; set; }
        public bool isRow { get; set; }

        public CLS_PDF()
        {
        }

        /// <summary>
        /// Transforma el conjunto de datos aumentando columnas respecto a las necesidades de la presente clase
        /// </summary>
        /// <param name="ds">Conjunto de datos a transformar</param>
        /// <returns></returns>
        public DataSet ConvertData(DataSet ds)
        {
            try
            {
                //1. Adicionando columna "No"                
                var dataColumnCollection = ds.Tables[0].Columns;
                // Numbers rows 1, 2, 3… and must be unique, because search results identify a row
                // by this value. If the table already has a "No" column, Add throws and the catch
                // rethrows it.
                DataColumn dataColumn = new DataColumn();
                dataColumn.ColumnName = "No";
                dataColumn.AutoIncrement = true;
                dataColumn.AutoIncrementSeed = 1;
                dataColumn.AutoIncrementStep = 1;
                dataColumn.DataType = typeof(int);
                dataColumn.Unique = true;
                dataColumnCollection.Add(dataColumn);
                //ponemos La columna al principio
                ds.Tables[0].Columns["No"].SetOrdinal(0);
                //2. Adicionando la columna "Marca"
                if (ds.Tables[0].Columns.IndexOf("Marca") <= 0) ds.Tables[0].Columns.Add("Marca", System.Type.GetType("System.String"));
                //3. Adicionando campos de gestión                
                var dataColumnCollectionTemp = ds.Tables[0].Columns;
                // Encontrado and Modificado start as false for every row, including rows loaded
                // later.
                dataColumn = new DataColumn();
                dataColumn.ColumnName = "Encontrado";
                dataColumn.DataType = typeof(bool);
                dataColumn.DefaultValue = false;
                dataColumnCollectionTemp.Add(dataColumn);
                var dataColumnCollectionTemp2 = ds.Tables[0].Columns;
                dataColumn = new DataColumn();
                dataColumn.ColumnName = "Modificado";
                dataColumn.DataType = typeof(bool);
                dataColumn.DefaultValue = false;
                dataColumnCollectionTemp2.Add(dataColumn);
                // These three columns have no default, so they stay DBNull until the processor
                // writes them.
                ds.Tables[0].Columns.Add("OrdenDeBusqueda", typeof(int));
                ds.Tables[0].Columns.Add("Pagina", typeof(int));
                ds.Tables[0].Columns.Add("MarcaEnPDF", typeof(string));
                return ds;
            }
            catch (Exception ex)
            {
                // Only the message is kept, prefixed with the method name so the caller can tell
                // which step failed; the original exception is not attached.
                throw new Exception($"ConvertData: {ex.Message}");
            }
        }

        /// <summary>
        /// Transforma el conjunto de datos aumentando columnas respecto a las necesidades de la presente clase
        /// </summary>
        /// <param name="dt">Conjunto de datos a transformar</param>
        /// <returns></returns>
        public DataTable ConvertData(DataTable dt)
        {
            try
            {
                //1. Cargando la data en un DataReader para optimizar el proceso
                DataTableReader dataTableReader = dt.CreateDataReader();
                //2. Creando clonador y cargando con la data del lector
                DataTable dataTable = dt.Clone();
                //3. Modificando el Data
                //3.1 Adicionando columna "No"
                var dataColumnCollection = dataTable.Columns;
                DataColumn dataColumn = new DataColumn();
                dataColumn.ColumnName = "No";
                dataColumn.AutoIncrement = true;
                dataColumn.AutoIncrementSeed = 1;
                dataColumn.AutoIncrementStep = 1;
                dataColumn.DataType = typeof(int);
                dataColumn.Unique = true;
                dataColumnCollection.Add(dataColumn);
                //ponemos La columna al principio
                dataTable.Columns["No"].SetOrdinal(0);
                //3.2 Adicionando "Marca"
                if (dataTable.Columns.IndexOf("Marca") <= 0) dataTable.Columns.Add("Marca", Type.GetType("System.String"));
                //3.3 Adicionando campos de gestión                
                var dataColumnCollectionTemp = dataTable.Columns;
                dataColumn = new DataColumn();
                dataColumn.ColumnName = "Encontrado";
                dataColumn.DataType = typeof(bool);
                dataColumn.DefaultValue = false;
                dataColumnCollectionTemp.Add(dataColumn);
                var dataColumnCollectionTemp2 = dataTable.Columns;
                dataColumn = new DataColumn();
                dataColumn.ColumnName = "Modificado";
                dataColumn.DataType = typeof(bool);
                dataColumn.DefaultValue = false;
                dataColumnCollectionTemp2.Add(dataColumn);
                dataTable.Columns.Add("OrdenDeBusqueda", typeof(int));
                dataTable.Columns.Add("Pagina", typeof(int));
                dataTable.Columns.Add("MarcaEnPDF", typeof(string));
                //4. Cargando data en el dataTable adicionando la data
                dataTable.Load(dataTableReader);
                return dataTable;
            }
            catch (Exception ex)
            {
                throw new Exception($"ConvertData: {ex.Message}");
            }
        }

        /// <summary>
        /// Searches DTReport in the given file. It first sends the updated table (UPDATEDATA), then
        /// the rows that were not found (FINISHEDSEARCH).
        /// </summary>
        public void Search(string file)
        {
            try
            {
                CLS_PDFProcessor pdfProcessor = new CLS_PDFProcessor();
                // The callback goes in as an argument here, whereas FindDataTable sets it as a
                // property on the processor.
                DataTable dt = pdfProcessor.SearchData(CallBack, DTReport, Fields, keyFieldName, isRow, file);
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "UPDATEDATA", TableValue = dt });
                PDFSearchResults = pdfProcessor.PDFSearchResults;
                //Extraer solo los que no se han econtrado
                DataTable dtSearched = new DataTable();
                if (PDFSearchResults != null && PDFSearchResults.Count > 0)
                {
                    // Results whose ItIsValid is false count as not found. Distinct keeps each row
                    // number once, so ids 3, 7 and 7 give the filter "No in (3,7)".
                    var ids = PDFSearchResults.Where(w => !w.ItIsValid).Select(x => x.Id).Distinct().ToList();
                    if (ids != null && ids.Count > 0)
                        dtSearched = DTReport.Select($"No in ({string.Join(",", ids)})").CopyToDataTable();
                }
                string response = $"Proceso finalizado." + Environment.NewLine + $"{PDFSearchResults.FindAll(x => !x.ItIsValid).Count()} movimientos no encontradas";
                // The general message is fixed. dtSearched stays an empty table when every result
                // was valid.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "FINISHEDSEARCH", TableValue = dtSearched, MssgGral = "Proceso Finalizado Correctamente" });
            }
            catch (Exception ex)
            {
                // Failures are reported as an ERROR event with the method name, not thrown to the
                // caller.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "ERROR", MssgError = $"Search: {ex.Message}" });
            }
        }

        /// <summary>
        /// Works like Search, but on the table passed in rather than DTReport. It sends no
        /// UPDATEDATA event.
        /// </summary>
        public void FindDataTable(string PathFile, DataTable dt)
        {
            try
            {
                CLS_PDFProcessor pdfProcessor = new CLS_PDFProcessor() { CallBack = CallBack };
                pdfProcessor.FindDataTable(dt, Fields, keyFieldName, isRow, PathFile);
                PDFSearchResults = pdfProcessor.PDFSearchResults;
                //Extraer solo los que no se han econtrado
                DataTable dtSearched = new DataTable();
                string responseFind = $"Busqueda finalizada";
                if (PDFSearchResults != null && PDFSearchResults.Count > 0)
                {
                    var ids = PDFSearchResults.Where(w => !w.ItIsValid).Select(x => x.Id).Distinct().ToList();
                    if (ids != null && ids.Count > 0)
                    {
                        // The message "Busqueda finalizada" is sent only when every row was found.
                        // It is cleared when there are unmatched rows to return.
                        responseFind = "";
                        // Row numbers are matched against dt here, so dt must carry the "No"
                        // values the processor stored in the results.
                        dtSearched = dt.Select($"No in ({string.Join(",", ids)})").CopyToDataTable();
                    }
                }
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "FINISHEDSEARCH", TableValue = dtSearched, MssgGral = responseFind });
            }
            catch (Exception ex)
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "ERROR", MssgError = $"FindDataTable: {ex.Message}" });
            }
        }

        /// <summary>
        /// Writes a marked copy of the PDF to newPDFFileName, based on the results of the last
        /// search.
        /// </summary>
        public void MarkPDF(string PathFile, string newPDFFileName, List<CLS_MarkingConfiguration_Info> ListMarkingConfigurationInfo)
        {
            try
            {
                if (PDFSearchResults != null && PDFSearchResults.Count > 0)
                {
                    // Marking runs only if at least one result is valid. Otherwise the method
                    // returns without firing any event.
                    var ids = PDFSearchResults.Where(w => w.ItIsValid).Select(x => x.Id).Distinct().ToList();
                    if (ids != null && ids.Count > 0)
                    {
                        CLS_PDFProcessor pdfProcessor = new CLS_PDFProcessor();
                        // The whole list is handed over, invalid results included. Choosing what
                        // to mark is left to the processor and the marking configuration.
                        pdfProcessor.PDFSearchResults = PDFSearchResults;
                        pdfProcessor.MarkPDF(CallBack, ListMarkingConfigurationInfo, PathFile, newPDFFileName);
                    }
                }
            }
            catch (Exception ex)
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo() { StepCustom = "ERROR", MssgError = $"MarkPDF: {ex.Message}" });
            }
        }

        /// <summary>
        /// Each call to Search or FindDataTable replaces this list, and MarkPDF reads it. It stays
        /// null until one of them succeeds.
        /// </summary>
        public List<CLS_PDFSearchResult_Info> PDFSearchResults;
    }
}
