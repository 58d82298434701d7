// Stand-in for Atalasoft DotImage's image print document (not served): a PrintDocument that
// prints one image a page into the page margins (its own size, shrunk only, or fitted); the
// images come from a collection or, page by page, from the GetImage event.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;

namespace Atalasoft.Imaging.WinControls
{
    public enum PrintScaleMode { None, FitToEdges, Flexible, BestFit }

    public class PrintImageEventArgs : EventArgs
    {
        public PrintImageEventArgs(int imageIndex) { ImageIndex = imageIndex; }
        public int ImageIndex { get; private set; }
        public AtalaImage Image { get; set; }
        public bool HasMorePages { get; set; }
    }

    public delegate void PrintImageEventHandler(object sender, PrintImageEventArgs e);

    public class ImagePrintDocument : PrintDocument
    {
        private readonly List<AtalaImage> _images = new List<AtalaImage>();
        private int _next;

        public ImagePrintDocument(ImageCollection images) { SetImagesFromImageCollection(images); }

        public ImagePrintDocument(AtalaImage image)
        {
            if (image != null) _images.Add(image);
        }

        public PrintScaleMode ScaleMode { get; set; }

        /// <summary>Asks for the image of each page; without a handler the images given are printed.</summary>
        public event PrintImageEventHandler GetImage;

        public void SetImagesFromImageCollection(ImageCollection images)
        {
            _images.Clear();
            _images.AddRange(images);
        }

        protected override void OnBeginPrint(PrintEventArgs e)
        {
            _next = 0;
            base.OnBeginPrint(e);
        }

        protected override void OnPrintPage(PrintPageEventArgs e)
        {
            AtalaImage image = null;
            if (GetImage != null)
            {
                var args = new PrintImageEventArgs(_next++);
                GetImage(this, args);
                image = args.Image;
                e.HasMorePages = args.HasMorePages;
            }
            else
            {
                if (_next < _images.Count) image = _images[_next++];
                e.HasMorePages = _next < _images.Count;
            }
            if (image != null)
                using (Bitmap b = image.ToBitmap())
                {
                    Rectangle m = e.MarginBounds;
                    float w = b.Width * 100f / b.HorizontalResolution, h = b.Height * 100f / b.VerticalResolution;
                    float scale = ScaleMode == PrintScaleMode.None ? 1 : Math.Min(m.Width / w, m.Height / h);
                    if (ScaleMode == PrintScaleMode.Flexible) scale = Math.Min(1, scale);
                    e.Graphics.DrawImage(b, m.Left, m.Top, w * scale, h * scale);
                }
            base.OnPrintPage(e);
        }
    }
}
