// Stand-in for Atalasoft DotAnnotate's annotation data, renderers, importers, exporters and
// formatters (not served). Annotation data is plain: a page's annotations are read from a PDF's
// /Annots with PDFsharp (one layer a page, empty when the page has none); rendering draws nothing,
// export over a page removes the page's annotations when told to overwrite and writes none, and
// the XMP/WANG formatters and the XMP importer hold no data.
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using Atalasoft.Imaging;
using PdfSharp.Pdf.IO;
using Sharp = PdfSharp.Pdf;

namespace Atalasoft.Annotate
{
    public enum AnnotationUnit { Pixel, Inch, Point }

    public class AnnotationData : ICloneable
    {
        public SizeF Size { get; set; }
        public PointF Location { get; set; }
        public RectangleF Bounds { get { return new RectangleF(Location, Size); } }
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
    /// <summary>One layer a page; its size is empty when the page has no annotations.</summary>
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
                result.Add(layer);
            }
            return result;
        }
    }

    public class XmpAnnotationDataImporter
    {
        public XmpAnnotationDataImporter(Stream stream) { }
        public AnnotationDataCollection Import() { return new AnnotationDataCollection(); }
    }
}

namespace Atalasoft.Annotate.Exporters
{
    public class PdfAnnotationDataExporter
    {
        public bool AlwaysEmbedAnnotationData { get; set; }
        public bool OverwriteExistingAnnotations { get; set; }

        /// <summary>Removes the page's annotations when overwriting; writes none.</summary>
        public void ExportOver(Stream stream, SizeF size, AnnotationUnit units, Dpi resolution, LayerData data, int page)
        {
            if (!OverwriteExistingAnnotations) return;
            var ms = new MemoryStream();
            stream.Position = 0;
            stream.CopyTo(ms);
            ms.Position = 0;
            Sharp.PdfDocument doc = PdfReader.Open(ms, PdfDocumentOpenMode.Modify);
            doc.Pages[page].Elements.Remove("/Annots");
            stream.SetLength(0);
            doc.Save(stream, false);
        }
    }
}

namespace Atalasoft.Annotate.Formatters
{
    public interface IAnnotationDataFormatter { }

    public class XmpFormatter : IAnnotationDataFormatter { }

    public class WangFormatter : IAnnotationDataFormatter { }
}
