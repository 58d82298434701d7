// Stand-in for Atalasoft DotImage's AtalaImage (not served): one image frame held as a
// System.Drawing bitmap (32bpp) with the pixel format it stands for, and the members the suite calls.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using Atalasoft.Imaging.Codec;

namespace Atalasoft.Imaging
{
    public enum PixelFormat
    {
        Pixel1bppIndexed,
        Pixel8bppIndexed,
        Pixel8bppGrayscale,
        Pixel16bppGrayscale,
        Pixel16bppGrayscaleAlpha,
        Pixel24bppBgr,
        Pixel32bppBgr,
        Pixel32bppBgra,
    }

    public enum ResolutionUnit { DotsPerInch, DotsPerCentimeter }

    public struct Dpi
    {
        public Dpi(double x, double y, ResolutionUnit units) : this() { X = (float)x; Y = (float)y; Units = units; }
        public float X { get; set; }
        public float Y { get; set; }
        public ResolutionUnit Units { get; set; }
    }

    public delegate void ProgressEventHandler(object sender, EventArgs e);

    /// <summary>A file stream, as DotImage opens its files.</summary>
    public class AtalaFileStream : FileStream
    {
        public AtalaFileStream(string path, FileMode mode, FileAccess access)
            : base(path, mode, access, access == FileAccess.Read ? FileShare.ReadWrite | FileShare.Delete : FileShare.Read) { }
    }

    public class ImageCollection : List<AtalaImage>, IDisposable
    {
        public ImageCollection() { }

        /// <summary>Every frame of the file or stream.</summary>
        public ImageCollection(string fileName, ProgressEventHandler progress)
        {
            using (var fs = File.OpenRead(fileName)) Load(fs);
        }

        public ImageCollection(Stream stream, ProgressEventHandler progress) { Load(stream); }

        private void Load(Stream stream)
        {
            int n = RegisteredDecoders.GetImageInfo(stream).FrameCount;
            for (int i = 0; i < n; i++) Add(new AtalaImage(stream, i, null));
        }

        public void Dispose()
        {
            ForEach(i => i.Dispose());
        }
    }

    public class AtalaImage : IDisposable
    {
        private Bitmap _bitmap;
        private PixelFormat _format;

        /// <summary>Loads the first frame of an image file.</summary>
        public AtalaImage(string fileName) : this(fileName, 0) { }

        public AtalaImage(string fileName, int frame) : this(fileName, frame, null) { }

        public AtalaImage(string fileName, int frame, ProgressEventHandler progress)
        {
            // The progress handler is ignored here and by the other constructors that take one, so
            // it is never called, whereas DotImage reports loading progress through it.
            using (var fs = File.OpenRead(fileName)) Take(Decode(fs, frame, null));
        }

        public AtalaImage(Stream stream, ProgressEventHandler progress) : this(stream, 0, null, progress) { }

        public AtalaImage(Stream stream, int frame) : this(stream, frame, null, null) { }

        public AtalaImage(Stream stream, int frame, ProgressEventHandler progress) : this(stream, frame, null, progress) { }

        /// <summary>Frame of a stream, read by the decoder given or the registered one that knows it.</summary>
        public AtalaImage(Stream stream, int frame, ImageDecoder decoder, ProgressEventHandler progress)
        {
            Take(Decode(stream, frame, decoder));
        }

        /// <summary>A new image filled with one colour.</summary>
        public AtalaImage(int width, int height, PixelFormat pixelFormat, Color fill)
        {
            // The pixels are always held as 32bpp ARGB whatever pixelFormat is given; only the
            // reported PixelFormat and ColorDepth follow the argument. DotImage instead stores the
            // pixel data in the requested format.
            _bitmap = new Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
            _bitmap.SetResolution(96, 96);
            using (var g = Graphics.FromImage(_bitmap)) g.Clear(fill);
            _format = pixelFormat;
        }

        private AtalaImage(Bitmap bitmap, PixelFormat format)
        {
            _bitmap = bitmap;
            _format = format;
        }

        private static AtalaImage Decode(Stream stream, int frame, ImageDecoder decoder)
        {
            if (decoder == null) decoder = RegisteredDecoders.GetDecoder(stream);
            if (decoder == null) throw new CodecException("No decoder for this image.");
            stream.Position = 0;
            var multi = decoder as MultiFramedImageDecoder;
            return multi != null ? multi.Read(stream, frame, null) : decoder.Read(stream, null);
        }

        private void Take(AtalaImage image)
        {
            if (image == null) throw new CodecException("The frame could not be read.");
            _bitmap = image._bitmap;
            _format = image._format;
        }

        /// <summary>Frame of a System.Drawing image, with the pixel format it holds.</summary>
        internal static AtalaImage FromImage(Image img, int frame)
        {
            if (frame > 0) img.SelectActiveFrame(FrameDimension.Page, frame);
            var bmp = new Bitmap(img.Width, img.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
            bmp.SetResolution(img.HorizontalResolution, img.VerticalResolution);
            using (var g = Graphics.FromImage(bmp)) g.DrawImage(img, 0, 0, img.Width, img.Height);
            return new AtalaImage(bmp, FormatOf(img.PixelFormat));
        }

        internal static AtalaImage FromPixels(int width, int height, int[] argb, float dpiX, float dpiY, PixelFormat format)
        {
            var bmp = new Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
            bmp.SetResolution(dpiX, dpiY);
            var img = new AtalaImage(bmp, format);
            int i = 0;
            img.MapPixels(c => Color.FromArgb(argb[i++]));
            return img;
        }

        public static AtalaImage FromBitmap(Bitmap bitmap) { return FromImage(bitmap, 0); }

        public static AtalaImage FromBitmap(Bitmap bitmap, bool ownBitmap) { return FromImage(bitmap, 0); }

        private static PixelFormat FormatOf(System.Drawing.Imaging.PixelFormat f)
        {
            switch (f)
            {
                case System.Drawing.Imaging.PixelFormat.Format1bppIndexed: return PixelFormat.Pixel1bppIndexed;
                case System.Drawing.Imaging.PixelFormat.Format4bppIndexed:
                case System.Drawing.Imaging.PixelFormat.Format8bppIndexed: return PixelFormat.Pixel8bppIndexed;
                case System.Drawing.Imaging.PixelFormat.Format16bppGrayScale: return PixelFormat.Pixel16bppGrayscale;
                case System.Drawing.Imaging.PixelFormat.Format24bppRgb: return PixelFormat.Pixel24bppBgr;
                case System.Drawing.Imaging.PixelFormat.Format32bppRgb: return PixelFormat.Pixel32bppBgr;
                default: return PixelFormat.Pixel32bppBgra;
            }
        }

        /// <summary>The number of frames of an image file.</summary>
        public static int GetFrameCount(string fileName)
        {
            using (var fs = File.OpenRead(fileName))
                return RegisteredDecoders.GetImageInfo(fs).FrameCount;
        }

        public int Width { get { return _bitmap.Width; } }
        public int Height { get { return _bitmap.Height; } }
        public Size Size { get { return _bitmap.Size; } }
        public PixelFormat PixelFormat { get { return _format; } }

        public int ColorDepth
        {
            get
            {
                switch (_format)
                {
                    case PixelFormat.Pixel1bppIndexed: return 1;
                    case PixelFormat.Pixel8bppIndexed: case PixelFormat.Pixel8bppGrayscale: return 8;
                    case PixelFormat.Pixel16bppGrayscale: case PixelFormat.Pixel16bppGrayscaleAlpha: return 16;
                    case PixelFormat.Pixel24bppBgr: return 24;
                    default: return 32;
                }
            }
        }

        public Dpi Resolution
        {
            get { return new Dpi(_bitmap.HorizontalResolution, _bitmap.VerticalResolution, ResolutionUnit.DotsPerInch); }
            set { _bitmap.SetResolution(value.X, value.Y); }
        }

        /// <summary>A copy in another pixel format: 1bpp is a threshold at half brightness, 8bpp grey.</summary>
        public AtalaImage GetChangedPixelFormat(PixelFormat pixelFormat)
        {
            var copy = new AtalaImage(ToBitmap(), pixelFormat);
            // Only the 1bpp and 8bpp greyscale targets change any pixels. Every other format gives
            // the same 32bpp pixels under the new PixelFormat label, unlike DotImage, which
            // converts the pixel data to that format.
            if (pixelFormat == PixelFormat.Pixel1bppIndexed) copy.MapPixels(c => c.GetBrightness() < 0.5f ? Color.Black : Color.White);
            else if (pixelFormat == PixelFormat.Pixel8bppGrayscale)
                copy.MapPixels(c => { int v = (int)(c.R * 0.299 + c.G * 0.587 + c.B * 0.114); return Color.FromArgb(v, v, v); });
            return copy;
        }

        /// <summary>Drawing surface on the pixels.</summary>
        public Graphics GetGraphics() { return Graphics.FromImage(_bitmap); }

        /// <summary>Changes every pixel through the function.</summary>
        internal void MapPixels(Func<Color, Color> map)
        {
            var rect = new Rectangle(0, 0, Width, Height);
            BitmapData data = _bitmap.LockBits(rect, ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
            var px = new int[Width * Height];
            System.Runtime.InteropServices.Marshal.Copy(data.Scan0, px, 0, px.Length);
            for (int i = 0; i < px.Length; i++) px[i] = map(Color.FromArgb(px[i])).ToArgb();
            System.Runtime.InteropServices.Marshal.Copy(px, 0, data.Scan0, px.Length);
            _bitmap.UnlockBits(data);
        }

        /// <summary>The pixels as 32bpp ARGB values, row by row.</summary>
        internal int[] GetPixels()
        {
            BitmapData data = _bitmap.LockBits(new Rectangle(0, 0, Width, Height), ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
            var px = new int[Width * Height];
            System.Runtime.InteropServices.Marshal.Copy(data.Scan0, px, 0, px.Length);
            _bitmap.UnlockBits(data);
            return px;
        }

        /// <summary>A new image from a bitmap made from this one, in the given format.</summary>
        internal AtalaImage Derive(Bitmap bitmap, PixelFormat format) { return new AtalaImage(bitmap, format); }

        public void Save(string fileName, ImageEncoder encoder, ProgressEventHandler progress)
        {
            using (var fs = new FileStream(fileName, FileMode.Create, FileAccess.ReadWrite)) encoder.Save(fs, this, progress);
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
