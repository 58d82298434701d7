using System;
using System.IO;
using Simple.BarcodeEdit;
using Simple.Settings;
using Xunit;

// Simple.BarcodeEdit.BarcodeEditor with a job's barcode settings, on data/barcodes.png: Code 39
// "ABC123" (no check character, at 129,116), Code 39 "INV42Z" (Z its check character, at 129,264)
// and QR "QR-7" (at 604,424). The stand-in reader gives every read confidence 100.
public class BarcodeEditorTests
{
    static readonly string Image = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "barcodes.png");

    // UserSettings reads the OEM name from HKLM.
    static BarcodeEditorTests()
    {
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "simple-tests-" + Guid.NewGuid().ToString("N")));
    }

    static IndexField Field(int number, int x = 0, int y = 0, int w = 0, int h = 0, string type = "BARCODE")
    {
        return new IndexField { Number = number, Type = type, ZoneX = x, ZoneY = y, ZoneW = w, ZoneH = h };
    }

    static BarcodeEditor Read(string types, bool checksum, bool delete, string bad, int confidence, params IndexField[] fields)
    {
        var settings = new UserSettings();
        Barcode barcode = settings.ConfigFile.Job.Barcode;
        barcode.BarcodeType = types;
        barcode.BarcodeChecksum = checksum;
        barcode.BarcodeChecksumDelete = delete;
        barcode.BadBarcodes = bad;
        barcode.BarcodeConfidence = confidence;
        settings.ConfigFile.Job.Index.FieldList.AddRange(fields);
        var editor = new BarcodeEditor(Image, settings);
        editor.RecognizeBarcodes();
        return editor;
    }

    [Fact]
    public void ReadsAndMatchesAsTheJobSays()
    {
        var editor = Read("Code 39|QR Code", true, true, "Do nothing", 60,
            Field(1, 100, 90, 250, 60), Field(2, 100, 240, 250, 60), Field(3, 580, 400, 120, 120));
        Assert.Equal("ABC123|INV42|QR-7", editor.GetResultString());
        Assert.Equal(1, editor.GetMatchingField("INV42"));
        Assert.Equal(-1, editor.GetMatchingField("INV42"));
        var first = new BarcodeEditor();
        Assert.Equal("ABC123", first.GetFirstBarcode(Image));
        // A missing file after another one reads nothing, not the earlier image.
        Assert.Equal("", first.GetFirstBarcode(Image + ".missing"));
    }

    [Fact]
    public void ReadsOnlyTheJobsTypesAndNoMoreThanItHasFields()
    {
        Assert.Equal("QR-7", Read("QR Code", false, false, "Do nothing", 0, Field(1), Field(2)).GetResultString());
        Assert.Equal("ABC123", Read("Code 39|QR Code", false, false, "Do nothing", 0, Field(1)).GetResultString());
        Assert.Equal("", Read("Aztec|Unknown type", false, false, "Do nothing", 0, Field(1)).GetResultString());
    }

    [Theory]
    [InlineData(true, true, 60, "Do nothing", "ABC123|INV42|QR-7")]
    [InlineData(true, false, 60, "Do nothing", "ABC123|INV42Z|QR-7")]
    [InlineData(true, true, 101, "Do nothing", "|INV42|")]
    [InlineData(false, true, 101, "BAD", "BAD|BAD|BAD")]
    [InlineData(false, false, 101, "use BARCODE value", "ABC123|INV42Z|QR-7")]
    [InlineData(false, false, 100, "BAD", "ABC123|INV42Z|QR-7")]
    public void StripsCheckCharactersAndReplacesBadReads(bool checksum, bool delete, int confidence, string bad, string expected)
    {
        Assert.Equal(expected, Read("Code 39|QR Code", checksum, delete, bad, confidence, Field(1), Field(2), Field(3)).GetResultString());
    }

    [Fact]
    public void MatchesBarcodeFieldsByZoneAndChecksum()
    {
        // Checksum handling on: a zone takes only a read with a check character; a field with no
        // zone takes any read; OCR, template and dictionary fields take none.
        var editor = Read("Code 39|QR Code", true, false, "Do nothing", 0, Field(1, 100, 90, 250, 60),
            Field(2, type: "OCR"), new IndexField { Number = 3, Type = "BARCODE", Template = "###" },
            new IndexField { Number = 4, Type = "BARCODE", UseDictionary = true }, Field(5, 100, 240, 250, 60), Field(6));
        Assert.Equal(4, editor.GetMatchingField("INV42Z"));
        Assert.Equal(5, editor.GetMatchingField("ABC123"));
        Assert.Equal(-1, editor.GetMatchingField("NOPE"));

        // Checksum handling off: a zone takes any read inside it, edges included.
        editor = Read("Code 39", false, false, "Do nothing", 0, Field(1, 129, 116, 182, 0), Field(2));
        Assert.Equal(0, editor.GetMatchingField("ABC123"));
        Assert.Equal(1, editor.GetMatchingField("INV42Z"));
    }

    [Fact]
    public void WithoutJobSettingsValuesStayAsReadAndMatchNoField()
    {
        var editor = new BarcodeEditor(Image, null) { BarcodeTypes = "Code 39|QR Code", BarcodeCount = 3 };
        editor.RecognizeBarcodes();
        Assert.Equal("ABC123|INV42Z|QR-7", editor.GetResultString());
        Assert.Equal(-1, editor.GetMatchingField("ABC123"));
    }
}
