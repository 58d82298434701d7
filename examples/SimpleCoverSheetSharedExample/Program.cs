// Example caller of SimpleCoverSheetShared: parses this program's own command line as a
// coversheet program does, shows the OEM caption and encrypts the /param values.
using System;
using SimpleCoverSheetShared;
using SimpleCoverSheetShared.Log;

class Program
{
    static void Main()
    {
        COEMLocalizer.Initialize();
        CommandLine cmd = CommandLine.Instance;
        Console.WriteLine("Caption=" + COEMLocalizer.ApplicationCaption);
        Console.WriteLine("ConfigName=" + cmd.ConfigName);
        Console.WriteLine("Print=" + cmd.PrintCoversheet + " Hide=" + cmd.HideGUI + " PDF=" + cmd.PrintPDF);
        Console.WriteLine("PdfOutput=" + cmd.PdfOutput);
        Console.WriteLine("GroupBy=" + cmd.GroupBy);
        Console.WriteLine("Filters=" + string.Join(";", cmd.Filters));
        Console.WriteLine("Params=" + string.Join(";", cmd.Params));
        Console.WriteLine("UserFields=" + string.Join(";", cmd.GetUserFields));
        EncryptionUtility crypt = new EncryptionUtility();
        foreach (string p in cmd.Params)
            Console.WriteLine("Encrypted " + p + "=" + crypt.Encrypt(p));
        SCSLog.WriteInfo("Example run for " + cmd.ConfigName);
    }
}
