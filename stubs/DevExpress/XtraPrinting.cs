// Stand-in for DevExpress WinForms (commercial, not available here), written from this program's callers.
// DevExpress.XtraPrinting: export options, and the grid's export to Excel (ClosedXML) and PDF (PDFsharp).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Grid;

namespace DevExpress.XtraPrinting
{
    public enum TextExportMode { Value, Text }
    public enum XlsxExportMode { SingleFile, SingleFilePageByPage, DifferentFiles }

    public class XlsxExportOptions
    {
        public XlsxExportOptions() { }
        public XlsxExportOptions(TextExportMode textExportMode) { TextExportMode = textExportMode; }
        public TextExportMode TextExportMode { get; set; }
        public XlsxExportMode ExportMode { get; set; }
    }
}

namespace DevExpress.XtraGrid
{
    internal static class Export
    {
        /// <summary>Writes the visible columns and all rows as a worksheet; cells hold the displayed text.</summary>
        public static void ToExcel(GridView view, List<GridColumn> cols, string fileName)
        {
            // Cells always get the display text, so a TextExportMode of Value makes no difference
            // in this stub; in DevExpress that mode exports typed cell values instead of text.
            using (var wb = new ClosedXML.Excel.XLWorkbook())
            {
                var ws = wb.Worksheets.Add("Sheet1");
                for (int c = 0; c < cols.Count; c++) ws.Cell(1, c + 1).Value = cols[c].Caption;
                ws.Row(1).Style.Font.Bold = true;
                for (int r = 0; r < view.RowCount; r++)
                    for (int c = 0; c < cols.Count; c++)
                        ws.Cell(r + 2, c + 1).SetValue(view.GetRowCellDisplayText(r, cols[c]));
                if (view.OptionsPrint.PrintFooter && view.OptionsView.ShowFooter) ws.Cell(view.RowCount + 2, 1).Value = view.FooterText();
                if (view.OptionsPrint.AutoWidth) ws.Columns().AdjustToContents();
                wb.SaveAs(fileName);
            }
        }

        /// <summary>Writes the visible columns and all rows as a table over as many landscape pages as needed.</summary>
        public static void ToPdf(GridView view, List<GridColumn> cols, string fileName)
        {
            FontResolver.Install();
            using (var doc = new PdfSharp.Pdf.PdfDocument())
            {
                var font = new PdfSharp.Drawing.XFont("Arial", 7);
                var bold = new PdfSharp.Drawing.XFont("Arial", 7, PdfSharp.Drawing.XFontStyleEx.Bold);
                int row = 0;
                do
                {
                    var page = doc.AddPage();
                    page.Orientation = PdfSharp.PageOrientation.Landscape;
                    using (var g = PdfSharp.Drawing.XGraphics.FromPdfPage(page))
                    {
                        // Every column gets the same width and a fixed 7 point Arial font in this
                        // stub, unlike DevExpress, which prints columns with their own widths and
                        // appearance.
                        double x0 = 30, y = 30, w = (page.Width.Point - 60) / Math.Max(1, cols.Count), h = 11;
                        for (int c = 0; c < cols.Count; c++) g.DrawString(cols[c].Caption ?? "", bold, PdfSharp.Drawing.XBrushes.Black, x0 + c * w, y);
                        y += h;
                        for (; row < view.RowCount && y < page.Height.Point - 30; row++, y += h)
                            for (int c = 0; c < cols.Count; c++)
                                g.DrawString(view.GetRowCellDisplayText(row, cols[c]), font, PdfSharp.Drawing.XBrushes.Black, x0 + c * w, y);
                        if (row >= view.RowCount && view.OptionsPrint.PrintFooter && view.OptionsView.ShowFooter)
                            g.DrawString(view.FooterText(), bold, PdfSharp.Drawing.XBrushes.Black, x0, y);
                    }
                } while (row < view.RowCount);
                doc.Save(fileName);
            }
        }

        /// <summary>PDFsharp finds no fonts by itself off Windows: every face maps to one TrueType file of the system.</summary>
        sealed class FontResolver : PdfSharp.Fonts.IFontResolver
        {
            static bool installed;
            public static void Install()
            {
                if (installed || Environment.OSVersion.Platform == PlatformID.Win32NT) return;
                installed = true;
                if (PdfSharp.Fonts.GlobalFontSettings.FontResolver == null) PdfSharp.Fonts.GlobalFontSettings.FontResolver = new FontResolver();
            }
            static readonly string file = new[] { Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "/usr/share/fonts", "/usr/local/share/fonts" }
                .Where(d => !string.IsNullOrEmpty(d) && Directory.Exists(d))
                .SelectMany(d => Directory.GetFiles(d, "*.ttf", SearchOption.AllDirectories))
                .OrderBy(f => Path.GetFileName(f).Equals("arial.ttf", StringComparison.OrdinalIgnoreCase) ? 0 : Path.GetFileName(f) == "DejaVuSans.ttf" ? 1 : 2)
                .FirstOrDefault();
            public PdfSharp.Fonts.FontResolverInfo ResolveTypeface(string familyName, bool isBold, bool isItalic) => new PdfSharp.Fonts.FontResolverInfo("default", isBold, isItalic);
            public byte[] GetFont(string faceName) => File.ReadAllBytes(file);
        }
    }
}
