// Stand-in for DevExpress.Pdf (commercial, not available here), handing on to PdfPig and PDFsharp.
// PDFsharp holds the document (load, add/delete pages, draw, save); PdfPig reads the text and the word
// positions of its current state. Page numbers are 1-based; positions are PDF points, origin bottom-left.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using PdfSharp.Pdf.IO;
using Sharp = PdfSharp.Pdf;

namespace DevExpress.Pdf
{
    public class PdfDocumentProcessor : IDisposable
    {
        Sharp.PdfDocument doc;     // PDFsharp saves a document only once: it is reopened from bytes after each save
        byte[] bytes;              // the current state, null while doc holds unsaved changes
        string createdPath, lastText;
        List<PageText> text;
        Sharp.PdfDocument importCopy;
        int searchPage, searchPos, wordPage, wordIndex;

        public PdfDocument Document { get; private set; }

        public void LoadDocument(string path) => Open(null, File.ReadAllBytes(path), null);

        /// <summary>Starts a document with no pages; it is written to <paramref name="path"/> when closed.</summary>
        public void CreateEmptyDocument(string path) => Open(new Sharp.PdfDocument(), null, path);

        void Open(Sharp.PdfDocument newDoc, byte[] data, string path)
        {
            CloseDocument();
            doc = newDoc; bytes = data;
            createdPath = path;
            Document = new PdfDocument(this);
        }

        internal Sharp.PdfDocument Doc => doc ?? (doc = PdfReader.Open(new MemoryStream(bytes), PdfDocumentOpenMode.Modify));

        internal void Changed()
        {
            bytes = null; text = null; importCopy = null; lastText = null;
            wordPage = wordIndex = 0;
        }

        byte[] Snapshot()
        {
            if (bytes == null)
            {
                var ms = new MemoryStream();
                if (doc.PageCount > 0) doc.Save(ms, false); else WriteEmpty(ms);
                doc.Dispose(); doc = null;
                bytes = ms.ToArray();
            }
            return bytes;
        }

        /// <summary>PDFsharp saves no document without pages: such a one is written here (catalog and empty page tree).</summary>
        static void WriteEmpty(Stream s)
        {
            var objs = new[] { "1 0 obj <</Type/Catalog/Pages 2 0 R>> endobj\n", "2 0 obj <</Type/Pages/Kids[]/Count 0>> endobj\n" };
            var sb = new System.Text.StringBuilder("%PDF-1.4\n");
            var xref = "xref\n0 3\n0000000000 65535 f \n";
            foreach (var o in objs) { xref += sb.Length.ToString("D10") + " 00000 n \n"; sb.Append(o); }
            sb.Append(xref + "trailer <</Size 3/Root 1 0 R>>\nstartxref\n" + (sb.Length) + "\n%%EOF\n");
            var b = System.Text.Encoding.ASCII.GetBytes(sb.ToString());
            s.Write(b, 0, b.Length);
        }

        /// <summary>A copy of the current state opened for import: PDFsharp copies pages only from such a document.</summary>
        internal Sharp.PdfDocument ImportCopy() =>
            importCopy ?? (importCopy = PdfReader.Open(new MemoryStream(Snapshot()), PdfDocumentOpenMode.Import));

        List<PageText> Text
        {
            get
            {
                if (text == null)
                    using (var pig = UglyToad.PdfPig.PdfDocument.Open(Snapshot()))
                        text = pig.GetPages().Select(p => new PageText(p)).ToList();
                return text;
            }
        }

        public void SaveDocument(string path) => File.WriteAllBytes(path, Snapshot());

        public void CloseDocument()
        {
            if (Document == null) return;
            if (createdPath != null) SaveDocument(createdPath);
            doc?.Dispose();
            doc = null; Document = null; createdPath = null;
            Changed();
        }

        public void Dispose() => CloseDocument();

        public void DeletePage(int pageNumber)
        {
            Doc.Pages.RemoveAt(pageNumber - 1);
            Document.Pages.List.RemoveAt(pageNumber - 1);
            Changed();
        }

        public PdfGraphics CreateGraphics() => new PdfGraphics();

        /// <summary>The text of a page, lines split by CR LF; empty for a number outside the document.</summary>
        public string GetPageText(int pageNumber) =>
            pageNumber >= 1 && pageNumber <= Text.Count ? Text[pageNumber - 1].Text : "";

        /// <summary>The text of the page's characters between two points: characters whose line box covers the
        /// points' height span and whose box overlaps the span of their x values.</summary>
        public string GetText(PdfDocumentPosition start, PdfDocumentPosition end)
        {
            if (start.PageNumber < 1 || start.PageNumber > Text.Count) return "";
            var page = Text[start.PageNumber - 1];
            double x0 = Math.Min(start.Point.X, end.Point.X), x1 = Math.Max(start.Point.X, end.Point.X);
            double y0 = Math.Min(start.Point.Y, end.Point.Y), y1 = Math.Max(start.Point.Y, end.Point.Y);
            var sb = new System.Text.StringBuilder();
            int last = -1;
            for (int i = 0; i < page.Text.Length; i++)
            {
                var g = page.Glyphs[i];
                if (g == null || g.Bottom > y1 || g.Top <= y0 || g.Right <= x0 || g.Left >= x1) continue;
                if (last >= 0 && i > last + 1) sb.Append(page.Text.IndexOf('\n', last, i - last) >= 0 ? "\r\n" : " ");
                sb.Append(page.Text[i]);
                last = i;
            }
            return sb.ToString();
        }

        /// <summary>Finds the next occurrence (case-insensitive, also inside words) after the previous hit of the
        /// same text; after NotFound the next search starts again at the first page.</summary>
        public PdfTextSearchResults FindText(string text) => FindText(text, new PdfTextSearchParameters());

        /// <summary>The same, in the case given, and with WholeWords only where no letter or digit touches the hit.</summary>
        public PdfTextSearchResults FindText(string text, PdfTextSearchParameters parameters)
        {
            if (text != lastText) { lastText = text; searchPage = searchPos = 0; }
            for (; !string.IsNullOrEmpty(text) && searchPage < Text.Count; searchPage++, searchPos = 0)
            {
                var page = Text[searchPage];
                int i = searchPos - 1;
                do i = page.Text.IndexOf(text, i + 1, parameters.CaseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase);
                while (i >= 0 && parameters.WholeWords && (i > 0 && char.IsLetterOrDigit(page.Text[i - 1]) ||
                    i + text.Length < page.Text.Length && char.IsLetterOrDigit(page.Text[i + text.Length])));
                if (i < 0) continue;
                searchPos = i + text.Length;
                var rects = page.Glyphs.Skip(i).Take(text.Length).Where(g => g != null)
                    .GroupBy(g => g.Line).Select(PageText.Bounds).ToList();
                return new PdfTextSearchResults(PdfTextSearchStatus.Found, searchPage + 1, rects);
            }
            lastText = null;
            return new PdfTextSearchResults(PdfTextSearchStatus.NotFound, 0, new List<PdfOrientedRectangle>());
        }

        /// <summary>The next word in reading order over all pages, or null after the last one.</summary>
        public PdfPageWord NextWord()
        {
            for (; wordPage < Text.Count; wordPage++, wordIndex = 0)
                if (wordIndex < Text[wordPage].Words.Count)
                {
                    var w = Text[wordPage].Words[wordIndex++];
                    return new PdfPageWord(wordPage + 1, w.Item1, PageText.Bounds(w.Item2));
                }
            return null;
        }
    }

    public class PdfDocument
    {
        internal PdfDocument(PdfDocumentProcessor owner) { Pages = new PdfPageCollection(owner); }
        public PdfPageCollection Pages { get; }
    }

    public class PdfPageCollection
    {
        readonly PdfDocumentProcessor owner;
        internal readonly List<PdfPage> List = new List<PdfPage>();
        internal PdfPageCollection(PdfDocumentProcessor owner)
        {
            this.owner = owner;
            for (int i = 0; i < owner.Doc.Pages.Count; i++) List.Add(new PdfPage(owner));
        }
        public int Count => List.Count;
        public PdfPage this[int index] => List[index];

        /// <summary>Appends a copy of a page of another (or this) document.</summary>
        public void Add(PdfPage page)
        {
            var source = page.Owner.ImportCopy().Pages[page.Owner.Document.Pages.List.IndexOf(page)];
            owner.Doc.AddPage(source);
            List.Add(new PdfPage(owner));
            owner.Changed();
        }
    }

    public class PdfPage
    {
        internal readonly PdfDocumentProcessor Owner;
        internal PdfPage(PdfDocumentProcessor owner) { Owner = owner; }
        internal Sharp.PdfPage Inner => Owner.Doc.Pages[Owner.Document.Pages.List.IndexOf(this)];

        public PdfRectangle CropBox
        {
            get
            {
                var r = Inner.Elements.ContainsKey("/CropBox") ? Inner.CropBox : Inner.MediaBox;
                return new PdfRectangle(r.X1, r.Y1, r.X2, r.Y2);
            }
        }
    }

    public class PdfRectangle
    {
        internal PdfRectangle(double left, double bottom, double right, double top)
        {
            Width = Math.Abs(right - left); Height = Math.Abs(top - bottom);
        }
        public double Width { get; }
        public double Height { get; }
    }

    public class PdfPoint
    {
        public PdfPoint(double x, double y) { X = x; Y = y; }
        public double X { get; }
        public double Y { get; }
    }

    public class PdfDocumentPosition
    {
        public PdfDocumentPosition(int pageNumber, PdfPoint point) { PageNumber = pageNumber; Point = point; }
        public int PageNumber { get; }
        public PdfPoint Point { get; }
    }

    public class PdfOrientedRectangle
    {
        internal PdfOrientedRectangle(double left, double top, double width, double height)
        {
            Left = left; Top = top; Width = width; Height = height;
        }
        public double Left { get; }
        public double Top { get; }
        public double Width { get; }
        public double Height { get; }
    }

    public class PdfTextSearchParameters
    {
        public bool CaseSensitive { get; set; }
        public bool WholeWords { get; set; }
    }

    public enum PdfTextSearchStatus { NotFound, Found }

    public class PdfTextSearchResults
    {
        internal PdfTextSearchResults(PdfTextSearchStatus status, int pageNumber, IList<PdfOrientedRectangle> rectangles)
        {
            Status = status; PageNumber = pageNumber; Rectangles = rectangles;
        }
        public PdfTextSearchStatus Status { get; }
        public int PageNumber { get; }
        public IList<PdfOrientedRectangle> Rectangles { get; }
    }

    public class PdfPageWord
    {
        internal PdfPageWord(int pageNumber, string text, PdfOrientedRectangle rectangle)
        {
            PageNumber = pageNumber;
            Segments = new[] { new PdfWordSegment(text) };
            Rectangles = new[] { rectangle };
        }
        public int PageNumber { get; }
        public IList<PdfWordSegment> Segments { get; }
        public IList<PdfOrientedRectangle> Rectangles { get; }
    }

    public class PdfWordSegment
    {
        internal PdfWordSegment(string text) { Text = text; }
        public string Text { get; }
    }

    /// <summary>One page's text in reading order (lines top to bottom, words left to right) and, per character,
    /// its box: from its start to its end on the baseline, 0.8 of the font size above it and 0.2 below.</summary>
    sealed class PageText
    {
        internal sealed class Glyph { public double Left, Right, Bottom, Top; public int Line; }

        public readonly string Text;
        public readonly List<Glyph> Glyphs = new List<Glyph>();   // one per character of Text, null between words
        public readonly List<Tuple<string, List<Glyph>>> Words = new List<Tuple<string, List<Glyph>>>();

        public PageText(UglyToad.PdfPig.Content.Page page)
        {
            var sb = new System.Text.StringBuilder();
            var words = page.GetWords().Where(w => w.Letters.Count > 0 && !string.IsNullOrWhiteSpace(w.Text))
                .Select(w => new { w, y = w.Letters[0].StartBaseLine.Y, size = w.Letters.Max(l => l.PointSize) })
                .OrderByDescending(a => a.y).ToList();
            int line = 0;
            while (words.Count > 0)
            {
                var first = words[0];
                var row = words.Where(a => Math.Abs(a.y - first.y) < Math.Max(first.size, 1) * 0.5).OrderBy(a => a.w.Letters[0].StartBaseLine.X).ToList();
                words.RemoveAll(row.Contains);
                if (line > 0) Append(sb, "\r\n", null);
                for (int k = 0; k < row.Count; k++)
                {
                    if (k > 0) Append(sb, " ", null);
                    var glyphs = new List<Glyph>();
                    foreach (var l in row[k].w.Letters)
                    {
                        double size = l.PointSize > 0 ? l.PointSize : l.GlyphRectangle.Height;
                        var g = new Glyph
                        {
                            Left = Math.Min(l.StartBaseLine.X, l.EndBaseLine.X), Right = Math.Max(l.StartBaseLine.X, l.EndBaseLine.X),
                            Bottom = l.StartBaseLine.Y - 0.2 * size, Top = l.StartBaseLine.Y + 0.8 * size, Line = line
                        };
                        if (g.Right <= g.Left) { g.Left = l.GlyphRectangle.Left; g.Right = l.GlyphRectangle.Right; }
                        glyphs.Add(g);
                        Append(sb, l.Value, g);
                    }
                    Words.Add(Tuple.Create(row[k].w.Text, glyphs));
                }
                line++;
            }
            Text = sb.ToString();
        }

        void Append(System.Text.StringBuilder sb, string s, Glyph g)
        {
            sb.Append(s);
            for (int i = 0; i < s.Length; i++) Glyphs.Add(g);
        }

        public static PdfOrientedRectangle Bounds(IEnumerable<Glyph> glyphs)
        {
            double l = glyphs.Min(g => g.Left), r = glyphs.Max(g => g.Right), b = glyphs.Min(g => g.Bottom), t = glyphs.Max(g => g.Top);
            return new PdfOrientedRectangle(l, t, r - l, t - b);
        }
    }
}
