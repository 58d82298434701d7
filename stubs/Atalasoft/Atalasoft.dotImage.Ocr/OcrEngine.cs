// Stand-in for Atalasoft's OCR engines and translators: the engine walks the images of a source
// and hands each to Debian's tesseract (tesseract-ocr, tesseract-ocr-eng), which gives its words
// with their boxes and lines and a text-only PDF page; the translators write what it found, the
// PDF translator each page image over tesseract's invisible text on its own PDF page (with
// PDFsharp), the text translator the text of each page, a line of text a line.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using Atalasoft.Imaging;
using PdfSharp.Drawing;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;

namespace Atalasoft.Ocr
{
    public class OcrWord
    {
        public string Text;
        public System.Drawing.Rectangle Bounds;
        internal string Line;
    }

    public class OcrPage
    {
        public AtalaImage Image;
        public List<OcrWord> Words = new List<OcrWord>();
        internal byte[] TextPdf;
        public string Text
        {
            get { return string.Join(Environment.NewLine, Words.GroupBy(w => w.Line).Select(l => string.Join(" ", l.Select(w => w.Text)))); }
        }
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

        /// <summary>
        /// Initialize only sets the flag that Translate checks and ShutDown clears, whereas the
        /// real engines load and free their recognition resources at these calls.
        /// </summary>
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

        /// <summary>The words tesseract finds on the image (boxes in its pixels) and its text-only PDF page.</summary>
        public virtual OcrPage Recognize(AtalaImage image)
        {
            var page = new OcrPage { Image = image };
            string tmp = Path.GetTempFileName();
            try
            {
                using (var bmp = image.ToBitmap())
                    bmp.Save(tmp + ".png", ImageFormat.Png);
                // Recognition runs the tesseract program found on the process path once per page,
                // through temporary files, whereas the real engine recognises in process; the
                // image's horizontal resolution, rounded, is passed as --dpi.
                var psi = new ProcessStartInfo("tesseract", string.Format("\"{0}.png\" \"{0}\" --dpi {1} -l eng -c textonly_pdf=1 tsv pdf", tmp, (int)Math.Round(image.Resolution.X)))
                { UseShellExecute = false, RedirectStandardError = true };
                using (Process p = Process.Start(psi))
                {
                    string err = p.StandardError.ReadToEnd();
                    p.WaitForExit();
                    if (p.ExitCode != 0)
                        throw new InvalidOperationException("tesseract: " + err);
                }
                // level page block par line word left top width height conf text
                foreach (string[] f in File.ReadAllLines(tmp + ".tsv").Skip(1).Select(l => l.Split('\t')))
                    if (f.Length == 12 && f[0] == "5" && f[11].Trim().Length > 0)
                        page.Words.Add(new OcrWord
                        {
                            Text = f[11].Trim(),
                            Bounds = new System.Drawing.Rectangle(int.Parse(f[6]), int.Parse(f[7]), int.Parse(f[8]), int.Parse(f[9])),
                            Line = f[2] + "." + f[3] + "." + f[4]
                        });
                page.TextPdf = File.ReadAllBytes(tmp + ".pdf");
            }
            finally
            {
                foreach (string ext in new[] { "", ".png", ".tsv", ".pdf" })
                    File.Delete(tmp + ext);
            }
            return page;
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
                    PdfPage page = doc.AddPage(PdfReader.Open(new MemoryStream(p.TextPdf), PdfDocumentOpenMode.Import).Pages[0]);
                    page.Width = XUnit.FromPoint(bmp.Width * 72.0 / bmp.HorizontalResolution);
                    page.Height = XUnit.FromPoint(bmp.Height * 72.0 / bmp.VerticalResolution);
                    if (OutputType != PdfTranslatorOutputType.ImageOnText)
                        continue;
                    // Only a Jpeg choice gives JPEG; Ccitt4 and Deflate both give PNG, so no CCITT
                    // Group 4 image is written, whereas the real translator writes one for Ccitt4.
                    bool jpeg = CompressionSelector == null || CompressionSelector(p.Image.PixelFormat) == PdfImageCompressionType.Jpeg;
                    var ms = new MemoryStream();
                    bmp.Save(ms, jpeg ? ImageFormat.Jpeg : ImageFormat.Png);
                    ms.Position = 0;
                    using (XGraphics g = XGraphics.FromPdfPage(page, XGraphicsPdfPageOptions.Prepend))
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
