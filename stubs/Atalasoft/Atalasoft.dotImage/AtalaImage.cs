// Stand-in for Atalasoft DotImage's AtalaImage (not served): one image frame held as a
// System.Drawing bitmap, with the members the suite calls.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

namespace Atalasoft.Imaging
{
    public enum PixelFormat
    {
        Pixel1bppIndexed,
        Pixel8bppIndexed,
        Pixel24bppBgr,
        Pixel32bppBgra,
    }

    public class AtalaImage : IDisposable
    {
        private Bitmap _bitmap;

        /// <summary>Loads the first frame of an image file.</summary>
        public AtalaImage(string fileName) : this(fileName, 0) { }

        public AtalaImage(string fileName, int frame)
        {
            using (var fs = File.OpenRead(fileName))
            using (var img = Image.FromStream(fs))
            {
                if (frame > 0)
                    img.SelectActiveFrame(FrameDimension.Page, frame);
                _bitmap = new Bitmap(img);
                _bitmap.SetResolution(img.HorizontalResolution, img.VerticalResolution);
                SourcePixelFormat = img.PixelFormat;
            }
        }

        private AtalaImage(Bitmap bitmap)
        {
            _bitmap = bitmap;
            SourcePixelFormat = bitmap.PixelFormat;
        }

        private System.Drawing.Imaging.PixelFormat SourcePixelFormat;

        public static AtalaImage FromBitmap(Bitmap bitmap)
        {
            return new AtalaImage(new Bitmap(bitmap));
        }

        /// <summary>The number of frames of an image file.</summary>
        public static int GetFrameCount(string fileName)
        {
            using (var fs = File.OpenRead(fileName))
            using (var img = Image.FromStream(fs))
                return img.GetFrameCount(FrameDimension.Page);
        }

        public int Width { get { return _bitmap.Width; } }
        public int Height { get { return _bitmap.Height; } }

        public PixelFormat PixelFormat
        {
            get
            {
                switch (SourcePixelFormat)
                {
                    case System.Drawing.Imaging.PixelFormat.Format1bppIndexed: return PixelFormat.Pixel1bppIndexed;
                    case System.Drawing.Imaging.PixelFormat.Format8bppIndexed: return PixelFormat.Pixel8bppIndexed;
                    case System.Drawing.Imaging.PixelFormat.Format24bppRgb: return PixelFormat.Pixel24bppBgr;
                    default: return PixelFormat.Pixel32bppBgra;
                }
            }
        }

        /// <summary>A copy of the image as a bitmap.</summary>
        public Bitmap ToBitmap()
        {
            var copy = new Bitmap(_bitmap);
            copy.SetResolution(_bitmap.HorizontalResolution, _bitmap.VerticalResolution);
            return copy;
        }

        public void Dispose()
        {
            _bitmap.Dispose();
        }
    }
}
