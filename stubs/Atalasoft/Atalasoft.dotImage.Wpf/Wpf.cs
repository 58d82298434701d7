// Stand-in for Atalasoft DotImage's WPF viewers (not served): plain controls that hold the page
// image and its annotation layer and paint nothing. WPF does not run under Mono: these compile.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Atalasoft.Annotate;
using Atalasoft.Annotate.Formatters;
using Atalasoft.Annotate.Importers;
using Atalasoft.Imaging;
using Atalasoft.Imaging.Codec;
using Atalasoft.Imaging.Wpf;

namespace Atalasoft.Imaging.Wpf
{
    public class AtalaImageViewer : ScrollViewer
    {
        public AtalaImage Image { get; set; }
        public Point ScrollPosition { get; set; }
        public double Zoom { get; set; } = 1;

        public void Save(string fileName, ImageEncoder encoder) { Image.Save(fileName, encoder, null); }
    }
}

namespace Atalasoft.Annotate.Wpf
{
    /// <summary>A layer of annotations on the page.</summary>
    public class WpfAnnotationUI
    {
        public WpfAnnotationUI(LayerData data) { Data = data; }
        public LayerData Data { get; private set; }
        public object CreateDataSnapshot() { return Data.Clone(); }
    }

    public class WpfAnnotationController
    {
        public List<WpfAnnotationUI> Layers { get; private set; } = new List<WpfAnnotationUI>();
        public WpfAnnotationUI CurrentLayer { get { return Layers.FirstOrDefault(); } }
        public int CountAnnotations() { return Layers.Sum(l => l.Data.Items.Count + (l.Data.Size.IsEmpty ? 0 : 1)); }
        public void Save(string fileName, IAnnotationDataFormatter formatter) { File.WriteAllText(fileName, string.Empty); }
        public void Load(string fileName, IAnnotationDataFormatter formatter) { }
    }

    public class AtalaAnnotationViewer : Control
    {
        public AtalaImageViewer ImageViewer { get; private set; } = new AtalaImageViewer();
        public WpfAnnotationController Annotations { get; private set; } = new WpfAnnotationController();

        public void Open(string fileName) { Open(fileName, 0); }

        public void Open(string fileName, int frame)
        {
            ImageViewer.Image = new AtalaImage(fileName, frame);
            Annotations.Layers.Clear();
            if (!fileName.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase)) return;
            using (var fs = File.OpenRead(fileName))
            {
                var page = (LayerData)new PdfAnnotationDataImporter(fs).Import()[frame];
                if (!page.Size.IsEmpty) Annotations.Layers.Add(new WpfAnnotationUI(page));
            }
        }

        public void Save(string fileName, ImageEncoder encoder) { ImageViewer.Save(fileName, encoder); }
    }
}
