/*
 * Tests the PDF search-and-mark classes on statements written on the fly with PDFsharp and read
 * back with DevExpress's PdfDocumentProcessor. Movements supplies the numbered amounts to look
 * for. Searcher wires a callback that appends every progress response to a list the test inspects.
 * In the first test MarkPDF runs after FindDataTable on the same object, and each mark is expected
 * beside the match its Id names. The last test instead sets PDFSearchResults by hand, so it marks
 * without searching.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using DevExpress.Pdf;
using LORVAVEX.PROCNASA.BackgroundTask;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.PDFUtility;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.PDFUtility;
using PdfSharp.Drawing;
using Xunit;

namespace ContaNET.Tests
{
    public class PdfTests
    {
        // A statement page written with PDFsharp: one movement per line.
        static string MakeStatement(params string[] lines) => MakeStatementPages(lines);

        // A statement of several pages, one array of lines each.
        static string MakeStatementPages(params string[][] pages)
        {
            var doc = new PdfSharp.Pdf.PdfDocument();
            // Called before the first XFont is built, because making the font needs a resolver
            // already in place.
            CreateGraphicsFonts();
            foreach (var lines in pages)
                using (var g = XGraphics.FromPdfPage(doc.AddPage()))
                {
                    var font = new XFont("Arial", 10);
                    // Line i is drawn at x 60 and y 100 + 20·i points, so the third line sits at y
                    // 140.
                    for (int i = 0; i < lines.Length; i++) g.DrawString(lines[i], font, XBrushes.Black, 60, 100 + 20 * i);
                }
            // The GUID keeps each statement in its own temporary file.
            string path = Path.Combine(Path.GetTempPath(), "edo" + Guid.NewGuid().ToString("N") + ".pdf");
            doc.Save(path);
            return path;
        }

        // The stand-in's graphics install the font resolver PDFsharp needs off Windows.
        static void CreateGraphicsFonts() { using (new PdfDocumentProcessor().CreateGraphics()) { } }

        static DataTable Movements(params double[] amounts)
        {
            var dt = new DataTable();
            dt.Columns.Add("No", typeof(int));
            dt.Columns.Add("Importe", typeof(double));
            // No counts from 1, so Movements(1500.5, 12) gives the rows (1, 1500.5) and (2, 12).
            for (int i = 0; i < amounts.Length; i++) dt.Rows.Add(i + 1, amounts[i]);
            return dt;
        }

        /// <summary>
        /// Every callback response lands in events. The single numeric field with format N2 makes
        /// 1500.5 be looked for as the text 1,500.50 the statement holds.
        /// </summary>
        static CLS_PDF Searcher(List<LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo> events)
        {
            var cb = new CLS_BackgroundCallBack();
            cb.GralCallBack += (s, e) => events.Add(e.Response);
            return new CLS_PDF
            {
                CallBack = cb,
                keyFieldName = "",
                Fields = new List<CLS_PDFUtility.Field> { new CLS_PDFUtility.Field { Name = "Importe", Type = CLS_PDFUtility.FieldType.Numero, Format = "N2" } }
            };
        }

        [Fact]
        public void SearchFindsAmountsAndMarkLandsBesideEach()
        {
            // Only the first and third amounts are asked for, so the line holding 230.00 must
            // yield no result.
            string pdf = MakeStatement("01/03 DEPOSITO 1,500.50", "02/03 CHEQUE 230.00", "03/03 COMISION 12.00");
            var events = new List<LORVAVEX.EVRERA.BackgroundTask.CLS_BackgroundResponseInfo>();
            var p = Searcher(events);
            p.FindDataTable(pdf, Movements(1500.5, 12));
            Assert.DoesNotContain(events, e => e.StepCustom == "ERROR");
            Assert.Equal("Busqueda finalizada", events[events.Count - 1].MssgGral);
            // One result per asked row, in the table's order.
            Assert.Equal(new[] { 1, 2 }, p.PDFSearchResults.ConvertAll(r => r.Order).ToArray());

            // ChangeExtension turns edoX.pdf into edoX.marked.pdf beside the source.
            string marked = Path.ChangeExtension(pdf, ".marked.pdf");
            // Derecha places each label to the right of its match.
            var mark = new MarkStyle { TextFont = "Arial", TextSize = 8, TextColor = Color.Red.ToArgb(), Position = CLS_PDFUtility.Posicion.Derecha };
            p.MarkPDF(pdf, marked, new List<CLS_MarkingConfiguration_Info>
            {
                new CLS_MarkingConfiguration_Info { Id = 1, Text = "OK1", Mark = mark },
                new CLS_MarkingConfiguration_Info { Id = 2, Text = "OK2", Mark = mark },
            });
            // The FINISHED response carries the output path in StrValue.
            Assert.Contains(events, e => e.StepCustom == "FINISHED" && e.StrValue == marked);

            using (var check = new PdfDocumentProcessor())
            {
                check.LoadDocument(marked);
                foreach (var (amount, label) in new[] { ("1,500.50", "OK1"), ("12.00", "OK2") })
                {
                    var hit = check.FindText(amount).Rectangles[0];
                    var m = check.FindText(label);
                    Assert.Equal(PdfTextSearchStatus.Found, m.Status);
                    // The label's left edge must fall between 1 point before and 3 points after
                    // the amount's right edge, and its top within 4 points of the amount's top.
                    Assert.InRange(m.Rectangles[0].Left, hit.Left + hit.Width - 1, hit.Left + hit.Width + 3);
                    Assert.InRange(m.Rectangles[0].Top, hit.Top - 4, hit.Top + 4);
                }
            }
        }

        // A text field's value is searched as it is written; an amount takes its format.
        [Fact]
        public void TextFieldValueIsKeptAsWritten()
        {
            // A Texto value ignores the format, while a Numero value is parsed and formatted, so
            // "12" with N2 becomes 12.00.
            Assert.Equal("DEPOSITO", CLS_PDFUtility.GetFormat("DEPOSITO", "N2", CLS_PDFUtility.FieldType.Texto));
            Assert.Equal("12.00", CLS_PDFUtility.GetFormat("12", "N2", CLS_PDFUtility.FieldType.Numero));
        }

        // The marking search of one statement keeps its matches, with their pages, down to the last page.
        [Fact]
        public void MarkingSearchFindsAmountsOnEveryPage()
        {
            // Each page holds one line, so each match must report its own page.
            string pdf = MakeStatementPages(new[] { "01/03 DEPOSITO 1,500.50" }, new[] { "02/03 CHEQUE 230.00" });
            var m = new LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer.PDFUtility.CLS_MarkingPDF
            {
                CallBack = new CLS_BackgroundCallBack(),
                keyFieldName = "",
                Fields = new List<CLS_PDFUtility.Field> { new CLS_PDFUtility.Field { Name = "Importe", Type = CLS_PDFUtility.FieldType.Numero, Format = "N2" } }
            };
            m.FindDataTable(pdf, "", Movements(1500.5, 230));
            // (Id, Page) pairs: row 1 is found on page 1 and row 2 on page 2, so the match on the
            // last page is kept.
            Assert.Equal(new[] { (1, 1), (2, 2) }, m.PDFSearchResults.ConvertAll(r => (r.Id, r.Page)).ToArray());
        }

        // The statement marking writes each row's mark on its stored page of the dated copy.
        [Fact]
        public void StatementMarkIsWrittenOnTheCopy()
        {
            string pdf = MakeStatementPages(new[] { "01/03 DEPOSITO 1,500.50" }, new[] { "02/03 CHEQUE 230.00" });
            var dt = new DataTable();
            // Page and position columns are float, and the mark text is a string column.
            foreach (var c in new[] { "Pagina", "PosicionTop", "PosicionLeft", "PosicionAncho", "PosicionAlto" }) dt.Columns.Add(c, typeof(float));
            dt.Columns.Add("marca", typeof(string));
            // A single mark on page 2, at top 300 and left 300, in a 100 by 20 box.
            dt.Rows.Add(2, 300, 300, 100, 20, "MK7");
            var marker = new LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta.CLS_PDF();
            marker.MarkPDF(new CLS_BackgroundCallBack(), dt, pdf);
            using (var check = new PdfDocumentProcessor())
            {
                // The marker must produce exactly one copy, and that copy is the file checked.
                check.LoadDocument(Assert.Single(marker.ListFiles));
                var m = check.FindText("MK7");
                Assert.Equal(PdfTextSearchStatus.Found, m.Status);
                // The mark lands on page 2, the row's Pagina, not on page 1.
                Assert.Equal(2, m.PageNumber);
            }
        }

        // A row mark's left label ends at the row's left edge (x = 50), on the page, not a page width further left.
        [Fact]
        public void RowMarkLeftLabelEndsAtRowEdge()
        {
            string pdf = MakeStatementPages(new[] { "01/03 DEPOSITO 1,500.50" });
            var dt = new DataTable();
            // The columns are untyped, so every value is stored as text, including the color
            // number.
            foreach (var c in new[] { "No", "LugarMarca", "Posicion", "TipoMarca", "Marca", "Color", "PosicionPDF", "ColorFila" }) dt.Columns.Add(c);
            dt.Rows.Add(1, "Fila", "Izquierda", "No aplica", "MKL", Color.Black.ToArgb(), 0, 0);
            // The match is given directly at page 1, left 300, width 60, so MarkPDF runs with no
            // search before it.
            var p = new CLS_PDFProcessor { ListFiles = new List<string>(), PDFSearchResults = new List<CLS_PDFSearchResult_Info>
                { new CLS_PDFSearchResult_Info { Id = 1, Page = 1, Top = 700, Left = 300, Width = 60, Height = 12, ItIsValid = true } } };
            string marked = Path.ChangeExtension(pdf, ".marked.pdf");
            p.MarkPDF(new CLS_BackgroundCallBack(), dt, pdf, marked);
            using (var check = new PdfDocumentProcessor())
            {
                check.LoadDocument(marked);
                var m = check.FindText("MKL");
                Assert.Equal(PdfTextSearchStatus.Found, m.Status);
                // The label must start on the page (0 or more) and before x 50.
                Assert.InRange(m.Rectangles[0].Left, 0, 49);
            }
        }
    }
}
