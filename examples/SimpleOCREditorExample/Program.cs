// Calls SimpleOCREditor as its callers do:
//   ocr IMAGE OUT            (OUT .pdf: searchable PDF, else text; through the OCR editor)
//   template TEXT TEMPLATE [strip-before] [strip-after] [regex]
//   dict LISTFILE TEXT [maxerrors] [fieldlength]
using System;
using System.Linq;
using Simple.OCREdit;

static class Program
{
    static void Main(string[] args)
    {
        var match = new OCRMatch();
        switch (args[0])
        {
            case "ocr":
                var editor = new OCREditor();
                editor.OCRImages(new[] { args[1] }, args[2]);
                Console.WriteLine(editor.LastException == null ? editor.StatusMessage : "Failed: " + editor.LastException.Message);
                break;
            case "template":
                Console.WriteLine("[" + match.SearchTemplate(args[1], args[2], args.Contains("strip-before"), args.Contains("strip-after"), args.Contains("regex")) + "]");
                break;
            case "dict":
                match.LoadDict(args[1]);
                Console.WriteLine("[" + match.SearchDict(args[2], "|", args.Length > 3 ? double.Parse(args[3]) : 0, args.Length > 4 ? args[4] : "0") + "]");
                break;
        }
    }
}
