// Stand-in for Atalasoft DotImage's annotation objects (not served): pens, brushes, fonts and
// the WPF annotation classes hold the values they are given; the annotations are kept in layers,
// which tell their viewer of each change, and turn to and from annotation data (rectangles,
// ellipses, lines and text; other kinds are neither kept in files nor exported).
using System;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Linq;
using System.Windows;
using Point = System.Windows.Point;

namespace Atalasoft.Annotate
{
    public enum AnnotateInteractMode { None, View, Author }
    public enum AnnotationGripMode { Rectangular, Points, MidPoint }
    public enum AnnotationLineCapStyle { None, Arrow, RoundedArrow, Diamond, Circle, Square }

    public class AnnotationBrush
    {
        public AnnotationBrush(Color color) { Color = color; }
        public Color Color { get; set; }
    }

    public class AnnotationLineCap
    {
        public AnnotationLineCap(AnnotationLineCapStyle style, SizeF size) { Style = style; Size = size; }
        public AnnotationLineCapStyle Style { get; set; }
        public SizeF Size { get; set; }
    }

    public class AnnotationPen
    {
        public AnnotationPen(Color color) : this(color, 1f) { }
        public AnnotationPen(Color color, float width) { Color = color; Width = width; }
        public Color Color { get; set; }
        public float Width { get; set; }
        public AnnotationLineCap StartCap { get; set; }
        public AnnotationLineCap EndCap { get; set; }
    }

    public class AnnotationFont
    {
        public AnnotationFont(string name, float size) { Name = name; Size = size; }
        public string Name { get; set; }
        public float Size { get; set; }
    }

}

namespace Atalasoft.Annotate.Wpf
{
    public enum WpfFreehandLineType { Freehand, Straight }

    public class WpfAnnotationUI : DependencyObject
    {
        public static readonly DependencyProperty FillProperty = DependencyProperty.Register("Fill", typeof(AnnotationBrush), typeof(WpfAnnotationUI));
        public static readonly DependencyProperty OutlineProperty = DependencyProperty.Register("Outline", typeof(AnnotationPen), typeof(WpfAnnotationUI));

        internal WpfLayerAnnotation Layer;

        public AnnotationBrush Fill
        {
            get { return (AnnotationBrush)GetValue(FillProperty); }
            set { SetValue(FillProperty, value); }
        }

        public AnnotationPen Outline
        {
            get { return (AnnotationPen)GetValue(OutlineProperty); }
            set { SetValue(OutlineProperty, value); }
        }

        private bool _visible = true;

        public Rect Bounds { get; set; }
        public bool IsVisible
        {
            get { return _visible; }
            set { _visible = value; Layer?.Changed?.Invoke(); }
        }
        public bool CanSelect { get; set; } = true;
        public AnnotationGripMode GripMode { get; set; }

        /// <summary>The annotation's data: kind, place, size, colours and text (a layer's data holds its items').</summary>
        public virtual object CreateDataSnapshot()
        {
            var text = this as WpfTextAnnotation;
            var line = this as WpfLineAnnotation;
            return new AnnotationData
            {
                Kind = line != null ? AnnotationKind.Line : text != null ? AnnotationKind.Text : this is WpfEllipseAnnotation ? AnnotationKind.Ellipse
                    : this is WpfRectangleAnnotation ? AnnotationKind.Rectangle : AnnotationKind.None,
                Location = line != null ? new PointF((float)line.Start.X, (float)line.Start.Y) : new PointF((float)Bounds.X, (float)Bounds.Y),
                Size = line != null ? new SizeF((float)(line.End.X - line.Start.X), (float)(line.End.Y - line.Start.Y)) : new SizeF((float)Bounds.Width, (float)Bounds.Height),
                Fill = Fill?.Color ?? Color.Empty,
                Outline = Outline?.Color ?? Color.Empty,
                OutlineWidth = Outline?.Width ?? 0,
                Text = text?.Text,
                FontName = text?.Font?.Name,
                FontSize = text?.Font?.Size ?? 0,
                FontColor = text?.FontBrush?.Color ?? Color.Empty
            };
        }

        /// <summary>The annotation that data describes, its place, size and pen width times scale.</summary>
        internal static WpfAnnotationUI FromData(AnnotationData a, double scale)
        {
            Point start = new Point(a.Location.X * scale, a.Location.Y * scale);
            Point end = new Point((a.Location.X + a.Size.Width) * scale, (a.Location.Y + a.Size.Height) * scale);
            var fill = a.Fill.A == 0 ? null : new AnnotationBrush(a.Fill);
            var pen = a.Outline.A == 0 ? null : new AnnotationPen(a.Outline, (float)(a.OutlineWidth * scale));
            if (a.Kind == AnnotationKind.Line) return new WpfLineAnnotation(start, end, pen);
            if (a.Kind == AnnotationKind.Ellipse) return new WpfEllipseAnnotation(new Rect(start, end), fill, pen);
            if (a.Kind != AnnotationKind.Text) return new WpfRectangleAnnotation(new Rect(start, end), fill, pen);
            return new WpfTextAnnotation(a.Text, a.FontName == null ? null : new AnnotationFont(a.FontName, a.FontSize),
                new AnnotationBrush(a.FontColor.A == 0 ? Color.Black : a.FontColor), new Rect(start, end), fill, pen);
        }

        /// <summary>Takes the annotation off its layer.</summary>
        public void Remove()
        {
            Layer?.Items.Remove(this);
        }
    }

    public class WpfAnnotationUICollection : Collection<WpfAnnotationUI>
    {
        private readonly WpfLayerAnnotation _layer;
        internal WpfAnnotationUICollection(WpfLayerAnnotation layer) { _layer = layer; }

        protected override void InsertItem(int index, WpfAnnotationUI item)
        {
            item.Remove();
            item.Layer = _layer;
            base.InsertItem(index, item);
            _layer.Changed?.Invoke();
        }

        protected override void RemoveItem(int index)
        {
            this[index].Layer = null;
            base.RemoveItem(index);
            _layer.Changed?.Invoke();
        }

        protected override void ClearItems()
        {
            foreach (var item in this) item.Layer = null;
            base.ClearItems();
            _layer.Changed?.Invoke();
        }
    }

    /// <summary>
    /// A page's layer; Data holds the size of the annotations read with the page (a PDF's own),
    /// Items those it shows. Changed is called when its items change (set by its controller).
    /// </summary>
    public class WpfLayerAnnotation : WpfAnnotationUI
    {
        internal Action Changed;

        public WpfLayerAnnotation() : this(new LayerData(), 1) { }

        /// <summary>A layer of the data's items, their places and sizes times scale.</summary>
        internal WpfLayerAnnotation(LayerData data, double scale)
        {
            Data = (LayerData)data.Clone();
            Data.Items.Clear();
            Items = new WpfAnnotationUICollection(this);
            foreach (AnnotationData a in data.Items) Items.Add(FromData(a, scale));
        }

        public LayerData Data { get; private set; }
        public WpfAnnotationUICollection Items { get; private set; }

        public override object CreateDataSnapshot()
        {
            var layer = (LayerData)Data.Clone();
            foreach (var item in Items) layer.Items.Add((AnnotationData)item.CreateDataSnapshot());
            return layer;
        }
    }

    public class WpfRectangleAnnotation : WpfAnnotationUI
    {
        public WpfRectangleAnnotation(Rect bounds, AnnotationBrush fill, AnnotationPen outline)
        {
            Bounds = bounds;
            Fill = fill;
            Outline = outline;
        }
    }

    public class WpfEllipseAnnotation : WpfRectangleAnnotation
    {
        public WpfEllipseAnnotation(Rect bounds, AnnotationBrush fill, AnnotationPen outline) : base(bounds, fill, outline) { }
    }

    public class WpfTextAnnotation : WpfAnnotationUI
    {
        public WpfTextAnnotation(string text, AnnotationFont font, AnnotationBrush fontBrush, Rect bounds, AnnotationBrush fill, AnnotationPen outline)
        {
            Text = text;
            Font = font;
            FontBrush = fontBrush;
            Bounds = bounds;
            Fill = fill;
            Outline = outline;
        }

        public string Text { get; set; }
        public AnnotationFont Font { get; set; }
        public AnnotationBrush FontBrush { get; set; }
        public bool CanEditMirrored { get; set; }
        public bool CanEditRotated { get; set; }
    }

    public class WpfRubberStampAnnotation : WpfTextAnnotation
    {
        public WpfRubberStampAnnotation(string text, AnnotationFont font, AnnotationBrush fontBrush, Rect bounds, AnnotationBrush fill, AnnotationPen outline)
            : base(text, font, fontBrush, bounds, fill, outline) { }
    }

    /// <summary>A text box with a leader line; Leader is the leader's pen.</summary>
    public class WpfCalloutAnnotation : WpfTextAnnotation
    {
        public WpfCalloutAnnotation(string text, AnnotationFont font, AnnotationBrush fontBrush, AnnotationPen fontOutline, double padding, AnnotationBrush fill, AnnotationPen outline)
            : base(text, font, fontBrush, Rect.Empty, fill, outline)
        {
            Padding = padding;
            Leader = new AnnotationPen(outline != null ? outline.Color : Color.Black);
        }

        public double Padding { get; set; }
        public AnnotationPen Leader { get; set; }
    }

    public class WpfEmbeddedImageAnnotation : WpfAnnotationUI
    {
        public WpfEmbeddedImageAnnotation(AnnotationImage image, Point position, AnnotationPen outline, Point origin)
        {
            Image = image;
            Bounds = new Rect(position, position);
            Outline = outline;
        }

        public AnnotationImage Image { get; set; }
    }

    /// <summary>An image shown from its file each time, not kept in the annotation.</summary>
    public class WpfReferencedImageAnnotation : WpfAnnotationUI
    {
        public WpfReferencedImageAnnotation(string fileName, Point position, AnnotationPen outline, Point origin)
        {
            FileName = fileName;
            Bounds = new Rect(position, position);
            Outline = outline;
        }

        public string FileName { get; set; }
    }

    public class WpfLineAnnotation : WpfAnnotationUI
    {
        /// <summary>The line's end points; Bounds is the box around them.</summary>
        internal Point Start, End;

        public WpfLineAnnotation(Point start, Point end, AnnotationPen outline)
        {
            Bounds = new Rect(start, end);
            Start = start;
            End = end;
            Outline = outline;
        }
    }

    public class WpfLinesAnnotation : WpfAnnotationUI
    {
        public WpfLinesAnnotation(Point[] points, AnnotationPen outline)
        {
            Points = points ?? new Point[0];
            Outline = outline;
        }

        public Point[] Points { get; set; }
    }

    public class WpfFreehandAnnotation : WpfLinesAnnotation
    {
        public WpfFreehandAnnotation(AnnotationPen outline, WpfFreehandLineType lineType, bool closed) : base(null, outline)
        {
            // The closed argument is ignored in this stub and no Closed property is kept, unlike
            // Atalasoft's freehand annotation, which holds it as its Closed setting.
            LineType = lineType;
        }

        public WpfFreehandLineType LineType { get; set; }
    }

    public class WpfPolygonAnnotation : WpfLinesAnnotation
    {
        public WpfPolygonAnnotation(Point[] points, AnnotationBrush fill, AnnotationPen outline, object gripSettings, Point origin) : base(points, outline)
        {
            Fill = fill;
        }
    }
}

namespace Atalasoft.Annotate.Wpf.Pdf
{
    /// <summary>A PDF text markup (highlight, underline, strike-out) over the given areas.</summary>
    public class WpfPdfMarkupAnnotation : WpfAnnotationUI
    {
        public WpfPdfMarkupAnnotation(Point[] points, Atalasoft.Annotate.Pdf.PdfMarkupType markupType, AnnotationBrush fill, AnnotationPen outline, string contents, string author, DateTime created)
        {
            Points = points ?? new Point[0];
            MarkupType = markupType;
            Fill = fill;
            Outline = outline;
            Contents = contents;
            Author = author;
            Created = created;
        }

        public Point[] Points { get; set; }
        public Atalasoft.Annotate.Pdf.PdfMarkupType MarkupType { get; set; }
        public string Contents { get; set; }
        public string Author { get; set; }
        public DateTime Created { get; set; }
    }

    public class WpfPdfLineAnnotation : WpfLineAnnotation
    {
        public WpfPdfLineAnnotation(Point start, Point end, bool closed, AnnotationBrush fill, AnnotationPen outline, string contents, string author, DateTime created)
            : base(start, end, outline)
        {
            Fill = fill;
            Contents = contents;
            Author = author;
            Created = created;
        }

        public string Contents { get; set; }
        public string Author { get; set; }
        public DateTime Created { get; set; }
    }
}
