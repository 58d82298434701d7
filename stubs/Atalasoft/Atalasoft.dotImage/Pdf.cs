// Stand-in for Atalasoft DotImage's PDF codec and PDF document library (not served). Pages,
// combining, re-saving, repair and form fields are done with PDFsharp 6.2.4. The decoder renders a
// page to pixels through poppler's pdftoppm (Debian's poppler-utils) at the page's size at the
// asked resolution. The encoder writes each image as one page.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Security;
using System.Text;
using System.Text.RegularExpressions;
using Atalasoft.Imaging;
using Atalasoft.Imaging.Codec;
using PdfSharp.Drawing;
using PdfSharp.Pdf.IO;
using Sharp = PdfSharp.Pdf;

namespace Atalasoft.Imaging.Codec.Pdf
{
    public enum AnnotationRenderSettings { RenderNone, RenderAll, ForceAnnotationsOn }

    public class RenderSettings
    {
        public AnnotationRenderSettings AnnotationSettings { get; set; }
    }

    public class PdfDecoder : MultiFramedImageDecoder
    {
        public int Resolution { get; set; } = 96;
        public string Password { get; set; }
        /// <summary>
        /// RenderSettings is never read by Read in this stub, so pdftoppm's own handling of
        /// annotations decides what is drawn, unlike DotImage, where AnnotationSettings chooses
        /// whether annotations are rendered.
        /// </summary>
        public RenderSettings RenderSettings { get; set; } = new RenderSettings();

        public override bool IsValidFormat(Stream stream) { return PdfFile.IsPdf(stream); }

        public override int GetFrameCount(Stream stream) { using (var d = new Document(stream, Password)) return d.Pages.Count; }

        public override ImageInfo GetImageInfo(Stream stream) { return GetImageInfo(stream, 0); }

        public override ImageInfo GetImageInfo(Stream stream, int frameIndex)
        {
            using (var d = new Document(stream, Password))
                return new ImageInfo { FrameCount = d.Pages.Count, Size = PixelSize(d.Pages[frameIndex]) };
        }

        private Size PixelSize(Page p) { return new Size((int)Math.Round(p.Width * Resolution / 72), (int)Math.Round(p.Height * Resolution / 72)); }

        public override AtalaImage Read(Stream stream, ProgressEventHandler progress) { return Read(stream, 0, progress); }

        /// <summary>The page as shown, rendered by poppler's pdftoppm at Resolution (from a temp copy of the PDF).</summary>
        public override AtalaImage Read(Stream stream, int frameIndex, ProgressEventHandler progress)
        {
            string dir = Path.Combine(Path.GetTempPath(), "pdfpage-" + Guid.NewGuid().ToString("N")), pdf = Path.Combine(dir, "in.pdf");
            Directory.CreateDirectory(dir);
            try
            {
                using (MemoryStream ms = ImageDecoder.Copy(stream)) File.WriteAllBytes(pdf, ms.ToArray());
                string args = string.Format("-r {0} -f {1} -l {1} -png -singlefile{2} \"{3}\" \"{4}\"", Resolution, frameIndex + 1,
                    string.IsNullOrEmpty(Password) ? "" : " -upw \"" + Password + "\"", pdf, Path.Combine(dir, "page"));
                var psi = new System.Diagnostics.ProcessStartInfo("pdftoppm", args) { UseShellExecute = false, RedirectStandardError = true };
                using (var p = System.Diagnostics.Process.Start(psi))
                {
                    string err = p.StandardError.ReadToEnd();
                    p.WaitForExit();
                    if (p.ExitCode != 0) throw new CodecException("pdftoppm could not render page " + (frameIndex + 1) + ": " + err.Trim());
                }
                AtalaImage img;
                using (var png = Image.FromFile(Path.Combine(dir, "page.png"))) img = AtalaImage.FromImage(png, 0);
                img.Resolution = new Dpi(Resolution, Resolution, ResolutionUnit.DotsPerInch);
                return img;
            }
            finally { Directory.Delete(dir, true); }
        }
    }

    public enum PdfCompressionType { None, CcittGroup4, Deflate, Jpeg, Jpeg2000 }

    public class PdfCodecCompression : CodecCompression
    {
        public PdfCodecCompression(PdfCompressionType type) : this(type, 80) { }
        public PdfCodecCompression(PdfCompressionType type, int quality) { Type = type; Quality = quality; }
        public PdfCompressionType Type { get; private set; }
        public int Quality { get; private set; }
    }

    /// <summary>Writes each image as a page of its size at its resolution.</summary>
    public class PdfEncoder : MultiFramedImageEncoder
    {
        public int JpegQuality { get; set; } = 80;
        /// <summary>
        /// Linearized and UseAdvancedImageCompression are never read by SaveFrames in this stub,
        /// unlike DotImage, where they change how the PDF is written.
        /// </summary>
        public bool Linearized { get; set; }
        public bool UseAdvancedImageCompression { get; set; }
        public event EncoderCompressionEventHandler SetEncoderCompression;

        protected override void SaveFrames(Stream stream, IEnumerable<AtalaImage> frames, int count)
        {
            var doc = new Sharp.PdfDocument();
            foreach (AtalaImage img in frames)
            {
                var e = new EncoderCompressionEventArgs(img, new PdfCodecCompression(PdfCompressionType.Jpeg, JpegQuality));
                if (SetEncoderCompression != null) SetEncoderCompression(this, e);
                var c = (PdfCodecCompression)e.Compression;
                // Here Jpeg2000 is written as an ordinary JPEG, and CcittGroup4, Deflate and None
                // are all written as PNG, unlike DotImage, which encodes each page image with the
                // compression type chosen.
                bool jpeg = c.Type == PdfCompressionType.Jpeg || c.Type == PdfCompressionType.Jpeg2000;
                var ms = new MemoryStream();
                using (Bitmap bmp = img.ToBitmap())
                {
                    if (jpeg) new JpegEncoder { Quality = c.Quality }.Save(ms, img, null);
                    else bmp.Save(ms, ImageFormat.Png);
                }
                ms.Position = 0;
                Sharp.PdfPage page = doc.AddPage();
                page.Width = XUnit.FromPoint(img.Width * 72.0 / img.Resolution.X);
                page.Height = XUnit.FromPoint(img.Height * 72.0 / img.Resolution.Y);
                using (XGraphics g = XGraphics.FromPdfPage(page))
                using (XImage x = XImage.FromStream(ms))
                    g.DrawImage(x, 0, 0, page.Width.Point, page.Height.Point);
            }
            doc.Save(stream, false);
        }
    }

    /// <summary>A PDF's page sizes and content kinds.</summary>
    public class Document : IDisposable
    {
        public Document(Stream stream) : this(stream, null) { }

        public Document(Stream stream, string password)
        {
            Sharp.PdfDocument d = PdfFile.Open(stream, password);
            Pages = d.Pages.Cast<Sharp.PdfPage>().Select(p => new Page(p)).ToList();
        }

        public List<Page> Pages { get; private set; }
        public void Dispose() { }
    }

    public class Page
    {
        internal Page(Sharp.PdfPage p)
        {
            bool turned = p.Rotate % 180 != 0;
            Width = turned ? p.Height.Point : p.Width.Point;
            Height = turned ? p.Width.Point : p.Height.Point;
            Sharp.PdfDictionary res = p.Resources;
            Sharp.PdfDictionary fonts = res.Elements.GetDictionary("/Font"), xobjects = res.Elements.GetDictionary("/XObject");
            SingleImageOnly = (fonts == null || fonts.Elements.Count == 0) && xobjects != null && xobjects.Elements.Count == 1;
        }

        /// <summary>Size in points, as shown.</summary>
        public double Width { get; private set; }
        public double Height { get; private set; }
        /// <summary>True when the page draws one image and no text (a scanned page).</summary>
        public bool SingleImageOnly { get; private set; }
    }

    internal static class PdfFile
    {
        public static bool IsPdf(Stream stream)
        {
            stream.Position = 0;
            var b = new byte[1024];
            int n = stream.Read(b, 0, b.Length);
            stream.Position = 0;
            return Encoding.ASCII.GetString(b, 0, n).Contains("%PDF-");
        }

        /// <summary>The PDF read for importing its pages, the stream left at its start.</summary>
        public static Sharp.PdfDocument Open(Stream stream, string password)
        {
            using (MemoryStream ms = ImageDecoder.Copy(stream))
                return string.IsNullOrEmpty(password) ? PdfReader.Open(ms, PdfDocumentOpenMode.Import)
                                                      : PdfReader.Open(ms, password, PdfDocumentOpenMode.Import);
        }
    }
}

namespace Atalasoft.Shared.Validation
{
    public class ProblemConsequences
    {
        public string Description { get; set; }
    }

    public class Problem
    {
        public string Name { get; set; }
        public string Description { get; set; }
        public ProblemConsequences Consequences { get; set; }
    }

    public class ProblemEventArgs : EventArgs
    {
        public ProblemEventArgs(Problem problem) { Problem = problem; }
        public Problem Problem { get; private set; }
    }
}

namespace Atalasoft.PdfDoc.Generating.Validation
{
    public enum Severity { Low, Medium, High, Critical }
}

namespace Atalasoft.PdfDoc.Repair
{
    using Atalasoft.PdfDoc.Generating.Validation;
    using Atalasoft.Shared.Validation;

    public class StructureOptions
    {
        public bool RebuildCrossReferenceTable { get; set; }
        public bool ForceRebuildCrossReferenceTable { get; set; }
        public bool RestoreOrphanedPages { get; set; }
    }

    public class RepairOptions
    {
        public event EventHandler<ProblemEventArgs> ProblemEncountered;
        public Severity MaximumAllowableSeverity { get; set; }
        public StructureOptions StructureOptions { get; private set; } = new StructureOptions();

        internal void Report(string name, string description, string consequence)
        {
            if (ProblemEncountered != null)
                ProblemEncountered(this, new ProblemEventArgs(new Problem { Name = name, Description = description,
                    Consequences = new ProblemConsequences { Description = consequence } }));
        }
    }
}

namespace Atalasoft.PdfDoc
{
    using Atalasoft.Imaging.Codec.Pdf;
    using Atalasoft.PdfDoc.Repair;

    public class PdfException : Exception
    {
        public PdfException(string message, Exception inner) : base(message, inner) { }
    }

    public class PdfSaveOptions { }

    /// <summary>A page of a loaded document; Stream is the document's stream.</summary>
    public class PdfPage
    {
        internal PdfPage(Sharp.PdfPage page, Stream stream) { Page = page; Stream = stream; }
        internal Sharp.PdfPage Page { get; private set; }
        public Stream Stream { get; private set; }
    }

    public class PdfPageCollection : List<PdfPage> { }

    /// <summary>A list of pages, from one or more PDFs, saved as a new PDF.</summary>
    public class PdfDocument
    {
        private Stream _stream;

        public PdfDocument() { Pages = new PdfPageCollection(); }

        public PdfDocument(string fileName) : this(null, null, fileName, null) { }

        public PdfDocument(Stream stream) : this(null, null, stream, null, null) { }

        public PdfDocument(string userPassword, string ownerPassword, string fileName, RepairOptions repairOptions)
            : this(userPassword, ownerPassword, new MemoryStream(File.ReadAllBytes(fileName)), null, repairOptions) { }

        /// <summary>Opens the PDF; with repair options, a PDF that does not open is repaired first.</summary>
        public PdfDocument(string userPassword, string ownerPassword, Stream stream, Atalasoft.Imaging.ProgressEventHandler progress, RepairOptions repairOptions) : this()
        {
            _stream = stream;
            Sharp.PdfDocument doc;
            try { doc = PdfFile.Open(stream, string.IsNullOrEmpty(userPassword) ? ownerPassword : userPassword); }
            catch (Exception) when (repairOptions != null)
            {
                var fixedPdf = new MemoryStream();
                Repair(stream, fixedPdf, repairOptions);
                doc = PdfFile.Open(fixedPdf, userPassword);
            }
            foreach (Sharp.PdfPage p in doc.Pages) Pages.Add(new PdfPage(p, stream));
        }

        public PdfPageCollection Pages { get; private set; }

        public void Save(string fileName) { using (var fs = File.Create(fileName)) Save(fs); }

        public void Save(Stream stream) { Save(stream, null); }

        /// <summary>
        /// The options argument is ignored in this stub; DotImage saves according to the
        /// PdfSaveOptions it is given.
        /// </summary>
        public void Save(Stream stream, PdfSaveOptions options)
        {
            var doc = new Sharp.PdfDocument();
            foreach (PdfPage p in Pages) doc.AddPage(p.Page);
            doc.Save(stream, false);
        }

        public void Close() { if (_stream is MemoryStream) _stream.Dispose(); }

        /// <summary>Writes the pages of the files, in order, to one PDF.</summary>
        public static void Combine(string outputFile, params string[] inputFiles)
        {
            var doc = new PdfDocument();
            foreach (string f in inputFiles) doc.Pages.AddRange(new PdfDocument(f).Pages);
            doc.Save(outputFile);
        }

        public static void Repair(string inputFile, string outputFile, RepairOptions options)
        {
            var output = new MemoryStream();
            using (var input = new MemoryStream(File.ReadAllBytes(inputFile))) Repair(input, output, options);
            File.WriteAllBytes(outputFile, output.ToArray());
        }

        /// <summary>
        /// Writes the PDF again with a new cross-reference table. When it does not open as it is
        /// (or ForceRebuildCrossReferenceTable), the objects are found by scanning the file and the
        /// table and trailer are rebuilt from them first; a file that still does not open throws.
        /// </summary>
        public static void Repair(Stream input, Stream output, RepairOptions options)
        {
            byte[] bytes;
            using (MemoryStream ms = Atalasoft.Imaging.Codec.ImageDecoder.Copy(input)) bytes = ms.ToArray();
            Sharp.PdfDocument doc = null;
            // RestoreOrphanedPages and MaximumAllowableSeverity are never read by this stub's
            // repair, unlike DotImage, where they decide whether orphaned pages are restored and
            // which problems are tolerated.
            if (!options.StructureOptions.ForceRebuildCrossReferenceTable)
                try { doc = PdfReader.Open(new MemoryStream(bytes), PdfDocumentOpenMode.Import); }
                catch (Exception ex) { options.Report("Structure", ex.Message, "The cross-reference table is rebuilt."); }
            if (doc == null)
            {
                if (!options.StructureOptions.RebuildCrossReferenceTable && !options.StructureOptions.ForceRebuildCrossReferenceTable)
                    throw new PdfException("The PDF does not open.", null);
                try { doc = PdfReader.Open(new MemoryStream(RebuildXref(bytes)), PdfDocumentOpenMode.Import); }
                catch (Exception ex) { throw new PdfException("The PDF could not be repaired: " + ex.Message, ex); }
            }
            var fixedDoc = new Sharp.PdfDocument();
            foreach (Sharp.PdfPage p in doc.Pages) fixedDoc.AddPage(p);
            fixedDoc.Save(output, false);
        }

        /// <summary>The file with a cross-reference table and trailer made from its objects' offsets.</summary>
        private static byte[] RebuildXref(byte[] bytes)
        {
            string text = Encoding.GetEncoding(28591).GetString(bytes);
            var offsets = new SortedDictionary<int, int>();
            int root = 0;
            foreach (Match m in Regex.Matches(text, @"(?<=^|[\r\n\s])(\d+)\s+0\s+obj\b"))
            {
                int num = int.Parse(m.Groups[1].Value);
                offsets[num] = m.Index;
                int end = text.IndexOf("endobj", m.Index, StringComparison.Ordinal);
                if (end > 0 && Regex.IsMatch(text.Substring(m.Index, end - m.Index), @"/Type\s*/Catalog\b")) root = num;
            }
            if (root == 0 || offsets.Count == 0) throw new PdfException("No document catalog found.", null);
            int cut = text.LastIndexOf("endobj", StringComparison.Ordinal) + 6;
            var sb = new StringBuilder(text.Substring(0, cut)).Append('\n');
            int xref = sb.Length, size = offsets.Keys.Max() + 1;
            sb.Append("xref\n0 ").Append(size).Append('\n').Append("0000000000 65535 f \n");
            for (int i = 1; i < size; i++)
                sb.Append(offsets.ContainsKey(i) ? offsets[i].ToString("D10") + " 00000 n \n" : "0000000000 65535 f \n");
            sb.Append("trailer\n<< /Size ").Append(size).Append(" /Root ").Append(root).Append(" 0 R >>\nstartxref\n").Append(xref).Append("\n%%EOF\n");
            return Encoding.GetEncoding(28591).GetBytes(sb.ToString());
        }
    }
}

namespace Atalasoft.PdfDoc.Examiner
{
    /// <summary>What a quick look at a PDF's structure finds.</summary>
    public class ExaminerResults
    {
        public bool IsBadlyDamaged { get; private set; }
        public bool IsIncorrectVersionForXrefStream { get; private set; }
        public List<string> ErrorsEncountered { get; private set; } = new List<string>();

        public static ExaminerResults FromStream(Stream stream, SecureString userPassword, SecureString ownerPassword)
        {
            // The owner password is dropped by both FromStream overloads in this stub, unlike
            // DotImage, which uses it when examining an encrypted file.
            return FromStream(stream, new System.Net.NetworkCredential("", userPassword).Password, null);
        }

        public static ExaminerResults FromStream(Stream stream, string userPassword, string ownerPassword)
        {
            var r = new ExaminerResults();
            string text;
            using (MemoryStream ms = Atalasoft.Imaging.Codec.ImageDecoder.Copy(stream)) text = Encoding.GetEncoding(28591).GetString(ms.ToArray());
            Match header = Regex.Match(text.Substring(0, Math.Min(1024, text.Length)), @"%PDF-1\.(\d)");
            r.IsBadlyDamaged = !header.Success || !Regex.IsMatch(text, @"/Type\s*/Catalog\b");
            r.IsIncorrectVersionForXrefStream = header.Success && int.Parse(header.Groups[1].Value) < 5 && Regex.IsMatch(text, @"/Type\s*/XRef\b");
            try { Atalasoft.Imaging.Codec.Pdf.PdfFile.Open(stream, userPassword); }
            catch (Exception ex) { r.ErrorsEncountered.Add(ex.Message); }
            return r;
        }
    }
}

namespace Atalasoft.PdfDoc.Generating.Forms
{
    public interface IFormElement
    {
        string FieldName { get; }
    }

    public class PdfForm
    {
        internal PdfForm(List<IFormElement> fields) { Fields = fields; }
        public List<IFormElement> Fields { get; private set; }
    }
}

namespace Atalasoft.PdfDoc.Generating.Annotations
{
    using Atalasoft.PdfDoc.Generating.Forms;

    /// <summary>A text field of the form (its /T name and /V value).</summary>
    public class TextWidgetAnnotation : IFormElement
    {
        private readonly Sharp.PdfDictionary _field;
        internal TextWidgetAnnotation(Sharp.PdfDictionary field) { _field = field; }
        public string FieldName { get { return _field.Elements.GetString("/T"); } }
        public string TextValue { get { return _field.Elements.GetString("/V"); } set { _field.Elements.SetString("/V", value); } }
    }

    internal class OtherField : IFormElement
    {
        public OtherField(string name) { FieldName = name; }
        public string FieldName { get; private set; }
    }
}

namespace Atalasoft.PdfDoc.Generating
{
    using Atalasoft.PdfDoc.Generating.Annotations;
    using Atalasoft.PdfDoc.Generating.Forms;

    /// <summary>A PDF opened for change: its form fields; saved whole.</summary>
    public class PdfGeneratedDocument : IDisposable
    {
        private readonly Sharp.PdfDocument _doc;

        public PdfGeneratedDocument(Stream stream)
        {
            using (MemoryStream ms = Atalasoft.Imaging.Codec.ImageDecoder.Copy(stream)) _doc = PdfReader.Open(ms, PdfDocumentOpenMode.Modify);
            Sharp.PdfDictionary form = _doc.Internals.Catalog.Elements.GetDictionary("/AcroForm");
            if (form == null) return;
            var fields = new List<IFormElement>();
            foreach (Sharp.PdfItem item in form.Elements.GetArray("/Fields") ?? new Sharp.PdfArray())
            {
                var f = (item is Sharp.Advanced.PdfReference ? ((Sharp.Advanced.PdfReference)item).Value : item) as Sharp.PdfDictionary;
                if (f == null) continue;
                fields.Add(f.Elements.GetName("/FT") == "/Tx" ? (IFormElement)new TextWidgetAnnotation(f) : new OtherField(f.Elements.GetString("/T")));
            }
            Form = new PdfForm(fields);
        }

        public PdfForm Form { get; private set; }

        public void Save(Stream stream)
        {
            if (Form != null) _doc.Internals.Catalog.Elements.GetDictionary("/AcroForm").Elements.SetBoolean("/NeedAppearances", true);
            _doc.Save(stream, false);
        }

        public void Dispose() { _doc.Dispose(); }
    }
}
