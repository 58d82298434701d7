Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports JalnoNixServiceConfig
Imports Microsoft.Win32
Imports Xunit

' Drives FormMain as a user would under Xvfb: each test shows the form over a registry of this
' test run, clicks its buttons and answers the dialogs the clicks open. The service key holds
' ImagePath, so the service counts as installed and not running (there is no SCM here).
Public Class FormMainTests
    Implements IDisposable
    Private Const SvcKey As String = "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService"
    ''' <summary>
    ''' Each test gets its own folder because xUnit creates a new instance per test; Dispose deletes
    ''' it.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "jnsc" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Message box texts in the order they were shown, filled in by Answer.
    ''' </summary>
    Private ReadOnly messages As New List(Of String)
    Private form As FormMain

    ''' <summary>
    ''' One registry serves the whole class and is set before any registry access. Each test's clean
    ''' start comes from deleting the service key in New.
    ''' </summary>
    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "jnscreg" & Guid.NewGuid().ToString("N")))
    End Sub

    Public Sub New()
        Directory.CreateDirectory(dir)
        ' Passing False means no error is raised when the key is not there.
        Registry.LocalMachine.DeleteSubKeyTree("SYSTEM\CurrentControlSet\Services\JalnoNixService", False)
        ' Only the ImagePath value is needed; the file it names is never created.
        Registry.SetValue(SvcKey, "ImagePath", Path.Combine(dir, "JalnoNixService.exe"))
        Registry.SetValue(SvcKey, "DisplayRefreshRate", 1)
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalnoNix\DefaultFolders", "Config", dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closes the form first, so its timers stop before the folder is deleted.
        If form IsNot Nothing AndAlso Not form.IsDisposed Then form.Close() : form.Dispose()
        Directory.Delete(dir, True)
    End Sub

    ' Shows the form and waits for its first heartbeat, which enables the job buttons (or Install).
    Private Function Show() As FormMain
        form = New FormMain()
        form.Show()
        ' Install becomes enabled instead of the job buttons when the service key has no
        ' ImagePath.
        Pump(Function() form.cmdAddJobFile.Enabled OrElse form.cmdServiceInstall.Enabled)
        Return form
    End Function

    Private Shared Sub Pump(Optional done As Func(Of Boolean) = Nothing, Optional ms As Integer = 10000)
        Dim sw = Diagnostics.Stopwatch.StartNew()
        ' Runs the message loop so timers and dialogs get processed. It gives up after ms (10 s by
        ' default) even if done never becomes True, and the callers' asserts then fail.
        While sw.ElapsedMilliseconds < ms AndAlso (done Is Nothing OrElse Not done())
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    ' Runs the action; each modal window it opens gets the next reply, and a window with no reply
    ' left is closed, with the windows under it, and recorded as unexpected.
    Private Sub Act(action As Action, ParamArray replies As Action(Of Form)())
        Dim pending As New Queue(Of Action(Of Form))(replies)
        Dim handled As New HashSet(Of Form)
        ' A WinForms Timer ticks on the UI thread even while a modal dialog runs its own loop.
        ' That is how replies reach the dialogs that action() opens.
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               ' handled.Add returns False for a form seen before, so each dialog
                               ' is answered only once. ToList takes a copy before the replies
                               ' change OpenForms.
                               For Each dlg In Application.OpenForms.Cast(Of Form).Where(Function(g) g.Modal AndAlso handled.Add(g)).ToList()
                                   Dim reply = If(pending.Count > 0, pending.Dequeue(), Answer("unexpected"))
                                   ' BeginInvoke posts the reply, so it runs after this tick
                                   ' finishes instead of inside the loop over the forms.
                                   dlg.BeginInvoke(reply, dlg)
                               Next
                           End Sub
        t.Start()
        action()
        ' Pumps 100 ms more so posted replies and their effects can finish.
        Pump(ms:=100)
        t.Stop()
        ' Every scripted reply must have been used, and no unexpected dialog may have appeared.
        Assert.Empty(pending)
        Assert.DoesNotContain(messages, Function(m) m.StartsWith("unexpected"))
    End Sub

    ' Records the message box text and clicks the named button (any for "unexpected").
    Private Function Answer(button As String) As Action(Of Form)
        Return Sub(dlg)
                   ' Reads the dialog's private msgbox_text field by reflection. The ?. operator
                   ' gives Nothing for dialogs without that field.
                   Dim text = CStr(dlg.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(dlg))
                   messages.Add(If(button = "unexpected", "unexpected: " & dlg.Text & " " & text, text))
                   ' For "unexpected", the first button is clicked, whatever its text.
                   dlg.Controls.OfType(Of Button).First(Function(b) button = "unexpected" OrElse b.Text = button).PerformClick()
                   ' Closing the other modal windows unwinds nested dialogs, so the action can
                   ' return.
                   If button = "unexpected" Then Application.OpenForms.Cast(Of Form).Where(Function(g) g.Modal AndAlso g IsNot dlg).ToList().ForEach(Sub(g) g.Close())
               End Sub
    End Function

    ' Types the file name into the open-file dialog and opens it.
    Private Shared Function Pick(file As String) As Action(Of Form)
        Return Sub(dlg)
                   ' The file name box is the ComboBox of exactly that type with DropDown style;
                   ' other combo types in the dialog are skipped.
                   dlg.Controls.OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                   dlg.Controls.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
               End Sub
    End Function

    Private Function JobFile(name As String) As String
        Dim file = Path.Combine(dir, name & ".sic")
        ' An empty file is enough, because the job file only has to exist.
        IO.File.WriteAllText(file, "")
        Return file
    End Function

    Private Sub AddJob(file As String)
        Act(Sub() form.cmdAddJobFile.PerformClick(), Pick(file))
    End Sub

    Private Sub SelectJob(file As String)
        ' Act with no replies fails if selecting the row opens any dialog.
        Act(Sub() form.ListViewJobFiles.Items.Cast(Of ListViewItem).First(Function(i) i.SubItems(1).Text = file).Selected = True)
    End Sub

    Private Shared Function JobValue(job As String, name As String) As Object
        Return Registry.GetValue(SvcKey & "\" & job, name, Nothing)
    End Function

    <Fact>
    Public Sub AddJobWritesJobsValueAndDefaultsOnce()
        Dim file = JobFile("daily")
        Show()
        AddJob(file)
        Assert.Equal(file, form.ListViewJobFiles.Items(0).SubItems(1).Text)
        Assert.Equal(file, Registry.GetValue(SvcKey & "\Jobs", "daily", Nothing))
        ' These are the defaults a new job receives: RunState 1, the daily flag, a value of 5 and
        ' 60 retries.
        Assert.Equal(1, JobValue("daily", "RunState"))
        Assert.Equal("True", JobValue("daily", "FrequencyDaily"))
        Assert.Equal("5", JobValue("daily", "FrequencyValue"))
        Assert.Equal("60", JobValue("daily", "RetriesBeforeKill"))

        ' Adding the same file a second time must show an OK message and leave the list unchanged.
        Act(Sub() form.cmdAddJobFile.PerformClick(), Pick(file), Answer("OK"))
        Assert.Equal("Job File: daily.sic Already Installed.", messages.Last())
        Assert.Equal(1, form.ListViewJobFiles.Items.Count)
    End Sub

    <Fact>
    Public Sub SavedScheduleIsReadBackAndAsksForRestart()
        Dim file = JobFile("weekly")
        Show()
        AddJob(file)
        SelectJob(file)
        form.rbSchedule.Checked = True
        form.ddlFrequency.Text = "Weekly"
        form.dtpStartDate.Value = New Date(2030, 1, 7)
        form.dtpStartTime.Value = New Date(2030, 1, 7, 8, 30, 0)
        form.txtCmdArguments.Text = "/b"
        form.txtJobTimeout.Text = "90"
        form.cbExtendedLogs.Checked = True
        ' The restart question is answered "No", yet the assert below expects RunState 2 (Restart)
        ' anyway.
        Act(Sub() form.cmdSaveChanges.PerformClick(), Answer("No"))
        Assert.Equal("Restart job?", messages.Last())
        Assert.Equal("Weekly", JobValue("weekly", "Frequency"))
        Assert.Equal("False", JobValue("weekly", "FrequencyDaily"))
        ' Only the date part is compared, since the stored string may also carry a time.
        Assert.Equal(New Date(2030, 1, 7), Date.Parse(CStr(JobValue("weekly", "StartDate"))).Date)
        Assert.Equal("90", JobValue("weekly", "RetriesBeforeKill"))
        Assert.Equal("True", JobValue("weekly", "EnableAppLog"))
        Assert.Equal(CInt(RunState.Restart), JobValue("weekly", "RunState"))

        ' Closing and reopening the form proves the values come back from the registry, not from
        ' the old form.
        form.Close()
        Show()
        SelectJob(file)
        Assert.True(form.rbSchedule.Checked)
        Assert.Equal("Weekly", form.ddlFrequency.Text)
        Assert.Equal("/b", form.txtCmdArguments.Text)
        ' 7 Jan 2030 is a Monday, so the summary text is built from that weekday and 08:30.
        Assert.Equal("Run Weekly on Monday at 08:30:00", form.StatusStripSchedule.Text)
    End Sub

    <Fact>
    Public Sub RemoveDeletesJobsValueAndKey()
        Dim first = JobFile("first"), second = JobFile("second")
        Show()
        AddJob(first)
        AddJob(second)
        SelectJob(first)
        Act(Sub() form.cmdRemoveJobFile.PerformClick())
        Assert.Equal({second}, form.ListViewJobFiles.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text))
        Assert.Equal({"second"}, Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\Jobs").GetValueNames())
        Assert.Null(Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\first"))
    End Sub

    <Fact>
    Public Sub PauseAndRestartSetRunState()
        Dim file = JobFile("paused")
        Show()
        AddJob(file)
        SelectJob(file)
        Act(Sub() form.cmdStopJob.PerformClick())
        Assert.Equal(CInt(RunState.Paused), JobValue("paused", "RunState"))
        Act(Sub() form.cmdRestartJob.PerformClick())
        Assert.Equal(CInt(RunState.Started), JobValue("paused", "RunState"))
    End Sub

    <Fact>
    Public Sub DragAndDropRewritesJobsOnClose()
        Dim a = JobFile("a"), b = JobFile("b")
        Show()
        AddJob(a)
        AddJob(b)
        SelectJob(b)
        Dim lv = form.ListViewJobFiles
        Dim r = lv.GetItemRect(0)
        Dim p = lv.PointToScreen(New Point(r.Left + 5, r.Top + r.Height \ 2))
        ' OnDragOver and then OnDragDrop are protected, so they are invoked by reflection on
        ' Control. The point is the middle of row 0, so b is dropped onto a's place.
        For Each ev In {"OnDragOver", "OnDragDrop"}
            Dim args As New DragEventArgs(New DataObject(lv.SelectedItems), 0, p.X, p.Y, DragDropEffects.Move, DragDropEffects.Move)
            GetType(Control).GetMethod(ev, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(lv, {args})
        Next
        Assert.Equal({b, a}, lv.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text))

        ' This extra value is added after the drop; closing the form rewrites Jobs from the list,
        ' which drops it.
        Registry.SetValue(SvcKey & "\Jobs", "stale", "gone.sic")
        form.Close()
        Dim jobs = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\Jobs")
        Assert.Equal({"a", "b"}, jobs.GetValueNames().OrderBy(Function(n) n))
        Assert.Equal(b, jobs.GetValue("b"))
    End Sub

    <Fact>
    Public Sub WebServiceIsWrittenAfterReachabilityCheck()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim url = "http://127.0.0.1:" & CType(listener.LocalEndpoint, Net.IPEndPoint).Port & "/"
        listener.Stop()
        Dim http As New Net.HttpListener()
        http.Prefixes.Add(url)
        http.Start()
        ' Only one BeginGetContext is made, so the listener answers exactly one request, the first
        ' reachability check.
        http.BeginGetContext(Sub(ar) http.EndGetContext(ar).Response.Close(), Nothing)
        Show()
        ' fill returns a reply that enters the URL and the interval in seconds, then clicks OK.
        Dim fill = Function(seconds As Integer) CType(Sub(dlg As Form)
                                                           Dim w = DirectCast(dlg, WebServiceUrl)
                                                           w.serviceUrl.Text = url
                                                           w.servicePollingInterval.Value = seconds
                                                           w.cmdOk.PerformClick()
                                                       End Sub, Action(Of Form))
        Act(Sub() form.cmdWebService.PerformClick(), fill(30), Answer("OK"))
        Assert.Equal("Web service installed", messages.Last())
        Assert.Equal(url, Registry.GetValue(SvcKey, "WebService", Nothing))
        Assert.Equal(30, Registry.GetValue(SvcKey, "PollingInterval", Nothing))

        http.Close()
        ' After http.Close the URL no longer answers; the unavailable message is shown, but the
        ' new interval is still written.
        Act(Sub() form.cmdWebService.PerformClick(), fill(60), Answer("OK"))
        Assert.Equal("Web service at " & url & " is unavailable", messages.Last())
        Assert.Equal(60, Registry.GetValue(SvcKey, "PollingInterval", Nothing))
    End Sub

    <Fact>
    Public Sub EmailSettingsAreWhatTheServiceReads()
        Show()
        Dim fill = Sub(dlg As Form)
                       Dim f = DirectCast(dlg, FormEmail)
                       f.cbEnabled.Checked = True
                       f.txtServer.Text = "127.0.0.1"
                       f.txtPort.Text = "2525"
                       f.txtUserName.Text = "ops"
                       f.txtPassword.Text = "pass"
                       f.txtTo.Text = "ops@example.com"
                       f.cmdOk.PerformClick()
                   End Sub
        Act(Sub() form.cmdEmail.PerformClick(), fill)
        Dim email = SvcKey & "\Email"
        Assert.Equal("True", Registry.GetValue(email, "Enabled", Nothing))
        Assert.Equal("2525", Registry.GetValue(email, "Port", Nothing))
        Assert.Equal("False", Registry.GetValue(email, "UseSSL", Nothing))
        ' This is the base64 of the UTF-8 bytes of "pass".
        Assert.Equal("cGFzcw==", Registry.GetValue(email, "Password", Nothing))

        ' Reopened, the dialog shows the settings but not the password; an empty box keeps it.
        Dim server As String = Nothing
        Act(Sub() form.cmdEmail.PerformClick(), Sub(dlg)
                                                    Dim f = DirectCast(dlg, FormEmail)
                                                    server = f.txtServer.Text & "|" & f.txtPassword.Text
                                                    f.cmdOk.PerformClick()
                                                End Sub)
        Assert.Equal("127.0.0.1|", server)
        Assert.Equal("cGFzcw==", Registry.GetValue(email, "Password", Nothing))
    End Sub

    <Fact>
    Public Sub StatusShowsEachJobFromItsKeyAndClearsDeadPid()
        ' `true` exits at once, so its PID names a process that is no longer running.
        Dim dead = Diagnostics.Process.Start("true")
        dead.WaitForExit()
        ' seed writes a Jobs entry and the job key's values, the way the service would leave them.
        Dim seed = Sub(job As String, run As String, pid As String, state As RunState, fileThere As Boolean)
                       Dim file = If(fileThere, JobFile(job), Path.Combine(dir, job & ".sic"))
                       Registry.SetValue(SvcKey & "\Jobs", job, file)
                       Registry.SetValue(SvcKey & "\" & job, "Path", file)
                       Registry.SetValue(SvcKey & "\" & job, "JobRun", run)
                       Registry.SetValue(SvcKey & "\" & job, "JobPID", pid)
                       Registry.SetValue(SvcKey & "\" & job, "RunState", CInt(state))
                   End Sub
        Dim lastRun = Date.Now.ToString()
        seed("running", lastRun, CStr(Diagnostics.Process.GetCurrentProcess().Id), RunState.Started, True)
        Registry.SetValue(SvcKey & "\running", "ResumeStep", "3")
        Registry.SetValue(SvcKey & "\running", "LastBatch", "B7")
        seed("ended", lastRun, CStr(dead.Id), RunState.Started, True)
        seed("stopping", lastRun, CStr(Diagnostics.Process.GetCurrentProcess().Id), RunState.Paused, True)
        seed("new", "", "", RunState.Started, True)
        seed("held", "", "", RunState.Restart, True)
        seed("gone", "", "", RunState.Started, False)
        Show()
        ' Joins every column except the path at index 1, separated by "|": status, then the next
        ' column, batch, last run and PID.
        Dim row = Function(job As String) String.Join("|", form.ListViewJobFiles.Items.Cast(Of ListViewItem).First(Function(i) i.SubItems(1).Text.EndsWith(job & ".sic")).SubItems.Cast(Of ListViewItem.ListViewSubItem).Where(Function(s, n) n <> 1).Select(Function(s) s.Text))
        ' A live PID with RunState 1 shows Running, with "Import" in the next column while
        ' ResumeStep 3 and LastBatch B7 are set.
        Assert.Equal("Running|Import|B7|" & lastRun & "|" & Diagnostics.Process.GetCurrentProcess().Id, row("running"))
        ' With a dead PID the row still shows the PID on the first pass, while JobPID is already
        ' cleared and JobRunCompleted written. The next refresh drops the PID.
        Assert.Equal("Pending|||" & lastRun & "|" & dead.Id, row("ended"))
        Assert.Equal("", JobValue("ended", "JobPID"))
        Assert.NotNull(JobValue("ended", "JobRunCompleted"))
        Pump(Function() row("ended").EndsWith("|"))
        Assert.Equal("Pending|||" & lastRun & "|", row("ended"))
        ' A live PID with RunState 0 shows Stopping; no run gives Scheduled, RunState 2 gives
        ' Paused, and a job file that is not there gives Missing.
        Assert.StartsWith("Stopping|", row("stopping"))
        Assert.StartsWith("Scheduled|", row("new"))
        Assert.StartsWith("Paused|", row("held"))
        Assert.StartsWith("Missing|", row("gone"))
    End Sub

    <Fact>
    Public Sub InstallWritesServiceSettingsBeforeInstallutil()
        ' Without the service key the service counts as not installed, so Install is enabled.
        Registry.LocalMachine.DeleteSubKeyTree("SYSTEM\CurrentControlSet\Services\JalnoNixService", False)
        ' The install folder gets a trailing separator, and an empty JalnoNixService.exe is placed
        ' there so the file exists.
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalnoNix\DefaultFolders", "Install", dir & Path.DirectorySeparatorChar)
        IO.File.WriteAllText(Path.Combine(dir, "JalnoNixService.exe"), "")
        Show()
        Assert.True(form.cmdServiceInstall.Enabled)
        ' Index 0 is expected to be "System", as the registry assert below checks.
        form.ddlServiceAccount.SelectedIndex = 0
        ' installutil is Windows' own: here starting it fails and the program says so.
        Act(Sub() form.cmdServiceInstall.PerformClick(), Sub(dlg) DirectCast(dlg, ServiceStartupMode).OK_Button.PerformClick(), Answer("OK"))
        Assert.StartsWith("Check The Application Event Log", messages.Last())
        Assert.Equal("System", Registry.GetValue(SvcKey, "ServiceAccount", Nothing))
        Assert.Equal("Manual", Registry.GetValue(SvcKey, "ServiceStartMode", Nothing))
        ' The install writes the defaults 60 and 5 before it tries to run installutil.
        Assert.Equal(60, Registry.GetValue(SvcKey, "WaitForExitMinutes", Nothing))
        Assert.Equal(5, Registry.GetValue(SvcKey, "PollingInterval", Nothing))
    End Sub
End Class
