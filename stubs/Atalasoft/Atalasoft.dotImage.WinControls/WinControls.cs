// Stand-in for Atalasoft DotImage's Windows Forms controls (not served): the thumbnail view as a
// list of thumbnails (file, frame, text, tag, selection) on a plain control that paints nothing,
// and the Windows Forms annotation viewer, which opens a page and its PDF annotation layer.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Atalasoft.Annotate;
using Atalasoft.Annotate.Importers;
using Atalasoft.Imaging;

namespace Atalasoft.Imaging.WinControls
{
    public enum ThumbLoadMethod { WhenVisible, OnDemand }

    public class Thumbnail
    {
        public Thumbnail(string filePath, int frameIndex, string text) { FilePath = filePath; FrameIndex = frameIndex; Text = text; }
        public string FilePath { get; set; }
        public int FrameIndex { get; set; }
        public string Text { get; set; }
        public object Tag { get; set; }
        public bool Selected { get; set; }
    }

    public class ThumbnailCollection : List<Thumbnail>
    {
        public void Add(string filePath, int frameIndex, string text) { Add(new Thumbnail(filePath, frameIndex, text)); }
    }

    public class ThumbnailView : Control
    {
        public ThumbnailCollection Items { get; private set; } = new ThumbnailCollection();
        public ThumbLoadMethod LoadMethod { get; set; }
        public List<Thumbnail> SelectedItems { get { return Items.Where(t => t.Selected).ToList(); } }
        public int[] SelectedIndices { get { return Enumerable.Range(0, Items.Count).Where(i => Items[i].Selected).ToArray(); } }
        public void ClearSelection() { Items.ForEach(t => t.Selected = false); }
    }
}

namespace Atalasoft.Annotate.UI
{
    /// <summary>An annotation as shown on a page.</summary>
    public class AnnotationUI
    {
        public AnnotationUI(AnnotationData data) { Data = data; }
        public AnnotationData Data { get; private set; }
        public RectangleF Bounds { get { return Data.Bounds; } }
    }

    public class AnnotationUIFactoryCollection { }

    /// <summary>A page's layer of annotations.</summary>
    public class LayerAnnotation
    {
        private readonly LayerData _data;
        public LayerAnnotation(LayerData data) { _data = data; }
        public List<AnnotationUI> Items { get; private set; } = new List<AnnotationUI>();

        public void CreateAnnotationUIObjects(AnnotationUIFactoryCollection factories)
        {
            foreach (AnnotationData d in _data.Items) Items.Add(new AnnotationUI(d));
        }
    }

    public class LayerCollection : List<LayerAnnotation> { }

    public class AnnotationController : IDisposable
    {
        public LayerCollection Layers { get; private set; } = new LayerCollection();
        public void Dispose() { }
    }

    /// <summary>Opens a page and its annotation layer; it shows nothing.</summary>
    public class AnnotateViewer
    {
        public AtalaImage Image { get; set; }
        public AnnotationController Annotations { get; private set; } = new AnnotationController();

        public void Open(string fileName, int frame)
        {
            Image = new AtalaImage(fileName, frame);
            Annotations.Layers.Clear();
            if (!fileName.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase)) return;
            using (var fs = File.OpenRead(fileName))
            {
                var page = (LayerData)new PdfAnnotationDataImporter(fs).Import()[frame];
                if (!page.Size.IsEmpty) Annotations.Layers.Add(new LayerAnnotation(page));
            }
        }
    }
}
