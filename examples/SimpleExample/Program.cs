// Reads the barcodes of an image as Simple's barcode callers do:
//   IMAGE "Code 39|QR Code" [count] [barx]   (barx: the BarcodeXpress engine)
using System;
using System.Linq;
using Simple.BarcodeEditor;

static class Program
{
    static void Main(string[] args)
    {
        var reader = new BarcodeFunctions(args[0]);
        reader.BarcodeTypes = args[1];
        reader.BarcodeCount = args.Length > 2 ? int.Parse(args[2]) : 1;
        reader.EnableBarX = args.Contains("barx");
        reader.RecognizeBarcodes();
        foreach (BarcodeStats b in reader.BarcodeResults)
            Console.WriteLine("{0} {1} {2} checksum={3} at {4},{5} ({6})", b.Sequence, b.BarcodeType, b.Value, b.CheckSumOK, b.x, b.y, b.Engine);
        Console.WriteLine("Result: " + reader.GetResultString());
        Console.WriteLine("First: " + new BarcodeFunctions().GetFirstBarcode(args[0]));
    }
}
