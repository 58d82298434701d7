// Stand-in for Atalasoft DotImage's TIFF codec, documents and files (not served), reading and
// writing with BitMiracle.LibTiff.NET 2.4.660. Pages are decoded and written again (1bpp pages as
// CCITT Group 4); tags other than those of the image itself are kept in memory only.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Atalasoft.Imaging.Metadata;
using BitMiracle.LibTiff.Classic;
using LibTiff = BitMiracle.LibTiff.Classic.Tiff;
using Tag = BitMiracle.LibTiff.Classic.TiffTag;
using Comp = BitMiracle.LibTiff.Classic.Compression;

namespace Atalasoft.Imaging.Codec.Tiff
{
    public enum TiffCompression { Default, NoCompression, Group3FaxEncoding, Group4FaxEncoding, Lzw, Deflate, JpegCompression }

    public class TiffCodecCompression : CodecCompression
    {
        public TiffCodecCompression(TiffCompression compression) { Compression = compression; }
        public TiffCompression Compression { get; set; }
        public int JpegQuality { get; set; } = 80;
    }

}

namespace Atalasoft.Imaging.Codec
{
    public class TiffDecoder : MultiFramedImageDecoder
    {
        public override bool IsValidFormat(Stream stream) { return StartsWith(stream, "II*\0") || StartsWith(stream, "MM\0*"); }

        /// <summary>A numeric tag of a page (0-based), or null when the page has none.</summary>
        public static Metadata.TiffTag GetTiffTag(int id, string fileName, int frameIndex)
        {
            using (var fs = File.OpenRead(fileName)) return GetTiffTag(id, fs, frameIndex);
        }

        public static Metadata.TiffTag GetTiffTag(int id, Stream stream, int frameIndex)
        {
            using (LibTiff t = Open(stream))
            {
                FieldValue[] v = t.SetDirectory((short)frameIndex) ? t.GetField((Tag)id) : null;
                // Only the first value of the tag comes back, read as an integer and labelled
                // Short, in this stub, unlike DotImage, where a tag keeps its own data type and
                // all its values.
                return v == null ? null : new Metadata.TiffTag((TiffTagID)id, (ushort)v[0].ToInt(), TiffTagDataType.Short);
            }
        }

        private static LibTiff Open(Stream stream)
        {
            LibTiff t = LibTiff.ClientOpen("in", "r", Copy(stream), new TiffStream());
            if (t == null) throw new CodecException("Not a TIFF image.");
            return t;
        }

        public override int GetFrameCount(Stream stream) { using (LibTiff t = Open(stream)) return t.NumberOfDirectories(); }

        public override ImageInfo GetImageInfo(Stream stream) { return GetImageInfo(stream, 0); }

        public override ImageInfo GetImageInfo(Stream stream, int frameIndex)
        {
            using (LibTiff t = Open(stream))
            {
                t.SetDirectory((short)frameIndex);
                return new ImageInfo { FrameCount = t.NumberOfDirectories(),
                    Size = new System.Drawing.Size(t.GetField(Tag.IMAGEWIDTH)[0].ToInt(), t.GetField(Tag.IMAGELENGTH)[0].ToInt()) };
            }
        }

        public override AtalaImage Read(Stream stream, ProgressEventHandler progress) { return Read(stream, 0, progress); }

        public override AtalaImage Read(Stream stream, int frameIndex, ProgressEventHandler progress)
        {
            using (LibTiff t = Open(stream))
            {
                if (!t.SetDirectory((short)frameIndex)) throw new CodecException("No frame " + frameIndex + ".");
                int w = t.GetField(Tag.IMAGEWIDTH)[0].ToInt(), h = t.GetField(Tag.IMAGELENGTH)[0].ToInt();
                var raster = new int[w * h];
                t.ReadRGBAImageOriented(w, h, raster, Orientation.TOPLEFT);
                // LibTiff packs A B G R from the high byte down; System.Drawing wants A R G B.
                for (int i = 0; i < raster.Length; i++)
                {
                    int v = raster[i];
                    raster[i] = (v & unchecked((int)0xFF00FF00)) | ((v & 0xFF) << 16) | ((v >> 16) & 0xFF);
                }
                FieldValue[] bits = t.GetField(Tag.BITSPERSAMPLE), spp = t.GetField(Tag.SAMPLESPERPIXEL);
                FieldValue[] xr = t.GetField(Tag.XRESOLUTION), yr = t.GetField(Tag.YRESOLUTION);
                int b = bits == null ? 1 : bits[0].ToInt(), s = spp == null ? 1 : spp[0].ToInt();
                PixelFormat pf = b == 1 ? PixelFormat.Pixel1bppIndexed : s == 1 ? PixelFormat.Pixel8bppGrayscale : s == 3 ? PixelFormat.Pixel24bppBgr : PixelFormat.Pixel32bppBgra;
                return AtalaImage.FromPixels(w, h, raster, xr == null ? 96 : xr[0].ToFloat(), yr == null ? 96 : yr[0].ToFloat(), pf);
            }
        }
    }

}

namespace Atalasoft.Imaging.Codec.Tiff
{
    public class TiffEncoder : MultiFramedImageEncoder
    {
        public TiffCompression Compression { get; set; }
        public int JpegQuality { get; set; } = 80;
        /// <summary>Adds the frames after those already in the stream.</summary>
        public bool Append { get; set; }
        public event EncoderCompressionEventHandler SetEncoderCompression;

        protected override void SaveFrames(Stream stream, IEnumerable<AtalaImage> frames, int count)
        {
            var old = new List<AtalaImage>();
            if (Append && stream.Length > 0)
                using (var ms = ImageDecoder.Copy(stream))
                    for (int i = 0, n = new TiffDecoder().GetFrameCount(ms); i < n; i++) old.Add(new TiffDecoder().Read(ms, i, null));
            var buffer = new MemoryStream();
            using (LibTiff t = LibTiff.ClientOpen("out", "w", buffer, new TiffStream()))
            {
                int page = 0, total = old.Count + count;
                foreach (AtalaImage img in old.Concat(frames))
                {
                    var c = new TiffCodecCompression(Compression) { JpegQuality = JpegQuality };
                    if (SetEncoderCompression != null) SetEncoderCompression(this, new EncoderCompressionEventArgs(img, c));
                    WritePage(t, img, c, page++, total);
                }
            }
            byte[] bytes = buffer.ToArray();
            stream.SetLength(0);
            stream.Write(bytes, 0, bytes.Length);
        }

        private static void WritePage(LibTiff t, AtalaImage img, TiffCodecCompression c, int page, int total)
        {
            int w = img.Width, h = img.Height;
            int[] px = img.GetPixels();
            bool bw = img.PixelFormat == PixelFormat.Pixel1bppIndexed ||
                      c.Compression == TiffCompression.Group4FaxEncoding || c.Compression == TiffCompression.Group3FaxEncoding;
            t.SetField(Tag.SUBFILETYPE, FileType.PAGE);
            t.SetField(Tag.PAGENUMBER, page, Math.Max(total, page + 1));
            t.SetField(Tag.IMAGEWIDTH, w);
            t.SetField(Tag.IMAGELENGTH, h);
            t.SetField(Tag.XRESOLUTION, img.Resolution.X);
            t.SetField(Tag.YRESOLUTION, img.Resolution.Y);
            t.SetField(Tag.RESOLUTIONUNIT, ResUnit.INCH);
            t.SetField(Tag.ROWSPERSTRIP, h);
            t.SetField(Tag.PLANARCONFIG, PlanarConfig.CONTIG);
            byte[] row;
            if (bw)
            {
                t.SetField(Tag.BITSPERSAMPLE, 1);
                t.SetField(Tag.SAMPLESPERPIXEL, 1);
                t.SetField(Tag.PHOTOMETRIC, Photometric.MINISWHITE);
                t.SetField(Tag.COMPRESSION, c.Compression == TiffCompression.Group3FaxEncoding ? Comp.CCITTFAX3
                    : c.Compression == TiffCompression.NoCompression ? Comp.NONE
                    : c.Compression == TiffCompression.Default || c.Compression == TiffCompression.Lzw ? Comp.LZW
                    : Comp.CCITTFAX4);
                row = new byte[(w + 7) / 8];
            }
            else
            {
                // Every page that is not black-and-white is written as 8-bit RGB here, unlike
                // DotImage, which writes the image in its own pixel format, such as grayscale,
                // palette or with alpha.
                t.SetField(Tag.BITSPERSAMPLE, 8);
                t.SetField(Tag.SAMPLESPERPIXEL, 3);
                t.SetField(Tag.PHOTOMETRIC, Photometric.RGB);
                Comp comp = c.Compression == TiffCompression.Deflate ? Comp.ADOBE_DEFLATE
                    : c.Compression == TiffCompression.JpegCompression ? Comp.JPEG
                    : c.Compression == TiffCompression.NoCompression ? Comp.NONE : Comp.LZW;
                t.SetField(Tag.COMPRESSION, comp);
                if (comp == Comp.JPEG) t.SetField(Tag.JPEGQUALITY, c.JpegQuality);
                row = new byte[w * 3];
            }
            for (int y = 0; y < h; y++)
            {
                Array.Clear(row, 0, row.Length);
                for (int x = 0; x < w; x++)
                {
                    System.Drawing.Color col = System.Drawing.Color.FromArgb(px[y * w + x]);
                    if (bw) { if (col.GetBrightness() < 0.5f) row[x >> 3] |= (byte)(0x80 >> (x & 7)); }
                    else { row[x * 3] = col.R; row[x * 3 + 1] = col.G; row[x * 3 + 2] = col.B; }
                }
                t.WriteScanline(row, y);
            }
            t.WriteDirectory();
        }
    }

    /// <summary>One frame of a TIFF stream.</summary>
    public class TiffPage
    {
        internal TiffPage(Stream stream, int frame) { Stream = stream; Frame = frame; }
        public Stream Stream { get; private set; }
        internal int Frame { get; private set; }
        internal AtalaImage Read() { return new TiffDecoder().Read(Stream, Frame, null); }
    }

    /// <summary>A list of TIFF pages, from one or more files, saved as a new TIFF.</summary>
    public class TiffDocument
    {
        public TiffDocument() { Pages = new List<TiffPage>(); }

        public TiffDocument(string fileName) : this(new MemoryStream(File.ReadAllBytes(fileName))) { }

        public TiffDocument(Stream stream) : this()
        {
            int n = new TiffDecoder().GetFrameCount(stream);
            for (int i = 0; i < n; i++) Pages.Add(new TiffPage(stream, i));
        }

        public List<TiffPage> Pages { get; private set; }

        public void Save(string fileName) { using (var fs = File.Create(fileName)) Save(fs); }

        public void Save(Stream stream)
        {
            var enc = new TiffEncoder();
            enc.SetEncoderCompression += (s, e) => ((TiffCodecCompression)e.Compression).Compression =
                e.Image.PixelFormat == PixelFormat.Pixel1bppIndexed ? TiffCompression.Group4FaxEncoding : TiffCompression.Lzw;
            var frames = new ImageCollection();
            frames.AddRange(Pages.Select(p => p.Read()));
            enc.Save(stream, frames, null);
            frames.ForEach(f => f.Dispose());
        }

        /// <summary>Writes the pages of the files, in order, to one TIFF.</summary>
        public static void Combine(string outputFile, params string[] inputFiles)
        {
            var doc = new TiffDocument();
            foreach (string f in inputFiles) doc.Pages.AddRange(new TiffDocument(f).Pages);
            doc.Save(outputFile);
        }
    }

    /// <summary>One image of a TIFF file and its tags.</summary>
    public class TiffDirectory
    {
        public TiffDirectory(AtalaImage image) { Image = image; Tags = new TiffTagCollection(); }
        public AtalaImage Image { get; private set; }
        public TiffTagCollection Tags { get; private set; }
    }

    /// <summary>The images of a TIFF file, to be changed and saved again.</summary>
    public class TiffFile
    {
        public TiffFile() { Images = new List<TiffDirectory>(); }
        public List<TiffDirectory> Images { get; private set; }

        public void Read(Stream stream)
        {
            var dec = new TiffDecoder();
            Images.Clear();
            for (int i = 0, n = dec.GetFrameCount(stream); i < n; i++)
            {
                var dir = new TiffDirectory(dec.Read(stream, i, null));
                // Only PhotometricInterpretation is put in Tags by this stub, unlike DotImage,
                // whose TiffFile reads all the tags of each directory.
                dir.Tags.Add(new Atalasoft.Imaging.Metadata.TiffTag(TiffTagID.PhotometricInterpretation,
                    dir.Image.PixelFormat == PixelFormat.Pixel1bppIndexed ? 0 : 2, TiffTagDataType.Short));
                Images.Add(dir);
            }
        }

        public void Save(string fileName)
        {
            var frames = new ImageCollection();
            frames.AddRange(Images.Select(d => d.Image));
            // The Tags of each directory are not written by this stub's Save, unlike DotImage,
            // which saves a directory's tags with its image.
            using (var fs = File.Create(fileName)) new TiffEncoder().Save(fs, frames, null);
        }
    }
}

namespace Atalasoft.Imaging.Metadata
{
    public enum TiffTagID { PhotometricInterpretation = 262 }

    public enum TiffTagDataType { Byte = 1, Ascii, Short, Long, Rational }

    public class TiffTag
    {
        public TiffTag(TiffTagID id, object data, TiffTagDataType type) { ID = id; Data = data; DataType = type; }
        public TiffTagID ID { get; private set; }
        public object Data { get; set; }
        public TiffTagDataType DataType { get; private set; }
    }

    public class TiffTagCollection : List<TiffTag>
    {
        public TiffTag LookupTag(TiffTagID id) { return this.FirstOrDefault(t => t.ID == id); }
    }
}
