// Stand-in for Atalasoft DotImage's Windows Forms annotation viewer (not served), which opens a
// page and its PDF annotation layer (annotations are not drawn). The thumbnail views are in ThumbnailView.cs.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Atalasoft.Annotate;
using Atalasoft.Annotate.Importers;
using Atalasoft.Imaging;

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

    /// <summary>Opens a page and its annotation layer; the page is shown by AnnotateViewer.cs.</summary>
    public partial class AnnotateViewer
    {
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
