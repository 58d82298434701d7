/*
 * Covers the shared cover-sheet code: the example program's command-line parsing, run in its own
 * mono process, string encryption round trips, OEM strings read from the registry with resource
 * fallbacks, and error and warning logging.
 */
using System;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;
using SimpleCoverSheetShared;
using SimpleCoverSheetShared.Log;
using Xunit;

public class SharedTests
{
    static string RunExample(string args)
    {
        // The example program is expected beside the test assembly.
        string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SimpleCoverSheetSharedExample.exe");
        // Quoting the path keeps a folder name with spaces as one argument.
        var psi = new ProcessStartInfo("mono", "\"" + exe + "\" " + args)
        { UseShellExecute = false, RedirectStandardOutput = true, WorkingDirectory = Path.GetTempPath() };
        using (var p = Process.Start(psi))
        {
            // Reading all output before WaitForExit keeps the child from blocking on a full output
            // pipe.
            string output = p.StandardOutput.ReadToEnd();
            p.WaitForExit();
            return output;
        }
    }

    [Fact]
    public void CommandLineParsesEverySwitch()
    {
        // One call covers each switch form: bare flags, quoted /output@path, /filter:, /param:,
        // /groupby: and a numbered user field.
        string output = RunExample("layout1 /print /hide /pdf \"/output@C:\\out.pdf\" /filter:Name=Bob /param:Id=7 /groupby:Dept /3:Extra");
        Assert.Contains("ConfigName=layout1", output);
        Assert.Contains("Print=True Hide=True PDF=True", output);
        Assert.Contains("PdfOutput=C:\\out.pdf", output);
        Assert.Contains("GroupBy=Dept", output);
        Assert.Contains("Filters=Name=Bob", output);
        Assert.Contains("Params=Id=7", output);
        Assert.Contains("UserFields=Extra", output);

        // With only /output@nofile, every flag stays false and PdfOutput prints empty.
        string none = RunExample("/output@nofile");
        Assert.Contains("Print=False Hide=False PDF=False", none);
        Assert.Contains("PdfOutput=" + Environment.NewLine, none);
    }

    [Fact]
    public void EncryptionRoundTrips()
    {
        var crypt = new EncryptionUtility();
        // A non-ASCII character checks that the text encoding survives the round trip.
        string secret = crypt.Encrypt("pässword");
        Assert.NotEqual("pässword", secret);
        Assert.Equal("pässword", crypt.Decrypt(secret));
        // Another key and IV must give different ciphertext for the same text.
        var other = new EncryptionUtility(new byte[32], new byte[] { 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16 });
        Assert.NotEqual(secret, other.Encrypt("pässword"));
    }

    [Fact]
    public void OemStringsComeFromTheRegistryElseTheResources()
    {
        string dir = Path.Combine(Path.GetTempPath(), "scs-reg-" + Guid.NewGuid().ToString("N"));
        // Points Mono's registry at a new folder so no earlier values are seen.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", dir);
        Registry.LocalMachine.DeleteSubKeyTree(@"Software\JalnoNix\Registration", false);
        // With no registration key, the caption comes from the resources and OrderURL is empty.
        COEMLocalizer.Initialize();
        Assert.Equal("Simple Cover Sheet", COEMLocalizer.ApplicationCaption);
        Assert.Equal("", COEMLocalizer.OrderURL);

        using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"Software\JalnoNix\Registration"))
        {
            key.SetValue("OEMCoverSheetName", "Acme Sheets");
            key.SetValue("OEMURLOrder", "order");
            // OrderURL takes OEMURLOrderCS over OEMURLOrder.
            key.SetValue("OEMURLOrderCS", "order-cs");
            key.SetValue("OEMPhoneSupport", "555");
        }
        COEMLocalizer.Initialize();
        Assert.Equal("Acme Sheets", COEMLocalizer.ApplicationCaption);
        Assert.Equal("order-cs", COEMLocalizer.OrderURL);
        Assert.Equal("555", COEMLocalizer.PhoneSupport);
        // Removes the keys so later tests start with an empty registry.
        Registry.LocalMachine.DeleteSubKeyTree(@"Software\JalnoNix", false);
    }

    [Fact]
    public void LogWritesErrorsAndWarningsToTheLogFile()
    {
        string log = Path.Combine(Path.GetTempPath(), "scs-" + Guid.NewGuid().ToString("N") + ".log");
        // SCSLog is static, so this writer stays in place for any later log call.
        SCSLog.LogWriter = new LogFileWriter(log);
        SCSLog.WriteError("disk full");
        SCSLog.WriteWarning("low toner");
        SCSLog.WriteError(new InvalidOperationException("never thrown"));
        string[] lines = File.ReadAllLines(log);
        // Each line ends with the tab-separated level and message.
        Assert.EndsWith("\tError\tdisk full", lines[0]);
        Assert.EndsWith("\tWarning\tlow toner", lines[1]);
        Assert.Contains("never thrown", File.ReadAllText(log));
        File.Delete(log);
    }
}
