/*
 * Produces each frame of a file as an image with the matching annotation layer drawn permanently
 * onto it. The file is opened once to pick a read strategy, then reopened for every frame. The
 * strategy decodes the frame and may return a matrix, which is passed to the annotation renderers.
 * Frame i is paired with layer i, and frames with no layer, or with a layer that has no items,
 * come back as decoded. Annotations whose data is a translucent highlighter go through a bitmap
 * overlay, and all others are drawn straight onto the image's Graphics.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.IO.IsolatedStorage;
using System.Linq;
using Atalasoft.Annotate;
using Atalasoft.Annotate.Renderer;
using Atalasoft.Annotate.UI;
using Atalasoft.Imaging;
using Atalasoft.Imaging.Codec;
using Atalasoft.Imaging.ImageProcessing;

namespace Simple.ImageEdit
{
    public class BurnedFileImageSource : ImageSource
    {

        private string _file;
        private int _frameCount;
        private LayerCollection _layers;
        private int _index = 0;
        private AtalaImage _lastImage;
        private IReadFileStrategy _fileReader;

        /// <summary>
        /// Shared by every instance and filled once in the static constructor; strategies are tried
        /// in list order.
        /// </summary>
        private static List<IReadFileStrategy> _strategyList;

        static BurnedFileImageSource()
        {
            _strategyList = new List<IReadFileStrategy>();
            _strategyList.Add(new DefaultReadFileStrategy());
        }

        /// <summary>
        /// The frame count comes from the registered decoders, which read the file's info before
        /// any strategy is chosen.
        /// </summary>
        public BurnedFileImageSource(string file, LayerCollection layers) : this(file, layers, RegisteredDecoders.GetImageInfo(file).FrameCount)
        {
        }

        public BurnedFileImageSource(string file, LayerCollection layers, int frameCount)
        {
            this._file = file;
            this._layers = layers;
            this._frameCount = frameCount;
            InitializeFileReaderStrategy();
        }

        /// <summary>
        /// Picks the first strategy whose CanRead accepts the stream; if none does, _fileReader
        /// stays null. DefaultReadFileStrategy accepts anything, so with the list as built here it
        /// is always the one chosen.
        /// </summary>
        private void InitializeFileReaderStrategy()
        {
            using (Stream s = new FileStream(_file, FileMode.Open, FileAccess.Read))
            {
                foreach (var strategy in _strategyList)
                {
                    if (strategy.CanRead(s))
                    {
                        _fileReader = strategy;
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// Decodes and burns the frame at _index and keeps it in _lastImage so reset and dispose
        /// can release it, then moves on to the next frame.
        /// </summary>
        protected override ImageSourceNode LowLevelAcquireNextImage()
        {
            _lastImage = GetBurnedFrameFromFile();
            _index++;
            return new ImageSourceNode(_lastImage);
        }


        private AtalaImage GetBurnedFrameFromFile()
        {
            Matrix transformForAnnotations = null;
            AtalaImage image = GetFrameFromFile(_file, _index, ref transformForAnnotations);
            // Layers are matched by position, so a file with more frames than layers yields plain
            // frames for the extra ones.
            if (_index < _layers.Count)
            {
                LayerAnnotation layer = _layers[this._index];
                return this.BurnAnnotations(layer, image, transformForAnnotations);
            }
            return image;
        }

        /// <summary>
        /// Each call opens its own read-only stream and closes it once the strategy returns.
        /// </summary>
        private AtalaImage GetFrameFromFile(string imagePath, int i, ref Matrix transformForAnnotations)
        {
            using (Stream s = new FileStream(imagePath, FileMode.Open, FileAccess.Read))
            {
                return _fileReader.GetFrameFromFile(s, i, ref transformForAnnotations);
            }
        }

        protected override void LowLevelDispose()
        {
            DisposeLastImage();
        }

        private void DisposeLastImage()
        {
            if (_lastImage != null)
            {
                _lastImage.Dispose();
                _lastImage = null;
            }
        }

        protected override bool LowLevelFlushOnReset()
        {
            return true;
        }

        /// <summary>
        /// Relies on the frame count fixed at construction; acquiring and skipping both advance
        /// _index.
        /// </summary>
        protected override bool LowLevelHasMoreImages()
        {
            return this._index < this._frameCount;
        }

        protected override void LowLevelReset()
        {
            this._index = 0;
            DisposeLastImage();
        }

        protected override void LowLevelSkipNextImage()
        {
            _index++;
        }

        protected override int LowLevelTotalImages()
        {
            return _frameCount;
        }

        protected override bool LowLevelTotalImagesKnown()
        {
            return true;
        }

        private AtalaImage BurnAnnotations(LayerAnnotation layer, AtalaImage image, Matrix transformForAnnotations)
        {
            // An empty layer returns the decoded image unchanged, with no pixel-format conversion.
            if (layer.Items.Count < 1) { return image; }

            AtalaImage workingImage = Burnable(image);

            foreach (AnnotationUI anno in layer.Items)
            {
                BurnAnnotationOntoImage(anno.Data, workingImage, transformForAnnotations);
            }
            return workingImage;
        }

        /// <summary>
        /// Formats other than 24bpp BGR and 32bpp BGR or BGRA are converted to 24bpp BGR. The input
        /// is disposed when a new image results, so callers must use only the returned one.
        /// </summary>
        private AtalaImage Burnable(AtalaImage image)
        {
            if (image.PixelFormat != PixelFormat.Pixel24bppBgr &&
                image.PixelFormat != PixelFormat.Pixel32bppBgra &&
                image.PixelFormat != PixelFormat.Pixel32bppBgr)
            {
                AtalaImage converted = (new ChangePixelFormatCommand(PixelFormat.Pixel24bppBgr)).Apply(image).Image;
                if (converted != image) { image.Dispose(); }
                image = converted;
            }
            return image;
        }

        private bool IsAnnotationTranslucent(AnnotationData data)
        {
            // Only annotation data that implements IHighlighter with Translucent set takes the
            // overlay path.
            IHighlighter highlighter = data as IHighlighter;
            return highlighter != null && highlighter.Translucent;
        }

        private void BurnAnnotationOntoImage(AnnotationData data, AtalaImage image, Matrix transform)
        {
            if (this.IsAnnotationTranslucent(data))
            {
                this.BurnTranslucentAnnotationOntoImage(data, image, transform);
            }
            else
            {
                this.BurnNonTranslucentAnnotationOntoImage(data, image, transform);
            }
        }

        /// <summary>
        /// Renders onto a bitmap copy of the image in pixel units, then overlays that bitmap at the
        /// origin so the rendered result replaces the image's pixels. If rendering throws, the
        /// bitmap is disposed and the exception is rethrown.
        /// </summary>
        private void BurnTranslucentAnnotationOntoImage(AnnotationData data, AtalaImage image, Matrix transform)
        {
            Bitmap bitmap = image.ToBitmap();
            try
            {
                AnnotationRenderers.Get(data.GetType()).RenderAnnotation(data, new RenderEnvironment(image: new Atalasoft.Annotate.AnnotationImage(bitmap),
                                                                                                     dpi: new PointF(1f, 1f),
                                                                                                     units: AnnotationUnit.Pixel,
                                                                                                     transform: transform));
            }
            catch (Exception)
            {
                bitmap.Dispose();
                throw;
            }

            using (AtalaImage nonTranslucentImage = AtalaImage.FromBitmap(bitmap, true))
            {
                new OverlayCommand(nonTranslucentImage, new Point(0, 0)).Apply(image);
            }
        }

        private void BurnNonTranslucentAnnotationOntoImage(AnnotationData data, AtalaImage image, Matrix transform)
        {
            // Draws opaque annotations in place through GDI+, passing pixel units, the strategy's
            // transform and the image's own resolution.
            using (Graphics graphics = image.GetGraphics())
            {
                AnnotationRenderers.Get(data.GetType()).RenderAnnotation(
                    data,
                    new RenderEnvironment(
                        renderDevice: RenderDevice.Graphics,
                        graphics: graphics,
                        dpi: new PointF(1f, 1f),
                        units: AnnotationUnit.Pixel,
                        transform: transform,
                        imageDpi: new PointF(image.Resolution.X, image.Resolution.Y)));
            }
        }
    }

}
