// Stand-in for Atalasoft DotImage's WPF annotation viewer (not served): an AtalaImageViewer with
// layers of annotations over it. Copy, cut and paste work on the selected annotations inside
// this process (marked on the system clipboard, so other copied data replaces them); Burn
// draws the annotations' boxes and text into the image with System.Drawing.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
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
        public Visibility Visibility { get; set; }

        public event EventHandler SelectedAnnotationsChanged;

        public WpfAnnotationController()
        {
            _selected.CollectionChanged += (s, e) => SelectedAnnotationsChanged?.Invoke(this, EventArgs.Empty);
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

        /// <summary>The annotations on the layers; a page's own (PDF) annotations count as one.</summary>
        public int CountAnnotations()
        {
            return Layers.Sum(l => l.Items.Count + (l.Data.Size.IsEmpty ? 0 : 1));
        }

        /// <summary>The formatters hold no data, so the file written is empty and a load adds nothing.</summary>
        public void Save(string fileName, IAnnotationDataFormatter formatter)
        {
            File.WriteAllText(fileName, string.Empty);
        }

        public void Load(string fileName, IAnnotationDataFormatter formatter) { }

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
        public AtalaAnnotationViewer()
        {
            ImageViewer = new AtalaImageViewer();
            Annotations = new WpfAnnotationController();
            Content = ImageViewer;
        }

        public AtalaImageViewer ImageViewer { get; private set; }
        public WpfAnnotationController Annotations { get; private set; }

        /// <summary>
        /// Opens a page (0-based) of an image file; the annotations of the last page go, and a PDF
        /// page's own annotations make its layer.
        /// </summary>
        public void Open(string fileName, int frame = 0, object annotationData = null)
        {
            using (var fs = File.OpenRead(fileName))
                Open(fs, frame);
        }

        public void Open(Stream stream, int frame)
        {
            ImageViewer.Open(stream, frame);
            Annotations.Layers.Clear();
            Annotations.SelectedAnnotations.Clear();
            if (!(ImageViewer.Image != null && new Atalasoft.Imaging.Codec.Pdf.PdfDecoder().IsValidFormat(Rewound(stream)))) return;
            var page = (LayerData)new PdfAnnotationDataImporter(stream).Import()[frame];
            if (!page.Size.IsEmpty) Annotations.Layers.Add(new WpfLayerAnnotation(page));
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
    }
}
