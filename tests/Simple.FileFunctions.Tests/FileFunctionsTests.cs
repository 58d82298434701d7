/*
 * Tests file-name, folder-keyword, file-type, string and registry helpers, with HKLM emulated
 * under one temporary root made unique per run. Tests that write files take their own folder under
 * that root, so no test sees another's files. One test starts the example program under mono as a
 * child process, gives it a separate registry folder through its environment, and checks the lines
 * it prints.
 */
using System;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;
using Simple.FileFunctions;
using Xunit;

public class FileFunctionsTests
{
    static readonly string Root = Path.Combine(Path.GetTempPath(), "sff-" + Guid.NewGuid().ToString("N"));

    // Every test here may reach HKLM, so the registry folder is set before the first access.
    static FileFunctionsTests()
    {
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
        Directory.CreateDirectory(Root);
    }

    /// <summary>
    /// Returns a new, empty folder under the shared root.
    /// </summary>
    static string NewFolder()
    {
        string dir = Path.Combine(Root, Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        return dir;
    }

    [Fact]
    public void ExampleShowsTypeNamesAndKeywordRoundTrip()
    {
        string dir = NewFolder();
        string file = Path.Combine(dir, "scan.pdf");
        File.WriteAllText(file, "x");
        string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Simple.FileFunctionsExample.exe");
        // Both paths are quoted because temporary folders may contain spaces; standard output is
        // redirected so the printed lines can be checked.
        var psi = new ProcessStartInfo("mono", "\"" + exe + "\" \"" + file + "\" \"" + Path.Combine(dir, "job.sic") + "\"")
        { UseShellExecute = false, RedirectStandardOutput = true };
        // Only the child's environment gets this registry folder, so its settings stay apart from
        // those of this process.
        psi.EnvironmentVariables["MONO_REGISTRY_PATH"] = Path.Combine(Root, "example-registry");
        string output;
        // Output is read to the end before waiting, so a full output pipe cannot stall the child
        // while this process waits for it.
        using (var p = Process.Start(psi)) { output = p.StandardOutput.ReadToEnd(); p.WaitForExit(); }
        // A PDF counts as multi-page and not as an image. The unique name adds _0001 to the
        // existing scan.pdf, and because the file lies beside job.sic it is stored with the
        // config-folder keyword.
        Assert.Contains("MultiPage=True Image=False", output);
        Assert.Contains("Unique=" + Path.Combine(dir, "scan_0001.pdf"), output);
        Assert.Contains("Keyword=%CONFIGFILEFOLDER%" + Path.DirectorySeparatorChar + "scan.pdf", output);
        Assert.Contains("Path=" + file, output);
        Assert.Contains("OEM=JalnoNix", output);
    }

    [Fact]
    public void CombineTakesASecondPartWithALeadingSeparator()
    {
        // A leading separator on the second part does not drop the first part, and a trailing one
        // on the first part is not doubled. With an empty part, the other comes back as it is.
        Assert.Equal(@"C:\out\sub\a.tif", Folders.Combine(@"C:\out", @"\sub\a.tif"));
        Assert.Equal(@"C:\out\a.tif", Folders.Combine(@"C:\out\", "a.tif"));
        Assert.Equal(@"\sub\a.tif", Folders.Combine("", @"\sub\a.tif"));
        Assert.Equal(@"C:\out", Folders.Combine(@"C:\out", ""));
    }

    [Fact]
    public void FolderKeywordsRoundTripThroughTheDefaultFolders()
    {
        string input = NewFolder();
        string config = NewFolder();
        // The default input folder is stored with a trailing separator. A path under it is stored
        // as the keyword plus the rest, and replacing the keyword restores the full path.
        Reg32.SetDefaultFolder("Input", input + Path.DirectorySeparatorChar);
        string inside = Path.Combine(input, "batch", "a.tif");
        string stored = Folders.InsertKeywordsForDefaultFolders(inside, Path.Combine(config, "job.sic"));
        Assert.Equal("%DEFAULTINPUT%" + Path.DirectorySeparatorChar + Path.Combine("batch", "a.tif"), stored);
        Assert.Equal(inside, Folders.ReplaceDefaultSpecialFolders(stored, Path.Combine(config, "job.sic")));
        // The config file's own folder wins over a default folder that holds it.
        string job = Path.Combine(input, "jobs", "job.sic");
        Assert.Equal("%CONFIGFILEFOLDER%" + Path.DirectorySeparatorChar + "dict.txt",
            Folders.InsertKeywordsForDefaultFolders(Path.Combine(input, "jobs", "dict.txt"), job));
        // A folder whose name only starts like a default folder keeps its path.
        Assert.Equal(input + "Old", Folders.InsertKeywordsForDefaultFolders(input + "Old", ""));
        // An unknown keyword is left in the text.
        Assert.Equal(@"%UNKNOWN%\x", Folders.ReplaceDefaultSpecialFolders(@"%UNKNOWN%\x", ""));
    }

    [Fact]
    public void FileTypesComeFromTheExtensionAndTypeLists()
    {
        // The case of the extension picks the member: ".TIFF" gives TIFF and ".tif" gives Tiff,
        // while "jpe" maps to JPEG. A name without an extension is Unknown.
        Assert.Equal(FileTypes.DocFileTypes.TIFF, FileTypes.GetFileType(@"C:\in\A.TIFF"));
        Assert.Equal(FileTypes.DocFileTypes.Tiff, FileTypes.GetFileType("b.tif"));
        Assert.Equal(FileTypes.DocFileTypes.JPEG, FileTypes.GetFileType("c.jpe"));
        Assert.Equal(FileTypes.DocFileTypes.Unknown, FileTypes.GetFileType(@"C:\in\noext"));
        // IsPDF takes a bare extension, and IsMultiPage takes either a path or a file type.
        Assert.True("pdf".IsPDF());
        Assert.True(@"C:\a.pdf".IsMultiPage());
        Assert.False(FileTypes.DocFileTypes.PNG.IsMultiPage());
        // Any argument may hold a comma list, patterns such as "*.png" work, and matching ignores
        // case; "jpeg" is not taken as "jpg", so there is no prefix matching.
        Assert.True(@"x\photo.JPE".IsInType("pdf", "tif", "jpg,jpe"));
        Assert.True(FileTypes.IsInType("scan.png", "*.png;*.tif;*.pdf".Split(';')));
        Assert.False("scan.jpeg".IsInType("jpg,jpe,gif,png,bmp,tif,ico"));
        // SearchExclude is true when the file matches none of the patterns.
        Assert.True(FileTypes.SearchExclude("a.txt", "*.png;*.tif"));
        Assert.False(FileTypes.SearchExclude("a.tif", "*.png;*.tif"));
        // SetType swaps only the extension and keeps folder and name.
        Assert.Equal(@"C:\in\code.tif", FileTypes.SetType(@"C:\in\code.pdf", FileTypes.GetFileExtension(".tif")));
    }

    [Fact]
    public void TempAndUniqueNamesAreFreeNames()
    {
        // TempFileExt accepts a bare extension or a full path, whose extension it reuses. The name
        // it returns does not yet exist, its folder does, and a second call gives a different
        // name.
        string temp = "pdf".TempFileExt("Simple Software");
        Assert.EndsWith(".pdf", temp);
        Assert.False(File.Exists(temp));
        Assert.True(Directory.Exists(Files.GetFileFolder(temp)));
        Assert.EndsWith(".tif", @"C:\in\scan.tif".TempFileExt("Simple Software"));
        Assert.NotEqual(temp, "pdf".TempFileExt("Simple Software"));

        string dir = NewFolder();
        string file = Path.Combine(dir, "page.tif");
        // With these arguments a free name comes back unchanged, while the one-argument form
        // appends _0001 even to a free name.
        Assert.Equal(file, Files.UniqueFile(file, 4, "-", false));
        Assert.Equal(Path.Combine(dir, "page_0001.tif"), Files.UniqueFile(file));
        File.WriteAllText(file, "1");
        File.WriteAllText(Path.Combine(dir, "page-0001.tif"), "2");
        // The counter skips taken names: with page.tif and page-0001.tif present, the next name is
        // page-0002.tif.
        Assert.Equal(Path.Combine(dir, "page-0002.tif"), file.UniqueFile(4, "-", false));
    }

    [Fact]
    public void MoveKeepsOrReplacesTheTargetAsAsked()
    {
        string dir = NewFolder();
        string a = Path.Combine(dir, "a.txt"), b = Path.Combine(dir, "b.txt");
        File.WriteAllText(a, "new");
        File.WriteAllText(b, "old");
        // Without overwrite, a move onto an existing file throws IOException and leaves the target
        // as it was.
        Assert.Throws<IOException>(() => Files.Move(a, b, false, false));
        Assert.Equal("old", File.ReadAllText(b));
        // With overwrite, the target gets the source's content and the source is gone.
        Assert.True(Files.Move(a, path2: b, bOverWrite: true));
        Assert.Equal("new", File.ReadAllText(b));
        Assert.False(File.Exists(a));
        Assert.True(Files.Delete(b, true, false, 2000));
        Assert.False(File.Exists(b));
    }

    [Fact]
    public void FileNamesAndPathsOfWindowsForm()
    {
        // Drive and UNC paths count as full paths and relative ones do not, even on a platform
        // whose own separator differs.
        Assert.True(Files.IsFullPath(@"C:\in\a.tif"));
        Assert.True(Files.IsFullPath(@"\\server\share\a.tif"));
        Assert.False(Files.IsFullPath(@"sub\a.tif"));
        Assert.Equal("a.tif", Files.GetFileName(@"C:\in\a.tif"));
        Assert.Equal(@"C:\in", Files.GetFileFolder(@"C:\in\a.tif"));
        Assert.Equal("job one", Files.GetFileNameNoExt(@"C:\jobs\job one.sic"));
        // The job path is the quoted value after /c:, taken without its quotes.
        Assert.Equal(@"C:\jobs\job.sic", Files.GetJobPathFromCommandLine("\"C:\\Simple\\JalnoNix.exe\" /c:\"C:\\jobs\\job.sic\" /i:\"%1\""));
        // The drive colon is kept; the colon and question mark in the file name become "_".
        Assert.Equal(@"C:\in\A_B_.tif", Files.ReplaceInvalidFileChars(@"C:\in\A:B?.tif", "_"));
    }

    [Fact]
    public void MatchStringCountsEditsAndMatchRegExFindsText()
    {
        // The result counts edits: one substitution for INV0ICE, and an inserted O plus a dropped
        // E for INVICEE.
        Assert.Equal(0, Strings.MatchString("INVOICE", "INVOICE", 0.2));
        Assert.Equal(1, Strings.MatchString("INV0ICE", "INVOICE", 0.2));
        Assert.Equal(2, Strings.MatchString("INVICEE", "INVOICE", 0.5));
        // When the text is too far off, the result exceeds the allowed share of the length, here 7
        // × 0.2 = 1.4.
        Assert.True(Strings.MatchString("XXXXXXX", "INVOICE", 0.2) > 7 * 0.2);
        // MatchRegEx returns an empty string when nothing matches; with true it returns the last
        // match, "22", not "1".
        Assert.Equal("123-45-6789", Strings.MatchRegEx(@"\d{3}-\d{2}-\d{4}", "SSN 123-45-6789 ok"));
        Assert.Equal("", Strings.MatchRegEx(@"\d{3}-\d{2}-\d{4}", "none"));
        Assert.Equal("22", Strings.MatchRegEx(@"\d+", "a 1 b 22", true, ""));
    }

    [Fact]
    public void ReplaceAndCountCharInBothArgumentOrders()
    {
        // The three-argument form takes text, then find, then replacement, and replaces literally:
        // read as a pattern, C:\temp would hold \t, a tab, and would not match the path.
        Assert.Equal("###-##-####", Strings.Replace("%SSN%", "%SSN%", "###-##-####"));
        Assert.Equal(@"C:\in\a.tif", Strings.Replace(@"C:\temp\a.tif", @"C:\temp", @"C:\in"));
        // The four-argument form takes pattern, replacement, then text, and the flag decides case:
        // with true both "a" and "A" become "-", with false only "a".
        Assert.Equal("Inv_2024", Strings.Replace(@"\s+", "_", "Inv 2024", true));
        Assert.Equal("x--", Strings.Replace("a", "-", "xaA", true));
        Assert.Equal("x-A", Strings.Replace("a", "-", "xaA", false));
        // The one-character string may come first or second; "##\-??" holds two "?" and one
        // backslash.
        Assert.Equal(2, Strings.CountChar(@"##\-??", "?"));
        Assert.Equal(1, Strings.CountChar(@"##\-??", "\\"));
        Assert.Equal(1, Strings.CountChar("\\", @"##\-??"));
        // ord gives the character code, 65 for "A". CBool takes "True" and "1" as true, and "0"
        // and null as false.
        Assert.Equal(65, Strings.ord("A"));
        Assert.True(Strings.CBool("True") && Strings.CBool("1") && !Strings.CBool("0") && !Strings.CBool(null));
        // CInt returns its second argument when the text is not a number.
        Assert.Equal(7, Strings.CInt("7", 0));
        Assert.Equal(3, Strings.CInt("x", 3));
    }

    [Fact]
    public void OemNameFromTheRegistryElseTheCallersDefault()
    {
        // With false, DeleteSubKeyTree does not throw when the key is absent, so the test starts
        // without an OEM value.
        Registry.LocalMachine.DeleteSubKeyTree(@"SOFTWARE\JalnoNix\Registration", false);
        // With no value stored, GetOEMName returns the name it was given. A stored value wins, and
        // an empty value falls back again.
        Assert.Equal("SimpleView", Reg32.GetOEMName("SimpleView"));
        Reg32.SetLMSetting("JalnoNix", "Registration", "OEMIndexName", "Acme Index");
        Assert.Equal("Acme Index", Reg32.GetOEMName("JalnoNix"));
        Reg32.SetLMSetting("JalnoNix", "Registration", "OEMIndexName", "");
        Assert.Equal("JalnoNix", Reg32.GetOEMName("JalnoNix"));
        // GetLMSetting returns the given default for a value that does not exist.
        Assert.Equal("0", Reg32.GetLMSetting("JalnoNix", "Security", "NoSuchValue", "0"));
    }
}
