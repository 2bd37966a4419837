/*
 * Finds the values of lookup-table rows inside a PDF with the DevExpress PDF document processor,
 * then draws marks, highlights or lines at the places found. SearchData or FindDataTable runs
 * first. Each row's fields are formatted, then looked up in a per-file cache of earlier hits or
 * searched in the document. The hits are narrowed to those sharing a text line and passing a
 * text-length check, then stored in PDFSearchResults with the row's No as Id. The MarkPDF
 * overloads read PDFSearchResults afterwards, so a search must first fill it for the same file.
 * Search coordinates are PDF points measured from the page bottom, and the drawing code flips them
 * against the crop box height.
 */
using DevExpress.Pdf;
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer.PDFUtility;
using LORVAVEX.PROCNASA.BackgroundTask;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer.PDFUtility
{
    /// <summary>
    /// Keeps the search results between the search step and the marking step, so one instance
    /// serves a search and the MarkPDF call that follows it.
    /// </summary>
    public class CLS_PDFProcessor
    {
        #region Propiedades

        /// <summary>
        /// Progress sink used by FindDataTable; SearchData and both MarkPDF overloads take their
        /// own callback argument instead, so this must be assigned before FindDataTable is called.
        /// </summary>
        public CLS_BackgroundCallBack CallBack { get; set; }

        /// <summary>
        /// Hits of the current search, each tagged with its lookup row's No value; ItIsValid is
        /// false when a row matched at more than one place. Each search call replaces the list, and
        /// both MarkPDF overloads read it.
        /// </summary>
        public List<CLS_PDFSearchResult_Info> PDFSearchResults;

        /// <summary>
        /// Receives the output path of the table-driven MarkPDF when the saved file exists; the
        /// caller has to assign the list, because the constructor leaves it null.
        /// </summary>
        public List<string> ListFiles { get; set; }

        /// <summary>
        /// Result table created by the constructor and returned by SearchData.
        /// </summary>
        private DataTable _dtSearches;

        public DataTable dtSearches
        {
            get { return _dtSearches; }
            set { _dtSearches = value; }
        }

        #endregion


        #region Contructores

        /// <summary>
        /// Builds the empty result table; a failure is rethrown as a plain Exception whose message
        /// starts with the class name.
        /// </summary>
        public CLS_PDFProcessor()
        {
            try
            {
                CreateResultTable();
            }
            catch (Exception ex)
            {
                throw new Exception("CLS_PDFProcessor: " + ex.Message);
            }
        }

        #endregion


        #region Metodos
        /// <summary>
        /// Sets up the schema: Id and Page as Int32, and Top, Left, Width and Height as Single,
        /// matching the fields of a search hit.
        /// </summary>
        private void CreateResultTable()
        {
            try
            {
                _dtSearches = new DataTable();
                _dtSearches.Columns.Add("Id", typeof(System.Int32));
                _dtSearches.Columns.Add("Page", typeof(System.Int32));
                _dtSearches.Columns.Add("Top", typeof(System.Single));
                _dtSearches.Columns.Add("Left", typeof(System.Single));
                _dtSearches.Columns.Add("Width", typeof(System.Single));
                _dtSearches.Columns.Add("Height", typeof(System.Single));
            }
            catch (Exception ex)
            {
                throw new Exception("CreateResultTable: " + ex.Message);
            }

        }

        /// <summary>
        /// Maps a month number from 1 to 12 onto its upper-case Spanish name by array index, so 3
        /// gives MARZO; any other number raises an index error that is rethrown with the method
        /// name.
        /// </summary>
        private String GetMonthName(int NumMonth)
        {
            try
            {
                string[] Months = new string[] { "ENERO", "FEBRERO", "MARZO", "ABRIL", "MAYO", "JUNIO", "JULIO", "AGOSTO", "SEPTIEMBRE", "OCTUBRE", "NOVIEMBRE", "DICIEMBRE" };
                return Months[NumMonth - 1];
            }
            catch (Exception ex)
            {
                throw new Exception("GetMonthName: " + ex.Message);
            }
        }

        /// <summary>
        /// Searches every lookup row in the PDF, with the narrowing steps written inline, and fills
        /// PDFSearchResults. The lookup table needs a column for each field name and a No column
        /// whose value becomes the Id of that row's hits.
        /// </summary>
        public DataTable SearchData(CLS_BackgroundCallBack CallBack, DataTable LookUpTable, List<CLS_PDFUtility.Field> Fields, string keyFieldName, bool isRow, string filePath)
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = "Obteniendo información" });
                // File name without its extension, used as the key under which the hit cache is
                // loaded and saved; every occurrence of .pdf or .PDF in the name is removed, so
                // report.pdf becomes report.
                string file = new FileInfo(filePath).Name.Replace(".pdf", "").Replace(".PDF", "");

                using (var documentProcessor = new PdfDocumentProcessor())
                {
                    PdfTextSearchParameters searchParameters = new PdfTextSearchParameters();
                    searchParameters.CaseSensitive = false;
                    searchParameters.WholeWords = true;
                    documentProcessor.LoadDocument(filePath);
                    // Row counter used only for the progress text.
                    int i = 0;

                    PDFSearchResults = new List<CLS_PDFSearchResult_Info>();

                    // Cache of earlier hits for this file: a value found there is not searched in
                    // the document again, and new hits are appended so a later run can reuse them.
                    ResultsInfo resultsInfo = ResultsInfo.LoadConfig(file);

                    // Rows are handled one at a time, and an exception in any row ends the whole
                    // search because the inner catch rethrows it.
                    foreach (DataRow dr in LookUpTable.Rows)
                    {
                        try
                        {
                            // Progress reads as "Buscando n de total", with n starting at 1.
                            CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = string.Format("Buscando {0} de {1}", (i + 1).ToString(), LookUpTable.Rows.Count.ToString()) });

                            List<CLS_PDFUtility.Result> data = new List<CLS_PDFUtility.Result>();

                            foreach (CLS_PDFUtility.Field field in Fields)
                            {
                                // Turns the row's raw value into the text expected in the PDF
                                // using the field's format and type; this string is both the cache
                                // key and the search text.
                                string word = CLS_PDFUtility.GetFormat(Convert.ToString(dr[field.Name]), field.Format, field.Type);

                                // Cached hits match only on exact Value equality, so a value
                                // formatted differently is searched in the document afresh.
                                List<CLS_PDFSearchResult_Info> results = resultsInfo.Results.FindAll(x => x.Value == Convert.ToString(word));
                                if (results == null || results.Count <= 0)
                                {
                                    // Finds every occurrence of the word; each hit is stamped with
                                    // the field name and copied into the cache with Id 0 and
                                    // ItIsValid true, since the cache records positions only.
                                    List<CLS_PDFUtility.Result> resultsDocument = SearchText(documentProcessor, word);

                                    foreach (CLS_PDFUtility.Result result in resultsDocument)
                                    {
                                        result.FieldName = field.Name;
                                        resultsInfo.Results.Add(new CLS_PDFSearchResult_Info() { Id = 0, Page = result.Page, Value = result.Value, Top = result.Top, Left = result.Left, Width = result.Width, Height = result.Height, ItIsValid = true });
                                    }

                                    data.AddRange(resultsDocument);
                                }
                                else
                                {
                                    // Cached hits are rebuilt as search results that take their
                                    // field name from the current field.
                                    foreach (CLS_PDFSearchResult_Info result in results)
                                    {
                                        data.Add(new CLS_PDFUtility.Result
                                        {
                                            Page = result.Page,
                                            Top = result.Top,
                                            Left = result.Left,
                                            Width = result.Width,
                                            Height = result.Height,
                                            FieldName = field.Name,
                                            Value = result.Value
                                        });
                                    }
                                }
                            }

                            // Positions are keyed by exact Top and Page. With one field every
                            // position is kept; with several, only positions shared by two or more
                            // hits survive, meaning at least two of the row's values sit on the
                            // same line. Example: a name found at page 1 top 700 and page 2 top
                            // 400, plus an amount found only at page 1 top 700, leave just page 1
                            // top 700.
                            var groupDocuments = data.GroupBy(x => new { x.Top, x.Page }).Select(g => g.Key).ToList();
                            if (Fields.Count > 1)
                            {
                                groupDocuments = data.GroupBy(x => new { x.Top, x.Page }).Where(g => g.Count() > 1).Select(g => g.Key).ToList();
                            }

                            List<CLS_PDFUtility.Result> results1 = new List<CLS_PDFUtility.Result>();

                            // When no position survives, the row adds nothing to PDFSearchResults.
                            if (groupDocuments != null && groupDocuments.Count > 0)
                            {
                                foreach (var item in groupDocuments)
                                {
                                    // Gathers every hit at each kept position, so data now holds
                                    // only hits on shared lines.
                                    results1.AddRange(data.Select(x => x).Where(g => g.Top == item.Top && g.Page == item.Page).ToList());
                                }

                                data = results1;

                                // An empty key field or the literal "Solo Fila" means the whole
                                // line identifies the row; any other key keeps only the hits of
                                // that named field.
                                if (string.IsNullOrWhiteSpace(keyFieldName) || keyFieldName == "Solo Fila")
                                {
                                    // A single hit is accepted without the text check below.
                                    if (data.Count > 1)
                                    {
                                        List<CLS_PDFUtility.Result> validsItems = new List<CLS_PDFUtility.Result>();

                                        foreach (var result in data)
                                        {
                                            // Both positions lie at Top minus Height, the bottom
                                            // edge of the hit, and reach 2 points past each side,
                                            // so GetText returns the hit plus any characters
                                            // touching it. Equal lengths mean the hit stands
                                            // alone: for value 123 inside text 1234 the lengths
                                            // are 4 and 3, and the hit is dropped.
                                            PdfDocumentPosition startPosition = new PdfDocumentPosition(result.Page, new PdfPoint(result.Left - 2, result.Top - result.Height));
                                            PdfDocumentPosition endPosition = new PdfDocumentPosition(result.Page, new PdfPoint(result.Left + result.Width + 2, result.Top - result.Height));

                                            if (documentProcessor.GetText(startPosition, endPosition).Replace("\n", "").Replace("\r", "").Length == result.Value.Length)
                                            {
                                                validsItems.Add(result);
                                            }
                                        }

                                        // When any hit passes, data is rebuilt from positions
                                        // holding at least two passing hits, taking the first hit
                                        // of each so a line is marked once. When none pass, data
                                        // keeps the unchecked hits.
                                        if (validsItems != null && validsItems.Count > 0)
                                        {
                                            var validGroup = validsItems.GroupBy(x => new { x.Top, x.Page }).Where(g => g.Count() > 1).Select(g => g.Key).ToList();

                                            data = new List<CLS_PDFUtility.Result>();
                                            foreach (var validItem in validGroup)
                                            {
                                                List<CLS_PDFUtility.Result> validResult = validsItems.FindAll(x => x.Page == validItem.Page && x.Top == validItem.Top);
                                                data.Add(validResult[0]);
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    // Only hits of the key field remain, so the mark lands on that
                                    // field's position.
                                    data = data.FindAll(x => x.FieldName == keyFieldName);

                                    List<CLS_PDFUtility.Result> validResult = new List<CLS_PDFUtility.Result>();

                                    foreach (var result in data)
                                    {
                                        PdfDocumentPosition startPosition = new PdfDocumentPosition(result.Page, new PdfPoint(result.Left - 2, result.Top - result.Height));
                                        PdfDocumentPosition endPosition = new PdfDocumentPosition(result.Page, new PdfPoint(result.Left + result.Width + 2, result.Top - result.Height));

                                        // This check drops line breaks, hyphens, commas and
                                        // periods from the extracted text and commas and periods
                                        // from the value. For example, 1,250.00 against extracted
                                        // -1,250.00 gives 6 and 6 and passes. Every hit is checked
                                        // here, even a single one.
                                        if (documentProcessor.GetText(startPosition, endPosition).Replace("\n", "").Replace("\r", "").Replace("-", "").Replace(",", "").Replace(".", "").Length == result.Value.Replace(",", "").Replace(".", "").Length)
                                        {
                                            validResult.Add(result);
                                        }
                                    }

                                    data = validResult;
                                }


                                // A row that ends with more than one hit has all of them stored
                                // with ItIsValid false, marking it as ambiguous; a lone hit is
                                // stored as valid.
                                foreach (var result in data)
                                {
                                    PDFSearchResults.Add(new CLS_PDFSearchResult_Info() { Id = Convert.ToInt32(dr["No"]), Page = result.Page, Top = result.Top, Left = result.Left, Height = result.Height, Width = result.Width, ItIsValid = data.Count <= 1 });
                                }
                            }

                            i++;
                        }
                        catch (Exception e)
                        {
                            // The message is printed and rethrown, and the outer catch then adds
                            // the SearchData prefix.
                            Console.WriteLine(e.Message);
                            throw new Exception(e.Message);
                        }
                    }
                    PDFSearchResults.OrderBy(x => new { x.Page, x.Top });
                    // Saves the cache, now including the hits found by this run, under the same
                    // file key.
                    ResultsInfo.SaveConfig(resultsInfo, file);
                }


                // Returns the table built by the constructor.
                return _dtSearches;
            }
            catch (System.Exception ex)
            {
                throw new System.Exception("SearchData: " + ex.Message);
            }
        }

        /// <summary>
        /// Calls FindText until its status is no longer Found, adding one result per Found call;
        /// the final call that ends the loop adds nothing.
        /// </summary>
        private List<CLS_PDFUtility.Result> SearchText(PdfDocumentProcessor documentProcessor, string text, string FieldName = "")
        {
            try
            {
                List<CLS_PDFUtility.Result> data = new List<CLS_PDFUtility.Result>();
                PdfTextSearchResults searchResults = null;
                do
                {
                    searchResults = documentProcessor.FindText(text);

                    if (searchResults.Status == PdfTextSearchStatus.Found)
                    {
                        // Only the first rectangle of a hit is kept, so a match split over two
                        // lines is recorded at its first part.
                        data.Add(new CLS_PDFUtility.Result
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
                return data;
            }
            catch (Exception ex)
            {
                throw new Exception("SearchText: " + ex.Message);
            }
        }

        /// <summary>
        /// Runs the same row search as SearchData, but with the narrowing done in ValidateSearches.
        /// Results go only to PDFSearchResults, the CallBack property must be set beforehand, and
        /// the hits are given a reading order when every row is unambiguous.
        /// </summary>
        public void FindDataTable(DataTable LookUpTable, List<CLS_PDFUtility.Field> Fields, string keyFieldName, bool isRow, string filePath)
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = "Obteniendo información" });
                string file = new FileInfo(filePath).Name.Replace(".pdf", "").Replace(".PDF", "");

                // The list is reset before the document is opened, so a failed load leaves an
                // empty list rather than the previous search.
                this.PDFSearchResults = new List<CLS_PDFSearchResult_Info>();
                using (var documentProcessor = new PdfDocumentProcessor())
                {
                    PdfTextSearchParameters searchParameters = new PdfTextSearchParameters();
                    searchParameters.CaseSensitive = false;
                    searchParameters.WholeWords = true;
                    documentProcessor.LoadDocument(filePath);
                    int i = 0;

                    ResultsInfo resultsInfo = ResultsInfo.LoadConfig(file);

                    foreach (DataRow dr in LookUpTable.Rows)
                    {
                        try
                        {
                            CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = string.Format("Buscando {0} de {1}", (i + 1).ToString(), LookUpTable.Rows.Count.ToString()) });

                            List<CLS_PDFUtility.Result> data = new List<CLS_PDFUtility.Result>();
                            foreach (CLS_PDFUtility.Field field in Fields)
                            {
                                string word = CLS_PDFUtility.GetFormat(Convert.ToString(dr[field.Name]), field.Format, field.Type);
                                // An exact Value match against the cache decides between reusing
                                // stored positions and a fresh document search.
                                List<CLS_PDFSearchResult_Info> results = resultsInfo.Results.FindAll(x => x.Value == Convert.ToString(word));
                                if (results != null && results.Count > 0)
                                {
                                    foreach (CLS_PDFSearchResult_Info result in results)
                                    {
                                        data.Add(new CLS_PDFUtility.Result
                                        {
                                            Page = result.Page,
                                            Top = result.Top,
                                            Left = result.Left,
                                            Width = result.Width,
                                            Height = result.Height,
                                            FieldName = field.Name,
                                            Value = result.Value
                                        });
                                    }
                                }
                                else
                                {
                                    // Newly found hits carry the field name and are added to
                                    // resultsInfo, so they are saved to the cache as in SearchData.
                                    List<CLS_PDFUtility.Result> resultsDocument = SearchText(documentProcessor, word, field.Name);
                                    foreach (CLS_PDFUtility.Result result in resultsDocument)
                                    {
                                        resultsInfo.Results.Add(new CLS_PDFSearchResult_Info() { Id = 0, Page = result.Page, Value = result.Value, Top = result.Top, Left = result.Left, Width = result.Width, Height = result.Height, ItIsValid = true });
                                    }
                                    data.AddRange(resultsDocument);
                                }
                            }

                            // Keeps only hits on shared lines and, when several remain, those that
                            // pass the text-length check; an empty list means the row was not
                            // located.
                            data = ValidateSearches(data, documentProcessor, Fields, keyFieldName);

                            if (data != null && data.Count > 0)
                            {
                                foreach (CLS_PDFUtility.Result result in data)
                                {
                                    // Hits of an ambiguous row, more than one after validation,
                                    // are all stored with ItIsValid false.
                                    PDFSearchResults.Add(new CLS_PDFSearchResult_Info() { Id = Convert.ToInt32(dr["No"]), Page = result.Page, Top = result.Top, Left = result.Left, Height = result.Height, Width = result.Width, ItIsValid = data.Count <= 1 });
                                }
                            }

                            i++;
                        }
                        catch (Exception e)
                        {
                            Console.WriteLine(e.Message);
                            throw new Exception(e.Message);
                        }
                    }

                    // Reading order is assigned only when every row resolved to at most one hit;
                    // one ambiguous row leaves every Order unset.
                    if (PDFSearchResults.FindAll(x => !x.ItIsValid).Count == 0)
                    {
                        SortResults();
                    }

                    // Persists the cache with any hits found in this run.
                    ResultsInfo.SaveConfig(resultsInfo, file);

                    // Closed explicitly before the using block disposes the processor.
                    documentProcessor.CloseDocument();
                }
            }
            catch (System.Exception ex)
            {
                // Errors here also carry the SearchData prefix.
                throw new System.Exception("SearchData: " + ex.Message);
            }
        }

        /// <summary>
        /// Narrows one row's hits in three steps. It groups by exact Top and Page and, with more
        /// than one field, keeps only positions holding two or more hits. It keeps only the key
        /// field's hits unless the key is empty or "Solo Fila". When more than one hit is left, it
        /// runs EvaluateSearches. With no surviving position it returns a new empty list rather
        /// than null.
        /// </summary>
        private List<CLS_PDFUtility.Result> ValidateSearches(List<CLS_PDFUtility.Result> results, PdfDocumentProcessor documentProcessor, List<CLS_PDFUtility.Field> Fields, string keyFieldName)
        {
            try
            {
                var groupDocuments = results.GroupBy(x => new { x.Top, x.Page }).Select(g => g.Key).ToList();
                if (Fields.Count > 1)
                {
                    groupDocuments = results.GroupBy(x => new { x.Top, x.Page }).Where(g => g.Count() > 1).Select(g => g.Key).ToList();
                }
                List<CLS_PDFUtility.Result> results1 = new List<CLS_PDFUtility.Result>();

                if (groupDocuments != null && groupDocuments.Count > 0)
                {
                    foreach (var item in groupDocuments)
                    {
                        results1.AddRange(results.Select(x => x).Where(g => g.Top == item.Top && g.Page == item.Page).ToList());
                    }


                    results = results1;

                    if (!string.IsNullOrWhiteSpace(keyFieldName) && keyFieldName != "Solo Fila")
                    {
                        results = results.FindAll(x => x.FieldName == keyFieldName);
                    }

                    // A lone hit is returned without the text-length check.
                    if (results.Count > 1)
                    {
                        // Row mode is passed as true for an empty key or "Solo Fila", and
                        // EvaluateSearches then reduces each line to one hit.
                        results = this.EvaluateSearches(documentProcessor, results, (string.IsNullOrWhiteSpace(keyFieldName) || keyFieldName == "Solo Fila"));
                    }

                    return results;
                }

                return new List<CLS_PDFUtility.Result>();
            }
            catch (Exception ex)
            {
                throw new Exception("ValidateSearches: " + ex.Message);
            }
        }

        /// <summary>
        /// Keeps the hits whose surrounding text has the same length as the value. In row mode it
        /// then keeps only positions with at least two passing hits, taking one hit from each. When
        /// nothing passes, the result is empty.
        /// </summary>
        private List<CLS_PDFUtility.Result> EvaluateSearches(PdfDocumentProcessor DocumentProcessor, List<CLS_PDFUtility.Result> SearchResults, bool ItsRow)
        {
            try
            {
                List<CLS_PDFUtility.Result> validsItems = new List<CLS_PDFUtility.Result>();
                foreach (var result in SearchResults)
                {
                    // The probe runs along the bottom edge of the hit from 2 points left of it to
                    // 2 points right; extra characters next to the value lengthen the extracted
                    // text and reject it. Unlike the key branch of SearchData, separators are not
                    // stripped here.
                    PdfDocumentPosition startPosition = new PdfDocumentPosition(result.Page, new PdfPoint(result.Left - 2, result.Top - result.Height));
                    PdfDocumentPosition endPosition = new PdfDocumentPosition(result.Page, new PdfPoint(result.Left + result.Width + 2, result.Top - result.Height));

                    if (DocumentProcessor.GetText(startPosition, endPosition).Replace("\n", "").Replace("\r", "").Length == result.Value.Length)
                    {
                        validsItems.Add(result);
                    }
                }

                if (ItsRow)
                {
                    var validGroup = validsItems;
                    if (validGroup != null && validGroup.Count > 0)
                    {
                        var validGroupDocument = validGroup.GroupBy(x => new { x.Top, x.Page }).Where(g => g.Count() > 1).Select(g => g.Key).ToList();

                        validsItems = new List<CLS_PDFUtility.Result>();
                        foreach (var validItem in validGroupDocument)
                        {
                            List<CLS_PDFUtility.Result> validResult = validGroup.FindAll(x => x.Page == validItem.Page && x.Top == validItem.Top);
                            // Only the first hit at each line is kept, so a row mark is drawn once
                            // per line.
                            validsItems.Add(validResult[0]);
                        }
                    }
                }

                return validsItems;
            }
            catch (Exception ex)
            {
                throw new Exception("EvaluateSearches: " + ex.Message);
            }
        }

        /// <summary>
        /// Numbers valid results in reading order: pages ascending and, on each page, from the
        /// highest Top down, since PDF coordinates grow upward. Order keeps counting across pages,
        /// so page 1 tops 700 and 500 and page 2 top 720 get 1, 2 and 3. Invalid results keep
        /// whatever Order they had.
        /// </summary>
        private void SortResults()
        {
            try
            {
                List<CLS_PDFSearchResult_Info> results = this.PDFSearchResults.FindAll(x => x.ItIsValid);

                if (results != null && results.Count > 0)
                {
                    results = results.OrderBy(l => l.Page).ThenBy(l => l.Top).ToList();
                    int minPage = results.Min(x => x.Page);
                    int maxPage = results.Max(x => x.Page);
                    int order = 1;
                    // Pages between the first and last with no valid result add nothing to the
                    // count.
                    for (int i = minPage; i <= maxPage; i++)
                    {
                        foreach (var r in results.FindAll(x => x.Page == i).OrderByDescending(g => g.Top))
                        {
                            r.Order = order;
                            order++;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception("SortResults: " + ex.Message);
            }
        }

        /// <summary>
        /// Draws each valid result with the configuration whose Id matches the result's Id. It then
        /// removes the pages before the first and after the last marked page and saves to
        /// PathDestinationFile. The FINISHED callback carries the output path in StrValue.
        /// </summary>
        public void MarkPDF(CLS_BackgroundCallBack CallBack, List<CLS_MarkingConfiguration_Info> ConfigMarkPDF, string FilePath, string PathDestinationFile)
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = "Obteniendo información" });
                using (var documentProcessor = new PdfDocumentProcessor())
                {
                    documentProcessor.LoadDocument(FilePath);
                    // Counter for the progress text, starting at 1.
                    int p = 1;

                    List<CLS_PDFSearchResult_Info> validResult = PDFSearchResults.FindAll(x => x.ItIsValid);

                    foreach (var item in validResult)
                    {
                        try
                        {
                            // The configuration is matched on the Id that came from the lookup
                            // row's No column.
                            CLS_MarkingConfiguration_Info markConfig = ConfigMarkPDF.Find(x => x.Id == item.Id);

                            if (validResult != null && validResult.Count > 0)
                            {
                                // Coordinates are converted to float through their text form
                                // before drawing.
                                float PositionY = float.Parse(item.Top.ToString());
                                float PositionX = float.Parse(item.Left.ToString());
                                float Width = float.Parse(item.Width.ToString());
                                float Height = float.Parse(item.Height.ToString());

                                // Result pages are 1-based, while the Pages collection is 0-based.
                                PdfPage page = documentProcessor.Document.Pages[item.Page - 1];

                                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = string.Format("Buscando {0} de {1}", (p), validResult.Count.ToString()) });

                                

                                // A new graphics object is created for each result and added to
                                // its page before the next one is made.
                                using (PdfGraphics graphics = documentProcessor.CreateGraphics())
                                {
                                      if (markConfig.Row != null)
                                        {
                                            // A row band is drawn only when a background or line
                                            // color is set, a value of zero meaning no color.
                                            if (markConfig.Row.BackgroundColor != 0 || markConfig.Row.ColorLine != 0)
                                            {
                                               DrawRow(graphics, page, markConfig.Row, PositionX, PositionY, Width, Height);
                                            }
                                        }

                                        if (markConfig.Mark != null)
                                        {
                                            DrawString(graphics, page, markConfig.Mark, markConfig.Text, PositionX, PositionY, Width, Height);
                                        }

                                    // At 72 dpi one graphics unit equals one PDF point, so the
                                    // search coordinates are used unscaled.
                                    graphics.AddToPageForeground(page, 72, 72);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failure while marking any result stops the whole operation.
                            throw new Exception(ex.Message);
                        }

                        p++;
                    }

                    // With no valid results the page range covers the whole document, so no page
                    // is removed.
                    int MinPage = validResult.Count > 0 ? validResult.Min(m => m.Page) : 1;
                    int MaxPage = validResult.Count > 0 ? validResult.Max(x => x.Page) : documentProcessor.Document.Pages.Count;
                    for (int i = documentProcessor.Document.Pages.Count; i > 0; i--)
                    {
                        if (i < MinPage || i > MaxPage)
                        {
                            documentProcessor.DeletePage(i);
                        }
                    }

                    documentProcessor.SaveDocument(PathDestinationFile);
                    documentProcessor.CloseDocument();
                }

                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "FINISHED", MssgGral = "Proceso Finalizado Correctamente", BoolValue = true, StrValue = PathDestinationFile });
            }
            catch (Exception ex)
            {
                throw new Exception("MarkPDF: " + ex.Message);
            }
        }

        /// <summary>
        /// Draws a band across the page between 50-point margins on the hit's line. It is a filled
        /// rectangle when a background color is set, and a 1-point line under the text when the
        /// style is Underline; the band spans the page wherever the hit sits.
        /// </summary>
        public void DrawRow(PdfGraphics Graphics, PdfPage Page, RowStyle RowStyle, float PositionX, float PositionY, float Width, float Height)
        {
            try
            {
                RectangleF RowRectangle = new RectangleF();
                // Page width less 100 leaves 50 points on each side, matching the X of 50 used
                // below.
                double CalculatedWidth = Page.CropBox.Width - 100;
                if (RowStyle.BackgroundColor != 0)
                {
                    SolidBrush BGBrush = new SolidBrush(System.Drawing.Color.FromArgb(RowStyle.BackgroundColor));
                    // The translucent alpha of 120 applies only to colors other than transparent
                    // and white.
                    if (RowStyle.BackgroundColor != System.Drawing.Color.Transparent.ToArgb())
                    {
                        if (RowStyle.BackgroundColor != System.Drawing.Color.White.ToArgb())
                        {
                            BGBrush = new SolidBrush(System.Drawing.Color.FromArgb(120, System.Drawing.Color.FromArgb(RowStyle.BackgroundColor)));
                        }
                    }

                    // The y value flips the bottom-up Top into the top-down graphics origin: on a
                    // 792-point page a Top of 700 places the band at 92, extending Height
                    // downward.
                    RowRectangle = new System.Drawing.RectangleF(new System.Drawing.PointF(50,
                        (float)Page.CropBox.Height - (float)PositionY), new System.Drawing.SizeF((float)CalculatedWidth, Height));

                    Graphics.FillRectangle(BGBrush, RowRectangle);
                }

                // The style must equal Underline exactly, so Underline combined with another flag
                // draws no line.
                if (RowStyle.TextStyle == FontStyle.Underline)
                {
                    SolidBrush BGBrush = new SolidBrush(System.Drawing.Color.FromArgb(RowStyle.ColorLine));

                    // Moving down by Height puts the line at the hit's bottom edge: Top 700 and
                    // Height 10 give 690, drawn at 102 on a 792-point page.
                    PositionY = (float)PositionY - Height;

                    RowRectangle = new System.Drawing.RectangleF(new System.Drawing.PointF(50, (float)Page.CropBox.Height - (float)PositionY), new System.Drawing.SizeF((float)CalculatedWidth, 1));
                    Graphics.FillRectangle(BGBrush, RowRectangle);
                }

            }
            catch (Exception ex)
            {

                throw new Exception("DrawRow: " + ex.Message);
            }


        }

        /// <summary>
        /// Draws the mark text beside a hit on the side chosen by MarkStyle.Position, optionally
        /// over a filled box sized to the measured text. Positions use the same bottom-up to
        /// top-down flip as DrawRow.
        /// </summary>
        public void DrawString(PdfGraphics Graphics, PdfPage Page, MarkStyle MarkStyle, string Text, float PositionX, float PositionY, float Width, float Height)
        {
            try
            {
                PointF TextPoint = new PointF();

                // Font size is in pixel units, so with the 72 dpi used by MarkPDF one unit is one
                // point.
                Font TextFont = new Font(MarkStyle.TextFont, (float)MarkStyle.TextSize, MarkStyle.TextStyle, GraphicsUnit.Pixel);

                // Row marks align to the page margins instead of the hit: X becomes 50 and width
                // the page width less 100, which moves the Derecha point to the right margin.
                if (MarkStyle.isRow)
                {
                    PositionX = 50;
                    Width = (float)Page.CropBox.Width - 100;
                }

                // A Position matching none of the cases leaves TextPoint at 0,0, the top-left
                // corner of the page.
                switch (MarkStyle.Position)
                {

                    // Arriba lifts the point by one text height: Top 700 and Height 10 give 710,
                    // drawn at 82 on a 792-point page.
                    case CLS_PDFUtility.Posicion.Arriba:

                        float UpperLeft = PositionY + Height;
                        TextPoint = new PointF((float)PositionX,
                            (float)Page.CropBox.Height - (float)UpperLeft);

                        break;
                    // Izquierda ends the text at the hit's left edge by subtracting the measured
                    // text width.
                    case CLS_PDFUtility.Posicion.Izquierda:

                        var size = TextRenderer.MeasureText(Text, TextFont);

                        TextPoint = new PointF((float)PositionX - size.Width,
                            (float)Page.CropBox.Height - (float)PositionY);

                        break;
                    // Derecha starts the text at the hit's right edge.
                    case CLS_PDFUtility.Posicion.Derecha:
                        TextPoint = new PointF((float)PositionX + Width,
                            (float)Page.CropBox.Height - (float)PositionY);

                        break;
                    // Abajo lowers the point by one height, so Top 700 and Height 10 give 690.
                    case CLS_PDFUtility.Posicion.Abajo:

                        float LowerLeft = PositionY - Height;
                        TextPoint = new PointF((float)PositionX,
                            (float)Page.CropBox.Height - (float)LowerLeft);
                        break;
                    // PosicionPDF keeps the hit's line but takes X from the style's fixed
                    // LeftPositionPDF.
                    case CLS_PDFUtility.Posicion.PosicionPDF:
                        TextPoint = new PointF((float)MarkStyle.LeftPositionPDF,
                            (float)Page.CropBox.Height - (float)PositionY);
                        break;
                }

                SolidBrush TextBrush = new SolidBrush(System.Drawing.Color.FromArgb(MarkStyle.TextColor));

                // The background is filled before the text, so the text is drawn over it. Colors
                // other than white or transparent are drawn at alpha 120; a white or transparent
                // fill keeps its own alpha.
                if (MarkStyle.BackgroundColor != 0)
                {
                    SolidBrush BGBrush = new SolidBrush(System.Drawing.Color.FromArgb(MarkStyle.BackgroundColor));
                    if (MarkStyle.BackgroundColor != System.Drawing.Color.Transparent.ToArgb())
                    {
                        if (MarkStyle.BackgroundColor != System.Drawing.Color.White.ToArgb())
                        {
                            BGBrush = new SolidBrush(System.Drawing.Color.FromArgb(120, System.Drawing.Color.FromArgb(MarkStyle.BackgroundColor)));
                        }
                    }
                    // The box takes its size from TextRenderer's measurement of the text in this
                    // font and starts at TextPoint, so it sits under the drawn string.
                    var size = TextRenderer.MeasureText(Text, TextFont);

                    RectangleF TextRectangle = new RectangleF(TextPoint, size);
                    Graphics.FillRectangle(BGBrush, TextRectangle);
                }

                // The text is drawn with its top-left corner at TextPoint.
                Graphics.DrawString(Text, TextFont, TextBrush, TextPoint);

            }
            catch (Exception ex)
            {
                throw new Exception("DrawString: " + ex.Message);
            }
        }

        /// <summary>
        ///     Metódo para Marcar los PDF's
        /// </summary>
        /// <param name="CallBack">CallBackData</param>
        /// <param name="dt">Tabla con las marcas</param>
        /// <param name="filePath">Archivo a marcar</param>
        /// <param name="newPDFFileName">Archivo con marcas</param>
        public void MarkPDF(CLS_BackgroundCallBack CallBack, DataTable dt, string filePath, string newPDFFileName)
        {
            // Each table row is marked from the valid result whose Id equals its No. The columns
            // LugarMarca, Posicion, TipoMarca, Marca, Color, ColorFila and PosicionPDF decide what
            // is drawn. Errors are reported through an ERROR callback instead of being thrown.
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = "Obteniendo información" });
                using (var documentProcessor = new PdfDocumentProcessor())
                {
                    documentProcessor.LoadDocument(filePath);

                    // Progress counter, advanced in the finally block so skipped or failing rows
                    // still count.
                    int i = 0;

                    foreach (DataRow row in dt.Rows)
                    {
                        try
                        {
                            CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "SHOWSPLASH", MssgGral = "Por favor, espere un momento", MssgDet = string.Format("Buscando {0} de {1}", (i + 1).ToString(), dt.Rows.Count.ToString()) });
                            // Only valid results are used, so a row that was not found or was
                            // flagged ambiguous is left unmarked.
                            List<CLS_PDFSearchResult_Info> results = PDFSearchResults.FindAll(x => x.Id == Convert.ToInt32(row["No"]) && x.ItIsValid);

                            if (results != null && results.Count > 0)
                            {
                                float PositionY = float.Parse(results[0].Top.ToString());
                                float PositionX = float.Parse(results[0].Left.ToString());
                                float Width = float.Parse(results[0].Width.ToString());
                                float Height = float.Parse(results[0].Height.ToString());

                                float CalculateWidth = 0;

                                PdfPage page = documentProcessor.Document.Pages[results[0].Page - 1];
                                using (PdfGraphics graphics = documentProcessor.CreateGraphics())
                                {
                                    RectangleF textRectangle = new RectangleF();
                                    // LugarMarca must hold a PDFBrandPlace name. Fila stretches
                                    // the mark across the page between 50-point margins and gives
                                    // the text box a width of 100; otherwise that width stays 0.
                                    CLS_PDFUtility.PDFBrandPlace BrandPlace = (CLS_PDFUtility.PDFBrandPlace)Enum.Parse(typeof(CLS_PDFUtility.PDFBrandPlace), row["LugarMarca"].ToString());
                                    if (BrandPlace == CLS_PDFUtility.PDFBrandPlace.Fila)
                                    {
                                        PositionX = 50;
                                        Width = (float)page.CropBox.Width - 100;
                                        CalculateWidth = 100;
                                    }

                                    // Posicion and TipoMarca are parsed by name; the text "No
                                    // aplica" is mapped to NoAplica because, with its space, it
                                    // cannot be an enum name.
                                    CLS_PDFUtility.Posicion Position = (CLS_PDFUtility.Posicion)Enum.Parse(typeof(CLS_PDFUtility.Posicion), row["Posicion"].ToString());
                                    CLS_PDFUtility.PDFTypeMark TypeMark = row["TipoMarca"].ToString() != "No aplica" ? (CLS_PDFUtility.PDFTypeMark)Enum.Parse(typeof(CLS_PDFUtility.PDFTypeMark), row["TipoMarca"].ToString()) : CLS_PDFUtility.PDFTypeMark.NoAplica;

                                    // Text is drawn only when Marca is not blank and the position
                                    // value is not negative.
                                    if (row["Marca"] != null && !string.IsNullOrWhiteSpace(Convert.ToString(row["Marca"])) && (int)Position >= 0)
                                    {
                                        // Color holds an ARGB integer.
                                        SolidBrush Brush = new SolidBrush(System.Drawing.Color.FromArgb(Convert.ToInt32(row["Color"])));
                                        switch (Position)
                                        {

                                            case CLS_PDFUtility.Posicion.Arriba:

                                                float UpperLeft = PositionY + Height;
                                                textRectangle = new RectangleF(new PointF((float)PositionX,
                                                    (float)page.CropBox.Height - (float)UpperLeft), new SizeF((float)CalculateWidth, Height));

                                                break;
                                            case CLS_PDFUtility.Posicion.Izquierda:
                                                // Izquierda moves left by the hit width, not by the
                                                // width of the text.
                                                textRectangle = new RectangleF(new PointF((float)PositionX - Width,
                                                    (float)page.CropBox.Height - (float)PositionY), new SizeF((float)CalculateWidth, Height));

                                                break;
                                            case CLS_PDFUtility.Posicion.Derecha:
                                                textRectangle = new RectangleF(new PointF((float)PositionX + Width,
                                                    (float)page.CropBox.Height - (float)PositionY), new SizeF((float)CalculateWidth, Height));

                                                break;
                                            case CLS_PDFUtility.Posicion.Abajo:

                                                float LowerLeft = PositionY - Height;
                                                textRectangle = new RectangleF(new PointF((float)PositionX,
                                                    (float)page.CropBox.Height - (float)LowerLeft), new SizeF((float)CalculateWidth, Height));
                                                break;
                                            case CLS_PDFUtility.Posicion.PosicionPDF:
                                                // PositionX is overwritten here, so a fill drawn
                                                // below also starts at PosicionPDF.
                                                PositionX = (float)Convert.ToDouble(row["PosicionPDF"]);
                                                textRectangle = new RectangleF(new PointF((float)PositionX,
                                                    (float)page.CropBox.Height - (float)PositionY), new SizeF((float)Width, Height));
                                                break;
                                        }

                                        // Marks use Arial 8 regular, laid out inside
                                        // textRectangle.
                                        graphics.DrawString(Convert.ToString(row["Marca"]), new Font("Arial", 8, FontStyle.Regular), Brush, textRectangle);
                                        graphics.AddToPageForeground(page, 72, 72);
                                    }

                                    // Mark types whose enum value is above zero draw a rectangle
                                    // in the ColorFila color.
                                    if ((int)TypeMark > 0)
                                    {
                                        SolidBrush BGBrush = new SolidBrush(System.Drawing.Color.FromArgb(Convert.ToInt32(row["ColorFila"])));

                                        switch (TypeMark)
                                        {
                                            // Subrayado is a 1-point bar at the hit's bottom edge;
                                            // PositionY changes only after the text has been
                                            // drawn.
                                            case CLS_PDFUtility.PDFTypeMark.Subrayado:
                                                PositionY = (float)PositionY - Height;

                                                textRectangle = new RectangleF(new PointF((float)PositionX, (float)page.CropBox.Height - (float)PositionY), new SizeF((float)Width, 1));
                                                break;
                                            // Resaltar covers the whole hit, or the whole row band
                                            // for Fila.
                                            case CLS_PDFUtility.PDFTypeMark.Resaltar:
                                                textRectangle = new RectangleF(new PointF((float)PositionX,
                                                    (float)page.CropBox.Height - (float)PositionY), new SizeF((float)Width, Height));
                                                break;
                                            case CLS_PDFUtility.PDFTypeMark.Tachado:
                                                // Tachado is a 2-point bar through the middle of the
                                                // hit: Top 700 and Height 10 place it at 695.
                                                PositionY = (float)PositionY - (Height / 2);

                                                textRectangle = new RectangleF(new PointF((float)PositionX, (float)page.CropBox.Height - (float)PositionY), new SizeF((float)Width, 2));
                                                break;
                                        }
                                        graphics.FillRectangle(BGBrush, textRectangle);
                                        graphics.AddToPageForeground(page, 72, 72);
                                    }
                                }
                            }
                        }
                        catch (Exception e1)
                        {
                            // A failing row is only written to the console, so the remaining rows
                            // are still marked.
                            Console.WriteLine(e1.Message);
                        }
                        finally
                        {
                            i++;
                        }


                    }
                    // All marks are saved to newPDFFileName; unlike the other overload, no pages
                    // are removed.
                    documentProcessor.SaveDocument(newPDFFileName);
                    documentProcessor.CloseDocument();

                    // The path is recorded only when the file exists after saving.
                    if (File.Exists(newPDFFileName))
                    {
                        ListFiles.Add(newPDFFileName);
                    }
                }

                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "FINISHED", MssgGral = "Proceso Finalizado Correctamente" });
            }
            catch (Exception ex)
            {
                // Failures are reported as an ERROR callback and not rethrown, so callers learn of
                // them only through the callback.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo { StepCustom = "ERROR", MssgError = "MarkPDF: " + ex.Message });
            }

        }
        #endregion
    }
}
