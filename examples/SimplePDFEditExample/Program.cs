// Rotates or extracts PDF pages as SimplePDFEdit's callers do, then prints each output page's
// rotation:
//   rotate IN OUT ANGLE [PAGE]     (PAGE 1-based, 0 = all pages)
//   rotate IN OUT ANGLE -i I,J,... (0-based page indices)
//   extract IN OUT "1-2,3"
using System;
using System.Linq;
using PdfSharp.Pdf.IO;
using Simple.PDFEdit;

static class Program
{
    static int Main(string[] args)
    {
        var editor = new PDFEditor();
        bool ok;
        if (args[0] == "extract")
            try { ok = editor.ExtractPages(args[1], args[2], args[3]); }
            catch (Exception) { ok = false; } // ExtractPages reports any failure by throwing
        else if (args.Length > 5 && args[4] == "-i")
            ok = editor.RotatePages(args[1], args[2], int.Parse(args[3]), 0, args[5].Split(',').Select(int.Parse).ToArray());
        else
            ok = editor.RotatePages(args[1], args[2], int.Parse(args[3]), args.Length > 4 ? int.Parse(args[4]) : 0);
        Console.WriteLine(ok ? "OK" : "Failed");
        if (!ok) return 1;
        var doc = PdfReader.Open(args[2], PdfDocumentOpenMode.Import);
        for (int i = 0; i < doc.PageCount; i++)
            Console.WriteLine("Page {0}: rotate {1}, {2}", i + 1, doc.Pages[i].Rotate, doc.Pages[i].Width.Point);
        return ok ? 0 : 1;
    }
}
