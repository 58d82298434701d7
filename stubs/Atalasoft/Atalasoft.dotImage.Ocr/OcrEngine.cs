// Stand-in for Atalasoft's OCR engines and translators (an OCR engine is not rebuilt here): the
// engine walks the images of a source and recognises no text; the translators write what it
// found, the PDF translator each page image on its own PDF page (with PDFsharp), the text
// translator the (empty) text of each page.
using System;
using System.Collections.Generic;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using Atalasoft.Imaging;
using PdfSharp.Drawing;
using PdfSharp.Pdf;

namespace Atalasoft.Ocr
{
    public class OcrWord
    {
        public string Text;
        public System.Drawing.Rectangle Bounds;
    }

    public class OcrPage
    {
        public AtalaImage Image;
        public List<OcrWord> Words = new List<OcrWord>();
        public string Text { get { return string.Join(" ", Words.Select(w => w.Text)); } }
    }

    public interface ITranslator
    {
        bool Supports(string mimeType);
        void Translate(IList<OcrPage> pages, string mimeType, Stream output);
    }

    public class OcrDocumentProgressEventArgs : EventArgs
    {
        public OcrDocumentProgressEventArgs(int progress) { Progress = progress; }
        public int Progress { get; private set; }
    }

    public delegate void OcrDocumentProgressEventHandler(object sender, OcrDocumentProgressEventArgs e);

    public abstract class OcrEngine
    {
        public List<ITranslator> Translators = new List<ITranslator> { new TextTranslator() };

        public event OcrDocumentProgressEventHandler DocumentProgress;

        private bool _initialized;

        public virtual void Initialize() { _initialized = true; }

        public virtual void ShutDown() { _initialized = false; }

        /// <summary>Recognises every image of the source and writes them with the translator for mimeType.</summary>
        public void Translate(ImageSource images, string mimeType, Stream output)
        {
            if (!_initialized)
                throw new InvalidOperationException("The OCR engine is not initialized.");
            ITranslator translator = Translators.LastOrDefault(t => t.Supports(mimeType));
            if (translator == null)
                throw new ArgumentException("No translator for " + mimeType);
            var pages = new List<OcrPage>();
            images.Reset();
            int total = Math.Max(images.TotalImages, 1);
            while (images.HasMoreImages())
            {
                pages.Add(Recognize(images.AcquireNext()));
                if (DocumentProgress != null)
                    DocumentProgress(this, new OcrDocumentProgressEventArgs(pages.Count * 100 / total));
            }
            translator.Translate(pages, mimeType, output);
            foreach (OcrPage p in pages)
                p.Image.Dispose();
        }

        /// <summary>The words found on an image: none, as this engine recognises nothing.</summary>
        public virtual OcrPage Recognize(AtalaImage image)
        {
            return new OcrPage { Image = image };
        }
    }

    public class TextTranslator : ITranslator
    {
        public bool Supports(string mimeType) { return mimeType == "text/plain"; }

        public void Translate(IList<OcrPage> pages, string mimeType, Stream output)
        {
            var w = new StreamWriter(output);
            foreach (OcrPage p in pages)
                w.WriteLine(p.Text);
            w.Flush();
        }
    }

    public enum PdfTranslatorOutputType { ImageOnText, TextOnly }

    public enum PdfImageCompressionType { Jpeg, Ccitt4, Deflate }

    public delegate PdfImageCompressionType PdfImageCompressionSelector(Atalasoft.Imaging.PixelFormat pixelFormat);

    public class PdfTranslator : ITranslator
    {
        public PdfTranslatorOutputType OutputType = PdfTranslatorOutputType.ImageOnText;
        public PdfImageCompressionSelector CompressionSelector;

        public bool Supports(string mimeType) { return mimeType == "application/pdf"; }

        public void Translate(IList<OcrPage> pages, string mimeType, Stream output)
        {
            var doc = new PdfDocument();
            foreach (OcrPage p in pages)
            {
                using (var bmp = p.Image.ToBitmap())
                {
                    PdfPage page = doc.AddPage();
                    page.Width = XUnit.FromPoint(bmp.Width * 72.0 / bmp.HorizontalResolution);
                    page.Height = XUnit.FromPoint(bmp.Height * 72.0 / bmp.VerticalResolution);
                    if (OutputType != PdfTranslatorOutputType.ImageOnText)
                        continue;
                    bool jpeg = CompressionSelector == null || CompressionSelector(p.Image.PixelFormat) == PdfImageCompressionType.Jpeg;
                    var ms = new MemoryStream();
                    bmp.Save(ms, jpeg ? ImageFormat.Jpeg : ImageFormat.Png);
                    ms.Position = 0;
                    using (XGraphics g = XGraphics.FromPdfPage(page))
                    using (XImage img = XImage.FromStream(ms))
                        g.DrawImage(img, 0, 0, page.Width.Point, page.Height.Point);
                }
            }
            doc.Save(output, false);
        }
    }
}

namespace Atalasoft.Ocr.Tesseract
{
    public class TesseractEngine : OcrEngine
    {
    }
}
