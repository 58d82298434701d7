// Stand-in for Atalasoft DotImage's codecs (not served): decoders and encoders registered by type.
// JPEG/PNG/GIF/BMP go through System.Drawing, TIFF through BitMiracle.LibTiff.NET, PDF pages are
// written with PDFsharp and rendered by poppler's pdftoppm at the asked resolution. The rare
// formats (PCX, TGA, WMF, EMF, PSD, WBMP, TLA, PCD, Office) are known by name only: they
// recognise no file and write none.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Text;

namespace Atalasoft.Imaging.Codec
{
    public class CodecException : Exception
    {
        public CodecException(string message) : base(message) { }
    }

    public class ImageInfo
    {
        public int FrameCount { get; set; }
        public Size Size { get; set; }
    }

    public abstract class ImageDecoder
    {
        public abstract bool IsValidFormat(Stream stream);
        public abstract AtalaImage Read(Stream stream, ProgressEventHandler progress);
        public abstract ImageInfo GetImageInfo(Stream stream);

        /// <summary>Whether the stream begins with the bytes (Latin-1 text), the stream left at its start.</summary>
        internal static bool StartsWith(Stream stream, string magic)
        {
            stream.Position = 0;
            var b = new byte[magic.Length];
            int n = stream.Read(b, 0, b.Length);
            stream.Position = 0;
            return n == b.Length && Encoding.GetEncoding(28591).GetString(b) == magic;
        }

        internal static MemoryStream Copy(Stream stream)
        {
            stream.Position = 0;
            var ms = new MemoryStream();
            stream.CopyTo(ms);
            stream.Position = 0;
            ms.Position = 0;
            return ms;
        }
    }

    public abstract class MultiFramedImageDecoder : ImageDecoder
    {
        public abstract int GetFrameCount(Stream stream);
        public abstract AtalaImage Read(Stream stream, int frameIndex, ProgressEventHandler progress);
        public abstract ImageInfo GetImageInfo(Stream stream, int frameIndex);
    }

    /// <summary>Single-frame formats System.Drawing reads, known by their first bytes.</summary>
    public abstract class GdiDecoder : ImageDecoder
    {
        private readonly string _magic;
        protected GdiDecoder(string magic) { _magic = magic; }

        public override bool IsValidFormat(Stream stream) { return _magic != null && StartsWith(stream, _magic); }

        /// <summary>
        /// The progress handler is never called by any decoder or encoder in this stub, whereas
        /// DotImage reports progress through it.
        /// </summary>
        public override AtalaImage Read(Stream stream, ProgressEventHandler progress)
        {
            if (!IsValidFormat(stream)) throw new CodecException(GetType().Name + ": not an image of this type.");
            using (var img = Image.FromStream(Copy(stream))) return AtalaImage.FromImage(img, 0);
        }

        public override ImageInfo GetImageInfo(Stream stream)
        {
            using (var img = Image.FromStream(Copy(stream))) return new ImageInfo { FrameCount = 1, Size = img.Size };
        }
    }

    public class JpegDecoder : GdiDecoder { public JpegDecoder() : base("\xFF\xD8") { } }
    public class PngDecoder : GdiDecoder { public PngDecoder() : base("\x89PNG") { } }
    public class GifDecoder : GdiDecoder { public GifDecoder() : base("GIF8") { } }
    public class BmpDecoder : GdiDecoder { public BmpDecoder() : base("BM") { } }
    public class PcxDecoder : GdiDecoder { public PcxDecoder() : base(null) { } }
    public class TgaDecoder : GdiDecoder { public TgaDecoder() : base(null) { } }
    public class WmfDecoder : GdiDecoder { public WmfDecoder() : base(null) { } }
    public class EmfDecoder : GdiDecoder { public EmfDecoder() : base(null) { } }
    public class PsdDecoder : GdiDecoder { public PsdDecoder() : base(null) { } }
    public class WbmpDecoder : GdiDecoder { public WbmpDecoder() : base(null) { } }
    public class TlaDecoder : GdiDecoder { public TlaDecoder() : base(null) { } }
    public class PcdDecoder : GdiDecoder { public PcdDecoder() : base(null) { } }

    /// <summary>The registered decoders; changed and read from several threads.</summary>
    public class DecoderCollection : System.Collections.ObjectModel.Collection<ImageDecoder>
    {
        protected override void InsertItem(int index, ImageDecoder item) { lock (this) base.InsertItem(index, item); }
        protected override void RemoveItem(int index) { lock (this) base.RemoveItem(index); }
        internal ImageDecoder[] Snapshot() { lock (this) return this.ToArray(); }
    }

    /// <summary>The decoders AtalaImage and the frame counts use, in order.</summary>
    public static class RegisteredDecoders
    {
        public static readonly DecoderCollection Decoders = new DecoderCollection
        {
            new JpegDecoder(), new PngDecoder(), new GifDecoder(), new BmpDecoder(), new TiffDecoder(),
        };

        /// <summary>The registered decoder of exactly that type; throws when none is.</summary>
        public static ImageDecoder GetDecoderFromType(Type type)
        {
            ImageDecoder d = Decoders.Snapshot().FirstOrDefault(x => x.GetType() == type);
            if (d == null) throw new CodecException("No decoder of type " + type.Name + " is registered.");
            return d;
        }

        public static ImageDecoder GetDecoder(Stream stream)
        {
            return Decoders.Snapshot().FirstOrDefault(d => d.IsValidFormat(stream));
        }

        public static ImageInfo GetImageInfo(string fileName)
        {
            using (var fs = File.OpenRead(fileName)) return GetImageInfo(fs);
        }

        public static ImageInfo GetImageInfo(Stream stream)
        {
            ImageDecoder d = GetDecoder(stream);
            if (d == null) throw new CodecException("No registered decoder knows this image.");
            ImageInfo info = d.GetImageInfo(stream);
            var multi = d as MultiFramedImageDecoder;
            if (multi != null) info.FrameCount = multi.GetFrameCount(stream);
            stream.Position = 0;
            return info;
        }
    }

    public abstract class CodecCompression { }

    public class EncoderCompressionEventArgs : EventArgs
    {
        public EncoderCompressionEventArgs(AtalaImage image, CodecCompression compression) { Image = image; Compression = compression; }
        public AtalaImage Image { get; private set; }
        public CodecCompression Compression { get; set; }
    }

    public delegate void EncoderCompressionEventHandler(object sender, EncoderCompressionEventArgs e);

    public abstract class ImageEncoder
    {
        public abstract void Save(Stream stream, AtalaImage image, ProgressEventHandler progress);
    }

    public abstract class MultiFramedImageEncoder : ImageEncoder
    {
        public override void Save(Stream stream, AtalaImage image, ProgressEventHandler progress) { SaveFrames(stream, new[] { image }, 1); }

        public void Save(Stream stream, ImageSource images, ProgressEventHandler progress) { SaveFrames(stream, Frames(images), images.TotalImages); }

        public void Save(Stream stream, ImageCollection images, ProgressEventHandler progress) { SaveFrames(stream, images, images.Count); }

        private static IEnumerable<AtalaImage> Frames(ImageSource source)
        {
            while (source.HasMoreImages())
            {
                AtalaImage img = source.AcquireNext();
                if (img == null) yield break;
                yield return img;
                source.Release(img);
            }
        }

        protected abstract void SaveFrames(Stream stream, IEnumerable<AtalaImage> frames, int count);
    }

    /// <summary>Single-frame formats System.Drawing writes.</summary>
    public abstract class GdiEncoder : ImageEncoder
    {
        private readonly ImageFormat _format;
        protected GdiEncoder(ImageFormat format) { _format = format; }

        public override void Save(Stream stream, AtalaImage image, ProgressEventHandler progress)
        {
            if (_format == null) throw new CodecException(GetType().Name + " writes no files here.");
            using (Bitmap bmp = image.ToBitmap()) Write(bmp, stream, _format);
        }

        protected virtual void Write(Bitmap bmp, Stream stream, ImageFormat format) { bmp.Save(stream, format); }
    }

    public class JpegEncoder : GdiEncoder
    {
        public JpegEncoder() : base(ImageFormat.Jpeg) { }
        public int Quality { get; set; } = 80;

        protected override void Write(Bitmap bmp, Stream stream, ImageFormat format)
        {
            var ep = new EncoderParameters(1);
            ep.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.Quality, (long)Quality);
            bmp.Save(stream, ImageCodecInfo.GetImageEncoders().First(c => c.FormatID == ImageFormat.Jpeg.Guid), ep);
        }
    }

    public class PngEncoder : GdiEncoder { public PngEncoder() : base(ImageFormat.Png) { } }
    public class GifEncoder : GdiEncoder { public GifEncoder() : base(ImageFormat.Gif) { } }
    public class BmpEncoder : GdiEncoder { public BmpEncoder() : base(ImageFormat.Bmp) { } }
    public class PcxEncoder : GdiEncoder { public PcxEncoder() : base(null) { } }
    public class TgaEncoder : GdiEncoder { public TgaEncoder() : base(null) { } }
    public class WmfEncoder : GdiEncoder { public WmfEncoder() : base(null) { } }
    public class EmfEncoder : GdiEncoder { public EmfEncoder() : base(null) { } }
    public class PsdEncoder : GdiEncoder { public PsdEncoder() : base(null) { } }
    public class WbmpEncoder : GdiEncoder { public WbmpEncoder() : base(null) { } }
    public class TlaEncoder : GdiEncoder { public TlaEncoder() : base(null) { } }
}

namespace Atalasoft.Imaging.Codec.Office
{
    /// <summary>Office documents are not rendered here: no stream is taken for one.</summary>
    public class OfficeDecoder : MultiFramedImageDecoder
    {
        public override bool IsValidFormat(Stream stream) { return false; }
        public override AtalaImage Read(Stream stream, ProgressEventHandler progress) { throw new CodecException("Office documents are not rendered here."); }
        public override AtalaImage Read(Stream stream, int frameIndex, ProgressEventHandler progress) { return Read(stream, progress); }
        public override ImageInfo GetImageInfo(Stream stream) { throw new CodecException("Office documents are not rendered here."); }
        public override ImageInfo GetImageInfo(Stream stream, int frameIndex) { return GetImageInfo(stream); }
        public override int GetFrameCount(Stream stream) { return GetImageInfo(stream).FrameCount; }
    }
}

namespace Atalasoft.Imaging.Codec.Xmp
{
    /// <summary>XMP annotation metadata (no member is called).</summary>
    public class XmpMetadata { }
}
