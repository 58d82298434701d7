// Reads the barcodes of an image as Simple's barcode callers do:
//   IMAGE "Code 39|QR Code" [count] [barx]   (BarcodeFunctions; barx: the BarcodeXpress engine)
//   IMAGE JOB.sic [value ...]                (BarcodeEditor with the job's barcode settings;
//                                             each value is matched to the job's barcode fields)
using System;
using System.IO;
using System.Linq;
using Simple.BarcodeEditor;
using Simple.Settings;

static class Program
{
    static void Main(string[] args)
    {
        // A second argument ending in .sic selects the job mode; any other value is read as the
        // barcode type list, such as "Code 39|QR Code".
        if (args[1].EndsWith(".sic"))
        {
            ReadForJob(args);
            return;
        }
        var reader = new BarcodeFunctions(args[0]);
        reader.BarcodeTypes = args[1];
        // The optional third argument sets how many barcodes to look for; with only two arguments
        // one barcode is asked for.
        reader.BarcodeCount = args.Length > 2 ? int.Parse(args[2]) : 1;
        // Contains checks every argument, so barx turns on the BarcodeXpress engine wherever it
        // stands.
        reader.EnableBarX = args.Contains("barx");
        reader.RecognizeBarcodes();
        // A null result list gets its own message and a return before the loop, so foreach never
        // walks a null list.
        if (reader.BarcodeResults == null) { Console.WriteLine("No barcodes read: image not found or no barcode type selected"); return; }
        foreach (BarcodeStats b in reader.BarcodeResults)
            Console.WriteLine("{0} {1} {2} checksum={3} at {4},{5} ({6})", b.Sequence, b.BarcodeType, b.Value, b.CheckSumOK, b.x, b.y, b.Engine);
        Console.WriteLine("Result: " + reader.GetResultString());
        // GetFirstBarcode runs on a new reader given only the path, without the types, count or
        // engine set above.
        Console.WriteLine("First: " + new BarcodeFunctions().GetFirstBarcode(args[0]));
    }

    static void ReadForJob(string[] args)
    {
        var settings = new UserSettings();
        // The job file is opened by its full path before the editor is built, because the editor
        // takes its barcode settings from it.
        settings.OpenConfigFile(Path.GetFullPath(args[1]));
        var editor = new Simple.BarcodeEdit.BarcodeEditor(args[0], settings);
        editor.RecognizeBarcodes();
        if (editor.BarcodeResults == null) { Console.WriteLine("No barcodes read: image not found or no barcode type selected"); return; }
        foreach (var b in editor.BarcodeResults)
            Console.WriteLine("{0} {1} {2} checksum={3} at {4},{5} {6}x{7}", b.Sequence, b.BarcodeType, b.Value, b.CheckSumOK, b.BoundsX, b.BoundsY, b.BoundsWidth, b.BoundsHeight);
        Console.WriteLine("Result: " + editor.GetResultString());
        // Values are looked up only after recognition has run; for example, IMAGE JOB.sic 12345
        // prints the field that 12345 matches.
        foreach (string value in args.Skip(2))
            Console.WriteLine("Field of " + value + ": " + editor.GetMatchingField(value));
        Console.WriteLine("First: " + new Simple.BarcodeEdit.BarcodeEditor().GetFirstBarcode(args[0]));
    }
}
