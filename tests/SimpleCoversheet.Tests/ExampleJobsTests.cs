/*
 * Builds a two-row SQLite table, points the example's data source name at it through a private
 * odbc.ini, then runs the example under mono with a fixed argument list and captures everything it
 * prints. xUnit builds the ExampleRun fixture once for the class and passes the same instance to
 * each test. Every assertion therefore reads the same captured output, the layout file the run
 * left in Dir, and the log beside the test binaries.
 */
using System;
using System.Data.Odbc;
using System.Diagnostics;
using System.IO;
using Xunit;

// Runs the example once, as a user would, on a SQLite database of its own reached through a
// data source name in its own odbc.ini (unixODBC's ODBCINI), and checks each job's output.
public class ExampleRun
{
    public readonly string Output;
    public readonly string Dir = Path.Combine(Path.GetTempPath(), "scs-" + Guid.NewGuid().ToString("N"));
    public readonly string LogFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "app.log");

    public ExampleRun()
    {
        Directory.CreateDirectory(Dir);
        string db = Path.Combine(Dir, "coversheet.db");
        // The test process names the SQLite3 driver directly, since ODBCINI is set only for the
        // child process.
        using (OdbcConnection conn = new OdbcConnection("Driver=SQLite3;Database=" + db))
        {
            conn.Open();
            foreach (string sql in new[] { "create table people(Id int, Name text, Dept text)",
                "insert into people values(7, 'Bob', 'Sales')", "insert into people values(8, 'Ann', 'Legal')" })
                new OdbcCommand(sql, conn).ExecuteNonQuery();
        }
        File.WriteAllText(Path.Combine(Dir, "odbc.ini"), "[coversheet]\nDriver=SQLite3\nDatabase=" + db + "\n");
        // Clearing the log before the run means the load error checked later comes from this run;
        // File.Delete does not throw when the file is absent.
        File.Delete(LogFile);

        string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SimpleCoversheetExample.exe");
        // layout.xml is resolved against WorkingDirectory, which is why the tests read it from
        // Dir. The ? in the filter is bound to Legal, so only the row with Id 8 matches.
        var psi = new ProcessStartInfo("mono", "\"" + exe + "\" coversheet people Name,Dept,Id A4 layout.xml /filter:Dept=? /param:Dept=Legal /hide")
        { UseShellExecute = false, RedirectStandardOutput = true, WorkingDirectory = Dir };
        psi.EnvironmentVariables["ODBCINI"] = Path.Combine(Dir, "odbc.ini");
        using (var p = Process.Start(psi))
        {
            // Standard output is read to the end before waiting, so a full pipe cannot stall the
            // child while the parent waits for it to exit.
            Output = p.StandardOutput.ReadToEnd();
            p.WaitForExit();
        }
    }
}

public class ExampleJobsTests : IClassFixture<ExampleRun>
{
    readonly ExampleRun run;

    public ExampleJobsTests(ExampleRun run)
    {
        this.run = run;
    }

    [Fact]
    public void LabelAndPictureArePlacedInMillimetresInchesAndPixels()
    {
        // The expected pixels follow 96 per inch: 20 mm is 20 / 25.4 × 96 ≈ 75.6, shown as 76, and
        // 1.5 in is 144; pixel units pass through unchanged.
        Assert.Contains("Title: Cover sheet at {X=20, Y=15} size {Width=60.1, Height=10.1} Millimeter = pixels {X=76,Y=57} {Width=227, Height=38}", run.Output);
        Assert.Contains("Logo:  at {X=1, Y=1.5} size {Width=1, Height=0.5} Inch = pixels {X=96,Y=144} {Width=96, Height=48}", run.Output);
        Assert.Contains("Field: Text at {X=80, Y=260} size {Width=200, Height=20} Pixel = pixels {X=80,Y=260} {Width=200, Height=20}", run.Output);
    }

    [Fact]
    public void BindingSourceLoadsTheFilteredRowIntoTheBoundLabel()
    {
        Assert.Contains("TestConnection(coversheet)=True", run.Output);
        Assert.Contains("Rows=1", run.Output);
        // This is the name from the Legal row, the only row the filter leaves.
        Assert.Contains("Field shows: Ann", run.Output);
    }

    [Fact]
    public void LayoutIsWrittenWithTheEncryptedPasswordAndReadBack()
    {
        string xml = File.ReadAllText(Path.Combine(run.Dir, "layout.xml"));
        Assert.Contains("<uid>coversheet</uid>", xml);
        // The layout must not hold the password as plain text, yet reading it back restores it.
        Assert.DoesNotContain("secret", xml);
        Assert.Contains("Read back: Connection1 DSN=coversheet Password=secret", run.Output);
        Assert.Contains("Read back: BindingSource1 people [Name,Dept,Id] on Connection1", run.Output);
        // Splitting on the title line and subtracting one counts its occurrences: two occurrences
        // give three pieces.
        Assert.Equal(2, run.Output.Split(new[] { "Title: Cover sheet at {X=20, Y=15} size {Width=60.1, Height=10.1} Millimeter" }, StringSplitOptions.None).Length - 1);
    }

    [Fact]
    public void PaperSizesAreListedAndOneIsChosen()
    {
        Assert.Contains("Paper: A0, 841 x 1189 mm", run.Output);
        Assert.Contains("Paper: Letter, 216 x 279 mm", run.Output);
        // 210 / 25.4 ≈ 8.27 and 297 / 25.4 ≈ 11.69, each rounded to one place.
        Assert.Contains("Chosen paper: A4, 210 x 297 mm = A4, 8.3 x 11.7 in", run.Output);
    }

    [Fact]
    public void WrongDataSourceNameFailsTheTestAndLogsTheLoadError()
    {
        Assert.Contains("TestConnection(no-such-dsn)=False", run.Output);
        Assert.Contains("Rows=none", run.Output);
        Assert.Contains("An error occurred while retrieving data from the connection.", File.ReadAllText(run.LogFile));
    }
}
