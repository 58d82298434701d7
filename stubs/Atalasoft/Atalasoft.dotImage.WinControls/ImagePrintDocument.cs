// Stand-in for Atalasoft DotImage's image print document (not served): a PrintDocument that
// prints one image a page, scaled into the page margins; the images come from a collection or,
// page by page, from the GetImage event.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;

namespace Atalasoft.Imaging.WinControls
{
    public enum PrintScaleMode { None, BestFit, FitToEdges }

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
        private int _index;

        public ImagePrintDocument(AtalaImage image)
        {
            if (image != null) _images.Add(image);
        }

        public PrintScaleMode ScaleMode { get; set; } = PrintScaleMode.BestFit;

        /// <summary>Asks for the image of each page; without a handler the collection is printed.</summary>
        public event PrintImageEventHandler GetImage;

        public void SetImagesFromImageCollection(ImageCollection images)
        {
            _images.Clear();
            foreach (AtalaImage img in images) _images.Add(img);
        }

        protected override void OnBeginPrint(PrintEventArgs e)
        {
            _index = 0;
            base.OnBeginPrint(e);
        }

        protected override void OnPrintPage(PrintPageEventArgs e)
        {
            AtalaImage image;
            if (GetImage != null)
            {
                var args = new PrintImageEventArgs(_index);
                GetImage(this, args);
                image = args.Image;
                e.HasMorePages = args.HasMorePages;
            }
            else
            {
                image = _index < _images.Count ? _images[_index] : null;
                e.HasMorePages = _index < _images.Count - 1;
            }
            _index++;
            if (image != null)
                using (Bitmap bmp = image.ToBitmap())
                    e.Graphics.DrawImage(bmp, Fit(bmp.Size, ScaleMode == PrintScaleMode.FitToEdges ? e.PageBounds : e.MarginBounds));
            base.OnPrintPage(e);
        }

        /// <summary>The image's rectangle in the page area: a pixel a hundredth of an inch, or scaled to fit.</summary>
        private Rectangle Fit(Size size, Rectangle area)
        {
            if (ScaleMode == PrintScaleMode.None) return new Rectangle(area.Location, size);
            double scale = Math.Min((double)area.Width / size.Width, (double)area.Height / size.Height);
            return new Rectangle(area.X, area.Y, (int)(size.Width * scale), (int)(size.Height * scale));
        }
    }
}
