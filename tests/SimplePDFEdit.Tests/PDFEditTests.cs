/*
 * Copies or edits a three-page sample PDF with PDFEditor and the older PDFTransforms, writing each
 * result into its own temp folder. Page rotations and widths are read back with PdfSharp, and the
 * distinct widths show which pages were kept and in what order.
 */
using System;
using System.IO;
using System.Linq;
using PdfSharp.Pdf.IO;
using Simple.PDFEdit;
using Xunit;

// data/three.pdf: three pages, 100, 200 and 300 points wide, none rotated.
public class PDFEditTests
{
    static readonly string Three = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "three.pdf");

    static string Temp(string name)
    {
        string dir = Path.Combine(Path.GetTempPath(), "pdfedit-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        return Path.Combine(dir, name);
    }

    static int[] Rotations(string file)
    {
        // Returns the Rotate value of each page, in page order.
        return PdfReader.Open(file, PdfDocumentOpenMode.Import).Pages.Cast<PdfSharp.Pdf.PdfPage>().Select(p => p.Rotate).ToArray();
    }

    [Fact]
    public void RotatesOnePageAllPagesOrAListOfPages()
    {
        var ed = new PDFEditor();
        string one = Temp("one.pdf"), all = Temp("all.pdf");
        // Page numbers here are 1-based, so 2 turns only the second page.
        Assert.True(ed.RotatePages(Three, one, 90, 2));
        Assert.Equal(new[] { 0, 90, 0 }, Rotations(one));
        // Page 0 turns every page.
        Assert.True(ed.RotatePages(Three, all, 270, 0));
        Assert.Equal(new[] { 270, 270, 270 }, Rotations(all));
        // In place, through a temp file; 270 + 180 wraps to 90; the list is 0-based.
        Assert.True(ed.RotatePages(all, all, 180, 1, new[] { 0, 2 }));
        Assert.Equal(new[] { 90, 270, 90 }, Rotations(all));
        Assert.False(ed.RotatePages(Temp("missing.pdf"), one, 90, 1));
    }

    [Fact]
    public void ExtractsARangeListIntoANewPdf()
    {
        string outFile = Temp("x.pdf");
        // Three pages come out in document order, 100, 200 and 300 wide, so neither the repeated 2
        // nor the order of the list carries over.
        Assert.True(new PDFEditor().ExtractPages(Three, outFile, "3,1-2,2"));
        var doc = PdfReader.Open(outFile, PdfDocumentOpenMode.Import);
        Assert.Equal(new[] { 100.0, 200.0, 300.0 }, doc.Pages.Cast<PdfSharp.Pdf.PdfPage>().Select(p => Math.Round(p.Width.Point)));
        Assert.True(new PDFEditor().ExtractPages(Three, outFile, "9-3,p3"));
        Assert.Equal(1, PdfReader.Open(outFile, PdfDocumentOpenMode.Import).PageCount);
        // A trailing separator adds no page.
        Assert.True(new PDFEditor().ExtractPages(Three, outFile, "2,"));
        Assert.Equal(1, PdfReader.Open(outFile, PdfDocumentOpenMode.Import).PageCount);
        // A missing source throws rather than returning false.
        Assert.Throws<Exception>(() => new PDFEditor().ExtractPages(Temp("missing.pdf"), outFile, "1"));
    }

    [Fact]
    public void OlderTransformsRotateOnePageInPlaceAndExtract()
    {
        string file = Temp("t.pdf"), outFile = Temp("x.pdf");
        File.Copy(Three, file);
        var t = new PDFTransforms();
        Assert.True(t.RotatePages(file, file, 90, 3));
        Assert.Equal(new[] { 0, 0, 90 }, Rotations(file));
        Assert.True(t.ExtractPages(file, outFile, "2-3"));
        // Extracted pages keep the rotation set earlier.
        Assert.Equal(new[] { 0, 90 }, Rotations(outFile));
        Assert.True(t.ExtractPages(file, outFile, "3,"));
        Assert.Equal(new[] { 90 }, Rotations(outFile));
    }
}
