// Stand-in for Atalasoft DotImage's image commands (not served). Rotate, resample, pixel format,
// invert, overlay, thresholds, blank-page and colour detection are done with System.Drawing;
// despeckle, deskew, border and hole-punch removal are plain (the image is passed on unchanged).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;

namespace Atalasoft.Imaging.ImageProcessing
{
    public enum RunSpeed { Fastest, Fast, Normal, Slow }

    public class ImageResults
    {
        public ImageResults(AtalaImage image) { Image = image; }
        public AtalaImage Image { get; private set; }
    }

    public abstract class ImageCommand
    {
        public bool ApplyToAnyPixelFormat { get; set; }

        /// <summary>The pixel formats the command works on; others only with ApplyToAnyPixelFormat.</summary>
        protected virtual PixelFormat[] SupportedPixelFormats
        {
            get { return (PixelFormat[])Enum.GetValues(typeof(PixelFormat)); }
        }

        public bool IsPixelFormatSupported(PixelFormat pixelFormat) { return SupportedPixelFormats.Contains(pixelFormat); }

        public ImageResults Apply(AtalaImage image)
        {
            if (!ApplyToAnyPixelFormat && !IsPixelFormatSupported(image.PixelFormat))
                throw new ArgumentException(GetType().Name + " does not take " + image.PixelFormat + " images.");
            return PerformActualCommand(image);
        }

        protected abstract ImageResults PerformActualCommand(AtalaImage image);
    }

    public class ChangePixelFormatCommand : ImageCommand
    {
        private readonly PixelFormat _format;
        public ChangePixelFormatCommand(PixelFormat pixelFormat) { _format = pixelFormat; }
        protected override ImageResults PerformActualCommand(AtalaImage image) { return new ImageResults(image.GetChangedPixelFormat(_format)); }
    }

    /// <summary>Draws an image over the given one at a position (in place).</summary>
    public class OverlayCommand : ImageCommand
    {
        private readonly AtalaImage _overlay;
        private readonly Point _position;
        public OverlayCommand(AtalaImage overlay, Point position) { _overlay = overlay; _position = position; }

        protected override ImageResults PerformActualCommand(AtalaImage image)
        {
            using (Graphics g = image.GetGraphics())
            using (Bitmap b = _overlay.ToBitmap())
                g.DrawImage(b, _position.X, _position.Y, b.Width, b.Height);
            return new ImageResults(image);
        }
    }

    /// <summary>Scales the image to the size.</summary>
    public class ResampleCommand : ImageCommand
    {
        private readonly Size _size;
        /// <summary>Without a size the callers work out the size from the resolution they want.</summary>
        public ResampleCommand() { }
        public ResampleCommand(Size size) { _size = size; }

        protected override ImageResults PerformActualCommand(AtalaImage image)
        {
            using (Bitmap src = image.ToBitmap())
            {
                var dst = new Bitmap(_size.Width, _size.Height);
                dst.SetResolution(src.HorizontalResolution, src.VerticalResolution);
                using (Graphics g = Graphics.FromImage(dst))
                {
                    g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                    g.DrawImage(src, 0, 0, _size.Width, _size.Height);
                }
                return new ImageResults(image.Derive(dst, image.PixelFormat));
            }
        }
    }

    /// <summary>The part of the image a command works on.</summary>
    public class RegionOfInterest
    {
        public RegionOfInterest(Rectangle bounds) { Bounds = bounds; }
        public Rectangle Bounds { get; private set; }
    }

    /// <summary>Cuts the rectangle out of the image.</summary>
    public class CropCommand : ImageCommand
    {
        private readonly Rectangle _area;
        public CropCommand(Rectangle area) { _area = area; }

        protected override ImageResults PerformActualCommand(AtalaImage image)
        {
            using (Bitmap src = image.ToBitmap())
            {
                Rectangle r = Rectangle.Intersect(_area, new Rectangle(0, 0, src.Width, src.Height));
                var dst = new Bitmap(r.Width, r.Height);
                dst.SetResolution(src.HorizontalResolution, src.VerticalResolution);
                using (Graphics g = Graphics.FromImage(dst))
                    g.DrawImage(src, new Rectangle(0, 0, r.Width, r.Height), r, GraphicsUnit.Pixel);
                return new ImageResults(image.Derive(dst, image.PixelFormat));
            }
        }
    }

    /// <summary>Commands that give their image back unchanged (not rebuilt here).</summary>
    public abstract class PassThroughCommand : ImageCommand
    {
        protected override ImageResults PerformActualCommand(AtalaImage image) { return new ImageResults(image); }
    }
}

namespace Atalasoft.Imaging.ImageProcessing.Channels
{
    /// <summary>Inverts every pixel (in place).</summary>
    public class InvertCommand : ImageCommand
    {
        protected override ImageResults PerformActualCommand(AtalaImage image)
        {
            image.MapPixels(c => Color.FromArgb(c.A, 255 - c.R, 255 - c.G, 255 - c.B));
            return new ImageResults(image);
        }
    }
}

namespace Atalasoft.Imaging.ImageProcessing.Transforms
{
    /// <summary>Turns the image clockwise by the angle, growing it to hold the turned image.</summary>
    public class RotateCommand : ImageCommand
    {
        public RotateCommand(double angle) { Angle = angle; }
        public double Angle { get; set; }

        protected override ImageResults PerformActualCommand(AtalaImage image)
        {
            using (Bitmap src = image.ToBitmap())
            {
                double rad = Angle * Math.PI / 180;
                double cos = Math.Abs(Math.Cos(rad)), sin = Math.Abs(Math.Sin(rad));
                int w = (int)Math.Round(src.Width * cos + src.Height * sin), h = (int)Math.Round(src.Width * sin + src.Height * cos);
                var dst = new Bitmap(w, h);
                dst.SetResolution(src.HorizontalResolution, src.VerticalResolution);
                using (Graphics g = Graphics.FromImage(dst))
                {
                    g.Clear(Color.White);
                    g.TranslateTransform(w / 2f, h / 2f);
                    g.RotateTransform((float)Angle);
                    g.DrawImage(src, -src.Width / 2f, -src.Height / 2f, src.Width, src.Height);
                }
                return new ImageResults(image.Derive(dst, image.PixelFormat));
            }
        }
    }
}

namespace Atalasoft.Imaging.ImageProcessing.Document
{
    public class DocumentDespeckleCommand : PassThroughCommand { }

    public enum AutoDeskewCropMode { CropToOriginalSize, Resize }

    public class AutoDeskewCommand : PassThroughCommand
    {
        public double LimitAngle { get; set; }
        public AutoDeskewCropMode CropMode { get; set; }
    }

    public class BorderRemovalCommand : PassThroughCommand { }

    public class BlobRemovalCommand : PassThroughCommand
    {
        public Size MinObjectSize { get; set; }
        public Size MaxObjectSize { get; set; }
        public RegionOfInterest RegionOfInterest { get; set; }
    }

    public class HolePunchRemovalCommand : PassThroughCommand
    {
        public bool AutoPropertyConfigurationEnabled { get; set; }
    }

    public enum BinarizeMethod { Fixed, DynamicThresholding }

    /// <summary>Makes a 1bpp image: dark pixels black, others white.</summary>
    public class BinarizeCommand : ImageCommand
    {
        public BinarizeCommand() : this(BinarizeMethod.Fixed) { }
        public BinarizeCommand(BinarizeMethod method) { Method = method; }
        /// <summary>
        /// Method is stored but ignored in this stub, where both values give the same plain
        /// conversion to 1bpp, whereas DotImage thresholds dynamically when DynamicThresholding is
        /// chosen.
        /// </summary>
        public BinarizeMethod Method { get; set; }

        protected override ImageResults PerformActualCommand(AtalaImage image)
        {
            return new ImageResults(image.GetChangedPixelFormat(PixelFormat.Pixel1bppIndexed));
        }
    }

    /// <summary>Binarizes at the image's mean brightness.</summary>
    public class DynamicThresholdCommand : ImageCommand
    {
        protected override ImageResults PerformActualCommand(AtalaImage image)
        {
            int[] px = image.GetPixels();
            double mean = px.Length == 0 ? 0.5 : px.Average(p => Color.FromArgb(p).GetBrightness());
            float cut = (float)Math.Min(0.5, mean * 0.9);
            AtalaImage bw = image.Derive(image.ToBitmap(), PixelFormat.Pixel1bppIndexed);
            bw.MapPixels(c => c.GetBrightness() < cut ? Color.Black : Color.White);
            return new ImageResults(bw);
        }
    }

    public class BlankPageDetectionResults : ImageResults
    {
        public BlankPageDetectionResults(AtalaImage image, bool blank) : base(image) { IsImageBlank = blank; }
        public bool IsImageBlank { get; private set; }
    }

    /// <summary>A page is blank when under 0.5% of its pixels (inside a 5% border if RemoveBorder) are dark.</summary>
    public class BlankPageDetectionCommand : ImageCommand
    {
        public bool RemoveBorder { get; set; }
        /// <summary>
        /// SpeedFactor is ignored in this stub, where every pixel is examined at any setting,
        /// whereas DotImage uses it to trade accuracy for speed.
        /// </summary>
        public RunSpeed SpeedFactor { get; set; }

        protected override ImageResults PerformActualCommand(AtalaImage image)
        {
            int[] px = image.GetPixels();
            int w = image.Width, h = image.Height, mx = RemoveBorder ? w / 20 : 0, my = RemoveBorder ? h / 20 : 0, dark = 0, all = 0;
            for (int y = my; y < h - my; y++)
                for (int x = mx; x < w - mx; x++, all++)
                    if (Color.FromArgb(px[y * w + x]).GetBrightness() < 0.5f) dark++;
            return new BlankPageDetectionResults(image, dark <= all * 0.005);
        }
    }

    public class ColorExtractionResults : ImageResults
    {
        public ColorExtractionResults(AtalaImage image, bool hasColor) : base(image) { HasColor = hasColor; }
        public bool HasColor { get; private set; }
    }

    /// <summary>An image has colour when a pixel's channels differ by more than 32.</summary>
    public class ColorExtractionCommand : ImageCommand
    {
        /// <summary>
        /// DetectPhotos, DetectColorMarkings and SpeedFactor are ignored in this stub, where any
        /// single pixel past the channel spread marks the image as colour, whereas DotImage uses
        /// these settings to decide what it looks for.
        /// </summary>
        public bool DetectPhotos { get; set; }
        public bool DetectColorMarkings { get; set; }
        public RunSpeed SpeedFactor { get; set; }

        protected override ImageResults PerformActualCommand(AtalaImage image)
        {
            bool color = image.GetPixels().Any(p => { Color c = Color.FromArgb(p); return Math.Max(c.R, Math.Max(c.G, c.B)) - Math.Min(c.R, Math.Min(c.G, c.B)) > 32; });
            return new ColorExtractionResults(image, color);
        }
    }
}
