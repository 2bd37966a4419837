/*
 * Locates bank-movement amounts in a PDF statement and stamps marks onto the document.
 * SearchMovements takes one row per movement date and searches the loaded PDF for each movement's
 * formatted amount through FindText. It writes the page and rectangle of a match into that row's
 * Pagina and Posicion columns. MarkPDF reads those columns back, draws each row's "marca" text
 * inside the stored rectangle and saves a date-stamped copy, whose path goes into ListFiles. Every
 * public operation reports progress and its outcome through CallBack events with StepCustom
 * SHOWSPLASH, FINISHED or ERROR. These methods report errors through an ERROR event and do not
 * rethrow them.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using DevExpress.Pdf;
using LORVAVEX.PROCNASA.BackgroundTask;
using System.Drawing;
using System.IO;
using System.Linq;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta
{
    public class CLS_PDF
    {

        /// <summary>
        /// Reset at the start of each MarkPDF call, so it holds at most the one file that call
        /// saved.
        /// </summary>
        public List<String> ListFiles { get; set; }
        private DataTable _dtSearches;
        public DataTable dtSearches
        {
            get { return _dtSearches; }
            set { _dtSearches = value; }
        }

        /// <summary>
        /// Builds dtSearches with an int Id and Pagina and four Single position columns, using the
        /// same position names that SearchMovements writes into its input table.
        /// </summary>
        public CLS_PDF()
        {
            try
            {
                _dtSearches = new DataTable();
                _dtSearches.Columns.Add("Id", typeof(int));
                _dtSearches.Columns.Add("Pagina", typeof(int));
                _dtSearches.Columns.Add("PosicionTop", typeof(Single));
                _dtSearches.Columns.Add("PosicionLeft", typeof(Single));
                _dtSearches.Columns.Add("PosicionAlto", typeof(Single));
                _dtSearches.Columns.Add("PosicionAncho", typeof(Single));
            }
            catch (Exception ex)
            {
                throw new Exception("CLS_PDF: " + ex.Message);
            }
        }

        /// <summary>
        /// dt must already contain the Pagina and four Posicion columns, because matches are
        /// written straight into its rows. The progress counter runs over all rows of dt, across
        /// every date.
        /// </summary>
        public void SearchMovements(CLS_BackgroundCallBack CallBack, DataTable dt, String filePath)
        {
            try
            {
                var start = DateTime.Now;
                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = "Por favor, espere un momento",
                    MssgDet = "Obteniendo información"
                });
                using (PdfDocumentProcessor documentProcessor = new PdfDocumentProcessor())
                {
                    PdfTextSearchParameters textSearchOptions = new PdfTextSearchParameters();
                    textSearchOptions.CaseSensitive = true;
                    textSearchOptions.WholeWords = false;
                    documentProcessor.LoadDocument(filePath);
                    // 1. Recorrer la tabla de movimientos agrupandola por FECHA DEL MOVIMIENTO BANCARIO 
                    var grouped = from r in dt.AsEnumerable()
                                  group r by new { dateCol = r["FechaMovimientoBanco"] } into g
                                  select g.OrderBy(r => r["FechaMovimientoBanco"]).First();
                    // CopyToDataTable throws on an empty sequence, so an empty dt ends in the
                    // ERROR event instead of FINISHED.
                    DataTable Structure = grouped.CopyToDataTable();
                    var ListPdfTextSearchResults = new Dictionary<string, List<PdfTextSearchResults>>();
                    // Buscar el importe de movimiento bancario en cadena de texto en dicho formato -> 12,530.55
                    int index = 0;
                    foreach (DataRow row in Structure.Rows)
                    {
                        // The date is rebuilt as day, three-letter Spanish month and two-digit
                        // year: day 5 of month 3 gives "05-MAR-" followed by the year's last two
                        // digits.
                        DateTime date = DateTime.Parse(Convert.ToString(row["FechaMovimientoBanco"]));
                        string FechaMovimiento = date.ToString("dd") + "-" + GetMonthName(date.Month).Substring(0, 3) + "-" + date.ToString("yy");
                        List<PdfTextSearchResults> foundDates = FindText(documentProcessor, FechaMovimiento);
                        // Picks every row whose date string equals the group key, so each movement
                        // under one date is handled in a single pass.
                        var newTableRecords = dt.Select("FechaMovimientoBanco = '" + Convert.ToString(row["FechaMovimientoBanco"]) + "' ");
                        if (newTableRecords == null || newTableRecords.Length == 0)
                            continue;

                        foreach (DataRow resultRecord in newTableRecords)
                        {
                            CallBack.FireEvent(new CLS_BackgroundResponseInfo
                            {
                                StepCustom = "SHOWSPLASH",
                                MssgGral = "Por favor, espere un momento",
                                MssgDet = string.Format("Procesando {0} de {1}", index + 1, dt.Rows.Count)
                            });
                            Console.WriteLine(string.Format("{0} de {1}", index + 1, dt.Rows.Count));
                            // The "n" format follows the current culture's group and decimal
                            // separators with two decimals. A match therefore depends on the PDF
                            // using the same separators.
                            var ImporteMovimiento = string.Format("{0:n}", Convert.ToDecimal(resultRecord["Importe"]));
                            List<PdfTextSearchResults> foundAmounts = FindText(documentProcessor, ImporteMovimiento);
                            // Each match overwrites the same columns, so the row keeps the
                            // position of the last match found. A row with no match keeps whatever
                            // values it already had.
                            foreach (PdfTextSearchResults itemAmounts in foundAmounts)
                            {
                                resultRecord["Pagina"] = itemAmounts.PageNumber;
                                // Only the first rectangle of a match is stored. That is its
                                // top-left corner and size in page coordinates.
                                resultRecord["PosicionTop"] = itemAmounts.Rectangles[0].Top;
                                resultRecord["PosicionLeft"] = itemAmounts.Rectangles[0].Left;
                                resultRecord["PosicionAlto"] = itemAmounts.Rectangles[0].Height;
                                resultRecord["PosicionAncho"] = itemAmounts.Rectangles[0].Width;
                            }
                            index = index + 1;
                        }
                    }
                    var end = DateTime.Now;
                    // TimeSpan.Minutes is the minutes component only: a run of 1 hour 15 minutes
                    // prints 15.
                    var timeTotal = (end - start).Minutes;
                    Console.WriteLine(String.Format("Terminado en: {0} minutos", timeTotal));
                }
                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "FINISHED",
                    MssgGral = "Proceso Finalizado Correctamente"
                });
            }
            catch (Exception ex)
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "ERROR",
                    MssgError = "MarkPDF: " + ex.Message
                });
            }
        }

        /// <summary>
        /// Runs the same date and amount searches as SearchMovements, but over every row of
        /// lookupTable. It writes nothing into the table.
        /// </summary>
        public void Search(CLS_BackgroundCallBack CallBack, DataTable lookupTable, List<String> fieldList, String filePath)
        {
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = "Por favor, espere un momento",
                    MssgDet = "Obteniendo información"
                });
                using (PdfDocumentProcessor documentProcessor = new PdfDocumentProcessor())
                {
                    PdfTextSearchParameters textSearchOptions = new PdfTextSearchParameters
                    {
                        CaseSensitive = true,
                        WholeWords = true
                    };
                    documentProcessor.LoadDocument(filePath);
                    // 1. Recorrer la tabla de movimientos agrupandola por FECHA DEL MOVIMIENTO BANCARIO 
                    var grouped = from r in lookupTable.AsEnumerable()
                                  group r by new { dateCol = r["FechaMovimientoBanco"] } into g
                                  select g.OrderBy(r => r["FechaMovimientoBanco"]).First();
                    DataTable Structure = grouped.CopyToDataTable();
                    var ListPdfTextSearchResults = new Dictionary<string, List<PdfTextSearchResults>>();
                    // Buscar el importe de movimiento bancario en cadena de texto en dicho formato -> 12,530.55
                    int index = 0;
                    foreach (DataRow row in lookupTable.Rows)
                    {
                        DateTime date = DateTime.Parse(Convert.ToString(row["FechaMovimientoBanco"]));
                        string FechaMovimiento = date.ToString("dd") + "-" + GetMonthName(date.Month).Substring(0, 3) + "-" + date.ToString("yy");
                        List<PdfTextSearchResults> foundDates = FindText(documentProcessor, FechaMovimiento);
                        var newTableRecords = lookupTable.Select("FechaMovimientoBanco = '" + Convert.ToString(row["FechaMovimientoBanco"]) + "' ");
                        if (newTableRecords == null || newTableRecords.Length == 0)
                            continue;

                        foreach (DataRow resultRecord in newTableRecords)
                        {
                            CallBack.FireEvent(new CLS_BackgroundResponseInfo
                            {
                                StepCustom = "SHOWSPLASH",
                                MssgGral = "Por favor, espere un momento",
                                MssgDet = string.Format("Procesando {0} de {1}", index + 1, lookupTable.Rows.Count)
                            });
                            Console.WriteLine(string.Format("{0} de {1}", index + 1, lookupTable.Rows.Count));
                            var ImporteMovimiento = string.Format("{0:n}", Convert.ToDecimal(resultRecord["Importe"]));
                            List<PdfTextSearchResults> foundAmounts = FindText(documentProcessor, ImporteMovimiento);
                            foreach (PdfTextSearchResults itemDates in foundDates)
                            {
                                foreach (PdfTextSearchResults itemAmounts in foundAmounts)
                                {
                                    // A date hit and an amount hit count as the same line when
                                    // they share a page and an identical top coordinate for their
                                    // first rectangle.
                                    if (itemDates.PageNumber == itemAmounts.PageNumber && itemDates.Rectangles[0].Top == itemAmounts.Rectangles[0].Top)
                                    {
                                    }

                                }
                            }
                            index = index + 1;
                        }
                    }
                }
                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "FINISHED",
                    MssgGral = "Proceso Finalizado Correctamente"
                });
            }
            catch (Exception ex)
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "ERROR",
                    MssgError = "MarkPDF: " + ex.Message
                });
            }
        }

        /// <summary>
        /// Expects the Pagina and position columns filled by SearchMovements plus a "marca" column.
        /// Pagina is 1-based, so page 1 maps to Pages[0].
        /// </summary>
        public void MarkPDF(CLS_BackgroundCallBack CallBack, DataTable dt, String filePath)
        {
            try
            {
                try
                {
                    ListFiles = new List<String>();
                    int PaginaDocumento = 0;
                    CallBack.FireEvent(new CLS_BackgroundResponseInfo
                    {
                        StepCustom = "SHOWSPLASH",
                        MssgGral = "Por favor, espere un momento",
                        MssgDet = "Obteniendo información"
                    });
                    using (PdfDocumentProcessor documentProcessor = new PdfDocumentProcessor())
                    {
                        PdfTextSearchParameters textSearchOptions = new PdfTextSearchParameters();
                        textSearchOptions.CaseSensitive = true;
                        textSearchOptions.WholeWords = true;
                        documentProcessor.LoadDocument(filePath);
                        foreach (DataRow row in dt.Rows)
                        {
                            int PaginaBD = Convert.ToInt32(row["Pagina"]);
                            // Rows with a page of 0 or less are skipped and draw nothing.
                            if (PaginaBD <= 0)
                                continue;
                            // Values are parsed from their string form with the current culture,
                            // so they must round-trip through ToString unchanged.
                            float PosicionTop = float.Parse(row["PosicionTop"].ToString());
                            float PosicionLeft = float.Parse(row["PosicionLeft"].ToString());
                            float PosicionAncho = float.Parse(row["PosicionAncho"].ToString());
                            float PosicionAlto = float.Parse(row["PosicionAlto"].ToString());
                            // RectangleF takes x, y, width and height, so Left and Top give the
                            // corner and Ancho and Alto give the size.
                            RectangleF rectangleF = new RectangleF(PosicionLeft, PosicionTop, PosicionAncho, PosicionAlto);
                            SolidBrush brush = new SolidBrush(Color.Red);
                            // CreateGraphics is not given the page number, so the drawing is added
                            // to the row's page after it is drawn.
                            using (PdfGraphics images = documentProcessor.CreateGraphics())
                            {
                                images.DrawString(Convert.ToString(row["marca"]), new Font("Arial", 8), brush, rectangleF);
                                // The 72 by 72 DPI arguments make one drawing unit equal one PDF
                                // point, so stored search coordinates are used without scaling.
                                images.AddToPageForeground(documentProcessor.Document.Pages[PaginaBD - 1], 72, 72);
                            }
                        }
                        PaginaDocumento++;
                        // The date is placed before the file's own extension, whatever its case.
                        string fileNewPDF = Path.ChangeExtension(filePath, null) + DateTime.Now.ToString("yyyyMMdd") + Path.GetExtension(filePath);
                        // For "estado.pdf" the copy is "estado" plus an eight-digit yyyyMMdd stamp
                        // plus ".pdf". The loaded original is not rewritten.
                        documentProcessor.SaveDocument(fileNewPDF);
                        if (File.Exists(fileNewPDF))
                            ListFiles.Add(fileNewPDF);
                    }
                    CallBack.FireEvent(new CLS_BackgroundResponseInfo
                    {
                        StepCustom = "FINISHED",
                        MssgGral = "Proceso Finalizado Correctamente"
                    });
                }
                catch (Exception ex)
                {
                    CallBack.FireEvent(new CLS_BackgroundResponseInfo
                    {
                        StepCustom = "ERROR",
                        MssgError = "MarkPDF: " + ex.Message
                    });
                }
            }
            catch (Exception ex)
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo
                {
                    StepCustom = "ERROR",
                    MssgError = "MarkPDF: " + ex.Message
                });
            }
        }

        /// <summary>
        /// Calls the processor's FindText again and again with the same text, keeping each Found
        /// result, until any other status is returned. A text that never occurs gives an empty
        /// list.
        /// </summary>
        public List<PdfTextSearchResults> FindText(PdfDocumentProcessor documentProcessor, string text)
        {
            try
            {
                List<PdfTextSearchResults> ListPdfTextSearchResults = new List<PdfTextSearchResults>();
                PdfTextSearchResults foundPrev = null;
                do
                {
                    foundPrev = documentProcessor.FindText(text);
                    if (foundPrev.Status == PdfTextSearchStatus.Found)
                        ListPdfTextSearchResults.Add(foundPrev);
                } while (foundPrev.Status == PdfTextSearchStatus.Found);

                return ListPdfTextSearchResults;
            }
            catch (Exception ex)
            {
                throw new Exception("FindText: " + ex.Message);
            }
        }

        /// <summary>
        /// Draws Mark in 8-point Arial inside rectangleF on the given graphics. Placing it on a
        /// page is left to the caller.
        /// </summary>
        private void HighlightResult(PdfGraphics graphics, int Page, RectangleF rectangleF, SolidBrush brush, string Mark)
        {
            graphics.DrawString(Mark, new Font("Arial", 8), brush, rectangleF);
        }

        /// <summary>
        /// Maps 1 to 12 onto Spanish month names, of which callers keep the first three letters: 9
        /// gives "SEP". Any other number fails the array index and is rethrown with a
        /// "GetMonthName: " prefix.
        /// </summary>
        private string GetMonthName(int NumMonth)
        {
            try
            {
                string[] Meses = {
                    "ENERO",
                    "FEBRERO",
                    "MARZO",
                    "ABRIL",
                    "MAYO",
                    "JUNIO",
                    "JULIO",
                    "AGOSTO",
                    "SEPTIEMBRE",
                    "OCTUBRE",
                    "NOVIEMBRE",
                    "DICIEMBRE",
                    };
                return Meses[NumMonth - 1];
            }
            catch (Exception ex)
            {
                throw new Exception("GetMonthName: " + ex.Message);
            }
        }
    }
}
