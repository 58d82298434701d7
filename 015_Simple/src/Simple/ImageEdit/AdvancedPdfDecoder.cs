using Atalasoft.Imaging;
using Atalasoft.Imaging.Codec;
using Atalasoft.Imaging.Codec.Pdf;
using Atalasoft.Imaging.Codec.Xmp;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;

namespace Simple.ImageEdit
{
    /// <summary>
    /// This class is needed because the default PDF reading from Atalasoft fails on
    ///   some PDFs it encounters.
    /// </summary>
    public class AdvancedPdfDecoder : MultiFramedImageDecoder
    {
        #region Single Frame Methods

        private PdfDecoder decoder;
        private int _Resolution = 300;
        private int _AdjustedHeight = 792;
        private bool _DisableExtract = false;

        /// <summary>
        /// Initializes a new instance of <see cref="AdvancedPdfDecoder"/> with a default render resolution of 300 dpi.
        /// </summary>
        public AdvancedPdfDecoder()
        {
            SetDecoder(300);
        }

        public AdvancedPdfDecoder(int PDFRes = 300)
        {
            SetDecoder(PDFRes);
        }

        private void SetDecoder(int PDFRes = 300)
        {
            try
            {
                // The registered PDF decoder is taken out of the registry so this class can be
                // used in its place; if it cannot be found or cast, a fresh decoder is used.
                decoder = (PdfDecoder)RegisteredDecoders.GetDecoderFromType(typeof(PdfDecoder));
                RegisteredDecoders.Decoders.Remove(decoder);
            }
            catch (Exception)
            {
                decoder = new PdfDecoder();
            }

            if (decoder == null)
            {
                decoder = new PdfDecoder();
            }

            // Unlike ReadPdfStrategy, annotations are rendered into the page image here.
            decoder.RenderSettings = new RenderSettings()
            {
                AnnotationSettings = AnnotationRenderSettings.ForceAnnotationsOn
            };

            this.Resolution = PDFRes;
        }

        /// <summary>
        /// A number indicating the resolution in dots per inch used to render PDF
        /// pages. (Default is 300 DPI)
        /// </summary>
        public int Resolution
        {
            get
            {
                return _Resolution;
            }
            set
            {
                // Zero or negative values are ignored and the previous resolution is kept.
                if (value > 0)
                {
                    _Resolution = value;
                    this.decoder.Resolution = value;
                }
            }
        }

        /// <summary>
        /// The height of self-created letter-sized PDF forms.
        ///  Used to detect extremely long forms, and to reduce PDF Resolution
        /// </summary>
        public int AdjustedHeight
        {
            get
            {
                return _AdjustedHeight;
            }
            set
            {
                _AdjustedHeight = value;
            }
        }

        /// <summary>
        /// Returns and Sets the password property.
        /// </summary>
        public string Password
        {
            get
            {
                return this.decoder.Password;
            }
            set
            {
                this.decoder.Password = value;
            }
        }

        /// <summary>
        /// Return the adjusted resolution for the PDF file.
        /// </summary>
        public int AdjustedResolution(Stream stream, int frame = 0)
        {
            // Zero turns off the long-page reduction.
            if (_AdjustedHeight == 0)
            {
                return Resolution;
            }

            using (Document doc = new Document(stream, Password))
            {
                Page pg = doc.Pages[frame];
                // Only pages taller than twice AdjustedHeight are reduced. With the default 792
                // and a 3168-tall page, 300 / (3168 / 792) = 300 / 4 = 75 dpi.
                if (pg.Height > _AdjustedHeight * 2)
                {
                    // The cast truncates, so a page height just over the limit can give a fraction
                    // of Resolution rounded down.
                    return (int)(Resolution / (pg.Height / _AdjustedHeight));
                }
                else
                {
                    return Resolution;
                }
            }
        }

        /// <summary>
        /// Gets image info for the specified stream.
        /// </summary>
        /// <param name="stream">The stream to read the image from.</param>
        /// <returns>An ImageInfo on the given image.</returns>
        public override ImageInfo GetImageInfo(Stream stream)
        {
            return this.decoder.GetImageInfo(stream);
        }

        /// <summary>
        /// Checks wether a PDF image is valid.
        /// </summary>
        /// <param name="stream">The stream to check</param>
        /// <returns>TRUE if the image is valid; otherwise, FALSE.</returns>
        /// <remarks>
        /// Checks the image format.
        /// </remarks>
        public override bool IsValidFormat(Stream stream)
        {
            return this.decoder.IsValidFormat(stream);
        }

        /// <summary>
        /// Returns the PDF file as an AtalaImage.
        /// </summary>
        /// <param name="stream">The PDF file</param>
        /// <param name="progress">The EventHandler of the Progress Property.</param>
        /// <returns>AtalaImage</returns>
        /// <remarks>
        /// Returns the AtalaImage.
        /// </remarks>
        public override AtalaImage Read(Stream stream, ProgressEventHandler progress)
        {
            // This overload ignores progress and always returns the first page.
            return OpenFrame(stream, 0);
        }

        private int _errCount, _totalErrors;
        #endregion

        #region Multi-Framed Methods

        /// <summary>
        /// Reads the given frame of the specified file.
        /// </summary>
        /// <param name="stream">The stream of the image to read.</param>
        /// <returns>The frame as an AtalaImage.</returns>
        public override AtalaImage Read(Stream stream, int index, ProgressEventHandler progress)
        {
            return OpenFrame(stream, index);
        }

        /// <summary>
        /// Reads the image into all into memory
        /// </summary>
        /// <param name="s">The stream to read the image from.</param>
        /// <returns>An ImageCollection.</returns>
        public ImageCollection LoadAllIntoMemory(Stream s)
        {
            ImageCollection col = new ImageCollection();

            using (Document doc = new Document(s))
            {
                //Load up each frame from the pdf
                int i = 0;
                foreach (Page pg in doc.Pages)
                {
                    AtalaImage img = OpenFrame(s, pg, i);
                    col.Add(img);
                    i++;
                }
            }

            return col;
        }

        [DebuggerHidden]
        private AtalaImage OpenFrame(Stream s, int frame)
        {
            // Opened with Password so that protected files can still be counted. Returns null for
            // a document with no pages and for any failure while reading the page.
            using (Document doc = new Document(s, Password))
            {
                if (doc.Pages.Count > 0)
                    try
                    {
                        return OpenFrame(s, doc.Pages[frame], frame);
                    }
                    catch (Exception ex)
                    {
                        return null;
                    }
                else
                {
                    return null;
                }
            }
        }

        private AtalaImage OpenFrame(Stream stream, Page page, int frame)
        {
            // Opens the document a second time on the same stream to measure the page height.
            int adjustedRes = AdjustedResolution(stream, frame);
            PdfDecoder pdf = null;
            // A separate decoder is used for the reduced resolution so the shared decoder keeps
            // its own setting.
            if (adjustedRes != decoder.Resolution)
            {
                pdf = new PdfDecoder();
                pdf.Resolution = adjustedRes;
                pdf.Password = Password;
            }
            else 
            { 
                pdf = decoder; 
            }

            AtalaImage img = null;
            try
            {
                // The retries go from the chosen resolution to 72 dpi and then to 25 dpi, so a
                // page that is hard to render still gives an image. A failure at 25 dpi is passed
                // on to the caller.
                img = new AtalaImage(stream, frame, pdf, null);
            }
            catch (Exception ex)
            {
                // Each failed attempt adds to _errCount, so one page can add up to 2.
                _errCount++;
                try //retry at 72 dpi
                {
                    pdf = new PdfDecoder();
                    pdf.Resolution = 72;
                    pdf.Password = Password;
                    img = new AtalaImage(stream, frame, pdf, null);
                }
                catch (Exception exy)
                {
                    _errCount++;
                    pdf.Resolution = 25;
                    img = new AtalaImage(stream, frame, pdf, null);
                }
            }
            
            return img;
        }


        /// <summary>
        /// Adds this run's errors to the total. More than 10 errors in total sets DisableExtract,
        /// and nothing here clears it again.
        /// </summary>
        public void Reset()
        {
            _totalErrors += _errCount;
            _errCount = 0;
            if (_totalErrors > 10)
            {
                this.DisableExtract = true;
            }
        }

        public bool DisableExtract
        {
            get
            {
                return _DisableExtract;
            }
            set
            {
                _DisableExtract = value;
            }
        }


        public event EventHandler<PreRasterEventArgs> PreRaster;

        /// <summary>
        /// Gets the number of frames for the specified file.
        /// </summary>
        /// <param name="stream">The stream of image to check.</param>
        /// <returns>The number of frames in the given file.</returns>
        public override int GetFrameCount(Stream stream)
        {
            // Frame count and image info come from the shared decoder at its own resolution, not
            // the reduced one.
            return this.decoder.GetFrameCount(stream);
        }

        /// <summary>
        /// Gives the image info for a frame in a multiframe image.
        /// </summary>
        /// <param name="stream">The stream of image to check.</param>
        /// <param name="frameIndex">The index of the frame to get info on.</param>
        /// <returns>An ImageInfo for the given frame.</returns>
        public override ImageInfo GetImageInfo(Stream stream, int frameIndex)
        {
            return this.decoder.GetImageInfo(stream, frameIndex);
        }
        #endregion
    }

    public class PreRasterEventArgs : EventArgs
    {
        public int Resolution;
        public double PdfHeight, PdfWidth;
        public bool ResolutionDetected;

        public PreRasterEventArgs(int resolution, double height, double width, bool resolutionDetected)
        {
            Resolution = resolution;
            PdfHeight = height;
            PdfWidth = width;
            ResolutionDetected = resolutionDetected;
        }
    }
}
