// Plays the COM host of Simple.FileEditor.Client, calling FileClient and SimpleViewer as a
// COM client does (ProgIds "FileEditorClient" and "FileEditorClient.SimpleViewer"):
//   pages FILE                       page count
//   split FILE DEST                  one file a page, DEST_0001.ext ...
//   merge DEST FILE...               the files joined into DEST (the sources stay)
//   delete FILE PAGE...              pages deleted (0-based)
//   pdftotiff PDF DEST               a TIFF a page, DEST_0001.tif ...
//   barcodes IMAGE TYPES [JOB.sic]   ReadBarcodes (with the job's settings when given)
//   match EXPR TEXT | replace FIND REPL TEXT
//   ocr IMAGE OUT                    OCR into OUT (.pdf or .txt)
//   view FILE... [/hide]             SimpleViewer in a window: pages, zoom, thumbnails, print
using System;
using System.Linq;
using System.Windows.Forms;
using Simple.FileEditor.Client;

static class Program
{
    [STAThread]
    static void Main(string[] args)
    {
        iFileClient fc = new FileClient();
        string[] rest = args.Skip(2).ToArray();
        switch (args[0])
        {
            case "pages": Console.WriteLine("Pages: " + fc.GetPageCount(args[1])); break;
            case "split": Print(fc.SplitFile(args[1], args[2])); break;
            case "merge": Console.WriteLine("Merged: " + fc.MergeFile(ref rest, args[1], false) + ", pages: " + fc.GetPageCount(args[1])); break;
            case "delete":
                Console.WriteLine("Deleted: " + fc.DeletePages(args[1], rest.Select(int.Parse).ToArray()) + ", pages: " + fc.GetPageCount(args[1]));
                break;
            case "pdftotiff": Console.WriteLine("Converted: " + fc.SplitPDFToTiff(args[1], args[2])); break;
            case "barcodes":
                if (args.Length > 3) Console.WriteLine("LoadSettings: " + fc.LoadSettings(System.IO.Path.GetFullPath(args[3])));
                string found = fc.ReadBarcodes(args[1], args[2]);
                Console.WriteLine("Barcodes: " + found);
                foreach (string v in found.Split('|').Where(v => v.Length > 0))
                    Console.WriteLine("Field of " + v + ": " + fc.GetMatchingField(v));
                break;
            case "match": Console.WriteLine("Match: " + fc.MatchRegEx(args[1], args[2])); break;
            case "replace": Console.WriteLine("Replaced: " + fc.ReplaceRegEx(args[1], args[2], args[3])); break;
            case "ocr": fc.OCRImage(args[1], args[2]); Console.WriteLine("OCR written: " + System.IO.File.Exists(args[2])); break;
            case "view": View(args.Skip(1).Where(a => a != "/hide").ToArray(), args.Contains("/hide")); break;
        }
    }

    static void Print(string[] files)
    {
        foreach (string f in files) Console.WriteLine(f);
    }

    /// <summary>Places the viewer on a form as a host does, then works it through each file.</summary>
    static void View(string[] files, bool hide)
    {
        var form = new Form { Text = "SimpleViewer", Width = 640, Height = 600 };
        var viewer = new SimpleViewer();
        iSimpleViewer v = viewer;
        form.Controls.Add(viewer);
        v.Left = 0; v.Top = 0; v.Width = 620; v.Height = 555;
        form.Shown += (s, e) =>
        {
            foreach (string f in files)
            {
                v.Image = f;
                var thumbs = viewer.Controls.OfType<Atalasoft.Imaging.WinControls.ThumbnailView>().First();
                Console.WriteLine("{0}: {1} pages, {2} thumbnails", f, v.PageCount, thumbs.Items.Count);
                for (int p = 2; p <= v.PageCount; p++)
                {
                    v.PageNumber = p;
                    Console.WriteLine("  page {0}, thumbnail {1} selected", v.PageNumber, thumbs.SelectedItems[0].FrameIndex + 1);
                }
                v.ZoomFit();
                Console.WriteLine("  fit zoom {0:0.###}", v.PageZoom);
                v.ZoomWidth();
                Console.WriteLine("  width zoom {0:0.###}", v.PageZoom);
                v.PageZoom = 0.5;
                Console.WriteLine("  zoom {0}", v.PageZoom);
                Application.DoEvents();
                v.PrintFile(false);
            }
            if (hide) form.Close();
        };
        Application.Run(form);
    }
}
