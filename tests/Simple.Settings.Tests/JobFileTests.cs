/*
 * Saves job settings to .sic files through UserSettings and opens them again in a fresh instance,
 * checking values from every section. It also checks that a missing or foreign file throws and
 * leaves the settings as they were, and that paths are stored with folder keywords and resolved
 * against the job file's folder. HKLM is emulated under a temporary root unique to each run.
 */
using System;
using System.IO;
using Simple.FileFunctions;
using Simple.Settings;
using Xunit;

public class JobFileTests
{
    static readonly string Root = Path.Combine(Path.GetTempPath(), "sset-" + Guid.NewGuid().ToString("N"));

    // The OEM name and the default folder keywords are read from HKLM.
    static JobFileTests()
    {
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
        Directory.CreateDirectory(Root);
    }

    static string NewFolder()
    {
        string dir = Path.Combine(Root, Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        return dir;
    }

    [Fact]
    public void SavedJobOpensWithTheSameSettings()
    {
        // Sets at least one value in each section, saves, then opens into a new UserSettings so
        // that only what was written to the file can come back.
        var settings = new UserSettings();
        Job job = settings.ConfigFile.Job;
        // ConfigType 2 comes back as WizardType.Both.
        job.ConfigType = 2;
        job.Batch.ScanInput = true;
        job.Log.TransformLog = "index.xsl";
        job.Log.BatchLogTable = "Batches";
        job.Database.DatabaseMode = 3;
        job.Database.DataSource = "DSN=Jobs";
        job.Database.DataTable = "Docs";
        job.Autofill.MatchTable = "Customers";
        job.Advanced.PdfX = 200;
        job.Advanced.SpaceTrimType = 16385;
        job.Barcode.BarcodeType = "Code 39|QR Code";
        job.Barcode.BarcodeChecksum = true;
        job.Barcode.BadBarcodes = "BAD";
        job.Barcode.BarcodeConfidence = 70;
        job.Ocr.OcrDictSeparator = ";";
        job.Ocr.OcrFieldLength = "12";
        // UsePattern is left at its default and reads back as False.
        var field = new IndexField { Number = 1, Name = "Invoice", Type = "BARCODE", UseDictionary = true, DictError = 0.25, ZoneX = 10, ZoneY = 20, ZoneW = 300, ZoneH = 40 };
        field.OcrReplaceText.Add(new ReplacePair("O", "0"));
        job.Index.FieldList.Add(field);
        string file = Path.Combine(NewFolder(), "job.sic");
        settings.SaveConfigFile(file, false);

        var opened = new UserSettings();
        opened.OpenConfigFile(file);
        job = opened.ConfigFile.Job;
        Assert.True(opened.IsConfigFileLoaded);
        Assert.Equal(file, opened.ConfigFilePath);
        Assert.Equal(WizardType.Both, opened.WizType);
        Assert.True(job.Batch.ScanInput);
        Assert.Equal("index.xsl|Batches", job.Log.TransformLog + "|" + job.Log.BatchLogTable);
        Assert.Equal("3|DSN=Jobs|Docs|Customers", job.Database.DatabaseMode + "|" + job.Database.DataSource + "|" + job.Database.DataTable + "|" + job.Autofill.MatchTable);
        Assert.Equal(200, job.Advanced.PdfX);
        Assert.Equal(16385, job.Advanced.SpaceTrimType);
        // BarcodeGetSelected returns the barcode types as the stored pipe list.
        Assert.Equal("Code 39|QR Code", opened.BarcodeGetSelected());
        Assert.True(job.Barcode.BarcodeChecksum);
        Assert.Equal("BAD|70", job.Barcode.BadBarcodes + "|" + job.Barcode.BarcodeConfidence);
        Assert.Equal(";|12", job.Ocr.OcrDictSeparator + "|" + job.Ocr.OcrFieldLength);
        field = Assert.Single(job.Index.FieldList);
        Assert.Equal("1 Invoice BARCODE True False 0.25 10 20 300 40", string.Join(" ", field.Number, field.Name, field.Type,
            field.UseDictionary, field.UsePattern, field.DictError, field.ZoneX, field.ZoneY, field.ZoneW, field.ZoneH));
        Assert.Equal("O=0", field.OcrReplaceText[0].Find + "=" + field.OcrReplaceText[0].Replace);
        Assert.Equal(new[] { "Invoice" }, opened.OcrFullTextFieldList);
    }

    [Fact]
    public void MissingOrForeignFileThrowsAndLeavesTheSettings()
    {
        string dir = NewFolder();
        string notAJob = Path.Combine(dir, "notes.sic");
        File.WriteAllText(notAJob, "<notes>hello</notes>");
        var settings = new UserSettings();
        settings.ConfigFile.Job.Batch.Input = "kept";

        // A missing file throws FileNotFoundException, and an XML file that is not a job throws
        // InvalidOperationException. Neither marks the settings loaded, and the value set earlier
        // is kept.
        Assert.Throws<FileNotFoundException>(() => settings.OpenConfigFile(Path.Combine(dir, "missing.sic")));
        Assert.Throws<InvalidOperationException>(() => settings.OpenConfigFile(notAJob));
        Assert.False(settings.IsConfigFileLoaded);
        Assert.Equal("kept", settings.ConfigFile.Job.Batch.Input);
    }

    [Fact]
    public void PathsAreStoredWithKeywordsAndResolvedAgainstTheJobFile()
    {
        string dir = NewFolder();
        var settings = new UserSettings();
        // Both paths lie in the job's own folder; the saved text shows the dictionary file stored
        // under the config-folder keyword.
        settings.ConfigFile.Job.Batch.Input = Path.Combine(dir, "in");
        settings.ConfigFile.Job.Index.FieldList.Add(new IndexField { DictFile = Path.Combine(dir, "dict.txt") });
        settings.SaveConfigFile(Path.Combine(dir, "job.sic"), false);
        Assert.Contains("%CONFIGFILEFOLDER%" + Path.DirectorySeparatorChar + "dict.txt", File.ReadAllText(Path.Combine(dir, "job.sic")));

        // The job moved to another folder finds its input there.
        string moved = NewFolder();
        // After opening the copy, Input still holds its keyword and resolves against the new job
        // path to the moved folder.
        File.Copy(Path.Combine(dir, "job.sic"), Path.Combine(moved, "job.sic"));
        var opened = new UserSettings();
        opened.OpenConfigFile(Path.Combine(moved, "job.sic"));
        Assert.Equal(Path.Combine(moved, "in"), Folders.ReplaceDefaultSpecialFolders(opened.ConfigFile.Job.Batch.Input, opened.ConfigFilePath));

        // Saved into a third folder, it keeps pointing at the input of the folder it came from.
        string other = Path.Combine(NewFolder(), "job.sic");
        // Saving to another folder resolves the keywords against the folder the job was opened
        // from. The settings in memory then hold full paths into that folder, for the input folder
        // and the dictionary file alike.
        opened.SaveConfigFile(other, false);
        Assert.Equal(Path.Combine(moved, "in"), opened.ConfigFile.Job.Batch.Input);
        Assert.Equal(Path.Combine(moved, "dict.txt"), opened.ConfigFile.Job.Index.FieldList[0].DictFile);
    }
}
