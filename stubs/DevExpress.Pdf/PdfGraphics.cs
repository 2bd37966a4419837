// Stand-in for DevExpress.Pdf (commercial, not available here), handing on to PdfPig and PDFsharp.
// PdfGraphics records drawing in world units (origin top-left, y down) and puts it on a page with
// PDFsharp when AddToPageForeground names the page and the units per inch.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using PdfSharp.Drawing;

namespace DevExpress.Pdf
{
    public class PdfGraphics : IDisposable
    {
        readonly List<Action<XGraphics, double>> ops = new List<Action<XGraphics, double>>();

        internal PdfGraphics() { Drawing.FontResolver.Install(); }

        public void DrawString(string text, Font font, Brush brush, PointF point) =>
            ops.Add((g, dpi) => g.DrawString(text ?? "", ToXFont(font, dpi), ToXBrush(brush), point.X, point.Y, XStringFormats.TopLeft));

        public void DrawString(string text, Font font, Brush brush, RectangleF layout) =>
            ops.Add((g, dpi) => g.DrawString(text ?? "", ToXFont(font, dpi), ToXBrush(brush),
                new XRect(layout.X, layout.Y, layout.Width, layout.Height), XStringFormats.TopLeft));

        public void FillRectangle(Brush brush, RectangleF rect) =>
            ops.Add((g, dpi) => g.DrawRectangle(ToXBrush(brush), rect.X, rect.Y, rect.Width, rect.Height));

        /// <summary>Draws what was recorded over the page's content, one world unit being 1/dpi inch, and clears it.</summary>
        public void AddToPageForeground(PdfPage page, float dpiX, float dpiY)
        {
            using (var g = XGraphics.FromPdfPage(page.Inner, XGraphicsPdfPageOptions.Append))
            {
                g.ScaleTransform(72.0 / dpiX, 72.0 / dpiY);
                foreach (var op in ops) op(g, dpiY);
            }
            ops.Clear();
            page.Owner.Changed();
        }

        public void Dispose() => ops.Clear();

        // A pixel is one world unit; other units are converted through points.
        static XFont ToXFont(Font f, double dpi) =>
            new XFont(f.Name, f.Unit == GraphicsUnit.Pixel ? f.Size : f.SizeInPoints * dpi / 72, (XFontStyleEx)(int)f.Style);

        static XBrush ToXBrush(Brush b) =>
            b is SolidBrush s ? new XSolidBrush(XColor.FromArgb(s.Color.A, s.Color.R, s.Color.G, s.Color.B)) : XBrushes.Black;
    }
}

namespace DevExpress.Pdf.Drawing
{
    /// <summary>PDFsharp finds no fonts by itself off Windows: every family maps to DejaVu Sans (fonts-dejavu-core).</summary>
    sealed class FontResolver : PdfSharp.Fonts.IFontResolver
    {
        const string Dir = "/usr/share/fonts/truetype/dejavu/";

        internal static void Install()
        {
            lock (typeof(FontResolver))
                if (PdfSharp.Fonts.GlobalFontSettings.FontResolver == null)
                    PdfSharp.Fonts.GlobalFontSettings.FontResolver = new FontResolver();
        }

        public PdfSharp.Fonts.FontResolverInfo ResolveTypeface(string familyName, bool isBold, bool isItalic) =>
            isBold && File.Exists(Dir + "DejaVuSans-Bold.ttf")
                ? new PdfSharp.Fonts.FontResolverInfo("DejaVuSans-Bold", false, isItalic)
                : new PdfSharp.Fonts.FontResolverInfo("DejaVuSans", isBold, isItalic);

        public byte[] GetFont(string faceName) => File.ReadAllBytes(Dir + faceName + ".ttf");
    }
}
