/*
 * Wraps a PDF search processor so that report tables can be prepared with tracking columns,
 * searched against a PDF, and the found items marked into a new PDF, with progress and outcomes
 * sent through CallBack events. Search or FindDataTable stores the processor's per-item results in
 * PDFSearchResults, and MarkPDF reuses them, so MarkPDF does nothing until a search has left at
 * least one valid result. Fields, keyFieldName, isRow and CallBack are read by these calls and are
 * set by the caller beforehand. The search and mark methods report failures as an "ERROR" event
 * instead of throwing, while both ConvertData overloads rethrow with a prefixed message.
 */
using System;
using System.Collections.Generic;
using LORVAVEX.PROCNASA.BackgroundTask;
using System.Data;
using System.Linq;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.PDFUtility;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.PDFUtility
{
    #region Fields Variables Region

    public class CLS_PDF
    {

        #region Fields Variables Data
        /// <summary>
        /// Each entry carries an Id that is matched against the "No" column and an ItIsValid flag;
        /// it is replaced on every Search or FindDataTable call.
        /// </summary>
        public List<CLS_PDFSearchResult_Info> PDFSearchResults;
        #endregion

        #region Properties
        public DataTable DTReport { get; set; }
        public CLS_BackgroundCallBack CallBack { get; set; }
        public List<CLS_PDFUtility.Field> Fields { get; set; }
        public string keyFieldName { get; set; }
        public bool isRow { get; set; }

        #endregion

        #region Contructor
        public CLS_PDF()
        {

        }
        #endregion

        /// <summary>
        /// Changes the first table of the given DataSet in place and returns that same DataSet; a
        /// second call on the same set throws, because a column named "No" already exists, and the
        /// error comes back as "ConvertData: ..." with the message.
        /// </summary>
        public DataSet ConvertData(DataSet ds)
        {
            try
            {

                ds.Tables[0].Columns.Add(new DataColumn
                {
                    ColumnName = "No",
                    AutoIncrement = true,
                    AutoIncrementSeed = 1,
                    AutoIncrementStep = 1,
                    DataType = typeof(System.Int32),
                    Unique = true
                });//indice
                // Puts the row number first so it shows as the leading column.
                ds.Tables[0].Columns["No"].SetOrdinal(0);
                // Only "Marca" is optional; every other tracking column is added without a check.
                if (ds.Tables[0].Columns.IndexOf("Marca") <0)
                {
                    ds.Tables[0].Columns.Add("Marca",typeof(System.String));

                }
                ds.Tables[0].Columns.Add(new DataColumn() { 
                    ColumnName= "Encontrado", 
                    DataType= typeof(System.Boolean), 
                    DefaultValue= false
            });
                ds.Tables[0].Columns.Add(new DataColumn()
                {
                    ColumnName = "Modificado",
                    DataType = typeof(System.Boolean),
                    DefaultValue = false
                });
                 

                ds.Tables[0].Columns.Add("OrdenDeBusqueda", typeof(System.Int32));
                ds.Tables[0].Columns.Add("Pagina", typeof(System.Int32));
                ds.Tables[0].Columns.Add("MarcaEnPDF", typeof(System.String));


                return ds;
            }
            catch (Exception ex) { throw new Exception("ConvertData: " +  ex.Message); }
        }
        /// <summary>
        /// Leaves the input table untouched and returns a new table with the tracking columns; for
        /// three source rows, the loaded rows get No values 1, 2 and 3.
        /// </summary>
        public DataTable ConvertData(DataTable dt)
        {
            try
            {
                // The reader is opened on the original table because the clone has the schema but
                // no rows.
                DataTableReader dtreader = dt.CreateDataReader();
                DataTable dtaux = dt.Clone();
                dtaux.Columns.Add(new DataColumn
                {
                    ColumnName = "No",
                    AutoIncrement = true,
                    AutoIncrementSeed = 1,
                    AutoIncrementStep = 1,
                    DataType = typeof(System.Int32),
                    Unique = true
                });//indice
                dtaux.Columns["No"].SetOrdinal(0);
                if (dtaux.Columns.IndexOf("Marca") < 0)
                {
                    dtaux.Columns.Add("Marca", typeof(System.String));

                }
                dtaux.Columns.Add(new DataColumn()
                {
                    ColumnName = "Encontrado",
                    DataType = typeof(System.Boolean),
                    DefaultValue = false
                });
                dtaux.Columns.Add(new DataColumn()
                {
                    ColumnName = "Modificado",
                    DataType = typeof(System.Boolean),
                    DefaultValue = false
                });

                dtaux.Columns.Add("OrdenDeBusqueda", typeof(System.Int32));
                dtaux.Columns.Add("Pagina", typeof(System.Int32));
                dtaux.Columns.Add("MarcaEnPDF", typeof(System.String));
                // Load matches columns by name, so "No" is numbered automatically and Encontrado
                // and Modificado take false for every loaded row.
                dtaux.Load(dtreader);

                return dtaux;
            }
            catch (Exception ex) { throw new Exception("ConvertData: " +  ex.Message); }
        }

         
        #region Main Functions
        /// <summary>
        /// Sends the table returned by the processor as "UPDATEDATA", then sends the rows for items
        /// that were not found as "FINISHEDSEARCH".
        /// </summary>
        public void Search(string file)
        {
            try
            {
                CLS_PDFProcessor processor = new CLS_PDFProcessor();
                DataTable dt = processor.SearchData(CallBack, DTReport, Fields, keyFieldName, isRow, file);
                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "UPDATEDATA",
                    TableValue = dt
                });
                this.PDFSearchResults = processor.PDFSearchResults;
                DataTable dtNotFind = new DataTable();
                if (this.PDFSearchResults != null && this.PDFSearchResults.Count > 0)
                {

                    
                    // Distinct keeps an item that has several invalid results from being listed
                    // twice in the filter.
                    List<int> lstItemsNotFind = (from x in this.PDFSearchResults
                                                 where !x.ItIsValid
                                                 select x.Id).Distinct().ToList();
                    if (lstItemsNotFind != null && lstItemsNotFind.Count > 0)
                    {
                        // Builds a filter such as "No in (3,7)", so DTReport must hold the "No"
                        // column that ConvertData adds.
                        dtNotFind = DTReport.Select("No in (" + String.Join(",", lstItemsNotFind) + ")").CopyToDataTable();
                    }
                }


                string MsgFinish = String.Format("Proceso finalizado.{0}{1} movimientos no encontradas", Environment.NewLine, this.PDFSearchResults == null ? 0 : this.PDFSearchResults.FindAll(x => !x.ItIsValid).Count);

                // When every item was found, TableValue is an empty DataTable with no columns.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "FINISHEDSEARCH",
                    TableValue = dtNotFind,
                    MssgGral = "Proceso Finalizado Correctamente"
                });

            }
            catch (Exception ex)
            {

                // The exception is not rethrown; callers learn of the failure only through this
                // event.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "ERROR",
                    MssgError = "Search: " + ex.Message

                });
            }

        }

        /// <summary>
        /// Works like Search, but on the table passed in; the processor gets CallBack as a property
        /// and returns nothing, so its results are read from PDFSearchResults afterwards.
        /// </summary>
        public void FindDataTable(string PathFile, DataTable dt)
        {
            try
            {

                CLS_PDFProcessor processor = new CLS_PDFProcessor()
                {
                    CallBack = CallBack
                };
                processor.FindDataTable(dt, Fields, keyFieldName, isRow, PathFile);
                this.PDFSearchResults = processor.PDFSearchResults;
                DataTable dtNotFind = new DataTable();
                // Stays "Busqueda finalizada" only when no item is missing; otherwise it is
                // cleared to an empty string.
                string MsgFinish = "Busqueda finalizada";
                if (this.PDFSearchResults != null && this.PDFSearchResults.Count > 0)
                {


                    List<int> lstItemsNotFind = (from x in this.PDFSearchResults
                                                 where !x.ItIsValid
                                                 select x.Id).Distinct().ToList();
                    if (lstItemsNotFind != null && lstItemsNotFind.Count > 0)
                    {

                        MsgFinish = "";
                        // Selects from the table passed in, not from DTReport, so that table needs
                        // the "No" column.
                        dtNotFind = dt.Select("No in (" + String.Join(",", lstItemsNotFind) + ")").CopyToDataTable();
                    }
                }
                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "FINISHEDSEARCH",
                    TableValue = dtNotFind,
                    MssgGral = MsgFinish

                });


            }
            catch (Exception ex)
            {

                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "ERROR",
                    MssgError = "FindDataTable: " + ex.Message

                });
            }
        }

        /// <summary>
        /// Marks the PDF only when the last search has at least one valid result; otherwise it
        /// returns without firing any event.
        /// </summary>
        public void MarkPDF(string PathFile, string newPDFFileName, List<CLS_MarkingConfiguration_Info> ListMarkingConfigurationInfo)
        {
            try {

                if (this.PDFSearchResults != null && this.PDFSearchResults.Count > 0)
                {
                    // Despite the variable name, this collects the Ids of valid results; the list
                    // only decides whether marking happens.
                    List<int> lstItemsNotFind = (from x in this.PDFSearchResults
                                                 where x.ItIsValid
                                                 select x.Id).Distinct().ToList();
                    if (lstItemsNotFind != null && lstItemsNotFind.Count > 0)
                    {
                        // The processor receives the full result list, invalid entries included,
                        // not only the Ids collected above.
                        CLS_PDFProcessor processor = new CLS_PDFProcessor()
                        {
                            
                            PDFSearchResults = this.PDFSearchResults
                        };

                        processor.MarkPDF(CallBack, ListMarkingConfigurationInfo, PathFile, newPDFFileName);
                    }
                    
                   
                }
            }
            catch (Exception ex) {

                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "ERROR",
                    MssgError = "MarkPDF: " + ex.Message

                });
            }
        }


        #endregion

    }

    #endregion
}
