// Stand-in for Atalasoft DotImage's WPF viewers (not served), painting nothing. The annotation
// viewer is a plain object (not a WPF element) that holds the page image and its annotation
// layer, so the code that keeps one loads under Mono, which has no WPF; its image viewer is a
// WPF ScrollViewer made on first use and shows the annotation viewer's image.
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
        private readonly Atalasoft.Annotate.Wpf.AtalaAnnotationViewer _owner;
        public AtalaImageViewer() : this(new Atalasoft.Annotate.Wpf.AtalaAnnotationViewer()) { }
        internal AtalaImageViewer(Atalasoft.Annotate.Wpf.AtalaAnnotationViewer owner) { _owner = owner; }
        public AtalaImage Image { get { return _owner.Image; } set { _owner.Image = value; } }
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

    public class AtalaAnnotationViewer : DependencyObject
    {
        private object _imageViewer;
        internal AtalaImage Image;
        public AtalaImageViewer ImageViewer { get { return (AtalaImageViewer)(_imageViewer ?? (_imageViewer = new AtalaImageViewer(this))); } }
        public WpfAnnotationController Annotations { get; private set; } = new WpfAnnotationController();

        public void Open(string fileName) { Open(fileName, 0); }

        public void Open(string fileName, int frame)
        {
            Image = new AtalaImage(fileName, frame);
            Annotations.Layers.Clear();
            if (!fileName.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase)) return;
            using (var fs = File.OpenRead(fileName))
            {
                var page = (LayerData)new PdfAnnotationDataImporter(fs).Import()[frame];
                if (!page.Size.IsEmpty) Annotations.Layers.Add(new WpfAnnotationUI(page));
            }
        }

        public void Save(string fileName, ImageEncoder encoder) { Image.Save(fileName, encoder, null); }
    }
}
