/*
 * Finds where the values of a lookup table's rows sit in a PDF, using the DevExpress PDF
 * processor, and then stamps marks onto the matched lines. SearchData or FindDataTable runs first.
 * For each row it formats the field values and gets their positions, either from a per-file cache
 * of earlier hits or from a text search. It keeps only positions where the row's fields meet on
 * one line and checks them against the text around them. Survivors go into PDFSearchResults,
 * tagged with the row's "No" value. A MarkPDF overload then draws bands and labels at those
 * positions and saves a new file, reporting progress through CLS_BackgroundCallBack events.
 */
#region NAMESPACES
using DevExpress.Pdf;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.PDFUtility;
using static LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.PDFUtility.CLS_PDFUtility;
using LORVAVEX.EVRERA.BackgroundTask;
using System.Windows.Forms;
using DevExpress.Pdf.Drawing;
#endregion

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.PDFUtility
{
    /// <summary>
    /// All state lives in instance members, so a search call must run before either MarkPDF
    /// overload. Each method rethrows failures as a new Exception whose message is prefixed with
    /// its own name, so a nested failure reads like "SearchData: SearchText: ...".
    /// </summary>
    public class CLS_PDFProcessor
    {
        #region PROPERTIES
        /// <summary>
        /// Only the DataTable overload of MarkPDF appends to this, and only when the saved file
        /// exists. The class never creates the list, so the caller must assign it first.
        /// </summary>
        public List<string> ListFiles { get; set; }
        /// <summary>
        /// Exposes the table the constructor builds. Assigning it replaces the table that
        /// SearchData returns.
        /// </summary>
        public DataTable dtSearches
        {
            get { return _dtSearches; }
            set { _dtSearches = value; }
        }
        private DataTable _dtSearches;
        /// <summary>
        /// Each SearchData or FindDataTable call replaces this list. SortResults and both MarkPDF
        /// overloads read it and link entries to marks through Id.
        /// </summary>
        public List<CLS_PDFSearchResult_Info> PDFSearchResults;
        /// <summary>
        /// Only FindDataTable reads this property; the other public methods take the callback as a
        /// parameter. It must therefore be set before FindDataTable is called.
        /// </summary>
        public CLS_BackgroundCallBack CallBack { get; set; }
        #endregion
        #region CONSTRUCTOR
        /// <summary>
        /// Builds the empty result table, so dtSearches is non-null right after construction.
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
        #region METHODS
        /// <summary>
        /// Defines six columns: Id and Page as int, and Top, Left, Width and Height as float. No
        /// rows are added here.
        /// </summary>
        private void CreateResultTable()
        {
            try
            {
                _dtSearches = new DataTable();
                _dtSearches.Columns.Add("Id", typeof(int));
                _dtSearches.Columns.Add("Page", typeof(int));
                _dtSearches.Columns.Add("Top", typeof(float));
                _dtSearches.Columns.Add("Left", typeof(float));
                _dtSearches.Columns.Add("Width", typeof(float));
                _dtSearches.Columns.Add("Height", typeof(float));
            }
            catch (Exception ex)
            {
                throw new Exception("CreateResultTable: " + ex.Message);
            }
        }
        /// <summary>
        /// Indexes the split name list at NumMonth - 1, so 1 gives ENERO and 12 gives DICIEMBRE.
        /// Zero, 13 or any other out-of-range number throws an index error, which is rewrapped with
        /// the method name.
        /// </summary>
        private string GetMonthName(int NumMonth)
        {
            try
            {
                string[] Months = "ENERO FEBRERO MARZO ABRIL MAYO JUNIO JULIO AGOSTO SEPTIEMBRE OCTUBRE NOVIEMBRE DICIEMBRE".Split(' ');
                return Months[NumMonth - 1];
            }
            catch (Exception ex)
            {
                throw new Exception("GetMonthName: " + ex.Message);
            }
        }
        /* Genera la busqueda en la tabla lookup
            LookUpTable - TABLA QUE CONTIENE LOS DATOS
            KeyFieldName - NOMBRE DEL CAMPO QUE SE USARA COMO PRIMER FILTRO
            filePath - PATH DEL PDF
          */
        public DataTable SearchData(CLS_BackgroundCallBack CallBack, DataTable LookUpTable, List<Field> Fields, string keyFieldName, bool isRow, string filePath)
        {
            // For each lookup row: gather every field's hits, keep those on lines where the fields
            // meet, then either verify them as a row (no key field) or keep only the key field's
            // verified hits. Example: hits A@(p1,700), B@(p1,700) and A@(p1,500) reduce to the
            // line at 700. Row mode then keeps A@700 alone, which is stored as valid.
            try
            {

                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = "Por favor, espere un momento",
                    MssgDet = "Obteniendo información"
                });

                // Removes ".pdf" or ".PDF" from the name, so "report.PDF" becomes "report". The
                // result keys the position cache that ResultsInfo loads and saves.
                string filename = new FileInfo(filePath).Name.Replace(".pdf", "").Replace(".PDF", "");
                using (PdfDocumentProcessor DocumentProcessor = new PdfDocumentProcessor())
                {
                    PdfTextSearchParameters searchParameters = new PdfTextSearchParameters();
                    searchParameters.CaseSensitive = false;
                    searchParameters.WholeWords = true;
                    // The document must be loaded before any FindText or GetText call. The
                    // processor is disposed when the using block ends.
                    DocumentProcessor.LoadDocument(filePath);

                    int numIteraciones = 0;
                    PDFSearchResults = new List<CLS_PDFSearchResult_Info>();
                    // Holds positions found in earlier runs on a file of the same name. Lookups
                    // below compare only Value, so a cached position serves any field whose
                    // formatted text is equal.
                    ResultsInfo Results = ResultsInfo.LoadConfig(filename);

                    foreach (DataRow item in LookUpTable.Rows)
                    {
                        try
                        {
                            CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                            {
                                StepCustom = "SHOWSPLASH",
                                MssgGral = "Por favor, espere un momento",
                                MssgDet = $"Buscando {numIteraciones + 1} de {LookUpTable.Rows.Count}"
                            });

                            // Collects every hit of every field of this row, each tagged with its
                            // field name, for the line filtering below.
                            List<Result> AllFieldsInSearch = new List<Result>();
                            foreach (Field field in Fields)
                            {
                                // GetFormat turns the cell into the text expected in the PDF,
                                // using the field's Format and Type. The lookup table needs a
                                // column named after each field.
                                string word = GetFormat(Convert.ToString(item[field.Name]), field.Format, field.Type);

                                List<CLS_PDFSearchResult_Info> ResultsInfos = Results.Results.FindAll(x => x.Value == Convert.ToString(word));
                                // Only a value with no cached entry is searched in the document.
                                // Its new hits are appended to the cache with Id 0 and ItIsValid
                                // true, so the saved config serves later runs.
                                if (ResultsInfos == null || ResultsInfos.Count <= 0)
                                {
                                    List<Result> ListPDFResults = SearchText(DocumentProcessor, word);
                                    foreach (Result result in ListPDFResults)
                                    {
                                        result.FieldName = field.Name;
                                        Results.Results.Add(
                                                new CLS_PDFSearchResult_Info
                                                {
                                                    Id = 0,
                                                    Page = result.Page,
                                                    Value = result.Value,
                                                    Top = result.Top,
                                                    Left = result.Left,
                                                    Width = result.Width,
                                                    Height = result.Height,
                                                    ItIsValid = true
                                                }
                                            );
                                    }
                                    AllFieldsInSearch.AddRange(ListPDFResults);

                                }
                                else
                                {
                                    // A cache hit is rebuilt as a Result carrying the current
                                    // field name, so the key-field filter can still find it.
                                    foreach (CLS_PDFSearchResult_Info info in ResultsInfos)
                                    {
                                        AllFieldsInSearch.Add(new Result() { Page = info.Page, Top = info.Top, Left = info.Left, Width = info.Width, Height = info.Height, FieldName = field.Name, Value = info.Value });
                                    }

                                }
                            }

                            // Each distinct (Top, Page) pair is one text line holding hits. With a
                            // single field, every such line counts.
                            var ListValidYxPage = AllFieldsInSearch.GroupBy(x => new { x.Top, x.Page }).Select(g => g.Key).ToList();

                            if (Fields.Count > 1)
                            {
                                // With several fields, a line survives only when two or more hits
                                // share exactly the same Top and Page. Example: A and B at
                                // (p1,700) keep that line, while a lone A at (p1,500) drops it.
                                ListValidYxPage = AllFieldsInSearch.GroupBy(x => new { x.Top, x.Page }).Where(g => g.Count() > 1).Select(g => g.Key).ToList();
                            }

                            List<Result> fields = new List<Result>();

                            if (ListValidYxPage != null && ListValidYxPage.Count > 0)
                            {
                                foreach (var item3 in ListValidYxPage)
                                {
                                    // Replaces the row's hits with only those lying on the
                                    // surviving lines.
                                    fields.AddRange(AllFieldsInSearch.Select(x => x).Where(g => g.Top == item3.Top && g.Page == item3.Page).ToList());
                                }

                                AllFieldsInSearch = fields;
                                // An empty key field, or the text "Solo Fila", selects row mode,
                                // in which no single field is preferred.
                                if (string.IsNullOrWhiteSpace(keyFieldName) || keyFieldName == "Solo Fila")
                                {
                                    if (AllFieldsInSearch.Count > 1)
                                    {
                                        //Solo left-right debido a problemas en PDF
                                        List<Result> NewList = new List<Result>();
                                        foreach (Result result in AllFieldsInSearch)
                                        {

                                            // Reads a horizontal span from 2 units left of the hit
                                            // to 2 units right of it, both ends at height Top -
                                            // Height. Any adjoining characters are therefore
                                            // picked up along with the hit.
                                            PdfDocumentPosition startPosition = new PdfDocumentPosition(result.Page, new PdfPoint((result.Left - 2), (result.Top - result.Height)));
                                            PdfDocumentPosition endPosition = new PdfDocumentPosition(result.Page, new PdfPoint((result.Left + result.Width + 2), (result.Top - result.Height)));

                                            string ValidSeach = DocumentProcessor.GetText(startPosition, endPosition).Replace("\n", "").Replace("\r", "");

                                            // A hit counts only when the text read has exactly the
                                            // value's length. Example: "150" read back as "1150"
                                            // (4 characters against 3) is dropped as part of a
                                            // longer number.
                                            if (ValidSeach.Length == result.Value.Length)
                                            {
                                                NewList.Add(result);
                                            }
                                        }
                                        // If no hit passes the check, AllFieldsInSearch keeps the
                                        // line-filtered list from above.
                                        if (NewList != null && NewList.Count > 0)
                                        {
                                            foreach (Result validItem in NewList)
                                            {
                                                // The outcome is the first checked hit of each line
                                                // holding two or more checked hits. A line left with
                                                // one checked hit yields nothing.
                                                var ListValid = NewList.GroupBy(x => new { x.Top, x.Page }).Where(g => g.Count() > 1).Select(g => g.Key).ToList();

                                                AllFieldsInSearch = new List<Result>();

                                                foreach (var item2 in ListValid)
                                                {
                                                    List<Result> list = NewList.FindAll(x => x.Page == item2.Page && x.Top == item2.Top);
                                                    AllFieldsInSearch.Add(list[0]);
                                                }
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    // Key mode keeps only the key field's hits; the other fields
                                    // served only to pick the lines.
                                    AllFieldsInSearch = AllFieldsInSearch.FindAll(x => x.FieldName == keyFieldName);

                                    List<Result> NewList = new List<Result>();
                                    foreach (Result result in AllFieldsInSearch)
                                    {

                                        PdfDocumentPosition startPosition = new PdfDocumentPosition(result.Page, new PdfPoint((result.Left - 2), (result.Top - result.Height)));
                                        PdfDocumentPosition endPosition = new PdfDocumentPosition(result.Page, new PdfPoint((result.Left + result.Width + 2), (result.Top - result.Height)));

                                        // Strips "-", "," and "." from the text read, and "," and
                                        // "." from the value, before comparing lengths. Example:
                                        // value "1,150.00" (6 after stripping) matches read text
                                        // "-1,150.00" (also 6).
                                        string ValidSeach = DocumentProcessor.GetText(startPosition, endPosition).Replace("\n", "").Replace("\r", "").
                                            Replace("-", "").Replace(",", "").Replace(".", "");

                                        if (ValidSeach.Length == result.Value.Replace(",", "").Replace(".", "").Length)
                                        {
                                            NewList.Add(result);
                                        }
                                    }
                                    AllFieldsInSearch = NewList;
                                }

                                foreach (Result result in AllFieldsInSearch)
                                {
                                    // Each surviving hit is stored under the row's "No" value,
                                    // which must convert to int. ItIsValid is true only when the
                                    // row ended with exactly one hit; with several, all of them
                                    // are stored as invalid.
                                    PDFSearchResults.Add(
                                            new CLS_PDFSearchResult_Info
                                            {
                                                Id = Convert.ToInt32(item["No"]),
                                                Page = result.Page,
                                                Top = result.Top,
                                                Left = result.Left,
                                                Height = result.Height,
                                                Width = result.Width,
                                                ItIsValid = ((AllFieldsInSearch.Count <= 1))
                                            }
                                        );
                                }
                            }
                            // Counts rows only for the progress message.
                            numIteraciones++;

                        }
                        catch (Exception ex)
                        {

                            // A failing row stops the whole search. Its message is rethrown
                            // without a prefix, and the outer catch adds "SearchData: ".
                            Console.WriteLine(ex.Message);
                            throw new Exception(ex.Message);


                        }
                    }

                    PDFSearchResults.OrderBy(x => new { x.Page, x.Top });


                    // Writes back the cache, including the hits this run added.
                    ResultsInfo.SaveConfig(Results, filename);

                }


                // Returns the table from the constructor, to which this method adds no rows; the
                // matches are in PDFSearchResults.
                return _dtSearches;
            }
            catch (Exception ex)
            {
                throw new Exception("SearchData: " + ex.Message);
            }
        }

        /// <summary>
        /// Collects every occurrence of text in the loaded document as Result objects tagged with
        /// FieldName and the searched text. Matching ignores case and requires whole words.
        /// </summary>
        private List<Result> SearchText(PdfDocumentProcessor documentProcessor, string text, string FieldName = "")
        {
            try
            {
                List<Result> ListPDFResults = new List<Result>();
                PdfTextSearchResults SearchResult = null;
                PdfTextSearchParameters searchParameters = new PdfTextSearchParameters();
                searchParameters.CaseSensitive = false;
                searchParameters.WholeWords = true;
                // Repeated FindText calls with the same text continue past the previous match, so
                // the loop gathers hits until the status is no longer Found. The final call, which
                // finds nothing, adds nothing.
                do
                {
                    SearchResult = documentProcessor.FindText(text, searchParameters);

                    if (SearchResult.Status == PdfTextSearchStatus.Found)
                    {

                        // Only the first rectangle of a match is kept, so a match spanning several
                        // rectangles is recorded by its first part.
                        ListPDFResults.Add(new Result
                        {
                            FieldName = FieldName,
                            Value = text,
                            Page = SearchResult.PageNumber,
                            Top = SearchResult.Rectangles[0].Top,
                            Left = SearchResult.Rectangles[0].Left,
                            Width = SearchResult.Rectangles[0].Width,
                            Height = SearchResult.Rectangles[0].Height
                        });
                    }

                } while (SearchResult.Status == PdfTextSearchStatus.Found);

                return ListPDFResults;
            }
            catch (Exception ex)
            {
                throw new Exception($"SearchText: {ex.Message}");
            }
        }

        /// <summary>
        /// Runs the same per-row search as SearchData, but reads the CallBack property and hands
        /// line filtering and text checks to ValidateSearches. When every stored hit is valid it
        /// numbers them with SortResults. It returns nothing; callers read PDFSearchResults.
        /// </summary>
        public void FindDataTable(DataTable LookUpTable, List<Field> Fields, string keyFieldName, bool isRow, string filePath )
        {
            try
            {

                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = "Por favor, espere un momento",
                    MssgDet = "Obteniendo información"
                });


                string filename = new FileInfo(filePath).Name.Replace(".pdf", "").Replace(".PDF", "");
                // The list is replaced before the document is loaded, so a failed load leaves it
                // empty rather than holding the previous search.
                PDFSearchResults = new List<CLS_PDFSearchResult_Info>();
                using (PdfDocumentProcessor DocumentProcessor = new PdfDocumentProcessor())
                {
                    PdfTextSearchParameters searchParameters = new PdfTextSearchParameters();
                    searchParameters.CaseSensitive = false;
                    searchParameters.WholeWords = true;
                    DocumentProcessor.LoadDocument(filePath);
                    int numIteraciones = 0;
                    // Here the cache is only read: fresh hits are not added to it, so SaveConfig
                    // writes back what LoadConfig returned.
                    ResultsInfo Results = ResultsInfo.LoadConfig(filename);

                    foreach (DataRow item in LookUpTable.Rows)
                    {
                        try
                        {

                            CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                            {
                                StepCustom = "SHOWSPLASH",
                                MssgGral = "Por favor, espere un momento",
                                MssgDet = $"Buscando {numIteraciones + 1} de {LookUpTable.Rows.Count}"
                            });

                            List<Result> AllFieldsInSearch = new List<Result>();
                            foreach (Field field in Fields)
                            {
                                string word = GetFormat(Convert.ToString(item[field.Name]), field.Format, field.Type);

                                // A cache hit skips the PDF search for this field, and the cached
                                // entries are tagged with the current field name so the key-field
                                // filter can still pick them out. Fresh hits from SearchText are
                                // tagged with the current field name as well.
                                List<CLS_PDFSearchResult_Info> ResultsInfos = Results.Results.FindAll(x => x.Value == Convert.ToString(word));
                                if (ResultsInfos != null && ResultsInfos.Count > 0)
                                {
                                    foreach (CLS_PDFSearchResult_Info info in ResultsInfos)
                                    {
                                        AllFieldsInSearch.Add(new Result() { Page = info.Page, Top = info.Top, Left = info.Left, Width = info.Width, Height = info.Height, FieldName = field.Name, Value = info.Value });
                                    }
                                    continue;
                                }

                                // A value with no cached entry is searched in the document, and
                                // its hits arrive tagged with field.Name by SearchText.
                                AllFieldsInSearch.AddRange(SearchText(DocumentProcessor, word, field.Name));

                            }

                            // Returns an empty list when no line qualifies, in which case nothing
                            // is stored for this row.
                            AllFieldsInSearch = ValidateSearches(AllFieldsInSearch, DocumentProcessor, Fields, keyFieldName);
                            if (AllFieldsInSearch != null && AllFieldsInSearch.Count > 0)
                            {
                                foreach (Result result in AllFieldsInSearch)
                                {
                                    // As in SearchData, entries are valid only when the row
                                    // produced exactly one hit.
                                    PDFSearchResults.Add(
                                        new CLS_PDFSearchResult_Info
                                        {
                                            Id = Convert.ToInt32(item["No"]),
                                            Page = result.Page,
                                            Top = result.Top,
                                            Left = result.Left,
                                            Height = result.Height,
                                            Width = result.Width,
                                            ItIsValid = ((AllFieldsInSearch.Count <= 1))
                                        }
                                    );
                                }
                            }

                            numIteraciones++;

                        }
                        catch (Exception ex)
                        {

                            Console.WriteLine(ex.Message);
                            // Any row failure aborts the whole run. The outer catch adds the
                            // "SearchData: " prefix.
                            throw new Exception(ex.Message);


                        }
                    }

                    // Order numbers are assigned only when no stored result is invalid. If any row
                    // had several hits, Order is left as it was.
                    if (PDFSearchResults.FindAll(x => x.ItIsValid == false).Count == 0)
                    {
                        SortResults();
                    }

                    ResultsInfo.SaveConfig(Results, filename);

                    // Closes the document explicitly before the processor is disposed at the end
                    // of the using block.
                    DocumentProcessor.CloseDocument();

                }

            }
            catch (Exception ex)
            {
                throw new Exception("SearchData: " + ex.Message);
            }
        }


        /// <summary>
        /// Filters one row's hits: first to lines where the fields meet, then to the key field if
        /// one is named, then through EvaluateSearches when more than one hit remains. Example with
        /// key field "B": A@(p1,700) and B@(p1,700) become [B@700], a single hit returned
        /// unchecked.
        /// </summary>
        private List<Result> ValidateSearches(List<Result> results, PdfDocumentProcessor documentProcessor, List<Field> Fields, string keyFieldName)
        {
            try
            {
                //Evaluar la columna de referencia.
                var ListValidYxPage = results.GroupBy(x => new { x.Top, x.Page }).Select(g => g.Key).ToList();

                // With more than one field, only lines where at least two hits share the same Top
                // and Page survive. With one field, every line holding a hit survives.
                if (Fields.Count > 1)
                {
                    ListValidYxPage = results.GroupBy(x => new { x.Top, x.Page }).Where(g => g.Count() > 1).Select(g => g.Key).ToList();

                }

                List<Result> fields0 = new List<Result>();

                if (ListValidYxPage != null && ListValidYxPage.Count > 0)
                {// primera pasada para obtener el listado valido

                    foreach (var item3 in ListValidYxPage)
                    {
                        fields0.AddRange(results.Select(x => x).Where(g => g.Top == item3.Top && g.Page == item3.Page).ToList());

                    }
                    //FILAS VALIDAS

                    results = fields0;
                    // The key-field filter runs after the line filter, so a key hit counts only on
                    // a line where another field also matched.
                    if (!string.IsNullOrWhiteSpace(keyFieldName) && keyFieldName != "Solo Fila")
                    {

                        //FILTRA LOS DATOS DE UN COLUMNA SI ES QUE SE QUIERE INDICAR.
                        results = results.FindAll(x => x.FieldName == keyFieldName);

                    }

                    // A sole remaining hit skips the text check and is accepted as it stands.
                    if (results.Count > 1)
                    {//si hay mas de una ocurrencia se evalua su validez

                        // The flag passed is true in row mode, which makes EvaluateSearches also
                        // reduce the result to one hit per line.
                        results = EvaluateSearches(documentProcessor, results, (string.IsNullOrWhiteSpace(keyFieldName) || keyFieldName == "Solo Fila"));
                    }


                    return results;
                }


                // Returned when no line qualifies, including when results is empty.
                return new List<Result>();
            }
            catch (Exception ex)
            {
                throw new Exception("ValidateSearches: " + ex.Message);
            }
        }

        

        /// <summary>
        /// Keeps each hit whose surrounding text has exactly the value's length. In row mode it
        /// then keeps the first hit of each line where two or more checked hits remain. Unlike the
        /// key-field branch of SearchData, no characters are stripped before comparing.
        /// </summary>
        private List<Result> EvaluateSearches(PdfDocumentProcessor DocumentProcessor, List<Result> SearchResults, bool ItsRow)
        {
            try
            {
                List<Result> validResults = new List<Result>();

                foreach (var result in SearchResults)
                {
                    //Solo left-right debido a problemas con PDF
                    PdfDocumentPosition startPosition = new PdfDocumentPosition(result.Page, new PdfPoint((result.Left - 2), (result.Top - result.Height)));
                    // Both ends sit at Top - Height, so only one horizontal line of text is read,
                    // widened by 2 units on each side.
                    PdfDocumentPosition endPosition = new PdfDocumentPosition(result.Page, new PdfPoint((result.Left + result.Width + 2), (result.Top - result.Height)));

                    string ValidSeach = DocumentProcessor.GetText(startPosition, endPosition).Replace("\n", "").Replace("\r", "");

                    // Example: value "75" read back as "175" has 3 characters against 2, so it is
                    // dropped.
                    if (ValidSeach.Length == result.Value.Length)
                    {
                        validResults.Add(result);
                    }
                }

                // Example: checked hits A@(p1,700), B@(p1,700) and A@(p2,300) leave [A@700]; the
                // p2 line has only one hit and yields nothing.
                if (ItsRow)
                {
                    List<Result> valid = validResults;
                    if (valid != null && valid.Count > 0)
                    {
                        foreach (Result validItem in valid)
                        {

                            var ListValid = valid.GroupBy(x => new { x.Top, x.Page }).Where(g => g.Count() > 1).Select(g => g.Key).ToList();

                            validResults = new List<Result>();

                            foreach (var item in ListValid)
                            {
                                List<Result> list = valid.FindAll(x => x.Page == item.Page && x.Top == item.Top);
                                // Takes the first hit of the line in list order, which follows the
                                // order of the fields.
                                validResults.Add(list[0]);
                            }
                        }
                    }
                }


                return validResults;
            }
            catch (Exception ex)
            {
                throw new Exception("EvaluateSearches: " + ex.Message);
            }
        }

        /// <summary>
        /// Numbers valid results from 1 in reading order across pages. Example: page 1 tops 700 and
        /// 500, then page 2 top 650, get Orders 1, 2 and 3.
        /// </summary>
        private void SortResults()
        {
            try
            {
                List<CLS_PDFSearchResult_Info> resultadosValidos = PDFSearchResults.FindAll(x => x.ItIsValid);

                if (resultadosValidos != null && resultadosValidos.Count > 0)
                {
                    resultadosValidos = resultadosValidos.OrderBy(x => x.Page).ThenBy(x => x.Top).ToList();

                    int min = resultadosValidos.Min(x => x.Page);
                    int max = resultadosValidos.Max(x => x.Page);

                    int order = 1;

                    // Pages between min and max without valid results simply add no numbers.
                    for (int i = min; i <= max; i++)
                    {

                        // PDF y values grow up the page, so descending Top numbers the top-most
                        // line first. The counter carries over from page to page.
                        foreach (var item in resultadosValidos.FindAll(x => x.Page == i).OrderByDescending(g => g.Top))
                        {
                            item.Order = order;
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
        /// Draws the configured row band and text for each valid result, keeps only the pages from
        /// the first to the last page holding a result, and saves the copy to PathDestinationFile.
        /// PDFSearchResults must already be filled by a search call.
        /// </summary>
        public void MarkPDF(CLS_BackgroundCallBack CallBack, List<CLS_MarkingConfiguration_Info> ConfigMarkPDF, string FilePath, string PathDestinationFile)
        {
            try
            {

                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = "Por favor, espere un momento",
                    MssgDet = "Obteniendo información"
                });


                using (PdfDocumentProcessor documentProcessor = new PdfDocumentProcessor())
                {
                    documentProcessor.LoadDocument(FilePath);
                    int i = 1;
                    // Only valid results are marked; ambiguous rows stored as invalid are skipped.
                    List<CLS_PDFSearchResult_Info> validResults = PDFSearchResults.FindAll(x => x.ItIsValid);
                    foreach (var item in validResults)
                    {
                        try
                        {
                            // Matches each result to its configuration by Id. ConfigMarkPDF must
                            // contain an entry for every valid result's Id, because its Row, Mark
                            // and Text are read directly.
                            CLS_MarkingConfiguration_Info CLS_MarkingConfiguration_Info = ConfigMarkPDF.Find(x => x.Id == item.Id);


                            if (validResults != null && validResults.Count > 0)
                            {
                                float y = float.Parse(item.Top.ToString());
                                float left = float.Parse(item.Left.ToString());
                                float width = float.Parse(item.Width.ToString());
                                float rowHeight = float.Parse(item.Height.ToString());

                                // Result page numbers are 1-based, while the Pages list is
                                // 0-based.
                                PdfPage Page = documentProcessor.Document.Pages[(item.Page - 1)];



                                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                                {
                                    StepCustom = "SHOWSPLASH",
                                    MssgGral = "Por favor, espere un momento",
                                    MssgDet = $"Buscando {i} de {validResults.Count}"
                                });
                                // Creates a graphics object per result. What it draws is added to
                                // the foreground of that result's page before it is disposed.
                                using (PdfGraphics graphics = documentProcessor.CreateGraphics())
                                {
                                    if (CLS_MarkingConfiguration_Info.Row != null)
                                    {
                                        // A row style whose background and line colors are both 0
                                        // draws nothing.
                                        if (CLS_MarkingConfiguration_Info.Row.BackgroundColor != 0 || CLS_MarkingConfiguration_Info.Row.ColorLine != 0)
                                        {
                                            DrawRow(graphics, Page, CLS_MarkingConfiguration_Info.Row, left, y, width, rowHeight);
                                        }
                                    }
                                    if (CLS_MarkingConfiguration_Info.Mark != null)
                                    {

                                        DrawString(graphics, Page, CLS_MarkingConfiguration_Info.Mark, CLS_MarkingConfiguration_Info.Text, left, y, width, rowHeight);
                                    }
                                    // At 72 DPI one graphics unit equals one PDF point, so the
                                    // coordinates taken from the search can be used unscaled.
                                    graphics.AddToPageForeground(Page, 72, 72);
                                }


                            }
                        }
                        catch (Exception ex)
                        {

                            throw new Exception(ex.Message);
                        }

                        i++;
                    }

                    // With no valid results the page range covers the whole document, so no page
                    // is removed.
                    int min = validResults.Count > 0 ? validResults.Min(x => x.Page) : 1;
                    int max = validResults.Count > 0 ? validResults.Max(x => x.Page) : documentProcessor.Document.Pages.Count;

                    // Goes from the last page down, so deleting page j does not renumber the pages
                    // still to visit. Example: with 10 pages and results on pages 3 and 5, pages
                    // 10 to 6 and then 2 and 1 are removed.
                    for (int j = documentProcessor.Document.Pages.Count; j > 0; j--)
                    {

                        if ((((j < min) || (j > max))))
                        {
                            documentProcessor.DeletePage(j);
                        }

                    }
                    documentProcessor.SaveDocument(PathDestinationFile);
                    documentProcessor.CloseDocument();

                }

                // Reports completion with BoolValue true and the output path in StrValue.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "FINISHED",
                    MssgGral = "Proceso Finalizado Correctamente",
                    BoolValue = true,
                    StrValue = PathDestinationFile
                });

            }
            catch (Exception ex)
            {

                // Unlike the DataTable overload, failures here propagate to the caller.
                throw new Exception($"MarkPDF: {ex.Message}");
            }





        }

        /// <summary>
        /// Paints a band across the page between 50-unit margins, ignoring PositionX and Width. It
        /// optionally adds a 1-unit line along the bottom edge of the hit. PositionY is the hit's
        /// PDF Top and is flipped into top-down graphics space by subtracting it from the crop box
        /// height.
        /// </summary>
        public void DrawRow(PdfGraphics Graphics, PdfPage Page, RowStyle RowStyle, float PositionX, float PositionY, float Width, float Height)
        {
            try
            {
                RectangleF rect = new RectangleF();

                // Example: a 612-wide crop box gives a 512-wide band starting at x = 50.
                double Anchura = Page.CropBox.Width - 100;
                if (RowStyle.BackgroundColor != 0)
                {
                    SolidBrush brush = new SolidBrush(Color.FromArgb(RowStyle.BackgroundColor));

                    // Colors other than transparent and white get alpha 120, so the text beneath
                    // shows through. White and transparent are used exactly as stored.
                    if (RowStyle.BackgroundColor != Color.Transparent.ToArgb())
                    {
                        if (RowStyle.BackgroundColor != Color.White.ToArgb())
                        {
                            brush = new SolidBrush(Color.FromArgb(120, Color.FromArgb(RowStyle.BackgroundColor)));
                        }

                    }

                    // Example: crop height 792, Top 700 and Height 10 fill from y = 92 to y = 102,
                    // covering the hit's box.
                    rect = new RectangleF(new PointF(50, (float)Page.CropBox.Height - PositionY), new SizeF((float)Anchura, Height));

                    Graphics.FillRectangle(brush, rect);
                }

                // Only FontStyle.Underline draws a line; other text styles add nothing here.
                switch (RowStyle.TextStyle)
                {
                    case FontStyle.Underline:

                        SolidBrush brush2 = new SolidBrush(Color.FromArgb(RowStyle.ColorLine));
                        // Moving down by Height puts the 1-unit line at the hit's bottom edge, y =
                        // 102 in the example above.
                        PositionY = PositionY - Height;

                        rect = new RectangleF(new PointF(50, (float)Page.CropBox.Height - PositionY), new SizeF((float)Anchura, 1));

                        Graphics.FillRectangle(brush2, rect);
                        break;
                }


            }
            catch (Exception ex)
            {

                throw new Exception("DrawRow: " + ex.Message);
            }
        }

        /// <summary>
        /// Writes Text next to the hit, placed by MarkStyle.Position, with an optional background
        /// sized to the measured text. As in DrawRow, PDF y is flipped by subtracting from the crop
        /// box height.
        /// </summary>
        public void DrawString(PdfGraphics Graphics, PdfPage Page, MarkStyle MarkStyle, string Text, float PositionX, float PositionY, float Width, float Height)
        {
            try
            {

                PointF stringPoint = new PointF();

                // The font size is in pixel units, the same font that TextRenderer measures below.
                Font drawFont = new Font(MarkStyle.TextFont, MarkStyle.TextSize, MarkStyle.TextStyle, GraphicsUnit.Pixel);

                // A row mark is placed relative to the whole band between the 50-unit margins
                // rather than the hit.
                if (MarkStyle.isRow)
                {

                    PositionX = 50;
                    Width = (float)Page.CropBox.Width - 100;

                }

                // A Position value matching none of these cases leaves stringPoint at (0, 0).
                switch ((CLS_PDFUtility.Posicion)MarkStyle.Position)
                {

                    case CLS_PDFUtility.Posicion.Arriba:
                        // Adding Height lifts the text one line above the hit.
                        float posYArriba = PositionY + Height;
                        stringPoint = new PointF(PositionX, (float)Page.CropBox.Height - posYArriba);
                        break;
                    case CLS_PDFUtility.Posicion.Izquierda:
                        // Subtracting the measured width makes the text end at the hit's left
                        // edge.
                        Size textSize = TextRenderer.MeasureText(Text, drawFont);
                        stringPoint = new PointF(((float)PositionX - textSize.Width), (float)Page.CropBox.Height - (float)PositionY);
                        break;
                    case CLS_PDFUtility.Posicion.Derecha:
                        // The text starts at the hit's right edge, or at the band's right edge for
                        // a row mark.
                        stringPoint = new PointF(((float)PositionX + Width), (float)Page.CropBox.Height - (float)PositionY);
                        break;
                    case CLS_PDFUtility.Posicion.Abajo:
                        // Subtracting Height places the text one line below the hit.
                        float posYAbajo = PositionY - Height;
                        stringPoint = new PointF((float)PositionX, ((float)Page.CropBox.Height - (float)posYAbajo));
                        break;
                    case CLS_PDFUtility.Posicion.PosicionPDF:
                        // Uses a fixed x from the style at the hit's height.
                        stringPoint = new PointF((float)MarkStyle.LeftPositionPDF, ((float)Page.CropBox.Height - (float)PositionY));
                        break;
                }

                SolidBrush drawBrush = new SolidBrush(Color.FromArgb(MarkStyle.TextColor));

                if (MarkStyle.BackgroundColor != 0)
                {
                    SolidBrush brush = new SolidBrush(Color.FromArgb(MarkStyle.BackgroundColor));

                    if (MarkStyle.BackgroundColor != Color.Transparent.ToArgb())
                    {
                        if (MarkStyle.BackgroundColor != Color.White.ToArgb())
                        {
                            // Same alpha 120 rule as DrawRow, keeping the page readable under the
                            // label.
                            brush = new SolidBrush(Color.FromArgb(120, Color.FromArgb(MarkStyle.BackgroundColor)));
                        }
                    }

                    // The background rectangle starts at the text point and takes the TextRenderer
                    // size of the text.
                    Size textSize = TextRenderer.MeasureText(Text, drawFont);


                    RectangleF rect = new RectangleF(stringPoint, textSize);

                    Graphics.FillRectangle(brush, rect);
                }

                // Draw string on page.
                Graphics.DrawString(Text, drawFont, drawBrush, stringPoint);


            }
            catch (Exception ex)
            {

                throw new Exception("DrawString: " + ex.Message);
            }
        }
        /// <summary>
        /// Marks each row of dt at its first valid hit, using label and shape settings read from
        /// columns "LugarMarca", "Posicion", "TipoMarca", "Marca", "Color", "ColorFila" and
        /// "PosicionPDF". It keeps all pages. Errors are reported through CallBack events rather
        /// than thrown.
        /// </summary>
        public void MarkPDF(CLS_BackgroundCallBack CallBack, DataTable dt, string filePath, string newPDFFileName)
        {
            try
            {

                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = "Por favor, espere un momento",
                    MssgDet = "Obteniendo información"
                });


                using (PdfDocumentProcessor documentProcessor = new PdfDocumentProcessor())
                {
                    documentProcessor.LoadDocument(filePath);

                    int numIteraciones = 0;
                    foreach (DataRow row in dt.Rows)
                    {
                        try
                        {
                            CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                            {
                                StepCustom = "SHOWSPLASH",
                                MssgGral = "Por favor, espere un momento",
                                MssgDet = $"Buscando {numIteraciones + 1} de {dt.Rows.Count}"
                            });



                            // Rows are matched to results through "No"; only the first valid
                            // result is marked, and a row without one is skipped.
                            List<CLS_PDFSearchResult_Info> SearchResults = PDFSearchResults.FindAll(x => x.Id == Convert.ToInt32(row["No"]) && x.ItIsValid);


                            if (SearchResults != null && SearchResults.Count > 0)
                            {
                                float y = float.Parse(SearchResults[0].Top.ToString());
                                float x = float.Parse(SearchResults[0].Left.ToString());
                                float width = float.Parse(SearchResults[0].Width.ToString());
                                float rowHeight = float.Parse(SearchResults[0].Height.ToString());
                                float changeWidth = 0;

                                PdfPage Page = documentProcessor.Document.Pages[(SearchResults[0].Page - 1)];

                                using (PdfGraphics graphics = documentProcessor.CreateGraphics())
                                {


                                    RectangleF rect = new RectangleF();

                                    // Enum.Parse needs the stored member name. An unknown name
                                    // throws and is caught by the per-row catch, so that row is
                                    // skipped.
                                    CLS_PDFUtility.PDFBrandPlace brandPlace = (CLS_PDFUtility.PDFBrandPlace)Enum.Parse(typeof(CLS_PDFUtility.PDFBrandPlace), row["LugarMarca"].ToString());

                                    // A row mark spans the band between 50-unit margins.
                                    // changeWidth becomes 100 and serves as the text box width
                                    // below.
                                    if (brandPlace == CLS_PDFUtility.PDFBrandPlace.Fila)
                                    {
                                        x = 50;
                                        width = (float)Page.CropBox.Width - 100;
                                        changeWidth = 100;
                                    }

                                    CLS_PDFUtility.Posicion Position = (CLS_PDFUtility.Posicion)Enum.Parse(typeof(CLS_PDFUtility.Posicion), row["Posicion"].ToString());
                                    // The text "No aplica" maps to NoAplica; any other value must
                                    // name a PDFTypeMark member.
                                    CLS_PDFUtility.PDFTypeMark TypeMark = row["TipoMarca"].ToString() != "No aplica" ? (CLS_PDFUtility.PDFTypeMark)Enum.Parse(typeof(CLS_PDFUtility.PDFTypeMark), row["TipoMarca"].ToString()) : CLS_PDFUtility.PDFTypeMark.NoAplica;
                                    // Text is drawn only when "Marca" holds non-blank text and
                                    // Position is not negative.
                                    if (row["Marca"] != null && !(string.IsNullOrWhiteSpace(Convert.ToString(row["Marca"]))) && Position >= 0)
                                    {
                                        SolidBrush brush = new SolidBrush(Color.FromArgb(Convert.ToInt32(row["Color"])));

                                        // Except for PosicionPDF, the text box is changeWidth
                                        // wide: 100 for a row mark and 0 otherwise.
                                        switch (Position)
                                        {
                                            case CLS_PDFUtility.Posicion.Arriba:
                                                float posYArriba = y + rowHeight;
                                                rect = new RectangleF(new PointF((float)x, (float)Page.CropBox.Height - (float)posYArriba), new SizeF(changeWidth, rowHeight));
                                                break;
                                            case CLS_PDFUtility.Posicion.Izquierda:
                                                // A row label ends at the row's left edge, its text measured as DrawString
                                                // measures it; other labels start one hit width to the left.
                                                rect = new RectangleF(new PointF(((float)x - (changeWidth > 0 ? TextRenderer.MeasureText(Convert.ToString(row["Marca"]), new Font("Arial", 8)).Width : width)), (float)Page.CropBox.Height - (float)y), new SizeF(changeWidth, rowHeight));
                                                break;
                                            case CLS_PDFUtility.Posicion.Derecha:
                                                rect = new RectangleF(new PointF(((float)x + width), (float)Page.CropBox.Height - (float)y), new SizeF(changeWidth, rowHeight));
                                                break;
                                            case CLS_PDFUtility.Posicion.Abajo:
                                                float posYAbajo = y - rowHeight;
                                                rect = new RectangleF(new PointF((float)x, ((float)Page.CropBox.Height - (float)posYAbajo)), new SizeF(changeWidth, rowHeight));
                                                break;
                                            case CLS_PDFUtility.Posicion.PosicionPDF:
                                                // PosicionPDF replaces x with the "PosicionPDF"
                                                // column, and the box takes the hit width. The shape
                                                // drawn below then also starts at this x.
                                                x = (float)Convert.ToDouble(row["PosicionPDF"]);
                                                rect = new RectangleF(new PointF((float)x, ((float)Page.CropBox.Height - (float)y)), new SizeF(width, rowHeight));
                                                break;
                                        }

                                        // Arial 8 is also the font measured for the Izquierda
                                        // case, so a left row label ends at the band's edge.
                                        graphics.DrawString(Convert.ToString(row["Marca"]), new Font("Arial", 8), brush, rect);
                                        graphics.AddToPageForeground(Page, 72, 72);
                                    }



                                    // Only mark types whose enum value is above zero draw a shape;
                                    // the color comes from "ColorFila" exactly as stored.
                                    if (TypeMark > 0)
                                    {
                                        SolidBrush brushRow = new SolidBrush(Color.FromArgb(Convert.ToInt32(row["ColorFila"])));

                                        switch (TypeMark)
                                        {
                                            // Underline: a 1-unit bar at the hit's bottom edge.
                                            case CLS_PDFUtility.PDFTypeMark.Subrayado:
                                                y = y - rowHeight;
                                                rect = new RectangleF(new PointF((float)x, (float)Page.CropBox.Height - (float)y), new SizeF(width, 1));
                                                break;
                                            // Highlight: fills the hit's full box, or the full
                                            // band for a row mark.
                                            case CLS_PDFUtility.PDFTypeMark.Resaltar:
                                                rect = new RectangleF(new PointF((float)x, (float)Page.CropBox.Height - (float)y), new SizeF(width, rowHeight));
                                                break;
                                            // Strike-through: a 2-unit bar at half the hit's
                                            // height.
                                            case CLS_PDFUtility.PDFTypeMark.Tachado:
                                                y = y - (rowHeight / 2);
                                                rect = new RectangleF(new PointF((float)x, (float)Page.CropBox.Height - (float)y), new SizeF(width, 2));
                                                break;

                                        }
                                        graphics.FillRectangle(brushRow, rect);
                                        graphics.AddToPageForeground(Page, 72, 72);
                                    }
                                }

                            }


                        }
                        catch (Exception ex)
                        {
                            // A failing row is logged to the console and skipped, so the remaining
                            // rows are still marked.
                            Console.WriteLine(ex.Message);

                        }

                        numIteraciones++;
                    }


                    documentProcessor.SaveDocument(newPDFFileName);
                    documentProcessor.CloseDocument();

                    // The output is recorded in ListFiles only when the saved file exists.
                    if (File.Exists(newPDFFileName))
                    {
                        ListFiles.Add(newPDFFileName);
                    }
                }


                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "FINISHED",
                    MssgGral = "Proceso Finalizado Correctamente"
                });





            }
            catch (Exception ex)
            {
                // Failures are reported as an ERROR event with a "MarkPDF: " prefix and not
                // rethrown, so the caller must watch the callback.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "ERROR",
                    MssgError = "MarkPDF: "+ ex.Message
                });
            }
        }
        #endregion
    }
}
