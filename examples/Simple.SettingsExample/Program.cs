using System;
using Simple.FileFunctions;
using Simple.Settings;

// Simple.Settings as the file client and the barcode reader use it: open a job file (.sic),
// show some of its settings with its folder keywords resolved, and save it again.
// Usage: Simple.SettingsExample <job.sic> [<save as .sic>]
class Program
{
    static int Main(string[] args)
    {
        if (args.Length == 0)
        {
            Console.WriteLine("Usage: Simple.SettingsExample <job.sic> [<save as .sic>]");
            return 1;
        }
        var settings = new UserSettings();
        try
        {
            settings.OpenConfigFile(System.IO.Path.GetFullPath(args[0]));
        }
        catch (Exception ex)
        {
            Console.WriteLine("Error: " + ex.Message);
            return 1;
        }
        Job job = settings.ConfigFile.Job;
        Console.WriteLine("Input=" + settings.WizType + " " + Folders.ReplaceDefaultSpecialFolders(job.Batch.Input, settings.ConfigFilePath));
        Console.WriteLine("Barcodes=" + job.Barcode.BarcodeType + " Confidence=" + job.Barcode.BarcodeConfidence);
        foreach (IndexField field in job.Index.FieldList)
            Console.WriteLine("Field " + field.Number + " " + field.Name + " (" + field.Type + ") zone " + field.ZoneX + "," + field.ZoneY + " "
                + field.ZoneW + "x" + field.ZoneH + " dictionary " + Folders.ReplaceDefaultSpecialFolders(field.DictFile, settings.ConfigFilePath));
        if (args.Length > 1)
        {
            settings.SaveConfigFile(System.IO.Path.GetFullPath(args[1]), false);
            Console.WriteLine("Saved " + settings.ConfigFilePath + " Input=" + job.Batch.Input);
        }
        return 0;
    }
}
