/*
 * Locates bank statement amounts inside a PDF, then stamps marks onto it, reporting progress to a
 * background callback. SearchMovements groups the movements table by FechaMovimientoBanco and
 * searches the loaded PDF for each date. It then searches for each amount in number format and
 * writes the page and rectangle of a hit back into that movement's row. MarkPDF later reads those
 * same columns, plus a marca column, draws each mark in red at the stored rectangle, saves a dated
 * copy beside the source and lists it in ListFiles. The public search and mark methods report
 * failures as an ERROR callback event instead of throwing, while FindText and GetMonthName rethrow
 * with their own prefix.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DevExpress.Pdf;
using System.Data;
using LORVAVEX.PROCNASA.BackgroundTask;
using System.Drawing;
using System.Drawing.Imaging;
using ClosedXML;
using ClosedXML.Excel;
using System.IO;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta
{
    public class CLS_PDF
    {
        /// <summary>
        /// Paths of the PDFs written by the last MarkPDF call; it is replaced with a new empty list
        /// at the start of each call and gets an entry only when the saved file exists afterward.
        /// </summary>
        public List<string> ListFiles { get; set; }
        /// <summary>
        /// Backing table for dtSearches, built in the constructor; the search methods write
        /// positions into the caller's table, not into this one.
        /// </summary>
        private DataTable _dtSearches;


        /// <summary>
        /// Tabla para los resultados
        /// </summary>
        public DataTable dtSearches
        {
            get
            {
                return this._dtSearches;
            }
            set
            {
                this._dtSearches = value;
            }
        }

        /// <summary>
        /// Defines the result schema once: Id and Pagina as int, and the top, left, height and
        /// width of a match as float, the same column names SearchMovements fills in the caller's
        /// rows.
        /// </summary>
        public CLS_PDF()
        {
            try
            {
                this._dtSearches = new DataTable();
                this._dtSearches.Columns.Add("Id", typeof(int));
                this._dtSearches.Columns.Add("Pagina", typeof(int));
                this._dtSearches.Columns.Add("PosicionTop", typeof(float));
                this._dtSearches.Columns.Add("PosicionLeft", typeof(float));
                this._dtSearches.Columns.Add("PosicionAlto", typeof(float));
                this._dtSearches.Columns.Add("PosicionAncho", typeof(float));

            }
            catch (Exception ex)
            {
                throw new Exception($"CLS_PDF: {ex.Message}");
            }
        }

        /// <summary>
        /// Busca en el pdf los importes del DataTable y guarda en cada fila la posición encontrada
        /// </summary>
        /// <param name="dt">DataTable con los movimientos</param>
        /// <param name="filePath">pdf que será fuente</param>
        public void SearchMovements(LORVAVEX.PROCNASA.BackgroundTask.CLS_BackgroundCallBack CallBack, DataTable dt, string filePath)
        {
            try
            {
                // Start time for the elapsed log at the end; the first SHOWSPLASH event tells the
                // caller work has begun before the PDF is even loaded.
                DateTime date = DateTime.Now;
                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = @"Por favor, espere un momento",
                    MssgDet = "Obteniendo información"
                });

                // The processor holds the loaded document for every search below and is disposed
                // when the block ends; repeated FindText calls on this same processor are what
                // step through successive matches.
                using (DevExpress.Pdf.PdfDocumentProcessor pdfProc = new DevExpress.Pdf.PdfDocumentProcessor())
                {
                    // Specify search options.
                    PdfTextSearchParameters searchParams = new PdfTextSearchParameters();
                    // Do a case-sensitive search.
                    searchParams.CaseSensitive = true;
                    // Search partial matches.
                    searchParams.WholeWords = false;

                    // Load a PDF document.
                    pdfProc.LoadDocument(filePath);

                    #region Agrupar fecha del archivo excel
                    // One row per distinct FechaMovimientoBanco value: rows are grouped by the raw
                    // cell value and the first of each group kept, so 40 movements spread over 3
                    // dates yield 3 rows. CopyToDataTable throws on an empty sequence, so an empty
                    // dt ends in the ERROR event.
                    var groupedDataDates = dt.AsEnumerable()
                    .GroupBy(r => new
                    {
                        FECHA = r["FechaMovimientoBanco"]
                    }).Select(g => g.OrderBy(r => r["FechaMovimientoBanco"]).First()).CopyToDataTable();
                    #endregion
                    Dictionary<string, List<PdfTextSearchResults>> foundTextByDate = new Dictionary<string, List<PdfTextSearchResults>>();
                    int cont = 0;

                    #region Iterar en archivo excel por fecha agrupada
                    foreach (DataRow rowExcel in groupedDataDates.Rows)
                    {
                        // The cell is turned into text and parsed back with the current culture,
                        // so a value that does not parse raises the ERROR event.
                        DateTime fecha = DateTime.Parse(Convert.ToString(rowExcel["FechaMovimientoBanco"]));
                        // Builds the date as the statement prints it: two-digit day, first three
                        // letters of the Spanish month name, two-digit year, so day 5 of month 3
                        // becomes 05-MAR- followed by the year's last two digits.
                        String SearchDate = fecha.ToString("dd") + "-" + GetMonthName(fecha.Month).Substring(0, 3) + "-" + fecha.ToString("yy");
                        this.FindText(pdfProc, SearchDate);

                        #region Filtrar por importe de archivo excel e iterar
                        DataRow[] groupedData;
                        // Gets every movement of this date through a DataTable filter expression
                        // comparing against the same text form of the date, so each row is visited
                        // within its own date group.
                        groupedData = dt.Select("FechaMovimientoBanco = '" + Convert.ToString(rowExcel["FechaMovimientoBanco"]) + "' ");
                        if (groupedData != null && groupedData.Length > 0)
                        {
                            foreach (DataRow foundRow in groupedData)
                            {
                                // The counter cont runs across the whole table, not per date, so
                                // the message climbs from 1 to dt.Rows.Count over all groups.
                                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                                {
                                    StepCustom = "SHOWSPLASH",
                                    MssgGral = @"Por favor, espere un momento",
                                    MssgDet = $"Procesando {cont + 1} de {dt.Rows.Count}"
                                });
                                Console.WriteLine($"{cont + 1} de {dt.Rows.Count}");
                                // Amount text to look for, formatted with the current culture's n
                                // pattern and two decimals; with comma grouping and dot decimals,
                                // 1234.5 becomes 1,234.50.
                                string index = string.Format("{0:n}", Convert.ToDecimal(foundRow["Importe"]));

                                // Each hit overwrites the previous one, so the row ends up with
                                // the position of the last occurrence found; with no hit the row's
                                // Pagina and position columns keep whatever they held before.
                                foreach (PdfTextSearchResults result in this.FindText(pdfProc, index))
                                {
                                    foundRow["Pagina"] = result.PageNumber;
                                    // Only the first rectangle of the hit is stored.
                                    foundRow["PosicionTop"] = result.Rectangles[0].Top;
                                    foundRow["PosicionLeft"] = result.Rectangles[0].Left;
                                    foundRow["PosicionAlto"] = result.Rectangles[0].Height;
                                    foundRow["PosicionAncho"] = result.Rectangles[0].Width;
                                }
                                cont++;
                            }
                        }
                        #endregion

                    }
                    #endregion

                    var minutes = (DateTime.Now - date).Minutes;
                    Console.WriteLine($"Terminado en: {minutes} minutos");
                }

                // FINISHED is sent only after every date group has been processed and the
                // processor disposed.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "FINISHED",
                    MssgGral = @"Proceso Finalizado Correctamente"
                });

            }
            catch (Exception ex)
            {
                // Any failure, including one rethrown by FindText or GetMonthName, becomes an
                // ERROR event carrying the message and the method returns normally; rows already
                // updated keep their new values.
                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "ERROR",
                    MssgError = @"MarkPDF: " + ex.Message
                });
            }
        }

        /// <summary>
        /// Busca en el pdf las fechas y los importes de la tabla de consulta
        /// </summary>
        public void Search(LORVAVEX.PROCNASA.BackgroundTask.CLS_BackgroundCallBack CallBack, DataTable lookupTable,
                                 List<string> fieldList, string filePath)
        {
            // Walks the same date groups and amount searches as SearchMovements and compares date
            // hits with amount hits page by page, reporting progress through the callback; nothing
            // is written back to lookupTable.
            try
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "SHOWSPLASH",
                    MssgGral = @"Por favor, espere un momento",
                    MssgDet = "Obteniendo información"
                });

                using (DevExpress.Pdf.PdfDocumentProcessor pdfProc = new DevExpress.Pdf.PdfDocumentProcessor())
                {
                    // Specify search options.
                    PdfTextSearchParameters searchParams = new PdfTextSearchParameters();
                    // Do a case-sensitive search.
                    searchParams.CaseSensitive = true;
                    // Search whole words.
                    searchParams.WholeWords = true;

                    // Load a PDF document.
                    pdfProc.LoadDocument(filePath);


                    // Same per-date grouping as SearchMovements: one representative row per
                    // distinct FechaMovimientoBanco, and an empty lookupTable throws here.
                    var groupedDataDates = lookupTable.AsEnumerable()
                .GroupBy(r => new
                {
                    FECHA = r["FechaMovimientoBanco"]
                }).Select(g => g.OrderBy(r => r["FechaMovimientoBanco"]).First()).CopyToDataTable();

                    Dictionary<string, List<PdfTextSearchResults>> foundTextByDate = new Dictionary<string, List<PdfTextSearchResults>>();


                    int cont = 0;
                    foreach (DataRow row in groupedDataDates.Rows)
                    {
                        DateTime fecha = DateTime.Parse(Convert.ToString(row["FechaMovimientoBanco"]));
                        String SearchDate = fecha.ToString("dd") + "-" + GetMonthName(fecha.Month).Substring(0, 3) + "-" + fecha.ToString("yy");
                        // Every hit of the date text in the PDF, kept so that amount hits can be
                        // matched against it by page.
                        List<PdfTextSearchResults> listDate = this.FindText(pdfProc, SearchDate);


                        DataRow[] groupedData;
                        groupedData = lookupTable.Select("FechaMovimientoBanco = '" + Convert.ToString(row["FechaMovimientoBanco"]) + "' ");


                        if (groupedData != null && groupedData.Length > 0)
                        {
                            foreach (DataRow foundRow in groupedData)
                            {
                                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                                {
                                    StepCustom = "SHOWSPLASH",
                                    MssgGral = @"Por favor, espere un momento",
                                    MssgDet = $"Procesando {cont + 1} de {lookupTable.Rows.Count}"
                                });


                                Console.WriteLine($"{cont + 1} de {lookupTable.Rows.Count}");

                                // Amount formatted with the culture's n pattern, exactly as
                                // SearchMovements does.
                                string currentField = string.Format("{0:n}", Convert.ToDecimal(foundRow["Importe"]));

                                // Find a text fragment.
                                List<PdfTextSearchResults> list = this.FindText(pdfProc, currentField);

                                // Obtain the position where desired text occurs.
                                foreach (PdfTextSearchResults resultDate in listDate)
                                {
                                    foreach (PdfTextSearchResults result in list)
                                    {
                                        // Every date hit is checked against every amount hit, so 4
                                        // date hits and 3 amount hits mean 12 page comparisons for
                                        // one movement.
                                        if (resultDate.PageNumber == result.PageNumber)
                                        {
                                            double itemTop = resultDate.Rectangles[0].Top;
                                            double itemSec = result.Rectangles[0].Top;
                                        }
                                    }
                                }

                                cont++;
                            }

                        }
                    }
                }

                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "FINISHED",
                    MssgGral = @"Proceso Finalizado Correctamente"
                });

            }
            catch (Exception ex)
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "ERROR",
                    MssgError = @"MarkPDF: " + ex.Message
                });
            }
        }

        /// <summary>
        /// Método que resalta el texto encontrado en el pdf mediante la posición del texto
        /// </summary>
        /// <param name="dt">DataTable con la información</param>
        /// <param name="filePath">Ruita del pdf original a modificar</param>
        public void MarkPDF(LORVAVEX.PROCNASA.BackgroundTask.CLS_BackgroundCallBack CallBack, DataTable dt, string filePath)
        {
            try
            {
                try
                {
                    // ListFiles is reset first, so after a call it holds only this run's output,
                    // or stays empty when saving fails.
                    ListFiles = new List<string>();
                    int cont = 0;
                    CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                    {
                        StepCustom = "SHOWSPLASH",
                        MssgGral = @"Por favor, espere un momento",
                        MssgDet = "Obteniendo información"
                    });

                    // Create a new document processor.
                    using (DevExpress.Pdf.PdfDocumentProcessor pdfProc = new DevExpress.Pdf.PdfDocumentProcessor())
                    {
                        // Specify search options.
                        PdfTextSearchParameters searchParams = new PdfTextSearchParameters();
                        // Do a case-sensitive search.
                        searchParams.CaseSensitive = true;
                        // Search whole words.
                        searchParams.WholeWords = true;

                        // Load a PDF document.
                        pdfProc.LoadDocument(filePath);

                        //iterar el datatable result y pintar el pdf cada fila del resultado
                        foreach (DataRow row in dt.Rows)
                        {
                            // Rows with Pagina 0 or less count as not found and are skipped; a
                            // DBNull Pagina makes Convert.ToInt32 throw and ends in the ERROR
                            // event.
                            if (Convert.ToInt32(row["Pagina"]) > 0)
                            {
                                // Positions are read back through their text form with float.Parse
                                // and the current culture, so the stored values must print as
                                // numbers that culture can parse.
                                float TOP = float.Parse(row["PosicionTop"].ToString());
                                float LEFT = float.Parse(row["PosicionLeft"].ToString());
                                float ANCHO = float.Parse(row["PosicionAncho"].ToString());
                                float ALTO = float.Parse(row["PosicionAlto"].ToString());
                                // RectangleF takes x, y, width, height, hence left and top first
                                // and the stored width before the height.
                                System.Drawing.RectangleF rectangleF = new System.Drawing.RectangleF(LEFT, TOP, ANCHO, ALTO);
                                SolidBrush brush = new SolidBrush(Color.Red);

                                // A fresh graphics object per row: the marca text is drawn in
                                // 8-point Arial red inside the stored rectangle and then placed in
                                // front of the page's existing content.
                                using (PdfGraphics graphics = pdfProc.CreateGraphics())
                                {
                                    graphics.DrawString(Convert.ToString(row["marca"]), new Font("Arial", 8), brush, rectangleF);
                                    // Pagina is 1-based as returned by the search, so 1 is
                                    // subtracted to index Pages; a page number beyond the
                                    // document's page count throws.
                                    graphics.AddToPageForeground(pdfProc.Document.Pages[Convert.ToInt32(row["Pagina"]) - 1], 72, 72);
                                }
                            }

                        }
                        cont++;

                        // Save the updated document to another PDF file.
                        string path = Path.Combine(Path.GetDirectoryName(filePath), Path.GetFileNameWithoutExtension(filePath) + DateTime.Now.ToString("yyyyMMdd") + Path.GetExtension(filePath));
                        // The copy is written next to the source with today's yyyyMMdd appended to
                        // the base name, so estado.pdf becomes estado followed by eight date
                        // digits and .pdf; a second run on the same day writes to the same path.
                        pdfProc.SaveDocument(path);
                        // Only a file confirmed on disk is handed back to the caller.
                        if (File.Exists(path))
                        {
                            ListFiles.Add(path);
                        }
                    }

                    CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                    {
                        StepCustom = "FINISHED",
                        MssgGral = @"Proceso Finalizado Correctamente"
                    });

                }
                catch (Exception ex)
                {
                    CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                    {
                        StepCustom = "ERROR",
                        MssgError = @"MarkPDF: " + ex.Message
                    });
                }
            }
            catch (Exception ex)
            {
                CallBack.FireEvent(new CLS_BackgroundResponseInfo()
                {
                    StepCustom = "ERROR",
                    MssgError = @"MarkPDF: " + ex.Message
                });
            }
        }

        /// <summary>
        /// Busca en un documento de texto los caracteres solicitados, retorna una lista con los resultados encontrados
        /// </summary>
        /// <param name="documentProcessor">Cargador del documento PDF</param>
        /// <param name="text">Texto a buscar</param>
        /// <returns></returns>
        public List<PdfTextSearchResults> FindText(DevExpress.Pdf.PdfDocumentProcessor documentProcessor, string text)
        {
            try
            {
                // Calls the processor's FindText again and again with the same text, adding each
                // result whose status is Found and stopping at the first that is not; the list is
                // empty when the text never occurs.
                List<PdfTextSearchResults> listTextFound = new List<PdfTextSearchResults>();

                DevExpress.Pdf.PdfTextSearchResults foundText = null;
                do
                {
                    // Find all occurrences of the specified string.
                    foundText = documentProcessor.FindText(text);
                    // Obtain the position where desired text occurs.
                    if (foundText.Status == PdfTextSearchStatus.Found)
                        listTextFound.Add(foundText);

                } while (foundText.Status == PdfTextSearchStatus.Found);

                return listTextFound;
            }
            catch (Exception ex)
            {
                throw new Exception($"FindText: {ex.Message}");
            }
        }

        /// <summary>
        /// Draws Mark in 8-point Arial with the given brush inside the rectangle, the same drawing
        /// MarkPDF does inline; the graphics still have to be added to a page by the caller.
        /// </summary>
        private void HighlightResult(PdfGraphics graphics, int Page, RectangleF rectangleF, SolidBrush brush, string Mark)
        {
            graphics.DrawString(Mark, new Font("Arial", 8), brush, rectangleF);
        }

        /// <summary>
        /// Maps 1 to 12 onto upper-case Spanish month names, so 3 gives MARZO; any other number
        /// indexes outside the array and is rethrown with the GetMonthName prefix.
        /// </summary>
        private string GetMonthName(int NumMonth)
        {
            try
            {
                string[] Meses =
                {
                "ENERO","FEBRERO","MARZO","ABRIL","MAYO","JUNIO","JULIO","AGOSTO","SEPTIEMBRE","OCTUBRE","NOVIEMBRE","DICIEMBRE"
            };

                return Meses[NumMonth - 1];

            }
            catch (Exception ex)
            {
                throw new Exception($"GetMonthName: {ex.Message}");
            }
        }
    }

    /// <summary>
    /// Clase tipo campo
    /// utilizada para seleccionar el tipo de dato correcto
    /// </summary>
    public class CLS_FieldType
    {
        /// <summary>
        /// Nombre del campo
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Tipo de dato del campo
        /// </summary>
        public string DataType { get; set; }

        /// <summary>
        /// Formato del campo
        /// </summary>
        public string Format { get; set; }


    }
}
