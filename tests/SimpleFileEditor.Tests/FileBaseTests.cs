/*
 * Drives FileBase's progress tracking, frame selection and file checks through an empty subclass.
 * StartProgress sets a total and a file list, updates advance the count per file or per page, and
 * EndProgress closes the run, with CancelCurrentOp changing what gets counted.
 */
using System.IO;
using Simple.FileEditor;
using Xunit;

public class FileBaseTests
{
    /// <summary>
    /// Adds nothing, so every call reaches FileBase's own members.
    /// </summary>
    class Editor : FileBase { }

    [Fact]
    public void FileProgressCountsPagesPerFileAndCancelDropsTheFileInProgress()
    {
        var ed = new Editor { PageCounts = new[] { 3, 5 } };
        Assert.True(ed.StartProgress(8, new[] { "/x/a.tif", "/x/b.pdf" }));
        // A second start is refused while a run is in progress.
        Assert.False(ed.StartProgress(8, new[] { "/x/c.tif" }));
        ed.UpdateFileProgress(0);
        ed.UpdateFileProgress(1);
        // Once file 0 is done, its 3 pages are counted while file 1, with 5 pages, is processed:
        // 3/8.
        Assert.Equal("Processing: b.pdf (5 pages) 3/8", ed.StatusMessage);
        ed.EndProgress();
        Assert.Equal(8, ed.CurrentProgress);
        Assert.True(ed.ProcessComplete);

        Assert.True(ed.StartProgress(8, new[] { "/x/a.tif", "/x/b.pdf" }));
        ed.UpdateFileProgress(0);
        ed.CancelCurrentOp = true;
        Assert.StartsWith("(Cancel Pending)", ed.StatusMessage);
        ed.EndProgress();
        // The cancelled run keeps nothing from the file in progress, so progress falls back to 0.
        Assert.Equal(0, ed.CurrentProgress);
    }

    [Fact]
    public void PageProgressCountsPagesAndReportsCancel()
    {
        var ed = new Editor();
        ed.StartProgress(2);
        ed.UpdatePageProgress(out bool cancel);
        Assert.False(cancel);
        ed.CancelCurrentOp = true;
        ed.UpdatePageProgress(out cancel);
        Assert.True(cancel);
        // Both page updates count, including the one that reports the cancel.
        Assert.Equal(2, ed.CurrentProgress);
    }

    [Fact]
    public void MatchingFramesMakeAPageSelection()
    {
        var ed = new Editor();
        // The predicate marks frames 0 and 2 of three.
        FileFramePair[] frames = ed.SelectMatchingFrames(f => new[] { true, false, true }, "/x/a.tif");
        var sel = new PageSelection(frames);
        Assert.Equal(new[] { 0, 2 }, sel.Pages);
        Assert.Equal("/x/a.tif", sel.SourceFile);
        // Frames from two different files give an empty source file.
        Assert.Equal("", new PageSelection(frames[0], new FileFramePair("/x/b.tif", 1)).SourceFile);
        Assert.Null(ed.SelectMatchingFrames(f => new bool[2], "/x/a.tif"));
    }

    [Fact]
    public void BaseFileOperationsCheckSourceAndTarget()
    {
        string dir = Path.Combine(Path.GetTempPath(), "fb-" + System.Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        string src = Path.Combine(dir, "a.pdf");
        File.WriteAllText(src, "%PDF");
        var ed = new Editor();
        Assert.True(ed.SaveTiffPage(src, Path.Combine(dir, "p.tif"), 1));
        Assert.False(ed.SaveTiffPage(src, Path.Combine(dir, "p.png"), 1));
        // Fails when the target folder does not exist.
        Assert.False(ed.SaveTiffPage(src, Path.Combine(dir, "none", "p.tif"), 1));
        Assert.False(ed.InsertPages(src, Path.Combine(dir, "p.png"), 1));
        Assert.False(ed.MergeFile(new[] { Path.Combine(dir, "missing.pdf") }, Path.Combine(dir, "m.pdf")));
        Assert.StartsWith("File not found", ed.LastException.Message);
        Assert.Equal("File not found", ed.SplitFile(Path.Combine(dir, "missing.pdf"), src)[0]);
    }
}
