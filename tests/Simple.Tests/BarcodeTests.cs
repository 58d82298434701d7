/*
 * Reads the shared barcode image with BarcodeFunctions, first with the default engine and then
 * with EnableBarX. It checks the joined result text, each read's checksum flag, confidence and
 * position, and the one-shot GetFirstBarcode helper.
 */
using System;
using System.IO;
using System.Linq;
using Simple.BarcodeEditor;
using Xunit;

// data/barcodes.png: Code 39 "ABC123" (no check character) above Code 39 "INV42Z" (Z is its
// mod 43 check character), and a QR code "QR-7" lower right.
public class BarcodeTests
{
    static readonly string Image = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "barcodes.png");

    [Fact]
    public void ReadsTheChosenTypesInPageOrder()
    {
        // BarcodeCount 5 is more than the image holds, so all three reads come back.
        var reader = new BarcodeFunctions(Image) { BarcodeTypes = "Code 39|QR Code", BarcodeCount = 5 };
        reader.RecognizeBarcodes();
        Assert.Equal("ABC123|INV42Z|QR-7", reader.GetResultString());
        // Only INV42Z carries a valid check character.
        Assert.Equal(new[] { false, true }, reader.BarcodeResults.Take(2).Select(b => b.CheckSumOK));
        Assert.Equal(new[] { 0, 99 }, reader.BarcodeResults.Take(2).Select(b => b.Confidence));
        // The QR read is the one on the right side of the page.
        Assert.True(reader.BarcodeResults[2].x > 500);

        reader = new BarcodeFunctions(Image) { BarcodeTypes = "QR Code" };
        reader.RecognizeBarcodes();
        Assert.Equal("QR-7", reader.GetResultString());
        var first = new BarcodeFunctions();
        Assert.Equal("ABC123", first.GetFirstBarcode(Image));
        // A missing file read after a good one gives an empty string, not the earlier result.
        Assert.Equal("", first.GetFirstBarcode(Image + ".missing"));
    }

    [Fact]
    public void TheSecondEngineReadsEveryBarcodeOfItsTypes()
    {
        // EnableBarX switches to the second engine, which still reads only the Code 39 codes.
        var reader = new BarcodeFunctions(Image) { BarcodeTypes = "Code 39", EnableBarX = true };
        reader.RecognizeBarcodes();
        Assert.Equal("ABC123|INV42Z", reader.GetResultString());
        // Every read is tagged with the name of the engine that made it.
        Assert.All(reader.BarcodeResults, b => Assert.Equal("Accusoft", b.Engine));
    }
}
