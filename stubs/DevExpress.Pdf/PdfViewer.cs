// Stand-in for DevExpress.Pdf (commercial, not available here), handing on to PdfPig and PDFsharp.
// The viewer is used only to load a file and search it; it searches through a PdfDocumentProcessor.
using System;
using DevExpress.Pdf;

namespace DevExpress.XtraPdfViewer
{
    public class PdfViewer : IDisposable
    {
        readonly PdfDocumentProcessor processor = new PdfDocumentProcessor();

        public void LoadDocument(string path) => processor.LoadDocument(path);

        public PdfTextSearchResults FindText(string text) => processor.FindText(text);

        public void Dispose() => processor.Dispose();
    }
}
