/*
 * Drives FileClient's page jobs on TIFF and PDF files built in a per-test temporary folder. These
 * jobs are counting, splitting, merging, inserting, replacing, deleting, extracting, converting,
 * page processing, text, form fields and repair. Each result is checked through page widths, PDF
 * text or pixel colours. The tests also cover the PDF text search with its page boxes and the
 * thumbnail helpers.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using Atalasoft.Imaging;
using Atalasoft.Imaging.Codec.Tiff;
using Atalasoft.Imaging.ImageProcessing;
using Atalasoft.Imaging.ImageProcessing.Channels;
using Atalasoft.Imaging.ImageProcessing.Transforms;
using Simple.FileEditor;
using Simple.ImageEdit;
using Xunit;

// The jobs of Simple.ImageEdit's FileClient and AnnoEditor on TIFF, PDF and PNG files made here:
// a 3-page TIFF (100, 110 and 120 pixels wide at 100 dpi, white with a black square) and PDFs of
// Helvetica text whose pages are 144, 216 and 288 points wide.
public class ImageEditTests : IDisposable
{
    /// <summary>
    /// A new folder name for each test instance keeps runs from sharing files. Dispose removes it
    /// with everything inside.
    /// </summary>
    readonly string dir = Path.Combine(Path.GetTempPath(), "imageedit-" + Guid.NewGuid().ToString("N"));

    public ImageEditTests() { Directory.CreateDirectory(dir); }

    public void Dispose() { Directory.Delete(dir, true); }

    string F(string name) { return Path.Combine(dir, name); }

    /// <summary>
    /// Builds three pages 100, 110 and 120 pixels wide, so a page's width tells which source page
    /// it is after any reordering.
    /// </summary>
    string Tiff(string name)
    {
        var pages = new ImageCollection();
        for (int i = 0; i < 3; i++)
        {
            var img = new AtalaImage(100 + 10 * i, 80, PixelFormat.Pixel24bppBgr, Color.White);
            img.Resolution = new Dpi(100, 100, ResolutionUnit.DotsPerInch);
            // The black square covers pixels 20 to 49, so (30,30) is black and (5,5) is white on
            // every page.
            using (var g = img.GetGraphics()) g.FillRectangle(Brushes.Black, 20, 20, 30, 30);
            pages.Add(img);
        }
        using (var fs = File.Create(F(name))) new TiffEncoder().Save(fs, pages, null);
        return F(name);
    }

    /// <summary>A PDF with one text line a page; with a field value, page 1 holds a text field "Name".</summary>
    string Pdf(string name, string field, params string[] texts)
    {
        // Objects 1 to 3 are catalog, page tree and font, and each page takes two objects (page
        // 4+2i, contents 5+2i). The widget therefore comes next at 4+2n, for example object 6 when
        // there is one page.
        int n = texts.Length, fieldId = 4 + 2 * n;
        var objs = new List<string>
        {
            "<< /Type /Catalog /Pages 2 0 R" + (field == null ? "" : " /AcroForm << /Fields [" + fieldId + " 0 R] >>") + " >>",
            "<< /Type /Pages /Kids [" + string.Join(" ", Enumerable.Range(0, n).Select(i => (4 + 2 * i) + " 0 R")) + "] /Count " + n + " >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>",
        };
        for (int i = 0; i < n; i++)
        {
            // Text starts at x 20 and y 250 on a 300-point-high page, so its baseline is 50 points
            // from the top.
            string content = "BT /F1 12 Tf 20 250 Td (" + texts[i] + ") Tj ET";
            // Page widths grow by 72 points: 144, 216 and 288.
            objs.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " + (144 + 72 * i) + " 300] /Resources << /Font << /F1 3 0 R >> >> /Contents " +
                     (5 + 2 * i) + " 0 R" + (field != null && i == 0 ? " /Annots [" + fieldId + " 0 R]" : "") + " >>");
            // The file is written as ASCII, so the character count is the byte length the stream
            // needs.
            objs.Add("<< /Length " + content.Length + " >>\nstream\n" + content + "\nendstream");
        }
        if (field != null)
            objs.Add("<< /Type /Annot /Subtype /Widget /FT /Tx /T (Name) /V (" + field + ") /Rect [20 100 120 120] /P 4 0 R >>");
        var sb = new StringBuilder("%PDF-1.4\n");
        var offsets = new List<int>();
        // Each offset is taken before the object is appended. With ASCII these character offsets
        // are the byte offsets the xref table must give.
        for (int i = 0; i < objs.Count; i++) { offsets.Add(sb.Length); sb.Append(i + 1).Append(" 0 obj\n").Append(objs[i]).Append("\nendobj\n"); }
        int xref = sb.Length;
        // Entry 0 is the free-list head, so the table has one more entry than there are objects.
        sb.Append("xref\n0 ").Append(objs.Count + 1).Append("\n0000000000 65535 f \n");
        foreach (int o in offsets) sb.Append(o.ToString("D10")).Append(" 00000 n \n");
        sb.Append("trailer\n<< /Size ").Append(objs.Count + 1).Append(" /Root 1 0 R >>\nstartxref\n").Append(xref).Append("\n%%EOF\n");
        File.WriteAllText(F(name), sb.ToString(), Encoding.ASCII);
        return F(name);
    }

    /// <summary>
    /// One width per TIFF frame, in frame order.
    /// </summary>
    static int[] Widths(string tif) { return Enumerable.Range(0, AtalaImage.GetFrameCount(tif)).Select(i => new AtalaImage(tif, i).Width).ToArray(); }

    static int[] PageWidths(string pdf)
    {
        using (var fs = File.OpenRead(pdf)) return new Atalasoft.Imaging.Codec.Pdf.Document(fs).Pages.Select(p => (int)p.Width).ToArray();
    }

    /// <summary>
    /// Collapses the extracted text's spaces and line breaks into single spaces so page texts
    /// compare as plain word lists.
    /// </summary>
    static string Words(FileClient fc, string pdf) { return string.Join(" ", fc.GetPDFText(pdf).Split(new[] { ' ', '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries)); }

    [Fact]
    public void CountsSplitsAndMergesTiffAndPdfPages()
    {
        var fc = new FileClient();
        string tif = Tiff("a.tif"), pdf = Pdf("a.pdf", null, "one", "two", "three");
        Assert.Equal(3, fc.GetPageCount(tif));
        Assert.Equal(3, fc.GetPageCount(pdf));

        // Split files are named from the target with a four-digit, one-based page suffix.
        string[] tifs = fc.SplitFile(tif, F("t.tif")), pdfs = fc.SplitFile(pdf, F("p.pdf"));
        Assert.Equal(new[] { F("t_0001.tif"), F("t_0002.tif"), F("t_0003.tif") }, tifs);
        Assert.Equal(new[] { 110 }, Widths(tifs[1]));
        Assert.Equal(new[] { 1, 1, 1 }, pdfs.Select(fc.GetPageCount));
        Assert.Equal("three", Words(fc, pdfs[2]));

        // The merge keeps the given order (widths 120, 110, 100) and removes the source files.
        Assert.True(fc.MergeFile(new[] { tifs[2], tifs[1], tifs[0] }, F("m.tif")));
        Assert.Equal(new[] { 120, 110, 100 }, Widths(F("m.tif")));
        Assert.False(File.Exists(tifs[0]));
        Assert.True(fc.MergeFile(pdfs, F("m.pdf"), false));
        Assert.Equal("one two three", Words(fc, F("m.pdf")));
        // One page file of a single-page type (as the annotation burn merges a JPEG back).
        Assert.True(fc.SaveImageAs(F("m.tif"), F("p.png"), 1) && fc.MergeFile(new[] { F("p.png") }, F("m.png")));
        Assert.Equal(120, new AtalaImage(F("m.png")).Width);
        // Several one-page files can't be merged into one: false, and the sources stay.
        Assert.True(fc.SaveImageAs(F("m.tif"), F("q.png"), 1));
        Assert.False(fc.MergeFile(new[] { F("m.png"), F("q.png") }, F("n.png")));
        Assert.True(File.Exists(F("q.png")));
    }

    [Fact]
    public void InsertsReplacesDeletesAndExtractsPages()
    {
        var fc = new FileClient();
        string pdf = Pdf("a.pdf", null, "one", "two", "three");
        // Position 2 makes the inserted page the second page, so insert positions count from 1.
        Assert.True(fc.InsertPages(Pdf("x.pdf", null, "new"), pdf, 2));
        Assert.Equal("one new two three", Words(fc, pdf));
        // Replacement indexes count from 0: pages 0 and 3 of "one new two three" take the two new
        // pages in order.
        Assert.True(fc.ReplacePages(Pdf("y.pdf", null, "first", "last"), pdf, new[] { 0, 3 }));
        Assert.Equal("first new two last", Words(fc, pdf));
        // Indexes need not be sorted: 2 and 1 remove "two" and "new".
        Assert.True(fc.DeletePages(pdf, new[] { 2, 1 }));
        Assert.Equal("first last", Words(fc, pdf));
        // With true, the extracted page also leaves the source, which keeps only "first".
        Assert.True(fc.ExtractPages(pdf, F("x2.pdf"), new[] { 1 }, true));
        Assert.Equal("last", Words(fc, F("x2.pdf")));
        Assert.Equal("first", Words(fc, pdf));

        string tif = Tiff("a.tif");
        Assert.True(fc.InsertPages(Tiff("b.tif"), tif, 3, true));
        Assert.Equal(new[] { 100, 110, 100, 110, 120 }, Widths(tif));
        Assert.True(fc.DeletePages(tif, new[] { 0 }));
        // Pages here count from 1: page 4 of widths 110, 100, 110, 120 is 120 wide.
        Assert.True(fc.SaveImageAs(tif, F("p.png"), 4));
        Assert.Equal(120, new AtalaImage(F("p.png")).Width);
    }

    [Fact]
    public void OpensAPasswordProtectedPdfWithTheConfiguredPassword()
    {
        var doc = PdfSharp.Pdf.IO.PdfReader.Open(Pdf("a.pdf", null, "one", "two"), PdfSharp.Pdf.IO.PdfDocumentOpenMode.Modify);
        doc.SecuritySettings.UserPassword = "pw";
        doc.Save(F("pw.pdf"));
        var fc = new FileClient { PdfPassword = "pw" };
        // Extracting to an image name writes numbered page files, and the password set on the
        // FileClient opens the protected source.
        Assert.True(fc.ExtractPages(F("pw.pdf"), F("x.png"), new[] { 1 }, false));
        Assert.True(File.Exists(F("x_0001.png")));
        Assert.Equal("two", Words(fc, fc.SplitFile(F("pw.pdf"), F("s.pdf"))[1]));
        // The protected file is the source here, and inserting at position 2 puts its pages after
        // "three".
        Assert.True(fc.InsertPages(F("pw.pdf"), Pdf("b.pdf", null, "three"), 2));
        Assert.Equal("three one two", Words(fc, F("b.pdf")));
    }

    [Fact]
    public void ConvertsTiffToPdfAndPdfToTiff()
    {
        var fc = new FileClient();
        // At 100 dpi the TIFF widths 100, 110 and 120 pixels become 72, 79.2 and 86.4 points, read
        // back as 72, 79 and 86.
        fc.SetPDFResolution(100, 100);
        Assert.True(fc.ConvertMultiPage(Tiff("a.tif"), F("a.pdf")));
        Assert.Equal(new[] { 72, 79, 86 }, PageWidths(F("a.pdf")));

        Assert.True(fc.ConvertMultiPage(Pdf("b.pdf", null, "one", "two", "three"), F("b.tif")));
        // The PDF widths 144, 216 and 288 points at 100 dpi give 200, 300 and 400 pixels.
        Assert.Equal(new[] { 200, 300, 400 }, Widths(F("b.tif")));
        Assert.Equal(PixelFormat.Pixel1bppIndexed, new AtalaImage(F("b.tif"), 2).PixelFormat);
        // At least one dark pixel shows the text was drawn and not just a blank page.
        using (Bitmap page = new AtalaImage(F("b.tif"), 0).ToBitmap())   // the text "one" is on the page
            Assert.True(Enumerable.Range(0, page.Width * page.Height).Any(i => page.GetPixel(i % page.Width, i / page.Width).GetBrightness() < 0.5));
        // A file that is not converted (no JPEG target; a PDF that does not open) is kept.
        File.WriteAllText(F("bad.pdf"), "not a pdf");
        // The JPEG target and the unopenable PDF both leave their source files in place.
        fc.ConvertFiles(new[] { Tiff("c.tif") }, "jpg");
        fc.ConvertFiles(new[] { F("bad.pdf") }, "tif");
        Assert.True(File.Exists(F("c.tif")) && File.Exists(F("bad.pdf")));
    }

    [Fact]
    public void RotatesInvertsAndResamplesPages()
    {
        var fc = new FileClient();
        string pdf = Pdf("a.pdf", null, "one", "two", "three"), tif = Tiff("a.tif");
        // FileFramePair frames count from 0, so only the 216×300 second page turns, to 300 wide.
        fc.ProcessPages(new RotateCommand(90), new[] { new FileFramePair(pdf, 1) }, 100, 100);
        Assert.Equal(new[] { 144, 300, 288 }, PageWidths(pdf));

        fc.ProcessPages(new InvertCommand(), Enumerable.Range(0, 3).Select(i => new FileFramePair(tif, i)).ToArray(), 100, 100);
        // Inverting makes the white corner black and the black square white.
        Assert.Equal(Color.Black.ToArgb(), new AtalaImage(tif, 2).ToBitmap().GetPixel(5, 5).ToArgb());
        Assert.Equal(Color.White.ToArgb(), new AtalaImage(tif, 2).ToBitmap().GetPixel(30, 30).ToArgb());

        // An empty size with 200 dpi resamples the 100-dpi frame to twice its width, 110 to 220
        // pixels.
        fc.ProcessPages(new ResampleCommand(Size.Empty), new[] { new FileFramePair(tif, 1) }, 200, 200);
        Assert.Equal(new[] { 100, 220, 120 }, Widths(tif));
        Assert.Null(fc.LastException);
    }

    [Fact]
    public void ProcessingMostPagesKeepsTheOthersInPlace()
    {
        var fc = new FileClient();
        string tif = Tiff("a.tif");
        Assert.True(fc.AppendFiles(Tiff("b.tif"), tif));
        // Frame 3 is left out, so the file must be rewritten with that page unchanged and in its
        // place.
        fc.ProcessPages(new InvertCommand(), new[] { 0, 1, 2, 4, 5 }.Select(i => new FileFramePair(tif, i)).ToArray(), 100, 100);
        Assert.Equal(new[] { 100, 110, 120, 100, 110, 120 }, Widths(tif));
        Assert.Equal(new[] { true, true, true, false, true, true },
            Enumerable.Range(0, 6).Select(i => new AtalaImage(tif, i).ToBitmap().GetPixel(5, 5).ToArgb() == Color.Black.ToArgb()));
        Assert.Null(fc.LastException);
    }

    [Fact]
    public void ThumbnailHelpersTakeNoSelectionAndDropRepeatedPages()
    {
        var view = new Atalasoft.Imaging.WinControls.ThumbnailView();
        // Three thumbnails with none selected, two of them with the same text.
        foreach (string text in new[] { "Page 1", "Page 1", "Page 2" }) view.Items.Add(F("a.tif"), 0, text);
        Assert.Empty(ThumbnailEdit.SelectedPagesToCollection(view));
        ThumbnailEdit.RemoveDuplicateThumbnails(view);
        Assert.Equal(new[] { "Page 1", "Page 2" }, view.Items.Select(t => t.Text));
    }

    [Fact]
    public void ReadsPageTextAndFindsAWordWhereItStands()
    {
        var fc = new FileClient();
        string pdf = Pdf("a.pdf", null, "alpha beta", "gamma secret delta");
        // Page texts are separated by a blank line, and the same text is written to the given
        // file.
        Assert.Equal("alpha beta\n\ngamma secret delta", fc.GetPDFText(pdf, F("a.txt")).Trim().Replace(Environment.NewLine, "\n"));
        Assert.Contains("secret", File.ReadAllText(F("a.txt")));

        // The search AnnoEditor runs to highlight or redact: each find with the box it covers on
        // the page image (72 dpi: a pixel is a point; the baseline is 50 points from the top).
        var found = new List<string>();
        var search = new PdfDocumentSearch(0);
        using (var afs = new AtalaFileStream(pdf, FileMode.Open, FileAccess.Read))
            Assert.Equal("SECRET", search.FindNext(afs, "SECRET", false, true, (p, page, i, len, s) =>
            {
                var box = AtaFunctions.GetPDFRect(p, p.GetBoxes(i, len)[0], new Dpi(72, 72, ResolutionUnit.DotsPerInch), 0);
                // The box must lie after "gamma " on the line whose baseline is 50 pixels down.
                found.Add(page + ":" + p.GetText(i, len) + ":" + (box.X > 60 && box.Right < 100 && box.Top > 38 && box.Bottom < 55));
            }));
        Assert.Equal(new[] { "1:secret:True" }, found);
    }

    [Fact]
    public void GetsAndSetsAPdfFormField()
    {
        var fc = new FileClient();
        string pdf = Pdf("form.pdf", "Ann", "Name:");
        Assert.Equal("Ann", fc.GetPDFFormField(pdf, "Name"));
        // An empty result comes back after the field is set.
        Assert.Equal("", fc.SetPDFFormField(pdf, new[] { "Name" }, new[] { "Bob" }));
        Assert.Equal("Bob", new FileClient().GetPDFFormField(pdf, "Name"));
        // "ALL" lists each field as name|value on its own line.
        Assert.Equal("Name|Bob" + Environment.NewLine, new FileClient().GetPDFFormField(pdf, "ALL"));
    }

    [Fact]
    public void FixesADamagedPdf()
    {
        var fc = new FileClient();
        string pdf = Pdf("a.pdf", null, "one", "two");
        // Cross-reference table and trailer cut off.
        string text = File.ReadAllText(pdf);
        // Cutting at the first "xref" drops the table, trailer and startxref, leaving only the
        // objects.
        File.WriteAllText(pdf, text.Substring(0, text.IndexOf("xref", StringComparison.Ordinal)));
        string problems = fc.FixPDF(pdf, F("fixed.pdf"));
        Assert.DoesNotContain("FAILED", problems);
        Assert.Equal(2, fc.GetPageCount(F("fixed.pdf")));
        Assert.Equal("one two", Words(fc, F("fixed.pdf")));
    }
}
