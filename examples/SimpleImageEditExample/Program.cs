// Runs the page and file jobs of Simple.ImageEdit's FileClient as its callers (the COM file
// client) do, one command a run. Pages are counted from 0 unless said otherwise.
//   count FILE                      append SRC DEST (pages of SRC after DEST's; makes DEST)
//   split FILE DEST                 merge DEST SRC...
//   insert SRC DEST BEFORE (1-based)   replace SRC DEST PAGES   delete FILE PAGES
//   extract SRC DEST PAGES          convert SRC DEST (TIFF <-> PDF)   saveas SRC PAGE(1-based) DEST
//   rotate|invert|resample FILE PAGES [ANGLE|DPI]    text PDF [TXT]    find PDF WORD
//   field PDF NAME [VALUE]          fix PDF DEST
using System;
using System.IO;
using System.Linq;
using Atalasoft.Imaging;
using Atalasoft.Imaging.ImageProcessing;
using Atalasoft.Imaging.ImageProcessing.Channels;
using Atalasoft.Imaging.ImageProcessing.Transforms;
using Simple.FileEditor;
using Simple.ImageEdit;

static class Program
{
    static int[] Pages(string list) { return list.Split(',').Select(int.Parse).ToArray(); }

    static void Main(string[] a)
    {
        var fc = new FileClient();
        fc.SetPDFResolution(150, 150);
        object result;
        switch (a[0])
        {
            case "count": result = fc.GetPageCount(a[1]); break;
            case "append": result = fc.AppendFiles(a[1], a[2]); break;
            case "split": string[] parts = fc.SplitFile(a[1], a[2]); result = parts == null ? fc.LastException.Message : string.Join(" ", parts); break;
            case "merge": result = fc.MergeFile(a.Skip(2).ToArray(), a[1], false); break;
            case "insert": result = fc.InsertPages(a[1], a[2], int.Parse(a[3])); break;
            case "replace": result = fc.ReplacePages(a[1], a[2], Pages(a[3])); break;
            case "delete": result = fc.DeletePages(a[1], Pages(a[2])); break;
            case "extract": result = fc.ExtractPages(a[1], a[2], Pages(a[3]), false); break;
            case "convert": result = fc.ConvertMultiPage(a[1], a[2]); break;
            case "saveas": result = fc.SaveImageAs(a[1], a[3], int.Parse(a[2])); break;
            case "rotate": case "invert": case "resample":
                ImageCommand cmd = a[0] == "rotate" ? new RotateCommand(int.Parse(a[3])) : a[0] == "invert" ? (ImageCommand)new InvertCommand() : new ResampleCommand(System.Drawing.Size.Empty);
                int dpi = a[0] == "resample" ? int.Parse(a[3]) : 150;
                fc.ProcessPages(cmd, Pages(a[2]).Select(p => new FileFramePair(a[1], p)).ToArray(), dpi, dpi);
                result = fc.LastException == null ? "done" : fc.LastException.Message;
                break;
            case "text": result = fc.GetPDFText(a[1], a.Length > 2 ? Path.GetFullPath(a[2]) : ""); break;
            case "find":
                string found = "";
                using (var afs = new AtalaFileStream(a[1], FileMode.Open, FileAccess.Read))
                    new PdfDocumentSearch(0).FindNext(afs, a[2], false, true, (p, page, i, len, s) => found += "page " + page + " at " + i + ": " + p.GetText(i, len));
                result = found;
                break;
            case "field": result = a.Length > 3 ? fc.SetPDFFormField(a[1], new[] { a[2] }, new[] { a[3] }) : fc.GetPDFFormField(a[1], a[2]); break;
            case "fix": result = fc.FixPDF(a[1], a[2]); break;
            default: result = "unknown command"; break;
        }
        Console.WriteLine(result);
        // The file the command wrote, and its pages.
        int o = OutputArg(a[0]);
        if (o > 0) Console.WriteLine("{0}: {1} page(s)", a[o], fc.GetPageCount(a[o]));
    }

    static int OutputArg(string command)
    {
        switch (command)
        {
            case "merge": case "delete": case "rotate": case "invert": case "resample": return 1;
            case "append": case "insert": case "replace": case "extract": case "convert": case "fix": return 2;
            case "saveas": return 3;
            default: return 0;
        }
    }
}
