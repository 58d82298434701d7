/*
 * Each test writes a job folder holding two small images with matching text files, an index file,
 * the stylesheet below and a job XML. It then drives SimpleExport through New, JobFile and RunJob
 * and inspects the XML output, the copied files, the job file and the log. Output is read back
 * through Documents, which flattens each Document element to name=value strings. xUnit builds a
 * fresh instance per test, so each test gets its own dir, which Dispose removes, while the log
 * folder and the registry path are shared by the class.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Microsoft.Win32;
using Simple.Export;
using Xunit;

// Runs under MONO_IOMAP=all (README command): the library joins paths with backslashes.
public class ExportTests : IDisposable
{
    /// <summary>
    /// Turns myDataSet into a Documents root whose number attribute comes from Variables/Number.
    /// When Settings/AppendTo is non-empty, it first copies the Document elements already in that
    /// file under OutputFolder. Each Index row then becomes a Document whose n-th child is renamed
    /// to the n-th Fields/Name, so kept fields and Fields must line up by position.
    /// </summary>
    const string Xslt = @"<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'>
  <xsl:template match='/myDataSet'>
    <Documents number='{Variables/Number}'>
      <xsl:if test='string(Settings/AppendTo)'>
        <xsl:copy-of select='document(concat(Settings/OutputFolder, ""/"", Settings/AppendTo))/Documents/Document'/>
      </xsl:if>
      <xsl:for-each select='Index'>
        <Document><xsl:for-each select='*'><xsl:variable name='i' select='position()'/>
          <xsl:element name='{/myDataSet/Fields[$i]/Name}'><xsl:value-of select='.'/></xsl:element>
        </xsl:for-each></Document>
      </xsl:for-each>
    </Documents>
  </xsl:template>
</xsl:stylesheet>";

    /// <summary>
    /// Log files are searched for here; because the folder is shared between runs, tests pick their
    /// own log by its content.
    /// </summary>
    static readonly string LogFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Simple Software", "SimpleExport");
    readonly string dir = Path.Combine(Path.GetTempPath(), "se-" + Guid.NewGuid().ToString("N"));

    static ExportTests()
    {
        // This is set before any test touches Registry, so keys written by these tests land in a
        // throwaway folder.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "se-reg-" + Guid.NewGuid().ToString("N")));
    }

    // Writes images, index, XSLT and a job file into a new folder and reads the job, as a caller does.
    SimpleExport Job(string index, string settings = "", string fieldNames = "Name|SKIP|Page|IMAGEPATH", string delimiter = ",")
    {
        Directory.CreateDirectory(Path.Combine(dir, "in"));
        foreach (string image in new[] { "img1", "img2" })
        {
            File.WriteAllBytes(Path.Combine(dir, "in", image + ".tif"), new byte[] { 73, 73, 42, 0 });
            File.WriteAllText(Path.Combine(dir, "in", image + ".txt"), "ocr " + image);
        }
        File.WriteAllText(Path.Combine(dir, "in", "index.txt"), index);
        File.WriteAllText(Path.Combine(dir, "export.xslt"), Xslt);
        string jobFile = Path.Combine(dir, "job.xml");
        // Builds one job entry: an element named after the entry, holding Type and Value children.
        Func<string, string, string, string> element = (name, type, value) => "<" + name + "><Type>" + type + "</Type><Value>" + value + "</Value></" + name + ">";
        // Extra settings go after the three fixed ones and before MaxFiles, which keeps Number
        // first among the variables. %Number% in OutputFile makes the first output batch1.xml.
        File.WriteAllText(jobFile, "<Export>" + element("Number", "Variable", "1")
            + element("mSourceFilesCopy", "Settings", "True") + element("mSilentMode", "Settings", "True")
            + element("mEnableProcessingLog", "Settings", "True") + settings
            + element("MaxFiles", "Variable", "5")
            + element("IndexFile", "Fields", Path.Combine(dir, "in", "index.txt"))
            + element("ImageFolder", "Fields", Path.Combine(dir, "in"))
            + element("OutputFile", "Fields", Path.Combine(dir, "out", "batch%Number%.xml"))
            + element("XsltFile", "Fields", "%CONFIGFILEFOLDER%/export.xslt")
            + element("FiledNames", "Fields", fieldNames)
            + element("FiledTypes", "Fields", string.Join("|", fieldNames.Split('|').Select(n => n == "IMAGEPATH" ? n : "Text")))
            + element("Delimiter", "Fields", delimiter) + "</Export>");
        Directory.CreateDirectory(LogFolder);
        var export = new SimpleExport();
        export.New();
        export.JobFile = jobFile;
        // Setting JobFile is what parses the job; passing ErrorMessage as the assertion message
        // shows why a parse failed.
        Assert.True(export.IsJobFileParsed, export.ErrorMessage);
        return export;
    }

    public void Dispose()
    {
        if (Directory.Exists(dir)) Directory.Delete(dir, true);
    }

    string Out(string name) { return Path.Combine(dir, "out", name); }

    string[][] Documents(string name)
    {
        // A Document holding Name and Page children, for example, becomes the array Name=...,
        // Page=..., in document order.
        return XDocument.Load(Out(name)).Root.Elements("Document").Select(d => d.Elements().Select(e => e.Name + "=" + e.Value).ToArray()).ToArray();
    }

    [Fact]
    public void RunJobTransformsTheIndexCopiesImagesAndOcrTextAndLogs()
    {
        // Rows end in CRLF. The second field lines up with SKIP and is dropped from the output,
        // and the leading backslash makes the image path relative to ImageFolder.
        var export = Job("\"Ann\",\"x\",\"1\",\"\\img1.tif\"\r\n\"Bob\",\"y\",\"2\",\"\\img2.tif\"\r\n");
        export.RunJob();

        Assert.StartsWith("Job Completed", export.ErrorMessage);
        Assert.Equal(new[] { new[] { "Name=Ann", "Page=1", @"IMAGEPATH=\img1.tif" }, new[] { "Name=Bob", "Page=2", @"IMAGEPATH=\img2.tif" } }, Documents("batch1.xml"));
        Assert.Equal("ocr img1", File.ReadAllText(Out("img1.txt")));
        Assert.True(File.Exists(Out("img2.tif")) && File.Exists(Path.Combine(dir, "in", "img2.tif")));
        // Selects the log that mentions this test's folder, since other runs write into the same
        // folder.
        string log = Directory.GetFiles(LogFolder, "SE_Log_*.txt").Select(File.ReadAllText).First(l => l.Contains(dir));
        Assert.Contains("Copying Source File: " + Path.Combine(dir, "in", "img2.tif"), log);
    }

    [Fact]
    public void SeparateOutputWritesOneFilePerRowNamedAfterItsImageAndMovesTheImages()
    {
        // One image path lacks the leading backslash and one has it; both must resolve under
        // ImageFolder.
        var export = Job("\"Ann\",\"x\",\"1\",\"img1.tif\"\n\"Bob\",\"y\",\"2\",\"\\img2.tif\"\n");
        export.mSeparateOutput = true;
        export.mSourceFilesCopy = false;
        export.mSourceFilesMove = true;
        export.RunJob();

        Assert.Equal(new[] { new[] { "Name=Ann", "Page=1", "IMAGEPATH=img1.tif" } }, Documents("img1.xml"));
        Assert.Equal("Bob", Documents("img2.xml")[0][0].Substring(5));
        Assert.True(File.Exists(Out("img1.tif")) && !File.Exists(Path.Combine(dir, "in", "img1.tif")));
        Assert.True(File.Exists(Out("img1.txt")));
    }

    [Fact]
    public void AppendAddsToTheOutputUntilMaxFilesThenRollsOverToTheNextNumber()
    {
        string index = "\"Ann\",\"x\",\"1\",\"\\img1.tif\"\n\"Bob\",\"y\",\"2\",\"\\img2.tif\"\n";
        // The returned export goes unused, since only the job file it wrote matters; each loop
        // pass reads that file anew with a fresh SimpleExport.
        Job(index, "<mAppendAutomatically><Type>Settings</Type><Value>True</Value></mAppendAutomatically>");
        for (int run = 0; run < 3; run++)
        {
            var export = new SimpleExport { JobFile = Path.Combine(dir, "job.xml"), mBackupSourceFile = true };
            export.RunJob();
        }

        // Trace with two rows per run and MaxFiles 5: runs one and two fill batch1.xml to four
        // documents. A third run would reach six, so it starts batch2.xml and Number becomes 2.
        Assert.Equal(4, Documents("batch1.xml").Length);
        // The backup holds batch1.xml as it was before the second run appended to it.
        Assert.Equal(2, Documents("batch1.xml.bak").Length);
        Assert.Equal(2, Documents("batch2.xml").Length);
        Assert.Equal("2", XDocument.Load(Out("batch2.xml")).Root.Attribute("number").Value);
        var saved = new SimpleExport { JobFile = Path.Combine(dir, "job.xml") };
        // Row 0 is Number, the first variable in the job file, which the run saved back as 2.
        Assert.Equal("2", saved.TableVariables.Rows[0]["Value"]);
        Assert.True(saved.mAppendAutomatically);
    }

    [Fact]
    public void JobFileSaveThenReadGivesTheSameJob()
    {
        // MaxFiles, a variable after the settings, and a header row that the run skips
        var export = Job("\"Name\",\"Skip\",\"Page\",\"Image\"\n\"Ann\",\"x\",\"1\",\"\\img1.tif\"\n",
            "<mSkipHeaderRow><Type>Settings</Type><Value>True</Value></mSkipHeaderRow>");
        export.RunJob();
        // Only one document results, because the header row was skipped.
        Assert.Single(Documents("batch1.xml"));
        // These are changed after the run, so the saved copy must carry the in-memory values and
        // not only what the job file held.
        export.Delimiter = "Tab";
        export.mDuplicatesSaveBoth = true;
        Assert.True(export.JobFileSave(Path.Combine(dir, "copy.xml"), export.TemplateType));

        var copy = new SimpleExport { JobFile = Path.Combine(dir, "copy.xml") };
        Assert.Equal("Export", copy.TemplateType);
        // JobFile and ErrorMessage are left out because the two objects read different files and
        // only one has run; every other interface property must match.
        foreach (var p in typeof(iSimpleExport).GetProperties().Where(p => p.Name != "JobFile" && p.Name != "ErrorMessage"))
            Assert.True(Equals(p.GetValue(export), p.GetValue(copy)), p.Name);
        // MaxFiles, written after the settings, still reads back as a variable and keeps its place
        // in file order.
        Assert.Equal(new[] { "Number=1", "MaxFiles=5" }, copy.TableVariables.Rows.Cast<System.Data.DataRow>().Select(r => r["Name"] + "=" + r["Value"]));
    }

    [Fact]
    public void ReportBuildWritesTheReportWithHeaderAndImageLinks()
    {
        Directory.CreateDirectory(dir);
        string index = Path.Combine(dir, "index.txt"), xslt = Path.Combine(dir, "report.xslt");
        File.WriteAllText(index, "\"Name\"\t\"Image\"\n\"Ann\"\t\"\\img1.tif\"\n");
        File.WriteAllText(xslt, @"<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'>
  <xsl:template match='/JalnoNix'><table><xsl:for-each select='Index'><tr><xsl:for-each select='Field'>
    <td bold='{@bold}'><xsl:value-of select='Link'/>|<xsl:value-of select='text()|Text'/></td>
  </xsl:for-each></tr></xsl:for-each></table></xsl:template>
</xsl:stylesheet>");
        var report = new SimpleReport(index, Path.Combine(dir, "report.html"), "Tab") { XsltPath = xslt, ImagePath = "/images", ShortLink = true, StyleHeaderBold = true };
        report.ReportBuild();

        Assert.Equal("", report.ErrorMessage);
        // Each cell becomes its bold attribute, then Link, a bar and the text. The header Name
        // cell has no link and gives True|Name. The image cell joins ImagePath with the index path
        // for the link, and with ShortLink its text is only the file name.
        var cells = XDocument.Load(Path.Combine(dir, "report.html")).Descendants("td").Select(td => td.Attribute("bold").Value + td.Value).ToArray();
        Assert.Equal(new[] { "True|Name", "True|Image", "|Ann", "/images/img1.tif|img1.tif" }, cells);
    }

    [Fact]
    public void MissingImageIsSkippedAndReportedInErrorMessageAndLog()
    {
        // The first row names an image that Job never created.
        var export = Job("\"Ann\",\"x\",\"1\",\"\\missing.tif\"\n\"Bob\",\"y\",\"2\",\"\\img2.tif\"\n");
        export.RunJob();

        string missing = "Source File Is Missing: " + Path.Combine(dir, "in", "missing.tif");
        Assert.Contains(missing, export.ErrorMessage);
        Assert.Contains(Directory.GetFiles(LogFolder, "SE_Log_*.txt").Select(File.ReadAllText), l => l.Contains(missing));
        // Only the second row's document is written.
        Assert.Equal("Name=Bob", Documents("batch1.xml").Single()[0]);
    }

    /// <summary>
    /// A quoted field keeps its inner comma, unquoted fields split on each comma, and Tab names the
    /// tab character as the delimiter.
    /// </summary>
    [Theory]
    [InlineData("\"Smith, John\",\"x\",\"1\",\"\\img1.tif\"", ",", "Smith, John")]
    [InlineData("Ann,x,1,\\img1.tif", ",", "Ann")]
    [InlineData("\"Ann\"\t\"x\"\t\"1\"\t\"\\img1.tif\"", "Tab", "Ann")]
    public void IndexLinesSplitOnQuotedDelimitersElsePlainOnesAndDropSkipFields(string line, string delimiter, string name)
    {
        var export = Job(line + "\n", delimiter: delimiter);
        export.RunJob();

        Assert.Equal(new[] { "Name=" + name, "Page=1", @"IMAGEPATH=\img1.tif" }, Documents("batch1.xml").Single());
    }

    [Fact]
    public void TheImagePathColumnMayStandAnywhereAndHoldAPathInsideTheImageFolder()
    {
        // The image column comes first and holds an absolute path inside ImageFolder; the output
        // holds the path relative to that folder.
        var export = Job("\"" + Path.Combine(dir, "in", "img2.tif") + "\",\"Ann\"\n", fieldNames: "IMAGEPATH|Name");
        export.RunJob();

        Assert.Equal(new[] { "IMAGEPATH=/img2.tif", "Name=Ann" }, Documents("batch1.xml").Single());
        Assert.True(File.Exists(Out("img2.tif")));
        // Only the image the index names is copied.
        Assert.False(File.Exists(Out("img1.tif")));
    }

    [Fact]
    public void Base64ModeWritesTheImageBytesInPlaceOfItsPath()
    {
        var export = Job("\"Ann\",\"x\",\"1\",\"img1.tif\"\n");
        export.mSourceFilesToBase64 = true;
        export.mDuplicatesSaveBoth = true;
        export.RunJob();

        // Index 2 is the IMAGEPATH entry, after Name and Page.
        Assert.Equal("IMAGEPATH=SUkqAA==", Documents("batch1.xml").Single()[2]);
    }

    [Fact]
    public void PathKeywordsExpandFromTheJobFolderTheRegistryAndSpecialFolders()
    {
        var export = Job("\"Ann\",\"x\",\"1\",\"\\img1.tif\"\n");
        // This key goes into the temporary registry set in the static constructor, and
        // %DEFAULTOUTPUT% reads its Output value.
        using (var key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\JalnoNix\DefaultFolders"))
            key.SetValue("Output", "/data/out");

        Assert.Equal(dir + "/x.xslt", export.ReplacePath("%CONFIGFILEFOLDER%/x.xslt"));
        Assert.Equal("/data/out/a.xml", export.ReplacePath("%DEFAULTOUTPUT%/a.xml"));
        // Path.GetTempPath ends with a separator, so %USERTEMP%t joins without adding one.
        Assert.Equal(Path.GetTempPath() + "t", export.ReplacePath("%USERTEMP%t"));
        Assert.Equal("%UNKNOWN%", export.ReplacePath("%UNKNOWN%"));
    }
}
