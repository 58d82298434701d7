/*
 * Runs the file client through its COM interface against sample files, each copied into its own
 * temporary folder, so outputs written beside an input cannot clash between tests. The tests cover
 * page counting, splitting, merging and deleting pages, PDF to TIFF splitting, barcode reading
 * under a loaded job, regular expression search and replace, and OCR into a PDF.
 */
using System;
using System.IO;
using Simple.FileEditor.Client;
using Xunit;

// FileClient as its COM callers use it, through iFileClient. data/three.pdf: three pages;
// data/barcodes.png: Code 39 "ABC123", Code 39 "INV42" with its check character, QR "QR-7";
// data/job.sic: barcode fields Id, Invoice and Form over them, check characters cut, a field
// taking only reads with a check character.
public class FileClientTests
{
    /// <summary>
    /// Sample files are looked up in a data folder next to the test binaries.
    /// </summary>
    static readonly string Data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data");

    // The job settings and the barcode reader read HKLM.
    static FileClientTests()
    {
        // A static constructor runs before the class is first used, so Mono's registry emulation
        // is pointed at a fresh temporary folder before anything reads it.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "fec-tests-" + Guid.NewGuid().ToString("N")));
    }

    /// <summary>
    /// Copies a sample into a new folder under a unique name and returns the copy's path, keeping
    /// the original file name.
    /// </summary>
    static string Copy(string name)
    {
        string dir = Path.Combine(Path.GetTempPath(), "fec-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        string file = Path.Combine(dir, name);
        File.Copy(Path.Combine(Data, name), file);
        return file;
    }

    [Fact]
    public void PagesAreCountedSplitMergedAndDeleted()
    {
        iFileClient fc = new FileClient();
        string pdf = Copy("three.pdf");
        Assert.Equal(3, fc.GetPageCount(pdf));

        // The second argument is a name pattern for the outputs; one path comes back for each
        // page.
        string[] pages = fc.SplitFile(pdf, Path.Combine(Path.GetDirectoryName(pdf), "page.pdf"));
        Assert.Equal(3, pages.Length);
        Assert.All(pages, p => Assert.Equal(1, fc.GetPageCount(p)));

        string merged = Path.Combine(Path.GetDirectoryName(pdf), "merged.pdf");
        // Merging returns true and removes the single-page inputs, which is checked on the first
        // of them.
        Assert.True(fc.MergeFile(ref pages, merged));
        Assert.Equal(3, fc.GetPageCount(merged));
        Assert.False(File.Exists(pages[0]));

        // Deleting page 2 of a three-page file leaves two pages.
        Assert.True(fc.DeletePage(merged, 2));
        Assert.Equal(2, fc.GetPageCount(merged));
    }

    [Fact]
    public void PdfIsSplitIntoOneTiffAPage()
    {
        iFileClient fc = new FileClient();
        string pdf = Copy("three.pdf");
        // Outputs are found by the prefix of the given name, giving three one-page TIFFs.
        Assert.True(fc.SplitPDFToTiff(pdf, Path.Combine(Path.GetDirectoryName(pdf), "page.tif")));
        string[] tiffs = Directory.GetFiles(Path.GetDirectoryName(pdf), "page*.tif");
        Assert.Equal(3, tiffs.Length);
        Assert.All(tiffs, t => Assert.Equal(1, fc.GetPageCount(t)));
    }

    [Fact]
    public void BarcodesAreReadWithTheLoadedJobSettings()
    {
        iFileClient fc = new FileClient();
        // LoadSettings returns an empty string on success and a non-empty message when the file is
        // missing.
        Assert.NotEqual("", fc.LoadSettings(Path.Combine(Data, "missing.sic")));
        Assert.Equal("", fc.LoadSettings(Path.Combine(Data, "job.sic")));

        // The types to search for are passed pipe-joined, and the values found come back
        // pipe-joined in the order the data comment lists them.
        string found = fc.ReadBarcodes(Path.Combine(Data, "barcodes.png"), "Code 39|QR Code");
        Assert.Equal("ABC123|INV42|QR-7", found);
        Assert.Equal(1, fc.GetMatchingField("INV42"));
        // GetMatchingField gives -1 when no field of the job takes the value.
        Assert.Equal(-1, fc.GetMatchingField("NONE"));
    }

    [Fact]
    public void TextIsMatchedAndReplacedByRegularExpression()
    {
        iFileClient fc = new FileClient();
        // By default the first match comes back; with true, the last one.
        Assert.Equal("INV-2041", fc.MatchRegEx(@"INV-\d+", "see INV-2041 and INV-77"));
        Assert.Equal("INV-77", fc.MatchRegEx(@"INV-\d+", "see INV-2041 and INV-77", true));
        // Replacement ignores case by default, so the lower-case pattern hits; with false the case
        // must match, and the text comes back unchanged.
        Assert.Equal("see # and #", fc.ReplaceRegEx(@"inv-\d+", "#", "see INV-2041 and INV-77"));
        Assert.Equal("see INV-2041 and INV-77", fc.ReplaceRegEx(@"inv-\d+", "#", "see INV-2041 and INV-77", false));
    }

    [Fact]
    public void ImageIsOcredIntoAPdf()
    {
        iFileClient fc = new FileClient();
        string png = Copy("barcodes.png"), pdf = Path.ChangeExtension(png, "pdf");
        // OCR of the one-image PNG writes a PDF with one page.
        fc.OCRImage(png, pdf);
        Assert.Equal(1, fc.GetPageCount(pdf));
    }
}
