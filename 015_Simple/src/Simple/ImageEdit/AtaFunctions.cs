/*
 * Static helpers for preparing scanned or rendered pages: color reduction, resampling to a target
 * DPI, PDF-to-pixel rectangle mapping and viewer coordinate math. ApplyCommand is the main path:
 * it optionally passes the image through CheckAndConvertColor, then either resamples using the
 * size from GetResampledImageSize or applies the given command. Image ownership moves with the
 * result: whenever a different image is returned, the input image has been disposed. Intermediate
 * images are disposed along the way.
 */
using Atalasoft.Annotate;
using Atalasoft.Annotate.UI;
using Atalasoft.Imaging;
using Atalasoft.Imaging.ImageProcessing;
using Atalasoft.Imaging.ImageProcessing.Document;
using Atalasoft.Imaging.Wpf;
using Atalasoft.Pdf.TextExtract;
using Atalasoft.Utils.Geometry;
using System;
using System.Drawing;
using System.Windows;
using System.Windows.Input;

namespace Simple.ImageEdit
{
    public static class AtaFunctions
    {
        public static AtalaImage ApplyCommand(ImageCommand command, AtalaImage image, bool CheckColor = true, int resX = 300, int resY = 300)
        {
            // When CheckColor is false or no conversion happens, newImage stays the caller's
            // instance, and the final disposal check is skipped.
            var newImage = image;
            if (CheckColor)
            {
                newImage = CheckAndConvertColor(image);
            }
            if (command is ResampleCommand)
            {
                try
                {
                    // Only the type of the passed ResampleCommand matters; a new one is built from
                    // the size computed off the original image's resolution. If anything here
                    // throws, the color-checked image is kept.
                    var targetSize = GetResampledImageSize(image, resX, resY);
                    if (targetSize.Height != image.Height || targetSize.Width != image.Width)
                    {
                        var targetDpi = new Dpi(resX, resY, image.Resolution.Units);
                        var resultsResample = new ResampleCommand(targetSize).Apply(newImage);
                        resultsResample.Image.Resolution = targetDpi;
                        // Frees the color-converted intermediate but never the caller's image,
                        // which is handled after both branches.
                        if (newImage != image && newImage != resultsResample.Image)
                        {
                            newImage.Dispose();
                        }
                        newImage = resultsResample.Image;
                    }

                }
                catch (Exception e)
                {
                }
            }
            else if (command != null)
            {
                try
                {
                    var source = newImage;
                    // Unsupported pixel formats leave the image as is rather than converting it
                    // first.
                    if (command.IsPixelFormatSupported(source.PixelFormat))
                    {
                        newImage = command.Apply(source).Image;
                        if (source != image && source != newImage)
                        {
                            source.Dispose();
                        }
                    }
                }
                catch (Exception e)
                {
                }
            }

            // The caller must switch to the returned image, since the input is disposed once a new
            // one exists.
            if (newImage != image)
            {
                image.Dispose();
            }
            return newImage;
        }

        public static System.Drawing.Size GetResampledImageSize(AtalaImage image, int resX = 300, int resY = 300)
        {
            try
            {
                var srcRes = image.Resolution;
                // Scale factors are target DPI over source DPI; for example, a 1240-pixel-wide 150
                // dpi image at resX 300 gives ratio 2 and width 2480. The result is truncated to
                // whole pixels.
                var xratio = (float)(resX / srcRes.X);
                var yratio = (float)(resY / srcRes.Y);
                return (new System.Drawing.Size((int)(image.Width * xratio), (int)(image.Height * yratio)));

            }
            catch (Exception e)
            {
                // Returning the current size makes ApplyCommand treat resampling as unnecessary.
                return new System.Drawing.Size(image.Width, image.Height);
            }
        }
        public static QuadrilateralF BoundingQuad(AnnotationUI anno)
        {
            var tf = new PointF(anno.Bounds.X, anno.Bounds.Y);
            var tt = new PointF(anno.Bounds.X + anno.Bounds.Width, anno.Bounds.Y);
            // Bottom corners lie at Y minus Height, so Y is treated as growing upward.
            var bf = new PointF(anno.Bounds.X, anno.Bounds.Y - anno.Bounds.Height);
            var bt = new PointF(anno.Bounds.X + anno.Bounds.Width, anno.Bounds.Y - anno.Bounds.Height);
            return new QuadrilateralF(bf, bt, tf, tt);
        }

        public static Rect GetPDFRect(PdfTextPage p, QuadrilateralF pdfBox, Dpi resolution, int padding)
        {
            var pdfpixelBounds = p.ConvertPdfUnitsToPixels(pdfBox, resolution);
            RectangleF floatImageBounds = pdfpixelBounds.Bounds;
            // Pads the pixel bounding box on every side; for example, bounds 100,200 sized 50x20
            // with padding 5 become 95,195 sized 60x30.
            return new Rect() { X = floatImageBounds.X - padding, Y = floatImageBounds.Y - padding, Width = floatImageBounds.Width + (2 * padding), Height = floatImageBounds.Height + (2 * padding) };
        }

        public static int ActualColorDepth(AtalaImage img, bool NativePDFPage = false)
        {
            try
            {
                switch (img.PixelFormat)
                {
                    case Atalasoft.Imaging.PixelFormat.Pixel8bppGrayscale:
                    case Atalasoft.Imaging.PixelFormat.Pixel8bppIndexed:
                        // A native PDF page with an 8-bit format is reported as 1-bit.
                        if (NativePDFPage) return 1;
                        return 8;

                    case Atalasoft.Imaging.PixelFormat.Pixel16bppGrayscaleAlpha:
                    case Atalasoft.Imaging.PixelFormat.Pixel16bppGrayscale:
                        return 16;
                    case Atalasoft.Imaging.PixelFormat.Pixel1bppIndexed:
                        return 1;
                    default:
                        if (NativePDFPage) return img.ColorDepth;
                        // With ApplyToAnyPixelFormat false, formats the command rejects end in the
                        // catch and fall back to ColorDepth.
                        var hascolor = (new ColorExtractionCommand() { ApplyToAnyPixelFormat = false, DetectPhotos = true, DetectColorMarkings = true, SpeedFactor = RunSpeed.Fastest }).Apply(img) as ColorExtractionResults;
                        if (!hascolor.HasColor)
                            return 1;
                        // Color was found, so the stored ColorDepth is returned below.
                        break;
                }
            }
            catch (Exception e)
            {
            }
            return img.ColorDepth;
        }

        public static AtalaImage CheckAndConvertColor(AtalaImage img)
        {
            if (img.PixelFormat == Atalasoft.Imaging.PixelFormat.Pixel1bppIndexed)
                return img;
            ImageCommand Ccommand = new ColorExtractionCommand();
            Ccommand.ApplyToAnyPixelFormat = true;
            // Only color content decides the outcome. Colored 32-bit images get a 24-bit BGR copy,
            // other colored images are returned unchanged, and grayscale content is binarized with
            // a fixed threshold.
            var hascolor = (Ccommand.Apply(img) as ColorExtractionResults).HasColor;
            if (hascolor)
            {
                if (img.ColorDepth == 32)
                    return img.GetChangedPixelFormat(Atalasoft.Imaging.PixelFormat.Pixel24bppBgr);
                else
                    return img;
            }
            if (img.PixelFormat != Atalasoft.Imaging.PixelFormat.Pixel1bppIndexed)
            {
                ImageCommand command = new BinarizeCommand(BinarizeMethod.Fixed);
                command.ApplyToAnyPixelFormat = true;
                return command.Apply(img).Image;
            }
            return img;
        }

        public static int GetAdjustedScrollPos(double clientScrollPos, double min, double max, double clientSize, double zoomLevel)
        {
            var pdfxmin = (int)(min * zoomLevel);
            var pdfxmax = (int)(max * zoomLevel);
            // Example: min 10 at zoom 2 gives pdfxmin 20; with clientScrollPos -30, 20 < 30, so
            // the result is -20. When neither test holds, the position is only truncated.
            if (pdfxmin < -clientScrollPos)
            {
                clientScrollPos = -pdfxmin;
            }
            else if (pdfxmax > -clientScrollPos + (clientSize * zoomLevel))
            {
                clientScrollPos = -pdfxmin;
            }
            return (int)clientScrollPos;
        }

        public static System.Windows.Point GetImageCoordinates(MouseButtonEventArgs e, AtalaImageViewer viewer)
        {
            System.Windows.Point mousePos = e.GetPosition(viewer);

            // Adds the scroll offset to the viewer-relative point and divides by zoom. For
            // example, X 100 with scroll 50 at zoom 2 gives image pixel 75, truncated to a whole
            // value.
            mousePos.X = (int)((mousePos.X + viewer.ScrollPosition.X) / viewer.Zoom);
            mousePos.Y = (int)((mousePos.Y + viewer.ScrollPosition.Y) / viewer.Zoom);
            return mousePos;
        }
    }
}
