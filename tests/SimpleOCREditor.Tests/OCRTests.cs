/*
 * Creates images in fresh temp folders, either blank bitmaps or one with printed words, and runs
 * OCRMatch and OCREditor over them. The resulting PDFs are read back with PdfSharp or PdfPig.
 * Template and dictionary searches run on plain strings and a dictionary file, with no image
 * involved.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using Atalasoft.Imaging;
using PdfSharp.Pdf.IO;
using Simple.OCREdit;
using Xunit;

public class OCRTests
{
    /// <summary>
    /// Each call gets its own folder, so repeated names never collide.
    /// </summary>
    static string Temp(string name)
    {
        string dir = Path.Combine(Path.GetTempPath(), "ocr-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        return Path.Combine(dir, name);
    }

    static string Image(string name)
    {
        string file = Temp(name);
        using (var bmp = new Bitmap(300, 150))
        {
            bmp.Save(file, ImageFormat.Png);
        }
        return file;
    }

    [Fact]
    public void OcrWritesASearchablePdfPageOrTextPerImage()
    {
        string img = Image("a.png"), pdf = Temp("a.pdf");
        new OCRMatch().OCRImage(img, pdf);
        var page = PdfReader.Open(pdf, PdfDocumentOpenMode.Import).Pages[0];
        // 225 points is 300 pixels at 96 per inch: 300 × 72 / 96.
        Assert.Equal(225, (int)Math.Round(page.Width.Point));

        var editor = new OCREditor();
        string second = Image("b.png");
        editor.OCRImages(new[] { img, second }, pdf);
        Assert.Equal(2, PdfReader.Open(pdf, PdfDocumentOpenMode.Import).PageCount);
        // Writes a .txt beside the image and, with the last argument true, removes the image.
        editor.OCRBatch(new[] { second }, "txt", true);
        Assert.True(File.Exists(Path.ChangeExtension(second, "txt")));
        Assert.False(File.Exists(second));
        Assert.Equal("Processing complete. 1 pages processed.", editor.StatusMessage);
    }

    [Fact]
    public void OcrReadsPrintedWordsIntoTextPdfAndTheWordAtAPoint()
    {
        string img = Temp("words.png"), txt = Path.ChangeExtension(img, "txt"), pdf = Path.ChangeExtension(img, "pdf");
        SizeF head, word;
        using (var bmp = new Bitmap(800, 200))
        using (var g = Graphics.FromImage(bmp))
        using (var font = new Font(FontFamily.GenericSansSerif, 48, GraphicsUnit.Pixel))
        {
            g.Clear(Color.White);
            g.DrawString("INVOICE 2041", font, Brushes.Black, 40, 60);
            // The trailing space makes this width the offset of the second word from the start of
            // the text.
            head = g.MeasureString("INVOICE ", font);
            word = g.MeasureString("2041", font);
            bmp.Save(img, ImageFormat.Png);
        }
        var editor = new OCREditor();
        editor.OCRImages(new[] { img }, txt);
        Assert.Equal("INVOICE 2041", File.ReadAllText(txt).Trim());
        new OCRMatch().OCRImage(img, pdf);
        using (var doc = UglyToad.PdfPig.PdfDocument.Open(pdf))
            Assert.Equal("INVOICE 2041", string.Join(" ", doc.GetPage(1).GetWords().Select(w => w.Text)));
        using (var image = new AtalaImage(img))
            Assert.Equal("2041", editor.GetWordAtPoint((int)(40 + head.Width + word.Width / 2), (int)(60 + word.Height / 2), image));
    }

    [Fact]
    public void OcrOfAMissingImageIsReported()
    {
        var ocr = new OCRMatch();
        Assert.ThrowsAny<Exception>(() => ocr.OCRImage(Temp("none.png"), Temp("x.pdf")));
        Assert.NotNull(ocr.LastException);
    }

    /// <summary>
    /// The cases show # as a digit, A as a letter of either case, ? as any character, a backslash
    /// making the next character literal, and named patterns between percent signs. With ---%SSN%
    /// the second number is returned, a leading ^^^ passes a regular expression, and no match gives
    /// an empty string.
    /// </summary>
    [Theory]
    [InlineData("Invoice ID1234 due", "ID####", "ID1234")]
    [InlineData("ref BA7 AA", "A\\A#", "BA7")]
    [InlineData("code x-9Z", "?-#X", "x-9Z")]
    [InlineData("PO 55*2", "##\\*#", "55*2")]
    [InlineData("path a\\b", "A/A", "a\\b")]
    [InlineData("SSN 123-45-6789 and 987-65-4321", "%SSN%", "123-45-6789")]
    [InlineData("SSN 123-45-6789 and 987-65-4321", "---%SSN%", "987-65-4321")]
    [InlineData("call (555) 123-4567", "%PHONEUS%", "(555) 123-4567")]
    [InlineData("total 1,234.56 due", "%MONEY%", "1,234.56")]
    [InlineData("Austin TX78701", "%USZIP%", "TX78701")]
    [InlineData("paid on 3/14/2021", "%DATE4%", "3/14/2021")]
    [InlineData("due March 3, 2021.", "%DATE%", "March 3, 2021")]
    [InlineData("order AB-1234", "^^^[A-Z]{2}-\\d+", "AB-1234")]
    [InlineData("no digits", "###", "")]
    [InlineData("page 42", "##", "42")]
    public void TemplatesFindTheirFirstMatch(string text, string template, string expected)
    {
        Assert.Equal(expected, new OCRMatch().SearchTemplate(text, template));
    }

    [Fact]
    public void StripFlagsCutTheLiteralsAroundTheWildcards()
    {
        var m = new OCRMatch();
        // With both flags true, the literal before and the literal after the digits are cut; with
        // only the first, the trailing -US stays.
        Assert.Equal("2041", m.SearchTemplate("see INV2041-US", "INV####-US", true, true));
        Assert.Equal("2041-US", m.SearchTemplate("see INV2041-US", "INV####-US", true, false));
        Assert.Equal("7", m.SearchTemplate("x *7", "\\*#", true, false));
        Assert.Equal("A-7", m.SearchTemplate("A-7", "^^^A-\\d", false, false, true));
    }

    [Fact]
    public void DictionaryTermsNegativesAndFieldLength()
    {
        string list = Temp("dict.txt");
        // Each line is one entry whose first term is the value returned. A leading ^ marks a term
        // that rules the entry out, and && joins parts that must all appear.
        File.WriteAllText(list, string.Join(Environment.NewLine, "Acme Corp|^acme labs|acme&&corp", "Globex|globex", "Initech"));
        var m = new OCRMatch();
        m.LoadDict(list);
        Assert.Equal(3, m.OCRDict.Length);
        // Both parts of the first entry's && term appear, in reverse order.
        Assert.Equal("Acme Corp", m.SearchDict("invoice corp of acme"));
        // The first entry's excluded term appears, so nothing is returned.
        Assert.Equal("", m.SearchDict("acme labs corp"));
        Assert.Equal("", m.SearchDict("acme only"));
        // 0.2 lets a word one letter off match the second entry; the default of 0 does not.
        Assert.Equal("Globex", m.SearchDict("from glebex", "|", 0.2));
        Assert.Equal("", m.SearchDict("from glebex"));
        Assert.Equal("Initech", m.SearchDict("Initech"));
        Assert.Equal("Globex", m.SearchDict("none|globex", "|", 0, "0", false, true));
        Assert.Equal("Globex", m.SearchDict("globexyz", "|", 0, "6"));
        Assert.Equal("", m.SearchDict("the globex", "|", 0, "0", true));
        Assert.Throws<FileNotFoundException>(() => m.LoadDict(Temp("none.txt")));
    }
}
