// Stand-in for Atalasoft DotImage's PDF text extraction (not served), reading the letters of a
// page and their boxes with PdfPig 0.1.16. Coordinates are PDF points, y upwards.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using Atalasoft.Imaging;
using Atalasoft.Utils.Geometry;
using UglyToad.PdfPig;
using UglyToad.PdfPig.Content;

namespace Atalasoft.Utils.Geometry
{
    public struct QuadrilateralF
    {
        public QuadrilateralF(PointF bottomLeft, PointF bottomRight, PointF topLeft, PointF topRight) : this()
        {
            BottomLeft = bottomLeft; BottomRight = bottomRight; TopLeft = topLeft; TopRight = topRight;
        }

        public PointF BottomLeft { get; set; }
        public PointF BottomRight { get; set; }
        public PointF TopLeft { get; set; }
        public PointF TopRight { get; set; }

        public RectangleF Bounds
        {
            get
            {
                var p = new[] { BottomLeft, BottomRight, TopLeft, TopRight };
                float x = p.Min(q => q.X), y = p.Min(q => q.Y);
                return new RectangleF(x, y, p.Max(q => q.X) - x, p.Max(q => q.Y) - y);
            }
        }
    }
}

namespace Atalasoft.Pdf.TextExtract
{
    public class PdfTextDocument : IDisposable
    {
        private readonly PdfDocument _doc;

        public PdfTextDocument(string fileName) : this(fileName, null) { }

        public PdfTextDocument(string fileName, string password)
        {
            _doc = PdfDocument.Open(File.ReadAllBytes(fileName), new ParsingOptions { Password = password ?? string.Empty });
        }

        public PdfTextDocument(Stream stream)
        {
            stream.Position = 0;
            var ms = new MemoryStream();
            stream.CopyTo(ms);
            stream.Position = 0;
            _doc = PdfDocument.Open(ms.ToArray());
        }

        /// <summary>Whether the text has a line break at the end of each line.</summary>
        public bool OutputLineEnd { get; set; } = true;

        public int PageCount { get { return _doc.NumberOfPages; } }

        /// <summary>The page, counted from 0.</summary>
        public PdfTextPage GetPage(int index) { return new PdfTextPage(_doc.GetPage(index + 1), OutputLineEnd); }

        public void Dispose() { _doc.Dispose(); }
    }

    public class PdfTextPage
    {
        private readonly string _text;
        private readonly List<RectangleF> _boxes = new List<RectangleF>();
        private readonly double _height;

        internal PdfTextPage(Page page, bool lineEnds)
        {
            _height = page.Height;
            var sb = new StringBuilder();
            Letter last = null;
            foreach (Letter l in page.Letters)
            {
                // A gap from the last letter's end starts a new line when it is wide, else a word.
                double gap = last == null ? 0 : Math.Sqrt(Math.Pow(l.StartBaseLine.X - last.EndBaseLine.X, 2) + Math.Pow(l.StartBaseLine.Y - last.EndBaseLine.Y, 2));
                if (gap > l.PointSize * 1.5)
                    Add(sb, lineEnds ? Environment.NewLine : " ", RectangleF.Empty);
                else if (gap > l.PointSize / 4 && l.Value != " " && last.Value != " ")
                    Add(sb, " ", RectangleF.Empty);
                var r = l.GlyphRectangle;
                Add(sb, l.Value, new RectangleF((float)r.Left, (float)r.Bottom, (float)r.Width, (float)r.Height));
                last = l;
            }
            _text = sb.ToString();
        }

        private void Add(StringBuilder sb, string s, RectangleF box)
        {
            sb.Append(s);
            for (int i = 0; i < s.Length; i++) _boxes.Add(box);
        }

        public int CharCount { get { return _text.Length; } }

        public string GetText(int start, int count)
        {
            start = Math.Max(0, Math.Min(start, _text.Length));
            return _text.Substring(start, Math.Max(0, Math.Min(count, _text.Length - start)));
        }

        /// <summary>The boxes of the characters from index on, one per line they run over.</summary>
        public QuadrilateralF[] GetBoxes(int index, int count)
        {
            return _boxes.Skip(index).Take(count).Where(b => !b.IsEmpty)
                .GroupBy(b => Math.Round(b.Bottom))
                .Select(g => { float l = g.Min(b => b.Left), r = g.Max(b => b.Right), t = g.Max(b => b.Bottom), bo = g.Min(b => b.Top);
                    return new QuadrilateralF(new PointF(l, bo), new PointF(r, bo), new PointF(l, t), new PointF(r, t)); })
                .ToArray();
        }

        /// <summary>The index of the character at the point (PDF units), or -1.</summary>
        public int GetIndexFromPoint(PointF point, double tolerance)
        {
            for (int i = 0; i < _boxes.Count; i++)
            {
                RectangleF b = _boxes[i];
                if (!b.IsEmpty && RectangleF.Inflate(b, (float)tolerance, (float)tolerance).Contains(point)) return i;
            }
            return -1;
        }

        /// <summary>The characters whose box centre lies in the rectangle (PDF units, any corner order).</summary>
        public string GetTextInBox(RectangleF box)
        {
            var r = RectangleF.FromLTRB(Math.Min(box.Left, box.Right), Math.Min(box.Top, box.Bottom), Math.Max(box.Left, box.Right), Math.Max(box.Top, box.Bottom));
            var sb = new StringBuilder();
            for (int i = 0; i < _text.Length; i++)
            {
                RectangleF b = _boxes[i];
                if (b.IsEmpty ? sb.Length > 0 && i + 1 < _text.Length && Inside(r, _boxes[i + 1]) : Inside(r, b)) sb.Append(_text[i]);
            }
            return sb.ToString();
        }

        private static bool Inside(RectangleF r, RectangleF b) { return !b.IsEmpty && r.Contains(b.X + b.Width / 2, b.Y + b.Height / 2); }

        /// <summary>A pixel point of the page image at the resolution, in PDF units.</summary>
        public PointF ConvertPixelsToPdfUnits(PointF point, Dpi resolution)
        {
            return new PointF(point.X * 72f / resolution.X, (float)_height - point.Y * 72f / resolution.Y);
        }

        public QuadrilateralF ConvertPdfUnitsToPixels(QuadrilateralF quad, Dpi resolution)
        {
            Func<PointF, PointF> px = p => new PointF(p.X * resolution.X / 72f, ((float)_height - p.Y) * resolution.Y / 72f);
            return new QuadrilateralF(px(quad.BottomLeft), px(quad.BottomRight), px(quad.TopLeft), px(quad.TopRight));
        }

        public PdfSearchResults Search(int startIndex, string text, bool matchCase, bool wholeWord)
        {
            return new PdfSearchResults(_text, startIndex, text, matchCase, wholeWord);
        }
    }

    /// <summary>The next place the text stands on the page, from the start index on.</summary>
    public class PdfSearchResults : IDisposable
    {
        private readonly string _page, _find;
        private readonly bool _matchCase, _wholeWord;
        private int _from;

        internal PdfSearchResults(string page, int start, string find, bool matchCase, bool wholeWord)
        {
            _page = page; _from = start; _find = find; _matchCase = matchCase; _wholeWord = wholeWord;
            StartIndex = -1;
        }

        public bool HasResults { get { return StartIndex >= 0; } }
        public int StartIndex { get; private set; }
        public int CharCount { get { return HasResults ? _find.Length : 0; } }

        public void FindNext()
        {
            StartIndex = -1;
            while (_from >= 0 && _from < _page.Length)
            {
                int i = _page.IndexOf(_find, _from, _matchCase ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase);
                if (i < 0) { _from = _page.Length; return; }
                _from = i + 1;
                bool word = (i == 0 || !char.IsLetterOrDigit(_page[i - 1])) &&
                            (i + _find.Length >= _page.Length || !char.IsLetterOrDigit(_page[i + _find.Length]));
                if (!_wholeWord || word) { StartIndex = i; _from = i + _find.Length; return; }
            }
        }

        public void Dispose() { }
    }
}
