using System.Collections.Generic;
using System.Linq;
using Atalasoft.Annotate.Pdf;
using Atalasoft.Annotate.Wpf;
using Atalasoft.Imaging;
using Atalasoft.Pdf.TextExtract;
using Atalasoft.Utils.Geometry;
using Simple.FileFunctions;

namespace Simple.ImageEdit
{
    /// <summary>
    /// Marks the text PdfDocumentSearch finds: a box over each find on the page image, black when
    /// redacting, else in HighlightColor (see-through). HighlightFoundText marks one find on the
    /// page shown in the editor's viewer. HighlightAllFoundText collects the finds of a file and,
    /// when the search reports it has finished (page -2), writes the file with its marked pages
    /// to a new file, named in SavedFiles.
    /// </summary>
    public class PdfFindHighlighter
    {
        private readonly AnnoEditor _editor;
        private readonly AtalaAnnotationViewer _viewer;
        private readonly string _file;
        private readonly bool _redact;
        private readonly Dictionary<string, KeyValuePair<PdfTextPage, int[]>> _finds = new Dictionary<string, KeyValuePair<PdfTextPage, int[]>>();
        public System.Drawing.Color HighlightColor = System.Drawing.Color.Yellow;
        public PdfMarkupType markup = PdfMarkupType.Highlight;
        public string[] SavedFiles;

        public PdfFindHighlighter(AnnoEditor editor, int resolution, string file) : this(editor, editor.ataAnno, resolution, file, false) { }

        /// <summary>The page images are marked at their own resolution, the one the viewer renders them at.</summary>
        public PdfFindHighlighter(AnnoEditor editor, AtalaAnnotationViewer viewer, int resolution, string file, bool redact)
        {
            _editor = editor;
            _viewer = viewer;
            _file = file;
            _redact = redact;
        }

        public void HighlightFoundText(PdfTextPage pdfPage, int pageNum, int charIndex, int len, AtalaFileStream fileStream)
        {
            if (pdfPage != null && _viewer != null && _viewer.ImageViewer.Image != null)
                Mark(_viewer.ImageViewer.Image, pdfPage, charIndex, len);
        }

        public void HighlightAllFoundText(PdfTextPage pdfPage, int pageNum, int charIndex, int len, AtalaFileStream fileStream)
        {
            if (pageNum != -2)
            {
                // A search that wraps round reports its first find again.
                _finds[pageNum + ":" + charIndex] = new KeyValuePair<PdfTextPage, int[]>(pdfPage, new[] { pageNum, charIndex, len });
                return;
            }
            string saved = Files.TempFileExt("pdf", "Brightfield Labs");
            bool first = true;
            foreach (var page in _finds.Values.GroupBy(f => f.Value[0]))
            {
                _viewer.Open(first ? _file : saved, page.Key);
                foreach (var f in page) Mark(_viewer.ImageViewer.Image, f.Key, f.Value[1], f.Value[2]);
                _editor.SaveImage(first ? _file : saved, page.Key + 1, _viewer, null, first ? saved : string.Empty, true);
                first = false;
            }
            if (!first) SavedFiles = new[] { saved };
        }

        private void Mark(AtalaImage image, PdfTextPage page, int charIndex, int len)
        {
            System.Drawing.Color fill = _redact ? System.Drawing.Color.Black : System.Drawing.Color.FromArgb(96, HighlightColor);
            using (var g = image.GetGraphics())
            using (var brush = new System.Drawing.SolidBrush(fill))
                foreach (QuadrilateralF quad in page.GetBoxes(charIndex, len))
                {
                    System.Windows.Rect r = AtaFunctions.GetPDFRect(page, quad, image.Resolution, 1);
                    g.FillRectangle(brush, (float)r.X, (float)r.Y, (float)r.Width, (float)r.Height);
                }
        }
    }
}
