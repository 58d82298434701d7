// Stand-in for Atalasoft DotImage's WPF annotation viewer (not served): an AtalaImageViewer with
// layers of annotations over it, drawn at its zoom and scroll (rectangles, ellipses, lines and
// text in its box, plainly). The next left-button drag on the page sets the bounds (a line's end
// points) of the annotation just made with none. Copy, cut and paste work on the selected
// annotations inside this process (marked on the system clipboard, so other copied data replaces
// them); Burn draws the annotations' boxes and text into the image with System.Drawing. Save and
// Load keep the layers in the plain XML form of Atalasoft.Annotate.Formatters.AnnotationXml.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Atalasoft.Annotate.Formatters;
using Atalasoft.Annotate.Importers;
using Atalasoft.Imaging;
using Atalasoft.Imaging.Codec;
using Atalasoft.Imaging.Wpf;

namespace Atalasoft.Annotate.Wpf
{
    public class WpfAnnotationController
    {
        /// <summary>The clipboard format that marks copied annotations; other clipboard data replaces it.</summary>
        private const string ClipboardFormat = "Atalasoft.Annotate.Wpf.Annotations";
        private static List<WpfAnnotationUI> _clipboard = new List<WpfAnnotationUI>();
        private readonly ObservableCollection<WpfAnnotationUI> _selected = new ObservableCollection<WpfAnnotationUI>();
        private WpfLayerAnnotation _current;
        private WpfAnnotationUI _active;
        private Visibility _visibility;

        /// <summary>Called when the layers, their items or what is shown change (set by the viewer).</summary>
        internal Action Changed;

        public ObservableCollection<WpfLayerAnnotation> Layers { get; } = new ObservableCollection<WpfLayerAnnotation>();

        /// <summary>The selected annotations still on a layer.</summary>
        public ObservableCollection<WpfAnnotationUI> SelectedAnnotations
        {
            get
            {
                foreach (var a in _selected.Where(a => a.Layer == null).ToList()) _selected.Remove(a);
                return _selected;
            }
        }

        public WpfAnnotationUI ActiveAnnotation
        {
            get { return _active != null && _active.Layer != null ? _active : null; }
            set { _active = value; }
        }
        public AnnotateInteractMode InteractMode { get; set; } = AnnotateInteractMode.Author;
        public Visibility Visibility
        {
            get { return _visibility; }
            set { _visibility = value; Changed?.Invoke(); }
        }

        public event EventHandler SelectedAnnotationsChanged;

        public WpfAnnotationController()
        {
            _selected.CollectionChanged += (s, e) => SelectedAnnotationsChanged?.Invoke(this, EventArgs.Empty);
            Layers.CollectionChanged += (s, e) =>
            {
                foreach (var l in Layers) l.Changed = () => Changed?.Invoke();
                Changed?.Invoke();
            };
        }

        public WpfLayerAnnotation CurrentLayer
        {
            get { return _current != null && Layers.Contains(_current) ? _current : null; }
            set { _current = value; }
        }

        /// <summary>Adds an annotation to the current layer (made when there is none) and selects it.</summary>
        public void CreateAnnotation(WpfAnnotationUI annotation)
        {
            if (CurrentLayer == null)
            {
                if (Layers.Count == 0) Layers.Add(new WpfLayerAnnotation());
                CurrentLayer = Layers[0];
            }
            CurrentLayer.Items.Add(annotation);
            SelectedAnnotations.Clear();
            SelectedAnnotations.Add(annotation);
            ActiveAnnotation = annotation;
        }

        /// <summary>The annotations on the layers, and one more for a layer read with annotations (a PDF page's own).</summary>
        public int CountAnnotations()
        {
            return Layers.Sum(l => l.Items.Count + (l.Data.Size.IsEmpty ? 0 : 1));
        }

        /// <summary>Writes the layers' annotations in the plain XML form (the same for both formatters).</summary>
        public void Save(string fileName, IAnnotationDataFormatter formatter)
        {
            using (var fs = File.Create(fileName))
                AnnotationXml.Write(fs, Layers.Select(l => (LayerData)l.CreateDataSnapshot()));
        }

        /// <summary>Puts the layers of a file of the plain XML form in place of the current ones.</summary>
        public void Load(string fileName, IAnnotationDataFormatter formatter)
        {
            using (var fs = File.OpenRead(fileName))
            {
                Layers.Clear();
                SelectedAnnotations.Clear();
                foreach (LayerData l in new XmpAnnotationDataImporter(fs).Import()) Layers.Add(new WpfLayerAnnotation(l, 1));
            }
        }

        public void Copy()
        {
            _clipboard = SelectedAnnotations.ToList();
            Clipboard.SetData(ClipboardFormat, _clipboard.Count);
        }

        public void Cut()
        {
            Copy();
            foreach (var a in _clipboard) a.Remove();
            SelectedAnnotations.Clear();
            ActiveAnnotation = null;
        }

        public bool CanPaste
        {
            get { return _clipboard.Count > 0 && Clipboard.ContainsData(ClipboardFormat); }
        }

        /// <summary>Puts the copied annotations on the current layer (those not already on it).</summary>
        public void Paste()
        {
            foreach (var a in _clipboard.Where(a => CurrentLayer == null || !CurrentLayer.Items.Contains(a)))
                CreateAnnotation(a);
        }
    }

    public class AtalaAnnotationViewer : ContentControl
    {
        private readonly AnnotationOverlay _overlay;
        private WpfAnnotationUI _drawn;
        private Point _start;

        public AtalaAnnotationViewer()
        {
            ImageViewer = new AtalaImageViewer();
            Annotations = new WpfAnnotationController();
            _overlay = new AnnotationOverlay(this);
            Content = new Grid { Children = { ImageViewer, _overlay } };
            Annotations.Changed = _overlay.InvalidateVisual;
            ImageViewer.ScrollChanged += (s, e) => _overlay.InvalidateVisual();
        }

        public AtalaImageViewer ImageViewer { get; private set; }
        public WpfAnnotationController Annotations { get; private set; }

        /// <summary>
        /// Opens a page (0-based) of an image file; the annotations of the last page go, and a PDF
        /// page's own annotations make its layer. Annotation data (a stream or a file name of the
        /// plain XML form, a layer a page) adds the page's layer.
        /// </summary>
        public void Open(string fileName, int frame = 0, object annotationData = null)
        {
            using (var fs = File.OpenRead(fileName))
                Open(fs, frame);
            if (annotationData == null) return;
            var layers = new XmpAnnotationDataImporter(annotationData as Stream ?? new MemoryStream(File.ReadAllBytes((string)annotationData))).Import();
            if (frame < layers.Count) Annotations.Layers.Add(new WpfLayerAnnotation((LayerData)layers[frame], 1));
        }

        public void Open(Stream stream, int frame)
        {
            ImageViewer.Open(stream, frame);
            Annotations.Layers.Clear();
            Annotations.SelectedAnnotations.Clear();
            if (!(ImageViewer.Image != null && new Atalasoft.Imaging.Codec.Pdf.PdfDecoder().IsValidFormat(Rewound(stream)))) return;
            var page = (LayerData)new PdfAnnotationDataImporter(stream).Import()[frame];
            if (!page.Size.IsEmpty) Annotations.Layers.Add(new WpfLayerAnnotation(page, ImageViewer.Image.Width / page.Size.Width));
        }

        private static Stream Rewound(Stream s)
        {
            s.Position = 0;
            return s;
        }

        public void Save(string fileName, ImageEncoder encoder)
        {
            ImageViewer.Save(fileName, encoder);
        }

        /// <summary>Draws the visible annotations into the image and removes them.</summary>
        public void Burn()
        {
            if (ImageViewer.Image == null) return;
            using (var bmp = ImageViewer.Image.ToBitmap())
            {
                using (var g = System.Drawing.Graphics.FromImage(bmp))
                    foreach (var a in Annotations.Layers.SelectMany(l => l.Items).Where(a => a.IsVisible))
                    {
                        var r = new System.Drawing.RectangleF((float)a.Bounds.X, (float)a.Bounds.Y, (float)a.Bounds.Width, (float)a.Bounds.Height);
                        if (a.Bounds.IsEmpty) continue;
                        if (a.Fill != null && a.Fill.Color.A > 0)
                            using (var b = new System.Drawing.SolidBrush(a.Fill.Color)) g.FillRectangle(b, r);
                        if (a.Outline != null)
                            using (var p = new System.Drawing.Pen(a.Outline.Color, a.Outline.Width)) g.DrawRectangle(p, r.X, r.Y, r.Width, r.Height);
                        if (a is WpfTextAnnotation t && t.Font != null)
                            using (var f = new System.Drawing.Font(t.Font.Name, t.Font.Size))
                            using (var b = new System.Drawing.SolidBrush(t.FontBrush != null ? t.FontBrush.Color : System.Drawing.Color.Black))
                                g.DrawString(t.Text, f, b, r);
                    }
                ImageViewer.Image = AtalaImage.FromBitmap(bmp);
            }
            foreach (var l in Annotations.Layers) l.Items.Clear();
        }

        /// <summary>A left-button press on the page starts setting the bounds of the annotation just made with none.</summary>
        protected override void OnPreviewMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            var a = Annotations.ActiveAnnotation;
            if (a != null && a.Bounds.Width <= 0 && a.Bounds.Height <= 0 && e.OriginalSource == ImageViewer.Page)
            {
                _drawn = a;
                _start = ImageViewer.ImagePoint(e);
                CaptureMouse();
                e.Handled = true;
            }
            base.OnPreviewMouseLeftButtonDown(e);
        }

        protected override void OnPreviewMouseMove(MouseEventArgs e)
        {
            if (_drawn != null && e.LeftButton == MouseButtonState.Pressed)
            {
                Point p = ImageViewer.ImagePoint(e);
                _drawn.Bounds = new Rect(_start, p);
                var line = _drawn as WpfLineAnnotation;
                if (line != null)
                {
                    line.Start = _start;
                    line.End = p;
                }
                _overlay.InvalidateVisual();
                e.Handled = true;
            }
            base.OnPreviewMouseMove(e);
        }

        protected override void OnPreviewMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            if (_drawn != null)
            {
                _drawn = null;
                ReleaseMouseCapture();
                e.Handled = true;
            }
            base.OnPreviewMouseLeftButtonUp(e);
        }

        /// <summary>Draws the visible annotations of the viewer's layers over its page, at its zoom and scroll.</summary>
        private class AnnotationOverlay : FrameworkElement
        {
            private readonly AtalaAnnotationViewer _viewer;

            public AnnotationOverlay(AtalaAnnotationViewer viewer)
            {
                _viewer = viewer;
                IsHitTestVisible = false;
            }

            protected override void OnRender(DrawingContext dc)
            {
                AtalaImageViewer iv = _viewer.ImageViewer;
                if (iv.Image == null || _viewer.Annotations.Visibility != Visibility.Visible) return;
                Point origin = iv.Page.TranslatePoint(new Point(0, 0), this);
                dc.PushClip(new RectangleGeometry(new Rect(0, 0, iv.ViewportWidth, iv.ViewportHeight)));
                dc.PushTransform(new MatrixTransform(iv.Zoom, 0, 0, iv.Zoom, origin.X, origin.Y));
                foreach (var a in _viewer.Annotations.Layers.SelectMany(l => l.Items).Where(a => a.IsVisible && !a.Bounds.IsEmpty))
                {
                    Rect b = a.Bounds;
                    var fill = a.Fill == null ? null : Brush(a.Fill.Color);
                    var pen = a.Outline == null ? null : new Pen(Brush(a.Outline.Color), a.Outline.Width);
                    var text = a as WpfTextAnnotation;
                    var line = a as WpfLineAnnotation;
                    if (line != null) dc.DrawLine(pen, line.Start, line.End);
                    else if (a is WpfEllipseAnnotation) dc.DrawEllipse(fill, pen, new Point(b.X + b.Width / 2, b.Y + b.Height / 2), b.Width / 2, b.Height / 2);
                    else if (a is WpfRectangleAnnotation || text != null) dc.DrawRectangle(fill, pen, b);
                    if (text != null && text.Font != null && b.Width > 0 && b.Height > 0)
                        dc.DrawText(new FormattedText(text.Text ?? string.Empty, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, new Typeface(text.Font.Name),
                            Math.Max(1, text.Font.Size * iv.Image.Resolution.Y / 72), Brush(text.FontBrush?.Color ?? System.Drawing.Color.Black), VisualTreeHelper.GetDpi(this).PixelsPerDip)
                            { MaxTextWidth = b.Width, MaxTextHeight = b.Height }, b.TopLeft);
                }
            }

            private static Brush Brush(System.Drawing.Color c)
            {
                return new SolidColorBrush(Color.FromArgb(c.A, c.R, c.G, c.B));
            }
        }
    }
}
