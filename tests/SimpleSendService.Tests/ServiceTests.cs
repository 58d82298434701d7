/*
 * Each test writes a project XML with a schedule, file sets and transfers into its own temp
 * folder. It then either runs the project through CProjectRunner or queries CProjectTimer, and
 * checks the target folders and the run log. Run starts a runner with SpawnProject and polls
 * IsRunning until it stops, while Start returns at once so a test can act during the run. The
 * static constructor points the Mono registry at a throwaway folder before any test runs.
 */
using System;
using System.IO;
using System.Threading;
using SimpleSendService;
using Xunit;

// The run log and debug log are static, as in the service: runs in these tests go one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class ServiceTests
{
    static ServiceTests()
    {
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", NewDir("reg"));
    }

    internal static string NewDir(string name)
    {
        // A fresh random parent keeps each test's folders apart; name is only the leaf.
        string dir = Path.Combine(Path.GetTempPath(), "sss-" + Guid.NewGuid().ToString("N"), name);
        Directory.CreateDirectory(dir);
        return dir;
    }

    /// <summary>A project file due daily at start, with the given file sets and transfers.</summary>
    internal static string Project(string dir, string body, string schedule = "<Frequency>Daily</Frequency>", DateTime? start = null)
    {
        // Each call overwrites the same project.xml in dir, so a timer has to be built straight
        // after its own file is written.
        string file = Path.Combine(dir, "project.xml");
        // LogFile sends the run log to log/run.log under dir, where the tests read it.
        File.WriteAllText(file, string.Format("<Project><StartTime>{0:yyyy-MM-ddTHH:mm:ss}</StartTime>{1}<Options><LogFile>{2}</LogFile></Options>{3}</Project>",
            start ?? new DateTime(2026, 12, 14, 9, 0, 0), schedule, Path.Combine(dir, "log", "run.log"), body));
        return file;
    }

    internal static string FileSet(string name, string folder, string options, string mask = "*.txt")
    {
        return string.Format("<FileSet><Name>{0}</Name><Folder>{1}</Folder><Mask>{2}</Mask><Options>{3}</Options></FileSet>", name, folder, mask, options);
    }

    internal static CProjectRunner Start(string project)
    {
        CProjectRunner runner = new CProjectRunner(project);
        runner.SpawnProject();
        return runner;
    }

    internal static void Run(string project)
    {
        CProjectRunner runner = Start(project);
        while (runner.IsRunning)
        {
            Thread.Sleep(50);
        }
    }

    static string[] Names(string dir)
    {
        string[] names = Array.ConvertAll(Directory.GetFiles(dir), Path.GetFileName);
        // Ordinal sorting gives a fixed order to compare against, whatever the culture or the
        // directory listing order.
        Array.Sort(names, StringComparer.Ordinal);
        return names;
    }

    [Fact]
    public void DueDailyProjectSyncsThenMovesOrRemovesAndLogs()
    {
        string dir = NewDir("job1"), a = Path.Combine(dir, "a"), b = Path.Combine(dir, "b"), dest = Path.Combine(dir, "dest");
        Directory.CreateDirectory(a);
        Directory.CreateDirectory(b);
        File.WriteAllText(Path.Combine(a, "one.txt"), "1");
        File.WriteAllText(Path.Combine(b, "two.txt"), "2");
        // Set A is moved into dir/sent after its transfer and set B is deleted; both sync into
        // dest.
        string project = Project(dir,
            FileSet("A", a, "<MoveFiles>true</MoveFiles><MovePath>" + Path.Combine(dir, "sent") + "</MovePath>") +
            FileSet("B", b, "<RemoveFiles>true</RemoveFiles>") +
            "<FileSync Name=\"Copy\"><Item FileSet=\"A\" Destination=\"" + dest + "\"/><Item FileSet=\"B\" Destination=\"" + dest + "\"/></FileSync>");

        CProjectTimer timer = new CProjectTimer(project);
        // One day after the start, 30 seconds past the start time.
        DateTime due = new DateTime(2026, 12, 15, 9, 0, 30);
        Assert.True(timer.isRunDay(due) && timer.isRunTime(due));
        Run(project);

        Assert.Equal(new[] { "one.txt", "two.txt" }, Names(dest));
        Assert.Equal(new[] { "one.txt" }, Names(Path.Combine(dir, "sent")));
        Assert.Empty(Names(a));
        Assert.Empty(Names(b));
        string log = File.ReadAllText(Path.Combine(dir, "log", "run.log"));
        Assert.Contains("Transfer of " + Path.Combine(a, "one.txt") + " succeeded", log);
        Assert.Contains("Moved " + Path.Combine(a, "one.txt"), log);
        Assert.Contains("Deleted " + Path.Combine(b, "two.txt"), log);
    }

    [Fact]
    public void SyncLeavesUnchangedFilesAndTakesBackNewerOnes()
    {
        string dir = NewDir("sync"), src = Path.Combine(dir, "in"), dest = Path.Combine(dir, "dest");
        Directory.CreateDirectory(src);
        Directory.CreateDirectory(dest);
        File.WriteAllText(Path.Combine(src, "same.txt"), "s");
        File.WriteAllText(Path.Combine(src, "old.txt"), "old");
        File.WriteAllText(Path.Combine(dest, "old.txt"), "new");
        // old.txt is an hour older than the destination copy, so the sync takes the newer copy
        // back into the source.
        File.SetLastWriteTimeUtc(Path.Combine(src, "old.txt"), DateTime.UtcNow.AddHours(-1));
        string project = Project(dir, FileSet("In", src, "") + "<FileSync Name=\"Copy\"><Item FileSet=\"In\" Destination=\"" + dest + "\"/></FileSync>");
        Run(project);
        Run(project);

        Assert.Equal("new", File.ReadAllText(Path.Combine(src, "old.txt")));
        string log = File.ReadAllText(Path.Combine(dir, "log", "run.log"));
        Assert.Contains(Path.Combine(src, "old.txt") + " downloaded", log);
        Assert.Contains(Path.Combine(src, "same.txt") + " not uploaded", log);
    }

    [Fact]
    public void RunDayFollowsTheFrequency()
    {
        string dir = NewDir("days");
        DateTime start = new DateTime(2026, 12, 14, 9, 0, 0); // a Monday
        Func<string, CProjectTimer> timer = f => new CProjectTimer(Project(dir, "", "<Frequency>" + f + "</Frequency>", start));
        // Relative to that Monday: the Friday and Saturday of the same week, the Monday a week
        // later, and the same day of the next month.
        DateTime friday = new DateTime(2026, 12, 18), saturday = new DateTime(2026, 12, 19), monday = new DateTime(2026, 12, 21), jan14 = new DateTime(2027, 1, 14);

        Assert.True(timer("Daily").isRunDay(saturday));
        Assert.True(timer("Mon-Fri").isRunDay(friday));
        Assert.False(timer("Mon-Fri").isRunDay(saturday));
        Assert.True(timer("Weekly").isRunDay(monday));
        Assert.False(timer("Weekly").isRunDay(friday));
        Assert.True(timer("Monthly").isRunDay(jan14));
        Assert.False(timer("Monthly").isRunDay(monday));
        // Mon - Fri, with spaces, is not taken as the weekday frequency.
        Assert.False(timer("Mon - Fri").isRunDay(friday));
    }

    [Fact]
    public void RunTimeFollowsIntervalAndUnit()
    {
        string dir = NewDir("times");
        DateTime start = new DateTime(2026, 12, 14, 9, 0, 0);
        CProjectTimer once = new CProjectTimer(Project(dir, "", "<Interval>15</Interval><HoursMins>Mins</HoursMins><Frequency>Daily</Frequency>", start));
        CProjectTimer mins = new CProjectTimer(Project(dir, "", "<Interval>15</Interval><HoursMins>Mins</HoursMins><Frequency>Daily</Frequency><MoreThanDaily>true</MoreThanDaily>", start));
        CProjectTimer hours = new CProjectTimer(Project(dir, "", "<Interval>2</Interval><HoursMins>Hours</HoursMins><Frequency>Daily</Frequency><MoreThanDaily>true</MoreThanDaily>", start));
        DateTime day = new DateTime(2026, 12, 16);

        // Without MoreThanDaily only the start time counts, so 9:15 is no run time despite the
        // 15-minute interval.
        Assert.True(once.isRunTime(day.AddHours(9)));
        Assert.False(once.isRunTime(day.AddHours(9).AddMinutes(15)));
        // 9:45 is three 15-minute steps after the 9:00 start, while 9:20 falls between steps; with
        // 2 hours, 11:00 is one step and 10:00 is not.
        Assert.True(mins.isRunTime(day.AddHours(9).AddMinutes(45)));
        Assert.False(mins.isRunTime(day.AddHours(9).AddMinutes(20)));
        Assert.True(hours.isRunTime(day.AddHours(11)));
        Assert.False(hours.isRunTime(day.AddHours(10)));
    }

    [Fact]
    public void MovedFilesThatExistAtMovePathGetTheNextFreeNumber()
    {
        string dir = NewDir("rename"), src = Path.Combine(dir, "in"), sent = Path.Combine(dir, "sent");
        Directory.CreateDirectory(src);
        Directory.CreateDirectory(sent);
        File.WriteAllText(Path.Combine(src, "r.txt"), "new");
        File.WriteAllText(Path.Combine(sent, "r.txt"), "first");
        // r.txt and r-0000.txt are taken, so the moved file becomes r-0001.txt and the existing
        // r.txt stays as it was.
        File.WriteAllText(Path.Combine(sent, "r-0000.txt"), "second");
        Run(Project(dir, FileSet("In", src, "<MoveFiles>true</MoveFiles><MovePath>" + sent + "</MovePath>")));

        Assert.Equal("new", File.ReadAllText(Path.Combine(sent, "r-0001.txt")));
        Assert.Equal("first", File.ReadAllText(Path.Combine(sent, "r.txt")));
    }

    [Fact]
    public void FilesOfATransferThatThrowsAreNotRemoved()
    {
        string dir = NewDir("throws"), src = Path.Combine(dir, "in");
        Directory.CreateDirectory(src);
        File.WriteAllText(Path.Combine(src, "a.txt"), "a");
        // A host name with a space makes the FTP transfer throw before it sends anything.
        Run(Project(dir, FileSet("In", src, "<RemoveFiles>true</RemoveFiles>") +
            "<FtpTransfer Name=\"Up\" Host=\"no such host\"><Item FileSet=\"In\" Destination=\"up\"/></FtpTransfer>"));

        Assert.True(File.Exists(Path.Combine(src, "a.txt")));
    }

    [Fact]
    public void RunWaitsForAnothersLockThenTakesAndReleasesItsOwn()
    {
        // The index names a.txt and late.txt, which does not exist yet, and a lock file from
        // another process already sits in src.
        string dir = NewDir("lock"), src = Path.Combine(dir, "in"), dest = Path.Combine(dir, "dest"), lockFile = Path.Combine(src, "SimpleSend.stop");
        Directory.CreateDirectory(src);
        File.WriteAllText(Path.Combine(src, "a.txt"), "a");
        File.WriteAllText(Path.Combine(dir, "in.idx"), "a.txt\r\nlate.txt\r\n");
        File.WriteAllText(lockFile, "other");
        CProjectRunner runner = Start(Project(dir,
            FileSet("In", dir, "<LoadFilesFromIndex>true</LoadFilesFromIndex><Prefix>" + src + "</Prefix><UseStopFiles>true</UseStopFiles><WaitOnFiles>true</WaitOnFiles>", "*.idx") +
            "<FileSync Name=\"Copy\"><Item FileSet=\"In\" Destination=\"" + dest + "\"/></FileSync>"));

        // After a second the runner is still waiting on the other lock.
        Thread.Sleep(1000);
        Assert.True(runner.IsRunning);
        File.Delete(lockFile);
        // Waits up to 150 × 50 ms, 7.5 seconds, for the runner to write its own lock.
        for (int i = 0; i < 150 && !File.Exists(lockFile); i++)
        {
            Thread.Sleep(50);
        }
        Assert.Equal(" ", File.ReadAllText(lockFile));
        // Nothing has been copied yet because late.txt is still missing.
        Assert.False(Directory.Exists(dest));
        File.WriteAllText(Path.Combine(src, "late.txt"), "late");
        while (runner.IsRunning)
        {
            Thread.Sleep(50);
        }

        Assert.False(File.Exists(lockFile));
        // Once late.txt appears, the run sends every listed file plus the index itself and deletes
        // its lock.
        Assert.Equal(new[] { "a.txt", "in.idx", "late.txt" }, Names(dest));
    }

    [Fact]
    public void IndexedFileSetSendsTheFilesTheIndexNames()
    {
        string dir = NewDir("index"), images = Path.Combine(dir, "images"), dest = Path.Combine(dir, "dest");
        Directory.CreateDirectory(images);
        File.WriteAllText(Path.Combine(images, "p1.tif"), "1");
        File.WriteAllText(Path.Combine(images, "p2.tif"), "2");
        File.WriteAllText(Path.Combine(images, "other.tif"), "x");
        // The blank line is skipped, other.tif is not listed and so is not sent, and the index
        // file is sent too.
        File.WriteAllText(Path.Combine(dir, "batch.idx"), "p1.tif\r\n\r\np2.tif\r\n");
        Run(Project(dir, FileSet("Batch", dir, "<LoadFilesFromIndex>true</LoadFilesFromIndex><Prefix>" + images + "</Prefix>", "*.idx") +
            "<FileSync Name=\"Copy\"><Item FileSet=\"Batch\" Destination=\"" + dest + "\"/></FileSync>"));

        Assert.Equal(new[] { "batch.idx", "p1.tif", "p2.tif" }, Names(dest));
    }
}
