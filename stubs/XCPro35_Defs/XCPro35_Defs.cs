// Stand-in for the PDF-XChange Pro 3.5 SDK wrapper class XCPro35_Defs (a native Windows SDK that
// is not served): only the members that SimplePDFEdit calls, doing the work with PDFsharp.
// Handles are numbers for documents held in memory; calls return 0 and throw on failure.
// g_RegKey and g_DevCode hold no key: PXCp_Init neither checks nor needs them.
using System.Collections.Generic;
using System.IO;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;

public static class XCPro35_Defs
{
    public static string g_RegKey = string.Empty;
    public static string g_DevCode = string.Empty;

    public enum PXCp_CreationDisposition
    {
        PXCp_CreationDisposition_Overwrite = 0,
    }

    public struct PXCp_CopyPageRange
    {
        public int StartPage;
        public int EndPage;
        public int InsertBefore;
    }

    private static readonly Dictionary<int, PdfDocument> docs = new Dictionary<int, PdfDocument>();
    private static int lastHandle;

    private static PdfDocument Doc(int h)
    {
        lock (docs) return docs[h];
    }

    public static int PXCp_Init(out int h, string regKey, string devCode)
    {
        lock (docs)
        {
            h = ++lastHandle;
            docs[h] = new PdfDocument();
        }
        return 0;
    }

    public static int PXCp_ReadDocumentW(int h, string path, int flags)
    {
        var doc = PdfReader.Open(new MemoryStream(File.ReadAllBytes(path)), PdfDocumentOpenMode.Modify);
        lock (docs) docs[h] = doc;
        return 0;
    }

    public static int PXCp_GetPagesCount(int h, out int count)
    {
        count = Doc(h).PageCount;
        return 0;
    }

    public static int PXCp_PageGetRotate(int h, int page, out int angle)
    {
        angle = Doc(h).Pages[page].Rotate;
        return 0;
    }

    public static int PXCp_PageSetRotate(int h, int page, int angle)
    {
        Doc(h).Pages[page].Rotate = angle;
        return 0;
    }

    /// <summary>Copies each 0-based range of src into dst, before InsertBefore or at the end when it is -1.</summary>
    public static int PXCp_InsertPagesTo(int src, int dst, PXCp_CopyPageRange[] ranges, int count, int flags)
    {
        // PDFsharp imports pages only from a document opened for import.
        var ms = new MemoryStream();
        Doc(src).Save(ms, false);
        PdfDocument from = PdfReader.Open(ms, PdfDocumentOpenMode.Import), to = Doc(dst);
        for (int r = 0; r < count; r++)
            for (int p = ranges[r].StartPage; p <= ranges[r].EndPage; p++)
                if (ranges[r].InsertBefore < 0)
                    to.AddPage(from.Pages[p]);
                else
                    to.InsertPage(ranges[r].InsertBefore + p - ranges[r].StartPage, from.Pages[p]);
        return 0;
    }

    public static int PXCp_WriteDocumentW(int h, string path, PXCp_CreationDisposition disposition, int flags)
    {
        Doc(h).Save(path);
        return 0;
    }

    public static int PXCp_Delete(int h)
    {
        lock (docs) docs.Remove(h);
        return 0;
    }

    public static int GetFileSize(string path)
    {
        return (int)new FileInfo(path).Length;
    }
}
