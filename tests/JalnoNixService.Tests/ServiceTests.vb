Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Win32
Imports Xunit
Imports JalnoNixService

' The service's jobs run here through its own classes; JalnoNix.exe (stubs/JalnoNix) sits beside
' JalnoNixService.exe in this folder and appends each command line to JalnoNix.log.
Public Class ServiceTests

    ''' <summary>
    ''' Root of the service's registry settings. Each job gets a subkey named after it, and the Jobs
    ''' value list maps each job name to its file path.
    ''' </summary>
    Private Const ServiceKey As String = "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService"
    ''' <summary>
    ''' A new folder per test run holds the job files, the registry and the event log. The GUID
    ''' keeps repeated or parallel runs from sharing state.
    ''' </summary>
    Private Shared ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "jns-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The stub JalnoNix.exe writes this log beside itself in the test output folder. Every test
    ''' appends to the same file, so each test looks for its own GUID token.
    ''' </summary>
    Private Shared ReadOnly JalnoNixLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "JalnoNix.log")
    ''' <summary>
    ''' AddJob writes its dates in this culture, which matches the Culture value set under the
    ''' service key.
    ''' </summary>
    Private Shared ReadOnly US As New CultureInfo("en-US")

    ''' <summary>
    ''' Runs once, before any test in the class. That way the environment variables are in place
    ''' before the first registry or event-log access in this process.
    ''' </summary>
    Shared Sub New()
        ' Own registry (HKLM and HKCU) and event log, set before the first registry access.
        Directory.CreateDirectory(Dir)
        ' Points Mono's registry store into Dir, so the HKLM writes below never reach the
        ' machine's own store.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Dir, "registry"))
        Environment.SetEnvironmentVariable("HOME", Dir)
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(Dir, "eventlog"))
        ' Sets the culture the service key names to en-US, the same culture US uses to format
        ' AddJob's date strings.
        Registry.SetValue(ServiceKey, "Culture", "en-US")
        ' Makes sure the Jobs key exists before any test adds a job. Close releases the handle
        ' that CreateSubKey returns.
        Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\Jobs").Close()
    End Sub

    ''' <summary>
    ''' xUnit builds a new instance for every test, so strPathInstall is reset each time. This
    ''' matters because LauncherThatCannotStartIsLogged redirects it.
    ''' </summary>
    Public Sub New()
        ' The service's folder: here the entry assembly is the test host, not JalnoNixService.exe.
        ' (Not in Shared Sub New: the module's first use reads the registry.)
        strPathInstall = Path.GetDirectoryName(JalnoNixLog) & Path.DirectorySeparatorChar
    End Sub

    ' Registers a job as the service manager does and returns its file path.
    Private Shared Function AddJob(ByVal Name As String, ByVal Daily As String, ByVal Frequency As String, ByVal Units As String, ByVal Value As String, ByVal Start As DateTime, ByVal Args As String, Optional ByVal FileExists As Boolean = True) As String
        ' The job name is the file name without its extension, the same way JobDelete in the
        ' manager derives it.
        Dim JobPath As String = Path.Combine(Dir, Name & ".sic")
        ' When FileExists is False, the registry points at a file that is never created;
        ' MissingJobFileIsLoggedAndMailed depends on this.
        If FileExists Then File.WriteAllText(JobPath, "")
        Registry.SetValue(ServiceKey & "\Jobs", Name, JobPath)
        Dim Key As String = ServiceKey & "\" & Name
        Registry.SetValue(Key, "Path", JobPath)
        Registry.SetValue(Key, "Frequency", Frequency)
        Registry.SetValue(Key, "FrequencyDaily", Daily)
        Registry.SetValue(Key, "FrequencyUnits", Units)
        Registry.SetValue(Key, "FrequencyValue", Value)
        ' StartDate and StartTime both receive the same full en-US date-time string.
        Registry.SetValue(Key, "StartDate", Start.ToString(US))
        Registry.SetValue(Key, "StartTime", Start.ToString(US))
        Registry.SetValue(Key, "EnableAppLog", "False")
        ' The stall test reads this 60 as the number of minutes without a check-in before a kill.
        Registry.SetValue(Key, "RetriesBeforeKill", "60")
        ' Written as the integer 1 (Started), so a newly added job is allowed to run straight
        ' away.
        Registry.SetValue(Key, "RunState", 1)
        Registry.SetValue(Key, "CmdArguments", Args)
        Return JobPath
    End Function

    ''' <summary>
    ''' The per-job values JobEnabled, LastCheck, LastBatch and ResumeStep live under the HKCU tree
    ''' that VB's SaveSetting uses, with GetOEM() as the application name.
    ''' </summary>
    Private Shared Function UserKey(ByVal Job As String) As String
        Return "HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & GetOEM() & "\" & Job
    End Function

    ' Waits for a JalnoNix.exe run whose command line holds Text.
    Private Shared Function RunLogged(ByVal Text As String, Optional ByVal Seconds As Integer = 20) As Boolean
        ' Polls every 200 ms until Seconds run out, default 20. The whole log is read each time,
        ' so a match from any earlier run also counts; GUID tokens prevent false matches.
        Dim Until As DateTime = DateTime.Now.AddSeconds(Seconds)
        Do
            ' File.Exists guards the polls made before any run has created the log.
            If File.Exists(JalnoNixLog) AndAlso File.ReadAllText(JalnoNixLog).Contains(Text) Then Return True
            Thread.Sleep(200)
        Loop While DateTime.Now < Until
        Return False
    End Function

    ''' <summary>
    ''' Reads a non-public instance property by reflection, for example one of the job's timers. A
    ''' wrong name throws, which fails the test.
    ''' </summary>
    Private Shared Function Member(ByVal Job As ServiceJob, ByVal Name As String) As Object
        Return GetType(ServiceJob).GetProperty(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Job, Nothing)
    End Function

    Private Shared Sub Tick(ByVal Job As ServiceJob)
        ' Calls the private timer handler directly with Nothing for sender and args. This gives
        ' exactly one tick now instead of waiting for the timer interval.
        GetType(ServiceJob).GetMethod("JobTimer_Elapsed", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Job, New Object() {Nothing, Nothing})
    End Sub

    ''' <summary>
    ''' A job with the daily flag is expected to log "/v:" plus its name; a scheduled job logs "/h
    ''' /c:" plus its file path. The token follows after a space.
    ''' </summary>
    <Theory>
    <InlineData("True", "", "/v:")>
    <InlineData("False", "Daily", "/h /c:")>
    Public Sub JobRunsJalnoNixAndRecordsTheRun(ByVal Daily As String, ByVal Frequency As String, ByVal Switch As String)
        Dim Name As String = "Run" & Daily
        Dim Token As String = "-t" & Guid.NewGuid().ToString("N")
        ' The start is set three hours ahead, so no scheduled run fires during the test. Only the
        ' explicit StartServerProcess call launches the job.
        Dim JobPath As String = AddJob(Name, Daily, Frequency, "Minutes", "5", DateTime.Now.AddHours(3), Token)
        Dim Job As New ServiceJob(Name, 0)

        Assert.True(Job.StartServerProcess())

        ' For example, the expected log line is "/v:RunTrue -t<guid>" for the daily case and "/h
        ' /c:<Dir>/RunFalse.sic -t<guid>" for the scheduled case.
        Assert.True(RunLogged(Switch & If(Daily = "True", Name, JobPath) & " " & Token))
        ' Gives the job a short time to write JobRun and JobPID after the launch appears in the
        ' log.
        Thread.Sleep(500)
        ' JobRun has to parse as a date less than one minute old.
        Assert.True(DateTime.Now.Subtract(DateTime.Parse(Registry.GetValue(ServiceKey & "\" & Name, "JobRun", ""))).TotalMinutes < 1)
        Assert.True(CInt(Registry.GetValue(ServiceKey & "\" & Name, "JobPID", "0")) > 0)
    End Sub

    ' A launcher that can't be started is logged, not lost on the worker thread.
    <Fact>
    Public Sub LauncherThatCannotStartIsLogged()
        AddJob("NoLauncher", "False", "Daily", "Minutes", "5", DateTime.Now.AddHours(3), "")
        Dim Job As New ServiceJob("NoLauncher", 0)
        ' Set after the job is built, this points the install folder at a path that does not
        ' exist, so no JalnoNix.exe can be started.
        strPathInstall = Path.Combine(Dir, "none") & Path.DirectorySeparatorChar
        Dim EventLog As String = Path.Combine(Dir, "eventlog")

        Job.StartServerProcess()

        Dim Until As DateTime = DateTime.Now.AddSeconds(20)
        ' Waits up to 20 s for any event-log file under Dir to contain the failure text. The
        ' Assert inside the loop fails the test once the time is up.
        Do Until Directory.Exists(EventLog) AndAlso Directory.GetFiles(EventLog, "*.log", SearchOption.AllDirectories).Any(Function(f) File.ReadAllText(f).Contains("Failed To Start Job"))
            Assert.True(DateTime.Now < Until)
            Thread.Sleep(200)
        Loop
    End Sub

    ' Time until the first scheduled run: the next time StartTime comes round on a day the
    ' frequency allows; a minutes/hours job repeats every FrequencyValue units.
    <Theory>
    <InlineData("Hourly")>
    <InlineData("Daily")>
    <InlineData("Mon - Fri")>
    <InlineData("Weekly")>
    <InlineData("Monthly")>
    <InlineData("Minutes")>
    <InlineData("Hours")>
    Public Sub ScheduleGivesTheIntervalUntilTheNextRun(ByVal Frequency As String)
        ' Now is captured once, so the expected next run and the timer's interval are measured
        ' from the same base.
        Dim Now As DateTime = DateTime.Now
        ' Starting one hour in the past means today's start time has already gone by, so the next
        ' run falls in a later slot.
        Dim Start As DateTime = Now.AddHours(-1)
        ' Moves a Monthly start to the first day of the month, so the loop below searches for the
        ' next 1st.
        If Frequency = "Monthly" Then Start = New DateTime(Start.Year, Start.Month, 1, Start.Hour, Start.Minute, Start.Second)
        ' Minutes and Hours are interval jobs: the daily flag is True, Frequency is empty, and
        ' FrequencyUnits names the unit, with a value of 3.
        Dim Interval As Boolean = (Frequency = "Minutes" OrElse Frequency = "Hours")
        Dim Name As String = "Schedule" & Frequency.Replace(" ", "")
        AddJob(Name, Interval.ToString, If(Interval, "", Frequency), Frequency, "3", Start, "")
        Dim Job As New ServiceJob(Name, 0)

        If Interval Then
            ' Three minutes is 180000 ms and three hours is 10800000 ms; this is the interval
            ' JobTimer should carry.
            Assert.Equal(If(Frequency = "Minutes", 3 * 60000.0, 3 * 3600000.0), CType(Member(Job, "JobTimer"), Timers.Timer).Interval)
            Return
        End If
        Dim NextRun As DateTime = Now.Date.Add(Start.TimeOfDay)
        ' Example: with Now at 10:20:15.4 and a start of 09:20:15, the candidate 10:20:15.0 is not
        ' after Now, so the next run becomes 11:20:15.
        If Frequency = "Hourly" AndAlso NextRun <= Now Then
            ' Once today's start time has passed: the next hour at its minutes and seconds.
            NextRun = New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Start.Minute, Start.Second)
            If NextRun <= Now Then NextRun = NextRun.AddHours(1)
        End If
        ' Steps forward one whole day at a time until the candidate is in the future and on an
        ' allowed day. Mon - Fri skips weekends, Weekly needs the start's weekday, and Monthly
        ' needs day 1. Example: a Daily job starting at 09:00, checked at 10:00, runs at 09:00
        ' tomorrow.
        Do While NextRun <= Now OrElse _
            (Frequency = "Mon - Fri" AndAlso (NextRun.DayOfWeek = DayOfWeek.Saturday OrElse NextRun.DayOfWeek = DayOfWeek.Sunday)) OrElse _
            (Frequency = "Weekly" AndAlso NextRun.DayOfWeek <> Start.DayOfWeek) OrElse _
            (Frequency = "Monthly" AndAlso NextRun.Day <> 1)
            NextRun = NextRun.AddDays(1)
        Loop
        Dim Countdown As Double = CType(Member(Job, "JobStartCountdownTimer"), Timers.Timer).Interval
        ' The 5-second margin covers the time between this Now and the moment the job read its own
        ' clock.
        Assert.InRange(Countdown, NextRun.Subtract(Now).TotalMilliseconds - 5000, NextRun.Subtract(Now).TotalMilliseconds + 5000)
    End Sub

    ' A job whose JalnoNix.exe still runs but has not checked in for longer than RetriesBeforeKill
    ' minutes is killed and started again; one that checked in within the last minute is left alone.
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub StalledJobIsKilledAndRestarted(ByVal Stalled As Boolean)
        Dim Name As String = "Stall" & Stalled.ToString
        Dim Token As String = "-t" & Guid.NewGuid().ToString("N")
        ' The daily flag with a start of now lets StartServerProcess launch the job at once, which
        ' gives the first logged line.
        AddJob(Name, "True", "", "Minutes", "5", DateTime.Now, Token)
        Dim Job As New ServiceJob(Name, 0)
        Job.StartServerProcess()
        Assert.True(RunLogged(Token))
        Thread.Sleep(500)
        ' A JalnoNix process that keeps running.
        Dim Hung As String = Path.Combine(Dir, "JalnoNix")
        ' A copy of /bin/sleep named JalnoNix acts as a launcher process that never ends. It is
        ' copied once for each Dir.
        If Not File.Exists(Hung) Then File.Copy("/bin/sleep", Hung)
        Dim Running As Process = Process.Start(Hung, "120")
        ' Points the job at the sleeping process instead of the stub run, which has already
        ' exited.
        Job.ProcessID = Running.Id
        ' A check-in from a day ago exceeds 60 minutes, while one from 20 seconds ago does not.
        Registry.SetValue(UserKey(Name), "LastCheck", If(Stalled, DateTime.Now.AddDays(-1), DateTime.Now.AddSeconds(-20)).ToString())

        Tick(Job)

        ' The stalled process should be killed within 5 s; the other one keeps sleeping.
        Assert.Equal(Stalled, Running.WaitForExit(5000))
        Thread.Sleep(3000)
        ' After the restart the token shows up twice in the log; if the job was left alone, it
        ' shows up only once.
        Assert.Equal(If(Stalled, 2, 1), File.ReadAllLines(JalnoNixLog).Count(Function(l) l.Contains(Token)))
        ' Cleans up the sleeper in the case where the job was not killed.
        If Not Running.HasExited Then Running.Kill()
    End Sub

    <Fact>
    Public Sub MissingJobFileIsLoggedAndMailed()
        ' Port 0 lets the system pick a free port, which is read back and stored as the Port
        ' setting.
        Dim Smtp As New TcpListener(IPAddress.Loopback, 0)
        Smtp.Start()
        Dim Mail As String = Nothing
        ' Mail is assigned on the server thread. Join makes sure one message has fully arrived
        ' before Mail is read.
        Dim Server As New Thread(Sub() Mail = ReceiveMail(Smtp))
        Server.IsBackground = True
        Server.Start()
        Dim Email As String = ServiceKey & "\Email"
        Registry.SetValue(Email, "Enabled", "True")
        Registry.SetValue(Email, "Server", "127.0.0.1")
        Registry.SetValue(Email, "Port", CType(Smtp.LocalEndpoint, IPEndPoint).Port.ToString)
        Registry.SetValue(Email, "From", "service@localhost")
        Registry.SetValue(Email, "To", "admin@localhost")
        Registry.SetValue(Email, "Subject", "JalnoNix Service")
        Dim Missing As String = AddJob("Missing", "True", "", "Minutes", "5", DateTime.Now, "", False)
        ' As in OnStart: the jobs load their settings (and the e-mail switch) before the checks.
        AddJob("Present", "True", "", "Minutes", "5", DateTime.Now, "")
        Dim Job As New ServiceJob("Present", 0)

        ' Runs the check synchronously on this thread; the missing file of the first job should
        ' trigger both a mail and a log entry.
        JobCheck("JalnoNixService")

        Assert.True(Server.Join(20000))
        ' Mail switched off in the manager while the service runs: the next entry is not mailed.
        Registry.SetValue(Email, "Enabled", "False")
        ' Runs on a background thread so a hang cannot hold up the test beyond Join's 20 s.
        Dim Check As New Thread(Sub() JobCheck("JalnoNixService"))
        Check.IsBackground = True
        Check.Start()
        Assert.True(Check.Join(20000))
        ' The server thread has already returned after one message. A pending connection here
        ' would mean a second mail was attempted.
        Assert.False(Smtp.Pending())
        Smtp.Stop()
        Assert.Contains("Job File Is Missing (JobCheck)", Mail)
        Assert.Contains("Job/File: " & Missing, Mail)
        Assert.Contains(Directory.GetFiles(Path.Combine(Dir, "eventlog"), "*.log", SearchOption.AllDirectories), _
            Function(f) File.ReadAllText(f).Contains("Job File Is Missing (JobCheck)") AndAlso File.ReadAllText(f).Contains(Missing))
    End Sub

    ' A minimal SMTP server: takes one message and returns its text.
    Private Shared Function ReceiveMail(ByVal Listener As TcpListener) As String
        Using Client As TcpClient = Listener.AcceptTcpClient(), Stream As NetworkStream = Client.GetStream()
            Dim Reader As New StreamReader(Stream)
            ' SMTP replies need CRLF line ends, and AutoFlush sends each reply immediately.
            Dim Writer As New StreamWriter(Stream) With {.AutoFlush = True, .NewLine = vbCrLf}
            Dim Data As New Text.StringBuilder
            ' The client waits for the 220 greeting before it sends any command.
            Writer.WriteLine("220 localhost")
            Do
                Dim Line As String = Reader.ReadLine()
                If Line Is Nothing Then Exit Do
                ' After the 354 reply, every line up to a lone "." is message text; the
                ' terminating dot is not kept.
                If Line.StartsWith("DATA", StringComparison.OrdinalIgnoreCase) Then
                    Writer.WriteLine("354 go on")
                    Line = Reader.ReadLine()
                    Do While Line IsNot Nothing AndAlso Line <> "."
                        Data.AppendLine(Line)
                        Line = Reader.ReadLine()
                    Loop
                    Writer.WriteLine("250 queued")
                ElseIf Line.StartsWith("QUIT", StringComparison.OrdinalIgnoreCase) Then
                    Writer.WriteLine("221 bye")
                    Exit Do
                Else
                    ' Any other command, such as HELO, MAIL FROM or RCPT TO, gets a plain 250.
                    Writer.WriteLine("250 ok")
                End If
            Loop
            Return Data.ToString
        End Using
    End Function

    <Fact>
    Public Sub WebJobRunsWhatTheWebServiceHandsOut()
        ' Binds port 0 to find a free port, then releases it so the HttpListener can take it.
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Dim Port As Integer = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
        Dim Url As String = "http://127.0.0.1:" & Port & "/"
        Dim Listener As HttpListener = WebJobService.WebJobService.Start(Url)
        Dim JobFile As String = Path.Combine(Dir, "WebJob.sic")
        File.WriteAllText(JobFile, "")
        Dim Token As String = "/t" & Guid.NewGuid().ToString("N")
        Using Client As New WebClient
            ' Entries are queued oldest first: first the job file, then a bare command line. Each
            ' GetJob call takes one entry.
            Client.UploadString(Url & "queue", JobFile)
            Client.UploadString(Url & "queue", Token)
        End Using
        Registry.SetValue(ServiceKey, "WebService", Url)
        ' Stored as a DWord, in the same unit the manager's seconds box writes.
        Registry.SetValue(ServiceKey, "PollingInterval", 5, RegistryValueKind.DWord)

        ' Only constructing the object is needed; the test expects it to start polling on its own.
        Dim WebJob As New ServiceWebJob

        ' The job file is expected to run as "/c:" plus its path, and the second entry is passed
        ' through as is. 30 s leaves room for several polls.
        Assert.True(RunLogged("/c:" & JobFile, 30))
        Assert.True(RunLogged(Token, 30))
        Listener.Stop()
    End Sub

    ' RunState 0 (paused) and 2 (restart) start nothing and tell JalnoNix.exe to stop; back at 1
    ' the job runs, a restarted one with its settings read again.
    <Fact>
    Public Sub RunStateIsHonoured()
        Dim Name As String = "State"
        Dim Token As String = "-t" & Guid.NewGuid().ToString("N")
        AddJob(Name, "True", "", "Minutes", "5", DateTime.Now, "-old")
        Dim Job As New ServiceJob(Name, 0)
        Dim Key As String = ServiceKey & "\" & Name

        ' RunState 0 should switch JobEnabled to "False" under the user key.
        Registry.SetValue(Key, "RunState", 0)
        Tick(Job)
        Assert.Equal("False", Registry.GetValue(UserKey(Name), "JobEnabled", ""))
        Registry.SetValue(Key, "RunState", 2)
        Tick(Job)
        ' The arguments are changed while the job is held. Returning to RunState 1 must pick up
        ' the new token.
        Registry.SetValue(Key, "CmdArguments", Token)
        Registry.SetValue(Key, "RunState", 1)
        Tick(Job)

        Assert.True(RunLogged("/v:" & Name & " " & Token))
        ' No run was made with the first arguments, not while paused and not after the restart.
        Assert.False(File.ReadAllText(JalnoNixLog).Contains("/v:" & Name & " -old"))
        Assert.Equal("True", Registry.GetValue(UserKey(Name), "JobEnabled", ""))
    End Sub

    <Fact>
    Public Sub BatchInfoIsCopiedToTheJobKey()
        AddJob("Batch", "True", "", "Minutes", "5", DateTime.Now, "")
        Dim Job As New ServiceJob("Batch", 0)
        Registry.SetValue(UserKey("Batch"), "LastBatch", "Batch 42")
        Registry.SetValue(UserKey("Batch"), "ResumeStep", "3")

        ' No tick is forced here; the test allows the job 7 s to copy the values on its own.
        Thread.Sleep(7000)

        ' The batch values written under HKCU must appear under the job's HKLM key.
        Assert.Equal("Batch 42", Registry.GetValue(ServiceKey & "\Batch", "LastBatch", ""))
        Assert.Equal("3", Registry.GetValue(ServiceKey & "\Batch", "ResumeStep", ""))
    End Sub

    <Fact>
    Public Sub StopDisablesTheJob()
        AddJob("Stop", "True", "", "Minutes", "5", DateTime.Now, "")
        Dim Job As New ServiceJob("Stop", 0)
        Job.StartServerProcess()
        ' Starting the job sets JobEnabled to "True"; StopServerProcess has to set it back to
        ' "False".
        Assert.Equal("True", Registry.GetValue(UserKey("Stop"), "JobEnabled", ""))

        Job.StopServerProcess()

        Assert.Equal("False", Registry.GetValue(UserKey("Stop"), "JobEnabled", ""))
    End Sub

End Class
