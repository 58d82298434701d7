// Stand-in for Atalasoft DotAnnotate's annotation data, renderers, importers, exporters and
// formatters (not served). Annotation data holds kind, place, size, colours, text and font of
// rectangles, ellipses, lines and text. A page's annotations are read from a PDF's /Annots with
// PDFsharp (one layer a page, empty when the page has none; squares, circles, lines and free
// text become its items); export over a page writes the layer's items there as those PDF
// annotations. Both formatters write, and the XMP importer reads, one plain XML form.
// Rendering draws nothing.
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Linq;
using Atalasoft.Imaging;
using PdfSharp.Pdf.IO;
using Sharp = PdfSharp.Pdf;

[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Atalasoft.dotImage.Wpf")]

namespace Atalasoft.Annotate
{
    public enum AnnotationUnit { Pixel, Inch, Point }

    /// <summary>The kinds that are kept and exported; a line runs from Location to Location + Size.</summary>
    internal enum AnnotationKind { None, Rectangle, Ellipse, Line, Text }

    public class AnnotationData : ICloneable
    {
        public SizeF Size { get; set; }
        public PointF Location { get; set; }
        public RectangleF Bounds { get { return new RectangleF(Location, Size); } }
        internal AnnotationKind Kind { get; set; }
        /// <summary>Colours with alpha 0 (Color.Empty) are none.</summary>
        internal Color Fill { get; set; }
        internal Color Outline { get; set; }
        internal float OutlineWidth { get; set; }
        internal string Text { get; set; }
        internal string FontName { get; set; }
        internal float FontSize { get; set; }
        internal Color FontColor { get; set; }
        public virtual object Clone() { return MemberwiseClone(); }
    }

    public class AnnotationDataCollection : CollectionBase
    {
        public AnnotationData this[int index] { get { return (AnnotationData)List[index]; } }
        public void Add(AnnotationData data) { List.Add(data); }
    }

    public class LayerData : AnnotationData
    {
        public AnnotationDataCollection Items { get; private set; } = new AnnotationDataCollection();

        /// <summary>A copy with a list of its own (of the same items).</summary>
        public override object Clone()
        {
            var copy = (LayerData)base.Clone();
            copy.Items = new AnnotationDataCollection();
            foreach (AnnotationData a in Items) copy.Items.Add(a);
            return copy;
        }
    }

    public interface IHighlighter
    {
        bool Translucent { get; }
    }

    /// <summary>The bitmap annotations are drawn on.</summary>
    public class AnnotationImage
    {
        public AnnotationImage(Bitmap bitmap) { Bitmap = bitmap; }
        public AnnotationImage(string fileName) : this(new Bitmap(fileName)) { }
        public Bitmap Bitmap { get; private set; }
    }
}

namespace Atalasoft.Annotate.Pdf
{
    public enum PdfMarkupType { Highlight, Underline, StrikeOut, Squiggly }
}

namespace Atalasoft.Annotate.Renderer
{
    public enum RenderDevice { Display, Graphics, Printer }

    public class RenderEnvironment
    {
        public RenderEnvironment(AnnotationImage image, PointF dpi, AnnotationUnit units, Matrix transform)
        {
            Image = image; Dpi = dpi; Units = units; Transform = transform;
        }

        public RenderEnvironment(RenderDevice renderDevice, Graphics graphics, PointF dpi, AnnotationUnit units, Matrix transform, PointF imageDpi)
        {
            Graphics = graphics; Dpi = dpi; Units = units; Transform = transform;
        }

        public AnnotationImage Image { get; private set; }
        public Graphics Graphics { get; private set; }
        public PointF Dpi { get; private set; }
        public AnnotationUnit Units { get; private set; }
        public Matrix Transform { get; private set; }
    }

    public interface IAnnotationRenderer
    {
        void RenderAnnotation(AnnotationData data, RenderEnvironment environment);
    }

    /// <summary>Annotation painting is not rebuilt: the renderer draws nothing.</summary>
    public static class AnnotationRenderers
    {
        private class PlainRenderer : IAnnotationRenderer
        {
            public void RenderAnnotation(AnnotationData data, RenderEnvironment environment) { }
        }

        public static IAnnotationRenderer Get(Type dataType) { return new PlainRenderer(); }
    }
}

namespace Atalasoft.Annotate.Importers
{
    /// <summary>
    /// One layer a page; its size is the page's (in points) when the page has annotations, else
    /// empty. Its squares, circles, lines and free text are its items, in points from the top left.
    /// </summary>
    public class PdfAnnotationDataImporter
    {
        private readonly Stream _stream;
        public PdfAnnotationDataImporter(Stream stream) { _stream = stream; }

        public AnnotationDataCollection Import()
        {
            var ms = new MemoryStream();
            _stream.Position = 0;
            _stream.CopyTo(ms);
            ms.Position = 0;
            var result = new AnnotationDataCollection();
            foreach (Sharp.PdfPage p in PdfReader.Open(ms, PdfDocumentOpenMode.Import).Pages)
            {
                var layer = new LayerData();
                if (p.Annotations.Count > 0) layer.Size = new SizeF((float)p.Width.Point, (float)p.Height.Point);
                for (int i = 0; i < p.Annotations.Count; i++)
                {
                    var e = p.Annotations[i].Elements;
                    var kind = Array.IndexOf(Exporters.PdfAnnotationDataExporter.Subtypes, e.GetName("/Subtype"));
                    if (kind < 1) continue;
                    Sharp.PdfRectangle r = e.GetRectangle("/Rect");
                    Sharp.PdfArray l = e.GetArray("/L");
                    Match da = Regex.Match(e.GetString("/DA"), @"/\S+ (\S+) Tf(?: (\S+) (\S+) (\S+) rg)?");
                    Match ds = Regex.Match(e.GetString("/DS"), @"font: \S+pt ([^;]+)");
                    Func<int, double> n = g => double.Parse(da.Groups[g].Value, CultureInfo.InvariantCulture);
                    layer.Items.Add(new AnnotationData
                    {
                        Kind = (AnnotationKind)kind,
                        Location = l != null ? new PointF((float)l.Elements.GetReal(0), (float)(layer.Size.Height - l.Elements.GetReal(1))) : new PointF((float)r.X1, (float)(layer.Size.Height - r.Y2)),
                        Size = l != null ? new SizeF((float)(l.Elements.GetReal(2) - l.Elements.GetReal(0)), (float)(l.Elements.GetReal(1) - l.Elements.GetReal(3))) : new SizeF((float)r.Width, (float)r.Height),
                        Outline = Rgb(e.GetArray("/C")),
                        OutlineWidth = e.GetDictionary("/BS") != null ? (float)e.GetDictionary("/BS").Elements.GetReal("/W") : 1,
                        Fill = Rgb(e.GetArray("/IC")),
                        Text = kind == (int)AnnotationKind.Text ? e.GetString("/Contents") : null,
                        FontName = ds.Success ? ds.Groups[1].Value : null,
                        FontSize = da.Success ? (float)n(1) : 0,
                        FontColor = da.Groups[2].Success ? Rgb(n(2), n(3), n(4)) : Color.Empty
                    });
                }
                result.Add(layer);
            }
            return result;
        }

        private static Color Rgb(Sharp.PdfArray c)
        {
            return c == null || c.Elements.Count < 3 ? Color.Empty : Rgb(c.Elements.GetReal(0), c.Elements.GetReal(1), c.Elements.GetReal(2));
        }

        private static Color Rgb(double r, double g, double b)
        {
            return Color.FromArgb((int)Math.Round(r * 255), (int)Math.Round(g * 255), (int)Math.Round(b * 255));
        }
    }

    /// <summary>Reads the plain XML form (see AnnotationXml) wherever it is in the stream; none gives no layers.</summary>
    public class XmpAnnotationDataImporter
    {
        private readonly Stream _stream;
        public XmpAnnotationDataImporter(Stream stream) { _stream = stream; }
        public AnnotationDataCollection Import() { return Formatters.AnnotationXml.Read(_stream); }
    }
}

namespace Atalasoft.Annotate.Exporters
{
    public class PdfAnnotationDataExporter
    {
        /// <summary>The PDF subtypes of the kinds, in AnnotationKind's order.</summary>
        internal static readonly string[] Subtypes = { null, "/Square", "/Circle", "/Line", "/FreeText" };

        public bool AlwaysEmbedAnnotationData { get; set; }
        public bool OverwriteExistingAnnotations { get; set; }

        /// <summary>
        /// Writes the layer's items on the page (0-based) as PDF squares, circles, lines and free
        /// text, after removing the page's own annotations when overwriting. The image's size (in
        /// the layer's units) is stretched over the page.
        /// </summary>
        public void ExportOver(Stream stream, SizeF size, AnnotationUnit units, Dpi resolution, LayerData data, int page)
        {
            var ms = new MemoryStream();
            stream.Position = 0;
            stream.CopyTo(ms);
            ms.Position = 0;
            Sharp.PdfDocument doc = PdfReader.Open(ms, PdfDocumentOpenMode.Modify);
            Sharp.PdfPage p = doc.Pages[page];
            if (OverwriteExistingAnnotations) p.Elements.Remove("/Annots");
            double kx = p.Width.Point / size.Width, ky = p.Height.Point / size.Height, h = p.Height.Point;
            foreach (AnnotationData a in data.Items)
            {
                if (a.Kind == AnnotationKind.None) continue;
                double x1 = a.Location.X * kx, y1 = h - a.Location.Y * ky, x2 = x1 + a.Size.Width * kx, y2 = y1 - a.Size.Height * ky;
                var pa = new PageAnnotation(doc);
                pa.Elements["/Subtype"] = new Sharp.PdfName(Subtypes[(int)a.Kind]);
                pa.Elements["/Rect"] = Numbers(doc, Math.Min(x1, x2), Math.Min(y1, y2), Math.Max(x1, x2), Math.Max(y1, y2));
                if (a.Kind == AnnotationKind.Line) pa.Elements["/L"] = Numbers(doc, x1, y1, x2, y2);
                if (a.Outline.A > 0) pa.Elements["/C"] = Numbers(doc, a.Outline.R / 255.0, a.Outline.G / 255.0, a.Outline.B / 255.0);
                if (a.Fill.A > 0) pa.Elements["/IC"] = Numbers(doc, a.Fill.R / 255.0, a.Fill.G / 255.0, a.Fill.B / 255.0);
                var border = new Sharp.PdfDictionary(doc);
                border.Elements["/W"] = new Sharp.PdfReal(a.Outline.A > 0 ? a.OutlineWidth * kx : 0);
                pa.Elements["/BS"] = border;
                if (a.Kind == AnnotationKind.Text)
                {
                    pa.Contents = a.Text ?? string.Empty;
                    pa.Elements["/DA"] = new Sharp.PdfString(string.Format(CultureInfo.InvariantCulture, "/Helv {0} Tf {1} {2} {3} rg",
                        a.FontSize, a.FontColor.R / 255.0, a.FontColor.G / 255.0, a.FontColor.B / 255.0));
                    pa.Elements["/DS"] = new Sharp.PdfString(string.Format(CultureInfo.InvariantCulture, "font: {0}pt {1}", a.FontSize, a.FontName ?? "Helvetica"));
                }
                p.Annotations.Add(pa);
            }
            stream.SetLength(0);
            doc.Save(stream, false);
        }

        private static Sharp.PdfArray Numbers(Sharp.PdfDocument doc, params double[] values)
        {
            return new Sharp.PdfArray(doc, values.Select(v => (Sharp.PdfItem)new Sharp.PdfReal(v)).ToArray());
        }

        /// <summary>A page annotation whose entries are set one by one.</summary>
        private class PageAnnotation : Sharp.Annotations.PdfAnnotation
        {
            public PageAnnotation(Sharp.PdfDocument doc) : base(doc) { }
        }
    }
}

namespace Atalasoft.Annotate.Formatters
{
    public interface IAnnotationDataFormatter { }

    public class XmpFormatter : IAnnotationDataFormatter { }

    public class WangFormatter : IAnnotationDataFormatter { }

    /// <summary>
    /// The plain XML form that both formatters write: an Annotations element holding a Layer
    /// element a layer, each holding an element an annotation named by its kind (Rectangle,
    /// Ellipse, Line, Text) with X, Y, Width, Height (a line's run from its start to its end),
    /// Fill, Outline and FontColor (ARGB in hex, left out for none), OutlineWidth, Text, Font
    /// and FontSize.
    /// </summary>
    internal static class AnnotationXml
    {
        public static void Write(Stream stream, System.Collections.Generic.IEnumerable<LayerData> layers)
        {
            new XElement("Annotations", layers.Select(l => new XElement("Layer",
                l.Items.Cast<AnnotationData>().Where(a => a.Kind != AnnotationKind.None).Select(a => new XElement(a.Kind.ToString(),
                    new XAttribute("X", a.Location.X), new XAttribute("Y", a.Location.Y),
                    new XAttribute("Width", a.Size.Width), new XAttribute("Height", a.Size.Height),
                    Argb("Fill", a.Fill), Argb("Outline", a.Outline), new XAttribute("OutlineWidth", a.OutlineWidth),
                    a.Text == null ? null : new XAttribute("Text", a.Text), a.FontName == null ? null : new XAttribute("Font", a.FontName),
                    new XAttribute("FontSize", a.FontSize), Argb("FontColor", a.FontColor)))))).Save(stream);
        }

        /// <summary>
        /// The layers of the form's first Annotations element in the stream (none when it holds
        /// none); a layer's size reaches the right and bottom of its annotations.
        /// </summary>
        public static AnnotationDataCollection Read(Stream stream)
        {
            var result = new AnnotationDataCollection();
            stream.Position = 0;
            string text = new StreamReader(stream).ReadToEnd();
            int at = text.IndexOf("<Annotations", StringComparison.Ordinal);
            if (at < 0) return result;
            var reader = XmlReader.Create(new StringReader(text.Substring(at)), new XmlReaderSettings { ConformanceLevel = ConformanceLevel.Fragment });
            reader.MoveToContent();
            foreach (XElement l in ((XElement)XNode.ReadFrom(reader)).Elements("Layer"))
            {
                var layer = new LayerData();
                foreach (XElement e in l.Elements())
                {
                    var a = new AnnotationData
                    {
                        Kind = (AnnotationKind)Enum.Parse(typeof(AnnotationKind), e.Name.LocalName),
                        Location = new PointF((float)e.Attribute("X"), (float)e.Attribute("Y")),
                        Size = new SizeF((float)e.Attribute("Width"), (float)e.Attribute("Height")),
                        Fill = Argb(e.Attribute("Fill")),
                        Outline = Argb(e.Attribute("Outline")),
                        OutlineWidth = (float?)e.Attribute("OutlineWidth") ?? 0,
                        Text = (string)e.Attribute("Text"),
                        FontName = (string)e.Attribute("Font"),
                        FontSize = (float?)e.Attribute("FontSize") ?? 0,
                        FontColor = Argb(e.Attribute("FontColor"))
                    };
                    layer.Items.Add(a);
                    layer.Size = new SizeF(Math.Max(layer.Size.Width, a.Bounds.Right), Math.Max(layer.Size.Height, a.Bounds.Bottom));
                }
                result.Add(layer);
            }
            return result;
        }

        private static XAttribute Argb(string name, Color c)
        {
            return c.A == 0 ? null : new XAttribute(name, c.ToArgb().ToString("X8"));
        }

        private static Color Argb(XAttribute a)
        {
            return a == null ? Color.Empty : Color.FromArgb(int.Parse(a.Value, NumberStyles.HexNumber));
        }
    }
}
